''' <summary>
''' Manages the contractor links of one article, stored as rows of a table keyed by article code and
''' contractor code and taken from the article's parent. Add and Remove check the table's read-only
''' flag and the codes. Before a selected link is added, the other links of the same article are
''' unselected. Adding or removing a selected link, and clearing all links, reassigns the article's
''' Price_Purchase to itself. Getters filter the shared table by the article's code and build new
''' link objects on every call.
''' </summary>
<ComClass()>
Public Class Article_Contractors_Links
    Implements IDisposable
    ''' <summary>
    ''' Table of links for every article, not only this one, so reads must filter by the article's
    ''' code; Dispose drops the reference without disposing the table.
    ''' </summary>
    Friend sData As Library.ITable2

    Public Sub New(ByRef Parent As ArticleDefinition)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Parent")

        ' The table comes from the article's parent, so every article's link list works on the
        ' same table.
        Me.sData = Parent.Parent.sDataContractorsLink
        ' Fails when the parent collection has no link table, before any state is stored.
        If Me.sData Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Library")

        Me.mParent = Parent
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.sData = Nothing
        Me.mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region " Propriétés "
    Public ReadOnly Property Parent() As ArticleDefinition
        Get
            Return Me.mParent
        End Get
    End Property
    Private mParent As ArticleDefinition

    Public ReadOnly Property [ReadOnly]() As Boolean
        Get
            Return Me.sData.ReadOnly
        End Get
    End Property

#End Region

#Region " Ajouts "

    Public Sub Add(ByVal CodeContractor As String)
        ' Builds the link from the article's own code and goes through the checking overload with
        ' the parent update turned on.
        Me.Add(New Article_Contractors_Link(Me.mParent.mSaleEstimates, Me.mParent.Code, CodeContractor), True)
    End Sub

    Public Sub Add(ByRef NewLink As Article_Contractors_Link)
        Me.Add(NewLink, True)
    End Sub

    ''' <summary>
    ''' Friend overload: callers that set the purchase price themselves pass False so the price is
    ''' not reassigned twice.
    ''' </summary>
    Friend Sub Add(ByRef NewLink As Article_Contractors_Link, ByVal UpdateParentIfSelected As Boolean)
        ' Ajoute une cotation

        ' Vérifie que l'on a les droits de modification
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)

        ' Vérifie les données
        If NewLink Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "NewLink")
        ' The link's article code must exist in the article collection, otherwise CodeNotFound is
        ' thrown with that code.
        If Me.mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.CodeNotFound, NewLink.Code)
        ' The contractor code must be a known contractor of the sale estimates.
        If Me.mParent.Parent.Parent.Contractors.IndexOf(NewLink.CodeContractor) < 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.CodeNotFound, NewLink.CodeContractor)
        ' Duplicate check looks only at the contractor codes of this article, so the same
        ' contractor may still be linked to other articles.
        If Me.IndexOf(NewLink.CodeContractor) >= 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.AlreadyExist, NewLink.CodeContractor, NewLink.Code)

        ' Déselectionne le sélectionné précedent
        If NewLink.Selected Then
            ' Clears Selected on every row of the article before inserting, so the new link ends
            ' up as the article's only selected one; doing it after the insert would clear the new
            ' row too.
            Using Filtres As New ObvaNex.Library.FiltersDefinition(Me.sData.Columns)
                Filtres.Add("Code", NewLink.Code)
                Using Valeurs As New Library.ValuesDefinition(Me.sData.Columns)
                    Valeurs.Add("Selected", False)
                    Me.sData.Updates(Filtres, Valeurs)
                End Using
            End Using
        End If
        ' The row is stored under the pair (article code, contractor code), with the other column
        ' values taken from the link's GetRow.
        Me.sData.Add(NewLink.Code, NewLink.CodeContractor, NewLink.GetRow)

        ' Sélectionne le nouveau ?
        If NewLink.Selected And UpdateParentIfSelected Then
            ' Assigning the property its own value runs its setter again, so the article reacts to
            ' the new selection.
            Me.mParent.Price_Purchase = Me.mParent.Price_Purchase
        End If

    End Sub

#End Region

