Imports System.Threading
Imports System.ComponentModel

Imports ObvaNex.Library

''' <summary>
''' Article collection exposed to COM. It wraps the article table, an optional supplier-link table
''' and the selections, and refreshes the registered views after each change.
''' </summary>
<ComClass()> _
Public Class ArticlesDefinition : Implements IElementsPrice(Of ArticleDefinition)
    Friend sData As ITable1
    Friend sDataContractorsLink As ITable2
    Private mSelections As SelectionsDefinition
    Private mParent As Materials_Class
    Dim mIncludeContractor As Boolean
    Dim mUpdateControlView As New List(Of ControlToView)
    Dim tResfreshAsynch As Thread

    ''' <summary>
    ''' Parent and Data are required. DataContractorsLink may be Nothing, and every member except
    ''' GetColumnsContractorsLink checks for that.
    ''' </summary>
    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As ITable1, ByRef DataContractorsLink As ITable2)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.PROGRAMMATION_ASSIGNATION, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.PROGRAMMATION_ASSIGNATION, "Data")
        mParent = Parent
        sData = Data
        ' The selections work on the same table as this collection.
        mSelections = New SelectionsDefinition(sData)
        sDataContractorsLink = DataContractorsLink
    End Sub

    ''' <summary>
    ''' The background refresh is stopped first, because it reads sData and the views that are
    ''' released below. After Dispose, any member that touches sData, mSelections or mParent fails
    ''' with a NullReferenceException.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        If Not mUpdateControlView Is Nothing Then
            mUpdateControlView.Clear()
            mUpdateControlView = Nothing
        End If
        'Libère mSelections
        If Not mSelections Is Nothing Then
            mSelections.Dispose()
            mSelections = Nothing
        End If
        'Libère sData
        sDataContractorsLink = Nothing
        sData = Nothing
        'Libère mParent
        mParent = Nothing
        System.GC.SuppressFinalize(Me)
    End Sub

