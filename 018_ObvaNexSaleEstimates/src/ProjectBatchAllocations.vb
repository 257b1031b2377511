' Maps estimate codes to a contractor code, stored in the batch-allocation table of the parent
' definition. Reading an allocation returns the stored contractor code or an empty string.
' Assigning one validates the contractor and the estimate, and adds or edits the table row with an
' undo entry. It then walks every leaf specification under that estimate and makes sure the
' contractor is linked and selected on each one without article links, logging undo rows before
' each change.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ObvaNex.Library

<ComClass()> _
Public Class ProjectBatchAllocations
  Implements IDisposable

  Private mParent As GeneralitiesDefinition

  Public Sub New(ByVal Parent As GeneralitiesDefinition)
    If Parent Is Nothing Then
      Throw New ExceptionTranslated(Translation.Message.SE_ArgumentNull, "Parent")
    End If

    Me.mParent = Parent
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose

    Me.mParent = Nothing
    GC.SuppressFinalize(Me)

  End Sub

#Region " ProjectAmount "

  Public ReadOnly Property Parent() As GeneralitiesDefinition
    Get
      Parent = Me.mParent
    End Get
  End Property

#End Region

#Region "Count"

  Public ReadOnly Property Count() As Integer
    Get
      Return Me.mParent.sDataBatchAllocation.Count
    End Get
  End Property

#End Region

#Region " Keys "

  Public ReadOnly Property Keys() As String()
    Get
      Return Me.mParent.sDataBatchAllocation.Keys
    End Get
  End Property

#End Region

#Region "Allocate"

  ''' <summary>
  ''' Excluded from the COM interface that ComClass generates, so only .NET callers reach this
  ''' indexed property; the parameter is the estimate code.
  ''' </summary>
  <ComVisible(False)> _
  Public Property Allocation(ByVal CodeEstimate As String) As String
    Get
      ' Any exception from the lookup yields an empty string, so a caller cannot tell a missing
      ' row from another failure.
      Try
        Return CStr(Me.mParent.sDataBatchAllocation.Rows(CodeEstimate).Item("CodeContractor"))
      Catch ex As Exception
        Return ""
      End Try
    End Get
    Set(ByVal value As String)
      If Me.mParent.Parent.Contractors.IndexOf(value) < 0 Then
        Throw New ExceptionTranslated(Translation.Message.SE_ContractorUnknown, value)
      End If

      If Me.mParent.Parent.EstimatedSpecifications.IndexOf(CodeEstimate) < 0 Then
        Throw New ExceptionTranslated(Translation.Message.SE_ContractorUnknown, CodeEstimate)
      End If

      ' Only codes without the delimiter are accepted, so allocations are made at the top level of
      ' the estimate tree and then pushed down to its leaves below.
      If CodeEstimate.Contains(Me.mParent.Parent.EstimatedSpecifications.CodeDelimitation) Then
        Throw New ExceptionTranslated(Translation.Message.SE_ArticleAllreadyController, value, CodeEstimate)
      End If

      Dim codes() As String = Me.mParent.sDataBatchAllocation.Keys
      Dim newRow As Row
      ' On the Add path, undo is logged after the row is inserted; on the Edit path, the current
      ' row is logged before Update changes it.
      If codes Is Nothing OrElse Array.IndexOf(Of String)(Me.mParent.sDataBatchAllocation.Keys, CodeEstimate) < 0 Then
        newRow = New Row()
        newRow.Add("CodeContractor", value)
        Me.mParent.sDataBatchAllocation.Add(CodeEstimate, newRow)
        Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.BatchAllocation, CodeEstimate, newRow))
      Else
        Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.BatchAllocation, CodeEstimate, Me.mParent.sDataBatchAllocation.Rows(CodeEstimate)))
        Me.mParent.sDataBatchAllocation.Update(CodeEstimate, "CodeContractor", value)
      End If

      ' The wait cursor covers the loop over all specifications and is put back once the loop
      ' ends.
      Dim lastCursor As Cursor = Cursor.Current
      Cursor.Current = Cursors.WaitCursor
      codes = Me.mParent.Parent.EstimatedSpecifications.Keys
      If codes IsNot Nothing AndAlso codes.Length > 0 Then
        Dim i As Integer

        For i = 0 To codes.Length - 1
          ' Matches the estimate itself and its descendants by prefix. With a delimiter of '.',
          ' code 'A' matches 'A' and 'A.1' but not 'AB', because the delimiter is appended before
          ' StartsWith. Folder codes are skipped, and only specifications with no article links
          ' receive a contractor link.
          If codes(i) = CodeEstimate OrElse codes(i).StartsWith(CodeEstimate & Me.mParent.Parent.EstimatedSpecifications.CodeDelimitation) Then
            If Not Generals.IsFolder(codes, codes(i), Me.mParent.Parent.EstimatedSpecifications.CodeDelimitation) Then
              Dim specification As EstimatedSpecificationDefinition

              specification = Me.mParent.Parent.EstimatedSpecifications(codes(i))
              If specification.ArticlesLink.Count = 0 Then
                If specification.ContractorsLink.IndexOf(value) < 0 Then
                  ' Missing link: it is created already selected, and undo gets an edit of the
                  ' specification row before the add of the new link row.
                  Using newLink As New EstimatedSpecification_Contractors_Link(Me.mParent.Parent, specification.Code, value) With {.Selected = True}
                    Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.EstimatedSpecification, specification.Code, specification.GetRow))
                    specification.ContractorsLink.Add(newLink, True)
                    Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecification, TableOfSaleEstimates.Name.Estimated_Contractors_Link, specification.Code, value, "", newLink.GetRow))
                  End Using
                Else
                  Using link As EstimatedSpecification_Contractors_Link = specification.ContractorsLink.Links(value)
                    ' Existing but unselected link: undo records the specification row, this link
                    ' and the first currently selected link found, and then this link is marked
                    ' selected; an already selected link needs no change.
                    If Not link.Selected Then
                      Dim links() As String

                      Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.EstimatedSpecification, specification.Code, specification.GetRow))
                      Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.EstimatedSpecification, TableOfSaleEstimates.Name.Estimated_Contractors_Link, link.Code, link.CodeContractor, "", link.GetRow))
                      links = specification.ContractorsLink.Keys
                      Dim k As Integer
                      For k = 0 To links.Length - 1
                        Using lnk As EstimatedSpecification_Contractors_Link = specification.ContractorsLink.Links(links(k))
                          If lnk.Selected Then
                            Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edit, TableOfSaleEstimates.Name.EstimatedSpecification, TableOfSaleEstimates.Name.Estimated_Contractors_Link, link.Code, lnk.CodeContractor, "", lnk.GetRow))
                            Exit For
                          End If
                        End Using
                      Next
                      link.Selected = True
                    End If
                  End Using
                End If
              End If
            End If
          End If
        Next i
      End If

      Cursor.Current = lastCursor

    End Set
  End Property

#End Region


End Class
