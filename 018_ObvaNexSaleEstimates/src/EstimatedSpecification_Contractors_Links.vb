' Manages the contractor links of one estimated specification. The links are rows of a table
' shared by every specification of the parent collection, keyed by specification code plus
' contractor code. Each instance reads and writes only the rows whose first key is its own
' specification's code, while GetKeysAll and GetKeysFrom look across the whole table. Adds and
' removes first check that the table is writable. When the selected contractor may have changed,
' they reassign the specification's Price_Purchase to itself so that its setter runs again.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> Partial Public Class EstimatedSpecification_Contractors_Links
       Implements IDisposable

       ''' <summary>
       ''' Shared links table taken from the specifications collection; Dispose only drops this
       ''' reference and leaves the table as it is.
       ''' </summary>
       Friend sData As ITable2
       ''' <summary>
       ''' Fails on a missing specification or when its collection has no links table, so later
       ''' members use sData and mParent without checking them.
       ''' </summary>
       Public Sub New(ByRef Parent As EstimatedSpecificationDefinition)
           If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Parent")
           sData = Parent.Parent.sDataContractorsLink
           If sData Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Library")
           mParent = Parent
       End Sub

       Public Sub Dispose() Implements IDisposable.Dispose
           sData = Nothing
           mParent = Nothing
           GC.SuppressFinalize(Me)
       End Sub

#Region " Properties "
       Public ReadOnly Property Parent() As EstimatedSpecificationDefinition
           Get
               Return mParent
           End Get
       End Property
