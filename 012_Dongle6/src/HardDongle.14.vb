Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class HardDongle
	Implements IDisposable


''' <summary>
''' Allows users to update the value of the location life timer
''' </summary>
''' <param name="Dng">Identifier of the protection key</param>
''' <param name="CodeValue">Location timer value</param>
''' <remarks></remarks>
Private Sub SetCodeLocationHeure(ByRef Dng As DongleDef, ByVal CodeValue As String)

    Dim iSeed As Integer
    Dim Reference As Boolean
    Dim lsStr As String
    Dim iLongueurQuery As Integer
    Dim Query As Byte()
    Dim Response As Byte()
    Dim lServerAnswer As Byte()
    Dim NombreUniteTrouvee As Integer
    Dim lResult As Long
    Dim lUserDataBuffer As Integer

    Dim Boite As Superpro

    lResult = 0
    iLongueurQuery = 0
    Reference = False
    lsStr = ""
    ' Boite is created before On Error is armed, so the AnalyseErreur handler always has an object
    ' to call RNBOsproCleanup on. That holds even when the failure came from the code check or
    ' from the Actikey branch, where Boite is never initialized.
    Boite = New Superpro

    On Error GoTo AnalyseErreur
    ' MsgErr is reassigned before each stage, and the handler shows whatever it holds when an
    ' error occurs. The message therefore reflects the last stage entered, not the error number
    ' raised.
    MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
    ' The code is read by position: chars 3-7 hold the value expected on the lock now, chars 8-12
    ' the new value, and the last four must be 2047. For example XX00120655352047 expects 120 and
    ' writes 65535.
    If Microsoft.VisualBasic.Right(CodeValue, 4) <> "2047" Then
        Err.Raise(85)
    End If

    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

    ' Actikey_ObvaNex and any type not listed leave at once without writing and without a message;
    ' MsgErr is left set but never shown.
    Select Case Dng.Type
        Case TypeDongle.Actikey_ObvaNex
            Exit Sub

        Case TypeDongle.Actikey_SoftCAD
            lsStr = ""
            lResult = 0
            ' Probes key indices 0 to 10 through FindActikey. For each key found, function &H2C
            ' returns the serial as two words in var5 and var6, and the search stops at the first
            ' one equal to Dng.Serial.
            Do
                If FindActikey(False, lResult) Then
                    var1 = &H2C
                    var2 = &H3897
                    var3 = &HB79
                    var4 = (cfgLog)
                    var5 = &H0
                    var6 = &H0
                    var7 = &H0
                    var8 = &H0
                    ' cfgLog goes in as var4 and is replaced by each call's result, so every
                    ' cnrm_sft call in this branch passes on the value returned by the one before.
                    ' A call only counts as successful when cfgLog is non-zero and var1 comes back
                    ' as &HA17.
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If (cfgLog <> &H0 And var1 = &HA17) Then
                        ' A non-negative high word is shifted up by &H10000, the low word is
                        ' added, and the sum is padded to ten digits. For example var5 = 1 and
                        ' var6 = 2 give 65538, so lsStr = 0000065538.
                        If (var5 > -1) Then var5 = var5 * &H10000 Else var5 = (&H10000 - (var5)) * &H10000
                        If (var6 > -1) Then lsStr = Format((var5 + var6), "0000000000") Else lsStr = Format((var5 + (&H10000 - (var6))), "0000000000")
                        If lsStr = Dng.Serial Then Exit Do
                    End If
                End If
                var5 = &H0
                lResult = lResult + 1
            Loop Until lResult > 10
            ' lsStr keeps the last serial read in the loop, so this block runs when any key
            ' answered the serial read and is skipped only when none did.
            If Len(lsStr) > 0 Then
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                var1 = &HD
                var2 = &H3897
                var3 = &HB79
                var4 = (cfgLog)
                var5 = &H0
                var6 = &H0
                var7 = &H0
                var8 = &H1D
                ' Function &HD with var8 = &H1D reads the lock's current value into var7. It must
                ' equal chars 3-7 of the code, so a code made for another state of the lock is
                ' refused.
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = &H0 Or var1 <> &HA17 Then Err.Raise(85)
                If var7 <> (CDbl(Mid(CodeValue, 3, 5))) Then
                    MsgErr = cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time.")
                    Err.Raise(85)
                End If

                var1 = &HC
                var2 = &H3897
                var3 = &HB79
                var4 = (cfgLog)
                var5 = &H0
                var6 = &H0
                ' Function &HC writes the new value from chars 8-12 at &H1D; lsStr is reused to
                ' keep that value as text for the two writes that follow.
                var7 = CInt(Mid(CodeValue, 8, 5))
                lsStr = CStr(var7)
                var8 = &H1D
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = &H0 Or var1 <> &HA17 Then Err.Raise(85)
                var1 = &HC
                var2 = &H3897
                var3 = &HB79
                var4 = (cfgLog)
                var5 = &H0
                var6 = &H0
                ' The words at &H7 and &H1E get &HFFFF only when the new value is 65535 and 0
                ' otherwise, matching what the Sentinel branch does with cells 39 and 62.
                If CDbl(lsStr) = 65535 Then var7 = &HFFFF Else var7 = &H0
                var8 = &H7
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> &HA17) Then Err.Raise(85)
                var1 = &HC
                var2 = &H3897
                var3 = &HB79
                var4 = (cfgLog)
                var5 = &H0
                var6 = &H0
                If CDbl(lsStr) = 65535 Then var7 = &HFFFF Else var7 = &H0
                var8 = &H1E
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> &HA17) Then Err.Raise(85)
            End If

            ' Function &H3 runs after the search whether or not a write took place, but only on
            ' the normal path; an error jumps to AnalyseErreur and skips it.
            var1 = &H3
            var2 = &H3897
            var3 = &HB79
            var4 = (cfgLog)
            var5 = &H0
            var6 = &H0
            var7 = &H0
            var8 = &H0
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            Exit Sub

        Case TypeDongle.Sentinel
            ' The packet is formatted and initialized before any other call on Boite, and every
            ' later call in this branch works on it.
            Boite.RNBOsproFormatPacket()
            Boite.RNBOsproInitialize()

            ' mReseaux picks the network server held in mSentinelServer, otherwise local
            ' standalone mode. A non-zero status raises error 3, which is shown as the
            ' lock-not-found message set above.
            If mReseaux Then
                If Boite.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
                    Err.Raise(3)
                End If
            Else
                If Boite.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
                    Err.Raise(3)
                End If
            End If

            ' Exceptions thrown here are caught by On Error GoTo just like Err.Raise, so the label
            ' shows MsgErr rather than the exception's own text.
            If Boite.RNBOsproCheckTerminalService(1) <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            If Boite.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then
                Err.Raise(3)
            End If

            ' Walks the units found for 2368 while the status is 0 or 70, and each unit's cell 0
            ' must give 5510 plus six digits equal to Dng.Serial; cell 0 = 42 matches 5510000042.
            ' A good read sets the status to 0, so Exit Do leaves it at 0, and any other status
            ' that ends the walk means no match.
            NombreUniteTrouvee = Boite.RNBOsproFindFirstUnit(2368)
            Do While NombreUniteTrouvee = 0 Or NombreUniteTrouvee = 70
                If (Boite.RNBOsproRead(0, lUserDataBuffer) = 0) Then
                    NombreUniteTrouvee = 0
                    If Dng.Serial = "5510" & Format(lUserDataBuffer, "000000") Then Exit Do
                End If
                NombreUniteTrouvee = Boite.RNBOsproFindNextUnit()
            Loop
            If NombreUniteTrouvee <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            ' Rnd returns a value in [0, 1), so iSeed is a whole number from 1 to 10 that picks
            ' one query/response pair. The expected answer length is half the Length of that
            ' entry's query.
            iSeed = Int(10 * Rnd() + 1)
            Query = GetQueryData(iSeed)
            Response = GetResponseData(iSeed)
            lResult = 0
            iLongueurQuery = (QueryTable(iSeed).query.Length / 2)
            ReDim lServerAnswer(iLongueurQuery - 1)
            ' The status returned by RNBOsproQuery is not checked; only the byte comparison below
            ' decides whether the unit is accepted.
            Boite.RNBOsproQuery(8, Query, lServerAnswer, lResult, iLongueurQuery)
            Reference = True
            ' iSeed is reused as the byte index, and a single differing byte makes Reference False
            ' and raises error 3.
            For iSeed = 0 To iLongueurQuery - 1
                Reference = Reference AndAlso (lServerAnswer(iSeed) = Response(iSeed))
            Next
            If Reference = False Then Err.Raise(3)

            Boite.RNBOsproRead(61, lUserDataBuffer)
            ' Cell 61 must already hold the value in chars 3-7 of the code before anything is
            ' written.
            If lUserDataBuffer <> (CDbl(Mid(CodeValue, 3, 5))) Then
                MsgErr = cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time.")
                Err.Raise(85)
            End If
            MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

            ' For 65535 the same value goes to cells 61, 39 and 62. For any other value cell 61
            ' gets it, and a positive value is replaced by 0 for cells 39 and 62, so 00300 gives
            ' 300, 0, 0. Writes already done are not undone when a later one fails.
            lUserDataBuffer = CInt(Mid(CodeValue, 8, 5))
            If (lUserDataBuffer = 65535) Then
                If Boite.RNBOsproOverwrite(28068, -3781, 5831, 61, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
                If Boite.RNBOsproOverwrite(28068, -3781, 5831, 39, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
                If Boite.RNBOsproOverwrite(28068, -3781, 5831, 62, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
            Else
                If Boite.RNBOsproOverwrite(28068, -3781, 5831, 61, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
                If (lUserDataBuffer > 0) Then lUserDataBuffer = 0
                If Boite.RNBOsproOverwrite(28068, -3781, 5831, 39, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
                If Boite.RNBOsproOverwrite(28068, -3781, 5831, 62, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
            End If
            ' Cleanup runs here on success and again in AnalyseErreur on failure, so the packet is
            ' released on both paths of this branch.
            Boite.RNBOsproCleanup()
            Exit Sub
        Case Else
            Exit Sub
    End Select
    '$39 - 5 octets
    ' Date de fin location format DDMMA (A = unité d'année) ou bien 65535 = Sans location
    '$62 - 2 octets
    ' Nombre de jeton de location    ' 0 = Aucun ou 65535 = à vie
    '$61 - 2 octets
    ' Code pour vérifier que le numéro est affecté à ce logiciel (5831)
AnalyseErreur:
    ' On Error Resume Next keeps a failing cleanup from raising again. The error is reported only
    ' through the label and a beep, and the caller gets no sign of failure.
    On Error Resume Next
    Boite.RNBOsproCleanup()
    General.fDongle.lblMessage.Text = MsgErr
    Beep()
End Sub

''' <summary>
''' Allows users to update the value of the location life timer
''' </summary>
''' <param name="oSuperPro">Superpro library object</param>
''' <param name="CodeValue">Location timer value</param>
''' <remarks>returns TRUE on success, FALSE on failure</remarks>
Private Function SetCodeLocationHeure(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean

    Dim lValue As Integer

    ' This overload works on a Superpro the caller has already set up and placed on the right
    ' unit. It does no search, no query check and no cleanup; those stay with the caller.
    On Error GoTo AnalyseErreur
    MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
    If Microsoft.VisualBasic.Right(CodeValue, 4) <> "2047" Then
        Err.Raise(85)
    End If

    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
    '$39 - 5 octets
    ' Date de fin location format DDMMA (A = unité d'année) ou bien 65535 = Sans location
    '$62 - 2 octets    ' Nombre de jeton de location    ' 0 = Aucun ou 65535 = à vie
    '$61 - 2 octets
    ' Code pour vérifier que le numéro est affecté à ce logiciel (5831)
    oSuperPro.RNBOsproRead(61, lValue)
    ' Non-numeric text in chars 3-7 makes CDbl throw, and the handler reports that with the
    ' lock-not-found message set above. A mismatch reports the preceding-rent-time message
    ' instead.
    If lValue <> (CDbl(Mid(CodeValue, 3, 5))) Then
        MsgErr = cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time.")
        Err.Raise(85)
    End If

    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

    ' Same writes as the Sentinel branch of the Sub: 65535 goes to cells 61, 39 and 62, and any
    ' other value goes to cell 61 with positive values turned into 0 for 39 and 62.
    lValue = CInt(Mid(CodeValue, 8, 5))
    If (lValue = 65535) Then
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 61, lValue, 1) <> 0 Then Err.Raise(3)
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 39, lValue, 1) <> 0 Then Err.Raise(3)
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 62, lValue, 1) <> 0 Then Err.Raise(3)
    Else
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 61, lValue, 1) <> 0 Then Err.Raise(3)
        If (lValue > 0) Then lValue = 0
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 39, lValue, 1) <> 0 Then Err.Raise(3)
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 62, lValue, 1) <> 0 Then Err.Raise(3)
    End If

    ' True is returned only after all three overwrites report status 0.
    Return True

