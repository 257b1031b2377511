' Manages the contractor links of one article, which are stored in a table shared by all articles
' and taken from the article's parent, keyed by article code plus contractor code. Every change
' checks the table's read-only flag first, and Add rejects unknown articles, unknown contractors
' and duplicate pairs. Adding or removing a selected link, or removing all links, reruns the
' article's Price_Purchase setter with its current value. The Friend overloads taking
' UpdateParentIfSelected let internal callers skip that step. Readers wrap stored rows in new
' Article_Contractors_Link objects on every call.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

<ComClass()> _
Public Class Article_Contractors_Links
    Implements IDisposable


#Region "Data"

  ''' <summary>
  ''' Link table of the parent collection, shared with the other articles rather than copied per
  ''' article; the queries below filter it by this article's code.
  ''' </summary>
  Friend sData As ITable2

#End Region

#Region "Constructors/Destructors"

  ''' <summary>
  ''' The table is read from Parent.Parent, so both the article and its parent's table must exist,
  ''' or construction throws before mParent is set.
  ''' </summary>
  Public Sub New(ByRef Parent As ArticleDefinition)
    If Parent Is Nothing Then Throw New ExceptionTranslated(Message.ErrorNotDefined, "Parent")
    sData = Parent.Parent.sDataContractorsLink
    If sData Is Nothing Then Throw New ExceptionTranslated(Message.ErrorNotDefined, "Library")
    mParent = Parent
  End Sub

  ''' <summary>
  ''' Only drops references; the shared table and its rows are left untouched.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    sData = Nothing
    mParent = Nothing
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "Properties"

  ''' <summary>
  ''' Indique si les données sont en lecture seules (non modifiables)
  ''' </summary>
  Public ReadOnly Property [ReadOnly]() As Boolean
    Get
      Return sData.ReadOnly
    End Get
  End Property

  ''' <summary>
  ''' Propriete du parent du lien
  ''' </summary>
  ''' <returns>ArticleDefinition</returns>
  Public ReadOnly Property Parent() As ArticleDefinition
    Get
      Return mParent
    End Get
  End Property

  Private mParent As ArticleDefinition

#End Region    

#Region "Add"

  ''' <summary>
  ''' Ajout d'un nouveau lien
  ''' </summary>
  Public Function Add(ByVal CodeContractor As String) As Boolean
    ' The temporary link is disposed when Add returns, after its row has been handed to the table.
    Using Link As Article_Contractors_Link = New Article_Contractors_Link(mParent.Parent.Parent, mParent.Code, CodeContractor)
      Return Add(Link)
    End Using    
  End Function

  ''' <summary>
  ''' Ajout d'un nouveau lien
  ''' </summary>
  Public Function Add(ByRef NewLink As Article_Contractors_Link) As Boolean
    ' Public entry, so a selected link always triggers the purchase-price refresh.
    Return Add(NewLink, True)
  End Function

  ''' <summary>
  ''' Ajout d'un nouveau lien
  ''' </summary>
  Friend Function Add(ByRef NewLink As Article_Contractors_Link, ByVal UpdateParentIfSelected As Boolean) As Boolean

    ' Checks run in this order: a read-only table is reported before a missing link, and an
    ' unknown article before an unknown contractor.
    If sData.ReadOnly Then Throw New ExceptionTranslated(Message.ErrorReadOnly)
    If NewLink Is Nothing Then Throw New ExceptionTranslated(Message.ErrorNotDefined, "NewLink")
    If mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New ExceptionTranslated(Message.ErrorNotExistIntoDatabase, NewLink.Code)
    If mParent.Parent.Parent.Contractors.IndexOf(NewLink.CodeContractor) < 0 Then Throw New ExceptionTranslated(Message.ErrorNotExistIntoDatabase, NewLink.CodeContractor)

    ' The duplicate test looks only at contractor codes already linked to this article's code
    ' (mParent.Code).
    If Me.IndexOf(NewLink.CodeContractor) >= 0 Then Throw New ExceptionTranslated(Message.ErrorAlreadyExistIntoDatabaseKey2, NewLink.CodeContractor, NewLink.Code)

    ' A selected link first clears Selected on every link of this article, so at most one stays
    ' selected. A failure of that clearing is raised and the link is not added.
    If NewLink.Selected Then
      ' The filter matches on the Code column alone, so every contractor row of that article is
      ' set to not selected.
      Dim Conditions As FiltersDefinition = New FiltersDefinition(sData.Columns)
      Conditions.Add("Code", NewLink.Code)
      Dim Values As ValuesDefinition = New ValuesDefinition(sData.Columns)
      Values.Add("Selected", False)
      Try
        sData.Updates(Conditions, Values)
      Catch ex As Exception
        Throw
      End Try
    End If

    ' Stored under the pair of NewLink.Code and NewLink.CodeContractor, the same pair Remove uses
    ' as its key.
    sData.Add(NewLink.Code, NewLink.CodeContractor, NewLink.GetRow)
    ' Assigning the property to itself runs its setter again now that the link set has changed;
    ' this is skipped when the link is not selected or the caller passed False.
    If NewLink.Selected And UpdateParentIfSelected Then mParent.Price_Purchase = mParent.Price_Purchase
    Return True

  End Function

#End Region

