' Wraps one unit's fields (Code, Title, Unit, Factor, Hidden, Editable, Arround), all kept in a
' single Library.Row, and CheckRow fills any missing field with a default. When Parent is set,
' each setter first writes the change to the store reached through Parent.Parent.Parent, keyed by
' Code, and then updates the local row. Without a Parent, which is the case after the second
' constructor, edits stay in the row. Changing Unit renames the unit in the matching Works and
' Articles rows. Changing Arround re-rounds the linked article quantities and reassigns work
' properties so that their setters run again.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

<ComClass()>
Public Class UnitDefinition
    Implements IDisposable

#Region "DefaultValues"
    ''' <summary>
    ''' These defaults are used only by CheckRow, and only for keys the row does not already
    ''' contain.
    ''' </summary>
    Private Const default_Factor As Double = 0
    Private Const default_Hidden As Boolean = False
    Private Const default_Editable As Boolean = True
    Private Const default_Arround As Integer = 0
#End Region

#Region "Private property"
    ''' <summary>
    ''' Holds all of the unit's state. Every property reads from or writes to this row directly, so
    ''' nothing else needs to be kept in step with it.
    ''' </summary>
    Private Row As Library.Row
    ''' <summary>
    ''' Stays Nothing when the instance is built from a Materials_Class. Every setter checks this
    ''' field before writing through to the parent store.
    ''' </summary>
    Private mParent As UnitsDefinition
#End Region

