' Builds a new database file from a template by copying the hierarchy of a sale's estimated items
' out of a source database reached through DefinePlugin. The constructor opens that source
' connection, Initialize stores the sale and the choices made in a dialog, and Generate then
' copies the template, opens the copy as mConnexion and walks the estimate keys in order,
' inserting one HIERARCHIE row per kept item with its linked fee, memo, text, tranche, quantity
' and price rows. Every Copy helper reads from the plugin's first connection and writes to the
' destination. New Ids come from GetNewId and GetExistId, which both query mConnexion. Initialize
' must return True before Generate runs, and errors end in SendError instead of propagating to the
' caller.
Imports ObvaNex.Library

''' <summary>
''' Plugs into the host through the gn_Generate overrides, so the host drives the order:
''' construction, Initialize, Generate, then Dispose.
''' </summary>
Public Class MultidocGenerator
    Inherits ObvaNex.SaleEstimates.gn_Generate

    ''' <summary>
    ''' Set only by Initialize. Generate reads its generalities and EstimatedSpecifications, and
    ''' SendError forwards errors to it once it is set.
    ''' </summary>
    Friend mSale As ObvaNex.SaleEstimates.SaleEstimates_Class = Nothing

    ''' <summary>
    ''' Path of the template file that Generate copies; filled from the dialog in Initialize.
    ''' </summary>
    Private mTemplate As String = ""
    ''' <summary>
    ''' Generate joins this folder and mName as folder\name, both for the file copy and for the Data
    ''' Source of the destination connection.
    ''' </summary>
    Private mOutputFolder As String = ""
    Private mName As String = ""
    ''' <summary>
    ''' When True, folder items get no row of their own and their children are attached to the
    ''' folder's parent.
    ''' </summary>
    Private mSuppressFolders As Boolean = False
    ''' <summary>
    ''' When True, only keys found in Selections are written; the others are skipped and re-parented
    ''' the same way as suppressed folders.
    ''' </summary>
    Private mSelectionOnly As Boolean = False
    ''' <summary>
    ''' Index 0 of its Connexion holds the source connection; every lookup of existing rows and
    ''' every row copy reads through it.
    ''' </summary>
    Public mDefPlugin As DefinePlugin

    ''' <summary>
    ''' Destination connection opened by Generate on the copied file. GetNewId, GetExistId and the
    ''' default lookups all run on it, so they only work while Generate has it open.
    ''' </summary>
    Private mConnexion As OleDb.OleDbConnection = Nothing

    ''' <summary>
    ''' The check after SetConnexion turns a missing or unopened source connection into an
    ''' exception. SendError then shows it; mSale is still Nothing here, so only the message box
    ''' appears.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            mDefPlugin = New DefinePlugin
            mDefPlugin.SetConnexion()
            If mDefPlugin.Connexion(0) Is Nothing OrElse mDefPlugin.Connexion(0).State <> ConnectionState.Open Then
                Throw New System.Exception("The plugin is not configured correctly.")
            End If
        Catch ex As Exception
            SendError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Releases the destination connection if this instance still holds one, closing it first when
    ''' open, and then lets the base class release its own resources.
    ''' </summary>
    Public Overrides Sub Dispose()
        mDefPlugin = Nothing
        mSale = Nothing

        If Not (mConnexion Is Nothing) Then
            If mConnexion.State = ConnectionState.Open Then
                mConnexion.Close()
            End If
            mConnexion.Dispose()
            mConnexion = Nothing
        End If

        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' The name of the plugin
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Multidoc"
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty array, whatever Before holds.
    ''' </summary>
    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim ListOfParam As New List(Of String)

        Return ListOfParam.ToArray
    End Function

    ''' <summary>
    ''' Leaves the tree node unchanged.
    ''' </summary>
    Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)

    End Sub

    ''' <summary>
    ''' Function used to set parameters for the generation engin
    ''' </summary>
    ''' <returns>Return True if parameters are set</returns>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        ' Without a plugin definition the generation is refused; otherwise the dialog is shown
        ' with this instance as its owner.
        If Not (mDefPlugin Is Nothing) Then
            ' DirectCast requires Sale to be a SaleEstimates_Class; any other type throws
            ' InvalidCastException out of Initialize.
            mSale = DirectCast(Sale, SaleEstimates.SaleEstimates_Class)

            Using Parameter As New frmGenerate(Me)
                ' Any result other than OK cancels; the template, folder, name and option fields
                ' keep their earlier values.
                If (Parameter.ShowDialog <> System.Windows.Forms.DialogResult.OK) Then
                    Parameter.Close()
                    Parameter.Dispose()
                    Return False
                Else
                    ' The dialog values are copied into fields while the form still exists,
                    ' because the Using block disposes it before Generate runs.
                    mTemplate = Parameter.txtTemplate.Text
                    mOutputFolder = Parameter.txtOutputFolder.Text
                    mName = Parameter.txtName.Text
                    mSuppressFolders = Parameter.chkSuppressFolders.Checked
                    mSelectionOnly = Parameter.chkSelectionOnly.Checked

                    Parameter.Close()

                    Return True
                End If
            End Using
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Generate the Multidoc database from the estimate
    ''' </summary>
    Public Overrides Sub Generate()
        ' Any exception below reaches the Catch, which closes the destination and reports the
        ' error. Rows already written stay in the copied file, and the file itself is not removed.
        Try

            ' copy the database template
            System.IO.File.Copy(mTemplate, mOutputFolder & "\" & mName)

            ' open the database
            mConnexion = New OleDb.OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source='" & mOutputFolder & "\" & mName & "';")
            ' The Jet OLE DB provider opens the file just copied from the template. File.Copy
            ' without overwrite throws when that file already exists, so a second run with the
            ' same folder and name ends in the Catch before this point.
            mConnexion.Open()


            Dim sSQL As String
            Dim sCommand As Data.Common.DbCommand
            ' set the header
            sSQL = "UPDATE [HIERARCHIE] SET [Libelle]=" & SQL.GetStringForDB(mSale.Generalities.Address.Name & " (ArchiTECH.PC)") & ", [Date_Modification]=" & SQL.GetDateForDB(Now, TypeQuerySQL.Access) & " WHERE [Numero]=-1;"
            sCommand = GetCommand(sSQL, mConnexion)
            sCommand.ExecuteNonQuery()

            ' Verification de la corbeille
            sSQL = "SELECT COUNT([Id]) FROM [HIERARCHIE] WHERE [Corbeille]=-1;"
            ' Counts rows whose Corbeille is -1 in the destination.
            sCommand = GetCommand(sSQL, mConnexion)
            ' With no such row, one is added. Id 3 is used when free; otherwise MAX(Id)+1, so with
            ' Ids 1 to 10 present it gets 11. Its IdPere is 2, the same Id that LevelID(0) gives
            ' top-level items below.
            If sCommand.ExecuteScalar() = 0 Then
                Dim id As Integer = 3
                If GetExistId("HIERARCHIE", id) Then
                    id = GetNewId("HIERARCHIE")
                End If
                sSQL = "INSERT INTO [HIERARCHIE] ([Id], [Numero], [Libelle], [Type], [Compris_45_1], [Inclus_Descro], [Inclus_Quant], [Print_Libelle], [Print_Numero], [Print_Reference], [Print_Prefixe], [Print_Suffixe], [Print_Colonne], [Corbeille], [IdPere], [ImprimerLot], [PlanningLot]) VALUES (" & id & ", 999, 'Corbeille', 0, 0, 0, 0, 0, 0, 0, -1, 0, -1, -1, 2, 0, 0)"
                sCommand = GetCommand(sSQL, mConnexion)
                sCommand.ExecuteNonQuery()
            End If

            ' LevelPos(n) holds the last Numero given at depth n and LevelID(n) the Id of the last
            ' row written at depth n, so a row at depth n takes LevelID(n-1) as its IdPere.
            ' LevelID(0)=2 makes top-level items children of row 2. Both arrays span indices 0 to
            ' 256. LastLevel starts at -1 so the first written item restarts numbering.
            Dim LastLevel As Integer = -1, LevelPos(256) As Integer, LevelID(256) As Integer
            LevelPos(0) = 2
            LevelID(0) = 2
            ' Keys are handled in the order returned. Parent linking relies on that order, because
            ' a row's parent is whichever row was written last one level up.
            Dim Keys() As String = mSale.EstimatedSpecifications.Keys
            Dim rHierarchie As Data.Common.DbDataReader
            Dim bIsFolder As Boolean = False
            For Loop1 As Integer = 0 To Keys.Length - 1
                ' Option: only selected items
                If (mSelectionOnly AndAlso Not (mSale.EstimatedSpecifications.Selections.ContainsKey(Keys(Loop1)))) Then
                    ' Copying LevelID(code) into LevelID(code+1) makes this item's children, one
                    ' level deeper, use the skipped item's own parent. Skipping an item at code 1
                    ' sets LevelID(2)=LevelID(1), so its code-2 children (depth 3) get IdPere
                    ' LevelID(2), their grandparent. LastLevel and LevelPos stay as they were.
                    LevelID(Library.Generals.GetLevelCode(Keys(Loop1), mSale.EstimatedSpecifications.CodeDelimitation) + 1) = LevelID(Library.Generals.GetLevelCode(Keys(Loop1), mSale.EstimatedSpecifications.CodeDelimitation))
                    Continue For
                End If

                ' Total item
                bIsFolder = Library.Generals.IsFolder(Keys, Keys(Loop1), mSale.EstimatedSpecifications.CodeDelimitation)
                If (bIsFolder) AndAlso (mSuppressFolders) Then
                    ' Same re-parenting as for unselected items, so a suppressed folder's children
                    ' move up under its parent.
                    LevelID(Library.Generals.GetLevelCode(Keys(Loop1), mSale.EstimatedSpecifications.CodeDelimitation) + 1) = LevelID(Library.Generals.GetLevelCode(Keys(Loop1), mSale.EstimatedSpecifications.CodeDelimitation))
                    Continue For
                End If

                ' Depth is the level code plus one; depth 0 stays reserved for the root Id held in
                ' LevelID(0).
                Dim HiearchieLevel As Integer = Library.Generals.GetLevelCode(Keys(Loop1), mSale.EstimatedSpecifications.CodeDelimitation) + 1
                Dim CurrentQuantite As Double = mSale.EstimatedSpecifications.GetDoubleValue(Keys(Loop1), "Quantity_Total")
                ' Reference has to hold a source HIERARCHIE Id: it is matched against [Id] below
                ' and later passed through CInt.
                Dim CurrentReference As String = mSale.EstimatedSpecifications.GetStringValue(Keys(Loop1), "Reference")
                ' The Id is reserved and stored in LevelID before it is known whether a row gets
                ' written, so later children point to it. An item that is neither found nor a
                ' folder stops the run anyway.
                Dim CurrentId As Integer = GetNewId("HIERARCHIE")
                LevelID(HiearchieLevel) = CurrentId

                ' Set the position
                If HiearchieLevel > LastLevel Then
                    LevelPos(HiearchieLevel) = 1
                Else
                    LevelPos(HiearchieLevel) += 1
                End If

                ' Look for element
                sSQL = "SELECT * FROM [HIERARCHIE] WHERE [Id]=" & SQL.GetIntegerForDB(CurrentReference) & ";"
                ' The source row is read through the plugin connection, not the destination.
                sCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
                rHierarchie = sCommand.ExecuteReader
                ' When found, the row is rebuilt in the destination with the new Id, the computed
                ' Numero, the current date and the parent from LevelID, with Corbeille forced to
                ' false. The other fields are taken from the source row as read.
                If rHierarchie.HasRows AndAlso rHierarchie.Read Then
                    sSQL = "INSERT INTO [HIERARCHIE] ([Id], [Numero], [Libelle], [Reference], [Date_Modification], [Type], [Compris_45_1], [Inclus_Descro], [Inclus_Quant], [Print_Libelle], [Print_Numero], [Print_Reference], [Print_Prefixe], [Print_Suffixe], [Print_Colonne], [Corbeille], [IdHonoraires], [IdMemo], [IdPrefixe], [IdSuffixe], [IdDescriptif], [IdPere], [ImprimerLot], [PlanningLot], [IndiquerQteU45_1]) VALUES (" & SQL.GetIntegerForDB(CurrentId) & ", " & SQL.GetIntegerForDB(LevelPos(HiearchieLevel)) & ", " & SQL.GetStringForDB(rHierarchie("Libelle").ToString) & ", " & SQL.GetStringForDB(rHierarchie("Reference").ToString) & ", " & Library.SQL.GetDateForDB(Now, TypeQuerySQL.Access) & ", " & SQL.GetIntegerForDB(rHierarchie("Type").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Compris_45_1").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Inclus_Descro").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Inclus_Quant").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Print_Libelle").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Print_Numero").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Print_Reference").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Print_Prefixe").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Print_Suffixe").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("Print_Colonne").ToString) & ", " & SQL.GetBooleanForDB(False) & ", " & SQL.GetIntegerForDB(rHierarchie("IdHonoraires").ToString, True) & ", " & SQL.GetIntegerForDB(rHierarchie("IdMemo").ToString, True) & ", " & SQL.GetIntegerForDB(rHierarchie("IdPrefixe").ToString, True) & ", " & SQL.GetIntegerForDB(rHierarchie("IdSuffixe").ToString, True) & ", " & SQL.GetIntegerForDB(rHierarchie("IdDescriptif").ToString, True) & ", " & SQL.GetIntegerForDB(LevelID(HiearchieLevel - 1)) & ", " & SQL.GetBooleanForDB(rHierarchie("ImprimerLot").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("PlanningLot").ToString) & ", " & SQL.GetBooleanForDB(rHierarchie("IndiquerQteU45_1").ToString) & ");"
                    sCommand = GetCommand(sSQL, mConnexion)
                    sCommand.ExecuteNonQuery()

                    ' Copy the formule
                    If (rHierarchie("IdHonoraires").ToString.Length > 0) Then
                        Dim iHonoraires As Integer = CInt(rHierarchie("IdHonoraires").ToString)
                        Dim iNewIdHonoraires As Integer = iHonoraires
                        CopyRowNewId(True, mConnexion, "HONORAIRES", "Id", iHonoraires, iNewIdHonoraires)
                        If (iHonoraires <> iNewIdHonoraires) Then
                            sSQL = "UPDATE [HIERARCHIE] SET [IdHonoraires]=" & SQL.GetIntegerForDB(iNewIdHonoraires) & " WHERE [Id]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                            Using uCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
                                uCommand.ExecuteNonQuery()
                            End Using
                        End If
                    End If

                    ' On copie le memo
                    CopyHIERARCHIEParam(CurrentId, rHierarchie, "IdMemo", "MEMOS")

                    ' Copy the prefix
                    CopyHIERARCHIEParam(CurrentId, rHierarchie, "IdPrefixe", "PREFIXE")

                    ' Copy the suffix
                    CopyHIERARCHIEParam(CurrentId, rHierarchie, "IdSuffixe", "SUFFIXE")

                    ' Copy the Descriptif
                    CopyHIERARCHIEParam(CurrentId, rHierarchie, "IdDescriptif", "DESCRIPTIF")

                    ' set the quantity
                    sSQL = "SELECT * FROM [TRANCHE] WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentReference) & ";"
                    Dim rTranche As Data.Common.DbDataReader
                    ' Tranche rows are looked up by the source Id; only the first row read drives
                    ' the work below.
                    sCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
                    rTranche = sCommand.ExecuteReader
                    ' Without a source tranche the item gets no tranche, quantity or prices. With
                    ' one, the copy keeps IdHierarchie equal to CurrentId, because CreateANewId is
                    ' False, and it throws if the destination already has a tranche for that Id.
                    If rTranche.HasRows AndAlso rTranche.Read Then
                        ' Copy the tranche
                        CopyRowNewId(False, mConnexion, "TRANCHE", "IdHierarchie", CInt(CurrentReference), CurrentId)

                        ' A linked quantity row is copied, its quantity is replaced by the
                        ' estimate's, missing fields get defaults, and its prices follow.
                        If (rTranche("IdQuantitatif").ToString.Length > 0) Then
                            ' Copy the Quantitatif
                            Dim iQuantitatif As Integer = CInt(rTranche("IdQuantitatif").ToString)
                            Dim iNewIdQuantitatif As Integer = iQuantitatif
                            CopyRowNewId(True, mConnexion, "QUANTITATIF", "Id", iQuantitatif, iNewIdQuantitatif)
                            If (iQuantitatif <> iNewIdQuantitatif) Then
                                sSQL = "UPDATE [TRANCHE] SET [IdQuantitatif]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & " WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                                Using uCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
                                    uCommand.ExecuteNonQuery()
                                End Using
                            End If

                            ' set the quantity
                            sSQL = "UPDATE [QUANTITATIF] SET [Quantite]=" & SQL.GetDoubleForDB(CurrentQuantite) & ", [Metre]=" & SQL.GetStringForDB(CurrentQuantite.ToString & "|1|0|0||" & CurrentQuantite.ToString & "|") & " WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            ' Metre example: quantity 4 gives "4|1|0|0||4|". The number in Metre
                            ' comes from ToString in the current culture, while Quantite goes
                            ' through GetDoubleForDB.
                            sCommand = GetCommand(sSQL, mConnexion)
                            sCommand.ExecuteNonQuery()

                            ' set Coef if not present
                            sSQL = "SELECT [Coef] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            ' Each check from here reads one column of the copied quantity row
                            ' and, when it is DBNull, writes the same default that the insert for
                            ' a new quantity uses. Both paths thus leave these columns filled.
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [Coef]=1 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set TVA if not present
                            sSQL = "SELECT [IdTVA] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            ' The VAT default is the destination TVA row flagged Defaut;
                            ' GetIdTVADefault yields 0 when none can be read.
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [IdTVA]=" & GetIdTVADefault() & " WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Unite if not present
                            sSQL = "SELECT [IdUnite] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            ' The unit default comes from the destination UNITE table in the same
                            ' way as VAT, 0 when none can be read.
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [IdUnite]=" & GetIdUniteDefault() & " WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Type duration if not present
                            sSQL = "SELECT [TypeDuree] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [TypeDuree]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Duration if not present
                            sSQL = "SELECT [DureeGlobale] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            ' For DureeGlobale and DureeUnitaire, both DBNull and an empty string
                            ' are replaced by the text '0'. The other checks only react to DBNull.
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [DureeGlobale]='0' WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            ElseIf (sCommand.ExecuteScalar.ToString.Length = 0) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [DureeGlobale]='0' WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Duration if not present
                            sSQL = "SELECT [DureeUnitaire] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [DureeUnitaire]='0' WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            ElseIf (sCommand.ExecuteScalar.ToString.Length = 0) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [DureeUnitaire]='0' WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Task type if not present
                            sSQL = "SELECT [TypeTache] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [TypeTache]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Duration type not present
                            sSQL = "SELECT [TypeDureeTache] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [TypeDureeTache]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Task milestone if not present
                            sSQL = "SELECT [Tache_Jalon] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [Tache_Jalon]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Task asap if not present
                            sSQL = "SELECT [Tache_AuPlusTot] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [Tache_AuPlusTot]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Task estimated if not present
                            sSQL = "SELECT [Tache_Estimee] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [Tache_Estimee]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' set Task priority if not present
                            sSQL = "SELECT [PrioriteTache] FROM [QUANTITATIF] WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                            sCommand = GetCommand(sSQL, mConnexion)
                            If (sCommand.ExecuteScalar Is DBNull.Value) Then
                                sSQL = "UPDATE [QUANTITATIF] SET [PrioriteTache]=0 WHERE [Id]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If

                            ' Copy prix
                            CopyRowPrix(mConnexion, "IdQuantitatif", iQuantitatif, iNewIdQuantitatif)
                        Else
                            ' When the source tranche has no quantity, a new row is built with the
                            ' estimate's quantity, Coef 1, default VAT and unit, the same Metre
                            ' text and zeros, and then linked to the copied tranche. No prices are
                            ' copied on this path.
                            Dim iNewIdQuantitatif As Integer = GetNewId("QUANTITATIF")
                            ' create quantitatif
                            sSQL = "INSERT INTO [QUANTITATIF] ([Id], [Quantite], [Coef], [IdTVA], [IdUnite], [Metre], [TypeDuree], [DureeGlobale], [DureeUnitaire], [TypeTache], [TypeDureeTache], [Tache_Jalon], [Tache_AuPlusTot], [Tache_Estimee], [PrioriteTache]) VALUES (" & SQL.GetIntegerForDB(iNewIdQuantitatif) & ", " & SQL.GetDoubleForDB(CurrentQuantite) & ", 1, " & GetIdTVADefault() & ", " & GetIdUniteDefault() & ", " & "'" & CurrentQuantite.ToString & "|1|0|0||" & CurrentQuantite.ToString & "|'" & ", 0, '0', '0', 0, 0, 0, 0, 0, 0);"
                            sCommand = GetCommand(sSQL, mConnexion)
                            sCommand.ExecuteNonQuery()

                            ' update relation tranche
                            sSQL = "UPDATE [TRANCHE] SET [IdQuantitatif]=" & SQL.GetIntegerForDB(iNewIdQuantitatif) & " WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                            Using uCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
                                uCommand.ExecuteNonQuery()
                            End Using
                        End If

                        ' Copy the Titre
                        CopyRowSameId(mConnexion, "TITRE_TRANCHE", "Id", CInt(rTranche("IdTitre_Tranche").ToString))

                        ' Create and linked the Informations
                        If (rTranche("IdDescriptif").ToString.Length > 0) Then
                            Dim iDescriptif As Integer = CInt(rTranche("IdDescriptif").ToString)
                            sSQL = "SELECT COUNT([Id]) FROM [DESCRIPTIF] WHERE [Id]=" & SQL.GetIntegerForDB(iDescriptif) & ";"
                            sCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
                            ' The descriptive row is copied only if the source has it, with a new
                            ' Id when its Id is taken. A reference to a row missing from the
                            ' source is set to null in the destination tranche.
                            If sCommand.ExecuteScalar > 0 Then
                                Dim iNewIdDescriptif As Integer = iDescriptif
                                CopyRowNewId(True, mConnexion, "DESCRIPTIF", "Id", iDescriptif, iNewIdDescriptif)
                                If (iDescriptif <> iNewIdDescriptif) Then
                                    sSQL = "UPDATE [TRANCHE] SET [IdDescriptif]=" & SQL.GetIntegerForDB(iNewIdDescriptif) & " WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                                    Using uCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
                                        uCommand.ExecuteNonQuery()
                                    End Using
                                End If
                            Else
                                sSQL = "UPDATE [TRANCHE] SET [IdDescriptif]=null WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If
                        End If

                        ' Create and linked the localisation
                        If (rTranche("IdLocalisation").ToString.Length > 0) Then
                            Dim iLocalisation As Integer = CInt(rTranche("IdLocalisation").ToString)
                            sSQL = "SELECT COUNT([Id]) FROM [LOCALISATION] WHERE [Id]=" & SQL.GetIntegerForDB(iLocalisation) & ";"
                            sCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
                            ' Localisation follows the same rule as the descriptive row: copy if
                            ' present in the source, otherwise null the reference.
                            If sCommand.ExecuteScalar > 0 Then
                                Dim iNewIdLocalisation As Integer = iLocalisation
                                CopyRowNewId(True, mConnexion, "LOCALISATION", "Id", iLocalisation, iNewIdLocalisation)
                                If (iLocalisation <> iNewIdLocalisation) Then
                                    sSQL = "UPDATE [TRANCHE] SET [IdLocalisation]=" & SQL.GetIntegerForDB(iNewIdLocalisation) & " WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                                    Using uCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
                                        uCommand.ExecuteNonQuery()
                                    End Using
                                End If
                            Else
                                sSQL = "UPDATE [TRANCHE] SET [IdLocalisation]=null WHERE [IdHierarchie]=" & SQL.GetIntegerForDB(CurrentId) & ";"
                                sCommand = GetCommand(sSQL, mConnexion)
                                sCommand.ExecuteNonQuery()
                            End If
                        End If
                    End If
                    ' The readers are closed only after every field has been read, since
                    ' CopyHIERARCHIEParam and the tranche code read from them while other commands
                    ' run.
                    rTranche.Close()
                    rHierarchie.Close()
                Else
                    ' When the source lookup finds nothing, the reader is closed first. A folder
                    ' becomes a new row titled from the estimate, with NULL fee, memo, prefix,
                    ' suffix and descriptive links. Any other item stops the whole run with an
                    ' exception naming its reference and key.
                    rHierarchie.Close()
                    If (bIsFolder) Then
                        ' create a folder
                        sSQL = "INSERT INTO [HIERARCHIE] ([Id], [Numero], [Libelle], [Date_Modification], [Type], [Compris_45_1], [Inclus_Descro], [Inclus_Quant], [Print_Libelle], [Print_Numero], [Print_Reference], [Print_Prefixe], [Print_Suffixe], [Print_Colonne], [Corbeille], [IdHonoraires], [IdMemo], [IdPrefixe], [IdSuffixe], [IdDescriptif], [IdPere], [ImprimerLot], [PlanningLot], [IndiquerQteU45_1]) VALUES (" & SQL.GetIntegerForDB(CurrentId) & ", " & SQL.GetIntegerForDB(LevelPos(HiearchieLevel)) & ", " & SQL.GetStringForDB(mSale.EstimatedSpecifications.GetStringValue(Keys(Loop1), "Title")) & ", " & Library.SQL.GetDateForDB(Now, TypeQuerySQL.Access) & ", " & SQL.GetIntegerForDB(0) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(False) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(False) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(False) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(False) & ", " & "NULL, NULL, NULL, NULL, NULL, " & SQL.GetIntegerForDB(LevelID(HiearchieLevel - 1)) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(True) & ", " & SQL.GetBooleanForDB(False) & ");"
                        sCommand = GetCommand(sSQL, mConnexion)
                        sCommand.ExecuteNonQuery()
                    Else
                        Throw New System.Exception("L'ouvrage '" & CurrentReference & "'(" & Keys(Loop1) & ") n'a pas été retrouvé dans Multidoc.")
                    End If
                End If
                ' LastLevel only advances for written rows, so skipped items never affect the
                ' numbering of later ones.
                LastLevel = HiearchieLevel
            Next

            ' close and clean
            mConnexion.Close()
            ' The connection is disposed but the field keeps its reference; Dispose checks its
            ' state before closing it again.
            mConnexion.Dispose()

        Catch ex As Exception
            ' close and clean
            If Not (mConnexion Is Nothing) Then
                ' Closes and disposes the destination whether or not Open had succeeded; SendError
                ' then reports the original exception.
                mConnexion.Close()
                mConnexion.Dispose()
            End If
            SendError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Copies the memo with Id IdMemo from the source into the destination. If its Id changes, the
    ''' IdMemo of the FromTable row whose FromIdColumn equals FromId is repointed. If the source has
    ''' no such memo, that reference is set to null.
    ''' </summary>
    Private Sub CopyMemo(ByVal sConnectionDest As OleDb.OleDbConnection, ByVal IdMemo As String, ByVal FromTable As String, ByVal FromIdColumn As String, ByVal FromId As Integer)
        ' Callers pass an Integer that VB converts to text here. An empty value means there is no
        ' memo and nothing is done.
        If (IdMemo.Length = 0) Then Exit Sub

        ' verify is the memo is present is the destination
        Using sCommand As Data.Common.DbCommand = GetCommand("SELECT COUNT([Id]) FROM [MEMOS] WHERE [Id]=" & ObvaNex.Library.SQL.GetIntegerForDB(CInt(IdMemo)) & ";", mDefPlugin.Connexion(0))
            ' The memo's existence is checked in the source, so a row referring to a memo absent
            ' there ends with a null reference instead of an exception from CopyRowNewId.
            If sCommand.ExecuteScalar > 0 Then
                Dim iNewIdMemo As Integer = CInt(IdMemo)
                ' Passing the same variable as Id and NewId starts from the original Id;
                ' CopyRowNewId changes it only if that Id is already taken in the destination.
                CopyRowNewId(True, sConnectionDest, "MEMOS", "Id", iNewIdMemo, iNewIdMemo)
                If (CInt(IdMemo) <> iNewIdMemo) Then
                    Using uCommand As Data.Common.DbCommand = GetCommand("UPDATE [" & FromTable & "] SET [IdMemo]=" & SQL.GetIntegerForDB(iNewIdMemo) & " WHERE [" & FromIdColumn & "]=" & SQL.GetIntegerForDB(FromId) & ";", mConnexion)
                        uCommand.ExecuteNonQuery()
                    End Using
                End If
            Else
                Using uCommand As Data.Common.DbCommand = GetCommand("UPDATE [" & FromTable & "] SET [IdMemo]=null WHERE [" & FromIdColumn & "]=" & SQL.GetIntegerForDB(FromId), sConnectionDest)
                    uCommand.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Copies the row of Table that Column of the source HIERARCHIE row points to and repoints the
    ''' HIERARCHIE row Id. Example: IdMemo 12 in the source, with MEMOS Id 12 already present and
    ''' MAX(Id) 40 in the destination, is copied as 41, and the new row is updated to 41.
    ''' </summary>
    Private Sub CopyHIERARCHIEParam(ByVal Id As Integer, ByRef rHiearchi As Data.Common.DbDataReader, ByVal Column As String, ByVal Table As String)
        ' An empty or null column copies nothing and leaves the inserted row's value as written.
        If (rHiearchi(Column).ToString.Length > 0) Then
            Dim iId As Integer = CInt(rHiearchi(Column).ToString)
            Dim iNewId As Integer = iId
            CopyRowNewId(True, mConnexion, Table, "Id", iId, iNewId)
            If (iId <> iNewId) Then
                Using uCommand As Data.Common.DbCommand = GetCommand("UPDATE [HIERARCHIE] SET [" & Column & "]=" & SQL.GetIntegerForDB(iNewId) & " WHERE [Id]=" & SQL.GetIntegerForDB(Id) & ";", mConnexion)
                    uCommand.ExecuteNonQuery()
                End Using
            End If
        End If
    End Sub


    ''' <summary>
    ''' Copies the rows of TableName whose IdColumns equals Id from the source into sConnectionDest,
    ''' keeping that Id. Once a row with that Id exists in the destination, later source rows are
    ''' skipped, so repeated calls for the same title insert nothing more.
    ''' </summary>
    Private Sub CopyRowSameId(ByVal sConnectionDest As OleDb.OleDbConnection, ByVal TableName As String, ByVal IdColumns As String, ByVal Id As Integer)
        Dim sSQL As String = "SELECT * FROM [" & TableName & "] WHERE [" & IdColumns & "]=" & Id & ";"
        ' The source rows are read through the plugin connection.
        Using sCommand As Data.Common.DbCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
            Using sReader As Data.Common.DbDataReader = sCommand.ExecuteReader
                Dim iMemo As Integer = -1
                Dim lDestination As New List(Of String)
                ' The destination reader is used only for column names, which it exposes even on
                ' an empty table. Source columns missing from the destination are left out of the
                ' insert.
                Using uCommand As Data.Common.DbCommand = GetCommand("SELECT TOP 1 * FROM [" & TableName & "];", sConnectionDest)
                    Using dbReader As Data.Common.DbDataReader = uCommand.ExecuteReader
                        For Loop1 As Integer = 0 To dbReader.FieldCount - 1
                            lDestination.Add(dbReader.GetName(Loop1))
                        Next
                    End Using
                End Using
                If sReader.HasRows Then
                    Do While (sReader.Read)
                        ' The existence check runs per source row against the destination, so each
                        ' insert affects the next check.
                        If Not (GetExistId(TableName, IdColumns, Id)) Then
                            Dim lColumns As New List(Of String), lValues As New List(Of String)
                            For Loop1 As Integer = 0 To sReader.FieldCount - 1
                                If (lDestination.Contains(sReader.GetName(Loop1))) Then
                                    lColumns.Add(sReader.GetName(Loop1))
                                    ' Each value is formatted by the column's data type so the SQL
                                    ' text matches Access syntax; unknown types are written as
                                    ' strings.
                                    Select Case (SQL.DataTypeToColumnTypeDefinition(sReader.GetFieldType(Loop1)))
                                        Case ColumnTypeDefinition.BOOLEAN
                                            lValues.Add(SQL.GetBooleanForDB(sReader(Loop1).ToString))
                                        Case ColumnTypeDefinition.DATE_TIME
                                            lValues.Add(SQL.GetDateForDB(sReader(Loop1).ToString, TypeQuerySQL.Access, True))
                                        Case ColumnTypeDefinition.DOUBLE
                                            lValues.Add(SQL.GetDoubleForDB(sReader(Loop1).ToString))
                                        Case ColumnTypeDefinition.INTEGER
                                            lValues.Add(SQL.GetIntegerForDB(sReader(Loop1).ToString, True))
                                        Case Else
                                            lValues.Add(SQL.GetStringForDB(sReader(Loop1).ToString))
                                    End Select
                                    If (sReader.GetName(Loop1) = "IdMemo") AndAlso (sReader(Loop1).ToString.Length > 0) Then
                                        ' The memo Id is remembered during the scan and copied
                                        ' only after the row is inserted, so the UPDATE in
                                        ' CopyMemo finds the row.
                                        iMemo = CInt(sReader(Loop1).ToString)
                                    End If
                                End If
                            Next

                            ' insert the row
                            sSQL = "INSERT INTO [" & TableName & "] (" & Join(lColumns.ToArray, ", ") & ") VALUES (" & Join(lValues.ToArray, ", ") & ");"
                            Using iCommand As Data.Common.DbCommand = GetCommand(sSQL, sConnectionDest)
                                iCommand.ExecuteNonQuery()
                            End Using

                            ' Copy memo
                            If (iMemo > -1) Then
                                CopyMemo(sConnectionDest, iMemo, TableName, IdColumns, Id)
                                ' Resetting to -1 keeps a memo from one row from being copied
                                ' again for the next row.
                                iMemo = -1
                            End If
                        End If
                    Loop
                Else
                    ' A source without any matching row is treated as an invalid database, and the
                    ' exception ends the generation.
                    Throw New System.Exception("Base donnée invalide." & vbCrLf & "Impossible de retrouver '" & Id & "' dans '" & TableName & "'.")
                End If
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Copies the rows of TableName whose IdColumns equals Id from the source and writes them with
    ''' IdColumns set to NewId. With CreateANewId True, NewId starts from Id and moves to MAX(Id)+1
    ''' when that value is taken. With False, the caller's NewId is used as is, and an existing one
    ''' throws. Either way NewId is returned ByRef to the caller.
    ''' </summary>
    Private Sub CopyRowNewId(ByVal CreateANewId As Boolean, ByVal sConnectionDest As OleDb.OleDbConnection, ByVal TableName As String, ByVal IdColumns As String, ByVal Id As Integer, ByRef NewId As Integer)
        If (CreateANewId) Then
            NewId = Id
        End If

        ' The column and table names are concatenated into the SQL, so they must be names that
        ' exist in both databases.
        Dim sSQL As String = "SELECT * FROM [" & TableName & "] WHERE [" & IdColumns & "]=" & Id & ";"
        Using sCommand As Data.Common.DbCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
            Using sReader As Data.Common.DbDataReader = sCommand.ExecuteReader
                Dim iMemo As Integer = -1
                Dim lDestination As New List(Of String)
                Using uCommand As Data.Common.DbCommand = GetCommand("SELECT TOP 1 * FROM [" & TableName & "];", sConnectionDest)
                    Using dbReader As Data.Common.DbDataReader = uCommand.ExecuteReader
                        For Loop1 As Integer = 0 To dbReader.FieldCount - 1
                            lDestination.Add(dbReader.GetName(Loop1))
                        Next
                    End Using
                End Using
                If sReader.HasRows Then
                    ' The collision check runs once before the loop, so every row copied in this
                    ' call gets the same NewId.
                    If GetExistId(TableName, IdColumns, NewId) Then
                        If (CreateANewId) Then
                            ' GetNewId always looks up MAX(Id), even when IdColumns is another
                            ' column.
                            NewId = GetNewId(TableName)
                        Else
                            Throw New System.Exception("Base donnée invalide." & vbCrLf & "L'élément existe déja '" & Id & "' dans '" & TableName & "'.")
                        End If
                    End If

                    Do While (sReader.Read)
                        Dim lColumns As New List(Of String), lValues As New List(Of String)
                        For Loop1 As Integer = 0 To sReader.FieldCount - 1
                            If (lDestination.Contains(sReader.GetName(Loop1))) Then
                                lColumns.Add(sReader.GetName(Loop1))
                                ' The Id column is replaced by NewId. Every other column keeps its
                                ' source value, formatted by type.
                                If (sReader.GetName(Loop1) = IdColumns) Then
                                    lValues.Add(SQL.GetIntegerForDB(NewId))
                                Else
                                    Select Case (SQL.DataTypeToColumnTypeDefinition(sReader.GetFieldType(Loop1)))
                                        Case ColumnTypeDefinition.BOOLEAN
                                            lValues.Add(SQL.GetBooleanForDB(sReader(Loop1).ToString))
                                        Case ColumnTypeDefinition.DATE_TIME
                                            lValues.Add(SQL.GetDateForDB(sReader(Loop1).ToString, TypeQuerySQL.Access, True))
                                        Case ColumnTypeDefinition.DOUBLE
                                            lValues.Add(SQL.GetDoubleForDB(sReader(Loop1).ToString))
                                        Case ColumnTypeDefinition.INTEGER
                                            lValues.Add(SQL.GetIntegerForDB(sReader(Loop1).ToString, True))
                                        Case Else
                                            lValues.Add(SQL.GetStringForDB(sReader(Loop1).ToString))
                                    End Select
                                    If (sReader.GetName(Loop1) = "IdMemo") AndAlso (sReader(Loop1).ToString.Length > 0) Then
                                        iMemo = CInt(sReader(Loop1).ToString)
                                    End If
                                End If
                            End If
                        Next

                        ' insert the row
                        sSQL = "INSERT INTO [" & TableName & "] (" & Join(lColumns.ToArray, ", ") & ") VALUES (" & Join(lValues.ToArray, ", ") & ");"
                        Using iCommand As Data.Common.DbCommand = GetCommand(sSQL, sConnectionDest)
                            iCommand.ExecuteNonQuery()
                        End Using

                        ' Copy memo
                        If (iMemo > -1) Then
                            ' The memo's owner is looked up by NewId, so the repointing targets
                            ' the copied row and not the source one.
                            CopyMemo(sConnectionDest, iMemo, TableName, IdColumns, NewId)
                            iMemo = -1
                        End If
                    Loop
                Else
                    Throw New System.Exception("Base donnée invalide." & vbCrLf & "Impossible de retrouver '" & Id & "' dans '" & TableName & "'.")
                End If
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Copies every PRIX row whose IdColumns equals Id from the source, writing NewId into that
    ''' column. Each copied price keeps its own Id when free in the destination and otherwise gets
    ''' MAX(Id)+1.
    ''' </summary>
    Private Sub CopyRowPrix(ByVal sConnectionDest As OleDb.OleDbConnection, ByVal IdColumns As String, ByVal Id As Integer, ByVal NewId As Integer)
        Dim sSQL As String = "SELECT * FROM [PRIX] WHERE [" & IdColumns & "]=" & Id & ";"
        Using sCommand As Data.Common.DbCommand = GetCommand(sSQL, mDefPlugin.Connexion(0))
            Using sReader As Data.Common.DbDataReader = sCommand.ExecuteReader
                Dim lDestination As New List(Of String)
                Using uCommand As Data.Common.DbCommand = GetCommand("SELECT TOP 1 * FROM [PRIX];", sConnectionDest)
                    Using dbReader As Data.Common.DbDataReader = uCommand.ExecuteReader
                        For Loop1 As Integer = 0 To dbReader.FieldCount - 1
                            lDestination.Add(dbReader.GetName(Loop1))
                        Next
                    End Using
                End Using
                If sReader.HasRows Then
                    Do While (sReader.Read)
                        ' The Id is chosen per row after the earlier inserts, so two prices that
                        ' collide get consecutive new Ids, for example 51 then 52 when MAX(Id) was
                        ' 50.
                        Dim lColumns As New List(Of String), lValues As New List(Of String), iId As Integer = CInt(sReader("Id"))
                        If GetExistId("PRIX", iId) Then
                            iId = GetNewId("PRIX")
                        End If
                        For Loop1 As Integer = 0 To sReader.FieldCount - 1
                            If (lDestination.Contains(sReader.GetName(Loop1))) Then
                                lColumns.Add(sReader.GetName(Loop1))
                                ' Only the Id and the foreign key are overridden; the Id is added
                                ' as a number and converted to text by the list.
                                If (sReader.GetName(Loop1) = "Id") Then
                                    lValues.Add(iId)
                                ElseIf (sReader.GetName(Loop1) = IdColumns) Then
                                    lValues.Add(SQL.GetIntegerForDB(NewId))
                                Else
                                    Select Case (SQL.DataTypeToColumnTypeDefinition(sReader.GetFieldType(Loop1)))
                                        Case ColumnTypeDefinition.BOOLEAN
                                            lValues.Add(SQL.GetBooleanForDB(sReader(Loop1).ToString))
                                        Case ColumnTypeDefinition.DATE_TIME
                                            lValues.Add(SQL.GetDateForDB(sReader(Loop1).ToString, TypeQuerySQL.Access, True))
                                        Case ColumnTypeDefinition.DOUBLE
                                            lValues.Add(SQL.GetDoubleForDB(sReader(Loop1).ToString))
                                        Case ColumnTypeDefinition.INTEGER
                                            lValues.Add(SQL.GetIntegerForDB(sReader(Loop1).ToString, True))
                                        Case Else
                                            lValues.Add(SQL.GetStringForDB(sReader(Loop1).ToString))
                                    End Select
                                End If
                            End If
                        Next

                        sSQL = "INSERT INTO [PRIX] (" & Join(lColumns.ToArray, ", ") & ") VALUES (" & Join(lValues.ToArray, ", ") & ");"
                        Using ipCommand As Data.Common.DbCommand = GetCommand(sSQL, sConnectionDest)
                            ipCommand.ExecuteNonQuery()
                        End Using
                    Loop
                Else
                    ' A quantity row with no prices in the source stops the generation with this
                    ' exception.
                    Throw New System.Exception("Base donnée invalide." & vbCrLf & "Impossible de retrouver '" & Id & "' dans 'PRIX'.")
                End If
            End Using
        End Using
    End Sub


