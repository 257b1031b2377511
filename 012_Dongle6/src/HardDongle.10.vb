Partial Friend Class HardDongle
    Implements IDisposable


#Region "Modules"

    ''' <summary>
    ''' Writes the KutchCAD module code to the hardware lock whose serial is Dng.Serial. CodeValue
    ''' must start with "701264", and its last six characters, read as an integer, are the value
    ''' written. Errors jump to ERROR_SET_CODE, which shows whatever MsgErr was last set to, so
    ''' MsgErr is updated before each phase to name the step that failed. The sub returns normally
    ''' either way; the only failure signal is the label text and a beep.
    ''' </summary>
    Private Sub SetCodeModuleKutchCAD(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Dim LastQueryNum As Integer
        Dim Sentinel_Arg_3 As Integer
        Dim Sentinel_Response_Data() As Byte
        Dim Sentinel_SuperPro As Superpro
        Dim Sentinel_QueryLength As Integer
        Dim Sentinel_Query_Data() As Byte
        Dim Sentinel_Particular_Key As Long
        Dim Sentinel_Result_Data() As Byte
        Dim SetSentinelCode As Boolean
        Dim I As Integer
        Dim ActikeyVersion As String
        Dim NumSerieActikey As Long
        Dim NumSerieSentinel As String

        ' Sentinel_SuperPro is created up front so the handler can call its cleanup on every path,
        ' including the Actikey ones where it was never initialized.
        NumSerieActikey = 0 : Sentinel_QueryLength = 0 : SetSentinelCode = False : ActikeyVersion = ""
        NumSerieSentinel = ""
        Sentinel_SuperPro = New Superpro

        On Error GoTo ERROR_SET_CODE

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' A wrong prefix raises error 85, which lands in the handler with the "Invalid code"
        ' message set just above.
        If Left(CodeValue, 6) <> "701264" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")


        ' Dongle types not listed in this Select Case fall through without writing anything and
        ' without any message.
        Select Case Dng.Type

            Case TypeDongle.Actikey_ObvaNex
                NumSerieSentinel = ""
                ' Probes up to eleven Actikey indexes (0 to 10), stopping at the first one whose
                ' serial equals Dng.Serial.
                For NumSerieActikey = 0 To 10
                    If FindActikey(True, NumSerieActikey) Then
                        ' Var1 to Var8 and cfgLog are class-level and shared by every cnrm call.
                        ' Var1 carries a different number for each step (44, 35, 34, 3), and Var1,
                        ' Var5 and Var6 are read back after the call, so all eight are reset
                        ' before each call.
                        Var1 = 44
                        Var2 = 14410
                        Var3 = 2330
                        Var4 = cfgLog
                        Var5 = 0
                        Var6 = 0
                        Var7 = 0
                        Var8 = 0
                        ' cfgLog goes in as Var4 and is replaced by the return value, so each call
                        ' works from what the previous one returned. A zero return, or Var1 not
                        ' coming back as &H6B6, counts as failure.
                        cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
                        If cfgLog <> 0 AndAlso Var1 = &H6B6 Then
                            ' Builds the serial as Var5 * 65536 + Var6, with a negative part
                            ' replaced by &H10000 minus that part. Example: Var5 = 1 and Var6 = 2
                            ' give 65538, formatted "0000065538" to match the ten-digit form of
                            ' Dng.Serial.
                            If Var5 > -1 Then Var5 = Var5 * &H10000 Else Var5 = (&H10000 - Var5) * &H10000
                            If Var6 > -1 Then NumSerieSentinel = Format(Var5 + Var6, "0000000000") Else NumSerieSentinel = Format(Var5 + (&H10000 - Var6), "0000000000")
                            If NumSerieSentinel = Dng.Serial Then Exit For
                        End If
                    End If
                    ' Runs only when the loop does not exit on a match, so a matched lock leaves
                    ' Var5 shifted; Var5 is reset again before the next call anyway.
                    Var5 = 0
                Next
                ' NumSerieSentinel is non-empty once any probed lock answered the 44 call
                ' successfully, not only when its serial matched.
                If Len(NumSerieSentinel) > 0 Then
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    ' Fails with error 85 unless the last probe call succeeded.
                    If cfgLog = 0 OrElse Var1 <> &H6B6 Then Err.Raise(85)
                    Var1 = 35
                    Var2 = 14410
                    Var3 = 2330
                    Var4 = cfgLog
                    Var5 = 0
                    Var6 = 0
                    Var7 = 0
                    Var8 = 0
                    cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
                    If cfgLog = 0 OrElse Var1 <> &H6B6 Then Err.Raise(85)
                    ' The Var6 returned by the 35 call is kept as text and converted back with
                    ' CInt as Var7 of the 34 call. Var5 becomes ActikeyVersion, padded to five
                    ' digits so the Mid positions below are fixed.
                    NumSerieSentinel = Var6
                    ActikeyVersion = Format(Var5, "00000")
                    Var1 = 34
                    Var2 = 14410
                    Var3 = 2330
                    Var4 = cfgLog
                    Var5 = 0
                    ' Packs "05", the third digit of the version, the code suffix without leading
                    ' zeros and the fifth version digit. Example: version 12345 with CodeValue
                    ' "701264000012" gives "05" + "3" + "12" + "5" = "053125".
                    Var6 = "05" + Mid(ActikeyVersion, 3, 1) + Format(CInt(Right(CodeValue, 6)), "0") + Mid(ActikeyVersion, 5, 1)
                    Var7 = CInt(NumSerieSentinel)
                    Var8 = 0
                    cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
                    If cfgLog = 0 OrElse Var1 <> &H6B6 Then Err.Raise(85)
                End If
                ' The 3 call is sent after the Actikey branch whether or not a lock was found or
                ' written, using the current cfgLog.
                Var1 = 3
                Var2 = 14410
                Var3 = 2330
                Var4 = cfgLog
                Var5 = 0
                Var6 = 0
                Var7 = 0
                Var8 = 0
                cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
            Case TypeDongle.Actikey_SoftCAD
                'Pas de code particulier sauf le premier administrateur créé via le menu [Options]

            Case TypeDongle.Sentinel

                ' The Sentinel steps run in order: format and initialize the packet, pick the
                ' server, check terminal services, set the developer code, then search the units.
                Sentinel_SuperPro.RNBOsproFormatPacket()
                Sentinel_SuperPro.RNBOsproInitialize()

                ' In network mode the lock is reached through mSentinelServer; otherwise the
                ' standalone contact string is used.
                If mReseaux Then
                   If Sentinel_SuperPro.RNBOsproSetContactServer(mSentinelServer) <> 0 Then Err.Raise(3)
                Else
                    If Sentinel_SuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then Err.Raise(3)
                End If

                ' A Throw here is still caught by ERROR_SET_CODE because On Error is active, and
                ' MsgErr already holds the "lock not found" text.
                If Sentinel_SuperPro.RNBOsproCheckTerminalService(1) <> 0 Then
                    Throw New System.Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If


                If Sentinel_SuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then Err.Raise(3)

                ' The search keeps reading units while the status is 0 or 70; any other status
                ' ends it.
                LastQueryNum = Sentinel_SuperPro.RNBOsproFindFirstUnit(2368)

                Do While (LastQueryNum = 0) OrElse (LastQueryNum = 70)
                    ' The value read from cell 0 is padded to six digits behind "5510" and
                    ' compared with Dng.Serial, so cell 0 = 1234 matches "5510001234".
                    If Sentinel_SuperPro.RNBOsproRead(0, Sentinel_Arg_3) = 0 Then
                        ' Resetting the status to 0 before the comparison means an exit on a match
                        ' leaves LastQueryNum at 0, which the check after the loop treats as
                        ' success.
                        LastQueryNum = 0
                        If Dng.Serial = "5510" + Format(Sentinel_Arg_3, "000000") Then Exit Do
                    End If
                    LastQueryNum = Sentinel_SuperPro.RNBOsproFindNextUnit()
                Loop

                ' A non-zero status here means FindNextUnit ran out of units without a match.
                If LastQueryNum Then
                    Throw New System.Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                ' Picks one of ten stored query/response pairs at random. Rnd is in [0, 1), so the
                ' value is 1 to 10 and the expected answer varies from run to run.
                LastQueryNum = Int((10 * Rnd()) + 1)
                Sentinel_Query_Data = GetQueryData(LastQueryNum)
                Sentinel_Response_Data = GetResponseData(LastQueryNum)

                Sentinel_Particular_Key = 0
                ' The number of bytes sent and compared is half the length of the stored query
                ' text, and the result buffer is sized to match.
                Sentinel_QueryLength = QueryTable(LastQueryNum).query.Length / 2
                ReDim Sentinel_Result_Data(0 To Sentinel_QueryLength - 1)
                Sentinel_SuperPro.RNBOsproQuery(8, Sentinel_Query_Data, Sentinel_Result_Data, Sentinel_Particular_Key, Sentinel_QueryLength)
                SetSentinelCode = True

                ' Every returned byte must equal the expected response; a single mismatch leaves
                ' SetSentinelCode False and raises error 3.
                For I = 0 To Sentinel_QueryLength - 1
                    SetSentinelCode = SetSentinelCode AndAlso (Sentinel_Result_Data(I) = Sentinel_Response_Data(I))
                Next

                If SetSentinelCode = False Then Err.Raise(3)

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                ' Cell 16 holds the KutchCAD value; only its last two decimal digits are replaced.
                If Sentinel_SuperPro.RNBOsproRead(16, Sentinel_Arg_3) <> 0 Then Err.Raise(3)


                ' Keeps the hundreds and above and adds the code suffix. Example: cell value 4507
                ' with suffix "000012" gives 4500 + 12 = 4512. A suffix above 99 is added in full
                ' and carries into the hundreds.
                Sentinel_Arg_3 = (Int(Sentinel_Arg_3 / 100) * 100) + CInt(Format(CInt(Right(CodeValue, 6)), "00"))


                ' Overwrite receives the three fixed values, then the cell number, the new value
                ' and access code 1. The cell number must be the same one that was read.
                If Sentinel_SuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 16, Sentinel_Arg_3, 1) <> 0 Then Err.Raise(3)

                ' Cleanup runs here on success; Exit Sub then skips the handler, so cleanup is not
                ' repeated.
                Sentinel_SuperPro.RNBOsproCleanup()


        End Select

        Exit Sub

ERROR_SET_CODE:
        ' Resume Next keeps a failing cleanup or label update from raising again out of the
        ' handler.
        On Error Resume Next
        Sentinel_SuperPro.RNBOsproCleanup()
        fDongle.lblMessage.Text = MsgErr
        Beep()
    End Sub

    ''' <summary>
    ''' Writes the KutchCAD code through a Sentinel session the caller has already opened. No unit
    ''' search or query check happens here, so oSuperPro must already address the target unit. The
    ''' caller keeps ownership, and no cleanup is done. Returns True after the overwrite succeeds
    ''' and False after any error, with MsgErr shown on the dongle form.
    ''' </summary>
    Private Function SetCodeModuleKutchCAD(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim Arg_3 As Integer

        On Error GoTo ERROR_SET_CODE

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "701264" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        If oSuperPro.RNBOsproRead(16, Arg_3) <> 0 Then Err.Raise(3)
        ' Applies the same two-digit replacement on cell 16 as the Sentinel branch of the sub
        ' above.
        Arg_3 = (Int(Arg_3 / 100) * 100) + CInt(Format(CInt(Right(CodeValue, 6)), "00"))
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 16, Arg_3, 1) <> 0 Then Err.Raise(3)

        Return True

ERROR_SET_CODE:
        On Error Resume Next
        fDongle.lblMessage.Text = MsgErr
        Beep()

        Return False
    End Function

    ''' <summary>
    ''' Does for the Minute3D module what SetCodeModuleKutchCAD does, but the code must start with
    ''' "328411", the value goes to cell 18, and only Sentinel locks are handled. Other dongle types
    ''' return without writing or showing a message.
    ''' </summary>
    Private Sub SetCodeModuleMinute3D(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Dim LastQueryNum As Integer
        Dim Sentinel_Arg_3 As Integer
        Dim Sentinel_Response_Data() As Byte
        Dim Sentinel_SuperPro As Superpro
        Dim Sentinel_QueryLength As Integer
        Dim Sentinel_Query_Data() As Byte
        Dim Sentinel_Particular_Key As Long
        Dim Sentinel_Result_Data() As Byte
        Dim SetSentinelCode As Boolean

        Sentinel_Particular_Key = 0 : Sentinel_QueryLength = 0 : SetSentinelCode = False

        Sentinel_SuperPro = New Superpro

        On Error GoTo ERROR_SET_CODE

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "328411" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type


            Case TypeDongle.Sentinel

                Sentinel_SuperPro.RNBOsproFormatPacket()
                Sentinel_SuperPro.RNBOsproInitialize()
                If mReseaux Then
                    If Sentinel_SuperPro.RNBOsproSetContactServer(mSentinelServer) <> 0 Then Err.Raise(3)
                Else
                    If Sentinel_SuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then Err.Raise(3)
                End If

                If Sentinel_SuperPro.RNBOsproCheckTerminalService(1) <> 0 Then
                    Throw New System.Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                If Sentinel_SuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then Err.Raise(3)

                LastQueryNum = Sentinel_SuperPro.RNBOsproFindFirstUnit(2368)

                Do While (LastQueryNum = 0) OrElse (LastQueryNum = 70)
                    If Sentinel_SuperPro.RNBOsproRead(0, Sentinel_Arg_3) = 0 Then
                        LastQueryNum = 0
                        If Dng.Serial = "5510" + Format(Sentinel_Arg_3, "000000") Then Exit Do
                    End If
                    LastQueryNum = Sentinel_SuperPro.RNBOsproFindNextUnit()
                Loop

                If LastQueryNum Then
                    Throw New System.Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                ' LastQueryNum is reused for the random query number and then as the loop counter
                ' below, so its search status is gone after this point.
                LastQueryNum = Int((10 * Rnd()) + 1)
                Sentinel_Query_Data = GetQueryData(LastQueryNum)
                Sentinel_Response_Data = GetResponseData(LastQueryNum)

                Sentinel_Particular_Key = 0
                Sentinel_QueryLength = QueryTable(LastQueryNum).query.Length / 2
                ReDim Sentinel_Result_Data(0 To Sentinel_QueryLength - 1)
                Sentinel_SuperPro.RNBOsproQuery(8, Sentinel_Query_Data, Sentinel_Result_Data, Sentinel_Particular_Key, Sentinel_QueryLength)
                SetSentinelCode = True

                For LastQueryNum = 0 To Sentinel_QueryLength - 1
                    SetSentinelCode = SetSentinelCode AndAlso (Sentinel_Result_Data(LastQueryNum) = Sentinel_Response_Data(LastQueryNum))
                Next

                If SetSentinelCode = False Then Err.Raise(3)

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                ' Cell 18 holds the Minute3D value; the read, modify and overwrite steps must all
                ' use the same cell.
                If Sentinel_SuperPro.RNBOsproRead(18, Sentinel_Arg_3) <> 0 Then Err.Raise(3)


                ' As in KutchCAD: suffix 7 on a cell value of 1290 gives 1200 + 7 = 1207.
                Sentinel_Arg_3 = (Int(Sentinel_Arg_3 / 100) * 100) + CInt(Format(CInt(Right(CodeValue, 6)), "00"))


                If Sentinel_SuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 18, Sentinel_Arg_3, 1) <> 0 Then Err.Raise(3)

                Sentinel_SuperPro.RNBOsproCleanup()


        End Select

        Exit Sub

