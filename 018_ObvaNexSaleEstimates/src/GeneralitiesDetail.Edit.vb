' Manages the editing behaviour of a detail user control. When the control resizes, a title column
' in each of two grids is widened to fill the spare width. Price rounding and formatting are
' handed to a plugin. Child controls register through their GotFocus events, so the last one to
' get focus is remembered, and the clipboard properties and commands act on it. Combo lists for
' status, type, country, state and city are rebuilt after their editing dialogs save. Postal code
' and city text boxes drive a city lookup list, except while InRead is set.
Imports ObvaNex.Library
Imports ObvaNex.Library.Formats

Partial Public Class GeneralitiesDetail
    Inherits System.Windows.Forms.UserControl

#Region "Función que devuelve el ancho de todas las columnas de un control DataGrid"

    ''' <summary>
    ''' Errors are ignored, so a failure while resizing either grid never reaches the caller.
    ''' </summary>
    Private Sub GeneralitiesDetail_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error Resume Next

        ' The title column takes up the grid's spare width minus a 20-pixel margin.
        ' GetWidthColumns already includes the title's current width, so the columns then total
        ' the grid width less 20. For example, a 600-wide grid whose columns total 500, title 200,
        ' gives a title of 200 + (600 - 500 - 20) = 280. If the columns overflow the grid, the
        ' difference is negative and the title shrinks.
        gvesTitle.Width = gvesTitle.Width + (gvPricesEstimatedSpecifications.Width - GetWidthColumns(gvPricesEstimatedSpecifications) - 20)

        ' The same fill rule applies to the building contract grid and its title column.
        gvbcTitle.Width = gvbcTitle.Width + (gvPricesBuildingContract.Width - GetWidthColumns(gvPricesBuildingContract) - 20)

    End Sub

    ''' <summary>
    ''' Sums the widths of all columns, visible or not, and adds the row header width only when row
    ''' headers are shown. A grid with no columns returns just the header width, or 0.
    ''' </summary>
    Private Function GetWidthColumns(ByRef DataGrid As DataGridView) As Integer
        Dim Width As Integer = 0
        Dim j As Integer = 0
        For j = 0 To DataGrid.ColumnCount - 1
            Width += DataGrid.Columns(j).Width
        Next
        Return Width + IIf(DataGrid.RowHeadersVisible, DataGrid.RowHeadersWidth, 0)
    End Function

#End Region

#Region "Funciones para los precios"

    ''' <summary>
    ''' Rounding is decided entirely by the plugin reached through the parent chain, so every link
    ''' in that chain must be set before prices are handled.
    ''' </summary>
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return Me.mParentClass.Parent.Plugin.ArroundPrice.GetRounded(Value)
    End Function

    ''' <summary>
    ''' Returns the plugin's text form of a price and keeps no formatting rules of its own.
    ''' </summary>
    Private Function GetPrice_Formated(ByVal Value As Double) As String
        Return Me.mParentClass.Parent.Plugin.ArroundPrice.GetFormated(Value)
    End Function

#End Region


