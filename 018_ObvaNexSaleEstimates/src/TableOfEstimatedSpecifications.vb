' Maps table identifiers to translated display names and records undo and redo history for edits
' to those tables. Each UndoRow describes one change: its action, its source table, an optional
' second source, up to three codes and the column values it carries in a Row. An UndoGroupe
' gathers rows under a name as one step, and Undo keeps two UndosGroupe stacks of such steps.
' AddGroupe must be called before AddRow, because AddRow only writes into the group that AddGroupe
' last opened. Undo and Redo take the last group of one stack, let an event handler apply or
' cancel it, swap Add and Remove in its rows and push it onto the other stack.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation


''' <summary>
''' Identifies the tables that undo rows point at, and gives each one a translated display name.
''' </summary>
Public Class TableOfSaleEstimates
  Public Enum Name As Integer
    EstimatedSpecifications = 0
    Articles = 1
    BuildingContract = 2
    TechnicalSpecifications = 3
    Contractors = 4
    Dimensions = 5
    VAT = 6
    Generals = 7
    Quantitative = 8
    Locations = 9
    BatchAllocation = 10
    UserParameters = 11
    ' The main table of a source (UndoRow.Source2 left unset) and the project's own tables.
    None = -1
    Batch = 12
    SousTotal05_20 = 13
    SousTotal14_40 = 14
    ' Other names the files give to the same tables.
    EstimatedSpecification = EstimatedSpecifications
    SaleEstimates = EstimatedSpecifications
    SpecificationsEstimate = EstimatedSpecifications
    DIMENSION = Dimensions
    Units = Dimensions
    TVA = VAT
    Project = Generals
    DataQuantitativeLink = Quantitative
    Estimated_Contractors_Link = Contractors
    Project_Batch_Quantitative = Batch
    ChargesFromCost = SousTotal05_20
    Project_Charges_From_Total_Cost = SousTotal05_20
    ChargesFromProduct = SousTotal14_40
    Project_Charges_From_Total_Product = SousTotal14_40
  End Enum

  ''' <summary>
  ''' Returns one display name per enum value, built by calling the single-value overload for each
  ''' index.
  ''' </summary>
  Public Shared Function ToString() As String()
    ' Only the highest value is used here (the enum names several values twice).
    Dim tTypes As Integer() = [Enum].GetValues(GetType(TableOfSaleEstimates.Name))
    Dim tvItems As New List(Of String)()
    ' The position in the returned array equals the enum value, from 0. A value with no case,
    ' such as UserParameters, gives an empty entry.
    For i As Integer = 0 To System.Linq.Enumerable.Max(tTypes)
      tvItems.Add(ToString(CType(i, TableOfSaleEstimates.Name)))
    Next
    Return tvItems.ToArray()
  End Function

  ''' <summary>
  ''' Each case translates a fixed message key through GeneralsMat.Translator. Aliases share their
  ''' target's value, so TVA gives the same text as VAT. UserParameters, None, Batch and both
  ''' SousTotal values fall to Case Else.
  ''' </summary>
  Public Shared Function ToString(ByVal Index As TableOfSaleEstimates.Name) As String
    Select Case Index
      Case TableOfSaleEstimates.Name.Articles
        Return GeneralsMat.Translator.Translate(Message.Corps_du_marche_Article)
      Case TableOfSaleEstimates.Name.BuildingContract
        Return GeneralsMat.Translator.Translate(Message.Params_marche_Marche)
      Case TableOfSaleEstimates.Name.Contractors
        Return GeneralsMat.Translator.Translate(Message.Corps_du_marche_Intervenant)
      Case TableOfSaleEstimates.Name.Dimensions
        Return GeneralsMat.Translator.Translate(Message.Corps_du_marche_Dimension)
      Case TableOfSaleEstimates.Name.EstimatedSpecifications
        Return GeneralsMat.Translator.Translate(Message.Params_marche_D_eval)
      Case TableOfSaleEstimates.Name.Generals
        Return GeneralsMat.Translator.Translate(Message.Corps_du_marche_General)
      Case TableOfSaleEstimates.Name.Locations
        Return GeneralsMat.Translator.Translate(Message.Params_marche_Localisation)
      Case TableOfSaleEstimates.Name.Quantitative
        Return GeneralsMat.Translator.Translate(Message.Params_marche_Quantitatif)
      Case TableOfSaleEstimates.Name.TechnicalSpecifications
        Return GeneralsMat.Translator.Translate(Message.Corps_du_marche_Params_tech)
      Case TableOfSaleEstimates.Name.VAT
        Return GeneralsMat.Translator.Translate(Message.Corps_du_marche_TVA)
      Case TableOfSaleEstimates.Name.BatchAllocation
        Return GeneralsMat.Translator.Translate(Message.Param_localisation_Affectation_Lots)
      Case Else
        Return ""
    End Select
  End Function

