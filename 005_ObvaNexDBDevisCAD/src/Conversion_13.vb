' Converts a version-13 database by copying the template database shipped with the application to
' a new file, then reading each old table through Connexion and writing it, renamed and reshaped,
' through ConnexionDest. DoWork runs the stages in a fixed order, reporting progress from 0 to
' 100: create and open the new file, merge units into Dimensions, copy VAT rates, then building
' contracts, works, contractors, technical specifications and articles with their link tables.
' Building contracts must come before works, because the end codes given to works are allocated
' against the list of building-contract codes. The private helpers build SQL text from a table, a
' key column and a key value, and return string arrays, key pairs or Library.Row objects. At the
' end the new file replaces the old one in both FileName and Connexion.
Imports System.Data.Common
Imports System.Data.OleDb
Imports ObvaNex.Library

''' <summary>
''' Conversion step with a fixed source version of 13 and a target read from the new template. It
''' opens ConnexionDest itself and keeps it until DoWork hands it over as Connexion.
''' </summary>
Friend Class Conversion_13
    Inherits Conversion

    ''' <summary>
    ''' Nothing to set up here: ConnexionDest and mVersionLibrary keep their field defaults until
    ''' DoWork runs.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property FromVersion() As Integer
        Get
            Return 13
        End Get
    End Property

    ''' <summary>
    ''' Not a constant. It returns mVersionLibrary, which stays 0 until DoWork reads the highest
    ''' [Version].[Number] of the new file, so reading it before DoWork gives 0.
    ''' </summary>
    Public Overrides ReadOnly Property ToVersion() As Integer
        Get
            Return mVersionLibrary
        End Get
    End Property

    ''' <summary>
    ''' Any exception ends the conversion part-way. The copied file stays on disk, and Connexion
    ''' still points to the old database because it is only swapped at the very end.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim rowUNITE As Library.Row = Nothing, CodesUNITE() As String = Nothing
        Dim CodesDIMENSION() As String = Nothing
        Dim AutoResize As Boolean
        Dim CodesTVA() As String
        Dim NewFileNameCONNECT As String, NewPassWordCONNECT As String
        Dim frmTemp As frmPWD
        Dim NewUserNameCONNECT As String, SavePassWordCONNECT As Boolean
        ' This pair first holds the building-contract delimiter and format, then is overwritten
        ' with the work code settings once DelimiteurCode and FormatCode have saved the first
        ' values.
        Dim strDelimiteurCode451 As String, strFormatCode451 As String
        Dim CodeCONSTRUC, CodeCONSTRUCNEW As String
        Dim i As Integer
        Dim CodesCONSTRUC() As String
        Dim CodesOUVRAGE() As String
        Dim DelimiteurCode As String, FormatCode As String
        ' Used for the contractor delimiter and format and later reused for the article ones.
        Dim strDelimiteurCodeFournisseur As String, strFormatCodeFournisseur As String
        Dim CodesFOUR() As String
        ' Holds the (Code, Code2) pairs of DefFour and, later, of DefCCTP.
        Dim CodesOUVRAGEFOUR() As KeyDefinition2
        Dim strDelimiteurCodeCCTP As String, strFormatCodeCCTP As String
        Dim CodesCCTP() As String
        Dim CodesARTICLE() As String
        Dim CodeARTICLE As String
        Dim CodesARTICLEFOUR() As KeyDefinition2
        Dim rowTVA As Library.Row = Nothing
        Dim ArrondiQte As Integer
        Dim SymbolePrix As String
        Dim TxTvaPrix As Double
        Dim ArrondiPrix As Integer, ArrondiPrixString As String
        Dim CodeOUVR, CodeCCTP As String
        Dim CodeOUVRBase, CodeOUVRBase451 As String
        Dim CodeOUVRBaseFour As String
        Dim strPays As String
        Dim CodeFOURBase As String, CodeFOURNewBase As String
        Dim CodeFOURBase2 As String, CodeARTBase2 As String
        Dim CodeFOURArtBase As String
        Dim strDelimiteurCodeSousDetail As String, strFormatCodeSousDetail As String
        ' Row buffer reused across the contractor, link and specification sections; each loop
        ' refills it before use.
        Dim rowCONSTRUC_OUVR As Library.Row = Nothing
        Dim rowOUVR_TITRE As Library.Row = Nothing
        Dim EmplacementNewFile As String

        Me.SetProgress(0)

        ' Only a plugin with TypeQuerySQL.None that is not read-only is accepted, and both checks
        ' run before any file is created.
        If Plugin.TypeQuerySQL <> TypeQuerySQL.None Then Throw New ExceptionTranslated(Translation.Message.IncorrectValueForParameterX1, "TypeQuerySQL")
        If Plugin.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.IncorrectValueForParameterX1, "ReadOnly")

        Me.SetProgress(10)

        ' FileName is the old database path. It must end in .mdb, compared after lower-casing, so
        ' "BASE.MDB" passes.
        EmplacementNewFile = Me.FileName
        'Vérification
        If Not EmplacementNewFile.ToLower.EndsWith(".mdb") Then
            Throw New ExceptionTranslated(Translation.Message.IncorrectValueForParameterX1, "FileName")
        End If
        'Base de destination
        EmplacementNewFile = EmplacementNewFile.Substring(0, EmplacementNewFile.Length - ".mdb".Length)
        ' The new name is the old one without .mdb plus "_" and the current year. For example
        ' Base.mdb gives Base_<year>.mdb, or a numbered variant when that file already exists.
        If IO.File.Exists(EmplacementNewFile & "_" & Now.Year & ".mdb") Then
            Dim i2 As Integer = 0
            ' GoTo loop that starts at (0) and counts up until no file has that name. The second
            ' copy made in a year is therefore Base_<year>(0).mdb, then (1), and so on.
            GoTo Reboucle3
Reboucle2:
            i2 += 1
Reboucle3:
            If IO.File.Exists(EmplacementNewFile & "_" & Now.Year & "(" & i2 & ").mdb") Then GoTo Reboucle2
            EmplacementNewFile = EmplacementNewFile & "_" & Now.Year & "(" & i2 & ").mdb"
        Else
            EmplacementNewFile = EmplacementNewFile & "_" & Now.Year & ".mdb"
        End If
        ' The new database starts as a copy of DBINI\List.mdb in the application folder. Overwrite
        ' is False, so an existing target makes Copy throw, which the name search above is meant
        ' to prevent.
        IO.File.Copy(My.Application.Info.DirectoryPath & "\DBINI\List.mdb", EmplacementNewFile, False)

        Me.SetProgress(20)

        ' Credentials start from the plugin's values and may be replaced by the dialog below
        ' before a retry.
        NewUserNameCONNECT = Plugin.UserName
        NewPassWordCONNECT = Plugin.PWD
        SavePassWordCONNECT = Plugin.RememberPWD
