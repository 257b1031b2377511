''' <summary>
''' Properties of a building contract of the catalogue (Parent.BuildingContract); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmBuildingContract
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder, "Building contract")
        Table = Parent.BuildingContract
        AddField("Title", "Title", FieldKind.Text)
        AddField("Description", "Description", FieldKind.Lines)
        AddField("Hidden", "Hidden", FieldKind.Check)
        AddField("HiddenCode", "Hidden code", FieldKind.Check)
        AddField("HiddenPrice", "Hidden price", FieldKind.Check)
        AddField("HiddenQty", "Hidden quantity", FieldKind.Check)
    End Sub

End Class
