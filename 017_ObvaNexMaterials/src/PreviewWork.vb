''' <summary>
''' Preview of the selected work of the catalogue, with the works and articles it is made of. A
''' double click on one of them asks the window to open it (ModifyWork, ModifyArticle); when the
''' window reports it changed, the preview is read again.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class PreviewWork
    Inherits PreviewMaterials

    Public Event ModifyArticle(ByVal Code As String, ByRef IsUpdated As Boolean)
    Public Event ModifyWork(ByVal Code As String, ByRef IsUpdated As Boolean)

    Friend WithEvents lstLinks As System.Windows.Forms.ListBox
    ''' <summary>For each line of lstLinks, True for a work and False for an article.</summary>
    Private mLinkIsWork As New List(Of Boolean)
    Private mLinkCodes As New List(Of String)

    Sub New(ByRef Materials As Materials_Class)
        MyBase.New(Materials, "Reference", "Title", "Unit", "Price_Purchase", "Price_Unit", "Price_UnitTTC", "Description")
        lstLinks = New System.Windows.Forms.ListBox With {.Dock = DockStyle.Bottom, .Height = 100, .Name = "lstLinks"}
        Controls.Add(lstLinks)
    End Sub

    Protected Overrides Function GetItem(ByVal Code As String) As Object
        Return If(mMaterials.Works Is Nothing, Nothing, mMaterials.Works(Code))
    End Function

    Protected Overrides Sub AddLines(ByVal Item As Object, ByVal Lines As List(Of String))
        lstLinks.Items.Clear() : mLinkIsWork.Clear() : mLinkCodes.Clear()
        Dim Work As WorkDefinition = CType(Item, WorkDefinition)
        If Work.WorksLink IsNot Nothing AndAlso Work.WorksLink.Keys IsNot Nothing Then
            For Each Code As String In Work.WorksLink.Keys
                AddLink(Code, True, mMaterials.Works.GetStringValue(Code, "Title"))
            Next
        End If
        If Work.ArticlesLink IsNot Nothing AndAlso Work.ArticlesLink.Keys IsNot Nothing AndAlso mMaterials.Articles IsNot Nothing Then
            For Each Code As String In Work.ArticlesLink.Keys
                AddLink(Code, False, mMaterials.Articles.GetStringValue(Code, "Title"))
            Next
        End If
    End Sub

    Private Sub AddLink(ByVal Code As String, ByVal IsWork As Boolean, ByVal Title As String)
        mLinkCodes.Add(Code)
        mLinkIsWork.Add(IsWork)
        lstLinks.Items.Add(Code & "  " & Title)
    End Sub

    Private Sub lstLinks_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstLinks.DoubleClick
        Dim i As Integer = lstLinks.SelectedIndex
        If i < 0 Then Return
        Dim IsUpdated As Boolean = False
        If mLinkIsWork(i) Then
            RaiseEvent ModifyWork(mLinkCodes(i), IsUpdated)
        Else
            RaiseEvent ModifyArticle(mLinkCodes(i), IsUpdated)
        End If
        If IsUpdated Then Read()
    End Sub

End Class
