Imports System.Runtime.InteropServices

Partial Friend Class HardDongle
    Implements System.IDisposable


    Private Sub SetCodeModuleAPC(ByRef Dng As HardDongle.DongleDef, ByVal CodeValue As String)
        Dim slot As Integer = 0
        Dim isMatching As Boolean
        Dim intValue As Integer = 0
        Dim vTunk As Byte() = Nothing
        Dim lTunk As Superpro
        Dim sizeTunk As Integer
        Dim bufWrtTunk As Byte() = Nothing
        Dim bufRdTunk As Byte() = Nothing
        Dim i As Long = 0
        sizeTunk = 0
        isMatching = False
        Dim SerialNumber As String = ""

        lTunk = New Superpro
        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left$(CodeValue, 6) <> "461587" Then Err.Raise(85)
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        Select Case Dng.Type
            Case HardDongle.TypeDongle.Actikey_ObvaNex
                Exit Sub
            Case HardDongle.TypeDongle.Actikey_SoftCAD
                'Lecture du numéro de série
                SerialNumber = ""
                For i = 0 To 10
                    If FindActikey(False, i) Then
                        var1 = 44
                        var2 = &H3897 '|-| Code 1st Word
                        var3 = &HB79 '|-| Code 2nd Word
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
                                    var5 = (65536 - var5) * 65536
                                End If
                                If var6 > -1 Then
                                    SerialNumber = Format(var5 + var6, "0000000000")
                                Else
                                    SerialNumber = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If SerialNumber = Dng.Serial Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                    var5 = 0
                Next
                If Len(SerialNumber) > 0 Then
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 12 'CODE_WRITE_INT 
                    var2 = &H3897 '|-| Code 1st Word
                    var3 = &HB79 '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = Microsoft.VisualBasic.Right$(CodeValue, 6) 'La clef
                    var8 = 3
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)
                End If
                var1 = 3
                var2 = &H3897 '|-| Code 1st Word
                var3 = &HB79 '|-| Code 2nd Word
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                Exit Sub
            Case HardDongle.TypeDongle.Sentinel
                lTunk.RNBOsproFormatPacket()
                lTunk.RNBOsproInitialize()
                If mReseaux Then
                    If lTunk.RNBOsproSetContactServer(mSentinelServer) Then Err.Raise(3)
                Else
                    If lTunk.RNBOsproSetContactServer("RNBO_STANDALONE") Then Err.Raise(3)
                End If
                If lTunk.RNBOsproCheckTerminalService(1) Then
                    Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                If lTunk.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) Then Err.Raise(3)
                slot = lTunk.RNBOsproFindFirstUnit(2368)
                While (slot = 0) Or (slot = 70)
                    If lTunk.RNBOsproRead(0, intValue) = 0 Then
                        slot = 0
                        If Dng.Serial = "5510" & Format$(intValue, "000000") Then Exit While
                    End If
                    slot = lTunk.RNBOsproFindNextUnit
                End While
                If slot Then
                    Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                slot = Int(10 * Rnd() + 1)
                vTunk = Me.GetQueryData(slot)
                bufWrtTunk = Me.GetResponseData(slot)
                i = 0
                sizeTunk = (QueryTable(slot).query.Length / 2)

                ReDim bufRdTunk(sizeTunk - 1)
                lTunk.RNBOsproQuery(8, vTunk, bufRdTunk, i, sizeTunk)
                'Comparaison de la reponse lue avec celle en memoire
                isMatching = True
                For slot = 0 To sizeTunk - 1
                    isMatching = (isMatching AndAlso (bufRdTunk(slot) = bufWrtTunk(slot)))
                Next
                If Not isMatching Then Err.Raise(3)
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                intValue = Microsoft.VisualBasic.Right$(CodeValue, 6) 'La clef
                If intValue = 0 Then intValue = -1
                If lTunk.RNBOsproOverwrite(28068, -3781, 5831, 35, intValue, 1) Then Err.Raise(3)
                lTunk.RNBOsproCleanup()
                Exit Sub
        End Select
        Exit Sub
