' Manages the links between one owning definition's code and article codes. The links are rows in
' a table shared through the owner's own parent, keyed by owner code plus article code. An
' instance is built over either an EstimatedSpecificationDefinition or a SubWorkDefinition. Every
' operation goes through the Object-typed Parent for Code, Price_Purchase and the lookup
' collections. Mutating calls first check the table's read-only flag, and Add and Remove by
' default push Price_Purchase back into the owner afterwards.
Option Compare Binary
Option Explicit On

Imports ObvaNex.Library.Translation

<ComClass()> _
Partial Public Class EstimatedSpecification_Articles_Links
    Implements IDisposable

    ''' <summary>
    ''' Shared link table whose rows use a two-part key: first the owner's code, then the article
    ''' code.
    ''' </summary>
    Friend sData As Library.ITable2
  
    ''' <summary>
    ''' Takes the table from the owner's parent and fails fast if either is missing. Leaving
    ''' mParent2 empty makes Parent resolve to this owner.
    ''' </summary>
    Public Sub New(ByRef Parent As EstimatedSpecificationDefinition)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Message.cnErroreAssegnazionePuntatore, "Parent")

        sData = Parent.Parent.sDataArticlesLink
        If Me.sData Is Nothing Then Throw New Library.ExceptionTranslated(Message.cnErroreAssegnazionePuntatore, "Library")

        Me.mParent = Parent
        Me.mParent2 = Nothing

    End Sub

    ''' <summary>
    ''' Same as the other constructor, but stores the owner in mParent2, which Parent falls back to
    ''' when mParent is empty.
    ''' </summary>
    Public Sub New(ByRef Parent As SubWorkDefinition)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Message.cnErroreAssegnazionePuntatore, "Parent")

        sData = Parent.Parent.sDataArticlesLink
        If Me.sData Is Nothing Then Throw New Library.ExceptionTranslated(Message.cnErroreAssegnazionePuntatore, "Library")

        Me.mParent = Nothing
        Me.mParent2 = Parent

    End Sub

    ''' <summary>
    ''' Only drops references. Any later call that reaches sData or Parent fails on a null
    ''' reference.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        sData = Nothing
        mParent = Nothing
        mParent2 = Nothing
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Builds the link from the owner's mPlugin and Code, so the new row always belongs to the
    ''' current owner.
    ''' </summary>
    Public Overloads Sub Add(ByVal CodeArticle As String)

        Dim NewLink As EstimatedSpecification_Articles_Link

        NewLink = New EstimatedSpecification_Articles_Link(Me.Parent.mPlugin, Me.Parent.Code, CodeArticle)

        Add(NewLink, True)

    End Sub

    Public Overloads Sub Add(ByRef NewLink As EstimatedSpecification_Articles_Link)

        Me.Add(NewLink, True)

    End Sub

    ''' <summary>
    ''' Checks run in order: writable table, non-null link, owner code known to the grandparent
    ''' collection, article known to the great-grandparent's Articles, then no existing link for
    ''' that article. Callers pass UpdateParent False to skip the price refresh during batches.
    ''' </summary>
    Friend Overloads Sub Add(ByRef NewLink As EstimatedSpecification_Articles_Link, ByVal UpdateParent As Boolean)

        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Message.cnDatabaseSolaLettura)

        If NewLink Is Nothing Then Throw New Library.ExceptionTranslated(Message.cnErroreAssegnazionePuntatore, "NewLink")

        If Me.Parent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New Library.ExceptionTranslated(Message.cnDefinizioneNonTrovata, NewLink.Code)

        If Me.Parent.Parent.Parent.Articles.IndexOf(NewLink.CodeArticle) < 0 Then Throw New Library.ExceptionTranslated(Message.cnDefinizioneNonTrovata, NewLink.CodeArticle)

        If Me.IndexOf(NewLink.CodeArticle) >= 0 Then Throw New Library.ExceptionTranslated(Message.cnElementoGiaPresente, NewLink.CodeArticle, NewLink.Code)

        Me.sData.Add(NewLink.Code, NewLink.CodeArticle, NewLink.GetRow())

        ' Reads the owner's Price_Purchase and assigns it back, so the owner's setter runs after
        ' the link set has changed.
        If UpdateParent Then Me.Parent.Price_Purchase = Me.Parent.Price_Purchase()

    End Sub

    Public Sub RemoveAll()

        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Message.cnDatabaseSolaLettura)

        ' A one-element key holding only the owner code selects every link row of this owner at
        ' once.
        Me.sData.Remove(New String() {CStr(Me.Parent.Code)})

        Me.Parent.Price_Purchase = Me.Parent.Price_Purchase()

    End Sub

    Public Overloads Sub Remove(ByVal CodeArticle As String)

        Me.Remove(Me.Parent.Code, CodeArticle, True)

    End Sub

    Friend Overloads Sub Remove(ByVal CodeArticle As String, ByVal UpdateParent As Boolean)

        Me.Remove(Me.Parent.Code, CodeArticle, UpdateParent)

    End Sub

    Public Overloads Sub Remove(ByVal Link As EstimatedSpecification_Articles_Link)

        Me.Remove(Link.Code, Link.CodeArticle, True)

    End Sub

    ''' <summary>
    ''' Rejects null or empty key parts before deleting the single row named by the pair.
    ''' </summary>
    Friend Overloads Sub Remove(ByVal Code As String, ByVal CodeArticle As String, ByVal UpdateParent As Boolean)

        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Message.cnDatabaseSolaLettura)

        If Code Is Nothing OrElse Code.Length = 0 Then Throw New Library.ExceptionTranslated(Message.cnParametroInesistente, "Code")
        If CodeArticle Is Nothing OrElse CodeArticle.Length = 0 Then Throw New Library.ExceptionTranslated(Message.cnParametroInesistente, "CodeArticle")

        Me.sData.Remove(New Library.KeyDefinition2(Code, CodeArticle))

        If UpdateParent Then Me.Parent.Price_Purchase = Me.Parent.Price_Purchase()

    End Sub

    ''' <summary>
    ''' Both Update overloads address the row by this owner's code plus the given article.
    ''' </summary>
    Friend Sub Update(ByVal CodeArticle As String, ByRef Values As Library.ValuesDefinition)

        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Message.cnDatabaseSolaLettura)

        Me.sData.Update(Me.Parent.Code, CodeArticle, Values)

    End Sub

    Friend Sub Update(ByVal CodeArticle As String, ByVal NamOfColumn As String, ByVal Value As Object)

        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Message.cnDatabaseSolaLettura)

        Me.sData.Update(Me.Parent.Code, CodeArticle, NamOfColumn, Value)

    End Sub

    ''' <summary>
    ''' Applies the values to whatever rows the filter matches, with no implicit restriction to this
    ''' owner.
    ''' </summary>
    Friend Sub Updates(ByRef Condition As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition)

        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Message.cnDatabaseSolaLettura)

        Me.sData.Updates(Condition, Values)

    End Sub

    Public ReadOnly Property Links(ByVal CodeArticle As String) As EstimatedSpecification_Articles_Link
        Get

            Dim Row As Library.Row

            Row = Me.sData.Rows(Me.Parent.Code, CodeArticle)
            If Row Is Nothing Then Return Nothing

            ' Yields Nothing, not an exception, when the owner has no link for the article.
            Return New EstimatedSpecification_Articles_Link(Me, Row)

        End Get
    End Property

    Public ReadOnly Property Links() As EstimatedSpecification_Articles_Link()
        Get

            Dim Rows() As Library.Row
            Dim Result() As EstimatedSpecification_Articles_Link
            Dim i As Integer

            ' Returns Nothing rather than an empty array when the table gives no rows. With three
            ' rows, Result is dimensioned 0 to 2.
            Rows = Me.sData.RowsAllForCode(Me.Parent.Code)
            If Rows Is Nothing Then Return Nothing

            ReDim Result(Rows.Length - 1)
            For i = 0 To Rows.Length - 1
                Result(i) = New EstimatedSpecification_Articles_Link(Me, Rows(i))
            Next i

            Return Result

        End Get
    End Property

    Public ReadOnly Property Keys() As String()
        Get

            Return Me.sData.Keys(Me.Parent.Code)

        End Get
    End Property

    ''' <summary>
    ''' Returns key pairs for all owners in the table, not just this one.
    ''' </summary>
    Public Function GetKeysAll() As Library.KeyDefinition2()

        Return Me.sData.Keys()

    End Function

    Public Function GetKeysFrom(ByVal CodeArticle As String) As String()

        ' Looks up by the second key part, the article code, so the result is not limited to the
        ' current owner.
        Return Me.sData.Keys2(CodeArticle)

    End Function

    ''' <summary>
    ''' Returns the position among this owner's article keys, or -1 when there are none. For
    ''' example, keys {"A1","B2"} and "B2" give 1. The match is case-sensitive.
    ''' </summary>
    Public Function IndexOf(ByVal CodeArticle As String) As Integer

        Dim Keys() As String

        Keys = Me.sData.Keys(Me.Parent.Code)

        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1

        Return Array.IndexOf(Keys, CodeArticle)

    End Function

    Public ReadOnly Property Count() As Integer
        Get

            Return Me.sData.RowsCountForCode(Me.Parent.Code)

        End Get
    End Property

    Public ReadOnly Property Parent() As Object
        Get

            If Me.mParent Is Nothing Then Return Me.mParent2
            Return Me.mParent

        End Get
    End Property

End Class