AnalyseErreur:
    ' The message is shown here as in the Sub, and False is also returned so the caller can act on
    ' the failure.
    On Error Resume Next

    General.fDongle.lblMessage.Text = MsgErr
    Beep()
    Return False

End Function

''' <summary>
''' Allows users to update the language parameter according to a submitted code
''' </summary>
''' <param name="Dng">[IN/OUT] object referencing hard lock parameters</param>
''' <param name="CodeValue">[IN] Value of the parameter to check</param>
''' <remarks>if code is OK, writes the value to the hard lock.
'''          on failure, displays the error message.
'''</remarks>
Private Sub SetCodeLanguage(ByRef Dng As DongleDef, ByVal CodeValue As String)

    Dim iSeed As Integer
    Dim Reference As Boolean
    Dim lsStr As String
    Dim iLongueurQuery As Integer
    Dim Query As Byte()
    Dim Response As Byte()
    Dim lServerAnswer As Byte()
    Dim NombreUniteTrouvee As Integer
    Dim lResult As Long
    Dim lUserDataBuffer As Integer

    Dim Boite As Superpro

    lResult = 0
    iLongueurQuery = 0
    Reference = False
    lsStr = ""
    Boite = New Superpro

    On Error GoTo AnalyseErreur
    MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
    ' Language codes must end with 7914. Chars 8-12 give the value to write, and unlike the
    ' rent-time codes the lock's current value is not checked.
    If Microsoft.VisualBasic.Right(CodeValue, 4) <> "7914" Then
        Err.Raise(85)
    End If

    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

    Select Case Dng.Type
        Case TypeDongle.Actikey_ObvaNex
            Exit Sub

        Case TypeDongle.Actikey_SoftCAD
            lsStr = ""
            lResult = 0
            ' Same serial search as in SetCodeLocationHeure: up to 11 key indices, stopping at the
            ' key whose two-word serial equals Dng.Serial.
            Do
                If FindActikey(False, lResult) Then
                    var1 = &H2C
                    var2 = &H3897
                    var3 = &HB79
                    var4 = (cfgLog)
                    var5 = &H0
                    var6 = &H0
                    var7 = &H0
                    var8 = &H0
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If (cfgLog <> &H0 And var1 = &HA17) Then
                        If (var5 > -1) Then var5 = var5 * &H10000 Else var5 = (&H10000 - (var5)) * &H10000
                        If (var6 > -1) Then lsStr = Format((var5 + var6), "0000000000") Else lsStr = Format((var5 + (&H10000 - (var6))), "0000000000")
                        If lsStr = Dng.Serial Then Exit Do
                    End If
                End If
                var5 = &H0
                lResult = lResult + 1
            Loop Until lResult > 10
            If Len(lsStr) > 0 Then
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                var1 = &HC
                var2 = &H3897
                var3 = &HB79
                var4 = (cfgLog)
                var5 = &H0
                var6 = &H0
                ' Function &HC writes chars 8-12 at &H1F in one call; cfgLog = 0 or var1 other
                ' than &HA17 counts as a failed write.
                var7 = CInt(Mid(CodeValue, 8, 5))
                var8 = &H1F
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> &HA17) Then Err.Raise(85)
            End If

            ' Runs on the normal Actikey path whether or not the write above happened.
            var1 = &H3
            var2 = &H3897
            var3 = &HB79
            var4 = (cfgLog)
            var5 = &H0
            var6 = &H0
            var7 = &H0
            var8 = &H0
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            Exit Sub

        Case TypeDongle.Sentinel
            ' Setup, server choice, unit search and query check follow the same steps as in
            ' SetCodeLocationHeure, and all must pass before anything is written.
            Boite.RNBOsproFormatPacket()
            Boite.RNBOsproInitialize()

            If mReseaux Then
                If Boite.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
                    Err.Raise(3)
                End If
            Else
                If Boite.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
                    Err.Raise(3)
                End If
            End If

            If Boite.RNBOsproCheckTerminalService(1) <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            If Boite.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then
                Err.Raise(3)
            End If

            NombreUniteTrouvee = Boite.RNBOsproFindFirstUnit(2368)
            Do While NombreUniteTrouvee = 0 Or NombreUniteTrouvee = 70
                If (Boite.RNBOsproRead(0, lUserDataBuffer) = 0) Then
                    NombreUniteTrouvee = 0
                    If Dng.Serial = "5510" & Format(lUserDataBuffer, "000000") Then Exit Do
                End If
                NombreUniteTrouvee = Boite.RNBOsproFindNextUnit()
            Loop
            If NombreUniteTrouvee <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            iSeed = Int(10 * Rnd() + 1)
            Query = GetQueryData(iSeed)
            Response = GetResponseData(iSeed)
            lResult = 0
            iLongueurQuery = (QueryTable(iSeed).query.Length / 2)
            ReDim lServerAnswer(iLongueurQuery - 1)
            Boite.RNBOsproQuery(8, Query, lServerAnswer, lResult, iLongueurQuery)
            Reference = True
            For iSeed = 0 To iLongueurQuery - 1
                Reference = Reference AndAlso (lServerAnswer(iSeed) = Response(iSeed))
            Next
            If Reference = False Then Err.Raise(3)

            MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
            ' The value from chars 8-12 is written to cell 63 alone. Non-numeric text makes CInt
            ' fail, and the handler then shows the writing-error message set just above.
            lUserDataBuffer = CInt(Mid(CodeValue, 8, 5))
            If Boite.RNBOsproOverwrite(28068, -3781, 5831, 63, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)

            Boite.RNBOsproCleanup()
            Exit Sub
        Case Else
            Exit Sub
    End Select
    '$63 - 2 octets
    ' Code pour vérifier que le numéro est affecté à ce logiciel (5831)
