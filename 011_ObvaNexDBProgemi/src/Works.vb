' Builds a read-only, in-memory table of work items from fixed-width text files read in code page
' 850. Three files are used: a file of two-character group records beside the article file, the
' article file itself and, when suppliers are configured, a supplier price-list file that filters
' which articles load. Initializes defines the columns and loads one row per group. It then loads
' one row per article under a code made of group part, delimiter and remainder, mapping each
' article's unit onto an existing or newly created dimension unit. Finally it drops groups with no
' article after them and calls MakeKeys, while the ReadBlock overloads each decode one
' fixed-length record by character offset.
Imports ObvaNex.Library.DimensionsGeneric

Public Class Works
    Inherits ObvaNex.Library.Plugin_DB_Memory

    ''' <summary>
    ''' Dimension catalogue taken from the plugin definition; it supplies the default unit (row
    ''' "008.001") and receives any unit from the article file that it cannot match.
    ''' </summary>
    Private mDimensions As ObvaNex.Library.Dimensions

#Region "Structures"
    ''' <summary>
    ''' Supplier record of 477 characters: 5-character Id, separator, 30-character label, and the
    ''' remaining 441 characters kept whole in Sep2.
    ''' </summary>
    Friend Structure ProgemiFournisseur
        Public Id As String
        Public Sep1 As String
        Public Libelle As String
        Public Sep2 As String
    End Structure

    ''' <summary>
    ''' Article record of 407 characters; ReadBlock fills every field by fixed offset and trims only
    ''' Prix and Date.
    ''' </summary>
    Private Structure ProgemiArt
        Public Id As String
        Public Sep1 As String
        Public Unite As String
        Public LibelleCourt As String
        Public LibelleLong As String
        Public Prix As String
        Public [Date] As String
        Public AncienPrix As String
        Public AncienDate As String
        Public Anexe1 As String
        Public Anexe2 As String
        Public Anexe3 As String
        Public Anexe4 As String
        Public Sep2 As String
    End Structure

    ''' <summary>
    ''' Price-list line of 44 characters linking a supplier Id (IdFour) to an article Id (IdOuv),
    ''' both 5 characters and untrimmed.
    ''' </summary>
    Private Structure ProgemiBordereaux
        Public IdFour As String
        Public IdOuv As String
        Public Sep1 As String
        Public Prix As String
        Public [Date] As String
        Public AncienPrix As String
        Public AncienDate As String
        Public Unite As String
        Public Vide1 As String
        Public Vide2 As String
        Public Vide3 As String
        Public Sep2 As String
    End Structure

    ''' <summary>
    ''' Group record of 36 characters: 2-character Id, separator, 30-character label, separator, and
    ''' two trailing characters in Diver.
    ''' </summary>
    Private Structure ProgemiCDE
        Public Id As String
        Public Sep1 As String
        Public Libelle As String
        Public Sep2 As String
        Public Diver As String
    End Structure
#End Region

    ''' <summary>
    ''' No fixed code format is set; the "." delimiter is what Initializes inserts after the
    ''' two-character group part of each article code.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
    End Sub

    'Import arficles
    Public Overrides Function Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean
        ' Stays False if any file read throws; each reader is closed and the exception rethrown.
        Initializes = False

        MyBase.Initializes(MyDefPlugin)

        ' The definition must be the DB_Progemi plugin type, otherwise the DirectCast throws.
        mDimensions = DirectCast(MyDefPlugin, ObvaNex.DB_Progemi.DefinePlugin).Dimensions

        ' Supplier Ids that select which articles load; an empty array, or one holding a single
        ' empty string, means every article is loaded.
        Dim myIdFours() As String = DirectCast(MyDefPlugin, ObvaNex.DB_Progemi.DefinePlugin).Bordereaux

        Dim myFileInfo As New IO.FileInfo(MyDefPlugin.FileName)

        Dim myFileReader As IO.StreamReader

        Dim myCol As ObvaNex.Library.Column

        ' Every row built below fills exactly these columns plus the code column.
        myCol = mColumns.Add("Title", "Title", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsString
        myCol = mColumns.Add("Description", "Description", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsString
        myCol = mColumns.Add("Unit", "Unit", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsString
        myCol = mColumns.Add("Hidden", "Hidden", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsBoolean
        myCol = mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsBoolean
        myCol = mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsBoolean
        myCol = mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsBoolean
        myCol = mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsNumeric
        myCol = mColumns.Add("Price_Production", "Price_Production", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsNumeric
        myCol = mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsNumeric
        myCol = mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsNumeric
        myCol = mColumns.Add("Reference", "Reference", mNameTable)
        myCol.Type = ObvaNex.Library.ColumnTypeDefinition.IsString

        'Chargement des sous-ensembles de travaux 
        '  => code à 2 chiffres 
        Dim mValCDE As ProgemiCDE
        ' The group file is in the same folder, named by replacing "proart" in the lower-cased
        ' file name with "procde"; e.g. PROART.DAT gives procde.dat.
        Dim myFilePath As String = myFileInfo.DirectoryName & "\" & myFileInfo.Name.ToLower.Replace("proart", "procde")

        mValCDE = New ProgemiCDE
        myFileReader = New IO.StreamReader(myFilePath, System.Text.Encoding.GetEncoding(850))

        Try
            ' Reads 36-character records until end of stream or until the terminator record whose
            ' Id is "OO" and whose label is thirty O characters.
            Do Until myFileReader.EndOfStream
                ReadBlock(myFileReader, mValCDE)
                If mValCDE.Id = "OO" And mValCDE.Libelle = "OOOOOOOOOOOOOOOOOOOOOOOOOOOOOO" Then
                    '"OO","         OOOOOOOOOOOOOOOOOOOOOOOOOOOOOO"
                    '00" 1003 4 08 AAZONE1            2780600000000000000000000000000016000000000"
                    Exit Do
                End If
                ' The first record per Id wins and later duplicates are ignored; the key is the
                ' raw two-character Id, not trimmed.
                If mRows.ContainsKey(mValCDE.Id) = False Then
                    Dim myCdeRow As ObvaNex.Library.Row
                    myCdeRow = New ObvaNex.Library.Row
                    myCdeRow.Add1(mNameColumnOfCode, mValCDE.Id)
                    myCdeRow.Add1("Title", mValCDE.Libelle.Trim)
                    ' An empty trimmed label becomes a single space, so Title is never empty.
                    If myCdeRow.Item1("Title").Length = 0 Then
                        myCdeRow.Item("Title") = " "
                    End If
                    myCdeRow.Add1("Description", "")
                    ' Group rows take the unit of dimension row "008.001".
                    myCdeRow.Add1("Unit", mDimensions.Rows("008.001").Item("Unit"))
                    myCdeRow.Add1("Reference", "")
                    myCdeRow.Add4("Hidden", False)
                    myCdeRow.Add4("HiddenCode", False)
                    ' Group rows hide price and quantity; article rows below leave both visible.
                    myCdeRow.Add4("HiddenPrice", True)
                    myCdeRow.Add4("HiddenQty", True)
                    myCdeRow.Add3("Price_Purchase", 0)
                    myCdeRow.Add3("Price_Production", 0)
                    myCdeRow.Add3("Price_Unit", 0)
                    myCdeRow.Add3("Price_UnitTTC", 0)

                    mRows.Add(myCdeRow.Item(mNameColumnOfCode), myCdeRow)
                End If
            Loop
        Catch ex As Exception
            ' The reader is closed before rethrowing so the file is not left open.
            myFileReader.Close()
            Throw ex
        End Try

        myFileReader.Close()


        'Id=" 10233 ZI0029                  "
        '    0         1         2          
        '    1234567890123456789012345678901
        Dim mValART As ProgemiArt
        Dim myTempo As String
        Dim myUnit As String
        Dim myRow As ObvaNex.Library.Row
        Dim myRow2 As ObvaNex.Library.Row
        Dim myDimensionProtected As ObvaNex.Library.DimensionProtected

        ' No supplier filter: every article record with a non-blank Id is loaded.
        If myIdFours.Length = 0 OrElse (myIdFours.Length = 1 AndAlso myIdFours(0).Length = 0) Then
            mValART = New ProgemiArt
            myFileReader = New IO.StreamReader(myFileInfo.FullName, System.Text.Encoding.GetEncoding(850))

            ' Caches, per raw unit text compared case-insensitively, the catalogue unit it
            ' resolved to, so each distinct unit is looked up or created only once per load.
            Dim mUnitReplace As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            Try
                Do Until myFileReader.EndOfStream
                    ReadBlock(myFileReader, mValART)
                    ' A record whose Id is five null characters ends the read; a short final read
                    ' also leaves unread buffer positions as null characters, since the buffer is
                    ' new each call.
                    If mValART.Id = vbNullChar & vbNullChar & vbNullChar & vbNullChar & vbNullChar Then
                        Exit Do
                    End If
                    If mValART.Id.Trim.Length <> 0 Then
                        ' Inserts the delimiter after the group part: Id "10233" becomes code
                        ' "10.233", whose first two characters match group "10".
                        myTempo = mValART.Id.Substring(0, 2) & mCodeDelimitation & mValART.Id.Substring(2)
                        ' Duplicate codes keep the first article read.
                        If mRows.ContainsKey(myTempo) = False Then
                            myRow = New ObvaNex.Library.Row
                            myRow.Add1(mNameColumnOfCode, myTempo)
                            myRow.Add1("Title", mValART.LibelleCourt.Trim)
                            If myRow.Item1("Title").Length = 0 Then
                                myRow.Item("Title") = " "
                            End If
                            myRow.Add1("Description", mValART.LibelleLong.Trim)
                            myRow.Add1("Unit", mValART.Unite.Trim)
                            ' A blank unit falls back to the default unit of dimension row
                            ' "008.001".
                            If myRow.Item1("Unit").Length = 0 Then
                                myRow.Item("Unit") = mDimensions.Rows("008.001").Item("Unit")
                            End If
                            ' The unit text is normalised by ConvertUnit and looked up in the
                            ' catalogue; if no row matches, a new dimension holding a unit of that
                            ' name is added, and the cache maps the raw text to the resulting unit
                            ' name.
                            myUnit = ObvaNex.Library.DimensionsGeneric.ConvertUnit(myRow.Item("Unit"))
                            myRow2 = mDimensions.GetRowByUnit(myUnit)
                            If mUnitReplace.ContainsKey(myRow.Item("Unit")) = False Then
                                If myRow2 Is Nothing Then
                                    myDimensionProtected = mDimensions.AddDimension(myUnit)
                                    myDimensionProtected = mDimensions.AddUnit(myDimensionProtected, myUnit, myUnit, 1, 2)
                                    mUnitReplace.Add(myRow.Item("Unit"), myDimensionProtected.Unit)
                                Else
                                    mUnitReplace.Add(myRow.Item("Unit"), myRow2.Item("Unit"))
                                End If
                            End If
                            ' Replaces the unit text from the file with the catalogue unit name.
                            myRow.Item("Unit") = mUnitReplace(myRow.Item("Unit"))
                            myRow.Add4("Hidden", False)
                            myRow.Add4("HiddenCode", False)
                            myRow.Add4("HiddenPrice", False)
                            myRow.Add4("HiddenQty", False)
                            myRow.Add3("Price_Purchase", 0)
                            myRow.Add3("Price_Production", 0)
                            myRow.Add3("Price_Unit", 0)
                            myRow.Add3("Price_UnitTTC", 0)

                            ' Reference keeps the undelimited five-character Id.
                            myRow.Add1("Reference", mValART.Id)

                            mRows.Add(myRow.Item(mNameColumnOfCode), myRow)
                        End If
                    End If
                Loop
            Catch ex As Exception
                myFileReader.Close()
                Throw ex
            End Try

            myFileReader.Close()
        Else
            ' Maps each article Id carried by a chosen supplier to the first price read for it,
            ' with case-insensitive sorted keys.
            Dim myPricePendingAWork As New SortedList(StringComparer.CurrentCultureIgnoreCase)
            ' The price-list file name is derived like the group file's, with "probor".
            myFilePath = myFileInfo.DirectoryName & "\" & myFileInfo.Name.ToLower.Replace("proart", "probor")

            Dim mValBor As ProgemiBordereaux
            mValBor = New ProgemiBordereaux
            myFileReader = New IO.StreamReader(myFilePath, System.Text.Encoding.GetEncoding(850))
            Try
                'Create a list of the works that are concerned by the providers
                Do Until myFileReader.EndOfStream
                    ReadBlock(myFileReader, mValBor)
                    ' Keeps a line only if its untrimmed supplier Id exactly matches a configured
                    ' Id and its article Id is new; e.g. two lines (00012, 10233) with suppliers
                    ' {"00012"} keep only the first line's price.
                    If System.Array.IndexOf(myIdFours, mValBor.IdFour) > -1 AndAlso myPricePendingAWork.IndexOfKey(mValBor.IdOuv) < 0 Then
                        myPricePendingAWork.Add(mValBor.IdOuv, mValBor.Prix)
                    End If
                Loop
            Catch ex As Exception
                myFileReader.Close()
                Throw ex
            End Try
            myFileReader.Close()

            mValART = New ProgemiArt
            myFileReader = New IO.StreamReader(myFileInfo.FullName, System.Text.Encoding.GetEncoding(850))

            ' Each branch has its own unit cache, built the same way as in the unfiltered branch.
            Dim mUnitReplace As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            Try
                Do Until myFileReader.EndOfStream
                    ReadBlock(myFileReader, mValART)
                    If mValART.Id = vbNullChar & vbNullChar & vbNullChar & vbNullChar & vbNullChar Then
                        Exit Do
                    End If
                    ' Same row construction as the unfiltered branch, restricted to articles whose
                    ' untrimmed Id was collected from the price list.
                    If mValART.Id.Trim.Length <> 0 AndAlso myPricePendingAWork.ContainsKey(mValART.Id) Then
                        myTempo = mValART.Id.Substring(0, 2) & mCodeDelimitation & mValART.Id.Substring(2)
                        If mRows.ContainsKey(myTempo) = False Then
                            myRow = New ObvaNex.Library.Row
                            myRow.Add1(mNameColumnOfCode, myTempo)
                            myRow.Add1("Title", mValART.LibelleCourt.Trim)
                            If myRow.Item1("Title").Length = 0 Then
                                myRow.Item("Title") = " "
                            End If
                            myRow.Add1("Description", mValART.LibelleLong.Trim)
                            myRow.Add1("Unit", mValART.Unite.Trim)
                            If myRow.Item1("Unit").Length = 0 Then
                                myRow.Item("Unit") = mDimensions.Rows("008.001").Item("Unit")
                            End If
                            myUnit = ObvaNex.Library.DimensionsGeneric.ConvertUnit(myRow.Item("Unit"))
                            myRow2 = mDimensions.GetRowByUnit(myUnit)
                            If mUnitReplace.ContainsKey(myRow.Item("Unit")) = False Then
                                If myRow2 Is Nothing Then
                                    myDimensionProtected = mDimensions.AddDimension(myUnit)
                                    myDimensionProtected = mDimensions.AddUnit(myDimensionProtected, myUnit, myUnit, 1, 2)
                                    mUnitReplace.Add(myRow.Item("Unit"), myDimensionProtected.Unit)
                                Else
                                    mUnitReplace.Add(myRow.Item("Unit"), myRow2.Item("Unit"))
                                End If
                            End If
                            myRow.Item("Unit") = mUnitReplace(myRow.Item("Unit"))
                            myRow.Add4("Hidden", False)
                            myRow.Add4("HiddenCode", False)
                            myRow.Add4("HiddenPrice", False)
                            myRow.Add4("HiddenQty", False)
                            myRow.Add3("Price_Purchase", 0)
                            myRow.Add3("Price_Production", 0)
                            myRow.Add3("Price_Unit", 0)
                            myRow.Add3("Price_UnitTTC", 0)

                            myRow.Add1("Reference", mValART.Id)

                            mRows.Add(myRow.Item(mNameColumnOfCode), myRow)
                        End If
                    End If
                Loop
            Catch ex As Exception
                myFileReader.Close()
                Throw ex
            End Try

            myFileReader.Close()
        End If

        'Suppression des codes à 2 chiffres sans sous-éléments
        '********************************
        Dim myKeys() As String = Nothing

        ' Removes each two-character group row not directly followed by an article row; the next
        ' key in mRows.Keys order is taken as the group's first child. E.g. keys "10", "11",
        ' "11.002": "10" is removed because "11" also has two characters, while "11" stays.
        If mRows.Count > 0 Then
            ReDim myKeys(0 To mRows.Count - 1)
            ' Keys are copied first because rows are removed during the loop; the next-key lookup
            ' still works since only myKeys(I) is ever removed.
            mRows.Keys.CopyTo(myKeys, 0)
            For I As Integer = 0 To myKeys.Length - 1
                ' Reads the "Code" column; length 2 marks a group row, as article codes built
                ' above are six characters.
                If mRows(myKeys(I)).Item1("Code").Length = 2 Then
                    ' A group row in the last key position is always removed.
                    If I = myKeys.Length - 1 OrElse mRows(myKeys(I + 1)).Item1("Code").Length = 2 Then
                        mRows.Remove(myKeys(I))
                    End If
                End If
            Next
        End If

        Try
            ' Keys are built only once all rows are final; on failure the error goes to the plugin
            ' host and to a message box, and Initializes returns False.
            MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            MsgBox("Error to create keys in " & mNameTable)
            Initializes = False
            Exit Function
        End Try
        Initializes = True
    End Function

    ''' <summary>
    ''' Reads the next 36 characters and splits them by position; a fresh structure is assigned each
    ''' call, so no field survives from the previous record.
    ''' </summary>
    Private Shared Sub ReadBlock(ByRef iFile As IO.StreamReader, ByRef mValCDE As ProgemiCDE)
        Dim myBytes(0 To 35) As Char

        mValCDE = New ProgemiCDE
        iFile.ReadBlock(myBytes, 0, myBytes.Length)
        mValCDE.Id = myBytes(0) & myBytes(1)
        mValCDE.Sep1 = myBytes(2)
        Dim myBytes2(0 To 29) As Char
        ' The label is characters 3 to 32.
        Array.Copy(myBytes, 3, myBytes2, 0, myBytes2.Length)
        mValCDE.Libelle = New String(myBytes2)
        mValCDE.Sep2 = myBytes(33)
        mValCDE.Diver = myBytes(34) & myBytes(35)
    End Sub

    ''' <summary>
    ''' Article layout by offset: Id 0-4, Sep1 5, Unite 6-10, LibelleCourt 11-50, LibelleLong
    ''' 51-370, six-character Prix, Date, AncienPrix and AncienDate at 371, 377, 383 and 389, Anexe1
    ''' 395-399, Anexe2 400, Anexe3 401, Anexe4 402-405, Sep2 406.
    ''' </summary>
    Private Shared Sub ReadBlock(ByRef iFile As IO.StreamReader, ByRef mValART As ProgemiArt)
        Dim myBytes(0 To 406) As Char

        mValART = New ProgemiArt
        iFile.ReadBlock(myBytes, 0, myBytes.Length)
        mValART.Id = myBytes(0) & myBytes(1) & myBytes(2) & myBytes(3) & myBytes(4)
        mValART.Sep1 = myBytes(5)
        mValART.Unite = myBytes(6) & myBytes(7) & myBytes(8) & myBytes(9) & myBytes(10)
        Dim myBytes2(0 To 39) As Char
        Array.Copy(myBytes, 11, myBytes2, 0, myBytes2.Length)
        mValART.LibelleCourt = New String(myBytes2)


        Dim myBytes3(0 To 319) As Char

        Array.Copy(myBytes, 51, myBytes3, 0, myBytes3.Length)
        mValART.LibelleLong = New String(myBytes3)

        ' One buffer serves the four six-character fields; each copy overwrites all six positions,
        ' so no characters carry over.
        Dim myBytes4(0 To 5) As Char
        Array.Copy(myBytes, 371, myBytes4, 0, myBytes4.Length)
        mValART.Prix = New String(myBytes4).Trim

        Array.Copy(myBytes, 377, myBytes4, 0, myBytes4.Length)
        mValART.Date = New String(myBytes4).Trim

        Array.Copy(myBytes, 383, myBytes4, 0, myBytes4.Length)
        mValART.AncienPrix = New String(myBytes4)

        Array.Copy(myBytes, 389, myBytes4, 0, myBytes4.Length)
        mValART.AncienDate = New String(myBytes4)

        Dim myBytes5(0 To 4) As Char
        Array.Copy(myBytes, 395, myBytes5, 0, myBytes5.Length)
        mValART.Anexe1 = New String(myBytes5)
        mValART.Anexe2 = myBytes(400)
        mValART.Anexe3 = myBytes(401)

        Dim myBytes6(0 To 3) As Char
        Array.Copy(myBytes, 402, myBytes6, 0, myBytes6.Length)
        mValART.Anexe4 = New String(myBytes6)

        mValART.Sep2 = myBytes(406)
    End Sub

    ''' <summary>
    ''' Supplier layout: Id 0-4, Sep1 5, Libelle 6-35, and everything from 36 to 476 goes into Sep2;
    ''' unlike the other overloads it is Friend, so it can be called elsewhere in the assembly.
    ''' </summary>
    Friend Shared Sub ReadBlock(ByRef iFile As IO.StreamReader, ByRef mValFOU As ProgemiFournisseur)
        Dim myBytes(0 To 476) As Char

        mValFOU = New ProgemiFournisseur
        iFile.ReadBlock(myBytes, 0, myBytes.Length)
        mValFOU.Id = myBytes(0) & myBytes(1) & myBytes(2) & myBytes(3) & myBytes(4)
        mValFOU.Sep1 = myBytes(5)
        Dim MyBytes2(0 To 29) As Char
        Array.Copy(myBytes, 6, MyBytes2, 0, myBytes2.Length)
        mValFOU.Libelle = New String(myBytes2)
        Dim MyBytes3(0 To 440) As Char
        Array.Copy(myBytes, 36, MyBytes3, 0, myBytes3.Length)
        mValFOU.Sep2 = New String(MyBytes3)
    End Sub

    ''' <summary>
    ''' Price-list layout: IdFour 0-4, IdOuv 5-9, Sep1 10, Prix 11-16 and Date 17-22 (both trimmed),
    ''' AncienPrix 23-28, AncienDate 29-34, Unite 35-39, three single characters 40-42 and Sep2 43;
    ''' IdFour and IdOuv stay untrimmed, matching how Initializes compares them.
    ''' </summary>
    Private Shared Sub ReadBlock(ByRef iFile As IO.StreamReader, ByRef mValBor As ProgemiBordereaux)
        Dim myBytes(0 To 43) As Char

        mValBor = New ProgemiBordereaux
        iFile.ReadBlock(myBytes, 0, myBytes.Length)
        mValBor.IdFour = myBytes(0) & myBytes(1) & myBytes(2) & myBytes(3) & myBytes(4)
        mValBor.IdOuv = myBytes(5) & myBytes(6) & myBytes(7) & myBytes(8) & myBytes(9)
        mValBor.Sep1 = myBytes(10)

        Dim myBytes4(0 To 5) As Char
        Array.Copy(myBytes, 11, myBytes4, 0, myBytes4.Length)
        mValBor.Prix = New String(myBytes4).Trim

        Array.Copy(myBytes, 17, myBytes4, 0, myBytes4.Length)
        mValBor.Date = New String(myBytes4).Trim

        Array.Copy(myBytes, 23, myBytes4, 0, myBytes4.Length)
        mValBor.AncienPrix = New String(myBytes4)

        Array.Copy(myBytes, 29, myBytes4, 0, myBytes4.Length)
        mValBor.AncienDate = New String(myBytes4)

        Dim myBytes5(0 To 4) As Char
        Array.Copy(myBytes, 35, myBytes5, 0, myBytes5.Length)
        mValBor.Unite = New String(myBytes5)

        mValBor.Vide1 = myBytes(40)
        mValBor.Vide2 = myBytes(41)
        mValBor.Vide3 = myBytes(42)
        mValBor.Sep2 = myBytes(43)
    End Sub
End Class
