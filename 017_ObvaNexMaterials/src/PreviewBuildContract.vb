''' <summary>
''' Preview of the selected line of the catalogue's building contract.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewBuildContract
    Inherits PreviewMaterials

    Sub New(ByRef Materials As Materials_Class)
        MyBase.New(Materials, "Title", "Description")
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return If(mMaterials.BuildingContract Is Nothing, Nothing, mMaterials.BuildingContract(Code))
    End Function

End Class
