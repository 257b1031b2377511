' Stand-in for the client of the suite's update server, compiled into ObvaNex.Library: a server
' stand-in. The real server and its protocol can't be had here, so every request is refused as by
' a server that can't be reached. Only the members 017's frmInterface calls.
''' <summary>
''' Asks the update server of the suite whether a newer version of a program exists, and downloads
''' it. AskServeur and DownloadFile raise Ressource_unavailable, and the caller sends the user to the
''' web page of the versions instead.
''' </summary>
Public Class AskUpgrade
    Implements IDisposable

    Private mVersion As Version
    Private mGamme As GammeOfProgram

    Public Sub Initialisation(ByVal Major As Integer, ByVal Minor As Integer, ByVal Revision As Integer, ByVal Gamme As GammeOfProgram)
        mVersion = New Version(Major, Minor, 0, Revision)
        mGamme = Gamme
    End Sub

    ''' <summary>
    ''' True when the server holds a newer version than the one given to Initialisation.
    ''' </summary>
    Public Function AskServeur() As Boolean
        Throw New ExceptionTranslated(Translation.Message.Ressource_unavailable, mGamme.ToString & " " & mVersion.ToString)
    End Function

    ''' <summary>
    ''' Downloads the newer version; FilePath receives the file.
    ''' </summary>
    Public Function DownloadFile(ByRef FilePath As String) As Boolean
        Throw New ExceptionTranslated(Translation.Message.Ressource_unavailable, mGamme.ToString & " " & mVersion.ToString)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
End Class
