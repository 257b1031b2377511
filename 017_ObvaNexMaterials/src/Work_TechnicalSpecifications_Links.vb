Option Strict On
Option Explicit On

Imports ObvaNex.Library
Imports System.Runtime.InteropServices


''' <summary>
''' COM-visible list of the technical specifications linked to one work item. It is keyed by (work
''' code, specification code) in a table shared through the parent's parent. Unlike contractors,
''' there is no selection and no price recalculation.
''' </summary>
<ComClass()> _
Public Class Work_TechnicalSpecifications_Links
    Implements System.IDisposable

    Friend sData As ITable2
    Private mParent As WorkDefinition

    Public Sub New(ByRef Parent As WorkDefinition)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Parent")
        ' The table belongs to the library; construction fails with "Library" when it is absent.
        sData = Parent.Parent.sDataTechnicalSpecificationsLink
        If sData Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Library")
        mParent = Parent
    End Sub
    ''' <summary>
    ''' The shared table is not disposed, since other work items keep using it.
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
    ''' aggiunge una specifica tecnica all'elenco
    ''' </summary>
    ''' <param name="CodeTechnicalSpecification">codice delle specifiche tecniche da aggiungere</param>
    ''' <returns>True se la specifica tecnica è stata aggiunta</returns>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Function Add(ByVal CodeTechnicalSpecification As String) As Boolean
        ' Temporary link for this work item's code; it is disposed once Add returns.
        Using NewLink As New Work_TechnicalSpecifications_Link(mParent.Parent.Parent, mParent.Code, CodeTechnicalSpecification)
            Return Add(NewLink)
        End Using
    End Function
    ''' <summary>
    ''' aggiunge una specifica tecnica all'elenco
    ''' </summary>
    ''' <param name="NewLink">link da aggiungere</param>
    ''' <returns>True se la specifica tecnica è stata aggiunta</returns>
    Public Function Add(ByRef NewLink As Work_TechnicalSpecifications_Link) As Boolean
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        If NewLink Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "NewLink")
        ' Nothing is written until every check passes: not read-only, not null, work code known,
        ' specification known in the catalogue, and not already linked to this work item.
        If mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New ExceptionTranslated(Translation.Message.NotExist, NewLink.Code)
        If mParent.Parent.Parent.TechnicalSpecifications.IndexOf(NewLink.CodeTechnicalSpecification) < 0 Then Throw New ExceptionTranslated(Translation.Message.NotExist, NewLink.CodeTechnicalSpecification)
        If IndexOf(NewLink.CodeTechnicalSpecification) >= 0 Then Throw New ExceptionTranslated(Translation.Message.AlreadyExist, NewLink.CodeTechnicalSpecification, NewLink.Code)
        sData.Add(NewLink.Code, NewLink.CodeTechnicalSpecification, NewLink.GetRow)
        ' Always returns True; every failure is reported by throwing instead.
        Return True
    End Function
    ''' <summary>
    ''' rimuove tutte le specifiche tecniche dal documento
    ''' </summary>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub RemoveAll()
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        ' Removes every row whose work code is mParent.Code. The shared table keeps the rows of
        ' other work items.
        sData.Remove(New String() {mParent.Code})
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' rimuove una specifica tecnica dal documento
    ''' </summary>
    ''' <param name="CodeTechnicalSpecification">codice delle specifiche tecniche da rimuovere</param>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub Remove(ByVal CodeTechnicalSpecification As String)
        Using mLink As New Work_TechnicalSpecifications_Link(mParent.Parent.Parent, mParent.Code, CodeTechnicalSpecification)
            Remove(mLink)
        End Using
    End Sub
    ''' <summary>
    ''' rimuove una specifica tecnica dal documento
    ''' </summary>
    ''' <param name="Link">Dati relativi alle specifiche tecniche da rimuovere</param>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub Remove(ByVal Link As Work_TechnicalSpecifications_Link)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        If Link Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Link")
        sData.Remove(New KeyDefinition2(Link.Code, Link.CodeTechnicalSpecification))
    End Sub
#End Region

#Region "Update"
    Friend Sub Update(ByVal CodeTechnicalSpecification As String, ByRef Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Update(mParent.Code, CodeTechnicalSpecification, Values)
    End Sub
    Friend Sub Update(ByVal CodeTechnicalSpecification As String, ByVal NamOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Update(mParent.Code, CodeTechnicalSpecification, NamOfColumn, Value)
    End Sub
    ''' <summary>
    ''' Condition is used exactly as given and can match rows of other work items.
    ''' </summary>
    Friend Sub Updates(ByRef Condition As FiltersDefinition, ByRef Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.UnableToUpdateInConsultationFromServer)
        sData.Updates(Condition, Values)
    End Sub
