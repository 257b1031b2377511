''' <summary>
''' About the catalogue: its name, its version and the product key it was started with.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmAboutBox
    Inherits ObvaNex.Library.frmIOkCancel

    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblSerial As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        lblProduct = New System.Windows.Forms.Label()
        lblVersion = New System.Windows.Forms.Label()
        lblSerial = New System.Windows.Forms.Label()
        SuspendLayout()
        lblProduct.Location = New Point(8, 12)
        lblProduct.Name = "lblProduct"
        lblProduct.Size = New Size(368, 20)
        lblVersion.Location = New Point(8, 40)
        lblVersion.Name = "lblVersion"
        lblVersion.Size = New Size(368, 20)
        lblSerial.Location = New Point(8, 68)
        lblSerial.Name = "lblSerial"
        lblSerial.Size = New Size(368, 20)
        ClientSize = New Size(384, 130)
        Controls.AddRange(New Control() {lblProduct, lblVersion, lblSerial})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmAboutBox"
        Text = "About"
        btCancel.Visible = False
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Fills the three labels as given; the version is joined with dots, so Major 2, Minor 5 and
    ''' Revision 0 show "2.5.0". The product name comes from the application's assembly title, not
    ''' from a parameter.
    ''' </summary>
    Public Sub Initialize(ByVal SerialDongle As String, ByVal Major As Integer, ByVal Minor As Integer, ByVal Revision As Integer)
        lblProduct.Text = My.Application.Info.Title
        lblVersion.Text = Major & "." & Minor & "." & Revision
        lblSerial.Text = SerialDongle
    End Sub

End Class