#Region "Costructors"
    ''' <summary>
    ''' Rejects a row whose Code or Unit is empty, so every unit made here has both. Other missing
    ''' fields are filled by CheckRow.
    ''' </summary>
    Public Sub New(ByRef Parent As UnitsDefinition, ByRef Row As Library.Row)

        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.NullReference, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Message.NullReference, "Row")
        If Len(Row("Code")) = 0 Then Throw New ExceptionTranslated(Message.NullReference, "Code")
        If Len(Row("Unit")) = 0 Then Throw New ExceptionTranslated(Message.NullReference, "Unit")

        mParent = Parent
        Me.Row = Row
        Call Me.CheckRow()
    End Sub
    ''' <summary>
    ''' Materials is only checked for Nothing and is not stored, and Unit is not checked for
    ''' emptiness here. Arround is stored as its string form, so CheckRow will not replace it with
    ''' the default.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class, Code As String, Title As String, Unit As String, Arround As Double)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Message.NullReference, "Code")
        If Materials Is Nothing Then Throw New ExceptionTranslated(Message.NullReference, "Materials")
        mParent = Nothing
        Me.Row = New Library.Row
        Me.Row.Add("Code", Code)
        Me.Row.Add("Title", Title)
        Me.Row.Add("Unit", Unit)
        Me.Row.Add("Arround", CStr(Arround))
        Call Me.CheckRow()
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Disposes the row even when it was supplied by the caller through the first constructor, so
    ''' that row must not be used afterwards.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        If Not Me.Row Is Nothing Then
            Me.Row.Dispose()
            Me.Row = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Adds only the keys that are absent, so values already in the row, such as a Title from the
    ''' constructor, are kept as they are.
    ''' </summary>
    Private Sub CheckRow()

        If Not Me.Row.ContainsKey("Title") Then Me.Row.Add("Title", "")
        If Not Me.Row.ContainsKey("Factor") Then Me.Row.Add("Factor", default_Factor)
        If Not Me.Row.ContainsKey("Hidden") Then Me.Row.Add("Hidden", default_Hidden)
        If Not Me.Row.ContainsKey("Editable") Then Me.Row.Add("Editable", default_Editable)
        If Not Me.Row.ContainsKey("Arround") Then Me.Row.Add("Arround", default_Arround)


    End Sub
#End Region

#Region "Public Property"

    Public ReadOnly Property Parent As UnitsDefinition
        Get
            Return mParent
        End Get
    End Property
    Public Shadows Function ToObject() As Object
        Return Me
    End Function
    Public Shadows Function GetRow() As Library.Row
        Return Row
    End Function

    Public ReadOnly Property Code As String
        Get
            Return Row("Code")
        End Get
    End Property
    ''' <summary>
    ''' Walks up three parents to the store, so it needs a Parent and cannot work on a unit built by
    ''' the second constructor.
    ''' </summary>
    Public Shadows Function GetCodeProperty() As Library.Code
        Return Me.Parent.Parent.Parent.GetCodeProperty(Row("Code"))
    End Function
    Public Property Title As String
        Get
            Return Row("Title")
        End Get
        Set(value As String)
            ' An empty title is ignored without an error. A non-empty one goes to the store before
            ' the local row.
            If Len(value) = 0 Then Exit Property
            If Not Me.Parent Is Nothing Then
                Me.Parent.Parent.Parent.Update(Row("Code"), "Title", value)
            End If
            Row("Title") = value
        End Set
    End Property
    Public Property Unit As String
        Get
            Return Row("Unit")
        End Get
        Set(value As String)
            ' The change is ignored when the unit is not editable or the new value is empty.
            If Not Me.Editable Then Exit Property
            If Len(value) = 0 Then Exit Property

            If Not Me.Parent Is Nothing Then
                Me.Parent.Parent.Parent.Update(Row("Code"), "Unit", value)
                ' Row("Unit") still holds the old value here because the local row is written only
                ' at the end. For example, renaming "m" to "mm" updates every Works and Articles
                ' row whose Unit is "m" to "mm".
                With Me.Parent.Parent.Parent.Parent
                    If Not .Works Is Nothing Then
                        If .Works.Count > 0 Then
                            Using Filters As New FiltersDefinition(.Works.sData.Columns)
                                Filters.Add("Unit", Row("Unit"))
                                Using Values As New ValuesDefinition(.Works.sData.Columns)
                                    Values.Add("Unit", value)

                                    .Works.Updates(Filters, Values)
                                End Using
                            End Using
                        End If
                    End If
                    If Not .Articles Is Nothing Then
                        If .Articles.Count > 0 Then
                            Using Filters As New FiltersDefinition(.Articles.sData.Columns)
                                Filters.Add("Unit", Row("Unit"))
                                Using Values As New ValuesDefinition(.Articles.sData.Columns)
                                    Values.Add("Unit", value)
                                    .Articles.Updates(Filters, Values)
                                End Using
                            End Using
                        End If
                    End If


                End With
            End If
            ' Written last so that the filters above match on the old unit.
            Row("Unit") = value
        End Set
    End Property
    Public Property Factor As Double
        Get
            Return Row("Factor")
        End Get
        Set(value As Double)
            ' Factor and Hidden are blocked on non-editable units in the same way as Unit. Arround
            ' below has no such check.
            If Not Me.Editable Then Exit Property
            value = Generals.GetDouble(value)

            If Not Me.Parent Is Nothing Then
                Me.Parent.Parent.Parent.Update(Row("Code"), "Factor", value)
            End If
            Row("Factor") = value
        End Set
    End Property
    Public Property Hidden As Boolean
        Get
            Return Row("Hidden")
        End Get
        Set(value As Boolean)
            If Not Me.Editable Then Exit Property
            If Not Me.Parent Is Nothing Then
                Me.Parent.Parent.Parent.Update(Row("Code"), "Hidden", value)
            End If
            Row("Hidden") = value
        End Set
    End Property
    ''' <summary>
    ''' There is no setter, so this value comes only from the row, defaulting to True.
    ''' </summary>
    Public ReadOnly Property Editable As Boolean
        Get
            Return Row("Editable")
        End Get
    End Property
    ''' <summary>
    ''' Before any recalculation, the new value is written to the store. This row's own Arround is
    ''' written only at the end, so during the passes below it still returns the old value.
    ''' </summary>
    Public Property Arround As Integer
        Get
            Return Row("Arround")
        End Get
        Set(value As Integer)

            If Not Me.Parent Is Nothing Then
                Me.Parent.Parent.Parent.Update(Row("Code"), "Arround", value)


                ' Collects the codes of works whose article links were re-rounded. Codes are added
                ' without duplicates.
                Dim WorkCodeAlreadyUpdate As New List(Of String)

                With Me.Parent.Parent.Parent.Parent
                    '-----------------------------------------------
                    '-----------------------------------------------
                    'AGGIORNO TUTTE GLI ARTICOLI VSS IN FUNZIONE DEL Arround
                    '-----------------------------------------------
                    '-----------------------------------------------
                    If Not .Articles Is Nothing AndAlso Not .Articles.sData Is Nothing AndAlso Not .Works Is Nothing AndAlso Not .Works.sDataArticlesLink Is Nothing Then
                        ' First pass: find the articles whose unit is this unit. For each of them,
                        ' round the quantity of every link row whose CodeArticle is that article's
                        ' key.
                        Dim keysArticles() As String
                        '------------------------------------------------
                        'CALCOLO QUANTITA ARTICOLI
                        '------------------------------------------------
                        'AGGIORNO LE QUANTITA' DEGLI ARTICOLI 
                        Using FltArt As New FiltersDefinition(.Articles.GetColumns)
                            FltArt.Add("Unit", Me.Row.Item("Unit"))
                            keysArticles = .Articles.sData.GetKeys(FltArt)
                            If Not keysArticles Is Nothing AndAlso keysArticles.Length > 0 Then
                                Using FltWorksLink As New FiltersDefinition(.Works.sDataArticlesLink.Columns)
                                    ' A single filter is built with a placeholder value. Its first
                                    ' entry is overwritten with each article key in turn instead
                                    ' of creating a new filter per article.
                                    FltWorksLink.Add("CodeArticle", "")
                                    For indexArticle As Integer = 0 To keysArticles.Length - 1
                                        FltWorksLink(0).Value = keysArticles(indexArticle)
                                        Dim keysLink() As KeyDefinition2 = .Works.sDataArticlesLink.GetKeys(FltWorksLink)
                                        If Not keysLink Is Nothing AndAlso keysLink.Length > 0 Then
                                            For indexKey As Integer = 0 To keysLink.Length - 1
                                                ' The quantity is rounded by
                                                ' Plugin.ArroundQuantity.GetRounded for this unit,
                                                ' and the same rounded value is stored in both
                                                ' Quantity and Quantity_Total.
                                                Dim value1 As Double = Generals.GetDouble(.Works.sDataArticlesLink.Rows(keysLink(indexKey).Code, keysLink(indexKey).Code2, "Quantity"))
                                                value1 = .Plugin.ArroundQuantity.GetRounded(value1, Me.Row.Item("Unit"))
                                                .Works.sDataArticlesLink.Update(keysLink(indexKey).Code, keysLink(indexKey).Code2, "Quantity", value1)
                                                .Works.sDataArticlesLink.Update(keysLink(indexKey).Code, keysLink(indexKey).Code2, "Quantity_Total", value1)
                                                If Not WorkCodeAlreadyUpdate.Contains(keysLink(indexKey).Code) Then
                                                    WorkCodeAlreadyUpdate.Add(keysLink(indexKey).Code)
                                                End If
                                            Next
                                        End If
                                    Next
                                End Using
                            End If
                        End Using
                    End If
                    '-----------------------------------------------
                    '-----------------------------------------------
                    'AGGIORNO GLI QUANTITA DELLE WORKS
                    '-----------------------------------------------
                    '-----------------------------------------------
                    If Not .Works Is Nothing AndAlso Not .Works.sData Is Nothing Then
                        ' Second pass: works whose own unit is this unit. Each is opened and its
                        ' Formula, when non-empty, and Price_PurchaseNotUpdateByContractor are
                        ' assigned to themselves, so their setters run again.
                        Using FltW As New FiltersDefinition(.Works.GetColumns)
                            FltW.Add("Unit", Me.Row.Item("Unit"))

                            Dim keysW() As String = .Works.sData.GetKeys(FltW)
                            If Not keysW Is Nothing AndAlso keysW.Length > 0 Then
                                For iW As Integer = 0 To keysW.Length - 1
                                    Using currentWork As WorkDefinition = .Works.Item(keysW(iW))

                                        ' Removing the code here stops the third pass from
                                        ' processing this work a second time.
                                        If WorkCodeAlreadyUpdate.Contains(currentWork.Code) Then
                                            WorkCodeAlreadyUpdate.Remove(currentWork.Code)
                                        End If

                                        If currentWork.Formula.Length > 0 Then
                                            currentWork.Formula = currentWork.Formula
                                        End If

                                        currentWork.Price_PurchaseNotUpdateByContractor = currentWork.Price_PurchaseNotUpdateByContractor

                                    End Using
                                Next
                            End If
                            ' Third pass: works reached only through article links whose own unit
                            ' differs. For example, if W1 has unit "m" and W2 has unit "pz" but
                            ' links an article in "m", W1 is handled above and W2 here.
                            If WorkCodeAlreadyUpdate.Count > 0 Then
                                For indexWorks As Integer = 0 To WorkCodeAlreadyUpdate.Count - 1
                                    Using currentWork As WorkDefinition = .Works.Item(WorkCodeAlreadyUpdate(indexWorks))
                                        If currentWork.Formula.Length > 0 Then
                                            currentWork.Formula = currentWork.Formula
                                        End If

                                        currentWork.Price_PurchaseNotUpdateByContractor = currentWork.Price_PurchaseNotUpdateByContractor
                                    End Using

                                Next
                            End If


                        End Using
                    End If
                End With

                WorkCodeAlreadyUpdate.Clear()
                WorkCodeAlreadyUpdate = Nothing
            End If
            ' The local row is written last, even when there is no Parent and none of the
            ' propagation above ran.
            Row("Arround") = value
        End Set
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns the constant 1 regardless of the unit's data.
    ''' </summary>
    Public Function GetLevel() As Integer
        Return 1
    End Function
#End Region

End Class
