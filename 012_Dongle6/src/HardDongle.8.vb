Option Strict Off
Option Explicit On

Imports NewSentinel

Partial Friend Class HardDongle

    Implements IDisposable

    ''' <summary>
    ''' Writes a new code-version value into a hardware lock, but only after the supplied code
    ''' starts with this product's fixed prefix. Each Sub finds and opens the lock itself, while the
    ''' Boolean Function of the same name only does the read-modify-write on a Superpro its caller
    ''' has already opened. The three products differ in prefix, in Sentinel cell (16, 18 or 17)
    ''' and, where present, in how the Actikey value is packed. MsgErr is set before each stage, so
    ''' the handler shows the failing stage's text on fDongle.lblMessage and then beeps.
    ''' </summary>
    Private Sub SetCodeVersionKutchCAD(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Const Multi As Integer = 65536
        Dim lpSerial As Long
        Dim ConstString As Integer
        Dim Offset As String
        Dim QueryLength As Integer
        Dim REP As Boolean
        Dim DWORD As Integer
        Dim Query As Byte()
        Dim Response As Byte()
        Dim Retour() As Byte
        Dim iSuperPro As NewSentinel.Superpro

        lpSerial = 0
        ConstString = 0
        REP = False
        Offset = ""
        Dim tmp As Object = Nothing
        iSuperPro = New NewSentinel.Superpro

        On Error GoTo Err

        ' MsgErr is reassigned before each stage, so whichever stage raises, the handler at Err
        ' shows that stage's text.
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' A code whose first six characters differ from this product's prefix is rejected before
        ' any lock is touched; this includes a code shorter than six characters.
        If Left(CodeValue, 6) <> "102349" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        ' Only Actikey_ObvaNex and Sentinel locks are written; Actikey_SoftCAD and any other type
        ' leave silently, without a message.
        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex

                'modification de la version de code
                tmp = ""
                ' Tries lock indices 0 to 10 and stops at the first whose serial matches
                ' Dng.Serial; tmp keeps the last serial that was read, so it stays empty only if
                ' no lock answered successfully.
                For lpSerial = 0 To 10
                    If FindActikey(True, lpSerial) Then

                        'écriture du code
                        var1 = 44 'Read contest
                        var2 = 14410
                        var3 = 2330
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0

                        ' cnrm receives the current handle in var4 and returns the next one into
                        ' cfgLog; a zero return means the call failed, and on success var1 is
                        ' expected to come back as 1718.
                        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                        If cfgLog <> 0 Then
                            If var1 = 1718 Then
                                If var5 > -1 Then
                                    ' Rebuilds the serial from two halves: var5 is the high part
                                    ' scaled by 65536 and var6 is the low part. For example, var5
                                    ' = 2 and var6 = 100 give 2 * 65536 + 100 = 131172, formatted
                                    ' as "0000131172"; a negative half goes through the Multi -
                                    ' value form in the Else branches.
                                    var5 = var5 * Multi
                                Else
                                    var5 = (Multi - var5) * Multi
                                End If

                                If var6 > -1 Then
                                    tmp = Format(var5 + var6, "0000000000")
                                Else
                                    tmp = Format(var5 + (Multi - var6), "0000000000")
                                End If

                                ' The comparison is with a ten-digit zero-padded string, so
                                ' Dng.Serial must be stored with the same padding to match.
                                If tmp = Dng.Serial Then Exit For

                            End If
                        End If

                    End If
                    var5 = 0
                Next lpSerial

                ' The write goes to whichever lock FindActikey opened last, which is the matching
                ' one when the loop exited early.
                If Len(tmp) > 0 Then

                    'écriture du code
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 35 'Write Var0
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 0

                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)

                    ' tmp is reused here to carry var5 from the read into var6 of the next call.
                    ' Offset is var6 padded to six digits, so its digits can be picked by
                    ' position.
                    tmp = var5
                    Offset = Format(var6, "000000")

                    var1 = 34 'read var3
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = tmp
                    ' Replaces the middle two digits of Offset with the code's last six digits
                    ' read as a number, keeping Offset's first two and last two. Example: Offset
                    ' "123456" and code "102349000007" give 12 * 10000 + ("07" * 100 + 56) =
                    ' 120000 + 756 = 120756.
                    var7 = CInt(Mid(Offset, 1, 2)) * 10000 + CInt(Format(CInt(Right(CodeValue, 6)), "00") * 100 + CInt(Mid(Offset, 5, 2)))
                    var8 = 0
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)

                End If

                'fermeture du driver
                var1 = 3
                var2 = 14410
                var3 = 2330
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                ' This call runs whether or not a matching lock was found, and cfgLog receives the
                ' handle it returns.
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                Exit Sub

            Case TypeDongle.Actikey_SoftCAD
                Exit Sub

            Case TypeDongle.Sentinel

                Dim iRetour As Integer
                ' The Superpro is formatted and initialised before the contact server is set;
                ' mReseaux chooses between the configured network server and standalone mode.
                iSuperPro.RNBOsproFormatPacket()
                iSuperPro.RNBOsproInitialize()
                If mReseaux = True Then
                    iRetour = iSuperPro.RNBOsproSetContactServer(mSentinelServer)
                    If iRetour <> 0 Then Err.Raise(3)
                Else
                    iRetour = iSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE")
                    If iRetour <> 0 Then Err.Raise(3)
                End If
                ' Under On Error GoTo, this thrown exception is routed to Err as well, so the user
                ' sees MsgErr, which at this point holds the lock-not-found text.
                If iSuperPro.RNBOsproCheckTerminalService(1) <> 0 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                ' The developer code from CodeTunnelingSentinel is set before any unit search.
                If iSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then Err.Raise(3)
                Dim iRetourDriver As Integer
                ' Walks the units found for this ID, accepting status 70 as well as 0. Each unit's
                ' cell 0 is read and compared with Dng.Serial as "5510" plus six zero-padded
                ' digits; a cell value of 4321 gives "5510004321".
                iRetourDriver = iSuperPro.RNBOsproFindFirstUnit(2368)
                While iRetourDriver = 0 OrElse iRetourDriver = 70
                    iRetour = iSuperPro.RNBOsproRead(0, DWORD)
                    If iRetour = 0 Then
                        iRetourDriver = 0
                        ' Leaving here keeps iRetourDriver at 0, so the check after the loop
                        ' passes; otherwise the loop ends when FindNextUnit returns any status
                        ' other than 0 or 70.
                        If Dng.Serial = "5510" & Format(DWORD, "000000") Then Exit While
                    End If
                    iRetourDriver = iSuperPro.RNBOsproFindNextUnit
                End While
                ' A nonzero status means every unit was tried without a serial match.
                If iRetourDriver <> 0 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                'modification de la version de code
                QueryLength = CInt(Int((10 * Rnd()) + 1))
                ' QueryLength is a random integer from 1 to 10 and selects one query and its
                ' expected response from the tables.
                Query = GetQueryData(QueryLength)
                Response = GetResponseData(QueryLength)
                lpSerial = 0
                ' The number of bytes compared is half the character length of the selected table
                ' query, and Retour is sized to exactly that count.
                ConstString = CInt(QueryTable(QueryLength).query.Length / 2)
                ReDim Retour(ConstString - 1)

                ' The query targets cell 80 / 10, which evaluates to 8, and the unit's answer is
                ' written into Retour.
                iSuperPro.RNBOsproQuery(80 / 10, Query, Retour, lpSerial, ConstString)
                REP = True
                ' REP turns False at the first differing byte and stays False, so the write below
                ' runs only when every returned byte equals the expected response.
                For QueryLength = 0 To ConstString - 1
                    REP = If(REP = True AndAlso Retour(QueryLength) = Response(QueryLength), True, False)
                Next QueryLength
                If REP = False Then Err.Raise(3)
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                'lecture de la variable à lire
                If iSuperPro.RNBOsproRead(16, DWORD) <> 0 Then Err.Raise(3)
                ' Keeps the last two decimal digits of cell 16 and places the code's last six
                ' digits, read as a number, above them. Example: cell value 345 formats as "0345",
                ' so 45 is kept, and code "102349000012" gives 12 * 100 + 45 = 1245, which is then
                ' written back to cell 16.
                DWORD = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(DWORD, "0000"), 2))
                'écriture du code
                If iSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 16, DWORD, 1) <> 0 Then Err.Raise(3)
                ' The success path releases the Sentinel session here; the error path also
                ' releases it, under Resume Next.
                iSuperPro.RNBOsproCleanup()
                Exit Sub

            Case Else
                Exit Sub

        End Select

