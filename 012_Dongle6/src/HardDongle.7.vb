' Programs licence codes into hardware locks of three kinds. ObvaNex and SoftCAD Actikeys are
' reached through the cnrm entry points of two native DLLs, and Sentinel SuperPro keys through a
' Superpro object. Each Sub checks the entered code against a fixed value or prefix, then,
' depending on Dng.Type, finds the key whose serial equals Dng.Serial and sends it a fixed
' sequence of write commands; Sentinel keys must first pass a random query/response challenge.
' Actikey calls pass arguments and results through the shared fields var1 to var8 and cfgLog, and
' each call's return value is fed back in var4 of the next one. The Functions of the same names
' repeat only the Sentinel write steps on a Superpro the caller has already opened, and return a
' Boolean.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic


Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.Threading


Partial Friend Class HardDongle

    '*****************************************************************************
    '           Procedures pour ActiKey de type OBVANEX
    '*****************************************************************************


    'Declaration
    '-----------
    ''' <summary>
    ''' The two Subs declare a local Superpro of the same name and the two Functions take it as a
    ''' parameter, so this field is not used by them.
    ''' </summary>
    Private oSuperPro As Superpro
    'Pour Sentinel
    Private Declare Function cnrm Lib "CNRMC078.DLL" (ByRef V1 As Integer, ByRef v2 As Integer, ByRef v3 As Integer, ByRef v4 As Integer, ByRef v5 As Integer, ByRef v6 As Integer, ByRef v7 As Integer, ByRef v8 As Integer) As Integer
    ''' <summary>
    ''' cnrmoff turns a string into an integer, which the code then passes to cnrm as an argument;
    ''' its return value is not checked on its own.
    ''' </summary>
    Private Declare Function cnrmoff Lib "CNRMC078.DLL" (ByVal s As String) As Integer
    ''' <summary>
    ''' Binds the entry point named cnrm in a second DLL under another name, with the same eight
    ''' ByRef integers as cnrm. Every argument can be changed by the call, which is how results come
    ''' back in var1, var5 and var6.
    ''' </summary>
    Private Declare Function cnrm_sft Lib "CNRMC330.DLL" Alias "cnrm" (ByRef V1 As Integer, ByRef v2 As Integer, ByRef v3 As Integer, ByRef v4 As Integer, ByRef v5 As Integer, ByRef v6 As Integer, ByRef v7 As Integer, ByRef v8 As Integer) As Integer


    ''' <summary>
    ''' Writes the code to the key selected by Dng. An ObvaNex Actikey gets a reset, a load and a
    ''' series of indexed writes. A SoftCAD Actikey has its slots 2 to 30 filled. A Sentinel key
    ''' must pass a challenge, then has cells 10 to 63 overwritten. Nothing is returned: on failure
    ''' the handler shows a message in fDongle.lblMessage and beeps, so the caller cannot tell
    ''' success from failure.
    ''' </summary>
    Private Sub SetCodeObvaNex(ByRef Dng As DongleDef, ByVal CodeValue As String)

        Dim i As Integer
        Dim j As Integer
        Dim OK As Boolean
        Dim ResponseData() As Byte
        Dim RSize As Short
        Dim QueryData() As Byte
        Dim QueryResult() As Byte
        Dim QSize As Short
        Dim ResponseCode As Integer
        Dim mUnitNo As Integer
        Dim ActikeyRef As Object
        Dim SpValeur As Integer
        Dim i2 As Long

        i = 0
        j = 0
        ResponseCode = 0 'Reponse donnee a l'unite
        ResponseData = Nothing
        QueryData = Nothing
        i2 = 0 'Contiendra la position de l'Actikey
        j = 0 'Contiendra la longueur du challenge
        OK = False

        'Verification du code par rapport au genere
        'Message d'erreur si code non corrct
        ActikeyRef = Nothing

        Dim SpResultat1 As Long
        Dim SpResultat2 As Integer
        Dim oSuperPro As New Superpro

        ' Set after the Superpro is created, so that both Err.Raise and Throw New Exception below
        ' land in Error_Renamed. The error numbers only route control there and are not read
        ' anywhere.
        On Error GoTo Error_Renamed
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' The code must equal one fixed value exactly. Any other string, including an empty one,
        ' raises error 85 before any key is touched.
        If CodeValue <> "2065941235740965" Then
            Err.Raise(85)
        End If

        ' MsgErr is set before each stage so that it names the stage in progress. This Sub's
        ' handler still shows a fixed text instead of MsgErr.
        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type
            Case TypeDongle.Actikey_ObvaNex

                ActikeyRef = ""
                ' Probes up to 11 positions, 0 to 10. FindActikey selects a position, and command
                ' 44 then asks that key for its two serial words in var5 and var6.
                For i2 = 0 To 10
                    If FindActikey(True, i2) = True Then
                        var1 = 44
                        var2 = 14410
                        var3 = 2330
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 0
                        var8 = 0
                        ' Like every cnrm call here, this stores the return value in cfgLog, and
                        ' the next call passes it back in var4. A zero return counts as failure.
                        cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                        If cfgLog Then
                            ' The code treats var1 = 1718 after the call as an answer from an
                            ' ObvaNex key. Anything else skips this position.
                            If var1 = 1718 Then
                                ' The serial is the high word times 65536 plus the low word,
                                ' padded to ten digits. For example, var5 = 3 and var6 = 1000 give
                                ' 196608 + 1000 = 197608, which becomes "0000197608".
                                If var5 > -1 Then
                                    var5 = var5 * 65536
                                Else
                                    var5 = (65536 - var5) * 65536
                                End If
                                If var6 > -1 Then
                                    ActikeyRef = Format(var5 + var6, "0000000000")
                                Else
                                    ActikeyRef = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If ActikeyRef = Dng.Serial Then Exit For
                            End If
                        End If
                    End If
                    ' Cleared on every pass, so a key that does not answer leaves no high word
                    ' behind for the next position.
                    var5 = 0
                Next

                ' ActikeyRef becomes non-empty as soon as any position answers with 1718. If no
                ' serial matches Dng.Serial, it keeps the serial of the last key that answered,
                ' and the writes below go to that key.
                If Len(ActikeyRef) > 0 Then

                    'ON RESET L'ACTIKEY

                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 12
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 16546
                    var8 = 0
                    ' Command 12 with var7 set, as the reset step. Both a zero return and a var1
                    ' other than 1718 count as failure; the checks after every later command
                    ' follow the same rule.
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    'CHARGEMENT

                    var1 = 25
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    ' var6 carries the result of cnrmoff for a fixed string into the load command.
                    ' A failure here raises error 3 rather than 85, and both go to the same
                    ' handler.
                    var6 = cnrmoff("çhY£^" & ChrW(&H90) & "â" & "B1" & Chr(14) & "l;Xð" & Chr(11) & "Ä")
                    var7 = 16
                    var8 = 0
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(3)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(3)
                    End If

                    'si c'est fait... on code le numero de serie!
                    'SET CODE

                    var1 = 22
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 1
                    var6 = 1
                    var7 = 2100
                    var8 = 1
                    ' Command 22 is sent four times, with var8 as the index 1 to 4. Indexes 1 and
                    ' 4 get the same triple, in the same day, month, year layout that index 2
                    ' fills from the clock.
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    var1 = 22
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = Now.Day
                    var6 = Now.Month
                    var7 = Now.Year
                    var8 = 2
                    ' Index 2 stores the current day, month and year. On 5 March 2024 this sends
                    ' 5, 3 and 2024.
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    var1 = 22
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = Now.Hour
                    var6 = 9
                    ' Index 3 stores the hour in var5 and 2000 plus the minute in var7. At 14:07
                    ' this sends 14, 9 and 2007.
                    var7 = 2000 + Now.Minute
                    var8 = 3
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    ''DESSUS ON ECRIT LE REBUS
                    var1 = 22
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 1
                    var6 = 1
                    var7 = 2100
                    var8 = 4
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    'FIN DE CODAGE ON RELIT
                    'On lit le serial
                    var1 = 12
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 5
                    ' Command 12 with index 5 and all values zero, as the read-back step after the
                    ' four writes.
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    'Ca ca les met dans le bon ordre
                    var1 = 34
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 5000
                    var7 = 0
                    var8 = 0
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)

                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If
                End If


                ' This command 3 runs whether or not a key matched, and its return is only kept in
                ' cfgLog. It is also reached after successful writes, before the Sub exits.
                var1 = 3
                var2 = 14410
                var3 = 2330
                var4 = cfgLog
                var5 = 0
                var6 = 0
                var7 = 0
                var8 = 0
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                Exit Sub

            ' Follows the same search as the ObvaNex case, but through cnrm_sft with its own
            ' var2/var3 pair. Here a good answer is var1 = 2583.
            Case TypeDongle.Actikey_SoftCAD

                ActikeyRef = ""
                For i2 = 0 To 10
                    If FindActikey(False, i2) = True Then
                        var1 = 44
                        var2 = 14487
                        var3 = 2937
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
                                    ActikeyRef = Format(var5 + var6, "0000000000")
                                Else
                                    ActikeyRef = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If ActikeyRef = Dng.Serial Then Exit For
                            End If
                        End If
                    End If
                    var5 = 0
                Next

                If Len(ActikeyRef) > 0 Then
                    var1 = 12
                    var2 = 14487
                    var3 = 2937
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 0
                    ' The first two command 12 calls, with indexes 0 and 1, are not checked. Only
                    ' the calls in the loop and the one after it can raise an error.
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                    var1 = 12
                    var2 = 14487
                    var3 = 2937
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 1
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)

                    ' Writes 65535 into slots 2 to 30. The slot 4 write that follows must come
                    ' after this loop, or the loop would overwrite it.
                    For i = 2 To 30
                        var1 = 12
                        var2 = 14487
                        var3 = 2937
                        var4 = cfgLog
                        var5 = 0
                        var6 = 0
                        var7 = 65535
                        var8 = i
                        cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                        If cfgLog = 0 Then
                            Err.Raise(85)
                        ElseIf var1 <> 2583 Then
                            Err.Raise(85)
                        End If
                    Next i

                    var1 = 12
                    var2 = 14487
                    var3 = 2937
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 23109
                    var8 = 4
                    cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 2583 Then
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
                Exit Sub
            Case TypeDongle.Sentinel
                ' The packet is formatted and initialised before any other call. The contact
                ' server is chosen next: mSentinelServer in network mode, standalone otherwise.
                ' The developer code must be set before units can be searched.
                oSuperPro.RNBOsproFormatPacket()

                oSuperPro.RNBOsproInitialize()
                If mReseaux = True Then
                    If oSuperPro.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
                        Err.Raise(3)
                    End If
                Else
                    If oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
                        Err.Raise(3)
                    End If
                End If
                If oSuperPro.RNBOsproCheckTerminalService(1) <> 0 Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                If oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then
                    Err.Raise(3)
                End If

                SpResultat2 = oSuperPro.RNBOsproFindFirstUnit(2368)
                ' 0 and 70 both mean a unit was found. A successful read of cell 0 resets the
                ' status to 0, so leaving on a serial match leaves status 0. The serial is "5510"
                ' plus cell 0 as six digits, so 1234 gives "5510001234".
                Do While SpResultat2 = 0 OrElse SpResultat2 = 70 '0= device found | 70=Multiple unit Found
                    If oSuperPro.RNBOsproRead(0, SpValeur) = 0 Then
                        SpResultat2 = 0
                        If Dng.Serial = "5510" & Format(SpValeur, "000000") Then Exit Do
                    End If
                    ' With no match the search moves on. Once FindNextUnit returns a status other
                    ' than 0 or 70, the loop ends, and the non-zero status below raises "not
                    ' found".
                    SpResultat2 = oSuperPro.RNBOsproFindNextUnit
                Loop

                If SpResultat2 <> 0 Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                SpValeur = 0
                ' Cells 8 and 9 are written with fixed values only when they can be read. A failed
                ' read leaves them as they are without raising an error.
                If oSuperPro.RNBOsproRead(8, SpValeur) = 0 Then
                    If oSuperPro.RNBOsproWrite(28068, 8, 16294, 3) <> 0 Then
                        Err.Raise(3)
                    End If
                End If
                If oSuperPro.RNBOsproRead(9, SpValeur) = 0 Then
                    If oSuperPro.RNBOsproWrite(28068, 9, -14858, 3) <> 0 Then
                        Err.Raise(3)
                    End If
                End If

                'Si OK On genere un challenge
                i = Int((10 * Rnd()) + 1)  'Challenge aleatoire
                QueryData = GetQueryData(i)
                ResponseData = GetResponseData(i)

                'Calcul de la taille du challenge
                i2 = 0
                ' Length / 2 is a Double that is converted to Integer under Option Strict Off. A
                ' query of length 8 gives 4 result bytes, and QueryResult is sized to match.
                j = QueryTable(i).query.Length / 2  'La longueur du challenge est
                'la moitie de celle de la table
                ReDim QueryResult(j - 1)

                'Interrogation du Sentinel
                oSuperPro.RNBOsproQuery(8, QueryData, QueryResult, i2, j)

                'Comparaison du resultat obtenu avec la reponse attendue du Sentinel
                OK = True
                ' Every byte is compared. Because of AndAlso, once OK is False it stays False, so
                ' one differing byte fails the challenge.
                For i = 0 To j - 1
                    If OK = True AndAlso
                       QueryResult(i) = ResponseData(i) Then
                        OK = True
                    Else
                        OK = False
                    End If
                Next i
                'Si le code ne corespond pas
                If OK = False Then
                    Err.Raise(3)
                End If
                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                SpValeur = 0
                '10 à 33
                For i = 10 To 33
                    ' Cells 10 to 33 are set to 0 and cells 34 to 63 to -1. Cell 36 is then set to
                    ' a fixed value, and this must happen after the -1 fill or the fill would
                    ' overwrite it.
                    If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, i, SpValeur, 1) <> 0 Then
                        Err.Raise(3)
                    End If
                Next
                SpValeur = -1
                For i = 34 To 63
                    If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, i, SpValeur, 1) <> 0 Then
                        Err.Raise(3)
                    End If
                Next

                SpValeur = 23109
                If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 36, SpValeur, 1) <> 0 Then
                    Err.Raise(3)
                End If

                ' Cleanup is called only on the Sentinel success path. Actikey cases exit earlier,
                ' and the handler calls cleanup too.
                oSuperPro.RNBOsproCleanup()

        End Select

        '*****************************************************************************

