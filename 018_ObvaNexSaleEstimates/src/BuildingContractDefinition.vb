Imports System.Drawing.Printing
Imports System.Threading
Imports System.Windows.Forms
Imports ObvaNex.Library
Imports ObvaNex.Materials

''' <summary>
''' Building-contract lines of an estimate. Codes are hierarchical and can also be derived from
''' estimate lines through BuildingContract_CodeAffected and BuildingContract_CodeEnd. Edits write
''' undo rows to the parent estimate and refresh every registered view.
''' </summary>
<ComClass()> _
Public Class BuildingContractDefinition
  Implements ObvaNex.Library.IElements(Of BuildingContract_Line)

#Region "Variable"
  Private mParent As SaleEstimates_Class
  Friend sData As ITable1
  Private mSelections As SelectionsDefinition
  Private tResfreshAsynch As Thread

  ''' <summary>
  ''' Contient la liste des contrôles de vue à actualiser quand la collection est modifiée
  ''' </summary>
  ''' <remarks>Les contrôles de vue sont nécessairement de type "ControlToView".</remarks>
  Private mUpdateControlView As New List(Of ObvaNex.Library.ControlToView)
#End Region

#Region "New/Release"
  Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ObvaNex.Library.ITable1)
    If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_ArgumentNul, "Parent")
    If Data Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_ArgumentNul, "Data")
    mParent = Parent
    sData = Data
    ' Selections work on the same data table as the collection.
    mSelections = New ObvaNex.Library.SelectionsDefinition(sData)
  End Sub

  Public Sub Dispose() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Dispose
    ' After Dispose, mParent and sData are Nothing, so any further member call on this instance
    ' fails.
    If tResfreshAsynch IsNot Nothing Then
      If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
      tResfreshAsynch = Nothing
    End If
    If mUpdateControlView IsNot Nothing Then
      mUpdateControlView.Clear()
      mUpdateControlView = Nothing
    End If
    If mSelections IsNot Nothing Then
      mSelections.Dispose()
      mSelections = Nothing
    End If
    sData = Nothing
    mParent = Nothing
    GC.SuppressFinalize(Me)

  End Sub

#End Region

#Region "Propriétés"
  Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of BuildingContract_Line).CodeDelimitation
    Get
      Return sData.CodeDelimitation
    End Get
  End Property

  Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of BuildingContract_Line).CodeFormat
    Get
      Return sData.CodeFormat
    End Get
  End Property

  Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Count
    Get
      Return sData.Count
    End Get
  End Property

  Public Function GetCodeProperty(ByVal Code As String) As ObvaNex.Library.Code Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetCodeProperty
    Return New ObvaNex.Library.Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
  End Function

  Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetKeys
    Return sData.GetKeys(Filters)
  End Function

  Public Function IndexOf(ByVal Code As String) As Integer Implements ObvaNex.Library.IElements(Of BuildingContract_Line).IndexOf
    ' Indexes are positions in the complete list, so linked codes have an index too. Returns -1
    ' when there are no keys.
    Dim Key As String() = KeysComplet
    If Key Is Nothing OrElse Key.Length = 0 Then Return -1
    Return Array.IndexOf(Key, Code)
  End Function

  Default Public ReadOnly Property Item(ByVal Code As String) As ObvaNex.SaleEstimates.BuildingContract_Line Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Item
    Get
      ' An empty code returns Nothing.
      If Code.Length = 0 Then Exit Property
      ' recherche de la ligne à mettre à jour
      If Array.IndexOf(sData.Keys, Code) >= 0 Then
        Dim Row As Row = sData.Rows(Code)
        If Row Is Nothing Then Exit Property
        Return New BuildingContract_Line(Me, Row)
      End If

      ' recherche de la ligne à mettre à jour
      Using Filters As New FiltersDefinition(mParent.EstimatedSpecifications.sData.Columns)
        ' A linked code is matched by splitting it into parent part
        ' (BuildingContract_CodeAffected) and last segment (BuildingContract_CodeEnd). A code
        ' without delimitation is matched against root-level links with an empty affected value.
        If Code.Contains(CodeDelimitation) Then
          Filters.Add("BuildingContract_CodeAffected", GetParentCode(Code))
          Filters.Add("BuildingContract_CodeEnd", GetEndCode(Code))
        Else
          Filters.Add("BuildingContract_CodeAffected", "")
          Filters.Add("BuildingContract_CodeEnd", Code)
        End If
        Dim keyEstimatedSpecifications As String() = mParent.EstimatedSpecifications.GetKeys(Filters)
        If keyEstimatedSpecifications IsNot Nothing AndAlso keyEstimatedSpecifications.Length > 0 Then
          ' If several estimate lines match, the first key returned is used.
          Return New BuildingContract_Line(Me, mParent.EstimatedSpecifications(keyEstimatedSpecifications(0)))
        End If
        Return Nothing
      End Using
    End Get
  End Property

  Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetStringValue
    Return sData.Rows(Code, NameOfColumn).ToString
  End Function

  Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetDoubleValue
    Return Generals.GetDouble(sData.Rows(Code, NameOfColumn))
  End Function

  Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetIntegerValue
    Return Generals.GetInteger(sData.Rows(Code, NameOfColumn))
  End Function

  Public ReadOnly Property Keys() As String() Implements IElements(Of BuildingContract_Line).Keys
    Get
      Return sData.Keys
    End Get
  End Property

  ''' <summary>
  ''' Retourne la collection de lignes complète de la collection(comprenant, sélections et liens).
  ''' </summary>
  ''' <returns>Retourne la collection de lignes complète de la collection</returns>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public ReadOnly Property KeysComplet() As String()
    Get
      ' Merges the collection's own codes with codes derived from linked estimate lines. A
      ' derived code is BuildingContract_CodeAffected & CodeDelimitation &
      ' BuildingContract_CodeEnd. For example, with "." as delimitation, affected "01" and end
      ' "03" give "01.03"; an empty affected value gives "03" alone. Returns Nothing when sData
      ' has no keys.
      Dim mKeysComplet As New ArrayList

      ' Controle
      If sData.Keys Is Nothing Then Return Nothing
      ' Mémorisation de la sélection
      mKeysComplet.AddRange(sData.Keys)

      ' Controle
      ' Il est impossible d'ajouter ou supprimer une ligne de devis dans un contrat de construction

      ' Recherche des liens avec les les devis à calculer et à insérer
      Using Filtre As New FiltersDefinition(mParent.EstimatedSpecifications.sData.Columns)

        ' recherche des lignes d'ouverture
        Filtre.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.NotEqual, "")
        Dim mKeyLink As String() = mParent.EstimatedSpecifications.GetKeys(Filtre)
        If mKeyLink IsNot Nothing AndAlso mKeyLink.Length > 0 Then
          ' Création d'une copy de la collection
          Dim mKeyLinkDefinition As New ArrayList
          mKeyLinkDefinition.AddRange(mKeyLink)
          Dim tmpAffected As String
          Dim tmpCode As String
          Dim indexLink As Integer
          For indexLink = 0 To mKeyLinkDefinition.Count - 1
            ' récupération du code de la ligne de devis à insérer
            tmpAffected = mParent.EstimatedSpecifications.GetStringValue(CStr(mKeyLinkDefinition(indexLink)), _
                                                                         "BuildingContract_CodeAffected")
            ' récupère le code sur la ligne de contrat de construction
            tmpCode = ""
            If tmpAffected IsNot Nothing AndAlso tmpAffected.Length > 0 Then
              tmpCode = tmpAffected & CodeDelimitation
            End If
            tmpCode &= mParent.EstimatedSpecifications.GetStringValue(CStr(mKeyLinkDefinition(indexLink)), "BuildingContract_CodeEnd")
            ' A linked code equal to one of the collection's own codes, or to another linked
            ' code, is listed only once.
            If Not mKeysComplet.Contains(tmpCode) Then mKeysComplet.Add(tmpCode)
          Next
          ' tri la mKeysComplet à l'identique de la collection interne
          mKeysComplet.Sort()
        End If
      End Using

      Return CType(mKeysComplet.ToArray(GetType(String)), String())

    End Get
  End Property

  Private ReadOnly Property IElements_Parent() As Object Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Parent
    Get
      Return mParent
    End Get
  End Property

  Public ReadOnly Property Parent() As SaleEstimates_Class
    Get
      Return mParent
    End Get
  End Property

  Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of BuildingContract_Line).ReadOnly
    Get
      Return sData.ReadOnly
    End Get
  End Property

#End Region

#Region "Rafraichir"
  Public Sub Refresh() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Refresh
    ' Every exception is caught here, so a failing refresh, including one on the background
    ' thread, ends without a message.
    Try
      sData.Refresh()

      ' Rafraichir les contrôles de vue
      RefreshControlView()

    Catch ex As Exception

    End Try

  End Sub

  Public Sub RefreshAsynch() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).RefreshAsynch
    If tResfreshAsynch IsNot Nothing Then
      ' A refresh still running is aborted before a new one starts, so only one background
      ' refresh thread is kept at a time.
      If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
      tResfreshAsynch = Nothing
    End If
    tResfreshAsynch = New Thread(AddressOf Refresh)
    tResfreshAsynch.Start()
  End Sub

  Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of BuildingContract_Line).IsSynch
    Get
      ' A refresh thread that is still alive, including one blocked in a wait, counts as running,
      ' and WaitSynch joins it.
      Return (tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive)
    End Get
  End Property

  Public Sub WaitSynch() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).WaitSynch
    If tResfreshAsynch IsNot Nothing AndAlso tResfreshAsynch.IsAlive Then tResfreshAsynch.Join()

  End Sub

#End Region

#Region "Propriétés"
  Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.IElements(Of BuildingContract_Line).AutoResizeCodeFormat
    Get
      Return sData.AutoResizeCodeFormat
    End Get
  End Property

  Public ReadOnly Property Selections() As SelectionsDefinition Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Selections
    Get
      Return mSelections
    End Get
  End Property

  Public Function GetSelectionsCOM() As Object Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetSelectionsCOM
    Return mSelections
  End Function

#End Region

#Region "Add"
  Public Sub Add(ByVal Code As String) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Add
    Dim NewItem As New BuildingContract_Line(mParent, Code)
    Add(NewItem)
  End Sub

  Public Sub Add(ByRef NewItem As BuildingContract_Line) Implements IElements(Of BuildingContract_Line).Add
    If sData.ReadOnly Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    If NewItem Is Nothing Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_ArgumentNul, "NewItem")
    Dim Code As String = NewItem.Code
    ' The new code is checked against the complete key list, so it cannot take a code already
    ' derived from a linked estimate line.
    Dim mKeys As String() = KeysComplet
    GeneralsMat.AddCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code)
    sData.Add(Code, NewItem.GetRow())
    RefreshControlView()
  End Sub

  Protected Friend Function Add(ByVal AutoRefreshControl As Boolean, ByRef BuildItem As Materials.BuildingContract_Line) As String
    Dim tmpCode As String
    Dim mKeysFolder As String() = sData.Keys
    Dim tmpCodeFolder As String = Generals.GetParentCode(BuildItem.Code, BuildItem.Parent.CodeDelimitation)
    tmpCode = Generals.MakeFormatCode(tmpCodeFolder.Replace(BuildItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)
    ' Ajout des lignes parentes si elles ne sont pas contenues dans le classeur, puis ajout de la ligne
    ' Recherche tous les parents de la sélection
    While tmpCodeFolder.Length > 0 AndAlso (mKeysFolder Is Nothing OrElse Array.IndexOf(mKeysFolder, tmpCode) < 0)
      ' Recherche la ligne parente
      Using LineParent As Materials.BuildingContract_Line = BuildItem.Parent(tmpCodeFolder)
        ' If an ancestor is missing from the source collection, the ancestors added in earlier
        ' passes of this loop stay in sData.
        If LineParent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52347_CodeInde, tmpCodeFolder)
        sData.Add(tmpCode, LineParent.GetRow().Clone())
      End Using
      ' Sauvegarde de la ligne ajoutée pour la fonction d'annulation
      mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.BuildingContract, tmpCode, sData.Rows(tmpCode)))
      ' Code de la ligne parente
      tmpCodeFolder = Generals.GetParentCode(tmpCodeFolder, BuildItem.Parent.CodeDelimitation)
      ' Both codes climb one level in step: tmpCodeFolder keeps the source delimitation for the
      ' lookup in BuildItem.Parent, while tmpCode uses this collection's delimitation for the
      ' lookup in sData.
      tmpCode = Generals.GetParentCode(tmpCode, CodeDelimitation)
    End While

    ' Controle si la ligne existe déjà
    tmpCode = Generals.MakeFormatCode(BuildItem.Code.Replace(BuildItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)
    ' If the target code is already taken, GetNextCode is applied until a free code is found.
    ' The returned code may therefore differ from BuildItem.Code.
    While Not mKeysFolder Is Nothing AndAlso Array.IndexOf(mKeysFolder, tmpCode) >= 0
      tmpCode = Generals.GetNextCode(tmpCode, sData)
    End While

    ' Ajoute la ligne
    Add(AutoRefreshControl, tmpCode, BuildItem)
    Return tmpCode

  End Function

  Public Sub Add(ByVal Code As String, ByRef MaterialBCLineItem As Object)
    ' Entry point for untyped callers: only Materials.BuildingContract_Line is accepted; any
    ' other type raises M52330.
    If TypeOf (MaterialBCLineItem) Is ObvaNex.Materials.BuildingContract_Line Then
      Add(True, Code, CType(MaterialBCLineItem, ObvaNex.Materials.BuildingContract_Line))
    Else
      Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52330_MaterialBCTypeIncorrect, Code)
    End If
  End Sub

  Public Sub Add(ByVal Code As String, ByRef MaterialBCLineItem As Materials.BuildingContract_Line)
    Add(True, Code, MaterialBCLineItem)
  End Sub

  Protected Friend Sub Add(ByVal AutoRefreshControl As Boolean, ByVal Code As String, ByRef MaterialBCLineItem As Materials.BuildingContract_Line)
    ' Controle
    If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    If Code.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_ArgumentNul, "Code")
    If MaterialBCLineItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_ArgumentNul, "MaterialBCLineItem")
    ' Format code
    Dim mKeys As String() = KeysComplet
    GeneralsMat.AddCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code)
    ' The material line's row is cloned into sData, and the undo row records the row as stored
    ' in sData.
    sData.Add(Code, MaterialBCLineItem.GetRow().Clone())
    ' Sauvegarde la ligne ajoutée pour la fonction d'annulation
    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.BuildingContract, Code, sData.Rows(Code)))
    ' Raffraichit la vue des contrôles associés
    If AutoRefreshControl Then RefreshControlView()
  End Sub

#End Region

#Region "Remove"
  Public Sub Remove(ByVal Code As String) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Remove
    Remove(KeysComplet, sData.Keys, Code)
    RefreshControlView()
  End Sub

  Public Sub Remove(ByRef Code As String())
    ' Both key lists are read once and shared by every removal in the loop, followed by a single
    ' view refresh.
    Dim mKeysComplet As String() = KeysComplet
    Dim mKeysFolder As String() = sData.Keys
    Dim indexCode As Integer
    For indexCode = 0 To Code.Length - 1
      Remove(mKeysComplet, mKeysFolder, Code(indexCode))
    Next indexCode
    ' Rafraichi les controles de la vue
    RefreshControlView()
  End Sub

  Public Sub Remove(ByRef ThisItem As BuildingContract_Line) Implements IElements(Of BuildingContract_Line).Remove
    If ThisItem Is Nothing Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_ArgumentNul, "ThisItem")
    Remove(KeysComplet, sData.Keys, ThisItem.Code)

    ' Rafraichi les controles de la vue
    RefreshControlView()
  End Sub

  Private Sub Remove(ByRef mKeysComplet As String(), ByRef mKeysFolder As String(), ByVal Code As String)
    If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    ' Removing from an empty collection raises M52350, even when the code is only a link.
    If mKeysComplet Is Nothing OrElse mKeysComplet.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52350_EmptyFolder)
    If Array.IndexOf(mKeysFolder, Code) >= 0 Then
      ' Supression d'une ligne (ligne ou dossier)
      Dim ListDeletedCode As New Generic.List(Of String)
      ' ListDeletedCode is filled from the complete key list, so it can hold linked codes as
      ' well as the collection's own codes.
      GeneralsMat.RemoveCode(sData, mKeysComplet, "Code", Code, ListDeletedCode)
      ' Controle
      If ListDeletedCode.Count = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52347_CodeInde, Code)
      ' Supprime les liens
      SuppressLink(ListDeletedCode)
      ' Supprime les lignes et la selection si le nombre de lignes dans mKeyComplet est différent de mKeys
      If mKeysComplet.Length > mKeysFolder.Length Then
        ' Seules les lignes de ListDeletedCode qui sont contenues dans mKeys sont supprimmées
        Dim indexCode As Integer
        indexCode = 0
        Do While indexCode < ListDeletedCode.Count
          If Array.IndexOf(mKeysFolder, ListDeletedCode(indexCode)) < 0 Then
            ListDeletedCode.RemoveAt(indexCode)
          Else
            indexCode += 1
          End If
        Loop
      End If

      sData.Remove(ListDeletedCode.ToArray)
      mSelections.Remove(ListDeletedCode.ToArray)
    Else
      ' liaison avec la ligne de devis
      Dim keyFolder As String()
      Using Filters As New FiltersDefinition(mParent.EstimatedSpecifications.sData.Columns)
        If Code.Contains(CodeDelimitation) Then
          Filters.Add("BuildingContract_CodeAffected", GetParentCode(Code))
        Else
          Filters.Add("BuildingContract_CodeAffected", "")
        End If
        Filters.Add("BuildingContract_CodeEnd", GetEndCode(Code))
        keyFolder = mParent.EstimatedSpecifications.GetKeys(Filters)
      End Using
      If keyFolder IsNot Nothing AndAlso keyFolder.Length > 0 Then
        Using LinkFolder As EstimatedSpecificationDefinition = mParent.EstimatedSpecifications(keyFolder(0))
          LinkFolder.SetBuildingContract_Code("", LinkFolder.BuildingContract_CodeEnd)
        End Using
      End If
      ' Supprime les sélections
      mSelections.Remove(Code)
    End If

  End Sub


#End Region

#Region "Update/Updates"

  Friend Overloads Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
    If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    sData.Update(Code, NameOfColumn, Value)
  End Sub

  Friend Overloads Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
    If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    sData.Update(Code, Value)
  End Sub

  Friend Overloads Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
    If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    sData.Updates(Filtre, Values)
  End Sub

#End Region

#Region "+ Modifie code"

  ''' <summary>
  ''' Modifie un code de la collection
  ''' </summary>
  ''' <param name="Code">Code à remplacer</param>
  ''' <param name="ToCode">Nouveau code</param>
  ''' <remarks>
  ''' Si le code "ToCode" est déjà contenu dans la collection, un exception est levé.
  ''' </remarks>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).ChangeCode

    ' Controle
    If sData.ReadOnly Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    Dim Keys As String() = sData.Keys
    If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52350_EmptyFolder)

    ' Remplacement Code des lignes à l'interieur du données
    Dim Result As New CopyDefinition

    ' Result maps each old code to its new code. An empty Result means Code was not found.
    GeneralsMat.ChangeCode(Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Result)

    If Result.Count = 0 Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52347_CodeInde, Code)

    Keys = Result.Keys
    Dim indexCode As Integer
    For indexCode = 0 To Result.Count - 1
      Using Filtre As New ObvaNex.Library.FiltersDefinition(sData.Columns)
        ' Each old code is renamed one at a time through an equality filter on "Code".
        Filtre.Add(FilterCondition.Or, "Code", ObvaNex.Library.FilterOperator.Equal, Keys(indexCode))
        Using Values As New ObvaNex.Library.ValuesDefinition(sData.Columns)
          Values.Add("Code", Result(Keys(indexCode)))

          ' Sauvegarde les propriétés
          mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.BuildingContract, _
                                          Result(Keys(indexCode)), _
                                          "Code", Keys(indexCode)))
          sData.Updates(Filtre, Values)
        End Using
      End Using
    Next

    ' Mise à jour des liens contenus dans la table des rafraichissement des contrôles
    UpdateLink(Keys, Result)

    ' Rafraichir les contrôles de vue
    RefreshControlView()

  End Sub

  Private Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).DuplicateCode
    ' Duplicating codes is not supported by this collection: the call always raises M52102.
    Throw New ExceptionTranslated(Translation.Message.M52102_NoActionPossible)
  End Sub

#End Region

#Region "Décale code"

  ''' <summary>
  ''' Decale tous les codes de la collection
  ''' </summary>
  ''' <param name="Code">Code à partir duquel est effectué le décalage</param>
  ''' <remarks>
  ''' Pour décaler tous les codes de la collection, le code passé en paramètre peut être vide <c>ShiftCode("")</c>.
  ''' Les codes à décaler peuvent être des racines.
  ''' </remarks>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Sub ShiftCode(ByVal Code As String) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).ShiftCode
    ' Controle
    If sData.ReadOnly Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)
    Dim Keys As String() = sData.Keys
    If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52350_EmptyFolder)

    ' Remplacement Code de chaque lignes contenues dans les données
    Dim Result As New CopyDefinition

    ' An empty Code shifts every code in the collection; root codes can be shifted too.
    GeneralsMat.ShiftCode(Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, Result)

    If Result.Count = 0 Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52347_CodeInde, Code)

    Keys = Result.Keys
    Dim indexCode As Integer
    For indexCode = 0 To Result.Count - 1
      Using Filtre As New ObvaNex.Library.FiltersDefinition(sData.Columns)
        Filtre.Add(FilterCondition.Or, "Code", ObvaNex.Library.FilterOperator.Equal, Keys(indexCode))
        Using Values As New ObvaNex.Library.ValuesDefinition(sData.Columns)
          Values.Add("Code", Result(Keys(indexCode)))

          ' Sauvegarde les propriétés
          mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.BuildingContract, _
                                          Result(Keys(indexCode)), _
                                          "Code", Keys(indexCode)))
          ' Same per-code update and undo order as ChangeCode: undo row first, then the rename.
          sData.Updates(Filtre, Values)
        End Using
      End Using
    Next

    ' Mise à jour des liens contenus dans la table des rafraichissement des contrôles
    UpdateLink(Keys, Result)

    ' Rafraichir les contrôles de vue
    RefreshControlView()
  End Sub

#End Region

#Region " + PRIVATE "
  Private Sub SuppressLink(ByRef Result As Generic.List(Of String))
    If mParent.EstimatedSpecifications Is Nothing Then Exit Sub

    ' recherche la ligne correspondante dans la table des liens Folder -> Détail
    Using FilterLink As New FiltersDefinition(mParent.EstimatedSpecifications.sData.Columns)
      ' Result must hold at least one code. Remove throws before calling here when
      ' ListDeletedCode is empty. The filter value is replaced for each deleted code.
      FilterLink.Add(FilterCondition.Or, "BuildingContract_CodeAffected", FilterOperator.Equal, CStr(Result(0)))
      ' puis modifie la ligne
      Using ValLink As New ValuesDefinition(mParent.EstimatedSpecifications.sData.Columns)
        ' Value slots follow the order of the Add calls: ValLink(0) is BuildingContract_CodeEnd
        ' and ValLink(1) is BuildingContract_CodeAffected. The second slot stays "", which
        ' detaches the estimate line.
        ValLink.Add("BuildingContract_CodeEnd", "")
        ValLink.Add("BuildingContract_CodeAffected", "")
        Using FilterLink2 As New FiltersDefinition(mParent.EstimatedSpecifications.sData.Columns)
          FilterLink2.Add("BuildingContract_CodeEnd", "")
          FilterLink2.Add("BuildingContract_CodeAffected", "")
          Dim indexCode As Integer
          For indexCode = 0 To Result.Count - 1
            ' recherche tous les liens impactés par la suppression (soit les lignes enfants)
            FilterLink(0).Value = Result(indexCode)
            Dim Keys As String() = mParent.EstimatedSpecifications.GetKeys(FilterLink)
            If Keys Is Nothing OrElse Keys.Length = 0 Then Continue For
            ' mise à jour de chaque ligne du contrat d'entretien
            Dim indexKeys As Integer
            For indexKeys = 0 To Keys.Length - 1
              ' recherche le nouveau code de fin (comme la ligne n'est pas formatée, on doit utiliser la fonction GetEndCode
              Dim NewEndCode As String = Generals.GetEndCode(Keys(indexKeys), mParent.EstimatedSpecifications.CodeDelimitation)
              ' recherche la premiére ligne libre dans les lignes de contrat de construction
              Dim KeysEstimatedSpecifications As String() = sData.GetKeys(FilterLink2)
              ' The end code is advanced with GetNextValeur while sData still returns a row for
              ' FilterLink2. The detached line then receives an end code found by this search.
              Do While KeysEstimatedSpecifications IsNot Nothing AndAlso KeysEstimatedSpecifications.Length > 0
                NewEndCode = Generals.GetNextValeur(NewEndCode, True, False, True)
                FilterLink2(0).Value = NewEndCode
                KeysEstimatedSpecifications = sData.GetKeys(FilterLink2)
              Loop
              ' puis modifie la ligne en réinitialisant le code de la ligne à supprimer
              ValLink(0).Value = NewEndCode
              mParent.EstimatedSpecifications.Update(Keys(indexKeys), ValLink)
            Next indexKeys
          Next indexCode
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Modifie le code de la table des liens Folder
  ''' </summary>
  ''' <param name="mKeys">Liste des codes courant avant modification du code</param>
  ''' <param name="Result">Liste des nouveaux codes aprés modification du code</param>
  ''' <owner Domain="Client" Code="Devis"></owner>
  Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
    Dim KeysEstimatedSpecifications As String() = Nothing
    ' modification de la table des liens supérieur 
    If mParent.EstimatedSpecifications Is Nothing Then Exit Sub
    ' faut-il exclure les lignes contenu dans la collection ?
    Using mFilterLink As New FiltersDefinition(mParent.EstimatedSpecifications.sData.Columns)
      ' supprime la liaison entre la ligne du contrat de construction et la premiére ligne de devis
      mFilterLink.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, CStr(mKeys(0)))
      Using mValLink As New ValuesDefinition(mParent.EstimatedSpecifications.sData.Columns)
        mValLink.Add("BuildingContract_CodeAffected", Result(mKeys(0)))
        Dim indexCode As Integer
        For indexCode = 0 To mKeys.Length - 1
          ' modifie le code
          mFilterLink(0).Value = mKeys(indexCode)
          'Supprime la liaison entre la ligne du contrat de construction et la ligne d'estimation revendue
          KeysEstimatedSpecifications = mParent.EstimatedSpecifications.sData.GetKeys(mFilterLink)
          ' A Nothing result skips the code. An empty array reaches Updates and records no undo
          ' rows.
          If KeysEstimatedSpecifications Is Nothing Then Continue For
          ' Ensuite modifie le code à la ligne indiquée
          mValLink(0).Value = Result(mKeys(indexCode))
          mParent.EstimatedSpecifications.Updates(mFilterLink, mValLink)
          ' Mise à jour du tableau des modification
          Dim indexJournal As Integer
          For indexJournal = 0 To KeysEstimatedSpecifications.Length - 1
            ' Mise à jour de la ligne du contrat de construction
            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, _
                                            KeysEstimatedSpecifications(indexJournal), _
                                            "BuildingContract_CodeAffected", mKeys(indexCode)))
          Next
        Next
      End Using
    End Using
  End Sub
#End Region

#Region "Information complémentaire"
  ''' <summary>
  ''' Met à jour les prix du parent dans la table des devis
  ''' </summary>
  ''' <param name="Code">Code de la ligne à mettre à jour</param>
  ''' <param name="CodeTVA">Code de la tva de la ligne à impacter</param>
  ''' <param name="Diff_Total">Différence de prix</param>
  ''' <param name="Diff_TotalTTC">Différence de prix TTC</param>
  ''' <param name="Diff_Total_Reserved">Différence de prix réservés</param>
  ''' <param name="Diff_TotalTTC_Reserved">Différence de prix réservés TTC</param>
  ''' <owner Domain="Client" Code="Devis"></owner>
  Friend Sub UpdateParentPrice(ByVal Code As String, _
                               ByVal CodeTVA As Integer, _
                               ByVal Diff_Total As Double, _
                               ByVal Diff_TotalTTC As Double, _
                               ByVal Diff_Total_Reserved As Double, _
                               ByVal Diff_TotalTTC_Reserved As Double)

    ' Obtient le code de la ligne parente
    Dim mCodeParent As String = GetParentCode(Code)
    ' The recursion stops here: a root code has an empty parent code, so the difference has been
    ' carried up to the top.
    If Len(mCodeParent) = 0 Then Exit Sub

    ' obtient l'objet "mElement" contenant le code parent
    ' Rque: inutile de mettre à jour l'index pair la référence n'a pas changé
    Dim mElement As BuildingContract_Line = Me(mCodeParent)

    ' Modifie le prix sur la ligne de BC à partir de la différence obtenue entre la ligne à impacter et la ligne initiale
    Using mVls As New ValuesDefinition(sData.Columns)
    mVls.Add("Price_Total", mElement.Price_Total + Diff_Total)
    mVls.Add("Price_TotalTTC", mElement.Price_TotalTTC + Diff_TotalTTC)
    ' The VAT difference is derived, not passed in. For example, Diff_Total 100 and
    ' Diff_TotalTTC 120 raise Price_TotalVAT by 20. Each ancestor receives the same differences.
    mVls.Add("Price_TotalVAT", mElement.Price_TotalVAT + (Diff_TotalTTC - Diff_Total))
    mVls.Add("Price_Total_Reserved", mElement.Price_Total_Reserved + Diff_Total_Reserved)
    mVls.Add("Price_TotalTTC_Reserved", mElement.Price_TotalTTC_Reserved + Diff_TotalTTC_Reserved)
    mVls.Add("Price_TotalVAT_Reserved", mElement.Price_TotalVAT_Reserved + (Diff_TotalTTC_Reserved - Diff_Total_Reserved))

    ' Mise à jour de la ligne
    Update(mCodeParent, mVls)
    End Using

    ' Répercute la différence de prix sur toutes les lignes parentes
    UpdateParentPrice(mCodeParent, CodeTVA, Diff_Total, Diff_TotalTTC, Diff_Total_Reserved, Diff_TotalTTC_Reserved)

  End Sub

  ''' <summary>
  ''' Affiche la ligne de contrat de construction
  ''' </summary>
  ''' <param name="Code">Code de la ligne de contrat de construction</param>
  ''' <remarks>Le code peut être modifié par l'utilisateur</remarks>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Function ShowBuildingContract(ByVal Code As String) As String
    Try
      Using ElementBuilding As BuildingContract_Line = Me(Code)
        ' Controle
        If ElementBuilding Is Nothing Then Exit Try
        Using fmBC As New frmBuildingContract(mParent, frmIProperty.enMode._Edit, ElementBuilding.IsFolder)
          fmBC.SetValues(ElementBuilding)
          If fmBC.ShowDialog = DialogResult.OK Then
            ' On OK, the code typed in the dialog is returned. On cancel, error, or an unknown
            ' code, the input code is returned unchanged.
            Code = fmBC.txtCode.Text
          End If
          fmBC.Close()
        End Using
      End Using
    Catch ex As Exception
      GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
    End Try
    Return Code
  End Function

  ''' <summary>
  ''' Création d'une nouvelle ligne de contrat de construction
  ''' </summary>
  ''' <param name="CodeParent">Code du dossier dans lequel va être insérer la ligne</param>
  ''' <remarks>Lorsque CodeParent est vide, le contrat de construction est inséré dans le dossier principal.</remarks>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Function ShowCreateBuildingContract(ByVal CodeParent As String) As String
    ' Initialisation
    ShowCreateBuildingContract = ""
    Try
      ' Recherche un code libre si la collection est vide
      Dim mCode As String = ""
      ' When the collection is empty, CodeParent is ignored and the first root code is proposed.
      If Count = 0 Then
        ' première ligne (de la collection ou du dossier de la collection)
        mCode = Generals.GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
      ElseIf CodeParent.Length > 0 Then
        ' cherche une place libre à l'intérieur du parent
        mCode = Generals.GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
      Else
        ' cherche une place libre à l'intérieur de la collection (0)
        mCode = Generals.GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
      End If

      ' Recherche un code libre dans la collection complet (Folder + detail)
      Dim mKeysComplet As String() = KeysComplet
      If mKeysComplet IsNot Nothing Then
        ' The proposal is advanced past every used code, including codes derived from linked
        ' estimate lines.
        Do While Array.IndexOf(mKeysComplet, mCode) >= 0
          mCode = Generals.GetNextCode(mCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
        Loop
      End If

      ' Ouverture de la fenêtre pour le frmProperty
      Using NewElement As New BuildingContract_Line(mParent, mCode)
        ' Controle
        If NewElement Is Nothing Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.M52123_AddBCIncorrect)
        Using fmBC As New frmBuildingContract(mParent, frmIProperty.enMode._Add, False)
          fmBC.SetValues(NewElement)
          ' Ajout de la nouvelle ligne à la collection
          If fmBC.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Returns the line's code only when the dialog is confirmed. Cancel or an error
            ' returns "", and errors are shown in a message box rather than raised.
            ShowCreateBuildingContract = NewElement.Code
          End If
          fmBC.Close()
        End Using
      End Using

    Catch ex As Exception
      GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
    End Try
  End Function


#End Region

#Region "Layout"

  ''' <summary>
  ''' Retourne la vue prédéfinie de la collection
  ''' </summary>
  ''' <returns>Retourne le style de vue par défaut</returns>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Function GetLayout() As TableViewStyle.ViewStyle Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetLayout
    Dim Result As TableViewStyle.ViewStyle = sData.Layout.Clone
    If Result Is Nothing Then Result = New TableViewStyle.ViewStyle
    ' Defaults are applied only when the stored layout has no grid columns; a layout with
    ' columns is returned as it is.
    If Result.Data.Grid.Columns.Count = 0 Then
      Result.Data.Grid.BreakByLevel0 = False
      Result.Data.Grid.MainData = 2
      Result.Data.Grid.SecondaryData = -1
    End If
    Return Result
  End Function

#End Region

#Region "+ IUserControlView"

  ''' <summary>
  ''' Ajoute un contrôle de vue à la liste des contrôles à rafraichir
  ''' </summary>
  ''' <param name="CView">Contrôle de vue associé</param>
  ''' <remarks>La table des devis, qui contient les informations complémentaires, est également ajoutée à la vue pour être rafraichie</remarks>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Sub SetCompletToControlView(ByRef CView As ObvaNex.Library.ControlToView)
    ' Controle
    If CView Is Nothing Then Exit Sub

    With CView
      ' These column names let the view merge linked estimate lines, taken from the estimate
      ' table passed to Initialize, into this collection's tree.
      .AffectedColumn = "BuildingContract_CodeAffected"
      .CodeEndColumn = "BuildingContract_CodeEnd"
      .ReservedColumn = "BuildingContract_Reserved"
      .SubTitle = "BuildingContract_Title"

      ' Mise à jour de la table de liaison
      .Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.EstimatedSpecifications.sData)
    End With
    ' Ajoute le contrôle de vue à la liste
    If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)

  End Sub
  Public Sub SetCompletToControlView(ByRef CView As Object)
    SetCompletToControlView(CType(CView, ObvaNex.Library.ControlToView))
  End Sub

