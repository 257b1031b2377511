''' <summary>
''' Properties of a building contract of the catalogue (Parent.BuildingContract); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmBuildingContract
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder)
        InitializeComponent()
        Table = Parent.BuildingContract
        txtCodeField = txtCode
        Bind(txtTitle, ckTitle, "Title")
        Bind(txtDescription, ckDescription, "Description")
        Bind(chkHidden, ckHidden, "Hidden")
        Bind(chkHiddenCode, ckHiddenCode, "HiddenCode")
        Bind(chkHiddenPrice, ckHiddenPrice, "HiddenPrice")
        Bind(chkHiddenQty, ckHiddenQty, "HiddenQty")
    End Sub

End Class
