''' <summary>
''' Property dialog of one element of the sale estimate (a quantity, a location, an article, …):
''' its code and the fields the dialog shows, each read and written through the element's property
''' of the same name, so the element's own rules (undo, totals) apply. In Create mode the element
''' given to SetValues is added to its collection on OK; in Modify mode it is updated and renamed;
''' with several rows selected, the fields ticked are written to each selected row; in the
''' selection modes the rows whose ticked fields hold the values shown (text may use * and ?) are
''' selected or unselected.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class frmElementProperty
    Inherits frmIProperty

    ''' <summary>
    ''' txtCode is the first row of tlpFields, added by the constructor, and its tick box is always
    ''' hidden.
    ''' </summary>
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Three columns per row: the hidden tick box, the field's label, and the editor.
    ''' </summary>
    Friend WithEvents tlpFields As System.Windows.Forms.TableLayoutPanel

    ''' <summary>
    ''' Property names of the element, in the order the subclass gives them; each is read and
    ''' written late-bound by CallByName, so every name must be a readable and writable property of
    ''' the element.
    ''' </summary>
    Private mFields As String()
    ''' <summary>
    ''' Tick boxes keyed by field name, including "Code"; they are shown only in the selection and
    ''' multi-row modes.
    ''' </summary>
    Private mChecks As New Dictionary(Of String, CheckBox)
    ''' <summary>
    ''' Editors keyed by field name; apart from Code they are created on the first SetValues,
    ''' because the kind of editor depends on the value the element returns.
    ''' </summary>
    Private mEditors As New Dictionary(Of String, Control)

    ''' <summary>
    ''' Only the Code row is built here; the rows for Fields wait for SetValues, since mElement is
    ''' needed to pick their editors.
    ''' </summary>
    Protected Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean, ByVal Title As String, ByVal ParamArray Fields() As String)
        MyBase.New(Sale, Mode, IsFolder)
        mFields = Fields
        SuspendLayout()
        tlpFields = New System.Windows.Forms.TableLayoutPanel With {.Name = "tlpFields", .Location = New Point(8, 8), .AutoSize = True, .ColumnCount = 3}
        txtCode = New System.Windows.Forms.TextBox With {.Name = "txtCode", .Width = 250}
        AddField("Code", txtCode)
        Controls.Add(tlpFields)
        Name = Me.GetType.Name
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The sale estimate the element belongs to.
    ''' </summary>
    Protected ReadOnly Property Sale() As SaleEstimates_Class
        Get
            ' ParentClass comes from the base dialog and is cast, so it must hold a
            ' SaleEstimates_Class.
            Return CType(ParentClass, SaleEstimates_Class)
        End Get
    End Property

    ''' <summary>
    ''' The collection of the element (Keys, Item, Selections, CodeDelimitation, ChangeCode).
    ''' </summary>
    Protected MustOverride ReadOnly Property Elements() As Object

    ''' <summary>
    ''' Adds the element given to SetValues (Create mode) to its collection.
    ''' </summary>
    Protected MustOverride Sub AddElement()

    Protected Overrides Function GetCodeDelimitation() As String
        ' Elements is typed Object, so this call and the other member calls on Elements are
        ' resolved late, at run time.
        Return Elements.CodeDelimitation
    End Function

    ''' <summary>
    ''' The row index is RowCount before the increment, so rows fill downwards; Dictionary.Add
    ''' throws if a field name is added twice, so a field listed twice, or named "Code", fails.
    ''' </summary>
    Private Sub AddField(ByVal Field As String, ByVal Editor As Control)
        Dim Check As New CheckBox With {.Name = "chk" & Field, .AutoSize = True, .Visible = False}
        tlpFields.Controls.Add(Check, 0, tlpFields.RowCount)
        tlpFields.Controls.Add(New Label With {.Name = "lbl" & Field, .Text = Field, .AutoSize = True, .Anchor = AnchorStyles.Left}, 1, tlpFields.RowCount)
        tlpFields.Controls.Add(Editor, 2, tlpFields.RowCount)
        tlpFields.RowCount += 1
        mChecks.Add(Field, Check)
        mEditors.Add(Field, Editor)
    End Sub

    ''' <summary>
    ''' Shows the element: a check box for a yes/no field, a rich text for a description, a text
    ''' box for any other value.
    ''' </summary>
    Protected Overrides Sub SetValues()
        txtCode.Text = mElement.Code
        For Each Field As String In mFields
            Dim Value As Object = CallByName(mElement, Field, CallType.Get)
            ' Editors are built only once, so a later SetValues reuses them and only refreshes
            ' their contents.
            If Not mEditors.ContainsKey(Field) Then
                If TypeOf Value Is Boolean Then
                    AddField(Field, New CheckBox With {.Name = "chkValue" & Field, .AutoSize = True})
                ElseIf TypeOf Value Is String() Then
                    ' A string array gets a multiline text box whose Tag is set; GetValue relies
                    ' on that Tag to return Lines instead of Text.
                    AddField(Field, New TextBox With {.Name = "txt" & Field, .Size = New Size(250, 60), .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Tag = GetType(String())})
                ElseIf Field = "Description" OrElse Field = "Observation" Then
                    AddField(Field, New RichTextBox With {.Name = "rtf" & Field, .Size = New Size(250, 60)})
                Else
                    AddField(Field, New TextBox With {.Name = "txt" & Field, .Width = 250})
                End If
            End If
            Dim Editor As Control = mEditors(Field)
            If TypeOf Editor Is CheckBox Then
                CType(Editor, CheckBox).Checked = CBool(Value)
            ElseIf TypeOf Value Is String() Then
                CType(Editor, TextBox).Lines = CType(Value, String())
            ElseIf TypeOf Editor Is RichTextBox AndAlso CStr(Value).StartsWith("{\rtf") Then
                CType(Editor, RichTextBox).Rtf = CStr(Value)
            Else
                Editor.Text = CStr(Value)
            End If
        Next
        ' Width is at least 384, with 100 pixels left below for the buttons, e.g. a 300×200 panel
        ' gives a 384×300 client area.
        ClientSize = New Size(Math.Max(384, tlpFields.PreferredSize.Width + 16), tlpFields.PreferredSize.Height + 100)
        ' Codes are typed only for one new or edited element.
        txtCode.Enabled = Not mInSelection AndAlso (Mode = enMode.Create OrElse Mode = enMode.Modify)
        ' The base SetValues runs last, after every editor exists and holds its value.
        MyBase.SetValues()
    End Sub

    ''' <summary>
    ''' Each tick box starts unchecked, so nothing is written or matched until the user ticks it;
    ''' Code is never ticked because selections neither match nor write codes.
    ''' </summary>
    Public Overrides Sub SetCheckedBoxShow()
        For Each Check As CheckBox In mChecks.Values
            Check.Visible = True
            Check.Checked = False
        Next
        mChecks("Code").Visible = False
    End Sub

    Public Overrides Sub SetCheckedBoxHide()
        For Each Check As CheckBox In mChecks.Values
            Check.Visible = False
            Check.Checked = False
        Next
    End Sub

    ''' <summary>
    ''' Editor kind decides the value type: CheckBox gives Boolean, RichTextBox gives its RTF, a
    ''' tagged TextBox gives its Lines, and any other editor gives its Text as a string for the
    ''' property to convert.
    ''' </summary>
    Private Function GetValue(ByVal Field As String) As Object
        Dim Editor As Control = mEditors(Field)
        If TypeOf Editor Is CheckBox Then Return CType(Editor, CheckBox).Checked
        If TypeOf Editor Is RichTextBox Then Return CType(Editor, RichTextBox).Rtf
        If Editor.Tag IsNot Nothing Then Return CType(Editor, TextBox).Lines
        Return Editor.Text
    End Function

    ''' <summary>
    ''' Writes the fields to Element: every field for one element, the fields ticked for a selection.
    ''' </summary>
    Private Sub WriteTo(ByVal Element As Object, ByVal OnlyTicked As Boolean)
        For Each Field As String In mFields
            If OnlyTicked AndAlso Not mChecks(Field).Checked Then Continue For
            Dim Value As Object = GetValue(Field)
            ' The property is set only when the new value differs from the current one, so fields
            ' left unchanged do not go through the element's setter.
            If Not Value.Equals(CallByName(Element, Field, CallType.Get)) Then CallByName(Element, Field, CallType.Let, Value)
        Next
    End Sub

    ''' <summary>
    ''' Whether the element holds, in each ticked field, the value shown.
    ''' </summary>
    Private Function Matches(ByVal Element As Object) As Boolean
        ' Unticked fields are skipped, so with no box ticked every element matches.
        For Each Field As String In mFields
            If Not mChecks(Field).Checked Then Continue For
            Dim Value As Object = CallByName(Element, Field, CallType.Get)
            If TypeOf Value Is Boolean Then
                If CBool(Value) <> CBool(GetValue(Field)) Then Return False
            ElseIf TypeOf Value Is String() Then
                ' The lines are joined with CRLF and compared upper-cased with Like, so * and ?
                ' act as wildcards, e.g. "*STEEL*" matches "Steel beam".
                If Join(CType(Value, String()), vbCrLf).ToUpper Like mEditors(Field).Text.ToUpper = False Then Return False
            ElseIf Not CStr(Value).ToUpper Like CStr(mEditors(Field).Text).ToUpper Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub frmElementProperty_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Any result other than OK closes the dialog without writing anything.
        If DialogResult <> DialogResult.OK Then Exit Sub
        Try
            Select Case Mode
                Case enMode.Create
                    ' The typed code is written straight into the row before the other fields, so
                    ' the element reaches its collection under that code.
                    If txtCode.Text <> mElement.Code Then mElement.GetRow.Item("Code") = txtCode.Text
                    WriteTo(mElement, False)
                    ' The undo group is opened before AddElement; in Modify it is opened before
                    ' any field is written.
                    Sale.Undo.AddGroupe(GeneralsMat.Translator.Translate(Translation.Undo.adding))
                    AddElement()
                Case enMode.Modify
                    Sale.Undo.AddGroupe(GeneralsMat.Translator.Translate(Translation.Undo.editing))
                    If mInSelection Then
                        ' Only the ticked fields are written to each selected row, and codes are
                        ' not changed.
                        For Each Code As String In GetSelectedCodes()
                            WriteTo(Elements.Item(Code), True)
                        Next
                    Else
                        WriteTo(mElement, False)
                        ' The rename comes after the fields are written and uses the element's
                        ' current code as the old one.
                        If txtCode.Text <> mElement.Code Then Elements.ChangeCode(mElement.Code, txtCode.Text)
                    End If
                Case enMode.Selection, enMode.Deselection
                    Dim Codes As New List(Of String)
                    Dim AllKeys As String() = Elements.Keys
                    ' When there are no keys, Codes stays empty and Selection_ApplyOption gets
                    ' Nothing as the key list.
                    If AllKeys IsNot Nothing Then
                        For Each Code As String In AllKeys
                            If Matches(Elements.Item(Code)) Then Codes.Add(Code)
                        Next
                    End If
                    ' Selection_ApplyOption narrows Codes to elements only or folders only, as the
                    ' options ask.
                    Selection_ApplyOption(AllKeys, Codes)
                    For Each Code As String In Codes
                        If Mode = enMode.Selection Then Elements.Selections.Add(Code) Else Elements.Selections.Remove(Code)
                    Next
            End Select
        Catch ex As Exception
            ' The message is shown and the close is cancelled, so the dialog stays open with its
            ' values.
            SendMessageBox(Sale, MsgBoxStyle.Exclamation, ex)
            e.Cancel = True
        End Try
    End Sub

    ''' <summary>
    ''' The selected codes, kept to elements only or folders only as the options ask.
    ''' </summary>
    Private Function GetSelectedCodes() As List(Of String)
        ' A copy of the selection keys is made, so narrowing it leaves Selections itself
        ' unchanged.
        Dim Codes As New List(Of String)(CType(Elements.Selections.Keys, String()))
        Selection_ApplyOption(Elements.Keys, Codes)
        Return Codes
    End Function
End Class

''' <summary>
''' Each subclass passes its title and field names, which must match the element's property names,
''' and names the collection that Elements and AddElement use.
''' </summary>
Friend Class frmQuantity
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Quantity", "Reference", "Unit", "Formula", "Calculate", "Hidden", "HiddenCode")
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.Quantitative
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.Quantitative.Add(CType(mElement, QuantityDefinition))
    End Sub
End Class

Friend Class frmLocation
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Location", "Description", "Hidden")
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.Locations
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.Locations.Add(CType(mElement, LocationDefinition))
    End Sub
End Class

Friend Class frmArticle
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Article", "Title", "Reference", "CodeLibrary", "Unit", "Price_Purchase", "Quantity_Multiple", "Description", "Hidden", "HiddenCode", "HiddenPrice", "HiddenQty")
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.Articles
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.Articles.Add(CType(mElement, ArticleDefinition))
    End Sub
End Class

Friend Class frmBuildingContract
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Building contract", "Title", "Description", "Weighting", "Reserved", "Hidden", "HiddenCode", "HiddenPrice", "HiddenQty")
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.BuildingContract
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.BuildingContract.Add(CType(mElement, BuildingContract_Line))
    End Sub
End Class

Friend Class frmTechnicalSpecification
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Technical specification", "Title", "Reference", "Description", "Hidden", "HiddenCode")
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.TechnicalSpecifications
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.TechnicalSpecifications.Add(CType(mElement, TechnicalSpecificationDefinition))
    End Sub
End Class

Friend Class frmContractor
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Contractor", "Society", "Reference", "Address", "PostalCode", "City", "State", "Country", "Phone", "Mobile", "Fax", "Email", "WebSite", "Observation", "Hidden", "HiddenCode")
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.Contractors
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.Contractors.Add(CType(mElement, ContractorDefinition))
    End Sub
End Class

''' <summary>
''' A dimension: its code is made by the table when it is added.
''' </summary>
Friend Class frmDimension
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode)
        MyBase.New(Sale, Mode, False, "Dimension", "Title", "Arround", "Hidden")
        ' The code is read-only because the table makes it when the dimension is added.
        txtCode.ReadOnly = True
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.Dimensions
        End Get
    End Property
    Protected Overrides Sub AddElement()
        ' A new dimension is made from the title; mElement itself is not added, and only Arround
        ' and Hidden are copied onto the new one.
        Dim NewDimension As DimensionDefinition = Sale.Dimensions.Add(CStr(CallByName(mElement, "Title", CallType.Get)))
        NewDimension.Arround = CallByName(mElement, "Arround", CallType.Get)
        NewDimension.Hidden = CallByName(mElement, "Hidden", CallType.Get)
    End Sub
