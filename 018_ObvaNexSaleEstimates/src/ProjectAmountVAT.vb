' Exposes the totals of one VAT code within a project amount, cached from that code's row in the
' VAT table reached three parents up. The constructor turns a position in the table's key list
' into the code, and Read then copies every column into fields. Getters return the cached fields.
' The fixed-charge setter writes the table, asks the project to recompute that VAT code and
' rereads, so the cache follows the recalculation. Charge collections are built fresh on each
' read.
Imports ObvaNex.Library

<ComClass()> _
Public Class ProjectAmountVAT
  Implements IDisposable

#Region " Members "

  Private mParent As ProjectAmount
  Private mCode As Integer

  Private mRate As Double
  Private mTotalCost As Double
  Private mTotalEntreprise As Double
  Private mTotalEntrepriseVAT As Double
  Private mTotalEntrepriseTTC As Double
  Private mFixedCharge As Double
  Private mTotalProduct As Double
  Private mTotal As Double
  Private mTotalVAT As Double
  Private mTotalTTC As Double

  Private mTotalReserved As Double
  Private mTotalVATReserved As Double
  Private mTotalTTCReserved As Double
#End Region

#Region " Constructor / destructor "

  Public Sub New(ByRef Parent As ProjectAmount, ByVal Index As Integer)

    If Parent Is Nothing Then
      Throw New ExceptionTranslated(Translation.Message.SE_ArgumentNull, "Parent")
    End If

    Me.mParent = Parent

    ' Index is a position in the VAT key list, not a code: the key found at that position is
    ' converted to Integer and kept as the code for every later lookup and update.
    Me.mCode = CInt(Parent.Parent.Parent.VATs.sData.Keys(Index))

    Me.Read()

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose

    Me.mParent = Nothing
    GC.SuppressFinalize(Me)

  End Sub

#End Region

#Region " IniRead "

  ''' <summary>
  ''' Reloads all thirteen cached values; the constructor and the FixedCharge setter are its callers
  ''' here, so the fields go stale if the VAT table changes by any other route.
  ''' </summary>
  Private Sub Read()

    ' The VAT table is keyed by the code as text, hence CStr; the row is released when the Using
    ' block ends, after every value has been copied into a field.
    Using vatRow As Row = Me.Parent.Parent.Parent.VATs.sData.Rows(CStr(Me.mCode))
      Me.mRate = vatRow.Item3("Rate")
      Me.mTotalCost = vatRow.Item3("TotalCost")
      Me.mTotalEntreprise = vatRow.Item3("TotalEntreprise")
      Me.mTotalEntrepriseVAT = vatRow.Item3("TotalEntrepriseVAT")
      Me.mTotalEntrepriseTTC = vatRow.Item3("TotalEntrepriseTTC")
      Me.mFixedCharge = vatRow.Item3("FixedCharge")
      Me.mTotalProduct = vatRow.Item3("TotalProduct")
      Me.mTotal = vatRow.Item3("Total")
      Me.mTotalVAT = vatRow.Item3("TotalVAT")
      Me.mTotalTTC = vatRow.Item3("TotalTTC")
      Me.mTotalReserved = vatRow.Item3("TotalReserved")
      Me.mTotalVATReserved = vatRow.Item3("TotalVATReserved")
      Me.mTotalTTCReserved = vatRow.Item3("TotalTTCReserved")
    End Using

  End Sub

#End Region

#Region " ProjectAmount "

  Public ReadOnly Property Parent() As ProjectAmount
    Get
      Return Me.mParent
    End Get
  End Property

#End Region

#Region " Code"

  Public ReadOnly Property Code() As Integer
    Get
      Code = Me.mCode
    End Get
  End Property

#End Region

#Region " VAT"

  Public ReadOnly Property Rate() As Double
    Get
      Return Me.mRate
    End Get
  End Property

#End Region

#Region " Total Cost "

  Public ReadOnly Property TotalCost() As Double
    Get
      Return Me.mTotalCost
    End Get
  End Property


  ''' <summary>
  ''' A new ProjectCharges is built on each read, over the cost-based charge data of the project two
  ''' levels up, with this VAT line as its parent.
  ''' </summary>
  Public ReadOnly Property ChargesFromTotalCost() As ProjectCharges
    Get
      Return New ProjectCharges(Me, Me.mParent.Parent.sDataChargesFromCost)
    End Get
  End Property

#End Region

#Region " Total Entreprise "

  Public ReadOnly Property TotalEntreprise() As Double
    Get
      Return Me.mTotalEntreprise
    End Get
  End Property

  Public ReadOnly Property TotalEntrepriseVAT() As Double
    Get
      Return Me.mTotalEntrepriseVAT
    End Get
  End Property

  Public ReadOnly Property TotalEntrepriseTTC() As Double
    Get
      Return Me.mTotalEntrepriseTTC
    End Get
  End Property

#End Region

#Region " Fixed Charge "

  Public Property FixedCharge() As Double
    Get
      Return Me.mFixedCharge
    End Get
    Set(ByVal Value As Double)

      ' An unchanged value leaves early, skipping both the table write and the recalculation.
      If Me.mFixedCharge = Value Then Exit Property

      ' The table is written first so it already holds the new charge when UpdatePrice_VAT
      ' recomputes this VAT code, and Read runs last so the fields pick up whatever the
      ' recalculation wrote back.
      Me.Parent.Parent.Parent.VATs.sData.Update(CStr(Me.mCode), "FixedCharge", Value)

      Me.mParent.Parent.UpdatePrice_VAT("", Me.mCode, 0, 0, 0)

      Me.Read()

    End Set
  End Property

#End Region

#Region " Total Product "

  Public ReadOnly Property TotalProduct() As Double
    Get
      Return Me.mTotalProduct
    End Get
  End Property

  ''' <summary>
  ''' Same pattern as ChargesFromTotalCost, but over the product-based charge data.
  ''' </summary>
  Public ReadOnly Property ChargesFromTotalProduct() As ProjectCharges
    Get
      Return New ProjectCharges(Me, Me.mParent.Parent.sDataChargesFromProduct)
    End Get
  End Property

#End Region

#Region " Project Total"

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
      Return Me.mTotalTTC
    End Get
  End Property

#End Region

#Region " Project Reserved Total"

  Public ReadOnly Property TotalReserved() As Double
    Get
      Return Me.mTotalReserved
    End Get
  End Property

  Public ReadOnly Property TotalVATReserved() As Double
    Get
      Return Me.mTotalVATReserved
    End Get
  End Property

  Public ReadOnly Property TotalTTCReserved() As Double
    Get
      Return Me.mTotalTTCReserved
    End Get
  End Property

#End Region


End Class
