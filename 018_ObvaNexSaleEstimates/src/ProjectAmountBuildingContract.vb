Imports ObvaNex.Library

''' <summary>
''' Building contract totals of the project.
''' </summary>
<ComClass()>
Public Class ProjectAmountBuildingContract
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Kept only so Parent can return it; the totals themselves are read from the row of this
    ''' parent's own Parent, two levels up.
    ''' </summary>
    Private mParent As ProjectAmount
    Private mTotal As Double = 0
    Private mTotalVAT As Double = 0
    Private mTotalTTC As Double = 0
    Private mTotalTTC_Reserved As Double = 0
#End Region

#Region "New & Delete"
    Public Sub New(ByRef Parent As ProjectAmount)
        MyBase.New()
        ' The null check covers only Parent; if Parent.Parent is Nothing, the reads below throw
        ' NullReferenceException.
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Parent")
        mParent = Parent
        ' All four totals are copied from the row once, here. A later change to the row is only
        ' seen by a new instance.
        mTotal = Parent.Parent.mRow.Item3("Project_Total")
        mTotalVAT = Parent.Parent.mRow.Item3("Project_TotalVAT")
        mTotalTTC = Parent.Parent.mRow.Item3("Project_TotalTTC")
        mTotalTTC_Reserved = Parent.Parent.mRow.Item3("Project_TotalTTC_Reserved")
    End Sub

    ''' <summary>
    ''' The cached totals survive Dispose: after it, every total still returns its copied value and
    ''' only Parent returns Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property Parent() As ProjectAmount
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' No setters exist, so each total stays at the value copied in New for the life of the
    ''' instance.
    ''' </summary>
    Public ReadOnly Property Total() As Double
        Get
            Return mTotal
        End Get
    End Property

    Public ReadOnly Property TotalVAT() As Double
        Get
            Return mTotalVAT
        End Get
    End Property

    Public ReadOnly Property TotalTTC() As Double
        Get
            Return mTotalTTC
        End Get
    End Property

    Public ReadOnly Property TotalTTC_Reserved() As Double
        Get
            Return mTotalTTC_Reserved
        End Get
    End Property
#End Region

End Class
