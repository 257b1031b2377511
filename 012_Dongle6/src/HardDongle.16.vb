' Computes an integer value for a dongle and a four-character index string by reading cells from
' the attached key. The public overloads find the dongle in Dongles by position or by serial, then
' call a reader chosen by the dongle's type and mix its result with the last three digits of the
' serial. Each reader passes eight shared variables, var1 to var8, into cnrm or cnrm_sft by
' reference, along with cfgLog, and every call stores its result back into cfgLog, so the order of
' the calls matters. A reader first scans slots 0 to 10 for a key whose serial matches, then reads
' the cells that Index selects. Failures set MsgErr and throw into an On Error handler, which
' shows the message on fDongle and returns whatever value the function holds at that point.
Partial Friend Class HardDongle
    Implements IDisposable



    ''' <summary>
    ''' The lookup is by array position, so an index outside Dongles throws from the array access
    ''' instead of returning 0.
    ''' </summary>
    Public Function GetChecksum(ByVal IndexDng As Integer, ByVal Index As String) As Integer
        Return GetChecksum(Dongles(IndexDng), Index)
    End Function

    ''' <summary>
    ''' Scans the array in order and uses the first dongle with an equal serial. If no dongle
    ''' matches, the result is 0 and no reader is called.
    ''' </summary>
    Public Function GetChecksum(ByVal Serial As String, ByVal Index As String) As Integer
        For i As Integer = 0 To UBound(Dongles)
            If Dongles(i).Serial = Serial Then Return GetChecksum(Dongles(i), Index)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' A type not listed below gives b = 0, but it still gets the serial-digit term added in the
    ''' return.
    ''' </summary>
    Public Function GetChecksum(ByRef Dng As DongleDef, ByVal Index As String) As Integer
        Dim b As Integer

        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex
                b = ChecksumACTIKEY_ObvaNex(Dng.Serial, Index)
            Case TypeDongle.Actikey_SoftCAD
                b = ChecksumACTIKEY_SoftCAD(Dng.Serial, Index)
            Case TypeDongle.Sentinel
                b = ChecksumDongleUSB(Dng.Serial, Index)
            Case Else
                b = 0
        End Select

        ' The result is b + (d3*100 + d2*10 + 1) * (d1 + 2), where d3, d2 and d1 are the last
        ' three characters of the serial. For a serial ending "472" this is b + 471*4 = b + 1884.
        ' A character that is not a digit makes CInt throw, and this method has no handler for
        ' that.
        Return (b + (CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(Dng.Serial, 3), 1)) * 100 _
                    + CInt(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(Dng.Serial, 2), 1)) * 10 _
                    + 1) * (CInt(Microsoft.VisualBasic.Right(Dng.Serial, 1)) + 2))
    End Function

    ''' <summary>
    ''' Tries the female key path first. If no slot matches, or Index is not "0001", it goes on to
    ''' the male path, where Index picks digits or dated cells.
    ''' </summary>
    Private Function ChecksumACTIKEY_ObvaNex(ByVal Serial As String, ByVal Index As String) As Integer
        Dim Slot As Integer = 0
        Dim Param As String = ""

        On Error GoTo ErrorHandler

        ' The default message is set before the scan, so a failure inside the loop reports that
        ' the lock was not found.
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        '----------------------------- female version ---------------------------------
        'Search Dongle with serial
        For Slot = 0 To 10
            ' Only slots for which FindActikey(True, Slot) returns True are queried.
            If FindActikey(True, Slot) Then
                'read password READ 32 bit==2c9e0000
                var1 = 44
                var2 = 14410
                var3 = 2330
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                ' cfgLog goes in through var4 and is replaced by the result, so each later call
                ' sees the value left by this one.
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                ' A zero result, or a var1 other than 1718, counts as failure. The Throw ends the
                ' whole function through ErrorHandler, not just this slot.
                If cfgLog = 0 Or var1 <> 1718 Then
                    Throw New Exception("")
                End If

                ' Joins var5 and var6 into one ten-digit decimal string that is compared with
                ' Serial. For example, var5 = 2 and var6 = 100 give 2*65536 + 100 = 131172, which
                ' is "0000131172".
                If var5 > -1 Then
                    var5 = var5 * 65536
                Else
                    var5 = (65536 - var5) * 65536
                End If
                If var6 > -1 Then
                    'Serial Number is correct
                    If Serial = Format(var5 + var6, "0000000000") Then Exit For
                Else
                    If Serial = Format(var5 + 65536 - var6, "0000000000") Then Exit For
                End If
            End If
        Next
        ' Exit For leaves Slot at the matching slot, so Slot is 11 only when no slot matched. In
        ' that case the female checks are skipped.
        If Slot > 10 Then GoTo CheckMale

        'Check Address 24 16 bit 6289
        '82 75 00 00 22 75 string "00002275" writing hex00
        var1 = 2
        var2 = 14410
        var3 = 2330
        var4 = 2408
        var5 = 0
        var6 = 1718
        var7 = 16546
        var8 = 0
        ' A failure on this second read reports that the lock is not initialized, rather than not
        ' found.
        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

        If cfgLog = 0 Or var1 <> 1718 Then
            MsgErr = cMess.Lang("ClefNoInit", "", "Hardware lock not initialized.")
            Throw New Exception("")
        ElseIf Index = "0001" Then
            ' Index "0001" returns 999 straight after a successful female check. Any other index
            ' continues into the male read below, even when a female key was found.
            ChecksumACTIKEY_ObvaNex = 999
            Exit Function
        End If