End Class

''' <summary>
''' A unit of a dimension: its code is the dimension's code, the delimitation and a part the table
''' makes when it is added.
''' </summary>
Friend Class frmUnit
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode)
        MyBase.New(Sale, Mode, False, "Unit", "Title", "Unit", "Factor", "Arround", "Hidden")
        txtCode.ReadOnly = True
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.Dimensions
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Dim Unit As UnitDefinition = CType(mElement, UnitDefinition)
        ' The parent dimension's code is the unit code up to its last delimitation, e.g. "D1.2"
        ' with "." gives "D1"; with no delimitation, Substring gets -1 and throws, which the
        ' closing handler reports before keeping the dialog open.
        Dim NewUnit As UnitDefinition = Sale.Dimensions.Add(Sale.Dimensions(Unit.Code.Substring(0, Unit.Code.LastIndexOf(Sale.Dimensions.CodeDelimitation))), Unit.Title, Unit.Unit)
        NewUnit.Factor = Unit.Factor
        NewUnit.Arround = Unit.Arround
        NewUnit.Hidden = Unit.Hidden
    End Sub
End Class

''' <summary>
''' A VAT rate, whose code is the rate's number.
''' </summary>
Public Class frmVAT
    Inherits frmElementProperty
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode)
        MyBase.New(Sale, Mode, False, "VAT", "Rate")
        ' A rate's code can be typed only when it is created.
        txtCode.ReadOnly = (Mode <> enMode.Create)
    End Sub
    Protected Overrides ReadOnly Property Elements() As Object
        Get
            Return Sale.VATs
        End Get
    End Property
    Protected Overrides Sub AddElement()
        Sale.VATs.Add(CType(mElement, VATDefinition))
    End Sub
End Class