#Region " Propiedades de cortar, copiar y pegar. "

    ''' <summary>
    ''' Only direct children are hooked; controls nested deeper never update the focused control.
    ''' Calling this twice on the same container attaches the handler twice.
    ''' </summary>
    Private Sub AddSubControl(ByVal Control As Control)
        For Each ctrl As Control In Control.Controls
            AddHandler ctrl.GotFocus, AddressOf FocusChanged
        Next
    End Sub

    ''' <summary>
    ''' Detaches the handlers that AddSubControl attached, and must be given the same container.
    ''' </summary>
    Private Sub RemoveSubControl(ByVal Control As Control)
        For Each ctrl As Control In Control.Controls()
            RemoveHandler ctrl.GotFocus, AddressOf FocusChanged
        Next
    End Sub

    ''' <summary>
    ''' Records the child that received focus, then raises this control's own GotFocus so that
    ''' listeners on the user control learn that focus moved inside it.
    ''' </summary>
    Friend Sub FocusChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.mFocusedControl = sender
        Me.OnGotFocus(e)
    End Sub

    ''' <summary>
    ''' Typed as Object so that members such as Cut, Value and Enabled can be called late-bound on
    ''' whatever control type it holds. Nothing in this code resets it, so it keeps the last child
    ''' that had focus even after focus leaves.
    ''' </summary>
    Private mFocusedControl As Object

    ReadOnly Property FocusedControl() As Object
        Get
            Return Me.mFocusedControl
        End Get
    End Property

    ''' <summary>
    ''' The Select Case compares exact runtime types, so a subclass of a listed control does not
    ''' match and falls through to False.
    ''' </summary>
    ReadOnly Property IsCutable() As Boolean
        Get
            If Me.mFocusedControl Is Nothing Then Return False

            Select Case Me.mFocusedControl.GetType
                Case GetType(System.Windows.Forms.TextBox), _
                  GetType(System.Windows.Forms.RichTextBox), _
                  GetType(ObvaNex.Library.RichTextBoxDraw), _
                  GetType(ObvaNex.Library.RichTextBoxExtanded), _
                  GetType(ObvaNex.Library.RichTextForm)
                    Return True


                Case GetType(System.Windows.Forms.DataGridView)
                    Return True


                Case GetType(System.Windows.Forms.NumericUpDown), _
                  GetType(ObvaNex.Library.NumericBox), _
                  GetType(ObvaNex.Library.FormulaBox)
                    Return True

                Case GetType(ObvaNex.Library.FormatedCode)
                    Return True

                Case GetType(ObvaNex.Library.ControlToView)
                    ' A ControlToView can be cut only when its Data, cast to ITable, is not
                    ' read-only. The cast throws if Data is not an ITable.
                    Return Not CType(CType(Me.mFocusedControl, ObvaNex.Library.ControlToView).Data, ObvaNex.Library.ITable).ReadOnly

            End Select

            Return False

        End Get

    End Property

    ''' <summary>
    ''' Uses the same type list as IsCutable, except that a ControlToView is always copyable whether
    ''' or not its table is read-only.
    ''' </summary>
    ReadOnly Property IsCopyable() As Boolean
        Get
            If Me.mFocusedControl Is Nothing Then Return False

            Select Case Me.mFocusedControl.GetType
                Case GetType(System.Windows.Forms.TextBox), _
                  GetType(System.Windows.Forms.RichTextBox), _
                  GetType(ObvaNex.Library.RichTextBoxDraw), _
                  GetType(ObvaNex.Library.RichTextBoxExtanded), _
                  GetType(ObvaNex.Library.RichTextForm)
                    Return True


                Case GetType(System.Windows.Forms.DataGridView)
                    Return True


                Case GetType(System.Windows.Forms.NumericUpDown), _
                  GetType(ObvaNex.Library.NumericBox), _
                  GetType(ObvaNex.Library.FormulaBox)
                    Return True

                Case GetType(ObvaNex.Library.FormatedCode)
                    Return True

                Case GetType(ObvaNex.Library.ControlToView)
                    Return True

            End Select

            Return False

        End Get

    End Property

    ''' <summary>
    ''' Text, numeric and code controls are pastable only while enabled, read late-bound. A
    ''' DataGridView never is, and a ControlToView follows its table's ReadOnly flag.
    ''' </summary>
    ReadOnly Property IsPastable() As Boolean
        Get
            If Me.mFocusedControl Is Nothing Then Return False

            Select Case Me.mFocusedControl.GetType
                Case GetType(System.Windows.Forms.TextBox), _
                  GetType(System.Windows.Forms.RichTextBox), _
                  GetType(ObvaNex.Library.RichTextBoxDraw), _
                  GetType(ObvaNex.Library.RichTextBoxExtanded), _
                  GetType(ObvaNex.Library.RichTextForm)
                    Return Me.mFocusedControl.Enabled

                Case GetType(System.Windows.Forms.DataGridView)
                    Return False


                Case GetType(System.Windows.Forms.NumericUpDown), _
                  GetType(ObvaNex.Library.NumericBox), _
                  GetType(ObvaNex.Library.FormulaBox)
                    Return Me.mFocusedControl.Enabled

                Case GetType(ObvaNex.Library.FormatedCode)
                    Return Me.mFocusedControl.Enabled

                Case GetType(ObvaNex.Library.ControlToView)
                    Return Not CType(CType(Me.mFocusedControl, ObvaNex.Library.ControlToView).Data, ObvaNex.Library.ITable).ReadOnly

            End Select

            Return False

        End Get
    End Property

    ''' <summary>
    ''' Text controls use their own Cut. The grid, numeric and code branches put the value on the
    ''' clipboard and leave it in place in the control.
    ''' </summary>
    Public Sub Cut()
        If Me.mFocusedControl Is Nothing Then Exit Sub

        Select Case Me.mFocusedControl.GetType
            Case GetType(System.Windows.Forms.TextBox), _
              GetType(System.Windows.Forms.RichTextBox), _
              GetType(ObvaNex.Library.RichTextBoxDraw), _
              GetType(ObvaNex.Library.RichTextBoxExtanded), _
              GetType(ObvaNex.Library.RichTextForm)
                Me.mFocusedControl.Cut()

            Case GetType(System.Windows.Forms.DataGridView)
                Dim mDataGrid As DataGridView
                mDataGrid = Me.mFocusedControl
                ' The clipboard is cleared first, so with no current cell, or an empty one, it
                ' ends up empty rather than keeping earlier content.
                My.Computer.Clipboard.Clear()
                If mDataGrid.CurrentCell IsNot Nothing AndAlso Not String.IsNullOrEmpty(Convert.ToString(mDataGrid.CurrentCell.Value)) Then
                    My.Computer.Clipboard.SetText(Convert.ToString(mDataGrid.CurrentCell.Value))
                End If

            Case GetType(System.Windows.Forms.NumericUpDown), _
              GetType(ObvaNex.Library.NumericBox), _
              GetType(ObvaNex.Library.FormulaBox)
                My.Computer.Clipboard.Clear()
                ' Value is passed to SetText through a late-bound conversion to String.
                My.Computer.Clipboard.SetText(Me.mFocusedControl.Value)

            ' The whole text of the code control is taken, not a selection.
            Case GetType(ObvaNex.Library.FormatedCode)
                Dim mControl As Library.FormatedCode
                mControl = Me.mFocusedControl
                My.Computer.Clipboard.Clear()
                My.Computer.Clipboard.SetText(mControl.Text)

        End Select
    End Sub

    ''' <summary>
    ''' Follows the same branches as Cut, and text controls use their own Copy.
    ''' </summary>
    Public Sub Copy()
        If Me.mFocusedControl Is Nothing Then Exit Sub

        Select Case Me.mFocusedControl.GetType
            Case GetType(System.Windows.Forms.TextBox), _
              GetType(System.Windows.Forms.RichTextBox), _
              GetType(ObvaNex.Library.RichTextBoxDraw), _
              GetType(ObvaNex.Library.RichTextBoxExtanded), _
              GetType(ObvaNex.Library.RichTextForm)
                Me.mFocusedControl.Copy()

            Case GetType(System.Windows.Forms.DataGridView)
                Dim mDataGrid As DataGridView
                mDataGrid = Me.mFocusedControl
                My.Computer.Clipboard.Clear()
                If mDataGrid.CurrentCell IsNot Nothing AndAlso Not String.IsNullOrEmpty(Convert.ToString(mDataGrid.CurrentCell.Value)) Then
                    My.Computer.Clipboard.SetText(Convert.ToString(mDataGrid.CurrentCell.Value))
                End If

            Case GetType(System.Windows.Forms.NumericUpDown), _
              GetType(ObvaNex.Library.NumericBox), _
              GetType(ObvaNex.Library.FormulaBox)
                My.Computer.Clipboard.Clear()
                My.Computer.Clipboard.SetText(Me.mFocusedControl.Value)

            Case GetType(ObvaNex.Library.FormatedCode)
                Dim mControl As Library.FormatedCode
                mControl = Me.mFocusedControl
                My.Computer.Clipboard.Clear()
                My.Computer.Clipboard.SetText(mControl.Text)

        End Select
    End Sub

    Public Sub Paste()

    End Sub

    ''' <summary>
    ''' NumericUpDown selects its text by Select(start, length) over the full text length. Grids and
    ''' code controls are left unchanged.
    ''' </summary>
    Public Sub SelectAll()
        If Me.mFocusedControl Is Nothing Then Exit Sub

        Select Case Me.mFocusedControl.GetType
            Case GetType(System.Windows.Forms.TextBox), _
              GetType(System.Windows.Forms.RichTextBox), _
              GetType(ObvaNex.Library.RichTextBoxDraw), _
              GetType(ObvaNex.Library.RichTextBoxExtanded), _
              GetType(ObvaNex.Library.RichTextForm)
                Me.mFocusedControl.SelectAll()

            Case GetType(System.Windows.Forms.NumericUpDown)
                Dim mNumeric As NumericUpDown = Me.mFocusedControl
                mNumeric.Select(0, mNumeric.Text.Length)

            Case GetType(ObvaNex.Library.NumericBox), _
              GetType(ObvaNex.Library.FormulaBox)
                Me.mFocusedControl.SelectAll()

        End Select

    End Sub

    ''' <summary>
    ''' Calls DeselectAll late-bound on text and numeric controls and ignores every other type.
    ''' </summary>
    Public Sub DeselectAll()
        If Me.mFocusedControl Is Nothing Then Exit Sub

        Select Case Me.mFocusedControl.GetType
            Case GetType(System.Windows.Forms.TextBox), _
              GetType(System.Windows.Forms.RichTextBox), _
              GetType(ObvaNex.Library.RichTextBoxDraw), _
              GetType(ObvaNex.Library.RichTextBoxExtanded), _
              GetType(ObvaNex.Library.RichTextForm)
                Me.mFocusedControl.DeselectAll()

            Case GetType(System.Windows.Forms.NumericUpDown), _
              GetType(ObvaNex.Library.NumericBox), _
              GetType(ObvaNex.Library.FormulaBox)
                Me.mFocusedControl.DeselectAll()

        End Select

    End Sub

