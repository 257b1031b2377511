''' <summary>
''' Links one work to one contractor. Wraps a single Row holding the two key columns "Code" and
''' "CodeContractor", plus the link's own columns (reference, title, selection and prices).
''' </summary>
<ComClass()> _
Public Class Work_Contractors_Link
    Implements IDisposable

    Private Row As Row

    Public Sub New(ByRef Parent As Work_Contractors_Links, ByRef Row As Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Code")
        If Len(Row.Item("CodeContractor")) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "CodeContractor")
        Me.Row = Row
        CheckRow()
    End Sub
    ''' <summary>
    ''' Builds a link with no parent list, as Work_Contractors_Links does before adding it.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByVal CodeContractor As String)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Code")
        If Len(CodeContractor) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "CodeContractor")
        If Materials Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Materials")
        Row = New Row
        Row.Add1("Code", Code)
        Row.Add1("CodeContractor", CodeContractor)
        CheckRow()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        If Row IsNot Nothing Then
            Row.Dispose()
            Row = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Adds defaults only for missing columns, the same ones as an article's contractor link.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Reference") Then Row.Add1("Reference", "")
        If Not Row.ContainsKey("Title") Then Row.Add1("Title", "")
        If Not Row.ContainsKey("Selected") Then Row.Add4("Selected", False)
        If Not Row.ContainsKey("Price_Initial") Then Row.Add3("Price_Initial", 0.0)
        If Not Row.ContainsKey("Price_RateDiscount1") Then Row.Add3("Price_RateDiscount1", 0.0)
        If Not Row.ContainsKey("Price_RateDiscount2") Then Row.Add3("Price_RateDiscount2", 0.0)
        If Not Row.ContainsKey("Price_Purchase") Then Row.Add3("Price_Purchase", 0.0)
    End Sub
    Public Function GetRow() As Row
        Return Row
    End Function
    Public ReadOnly Property Code() As String
        Get
            Return CType(Row.Item("Code"), String)
        End Get
    End Property
    Public ReadOnly Property CodeContractor() As String
        Get
            Return CType(Row.Item("CodeContractor"), String)
        End Get
    End Property
    Public ReadOnly Property Selected() As Boolean
        Get
            Return Row.Item4("Selected")
        End Get
    End Property
End Class
