Imports System.Security.Principal

Partial Class HardDongle

    ''' <summary>
    ''' cfgLog is shared by every call: each cnrm result is stored here, and the next call passes it
    ''' back in as var4, so the steps must run in the order shown.
    ''' </summary>
    Dim cfgLog As Int32
    Dim var1 As Int32
    Dim var2 As Int32
    Dim var3 As Int32
    Dim var4 As Int32
    Dim var5 As Int32
    Dim var6 As Int32
    Dim var7 As Int32
    ''' <summary>
    ''' These second set of fields receive the variable-3 read so that the variable-2 values still
    ''' held in var5 to var7 survive until DateFrom is built.
    ''' </summary>
    Dim var5bis As Int32
    Dim var6bis As Int32
    Dim var7bis As Int32
    Dim var8 As Int32

    ''' <summary>
    ''' Fills Dng either from the hardware lock through cnrm (when DongleReg is Nothing) or from the
    ''' string array DongleReg. The array path reads indexes 0 to 12 and 14, and CInt throws on any
    ''' non-numeric entry.
    ''' </summary>
    Private Sub ReadDongleACTIKEY_ObvaNex(ByRef Dng As DongleRegistre, ByVal DongleReg() As String)

        Dim i As Integer = 0
        Dim c As Integer = 0
        Dim ch As String = ""

        If DongleReg Is Nothing Then

            ' Tries indexes 0 to 10 and stops at the first lock whose serial equals Dng.Serial.
            ' That leaves c at 10 or less, so only a full pass without a match reaches the throw
            ' at c = 11.
            c = 0
            Do
                If FindActikey(True, c) Then
                    ' Read serial
                    var1 = 44                               ' Enonçage de l'action à effectuer (44=Lecture)
                    var2 = &H384A                           ' Mot Kay 1
                    var3 = &H91A                            ' Mot Key 2
                    var4 = cfgLog                           ' Numéro de l'Actikey
                    var5 = 0 : var6 = 0 : var7 = 0 : var8 = 0   ' Démarrage à la variable 1, lecture des données
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    ' A call counts as successful only when cnrm returns non-zero and writes &H6B6
                    ' back into var1. The code relies on cnrm updating var1 and var5 to var7 in
                    ' place.
                    If cfgLog <> 0 AndAlso var1 = &H6B6 Then
                        ' The serial is built from two 16-bit words, high word first. For example,
                        ' var5 = 3 and var6 = 100 give 3 * 65536 + 100 = 196708, which is compared
                        ' as "0000196708".
                        If var5 > -1 Then
                            Var5 *= &H10000
                        Else
                            Var5 = (&H1 * &H10000 - Var5) * &H10000
                        End If
                        If var6 > -1 Then
                            If Dng.Serial = Format(Var5 + Var6, "0000000000") Then
                                Exit Do
                            End If
                        Else
                            If Dng.Serial = Format(Var5 + (&H1 * &H10000 - Var6), "0000000000") Then
                                Exit Do
                            End If
                        End If
                    Else
                        ' Any lock found at this index that fails the status test raises error 85
                        ' instead of moving on to the next index.
                        Err.Raise(85)
                    End If
                End If
                c += 1
            Loop While c <= 10

            If c > 10 Then
                Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

        End If

        Dng.HardLimit = 1

        ' The hardware path runs an initialisation call before reading, and each later read uses
        ' the cfgLog returned by the call before it.
        If DongleReg Is Nothing Then
            ' Initialize actikey and find it
            var1 = &H2                              ' Action à effectuer = Initialisation + Changement de Code + Lecture du Serial number + Modification NewCode1 et 2
            var2 = &H384A                           ' Ancien Code 1
            var3 = &H91A                            ' Ancien Code 2
            var4 = &H968                            ' Nouveau Code 1
            var5 = 0 : var6 = &H6B6 : var7 = &H40A2 : var8 = 0  ' Numéro de version d'une clé, numéro de travail, controle
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> &H6B6 Then
                Throw New Exception(General.cMess.Lang("ClefNoInit", "", "Hardware lock not initialized."))
            End If

            var1 = &H23                             ' Lecture des données enregistrées en mémoire non volatile (variable 1 à 5). 
            var2 = &H384A
            var3 = &H91A
            var4 = cfgLog
            var5 = 0 : var6 = 0 : var7 = 0 : var8 = 0
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> &H6B6 Then
                Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            Else
                ' A value below 5000 means the stored data is not in the layout expected here. The
                ' hardware path rejects it, while the array path below just leaves the module and
                ' version fields unchanged.
                If var5 >= 5000 Then
                    ' Each module level is one digit taken from the right of the five-digit text.
                    ' For example, 51234 gives DevisCAD 4, KutchCAD 3 and EdiConvert 2.
                    ch = Format(var5, "00000")
                    Dng.Module_DevisCAD = CInt(Mid(ch, Len(ch), 1))
                    If Dng.Module_DevisCAD > 50 Then
                        Dng.Module_DevisCAD -= 50
                        Dng.CanUpdateDevisCAD = True
                    End If
                    Dng.Module_KutchCAD = CInt(Mid(ch, Len(ch) - 1, 1))
                    If Dng.Module_KutchCAD > 50 Then
                        Dng.Module_KutchCAD -= 50
                        Dng.Module_KutchCAD = ModuleType.None
                    End If
                    Dng.Module_Minute3D = ModuleType.None
                    Dng.Module_EdiConvert = CInt(Mid(ch, Len(ch) - 2, 1))
                    Dng.Module_ArchiTECHPC = ModuleType.None
                    Dng.Module_SoftCAD3D = ModuleType.None

                    ' Versions are two-digit groups taken from the right of the eight-digit text.
                    ' For example, 123456 becomes "00123456", which gives DevisCAD 56, KutchCAD 34
                    ' and EdiConvert 12.
                    ch = Format(var6, "00000000")
                    Dng.Version_DevisCAD = CInt(Mid(ch, Len(ch) - 1, 2))
                    Dng.Version_KutchCAD = CInt(Mid(ch, Len(ch) - 3, 2))
                    Dng.Version_Minute3D = -1
                    Dng.Version_EdiConvert = CInt(Mid(ch, Len(ch) - 5, 2))
                    Dng.Version_ArchiTECHPC = -1
                    Dng.Version_SoftCAD3D = -1
                Else
                    Throw New Exception(General.cMess.Lang("UneMiseAJourDeLaCleDoitEtreRealiser", "", "The hardware lock must be upgraded!"))
                End If
            End If
        Else
            ' In the array layout, entries 0 to 2 hold the raw module, version and third value, in
            ' the same order as the hardware read.
            var5 = CInt(DongleReg(0)) : var6 = CInt(DongleReg(1)) : var7 = CInt(DongleReg(2))
            If var5 >= 5000 Then
                ch = Format(var5, "00000")
                Dng.Module_DevisCAD = CInt(Mid(ch, Len(ch), 1))
                If Dng.Module_DevisCAD > 50 Then
                    Dng.Module_DevisCAD -= 50
                    Dng.CanUpdateDevisCAD = True
                End If
                Dng.Module_KutchCAD = CInt(Mid(ch, Len(ch) - 1, 1))
                If Dng.Module_KutchCAD > 50 Then
                    Dng.Module_KutchCAD -= 50
                    Dng.Module_KutchCAD = ModuleType.None
                End If
                Dng.Module_Minute3D = ModuleType.None
                Dng.Module_EdiConvert = CInt(Mid(ch, Len(ch) - 2, 1))
                Dng.Module_ArchiTECHPC = ModuleType.None
                Dng.Module_SoftCAD3D = ModuleType.None

                ch = Format(var6, "00000000")
                Dng.Version_DevisCAD = CInt(Mid(ch, Len(ch) - 1, 2))
                Dng.Version_KutchCAD = CInt(Mid(ch, Len(ch) - 3, 2))
                Dng.Version_Minute3D = -1
                Dng.Version_EdiConvert = CInt(Mid(ch, Len(ch) - 5, 2))
                Dng.Version_ArchiTECHPC = -1
                Dng.Version_SoftCAD3D = -1
            End If
        End If

        If DongleReg Is Nothing Then
            'DateTo (variable 1)
            var1 = &H17
            var2 = &H384A
            var3 = &H91A
            var4 = cfgLog
            ' var8 picks which non-volatile variable to read, and var5, var6 and var7 come back as
            ' day, month and year. Values that form no valid date make the Date constructor throw.
            var5 = 0 : var6 = 0 : var7 = 0 : var8 = 1
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> &H6B6 Then
                Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            ElseIf var7 < 2100 Then
                Dng.DateTo = New Date(var7, var6, var5)
            Else
                Dng.DateTo = New Date(2100, 10, 15)
            End If
        Else
            ' Entries 3 to 5 hold the day, month and year for DateTo, and entries 6 to 8 hold the
            ' same for DateToDis.
            var5 = CInt(DongleReg(3)) : var6 = CInt(DongleReg(4)) : var7 = CInt(DongleReg(5))
            If var7 < 2100 Then
                Dng.DateTo = New Date(var7, var6, var5)
            Else
                Dng.DateTo = New Date(2100, 10, 15)
            End If
        End If

        If DongleReg Is Nothing Then
            'DateToDis (variable 4)
            var1 = &H17
            var2 = &H384A
            var3 = &H91A
            var4 = cfgLog
            var5 = 0 : var6 = 0 : var7 = 0 : var8 = 4
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> &H6B6 Then
                Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            ElseIf var7 < 2100 Then
                Dng.DateToDis = New Date(var7, var6, var5)
            Else
                Dng.DateToDis = New Date(2100, 10, 15)
            End If
        Else
            var5 = CInt(DongleReg(6)) : var6 = CInt(DongleReg(7)) : var7 = CInt(DongleReg(8))
            If var7 < 2100 Then
                Dng.DateToDis = New Date(var7, var6, var5)
            Else
                Dng.DateToDis = New Date(2100, 10, 15)
            End If
        End If

        ' DATEFROM (variable 2 et 3)
        If DongleReg Is Nothing Then

            var1 = &H17
            var2 = &H384A
            var3 = &H91A
            var4 = cfgLog
            var5 = 0 : var6 = 0 : var7 = 0 : var8 = 2
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 OrElse var1 <> &H6B6 Then
                Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            var1 = &H17
            var2 = &H384A
            var3 = &H91A
            var4 = cfgLog
            var5bis = 0 : var6bis = 0 : var7bis = 0 : var8 = 3
            cfgLog = cnrm(var1, var2, var3, var4, var5bis, var6bis, var7bis, var8)
            If cfgLog = 0 OrElse var1 <> &H6B6 Then
                Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            ' DateFrom is taken from the stored values only when one of the two end dates was set
            ' to 2100; otherwise it gets the fixed 2100 date.
            If Dng.DateTo.Year >= 2100 OrElse Dng.DateToDis.Year >= 2100 Then
                ' Variable 2 gives the day, month and year, var5bis gives the hour, and the last
                ' two digits of var7bis give the minute. For example, 1245 gives 45, and 5 stays 5
                ' because Right returns the whole short string.
                Dng.DateFrom = New Date(var7, var6, var5, var5bis, CInt(Right(CStr(var7bis), 2)), 0)
            Else
                Dng.DateFrom = New Date(2100, 10, 15)
            End If
        Else
            If Dng.DateTo.Year >= 2100 OrElse Dng.DateToDis.Year >= 2100 Then
                ' Array order is day at index 9, month at 10 and year at 11, hour at 12 and minute
                ' at 14; index 13 is not read.
                Dng.DateFrom = New Date(CInt(DongleReg(11)), CInt(DongleReg(10)), CInt(DongleReg(9)), CInt(DongleReg(12)), CInt(DongleReg(14)), 0)
            Else
                Dng.DateFrom = New Date(2100, 10, 15)
            End If
        End If

        ' Rental times, language and the option flags are given fixed defaults on both paths,
        ' because the lock data read here has no field for them.
        Dng.RentNewHour = -1
        Dng.RentNewMinute = -1
        Dng.RentPreviousHour = -1
        Dng.RentPreviousMinute = -1

        Dng.Language = -1
        Dng.APJViewer = False
        Dng.Materials = False
        Dng.Renovation = False
        Dng.CompatibilityWithFull = False
        Dng.Terrain = False
        Dng.ArchiWIZARD = False

        If DongleReg Is Nothing Then
            ' Writes zeros into the non-volatile memory at the end of a hardware read. The return
            ' value is stored in cfgLog but is not checked.
            var1 = 3                                ' Enonçage de l'action à effectuer (3=Ecriture dans la mémoire non-volatile)
            var2 = &H384A                           ' Mot Kay 1
            var3 = &H91A                            ' Mot Key 2
            var4 = cfgLog                           ' Numéro de l'Actikey
            var5 = 0 : var6 = 0 : var7 = 0 : var8 = 0   ' Paramètres à écrire dans la mémoire non-volatile
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
        End If

    End Sub

End Class
