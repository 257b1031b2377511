''' <summary>
''' Properties of a unit of the catalogue (Parent.Dimensions); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmUnit
    Inherits frmPropertyMaterials

    ''' <summary>
    ''' Units are kept in Parent.Dimensions, and CodeEditable is False, so base SetValues keeps
    ''' txtCode read-only in every mode.
    ''' </summary>
    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, Optional ByVal IsFolder As Boolean = False)
        MyBase.New(Parent, Mode, IsFolder, "Unit")
        Table = Parent.Dimensions
        CodeEditable = False
        AddField("Title", "Title", FieldKind.Text)
        AddField("Unit", "Unit", FieldKind.Text)
        AddField("Factor", "Factor", FieldKind.Number)
        AddField("Arround", "Rounding", FieldKind.[Integer])
        AddField("Hidden", "Hidden", FieldKind.Check)
    End Sub

    ''' <summary>
    ''' On creation, the element's row is stored in sData under its code instead of going through
    ''' Table.Add, and then the table is refreshed.
    ''' </summary>
    Protected Overrides Sub AddElement()
        CType(Table, DimensionsDefinition).sData.Add(mElement.Code, mElement.GetRow)
        Table.Refresh()
    End Sub

    ''' <summary>
    ''' When several rows are modified, btOK looks up each selected code through Units instead of
    ''' the table's default item.
    ''' </summary>
    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return Table.Units(Code)
    End Function

End Class
