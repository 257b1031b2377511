Imports System.Web.Services

Partial Friend Class HardDongle
	Implements IDisposable

#Region " Déclarations "
	
	'Variables d'arguments

    ' Liste des requetes valides

    ' Dongle déport
#End Region

#Region "Actikey - SoftCAD"
	
	''' <summary>
	''' Writes an expiry date, a five-digit code section and the current date and time into the
	''' dongle described by Dng. CodeValue is read by position: characters 1-4 are the year, 5-6 and
	''' 7-8 are the two date parts, and the last eight characters are a five-digit number followed
	''' by the fixed suffix "198". For example, "2025123112345198" gives year 2025, parts "12" and
	''' "31", and number 12345. Failures jump to the handler, which shows whatever MsgErr was set
	''' last, so MsgErr is reassigned before each stage.
	''' </summary>
	Private Sub SetCodeDateDisA(ByRef Dng As DongleDef, ByVal CodeValue As String)
		
		Dim Response As Byte()
		Dim query As Byte()
		Dim quantity As Long
		Dim querylen As Integer
		Dim buffer As Byte()
		Dim cptr As Integer
		' Holds the key index tried in the Actikey loops. In the Sentinel branch it is also reused
		' as the value read from and written to each cell.
		Dim serialNumber As Integer = 0
		Dim porttype As Integer = 0
		Dim ResultSerial As String = ""
		' Created for every dongle type, so the error handler can always call cleanup on it, even
		' when the Actikey branches ran.
		Dim oSuperPro As Superpro = New Superpro
		
		
		' Every Err.Raise and every Throw below lands in SetCodeDateDisA_Err. The user then sees
		' MsgErr, not the exception text.
		On Error GoTo SetCodeDateDisA_Err
		
		'-- Message d'erreur erroné
		MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		
		' Rejects any code whose last three characters are not "198" before any dongle is touched.
		' MsgErr still holds the invalid-code message at this point.
		If Right(CodeValue, 3) <> "198" Then Err.Raise(85)
		
		'-- Message d'erreur erroné
		MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
		
		Select Case Dng.Type
			Case TypeDongle.Actikey_ObvaNex
				serialNumber = 0
				ResultSerial = ""
				' Tries key indexes 0 through 10, at most eleven probes. It stops early when the
				' serial read back equals Dng.Serial.
				Do While serialNumber <= 10
					' VERIFICATION DE LA PRÉSENCETE DE LA CLEF
					If FindActikey(True, serialNumber) Then
						var1 = 44
						var2 = 14410
						var3 = 2330
						var4 = cfgLog
						var5 = 0
						var6 = 0
						var7 = 0
						var8 = 0
						
						' cnrm takes all eight values by reference and returns results in them. In
						' this branch a call counts as good only when it returns nonzero and var1
						' comes back as 1718.
						cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
						
						If cfgLog Then
							If var1 = 1718 Then
								'clef présente
								'Récuperation du S/N au short/short
								
								If var5 > -1 Then
									' Builds the serial as high word times 65536 plus low word.
									' For example, var5 = 2 and var6 = 100 give 131172, formatted
									' as "0000131172" to match the ten-digit Dng.Serial.
									var5 = var5 * 65536
								Else
									var5 = (65536 - var5) * 65536
								End If
								If var6 > -1 Then
									ResultSerial = Format(var5 + var6, "0000000000")
								Else
									ResultSerial = Format(var5 + (65536 - var6), "0000000000")
								End If
								If ResultSerial = Dng.Serial Then Exit Do
							End If
						End If
					End If
					' Clears var5 so a failed probe on the next index does not carry over the
					' previous high word.
					var5 = 0
					serialNumber = serialNumber + 1
				Loop
				
				' ResultSerial is non-empty once any key has answered the presence query. Only
				' then are the write steps attempted.
				If Len(ResultSerial) > 0 Then
					
					MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
					
					'===le mot de passe secret========
					var1 = 13
					var2 = 14410
					var3 = 2330
					var4 = cfgLog
					var5 = 0
					var6 = 0
					var7 = 0
					var8 = 5
					
					cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
					
					' A zero return or a var1 other than 1718 means the key stopped answering. In
					' that case the key-not-found message replaces the write-error message.
					If cfgLog = 0 OrElse var1 <> 1718 Then
						MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
						Err.Raise(45)
					ElseIf var7 <= 65530 Then
						ResultSerial = CStr(var7)
						
						var1 = 23
						var2 = 14410
						var3 = 2330
						var4 = cfgLog
						var5 = 0
						var6 = 0
						var7 = 0
						var8 = 4
						
						cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
						
						If cfgLog Then
							If var1 <> 1718 Then Err.Raise(85)
						Else
							Err.Raise(85)
						End If
						
						' The secret check applies only when the value returned by the second read
						' is below 2100. The five digits before "198" must then equal the stored
						' number padded to five digits. For example, a stored 42 requires "00042".
						If var7 < 2100 Then
							If Mid((Right(CodeValue, 8)), 1, 5) <> Format(CInt(ResultSerial), "00000") Then
								MsgErr = General.cMess.Lang("CodeSecretInvalide", "", "Invalid secret code.")
								Err.Raise(85)
							End If
						End If
					End If
					'==============================================
					
					' SETCODE d'insertion du code secret Date et Display ACAD
					var1 = 22
					var2 = 14410
					var3 = 2330
					var4 = cfgLog
					' Passes the two date parts and the year in reverse order of the code:
					' characters 7-8, then 5-6, then 1-4.
					var5 = CInt(Mid(CodeValue, 7, 2))
					var6 = CInt(Mid(CodeValue, 5, 2))
					var7 = CInt(Mid(CodeValue, 1, 4))
					' Caps the year at 2100. ResultSerial then records the capped year for the
					' next step.
					If var7 > 2100 Then var7 = 2100
					ResultSerial = CStr(var7)
					var8 = 4
					
					cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 1718 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					var1 = 12
					var2 = 14410
					var3 = 2330
					var4 = cfgLog
					var5 = 0
					var6 = 0
					' When the year was capped to 2100, zero is written instead of the code's
					' five-digit number.
					If CDbl(ResultSerial) = 2100 Then
						var7 = 0
					Else
						var7 = CInt(Mid(Right(CodeValue, 8), 1, 5))
					End If
					var8 = 5
					
					cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 1718 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					var1 = 22
					var2 = 14410
					var3 = 2330
					var4 = cfgLog
					' Records today's day, month and year after the code values are written.
					var5 = Now.Day
					var6 = Now.Month
					var7 = Now.Year
					var8 = 2
					
					cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 1718 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					var1 = 22
					var2 = 14410
					var3 = 2330
					var4 = cfgLog
					' Records the hour, a fixed 9, and 2000 plus the minute. For example, 14:05 is
					' written as 14, 9, 2005.
					var5 = Now.Hour
					var6 = 9
					var7 = 2000 + Now.Minute
					var8 = 3
					
					cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 1718 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
				End If
				
				' Fin de session
				var1 = 3
				var2 = 14410
				var3 = 2330
				var4 = cfgLog
				var5 = 0
				var6 = 0
				var7 = 0
				var8 = 0
				
				' Ends the session on every pass through this branch, even when no key answered.
				cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
				
			Case TypeDongle.Actikey_SoftCAD
				
				serialNumber = 0
				ResultSerial = ""
				
				Do While serialNumber <= 10
					' VERIFICATION DE LA PRÉSENCETE DE LA CLEF
					If FindActikey(False, serialNumber) Then
						var1 = 44
						var2 = 14487
						var3 = 2937
						var4 = cfgLog
						var5 = 0
						var6 = 0
						var7 = 0
						var8 = 0
						
						' The SoftCAD branch uses cnrm_sft with its own pair of values, and a call
						' succeeds only when var1 comes back as 2583.
						cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
						
						If cfgLog Then
							If var1 = 2583 Then
								' TEST DE PRÉSENCE
								'Récuperation du S/N au short/short
								If var5 > -1 Then
									var5 = var5 * 65536
								Else
									var5 = (65536 - var5) * 65536
								End If
								If var6 > -1 Then
									ResultSerial = Format(var5 + var6, "0000000000")
								Else
									ResultSerial = Format(var5 + (65536 - var6), "0000000000")
								End If
								If ResultSerial = Dng.Serial Then Exit Do
							End If
						End If
					End If
					var5 = 0
					
					serialNumber = serialNumber + 1
				Loop
				If Len(ResultSerial) > 0 Then
					'===le mot de passe secret========
					var1 = 13
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					var7 = 0
					var8 = 14
					
					' Reads the stored secret number, as the ObvaNex branch does. Here a second
					' read with var8 12 supplies the value tested against 2100.
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog = 0 OrElse var1 <> 2583 Then
						MsgErr = General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
						Err.Raise(45)
					ElseIf var7 <= 65530 Then
						ResultSerial = CStr(var7)
						
						var1 = 13
						var2 = 14487
						var3 = 2937
						var4 = cfgLog
						var5 = 0
						var6 = 0
						var7 = 0
						var8 = 12
						
						cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
						
						If cfgLog Then
							If var1 <> 2583 Then Err.Raise(85)
						Else
							Err.Raise(85)
						End If
						
						If var7 < 2100 Then
							
							If Mid((Right(CodeValue, 8)), 1, 5) <> Format(CInt(ResultSerial), "00000") Then
								MsgErr = General.cMess.Lang("CodeSecretInvalide", "", "Invalid secret code.")
								Err.Raise(85)
							End If
						End If
					End If
					'==============================================
					
					' SETCODE Date d'expiration ACAD
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					var7 = CInt(Mid(CodeValue, 1, 4))
					' A year of 2100 or more becomes 65535 (&HFFFF). ResultSerial then carries
					' that marker, and the steps below write 65535 instead of date values.
					If var7 >= 2100 Then var7 = &HFFFF
					ResultSerial = CStr(var7)
					var8 = 12
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					' SETCODE Premier mot de la date de suppression
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					If (CDbl(ResultSerial) = &HFFFF) Then
						var7 = CInt(ResultSerial)
					Else
						' Joins the two date parts into one number. For example, "12" and "31"
						' give 1231.
						var7 = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
					End If
					var8 = 13
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					' SETCODE Second mot de la date de suppression
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					If (CDbl(ResultSerial) = &HFFFF) Then
						var7 = &HFFFF
					Else
						var7 = CInt(Mid(Right(CodeValue, 8), 1, 5))
					End If
					var8 = 14
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					' Writes 23109 when the year reached the 65535 marker and 23110 otherwise.
					If (CDbl(ResultSerial) = &HFFFF) Then
						var7 = 23109
					Else
						var7 = 23110
					End If
					var8 = 4
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					' In the marker case, a further read can turn ResultSerial into "1". If that
					' read returns below 2100, the reset fields below receive the current date and
					' time instead of 65535.
					If (CDbl(ResultSerial) = &HFFFF) Then
						var1 = 13
						var2 = 14487
						var3 = 2937
						var4 = cfgLog
						var5 = 0
						var6 = 0
						var7 = 0
						var8 = 20
						
						cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
						
						If cfgLog Then
							If var1 <> 2583 Then Err.Raise(85)
						Else
							Err.Raise(85)
						End If
						
						If var7 < 2100 Then
							ResultSerial = CStr(1)
						End If
					End If
					
					' SETCODE Année de reinitialisation
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					' With the marker still set, the year, month-day and time fields all receive
					' 65535. Otherwise they receive the current values.
					If (CDbl(ResultSerial) = &HFFFF) Then
						var7 = CInt(ResultSerial)
					Else
						var7 = Now.Year
					End If
					var8 = 8
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					' SETCODE mois et jours de reinitialisation
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					If (CDbl(ResultSerial) = &HFFFF) Then
						var7 = CInt(ResultSerial)
					Else
						' Encodes month and day as month times 100 plus day. For example, 7 March
						' gives 307.
						var7 = Now.Month * 100 + Now.Day
					End If
					var8 = 9
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
					
					' SETCODE de l'heure de reinitialisation
					var1 = 12
					var2 = 14487
					var3 = 2937
					var4 = cfgLog
					var5 = 0
					var6 = 0
					If (CDbl(ResultSerial) = &HFFFF) Then
						var7 = CInt(ResultSerial)
					Else
						' Encodes time as hour times 100 plus minute. For example, 14:05 gives
						' 1405.
						var7 = Now.Hour * 100 + Now.Minute
					End If
					var8 = 10
					
					cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
					
					If cfgLog Then
						If var1 <> 2583 Then Err.Raise(85)
					Else
						Err.Raise(85)
					End If
				End If
				
				' Fin de session
				var1 = 3
				var2 = 14487
				var3 = 2937
				var4 = cfgLog
				var5 = 0
				var6 = 0
				var7 = 0
				var8 = 0
				
				' Closes the SoftCAD session whether or not a key answered.
				cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
				
			Case TypeDongle.Sentinel
				'---------------------------------------------------------
				' Sentinel SuperPro Dongle
				'---------------------------------------------------------
				Dim lStatus As Integer
				Dim reqNum As Integer
				Dim check As Boolean
				
				'-- Format des autres packets
				oSuperPro.RNBOsproFormatPacket()
				
				'-- Initialisation
				oSuperPro.RNBOsproInitialize()
				
				'-- Communication serveur
				If mReseaux Then
					' In network mode the server name from mSentinelServer is contacted. Otherwise
					' the standalone setting is used. Any nonzero status aborts.
					lStatus = oSuperPro.RNBOsproSetContactServer(mSentinelServer)
					If lStatus <> 0 Then
						Err.Raise(3)
					End If
				Else
					lStatus = oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE")
					If lStatus <> 0 Then
						Err.Raise(3)
					End If
				End If
				
				'-- Vérifier la présence d'une clé
				lStatus = oSuperPro.RNBOsproCheckTerminalService(1)
				' Thrown inside the On Error block, so the handler catches it and shows MsgErr.
				If lStatus <> 0 Then
					Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
				End If
				
				'-- SET DEVELOPER KEY ---------------------------------------------------------------
				lStatus = oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				'------------------------------------------------------------------------------------
				
				'-- Recherche la première unité ayant le produit 2368. ----------------------------
				lStatus = oSuperPro.RNBOsproFindFirstUnit(2368)
				
				'-- boucle de recherche des clés autre que la première
				Do While lStatus = 0 OrElse lStatus = 70
					' test de lecture de la donnée
					lStatus = oSuperPro.RNBOsproRead(0, serialNumber)
					' Reads cell 0 of each found unit. The unit matches when "5510" plus that
					' value padded to six digits equals Dng.Serial.
					If lStatus = 0 Then
						lStatus = 0
						If Dng.Serial = "5510" & Format(serialNumber, "000000") Then
							Exit Do
						End If
					End If
					' The loop ends when the search returns a status other than 0 or 70. Only a
					' break on a match leaves lStatus at 0, so any other ending is treated as key
					' absent.
					lStatus = oSuperPro.RNBOsproFindNextUnit()
				Loop
				'-- Vérifier si la clef est présente
				If lStatus <> 0 Then
					' La clé est absente ---------------------------------------------------------------
					Throw New Exception(General.cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
				End If
				
				' création d'un challenge Tunnel Sentinel
				reqNum = CInt(Int((10 * Rnd()) + 1))
				' Picks one of ten stored challenges at random, together with its expected answer.
				query = Me.GetQueryData(reqNum)
				Response = Me.GetResponseData(reqNum)
				' The byte count is half the stored query's length, and it sizes the answer
				' buffer.
				querylen = QueryTable(reqNum).query.Length / 2
				ReDim buffer(querylen - 1)
				
				'---Envoi du challenge sur la clef
				quantity = 0
				lStatus = oSuperPro.RNBOsproQuery(8, query, buffer, quantity, CShort(querylen))
				
				' validation de la reponse
				check = True
				' Every returned byte must equal the expected answer. A single mismatch makes
				' check False and aborts before any cell is written. The status from the query
				' call itself is not examined.
				For cptr = 0 To querylen - 1
					check = (check AndAlso buffer(cptr) = Response(cptr))
				Next cptr
				
				If Not check Then
					Err.Raise(3)
				End If
				
				'==============================================
				
				MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
				
				' SETCODE Date d'expiration ACAD
				serialNumber = CInt(Mid(CodeValue, 1, 4))
				' A year of 2100 or more is stored as -1. ResultSerial keeps it as the marker
				' tested by the later steps.
				If serialNumber >= 2100 Then serialNumber = -1
				ResultSerial = CStr(serialNumber)
				' Each write passes the same three values and a cell number. The cells used are
				' 44, 45, 46 and 36, then 40, 41 and 42 for the reset date and time.
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 44, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				' SETCODE Premier mot de la date de suppression
				If CDbl(ResultSerial) = -1 Then
					serialNumber = -1
				Else
					serialNumber = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
				End If
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 45, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				' SETCODE Second mot de la date de suppression
				serialNumber = CInt(Mid(Right(CodeValue, 8), 1, 5))
				' Unlike the Actikey branches, the five-digit number is written even when the year
				' was turned into -1.
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 46, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				If CDbl(ResultSerial) = -1 Then
					serialNumber = 23109
				Else
					serialNumber = 23110
				End If
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 36, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				' Cell 52 is read into porttype. Together with the year, it decides whether the
				' reset fields get real values.
				lStatus = oSuperPro.RNBOsproRead(52, porttype)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				' A real year (above 0) or a positive cell 52 changes the marker to 1, so the
				' reset fields below get the current date and time. They stay -1 only when the
				' year was -1 and cell 52 is 0 or less.
				If CDbl(ResultSerial) > 0 Or porttype > 0 Then
					' Valeur à sauvegarder (pas de FF FF !!!)
					ResultSerial = CStr(1)
				End If
				
				' SETCODE Année de reinitialisation
				If (CDbl(ResultSerial) = -1) Then
					serialNumber = -1
				Else
					serialNumber = Now.Year
				End If
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 40, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				' SETCODE mois et jours de reinitialisation
				If (CDbl(ResultSerial) = -1) Then
					serialNumber = -1
				Else
					serialNumber = Now.Month * 100 + Now.Day
				End If
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 41, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				' SETCODE de l'heure de reinitialisation
				If (CDbl(ResultSerial) = -1) Then
					serialNumber = -1
				Else
					serialNumber = Now.Hour * 100 + Now.Minute
				End If
				lStatus = oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 42, serialNumber, 1)
				If lStatus <> 0 Then
					Err.Raise(3)
				End If
				
				'-- Libère toutes les resources et termine la session
				oSuperPro.RNBOsproCleanup()
		End Select
		
		' Skips the handler on success. The Actikey branches reach this line without a Sentinel
		' session open.
		Exit Sub
		
