''' <summary>
''' Properties of a technical specification of the catalogue (Parent.TechnicalSpecifications); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmTechnicalSpecification
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder, "Technical specification")
        Table = Parent.TechnicalSpecifications
        AddField("Reference", "Reference", FieldKind.Text)
        AddField("Title", "Title", FieldKind.Text)
        AddField("Description", "Description", FieldKind.Lines)
        AddField("Hidden", "Hidden", FieldKind.Check)
        AddField("HiddenCode", "Hidden code", FieldKind.Check)
    End Sub

End Class
