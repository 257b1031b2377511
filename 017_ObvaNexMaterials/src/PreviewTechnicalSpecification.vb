''' <summary>
''' Preview of the selected technical specification of the catalogue.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewTechnicalSpecification
    Inherits PreviewMaterials

    Sub New(ByRef Materials As Materials_Class)
        MyBase.New(Materials, "Reference", "Title", "Description")
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return If(mMaterials.TechnicalSpecifications Is Nothing, Nothing, mMaterials.TechnicalSpecifications(Code))
    End Function

End Class