#Region "Remove"

  ''' <summary>
  ''' Efface tous les liens sur l'article
  ''' </summary>
  Public Sub RemoveAll()
    If sData.ReadOnly Then Throw New ExceptionTranslated(Message.ErrorReadOnly)
    ' Removes every row of this article's code, then reruns the Price_Purchase setter whether or
    ' not any removed link was selected.
    sData.Remove(New String() {mParent.Code})
    mParent.Price_Purchase = mParent.Price_Purchase
  End Sub

  ''' <summary>
  ''' Efface un lien sur l'article
  ''' </summary>
  ''' <param name="CodeContractor">Code du fournisseur a effacer</param>
  Public Sub Remove(ByVal CodeContractor As String)
    ' Builds a link from the two codes only so it can be removed by key; it is disposed
    ' afterwards.
    Using Link As New Article_Contractors_Link(mParent.Parent.Parent, mParent.Code, CodeContractor)
      Remove(Link, True)
    End Using
  End Sub

  ''' <summary>
  ''' Efface un lien sur l'article
  ''' </summary>
  ''' <param name="CodeContractor">Code du fournisseur a effacer</param>
  Friend Sub Remove(ByVal CodeContractor As String, ByVal UpdateParentIfSelected As Boolean)
    Using Link As New Article_Contractors_Link(mParent.Parent.Parent, mParent.Code, CodeContractor)
      Remove(Link, UpdateParentIfSelected)
    End Using
  End Sub

  ''' <summary>
  ''' Efface un lien sur l'article
  ''' </summary>
  ''' <param name="Link">lien (Article_Contractors_Link) a effacer</param>
  Public Sub Remove(ByVal Link As Article_Contractors_Link)
    Remove(Link, True)
  End Sub

  ''' <summary>
  ''' Efface un lien sur l'article
  ''' </summary>
  ''' <param name="Link">lien (Article_Contractors_Link) a effacer</param>
  Friend Sub Remove(ByVal Link As Article_Contractors_Link, ByVal UpdateParentIfSelected As Boolean)    
    If sData.ReadOnly Then Throw New ExceptionTranslated(Message.ErrorReadOnly)
    If Link Is Nothing Then Throw New ExceptionTranslated(Message.ErrorNotDefined, "Link")
    sData.Remove(New KeyDefinition2(Link.Code, Link.CodeContractor))
    ' The price refresh follows the Selected flag of the passed object, not of the row that was
    ' stored.
    If Link.Selected Then
      If UpdateParentIfSelected Then mParent.Price_Purchase = mParent.Price_Purchase
    End If
  End Sub

#End Region

#Region "Update"

  Friend Sub Update(ByVal CodeContractor As String, ByRef Values As ValuesDefinition)
    If sData.ReadOnly Then Throw New ExceptionTranslated(Message.ErrorReadOnly)
    ' Changes only the row for this article and the given contractor.
    sData.Update(mParent.Code, CodeContractor, Values)
  End Sub

  Friend Sub Update(ByVal CodeContractor As String, ByVal NamOfColumn As String, ByVal Value As Object)
    If sData.ReadOnly Then Throw New ExceptionTranslated(Message.ErrorReadOnly)
    sData.Update(mParent.Code, CodeContractor, NamOfColumn, Value)
  End Sub

  ''' <summary>
  ''' The condition alone decides which rows change; nothing here limits them to this article.
  ''' </summary>
  Friend Sub Updates(ByRef Condition As FiltersDefinition, ByRef Values As ValuesDefinition)
    If sData.ReadOnly Then Throw New ExceptionTranslated(Message.ErrorReadOnly)
    sData.Updates(Condition, Values)
  End Sub

#End Region

#Region "Get"

  Public ReadOnly Property Links(ByVal CodeContractor As String) As Article_Contractors_Link
    Get
      ' Returns Nothing when the pair has no row.
      Dim myRow As Row = sData.Rows(mParent.Code, CodeContractor)
      If myRow Is Nothing Then Return Nothing
      Return New Article_Contractors_Link(Me, myRow)
    End Get
  End Property

  Public ReadOnly Property Links() As Article_Contractors_Link()
    Get
      ' Nothing from the table gives Nothing here. Zero rows give an empty array, since List(-1)
      ' has no elements. With three rows, List(2) holds indices 0 to 2.
      Dim myRows As Row() = sData.RowsAllForCode(mParent.Code)
      If myRows Is Nothing Then Return Nothing
      Dim List(myRows.Length - 1) As Article_Contractors_Link
      For i As Integer = 0 To myRows.Length - 1
        List(i) = New Article_Contractors_Link(Me, myRows(i))
      Next
      Return List
    End Get
  End Property

  Public ReadOnly Property Keys() As String()
    Get
      ' Contractor codes linked to this article; IndexOf searches this same list.
      Return sData.Keys(mParent.Code)
    End Get
  End Property

  Public Function GetKeysAll() As KeyDefinition2()
    ' Every key pair in the shared table, covering all articles.
    Return sData.Keys
  End Function

  Public Function GetKeysFrom(ByVal CodeContractor As String) As String()
    ' Queries the shared table by contractor code, independently of this article.
    Return sData.Keys2(CodeContractor)
  End Function

  Public Function IndexOf(ByVal CodeContractor As String) As Integer
    Dim Keys As String() = sData.Keys(mParent.Code)
    ' Nothing and an empty list both give -1. Otherwise Array.IndexOf looks for an exact,
    ' case-sensitive match: with keys {"A","B"}, "B" gives 1 and "b" gives -1.
    If Keys Is Nothing Then Return -1
    If Keys.Length = 0 Then Return -1
    Return Array.IndexOf(Keys, CodeContractor)
  End Function

  Public ReadOnly Property Count() As Integer
    Get
      ' Counts only the rows of this article.
      Return sData.RowsCountForCode(mParent.Code)
    End Get
  End Property

#End Region
    
End Class
