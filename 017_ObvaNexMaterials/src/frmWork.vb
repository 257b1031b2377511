''' <summary>
''' Properties of a work of the catalogue (Parent.Works); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmWork
    Inherits frmPropertyMaterials

    ''' <summary>
    ''' Each AddField places its control under the one before, so this order is the display order.
    ''' Each name must match a property of the Works element, which CallByName reads and writes, and
    ''' a column used by the Selection filter.
    ''' </summary>
    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder, "Work")
        Table = Parent.Works
        AddField("Reference", "Reference", FieldKind.Text)
        AddField("Title", "Title", FieldKind.Text)
        AddField("Description", "Description", FieldKind.Lines)
        AddField("Unit", "Unit", FieldKind.Text)
        ' Number fields take two decimals within ±999999999. If SetControlValue assigns a stored
        ' value outside that range, NumericUpDown throws.
        AddField("Price_Purchase", "Purchase price", FieldKind.Number)
        AddField("Price_RateFG", "Overheads rate", FieldKind.Number)
        AddField("Price_RateBen", "Profit rate", FieldKind.Number)
        AddField("Price_CodeVAT", "VAT code", FieldKind.[Integer])
        AddField("Hidden", "Hidden", FieldKind.Check)
        AddField("HiddenCode", "Hidden code", FieldKind.Check)
        AddField("HiddenPrice", "Hidden price", FieldKind.Check)
        AddField("HiddenQty", "Hidden quantity", FieldKind.Check)
    End Sub

End Class