End Class

''' <summary>
''' One recorded change to one table; the handlers of Undo's events read these fields to reverse or
''' replay it.
''' </summary>
Public Class UndoRow : Implements IDisposable
#Region "Declarations"
  ''' <summary>
  ''' Aliases share values, so a row built with NEWCODE or TypeAdd compares equal to Add. Undo and
  ''' Redo swap only Add and Remove; Update and UpdateCode rows keep their type.
  ''' </summary>
  Public Enum TypeUndo As Integer
    Add
    Remove
    Update
    UpdateCode
    ' Other names the files give to the same actions.
    TypeAdd = Add
    NEWCODE = Add
    Delete = Remove
    Edit = Update
    Edited = Update
    Modified = Update
    PreModify = Update
  End Enum
  ''' <summary>
  ''' A second source that no undo action applies to.
  ''' </summary>
  Public Enum TypeViewSub As Integer
    TypeNoApply = -2
  End Enum

  ''' <summary>
  ''' -1 marks a field the constructor did not set; for Source2 it is None, the main table.
  ''' </summary>
  Public Type As TypeUndo = -1
  Public Source As TableOfSaleEstimates.Name = -1
  Public Source2 As TableOfSaleEstimates.Name = -1
  Public Code As String = ""
  Public Code2 As String = ""
  Public Code3 As String = ""
  ''' <summary>
  ''' Each instance starts with its own empty Row. The constructors that take a Row replace it with
  ''' the caller's object, so Dispose also disposes that object.
  ''' </summary>
  Public Row As New Row
#End Region

#Region "Constructors"
  Public Sub New()
    'empty
  End Sub

  ''' <summary>
  ''' The constructors without a Source2 parameter leave Source2 at -1 (None) and Code2 and Code3
  ''' empty.
  ''' </summary>
  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Code As String)
    Me.Type = Type
    Me.Source = Source
    Me.Code = Code
  End Sub

  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Source2 As TableOfSaleEstimates.Name, ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String)
    Me.Type = Type
    Me.Source = Source
    Me.Source2 = Source2
    Me.Code = Code
    Me.Code2 = Code2
    Me.Code3 = Code3
  End Sub

  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Code As String, ByRef Row As Row)
    Me.Type = Type
    Me.Source = Source
    Me.Code = Code
    Me.Row = Row
  End Sub

  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Source2 As TableOfSaleEstimates.Name, ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByRef Row As Row)
    Me.Type = Type
    Me.Source = Source
    Me.Source2 = Source2
    Me.Code = Code
    Me.Code2 = Code2
    Me.Code3 = Code3
    Me.Row = Row
  End Sub

  ''' <summary>
  ''' Copies each column name and value pair from Values into Row. When Values is Nothing, Row stays
  ''' empty.
  ''' </summary>
  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Code As String, ByRef Values As ValuesDefinition)
    Me.Type = Type
    Me.Source = Source
    Me.Code = Code
    If Values Is Nothing = False Then
      For i As Integer = 0 To Values.Count - 1
        Row.Add(Values(i).NameOfColumn, Values(i).Value)
      Next
    End If
  End Sub

  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Source2 As TableOfSaleEstimates.Name, ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByRef Values As ValuesDefinition)
    Me.Type = Type
    Me.Source = Source
    Me.Source2 = Source2
    Me.Code = Code
    Me.Code2 = Code2
    Me.Code3 = Code3
    If Values Is Nothing = False Then
      For i As Integer = 0 To Values.Count - 1
        Row.Add(Values(i).NameOfColumn, Values(i).Value)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Records a change to a single column.
  ''' </summary>
  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Code As String, ByVal NameColumn As String, ByVal Value As Object)
    Me.Type = Type
    Me.Source = Source
    Me.Code = Code
    Row.Add(NameColumn, Value)
  End Sub

  Public Sub New(ByVal Type As TypeUndo, ByVal Source As TableOfSaleEstimates.Name, ByVal Source2 As TableOfSaleEstimates.Name, ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByVal NameColumn As String, ByVal Value As Object)
    Me.Type = Type
    Me.Source = Source
    Me.Source2 = Source2
    Me.Code = Code
    Me.Code2 = Code2
    Me.Code3 = Code3
    Row.Add(NameColumn, Value)
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' Row is set to Nothing after it is disposed, so a later ToValues call returns an empty set
  ''' instead of reading a disposed Row.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    If Row Is Nothing = False Then
      Row.Dispose()
      Row = Nothing
    End If
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Rebuilds a ValuesDefinition for the given columns from the pairs held in Row, which reverses
  ''' the ValuesDefinition constructors. An empty or disposed Row gives an empty definition.
  ''' </summary>
  Public Function ToValues(ByRef Column As Columns) As ValuesDefinition
    Dim tValues As New ValuesDefinition(Column)
    If Row Is Nothing = False AndAlso Row.Count > 0 Then
      Dim tKeys As String() = Row.Keys
      For i As Integer = 0 To tKeys.Length - 1
        tValues.Add(tKeys(i), Row.Item(tKeys(i)))
      Next
    End If
    Return tValues
  End Function

