' Reads the license content of a USB SuperPro hardware key into a DongleRegistre, either from the
' key itself or from an already captured array of cell values indexed by cell number. On the
' hardware path it opens a session, finds the unit whose serial matches, checks it with a random
' query/response pair, and can take a sub-license. Both paths then decode the same cells into
' limits, per-product versions and editions, validity dates and option flags. Any failure on the
' hardware path releases the licenses taken and cleans up the SuperPro session before the
' exception is passed on.
Partial Friend Class HardDongle
    Implements IDisposable

#Region "Classe HardDongle (suite)"


#Region "Méthodes pour USB SuperPro"

#Region "Méthodes privées pour USB SuperPro"
    ''' <summary>
    ''' Fills Dng from the key when DongleReg is Nothing, otherwise from DongleReg, where
    ''' DongleReg(n) holds the text of cell n and must convert with CInt. Only the hardware path
    ''' talks to oSuperPro, so only it can throw "Hardware lock not found!". Both paths can throw
    ''' "Defectuous hardware lock!" or a Date range error from bad cell contents. Dng.Serial must
    ''' already be set for the hardware path to find the unit. With ConsumeSubLicence True, one
    ''' sub-license is taken when cell 31 is above zero.
    ''' </summary>
    Private Sub ReadDongleUSB(ByRef Dng As DongleRegistre, ByVal DongleReg() As String, Optional ByVal ConsumeSubLicence As Boolean = False)
        Dim oAuthenticateResult As Boolean = False
        Dim retCode As Integer
        Dim Value As Integer
        Dim i As Integer
        Dim SerialStr As String = ""

        ' MapIndex picks the entry used from QueryTable, GetQueryData and GetResponseData;
        ' QueryResponseSize is the number of response bytes compared.
        Dim MapIndex As Integer = 0
        Dim QueryBuffer As Byte() = Nothing
        Dim ResponseBuffer As Byte() = Nothing
        Dim QuerySize As Long = 0
        Dim QueryResponseSize As Integer = 0
        ' Starts empty and is resized once the response size for the chosen MapIndex is known.
        Dim SPQueryBuffer(-1) As Byte
        ' Year to Minute collect the pieces of the dates read from cells 40 to 45 and 52 to 53,
        ' and are reused for the cell 13 swap during the key upgrade.
        Dim Year As Integer = 0
        Dim Month As Integer = 0
        Dim Day As Integer = 0
        Dim Hour As Integer = 0
        Dim Minute As Integer = 0
        Try

            ' Cleared first so the Catch block releases a sub-license only when this call took
            ' one.
            mHaveSubLicences = False

            SerialStr = ""
            If DongleReg Is Nothing Then
                '****Initialiser l'environment
                oSuperPro.RNBOsproFormatPacket()
                ' The session is formatted and initialized before any server, license or unit call
                ' below.
                retCode = oSuperPro.RNBOsproInitialize()

                ' Network mode contacts the server named in mSentinelServer, while standalone mode
                ' uses the library's local contact name; either failure is reported as a missing
                ' key.
                If mReseaux = True Then
                    retCode = oSuperPro.RNBOsproSetContactServer(mSentinelServer)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                    End If
                Else
                    retCode = oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE")
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                    End If
                End If

                ' Every setup step shares one rule: a nonzero return code stops the read with the
                ' missing-key message.
                retCode = oSuperPro.RNBOsproSetSharedLicense(1, 1)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                End If

                '****Sentinel Protection Server Check for Terminal Service
                retCode = oSuperPro.RNBOsproCheckTerminalService(1)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                End If

                ' The developer code must be set before units are searched, since FindFirstUnit
                ' below works with it.
                retCode = oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                End If

                '****Chercher le dongle
                retCode = oSuperPro.RNBOsproFindFirstUnit(2368)
                ' The loop walks the attached units while the find calls return 0 or 70. For each
                ' unit it reads cell 0 and builds "5510" plus six digits, so cell 0 = 1234 gives
                ' "5510001234". A match leaves the loop with retCode 0. Otherwise the search
                ' continues until a find call returns something else, which the check after the
                ' loop turns into the missing-key exception.
                While retCode = 0 Or retCode = 70
                    retCode = oSuperPro.RNBOsproRead(0, Value)
                    If retCode = 0 Then
                        retCode = 0
                        If Dng.Serial = "5510" & Format(Value, "000000") Then
                            Exit While
                        End If
                    End If
                    retCode = oSuperPro.RNBOsproFindNextUnit()
                End While

                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                End If

                '****Authenticate Query/Response
                Using Rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    Dim RndBytes(3) As Byte
                    Rng.GetBytes(RndBytes)
                    ' Four random bytes taken as an unsigned value modulo 10 give 0 to 9, so
                    ' MapIndex runs from 1 to 10. Each call therefore checks the key against one
                    ' of ten stored query/response pairs.
                    MapIndex = CInt(BitConverter.ToUInt32(RndBytes, 0) Mod 10UI) + 1
                End Using
                QueryBuffer = Me.GetQueryData(MapIndex) ' [in] Key algorithm and the related ciphered data (twice the result size)
                ResponseBuffer = Me.GetResponseData(MapIndex) ' [in] Result buffer
                QuerySize = 0
                ' The response is half as long as the query, so a 16-byte query gives 8 bytes to
                ' compare.
                QueryResponseSize = QueryTable(MapIndex).query.Length / 2

                ReDim SPQueryBuffer(QueryResponseSize - 1)
                retCode = oSuperPro.RNBOsproQuery(8, QueryBuffer, SPQueryBuffer, QuerySize, QueryResponseSize)

                oAuthenticateResult = True

                ' Authentication depends only on every returned byte equalling the stored
                ' response. AndAlso stops comparing after the first mismatch, and any mismatch
                ' ends in the missing-key exception.
                For i = 0 To QueryResponseSize - 1
                    oAuthenticateResult = oAuthenticateResult AndAlso SPQueryBuffer(i) = ResponseBuffer(i)
                Next

                If oAuthenticateResult = False Then
                    Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                End If

                ' A sub-license is requested only when cell 31 holds a positive count.
                ' mHaveSubLicences then tells the Catch block to hand it back if a later step
                ' fails.
                If ConsumeSubLicence = True Then
                    Value = 0
                    retCode = oSuperPro.RNBOsproRead(31, Value)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                    End If
                    If Value > 0 Then
                        retCode = oSuperPro.RNBOsproGetSubLicense(31)
                        If retCode <> 0 Then
                            Throw (New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")))
                        End If
                        mHaveSubLicences = True
                    End If
                End If

            End If

            '******
            If DongleReg Is Nothing Then
                '****lire la limite maximum du nombre d'utilisateurs possibles
                retCode = oSuperPro.RNBOsproGetHardLimit(Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
                ' From this point each setting follows the same pattern: the hardware path reads
                ' the cell and throws on a nonzero code, while the array path converts DongleReg
                ' at the same index.
                Dng.HardLimit = Value
            Else
                Value = CInt(DongleReg(2))
                ' A stored -1 means no limit and becomes 65535 (&HFFFF).
                If Value = -1 Then Value = &HFFFF
                Dng.HardLimit = Value
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(31, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
                Dng.SubLimit = Value
            Else
                Value = CInt(DongleReg(31))
                ' An empty cell, -1 or 65535, means no sub-licenses.
                If Value = -1 OrElse Value = 65535 Then Value = 0
                Dng.SubLimit = Value
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(15, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(15))
            End If
            ' An empty cell gives version -1 and an Undefined module. Otherwise the value is
            ' padded to four digits. The first two digits are the version and the last two the
            ' edition code; codes 51 to 53 are codes 1 to 3 plus 50 and also allow updates. For
            ' example, 1251 gives "1251", version 12, Full with CanUpdateDevisCAD. A value of 5 or
            ' more digits keeps only its first four characters.
            If Value = -1 OrElse Value = 65535 Then
                Dng.Version_DevisCAD = -1
                Dng.Module_DevisCAD = ModuleType.Undefined
            Else
                SerialStr = Format(Value, "0000")
                Dng.Version_DevisCAD = CInt(SerialStr.Chars(0) & SerialStr.Chars(1))

                Select Case CInt(SerialStr.Chars(2) & SerialStr.Chars(3))
                    Case 1
                        Dng.Module_DevisCAD = ModuleType.Full
                    Case 2
                        Dng.Module_DevisCAD = ModuleType.Lite
                    Case 3
                        Dng.Module_DevisCAD = ModuleType.Education
                    Case 51
                        Dng.Module_DevisCAD = ModuleType.Full
                        Dng.CanUpdateDevisCAD = True
                    Case 52
                        Dng.Module_DevisCAD = ModuleType.Lite
                        Dng.CanUpdateDevisCAD = True
                    Case 53
                        Dng.Module_DevisCAD = ModuleType.Education
                        Dng.CanUpdateDevisCAD = True
                    Case Else
                        Dng.Module_DevisCAD = ModuleType.Undefined
                End Select
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(16, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(16))
            End If
            If Value = -1 OrElse Value = 65535 Then
                Dng.Version_KutchCAD = -1
                Dng.Module_KutchCAD = ModuleType.Undefined
            Else
                SerialStr = Format(Value, "0000")
                Dng.Version_KutchCAD = CInt(SerialStr.Chars(0) & SerialStr.Chars(1))

                ' The KutchCAD edition codes 1 to 9 map to different editions from the DevisCAD
                ' ones. Adding 50 (51 to 59) gives the same edition with CanUpdateKutchCAD set.
                ' For example, 308 pads to "0308" and gives version 3, Basic_Charpente.
                Select Case CInt(SerialStr.Chars(2) & SerialStr.Chars(3))
                    Case 1
                        Dng.Module_KutchCAD = ModuleType.Lite
                    Case 2
                        Dng.Module_KutchCAD = ModuleType.Full
                    Case 3
                        Dng.Module_KutchCAD = ModuleType.Lite_Charpente
                    Case 4
                        Dng.Module_KutchCAD = ModuleType.Basic
                    Case 5
                        Dng.Module_KutchCAD = ModuleType.Lite_Photo
                    Case 6
                        Dng.Module_KutchCAD = ModuleType.Lite_Charpente_Photo
                    Case 7
                        Dng.Module_KutchCAD = ModuleType.Basic_Photo
                    Case 8
                        Dng.Module_KutchCAD = ModuleType.Basic_Charpente
                    Case 9
                        Dng.Module_KutchCAD = ModuleType.Basic_Charpente_Photo
                    Case 51
                        Dng.Module_KutchCAD = ModuleType.Lite
                        Dng.CanUpdateKutchCAD = True
                    Case 52
                        Dng.Module_KutchCAD = ModuleType.Full
                        Dng.CanUpdateKutchCAD = True
                    Case 53
                        Dng.Module_KutchCAD = ModuleType.Lite_Charpente
                        Dng.CanUpdateKutchCAD = True
                    Case 54
                        Dng.Module_KutchCAD = ModuleType.Basic
                        Dng.CanUpdateKutchCAD = True
                    Case 55
                        Dng.Module_KutchCAD = ModuleType.Lite_Photo
                        Dng.CanUpdateKutchCAD = True
                    Case 56
                        Dng.Module_KutchCAD = ModuleType.Lite_Charpente_Photo
                        Dng.CanUpdateKutchCAD = True
                    Case 57
                        Dng.Module_KutchCAD = ModuleType.Basic_Photo
                        Dng.CanUpdateKutchCAD = True
                    Case 58
                        Dng.Module_KutchCAD = ModuleType.Basic_Charpente
                        Dng.CanUpdateKutchCAD = True
                    Case 59
                        Dng.Module_KutchCAD = ModuleType.Basic_Charpente_Photo
                        Dng.CanUpdateKutchCAD = True

                    Case Else
                        Dng.Module_KutchCAD = ModuleType.Undefined
                End Select
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(18, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(18))
            End If
            If Value = -1 OrElse Value = 65535 Then
                Dng.Version_Minute3D = -1
                Dng.Module_Minute3D = ModuleType.Undefined
            Else
                SerialStr = Format(Value, "0000")
                Dng.Version_Minute3D = CInt(SerialStr.Chars(0) & SerialStr.Chars(1))

                ' The table is the same as the KutchCAD one, applied to cell 18 and the Minute3D
                ' fields: codes 1 to 9 give an edition, and the same code plus 50 also sets
                ' CanUpdateMinute3D.
                Select Case CInt(SerialStr.Chars(2) & SerialStr.Chars(3))
                    Case 1
                        Dng.Module_Minute3D = ModuleType.Lite
                    Case 2
                        Dng.Module_Minute3D = ModuleType.Full
                    Case 3
                        Dng.Module_Minute3D = ModuleType.Lite_Charpente
                    Case 4
                        Dng.Module_Minute3D = ModuleType.Basic
                    Case 5
                        Dng.Module_Minute3D = ModuleType.Lite_Photo
                    Case 6
                        Dng.Module_Minute3D = ModuleType.Lite_Charpente_Photo
                    Case 7
                        Dng.Module_Minute3D = ModuleType.Basic_Photo
                    Case 8
                        Dng.Module_Minute3D = ModuleType.Basic_Charpente
                    Case 9
                        Dng.Module_Minute3D = ModuleType.Basic_Charpente_Photo

                    Case 51
                        Dng.Module_Minute3D = ModuleType.Lite
                        Dng.CanUpdateMinute3D = True
                    Case 52
                        Dng.Module_Minute3D = ModuleType.Full
                        Dng.CanUpdateMinute3D = True
                    Case 53
                        Dng.Module_Minute3D = ModuleType.Lite_Charpente
                        Dng.CanUpdateMinute3D = True
                    Case 54
                        Dng.Module_Minute3D = ModuleType.Basic
                        Dng.CanUpdateMinute3D = True
                    Case 55
                        Dng.Module_Minute3D = ModuleType.Lite_Photo
                        Dng.CanUpdateMinute3D = True
                    Case 56
                        Dng.Module_Minute3D = ModuleType.Lite_Charpente_Photo
                        Dng.CanUpdateMinute3D = True
                    Case 57
                        Dng.Module_Minute3D = ModuleType.Basic_Photo
                        Dng.CanUpdateMinute3D = True
                    Case 58
                        Dng.Module_Minute3D = ModuleType.Basic_Charpente
                        Dng.CanUpdateMinute3D = True
                    Case 59
                        Dng.Module_Minute3D = ModuleType.Basic_Charpente_Photo
                        Dng.CanUpdateMinute3D = True

                    Case Else
                        Dng.Module_Minute3D = ModuleType.Undefined
                End Select
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(17, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(17))
            End If
            If Value = -1 OrElse Value = 65535 Then
                Dng.Version_EdiConvert = -1
                Dng.Module_EdiConvert = ModuleType.Undefined
            Else
                SerialStr = Format(Value, "0000")
                Dng.Version_EdiConvert = CInt(SerialStr.Chars(0) & SerialStr.Chars(1))

                ' Only edition code 1 (or 51, which adds the update right) is recognized for
                ' EdiConvert; any other code leaves the module Undefined while still setting the
                ' version.
                Select Case CInt(SerialStr.Chars(2) & SerialStr.Chars(3))
                    Case 1
                        Dng.Module_EdiConvert = ModuleType.Full
                    Case 51
                        Dng.Module_EdiConvert = ModuleType.Full
                        Dng.CanUpdateEdiConvert = True
                    Case Else
                        Dng.Module_EdiConvert = ModuleType.Undefined
                End Select
            End If

            '****VERSION ArchiTECH PC
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(34, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(34))
            End If
            ' Zero, negative and 65535 mean no version. Otherwise the version is the cell divided
            ' by 100, which in VB is floating division, so 1250 gives 12.5 before any conversion
            ' to the field's type.
            If Value = 65535 OrElse Value <= 0 Then
                Dng.Version_ArchiTECHPC = -1
            Else
                Dng.Version_ArchiTECHPC = Value / 100
            End If

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(35, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(35))
            End If
            ' The edition is chosen by exact match on the whole cell value. The codes come in
            ' pairs where the second value is the first plus one and also sets
            ' CanUpdateArchiTECHPC, for example 19236 Full and 19237 Full with updates.
            Select Case Value
                Case 19236 : Dng.Module_ArchiTECHPC = ModuleType.Full
                Case 13861 : Dng.Module_ArchiTECHPC = ModuleType.Revendeur
                Case 14045 : Dng.Module_ArchiTECHPC = ModuleType.Education
                Case 20137 : Dng.Module_ArchiTECHPC = ModuleType.Render
                Case 15024 : Dng.Module_ArchiTECHPC = ModuleType.Lite_Color
                Case 15269 : Dng.Module_ArchiTECHPC = ModuleType.Lite_Metre
                Case 15158 : Dng.Module_ArchiTECHPC = ModuleType.Lite
                Case 13703 : Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre_Export_3D_DWG
                Case 12702 : Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre
                Case 12599 : Dng.Module_ArchiTECHPC = ModuleType.Draft_Export_3D_DWG
                Case 11598 : Dng.Module_ArchiTECHPC = ModuleType.Draft
                Case 17631 : Dng.Module_ArchiTECHPC = ModuleType.S2D_Metre
                Case 16373 : Dng.Module_ArchiTECHPC = ModuleType.S2D
                Case 20249 : Dng.Module_ArchiTECHPC = ModuleType.KutchCAD
                Case 13829 : Dng.Module_ArchiTECHPC = ModuleType.Minute3D
                Case 22334 : Dng.Module_ArchiTECHPC = ModuleType.FirstEdition
                Case 22110 : Dng.Module_ArchiTECHPC = ModuleType.KutchCAD_Lite

                Case 19237 : Dng.Module_ArchiTECHPC = ModuleType.Full : Dng.CanUpdateArchiTECHPC = True
                Case 13862 : Dng.Module_ArchiTECHPC = ModuleType.Revendeur : Dng.CanUpdateArchiTECHPC = True
                Case 14046 : Dng.Module_ArchiTECHPC = ModuleType.Education : Dng.CanUpdateArchiTECHPC = True
                Case 20138 : Dng.Module_ArchiTECHPC = ModuleType.Render : Dng.CanUpdateArchiTECHPC = True
                Case 15025 : Dng.Module_ArchiTECHPC = ModuleType.Lite_Color : Dng.CanUpdateArchiTECHPC = True
                Case 15270 : Dng.Module_ArchiTECHPC = ModuleType.Lite_Metre : Dng.CanUpdateArchiTECHPC = True
                Case 15159 : Dng.Module_ArchiTECHPC = ModuleType.Lite : Dng.CanUpdateArchiTECHPC = True
                Case 13704 : Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre_Export_3D_DWG : Dng.CanUpdateArchiTECHPC = True
                Case 12703 : Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre : Dng.CanUpdateArchiTECHPC = True
                Case 12600 : Dng.Module_ArchiTECHPC = ModuleType.Draft_Export_3D_DWG : Dng.CanUpdateArchiTECHPC = True
                Case 11599 : Dng.Module_ArchiTECHPC = ModuleType.Draft : Dng.CanUpdateArchiTECHPC = True
                Case 17632 : Dng.Module_ArchiTECHPC = ModuleType.S2D_Metre : Dng.CanUpdateArchiTECHPC = True
                Case 16374 : Dng.Module_ArchiTECHPC = ModuleType.S2D : Dng.CanUpdateArchiTECHPC = True
                Case 20250 : Dng.Module_ArchiTECHPC = ModuleType.KutchCAD : Dng.CanUpdateArchiTECHPC = True
                Case 13830 : Dng.Module_ArchiTECHPC = ModuleType.Minute3D : Dng.CanUpdateArchiTECHPC = True
                Case 22335 : Dng.Module_ArchiTECHPC = ModuleType.FirstEdition : Dng.CanUpdateArchiTECHPC = True
                Case 22111 : Dng.Module_ArchiTECHPC = ModuleType.KutchCAD_Lite : Dng.CanUpdateArchiTECHPC = True
                Case Else : Dng.Module_ArchiTECHPC = ModuleType.Undefined : Dng.CanUpdateArchiTECHPC = True
            End Select

            '****VERSION SoftCAD 3D
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(54, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(54))
            End If
            ' The same rule as the ArchiTECHPC version applies: cell 54 divided by 100, or -1 when
            ' the cell is 0, negative or 65535.
            If Value = 65535 OrElse Value <= 0 Then
                Dng.Version_SoftCAD3D = -1
            Else
                Dng.Version_SoftCAD3D = Value / 100
            End If

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(55, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(55))
            End If
            ' As for ArchiTECHPC, each edition code plus one also grants CanUpdateSoftCAD3D. An
            ' unknown value gives Undefined and leaves the update flag as it was.
            Select Case Value
                Case 20413 : Dng.Module_SoftCAD3D = ModuleType.Architectural
                Case 15024 : Dng.Module_SoftCAD3D = ModuleType.Universelle
                Case 14045 : Dng.Module_SoftCAD3D = ModuleType.Education
                Case 20414 : Dng.Module_SoftCAD3D = ModuleType.Architectural : Dng.CanUpdateSoftCAD3D = True
                Case 15025 : Dng.Module_SoftCAD3D = ModuleType.Universelle : Dng.CanUpdateSoftCAD3D = True
                Case 14046 : Dng.Module_SoftCAD3D = ModuleType.Education : Dng.CanUpdateSoftCAD3D = True
                Case Else : Dng.Module_SoftCAD3D = ModuleType.Undefined
            End Select

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(14, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(14))
            End If
            ' A value from 1 to 65534 in cell 14 marks a key in the old layout. Only the hardware
            ' path asks the user, and only a Yes rewrites the key. The rewrite ends by zeroing
            ' cells 10 to 14, so the same key is not offered the upgrade again. It runs before
            ' cells 40 to 42, 52 and 53 are read below, so this same call decodes the newly
            ' written dates.
            If Value > 0 AndAlso Value < &HFFFF Then
                If DongleReg Is Nothing AndAlso General.cMess.Message(General.cMess.Lang("VousDisposerUnDongleUSBAnterieurAu20_10_2005VoulezVousRealiserCetteMiseAJour", "", "You have an USB hardware lock earlier than 20/10/2005. You must upgrade this hardware lock to use the products of our company. If you upgrade it, you must download and install the latest versions of our software from http://www.software-vendor.example/version/. Do you want to upgrade your hardware lock now?"), "", "ReadDongleUSB", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then

                    ' The date cells are rewritten only when cell 14 is below 2100; in both cases
                    ' cells 10 to 14 are cleared afterwards.
                    If Value < 2100 Then

                        ' Cells 40, 41 and 42 receive the current year, month*100+day and
                        ' hour*100+minute. These are the forms DateFrom is decoded from below, so
                        ' 20 March at 14:05 stores 320 and 1405.
                        Value = Now.Year
                        retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 40, Value, 1)
                        If retCode <> 0 Then
                            Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                        End If

                        Value = Now.Month * 100 + Now.Day
                        retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 41, Value, 1)
                        If retCode <> 0 Then
                            Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                        End If

                        Value = Now.Hour * 100 + Now.Minute
                        retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 42, Value, 1)
                        If retCode <> 0 Then
                            Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                        End If

                        ' Cell 14 is copied unchanged to cell 52 before cell 14 is cleared. A read
                        ' failure here raises error 3, which the Catch block also handles.
                        retCode = oSuperPro.RNBOsproRead(14, Value)
                        If retCode <> 0 Then Err.Raise(3)
                        retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 52, Value, 1)
                        If retCode <> 0 Then
                            Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                        End If

                        retCode = oSuperPro.RNBOsproRead(13, Value)
                        If retCode <> 0 Then Err.Raise(3)
                        ' The two-digit halves of cell 13 swap places before it is written to cell
                        ' 53: 1507 gives i = 15 and Year = 7, so 7*100+15 = 715. A zero or
                        ' negative value is copied as is.
                        If Value > 0 Then
                            i = Fix(Value / 100)
                            Year = Value - (i * 100)
                            Value = (Year * 100) + i
                        End If
                        retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 53, Value, 1)
                        If retCode <> 0 Then
                            Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                        End If
                    End If
                    Value = 0
                    retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 10, Value, 1)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If

                    Value = 0
                    retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 11, Value, 1)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If

                    Value = 0
                    retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 12, Value, 1)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If

                    Value = 0
                    retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 13, Value, 1)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If

                    Value = 0
                    retCode = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 14, Value, 1)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If

                End If
            End If

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(40, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(40))
            End If
            ' DateFrom is built only when cell 40 is between 1 and 65534, using year = cell 40,
            ' month and day from cell 41 (320 gives 3 and 20), and hour and minute from cell 42
            ' (1405 gives 14 and 5). Impossible combinations make the Date constructor throw,
            ' which leaves through the Catch block. Otherwise the fixed fallback date is used.
            If Value < &HFFFF AndAlso Value > 0 Then
                Year = Value

                If DongleReg Is Nothing Then
                    retCode = oSuperPro.RNBOsproRead(41, Value)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If
                Else
                    Value = CInt(DongleReg(41))
                End If
                Month = Fix(Value / 100)
                Day = Value - (Month * 100)

                If DongleReg Is Nothing Then
                    retCode = oSuperPro.RNBOsproRead(42, Value)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If
                Else
                    Value = CInt(DongleReg(42))
                End If
                Hour = Fix(Value / 100)
                Minute = Value - (Hour * 100)

                Dng.DateFrom = New Date(Year, Month, Day, Hour, Minute, 0)
            Else
                Dng.DateFrom = New Date(2100, 10, 15)
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(52, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(52))
            End If
            ' DateTo is decoded from cells 52 (year) and 53 (month*100+day) with no time part. An
            ' empty or out-of-range year cell gives the same fixed fallback date as DateFrom.
            If Value < &HFFFF AndAlso Value > 0 Then
                Year = Value

                If DongleReg Is Nothing Then
                    retCode = oSuperPro.RNBOsproRead(53, Value)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If
                Else
                    Value = CInt(DongleReg(53))
                End If
                Month = Fix(Value / 100)
                Day = Value - (Month * 100)

                Dng.DateTo = New Date(Year, Month, Day)
            Else
                Dng.DateTo = New Date(2100, 10, 15)
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(44, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(44))
            End If
            ' DateToDis uses cells 44 and 45 with the same year and month*100+day encoding and the
            ' same fallback date.
            If Value < &HFFFF AndAlso Value > 0 Then
                Year = Value

                If DongleReg Is Nothing Then
                    retCode = oSuperPro.RNBOsproRead(45, Value)
                    If retCode <> 0 Then
                        Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                    End If
                Else
                    Value = CInt(DongleReg(45))
                End If
                Month = Fix(Value / 100)
                Day = Value - (Month * 100)

                Dng.DateToDis = New Date(Year, Month, Day)
            Else
                Dng.DateToDis = New Date(2100, 10, 15)
            End If

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(46, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(46))
            End If
            ' CodeDis and Language, further down, are stored as raw cell values with no decoding.
            Dng.CodeDis = Value

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(61, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(61))
            End If
            ' 65535 marks an empty cell and becomes -1, while any other value, including 0, is
            ' kept as is. Cell 39, read next for the minutes, follows the same rule.
            If Value = 65535 Then
                Dng.RentPreviousHour = -1
            Else
                Dng.RentPreviousHour = Value
            End If
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(39, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(39))
            End If
            If Value = 65535 Then
                Dng.RentPreviousMinute = -1
            Else
                Dng.RentPreviousMinute = Value
            End If

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(63, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(63))
            End If
            Dng.Language = Value
            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(56, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(56))
            End If
            ' Cell 56 is a bit field read as text. ToBinary gives the binary digits (32 for a
            ' negative value), Right keeps the last 16, and CLng plus Format read them as decimal
            ' digits padded with zeros to 16 characters. For example, 6 gives "0000000000000110".
            ' Each flag occupies two bits and is on only for "01" or "10", so "00" and "11", as in
            ' an erased 65535, read as off.
            SerialStr = Format(CLng(Right(ToBinary(Value), 16)), "0000000000000000")
            Dng.APJViewer = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)

            ' After the lowest pair is removed, the next four bits choose the banner. "0001" or
            ' "0010" gives No, the four patterns with one bit set in each half give Along, and any
            ' other pattern, including "0000" and "1111", gives Across. With 6 the remaining
            ' digits end in "0001", so the result is No.
            If SerialStr.EndsWith("0001") OrElse SerialStr.EndsWith("0010") Then
                Dng.Banniere = BanniereType.No
            ElseIf SerialStr.EndsWith("0101") OrElse SerialStr.EndsWith("1001") OrElse SerialStr.EndsWith("1010") OrElse SerialStr.EndsWith("0110") Then
                Dng.Banniere = BanniereType.Along
            Else
                Dng.Banniere = BanniereType.Across
            End If
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 4)

            ' The following two-bit pairs, from low to high, hold Redway, Materials, Renovation,
            ' CompatibilityWithFull and Terrain. Each step drops the pair just read, so these must
            ' stay in this order.
            Dng.Redway = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)

            Dng.Materials = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)

            Dng.Renovation = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)

            Dng.CompatibilityWithFull = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)

            Dng.Terrain = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)

            '******
            If DongleReg Is Nothing Then
                retCode = oSuperPro.RNBOsproRead(37, Value)
                If retCode <> 0 Then
                    Throw (New Exception(General.cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!")))
                End If
            Else
                Value = CInt(DongleReg(37))
            End If
            ' Only the lowest pair of cell 37 is used, decoded with the same rule to give the
            ' ArchiWIZARD flag.
            SerialStr = Format(CLng(Right(ToBinary(Value), 16)), "0000000000000000")
            Dng.ArchiWIZARD = SerialStr.EndsWith("01") OrElse SerialStr.EndsWith("10")
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 2)
        Catch ex As Exception
            ' Cleanup applies only to the hardware path. The sub-license, if one was taken, is
            ' released before the main license, and then the session is cleaned up. Errors during
            ' this cleanup are ignored so that the original exception is the one passed to the
            ' caller.
            Try
                If DongleReg Is Nothing Then
                    If mHaveSubLicences = True Then
                        retCode = oSuperPro.RNBOsproReleaseLicense(31, 1)
                    End If
                    retCode = oSuperPro.RNBOsproReleaseLicense(0, 0)
                    oSuperPro.RNBOsproCleanup()
                End If
            Catch ex1 As Exception

            End Try
            Throw ex
        End Try
    End Sub


#End Region

#End Region

#End Region

#Region "Méthodes partagées de la classe HardDongle"
    ''' <summary>
    ''' The binary digits of Value, e.g. 5 gives "101" and -1 thirty-two "1".
    ''' </summary>
    Private Shared Function ToBinary(ByVal Value As Integer) As String
        Return Convert.ToString(Value, 2)
    End Function

    ''' <summary>
    ''' The value of a string of binary digits, e.g. "0000000000000101" gives 5.
    ''' </summary>
    Private Shared Function ToInteger(ByVal Binary As String) As Integer
        ' Convert.ToInt32 with base 2 accepts at most 32 digits; a 32-digit string starting with 1
        ' gives a negative result, and characters other than 0 and 1 make it throw.
        Return Convert.ToInt32(Binary, 2)
    End Function
#End Region

End Class
