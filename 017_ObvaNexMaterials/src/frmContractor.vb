''' <summary>
''' Properties of a contractor of the catalogue (Parent.Contractors); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmContractor
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder)
        InitializeComponent()
        Table = Parent.Contractors
        txtCodeField = txtCode
        Bind(txtReference, ckReference, "Reference")
        Bind(txtSociety, ckSociety, "Society")
        Bind(txtAddress, ckAddress, "Address")
        Bind(txtPostalCode, ckPostalCode, "PostalCode")
        Bind(txtCity, ckCity, "City")
        Bind(txtCountry, ckCountry, "Country")
        Bind(txtPhone, ckPhone, "Phone")
        Bind(txtMobile, ckMobile, "Mobile")
        Bind(txtFax, ckFax, "Fax")
        Bind(txtEmail, ckEmail, "Email")
        Bind(txtWebSite, ckWebSite, "WebSite")
        Bind(txtObservation, ckObservation, "Observation")
        Bind(chkHidden, ckHidden, "Hidden")
        Bind(chkHiddenCode, ckHiddenCode, "HiddenCode")
    End Sub

End Class