#Region "Definition général"
    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.IElements(Of ArticleDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property
    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of ArticleDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property
    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of ArticleDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property
    Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.IElements(Of ArticleDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property
    ''' <summary>
    ''' Built from the current key list, so the result depends on the articles present at the time
    ''' of the call.
    ''' </summary>
    Public Function GetCodeProperty(ByVal Code As String) As Code Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetCodeProperty
        Return New Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function
    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function
    ''' <summary>
    ''' Returns -1 for an empty table as well as for an unknown code.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements ObvaNex.Library.IElements(Of ArticleDefinition).IndexOf
        Dim Keys() As String = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1
        Return Array.IndexOf(Keys, Code)
    End Function
    ''' <summary>
    ''' Returns Nothing for an unknown code. Each call builds a new ArticleDefinition over the row.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As ArticleDefinition Implements ObvaNex.Library.IElements(Of ArticleDefinition).Item
        Get
            Dim TRows As Row
            TRows = sData.Rows(Code)
            If TRows Is Nothing Then Return Nothing
            Return New ArticleDefinition(Me, TRows)
        End Get
    End Property
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetStringValue
        'Renvois le libellé de l'enregistrement trouvé
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetDoubleValue
        Return GetDouble(sData.Rows(Code, NameOfColumn))
    End Function
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetIntegerValue
        Return GetInteger(sData.Rows(Code, NameOfColumn))
    End Function
    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.IElements(Of ArticleDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property
    Private ReadOnly Property IElements_Parent() As Object Implements IElements(Of ArticleDefinition).Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent() As Materials_Class
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of ArticleDefinition).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property
    ''' <summary>
    ''' Exceptions are caught here because Refresh is also the body of the thread started by
    ''' RefreshAsynch, where an unhandled exception would end the process. Callers never see a
    ''' failure.
    ''' </summary>
    Public Sub Refresh() Implements ObvaNex.Library.IElements(Of ArticleDefinition).Refresh
        Try
            'Actualise les données
            sData.Refresh()
            'Actualise les données des liésons
            If Not sDataContractorsLink Is Nothing Then sDataContractorsLink.Refresh()
            'Actualise les contrôles lié au fournisseur
            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only one background refresh is tracked. A thread that is still alive is aborted and
    ''' replaced by a new thread running Refresh.
    ''' </summary>
    Public Sub RefreshAsynch() Implements ObvaNex.Library.IElements(Of ArticleDefinition).RefreshAsynch
        'tResfreshAsynch s'il est en cours d'éxecution
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        'Créer une tache asynchrone
        tResfreshAsynch = New Thread(AddressOf Refresh)
        tResfreshAsynch.Start()
    End Sub
    ''' <summary>
    ''' True when no background refresh was started or its thread has ended.
    ''' </summary>
    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of ArticleDefinition).IsSynch
        Get
            'Si la tache synchrone n'éxiste pas
            If tResfreshAsynch Is Nothing Then Return True
            'Si la tache synchrone déja terminer
            If Not tResfreshAsynch.IsAlive Then Return True
            'Retourne False
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Blocks the caller until a running background refresh ends, and returns at once otherwise.
    ''' </summary>
    Public Sub WaitSynch() Implements ObvaNex.Library.IElements(Of ArticleDefinition).WaitSynch
        'Si la tache asynchrone existe et qu'elle est en cours d'éxecution
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then
                'Attendre la fin
                tResfreshAsynch.Join()
            End If
        End If
    End Sub
    Public ReadOnly Property Selections() As SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of ArticleDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property
    ''' <summary>
    ''' Returns the selections typed as Object for COM callers.
    ''' </summary>
    Public Function GetSelectionsCOM() As Object Implements ObvaNex.Library.IElementsSelections(Of ArticleDefinition).GetSelectionsCOM
        Return mSelections
    End Function
#End Region

#Region "Modification"
    Public Sub Add(ByVal Code As String) Implements ObvaNex.Library.IElements(Of ArticleDefinition).Add
        Me.Add(New ArticleDefinition(mParent, Code, Nothing))
    End Sub
    ''' <summary>
    ''' The read-only check comes before the null check, so a read-only table reports that error
    ''' even for Nothing.
    ''' </summary>
    Public Sub Add(ByRef NewItem As ArticleDefinition) Implements ObvaNex.Library.IElements(Of ArticleDefinition).Add
        Dim TCode As String

        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.PROGRAMMATION_ASSIGNATION, "NewItem")

        TCode = NewItem.Code

        'Créer le nouveau code
        AddCode(Keys, sData.CodeDelimitation, CodeFormat, AutoResizeCodeFormat, TCode)

        'Ajout de l'enregistrement
        sData.Add(TCode, NewItem.GetRow)

        'Rendre la case d'impression de la quantité disponible et la case travail indisponible
        SetFolderParameters(GetParentCode(TCode))

        'Actualise l'afficheur principal
        'Actualise tous les contrôles liés au contener
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Throws RECORD_NONE_RECORD on an empty table and RECORD_NOT_FOUND when nothing matched. Links
    ''' are removed first, then the rows, then the selection entries.
    ''' </summary>
    Public Sub Remove(ByVal Code As String) Implements ObvaNex.Library.IElements(Of ArticleDefinition).Remove
        Dim Keys() As String, mKeys As New List(Of String)

        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)

        'Obtention de toutes les clés à supprimer
        Keys = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NONE_RECORD)
        ' RemoveCode gathers the keys to delete for Code into mKeys. The key list is read once,
        ' before any deletion.
        RemoveCode(sData, Keys, "Code", Code, mKeys)

        'Message d'erreur en cas d'enregistrement non trouvé
        If mKeys.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NOT_FOUND, Code)

        'Supprimer les liaisons à cet articles
        SuppressLink(mKeys)

        'Supprime les articles
        sData.Remove(mKeys.ToArray)

        'Supprime l'article dans la selection
        mSelections.Remove(mKeys.ToArray)

        'Actualise tous les contrôles liés au contener
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Code must not be Nothing. Codes that match nothing are skipped as long as at least one
    ''' matches, and the not-found error lists every requested code.
    ''' </summary>
    Public Sub Remove(ByRef Code() As String)
        Dim Keys() As String, mKeys As New List(Of String)

        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)

        'Obtention de toutes les clés à supprimer
        Keys = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NONE_RECORD)
        For i As Integer = 0 To Code.Length - 1
            RemoveCode(sData, Keys, "Code", Code(i), mKeys)
        Next

        'Message d'erreur en cas d'enregistrement non trouvé
        If mKeys.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NOT_FOUND, Join(Code, ", "))

        'Supprimer les liaisons à cet articles
        SuppressLink(mKeys)

        'Supprime les articles
        sData.Remove(mKeys.ToArray)

        'Supprime l'article dans la selection
        mSelections.Remove(mKeys.ToArray)

        'Actualise tous les contrôles liés au contener
        RefreshControlView()
    End Sub

    Public Sub Remove(ByRef ThisItem As ArticleDefinition) Implements ObvaNex.Library.IElements(Of ArticleDefinition).Remove
        Dim Code As String

        'Traite le paramétre comme une chaine de caractères
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.PROGRAMMATION_ASSIGNATION, "ThisItem")

        'Obtention du code
        Code = ThisItem.Code

        'Supprime l'enregistrement à partir de son code
        Remove(Code)
    End Sub

    ''' <summary>
    ''' The Friend Update methods only write and do not refresh the views. Callers that need the
    ''' display refreshed call RefreshControlView.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)

        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)

        'Modifie l'enregistrement
        sData.Update(Code, NameOfColumn, Value)
    End Sub
    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)

        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)

        'Modifie l'enregistrement
        sData.Update(Code, Value)
    End Sub
    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)

        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)

        'Modifie les enregistrements trouvés
        sData.Updates(Filtre, Values)
    End Sub

    ''' <summary>
    ''' Supplier links are copied by default.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements ObvaNex.Library.IElements(Of ArticleDefinition).DuplicateCode
        DuplicateCode(Code, ToCode, True)
    End Sub
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean) Implements IElementsPrice(Of ArticleDefinition).DuplicateCode
        ' The flag is kept in a field because IncludeLink reads it. It is set before the read-only
        ' check, and it stays in effect after this call returns or throws.
        mIncludeContractor = IncludeContractor
        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)
        'Obtention de toutes les clés à dupliquer
        Dim Keys() As String = sData.Keys
        Dim Result As New CopyDefinition, Result2 As New CopyDefinition

        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NONE_RECORD)
        ' Result maps each source code to the code of its copy, and its entries become the new
        ' rows. Result2 maps existing codes to new codes and is applied to rows already in the
        ' table.
        GeneralsMat.DuplicateCode(Keys, sData.CodeDelimitation, CodeFormat, AutoResizeCodeFormat, Code, ToCode, Result, Result2)
        'Message d'erreur en cas d'enregistrement non trouvé
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NOT_FOUND, Code)

        ' Existing rows and their links are recoded from Result2 before the copies are added.
        If Result2.Count > 0 Then
            'Modifie les données
            Keys = Result2.Keys
            ' Each pass renames one code with a single-condition filter. From here on, Keys holds
            ' Result2's keys, not the table keys.
            For i As Integer = 0 To Result2.Count - 1
                Dim Filter As New FiltersDefinition(sData.Columns)
                Filter.Add(FilterCondition.[Or], "Code", FilterOperator.Equal, Keys(i))
                Dim LValues As New ValuesDefinition(sData.Columns)
                LValues.Add("Code", Result2.Item(Keys(i)))
                sData.Updates(Filter, LValues)
            Next
            'Modifie les liaisons d'article
            UpdateLink(Keys, Result2)
        End If

        'Ajoute les nouveaux enregistrements
        sData.Add(Result)

        'Ajoute les liaisons d'article
        Keys = Result.Keys
        ' Only supplier links are copied, and only when IncludeContractor was True. The works
        ' links of the source are not duplicated.
        IncludeLink(Keys, Result)

        'Rendre la case d'impression de la quantité disponible et la case travail indisponible
        SetFolderParameters(GetParentCode(ToCode))

        'Actualise tous les contrôles liés au contener
        RefreshControlView()
    End Sub
    Public Sub ShiftCode(ByVal Code As String) Implements ObvaNex.Library.IElements(Of ArticleDefinition).ShiftCode
        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)
        'Obtention de toutes les clés à changer de codes
        Dim Keys() As String = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NONE_RECORD)
        Dim Result As New CopyDefinition
        ' No second map is passed. Unlike Add, DuplicateCode and ChangeCode, shifting does not
        ' turn any parent into a folder.
        GeneralsMat.ShiftCode(Keys, sData.CodeDelimitation, CodeFormat, AutoResizeCodeFormat, Code, Result, Nothing)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NOT_FOUND, Code)

        'Modifie les données
        Keys = Result.Keys
        For i As Integer = 0 To Result.Count - 1
            Dim Filter As New FiltersDefinition(sData.Columns)
            Filter.Add(FilterCondition.[Or], "Code", FilterOperator.Equal, Keys(i))
            Dim LValues As New ValuesDefinition(sData.Columns)
            LValues.Add("Code", Result.Item(Keys(i)))
            sData.Updates(Filter, LValues)
        Next

        'Modifie les liaisons d'article
        UpdateLink(Keys, Result)

        'Actualise tous les contrôles liés au contener
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Called with the parent of an article that has just gained a child, which turns that parent
    ''' into a folder. Quantity printing is hidden and the unit goes back to the default. Every
    ''' price, the VAT code, Labor and Quantity_Multiple are zeroed, and its supplier and works
    ''' links are removed. A column is written only when it exists and differs, so a parent that is
    ''' already a folder gets no update. An empty code, as for a top-level article, does nothing.
    ''' </summary>
    Private Sub SetFolderParameters(ByVal Code As String)
        If Len(Code) > 0 Then
            ' The parent code must exist in the table, since TRows is read directly.
            Dim TRows As Row = sData.Rows(Code)
            Dim LValues As New ValuesDefinition(sData.Columns)

            'Rend l'impression de quantité disponible
            If TRows.ContainsKey("HiddenQty") AndAlso Not TRows.Item4("HiddenQty") Then LValues.Add("HiddenQty", True)
            'Rend l'unité par défaut
            If TRows.ContainsKey("Unit") AndAlso TRows.Item("Unit") <> Translator.GetDefaultUnit() Then LValues.Add("Unit", Translator.GetDefaultUnit())
            'Supprimer les prix fournisseurs
            If TRows.ContainsKey("Price_Purchase") AndAlso TRows.Item3("Price_Purchase") <> 0 Then LValues.Add("Price_Purchase", CDbl(0))
            'Rend invisible le prix des travaux d'achat
            If TRows.ContainsKey("Price_RateFG") AndAlso TRows.Item3("Price_RateFG") <> 0 Then LValues.Add("Price_RateFG", CDbl(0))
            'Supprimer les prix des travaux produit
            If TRows.ContainsKey("Price_Production") AndAlso TRows.Item3("Price_Production") <> 0 Then LValues.Add("Price_Production", CDbl(0))
            'Rend invisible le prix des travaux produit
            If TRows.ContainsKey("Price_RateBen") AndAlso TRows.Item3("Price_RateBen") <> 0 Then LValues.Add("Price_RateBen", CDbl(0))
            'Remet à zéro le prix unitaire
            If TRows.ContainsKey("Price_Unit") AndAlso TRows.Item3("Price_Unit") <> 0 Then LValues.Add("Price_Unit", CDbl(0))
            'Applique le taux de TVA par défaut
            If TRows.ContainsKey("Price_CodeVAT") AndAlso TRows.Item2("Price_CodeVAT") <> 0 Then LValues.Add("Price_CodeVAT", CInt(0))
            'Applique le montant par défaut à la TVA
            If TRows.ContainsKey("Price_UnitVAT") AndAlso TRows.Item3("Price_UnitVAT") <> 0 Then LValues.Add("Price_UnitVAT", CDbl(0))
            'Applique le montant par défaut TTC
            If TRows.ContainsKey("Price_UnitTTC") AndAlso TRows.Item3("Price_UnitTTC") <> 0 Then LValues.Add("Price_UnitTTC", CDbl(0))
            'Rend le travail impossible
            If TRows.ContainsKey("Labor") AndAlso TRows.Item4("Labor") <> False Then LValues.Add("Labor", False)
            'Rend le multiple de quantité par défaut
            If TRows.ContainsKey("Quantity_Multiple") AndAlso TRows.Item3("Quantity_Multiple") <> 0 Then LValues.Add("Quantity_Multiple", CInt(0))

            'Applique les modifications
            If LValues.Count > 0 Then Update(Code, LValues)

            'Supprime les liaisons fournisseur
            If Not sDataContractorsLink Is Nothing AndAlso sDataContractorsLink.Keys(Code) IsNot Nothing Then sDataContractorsLink.Remove(New String() {Code})

            'Supprime les liaisons travaux
            If Not mParent.Works.sDataArticlesLink Is Nothing AndAlso mParent.Works.sDataArticlesLink.Keys2(Code) IsNot Nothing Then mParent.Works.sDataArticlesLink.Remove2(New String() {Code})

        End If
    End Sub
    ''' <summary>
    ''' Works linked to the removed articles are collected before their links are deleted, because
    ''' once Remove2 has run, the lookup by article code no longer finds them. WK holds each work
    ''' code once, so a work shared by several removed articles is refreshed only once.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        'Suppression des liaisons travaux
        If Not mParent.Works Is Nothing AndAlso Not mParent.Works.sDataArticlesLink Is Nothing Then
            'Mémorise les clé de travaux à mettre à jour
            Dim WK As New List(Of String), Keys() As String

            For i As Integer = 0 To Result.Count - 1
                Keys = mParent.Works.sDataArticlesLink.Keys2(Result.Item(i))
                If Not Keys Is Nothing Then
                    For j As Integer = 0 To Keys.Length - 1
                        If Not WK.Contains(Keys(j)) Then WK.Add(Keys(j))
                    Next
                End If
            Next

            'Supprime les liaisons
            mParent.Works.sDataArticlesLink.Remove2(Result.ToArray)

            'Mettre à jour les liaisons travaux
            For i As Integer = 0 To WK.Count - 1
                'Met à jour les travaux lié
                Dim mWork As WorkDefinition = mParent.Works.Item(WK(i))
                ' Works that no longer exist are skipped.
                If Not mWork Is Nothing Then mWork.Price_Purchase = mWork.Price_Purchase 'Déclanche le réaffichage des prix fournisseur
            Next
        End If

        'Suppression des liaisons fournisseur
        ' A failure while removing links, here or for works, is raised, so Remove does not go
        ' on to delete the article rows.
        If Not sDataContractorsLink Is Nothing Then sDataContractorsLink.Remove(Result.ToArray)
    End Sub
    ''' <summary>
    ''' Result.Keys are the old codes and its values are the new ones. The rows are renamed first,
    ''' then the links, and then the new parent is turned into a folder.
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements ObvaNex.Library.IElements(Of ArticleDefinition).ChangeCode
        'Vérifie que la table soit disponible en écriture
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LIBRARY_UNABLE_MODIFTAION_READ_ONLY)
        'Obtention de toutes les clés à changer de codes
        Dim Keys() As String = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NONE_RECORD)
        Dim Result As New CopyDefinition
        GeneralsMat.ChangeCode(Keys, sData.CodeDelimitation, CodeFormat, AutoResizeCodeFormat, Code, ToCode, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.RECORD_NOT_FOUND, Code)

        'Modifie les données
        Keys = Result.Keys
        For i As Integer = 0 To Result.Count - 1
            Using Filter As New FiltersDefinition(sData.Columns)
                Filter.Add(FilterCondition.[Or], "Code", FilterOperator.Equal, Keys(i))
                Using LValues As New ValuesDefinition(sData.Columns)
                    LValues.Add("Code", Result.Item(Keys(i)))
                    sData.Updates(Filter, LValues)
                End Using
            End Using
        Next

        'Met à jour les liaisons
        UpdateLink(Keys, Result)

        'Gère le dossier actuelle
        SetFolderParameters(GetParentCode(ToCode))

        'Actualise tous les contrôles liés au contener
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' mKeys must hold at least one code. The filter and the value are built once from mKeys(0),
    ''' and then only their first entry is overwritten for each key. Every caller gets here only
    ''' after checking that its map is not empty.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        'Modifie les liaisons travaux
        If Not mParent.Works Is Nothing AndAlso Not mParent.Works.sDataArticlesLink Is Nothing Then
            Using Filter As New FiltersDefinition(mParent.Works.sDataArticlesLink.Columns), LValues As New ValuesDefinition(mParent.Works.sDataArticlesLink.Columns)
                Filter.Add(FilterCondition.Empty, "CodeArticle", FilterOperator.Equal, mKeys(0))
                LValues.Add("CodeArticle", Result(mKeys(0)))
                For i As Integer = 0 To mKeys.Length - 1
                    ' Only codes that currently have a link are rewritten. The works link stores
                    ' the article in CodeArticle, and the supplier link stores it in Code.
                    If mParent.Works.sDataArticlesLink.Keys2(mKeys(i)) IsNot Nothing Then
                        Filter.Item(0).Value = mKeys(i)
                        LValues.Item(0).Value = Result(mKeys(i))
                        mParent.Works.sDataArticlesLink.Updates(Filter, LValues)
                    End If
                Next
            End Using
        End If

        'Modifie les liaisons fournisseur
        If Not sDataContractorsLink Is Nothing Then
            Using Filter As New FiltersDefinition(sDataContractorsLink.Columns), LValues As New ValuesDefinition(sDataContractorsLink.Columns)
                Filter.Add(FilterCondition.Empty, "Code", FilterOperator.Equal, mKeys(0))
                LValues.Add("Code", Result(mKeys(0)))
                For i As Integer = 0 To mKeys.Length - 1
                    If sDataContractorsLink.Keys(mKeys(i)) IsNot Nothing Then
                        Filter.Item(0).Value = mKeys(i)
                        LValues.Item(0).Value = Result(mKeys(i))
                        sDataContractorsLink.Updates(Filter, LValues)
                    End If
                Next
            End Using
        End If
    End Sub
    Private Sub IncludeLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        'Ajoute les liaisons fournisseur
        If mIncludeContractor AndAlso Not sDataContractorsLink Is Nothing Then
            Using newResult As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If sDataContractorsLink.Keys(mKeys(i)) IsNot Nothing Then
                        newResult.Add(mKeys(i), Result.Item(mKeys(i)))
                    End If
                Next
                If newResult.Count > 0 Then sDataContractorsLink.Add(newResult)
            End Using
        End If
    End Sub
#End Region

    Public Function GetCodesWithUnit(ByVal Unit As String) As String()
        Return GetCodesWithUnits(New String() {Unit})
    End Function
    ''' <summary>
    ''' Units must not be Nothing. Each unit adds an Or condition on Unit.
    ''' </summary>
    Public Function GetCodesWithUnits(ByRef Units() As String) As String()
        Using Filter As New FiltersDefinition
            For i As Integer = 0 To Units.Length - 1
                Filter.Add(FilterCondition.[Or], "Unit", FilterOperator.Equal, Units(i))
            Next
            Return sData.GetKeys(Filter)
        End Using
    End Function


