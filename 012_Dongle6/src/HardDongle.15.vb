Option Strict Off
Option Explicit On

Partial Class HardDongle
	Implements System.IDisposable

	'UPGRADE_WARNING: L'étendue de 'QueryTable' a été modifiée avec l'ID 'A9E4979A-37FA-4718-9994-97DD76ED70A7'. Cliquez pour en savoir plus: 'ms-help://MS.VSCC.11.0/commoner/redir/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
	'UPGRADE_WARNING: L'étendue de 'CodeTunnelingSentinel' a été modifiée avec l'ID 'A9E4979A-37FA-4718-9994-97DD76ED70A7'. Cliquez pour en savoir plus: 'ms-help://MS.VSCC.11.0/commoner/redir/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'

	'----------------------------------------------

	Private Function SetCodeOption1(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
		Dim value As Integer
		On Error GoTo L0
		General.MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		If Right(CodeValue, 4) <> "1111" Then
			Err.Raise(85)
		End If
		General.MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
		value = CInt(Mid(CodeValue, 8, 5))
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 56, value, 1) <> 0 Then
			Err.Raise(3)
		End If
		Return True
L0:
		On Error Resume Next
		General.fDongle.lblMessage.Text = General.MsgErr
		Beep()
		Return False
	End Function

	Private Sub SetCodeOption2(ByRef Dng As DongleDef, ByVal CodeValue As String)
		Dim idx As Integer
		Dim ok As Boolean
		Dim value As Integer
		Dim response() As Byte
		Dim sp As Superpro
		Dim length As Integer
		Dim query() As Byte
		Dim counter As Long
		Dim answer() As Byte
		counter = 0
		length = 0
		ok = False
		Dim serialNum As String = ""
		sp = New Superpro
		On Error GoTo L0
		General.MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		If Right(CodeValue, 4) <> "3487" Then
			Err.Raise(85)
		End If
		General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
		Dim status As Integer
		Select Case Dng.Type
			Case TypeDongle.Actikey_ObvaNex

			Case TypeDongle.Actikey_SoftCAD
				serialNum = ""
				For counter = 0 To 10
					If FindActikey(False, counter) Then
						var1 = 44
						var2 = 14487
						var3 = 2937
						var4 = cfgLog
						var5 = 0
						var6 = 0
						var7 = 0
						var8 = 0
						cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
						If cfgLog <> 0 AndAlso var1 = 2583 Then
							If var5 > -1 Then
								var5 = var5 * 65536
							Else
								var5 = (65536 - var5) * 65536
							End If
							If var6 > -1 Then
								serialNum = Format(var5 + var6, "0000000000")
							Else
								serialNum = Format(var5 + (65536 - var6), "0000000000")
							End If
							If serialNum = Dng.Serial Then
								Exit For
							End If
						End If
					End If
					var5 = 0
				Next
				If counter > 10 Then
					serialNum = ""
				End If
				If Len(serialNum) > 0 Then
					General.MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					var7 = CInt(Mid(CodeValue, 8, 5))
					var8 = 5
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					If cfgLog = 0 OrElse var1 <> 2583 Then
						Err.Raise(85)
					End If
				End If
				var1 = 3
				var2 = 14487
				var3 = 2937
				var4 = cfgLog
				var5 = 0
				var6 = 0
				var7 = 0
				var8 = 0
				cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
			Case TypeDongle.Sentinel
				sp.RNBOsproFormatPacket()
				sp.RNBOsproInitialize()
				If mReseaux Then
					If sp.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
						Err.Raise(3)
					End If
				ElseIf sp.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
					Err.Raise(3)
				End If
				If sp.RNBOsproCheckTerminalService(1) <> 0 Then
					Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
				End If
				If sp.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CUInt(CodeTunnelingSentinel.Length)) <> 0 Then
					Err.Raise(3)
				End If
				status = sp.RNBOsproFindFirstUnit(2368)
				Do While status = 0 OrElse status = 70
					If sp.RNBOsproRead(0, value) = 0 Then
						status = 0
						If Dng.Serial = "5510" & Format(value, "000000") Then
							Exit Do
						End If
					End If
					status = sp.RNBOsproFindNextUnit()
				Loop
				If status <> 0 Then
					Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
				End If
				idx = CInt(Int(10 * Rnd() + 1))
				query = GetQueryData(idx)
				response = GetResponseData(idx)
				counter = 0
				length = CInt(QueryTable(idx).query.Length / 2)
				ReDim answer(length - 1)
				sp.RNBOsproQuery(8, query, answer, counter, CShort(length))
				ok = True
				For idx = 0 To length - 1
					ok = ok AndAlso answer(idx) = response(idx)
				Next
				If Not ok Then
					Err.Raise(3)
				End If
				General.MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
				value = CInt(Mid(CodeValue, 8, 5))
				If sp.RNBOsproOverwrite(28068, -3781, 5831, 37, value, 1) <> 0 Then
					Err.Raise(3)
				End If
				sp.RNBOsproCleanup()
		End Select
		Exit Sub
