<ComClass()>
Partial Public Class TechnicalSpecificationDefinition
    Implements ObvaNex.Library.IElementDescription
    Implements ObvaNex.Library.IElementCode
    Implements ObvaNex.Library.IElementHidden
    '_______________________________________________ [LOCAL VARIABLES]
    Private mParent As TechnicalSpecificationsDefinition
    Private Row As Row

    '_______________________________________________ [CONSTRUCTOR - DISPOSE]
    Sub New(ByRef Parent As TechnicalSpecificationsDefinition, ByRef Row As Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MissingParameter, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MissingParameter, "Row")
        ' Len treats Nothing as zero length, so a null code is rejected as well as an empty
        ' one.
        If Len(Row("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.MissingParameter, "Code")
        Me.mParent = Parent
        Me.Row = Row
        CheckRow()
    End Sub
    Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByRef CopyFromRow As Row)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.MissingParameter, "Code")
        If Materials Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MissingParameter, "Materials")
        ' An entry built this way has no parent: setters change only the row, GetCodeProperty
        ' returns Nothing, IsFolder is False and GetLevel is -1.
        Me.mParent = Nothing
        Me.Row = New Row
        Me.Row.Add1("Code", Code)
        If CopyFromRow Is Nothing = False AndAlso CopyFromRow.Count > 0 Then
            For Each Key As String In CopyFromRow.Keys
                ' Code is skipped so the copied row cannot overwrite the code given to this
                ' constructor.
                If Key <> "Code" Then Me.Row.Add(Key, CopyFromRow(Key))
            Next
        End If
        CheckRow()
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Me.Row Is Nothing = False Then
            ' The entry disposes the row it holds, including a row handed in by the parent, so
            ' that row must not be used after Dispose.
            Me.Row.Dispose()
            Me.Row = Nothing
        End If
        Me.mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Fills any missing field with a default (empty text, or False for the flags) so the
    ''' property getters always find their keys. Existing values are kept.
    ''' </summary>
    Private Sub CheckRow()
        If Row.ContainsKey("Reference") = False Then Me.Row.Add1("Reference", "")
        If Row.ContainsKey("Title") = False Then Me.Row.Add1("Title", "")
        If Row.ContainsKey("Description") = False Then Me.Row.Add1("Description", "")
        If Row.ContainsKey("Hidden") = False Then Me.Row.Add4("Hidden", False)
        If Row.ContainsKey("HiddenCode") = False Then Me.Row.Add4("HiddenCode", False)
    End Sub
    Public ReadOnly Property Code As String Implements ObvaNex.Library.IElementCode.Code
        Get
            Return Me.Row("Code")
        End Get
    End Property
    Public Function GetCodeProperty() As Library.Code Implements ObvaNex.Library.IElementCode.GetCodeProperty
        If Me.mParent Is Nothing Then Return Nothing
        Return Me.mParent.GetCodeProperty(Me.Row("Code"))
    End Function
    Public Function GetRow() As Row Implements ObvaNex.Library.IElementCode.GetRow
        Return Me.Row
    End Function
    Public ReadOnly Property IsFolder As Boolean Implements ObvaNex.Library.IElementCode.IsFolder
        Get
            ' Without a parent there are no sibling codes to compare, so this returns Nothing,
            ' which converts to False for a Boolean.
            If Me.mParent Is Nothing Then Return Nothing
            Return Library.Generals.IsFolder(Me.mParent.Keys, Me.Row("Code"), Me.mParent.CodeDelimitation)
        End Get
    End Property
    Private ReadOnly Property IElementCode_Parent As Object Implements ObvaNex.Library.IElementCode.Parent
        Get
            Return Me.mParent
        End Get
    End Property
    ReadOnly Property Parent() As TechnicalSpecificationsDefinition
        Get
            Return Me.mParent
        End Get
    End Property

    Public Property Description As String Implements ObvaNex.Library.IElementDescription.Description
        Get
            Return Me.Row("Description")
        End Get
        Set(value As String)
            ' The parent is updated before the local row, so if Update throws, the row keeps
            ' its old value. The other setters follow the same order.
            If Me.mParent Is Nothing = False Then Me.mParent.Update(Me.Row("Code"), "Description", value)
            Me.Row("Description") = value
        End Set
    End Property

    Public Property Hidden As Boolean Implements ObvaNex.Library.IElementHidden.Hidden
        Get
            Return Me.Row("Hidden")
        End Get
        Set(value As Boolean)
            If Me.mParent Is Nothing = False Then Me.mParent.Update(Me.Row("Code"), "Hidden", value)
            Me.Row("Hidden") = value
        End Set
    End Property
    Public Property HiddenCode As Boolean Implements ObvaNex.Library.IElementHidden.HiddenCode
        Get
            Return Me.Row("HiddenCode")
        End Get
        Set(value As Boolean)
            If Me.mParent Is Nothing = False Then Me.mParent.Update(Me.Row("Code"), "HiddenCode", value)
            Me.Row("HiddenCode") = value
        End Set
    End Property

    Public Property Reference As String Implements ObvaNex.Library.IElementDescription.Reference
        Get
            Return Me.Row("Reference")
        End Get
        Set(value As String)
            If Me.mParent Is Nothing = False Then Me.mParent.Update(Me.Row("Code"), "Reference", value)
            Me.Row("Reference") = value
        End Set
    End Property

    Public Property Title As String Implements ObvaNex.Library.IElementDescription.Title
        Get
            Return Me.Row("Title")
        End Get
        Set(value As String)
            If Me.mParent Is Nothing = False Then Me.mParent.Update(Me.Row("Code"), "Title", value)
            Me.Row("Title") = value
        End Set
    End Property

    Public Function GetLevel() As Integer Implements ObvaNex.Library.IElementCode.GetLevel
        ' -1 means there is no parent; otherwise the level comes from the code split by the
        ' parent's delimitation.
        If Me.mParent Is Nothing Then Return -1
        Return Library.Generals.GetLevelCode(Me.Code, Me.mParent.CodeDelimitation)
    End Function
End Class
