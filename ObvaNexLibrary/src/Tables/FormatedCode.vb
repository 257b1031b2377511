''' <summary>
''' A text box for a code: on leaving, the code typed is written in the format of its table
''' (CodeFormat, CodeDelimitation, AutoResizeCodeFormat); Keys, the codes of the table, are offered
''' as the text is typed.
''' </summary>
Public Class FormatedCode
    Inherits TextBox

    Private mKeys() As String = Nothing

    Public Property CodeFormat As String = ""
    Public Property CodeDelimitation As String = "."
    Public Property AutoResizeCodeFormat As Boolean = True

    Public Property Keys() As String()
        Get
            Return mKeys
        End Get
        Set(ByVal value As String())
            mKeys = value
            AutoCompleteCustomSource.Clear()
            If value IsNot Nothing Then AutoCompleteCustomSource.AddRange(value)
            AutoCompleteSource = If(value Is Nothing, AutoCompleteSource.None, AutoCompleteSource.CustomSource)
            AutoCompleteMode = If(value Is Nothing, AutoCompleteMode.None, AutoCompleteMode.SuggestAppend)
        End Set
    End Property

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Text.Length > 0 Then Text = Generals.MakeFormatCode(Text, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
        MyBase.OnValidating(e)
    End Sub
End Class
