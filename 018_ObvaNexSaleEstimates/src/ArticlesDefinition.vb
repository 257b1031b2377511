Imports ObvaNex.Library
Imports ObvaNex.Library.Generals
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library.TableViewStyle
Imports MatCode = ObvaNex.Materials
Imports ObvaNex.Materials

''' <summary>
''' Class of Articles of the device
''' </summary>
''' <remarks>RowSource : NameOfTable (Table1) , Code1 (Table1) , ...</remarks>
<ComClass()> _
Public Class ArticlesDefinition
    Implements IElementsPrice(Of ArticleDefinition)
    Implements IDisposable

#Region "Declarations"
    ' ----------------------------------------------------------
    ' Declaration des variables locales
    ' ----------------------------------------------------------
    Friend sData As ITable1 ' Data table1 with plugin
    Friend sDataContractorsLink As ITable2 ' Data table2 with plugin

    Private mParent As SaleEstimates_Class ' Parent
    Private mSelections As SelectionsDefinition ' Descendant Selections
    Private tResfreshAsynch As System.Threading.Thread
    Private mUpdateControlView As New List(Of ControlToView)

    Private mIncludeContractor As Boolean ' indiquant l'inclusion des entreprise

#End Region

    '-----------------------------------------------------------------------------------
    ' Initialisation et Destruction de l'enum√©rateur
    '-----------------------------------------------------------------------------------
    Private asynchAddFolder As New Object
    Private asynchAddContractor As New Object
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ITable1, ByRef DataContractorsLink As ITable2)
        ' ----------------------------------------------------------
        ' Initialise la variable parent et les variables du tableau Table1 et Table2
        ' ----------------------------------------------------------

        ' -- Aucun nothing
        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.InvalidArgumentKnown, "Parent")
        ' Parent and Data are required. DataContractorsLink is not checked and may be Nothing;
        ' supplier-link steps below are skipped when it is.
        If Data Is Nothing Then Throw New ExceptionTranslated(Message.InvalidArgumentKnown, "Data")

        ' -- Initialise les variables
        mParent = Parent
        sData = Data

        ' The selections are built on the same table, so they cover the same rows as this
        ' collection.
        mSelections = New SelectionsDefinition(sData)

        sDataContractorsLink = DataContractorsLink
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ----------------------------------------------------------
        ' Supprime l'objet de la m√©moire
        ' ----------------------------------------------------------

        ' -- Interrompt le thread toujours en cours
        If tResfreshAsynch IsNot Nothing Then
            ' A thread that is still alive is aborted. The reference is dropped either way.
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If

        ' -- Controles
        If mUpdateControlView IsNot Nothing Then
            mUpdateControlView.Clear()
            ' After Dispose the view list is Nothing, so members that walk it, such as
            ' RefreshControlView, can no longer be called.
            mUpdateControlView = Nothing
        End If

        ' -- Selections
        If mSelections IsNot Nothing Then
            mSelections.Dispose()
            mSelections = Nothing
        End If

        ' -- Les tables
        sDataContractorsLink = Nothing
        sData = Nothing

        ' -- Supprime les autres objets
        mParent = Nothing

        ' -- End
        asynchAddContractor = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region "Enumerator"
    '-----------------------------------------------------------------------------------
    ' Vos √©num√©rateurs
    '-----------------------------------------------------------------------------------


    ''' <summary>
    ''' Return the resize style of code
    ''' </summary>
    ''' <value>[Boolean]</value>
    ''' <returns>[Boolean]</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements IElements(Of ArticleDefinition).AutoResizeCodeFormat
        ' ----------------------------------------------------------
        ' Lire le style d'affichage de la c direction
        ' ----------------------------------------------------------
        Get
            Return sData.AutoResizeCodeFormat()
        End Get
    End Property

    ''' <summary>
    ''' Return direction of code
    ''' </summary>
    ''' <value>[String]</value>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CodeDelimitation() As String Implements IElements(Of ArticleDefinition).CodeDelimitation
        ' ----------------------------------------------------------
        ' Lire le code dans la table
        ' ----------------------------------------------------------
        Get
            Return sData.CodeDelimitation()
        End Get
    End Property
    ''' <summary>
    ''' Return direction of all the code
    ''' </summary>
    ''' <value>[String]</value>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CodeFormat() As String Implements IElements(Of ArticleDefinition).CodeFormat
        ' ----------------------------------------------------------
        ' Lire le code dans la table
        ' ----------------------------------------------------------
        Get
            Return sData.CodeFormat
        End Get
    End Property

    '''<summary>
    ''' Return the number of items in the List
    '''</summary>
    '''<value>[Integer]</value>
    '''<returns>[Integer]</returns>
    '''<remarks></remarks>
    Public ReadOnly Property Count() As Integer Implements IElements(Of ArticleDefinition).Count
        ' ----------------------------------------------------------
        ' Lire la quantit√© d'objet dans la liste
        ' ----------------------------------------------------------
        Get
            Return sData.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the value of a code 
    ''' </summary>
    ''' <param name="Code">Code of article in [String]</param>
    ''' <value>[String, String]</value>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public Function GetCodeProperty(ByVal Code As String) As Code Implements IElements(Of ArticleDefinition).GetCodeProperty
        ' ----------------------------------------------------------
        ' Retourne le code format√©
        ' ----------------------------------------------------------
        Return New Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    ''' <summary>
    ''' Returns an array with the list of key values of all the articles
    ''' </summary>
    ''' <param name="Filters">Filter in [FiltersDefinition]</param>
    ''' <returns>[Array String]</returns>
    ''' <remarks></remarks>
    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements IElements(Of ArticleDefinition).GetKeys
        ' ----------------------------------------------------------
        ' Recherche toutes les cl√© qui concorde au filtre
        ' ----------------------------------------------------------
        Return sData.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Returns -1 on an empty table. The match is an exact string comparison against the stored
    ''' codes, so Code must already be formatted.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements IElements(Of ArticleDefinition).IndexOf
        Dim tKeys As String() = sData.Keys
        If tKeys Is Nothing OrElse tKeys.Length = 0 Then Return -1
        Return Array.IndexOf(tKeys, Code)
    End Function

    Public Function CodeOfCodeLibrary(ByVal CodeLibrary As String) As String
        ' ----------------------------------------------------------
        ' Retourne le code de l'article correspondant au code de la librairie
        ' ----------------------------------------------------------
        Dim tKeys As String()

        Using tFilters As New FiltersDefinition(sData.Columns)
            ' Returns the first matching estimate code when several articles come from the same
            ' catalogue code, and "" when none does.
            tFilters.Add("CodeLibrary", CodeLibrary)

            tKeys = sData.GetKeys(tFilters)
            If tKeys IsNot Nothing AndAlso tKeys.Length > 0 Then
                Return tKeys(0)
            End If
            Return ""
        End Using
    End Function

    Default Public ReadOnly Property Item(ByVal Code As String) As ArticleDefinition Implements IElements(Of ArticleDefinition).Item
        Get
            ' Returns Nothing for an unknown code. Each call wraps the row in a new
            ' ArticleDefinition, which callers here dispose.
            Dim rtn As Row = sData.Rows(Code)
            If rtn Is Nothing Then Return Nothing

            Return New ArticleDefinition(Me, rtn)
        End Get
    End Property

    ''' <summary>
    ''' Returns a value .
    ''' </summary>
    ''' <param name="Code">Code of the article in [String] .</param>
    ''' <param name="NameOfColumn">Nom de la colonne de la valeur √† lire "Format" est delimit par un ";" (Nom de la table1;Nom de la table2)</param>
    ''' <value>[String, String]</value>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of ArticleDefinition).GetStringValue
        ' ----------------------------------------------------------
        ' Retourne la valeur de la colonne demand√©e d'un stock.
        ' ----------------------------------------------------------
        Return sData.Rows(Code, NameOfColumn).ToString()
    End Function

    ''' <summary>
    ''' Returns a value .
    ''' </summary>
    ''' <param name="Code">Code of the article in [String] .</param>
    ''' <param name="NameOfColumn">Nom de la colonne de la valeur √† lire "Format" est delimit par un ";" (Nom de la table1;Nom de la table2)</param>
    ''' <value>[String, String]</value>
    ''' <returns>[Double]</returns>
    ''' <remarks></remarks>
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of ArticleDefinition).GetDoubleValue
        ' ----------------------------------------------------------
        ' Retourne la valeur de la colonne demand√©e d'un stock.
        ' ----------------------------------------------------------
        Return GetDouble(sData.Rows(Code, NameOfColumn))
    End Function

    ''' <summary>
    ''' Returns a value .
    ''' </summary>
    ''' <param name="Code">Code of the article in [String] .</param>
    ''' <param name="NameOfColumn">Nom de la colonne de la valeur √† lire "Format" est delimit par un ";" (Nom de la table1;Nom de la table2)</param>
    ''' <value>[String, String]</value>
    ''' <returns>[Integer]</returns>
    ''' <remarks></remarks>
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of ArticleDefinition).GetIntegerValue
        ' ----------------------------------------------------------
        ' Retourne la valeur de la colonne demand√©e d'un stock.
        ' ----------------------------------------------------------
        Return GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    ''' <summary>
    ''' Return the keys of the item.
    ''' </summary>
    ''' <value>[String()]</value>
    ''' <returns>[String()]</returns>
    ''' <remarks>Changes key</remarks>
    Public ReadOnly Property Keys() As String() Implements IElements(Of ArticleDefinition).Keys
        Get
            ' ----------------------------------------------------------
            ' Retourne le code de l'item demand√©e
            ' ----------------------------------------------------------
            Return sData.Keys
        End Get
    End Property

    ''' <summary>
    ''' Interface form of Parent, typed as Object. It returns the same estimate.
    ''' </summary>
    Private ReadOnly Property ElementsParent() As Object Implements IElements(Of ArticleDefinition).Parent
        ' ----------------------------------------------------------
        ' Retourne l'objet propri√©taire O = Model, F = Folder
        ' ----------------------------------------------------------
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent() As SaleEstimates_Class
        ' ----------------------------------------------------------
        ' < Get > Retourne la class Propri√©taire
        ' ----------------------------------------------------------
        Get
            Return mParent
        End Get
    End Property


    '''<summary>
    '''Specifies whether you want to change the database tables.
    ''' </summary>
    '''<value>[False](Boolean)</value>
    '''<returns>[Boolean]</returns>
    Public ReadOnly Property [ReadOnly]() As Boolean Implements IElements(Of ArticleDefinition).[ReadOnly]
        ' ----------------------------------------------------------
        ' Autorise ou interdis l'√©criture.
        ' ----------------------------------------------------------
        Get
            Return sData.ReadOnly()
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the collection of articles
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh() Implements IElements(Of ArticleDefinition).Refresh
        ' ----------------------------------------------------------
        ' Reactualise les s√©lections
        ' ----------------------------------------------------------
        Try
            ' -- Stock
            sData.Refresh()

            ' -- Articles-Entreprise
            If sDataContractorsLink IsNot Nothing Then
                sDataContractorsLink.Refresh()
            End If

            ' -- Controls
            RefreshControlView()
        Catch ex As Exception
            ' -- Peut survenir si la s√©lection a √©t√© supprim√© !
        End Try
    End Sub

    ''' <summary>
    ''' Update a collection of items and clearing the active selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshAsynch() Implements IElements(Of ArticleDefinition).RefreshAsynch
        ' -- Attend la fin de la t√¢che toujours en cours
        If tResfreshAsynch IsNot Nothing Then
            ' -- Interrompt le thread toujours en cours
            If tResfreshAsynch.IsAlive Then
                ' A previous refresh that is still alive is aborted, and the field always holds
                ' the newest thread.
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If

        ' -- Nouveau thread
        tResfreshAsynch = New Threading.Thread(AddressOf Refresh)
        ' The thread runs Refresh, whose own Try block catches its errors.
        tResfreshAsynch.Start()
    End Sub
    Public ReadOnly Property IsSynch() As Boolean Implements IElements(Of ArticleDefinition).IsSynch
        Get
            ' True when no refresh was started or when the last one has ended.
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property
    Public Sub WaitSynch() Implements IElements(Of ArticleDefinition).WaitSynch
        If tResfreshAsynch IsNot Nothing AndAlso tResfreshAsynch.IsAlive Then
            ' Blocks the caller until the background refresh ends. Returns at once when none is
            ' running.
            tResfreshAsynch.Join()
        End If
    End Sub

    ''' <summary>
    ''' Return the active selection.
    ''' </summary>
    ''' <returns>[SelectionsDefinition]</returns>
    ''' <remarks>The selection is activated once the Refresh method is executed</remarks>
    Public ReadOnly Property Selections() As SelectionsDefinition Implements IElementsSelections(Of ArticleDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property

    ''' <summary>
    ''' Return the active selection.
    ''' </summary>
    ''' <returns>[SelectionsDefinition]</returns>
    ''' <remarks>The selection is activated once the Refresh method is executed</remarks>
    Public Function GetSelectionsCOM() As Object Implements IElementsSelections(Of ArticleDefinition).GetSelectionsCOM
        Return mSelections
    End Function

#End Region

#Region "Methods"
    ' ----------------------------------------------------------
    ' D√©clarations des m√©thodes
    ' ----------------------------------------------------------

    ''' <summary>
    ''' Add an article
    ''' </summary>
    ''' <param name="Code">Code where [Code] is the item to be inserted in [String]</param>
    ''' <remarks>Changes keys and all the columns of table</remarks>
    Public Sub Add(ByVal Code As String) Implements IElements(Of ArticleDefinition).Add
        ' ----------------------------------------------------------
        ' Ajout vide d'un article
        ' ----------------------------------------------------------
        Add(New ArticleDefinition(mParent, Code, Nothing))
    End Sub
    ''' <summary>
    ''' Add an article
    ''' </summary>
    ''' <param name="NewItem">Item to be inserted in [ArticleDefinition]</param>
    ''' <remarks>Changes keys and all the columns of table</remarks>
    Public Sub Add(ByRef NewItem As ArticleDefinition) Implements IElements(Of ArticleDefinition).Add
        ' ----------------------------------------------------------
        ' D√©veloppe un nouvel article
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Message.InvalidArgumentKnown, "NewItem")

        ' -- Regarde si l'article ou toutes les sous cat√©gories existent dans l'ouvrage
        Dim tNewCode As String = NewItem.Code

        ' The code goes through AddCode with the current keys and code format before insertion.
        ' The row is then stored under tNewCode.
        GeneralsMat.AddCode(sData.Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, tNewCode)
        sData.Add(tNewCode, NewItem.GetRow())

        ' -- Mets les propri√©t√©s financi√®re et quantitative du dossier
        SetFolderParameters(GetParentCode(tNewCode))

        ' -- Modifie la valeur avant le forumle appel
        Using tArticle As ArticleDefinition = Item(tNewCode)
            With tArticle
                ' Assigning the purchase price to itself runs the property setter for the new row.
                .Price_Purchase = .Price_Purchase
            End With
        End Using
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Adds a catalogue article together with any of its catalogue folders missing from the
    ''' estimate. Returns the estimate code actually used, which differs from the converted
    ''' catalogue code when that code is already taken.
    ''' </summary>
    Protected Friend Function Add(ByVal AutoRefreshControl As Boolean, ByRef ArticleItem As MatCode.ArticleDefinition, ByVal Quantity As Double) As String
        Dim tCode As String = ""
        ' The lock makes folder creation and the free-code search a single step. Two concurrent
        ' callers cannot both create the same folder or both pick the same code.
        SyncLock asynchAddFolder
            ' tKeys is read once, before any folder is added. Both loops therefore test against
            ' the table as it was on entry, not against the folders created here.
            Dim tKeys As String() = sData.Keys, tCodeLast As String = ""
            Dim tCodeParent As String = ObvaNex.Library.Generals.GetParentCode(ArticleItem.Code, ArticleItem.Parent.CodeDelimitation)
            ' The parent code is converted from the catalogue delimiter to the estimate delimiter,
            ' then formatted with the estimate settings. With delimiters "." and "-", "1.2"
            ' becomes "1-2" before formatting.
            tCode = ObvaNex.Library.Generals.MakeFormatCode(tCodeParent.Replace(ArticleItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)

            ' Walks up from the catalogue article's parent and creates each folder the estimate
            ' lacks. It stops at the first folder that already exists, or once the top level has
            ' been passed. For example, for catalogue code 1.2.3 with folder 1 already in the
            ' estimate, folder 1.2 is created and the loop ends on reaching 1.
            Do While tCodeParent.Length > 0 AndAlso (tKeys Is Nothing OrElse Array.IndexOf(tKeys, tCode) < 0)

                ' -- V√©rifier si le dossier size existe
                Using tFolder As MatCode.ArticleDefinition = ArticleItem.Parent(tCodeParent)
                    ' A missing catalogue folder aborts the add. Folders created in earlier passes
                    ' stay in the table together with their undo rows.
                    If tFolder Is Nothing Then Throw New ExceptionTranslated(Message.UnknownCode, tCodeParent)
                    sData.Add(tCode, tFolder.GetRow.Clone)
                End Using

                ' -- Ajoute une sauvegarde
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Articles, tCode, sData.Rows(tCode)))
                ' The first folder created here is the article's direct parent. It is not set here
                ' because the final Add call below runs SetFolderParameters on it. Every higher
                ' folder created in this loop gets its folder values in this step.
                If tCodeLast = "" Then
                Else
                    SetFolderParameters(tCode)
                End If
                ' -- Code suivant
                tCodeLast = tCode
                ' Both codes step up one level together, each with its own delimiter, so
                ' tCodeParent and tCode keep naming the same folder in catalogue form and estimate
                ' form.
                tCodeParent = ObvaNex.Library.Generals.GetParentCode(tCodeParent, ArticleItem.Parent.CodeDelimitation)
                tCode = ObvaNex.Library.Generals.GetParentCode(tCode, Me.CodeDelimitation)
            Loop

            ' -- Determine le code utilisable dans le devis
            tCode = ObvaNex.Library.Generals.MakeFormatCode(ArticleItem.Code.Replace(ArticleItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)

            ' If the converted code is already in use, GetNextCode is applied repeatedly until a
            ' code absent from the snapshot is found.
            Do While tKeys IsNot Nothing AndAlso Array.IndexOf(tKeys, tCode) >= 0
                tCode = GetNextCode(tCode, sData)
            Loop

            ' -- Ajoute l'article
            Add(AutoRefreshControl, tCode, ArticleItem, Quantity)
        End SyncLock
        Return tCode
    End Function
    ''' <summary>
    ''' Late-bound entry point. Anything other than a catalogue article raises an exception; a
    ''' catalogue article is added with a view refresh.
    ''' </summary>
    Public Sub Add(ByVal Code As String, ByRef MaterialArticleItem As Object, ByVal Quantity As Double)
        ' ----------------------------------------------------------
        ' Developpe un nouvel article pr√©-d√©fini d'un catalogue tarif
        ' ----------------------------------------------------------
        If TypeOf MaterialArticleItem Is MatCode.ArticleDefinition Then
            Add(True, Code, CType(MaterialArticleItem, MatCode.ArticleDefinition), Quantity)
        Else
            Throw New ExceptionTranslated(Message.StringIsAlreadyExist, Code)
        End If
    End Sub
    Public Sub Add(ByVal Code As String, ByRef ArticleItem As MatCode.ArticleDefinition, ByVal Quantity As Double)
        ' ----------------------------------------------------------
        ' Developpe un nouvel article pr√©-d√©fini d'un catalogue tarif
        ' ----------------------------------------------------------


        Add(True, Code, ArticleItem, Quantity)
    End Sub
    ''' <summary>
    ''' Adds a catalogue article under Code. It imports the unit if the estimate lacks it, stores a
    ''' clone of the row, records undo, turns the parent into a folder, and copies the supplier
    ''' links, creating any supplier the estimate lacks.
    ''' </summary>
    Protected Friend Sub Add(ByVal AutoRefreshControl As Boolean, ByVal Code As String, ByRef ArticleItem As MatCode.ArticleDefinition, ByVal Quantity As Double)
        ' ----------------------------------------------------------
        ' Developpe un nouvel article pr√©-d√©fini d'un catalogue tarif
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        ' -- Articles suppl√©mentaires
        If Code.Length = 0 Then Throw New ExceptionTranslated(Message.InvalidArgumentKnown, "Code")
        If ArticleItem Is Nothing Then Throw New ExceptionTranslated(Message.InvalidArgumentKnown, "ArticleItem")

        ' -- Regarde si le file existe dans le devis
        If mParent.Dimensions.GetCodeOfUnit(ArticleItem.Unit).Length = 0 Then
            Using tUnit As UnitDefinition = mParent.Dimensions.Add(ArticleItem.Parent.Parent.Dimensions.Units(ArticleItem.Parent.Parent.Dimensions.GetCodeOfUnit(ArticleItem.Unit)))
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Units, tUnit.Code, tUnit.GetRow.Clone))
            End Using
        End If

        ' -- G√©re l'ajout dans l'abre
        GeneralsMat.AddCode(sData.Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code)

        ' CodeLibrary keeps the catalogue code, which is the column CodeOfCodeLibrary searches.
        Dim tRow As Row = ArticleItem.GetRow.Clone
        tRow.Add1("CodeLibrary", ArticleItem.Code)
        ' A zero quantity leaves the Formula cloned from the catalogue row in place.
        ' Quantity_Formula is written in every case, zero included.
        If Quantity <> 0 Then tRow.Add1("Formula", CStr(Quantity))
        tRow.Add3("Quantity_Formula", Quantity)

        sData.Add(Code, tRow)

        ' -- Ajoute l'article
        Using tArticle As ArticleDefinition = Item(Code)
            With tArticle
                ' -- Ajoute une sauvegarde
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Articles, .Code, .GetRow.Clone))

                ' -- Mets les propri√©t√©s financi√®re et quantitative du dossier (Unit√© + Prix)
                SetFolderParameters(GetParentCode(Code))

                ' -- Sp√©cifie les prix
                If ArticleItem.ContractorsLink IsNot Nothing AndAlso ArticleItem.ContractorsLink.Count > 0 Then
                    Dim tKeys As String() = ArticleItem.ContractorsLink.Keys

                    If tKeys IsNot Nothing Then
                        For tIndex As Int32 = 0 To tKeys.Length - 1
                            Dim tContractorLink As Materials.Article_Contractors_Link = ArticleItem.ContractorsLink.Links(tKeys(tIndex))
                            ' The supplier code is converted from the catalogue supplier delimiter
                            ' to the estimate one, then formatted with the estimate supplier table
                            ' settings, in the same way as article codes.
                            Dim tContractorCode As String = Library.Generals.MakeFormatCode(tContractorLink.CodeContractor.Replace(ArticleItem.Parent.Parent.Contractors.CodeDelimitation, mParent.Contractors.CodeDelimitation), mParent.Contractors.sData)

                            ' The existence test and the add share one lock, so concurrent adds
                            ' cannot insert the same supplier twice.
                            SyncLock asynchAddContractor
                                ' -- V√©rifie l'existence de l'entreprise
                                If mParent.Contractors.IndexOf(tContractorCode) < 0 Then
                                    ' The link below uses the code returned by Contractors.Add,
                                    ' not the converted code.
                                    tContractorCode = mParent.Contractors.Add(AutoRefreshControl, ArticleItem.Parent.Parent.Contractors.Item(tContractorLink.CodeContractor))
                                End If
                            End SyncLock

                            ' -- Cr√©er le lien
                            Using tNew As New Article_Contractors_Link(.ContractorsLink, Code, tContractorCode, tContractorLink.GetRow.Clone)
                                ' The link is keyed by the new article code and the estimate
                                ' supplier code, with a clone of the catalogue link row as its
                                ' values.
                                .ContractorsLink.Add(tNew)
                            End Using

                            ' -- Ajoute la sauvegarde
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Articles, TableOfSaleEstimates.Name.Contractors, Code, tContractorCode, "", tContractorLink.GetRow.Clone))
                        Next
                    End If
                Else
                    ' -- Modifie la valeur avant le forumle appel (sans entreprises)
                    .Price_Purchase = .Price_Purchase
                End If
            End With
        End Using

        ' -- Actualise les contr√¥les
        If AutoRefreshControl Then
            RefreshControlView()
        End If
    End Sub

    ''' <summary>
    ''' Remove an article
    ''' </summary>
    ''' <param name="Code">Code in [String]</param>
    ''' <remarks>Changes keys and all the columns</remarks>
    Public Sub Remove(ByVal Code As String) Implements IElements(Of ArticleDefinition).Remove
        ' ----------------------------------------------------------
        ' Supprime l'articles et toutes ces valeurs ainsi que les articles li√©s
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        ' -- Retourne si la collection est vide
        Dim tKeys As String() = sData.Keys
        ' Removing from an empty table is an error, not a no-op.
        If tKeys Is Nothing OrElse tKeys.Length = 0 Then Throw New ExceptionTranslated(Message.StringIsEmpty)

        ' -- Regarde si l'articles √† supprimer existent
        Dim tCodeListAsSuppress As New List(Of String)
        ' RemoveCode fills the list with the codes to delete; an empty list means Code was not
        ' found. Links are removed first, then the rows, then the selection entries.
        GeneralsMat.RemoveCode(sData, tKeys, "Code", Code, tCodeListAsSuppress)

        ' -- Si l'article n'existe pas, retourne une erreur
        If tCodeListAsSuppress.Count = 0 Then Throw New ExceptionTranslated(Message.UnknownCode, Code)

        ' -- Supprime les liens des articles supprimes
        SuppressLink(tCodeListAsSuppress)

        ' -- Suppression du stock
        sData.Remove(tCodeListAsSuppress.ToArray())

        ' -- Supprime la s√©l√©ction
        mSelections.Remove(tCodeListAsSuppress.ToArray())

        ' -- Actualise les contr√¥les
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Remove an article
    ''' </summary>
    ''' <param name="Code">Code in [Array String]</param>
    ''' <remarks>Changes keys and all the columns itself</remarks>
    Public Sub Remove(ByRef Code() As String)
        ' ----------------------------------------------------------
        ' Suppression des items
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        ' -- Retourne si la collection est vide
        Dim tKeys As String() = sData.Keys
        If tKeys Is Nothing OrElse tKeys.Length = 0 Then Throw New ExceptionTranslated(Message.StringIsEmpty)

        ' -- Regarde si l'article √† supprimer existent
        Dim tCodeListAsSuppress As New List(Of String)
        ' All codes accumulate into one list. UnknownCode is raised only when the list stays empty
        ' for every given code.
        For Index As Int32 = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(sData, tKeys, "Code", Code(Index), tCodeListAsSuppress)
        Next Index

        ' -- Si l'article n'existe pas, retourne une erreur
        If tCodeListAsSuppress.Count = 0 Then Throw New ExceptionTranslated(Message.UnknownCode, Join(Code, ", "))

        ' -- Supprime les liens des articles supprimes
        SuppressLink(tCodeListAsSuppress)

        ' -- Suppression du stock
        sData.Remove(tCodeListAsSuppress.ToArray())

        ' -- Supprime la s√©l√©ction
        mSelections.Remove(tCodeListAsSuppress.ToArray())

        ' -- Actualise les contr√¥les
        RefreshControlView()
    End Sub
    Public Sub Remove(ByRef ThisItem As ArticleDefinition) Implements IElements(Of ArticleDefinition).Remove
        ' ----------------------------------------------------------
        ' Suppression des items
        ' ----------------------------------------------------------
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Message.InvalidArgumentKnown, "ThisItem")
        Remove(ThisItem.Code)
    End Sub

    '''<summary>
    ''' Update a value in the file .
    ''' </summary>
    ''' <param name="Code">Code of the article in [String]</param>
    ''' <param name="NameOfColumn">Name of column in [String]</param>
    ''' <param name="Value">Value in [Object]</param>
    ''' <remarks>"Format in NameOfColumn: NameOfTable1;NameOfTable2"</remarks>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        ' ----------------------------------------------------------
        ' Modifie une valeur √©l√©mentaire de la table (string, double, int32, boolean
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        ' Writes straight to the table with no undo row. Callers that need undo, such as
        ' SetFolderParameters, record it beforehand.
        sData.Update(Code, NameOfColumn, Value)
    End Sub
    ''' <summary>
    ''' Update values of an file .
    ''' </summary>
    ''' <param name="Code">Code of the article in [String]</param>
    ''' <param name="Value">Value in [ValuesDefinition]</param>
    ''' <remarks>"Format in parameter Value NameOfTable1;NameOfTable2"</remarks>
    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        ' ----------------------------------------------------------
        ' Modifie une value ElementTable (string, double, int32, boolean
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        sData.Update(Code, Value)
    End Sub

    ''' <summary>
    ''' Updates a collection of values in several folders .
    ''' </summary>
    ''' <param name="Filtre">Filter in [FiltersDefinition]</param>
    ''' <param name="Values">Values in [ValuesDefinition]</param>
    ''' <remarks>"Format in parameter Value NameOfTable1;NameOfTable2"</remarks>
    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        ' ----------------------------------------------------------
        ' Mise √† jour
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        sData.Updates(Filtre, Values)
    End Sub

    ''' <summary>
    ''' Duplicate an article
    ''' </summary>
    ''' <param name="Code">Source code in [String]</param>
    ''' <param name="ToCode">Destination code in [String]</param>
    ''' <remarks>Replace the destination if it exists and change keys</remarks>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of ArticleDefinition).DuplicateCode
        ' ----------------------------------------------------------
        ' Duplique les s√©lections
        ' ----------------------------------------------------------
        DuplicateCode(Code, ToCode, True)
    End Sub

    ''' <summary>
    ''' Duplicate an article
    ''' </summary>
    ''' <param name="Code">Source code in [String]</param>
    ''' <param name="ToCode">Destination code in [String]</param>
    ''' <param name="IncludeContractor">Includes contractors in [Boolean]</param>
    ''' <remarks>Replace the destination if it exists and change keys</remarks>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean)
        ' ---------------------------------------------------------- 
        ' Duplique les s√©lections
        ' ----------------------------------------------------------
        mIncludeContractor = IncludeContractor

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        ' -- V√©rifie la pr√©sence d'items
        Dim tKeys As String() = sData.Keys
        ' mIncludeContractor is set before the checks and stays set after the call. IncludeLink
        ' and the undo loop below read it.
        If tKeys Is Nothing OrElse tKeys.Length = 0 Then Throw New ExceptionTranslated(Message.StringIsEmpty)

        Using tCopyDown As New CopyDefinition
            Using tCopyUp As New CopyDefinition

                ' -- V√©rifie les codes
                GeneralsMat.DuplicateCode(tKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, tCopyDown, tCopyUp)

                ' tCopyDown maps each source code to the new code to create. tCopyUp maps existing
                ' codes to the codes they must move to. An empty tCopyDown means the source was
                ' not found.
                If tCopyDown.Count = 0 Then Throw New ExceptionTranslated(Message.UnknownCode, Code)

                ' -- En cas de changements, actualise les cl√©s des s√©lections
                If tCopyUp.Count > 0 Then
                    ' -- R√©actualise 'entree' les cles (Regarde s'ils y'en a)
                    tKeys = tCopyUp.Keys

                    ' Existing rows in the way are renamed before the copies are inserted. Each
                    ' rename gets an UpdateCode undo row holding the new and the old code.
                    For Index2 As Int32 = 0 To tCopyUp.Count - 1
                        ' -- Supprime le filter pr√©sent
                        Using tFilters As New FiltersDefinition(sData.Columns)
                        tFilters.Add(FilterCondition.Or, "Code", FilterOperator.Equal, tKeys(Index2))

                        ' -- Cr√©er les nouvelles valeurs
                        Using tValues As New ValuesDefinition(sData.Columns)
                        tValues.Add("Code", tCopyUp(tKeys(Index2)))

                        ' -- Changement des codes des articles sous le dossier s√©lectionn√© (Articles)
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Articles, tCopyUp(tKeys(Index2)), "Code", tKeys(Index2)))

                        ' -- Update
                        sData.Updates(tFilters, tValues)
                        End Using
                        End Using
                    Next Index2

                    ' -- Mise √† jour de la parent√© Code -> Parent
                    UpdateLink(tKeys, tCopyUp)
                End If
            End Using

            ' -- Duplique les codes vers les nouveaux codes
            sData.Add(tCopyDown)

            ' -- Ajoute les nouvelles articles
            tKeys = tCopyDown.Keys

            ' -- Ajoute les nouvelles items dans la table Select
            IncludeLink(tKeys, tCopyDown)

            ' -- Sauvegarde les nouvelles Articles dual la table des codes
            For Index As Int32 = 0 To tKeys.Length - 1
                ' Undo rows are keyed by the new code and use the row read back after insertion.
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Articles, tCopyDown(tKeys(Index)), sData.Rows(tCopyDown(tKeys(Index)))))

                ' -- Sauvegarde des nouvelles liens si IncludeContractor = Vrai
                If mIncludeContractor AndAlso sDataContractorsLink IsNot Nothing Then
                    ' The supplier keys come from the source code and are then read under the new
                    ' code. This relies on IncludeLink having copied those links across.
                    Dim tKeysChild As String() = sDataContractorsLink.Keys(tKeys(Index))
                    If tKeysChild IsNot Nothing AndAlso tKeysChild.Length > 0 Then

                        ' -- recopie les liens
                        For tIndex1 As Int32 = 0 To tKeysChild.Length - 1
                            Me.mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Articles, TableOfSaleEstimates.Name.Contractors, tCopyDown(tKeys(Index)), tKeysChild(tIndex1), "", sDataContractorsLink.Rows(tCopyDown(tKeys(Index)), tKeysChild(tIndex1))))
                        Next tIndex1
                    End If
                End If
            Next Index
        End Using

        ' -- D√©fini les param√®tres financier et quantitative du dossier
        SetFolderParameters(GetParentCode(ToCode))

        ' -- Actualise les √©l√©ments li√©s √† l'articles (RefreshControls...)
        RefreshControlView()
    End Sub
    Private Sub ElementsPriceDuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean) Implements IElementsPrice(Of ArticleDefinition).DuplicateCode
        Me.DuplicateCode(Code, ToCode, IncludeContractor)
    End Sub

    ''' <summary>
    ''' Shifts the codes of items down - No delete
    ''' </summary>
    ''' <param name="Code">Code in [String]</param>
    ''' <remarks>Changes the codes of an article and the conditions where the sub-file OBJ code</remarks>
    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of ArticleDefinition).ShiftCode
        ' ----------------------------------------------------------
        ' D√©place les codes avant la suppression [Code] ce qui change l'ordre dans le tableau
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)

        ' -- V√©rifie la pr√©sence d'articles
        Dim tKeys As String() = sData.Keys
        If tKeys Is Nothing OrElse tKeys.Length = 0 Then Throw New ExceptionTranslated(Message.StringIsEmpty)

        ' -- D√©calage des codes
        Dim tCopy As New CopyDefinition
        ' ShiftCode fills tCopy with old-to-new codes. Unlike DuplicateCode, there is no second
        ' list here.
        GeneralsMat.ShiftCode(tKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, tCopy, Nothing)

        If tCopy.Count = 0 Then Throw New ExceptionTranslated(Message.UnknownCode, Code)

        tKeys = tCopy.Keys
        ' Each row is renamed through a filter on its old code, with its UpdateCode undo row
        ' recorded before the update.
        For Index As Int32 = 0 To tCopy.Count - 1
            Using tFilters As New FiltersDefinition(sData.Columns)
                tFilters.Add(FilterCondition.Or, "Code", FilterOperator.Equal, tKeys(Index))

                ' -- Cr√©er les nouvelles valeurs
                Using tValues As New ValuesDefinition(sData.Columns)
                    tValues.Add("Code", tCopy(tKeys(Index)))

                    ' -- Changement des codes des articles sous le dossier s√©lectionn√© (Articles)
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Articles, tCopy(tKeys(Index)), "Code", tKeys(Index)))
                    sData.Updates(tFilters, tValues)
                End Using
            End Using
        Next Index

        ' -- Mise √† jour de la parent√© Code -> Parent
        UpdateLink(tKeys, tCopy)

        ' tCopy is not in a Using block, so it is released here, after UpdateLink has read it.
        tCopy.Dispose()

        ' -- Actualise les √©lements associ√©s (RefreshControls ...)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Set the folder settings
    ''' </summary>
    ''' <param name="Code">Code of the article in [String]</param>
    ''' <remarks>Set the attributes of folder with more sub folders, the parent folders or higher the price of the article</remarks>
    Private Sub SetFolderParameters(ByVal Code As String)
        ' ----------------------------------------------------------
        ' Mise √† jour de la table 1 & 2
        ' ----------------------------------------------------------
        If Len(Code) > 0 Then
            ' A folder row is forced to fixed values: HiddenQty True, the default unit, purchase
            ' price 0, Labor False, Quantity 1, Quantity_Multiple 0 and Quantity_Total 1. Only
            ' columns that exist and differ from these values are written. A row already in folder
            ' form is left alone and gets no undo row. An empty code (top level) skips everything,
            ' including the link removal below.
            Using tColumns As New ValuesDefinition(sData.Columns)
                Dim tRow As Row = sData.Rows(Code)
                With tRow
                    ' -- Nom des colonnes √† ne pas modifier car valeur interdites
                    If .ContainsKey("HiddenQty") AndAlso Not .Item4("HiddenQty") Then tColumns.Add("HiddenQty", True)
                    If .ContainsKey("Unit") AndAlso .Item1("Unit") <> GeneralsMat.Translator.GetDefaultUnit() Then tColumns.Add("Unit", GeneralsMat.Translator.GetDefaultUnit())
                    If .ContainsKey("Price_Purchase") AndAlso .Item3("Price_Purchase") <> 0 Then tColumns.Add("Price_Purchase", 0R)
                    If .ContainsKey("Labor") AndAlso .Item4("Labor") Then tColumns.Add("Labor", False)
                    If .ContainsKey("Quantity") AndAlso .Item3("Quantity") <> 1 Then tColumns.Add("Quantity", 1R)
                    If .ContainsKey("Quantity_Multiple") AndAlso .Item3("Quantity_Multiple") <> 0 Then tColumns.Add("Quantity_Multiple", 0R)
                    If .ContainsKey("Quantity_Total") AndAlso .Item3("Quantity_Total") <> 1 Then tColumns.Add("Quantity_Total", 1R)

                    ' HiddenPrice is added only together with another change, so on its own it
                    ' never causes an update.
                    If tColumns.Count > 0 Then

                        ' --- >>> BOF : Traitement de l'Undo avant la modif
                        tColumns.Add("HiddenPrice", True)
                        ' The undo row is recorded before Update runs.
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Articles, Code, tRow))

                        ' -- Modif des valeurs de la nouvelle rang√©e
                        Update(Code, tColumns)
                    Else
                        ' -- Supprime la Row
                        .Dispose()
                    End If
                End With
            End Using

            ' -- Supprime les valeurs pr√©-d√©finies de l'article dans la table des LIENS ,  sur les articles
            If sDataContractorsLink IsNot Nothing Then
                ' A folder keeps no supplier links, so every supplier listed for this code is
                ' removed.
                Dim tKeys As String() = sDataContractorsLink.Keys(Code)
                If tKeys IsNot Nothing AndAlso tKeys.Length > 0 Then

                    ' -- Mise √† jour du mouvement vide pour l'Undo effacer les entr√©es de l'entreprise dans un article
                    For Index As Int32 = 0 To tKeys.Length - 1
                        ' Each link is recorded for undo before the removal below, while its row
                        ' can still be read from the table.
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Articles, TableOfSaleEstimates.Name.Contractors, Code, tKeys(Index), "", sDataContractorsLink.Rows(Code, tKeys(Index))))
                    Next Index

                    ' -- Supprime l'entr√©e de la table
                    sDataContractorsLink.Remove(New String() {Code})
                End If
            End If
            ' -- Supprime l'article des articles LIENS se rapportant aux types
            If mParent.EstimatedSpecifications.sDataArticlesLink IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataArticlesLink.Keys2(Code) IsNot Nothing Then
                ' Keys2(Code) lists the specifications linked to this code. As with suppliers,
                ' each link is recorded for undo and then all of them are removed.
                Dim tKeysParent As String() = mParent.EstimatedSpecifications.sDataArticlesLink.Keys2(Code)

                ' -- Mise √† jour du mouvement pour l'Undo effacer les entr√©es de l'entreprise dans un article
                If tKeysParent IsNot Nothing AndAlso tKeysParent.Length > 0 Then

                    ' -- Mise √† jour du mouvement vide pour l'Undo effacer les types li√©s des articles
                    For Index As Int32 = 0 To tKeysParent.Length - 1
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, tKeysParent(Index), Code, "", mParent.EstimatedSpecifications.sDataArticlesLink.Rows(tKeysParent(Index), Code)))
                    Next

                    ' -- Supprime l'entr√©e de la table
                    mParent.EstimatedSpecifications.sDataArticlesLink.Remove2(New String() {Code})
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Suppress the links of the removed items
    ''' </summary>
    ''' <param name="Result">Code item [List(Of String)]</param>
    ''' <remarks></remarks>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        ' -----------------------------------------------------------------------------------
        ' Suppression des entr√©es
        ' -----------------------------------------------------------------------------------
        ' Supprime les types li√©s s'il y en a 
        If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataArticlesLink IsNot Nothing Then
            ' -- Regarde si des types parents existent
            Dim tKeysSuppress As New List(Of String), tArray As String()
            ' Collects each specification linked to any removed article. The list then drives the
            ' link removal and price refresh below.
            For Index As Int32 = 0 To Result.Count - 1
                tArray = mParent.EstimatedSpecifications.sDataArticlesLink.Keys2(Result(Index))
                If tArray IsNot Nothing Then
                    For Index2 As Int32 = 0 To tArray.Length - 1
                        ' Contains keeps a specification linked to several removed articles from
                        ' being listed, and refreshed, more than once.
                        If tKeysSuppress.Contains(tArray(Index2)) = False Then tKeysSuppress.Add(tArray(Index2))
                    Next Index2
                End If
            Next Index

            ' -- Suppression des types li√©s
            If tKeysSuppress.Count > 0 Then
                ' -- Supprime l'article des articles LIENS se rapportant aux types
                mParent.EstimatedSpecifications.sDataArticlesLink.Remove2(Result.ToArray)

                ' -- Force la r√©initialisation des prix dans la valeur de la formule
                For Index As Int32 = 0 To tKeysSuppress.Count - 1
                    ' Item can return Nothing when the specification itself is gone. Reassigning
                    ' the purchase price makes each remaining specification recompute.
                    Using tEstimatedSpecification As EstimatedSpecificationDefinition = mParent.EstimatedSpecifications.Item(tKeysSuppress(Index))
                        If tEstimatedSpecification IsNot Nothing Then
                            ' -- R√©actualise les prix
                            tEstimatedSpecification.Price_Purchase = tEstimatedSpecification.Price_Purchase
                        End If
                    End Using
                Next Index
            End If
        End If

        ' -- Supprime les entr√©es entreprises
        Try
            ' Errors while removing supplier links are passed on, so the caller does not remove the
            ' article rows. This method records no undo rows for the links it removes.
            If sDataContractorsLink IsNot Nothing Then
                ' -- Supprime l'entr√©e de la table
                sDataContractorsLink.Remove(Result.ToArray)
            End If
        Catch ex As Exception
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Changes the code of an article
    ''' </summary>
    ''' <param name="Code">Source code in [String]</param>
    ''' <param name="ToCode">Destination code in [String]</param>
    ''' <remarks>Changes keys and replaces the target code to the source code </remarks>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of ArticleDefinition).ChangeCode
        ' ----------------------------------------------------------
        ' Deplace les items de [Code] √† [ToCode](√âcrase ToCode s'il existe)
        ' ----------------------------------------------------------

        ' -- La table est en [Lecture Seule]
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.TableIsReadOnly)


        ' -- V√©rifie la pr√©sence d'articles
        Dim tKeys As String() = sData.Keys
        If tKeys Is Nothing OrElse tKeys.Length = 0 Then Throw New ExceptionTranslated(Message.StringIsEmpty)

        ' -- Creation du dictionnaire avec new cle
        Using tCopy As New CopyDefinition
        GeneralsMat.ChangeCode(tKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, tCopy)

        ' An empty copy list means the source code was not found.
        If tCopy.Count = 0 Then Throw New ExceptionTranslated(Message.UnknownCode, Code)

        ' -- Changement des codes d'article dans la table 'Stock'
        tKeys = tCopy.Keys

        ' Rows are renamed as in ShiftCode. Afterwards the parent of the destination gets folder
        ' values, because it now has a child.
        For Index As Int32 = 0 To tCopy.Count - 1
            Using tFilters As New FiltersDefinition(sData.Columns)
                tFilters.Add(FilterCondition.Or, "Code", FilterOperator.Equal, tKeys(Index))

                ' -- Cr√©er les nouvelles valeurs
                Using tValues As New ValuesDefinition(sData.Columns)
                    tValues.Add("Code", tCopy(tKeys(Index)))

                    ' -- Changement des codes des articles sous le dossier s√©lectionn√© (Articles)
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Articles, tCopy(tKeys(Index)), "Code", tKeys(Index)))
                    sData.Updates(tFilters, tValues)
                End Using
            End Using
        Next Index

        ' -- Mise √† jour de la parent√© Code -> Parent
        UpdateLink(tKeys, tCopy)

        End Using

        ' -- Modifie les propri√©t√©s du dossier (compte les sous dossiers, les prix...).
        SetFolderParameters(GetParentCode(ToCode))

        ' -- Actualise les √©lements associ√©s (RefreshControls ...)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Update the link
    ''' </summary>
    ''' <param name="mKeys">Old code in [Array String]</param>
    ''' <param name="Result">New values of keys in [CopyDefinition]</param>
    ''' <remarks></remarks>
    Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        ' -----------------------------------------------------------------------------------
        ' Mise a jour de la parent√© Code -> Parent
        ' Code : source
        ' Result : Values articles = ClO(Code)
        ' -----------------------------------------------------------------------------------

        ' -- R√©actualise 'entree' les cles (Regarde s'ils y'en a)
        Dim tKeys As String() = Nothing, tRow As Row = Nothing
        If mParent.EstimatedSpecifications IsNot Nothing Then
            ' -- R√©actualise 'type/article' les cles (Regarde s'ils y'en a)
            If mParent.EstimatedSpecifications.sDataArticlesLink IsNot Nothing Then
                Using tFilters As New FiltersDefinition(mParent.EstimatedSpecifications.sDataArticlesLink.Columns)
                    ' The filter and the value are seeded from mKeys(0), so mKeys must not be
                    ' empty. Every caller gets here only after checking that its copy list is not
                    ' empty. Inside the loop, index 0 of each is overwritten for every key, so one
                    ' filter and one value set are reused.
                    tFilters.Add(FilterCondition.And, "CodeArticle", FilterOperator.Equal, mKeys(0))

                    Using tValues As New ValuesDefinition(mParent.EstimatedSpecifications.sDataArticlesLink.Columns)
                        tValues.Add("CodeArticle", Result(mKeys(0)))

                        ' Only codes that have specification links are updated and recorded.
                        For Index As Int32 = 0 To mKeys.Length - 1

                            tKeys = mParent.EstimatedSpecifications.sDataArticlesLink.Keys2(mKeys(Index))
                            If tKeys IsNot Nothing Then
                                ' -- Update
                                tFilters(0).Value = mKeys(Index)
                                tValues(0).Value = Result(mKeys(Index))
                                mParent.EstimatedSpecifications.sDataArticlesLink.Updates(tFilters, tValues)

                                ' Each undo row is keyed by the specification code and the new
                                ' article code, and carries the old article code in its row.
                                For Index2 As Int32 = 0 To tKeys.Length - 1
                                    tRow = New Row
                                    tRow.Add("Code", tKeys(Index2))
                                    tRow.Add("CodeArticle", mKeys(Index))

                                    ' -- Sauvegarde les nouvelles Articles dual la table des codes
                                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, tKeys(Index2), Result(mKeys(Index)), "", tRow))
                                Next Index2
                            End If
                        Next Index
                    End Using
                End Using
            End If
        End If


        ' -- R√©actualise 'entreprise' les cles (Regarde s'ils y'en a)
        If sDataContractorsLink IsNot Nothing Then
            ' -- R√©actualise 'entreprise' les cles (Regarde s'ils y'en a)
            Using tFilters As New FiltersDefinition(sDataContractorsLink.Columns)
                tFilters.Add(FilterCondition.And, "Code", FilterOperator.Equal, mKeys(0))

                Using tValues As New ValuesDefinition(sDataContractorsLink.Columns)
                    tValues.Add("Code", Result(mKeys(0)))

                    For Index As Int32 = 0 To mKeys.Length - 1
                        tKeys = sDataContractorsLink.Keys(mKeys(Index))
                        If tKeys IsNot Nothing Then

                            ' -- Update
                            tFilters(0).Value = mKeys(Index)
                            tValues(0).Value = Result(mKeys(Index))
                            sDataContractorsLink.Updates(tFilters, tValues)

                            ' Same scheme for suppliers: each undo row is keyed by the new article
                            ' code and the supplier code, with the old article code in its row.
                            For Index2 As Int32 = 0 To tKeys.Length - 1
                                tRow = New Row
                                tRow.Add("Code", mKeys(Index))
                                tRow.Add("CodeContractor", tKeys(Index2))

                                ' -- Sauvegarde les nouvelles Articles dual la table des codes
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Articles, TableOfSaleEstimates.Name.Contractors, Result(mKeys(Index)), tKeys(Index2), "", tRow))
                            Next Index2
                        End If
                    Next Index
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Adds Diff_Total to Price_Total of every ancestor folder, then to the estimate article total.
    ''' For example, a +5 change on 1-2-3 adds 5 to 1-2, 5 to 1, and 5 through UpdatePrice_Articles.
    ''' A zero difference returns at once. None of these writes records an undo row.
    ''' </summary>
    Friend Sub UpdateParentPrice(ByVal Code As String, ByVal Diff_Total As Double)
        ' ----------------------------------------------------------
        ' Met √† jour le prix des articles dans les dossiers parent
        ' ----------------------------------------------------------

        If Diff_Total = 0 Then Exit Sub

        Dim tParent As String = GetParentCode(Code)
        If Len(tParent) = 0 Then
            ' -- Modifie le prix d'achat dans le devis
            mParent.Generalities.UpdatePrice_Articles(Diff_Total)
        Else
            ' CDbl turns a missing value into 0 before the difference is added.
            Update(tParent, "Price_Total", CDbl(sData.Rows(tParent, "Price_Total")) + Diff_Total)
            UpdateParentPrice(tParent, Diff_Total)
        End If
    End Sub

    ''' <summary>
    ''' Update the picking list between a table and a selection
    ''' </summary>
    ''' <param name="mKeys">key in [Array String]</param>
    ''' <param name="Result">key in [CopyDefinition]</param>
    ''' <remarks>Change keys</remarks>
    Private Sub IncludeLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        ' ----------------------------------------------------------------------------
        ' Inclus les items dans la selections active
        ' ----------------------------------------------------------------------------
        If mIncludeContractor AndAlso sDataContractorsLink IsNot Nothing Then
            ' Only source codes that have supplier links are mapped, and the link table copies
            ' them to the new codes in one call. Nothing is copied when mIncludeContractor is
            ' False.
            Using tCopyDown As New CopyDefinition

                ' -- V√©rifie les codes
                For Index As Int32 = 0 To mKeys.Length - 1
                    ' -- Recherche les sous-dossiers sp√©cifiques
                    If sDataContractorsLink.Keys(mKeys(Index)) IsNot Nothing Then
                        tCopyDown.Add(mKeys(Index), Result(mKeys(Index)))
                    End If
                Next Index

                ' -- Duplique les codes vers les nouveaux codes
                If tCopyDown.Count > 0 Then
                    sDataContractorsLink.Add(tCopyDown)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Return a list of the code with to units
    ''' </summary>
    ''' <param name="Unit">Unit in [String]</param>
    ''' <returns>[Array String]</returns>
    ''' <remarks></remarks>
    Public Function GetCodesWithUnit(ByVal Unit As String) As String()
        Return GetCodesWithUnits(New String() {Unit})
    End Function

    ''' <summary>
    ''' Return a list of the code with to units
    ''' </summary>
    ''' <param name="Units">Units in [Array String]</param>
    ''' <returns>[Array String]</returns>
    ''' <remarks></remarks>
    Public Function GetCodesWithUnits(ByRef Units() As String) As String()
        ' The units are combined with Or, so a code matches when its Unit equals any one of them.
        Using tFilters As New FiltersDefinition
            For Index As Int32 = 0 To Units.Length - 1
                tFilters.Add(FilterCondition.Or, "Unit", FilterOperator.Equal, Units(Index))
            Next Index

            Return sData.GetKeys(tFilters)
        End Using
    End Function

    ''' <summary>
    ''' Shows the article and returns the new code
    ''' </summary>
    ''' <param name="Code">Code of the articles in [String]</param>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public Function ShowArticle(ByVal Code As String) As String
        ' ----------------------------------------------------------
        ' Affichage de la feuille Article
        ' ----------------------------------------------------------
        Try
            ' An unknown code returns the input unchanged.
            Using tArticle As ArticleDefinition = Me.Item(Code)
                If tArticle Is Nothing Then Return Code

                Using NewFDF As New frmArticle(mParent, frmIProperty.enMode._Modify, tArticle.IsFolder)
                    NewFDF.SetValues(tArticle, False)

                    If NewFDF.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' The code is read back from the form's code box because it can be changed
                        ' in the dialog. On Cancel or error the original code is returned.
                        Code = NewFDF.txtCode.Text
                    End If
                    NewFDF.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try

        Return Code
    End Function

    ''' <summary>
    ''' Create and show an article and returns the code as a text
    ''' </summary>
    ''' <param name="CodeParent">Code of parent in [String]</param>
    ''' <returns>[String]</returns>
    ''' <remarks>Changes keys and all columns in the table of articles</remarks>
    Public Function ShowCreateArticle(ByVal CodeParent As String) As String
        ' ----------------------------------------------------------
        ' Cr√©ation et affiche de la feuille sp√©cifi√©e et retourne le code sous forme text
        ' ----------------------------------------------------------
        Dim tReturn As String = ""
        Try
            Dim tNewCodeParent As String = ""
            ' With an empty table CodeParent is ignored and a top-level code is used.
            If Count = 0 Then
                tNewCodeParent = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Else
                If CodeParent.Length > 0 Then
                    ' The search starts from the parent code followed by the delimiter and "0".
                    tNewCodeParent = GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Else
                    tNewCodeParent = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End If
            End If

            ' -- V√©rifie l'existence du code utilisable
            Dim tKeys As String() = Keys
            If tKeys IsNot Nothing Then
                ' Codes already in use are skipped with GetNextCode until a free one is found.
                Do While Array.IndexOf(tKeys, tNewCodeParent) >= 0
                    tNewCodeParent = GetNextCode(tNewCodeParent, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
            End If

            Using New_Articles As New ArticleDefinition(mParent, tNewCodeParent, Nothing)
                If New_Articles Is Nothing Then Throw New ExceptionTranslated(Message.ArticleIsWrongCreate)

                Using mForm As New frmArticle(mParent, frmIProperty.enMode._Create, False)
                    ' -- R√©cup
                    mForm.SetValues(New_Articles, False)
                    If mForm.ShowDialog = DialogResult.OK Then
                        tReturn = New_Articles.Code
                    End If
                    mForm.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        ' "" means the dialog was cancelled or an error was shown.
        Return tReturn
    End Function

    ''' <summary>
    ''' Return a copy of view settings
    ''' </summary>
    ''' <returns>[ViewStyle]</returns>
    ''' <remarks></remarks>
    Public Function GetLayout() As TableViewStyle.ViewStyle Implements IElements(Of ArticleDefinition).GetLayout
        ' ----------------------------------------------------------
        ' Retourne la configuration du graphique
        ' ----------------------------------------------------------
        Dim mReturn As ViewStyle = sData.Layout.Clone
        If mReturn Is Nothing Then mReturn = New ViewStyle
        ' The defaults apply only when the layout has no grid columns. A layout with columns is
        ' returned as stored.
        If mReturn.Data.Grid.Columns.Count = 0 Then
            mReturn.Data.Grid.BreakByLevel0 = True
            mReturn.Data.Grid.MainData = 1
            mReturn.Data.Grid.SecondaryData = -1
        End If
        Return mReturn
    End Function

    ''' <summary>
    ''' Set one control to view 
    ''' </summary>
    ''' <param name="CView">Parameter in [ControlToView]</param>
    ''' <remarks></remarks>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        ' ----------------------------------------------------------
        ' D√©finit un control pour affichage Treeview ou ListView
        ' ----------------------------------------------------------
        If CView Is Nothing Then Exit Sub

        ' The view is initialized on every call but added to the refresh list only once.
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)

        If mUpdateControlView.IndexOf(CView) < 0 Then
            mUpdateControlView.Add(CView)
        End If
    End Sub
    ''' <summary>
    ''' Late-bound overload. The cast fails for an object that is not a ControlToView.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As Object) Implements IElements(Of ArticleDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub

    ''' <summary>
    ''' Set one control from Collector view object
    ''' </summary>
    ''' <param name="CView">Parameter in [CollectorView]</param>
    ''' <remarks></remarks>
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        ' ----------------------------------------------------------
        ' D√©finit une vue graphique Collector
        ' ----------------------------------------------------------
        If CView Is Nothing Then Exit Sub

        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)

        ' A collector view is refreshed through its tree view, which is the object registered.
        If mUpdateControlView.IndexOf(CType(CView.GetTreeView(), ControlToView)) < 0 Then
            mUpdateControlView.Add(CType(CView.GetTreeView(), ControlToView))
        End If
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements IElements(Of ArticleDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub

    ''' <summary>
    ''' Updates all graphic views attached as Treeview or ListView
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub RefreshControlView()
        ' ----------------------------------------------------------
        ' Actualise toute les graphisme activ√©e
        ' ----------------------------------------------------------

        ' -- Modifie les graphismes list√©s
        Dim tUpdate As Boolean = False
        ' Any non-null registered view means the views refresh and the tables skip their own
        ' refresh here.
        For Each tControlView As ControlToView In mUpdateControlView
            If tControlView IsNot Nothing Then
                tUpdate = True
                tControlView.Refresh()
            End If
        Next tControlView

        ' -- Si aucun graphisme n'est sp√©cifi√© alors r√©actualise les tables pour synchronisation avec d'autres Tables
        If Not tUpdate Then
            ' -- Actualise l'affichage du Stock 1
            If sData IsNot Nothing Then sData.Refresh()

            ' -- Actualise l'affichage du Stock 2
            If sDataContractorsLink IsNot Nothing Then sDataContractorsLink.Refresh()

            ' -- Actualise l'affichage du Stock 3
            If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataArticlesLink IsNot Nothing Then mParent.EstimatedSpecifications.sDataArticlesLink.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns a copies graphic views attached as Treeview or ListView
    ''' </summary>
    ''' <returns>[Array ControlToView]</returns>
    ''' <remarks></remarks>
    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of ArticleDefinition).GetUpdateControlView
        ' ToArray gives the caller a separate array, so changes to it do not touch the registered
        ' list.
        Return mUpdateControlView.ToArray
    End Function

    ''' <summary>
    ''' Sets the list of controls used to update the treeview
    ''' </summary>
    ''' <param name="Controls">Controls in [Array ControlToView]</param>
    ''' <remarks></remarks>
    Friend Sub SetUpdateControlView(ByRef Controls As ControlToView()) Implements IElements(Of ArticleDefinition).SetUpdateControlView
        ' ----------------------------------------------------------
        ' D√©finit les graphiques de mise √† jour
        ' ----------------------------------------------------------
        mUpdateControlView.Clear()
        ' The previous list is always cleared, so Nothing or an empty array leaves no views
        ' registered.
        If Controls IsNot Nothing AndAlso Controls.Length > 0 Then
            mUpdateControlView.AddRange(Controls)
        End If
        For Each tControl As ControlToView In mUpdateControlView
            ' Each view is re-initialized against this table and selection set, then refreshed at
            ' once.
            tControl.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            tControl.Refresh()
        Next tControl
    End Sub

#Region "Articles table"
    ' ----------------------------------------------------------
    ' Gestion des colonnes de la table du stock 1 d'Articles
    ' ----------------------------------------------------------

    '''<summary>
    ''' Returns a copy of the list of the columns of the table articles
    '''</summary>
    '''<returns>[Columns]</returns>
    Public Function GetColumns() As Columns Implements IElements(Of ArticleDefinition).GetColumns
        ' ----------------------------------------------------------
        ' Retourne les colonnes + les colonnes du plugins
        ' ----------------------------------------------------------

        ' -- Cr√©er la liste √† retourner
        Dim tReturn As New Columns(sData.Columns.NameOfTable)
        ' The table's own columns come first. Standard columns are appended only when missing, so
        ' a column the table defines keeps its own settings.
        For Index As Int32 = 0 To sData.Columns.Count - 1
            tReturn.Add(sData.Columns(Index))
        Next Index

        With tReturn
            ' -- Code Library
            If .IndexOf("CodeLibrary") < 0 Then
                .Add(New Column With {.Name = "CodeLibrary", .MaxLength = 255, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Reference
            If .IndexOf("Reference") < 0 Then
                .Add(New Column With {.Name = "Reference", .MaxLength = 255, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Title
            If .IndexOf("Title") < 0 Then
                .Add(New Column With {.Name = "Title", .MaxLength = 255, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Description
            If .IndexOf("Description") < 0 Then
                .Add(New Column With {.Name = "Description", .MaxLength = -1, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Unit
            If .IndexOf("Unit") < 0 Then
                .Add(New Column With {.Name = "Unit", .MaxLength = 4, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Hidden : Description cach√©e
            If .IndexOf("Hidden") < 0 Then
                .Add(New Column With {.Name = "Hidden", .Type = ColumnTypeDefinition.TypeBoolean})
            End If

            ' -- HiddenCode : Code cach√©
            If .IndexOf("HiddenCode") < 0 Then
                .Add(New Column With {.Name = "HiddenCode", .Type = ColumnTypeDefinition.TypeBoolean})
            End If

            ' -- HiddenPrice : Prix cach√©
            If .IndexOf("HiddenPrice") < 0 Then
                .Add(New Column With {.Name = "HiddenPrice", .Type = ColumnTypeDefinition.TypeBoolean})
            End If

            ' -- HiddenQty : Quantite cach√©
            If .IndexOf("HiddenQty") < 0 Then
                .Add(New Column With {.Name = "HiddenQty", .Type = ColumnTypeDefinition.TypeBoolean})
            End If

            ' -- Price_Purchase
            If .IndexOf("Price_Purchase") < 0 Then
                .Add(New Column With {.Name = "Price_Purchase", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Labor
            If .IndexOf("Labor") < 0 Then
                .Add(New Column With {.Name = "Labor", .Type = ColumnTypeDefinition.TypeBoolean})
            End If
            ' -- Quantity
            If .IndexOf("Quantity") < 0 Then
                .Add(New Column With {.Name = "Quantity", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Quantity_Multiple
            If .IndexOf("Quantity_Multiple") < 0 Then
                .Add(New Column With {.Name = "Quantity_Multiple", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Quantity_Total
            If .IndexOf("Quantity_Total") < 0 Then
                .Add(New Column With {.Name = "Quantity_Total", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Price_Total
            If .IndexOf("Price_Total") < 0 Then
                .Add(New Column With {.Name = "Price_Total", .Type = ColumnTypeDefinition.TypeNumeric})
            End If


            Return tReturn
        End With
    End Function

#End Region

#Region "Contractors Link table"
    ' ----------------------------------------------------------
    ' Gestion des colonnes de la table du stock 2 de la table de LIAISON Articles/Entreprises
    ' ----------------------------------------------------------

    '''<summary>
    ''' Returns a copy of the list of the columns of the table
    '''</summary>
    '''<returns>[Columns]</returns>
    Public Function GetColumnsContractorsLink() As Columns
        ' ----------------------------------------------------------
        ' Retourne les colonnes + les colonnes du plugins
        ' ----------------------------------------------------------

        ' -- Cr√©er la liste √† retourner
        Dim tReturn As New Columns(sDataContractorsLink.Columns.NameOfTable)
        ' Same scheme as GetColumns, applied to the supplier link table.
        For Index As Int32 = 0 To sDataContractorsLink.Columns.Count - 1
            tReturn.Add(sDataContractorsLink.Columns(Index))
        Next Index

        With tReturn
            ' -- Reference
            If .IndexOf("Reference") < 0 Then
                .Add(New Column With {.Name = "Reference", .MaxLength = 255, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Title
            If .IndexOf("Title") < 0 Then
                .Add(New Column With {.Name = "Title", .MaxLength = 255, .Type = ColumnTypeDefinition.TypeString})
            End If
            ' -- Selected
            If .IndexOf("Selected") < 0 Then
                .Add(New Column With {.Name = "Selected", .Type = ColumnTypeDefinition.TypeBoolean})
            End If
            ' -- Price_Initial
            If .IndexOf("Price_Initial") < 0 Then
                .Add(New Column With {.Name = "Price_Initial", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Price_RateDiscount1
            If .IndexOf("Price_RateDiscount1") < 0 Then
                .Add(New Column With {.Name = "Price_RateDiscount1", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Price_RateDiscount2
            If .IndexOf("Price_RateDiscount2") < 0 Then
                .Add(New Column With {.Name = "Price_RateDiscount2", .Type = ColumnTypeDefinition.TypeNumeric})
            End If
            ' -- Price_Purchase
            If .IndexOf("Price_Purchase") < 0 Then
                .Add(New Column With {.Name = "Price_Purchase", .Type = ColumnTypeDefinition.TypeNumeric})
            End If

            Return tReturn
        End With
    End Function

#End Region

    ''' <summary>
    ''' Return a code of last level
    ''' </summary>
    ''' <param name="Code">Code in [String]</param>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public Function GetEndCode(ByVal Code As String) As String Implements IElements(Of ArticleDefinition).GetEndCode
        Return Library.Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function

    ''' <summary>
    ''' Formats the code with the current parameter
    ''' </summary>
    ''' <param name="Code">Code in [String]</param>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of ArticleDefinition).GetFormatedCode
        ' ----------------------------------------------------------
        ' Retourne le code format√© √† partir d'un code sans format
        ' ----------------------------------------------------------
        Return MakeFormatCode(Code, sData)
    End Function

    ''' <summary>
    ''' Returns a code of parent level
    ''' </summary>
    ''' <param name="Code">Code in [String]</param>
    ''' <returns>[String]</returns>
    ''' <remarks></remarks>
    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of ArticleDefinition).GetParentCode
        ' ----------------------------------------------------------
        ' Retourne le code du niveau parent
        ' ----------------------------------------------------------
        Return Library.Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function
#End Region

End Class
