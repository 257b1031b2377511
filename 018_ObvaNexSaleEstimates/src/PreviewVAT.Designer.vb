<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PreviewVAT
    Inherits ObvaNex.Library.ControlToPreview

    'Descargar reemplazos de Dispose para limpiar la lista de componentes.
    ''' <summary>
    ''' Da de baja las referencias que tenemos (evitar referencias circulares)
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        mSale = Nothing

        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)

    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PreviewVAT))
        Me.tlGeneral = New System.Windows.Forms.TableLayoutPanel()
        Me.lblRate = New System.Windows.Forms.Label()
        Me.numRate = New Library.NumericBox()
        Me.tlGeneral.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlGeneral
        '
        resources.ApplyResources(Me.tlGeneral, "tlGeneral")
        Me.tlGeneral.Controls.Add(Me.lblRate, 0, 0)
        Me.tlGeneral.Controls.Add(Me.numRate, 1, 0)
        Me.tlGeneral.Name = "tlGeneral"
        '
        'lblRate
        '
        resources.ApplyResources(Me.lblRate, "lblRate")
        Me.lblRate.Name = "lblRate"
        '
        'numRate
        '
        Me.numRate.BackColor = System.Drawing.Color.White
        Me.numRate.BorderStyle = System.Windows.Forms.BorderStyle.None
        resources.ApplyResources(Me.numRate, "numRate")
        Me.numRate.FormatString = "# ##0.00;- # ##0.00"
        Me.numRate.Name = "numRate"
        Me.numRate.ReadOnly = True
        Me.numRate.TabStop = False
        Me.numRate.Value = 0.0R
        '
        'PreviewVAT
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.tlGeneral)
        Me.Name = "PreviewVAT"
        resources.ApplyResources(Me, "$this")
        Me.tlGeneral.ResumeLayout(False)
        Me.tlGeneral.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlGeneral As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblRate As System.Windows.Forms.Label
    Friend WithEvents numRate As Library.NumericBox
End Class
