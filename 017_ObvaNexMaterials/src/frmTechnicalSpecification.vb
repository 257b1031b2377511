''' <summary>
''' Properties of a technical specification of the catalogue (Parent.TechnicalSpecifications); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmTechnicalSpecification
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder)
        InitializeComponent()
        Table = Parent.TechnicalSpecifications
        txtCodeField = txtCode
        Bind(txtReference, ckReference, "Reference")
        Bind(txtTitle, ckTitle, "Title")
        Bind(txtDescription, ckDescription, "Description")
        Bind(chkHidden, ckHidden, "Hidden")
        Bind(chkHiddenCode, ckHiddenCode, "HiddenCode")
    End Sub

End Class
