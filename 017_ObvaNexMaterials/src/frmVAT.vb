''' <summary>
''' Properties of a VAT rate of the catalogue (Parent.VATs); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmVAT
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, Optional ByVal IsFolder As Boolean = False)
        MyBase.New(Parent, Mode, IsFolder, "VAT")
        Table = Parent.VATs
        CodeEditable = False
        AddField("Rate", "Rate", FieldKind.Number)
    End Sub

End Class
