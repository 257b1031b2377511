Option Strict On
Option Explicit On

Imports ObvaNex.Library
Imports System.Runtime.InteropServices

''' <summary>
''' COM-visible list of the contractors linked to one work item. Rows sit in a table shared through
''' the parent's parent and are keyed by the pair (work code, contractor code), so this object only
''' views and edits the rows of mParent.Code.
''' </summary>
<ComClass()> _
Public Class Work_Contractors_Links
    Implements System.IDisposable

    ''' <summary>
    ''' The table belongs to the library and is shared by every work item; this class does not own
    ''' it.
    ''' </summary>
    Friend sData As ITable2
    Private mParent As WorkDefinition

    Public Sub New(ByRef Parent As WorkDefinition)
        ' Parent.Parent must expose the contractors link table; otherwise construction fails with
        ' "Library".
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Parent")
        sData = Parent.Parent.sDataContractorsLink
        If sData Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Library")
        mParent = Parent
    End Sub
    ''' <summary>
    ''' Only drops references. The shared table is not disposed because other work items still use
    ''' it.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        sData = Nothing
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    Public ReadOnly Property Parent() As WorkDefinition
        Get
            Return mParent
        End Get
    End Property

#Region "Add"
    ''' <summary>
    ''' aggiunge un fornitore all'elenco
    ''' </summary>
    ''' <param name="CodeContractor">codice del fornitore da aggiungere</param>
    ''' <returns>True se il fornitore è stato aggiunto</returns>
    '''<remarks>Se il link è selezionato l'aggiunta provoca il ricalcolo del prezzo</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Function Add(ByVal CodeContractor As String) As Boolean
        ' Builds a temporary link for this work item's code. It is disposed as soon as Add
        ' returns.
        Using NewLink As New Work_Contractors_Link(mParent.Parent.Parent, mParent.Code, CodeContractor)
            Return Add(NewLink)
        End Using
    End Function
    ''' <summary>
    ''' aggiunge un fornitore all'elenco
    ''' </summary>
    ''' <param name="NewLink">link da aggiungere</param>
    ''' <returns>True se il fornitore è stato aggiunto</returns>
    '''<remarks>Se il link è selezionato l'aggiunta provoca il ricalcolo del prezzo</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Function Add(ByRef NewLink As Work_Contractors_Link) As Boolean
        Return Add(NewLink, True)
    End Function
    ''' <summary>
    ''' aggiunge un fornitore all'elenco
    ''' </summary>
    ''' <param name="NewLink">link da aggiungere</param>
    ''' <param name="UpdateParentIfSelected">Variabile di controllo del ricalcolo del prezzo in caso il link è selezionato 
    ''' Solo se il valore è True si provoca il ricalcolo</param>
    ''' <returns>True se il fornitore è stato aggiunto</returns>
    '''<remarks>Se il link è selezionato l'aggiunta provoca il ricalcolo del prezzo</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Friend Function Add(ByRef NewLink As Work_Contractors_Link, ByVal UpdateParentIfSelected As Boolean) As Boolean
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        If NewLink Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "NewLink")
        ' Checks that the link's work code exists in the parent list. A link is only added once
        ' all checks pass: not read-only, not null, work code known, contractor known in the
        ' catalogue, and not already linked to this work item.
        If mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New ExceptionTranslated(Translation.Message.NotExist, NewLink.Code)
        If mParent.Parent.Parent.Contractors.IndexOf(NewLink.CodeContractor) < 0 Then Throw New ExceptionTranslated(Translation.Message.NotExist, NewLink.CodeContractor)
        If IndexOf(NewLink.CodeContractor) >= 0 Then Throw New ExceptionTranslated(Translation.Message.AlreadyExist, NewLink.CodeContractor, NewLink.Code)
        ' Clears Selected on every row of this work code before the insert, so at most one
        ' contractor stays selected. It must run before sData.Add, or the filter on "Code" would
        ' clear the new row as well.
        If NewLink.Selected Then
            Using fks As New FiltersDefinition(sData.Columns)
                fks.Add("Code", NewLink.Code)
                Using vls As New ValuesDefinition(sData.Columns)
                    vls.Add("Selected", False)
                    sData.Updates(fks, vls)
                End Using
            End Using
        End If
        sData.Add(NewLink.Code, NewLink.CodeContractor, NewLink.GetRow)
        ' Assigning Price_Purchase to itself runs its setter, which is relied on to recalculate
        ' the purchase price. It happens only when the added link is selected and the caller has
        ' not turned recalculation off.
        If NewLink.Selected And UpdateParentIfSelected Then mParent.Price_Purchase = mParent.Price_Purchase
        Return True
    End Function

    Public Sub RemoveAll()
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Remove(New String() {mParent.Code})
        ' Recalculates every time, even when none of the removed links was selected or there were
        ' no links at all.
        mParent.Price_Purchase = mParent.Price_Purchase
    End Sub

#End Region

