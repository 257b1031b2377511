''' <summary>
''' Preview of the selected article of the catalogue.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewArticle
    Inherits PreviewMaterials

    Sub New(ByRef Materials As Materials_Class)
        ' Read fetches each name by late-bound CallByName, so a misspelt name throws and the pane
        ' keeps only the lines read before it.
        MyBase.New(Materials, "Reference", "Title", "Unit", "Price_Purchase", "Price_Unit", "Price_UnitTTC", "Description")
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return If(mMaterials.Articles Is Nothing, Nothing, mMaterials.Articles(Code))
    End Function

End Class
