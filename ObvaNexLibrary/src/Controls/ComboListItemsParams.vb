''' <summary>
''' A combo box of the elements of a list file (countries.txt, states_xx.txt beside the program):
''' one element a line, each field an attribute, e.g. &lt;item code="FR" name="France" /&gt;.
''' SelectedValue is the code of the element selected.
''' </summary>
Public Class ComboListItemsParams
    Inherits ComboBox

    ''' <summary>One element of a list: its fields by name (Param); it shows its name.</summary>
    Public Class ComboListItem
        Public Param As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Code() As String
            Get
                Return Field("code")
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return Field("name")
            End Get
        End Property
        Private Function Field(ByVal Key As String) As String
            If Param.ContainsKey(Key) Then Return Param.Item(Key)
            Return ""
        End Function
        Public Overrides Function ToString() As String
            Return If(Name.Length > 0, Name, Code)
        End Function
    End Class

    ''' <summary>
    ''' The elements of a list file, each with the fields named in Columns (an element lacking one
    ''' has it empty). A missing file gives no element.
    ''' </summary>
    Public Shared Function GetList(ByVal FileName As String, ByVal Columns As String()) As ComboListItem()
        Dim Result As New List(Of ComboListItem)
        If String.IsNullOrEmpty(FileName) OrElse Not IO.File.Exists(FileName) Then Return Result.ToArray
        For Each Line As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.UTF8)
            If Line.Trim.Length = 0 Then Continue For
            Dim Element As Xml.XmlElement
            Try
                Dim Document As New Xml.XmlDocument
                Document.LoadXml(Line)
                Element = Document.DocumentElement
            Catch ex As Xml.XmlException
                Continue For
            End Try
            Dim Item As New ComboListItem
            For Each Column As String In Columns
                Item.Param.Item(Column) = Element.GetAttribute(Column)
            Next
            Result.Add(Item)
        Next
        Return Result.ToArray
    End Function

    ''' <summary>
    ''' The code of the element selected (Nothing for none or a blank entry); setting a code
    ''' selects its element, an unknown code selects none.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property SelectedValue() As Object
        Get
            Dim Item As ComboListItem = TryCast(SelectedItem, ComboListItem)
            If Item Is Nothing Then Return Nothing
            Return Item.Code
        End Get
        Set(ByVal value As Object)
            For Index As Integer = 0 To Items.Count - 1
                Dim Item As ComboListItem = TryCast(Items(Index), ComboListItem)
                If Item IsNot Nothing AndAlso value IsNot Nothing AndAlso String.Equals(Item.Code, CStr(value), StringComparison.OrdinalIgnoreCase) Then
                    SelectedIndex = Index
                    Exit Property
                End If
            Next
            SelectedIndex = -1
        End Set
    End Property
End Class
