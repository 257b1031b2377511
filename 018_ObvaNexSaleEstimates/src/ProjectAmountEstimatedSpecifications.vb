' Keeps a fixed snapshot of four project totals (cost, total before tax, VAT and TTC). They are
' read from the row held by the parent's own parent when the instance is built. The properties
' only hand back those copies, so a later change to that row is seen only by a new instance.
' Dispose just drops the parent reference.
Imports ObvaNex.Library

<ComClass()> _
Public Class ProjectAmountEstimatedSpecifications
  Implements IDisposable

#Region " Members "

  Private mParent As ProjectAmount

  Private mTotalCost As Double
  Private mTotal As Double
  Private mTotalVAT As Double
  Private mTotalTTC As Double

#End Region

#Region " Constructor / destructor "

  Public Sub New(ByRef Parent As ProjectAmount)

    If Parent Is Nothing Then
      Throw New ExceptionTranslated(Translation.Message.SE_ArgumentNull, "Parent")
    End If

    Me.mParent = Parent

    ' Each column is read once, here, as a Double through Item3, and nothing reloads them
    ' afterwards; a null Parent is rejected above before any of this runs.
    Me.mTotalCost = Parent.Parent.mRow.Item3("Project_TotalCost")
    Me.mTotal = Parent.Parent.mRow.Item3("Project_TotalEntreprise")
    Me.mTotalVAT = Parent.Parent.mRow.Item3("Project_TotalEntrepriseVAT")
    Me.mTotalTTC = Parent.Parent.mRow.Item3("Project_TotalEntrepriseTTC")

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose

    Me.mParent = Nothing
    GC.SuppressFinalize(Me)

  End Sub

#End Region

#Region " ProjectAmount "

  Public ReadOnly Property Parent() As ProjectAmount
    Get
      Parent = Me.mParent
    End Get
  End Property

#End Region

#Region " Total"

  Public ReadOnly Property TotalCost() As Double
    Get
      TotalCost = Me.mTotalCost
    End Get
  End Property

  Public ReadOnly Property Total() As Double
    Get
      Total = Me.mTotal
    End Get
  End Property

  Public ReadOnly Property TotalVAT() As Double
    Get
      TotalVAT = Me.mTotalVAT
    End Get
  End Property

  Public ReadOnly Property TotalTTC() As Double
    Get
      TotalTTC = Me.mTotalTTC
    End Get
  End Property

#End Region

End Class