#Region "Interface Utilisateur"
    ''' <summary>
    ''' Returns the code typed in the dialog when it is closed with OK. Otherwise it returns the
    ''' code passed in, also for an unknown code or after an error, which is shown in a message box.
    ''' </summary>
    Public Function ShowArticle(ByVal Code As String) As String
        Try
            Using SArticle As ArticleDefinition = Item(Code)
                If Not SArticle Is Nothing Then
                    Using frmA As New frmArticle(mParent, frmIProperty.enMode.Modify, SArticle.IsFolder)
                        frmA.SetValues(SArticle)
                        If frmA.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = frmA.txtCode.Text
                        frmA.Close()
                    End Using
                End If
            End Using
        Catch ex As Exception
            SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try
        Return Code
    End Function
    ''' <summary>
    ''' Returns the code of the created article, or an empty string when the dialog is cancelled or
    ''' fails. Once the table has rows, CodeParent must not be Nothing.
    ''' </summary>
    Public Function ShowCreateArticle(ByVal CodeParent As String) As String
        Dim FC As String = ""
        Try
            Dim TCode As String = ""

            'Pressélectionne le prochain code
            If Count = 0 Then
                TCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
            ElseIf CodeParent.Length > 0 Then
                TCode = GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
            Else
                TCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
            End If

            'Saute à l'élément suivant s'il existe déja
            Dim Keys() As String = Me.Keys
            If Not Keys Is Nothing Then
                ' Codes already in use are skipped until GetNextCode yields a free one.
                Do Until Array.IndexOf(Keys, TCode) < 0 : TCode = GetNextCode(TCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat) : Loop
            End If

            Using newArticle As New ArticleDefinition(mParent, TCode, Nothing)
                If newArticle Is Nothing Then Throw New ExceptionTranslated(Translation.Message.UNABLE_TO_CREATE_NEW_ITEM)
                Using frmA As New frmArticle(mParent, frmIProperty.enMode.Add, False)
                    frmA.SetValues(newArticle)
                    ' The code is read back from the article, because the dialog may have changed
                    ' it from the proposed TCode.
                    If frmA.ShowDialog() = Windows.Forms.DialogResult.OK Then FC = newArticle.Code
                    frmA.Close()
                End Using
            End Using
        Catch ex As Exception
            SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        Return FC
    End Function
