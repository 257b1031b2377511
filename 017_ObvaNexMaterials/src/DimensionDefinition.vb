<ComClass()> _
Public Class DimensionDefinition
    Implements ObvaNex.Library.IElementCode

    Public Sub New(ByRef Parent As DimensionsDefinition, ByRef Row As ObvaNex.Library.Row)
        If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.HasNoValue, "Parent")
        If Row Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.HasNoValue, "Row")
        ' A row needs a Code and a Unit; the other fields are defaulted by CheckRow.
        If Len(Row.Item("Code")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.HasNoValue, "Code")
        If Len(Row.Item("Unit")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.HasNoValue, "Unit")
        mParent = Parent
        ' Row must be set before CheckRow, which reads and fills it.
        Me.Row = Row
        CheckRow()
        mUnits = New UnitsDefinition(Me)
    End Sub
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByVal Title As String, ByVal Unit As String)
        If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.HasNoValue, "Code")
        If Materials Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.HasNoValue, "Materials")
        ' A definition built this way has no parent, so IsFolder is False, GetCodeProperty returns
        ' Nothing and setters change only the row.
        mParent = Nothing
        Row = New ObvaNex.Library.Row
        Row.Add1("Code", Code)
        Row.Add1("Title", Title)
        Row.Add1("Unit", Unit)
        CheckRow()
        mUnits = New UnitsDefinition(Me)
    End Sub

    ''' <summary>
    ''' After Dispose, Row is Nothing, so the code and field properties fail.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not Row Is Nothing Then
            Row.Dispose()
            Row = Nothing
        End If
        mParent = Nothing
        mUnits = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Adds a default only for a missing key and never overwrites a stored value. A new row gets an
    ''' empty title, factor 0.0, visible, editable and Arround 0.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Title") Then
            Row.Add1("Title", "")
        End If
        If Not Row.ContainsKey("Factor") Then
            Row.Add3("Factor", 0.0)
        End If
        If Not Row.ContainsKey("Hidden") Then
            Row.Add4("Hidden", False)
        End If
        If Not Row.ContainsKey("Editable") Then
            Row.Add4("Editable", True)
        End If
        If Not Row.ContainsKey("Arround") Then
            Row.Add2("Arround", 0)
        End If
    End Sub



    Public ReadOnly Property Code() As String Implements ObvaNex.Library.IElementCode.Code
        Get
            Code = Row.Item("Code")
        End Get
    End Property
    Public Function GetCodeProperty() As Library.Code Implements Library.IElementCode.GetCodeProperty
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(Row.Item("Code"))
    End Function
    Public Function GetRow() As ObvaNex.Library.Row Implements Library.IElementCode.GetRow
        Return Me.Row
    End Function

    Public ReadOnly Property IsFolder() As Boolean Implements ObvaNex.Library.IElementCode.IsFolder
        Get
            If mParent Is Nothing Then Return False
            ' Folder status depends on the parent's keys and code delimiter, not on this row
            ' alone.
            Return Library.Generals.IsFolder(mParent.Keys, Row.Item("Code"), mParent.CodeDelimitation)
        End Get
    End Property
    Private ReadOnly Property ElementCodeParent() As Object Implements Library.IElementCode.Parent
        Get
            ElementCodeParent = mParent
        End Get
    End Property
    Public ReadOnly Property Parent() As DimensionsDefinition
        Get
            Parent = mParent
        End Get
    End Property
    ''' <summary>
    ''' The unit of this dimension under Code (see UnitsDefinition.Units).
    ''' </summary>
    Public ReadOnly Property Units(ByVal Code As String) As UnitDefinition
        Get
            Return mUnits.Units(Code)
        End Get
    End Property
    Public ReadOnly Property Units() As UnitsDefinition
        Get
            Return mUnits
        End Get
    End Property

    Public Property Title() As String
        Get
            Title = Row.Item("Title")
        End Get
        Set(ByVal value As String)
            ' An empty title is silently ignored, so Title can never be cleared through this
            ' property.
            If Len(value) = 0 Then Exit Property
            ' The owning collection is updated before the local row, so if Update throws, the row
            ' keeps its old value.
            If Not Parent Is Nothing Then Parent.Update(Row.Item("Code"), "Title", value)
            Row.Item("Title") = value
        End Set
    End Property
    Public Property Hidden() As Boolean
        Get
            Hidden = Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            ' Hidden cannot change while Editable is False; the assignment is silently ignored.
            If Not Editable Then Exit Property
            If Not Parent Is Nothing Then Parent.Update(Row.Item("Code"), "Hidden", value)
            Row.Item("Hidden") = value
        End Set
    End Property
    Public Property Arround() As Integer
        Get
            Arround = Row.Item("Arround")
        End Get
        Set(ByVal value As Integer)
            If Not mParent Is Nothing Then mParent.Update(Row.Item("Code"), "Arround", value)
            Row.Item("Arround") = value
        End Set
    End Property
    Public ReadOnly Property Editable() As Boolean
        Get
            Editable = Row.Item4("Editable")
        End Get
    End Property


    Private mParent As DimensionsDefinition
    Private mUnits As UnitsDefinition

    Public Function GetLevel() As Integer Implements Library.IElementCode.GetLevel
        ' Always level 0, whatever the code.
        Return 0
    End Function

    Friend Row As ObvaNex.Library.Row
End Class