Err:
        On Error Resume Next
        lTunk.RNBOsproCleanup()
        General.fDongle.lblMessage.Text = MsgErr
        Beep()
    End Sub
    Private Function SetCodeModuleAPC(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim Slot As Integer = 0

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left$(CodeValue, 6) <> "461587" Then Err.Raise(85)
        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
        Slot = Microsoft.VisualBasic.Right$(CodeValue, 6) 'La clef
        If Slot = 0 Then Slot = -1
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 35, Slot, 1) Then Err.Raise(3)
        Return True
Err:
        On Error Resume Next
        General.fDongle.lblMessage.Text = MsgErr
        Beep()
        Return False
    End Function
    Private Sub SetCodeModuleS3D(ByRef Dng As HardDongle.DongleDef, ByVal CodeValue As String)
        Dim slot As Integer = 0
        Dim isMatching As Boolean
        Dim intValue As Integer = 0
        Dim vTunk As Byte() = Nothing
        Dim lTunk As Superpro
        Dim sizeTunk As Integer
        Dim bufWrtTunk As Byte() = Nothing
        Dim bufRdTunk As Byte() = Nothing
        Dim i As Long = 0
        sizeTunk = 0
        isMatching = False
        Dim SerialNumber As String = ""

        lTunk = New Superpro
        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left$(CodeValue, 6) <> "352641" Then Err.Raise(85)
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        Select Case Dng.Type
            Case HardDongle.TypeDongle.Actikey_ObvaNex
                Exit Sub
            Case HardDongle.TypeDongle.Actikey_SoftCAD
                'Lecture du numéro de série
                SerialNumber = ""
                For i = 0 To 10
                    If FindActikey(False, i) Then
                        var1 = 44
                        var2 = &H3897 '|-| Code 1st Word
                        var3 = &HB79 '|-| Code 2nd Word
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
                                    var5 = (65536 - var5) * 65536
                                End If
                                If var6 > -1 Then
                                    SerialNumber = Format(var5 + var6, "0000000000")
                                Else
                                    SerialNumber = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If SerialNumber = Dng.Serial Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                    var5 = 0
                Next
                If Len(SerialNumber) > 0 Then
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 12 'CODE_WRITE_INT 
                    var2 = &H3897 '|-| Code 1st Word
                    var3 = &HB79 '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = Microsoft.VisualBasic.Right$(CodeValue, 6) 'La clef
                    var8 = 23 ' Emplacement de la clef 15 + Offset 8
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)
                End If
                var1 = 3
                var2 = &H3897 '|-| Code 1st Word
                var3 = &HB79 '|-| Code 2nd Word
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                Exit Sub
            Case HardDongle.TypeDongle.Sentinel
                lTunk.RNBOsproFormatPacket()
                lTunk.RNBOsproInitialize()
                If mReseaux Then
                    If lTunk.RNBOsproSetContactServer(mSentinelServer) Then Err.Raise(3)
                Else
                    If lTunk.RNBOsproSetContactServer("RNBO_STANDALONE") Then Err.Raise(3)
                End If
                If lTunk.RNBOsproCheckTerminalService(1) Then
                    Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                If lTunk.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) Then Err.Raise(3)

                slot = lTunk.RNBOsproFindFirstUnit(2368)

                While (slot = 0) Or (slot = 70)
                    If lTunk.RNBOsproRead(0, intValue) = 0 Then
                        slot = 0
                        If Dng.Serial = "5510" & Format$(intValue, "000000") Then Exit While
                    End If
                    slot = lTunk.RNBOsproFindNextUnit
                End While
                If slot Then
                    Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                slot = Int(10 * Rnd() + 1)
                vTunk = Me.GetQueryData(slot)
                bufWrtTunk = Me.GetResponseData(slot)
                i = 0
                sizeTunk = (QueryTable(slot).query.Length / 2)

                ReDim bufRdTunk(sizeTunk - 1)
                lTunk.RNBOsproQuery(8, vTunk, bufRdTunk, i, sizeTunk)
                'Comparaison de la reponse lue avec celle en memoire
                isMatching = True
                For slot = 0 To sizeTunk - 1
                    isMatching = (isMatching AndAlso (bufRdTunk(slot) = bufWrtTunk(slot)))
                Next
                If Not isMatching Then Err.Raise(3)
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                intValue = Microsoft.VisualBasic.Right$(CodeValue, 6) 'La clef
                If intValue = 0 Then intValue = -1
                If lTunk.RNBOsproOverwrite(28068, -3781, 5831, 55, intValue, 1) Then Err.Raise(3)
                lTunk.RNBOsproCleanup()
                Exit Sub
        End Select
        Exit Sub
