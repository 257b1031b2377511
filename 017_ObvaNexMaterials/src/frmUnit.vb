''' <summary>
''' Properties of a unit of the catalogue (Parent.Dimensions); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmUnit
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, Optional ByVal IsFolder As Boolean = False)
        MyBase.New(Parent, Mode, IsFolder)
        InitializeComponent()
        Table = Parent.Dimensions
        txtCodeField = txtCode
        CodeEditable = False
        Bind(txtTitle, ckTitle, "Title")
        Bind(txtUnit, ckUnit, "Unit")
        Bind(numFactor, ckFactor, "Factor")
        Bind(numArround, ckArround, "Arround")
        Bind(chkHidden, ckHidden, "Hidden")
    End Sub

    Protected Overrides Sub AddElement()
        Table.sData.Add(mElement.Code, mElement.GetRow)
        Table.Refresh()
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return Table.Units(Code)
    End Function

End Class
