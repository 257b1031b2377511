''' <summary>
''' An error whose text is a translated message; the values fill the placeholders of the text.
''' </summary>
Public Class ExceptionTranslated
    Inherits Exception

    Private ReadOnly mIDMessage As Translation.Message

    Public Sub New(ByVal IDMessage As Translation.Message)
        Me.New(IDMessage, CType(Nothing, Exception))
    End Sub
    Public Sub New(ByVal IDMessage As Translation.Message, ByVal ParamArray Values() As Object)
        Me.New(IDMessage, CType(Nothing, Exception), Values)
    End Sub
    Public Sub New(ByVal IDMessage As Translation.Message, ByVal InnerException As Exception, ByVal ParamArray Values() As Object)
        MyBase.New(Generals.Translator.Translate(IDMessage, Values), InnerException)
        mIDMessage = IDMessage
        ' Callers recognise a message (e.g. a cancel by the user) by this entry.
        Data("IDTranslation") = IDMessage
    End Sub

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
