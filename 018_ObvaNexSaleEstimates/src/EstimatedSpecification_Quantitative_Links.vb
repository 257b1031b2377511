' Manages the quantity/location links that belong to one estimated specification. The links are
' rows of a three-part-keyed table taken from the specification's parent, keyed by specification
' code, quantity code and location code. Public Add and Remove overloads funnel into Friend
' versions that reject writes on a read-only table, validate codes and change the table. When
' UpdateParent is True, those versions also push an undo Edit entry for the owning specification
' and reset its Quantity_Location to Nothing. Update methods write values without touching undo or
' Quantity_Location, and query members read the same table filtered by the owning code.
Imports ObvaNex.Library

<ComClass()> Public Class EstimatedSpecification_Quantitative_Links
    Implements IDisposable

    'dichiarazioni locali
    Private mParent As EstimatedSpecificationDefinition
    ''' <summary>
    ''' Table obtained from Parent.Parent in the constructor; members filter it by mParent.Code, and
    ''' Dispose only drops the reference.
    ''' </summary>
    Friend sData As ITable3

    ' **********************************************************
    '  Function:		<ClassInitialize>
    ' **********************************************************
    Public Sub New(ByRef Parent As EstimatedSpecificationDefinition)

        ' Parent is checked before the table lookup on the next line, which dereferences
        ' Parent.Parent.
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Parent")
        sData = Parent.Parent.sDataQuantitativeLink
        ' A Nothing table is reported under the parameter name "Library", so construction fails at
        ' once rather than at the first query.
        If sData Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Library")
        '---
        mParent = Parent

    End Sub

    ''' <summary>
    ''' Only references are cleared; the table came from the parent's owner and is not disposed
    ''' here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        sData = Nothing
        mParent = Nothing
        GC.SuppressFinalize(Me)

    End Sub


#Region "Proprieta"

    ' **********************************************
    '  Property:		Parent
    ' **********************************************
    Public ReadOnly Property Parent() As EstimatedSpecificationDefinition
        Get
            Return mParent
        End Get
    End Property

#End Region

#Region "Metodi per aggiungere o rimuovere collegamenti"

    ' **********************************************
    '  Sub:		Add
    ' **********************************************
    Public Sub Add(ByVal CodeQuantity As String, ByVal CodeLocation As String)

        ' Builds a temporary link from the owning specification's code and the two given codes,
        ' then adds it with undo recording enabled.
        Dim NewLink As New EstimatedSpecification_Quantitative_Link(mParent.mSaleEstimates, mParent.Code, CodeQuantity, CodeLocation)

        Try

            Add(NewLink)


        Finally

            ' The temporary wrapper is disposed whether the add succeeds or a validation check
            ' throws.
            If NewLink IsNot Nothing Then NewLink.Dispose()

        End Try

    End Sub
    ' **********************************************
    '  Sub:		Add
    ' **********************************************
    Public Sub Add(ByRef NewLink As EstimatedSpecification_Quantitative_Link)

        ' Public callers always get the undo entry and the Quantity_Location reset.
        Add(NewLink, True)

    End Sub
    ''' <summary>
    ''' Passing UpdateParent False skips the undo entry and the reset, leaving only validation and
    ''' the insert.
    ''' </summary>
    Friend Sub Add(ByRef NewLink As EstimatedSpecification_Quantitative_Link, ByVal UpdateParent As Boolean)

        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Error_You_can_not_update_a_readonly_database)
        ' Checks run in order: read-only table, null link, link code present in the parent's list,
        ' each non-empty code, then duplicates; the first failure throws and nothing is written.
        If NewLink Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "NewLink")
        '---
        If mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Code_is_not_found_in_table_1, NewLink.Code)
        ' An empty quantity or location code skips its existence check, so a link may carry either
        ' code alone or neither; non-empty codes must exist in the Quantitative or Locations table
        ' two levels up.
        If NewLink.CodeQuantity.Length > 0 Then If mParent.Parent.Parent.Quantitative.IndexOf(NewLink.CodeQuantity) < 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Code_is_not_found_in_table_1, NewLink.CodeQuantity)
        If NewLink.CodeLocation.Length > 0 Then If mParent.Parent.Parent.Locations.IndexOf(NewLink.CodeLocation) < 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Code_is_not_found_in_table_1, NewLink.CodeLocation)
        ' The duplicate check is scoped to this specification: with existing keys (Q1,L1) and
        ' (Q1,L2), adding Q1/L2 throws while Q1/L3 passes.
        If IndexOf(NewLink.CodeQuantity, NewLink.CodeLocation) >= 0 Then Throw New ExceptionTranslated(Translation.Message.EstimatedSpecification_Quantitative_Link_GIA_Esiste, NewLink.CodeQuantity, NewLink.Code)

        '---
        sData.Add(NewLink.Code, NewLink.CodeQuantity, NewLink.CodeLocation, NewLink.GetRow)

        '---
        If UpdateParent Then

            ' The undo entry is an Edit on the SaleEstimates table for the owning code, capturing
            ' the specification's row via GetRow after the link row has already been inserted.
            mParent.mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.SaleEstimates, mParent.Code, mParent.GetRow))
            ' Quantity_Location is set to Nothing after every recorded link change.
            mParent.Quantity_Location = Nothing

        End If


    End Sub

#End Region

#Region "Metodi per creare o modificare i collegamenti tra le tabelle"

    ' **********************************************
    '  Sub:		RemoveAll
    ' **********************************************
    Public Sub RemoveAll()

        ' Removes every row whose first key part equals the owning code, then always records the
        ' undo entry and resets Quantity_Location, since this overload has no UpdateParent switch.
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Error_You_can_not_update_a_readonly_database)
        '---
        sData.Remove(New String() {mParent.Code})
        '---
        mParent.mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.SaleEstimates, mParent.Code, mParent.GetRow))
        mParent.Quantity_Location = Nothing

    End Sub
    ' **********************************************
    '  Sub:		Remove
    ' **********************************************
    Public Sub Remove(ByVal CodeQuantity As String, ByVal CodeLocation As String)

        Remove(mParent.Code, CodeQuantity, CodeLocation, True)

    End Sub
    Friend Sub Remove(ByVal CodeQuantity As String, ByVal CodeLocation As String, ByVal UpdateParent As Boolean)

        Remove(mParent.Code, CodeQuantity, CodeLocation, UpdateParent)

    End Sub
    ' **********************************************
    '  Sub:		Remove
    ' **********************************************
    Public Sub Remove(ByVal Link As EstimatedSpecification_Quantitative_Link)

        ' The row key uses the link's own Code rather than mParent.Code, while the undo entry and
        ' reset still target the owning specification.
        Remove(Link.Code, Link.CodeQuantity, Link.CodeLocation, True)

    End Sub
    Friend Sub Remove(ByVal Code As String, ByVal CodeQuantity As String, ByVal CodeLocation As String, ByVal UpdateParent As Boolean)

        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Error_You_can_not_update_a_readonly_database)
        ' Only Code must be non-empty; empty or Nothing quantity and location codes are passed
        ' through as key parts.
        If Code Is Nothing OrElse Code.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null_1, "Code")
        '---
        sData.Remove(New KeyDefinition3(Code, CodeQuantity, CodeLocation))
        '---
        If UpdateParent Then

            mParent.mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.SaleEstimates, mParent.Code, mParent.GetRow))
            mParent.Quantity_Location = Nothing

        End If

    End Sub
    ''' <summary>
    ''' Like the other Update overloads, this writes the row under the owning code and records no
    ''' undo entry and leaves Quantity_Location untouched.
    ''' </summary>
    Friend Sub Update(ByVal CodeQuantity As String, ByVal CodeLocation As String, ByRef Values As ValuesDefinition)

        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Error_You_can_not_update_a_readonly_database)
        sData.Update(mParent.Code, CodeQuantity, CodeLocation, Values)

    End Sub
    Friend Sub Update(ByVal CodeQuantity As String, ByVal CodeLocation As String, ByVal NamOfColumn As String, ByVal Value As Object)

        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Error_You_can_not_update_a_readonly_database)
        sData.Update(mParent.Code, CodeQuantity, CodeLocation, NamOfColumn, Value)

    End Sub
    ''' <summary>
    ''' The filter comes only from Condition; no owning-code restriction is added here.
    ''' </summary>
    Friend Sub Updates(ByRef Condition As FiltersDefinition, ByRef Values As ValuesDefinition)

        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Error_You_can_not_update_a_readonly_database)
        sData.Updates(Condition, Values)

    End Sub

