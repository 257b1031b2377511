''' <summary>
''' The look of the suite's tool bars: a light gradient behind a tool bar (Tool), a flat band for a
''' status bar (Status).
''' </summary>
Public Class ToolStripRenderAPC
    Inherits ToolStripProfessionalRenderer

    Public Enum DimensionTool As Integer
        Tool = 0
        Status = 1
    End Enum

    Private mDimension As DimensionTool

    Public Sub New(ByVal Dimension As DimensionTool)
        MyBase.New()
        mDimension = Dimension
        RoundedEdges = False
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        If e.AffectedBounds.Width <= 0 OrElse e.AffectedBounds.Height <= 0 Then Exit Sub
        If mDimension = DimensionTool.Status Then
            e.Graphics.FillRectangle(SystemBrushes.Control, e.AffectedBounds)
            Exit Sub
        End If
        Dim Mode As LinearGradientMode = If(e.ToolStrip.Orientation = Orientation.Vertical, LinearGradientMode.Horizontal, LinearGradientMode.Vertical)
        Using Brush As New LinearGradientBrush(e.AffectedBounds, SystemColors.ControlLightLight, SystemColors.Control, Mode)
            e.Graphics.FillRectangle(Brush, e.AffectedBounds)
        End Using
    End Sub
End Class