#End Region

#Region " Funciones y propiedades de general."

    ''' <summary>
    ''' The status dialog edits the parent's ProjectStatus. On save, cmbStatus is rebuilt with a
    ''' blank first entry, which also clears the current selection.
    ''' </summary>
    Private Sub btAddStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddStatus.Click
        cmbCities.Visible = False
        Using mStatus As New frmStatus(mParentClass.ProjectStatus)
            mStatus.ShowDialog()
            If mStatus.IsSaved Then
                cmbStatus.Items.Clear()
                cmbStatus.Items.Add("")
                cmbStatus.Items.AddRange(mStatus.GetItems)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors the status button for project types and rebuilds cmbType with a leading blank entry.
    ''' </summary>
    Private Sub btAddTypes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddTypes.Click
        cmbCities.Visible = False
        Using mType As New frmTypes(mParentClass.ProjectTypes)
            mType.ShowDialog()
            If mType.IsSaved Then
                cmbType.Items.Clear()
                cmbType.Items.Add("")
                cmbType.Items.AddRange(mType.GetItems)
            End If
        End Using
    End Sub

#End Region

#Region " Funciones y propiedades para direcciones."

    ''' <summary>
    ''' Rebuilds the state list and points the city lookup at the file for the new country.
    ''' SelectedValue is read only when an item is selected. Any exception is swallowed, which can
    ''' leave the state list empty.
    ''' </summary>
    Private Sub cmbCountry_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCountry.SelectedIndexChanged
        Me.cmbState.Items.Clear()
        Dim mValue As String
        Try
            mValue = ""
            If cmbCountry.SelectedItem IsNot Nothing Then
                mValue = cmbCountry.SelectedValue
            End If
            ' The country code is lowercased, so file names are looked up in lowercase next to the
            ' executable.
            cmbCities.FileName = My.Application.Info.DirectoryPath & "\cities_" & mValue.ToLower & ".txt"

            ' When the client section uses the same cities file, its state list is copied instead
            ' of reading the states file again. An empty client list yields only a blank entry.
            If Me.cmbClientCities.FileName = cmbCities.FileName Then
                cmbState.Items.Clear()
                If cmbClientState.Items.Count > 0 Then
                    Dim mItems(cmbClientState.Items.Count - 1) As Object
                    Me.cmbClientState.Items.CopyTo(mItems, 0)
                    cmbState.Items.AddRange(mItems)
                Else
                    cmbState.Items.Add("")
                End If
            Else
                cmbState.Items.Add("")
                ' Reads the lowercase states file for the country, taking the code and name fields
                ' of each entry.
                Me.cmbState.Items.AddRange(ObvaNex.Library.ComboListItemsParams.GetList(My.Application.Info.DirectoryPath & "\states_" & mValue.ToLower & ".txt", New String() {"code", "name"}))
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Skipped while InRead is set, so loading data does not pop up the lookup. Otherwise the list
    ''' is shown and the first city whose code starts with the typed text is selected.
    ''' </summary>
    Private Sub txtCode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPostalCode.TextChanged
        If Me.InRead Then Exit Sub
        If Me.cmbCities.Count > 0 Then
            Me.cmbCities.Visible = True
            Me.cmbCities.SelectedIndex = Me.cmbCities.IndexOfCodeStartWith(txtPostalCode.Text)
        End If
    End Sub

    ''' <summary>
    ''' Works like the postal code handler, but matches the start of the city name.
    ''' </summary>
    Private Sub txtCity_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCity.TextChanged
        If Me.InRead Then Exit Sub
        If Me.cmbCities.Count > 0 Then
            Me.cmbCities.Visible = True
            Me.cmbCities.SelectedIndex = Me.cmbCities.IndexOfNameStartWith(txtCity.Text)
        End If
    End Sub

    ''' <summary>
    ''' Runs only while the list itself has focus. The text box handlers set SelectedIndex while
    ''' focus stays in the text box, so their changes do not write back into the fields they came
    ''' from.
    ''' </summary>
    Private Sub cmbCities_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCities.SelectedIndexChanged
        If cmbCities.Focused Then

            Dim mItem As Library.ListCitiesBox.CitiesItem = cmbCities.SelectedItem
            Me.txtPostalCode.Text = mItem.Code
            Me.txtCity.Text = mItem.Name
            ' The city's state is lowercased before it is compared with each state item's Code.
            ' Plain string entries, such as the leading blank, are skipped.
            Dim mCodeState As String = cmbCities.SelectedItem.State.ToLower
            For i As Integer = 0 To Me.cmbState.Items.Count - 1
                If TypeOf cmbState.Items(i) Is String Then Continue For
                With CType(cmbState.Items(i), Library.ComboListItemsParams.ComboListItem)
                    If .Code = mCodeState Then
                        Me.cmbState.SelectedIndex = i
                        GoTo OutState
                    End If
                End With
            Next i

            ' When no state item matches, the state is entered as free text instead.
            Me.cmbState.Text = cmbCities.SelectedItem.State

