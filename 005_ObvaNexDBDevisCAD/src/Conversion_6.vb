' Converts a version-6 database into a new Access file copied from a bundled template, and then
' moves units, the 451 nomenclature, works and technical specifications into it. DoWork runs the
' whole job as a background-worker handler and reports progress in steps. It picks a free file
' name, copies the template and opens ConnexionDest, asking for credentials again when the open
' fails with the handled error code. It then reads from the source connection Connexion and writes
' through the private helpers, which all take the connection to use. ConnexionDest must be open
' before ImportDefaultUnits and the helpers run on it, and DoWork disposes of it before handing
' the new file to Plugin.SetACCESS.
Imports ObvaNex.Library
Imports System.Data.Common
Imports System.Data.OleDb
Imports ObvaNex.Library.Generals

''' <summary>
''' Upgrades a database in a single step, from version 6 to whatever Plugin.VersionLibrary reports.
''' </summary>
Friend Class Conversion_6
    Inherits Conversion

#Region "Constructeurs"

    ''' <summary>
    ''' The destination connection stays unset until DoWork has copied the template and opened it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ConnexionDest = Nothing
    End Sub

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' The source database version that this conversion accepts.
    ''' </summary>
    Public Overrides ReadOnly Property FromVersion() As Integer
        Get
            Return 6
        End Get
    End Property

    ''' <summary>
    ''' The target version is not fixed here; it follows the plugin's current library version.
    ''' </summary>
    Public Overrides ReadOnly Property ToVersion() As Integer
        Get
            Return Plugin.VersionLibrary
        End Get
    End Property

#End Region

#Region "Fonctions"

    ''' <summary>
    ''' Runs the conversion in order: checks, new file, connection, units, building contract, works
    ''' and specifications, then switching the plugin to the new file. Any failure ends the run by
    ''' throwing, and a new file that was already copied is left on disk.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Ligne As Library.Row = Nothing
        Dim Unites As String() = Nothing
        Dim Codes As String() = Nothing

        Dim NewFile As String
        Dim StrConnexion As String
        Dim UserName As String
        Dim PWD As String
        Dim RememberPWD As Boolean
        Dim DelimitationCodeFrom As String
        Dim DelimitationCodeTo As String
        Dim FormatCodeFrom As String
        Dim FormatCodeTo As String
        Dim Unit As String
        Dim RTF As New RichTextBoxDraw

        SetProgress(0)
        ' Only the generic SQL mode and a writable plugin are accepted; otherwise a translated
        ' error naming the property is raised.
        If Plugin.TypeQuerySQL <> Library.TypeQuerySQL.Generic Then Throw New ExceptionTranslated(Library.Translation.Message.ErrorProperty, "TypeQuerySQL")
        If Plugin.ReadOnly Then Throw New ExceptionTranslated(Library.Translation.Message.ErrorProperty, "ReadOnly")

        SetProgress(10)
        NewFile = FileName
        ' The check ignores case, and the extension is then cut off. For example, "Devis.MDB"
        ' gives the base "Devis".
        If Not NewFile.ToLower.EndsWith(".mdb") Then Throw New ExceptionTranslated(Library.Translation.Message.ErrorProperty, "FileName")
        NewFile = NewFile.Substring(0, NewFile.Length - ".mdb".Length)
        ' Builds "<base>_<year>.mdb". If that file exists, it tries "<base>_<year>(0).mdb", then
        ' "(1)", and so on, taking the first free name.
        If IO.File.Exists(NewFile & "_" & Now.Year & ".mdb") Then
            For I As Integer = 0 To Integer.MaxValue
                If IO.File.Exists(NewFile & "_" & Now.Year & "(" & I & ").mdb") = False Then
                    NewFile = NewFile & "_" & Now.Year & "(" & I & ").mdb"
                    Exit For
                End If
            Next
        Else
            NewFile = NewFile & "_" & Now.Year & ".mdb"
        End If
        ' The target was just checked to be free. Because overwrite is False, the copy throws
        ' instead of replacing a file that appeared in the meantime.
        IO.File.Copy(My.Application.Info.DirectoryPath & "\DBINI\List.mdb", NewFile, False)

        SetProgress(20)
        ' Starts from the plugin's stored credentials. The password dialog may replace them, and
        ' the final values are saved back through SetACCESS at the end.
        UserName = Plugin.UserName
        PWD = Plugin.PWD
        RememberPWD = Plugin.RememberPWD
        ' Repeats until the connection opens. It stops by throwing when the user cancels the
        ' dialog or any other error occurs.
        Do
            ' Disposes of the connection left by a failed attempt before building a new one.
            ' Errors while closing are ignored so that the retry can go on.
            If ConnexionDest IsNot Nothing Then
                Try
                    If ConnexionDest.State = ConnectionState.Open Then ConnexionDest.Close()
                    ConnexionDest.Dispose()
                    ConnexionDest = Nothing
                Catch ex As Exception
                End Try
            End If
            StrConnexion = "Provider='Microsoft.Jet.OLEDB.4.0';Data Source='" & NewFile & "'"
            ' When both a security workgroup file and a user name are set, the full Jet string
            ' with the system database is used. Otherwise the user and password are added only
            ' when a user name is given.
            If Plugin.SecurityFile.Length > 0 AndAlso UserName.Length > 0 Then
                StrConnexion = StrConnexion & ";Mode=Share Deny None;Jet OLEDB:System Database='" & Plugin.SecurityFile & "';Extended Properties='';Jet OLEDB:Registry Path='';Jet OLEDB:Engine Type=5;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:SFP=False;User ID=" & UserName & ";Password=" & PWD
            Else
                StrConnexion &= ";Persist Security Info=False"
                If UserName.Length > 0 Then StrConnexion = StrConnexion & ";User ID=" & UserName & ";Password=" & PWD
            End If
            ConnexionDest = New OleDbConnection(StrConnexion)
            Try
                ConnexionDest.Open()
            Catch ex As OleDbException
                ' Only this error code leads to the credential dialog. Any other OleDb error is
                ' rethrown at once.
                If ex.ErrorCode = -2147217843 Then
                    Beep()
                    Using F = New frmPWD
                        F.UserName = UserName
                        F.PWD = PWD
                        F.Remember = RememberPWD
                        ' Cancel ends the conversion with the original error. Otherwise the new
                        ' entries are kept and Continue Do retries the open with them.
                        If F.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                            Throw ex
                        Else
                            UserName = F.UserName
                            PWD = F.PWD
                            RememberPWD = F.Remember
                            F.Close()
                        End If
                    End Using
                    Continue Do
                Else
                    Throw ex
                End If
            Catch ex As Exception
                Throw ex
            End Try
            ' Reached only after Open succeeds.
            Exit Do
        Loop

        SetProgress(30)
        ' Source unit codes use "." with up to two three-digit levels. The protected default units
        ' are merged into Dimensions first, so the lookups below can match them.
        DelimitationCodeFrom = "."
        FormatCodeFrom = "###.###"
        ImportDefaultUnits()
        ' Both lists are sorted by code. Codes is also extended in memory with every code inserted
        ' below, so new codes can be checked for clashes without querying again.
        Unites = GetKeys(Connexion, "Unite", "Code")
        Codes = GetKeys(ConnexionDest, "Dimensions", "Code")
        ' Compteur1 carries over from one unit to the next and is reset to 1 only when a new
        ' parent group is created. The search for a free child number therefore starts from the
        ' last value used.
        Dim Code1 As String = ""
        Dim Code2 As String = ""
        Dim Compteur1 As Integer = 1
        If Unites IsNot Nothing AndAlso Unites.Length > 0 Then
            For i1 As Integer = 0 To Unites.Length - 1
                ' Only child units, whose code holds the delimiter, are moved. A unit whose text
                ' already exists in Dimensions is skipped; FindUnit compares the text without
                ' regard to case.
                If Unites(i1).Contains(DelimitationCodeFrom) = True Then
                    Unit = GetValue(Connexion, "Unite", "Code", Unites(i1), "Unite")
                    If FindUnit(ConnexionDest, "Dimensions", "Code", "Unit", Unit) = False Then
                        ' Looks up the parent's unit text in the source, then finds the
                        ' destination code that holds the same unit text.
                        Code1 = ObvaNex.Library.Generals.GetParentCode(Unites(i1), DelimitationCodeFrom)
                        Code2 = GetCodeOfUnit(ConnexionDest, "Dimensions", "Code", "Unit", GetValue(Connexion, "Unite", "Code", Code1, "Unite"))
                        ' When the parent's unit is not in the destination, a new top-level group
                        ' is created. Its code is the group after the last entry of Codes, stepped
                        ' on until it is unused. This needs Codes to have at least one entry.
                        ' After some inserts, the last entry is the most recently added code, not
                        ' the largest one.
                        If Code2 Is Nothing OrElse Code2.Length = 0 Then
                            If Codes(UBound(Codes, 1)).Contains(DelimitationCodeFrom) Then
                                Code2 = ObvaNex.Library.Generals.GetParentCode(Codes(UBound(Codes, 1)), DelimitationCodeFrom)
                            Else
                                Code2 = Codes(UBound(Codes, 1))
                            End If
                            Code2 = ObvaNex.Library.Generals.GetNextCode(Code2, DelimitationCodeFrom, FormatCodeFrom, False, True)
                            Do While Array.IndexOf(Codes, Code2) >= 0
                                Code2 = ObvaNex.Library.Generals.GetNextCode(Code2, DelimitationCodeFrom, FormatCodeFrom, False, True)
                            Loop
                            ReDim Preserve Codes(UBound(Codes, 1) + 1)
                            Codes(UBound(Codes, 1)) = Code2
                            Ligne = GetValues(Connexion, "Unite", "Code", Code1)
                            ' The new group row takes its title and unit from the source parent.
                            ' Its factor is 0, Arround is 2, and it is visible and editable.
                            Using Command As OleDbCommand = GetCommand("INSERT INTO [Dimensions] ([Code], [Title], [Unit], [Factor], [Arround], [Hidden], [Editable]) VALUES (" & SQL.GetStringForDB(Code2) & ", " & SQL.GetStringForDB(Ligne.TryGetValue1("Nom")) & ", " & SQL.GetStringForDB(Ligne.TryGetValue1("Unite")) & ", 0, 2, false, true)", ConnexionDest)
                                Command.ExecuteNonQuery()
                            End Using
                            Compteur1 = 1
                        End If
                        ' A child code is the group code, the delimiter and a three-digit counter.
                        ' For example, group "004" with the counter at 1 gives "004.001"; if that
                        ' code is taken, "004.002" is tried next.
                        Do While Array.IndexOf(Codes, Code2 & DelimitationCodeFrom & Format(Compteur1, "000")) >= 0
                            Compteur1 += 1
                        Loop
                        Ligne = GetValues(Connexion, "Unite", "Code", Unites(i1))
                        ' The child keeps the source factor. Its code is recorded in Codes, and
                        ' the counter moves past it.
                        Using Command As OleDbCommand = GetCommand("INSERT INTO [Dimensions] ([Code], [Title], [Unit], [Factor], [Arround], [Hidden], [Editable]) VALUES (" & SQL.GetStringForDB(Code2 & DelimitationCodeFrom & Format(Compteur1, "000")) & ", " & SQL.GetStringForDB(Ligne.TryGetValue1("Nom")) & ", " & SQL.GetStringForDB(Ligne.TryGetValue1("Unite")) & ", " & SQL.GetDoubleForDB(Ligne.TryGetValue3("Facteur")) & ", 2, false, true)", ConnexionDest)
                            Command.ExecuteNonQuery()
                        End Using
                        ReDim Preserve Codes(UBound(Codes, 1) + 1)
                        Codes(UBound(Codes, 1)) = Code2 & DelimitationCodeFrom & Format(Compteur1, "000")
                        Compteur1 += 1
                    End If
                End If
            Next
        End If

        SetProgress(40)
        ' Building-contract codes use "-" and twenty two-digit groups. This delimiter and format
        ' are stored in the destination Parameters so the new file knows how to read them.
        DelimitationCodeFrom = "-"
        FormatCodeFrom = "##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##-##"
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeBuildingContract", "Value", DelimitationCodeFrom)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeBuildingContract", "Value", FormatCodeFrom)
        Unites = GetKeys(Connexion, "Nomenclature451", "Code")
        If Unites IsNot Nothing AndAlso Unites.Length > 0 Then
            For i1 As Integer = 0 To Unites.Length - 1
                Ligne = GetValues(Connexion, "Nomenclature451", "Code", Unites(i1))
                ' Each source code is reformatted to that pattern. Unites is overwritten in place,
                ' so after the loop it holds the destination codes, which become Codes.
                Code1 = MakeFormatCode(Unites(i1), DelimitationCodeFrom, FormatCodeFrom, True)
                Unites(i1) = Code1
                ' The title is cleaned through NetTitre. The description is empty and every hidden
                ' flag is false.
                Using Command As OleDbCommand = GetCommand("INSERT INTO [BuildingContract] ([Code], [Title], [Description], [Hidden], [HiddenCode], [HiddenPrice], [HiddenQty]) VALUES (" & SQL.GetStringForDB(Code1) & ", " & SQL.GetStringForDB(NetTitre(Ligne.TryGetValue1("Designation"))) & ", '', false, false, false, false)", ConnexionDest)
                    Command.ExecuteNonQuery()
                End Using
            Next
        End If
        Codes = Unites
        ' Kept as the "To" settings, so that the works can format their Code451 links in
        ' building-contract form.
        DelimitationCodeTo = DelimitationCodeFrom
        FormatCodeTo = FormatCodeFrom

        SetProgress(50)
        ' The work delimiter and format come from the source Param table. When reading the
        ' delimiter throws, "." is used. When reading the format throws, the default pattern is
        ' rebuilt with the chosen delimiter.
        DelimitationCodeFrom = "."
        FormatCodeFrom = "##.##.####.###.###.###.###"
        Try
            DelimitationCodeFrom = GetValue(Connexion, "Param", "Id", "DelimiteurCode", "Valeur")
        Catch ex As Exception
            DelimitationCodeFrom = "."
        End Try
        Try
            FormatCodeFrom = GetValue(Connexion, "Param", "Id", "FormatCode", "Valeur")
        Catch ex As Exception
            FormatCodeFrom = "##.##.####.###.###.###.###".Replace(".", DelimitationCodeFrom)
        End Try
        ' Works and technical specifications get the same delimiter and format, because each
        ' specification is stored under its work's code.
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeWork", "Value", DelimitationCodeFrom)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeWork", "Value", FormatCodeFrom)
        SetValue(ConnexionDest, "Parameters", "Id", "DelimitationCodeTechnicalSpecification", "Value", DelimitationCodeFrom)
        SetValue(ConnexionDest, "Parameters", "Id", "FormatCodeTechnicalSpecification", "Value", FormatCodeFrom)
        ' The VAT rate comes from the destination VATs row with code 0. It stays 0 when the lookup
        ' throws, and then PriceVAT is 0 as well.
        Dim PositivRate As Double = 0.0
        Try
            PositivRate = GetValue(ConnexionDest, "VATs", "Code", 0, "Rate")
        Catch ex As Exception
        End Try
        ' Defaults to 2 decimals when the parameter cannot be read.
        Dim ArroundPrice As Integer = 2
        Try
            ArroundPrice = GetValue(ConnexionDest, "Parameters", "Id", "ArroundPrice", "Value")
        Catch ex As Exception
        End Try
        Dim BaseFormat As String = ""
        ' Builds the rounding pattern. With ArroundPrice = 2 it is "# ##0.00;- # ##0.00". With 0
        ' or less, prices are rounded to whole units.
        If ArroundPrice > 0 Then
            BaseFormat = "# ##0." & New String("0"c, ArroundPrice) & ";- # ##0." & New String("0"c, ArroundPrice)
        Else
            BaseFormat = "# ##0;- # ##0"
        End If
        Unites = GetKeys(Connexion, "Ouvrage", "Code")
        If Unites IsNot Nothing AndAlso Unites.Length > 0 Then
            Dim [Resume] As New List(Of String)
            For i1 As Integer = 0 To Unites.Length - 1
                Ligne = GetValues(Connexion, "Ouvrage", "Code", Unites(i1))
                Code1 = MakeFormatCode(Unites(i1), DelimitationCodeFrom, FormatCodeFrom, True)
                ' Rounds by formatting, removing the spaces and parsing again. For example,
                ' 1234.567 becomes "1 234.57" and then 1234.57. Both the format and CDbl use the
                ' current culture's decimal separator.
                Dim Price As Double = CDbl(Format(Ligne.TryGetValue3("PrixEuro1"), BaseFormat).Replace(" ", ""))
                ' For example, a price of 100 at a rate of 20 gives a VAT of 20.00 and a price
                ' including tax (TTC) of 120.00.
                Dim PriceVAT As Double = CDbl(Format(Price * PositivRate / 100, BaseFormat).Replace(" ", ""))
                Dim PriceTTC As Double = Price + PriceVAT
                Dim Code451 As String = Ligne.TryGetValue1("Code451")
                If Code451 Is Nothing Then Code451 = ""
                Dim EndCode As String = ""
                ' Only non-folder works with a Code451 get a building-contract link. The link is
                ' the first free child under the formatted Code451, starting at child "1" and
                ' stepped on against Codes. Its code is recorded, and EndCode then keeps only its
                ' last segment through GetEndCode.
                If Not ObvaNex.Library.Generals.IsFolder(Unites, Unites(i1), DelimitationCodeFrom) AndAlso Code451.Length > 0 Then
                    Code451 = ObvaNex.Library.Generals.MakeFormatCode(Code451, DelimitationCodeTo, FormatCodeTo, True)
                    EndCode = ObvaNex.Library.Generals.MakeFormatCode(Code451 & DelimitationCodeTo & "1", DelimitationCodeTo, FormatCodeTo, True)
                    Do While Array.IndexOf(Codes, EndCode) >= 0
                        EndCode = GetNextCode(EndCode, DelimitationCodeTo, FormatCodeTo, True, True)
                    Loop
                    ReDim Preserve Codes(UBound(Codes, 1) + 1)
                    Codes(UBound(Codes, 1)) = EndCode
                    EndCode = ObvaNex.Library.Generals.GetEndCode(EndCode, DelimitationCodeTo)
                Else
                    Code451 = ""
                End If
                ' All three base prices take the rounded price. Hidden comes from MsqDQE. The
                ' building-contract hidden flags are the negated source 451, AffPrix451 and Qte451
                ' flags. BuildingContract_Title keeps the raw Designation, while Title is cleaned
                ' through NetTitre.
                Using Command As OleDbCommand = GetCommand("INSERT INTO [Works] ([Code], [Reference], [Title], [Description], " & _
                                                              "[Unit], [Hidden], [HiddenCode], [HiddenPrice], [HiddenQty], " & _
                                                              "[Price_Purchase], [Price_Production], [Price_Unit], [Price_UnitVAT], [Price_UnitTTC], " & _
                                                              "[BuildingContract_CodeAffected], [BuildingContract_CodeEnd], " & _
                                                              "[BuildingContract_Title], [BuildingContract_Description], " & _
                                                              "[BuildingContract_Hidden], [BuildingContract_HiddenCode], [BuildingContract_HiddenPrice], [BuildingContract_HiddenQty], " & _
                                                              "[BuildingContract_ClosesCovered]) VALUES (" & _
                                                              SQL.GetStringForDB(Code1) & ", " & _
                                                              SQL.GetStringForDB(Ligne.TryGetValue1("CodeSup")) & ", " & _
                                                              SQL.GetStringForDB(NetTitre(Ligne.TryGetValue1("Designation"))) & ", " & _
                                                              SQL.GetStringForDB(Ligne.TryGetValue1("Des1")) & ", " & _
                                                              SQL.GetStringForDB(Ligne.TryGetValue1("Unite")) & ", " & _
                                                              SQL.GetBooleanForDB(Ligne.TryGetValue4("MsqDQE")) & ", false, false, false, " & _
                                                              SQL.GetDoubleForDB(Price) & ", " & SQL.GetDoubleForDB(Price) & ", " & SQL.GetDoubleForDB(Price) & ", " & SQL.GetDoubleForDB(PriceVAT) & ", " & SQL.GetDoubleForDB(PriceTTC) & ", " & _
                                                              SQL.GetStringForDB(Code451) & ", " & _
                                                              SQL.GetStringForDB(EndCode) & ", " & _
                                                              SQL.GetStringForDB(Ligne.TryGetValue1("Designation")) & ", " & _
                                                              SQL.GetStringForDB(Ligne.TryGetValue1("Des1")) & ", " & _
                                                              SQL.GetBooleanForDB(Not Ligne.TryGetValue4("451")) & ", false, " & SQL.GetBooleanForDB(Not Ligne.TryGetValue4("AffPrix451")) & ", " & SQL.GetBooleanForDB(Not Ligne.TryGetValue4("Qte451")) & ", " & SQL.GetBooleanForDB(Ligne.TryGetValue4("CC451")) & _
                                                              ")", ConnexionDest)
                    Command.ExecuteNonQuery()
                End Using
                ' Every folder work gets a specification row and is remembered in Resume. These
                ' rows are removed after the loop if nothing is left beneath them.
                If ObvaNex.Library.Generals.IsFolder(Unites, Unites(i1), DelimitationCodeFrom) Then
                    Using Command As OleDbCommand = GetCommand("INSERT INTO [TechnicalSpecifications] ([Code], [Title], [Description], [Hidden], [HiddenCode]) VALUES (" & SQL.GetStringForDB(Code1) & ", " & SQL.GetStringForDB(NetTitre(Ligne.TryGetValue1("Titre2"))) & ", " & SQL.GetStringForDB(Ligne.TryGetValue1("Des2")) & ", false, false)", ConnexionDest)
                        Command.ExecuteNonQuery()
                    End Using
                    [Resume].Add(Code1)
                Else
                    ' Des2 is loaded as RTF into the reused control. If the text is not valid RTF,
                    ' the assignment throws and the trimmed plain text is used instead. In both
                    ' cases RTF.Rtf supplies the stored description.
                    Try
                        RTF.Rtf = Ligne.TryGetValue1("Des2")
                    Catch ex As Exception
                        RTF.Text = Ligne.TryGetValue1("Des2").Trim
                    End Try
                    ' A leaf specification is written only when it has a title or some text. Each
                    ' one is linked to its own work through the same code in the link table.
                    If Ligne.TryGetValue1("Titre2").Trim.Length > 0 OrElse RTF.TextLength > 0 Then
                        Using Command As OleDbCommand = GetCommand("INSERT INTO [TechnicalSpecifications] ([Code], [Title], [Description], [Hidden], [HiddenCode]) VALUES (" & SQL.GetStringForDB(Code1) & ", " & SQL.GetStringForDB(NetTitre(Ligne.TryGetValue1("Titre2"))) & ", " & SQL.GetStringForDB(RTF.Rtf) & ", false, false)", ConnexionDest)
                            Command.ExecuteNonQuery()
                        End Using
                        Using Command As OleDbCommand = GetCommand("INSERT INTO [Work_TechnicalSpecifications_Links] ([Code], [CodeTechnicalSpecification]) VALUES (" & SQL.GetStringForDB(Code1) & ", " & SQL.GetStringForDB(Code1) & ")", ConnexionDest)
                            Command.ExecuteNonQuery()
                        End Using
                    End If
                End If
            Next
            SetProgress(70)
            ' Titres is checked against the specification codes actually written.
            Dim Titres As New List(Of String)(GetKeys(ConnexionDest, "TechnicalSpecifications", "Code"))
            ' Goes backward through Resume, which is in sorted key order, so deeper folders are
            ' handled before their parents. For example, if "01.01" has no leaf beneath it, it is
            ' removed first, and then "01" is judged without it. Titres is updated so that each
            ' later check sees earlier removals.
            For i1 As Integer = [Resume].Count - 1 To 0 Step -1
                If Not ObvaNex.Library.Generals.IsFolder(Titres.ToArray, [Resume](i1), DelimitationCodeFrom) Then
                    Remove(ConnexionDest, "TechnicalSpecifications", "Code", [Resume](i1))
                    Titres.Remove([Resume](i1))
                End If
            Next
        End If

        SetProgress(80)
        ' The destination connection is released before the plugin is switched to the new file.
        ConnexionDest.Dispose()
        ConnexionDest = Nothing

        SetProgress(90)
        ' The plugin now points to the new file, with the credentials that finally opened it.
        Plugin.SetACCESS(NewFile, Plugin.SecurityFile, UserName, PWD, RememberPWD)

        SetProgress(100)
    End Sub

#Region "Unités"

    ''' <summary>
    ''' Merges the protected default dimensions into the destination's Dimensions table, and marks
    ''' each default as non-editable with its default factor. The default codes are matched by code
    ''' first, then by unit text; a default is inserted only when neither matches.
    ''' </summary>
    Private Sub ImportDefaultUnits()
        Using DEFs As New DimensionsProtected
            Dim Keys As String() = GetKeys(ConnexionDest, "Dimensions", "Code")
            For i1 As Integer = 0 To DEFs.Count - 1
                ' GetKeys always returns an array, so this is decided by whether the default code
                ' is present.
                If Keys IsNot Nothing AndAlso Array.IndexOf(Keys, DEFs(i1).Code) >= 0 Then
                    ' The default code exists but holds another unit. If some other row already
                    ' holds the default unit, that row's children, whose codes start with its code
                    ' and ".", are deleted. The row itself is kept, and the key list is read
                    ' again.
                    If GetValue(ConnexionDest, "Dimensions", "Code", DEFs(i1).Code, "Unit") <> DEFs(i1).Unit Then
                        Dim Keys1 As String() = GetKeys(ConnexionDest, "Dimensions", "Code", "[Unit]=" & SQL.GetStringForDB(DEFs(i1).Unit))
                        If Keys1 IsNot Nothing AndAlso Keys1.Length > 0 Then
                            Dim sCode As String = Keys1(0) & "."
                            For i2 As Integer = 0 To Keys.Length - 1
                                ' When the row found is the default's own code, every pass is
                                ' skipped and nothing is deleted.
                                If DEFs(i1).Code = Keys1(0) Then Continue For
                                If Keys(i2) = Keys1(0) Then Continue For
                                If Keys(i2).StartsWith(sCode) Then
                                    Remove(ConnexionDest, "Dimensions", "Code", Keys(i2))
                                End If
                            Next i2
                            Keys = GetKeys(ConnexionDest, "Dimensions", "Code")
                        End If

                        ' Only rewritten when the unit differs. Factor and Editable are always
                        ' reset to the defaults.
                        SetValue(ConnexionDest, "Dimensions", "Code", DEFs(i1).Code, "Unit", DEFs(i1).Unit)
                    End If
                    SetValue(ConnexionDest, "Dimensions", "Code", DEFs(i1).Code, "Factor", DEFs(i1).Factor)
                    SetValue(ConnexionDest, "Dimensions", "Code", DEFs(i1).Code, "Editable", False)
                Else
                    ' The default code is absent. A row that holds the default unit is renamed to
                    ' the default code and its children are deleted. Only if no row holds the unit
                    ' is a new non-editable row inserted.
                    Dim Keys1 As String() = GetKeys(ConnexionDest, "Dimensions", "Code", "[Unit]=" & SQL.GetStringForDB(DEFs(i1).Unit))
                    If Keys1 IsNot Nothing AndAlso Keys1.Length > 0 Then
                        Dim sCode As String = Keys1(0) & "."
                        For i2 As Integer = 0 To Keys.Length - 1
                            If Keys(i2) = Keys1(0) Then
                                ' The rename goes through SetValue, which updates the Code column
                                ' of the row that still has the old code.
                                SetValue(ConnexionDest, "Dimensions", "Code", Keys(i2), "Code", DEFs(i1).Code)
                            ElseIf Keys(i2).StartsWith(sCode) Then
                                Remove(ConnexionDest, "Dimensions", "Code", Keys(i2))
                            End If
                        Next i2
                        SetValue(ConnexionDest, "Dimensions", "Code", DEFs(i1).Code, "Factor", DEFs(i1).Factor)
                        SetValue(ConnexionDest, "Dimensions", "Code", DEFs(i1).Code, "Editable", False)
                    Else
                        Using Command As OleDbCommand = GetCommand("INSERT INTO [Dimensions] ([Code], [Title], [Unit], [Factor], [Arround], [Hidden], [Editable]) VALUES (" & SQL.GetStringForDB(DEFs(i1).Code) & ", " & SQL.GetStringForDB(DEFs(i1).Title) & ", " & SQL.GetStringForDB(DEFs(i1).Unit) & ", " & SQL.GetDoubleForDB(DEFs(i1).Factor) & ", " & SQL.GetDoubleForDB(DEFs(i1).Arround) & ", false, false)", ConnexionDest)
                            Command.ExecuteNonQuery()
                        End Using
                    End If
                    ' Read again after every change, so the next default is compared with the
                    ' current table.
                    Keys = GetKeys(ConnexionDest, "Dimensions", "Code")
                End If
            Next i1
            Keys = Nothing
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Returns every value of the column as text, sorted by that column, with DBNull turned into an
    ''' empty string. The result is never Nothing; with no rows it is an empty array.
    ''' </summary>
    Protected Function GetKeys(ByRef Connexion As OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String) As String()
        Dim Result As String()

        Using Command As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "] FROM [" & NameTable & "] ORDER BY [" & NameColumnOfCode & "];", Connexion)
            Using Reader = Command.ExecuteReader
                Dim Keys As New List(Of String)
                Do While Reader.Read
                    Keys.Add(Reader.Item(0).ToString)
                Loop
                Reader.Close()
                Result = Keys.ToArray
            End Using
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Where is placed into the SQL as raw text, so callers quote any values themselves, for
    ''' example through SQL.GetStringForDB.
    ''' </summary>
    Protected Function GetKeys(ByRef Connexion As OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Where As String) As String()
        Dim Result As String()

        Using Command As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "] FROM [" & NameTable & "] WHERE " & Where & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
            Using Reader = Command.ExecuteReader
                Dim Keys As New List(Of String)
                Do While Reader.Read
                    Keys.Add(Reader.Item(0).ToString)
                Loop
                Reader.Close()
                Result = Keys.ToArray
            End Using
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' True when at least one row has the column equal to Value. Strings are quoted for the
    ''' database; other values are placed in the query as their string form.
    ''' </summary>
    Private Function Find(ByRef Connexion As OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumn As String, ByVal Value As Object) As Boolean
        Dim Result As Boolean
        Using Command As DbCommand = GetCommand("SELECT COUNT([" & NameColumnOfCode & "]) FROM [" & NameTable & "] WHERE [" & NameColumn & "]=" & IIf(TypeOf Value Is String, SQL.GetStringForDB(Value), Value) & ";", Connexion)
            Result = Command.ExecuteScalar > 0
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Case-insensitive: the column goes through LCASE and the searched text through ToLower.
    ''' </summary>
    Private Function FindUnit(ByRef Connexion As OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumn As String, ByVal Unit As String) As Boolean
        Dim Result As Boolean
        Using Command As DbCommand = GetCommand("SELECT COUNT([" & NameColumnOfCode & "]) FROM [" & NameTable & "] WHERE LCASE([" & NameColumn & "])=" & SQL.GetStringForDB(Unit.ToLower) & ";", Connexion)
            Result = Command.ExecuteScalar > 0
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Returns the code of the first row whose unit text matches without regard to case.
    ''' ExecuteScalar gives Nothing when no row matches, which the unit loop treats as "parent
    ''' missing".
    ''' </summary>
    Private Function GetCodeOfUnit(ByRef Connexion As OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal NameColumn As String, ByVal Unit As String) As String
        Dim Result As String
        Using Command As DbCommand = GetCommand("SELECT [" & NameColumnOfCode & "] FROM [" & NameTable & "] WHERE LCASE([" & NameColumn & "])=" & SQL.GetStringForDB(Unit.ToLower) & ";", Connexion)
            Result = Command.ExecuteScalar
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Returns the column from the first matching row, or Nothing when no row matches.
    ''' </summary>
    Private Function GetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByVal NameColumn As String) As Object
        Dim Result As Object
        Using Command As DbCommand = GetCommand("SELECT [" & NameColumn & "] FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
            Result = Command.ExecuteScalar
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Same as the text overload, but the code is placed in the query unquoted, for numeric keys.
    ''' </summary>
    Private Function GetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As Integer, ByVal NameColumn As String) As Object
        Dim Result As Object
        Using Command As DbCommand = GetCommand("SELECT [" & NameColumn & "] FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & CStr(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
            Result = Command.ExecuteScalar
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Loads the matching rows and maps each column caption to its value. The key column is turned
    ''' into a string. Returns Nothing when no row matches.
    ''' </summary>
    Private Function GetValues(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String) As Library.Row
        Dim Result As Library.Row
        Using TableSource As New DataTable(NameTable, NameTable)
            Using Adapter As DbDataAdapter = GetAdapter("SELECT * FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
                Adapter.Fill(TableSource)
            End Using
            If TableSource.Rows.Count > 0 Then
                Result = New Library.Row
                For i3 As Integer = 0 To TableSource.Rows.Count - 1
                    For i4 As Integer = 0 To TableSource.Columns.Count - 1
                        If TableSource.Columns(i4).Caption = NameColumnOfCode Then
                            Result.Add(TableSource.Columns(i4).Caption, TableSource.Rows(i3)(i4).ToString)
                        Else
                            Result.Add(TableSource.Columns(i4).Caption, TableSource.Rows(i3)(i4))
                        End If
                    Next i4
                Next i3
            Else
                Result = Nothing
            End If
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Numeric-key version; the code is written through SQL.GetIntegerForDB.
    ''' </summary>
    Private Function GetValues(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As Integer) As Library.Row
        Dim Result As Library.Row
        Using TableSource As New DataTable(NameTable, NameTable)
            Using Adapter As DbDataAdapter = GetAdapter("SELECT * FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetIntegerForDB(Code) & " ORDER BY [" & NameColumnOfCode & "];", Connexion)
                Adapter.Fill(TableSource)
            End Using
            If TableSource.Rows.Count > 0 Then
                Result = New Library.Row
                For i3 As Integer = 0 To TableSource.Rows.Count - 1
                    For i4 As Integer = 0 To TableSource.Columns.Count - 1
                        If TableSource.Columns(i4).Caption = NameColumnOfCode Then
                            Result.Add(TableSource.Columns(i4).Caption, TableSource.Rows(i3)(i4).ToString)
                        Else
                            Result.Add(TableSource.Columns(i4).Caption, TableSource.Rows(i3)(i4))
                        End If
                    Next i4
                Next i3
            Else
                Result = Nothing
            End If
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Deletes every row whose code equals Code.
    ''' </summary>
    Private Sub Remove(ByRef Connexion As OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String)
        Using Command As DbCommand = GetCommand("DELETE FROM [" & NameTable & "] WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code), Connexion)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The new value is passed as an OleDb parameter, so any type can be written without quoting.
    ''' The key is quoted inline.
    ''' </summary>
    Private Sub SetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByVal NameColumn As String, ByVal Value As Object)
        Using Command As OleDbCommand = GetCommand("UPDATE [" & NameTable & "] SET [" & NameColumn & "]=? WHERE [" & NameColumnOfCode & "]=" & SQL.GetStringForDB(Code), Connexion)
            AddParameter(Command, NameColumn, Value)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Numeric-key version; the code is placed in the query unquoted.
    ''' </summary>
    Private Sub SetValue(ByRef Connexion As System.Data.OleDb.OleDbConnection, ByVal NameTable As String, ByVal NameColumnOfCode As String, ByVal Code As Integer, ByVal NameColumn As String, ByVal Value As Object)
        Using Command As OleDbCommand = GetCommand("UPDATE [" & NameTable & "] SET [" & NameColumn & "]=? WHERE [" & NameColumnOfCode & "]=" & CStr(Code), Connexion)
            AddParameter(Command, NameColumn, Value)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Trims the text, then removes all line breaks and tabs, including those inside it. For
    ''' example, " Mur" &amp; vbCrLf &amp; "béton " becomes "Murbéton".
    ''' </summary>
    Private Function NetTitre(ByVal Text As String) As String
        Return Text.Trim.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "").Replace(vbTab, "")
    End Function

#End Region

    ''' <summary>The new file copied from the template, open while the old one is read.</summary>
    Private ConnexionDest As System.Data.OleDb.OleDbConnection = Nothing

End Class
