' Exposes a product table as a read-only plugin database: each item is addressed by a code built
' as FAMILLE.SFAMILLE.OUVRAGE, and each family and family.subfamily pair is also offered as a
' folder code. Initializes sets the table, code column, row filter and column mapping, and
' MakeKeys then fills the shared key list, folder dictionary and unit conversion map that every
' later call reads. GetKeys rewrites Unit and Code filters toward database units and columns
' before the base query runs. Both Rows properties answer folders from memory; for items they look
' up the last code segment in the base class and translate the unit through the map.
Imports ObvaNex.Library

Public Class Works
    Inherits Library.Plugin_DB

    ''' <summary>
    ''' Taken from the DefinePlugin in Initializes; supplies the default unit from the dimension row
    ''' keyed "008.001" and receives any new units that MakeKeys creates.
    ''' </summary>
    Private mDimensions As Dimensions

    ''' <summary>
    ''' Holds every folder code, both "FAMILLE" and "FAMILLE.SFAMILLE", with the value equal to the
    ''' key; lookups ignore case under the current culture.
    ''' </summary>
    Private mFolders As New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' Maps each unit text found in the table to the unit used in the dimensions; filled by
    ''' MakeKeys, then read by the filters and by both Rows properties.
    ''' </summary>
    Private mUnitConvertion As New Library.SerializableDictionary(Of String, String)

    ''' <summary>
    ''' Codes are split on ".", the format string is empty and not resized, and the plugin is
    ''' read-only.
    ''' </summary>
    Public Sub New()
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean

        ' Both casts require MyDefPlugin to be a DefinePlugin and throw InvalidCastException
        ' otherwise.
        mDimensions = DirectCast(MyDefPlugin, DefinePlugin).Dimensions

        'Nom de la table
        mNameTable = New IO.FileInfo(DirectCast(MyDefPlugin, DefinePlugin).FileName).Name
        'Nom de la colonne qui définit le code de l'article
        mNameColumnOfCode = "OUVRAGE"
        'Filtre de sélection
        AddWhere = "[FAMILLE]<>'' AND [SFAMILLE]<>'' AND [" & mNameColumnOfCode & "]<>''"

        ' Each database column is mapped to the generic column name used by callers; the base
        ' Initializes is called only after this mapping and the filter are set.
        mConvertNameColumns.Add("OUVRAGE", "Reference", mNameTable)
        mConvertNameColumns.Add("LIBELLE", "Title", mNameTable)
        mConvertNameColumns.Add("UNITE", "Unit", mNameTable)
        mConvertNameColumns.Add("PRIX", "Price_Purchase", mNameTable)

        Return MyBase.Initializes(MyDefPlugin)

    End Function

    ''' <summary>
    ''' Runs three reads in order: item keys, folder codes, then unit conversions; all three
    ''' structures are cleared first so that a rebuild starts empty.
    ''' </summary>
    Protected Overrides Sub MakeKeys()

        'Création des codes racines
        Erase mKeys
        mFolders.Clear()
        mUnitConvertion.Clear()
        Dim SelectSQL As String = ""

        'Création des listes des codes racines
        SelectSQL = "SELECT [FAMILLE] + '" & mCodeDelimitation & "' + [SFAMILLE] + '" & mCodeDelimitation & "' + [" & mNameColumnOfCode & "] FROM [" & mNameTable & "] WHERE " & AddWhere & " ORDER BY [FAMILLE], [SFAMILLE], [" & mNameColumnOfCode & "];"
        'Remplissage du tableau des codes des ouvrages
        Dim KeysList As ArrayList = KeysFromDB(SelectSQL)
        ' When no row passes the filter, mKeys stays Nothing, and the folders read below are then
        ' not merged into it.
        If KeysList.Count = 0 Then
            Erase mKeys
            mKeys = Nothing
        Else
            Erase mKeys
            mKeys = KeysList.ToArray(GetType(String))
        End If

        Dim Command As Data.Common.DbCommand
        ' Each row adds its family and its family.subfamily pair, and duplicates are skipped; for
        ' example, FAMILLE "A" with SFAMILLE "B" adds "A" and "A.B".
        SelectSQL = "SELECT [FAMILLE], [SFAMILLE] FROM [" & mNameTable & "] WHERE " & AddWhere & " ORDER BY [FAMILLE], [SFAMILLE];"
        Command = GetCommand(SelectSQL, mConnexion)
        With Command.ExecuteReader
            Dim Code As String
            While .Read
                'Création des codes des sous-familles
                Code = CStr(.Item(0))
                If mFolders.ContainsKey(Code) = False Then
                    mFolders.Add(Code, Code)
                End If
                Code = .Item(0) & mCodeDelimitation & .Item(1)
                If mFolders.ContainsKey(Code) = False Then
                    mFolders.Add(Code, Code)
                End If
            End While
            .Close()
        End With
        Command.Dispose()

        ' Folders are merged with the item keys and sorted, so "A", "A.B" and "A.B.X" sort as a
        ' parent followed by its children.
        If mKeys Is Nothing = False Then
            Dim A As New ArrayList(mKeys)
            A.AddRange(mFolders.Keys)
            A.Sort()
            mKeys = A.ToArray(GetType(String))
        End If

        'Conversion des unités
        SelectSQL = "SELECT [UNITE] FROM [" & mNameTable & "] WHERE " & AddWhere & " ORDER BY [FAMILLE], [SFAMILLE], [" & mNameColumnOfCode & "];"
        Command = GetCommand(SelectSQL, mConnexion)
        With Command.ExecuteReader

            Dim UnitOriginal As String
            Dim UnitModify As String
            Dim RowPoseeUnit As Row
            Dim NewUnit As String
            Dim DimensionInfo As DimensionProtected

            ' Each distinct unit text is converted only once; an empty unit is converted from the
            ' default unit of row "008.001", but it is still stored under the empty key.
            While .Read

                UnitOriginal = .Item(0).ToString
                UnitModify = UnitOriginal

                If Len(UnitModify) = 0 Then
                    UnitModify = CStr(mDimensions.Rows("008.001")("Unit"))
                End If

                If mUnitConvertion.ContainsKey(UnitOriginal) = False Then

                    ' When no dimension row already uses the converted unit, a new dimension with
                    ' that unit and a factor of 1 is created, and the map points to the new unit;
                    ' otherwise the map points to the existing row's unit text.
                    NewUnit = DimensionsGeneric.ConvertUnit(UnitModify)

                    'Test si l'unité existe p à p
                    RowPoseeUnit = mDimensions.GetRowByUnit(NewUnit)
                    If RowPoseeUnit Is Nothing Then
                        'Création de l'unité dans les dimensions
                        mUnitConvertion.Add(UnitOriginal, NewUnit)
                        DimensionInfo = mDimensions.AddDimension(NewUnit)
                        mDimensions.AddUnit(DimensionInfo, NewUnit, NewUnit, 1, UnitINFO.Natural)
                    Else
                        mUnitConvertion.Add(UnitOriginal, CStr(RowPoseeUnit("Unit")))
                    End If

                End If

            End While
            .Close()
        End With
        Command.Dispose()

    End Sub

    ''' <summary>
    ''' A failure while rewriting filters is reported through SendErr and not rethrown, so the keys
    ''' are still fetched, possibly with only some filters rewritten. The prefix expression lets the
    ''' base build full FAMILLE.SFAMILLE.OUVRAGE keys.
    ''' </summary>
    Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()

        Try
            UpdateCodeAndUnitInFilter(Filters)
        Catch ex As Exception
            MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
        End Try

        Return MyBase.GetKeys(Filters, "[FAMILLE] + '" & mCodeDelimitation & "' + [SFAMILLE] + '" & mCodeDelimitation & "'")

    End Function

    ''' <summary>
    ''' Walks the filter tree recursively and rewrites Unit and Code conditions in place; a Nothing
    ''' filter list ends the recursion.
    ''' </summary>
    Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As FiltersDefinition)

        If Filters Is Nothing Then
            Exit Sub
        End If

        Dim OriginalUnits() As String = mUnitConvertion.ToKeysArray
        Dim NewUnits() As String = mUnitConvertion.ToValuesArray

        ' The upper bound is evaluated once, so filters added inside this loop are not themselves
        ' revisited by it.
        For I As Integer = 0 To Filters.Count - 1

            If Filters(I).NameOfColumn = "Unit" Then

                ' Several database units can map to one dimension unit, so one filter is added per
                ' original unit. This relies on the key and value arrays sharing the same order. An
                ' equal filter and the added ones join with Or, since a row holds one unit.
                For N As Integer = 0 To NewUnits.Length - 1
                    If NewUnits(N) = Filters(I).Value1 Then
                        If Filters(I).Operator = FilterOperator.Equal Then Filters(I).Condition = FilterCondition.Or
                        Filters.Add(Filters(I).Condition, Filters(I).NameOfColumn, Filters(I).Operator, OriginalUnits(N))
                    End If
                Next

            ElseIf Filters(I).NameOfColumn = "Code" Then

                ' A folder code with a delimiter becomes FAMILLE and SFAMILLE sub-filters with the
                ' same operator, so "A.B" gives FAMILLE "A" and SFAMILLE "B". A code without one
                ' keeps its value, and its column is renamed to FAMILLE.
                If mFolders.ContainsKey(Filters(I).Value1) Then

                    If Filters(I).Value1.Contains(mCodeDelimitation) Then
                        'Code répertoire possède FAMILLE + SFAMILLE
                        Dim Strings() As String = Split(Filters(I).Value1, mCodeDelimitation)
                        Filters(I).SubFilter.Add(0, "FAMILLE", Filters(I).Operator, Strings(0))
                        Filters(I).SubFilter.Add(0, "SFAMILLE", Filters(I).Operator, Strings(1))
                    Else
                        'Code répertoire est FAMILLE
                        Filters(I).NameOfColumn = "FAMILLE"
                    End If

                Else

                    'Code article
                    Dim Strings() As String = Split(Filters(I).Value1, mCodeDelimitation)
                    ' Only the last segment is kept for an item code, so "A.B.X" filters on "X".
                    Dim Code As String = Strings(Strings.Length - 1)
                    Filters(I).Value = Code

                End If

            End If

            'SI plusieurs niveau de hierarchie dans le filtre
            'convertion de tous les sous filtres.
            UpdateCodeAndUnitInFilter(Filters(I).SubFilter)

        Next

    End Sub

    ''' <summary>
    ''' Folders are answered from memory; the Title of a folder is its own code because mFolders
    ''' stores each key as its value. Price and quantity are hidden for folders but shown for items.
    ''' </summary>
    Default Public Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get

            If mFolders.ContainsKey(Code) Then

                If NameOfColumn = "Unit" Then
                    Return mDimensions.Rows("008.001")("Unit")
                ElseIf NameOfColumn = "Code" Then
                    Return Code
                ElseIf NameOfColumn = "Title" Then
                    Return mFolders(Code)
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

            Else

                'Code OUVRAGE
                Dim Strings() As String = Split(Code, mCodeDelimitation)
                ' The base class knows items only by the last segment of their code.
                Dim Reference As String = Strings(Strings.Length - 1)
                If NameOfColumn = "Unit" Then
                    ' A unit that is missing from the map makes the indexer throw, and the
                    ' original text is then returned unchanged.
                    Dim UnitOriginal As String = CStr(MyBase.Rows(Reference, NameOfColumn))
                    Dim UnitModify As String = UnitOriginal
                    Try
                        UnitModify = mUnitConvertion(UnitOriginal)
                    Catch ex As Exception
                    End Try
                    Return UnitModify

                ElseIf NameOfColumn = "Title" Then
                    ' An empty or unreadable title becomes a single space, and CRLF pairs are
                    ' removed so that the title stays on one line.
                    Try
                        Dim Designation As String = CStr(MyBase.Rows(Reference, NameOfColumn))
                        If Len(Designation) = 0 Then
                            Designation = " "
                        End If
                        Return Designation.Replace(vbCrLf, "")
                    Catch ex As Exception
                        Return " "
                    End Try

                ElseIf NameOfColumn = "Reference" Then
                    Return Reference
                ElseIf NameOfColumn = "Code" Then
                    Return Code

                ElseIf NameOfColumn = "Price_Production" Then
                    ' All three sale prices are answered with the purchase price.
                    Return MyBase.Rows(Reference, "Price_Purchase")

                ElseIf NameOfColumn = "Price_Unit" Then
                    Return MyBase.Rows(Reference, "Price_Purchase")

                ElseIf NameOfColumn = "Price_UnitTTC" Then
                    Return MyBase.Rows(Reference, "Price_Purchase")

                ElseIf NameOfColumn = "Hidden" Then
                    Return False
                ElseIf NameOfColumn = "HiddenCode" Then
                    Return False
                ElseIf NameOfColumn = "HiddenPrice" Then
                    Return False
                ElseIf NameOfColumn = "HiddenQty" Then
                    Return False

                Else
                    ' Any other column passes through to the base, and a failure there yields
                    ' Nothing.
                    Try
                        Return MyBase.Rows(Reference, NameOfColumn)
                    Catch ex As Exception
                        Return Nothing
                    End Try

                End If

            End If

        End Get
    End Property

    ''' <summary>
    ''' Builds a whole row at once: a synthetic row for a folder, or the base row of an item
    ''' extended with generic columns. It returns Nothing when the base has no row for the
    ''' reference.
    ''' </summary>
    Default Public Overrides ReadOnly Property Rows(ByVal Code As String) As Row
        Get
            Dim RowOfCode As Row = Nothing
            If mFolders.ContainsKey(Code) Then

                RowOfCode = New Row
                RowOfCode.Add1("Code", Code)
                RowOfCode.Add1("Title", mFolders(Code))
                RowOfCode.Add1("Unit", CStr(mDimensions.Rows("008.001")("Unit")))
                RowOfCode.Add4("Hidden", False)
                RowOfCode.Add4("HiddenCode", False)
                RowOfCode.Add4("HiddenPrice", True)
                RowOfCode.Add4("HiddenQty", True)

            Else

                Dim Strings() As String = Split(Code, mCodeDelimitation)
                Dim Reference As String = Strings(Strings.Length - 1)

                RowOfCode = MyBase.Rows(Reference)

                If RowOfCode Is Nothing Then
                    Return Nothing
                Else
                    ' The same title cleanup and unit fallback are applied as in the single-column
                    ' property, so both properties give the same values.
                    RowOfCode("Title") = RowOfCode("Title").ToString.Replace(vbCrLf, "")
                    Dim UnitOriginal As String = CStr(RowOfCode("Unit"))
                    Dim UnitModify As String = UnitOriginal
                    Try
                        UnitModify = mUnitConvertion(UnitOriginal)
                    Catch ex As Exception
                    End Try

                    RowOfCode.Add1("Code", Code)
                    RowOfCode("Unit") = UnitModify
                    RowOfCode("Reference") = Reference
                    ' CDbl requires Price_Purchase to be convertible to a number, and the three
                    ' sale prices copy that value.
                    RowOfCode.Add3("Price_Production", CDbl(RowOfCode("Price_Purchase")))
                    RowOfCode.Add3("Price_Unit", CDbl(RowOfCode("Price_Purchase")))
                    RowOfCode.Add3("Price_UnitTTC", CDbl(RowOfCode("Price_Purchase")))
                    RowOfCode.Add4("Hidden", False)
                    RowOfCode.Add4("HiddenCode", False)
                    RowOfCode.Add4("HiddenPrice", False)
                    RowOfCode.Add4("HiddenQty", False)

                End If

            End If

            Return RowOfCode

        End Get
    End Property

    ''' <summary>
    ''' The count includes the folder codes as well as the table rows, matching the merged key list
    ''' from MakeKeys.
    ''' </summary>
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return MyBase.Count + mFolders.Count
        End Get
    End Property

End Class
