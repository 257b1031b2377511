' Keeps the client address and civility fields of a detail control in step with each other and
' with the client record held by mParentClass. Typing a city opens a suggestion list. Picking from
' that list fills the postal code, city and state, then runs each field's lost-focus handler. A
' country change reloads the state list from a per-country file, or copies it from cmbState when
' cmbCities already uses the same cities file. The Add buttons open editor dialogs and rebuild the
' affected combos after a save, keeping the previous selection by value. Errors go to
' mParentClass.Parent, optionally with a message box.
Imports ObvaNex.Library

Partial Public Class GeneralitiesDetail
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Must be set before any handler runs, because Client, ClientCivilities and Parent are read
    ''' through it without a Nothing check.
    ''' </summary>
    Private mParentClass As GeneralitiesDefinition
    ''' <summary>
    ''' While True, txtClientCity_TextChanged returns at once, so filling the text box from code
    ''' does not pop up the city suggestions.
    ''' </summary>
    Private InRead As Boolean

    ''' <summary>
    ''' Signature of the event raised when TreeUserParameters reports a new selected node, carrying
    ''' that node's code.
    ''' </summary>
    Public Delegate Sub UserParameters_SelectedNode_ChangedEventHandler(ByVal Code As String)
    Public Delegate Sub UserParameters_Selections_ChangedEventHandler()
    Private Delegate Sub dChargeUpdated(ByVal ReloadCharge As Boolean)
    Private Delegate Sub dOnResize(ByVal e As System.EventArgs)

#Region "GeneralitiesDetailed - Client"

    Private Sub txtClientCity_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtClientCity.TextChanged
        If InRead Then Return
        cmbClientCities.Visible = True
        ' The list is made visible and positioned on the first entry whose name starts with the
        ' typed text, so every keystroke moves the suggestion.
        cmbClientCities.SelectedIndex = cmbClientCities.IndexOfNameStartWith(Me.txtClientCity.Text)
    End Sub

    Private Sub cmbClientCountry_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbClientCountry.SelectedIndexChanged
        ' The state list is rebuilt from scratch on every country change, so any state picked
        ' before is lost.
        cmbClientState.Items.Clear()
        Try
            Dim DefaultCountry = ""
            If cmbClientCountry.SelectedItem IsNot Nothing Then DefaultCountry = cmbClientCountry.SelectedValue
            ' Cities and states live in one file per country in the application folder, named from
            ' the lowercased country value, e.g. "IT" gives cities_it.txt.
            cmbClientCities.FileName = My.Application.Info.DirectoryPath & "\cities_" & DefaultCountry.ToLower & ".txt"
            ' Equal file names mean the other address block already shows this country, so its
            ' state items are reused instead of reading the file again.
            If cmbClientCities.FileName = cmbCities.FileName Then

                cmbClientState.Items.Clear()
                If cmbState.Items.Count > 0 Then
                    Dim Items(cmbState.Items.Count - 1) As Object
                    cmbState.Items.CopyTo(Items, 0)
                    cmbClientState.Items.AddRange(Items)
                Else
                    cmbClientState.Items.Add("")
                End If
            Else
                cmbClientState.Items.Add("")
                ' The blank first entry lets the user leave the state empty; the rest comes from
                ' the states file read as code and name columns.
                cmbClientState.Items.AddRange(ComboListItemsParams.GetList(My.Application.Info.DirectoryPath & "\states_" & DefaultCountry.ToLower & ".txt", New String(1) {"code", "name"}))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmbClientCities_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbClientCities.SelectedIndexChanged
        ' Only a selection made by the user counts, so the index set from
        ' txtClientCity_TextChanged while the text box has focus does not overwrite the fields.
        If cmbClientCities.Focused Then
            Dim CityItem As ListCitiesBox.CitiesItem = cmbClientCities.SelectedItem
            Me.txtClientPostalCode.Text = CityItem.Code
            Me.txtClientCity.Text = CityItem.Name


            ' The city's state is lowercased and compared with each item's Code as it stands, so a
            ' match needs a lowercase code; the String blank entry is skipped.
            Dim State = cmbClientCities.SelectedItem.State.ToLower
            For I As Integer = 0 To cmbClientState.Items.Count - 1
                If TypeOf cmbClientState.Items(I) Is String Then
                    Continue For
                End If
                Dim StateItem As ComboListItemsParams.ComboListItem = cmbClientState.Items(I)
                If StateItem IsNot Nothing Then
                    If StateItem.Code = State Then
                        cmbClientState.SelectedIndex = I
                        GoTo end0
                    End If
                End If
            Next
            ' Reached only when no state item matched: the city's state text is put in the combo
            ' as typed text, in its original case.
            cmbClientState.Text = cmbClientCities.SelectedItem.State
