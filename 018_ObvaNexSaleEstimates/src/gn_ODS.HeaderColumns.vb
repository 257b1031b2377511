' Lists the placeholder names that a spreadsheet template can use, and holds the structures that
' place header values into the template's named cells. GetParameters loads the configured template
' from a temporary copy, checks the format code on its "Parameters" sheet, and builds the main
' table chain from the table names stored there. It then fills a tree with header keys and table
' keys under "TEMPLATE WORKSHEET" and "SUMMARY WORKSHEET". DefStructureHeader must have Generate
' called before either GetParameters overload, because Generate sets Header and the seven table
' structures those overloads read. When Generate runs with GetParameters False, it groups named
' cells into rows (DefStructureLineEntete) and fields (DefStructureColumnEntete), then writes
' values and styles into the model sheet.
Imports ObvaNex.Library
Partial Public Class gn_ODS
    Implements IGenerate

    ''' <summary>
    ''' Adds nodes to Into and changes nothing else. The template document is opened only to read
    ''' its named cells and Parameters sheet, and it is disposed when the Using block ends.
    ''' </summary>
    Public Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode) Implements IGenerate.GetParameters
        Using document As New odsDocument
            Dim DefStrucs As DefStructureHeader
            Dim DefStrucTable As DefStructureTable1Key


            Dim WorkSheet As odsWorkSheet
            Dim TreeNodeSale As System.Windows.Forms.TreeNode

            '--- Initialisation des feuilles de calcul
            Dim tmoFileName As String = My.Computer.FileSystem.GetTempFileName
            ' The template is loaded from a temporary copy, so the configured file itself is never
            ' opened. The Finally block deletes the copy whether or not Initialize throws.
            Try
                IO.File.Copy(fConfig.txtTemplate.Text, tmoFileName, True)
                document.Initialize(tmoFileName)
            Finally
                IO.File.Delete(tmoFileName)
            End Try
            ' A template without any named cells is rejected, and the error message names the
            ' template path.
            If document.WorkSheets.NamedCellules Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MSG_001_Document_Empty, fConfig.txtTemplate.Text)

            '' Si la feuille des parametres dans le modele existe, on est dans une version < a la version 8, 8 necessite une compatibilite descendante
            If document.WorkSheets.Contains("Parameters") Then
                WorkSheet = document.WorkSheets.WorkSheet("Parameters")
                ' Cell (1,2) of the Parameters sheet holds a format code. Only the text "3"
                ' passes; any other value, including an empty cell, throws.
                Select Case CStr(WorkSheet.Cellule(1, 2).Value)
                    Case "3" 'Version 8.0.0
                        '-- OK
                    Case Else
                        Throw New ExceptionTranslated(Translation.Message.MSG_HIS_05_Version_Not_Supported)
                End Select
                Dim SubTable As DefStructureTableInitial
                ' Cell (2,2) names the main table and is converted to the TableName enum. The
                ' structure is built with no model sheet, so it only describes names and writes
                ' nothing.
                DefStrucTable = New DefStructureTable1Key(Me, CType(WorkSheet.Cellule(2, 2).Value, TableName), True, True, "", Nothing)
                Try
                    ' Cell (3,2) names the level-2 table. It is tried first as a two-key table
                    ' and, if that constructor throws, as a three-key table. If both throw,
                    ' SubTable stays Nothing, no level-2 table is attached and the level-3 step is
                    ' skipped.
                    SubTable = New DefStructureTable2Keys(DefStrucTable, CType(WorkSheet.Cellule(3, 2).Value, TableName), True, 2, "", Nothing)
                    DefStrucTable.SubTable.Add(SubTable)
                Catch ex As Exception
                    Try
                        SubTable = New DefStructureTable3Keys(DefStrucTable, CType(WorkSheet.Cellule(3, 2).Value, TableName), True, 2, "", Nothing)
                        DefStrucTable.SubTable.Add(SubTable)
                    Catch ex2 As Exception
                        SubTable = Nothing
                    End Try
                End Try
                If SubTable IsNot Nothing Then
                    Dim SubSubTable As DefStructureTableInitial
                    Try
                        ' Cell (4,2) names the level-3 table, tried the same way. It is attached
                        ' to the main table's SubTable list next to the level-2 table, not under
                        ' it. If both attempts throw, the template simply has no level-3 table.
                        SubSubTable = New DefStructureTable2Keys(DefStrucTable, CType(WorkSheet.Cellule(4, 2).Value, TableName), True, 3, "", Nothing)
                        DefStrucTable.SubTable.Add(SubSubTable)
                    Catch ex As Exception
                        Try
                            SubSubTable = New DefStructureTable3Keys(DefStrucTable, CType(WorkSheet.Cellule(4, 2).Value, TableName), True, 3, "", Nothing)
                            DefStrucTable.SubTable.Add(SubSubTable)
                        Catch ex2 As Exception
                            SubSubTable = Nothing
                        End Try
                    End Try
                End If
            Else
                ' A template with no Parameters sheet is refused outright.
                Throw New Exception("The document can be upgraded before.")
            End If
            WorkSheet = Nothing

            '--- On cree les noeuds a partir des mots clefs du modele
            '---------------------------------------------------------------------------
            TreeNodeSale = Into.Nodes.Add("TEMPLATE WORKSHEET")
            TreeNodeSale.ImageIndex = 2 : TreeNodeSale.SelectedImageIndex = 2
            TreeNodeSale.Expand()


            Dim TreeNodeChild As System.Windows.Forms.TreeNode
            TreeNodeChild = TreeNodeSale.Nodes.Add("HEADER")
            TreeNodeChild.ImageIndex = 2 : TreeNodeChild.SelectedImageIndex = 2
            DefStrucs = New DefStructureHeader
            ' With GetParameters True and no model sheet, Generate only loads the header row and
            ' builds the table structures. No named cell is looked up and no cell is written. This
            ' call must come before GetParameters, which reads Header and the seven table fields.
            DefStrucs.Generate(Me, "", True, Nothing)
            DefStrucs.GetParameters(TreeNodeChild)
            ' Dispose also disposes the header's seven table structures, so the same instance
            ' cannot be asked for names again.
            DefStrucs.Dispose()
            DefStrucs = Nothing

            ' The main table's names go directly under "TEMPLATE WORKSHEET", after the "HEADER"
            ' node, rather than inside it.
            DefStrucTable.GetParameters(TreeNodeSale)
            DefStrucTable = Nothing

            ''---------
            TreeNodeSale = Into.Nodes.Add("SUMMARY WORKSHEET")
            TreeNodeSale.ImageIndex = 2 : TreeNodeSale.SelectedImageIndex = 2
            DefStrucs = New DefStructureHeader
            ' Prefix "Summary_" is prepended to every header key and table prefix. For example,
            ' the key "Code" becomes "Summary_Code" and the user-parameter prefix becomes
            ' "Summary_Project_UserParameters_".
            DefStrucs.Generate(Me, "Summary_", True, Nothing)
            DefStrucs.GetParameters(TreeNodeSale)
            DefStrucs.Dispose()
            DefStrucs = Nothing

        End Using

    End Sub

