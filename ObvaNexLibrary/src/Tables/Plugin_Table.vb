''' <summary>
''' What the tables of one code share, whether their rows sit in a database (Plugin_DB) or in memory
''' (Plugin_DB_Memory): the code rules, the columns, the keys and the layout. A subclass sets the
''' protected fields in its constructor or its Initializes.
''' </summary>
Public MustInherit Class Plugin_Table
    Implements ITable1, IDisposable

    Protected MyDefPlugin As IDefinePlugin = Nothing

    Protected mNameTable As String = ""
    Protected mNameColumnOfCode As String = "Code"
    Protected mTypeColumnOfCode As ColumnTypeDefinition = ColumnTypeDefinition.String

    Protected mCodeFormat As String = ""
    Protected mCodeDelimitation As String = "."
    ''' <summary>Stands for the delimiter inside the last part of a code read from the source.</summary>
    Protected mCodeDelimitationReplacement As String = ""
    Protected mAutoResizeCodeFormat As Boolean = True

    Protected mReadOnly As Boolean = True
    Protected mNotHaveTitle As Boolean = False
    Protected mTypeSortKey As eTypeSort = eTypeSort.None
    Protected mTypeQuerySQL As TypeQuerySQL = CType(0, TypeQuerySQL)
    Protected mIndexConnexion As Integer = 0

    Protected mColumns As Columns = Nothing
    ''' <summary>The codes of the rows, in order; Nothing while the table has none.</summary>
    Protected mKeys() As String = Nothing
    Protected mLayout As TableViewStyle.ViewStyle = Nothing

    Public Overridable Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean Implements ITable.Initializes
        Me.MyDefPlugin = MyDefPlugin
        If mColumns Is Nothing Then mColumns = New Columns(mNameTable)
        If mLayout Is Nothing Then mLayout = New TableViewStyle.ViewStyle
        Return True
    End Function

    ''' <summary>
    ''' Builds mKeys from the rows.
    ''' </summary>
    Protected MustOverride Sub MakeKeys()

    ''' <summary>
    ''' Puts codes in the order of TypeSortKey: as numbers for eNumerical, else as text (a folder
    ''' then comes just before the codes under it).
    ''' </summary>
    Protected Function SortKeys(ByVal Keys As IEnumerable(Of String)) As String()
        Dim Result As New List(Of String)(Keys)
        If mTypeSortKey = eTypeSort.eNumerical Then
            Result.Sort(AddressOf CompareNumerical)
        Else
            Result.Sort(StringComparer.Ordinal)
        End If
        If Result.Count = 0 Then Return Nothing
        Return Result.ToArray
    End Function
    Private Shared Function CompareNumerical(ByVal a As String, ByVal b As String) As Integer
        Return Val(a).CompareTo(Val(b))
    End Function

#Region "Code rules"
    Public Overridable Property CodeFormat() As String Implements ITable1.CodeFormat, ITable.CodeFormat
        Get
            Return mCodeFormat
        End Get
        Set(ByVal value As String)
            mCodeFormat = value
        End Set
    End Property
    Public Overridable Property CodeDelimitation() As String Implements ITable1.CodeDelimitation, ITable.CodeDelimitation
        Get
            Return mCodeDelimitation
        End Get
        Set(ByVal value As String)
            mCodeDelimitation = value
        End Set
    End Property
    Public Overridable Property AutoResizeCodeFormat() As Boolean Implements ITable1.AutoResizeCodeFormat, ITable.AutoResizeCodeFormat
        Get
            Return mAutoResizeCodeFormat
        End Get
        Set(ByVal value As Boolean)
            mAutoResizeCodeFormat = value
        End Set
    End Property
    Public Overridable Property CodeDelimitationReplacement() As String Implements ITable1.CodeDelimitationReplacement
        Get
            Return mCodeDelimitationReplacement
        End Get
        Set(ByVal value As String)
            mCodeDelimitationReplacement = value
        End Set
    End Property
    Public Function GetFormatedCode(ByVal Code As String) As String Implements ITable.GetFormatedCode
        Return Generals.MakeFormatCode(Code, mCodeDelimitation, mCodeFormat, mAutoResizeCodeFormat)
    End Function
#End Region

    Public Overridable Property Layout() As TableViewStyle.ViewStyle Implements ITable.Layout
        Get
            Return mLayout
        End Get
        Set(ByVal value As TableViewStyle.ViewStyle)
            mLayout = value
        End Set
    End Property
    Public Property TypeSortKey() As eTypeSort Implements ITable1.TypeSortKey
        Get
            Return mTypeSortKey
        End Get
        Set(ByVal value As eTypeSort)
            mTypeSortKey = value
            If MyDefPlugin IsNot Nothing OrElse mKeys IsNot Nothing Then MakeKeys()
        End Set
    End Property
    Public ReadOnly Property NotHaveTitle() As Boolean Implements ITable1.NotHaveTitle
        Get
            Return mNotHaveTitle
        End Get
    End Property
    Public ReadOnly Property [ReadOnly]() As Boolean Implements ITable.ReadOnly
        Get
            Return mReadOnly
        End Get
    End Property
    Public ReadOnly Property Columns() As Columns Implements ITable.Columns
        Get
            Return mColumns
        End Get
    End Property
    Public ReadOnly Property IndexConnexion() As Integer Implements ITable.IndexConnexion
        Get
            Return mIndexConnexion
        End Get
    End Property
    Public ReadOnly Property TypeQuerySQL() As TypeQuerySQL Implements ITable.TypeQuerySQL
        Get
            Return mTypeQuerySQL
        End Get
    End Property
    ''' <summary>A copy: callers change the keys they get (GeneralsMat.ChangeCode sorts them renamed).</summary>
    Public Overridable ReadOnly Property Keys() As String() Implements ITable1.Keys
        Get
            Return If(mKeys Is Nothing, Nothing, CType(mKeys.Clone, String()))
        End Get
    End Property

    Public Overridable Sub Refresh() Implements ITable.Refresh
        MakeKeys()
    End Sub

    ''' <summary>
    ''' Throws when the table may not be written.
    ''' </summary>
    Protected Sub CheckWritable()
        If mReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
    End Sub

    ''' <summary>
    ''' The row of one code as the Row(Code, Column) form gives it.
    ''' </summary>
    Protected Function ValueOf(ByVal Row As Row, ByVal NameOfColumn As String) As Object
        If Row Is Nothing OrElse Not Row.ContainsKey(NameOfColumn) Then Return Nothing
        Return Row.Item(NameOfColumn)
    End Function

    Public MustOverride ReadOnly Property Count() As Integer Implements ITable.Count
    Default Public MustOverride ReadOnly Property Rows(ByVal Code As String) As Row Implements ITable1.Rows
    Default Public MustOverride ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object Implements ITable1.Rows
    Public MustOverride Function GetKeys(ByRef Filters As FiltersDefinition) As String() Implements ITable1.GetKeys
    Public MustOverride Sub Add(ByVal Code As String, Optional ByRef Row As Row = Nothing) Implements ITable1.Add
    Public MustOverride Sub Update(ByVal Code As String, ByRef Values As ValuesDefinition) Implements ITable1.Update
    Public MustOverride Sub Updates(ByRef Filter As FiltersDefinition, ByRef Values As ValuesDefinition) Implements ITable.Updates
    Public MustOverride Sub Remove(ByRef Code() As String) Implements ITable.Remove
    Public MustOverride Sub RemoveAll() Implements ITable.RemoveAll

    ''' <summary>
    ''' Copies the row of each code of Codes.Keys to the code it maps to.
    ''' </summary>
    Public Overridable Sub Add(ByRef Codes As CopyDefinition) Implements ITable1.Add
        CheckWritable()
        For Each Key As String In Codes.Keys
            Dim Source As Row = Rows(Key)
            If Source Is Nothing Then Continue For
            Dim NewRow As Row = Source.Clone
            NewRow.Item(mNameColumnOfCode) = Codes(Key)
            Add(Codes(Key), NewRow)
        Next
    End Sub

    Public Overridable Sub Update(ByVal Code As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements ITable1.Update
        Using Values As New ValuesDefinition(mColumns)
            Values.Add(NamOfColumn, Value)
            Update(Code, Values)
        End Using
    End Sub

    Public Overridable Sub Updates(ByRef Code() As String, ByRef Values As ValuesDefinition) Implements ITable1.Updates
        For Each OneCode As String In Code
            Update(OneCode, Values)
        Next
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If mColumns IsNot Nothing Then mColumns.Dispose()
        mKeys = Nothing
        MyDefPlugin = Nothing
        GC.SuppressFinalize(Me)
    End Sub
End Class