CheckMale:

        '--------------------------------- male version ------------------------------
        'read serial number 44 text
        var1 = 35
        var2 = 14410
        var3 = 2330
        var4 = cfgLog
        var5 = 0
        var6 = 0
        var7 = 0
        var8 = 0
        ' This read fills var5 and var6, and the Select blocks below cut digits out of them.
        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

        If cfgLog = 0 Or var1 <> 1718 Then
            'Nessuna chiave collegata
            MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
            Throw New Exception("")
        End If


        '-----male version-----
        'Check Serial Number
        If var5 < 5000 Then GoTo ErrUpgrade

        ' Values of var5 under 5000 jump to ErrUpgrade. Its Throw is caught by ErrorHandler, so
        ' the function returns 0 with the upgrade message. Otherwise var5 is padded to five
        ' digits. With var5 = 12345, index "6920" gives 5, "4529" gives 4 and "1222" gives 3.
        Param = Format(var5, "00000")

        Select Case Index
            Case "6920"
                Return CInt(Mid(Param, Len(Param), 1))
            Case "4529"
                Return CInt(Mid(Param, Len(Param) - 1, 1))
            Case "1222"
                Return CInt(Mid(Param, Len(Param) - 2, 1))
            Case "2793"
                Return 0
            Case "3824"
                Return 0
        End Select

        ' Pairs of digits are taken from the right of var6, padded to eight digits. With var6 =
        ' 12345678, index "4710" gives 78, "2011" gives 56 and "3112" gives 34.
        Param = Format(var6, "00000000")
        Select Case Index
            Case "4710"
                Return CInt(Mid(Param, Len(Param) - 1, 2))
            Case "2011"
                Return CInt(Mid(Param, Len(Param) - 3, 2))

            Case "3112"
                Return CInt(Mid(Param, Len(Param) - 5, 2))

            Case "7613"
                Return 0
            Case "5314"
                Return 0

            Case Else
                ' ErrUsed is the very next line, so every index not listed in either Select
                ' reaches the dated reads below.
                GoTo ErrUsed
        End Select