' Reached only through an error, because every Case exits before this label.
Err:
        ' Resume Next stops a failing cleanup or label update from raising again, so the message
        ' and beep still happen.
        On Error Resume Next
        iSuperPro.RNBOsproCleanup()
        fDongle.lblMessage.Text = MsgErr
        Beep()

    End Sub

    ''' <summary>
    ''' Does the same cell-16 read-modify-write as the Sentinel branch above, but on a
    ''' caller-supplied Superpro. There is no unit search, challenge or cleanup here, so oSuperPro
    ''' must already be initialised and pointed at the target unit. Returns True after the write, or
    ''' False after any failure, once MsgErr has been shown.
    ''' </summary>
    Private Function SetCodeVersionKutchCAD(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Const Multi As Integer = 65536
        Dim ConstString As Integer

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "102349" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
        'lecture de la variable à lire
        If oSuperPro.RNBOsproRead(16, ConstString) <> 0 Then Err.Raise(3)
        ' Uses the same packing as the Sub: a cell value of 9 formats as "0009", so 9 is kept, and
        ' a code ending "000003" gives 3 * 100 + 9 = 309.
        ConstString = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(ConstString, "0000"), 2))
        'écriture du code
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 16, ConstString, 1) <> 0 Then Err.Raise(3)
        Return True

