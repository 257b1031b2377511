' Presents phases from the PHASE table, joined to line '1' of LIGNEPH, as a read-only tree. Family
' and family.subfamily folders sit beside product codes of the form family.subfamily.phase.
' MakeKeys builds the folder dictionary, the sorted key list and a map from database units to
' application units, and registers unknown units in the shared Dimensions. Count, both Rows
' properties and filter conversion read that state, so their folder and unit handling depends on
' MakeKeys having run. Rows answers folders from the dictionary and products by passing the last
' code segment to the base class, then rewriting the result.
Imports System.Collections, System.Collections.Generic

Public Class Works : Inherits Library.Plugin_DB
	Public Sub New()
		MyBase.mCodeFormat = ""
		' The '.' delimiter separates family, subfamily and phase in every code; no code format is
		' imposed.
		MyBase.mCodeDelimitation = "."
		MyBase.mAutoResizeCodeFormat = False
		MyBase.mReadOnly = True
	End Sub
	
#Region " Interface "
	''' <summary>
	''' Unit catalogue taken from the plugin definition in Initializes; it supplies the default unit
	''' and receives units found only in LIGNEPH.
	''' </summary>
	Private mDimensions As Dimensions
	''' <summary>
	''' Maps a folder code to its lowercase title, e.g. 'A' and 'A.B'; lookups ignore case, so codes
	''' that differ only in case count as one folder.
	''' </summary>
	Private mFolders As New Dictionary(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)
	''' <summary>
	''' Maps a unit as stored in LIGNEPH.UNITE to the application unit name; filled by MakeKeys.
	''' </summary>
	Private mUnitConvertion As New Library.SerializableDictionary(Of String, String)
	
	Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
		' The cast requires the definition to be this project's DefinePlugin; any other type
		' throws.
		mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

		MyBase.mNameTable = "PHASE"
		MyBase.JoinedTable = "[PHASE] INNER JOIN [LIGNEPH] ON [PHASE].[NOMPHASE] = [LIGNEPH].[NOMPHASE]"
		MyBase.AddWhere = "[LIGNEPH].[LIGNE]='1'"
		
		MyBase.mNameColumnOfCode = "NOMPHASE"
		MyBase.mTypeQuerySQL = Library.TypeQuerySQL.Reader
		
		MyBase.mConvertNameColumns.Add("NOMPHASE", "Code", MyBase.mNameTable)
		MyBase.mConvertNameColumns.Add("DESCRIPTION", "Title", MyBase.mNameTable)
		' Description, unit and prices are read from the line table, while code, title and VAT
		' code stay on PHASE.
		MyBase.mConvertNameColumns.Add("DESIGN", "Description", "LIGNEPH")
		MyBase.mConvertNameColumns.Add("UNITE", "Unit", "LIGNEPH")

		MyBase.mConvertNameColumns.Add("PRIXUNIT", "Price_Purchase", "LIGNEPH")
		MyBase.mConvertNameColumns.Add("CODETVA", "Price_CodeVAT", MyBase.mNameTable)
		MyBase.mConvertNameColumns.Add("PRIXUNITTTC", "Price_UnitTTC", "LIGNEPH")
		
		If Not MyBase.Initializes(MyDefPlugin) Then Return False
		
		' Drops the NOMPHASE1 column so the phase name is offered once, as the code column.
		MyBase.mColumns.Remove(MyBase.mColumns.IndexOf("NOMPHASE1"))
		
		'Correct name table of columns
		Dim Adapter As Data.Common.DbDataAdapter = GetAdapter("SELECT TOP 1 * FROM [LIGNEPH];", MyBase.mConnexion)
		Dim Table As New Data.DataTable(MyBase.mNameTable, MyBase.mNameTable)
		Adapter.Fill(Table)
		Adapter.Dispose()
		' One LIGNEPH row is read only to learn its column names. Each matching column except
		' NOMPHASE, which stays on PHASE, is then qualified with LIGNEPH.
		For i As Integer = 0 To Table.Columns.Count - 1
			If Table.Columns(i).ColumnName <> "NOMPHASE" Then
				Dim Idx As Integer = MyBase.mColumns.IndexOf(Table.Columns(i).ColumnName)
				If Idx >= 0 Then
					MyBase.mColumns(Idx).NameOfTable = "LIGNEPH"
				End If
			End If
		Next
		Table.Dispose()

		Return True
	End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Dim iCount As Integer = 0
            Dim QuerySQL As String
            Try
                ' Counts only phases that have both a family and a subfamily, the same condition
                ' MakeKeys uses for product keys; on any error the count stays 0.
                QuerySQL = "SELECT COUNT([" & mNameColumnOfCode & "]) FROM [PHASE] WHERE [PHASE].[FAMILLE] is not null AND Len([PHASE].[FAMILLE])>0 AND [PHASE].[SFAMILLE] is not null AND Len([PHASE].[SFAMILLE])>0;"
                Dim CMDSQL As Data.Common.DbCommand = GetCommand(QuerySQL, MyBase.mConnexion)
                iCount = CInt(CMDSQL.ExecuteScalar())
                CMDSQL.Dispose()
            Catch ex As Exception
            End Try
            ' Folder entries come from mFolders, so the total includes them only after MakeKeys
            ' has filled it.
            Return iCount + mFolders.Count 'Index / Works
        End Get
    End Property
	
	Protected Overrides Sub MakeKeys()
		' All three caches are rebuilt from scratch on each call.
		mKeys = Nothing
		mFolders.Clear()
		mUnitConvertion.Clear()
		
		Dim CMDSQL As Data.Common.DbCommand
		Dim QuerySQL As String = ""
		Dim DR As Data.Common.DbDataReader
		
		' Family and subfamily each carry a trailing delimiter before the phase name, giving keys
		' such as 'A.B.P1' for family 'A', subfamily 'B', phase 'P1'.
		QuerySQL = "SELECT [FAMILLE] + '" & mCodeDelimitation & "', [SFAMILLE] + '" & mCodeDelimitation & "', [NOMPHASE] FROM [PHASE] WHERE [PHASE].[FAMILLE] is not null AND Len([PHASE].[FAMILLE])>0 AND [PHASE].[SFAMILLE] is not null AND Len([PHASE].[SFAMILLE])>0;"
		Dim AL As ArrayList = KeysFromDB(QuerySQL)
		If AL.Count > 0 Then mKeys = CType(AL.ToArray(GetType(String)), String())
		
		' Folders are gathered only when at least one product key exists; otherwise mKeys stays
		' Nothing and mFolders stays empty.
		If mKeys IsNot Nothing Then
			' This query also keeps phases without a subfamily, so a family folder is added even
			' then; the empty subfolder is skipped by the length check below.
			QuerySQL = "SELECT [FAMILLE], [SFAMILLE] FROM [PHASE] WHERE [FAMILLE] is not null AND Len([FAMILLE])>0 ORDER BY [FAMILLE], [SFAMILLE];"
			CMDSQL = GetCommand(QuerySQL, MyBase.mConnexion)
			DR = CMDSQL.ExecuteReader()
			Dim Folder, SubFolder As String
			Do While DR.Read
				Folder = DR.Item(0).ToString()
				SubFolder = CStr(IIf(DR.Item(1) Is System.DBNull.Value, "", DR.Item(1).ToString()))
				' Family 'A' with subfamily 'B' adds 'A' titled 'a' and 'A.B' titled 'b'; repeats
				' across phases are skipped.
				If Not mFolders.ContainsKey(Folder) Then mFolders.Add(Folder, Folder.ToLower())
				If (SubFolder.Length > 0) AndAlso (Not mFolders.ContainsKey(Folder & mCodeDelimitation & SubFolder)) Then mFolders.Add(Folder & mCodeDelimitation & SubFolder, SubFolder.ToLower())
			Loop
			DR.Close()
			DR = Nothing
			CMDSQL.Dispose()
			
			' Merging and sorting places folders beside their contents, e.g. 'A', 'A.B', 'A.B.P1'
			' in that order.
			Dim KeysList As New ArrayList(mKeys)
			KeysList.AddRange(mFolders.Keys)
			KeysList.Sort()
			mKeys = CType(KeysList.ToArray(GetType(String)), String())
		End If
		
		QuerySQL = "SELECT [UNITE] FROM [LIGNEPH];"
		CMDSQL = GetCommand(QuerySQL, MyBase.mConnexion)
		DR = CMDSQL.ExecuteReader()
		Dim Unit As String
		Do While DR.Read
			Unit = DR.Item(0).ToString()
			Dim UnitCompare As String = Unit
			
			' An empty unit is resolved through the default unit of dimension row '008.001', but
			' the map key stays the empty string, so rows with no unit convert to that default.
			If (Len(UnitCompare) = 0) Then UnitCompare = CStr(mDimensions.Rows("008.001").Item("Unit"))
			If Not mUnitConvertion.ContainsKey(Unit) Then
				Dim NewUnit As String = Library.DimensionsGeneric.ConvertUnit(UnitCompare)
				Dim Row As Library.Row = mDimensions.GetRowByUnit(NewUnit)
				' A unit with no match is registered as a new dimension holding one unit with
				' factor 1.0, and it maps to its own converted name.
				If Row Is Nothing Then
					mUnitConvertion.Add(Unit, NewUnit)
					Dim Scale As Library.DimensionProtected = mDimensions.AddDimension(NewUnit)
					mDimensions.AddUnit(Scale, NewUnit, NewUnit, 1.0#, 2)
				Else
					mUnitConvertion.Add(Unit, CStr(Row.Item("Unit")))
				End If
			End If
		Loop
		DR.Close()
		DR = Nothing
		CMDSQL.Dispose()
	End Sub
	
	Public Overrides Function GetKeys(ByRef Filters As Library.FiltersDefinition) As String()
		Try
			UpdateCodeAndUnitInFilter(Filters)
		Catch ex As Exception
			MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
		End Try
		' Conversion errors are reported, but the query still runs with whatever filters were
		' already rewritten.
		Return MyBase.GetKeys(Filters, "[PHASE].[FAMILLE] + '" & mCodeDelimitation & "', [PHASE].[SFAMILLE] + '" & mCodeDelimitation & "'")
	End Function
	
	Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As Library.FiltersDefinition)
		If Filters Is Nothing Then Exit Sub
		
		' Index x pairs a database unit in KeysUnit with its application unit in ValuesUnit.
		Dim KeysUnit As String() = mUnitConvertion.ToKeysArray
		Dim ValuesUnit As String() = mUnitConvertion.ToValuesArray
		
		For i As Integer = 0 To Filters.Count - 1
			Select Case Filters.Item(i).NameOfColumn
				Case "Unit"
					For x As Integer = 0 To ValuesUnit.Length - 1
						' Each database unit that maps to the filtered application unit adds a
						' copy of the filter. The loop bound is fixed at entry, so added filters
						' are not revisited. An equal filter and its copies join with Or, since a
						' row holds one unit.
						If ValuesUnit(x) = Filters.Item(i).Value1 Then
							If Filters.Item(i).Operator = Library.FilterOperator.Equal Then Filters.Item(i).Condition = Library.FilterCondition.Or
							Filters.Add(Filters.Item(i).Condition, Filters.Item(i).NameOfColumn, Filters.Item(i).Operator, KeysUnit(x))
						End If
					Next
				Case "Code"
					' Product codes are reduced to the phase name the database holds, e.g.
					' 'A.B.P1' becomes 'P1'; folder codes are kept as they are.
					If Not mFolders.ContainsKey(Filters.Item(i).Value1) Then
						Dim Parts() As String = Split(Filters.Item(i).Value1, mCodeDelimitation)
						Dim Code As String = Parts(Parts.Length - 1)
						Filters.Item(i).Value = Code
					End If
			End Select
			
			' Recurses into nested filters; a Nothing subfilter returns at the first check.
			UpdateCodeAndUnitInFilter(Filters.Item(i).SubFilter)
		Next
	End Sub
	
	Default Public Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
		Get
			' The code is returned as given for folders and products alike.
			If NameOfColumn = "Code" Then Return Code
			
			' Folders have no database row: they report the default unit and their lowercase
			' title, and they hide price and quantity.
			If mFolders.ContainsKey(Code) Then
				If NameOfColumn = "Unit" Then
					Return mDimensions.Rows("008.001").Item("Unit")
				ElseIf NameOfColumn = "Code" Then
					Return Code
				ElseIf NameOfColumn = "Title" Then
					Return mFolders.Item(Code)
				ElseIf NameOfColumn = "Hidden" Then
					Return False
				ElseIf NameOfColumn = "HiddenCode" Then
					Return False
				ElseIf NameOfColumn = "HiddenPrice" Then
					Return True
				ElseIf NameOfColumn = "HiddenQty" Then
					Return True
				Else
					Return Nothing
				End If
			End If
			
			Dim Parts() As String = Split(Code, mCodeDelimitation)
			Dim CodeProduct As String = Parts(Parts.Length - 1)
			
			Dim Value As Object
			If NameOfColumn = "Unit" Then
				' If the map lookup fails, the raw database unit is returned unchanged.
				Dim Unit As String = Convert.ToString(MyBase.Rows(CodeProduct, NameOfColumn))
				Try
					Unit = mUnitConvertion.Item(Unit)
				Catch ex As Exception
				End Try
				Return Unit
			ElseIf NameOfColumn = "Title" Then
				Try
					' Titles are lowercased; an empty value or a failed lookup yields a single
					' space instead.
					Dim str As String = CStr(MyBase.Rows(CodeProduct, NameOfColumn))
					If Len(str) = 0 Then str = " "
					Value = str.ToLower
				Catch ex As Exception
					Value = " "
				End Try
			ElseIf NameOfColumn = "Reference" Then
				Return CodeProduct
			ElseIf NameOfColumn = "Price_Production" Then
				' Production and unit prices both come from the purchase price.
				Return MyBase.Rows(CodeProduct, "Price_Purchase")
			ElseIf NameOfColumn = "Price_Unit" Then
				Return MyBase.Rows(CodeProduct, "Price_Purchase")
			ElseIf NameOfColumn = "Hidden" Then
				Return False
			ElseIf NameOfColumn = "HiddenCode" Then
				Return False
			ElseIf NameOfColumn = "HiddenPrice" Then
				Return False
			ElseIf NameOfColumn = "HiddenQty" Then
				Return False
			Else
				' Any other column is read from the base row, and an error returns Nothing.
				Try
					Value = MyBase.Rows(CodeProduct, NameOfColumn)
				Catch ex As Exception
					Value = Nothing
				End Try
			End If
			
			Return Value
		End Get
	End Property
	
	Default Public Overrides ReadOnly Property Rows(ByVal Code As String) As Library.Row
		Get
			Dim Row As Library.Row = Nothing
			
			' Builds a row for a folder with the same values the column-wise Rows property
			' returns.
			If mFolders.ContainsKey(Code) Then
				Row = New Library.Row()
				Row.Add1("Code", Code)
				Row.Add1("Title", mFolders.Item(Code))
				Row.Add1("Unit", CStr(mDimensions.Rows("008.001").Item("Unit")))
				
				Row.Add4("Hidden", False)
				Row.Add4("HiddenCode", False)
				Row.Add4("HiddenPrice", True)
				Row.Add4("HiddenQty", True)
			Else
				Dim Parts() As String = Split(Code, mCodeDelimitation)
				Dim CodeProduct As String = Parts(Parts.Length - 1)
				
				' The base class knows phases only by name, so it is queried with the last code
				' segment; Nothing means no such phase.
				Row = MyBase.Rows(CodeProduct)
				If Row Is Nothing Then Return Nothing
				
				' Replaces the bare phase name with the full delimited code, so the row matches
				' its key.
				Row.Remove("Code")
				Row.Add1("Code", Code)
				Row.Item("Title") = Row.Item1("Title").ToLower
				Dim Unit As String = Convert.ToString(Row.Item("Unit"))
				Try
					Unit = mUnitConvertion.Item(Unit)
				Catch ex As Exception
				End Try
				Row.Item("Unit") = Unit
				Row.Item("Reference") = CodeProduct
				' Both derived prices copy the purchase price as a Double.
				Row.Add3("Price_Production", CDbl(Row.Item("Price_Purchase")))
				Row.Add3("Price_Unit", CDbl(Row.Item("Price_Purchase")))

				Row.Add4("Hidden", False)
				Row.Add4("HiddenCode", False)
				' Unlike folders, product rows show price and quantity.
				Row.Add4("HiddenPrice", False)
				Row.Add4("HiddenQty", False)
			End If

		    Return Row
		End Get
	End Property
#End Region
End Class