#End Region

End Class

''' <summary>
''' A named set of rows that is undone or redone as a single step.
''' </summary>
<ComClass()>
Public Class UndoGroupe : Implements IDisposable

#Region "Declarations"
  Private mName As String = ""
  Private mRows As New List(Of UndoRow)
#End Region

#Region "Constructors"
  Public Sub New()
    'empty
  End Sub

  Public Sub New(ByVal Name As String)
    mName = Name
  End Sub

#End Region

#Region "Methods"
  ''' <summary>
  ''' Only the list is emptied here; the UndoRow objects it held are not disposed.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    If mRows Is Nothing = False Then
      mRows.Clear()
      mRows = Nothing
    End If
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#Region "Properties"
  Public ReadOnly Property Name() As String
    Get
      Return mName
    End Get
  End Property

  ''' <summary>
  ''' Protected Friend so that Undo, in the same assembly, can append rows and walk them.
  ''' </summary>
  Protected Friend ReadOnly Property Rows() As List(Of UndoRow)
    Get
      Return mRows
    End Get
  End Property

#End Region

End Class

''' <summary>
''' Used as a stack: the last index is the top that Undo and Redo take.
''' </summary>
<ComClass()>
Public Class UndosGroupe : Implements IDisposable

#Region "declarations"
  Private mValues As New List(Of UndoGroupe)
#End Region

#Region "Methods"

  Public Sub Dispose() Implements System.IDisposable.Dispose
    If mValues Is Nothing = False Then
      mValues.Clear()
      mValues = Nothing
    End If
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "Properties"
  Default Public ReadOnly Property Item(ByVal Index As Integer) As UndoGroupe
    Get
      ' An index outside 0 to Count - 1 throws, as List does.
      Return mValues(Index)
    End Get
  End Property

  Friend Sub Add(ByRef Item As UndoGroupe)
    mValues.Add(Item)
  End Sub

  Friend Sub Remove(ByRef Item As UndoGroupe)
    ' Removes the first matching entry, compared by reference because UndoGroupe does not override
    ' Equals.
    mValues.Remove(Item)
  End Sub

  Friend Sub Clear()
    mValues.Clear()
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return mValues.Count
    End Get
  End Property

#End Region

End Class

<ComClass()>
Public Class Undo : Implements IDisposable

#Region "Declarations"

  ''' <summary>
  ''' The group that AddRow writes into. It is Nothing until the first AddGroupe call and after
  ''' Dispose.
  ''' </summary>
  Private mActualGroupe As UndoGroupe
  Private mUndo_s As New UndosGroupe
  Private mRedo_s As New UndosGroupe

#End Region

#Region "Methods"

  Public Sub Dispose() Implements System.IDisposable.Dispose
    mActualGroupe = Nothing
    If mUndo_s Is Nothing = False Then
      mUndo_s.Clear()
      mUndo_s = Nothing
    End If
    If mRedo_s Is Nothing = False Then
      mRedo_s.Clear()
      mRedo_s = Nothing
    End If
    GC.SuppressFinalize(Me)
  End Sub

  <ComVisible(False)>
  Protected Friend Sub AddGroupe(ByVal Name As String)
    mActualGroupe = New UndoGroupe(Name)
    mUndo_s.Add(mActualGroupe)
    If mRedo_s.Count > 0 Then
      mRedo_s.Clear()
    End If
  End Sub
  <ComVisible(False)>
  Protected Friend Sub AddRow(ByRef Row As UndoRow)
    If mActualGroupe Is Nothing = False Then
      mActualGroupe.Rows.Add(Row)
    End If
  End Sub

  ''' <summary>
  ''' Takes the last group, and the DoUndo handler reverses its changes. If the handler sets Cancel,
  ''' both stacks stay as they were. Otherwise the group moves to the redo stack with Add and Remove
  ''' swapped. For example, an Add row becomes Remove on the redo stack, so DoRedo receives the
  ''' inverse of what DoUndo applied.
  ''' </summary>
  Public Sub Undo()
    If mUndo_s.Count > 0 Then
      Dim tCancel As Boolean = False
      Dim tGroupe As UndoGroupe = mUndo_s.Item(mUndo_s.Count - 1)
      RaiseEvent DoUndo(tGroupe, tCancel)
      If tCancel = False Then
        mUndo_s.Remove(tGroupe)
        For i As Integer = 0 To tGroupe.Rows.Count - 1
          If tGroupe.Rows(i).Type = UndoRow.TypeUndo.Add Then
            tGroupe.Rows(i).Type = UndoRow.TypeUndo.Remove
          ElseIf tGroupe.Rows(i).Type = UndoRow.TypeUndo.Remove Then
            tGroupe.Rows(i).Type = UndoRow.TypeUndo.Add
          End If
        Next
        mRedo_s.Add(tGroupe)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Mirrors Undo: the DoRedo handler replays the last redo group, and unless it cancels, the types
  ''' are swapped back and the group returns to the undo stack.
  ''' </summary>
  Public Sub Redo()
    If mRedo_s.Count > 0 Then
      Dim tCancel As Boolean = False
      Dim tGroupe As UndoGroupe = mRedo_s.Item(mRedo_s.Count - 1)
      RaiseEvent DoRedo(tGroupe, tCancel)
      If tCancel = False Then
        mRedo_s.Remove(tGroupe)
        For i As Integer = 0 To tGroupe.Rows.Count - 1
          If tGroupe.Rows(i).Type = UndoRow.TypeUndo.Add Then
            tGroupe.Rows(i).Type = UndoRow.TypeUndo.Remove
          ElseIf tGroupe.Rows(i).Type = UndoRow.TypeUndo.Remove Then
            tGroupe.Rows(i).Type = UndoRow.TypeUndo.Add
          End If
        Next
        mUndo_s.Add(tGroupe)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Empties both stacks but leaves ActualGroupe pointing at the last group opened.
  ''' </summary>
  Public Sub Clear()
    mUndo_s.Clear()
    mRedo_s.Clear()
  End Sub

#End Region

#Region "Properties"
  Public ReadOnly Property ActualGroupe() As UndoGroupe
    Get
      Return mActualGroupe
    End Get
  End Property

  Public ReadOnly Property Undo_s() As UndosGroupe
    Get
      Return mUndo_s
    End Get
  End Property

  Public ReadOnly Property Redo_s() As UndosGroupe
    Get
      Return mRedo_s
    End Get
  End Property

#End Region

#Region "Events"
  ''' <summary>
  ''' Cancel is passed ByRef so that a handler can set it to True and stop the group from moving
  ''' between stacks.
  ''' </summary>
  Public Event DoUndo(ByRef Groupe As UndoGroupe, ByRef Cancel As Boolean)
  Public Event DoRedo(ByRef Groupe As UndoGroupe, ByRef Cancel As Boolean)
#End Region

End Class