end0:
            ' Calls the three lost-focus handlers directly with Nothing for sender and e, so the
            ' filled values are handled as if the user had left each field.
            Me.txtClientPostalCode_LostFocus(Nothing, Nothing)
            Me.txtClientCity_LostFocus(Nothing, Nothing)
            Me.cmbClientState_LostFocus(Nothing, Nothing)
            cmbClientCities.Visible = False
        End If
    End Sub

    Private Sub cmbClientCivility_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbClientCivility.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub cmbClientCivility_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbClientCivility.LostFocus
        ' The typed or selected civility text is copied into the client record only when the combo
        ' loses focus.
        mParentClass.Client.Civility = cmbClientCivility.Text
    End Sub

    Private Sub btClientAddStates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClientAddStates.Click
        cmbClientCities.Visible = False
        ' The states file is chosen by country, so nothing opens until a client country is
        ' selected.
        If cmbClientCountry.SelectedItem Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Using Stati As New ObvaNex.Library.frmStates
            AddHandler Stati.SendError, AddressOf OnSendError
            Try
                Dim DefaultCountry As String = cmbClientCountry.SelectedValue
                Dim DefaultCountryText As String = cmbClientCountry.SelectedItem.Param.Item("name")
                Stati.FileName = My.Application.Info.DirectoryPath & "\states_" & DefaultCountry.ToLower & ".txt"
                Stati.Text = Stati.Text & " (" & DefaultCountry & " - " & DefaultCountryText & ")"
                ' The wait cursor covers only the setup; it is reset before the modal dialog and
                ' set again while the lists are rebuilt after a save.
                Me.Cursor = Cursors.Default
                Stati.ShowDialog()
                If Stati.IsSaved = True Then
                    Me.Cursor = Cursors.WaitCursor
                    Dim TMPState As String = ""
                    ' The current state value is saved before Clear so it can be selected again in
                    ' the refilled list; an empty value means nothing is restored.
                    If cmbClientState.SelectedItem IsNot Nothing Then TMPState = cmbClientState.SelectedValue
                    Dim tmpItems As ComboListItemsParams.ComboListItem() = Stati.GetItems
                    'ClientState
                    cmbClientState.Items.Clear()
                    cmbClientState.Items.Add("")
                    cmbClientState.Items.AddRange(tmpItems)
                    If TMPState.Length > 0 Then cmbClientState.SelectedValue = TMPState
                    'State
                    If cmbCountry.SelectedIndex = cmbClientCountry.SelectedIndex Then
                        TMPState = ""
                        If cmbState.SelectedItem IsNot Nothing Then TMPState = cmbState.SelectedValue
                        cmbState.Items.Clear()
                        cmbState.Items.Add("")
                        cmbState.Items.AddRange(tmpItems)
                        If TMPState.Length > 0 Then cmbState.SelectedValue = TMPState
                    End If
                End If
            Catch ex As Exception
                ' ShowMessage True both forwards the error to the parent and shows it to the user.
                Me.OnSendError(ex.Message, ex, True)
            End Try
            ' Reached after the Catch too, so the handler is detached before the dialog is
            ' disposed.
            RemoveHandler Stati.SendError, AddressOf OnSendError
        End Using
        Me.Cursor = Cursors.Default

    End Sub

    Private Sub btClientAddCountries_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClientAddCountries.Click
        Me.Cursor = Cursors.WaitCursor
        cmbClientCities.Visible = False
        Using Countri As New ObvaNex.Library.frmCountries
            AddHandler Countri.SendError, AddressOf OnSendError
            Countri.FileName = My.Application.Info.DirectoryPath & "\countries.txt"
            Me.Cursor = Cursors.Default
            Countri.ShowDialog()
            If Countri.IsSaved = True Then
                Me.Cursor = Cursors.WaitCursor
                Dim tmpDefaultCountry As String = ""
                ' Both country selections are saved before the two combos are cleared and refilled
                ' with the same edited list, then restored by value.
                If cmbCountry.SelectedItem IsNot Nothing Then tmpDefaultCountry = cmbCountry.SelectedValue
                Dim tmpDefaultClientCountry As String = ""
                If cmbClientCountry.SelectedItem IsNot Nothing Then tmpDefaultClientCountry = cmbClientCountry.SelectedValue
                Dim tmpItems As ComboListItemsParams.ComboListItem() = Countri.GetItems
                cmbCountry.Items.Clear()
                cmbCountry.Items.Add("")
                cmbCountry.Items.AddRange(tmpItems)
                cmbClientCountry.Items.Clear()
                cmbClientCountry.Items.Add("")
                cmbClientCountry.Items.AddRange(tmpItems)
                If tmpDefaultCountry.Length > 0 Then cmbCountry.SelectedValue = tmpDefaultCountry
                If tmpDefaultClientCountry.Length > 0 Then cmbClientCountry.SelectedValue = tmpDefaultClientCountry
            End If
            RemoveHandler Countri.SendError, AddressOf OnSendError
        End Using
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btClientAddCities_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClientAddCities.Click
        cmbClientCities.Visible = False
        If cmbClientCountry.SelectedItem Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Using Cities As New ObvaNex.Library.frmCities
            AddHandler Cities.SendError, AddressOf OnSendError
            Try
                Dim DefaultCountry As String = cmbClientCountry.SelectedValue
                Dim DefaultCountryText As String = cmbClientCountry.SelectedItem.Param.Item("name")
                ' The cities editor takes the client state combo so it can offer the same states.
                Cities.SetStatesItems(cmbClientState)
                Cities.FileName = My.Application.Info.DirectoryPath & "\cities_" & DefaultCountry.ToLower & ".txt"
                Cities.Text = Cities.Text & " (" & DefaultCountry & " - " & DefaultCountryText & ")"
                Me.Cursor = Cursors.Default
                Cities.ShowDialog()
                If Cities.IsSaved = True Then
                    ' FileName is set to its current value, relying on the setter to reread the
                    ' saved cities file; cmbCities is refreshed the same way only when it shares
                    ' that file.
                    cmbClientCities.FileName = cmbClientCities.FileName
                    If cmbClientCities.FileName = cmbCities.FileName Then
                        cmbCities.FileName = cmbCities.FileName
                    End If
                End If
            Catch ex As Exception
                Me.OnSendError(ex.Message, ex, True)
            End Try
            RemoveHandler Cities.SendError, AddressOf OnSendError
        End Using
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btClientAddCivilities_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClientAddCivilities.Click
        cmbClientCities.Visible = False
        ' The dialog edits mParentClass.ClientCivilities; after a save the combo becomes a blank
        ' entry plus the edited items, and any earlier selection is not restored.
        Using Civ As New frmCivilities(mParentClass.ClientCivilities)
            Civ.ShowDialog()
            If Civ.IsSaved Then
                cmbClientCivility.Items.Clear()
                cmbClientCivility.Items.Add("")
                cmbClientCivility.Items.AddRange(Civ.GetItems)
            End If
        End Using
    End Sub

