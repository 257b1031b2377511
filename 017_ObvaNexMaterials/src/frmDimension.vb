''' <summary>
''' Properties of a dimension of the catalogue (Parent.Dimensions); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmDimension
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, Optional ByVal IsFolder As Boolean = False)
        MyBase.New(Parent, Mode, IsFolder, "Dimension")
        Table = Parent.Dimensions
        CodeEditable = False
        AddField("Title", "Title", FieldKind.Text)
        AddField("Arround", "Rounding", FieldKind.[Integer])
        AddField("Hidden", "Hidden", FieldKind.Check)
    End Sub

    ''' <summary>
    ''' A new dimension keeps the code and the placeholder unit it was made with.
    ''' </summary>
    Protected Overrides Sub AddElement()
        CType(Table, DimensionsDefinition).sData.Add(mElement.Code, mElement.GetRow)
        Table.Refresh()
    End Sub

End Class
