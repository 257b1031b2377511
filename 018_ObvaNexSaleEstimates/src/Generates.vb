' Exposes a COM-visible entry point that runs estimate generators against the parent
' SaleEstimates_Class and forwards indexed access to the plugin generators of its Materials. Each
' Generate method builds a generator and runs it only when Initialize on the parent returns True.
' The generator is then disposed.
Option Explicit On
Option Compare Binary

<ComClass()> _
Public Class Generates
    Implements System.IDisposable
    Private mParent As SaleEstimates_Class = Nothing

#Region "Constructeurs"
    Public Sub New(ByRef Parent As SaleEstimates_Class)
        mParent = Parent
    End Sub
    ''' <summary>
    ''' After Dispose the parent reference is cleared, so any later member call fails with a null
    ''' reference.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Methodes"
    Public Sub GenerateDev()

        Using r As New gn_DEV
            If r.Initialize(mParent) = True Then r.Generate()
        End Using

    End Sub
    Public Sub GenerateODS()

        Using r As New gn_ODS
            If r.Initialize(mParent) = True Then r.Generate()
        End Using

    End Sub

    ''' <summary>
    ''' When there are no Materials, Item and ToObject return Nothing and Count returns 0.
    ''' </summary>
    Public ReadOnly Property Item(ByVal Index As Integer) As ObvaNex.Library.IGenerate
        Get
            If mParent.Materials Is Nothing Then Return Nothing
            Return mParent.Materials.Plugin.Generates(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            If mParent.Materials Is Nothing Then Return 0
            Return mParent.Materials.Plugin.Count
        End Get
    End Property
    Public Function ToObject(ByVal Index As Integer) As Object
        If mParent.Materials Is Nothing Then Return Nothing
        Return mParent.Materials.Plugin.ToObject(Index)
    End Function

#End Region

End Class
