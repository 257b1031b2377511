Imports System.Runtime.InteropServices
<ComClass()>
Public Class VersionDefinition
    Implements IDisposable

#Region "Private property"
    Private mVersion As Version
#End Region

#Region "Costructors"
    ''' <summary>
    ''' Leaves no version set. Only the other constructor supplies the wrapped value.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ThisVersion As Version)
        mVersion = ThisVersion
    End Sub
#End Region

#Region "IDisposable Support"
    Sub Dispose() Implements IDisposable.Dispose
        mVersion = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Public Property"
    Public ReadOnly Property Major As Integer
        Get
            Return mVersion.Major
        End Get
    End Property
    Public ReadOnly Property Minor As Integer
        Get
            Return mVersion.Minor
        End Get
    End Property
    Public ReadOnly Property Revision As Integer
        Get
            Return mVersion.Revision
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Function ToString() As String
        Return mVersion.Major & "." & mVersion.Minor & "." & mVersion.Revision
    End Function
#End Region

End Class
