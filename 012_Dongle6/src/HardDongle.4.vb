Imports System.Runtime.InteropServices

Partial Friend Class HardDongle
    Implements IDisposable

    Public ReadOnly Dongles() As DongleDef


    ''' <summary>
    ''' Decodes a four-letter function code into a four-digit string in place. Each letter's
    ''' character code minus its own offset (65, 69, 79, 75) is appended as decimal text, and the
    ''' resulting number is reduced by the serial's last three digits and its first two digits. For
    ''' example, "BFPL" gives 1, 1, 1, 1, so "1111"; with serial "1234567" that becomes 1111 - 567 -
    ''' 12 = 532, formatted as "0532".
    ''' </summary>
    Private Sub UnCryptFunc(ByRef CodeFunc As String, ByVal Serial As String)

        Dim buff As String = ""
        ' Any failure, such as a code shorter than four characters, where Asc of an empty Mid
        ' result throws, or a non-numeric serial part, lands on L1. There the invalid-code message
        ' is shown and CodeFunc is left empty.
        On Error GoTo L1
        buff = Asc(Mid(CodeFunc, 1, 1)) - 65
        buff &= Asc(Mid(CodeFunc, 2, 1)) - 69
        buff &= Asc(Mid(CodeFunc, 3, 1)) - 79
        buff &= Asc(Mid(CodeFunc, 4, 1)) - 75

        CodeFunc = Format(CInt(buff) - CInt(Right(Serial, 3)) - CInt(Left(Serial, 2)), "0000")
Suite:
        Exit Sub
L1:
        fDongle.lblMessage.Text = cMess.Lang("CodeInvalide", "", "Invalid code.")
        Beep()
        CodeFunc = ""
        Resume Suite
    End Sub

    ''' <summary>
    ''' Decodes a 16-digit value in place using the four-digit decoded function code, the serial and
    ''' a date; on any error or a wrong final length CodeValue becomes empty. CodeFunc must already
    ''' hold four digits, because each of its characters is read as one digit.
    ''' </summary>
    Private Sub UnCryptValue(ByRef CodeFunc As String, ByRef CodeValue As String, ByVal Serial As String, ByVal ThisDate As Date)
        Dim M, En, i As Integer
        Dim P As String = ""
        En = 0
        M = 0
        i = 0
        Dim CD As String = ""
        Dim Cv As String = ""

        On Error GoTo L2
        If Len(CodeValue) = 0 OrElse Len(Serial) = 0 Then GoTo L2

        Cv = CodeValue
        ' Each four-digit group of the value has the matching single digit of the function code
        ' subtracted, so "0012" less digit 3 gives "0009".
        CD = Format(CInt(Mid(Cv, 1, 4)) - CInt(Mid(CodeFunc, 1, 1)), "0000")
        CD &= Format(CInt(Mid(Cv, 5, 4)) - CInt(Mid(CodeFunc, 2, 1)), "0000")
        CD &= Format(CInt(Mid(Cv, 9, 4)) - CInt(Mid(CodeFunc, 3, 1)), "0000")
        CD &= Format(CInt(Mid(Cv, 13, 4)) - CInt(Mid(CodeFunc, 4, 1)), "0000")

        ' The 16 digits are regrouped as 6, 5 and 5 and reduced by the year, month and day. For
        ' example, "002030" less year 2024 becomes "000006".
        Cv = Format(CInt(Mid(CD, 1, 6)) - ThisDate.Year, "000000")
        Cv &= Format(CInt(Mid(CD, 7, 5)) - ThisDate.Month, "00000")
        Cv &= Format(CInt(Mid(CD, 12, 5)) - ThisDate.Day, "00000")
        CD = Cv
        ' Digits 13 to 16 act as bases and exponents: P = d13^d15 - d14^d16, which is added to the
        ' first twelve digits. For digits 2, 1, 3 and 0 that is 8 - 1 = 7.
        M = Mid(CD, 13, 1)
        En = Mid(CD, 15, 1)
        P = M ^ En
        M = Mid(CD, 14, 1)
        En = Mid(CD, 16, 1)
        P -= M ^ En
        CD = Format(CDbl(Left(CD, 12)) + CDbl(P), "000000000000") & Right(CD, 4)
        P = ""
        ' Reverses the first twelve digits. CLng then drops the leading zeros this produces, and
        ' Format restores the full twelve-digit width.
        For i = 0 To 11
            P &= Mid(CD, 12 - i, 1)
        Next
        CD = Format(CLng(P), "000000000000") & Format(CInt(Right(CD, 4)), "0000")
        ' The first two digits now give M^En, which is added to the last twelve digits while the
        ' first four are kept as they are.
        M = Left(CD, 1)
        En = Mid(CD, 2, 1)
        P = M ^ En
        CD = Mid(CD, 1, 4) & Format(CDbl(Right(CD, 12)) + (M ^ En), "000000000000")
        P = ""
        ' Reverses the last twelve digits, positions 16 down to 5, so the value is back to 4 + 12
        ' digits.
        For i = 0 To 11
            P &= Mid(CD, 16 - i, 1)
        Next

        CD = Format(CInt(Left(CD, 4)), "0000") & Format(CLng(P), "000000000000")
        Cv = CD
        CD = Left(CD, 8)
        ' Both eight-digit halves have the six serial digits starting at position 2 subtracted,
        ' one half at a time. A half that goes negative formats with a sign and fails the length
        ' check.
        CD = Format(CDbl(CD) - CDbl(Mid(Serial, 2, 6)), "00000000")
        CD &= Right(Cv, 8)
        Cv = CD
        CD = Right(CD, 8)
        CD = Format(CDbl(CD) - CDbl(Mid(Serial, 2, 6)), "00000000")
        CD = Left(Cv, 8) & CD

        If Len(CD) <> 16 Then GoTo L2
        CodeValue = CD

