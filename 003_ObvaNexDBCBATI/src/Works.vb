' Presents the rows of the DEVBIB table as a read-only item list grouped under the families listed
' in DEVFPROD. MakeKeys builds codes of the form family + delimiter + PID. It adds the family
' codes themselves so that families appear as folders among the items. It also fills mFolders and
' mUnitConvertion, which GetKeys, both Rows properties and Count then read. Source units are
' translated to application units through the shared Dimensions, and a dimension is created for
' any unit it does not know.
Imports ObvaNex.Library


Public Class Works
  Inherits ObvaNex.Library.Plugin_DB


  Private mDimensions As Dimensions
  ''' <summary>
  ''' Maps family code to family label. The comparer is case-insensitive, so codes differing only in
  ''' case count as one folder, and a second such code makes Add throw.
  ''' </summary>
  Private mFolders As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
  ''' <summary>
  ''' Maps each raw LUNITE value to the application unit symbol it stands for. Filters read it in
  ''' reverse, from application unit back to raw values.
  ''' </summary>
  Private mUnitConvertion As New SerializableDictionary(Of String, String)

  Public Sub New()
    MyBase.New()

    mCodeFormat = ""
    ' The delimiter joins family and reference in composite codes, e.g. family A1 and PID 123 give
    ' A1.123.
    mCodeDelimitation = "."
    mAutoResizeCodeFormat = False
    mReadOnly = True

  End Sub

  Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
    ' The cast throws unless the caller passes a DefinePlugin.
    mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

    mNameTable = "DEVBIB"
    mNameColumnOfCode = "PID"
    ' Both parts of the composite code must be present, so rows lacking either are excluded.
    AddWhere = "[" & mNameColumnOfCode & "] is not null AND " & _
               "[FAMILLE] is not null"
    mTypeQuerySQL = TypeQuerySQL.SimpleTable

    ' Source column names on the left are exposed to the application under the names on the right.
    mConvertNameColumns.Add("PID", "Reference", mNameTable)
    mConvertNameColumns.Add("TEXTE", "Title", mNameTable)
    mConvertNameColumns.Add("LUNITE", "Unit", mNameTable)
    mConvertNameColumns.Add("PUHT", "Price_Purchase", mNameTable)

    Return MyBase.Initializes(MyDefPlugin)
  End Function


  Protected Overrides Sub MakeKeys()
    ' All cached state is cleared so that each call rebuilds it from the database.
    mKeys = Nothing
    mFolders.Clear()
    mUnitConvertion.Clear()

    Dim cmd As Common.DbCommand
    Dim cmdString As String = ""
    Dim rdr As Common.DbDataReader

    Dim KeysPublicList As ArrayList
    Dim Key As String

    cmdString = "SELECT [FAMILLE] + '" & mCodeDelimitation & "' + [" & mNameColumnOfCode & "] AS [NewCode] " & _
                "FROM [" & mNameTable & "] WHERE " & AddWhere & " " & _
                "ORDER BY [FAMILLE], [" & mNameColumnOfCode & "];"
    ' With the ORDER BY, items of one family arrive together, sorted by reference.
    KeysPublicList = KeysFromDB(cmdString)
    If KeysPublicList.Count = 0 Then
      mKeys = Nothing
      mKeys = Nothing
    Else
      mKeys = Nothing
      mKeys = CType(KeysPublicList.ToArray(GetType(String)), String())
    End If

    '--- Folders
    cmdString = "SELECT [FAMILLE], [LIBELLE] FROM [DEVFPROD] ORDER BY [FAMILLE];"
    cmd = GetCommand(cmdString, mConnexion)
    rdr = Nothing
    Try
      rdr = cmd.ExecuteReader
      Do While rdr.Read()
        Key = rdr(1).ToString
        ' An empty label is stored as a single space, the same substitute the Title lookup uses.
        If Key.Length = 0 Then Key = " "

        mFolders.Add(rdr(0), Key)
      Loop
    Finally
      If Not rdr Is Nothing Then rdr.Close()
      rdr = Nothing
      cmd.Dispose()
    End Try
    ' Folders are merged only when there are items. After sorting, a family code lands just before
    ' its items, e.g. A1 before A1.123.
    If Not mKeys Is Nothing Then
      Dim lst As New ArrayList(mKeys)

      lst.AddRange(mFolders.Keys)
      lst.Sort()
      mKeys = CType(lst.ToArray(GetType(String)), String())
    End If


    '--- Unit
    cmdString = "SELECT [LUNITE] FROM [" & mNameTable & "];"
    cmd = GetCommand(cmdString, mConnexion)
    rdr = cmd.ExecuteReader
    Do While rdr.Read()
      Dim oldSigle As String = rdr.Item(0).ToString
      Dim newSigle As String = oldSigle

      ' A blank source unit falls back to the unit of dimension row 008.001.
      If Len(newSigle) = 0 Then newSigle = CStr(mDimensions.Rows("008.001")("Unit"))

      ' Each distinct raw unit is resolved once. An unknown unit gets its own new dimension and
      ' maps to its converted symbol. A known unit maps to the Unit of the matching row.
      If mUnitConvertion.ContainsKey(oldSigle) = False Then
        Dim newUnit As String = DimensionsGeneric.ConvertUnit(newSigle)
        Dim row As Row = mDimensions.GetRowByUnit(newUnit)

        If row Is Nothing Then
          mUnitConvertion.Add(oldSigle, newUnit)
          Dim dim0 As DimensionProtected = mDimensions.AddDimension(newUnit)
          mDimensions.AddUnit(dim0, newUnit, newUnit, 1, 2)
        Else
          mUnitConvertion.Add(oldSigle, CStr(row("Unit")))
        End If
      End If
    Loop
    rdr.Close()
    rdr = Nothing
    cmd.Dispose()
  End Sub


  Public Overrides Function GetKeys(ByRef Filters As Library.FiltersDefinition) As String()
    Try
      ' A failed rewrite is reported, but keys are still fetched with the filters as they are.
      UpdateCodeAndUnitInFilter(Filters)
    Catch ex As Exception
      MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
    End Try

    ' The extra expression matches the family-plus-delimiter prefix built in MakeKeys.
    Return MyBase.GetKeys(Filters, "[FAMILLE] + '" & mCodeDelimitation & "'")
  End Function

  ''' <summary>
  ''' Recurses into sub-filters. A VB For loop fixes its upper bound once, so filters appended here
  ''' are not revisited.
  ''' </summary>
  Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As Library.FiltersDefinition)
    If Filters Is Nothing Then Exit Sub

    Dim lKeys() As String = mUnitConvertion.ToKeysArray
    Dim lValues() As String = mUnitConvertion.ToValuesArray

    For i As Integer = 0 To Filters.Count - 1
      If Filters.Item(i).NameOfColumn = "Unit" Then
        For ii As Integer = 0 To lValues.Length - 1
          ' Example: if raw units m and metre both map to m, a filter Unit = m becomes Or, and
          ' filters for m and metre are appended.
          If lValues(ii) = Filters.Item(i).Value1 Then
            ' Several source units can map to one application unit, so one filter is added for
            ' each source unit that matches. An equal filter and the added ones join with Or,
            ' since a row holds one unit.
            If Filters.Item(i).Operator = FilterOperator.Equal Then Filters.Item(i).Condition = FilterCondition.Or
            Filters.Add(Filters.Item(i).Condition, Filters.Item(i).NameOfColumn, Filters.Item(i).Operator, lKeys(ii))
          End If
        Next

      ElseIf Filters.Item(i).NameOfColumn = "Code" Then
        ' A code that names a family is turned into a filter on the FAMILLE column. Otherwise only
        ' the text after the last delimiter is kept, e.g. A1.123 becomes 123.
        If mFolders.ContainsKey(Filters.Item(i).Value1) Then
          Filters.Item(i).NameOfColumn = "FAMILLE"
        Else
          Dim ss() As String = Split(Filters.Item(i).Value1, mCodeDelimitation)
          Dim value As String = ss(ss.Length - 1)

          Filters.Item(i).Value = CStr(value)
        End If
      End If

      UpdateCodeAndUnitInFilter(Filters.Item(i).SubFilter)
    Next i
  End Sub

  Default Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String, _
                                                            ByVal NameOfColumn As String) As Object
    Get
      ' Folders have no database row, so their values are produced here. Folders hide price and
      ' quantity.
      If mFolders.ContainsKey(Code) Then
        If NameOfColumn = "Unit" Then
          Return mDimensions.Rows("008.001")("Unit")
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
        End If

        Return Nothing
      End If

      Dim lReference As String
      Dim ss() As String = Split(Code, mCodeDelimitation)

      ' A code without the delimiter is used whole as the reference.
      lReference = ss(ss.Length - 1)

      If NameOfColumn = "Unit" Then
        Dim lUnit As String = CStr(MyBase.Rows(lReference, NameOfColumn))

        Try
          ' A unit missing from the map throws here, and the raw unit is returned instead.
          lUnit = mUnitConvertion.Item(lUnit)
        Catch ex As Exception
        End Try

        Return lUnit
      ElseIf NameOfColumn = "Title" Then
        Try
          Dim lTitle As String = CStr(MyBase.Rows(lReference, NameOfColumn))

          ' An empty or missing title becomes a space, matching the folder labels.
          If Len(lTitle) = 0 Then lTitle = " "

          Return lTitle
        Catch ex As Exception
          Return " "
        End Try
      ElseIf NameOfColumn = "Reference" Then
        Return lReference
      ElseIf NameOfColumn = "Code" Then
        Return Code
      ElseIf NameOfColumn = "Price_Production" Then
        ' All three derived prices come from the purchase price.
        Return MyBase.Rows(lReference, "Price_Purchase")
      ElseIf NameOfColumn = "Price_Unit" Then
        Return MyBase.Rows(lReference, "Price_Purchase")
      ElseIf NameOfColumn = "Price_UnitTTC" Then
        Return MyBase.Rows(lReference, "Price_Purchase")
      ElseIf NameOfColumn = "Hidden" Then
        Return False
      ElseIf NameOfColumn = "HiddenCode" Then
        Return False
      ElseIf NameOfColumn = "HiddenPrice" Then
        Return False
      ElseIf NameOfColumn = "HiddenQty" Then
        Return False
      End If

      Try
        ' Other columns go to the base lookup, and any failure returns Nothing.
        Return MyBase.Rows(lReference, NameOfColumn)
      Catch ex As Exception
        Return Nothing
      End Try
    End Get
  End Property


  ''' <summary>
  ''' Builds the whole row. For items, it adds the composite code, the converted unit, the three
  ''' prices and the visibility flags to the base row.
  ''' </summary>
  Default Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String) As Row
    Get
      Dim row As Row = Nothing

      If mFolders.ContainsKey(Code) Then
        row = New Row
        row.Add1("Code", Code)
        row.Add1("Title", mFolders.Item(Code))
        row.Add1("Unit", CStr(mDimensions.Rows("008.001")("Unit")))
        row.Add4("Hidden", False)
        row.Add4("HiddenCode", False)
        row.Add4("HiddenPrice", True)
        row.Add4("HiddenQty", True)

        Return row
      End If


      Dim lReference As String
      Dim ss() As String = Split(Code, mCodeDelimitation)

      lReference = ss(ss.Length - 1)

      row = MyBase.Rows(lReference)
      ' An unknown reference yields Nothing rather than an empty row.
      If row Is Nothing Then Return Nothing

      Dim lUnit As String = CStr(row("Unit"))

      Try
        ' As in the column lookup, an unmapped unit keeps its raw value.
        lUnit = mUnitConvertion.Item(lUnit)
      Catch ex As Exception
      End Try

      row.Add1("Code", Code)
      row("Unit") = lUnit
      row("Reference") = lReference

      row.Add3("Price_Production", CDbl(row("Price_Purchase")))
      row.Add3("Price_Unit", CDbl(row("Price_Purchase")))
      row.Add3("Price_UnitTTC", CDbl(row("Price_Purchase")))

      row.Add4("Hidden", False)
      row.Add4("HiddenCode", False)
      row.Add4("HiddenPrice", False)
      row.Add4("HiddenQty", False)

      Return row
    End Get
  End Property


  Public Overrides ReadOnly Property Count() As Integer
    Get
      ' Family folders are added to the base count, since the key list holds them too.
      Return MyBase.Count + mFolders.Count
    End Get
  End Property

End Class