#End Region

#Region "+ CollectorView"

  ''' <summary>
  ''' Ajoute un contrôle de vue pour l'impression
  ''' </summary>
  ''' <param name="CView">Contrôle de vue d'impression</param>
  ''' <remarks>La table des devis, qui contient les informations complémentaires, est également ajoutée à la vue pour être rafraichie</remarks>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Sub SetCompletToCollectorView(ByRef CView As ObvaNex.Library.CollectorView)
    ' Controle
    If CView Is Nothing Then Exit Sub

    With CView
      ' Ouverture des cles de lecture
      .AffectedColumn = "BuildingContract_CodeAffected"
      .CodeEndColumn = "BuildingContract_CodeEnd"
      .ReservedColumn = "BuildingContract_Reserved"
      .SubTitle = "BuildingContract_Title"

      ' Choix des filtres pour les données à imprimée
      .Initialize(sData, _
                  mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, _
                  mSelections, mParent.EstimatedSpecifications.sData, mParent.Printer.Document)
    End With
    ' Ajoute le contrôle de vue à la liste
    If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)

  End Sub
  Public Sub SetCompletToCollectorView(ByRef CView As Object)
    SetCompletToCollectorView(CType(CView, ObvaNex.Library.CollectorView))
  End Sub

#End Region

#Region "+ IUserControlView"

  ''' <summary>
  ''' Ajoute un contrôle de vue à la liste des contrôles à rafraichir
  ''' </summary>
  ''' <param name="CView">Contrôle de vue associé</param>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Sub SetToControlView(ByRef CView As ObvaNex.Library.ControlToView)
    ' Controle
    If CView Is Nothing Then Exit Sub

    ' Mise à jour de la table de liaison
    CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)

    ' Ajout la vue à la liste
    If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)

  End Sub
  Public Sub SetToControlView(ByRef CView As Object) Implements IElements(Of BuildingContract_Line).SetToControlView
    SetToControlView(CType(CView, ObvaNex.Library.ControlToView))
  End Sub

#End Region

#Region "+ CollectorView"

  ''' <summary>
  ''' Ajoute un contrôle de vue pour l'impression
  ''' </summary>
  ''' <param name="CView">Contrôle de vue d'impression</param>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Sub SetToCollectorView(ByRef CView As ObvaNex.Library.CollectorView)
    ' Controle
    If CView Is Nothing Then Exit Sub

    ' Choix des filtres pour les données à imprimée
    With CView
      .Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
    End With
    ' Ajoute le contrôle de vue à la liste
    If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)

  End Sub
  Public Sub SetToCollectorView(ByRef CView As Object) Implements IElements(Of BuildingContract_Line).SetToCollectorView
    SetToCollectorView(CType(CView, ObvaNex.Library.CollectorView))
  End Sub

#End Region

#Region "+ Refresh"

  ''' <summary>
  ''' Rafraichi les contrôles de vue
  ''' </summary>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Protected Friend Sub RefreshControlView()
    ' Rafraichi tous les contrôles de vue
    Dim blnRefresh As Boolean = False
    Dim itm As ObvaNex.Library.ControlToView
    ' Nothing entries are skipped and do not count as attached views.
    For Each itm In mUpdateControlView
      ' Controle
      If itm Is Nothing Then Continue For
      blnRefresh = True
      itm.Refresh()
    Next

    ' Rafraichi seulement la table si aucun controle n'est associé à la collection
    If Not blnRefresh Then
      If sData IsNot Nothing Then sData.Refresh()
      If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sData IsNot Nothing Then mParent.EstimatedSpecifications.sData.Refresh()
    End If

  End Sub

  ''' <summary>
  ''' Retourne la liste des contrôles à actualiser
  ''' </summary>
  Friend Function GetUpdateControlView() As ObvaNex.Library.ControlToView() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetUpdateControlView
    Return mUpdateControlView.ToArray
  End Function

  Friend Sub SetUpdateControlView(ByRef Controls As ObvaNex.Library.ControlToView()) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).SetUpdateControlView
    ' Ajoute la liste
    mUpdateControlView.Clear()
    If Not Controls Is Nothing AndAlso Controls.Length > 0 Then mUpdateControlView.AddRange(Controls)
    ' Rafraichit les contrôles de vue
    For Each itm As ObvaNex.Library.ControlToView In mUpdateControlView
      itm.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
      itm.Refresh()
    Next
  End Sub
#End Region

#Region "GetColumns"
  ''' <summary>
  ''' Retourne la liste des champs de la collection (aucun champ masqué)
  ''' </summary>
  ''' <owner Domain="Client" Code="Projet"></owner>
  Public Function GetColumns() As ObvaNex.Library.Columns Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetColumns
    Dim mColumns As New Columns(sData.Columns.NameOfTable)
    Dim ColplaceHolder As Column
    ' Ajoute chaque colonnes de la table
    For Index As Integer = 0 To sData.Columns.Count - 1
      mColumns.Add(sData.Columns(Index))
    Next
    ' Ajoute certains champs non contenu dans la collection
    If mColumns.IndexOf("Title") < 0 Then ' Désignation (devant être saisie)
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Title"
      ColplaceHolder.MaxLength = 255
      ColplaceHolder.Type = ColumnTypeDefinition._String
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Description") < 0 Then ' Description (devant être saisie)
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Description"
      ColplaceHolder.MaxLength = -1
      ColplaceHolder.Type = ColumnTypeDefinition._String
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Hidden") < 0 Then ' Champ masqué
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Hidden"
      ColplaceHolder.Type = ColumnTypeDefinition._Boolean
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("HiddenCode") < 0 Then 'Champ masqué codes
      ColplaceHolder = New Column
      ColplaceHolder.Name = "HiddenCode"
      ColplaceHolder.Type = ColumnTypeDefinition._Boolean
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("HiddenPrice") < 0 Then 'Champ masqué prix
      ColplaceHolder = New Column
      ColplaceHolder.Name = "HiddenPrice"
      ColplaceHolder.Type = ColumnTypeDefinition._Boolean
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("HiddenQty") < 0 Then 'Champ masqué quantités
      ColplaceHolder = New Column
      ColplaceHolder.Name = "HiddenQty"
      ColplaceHolder.Type = ColumnTypeDefinition._Boolean
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Price_Total") < 0 Then 'Prix Total HT
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Price_Total"
      ColplaceHolder.Type = ColumnTypeDefinition._Double
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Price_TotalVAT") < 0 Then 'Prix Total TVA
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Price_TotalVAT"
      ColplaceHolder.Type = ColumnTypeDefinition._Double
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Price_TotalTTC") < 0 Then 'Prix Total TTC
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Price_TotalTTC"
      ColplaceHolder.Type = ColumnTypeDefinition._Double
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Price_Total_Reserved") < 0 Then 'Prix Drive Ht
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Price_Total_Reserved"
      ColplaceHolder.Type = ColumnTypeDefinition._Double
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Price_TotalVAT_Reserved") < 0 Then 'Prix Drive TVA
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Price_TotalVAT_Reserved"
      ColplaceHolder.Type = ColumnTypeDefinition._Double
      mColumns.Add(ColplaceHolder)
    End If
    If mColumns.IndexOf("Price_TotalTTC_Reserved") < 0 Then 'Prix Drive TTC
      ColplaceHolder = New Column
      ColplaceHolder.Name = "Price_TotalTTC_Reserved"
      ColplaceHolder.Type = ColumnTypeDefinition._Double
      mColumns.Add(ColplaceHolder)
    End If
    Return mColumns

  End Function
#End Region

#Region "GetFormatedCode"
  ''' <summary>
  ''' Retoune le dernier code formaté
  ''' </summary>
  ''' <param name="Code">Code à formater</param>
  ''' <remarks>Retourne le code imposé par la collection en utilisant le code de fin du code passé en paramètre.</remarks>
  ''' <owner Domain="Client" Code="Devis"></owner>
  Public Function GetEndCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetEndCode
    Return ObvaNex.Library.Generals.GetEndCode(Code, sData.CodeDelimitation)
  End Function

  ''' <summary>
  ''' Retoune le dernier code formaté
  ''' </summary>
  ''' <param name="Code">Code à formater</param>
  ''' <remarks>Retourne le code imposé par la collection en utilisant le code de fin du code passé en paramètre.</remarks>
  ''' <owner Domain="Client" Code="Devis"></owner>
  Public Function GetFormatedCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetFormatedCode
    Return ObvaNex.Library.Generals.MakeFormatCode(Code, sData)
  End Function

  ''' <summary>
  ''' Retoune le code du parent hiérarchique de la ligne passée en paramètre
  ''' </summary>
  ''' <param name="Code">Code à formater</param>
  ''' <remarks>Retourne le code formaté du parent du code passé en paramètre.</remarks>
  ''' <owner Domain="Client" Code="Devis"></owner>
  Public Function GetParentCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetParentCode
    ' Returns an empty string for a root code; UpdateParentPrice relies on this to stop.
    Return ObvaNex.Library.Generals.GetParentCode(Code, sData.CodeDelimitation)
  End Function


#End Region

End Class