#Region "Usings"
    ''' <summary>
    ''' One named cell inside a table group. It records the cell's name, its top-left row and
    ''' column, the library column it is bound to, a data value and a link flag. Parent points back
    ''' to the owning group.
    ''' </summary>
    Private Class DefStructureColumn
        Implements IDisposable

        Public Sub New(ByRef Parent As DefStructureGroupeCellule)
            Me.Parent = Parent
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Column = Nothing
            GC.SuppressFinalize(Me)
        End Sub
        Public Parent As DefStructureGroupeCellule

        Public Column As Library.Column
        Public NameCellule As String
        Public StartColumn As Integer
        Public StartRow As Integer
        Public Data As Object
        Public IsLink As Boolean


    End Class

    ''' <summary>
    ''' One header field placed in a template row. StartColumn is the column of its named cell,
    ''' Column is the header key read from the header row, and Type decides how SetValue converts
    ''' the value.
    ''' </summary>
    Private Class DefStructureColumnEntete
        Implements IDisposable

        Public Sub New(ByRef Parent As DefStructureLineEntete)
            Me.Parent = Parent
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
        End Sub

        Public Parent As DefStructureLineEntete
        Public StartColumn As Integer
        Public Column As String
        Public NameCellule As String
        Public Type As ColumnTypeDefinition

    End Class


    ''' <summary>
    ''' Holds the named cells of one table group. The private Generate scans these cells to find the
    ''' group's first row when a table is written horizontally.
    ''' </summary>
    Private Class DefStructureGroupeCellule
        Implements IDisposable

        ''' <summary>
        ''' The Integer in Data is stored in an Object field. Row and column come from the address's
        ''' start, so for a merged or ranged name only the top-left cell is kept.
        ''' </summary>
        Public Sub Add(ByVal Address As odsAddress, ByVal Data As Integer, ByRef Column As Library.Column, ByVal IsLink As Boolean)
            Me.Columns.Add(New DefStructureColumn(Me) With {
                .NameCellule = Address.Name,
                .Column = Column,
                .Data = Data,
                .StartRow = Address.StartRow,
                .StartColumn = Address.StartColumn,
                .IsLink = IsLink
            })
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Me.Columns Is Nothing Then Me.Columns.Clear()
            GC.SuppressFinalize(Me)
        End Sub

        Public Columns As New ObjectModel.Collection(Of DefStructureColumn)
    End Class

    ''' <summary>
    ''' Holds the header row of the sale and seven table structures: user parameters, batch, charges
    ''' on cost, charges on product, and three VAT blocks. All of them share the same name prefix.
    ''' </summary>
    Private Class DefStructureHeader
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Me.Header Is Nothing Then
                Me.Header.Dispose()
                Me.Header = Nothing
            End If
            If Not Me.UserParameters Is Nothing Then
                Me.UserParameters.Dispose()
                Me.UserParameters = Nothing
            End If
            If Not Me.Batch Is Nothing Then
                Me.Batch.Dispose()
                Me.Batch = Nothing
            End If
            If Not Me.DataChargeCost Is Nothing Then
                Me.DataChargeCost.Dispose()
                Me.DataChargeCost = Nothing
            End If
            If Not Me.DataChargeProduct Is Nothing Then
                Me.DataChargeProduct.Dispose()
                Me.DataChargeProduct = Nothing
            End If
            If Not Me.DataVAT Is Nothing Then
                Me.DataVAT.Dispose()
                Me.DataVAT = Nothing
            End If
            If Not Me.DataVAT2 Is Nothing Then
                Me.DataVAT2.Dispose()
                Me.DataVAT2 = Nothing
            End If
            If Not Me.DataVAT3 Is Nothing Then
                Me.DataVAT3.Dispose()
                Me.DataVAT3 = Nothing
            End If
            If Not Me.Lignes Is Nothing Then
                Me.Lignes.Clear()
                Me.Lignes = Nothing
            End If
            Me.ModeleIs = Nothing
            Me.gODS = Nothing
            Me.MessageLock = Nothing
            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' Generate loads the header row and, when GetParameters is False, maps named cells and
        ''' writes header values. It then builds each table structure and, when a model sheet is
        ''' given, writes that table too. GetParameters True turns it into a pure name-listing pass.
        ''' </summary>
        Public Sub Generate(ByRef gODS As gn_ODS, ByVal Prefix As String, ByVal GetParameters As Boolean, ByRef ModeleIs As odsWorkSheet)
            If gODS Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MSG_000_Argument_Is, "gODS")
            Me.gODS = gODS
            ' The header is the Generalities row keyed by the sale's Code. Two extra keys are
            ' added to it, the edition date and the price symbol, so they also appear in both
            ' GetParameters listings.
            Me.Header = gODS.mSale.Generalities.sData.Rows(gODS.mSale.Generalities.Code)
            Me.Header.Add("Project_DateEdition", Now)
            Me.Header.Add1("SYMBOLEPRICE", gODS.mSale.Plugin.SymbolePrice)


            Me.mPrefix = Prefix
            Me.ModeleIs = ModeleIs

            If Not GetParameters Then
                ' Each Generalities column is looked up as a named cell Prefix & name, then as
                ' numbered copies _1, _2, … until the first missing one. For example, with Prefix
                ' "Summary_" and column "Code", it finds "Summary_Code", then "Summary_Code_1" and
                ' "Summary_Code_2", and stops at "Summary_Code_3" if that is absent. Numbered
                ' copies are searched only when the unnumbered name exists.
                For Each Column In gODS.mSale.Generalities.sData.Columns.ToArray
                    Dim NamedCellule As odsAddress = gODS.mNamedCellules.NamedCellule(Prefix & Column.Name)
                    If NamedCellule IsNot Nothing Then
                        Me.Add(NamedCellule, Column.Name, Column.Type)
                        Dim Count As Integer = 1
                        NamedCellule = gODS.mNamedCellules.NamedCellule(Prefix & Column.Name & "_" & CStr(Count))
                        Do While NamedCellule IsNot Nothing
                            ' Every copy is added under the same column name. Two copies that sit
                            ' on the same template row therefore throw the duplicate-column error
                            ' in DefStructureLineEntete.Add.
                            Me.Add(NamedCellule, Column.Name, Column.Type)
                            Count += 1
                            NamedCellule = gODS.mNamedCellules.NamedCellule(Prefix & Column.Name & "_" & CStr(Count))
                        Loop
                    End If
                Next
                ' Each mapped field receives its header value at (row, start column) of the model
                ' sheet. The cell then takes the document style whose name equals the named cell's
                ' name, if such a style exists.
                If ModeleIs IsNot Nothing Then
                    For Each DefStrucLine In Me.Lignes.Values
                        For Each DefStrucColumn In DefStrucLine.Columns.Values
                            Dim MyCellule As odsCellule = ModeleIs.Cellule(DefStrucLine.Line, DefStrucColumn.StartColumn)
                            Me.SetValue(MyCellule, DefStrucColumn.Column, DefStrucColumn.Type, Me.Header(DefStrucColumn.Column))
                            Me.ApplyStyle(MyCellule, DefStrucColumn.NameCellule)
                        Next
                    Next
                End If
            End If

            '' Parametres de l'utilisateur
            Me.UserParameters = New DefStructureTable1Key(gODS, TableName.UserParameters, False, GetParameters, Prefix & "Project_UserParameters_", ModeleIs)
            ' The table structure gets the prefix with a trailing underscore. The private Generate
            ' gets the group name without it, because it appends "_ElementStart" itself.
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(UserParameters, mPrefix & "Project_UserParameters", ModeleIs)

            '' Enchainement de la table
            Me.Batch = New DefStructureTable1Key(gODS, TableName.EstimatedSpecifications, False, GetParameters, Prefix & "Project_Batch_", ModeleIs)
            ' The batch block has EstimatedSpecifications at the top and Batch as its level-2
            ' table. Both use the same prefix, so their names sit together in the template.
            Dim SubTable As New DefStructureTable2Keys(Me.Batch, TableName.Batch, GetParameters, 2, Prefix & "Project_Batch_", ModeleIs)
            Me.Batch.SubTable.Add(SubTable)
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(Me.Batch, mPrefix & "Project_Batch", ModeleIs)

            '' Charges du cout de revient
            Me.DataChargeCost = New DefStructureTable1Key(gODS, TableName.ChargesFromCost, False, GetParameters, Prefix & "Project_ChargesFromTotalCost_", ModeleIs)
            SubTable = New DefStructureTable2Keys(Me.DataChargeCost, TableName.VAT, GetParameters, 2, Prefix & "Project_ChargesFromTotalCost_", ModeleIs)
            Me.DataChargeCost.SubTable.Add(SubTable)
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(Me.DataChargeCost, mPrefix & "Project_ChargesFromTotalCost", ModeleIs)

            '' Charges du produit
            Me.DataChargeProduct = New DefStructureTable1Key(gODS, TableName.ChargesFromProduct, False, GetParameters, Prefix & "Project_ChargesFromTotalProduct_", ModeleIs)
            SubTable = New DefStructureTable2Keys(Me.DataChargeProduct, TableName.VAT, GetParameters, 2, Prefix & "Project_ChargesFromTotalProduct_", ModeleIs)
            Me.DataChargeProduct.SubTable.Add(SubTable)
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(Me.DataChargeProduct, mPrefix & "Project_ChargesFromTotalProduct", ModeleIs)

            '' VAT
            Me.DataVAT = New DefStructureTable1Key(gODS, TableName.VAT, False, GetParameters, Prefix & "Project_VAT_", ModeleIs)
            SubTable = New DefStructureTable2Keys(Me.DataVAT, TableName.ChargesFromCost, GetParameters, 2, Prefix & "Project_VAT_", ModeleIs)
            Me.DataVAT.SubTable.Add(SubTable)
            SubTable = New DefStructureTable2Keys(Me.DataVAT, TableName.ChargesFromProduct, GetParameters, 3, Prefix & "Project_VAT_", ModeleIs)
            Me.DataVAT.SubTable.Add(SubTable)
            SubTable = New DefStructureTable2Keys(Me.DataVAT, TableName.Batch, GetParameters, 4, Prefix & "Project_VAT_", ModeleIs)
            Me.DataVAT.SubTable.Add(SubTable)
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(Me.DataVAT, mPrefix & "Project_VAT", ModeleIs)

            '' VAT sur les charges du cout de revient
            Me.DataVAT2 = New DefStructureTable1Key(gODS, TableName.VAT, False, GetParameters, Prefix & "Project_VAT2_", ModeleIs)
            SubTable = New DefStructureTable2Keys(Me.DataVAT2, TableName.ChargesFromCost, GetParameters, 2, Prefix & "Project_VAT2_", ModeleIs)
            Me.DataVAT2.SubTable.Add(SubTable)
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(Me.DataVAT2, mPrefix & "Project_VAT2", ModeleIs)

            '' VAT sur les charges du produit
            Me.DataVAT3 = New DefStructureTable1Key(gODS, TableName.VAT, False, GetParameters, Prefix & "Project_VAT3_", ModeleIs)
            SubTable = New DefStructureTable2Keys(Me.DataVAT3, TableName.ChargesFromProduct, GetParameters, 2, Prefix & "Project_VAT3_", ModeleIs)
            Me.DataVAT3.SubTable.Add(SubTable)
            If Not GetParameters AndAlso ModeleIs IsNot Nothing Then Me.Generate(Me.DataVAT3, mPrefix & "Project_VAT3", ModeleIs)
        End Sub
        ''' <summary>
        ''' Returns the names as text lines, each preceded by Before. The list starts with a
        ''' "&lt;----Header----&gt;" marker, then each prefixed header key, then every key again
        ''' with "_1" and then with "_2", then each table's list in a fixed order. For example, keys
        ''' {"Code"} with an empty prefix give "Code", "Code_1", "Code_2". Only two numbered copies
        ''' are listed, although Generate accepts any count.
        ''' </summary>
        Public Function GetParameters(ByVal Before As String) As String()
            Dim SetLines As New List(Of String)
            SetLines.Add(Before & "<----Header---->")
            Dim Keys() As String = Me.Header.Keys
            For I = 0 To Keys.Length - 1
                SetLines.Add(Before & Me.mPrefix & Keys(I))
            Next
            For tmoIndice = 1 To 2
                For I = 0 To Keys.Length - 1
                    SetLines.Add(Before & Me.mPrefix & Keys(I) & "_" & CStr(tmoIndice))
                Next
            Next

            SetLines.AddRange(Me.UserParameters.GetParameters(Before))
            SetLines.AddRange(Me.Batch.GetParameters(Before))
            SetLines.AddRange(Me.DataChargeCost.GetParameters(Before))
            SetLines.AddRange(Me.DataChargeProduct.GetParameters(Before))
            SetLines.AddRange(Me.DataVAT.GetParameters(Before))
            SetLines.AddRange(Me.DataVAT2.GetParameters(Before))
            SetLines.AddRange(Me.DataVAT3.GetParameters(Before))
            Return SetLines.ToArray
        End Function
        ''' <summary>
        ''' Adds the same names as the text overload to the tree, without the marker line and in the
        ''' same order. If Header has no keys, only the header nodes are skipped; the table nodes
        ''' are still added.
        ''' </summary>
        Public Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
            Dim Keys() As String = Me.Header.Keys
            If Keys IsNot Nothing Then
                For I = 0 To Keys.Length - 1
                    Into.Nodes.Add(Me.mPrefix & Keys(I))
                Next
                For tmoIndice = 1 To 2
                    For I = 0 To Keys.Length - 1
                        Into.Nodes.Add(Me.mPrefix & Keys(I) & "_" & CStr(tmoIndice))
                    Next
                Next
            End If
            Me.UserParameters.GetParameters(Into)
            Me.Batch.GetParameters(Into)
            Me.DataChargeCost.GetParameters(Into)
            Me.DataChargeProduct.GetParameters(Into)
            Me.DataVAT.GetParameters(Into)
            Me.DataVAT2.GetParameters(Into)
            Me.DataVAT3.GetParameters(Into)
        End Sub

        ''' <summary>
        ''' Named cells on any sheet other than the model sheet are ignored. The rest are grouped by
        ''' start row, and a row object is created the first time a row number appears.
        ''' </summary>
        Private Sub Add(ByVal Address As odsAddress, ByVal Column As String, ByVal Type As ColumnTypeDefinition)
            If Me.ModeleIs.Name = Address.WorkSheet Then
                Dim Ligne As DefStructureLineEntete
                If Lignes.ContainsKey(Address.StartRow) Then
                    Ligne = Lignes.Item(Address.StartRow)
                Else
                    Ligne = New DefStructureLineEntete(Address.StartRow)
                    Lignes.Add(Address.StartRow, Ligne)
                End If
                Ligne.Add(Address, Column, Type)
            End If
        End Sub
        ''' <summary>
        ''' Converts Value according to the column type before writing it. ID, CODE and unlisted
        ''' types go through XmlConvert.ToString, with the overload chosen at run time from Value's
        ''' actual type. BOOL writes the generator's BoolTrue or BoolFalse, as a number when
        ''' BoolIsNumeric is set and as text otherwise.
        ''' </summary>
        Friend Sub SetValue(ByVal Cellule As Library.odsCellule, ByVal Column As String, ByVal Type As ColumnTypeDefinition, ByVal Value As Object)
            Dim NewText As RichTextBoxDraw
            Select Case Type
                Case ColumnTypeDefinition.STRING_ID, ColumnTypeDefinition.STRING_CODE
                    Cellule.Value = System.Xml.XmlConvert.ToString(Value)
                Case ColumnTypeDefinition.BOOL
                    If Me.gODS.BoolIsNumeric Then
                        Cellule.SetValueFloat(IIf(CBool(Value), Me.gODS.BoolTrue, Me.gODS.BoolFalse))
                    Else
                        Cellule.SetValueString(IIf(CBool(Value), Me.gODS.BoolTrue, Me.gODS.BoolFalse))
                    End If
                Case ColumnTypeDefinition.DATE
                    ' A cell already typed as a date gets the XML text form.
                    ' XmlDateTimeSerializationMode.Unspecified writes the time as is, with no
                    ' zone, so 10:00 is written as 10:00. Other cells go
                    ' through SetValueDate with the value as is.
                    If Cellule.ValueType = odsValueType.DateTime Or Cellule.ValueType = odsValueType.Date Then
                        Cellule.Value = System.Xml.XmlConvert.ToString(CDate(Value), System.Xml.XmlDateTimeSerializationMode.Unspecified)
                    Else
                        Cellule.SetValueDate(CDate(Value))
                    End If
                Case ColumnTypeDefinition.TEXT
                    ' Only TEXT columns whose name contains "Description" or "Observation" are
                    ' read as RTF, and the match is case-sensitive. The plain text is extracted
                    ' from the RTF. If assigning Rtf throws, the raw string is used as is, so a
                    ' plain value such as "abc" is still written as "abc".
                    If Column.Contains("Description") OrElse Column.Contains("Observation") Then
                        NewText = New RichTextBoxDraw
                        Try
                            Try
                                NewText.Rtf = CStr(Value)
                            Catch ex As Exception
                                NewText.Text = CStr(Value)
                            End Try
                            Cellule.SetValueString(NewText.Text)
                        Finally
                            If NewText IsNot Nothing Then NewText.Dispose()
                        End Try
                    Else
                        Cellule.SetValueString(CStr(Value))
                    End If
                Case Else
                    Cellule.Value = System.Xml.XmlConvert.ToString(Value)
            End Select
        End Sub
        ''' <summary>
        ''' The style is looked up by the named cell's name in the output document. If no style has
        ''' that name, the cell keeps its current style.
        ''' </summary>
        Friend Sub ApplyStyle(ByVal Cellule As odsCellule, ByVal NamedCellule As String)
            Dim MyStyle As odsStyle = Me.gODS.mOds.Styles.CelluleStyles(NamedCellule)
            If MyStyle IsNot Nothing Then Cellule.ChangeParentStyle(MyStyle)
        End Sub

        ''' <summary>
        ''' Writes one table into WriteIn over all its keys (index 0 to Keys.Length - 1). Any
        ''' exception is caught and discarded. A vertical table whose "_ElementStart" cell cannot be
        ''' resolved, for example, is left unwritten with no error.
        ''' </summary>
        Private Sub Generate(ByRef DefStruc As DefStructureTable1Key, ByVal NameGroupe As String, ByRef WriteIn As odsWorkSheet)
            Try
                Dim Ligne As Integer = 0
                If DefStruc.VerticalWrite Then
                    ' For a vertical table, the start row is the row of the named cell NameGroupe
                    ' & "_ElementStart". Generation happens only when that row is above zero.
                    Ligne = Me.gODS.mOds.WorkSheets.NamedCellules.NamedCellule(NameGroupe & "_ElementStart").StartRow
                    If Ligne > 0 Then
                        DefStruc.GenerateVertical(Nothing, DefStruc.ModeleIs.Rows.RowPosition(Ligne), 0, DefStruc.Keys.Length - 1, WriteIn)
                    End If
                Else
                    ' For a horizontal table, the start row is the smallest row among all the
                    ' group's named cells, found by starting from 99999 and lowering it. For
                    ' example, cells on rows 12 and 9 give 9; with no cells, 99999 is passed on
                    ' unchanged.
                    Ligne = 99999
                    For Each DefStrucGroupeCellule In DefStruc.GroupeCellules.Values
                        For Each DefStrucColumn In DefStrucGroupeCellule.Columns
                            If DefStrucColumn.StartRow < Ligne Then Ligne = DefStrucColumn.StartRow
                        Next
                    Next
                    DefStruc.GenerateHorizontal(Nothing, DefStruc.ModeleIs.Rows.RowPosition(Ligne), 0, DefStruc.Keys.Length - 1, WriteIn)
                End If
            Catch ex As Exception

            End Try
        End Sub

        Public gODS As gn_ODS
        Public Header As Library.Row = Nothing
        Public UserParameters As DefStructureTable1Key = Nothing

        Public ModeleIs As odsWorkSheet
        Public mPrefix As String
        Public Batch As DefStructureTable1Key = Nothing
        Public DataChargeCost As DefStructureTable1Key = Nothing
        Public DataChargeProduct As DefStructureTable1Key = Nothing
        Public DataVAT As DefStructureTable1Key = Nothing
        Public DataVAT2 As DefStructureTable1Key = Nothing
        Public DataVAT3 As DefStructureTable1Key = Nothing
        ''' <summary>
        ''' Template rows of the header fields, keyed by row number and filled by Add.
        ''' </summary>
        Public Lignes As New Dictionary(Of Integer, DefStructureLineEntete)
        Public MessageLock As New Object
    End Class

    ''' <summary>
    ''' One template row of header fields. Columns are keyed by header column name, so each name can
    ''' appear at most once per row.
    ''' </summary>
    Private Class DefStructureLineEntete
        Implements IDisposable

        Public Sub New(ByVal Line As Integer)
            Me.Line = Line
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Me.Columns Is Nothing Then Me.Columns.Clear()
            GC.SuppressFinalize(Me)
        End Sub

        Public Sub Add(ByVal Address As odsAddress, ByVal Column As String, ByVal Type As ColumnTypeDefinition)
            ' A second field with the same column name on the same row throws the duplicate-column
            ' error instead of replacing the first one.
            If Me.Columns.ContainsKey(Column) Then
                Throw New ExceptionTranslated(Translation.Message.MSG_052_Column_Already_Exist, Column)
            Else
                Me.Columns.Add(Column, New DefStructureColumnEntete(Me) With {
                    .NameCellule = Address.Name,
                    .Column = Column,
                    .StartColumn = Address.StartColumn,
                    .Type = Type
                })
            End If
        End Sub

        Public Line As Integer
        Public Columns As New Dictionary(Of String, DefStructureColumnEntete)
    End Class

#End Region
End Class