OutState:
            ' The LostFocus handlers are called directly with Nothing arguments, so their
            ' leave-time processing runs as if the user had tabbed out of each field.
            txtPostalCode_LostFocus(Nothing, Nothing)
            txtCity_LostFocus(Nothing, Nothing)
            cmbState_LostFocus(Nothing, Nothing)
            Me.cmbCities.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Needs a selected country. The dialog edits that country's cities file and gets the current
    ''' state combo. The dialog's SendError is routed to this control only while the dialog is open.
    ''' </summary>
    Private Sub btAddCity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddCity.Click
        Me.cmbCities.Visible = False
        If Me.cmbCountry.SelectedItem Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Using mCities As New ObvaNex.Library.frmCities
            AddHandler mCities.SendError, AddressOf Me.OnSendError
            Try
                Dim Code As String = cmbCountry.SelectedValue
                ' The country's display name comes from the "name" parameter of the selected item.
                Dim Country As String = cmbCountry.SelectedItem.Param.Item("name")
                CType(mCities, Library.frmIXML_Element_2).SetStatesItems(cmbState)
                CType(mCities, Library.frmIXML_Element_2).FileName = My.Application.Info.DirectoryPath & "\cities_" & Code.ToLower & ".txt"
                mCities.Text = mCities.Text & " (" & Code & " - " & Country & ")"
                ' The wait cursor is reset before the modal dialog opens, and set again after
                ' Using in case an error skipped this line.
                Me.Cursor = Cursors.Default
                mCities.ShowDialog()
                If CType(mCities, Library.frmIXML_Element_2).IsSaved Then
                    ' FileName is reassigned to its own value so that its setter runs again with
                    ' the saved file. The client list gets the same treatment only when it uses
                    ' the same file.
                    cmbCities.FileName = cmbCities.FileName
                    If Me.cmbClientCities.FileName = cmbCities.FileName Then
                        Me.cmbClientCities.FileName = Me.cmbClientCities.FileName
                    End If
                End If
            Catch ex As Exception
                OnSendError(ex.Message, ex, True)
            End Try
            RemoveHandler mCities.SendError, AddressOf Me.OnSendError
        End Using
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Needs a selected country and edits that country's states file. After a save, both state
    ''' lists are rebuilt from the dialog's items.
    ''' </summary>
    Private Sub btAddStates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddStates.Click
        Me.cmbCities.Visible = False
        If Me.cmbCountry.SelectedItem Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor

        Using mStates As New ObvaNex.Library.frmStates
            AddHandler mStates.SendError, AddressOf Me.OnSendError
            Try
                Dim Code As String = cmbCountry.SelectedValue
                Dim Country As String = cmbCountry.SelectedItem.Param.Item("name")
                CType(mStates, Library.frmIXML_Element_2).FileName = My.Application.Info.DirectoryPath & "\states_" & Code.ToLower & ".txt"
                mStates.Text = mStates.Text & " (" & Code & " - " & Country & ")"
                Me.Cursor = Cursors.Default
                mStates.ShowDialog()
                If CType(mStates, Library.frmIXML_Element_2).IsSaved Then
                    Dim value As String
                    Me.Cursor = Cursors.WaitCursor
                    value = ""
                    ' The current selection is remembered by value and restored after the rebuild.
                    ' Nothing is restored when no item was selected.
                    If cmbState.SelectedItem IsNot Nothing Then value = cmbState.SelectedValue
                    Dim Items() As Library.ComboListItemsParams.ComboListItem = CType(mStates, Library.frmIXML_Element_2).GetItems
                    Me.cmbState.Items.Clear()
                    Me.cmbState.Items.Add("")
                    Me.cmbState.Items.AddRange(Items)
                    If value.Length > 0 Then
                        Me.cmbState.SelectedValue = value
                    End If
                    ' Comparing indexes works because btAddCountries fills both country combos
                    ' with the same items in the same order.
                    If Me.cmbCountry.SelectedIndex = Me.cmbClientCountry.SelectedIndex Then
                        value = ""
                        If cmbClientState.SelectedItem IsNot Nothing Then value = cmbClientState.SelectedValue
                        Me.cmbClientState.Items.Clear()
                        Me.cmbClientState.Items.Add("")
                        Me.cmbClientState.Items.AddRange(Items)
                        If value.Length > 0 Then
                            Me.cmbClientState.SelectedValue = value
                        End If
                    End If
                End If
            Catch ex As Exception
                OnSendError(ex.Message, ex, True)
            End Try

            RemoveHandler mStates.SendError, AddressOf Me.OnSendError
        End Using
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Both country combos come from countries.txt. After a save, both are rebuilt from one item
    ''' array with a leading blank, and each selection is restored by its own remembered value.
    ''' </summary>
    Private Sub btAddCountries_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddCountries.Click
        Me.Cursor = Cursors.WaitCursor
        Me.cmbCities.Visible = False
        Using mCountries As New ObvaNex.Library.frmCountries
            AddHandler mCountries.SendError, AddressOf Me.OnSendError
            CType(mCountries, Library.frmIXML_Element_2).FileName = My.Application.Info.DirectoryPath & "\countries.txt"
            Me.Cursor = Cursors.Default
            mCountries.ShowDialog()
            If CType(mCountries, Library.frmIXML_Element_2).IsSaved Then
                Me.Cursor = Cursors.WaitCursor
                Dim value, values As String
                value = ""
                If cmbCountry.SelectedItem IsNot Nothing Then value = cmbCountry.SelectedValue
                values = ""
                If cmbClientCountry.SelectedItem IsNot Nothing Then values = cmbClientCountry.SelectedValue
                Dim Items() As Library.ComboListItemsParams.ComboListItem = CType(mCountries, Library.frmIXML_Element_2).GetItems
                Me.cmbCountry.Items.Clear()
                Me.cmbCountry.Items.Add("")
                Me.cmbCountry.Items.AddRange(Items)
                Me.cmbClientCountry.Items.Clear()
                Me.cmbClientCountry.Items.Add("")
                Me.cmbClientCountry.Items.AddRange(Items)
                If value.Length > 0 Then
                    Me.cmbCountry.SelectedValue = value
                End If
                If values.Length > 0 Then
                    Me.cmbClientCountry.SelectedValue = values
                End If
            End If
            RemoveHandler mCountries.SendError, AddressOf Me.OnSendError
        End Using
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region " Funciones y rpopiedades para articulos de la seccion de detalles."


    ''' <summary>
    ''' Hides both city lookup lists, then focuses the first field of the newly selected tab. Tab 0
    ''' and any other index go to txtName.
    ''' </summary>
    Private Sub tabGeneralities_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabGeneralities.SelectedIndexChanged
        Me.cmbCities.Visible = False
        Me.cmbClientCities.Visible = False
        Select Case Me.tabGeneralities.SelectedIndex
            Case 1
                Me.txtClientName.Focus()
            Case 2
                Me.numPricesArticles.Focus()
            Case 3
                Me.numTotalCost.Focus()
            Case 4
                Me.txtObservation.Focus()
            Case 5
                Me.TreeUserParameters.Focus()
            Case Else
                Me.txtName.Focus()
        End Select

    End Sub


    ''' <summary>
    ''' Skipped while InRead is set. Unlike the main postal code handler, it shows the client city
    ''' list and selects a match without first checking whether the list has any items.
    ''' </summary>
    Private Sub txtClientPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientPostalCode.TextChanged
        If Me.InRead Then Exit Sub
        Me.cmbClientCities.Visible = True
        Me.cmbClientCities.SelectedIndex = Me.cmbClientCities.IndexOfCodeStartWith(txtClientPostalCode.Text)
    End Sub

#End Region


End Class