L0:
		On Error Resume Next
		sp.RNBOsproCleanup()
		General.fDongle.lblMessage.Text = General.MsgErr
		Beep()
	End Sub

	Private Function SetCodeOption2(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
		Dim value As Integer
		On Error GoTo L0
		General.MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		If Right(CodeValue, 4) <> "3487" Then
			Err.Raise(85)
		End If
		General.MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
		value = CInt(Mid(CodeValue, 8, 5))
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 37, value, 1) <> 0 Then
			Err.Raise(3)
		End If
		Return True
L0:
		On Error Resume Next
		General.fDongle.lblMessage.Text = General.MsgErr
		Beep()
		Return False
	End Function

	Private Sub SetCodeSubLicences(ByRef Dng As DongleDef, ByVal CodeValue As String)
		Dim idx As Integer
		Dim ok As Boolean
		Dim value As Integer
		Dim response() As Byte
		Dim sp As Superpro
		Dim length As Integer
		Dim query() As Byte
		Dim counter As Long
		Dim answer() As Byte
		counter = 0
		length = 0
		ok = False
		sp = New Superpro
		On Error GoTo L0
		General.MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		If Right(CodeValue, 4) <> "3399" Then
			Err.Raise(85)
		End If
		General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
		Select Case Dng.Type
			Case TypeDongle.Actikey_ObvaNex

			Case TypeDongle.Actikey_SoftCAD

			Case TypeDongle.Sentinel
				sp.RNBOsproFormatPacket()
				sp.RNBOsproInitialize()
				If mReseaux Then
					If sp.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
						Err.Raise(3)
					End If
				ElseIf sp.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
					Err.Raise(3)
				End If
				If sp.RNBOsproCheckTerminalService(1) <> 0 Then
					Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
				End If
				If sp.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CUInt(CodeTunnelingSentinel.Length)) <> 0 Then
					Err.Raise(3)
				End If
				Dim status As Integer = sp.RNBOsproFindFirstUnit(2368)
				Do While status = 0 OrElse status = 70
					If sp.RNBOsproRead(0, value) = 0 Then
						status = 0
						If Dng.Serial = "5510" & Format(value, "000000") Then
							Exit Do
						End If
					End If
					status = sp.RNBOsproFindNextUnit()
				Loop
				If status <> 0 Then
					Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
				End If
				idx = CInt(Int(10 * Rnd() + 1))
				query = GetQueryData(idx)
				response = GetResponseData(idx)
				counter = 0
				length = CInt(QueryTable(idx).query.Length / 2)
				ReDim answer(length - 1)
				sp.RNBOsproQuery(8, query, answer, counter, CShort(length))
				ok = True
				For idx = 0 To length - 1
					ok = ok AndAlso answer(idx) = response(idx)
				Next
				If Not ok Then
					Err.Raise(3)
				End If
				General.MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
				value = CInt(Mid(CodeValue, 8, 5))
				If sp.RNBOsproOverwrite(28068, -3781, 5831, 31, value, 1) <> 0 Then
					Err.Raise(3)
				End If
				sp.RNBOsproCleanup()
		End Select
		Exit Sub
L0:
		On Error Resume Next
		sp.RNBOsproCleanup()
		General.fDongle.lblMessage.Text = General.MsgErr
		Beep()
	End Sub

	Private Function SetCodeSubLicences(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
		Dim value As Integer
		On Error GoTo L0
		General.MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		If Right(CodeValue, 4) <> "3399" Then
			Err.Raise(85)
		End If
		General.MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
		value = CInt(Mid(CodeValue, 8, 5))
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 31, value, 1) <> 0 Then
			Err.Raise(3)
		End If
		Return True