#End Region

#Region "Metodi per ottenere un collegamento"

    ' **********************************************
    '  Property:	Links
    ' **********************************************
    Public ReadOnly Property Links(ByVal CodeQuantity As String, ByVal CodeLocation As String) As EstimatedSpecification_Quantitative_Link

        Get

            Dim Row As Row

            ' ----
            Row = sData.Rows(mParent.Code, CodeQuantity, CodeLocation)
            ' Returns Nothing when no row has this three-part key; otherwise a new wrapper is
            ' built on every call.
            If Row Is Nothing Then Return Nothing
            '----
            Return New EstimatedSpecification_Quantitative_Link(Me, Row)

        End Get
    End Property
    ' **********************************************
    '  Property:	Links
    ' **********************************************
    Public ReadOnly Property Links() As EstimatedSpecification_Quantitative_Link()

        Get

            Dim Output() As EstimatedSpecification_Quantitative_Link
            ' A Nothing result makes the property return Nothing, not an empty array; an empty
            ' array from the table gives ReDim Output(-1), a zero-length result.
            Dim Values() As Row = sData.RowsAllForCode(mParent.Code)
            Dim Key As Integer

            ' ----
            If Values Is Nothing Then Return Nothing
            '----
            ReDim Output(Values.Length - 1)
            For Key = 0 To Values.Length - 1

                ' Each row is wrapped in a new link that holds this collection as its parent.
                Output(Key) = New EstimatedSpecification_Quantitative_Link(Me, Values(Key))

            Next
            '----
            Return Output

        End Get
    End Property

