' Loads a read-only, in-memory article table from fixed-width text files in the folder named by
' the plugin definition's FileName, all read with code page 858. Initializes must run first. It
' declares the columns and, when the definition asks for it, builds a code hierarchy from three
' family files whose codes grow by one delimited segment per level. It then reads the article file
' and finally builds keys through MakeKeys. Article rows go into the inherited mRows keyed by
' code, and into KeysRef keyed by their raw reference. Units are resolved against the shared
' Dimensions object taken from the definition, and added to it when missing.
Imports System.Text
Imports System.IO
Imports ObvaNex.Library

Public Class Articles
    Inherits Plugin_DB_Memory

    Dim mDimensions As Dimensions
    ''' <summary>
    ''' Used only to parse article prices. It is a copy of the invariant culture with '.' forced as
    ''' the decimal separator, so a price field such as "12.50" parses as 12.5 whatever the machine
    ''' settings.
    ''' </summary>
    Dim Culture As Globalization.CultureInfo
    ''' <summary>
    ''' Maps each article's trimmed 13-character reference to its row, separately from the code key
    ''' used in mRows. Because it is a Dictionary, a repeated reference makes Add throw, and that
    ''' aborts Initializes.
    ''' </summary>
    Friend KeysRef As New Dictionary(Of String, Row)

    ''' <summary>
    ''' With an empty code format and '.' as delimiter, codes are built in Initializes by joining
    ''' fixed-width segments of the file lines.
    ''' </summary>
    Public Sub New()
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
        ' The clone is needed because InvariantCulture is read-only, and setting the separator on
        ' it directly would throw.
        Culture = Globalization.CultureInfo.InvariantCulture.Clone
        Culture.NumberFormat.NumberDecimalSeparator = "."
    End Sub

    ''' <summary>
    ''' The Nothing check lets Dispose run a second time without failing, because KeysRef is
    ''' released on the first call.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not KeysRef Is Nothing Then
            KeysRef.Clear()
            KeysRef = Nothing
        End If
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Returns True once rows and keys are built, and False only when MakeKeys fails. Errors while
    ''' reading the files or adding rows are rethrown to the caller.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        ' The cast requires the definition to be a DefinePlugin, which supplies Dimensions, the
        ' ImportArticleFamilies switch and the Articles back-reference.
        Dim MyDef As DefinePlugin = MyDefPlugin

        Me.mDimensions = MyDef.Dimensions
        ' Publishes this instance on the definition so code holding the definition can reach the
        ' article table.
        MyDef.Articles = Me
        With mColumns.Add("Title", "Title", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_String
        End With
        With mColumns.Add("Unit", "Unit", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_String
        End With
        With mColumns.Add("Hidden", "Hidden", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Bool
        End With
        With mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Bool
        End With
        With mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Bool
        End With
        With mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Bool
        End With
        With mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Double
        End With
        With mColumns.Add("Price_Production", "Price_Production", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Double
        End With
        With mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Double
        End With
        With mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Double
        End With

        With mColumns.Add("Reference", "Reference", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_String
        End With
        With mColumns.Add("Labor", "Labor", mNameTable)
            .Type() = ColumnTypeDefinition.ctd_Bool
        End With

        ' The three family files are read top level first, so parents usually exist before the
        ' article pass. Ancestors that are still missing are created later as blank placeholders.
        If MyDef.ImportArticleFamilies Then
            'Import raw des articles et des familles
            Using MyStre As New IO.StreamReader(MyDefPlugin.FileName & "\Fcorp0.txt", Encoding.GetEncoding(858))
                Try
                    Dim line As String
                    Dim My_Row As Row

                    While Not MyStre.EndOfStream
                        'Création des articles de 2 caractères pour chaque corps d'état

                        line = MyStre.ReadLine
                        ' A line shorter than the two-character code ends this file's import by
                        ' jumping past the loop, so any lines after a blank one are ignored.
                        If line.Length < 2 Then
                            GoTo Fin_Importation_Article
                        End If
                        My_Row = New Row
                        My_Row.Add1(mNameColumnOfCode, line.Substring(0, 2))
                        My_Row.Add1("Reference", line.Substring(0, 2))
                        My_Row.Add1("Title", line.Substring(2).Trim)
                        If My_Row.Item1("Title").Length = 0 Then
                            My_Row("Title") = " "
                        End If
                        ' Hierarchy rows take the unit of the dimension row keyed "008.001". They
                        ' have zero prices and hidden price and quantity.
                        My_Row.Add1("Unit", CType(mDimensions.Rows("008.001").Item("Unit"), String))
                        My_Row.Add4("Hidden", False)
                        My_Row.Add4("HiddenCode", False)
                        My_Row.Add4("HiddenPrice", True)
                        My_Row.Add4("HiddenQty", True)
                        My_Row.Add3("Price_Purchase", 0.0#)
                        My_Row.Add3("Price_Production", 0.0#)
                        My_Row.Add3("Price_Unit", 0.0#)
                        My_Row.Add3("Price_UnitTTC", 0.0#)
                        mRows.Add(CType(My_Row.Item(mNameColumnOfCode), String), My_Row)
                    End While
                Catch ex As Exception
                    ' Closing and rethrowing passes any read or add failure to the caller of
                    ' Initializes, so a partial load is never reported as success.
                    MyStre.Close()
                    Throw ex
                End Try
' Reached by the GoTo on a short line or after the last line. Closing here before the Using
' disposes the reader does no harm.
Fin_Importation_Article:
                MyStre.Close()
            End Using

            'Import raw des chapitres
            Using MyStre As New IO.StreamReader(MyDefPlugin.FileName & "\Ffamc0.txt", Encoding.GetEncoding(858))
                Try
                    Dim line As String
                    Dim My_Row As Row

                    While Not MyStre.EndOfStream
                        'Création des chapitres de 2 caractères du code puis point et 3 caractères pour chaque corps d'état

                        line = MyStre.ReadLine
                        If line.Length < 5 Then
                            GoTo Fin_Importation_Chapitre
                        End If
                        My_Row = New Row
                        ' For example, the line "01002Masonry" gives code "01.002" and title
                        ' "Masonry". Unlike the top level, no Reference is stored for these rows.
                        My_Row.Add1(mNameColumnOfCode, line.Substring(0, 2) & mCodeDelimitation & line.Substring(2, 3))
                        My_Row.Add1("Title", line.Substring(5).Trim)
                        If My_Row.Item1("Title").Length = 0 Then
                            My_Row.Item("Title") = " "
                        End If
                        My_Row.Add1("Unit", CType(mDimensions.Rows("008.001").Item("Unit"), String))
                        My_Row.Add4("Hidden", False)
                        My_Row.Add4("HiddenCode", False)
                        My_Row.Add4("HiddenPrice", True)
                        My_Row.Add4("HiddenQty", True)
                        My_Row.Add3("Price_Purchase", 0.0#)
                        My_Row.Add3("Price_Production", 0.0#)
                        My_Row.Add3("Price_Unit", 0.0#)
                        My_Row.Add3("Price_UnitTTC", 0.0#)
                        mRows.Add(CType(My_Row.Item(mNameColumnOfCode), String), My_Row)
                    End While
                Catch ex As Exception
                    MyStre.Close()
                    Throw ex
                End Try
Fin_Importation_Chapitre:
                MyStre.Close()
            End Using

            'Import raw des corps d'état
            Using MyStre As New IO.StreamReader(MyDefPlugin.FileName & "\Fsfamc0.txt", Encoding.GetEncoding(858))
                Try
                    Dim line As String
                    Dim My_Row As Row

                    While Not MyStre.EndOfStream
                        'Création des corps d'état de 2 caractères du code, point, 3 caractères, point et 3 caractères

                        line = MyStre.ReadLine
                        If line.Length < 8 Then
                            GoTo Fin_Importation_CorpsEtat
                        End If
                        My_Row = New Row
                        ' Characters 5-7 become a third segment. For example, "01002003Plumbing"
                        ' gives code "01.002.003". Lines under 8 characters end this file.
                        My_Row.Add1(mNameColumnOfCode, line.Substring(0, 2) & mCodeDelimitation & line.Substring(2, 3) & mCodeDelimitation & line.Substring(5, 3))
                        My_Row.Add1("Title", line.Substring(8).Trim)
                        If My_Row.Item1("Title").Length = 0 Then
                            My_Row.Item("Title") = " "
                        End If
                        My_Row.Add1("Unit", CType(mDimensions.Rows("008.001").Item("Unit"), String))
                        My_Row.Add4("Hidden", False)
                        My_Row.Add4("HiddenCode", False)
                        My_Row.Add4("HiddenPrice", True)
                        My_Row.Add4("HiddenQty", True)
                        My_Row.Add3("Price_Purchase", 0.0#)
                        My_Row.Add3("Price_Production", 0.0#)
                        My_Row.Add3("Price_Unit", 0.0#)
                        My_Row.Add3("Price_UnitTTC", 0.0#)
                        mRows.Add(CType(My_Row.Item(mNameColumnOfCode), String), My_Row)
                    End While
                Catch ex As Exception
                    MyStre.Close()
                    Throw ex
                End Try
Fin_Importation_CorpsEtat:
                MyStre.Close()
            End Using
        End If

        'Import raw des articles
        Using MyStre As New IO.StreamReader(MyDefPlugin.FileName & "\Fcompo0.txt", Encoding.GetEncoding(858))
            ' Caches the unit name each raw unit text resolved to, comparing case-insensitively,
            ' so each distinct unit is looked up or created in Dimensions only once.
            Dim Units As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            Try
                Dim line As String
                Dim My_Row As Row

                While Not MyStre.EndOfStream

                    'Création des articles
                    line = MyStre.ReadLine
                    ' The layout is reference in columns 0-12, title in 13-72, unit in 73-74,
                    ' price in 75-84, labour flag in 85-86 and family code from 87. A line
                    ' shorter than 87 characters ends the import, like a blank line.
                    If line.Length < 87 Then
                        GoTo Fin_Importation_Articles
                    End If
                    My_Row = New Row
                    ' With families enabled, the code is the family path from column 87 onward
                    ' with the reference as the last segment. For example, family "01002003" and
                    ' reference "ABC123" give "01.002.003.ABC123". A family text shorter than
                    ' eight characters makes Substring throw, which aborts the import.
                    If MyDef.ImportArticleFamilies Then
                        Dim myTxt As String = line.Substring(87).Trim()
                        My_Row.Add1(mNameColumnOfCode, myTxt.Substring(0, 2) & mCodeDelimitation & myTxt.Substring(2, 3) & mCodeDelimitation & myTxt.Substring(5, 3) & mCodeDelimitation & line.Substring(0, 13).Trim)
                        Dim ParentCode As String = GetParentCode(My_Row(mNameColumnOfCode), mCodeDelimitation)                                              'Création des codes parents si nécessaire
                        ' Walks up the code, adding a blank placeholder row for each missing
                        ' ancestor. It stops at the first ancestor that already exists, or when
                        ' the parent code comes back empty.
                        While ParentCode.Length > 0 AndAlso Not mRows.ContainsKey(ParentCode)
                            Dim My_Row2 As New Row
                            My_Row2.Add1(mNameColumnOfCode, ParentCode)
                            My_Row2.Add1("Title", " ")
                            My_Row2.Add1("Unit", CType(mDimensions.Rows("008.001").Item("Unit"), String))
                            My_Row2.Add4("Hidden", False)
                            My_Row2.Add4("HiddenCode", False)
                            My_Row2.Add4("HiddenPrice", True)
                            My_Row2.Add4("HiddenQty", True)
                            mRows.Add(ParentCode, My_Row2)
                            ParentCode = Generals.GetParentCode(ParentCode, mCodeDelimitation)
                        End While
                    Else
                        ' Without families, the trimmed reference alone is the code, so it equals
                        ' the KeysRef key.
                        My_Row.Add1(mNameColumnOfCode, line.Substring(0, 13).Trim)
                    End If
                    My_Row.Add1("Reference", line.Substring(0, 13).Trim)
                    My_Row.Add1("Title", line.Substring(13, 60).Trim)
                    If My_Row.Item1("Title").Length = 0 Then
                        My_Row.Item("Title") = " "
                    End If
                    My_Row.Add1("Unit", line.Substring(73, 2).Trim)
                    ' An unparsable price does not stop the import; the article is stored with
                    ' price 0.
                    Try
                        My_Row.Add3("Price_Purchase", Generals.GetDouble(line.Substring(75, 10).Trim, Culture))
                    Catch ex As Exception
                        My_Row.Add3("Price_Purchase", 0.0)
                    End Try
                    ' The single price read from the file is copied into all three other price
                    ' columns.
                    My_Row.Add3("Price_Production", CType(My_Row.Item("Price_Purchase"), Double))
                    My_Row.Add3("Price_Unit", CType(My_Row.Item("Price_Purchase"), Double))
                    My_Row.Add3("Price_UnitTTC", CType(My_Row.Item("Price_Purchase"), Double))
                    ' Labor is true when columns 85-86 read "MO" in any letter case. Unlike
                    ' hierarchy rows, articles show their price and quantity.
                    My_Row.Add4("Labor", line.Substring(85, 2).ToUpper = "MO")
                    My_Row.Add4("Hidden", False)
                    My_Row.Add4("HiddenCode", False)
                    My_Row.Add4("HiddenPrice", False)
                    My_Row.Add4("HiddenQty", False)
                    'Import raw des unités
                    If My_Row.Item1("Unit").Length = 0 Then
                        ' A blank unit falls back to the same default dimension unit that the
                        ' hierarchy rows use.
                        My_Row.Item("Unit") = mDimensions.Rows("008.001").Item("Unit")
                    End If
                    ' Dimensions is searched with the converted unit, while the cache is keyed by
                    ' the raw text from the file.
                    Dim Unit As String = DimensionsGeneric.ConvertUnit(CType(My_Row.Item("Unit"), String))
                    Dim RowDimension As Row = mDimensions.GetRowByUnit(Unit)
                    Dim Dimension As ObvaNex.Library.DimensionProtected
                    If Units.ContainsKey(CType(My_Row.Item("Unit"), String)) = False Then
                        If RowDimension Is Nothing Then
                            ' When no dimension has this unit, a new dimension named after it is
                            ' created and the unit is added to it. The unit name returned by
                            ' Dimensions is what gets cached.
                            Dimension = mDimensions.AddDimension(Unit)
                            Dimension = mDimensions.AddUnit(Dimension, Unit, Unit, 1, 2)
                            Units.Add(CType(My_Row.Item("Unit"), String), Dimension.Unit)
                        Else
                            Units.Add(CType(My_Row.Item("Unit"), String), CType(RowDimension.Item("Unit"), String))
                        End If
                    End If
                    ' Each article ends up holding the unit name stored in Dimensions rather than
                    ' the text from the file.
                    My_Row.Item("Unit") = Units(CType(My_Row.Item("Unit"), String))
                    mRows.Add(CType(My_Row.Item(mNameColumnOfCode), String), My_Row)
                    ' KeysRef uses the bare reference even when the mRows key carries the family
                    ' path.
                    KeysRef.Add(line.Substring(0, 13).Trim, My_Row)
                End While
            Catch ex As Exception
                MyStre.Close()
                Throw ex
            End Try
Fin_Importation_Articles:
            MyStre.Close()
        End Using
        ' Keys are built only after every row is loaded. A failure here is reported through the
        ' definition's SendErr and a message box, and Initializes returns False instead of
        ' throwing.
        Try
            MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            MsgBox("Error to create keys in " & mNameTable)
            If True Then Return (False)
        End Try
        Return (True)
    End Function


End Class
