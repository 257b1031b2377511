''' <summary>
''' What a library tree carries when dragged: the name of its source (the tree's DragName, e.g.
''' "5-Materials.Works"), the code of the node dragged and the codes selected. A drop reads them
''' back from the drag's data; other data gives an empty source.
''' </summary>
Public Class DragAndDrop

    Private Const FormatName As String = "ObvaNex.Library.DragAndDrop"

    Private mSource As String = ""
    Private mSelectedNode As String = ""
    Private mSelectionsKey As String() = New String() {}

    Public Sub New(ByVal Data As IDataObject)
        If Data Is Nothing OrElse Not Data.GetDataPresent(FormatName) Then Exit Sub
        Dim Values As String() = TryCast(Data.GetData(FormatName), String())
        If Values Is Nothing OrElse Values.Length < 2 Then Exit Sub
        mSource = Values(0)
        mSelectedNode = Values(1)
        mSelectionsKey = New String(Values.Length - 3) {}
        Array.Copy(Values, 2, mSelectionsKey, 0, mSelectionsKey.Length)
    End Sub

    ''' <summary>The data a drag from the source carries.</summary>
    Public Shared Function MakeData(ByVal Source As String, ByVal SelectedNode As String, ByVal SelectionsKey As String()) As DataObject
        Dim Values As New List(Of String)
        Values.Add(Source)
        Values.Add(SelectedNode)
        If SelectionsKey IsNot Nothing Then Values.AddRange(SelectionsKey)
        Dim Data As New DataObject
        Data.SetData(FormatName, Values.ToArray)
        Data.SetData(DataFormats.Text, SelectedNode)
        Return Data
    End Function

    Public ReadOnly Property Source() As String
        Get
            Return mSource
        End Get
    End Property
    Public ReadOnly Property SelectedNode() As String
        Get
            Return mSelectedNode
        End Get
    End Property
    ''' <summary>The codes selected in the source; empty when only SelectedNode is dragged.</summary>
    Public ReadOnly Property SelectionsKey() As String()
        Get
            Return mSelectionsKey
        End Get
    End Property

End Class
