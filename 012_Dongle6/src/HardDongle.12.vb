#Region "Imports directives"
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports Dongle_6.General
Imports System
#End Region

Partial Friend Class HardDongle



    ''' <summary>
    ''' Writes dates into hardware lock memory from a code string whose first four characters hold a
    ''' year, followed by two-digit groups, after checking a fixed four-character suffix.
    ''' SetCodeDateDe and the Boolean SetCodeDateA write through a Superpro object the caller
    ''' supplies. The Sub SetCodeDateA opens its own connection, finds the Actikey or Sentinel unit
    ''' whose serial matches Dng.Serial, and writes the code's date plus the current date and time.
    ''' All three set MsgErr before each stage that can fail, and any raised error jumps to
    ''' ReportError, which shows MsgErr in fDongle.lblMessage and beeps. Years at or past the 2100
    ''' cap are replaced by a marker value (-1 or 65535), which is then written into the later cells
    ''' instead of dates.
    ''' </summary>
    Private Function SetCodeDateDe(ByRef oSuperPro As Superpro, CodeValue As String) As Boolean
        Dim A As Integer = 0
        Dim Frac1 As Integer = Nothing

        On Error GoTo ReportError

        ' MsgErr is set before each stage so that, if a later step raises, ReportError shows the
        ' message for the stage that failed; at this point a wrong suffix reports the invalid-code
        ' text.
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' The code must end in "5598"; error 85 is raised only to jump to ReportError.
        If Right(CodeValue, 4) <> "5598" Then
            Err.Raise(85)
        End If
        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        ' Characters 1–4 hold the year; a value above 2100 becomes -1, and Frac1 keeps that so the
        ' next two cells also get -1. Non-numeric text makes CInt fail, which also lands in
        ' ReportError.
        A = CInt(Mid(CodeValue, 1, 4))
        If A > 2100 Then
            A = -1
        End If
        Frac1 = A
        ' Writes the year into cell &H28; any nonzero return from RNBOsproOverwrite is treated as
        ' a write failure.
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, &H28, A, 1) <> 0 Then
            Err.Raise(3)
        End If
        If Frac1 = -1 Then
            A = -1
        Else
            ' Characters 5–6 and 7–8 are joined and parsed as one number, e.g. "2025061512315598"
            ' gives "06" & "15" = 615 for cell &H29.
            A = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
        End If
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, &H29, A, 1) <> 0 Then
            Err.Raise(3)
        End If
        If Frac1 = -1 Then
            A = -1
        Else
            ' Characters 9–12 are joined the same way for cell &H2A, so the example code writes
            ' 2025, 615 and 1231 to the three cells.
            A = CInt(Mid(CodeValue, 9, 2) & Mid(CodeValue, 11, 2))
        End If
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, &H2A, A, 1) <> 0 Then
            Err.Raise(3)
        End If

        SetCodeDateDe = True

        Exit Function
ReportError:
        ' Resume Next keeps the handler from raising again while it reports; the function then
        ' returns False.
        On Error Resume Next


        fDongle.lblMessage.Text = MsgErr
        Beep
        SetCodeDateDe = False

        Exit Function
    End Function
    ''' <summary>
    ''' Creates its own Superpro object and, depending on Dng.Type, locates the lock whose serial
    ''' equals Dng.Serial before writing the code's date and the current date and time. Failures are
    ''' reported only through MsgErr and the label, as a Sub returns nothing. Other Dng.Type values
    ''' fall through the Select and do nothing.
    ''' </summary>
    Private Sub SetCodeDateA(ByRef Dng As DongleDef, CodeValue As String)
        Dim A As Integer = 0

        Dim RNBO_SUCCESS As Boolean
        Dim SerialDng As Integer = 0
        Dim ResponseData() As Byte
        Dim OSP As Superpro
        Dim Hours As Integer
        Dim QueryData() As Byte
        Dim i As Long
        Dim ResponseReply() As Byte

        i = 0
        Hours = 0
        RNBO_SUCCESS = False

        Dim Serie As String = ""

        ' OSP exists before any branch runs, so ReportError can call RNBOsproCleanup on it
        ' whichever branch failed.
        OSP = New Superpro()

        On Error GoTo ReportError
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")

        ' This variant requires the suffix "3456".
        If Right(CodeValue, 4) <> "3456" Then
            Err.Raise(85)
        End If
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex
                Serie = ""
                i = 0
                ' Tries key indices 0 through 10 with FindActikey, reading each key's serial and
                ' stopping at the first one equal to Dng.Serial.
                Do
                    If FindActikey(True, i) Then
                        ' Message
                        '<<< Excution de la commande
                        var1 = &H2C
                        var2 = &H384A
                        var3 = &H91A
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0
                        ' cnrm takes the previous cfgLog in var4 and returns a new one. A zero
                        ' return, or a var1 other than 1718 after the call, means the command did
                        ' not succeed.
                        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                        If cfgLog <> 0 AndAlso var1 = 1718 Then
                            ' Recherche du numéro de serie
                            If var5 > -1 Then
                                ' var5 and var6 come back as the high and low 16-bit halves of the
                                ' serial, and negative halves are adjusted first. For example,
                                ' var5 = 1 and var6 = 2 give 65536 + 2 = 65538, formatted as
                                ' "0000065538" for comparison with Dng.Serial.
                                var5 = var5 * 65536
                            Else
                                var5 = (65536 - var5) * 65536
                            End If

                            If var6 > -1 Then
                                Serie = Format(var5 + var6, "0000000000")
                            Else
                                Serie = Format((var5 + (65536 - var6)), "0000000000")
                            End If

                            If Serie = Dng.Serial Then Exit Do
                        End If

                    End If
                    ' var5 is cleared so the next index starts fresh; the i > 10 test caps the
                    ' search at eleven attempts.
                    var5 = 0
                    i = i + 1
                    If i > 10 Then Exit Do
                Loop

                ' The writes run only when some key returned a serial during the search.
                If Len(Serie) > 0 Then
                    '----> Mois - annee 
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = &H16
                    var2 = &H384A
                    var3 = &H91A
                    var4 = cfgLog
                    ' Command &H16 with var8 = 1 sends day, month and year from the code as
                    ' separate values. For example, "202506153456" sends day 15, month 6 and year
                    ' 2025. Years past 2100 are capped at 2100 here rather than replaced by a
                    ' marker.
                    var5 = CInt(Mid(CodeValue, 7, 2))
                    var6 = CInt(Mid(CodeValue, 5, 2))
                    ' année
                    var7 = CInt(Mid(CodeValue, 1, 4))
                    If var7 > 2100 Then var7 = 2100
                    var8 = 1
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    var1 = &H16
                    var2 = &H384A
                    var3 = &H91A
                    var4 = cfgLog
                    ' With var8 = 2, the same command stores today's day, month and year.
                    var5 = Now.Day
                    var6 = Now.Month
                    var7 = Now.Year
                    var8 = 2
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    var1 = &H16
                    var2 = &H384A
                    var3 = &H91A
                    var4 = cfgLog
                    ' With var8 = 3, it stores the current hour, the constant 9, and 2000 plus the
                    ' current minute.
                    var5 = Now.Hour
                    var6 = 9
                    var7 = 2000 + Now.Minute
                    var8 = 3
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If
                End If
                ' Deconnexion
                var1 = 3
                var2 = &H384A
                var3 = &H91A
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                ' Command 3 closes the session with the current cfgLog and runs whether or not a
                ' serial was found.
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                Exit Sub

            Case TypeDongle.Actikey_SoftCAD
                Serie = ""
                i = 0
                Do
                    ' Performs the same search as above, but through FindActikey(False, …) and
                    ' cnrm_sft; success is shown by var1 = &HA17 after the call.
                    If FindActikey(False, i) Then
                        ' Message
                        '<<< Excution de la commande
                        var1 = 44
                        var2 = &H3897
                        var3 = &HB79
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0
                        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                        If cfgLog <> 0 AndAlso var1 = &HA17 Then
                            ' Recherche du numéro de serie
                            If var5 > -1 Then
                                var5 = var5 * 65536
                            Else
                                var5 = (65536 - var5) * 65536
                            End If

                            If var6 > -1 Then
                                Serie = Format(var5 + var6, "0000000000")
                            Else
                                Serie = Format((var5 + (65536 - var6)), "0000000000")
                            End If

                            If Serie = Dng.Serial Then Exit Do
                        End If

                    End If
                    var5 = 0
                    i = i + 1
                    If i > 10 Then Exit Do
                Loop

                If Len(Serie) > 0 Then
                    '----> Annee
                    var1 = 12
                    var2 = &H3897
                    var3 = &HB79
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    ' Slot 20 receives the code's year, or 65535 when the year is 2100 or later.
                    ' Serie is reused from here on to carry that value, so 65535 acts as the
                    ' marker for the writes that follow.
                    var7 = CInt(Mid(CodeValue, 1, 4))
                    If var7 >= 2100 Then
                        var7 = 65535
                    End If
                    Serie = CStr(var7)
                    var8 = 20
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> &HA17 Then
                        Err.Raise(85)
                    End If

                    ' Mois jour
                    var1 = 12
                    var2 = &H3897
                    var3 = &HB79
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    If Serie = 65535 Then
                        var7 = CInt(Serie)
                    Else
                        ' Slot 21 gets month and day joined as one number, e.g. "06" & "15" = 615,
                        ' or 65535 under the marker.
                        var7 = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
                    End If
                    var8 = 21
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> &HA17 Then
                        Err.Raise(85)
                    End If

                    If Serie = 65535 Then
                        ' N° de serie sans Mois Annee
                        var1 = 13
                        var2 = &H3897
                        var3 = &HB79
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 20
                        ' Under the marker, command 13 reads slot 20 back. If the value read is
                        ' below 2100, Serie becomes 1, so the timestamp slots below get real
                        ' values instead of 65535.
                        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                        If cfgLog = 0 Then
                            Err.Raise(85)
                        ElseIf var1 <> &HA17 Then
                            Err.Raise(85)
                        End If
                        If var7 < 2100 Then
                            ' Présence de Mois- Annee
                            Serie = 1
                        End If
                    End If

                    ' Annee
                    var1 = 12
                    var2 = &H3897
                    var3 = &HB79
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    If Serie = 65535 Then
                        var7 = CInt(Serie)
                    Else
                        ' Slots 8, 9 and 10 get the current year, month*100+day and
                        ' hour*100+minute (e.g. 2025, 615 and 1430 at 14:30 on 15 June), or 65535
                        ' each under the marker.
                        var7 = Now.Year
                    End If
                    var8 = 8
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> &HA17 Then
                        Err.Raise(85)
                    End If

                    var1 = 12
                    var2 = &H3897
                    var3 = &HB79
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    If Serie = 65535 Then
                        var7 = CInt(Serie)
                    Else
                        var7 = Now.Month * 100 + Now.Day
                    End If
                    var8 = 9
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> &HA17 Then
                        Err.Raise(85)
                    End If

                    var1 = 12
                    var2 = &H3897
                    var3 = &HB79
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    If Serie = 65535 Then
                        var7 = CInt(Serie)
                    Else
                        var7 = Now.Hour * 100 + Now.Minute
                    End If
                    var8 = 10
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> &HA17 Then
                        Err.Raise(85)
                    End If
                End If
                ' Deconnexion
                var1 = 3
                var2 = &H3897
                var3 = &HB79
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            Case TypeDongle.Sentinel
                '
                ' Mise à jour de la date avec Sentinel
                '
                Dim RetCode As Integer

                ' Prepares the packet and library, then targets the server named by
                ' mSentinelServer when mReseaux is set, or standalone access otherwise.
                OSP.RNBOsproFormatPacket()

                OSP.RNBOsproInitialize()

                If mReseaux = True Then
                    If OSP.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
                        Err.Raise(3)
                    End If
                Else
                    If OSP.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
                        Err.Raise(3)
                    End If
                End If

                ' A nonzero terminal-service result is thrown as an exception, which the active On
                ' Error handler also catches and reports through MsgErr.
                If OSP.RNBOsproCheckTerminalService(1) <> 0 Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                If OSP.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CType(CodeTunnelingSentinel.Length, UInt32)) <> 0 Then
                    Err.Raise(3)
                End If

                ' Walks the attached units while the status is 0 or 70, reading cell 0 as the unit
                ' serial. The loop stops when "5510" plus that value padded to six digits equals
                ' Dng.Serial; for example, cell 0 = 1234 matches "5510001234". A match leaves
                ' RetCode at 0, while running out of units leaves a nonzero status.
                RetCode = OSP.RNBOsproFindFirstUnit(2368)
                Do While RetCode = 0 Or RetCode = 70
                    If OSP.RNBOsproRead(0, SerialDng) = 0 Then
                        RetCode = 0
                        If (Dng.Serial = ("5510" & Format(SerialDng, "000000"))) Then
                            Exit Do
                        End If
                    End If
                    RetCode = OSP.RNBOsproFindNextUnit()
                Loop

                If RetCode <> 0 Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                ' Picks a random table entry from 1 to 10 and sends its query bytes with
                ' RNBOsproQuery. The reply buffer is sized to half the length of that entry's
                ' query value, and each reply byte must equal the stored response or error 3 is
                ' raised.
                Hours = Int(10 * Rnd() + 1)
                QueryData = GetQueryData(Hours)
                ResponseData = GetResponseData(Hours)

                i = 0
                A = CInt(QueryTable(Hours).query.Length / 2)
                ReDim ResponseReply(A - 1)

                OSP.RNBOsproQuery(8, QueryData, ResponseReply, i, CType(A, Short))

                RNBO_SUCCESS = True
                For i1 As Integer = 0 To CType(ResponseReply.Length, Integer) - 1
                    RNBO_SUCCESS = RNBO_SUCCESS AndAlso ResponseReply(i1) = ResponseData(i1)
                Next
                If Not RNBO_SUCCESS Then
                    Err.Raise(3)
                End If


                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                ' Uses the same cell layout as the Boolean SetCodeDateA: cell 52 gets the year, or
                ' -1 from 2100 on, and cell 53 gets the joined month and day, or -1.
                SerialDng = CInt(Mid(CodeValue, 1, 4))
                If SerialDng >= 2100 Then
                    SerialDng = -1
                End If
                Serie = CStr(SerialDng)
                If OSP.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 52, SerialDng, 1) <> 0 Then
                    Err.Raise(3)
                End If

                If Serie = -1 Then
                    SerialDng = -1
                Else
                    SerialDng = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
                End If

                If OSP.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 53, SerialDng, 1) <> 0 Then
                    Err.Raise(3)
                End If

                ' Cell 44 is read into SerialDng. If either the year or that cell is positive,
                ' Serie becomes "1", so the -1 marker reaches cells 40–42 only when the year was
                ' -1 and cell 44 is zero or below.
                If OSP.RNBOsproRead(44, SerialDng) <> 0 Then Err.Raise(3)
                If Serie > 0 Or SerialDng > 0 Then
                    Serie = "1"
                End If

                If Serie = -1 Then
                    SerialDng = -1
                Else
                    ' Cells 40, 41 and 42 get the current year, month*100+day and hour*100+minute,
                    ' or -1 each under the marker.
                    SerialDng = Now.Year
                End If
                If OSP.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 40, SerialDng, 1) <> 0 Then
                    Err.Raise(3)
                End If

                If Serie = -1 Then
                    SerialDng = -1
                Else
                    SerialDng = Now.Month * 100 + Now.Day
                End If
                If OSP.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 41, SerialDng, 1) <> 0 Then
                    Err.Raise(3)
                End If

                If Serie = -1 Then
                    SerialDng = -1
                Else
                    SerialDng = Now.Hour * 100 + Now.Minute
                End If
                If OSP.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 42, SerialDng, 1) <> 0 Then
                    Err.Raise(3)
                End If

                ' Releases the library on the success path; ReportError does the same after a
                ' failure.
                OSP.RNBOsproCleanup()
        End Select

        Exit Sub

ReportError:
        ' Resume Next lets the handler finish even if cleanup itself fails.
        On Error Resume Next
        OSP.RNBOsproCleanup()
        fDongle.lblMessage.Text = MsgErr
        Beep
    End Sub

    ''' <summary>
    ''' Writes the Sentinel cells through the oSuperPro the caller passes in, with no unit search,
    ''' query check or cleanup of its own. Returns True when every write succeeds, or False after
    ''' showing MsgErr.
    ''' </summary>
    Private Function SetCodeDateA(ByRef oSuperPro As Superpro, CodeValue As String) As Boolean
        Dim A As Integer = 0

        On Error GoTo ReportError

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Right(CodeValue, 4) <> "3456" Then
            Err.Raise(85)
        End If
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        ' The year goes into cell 52; for example, "202506153456" stores 2025 and then 615 in cell
        ' 53. A year of 2100 or later stores -1, and Frac1 keeps that so cell 53 also gets -1.
        A = CInt(Mid(CodeValue, 1, 4))
        If A >= 2100 Then
            A = -1
        End If
        Dim Frac1 As Integer = A
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 52, A, 1) <> 0 Then
            Err.Raise(3)
        End If
        If Frac1 = -1 Then
            A = -1
        Else
            A = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
        End If

        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 53, A, 1) <> 0 Then
            Err.Raise(3)
        End If

        ' Cell 44 is read into A. Frac1 becomes 1 when the year or that cell is positive, so cells
        ' 40–42 get -1 only when the year was -1 and cell 44 is zero or below.
        If oSuperPro.RNBOsproRead(44, A) <> 0 Then Err.Raise(3)
        If Frac1 > 0 Or A > 0 Then
            Frac1 = 1
        End If
        If Frac1 = -1 Then
            A = -1
        Else
            ' At 14:30 on 15 June 2025, for example, cells 40, 41 and 42 receive 2025, 615 and
            ' 1430.
            A = Now.Year
        End If
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 40, A, 1) <> 0 Then
            Err.Raise(3)
        End If
        If Frac1 = -1 Then
            A = -1
        Else
            A = Now.Month * 100 + Now.Day
        End If
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 41, A, 1) <> 0 Then
            Err.Raise(3)
        End If
        If Frac1 = -1 Then
            A = -1
        Else
            A = Now.Hour * 100 + Now.Minute
        End If
        If oSuperPro.RNBOsproOverwrite(&H6DA4, &HF13BS, &H16C7, 42, A, 1) <> 0 Then
            Err.Raise(3)
        End If
        SetCodeDateA = True

        Exit Function

ReportError:
        ' The handler reports the stage's message and makes the function return False.
        On Error Resume Next

        fDongle.lblMessage.Text = MsgErr
        Beep
        SetCodeDateA = False

        Exit Function
    End Function

End Class
