' Wraps one list-type user parameter whose allowed options and current selection are both kept in
' a Library.Row as tab-joined strings. It is either adopted from a UserParameters collection row
' or built detached from a template row, which CheckRow then completes with defaults. List holds
' the allowed options and Value the chosen ones; each write to either goes first to the parent
' through Update when there is one, then to the local row. Value keeps only entries found in List,
' and setting List refilters the current selection, so List has to be stored before Value is
' recomputed.
Imports ObvaNex.Library

Partial Public Class UserParameterList
    Implements IUserParameter

    ''' <summary>
    ''' Written by CheckRow only where a key is absent; List and Value start from these constants
    ''' when the template supplies nothing.
    ''' </summary>
    Friend Const default_Value As String = ""
    Friend Const default_Min As Integer = 0
    Friend Const default_Max As Integer = 1
    Friend Const default_Format As String = ""
    Friend Const default_List As String = ""

    ''' <summary>
    ''' Estimate set used by IsFolder for its parameter keys and article delimiter.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates_Class

    ''' <summary>
    ''' Backing row; when adopted it is the collection's own object, so changes here show up there.
    ''' </summary>
    Private mRow As Library.Row

    ''' <summary>
    ''' Adopts a collection row as is, without filling in defaults.
    ''' </summary>
    Public Sub New(ByRef Parent As UserParameters,
                   ByRef Row As Library.Row)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Code")
        ' Refuses any row not typed as a user list, using the null-parameter message with
        ' "TypeValue" as its argument.
        If Row.Item("TypeValue") <> Library.TreeViewParameters.FIELD_TYPE.LISTA_UTILIZADOR Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "TypeValue")

        mParent = Parent
        mSaleEstimates = Parent.Parent

        mRow = Row

    End Sub

    ''' <summary>
    ''' Detached parameter: no parent, so Update is skipped, GetLevel gives -1 and GetCodeProperty
    ''' gives Nothing.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class,
                   ByVal Code As String,
                   ByRef CopyFromRow As Library.Row)

        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Code")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "SaleEstimates")

        mSaleEstimates = SaleEstimates

        mParent = Nothing

        mRow = New Library.Row
        mRow.Add1("Code", Code)
        mRow.Add2("TypeValue", Library.TreeViewParameters.FIELD_TYPE.LISTA_UTILIZADOR)

        If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Keys As String() = CopyFromRow.Keys
            For k As Integer = 0 To Keys.Length - 1
                ' The template cannot replace the given code or the fixed list type.
                If Keys(k) <> "Code" AndAlso Keys(k) <> "TypeValue" Then
                    mRow.Add(Keys(k), CopyFromRow.Item(Keys(k)))
                End If
            Next
        End If

        ' Runs after the copy so that copied options and selections survive and only missing keys
        ' are defaulted.
        CheckRow()

    End Sub

    ''' <summary>
    ''' Disposes the row even when it belongs to the collection, and clears the parent link.
    ''' </summary>
    Public Sub Dispose() Implements IUserParameter.Dispose
        If mRow IsNot Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckRow()

        If mRow.ContainsKey("Value") = False Then mRow.Add1("Value", default_Value)
        If mRow.ContainsKey("Minimum") = False Then mRow.Add2("Minimum", default_Min)
        If mRow.ContainsKey("Maximum") = False Then mRow.Add2("Maximum", default_Max)
        If mRow.ContainsKey("Format") = False Then mRow.Add1("Format", default_Format)
        If mRow.ContainsKey("List") = False Then mRow.Add1("List", default_List)

    End Sub

    Public ReadOnly Property IsFolder As Boolean Implements IUserParameter.IsFolder
        Get
            If mSaleEstimates Is Nothing Then Return False

            ' Decided by Library.Generals.IsFolder from all parameter keys, this code and the
            ' articles' delimiter.
            Return Library.Generals.IsFolder(mSaleEstimates.UserParameters.Keys,
                                             mRow.Item("Code"),
                                             mSaleEstimates.Articles.CodeDelimitation)
        End Get
    End Property

    Public ReadOnly Property Parent As Object Implements IUserParameter.Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Code As String Implements IUserParameter.Code
        Get
            Return mRow.Item("Code")
        End Get
    End Property

    Private Property IUserParameter_Value As Object Implements IUserParameter.Value
        Get
            Return Value
        End Get
        Set(value As Object)
            ' Interface callers must pass a String array; CType converts it before filtering.
            Me.Value = CType(value, String())
        End Set
    End Property

    Property Value As String()
        Get
            ' An entry that itself contained a tab comes back as two entries after this split.
            Return Split(mRow.Item1("Value"), vbTab)
        End Get
        Set(value As String())
            If value Is Nothing Then
                ' Nothing clears the selection.
                value = {}
            Else
                Dim p As Integer
                ' The options are read from List at this moment, so the filter follows whatever
                ' list is stored now.
                Dim OldVAlues As New List(Of String)(List)
                Dim NewValues As New List(Of String)(value)

                p = 0
                ' Drops unknown entries in place and keeps order; p advances only when an entry is
                ' kept, because RemoveAt shifts the next one into slot p. E.g. List {A,B} with
                ' input {A,C,B} gives {A,B}, and repeats of an allowed entry are kept.
                While p < NewValues.Count
                    If Not OldVAlues.Contains(NewValues(p)) Then
                        NewValues.RemoveAt(p)
                    Else
                        p = p + 1
                    End If
                End While

                If NewValues.Count > 0 Then
                    value = NewValues.ToArray
                Else
                    value = {}
                End If

            End If

            ' Parent and row receive the same tab-joined string.
            If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Value", Join(value, vbTab))
            mRow.Item("Value") = Join(value, vbTab)

        End Set
    End Property

    Property List As String()
        Get
            Return Split(mRow.Item1("List"), vbTab)
        End Get
        Set(value As String())
            Dim Format As String

            ' A Nothing or empty array is stored as default_Format.
            If value Is Nothing OrElse value.Length = 0 Then
                Format = default_Format
            Else
                Format = Join(value, vbTab)
            End If

            ' List is written before Value is touched, because the Value setter reads List when it
            ' filters.
            If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "List", Format)
            mRow.Item("List") = Format

            ' E.g. options changed from {A,B,C} to {A,C} with selection {B,C} leave the selection
            ' {C}.
            If Format.Length > 0 Then
                Me.Value = Me.Value ' Remove os datos do valor que não existam no formato.
            Else
                ' With no stored options the selection is cleared outright instead of filtered.
                Me.Value = {}
            End If

        End Set
    End Property

    ReadOnly Property TypeValue As Library.TreeViewParameters.FIELD_TYPE Implements IUserParameter.TypeValue
        Get
            Return Library.TreeViewParameters.FIELD_TYPE.LISTA_UTILIZADOR
        End Get
    End Property

    Public Function GetCodeProperty() As Library.Code Implements IUserParameter.GetCodeProperty
        ' A detached parameter has no collection in which to look up its code.
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(mRow.Item("Code"))
    End Function

    Public Function GetLevel() As Integer Implements IUserParameter.GetLevel
        If mParent Is Nothing Then Return -1
        Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

    ''' <summary>
    ''' Returns the live row; writing Value or List through it skips filtering and Update.
    ''' </summary>
    Public Function GetRow() As Library.Row Implements IUserParameter.GetRow
        Return mRow
    End Function

End Class
