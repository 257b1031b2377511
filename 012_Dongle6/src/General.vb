''' <summary>
''' Holds the program's shared objects and fills the main window's read-only labels from one
''' hardware lock. Main creates the message helper, the lock list and the window. SelectLang,
''' GetLangId, GetLang and ReadDongle all reach that window through fDongle, so they only work after
''' Main has assigned it. ReadDongle clears every label, gets a DongleRegistre from the strings it
''' is given or from the window's serial, then turns each version and module code into the text of a
''' matching combo box entry. Language entries are combo texts whose part after " - " holds a
''' numeric id with one enclosing character on each side.
''' </summary>
Module General

    ''' <summary>
    ''' The main window, assigned by Main; every routine here except Path, StartExe and envoiMail
    ''' reads or writes its controls through this field.
    ''' </summary>
    Public fDongle As DongleDefinition
    ''' <summary>
    ''' Message helper; Lang is called with a key, an empty string and an English text, and Message
    ''' and Erreur report exceptions.
    ''' </summary>
    Public cMess As clMessage
    ''' <summary>
    ''' List of attached locks; ReadDongle asks it for a DongleRegistre through GetDongle, and Main
    ''' disposes it once the window has closed.
    ''' </summary>
    Public Dongles As HardDongle
    Public MsgErr As String
    Public mReseaux As Boolean = False
    Public mSentinelServer As String = "RNBO_SPN_SERVER_MODES"

    ''' <summary>
    ''' The start: the messages, the list of the keys attached and the main window, which runs until
    ''' it is closed. The licences a read took are then given back.
    ''' </summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        ' The helpers are assigned before the window is built, so routines that use them do not
        ' find Nothing while the window runs.
        cMess = New clMessage
        Dongles = New HardDongle
        fDongle = New DongleDefinition
        ' Application.Run blocks until the window closes, so the Dispose below only runs at
        ' shutdown.
        Application.Run(fDongle)
        Dongles.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the application folder with a trailing backslash added only when missing, so callers
    ''' can append a file name directly, e.g. "D:\Tools" becomes "D:\Tools\".
    ''' </summary>
    Public Function Path() As String
        Path = My.Application.Info.DirectoryPath
        If Path.EndsWith("\") = False Then Path = Path & "\"
    End Function

    ''' <summary>
    ''' With Wait left True the caller is blocked until the started program exits. Close only
    ''' releases this Process object, so with Wait False the program keeps running on its own.
    ''' </summary>
    Public Sub StartExe(ByVal FileName As String, ByVal Arguments As String, Optional ByVal Wait As Boolean = True)
        Dim P As New Process
        P.StartInfo.FileName = FileName
        P.StartInfo.Arguments = Arguments
        P.Start()
        If Wait = True Then P.WaitForExit()
        P.Close()
    End Sub

    Public Sub SelectLang(ByVal Id As Integer)
        ' Turns off any error handler, so a malformed entry throws to the caller. For example, an
        ' item without " - " makes aLang(1) out of range.
        On Error GoTo 0
        Dim aLang() As String
        Dim aaa As Object

        For Each aaa In fDongle.cmbLimitLanguage.Items
            aLang = Split(CStr(aaa), " - ")
            ' Strips the first and last character of the id part; e.g. "Name - (1036)" splits into
            ' "Name" and "(1036)", and Mid("(1036)", 2, 4) gives "1036".
            aLang(1) = Mid(aLang(1), 2, Len(aLang(1)) - 2)
            ' Compares numerically and stops at the first match; when no entry carries Id, the
            ' current selection is left unchanged.
            If Id = CLng(aLang(1)) Then
                fDongle.cmbLimitLanguage.SelectedItem = aaa
                Exit For
            End If
        Next
    End Sub

    Public Function GetLangId() As Integer
        On Error GoTo 0
        Dim aLang() As String
        ' Throws if nothing is selected, because SelectedItem is then Nothing.
        aLang = Split(fDongle.cmbLimitLanguage.SelectedItem.ToString, " - ")
        aLang(1) = Mid(aLang(1), 2, Len(aLang(1)) - 2)
        ' An entry whose id is -1 is returned as 65535; GetLang maps 65535 back to -1, so a value
        ' read here finds its entry again.
        If aLang(1) = "-1" Then aLang(1) = "65535"
        Return CLng(aLang(1))
    End Function

    Public Function GetLang(ByVal Id As Integer) As String
        On Error GoTo 0
        ' Reverses GetLangId's mapping so a stored 65535 matches the entry written with -1.
        If Id = 65535 Then Id = -1
        Dim aLang() As String
        Dim aaa As Object

        For Each aaa In fDongle.cmbLimitLanguage.Items
            aLang = Split(CStr(aaa), " - ")
            aLang(1) = Mid(aLang(1), 2, Len(aLang(1)) - 2)
            If Id = CLng(aLang(1)) Then
                ' Returns the whole entry text; an id with no entry gives an empty string, which
                ' ReadDongle then shows as the language.
                Return aaa.ToString
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' DongleReg, when given, identifies the lock directly; when Nothing, the serial held by the
    ''' window is used instead. All labels are reset first, so a failed read never leaves the
    ''' previous lock's values on screen.
    ''' </summary>
    Public Sub ReadDongle(ByVal DongleReg As String())

        Dim aDongle As DongleRegistre = Nothing

        fDongle.LblV1.Text = "?"
        fDongle.LblV2.Text = "?"
        fDongle.LblV3.Text = "-"
        fDongle.LblV4.Text = "-"
        fDongle.LblV5.Text = "-"
        fDongle.LblV6.Text = "-"

        fDongle.LblVerDev.Text = "-"
        ' Entry 0 of each module combo is used as the "no module" text, both here and in every
        ' Case Else below.
        fDongle.LblModDev.Text = fDongle.CmbMM.Items(0)
        fDongle.LblVerKutch.Text = ""
        fDongle.LblModKutch.Text = fDongle.cmbKK.Items(0)
        fDongle.LblVerConv.Text = ""
        fDongle.LblModConv.Text = fDongle.cmbCC.Items(0)

        fDongle.LblVerAPC.Text = "-"
        fDongle.LblVerMinute3D.Text = "-"
        fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(0)
        fDongle.LblModAPC.Text = fDongle.cmbAA.Items(0)

        fDongle.LblVerS3D.Text = "-"
        fDongle.LblModS3D.Text = fDongle.cmbSS.Items(0)

        fDongle.lblLanguage.Text = "?"
        fDongle.lblAPJViewver.Text = "?"
        fDongle.lblRedway.Text = "?"
        fDongle.lblBanner.Text = "?"
        fDongle.lblList.Text = "?"
        fDongle.lblRenovation.Text = "?"
        fDongle.lblCompatibility.Text = "?"
        fDongle.lblTerrain.Text = "?"
        fDongle.lblArchiWIZARD.Text = "?"

        If DongleReg Is Nothing Then
            If Len(fDongle.Serial) = 0 Then
                ' With neither registry strings nor a serial there is nothing to read; the labels
                ' keep their reset values.
                fDongle.lblMessage.Text = cMess.Lang("ClefAbsente", "", "Hardware lock not found!")
                Exit Sub
            Else
                Try
                    aDongle = Dongles.GetDongle(fDongle.Serial, False)
                Catch ex As Exception
                    ' A failing lookup is shown in the status label with a beep, and the routine
                    ' stops before any label is filled.
                    fDongle.lblMessage.Text = ex.Message
                    Beep()
                    Err.Clear()
                    Exit Sub
                End Try
            End If
        Else
            Try
                aDongle = Dongles.GetDongle(DongleReg)
            Catch ex As Exception
                fDongle.lblMessage.Text = ex.Message
                Beep()
                Err.Clear()
                Exit Sub
            End Try
        End If


        Try
            ' This exact text is compared again after the Try block to decide whether to replace
            ' it with "Ok".
            fDongle.lblMessage.Text = cMess.Lang("LectureDuDongle", "", "Read hardware lock...")

            ' Clef
            If aDongle.HardLimit >= 1000000 Or aDongle.HardLimit = -1 Then
                fDongle.LblV1.Text = "?"
            ElseIf aDongle.HardLimit = 1 OrElse aDongle.SubLimit = 0 Then
                ' HardLimit values of 1000000 or more, or -1, were shown as "?" above. A HardLimit
                ' of 1, or a SubLimit of 0, shows only HardLimit. Otherwise both appear, e.g.
                ' SubLimit 3 and HardLimit 10 give "3/10".
                fDongle.LblV1.Text = aDongle.HardLimit
            Else
                fDongle.LblV1.Text = aDongle.SubLimit & "/" & aDongle.HardLimit
            End If
            fDongle.LblV2.Text = aDongle.Serial
            ' Dates in year 2100 or later show as "-". IIf evaluates both branches, so Format runs
            ' even then.
            fDongle.LblV3.Text = IIf(aDongle.DateFrom.Year >= 2100, "-", Format(aDongle.DateFrom, "dd/MM/yyyy HH:mm"))
            fDongle.LblV4.Text = IIf(aDongle.DateTo.Year >= 2100, "-", Format(aDongle.DateTo, "dd/MM/yyyy"))
            fDongle.LblV5.Text = IIf(aDongle.DateToDis.Year >= 2100, "-", Format(aDongle.DateToDis, "dd/MM/yyyy"))
            ' Shows hour and minute as "hour/minute", e.g. 5 and 30 give "5/30"; -1 or 1000000 and
            ' above give "-".
            fDongle.LblV6.Text = IIf(aDongle.RentPreviousHour = -1 Or aDongle.RentPreviousHour >= 1000000, "-", aDongle.RentPreviousHour & "/" & aDongle.RentPreviousMinute)

            ' Versions of 1000000 or more, or -1, show as "-"; others get two decimals, e.g. 7.5
            ' gives "7.50". The same rule is used for every version label below.
            fDongle.LblVerDev.Text = IIf(aDongle.Version_DevisCAD >= 1000000 Or aDongle.Version_DevisCAD = -1, "-", Format(aDongle.Version_DevisCAD, "0.00"))
            ' Each code picks an index into CmbMM, so the combo's item order must stay as this
            ' code expects. The negative codes -1, -7 and -3 reach the same entries as Full, Lite
            ' and Education.
            Select Case aDongle.Module_DevisCAD
                Case ModuleType.Full
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(1)
                Case ModuleType.Lite
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(2)
                Case ModuleType.Education
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(3)
                Case -1
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(1)
                Case -7
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(2)
                Case -3
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(3)
                Case Else
                    fDongle.LblModDev.Text = fDongle.CmbMM.Items(0)
            End Select
            ' Red marks a module whose CanUpdate flag is set; black otherwise. Each module block
            ' below repeats this.
            If aDongle.CanUpdateDevisCAD Then
                fDongle.LblModDev.ForeColor = Color.Red
            Else
                fDongle.LblModDev.ForeColor = Color.Black
            End If

            fDongle.LblVerKutch.Text = IIf(aDongle.Version_KutchCAD >= 1000000 Or aDongle.Version_KutchCAD = -1, "-", Format(aDongle.Version_KutchCAD, "0.00"))
            ' cmbKK uses its own order (Lite at 1, Full at 2), so indexes are not interchangeable
            ' between combos.
            Select Case aDongle.Module_KutchCAD
                Case ModuleType.Lite
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(1)
                Case ModuleType.Full
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(2)
                Case ModuleType.Lite_Charpente
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(3)
                Case ModuleType.Basic
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(4)
                Case ModuleType.Lite_Photo
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(5)
                Case ModuleType.Lite_Charpente_Photo
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(6)
                Case ModuleType.Basic_Photo
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(7)
                Case ModuleType.Basic_Charpente
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(8)
                Case ModuleType.Basic_Charpente_Photo
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(9)
                Case Else
                    fDongle.LblModKutch.Text = fDongle.cmbKK.Items(0)
            End Select
            If aDongle.CanUpdateKutchCAD Then
                fDongle.LblModKutch.ForeColor = Color.Red
            Else
                fDongle.LblModKutch.ForeColor = Color.Black
            End If

            fDongle.LblVerConv.Text = IIf(aDongle.Version_EdiConvert >= 1000000 Or aDongle.Version_EdiConvert = -1, "-", Format(aDongle.Version_EdiConvert, "0.00"))
            Select Case aDongle.Module_EdiConvert
                Case ModuleType.Full
                    fDongle.LblModConv.Text = fDongle.cmbCC.Items(1)
                Case Else
                    fDongle.LblModConv.Text = fDongle.cmbCC.Items(0)
            End Select
            If aDongle.CanUpdateEdiConvert Then
                fDongle.LblModConv.ForeColor = Color.Red
            Else
                fDongle.LblModConv.ForeColor = Color.Black
            End If

            ' Version minute 3D
            fDongle.LblVerAPC.Text = IIf(aDongle.Version_ArchiTECHPC >= 1000000 Or aDongle.Version_ArchiTECHPC = -1, "-", Format(aDongle.Version_ArchiTECHPC, "0.00"))
            ' The Minute3D version is derived from the same field minus 5, e.g. 12 gives "7.00".
            fDongle.LblVerMinute3D.Text = IIf(aDongle.Version_ArchiTECHPC >= 1000000 Or aDongle.Version_ArchiTECHPC = -1, "-", Format(aDongle.Version_ArchiTECHPC - 5, "0.00"))
            ' One code sets two labels with the same index into two combos, so cmbMinut3D_2 and
            ' cmbAA need matching item orders and at least 18 items each.
            Select Case aDongle.Module_ArchiTECHPC
                Case ModuleType.Full
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(1)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(1)
                Case ModuleType.Revendeur
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(2)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(2)
                Case ModuleType.Education
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(3)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(3)
                Case ModuleType.Render
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(4)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(4)
                Case ModuleType.Lite_Color
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(5)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(5)
                Case ModuleType.Lite_Metre
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(6)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(6)
                Case ModuleType.Lite
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(7)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(7)
                Case ModuleType.Draft_Metre_Export_3D_DWG
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(8)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(8)
                Case ModuleType.Draft_Metre
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(9)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(9)
                Case ModuleType.Draft_Export_3D_DWG
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(10)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(10)
                Case ModuleType.Draft
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(11)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(11)
                Case ModuleType.S2D_Metre
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(12)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(12)
                Case ModuleType.S2D
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(13)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(13)
                Case ModuleType.KutchCAD
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(14)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(14)
                Case ModuleType.Minute3D
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(15)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(15)
                    ' For this module the APC version label is also rewritten to the value minus
                    ' 5, replacing the one set just before the Select.
                    fDongle.LblVerAPC.Text = IIf(aDongle.Version_ArchiTECHPC >= 1000000 Or aDongle.Version_ArchiTECHPC = -1, "-", Format(aDongle.Version_ArchiTECHPC - 5, "0.00"))
                Case ModuleType.FirstEdition
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(16)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(16)
                Case ModuleType.KutchCAD_Lite
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(17)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(17)
                Case Else
                    fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(0)
                    fDongle.LblModAPC.Text = fDongle.cmbAA.Items(0)
            End Select

            If aDongle.CanUpdateArchiTECHPC Then
                fDongle.LblModAPC.ForeColor = Color.Red
                fDongle.LblModMinute3D.ForeColor = Color.Red
            Else
                fDongle.LblModAPC.ForeColor = Color.Black
                fDongle.LblModMinute3D.ForeColor = Color.Black
            End If

            ' Only when the first mapping gave the "no module" text, by text comparison, are the
            ' separate Minute3D fields used, with cmbMinut's order and their own colour rule.
            If fDongle.LblModMinute3D.Text = fDongle.cmbMinut3D_2.Items(0) Then ' Affiche module et version Minute3D
                fDongle.LblVerMinute3D.Text = IIf(aDongle.Version_Minute3D >= 1000000 Or aDongle.Version_Minute3D = -1, "-", Format(aDongle.Version_Minute3D, "0.00"))
                Select Case aDongle.Module_Minute3D
                    Case ModuleType.Lite
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(1)
                    Case ModuleType.Full
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(2)
                    Case ModuleType.Lite_Charpente
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(3)
                    Case ModuleType.Basic
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(4)
                    Case ModuleType.Lite_Photo
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(5)
                    Case ModuleType.Lite_Charpente_Photo
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(6)
                    Case ModuleType.Basic_Photo
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(7)
                    Case ModuleType.Basic_Charpente
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(8)
                    Case ModuleType.Basic_Charpente_Photo
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(9)
                    Case Else
                        fDongle.LblModMinute3D.Text = fDongle.cmbMinut.Items(0)
                End Select
                If aDongle.CanUpdateMinute3D Then
                    fDongle.LblModMinute3D.ForeColor = Color.Red
                Else
                    fDongle.LblModMinute3D.ForeColor = Color.Black
                End If
            End If

            fDongle.LblVerS3D.Text = IIf(aDongle.Version_SoftCAD3D >= 1000000 Or aDongle.Version_SoftCAD3D = -1, "-", Format(aDongle.Version_SoftCAD3D, "0.00"))
            Select Case aDongle.Module_SoftCAD3D
                ' Two codes share each entry here: Full or Architectural give item 1, and Lite or
                ' Universelle give item 2.
                Case ModuleType.Full, ModuleType.Architectural
                    fDongle.LblModS3D.Text = fDongle.cmbSS.Items(1)
                Case ModuleType.Lite, ModuleType.Universelle
                    fDongle.LblModS3D.Text = fDongle.cmbSS.Items(2)
                Case ModuleType.Education
                    fDongle.LblModS3D.Text = fDongle.cmbSS.Items(3)
                Case Else
                    fDongle.LblModS3D.Text = fDongle.cmbSS.Items(0)
            End Select
            If aDongle.CanUpdateSoftCAD3D Then
                fDongle.LblModS3D.ForeColor = Color.Red
            Else
                fDongle.LblModS3D.ForeColor = Color.Black
            End If

            ' Autres properties
            fDongle.lblLanguage.Text = GetLang(aDongle.Language)
            ' Yes/no flags are shown with the captions of two radio buttons: rbAPJViewver's text
            ' for True and rbAPJViewver2's text for False. Every flag label below reuses the same
            ' pair.
            fDongle.lblAPJViewver.Text = IIf(aDongle.APJViewer = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)
            fDongle.lblRedway.Text = IIf(aDongle.Redway = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)
            ' A Banniere value outside these three cases leaves the "?" set at the top.
            Select Case aDongle.Banniere
                Case BanniereType.No
                    fDongle.lblBanner.Text = fDongle.rbBanner3.Text
                Case BanniereType.Across
                    fDongle.lblBanner.Text = fDongle.rbBanner.Text
                Case BanniereType.Along
                    fDongle.lblBanner.Text = fDongle.rbBanner2.Text
            End Select
            fDongle.lblList.Text = IIf(aDongle.Materials = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)
            fDongle.lblRenovation.Text = IIf(aDongle.Renovation = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)
            fDongle.lblCompatibility.Text = IIf(aDongle.CompatibilityWithFull = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)
            fDongle.lblTerrain.Text = IIf(aDongle.Terrain = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)
            fDongle.lblArchiWIZARD.Text = IIf(aDongle.ArchiWIZARD = True, fDongle.rbAPJViewver.Text, fDongle.rbAPJViewver2.Text)


        Catch ex As Exception
            ' An error here, such as a combo with too few items, is reported by cMess. Labels
            ' filled before the error keep their new values, and later ones keep their reset
            ' values.
            cMess.Message(ex.Message, ex, "ReadDongle", MsgBoxStyle.Exclamation)
        End Try

        ' The status becomes "Ok" only if it still shows the reading text; any other message
        ' already written stays.
        If fDongle.lblMessage.Text = cMess.Lang("LectureDuDongle", "", "Read hardware lock...") Then
            fDongle.lblMessage.Text = cMess.Lang("Ok", "", "Ok")
        End If

    End Sub

    ''' <summary>
    ''' Only forwards section, description and exception to cMess.Erreur, with 0 as the fourth
    ''' argument.
    ''' </summary>
    Friend Sub envoiMail(ByVal Section As String, ByVal Descriptif As String, ByVal Ex As Exception)

        cMess.Erreur(Section, Descriptif, Ex, 0)

    End Sub

End Module
