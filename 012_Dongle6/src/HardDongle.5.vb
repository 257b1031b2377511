' Programs a hardware lock to match a DongleRegistre record. ApplyActikey_SoftCAD tries up to 11
' lock positions, reads each lock's serial number through cnrm_sft and stops on the one whose
' serial equals Dng.Serial. It then resets that lock and writes a fixed sequence of values: dates,
' module codes, versions, option flags, language and an optional rent time. Every request goes
' through the shared fields var1 to var8 and cfgLog. var1 sets the kind of request, var8 changes
' for each entry, var7 carries the value, and each call's return is passed back as var4 of the
' next one.
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb


Partial Friend Class HardDongle
    Implements IDisposable



    ''' <summary>
    ''' A lock whose serial equals Dng.Serial must be found before anything is written; if none of
    ''' the 11 positions matches, it throws without touching any lock. Each later write is checked,
    ''' and the first failed one ends the method with an exception, so the values already written
    ''' stay on the lock.
    ''' </summary>
    Private Sub ApplyActikey_SoftCAD(ByRef Dng As DongleRegistre)
        Dim i, insert As Integer
        ' CurKey holds, in turn, the formatted serial read from the lock, a year being written and
        ' the rent hour being written.
        Dim CurKey As Object = ""

        'Move through the list of dongles up to 10
        For i = 0 To 10
            ' FindActikey is asked about positions 0 to 10, so at most 11 locks are tried;
            ' positions where it returns False are skipped.
            If FindActikey(False, i) Then
                'Read Serial Number
                'Cf Documentation "1 - Admin_Doc.pdf" to build the right value

                'Read Serial Number
                'Initialise FNR 
                var1 = 44
                ' Request 44 sits under the serial-read comment; var2 and var3 carry the same two
                ' numbers in every call of this method.
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0

                ' cnrm_sft returns the new cfgLog and hands its answer back through the var
                ' fields, since var1, var5 and var6 are read right after it.
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                If cfgLog Then
                    ' A call counts as successful only when it returns nonzero and leaves var1 at
                    ' 2583; the same two tests guard every write further down.
                    If var1 = 2583 Then
                        'SerialNumber Byte 1-2
                        If var5 > -1 Then
                            ' The first half of the serial is shifted up 16 bits, e.g. var5 = 3
                            ' becomes 196608.
                            var5 *= 65536
                        Else
                            var5 = (65536 - var5) * 65536
                        End If

                        'SerialNumber Byte 3-4
                        If var6 > -1 Then
                            ' With var5 = 196608 and var6 = 1000 the sum is 197608, formatted to
                            ' ten digits as "0000197608", the form compared with Dng.Serial.
                            CurKey = VB.Format((var5) + (var6), "0000000000")
                        Else
                            CurKey = VB.Format((var5) + (65536 - var6), "0000000000")
                        End If
                        ' Exit For leaves i at the matching position, below 11, which the check
                        ' after the loop relies on.
                        If CurKey = Dng.Serial Then Exit For
                    End If

                End If

            End If

            var5 = 0
        Next i

        ' If the loop runs out without Exit For, i ends at 11, so this is the case where no lock
        ' carried the wanted serial.
        If i > 10 Then
            Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
        End If

        ' Only reached after a match, so CurKey holds the serial and the writes below go to that
        ' lock.
        If Len(CurKey) > 0 Then
            'Erase Key
            'Reset Key
            var1 = 12
            ' Two requests of type 12, with var8 = 0 and then var8 = 1, come before any value is
            ' written, under the reset and erase comments.
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 0
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

            'Erase Key
            'Initialise FNR 
            var1 = 12
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 1
            ' var4 always receives cfgLog from the call before, so each call is chained to the
            ' previous call's result.
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)


            ' Entries 2 to 30 are filled with &HFFFF except 7, 29 and 30, which this loop leaves
            ' alone; that is 26 writes, each checked.
            For insert = 2 To 30
                Select Case insert
                    Case 7
                        'Pulling Ability
                    Case 29
                        'Management of Revision Life
                    Case 30
                        'Encrypt Parameters
                    Case Else
                        var1 = 12
                        var2 = 14487
                        var3 = 2937
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = &HFFFF
                        var8 = insert
                        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                        If (cfgLog = 0) Or (var1 <> 2583) Then
                            Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                        End If
                End Select
            Next

            'Fixed Value
            var1 = 12
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            ' Entry 4 gets &H5A45 here and is written again near the end, where the choice between
            ' &H5A45 and &H5A46 depends on DateToDis.
            var7 = &H5A45
            var8 = 4
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then
                Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            ' The current year, month-day and hour-minute are written only when at least one of
            ' the two dates falls before 2100. A date from 2100 on is never written as a date; its
            ' entries keep the &HFFFF from the fill loop.
            If Dng.DateToDis.Year < 2100 OrElse Dng.DateTo.Year < 2100 Then

                'Month
                var1 = 12
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                ' Entry 8 gets the current calendar year as a plain number.
                var7 = VB.Now.Year
                var8 = 8
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then
                    Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

                'Date
                var1 = 12
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                ' Month and day share one value as month * 100 + day, e.g. 15 March gives 315.
                var7 = (VB.Now.Month * 100) + VB.Now.Day
                var8 = 9
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then
                    Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

                'Time
                var1 = 12
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                ' Time is packed the same way, hour * 100 + minute, e.g. 14:07 gives 1407.
                var7 = (VB.Now.Hour * 100) + VB.Now.Minute
                var8 = 10
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then
                    Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If

            ' The DateTo year goes to entry 20 and its month-day to entry 21 in the month * 100 +
            ' day form.
            If Dng.DateTo.Year < 2100 Then
                'Year
                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                var7 = Dng.DateTo.Year : If var7 >= 2100 Then var7 = &HFFFF
                CurKey = var7 : var8 = 20
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

                'Mois
                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                If CurKey = &HFFFF Then
                    var7 = CurKey
                Else
                    var7 = (Dng.DateTo.Month * 100) + Dng.DateTo.Day
                End If
                var8 = 21 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            End If

            ' The DateToDis pair goes to entries 12 and 13 in the same way.
            If Dng.DateToDis.Year < 2100 Then
                'Year
                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                var7 = Dng.DateToDis.Year : If var7 >= 2100 Then var7 = &HFFFF
                CurKey = var7 : var8 = 12
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

                'Mois
                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                If CurKey = &HFFFF Then
                    var7 = CurKey
                Else
                    var7 = (Dng.DateToDis.Month * 100) + Dng.DateToDis.Day
                End If
                var8 = 13 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            'Year Code
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            ' Entry 14 gets Dng.CodeDis only when DateToDis is before 2100; otherwise it gets
            ' &HFFFF.
            If Dng.DateToDis.Year >= 2100 Then
                var7 = &HFFFF
            Else
                var7 = Dng.CodeDis
            End If
            var8 = 14 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Fixed Value
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            ' The final value of entry 4 depends only on whether DateToDis is before 2100.
            If Dng.DateToDis.Year >= 2100 Then
                var7 = &H5A45
            Else
                var7 = &H5A46
            End If

            var8 = 4 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Version Module
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            ' Each module type maps to a fixed code; types sharing a Case share a code, and any
            ' type not listed writes &HFFFF.
            Select Case Dng.Module_ArchiTECHPC
                Case ModuleType.Full, ModuleType.Architectural
                    var7 = 19236
                Case ModuleType.Revendeur
                    var7 = 13861
                Case ModuleType.Education
                    var7 = 14045
                Case ModuleType.Render
                    var7 = 20137
                Case ModuleType.Lite_Color
                    var7 = 15024
                Case ModuleType.Lite_Metre
                    var7 = 15269
                Case ModuleType.Lite, ModuleType.Universelle
                    var7 = 15158
                Case ModuleType.Draft_Metre_Export_3D_DWG
                    var7 = 13703
                Case ModuleType.Draft_Metre
                    var7 = 12702
                Case ModuleType.Draft_Export_3D_DWG
                    var7 = 12599
                Case ModuleType.Draft
                    var7 = 11598
                Case ModuleType.S2D_Metre
                    var7 = 17631
                Case ModuleType.S2D
                    var7 = 16373
                Case ModuleType.KutchCAD
                    var7 = 20249
                Case ModuleType.Minute3D
                    var7 = 13829
                Case ModuleType.FirstEdition
                    var7 = 22334
                Case ModuleType.KutchCAD_Lite
                    var7 = 22110
                Case Else
                    var7 = &HFFFF
            End Select
            ' When updates are allowed the code is raised by one, e.g. 19236 becomes 19237; &HFFFF
            ' is never incremented.
            If Dng.CanUpdateArchiTECHPC AndAlso var7 <> &HFFFF Then var7 += 1
            var8 = 3 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Version
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            If Dng.Version_ArchiTECHPC < 0 Then
                var7 = &HFFFF
            Else
                ' The version is stored times 100 and rounded by CInt, e.g. 2.5 becomes 250; any
                ' negative version writes &HFFFF instead.
                var7 = CInt(Dng.Version_ArchiTECHPC * 100)
            End If
            var8 = 2 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Version Module
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            Select Case Dng.Module_SoftCAD3D
                Case ModuleType.Full, ModuleType.Architectural
                    var7 = 20413
                Case ModuleType.Lite, ModuleType.Universelle
                    var7 = 15024
                Case ModuleType.Education
                    var7 = 14045
                Case Else
                    var7 = &HFFFF
            End Select
            ' The second module follows the same rules as the first, with its code written to
            ' entry 23 and its version to entry 22.
            If Dng.CanUpdateSoftCAD3D AndAlso var7 <> &HFFFF Then var7 += 1
            var8 = 23 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Version
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            If Dng.Version_SoftCAD3D < 0 Then
                var7 = &HFFFF
            Else
                var7 = CInt(Dng.Version_SoftCAD3D * 100)
            End If
            var8 = 22 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Module Information
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            ' Builds a 16-character string from two-character groups, one per option, plus four
            ' characters for the banner. For example, with only Terrain set and the banner Across,
            ' the string is "0100000000000000".
            Dim InfosModule As String = ""

            'Acces au terrain
            If Dng.Terrain Then InfosModule &= "01" Else InfosModule &= "00"
            'Portabilite
            If Dng.CompatibilityWithFull Then InfosModule &= "01" Else InfosModule &= "00"
            'Renovation
            If Dng.Renovation Then InfosModule &= "01" Else InfosModule &= "00"
            'Materials
            If Dng.Materials Then InfosModule &= "01" Else InfosModule &= "00"
            'Redway
            If Dng.Redway Then InfosModule &= "01" Else InfosModule &= "00"
            'Banniere
            If Dng.Banniere = BanniereType.Across Then
                InfosModule &= "0000"
            ElseIf Dng.Banniere = BanniereType.Along Then
                InfosModule &= "0101"
            Else
                InfosModule &= "0001"
            End If
            'APJViewer
            If Dng.APJViewer Then InfosModule &= "01" Else InfosModule &= "00"

            ' When every option is off and the banner is Across, the string is replaced by sixteen
            ' ones before conversion.
            If InfosModule = "0000000000000000" Then InfosModule = "1111111111111111"

            ' ToInteger turns the option string into the value stored in entry 24.
            var7 = ToInteger(InfosModule)
            var8 = 24 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'ArchiWIZARD
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            InfosModule = ""
            ' Only one two-character group is built here, "01" or "00", and written to entry 5.
            If Dng.ArchiWIZARD Then InfosModule &= "01" Else InfosModule &= "00"
            var7 = ToInteger(InfosModule)
            var8 = 5 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))

            'Langue
            var1 = 12 : var2 = 14487 : var3 = 2937
            var4 = cfgLog : var5 = 0 : var6 = 0
            ' Entry 31 gets Dng.Language unchanged.
            var7 = Dng.Language
            var8 = 31 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

            ' The rent time is updated only when a new hour is given. First, the hour and minute
            ' stored on the lock must match Dng.RentPreviousHour and RentPreviousMinute.
            If Dng.RentNewHour > -1 Then
                'Previous time
                'Read Hour
                var1 = 13 : var2 = 14487 : var3 = 2937
                ' Request 13 reads entry 29 back into var7, under the "Read Hour" comment; the
                ' minute is read the same way from entry 7.
                var4 = cfgLog : var5 = 0 : var6 = 0 : var7 = 0
                var8 = 29 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                ' A stored &HFFFF is mapped to -1, so it matches a previous time given as -1.
                If var7 = &HFFFF Then var7 = -1
                If Dng.RentPreviousHour <> CInt(var7) Then Throw New Exception(General.cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time."))

                'Read Minute
                var1 = 13 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0 : var7 = 0
                var8 = 7 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                If var7 = &HFFFF Then var7 = -1
                If Dng.RentPreviousMinute <> CInt(var7) Then Throw New Exception(General.cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time."))

                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                If Dng.RentNewHour = -1 Then
                    var7 = &HFFFF
                Else
                    var7 = Dng.RentNewHour
                End If
                ' CurKey remembers the hour just written, so the minute and entry 30 follow it:
                ' both get &HFFFF if the hour is &HFFFF, otherwise the new minute and 0.
                CurKey = var7
                var8 = 29 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Err.Raise(85)
                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                If CurKey = &HFFFF Then
                    var7 = &HFFFF
                ElseIf Dng.RentNewMinute > -1 AndAlso Dng.RentNewMinute < &HFFFA Then
                    ' A new minute below 0 or from &HFFFA up is stored as 0.
                    var7 = Dng.RentNewMinute
                Else
                    var7 = 0
                End If
                var8 = 7 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Err.Raise(85)
                var1 = 12 : var2 = 14487 : var3 = 2937
                var4 = cfgLog : var5 = 0 : var6 = 0
                If CurKey = &HFFFF Then
                    var7 = &HFFFF
                Else
                    var7 = 0
                End If
                var8 = 30 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If (cfgLog = 0) Or (var1 <> 2583) Then Err.Raise(85)
            End If
        End If

        'Validate all writings
        var1 = 3 : var2 = 14487 : var3 = 2937
        ' Request 3, under "Validate all writings", runs whenever the method gets this far,
        ' because any failed write has already thrown.
        var4 = cfgLog : var5 = 0 : var6 = 0
        var7 = 0 : var8 = 0 : cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

    End Sub


End Class
