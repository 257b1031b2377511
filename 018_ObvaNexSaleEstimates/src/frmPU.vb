''' <summary>
''' Property dialog of a user parameter of the sale estimate: its code, its value and the limits of
''' its type. mPU is the parameter shown.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class frmPU
    Inherits frmElementProperty

    ''' <summary>
    ''' Each subclass passes its type's title and the names of the fields it shows, in order; the
    ''' base frmElementProperty receives them as one array.
    ''' </summary>
    Protected Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean, ByVal Title As String, ByVal ParamArray Fields() As String)
        MyBase.New(Sale, Mode, IsFolder, Title, Fields)
    End Sub

    Public ReadOnly Property mPU() As IUserParameter
        Get
            ' mElement, held by frmElementProperty, is cast to IUserParameter, and the cast fails
            ' if the element is not a user parameter.
            Return CType(mElement, IUserParameter)
        End Get
    End Property

    Protected Overrides ReadOnly Property Elements() As Object
        Get
            ' The user parameters of the sale estimate are the collection the base class works on.
            Return Sale.UserParameters
        End Get
    End Property

    Protected Overrides Sub AddElement()
        ' Adding puts the element shown, through mPU, into Sale.UserParameters.
        Sale.UserParameters.Add(mPU)
    End Sub
End Class

Friend Class frmPUText
    Inherits frmPU
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        ' A text parameter has a value and a maximum but no minimum or format.
        MyBase.New(Sale, Mode, IsFolder, "Text", "Value", "Maximum")
    End Sub
End Class

Friend Class frmPUYesNo
    Inherits frmPU
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        ' A yes/no parameter has only its value.
        MyBase.New(Sale, Mode, IsFolder, "Yes/No", "Value")
    End Sub
End Class

Friend Class frmPUInteger
    Inherits frmPU
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Integer", "Value", "Minimum", "Maximum", "Format")
    End Sub
End Class

Friend Class frmPUDouble
    Inherits frmPU
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Double", "Value", "Minimum", "Maximum", "Format")
    End Sub
End Class

Friend Class frmPUList
    Inherits frmPU
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        ' A list parameter has the field List besides its value.
        MyBase.New(Sale, Mode, IsFolder, "List", "Value", "List")
    End Sub
End Class

Friend Class frmPUDate
    Inherits frmPU
    Public Sub New(ByVal Sale As SaleEstimates_Class, ByVal Mode As enMode, ByVal IsFolder As Boolean)
        MyBase.New(Sale, Mode, IsFolder, "Date", "Value", "Minimum", "Maximum", "Format")
    End Sub
End Class

''' <summary>
''' Choice of the type of a new user parameter (UserParameters.ShowCreateUserParameter).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmPUTypeSelect
    Inherits frmIOkCancel

    Friend WithEvents cmbType As System.Windows.Forms.ComboBox

    ''' <summary>The types a user parameter can have, in the order of the list.</summary>
    Private Shared ReadOnly Types As TreeViewParameters.FIELD_TYPE() = {TreeViewParameters.FIELD_TYPE.Text, TreeViewParameters.FIELD_TYPE.Bool, TreeViewParameters.FIELD_TYPE.Integer, TreeViewParameters.FIELD_TYPE.Dbl, TreeViewParameters.FIELD_TYPE.List, TreeViewParameters.FIELD_TYPE.Dat}

    Public Sub New()
        MyBase.New()
        SuspendLayout()
        cmbType = New System.Windows.Forms.ComboBox With {.Name = "cmbType", .Location = New Point(8, 12), .Size = New Size(364, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        ' The names follow the order of Types item by item; reordering one without the other makes
        ' TypeValue return the wrong type.
        cmbType.Items.AddRange(New Object() {"Text", "Yes/No", "Integer", "Double", "List", "Date"})
        ' The first entry is selected from the start, so TypeValue never indexes Types with -1.
        cmbType.SelectedIndex = 0
        Controls.Add(cmbType)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmPUTypeSelect"
        Text = "Type"
        ResumeLayout(False)
    End Sub

    Public Property TypeValue() As TreeViewParameters.FIELD_TYPE
        Get
            ' The selected index picks the type directly; for example, index 3, Double, gives
            ' FIELD_TYPE.Dbl.
            Return Types(cmbType.SelectedIndex)
        End Get
        Set(ByVal value As TreeViewParameters.FIELD_TYPE)
            ' A type absent from Types has index -1, which Math.Max turns into 0, selecting Text.
            cmbType.SelectedIndex = Math.Max(0, Array.IndexOf(Types, value))
        End Set
    End Property
End Class