#Region "Remove"
    ''' <summary>
    ''' rimuove un fornitore collegato
    ''' </summary>
    ''' <param name="CodeContractor">codice del fornitore da rimuovere</param>
    ''' <remarks>Se il link è selezionato il prezzo del parent viene ricalcolato</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub Remove(ByVal CodeContractor As String)
        Using mLink As New Work_Contractors_Link(mParent.Parent.Parent, mParent.Code, CodeContractor)
            Remove(mLink, True)
        End Using
    End Sub
    ''' <summary>
    ''' rimuove un fornitore collegato
    ''' </summary>
    ''' <param name="CodeContractor">codice del fornitore da rimuovere</param>
    ''' <param name="UpdateParent">variabile di controllo del ricalcolo del prezzo in caso il link sia selezionato
    ''' Solo se il valore è True si provoca il ricalcolo</param>
    ''' <remarks>Se il link è selezionato e la variabile UpdateParent è True il prezzo del parent viene ricalcolato</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Friend Sub Remove(ByVal CodeContractor As String, ByVal UpdateParent As Boolean)
        Using mLink As New Work_Contractors_Link(mParent.Parent.Parent, mParent.Code, CodeContractor)
            Remove(mLink, UpdateParent)
        End Using
    End Sub
    ''' <summary>
    ''' rimuove un fornitore collegato
    ''' </summary>
    ''' <param name="Link">Dati relativi al link da rimuovere</param>
    ''' <remarks>Se il link è selezionato il prezzo del parent viene ricalcolato</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub Remove(ByVal Link As Work_Contractors_Link)
        Remove(Link, True)
    End Sub
    ''' <summary>
    ''' rimuove un fornitore collegato
    ''' </summary>
    ''' <param name="Link">Dati relativi al link da rimuovere</param>
    ''' <param name="UpdateParentIfSelected">variabile di controllo del ricalcolo del prezzo in caso il link sia selezionato
    ''' Solo se il valore è True si provoca il ricalcolo</param>
    ''' <remarks>Se il link è selezionato e la variabile UpdateParentIfSelected è True il prezzo del parent viene ricalcolato</remarks>
    ''' <exception cref="ExceptionTranslated"></exception>
    Friend Sub Remove(ByVal Link As Work_Contractors_Link, ByVal UpdateParentIfSelected As Boolean)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        If Link Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Link")
        sData.Remove(New KeyDefinition2(Link.Code, Link.CodeContractor))
        ' The recalculation decision uses Link.Selected from the object passed in, not from the
        ' stored row.
        If Link.Selected And UpdateParentIfSelected Then mParent.Price_Purchase = mParent.Price_Purchase
    End Sub
#End Region

#Region "Update"
    Friend Sub Update(ByVal CodeContractor As String, ByRef Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Update(mParent.Code, CodeContractor, Values)
    End Sub
    Friend Sub Update(ByVal CodeContractor As String, ByVal NamOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Update(mParent.Code, CodeContractor, NamOfColumn, Value)
    End Sub
    ''' <summary>
    ''' Condition is applied exactly as given. It is not limited to mParent.Code, so it can touch
    ''' rows of other work items.
    ''' </summary>
    Friend Sub Updates(ByRef Condition As FiltersDefinition, ByRef Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Updates(Condition, Values)
    End Sub
#End Region

#Region "Read"
    ''' <summary>
    ''' Returns Nothing when the contractor is not linked, and a new wrapper on every call.
    ''' </summary>
    Public ReadOnly Property Links(ByVal CodeContractor As String) As Work_Contractors_Link
        Get
            Dim r As Row = sData.Rows(mParent.Code, CodeContractor)
            If r Is Nothing Then Return Nothing
            Return New Work_Contractors_Link(Me, r)
        End Get
    End Property
    Public ReadOnly Property Links() As Work_Contractors_Link()
        Get
            Dim rows() = sData.RowsAllForCode(mParent.Code)
            ' Returns Nothing rather than an empty array when no rows exist.
            If rows Is Nothing Then Return Nothing
            Dim rc(rows.Length - 1) As Work_Contractors_Link
            For i As Integer = 0 To rows.Length - 1
                rc(i) = New Work_Contractors_Link(Me, rows(i))
            Next
            Return rc
        End Get
    End Property
    Public ReadOnly Property Keys() As String()
        Get
            Return sData.Keys(mParent.Code)
        End Get
    End Property

    ''' <summary>
    ''' Returns keys for all work items in the table, not only this one.
    ''' </summary>
    Public Function GetKeysAll() As KeyDefinition2()
        Return sData.Keys
    End Function

    ''' <summary>
    ''' Looks up by contractor code, so the result spans every work item.
    ''' </summary>
    Public Function GetKeysFrom(ByVal CodeContractor As String) As String()
        Return sData.Keys2(CodeContractor)
    End Function

    Public Function IndexOf(ByVal CodeContractor As String) As Integer
        Dim Keys = sData.Keys(mParent.Code)
        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1
        ' String comparison here is exact and case-sensitive; it returns -1 when this work item
        ' has no links.
        Return Array.IndexOf(Keys, CodeContractor)
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return sData.RowsCountForCode(mParent.Code)
        End Get
    End Property
#End Region

End Class
