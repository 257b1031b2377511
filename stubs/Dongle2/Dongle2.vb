' Stand-in for the SOAP proxy of the licence web service (web reference Dongle2), compiled into
' 012_Dongle6: a licence server stand-in. The real service keeps the licence record of each key; it
' can't be had here, so this proxy refuses every request, as the server does a key it doesn't know.
' Only the members 012_Dongle6 calls; it names no address and calls none.
Namespace Dongle2

    Public Class Dongle2
        Implements System.IDisposable

        Public Property Credentials As System.Net.ICredentials
        Public Property Proxy As System.Net.IWebProxy

        Public Sub Dispose() Implements System.IDisposable.Dispose
        End Sub

        Public Function ReadDongle(ByVal Serial As String) As Byte()
            Throw Refused()
        End Function

        Public Function ReadDongleOneInstance(ByVal Serial As String) As Byte()
            Throw Refused()
        End Function

        Public Function WriteDongle(ByVal Serial As String, ByVal Data() As Byte) As Boolean
            Throw Refused()
        End Function

        Public Function WriteDongleOneInstance(ByVal Serial As String, ByVal Data() As Byte) As Boolean
            Throw Refused()
        End Function

        Public Function IsValidated(ByVal Serial As String) As Boolean
            Throw Refused()
        End Function

        Public Sub SetValidated(ByVal Serial As String)
            Throw Refused()
        End Sub

        Private Shared Function Refused() As Exception
            Return New System.Web.Services.Protocols.SoapException("The licence server refuses the request.", System.Web.Services.Protocols.SoapException.ClientFaultCode)
        End Function

    End Class

End Namespace