#End Region

#Region "Gestion de la grille"
    ''' <summary>
    ''' A clone is returned, so changes made by the caller do not alter the stored layout. Defaults
    ''' are applied only when the layout defines no grid column.
    ''' </summary>
    Public Function GetLayout() As TableViewStyle.ViewStyle Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetLayout
        Dim Tmp As TableViewStyle.ViewStyle = sData.Layout.Clone
        If Tmp Is Nothing Then Tmp = New TableViewStyle.ViewStyle
        If Tmp.Data.Grid.Columns.Count = 0 Then
            Tmp.Data.Grid.BreakByLevel0 = False
            Tmp.Data.Grid.MainData = 1
            Tmp.Data.Grid.SecondaryData = -1
        End If
        Return Tmp
    End Function
    ''' <summary>
    ''' Registers the view for the refreshes that follow each change. Nothing is ignored, and a view
    ''' is registered only once.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub
    Public Sub SetToControlView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of ArticleDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        ' For a collector, its tree view is what gets registered and refreshed.
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of ArticleDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub
    ''' <summary>
    ''' When no view is registered, the table and the works link are reloaded directly, so the data
    ''' still reflects the change.
    ''' </summary>
    Friend Sub RefreshControlView()
        Dim Ok As Boolean = False
        'Actualise les controles liés au contener
        For Each cG As ControlToView In mUpdateControlView
            If Not cG Is Nothing Then
                Ok = True
                cG.Refresh()
            End If
        Next
        'Si aucun controle n'est lié au contener
        If Not Ok Then
            'Actualise les données
            If Not sData Is Nothing Then sData.Refresh()
            'Actualise les données des liaisons
            If Not mParent.Works Is Nothing AndAlso Not mParent.Works.sDataArticlesLink Is Nothing Then mParent.Works.sDataArticlesLink.Refresh()
        End If
    End Sub
    Friend Function GetUpdateControlView() As ControlToView() Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces all registered views, and Nothing clears the list. Each entry is initialized and
    ''' refreshed at once, so no entry may be Nothing.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls() As ControlToView) Implements ObvaNex.Library.IElements(Of ArticleDefinition).SetUpdateControlView
        'Remise à zéro
        mUpdateControlView.Clear()
        'Si aucun contrôles attache le contener 
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then mUpdateControlView.AddRange(Controls)
        'Actualise les contrôles liés au contener
        For Each cG As ControlToView In mUpdateControlView
            cG.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            cG.Refresh()
        Next
    End Sub
