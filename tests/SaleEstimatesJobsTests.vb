''' <summary>
''' Jobs of the sale-estimate editor (018) that run without Jet, on tables held in memory: the repair
''' of a project (RepairProject), the undo and redo of a change, the conversion of an ODS template
''' of the previous version.
''' </summary>
Public Class SaleEstimatesJobsTests

    ''' <summary>A table in memory; each line is "Code;Column=Value;...".</summary>
    Private Class MemoryTable
        Inherits Library.Plugin_DB_Memory
        Public Sub New(ByVal ParamArray Lines() As String)
            mReadOnly = False
            Initializes(Nothing)
            For Each Line As String In Lines
                Dim Parts() As String = Line.Split(";"c)
                Add(Parts(0), RowOf(mColumns, Parts, 1))
            Next
        End Sub
    End Class

    ''' <summary>The values "Column=Value" of Parts from First on, their columns added to Columns.</summary>
    Private Shared Function RowOf(ByVal Columns As Library.Columns, ByVal Parts() As String, ByVal First As Integer) As Library.Row
        Dim NewRow As New Library.Row
        For i As Integer = First To Parts.Length - 1
            Dim Pair() As String = Parts(i).Split("="c)
            If Columns.IndexOf(Pair(0)) < 0 Then Columns.Add(Pair(0))
            NewRow.Add(Pair(0), Pair(1))
        Next
        Return NewRow
    End Function

    ''' <summary>
    ''' A link table in memory (the project's batches, charges and links): a row by code and second
    ''' code, kept under the key "Code|Code2"; each line is "Code;Code2;Column=Value;...".
    ''' </summary>
    Private Class MemoryLink
        Inherits Library.Plugin_DB_Memory
        Implements Library.ITable2
        Private ReadOnly mName2 As String

        Public Sub New(ByVal Name2 As String, ByVal ParamArray Lines() As String)
            mName2 = Name2
            mNameColumnOfCode = "Key"
            mReadOnly = False
            Initializes(Nothing)
            mColumns.Add("Code")
            mColumns.Add(Name2)
            For Each Line As String In Lines
                Dim Parts() As String = Line.Split(";"c)
                AddLink(Parts(0), Parts(1), RowOf(mColumns, Parts, 2))
            Next
        End Sub

        Private Function Links(ByVal Match As Func(Of Library.Row, Boolean)) As List(Of Library.Row)
            Dim Result As New List(Of Library.Row)
            For Each Item As Library.Row In mRows.Values
                If Match(Item) Then Result.Add(Item.Clone)
            Next
            Return Result
        End Function
        Private Function KeyOf(ByVal Item As Library.Row) As Library.KeyDefinition2
            Return New Library.KeyDefinition2(CStr(Item.Item("Code")), CStr(Item.Item(mName2)))
        End Function

        ''' <summary>A change of a code moves the row to its new key.</summary>
        Public Overrides Sub Updates(ByRef Filter As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition)
            MyBase.Updates(Filter, Values)
            For Each Item As Library.Row In Links(Function(r) True)
                Dim Key As String = CStr(Item.Item("Key"))
                If Key <> Item.Item("Code") & "|" & Item.Item(mName2) Then
                    mRows.Remove(Key)
                    AddLink(CStr(Item.Item("Code")), CStr(Item.Item(mName2)), Item)
                End If
            Next
        End Sub

        Public ReadOnly Property AutoResizeCodeFormat2 As Boolean Implements Library.ITable2.AutoResizeCodeFormat2
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property CodeDelimitation2 As String Implements Library.ITable2.CodeDelimitation2
            Get
                Return "."
            End Get
        End Property
        Public ReadOnly Property CodeFormat2 As String Implements Library.ITable2.CodeFormat2
            Get
                Return ""
            End Get
        End Property
        Public Function GetFormatedCode2(ByVal Code2 As String) As String Implements Library.ITable2.GetFormatedCode2
            Return Code2
        End Function
        Public ReadOnly Property AllKeys As Library.KeyDefinition2() Implements Library.ITable2.Keys
            Get
                Return Links(Function(r) True).ConvertAll(AddressOf KeyOf).ToArray
            End Get
        End Property
        Public ReadOnly Property KeysOf(ByVal Code As String) As String() Implements Library.ITable2.Keys
            Get
                Return Links(Function(r) r.Item("Code") = Code).ConvertAll(Function(r) CStr(r.Item(mName2))).ToArray
            End Get
        End Property
        Public ReadOnly Property Keys2(ByVal Code2 As String) As String() Implements Library.ITable2.Keys2
            Get
                Return Links(Function(r) r.Item(mName2) = Code2).ConvertAll(Function(r) CStr(r.Item("Code"))).ToArray
            End Get
        End Property
        Public ReadOnly Property KeysBySeparator(ByVal UseSeparator As String) As String() Implements Library.ITable2.KeysBySeparator
            Get
                Return Links(Function(r) True).ConvertAll(Function(r) r.Item("Code") & UseSeparator & r.Item(mName2)).ToArray
            End Get
        End Property
        Public Function GetLinks(ByRef Filter As Library.FiltersDefinition) As Library.KeyDefinition2() Implements Library.ITable2.GetKeys
            Dim Chosen As Library.FiltersDefinition = Filter
            Return Links(Function(r) Chosen Is Nothing OrElse Chosen.IsMatch(r)).ConvertAll(AddressOf KeyOf).ToArray
        End Function
        Public ReadOnly Property Link(ByVal Code As String, ByVal Code2 As String) As Library.Row Implements Library.ITable2.Rows
            Get
                Return Rows(Code & "|" & Code2)
            End Get
        End Property
        Public ReadOnly Property LinkValue(ByVal Code As String, ByVal Code2 As String, ByVal NameOfColumn As String) As Object Implements Library.ITable2.Rows
            Get
                Return Rows(Code & "|" & Code2, NameOfColumn)
            End Get
        End Property
        Public ReadOnly Property RowsAllForCode(ByVal Code As String) As Library.Row() Implements Library.ITable2.RowsAllForCode
            Get
                Return Links(Function(r) r.Item("Code") = Code).ToArray
            End Get
        End Property
        Public ReadOnly Property RowsAllForCode2(ByVal Code2 As String) As Library.Row() Implements Library.ITable2.RowsAllForCode2
            Get
                Return Links(Function(r) r.Item(mName2) = Code2).ToArray
            End Get
        End Property
        Public ReadOnly Property RowsCountForCode(ByVal Code As String) As Integer Implements Library.ITable2.RowsCountForCode
            Get
                Return RowsAllForCode(Code).Length
            End Get
        End Property
        Public ReadOnly Property RowsCountForCode2(ByVal Code2 As String) As Integer Implements Library.ITable2.RowsCountForCode2
            Get
                Return RowsAllForCode2(Code2).Length
            End Get
        End Property
        Public Sub AddCopies(ByRef Codes As Library.CopyDefinition) Implements Library.ITable2.Add
            Throw New NotSupportedException
        End Sub
        Public Sub AddLink(ByVal Code As String, ByVal Code2 As String, Optional ByRef Row As Library.Row = Nothing) Implements Library.ITable2.Add
            Dim NewRow As Library.Row = If(Row Is Nothing, New Library.Row, Row.Clone)
            NewRow.Item("Code") = Code
            NewRow.Item(mName2) = Code2
            Add(Code & "|" & Code2, NewRow)
        End Sub
        Public Sub AddCopies2(ByRef Codes2 As Library.CopyDefinition) Implements Library.ITable2.Add2
            Throw New NotSupportedException
        End Sub
        Public Sub RemoveLink(ByVal CodeCode2 As Library.KeyDefinition2) Implements Library.ITable2.Remove
            Remove(New String() {CodeCode2.Code & "|" & CodeCode2.Code2})
        End Sub
        Public Sub Remove2(ByRef Code2() As String) Implements Library.ITable2.Remove2
            Dim Codes As String() = Code2
            Remove(Links(Function(r) Array.IndexOf(Codes, r.Item(mName2)) >= 0).ConvertAll(Function(r) CStr(r.Item("Key"))).ToArray)
        End Sub
        Public Sub UpdateLink(ByVal Code As String, ByVal Code2 As String, ByRef Values As Library.ValuesDefinition) Implements Library.ITable2.Update
            Update(Code & "|" & Code2, Values)
        End Sub
        Public Sub UpdateLink(ByVal Code As String, ByVal Code2 As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements Library.ITable2.Update
            Update(Code & "|" & Code2, NamOfColumn, Value)
        End Sub
    End Class

    ''' <summary>
    ''' The project plug-in's place (019 keeps the project in an Access file, which Mono cannot
    ''' open): its rounding (2 decimals) and no transactions.
    ''' </summary>
    Private Class ProjectInMemory
        Implements Library.IDefinePluginProject
        Public Event SendError(ByVal Name As String, ByVal Message As String) Implements Library.IDefinePlugin.SendError
        Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception) Implements Library.IDefinePlugin.SendErrorEx
        Public ReadOnly Property Name As String = "Project in memory" Implements Library.IDefinePlugin.Name
        Public ReadOnly Property Description As String = "" Implements Library.IDefinePlugin.Description
        Public ReadOnly Property Version As Version = New Version(1, 0) Implements Library.IDefinePlugin.Version
        Public ReadOnly Property VersionLibrary As Integer = 41 Implements Library.IDefinePlugin.VersionLibrary
        Public ReadOnly Property Logo As Drawing.Image = Nothing Implements Library.IDefinePlugin.Logo
        Public ReadOnly Property FileName As String = "" Implements Library.IDefinePlugin.FileName
        Public ReadOnly Property PathInRegistry As String = "" Implements Library.IDefinePlugin.PathInRegistry
        Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements Library.IDefinePlugin.Connexion
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ArroundPrice As Integer = 2 Implements Library.IDefinePlugin.ArroundPrice
        Public ReadOnly Property ArroundQuantity As Integer = 2 Implements Library.IDefinePlugin.ArroundQuantity
        Public ReadOnly Property ArroundRate As Integer = 2 Implements Library.IDefinePlugin.ArroundRate
        Public ReadOnly Property SymbolePrice As String = "" Implements Library.IDefinePlugin.SymbolePrice
        Public ReadOnly Property IsInitialized As Boolean = True Implements Library.IDefinePlugin.IsInitialized
        Public ReadOnly Property [ReadOnly] As Boolean = False Implements Library.IDefinePlugin.ReadOnly
        Public ReadOnly Property MultiThread As Boolean = True Implements Library.IDefinePlugin.MultiThread
        Public ReadOnly Property ImportLinkAfterTable As Boolean = True Implements Library.IDefinePlugin.ImportLinkAfterTable
        Public ReadOnly Property IsTemplate As Boolean = False Implements Library.IDefinePluginProject.IsTemplate
        Public ReadOnly Property IsTransactionable As Boolean = False Implements Library.IDefinePluginProject.IsTransactionable
        Public ReadOnly Property TransactionStarted As Boolean = False Implements Library.IDefinePluginProject.TransactionStarted
        Public Sub SetReadOnly(ByVal value As Boolean) Implements Library.IDefinePlugin.SetReadOnly
        End Sub
        Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements Library.IDefinePlugin.ShowParameters
            Return False
        End Function
        Public Sub VerificationAndCompact() Implements Library.IDefinePlugin.VerificationAndCompact
        End Sub
        Public Sub Close() Implements Library.IDefinePlugin.Close
        End Sub
        Public Sub NewProject(ByVal TemporaryFileName As String) Implements Library.IDefinePluginProject.NewProject
        End Sub
        Public Sub Open(ByVal FileName As String) Implements Library.IDefinePluginProject.Open
        End Sub
        Public Sub Save() Implements Library.IDefinePluginProject.Save
        End Sub
        Public Sub StartTransaction() Implements Library.IDefinePluginProject.StartTransaction
        End Sub
        Public Sub EndTransaction() Implements Library.IDefinePluginProject.EndTransaction
        End Sub
        Public Sub CancelTransaction() Implements Library.IDefinePluginProject.CancelTransaction
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

    ''' <summary>Sets a private field of the editor, through its WithEvents property where it has one.</summary>
    Private Shared Sub SetField(ByVal Sale As SaleEstimates.SaleEstimates_Class, ByVal Name As String, ByVal Value As Object)
        Dim WithEventsField As Reflection.PropertyInfo = GetType(SaleEstimates.SaleEstimates_Class).GetProperty(Name, Flags)
        If WithEventsField IsNot Nothing Then WithEventsField.SetValue(Sale, Value) Else GetType(SaleEstimates.SaleEstimates_Class).GetField(Name, Flags).SetValue(Sale, Value)
    End Sub

    ''' <summary>
    ''' An estimate as Open leaves it, from the tables given (the others empty), behind the licence. The
    ''' link to the quantities (three codes) is the library's, read only (no row), or none.
    ''' </summary>
    Private Shared Function NewSale(ByVal Estimate As MemoryTable, Optional ByVal Quantitative As MemoryTable = Nothing,
                                    Optional ByVal VATs As MemoryTable = Nothing, Optional ByVal Batch As MemoryLink = Nothing, Optional ByVal QuantitativeLink As Library.ITable3 = Nothing,
                                    Optional ByVal Articles As MemoryTable = Nothing, Optional ByVal ArticlesLink As MemoryLink = Nothing) As SaleEstimates.SaleEstimates_Class
        Dim Sale As New SaleEstimates.SaleEstimates_Class
        SetField(Sale, "bHaveDongle", CShort(6))
        SetField(Sale, "mPlugin", New SaleEstimates.PluginDefine(Sale, New ProjectInMemory))
        SetField(Sale, "mDimensions", New SaleEstimates.DimensionsDefinition(Sale, New MemoryTable("SURF;Title=Surface", "SURF.M2;Unit=m2")))
        SetField(Sale, "mVATs", New SaleEstimates.VATsDefinition(Sale, If(VATs, New MemoryTable)))
        SetField(Sale, "mQuantitative", New SaleEstimates.QuantitativeDefinition(Sale, If(Quantitative, New MemoryTable)))
        SetField(Sale, "mArticles", New SaleEstimates.ArticlesDefinition(Sale, If(Articles, New MemoryTable), New MemoryLink("CodeContractor")))
        SetField(Sale, "mBuildingContract", New SaleEstimates.BuildingContractDefinition(Sale, New MemoryTable))
        SetField(Sale, "mContractors", New SaleEstimates.ContractorsDefinition(Sale, New MemoryTable))
        SetField(Sale, "mLocations", New SaleEstimates.LocationsDefinition(Sale, New MemoryTable))
        SetField(Sale, "mTechnicalSpecifications", New SaleEstimates.TechnicalSpecificationsDefinition(Sale, New MemoryTable))
        SetField(Sale, "mUserParameters", New SaleEstimates.UserParameters(Sale, New MemoryTable))
        SetField(Sale, "mEstimatedSpecifications", New SaleEstimates.EstimatedSpecificationsDefinition(Sale, Estimate, New MemoryLink("CodeWork"), If(ArticlesLink, New MemoryLink("CodeArticle")),
                                                                                        New MemoryLink("CodeContractor"), New MemoryLink("CodeTechnicalSpecification"), QuantitativeLink))
        SetField(Sale, "mGeneralities", New SaleEstimates.GeneralitiesDefinition(Sale, New MemoryTable("1;Project_Code=1;Project_Name=House"), New MemoryLink("CodeVAT"), New MemoryLink("CodeVAT"),
                                                                   If(Batch, New MemoryLink("CodeVAT")), New MemoryTable, New MemoryTable, New MemoryTable, New MemoryTable))
        Return Sale
    End Function

    <Xunit.Fact>
    Public Sub RepairProject_WorksOutTheQuantitiesFormulas_ThenThePricesOfEachBatchAndArticle()
        Dim Quantitative As New MemoryTable("A;Calculate=True;Formula=2*3;Unit=m2", "B;Calculate=True;Formula=[A]+1;Unit=m2", "C;Calculate=False;Formula=9;Unit=m2;Quantity=5")
        Dim Estimate As New MemoryTable("01;Title=Walls",
                                        "01.01;Title=Brick wall;Unit=m2;Quantity_Location=4;Price_Purchase=10;Price_RateFG=10;Price_RateBen=20;Price_CodeVAT=1;BuildingContract_CodeEnd=1",
                                        "01.02;Title=Tiling;Unit=m2;Quantity_Location=3;Quantity_Total=3;Price_CodeVAT=1;BuildingContract_CodeEnd=2")
        Dim Articles As New MemoryTable("A1;Title=Tile;Unit=m2;Price_Purchase=5")
        Dim ArticlesLink As New MemoryLink("CodeArticle", "01.02;A1;Quantity=2;Price_RateFG=0")
        Dim Batch As New MemoryLink("CodeVAT")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate, Quantitative, New MemoryTable("1;Rate=20"), Batch, New Library.Plugin_DBLink3, Articles, ArticlesLink)
            Answering(Sub() Sale.Generalities.Refresh(False))
            Xunit.Assert.Empty(Messages)

            ' The quantities: a formula reads the quantity of another code; a code not calculated keeps its own.
            Xunit.Assert.Equal(6.0, CDbl(Quantitative.Rows("A", "Quantity")))
            Xunit.Assert.Equal(7.0, CDbl(Quantitative.Rows("B", "Quantity")))
            Xunit.Assert.Equal("6+1", Quantitative.Rows("B", "Formula2"))
            Xunit.Assert.Equal("5", Quantitative.Rows("C", "Quantity"))

            ' A work of its own price: 10 purchased, 10 % of charges (11), 20 % of profit (13.2) for 4 m2, VAT 20 %.
            Xunit.Assert.Equal(13.2, CDbl(Estimate.Rows("01.01", "Price_Unit")), 6)
            Xunit.Assert.Equal(52.8, CDbl(Estimate.Rows("01.01", "Price_Total")), 6)
            Xunit.Assert.Equal(63.36, CDbl(Estimate.Rows("01.01", "Price_TotalTTC")), 6)
            ' A work priced by its articles: 2 tiles of 5 a m2, for 3 m2.
            Xunit.Assert.Equal(10.0, CDbl(Estimate.Rows("01.02", "Price_Purchase")), 6)
            Xunit.Assert.Equal(30.0, CDbl(Estimate.Rows("01.02", "Price_Total")), 6)
            ' The batch totals its works, on its line and in its row of the VAT.
            Xunit.Assert.Equal(82.8, CDbl(Estimate.Rows("01", "Price_Total")), 6)
            Xunit.Assert.Equal(1.0, CDbl(Estimate.Rows("01", "Quantity_Total")))
            Xunit.Assert.Equal(82.8, CDbl(Batch.LinkValue("01", "1", "Total")), 6)
            Xunit.Assert.Equal(99.36, CDbl(Batch.LinkValue("01", "1", "TotalTTC")), 6)
            ' The article counts what the works take of it: 2 a m2 of 3 m2.
            Xunit.Assert.Equal(6.0, CDbl(ArticlesLink.LinkValue("01.02", "A1", "Quantity_Total")), 6)
            Xunit.Assert.Equal(6.0, CDbl(Articles.Rows("A1", "Quantity_Total")), 6)
            Xunit.Assert.Equal(30.0, CDbl(Articles.Rows("A1", "Price_Total")), 6)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub RepairProject_StopsWithAMessage_AtAFormulaOfAnUnknownCode_OrAWorkerThatFails()
        ' A formula reading a code the quantities don't hold: the repair stops before the batches.
        Dim Quantitative As New MemoryTable("A;Calculate=True;Formula=[Z]*2;Unit=m2")
        Dim Estimate As New MemoryTable("01;Title=Walls", "01.01;Title=Brick wall;Unit=m2;Quantity_Location=4;Price_Purchase=10;Price_CodeVAT=1;BuildingContract_CodeEnd=1")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate, Quantitative, New MemoryTable("1;Rate=20"), Nothing, New Library.Plugin_DBLink3)
            Answering(Sub() Sale.Generalities.Refresh(False))
            Xunit.Assert.Single(Messages)
            Xunit.Assert.Null(Estimate.Rows("01.01", "Price_Total"))
        End Using

        ' A work whose VAT code is no number: its batch's worker fails, and the repair with it.
        Estimate = New MemoryTable("01;Title=Walls", "01.01;Title=Brick wall;Unit=m2;Price_CodeVAT=x;BuildingContract_CodeEnd=1")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate, Nothing, New MemoryTable("1;Rate=20"), Nothing, New Library.Plugin_DBLink3)
            Answering(Sub() Sale.Generalities.Refresh(False))
            Xunit.Assert.Single(Messages)
            Xunit.Assert.Null(Estimate.Rows("01", "Price_Total"))
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub BatchAllocation_GivesTheContractorToTheWorksOfThatBatchOnly()
        ' Batch 1 and batch 10: the code of the one begins the code of the other.
        Dim Estimate As New MemoryTable("1;Title=Walls", "1.01;Title=Brick wall", "10;Title=Roof", "10.01;Title=Tiles")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate)
            SetField(Sale, "mContractors", New SaleEstimates.ContractorsDefinition(Sale, New MemoryTable("M;Title=Mason")))
            GetType(SaleEstimates.Undo).GetMethod("AddGroupe", Flags).Invoke(Sale.Undo, New Object() {"Allocation"})
            Sale.Generalities.BatchAllocations.Allocation("1") = "M"
            Using Work As SaleEstimates.EstimatedSpecificationDefinition = Sale.EstimatedSpecifications("1.01")
                Xunit.Assert.Equal(1, Work.ContractorsLink.Count)
            End Using
            Using Work As SaleEstimates.EstimatedSpecificationDefinition = Sale.EstimatedSpecifications("10.01")
                Xunit.Assert.Equal(0, Work.ContractorsLink.Count)
            End Using
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub GeneratorSale_WritesTheLocations_OfAProjectWithoutQuantities()
        Dim Locations As New MemoryTable
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(New MemoryTable("01;Title=Walls")), Generator As New SaleEstimates.GeneratorSale
            SetField(Sale, "mLocations", New SaleEstimates.LocationsDefinition(Sale, Locations))
            Generator.Initialize(Sale, ".", ".")
            ' The project has no table of quantities (its plug-in gives none): only the location step runs.
            SetField(Sale, "mQuantitative", Nothing)
            Generator.Locations.Add("L1")
            Answering(Sub() Xunit.Assert.True(Generator.GenerateSales))
            Xunit.Assert.Empty(Messages)
            Xunit.Assert.Equal(New String() {"L1"}, Locations.Keys)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub NewQuantity_NotCalculated_KeepsTheFormulaTyped()
        Dim Quantitative As New MemoryTable("A;Calculate=True;Formula=2*3;Unit=m2")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(New MemoryTable("01;Title=Walls"), Quantitative)
            ' What the window of a new quantity does: the formula typed, then the quantity added.
            Dim Quantity As New SaleEstimates.QuantityDefinition(Sale, "B", Nothing)
            Quantity.Formula = "[A]+1"
            Sale.Quantitative.Add(Quantity)
            Xunit.Assert.Equal("[A]+1", Quantitative.Rows("B", "Formula"))
            Xunit.Assert.Equal("[A]+1", Quantitative.Rows("B", "Formula2"))
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub Undo_GivesBackTheCodeOfARenamedBatch_AndRedoRenamesItAgain()
        Dim Estimate As New MemoryTable("01;Title=Walls", "01.01;Title=Brick wall", "02;Title=Roof")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate)
            ' What the window does for a change: a group of the history, then the change.
            GetType(SaleEstimates.Undo).GetMethod("AddGroupe", Flags).Invoke(Sale.Undo, New Object() {"Renaming"})
            Sale.EstimatedSpecifications.ChangeCode("01", "03")
            Xunit.Assert.Equal(New String() {"02", "03", "03.01"}, Estimate.Keys)

            Sale.Undo.Undo()
            Xunit.Assert.Equal(New String() {"01", "01.01", "02"}, Estimate.Keys)
            Xunit.Assert.Equal("Brick wall", Estimate.Rows("01.01", "Title"))
            Xunit.Assert.Equal(0, Sale.Undo.Undo_s.Count)
            Xunit.Assert.Equal(1, Sale.Undo.Redo_s.Count)

            Sale.Undo.Redo()
            Xunit.Assert.Equal(New String() {"02", "03", "03.01"}, Estimate.Keys)
            Xunit.Assert.Equal(1, Sale.Undo.Undo_s.Count)
            Xunit.Assert.Equal(0, Sale.Undo.Redo_s.Count)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub Undo_GivesBackTheLinesOfAChangedVAT_AndRedoGivesTheNewPricesAgain()
        Dim Estimate As New MemoryTable("01;Title=Walls", "01.01;Title=Brick wall;Price_Unit=100;Price_CodeVAT=1;Price_UnitVAT=20;Price_UnitTTC=120")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate, VATs:=New MemoryTable("1;Rate=20"))
            GetType(SaleEstimates.Undo).GetMethod("AddGroupe", Flags).Invoke(Sale.Undo, New Object() {"VAT"})
            Sale.VATs.Item(1).Rate = 10
            Xunit.Assert.Equal(110.0, CDbl(Estimate.Rows("01.01", "Price_UnitTTC")))

            ' The line is written back as it was, and the line as it is goes to the redo.
            Sale.Undo.Undo()
            Xunit.Assert.Equal(120.0, CDbl(Estimate.Rows("01.01", "Price_UnitTTC")))
            Xunit.Assert.Equal(20.0, CDbl(Estimate.Rows("01.01", "Price_UnitVAT")))
            Sale.Undo.Redo()
            Xunit.Assert.Equal(110.0, CDbl(Estimate.Rows("01.01", "Price_UnitTTC")))
            Xunit.Assert.Equal(10.0, CDbl(Estimate.Rows("01.01", "Price_UnitVAT")))
        End Using
    End Sub

    ''' <summary>The messages a job showed (each closed at once: a box waits for a click).</summary>
    Private Shared ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' Answers the dialogs a job shows: OK on a dialog of choices (the file written not opened), a
    ''' message closed and kept.
    ''' </summary>
    Private Shared Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each Form As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If Not Form.Modal OrElse Not Form.Visible OrElse TypeOf Form Is Library.Progress Then Continue For
            If Form.AcceptButton Is Nothing OrElse Form.GetType.Name.Contains("MessageBox") Then Messages.Add(Form.Text) : Form.Close() : Exit For
            For Each OpenIt As Windows.Forms.CheckBox In Form.Controls.Find("chkOpenIt", True)
                OpenIt.Checked = False
            Next
            Form.AcceptButton.PerformClick()
            Exit For
        Next
    End Sub

    ''' <summary>Runs a job whose dialogs are answered.</summary>
    Private Shared Sub Answering(ByVal Job As Action)
        Messages.Clear()
        AddHandler Windows.Forms.Application.Idle, AddressOf AnswerDialogs
        Try
            Job()
        Finally
            RemoveHandler Windows.Forms.Application.Idle, AddressOf AnswerDialogs
        End Try
    End Sub

    ''' <summary>
    ''' An ODS template of the previous version: the sheets Style and Modele (under the name given),
    ''' and the names it gave to its cells (the name of the project, where the elements start, the
    ''' code and title of a work, the end of the table).
    ''' </summary>
    Private Shared Function WriteTemplateV2(ByVal Folder As String, Optional ByVal Modele As String = "Modele") As String
        Const Ns As String = "xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:style=""urn:oasis:names:tc:opendocument:xmlns:style:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"""
        Dim FileName As String = IO.Path.Combine(Folder, "Model.ods")
        Dim Names As String = ""
        For Each Name As String In New String() {"Projet_Nom;A1", "DepartElement;A2", "CodeDQE;A2", "Designation;B2", "LimiteTableau;A3"}
            Dim Parts() As String = Name.Split(";"c)
            Names &= "<table:named-range table:name=""" & Parts(0) & """ table:base-cell-address=""$Modele.$" & Parts(1) & """ table:cell-range-address=""$Modele.$" & Parts(1) & """/>"
        Next
        Using Zip As New Ionic.Zip.ZipFile
            Zip.AddEntry("mimetype", "application/vnd.oasis.opendocument.spreadsheet").CompressionMethod = Ionic.Zip.CompressionMethod.None
            Zip.AddEntry("content.xml", "<office:document-content " & Ns & "><office:body><office:spreadsheet>" &
                "<table:table table:name=""Style""><table:table-column/><table:table-row><table:table-cell/></table:table-row></table:table>" &
                "<table:table table:name=""" & Modele & """><table:table-column table:number-columns-repeated=""2""/>" &
                "<table:table-row><table:table-cell/><table:table-cell/></table:table-row>" &
                "<table:table-row><table:table-cell/><table:table-cell/></table:table-row>" &
                "<table:table-row><table:table-cell/><table:table-cell/></table:table-row></table:table>" &
                "<table:named-expressions>" & Names & "</table:named-expressions></office:spreadsheet></office:body></office:document-content>")
            Zip.AddEntry("styles.xml", "<office:document-styles " & Ns & "><office:styles><style:style style:name=""Default"" style:family=""table-cell""/></office:styles></office:document-styles>")
            Zip.Save(FileName)
        End Using
        Return FileName
    End Function

    <Xunit.Fact>
    Public Sub OdsGenerator_ConvertsATemplateOfThePreviousVersion_AndKeepsItForTheNextTime()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SaleEstimatesJobsTests_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SaleEstimates.SaleEstimates_Class.RegKey)
            Key.SetValue("frmODS_Template", WriteTemplateV2(Folder))
        End Using
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(New MemoryTable("01;Title=Walls", "01.01;Title=Brick wall")), Generator As New SaleEstimates.gn_ODS
            Answering(Sub() Xunit.Assert.True(Generator.Initialize(Sale, IO.Path.Combine(Folder, "Estimate.ods"))))
        End Using

        ' The converted template is saved beside the old one, under the date, and chosen for the next time.
        Dim Converted As String = IO.Path.Combine(Folder, "Model_" & Now.ToString("yyyy_MM_dd") & ".ods")
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SaleEstimates.SaleEstimates_Class.RegKey)
            Xunit.Assert.Equal(Converted, Key.GetValue("frmODS_Template"))
        End Using
        Using Template As New Library.odsDocument
            Template.Initialize(Converted)
            Xunit.Assert.True(Template.WorkSheets.Contains("Template"))
            ' The cells take the names of this version; the end of the table is no longer marked.
            Xunit.Assert.Equal(New String() {"Project_Name", "ElementStart", "Code", "Title"}, Template.WorkSheets.NamedCellules.Keys)
            ' Its parameters: version 3, the works of the estimate as the first table, no second one,
            ' then the legend of the tables, each name with its number.
            Dim Parameters As Library.odsWorkSheet = Template.WorkSheets.WorkSheet("Parameters")
            Xunit.Assert.Equal("3", Parameters.Cellule(1, 2).Value)
            Xunit.Assert.Equal("0", Parameters.Cellule(2, 2).Value)
            Xunit.Assert.Equal("-1", Parameters.Cellule(3, 2).Value)
            Dim Names As String() = SaleEstimates.TableOfSaleEstimates.ToString
            For Table As Integer = SaleEstimates.TableOfSaleEstimates.Name.EstimatedSpecifications To SaleEstimates.TableOfSaleEstimates.Name.UserParameters
                Xunit.Assert.Equal(Names(Table) & " = ", Parameters.Cellule(3 + Table, 4).Value)
                Xunit.Assert.Equal(CStr(Table), Parameters.Cellule(3 + Table, 5).Value)
            Next
        End Using
        IO.Directory.Delete(Folder, True)
    End Sub

    <Xunit.Fact>
    Public Sub OdsGenerator_RefusesATemplateOfThePreviousVersion_WithoutItsModeleSheet()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SaleEstimatesJobsTests_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SaleEstimates.SaleEstimates_Class.RegKey)
            Key.SetValue("frmODS_Template", WriteTemplateV2(Folder, "Sheet1"))
        End Using
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(New MemoryTable("01;Title=Walls")), Generator As New SaleEstimates.gn_ODS
            Dim Refused As Library.ExceptionTranslated = Nothing
            Answering(Sub() Refused = Xunit.Assert.Throws(Of Library.ExceptionTranslated)(Function() Generator.Initialize(Sale, IO.Path.Combine(Folder, "Estimate.ods"))))
            Xunit.Assert.Equal(Library.Translation.Message.FileIsIncompatible, Refused.Data("IDTranslation"))
        End Using
        ' Nothing is written.
        Xunit.Assert.Single(IO.Directory.GetFiles(Folder))
        IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Writes the estimate given, its VATs with it, as the ODS generator does on a template of this
    ''' version chosen in the registry, no message shown; gives the first two cells of each row of the
    ''' sheet Result. The template: the sheet Template, two columns and a row by text of Rows (the
    ''' text in its first cell, nothing where it is empty), the cells named as Names say (each
    ''' "Name;$Column$Row"); its parameters: version 3, the works of the estimate as the first table,
    ''' SecondTable as the second (-1: none), no third.
    ''' </summary>
    Private Shared Function GenerateOds(ByVal Rows As String(), ByVal Names As String(), ByVal SecondTable As Integer,
                                        ByVal Estimate As MemoryTable, Optional ByVal VATs As MemoryTable = Nothing) As List(Of String())
        Const Ns As String = "xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:style=""urn:oasis:names:tc:opendocument:xmlns:style:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"""
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SaleEstimatesJobsTests_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim TemplateRows As String = ""
        For Each Text As String In Rows
            TemplateRows &= "<table:table-row>" & If(Text = "", "<table:table-cell/>", "<table:table-cell office:value-type=""string""><text:p>" & Text & "</text:p></table:table-cell>") & "<table:table-cell/></table:table-row>"
        Next
        Dim NamedRanges As String = ""
        For Each Name As String In Names
            Dim Parts() As String = Name.Split(";"c)
            NamedRanges &= "<table:named-range table:name=""" & Parts(0) & """ table:base-cell-address=""$Template." & Parts(1) & """ table:cell-range-address=""$Template." & Parts(1) & """/>"
        Next
        Dim TemplateFile As String = IO.Path.Combine(Folder, "Model.ods")
        Using Zip As New Ionic.Zip.ZipFile
            Zip.AddEntry("mimetype", "application/vnd.oasis.opendocument.spreadsheet").CompressionMethod = Ionic.Zip.CompressionMethod.None
            Zip.AddEntry("content.xml", "<office:document-content " & Ns & "><office:body><office:spreadsheet>" &
                "<table:table table:name=""Template""><table:table-column table:number-columns-repeated=""2""/>" & TemplateRows & "</table:table>" &
                "<table:table table:name=""Parameters""><table:table-column/><table:table-row><table:table-cell/></table:table-row></table:table>" &
                "<table:named-expressions>" & NamedRanges & "</table:named-expressions></office:spreadsheet></office:body></office:document-content>")
            Zip.AddEntry("styles.xml", "<office:document-styles " & Ns & "><office:styles><style:style style:name=""Default"" style:family=""table-cell""/></office:styles></office:document-styles>")
            Zip.Save(TemplateFile)
        End Using
        Using Template As New Library.odsDocument
            Template.Initialize(TemplateFile)
            With Template.WorkSheets.WorkSheet("Parameters")
                For Each Parameter As Integer() In {({1, 3}), ({2, SaleEstimates.TableOfSaleEstimates.Name.EstimatedSpecifications}), ({3, SecondTable}), ({4, -1}), ({23, -1}), ({24, 0})}
                    .Cellule(Parameter(0), 2).SetValueFloat(Parameter(1))
                Next
                For Row As Integer = 7 To 20
                    .Cellule(Row, 2).SetValueFloat(0)
                Next
            End With
            Template.SaveAs(TemplateFile)
        End Using
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SaleEstimates.SaleEstimates_Class.RegKey)
            Key.SetValue("frmODS_Template", TemplateFile)
        End Using

        Dim OutputFile As String = IO.Path.Combine(Folder, "Estimate.ods")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate, VATs:=VATs), Generator As New SaleEstimates.gn_ODS
            Answering(Sub()
                          Xunit.Assert.True(Generator.Initialize(Sale, OutputFile))
                          Generator.Generate()
                      End Sub)
            Xunit.Assert.Empty(Messages)
        End Using

        Dim Cells As New List(Of String())
        Using Result As New Library.odsDocument
            Result.Initialize(OutputFile)
            Dim ResultRows As Library.odsRows = Result.WorkSheets.WorkSheet("Result").Rows
            For Position As Integer = 1 To ResultRows.Count
                Cells.Add(New String() {ResultRows.RowPosition(Position).Cellules.CellulePosition(1).Value, ResultRows.RowPosition(Position).Cellules.CellulePosition(2).Value})
            Next
        End Using
        IO.Directory.Delete(Folder, True)
        Return Cells
    End Function

    <Xunit.Fact>
    Public Sub OdsGenerator_WritesEachLineOfTheEstimate_OnARowOfTheTemplate()
        ' A template of this version: a title row, the row of an element (its code and title), a
        ' last row; and its parameters: version 3, the works of the estimate alone.
        Dim Lines As List(Of String) = GenerateOds({"Estimate", "", "End"}, {"ElementStart;$A$2", "Code;$A$2", "Title;$B$2"}, -1,
                                                   New MemoryTable("01;Title=Walls", "01.01;Title=Brick wall", "02;Title=Roof")).ConvertAll(Function(Cells) Cells(0) & " " & Cells(1))
        ' Each batch is written by its own worker on a copy of the template, then the copies
        ' are put one after the other.
        Xunit.Assert.Equal(New String() {"Estimate ", "01 Walls", "01.01 Brick wall", "End ", "Estimate ", "02 Roof", "End "}, Lines)
    End Sub

    ''' <summary>Reads a PDF form's mapping on a thread of its own; what it gives (the mapping or its error) goes in Job(1).</summary>
    Private Shared Sub ReadMapping(ByVal Job As Object)
        Try
            Job(1) = New SaleEstimates.CreatePDF_Define(CStr(Job(0)))
        Catch ex As Exception
            Job(1) = ex
        End Try
    End Sub

    ''' <summary>The mapping of the PDF form given, read as the editor's PDF Form menu reads it; a read that never ends fails.</summary>
    Private Shared Function OpenMapping(ByVal PdfFile As String) As SaleEstimates.CreatePDF_Define
        Dim Job As Object() = {PdfFile, Nothing}
        Dim Reading As New Threading.Thread(AddressOf ReadMapping)
        Reading.IsBackground = True
        Reading.Start(Job)
        Xunit.Assert.True(Reading.Join(20000), "the mapping is still being read")
        Return Xunit.Assert.IsType(Of SaleEstimates.CreatePDF_Define)(Job(1))
    End Function

    <Xunit.Fact>
    Public Sub OdsGenerator_WritesUnderEachWork_TheRateOfItsVAT()
        ' A template of this version: the row of an element (its code and title), under it the row
        ' of its VAT (its rate), a last row; its parameters: the works of the estimate, then the VAT.
        Dim Estimate As New MemoryTable("01;Title=Walls;Price_CodeVAT=1", "01.01;Title=Brick wall;Price_CodeVAT=1", "01.02;Title=Window;Price_CodeVAT=2")
        Dim Titles As List(Of String) = GenerateOds({"", "VAT", "End"}, {"ElementStart;$A$1", "Code;$A$1", "Title;$B$1", "Table2_Rate;$B$2"}, SaleEstimates.TableOfSaleEstimates.Name.VAT,
                                                    Estimate, New MemoryTable("1;Rate=20", "2;Rate=5.5")).ConvertAll(Function(Cells) Cells(1))
        ' Each work is followed by the rate of its own VAT.
        Xunit.Assert.Equal(New String() {"Walls", "20", "Brick wall", "20", "Window", "5.5"}, Titles.Take(6))
    End Sub

    <Xunit.Fact>
    Public Sub OdsGenerator_BatchesByVAT_FormatEachCodeAtTheFormatOfItsOwn()
        ' The batches of the project by VAT, as the ODS generator reads them: the batch codes of two
        ' digits a level, the VAT codes of no format.
        Dim Batch As New MemoryLink("CodeVAT", "1;1;Total=10")
        Batch.CodeFormat = "00.00"
        Dim DataBatchType As Type = GetType(SaleEstimates.SaleEstimates_Class).Assembly.GetType("ObvaNex.SaleEstimates.gn_DataBatch")
        Using DataBatch As IDisposable = CType(Activator.CreateInstance(DataBatchType, True), IDisposable)
            DataBatchType.GetMethod("Initializes", {GetType(Library.ITable2).MakeByRefType, GetType(Library.ITable1).MakeByRefType, GetType(Boolean)}).Invoke(DataBatch, New Object() {Batch, New MemoryTable("1;Rate=20"), True})
            Xunit.Assert.Equal("01.02", CType(DataBatch, Library.ITable).GetFormatedCode("1.2"))
            Xunit.Assert.Equal("1", CType(DataBatch, Library.ITable2).GetFormatedCode2("1"))
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub Units_Remove_TakesTheUnitAway_AndGivesItsWorksTheUnitNamed()
        Dim Estimate As New MemoryTable("01;Title=Walls", "01.01;Title=Tiling;Unit=cm2")
        Dim Dimensions As New MemoryTable("SURF;Title=Surface;Unit=m2", "SURF.M2;Unit=m2", "SURF.CM2;Unit=cm2")
        Using Sale As SaleEstimates.SaleEstimates_Class = NewSale(Estimate)
            SetField(Sale, "mDimensions", New SaleEstimates.DimensionsDefinition(Sale, Dimensions))
            Sale.Dimensions("SURF").Units.Remove("CM2", "m2")
            Xunit.Assert.Equal(New String() {"SURF", "SURF.M2"}, Dimensions.Keys)
            Xunit.Assert.Equal("m2", Estimate.Rows("01.01", "Unit"))
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub CreatePDF_Define_ReadsBackTheMappingItSaved()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "SaleEstimatesJobsTests_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim PdfFile As String = OdsPdfTests.WriteForm(Folder)

        ' The first read makes the mapping beside the form; the field is mapped and saved.
        Using Mapping As SaleEstimates.CreatePDF_Define = OpenMapping(PdfFile)
            Mapping.Parameters("Name").Value = "Project_Name"
            Mapping.Parameters("Name").IsFormula = True
            Mapping.Save()
        End Using
        Using Mapping As SaleEstimates.CreatePDF_Define = OpenMapping(PdfFile)
            Xunit.Assert.Equal(New String() {"Name", "Agree", "Group.Choice", "Color"}, Mapping.Parameters.ToKeysArray)
            Xunit.Assert.Equal("Project_Name", Mapping.Parameters("Name").Value)
            Xunit.Assert.Equal(SaleEstimates.CreatePDF_Define.FIELD_TYPE.Text, Mapping.Parameters("Name").Type)
            Xunit.Assert.True(Mapping.Parameters("Name").IsFormula)
        End Using
        IO.Directory.Delete(Folder, True)
    End Sub

End Class