Exit_Sub:
        Exit Sub


Error_Renamed:
        ' Resume Next stops a failure in cleanup or in the label update from re-entering the
        ' handler. The Sub then leaves through Exit_Sub without raising anything to the caller.
        On Error Resume Next
        oSuperPro.RNBOsproCleanup()
        fDongle.lblMessage.Text = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        Beep()
        GoTo Exit_Sub
    End Sub

    'Methode optimisée à utiliser
    Private Function SetCodeObvaNex(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean

        Dim ActikeyRef As Integer

        On Error GoTo Error_Renamed
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' Uses the same fixed value check as the Sub. A mismatch returns False before anything is
        ' written.
        If CodeValue <> "2065941235740965" Then
            Err.Raise(85)
        End If

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        ActikeyRef = 0
        '10 à 33
        For i As Integer = 10 To 33
            ' Same order as in the Sub: 0 into cells 10 to 33, then -1 into 34 to 63, then the
            ' fixed value into cell 36 last.
            If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, i, ActikeyRef, 1) <> 0 Then
                Err.Raise(3)
            End If
        Next

        ActikeyRef = -1
        For i As Integer = 34 To 63
            If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, i, ActikeyRef, 1) <> 0 Then
                Err.Raise(3)
            End If
        Next

        ActikeyRef = 23109
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 36, ActikeyRef, 1) <> 0 Then
            Err.Raise(3)
        End If

        Return True

