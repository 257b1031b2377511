' Wraps a single Row that pairs a work code ("Code") with a technical specification code
' ("CodeTechnicalSpecification"), the unit that the Work_TechnicalSpecifications_Links collection
' reads from and writes to its table. Links read back from the table are built from an existing
' row and their collection. New links are built from the two codes, either against the materials
' library alone or against a collection with optional initial column values. Every constructor
' rejects an empty key code. GetRow hands out the held Row itself, which the collection passes to
' its table when adding.
Imports ObvaNex.Library
Imports System.Runtime.InteropServices

<ComClass()> _
Public Class Work_TechnicalSpecifications_Link
    Implements IDisposable

    Private Row As Row
    Private mParent As Work_TechnicalSpecifications_Links
    ''' <summary>
    ''' Resolved through the collection's parent chain, or given directly when there is no
    ''' collection; it is ReadOnly, and Dispose leaves it set.
    ''' </summary>
    Friend ReadOnly mMaterials As Materials_Class
    Public Sub New(ByRef Parent As Work_TechnicalSpecifications_Links, ByRef Row As Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Row")
        ' Len of a missing (Nothing) value is 0, so an absent key column is rejected as well as an
        ' empty one.
        If Len(Row.Item("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Code")
        If Len(Row.Item("CodeTechnicalSpecification")) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "CodeTechnicalSpecification")
        mParent = Parent
        ' Three Parent steps up from the collection reach the same object the collection passes as
        ' Materials when it builds a link from codes.
        mMaterials = mParent.Parent.Parent.Parent
        Me.Row = Row
    End Sub
    ''' <summary>
    ''' crea un nuovo link
    ''' </summary>
    ''' <param name="Materials">libreria</param>
    ''' <param name="Code">codice del documento da collegare</param>
    ''' <param name="CodeTechnicalSpecification">codice della specifica tecnica da collegare</param>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByVal CodeTechnicalSpecification As String)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Code")
        If Len(CodeTechnicalSpecification) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "CodeTechnicalSpecification")
        If Materials Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Materials")
        mMaterials = Materials
        ' Links built this way have no collection, so the Parent property returns Nothing for
        ' them.
        mParent = Nothing
        Row = New Row
        Row.Add1("Code", Code)
        Row.Add1("CodeTechnicalSpecification", CodeTechnicalSpecification)
    End Sub
    ''' <summary>
    ''' crea un nuovo link
    ''' </summary>
    ''' <param name="Parent">interfaccia che definisce l'elenco dei link</param>
    ''' <param name="Code">codice del documento da collegare</param>
    ''' <param name="CodeTechnicalSpecification">codice della specifica tecnica da collegare</param>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub New(ByRef Parent As Work_TechnicalSpecifications_Links, ByVal Code As String, ByVal CodeTechnicalSpecification As String, ByRef InitialValues As ValuesDefinition)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Parent")
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Code")
        If Len(CodeTechnicalSpecification) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "CodeTechnicalSpecification")
        mParent = Parent
        mMaterials = mParent.Parent.Parent.Parent
        Row = New Row()
        Row.Add1("Code", Code)
        Row.Add1("CodeTechnicalSpecification", CodeTechnicalSpecification)
        If InitialValues IsNot Nothing Then
            Dim keys = InitialValues.Keys
            For i = 0 To InitialValues.Count - 1
                ' The two key columns are skipped so initial values cannot override the codes
                ' passed in; for example, InitialValues holding Code and Note adds only Note.
                If keys(i) <> "Code" And keys(i) <> "CodeTechnicalSpecification" Then Row.Add(keys(i), InitialValues(keys(i)).Value)
            Next
        End If
    End Sub
    ''' <summary>
    ''' crea un nuovo link
    ''' </summary>
    ''' <param name="Parent">interfaccia che definisce l'elenco dei link</param>
    ''' <param name="Code">codice del documento da collegare</param>
    ''' <param name="CodeTechnicalSpecification">codice della specifica tecnica da collegare</param>
    ''' <exception cref="ExceptionTranslated"></exception>
    Public Sub New(ByRef Parent As Work_TechnicalSpecifications_Links, ByVal Code As String, ByVal CodeTechnicalSpecification As String, ByRef InitialValues As Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Parent")
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "Code")
        If Len(CodeTechnicalSpecification) = 0 Then Throw New ExceptionTranslated(Translation.Message.InvArgument, "CodeTechnicalSpecification")
        mParent = Parent
        mMaterials = Parent.Parent.Parent.Parent
        Row = New Row()
        Row.Add1("Code", Code)
        Row.Add1("CodeTechnicalSpecification", CodeTechnicalSpecification)
        If InitialValues IsNot Nothing Then
            Dim keys = InitialValues.Keys
            For i = 0 To InitialValues.Count - 1
                ' Same key filter as the ValuesDefinition overload, but each value is read
                ' directly through the row's Item instead of a Value member.
                If keys(i) <> "Code" And keys(i) <> "CodeTechnicalSpecification" Then Row.Add(keys(i), InitialValues.Item(keys(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Disposes the held Row even when it came from the caller through the existing-row
    ''' constructor, since that constructor stores the reference without copying it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Row IsNot Nothing Then
            Row.Dispose()
            Row = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    Public ReadOnly Property Parent() As Work_TechnicalSpecifications_Links
        Get
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' Returns the held Row rather than a copy, so changes made through it show up in Code and
    ''' CodeTechnicalSpecification.
    ''' </summary>
    Public Function GetRow() As Row
        Return Row
    End Function
    Public ReadOnly Property Code() As String
        Get
            ' After Dispose, Row is Nothing, so reading this property fails.
            Return CType(Row.Item("Code"), String)
        End Get
    End Property
    Public ReadOnly Property CodeTechnicalSpecification() As String
        Get
            Return CType(Row.Item("CodeTechnicalSpecification"), String)
        End Get
    End Property
End Class
