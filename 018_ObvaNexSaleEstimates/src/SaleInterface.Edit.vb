' Routes edit and navigation commands in the sale-estimate user control to whichever view the
' checked tool (ToolChecked) selects: a collector view, or the general details panel gdDetails
' when Generals is checked. On a tree, cut and copy only record state: the shared CutCopyAction
' and CutCopyFrom fields, plus the tree's own selections. Nothing moves until ActiveView_Paste
' calls PasteTreeView, which builds new codes under the target node and applies ChangeCode or
' DuplicateCode on the matching mSaleEstimates collection. Focused controls that cast to
' ControlToPreview do their own cut, copy and paste. A failed cast is caught and the tree path
' runs instead. The paste always acts on the collection of the tool checked at paste time.
Option Explicit On
Option Compare Binary
Option Infer Off
Imports ObvaNex.Library
Imports ObvaNex.Library.FunctionsToString
Imports ObvaNex.Library.Translation
Imports ObvaNex.SaleEstimates.TableOfSaleEstimates

Partial Public Class SaleInterface : Inherits System.Windows.Forms.UserControl
#Region "Objects"
#End Region
#Region "Métodos Públicos"
#Region "Edit"
    ''' <summary>
    ''' Each focus handler in this file forwards the view that gained focus to
    ''' OnActiveControlChanged, so the active control tracked elsewhere follows the user between
    ''' views.
    ''' </summary>
    Private Sub cvTechnicalSpecification_GotFocus(ByVal sender As Object) Handles cvTechnicalSpecification.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub
#End Region
#Region "ShowDeatail"
    Private Sub cvContractors_ControlGotFocus(ByVal sender As Object) Handles cvContractors.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub
    Private Sub cvDimensions_ControlGotFocus(ByVal sender As Object) Handles cvDimensions.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub
    Private Sub cvVATS_ControlGotFocus(ByVal sender As Object) Handles cvVATS.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub
#End Region
    ''' <summary>
    ''' Builds the list of top-level keys to remove from a view, and also returns the raw selection
    ''' to the caller through the ByRef KeysFullSelected array. With no multi-selection, the single
    ''' selected node becomes both the array and the list.
    ''' </summary>
    Public Shared Function MakeListRemove(ByRef lvControl As ControlToView, ByRef KeysFullSelected() As String) As List(Of String)
        Dim _result As New List(Of String)
        Dim i As Integer
        ' An empty Selections collection means the user picked one node only. KeysFullSelected is
        ' then rebuilt as a one-element array holding that node's key.
        If lvControl.Selections.Count = 0 Then
            ReDim KeysFullSelected(0)
            KeysFullSelected(0) = lvControl.SelectedNode
            _result.Add(KeysFullSelected(0))
        Else
            KeysFullSelected = lvControl.Selections.KeysFullSelected
            _result.AddRange(KeysFullSelected)
            i = 0
            ' Drops each key that starts with the key before it, so a child is not removed
            ' separately from its parent. Only neighbours are compared, so this relies on
            ' descendants following their ancestor in the array. Example:
            ' ["01","0101","0102","02"] becomes ["01","02"].
            While i < _result.Count - 1
                If _result(i + 1).StartsWith(_result(i)) Then
                    _result.RemoveAt(i + 1)
                    ' Stepping i back after a removal keeps the comparison anchored on the same
                    ' key. The element that slid into position i+1 is then tested against it too.
                    ' At i = 0 this goes to -1 and straight back to 0.
                    i -= 1
                End If
                i += 1
            End While
        End If
        Return _result
    End Function
#Region "Find"
    Private Sub btFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btFind.Click
        ShowFind()
    End Sub
    ''' <summary>
    ''' Shows the find form, creating it on first use and seeding its combo with the search history
    ''' in WordFind. The newest entry is preselected because it was added last.
    ''' </summary>
    Sub ShowFind()
