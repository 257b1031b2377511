''' <summary>
''' A text box for a code format ("00.000"): one "0" a character of a level, Separator between two
''' levels. Other characters cannot be typed; changing Separator rewrites the format with it.
''' </summary>
Public Class TextFormat
    Inherits TextBox

    Private mSeparator As String = "."

    <DefaultValue(".")>
    Public Property Separator() As String
        Get
            Return mSeparator
        End Get
        Set(ByVal value As String)
            value = If(value, "")
            If mSeparator.Length > 0 AndAlso value.Length > 0 Then Text = Text.Replace(mSeparator, value)
            mSeparator = value
        End Set
    End Property

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Char.IsControl(e.KeyChar) OrElse e.KeyChar = "0"c Then Exit Sub
        e.Handled = mSeparator.Length = 0 OrElse Not mSeparator.Contains(e.KeyChar)
    End Sub
End Class