Err:
        On Error Resume Next
        lTunk.RNBOsproCleanup()
        General.fDongle.lblMessage.Text = MsgErr
        Beep()
    End Sub
    Private Function SetCodeModuleS3D(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
        Dim Slot As Integer = 0

        On Error GoTo Err

        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left$(CodeValue, 6) <> "352641" Then Err.Raise(85)
        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
        Slot = Microsoft.VisualBasic.Right$(CodeValue, 6) 'La clef
        If Slot = 0 Then Slot = -1
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 55, Slot, 1) Then Err.Raise(3)
        Return True
Err:
        On Error Resume Next
        General.fDongle.lblMessage.Text = MsgErr
        Beep()
        Return False
    End Function
    Private Sub SetCodeDateDe(ByRef Dng As HardDongle.DongleDef, ByVal CodeValue As String)
        Dim slot As Integer = 0
        Dim isMatching As Boolean
        Dim intValue As Integer = 0
        Dim vTunk As Byte() = Nothing
        Dim lTunk As Superpro
        Dim sizeTunk As Integer
        Dim bufWrtTunk As Byte() = Nothing
        Dim bufRdTunk As Byte() = Nothing
        Dim i As Long = 0
        sizeTunk = 0
        isMatching = False
        Dim SerialNumber As String = ""

        lTunk = New Superpro
        On Error GoTo Err
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Microsoft.VisualBasic.Right$(CodeValue, 4) <> "5598" Then Err.Raise(85)
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        Select Case Dng.Type
            Case HardDongle.TypeDongle.Actikey_ObvaNex
                'Lecture du numéro de série
                SerialNumber = ""
                For i = 0 To 10
                    If FindActikey(True, i) Then
                        var1 = 44
                        var2 = &H384A '|-| Code 1st Word
                        var3 = &H91A '|-| Code 2nd Word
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
                                    SerialNumber = Format(var5 + var6, "0000000000")
                                Else
                                    SerialNumber = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If SerialNumber = Dng.Serial Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                    var5 = 0
                Next

                If Len(SerialNumber) > 0 Then
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 22 'CODE_WRITE_DATE
                    var2 = &H384A '|-| Code 1st Word
                    var3 = &H91A '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = Microsoft.VisualBasic.Mid$(CodeValue, 7, 2)
                    var6 = Microsoft.VisualBasic.Mid$(CodeValue, 5, 2)
                    var7 = Microsoft.VisualBasic.Mid$(CodeValue, 1, 4)
                    var8 = 2 'Date de fin de Validité de la Clef
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)

                    var1 = 22 'CODE_WRITE_DATE
                    var2 = &H384A '|-| Code 1st Word
                    var3 = &H91A '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = Microsoft.VisualBasic.Mid$(CodeValue, 9, 2)
                    var6 = "9"
                    var7 = "20" & Microsoft.VisualBasic.Mid$(CodeValue, 11, 2)
                    var8 = 3 'Emplacement de la clef 1 + Offset 2
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 1718 Then Err.Raise(85)
                End If

                var1 = 3
                var2 = &H384A '|-| Code 1st Word
                var3 = &H91A '|-| Code 2nd Word
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                Exit Sub

            Case HardDongle.TypeDongle.Actikey_SoftCAD
                'Lecture du numéro de série
                SerialNumber = ""
                For i = 0 To 10
                    If FindActikey(False, i) Then
                        var1 = 44
                        var2 = &H3897 '|-| Code 1st Word
                        var3 = &HB79 '|-| Code 2nd Word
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
                                    var5 = (65536 - var5) * 65536
                                End If
                                If var6 > -1 Then
                                    SerialNumber = Format(var5 + var6, "0000000000")
                                Else
                                    SerialNumber = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If SerialNumber = Dng.Serial Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                    var5 = 0
                Next
                If Len(SerialNumber) > 0 Then
                    var1 = 12 'Ecriture de la valeur de l' octet de validité limite
                    var2 = &H3897 '|-| Code 1st Word
                    var3 = &HB79 '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = Microsoft.VisualBasic.Mid$(CodeValue, 1, 4)
                    var8 = 8
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)
                    var1 = 12 'Ecriture du mois + jour
                    var2 = &H3897 '|-| Code 1st Word
                    var3 = &HB79 '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = Microsoft.VisualBasic.Mid$(CodeValue, 5, 2) & Microsoft.VisualBasic.Mid$(CodeValue, 7, 2)
                    var8 = 9
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)
                    var1 = 12 'Ecriture de l'année.
                    var2 = &H3897 '|-| Code 1st Word
                    var3 = &HB79 '|-| Code 2nd Word
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = Microsoft.VisualBasic.Mid$(CodeValue, 9, 2) & Microsoft.VisualBasic.Mid$(CodeValue, 11, 2)
                    var8 = 10
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then Err.Raise(85)
                    If var1 <> 2583 Then Err.Raise(85)
                End If
                var1 = 3
                var2 = &H3897 '|-| Code 1st Word
                var3 = &HB79 '|-| Code 2nd Word
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                Exit Sub


            Case HardDongle.TypeDongle.Sentinel
                lTunk.RNBOsproFormatPacket()
                lTunk.RNBOsproInitialize()
                If mReseaux Then
                    If lTunk.RNBOsproSetContactServer(mSentinelServer) Then Err.Raise(3)
                Else
                    If lTunk.RNBOsproSetContactServer("RNBO_STANDALONE") Then Err.Raise(3)
                End If
                If lTunk.RNBOsproCheckTerminalService(1) Then
                    Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                If lTunk.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) Then Err.Raise(3)

                slot = lTunk.RNBOsproFindFirstUnit(2368)

                While (slot = 0) Or (slot = 70)
                    If lTunk.RNBOsproRead(0, intValue) = 0 Then
                        slot = 0
                        If Dng.Serial = "5510" & Format$(intValue, "000000") Then Exit While
                    End If
                    slot = lTunk.RNBOsproFindNextUnit
                End While
                If slot Then
                    Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                slot = Int(10 * Rnd() + 1)
                vTunk = Me.GetQueryData(slot)
                bufWrtTunk = Me.GetResponseData(slot)
                i = 0
                sizeTunk = (QueryTable(slot).query.Length / 2)

                ReDim bufRdTunk(sizeTunk - 1)
                lTunk.RNBOsproQuery(8, vTunk, bufRdTunk, i, sizeTunk)
                'Comparaison de la reponse lue avec celle en memoire
                isMatching = True
                For slot = 0 To sizeTunk - 1
                    isMatching = (isMatching AndAlso (bufRdTunk(slot) = bufWrtTunk(slot)))
                Next
                If Not isMatching Then Err.Raise(3)
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                intValue = Microsoft.VisualBasic.Mid$(CodeValue, 1, 4) 'La clef
                If intValue > 2100 Then intValue = -1
                SerialNumber = CStr(intValue)

                If lTunk.RNBOsproOverwrite(28068, -3781, 5831, 40, intValue, 1) Then Err.Raise(3) 'Validité de la Clef
                If CDbl(SerialNumber) = -1 Then
                    intValue = -1
                Else
                    intValue = Microsoft.VisualBasic.Mid$(CodeValue, 5, 2) & Microsoft.VisualBasic.Mid$(CodeValue, 7, 2) 'La clef
                End If
                If lTunk.RNBOsproOverwrite(28068, -3781, 5831, 41, intValue, 1) Then Err.Raise(3) 'Validité de la Clef
                If CDbl(SerialNumber) = -1 Then
                    intValue = -1
                Else
                    intValue = Microsoft.VisualBasic.Mid$(CodeValue, 9, 2) & Microsoft.VisualBasic.Mid$(CodeValue, 11, 2) 'La clef
                End If
                If lTunk.RNBOsproOverwrite(28068, -3781, 5831, 42, intValue, 1) Then Err.Raise(3) 'Validité de la Clef

                lTunk.RNBOsproCleanup()
                Exit Sub
        End Select
        Exit Sub
Err:
        On Error Resume Next
        lTunk.RNBOsproCleanup()
        General.fDongle.lblMessage.Text = MsgErr
        Beep()
    End Sub
End Class