' Jump target for the retry below. On re-entry fFind is Nothing, so a fresh form is built.
tryagain:
        If fFind Is Nothing Then
            fFind = New frmFind(Me)
            If WordFind.Count > 0 Then
                Dim word As String
                For Each word In WordFind
                    fFind.cmbShearched.Items.Add(word)
                Next
                ' Selects the last item, which is the most recently added word, so the previous
                ' search is ready to repeat.
                fFind.cmbShearched.SelectedIndex = fFind.cmbShearched.Items.Count - 1
            End If
        End If
        Try
            fFind.Show()
        Catch ex As Exception
            ' If Show throws, for example on a form that has already been disposed, the old
            ' instance is closed, disposed and cleared. The jump back then rebuilds it from
            ' scratch.
            fFind.Close()
            fFind.Dispose()
            fFind = Nothing
            GoTo tryagain
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Untyped wrapper so COM callers can reach GetActiveCollectorView; the result is the same
    ''' object.
    ''' </summary>
    Public Function GetActiveCollectorViewCOM() As Object
        Return GetActiveCollectorView()
    End Function
    ''' <summary>
    ''' Maps the checked tool to its collector view. Callers throughout this file treat a Nothing
    ''' result as "work on gdDetails instead".
    ''' </summary>
    Public Function GetActiveCollectorView() As CollectorView
        Select Case ToolChecked
            ' Generals has no collector view; its content lives in gdDetails, so Nothing is
            ' returned on purpose.
            Case TableOfSaleEstimates.Name.Generals
                Return Nothing
            Case TableOfSaleEstimates.Name.Quantitative
                Return cvQuantitative
            Case TableOfSaleEstimates.Name.Locations
                Return cvLocations
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                Return cvEstimatedSpecs
            Case TableOfSaleEstimates.Name.Articles
                Return cvArticles
            Case TableOfSaleEstimates.Name.BuildingContract
                Return cvBuildingContract
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                Return cvTechnicalSpecification
            Case TableOfSaleEstimates.Name.Contractors
                Return cvContractors
            Case TableOfSaleEstimates.Name.Dimensions
                Return cvDimensions
            Case TableOfSaleEstimates.Name.VAT
                Return cvVATS
            ' An unmapped tool value shows a critical message and still returns Nothing. Callers
            ' then fall into the gdDetails branch.
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Like GetActiveCollectorView, but for Generals it returns the control focused inside
    ''' gdDetails instead of Nothing. The result can therefore be any control type, hence Object.
    ''' </summary>
    Public Function GetActiveControl() As Object
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                Return gdDetails.FocusedControl
            Case TableOfSaleEstimates.Name.Quantitative
                Return cvQuantitative
            Case TableOfSaleEstimates.Name.Locations
                Return cvLocations
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                Return cvEstimatedSpecs
            Case TableOfSaleEstimates.Name.Articles
                Return cvArticles
            Case TableOfSaleEstimates.Name.BuildingContract
                Return cvBuildingContract
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                Return cvTechnicalSpecification
            Case TableOfSaleEstimates.Name.Contractors
                Return cvContractors
            Case TableOfSaleEstimates.Name.Dimensions
                Return cvDimensions
            Case TableOfSaleEstimates.Name.VAT
                Return cvVATS
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Untyped wrapper over GetActiveControlToView for COM callers.
    ''' </summary>
    Public Function GetActiveControlToViewCOM() As Object
        Return GetActiveControlToView()
    End Function
    ''' <summary>
    ''' Returns the inner ControlToView of the active tool. For collector views this comes from each
    ''' view's GetControlToView.
    ''' </summary>
    Public Function GetActiveControlToView() As ControlToView
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                ' For Generals, only a focused ControlToView counts. Any other focused control
                ' inside gdDetails yields Nothing.
                If TypeOf gdDetails.FocusedControl Is ControlToView Then
                    Return CType(gdDetails.FocusedControl, ControlToView)
                Else
                    Return Nothing
                End If
            Case TableOfSaleEstimates.Name.Quantitative
                Return cvQuantitative.GetControlToView
            Case TableOfSaleEstimates.Name.Locations
                Return cvLocations.GetControlToView
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                Return cvEstimatedSpecs.GetControlToView
            Case TableOfSaleEstimates.Name.Articles
                Return cvArticles.GetControlToView
            Case TableOfSaleEstimates.Name.BuildingContract
                Return cvBuildingContract.GetControlToView
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                Return cvTechnicalSpecification.GetControlToView
            Case TableOfSaleEstimates.Name.Contractors
                Return cvContractors.GetControlToView
            Case TableOfSaleEstimates.Name.Dimensions
                Return cvDimensions.GetControlToView
            Case TableOfSaleEstimates.Name.VAT
                Return cvVATS.GetControlToView
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
                Return Nothing
        End Select
    End Function
#Region "Edit"
    ''' <summary>
    ''' Cut is allowed in one of three ways: by the grid when Generals is checked, by a focused
    ''' ControlToPreview that reports it, or else whenever the view's data is not read-only.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property IsCutable() As Boolean
        Get
            Dim vw As CollectorView = GetActiveCollectorView()
            If vw Is Nothing Then Return gdDetails.IsCutable
            ' A focused control that is not a ControlToPreview makes CType throw; a null one makes
            ' the member access throw. Either way the empty catch falls through to the read-only
            ' test.
            Try
                Dim ctrl As ControlToPreview = CType(vw.FocusedControl, ControlToPreview)
                Return ctrl.IsCutable
            Catch ex As Exception
            End Try
            ' If Data itself is missing or throws, cutting is refused.
            Try
                Return Not vw.Data.ReadOnly
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same dispatch as IsCutable, except there is no read-only test. Copy leaves the data
    ''' unchanged.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property IsCopyable() As Boolean
        Get
            Dim vw As CollectorView = GetActiveCollectorView()
            If vw Is Nothing Then Return gdDetails.IsCopyable
            Try
                Dim ctrl As ControlToPreview = CType(vw.FocusedControl, ControlToPreview)
                Return ctrl.IsCopyable
            Catch ex As Exception
                ' Any view whose focused control is not a ControlToPreview is treated as copyable.
                Return True
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Tree paste needs a pending cut or copy as well as the control's own permission. This mirrors
    ''' the condition that PasteTreeView checks before doing anything.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property IsPastable() As Boolean
        Get
            Dim vw As CollectorView = GetActiveCollectorView()
            If vw Is Nothing Then
                ' A tree inside gdDetails needs CutCopyAction set; other focused controls in the
                ' grid decide by themselves.
                If TypeOf gdDetails.FocusedControl Is ControlToView Then
                    Return _
                        (gdDetails.IsPastable _
                        AndAlso CutCopyAction <> enCutCopyAction.None)
                Else
                    Return gdDetails.IsPastable
                End If
            End If
            Try
                Dim ctrl As ControlToPreview = CType(vw.FocusedControl, ControlToPreview)
                Return ctrl.IsPastable
            Catch ex As Exception
                ' For a plain collector view, paste needs writable data and a pending cut or copy.
                ' A missing Data object answers False rather than throwing.
                If vw Is Nothing OrElse vw.Data Is Nothing Then Return False
                Return Not vw.Data.ReadOnly AndAlso CutCopyAction <> enCutCopyAction.None
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Starts a cut on the active view and returns True if it was started. On a tree this only
    ''' marks the source; the data moves in PasteTreeView.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Function ActiveView_Cut() As Boolean
        ' Clears any earlier pending action first. A refused or failed cut therefore leaves
        ' nothing to paste.
        CutCopyAction = enCutCopyAction.None
        Try
            Dim vActive As CollectorView = GetActiveCollectorView()
            If vActive Is Nothing Then
                If TypeOf gdDetails.FocusedControl Is ControlToView Then
                    Dim tree As TreeView = CType(gdDetails.FocusedControl, TreeView)
                    ' Read-only tree data returns False before any state is recorded.
                    If tree.Data.ReadOnly Then Return False
                    ' PasteTreeView refuses to act on an empty Selections collection. A lone
                    ' selected node is added so a single-node cut still works.
                    If tree.Selections.Count = 0 Then
                        tree.Selections.Add(tree.SelectedNode)
                    End If
                    ' CutCopyFrom stores the source node's key. Paste compares it with the target
                    ' to reject moving a node into itself or its own subtree.
                    CutCopyAction = enCutCopyAction.Cut
                    CutCopyFrom = tree.SelectedNode
                    ' Focus and Invalidate force a repaint, presumably so the marked selection
                    ' shows at once.
                    tree.Focus()
                    tree.Invalidate()
                Else
                    gdDetails.Cut()
                End If
                Return True
            End If
            ' A focused ControlToPreview performs its own cut. The catch handles every other
            ' control through the tree bookkeeping.
            Try
                Dim ctrl As ControlToPreview = CType(vActive.FocusedControl, ControlToPreview)
                ctrl.Cut()
            Catch ex As Exception
                If vActive.Data.ReadOnly Then Return False
                If vActive.Selections.Count = 0 Then
                    vActive.Selections.Add(vActive.SelectedNode)
                End If
                CutCopyAction = enCutCopyAction.Cut
                CutCopyFrom = vActive.SelectedNode
                vActive.Focus()
                vActive.Invalidate()
            End Try
            Return True
        Catch ex As Exception
            ' Any unexpected failure is reported through SendError and then rethrown to the
            ' caller.
            mSaleEstimates.SendError(ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same flow as ActiveView_Cut, but records Copy and has no read-only check. Copying from
    ''' read-only data is allowed; PasteTreeView checks the target instead.
    ''' </summary>
    Public Function ActiveView_Copy() As Boolean
        CutCopyAction = enCutCopyAction.None
        Try
            Dim vActive As CollectorView = GetActiveCollectorView()
            If vActive Is Nothing Then
                If TypeOf gdDetails.FocusedControl Is ControlToView Then
                    Dim tree As TreeView = CType(gdDetails.FocusedControl, TreeView)
                    If tree.Selections.Count = 0 Then
                        tree.Selections.Add(tree.SelectedNode)
                    End If
                    CutCopyAction = enCutCopyAction.Copy
                    CutCopyFrom = tree.SelectedNode
                    tree.Focus()
                    tree.Invalidate()
                Else
                    gdDetails.Copy()
                End If
                Return True
            End If
            Try
                Dim ctrl As ControlToPreview = CType(vActive.FocusedControl, ControlToPreview)
                ctrl.Copy()
            Catch ex As Exception
                ' A single-node copy needs the selected node in Selections, or the paste condition
                ' fails.
                If vActive.Selections.Count = 0 Then
                    vActive.Selections.Add(vActive.SelectedNode)
                End If
                CutCopyAction = enCutCopyAction.Copy
                CutCopyFrom = vActive.SelectedNode
                vActive.Focus()
                vActive.Invalidate()
            End Try
            Return True
        Catch ex As Exception
            mSaleEstimates.SendError(ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Completes a pending cut or copy. On a tree this calls PasteTreeView and, on success, calls
    ''' OnActiveControlChanged so dependent state sees the new nodes. A refused paste returns False
    ''' without that notification.
    ''' </summary>
    Public Function ActiveView_Paste() As Boolean
        Try
            Dim vActive As CollectorView = GetActiveCollectorView()
            If vActive Is Nothing Then
                If TypeOf gdDetails.FocusedControl Is ControlToView Then
                    If Not PasteTreeView(CType(gdDetails.FocusedControl, TreeView)) Then Return False
                    OnActiveControlChanged(gdDetails.FocusedControl)
                Else
                    gdDetails.Paste()
                End If
                Return True
            End If
            Try
                Dim ctrl As ControlToPreview = CType(vActive.FocusedControl, ControlToPreview)
                ctrl.Paste()
            Catch ex As Exception
                ' When the focused control is not a ControlToPreview, the paste goes to the view's
                ' inner ControlToView. That control is cast to TreeView.
                If PasteTreeView(CType(vActive.GetControlToView, TreeView)) Then
                    OnActiveControlChanged(vActive)
                Else
                    Return False
                End If
            End Try
            Return True
        Catch ex As Exception
            mSaleEstimates.SendError(ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Moves (Cut) or duplicates (Copy) the selected keys under the tree's current node, then
    ''' clears the selection and refreshes. Returns True when the operation ran, or when no case
    ''' matched. Returns False on read-only data, a bad target, no pending action or an unsupported
    ''' tool.
    ''' </summary>
    Private Function PasteTreeView(ByVal Tree As TreeView) As Boolean
        ' Read-only data returns False before the pending action is touched. The cut or copy stays
        ' pending for another target.
        If Tree.Data.ReadOnly Then Return False
        Dim NodeSelectedOld As String
        Dim NodesKeys() As String
        Dim Selections As SelectionsDefinition
        Dim sDelimitation As String
        ' The current node is captured now as the paste target, along with every existing key.
        ' Those keys are used later to avoid code collisions.
        NodeSelectedOld = Tree.SelectedNode
        NodesKeys = Tree.GetKeys
        Selections = Tree.Selections
        sDelimitation = Tree.Data.CodeDelimitation
        ' Or and And do not short-circuit here, so every part is evaluated. Without a pending
        ' action, a source key and a selection, the else branch clears the pending state and
        ' returns False.
        If (CutCopyAction = enCutCopyAction.Cut Or CutCopyAction = enCutCopyAction.Copy) _
        And Len(CutCopyFrom) > 0 And Selections.Count > 0 Then
            ' Pasting onto the source node, or onto any node whose key starts with it (its own
            ' subtree), is refused with message 52338.
            Select Case NodeSelectedOld
                Case CutCopyFrom
                    SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, 52338)
                    Return False
                Case Else
                    If NodeSelectedOld.StartsWith(CutCopyFrom) Then
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, 52338)
                        Return False
                    End If
            End Select
            ' Selection keys are copied into an ArrayList so entries can be filtered out without
            ' touching the tree's own Selections.
            Dim AllKeysSelected As New ArrayList(Selections.Keys)
            Dim AllKeysSelectedNEW() As String

            Dim i, ii As Integer
            ' Iterates backwards so RemoveAt does not shift entries that are still to be checked.
            ' Keys marked This_Item are excluded.
            For i = AllKeysSelected.Count - 1 To 0 Step -1
                If Selections.Item(CStr(AllKeysSelected.Item(i))) = SelectionType.This_Item Then AllKeysSelected.RemoveAt(i)
            Next
            ' Sorting places each key straight after any key that is its prefix. The
            ' adjacent-prefix pruning below depends on this order.
            AllKeysSelected.Sort()
            Dim LevelOrigne As Integer
            LevelOrigne = GetLevelCode(CutCopyFrom, sDelimitation)
            ' Removes keys at or below the source level that start with the previous key, so each
            ' subtree is handled once through its root. Example: sorted ["A.1","A.1.2","A.3"]
            ' loses "A.1.2" when its level is at least LevelOrigne.
            i = 1
            While i < AllKeysSelected.Count
                If GetLevelCode(CStr(AllKeysSelected(i)), sDelimitation) >= LevelOrigne AndAlso CStr(AllKeysSelected(i)).StartsWith(CStr(AllKeysSelected(i - 1))) Then
                    AllKeysSelected.RemoveAt(i)
                    i -= 1
                End If
                i += 1
            End While
            ' Folders above the source level are dropped. IsFolder receives the whole list, so its
            ' answer can depend on the other selected keys.
            For i = AllKeysSelected.Count - 1 To 0 Step -1
                If IsFolder(AllKeysSelected, AllKeysSelected.Item(i), sDelimitation) AndAlso GetLevelCode(CStr(AllKeysSelected(i)), sDelimitation) < LevelOrigne Then
                    AllKeysSelected.RemoveAt(i)
                End If
            Next
            ' AllKeysParent is parallel to AllKeysSelected by index. With an empty list both are
            ' empty, the later loops do nothing, and True is still returned.
            Dim AllKeysParent(AllKeysSelected.Count - 1) As String
            Dim Parts() As String
            For i = 0 To AllKeysSelected.Count - 1
                Parts = Split(CStr(AllKeysSelected.Item(i)), sDelimitation)
                ' Shallow keys keep only their last segment, hung directly under the target.
                ' Example with "." as delimiter, target "B" and key "A.7" whose split gives two
                ' parts: if LevelOrigne is 1 or more, the result is "B.7".
                If Parts.Length - 1 <= LevelOrigne Then
                    AllKeysParent(i) = NodeSelectedOld & sDelimitation & Parts(Parts.Length - 1)
                Else
                    ' Deeper keys keep the segments from index LevelOrigne onward. Example: key
                    ' "A.1.2", target "B" and LevelOrigne 1 give "B" & ".1" & ".2", which is
                    ' "B.1.2".
                    AllKeysParent(i) = NodeSelectedOld
                    For ii = LevelOrigne To Parts.Length - 1
                        AllKeysParent(i) &= sDelimitation & Parts(ii)
                    Next
                End If

            Next
            ' AllKeysSelectedNEW starts full of Nothing and is filled in order. Unfilled later
            ' slots therefore never match a real key in the duplicate test.
            ReDim AllKeysSelectedNEW(AllKeysParent.Length - 1)
            For i = 0 To AllKeysParent.Length - 1
                AllKeysSelectedNEW(i) = AllKeysParent(i)
                ' The loop advances the code with GetNextCode until it clashes neither with an
                ' existing tree key nor with an earlier new key. IndexOf returns the first match,
                ' so a value first found at another index belongs to an earlier entry.
                While System.Array.IndexOf(NodesKeys, AllKeysSelectedNEW(i)) >= 0 _
                OrElse (System.Array.IndexOf(AllKeysSelectedNEW, AllKeysSelectedNEW(i)) >= 0 _
                And System.Array.IndexOf(AllKeysSelectedNEW, AllKeysSelectedNEW(i)) <> i)
                    AllKeysSelectedNEW(i) = GetNextCode(AllKeysSelectedNEW(i), Tree.Data)
                End While
            Next
            ' A cut renames each source code to its new code through ChangeCode. Pairs are matched
            ' by index, so AllKeysSelected and AllKeysSelectedNEW must stay aligned.
            If CutCopyAction = enCutCopyAction.Cut Then
                Select Case ToolChecked
                    ' Generals works on the user-parameter tree inside gdDetails, not on a
                    ' collector view.
                    Case TableOfSaleEstimates.Name.Generals
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.UserParameters.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        ' Clearing the selection after a move prevents the moved keys, which no
                        ' longer exist, from being pasted again.
                        gdDetails.treeUserParameters.Selections.DeSelectAll()
                        gdDetails.treeUserParameters.Refresh()
                    Case TableOfSaleEstimates.Name.Quantitative
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Quantitative.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvQuantitative.Selections.DeSelectAll()
                        cvQuantitative.Refresh()
                    Case TableOfSaleEstimates.Name.Locations
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Locations.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvLocations.Selections.DeSelectAll()
                        cvLocations.Refresh()
                    Case TableOfSaleEstimates.Name.EstimatedSpecifications
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.EstimatedSpecifications.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvEstimatedSpecs.Selections.DeSelectAll()
                        cvEstimatedSpecs.Refresh()
                    Case TableOfSaleEstimates.Name.Articles
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Articles.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvArticles.Selections.DeSelectAll()
                        cvArticles.Refresh()
                    Case TableOfSaleEstimates.Name.BuildingContract
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.BuildingContract.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvBuildingContract.Selections.DeSelectAll()
                        cvBuildingContract.Refresh()
                    Case TableOfSaleEstimates.Name.TechnicalSpecifications
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.TechnicalSpecifications.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvTechnicalSpecification.Selections.DeSelectAll()
                        cvTechnicalSpecification.Refresh()
                    Case TableOfSaleEstimates.Name.Contractors
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Contractors.ChangeCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvContractors.Selections.DeSelectAll()
                        cvContractors.Refresh()
                    ' Dimensions and VAT refuse moves. The early return leaves the cut pending.
                    Case TableOfSaleEstimates.Name.Dimensions
                        Dim ex1 As New Exception("This function is not disponible with dimension.")
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex1)
                        Return False
                    Case TableOfSaleEstimates.Name.VAT
                        Dim ex1 As New Exception("This function is not disponible with VAT.")
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex1)
                        Return False
                    ' An unmapped tool only shows a message. Execution continues to clear the
                    ' pending cut and return True.
                    Case Else
                        Dim ex As New Exception("Undetermined Tool")
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
                End Select
                ' A completed cut is consumed, so a second paste finds nothing pending and returns
                ' False.
                CutCopyAction = enCutCopyAction.None
                CutCopyFrom = ""
            ElseIf CutCopyAction = enCutCopyAction.Copy Then
                ' A copy duplicates each source into its new code through DuplicateCode, with
                ' tool-specific extra flags. The pending copy and the selection are both kept, so
                ' pasting again makes further duplicates under the new target.
                Select Case ToolChecked
                    Case TableOfSaleEstimates.Name.Generals
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.UserParameters.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next

                        gdDetails.treeUserParameters.Refresh()

                    Case TableOfSaleEstimates.Name.Quantitative
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Quantitative.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i), True)
                        Next

                        cvQuantitative.Refresh()

                    Case TableOfSaleEstimates.Name.Locations
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Locations.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next

                        cvLocations.Refresh()

                    Case TableOfSaleEstimates.Name.EstimatedSpecifications
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.EstimatedSpecifications.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i), _
                                                                              True, True, True, True, True)
                        Next
                        cvEstimatedSpecs.Refresh()
                    Case TableOfSaleEstimates.Name.Articles
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Articles.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i), True)
                        Next
                        cvArticles.Refresh()
                    Case TableOfSaleEstimates.Name.BuildingContract
                        ' Building contracts can be moved but not duplicated; a translated message
                        ' is shown instead.
                        Dim ex1 As New ExceptionTranslated(Translation.Message.M52102_NoActionPossible)
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex1)
                        Return False
                    Case TableOfSaleEstimates.Name.TechnicalSpecifications
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.TechnicalSpecifications.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i))
                        Next
                        cvTechnicalSpecification.Refresh()
                    Case TableOfSaleEstimates.Name.Contractors
                        For i = 0 To AllKeysSelected.Count - 1
                            mSaleEstimates.Contractors.DuplicateCode(CStr(AllKeysSelected(i)), AllKeysSelectedNEW(i), True, True)
                        Next
                        cvContractors.Refresh()

                    Case TableOfSaleEstimates.Name.Dimensions
                        Dim ex1 As New Exception("This function is not disponible with dimension.")
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex1)
                        Return False
                    Case TableOfSaleEstimates.Name.VAT
                        Dim ex1 As New Exception("This function is not disponible with VAT.")
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex1)
                        Return False
                    ' Unlike the cut branch, an unmapped tool here returns False.
                    Case Else
                        Dim ex As New Exception("Undetermined Tool")
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
                        Return False
                End Select
            End If
            ' Reached after any completed cut or copy branch, and after an unmapped tool during a
            ' cut.
            Return True
        Else
            ' With the paste condition unmet, the pending action is discarded so later IsPastable
            ' checks report False.
            CutCopyAction = enCutCopyAction.None
            CutCopyFrom = ""
            Return False
        End If
    End Function
#End Region
    ''' <summary>
    ''' Refresh redraws through ActiveView_Refresh; it does not touch the pending cut or copy.
    ''' </summary>
    Private Sub btRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRefresh.Click
        ActiveView_Refresh()
    End Sub

#End Region
#Region "Objects"
#Region ""
#End Region
#Region "ShowDeatail"
#End Region
#End Region
End Class
