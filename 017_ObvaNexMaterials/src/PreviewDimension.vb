''' <summary>
''' Preview of the selected dimension or unit of the catalogue (a unit's code holds the
''' delimitation of the dimensions).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewDimension
    Inherits PreviewMaterials

    Sub New(ByRef Materials As Materials_Class)
        MyBase.New(Materials, "Title", "Unit", "Factor", "Arround")
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        If mMaterials.Dimensions Is Nothing Then Return Nothing
        If InStr(Code, mMaterials.Dimensions.CodeDelimitation) > 0 Then Return mMaterials.Dimensions.Units(Code)
        Return mMaterials.Dimensions(Code)
    End Function

End Class
