''' <summary>
''' Shows one page of a PDF form (PagePosition, from 1) as the layout of its form fields: the page
''' at the scale of the control, each field of the page at its place with its title, filled when
''' the field is visible and dashed when it is hidden. The PDF (PDFLibrary) is open from
''' Initialize on, and the owner changes it through PDF then redraws with Invalidate.
''' </summary>
Public Class PDFViewForm
    Inherits System.Windows.Forms.UserControl

    Private mPDF As PDFLibrary = Nothing
    Private mPagePosition As Integer = 0

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
        BackColor = SystemColors.AppWorkspace
        ResizeRedraw = True
    End Sub

    ''' <summary>Opens FileName and shows its first page.</summary>
    Public Sub Initialize(ByVal FileName As String)
        mPDF = PDFLibrary.GetPDFLibrary(FileName)
        mPagePosition = 1
        Invalidate()
    End Sub

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property PDF() As PDFLibrary
        Get
            Return mPDF
        End Get
    End Property

    ''' <summary>Page shown, from 1; 0 while no PDF is open.</summary>
    Public Property PagePosition() As Integer
        Get
            Return mPagePosition
        End Get
        Set(ByVal value As Integer)
            If mPDF IsNot Nothing Then value = Math.Max(1, Math.Min(mPDF.PageCount, value))
            mPagePosition = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If mPDF Is Nothing OrElse mPagePosition < 1 Then Return
        mPDF.SelectPage(mPagePosition)
        Dim PageWidth As Double = mPDF.PageWidth
        Dim PageHeight As Double = mPDF.PageHeight
        If PageWidth <= 0 OrElse PageHeight <= 0 Then Return
        ' The page fills the control less a margin, keeping its proportions.
        Dim Scale As Double = Math.Min((ClientSize.Width - 16) / PageWidth, (ClientSize.Height - 16) / PageHeight)
        If Scale <= 0 Then Return
        Dim Page As New RectangleF(CSng((ClientSize.Width - PageWidth * Scale) / 2), CSng((ClientSize.Height - PageHeight * Scale) / 2), CSng(PageWidth * Scale), CSng(PageHeight * Scale))
        e.Graphics.FillRectangle(Brushes.White, Page)
        e.Graphics.DrawRectangle(Pens.Black, Page.X, Page.Y, Page.Width, Page.Height)
        Using FieldFill As New SolidBrush(Color.FromArgb(251, 234, 234)), FieldBorder As New Pen(Color.FromArgb(204, 128, 128)), Hidden As New Pen(Color.Gray) With {.DashStyle = Drawing2D.DashStyle.Dash}
            For Field As Integer = 1 To mPDF.FormFieldCount
                If mPDF.GetFormFieldPage(Field) <> mPagePosition Then Continue For
                ' Bounds are in points from the top left corner of the page.
                Dim Bounds As New RectangleF(CSng(Page.X + mPDF.GetFormFieldBound(Field, 0) * Scale), CSng(Page.Y + mPDF.GetFormFieldBound(Field, 1) * Scale), _
                                             CSng(mPDF.GetFormFieldBound(Field, 2) * Scale), CSng(mPDF.GetFormFieldBound(Field, 3) * Scale))
                If mPDF.GetFormFieldVisible(Field) Then
                    e.Graphics.FillRectangle(FieldFill, Bounds)
                    e.Graphics.DrawRectangle(FieldBorder, Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height)
                    e.Graphics.DrawString(mPDF.GetFormFieldTitle(Field), Font, Brushes.Black, Bounds)
                Else
                    e.Graphics.DrawRectangle(Hidden, Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height)
                End If
            Next
        End Using
    End Sub

End Class
