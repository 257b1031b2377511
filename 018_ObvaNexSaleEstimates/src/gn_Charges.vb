' Presents the keys of a source ITable2 as a small in-memory ITable1 with a single Code column and
' one row per distinct key code. The constructor builds the columns and the rows once. After that
' the row set does not change, because the add, remove, update and refresh members have empty
' bodies. Code format and delimitation settings are read through to the source table, and their
' setters discard the value. Dispose releases the rows and columns, after which row access fails.
Option Explicit On
Option Compare Binary
Imports ObvaNex.Library
Imports System.Collections.Generic


Public Class gn_Charges
    Implements IDisposable

    Implements ObvaNex.Library.ITable1

    ''' <summary>
    ''' Source table. The code-format properties read from it for the life of the object, and
    ''' Dispose clears it.
    ''' </summary>
    Private sData As ObvaNex.Library.ITable2

    ''' <summary>
    ''' Rows keyed by code, each Row holding only its Code value. The default string comparer makes
    ''' lookups case-sensitive.
    ''' </summary>
    Private mRows As New Dictionary(Of String, ObvaNex.Library.Row)

    ''' <summary>
    ''' Colonnes
    ''' </summary>
    ''' <remarks>Valeur maxi de la longueur du titre des colonnes(touts types confondus): 60</remarks>
    Private mColumns As ObvaNex.Library.Columns
    Public ReadOnly Property Columns() As ObvaNex.Library.Columns Implements ObvaNex.Library.ITable1.Columns
        Get
            Return mColumns
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.ITable1.Count
        Get
            Return mRows.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds the table from the source keys. For a duplicate code only its first occurrence is
    ''' kept, so keys A, B, A give two rows, A and B. The Columns object takes the source's table
    ''' name.
    ''' </summary>
    Public Sub New(ByRef DataCharge As ObvaNex.Library.ITable2)
        sData = DataCharge
        mColumns = New Columns(DataCharge.Columns.NameOfTable)
        ' on a toujours besoin d'une colonne code
        With mColumns
            ' Code is declared as the single primary and unique key column, matching the one value
            ' stored in each row.
            .Add(New Column() With {.Name = "Code", .NameInDB = "Code", .Type = ColumnTypeDefinition.Text, .IsPrimaryKey = True, .Unique = True})
        End With
        For Each sKey As KeyDefinition2 In sData.Keys
            If mRows.ContainsKey(sKey.Code) = False Then
                Dim mRow As New ObvaNex.Library.Row
                mRow.Add("Code", sKey.Code)
                mRows.Add(sKey.Code, mRow)
            End If
        Next
    End Sub

    Public ReadOnly Property IndexConnexion() As Integer Implements ObvaNex.Library.ITable.IndexConnexion
        Get
            'récupère l'index du connecteur de base Access de la collection [Connections] de [ObvaNex]
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Nothing is assigned, so this returns False, the Boolean default.
    ''' </summary>
    Private Function ITable_Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean Implements ObvaNex.Library.ITable.Initializes

    End Function

    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.ITable.[ReadOnly]
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Refresh and RemoveAll do nothing, so the rows fixed in the constructor stay as they are.
    ''' </summary>
    Public Sub Refresh() Implements ObvaNex.Library.ITable.Refresh

    End Sub

    Public Sub RemoveAll() Implements ObvaNex.Library.ITable.RemoveAll

    End Sub

    Public ReadOnly Property TypeQuerySQL() As ObvaNex.Library.TypeQuerySQL Implements ObvaNex.Library.ITable.TypeQuerySQL
        Get
            Return 0
        End Get
    End Property

    Private Sub Updates(ByRef Filter As ObvaNex.Library.FiltersDefinition, ByRef Values As ObvaNex.Library.ValuesDefinition) Implements ObvaNex.Library.ITable.Updates

    End Sub

    Private Sub Add(ByRef Codes As ObvaNex.Library.CopyDefinition) Implements ObvaNex.Library.ITable1.Add

    End Sub

    Private Sub Add_1(ByVal Code As String, Optional ByRef Row As ObvaNex.Library.Row = Nothing) Implements ObvaNex.Library.ITable1.Add

    End Sub

    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.ITable.AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property

    ''' <summary>
    ''' The getter mirrors the source table and the setter ignores its value, so reads always give
    ''' the source's setting. The CodeDelimitation and CodeFormat pairs below work the same way.
    ''' </summary>
    Private Property ITable1_AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.ITable1.AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.ITable.CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Private Property ITable1_CodeDelimitation() As String Implements ObvaNex.Library.ITable1.CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Always returns an empty string, and assignments are discarded.
    ''' </summary>
    Private Property CodeDelimitationReplacement() As String Implements ObvaNex.Library.ITable1.CodeDelimitationReplacement
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.ITable.CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Private Property ITable1_CodeFormat() As String Implements ObvaNex.Library.ITable1.CodeFormat
        Get
            Return sData.CodeFormat
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Returns the code unchanged, whatever CodeFormat holds.
    ''' </summary>
    Private Function GetFormatedCode(ByVal Code As String) As String Implements ObvaNex.Library.ITable.GetFormatedCode
        Return Code
    End Function

    ''' <summary>
    ''' Returns Nothing for any filter, so callers must test for Nothing rather than for an empty
    ''' array.
    ''' </summary>
    Private Function GetKeys(ByRef Filter As ObvaNex.Library.FiltersDefinition) As String() Implements ObvaNex.Library.ITable1.GetKeys
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new array copy of the codes in the dictionary's enumeration order. With no rows
    ''' the bounds 0 To -1 give an empty array, not Nothing.
    ''' </summary>
    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.ITable1.Keys
        Get
            Dim Returned(0 To mRows.Keys.Count - 1) As String
            mRows.Keys.CopyTo(Returned, 0)
            Return Returned
        End Get
    End Property

    Private ReadOnly Property Layout() As ObvaNex.Library.TableViewStyle.ViewStyle Implements ObvaNex.Library.ITable1.Layout
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property NotHaveTitle() As Boolean Implements ObvaNex.Library.ITable1.NotHaveTitle
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reports an integer key sort no matter what is assigned.
    ''' </summary>
    Private Property TypeSortKey() As ObvaNex.Library.eTypeSort Implements ObvaNex.Library.ITable1.TypeSortKey
        Get
            Return eTypeSort.Integer
        End Get
        Set(ByVal Value As eTypeSort)

        End Set
    End Property

    Private Sub Remove(ByRef Code() As String) Implements ObvaNex.Library.ITable1.Remove

    End Sub

    ''' <summary>
    ''' An unknown code throws KeyNotFoundException from the dictionary indexer.
    ''' </summary>
    Public ReadOnly Property Rows(ByVal Code As String) As ObvaNex.Library.Row Implements ITable1.Rows
        Get
            Return mRows(Code)
        End Get
    End Property

    Public ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object Implements ITable1.Rows
        Get
            Return mRows(Code).Item(NameOfColumn)
        End Get
    End Property

    Private Sub Update(ByVal Code As String, ByRef Values As ObvaNex.Library.ValuesDefinition) Implements ObvaNex.Library.ITable1.Update

    End Sub

    Private Sub Update_1(ByVal Code As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements ObvaNex.Library.ITable1.Update

    End Sub

    Private Sub Updates(ByRef Code() As String, ByRef Values As ObvaNex.Library.ValuesDefinition) Implements ObvaNex.Library.ITable1.Updates

    End Sub

    ''' <summary>
    ''' Columns are disposed because this object created them. The source table is only
    ''' dereferenced, not disposed, since the caller supplied it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        sData = Nothing
        If mRows IsNot Nothing Then
            mRows.Clear()
            mRows = Nothing
        End If
        If mColumns IsNot Nothing Then
            mColumns.Dispose()
            mColumns = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

End Class
