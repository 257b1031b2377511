' Manages the work links of one parent, which is either an estimated specification or a sub-work.
' The links are rows of a two-key table taken from the parent's owning collection, keyed by the
' parent code and the linked work code. Each constructor keeps exactly one of the two parent
' kinds, and every other member reaches it through the late-bound Parent property. Adding checks
' that both codes exist, that the link is new and that it closes no loop of links. Removing drops
' sub-works left with no links, and Add and Remove can reassign Price_Purchase to itself so the
' parent's setter runs again.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library

<ComClass()> _
Partial Public Class EstimatedSpecification_Works_Links
    Implements IDisposable

    ''' <summary>
    ''' Link table shared through the parent's owning collection. Every query here filters it by
    ''' Parent.Code, except GetKeysAll and GetKeysFrom.
    ''' </summary>
    Friend sData As ITable2

    Public Sub New(ByRef Parent As EstimatedSpecificationDefinition)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.KO_LeftCollection, "Parent")
        End If
        ' The table comes from the parent's own Parent, so a parent without an owning collection
        ' fails on this line before the Library check.
        sData = Parent.Parent.sDataWorksLink
        If sData Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.KO_LeftCollection, "Library")
        End If
        mParent = Parent
        mParent2 = Nothing
    End Sub

    Public Sub New(ByRef Parent As SubWorkDefinition)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.KO_LeftCollection, "Parent")
        End If
        sData = Parent.Parent.sDataWorksLink
        If sData Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.KO_LeftCollection, "Library")
        End If
        ' Only one parent field is ever set; Parent returns whichever one is not Nothing.
        mParent = Nothing
        mParent2 = Parent
    End Sub




    ''' <summary>
    ''' Only clears references. The table belongs to the owning collection and is not disposed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        sData = Nothing
        mParent = Nothing
        mParent2 = Nothing
        GC.SuppressFinalize(Me)
    End Sub


#Region "Add"
    Public Sub Add(ByVal CodeWork As String)
        ' The new link takes the sale estimates and code of the current parent, so it always
        ' points from this parent to CodeWork.
        Add(New EstimatedSpecification_Works_Link(Parent.mSaleEstimates, Parent.Code, CodeWork), True)
    End Sub


    Public Sub Add(ByRef NewLink As EstimatedSpecification_Works_Link)
        Add(NewLink, True)
    End Sub

    Friend Sub Add(ByRef NewLink As EstimatedSpecification_Works_Link, ByVal UpdateParent As Boolean)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.KO_ReadOnly)
        If NewLink Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.KO_LeftCollection, "NewLink")
        End If
        ' The checks run in order, and the row is written only after all of them pass, so a failed
        ' Add leaves the table unchanged.
        If Parent.Parent.IndexOf(NewLink.Code) < 0 Then
            Throw New ExceptionTranslated(Translation.Message.VV_IsNotACode_1Param, NewLink.Code)
        End If
        If Not Parent.Parent.IsSubWork(NewLink.CodeWork) Then
            Throw New ExceptionTranslated(Translation.Message.VV_IsNotACode_1Param, NewLink.CodeWork)
        End If
        If IndexOf(NewLink.CodeWork) >= 0 Then
            Throw New ExceptionTranslated(Translation.Message.VV_ExistingCodeOtherCode_2Param, NewLink.CodeWork, NewLink.Code)
        End If
        Dim p As New List(Of String)
        p.Add(NewLink.Code)
        ' The search starts with the new link's code already listed. For example, adding A to B
        ' while B already links to A returns "A", and the add is refused.
        Dim NoCircularRef As String = NoCircularReference(p, NewLink.CodeWork)
        If Len(NoCircularRef) > 0 Then
            Throw New ExceptionTranslated(Translation.Message.VV_CircularRef_1Param, NoCircularRef)
        End If
        sData.Add(NewLink.Code, NewLink.CodeWork, NewLink.GetRow)
        ' Reassigning the property to its own value runs its setter again after the link set has
        ' changed.
        If UpdateParent Then Parent.Price_Purchase = Parent.Price_Purchase
    End Sub

    ''' <summary>
    ''' Depth-first walk from TestCode through the WorksLink keys of each definition. It returns the
    ''' first code that is already on the current path, or an empty string when no loop exists.
    ''' </summary>
    Private Function NoCircularReference(ByRef ListPrecedentWork As List(Of String), ByVal TestCode As String) As String
        If ListPrecedentWork.IndexOf(TestCode) >= 0 Then Return TestCode
        ' Once the path holds more than 999 codes, it throws and names the starting code instead
        ' of recursing further.
        If ListPrecedentWork.Count > 999 Then Throw New ExceptionTranslated(Translation.Message.KO_StackOverflow_1Param, ListPrecedentWork(0))
        ListPrecedentWork.Add(TestCode)
        Dim sw As EstimatedSpecificationDefinition = Parent.Parent(TestCode)
        Dim s() As String
        ' A code with no definition, or with no links, ends that branch of the walk.
        If Not sw Is Nothing AndAlso Not sw.WorksLink Is Nothing AndAlso sw.WorksLink.Count > 0 Then
            s = sw.WorksLink.Keys
            For i As Integer = 0 To s.Length - 1
                Dim c As Object = NoCircularReference(ListPrecedentWork, s(i))
                If Len(c) > 0 Then Return c
            Next
        End If
        ' A code stays listed only while the links below it are being checked.
        ListPrecedentWork.RemoveAt(ListPrecedentWork.Count - 1)
        Return ""
    End Function