L0:
		On Error Resume Next
		General.fDongle.lblMessage.Text = General.MsgErr
		Beep()
		Return False
	End Function

	Public Function ReadRegistreVirtuel(ByVal FileName As String) As String()
		On Error Resume Next
		Dim dki As dkiStruture
		Dim aes As New AESinVB(AESinVB.KeySize.Bits256, "")
		dki = New dkiStruture(System.IO.File.ReadAllBytes(FileName))
		Dim content As String = ""
		If dki.Response.Length = 0 Then
			content = aes.Decrypt(System.IO.File.ReadAllText(FileName, System.Text.Encoding.UTF8))
		Else
			content = aes.Decrypt(dki.Response)
		End If
		Return Split(content, "~|~")
	End Function

	Public Function ReadRegistre(ByVal Index As Integer) As String()
		Return ReadRegistre(Dongles(Index))
	End Function

	Public Function ReadRegistre(ByVal Serial As String) As String()
		If Dongles Is Nothing Then
			Return Nothing
		End If
		If Len(Serial) = 0 Then
			Return Nothing
		End If
		Serial = Replace(Serial, " ", "")
		For i As Integer = 0 To UBound(Dongles)
			If Dongles(i).Serial = Serial Then
				Return ReadRegistre(Dongles(i))
			End If
		Next
		Return Nothing
	End Function

	Public Function ReadRegistre(ByRef Dng As DongleDef) As String()
		On Error Resume Next
		Select Case Dng.Type
			Case TypeDongle.Actikey_ObvaNex
				Return ReadRegistreActikeyObvaNex(Dng.Serial)
			Case TypeDongle.Actikey_SoftCAD
				Return ReadRegistreActikeySoftCAD(Dng.Serial)
			Case TypeDongle.Sentinel
				Return ReadRegistreUSB(Dng.Serial)
		End Select
		Return Nothing
	End Function

	Private Function ReadRegistreUSB(ByVal Serial As String) As String()
		Dim value As Integer
		Dim status As Integer
		Dim sp As New Superpro
		Dim regs(65) As String
		On Error GoTo L2
		General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
		sp.RNBOsproFormatPacket()
		sp.RNBOsproInitialize()
		If mReseaux Then
			If sp.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
				General.MsgErr = "Error contact server."
				GoTo L2
			End If
		ElseIf sp.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
			General.MsgErr = "Error contact server."
			GoTo L2
		End If
		If sp.RNBOsproCheckTerminalService(1) <> 0 Then
			General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
			Err.Raise(3)
		End If
		If sp.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CUInt(CodeTunnelingSentinel.Length)) <> 0 Then
			General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
			Err.Raise(3)
		End If
		status = sp.RNBOsproFindFirstUnit(2368)
		Do While status = 0 OrElse status = 70
			If sp.RNBOsproRead(0, value) = 0 Then
				status = 0
				If Serial = "5510" & Format(value, "000000") Then
					Exit Do
				End If
			End If
			status = sp.RNBOsproFindNextUnit()
		Loop
		If status <> 0 Then
			General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
		Else
			On Error Resume Next
			For i As Integer = 0 To 64
				If sp.RNBOsproRead(i, value) = 0 Then
					If value = 65535 Then
						regs(i) = CStr(-1)
					Else
						regs(i) = CStr(value)
					End If
				Else
					regs(i) = CStr(0)
				End If
			Next
			If sp.RNBOsproGetHardLimit(value) = 0 Then
				regs(2) = CStr(value)
			End If
			sp.RNBOsproCleanup()
			ReadRegistreUSB = regs
			Exit Function
		End If