SetCodeDateDisA_Err: 
		' Makes the cleanup call below unable to raise again while the handler runs.
		On Error Resume Next
		
		' Libère toutes les resources et termine la session
		oSuperPro.RNBOsproCleanup()
		
		' Shows the message of the last stage reached, for example the write-error text once the
		' challenge has passed.
		General.fDongle.lblMessage.Text = MsgErr
		Beep()
	End Sub
	
	''' <summary>
	''' Overload that writes the same Sentinel cells through a SuperPro session passed in by the
	''' caller. The caller must already have located the unit. Returns False when the suffix check
	''' or any write or read fails.
	''' </summary>
	Private Function SetCodeDateDisA(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean
		
		
		Dim val As Integer
		Dim val1 As Object
		
		' Starts as True. Only the error handler changes the result.
		SetCodeDateDisA = True
		
		
		On Error GoTo SetCodeDateDisA_Err
		
		
		'-- Message d'erreur erroné
		MsgErr = General.cMess.Lang("CodeInvalide", "", "Invalid code.")
		
		
		If Right(CodeValue, 3) <> "198" Then Err.Raise(85)
		
		
		MsgErr = General.cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
		
		
		' SETCODE Date d'expiration ACAD
		val = CInt(Mid(CodeValue, 1, 4))
		' A year of 2100 or more becomes -1, and val1 keeps that year or marker after val is
		' reused for the next cells.
		If val >= 2100 Then val = -1
		val1 = val
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 44, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		
		' SETCODE Premier mot de la date de suppression
		If val1 = -1 Then
			' With the marker set, the first date word is -1. Otherwise the two date parts are
			' joined as in the Sentinel branch above.
			val = -1
		Else
			val = CInt(Mid(CodeValue, 5, 2) & Mid(CodeValue, 7, 2))
		End If
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 45, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		
		' SETCODE Second mot de la date de suppression
		val = CInt(Mid(Right(CodeValue, 8), 1, 5))
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 46, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		
		If val1 = -1 Then
			val = 23109
		Else
			val = 23110
		End If
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 36, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		
		' Reuses val to hold cell 52, which the next test combines with val1.
		If oSuperPro.RNBOsproRead(52, val) <> 0 Then
			Err.Raise(3)
		End If
		
		
		' Same rule as the Sentinel branch: a positive year or a positive cell 52 turns val1 into
		' 1, so the reset fields get current values.
		If val1 > 0 OrElse val > 0 Then val1 = 1
		
		
		' SETCODE Année de reinitialisation
		If val1 = -1 Then
			val = -1
		Else
			val = Now.Year
		End If
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 40, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		
		' SETCODE mois et jours de reinitialisation
		If val1 = -1 Then
			val = -1
		Else
			val = Now.Month * 100 + Now.Day
		End If
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 41, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		' SETCODE de l'heure de reinitialisation
		If val1 = -1 Then
			val = -1
		Else
			val = Now.Hour * 100 + Now.Minute
		End If
		If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 42, val, 1) <> 0 Then
			Err.Raise(3)
		End If
		
		'Libération des ressources
		oSuperPro.RNBOsproCleanup()
		
		' On success, cleanup has already run and the result stays True.
		Exit Function
		
SetCodeDateDisA_Err: 
		On Error Resume Next
		
		General.fDongle.lblMessage.Text = MsgErr
		Beep()
		
		' Reports failure to the caller after the message and beep.
		SetCodeDateDisA = False
		
	End Function
#End Region
End Class