#End Region

#Region "Column Definitions"
    ''' <summary>
    ''' Returns a copy of the table columns, completed with the standard article columns the table
    ''' lacks. A column already in the table keeps its own definition.
    ''' </summary>
    Public Function GetColumns() As Library.Columns Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetColumns
        Dim Columns As New Library.Columns(sData.Columns.NameOfTable)

        'Ajout des colonnes par défaut
        For i As Integer = 0 To sData.Columns.Count - 1 : Columns.Add(sData.Columns(i)) : Next

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Reference") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Reference"
            NewColumn.MaxLength = 255
            NewColumn.Type = Library.ColumnTypeDefinition.String
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Title") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Title"
            NewColumn.MaxLength = 255
            NewColumn.Type = Library.ColumnTypeDefinition.String
            Columns.Add(NewColumn)
        End If

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Description") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Description"
            NewColumn.MaxLength = -1 'text
            NewColumn.Type = Library.ColumnTypeDefinition.String
            Columns.Add(NewColumn)
        End If

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Hidden") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Hidden"
            NewColumn.Type = Library.ColumnTypeDefinition.Bool
            Columns.Add(NewColumn)
        End If

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("HiddenCode") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "HiddenCode"
            NewColumn.Type = Library.ColumnTypeDefinition.Bool
            Columns.Add(NewColumn)
        End If

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("HiddenPrice") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "HiddenPrice"
            NewColumn.Type = Library.ColumnTypeDefinition.Bool
            Columns.Add(NewColumn)
        End If

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Unit") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Unit"
            NewColumn.MaxLength = 4
            NewColumn.Type = Library.ColumnTypeDefinition.String
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_Purchase") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_Purchase"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_RateFG") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_RateFG"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_Production") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_Production"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_RateBen") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_RateBen"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_Unit") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_Unit"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_CodeVAT") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_CodeVAT"
            NewColumn.Type = Library.ColumnTypeDefinition.Int
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_UnitVAT") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_UnitVAT"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Price_UnitTTC") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_UnitTTC"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("HiddenQty") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "HiddenQty"
            NewColumn.Type = Library.ColumnTypeDefinition.Bool
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Labor") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Labor"
            NewColumn.Type = Library.ColumnTypeDefinition.Bool
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Quantity_Multiple") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Quantity_Multiple"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If

        Return Columns
    End Function
    ''' <summary>
    ''' Same as GetColumns for the supplier-link table. It fails when the constructor received
    ''' Nothing for that table.
    ''' </summary>
    Public Function GetColumnsContractorsLink() As Library.Columns
        Dim Columns As New Library.Columns(sDataContractorsLink.Columns.NameOfTable)

        'Ajout des colonnes par défaut
        For i As Integer = 0 To sDataContractorsLink.Columns.Count - 1 : Columns.Add(sDataContractorsLink.Columns(i)) : Next

        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Reference") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Reference"
            NewColumn.MaxLength = 255
            NewColumn.Type = Library.ColumnTypeDefinition.String
            Columns.Add(NewColumn)
        End If
        'Vérifie que la nouvelle colonne n'existe pas
        If Columns.IndexOf("Title") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Title"
            NewColumn.MaxLength = 255
            NewColumn.Type = Library.ColumnTypeDefinition.String
            Columns.Add(NewColumn)
        End If
        If Columns.IndexOf("Selected") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Selected"
            NewColumn.Type = Library.ColumnTypeDefinition.Bool
            Columns.Add(NewColumn)
        End If

        'Ajout des colonne pour le prix
        If Columns.IndexOf("Price_Initial") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_Initial"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        If Columns.IndexOf("Price_RateDiscount1") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_RateDiscount1"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        If Columns.IndexOf("Price_RateDiscount2") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_RateDiscount2"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If
        If Columns.IndexOf("Price_Purchase") < 0 Then
            Dim NewColumn As New Column
            NewColumn.Name = "Price_Purchase"
            NewColumn.Type = Library.ColumnTypeDefinition.Double
            Columns.Add(NewColumn)
        End If

        Return Columns
    End Function

#End Region

#Region "Fonctions de codes"
    ''' <summary>
    ''' These helpers use the table's own delimiter.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetEndCode
        Return Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function
    Public Function GetFormatedCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetFormatedCode
        Return MakeFormatCode(Code, sData)
    End Function
    Public Function GetParentCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of ArticleDefinition).GetParentCode
        Return Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function
#End Region
End Class