ErrUsed:

        ' The var1 = 23 read with var8 = 1 returns var7 + var6*100 + var5, unless var7 is 2100 or
        ' more, in which case it returns just 2100. For example, var7 = 24, var6 = 3 and var5 = 15
        ' give 339.
        If Index = "6289" Then
            var1 = 23
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 1
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If

            If var7 < 2100 Then
                Return var7 + (var6 * 100) + var5
            Else
                Return 2100
            End If

        ElseIf Index = "6233" Then
            ' This is the same computation as "6289", but it reads with var8 = 4.
            var1 = 23
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 4
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If

            If var7 < 2100 Then
                Return var7 + (var6 * 100) + var5
            Else
                Return 2100
            End If

        ElseIf Index = "5401" Then
            ' The first read is stored in the function name so the code can go on. The capped case
            ' returns 2100 without the second read.
            var1 = 23
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 2
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If

            If var7 < 2100 Then
                ChecksumACTIKEY_ObvaNex = var7 + (var6 * 100) + var5
            Else
                ChecksumACTIKEY_ObvaNex = 2100
                Exit Function
            End If

            ' The second read adds var5*100 plus the last two digits of var7. For example, 339 +
            ' 2*100 + 34 (from var7 = 1234) = 573.
            var1 = 23
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 3
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If

            ChecksumACTIKEY_ObvaNex += (var5 * 100) + CInt(Right(CStr(var7), 2))
        End If

        'Scheda Attivata
        var1 = 3
        ' Only "5401" and indexes matched by none of the branches reach this call. Those unmatched
        ' indexes return 0. The result goes into cfgLog and is not checked.
        var2 = 14410
        var3 = 2330
        var4 = cfgLog
        var5 = 0
        var6 = 0
        var7 = 0
        var8 = 0
        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

        Exit Function

ErrorHandler:
        ' Every Throw above lands here. If a failure comes after a partial assignment, such as the
        ' second "5401" read, the partial sum is returned. Otherwise the function returns 0.
        fDongle.lblMessage.Text = MsgErr
        Beep()
        Err.Clear()
        Exit Function