#Region " Suppression "

    Public Sub RemoveAll()
        'Supprime toutes les cotations d'un Article
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        ' Removes every row whose first key is this article's code, then reassigns the price
        ' whether or not a selected link was among them.
        sData.Remove(New String() {Me.mParent.Code})
        Me.mParent.Price_Purchase = Me.mParent.Price_Purchase
    End Sub

    Public Sub Remove(ByVal CodeContractor As String)
        Me.Remove(New Article_Contractors_Link(Me.mParent.mSaleEstimates, Me.mParent.Code, CodeContractor), True)
    End Sub
    ''' <summary>
    ''' Lets internal callers remove by contractor code without reassigning the article's price.
    ''' </summary>
    Friend Sub Remove(ByVal CodeContractor As String, ByVal UpdateParent As Boolean)
        Me.Remove(New Article_Contractors_Link(Me.mParent.mSaleEstimates, Me.mParent.Code, CodeContractor), UpdateParent)
    End Sub

    Public Sub Remove(ByVal Link As Article_Contractors_Link)
        Me.Remove(Link, True)
    End Sub
    Friend Sub Remove(ByVal Link As Article_Contractors_Link, ByVal UpdateParentIfSelected As Boolean)
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)

        If Link Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Link")
        ' Removes exactly one row, the one keyed by the link's own article code and contractor
        ' code.
        Me.sData.Remove(New Library.KeyDefinition2(Link.Code, Link.CodeContractor))
        If Link.Selected And UpdateParentIfSelected Then
            ' Only a selected link affects the price, so removing an unselected one leaves
            ' Price_Purchase untouched.
            Me.mParent.Price_Purchase = Me.mParent.Price_Purchase
        End If
    End Sub

#End Region

#Region " Mise à jour "

    Friend Sub Update(ByVal CodeContractor As String, ByRef Values As Library.ValuesDefinition)
        ' Met à jour une cotation
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        ' Writes to the row of this article and the given contractor; unlike Add and Remove, it
        ' never reassigns the price.
        Me.sData.Update(Me.mParent.Code, CodeContractor, Values)
    End Sub

    Friend Sub Update(ByVal CodeContractor As String, ByVal NamOfColumn As String, ByVal Value As Object)
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        Me.sData.Update(Me.mParent.Code, CodeContractor, NamOfColumn, Value)
    End Sub

    Friend Sub Updates(ByRef Condition As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition)
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        ' The filter is applied as given, so it reaches other articles' rows unless it includes
        ' the Code column.
        Me.sData.Updates(Condition, Values)
    End Sub

#End Region

#Region " Get "

    Public ReadOnly Property Links(ByVal CodeContractor As String) As Article_Contractors_Link
        Get
            Dim Data As Library.Row = sData.Rows(Me.mParent.Code, CodeContractor)
            ' A missing pair returns Nothing rather than throwing.
            If Data Is Nothing Then Return Nothing Else Return New Article_Contractors_Link(Me, Data)
        End Get
    End Property

    Public ReadOnly Property Links() As Article_Contractors_Link()
        Get
            ' Each call wraps the rows in new link objects, so two reads never return the same
            ' instances; no rows gives Nothing, not an empty array.
            Dim Data() As ObvaNex.Library.Row = Me.sData.RowsAllForCode(Me.mParent.Code)
            If Data Is Nothing Then Return Nothing
            Dim list(Data.Length - 1) As Article_Contractors_Link
            For i As Integer = 0 To Data.Length - 1
                list(i) = New Article_Contractors_Link(Me, Data(i))
            Next
            Return list
        End Get
    End Property

    Public ReadOnly Property Keys() As String()
        Get
            ' Contractor codes linked to this article.
            Return Me.sData.Keys(Me.mParent.Code)
        End Get
    End Property

    Public Function GetKeysAll() As Library.KeyDefinition2()
        ' Every key pair in the table, across all articles.
        Return Me.sData.Keys
    End Function
    Public Function GetKeysFrom(ByVal CodeContractor As String) As String()
        Return Me.sData.Keys2(CodeContractor)
    End Function

    Public Function IndexOf(ByVal CodeContractor As String) As Integer
        Dim k As String() = Me.sData.Keys(Me.mParent.Code)
        If k Is Nothing OrElse k.Length = 0 Then Return -1
        ' The position is within this article's contractor codes; when there are none the result
        ' is -1.
        Return Array.IndexOf(Of String)(k, CodeContractor)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return sData.RowsCountForCode(Me.mParent.Code)
        End Get
    End Property

#End Region

End Class