L2:
		On Error Resume Next
		sp.RNBOsproCleanup()
		General.cMess.Message(General.MsgErr, "", "ReadRegistreUSB", MsgBoxStyle.Exclamation)
		ReadRegistreUSB = Nothing
	End Function

	Private Function ReadRegistreActikeySoftCAD(ByVal Serial As String) As String()
		Dim idx As Integer
		Dim regs(97) As String
		On Error GoTo L1
		For idx = 0 To 10
			If FindActikey(False, idx) Then
				var1 = 44
				var2 = 14487
				var3 = 2937
				var4 = cfgLog
				var5 = 0
				var6 = 0
				var7 = 0
				var8 = 0
				cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
				If cfgLog = 0 OrElse var1 <> 2583 Then
					General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
					Err.Raise(85)
				Else
					If var5 > -1 Then
						var5 = var5 * 65536
					Else
						var5 = (65536 - var5) * 65536
					End If
					If var6 > -1 Then
						If Serial = Format(var5 + var6, "0000000000") Then
							Exit For
						End If
					Else
						If Serial = Format(var5 + (65536 - var6), "0000000000") Then
							Exit For
						End If
					End If
				End If
			End If
		Next
		If idx <= 10 Then
			On Error Resume Next
			For idx = 0 To 96
				var1 = 13
				var2 = 14487
				var3 = 2937
				var4 = cfgLog
				var5 = 0
				var6 = 0
				var7 = 0
				var8 = idx
				cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
				If cfgLog = 0 OrElse var1 <> 2583 Then
					Exit For
				End If
				regs(idx) = CStr(var7)
			Next
			var1 = 3
			var2 = 14487
			var3 = 2937
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 0
			cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
			ReadRegistreActikeySoftCAD = regs
			Exit Function
		End If
L1:
		General.cMess.Message(General.MsgErr, "", "ReadRegistreActikeySoftCAD", MsgBoxStyle.Exclamation)
		ReadRegistreActikeySoftCAD = Nothing
	End Function

	Private Function ReadRegistreActikeyObvaNex(ByVal Serial As String) As String()
		Dim idx As Integer
		Dim regs(14) As String
		On Error GoTo L1
		For idx = 0 To 10
			If FindActikey(True, idx) Then
				var1 = 44
				var2 = 14410
				var3 = 2330
				var4 = cfgLog
				var5 = 0
				var6 = 0
				var7 = 0
				var8 = 0
				cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
				If cfgLog = 0 OrElse var1 <> 1718 Then
					General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
					Err.Raise(85)
				Else
					If var5 > -1 Then
						var5 = var5 * 65536
					Else
						var5 = (65536 - var5) * 65536
					End If
					If var6 > -1 Then
						If Serial = Format(var5 + var6, "0000000000") Then
							Exit For
						End If
					Else
						If Serial = Format(var5 + (65536 - var6), "0000000000") Then
							Exit For
						End If
					End If
				End If
			End If
		Next
		If idx <= 10 Then
			On Error Resume Next
			var1 = 35
			var2 = 14410
			var3 = 2330
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 0
			cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
			If cfgLog = 0 OrElse var1 <> 1718 Then
				General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
				Err.Raise(45)
			Else
				regs(0) = CStr(var5)
				regs(1) = CStr(var6)
				regs(2) = CStr(var7)
			End If
			var1 = 23
			var2 = 14410
			var3 = 2330
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 1
			cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
			If cfgLog = 0 OrElse var1 <> 1718 Then
				General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
				Err.Raise(85)
			Else
				regs(3) = CStr(var5)
				regs(4) = CStr(var6)
				regs(5) = CStr(var7)
			End If
			var1 = 23
			var2 = 14410
			var3 = 2330
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 4
			cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
			If cfgLog = 0 OrElse var1 <> 1718 Then
				General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
				Err.Raise(85)
			Else
				regs(6) = CStr(var5)
				regs(7) = CStr(var6)
				regs(8) = CStr(var7)
			End If
			var1 = 23
			var2 = 14410
			var3 = 2330
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 2
			cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
			If cfgLog = 0 OrElse var1 <> 1718 Then
				General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
				Err.Raise(85)
			Else
				regs(9) = CStr(var5)
				regs(10) = CStr(var6)
				regs(11) = CStr(var7)
			End If
			var1 = 23
			var2 = 14410
			var3 = 2330
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 3
			cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
			If cfgLog = 0 OrElse var1 <> 1718 Then
				General.MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
				Err.Raise(85)
			Else
				regs(12) = CStr(var5)
				regs(13) = CStr(var6)
				regs(14) = CStr(var7)
			End If
			var1 = 3
			var2 = 14410
			var3 = 2330
			var4 = cfgLog
			var5 = 0
			var6 = 0
			var7 = 0
			var8 = 0
			cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
			ReadRegistreActikeyObvaNex = regs
			Exit Function
		End If
L1:
		General.cMess.Message(General.MsgErr, "", "ReadRegistreActikeyObvaNex", MsgBoxStyle.Exclamation)
		ReadRegistreActikeyObvaNex = Nothing
	End Function
End Class