ERROR_SET_CODE:
        On Error Resume Next
        ' Cleanup is called on every failure, including failures that happen before Initialize
        ' ran.
        Sentinel_SuperPro.RNBOsproCleanup()
        fDongle.lblMessage.Text = MsgErr
        Beep()
    End Sub


    ''' <summary>
    ''' Caller-session variant for Minute3D: checks the "328411" prefix and rewrites the last two
    ''' digits of cell 18 with no search, query check or cleanup. Returns True on success and False
    ''' after any error.
    ''' </summary>
    Private Function SetCodeModuleMinute3D(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim Arg_3 As Integer

        On Error GoTo ERROR_SET_CODE

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "328411" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        If oSuperPro.RNBOsproRead(18, Arg_3) <> 0 Then Err.Raise(3)

        Arg_3 = (Int(Arg_3 / 100) * 100) + CInt(Format(CInt(Right(CodeValue, 6)), "00"))

        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 18, Arg_3, 1) <> 0 Then Err.Raise(3)

        Return True

ERROR_SET_CODE:
        On Error Resume Next
        fDongle.lblMessage.Text = MsgErr
        Beep()

        Return False
    End Function

    ''' <summary>
    ''' Does for the EdiConvert module what SetCodeModuleKutchCAD does, with the "654219" prefix,
    ''' cell 17 on Sentinel locks and a different Actikey packing.
    ''' </summary>
    Private Sub SetCodeModuleEdiConvert(ByRef Dng As DongleDef, ByVal CodeValue As String)
        Dim LastQueryNum As Integer
        Dim Sentinel_Arg_3 As Integer
        Dim Sentinel_Response_Data() As Byte
        Dim Sentinel_SuperPro As Superpro
        Dim Sentinel_QueryLength As Integer
        Dim Sentinel_Query_Data() As Byte
        Dim Sentinel_Particular_Key As Long
        Dim Sentinel_Result_Data() As Byte
        Dim SetSentinelCode As Boolean
        Dim I As Integer
        Dim ActikeyVersion As String
        Dim NumSerieActikey As Long
        Dim NumSerieSentinel As String

        NumSerieActikey = 0 : Sentinel_QueryLength = 0 : SetSentinelCode = False : ActikeyVersion = ""
        NumSerieSentinel = ""
        Sentinel_SuperPro = New Superpro

        On Error GoTo ERROR_SET_CODE

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "654219" Then Err.Raise(85)

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")


        Select Case Dng.Type

            Case TypeDongle.Actikey_ObvaNex
                NumSerieSentinel = ""
                For NumSerieActikey = 0 To 10
                    If FindActikey(True, NumSerieActikey) Then
                        Var1 = 44
                        Var2 = 14410
                        Var3 = 2330
                        Var4 = cfgLog
                        Var5 = 0
                        Var6 = 0
                        Var7 = 0
                        Var8 = 0
                        cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
                        If cfgLog <> 0 AndAlso Var1 = &H6B6 Then
                            If Var5 > -1 Then Var5 = Var5 * &H10000 Else Var5 = (&H10000 - Var5) * &H10000
                            If Var6 > -1 Then NumSerieSentinel = Format(Var5 + Var6, "0000000000") Else NumSerieSentinel = Format(Var5 + (&H10000 - Var6), "0000000000")
                            If NumSerieSentinel = Dng.Serial Then Exit For
                        End If
                    End If
                    Var5 = 0
                Next
                ' Unlike KutchCAD, the 35 call is sent without first rechecking the last probe; a
                ' failure shows only through the check after the call.
                If Len(NumSerieSentinel) > 0 Then
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    Var1 = 35
                    Var2 = 14410
                    Var3 = 2330
                    Var4 = cfgLog
                    Var5 = 0
                    Var6 = 0
                    Var7 = 0
                    Var8 = 0
                    cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
                    If cfgLog = 0 OrElse Var1 <> &H6B6 Then Err.Raise(85)
                    NumSerieSentinel = Var6
                    ActikeyVersion = Format(Var5, "00000")
                    Var1 = 34
                    Var2 = 14410
                    Var3 = 2330
                    Var4 = cfgLog
                    Var5 = 0
                    ' Packs "05", the code suffix without leading zeros and the last two version
                    ' digits. Example: version 12345 with suffix "000012" gives "05" + "12" + "45"
                    ' = "051245".
                    Var6 = "05" + Format(CInt(Right(CodeValue, 6)), "0") + Mid(ActikeyVersion, 4, 2)
                    Var7 = CInt(NumSerieSentinel)
                    Var8 = 0
                    cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
                    If cfgLog = 0 OrElse Var1 <> &H6B6 Then Err.Raise(85)
                End If
                ' As in KutchCAD, the 3 call follows the Actikey branch in every case.
                Var1 = 3
                Var2 = 14410
                Var3 = 2330
                Var4 = cfgLog
                Var5 = 0
                Var6 = 0
                Var7 = 0
                Var8 = 0
                cfgLog = cnrm(Var1, Var2, Var3, Var4, Var5, Var6, Var7, Var8)
            Case TypeDongle.Actikey_SoftCAD
                'Pas de code particulier sauf le premier administrateur créé via le menu [Options]

            Case TypeDongle.Sentinel

                Sentinel_SuperPro.RNBOsproFormatPacket()
                Sentinel_SuperPro.RNBOsproInitialize()


                If mReseaux Then
                    If Sentinel_SuperPro.RNBOsproSetContactServer(mSentinelServer) <> 0 Then Err.Raise(3)
                Else
                    If Sentinel_SuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then Err.Raise(3)
                End If

                If Sentinel_SuperPro.RNBOsproCheckTerminalService(1) <> 0 Then
                    Throw New System.Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If


                If Sentinel_SuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then Err.Raise(3)

                LastQueryNum = Sentinel_SuperPro.RNBOsproFindFirstUnit(2368)

                Do While (LastQueryNum = 0) OrElse (LastQueryNum = 70)
                    If Sentinel_SuperPro.RNBOsproRead(0, Sentinel_Arg_3) = 0 Then
                        LastQueryNum = 0
                        If Dng.Serial = "5510" + Format(Sentinel_Arg_3, "000000") Then Exit Do
                    End If
                    LastQueryNum = Sentinel_SuperPro.RNBOsproFindNextUnit()
                Loop

                If LastQueryNum Then
                    Throw New System.Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                ' The same random challenge as in KutchCAD must pass before cell 17 is written.
                LastQueryNum = Int((10 * Rnd()) + 1)
                Sentinel_Query_Data = GetQueryData(LastQueryNum)
                Sentinel_Response_Data = GetResponseData(LastQueryNum)

                Sentinel_Particular_Key = 0
                Sentinel_QueryLength = QueryTable(LastQueryNum).query.Length / 2
                ReDim Sentinel_Result_Data(0 To Sentinel_QueryLength - 1)
                Sentinel_SuperPro.RNBOsproQuery(8, Sentinel_Query_Data, Sentinel_Result_Data, Sentinel_Particular_Key, Sentinel_QueryLength)
                SetSentinelCode = True

                For I = 0 To Sentinel_QueryLength - 1
                    SetSentinelCode = SetSentinelCode AndAlso (Sentinel_Result_Data(I) = Sentinel_Response_Data(I))
                Next

                If SetSentinelCode = False Then Err.Raise(3)

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                ' Cell 17 holds the EdiConvert value; the read, modify and overwrite steps must
                ' all use the same cell.
                If Sentinel_SuperPro.RNBOsproRead(17, Sentinel_Arg_3) <> 0 Then Err.Raise(3)

                ' Example: cell value 3099 with suffix "000050" gives 3000 + 50 = 3050.
                Sentinel_Arg_3 = (Int(Sentinel_Arg_3 / 100) * 100) + CInt(Format(CInt(Right(CodeValue, 6)), "00"))

                If Sentinel_SuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 17, Sentinel_Arg_3, 1) <> 0 Then Err.Raise(3)

                Sentinel_SuperPro.RNBOsproCleanup()


        End Select

        Exit Sub

ERROR_SET_CODE:
        On Error Resume Next
        Sentinel_SuperPro.RNBOsproCleanup()
        ' The message shown is the one set for the last phase reached: invalid code, lock not
        ' found or writing error.
        fDongle.lblMessage.Text = MsgErr
        Beep()
    End Sub

    ''' <summary>
    ''' Caller-session variant for EdiConvert on cell 17, with the same contract as the KutchCAD
    ''' function: True on success, False after any error, and no cleanup.
    ''' </summary>
    Private Function SetCodeModuleEdiConvert(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim Arg_3 As Integer

        On Error GoTo ERROR_SET_CODE

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "654219" Then Err.Raise(85)

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        If oSuperPro.RNBOsproRead(17, Arg_3) <> 0 Then Err.Raise(3)
        Arg_3 = (Int(Arg_3 / 100) * 100) + CInt(Format(CInt(Right(CodeValue, 6)), "00"))
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 17, Arg_3, 1) <> 0 Then Err.Raise(3)

        Return True

ERROR_SET_CODE:
        On Error Resume Next
        fDongle.lblMessage.Text = MsgErr
        Beep()

        ' False is reached only through the handler, after the label is updated and the beep
        ' sounds.
        Return False
    End Function


#End Region

End Class
