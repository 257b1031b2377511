' Stand-in for the Sentinel SuperPro wrapper NewSentinel.Superpro, compiled into 012_Dongle6: a device
' stand-in. The real wrapper reaches SuperPro keys through the Sentinel driver, which is not to be had
' here. This one answers as the wrapper does on a machine with no key attached: the session calls
' succeed, the search finds no unit, and every call on a unit reports that none was found.
' Only the members 012_Dongle6 calls.
Namespace Global.NewSentinel

    ''' <summary>
    ''' Status codes the calls return.
    ''' </summary>
    Public Module SuperproStatus
        Public Const SP_SUCCESS As Integer = 0
        Friend Const SP_UNIT_NOT_FOUND As Integer = 3
    End Module

    Public Class Superpro

        Public Function RNBOsproFormatPacket() As Integer
            Return SP_SUCCESS
        End Function

        Public Function RNBOsproInitialize() As Integer
            Return SP_SUCCESS
        End Function

        Public Function RNBOsproSetContactServer(ByVal ServerName As String) As Integer
            Return SP_SUCCESS
        End Function

        Public Function RNBOsproSetSharedLicense(ByVal ShareMainLicense As Integer, ByVal ShareSubLicense As Integer) As Integer
            Return SP_SUCCESS
        End Function

        Public Function RNBOsproCheckTerminalService(ByVal TerminalService As Integer) As Integer
            Return SP_SUCCESS
        End Function

        Public Function RNBOsproSetDeveloperCode(ByVal DeveloperCode() As Byte, ByVal Length As Integer) As Integer
            Return SP_SUCCESS
        End Function

        Public Function RNBOsproFindFirstUnit(ByVal DeveloperId As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproFindNextUnit() As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproRead(ByVal Address As Integer, ByRef Data As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproWrite(ByVal WritePassword As Integer, ByVal Address As Integer, ByVal Data As Integer, ByVal AccessCode As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproOverwrite(ByVal WritePassword As Integer, ByVal OverwritePassword1 As Integer, ByVal OverwritePassword2 As Integer, ByVal Address As Integer, ByVal Data As Integer, ByVal AccessCode As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproQuery(ByVal Address As Integer, ByVal QueryData() As Byte, ByVal Response() As Byte, ByRef Response32 As Long, ByVal Length As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproGetHardLimit(ByRef HardLimit As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproGetSubLicense(ByVal Address As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproReleaseLicense(ByVal Address As Integer, ByVal NumberOfSubLicenses As Integer) As Integer
            Return SP_UNIT_NOT_FOUND
        End Function

        Public Function RNBOsproCleanup() As Integer
            Return SP_SUCCESS
        End Function

    End Class

End Namespace
