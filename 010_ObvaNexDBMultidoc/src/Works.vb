' Presents the Hierarchie table of an Access database as a read-only source of keys written as
' dotted positions. Initializes records the database version and sets the table and column names;
' the version then picks tables and columns in every query. MakeKeys loads the Hierarchie rows
' into a private MyDictionary that turns parent Ids into dotted positions, and maps each database
' unit to a catalogue unit, adding a dimension for any unit the catalogue lacks. GetKeys rewrites
' the filters through that unit map, turns them into SQL for the version and returns the matching
' Ids as positions. MakeKeys must run before GetKeys or Count return useful results.
Imports System.Data.Common
Imports System.Text
Imports ObvaNex.Library

Public Class Works
	Inherits Plugin_DB
	' Variables
	Private mDimensions As Dimensions
	Private mVats As Vats
	''' <summary>
	''' Key is the unit text as stored in the database; value is the catalogue unit it resolves to.
	''' UpdateCodeAndUnitInFilter reads this map from value back to key.
	''' </summary>
	Private mUnitConvertion As New SerializableDictionary( Of String, String )
	''' <summary>
	''' Id-to-position map rebuilt by KeysFromDB on each MakeKeys call; GetKeys keeps only Ids found
	''' here.
	''' </summary>
	Private mKeys2 As MyDictionary
	''' <summary>
	''' Description query with {0} standing for a Hierarchie Id; the version chooses the table it
	''' reads.
	''' </summary>
	Private ReqDescriptif As String = ""
	Private VersionDB As Integer
	''' <summary>
	''' Number of rows whose parent chain never reaches the root, as left by the last KeysFromDB
	''' run; Count subtracts it.
	''' </summary>
	Private Orphelin As Integer = 0

	Public Sub New()
		Me.mCodeFormat = ""
		Me.mCodeDelimitation = "."
		Me.mAutoResizeCodeFormat = False
		Me.mReadOnly = True
		Me.mTypeSortKey = eTypeSort.eNumerical
	End Sub

	' -----------------------------------------------------------
	' Fonction permettant de fournir une instance de la classe
	'   * MyDefPlugin : paramètre de struct ré-initialisé
	' -----------------------------------------------------------
	Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
		Me.mDimensions = DirectCast(MyDefPlugin, DefinePlugin).Dimensions
		Me.mVats = DirectCast(MyDefPlugin, DefinePlugin).Vats
		Me.VersionDB = DirectCast(MyDefPlugin, DefinePlugin).VersionDB
		Me.mTypeQuerySQL = Library.TypeQuerySQL.MSAccess
		Me.mNameTable = "Hierarchie"
		Me.mNameColumnOfCode = "Id"
		Me.mTypeColumnOfCode = ColumnTypeDefinition.eId
		Me.mConvertNameColumns.Add( "Id", "Code", Me.mNameTable )
		' Versions below 11 hold the title in Titre, while later ones use Libelle and also expose
		' Type.
		If Me.VersionDB < 11 Then
			Me.mConvertNameColumns.Add( "Titre", "Title", Me.mNameTable )
		Else
			Me.mConvertNameColumns.Add( "Libelle", "Title", Me.mNameTable )
			Me.mConvertNameColumns.Add( "Type", "TypeMultidoc", Me.mNameTable )
		End If
		If Not MyBase.Initializes(MyDefPlugin) Then Return False
		If Me.VersionDB = 9 Then
			ReqDescriptif = "SELECT [DescriptifQTF].[Descriptif] AS [Description] FROM [DescriptifQTF] INNER JOIN [HIERARCHIE] ON [DescriptifQTF].[Id]=[HIERARCHIE].[IdDescriptif] WHERE [HIERARCHIE].[Id]={0};"
		Else
			ReqDescriptif = "SELECT [Descriptif].[Descriptif] AS [Description] FROM [Descriptif] INNER JOIN [HIERARCHIE] ON [Descriptif].[Id]=[HIERARCHIE].[IdDescriptif] WHERE [HIERARCHIE].[Id]={0};"
		End If

		Return True
	End Function

	''' <summary>
	''' mKeys receives the display positions in key order, or Nothing when no row was kept.
	''' </summary>
	Protected Overrides Sub MakeKeys()
		mKeys = Nothing
		Me.mUnitConvertion.Clear()
		Dim reqSql As String = ""
		Dim Code As String
		Dim Unit As String
		Dim UnitObvaNex As String
		Dim ResValeurs As DbDataReader
		Dim ResUnites As DbDataReader
		Dim NewDimens As DimensionProtected

		reqSql = "SELECT [Numero], [" + Me.mNameColumnOfCode + "], [IdPere] FROM [" + Me.mNameTable + "] ORDER BY [IdPere], [Numero];"
		Using commande As DbCommand = MyBase.GetCommand(reqSql, MyBase.mConnexion)
			Me.KeysFromDB(commande, mKeys2)
		End Using
		If mKeys2.Count = 0 Then
			mKeys = Nothing
			mKeys = Nothing
		Else
			mKeys = mKeys2.ToShows()
		End If

		If VersionDB < 11 Then
			reqSql = "SELECT [Unite] FROM [Quantitatif] ORDER BY [Unite];"

			Using cmdUnite As DbCommand = MyBase.GetCommand(reqSql, MyBase.mConnexion)
				ResValeurs = cmdUnite.ExecuteReader()
				Using ResValeurs
					While ResValeurs.Read()
						Unit = ResValeurs(0).ToString
						UnitObvaNex = Unit
						' An empty unit is converted through the unit of dimension row "008.001",
						' but the map key stays the empty text, so empty database units still
						' resolve.
						If Len(UnitObvaNex) = 0 Then UnitObvaNex = Me.mDimensions.Rows("008.001")("Unit")
						' Quantitatif repeats units across rows, so only the first sighting of
						' each unit is converted.
						If Not mUnitConvertion.ContainsKey(Unit) Then
							'--- Verification si l'unité du catalogue ObvaNex ne posséderai pas un synonyme de l'unité de la base de données
							Code = DimensionsGeneric.ConvertUnit(UnitObvaNex)
							Dim Row As Row = Me.mDimensions.GetRowByUnit(Code)
							' No catalogue dimension uses the converted unit, so a dimension named
							' after it is created, with 2 in the slot the newer branch fills from
							' Decimale.
							If Row Is Nothing Then
								Me.mUnitConvertion.Add(Unit, Code)
								NewDimens = Me.mDimensions.AddDimension(Code)
								Me.mDimensions.AddUnit(NewDimens, Code, Code, 1, 2)
							Else
								Me.mUnitConvertion.Add(Unit, Row.Item("Unit"))
							End If
						End If
					End While
				End Using
			End Using
		Else
			' From version 11 units have their own table, which also supplies the name (Nom) and
			' the number of decimals (Decimale) for any dimension created.
			reqSql = "SELECT * FROM [UNITE] ORDER BY [Id];"

			Using cmdUnite As DbCommand = MyBase.GetCommand(reqSql, MyBase.mConnexion)
				ResUnites = cmdUnite.ExecuteReader()
				Using ResUnites
					While ResUnites.Read()
						UnitObvaNex = ResUnites("Sigle").ToString
						If Len(UnitObvaNex) = 0 Then UnitObvaNex = Me.mDimensions.Rows("008.001")("Unit")
						If Not mUnitConvertion.ContainsKey(ResUnites("Sigle").ToString) Then
							'--- Verification si l'unité du catalogue ObvaNex ne posséderai pas un synonyme de l'unité de la base de données
							Code = DimensionsGeneric.ConvertUnit(UnitObvaNex)
							Dim Row As Row = Me.mDimensions.GetRowByUnit(Code)
							If Row Is Nothing Then
								Me.mUnitConvertion.Add(ResUnites("Sigle").ToString, Code)
								NewDimens = Me.mDimensions.AddDimension(ResUnites("Nom").ToString)
								Me.mDimensions.AddUnit(NewDimens, ResUnites("Nom").ToString, Code, 1, CType(ResUnites("Decimale").ToString, Integer))
							Else
								Me.mUnitConvertion.Add(ResUnites("Sigle").ToString, Row.Item("Unit"))
							End If
						End If
					End While
				End Using
			End Using
		End If
	End Sub

	''' <summary>
	''' Relies on the implicit Integer-to-String conversion of the return.
	''' </summary>
	Public Shared Function IntegerToString(ByVal Key As Integer) As String
		Return Key
	End Function

	' Colonnes lues
	'   0 = Numéro
	'   1 = Id de Position pour rechercher la clé
	'   2 = Id du Parent pour rechercher la clé
	Private Sub KeysFromDB(ByRef Commande As DbCommand, ByRef IntoKeys As MyDictionary)
		' Orphelin is reset so that Count reflects only this run.
		Me.Orphelin = 0
		IntoKeys = New MyDictionary
		Dim ListParent As New List(Of String())
		Dim ListReplace As List(Of String())
		Dim i As Integer = 0
		Using ResValeurs As DbDataReader = Commande.ExecuteReader()
			While ResValeurs.Read()
				' Rows with Id 1 or 2 are never entries; a parent Id of 2 marks a first-level row.
				If ResValeurs(1) > 2 Then
					If ResValeurs(2) = 2 Then
						IntoKeys.Add(ResValeurs(1), ResValeurs(0))
					ElseIf IntoKeys.ContainsId(ResValeurs(2)) Then
						IntoKeys.Add(ResValeurs(1), ResValeurs(2), ResValeurs(0))
					Else
						' The parent has not been seen yet, so the row waits in the form {Numero,
						' Id, IdPere} until a later pass.
						ListParent.Add( {ResValeurs(0), ResValeurs(1), ResValeurs(2)} )
					End If
				End If
			End While
		End Using

		ListReplace = New List(Of String())
		Try
			If ListParent.Count > 0 Then
				' Each pass adds the rows whose parent is now known. For example, with Id 9 under
				' 2, Id 7 under 9 and Id 5 under 7, the order by IdPere reads 9, 5, 7: 5 is
				' deferred, then added on the first pass.
				While ListParent.Count > 0
					For i = 0 To ListParent.Count - 1
						If IntoKeys.ContainsId(ListParent(i)(2)) Then
							IntoKeys.Add(ListParent(i)(1), ListParent(i)(2), ListParent(i)(0))
						Else
							ListReplace.Add( ListParent(i) )
						End If
					Next
					' A pass that placed nothing means the remaining rows can never reach the
					' root, so they are reported as orphans and left out.
					If ListParent.Count = ListReplace.Count Then
						Dim ListOfErrors As New List(Of String)
						For i = 0 To ListParent.Count - 1
							ListOfErrors.Add( ListParent(i)(1) )
						Next
						' The Ids are compared as strings, so "10" sorts before "9".
						ListOfErrors.Sort()
						Call Me.MyDefPlugin.SendErr( "Vous avez " & ListOfErrors.Count & " ouvrages orphelin: " & Join(ListOfErrors.ToArray, ", ") & "." )
						Me.Orphelin = ListOfErrors.Count
						Exit While
					Else
						ListParent = ListReplace
						ListReplace = New List(Of String())
					End If
				End While
			End If
		Catch ex As Exception

		End Try
	End Sub

	' Retourne les clés des ouvrages, lie uniquement de 1er niveaux
	Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()
		Dim reqSql As StringBuilder
		Dim Clause As String
		Dim Res As New List(Of String)
		Dim i As Integer

		Try
			Me.UpdateCodeAndUnitInFilter( Filters )
		Catch ex As Exception
			Me.MyDefPlugin.SendErr( New Exception( "Error convertion unit.", ex ) )
		End Try

		' Version 9 reads descriptions from DescriptifQTF. Version 11 and later also join UNITE
		' and PRIX, which the version 11 column substitutions below refer to.
		If Me.VersionDB = 9 Then
			reqSql = New StringBuilder("SELECT DISTINCTROW [" & Me.mNameTable & "].[" & Me.mNameColumnOfCode & "] FROM ((HIERARCHIE LEFT JOIN TRANCHE ON HIERARCHIE.Id=TRANCHE.IdHierarchie) LEFT JOIN DescriptifQTF" _
				& " ON TRANCHE.IdQuantitatif=DescriptifQTF.Id) LEFT JOIN QUANTITATIF ON TRANCHE.IdQuantitatif=QUANTITATIF.Id")
		ElseIf Me.VersionDB = 10 Then
			reqSql = New StringBuilder("SELECT DISTINCTROW [" & Me.mNameTable & "].[" & Me.mNameColumnOfCode & "] FROM ((HIERARCHIE LEFT JOIN TRANCHE ON HIERARCHIE.Id=TRANCHE.IdHierarchie) LEFT JOIN DESCRIPTIF" _
				& " ON TRANCHE.IdQuantitatif=DESCRIPTIF.Id) LEFT JOIN QUANTITATIF ON TRANCHE.IdQuantitatif=QUANTITATIF.Id")
		Else
			reqSql = New StringBuilder("SELECT DISTINCTROW [" & Me.mNameTable & "].[" & Me.mNameColumnOfCode & "] FROM ((((HIERARCHIE LEFT JOIN TRANCHE ON HIERARCHIE.Id=TRANCHE.IdHierarchie) LEFT JOIN DESCRIPTIF" _
				& " ON TRANCHE.IdQuantitatif=DESCRIPTIF.Id) LEFT JOIN QUANTITATIF ON TRANCHE.IdQuantitatif=QUANTITATIF.Id) LEFT JOIN UNITE ON QUANTITATIF.IdUnite=UNITE.Id) LEFT JOIN PRIX ON TRANCHE.IdQuantitatif=PRIX.IdQuantitatif")
		End If

		Clause = ""
		' The clause uses bracketed catalogue column names, which the steps below replace with the
		' columns of the joined tables for this version.
		If Not Filters Is Nothing AndAlso Filters.Count > 0 Then Clause = Filters.ToSQLNoTable(Me.mTypeQuerySQL)
		If Len(Clause) > 0 Then
			If Clause.Contains("[Unit]") Then
				If Me.VersionDB <= 10 Then
					Clause = Clause.Replace("[Unit]", "QUANTITATIF.Unite")
				Else
					Clause = Clause.Replace("[Unit]", "UNITE.Sigle")
				End If
			End If
			If Clause.Contains("[Description]") Then
				If Me.VersionDB = 9 Then
					Clause = Clause.Replace("[Description]", "DescriptifQTF.Descriptif")
				Else
					Clause = Clause.Replace("[Description]", "DESCRIPTIF.Descriptif")
				End If
			End If
			If Clause.Contains("[Price_Purchase]") Then
				If Me.VersionDB <= 10 Then
					Clause = Clause.Replace("[Price_Purchase]", "QUANTITATIF.PrixUnitaire")
				Else
					Clause = Clause.Replace("[Price_Purchase]", "PRIX.Prix")
				End If
			End If
			If Clause.Contains("[Price_Production]") Then
				If Me.VersionDB <= 10 Then
					Clause = Clause.Replace("[Price_Production]", "QUANTITATIF.PrixUnitaire")
				Else
					Clause = Clause.Replace("[Price_Production]", "PRIX.Prix")
				End If
			End If
			If Clause.Contains("[Price_Unit]") Then
				If Me.VersionDB <= 10 Then
					Clause = Clause.Replace("[Price_Unit]", "QUANTITATIF.PrixUnitaire")
				Else
					Clause = Clause.Replace("[Price_Unit]", "PRIX.Prix")
				End If
			End If
			If Clause.Contains("[Price_CodeVAT]") Then
				If Me.VersionDB <= 10 Then
					Clause = Clause.Replace("[Price_CodeVAT]", "QUANTITATIF.NumTVA")
				Else
					Clause = Clause.Replace("[Price_CodeVAT]", "QUANTITATIF.IdTVA")
				End If
			End If
			' Any column still named as in the catalogue is replaced with its NameInDB.
			For i = 0 To mColumns.Count - 1
				If Clause.Contains( "[" & Me.mColumns(i).Name & "]" ) Then
					Clause = Clause.Replace( "[" & Me.mColumns(i).Name & "]", Me.mColumns(i).NameInDB )
				End If
			Next
			reqSql.Append(" WHERE " & Clause)
		End If
		reqSql.Append(" ORDER BY [IdPere], [Numero];")

		Dim dr As DbDataReader
		' Récupérer les clés de premier niveaux
		Using Command As DbCommand = MyBase.GetCommand(reqSql.ToString, MyBase.mConnexion)
			dr = Command.ExecuteReader
			Using dr
				While dr.Read()
					' Only Ids the key map holds are returned: KeysFromDB leaves out Ids not above 2
					' and orphans.
					If Me.mKeys2.ContainsId(dr(0)) Then Res.Add(dr(0))
				End While
			End Using
		End Using

		' Each Id becomes its dotted position; the sort compares strings, so "1.10" precedes
		' "1.2". No match gives Nothing, not an empty array.
		If Res.Count > 0 Then
			For i = 0 To Res.Count - 1
				Res(i) = Me.mKeys2(Res(i)).Show							' Numéro de position dans la hierarchie
			Next
			Res.Sort()
			Return Res.ToArray
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Runs before the SQL is built, so that filters on unit and code match what the database
	''' stores.
	''' </summary>
	Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As FiltersDefinition)
		If Filters Is Nothing Then Return
		Dim KeysU As String() = Me.mUnitConvertion.ToKeysArray
		Dim ValuesU As String() = Me.mUnitConvertion.ToValuesArray
		Dim tmp As String()
		Dim Code As String
		For i As Integer = 0 To Filters.Count - 1
			If Filters(i).NameOfColumn = "Unit" Then
				For j As Integer = 0 To ValuesU.Length - 1
					If ValuesU(j) = Filters(i).Value1 Then
						' Adds a filter for every database unit mapped to the filtered tool unit.
						' The For bound was evaluated once, so the added filters are not revisited
						' in this loop. An equal filter and the added ones join with Or, since a row
						' holds one unit.
						If Filters(i).Operator = FilterOperator.Equal Then Filters(i).Condition = FilterCondition.Or
						Filters.Add( Filters(i).Condition, Filters(i).NameOfColumn, Filters(i).Operator, KeysU(j) )
					End If
				Next
			End If
			' A code filter keeps only its last segment, so "3.1.12" becomes "12", which is then
			' compared with the Id column.
			If Filters(i).NameOfColumn = "Code" Then
				tmp = Split( Filters(i).Value1, Me.mCodeDelimitation )
				Code = tmp(tmp.Length - 1)
				Filters(i).Value = Code
			End If
			' Nested filters get the same rewriting; a Nothing SubFilter ends the recursion at the
			' guard.
			UpdateCodeAndUnitInFilter(Filters(i).SubFilter)
		Next
	End Sub

	Public Overrides ReadOnly Property Count() As Integer
		Get
			Dim Res As Integer = 0
			Try
				Dim reqSql As String = "SELECT COUNT([" & Me.mNameColumnOfCode & "]) FROM [" & Me.mNameTable & "]"
				Using Commande As DbCommand = MyBase.GetCommand(reqSql, MyBase.mConnexion)
					' Subtracting 2 and Orphelin matches the number of entries KeysFromDB kept,
					' provided the table has exactly two rows with Id of 2 or less. Any error
					' leaves 0.
					Res = Commande.ExecuteScalar - 2 - Me.Orphelin
				End Using
			Catch ex As Exception

			End Try

			Return Res
		End Get
	End Property

	''' <summary>
	''' Entries are sorted by Key, a dotted path of three-digit positions. The padding keeps string
	''' order equal to numeric order up to 999, so ToShows lists the items in hierarchy order.
	''' Lookups by Id or Show scan every entry.
	''' </summary>
	Private Class MyDictionary

		Private mValues As New SortedDictionary(Of String, MyValue)

		Public Sub New()

		End Sub

		Public ReadOnly Property Count As Integer
			Get
				Return Me.mValues.Count
			End Get
		End Property

		Public Sub Clear()
			Me.mValues.Clear()
		End Sub

		''' <summary>
		''' A parent with Key "003" and Show "3" and a position of 12 give Key "003.012" and Show
		''' "3.12". An unknown parent makes the row first-level.
		''' </summary>
		Public Sub Add( Id As Integer, IdParent As Integer, Position As Integer )
			Dim Parent As MyValue
			Dim NewV As New MyValue
			NewV.Id = Id
			Parent = Me.Item( IdParent )
			If Parent Is Nothing Then
				NewV.Key = Format( Position, "000" )
				NewV.Show = Position
			Else
				NewV.Key = Parent.Key & "." & Format( Position, "000" )
				NewV.Show = Parent.Show & "." & Position
			End If
			Try
				' A repeated position is advanced with GetNextValeur until the key is free, while
				' Show keeps the original position. Any failure is shown in a message box and the
				' row is dropped.
				While Me.mValues.ContainsKey( NewV.Key )
					NewV.Key = ObvaNex.Library.Generals.GetNextValeur( NewV.Key, True, False, False )
				End While
				Me.mValues.Add( NewV.Key, NewV )
			Catch ex As Exception
				MsgBox( ex.Message )
			End Try
		End Sub

		Public Sub Add( Id As Integer, Position As Integer )
			Dim NewV As New MyValue
			NewV.Id = Id
			NewV.Key = Format( Position, "000" )
			NewV.Show = Position
			' A repeated first-level position is advanced as in the overload above.
			While Me.mValues.ContainsKey( NewV.Key )
				NewV.Key = ObvaNex.Library.Generals.GetNextValeur( NewV.Key, True, False, False )
			End While
			Me.mValues.Add( NewV.Key, NewV )
		End Sub

		Default Public Property Item( Id As Integer ) As MyValue
			Get
				For Each MyV As MyValue In Me.mValues.Values
					If MyV.Id = Id Then Return MyV
				Next
				Return Nothing
			End Get
			Set( value As MyValue )
				For Each MyVal As MyValue In Me.mValues.Values
					If MyVal.Id = Id Then
						MyVal.Id = value.Id
						MyVal.Show = value.Show
					End If
				Next
			End Set
		End Property

		Public Function GetItemByShow( Show As String ) As MyValue
			For Each MyV As MyValue In Me.mValues.Values
				If MyV.Show = Show Then Return MyV
			Next
			Return Nothing
		End Function

		Public Function ToShows() As String()
			Dim Res As New List(Of String)
			Dim MyV As MyValue
			For Each MyV In Me.mValues.Values
				Res.Add( MyV.Show )
			Next
			Return Res.ToArray
		End Function

		Public Function ContainsId(ByVal Id As Integer) As Boolean
			For Each MyV As MyValue In Me.mValues.Values
				If MyV.Id = Id Then Return True
			Next
			Return False
		End Function

		Public Class MyValue
			Public Key As String
			Public Id As Integer
			Public Show As String
		End Class

	End Class

End Class
