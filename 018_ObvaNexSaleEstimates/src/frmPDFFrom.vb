' Lets the user choose which form fields of a PDF are shown, listing each parameter of a PDF
' define whose name matches a field title. After construction, Initialize must be called: it opens
' the matching PDF in the pvPDF viewer and adds one checked-list entry per matched parameter. Each
' entry wraps the viewer's PDF object and a field index. Checking an entry shows or hides that
' field and repaints the viewer, and selecting an entry scrolls to the field's page. Menu items
' check or uncheck every entry at once.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Public Class frmPDFFrom
    Inherits frmIOkCancel

    Private mPDFDefine As CreatePDF_Define = Nothing
    Private mSale As SaleEstimates_Class = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Initialize(ByVal Sale As SaleEstimates_Class, ByVal PDFDefine As CreatePDF_Define)

        If PDFDefine Is Nothing Then Throw New ExceptionTranslated(Message.MSG_InvalidParameter, "PDFDefine")
        If PDFDefine.FileName.Length = 0 Then Throw New ExceptionTranslated(Message.MSG_InvalidParameter, "PDFDefine.FileName")

        mSale = Sale
        mPDFDefine = PDFDefine

        ' Replaces the last three characters of the define's file name with "pdf", so "Quote.xml"
        ' becomes "Quote.pdf".
        Dim PDFFile As String = PDFDefine.FileName.Substring(0, PDFDefine.FileName.Length - 3) + "pdf"
        pvPDF.Initialize(PDFFile)

        Dim iPos As Integer
        Dim isVisible As Boolean

        For Each KVP As KeyValuePair(Of String, CreatePDF_Define.Value_Define) In mPDFDefine.Parameters
            ' A position of zero or below counts as not found, so that parameter gets no list
            ' entry.
            iPos = pvPDF.PDF.FindFormFieldByTitle(KVP.Key) : If iPos <= 0 Then Continue For
            isVisible = pvPDF.PDF.GetFormFieldVisible(iPos)
            ' Each entry starts checked only if its field is currently visible.
            lstParameters.Items.Add(New KVPair(pvPDF.PDF, iPos, KVP), isVisible)
        Next

    End Sub

    Private Sub lstParameters_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstParameters.ItemCheck
        Dim KVP As KVPair = DirectCast(lstParameters.Items.Item(e.Index), KVPair)
        If KVP Is Nothing Then Return
        ' ItemCheck fires before the check state changes, so the new state is read from e.NewValue
        ' rather than from the list.
        KVP.Show = e.NewValue = CheckState.Checked
        Me.pvPDF.Invalidate(True)
    End Sub

    Private Sub lstParameters_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstParameters.SelectedIndexChanged
        Dim KVP As KVPair = DirectCast(lstParameters.SelectedItem, KVPair)
        If KVP Is Nothing Then Return
        ' Scrolls the viewer to the page that holds the selected field.
        Me.pvPDF.PagePosition = KVP.GetPage
    End Sub

    Private Sub mnuCloseMenu_Click(sender As Object, e As EventArgs) Handles mnuCloseMenu.Click

    End Sub
    Private Sub mnuSelectAll_Click(sender As Object, e As EventArgs) Handles mnuSelectAll.Click
        For i As Integer = 0 To lstParameters.Items.Count - 1
            ' SetItemChecked raises ItemCheck for each item, so every field's visibility is
            ' updated through that handler.
            lstParameters.SetItemChecked(i, True)
        Next
        Me.pvPDF.Invalidate(True)
    End Sub

    Private Sub mnuDeselectAll_Click(sender As Object, e As EventArgs) Handles mnuDeselectAll.Click
        For i As Integer = 0 To lstParameters.Items.Count - 1
            lstParameters.SetItemChecked(i, False)
        Next
        Me.pvPDF.Invalidate(True)
    End Sub

    Private Sub mnuProperties_Click(sender As Object, e As EventArgs) Handles mnuProperties.Click

    End Sub

    ''' <summary>
    ''' List entry that ties a parameter to the index of its form field in the shared PDF object.
    ''' </summary>
    Private Class KVPair
        Public Value As KeyValuePair(Of String, CreatePDF_Define.Value_Define)
        Public NewValue As CreatePDF_Define.Value_Define = Nothing

        Private mPDF As PDFLibrary
        Public ReadOnly iPos As Integer = 0

        ''' <summary>
        ''' Recolours the field's border and background and refreshes its appearance, so every
        ''' listed field is marked in the PDF.
        ''' </summary>
        Public Sub New(ByRef PDF As PDFLibrary, ByVal Pos As Integer, ByRef Val As KeyValuePair(Of String, CreatePDF_Define.Value_Define))
            mPDF = PDF
            iPos = Pos
            Value = Val
            mPDF.SetFormFieldBorderColor(iPos, 0.8, 0.5, 0.5)
            mPDF.SetFormFieldBackgroundColor(iPos, 0.984, 0.9176, 0.9176)
            mPDF.UpdateAppearanceStream(iPos)
        End Sub

        Public Property Show() As Boolean
            Get
                Return mPDF.GetFormFieldVisible(iPos)
            End Get
            Set(ByVal Value As Boolean)
                ' Visibility is passed as 1 or 0, and the appearance stream is rebuilt after
                ' either change so the viewer draws the new state.
                If Value = True Then
                    mPDF.SetFormFieldVisible(iPos, 1)
                    mPDF.UpdateAppearanceStream(iPos)
                Else
                    mPDF.SetFormFieldVisible(iPos, 0)
                    mPDF.UpdateAppearanceStream(iPos)
                End If
            End Set
        End Property

        Public Function GetPage() As Integer
            Return mPDF.GetFormFieldPage(iPos)
        End Function

        ''' <summary>
        ''' The checked list displays each entry by its parameter name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Value.Key
        End Function

    End Class

End Class