Suite:
        Exit Sub
L2:
        fDongle.lblMessage.Text = cMess.Lang("CodeInvalide", "", "Invalid code.")
        Beep()
        CodeValue = ""
        Resume Suite
    End Sub

    ''' <summary>
    ''' Applies the stored code to the dongle at this position in Dongles.
    ''' </summary>
    Public Sub ApplyCode(ByVal Index As Integer)
        ApplyCode(Dongles(Index))
    End Sub

    ''' <summary>
    ''' Every entry whose Serial matches is applied, so duplicates are applied once each and an
    ''' unknown serial does nothing.
    ''' </summary>
    Public Sub ApplyCode(ByVal Serial As String)
        Dim i As Integer
        For i = 0 To UBound(Dongles)
            If Dongles(i).Serial = Serial Then
                ApplyCode(Dongles(i))
            End If
        Next
    End Sub

    Public Sub ApplyCode(ByRef Dng As DongleDef)
        ' Recuperation du code pour ce numero de serie
        Dim oReg As New DongleRegistre(Dng.Serial, False)

        ' Nothing happens unless a code is stored for this serial. SetValidated runs only if the
        ' dispatched routine returned without throwing. A type with no matching Case is still
        ' marked validated.
        If oReg.HaveCode Then
            Select Case Dng.Type
                Case TypeDongle.Actikey_ObvaNex
                    ApplyActikey_ObvaNex(oReg)

                Case TypeDongle.Actikey_SoftCAD
                    ApplyActikey_SoftCAD(oReg)

                Case TypeDongle.Sentinel
                    ApplySentinel(oReg)

            End Select
            oReg.SetValidated()
        End If
    End Sub

    ''' <summary>
    ''' Locates the lock whose serial matches the stored one, then writes modules, versions, dates
    ''' and codes to it through a chain of cnrm calls. Each call receives the handle from the
    ''' previous one in var4 and returns the next one in cfgLog.
    ''' </summary>
    Private Sub ApplyActikey_ObvaNex(ByRef Dng As DongleRegistre)
        Dim i As Integer = 0
        Dim SerNo As Object = "" ' Numero de serie

        ' Probes up to eleven lock positions.
        For i = 0 To 10
            If FindActikey(True, i) Then
                var1 = 44
                var2 = 14410
                var3 = 2330
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                If cfgLog <> 0 Then
                    ' A call counts as successful only when cfgLog is nonzero and var1 comes back
                    ' as 1718. The serial is var5 * 65536 + var6, with negative halves adjusted
                    ' first. For example, var5 = 1 and var6 = 2 give "0000065538".
                    If var1 = 1718 Then
                        If var5 > -1 Then
                            var5 = var5 * 65536
                        Else
                            var5 = (65536 - var5) * 65536
                        End If
                        If var6 > -1 Then
                            SerNo = Format(var5 + var6, "0000000000")
                        Else
                            SerNo = Format(var5 + (65536 - var6), "0000000000")
                        End If
                        If SerNo = Dng.Serial Then Exit For

                    End If
                End If
            End If
            var5 = 0
        Next

        ' Exit For leaves i at most 10. Finishing the loop leaves i at 11, meaning no lock
        ' matched.
        If i > 10 Then Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))

        If Len(SerNo) > 0 Then

            var1 = 12
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 16546
            var8 = 0
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            var1 = 25
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            ' The cnrmoff result is passed as var6, and this call's outcome is not checked.
            var6 = cnrmoff("çhY£^" & ChrW(&H90) & ChrW(&HE2) & "B1" & ChrW(14) & "l;Xð" & ChrW(11) & "Ä")
            var7 = 16
            var8 = 0
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

            var1 = 12
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 5
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            var1 = 34
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 5000
            var7 = 0
            var8 = 0
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            var1 = 34
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            ' "05" followed by one digit per module forms the number, so modules 1, 0, 1 give
            ' 5101. The versions form two digits each, so 2, 3, 4 give 20304.
            var6 = CInt("05" & Format(Dng.Module_EdiConvert, "0") & Format(Dng.Module_KutchCAD, "0") & Format(Dng.Module_DevisCAD, "0"))
            var7 = CInt(Format(Dng.Version_EdiConvert, "00") & Format(Dng.Version_KutchCAD, "00") & Format(Dng.Version_DevisCAD, "00"))
            var8 = 0
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            ' Date de validit? du Sys
            var1 = 22
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = Dng.DateTo.Day 'jour
            var6 = Dng.DateTo.Month 'mois
            var7 = Dng.DateTo.Year 'Annee
            ' Years above 2100 are stored as 2100.
            If var7 > 2100 Then var7 = 2100
            var8 = 1
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            ' On test le code validit?
            var1 = 13
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            var7 = 0
            var8 = 5
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            ' Only a var7 value of at most &HFFFA is kept as the stored code. It is then compared
            ' with CodeDis, but only when the value read with var8 = 4, the same index the
            ' DateToDis write below uses, has a year under 2100.
            If var7 <= &HFFFA Then
                SerNo = var7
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
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                If var7 < 2100 Then
                    If Dng.CodeDis <> CInt(SerNo) Then
                        Throw New Exception(cMess.Lang("CodeSecretInvalide", "", "Invalid secret code."))
                    End If
                End If
            End If

            var1 = 22
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = Dng.DateToDis.Day 'jour
            var6 = Dng.DateToDis.Month 'mois
            var7 = Dng.DateToDis.Year 'Annee
            If var7 > 2100 Then var7 = 2100
            ' SerNo now holds the clamped year. A year of 2100, which is any DateToDis year of
            ' 2100 or later, writes code 0 instead of CodeDis.
            SerNo = var7
            var8 = 4
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            var1 = 12
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = 0
            var6 = 0
            If SerNo = 2100 Then
                var7 = 0
            Else
                var7 = Dng.CodeDis
            End If
            var8 = 5
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

            var1 = 22
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            var5 = Dng.DateFrom.Day 'jour
            var6 = Dng.DateFrom.Month 'mois
            var7 = Dng.DateFrom.Year 'Annee
            var8 = 2
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            ' Heure
            var1 = 22
            var2 = 14410
            var3 = 2330
            var4 = cfgLog
            ' The DateFrom time is written as hour and minute, with var6 fixed at 9.
            var5 = Dng.DateFrom.Hour
            var6 = 9
            var7 = Dng.DateFrom.Minute
            var8 = 3
            cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
            If cfgLog = 0 Or var1 <> 1718 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If
        End If

        ' This final call runs whenever a matching lock was found, and its result is not checked.
        var1 = 3
        var2 = 14410
        var3 = 2330
        var4 = cfgLog
        var5 = 0
        var6 = 0
        var7 = 0
        var8 = 0
        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

    End Sub

End Class