Error_Renamed:
        On Error Resume Next
        ' The label always shows the "not found" text, even when the code check or a write failed.
        ' The caller sees only False.
        fDongle.lblMessage.Text = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
        Beep()
        Return False

    End Function

    ''' <summary>
    ''' Combines the last six digits of CodeValue with data already on the key. An ObvaNex Actikey
    ''' combines them with the version it reports; a Sentinel key combines them with the two low
    ''' digits of cell 15. A SoftCAD Actikey is left untouched.
    ''' </summary>
    Private Sub SetCodeVersionDevisCAD(ByRef Dng As DongleDef, ByVal CodeValue As String)

        Dim i As Integer
        Dim j As Integer
        Dim OK As Boolean
        Dim ResponseData() As Byte
        Dim RSize As Short
        Dim QueryData() As Byte
        Dim QueryResult() As Byte
        Dim QSize As Short
        Dim ResponseCode As Integer
        Dim mUnitNo As Integer
        Dim ActikeyRef As Object
        Dim SpValeur As Integer
        Dim i2 As Long
        Dim VR As String
        'On recupere la version de la clef et les 6 derniers chiffre du devis Ex: Clej Version TIS 2007 et le code devis est TIS753920

        i = 0
        ResponseCode = 0 'Reponse donnee a l'unite
        ResponseData = Nothing
        QueryData = Nothing
        i2 = 0 'Contiendra la position de l'Actikey
        j = 0 'Contiendra la longueur du challenge
        OK = False
        VR = ""

        'Verification du code par rapport au genere
        'Message d'erreur si code non corrct
        ActikeyRef = Nothing

        Dim SpResultat1 As Long
        Dim SpResultat2 As Integer
        Dim oSuperPro As New Superpro

        On Error GoTo Error_Renamed
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        ' Only the first six characters are checked. A non-numeric tail makes
        ' CInt(Right(CodeValue, 6)) raise an error later, which also ends in the handler.
        If Left(CodeValue, 6) <> "772147" Then
            Err.Raise(85)
        End If

        MsgErr = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")

        Select Case Dng.Type

            Case TypeDongle.Actikey_ObvaNex

                ActikeyRef = ""
                For i2 = 0 To 10
                    If FindActikey(True, i2) = True Then
                        var1 = 44
                        var2 = 14410
                        var3 = 2330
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
                                    ActikeyRef = Format(var5 + var6, "0000000000")
                                Else
                                    ActikeyRef = Format(var5 + (65536 - var6), "0000000000")
                                End If
                                If ActikeyRef = Dng.Serial Then Exit For
                            End If
                        End If
                    End If
                    var5 = 0
                Next

                ' Uses the same search rule as SetCodeObvaNex: a non-empty ActikeyRef means some
                ' key answered, not necessarily the one matching Dng.Serial.
                If Len(ActikeyRef) > 0 Then

                    'On LIT l'actikey parametre 1
                    MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")
                    var1 = 35
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = 0
                    var7 = 0
                    var8 = 0
                    ' Command 35 returns two values. var5 is kept in ActikeyRef and sent back
                    ' unchanged as var6 of command 34; var6 becomes VR as six digits.
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If

                    'On garde de coté
                    ActikeyRef = var5

                    ''On lit la version des devis
                    VR = Format(var6, "000000")

                    var1 = 34
                    var2 = 14410
                    var3 = 2330
                    var4 = cfgLog
                    var5 = 0
                    var6 = CInt(ActikeyRef)
                    ' The first four digits of VR times 100, plus the last six digits of the code.
                    ' For var6 = 123456 and a code ending in 753920, this is 1234 * 100 + 753920 =
                    ' 877320.
                    var7 = CInt(Mid(VR, 1, 4)) * 100 + CInt(Right(CodeValue, 6))
                    var8 = 0
                    cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                    If cfgLog = 0 Then
                        Err.Raise(85)
                    ElseIf var1 <> 1718 Then
                        Err.Raise(85)
                    End If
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
                Exit Sub

            Case TypeDongle.Actikey_SoftCAD
                ' Returns with no search and no change for this key type. The handler is not
                ' reached, so no message is shown.
                Exit Sub

            Case TypeDongle.Sentinel
                oSuperPro.RNBOsproFormatPacket()

                oSuperPro.RNBOsproInitialize()
                If mReseaux = True Then
                    If oSuperPro.RNBOsproSetContactServer(mSentinelServer) <> 0 Then
                        Err.Raise(3)
                    End If
                Else
                    If oSuperPro.RNBOsproSetContactServer("RNBO_STANDALONE") <> 0 Then
                        Err.Raise(3)
                    End If
                End If
                If oSuperPro.RNBOsproCheckTerminalService(1) <> 0 Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If
                If oSuperPro.RNBOsproSetDeveloperCode(CodeTunnelingSentinel, CodeTunnelingSentinel.Length) <> 0 Then
                    Err.Raise(3)
                End If

                SpResultat2 = oSuperPro.RNBOsproFindFirstUnit(2368)
                Do While SpResultat2 = 0 OrElse SpResultat2 = 70 '0= device found | 70=Multiple unit Found
                    If oSuperPro.RNBOsproRead(0, SpValeur) = 0 Then
                        SpResultat2 = 0
                        If Dng.Serial = "5510" & Format(SpValeur, "000000") Then Exit Do
                    End If
                    SpResultat2 = oSuperPro.RNBOsproFindNextUnit
                Loop

                If SpResultat2 <> 0 Then
                    Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
                End If

                'Si OK On genere un challenge
                i = Int((10 * Rnd()) + 1)  'Challenge aleatoire
                QueryData = GetQueryData(i)
                ResponseData = GetResponseData(i)

                'Calcul de la taille du challenge
                i2 = 0
                j = QueryTable(i).query.Length / 2  'La longueur du challenge est
                'la moitie de celle de la table
                ReDim QueryResult(j - 1)

                'Interrogation du Sentinel
                oSuperPro.RNBOsproQuery(8, QueryData, QueryResult, i2, j)

                'Comparaison du resultat obtenu avec la reponse attendue du Sentinel
                OK = True
                For i = 0 To j - 1
                    If OK = True AndAlso
                       QueryResult(i) = ResponseData(i) Then
                        OK = True
                    Else
                        OK = False
                    End If
                Next i
                'Si le code ne corespond pas
                If OK = False Then
                    Err.Raise(3)
                End If

                MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

                If oSuperPro.RNBOsproRead(15, SpValeur) <> 0 Then
                    Err.Raise(3)
                End If
                ' Keeps the last two digits of cell 15 and puts the code's last six digits above
                ' them. Cell 15 = 1203 with a code ending in 000057 gives 57 * 100 + 3 = 5703.
                SpValeur = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(SpValeur, "0000"), 2))
                If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 15, SpValeur, 1) <> 0 Then
                    Err.Raise(3)
                End If

                oSuperPro.RNBOsproCleanup()


        End Select


        '*****************************************************************************

Exit_Sub:
        Exit Sub


Error_Renamed:
        On Error Resume Next
        oSuperPro.RNBOsproCleanup()
        ' Unlike SetCodeObvaNex, this shows MsgErr, so the user sees the message for the stage that
        ' failed.
        fDongle.lblMessage.Text = MsgErr
        Beep()
        GoTo Exit_Sub
    End Sub

    'Methode optimisée à utiliser
    Private Function SetCodeVersionDevisCAD(ByRef oSuperPro As Superpro, ByVal CodeValue As String) As Boolean

        Dim ActikeyRef As Integer

        'On recupere la version de la clef et les 6 derniers chiffre du devis Ex: Clej Version TIS 2007 et le code devis est TIS753920


        On Error GoTo Error_Renamed
        MsgErr = cMess.Lang("CodeInvalide", "", "Invalid code.")
        If Left(CodeValue, 6) <> "772147" Then
            Err.Raise(85)
        End If

        MsgErr = cMess.Lang("ErreurEcritureCle", "", "Hardware lock writing error!")

        If oSuperPro.RNBOsproRead(15, ActikeyRef) <> 0 Then
            Err.Raise(3)
        End If
        ' Same rule as the Sub: the code's last six digits times 100, plus the two low digits of
        ' the previous cell 15 value formatted to four digits.
        ActikeyRef = CInt(Right(CodeValue, 6)) * 100 + CInt(Right(Format(ActikeyRef, "0000"), 2))
        If oSuperPro.RNBOsproOverwrite(28068, -3781, 5831, 15, ActikeyRef, 1) <> 0 Then
            Err.Raise(3)
        End If

        Return True

Error_Renamed:
        On Error Resume Next
        ' Shows MsgErr, so a bad code reports "Invalid code." and a failed read or write reports
        ' the writing error.
        fDongle.lblMessage.Text = MsgErr
        Beep()
        Return False

    End Function
End Class
