' Packs name, description and response into UTF-16 bytes and parses them back, keeping the
' response only when name and description match the defaults.
Option Strict On
Public Class dkiStruture
    Public Name As String = "ObvaNex© 2008"
    Public Description As String = "Dongle Key Information"
    Public Response As String = ""
    Public Function ToByte() As Byte()
        Dim Text As String = ""
        Text = Name & Chr(2) & vbNullChar & _
            Description & Chr(2) & vbNullChar & _
            Response
        Return System.Text.Encoding.Unicode.GetBytes(Text)
    End Function
    Public Sub New()
    End Sub
    Public Sub New(ByVal FromByte As Byte())
        Dim Text As String = ""
        Dim Values As String()
        For i As Integer = 0 To FromByte.Length - 1
            ' Skipping zero bytes drops the UTF-16 high bytes and the null separators, leaving
            ' Chr(2) to split on.
            If FromByte(i) > 0 Then
                Text &= Convert.ToChar(FromByte(i))
            End If
        Next
        Values = Text.Split(Chr(2))

        If Name = Values(0) AndAlso Description = Values(1) Then Response = Values(2)

    End Sub
End Class