AnalyseErreur:
    ' Cleanup and the message run on every failure, and nothing is passed back to the caller.
    On Error Resume Next
    Boite.RNBOsproCleanup()
    General.fDongle.lblMessage.Text = MsgErr
    Beep()
End Sub

''' <summary>
''' Allows users to update the language parameter according to a submitted code
''' </summary>
''' <param name="oSuperPro">[IN/OUT] Reference to Superpro object </param>
''' <param name="CodeValue">[IN] Value of the parameter to check</param>
''' <remarks>Does NOT read the key. Applicable to Sentinel keys only (SuperPro library).
'''          Returns TRUE on success, FALSE on failure.
'''          WARNING : NO PARAMETER CHECKS ARE DONE : oSuperPro must NOT be NOTHING or uninitialized.
'''</remarks>
Private Function SetCodeLanguage(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean

    Dim lValue As Integer

    On Error GoTo AnalyseErreur
    MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
    ' There is no lock-not-found stage here. After the suffix check the only step is the write, so
    ' any failure past it shows the writing-error message.
    If Microsoft.VisualBasic.Right(CodeValue, 4) <> "7914" Then
        Err.Raise(85)
    End If


    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

    lValue = CInt(Mid(CodeValue, 8, 5))
    ' Cell 63 receives chars 8-12 as a whole number, and True follows only if the overwrite
    ' returns 0.
    If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 63, lValue, 1) <> 0 Then Err.Raise(3)


    Return True

AnalyseErreur:
    On Error Resume Next

    General.fDongle.lblMessage.Text = MsgErr
    Beep()
    Return False

End Function

''' <summary>
''' Allows users to update option 1 according to a submitted code
''' </summary>
''' <param name="Dng">[IN/OUT] object referencing hard lock parameters</param>
''' <param name="CodeValue">[IN] Value of the parameter to check</param>
''' <remarks>if code is OK, writes the value to the hard lock.
'''          on failure, displays the error message.
'''</remarks>
Private Sub SetCodeOption1(ByRef Dng As DongleDef, ByVal CodeValue As String)

    Dim iSeed As Integer
    Dim Reference As Boolean
    Dim lsStr As String
    Dim iLongueurQuery As Integer
    Dim Query As Byte()
    Dim Response As Byte()
    Dim lServerAnswer As Byte()
    Dim NombreUniteTrouvee As Integer
    Dim lResult As Long
    Dim lUserDataBuffer As Integer

    Dim Boite As Superpro

    lResult = 0
    iLongueurQuery = 0
    Reference = False
    lsStr = ""
    Boite = New Superpro

    On Error GoTo AnalyseErreur
    MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
    ' Option 1 codes must end with 1111. The value in chars 8-12 is written without checking the
    ' lock's current value.
    If Microsoft.VisualBasic.Right(CodeValue, 4) <> "1111" Then
        Err.Raise(85)
    End If

    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

    Select Case Dng.Type
        Case TypeDongle.Actikey_ObvaNex
            Exit Sub

        Case TypeDongle.Actikey_SoftCAD
            lsStr = ""
            lResult = 0
            ' The key search is the same as in the other Sub methods; only the target address &H18
            ' used below differs.
            Do
                If FindActikey(False, lResult) Then
                    var1 = &H2C
                    var2 = &H3897
                    var3 = &HB79
                    var4 = (cfgLog)
                    var5 = &H0
                    var6 = &H0
                    var7 = &H0
                    var8 = &H0
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If (cfgLog <> &H0 And var1 = &HA17) Then
                        If (var5 > -1) Then var5 = var5 * &H10000 Else var5 = (&H10000 - (var5)) * &H10000
                        If (var6 > -1) Then lsStr = Format((var5 + var6), "0000000000") Else lsStr = Format((var5 + (&H10000 - (var6))), "0000000000")
                        If lsStr = Dng.Serial Then Exit Do
                    End If
                End If
                var5 = &H0
                lResult = lResult + 1
            Loop Until lResult > 10
            If Len(lsStr) > 0 Then
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                var1 = &HC
                var2 = &H3897
                var3 = &HB79
                var4 = (cfgLog)
                var5 = &H0
                var6 = &H0
                var7 = CInt(Mid(CodeValue, 8, 5))
                var8 = &H18
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                ' A failed write raises error 85, which is shown with the writing-error message
                ' set before it.
                If cfgLog = &H0 Or var1 <> &HA17 Then Err.Raise(85)
            End If

            ' Also reached when no key answered the serial read; in that case nothing was written
            ' and no message is shown.
            var1 = &H3
            var2 = &H3897
            var3 = &HB79
            var4 = (cfgLog)
            var5 = &H0
            var6 = &H0
            var7 = &H0
            var8 = &H0
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            Exit Sub
        Case TypeDongle.Sentinel
            ' Setup and unit search repeat the other Sentinel branches, and the query check must
            ' pass before the write.
            Boite.RNBOsproFormatPacket()
            Boite.RNBOsproInitialize()

            If mReseaux Then
                If Boite.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
                    Err.Raise(3)
                End If
            Else
                If Boite.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
                    Err.Raise(3)
                End If
            End If

            If Boite.RNBOsproCheckTerminalService(1) <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            If Boite.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then
                Err.Raise(3)
            End If

            NombreUniteTrouvee = Boite.RNBOsproFindFirstUnit(2368)
            Do While NombreUniteTrouvee = 0 Or NombreUniteTrouvee = 70
                If (Boite.RNBOsproRead(0, lUserDataBuffer) = 0) Then
                    NombreUniteTrouvee = 0
                    If Dng.Serial = "5510" & Format(lUserDataBuffer, "000000") Then Exit Do
                End If
                NombreUniteTrouvee = Boite.RNBOsproFindNextUnit()
            Loop
            If NombreUniteTrouvee <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            iSeed = Int(10 * Rnd() + 1)
            Query = GetQueryData(iSeed)
            Response = GetResponseData(iSeed)
            lResult = 0
            iLongueurQuery = (QueryTable(iSeed).query.Length / 2)
            ReDim lServerAnswer(iLongueurQuery - 1)
            Boite.RNBOsproQuery(8, Query, lServerAnswer, lResult, iLongueurQuery)
            Reference = True
            For iSeed = 0 To iLongueurQuery - 1
                Reference = Reference AndAlso (lServerAnswer(iSeed) = Response(iSeed))
            Next
            If Reference = False Then Err.Raise(3)

            MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
            lUserDataBuffer = CInt(Mid(CodeValue, 8, 5))
            ' Option 1 is stored in cell 56 as the whole-number value of chars 8-12.
            If Boite.RNBOsproOverwrite(28068, -3781, 5831, 56, lUserDataBuffer, 1) <> 0 Then Err.Raise(3)
            Boite.RNBOsproCleanup()
            Exit Sub
        Case Else
            Exit Sub
    End Select

AnalyseErreur:
    ' As in the other methods, a failing cleanup is ignored, the last MsgErr is shown and the
    ' caller is not told.
    On Error Resume Next
    Boite.RNBOsproCleanup()
    General.fDongle.lblMessage.Text = MsgErr
    Beep()
End Sub

End Class
