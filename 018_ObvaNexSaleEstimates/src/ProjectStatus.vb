' Wraps a one-key table of names and provides listing, lookup by position, adding, removing and
' renaming. Item and IndexOf both take positions from the table's Keys, so they agree only while
' the table is unchanged between calls. Add, Remove and Rename all refuse with ProjectReadOnly
' when the table is read-only.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
<ComClass()> _
Public Class ProjectStatus
  Implements IDisposable
  '
  Friend sData As ITable1
  ''' <summary>
  ''' Owner returned by Parent; no other member here reads it.
  ''' </summary>
  Private mParent As GeneralitiesDefinition
  '
  '======================================================================================================
  '
  Public Sub New(ByRef Parent As GeneralitiesDefinition, ByRef Data As ITable1)
    ' A null argument raises a translated NotFound error.
    If Parent Is Nothing Then Throw New ExceptionTranslated(Message.NotFound, "Parent")
    If Data Is Nothing Then Throw New ExceptionTranslated(Message.NotFound, "Data")
    '
    Me.mParent = Parent
    Me.sData = Data
  End Sub
  '
  '======================================================================================================
  '
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Releases the references only; the table itself is not disposed.
    Me.sData = Nothing
    Me.mParent = Nothing
    GC.SuppressFinalize(Me)
  End Sub
  '
  '======================================================================================================
  '
  Public ReadOnly Property Count() As Integer
    Get
      Return Me.sData.Count
    End Get
  End Property
  '
  '======================================================================================================
  '
  Public Function GetKeys(ByVal Filters As FiltersDefinition) As String()
    Return Me.sData.GetKeys(Filters)
  End Function
  '
  '======================================================================================================
  '
  Public Function IndexOf(ByVal Code As String) As Integer
    Dim Keys() As String
    '
    Keys = Me.sData.Keys
    ' Returns -1 for a missing or empty key list as well as for an unknown code. Array.IndexOf
    ' uses default string equality, so matching is case-sensitive.
    If (Keys Is Nothing) OrElse (Keys.Length = 0) Then Return -1
    '
    Return Array.IndexOf(Keys, Code)
  End Function
  '
  '======================================================================================================
  '
  Public ReadOnly Property Item(ByVal Index As Integer) As String
    Get
      ' Index is a zero-based position in Keys, and the result is the first column of the row with
      ' that key. An index outside Keys raises the array's range error.
      Return Me.sData.Rows(Me.sData.Keys(Index), Me.sData.Columns(0).Name)
    End Get
  End Property
  Public ReadOnly Property Keys As String()
    Get
      Return Me.sData.Keys
    End Get
  End Property
  '
  '======================================================================================================
  '
  Public ReadOnly Property Parent As GeneralitiesDefinition
    Get
      Return Me.mParent
    End Get
  End Property
  '
  '======================================================================================================
  '
  Public ReadOnly Property [ReadOnly]() As Boolean
    Get
      Return Me.sData.ReadOnly
    End Get
  End Property
  '
  '======================================================================================================
  '
  Public Sub Refresh()
    Me.sData.Refresh()
  End Sub
  '
  '======================================================================================================
  '
  Public Sub Add(ByVal Name As String)
    If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Message.ProjectReadOnly)
    ' A null or empty name is rejected before it reaches the table.
    If (Name Is Nothing) OrElse (Name.Length = 0) Then Throw New ExceptionTranslated(Message.ArgumentRequired, "Name")
    '
    Me.sData.Add(Name)
  End Sub
  '
  '======================================================================================================
  '
  Public Sub Remove(ByVal Name As String)
    Dim Keys() As String
    '
    If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Message.ProjectReadOnly)
    '
    Keys = Me.sData.Keys
    ' Removal needs at least one existing key, and an empty table raises NoLanguage. A name that
    ' is not present is still passed to the table as is.
    If (Keys Is Nothing) OrElse (Keys.Length = 0) Then Throw New ExceptionTranslated(Message.NoLanguage)
    '
    Me.sData.Remove(New String() {Name})
  End Sub
  ''' <summary>
  ''' Renames by overwriting the first column of the row keyed by Name with ToName. As a Friend
  ''' member it can be called only from this assembly.
  ''' </summary>
  Friend Sub Rename(ByVal Name As String, ByVal ToName As String)
    If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Message.ProjectReadOnly)
    '
    Me.sData.Update(Name, Me.sData.Columns(0).Name, ToName)
  End Sub
End Class