#End Region


       ''' <summary>
       ''' Builds the link from the specification's own code, so the caller names only the
       ''' contractor; the link then passes the same checks as any other add.
       ''' </summary>
       Public Sub Add(ByVal CodeContractor As String)
           Add(New EstimatedSpecification_Contractors_Link(mParent.mSaleEstimates, mParent.Code, CodeContractor), True)
       End Sub

       Public Sub Add(ByRef NewLink As EstimatedSpecification_Contractors_Link)
           Add(NewLink, True)
       End Sub
       ''' <summary>
       ''' Checks run in this order: writable table, non-null link, the specification code exists in
       ''' the collection, the contractor exists in the contractor list, and the pair is not already
       ''' linked. Passing False for the flag leaves Price_Purchase untouched, even for a selected
       ''' link.
       ''' </summary>
       Friend Sub Add(ByRef NewLink As EstimatedSpecification_Contractors_Link, ByVal UpdateParentIfSelected As Boolean)
           If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.No_Installed)
           If NewLink Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "NewLink")

           If mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New ExceptionTranslated(Translation.Message.The_Key_Doesnt_Exist_In_Table, NewLink.Code)
           If mParent.Parent.Parent.Contractors.IndexOf(NewLink.CodeContractor) < 0 Then Throw New ExceptionTranslated(Translation.Message.The_Key_Doesnt_Exist_In_Table, NewLink.CodeContractor)

           ' The duplicate check is per specification: the same contractor may be linked to other
           ' specifications, but adding it twice here fails with both codes in the message.
           If IndexOf(NewLink.CodeContractor) >= 0 Then Throw New ExceptionTranslated(Translation.Message.The_Argument_Is_Not_Valid, NewLink.CodeContractor, NewLink.Code)

           ' Makes a newly added selected link the only selected one for this code by first
           ' setting Selected to False on every existing row with this code. A failure of that
           ' bulk update is caught and ignored, and the add still goes ahead.
           If NewLink.Selected Then
               Using newFilters As New FiltersDefinition(sData.Columns)
                   newFilters.Add("Code", NewLink.Code)
                   Using newValues As New ValuesDefinition(sData.Columns)
                       newValues.Add("Selected", False)
                       Try
                           sData.Updates(newFilters, newValues)
                       Catch ex As Exception
                       End Try
                   End Using
               End Using
           End If
           sData.Add(NewLink.Code, NewLink.CodeContractor, NewLink.GetRow)
           ' Reassigning Price_Purchase to its own value runs its setter again, so the price can
           ' follow the new selected contractor.
           If NewLink.Selected And UpdateParentIfSelected Then
               mParent.Price_Purchase = mParent.Price_Purchase
           End If
       End Sub

       ''' <summary>
       ''' Passes only the specification code as the key, and refreshes the price whether or not a
       ''' selected link was among those removed.
       ''' </summary>
       Public Sub RemoveAll()
           If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.No_Installed)
           sData.Remove(New String() {mParent.Code})
           mParent.Price_Purchase = mParent.Price_Purchase
       End Sub
       ''' <summary>
       ''' Builds a temporary link from the two codes only to carry the key, and disposes it after
       ''' the removal.
       ''' </summary>
       Public Sub Remove(ByVal CodeContractor As String)
           Using Link As New EstimatedSpecification_Contractors_Link(mParent.mSaleEstimates, mParent.Code, CodeContractor)
               Remove(Link, True)
           End Using
       End Sub
       Friend Sub Remove(ByVal CodeContractor As String, ByVal UpdateParent As Boolean)
           Using Link As New EstimatedSpecification_Contractors_Link(mParent.mSaleEstimates, mParent.Code, CodeContractor)
               Remove(Link, UpdateParent)
           End Using
       End Sub
       Public Sub Remove(ByVal Link As EstimatedSpecification_Contractors_Link)
           Remove(Link, True)
       End Sub
       ''' <summary>
       ''' A key with no stored row is left for the table to handle. The price is refreshed only
       ''' when the passed link is marked Selected and the flag allows it.
       ''' </summary>
       Friend Sub Remove(ByVal Link As EstimatedSpecification_Contractors_Link, ByVal UpdateParentIfSelected As Boolean)
           If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.No_Installed)
           If Link Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Link")
           sData.Remove(New KeyDefinition2(Link.Code, Link.CodeContractor))
           If Link.Selected And UpdateParentIfSelected Then
               mParent.Price_Purchase = mParent.Price_Purchase
           End If
       End Sub

       ''' <summary>
       ''' Writes go straight to the stored row for this specification and contractor; unlike Add,
       ''' no existence or selection rules are applied here.
       ''' </summary>
       Friend Sub Update(ByVal CodeContractor As String, ByRef Values As ValuesDefinition)
           If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.No_Installed)
           sData.Update(mParent.Code, CodeContractor, Values)
       End Sub
       Friend Sub Update(ByVal CodeContractor As String, ByVal NamOfColumn As String, ByVal Value As Object)
           If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.No_Installed)
           sData.Update(mParent.Code, CodeContractor, NamOfColumn, Value)
       End Sub
       ''' <summary>
       ''' The condition is passed through unchanged, so the filter alone decides which rows of the
       ''' shared table change, including rows of other specifications.
       ''' </summary>
       Friend Sub Updates(ByRef [Condition] As FiltersDefinition, ByRef Values As ValuesDefinition)
           If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.No_Installed)
           sData.Updates([Condition], Values)
       End Sub

       ''' <summary>
       ''' Returns Nothing when the pair has no row. Otherwise each call wraps the stored row in a
       ''' new object, so two reads give separate instances.
       ''' </summary>
       Public ReadOnly Property Links(ByVal CodeContractor As String) As EstimatedSpecification_Contractors_Link
           Get
               Dim dataRow As Row = sData.Rows(mParent.Code, CodeContractor)
               If dataRow Is Nothing Then Return Nothing
               Return New EstimatedSpecification_Contractors_Link(Me, dataRow)
           End Get
       End Property
       ''' <summary>
       ''' Returns Nothing, not an empty array, when the table reports no row array for this code;
       ''' each element wraps one row, in the order RowsAllForCode returns them.
       ''' </summary>
       Public ReadOnly Property Links() As EstimatedSpecification_Contractors_Link()
           Get
               Dim LinksArray As EstimatedSpecification_Contractors_Link()
               Dim R As Row() = sData.RowsAllForCode(mParent.Code)
               If R Is Nothing Then Return Nothing
               ReDim LinksArray(R.Length - 1)
               For I As Integer = 0 To R.Length - 1
                   LinksArray(I) = New EstimatedSpecification_Contractors_Link(Me, R(I))
               Next
               Return LinksArray
           End Get
       End Property

       Public ReadOnly Property Keys() As String()
           Get
               Return sData.Keys(mParent.Code)
           End Get
       End Property
       ''' <summary>
       ''' These two functions ignore this specification: GetKeysAll returns every code pair in the
       ''' table, and GetKeysFrom returns the keys the table lists for one contractor.
       ''' </summary>
       Public Function GetKeysAll() As KeyDefinition2()
           Return sData.Keys
       End Function
       Public Function GetKeysFrom(ByVal CodeContractor As String) As String()
           Return sData.Keys2(CodeContractor)
       End Function
       ''' <summary>
       ''' Example: with contractors {"C1","C2"} stored for this code, IndexOf("C2") is 1 and
       ''' IndexOf("C3") is -1; a code with no stored links also gives -1.
       ''' </summary>
       Public Function IndexOf(ByVal CodeContractor As String) As Integer
           Dim Keys As String() = sData.Keys(mParent.Code)
           If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1
           Return System.Array.IndexOf(Keys, CodeContractor)
       End Function

       ''' <summary>
       ''' The table counts the rows for this code, without building wrappers as Links does.
       ''' </summary>
       Public ReadOnly Property Count() As Integer
           Get
               Return sData.RowsCountForCode(mParent.Code)
           End Get
       End Property
   End Class
