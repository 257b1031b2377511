' Host side of the exchange with the CAD program that drives Materials_Class and
' SaleEstimates_Class. The CAD program itself is not part of the suite: these only do what the
' windows ask of them on this side.

''' <summary>The window messages the suite sends to the CAD program's windows.</summary>
Public Enum ContrMessageAutoCAD As UInteger
    ''' <summary>The catalogue of materials has changed (wParam: the window it changed in).</summary>
    Materials_changed = 11001
End Enum

''' <summary>What the CAD program asks a window of the suite to do.</summary>
Public Class RelatedCAD
    ''' <summary>The action code the CAD program gives with message 11002 (through lParam).</summary>
    Public Enum ActionToDo As Integer
        REMOTE_RELOADMATERIALS = 1
    End Enum
End Class

''' <summary>
''' The answer of a window to the CAD program: a block of shared memory named after the window
''' (ApcDataExchange_ and its handle) that holds the length of the answer (Int32) and its bytes.
''' </summary>
Public Class ApcDataExchange
    Implements IDisposable

    Private mName As String
    Private mSize As Integer
    Private mMap As IO.MemoryMappedFiles.MemoryMappedFile = Nothing

    Public Sub New(ByVal Handle As IntPtr, ByVal Size As Integer)
        mName = "ApcDataExchange_" & Handle.ToString
        mSize = Size
    End Sub

    ''' <summary>The bytes of a text as the CAD program reads it: UTF-16, ended by a zero.</summary>
    Public Shared Function ToByte(ByVal Text As String) As Byte()
        Return System.Text.Encoding.Unicode.GetBytes(If(Text, "") & ControlChars.NullChar)
    End Function

    ''' <summary>
    ''' Writes the first Length bytes of Values; False when they do not fit or the memory cannot be
    ''' had.
    ''' </summary>
    Public Function Write(ByVal Values As Byte(), ByVal Length As Integer) As Boolean
        If Values Is Nothing OrElse Length < 0 OrElse Length > Values.Length OrElse Length + 4 > mSize Then Return False
        Try
            If mMap Is Nothing Then mMap = IO.MemoryMappedFiles.MemoryMappedFile.CreateOrOpen(mName, mSize)
            Using View As IO.MemoryMappedFiles.MemoryMappedViewAccessor = mMap.CreateViewAccessor(0, mSize)
                View.Write(0, Length)
                View.WriteArray(4, Values, 0, Length)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mMap IsNot Nothing Then mMap.Dispose()
        mMap = Nothing
    End Sub
End Class

''' <summary>
''' The protection of the catalogue's window against being debugged or taken over. It attaches to
''' the window (GetUb gives the handle it is attached to); AntiRE_Check1 and AntiRE_Check2 answer
''' False when a debugger is attached to the program, and Check2 also when the window no longer
''' has the handle it was attached with.
''' </summary>
Public Class AntiDebugging
    Implements IDisposable

    Private mOwner As Control
    Private mUb As Integer = 0

    Public Sub New(ByVal Owner As Control)
        mOwner = Owner
        If Owner IsNot Nothing AndAlso Owner.IsHandleCreated Then mUb = Owner.Handle.ToInt32
    End Sub

    ''' <summary>The handle of the window this protection is attached to (0 for none).</summary>
    Public Function GetUb() As Integer
        Return mUb
    End Function

    Public Function AntiRE_Check1() As Boolean
        Return Not Debugger.IsAttached
    End Function
    Public Function AntiRE_Check2() As Boolean
        If Debugger.IsAttached Then Return False
        Return mOwner IsNot Nothing AndAlso mOwner.IsHandleCreated AndAlso mOwner.Handle.ToInt32 = mUb
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mOwner = Nothing
        mUb = 0
    End Sub
End Class
