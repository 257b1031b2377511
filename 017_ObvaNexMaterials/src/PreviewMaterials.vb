''' <summary>
''' Common part of the catalogue's preview panes (PreviewWork, PreviewArticle, …): the values of
''' the element whose code the collector view shows, one line a property, read-only.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class PreviewMaterials
    Inherits ObvaNex.Library.ControlToPreview

    Friend WithEvents txtValues As System.Windows.Forms.TextBox
    Protected mMaterials As Materials_Class
    Private mNames As String()

    ''' <summary>
    ''' Names are the properties of the element shown, in their order.
    ''' </summary>
    Protected Sub New(ByRef Materials As Materials_Class, ByVal ParamArray Names() As String)
        mMaterials = Materials
        mNames = Names
        txtValues = New System.Windows.Forms.TextBox With {.Multiline = True, .ReadOnly = True, .BackColor = Color.White, _
            .BorderStyle = BorderStyle.None, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .Name = "txtValues"}
        BackColor = Color.White
        Controls.Add(txtValues)
    End Sub

    ''' <summary>The element under Code, or Nothing.</summary>
    Protected MustOverride Function GetItem(ByVal Code As String) As Object

    ''' <summary>Lines added after the values (the links of a work).</summary>
    Protected Overridable Sub AddLines(ByVal Item As Object, ByVal Lines As List(Of String))
    End Sub

    Protected Overrides Sub Read()
        Dim Lines As New List(Of String)
        ' Lookup errors go to the catalogue's log; the pane then stays empty.
        Try
            Dim Item As Object = Nothing
            If mMaterials IsNot Nothing AndAlso Len(Me.Code) > 0 Then Item = GetItem(Me.Code)
            If Item IsNot Nothing Then
                For Each Name As String In mNames
                    Lines.Add(Name & " : " & CStr(CallByName(Item, Name, CallType.Get)))
                Next
                AddLines(Item, Lines)
                Item.Dispose()
            End If
        Catch ex As Exception
            mMaterials.SendError(ex)
        End Try
        txtValues.Lines = Lines.ToArray
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        mMaterials = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class
