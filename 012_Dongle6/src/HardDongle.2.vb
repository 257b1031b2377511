' Reads the licence contents of a hardware key into a DongleRegistre record, either live through
' repeated cnrm_sft calls or from an already captured string array of register values. In live
' mode it first finds which of up to eleven keys matches the record's serial, then asks for one
' numbered variable at a time by putting that number in var8 and reading the answer back from
' var7. Every live call passes the current cfgLog in var4 and stores the new one from the return
' value, so the calls form a chain that must run in this order. A zero cfgLog or a var1 other than
' 2583 after any checked call aborts the whole read with a localised "Hardware lock not found"
' exception.
Imports System.Runtime.InteropServices
Imports System.Reflection

Partial Friend Class HardDongle
    Implements IDisposable





    '*************************** CETTE PARTIE EST INTEGREE A ARCHITECHPC***************************
#Region "ArchiTECHPC"

    ''' <summary>
    ''' When DongleReg is Nothing every value comes from the key; otherwise DongleReg(n) stands in
    ''' for the live answer to variable n, so the array needs at least 32 entries because index 31
    ''' is read. The var1 to var8 and var5bis to var7bis values are not locals, so they keep their
    ''' contents between calls and are overwritten at each step. In the array path, string entries
    ''' are converted implicitly when compared with or assigned to numbers.
    ''' </summary>
    Private Sub ReadDongleACTIKEY_SoftCAD(ByRef Dng As DongleRegistre, ByVal DongleReg() As String)
        ' Year holds the year read first for each date, because var7 is reused for the second read
        ' of the same date.
        Dim Year As Integer = 0
        Dim i As Integer
        Dim Temp As String = ""
        If DongleReg Is Nothing Then
            ' Tries key indexes 0 to 10 and keeps the first whose serial matches Dng.Serial. A
            ' failed check on any index throws at once instead of trying the next one.
            For i = 0 To 10
                If FindActikey(False, i) Then
                    ' Function 44 returns the key's serial in two parts, var5 as the high part and
                    ' var6 as the low part.
                    var1 = 44 'ccn_FonctionEtVersion - recupere info concernant le soft
                    var2 = 14487
                    var3 = 2937
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 0
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    ' The same failure test follows every checked call below: cfgLog of zero or
                    ' var1 not 2583 means the key did not answer as expected.
                    If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                    ' Builds the high part of the serial; a negative var5 is first replaced by
                    ' 65536 minus it before the multiply.
                    If var5 > -1 Then
                        var5 = var5 * 65536
                    Else
                        var5 = (65536 - var5) * 65536
                    End If
                    ' Adds the low part and compares with Dng.Serial as a ten-digit zero-padded
                    ' string. For example var5 = 1 and var6 = 2 give 65536 + 2 = 65538, formatted
                    ' as 0000065538.
                    If var6 > -1 Then
                        If Dng.Serial = Format(var5 + var6, "0000000000") Then Exit For
                    Else
                        If Dng.Serial = Format(var5 + (65536 - var6), "0000000000") Then Exit For
                    End If
                End If
            Next
            ' If no index matched, the For loop ends with i at 11, which is how the search failure
            ' is detected here.
            If i > 10 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
        End If

        ' HardLimit is set to 1 in both live and array modes, whatever the key holds.
        Dng.HardLimit = 1

        'Version de SoftCAD
        If DongleReg Is Nothing Then
            ' Variable 2 is the version number stored times one hundred.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 2 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            ' 65535 is treated as "no version" and gives 0; otherwise 1250 would give 12.5.
            If var7 = 65535 Then
                Dng.Version_ArchiTECHPC = 0
            Else
                Dng.Version_ArchiTECHPC = var7 / 100
            End If
        Else
            If DongleReg(2) = 65535 Then
                Dng.Version_ArchiTECHPC = 0
            Else
                ' Same rule as the live path, applied to the stored entry 2.
                Dng.Version_ArchiTECHPC = DongleReg(2) / 100
            End If
        End If

        'Module de SoftCAD
        If DongleReg Is Nothing Then
            ' Variable 3 is the module code decoded by the Select Case below.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 3 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
        Else
            ' In array mode var7 is loaded from entry 3 so that one Select Case serves both paths.
            var7 = DongleReg(3)
        End If
        ' Each module type has two codes: the first sets CanUpdateArchiTECHPC to False, and the
        ' code one higher sets it to True (for example 19236 and 19237 both give Full). A code
        ' that matches no case leaves both fields as they were.
        Select Case var7
            Case 00000
                Dng.Module_ArchiTECHPC = ModuleType.Undefined
                Dng.CanUpdateArchiTECHPC = False
            Case 19236
                Dng.Module_ArchiTECHPC = ModuleType.Full
                Dng.CanUpdateArchiTECHPC = False
            Case 13861
                Dng.Module_ArchiTECHPC = ModuleType.Revendeur
                Dng.CanUpdateArchiTECHPC = False
            Case 14045
                Dng.Module_ArchiTECHPC = ModuleType.Education
                Dng.CanUpdateArchiTECHPC = False
            Case 20137
                Dng.Module_ArchiTECHPC = ModuleType.Render
                Dng.CanUpdateArchiTECHPC = False
            Case 15024
                Dng.Module_ArchiTECHPC = ModuleType.Lite_Color
                Dng.CanUpdateArchiTECHPC = False
            Case 15269
                Dng.Module_ArchiTECHPC = ModuleType.Lite_Metre
                Dng.CanUpdateArchiTECHPC = False
            Case 15158
                Dng.Module_ArchiTECHPC = ModuleType.Lite
                Dng.CanUpdateArchiTECHPC = False
            Case 13703
                Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre_Export_3D_DWG
                Dng.CanUpdateArchiTECHPC = False
            Case 12702
                Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre
                Dng.CanUpdateArchiTECHPC = False
            Case 12599
                Dng.Module_ArchiTECHPC = ModuleType.Draft_Export_3D_DWG
                Dng.CanUpdateArchiTECHPC = False
            Case 11598
                Dng.Module_ArchiTECHPC = ModuleType.Draft
                Dng.CanUpdateArchiTECHPC = False
            Case 17631
                Dng.Module_ArchiTECHPC = ModuleType.S2D_Metre
                Dng.CanUpdateArchiTECHPC = False
            Case 16373
                Dng.Module_ArchiTECHPC = ModuleType.S2D
                Dng.CanUpdateArchiTECHPC = False
            Case 20249
                Dng.Module_ArchiTECHPC = ModuleType.KutchCAD
                Dng.CanUpdateArchiTECHPC = False
            Case 13829
                Dng.Module_ArchiTECHPC = ModuleType.Minute3D
                Dng.CanUpdateArchiTECHPC = False
            Case 22334
                Dng.Module_ArchiTECHPC = ModuleType.FirstEdition
                Dng.CanUpdateArchiTECHPC = False
            Case 22110
                Dng.Module_ArchiTECHPC = ModuleType.KutchCAD_Lite
                Dng.CanUpdateArchiTECHPC = False

                'MISE A JOUR
            Case 19237
                Dng.Module_ArchiTECHPC = ModuleType.Full
                Dng.CanUpdateArchiTECHPC = True
            Case 13862
                Dng.Module_ArchiTECHPC = ModuleType.Revendeur
                Dng.CanUpdateArchiTECHPC = True
            Case 14046
                Dng.Module_ArchiTECHPC = ModuleType.Education
                Dng.CanUpdateArchiTECHPC = True
            Case 20138
                Dng.Module_ArchiTECHPC = ModuleType.Render
                Dng.CanUpdateArchiTECHPC = True
            Case 15025
                Dng.Module_ArchiTECHPC = ModuleType.Lite_Color
                Dng.CanUpdateArchiTECHPC = True
            Case 15270
                Dng.Module_ArchiTECHPC = ModuleType.Lite_Metre
                Dng.CanUpdateArchiTECHPC = True
            Case 15159
                Dng.Module_ArchiTECHPC = ModuleType.Lite
                Dng.CanUpdateArchiTECHPC = True
            Case 13704
                Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre_Export_3D_DWG
                Dng.CanUpdateArchiTECHPC = True
            Case 12703
                Dng.Module_ArchiTECHPC = ModuleType.Draft_Metre
                Dng.CanUpdateArchiTECHPC = True
            Case 12600
                Dng.Module_ArchiTECHPC = ModuleType.Draft_Export_3D_DWG
                Dng.CanUpdateArchiTECHPC = True
            Case 11599
                Dng.Module_ArchiTECHPC = ModuleType.Draft
                Dng.CanUpdateArchiTECHPC = True
            Case 17632
                Dng.Module_ArchiTECHPC = ModuleType.S2D_Metre
                Dng.CanUpdateArchiTECHPC = True
            Case 16374
                Dng.Module_ArchiTECHPC = ModuleType.S2D
                Dng.CanUpdateArchiTECHPC = True
            Case 20250
                Dng.Module_ArchiTECHPC = ModuleType.KutchCAD
                Dng.CanUpdateArchiTECHPC = True
            Case 13830
                Dng.Module_ArchiTECHPC = ModuleType.Minute3D
                Dng.CanUpdateArchiTECHPC = True
            Case 22335
                Dng.Module_ArchiTECHPC = ModuleType.FirstEdition
                Dng.CanUpdateArchiTECHPC = True
            Case 22111
                Dng.Module_ArchiTECHPC = ModuleType.KutchCAD_Lite
                Dng.CanUpdateArchiTECHPC = True

        End Select


        '***********************XXXXXXX SOFTCAD XXXXXXX********************************
        'Version dernier cadagrin
        If DongleReg Is Nothing Then
            ' Variable 22 is the second version number, stored times one hundred like variable 2.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 22 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
        Else
            var7 = DongleReg(22)
        End If
        ' 65535 again means "no version" and gives 0.
        If var7 = 65535 Then
            Dng.Version_SoftCAD3D = 0
        Else
            Dng.Version_SoftCAD3D = var7 / 100
        End If

        'Module SoftCAD3D
        If DongleReg Is Nothing Then
            ' Variable 23 is the second module code, decoded by the next Select Case.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 23 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
        Else
            var7 = DongleReg(23)
        End If

        ' The same pairing applies as above: each code and the code one higher give the same
        ' module type, without and with update rights. Unmatched codes leave Module_SoftCAD3D and
        ' CanUpdateSoftCAD3D unchanged.
        Select Case var7
                'NON MISE A JOUR
            Case 00000
                Dng.Module_SoftCAD3D = ModuleType.Undefined
                Dng.CanUpdateSoftCAD3D = False
            Case 20413
                Dng.Module_SoftCAD3D = ModuleType.Architectural
                Dng.CanUpdateSoftCAD3D = False
            Case 15024
                Dng.Module_SoftCAD3D = ModuleType.Universelle
                Dng.CanUpdateSoftCAD3D = False
            Case 14045
                Dng.Module_SoftCAD3D = ModuleType.Education
                Dng.CanUpdateSoftCAD3D = False

                'MISE A JOUR
            Case 20414
                Dng.Module_SoftCAD3D = ModuleType.Architectural
                Dng.CanUpdateSoftCAD3D = True
            Case 15025
                Dng.Module_SoftCAD3D = ModuleType.Universelle
                Dng.CanUpdateSoftCAD3D = True
            Case 14046
                Dng.Module_SoftCAD3D = ModuleType.Education
                Dng.CanUpdateSoftCAD3D = True
        End Select


        '***********************Date du dernier cadagrin************************
        'Month From
        If DongleReg Is Nothing Then
            ' DateFrom uses three variables: 8 is the year, 9 the month and day as MMDD, and 10
            ' the hour and minute as HHMM.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 8 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Year = var7
            ' A year of 2100 or more, including 65535, skips the next two reads and gives the
            ' fixed date 15 October 2100.
            If var7 < 2100 Then
                var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 9 'Numéro de la variable à remonter - ici date derniere protection
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                ' Splits a four-digit MMDD value: 1231 becomes "1231", so var6 gets month 12 and
                ' var5 gets day 31. A value under 1000 is zero-padded first, so 915 gives month 9,
                ' day 15.
                Temp = Format(var7, "0000")
                var6 = Left(Temp, Len(Temp) - 2)
                var5 = Right(Temp, 2)
                ' var7 was overwritten by the month and day read, so the saved year is put back
                ' before the date is built.
                var7 = Year
                var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                ' The hour and minute read uses the bis variables so that the day and month
                ' already held in var5 and var6 are not overwritten.
                var5bis = 0
                var6bis = 0
                var7bis = 0
                var8 = 10 'Numéro de la variable à remonter - ici date derniere protection
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5bis, var6bis, var7bis, var8)
                If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                ' Splits HHMM the same way: 0945 gives hour 9 and minute 45.
                Temp = Format(var7bis, "0000")
                var6bis = Left(Temp, Len(Temp) - 2)
                var5bis = Right(Temp, 2)
                ' New Date throws if the stored month, day, hour or minute is out of range.
                Dng.DateFrom = New Date(var7, var6, var5, var6bis, var5bis, 0)

            Else
                Dng.DateFrom = New Date(2100, 10, 15)
            End If
        Else
            ' Array mode reads entries 8, 9 and 10 and applies the same year test and splitting as
            ' the live path.
            Year = DongleReg(8)
            If DongleReg(8) < 2100 Then

                'Mois
                Temp = Format(DongleReg(9), "0000")
                var6 = Left(Temp, Len(Temp) - 2)
                var5 = Right(Temp, 2)
                var7 = Year
                'Heure
                Temp = Format(DongleReg(10), "0000")
                var6bis = Left(Temp, Len(Temp) - 2)
                var5bis = Right(Temp, 2)


                Dng.DateFrom = New Date(var7, var6, var5, var6bis, var5bis, 0)
            Else
                Dng.DateFrom = New Date(2100, 10, 15)
            End If
        End If

        'Month To
        If DongleReg Is Nothing Then
            ' DateTo uses variable 20 for the year and 21 for MMDD; it has no time part.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 20 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Year = var7
            ' Years of 2100 or more give the same fixed date 15 October 2100.
            If var7 < 2100 Then
                var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 21 'Numéro de la variable à remonter - ici date derniere protection
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                Temp = Format(var7, "0000")
                var6 = Left(Temp, Len(Temp) - 2)
                var5 = Right(Temp, 2)
                ' Restores the year, which the MMDD read overwrote in var7.
                var7 = Year
                Dng.DateTo = New Date(var7, var6, var5)
            Else
                Dng.DateTo = New Date(2100, 10, 15)
            End If

        Else
            ' Array mode uses entries 20 and 21 with the same rules.
            If DongleReg(20) < 2100 Then

                'Mois
                Temp = Format(DongleReg(21), "0000")
                var6 = Left(Temp, Len(Temp) - 2)
                var5 = Right(Temp, 2)
                var7 = CType(DongleReg(20), Integer)
                'Date complète
                Dng.DateTo = New Date(var7, var6, var5)
            Else
                Dng.DateTo = New Date(2100, 10, 15)
            End If
        End If
        'DateToDis
        If DongleReg Is Nothing Then
            ' DateToDis uses variable 12 for the year and 13 for MMDD, decoded like DateTo.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 12 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Year = var7
            If var7 < 2100 Then
                var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 13 'Numéro de la variable à remonter - ici date derniere protection
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                Temp = Format(var7, "0000")
                var6 = Left(Temp, Len(Temp) - 2)
                var5 = Right(Temp, 2)
                ' Restores the year saved before the MMDD read.
                var7 = Year
                Dng.DateToDis = New Date(var7, var6, var5)
            Else
                Dng.DateToDis = New Date(2100, 10, 15)
            End If
        Else
            ' Array mode uses entries 12 and 13.
            If DongleReg(12) < 2100 Then

                'Mois
                Temp = Format(DongleReg(13), "0000")
                var6 = Left(Temp, Len(Temp) - 2)
                var5 = Right(Temp, 2)
                var7 = DongleReg(12)
                'Date complète
                Dng.DateToDis = New Date(var7, var6, var5)
            Else
                Dng.DateToDis = New Date(2100, 10, 15)
            End If
        End If

        'CodeDis
        If DongleReg Is Nothing Then
            ' Variable 14 is copied to CodeDis without any decoding.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 14 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Dng.CodeDis = var7

        Else
            Dng.CodeDis = DongleReg(14)
        End If

        'RentNewHour RentNewMinute
        If DongleReg Is Nothing Then
            ' Variable 29 is the renewal hour and variable 7 the renewal minute.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 29 'Heure de renouvellement
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Year = var7

            ' Only an hour from 1 to 65529 counts as set; then the minute is read, and 65535 there
            ' becomes -1. In that branch RentNewHour and RentNewMinute are not assigned.
            If var7 > 0 AndAlso var7 < 65530 Then
                Dng.RentPreviousHour = var7
                var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
                var2 = 14487
                var3 = 2937
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 7 'Minute de renouvellement
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                If var7 = 65535 Then
                    Dng.RentPreviousMinute = -1
                Else
                    Dng.RentPreviousMinute = var7
                End If
            Else
                ' An hour of 0 or 65530 and above marks all four rent fields as unset with -1.
                Dng.RentNewHour = -1
                Dng.RentNewMinute = -1
                Dng.RentPreviousHour = -1
                Dng.RentPreviousMinute = -1
            End If
        Else
            Year = DongleReg(29)
            ' Array mode uses entries 29 and 7 with the same range test and the same 65535 rule
            ' for the minute.
            If DongleReg(29) > 0 AndAlso DongleReg(29) < 65530 Then
                Dng.RentPreviousHour = DongleReg(29)
                If DongleReg(7) = 65535 Then
                    Dng.RentPreviousMinute = -1
                Else
                    Dng.RentPreviousMinute = DongleReg(7)
                End If
            Else
                Dng.RentNewHour = -1
                Dng.RentNewMinute = -1
                Dng.RentPreviousHour = -1
                Dng.RentPreviousMinute = -1
            End If
        End If

        'Language
        If DongleReg Is Nothing Then
            ' Variable 31 is copied to Language unchanged.
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 31 'Numéro de la variable à remonter - ici id version
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Dng.Language = var7
        Else
            Dng.Language = DongleReg(31)
        End If

        '-----------------------
        '   RACINE
        '-----------------------
        Dim TempStr As String = ""
        ' Variable 24 holds a set of option flags in two-character groups, read below from the
        ' right.
        If DongleReg Is Nothing Then
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 24 'Numéro de la variable à remonter - ici date derniere protection
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            ' The last 16 characters of ToBinary's result are parsed as a number and formatted
            ' back to 16 digits, so a shorter result gets leading zeros and exactly 16 characters
            ' remain to decode.
            TempStr = Format(CLng(Right(ToBinary(var7), 16)), "0000000000000000")
        Else
            TempStr = Format(CLng(Right(ToBinary(DongleReg(24)), 16)), "0000000000000000")
        End If

        'AJV => 2
        'APJViewer
        Dng.APJViewer = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' Each flag uses the two rightmost characters and is True only when exactly one of them is
        ' 1 ("01" or "10"); the pair is then removed so the next flag sees the following pair.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)
        'Banniere => 8
        If TempStr.EndsWith("0001") OrElse TempStr.EndsWith("0010") Then ' 1er cas
            ' Banniere uses four characters: a single 1 gives No, the four listed two-1 patterns
            ' give Along, and anything else, including 0000, gives Across. For example the value 6
            ' gives 0000000000000110: APJViewer reads "10" as True, then the last four of the rest
            ' are 0001, which gives No.
            Dng.Banniere = BanniereType.No
        ElseIf TempStr.EndsWith("0101") OrElse TempStr.EndsWith("1001") OrElse TempStr.EndsWith("1010") OrElse TempStr.EndsWith("0110") Then ' 2eme cas
            Dng.Banniere = BanniereType.Along
        Else ' 3eme cas
            Dng.Banniere = BanniereType.Across
        End If
        ' Removes the four Banniere characters before the next flag.
        TempStr = TempStr.Substring(0, TempStr.Length - 4)
        'Redway -=
        Dng.Redway = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' Removes the Redway pair before the next flag.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)
        'Materials -=
        Dng.Materials = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' Removes the Materials pair before the next flag.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)
        'Renovation -=
        Dng.Renovation = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' Removes the Renovation pair before the next flag.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)
        'CompatibilityWithFull -=
        Dng.CompatibilityWithFull = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' Removes the CompatibilityWithFull pair before the next flag.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)
        'Terrain -=
        Dng.Terrain = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' With 2 + 4 + 2 + 2 + 2 + 2 + 2 characters used, the 16-character string is now empty.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)

        '-----------------------
        'NATIONAL
        '-----------------------
        TempStr = ""
        ' Variable 5 holds a second flag set in the same 16-character format; only its two
        ' rightmost characters are decoded here.
        If DongleReg Is Nothing Then
            var1 = 13 'ccn_FonctionInfoIDB - recupere info diverses
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 5 'Numéro de la variable à remonter - ici date derniere protection
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> 2583 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            TempStr = Format(CLng(Right(ToBinary(var7), 16)), "0000000000000000")
        Else
            TempStr = Format(CLng(Right(ToBinary(DongleReg(5)), 16)), "0000000000000000")
        End If

        'ArchiWIZARD
        Dng.ArchiWIZARD = If(Not (TempStr.EndsWith("01") OrElse TempStr.EndsWith("10")), False, True)
        ' Removes the ArchiWIZARD pair; nothing else in this string is read.
        TempStr = TempStr.Substring(0, TempStr.Length - 2)

        'Remonte le numéro de Série dans le dongle
        If DongleReg Is Nothing Then
            ' Runs only in live mode; function 3 is called with the same codes, and its return
            ' goes into cfgLog without the var1 and cfgLog test used after the other calls.
            var1 = 3
            var2 = 14487
            var3 = 2937
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 0
            cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
        End If
    End Sub

#End Region
End Class
