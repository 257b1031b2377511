''' <summary>The library's controls as the windows of 017, 018 and 019 place and drive them.</summary>
Public Class ControlsTests

    ''' <summary>A table of works in memory: two folders, two works under the first.</summary>
    Friend Class WorksInMemory
        Inherits Plugin_DB_Memory
        Public Sub New()
            ' Plugin_Table starts read-only, and CheckWritable throws while it is, so the flag is
            ' cleared before any row is added.
            mReadOnly = False
            ' Initializes creates the Columns and the layout; no plug-in definition is given.
            Initializes(Nothing)
            ' With the default delimiter ".", "01" and "02" are the two top codes, and "01.01" and
            ' "01.02" sit under "01".
            For Each Item As String() In New String()() {New String() {"01", "Walls"}, New String() {"01.01", "Brick"}, New String() {"01.02", "Block"}, New String() {"02", "Roof"}}
                Dim Row As New Row
                Row.Add("Title", Item(1))
                Add(Item(0), Row)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The form and the table come back through ByRef so that each test can dispose the form in its
    ''' Finally.
    ''' </summary>
    Private Shared Function NewView(ByRef Form As Form, ByRef Table As WorksInMemory) As CollectorView
        Form = New Form
        Dim View As New CollectorView
        View.Dock = DockStyle.Fill
        Form.Controls.Add(View)
        Form.Show()
        Table = New WorksInMemory
        View.Initialize(Table, Nothing, Nothing, Nothing, New SelectionsDefinition(Table), Nothing)
        Return View
    End Function

    <Fact>
    Public Sub CollectorView_ShowsRowsByLevel_AndSelectsByCode()
        Dim Form As Form = Nothing, Table As WorksInMemory = Nothing
        Dim View As CollectorView = NewView(Form, Table)
        Try
            Dim Tree As ObvaNex.Library.TreeView = View.GetTreeView
            Assert.Equal(2, Tree.Nodes.Count)
            Assert.Equal(2, Tree.Nodes(0).Nodes.Count)
            Assert.Equal("01.02", Tree.Nodes(0).Nodes(1).Name)
            ' By default a node shows the last part of its code and then the title: "01.02" with
            ' "Block" gives "02 Block".
            Assert.Equal("02 Block", Tree.Nodes(0).Nodes(1).Text)

            Dim Raised As String = Nothing
            AddHandler View.SelectedNode_Changed, Sub(Code) Raised = Code
            View.SelectedNode = "01.02"
            Assert.Equal("01.02", View.SelectedNode)
            Assert.Equal("01.02", Raised)
            ' An unknown code leaves the current selection as it was.
            View.SelectedNode = "99"
            Assert.Equal("01.02", View.SelectedNode)
        Finally
            Form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CollectorView_CodeModes_ShowAtOnce_AndKeepCurrentNode()
        Dim Form As Form = Nothing, Table As WorksInMemory = Nothing
        Dim View As CollectorView = NewView(Form, Table)
        Try
            Dim Tree As ObvaNex.Library.TreeView = View.GetTreeView
            View.SelectedNode = "01.01"
            ' Each code mode re-texts the nodes at once and keeps the selected node. LongCode
            ' gives "01.01 Brick", ShortCode without title gives "01", and Title gives "Brick".
            View.ShowCode = ControlToView.eCodeView.LongCode
            Assert.Equal("01.01 Brick", Tree.Nodes(0).Nodes(0).Text)
            View.ShowCode = ControlToView.eCodeView.ShortCode
            View.ShowTitle = False
            Assert.Equal("01", Tree.Nodes(0).Nodes(0).Text)
            View.ShowCode = ControlToView.eCodeView.Title
            Assert.Equal("Brick", Tree.Nodes(0).Nodes(0).Text)
            Assert.Equal("01.01", View.SelectedNode)

            ' IsOpened reports the expanded state of folder "01" after OpenAll and then after
            ' CloseAll.
            View.OpenAll()
            Assert.True(View.IsOpened("01"))
            View.CloseAll()
            Assert.False(View.IsOpened("01"))
        Finally
            Form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CollectorView_TickingAFolder_SelectsItsRows_AndRaisesSelectionsChanged()
        Dim Form As Form = Nothing, Table As WorksInMemory = Nothing
        Dim View As CollectorView = NewView(Form, Table)
        Try
            Dim Changed As Integer = 0
            AddHandler View.Selections_Changed, Sub() Changed += 1
            ' Ticking a folder raises Selections_Changed once, not once per row. The selection
            ' then holds the folder and both of its rows, in key order.
            View.GetTreeView.Nodes(0).Checked = True
            Assert.Equal(1, Changed)
            Assert.Equal(New String() {"01", "01.01", "01.02"}, View.Selections.Keys)
            Assert.True(View.GetTreeView.Nodes(0).Nodes(1).Checked)

            ' The view reads its ticks back from Selections, so clearing Selections and
            ' invalidating removes the folder's tick.
            View.Selections.DeSelectAll()
            View.Invalidate()
            Assert.False(View.GetTreeView.Nodes(0).Checked)
        Finally
            Form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' 018's building contract view: the estimate lines affected to a contract line hang under it,
    ''' shown by their end code and their contract title.
    ''' </summary>
    <Fact>
    Public Sub CollectorView_ShowsTheLinesAffectedToARow()
        Dim Form As Form = Nothing, Table As WorksInMemory = Nothing
        Dim View As CollectorView = NewView(Form, Table)
        Try
            ' The second table supplies the lines. Its line "03" names "02" in the affected
            ' column, so it hangs under Roof with the text CodeEnd, " - ", then SubTitle. The
            ' three column names are set before Initialize runs again. GetKeys lists only the main
            ' table's codes.
            Dim Estimate As New WorksInMemory
            Dim Line As New Row
            Line.Add("BuildingContract_CodeAffected", "02")
            Line.Add("BuildingContract_CodeEnd", "a")
            Line.Add("BuildingContract_Title", "Tiles")
            Estimate.Add("03", Line)
            View.AffectedColumn = "BuildingContract_CodeAffected"
            View.CodeEndColumn = "BuildingContract_CodeEnd"
            View.SubTitle = "BuildingContract_Title"
            View.Initialize(Table, Nothing, Nothing, Nothing, New SelectionsDefinition(Table), Estimate, Nothing)
            Dim Roof As TreeNode = View.GetTreeView.Nodes(1)
            Assert.Equal(1, Roof.Nodes.Count)
            Assert.Equal("a - Tiles", Roof.Nodes(0).Text)
            Assert.Equal(New String() {"01", "01.01", "01.02", "02"}, View.GetKeys)
        Finally
            Form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CollectorView_DragCarriesSourceAndCodes()
        ' MakeData packs the source name, the selected node and the selected codes. Data that
        ' holds plain text gives an empty Source.
        Dim Data As DataObject = DragAndDrop.MakeData("5-Materials.Works", "01.01", New String() {"01.01", "01.02"})
        Dim Dropped As New DragAndDrop(Data)
        Assert.Equal("5-Materials.Works", Dropped.Source)
        Assert.Equal("01.01", Dropped.SelectedNode)
        Assert.Equal(New String() {"01.01", "01.02"}, Dropped.SelectionsKey)
        Assert.Equal("", New DragAndDrop(New DataObject(DataFormats.Text, "x")).Source)
    End Sub

    ''' <summary>A table (019) keeps its layout as the UTF-16 text of the saved bytes.</summary>
    <Fact>
    Public Sub ViewStyle_ComesBackFromTheTextATableKeepsItIn()
        ' The layout's bytes go to a UTF-16 string and back, as a table stores them; the
        ' characters beyond ASCII check that nothing is lost on the way.
        Dim Encoding As System.Text.Encoding = System.Text.Encoding.Unicode
        Dim Layout As New TableViewStyle.ViewStyle
        Dim Column As New TableViewStyle.GridElement
        Column.Name = "Quantity"
        Column.Caption = "Qté ± € ü"
        Layout.Data.Grid.Columns.Add(Column)
        Layout.Data.Grid.BreakByLevel0 = True
        Layout.Data.Grid.SecondaryData = 2
        Dim Bytes As Byte() = Nothing
        Layout.Save(Bytes)
        Dim Stored As String = New String(Encoding.GetChars(Bytes))

        Dim Read As New TableViewStyle.ViewStyle
        Read.Open(Encoding.GetBytes(Stored))
        Assert.Equal("Qté ± € ü", Read.Data.Grid.Columns(0).Caption)
        Assert.True(Read.Data.Grid.BreakByLevel0)
        Assert.Equal(2, Read.Data.Grid.SecondaryData)
    End Sub

    <Fact>
    Public Sub NumericBox_KeepsOnlyNumbers()
        Using Box As New NumericBox
            ' The test expects the letter to be dropped and the comma to be read as the decimal
            ' separator: 123.5.
            Box.Text = "12a3,5"
            Assert.Equal(123.5, Box.Value)
            Dim Letter As New KeyPressEventArgs("x"c)
            ' OnKeyPress is protected, so it is reached by reflection. Handled set to True means
            ' the key is refused.
            Box.GetType.GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Box, New Object() {Letter})
            Assert.True(Letter.Handled)
            Box.FormatString = "0.00"
            Box.Value = -4.256
            ' "0.00" rounds -4.256 to -4.26. The Replace makes the check hold whether the culture
            ' writes a comma or a point.
            Assert.Equal("-4.26", Box.Text.Replace(","c, "."c))
        End Using
    End Sub

End Class