#End Region

#Region "Read"
    ''' <summary>
    ''' restituisce una specifica tecnica collegata al documento
    ''' </summary>
    ''' <param name="CodeTechnicalSpecification">codice delle specifiche tecniche collegate</param>
    ''' <returns>Dati relativi al link richiesto, Nothing se non è collegato</returns>
    Public ReadOnly Property Links(ByVal CodeTechnicalSpecification As String) As Work_TechnicalSpecifications_Link
        Get
            Dim r As Row = sData.Rows(mParent.Code, CodeTechnicalSpecification)
            If r Is Nothing Then Return Nothing
            ' Creates a new wrapper on each call. Disposing that wrapper also disposes the row
            ' returned by the table.
            Return New Work_TechnicalSpecifications_Link(Me, r)
        End Get
    End Property
    ''' <summary>
    ''' restituisce tutte le specifiche collegate
    ''' </summary>
    ''' <returns>array con tutte le specifiche presenti nel documento, Nothing se non ci sono collegate</returns>
    Public ReadOnly Property Links() As Work_TechnicalSpecifications_Link()
        Get
            Dim rows() = sData.RowsAllForCode(mParent.Code)
            ' Callers must handle Nothing, because an empty array is never returned.
            If rows Is Nothing Then Return Nothing
            Dim rc(rows.Length - 1) As Work_TechnicalSpecifications_Link
            For i As Integer = 0 To rows.Length - 1
                rc(i) = New Work_TechnicalSpecifications_Link(Me, rows(i))
            Next
            Return rc
        End Get
    End Property
    ''' <summary>
    ''' codici delle specifiche tecniche associate
    ''' </summary>
    ''' <returns>array di stringhe con i codici delle specifiche tecniche associate al documento</returns>
    Public ReadOnly Property Keys() As String()
        Get
            Return sData.Keys(mParent.Code)
        End Get
    End Property
    ''' <summary>
    ''' restituisce tutte chiavi collegate a tutte le associazioni nell'elenco
    ''' </summary>
    ''' <remarks>Come array di structure KeyDefinition2</remarks>
    Public Function GetKeysAll() As KeyDefinition2()
        ' Covers all work items in the table.
        Return sData.Keys
    End Function
    ''' <summary>
    ''' restituisce le chiavi collegate ad una specifica tecnica
    ''' </summary>
    ''' <param name="CodeTechnicalSpecification">specifica tecnica di cui si vogliono le chiavi</param>
    Public Function GetKeysFrom(ByVal CodeTechnicalSpecification As String) As String()
        ' Looks up by specification code, so the result spans every work item.
        Return sData.Keys2(CodeTechnicalSpecification)
    End Function
    ''' <summary>
    ''' indica l'indice della specifica tecnica associata nella collezione
    ''' </summary>
    ''' <param name="CodeTechnicalSpecification">codice della specifica tecnica di cui cercare l'indice</param>
    ''' <returns>indice di CodeTechnicalSpecification, se non trovato -1</returns>
    Public Function IndexOf(ByVal CodeTechnicalSpecification As String) As Integer
        Dim Keys = sData.Keys(mParent.Code)
        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1
        ' Exact, case-sensitive match against this work item's keys; returns -1 when there are
        ' none.
        Return Array.IndexOf(Keys, CodeTechnicalSpecification)
    End Function
    ''' <summary>
    ''' Numero di specifiche tecniche associate al documento
    ''' </summary>
    ''' <value>indica il numero di specifiche tecniche associate al documento</value>
    Public ReadOnly Property Count() As Integer
        Get
            Return sData.RowsCountForCode(mParent.Code)
        End Get
    End Property
#End Region
End Class
