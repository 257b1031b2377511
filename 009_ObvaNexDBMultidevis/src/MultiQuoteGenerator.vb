' Builds a quote database from a sale estimate. The constructor loads the plugin configuration and
' checks its library connection. Initialize takes the sale object and shows a dialog that receives
' this generator. Generate looks up CodeDevis in the Affaires table: a new quote gets a copied
' template database, an Affaires row and a rewritten DClient header (CreeDevis); an existing one
' is just reopened. WriteDevis then walks the estimate's specification keys and writes chapter
' titles, works and articles into EOuv, EXmx, ELOuv and Etude, keeping running prices in an
' MLignes collection. The per-quote connection mConDevis must be opened by SetConnexionDevis
' before any write. mLigneActual must be set before CreeOuvrage or CreeArticle fill in its prices.
Option Explicit On
Imports System.Data.Common
Imports ObvaNex.Library.SQL
Imports ObvaNex.Library.Generals
Imports ObvaNex.SaleEstimates

''' <summary>
''' A generator plugged into the sale-estimate host; it overrides the base Name, Dispose,
''' GetParameters, Initialize and Generate members, and reaches GetCommand through the base as well
''' as unqualified.
''' </summary>
Public Class MultiQuoteGenerator
    Inherits ObvaNex.SaleEstimates.gn_Generate
#Region "Properties"
    ''' <summary>
    ''' Plugin settings: Connexion(0) holds the BOuv, BXmx and BLOuv library tables, Connexion(2)
    ''' holds Bib, and Connexion(3) holds Affaires. FileName is the folder that holds DevTempl.mdb
    ''' and the Firm1\Devis subfolder.
    ''' </summary>
    Public mDefPlugin As DefinePlugin
    ''' <summary>
    ''' Set only by Initialize; it supplies the specifications, quantities and VAT rates, and
    ''' receives forwarded errors.
    ''' </summary>
    Public mSale As SaleEstimates_Class
    ''' <summary>
    ''' Must be set before Generate. It is both the [Code affaire] key in Affaires and the file name
    ''' of the quote database under Firm1\Devis.
    ''' </summary>
    Public CodeDevis As String = ""
    ''' <summary>
    ''' Required when a new quote is created: CreeDevis reads its CClient, Nom, Contact, Telephone,
    ''' Fax and Mode de Reglement columns.
    ''' </summary>
    Public mClient As DataRow = Nothing
    Public PriceInEuro As Boolean = True
    ''' <summary>
    ''' When False, WriteDevis skips folder keys, so no title rows are written and their children
    ''' hang from the nearest written ancestor or the root.
    ''' </summary>
    Public CreateChapters As Boolean = True
    ''' <summary>
    ''' When True, only keys present in Selections are written; WriteDevis resets it to False when
    ''' Selections is empty, so an empty selection writes everything.
    ''' </summary>
    Public SelectionOnly As Boolean = False
    ''' <summary>
    ''' Separator between levels of a specification code. It is used to find parent codes and
    ''' folders, and is replaced by the estimate's own delimiter in Initialize.
    ''' </summary>
    Public mCodeDelimitation As String = "."
    'Private
    Friend mConDevis As OleDb.OleDbConnection = Nothing
    ''' <summary>
    ''' Rebuilt by each WriteDevis call; it is indexed by specification code to find a parent line,
    ''' and its own IdDetail is the root prefix.
    ''' </summary>
    Private mDevisLignes As MLignes = Nothing
    ''' <summary>
    ''' The line just added for the current key. Top-level CreeOuvrage and CreeArticle calls write
    ''' its prices, quantities, VAT factor and time.
    ''' </summary>
    Private mLigneActual As MLigne = Nothing
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Construction never throws: any failure is reported through SendError and the object is still
    ''' created.
    ''' </summary>
    Public Sub New()
        Try
            mDefPlugin = New DefinePlugin
            ' Must run before Connexion is read, because the check below looks at the entry it
            ' fills.
            mDefPlugin.SetConnexion()

            ' Only the library connection (index 0) is checked; a missing or closed connection
            ' both count as misconfiguration.
            If (mDefPlugin.Connexion(0) Is Nothing) OrElse (mDefPlugin.Connexion(0).State <> Data.ConnectionState.Open) Then
                Throw New Exception("The plugin is not configured correctly.")
            End If
        Catch ex As Exception
            ' mSale is still Nothing here, so the error is only shown in a message box. If the
            ' plugin object itself was assigned, Initialize will not reject the generator.
            Me.SendError(ex)
        End Try
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Releases the quote connection and the line collection before the base. Setting the fields to
    ''' Nothing makes a second call skip them.
    ''' </summary>
    Public Overrides Sub Dispose()
        If mConDevis IsNot Nothing Then
            mConDevis.Close()
            mConDevis.Dispose()
            mConDevis = Nothing
        End If

        mClient = Nothing

        If mDevisLignes IsNot Nothing Then
            mDevisLignes.Dispose()
            mDevisLignes = Nothing
        End If
        mLigneActual = Nothing

        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' Identifier this generator reports to the host.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Multidevis"
        End Get
    End Property
#End Region
#Region "Functions"
    ''' <summary>
    ''' No parameters are offered: the array is empty whatever Before holds.
    ''' </summary>
    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim Params As New List(Of String)
        Return Params.ToArray
    End Function
    ''' <summary>
    ''' Leaves the given tree node unchanged.
    ''' </summary>
    Public Overloads Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
    End Sub

    ''' <summary>
    ''' Returns True only when the dialog closes with OK. A sale object of the wrong type raises in
    ''' the cast, which is caught, reported, and gives False.
    ''' </summary>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        If mDefPlugin Is Nothing Then Return False

        Try
            mSale = CType(Sale, SaleEstimates_Class)
            ' Taken from the estimate so that parent and folder detection in WriteDevis splits
            ' codes the same way the estimate does.
            mCodeDelimitation = mSale.EstimatedSpecifications.CodeDelimitation

            ' The dialog receives this instance, so it can set fields such as CodeDevis, mClient
            ' and the option flags before it closes.
            Dim Frm As New frmGenerate(Me)

            ' The form is closed and disposed on both branches; only an OK result reports success.
            If Frm.ShowDialog = DialogResult.OK Then
                Frm.Close()
                Frm.Dispose()
                Return True
            End If
            Frm.Close()
            Frm.Dispose()
        Catch ex As Exception
            Me.SendError(ex)
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The quote connection opened on either branch below is closed after WriteDevis. If WriteDevis
    ''' raises, the error is reported and the closing block still runs.
    ''' </summary>
    Public Overrides Sub Generate()
        Dim Cmd As DbCommand = Nothing

        Try
            ' Counts quote rows (Type 'D') with this code in the Affaires table on connection 3,
            ' to decide whether the quote database already exists.
            Cmd = GetCommand("SELECT COUNT([Code affaire]) FROM [Affaires] WHERE [Type]='D' AND [Code affaire]=" & _
                             ObvaNex.Library.SQL.GetStringForDB(CodeDevis) & ";", mDefPlugin.Connexion(3))
            ' Zero means a new quote: CreeDevis copies the template and opens the connection
            ' itself. Otherwise the existing file is opened as it is.
            If Cmd.ExecuteScalar = 0 Then
                ' A failed creation skips WriteDevis and goes straight to closing the connection.
                If CreeDevis() = False Then GoTo CloseDevis
            Else
                Call SetConnexionDevis()
            End If

            ' Runs for both new and existing quotes, so lines are appended to whatever the quote
            ' database already holds.
            Call WriteDevis()
        Catch ex As Exception
            Me.SendError(ex)
        End Try

