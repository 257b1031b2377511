''' <summary>The sale-estimate editor (018) on tables held in memory: its projects are Access files that Jet opens, which Mono cannot.</summary>
Public Class SaleEstimatesTests

    ''' <summary>A table in memory; each line is "Code;Column=Value;...".</summary>
    Private Class MemoryTable
        Inherits Plugin_DB_Memory
        Public Sub New(ByVal Name As String, ByVal ParamArray Lines() As String)
            mNameTable = Name
            mReadOnly = False
            ' Initializes runs after the name and read-only flag are set and before any column or
            ' row is added from Lines.
            Initializes(Nothing)
            For Each Line As String In Lines
                ' Parts(0) is the row's code and each later part must hold an "=", or Pair(1) is
                ' out of range; a line with only a code, such as "01", gives a row with no values.
                Dim Parts() As String = Line.Split(";"c)
                Dim NewRow As New Row
                For i As Integer = 1 To Parts.Length - 1
                    Dim Pair() As String = Parts(i).Split("="c)
                    ' Columns collect across all lines in first-seen order, each once:
                    ' "01;Title=Walls" then "01.01;Title=Brick wall;Unit=m2" registers Title, then
                    ' Unit.
                    If mColumns.IndexOf(Pair(0)) < 0 Then mColumns.Add(Pair(0))
                    NewRow.Add(Pair(0), Pair(1))
                Next
                Add(Parts(0), NewRow)
            Next
        End Sub
    End Class

    ''' <summary>Sets a private field of the editor's classes (a WithEvents field keeps its value in _Name).</summary>
    Private Shared Sub SetField(ByVal Target As Object, ByVal Name As String, ByVal Value As Object)
        Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        ' The If takes "_Name" when it exists, else Name; if neither is found, Field is Nothing
        ' and SetValue throws a NullReferenceException. Only fields declared on the target's own
        ' type are searched, not private fields of its base classes.
        Dim Field As Reflection.FieldInfo = If(Target.GetType.GetField("_" & Name, Flags), Target.GetType.GetField(Name, Flags))
        Field.SetValue(Target, Value)
    End Sub

    ''' <summary>A sale estimate of one batch (a folder) holding one work, for the House project of Mr Smith.</summary>
    Private Shared Function NewSale() As SaleEstimates_Class
        Dim Sale As New SaleEstimates_Class
        ' Folder "01" has no quantity or price; work "01.01" carries the values that DevFile
        ' expects on its last line.
        Dim Estimate As New MemoryTable("EstimatedSpecifications", "01;Title=Walls", "01.01;Title=Brick wall;Quantity_Total=2;Unit=m2;Price_UnitTTC=10;Price_TotalTTC=20;Reference=R1")
        SetField(Sale, "mEstimatedSpecifications", New EstimatedSpecificationsDefinition(Sale, Estimate, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' The single row "1" holds the project and client names that the .dev file's second line
        ' ends with.
        Dim Project As New MemoryTable("Generalities", "1;Project_Name=House;Client_Name=Smith")
        SetField(Sale, "mGeneralities", New GeneralitiesDefinition(Sale, Project, New Plugin_DBLink2, New Plugin_DBLink2, New Plugin_DBLink2,
                                                                   New MemoryTable("BatchAllocation"), New MemoryTable("Types"), New MemoryTable("Status"), New MemoryTable("Civilities")))
        Return Sale
    End Function

    <Fact>
    Public Sub WithoutTheLicence_TheEditorRefusesToStart_ThenLooksForItsPluginByName()
        Using Sale As New SaleEstimates_Class
            ' Before the licence field is set, the licence check, Initialize and ShowDialog each
            ' fail; the message ID is checked on the last two.
            Assert.ThrowsAny(Of Exception)(Sub() Sale.HardDongle("1", "1234567890", 1, 0, 0))
            Assert.Equal(Translation.Message.Sys_BadActivation, Assert.Throws(Of ExceptionTranslated)(Sub() Sale.Initialize("Project.mdb", "No such plug-in")).IDMessage)
            Assert.Equal(Translation.Message.Sys_BadActivation, Assert.Throws(Of ExceptionTranslated)(Function() Sale.ShowDialog()).IDMessage)
            ' Behind the licence, the project plug-ins beside the library are searched by name.
            SetField(Sale, "bHaveDongle", CShort(6))
            ' With bHaveDongle set, Initialize gets past the licence and fails instead with
            ' Sys_InterfaceNotModuleValid, because no plug-in has that name.
            Assert.Equal(Translation.Message.Sys_InterfaceNotModuleValid, Assert.Throws(Of ExceptionTranslated)(Sub() Sale.Initialize("Project.mdb", "No such plug-in")).IDMessage)
        End Using
    End Sub

    <Fact>
    Public Sub DevFile_ListsTheWorksOfTheEstimate_WithTheProjectAndItsClient()
        ' The name is fixed, so the file is deleted first and a previous run's output cannot pass
        ' the test; File.Delete does not throw when the file is missing.
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath, "SaleEstimatesTests.dev")
        IO.File.Delete(FileName)
        Using Generator As New gn_DEV
            ' What the generator's dialog would have given.
            SetField(Generator, "mSale", NewSale())
            SetField(Generator, "mOutputFileName", FileName)
            SetField(Generator, "mOpenIt", False)
            Generator.Generate()
        End Using
        ' Read as UTF-16 (Encoding.Unicode), the encoding the generator is expected to write.
        Dim Lines() As String = IO.File.ReadAllLines(FileName, System.Text.Encoding.Unicode)
        ' Three lines: the column header, the project with its client, and the one work; folder
        ' "01" adds none.
        Assert.Equal(3, Lines.Length)
        Assert.StartsWith("Code" & vbTab & "Designation", Lines(0))
        Assert.EndsWith("""House""" & vbTab & """Smith""", Lines(1))
        ' The batch 01 is a folder and is not written.
        Assert.Equal("""01.01""" & vbTab & """Brick wall""" & vbTab & """2""" & vbTab & """m2""" & vbTab & """10""" & vbTab & """20""" & vbTab & """R1""", Lines(2))
    End Sub

    <Fact>
    Public Sub RemovingADimension_GivesItsUnitsReplacement_ToEveryLineOfAnyOfItsUnits()
        Dim Sale As SaleEstimates_Class = NewSale()
        ' This table replaces NewSale's estimate: two works use units of the SURF dimension (m2,
        ' cm2), and the third already uses "u".
        Dim Estimate As New MemoryTable("EstimatedSpecifications", "01;Title=Walls", "01.01;Title=Brick wall;Unit=m2", "01.02;Title=Tiling;Unit=cm2", "01.03;Title=Door;Unit=u")
        SetField(Sale, "mEstimatedSpecifications", New EstimatedSpecificationsDefinition(Sale, Estimate, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Dimension "SURF" owns the units of its children SURF.M2 (m2) and SURF.CM2 (cm2).
        SetField(Sale, "mDimensions", New SaleEstimates.DimensionsDefinition(Sale, New MemoryTable("Dimensions", "SURF;Title=Surface;Unit=m2", "SURF.M2;Title=Square meter;Unit=m2", "SURF.CM2;Title=Square centimeter;Unit=cm2")))
        ' Removing SURF with "u" as replacement must rewrite both m2 and cm2, not only the unit on
        ' SURF's own row.
        Sale.Dimensions.Remove("SURF", "u")
        Assert.Equal("u", Estimate.Rows("01.01", "Unit"))
        Assert.Equal("u", Estimate.Rows("01.02", "Unit"))
        ' The door was already "u" and stays so.
        Assert.Equal("u", Estimate.Rows("01.03", "Unit"))
    End Sub

    <Fact>
    Public Sub BuildingContract_ListsTheCodesOfTheLinesLinkedToIt_AndNoneForTheOthers()
        Dim Sale As SaleEstimates_Class = NewSale()
        ' Only 01.01 is linked, with CodeAffected "01" and CodeEnd "03"; 01.02 has neither column.
        Dim Estimate As New MemoryTable("EstimatedSpecifications", "01;Title=Walls", "01.01;Title=Brick wall;BuildingContract_CodeAffected=01;BuildingContract_CodeEnd=03", "01.02;Title=Tiling")
        SetField(Sale, "mEstimatedSpecifications", New EstimatedSpecificationsDefinition(Sale, Estimate, Nothing, Nothing, Nothing, Nothing, Nothing))
        SetField(Sale, "mBuildingContract", New SaleEstimates.BuildingContractDefinition(Sale, New MemoryTable("BuildingContract", "01;Title=Masonry")))
        ' Expected: the contract's own code "01" and "01.03", which is CodeAffected joined to
        ' CodeEnd by a dot; the unlinked 01.02 adds nothing.
        Assert.Equal(New String() {"01", "01.03"}, Sale.BuildingContract.KeysComplet)
    End Sub

    ''' <summary>The estimate of NewSale on the project plug-in (019) opened on no file, with the user parameters and building contract given.</summary>
    Private Shared Function OpenedSale(ByVal UserParameters As MemoryTable, ByVal BuildingContract As MemoryTable) As SaleEstimates_Class
        Dim Sale As SaleEstimates_Class = NewSale()
        Dim Project As New SE_DevisCAD.DefinePluginProject
        ' The project is made read-only before PluginDefine wraps it; it is opened on no file.
        Project.SetReadOnly(True)
        SetField(Sale, "mPlugin", New SaleEstimates.PluginDefine(Sale, Project))
        SetField(Sale, "mUserParameters", New SaleEstimates.UserParameters(Sale, UserParameters))
        SetField(Sale, "mBuildingContract", New SaleEstimates.BuildingContractDefinition(Sale, BuildingContract))
        Return Sale
    End Function

    ''' <summary>The messages a job showed.</summary>
    Private Shared ReadOnly Messages As New List(Of String)

    ''' <summary>Runs Job; a dialog it shows is handed to Answer, else kept and closed (a box waits for a click).</summary>
    Private Shared Sub Answering(ByVal Job As Action, Optional ByVal Answer As Action(Of Form) = Nothing)
        ' Cleared at each call, so Messages holds only the titles shown during this Job.
        Messages.Clear()
        ' A modal dialog runs its own message loop, which raises Application.Idle, so this handler
        ' runs while Job is blocked in ShowDialog. Each tick handles at most one form: the first
        ' modal, visible form that is not a Progress2.
        Dim OnIdle As EventHandler = Sub(s, e)
                                         For Each Shown As Form In Application.OpenForms
                                             If Not Shown.Modal OrElse Not Shown.Visible OrElse TypeOf Shown Is Progress2 Then Continue For
                                             Messages.Add(Shown.Text)
                                             If Answer IsNot Nothing Then Answer(Shown)
                                             ' Closing the form ends its modal loop, so Job
                                             ' resumes; the title is recorded and Answer has read
                                             ' the form before this.
                                             Shown.Close()
                                             Exit For
                                         Next
                                     End Sub
        AddHandler Application.Idle, OnIdle
        Try
            Job()
        Finally
            ' Removed in Finally so that, even when Job throws, later tests do not have their
            ' dialogs closed.
            RemoveHandler Application.Idle, OnIdle
        End Try
    End Sub

    <Fact>
    Public Sub UserParameter_RenamedThenUndone_GetsItsCodeBack()
        Dim Parameters As New MemoryTable("UserParameters", "01;Title=Site;TypeValue=0", "01.01;Title=Access;TypeValue=0")
        Using Sale As SaleEstimates_Class = OpenedSale(Parameters, New MemoryTable("BuildingContract"))
            ' The private AddGroupe opens a "Renaming" group before the change, so the undo that
            ' follows is expected to restore both renamed codes together.
            GetType(SaleEstimates.Undo).GetMethod("AddGroupe", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Sale.Undo, New Object() {"Renaming"})
            ' Renaming "01" also renames its child "01.01" to "02.01", as the next assertion
            ' shows.
            Sale.UserParameters.ChangeCode("01", "02")
            Assert.Equal(New String() {"02", "02.01"}, Parameters.Keys)
            ' Undo runs inside Answering so that any dialog it shows is closed instead of waiting
            ' for a click.
            Answering(Sub() Sale.Undo.Undo())
            Assert.Equal(New String() {"01", "01.01"}, Parameters.Keys)
            ' The row keeps its contents under the restored code.
            Assert.Equal("Access", Parameters.Rows("01.01", "Title"))
        End Using
    End Sub

    <Fact>
    Public Sub BuildingContract_PastingACopy_IsRefused()
        Dim Contract As New MemoryTable("BuildingContract", "01;Title=Masonry", "02;Title=Roofing")
        Using Sale As SaleEstimates_Class = OpenedSale(New MemoryTable("UserParameters"), Contract), Editor As New SaleInterface
            SetField(Editor, "mSaleEstimates", Sale)
            Dim Tree As New Library.TreeView
            ' The tree is built on the same table the paste would change, so Contract.Keys shows
            ' any effect.
            Tree.Initialize(Contract, Nothing, Nothing, Nothing, New SelectionsDefinition(Contract))
            Tree.Selections.Add("01")
            ' "01" is selected and "02" is the node pasted onto.
            Tree.SelectedNode = "02"
            Editor.ToolChecked = TableOfSaleEstimates.Name.BuildingContract
            ' CutCopyAction is private, so its enum type is read by reflection and the field is
            ' set to that enum's value 1, with "01" as the source.
            SetField(Editor, "CutCopyAction", [Enum].ToObject(GetType(SaleInterface).GetField("CutCopyAction", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).FieldType, 1))
            SetField(Editor, "CutCopyFrom", "01")
            ' Pasted starts True, so Assert.False shows that PasteTreeView itself returned False.
            Dim Pasted As Boolean = True
            Answering(Sub() Pasted = CBool(GetType(SaleInterface).GetMethod("PasteTreeView", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Editor, New Object() {Tree})))
            Assert.False(Pasted)
            ' Exactly one modal form was shown: the refusal.
            Assert.Single(Messages)
            ' The refused paste leaves the table's keys as they were.
            Assert.Equal(New String() {"01", "02"}, Contract.Keys)
        End Using
    End Sub

    <Fact>
    Public Sub ClientCitiesEditor_OffersTheStatesOfTheClientsCountry()
        ' One temporary file is rewritten as the source of each list in turn; it is deleted only
        ' at the end of the test.
        Dim FileName As String = IO.Path.GetTempFileName()
        Using Details As New GeneralitiesDetail
            ' Controls.Find searches nested controls, and the first match is cast to
            ' ComboListItemsParams.
            Dim Find As Func(Of String, ComboListItemsParams) = Function(Name) CType(Details.Controls.Find(Name, True)(0), ComboListItemsParams)
            IO.File.WriteAllLines(FileName, New String() {"<item code=""FR"" name=""France"" />", "<item code=""BE"" name=""Belgique"" />"})
            Find("cmbCountry").Items.AddRange(ComboListItemsParams.GetList(FileName, New String() {"code", "name"}))
            Find("cmbClientCountry").Items.AddRange(ComboListItemsParams.GetList(FileName, New String() {"code", "name"}))
            ' Country index 0 is France for the project; index 1 is Belgium for the client.
            Find("cmbCountry").SelectedIndex = 0
            Find("cmbClientCountry").SelectedIndex = 1
            ' The project in France, its client in Belgium: each state list is its country's.
            IO.File.WriteAllLines(FileName, New String() {"<item code=""75"" name=""Paris"" />"})
            ' Each state list is cleared and then filled from the file's current contents: Paris
            ' (75) for the project, Bruxelles (BRU) for the client.
            Find("cmbState").Items.Clear()
            Find("cmbState").Items.AddRange(ComboListItemsParams.GetList(FileName, New String() {"code", "name"}))
            IO.File.WriteAllLines(FileName, New String() {"<item code=""BRU"" name=""Bruxelles"" />"})
            Find("cmbClientState").Items.Clear()
            Find("cmbClientState").Items.AddRange(ComboListItemsParams.GetList(FileName, New String() {"code", "name"}))
            Dim States As New List(Of String)
            ' The private click handler is invoked directly. Answer reads the items of the "state"
            ' combo column in the dialog's dgvElements grid before Answering closes it.
            Answering(Sub() GetType(GeneralitiesDetail).GetMethod("btClientAddCities_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Details, New Object() {Nothing, EventArgs.Empty}),
                      Sub(Dialog)
                          Dim Grid As DataGridView = CType(Dialog.Controls.Find("dgvElements", True)(0), DataGridView)
                          For Each State As Object In CType(Grid.Columns("state"), DataGridViewComboBoxColumn).Items
                              States.Add(CStr(State))
                          Next
                      End Sub)
            Assert.Single(Messages)
            Assert.Contains("BRU", States)
            ' The offered states are the client's country's, not the project's.
            Assert.DoesNotContain("75", States)
        End Using
        IO.File.Delete(FileName)
    End Sub

End Class
