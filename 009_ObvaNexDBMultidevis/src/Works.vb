' Exposes the items of table BOuv with Type from 500 to 599 as a read-only keyed data source,
' placed under a folder tree read from table Famille. MakeKeys first loads item keys prefixed by
' their folder id. It then builds folder keys from the chain of Order numbers, rewrites the item
' keys onto those folder keys, and sorts the merged list with CompareKeys. It also fills the unit
' conversion table in mDimensions. GetKeys and UpdateCodeAndUnitInFilter translate between folder
' keys and database values, and the Rows properties answer folder keys with fixed values and item
' keys through the last key segment. Initializes must set mDimensions before MakeKeys or Rows run,
' since both read it.
#Region "Imports"
Imports ObvaNex.Library
#End Region

Public Class Works
    Inherits Plugin_DB

    ''' <summary>
    ''' Holds UnitConvertion, which maps raw unit text to dimension unit codes. MakeKeys fills it,
    ''' and Rows and the filter rewriting read it.
    ''' </summary>
    Private mDimensions As Dimensions

#Region "Declarations of types"
    ''' <summary>
    ''' One Famille row. MakeKeys also uses it as a pending record while it orders folders so that
    ''' parents come first.
    ''' </summary>
    Private Class FolderDefinition
        Public Order As Integer
        Public IdHier As String
        Public Parent As String
        Public Title As String

        Public Sub New()
        End Sub
        Public Sub New(ByVal Order As Integer, ByVal IdHier As String, ByVal Parent As String, ByVal Title As String)
            Me.Order = Order
            Me.IdHier = IdHier
            Me.Parent = Parent
            Me.Title = Title
        End Sub
    End Class
    ''' <summary>
    ''' Stores folders by generated key, with a reverse map from IdHier to that key. Add also
    ''' rewrites the owner's mKeys, so it must run after mKeys is loaded.
    ''' </summary>
    Private Class FoldersDefinition
        Private mFolders As SortedList(Of String, FolderDefinition) = New SortedList(Of String, FolderDefinition)
        Private mInvertKeys As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Private mParent As Works
        Public Sub New(ByRef Parent As Works)
            mParent = Parent
        End Sub

        Public Sub Add(ByVal Order As Integer, ByVal IdHier As String, ByVal Parent As String, ByVal Title As String)
            ' A parent of "@" marks a top-level folder and is treated the same as an empty parent.
            If Parent = "@" Then
                Parent = ""
            End If

            ' Folder keys are built from Order numbers as strings; CompareKeys sorts them by
            ' number, so "2" comes before "10".
            Dim Key As String = CStr(Order)

            ' The parent must already have been added, or the Dictionary lookup throws. For
            ' example, a root with Order 3 gets key "3", and its child with Order 2 gets "3.2".
            If Parent.Length > 0 Then
                Key = mInvertKeys.Item(Parent) & mParent.CodeDelimitation & CStr(Order)
            End If
            ' A blank title becomes a single space, the same convention Rows uses for items.
            If Len(Title) = 0 Then
                Title = " "
            End If

            ' Both Add calls throw on a duplicate. This happens with a repeated IdHier, or with
            ' two siblings that share an Order and so would get the same key.
            mInvertKeys.Add(IdHier, Key)
            mFolders.Add(Key, New FolderDefinition(Order, IdHier, Parent, Title))
            ' Item keys loaded as "IdHier.Code" are moved under the new folder key. For example,
            ' with IdHier "F12" and key "3.2", "F12.ABC" becomes "3.2.ABC", because the suffix
            ' keeps its leading delimiter.
            If mParent.mKeys IsNot Nothing Then
                For i As Integer = 0 To mParent.mKeys.Length - 1
                    If mParent.mKeys(i).StartsWith(IdHier & mParent.CodeDelimitation) Then
                        Dim Sfx As String = mParent.mKeys(i).Substring(IdHier.Length)
                        mParent.mKeys(i) = Key & Sfx
                    End If
                Next
            End If
        End Sub
        Public Sub Clear()
            mInvertKeys.Clear()
            mFolders.Clear()
        End Sub

        ''' <summary>
        ''' Throws for an unknown key, so callers test ContainsKey first.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As FolderDefinition
            Get
                Return CType(mFolders.Item(Key), FolderDefinition)
            End Get
        End Property
        ''' <summary>
        ''' Maps a folder's IdHier to its generated key and throws if the IdHier was never added.
        ''' </summary>
        Public ReadOnly Property Item2(ByVal IdHier As String) As String
            Get
                Return CType(mInvertKeys.Item(IdHier), String)
            End Get
        End Property

        ''' <summary>
        ''' The SortedList orders these keys as text, so "10" comes before "2". MakeKeys sorts them
        ''' again with CompareKeys.
        ''' </summary>
        Public Function Keys() As ICollection
            Return CType(mFolders.Keys, ICollection)
        End Function

        Public Function ContainsKey(ByVal Key As String) As Boolean
            Return mFolders.ContainsKey(Key)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return mFolders.Count
            End Get
        End Property
    End Class
#End Region
    Private mFolders As FoldersDefinition
    Public Sub New()
        mFolders = New FoldersDefinition(Me)
        mCodeFormat = ""
        ' "." separates key levels everywhere: folder keys, item keys, splitting in Rows and in
        ' filters.
        mCodeDelimitation = "."
        mCodeDelimitationReplacement = "|"
        mAutoResizeCodeFormat = False
        mReadOnly = True
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' Set before the base initialization so that MakeKeys and Rows can read the unit tables.
        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions
        mNameTable = "BOuv"
        mNameColumnOfCode = "Code"
        ' Limits every base query to types 500 to 599 and to rows with both a code and a folder
        ' id, because keys are built from both.
        AddWhere = "([Type]>499 AND [Type]<600) AND [" & mNameColumnOfCode & "] is not null AND [IdFHier] is not null"
        mTypeQuerySQL = TypeQuerySQL.InAccess
        ' Pairs each database column with the name Rows uses, such as Unite with Unit and PRU with
        ' Price_Production.
        mConvertNameColumns.Add("Designation", "Title", mNameTable)
        mConvertNameColumns.Add("Unite", "Unit", mNameTable)
        mConvertNameColumns.Add("Type", "TypeMultiDevis", mNameTable)
        mConvertNameColumns.Add("PAU", "Price_Purchase", mNameTable)
        mConvertNameColumns.Add("PRU", "Price_Production", mNameTable)
        mConvertNameColumns.Add("PVU", "Price_Unit", mNameTable)
        mConvertNameColumns.Add("TVA", "Price_CodeVAT", mNameTable)

        Return MyBase.Initializes(MyDefPlugin)
    End Function
    ''' <summary>
    ''' Rebuilds the key list in three steps: item keys, then folders with item keys rewritten onto
    ''' them, then the unit conversions. Any previous keys and folders are dropped first.
    ''' </summary>
    Protected Overrides Sub MakeKeys()
        mKeys = Nothing
        mFolders.Clear()

        Dim CmdDb As System.Data.Common.DbCommand
        Dim Sql As String = ""

        ' Each item key comes back as folder id, delimiter and code, grouped by folder and then by
        ' code.
        Sql = "SELECT [IdFHier] + '" & mCodeDelimitation & "', [" & mNameColumnOfCode & "] AS [NewCode] FROM [" & mNameTable & "] WHERE " & AddWhere & " ORDER BY [IdFHier], [" & mNameColumnOfCode & "];"
        Dim ArrayListKeys As ArrayList = KeysFromDB(Sql)
        ' With no items, mKeys stays Nothing and the merge below is skipped, so folder keys are
        ' not added to the key list either.
        If ArrayListKeys.Count = 0 Then
            mKeys = Nothing
            mKeys = Nothing
        Else
            mKeys = Nothing
            mKeys = CType(ArrayListKeys.ToArray(GetType(String)), String())
        End If

        'Get Folder
        Sql = "SELECT [Ordre], [IdHier], [Parent], [Libelle] FROM [Famille] WHERE [Type]>499 AND [Type]<600 ORDER BY [Parent], [Ordre];"
        CmdDb = GetCommand(Sql, mConnexion)
        Dim DataReader As System.Data.Common.DbDataReader = CmdDb.ExecuteReader()
        Dim Pending As New List(Of FolderDefinition)
        Try
            While DataReader.Read
                ' Ordre is converted to Integer because folder keys are built from it.
                Pending.Add(New FolderDefinition(CInt(DataReader.Item(0).ToString), DataReader.Item(1).ToString, DataReader.Item(2).ToString, DataReader.Item(3).ToString))
            End While
        Finally
            ' The Finally block closes the reader and command even if a row fails to convert.
            DataReader.Close()
            DataReader = Nothing
            CmdDb.Dispose()
        End Try

        ' Folders are added parent first, whatever order the rows were read in.
        Dim Added As New List(Of String)
        ' Works in passes. A folder is added once its parent is top-level or already added, and
        ' the loop stops when a pass adds nothing. Children that come after their parent in the
        ' array are placed in the same pass; the others wait for a later pass.
        Dim Progress As Boolean = True
        While Pending.Count > 0 AndAlso Progress
            Progress = False
            ' Loops over a copy so that folders can be removed from Pending inside the loop.
            For Each F As FolderDefinition In Pending.ToArray()
                If F.Parent = "@" OrElse F.Parent.Length = 0 OrElse Added.Contains(F.Parent) Then
                    mFolders.Add(F.Order, F.IdHier, F.Parent, F.Title)
                    Added.Add(F.IdHier)
                    Pending.Remove(F)
                    Progress = True
                End If
            Next
        End While
        ' What remains are folders whose parent never got added, such as a missing parent or a
        ' cycle. They are still passed to Add.
        For Each F As FolderDefinition In Pending
            mFolders.Add(F.Order, F.IdHier, F.Parent, F.Title)
        Next

        If mKeys IsNot Nothing Then
            For i As Integer = 0 To mKeys.Length - 1
                ' Keys that still begin with "@" after the rewriting lose that first character.
                If mKeys(i).StartsWith("@") Then
                    mKeys(i) = mKeys(i).Substring(1)
                End If
            Next
            ' Merges item keys and folder keys so that after sorting each folder key sits just
            ' before its subfolders and items.
            Dim NewArrayList As New ArrayList(mKeys)
            NewArrayList.AddRange(mFolders.Keys)

            ' For example, "3", "3.10.A" and "3.2" sort as "3", "3.2", "3.10.A".
            NewArrayList.Sort(Comparer(Of String).Create(AddressOf CompareKeys))
            mKeys = CType(NewArrayList.ToArray(GetType(String)), String())
        End If


        ' Registers every raw unit of the items so that Rows can convert them later.
        Sql = "SELECT [Unite] FROM [" & mNameTable & "] WHERE [Type]>499 AND [Type]<600;"
        CmdDb = GetCommand(Sql, mConnexion)
        DataReader = CmdDb.ExecuteReader()
        While DataReader.Read
            Dim Unit As String = DataReader.Item(0).ToString
            Dim NewUnit As String = Unit
            If Len(NewUnit) = 0 Then
                ' An empty unit falls back to the unit of dimension row "008.001".
                NewUnit = CStr(mDimensions.Rows("008.001").Item("Unit"))
            End If
            ' The raw text, which may be empty, is the conversion key, so each distinct raw unit
            ' is handled only once.
            If Not mDimensions.UnitConvertion.ContainsKey(Unit) Then
                Dim CodeUnit As String = DimensionsGeneric.ConvertUnit(NewUnit)
                Dim MyRowU As Row = mDimensions.GetRowByUnit(CodeUnit)
                ' An unknown unit code gets its own new dimension, and the code serves as both the
                ' unit's name and its code.
                If MyRowU Is Nothing Then
                    mDimensions.UnitConvertion.Add(Unit, CodeUnit)
                    Dim MyDim As DimensionProtected = mDimensions.AddDimension(CodeUnit)
                    mDimensions.AddUnit(MyDim, CodeUnit, CodeUnit, 1, 2)
                Else
                    mDimensions.UnitConvertion.Add(Unit, CStr(MyRowU.Item("Unit")))
                End If
            End If
        End While
        DataReader.Close()
        DataReader = Nothing
        CmdDb.Dispose()
    End Sub
    ' Compares two keys level by level: two whole numbers by value, other levels as text, and a
    ' key before the longer keys that begin with it.
    Private Function CompareKeys(ByVal a As String, ByVal b As String) As Integer
        ' For example, in "2.10" against "2.9" the second levels parse as 10 and 9, so "2.9" comes
        ' first. "02" against "2" are numerically equal, so the text comparison decides.
        Dim PartsA() As String = Split(a, mCodeDelimitation)
        Dim PartsB() As String = Split(b, mCodeDelimitation)
        For i As Integer = 0 To Math.Min(PartsA.Length, PartsB.Length) - 1
            Dim NumA, NumB As Long
            Dim Result As Integer = String.Compare(PartsA(i), PartsB(i))
            If Long.TryParse(PartsA(i), NumA) AndAlso Long.TryParse(PartsB(i), NumB) AndAlso NumA <> NumB Then Result = NumA.CompareTo(NumB)
            If Result <> 0 Then Return Result
        Next
        Return PartsA.Length.CompareTo(PartsB.Length)
    End Function
    Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()
        ' A conversion error is reported, and the keys are still fetched with whatever filters
        ' resulted.
        Try
            UpdateCodeAndUnitInFilter(Filters)
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
        End Try
        ' The base returns keys shaped as folder id plus code. The first segment is then swapped
        ' for the folder key, and Item2 throws if a folder id has no folder.
        Dim Result As String() = MyBase.GetKeys(Filters, "[IdFHier] + '" & mCodeDelimitation & "'")
        For i As Integer = 0 To Result.Length - 1
            ' Only the first character of the delimiter is used for splitting.
            Dim Folders As String() = Result(i).Split(CChar(mCodeDelimitation))
            Folders(0) = mFolders.Item2(Folders(0))
            Result(i) = Join(Folders, mCodeDelimitation)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Rewrites filters in place and recurses into sub-filters. VB evaluates Filters.Count once
    ''' when the loop starts, so filters added here are not visited again.
    ''' </summary>
    Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As FiltersDefinition)
        If Filters Is Nothing Then Return

        Dim DimKeys() As String = mDimensions.UnitConvertion.ToKeysArray
        Dim DimValues() As String = mDimensions.UnitConvertion.ToValuesArray

        For i As Integer = 0 To Filters.Count - 1
            If Filters.Item(i).NameOfColumn = "Unit" Then
                For j As Integer = 0 To DimValues.Length - 1
                    ' Only the first raw unit that maps to the requested unit is added as an extra
                    ' filter. Other raw units with the same mapping are not matched. An equal
                    ' filter and the extra one join with Or, since a row holds one unit.
                    If DimValues(j) = Filters.Item(i).Value1 Then
                        If Filters.Item(i).Operator = FilterOperator.Equal Then Filters.Item(i).Condition = FilterCondition.Or
                        Filters.Add(Filters.Item(i).Condition, Filters.Item(i).NameOfColumn, Filters.Item(i).Operator, DimKeys(j))
                        Exit For
                    End If
                Next
            End If
            ' A folder key becomes a match on the Famille column with a trailing delimiter. An
            ' item key keeps only its last segment, so "3.2.ABC" becomes "ABC".
            If Filters.Item(i).NameOfColumn = "Code" Then
                If mFolders.ContainsKey(Filters.Item(i).Value1) Then
                    Filters.Item(i).NameOfColumn = "Famille"
                    Filters.Item(i).Value &= mCodeDelimitation
                Else
                    Dim Folders() As String = Split(Filters.Item(i).Value1, mCodeDelimitation)
                    Dim LastFolder As String = Folders(Folders.Length - 1)
                    Filters.Item(i).Value = LastFolder
                End If
            End If
            UpdateCodeAndUnitInFilter(Filters.Item(i).SubFilter)
        Next
    End Sub

    Default Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get
            ' Folder keys have no database row. They get fixed values with price and quantity
            ' hidden, and any other column gives Nothing.
            If mFolders.ContainsKey(Code) Then
                If NameOfColumn = "Unit" Then
                    Return mDimensions.Rows("008.001").Item("Unit")
                End If
                If NameOfColumn = "Code" Then
                    Return Code
                End If
                If NameOfColumn = "Title" Then
                    Return mFolders.Item(Code).Title
                End If
                If NameOfColumn = "Hidden" Then
                    Return False
                End If
                If NameOfColumn = "HiddenCode" Then
                    Return False
                End If
                If NameOfColumn = "HiddenPrice" Then
                    Return True
                End If
                If NameOfColumn = "HiddenQty" Then
                    Return True
                End If
                Return Nothing
            Else
                ' The last segment is the item's code in BOuv, so it is what the base lookup uses.
                Dim Folders() As String = Split(Code, mCodeDelimitation)
                Dim LastFolder As String = Folders(Folders.Length - 1)
                If NameOfColumn = "Unit" Then
                    Dim C As String = CStr(MyBase.Rows(LastFolder, NameOfColumn))
                    ' Converts the raw unit. If it is not in the table the lookup throws: an empty
                    ' unit then takes the default, and any other raw unit is returned unchanged.
                    Try
                        C = mDimensions.UnitConvertion.Item(C)
                    Catch ex As Exception
                        If Len(C) = 0 Then
                            C = CStr(mDimensions.Rows("008.001").Item("Unit"))
                        End If
                    End Try
                    Return C
                End If
                ' A blank title or any lookup error gives a single space.
                If NameOfColumn = "Title" Then
                    Try
                        Dim C As String = CStr(MyBase.Rows(LastFolder, NameOfColumn))
                        If Len(C) = 0 Then
                            Return " "
                        Else
                            Return C
                        End If
                    Catch ex As Exception
                        Return " "
                    End Try
                End If

                If NameOfColumn = "Reference" Then
                    Return LastFolder
                End If
                If NameOfColumn = "Code" Then
                    Return Code
                End If

                If NameOfColumn = "Price_RateFG" Then
                    ' The rate is a percentage over the purchase price, rounded to ArroundPrice
                    ' digits. For example, Price_Production 120 and Price_Purchase 100 give (1.2 -
                    ' 1) * 100 = 20.
                    Return Math.Round(((MyBase.Rows(LastFolder, "Price_Production") / MyBase.Rows(LastFolder, "Price_Purchase")) - 1) * 100, MyDefPlugin.ArroundPrice)
                End If
                If NameOfColumn = "Price_RateBen" Then
                    Return Math.Round(((MyBase.Rows(LastFolder, "Price_Unit") / MyBase.Rows(LastFolder, "Price_Production")) - 1) * 100, MyDefPlugin.ArroundPrice)
                End If

                If NameOfColumn = "Hidden" Then
                    Return False
                End If
                If NameOfColumn = "HiddenCode" Then
                    Return False
                End If
                If NameOfColumn = "HiddenPrice" Then
                    Return False
                End If
                If NameOfColumn = "HiddenQty" Then
                    Return False
                End If

                Try
                    ' Any other column comes from the base, and a failing lookup gives Nothing.
                    Return MyBase.Rows(LastFolder, NameOfColumn)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds a whole row with the same rules as the column lookup above. For an item whose code
    ''' the base does not find, it returns Nothing.
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String) As Row
        Get
            Dim MyRows As Row = Nothing
            If mFolders.ContainsKey(Code) Then
                MyRows = New Row
                MyRows.Add1("Code", Code)
                MyRows.Add1("Title", mFolders.Item(Code).Title)
                MyRows.Add1("Unit", CStr(mDimensions.Rows("008.001").Item("Unit")))
                MyRows.Add4("Hidden", False)
                MyRows.Add4("HiddenCode", False)
                MyRows.Add4("HiddenPrice", True)
                MyRows.Add4("HiddenQty", True)
            Else
                Dim Folders() As String = Split(Code, mCodeDelimitation)
                Dim LastFolder As String = Folders(Folders.Length - 1)
                MyRows = MyBase.Rows(LastFolder)
                If MyRows Is Nothing Then
                    Return MyRows
                End If

                Dim C As String = CStr(MyRows.Item("Unit"))
                Try
                    C = mDimensions.UnitConvertion.Item(C)
                Catch ex As Exception
                    If Len(C) = 0 Then
                        C = CStr(mDimensions.Rows("008.001").Item("Unit"))
                    End If
                End Try
                ' The full key replaces the stored code, so the row carries the key the caller
                ' used.
                MyRows.Remove("Code")
                MyRows.Add1("Code", Code)
                If Len(MyRows.Item1("Title")) = 0 Then
                    MyRows.Item("Title") = " "
                End If
                MyRows.Item("Unit") = C

                MyRows.Item("Price_RateFG") = Math.Round(((MyRows.Item3("Price_Production") / MyRows.Item3("Price_Purchase")) - 1) * 100, MyDefPlugin.ArroundPrice)
                ' For example, Price_Unit 150 and Price_Production 120 give (1.25 - 1) * 100 = 25.
                MyRows.Item("Price_RateBen") = Math.Round(((MyRows.Item3("Price_Unit") / MyRows.Item3("Price_Production")) - 1) * 100, MyDefPlugin.ArroundPrice)

                ' Reference keeps the bare code, while Code holds the full key.
                MyRows.Item("Reference") = LastFolder

                MyRows.Add4("Hidden", False)
                MyRows.Add4("HiddenCode", False)
                MyRows.Add4("HiddenPrice", False)
                MyRows.Add4("HiddenQty", False)
            End If

            Return MyRows
        End Get
    End Property
    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' Counts items plus folders, which matches the merged key list MakeKeys builds when
            ' items exist.
            Return MyBase.Count() + mFolders.Count
        End Get
    End Property

End Class
