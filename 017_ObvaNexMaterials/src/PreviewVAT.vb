''' <summary>
''' Preview of the selected VAT rate of the catalogue.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewVAT
    Inherits PreviewMaterials

    Sub New(ByRef Materials As Materials_Class)
        MyBase.New(Materials, "Rate")
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return If(mMaterials.VATs Is Nothing, Nothing, mMaterials.VATs(Code))
    End Function

End Class