#End Region

#Region "GeneralitiesDetailed - User"

    ''' <summary>
    ''' Relays the tree's events through this control's own events, so a host can subscribe here
    ''' without reaching the inner tree.
    ''' </summary>
    Private Sub TreeUserParameters_SelectedNode_Changed(ByVal Code As String) Handles TreeUserParameters.SelectedNode_Changed
        RaiseEvent UserParameters_SelectedNode_Changed(Code)
    End Sub
    Private Sub TreeUserParameters_Selections_Changed() Handles TreeUserParameters.Selections_Changed
        RaiseEvent UserParameters_Selections_Changed()
    End Sub

#End Region

#Region "GeneralitiesDetailed"
    ''' <summary>
    ''' Every error report goes to the parent's SendError; the three-argument overload adds a
    ''' message box after the report when ShowMessage is True.
    ''' </summary>
    Public Overridable Sub OnSendError(ByVal Message As String, ByRef Ex As System.Exception)
        Me.mParentClass.Parent.SendError(Message, Ex)
    End Sub
    Public Overridable Sub OnSendError(ByVal Message As String, ByRef Ex As System.Exception, ByVal ShowMessage As Boolean)
        OnSendError(Message, Ex)
        If ShowMessage Then MsgBox(Message)
    End Sub
#End Region

    ''' <summary>
    ''' Gives callers direct access to the parameter tree, for example to read or change its
    ''' selections.
    ''' </summary>
    Public Function GetTreeUserParameters() As ObvaNex.Library.ControlToView
        Return Me.TreeUserParameters
    End Function
End Class
