''' <summary>
''' An error whose text is a translated message; the values fill the placeholders of the text.
''' A first value that is an exception is the inner error, not a value of the text (one
''' constructor takes both, so that a message given by its number, New ExceptionTranslated(52712,
''' ex), has one overload to go to).
''' </summary>
Public Class ExceptionTranslated
    Inherits Exception

    Private ReadOnly mIDMessage As Translation.Message

    Public Sub New(ByVal IDMessage As Translation.Message)
        Me.New(IDMessage, New Object() {})
    End Sub
    Public Sub New(ByVal IDMessage As Translation.Message, ByVal ParamArray Values() As Object)
        MyBase.New(Generals.Translator.Translate(IDMessage, TextValues(Values)), InnerOf(Values))
        mIDMessage = IDMessage
        ' Callers recognise a message (e.g. a cancel by the user) by this entry.
        Data("IDTranslation") = IDMessage
    End Sub

    Private Shared Function InnerOf(ByVal Values() As Object) As Exception
        If Values Is Nothing OrElse Values.Length = 0 Then Return Nothing
        Return TryCast(Values(0), Exception)
    End Function
    Private Shared Function TextValues(ByVal Values() As Object) As Object()
        If InnerOf(Values) Is Nothing Then Return Values
        Dim Rest(Values.Length - 2) As Object
        Array.Copy(Values, 1, Rest, 0, Rest.Length)
        Return Rest
    End Function

    ''' <summary>
    ''' The message this error was raised with.
    ''' </summary>
    Public ReadOnly Property IDMessage() As Translation.Message
        Get
            Return mIDMessage
        End Get
    End Property

    ''' <summary>
    ''' The translated text; with an inner error, its text follows on the next line.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            If InnerException Is Nothing OrElse Len(InnerException.Message) = 0 Then Return MyBase.Message
            Return MyBase.Message & vbCrLf & InnerException.Message
        End Get
    End Property

End Class
