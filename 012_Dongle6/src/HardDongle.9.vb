Option Strict Off
Option Explicit On

Partial Friend Class HardDongle
    Implements IDisposable


    ''' <summary>
    ''' Checks that CodeValue starts with 552149, then writes its last six digits to the dongle
    ''' described by Dng. For a SoftCAD Actikey the digits go out through cnrm_sft. For a Sentinel
    ''' key the unit is first located and checked with a query, then the value is written to cell
    ''' 34. An ObvaNex Actikey, or any type not listed, is left untouched. Failures show the current
    ''' MsgErr on fDongle and beep, and nothing is returned to the caller.
    ''' </summary>
    Private Sub SetCodeVersionAPC(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Dim Query As Integer
        Dim InjectionOK As Boolean
        Dim ResponseValue As Integer
        Dim ReponseCryptee() As Byte
        Dim lenreponse As Integer
        Dim IRet As Integer
        Dim Unit As Integer
        ' Index passed to FindActikey; the search tries indexes 0 through 10, so at most eleven
        ' units.
        Dim ICnt As Long

        Dim QuerySoftCadActikey As String
        Dim ResponseSerialNumberPart As Integer

        Dim CodeValueCheckPart() As Byte
        Dim Position As Long

        ' Offset handed to RNBOsproQuery; it is reset to zero again just before the query.
        Position = 0
        lenreponse = 0
        Dim CodeVers7() As Byte
        ' A new Superpro is created on each call. Only the Sentinel branch uses it, but the error
        ' handler calls its cleanup on every failure.
        Dim oSuperPro As New Superpro

        On Error GoTo ErrorSetCodeVersionSentinel

        ' MsgErr is set before each stage, so the handler reports the message of whichever stage
        ' raised. Err.Raise and Throw both land in the On Error handler.
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        ' Example: CodeValue "552149000123" passes this check, and its last six digits later give
        ' 123. A string shorter than six characters cannot match, so it raises here.
        If Left(CodeValue, 6) <> "552149" Then Err.Raise(85)

        ' From here until the write stage, any failure reports the lock-not-found text.
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex
                ' ObvaNex Actikeys get no write and no message here.
                Exit Sub

            Case TypeDongle.Actikey_SoftCAD

                QuerySoftCadActikey = ""

                ' Each index that FindActikey reports is asked for its serial. The loop stops at
                ' the first serial equal to Dng.Serial.
                For ICnt = 0 To 10
                    If FindActikey(False, ICnt) Then
                        var1 = 44
                        var2 = 14487
                        var3 = 2937
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0

                        ' cfgLog goes in through var4 and is replaced by the call's result. The
                        ' code then reads var1, var5 and var6 back, continuing only when cfgLog is
                        ' nonzero and var1 comes back as 2583.
                        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                        If cfgLog Then
                            If var1 = 2583 Then
                                If var5 > -1 Then
                                    ' The serial is the high word times 65536 plus the low word,
                                    ' padded to ten digits. Example: var5 = 1 and var6 = 2 give
                                    ' 65538, formatted as "0000065538".
                                    var5 = var5 * 65536
                                Else
                                    var5 = (65536 - var5) * 65536
                                End If

                                If var6 > -1 Then
                                    QuerySoftCadActikey = Format(var5 + var6, "0000000000")
                                Else
                                    ' A negative low word is added as 65536 minus its value.
                                    ' Example: var6 = -5 adds 65541.
                                    QuerySoftCadActikey = Format(var5 + (65536 - var6), "0000000000")
                                End If

                                If QuerySoftCadActikey = Dng.Serial Then Exit For
                            End If
                        End If
                    End If

                    ' var5 is cleared after every index, so a value from one unit is not carried
                    ' into the next call.
                    var5 = 0
                Next

                ' The write is attempted whenever some unit produced a serial string. If no unit
                ' answered, the write is skipped but Close below still runs.
                If Len(QuerySoftCadActikey) > 0 Then

                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                    ' var7 carries the last six digits of CodeValue as a number. var8 is 2 here
                    ' and 22 in SetCodeVersionS3D, which is how the two SoftCAD writes differ.
                    var1 = 12    'SetRemoteData
                    var2 = 14487
                    var3 = 2937
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = CInt(Right(CodeValue, 6))
                    var8 = 2

                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                    ' Either a zero handle or a var1 other than 2583 counts as a failed write and
                    ' reports the write error.
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)

                End If

                ' Close runs on the normal SoftCAD path. A raised error skips it, since the
                ' handler only cleans up the SuperPro object.
                var1 = 3    'Close
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)


            Case HardDongle.TypeDongle.Sentinel

                ' Setup order: format the packet, initialize, choose the server, check terminal
                ' service, then set the developer code before any unit search. A nonzero result
                ' from these calls is treated as failure.
                oSuperPro.RNBOsproFormatPacket()
                oSuperPro.RNBOsproInitialize()

                ' In network mode (mReseaux) the configured mSentinelServer is contacted;
                ' otherwise the fixed standalone license name is used.
                If mReseaux Then
                    If oSuperPro.RNBOsproSetContactServer(mSentinelServer) Then Err.Raise(3)
                Else
                    '*****************************************************************************************************************************
                    'pour la version 7.0 d'obvanex donner un nom à la license RNBO_STANDALONE
                    '*****************************************************************************************************************************
                    If oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") Then Err.Raise(3)
                End If

                ' The thrown exception is caught by the On Error handler. The handler shows
                ' MsgErr, which already holds the same lock-not-found text at this point.
                If oSuperPro.RNBOsproCheckTerminalService(1) Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                If oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) Then Err.Raise(3)

                'Recherche d'une cle versailles (grande série + modèle 2000 )
                IRet = oSuperPro.RNBOsproFindFirstUnit(2368)

                ' Search continues while the find status is SP_SUCCESS or 70. Cell 0 of each unit
                ' is read and prefixed with 5510 to rebuild the serial. Example: cell 0 = 1234
                ' gives "5510001234".
                Do While IRet = SP_SUCCESS Or IRet = 70
                    If oSuperPro.RNBOsproRead(0, ResponseSerialNumberPart) = SP_SUCCESS Then
                        IRet = SP_SUCCESS

                        'Num de série unique
                        If Dng.Serial = ("5510" & Format(ResponseSerialNumberPart, "000000")) Then Exit Do
                    End If

                    ' If reading cell 0 fails, that unit is skipped and the search moves on.
                    IRet = oSuperPro.RNBOsproFindNextUnit()
                Loop

                ' Reaching here without a match means FindNextUnit returned some other status, so
                ' the key is reported as missing.
                If IRet <> SP_SUCCESS Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                ' Rnd is in [0,1), so Query is an integer from 1 to 10. It picks both the
                ' challenge and its expected answer.
                Query = Int((10 * Rnd()) + 1)
                CodeVers7 = GetQueryData(Query)

                ReponseCryptee = GetResponseData(Query)

                'Lecture de la réponse
                Position = 0

                ' The query is held as hex text, so its byte count is half its length. Example: 16
                ' hex characters give 8 bytes.
                lenreponse = CInt(QueryTable(Query).query.Length / 2)    '2 car hexa representent 1 byte

                ' The upper bound is lenreponse - 1, so the buffer holds exactly lenreponse bytes
                ' for RNBOsproQuery to fill.
                ReDim CodeValueCheckPart(lenreponse - 1)

                'Decrypter le code
                oSuperPro.RNBOsproQuery(8, CodeVers7, CodeValueCheckPart, Position, CShort(lenreponse))

                ' The key passes only if every returned byte equals the expected response. After
                ' the first mismatch InjectionOK stays False for the rest of the loop.
                InjectionOK = True

                For Unit = 0 To lenreponse - 1
                    If InjectionOK = True Then
                        InjectionOK = CBool(CodeValueCheckPart(Unit) = ReponseCryptee(Unit))
                    End If
                Next Unit

                If InjectionOK = False Then Err.Raise(3)

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                'Version du logiciel
                ResponseValue = CInt(Right(CodeValue, 6))
                ' A code ending in 000000 is written as -1 rather than 0.
                If ResponseValue = 0 Then ResponseValue = -1

                ' The three fixed words are passed as-is with cell 34 and the value. A nonzero
                ' result means the overwrite failed and reports the write error.
                If oSuperPro.RNBOsproOverwrite(&H6DA4, -&HEC5, &H16C7, 34, ResponseValue, 1) Then
                    'User variables page
                    Err.Raise(3)
                End If

                ' Cleanup on the success path; the handler repeats it on failure.
                oSuperPro.RNBOsproCleanup()

        End Select

        Exit Sub

' Resume Next keeps a failing cleanup or label update from re-entering the handler. The user sees
' only the MsgErr text and a beep.
ErrorSetCodeVersionSentinel:
        On Error Resume Next

        oSuperPro.RNBOsproCleanup()

        fDongle.lblMessage.Text = MsgErr

        Beep()

        Exit Sub
    End Sub

    ''' <summary>
    ''' Overload working on a Superpro the caller already holds. It does the prefix check and the
    ''' cell-34 overwrite only, with no search, query check or cleanup, so that session stays with
    ''' the caller. Returns True on success; on failure it shows MsgErr, beeps and returns False.
    ''' </summary>
    Private Function SetCodeVersionAPC(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim ResponseValue As Integer

        On Error GoTo SetCodeVersionError

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        If Left(CodeValue, 6) <> "552149" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        ' Non-numeric trailing digits make CInt raise, which reaches the handler with the
        ' write-error message.
        ResponseValue = CInt(Right(CodeValue, 6))
        If ResponseValue = 0 Then ResponseValue = -1

        If oSuperPro.RNBOsproOverwrite(&H6DA4, -&HEC5, &H16C7, 34, ResponseValue, 1) Then
            'User variables page
            Err.Raise(3)
        End If

        Return True

SetCodeVersionError:
        On Error Resume Next

        fDongle.lblMessage.Text = MsgErr

        Beep()

        Return False
    End Function

    ''' <summary>
    ''' Same steps as SetCodeVersionAPC, but it requires the prefix 316459, sends var8 = 22 on the
    ''' SoftCAD path and writes Sentinel cell 54. Failures are reported only through the fDongle
    ''' label and a beep.
    ''' </summary>
    Private Sub SetCodeVersionS3D(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Dim Query As Integer
        Dim InjectionOK As Boolean
        Dim ResponseValue As Integer
        Dim ReponseCryptee() As Byte
        Dim lenreponse As Integer
        Dim IRet As Integer
        Dim Unit As Integer
        Dim ICnt As Long

        Dim QuerySoftCadActikey As String
        Dim ResponseSerialNumberPart As Integer

        Dim CodeValueCheckPart() As Byte
        Dim Position As Long

        Position = 0
        lenreponse = 0
        Dim CodeVers7() As Byte
        Dim oSuperPro As New Superpro

        On Error GoTo ErrorSetCodeVersionSentinel

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        ' Example: "316459000007" passes and later yields the value 7.
        If Left(CodeValue, 6) <> "316459" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex
                Exit Sub

            Case TypeDongle.Actikey_SoftCAD

                QuerySoftCadActikey = ""

                ' Serial search identical to the APC version, up to eleven Actikey indexes and an
                ' early exit on a match with Dng.Serial.
                For ICnt = 0 To 10
                    If FindActikey(False, ICnt) Then
                        var1 = 44
                        var2 = 14487
                        var3 = 2937
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0

                        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                        If cfgLog Then
                            If var1 = 2583 Then
                                If var5 > -1 Then
                                    var5 = var5 * 65536
                                Else
                                    ' Negative high word handled as in SetCodeVersionAPC: (65536 -
                                    ' var5) times 65536.
                                    var5 = (65536 - var5) * 65536
                                End If

                                If var6 > -1 Then
                                    QuerySoftCadActikey = Format(var5 + var6, "0000000000")
                                Else
                                    QuerySoftCadActikey = Format(var5 + (65536 - var6), "0000000000")
                                End If

                                If QuerySoftCadActikey = Dng.Serial Then Exit For
                            End If
                        End If
                    End If

                    var5 = 0
                Next

                ' Writes whenever a serial string was produced, then Close runs regardless.
                If Len(QuerySoftCadActikey) > 0 Then

                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                    var1 = 12    'SetRemoteData
                    var2 = 14487
                    var3 = 2937
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = CInt(Right(CodeValue, 6))
                    ' 22 is the only parameter that differs from the APC SoftCAD write.
                    var8 = 22

                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)
                End If

                var1 = 3    'Close
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                ' Close on the normal SoftCAD path; the handler does not repeat it.
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

            Case HardDongle.TypeDongle.Sentinel

                oSuperPro.RNBOsproFormatPacket()
                oSuperPro.RNBOsproInitialize()

                If mReseaux Then
                    If oSuperPro.RNBOsproSetContactServer(mSentinelServer) Then Err.Raise(3)
                Else
                    '*****************************************************************************************************************************
                    'pour la version 7.0 d'obvanex donner un nom à la license RNBO_STANDALONE
                    '*****************************************************************************************************************************
                    If oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") Then Err.Raise(3)
                End If

                ' Caught by the On Error handler, which shows MsgErr rather than the exception
                ' text.
                If oSuperPro.RNBOsproCheckTerminalService(1) Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                If oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) Then Err.Raise(3)

                'Recherche d'une cle versailles (grande série + modèle 2000 )
                IRet = oSuperPro.RNBOsproFindFirstUnit(2368)

                ' Serial matching rebuilds "5510" plus the six-digit value of cell 0, as in the
                ' APC version.
                Do While IRet = SP_SUCCESS Or IRet = 70
                    If oSuperPro.RNBOsproRead(0, ResponseSerialNumberPart) = SP_SUCCESS Then
                        IRet = SP_SUCCESS

                        'Num de série unique
                        If Dng.Serial = ("5510" & Format(ResponseSerialNumberPart, "000000")) Then Exit Do
                    End If

                    IRet = oSuperPro.RNBOsproFindNextUnit()
                Loop

                If IRet <> SP_SUCCESS Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                ' Random challenge index from 1 to 10, chosen fresh on each call.
                Query = Int((10 * Rnd()) + 1)
                CodeVers7 = GetQueryData(Query)

                ReponseCryptee = GetResponseData(Query)

                'Lecture de la réponse
                Position = 0

                lenreponse = CInt(QueryTable(Query).query.Length / 2)    '2 car hexa representent 1 byte

                ReDim CodeValueCheckPart(lenreponse - 1)

                'Decrypter le code
                oSuperPro.RNBOsproQuery(8, CodeVers7, CodeValueCheckPart, Position, CShort(lenreponse))

                InjectionOK = True

                ' Byte-by-byte comparison; a single mismatch fails the key check.
                For Unit = 0 To lenreponse - 1
                    If InjectionOK = True Then
                        InjectionOK = CBool(CodeValueCheckPart(Unit) = ReponseCryptee(Unit))
                    End If
                Next Unit

                If InjectionOK = False Then Err.Raise(3)

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                'difference de numero de version
                ResponseValue = CInt(Right(CodeValue, 6))
                ' Zero becomes -1 here too, so this path does not write 0.
                If ResponseValue = 0 Then ResponseValue = -1

                ' Cell 54 is written here, where the APC versions use cell 34.
                If oSuperPro.RNBOsproOverwrite(&H6DA4, -&HEC5, &H16C7, 54, ResponseValue, 1) Then
                    'User variables page
                    Err.Raise(3)
                End If

                oSuperPro.RNBOsproCleanup()

        End Select

        Exit Sub

ErrorSetCodeVersionSentinel:
        On Error Resume Next

        oSuperPro.RNBOsproCleanup()

        fDongle.lblMessage.Text = MsgErr

        Beep()

        Exit Sub
    End Sub

    ''' <summary>
    ''' Overload doing only the prefix check and the cell-54 overwrite on the caller's Superpro. It
    ''' returns True on success and False after showing MsgErr.
    ''' </summary>
    Private Function SetCodeVersionS3D(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim ResponseValue As Integer

        On Error GoTo SetCodeVersionError

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        If Left(CodeValue, 6) <> "316459" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        ResponseValue = CInt(Right(CodeValue, 6))
        ' Same zero-to-minus-one mapping as the Sentinel branch above.
        If ResponseValue = 0 Then ResponseValue = -1

        If oSuperPro.RNBOsproOverwrite(&H6DA4, -&HEC5, &H16C7, 54, ResponseValue, 1) Then
            'User variables page
            Err.Raise(3)
        End If

        Return True

SetCodeVersionError:
        On Error Resume Next

        fDongle.lblMessage.Text = MsgErr

        Beep()

        Return False
    End Function

    ''' <summary>
    ''' Checks the prefix 212321, then merges the code's last digits into an existing version number
    ''' instead of replacing it. An ObvaNex Actikey is found with cnrm, its old version and
    ''' reference are read, and a new version is written back. A Sentinel key has cell 15 read and
    ''' rewritten. SoftCAD Actikeys exit with no change.
    ''' </summary>
    Private Sub SetCodeModuleDevisCAD(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Dim Query As Integer
        Dim InjectionOK As Boolean
        Dim ResponseValue As Integer
        Dim ReponseCryptee() As Byte
        Dim lenreponse As Integer
        Dim IRet As Integer
        Dim Unit As Integer
        Dim ICnt As Long

        Dim ResponseSerialNumberPart As Integer

        Dim CodeValueCheckPart() As Byte
        Dim Position As Long

        Position = 0
        lenreponse = 0
        Dim CodeVers7() As Byte
        Dim VersionNumber As String = ""
        Dim QuerySerialNumber As String = ""
        Dim oSuperPro As New Superpro

        On Error GoTo ErrorSetCodeVersionSentinel

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        If Left(CodeValue, 6) <> "212321" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex

                QuerySerialNumber = ""

                For ICnt = 0 To 10
                    ' Unlike the SoftCAD search, FindActikey is called with True here. The pair
                    ' 14410/2330 and the marker 1718 take the place of those used with cnrm_sft.
                    If FindActikey(True, ICnt) Then
                        var1 = 44
                        var2 = 14410
                        var3 = 2330
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0

                        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                        If cfgLog Then
                            If var1 = 1718 Then
                                If var5 > -1 Then
                                    var5 = var5 * 65536
                                Else
                                    var5 = (65536 - var5) * 65536
                                End If

                                If var6 > -1 Then
                                    QuerySerialNumber = Format(var5 + var6, "0000000000")
                                Else
                                    QuerySerialNumber = Format(var5 + (65536 - var6), "0000000000")
                                End If

                                ' Stops at the first unit whose ten-digit serial equals
                                ' Dng.Serial.
                                If QuerySerialNumber = Dng.Serial Then Exit For
                            End If
                        End If
                    End If

                    var5 = 0
                Next

                ' Update only runs if some unit produced a serial; Close below runs in either
                ' case.
                If Len(QuerySerialNumber) > 0 Then

                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                    var1 = 35    'Read the version part
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 0
                    ' After this read, var5 holds the old version and var6 the old reference, both
                    ' used to build the write.
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)

                    'Récupération de l'ancienne ref dans la license point
                    QuerySerialNumber = CStr(var6)

                    'recuperation de l'ancien numéro de version licence point
                    VersionNumber = Format(var5, "00000")

                    var1 = 34    'Version et la version 005xx , qui correspond familièrement à la version 00.5xx (ex. 00.500)
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    ' Keeps digits 3-4 of the old five-digit version and appends the code value.
                    ' Example: var5 = 512 gives "00512"; with code 3 this yields "05513", i.e.
                    ' 5513. A code value of 12 yields 55112.
                    var6 = CInt("05" & Mid(VersionNumber, 3, 2) & Format(CInt(Right(CodeValue, 6)), "0"))
                    ' The reference read back earlier is sent unchanged with the new version.
                    var7 = CInt(QuerySerialNumber)
                    var8 = 0

                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)

                    If var1 <> 1718 Then Err.Raise(85)
                End If

                var1 = 3    'Close
                var2 = 14410
                var3 = 2330
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                ' Close on the normal ObvaNex path; errors skip it.
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

            Case TypeDongle.Actikey_SoftCAD
                ' SoftCAD Actikeys get no change and no message.
                Exit Sub

            Case HardDongle.TypeDongle.Sentinel

                oSuperPro.RNBOsproFormatPacket()
                oSuperPro.RNBOsproInitialize()

                If mReseaux Then
                    If oSuperPro.RNBOsproSetContactServer(mSentinelServer) Then Err.Raise(3)
                Else
                    '*****************************************************************************************************************************
                    'pour la version 7.0 d'obvanex donner un nom à la license RNBO_STANDALONE
                    '*****************************************************************************************************************************
                    If oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") Then Err.Raise(3)
                End If

                If oSuperPro.RNBOsproCheckTerminalService(1) Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                If oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) Then Err.Raise(3)

                'Recherche d'une cle versailles (grande série + modèle 2000 )
                IRet = oSuperPro.RNBOsproFindFirstUnit(2368)

                ' Same Sentinel unit search as the version setters, matching "5510" plus cell 0.
                Do While IRet = SP_SUCCESS Or IRet = 70
                    If oSuperPro.RNBOsproRead(0, ResponseSerialNumberPart) = SP_SUCCESS Then
                        IRet = SP_SUCCESS

                        'Num de série unique
                        If Dng.Serial = ("5510" & Format(ResponseSerialNumberPart, "000000")) Then Exit Do
                    End If

                    IRet = oSuperPro.RNBOsproFindNextUnit()
                Loop

                If IRet <> SP_SUCCESS Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))


                Query = Int((10 * Rnd()) + 1)
                CodeVers7 = GetQueryData(Query)

                ReponseCryptee = GetResponseData(Query)

                'Lecture de la réponse
                Position = 0

                ' Expected answer length in bytes, half the hex query length.
                lenreponse = CInt(QueryTable(Query).query.Length / 2)    '2 car hexa representent 1 byte

                ReDim CodeValueCheckPart(lenreponse - 1)

                'Decrypter le code
                oSuperPro.RNBOsproQuery(8, CodeVers7, CodeValueCheckPart, Position, CShort(lenreponse))

                InjectionOK = True

                For Unit = 0 To lenreponse - 1
                    If InjectionOK = True Then
                        InjectionOK = CBool(CodeValueCheckPart(Unit) = ReponseCryptee(Unit))
                    End If
                Next Unit

                ' A mismatched answer reports the lock-not-found message, since MsgErr has not yet
                ' changed.
                If InjectionOK = False Then Err.Raise(3)

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                'lit le numero de version 00.5xx avec xx correspond à un version intermediaire jusqu'au prochain incrément familier de la version
                If oSuperPro.RNBOsproRead(15, ResponseValue) <> SP_SUCCESS Then

                    'User variables Page
                    Err.Raise(3)

                End If

                ' Keeps the hundreds of cell 15 and adds the code value, then the result is
                ' written back to cell 15. Example: cell 15 = 512 and code 3 give 500 + 3 = 503. A
                ' code value of 150 gives 650, because the value is added rather than limited to
                ' two digits.
                ResponseValue = CInt(Int(ResponseValue / 100) * 100 + CInt(Format(CInt(Right(CodeValue, 6)), "00")))

                'Numéro de la license point
                If oSuperPro.RNBOsproOverwrite(&H6DA4, -&HEC5, &H16C7, 15, ResponseValue, 1) Then Err.Raise(3)

                ' Cleanup on success; the handler below repeats it on failure.
                oSuperPro.RNBOsproCleanup()

        End Select

        Exit Sub

ErrorSetCodeVersionSentinel:
        On Error Resume Next

        oSuperPro.RNBOsproCleanup()

        fDongle.lblMessage.Text = MsgErr

        ' No Exit Sub is needed here; control falls through to End Sub.
        Beep()

    End Sub

    ''' <summary>
    ''' Overload applying the same cell-15 merge on the caller's Superpro without search, query
    ''' check or cleanup. It returns True on success and False after showing MsgErr.
    ''' </summary>
    Private Function SetCodeModuleDevisCAD(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim ResponseValue As Integer

        On Error GoTo SetCodeVersionError

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        If Left(CodeValue, 6) <> "212321" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        'Lit le numéro de la version 00.5xx avec xx correspond à une version intermediaire jusqu'au prochain incrément familier de la version
        If oSuperPro.RNBOsproRead(15, ResponseValue) <> SP_SUCCESS Then

            'User variables Page
            Err.Raise(3)


        End If

        ' Same merge as the Sentinel branch: hundreds kept, code value added. Example: 498 with
        ' code 7 gives 407.
        ResponseValue = CInt(Int(ResponseValue / 100) * 100 + CInt(Format(CInt(Right(CodeValue, 6)), "00")))

        If oSuperPro.RNBOsproOverwrite(&H6DA4, -&HEC5, &H16C7, 15, ResponseValue, 1) Then

            'User variables Page
            Err.Raise(3)

        End If

        Return True

SetCodeVersionError:
        On Error Resume Next

        ' Shows the write-error or invalid-code text depending on where the failure occurred.
        fDongle.lblMessage.Text = MsgErr

        Beep()

        Return False

    End Function

End Class
