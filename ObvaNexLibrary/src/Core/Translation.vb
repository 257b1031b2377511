''' <summary>
''' Gives the text of a message. The texts are read once from Messages.txt, embedded in this
''' library: one line a message, "Name=Text", where Name is any name of the message in the
''' Message enum (or its number), and {0}, {1}… stand for the values the caller passes.
''' Lines whose name is not a message (DefaultUnit) hold the other translated words.
''' </summary>
Partial Public Class Translation

    Private Shared mTexts As Dictionary(Of Integer, String)
    Private Shared mWords As Dictionary(Of String, String)
    Private Shared ReadOnly mLock As New Object

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    Public Sub New()
        Load()
    End Sub

    Private Shared Sub Load()
        SyncLock mLock
            If mTexts IsNot Nothing Then Return
            Dim Texts As New Dictionary(Of Integer, String)
            Dim Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using s As Stream = GetType(Translation).Assembly.GetManifestResourceStream("ObvaNex.Library.Messages.txt")
                If s IsNot Nothing Then
                    Using r As New StreamReader(s, System.Text.Encoding.UTF8)
                        Do
                            Dim Line As String = r.ReadLine()
                            If Line Is Nothing Then Exit Do
                            Dim Pos As Integer = Line.IndexOf("="c)
                            If Line.StartsWith("#") OrElse Pos <= 0 Then Continue Do
                            Dim Name As String = Line.Substring(0, Pos).Trim
                            Dim Text As String = Line.Substring(Pos + 1).Replace("\n", vbCrLf)
                            Dim Key As Message
                            If [Enum].TryParse(Name, True, Key) Then
                                Texts(CInt(Key)) = Text
                            Else
                                Words(Name) = Text
                            End If
                        Loop
                    End Using
                End If
            End Using
            mWords = Words
            mTexts = Texts
        End SyncLock
    End Sub

    ''' <summary>
    ''' Name of the language of the texts (the culture of the user interface).
    ''' </summary>
    Public ReadOnly Property Culture() As String
        Get
            Return Threading.Thread.CurrentThread.CurrentUICulture.Name
        End Get
    End Property

    ''' <summary>
    ''' Text of the message; a message without text gives its name (or its number).
    ''' </summary>
    Public Function Translate(ByVal Key As Message) As String
        Return Translate(Key, New Object() {})
    End Function

    ''' <summary>
    ''' Text of the message with the values in place of {0}, {1}…; a value Nothing is written empty.
    ''' </summary>
    Public Function Translate(ByVal Key As Message, ByVal ParamArray Values() As Object) As String
        Dim Text As String = Nothing
        If Not mTexts.TryGetValue(CInt(Key), Text) Then Return Key.ToString
        If Not Text.Contains("{") Then Return Text
        ' A placeholder without a value is left empty.
        If Values Is Nothing Then Values = New Object() {}
        Dim Filled(System.Math.Max(Values.Length, 10) - 1) As Object
        Values.CopyTo(Filled, 0)
        Try
            Dim OrigText As String = Text
            Text = String.Format(Text, Filled)
            ' The space around a placeholder left empty is written once.
            If OrigText.Contains("{" & Values.Length & "}") Then Text = Text.Replace("  ", " ").Replace(" .", ".")
            Return Text
        Catch ex As FormatException
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Text of the message whose values are themselves messages, translated first.
    ''' </summary>
    Public Function Translate(ByVal Key As Message, ByVal ParamArray Values() As Message) As String
        If Values Is Nothing Then Return Translate(Key)
        Dim Texts(Values.Length - 1) As Object
        For i As Integer = 0 To Values.Length - 1
            Texts(i) = Translate(Values(i))
        Next
        Return Translate(Key, Texts)
    End Function

    ''' <summary>
    ''' The unit given to a new line that has none.
    ''' </summary>
    Public Function GetDefaultUnit() As String
        Dim Unit As String = Nothing
        If mWords.TryGetValue("DefaultUnit", Unit) Then Return Unit
        Return "U"
    End Function

    ''' <summary>
    ''' Title of the window named by this message.
    ''' </summary>
    Public Function GetWindowsName(ByVal Key As Message) As String
        Return Translate(Key)
    End Function

    ''' <summary>
    ''' Title of another program's window (user32); with OnlyName the part after " - " (a file or a
    ''' mode added to the title) is left out, so it compares with GetWindowsName(Message).
    ''' </summary>
    Public Function GetWindowsName(ByVal hWnd As IntPtr, ByVal OnlyName As Boolean) As String
        Dim Title As New System.Text.StringBuilder(256)
        GetWindowText(hWnd, Title, Title.Capacity)
        Dim Name As String = Title.ToString
        If OnlyName AndAlso Name.Contains(" - ") Then Name = Name.Substring(0, Name.IndexOf(" - "))
        Return Name
    End Function

    ''' <summary>
    ''' Other spellings of messages, kept under the names some parts use.
    ''' </summary>
    Public NotInheritable Class TR
        Public Const M2700 As Message = Message._52700_CodeDelimitationCannotBeUpdated
        Public Const M2701 As Message = Message._52701_ErrorUpdatingTheDelimitationDatabaseParameterForCodes
        Public Const M2702 As Message = Message._52702_ErrorUpdatingTheFormatDatabaseParameterForCodes
        Public Const M2714 As Message = Message._52714_ErrorUpdatingLayoutDataBaseParameterForTheReferential
    End Class
    ''' <summary>
    ''' Titles of the undo groups.
    ''' </summary>
    Public NotInheritable Class Undo
        Public Const editing As Message = Message.UndoEdit
        Public Const adding As Message = Message.UndoAdd
    End Class
    Public NotInheritable Class Errors
        Public Const ErrorOnAdd As Message = Message.ErrorOnAdd
    End Class

End Class
