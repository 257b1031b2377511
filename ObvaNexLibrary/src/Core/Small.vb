''' <summary>
''' The programs of the suite, as the update server knows them.
''' </summary>
Public Enum GammeOfProgram As Integer
    Materials = 0
    SaleEstimates = 1
End Enum

''' <summary>
''' Texts of values for messages.
''' </summary>
Public NotInheritable Class RoutinesValidations
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The value as text; Nothing and DBNull give "".
    ''' </summary>
    Public Shared Function GetObjectToString(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return Convert.ToString(Value, Globalization.CultureInfo.CurrentCulture)
    End Function
End Class

''' <summary>
''' Asks the update server of the suite whether a newer version of a program exists, and downloads
''' it. The server is not known on this machine: AskServeur raises Ressource_unavailable, and the
''' caller sends the user to the web page of the versions instead.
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

''' <summary>
''' How the factor of a unit converts it to the base unit of its dimension.
''' </summary>
Public Enum ModeConversion As Integer
    Multiply = 0
End Enum
