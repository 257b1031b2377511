''' <summary>
''' Common part of the catalogue's property dialogs (frmWork, frmArticle, frmContractor, …). Each
''' field control is bound to the property of the element that has the same name as the column of
''' its table, with a check box beside it that is shown when several rows are edited or searched
''' at once. OK applies the dialog to the table as its mode asks: Create adds the element, Modify
''' writes the fields (to every selected row when the dialog was opened on the selection), and
''' Selection or Deselection selects or unselects the rows whose checked fields hold the values
''' shown.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmPropertyMaterials
    Inherits ObvaNex.Library.frmIProperty

    ''' <summary>How a field is shown: a line of text, several lines, a check box or a number.</summary>
    Protected Enum FieldKind
        Text
        Lines
        Check
        Number
        [Integer]
    End Enum

    Private Class Field
        Public Control As Control
        Public Check As CheckBox
        Public Name As String
    End Class

    Private Fields As New List(Of Field)
    ''' <summary>The catalogue table of the elements shown (Parent.Works, Parent.Articles, …).</summary>
    Protected Table As Object
    ''' <summary>The code of the element; the tables read the code typed here.</summary>
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    ''' <summary>False where the table makes its codes itself (dimensions, units, VAT rates).</summary>
    Protected CodeEditable As Boolean = True
    ''' <summary>Top of the next field.</summary>
    Private NextTop As Integer = 12

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean, ByVal Title As String)
        MyBase.New(Parent, Mode, IsFolder)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Text = Title
        txtCode = CType(AddControl("Code", "Code", New TextBox, 20), TextBox)
    End Sub

    Public Shadows ReadOnly Property ParentClass() As Materials_Class
        Get
            Return CType(MyBase.ParentClass, Materials_Class)
        End Get
    End Property

    ''' <summary>
    ''' Adds, under the fields before it, the field of the property (and column) Name of the
    ''' element, with its label and the check box used for several rows.
    ''' </summary>
    Protected Sub AddField(ByVal Name As String, ByVal Label As String, ByVal Kind As FieldKind)
        Dim Control As Control
        Select Case Kind
            Case FieldKind.Check : Control = New CheckBox With {.Text = Label}
            Case FieldKind.Number : Control = New NumericUpDown With {.DecimalPlaces = 2, .Minimum = -999999999, .Maximum = 999999999}
            Case FieldKind.Integer : Control = New NumericUpDown With {.Minimum = 0, .Maximum = 99999}
            Case Else : Control = New TextBox With {.Multiline = (Kind = FieldKind.Lines)}
        End Select
        Dim Check As New CheckBox With {.Name = "ck" & Name, .AutoSize = True, .Visible = False, .Location = New Point(390, NextTop + 3)}
        Controls.Add(Check)
        AddControl(Name, If(Kind = FieldKind.Check, "", Label), Control, If(Kind = FieldKind.Lines, 60, 20))
        Fields.Add(New Field With {.Control = Control, .Check = Check, .Name = Name})
    End Sub

    Private Function AddControl(ByVal Name As String, ByVal Label As String, ByVal Control As Control, ByVal Height As Integer) As Control
        If Label.Length > 0 Then Controls.Add(New Label With {.Name = "lbl" & Name, .Text = Label, .AutoSize = True, .Location = New Point(8, NextTop + 3)})
        Control.Name = "fld" & Name
        Control.Location = New Point(130, NextTop)
        Control.Size = New Size(250, Height)
        Controls.Add(Control)
        NextTop += Height + 6
        ClientSize = New Size(420, NextTop + 60)
        ' The choice for several rows goes under the fields, beside the buttons.
        gbOption.Location = New Point(8, ClientSize.Height - 4 - gbOption.Height)
        Return Control
    End Function

    ''' <summary>
    ''' Opens the dialog on one element only.
    ''' </summary>
    Public Overloads Sub SetValues(ByVal Element As Object)
        SetValues(Element, False)
    End Sub

    Protected Overrides Sub SetValues()
        txtCode.Text = CStr(mElement.Code)
        ' The code is typed only when one existing element is modified.
        txtCode.ReadOnly = Not (CodeEditable AndAlso Mode = enMode.Modify AndAlso Not mInSelection)
        For Each F As Field In Fields
            SetControlValue(F.Control, CallByName(mElement, F.Name, CallType.Get))
        Next
        MyBase.SetValues()
    End Sub

    Public Overrides Sub SetCheckedBoxShow()
        For Each F As Field In Fields
            F.Check.Visible = True
        Next
    End Sub

    Public Overrides Sub SetCheckedBoxHide()
        For Each F As Field In Fields
            F.Check.Visible = False
            F.Check.Checked = False
        Next
    End Sub

    Protected Overrides Function GetCodeDelimitation() As String
        Return Table.CodeDelimitation
    End Function

    Private Shared Sub SetControlValue(ByVal Control As Control, ByVal Value As Object)
        If TypeOf Control Is CheckBox Then
            CType(Control, CheckBox).Checked = CBool(Value)
        ElseIf TypeOf Control Is NumericUpDown Then
            CType(Control, NumericUpDown).Value = CDec(Value)
        Else
            Control.Text = CStr(Value)
        End If
    End Sub

    Private Shared Function GetControlValue(ByVal Control As Control) As Object
        If TypeOf Control Is CheckBox Then Return CType(Control, CheckBox).Checked
        If TypeOf Control Is NumericUpDown Then Return CDbl(CType(Control, NumericUpDown).Value)
        Return Control.Text
    End Function

    ''' <summary>
    ''' Writes the fields into Element; with OnlyChecked, only the fields whose box is checked.
    ''' </summary>
    Private Sub WriteFields(ByVal Element As Object, ByVal OnlyChecked As Boolean)
        For Each F As Field In Fields
            If Not OnlyChecked OrElse F.Check.Checked Then CallByName(Element, F.Name, CallType.Let, GetControlValue(F.Control))
        Next
    End Sub

    ''' <summary>
    ''' Adds the new element to its table. Dimensions and units override this.
    ''' </summary>
    Protected Overridable Sub AddElement()
        Table.Add(mElement)
    End Sub

    ''' <summary>
    ''' The element of the table under Code. Units override this.
    ''' </summary>
    Protected Overridable Function GetItem(ByVal Code As String) As Object
        Return Table(Code)
    End Function

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOK.Click
        Try
            Select Case Mode
                Case enMode.Create
                    WriteFields(mElement, False)
                    AddElement()
                Case enMode.Modify, enMode.MultiModif
                    If mInSelection Then
                        For Each Code As String In SelectedCodes(Table.Selections.Keys)
                            Dim Item As Object = GetItem(Code)
                            If Item IsNot Nothing Then
                                WriteFields(Item, True)
                                Item.Dispose()
                            End If
                        Next
                    Else
                        WriteFields(mElement, False)
                        If txtCode.Text <> CStr(mElement.Code) Then Table.ChangeCode(CStr(mElement.Code), txtCode.Text)
                    End If
                Case enMode.Selection, enMode.Deselection
                    Dim Codes As List(Of String)
                    Using Filters As New FiltersDefinition(Table.GetColumns())
                        For Each F As Field In Fields
                            If F.Check.Checked Then Filters.Add(FilterCondition.And, F.Name, FilterOperator.Equal, GetControlValue(F.Control))
                        Next
                        Codes = SelectedCodes(Table.GetKeys(Filters))
                    End Using
                    For Each Code As String In Codes
                        If Mode = enMode.Selection Then Table.Selections.Add(Code) Else Table.Selections.Remove(Code)
                    Next
            End Select
        Catch ex As Exception
            ' The dialog stays open on the values that could not be applied.
            DialogResult = DialogResult.None
            GeneralsMat.SendMessageBox(ParentClass, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the codes that the option "all / elements only / folders only" allows.
    ''' </summary>
    Private Function SelectedCodes(ByVal Codes As String()) As List(Of String)
        Dim Result As New List(Of String)
        If Codes IsNot Nothing Then Result.AddRange(Codes)
        Selection_ApplyOption(Table.Keys, Result)
        Return Result
    End Function

End Class
