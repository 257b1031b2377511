' Serves the PHASE table, joined to its LIGNEPH line numbered '1', as a read-only ITable/ITable1
' over an ODBC connection. Initializes builds the column map and then calls MakeKeys, which fills
' the key list, the family and sub-family folder map and the unit conversion map. Rows, Count,
' GetKeys and the filter rewriting all read that state, so Initializes (or Refresh) has to run
' first. Keys are delimited paths: FAMILLE.SFAMILLE.NOMPHASE for phases, and FAMILLE or
' FAMILLE.SFAMILLE for folder rows that are built in memory; database lookups use only the last
' segment as NOMPHASE. Every add, remove and update method throws, and the code settings cannot be
' changed.
Imports ObvaNex.Library
Imports System.Text

' Table PHASE
Public Class Works_ancien3
    Implements ITable1

    ''' <summary>
    ''' Plugin passed to Initializes; it supplies the connection, the read-only flag, the dimensions
    ''' and the error reporting used by SendErr.
    ''' </summary>
    Protected MyDefPlugin As IDefinePlugin = Nothing

    Protected mConnexion As Object = Nothing

    Protected mNameTable As String = "PHASE"
    ''' <summary>
    ''' Column that holds a phase's own code; the WHERE clauses, the COUNT and the keys all use it.
    ''' </summary>
    Protected mNameColumnOfCode As String = "NOMPHASE"
    Protected mTypeColumnOfCode As ColumnTypeDefinition = ColumnTypeDefinition.Text

    ''' <summary>
    ''' Separator between the family, sub-family and phase parts of a key; Split on it and taking
    ''' the last part gives the NOMPHASE to query.
    ''' </summary>
    Protected mCodeDelimitation As String = "."
    ''' <summary>
    ''' When not empty, this string stands in for the delimiter inside NOMPHASE values in keys, and
    ''' lookups convert it back. With the default empty value, KeysFromDB drops dots from codes and
    ''' Rows skips the reverse step.
    ''' </summary>
    Protected mCodeDelimitationReplacement As String = ""

    Protected mCodeFormat As String = ""
    Protected mAutoResizeCodeFormat As Boolean = True

    Protected mReadOnly As Boolean = True

    Protected mColumns As Columns = Nothing
    ''' <summary>
    ''' Sorted phase keys merged with folder keys by MakeKeys; stays Nothing when the PHASE query
    ''' returns no usable code.
    ''' </summary>
    Protected mKeys() As String = Nothing

    Protected mIndexConnexion As Integer = 0

    Protected mLayout As TableViewStyle.ViewStyle = Nothing

    Private mDimensions As Dimensions

    ''' <summary>
    ''' Folder key to lowercase title, for example "A" and "A.B". Lookups ignore case, so a code
    ''' that differs only in case still counts as a folder.
    ''' </summary>
    Private mFolders As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

    ''' <summary>
    ''' Unit as stored in LIGNEPH.UNITE, mapped to the unit name in mDimensions. MakeKeys fills it;
    ''' Rows and the unit filter rewriting read it.
    ''' </summary>
    Private mUnitConvertion As New SerializableDictionary(Of String, String)

    ''' <summary>
    ''' Returns False if the plugin or its connection is missing, or if building the keys fails. The
    ''' first two checks happen before any state other than MyDefPlugin is set.
    ''' </summary>
    Public Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean Implements ITable.Initializes

        If MyDefPlugin Is Nothing Then Return False

        Me.MyDefPlugin = MyDefPlugin

        ' Uses the connection at index 0; GetCommand and GetAdapter later cast it to
        ' OdbcConnection, so it has to be an ODBC connection.
        mConnexion = MyDefPlugin.Connexion(mIndexConnexion)
        If mConnexion Is Nothing Then Return False

        ' CType on a reference type throws InvalidCastException here if the plugin is any other
        ' IDefinePlugin implementation.
        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

        mReadOnly = MyDefPlugin.ReadOnly

        mColumns = New Columns(mNameTable)
        Dim Col As Column

        ' Adds property's label
        Col = mColumns.Add("Code", "NOMPHASE", mNameTable)
        ' The third argument of Add names the source table; columns sourced from LIGNEPH are read
        ' from the joined line '1'.
        Col.Type = ColumnTypeDefinition.Text
        Col.MaxLength = 30
        Col.IsPrimaryKey = True
        Col.Unique = True

        Col = mColumns.Add("Title", "DESCRIPTION", mNameTable)
        Col.Type = ColumnTypeDefinition.Text
        Col.MaxLength = 255

        Col = mColumns.Add("Description", "DESIGN", "LIGNEPH")
        Col.Type = ColumnTypeDefinition.Text

        Col = mColumns.Add("Unit", "UNITE", "LIGNEPH")
        Col.Type = ColumnTypeDefinition.Text
        Col.MaxLength = 5

        ' Price_Purchase, Price_Production and Price_Unit all read the same LIGNEPH.PRIXUNIT
        ' value.
        Col = mColumns.Add("Price_Purchase", "PRIXUNIT", "LIGNEPH")
        Col.Type = ColumnTypeDefinition.Numeric

        Col = mColumns.Add("Price_Production", "PRIXUNIT", "LIGNEPH")
        Col.Type = ColumnTypeDefinition.Numeric

        Col = mColumns.Add("Price_Unit", "PRIXUNIT", "LIGNEPH")
        Col.Type = ColumnTypeDefinition.Numeric

        Col = mColumns.Add("Price_CodeVAT", "CODETVA", mNameTable)
        Col.Type = ColumnTypeDefinition.Numeric

        Col = mColumns.Add("Price_UnitTTC", "PRIXUNITTTC", "LIGNEPH")
        Col.Type = ColumnTypeDefinition.Numeric

        Col = mColumns.Add("FAMILLE", "FAMILLE", mNameTable)
        Col.Type = ColumnTypeDefinition.Text

        Col = mColumns.Add("SFAMILLE", "SFAMILLE", mNameTable)
        Col.Type = ColumnTypeDefinition.Text

        ' Keys
        Try
            ' MakeKeys runs queries against the live connection. If one fails, the error goes to
            ' the plugin and to a message box, and False is returned even though mColumns is
            ' already built.
            MakeKeys()
        Catch ex As Exception
            Dim Err As New Exception("Error to create keys in " & mNameTable, ex)
            Me.MyDefPlugin.SendErr(Err)
            MsgBox(Err.Message)
            Return False
        End Try

        Return True

    End Function

    Public ReadOnly Property IndexConnexion As Integer Implements ITable.IndexConnexion
        Get
            Return mIndexConnexion
        End Get
    End Property

    Public ReadOnly Property TypeQuerySQL As TypeQuerySQL Implements ITable.TypeQuerySQL
        Get
            Return TypeQuerySQL.ODBC
        End Get
    End Property

    Public Property CodeDelimitation As String Implements ITable.CodeDelimitation
        Get
            Return mCodeDelimitation
        End Get
        Set(ByVal value As String)
            ' Each setter in this group throws, so the value set in the field declaration is the
            ' only one.
            Throw New ExceptionTranslated(52369, "CodeDelimitation")
        End Set
    End Property
    Public ReadOnly Property CodeDelimitation1 As String Implements ITable1.CodeDelimitation
        Get
            Return mCodeDelimitation
        End Get
    End Property

    Public Property CodeDelimitationReplacement As String Implements ITable.CodeDelimitationReplacement
        Get
            Return mCodeDelimitationReplacement
        End Get
        Set(ByVal value As String)
            Throw New ExceptionTranslated(52369, "CodeDelimitationReplacement")
        End Set
    End Property

    ''' <summary>
    ''' Overridable, but the setter still throws, so a derived class can only change what the getter
    ''' returns.
    ''' </summary>
    Public Overridable Property CodeFormat As String Implements ITable1.CodeFormat
        Get
            Return mCodeFormat
        End Get
        Set(ByVal value As String)
            Throw New ExceptionTranslated(52369, "CodeFormat")
        End Set
    End Property

    Private ReadOnly Property ITable_CodeFormat As String Implements ITable.CodeFormat
        Get
            Return mCodeFormat
        End Get
    End Property

    Public Property AutoResizeCodeFormat As Boolean Implements ITable1.AutoResizeCodeFormat
        Get
            Return mAutoResizeCodeFormat
        End Get
        Set(ByVal value As Boolean)
            Throw New ExceptionTranslated(52369, "AutoResizeCodeFormat")
        End Set
    End Property

    Private ReadOnly Property ITable_AutoResizeCodeFormat As Boolean Implements ITable.AutoResizeCodeFormat
        Get
            Return mAutoResizeCodeFormat
        End Get
    End Property

    Private Function ITable_GetFormatedCode(ByVal Code As String) As String Implements ITable.GetFormatedCode
        ' Formats the code with MakeFormatCode, passing this table so that mCodeFormat and
        ' mAutoResizeCodeFormat apply.
        Return MakeFormatCode(Code, Me)
    End Function

    Public ReadOnly Property [ReadOnly] As Boolean Implements ITable1.ReadOnly, ITable.ReadOnly
        Get
            Return mReadOnly
        End Get
    End Property

    Public ReadOnly Property NotHaveTitle As Boolean Implements ITable1.NotHaveTitle, ITable.NotHaveTitle
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Always reports ascending order; the setter discards the value.
    ''' </summary>
    Public Property TypeSortKey As eTypeSort Implements ITable.TypeSortKey
        Get
            Return eTypeSort.eTSk_Asc

        End Get
        Set(ByVal value As eTypeSort)


        End Set
    End Property

    Public Sub Add(ByVal Code As String, Optional ByRef Row As Row = Nothing) Implements ITable1.Add, ITable.Add
        ' Every mutation entry point throws, whatever mReadOnly says, so the plugin cannot write
        ' through this table.
        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub Add(ByRef Codes As CopyDefinition) Implements ITable.Add

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub Remove(ByRef Code() As String) Implements ITable1.Remove, ITable.Remove

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub RemoveAll() Implements ITable1.RemoveAll, ITable.RemoveAll

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub Update(ByVal Code As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements ITable.Update

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub Update(ByVal Code As String, ByRef Values As ValuesDefinition) Implements ITable.Update

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub Updates(ByRef Code() As String, ByRef Values As ValuesDefinition) Implements ITable1.Updates, ITable.Updates

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public Sub Updates(ByRef Filter As FiltersDefinition, ByRef Values As ValuesDefinition) Implements ITable1.Updates, ITable.Updates

        Throw New ExceptionTranslated(52324, mNameTable)

    End Sub

    Public ReadOnly Property Columns As Columns Implements ITable1.Columns, ITable.Columns
        Get
            Return mColumns
        End Get
    End Property

    ''' <summary>
    ''' Builds a full row for a key. Folder keys are answered from memory; a phase key causes one
    ''' joined query on its last segment. Returns Nothing for an empty code, for a failed quoting of
    ''' the code, or when no joined line '1' exists.
    ''' </summary>
    Public ReadOnly Property Rows(ByVal Code As String) As Row Implements ITable1.Rows, ITable.Rows
        Get

            If mColumns Is Nothing OrElse String.IsNullOrEmpty(Code) Then Return Nothing

            Dim mRow As Row = Nothing

            ' A folder row has no database record: the title comes from mFolders, and price and
            ' quantity are flagged hidden.
            If mFolders.ContainsKey(Code) Then
                mRow = New Row()
                mRow.Add1("Code", Code)
                mRow.Add1("Title", mFolders.Item(Code))
                ' Takes the unit from dimension row "008.001"; this throws if that row is absent.
                mRow.Add1("Unit", CStr(mDimensions.Rows("008.001").Item("Unit")))
                mRow.Add4("Hidden", False)
                mRow.Add4("HiddenCode", False)
                mRow.Add4("HiddenPrice", True)
                mRow.Add4("HiddenQty", True)
                Return mRow
            End If
            ' Turns replacement strings back into the delimiter so that Split sees the real path
            ' separators.
            If mCodeDelimitationReplacement.Length > 0 Then Code = Code.Replace(mCodeDelimitationReplacement, mCodeDelimitation)

            Dim Req As String
            Dim mAdapter As Common.DbDataAdapter
            Dim aCodes() As String = Split(Code, mCodeDelimitation)
            ' For example, "A.B.P1" splits into A, B and P1, and only P1 is matched against
            ' NOMPHASE; the family parts are not checked.
            Dim mCodeUnique As String = aCodes(aCodes.Length - 1)

            Req = ""
            ' Builds the select list from mColumns. Formula columns go in unbracketed, plain
            ' columns are bracketed, and an alias is added when the display name differs from
            ' NameInDB.
            For i As Integer = 0 To mColumns.Count - 1
                If mColumns(i).IsFormula Then
                    If mColumns.Item(i).NameInDB = mColumns.Item(i).Name Then
                        Req = Req & ", " & mColumns(i).NameInDB
                    Else
                        Req = Req & ", " & mColumns(i).NameInDB & " AS [" & mColumns.Item(i).Name & "]"
                    End If
                Else
                    If mColumns.Item(i).NameInDB = mColumns.Item(i).Name Then
                        Req = Req & ", [" & mColumns.Item(i).NameInDB & "]"
                    Else
                        ' NOMPHASE exists in both joined tables, so it is qualified with the table
                        ' name to avoid an ambiguous column reference.
                        Req = Req & ", " & If(mColumns.Item(i).NameInDB = mNameColumnOfCode, "[" & mNameTable & "].", "") & "[" & mColumns.Item(i).NameInDB & "] AS [" & mColumns.Item(i).Name & "]"
                    End If
                End If
            Next
            ' Drops the leading ", " that the loop put before the first column.
            Req = Req.Substring(Len(", "))
            Dim mWhere As String = "[PHASE].[" & mNameColumnOfCode & "]="
            Try
                ' GetStringForDB turns the code into the literal for the WHERE clause; if it
                ' throws, the error is reported and no row is returned.
                mWhere &= GetStringForDB(mCodeUnique)
            Catch ex As Exception
                MyDefPlugin.SendErr(ex.Message)
                Return Nothing
            End Try

            ' The LIGNE='1' condition limits the join to one line per phase, so the row combines
            ' the phase with its first line.
            Req = "SELECT " & Req & " FROM [PHASE] INNER JOIN [LIGNEPH] ON [PHASE].[NOMPHASE] = [LIGNEPH].[NOMPHASE] WHERE " & mWhere & " AND [LIGNEPH].[LIGNE]='1';"
            mAdapter = GetAdapter(Req, CType(mConnexion, Odbc.OdbcConnection))
            Dim mTable As New DataTable(mNameTable, mNameTable)
            mAdapter.Fill(mTable)
            mAdapter.Dispose()
            If mTable.Rows.Count > 0 Then
                mRow = New Row
                ' All result rows and fields are added to one Row, keyed by column caption.
                For J As Integer = 0 To mTable.Rows.Count - 1
                    For i As Integer = 0 To mTable.Columns.Count - 1
                        If mTable.Columns(i).Caption = "[PHASE].[" & mNameColumnOfCode & "]" Then
                            If mCodeDelimitationReplacement.Length > 0 Then
                                mRow.Add(mTable.Columns(i).Caption, mTable.Rows(J).Item(i).ToString.Replace(mCodeDelimitation, mCodeDelimitationReplacement))
                            Else
                                mRow.Add(mTable.Columns(i).Caption, mTable.Rows(J).Item(i).ToString)
                            End If
                        Else
                            mRow.Add(mTable.Columns(i).Caption, mTable.Rows(J).Item(i))
                        End If
                    Next i
                Next J

                ' Maps the stored unit to its dimension unit. An unknown spelling throws on the
                ' dictionary lookup and is swallowed, so the raw value is kept.
                Dim mKey As String = Convert.ToString(mRow.Item("Unit"))
                Try
                    mKey = mUnitConvertion(mKey)
                Catch ex As Exception
                End Try

                ' Code is overwritten with the caller's full path, not the bare NOMPHASE from the
                ' database. Title is lowercased to match folder titles.
                mRow.Item("Code") = Code
                mRow.Item("Title") = mRow.Item1("Title").ToLower()
                mRow.Item("Unit") = mKey
                mRow.Add4("Hidden", False)
                mRow.Add4("HiddenCode", False)
                mRow.Add4("HiddenPrice", False)
                mRow.Add4("HiddenQty", False)

            End If
            mTable.Dispose()
            Return mRow

        End Get
    End Property

    ''' <summary>
    ''' Returns a single value. "Code" is echoed back without any lookup, folder keys are answered
    ''' from memory, a known column is read by a scalar query, and the Hidden flags default to
    ''' False.
    ''' </summary>
    Public ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object Implements ITable1.Rows, ITable.Rows
        Get

            If mColumns Is Nothing OrElse String.IsNullOrEmpty(Code) Then Return Nothing

            If NameOfColumn = "Code" Then Return Code

            If mFolders.ContainsKey(Code) Then

                Select Case NameOfColumn
                    Case "Unit"
                        ' Unlike Rows(Code), this returns the raw item without CStr.
                        Return mDimensions.Rows("008.001").Item("Unit")
                    Case "Title"
                        Return mFolders.Item(Code)
                    Case "Hidden", "HiddenCode"
                        Return False
                    Case "HiddenPrice", "HiddenQty"
                        Return True
                    Case Else
                        Return Nothing
                End Select

            End If

            If mCodeDelimitationReplacement.Length > 0 Then Code = Code.Replace(mCodeDelimitationReplacement, mCodeDelimitation)
            Dim aCodes() As String = Split(Code, mCodeDelimitation)
            Dim mCodeUnique As String = aCodes(aCodes.Length - 1)

            ' Only names found in mColumns reach SQL; any other name falls through to the Select
            ' below.
            If mColumns.IndexOf(NameOfColumn) >= 0 Then
                Dim mWhere As String = "[PHASE].[" & mNameColumnOfCode & "]="
                Try
                    mWhere &= GetStringForDB(mCodeUnique)
                Catch ex As Exception
                    MyDefPlugin.SendErr(ex.Message)
                    Return Nothing
                End Try

                Dim mCommand As Common.DbCommand = Nothing
                Try
                    ' NameInDB is not table-qualified here; "Code", the one column that maps to
                    ' NOMPHASE, has already returned.
                    Dim Req As String = "SELECT [" & mColumns(mColumns.IndexOf(NameOfColumn)).NameInDB & "] FROM [PHASE] INNER JOIN [LIGNEPH] ON [PHASE].[NOMPHASE] = [LIGNEPH].[NOMPHASE] WHERE " & mWhere & " AND [LIGNEPH].[LIGNE]='1';"
                    mCommand = GetCommand(Req, CType(mConnexion, Odbc.OdbcConnection))
                    ' ExecuteScalar gives the first field of the first row, or Nothing when there
                    ' is no row.
                    Dim mValue As Object = mCommand.ExecuteScalar()
                    ' For a missing phase, mValue is Nothing and ToString throws; the Catch then
                    ' returns Nothing. The Unit value is not passed through mUnitConvertion here,
                    ' unlike in the full-row lookup.
                    If NameOfColumn = "Title" Then mValue = mValue.ToString.ToLower
                    mCommand.Dispose()
                    Return mValue
                Catch ex As Exception
                    If mCommand IsNot Nothing Then mCommand.Dispose()
                    Return Nothing
                End Try

            Else

                Select Case NameOfColumn
                    Case "Hidden", "HiddenCode", "HiddenPrice", "HiddenQty"
                        Return False
                    Case Else
                        Return Nothing
                End Select

            End If

        End Get
    End Property

    ''' <summary>
    ''' Counts non-null NOMPHASE values in PHASE alone, without the LIGNEPH join, and adds the
    ''' folder count. If the query fails, only the folders are counted.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements ITable1.Count, ITable.Count
        Get
            Dim mValue As Integer = 0
            Try
                Dim Req As String = "SELECT COUNT([" & mNameColumnOfCode & "]) FROM [PHASE];"
                Dim mCommand As Common.DbCommand = GetCommand(Req, CType(mConnexion, Odbc.OdbcConnection))
                mValue = mCommand.ExecuteScalar()
                mCommand.Dispose()
            Catch ex As Exception

            End Try
            Return mValue + mFolders.Count
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds all cached state from the database. Keys and folders are cleared first so that a
    ''' Refresh does not keep stale entries.
    ''' </summary>
    Protected Sub MakeKeys()
        mKeys = Nothing
        mFolders.Clear()
        mUnitConvertion.Clear()

        Dim Req As String = ""
        Dim mCommand As Common.DbCommand

        Req = "SELECT [FAMILLE], [SFAMILLE], [NOMPHASE] FROM [PHASE] ORDER BY [FAMILLE], [SFAMILLE], [NOMPHASE];"
        Dim mReader As Common.DbDataReader
        Dim Keys As ArrayList = KeysFromDB(Req)
        If Keys.Count > 0 Then mKeys = CType(Keys.ToArray(GetType(String)), String())

        ' Folders are collected only when at least one phase key exists, so an empty PHASE table
        ' yields no folders either.
        If mKeys IsNot Nothing Then
            Req = "SELECT [FAMILLE], [SFAMILLE] FROM [PHASE] WHERE [FAMILLE] is not null AND Len([FAMILLE])>0 ORDER BY [FAMILLE], [SFAMILLE];"
            mCommand = GetCommand(Req, CType(mConnexion, Odbc.OdbcConnection))

            mReader = mCommand.ExecuteReader
            Do While mReader.Read
                Dim mCodeFolder As String = mReader(0).ToString
                ' A NULL SFAMILLE becomes "", so that record adds only its family folder.
                Dim mCodeSubFolder As String = CStr(IIf(mReader(1) Is DBNull.Value, "", mReader(1).ToString))
                If Not mFolders.ContainsKey(mCodeFolder) Then mFolders.Add(mCodeFolder, mCodeFolder.ToLower)
                ' Sub-folder keys join family and sub-family with the delimiter, which matches the
                ' prefix that KeysFromDB gives phase keys.
                If mCodeSubFolder.Length > 0 AndAlso Not mFolders.ContainsKey(mCodeFolder & mCodeDelimitation & mCodeSubFolder) Then mFolders.Add(mCodeFolder & mCodeDelimitation & mCodeSubFolder, mCodeSubFolder.ToLower)
            Loop
            mReader.Close()
            mReader = Nothing
            mCommand.Dispose()

            ' Merges folder keys into the phase keys and sorts them. A prefix sorts before its
            ' extensions, so "A" comes before "A.B", which comes before "A.B.P1".
            Dim newKeys As New ArrayList(mKeys)
            newKeys.AddRange(mFolders.Keys)
            newKeys.Sort()
            mKeys = CType(newKeys.ToArray(GetType(String)), String())
        End If

        ' Rows with NULL or empty units are excluded by this WHERE clause; each distinct spelling
        ' is mapped once.
        Req = "SELECT [UNITE] FROM [LIGNEPH] WHERE [UNITE]<>'';"
        mCommand = GetCommand(Req, CType(mConnexion, Odbc.OdbcConnection))

        mReader = mCommand.ExecuteReader
        Do While mReader.Read
            Dim Unit As String = mReader(0).ToString
            Dim mTemp As String = Unit
            If Len(mTemp) = 0 Then mTemp = CStr(mDimensions.Rows("008.001").Item("Unit"))
            If Not mUnitConvertion.ContainsKey(Unit) Then
                ' Normalizes the stored spelling and looks for an existing dimension with that
                ' unit. If none is found, the plugin's dimensions are extended with a new
                ' dimension and unit, and the spelling maps to the normalized name.
                Dim NewU As String = DimensionsGeneric.ConvertUnit(mTemp)
                Dim mRow As Row = mDimensions.GetRowByUnit(NewU)
                If mRow Is Nothing Then
                    mUnitConvertion.Add(Unit, NewU)
                    Dim Dim10 As DimensionProtected = mDimensions.AddDimension(NewU)
                    mDimensions.AddUnit(Dim10, NewU, NewU, 1.0, 2)
                Else
                    ' A known unit maps to the dimension's own Unit name, so Rows and filters use
                    ' that spelling.
                    mUnitConvertion.Add(Unit, CStr(mRow.Item("Unit")))
                End If
            End If
        Loop
        mReader.Close()
        mReader = Nothing
        mCommand.Dispose()

    End Sub

    ''' <summary>
    ''' Runs a query that must return FAMILLE, SFAMILLE and the code in that order, and turns each
    ''' record into a delimited key. Records with a NULL code are skipped.
    ''' </summary>
    Protected Function KeysFromDB(ByVal Requete As String) As ArrayList
        Dim mKeys As New ArrayList

        Dim mCommand As Common.DbCommand = GetCommand(Requete, CType(mConnexion, Odbc.OdbcConnection))

        Dim mReader As Common.DbDataReader = mCommand.ExecuteReader
        If mReader.FieldCount = 3 Then
            Do While mReader.Read
                If mReader.Item(2) IsNot DBNull.Value Then
                    Dim MainFolder As String = CStr(IIf(mReader.Item(0) Is DBNull.Value, "", mReader.Item(0).ToString))
                    Dim SubFolder As String = CStr(IIf(mReader.Item(1) Is DBNull.Value, "", mReader.Item(1).ToString))
                    ' Replaces delimiters inside the code with the replacement string, so the last
                    ' segment of the key stays one piece when Split is applied.
                    Dim CodeFolder As String = mReader.Item(2).ToString.Replace(mCodeDelimitation, mCodeDelimitationReplacement)
                    ' Key shapes: FAMILLE.SFAMILLE.CODE, FAMILLE.CODE when there is no sub-family,
                    ' and CODE alone when there is no family, even if SFAMILLE is set.
                    If MainFolder.Length > 0 Then
                        If SubFolder.Length > 0 Then
                            mKeys.Add(MainFolder & mCodeDelimitation & SubFolder & mCodeDelimitation & CodeFolder)
                        Else
                            mKeys.Add(MainFolder & mCodeDelimitation & CodeFolder)
                        End If
                    Else
                        mKeys.Add(CodeFolder)
                    End If
                End If
            Loop
        Else
            ' When the query does not return exactly three fields, the error is reported and an
            ' empty list is still returned.
            MyDefPlugin.SendErr("You can set FAMILLE, SFAMILLE and NOMPHASE in the 'Requete'")
        End If
        mReader.Close()
        mReader = Nothing
        mCommand.Dispose()
        Return mKeys
    End Function

    Public ReadOnly Property Keys() As String() Implements ITable.Keys
        Get
            Return mKeys
        End Get
    End Property

    ''' <summary>
    ''' Returns the phase keys that match the filters, in the same shape as Keys but without folder
    ''' keys. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetKeys(ByRef Filters As FiltersDefinition) As String() Implements ITable.GetKeys

        Try
            ' Rewrites unit and code values in place before the SQL is built. A failure is
            ' reported, and the query still runs with whatever rewriting was done.
            UpdateCodeAndUnitInFilter(Filters)
        Catch ex As Exception
            MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
        End Try

        Dim List As New ArrayList

        Dim bSQL As New StringBuilder("SELECT [PHASE].[FAMILLE], [PHASE].[SFAMILLE], [PHASE].[" & mNameColumnOfCode & "] FROM ")
        Dim mWhere As String = ""
        If Filters IsNot Nothing AndAlso Filters.Count > 0 Then mWhere = Filters.ToSQL(TypeQuerySQL.ODBC)
        ' These columns live in LIGNEPH, so references to them under PHASE are retargeted to the
        ' joined table by text replacement.
        mWhere = mWhere.Replace("[PHASE].[UNITE]", "[LIGNEPH].[UNITE]")
        mWhere = mWhere.Replace("[PHASE].[PRIXUNIT]", "[LIGNEPH].[PRIXUNIT]")
        mWhere = mWhere.Replace("[PHASE].[PRIXUNITTTC]", "[LIGNEPH].[PRIXUNITTTC]")
        mWhere = mWhere.Replace("[PHASE].[DESIGN]", "[LIGNEPH].[DESIGN]")
        If Len(mWhere) = 0 Then
            bSQL.Append("[PHASE] INNER JOIN [LIGNEPH] ON [PHASE].[NOMPHASE] = [LIGNEPH].[NOMPHASE] WHERE [LIGNEPH].[LIGNE]='1'")
        Else
            ' Uses the FROM clause produced by the filters, with PHASE expanded into the same join
            ' used everywhere else.
            Dim From As String = Filters.ToSQL_From(TypeQuerySQL.ODBC, "")
            From = From.Replace("[PHASE]", " [PHASE] INNER JOIN [LIGNEPH] ON [PHASE].[NOMPHASE] = [LIGNEPH].[NOMPHASE] ")
            bSQL.Append(From & " WHERE (" & mWhere & ") AND [LIGNEPH].[LIGNE]='1'")
        End If
        ' Orders the rows like the MakeKeys query, so the keys group by family and sub-family.
        bSQL.Append(" ORDER BY [PHASE].[FAMILLE], [PHASE].[SFAMILLE], [" & mNameTable & "].[" & mNameColumnOfCode & "];")

        mWhere = bSQL.ToString

        List = KeysFromDB(mWhere)

        If List.Count > 0 Then
            Return CType(List.ToArray(GetType(String)), String())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Rewrites filters so that they work against the stored data. Unit filters are widened to
    ''' every stored spelling of the unit, and Code filters that are not folders are reduced to
    ''' their NOMPHASE. Sub-filters are handled recursively.
    ''' </summary>
    Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As FiltersDefinition)
        If Filters Is Nothing Then Return

        ' The same index J is used in both arrays to pair a stored spelling with its dimension
        ' unit.
        Dim mKeysUnitConvert() As String = mUnitConvertion.ToKeysArray()
        Dim mValuesUnitConvert() As String = mUnitConvertion.ToValuesArray()


        ' A VB For loop evaluates its bound once, so filters appended inside the loop are not
        ' visited again.
        For i As Integer = 0 To Filters.Count - 1
            If Filters(i).NameOfColumn = "Unit" Then
                For J As Integer = 0 To mValuesUnitConvert.Length - 1
                    ' A filter on a dimension unit gets a sibling filter, with the same
                    ' condition and operator, for every stored spelling that maps to it. For
                    ' example, a filter on "m²" also matches rows stored as "M2": an equal
                    ' filter and its siblings join with Or, since a row holds one spelling.
                    If mValuesUnitConvert(J) = Filters(i).Value1 Then
                        If Filters(i).Operator = FilterOperator.Equal Then Filters(i).Condition = FilterCondition.Or
                        Filters.Add(Filters(i).Condition, Filters(i).NameOfColumn, Filters(i).Operator, mKeysUnitConvert(J))
                    End If
                Next J
            ElseIf Filters(i).NameOfColumn = "Code" AndAlso Not mFolders.ContainsKey(Filters(i).Value1) Then
                ' For example, a Code filter on "A.B.P1" becomes "P1", because PHASE stores only
                ' the last segment.
                Dim aValue() As String = Split(Filters(i).Value1, mCodeDelimitation)
                Dim mValue As String = aValue(aValue.Length - 1)
                Filters(i).Value = mValue
            End If

            ' Recurses into the sub-filter; Nothing ends the recursion at the guard above.
            UpdateCodeAndUnitInFilter(Filters(i).SubFilter)
        Next i
    End Sub

    Private ReadOnly Property ITable1_Layout As TableViewStyle.ViewStyle Implements ITable1.Layout
        Get
            Return mLayout
        End Get
    End Property

    Public Sub Refresh() Implements ITable.Refresh

        ' Rebuilds keys, folders and unit mappings, and may add dimensions for units it has not
        ' seen before.
        MakeKeys()

    End Sub

    Private Function AddParameter(ByVal NameColumn As String, ByVal Value As Object) As Object

        Return New Odbc.OdbcParameter("@" & NameColumn, Value)

    End Function

    ''' <summary>
    ''' Both factories cast the stored connection to ODBC; this matches TypeQuerySQL, which reports
    ''' ODBC.
    ''' </summary>
    Private Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As Odbc.OdbcConnection) As Common.DbDataAdapter

        Return New Odbc.OdbcDataAdapter(Requete, Connexion)

    End Function

    Private Shared Function GetAdapter(ByVal Command As Odbc.OdbcCommand) As Common.DbDataAdapter

        Return New Odbc.OdbcDataAdapter(Command)

    End Function

    Private Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As Odbc.OdbcConnection) As Common.DbCommand

        Return New Odbc.OdbcCommand(Requete, Connexion)

    End Function

    Private Shared Function AddParameter(ByVal Command As Odbc.OdbcCommand, ByVal NameColumn As String, ByVal Value As Object) As Odbc.OdbcParameter

        Dim Parameter As New Odbc.OdbcParameter("@" & NameColumn, Value)
        If Command IsNot Nothing Then Command.Parameters.Add(Parameter)
        Return Parameter

    End Function

End Class
