' Gives one dimension a view of the units stored in that dimension's parent container, adding,
' removing, looking up, listing and counting units whose codes start with the dimension's code.
' Incoming codes are rebuilt from the dimension code, the container's delimiter and the input's
' last segment, so a short or a full code finds the same unit. Storage lives on mParent.Parent;
' this class holds only the dimension reference, which Dispose releases.
Option Explicit On
Option Strict On

Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

<ComClass()> Public Class UnitsDefinition
    Implements IDisposable

    Private mParent As DimensionDefinition

    Public Sub New(ByRef Parent As DimensionDefinition)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.Parameter_0_is_Nothing, "Parent")
        mParent = Parent
    End Sub

    Public Sub Dispose()
        ' After this, every member that reads mParent fails, so the object must not be used again.
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    Private Overloads Sub IDisposable_Dispose() Implements IDisposable.Dispose
        [Dispose]()
    End Sub

    Public Overloads Function Add(ByVal Title As String, ByVal Unit As String) As UnitDefinition
        ' The read-only check runs here, before the container is asked to add the unit.
        If mParent.Parent.ReadOnly Then Throw New ExceptionTranslated(Message.Materials_definition_is_read_only)
        Add = mParent.Parent.Add(mParent, Title, Unit)
    End Function

    Public Overloads Sub Remove(ByVal Code As String, ByVal UpdateToOlderUnit As String)
        ' Len treats Nothing as length zero, so both Nothing and "" are rejected.
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Message.Parameter_0_is_Nothing, "Code")
        Dim nameArray() As String = Split(Code, mParent.Parent.CodeDelimitation)
        ' With delimiter "." and dimension code "D", both "kg" and "X.kg" become "D.kg".
        Code = mParent.Code & mParent.Parent.CodeDelimitation & nameArray(nameArray.Length - 1)

        mParent.Parent.Remove(Code, UpdateToOlderUnit)
    End Sub

    Public Overloads Sub Remove(ByRef Unit As UnitDefinition, ByVal UpdateToOlderUnit As String)
        Remove(Unit.Code, UpdateToOlderUnit)
    End Sub

    Default Public ReadOnly Property Units(ByVal Code As String) As UnitDefinition
        Get
            Dim nameArray() As String = Split(Code, mParent.Parent.CodeDelimitation)
            Code = mParent.Code & mParent.Parent.CodeDelimitation & nameArray(nameArray.Length - 1)

            Dim Row As Row = mParent.Parent.sData.Rows(Code)
            ' An unknown code gives Nothing rather than an exception.
            If Row Is Nothing Then Return Nothing
            ' Each read builds a new wrapper over the row.
            Units = New UnitDefinition(Me, Row)
        End Get
    End Property

    Public ReadOnly Property Parent() As DimensionDefinition
        Get
            Parent = mParent
        End Get
    End Property

    Public ReadOnly Property Keys() As String()
        Get
            Keys = mParent.Parent.KeysUnits(mParent.Code)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = Keys.Length
        End Get
    End Property

    Public Function IndexOf(ByVal Code As String) As Integer
        Dim nameArray() As String = Split(Code, mParent.Parent.CodeDelimitation)
        Code = mParent.Code & mParent.Parent.CodeDelimitation & nameArray(nameArray.Length - 1)

        Dim Keys() As String = Me.Keys
        ' With no keys, it returns -1, the same value Array.IndexOf gives when nothing matches.
        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1
        Return Array.IndexOf(Keys, Code)
    End Function
End Class