' Retry point for the password dialog. Any connection left by a previous attempt is closed and
' disposed first, and errors from that cleanup are swallowed.
Reboucle:
        If ConnexionDest IsNot Nothing Then
            Try
                If ConnexionDest.State = ConnectionState.Open Then ConnexionDest.Close()
                ConnexionDest.Dispose()
                ConnexionDest = Nothing
            Catch ex As Exception
            End Try
        End If
        'Création de la connexion à la nouvelle base de données
        NewFileNameCONNECT = "Provider='Microsoft.Jet.OLEDB.4.0';Data Source='" & EmplacementNewFile & "'"
        ' A workgroup security file is used only when both a security file and a user name are
        ' set. Otherwise a user ID and password are added only if a user name exists.
        If Plugin.SecurityFile.Length > 0 AndAlso NewUserNameCONNECT.Length > 0 Then
            NewFileNameCONNECT &= ";Mode=Share Deny None;Jet OLEDB:System Database='" & Plugin.SecurityFile & "';Extended Properties='';" & _
                                  "Jet OLEDB:Registry Path='';Jet OLEDB:Engine Type=5;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                  "Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:SFP=False;User ID=" & NewUserNameCONNECT & ";Password=" & NewPassWordCONNECT
        Else
            NewFileNameCONNECT &= ";Persist Security Info=False"
            If NewUserNameCONNECT.Length > 0 Then
                NewFileNameCONNECT &= ";User ID=" & NewUserNameCONNECT & ";Password=" & NewPassWordCONNECT
            End If
        End If
        ConnexionDest = New System.Data.OleDb.OleDbConnection(NewFileNameCONNECT)
        Try
            ' Opening is the first real access to the copied file; failures are handled by error
            ' code below.
            ConnexionDest.Open()
        Catch ex As System.Data.OleDb.OleDbException
            ' Only this OLE DB error code brings up the credentials form, prefilled with the
            ' current values. Unless the form is cancelled, the new user name and password are
            ' kept and control jumps back to Reboucle to rebuild the connection. Cancel rethrows
            ' the original error, and any other failure is rethrown unchanged.
            If ex.ErrorCode = -2147217843 Then
                Beep()
                frmTemp = New frmPWD()
                frmTemp.UserName = NewUserNameCONNECT
                frmTemp.PWD = NewPassWordCONNECT
                frmTemp.Remember = SavePassWordCONNECT
                With frmTemp
                    Try
                        If .ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                            NewUserNameCONNECT = .UserName
                            NewPassWordCONNECT = .PWD
                            SavePassWordCONNECT = .Remember
                            .Close()
                        Else : Throw ex
                        End If
                    Finally
                        ' The form is disposed whether the user confirmed or cancelled, before the
                        ' retry or the rethrow.
                        If frmTemp IsNot Nothing Then frmTemp.Dispose()
                    End Try
                End With
                GoTo Reboucle
            Else : Throw ex
            End If
        Catch ex As Exception : Throw ex
        End Try

        ' Takes the highest version number stored in the template. ToVersion returns it, and the
        ' title is set only after this read so it shows the real target.
        Using command As DbCommand = New System.Data.OleDb.OleDbCommand("SELECT TOP 1 [Number] FROM [Version] ORDER BY [Number] DESC", ConnexionDest)
            mVersionLibrary = command.ExecuteScalar
        End Using

        Me.SetTitle(Library.Generals.Translator.Translate(Translation.Message.ConversionFromXToY, Me.FromVersion, Me.ToVersion))
        Me.SetProgress(30)

        'Récupération du DELIMITEUR de code de unité
        strDelimiteurCodeSousDetail = "."
        ' Unit codes are split by "." in three-digit groups, which is why the child suffixes below
        ' are formatted with "000".
        strFormatCodeSousDetail = "###.###"

        AutoResize = False

        'Lecture des unités
        Me.ImportDefaultUnits()
        ' Old unit codes come from Connexion, sorted by code, so a parent such as "003" is listed
        ' before its children "003.001".
        CodesUNITE = GetKeys(Connexion, "Unites", "Code")
        'Lecture des dimensions
        CodesDIMENSION = GetKeys(ConnexionDest, "Dimensions", "Code")

        ' CodeCONSTRUC and CodeCONSTRUCNEW are reused here for unit codes: the old parent code and
        ' its matching code in Dimensions. i is not reset between units unless a new parent is
        ' created; the search at Reboucle1 still moves it to a free suffix.
        CodeCONSTRUC = ""
        CodeFOURBase2 = ""
        CodeCONSTRUCNEW = ""
        i = 1
        ' Within this loop only sub-unit codes are copied. A top-level old unit reaches Dimensions
        ' only when it is created as the parent of one of its children.
        If CodesUNITE IsNot Nothing AndAlso CodesUNITE.Length > 0 Then
            For x As Integer = 0 To CodesUNITE.Length - 1
                ' A child is skipped when its unit text already exists in Dimensions under any
                ' code, compared case-insensitively by FindUnit.
                If CodesUNITE(x).Contains(strDelimiteurCodeSousDetail) Then

                    'Y'en a une ?
                    If Not FindUnit(ConnexionDest, "Dimensions", "Code", "Unit", GetValue(Connexion, "Unites", "Code", CodesUNITE(x), "Unite")) Then

                        'Sa cousine
                        CodeCONSTRUC = Library.Generals.GetParentCode(CodesUNITE(x), strDelimiteurCodeSousDetail)
                        ' Finds the new code of the parent's unit. Nothing or an empty string
                        ' means the parent's unit is not in Dimensions yet and must be created
                        ' first.
                        CodeCONSTRUCNEW = GetCodeOfUnit(ConnexionDest, "Dimensions", "Code", "Unit", GetValue(Connexion, "Unites", "Code", CodeCONSTRUC, "Unite"))

                        'Null: pas trouvé cette unités la
                        If Not (CodeCONSTRUCNEW IsNot Nothing AndAlso CodeCONSTRUCNEW.Length <> 0) Then

                            'Calcul code si existe ou pas
                            If CodesDIMENSION(UBound(CodesDIMENSION)).Contains(strDelimiteurCodeSousDetail) Then
                                ' The new parent code is derived from the last entry of
                                ' CodesDIMENSION: its parent when it is itself a child, else the
                                ' entry itself. That entry starts as the highest code in sort
                                ' order and later becomes the most recently appended code.
                                CodeCONSTRUCNEW = Library.Generals.GetParentCode(CodesDIMENSION(UBound(CodesDIMENSION)), strDelimiteurCodeSousDetail)
                            Else : CodeCONSTRUCNEW = CodesDIMENSION(UBound(CodesDIMENSION))
                            End If
                            ' Advances to the following code in the "###.###" format and keeps
                            ' advancing while that code is already taken, so the new parent never
                            ' collides with an existing dimension.
                            CodeCONSTRUCNEW = Library.Generals.GetNextCode(CodeCONSTRUCNEW, strDelimiteurCodeSousDetail, strFormatCodeSousDetail, False, True)
                            Do While Array.IndexOf(CodesDIMENSION, CodeCONSTRUCNEW) >= 0
                                CodeCONSTRUCNEW = Library.Generals.GetNextCode(CodeCONSTRUCNEW, strDelimiteurCodeSousDetail, strFormatCodeSousDetail, False, True)
                            Loop

                            ' The new code is appended to the in-memory list so that later
                            ' allocations in this loop see it without rereading the table.
                            ReDim Preserve CodesDIMENSION(UBound(CodesDIMENSION) + 1)
                            CodesDIMENSION(UBound(CodesDIMENSION)) = CodeCONSTRUCNEW

                            ' The inserted parent takes the old parent's name, unit and flags, but
                            ' a Factor of 0 and a rounding (Arround) of 2.
                            rowUNITE = GetValues(Connexion, "Unites", "Code", CodeCONSTRUC)
                            Using command As OleDbCommand = GetCommand("INSERT INTO [Dimensions] ([Code], [Title], [Unit], [Factor], [Arround], [Hidden], [Editable]) VALUES (" & _
                                                SQL.GetStringForDB(CodeCONSTRUCNEW) & ", " & _
                                                SQL.GetStringForDB(rowUNITE.TryGetValue1("Nom")) & ", " & _
                                                SQL.GetStringForDB(rowUNITE.TryGetValue1("Unite")) & ", 0, 2, " & _
                                                SQL.GetBooleanForDB(rowUNITE.TryGetValue4("Masquer")) & ", " & _
                                                SQL.GetBooleanForDB(rowUNITE.TryGetValue4("Sup")) & ")",
                                                ConnexionDest)
                                command.ExecuteNonQuery()
                            End Using

                            'Décalage construc associé
                            i = 1
                        End If
                        ' GoTo loop that looks for the first free child suffix under
                        ' CodeCONSTRUCNEW. If "002.001" is taken and i is 1, it tries "002.002",
                        ' and that becomes the new code.
                        GoTo Reboucle1
