' Wraps one location entry, held as a keyed Row, behind the IElementCode interface. It is built
' either from a row of a LocationsDefinition collection, keeping that collection as parent, or
' detached under a SaleEstimates_Class with a new code and fields copied from another row. Both
' constructors end with CheckRow, so Description and Hidden exist after construction. Setters call
' the parent's Update before changing the local row, while folder and level queries need a parent
' and return False or -1 without one.
Option Explicit On

<ComClass()>
Public Class LocationDefinition
    Implements Library.IElementCode

    ''' <summary>
    ''' Attached form: the sale estimates object is taken from the parent's own Parent rather than
    ''' passed in.
    ''' </summary>
    Public Sub New(ByRef Parent As LocationsDefinition, ByRef Row As Library.Row)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.VariableIsNull, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.VariableIsNull, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.VariableIsNull, "Code")

        Me.mParent = Parent
        Me.mSaleEstimates = Parent.Parent
        Me.Row = Row

        CheckRow()
    End Sub

    ''' <summary>
    ''' Detached form: mParent stays Nothing, so GetCodeProperty returns Nothing, IsFolder returns
    ''' False, GetLevel returns -1, and setters change only the local row.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, Code As String, ByRef CopyFromRow As Library.Row)
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.VariableIsNull, "Code")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.VariableIsNull, "SaleEstimates")
        Me.mSaleEstimates = SaleEstimates
        Me.mParent = Nothing

        Me.Row = New Library.Row
        Me.Row.Add1("Code", Code)

        If CopyFromRow IsNot Nothing Then
            If CopyFromRow.Count > 0 Then
                For Each key As String In CopyFromRow.Keys
                    ' Code is skipped so the value from the Code argument is the one kept.
                    If key <> "Code" Then Me.Row.Add(key, CopyFromRow.Item(key))
                Next
            End If
        End If

        CheckRow()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.Row IsNot Nothing Then
            ' After this, any property that reads Me.Row fails because Row is Nothing.
            Row.Dispose()
            Row = Nothing
        End If
        mParent = Nothing

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Defaults are added only for missing keys, so values from a loaded or copied row are kept.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Description") Then Me.Row.Add1("Description", "")
        If Not Row.ContainsKey("Hidden") Then Me.Row.Add4("Hidden", False)
    End Sub

    Public Function ToObject() As Object
        Return Me
    End Function

    ''' <summary>
    ''' Interface-typed view of the same mParent field that the public Parent property returns.
    ''' </summary>
    Private ReadOnly Property _Parent() As Object Implements Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As LocationsDefinition
        Get
            Return mParent
        End Get
    End Property

    Public Function GetCodeProperty() As Library.Code Implements Library.IElementCode.GetCodeProperty
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(Row.Item("Code"))
    End Function

    Public Function GetRow() As Library.Row Implements Library.IElementCode.GetRow
        Return Me.Row
    End Function

    Public ReadOnly Property IsFolder() As Boolean Implements IElementCode.IsFolder
        Get
            If mParent Is Nothing Then Return False
            ' Whether the code is a folder is judged against all of the parent's keys, using the
            ' parent's delimiter.
            Return Library.Generals.IsFolder(mParent.Keys, Me.Row.Item("Code"), mParent.CodeDelimitation)
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IElementCode.Code
        Get
            Return Me.Row.Item("Code")
        End Get
    End Property

    Public Property Description() As String
        Get
            Return Me.Row.Item("Description")
        End Get
        Set(value As String)
            ' The parent is updated first, keyed by code; if Update throws, the local value is
            ' left unchanged.
            If mParent IsNot Nothing Then mParent.Update(Me.Row.Item("Code"), "Description", value)
            Me.Row.Item("Description") = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return Me.Row.Item4("Hidden")
        End Get
        Set(value As Boolean)
            If mParent IsNot Nothing Then mParent.Update(Me.Row.Item("Code"), "Hidden", value)
            Me.Row.Item("Hidden") = value
        End Set
    End Property

    Public Function GetLevel() As Integer Implements Library.IElementCode.GetLevel
        If mParent Is Nothing Then Return -1
        ' The level is derived from this code and the parent's delimiter.
        Return Library.Generals.GetLevelCode(Me.Code, mParent.CodeDelimitation)
    End Function

    Friend mSaleEstimates As SaleEstimates_Class
    Friend mParent As LocationsDefinition
    Friend Row As Library.Row

End Class
