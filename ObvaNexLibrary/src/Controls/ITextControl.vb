''' <summary>A control holding a text that an event hands on (FormatedCode.ModifCodeEnd).</summary>
Public Interface ITextControl
    Property Text() As String
End Interface
