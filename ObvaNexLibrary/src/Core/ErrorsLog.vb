''' <summary>
''' The log of messages and errors of a program, kept as an XML file (message.xml beside the
''' program): one Message element an entry, with its date and source, appended as it comes.
''' </summary>
Public Class ErrorsLog

    Private ReadOnly mFileName As String
    Private Shared ReadOnly mLock As New Object

    Public Sub New(ByVal FileName As String)
        mFileName = FileName
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return mFileName
        End Get
    End Property

    Public Sub Add(ByVal Name As String, ByVal Message As String)
        Write(Name, "Message", Message, Nothing)
    End Sub

    ''' <summary>
    ''' Logs the error with its type, its inner errors and where it was raised.
    ''' </summary>
    Public Sub Add(ByVal Name As String, ByVal Ex As Exception)
        If Ex Is Nothing Then Return
        Dim Text As New System.Text.StringBuilder(Ex.Message)
        Dim Inner As Exception = Ex.InnerException
        Do While Inner IsNot Nothing
            Text.Append(vbCrLf & Inner.GetType.FullName & ": " & Inner.Message)
            Inner = Inner.InnerException
        Loop
        Write(Name, Ex.GetType.FullName, Text.ToString, Ex.StackTrace)
    End Sub

    Private Sub Write(ByVal Name As String, ByVal Type As String, ByVal Text As String, ByVal StackTrace As String)
        SyncLock mLock
            Try
                Dim Doc As New XmlDocument
                If IO.File.Exists(mFileName) Then
                    Try
                        Doc.Load(mFileName)
                    Catch ex As XmlException
                        ' A damaged log is started again.
                        Doc = New XmlDocument
                    End Try
                End If
                If Doc.DocumentElement Is Nothing Then
                    Doc.AppendChild(Doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                    Doc.AppendChild(Doc.CreateElement("Messages"))
                End If
                Dim Entry As XmlElement = Doc.CreateElement("Message")
                Entry.SetAttribute("Date", Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Entry.SetAttribute("Source", Name)
                Entry.SetAttribute("Type", Type)
                Entry.AppendChild(Doc.CreateElement("Text")).InnerText = Text
                If Len(StackTrace) > 0 Then Entry.AppendChild(Doc.CreateElement("StackTrace")).InnerText = StackTrace
                Doc.DocumentElement.AppendChild(Entry)
                Doc.Save(mFileName)
            Catch ex As Exception
                ' The log never stops the program: an entry that can't be written is lost.
                Trace.WriteLine(Name & ": " & Text)
            End Try
        End SyncLock
    End Sub

End Class