#End Region

#Region "Funzioni per determinare l'esistenza del codice padre"

    ' **********************************************
    '  Function:		Keys
    '	Descrizione:	Restituisce le chiavi collegate al codice padre
    ' **********************************************
    Public ReadOnly Property Keys() As KeyDefinition2()

        Get

            ' Returns the two remaining key parts for rows under the owning code; IndexOf reads
            ' Code as the quantity code and Code2 as the location code.
            Return sData.Keys(mParent.Code)

        End Get
    End Property
    ' **********************************************
    '  Function:		GetKeysAll
    '	Descrizione:    Restituisce tutte le chiavi
    ' **********************************************
    Public Function GetKeysAll() As KeyDefinition3()

        ' Unlike Keys, returns the full three-part keys of all rows in the table, across every
        ' specification.
        Return sData.Keys

    End Function
    ' **********************************************
    '  Function:		GetKeysFrom
    '	Descrizione:	Restituisce le chiavi collegate al codice CodeQuantity
    ' **********************************************
    Public Function GetKeysFrom(ByVal CodeQuantity As String) As KeyDefinition2()

        ' Looks up keys by quantity code through Keys2, with no owning-code filter added here.
        Return sData.Keys2(CodeQuantity)

    End Function

    ' **********************************************
    '  Function:		IndexOf
    ' **********************************************
    Public Function IndexOf(ByVal CodeQuantity As String, ByVal CodeLocation As String) As Integer

        Dim Keys() As KeyDefinition2 = sData.Keys(mParent.Code)
        Dim Key As Integer

        ' Nothing or an empty key list means -1.
        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1
        For Key = 0 To Keys.Length - 1

            ' The index is a position within this specification's keys, not in the table: with
            ' keys (Q1,L1),(Q1,L2), IndexOf("Q1","L2") returns 1.
            If Keys(Key).Code = CodeQuantity AndAlso Keys(Key).Code2 = CodeLocation Then Return Key

        Next
        '----
        Return -1

    End Function

    ' **********************************************
    '  Property:  Count
    ' **********************************************
    Public ReadOnly Property Count() As Integer

        Get

            ' Counts through the table directly instead of building the Links array.
            Return sData.RowsCountForCode(mParent.Code)

        End Get
    End Property

#End Region

End Class