#End Region


#Region "Romove"
    Public Sub RemoveAll()
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.KO_ReadOnly)

        ' The keys are read before the rows are removed because afterwards the filter would find
        ' nothing. They are needed to find sub-works that became orphans.
        Using f As New FiltersDefinition(sData.Columns)
            f.Add("Code", Parent.Code)
            Dim tKey() As KeyDefinition2 = sData.GetKeys(f)
            sData.Remove(New String() {Parent.Code})
            For i As Integer = 0 To tKey.Length - 1
                ' A sub-work is deleted from the owning collection only when no link remains to
                ' it.
                If Parent.Parent.IsSubWork(tKey(i).Code2) AndAlso Parent.Parent.SubWork(tKey(i).Code2).WorksLink.Count = 0 Then Parent.Parent.Remove(tKey(i).Code2)
            Next
        End Using

        ' The price is refreshed every time here, even when no row matched.
        Parent.Price_Purchase = Parent.Price_Purchase
    End Sub

    Public Sub Remove(ByVal CodeWork As String)
        Remove(Parent.Code, CodeWork, True)
    End Sub
    Friend Sub Remove(ByVal CodeWork As String, ByVal UpdateParent As Boolean)
        Remove(Parent.Code, CodeWork, UpdateParent)
    End Sub
    Public Sub Remove(ByVal Link As EstimatedSpecification_Works_Link)
        Remove(Link.Code, Link.CodeWork, True)
    End Sub
    ''' <summary>
    ''' The code and work code must both be non-empty. The link row is removed before the orphan
    ''' check, so the count on the next line already excludes it.
    ''' </summary>
    Friend Sub Remove(ByVal Code As String, ByVal CodeWork As String, ByVal UpdateParent As Boolean)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.KO_ReadOnly)
        If Code Is Nothing OrElse Code.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.KO_MissingParameter, "Code")
        If CodeWork Is Nothing OrElse CodeWork.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.KO_MissingParameter, "CodeWork")
        sData.Remove(New KeyDefinition2(Code, CodeWork))
        If Parent.Parent.IsSubWork(CodeWork) AndAlso Parent.Parent.SubWork(CodeWork).WorksLink.Count = 0 Then Parent.Parent.Remove(CodeWork)
        If UpdateParent Then Parent.Price_Purchase = Parent.Price_Purchase
    End Sub
#End Region


#Region "Update"
    ''' <summary>
    ''' Writes go straight to the table for the parent's row. No existence check is made, so the
    ''' outcome for a missing link depends on the table.
    ''' </summary>
    Friend Sub Update(ByVal CodeWork As String, ByRef Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.KO_ReadOnly)
        sData.Update(Parent.Code, CodeWork, Values)
    End Sub
    Friend Sub Update(ByVal CodeWork As String, ByVal NamOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.KO_ReadOnly)
        sData.Update(Parent.Code, CodeWork, NamOfColumn, Value)
    End Sub

    Friend Sub Updates(ByRef Condition As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.KO_ReadOnly)
        sData.Updates(Condition, Values)
    End Sub
#End Region


#Region "Links"
    ''' <summary>
    ''' Returns Nothing when this parent has no link to CodeWork. Otherwise it wraps the row in a
    ''' new link object on each call.
    ''' </summary>
    Public ReadOnly Property Links(ByVal CodeWork As String) As EstimatedSpecification_Works_Link
        Get
            Dim r As Row = sData.Rows(Parent.Code, CodeWork)
            If r Is Nothing Then Return Nothing
            Return New EstimatedSpecification_Works_Link(Me, r)
        End Get
    End Property
    Public ReadOnly Property Links() As EstimatedSpecification_Works_Link()
        Get
            ' If the table yields Nothing, Nothing is passed on rather than an empty array.
            Dim r() As Row = sData.RowsAllForCode(Parent.Code)
            If r Is Nothing Then Return Nothing
            Dim l(r.Length - 1) As EstimatedSpecification_Works_Link
            For i As Integer = 0 To r.Length - 1
                l(i) = New EstimatedSpecification_Works_Link(Me, r(i))
            Next
            Return l
        End Get
    End Property
#End Region

#Region "Keys"
    Public ReadOnly Property Keys() As String()
        Get
            Return sData.Keys(Parent.Code)
        End Get
    End Property
    Public Function GetKeysAll() As KeyDefinition2()
        Return sData.Keys
    End Function
    Public Function GetKeysFrom(ByVal CodeWork As String) As String()
        ' Queries by the work code instead of the parent code, so the result is not limited to
        ' this parent.
        Return sData.Keys2(CodeWork)
    End Function
    Public Function IndexOf(ByVal CodeWork As String) As Integer
        Dim k() As String = sData.Keys(Parent.Code)
        ' An absent or empty key list gives -1, as does an unknown CodeWork through Array.IndexOf.
        If k Is Nothing OrElse k.Length = 0 Then Return -1
        Return Array.IndexOf(k, CodeWork)
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return sData.RowsCountForCode(Parent.Code)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Typed as Object, so member calls on it such as Code and Price_Purchase are resolved at run
    ''' time for either parent kind.
    ''' </summary>
    Public ReadOnly Property Parent() As Object
        Get
            Return If(mParent Is Nothing, mParent2, mParent)
        End Get
    End Property
End Class