' Closing sits in its own Try because mConDevis is Nothing when creation failed before opening it;
' that error is swallowed.
CloseDevis:
        Try
            ' The field keeps the disposed connection object afterwards rather than being reset to
            ' Nothing.
            Me.mConDevis.Close()
            Me.mConDevis.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns False after reporting a wrapped error. Any step that already succeeded, such as the
    ''' file copy or the Affaires insert, stays in place.
    ''' </summary>
    Private Function CreeDevis() As Boolean
        Dim Cmd As DbCommand = Nothing
        Dim CodeSociete As String
        Dim NumAffaire As Integer
        Dim Reference As String
        ' Captured once so the Affaires row and the DClient header carry the same creation
        ' timestamp.
        Dim Ts As DateTime = Now

        ' The copy overwrites an existing file of the same name, so the template always becomes
        ' the new quote's database.
        Try
            'Copy BDD template
            System.IO.File.Copy(mDefPlugin.FileName & "\DevTempl.mdb", mDefPlugin.FileName & "\Firm1\Devis\" & CodeDevis & ".mdb", True)

            'Get codeSociety
            CodeSociete = ""
            ' Company code of the first default library (Defaut = -1 is the Jet True value),
            ' ordered by [Code Bib].
            Cmd = GetCommand("SELECT [CodeSociete] FROM [Bib] WHERE [Defaut]=-1 ORDER BY [Code Bib];", mDefPlugin.Connexion(2))
            CodeSociete = CType(Cmd.ExecuteScalar, String)

            'Get num quotation
            NumAffaire = 0
            ' The quote number is the current maximum plus one. On an empty Affaires table,
            ' MAX is DBNull and the first quote gets number 1.
            Cmd = GetCommand("SELECT MAX([Numero]) FROM [Affaires];", mDefPlugin.Connexion(3))
            ' Read as Object so that DBNull from an empty table can be told apart before
            ' converting.
            Dim MaxNumero As Object = Cmd.ExecuteScalar
            If MaxNumero IsNot Nothing AndAlso Not IsDBNull(MaxNumero) Then NumAffaire = CType(MaxNumero, Integer)
            NumAffaire += 1
            ' For NumAffaire 57 the reference is "DEV ", the current two-digit year, ".", the
            ' two-digit month, then ".57". It uses Now, not Ts.
            Reference = "DEV " & Format(Now, "yy.MM") & "." & CType(NumAffaire, String)

            'Add quotation into BdDevisMain
            Cmd = GetCommand("INSERT INTO [Affaires] ([Type], [Code affaire], [Libelle], [Date creation], [Etat], [Categorie], [Redacteur], " & _
                             "[Type Affaire associee], [EnStock], [Code client facture], [Code client payeur], [Code Tva], [Nature], " & _
                             "[Statut], [Code societe], [En-tete], [Numero], [Reference]) VALUES ('D', " & _
                             ObvaNex.Library.SQL.GetStringForDB(CodeDevis) & ", 'Devis ArchiTECH.PC', " & _
                             ObvaNex.Library.SQL.GetDateForDB(Ts) & ", 2, 3, '', 'D', 0, " & _
                             ObvaNex.Library.SQL.GetStringForDB(mClient("CClient").ToString) & ", " & ObvaNex.Library.SQL.GetStringForDB(mClient("CClient").ToString) & _
                             ", 0, 100, 100, " & _
                             ObvaNex.Library.SQL.GetStringForDB(CodeSociete) & ", 0, " & CType(NumAffaire, String) & _
                             ", " & ObvaNex.Library.SQL.GetStringForDB(Reference) & ");", mDefPlugin.Connexion(3))
            ' A zero row count is turned into an exception so the Catch below reports it and
            ' returns False.
            If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error into Affaires")

            'Set "DClient" information
            Call SetConnexionDevis()
            ' The copied template must hold a DClient row keyed 'TEMPLATE'; it is rewritten with
            ' the quote's header, client and numbering. If no row matches, the update affects zero
            ' rows and creation fails, although the Affaires row stays inserted.
            Cmd = gn_Generate.GetCommand("UPDATE [DClient] SET [Code affaire]=" & ObvaNex.Library.SQL.GetStringForDB(CodeDevis) & _
                                      ", [Libelle]='Devis ArchiTECH.PC', [Date creation]=" & ObvaNex.Library.SQL.GetDateForDB(Ts) & ", [Etat]=2, [Categorie]=3, " & _
                                      "[Redacteur]='', [Type Affaire associee]='D', [Code client facture]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("CClient").ToString) & _
                                      ", [Code client payeur]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("CClient").ToString) & _
                                      ", [Adresse Client 1]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("Nom").ToString) & _
                                      ", [Contact 1]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("Contact").ToString) & _
                                      ", [Telephone 1]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("Telephone").ToString) & _
                                      ", [Fax 1]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("Fax").ToString) & _
                                      ", [Mode de Reglement]=" & ObvaNex.Library.SQL.GetStringForDB(mClient("Mode de Reglement").ToString) & _
                                      ", [Nature]=100, [Statut]=100, [Code societe]=" & ObvaNex.Library.SQL.GetStringForDB(CodeSociete) & ", [En-tete]=0, " & _
                                      "[Numero]=" & CType(NumAffaire, String) & ", " & "[Reference]=" & ObvaNex.Library.SQL.GetStringForDB(Reference) & _
                                      " WHERE [Code affaire]='TEMPLATE';", Me.mConDevis)
            If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error into Affaires")

        Catch ex As Exception
            ' Wraps the failure with the quote code. The original error is kept as the inner
            ' exception.
            Dim Ex2 As New Exception("Error to create quotation '" & CodeDevis & "'", ex)
            Me.SendError(Ex2)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Processes keys in Keys order. A parent has to come before its children, or the children get
    ''' the root prefix. Any failing item aborts the rest and skips UpdatePrice, but rows already
    ''' written stay in the database.
    ''' </summary>
    Private Sub WriteDevis()
        Dim IdDetail As String
        Dim sql As String
        Dim Cmd As DbCommand = Nothing

        ' A fresh collection per run, so parent lookups only see lines written in this run, not
        ' lines of an existing quote.
        Me.mDevisLignes = New MLignes(Me)

        If mSale.EstimatedSpecifications.Selections.Count = 0 Then SelectionOnly = False

        ' All keys are kept in Datas, even when filtering, because folder detection below compares
        ' each key with the full list.
        Dim Datas As String() = mSale.EstimatedSpecifications.Keys
        Dim NumCode As String = ""
        Dim i As Integer
        For i = 0 To Datas.Length - 1
            If (SelectionOnly = True) AndAlso (mSale.EstimatedSpecifications.Selections.ContainsKey(Datas(i)) = False) Then Continue For

            ' Decided from the whole key list and the delimiter, not from the filtered set, so a
            ' selected folder stays a folder even if its children are not selected.
            Dim IsFolder As Boolean = Library.Generals.IsFolder(Datas, Datas(i), mCodeDelimitation)
            If IsFolder = True AndAlso CreateChapters = False Then Continue For

            'IdDetail & Arborescence parent
            IdDetail = mDevisLignes.IdDetail
            ' A child takes its parent's IdDetail as prefix. If the parent was skipped (by
            ' selection or CreateChapters) or not yet written, the child falls back to the root
            ' prefix.
            If mDevisLignes(GetParentCode(Datas(i), mCodeDelimitation)) IsNot Nothing Then
                IdDetail = mDevisLignes(GetParentCode(Datas(i), mCodeDelimitation)).IdDetail
            End If

            ' Two-character suffix, starting at "01". It is advanced with GetNextValeur until
            ' prefix plus suffix is not yet an IdDetail in Etude, so lines already in an existing
            ' quote are not overwritten.
            Dim IdDetailInc As String = "01"
            Cmd = GetCommand("SELECT COUNT([IdDetail]) FROM [Etude] WHERE [IdDetail]=" & GetStringForDB(IdDetail & IdDetailInc) & ";", Me.mConDevis)
            Do While Cmd.ExecuteScalar > 0
                IdDetailInc = GetNextValeur(IdDetailInc)
                Cmd = GetCommand("SELECT COUNT([IdDetail]) FROM [Etude] WHERE [IdDetail]=" & GetStringForDB(IdDetail & IdDetailInc) & ";", Me.mConDevis)
            Loop
            ' Each suffix adds two characters, so IdDetail length divided by two is the depth that
            ' GetArboMultiDevis uses.
            IdDetail &= IdDetailInc

            'Add ligne
            mLigneActual = Me.mDevisLignes.Add(Datas(i), IdDetail)

            ' Folders become title rows; other keys become a work or an article with a metering
            ' formula.
            If IsFolder = True Then
                ' Title failure stops the whole run, including the price update at the end.
                If CreeTitresMultiDevis(IdDetail, Datas(i), mSale.EstimatedSpecifications.GetStringValue(Datas(i), "Title")) = False Then Exit Sub
            Else
                ' The formula built for this key is a set of tab-separated rows, each "+",
                ' expression, "1", value, ended by CRLF. It stays empty when the key has neither
                ' quantity links nor its own formula.
                Dim spec As EstimatedSpecificationDefinition = mSale.EstimatedSpecifications.Item(Datas(i))
                sql = ""
                ' With quantity links, each calculated linked quantity gives one row, and the
                ' spec's own formula (if any) is added after them.
                If spec.QuantitativeLink IsNot Nothing AndAlso spec.QuantitativeLink.Count > 0 Then
                    For Each Quantity As EstimatedSpecification_Quantitative_Link In spec.QuantitativeLink.Links
                        ' Links to quantities that are missing or not marked for calculation add
                        ' no row.
                        Dim Quant As QuantityDefinition = mSale.Quantitative.Item(Quantity.CodeQuantity)
                        If Quant Is Nothing OrElse Quant.Calculate = False Then Continue For

                        'Formule
                        Dim Strg As String = ""
                        ' Each line of the formula loses everything from its first apostrophe, and
                        ' the lines are joined with no separator: "A*2 'x" then "+B" gives "A*2
                        ' +B".
                        Dim SplitText() As String = Split(Quant.Formula2, vbCrLf)
                        Dim j As Integer
                        For j = 0 To SplitText.Length - 1
                            If SplitText(j).Contains("'") Then SplitText(j) = SplitText(j).Substring(0, SplitText(j).IndexOf("'"))
                            Strg &= SplitText(j)
                        Next
                        ' The whole expression is wrapped before scaling: "A+B" with coefficient 2
                        ' becomes "(A+B)*2".
                        If Quantity.Coefficient <> 1 Then Strg = "(" & Strg & ")*" & Quantity.Coefficient

                        ' The row's value is the spec's total scaled by the coefficient, rounded
                        ' to 3 decimals: total 12.5 with coefficient 0.3333 gives 4.16625, stored
                        ' as 4.166.
                        Strg = "+" & vbTab & Strg & vbTab & "1" & vbTab & Library.SQL.GetDoubleForDB(Math.Round(spec.Quantity_Total * Quantity.Coefficient, 3)) & vbCrLf

                        'Complete formule
                        If sql.Length = 0 Then
                            sql = Strg
                        Else
                            sql &= Strg
                        End If
                    Next
                    'Add formule 
                    If spec.Formula.Length > 0 Then
                        ' The spec's own formula goes after the link rows, valued at the unscaled
                        ' Quantity_Total.
                        Dim Strg As String = ""
                        Dim SplitText() As String = Split(spec.Formula, vbCrLf)
                        Dim j As Integer
                        For j = 0 To SplitText.Length - 1
                            If SplitText(j).Contains("'") Then SplitText(j) = SplitText(j).Substring(0, SplitText(j).IndexOf("'"))
                            Strg &= SplitText(j)
                        Next
                        Strg = "+" & vbTab & Strg & vbTab & "1" & vbTab & Library.SQL.GetDoubleForDB(spec.Quantity_Total) & vbCrLf

                        'Complete formule
                        If sql.Length > 0 Then
                            sql &= Strg
                        Else
                            sql = Strg
                        End If
                    End If

                ElseIf spec.Formula.Length > 0 Then
                    ' Without links, the spec's own formula is the only row, stripped of
                    ' apostrophe comments the same way.
                    Dim FirstFormula As String = ""
                    Dim SplitText() As String = Split(spec.Formula, vbCrLf)
                    Dim j As Integer
                    For j = 0 To SplitText.Length - 1
                        If SplitText(j).Contains("'") Then SplitText(j) = SplitText(j).Substring(0, SplitText(j).IndexOf("'"))
                        FirstFormula &= SplitText(j)
                    Next
                    sql = "+" & vbTab & FirstFormula & vbTab & "1" & vbTab & Library.SQL.GetDoubleForDB(spec.Quantity_Total) & vbCrLf
                End If

                'Add correction
                If sql.Length > 0 Then
                    ' A correction row makes up any gap between the entered and the total
                    ' quantity: total 10 and quantity 8 add the expression "10-8" with value 2.
                    ' The expression text uses the current culture, while the value goes through
                    ' GetDoubleForDB.
                    If spec.Quantity <> spec.Quantity_Total Then sql &= "+" & vbTab & CType(spec.Quantity_Total, String) & "-" & CType(spec.Quantity, String) & vbTab & "1" & vbTab & Library.SQL.GetDoubleForDB(spec.Quantity_Total - spec.Quantity) & vbCrLf

                    ' The rows are wrapped as "[Quantité]@-1{ rows, then a TG row labelled 'Total
                    ' Général' carrying the total }". The TG row has an empty fourth field before
                    ' the value.
                    sql = "[Quantité]@-1" & "{" & sql & "TG" & vbTab & "Total Général" & vbTab & "2" & vbTab & vbTab & Library.SQL.GetDoubleForDB(spec.Quantity_Total) & vbCrLf & "}" & vbCrLf
                End If

                ' This number comes from GetNewNumCode; an article replaces it below with the
                ' number from GetNewNumCodeArticle.
                NumCode = CType(GetNewNumCode, String)
                ' The reference is looked up as a work first and as an article only if no work
                ' matches.
                Dim sool As DataRow = GetOuvrage(spec.Reference)
                If sool Is Nothing Then
                    Dim sArticle As DataRow = GetArticle(spec.Reference)
                    If sArticle Is Nothing Then
                        ' An unknown reference is reported and ends the run; lines already written
                        ' stay and prices are not updated.
                        Dim ex As New Exception("Work/article '" & Datas(i) & "' is not found.")
                        Me.SendError(ex)
                        Exit Sub
                    Else
                        NumCode = CType(GetNewNumCodeArticle, String)
                        ' Articles take a number from the EXmx sequence instead; the generated
                        ' formula is merged into the article's own metering text inside
                        ' CreeArticle.
                        If CreeArticle(sArticle, NumCode, IdDetail, False, sql, spec.Quantity_Total) = False Then Exit Sub
                    End If
                Else
                    ' Nothing passed to the ByRef time gives CreeOuvrage a temporary 0. The
                    ' accumulated time reaches the line only through mLigneActual.TempsU.
                    If CreeOuvrage(sool, NumCode, IdDetail, False, sql, spec.Quantity_Total, Nothing) = False Then Exit Sub
                End If
            End If
        Next

        Try
            ' Totals are recomputed once after all lines are written; a failure here is reported
            ' without undoing any rows.
            mDevisLignes.UpdatePrice()
        Catch ex As Exception
            Me.SendError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A title is written twice with the same number: once as an EOuv entry of type 30001, and once
    ''' as an Etude row with quantity 1 at the type-0 tree position.
    ''' </summary>
    Private Function CreeTitresMultiDevis(ByVal IdDetail As String, ByVal Code As String, ByVal Libelle As String) As Boolean
        ' The shared number is what links the Etude row to its EOuv entry.
        Dim NumCode As Integer = GetNewNumCode()
        ' The command is built outside the Try, so an error in building it goes to WriteDevis's
        ' caller rather than returning False.
        Dim Cmd As DbCommand = gn_Generate.GetCommand("INSERT INTO [EOuv] ([Type],[Code],[Num Code],[Designation]) VALUES (30001, " & GetStringForDB(Code) & _
                                                      ", " & GetIntegerForDB(NumCode) & ", " & GetStringForDB(Libelle) & ");", Me.mConDevis)

        Try
            If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to create '" & Code & "' into 'EOuv'.")
        Catch ex As Exception
            SendError(ex)
            Return False
        End Try

        ' The tree position is passed through GetIntegerForDB here, while works and articles pass
        ' theirs through GetStringForDB.
        Cmd = GetCommand("INSERT INTO [Etude] ([Numero],[IdDetail],[Arborescence],[Type],[Code],[NumCode],[Libelle],[Quantite]) VALUES (" & _
                         CType(GetNewNumero(), String) & ", " & GetStringForDB(IdDetail) & ", " & GetIntegerForDB(GetArboMultiDevis(IdDetail, 0)) & _
                         ", 30001, " & GetStringForDB(Code) & ", " & GetIntegerForDB(NumCode) & ", " & GetStringForDB(Libelle) & ", 1);", mConDevis)
        Try
            If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to create '" & Code & "' into 'EOuv'.")
        Catch ex As Exception
            SendError(ex)
            Return False
        End Try
        Return True
    End Function

#Region "CreeOuvrage/CreeArticle"
    ''' <summary>
    ''' Copies a library work and its whole composition into the quote. It recurses for sub-works,
    ''' and adds the time of timed components into the ByRef TempsU. Only a top-level call
    ''' (IsSousOuvrage False) writes an Etude line and updates mLigneActual.
    ''' </summary>
    Private Function CreeOuvrage(ByVal sOuvrage As DataRow, ByRef NumCode As String, ByVal IdDetail As String, ByVal IsSousOuvrage As Boolean, _
                                 ByVal Formule As String, ByVal Qty As Double, ByRef TempsU As Double) As Boolean
        Dim Cmd As DbCommand
        Dim sql As String
        Dim sNumCode As String
        Dim Dr1 As DbDataReader = Nothing
        Dim cptr1 As Integer
        Dim sSousArticle As DataRow
        Dim NewIdDetail As String
        Dim NewIdDetailInc As String

        ' Sub-works ignore the given formula and quantity: they keep the library's own Metre text
        ' and a zero quantity.
        If IsSousOuvrage = True Then
            Formule = sOuvrage("Metre").ToString
            Qty = 0
        End If

        Try
            ' Every listed library column is copied one for one, except [Num Code], [Quantite] and
            ' [Metre]. Those take the caller's number, quantity and formula.
            sql = "INSERT INTO [EOuv] (" & _
                  "[Type], [Num Code], [Code], [Designation], [Complement], [Libelle Commercial], [Libelle Technique], " & _
                         "[Unite], [PAU], [PRU], [PVU], [Coef de perte], [Cadence], [TVA], [Date MAJ], " & _
                         "[Mot clef], [Famille], [IdFHier], [Graphique], [Graphique (chemin)], " & _
                         "[Prix de reference], [PVU fixe], [Code impose], [Code barre], [Code regroupement], " & _
                         "[Code substitution], [CarTech Code 1], [CarTech Qte 1], [CarTech Code 2], [CarTech Qte 2], " & _
                         "[CarTech Code 3], [CarTech Qte 3], [SupprimeCheck], [SommeilCheck], [IdHier1], [Ordre1], [IdHier2], [Ordre2], " & _
                         "[Code comptable], [Analytique1], [Analytique2], [Analytique3], [AnalytiqueRadio], " & _
                         "[Type 1], [CHeures 1], [FG 1], [Benef-PV 1], [Benef fixe 1], " & _
                         "[Type 2], [CHeures 2], [FG 2], [Benef-PV 2], [Benef fixe 2], " & _
                         "[Type 3], [CHeures 3], [FG 3], [Benef-PV 3], [Benef fixe 3], " & _
                         "[Type 4], [CHeures 4], [FG 4], [Benef-PV 4], [Benef fixe 4], " & _
                         "[Type 5], [CHeures 5], [FG 5], [Benef-PV 5], [Benef fixe 5], " & _
                         "[Type 6], [CHeures 6], [FG 6], [Benef-PV 6], [Benef fixe 6], " & _
                         "[Type 7], [CHeures 7], [FG 7], [Benef-PV 7], [Benef fixe 7], " & _
                         "[Type 8], [CHeures 8], [FG 8], [Benef-PV 8], [Benef fixe 8], " & _
                         "[Type 9], [CHeures 9], [FG 9], [Benef-PV 9], [Benef fixe 9], " & _
                         "[Type 10], [CHeures 10], [FG 10], [Benef-PV 10], [Benef fixe 10], " & _
                         "[Quantite], [Metre], [CAOKey], [CAOBin]) VALUES (" & _
                     GetIntegerForDB(sOuvrage("Type").ToString) & ", " & _
                     GetIntegerForDB(NumCode) & ", " & _
                     GetStringForDB(sOuvrage("Code").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Designation").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Complement").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Libelle Commercial").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Libelle Technique").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Unite").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("PAU").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("PRU").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("PVU").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Coef de perte").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Cadence").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("TVA").ToString) & ", " & _
                     GetDateForDB(sOuvrage("Date MAJ").ToString, TypeQuerySQL.Insert, True) & ", " & _
                     GetStringForDB(sOuvrage("Mot clef").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Famille").ToString) & ", " & _
                     GetStringForDB(sOuvrage("IdFHier").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Graphique").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Graphique (chemin)").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Prix de reference").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("PVU fixe").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Code impose").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Code barre").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Code regroupement").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Code substitution").ToString) & ", " & _
                     GetStringForDB(sOuvrage("CarTech Code 1").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CarTech Qte 1").ToString) & ", " & _
                     GetStringForDB(sOuvrage("CarTech Code 2").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CarTech Qte 2").ToString) & ", " & _
                     GetStringForDB(sOuvrage("CarTech Code 3").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CarTech Qte 3").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("SupprimeCheck").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("SommeilCheck").ToString) & ", " & _
                     GetStringForDB(sOuvrage("IdHier1").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Ordre1").ToString) & ", " & _
                     GetStringForDB(sOuvrage("IdHier2").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Ordre2").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Code comptable").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Analytique1").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Analytique2").ToString) & ", " & _
                     GetStringForDB(sOuvrage("Analytique3").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("AnalytiqueRadio").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 1").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 1").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 1").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 1").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 1").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 2").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 2").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 2").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 2").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 2").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 3").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 3").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 3").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 3").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 3").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 4").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 4").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 4").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 4").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 4").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 5").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 5").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 5").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 5").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 5").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 6").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 6").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 6").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 6").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 6").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 7").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 7").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 7").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 7").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 7").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 8").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 8").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 8").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 8").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 8").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 9").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 9").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 9").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 9").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 9").ToString) & ", " & _
                     GetIntegerForDB(sOuvrage("Type 10").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("CHeures 10").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("FG 10").ToString) & ", " & _
                     GetDoubleForDB(sOuvrage("Benef-PV 10").ToString) & ", " & _
                     GetBooleanForDB(sOuvrage("Benef fixe 10").ToString) & ", " & _
                     GetDoubleForDB(Qty) & ", " & _
                     GetStringForDB(Formule) & ", " & _
                     GetIntegerForDB(sOuvrage("CAOKey").ToString) & ", " & _
                     GetStringForDB(sOuvrage("CAOBin").ToString) & ");"
            Cmd = GetCommand(sql, Me.mConDevis)
            If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to create '" & sOuvrage("Code").ToString & "' into 'EOuv'.")

            'Ouvrage composition
            Cmd = GetCommand("SELECT * FROM [BLOuv] WHERE [Code tache]=" & GetStringForDB(sOuvrage("Code").ToString) & " ORDER BY [Num ligne];", mDefPlugin.Connexion(0))
            Dr1 = Cmd.ExecuteReader
            If Dr1.HasRows = True Then
                ' Written composition lines are renumbered 0, 1, 2… in read order rather than
                ' keeping the library's [Num ligne].
                cptr1 = 0
                Do While Dr1.Read
                    ' Each component gets an IdDetail under this work's IdDetail, found with the
                    ' same suffix probe against Etude that WriteDevis uses.
                    NewIdDetailInc = "01"
                    Cmd = GetCommand("SELECT COUNT([IdDetail]) FROM [Etude] WHERE [IdDetail]=" & GetStringForDB(IdDetail & NewIdDetailInc) & ";", Me.mConDevis)
                    Do While Cmd.ExecuteScalar > 0
                        NewIdDetailInc = GetNextValeur(NewIdDetailInc)
                        Cmd = GetCommand("SELECT COUNT([IdDetail]) FROM [Etude] WHERE [IdDetail]=" & GetStringForDB(IdDetail & NewIdDetailInc) & ";", Me.mConDevis)
                    Loop
                    NewIdDetail = IdDetail & NewIdDetailInc

                    ' A component code is tried as an article first and as a sub-work only if no
                    ' article matches; if neither exists, the whole work fails.
                    sSousArticle = GetArticle(Dr1.Item("Code sous Tache").ToString)
                    If sSousArticle IsNot Nothing Then
                        ' CreeArticle writes [Num Code] from its own GetNewNumCodeArticle call. No
                        ' EXmx row is inserted in between, so that value equals sNumCode.
                        sNumCode = CType(GetNewNumCodeArticle, String)
                        If CreeArticle(sSousArticle, sNumCode, NewIdDetail, True, "", 0) = False Then Return False
                        ' Only components whose sub-task type lies in 24000 to 24999 add their
                        ' quantity to the time. A quantity that cannot be converted is skipped
                        ' silently.
                        If GetInteger(Dr1.Item("Type sous Tache").ToString) >= 24000 AndAlso GetInteger(Dr1.Item("Type sous Tache").ToString) < 25000 Then
                            Try
                                TempsU += GetDouble(CType(Dr1.Item("Quantite"), Double))
                            Catch ex As Exception
                            End Try
                        End If
                    Else
                        sSousArticle = GetOuvrage(Dr1.Item("Code sous Tache").ToString)
                        If sSousArticle Is Nothing Then
                            Dim ex As New Exception("Work/Article '" & Dr1.Item("Code sous Tache").ToString & "' not find.")
                            Me.SendError(ex)
                            Return False
                        End If
                        ' The sub-work's own accumulated time is collected separately, then scaled
                        ' by this component's quantity.
                        Dim UTemps As Double = 0
                        sNumCode = CType(GetNewNumCode, String)
                        If CreeOuvrage(sSousArticle, sNumCode, NewIdDetail, True, "", 0, UTemps) = False Then Return False

                        Try
                            ' A component with quantity 3 whose sub-work totals 0.5 adds 1.5 to
                            ' this work's time.
                            TempsU += GetDouble(CType(Dr1.Item("Quantite"), Double)) * UTemps
                        Catch ex As Exception
                        End Try
                    End If

                    ' The composition row links the parent through [Num tache] = NumCode, and the
                    ' component through [Num sous Tache] = the number just given to its copy.
                    sql = "INSERT INTO [ELOuv] ([Type tache], [Code tache], [Num tache], [Num ligne], [Type sous Tache], [Code sous Tache], " & _
                        "[Num sous Tache], [Quantite], [Coef de perte], [Cadence], [Mode calcul], [Pres impression], [Pose]) VALUES (" & _
                                 GetIntegerForDB(Dr1.Item("Type tache").ToString) & ", " & _
                                 GetStringForDB(Dr1.Item("Code tache").ToString) & ", " & _
                                 GetIntegerForDB(NumCode) & ", " & _
                                 GetIntegerForDB(cptr1) & ", " & _
                                 GetIntegerForDB(Dr1.Item("Type sous Tache").ToString) & ", " & _
                                 GetStringForDB(Dr1.Item("Code sous Tache").ToString) & ", " & _
                                 GetStringForDB(sNumCode) & ", " & _
                                 GetDoubleForDB(Dr1.Item("Quantite").ToString) & ", " & _
                                 GetDoubleForDB(Dr1.Item("Coef de perte").ToString) & ", " & _
                                 GetDoubleForDB(Dr1.Item("Cadence").ToString) & ", " & _
                                 GetBooleanForDB(Dr1.Item("Mode calcul").ToString) & ", " & _
                                 GetIntegerForDB(Dr1.Item("Pres impression").ToString) & ", " & _
                                 GetBooleanForDB(Dr1.Item("Pose").ToString) & ");"
                    Cmd = GetCommand(sql, Me.mConDevis)
                    If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to insert composition ligne:" & Dr1.Item("Code tache").ToString _
                        & "/" & Dr1.Item("Code sous Tache").ToString & "/" & Dr1.Item("Num ligne").ToString)

                    cptr1 += 1
                Loop
            End If

            ' Sub-works stop here; only the top-level work becomes a priced Etude line.
            If IsSousOuvrage = False Then
                mLigneActual.PAU = GetDouble(sOuvrage("PAU").ToString)
                mLigneActual.PRU = GetDouble(sOuvrage("PRU").ToString)
                mLigneActual.PVU = GetDouble(sOuvrage("PVU").ToString)
                mLigneActual.Quantity = Qty
                mLigneActual.QuantityTotal = Qty
                ' The VAT code is turned into a multiplier: a rate of 20 gives 1.2.
                mLigneActual.TauxTVA = mSale.VATs.GetRate(GetInteger(sOuvrage("TVA").ToString)) / 100 + 1
                mLigneActual.TempsU = TempsU

                ' UseMetre is set only when a formula was supplied, and the tree position uses the
                ' type-1 rule of GetArboMultiDevis.
                sql = "INSERT INTO [Etude] ([Numero], [IdDetail], [Arborescence], [Type], [Code], [NumCode], [Libelle], [Unite], " & _
                      "[PAU], [PRU], [PVU], [Quantite], [UseMetre], [CodeTVA], [TauxTVA], [TempsU]) VALUES (" & _
                      GetIntegerForDB(GetNewNumero) & ", " & _
                      GetStringForDB(IdDetail) & ", " & _
                      GetStringForDB(GetArboMultiDevis(IdDetail, 1)) & ", " & _
                      GetStringForDB(sOuvrage("Type").ToString) & ", " & _
                      GetStringForDB(sOuvrage("Code").ToString) & ", " & _
                      GetStringForDB(NumCode) & ", " & _
                      GetStringForDB(sOuvrage("Designation").ToString) & ", " & _
                      GetStringForDB(sOuvrage("Unite").ToString) & ", " & _
                      GetDoubleForDB(mLigneActual.PAU) & ", " & _
                      GetDoubleForDB(mLigneActual.PRU) & ", " & _
                      GetDoubleForDB(mLigneActual.PVU) & ", " & _
                      GetDoubleForDB(mLigneActual.Quantity) & ", " & _
                      GetBooleanForDB(Formule.Length > 0) & ", " & _
                      GetIntegerForDB(sOuvrage("TVA").ToString) & ", " & _
                      GetDoubleForDB(mLigneActual.TauxTVA) & ", " & _
                      GetDoubleForDB(mLigneActual.TempsU) & ");"
                Cmd = GetCommand(sql, Me.mConDevis)
                If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to insert work ligne:" & sOuvrage("Code").ToString)
            End If
        Catch ex As Exception
            Me.SendError(ex)
            Return False
        Finally
            ' The reader is closed on every exit, including the early Return False paths inside
            ' the loop.
            If Dr1 IsNot Nothing Then
                Dr1.Close()
                Dr1.Dispose()
            End If
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Copies a library article into EXmx and, when top-level, adds its priced Etude line.
    ''' Sub-articles take the library Metre and a zero quantity.
    ''' </summary>
    Private Function CreeArticle(ByRef sArticle As DataRow, ByRef NumCode As String, ByVal IdDetail As String, ByVal IsSousArticle As Boolean, _
                                 ByVal Formule As String, ByVal Qty As Double) As Boolean
        Dim Cmd As DbCommand
        Dim sql As String
        Dim pos As Integer

        If IsSousArticle = True Then
            Formule = sArticle("Metre").ToString
            Qty = 0
        ElseIf Formule.Length > 0 Then
            ' InStr is 1-based, so Left keeps the text up to and including the first "{". The
            ' generated rows go right after it.
            pos = InStr(1, sArticle("Metre").ToString, "{", CompareMethod.Text)
            If pos > 0 Then
                Formule = Left(sArticle("Metre").ToString, pos) & Formule
                ' The search for "}" starts at the "{" position. Mid keeps from that "}" to the
                ' end, so the text originally between the braces is dropped: Metre "[X]@-1{old}"
                ' with formula F becomes "[X]@-1{F}".
                pos = InStr(pos, sArticle("Metre").ToString, "}", CompareMethod.Text)
                If pos > 0 Then
                    Formule &= Mid(sArticle("Metre").ToString, pos)
                Else
                    ' Without a closing brace, one is added with a CRLF.
                    Formule &= "}" & vbCrLf
                End If
            Else
                ' Without any brace, the formula is wrapped in the same "[Quantité]@-1{…}" form
                ' that WriteDevis uses.
                Formule = "[Quantité]@-1" & "{" & Formule & "}" & vbCrLf
            End If
        End If

        Try
            'Insert into 'EXmx
            sql = "INSERT INTO [EXmx] (" & _
                  "[Type], [Code], [Num Code], [Designation], [Complement], [Libelle Commercial], [Libelle Technique], " & _
                  "[Unite], [Prix tarif], [Remise], [PAUHF], [PAU], [FG], [PRU], [Benefice], [PVU], " & _
                  "[Coef de perte], [Cadence], [TVA], [Date MAJ], [Mot clef], [Famille], [IdFHier], [Fournisseur], " & _
                  "[Date d'effet], [Graphique], [Graphique (chemin)], " & _
                  "[Code barre], [Code regroupement], [Code substitution], " & _
                  "[CarTech Code 1], [CarTech Qte 1], [CarTech Code 2], [CarTech Qte 2], [CarTech Code 3], " & _
                  "[CarTech Qte 3], [PoseCheck], [RemiseRadio], [PVURadio], [PVUPRadio], [SupprimeCheck], " & _
                  "[SommeilCheck], [PauFrnt], [CentFrnt], [FrntRadio], [FrntCheck], " & _
                  "[Code comptable], [Analytique1], [Analytique2], [Analytique3], [AnalytiqueRadio], " & _
                  "[UCCarTech1], [UCUnite1], [UCVal1], " & _
                  "[UCCarTech2], [UCUnite2], [UCVal2], " & _
                  "[UCCarTech3], [UCUnite3], [UCVal3], " & _
                  "[UCCarTech4], [UCUnite4], [UCVal4], " & _
                  "[UCCarTech5], [UCUnite5], [UCVal5], " & _
                  "[Quantite], [Metre], [CAOKey], [CAOBin], [MtEcoTaxe]) VALUES (" & _
                  GetIntegerForDB(sArticle("Type").ToString) & ", " & _
                  GetStringForDB(sArticle("Code").ToString) & ", " & _
                  GetIntegerForDB(GetNewNumCodeArticle) & ", " & _
                  GetStringForDB(sArticle("Designation").ToString) & ", " & _
                  GetStringForDB(sArticle("Complement").ToString) & ", " & _
                  GetStringForDB(sArticle("Libelle Commercial").ToString) & ", " & _
                  GetStringForDB(sArticle("Libelle Technique").ToString) & ", " & _
                  GetStringForDB(sArticle("Unite").ToString) & ", " & _
                  GetDoubleForDB(sArticle("Prix tarif").ToString) & ", " & _
                  GetDoubleForDB(sArticle("Remise").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PAUHF").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PAU").ToString) & ", " & _
                  GetDoubleForDB(sArticle("FG").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PRU").ToString) & ", " & _
                  GetDoubleForDB(sArticle("Benefice").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PVU").ToString) & ", " & _
                  GetDoubleForDB(sArticle("Coef de perte").ToString) & ", " & _
                  GetDoubleForDB(sArticle("Cadence").ToString) & ", " & _
                  GetIntegerForDB(sArticle("TVA").ToString) & ", " & _
                  GetDateForDB(sArticle("Date MAJ").ToString, TypeQuerySQL.Insert, True) & ", " & _
                  GetStringForDB(sArticle("Mot clef").ToString) & ", " & _
                  GetStringForDB(sArticle("Famille").ToString) & ", " & _
                  GetStringForDB(sArticle("IdFHier").ToString) & ", " & _
                  GetStringForDB(sArticle("Fournisseur").ToString) & ", " & _
                  GetDateForDB(sArticle("Date d'effet").ToString, TypeQuerySQL.Insert, True) & ", " & _
                  GetStringForDB(sArticle("Graphique").ToString) & ", " & _
                  GetStringForDB(sArticle("Graphique (chemin)").ToString) & ", " & _
                  GetStringForDB(sArticle("Code barre").ToString) & ", " & _
                  GetStringForDB(sArticle("Code regroupement").ToString) & ", " & _
                  GetStringForDB(sArticle("Code substitution").ToString) & ", " & _
                  GetStringForDB(sArticle("CarTech Code 1").ToString) & ", " & _
                  GetIntegerForDB(sArticle("CarTech Qte 1").ToString) & ", " & _
                  GetStringForDB(sArticle("CarTech Code 2").ToString) & ", " & _
                  GetIntegerForDB(sArticle("CarTech Qte 2").ToString) & ", " & _
                  GetStringForDB(sArticle("CarTech Code 3").ToString) & ", " & _
                  GetIntegerForDB(sArticle("CarTech Qte 3").ToString) & ", " & _
                  GetBooleanForDB(sArticle("PoseCheck").ToString) & ", " & _
                  GetIntegerForDB(sArticle("RemiseRadio").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PVURadio").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PVUPRadio").ToString) & ", " & _
                  GetBooleanForDB(sArticle("SupprimeCheck").ToString) & ", " & _
                  GetBooleanForDB(sArticle("SommeilCheck").ToString) & ", " & _
                  GetDoubleForDB(sArticle("PauFrnt").ToString) & ", " & _
                  GetDoubleForDB(sArticle("CentFrnt").ToString) & ", " & _
                  GetIntegerForDB(sArticle("FrntRadio").ToString) & ", " & _
                  GetBooleanForDB(sArticle("FrntCheck").ToString) & ", " & _
                  GetStringForDB(sArticle("Code comptable").ToString) & ", " & _
                  GetStringForDB(sArticle("Analytique1").ToString) & ", " & _
                  GetStringForDB(sArticle("Analytique2").ToString) & ", " & _
                  GetStringForDB(sArticle("Analytique3").ToString) & ", " & _
                  GetIntegerForDB(sArticle("AnalytiqueRadio").ToString) & ", " & _
                  GetStringForDB(sArticle("UCCarTech1").ToString) & ", " & _
                  GetStringForDB(sArticle("UCUnite1").ToString) & ", " & _
                  GetDoubleForDB(sArticle("UCVal1").ToString) & ", " & _
                  GetStringForDB(sArticle("UCCarTech2").ToString) & ", " & _
                  GetStringForDB(sArticle("UCUnite2").ToString) & ", " & _
                  GetDoubleForDB(sArticle("UCVal2").ToString) & ", " & _
                  GetStringForDB(sArticle("UCCarTech3").ToString) & ", " & _
                  GetStringForDB(sArticle("UCUnite3").ToString) & ", " & _
                  GetDoubleForDB(sArticle("UCVal3").ToString) & ", " & _
                  GetStringForDB(sArticle("UCCarTech4").ToString) & ", " & _
                  GetStringForDB(sArticle("UCUnite4").ToString) & ", " & _
                  GetDoubleForDB(sArticle("UCVal4").ToString) & ", " & _
                  GetStringForDB(sArticle("UCCarTech5").ToString) & ", " & _
                  GetStringForDB(sArticle("UCUnite5").ToString) & ", " & _
                  GetDoubleForDB(sArticle("UCVal5").ToString) & ", " & _
                  GetDoubleForDB(Qty) & ", " & _
                  GetStringForDB(Formule) & ", " & _
                  GetIntegerForDB(sArticle("CAOKey").ToString) & ", " & _
                  GetStringForDB(sArticle("CAOBin").ToString) & ", " & _
                  GetDoubleForDB((sArticle("MtEcoTaxe").ToString)) & ");"
            Cmd = GetCommand(sql, Me.mConDevis)
            If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to create '" & sArticle("Code").ToString & "' into 'EXmx'.")

            ' Only a top-level article updates the current line and gets an Etude row.
            If IsSousArticle = False Then
                mLigneActual.PAU = GetDouble(sArticle("PAU").ToString)
                mLigneActual.PRU = GetDouble(sArticle("PRU").ToString)
                mLigneActual.PVU = GetDouble(sArticle("PVU").ToString)
                mLigneActual.Quantity = Qty
                mLigneActual.QuantityTotal = Qty
                mLigneActual.TauxTVA = mSale.VATs.GetRate(GetInteger(sArticle("TVA").ToString)) / 100 + 1
                ' Articles carry no time of their own, and their Etude row has no TempsU column.
                mLigneActual.TempsU = 0

                'Insert into Etude
                sql = "INSERT INTO [Etude] ([Numero], [IdDetail], [Arborescence], [Type], [Code], [NumCode], [Libelle], [Unite], [PAU], [PRU], [PVU], " & _
                      "[Quantite], [UseMetre], [CodeTVA], [TauxTVA]) VALUES (" & _
                      GetIntegerForDB(GetNewNumero) & ", " & _
                      GetStringForDB(IdDetail) & ", " & _
                      GetStringForDB(GetArboMultiDevis(IdDetail, 1)) & ", " & _
                      GetStringForDB(sArticle("Type").ToString) & ", " & _
                      GetStringForDB(sArticle("Code").ToString) & ", " & _
                      GetStringForDB(NumCode) & ", " & _
                      GetStringForDB(sArticle("Designation").ToString) & ", " & _
                      GetStringForDB(sArticle("Unite").ToString) & ", " & _
                      GetDoubleForDB(mLigneActual.PAU) & ", " & _
                      GetDoubleForDB(mLigneActual.PRU) & ", " & _
                      GetDoubleForDB(mLigneActual.PVU) & ", " & _
                      GetDoubleForDB(mLigneActual.Quantity) & ", " & _
                      GetBooleanForDB(Formule.Length > 0) & ", " & _
                      GetIntegerForDB(sArticle("TVA").ToString) & ", " & _
                      GetDoubleForDB(mLigneActual.TauxTVA) & ");"
                Cmd = GetCommand(sql, Me.mConDevis)
                If Cmd.ExecuteNonQuery = 0 Then Throw New Exception("Error to insert article ligne:" & sArticle("Code").ToString)
            End If
        Catch ex As Exception
            Me.SendError(ex)
            Return False
        End Try
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Starts from the highest Etude NumCode plus one. If the table is empty, DBNull plus one
    ''' raises, the error is swallowed and the value stays at 100. Numbers already used in EOuv are
    ''' then skipped. With an Etude maximum of 120 and EOuv already holding 121 and 122, the result
    ''' is 123.
    ''' </summary>
    Private Function GetNewNumCode() As Integer
        Dim NewNum As Integer = 100
        Dim Cmd As DbCommand = GetCommand("SELECT MAX([NumCode]) FROM [Etude];", Me.mConDevis)

        Try
            NewNum = CType(Cmd.ExecuteScalar + 1, Integer)
        Catch ex As Exception
        End Try

        Cmd = GetCommand("SELECT COUNT([Num Code]) FROM [EOuv] WHERE [Num Code]=" + CType(NewNum, String) + ";", Me.mConDevis)
        Do While Cmd.ExecuteScalar > 0
            NewNum += 1
            Cmd = GetCommand("SELECT COUNT([Num Code]) FROM [EOuv] WHERE [Num Code]=" + CType(NewNum, String) + ";", Me.mConDevis)
        Loop

        Return NewNum
    End Function
    ''' <summary>
    ''' Highest EXmx [Num Code] plus one, or 100 on an empty table or any error; existing EXmx
    ''' numbers are not probed beyond the maximum.
    ''' </summary>
    Private Function GetNewNumCodeArticle() As Integer
        Dim NewNum As Integer = 100
        Dim Cmd As DbCommand = GetCommand("SELECT MAX([Num Code]) FROM [EXmx];", Me.mConDevis)
        Try
            NewNum = CType(Cmd.ExecuteScalar + 1, Integer)
        Catch ex As Exception

        End Try
        Return NewNum
    End Function
    ''' <summary>
    ''' Next Etude [Numero]: maximum plus one, or 100 when the table is empty or the query fails.
    ''' </summary>
    Private Function GetNewNumero() As Integer
        Dim NewNum As Integer = 100
        Dim Cmd As DbCommand = GetCommand("SELECT MAX([Numero]) FROM [Etude];", Me.mConDevis)
        Try
            NewNum = CType(Cmd.ExecuteScalar + 1, Integer)
        Catch ex As Exception

        End Try
        Return NewNum
    End Function
    ''' <summary>
    ''' The value is computed from IdDetail length. For types 0 and 2: length 2 gives 0, length 4
    ''' gives 4114, and longer IDs add 4096 per extra two characters (length 6 gives 8210, length 8
    ''' gives 12306). Type 2 then adds 50, even at length 2. Type 1 adds a further 18 beyond length
    ''' 4, so length 6 gives 8228. Any other type returns 0.
    ''' </summary>
    Private Function GetArboMultiDevis(ByVal IdDetail As String, ByVal TypeMat As Byte) As Integer
        Dim Arbo As Integer
        If TypeMat = 0 Or TypeMat = 2 Then
            If IdDetail.Length = 2 Then
                Arbo = 0
            ElseIf IdDetail.Length = 4 Then
                Arbo = 4114
            Else
                ' The division is floating-point, so an odd length gives half a step before
                ' rounding: length 5 gives 2048 + 4114 = 6162.
                Arbo = CType(((IdDetail.Length / 2) - 2) * 4096 + 4114, Integer)
            End If
            If TypeMat = 2 Then Arbo += 50
        ElseIf TypeMat = 1 Then
            If IdDetail.Length = 2 Then
                Arbo = 0
            ElseIf IdDetail.Length = 4 Then
                Arbo = 4114
            Else
                Arbo = CType(((IdDetail.Length / 2) - 2) * 4096 + 4114 + ((1 + 1) * 9), Integer)
            End If
        End If
        Return Arbo
    End Function

    ''' <summary>
    ''' Returns the first BOuv row with this code from the library connection, or Nothing when none
    ''' matches.
    ''' </summary>
    Private Function GetOuvrage(ByVal Code As String) As DataRow
        Dim dt As New DataTable("BOuv", "BOuv")
        Dim Adp As DbDataAdapter = GetAdapter("SELECT * FROM [BOuv] WHERE [Code]=" + GetStringForDB(Code) + ";", Me.mDefPlugin.Connexion(0))
        Adp.Fill(dt)

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same lookup against BXmx, so a code is recognised as an article only if it exists in that
    ''' table.
    ''' </summary>
    Private Function GetArticle(ByVal Code As String) As DataRow
        Dim dt As New DataTable("BXmx", "BXmx")
        Dim Adp As DbDataAdapter = GetAdapter("SELECT * FROM [BXmx] WHERE [Code]=" + GetStringForDB(Code) + ";", Me.mDefPlugin.Connexion(0))
        Adp.Fill(dt)

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Opens the Jet 4.0 database at the same path CreeDevis copies the template to, and replaces
    ''' any connection already held in the field.
    ''' </summary>
    Private Sub SetConnexionDevis()
        Me.mConDevis = New OleDb.OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source='" & _
                                                 mDefPlugin.FileName & "\Firm1\Devis\" & CodeDevis & ".mdb';")
        Me.mConDevis.Open()
    End Sub
#End Region
#Region "Erreur"
    ''' <summary>
    ''' Forwards the error to the sale object once Initialize has set it, and always shows a modal
    ''' message box. Every reported error therefore pauses the run until the user dismisses it.
    ''' </summary>
    Friend Sub SendError(ByVal Ex As Exception)
        If mSale IsNot Nothing Then mSale.SendError(Ex)
        MsgBox(Ex.Message, MsgBoxStyle.Exclamation)
    End Sub
#End Region
End Class
