' Gives access to the units of one DimensionDefinition. Storage is delegated to Parent.Parent,
' which provides sData, KeysUnits, CodeDelimitation, ReadOnly, Add and Remove. Incoming codes are
' normalized: the last segment after the delimiter is kept and prefixed with this dimension's
' code, so callers may pass either a full or a short code. Units builds a new UnitDefinition over
' the stored row on every call.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

<ComClass()>
Public Class UnitsDefinition
    Implements IDisposable

#Region "Private property"
    Private mParent As DimensionDefinition
#End Region

#Region "Costructors"
    Public Sub New(ByRef Parent As DimensionDefinition)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.NullReference, "Parent")
        mParent = Parent
    End Sub
#End Region

#Region "IDisposable Support"
    Sub Dispose() Implements IDisposable.Dispose
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Public Methods"
    Public Function Add(Title As String, Unit As String) As UnitDefinition
        ' Refused when the owning store is read-only. Otherwise the store creates the unit under
        ' this dimension.
        If Me.Parent.Parent.ReadOnly Then Throw New ExceptionTranslated(Message.FileMaterialIsReadOnly)
        Return Me.Parent.Parent.Add(mParent, Title, Unit)
    End Function
    Public Sub Remove(Code As String, UpdateToOlderUnit As String)
        If Len(Code) = 0 Then Exit Sub

        ' For example, with delimiter "|" and dimension code "L", both "X|m" and "m" become "L|m".
        ' An empty code exits before this step.
        Dim v() As String = Split(Code, Me.Parent.Parent.CodeDelimitation)

        Code = Me.Parent.Code & Me.Parent.Parent.CodeDelimitation & v(v.Length - 1)


        Me.Parent.Parent.Remove(Code, UpdateToOlderUnit)
    End Sub
    Public Sub Remove(ByRef Unit As UnitDefinition, UpdateToOlderUnit As String)
        Call Me.Remove(Unit.Code, UpdateToOlderUnit)
    End Sub
#End Region

#Region "Public Property"
    ''' <summary>
    ''' Returns Nothing when no row has the normalized code. Each call creates a separate wrapper
    ''' over the same row.
    ''' </summary>
    Public ReadOnly Property Units(Code As String) As UnitDefinition
        Get
            Dim v() As String = Split(Code, Me.Parent.Parent.CodeDelimitation)

            Code = Me.Parent.Code & Me.Parent.Parent.CodeDelimitation & v(v.Length - 1)
            Dim Row As Library.Row = Me.Parent.Parent.sData.Rows(Code)

            If Row Is Nothing Then Return Nothing

            Return New UnitDefinition(Me, Row)

        End Get
    End Property
    Public ReadOnly Property Parent As DimensionDefinition
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Keys As String()
        Get
            Return Me.Parent.Parent.KeysUnits(Me.Parent.Code)
        End Get
    End Property
    ''' <summary>
    ''' Keys is fetched again on every call, so the count always reflects the current contents of
    ''' the store.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return Me.Keys.Length
        End Get
    End Property
    ''' <summary>
    ''' Returns -1 both when there are no keys and when the normalized code is not among them.
    ''' </summary>
    Public Function IndexOf(Code As String) As Integer
        Dim v() As String = Split(Code, Me.Parent.Parent.CodeDelimitation)

        Code = Me.Parent.Code & Me.Parent.Parent.CodeDelimitation & v(v.Length - 1)
        Dim r() As String = Me.Keys
        If r Is Nothing OrElse r.Length = 0 Then Return -1
        Return Array.IndexOf(r, Code)
    End Function
#End Region

End Class
