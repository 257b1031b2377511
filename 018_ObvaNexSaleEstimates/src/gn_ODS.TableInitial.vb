Partial Public Class gn_ODS
    Implements IGenerate

#Region "Parameters of the template"
    ' Read from the Parameters sheet of the template by Initialize.
    Public Property HideReserved As Boolean
    Public Property PageBreakAfterEachTable As Boolean
    Public Property SetSummaryInAnotherPage As Boolean
    Public Property HideLowerLevelOfCode As Boolean
    Public Property LineBreakBeforeLots As Boolean
    Public Property LineBreakBeforeChapters As Boolean
    Public Property LineBreakBeforeElements As Boolean
    Public Property ReplaceTitleLots As Boolean
    Public Property ReplaceTitleChapters As Boolean
    Public Property ReplaceTitleElements As Boolean
    ''' <summary>
    ''' True when BoolTrue and BoolFalse are written as numbers, False when written as text.
    ''' </summary>
    Public Property BoolIsNumeric As Boolean
    Public Property BoolTrue As String
    Public Property BoolFalse As String
#End Region

    ''' <summary>
    ''' The table of the sale estimate that a structure reads its rows from.
    ''' </summary>
    Private Function GetTable(ByVal What As TableName) As ITable1
        Select Case What
            Case TableName.EstimatedSpecifications : Return mSale.EstimatedSpecifications.sData
            Case TableName.Articles : Return mSale.Articles.sData
            Case TableName.BuildingContract : Return mSale.BuildingContract.sData
            Case TableName.TechnicalSpecifications : Return mSale.TechnicalSpecifications.sData
            Case TableName.Contractors : Return mSale.Contractors.sData
            Case TableName.Dimensions : Return mSale.Dimensions.sData
            Case TableName.VAT : Return mSale.VATs.sData
            Case TableName.Generals : Return mSale.Generalities.sData
            Case TableName.Quantitative : Return mSale.Quantitative.sData
            Case TableName.Locations : Return mSale.Locations.sData
            Case TableName.BatchAllocation : Return mSale.Generalities.sDataBatchAllocation
            Case TableName.UserParameters : Return mSale.UserParameters.sData
            Case TableName.ChargesFromCost : Return New gn_Charges(mSale.Generalities.sDataChargesFromCost)
            Case TableName.ChargesFromProduct : Return New gn_Charges(mSale.Generalities.sDataChargesFromProduct)
            Case TableName.Batch : Return New gn_Charges(mSale.Generalities.sDataBatch)
        End Select
        Throw New ExceptionTranslated(Translation.Message.GODS_NotTemplateIs_197, What.ToString)
    End Function

    ''' <summary>
    ''' The link table between two tables of the sale estimate, with Code on the side of First.
    ''' Nothing when the two tables have no link of two codes.
    ''' </summary>
    Private Function GetLink(ByVal First As TableName, ByVal Second As TableName) As ITable2
        With mSale.EstimatedSpecifications
            Select Case First
                Case TableName.EstimatedSpecifications
                    Select Case Second
                        Case TableName.EstimatedSpecifications : Return .sDataWorksLink
                        Case TableName.Articles : Return .sDataArticlesLink
                        Case TableName.Contractors : Return .sDataContractorsLink
                        Case TableName.TechnicalSpecifications : Return .sDataTechnicalSpecificationsLink
                        Case TableName.Batch
                            Dim DataBatch As New gn_DataBatch
                            DataBatch.Initializes(mSale.Generalities.sDataBatch, .sData)
                            Return DataBatch
                    End Select
                Case TableName.Articles
                    If Second = TableName.Contractors Then Return mSale.Articles.sDataContractorsLink
                Case TableName.ChargesFromCost
                    If Second = TableName.VAT Then Return mSale.Generalities.sDataChargesFromCost
                Case TableName.ChargesFromProduct
                    If Second = TableName.VAT Then Return mSale.Generalities.sDataChargesFromProduct
                Case TableName.Batch
                    If Second = TableName.VAT Then
                        Dim DataBatch As New gn_DataBatch
                        DataBatch.Initializes(mSale.Generalities.sDataBatch, mSale.VATs.sData, True)
                        Return DataBatch
                    End If
            End Select
        End With
        Return Nothing
    End Function

    Partial Private Class tWorker
        ''' <summary>
        ''' Index of the first and of the last key (inclusive) this worker writes.
        ''' </summary>
        Public StartWork As Integer
        Public EndWork As Integer
    End Class

    Partial Private MustInherit Class DefStructureTableInitial
        Public gODS As gn_ODS
        Public What As TableName
        ''' <summary>
        ''' Level of a sub table (2 or 3), which names its cells: Table2_Code, Link2_Code...
        ''' </summary>
        Public Index As Integer
        Public IsTablePrincipal As Boolean
        Public Parent As DefStructureTable1Key
        Public ModeleIs As odsWorkSheet
        Protected mPrefix As String = ""
        Public VerticalWrite As Boolean = True
        ''' <summary>
        ''' Cells written together: one template row when writing down, one template column when
        ''' writing across.
        ''' </summary>
        Public GroupeCellules As New SortedDictionary(Of Integer, DefStructureGroupeCellule)
        Public Data As ITable
        Public DataLink As ITable
        ''' <summary>
        ''' Keys of Data.
        ''' </summary>
        Public Keys As String()

        Public Sub New(ByRef gODS As gn_ODS, ByVal What As TableName, ByVal IsTablePrincipal As Boolean, ByRef ModeleIs As odsWorkSheet)
            Me.gODS = gODS
            Me.What = What
            Me.IsTablePrincipal = IsTablePrincipal
            Me.ModeleIs = ModeleIs
            SetData(gODS.GetTable(What))
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            GroupeCellules.Clear()
            Data = Nothing
            DataLink = Nothing
            Parent = Nothing
            gODS = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Sets the table read for the elements and its keys.
        ''' </summary>
        Protected Sub SetData(ByVal Table As ITable1)
            Data = Table
            If Table IsNot Nothing Then Keys = Table.Keys
        End Sub

        ''' <summary>
        ''' Binds a named cell of the template; Data is 1 for Data, 2 for DataLink, 3 for a third table.
        ''' </summary>
        Protected Sub Add(ByVal Address As odsAddress, ByVal Data As Integer, ByVal Column As Column, ByVal IsLink As Boolean)
            Dim Position As Integer = If(VerticalWrite, Address.StartRow, Address.StartColumn)
            If Not GroupeCellules.ContainsKey(Position) Then GroupeCellules.Add(Position, New DefStructureGroupeCellule)
            GroupeCellules(Position).Add(Address, Data, Column, IsLink)
        End Sub

        ''' <summary>
        ''' Binds the cells named Name & "IsHorizontal", Name & "ElementIsFolder", Name & "ElementLevel"
        ''' and Name & each column of Table.
        ''' </summary>
        Protected Sub AddCellules(ByVal Name As String, ByVal Table As ITable, ByVal Data As Integer, ByVal IsLink As Boolean)
            If Table Is Nothing Then Exit Sub
            Dim C As odsAddress
            If Not IsLink Then
                If gODS.mNamedCellules.Contains(Name & "IsHorizontal") Then Me.VerticalWrite = False
                C = gODS.mNamedCellules.NamedCellule(Name & "ElementIsFolder")
                If C IsNot Nothing Then Me.Add(C, Data, Nothing, False)
                C = gODS.mNamedCellules.NamedCellule(Name & "ElementLevel")
                If C IsNot Nothing Then Me.Add(C, Data, Nothing, False)
            End If
            For I As Integer = 0 To Table.Columns.Count - 1
                C = gODS.mNamedCellules.NamedCellule(Name & Table.Columns(I).Name)
                If C IsNot Nothing Then Me.Add(C, Data, Table.Columns(I), IsLink)
            Next
        End Sub

        Public MustOverride Sub GenerateVertical(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByRef inRow As odsRow, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
        Public MustOverride Sub GenerateHorizontal(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByVal firstCelluleRowPosition As Integer, ByRef inRow As odsRow, ByRef inCol As Integer, ByVal Key As String, ByRef WriteIn As odsWorkSheet)

        Protected Sub SetValue(ByVal Cellule As odsCellule, ByVal Key As String, ByVal Column As Column, ByRef IsEmpty As Boolean)
            SetValue(Cellule, Column, CType(Me.Data, ITable1).Rows(Key, Column.Name), IsEmpty)
        End Sub

        ''' <summary>
        ''' Writes the element Key of Data into the cells, each cell group on a new row after inRow
        ''' made from StartRow; a row left empty is removed.
        ''' </summary>
        Protected Sub WriteElementVertical(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByRef inRow As odsRow, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            For Each GroupeCellule As DefStructureGroupeCellule In Me.GroupeCellules.Values
                Dim IsCelluleValid As Boolean = False
                Dim NewRow As odsRow = WriteIn.Rows.Add(inRow, Nothing, StartRow)
                For Each Cellule As DefStructureColumn In GroupeCellule.Columns
                    Dim IsEmpty As Boolean = True
                    WriteCellule(NewRow.Cellules.CellulePosition(Cellule.StartColumn), Cellule, Key, IsEmpty)
                    IsCelluleValid = IsCelluleValid Or Not IsEmpty
                    If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Next
                If IsCelluleValid Then
                    inRow = NewRow
                Else
                    WriteIn.Rows.Remove(NewRow)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes the element Key of Data across the sheet, one column per kept cell group from inCol.
        ''' </summary>
        Protected Sub WriteElementHorizontal(ByRef Worker As BackgroundWorker, ByVal firstCelluleRowPosition As Integer, ByRef inRow As odsRow, ByRef inCol As Integer, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            For Each GroupeCellule As DefStructureGroupeCellule In Me.GroupeCellules.Values
                Dim IsCelluleValid As Boolean = False
                For Each Cellule As DefStructureColumn In GroupeCellule.Columns
                    Dim IsEmpty As Boolean = True
                    WriteCellule(WriteIn.Cellule(inRow.GetPosition + Cellule.StartRow - firstCelluleRowPosition, inCol), Cellule, Key, IsEmpty)
                    IsCelluleValid = IsCelluleValid Or Not IsEmpty
                    If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Next
                If IsCelluleValid Then inCol += 1
            Next
        End Sub

        Private Sub WriteCellule(ByVal Target As odsCellule, ByVal Cellule As DefStructureColumn, ByVal Key As String, ByRef IsEmpty As Boolean)
            If Cellule.Column IsNot Nothing Then
                SetValue(Target, Key, Cellule.Column, IsEmpty)
            ElseIf Cellule.NameCellule.EndsWith("ElementIsFolder") Then
                SetValue(Target, Nothing, Keys IsNot Nothing AndAlso Generals.IsFolder(Keys, Key, Data.CodeDelimitation), IsEmpty)
            ElseIf Cellule.NameCellule.EndsWith("ElementLevel") Then
                SetValue(Target, Nothing, Generals.GetLevelCode(Key, Data.CodeDelimitation), IsEmpty)
            End If
        End Sub
    End Class

    Partial Private Class DefStructureTable2Keys
        Public Shadows ReadOnly Property DataLink As ITable2
            Get
                Return MyBase.DataLink
            End Get
        End Property
        ''' <summary>
        ''' Keys of DataLink.
        ''' </summary>
        Public KeysLink As KeyDefinition2()
        Public Order As CodeOrder2 = CodeOrder2.CodeCode2

        ''' <summary>
        ''' A table nested in Parent, read through a link of two codes (or through the column
        ''' the two tables share); throws when the two tables have no such link.
        ''' </summary>
        Public Sub New(ByRef Parent As DefStructureTable1Key, ByVal What As TableName, ByVal GetParameters As Boolean, ByVal Index As Integer, ByVal Prefix As String, ByRef ModeleIs As odsWorkSheet)
            MyBase.New(Parent.gODS, What, False, ModeleIs)
            Me.Parent = Parent
            Me.Index = Index
            Me.mPrefix = Prefix
            Dim Link As ITable2 = Nothing
            Select Case Parent.What
                Case TableName.VAT
                    ' Charges and batches under a VAT are read from their link alone.
                    Link = gODS.GetLink(What, TableName.VAT)
                    If Link IsNot Nothing Then Data = Nothing : Keys = Nothing
                Case TableName.Dimensions, TableName.BuildingContract
                Case TableName.BatchAllocation
                    SetData(gODS.GetTable(TableName.Contractors))
                Case Else
                    If Not (What = TableName.Dimensions OrElse What = TableName.BuildingContract OrElse (What = TableName.VAT AndAlso gODS.GetLink(Parent.What, What) Is Nothing)) Then
                        Link = gODS.GetLink(Parent.What, What)
                        If Link Is Nothing Then
                            Link = gODS.GetLink(What, Parent.What)
                            Me.Order = CodeOrder2.Code2Code
                        End If
                        If Link Is Nothing Then Throw New ExceptionTranslated(Translation.Message.GODS_NotTemplateIs_197, Parent.What.ToString & "/" & What.ToString)
                        ' A batch's own row is its VAT rate, the link's second code.
                        If What = TableName.Batch Then SetData(gODS.GetTable(TableName.VAT))
                    End If
            End Select
            MyBase.DataLink = Link
            If Link IsNot Nothing Then KeysLink = Link.Keys
            If GetParameters Then Exit Sub
            AddCellules(Prefix & "Table" & Index & "_", Data, 1, False)
            AddCellules(Prefix & "Link" & Index & "_", Link, 2, True)
        End Sub

        ''' <summary>
        ''' Writes the element whose row is Key of Data.
        ''' </summary>
        Protected Sub WriteElementVertical(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByRef inRow As odsRow, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            MyBase.WriteElementVertical(Worker, StartRow, inRow, Key, WriteIn)
        End Sub
        Protected Sub WriteElementHorizontal(ByRef Worker As BackgroundWorker, ByVal firstCelluleRowPosition As Integer, ByRef inRow As odsRow, ByRef inCol As Integer, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            MyBase.WriteElementHorizontal(Worker, firstCelluleRowPosition, inRow, inCol, Key, WriteIn)
        End Sub
        Protected Sub SetValue(ByVal Cellule As odsCellule, ByVal Key As String, ByVal Column As Column, ByRef IsEmpty As Boolean)
            MyBase.SetValue(Cellule, Key, Column, IsEmpty)
        End Sub
        Protected Sub SetValue(ByVal Cellule As odsCellule, ByVal Column As Column, ByVal Value As Object, ByRef IsEmpty As Boolean)
            MyBase.SetValue(Cellule, Column, Value, IsEmpty)
        End Sub
    End Class

    Partial Private Class DefStructureTable3Keys
        Public Shadows ReadOnly Property DataLink As ITable3
            Get
                Return MyBase.DataLink
            End Get
        End Property
        ''' <summary>
        ''' The third table of the link: its cells are named Table{Index}b_.
        ''' </summary>
        Public DataTierce As ITable1
        Public Order As CodeOrder3

        ''' <summary>
        ''' A table nested in Parent through the link of the estimate, quantities and locations
        ''' (three codes); throws for any other pair.
        ''' </summary>
        Public Sub New(ByRef Parent As DefStructureTable1Key, ByVal What As TableName, ByVal GetParameters As Boolean, ByVal Index As Integer, ByVal Prefix As String, ByRef ModeleIs As odsWorkSheet)
            MyBase.New(Parent.gODS, What, False, ModeleIs)
            Me.Parent = Parent
            Me.Index = Index
            Me.mPrefix = Prefix
            ' Position of each table in the link: Code the estimate, Code2 the quantity, Code3 the location.
            Dim Positions As TableName() = {TableName.EstimatedSpecifications, TableName.Quantitative, TableName.Locations}
            Dim P As Integer = Array.IndexOf(Positions, Parent.What)
            Dim W As Integer = Array.IndexOf(Positions, What)
            If P < 0 OrElse W < 0 OrElse P = W Then Throw New ExceptionTranslated(Translation.Message.GODS_NotTemplateIs_197, Parent.What.ToString & "/" & What.ToString)
            Dim T As Integer = 3 - P - W
            Me.Order = System.Enum.Parse(GetType(CodeOrder3), {"Code", "Code2", "Code3"}(P) & {"Code", "Code2", "Code3"}(W) & {"Code", "Code2", "Code3"}(T))
            MyBase.DataLink = gODS.mSale.EstimatedSpecifications.sDataQuantitativeLink
            DataTierce = gODS.GetTable(Positions(T))
            If GetParameters Then Exit Sub
            AddCellules(Prefix & "Table" & Index & "_", Data, 1, False)
            AddCellules(Prefix & "Link" & Index & "_", MyBase.DataLink, 2, True)
            AddCellules(Prefix & "Table" & Index & "b_", DataTierce, 3, False)
        End Sub

        Protected Overloads Sub SetValue(ByVal Cellule As odsCellule, ByVal Key As String, ByVal Key2 As String, ByVal Key3 As String, ByVal Column As Column, ByRef IsEmpty As Boolean)
            SetValue(Cellule, Column, Me.DataLink.Rows(Key, Key2, Key3, Column.Name), IsEmpty)
        End Sub
        Protected Overloads Sub SetValue(ByVal Cellule As odsCellule, ByVal Table As ITable1, ByVal Key As String, ByVal Column As Column, ByRef IsEmpty As Boolean)
            SetValue(Cellule, Column, Table.Rows(Key, Column.Name), IsEmpty)
        End Sub
    End Class
End Class

''' <summary>
''' Where the codes of a two-code link stand: CodeCode2 when the parent's code is the link's Code.
''' </summary>
Friend Enum CodeOrder2 As Integer
    CodeCode2
    Code2Code
End Enum

''' <summary>
''' Where the parent's code, the table's own code and the third code stand in a three-code link.
''' </summary>
Friend Enum CodeOrder3 As Integer
    CodeCode2Code3
    CodeCode3Code2
    Code2CodeCode3
    Code2Code3Code
    Code3CodeCode2
    Code3Code2Code
End Enum
