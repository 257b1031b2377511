''' <summary>
''' Read-only catalogue read once from the table WORKS of the Hercule database (Connexion(0)):
''' CODE ("." between levels), TITLE, DESCRIPTION, UNIT and PRICE_PURCHASE. The library's SQL
''' quotes names with brackets, which Firebird does not take, so the rows are held in memory.
''' </summary>
Public Class Works
    Inherits Plugin_DB_Memory

    Private mDimensions As Dimensions

    Public Sub New()
        MyBase.New()
        mNameTable = "Works"
        mCodeFormat = ""
        ' "." splits the levels of a code. The same delimiter is passed to Generals.IsFolder below
        ' when folder rows are marked.
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        ' Read-only: rows are only ever filled from the database in Initializes.
        mReadOnly = True
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        ' Must not be Nothing once any row is read, because the first row's unit is always looked
        ' up in it.
        mDimensions = DirectCast(MyDefPlugin, DefinePlugin).Dimensions
        ' CType throws if Connexion(0) is not an FbConnection. A plug-in with no connection makes
        ' Initializes return False before any column is added.
        Dim Connexion As FbConnection = CType(MyDefPlugin.Connexion(0), FbConnection)
        If Connexion Is Nothing Then Return False

        For Each Name As String In New String() {"Title", "Description", "Unit", "Reference"}
            mColumns.Add(Name, Name, mNameTable).Type = ColumnTypeDefinition.String
        Next
        For Each Name As String In New String() {"Hidden", "HiddenCode", "HiddenPrice", "HiddenQty"}
            mColumns.Add(Name, Name, mNameTable).Type = ColumnTypeDefinition.Boolean
        Next
        For Each Name As String In New String() {"Price_Purchase", "Price_Production", "Price_Unit", "Price_UnitTTC"}
            mColumns.Add(Name, Name, mNameTable).Type = ColumnTypeDefinition.Double
        Next

        ' Each distinct unit text is resolved once: a unit unknown to the dimensions gets its own.
        Dim dicUnit As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        ' Rows come in code order, so among codes that are equal after trimming, the first one
        ' read is kept.
        Using Command As New FbCommand("SELECT CODE, TITLE, DESCRIPTION, UNIT, PRICE_PURCHASE FROM WORKS ORDER BY CODE", Connexion)
            Using Reader As FbDataReader = Command.ExecuteReader
                Do While Reader.Read
                    Dim r As New Row
                    ' CODE is read without a DBNull check, so every row needs one. The trimmed
                    ' code serves as the row key, the code column and Reference.
                    Dim Code As String = CStr(Reader.GetValue(0)).Trim
                    r.Add1(mNameColumnOfCode, Code)
                    r.Add1("Reference", Code)
                    r.Add1("Title", If(Reader.IsDBNull(1), "", CStr(Reader.GetValue(1)).Trim))
                    ' A blank title becomes a single space, so no row keeps an empty Title.
                    If r.Item1("Title").Length = 0 Then r.Item("Title") = " "
                    ' The description keeps its spaces, unlike the other texts.
                    r.Add1("Description", If(Reader.IsDBNull(2), "", CStr(Reader.GetValue(2))))
                    Dim Unit As String = If(Reader.IsDBNull(3), "", CStr(Reader.GetValue(3)).Trim)
                    ' A row with no unit takes the unit of the dimensions row "008.001".
                    If Unit.Length = 0 Then Unit = CStr(mDimensions.Rows("008.001").Item("Unit"))
                    ' The dictionary ignores case, so "m2" then "M2" are resolved only once, and
                    ' the second row reuses the first row's resulting unit.
                    If Not dicUnit.ContainsKey(Unit) Then
                        Dim n As String = DimensionsGeneric.ConvertUnit(Unit)
                        Dim SpecUnit As Row = mDimensions.GetRowByUnit(n)
                        If SpecUnit Is Nothing Then
                            ' A unit the dimensions don't know gets a new dimension and unit built
                            ' from the converted text. The row stores the unit that AddUnit
                            ' reports.
                            dicUnit.Add(Unit, mDimensions.AddUnit(mDimensions.AddDimension(n), n, n, 1, 2).Unit)
                        Else
                            dicUnit.Add(Unit, CStr(SpecUnit.Item("Unit")))
                        End If
                    End If
                    r.Add1("Unit", dicUnit(Unit))
                    ' Production, unit and TTC prices all start equal to the purchase price.
                    Dim Price As Double = If(Reader.IsDBNull(4), 0, Convert.ToDouble(Reader.GetValue(4)))
                    r.Add3("Price_Purchase", Price)
                    r.Add3("Price_Production", Price)
                    r.Add3("Price_Unit", Price)
                    r.Add3("Price_UnitTTC", Price)
                    r.Add4("Hidden", False)
                    r.Add4("HiddenCode", False)
                    r.Add4("HiddenPrice", False)
                    r.Add4("HiddenQty", False)
                    ' Later rows with an existing code are dropped.
                    If Not mRows.ContainsKey(Code) Then mRows.Add(Code, r)
                Loop
            End Using
        End Using

        Try
            ' A failure here is reported through the plug-in and makes Initializes return False,
            ' even though mRows is already filled.
            MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            Return False
        End Try

        ' Folder rows show no price or quantity.
        If mKeys IsNot Nothing Then
            ' Each key is looked up again in mRows to change that row's hidden flags.
            For i As Integer = 0 To mKeys.Length - 1
                If Generals.IsFolder(mKeys, i, mCodeDelimitation) Then
                    mRows(mKeys(i)).Item("HiddenPrice") = True
                    mRows(mKeys(i)).Item("HiddenQty") = True
                End If
            Next
        End If
        Return True
    End Function
End Class
