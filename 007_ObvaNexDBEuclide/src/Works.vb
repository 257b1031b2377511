' Works loads a read-only, in-memory price list from an XML file into the table structure
' inherited from Plugin_DB_Memory. New fixes the code settings and a number culture, and
' Initializes does the rest in order: base setup, column definitions, the row import, key creation
' with MakeKeys, and finally marking folder rows. Each "prodotto" element becomes one row keyed by
' its prdId. Its unit is resolved through the Dimensions object taken from the DefinePlugin, and
' its single purchase price is copied into every price column.
Imports ObvaNex.Library
Public Class Works
    Inherits Plugin_DB_Memory
    Dim mDimensions As Dimensions

    Dim Culture As Globalization.CultureInfo

    Public Sub New()
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
        ' InvariantCulture itself is read-only, so it is cloned first; setting
        ' NumberDecimalSeparator on the shared instance would throw an InvalidOperationException.
        Culture = System.Globalization.CultureInfo.InvariantCulture.Clone()
        Culture.NumberFormat.NumberDecimalSeparator = "."
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        Dim ex As Exception
        Dim i As Integer
        Dim Column As Column
        Dim Row As Library.Row
        '''' initialize the database
        MyBase.Initializes(MyDefPlugin)
        With CType(MyDefPlugin, DefinePlugin)
            'define the dimension database
            mDimensions = .Dimensions

            '''' create the columns
            Column = mColumns.Add("Title", "Title", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnText

            Column = mColumns.Add("Description", "Description", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnText

            Column = mColumns.Add("Unit", "Unit", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnText

            Column = mColumns.Add("Hidden", "Hidden", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnBoolean

            Column = mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnBoolean

            Column = mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnBoolean

            Column = mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnBoolean

            Column = mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnNumeric

            Column = mColumns.Add("Price_Production", "Price_Production", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnNumeric

            Column = mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnNumeric

            Column = mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnNumeric

            Column = mColumns.Add("Reference", "Reference", mNameTable)
            Column.Type = ColumnTypeDefinition.ColumnText

            '''' import the database
            Dim XmlDoc As Xml.XmlDocument
            XmlDoc = New Xml.XmlDocument
            XmlDoc.Load(MyDefPlugin.FileName)
            Dim Rowprev As Xml.XmlElement
            ' Item returns the first child element with this name, so the file's root must contain
            ' a "prezzario" element for the loop below to run.
            Rowprev = XmlDoc.DocumentElement.Item("prezzario")

            '*** ogni riga del prezzario è rappresentato da una voce del codice
            For Each rownode As Xml.XmlNode In Rowprev.ChildNodes

                If rownode.Name = "prodotto" Then

                    Row = New Library.Row
                    ' The prdId attribute serves both as the row key and as the visible Reference,
                    ' so every "prodotto" needs one.
                    Row.Add1(mNameColumnOfCode, rownode.Attributes("prdId").Value)
                    Row.Add1("Reference", rownode.Attributes("prdId").Value)

                    If rownode.Attributes("unitaDiMisuraId") Is Nothing Then
                        ' A product without a unitaDiMisuraId takes the Unit stored in the
                        ' dimension row "008.001".
                        Row.Add1("Unit", CStr(mDimensions.Rows("008.001")("Unit")))
                    Else
                        ' The unit id is converted with CInt before lookup, so it must be an
                        ' integer string.
                        Row.Add1("Unit", mDimensions.IdUnit(CInt(rownode.Attributes("unitaDiMisuraId").Value)))
                    End If

                    ' Only the first "prdDescrizione" child is used; breve fills Title and estesa
                    ' fills Description.
                    For Each rowdata As Xml.XmlNode In rownode.ChildNodes

                        If rowdata.Name = "prdDescrizione" Then
                            Row.Add1("Title", rowdata.Attributes("breve").Value)
                            Row.Add1("Description", rowdata.Attributes("estesa").Value)
                            Exit For
                        End If
                    Next
                    If Row.IndexOfKey("Title") < 0 Then
                        ' A single space is used when no description exists, so every row still
                        ' has a Title.
                        Row.Add1("Title", " ")
                    End If

                    For Each rowdata As Xml.XmlNode In rownode.ChildNodes

                        If rowdata.Name = "prdQuotazione" Then
                            ' Only the first "prdQuotazione" is read, and Culture is passed so its
                            ' valore text is read with "." as the decimal separator.
                            Row.Add3("Price_Purchase", Generals.GetDouble(rowdata.Attributes("valore").Value, Culture))
                            Exit For
                        End If
                    Next
                    If Row.IndexOfKey("Price_Purchase") < 0 Then
                        Row.Add3("Price_Purchase", 0.0)
                    End If
                    ' All four price columns take the purchase price, so valore "12.5" gives 12.5
                    ' in Purchase, Production, Unit and UnitTTC alike; without a quotation they
                    ' are all 0.0.
                    Row.Add3("Price_Production", CDbl(Row("Price_Purchase")))
                    Row.Add3("Price_Unit", CDbl(Row("Price_Purchase")))
                    Row.Add3("Price_UnitTTC", CDbl(Row("Price_Purchase")))
                    Row.Add4("Hidden", False)
                    Row.Add4("HiddenCode", False)
                    Row.Add4("HiddenPrice", False)
                    Row.Add4("HiddenQty", False)
                    ' Rows are stored under the same code text used as the key in MakeKeys.
                    mRows.Add(CStr(Row(mNameColumnOfCode)), Row)
                End If
            Next
            '''' create the keys
            Try
                MakeKeys()
            Catch ex
                ' A key-building failure is both reported to the host plugin and shown to the
                ' user, and Initializes returns False.
                MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
                MsgBox("Error to create keys in " & mNameTable)
                Return False
            End Try
            '''' hide the folder items
            If Not mKeys Is Nothing Then
                For i = 0 To mKeys.Length - 1
                    ' IsFolder decides from the sorted keys and the "." delimiter whether code i
                    ' groups other codes; such folder rows keep their prices, but price and
                    ' quantity are hidden.
                    If Generals.IsFolder(mKeys, i, mCodeDelimitation) Then
                        Row = mRows.Item(mKeys(i))
                        Row("HiddenPrice") = True
                        Row("HiddenQty") = True
                    End If
                Next
            End If
            Return True
        End With
    End Function

End Class
