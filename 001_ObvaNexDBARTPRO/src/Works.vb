Option Strict On
Imports ObvaNex.Library

Public Class Works
    Inherits Plugin_DB_Memory

    ''' <summary>
    ''' Dimension table taken from the plugin definition in Initializes; each row's unit is looked
    ''' up in it, and it gains a new dimension when a unit is not yet known.
    ''' </summary>
    Private mDimensions As Dimensions
    ''' <summary>
    ''' Number format used to parse prices, so a decimal point is read the same way whatever the
    ''' machine's culture is.
    ''' </summary>
    Dim Culture As Globalization.CultureInfo

    Sub New()
        MyBase.New()
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        ' The table is marked read-only; its rows come only from the file loaded in Initializes.
        mReadOnly = True

        ' InvariantCulture is read-only, so it is cloned before its decimal separator can be set.
        Culture = CType(Globalization.CultureInfo.InvariantCulture.Clone(), Globalization.CultureInfo)
        Culture.NumberFormat.NumberDecimalSeparator = "."


    End Sub

    ''' <summary>
    ''' The base initialisation runs first, then the columns are declared, and only then are the
    ''' rows filled, because each row adds values under these column names.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        ' The cast requires the definition to be a DefinePlugin.
        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

        Dim myColumn As Column
        myColumn = mColumns.Add("Title", "Title", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Str
        myColumn = mColumns.Add("Unit", "Unit", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Str

        myColumn = mColumns.Add("Hidden", "Hidden", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Boolean
        myColumn = mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Boolean
        myColumn = mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Boolean
        myColumn = mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Boolean


        myColumn = mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Dbl

        myColumn = mColumns.Add("Price_Production", "Price_Production", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Dbl
        myColumn = mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Dbl
        myColumn = mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Dbl



        myColumn = mColumns.Add("Reference", "Reference", mNameTable)
        myColumn.Type = ColumnTypeDefinition.Str


        Using Input As New System.IO.StreamReader(MyDefPlugin.FileName, System.Text.Encoding.GetEncoding(858))
        Dim myListUnit As New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Do Until Input.EndOfStream
            ' Splitting on the quote-comma-quote sequence leaves a stray quote on the first and
            ' last fields, e.g. "X1","Wall","m2","12.5" gives "X1, Wall, m2 and 12.5", which
            ' SuppressTilde then strips.
            Dim Ligne() As String = Split(Input.ReadLine(), """,""")
            ' Lines with fewer than four fields jump to the loop end and add no row.
            If Ligne.Length < 4 Then GoTo Sorte
            Dim newRow As New Row
            ' The first field serves both as the row code and as its Reference.
            newRow.Add1(mNameColumnOfCode, SuppressTilde(Ligne(0)))
            newRow.Add1("Reference", SuppressTilde(Ligne(0)))
            newRow.Add1("Title", SuppressTilde(Ligne(1)))
            ' An empty title is stored as a single space.
            If (newRow.Item1("Title").Length() = 0) Then newRow.Item("Title") = " "
            newRow.Add1("Unit", SuppressTilde(Ligne(2)))
            Try
                newRow.Add3("Price_Purchase", ObvaNex.Library.Generals.GetDouble(SuppressTilde(Ligne(3)), Culture))
            Catch ex As Exception
                ' A price that cannot be parsed is stored as zero instead of stopping the load.
                newRow.Add3("Price_Purchase", 0.0)
            End Try
            ' The production price, the unit price and the unit price with tax all start as copies
            ' of the purchase price.
            newRow.Add3("Price_Production", CDbl(newRow.Item("Price_Purchase")))
            newRow.Add3("Price_Unit", CDbl(newRow.Item("Price_Purchase")))
            newRow.Add3("Price_UnitTTC", CDbl(newRow.Item("Price_Purchase")))

            newRow.Add4("Hidden", False)
            newRow.Add4("HiddenCode", False)
            newRow.Add4("HiddenPrice", False)
            newRow.Add4("HiddenQty", False)

            ' A missing unit falls back to the unit of dimension row "008.001".
            If newRow.Item1("Unit").Length() = 0 Then newRow.Item("Unit") = mDimensions.Rows("008.001").Item("Unit")

            Dim symbol As String = ObvaNex.Library.DimensionsGeneric.ConvertUnit(CStr(newRow.Item("Unit")))
            Dim mySearchIntoDimL As ObvaNex.Library.Row = mDimensions.GetRowByUnit(symbol)

            ' myListUnit caches the resolved unit for each raw unit text, ignoring case, so the
            ' dimension lookup or creation runs only the first time a text appears.
            If Not myListUnit.ContainsKey(CStr(newRow.Item("Unit"))) Then
                If mySearchIntoDimL Is Nothing Then
                    ' An unknown symbol gets a new dimension, with a unit of that same name and a
                    ' factor of 1.0.
                    Dim NewDimL As DimensionProtected = mDimensions.AddDimension(symbol)
                    NewDimL = mDimensions.AddUnit(NewDimL, symbol, symbol, 1.0#, 2)
                    myListUnit.Add(CStr(newRow.Item("Unit")), NewDimL.Unit)
                Else
                    myListUnit.Add(CStr(newRow.Item("Unit")), CStr(mySearchIntoDimL.Item("Unit")))
                End If

            End If

            ' The raw unit text in the row is replaced by the cached resolved unit.
            newRow.Item("Unit") = myListUnit.Item(CStr(newRow.Item("Unit")))


            mRows.Add(CStr(newRow.Item(mNameColumnOfCode)), newRow)
Sorte:
        Loop
        Input.Close()
        End Using

        Try
            ' Keys are built only after every row is loaded. A failure is reported both to the
            ' plugin and in a message box, and Initializes then returns False.
            MakeKeys()
        Catch ex As Exception
            MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            MsgBox("Error to create keys in " & mNameTable)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Removes at most one closing quote and one opening quote, then trims spaces, e.g. "X1 gives
    ''' X1.
    ''' </summary>
    Private Function SuppressTilde(ByVal Texte As String) As String
        If Texte.EndsWith("""") Then Texte = Texte.Substring(0, Texte.Length - 1)
        If Texte.StartsWith("""") Then Texte = Texte.Substring(1)
        Return Texte.Trim()
    End Function

End Class
