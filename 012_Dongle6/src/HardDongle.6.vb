' Programs an attached Superpro hardware key from the licence state in a DongleRegistre, and
' decodes entered function/value code pairs for a DongleDef. ApplySentinel first initializes the
' library and picks either a network server or standalone contact. It then finds the unit whose
' cell 0 matches the record's serial and verifies it with a random challenge taken from
' QueryTable. After that it overwrites fixed cells with dates, version and module words, feature
' flag strings, language, sub-licence limit and rental counters. Every failing call raises an
' exception, and the library is cleaned up on both the success and failure paths. The ApplyCode
' overloads resolve a dongle, check code lengths, decrypt the code, and dispatch on the
' four-character function code to a SetCode routine.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel

Partial Friend Class HardDongle
    Implements IDisposable


#Region "Declarations"

	''' <summary>
	''' Challenge table read by ApplySentinel at a random index from 1 to 10, so it needs at least
	''' eleven entries. Half the length of an entry's Query gives the number of response bytes
	''' compared.
	''' </summary>
	Private QueryTable() As TQueryPair
	''' <summary>
	''' Passed with its own length to RNBOsproSetDeveloperCode, so it must be assigned before
	''' ApplySentinel runs.
	''' </summary>
	Private CodeTunnelingSentinel() As Byte

    ''' <summary>
    ''' When True, ApplySentinel contacts the server named by mSentinelServer; otherwise it uses the
    ''' standalone contact string.
    ''' </summary>
    Private mReseaux As Boolean
    Private mSentinelServer As String

#End Region ' Declarations


    ''' <summary>
    ''' Dng is only read here. A value of -1 in a version, language, SubLimit or RentNewHour field
    ''' means its cell is not written. A year of 2100 or later means no limit date is stored.
    ''' </summary>
    Private Sub ApplySentinel(ByRef Dng As DongleRegistre)

#Region "Declarations"

        Dim n As Integer = 0
        Dim Challenge As Long = 0
        Dim accessCode As Integer = 0
        Dim retCode As Integer
        Dim CodeToRead As Boolean = False

        Dim s As Integer
        Dim sResponse() As Byte = Nothing
        Dim QueryData() As Byte = Nothing
        Dim response() As Byte = Nothing
        Dim length As Integer

        ' Sum of cells 10 to 63 as read from the key. Zero is treated as a blank key, which
        ' decides which cells are cleared and whether the rental cells are reset.
        Dim Accumul As Integer

#End Region ' Declarations

        s = 0
        Challenge = 0
        accessCode = 0

        Dim spr As New Superpro

        Accumul = 0

        Try

            'PrepareLibrary
            spr.RNBOsproFormatPacket()
            ' FormatPacket and Initialize run before any other library call, because all later
            ' calls go through the same spr packet.
            spr.RNBOsproInitialize()

            'SetContactServer
            If mReseaux Then
                retCode = spr.RNBOsproSetContactServer(mSentinelServer)
            Else
                retCode = spr.RNBOsproSetContactServer("RNBO_STANDALONE")
            End If

            ' Every library status other than 0 is treated as failure. Lookup and setup failures
            ' all surface as the same "lock not found" message.
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            'CheckTerminalService
            retCode = spr.RNBOsproCheckTerminalService(1)

            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            'SetDeveloperCode
            retCode = spr.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length)
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            'FindFirstUnit
            retCode = spr.RNBOsproFindFirstUnit(2368)
            ' Status 70 keeps the enumeration going just like 0. The loop ends either on a serial
            ' match via Exit While or when FindNextUnit returns any other status.
            While retCode = 0 OrElse retCode = 70

                If spr.RNBOsproRead(0, accessCode) = 0 Then

                    ' Clears a possible 70 left over from the find call, so that a matched unit
                    ' passes the check below.
                    retCode = 0

                    ' A unit matches when "5510" followed by cell 0 zero-padded to six digits
                    ' equals Dng.Serial. For example, cell 0 = 1234 gives "5510001234".
                    If Dng.Serial = "5510" & VB.Format(accessCode, "000000") Then Exit While

                End If

                retCode = spr.RNBOsproFindNextUnit()
            End While

            ' Reaching this point with a nonzero status means no unit matched the serial, because
            ' a match always leaves retCode at 0.
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            accessCode = 0
            ' Cells 8 and 9 are rewritten only when they can be read; a failed read skips the
            ' write silently. A failed write aborts the whole call.
            If (spr.RNBOsproRead(8, accessCode) = 0) Then
                If (spr.RNBOsproWrite(28068, 8, 16294, 3) <> 0) Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
            End If
            If (spr.RNBOsproRead(9, accessCode) = 0) Then
                If (spr.RNBOsproWrite(28068, 9, 16294, 3) <> 0) Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
            End If

            'GetChallenge
            s = Int((10 * Rnd() + 1))
            QueryData = GetQueryData(s)
            sResponse = GetResponseData(s)
            Challenge = 0
            ' With Option Strict Off the Double result of / is converted to Integer. For example,
            ' a 16-character Query gives 8 response bytes.
            length = QueryTable(s).Query.Length / 2
            ReDim response((length - 1))
            ' The status of the query call is not checked. The outcome rests only on the
            ' byte-by-byte comparison that follows.
            spr.RNBOsproQuery(8, QueryData, response, Challenge, length)
            CodeToRead = True

            For s = 0 To length - 1
                ' s is reused as the loop index. One mismatching byte is enough to make CodeToRead
                ' False for good.
                CodeToRead = CodeToRead AndAlso (response(s) = sResponse(s))
            Next

            If Not CodeToRead Then
                Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
            End If

            'Lecture de la clé

            For n = 10 To 63
                accessCode = 0
                retCode = spr.RNBOsproRead(n, accessCode)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
                Accumul += accessCode
            Next

            ' A key that already holds data has cells 10 to 33 reset to 0. On a blank key those
            ' cells are left as read. This includes cells 15 to 18 and 31, which are written later
            ' only when their source value is set.
            If Accumul > 0 Then

                accessCode = 0

                For n = 10 To 33
                    retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(n), accessCode, 1)
                    If retCode <> 0 Then
                        Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                    End If
                Next
            End If

            ' Cells 34 to 63 are filled with -1. On a key that already held data, cells 39, 61 and
            ' 62 are skipped so that the rental counters checked at the end keep their current
            ' values.
            accessCode = -1

            For n = 34 To 63
                If Accumul = 0 Then
                    retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(n), accessCode, 1)
                    If retCode <> 0 Then
                        Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                    End If
                Else

                    Select Case n
                        Case 39, 61, 62
                        Case Else
                            retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(n), accessCode, 1)
                            If retCode <> 0 Then
                                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                            End If
                    End Select
                End If
            Next

            ' Cell 36 is written here and written again after the dates and CodeDis have been
            ' stored, with a value that depends on DateToDis.
            retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 36, 23109, 1)
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            ' When either limit date is real, the current local time is stored in cells 40 to 42
            ' as year, month*100+day and hour*100+minute. For example, 14 March at 9:05 gives 314
            ' and 905.
            If Dng.DateTo.Year < 2100 OrElse Dng.DateToDis.Year < 2100 Then

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(40), Now.Year, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(41), Now.Month * 100 + Now.Day, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(42), Now.Hour * 100 + Now.Minute, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If

            ' DateTo goes into cell 52 as the year and cell 53 as month*100+day. For example, 31
            ' December gives 1231.
            If Dng.DateTo.Year < 2100 Then

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(52), Dng.DateTo.Year, 1)

                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(53), Dng.DateTo.Month * 100 + Dng.DateTo.Day, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If

            ' DateToDis uses the same encoding as DateTo, but in cells 44 and 45.
            If Dng.DateToDis.Year < 2100 Then

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(44), Dng.DateToDis.Year, 1)

                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, CShort(45), Dng.DateToDis.Month * 100 + Dng.DateToDis.Day, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If

            ' CodeDis is written without any condition, whatever the date settings are.
            retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 46, Dng.CodeDis, 1)
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            ' The final value of cell 36 is one of two constants, chosen by whether DateToDis is a
            ' real limit (year before 2100).
            If Dng.DateToDis.Year >= 2100 Then
                accessCode = 23109
            Else
                accessCode = 23110
            End If

            retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 36, accessCode, 1)

            If retCode <> 0 Then
                ' Err.Raise lands in the same Catch as the thrown exceptions, so cleanup and
                ' rethrow still happen.
                Err.Raise(3)
            End If

            ' The version word is the version times 100 plus a module offset, plus 50 when updates
            ' are allowed. For example, 2.5 with Lite and CanUpdate gives 250 + 2 + 50 = 302.
            ' Version -1 with Full gives 1. Version -1 with an unlisted module stays -1, so cell
            ' 15 is not written and keeps the 0 set above, or its old value on a blank key.
            If Dng.Version_DevisCAD = -1 Then
                accessCode = -1
            Else
                accessCode = CInt(Dng.Version_DevisCAD * 100)
            End If

            'gestion des modules
            Select Case Dng.Module_DevisCAD

                Case ModuleType.Full, ModuleType.Architectural
                    If accessCode = -1 Then
                        accessCode = 1
                    Else
                        accessCode += 1
                    End If
                Case ModuleType.Lite, ModuleType.Universelle
                    If accessCode = -1 Then
                        accessCode = 2
                    Else
                        accessCode += 2
                    End If
                Case ModuleType.Revendeur, ModuleType.Education
                    If accessCode = -1 Then
                        accessCode = 3
                    Else
                        accessCode += 3
                    End If
            End Select


            If Dng.CanUpdateDevisCAD AndAlso accessCode <> -1 Then
                accessCode += 50
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 15, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            ' Uses the same packing as the block above, with module offsets 1 to 9, and writes the
            ' result to cell 16.
            If Dng.Version_KutchCAD = -1 Then
                accessCode = -1
            Else
                accessCode = CInt(Dng.Version_KutchCAD * 100)
            End If

            'gestion des modules
            Select Case Dng.Module_KutchCAD

                Case ModuleType.Lite, ModuleType.Universelle
                    If accessCode = -1 Then
                        accessCode = 1
                    Else
                        accessCode += 1
                    End If
                Case ModuleType.Full, ModuleType.Revendeur, ModuleType.Education, ModuleType.Architectural
                    If accessCode = -1 Then
                        accessCode = 2
                    Else
                        accessCode += 2
                    End If
                Case ModuleType.Lite_Charpente
                    If accessCode = -1 Then
                        accessCode = 3
                    Else
                        accessCode += 3
                    End If
                Case ModuleType.Basic
                    If accessCode = -1 Then
                        accessCode = 4
                    Else
                        accessCode += 4
                    End If
                Case ModuleType.Lite_Photo
                    If accessCode = -1 Then
                        accessCode = 5
                    Else
                        accessCode += 5
                    End If
                Case ModuleType.Lite_Charpente_Photo
                    If accessCode = -1 Then
                        accessCode = 6
                    Else
                        accessCode += 6
                    End If
                Case ModuleType.Basic_Photo
                    If accessCode = -1 Then
                        accessCode = 7
                    Else
                        accessCode += 7
                    End If
                Case ModuleType.Basic_Charpente
                    If accessCode = -1 Then
                        accessCode = 8
                    Else
                        accessCode += 8
                    End If
                Case ModuleType.Basic_Charpente_Photo
                    If accessCode = -1 Then
                        accessCode = 9
                    Else
                        accessCode += 9
                    End If
            End Select

            If Dng.CanUpdateKutchCAD AndAlso accessCode <> -1 Then
                accessCode += 50
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 16, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            ' Only the listed module group adds an offset of 1. Any other module leaves the bare
            ' version, which then goes to cell 17.
            If Dng.Version_EdiConvert = -1 Then
                accessCode = -1
            Else
                accessCode = CInt(Dng.Version_EdiConvert * 100)
            End If

            'gestion des modules
            Select Case Dng.Module_EdiConvert

                Case ModuleType.Full, ModuleType.Revendeur, ModuleType.Education, ModuleType.Architectural
                    If accessCode = -1 Then
                        accessCode = 1
                    Else
                        accessCode += 1
                    End If

            End Select


            If Dng.CanUpdateEdiConvert AndAlso accessCode <> -1 Then
                accessCode += 50
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 17, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            ' Uses the same offset table as the block for cell 16, but the result goes to cell 18.
            If Dng.Version_Minute3D = -1 Then
                accessCode = -1
            Else
                accessCode = CInt(Dng.Version_Minute3D * 100)
            End If

            'gestion des modules
            Select Case Dng.Module_Minute3D

                Case ModuleType.Lite, ModuleType.Universelle
                    If accessCode = -1 Then
                        accessCode = 1
                    Else
                        accessCode += 1
                    End If
                Case ModuleType.Full, ModuleType.Revendeur, ModuleType.Education, ModuleType.Architectural
                    If accessCode = -1 Then
                        accessCode = 2
                    Else
                        accessCode += 2
                    End If
                Case ModuleType.Lite_Charpente
                    If accessCode = -1 Then
                        accessCode = 3
                    Else
                        accessCode += 3
                    End If
                Case ModuleType.Basic
                    If accessCode = -1 Then
                        accessCode = 4
                    Else
                        accessCode += 4
                    End If
                Case ModuleType.Lite_Photo
                    If accessCode = -1 Then
                        accessCode = 5
                    Else
                        accessCode += 5
                    End If
                Case ModuleType.Lite_Charpente_Photo
                    If accessCode = -1 Then
                        accessCode = 6
                    Else
                        accessCode += 6
                    End If
                Case ModuleType.Basic_Photo
                    If accessCode = -1 Then
                        accessCode = 7
                    Else
                        accessCode += 7
                    End If
                Case ModuleType.Basic_Charpente
                    If accessCode = -1 Then
                        accessCode = 8
                    Else
                        accessCode += 8
                    End If
                Case ModuleType.Basic_Charpente_Photo
                    If accessCode = -1 Then
                        accessCode = 9
                    Else
                        accessCode += 9
                    End If
            End Select


            If Dng.CanUpdateMinute3D AndAlso accessCode <> -1 Then
                accessCode += 50
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 18, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            '--- Ecriture de la clef pour versionning logiciel ArchiTECHPC

            Select Case Dng.Module_ArchiTECHPC

                ' Each listed module maps to a fixed word; any other module gives -1, which leaves
                ' cell 35 at the -1 written earlier. Allowing updates adds 1 rather than 50.
                Case ModuleType.Full, ModuleType.Architectural
                    accessCode = 19236
                Case ModuleType.Revendeur
                    accessCode = 13861
                Case ModuleType.Education
                    accessCode = 14045
                Case ModuleType.Render
                    accessCode = 20137
                Case ModuleType.Lite_Color
                    accessCode = 15024
                Case ModuleType.Lite_Metre
                    accessCode = 15269
                Case ModuleType.Lite, ModuleType.Universelle
                    accessCode = 15158
                Case ModuleType.Draft_Metre_Export_3D_DWG
                    accessCode = 13703
                Case ModuleType.Draft_Metre
                    accessCode = 12702
                Case ModuleType.Draft_Export_3D_DWG
                    accessCode = 12599
                Case ModuleType.Draft
                    accessCode = 11598
                Case ModuleType.S2D_Metre
                    accessCode = 17631
                Case ModuleType.S2D
                    accessCode = 16373
                Case ModuleType.KutchCAD
                    accessCode = 20249
                Case ModuleType.Minute3D
                    accessCode = 13829
                Case ModuleType.FirstEdition
                    accessCode = 22334
                Case ModuleType.KutchCAD_Lite
                    accessCode = 22110
                Case Else
                    accessCode = -1
            End Select

            If Dng.CanUpdateArchiTECHPC AndAlso accessCode <> -1 Then
                accessCode += 1
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 35, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If

            If Dng.Version_ArchiTECHPC = -1 Then
                accessCode = -1
            Else
                ' Cell 34 gets the version times 100 with no module offset. When the version is
                ' -1, the cell keeps the -1 written earlier.
                accessCode = CInt(Dng.Version_ArchiTECHPC * 100)
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 34, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            '--- Ecriture de la clef pour versionning logiciel SoftCAD 3D

            Select Case Dng.Module_SoftCAD3D

                ' Uses the same pattern as the module word for cell 35, but only three module
                ' groups are mapped. The result goes to cell 55, and the version goes to cell 54.
                Case ModuleType.Full, ModuleType.Architectural
                    accessCode = 20413
                Case ModuleType.Lite, ModuleType.Universelle
                    accessCode = 15024
                Case ModuleType.Education
                    accessCode = 14045
                Case Else
                    accessCode = -1
            End Select

            If Dng.CanUpdateSoftCAD3D AndAlso accessCode <> -1 Then
                accessCode += 1
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 55, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If

            If Dng.Version_SoftCAD3D = -1 Then
                accessCode = -1
            Else
                accessCode = CInt(Dng.Version_SoftCAD3D * 100)
            End If

            If accessCode <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 54, accessCode, 1)
                If retCode <> 0 Then
                    ' Err.Raise here is handled by the same Catch as the thrown exceptions.
                    Err.Raise(3)
                End If
            End If

            '--- ECriture de la clef pour fonctionnalités autorisées
            Dim whatIsIt As String = ""
            ' The flag string grows by two characters per boolean, with Banniere contributing
            ' four, for sixteen characters in total. For example, with only Terrain set and
            ' Banniere Across the string is "0100000000000000". Along gives "0101" and any other
            ' Banniere value gives "0001".
            If Dng.Terrain Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If
            If Dng.CompatibilityWithFull Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If
            If Dng.Renovation Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If
            If Dng.Materials Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If
            If Dng.Redway Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If
            If Dng.Banniere = BanniereType.Across Then
                whatIsIt += "0000"
            ElseIf Dng.Banniere = BanniereType.Along Then
                whatIsIt += "0101"
            Else
                whatIsIt += "0001"
            End If

            If Dng.APJViewer Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If

            ' An all-zero string is replaced by all ones before being passed through ToInteger.
            ' This means cell 56 never receives the all-zero string.
            If whatIsIt = "0000000000000000" Then
                whatIsIt = "1111111111111111"
            End If

            retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 56, ToInteger(whatIsIt), 1)
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If

            whatIsIt = ""
            If Dng.ArchiWIZARD Then
                whatIsIt += "01"
            Else
                whatIsIt += "00"
            End If

            ' Works like cell 56 but with one flag: "00" becomes "11" before the value is written
            ' to cell 37.
            If whatIsIt = "00" Then
                whatIsIt = "11"
            End If

            retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 37, ToInteger(whatIsIt), 1)
            If retCode <> 0 Then
                Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
            End If


            'Choix de la langue
            If Dng.Language <> -1 Then
                ' When the language is -1, cell 63 keeps the -1 written by the fill above.
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 63, Dng.Language, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            ' When SubLimit is -1, cell 31 is left as the reset above left it.
            If Dng.SubLimit <> -1 Then
                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 31, Dng.SubLimit, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If
            End If

            ' The rental update first requires RentPreviousHour to equal cell 61 and
            ' RentPreviousMinute to equal cell 39. On a blank key both cells were just set to -1,
            ' so both previous values must be -1. Any mismatch aborts before any rental cell
            ' changes.
            If Dng.RentNewHour <> -1 Then

                retCode = spr.RNBOsproRead(61, accessCode)

                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!"))
                End If

                If Dng.RentPreviousHour <> accessCode Then
                    Throw New Exception(cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time."))
                End If

                retCode = spr.RNBOsproRead(39, accessCode)

                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("LeDongleEstIncorrecte", "", "Defectuous hardware lock!"))
                End If


                If Dng.RentPreviousMinute <> accessCode Then
                    Throw New Exception(cMess.Lang("TempsLocationPrecedenteIncorrecte", "", "Invalid preceding rent time."))
                End If

                accessCode = Dng.RentNewHour
                ' 65535 is treated as clearing the rental and becomes -1. n keeps the result so
                ' that cell 62 can be chosen after accessCode is reused.
                If accessCode = 65535 Then
                    accessCode = -1
                End If
                n = accessCode

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 61, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

                ' A live hour takes RentNewMinute when it is in the range 0 to 65529, and 0
                ' otherwise. A cleared hour leaves accessCode at -1, so cell 39 gets -1 too.
                If accessCode <> -1 Then
                    If Dng.RentNewMinute > -1 AndAlso Dng.RentNewMinute < 65530 Then
                        accessCode = Dng.RentNewMinute
                    Else
                        accessCode = 0
                    End If
                End If

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 39, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

                ' Cell 62 becomes -1 when the rental was cleared and 0 when a new hour was stored.
                If n = -1 Then
                    accessCode = -1
                Else
                    accessCode = 0
                End If

                retCode = spr.RNBOsproOverwrite(28068, -3781, 5831, 62, accessCode, 1)
                If retCode <> 0 Then
                    Throw New Exception(cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!"))
                End If

            End If


        Catch ex As Exception

            ' Any error raised by cleanup is swallowed, so the exception that triggered the Catch
            ' is the one rethrown to the caller.
            Try
                spr.RNBOsproCleanup()
            Catch ex2 As Exception
            End Try

            Throw ex
        End Try

        ' Success-path cleanup. Because the Catch always rethrows, cleanup runs exactly once, on
        ' one path or the other.
        Try
            spr.RNBOsproCleanup()
        Catch ex2 As Exception
        End Try

    End Sub


#Region "Gestion_Des_Codes"

    Public Sub ApplyCode(ByVal Index As Integer, ByRef CodeFunc As String, ByVal CodeValue As String)
        ' Forwards the dongle at Index in Dongles; an index outside the array raises the usual
        ' bounds exception.
        ApplyCode(Dongles(Index), CodeFunc, CodeValue)
    End Sub

    Public Sub ApplyCode(ByVal Serial As String, ByRef CodeFunc As String, ByVal CodeValue As String)

        Dim i As Integer

        ' Every entry whose Serial equals the argument is processed, so duplicate serials each
        ' receive the code. A serial with no match does nothing.
        For i = 0 To UBound(Dongles)
            If Dongles(i).Serial = Serial Then
                ApplyCode(Dongles(i), CodeFunc, CodeValue)
            End If
        Next

    End Sub

    Public Sub ApplyCode(ByRef Dng As DongleDef, ByRef CodeFunc As String, ByVal CodeValue As String)

        ' The function code must be exactly 4 characters and the value exactly 16. Any other
        ' length is rejected before any decryption runs.
        If Len(CodeFunc) <> 4 OrElse Len(CodeValue) <> 16 Then
            Throw New Exception(cMess.Lang("CodeInvalide", "", "Invalid code."))
        End If

        'Decryptage du code
        UnCryptFunc(CodeFunc, Dng.Serial)
        ' Decryption uses the dongle's serial and the current time. CodeValue is ByVal, so
        ' whatever decryption does to it stays inside this call.
        UnCryptValue(CodeFunc, CodeValue, Dng.Serial, Now)

        ' The dispatch reads CodeFunc after UnCryptFunc has run on it. A function code not listed
        ' falls through silently, with no exception and no change.
        Select Case CodeFunc

            Case "0001"
                SetCodeObvaNex(Dng, CodeValue)
            Case "4710"
                SetCodeVersionDevisCAD(Dng, CodeValue)
            Case "2011"
                SetCodeVersionKutchCAD(Dng, CodeValue)
            Case "5597"
                SetCodeVersionMinute3D(Dng, CodeValue)
            Case "3112"
                SetCodeVersionEdiConvert(Dng, CodeValue)
            Case "7613"
                SetCodeVersionAPC(Dng, CodeValue)
            Case "5314"
                SetCodeVersionS3D(Dng, CodeValue)
            Case "6920"
                SetCodeModuleDevisCAD(Dng, CodeValue)
            Case "4529"
                SetCodeModuleKutchCAD(Dng, CodeValue)
            Case "3641"
                SetCodeModuleMinute3D(Dng, CodeValue)
            Case "1222"
                SetCodeModuleEdiConvert(Dng, CodeValue)
            Case "2793"
                SetCodeModuleAPC(Dng, CodeValue)
            Case "3824"
                SetCodeModuleS3D(Dng, CodeValue)
            Case "5401"
                SetCodeDateDe(Dng, CodeValue)
            Case "6289"
                SetCodeDateA(Dng, CodeValue)
            Case "6233"
                SetCodeDateDisA(Dng, CodeValue)
            Case "8814"
                SetCodeLocationHeure(Dng, CodeValue)
            Case "1657"
                SetCodeLanguage(Dng, CodeValue)
            Case "5533"
                SetCodeOption1(Dng, CodeValue)
            Case "0496"
                SetCodeOption2(Dng, CodeValue)
            Case "3265"
                SetCodeSubLicences(Dng, CodeValue)
        End Select

    End Sub

#End Region 'Gestion_Des_Codes

End Class