#Region "Database"

    ''' <summary>
    ''' Forwards the exception to the sale when Initialize has set one, then always shows its
    ''' message in a message box.
    ''' </summary>
    Friend Sub SendError(ByVal Ex As System.Exception)
        If mSale IsNot Nothing Then
            mSale.SendError(Ex)
        End If
        MsgBox(Ex.Message, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' Returns MAX(Id)+1 from the destination table; with a highest Id of 10 the result is 11. Any
    ''' failure of the query or of the addition returns 0.
    ''' </summary>
    Private Function GetNewId(ByVal Table As String) As Integer
        Dim sSQL As String = "SELECT MAX([Id]) FROM [" & Table & "];"
        Using dCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
            Try
                Return dCommand.ExecuteScalar + 1
            Catch ex As Exception
                Return 0
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Checks the Id column of the destination table.
    ''' </summary>
    Private Function GetExistId(ByVal Table As String, ByVal Id As Integer) As Boolean
        Return GetExistId(Table, "Id", Id)
    End Function

    ''' <summary>
    ''' True when at least one destination row has Column equal to Id. A failing query, such as an
    ''' unknown table or column, returns False.
    ''' </summary>
    Private Function GetExistId(ByVal Table As String, ByVal Column As String, ByVal Id As Integer) As Boolean
        Dim sSQL As String = "SELECT COUNT([" & Column & "]) FROM [" & Table & "] WHERE [" & Column & "]=" & Id & " ;"

        Dim dCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
        Try
            Return dCommand.ExecuteScalar > 0
        Catch ex As Exception
            Return False
        Finally
            dCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the Id of the destination unit row flagged Defaut -1; with several flagged rows the
    ''' first returned is used. No row or an unreadable value gives 0.
    ''' </summary>
    Private Function GetIdUniteDefault() As Integer
        Dim sSQL As String = "SELECT [Id] FROM [UNITE] WHERE [Defaut]=-1;"
        Using dCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
            Try
                Return CInt(dCommand.ExecuteScalar)
            Catch ex As Exception
                Return 0
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Same lookup as GetIdUniteDefault on the destination TVA table, with 0 as the fallback.
    ''' </summary>
    Private Function GetIdTVADefault() As Integer
        Dim sSQL As String = "SELECT [Id] FROM [TVA] WHERE [Defaut]=-1;"
        Using dCommand As Data.Common.DbCommand = GetCommand(sSQL, mConnexion)
            Try
                Return CInt(dCommand.ExecuteScalar)
            Catch ex As Exception
                Return 0
            End Try
        End Using
    End Function

#End Region

End Class
