' A read-only table that always shows exactly one row, standing for "no work". The row has a
' translated code, an empty title and description, and the default unit. It implements ITable1 so
' it can be used wherever a library table is expected. Initializes builds the columns and the row
' and must run before any member that reads them. Every member that adds, removes or updates data
' does nothing. Lookups ignore the requested code and answer with the single row.
Imports ObvaNex.Library

Public Class WorksEmptyPlugin
    Implements Library.ITable1, IDisposable

    ''' <summary>
    ''' The layout is created with the object, but the columns and the row stay Nothing until
    ''' Initializes runs.
    ''' </summary>
    Private mLayout As New Library.TableViewStyle.ViewStyle
    Private mColumns As Library.Columns = Nothing
    Private mRow As Library.Row = Nothing

    ''' <summary>
    ''' Each owned object is disposed once and then cleared, so a second Dispose call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mLayout Is Nothing Then
            mLayout.Dispose()
            mLayout = Nothing
        End If
        If Not mColumns Is Nothing Then
            mColumns.Dispose()
            mColumns = Nothing
        End If
        If Not mRow Is Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Must be called before Columns, Keys, GetKeys or Rows, since they read mColumns or mRow.
    ''' Calling it again replaces both without disposing the old ones.
    ''' </summary>
    Public Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean Implements Library.ITable.Initializes

        mColumns = New ObvaNex.Library.Columns("Empty")
        mColumns.Add("Code")
        mColumns.Add("Title")
        mColumns.Add("Description")
        mColumns.Add("Unit")
        mRow = New ObvaNex.Library.Row
        mRow.Add1("Code", Translator.Translate(Translation.Message.WorksEmpty))
        mRow.Add1("Title", "")
        mRow.Add1("Description", "")
        mRow.Add1("Unit", Translator.GetDefaultUnit)
    End Function

    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements Library.ITable.AutoResizeCodeFormat
        Get
            AutoResizeCodeFormat = False
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements Library.ITable.CodeDelimitation
        Get
            CodeDelimitation = ""
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements Library.ITable.CodeFormat
        Get
            CodeFormat = ""
        End Get
    End Property

    Private Function GetFormatedCode(ByVal Code As String) As String Implements Library.ITable.GetFormatedCode
        Return Code
    End Function

    Public ReadOnly Property Columns() As Library.Columns Implements Library.ITable.Columns
        Get
            Return Me.mColumns
        End Get
    End Property

    ''' <summary>
    ''' This is always 1, even before Initializes.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements Library.ITable.Count
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property IndexConnexion() As Integer Implements Library.ITable.IndexConnexion
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' This is always True, and every write member below has an empty body.
    ''' </summary>
    Public ReadOnly Property [ReadOnly]() As Boolean Implements Library.ITable.[ReadOnly]
        Get
            Return True
        End Get
    End Property

    Public Sub Refresh() Implements Library.ITable.Refresh

    End Sub

    Public Sub RemoveAll() Implements Library.ITable.RemoveAll

    End Sub

    ''' <summary>
    ''' The value 0 is converted to the enum type.
    ''' </summary>
    Public ReadOnly Property TypeQuerySQL() As Library.TypeQuerySQL Implements Library.ITable.TypeQuerySQL
        Get
            Return 0
        End Get
    End Property

    Public Sub Updates(ByRef Filter As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition) Implements Library.ITable.Updates

    End Sub

    Public Sub Add(ByRef Codes As Library.CopyDefinition) Implements Library.ITable1.Add

    End Sub

    Public Sub Add(ByVal Code As String, Optional ByRef Row As Library.Row = Nothing) Implements Library.ITable1.Add


    End Sub

    ''' <summary>
    ''' This and the other ITable1 format properties return the ITable values from their getters,
    ''' and their setters discard the value.
    ''' </summary>
    Private Property AutoResizeCodeFormat1() As Boolean Implements Library.ITable1.AutoResizeCodeFormat
        Get
            Return AutoResizeCodeFormat
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private Property CodeDelimitation1() As String Implements Library.ITable1.CodeDelimitation
        Get
            Return CodeDelimitation
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property CodeDelimitationReplacement() As String Implements Library.ITable1.CodeDelimitationReplacement
        Get
            Return ""
        End Get
        Set(Value As String)

        End Set
    End Property

    Private Property CodeFormat1() As String Implements Library.ITable1.CodeFormat
        Get
            Return CodeFormat
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' The filter is ignored, and the single code is returned in a new one-element array.
    ''' </summary>
    Public Function GetKeys(ByRef Filter As Library.FiltersDefinition) As String() Implements Library.ITable1.GetKeys
        Dim Keys(0) As String
        Keys(0) = mRow("Code")
        Return Keys
    End Function

    Public ReadOnly Property Keys() As String() Implements Library.ITable1.Keys
        Get
            Dim ListKeys(0) As String
            ListKeys(0) = mRow("Code")
            Return ListKeys
        End Get
    End Property

    Public ReadOnly Property Layout() As Library.TableViewStyle.ViewStyle Implements Library.ITable.Layout
        Get
            Return mLayout
        End Get
    End Property

    Public ReadOnly Property NotHaveTitle() As Boolean Implements Library.ITable1.NotHaveTitle
        Get
            Return True
        End Get
    End Property

    Public Sub Remove(ByRef Code() As String) Implements Library.ITable.Remove

    End Sub

    ''' <summary>
    ''' The code is ignored, so any code, even an unknown one, yields the single row.
    ''' </summary>
    Public ReadOnly Property Rows(ByVal Code As String) As Library.Row Implements Library.ITable1.Rows
        Get
            Return mRow.Clone
        End Get
    End Property

    ''' <summary>
    ''' Any code reads the single row. A lookup that throws, for example for an unknown column or
    ''' before Initializes, returns Nothing instead.
    ''' </summary>
    Public ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object Implements Library.ITable1.Rows
        Get
            Try
                Return Me.mRow(NameOfColumn)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This always reports no sorting, and assigning a value has no effect.
    ''' </summary>
    Public Property TypeSortKey() As Library.eTypeSort Implements Library.ITable1.TypeSortKey
        Get
            Return Library.eTypeSort.None
        End Get
        Set(ByVal value As Library.eTypeSort)

        End Set
    End Property

    Public Sub Update(ByVal Code As String, ByRef Values As Library.ValuesDefinition) Implements Library.ITable1.Update

    End Sub

    Public Sub Update(ByVal Code As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements Library.ITable1.Update

    End Sub

    Private Sub Updates1(ByRef Code() As String, ByRef Values As Library.ValuesDefinition) Implements Library.ITable1.Updates

    End Sub

End Class