Reboucle0:
                        i += 1
Reboucle1:
                        'Calcul de la nouvelle construc
                        If Array.IndexOf(CodesDIMENSION, CodeCONSTRUCNEW & strDelimiteurCodeSousDetail & Format(i, "000")) >= 0 Then GoTo Reboucle0

                        'Même unité ?
                        rowUNITE = GetValues(Connexion, "Unites", "Code", CodesUNITE(x))
                        ' The child row uses the old child's name, unit, factor and flags under
                        ' the newly computed code, so it is re-parented under the dimension that
                        ' holds the parent's unit.
                        Using command As OleDbCommand = GetCommand("INSERT INTO [Dimensions] ([Code], [Title], [Unit], [Factor], [Arround], [Hidden], [Editable]) VALUES (" & _
                                            SQL.GetStringForDB(CodeCONSTRUCNEW & strDelimiteurCodeSousDetail & Format(i, "000")) & ", " & _
                                            SQL.GetStringForDB(rowUNITE.TryGetValue1("Nom")) & ", " & _
                                            SQL.GetStringForDB(rowUNITE.TryGetValue1("Unite")) & ", " & _
                                            SQL.GetDoubleForDB(rowUNITE.TryGetValue3("Facteur")) & ", 2, " & _
                                            SQL.GetBooleanForDB(rowUNITE.TryGetValue4("Masquer")) & ", " & _
                                            SQL.GetBooleanForDB(rowUNITE.TryGetValue4("Sup")) & ")",
                                            ConnexionDest)
                            command.ExecuteNonQuery()
                        End Using

                        ' Records the child code and moves i past it, so the next child of the
                        ' same parent starts its search one suffix higher.
                        ReDim Preserve CodesDIMENSION(UBound(CodesDIMENSION) + 1)
                        CodesDIMENSION(UBound(CodesDIMENSION)) = CodeCONSTRUCNEW & strDelimiteurCodeSousDetail & Format(i, "000")
                        i += 1

                    End If

                End If
            Next
        End If

        Me.SetProgress(35)

        'Lecture des TVA
        CodesTVA = GetKeys(Connexion, "TVA", "CodeTVA")
        ' VAT codes are stored as text by GetKeys and turned back into integers with CInt, so a
        ' non-numeric code throws here.
        If CodesTVA IsNot Nothing AndAlso CodesTVA.Length > 0 Then
            For i2 As Integer = 0 To CodesTVA.Length - 1
                ' A VAT code already in the template only has its rate overwritten by the old one;
                ' a missing code is inserted with the old rate.
                If Find(ConnexionDest, "VATs", "Code", "Code", CInt(CodesTVA(i2))) Then
                    SetValue(ConnexionDest, "VATs", "Code", CInt(CodesTVA(i2)), "Rate", GetValue(Connexion, "TVA", "CodeTVA", CInt(CodesTVA(i2)), "Taux"))
                Else
                    rowTVA = GetValues(Connexion, "TVA", "CodeTVA", CInt(CodesTVA(i2)))
                    Using command As OleDbCommand = GetCommand("INSERT INTO [VATs] ([Code], [Rate]) VALUES (" & _
                                        SQL.GetIntegerForDB(CInt(CodesTVA(i2))) & ", " & _
                                        SQL.GetDoubleForDB(rowTVA.TryGetValue3("Taux")) & ")",
                                        ConnexionDest)
                        command.ExecuteNonQuery()
                    End Using
                End If
            Next
        End If

        Me.SetProgress(40)

        'Lecture paramètres CONSTRUCTION

        'Récupération du DELIMITEUR de code
        Try : strDelimiteurCode451 = GetValue(Connexion, "Param", "Id", "DelimiteurCode451", "Valeur")
        Catch ex As Exception : strDelimiteurCode451 = "-"
        End Try
        'Récupération du FORMAT de code
        Try : strFormatCode451 = GetValue(Connexion, "Param", "Id", "FormatCode451", "Valeur")
        Catch ex As Exception : strFormatCode451 = "##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##".Replace("-", strDelimiteurCode451)
        End Try

        ' AutoResize comes from the new database's own parameters; True is used only when reading
        ' or converting the value throws.
        Try : AutoResize = GetValue(ConnexionDest, "Parameters", "Id", "AutoResizeFormatCodeBuildingContract", "Value")
        Catch ex As Exception : AutoResize = True
        End Try

        ' The delimiter and format actually used, read from the old Param table or defaulted, are
        ' written into the new Parameters. The default format is twenty two-character groups
        ' joined by the delimiter.
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeBuildingContract", "Value", strDelimiteurCode451)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeBuildingContract", "Value", strFormatCode451)

        'CONSTRUCTION
        'Lecture des CONSTRUCTION
        CodesCONSTRUC = GetKeys(Connexion, "Tb451", "Code451")
        ' Building contracts are copied one by one. Each source row is fetched with its original
        ' code before the code is reformatted.
        If CodesCONSTRUC IsNot Nothing AndAlso CodesCONSTRUC.Length > 0 Then
            For i = 0 To CodesCONSTRUC.Length - 1
                rowCONSTRUC_OUVR = GetValues(Connexion, "Tb451", "Code451", CodesCONSTRUC(i))
                ' MakeFormatCode reshapes the old code to the delimiter and format above, growing
                ' the format when AutoResize is set.
                CodeCONSTRUC = Library.Generals.MakeFormatCode(CodesCONSTRUC(i), strDelimiteurCode451, strFormatCode451, AutoResize)
                ' The reformatted code replaces the old one in the array, so the list handed to
                ' the works section holds codes as they were inserted.
                CodesCONSTRUC(i) = CodeCONSTRUC
                'Insertion dans la nouvelle base
                Using command As OleDbCommand = GetCommand("INSERT INTO [BuildingContract] ([Code], [Title], [Description], [Hidden], [HiddenCode], [HiddenPrice], [HiddenQty]) VALUES (" & _
                                    SQL.GetStringForDB(CodeCONSTRUC) & ", " & _
                                    SQL.GetStringForDB(NetTitre(rowCONSTRUC_OUVR.TryGetValue1("Designation"))) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Descriptif")) & ", false, " & _
                                    SQL.GetBooleanForDB(rowCONSTRUC_OUVR.TryGetValue4("MsqCode")) & ", " & _
                                    SQL.GetBooleanForDB(Not rowCONSTRUC_OUVR.TryGetValue4("AfficherPrix")) & _
                                    ", false)",
                                    ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        'Destructuration
        'Pas besoin d'aller le chercher dans la base aprés !!!
        CodesDIMENSION = CodesCONSTRUC
        ' Saves the building-contract delimiter and format before the ...451 variables are reused
        ' for works.
        DelimiteurCode = strDelimiteurCode451
        FormatCode = strFormatCode451

        Me.SetProgress(45)

        'OUVRAGES

        strDelimiteurCode451 = "."
        ' Defaults set before the reads, so a failed delimiter read still leaves "." for the
        ' fallback format.
        strFormatCode451 = "##.##.####.###.###.###.###"
        'Récupération du DELIMITEUR de code
        Try : strDelimiteurCode451 = GetValue(Connexion, "Param", "Id", "DelimiteurCode", "Valeur")
        Catch ex As Exception : strDelimiteurCode451 = "."
        End Try
        'Récupération du FORMAT de code
        Try : strFormatCode451 = GetValue(Connexion, "Param", "Id", "FormatCode", "Valeur")
        Catch ex As Exception : strFormatCode451 = "##.##.####.###.###.###.###".Replace(".", strDelimiteurCode451)
        End Try

        ' Same rule as for building contracts: the destination's own AutoResize setting wins, with
        ' True when the read throws.
        Try : AutoResize = GetValue(ConnexionDest, "Parameters", "Id", "AutoResizeFormatCodeWork", "Value")
        Catch ex As Exception : AutoResize = True
        End Try

        ' Only the work delimiter and format are stored here; work codes themselves are copied
        ' without reformatting.
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeWork", "Value", strDelimiteurCode451)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeWork", "Value", strFormatCode451)

        '-Arrondir Quantités
        Try
            ' The default of 2 is assigned, but it is saved only when the old value is read and
            ' converted without error. On failure the Catch skips the SetValue and the template's
            ' value stays.
            ArrondiQte = 2
            ArrondiQte = GetValue(Connexion, "Param", "Id", "ArrondieQte", "Valeur")
            SetValue(ConnexionDest, "Parameters", "Id", "ArroundQuantity", "Value", ArrondiQte)
        Catch ex As Exception
        End Try

        '-Symbole Prix
        Try
            ' As for quantities, the default symbol is written only if the old read succeeds;
            ' otherwise the template keeps its own symbol.
            SymbolePrix = "€"
            SymbolePrix = GetValue(Connexion, "Param", "Id", "SymbolPrix", "Valeur")
            SetValue(ConnexionDest, "Parameters", "Id", "SymbolePrice", "Value", SymbolePrix)
        Catch ex As Exception
        End Try
        '-Taux TVA
        TxTvaPrix = 0
        ' Rate of VAT code 0 in the new database, after the VAT copy above; it stays 0 if that
        ' read fails.
        Try : TxTvaPrix = GetValue(ConnexionDest, "VATs", "Code", 0, "Rate")
        Catch ex As Exception
        End Try

        '-Arrondir Prix
        ArrondiPrix = 2
        ' Unlike the settings above, the price rounding is always written, either as the old value
        ' or as 2.
        Try : ArrondiPrix = GetValue(Connexion, "Param", "Id", "ArrondiePrix", "Valeur")
        Catch ex As Exception
        End Try
        SetValue(ConnexionDest, "Parameters", "Id", "ArroundPrice", "Value", ArrondiPrix)
        ArrondiPrixString = ""
        ' Builds a display mask with as many decimals as ArrondiPrix: 2 gives "# ##0.00;- #
        ' ##0.00" and 0 gives "# ##0;- # ##0".
        If ArrondiPrix > 0 Then
            ArrondiPrixString = "# ##0." & New String("0"c, ArrondiPrix) & ";- # ##0." & New String("0"c, ArrondiPrix)
        Else
            ArrondiPrixString = "# ##0;- # ##0"
        End If

        'Récupération ouvrages principaux
        CodesOUVRAGE = GetKeys(Connexion, "Ouvrages", "Code")
        ' Works keep their old codes. Only their link to a building contract is rebuilt with the
        ' saved building-contract delimiter and format.
        If CodesOUVRAGE IsNot Nothing AndAlso CodesOUVRAGE.Length > 0 Then
            For i = 0 To CodesOUVRAGE.Length - 1

                rowOUVR_TITRE = GetValues(Connexion, "Ouvrages", "Code", CodesOUVRAGE(i))
                CodeOUVR = CodesOUVRAGE(i)

                ' The building contract the work is attached to in the old base; empty means no
                ' link.
                CodeOUVRBase451 = rowOUVR_TITRE.TryGetValue1("Code451")

                'Création d'un ouvrage titre automatique pour un code OB.OP
                CodeOUVRBase = ""
                ' An end code is created only for a work that is not a folder among the work codes
                ' and that has a building contract. Otherwise both link columns are stored as
                ' empty strings.
                If Not (Library.Generals.IsFolder(CodesOUVRAGE, CodesOUVRAGE(i), strDelimiteurCode451) OrElse CodeOUVRBase451.Length = 0) Then
                    CodeOUVRBase451 = Library.Generals.MakeFormatCode(CodeOUVRBase451, DelimiteurCode, FormatCode, True)
                    ' The first candidate is the building-contract code plus a last level of "1",
                    ' reshaped to the format. For example, contract "01-02" gives the reshaped
                    ' form of "01-02-1".
                    CodeOUVRBase = Library.Generals.MakeFormatCode(CodeOUVRBase451 & DelimiteurCode & "1", DelimiteurCode, FormatCode, True)
                    ' The candidate advances through GetNextCode until it matches neither a
                    ' building-contract code nor an end code already given to an earlier work.
                    Do While Array.IndexOf(CodesDIMENSION, CodeOUVRBase) >= 0
                        CodeOUVRBase = Library.Generals.GetNextCode(CodeOUVRBase, DelimiteurCode, FormatCode, True, True)
                    Loop
                    ReDim Preserve CodesDIMENSION(UBound(CodesDIMENSION) + 1)
                    CodesDIMENSION(UBound(CodesDIMENSION)) = CodeOUVRBase
                    ' After being recorded in full, only the part returned by GetEndCode is stored
                    ' in BuildingContract_CodeEnd, while the full contract code goes into
                    ' BuildingContract_CodeAffected.
                    CodeOUVRBase = Library.Generals.GetEndCode(CodeOUVRBase, DelimiteurCode)
                Else : CodeOUVRBase451 = ""
                End If

                ' The old row maps column by column into Works. The building-contract Hidden,
                ' HiddenPrice and HiddenQty columns are the inverses of the old Afficher451,
                ' AfficherPrix451 and AfficherQte451 flags.
                Using command As OleDbCommand = GetCommand("INSERT INTO [Works] ([Code], [Reference], [Title], [Description], [Unit], [Hidden], [HiddenCode], [HiddenPrice], [HiddenQty], [Price_Purchase], [Price_RateFG], [Price_Production], [Price_RateBen], [Price_Unit], [Price_CodeVAT], [Price_UnitVAT], [Price_UnitTTC], [Quantity_Multiple], [BuildingContract_CodeAffected], [BuildingContract_CodeEnd], [BuildingContract_Title], [BuildingContract_Description], [BuildingContract_Hidden], [BuildingContract_HiddenCode], [BuildingContract_HiddenPrice], [BuildingContract_HiddenQty], [BuildingContract_ClosesCovered], [BuildingContract_Reserved], [BuildingContract_Weighting]) VALUES (" & _
                                    SQL.GetStringForDB(CodeOUVR) & ", " & _
                                    SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("CodeSup")) & ", " & _
                                    SQL.GetStringForDB(NetTitre(rowOUVR_TITRE.TryGetValue1("Designation"))) & ", " & _
                                    SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("Descriptif")) & ", " & _
                                    SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("Unite")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("Masquer")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqCode")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqPrix")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqQte")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("Deb")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("FG")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("PR")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("Ben")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("PV")) & ", " & _
                                    SQL.GetIntegerForDB(rowOUVR_TITRE.TryGetValue2("CodeTVA")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("TVAReel")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("PVTTC")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("Multiple")) & ", " & _
                                    SQL.GetStringForDB(CodeOUVRBase451) & ", " & _
                                    SQL.GetStringForDB(CodeOUVRBase) & ", " & _
                                    SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("Designation")) & ", " & _
                                    SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("Descriptif")) & ", " & _
                                    SQL.GetBooleanForDB(Not rowOUVR_TITRE.TryGetValue4("Afficher451")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqCode451")) & ", " & _
                                    SQL.GetBooleanForDB(Not rowOUVR_TITRE.TryGetValue4("AfficherPrix451")) & ", " & _
                                    SQL.GetBooleanForDB(Not rowOUVR_TITRE.TryGetValue4("AfficherQte451")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("ClotCouvert451")) & ", " & _
                                    SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("NonCompris451")) & ", " & _
                                    SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("Ponderation451")) & ")",
                                    ConnexionDest)
                    command.ExecuteNonQuery()
                End Using

            Next
        End If

        Me.SetProgress(50)

        'Lecture paramètres FOURNISSEUR

        'Récupération du DELIMITEUR de code
        strDelimiteurCodeFournisseur = "."
        ' This True is always replaced by the read below, which has its own True fallback.
        AutoResize = True
        ' If the contractor delimiter cannot be read, "." is kept, and the fallback format is ten
        ' three-character groups joined by it.
        Try : strDelimiteurCodeFournisseur = GetValue(Connexion, "Param", "Id", "DelimiteurCodeFour", "Valeur")
        Catch ex As Exception
        End Try

        'Récupération du FORMAT de code
        Try : strFormatCodeFournisseur = GetValue(Connexion, "Param", "Id", "FormatCodeFour", "Valeur")
        Catch ex As Exception : strFormatCodeFournisseur = "###.###.###.###.###.###.###.###.###.###".Replace(".", strDelimiteurCodeFournisseur)
        End Try

        Try : AutoResize = GetValue(ConnexionDest, "Parameters", "Id", "AutoResizeFormatCodeContractor", "Value")
        Catch ex As Exception : AutoResize = True
        End Try
        ' As for works, the contractor settings are stored in Parameters while contractor codes
        ' are copied unchanged.
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeContractor", "Value", strDelimiteurCodeFournisseur)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeContractor", "Value", strFormatCodeFournisseur)

        'FOURNISSEURS
        'Lecture des FOURNISSEURS
        CodesFOUR = GetKeys(Connexion, "Fournisseurs", "CodeFour")
        If CodesFOUR IsNot Nothing AndAlso CodesFOUR.Length > 0 Then
            For i = 0 To CodesFOUR.Length - 1
                rowCONSTRUC_OUVR = GetValues(Connexion, "Fournisseurs", "CodeFour", CodesFOUR(i))
                CodeFOURBase = CodesFOUR(i)
                strPays = ""
                ' CodeFOURNewBase is reused to hold the old country name, not a code.
                CodeFOURNewBase = rowCONSTRUC_OUVR.TryGetValue1("Pays")
                If CodeFOURNewBase.Length > 0 Then
                    ' The country code is "FR" when the name is "france" in any case, the raw name
                    ' for any other country, and empty when no country is given. Country_Name
                    ' always receives the raw name.
                    If CodeFOURNewBase.ToLower = "france" Then
                        strPays = "FR"
                    Else : strPays = CodeFOURNewBase
                    End If
                End If
                ' State and State_Name are written as empty strings because the old table has no
                ' such data.
                Using command As OleDbCommand = GetCommand("INSERT INTO [Contractors] ([Code], [HiddenCode], [Society], [Address], [PostalCode], [City], [Country], [Country_Name], [State], [State_Name], [Phone], [Fax], [Email], [WebSite], [Observation]) VALUES (" & _
                                    SQL.GetStringForDB(CodeFOURBase) & ", " & _
                                    SQL.GetBooleanForDB(rowCONSTRUC_OUVR.TryGetValue4("MsqCode")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Nom")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Adresse")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("CodePostal")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Ville")) & ", " & _
                                    SQL.GetStringForDB(strPays) & ", " & _
                                    SQL.GetStringForDB(CodeFOURNewBase) & ", '', '', " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Tel")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Fax")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Email")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("SiteInternet")) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Observation")) & ")",
                                    ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(55)

        ' DefFour is keyed by the pair (work code, contractor code), so both the keys and the row
        ' lookup use the two columns together.
        CodesOUVRAGEFOUR = GetKeys2(Connexion, "DefFour", "Code", "CodeFour")
        If CodesOUVRAGEFOUR IsNot Nothing AndAlso CodesOUVRAGEFOUR.Length > 0 Then
            For i = 0 To CodesOUVRAGEFOUR.Length - 1
                rowCONSTRUC_OUVR = GetValues(Connexion, "DefFour", "Code", "CodeFour", CodesOUVRAGEFOUR(i))
                CodeOUVRBaseFour = CodesOUVRAGEFOUR(i).Code
                CodeFOURBase2 = CodesOUVRAGEFOUR(i).Code2
                ' The supplier reference, price and the two discount rates are copied; the old Deb
                ' value becomes the purchase price.
                Using command As OleDbCommand = GetCommand("INSERT INTO [Work_Contractors_Links] ([Code], [CodeContractor], [Reference], [Title], [Selected], [Price_Initial], [Price_RateDiscount1], [Price_RateDiscount2], [Price_Purchase]) VALUES (" & _
                                    SQL.GetStringForDB(CodeOUVRBaseFour) & ", " & _
                                    SQL.GetStringForDB(CodeFOURBase2) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Reference")) & ", " & _
                                    SQL.GetStringForDB(NetTitre(rowCONSTRUC_OUVR.TryGetValue1("Designation"))) & ", " & _
                                    SQL.GetBooleanForDB(rowCONSTRUC_OUVR.TryGetValue4("Selectionner")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("PrixFour")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Remise1")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Remise2")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Deb")) & ")",
                                    ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(60)

        'Récupération du DELIMITEUR de code
        strDelimiteurCodeCCTP = "."
        ' "." stays as the specification delimiter when the read fails, and the fallback format
        ' uses it.
        Try : strDelimiteurCodeCCTP = GetValue(Connexion, "Param", "Id", "DelimiteurCodeCCTP", "Valeur")
        Catch ex As Exception
        End Try
        'Récupération du FORMAT de code
        Try : strFormatCodeCCTP = GetValue(Connexion, "Param", "Id", "FormatCodeCCTP", "Valeur")
        Catch ex As Exception : strFormatCodeCCTP = "##.##.####.###.###.###.###".Replace(".", strDelimiteurCodeCCTP)
        End Try

        Try : AutoResize = GetValue(ConnexionDest, "Parameters", "Id", "AutoResizeFormatCodeTechnicalSpecification", "Value")
        Catch ex As Exception : AutoResize = True
        End Try
        ' Specification codes are copied unchanged; only the delimiter and format are stored for
        ' the new base.
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeTechnicalSpecification", "Value", strDelimiteurCodeCCTP)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeTechnicalSpecification", "Value", strFormatCodeCCTP)

        'CCTP
        'Lecture des CCTP
        CodesCCTP = GetKeys(Connexion, "TbCCTP", "CodeCCTP")
        If CodesCCTP IsNot Nothing AndAlso CodesCCTP.Length > 0 Then
            For i = 0 To CodesCCTP.Length - 1
                rowCONSTRUC_OUVR = GetValues(Connexion, "TbCCTP", "CodeCCTP", CodesCCTP(i))
                CodeCCTP = CodesCCTP(i)
                ' Hidden is fixed to false, the title is cleaned by NetTitre, and HiddenCode
                ' copies MsqCode.
                Using command As OleDbCommand = GetCommand("INSERT INTO [TechnicalSpecifications] ([Code], [Title], [Description], [Hidden], [HiddenCode], [Reference]) VALUES (" & _
                                       SQL.GetStringForDB(CodeCCTP) & ", " & _
                                       SQL.GetStringForDB(NetTitre(rowCONSTRUC_OUVR.TryGetValue1("Designation"))) & ", " & _
                                       SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Descriptif")) & ", false, " & _
                                       SQL.GetBooleanForDB(rowCONSTRUC_OUVR.TryGetValue4("MsqCode")) & ", " & _
                                       SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Reference")) & ")",
                                       ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(65)

        ' Only the two codes are copied for each work–specification pair, so no row lookup is
        ' needed.
        CodesOUVRAGEFOUR = GetKeys2(Connexion, "DefCCTP", "Code", "CodeCCTP")
        If CodesOUVRAGEFOUR IsNot Nothing AndAlso CodesOUVRAGEFOUR.Length > 0 Then
            For i = 0 To CodesOUVRAGEFOUR.Length - 1
                CodeOUVRBaseFour = CodesOUVRAGEFOUR(i).Code
                CodeFOURBase2 = CodesOUVRAGEFOUR(i).Code2
                Using command As OleDbCommand = GetCommand("INSERT INTO [Work_TechnicalSpecifications_Links] ([Code], [CodeTechnicalSpecification]) VALUES (" & _
                                       SQL.GetStringForDB(CodeOUVRBaseFour) & ", " & _
                                       SQL.GetStringForDB(CodeFOURBase2) & ")",
                                       ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(70)

        'Récupération du DELIMITEUR
        strDelimiteurCodeFournisseur = "."
        ' The contractor delimiter and format variables are reused for articles. The delimiter was
        ' reset to "." just above, so a failed read does not inherit the contractor's delimiter.
        Try
            strDelimiteurCodeFournisseur = GetValue(Connexion, "Param", "Id", "DelimiteurCodeArticle", "Valeur")
        Catch ex As Exception
        End Try
        'Récupération du FORMAT
        Try : strFormatCodeFournisseur = GetValue(Connexion, "Param", "Id", "FormatCodeArticle", "Valeur")
        Catch ex As Exception : strFormatCodeFournisseur = "###.###.###.###.###.###.###.###.###.###".Replace(".", strDelimiteurCodeFournisseur)
        End Try

        Try : AutoResize = GetValue(ConnexionDest, "Parameters", "Id", "AutoResizeFormatCodeArticle", "Value")
        Catch ex As Exception : AutoResize = True
        End Try
        ' Article codes are copied unchanged; only their delimiter and format go to Parameters.
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeArticle", "Value", strDelimiteurCodeFournisseur)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeArticle", "Value", strFormatCodeFournisseur)

        'ARTICLES
        'Lecture des ARTICLES
        CodesARTICLE = GetKeys(Connexion, "Articles", "CodeArticle")
        If CodesARTICLE IsNot Nothing AndAlso CodesARTICLE.Length > 0 Then
            For i = 0 To CodesARTICLE.Length - 1
                rowOUVR_TITRE = GetValues(Connexion, "Articles", "CodeArticle", CodesARTICLE(i))
                CodeARTICLE = CodesARTICLE(i)
                ' The old article row maps like a work row, plus the labour flag;
                ' ConditionnementQte becomes the quantity multiple.
                Using command As OleDbCommand = GetCommand("INSERT INTO [Articles] ([Code], [Title], [Description], [Unit], [Hidden], [HiddenCode], [HiddenPrice], [HiddenQty], [Reference], [Price_Purchase], [Price_RateFG], [Price_Production], [Price_RateBen], [Price_Unit], [Price_CodeVAT], [Price_UnitVAT], [Price_UnitTTC], [Labor], [Quantity_Multiple]) VALUES (" & _
                                       SQL.GetStringForDB(CodeARTICLE) & ", " & _
                                       SQL.GetStringForDB(NetTitre(rowOUVR_TITRE.TryGetValue1("Designation"))) & ", " & _
                                       SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("Descriptif")) & ", " & _
                                       SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("Unite")) & ", " & _
                                       SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("Masquer")) & ", " & _
                                       SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqCode")) & ", " & _
                                       SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqPrix")) & ", " & _
                                       SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MsqQte")) & ", " & _
                                       SQL.GetStringForDB(rowOUVR_TITRE.TryGetValue1("CodeSup")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("Deb")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("FG")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("PR")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("Ben")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("PV")) & ", " & _
                                       SQL.GetIntegerForDB(rowOUVR_TITRE.TryGetValue2("CodeTVA")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("TVAReel")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("PVTTC")) & ", " & _
                                       SQL.GetBooleanForDB(rowOUVR_TITRE.TryGetValue4("MainDOeuvre")) & ", " & _
                                       SQL.GetDoubleForDB(rowOUVR_TITRE.TryGetValue3("ConditionnementQte")) & ")",
                                       ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(75)

        ' DefArticle pairs a work code with an article code. Each pair becomes one link carrying
        ' the quantity and overhead values.
        CodesARTICLEFOUR = GetKeys2(Connexion, "DefArticle", "Code", "CodeArticle")
        If CodesARTICLEFOUR IsNot Nothing AndAlso CodesARTICLEFOUR.Length > 0 Then
            For i = 0 To CodesARTICLEFOUR.Length - 1
                ' FGFix becomes Price_RateFG_FromArticle unchanged.
                rowCONSTRUC_OUVR = GetValues(Connexion, "DefArticle", "Code", "CodeArticle", CodesARTICLEFOUR(i))
                CodeOUVRBaseFour = CodesARTICLEFOUR(i).Code
                CodeFOURBase2 = CodesARTICLEFOUR(i).Code2
                Using command As OleDbCommand = GetCommand("INSERT INTO [Work_Articles_Links] ([Code], [CodeArticle], [Quantity], [Price_RateFG_FromArticle], [Price_RateFG]) VALUES (" & _
                                    SQL.GetStringForDB(CodeOUVRBaseFour) & ", " & _
                                    SQL.GetStringForDB(CodeFOURBase2) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Quantite")) & ", " & _
                                    SQL.GetBooleanForDB(rowCONSTRUC_OUVR.TryGetValue4("FGFix")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("FG")) & ")",
                                    ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(80)

        ' DefFourArt is keyed by article code first, then contractor code, matching the Code and
        ' CodeContractor columns of the new link table.
        CodesARTICLEFOUR = GetKeys2(Connexion, "DefFourArt", "CodeArticle", "CodeFour")
        If CodesARTICLEFOUR IsNot Nothing AndAlso CodesARTICLEFOUR.Length > 0 Then
            For i = 0 To CodesARTICLEFOUR.Length - 1
                rowCONSTRUC_OUVR = GetValues(Connexion, "DefFourArt", "CodeArticle", "CodeFour", CodesARTICLEFOUR(i))
                CodeFOURArtBase = CodesARTICLEFOUR(i).Code
                CodeARTBase2 = CodesARTICLEFOUR(i).Code2
                Using command As OleDbCommand = GetCommand("INSERT INTO [Article_Contractors_Links] ([Code], [CodeContractor], [Reference], [Title], [Selected], [Price_Initial], [Price_RateDiscount1], [Price_RateDiscount2], [Price_Purchase]) VALUES (" & _
                                    SQL.GetStringForDB(CodeFOURArtBase) & ", " & _
                                    SQL.GetStringForDB(CodeARTBase2) & ", " & _
                                    SQL.GetStringForDB(rowCONSTRUC_OUVR.TryGetValue1("Reference")) & ", " & _
                                    SQL.GetStringForDB(NetTitre(rowCONSTRUC_OUVR.TryGetValue1("Designation"))) & ", " & _
                                    SQL.GetBooleanForDB(rowCONSTRUC_OUVR.TryGetValue4("Selectionner")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("PrixFour")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Remise1")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Remise2")) & ", " & _
                                    SQL.GetDoubleForDB(rowCONSTRUC_OUVR.TryGetValue3("Deb")) & ")",
                                    ConnexionDest)
                    command.ExecuteNonQuery()
                End Using
            Next
        End If

        Me.SetProgress(90)

        ' From here the conversion's file is the new copy.
        Me.FileName = EmplacementNewFile

        'Fermeture de l'ancienne base
        With CType(Connexion, DbConnection)
            ' The old connection is closed and disposed before being replaced, so nothing further
            ' is read from the old file.
            .Close()
            .Dispose()
        End With
        ' Hands the destination connection over, so any later use of Connexion by this object
        ' reaches the new database.
        Connexion = ConnexionDest

        Me.SetProgress(100)
    End Sub

    ''' <summary>
    ''' Aligns the template's Dimensions with the protected default units. An existing default code
    ''' gets its unit, factor and non-editable flag reset. A missing default code either takes over
    ''' the first code already holding its unit, with that code's children deleted, or is inserted.
    ''' The key list is reread after each change, so later defaults see the current table.
    ''' </summary>
    Private Sub ImportDefaultUnits()
        Using Datas As New Library.DimensionsProtected
            Dim CodesDIMENSION() As String = GetKeys(ConnexionDest, "Dimensions", "Code")
            For i As Integer = 0 To Datas.Count - 1
                ' GetKeys always returns an array, possibly empty, so for an empty table each
                ' default takes the Else path.
                If CodesDIMENSION IsNot Nothing AndAlso System.Array.IndexOf(CodesDIMENSION, Datas(i).Code) >= 0 Then
                    ' The code exists but holds a different unit. Any other code already holding
                    ' the default's unit loses its children before the unit is moved onto the
                    ' default code.
                    If GetValue(ConnexionDest, "Dimensions", "Code", Datas(i).Code, "Unit") <> Datas(i).Unit Then
                        Dim CodesDIMENSION_Bis() As String = GetKeys(ConnexionDest, "Dimensions", "Code", "[Unit]=" & SQL.GetStringForDB(Datas(i).Unit))
                        If CodesDIMENSION_Bis IsNot Nothing AndAlso CodesDIMENSION_Bis.Length > 0 Then
                            ' The trailing delimiter limits deletion to children: "002." matches
                            ' "002.001" but not "0021" or "002" itself.
                            Dim CodeDIMENSION_Bis As String = CodesDIMENSION_Bis(0) & "."
                            For x As Integer = 0 To CodesDIMENSION.Length - 1
                                ' When the default code is itself the first code holding that
                                ' unit, nothing is removed, since that is the entry being fixed.
                                If Datas(i).Code = CodesDIMENSION_Bis(0) Then Continue For
                                If CodesDIMENSION(x) = CodesDIMENSION_Bis(0) Then Continue For
                                If CodesDIMENSION(x).StartsWith(CodeDIMENSION_Bis) Then Remove(ConnexionDest, "Dimensions", "Code", CodesDIMENSION(x))
                            Next
                            ' Reread because rows may have been deleted.
                            CodesDIMENSION = GetKeys(ConnexionDest, "Dimensions", "Code")
                        End If
                        SetValue(ConnexionDest, "Dimensions", "Code", Datas(i).Code, "Unit", Datas(i).Unit)
                    End If
                    ' Factor and Editable are reset for every existing default code, whether or
                    ' not its unit changed.
                    SetValue(ConnexionDest, "Dimensions", "Code", Datas(i).Code, "Factor", Datas(i).Factor)
                    SetValue(ConnexionDest, "Dimensions", "Code", Datas(i).Code, "Editable", False)
                Else
                    ' The default code is absent, so the first code holding the same unit is
                    ' renamed to the default code, and all of that code's children are deleted.
                    Dim CodesDIMENSION_Bis() As String = GetKeys(ConnexionDest, "Dimensions", "Code", "[Unit]=" & SQL.GetStringForDB(Datas(i).Unit))
                    If CodesDIMENSION_Bis IsNot Nothing AndAlso CodesDIMENSION_Bis.Length > 0 Then
                        Dim CodeDIMENSION_Bis As String = CodesDIMENSION_Bis(0) & "."
                        For x As Integer = 0 To CodesDIMENSION.Length - 1
                            If CodesDIMENSION(x) = CodesDIMENSION_Bis(0) Then
                                SetValue(ConnexionDest, "Dimensions", "Code", CodesDIMENSION(x), "Code", Datas(i).Code)
                            Else
                                If CodesDIMENSION(x).StartsWith(CodeDIMENSION_Bis) Then Remove(ConnexionDest, "Dimensions", "Code", CodesDIMENSION(x))
                            End If
                        Next
                        ' These updates address the row by its new code, so they apply to the row
                        ' just renamed.
                        SetValue(ConnexionDest, "Dimensions", "Code", Datas(i).Code, "Factor", Datas(i).Factor)
                        SetValue(ConnexionDest, "Dimensions", "Code", Datas(i).Code, "Editable", False)
                    Else
                        ' No code carries this unit, so the default is inserted as visible and not
                        ' editable.
                        Using command As OleDbCommand = GetCommand("INSERT INTO [Dimensions] ([Code], [Title], [Unit], [Factor], [Arround], [Hidden], [Editable]) VALUES (" & _
                                               SQL.GetStringForDB(Datas(i).Code) & ", " & _
                                               SQL.GetStringForDB(Datas(i).Title) & ", " & _
                                               SQL.GetStringForDB(Datas(i).Unit) & ", " & _
                                               SQL.GetDoubleForDB(Datas(i).Factor) & ", " & _
                                               SQL.GetDoubleForDB(Datas(i).Arround) & ", false, false)",
                                               ConnexionDest)
                            command.ExecuteNonQuery()
                        End Using
                    End If
                    ' Reread so the next default's checks see the rename, deletions or insertion.
                    CodesDIMENSION = GetKeys(ConnexionDest, "Dimensions", "Code")
                End If
            Next
            CodesDIMENSION = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Returns the values of one column as strings, sorted by that column, or an empty array when
    ''' the table has no rows. Table and column names are wrapped in brackets unescaped.
    ''' </summary>
    Protected Overloads Function GetKeys(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String) As String()
        Using commandKeyBDD As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "] FROM [" & NameTable & "] ORDER BY [" & NameColumnOfCode & "];", Connexion), _
              readerKeyBDD As DbDataReader = commandKeyBDD.ExecuteReader
            Dim listKeyBDD As New System.Collections.Generic.List(Of String)

            Do While readerKeyBDD.Read
                listKeyBDD.Add(readerKeyBDD(0).ToString)
            Loop
            readerKeyBDD.Close()
            Return listKeyBDD.ToArray
        End Using
    End Function
    ''' <summary>
    ''' Same as above, with Where appended as raw SQL text, so the caller must quote values itself,
    ''' as ImportDefaultUnits does with SQL.GetStringForDB.
    ''' </summary>
    Protected Overloads Function GetKeys(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Where As String) As String()
        Using commandKeyBDD As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "] FROM [" & NameTable & "] WHERE " & Where & " ORDER BY [" & NameColumnOfCode & "];", Connexion), _
              readerKeyBDD As DbDataReader = commandKeyBDD.ExecuteReader
            Dim listKeyBDD As New System.Collections.Generic.List(Of String)

            Do While readerKeyBDD.Read
                listKeyBDD.Add(readerKeyBDD(0).ToString)
            Loop
            readerKeyBDD.Close()
            Return listKeyBDD.ToArray
        End Using
    End Function
    ''' <summary>
    ''' Returns (Code, Code2) pairs as KeyDefinition2, sorted by the first column and then the
    ''' second, for tables keyed by two columns.
    ''' </summary>
    Protected Overloads Function GetKeys2(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumnOfCode2 As String) As KeyDefinition2()
        Using commandKeyBDD As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "], [" & NameColumnOfCode2 & "] FROM [" & NameTable & "] ORDER BY [" & NameColumnOfCode & "], [" & NameColumnOfCode2 & "];", Connexion), _
              readerKeyBDD As DbDataReader = commandKeyBDD.ExecuteReader
            Dim listKeyBDD As New System.Collections.Generic.List(Of KeyDefinition2)

            Do While readerKeyBDD.Read
                listKeyBDD.Add(New KeyDefinition2(readerKeyBDD(0).ToString, readerKeyBDD(1).ToString))
            Loop
            readerKeyBDD.Close()
            Return listKeyBDD.ToArray
        End Using
    End Function
    ''' <summary>
    ''' True when at least one row has NameColumn equal to Value. A string is quoted through
    ''' SQL.GetStringForDB, while any other value is put into the SQL text in its string form.
    ''' </summary>
    Private Function Find(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumn As String, ByVal Value As Object) As Boolean
        Using commandKeyBDD As DbCommand = GetCommand("SELECT COUNT([" & NameColumnOfCode & "]) FROM [" & NameTable & "] WHERE [" & NameColumn & "]=" & IIf(TypeOf (Value) Is String, SQL.GetStringForDB(Value), Value) & ";", Connexion)
            Return commandKeyBDD.ExecuteScalar > 0
        End Using
    End Function
    ''' <summary>
    ''' Case-insensitive match: both the column (LCASE) and the argument (ToLower) are lower-cased,
    ''' so "M2" finds "m2". A Nothing unit throws on ToLower.
    ''' </summary>
    Private Function FindUnit(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumn As String, ByVal Unit As String) As Boolean
        Using command As DbCommand = GetCommand("SELECT COUNT([" & NameColumnOfCode & "]) FROM [" & NameTable & "] WHERE LCASE([" & NameColumn & "])=" & SQL.GetStringForDB(Unit.ToLower) & ";", Connexion)
            Return command.ExecuteScalar > 0
        End Using
    End Function
    ''' <summary>
    ''' Returns the code of the first row whose unit matches case-insensitively, or Nothing when no
    ''' row matches, since ExecuteScalar gives Nothing for an empty result.
    ''' </summary>
    Private Function GetCodeOfUnit(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumn As String, ByVal Unit As String) As String
        Using command As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "] FROM [" & NameTable & "] WHERE LCASE([" & NameColumn & "])=" & SQL.GetStringForDB(Unit.ToLower) & ";", Connexion)
            Return command.ExecuteScalar
        End Using
    End Function
    ''' <summary>
    ''' Returns the first column of the first matching row, or Nothing when the key is absent.
    ''' Callers that need a fallback catch exceptions from the read or from converting the result.
    ''' </summary>
    Private Function GetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByVal NameColumn As String) As Object
        Using commandKeyBDD As DbCommand = GetCommand("SELECT [" & NameColumn & "] FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
            Return commandKeyBDD.ExecuteScalar
        End Using
    End Function
    ''' <summary>
    ''' Integer-key overload: the key goes into the SQL text unquoted, which numeric columns such as
    ''' VAT codes need.
    ''' </summary>
    Private Function GetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As Integer, ByVal NameColumn As String) As Object
        Using commandKeyBDD As DbCommand = GetCommand("SELECT [" & NameColumn & "] FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & Code & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
            Return commandKeyBDD.ExecuteScalar
        End Using
    End Function
    ''' <summary>
    ''' Loads all rows matching a text key into a DataTable and copies every column into a
    ''' Library.Row under its caption. It returns Nothing when no row matches.
    ''' </summary>
    Private Overloads Function GetValues(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String) As Library.Row
        Using Table As New System.Data.DataTable(NameTable, NameTable)
            Using adapter As DbDataAdapter = GetAdapter("SELECT * FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
                adapter.Fill(Table)
            End Using

            If Table.Rows.Count > 0 Then
                Dim Datas As New Library.Row

                For x As Integer = 0 To Table.Rows.Count - 1 'Constituants, client,...
                    For y As Integer = 0 To Table.Columns.Count - 1 'colonnes
                        ' The key column is stored as a string, so callers read the code as text
                        ' whatever its column type. Other columns keep their database types,
                        ' including DBNull.
                        If Table.Columns(y).Caption = NameColumnOfCode Then
                            Datas.Add(Table.Columns(y).Caption, Table.Rows(x)(y).ToString)
                        Else : Datas.Add(Table.Columns(y).Caption, Table.Rows(x)(y))
                        End If
                    Next
                Next

                Return Datas
            End If
        End Using

        Return Nothing
    End Function
    ''' <summary>
    ''' Same as the text-key overload, but the row must match both codes of the pair.
    ''' </summary>
    Private Overloads Function GetValues(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumnOfCode2 As String, ByVal Code As KeyDefinition2) As Library.Row
        Using Table As New System.Data.DataTable(NameTable, NameTable)
            Using adapter As DbDataAdapter = GetAdapter("SELECT * FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code.Code) & " AND [" & NameColumnOfCode2 & "]=" & SQL.GetStringForDB(Code.Code2) & " ORDER BY [" & NameColumnOfCode & "], [" & NameColumnOfCode2 & "];", Connexion)
                adapter.Fill(Table)
            End Using

            If Table.Rows.Count > 0 Then
                Dim Datas As New Library.Row

                For x As Integer = 0 To Table.Rows.Count - 1 'Constituants, client,...
                    For y As Integer = 0 To Table.Columns.Count - 1 'colonnes
                        If Table.Columns(y).Caption = NameColumnOfCode Then
                            Datas.Add(Table.Columns(y).Caption, Table.Rows(x)(y).ToString)
                        Else : Datas.Add(Table.Columns(y).Caption, Table.Rows(x)(y))
                        End If
                    Next
                Next

                Return Datas
            End If
        End Using

        Return Nothing
    End Function
    ''' <summary>
    ''' Integer-key variant, used for VAT codes.
    ''' </summary>
    Private Overloads Function GetValues(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As Integer) As Library.Row
        Using Table As New System.Data.DataTable(NameTable, NameTable)
            Using adapter As DbDataAdapter = GetAdapter("SELECT * FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetIntegerForDB(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
                adapter.Fill(Table)
            End Using

            If Table.Rows.Count > 0 Then
                Dim Datas As New Library.Row

                For x As Integer = 0 To Table.Rows.Count - 1 'Constituants, client,...
                    For y As Integer = 0 To Table.Columns.Count - 1 'colonnes
                        If Table.Columns(y).Caption = NameColumnOfCode Then
                            Datas.Add(Table.Columns(y).Caption, Table.Rows(x)(y).ToString)
                        Else : Datas.Add(Table.Columns(y).Caption, Table.Rows(x)(y))
                        End If
                    Next
                Next

                Return Datas
            End If
        End Using

        Return Nothing
    End Function
    ''' <summary>
    ''' Deletes every row whose key equals Code, which may be more than one row if the key is not
    ''' unique.
    ''' </summary>
    Private Sub Remove(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String)
        Using command As DbCommand = GetCommand("DELETE FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code), Connexion)
            command.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The new value is passed as an OLE DB positional parameter ("?") filled by AddParameter,
    ''' while the key is quoted into the SQL text. Every row with that key is updated.
    ''' </summary>
    Private Sub SetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByVal NameColumn As String, ByVal Value As Object)
        Using command As OleDbCommand = GetCommand("UPDATE [" & NameTable & "] SET [" & NameColumn & "]=? WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code), Connexion)
            AddParameter(command, NameColumn, Value)
            command.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Same as above with an integer key written unquoted.
    ''' </summary>
    Private Sub SetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As Integer, ByVal NameColumn As String, ByVal Value As Object)
        Using command As OleDbCommand = GetCommand("UPDATE [" & NameTable & "] SET [" & NameColumn & "]=? WHERE [" & NameColumnOfCode & "]=" & Code, Connexion)
            AddParameter(command, NameColumn, Value)
            command.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Trims the text, then removes CR/LF pairs, lone LF and CR, and tabs. "Mur" + CRLF + "béton"
    ''' becomes "Murbéton", with no space put in.
    ''' </summary>
    Private Function NetTitre(ByVal Text As String) As String
        Return Text.Trim.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "").Replace(vbTab, "")
    End Function

#Region " Fields "

    ''' <summary>
    ''' Connection to the new file, opened in DoWork and handed over to Connexion at its end.
    ''' </summary>
    Private ConnexionDest As System.Data.OleDb.OleDbConnection = Nothing
    ''' <summary>
    ''' Target schema number read from the new file in DoWork; it stays 0 before that and is exposed
    ''' through ToVersion.
    ''' </summary>
    Private mVersionLibrary As Integer = 0

#End Region

End Class
