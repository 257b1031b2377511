''' <summary>
''' The window of a sale estimate (SaleEstimates_Class.Show and ShowDialog): the estimate's
''' SaleInterface fills it.
''' </summary>
Friend Class frmInterface
    Inherits frmIFORM

    Friend WithEvents Sale As SaleInterface

    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class)
        MyBase.New()
        Me.SuspendLayout()
        Me.Name = "frmInterface"
        Me.Text = SaleEstimates.Name
        Me.ClientSize = New Size(1000, 680)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.SavePositionAndDimensions = SavePositionAndDimension.All
        ' Docked to fill, the SaleInterface is the only control, so it takes all 1000 by 680 of
        ' the client area.
        Me.Sale = New SaleInterface With {.Dock = DockStyle.Fill, .Name = "Sale"}
        Me.Controls.Add(Me.Sale)
        Me.ResumeLayout(False)
        ' Initialize comes last, once the interface is a child of the window and layout is
        ' resumed.
        Me.Sale.Initialize(SaleEstimates)
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return SaleEstimates_Class.RegKey
        End Get
    End Property
End Class
