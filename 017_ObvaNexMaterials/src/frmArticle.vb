''' <summary>
''' Properties of a article of the catalogue (Parent.Articles); see frmPropertyMaterials for what
''' each mode does on OK.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmArticle
    Inherits frmPropertyMaterials

    Public Sub New(ByVal Parent As Materials_Class, ByVal Mode As ObvaNex.Library.frmIProperty.enMode, ByVal IsFolder As Boolean)
        MyBase.New(Parent, Mode, IsFolder)
        InitializeComponent()
        Table = Parent.Articles
        txtCodeField = txtCode
        Bind(txtReference, ckReference, "Reference")
        Bind(txtTitle, ckTitle, "Title")
        Bind(txtDescription, ckDescription, "Description")
        Bind(txtUnit, ckUnit, "Unit")
        Bind(numPrice_Purchase, ckPrice_Purchase, "Price_Purchase")
        Bind(numPrice_RateFG, ckPrice_RateFG, "Price_RateFG")
        Bind(numPrice_RateBen, ckPrice_RateBen, "Price_RateBen")
        Bind(numPrice_CodeVAT, ckPrice_CodeVAT, "Price_CodeVAT")
        Bind(chkLabor, ckLabor, "Labor")
        Bind(chkHidden, ckHidden, "Hidden")
        Bind(chkHiddenCode, ckHiddenCode, "HiddenCode")
        Bind(chkHiddenPrice, ckHiddenPrice, "HiddenPrice")
        Bind(chkHiddenQty, ckHiddenQty, "HiddenQty")
    End Sub

End Class