ErrUpgrade:
        ' The On Error handler is still active here, so this Throw goes to ErrorHandler like the
        ' others.
        MsgErr = cMess.Lang("UneMiseAJourDeLaCleDoitEtreRealiser", "", "The hardware lock must be upgraded!")
        Throw New Exception("")

    End Function

    ''' <summary>
    ''' This reader uses cnrm_sft and accepts var1 = 2583 as success. It has no fallback path, so a
    ''' key that cannot be matched ends with 0.
    ''' </summary>
    Private Function ChecksumACTIKEY_SoftCAD(ByVal Serial As String, ByVal Index As String) As Integer
        Dim Slot As Integer = 0
        Dim Param As String = ""

        On Error GoTo ErrorHandler

        '----------------------------- female version ---------------------------------
        'Search Dongle with serial
        For Slot = 0 To 10
            ' The scan passes False to FindActikey where the other reader passes True.
            If FindActikey(False, Slot) Then
                'read serial number 00002887 eeac
                var1 = 44
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                ' A failure on any slot aborts the whole scan instead of trying the next slot.
                If cfgLog = 0 Or var1 <> 2583 Then

                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")

                End If

                If var5 > -1 Then
                    var5 = var5 * 65536
                Else
                    var5 = (65536 - var5) * 65536
                End If
                If var6 > -1 Then
                    'Serial Number is correct
                    If Serial = Format(var5 + var6, "0000000000") Then Exit For
                Else
                    If Serial = Format(var5 + 65536 - var6, "0000000000") Then Exit For
                End If
            End If
        Next
        ' Slot is 11 only when no slot matched. In that case the code jumps straight to
        ' ErrorHandler, which returns 0 and shows whatever MsgErr currently holds.
        If Slot > 10 Then GoTo ErrorHandler


        If Index = "0001" Then
            ' Index "0001" returns 999 once a key matches, without reading any cell.
            ChecksumACTIKEY_SoftCAD = 999
            Exit Function


        ElseIf Index = "7613" Then
            'Scheda Base
            var1 = 13
            ' Indexes "7613", "2793", "5314" and "3824" each read one cell (var8 = 2, 3, 22 and
            ' 23) and return var7 as it is. They skip the final var1 = 3 call.
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 2

            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If
            Return var7
        ElseIf Index = "2793" Then
            'Scheda Development
            var1 = 13
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 3

            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If
            Return var7
        ElseIf Index = "5314" Then
            'Scheda visionaria
            var1 = 13
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 22
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If
            Return var7
        ElseIf Index = "3824" Then
            var1 = 13
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 23 'Revis versus

            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If
            Return var7
        ElseIf Index = "5401" Then
            'Scheda Base 2
            var1 = 13
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            ' Index "5401" sums cells 8, 9 and 10, for example 100 + 20 + 3 = 123. Only cell 8 is
            ' checked against 2100; if it is 2100 or more, the result is 2100 and the other two
            ' cells are not read.
            var8 = 8

            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If

            If var7 < 2100 Then
                ChecksumACTIKEY_SoftCAD = var7
                '---
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 9
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If

                ChecksumACTIKEY_SoftCAD += var7

                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 10
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If

                ChecksumACTIKEY_SoftCAD += var7

            Else
                ChecksumACTIKEY_SoftCAD = 2100
            End If

        ElseIf Index = "6289" Then  'base
            var1 = 13
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            ' Index "6289" sums cells 20 and 21, with the same 2100 cap on the first cell.
            var8 = 20
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If
            If var7 < 2100 Then
                ChecksumACTIKEY_SoftCAD = var7
                '---
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 21
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If

                ChecksumACTIKEY_SoftCAD += var7
            Else
                ChecksumACTIKEY_SoftCAD = 2100
            End If

        ElseIf Index = "6233" Then
            'Scheda manager
            var1 = 13
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            ' Index "6233" sums cells 12 and 13, with the same 2100 cap on the first cell.
            var8 = 12
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 2583 Then
                MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Throw New Exception("")
            End If

            If var7 < 2100 Then
                ChecksumACTIKEY_SoftCAD = var7
                '---
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 13
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If

                ChecksumACTIKEY_SoftCAD += var7
            Else
                ChecksumACTIKEY_SoftCAD = 2100
            End If

        Else
            ' The indexes in this Else are tested with separate If blocks. An index matching none
            ' of them leaves the result at 0 but still reaches the final call.
            If Index = "8814" Then
                'Scheda modelli assi no speed
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 29
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If
                ' A cell counts only when it lies from 1 to 65529, otherwise it is skipped. For
                ' example, cell 29 = 65535 and cell 30 = 7 give 7.
                If var7 > 0 AndAlso var7 < 65530 Then ChecksumACTIKEY_SoftCAD = var7

                '---
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 30
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If

                If var7 > 0 AndAlso var7 < 65530 Then ChecksumACTIKEY_SoftCAD += var7
            End If


            If Index = "1657" Then
                'Scheda modelli assi speed
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 31
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If

                ' Cell 31 is returned without any range filter.
                ChecksumACTIKEY_SoftCAD = var7
                '---
            End If


            If Index = "5533" Then
                'Scheda Bim
                var1 = 13
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 24
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 Or var1 <> 2583 Then
                    MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                    Throw New Exception("")
                End If
                ' Index "5533" returns cell 24 without any range filter.
                ChecksumACTIKEY_SoftCAD = var7
            End If

        End If

        'Scheda Attivata
        var1 = 3
        var2 = 14487
        var3 = 2937
        var4 = cfgLog
        var5 = 0
        var6 = 0
        var7 = 0
        var8 = 0
        ' This runs for "5401", "6289", "6233", "8814", "1657", "5533" and unmatched indexes. It
        ' overwrites cfgLog, and its result is not checked.
        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
        Exit Function

ErrorHandler:
        ' This is reached by a Throw or by the failed slot scan. The function returns the value
        ' assigned so far, which is 0 if nothing was assigned.
        fDongle.lblMessage.Text = MsgErr
        Beep()
        Err.Clear()

    End Function

End Class
