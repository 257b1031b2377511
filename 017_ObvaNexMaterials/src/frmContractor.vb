''' <summary>
''' Properties of a contractor of the catalogue (Parent.Contractors); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmContractor
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        ' Table is assigned before any field is added, so each AddField below refers to
        ' Parent.Contractors.
        MyBase.New(Parent, Mode, IsFolder, "Contractor")
        Table = Parent.Contractors
        ' Only the first argument must match a column of the contractors table. The second is the
        ' caption, so for example PostalCode shows as Postal code.
        AddField("Reference", "Reference", FieldKind.Text)
        AddField("Society", "Society", FieldKind.Text)
        AddField("Address", "Address", FieldKind.Lines)
        AddField("PostalCode", "Postal code", FieldKind.Text)
        AddField("City", "City", FieldKind.Text)
        AddField("Country", "Country", FieldKind.Text)
        AddField("Phone", "Phone", FieldKind.Text)
        AddField("Mobile", "Mobile", FieldKind.Text)
        AddField("Fax", "Fax", FieldKind.Text)
        AddField("Email", "Email", FieldKind.Text)
        AddField("WebSite", "Web site", FieldKind.Text)
        AddField("Observation", "Observation", FieldKind.Lines)
        ' Contractors carry only the Hidden and HiddenCode flags. Unlike articles, they have no
        ' price or quantity flags.
        AddField("Hidden", "Hidden", FieldKind.Check)
        AddField("HiddenCode", "Hidden code", FieldKind.Check)
    End Sub

End Class
