Option Explicit On
Option Strict On

''' <summary>
''' Exposes Major, Minor and Revision of a System.Version to COM clients; Build is not exposed.
''' </summary>
<ComClass()> Public Class VersionDefinition
     Implements IDisposable

    ''' <summary>
    ''' Every property and ToString reads this field, so it must not be Nothing: pass a real version
    ''' to the second constructor, and don't use the object after Dispose clears it.
    ''' </summary>
    Private mVersion As System.Version

    Public Sub New()
        mVersion = New System.Version(0, 0, 0, 0)
    End Sub

    Public Sub New(ByVal ThisVersion As System.Version)
        mVersion = ThisVersion
    End Sub

    Public Sub Dispose()
        mVersion = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Routes the interface call to the public Dispose, so Using blocks and COM callers share one
    ''' path.
    ''' </summary>
    Private Overloads Sub IDisposable_Dispose() Implements IDisposable.Dispose
        [Dispose]
    End Sub

    Public ReadOnly Property Major() As Integer
        Get
            Major = mVersion.Major
        End Get
    End Property

    Public ReadOnly Property Minor() As Integer
        Get
            Minor = mVersion.Minor
        End Get
    End Property

    Public ReadOnly Property Revision() As Integer
        Get
            Revision = mVersion.Revision
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Build is skipped; New Version(2, 5, 7, 3) gives "2.5.3".
        ToString = CStr(mVersion.Major) & "." & CStr(mVersion.Minor) & "." & CStr(mVersion.Revision)
    End Function
End Class