Err:
        ' Nothing is released here, because the caller owns oSuperPro.
        On Error Resume Next
        fDongle.lblMessage.Text = MsgErr
        Beep()
        Return False

    End Function

    ''' <summary>
    ''' Follows the same flow as the Sentinel branch of SetCodeVersionKutchCAD, with a different
    ''' prefix and cell 18; any other lock type falls out of the Select and leaves without a
    ''' message.
    ''' </summary>
    Private Sub SetCodeVersionMinute3D(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Const Multi As Integer = 65536
        Dim lpSerial As Long
        Dim ConstString As Integer
        Dim QueryLength As Integer
        Dim REP As Boolean
        Dim DWORD As Integer
        Dim Query As Byte()
        Dim Response As Byte()
        Dim Retour() As Byte
        Dim iSuperPro As NewSentinel.Superpro

        lpSerial = 0
        ConstString = 0
        REP = False
        iSuperPro = New NewSentinel.Superpro

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' Codes whose first six characters differ from this product's prefix stop here with the
        ' invalid-code message.
        If Left(CodeValue, 6) <> "450598" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type

            Case TypeDongle.Sentinel

                Dim iRetour As Integer
                iSuperPro.RNBOsproFormatPacket()
                iSuperPro.RNBOsproInitialize()
                If mReseaux = True Then
                    iRetour = iSuperPro.RNBOsproSetContactServer(mSentinelServer)
                    If iRetour <> 0 Then Err.Raise(3)
                Else
                    iRetour = iSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE")
                    If iRetour <> 0 Then Err.Raise(3)
                End If
                If iSuperPro.RNBOsproCheckTerminalService(1) <> 0 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                If iSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then Err.Raise(3)
                Dim iRetourDriver As Integer
                iRetourDriver = iSuperPro.RNBOsproFindFirstUnit(2368)
                ' The same unit search by cell-0 serial as in SetCodeVersionKutchCAD; status 70
                ' keeps the loop going.
                While iRetourDriver = 0 OrElse iRetourDriver = 70
                    iRetour = iSuperPro.RNBOsproRead(0, DWORD)
                    If iRetour = 0 Then
                        iRetourDriver = 0
                        If Dng.Serial = "5510" & Format(DWORD, "000000") Then Exit While
                    End If
                    iRetourDriver = iSuperPro.RNBOsproFindNextUnit
                End While
                If iRetourDriver <> 0 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                'modification de la version de code
                QueryLength = CInt(Int((10 * Rnd()) + 1))
                Query = GetQueryData(QueryLength)
                Response = GetResponseData(QueryLength)
                lpSerial = 0
                ConstString = CInt(QueryTable(QueryLength).query.Length / 2)
                ReDim Retour(ConstString - 1)

                iSuperPro.RNBOsproQuery(80 / 10, Query, Retour, lpSerial, ConstString)
                REP = True
                For QueryLength = 0 To ConstString - 1
                    REP = If(REP = True AndAlso Retour(QueryLength) = Response(QueryLength), True, False)
                Next QueryLength
                ' A single mismatched challenge byte blocks the write.
                If REP = False Then Err.Raise(3)
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                'lecture de la variable à lire
                If iSuperPro.RNBOsproRead(18, DWORD) <> 0 Then Err.Raise(3)
                ' Keeps the last two digits of cell 18: a value of 1507 keeps 07, and a code
                ' ending "000020" gives 20 * 100 + 7 = 2007.
                DWORD = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(DWORD, "0000"), 2))
                'écriture du code
                If iSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 18, DWORD, 1) <> 0 Then Err.Raise(3)
                iSuperPro.RNBOsproCleanup()

        End Select
        ' Reached after a successful write or for non-Sentinel types, so the handler does not run
        ' on the normal path.
        Exit Sub

Err:
        On Error Resume Next
        iSuperPro.RNBOsproCleanup()
        fDongle.lblMessage.Text = MsgErr
        Beep()

    End Sub

    ''' <summary>
    ''' Caller-supplied variant for cell 18; like the cell-16 Function, it assumes oSuperPro is
    ''' already open on the right unit and only reads, packs and overwrites.
    ''' </summary>
    Private Function SetCodeVersionMinute3D(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Const Multi As Integer = 65536
        Dim ConstString As Integer

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "450598" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
        'lecture de la variable à lire
        If oSuperPro.RNBOsproRead(18, ConstString) <> 0 Then Err.Raise(3)
        ' The same packing as above: the low two digits of the cell survive, and the code's last
        ' six digits are placed above them.
        ConstString = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(ConstString, "0000"), 2))
        'écriture du code
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 18, ConstString, 1) <> 0 Then Err.Raise(3)
        Return True

Err:
        ' The handler only shows MsgErr and beeps; the caller's Superpro is left untouched.
        On Error Resume Next
        fDongle.lblMessage.Text = MsgErr
        Beep()
        Return False

    End Function

    ''' <summary>
    ''' Mirrors SetCodeVersionKutchCAD with its own prefix, except that the Actikey write packs the
    ''' code differently and the Sentinel write uses cell 17.
    ''' </summary>
    Private Sub SetCodeVersionEdiConvert(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Const Multi As Integer = 65536
        Dim lpSerial As Long
        Dim ConstString As Integer
        Dim Offset As String
        Dim QueryLength As Integer
        Dim REP As Boolean
        Dim DWORD As Integer
        Dim Query As Byte()
        Dim Response As Byte()
        Dim Retour() As Byte
        Dim iSuperPro As NewSentinel.Superpro

        lpSerial = 0
        ConstString = 0
        REP = False
        Offset = ""
        Dim tmp As Object = Nothing
        iSuperPro = New NewSentinel.Superpro

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "204648" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex

                'modification de la version de code
                tmp = ""
                ' Same lock scan as in SetCodeVersionKutchCAD; it stops at the first index whose
                ' rebuilt ten-digit serial equals Dng.Serial.
                For lpSerial = 0 To 10
                    If FindActikey(True, lpSerial) Then

                        'écriture du code
                        var1 = 44 'Read contest
                        var2 = 14410
                        var3 = 2330
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0

                        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                        If cfgLog <> 0 Then
                            If var1 = 1718 Then
                                If var5 > -1 Then
                                    ' The high half is scaled by 65536 before the low half is
                                    ' added, exactly as in the KutchCAD scan.
                                    var5 = var5 * Multi
                                Else
                                    var5 = (Multi - var5) * Multi
                                End If

                                If var6 > -1 Then
                                    tmp = Format(var5 + var6, "0000000000")
                                Else
                                    tmp = Format(var5 + (Multi - var6), "0000000000")
                                End If

                                If tmp = Dng.Serial Then Exit For

                            End If
                        End If

                    End If
                    var5 = 0
                Next lpSerial

                ' As in the KutchCAD path, the write is attempted once any lock returned a serial,
                ' and it targets the lock opened last.
                If Len(tmp) > 0 Then

                    'écriture du code
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 35 'Write Var0
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 0

                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)

                    ' var5 from this read is carried into var6 of the next call, and var6 becomes
                    ' the six-digit Offset.
                    tmp = var5
                    Offset = Format(var6, "000000")

                    var1 = 34 'read var3
                    var2 = 14410
                    var3 = 2330

                    var4 = cfgLog
                    var5 = 0
                    var6 = tmp
                    ' Puts the code's last six digits, formatted to at least two digits, in front
                    ' of Offset's last four. Example: Offset "123456" and code "204648000007" give
                    ' "07" & "3456" = "073456", so var7 is 73456.
                    var7 = CInt(Format(CInt(Right(CodeValue, 6)), "00") & Mid(Offset, 3, 4))
                    var8 = 0
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)

                End If

                'fermeture du driver
                var1 = 3
                var2 = 14410
                var3 = 2330
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                Exit Sub

            Case TypeDongle.Actikey_SoftCAD
                Exit Sub

            Case TypeDongle.Sentinel

                Dim iRetour As Integer
                iSuperPro.RNBOsproFormatPacket()
                iSuperPro.RNBOsproInitialize()
                If mReseaux = True Then
                    iRetour = iSuperPro.RNBOsproSetContactServer(mSentinelServer)
                    If iRetour <> 0 Then Err.Raise(3)
                Else
                    iRetour = iSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE")
                    If iRetour <> 0 Then Err.Raise(3)
                End If
                If iSuperPro.RNBOsproCheckTerminalService(1) <> 0 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                If iSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then Err.Raise(3)
                Dim iRetourDriver As Integer
                iRetourDriver = iSuperPro.RNBOsproFindFirstUnit(2368)
                ' The same serial search as in the other Subs, over the units found for this ID.
                While iRetourDriver = 0 OrElse iRetourDriver = 70
                    iRetour = iSuperPro.RNBOsproRead(0, DWORD)
                    If iRetour = 0 Then
                        iRetourDriver = 0
                        If Dng.Serial = "5510" & Format(DWORD, "000000") Then Exit While
                    End If
                    iRetourDriver = iSuperPro.RNBOsproFindNextUnit
                End While
                If iRetourDriver <> 0 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

                'modification de la version de code
                QueryLength = CInt(Int((10 * Rnd()) + 1))
                Query = GetQueryData(QueryLength)
                Response = GetResponseData(QueryLength)
                lpSerial = 0
                ConstString = CInt(QueryTable(QueryLength).query.Length / 2)
                ReDim Retour(ConstString - 1)

                iSuperPro.RNBOsproQuery(80 / 10, Query, Retour, lpSerial, ConstString)
                REP = True
                For QueryLength = 0 To ConstString - 1
                    REP = If(REP = True AndAlso Retour(QueryLength) = Response(QueryLength), True, False)
                Next QueryLength
                If REP = False Then Err.Raise(3)
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                'lecture de la variable à lire
                If iSuperPro.RNBOsproRead(17, DWORD) <> 0 Then Err.Raise(3)
                ' Keeps the last two digits of cell 17: a value of 88 formats as "0088", so 88 is
                ' kept, and a code ending "000005" gives 588.
                DWORD = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(DWORD, "0000"), 2))
                'écriture du code
                If iSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 17, DWORD, 1) <> 0 Then Err.Raise(3)
                ' The session is released before leaving on success.
                iSuperPro.RNBOsproCleanup()
                Exit Sub

            Case Else
                Exit Sub

        End Select

Err:
        On Error Resume Next
        iSuperPro.RNBOsproCleanup()
        fDongle.lblMessage.Text = MsgErr
        Beep()

    End Sub

    ''' <summary>
    ''' Caller-supplied variant for cell 17; only the prefix check, the read, the packing and the
    ''' overwrite run, on an oSuperPro the caller has already opened.
    ''' </summary>
    Private Function SetCodeVersionEdiConvert(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Const Multi As Integer = 65536
        Dim ConstString As Integer
        Dim lpSerial As Long
        Dim QueryLength As Integer
        Dim REP As Boolean
        Dim DWORD As Integer
        Dim Query As Byte()
        Dim Response As Byte()
        Dim Retour() As Byte

        lpSerial = 0
        QueryLength = 0
        REP = False

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "204648" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
        'lecture de la variable à lire
        If oSuperPro.RNBOsproRead(17, DWORD) <> 0 Then Err.Raise(3)
        ' A cell value of 1234 keeps 34, so a code ending "000002" gives 234.
        DWORD = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(DWORD, "0000"), 2))
        'écriture du code
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 17, DWORD, 1) <> 0 Then Err.Raise(3)
        Return True

Err:
        ' The error message and beep are the only side effects; False tells the caller that the
        ' write did not happen.
        On Error Resume Next
        fDongle.lblMessage.Text = MsgErr
        Beep()
        Return False

    End Function

End Class
