''' <summary>
''' The library's dialogs as the windows of the parts use them: shown modally, driven by their
''' buttons once shown.
''' </summary>
Public Class FormsTests

    ''' <summary>Shows Form modally, runs Press once it is shown and returns the dialog's result.</summary>
    Private Shared Function ShowAndPress(ByVal Form As Form, ByVal Press As Action) As DialogResult
        ' BeginInvoke defers Press until the Shown handler has returned, so Press runs inside the
        ' modal loop. ShowDialog returns once Press closes the form.
        AddHandler Form.Shown, Sub(s, e) Form.BeginInvoke(Press)
        Return Form.ShowDialog()
    End Function

    ''' <summary>An options dialog like the plug-ins' frmOption: OK is refused while the check fails.</summary>
    Private Class OptionForm
        Inherits frmIOkCancel
        ''' <summary>
        ''' Accept decides whether OK may close the form, and Refused counts the closings that were
        ''' cancelled.
        ''' </summary>
        Public Accept As Boolean = False
        Public Refused As Integer = 0
        Public Sub PressOK()
            btOK.PerformClick()
        End Sub
        Public Sub PressCancel()
            btCancel.PerformClick()
        End Sub
        ''' <summary>
        ''' Only OK is refused. Cancel sets another DialogResult and closes freely. Disabling OK is
        ''' what the test checks on the form that stays open.
        ''' </summary>
        Private Sub OptionForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
            If DialogResult = DialogResult.OK AndAlso Not Accept Then
                Refused += 1
                OkEnabled = False
                e.Cancel = True
            End If
        End Sub
    End Class

    <Fact>
    Public Sub OkCancelDialogReturnsTheButtonPressed()
        ' The first two cases accept. The third leaves Accept False, so OK is refused.
        Using F As New OptionForm With {.Accept = True}
            Assert.Equal(DialogResult.OK, ShowAndPress(F, AddressOf F.PressOK))
        End Using
        Using F As New OptionForm With {.Accept = True}
            Assert.Equal(DialogResult.Cancel, ShowAndPress(F, AddressOf F.PressCancel))
        End Using
        ' A refused OK keeps the dialog open with OK disabled; Cancel still closes it.
        Using F As New OptionForm
            ' All the steps run in one queued action, because the form must still be shown when
            ' its state is checked after the refused OK.
            Assert.Equal(DialogResult.Cancel, ShowAndPress(F, Sub()
                                                                  F.PressOK()
                                                                  Assert.True(F.Visible)
                                                                  Assert.False(F.OkEnabled)
                                                                  F.PressCancel()
                                                              End Sub))
            ' A count of one shows that OK reached FormClosing exactly once.
            Assert.Equal(1, F.Refused)
        End Using
    End Sub

    ''' <summary>
    ''' Each worker reports progress, throws if asked, and otherwise records its name. The lock
    ''' protects Done if the workers run on different threads.
    ''' </summary>
    Private Shared Function Worker(ByVal Done As List(Of String), ByVal Name As String, Optional ByVal Fails As Boolean = False) As BackgroundWorker
        Dim W As New BackgroundWorker()
        AddHandler W.DoWork, Sub(s, e)
                                 CType(s, BackgroundWorker).ReportProgress(50)
                                 If Fails Then Throw New InvalidOperationException(Name & " failed")
                                 SyncLock Done
                                     Done.Add(Name)
                                 End SyncLock
                             End Sub
        Return W
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ProgressRunsItsWorkersInTurnAndStopsAtAFailure(ByVal MultiThread As Boolean)
        Dim Done As New List(Of String)
        ' The fourth argument is the theory's MultiThread flag. Either setting must run the
        ' workers in the order they were added.
        Using P As New Progress("Export", True, True, MultiThread, False)
            P.Add(Worker(Done, "VATs"), "VATs")
            P.Add(Worker(Done, "Works"), "Works")
            Assert.Equal(DialogResult.OK, P.ShowDialog())
            Assert.Null(P.Response.Error)
        End Using
        Assert.Equal(New String() {"VATs", "Works"}, Done.ToArray)

        Done.Clear()
        Using P As New Progress("Export", True, True, MultiThread, False)
            P.Add(Worker(Done, "VATs", True), "VATs")
            P.Add(Worker(Done, "Works"), "Works")
            ' A failure makes ShowDialog return something other than OK and leaves the worker's
            ' exception in Response.Error.
            Assert.NotEqual(DialogResult.OK, P.ShowDialog())
            Assert.Equal("VATs failed", P.Response.Error.Message)
        End Using
        ' Done stays empty: VATs throws before it records its name, and Works never runs.
        Assert.Empty(Done)
    End Sub

    ''' <summary>A link table of two columns: the codes linked to each code.</summary>
    Public Class LinkTable
        Public Links As New Dictionary(Of String, String())
        Public Function Keys(ByVal Code As String) As String()
            ' A code with no links gives Nothing rather than an empty array.
            Return If(Links.ContainsKey(Code), Links(Code), Nothing)
        End Function
    End Class

    ''' <summary>A selection dialog like frmEstimatedSpecification's: rows picked by their links.</summary>
    Private Class SelectionForm
        Inherits frmIProperty
        Public Sub New()
            MyBase.New(Nothing, enMode.Selection, False)
        End Sub
        Public Function Find(ByVal AllKeys As String(), ByVal Table As Object, ByVal AnyOf As Boolean, ByVal Equal As Boolean, ByVal ElementsOnly As Boolean, ByVal ParamArray Codes As String()) As String()
            Dim Found As New List(Of String)
            ' Rows are matched through the "CodeArticle" column. AnyOf chooses rows linked to any
            ' of Codes or to all of them, and Equal keeps those rows or the rest.
            Selection_MergeFilter(AllKeys, Equal, Found, Selection_GetCodesFrom(AllKeys, Table, False, "CodeArticle", AnyOf, New List(Of String)(Codes)))
            rbOptionElementOnly.Checked = ElementsOnly
            rbOptionAll.Checked = Not ElementsOnly
            ' The option buttons must be set first, because Selection_ApplyOption drops folders
            ' from Found when elements only is checked.
            Selection_ApplyOption(AllKeys, Found)
            Return Found.ToArray
        End Function
    End Class

    <Fact>
    Public Sub PropertyDialogSelectsRowsByTheirLinks()
        Dim AllKeys As String() = {"01", "01.001", "01.002", "02"}
        Dim Articles As New LinkTable
        Articles.Links.Add("01.001", New String() {"A1", "A2"})
        Articles.Links.Add("01.002", New String() {"A2"})
        Using F As New SelectionForm
            ' With any of A1 and A2, both rows qualify. With all of them, only 01.001 qualifies,
            ' as it has both.
            Assert.Equal(New String() {"01.001", "01.002"}, F.Find(AllKeys, Articles, True, True, False, "A1", "A2"))
            Assert.Equal(New String() {"01.001"}, F.Find(AllKeys, Articles, False, True, False, "A1", "A2"))
            ' "Different": the rows not linked to A1.
            Assert.Equal(New String() {"01", "01.002", "02"}, F.Find(AllKeys, Articles, True, False, False, "A1"))
            ' No article given: the rows linked to none; the folder 01 goes with "elements only".
            Assert.Equal(New String() {"01", "02"}, F.Find(AllKeys, Articles, True, True, False))
            Assert.Equal(New String() {"02"}, F.Find(AllKeys, Articles, True, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateProposesTheNextFreeCodeAndFormatsTheOneTyped()
        Dim Keys As String() = {"01", "01.001", "01.002"}
        ' The next code after 01.001 is 01.003, because 01.002 is already taken.
        Using F As New frmDuplicate(Keys, "01.001", ".", "00.000", False)
            Dim NewCode As Control = F.Controls.Find("txtNewCode", True)(0)
            Assert.Equal("01.003", NewCode.Text)
            ' The typed "1.5" is formatted under "00.000" when OK is pressed, giving "01.005".
            NewCode.Text = "1.5"
            Assert.Equal(DialogResult.OK, ShowAndPress(F, Sub() CType(F.AcceptButton, Button).PerformClick()))
            Assert.Equal("01.005", F.NewCode)
        End Using
    End Sub

    <Fact>
    Public Sub CountriesEditorWritesTheListTheComboBoxesRead()
        Dim FileName As String = IO.Path.GetTempFileName()
        ' The file holds one item element per line with code and name attributes. Setting FileName
        ' loads them into the grid.
        IO.File.WriteAllLines(FileName, New String() {"<item code=""FR"" name=""France"" />"})
        Try
            Using F As New frmCountries
                F.FileName = FileName
                Dim Grid As DataGridView = CType(F.Controls.Find("dgvElements", True)(0), DataGridView)
                Assert.Equal("France", Grid.Rows(0).Cells("name").Value)
                ' The ampersand must survive being saved and read back.
                Grid.Rows.Add("BE", "Belgique & Luxembourg")
                ' Adding a row marks the list as unsaved until OK writes it.
                Assert.False(F.IsSaved)
                Assert.Equal(DialogResult.OK, ShowAndPress(F, Sub() CType(F.AcceptButton, Button).PerformClick()))
                Assert.True(F.IsSaved)
                ' Items come back in grid order, and the row's other columns are in Param.
                Dim Items As ComboListItemsParams.ComboListItem() = F.GetItems
                Assert.Equal(New String() {"FR", "BE"}, Array.ConvertAll(Items, Function(i) i.Code))
                Assert.Equal("Belgique & Luxembourg", Items(1).Param.Item("name"))
            End Using
        Finally
            IO.File.Delete(FileName)
        End Try
    End Sub

    ''' <summary>A dialog that keeps its place and size under its own registry key.</summary>
    Private Class PlacedForm
        Inherits frmIOkCancel
        Public Sub PressCancel()
            btCancel.PerformClick()
        End Sub
        Public Sub New()
            Name = "PlacedForm"
            ' Position and size are both kept, so the second form must reopen with the whole
            ' rectangle.
            SavePositionAndDimensions = SavePositionAndDimension.X_Y_WIDTH_HEIGHT
        End Sub
        Protected Overrides ReadOnly Property RegKey() As String
            Get
                ' A test key of its own keeps these bounds apart from real settings. The test
                ' deletes it before and after.
                Return "Software\ObvaNex.Tests\FormsTests"
            End Get
        End Property
    End Class

    <Fact>
    Public Sub DialogOpensWhereAndAsLargeAsItWasClosed()
        ' Without the key, the first form opens at its default place and size.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\ObvaNex.Tests\FormsTests", False)
        Using F As New PlacedForm
            ShowAndPress(F, Sub()
                                ' The bounds are set while the form is shown and are kept even
                                ' though Cancel closes it.
                                F.Bounds = New Drawing.Rectangle(40, 30, 420, 260)
                                F.PressCancel()
                            End Sub)
        End Using
        Using F As New PlacedForm
            ShowAndPress(F, Sub()
                                ' The second instance has already applied the stored bounds by the
                                ' time it is shown.
                                Assert.Equal(New Drawing.Rectangle(40, 30, 420, 260), F.Bounds)
                                F.PressCancel()
                            End Sub)
        End Using
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\ObvaNex.Tests\FormsTests", False)
    End Sub

    <Fact>
    Public Sub SelectionInTreeReturnsTheRowPickedOrAsksForAnother()
        Dim Works As New ControlsTests.WorksInMemory
        Using F As New frmSelectionInTree With {.FolderIsSelectable = False}
            ' The view is loaded with the in-memory works from ControlsTests, and the other
            ' arguments are left as Nothing.
            F.LibraryView.Initialize(Works, Nothing, Nothing, Nothing, New SelectionsDefinition(Works))
            F.SelectedCode = "01.02"
            ' With folders not selectable, OK still returns the code set before the dialog was
            ' shown.
            Assert.Equal(DialogResult.OK, ShowAndPress(F, Sub() CType(F.AcceptButton, Button).PerformClick()))
            Assert.Equal("01.02", F.SelectedCode)
        End Using
        Using F As New frmSelectionInTree
            F.LibraryView.Initialize(Works, Nothing, Nothing, Nothing, New SelectionsDefinition(Works))
            ' btOther ends the dialog with Retry. The dialog is shown through the ShowDialog
            ' overload that takes True.
            AddHandler F.Shown, Sub(s, e) F.BeginInvoke(Sub() CType(F.Controls.Find("btOther", True)(0), Button).PerformClick())
            Assert.Equal(DialogResult.Retry, F.ShowDialog(True))
        End Using
    End Sub

End Class
