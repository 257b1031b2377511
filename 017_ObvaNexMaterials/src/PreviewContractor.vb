''' <summary>
''' Preview of the selected contractor of the catalogue.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewContractor
    Inherits PreviewMaterials

    Sub New(ByRef Materials As Materials_Class)
        MyBase.New(Materials, "Society", "Address", "PostalCode", "City", "Country", "Phone", "Mobile", "Fax", "Email", "WebSite", "Observation")
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        ' A catalogue without contractors yields Nothing here, so Read leaves the text box empty
        ' instead of sending an error to the log.
        Return If(mMaterials.Contractors Is Nothing, Nothing, mMaterials.Contractors(Code))
    End Function

End Class
