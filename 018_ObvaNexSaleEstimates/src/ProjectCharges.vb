' Exposes the charges attached to one VAT amount of a project. The charges are rows of a
' two-part-key table whose second key part is the parent's code, so this collection sees only its
' own rows while the table may hold other parents' charges. Add(Charge) and Remove change rows and
' then ask the project, three Parent steps up, to recompute VAT prices for this parent code.
' GetPrice applies the charges to a cost and writes each charge's computed total back onto its
' row.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
<ComClass()> _
Public Class ProjectCharges
  Implements IDisposable
  ''' <summary>
  ''' Owner whose Code is the second key part of every row this collection reads or writes.
  ''' </summary>
  Private mParent As ProjectAmountVAT
  Friend sDataCharges As ITable2
  '
  '==========================================================================================
  '
  Public Sub New(ByRef Parent As ProjectAmountVAT, ByRef DataCharges As ITable2)
    ' Both arguments are required; a null raises a translated ArgumentRequired error before any
    ' field is set.
    If Parent Is Nothing Then Throw New ExceptionTranslated(Message.ArgumentRequired, "Parent")
    If DataCharges Is Nothing Then Throw New ExceptionTranslated(Message.ArgumentRequired, "DataCharges")
    '
    Me.mParent = Parent
    Me.sDataCharges = DataCharges
  End Sub
  '
  '==========================================================================================
  '
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Only drops the references; neither the parent nor the table is disposed here.
    Me.mParent = Nothing
    Me.sDataCharges = Nothing
    GC.SuppressFinalize(Me)
  End Sub
  '
  '==========================================================================================
  '
  Public ReadOnly Property Parent As ProjectAmountVAT
    Get
      Return Me.mParent
    End Get
  End Property
  '
  '==========================================================================================
  '
  Public ReadOnly Property Count As Integer
    Get
      ' Counts only the rows whose second key is the parent's code, not the whole table.
      Return Me.sDataCharges.RowsCountForCode2(Me.mParent.Code)
    End Get
  End Property
  '
  '==========================================================================================
  '
  Public Sub Add(ByVal Code As String)
    If Me.sDataCharges.ReadOnly Then Throw New ExceptionTranslated(Message.ProjectReadOnly)
    '
    Me.sDataCharges.Add(Code, Me.mParent.Code)
  End Sub
  '
  '==========================================================================================
  '
  Public Sub Add(ByRef Charge As ProjectCharge)
    If Me.sDataCharges.ReadOnly Then Throw New ExceptionTranslated(Message.ProjectReadOnly)
    ' Rejects a code that already exists for this parent before inserting, so each charge code
    ' appears once per parent.
    If Charge Is Nothing Then Throw New ExceptionTranslated(Message.NotFound, "Charge")
    '
    '
    If Me(Charge.Code) IsNot Nothing Then Throw New ExceptionTranslated(Message.AlreadyExist, Charge.Code)
    '
    Me.sDataCharges.Add(Charge.Code, Me.mParent.Code, Charge.GetRow)
    '
    Me.mParent.Parent.Parent.UpdatePrice_VAT("", Me.mParent.Code)
  End Sub
  '
  '==========================================================================================
  '
  Public Sub Remove(ByVal Code As String)
    ' The row is addressed by the pair (charge code, parent code); after removal the project
    ' recomputes VAT prices for this parent.
    If Me.sDataCharges.ReadOnly Then Throw New ExceptionTranslated(Message.ProjectReadOnly)
    '
    Me.sDataCharges.Remove(New KeyDefinition2(Code, Me.mParent.Code))
    '
    Me.mParent.Parent.Parent.UpdatePrice_VAT("", Me.mParent.Code)
  End Sub
  '
  '==========================================================================================
  '
  Default Public ReadOnly Property Item(ByVal Code As String) As ProjectCharge
    Get
      ' A missing pair gives Nothing rather than an error; Add(Charge) relies on this to detect
      ' duplicates.
      Dim Row As Row = Me.sDataCharges.Rows(Code, Me.mParent.Code)
      '
      If Row Is Nothing Then Return Nothing
      Return New ProjectCharge(Me, Row)
    End Get
  End Property
  '
  Friend Function GetPrice(ByVal Cost As Double) As Double
    ' Returns Cost plus the sum of all charges. Amount charges add their fixed Amount; the others
    ' take Pourcentage percent of Cost, rounded, then clamped as the type requires. Example: Cost
    ' 1000 at 5 percent gives 50; under Pourcentage_Maximum with Maximum 40 this becomes 40, so
    ' the result is 1040.
    Dim Items() As String
    Dim Charge As ProjectCharge
    Dim Montant As Double
    Dim Total As Double
    '
    Items = Me.Keys
    Total = 0.0#
    ' When Keys is Nothing the loop is skipped and Cost is returned unchanged.
    If Not Items Is Nothing Then
      For Idx As Integer = 0 To Items.Length - 1
        Charge = New ProjectCharge(Me, Me.sDataCharges.Rows(Items(Idx), Me.mParent.Code))
        Select Case Charge.Type
          Case ProjectCharge.TypeCalculCharges.Amount
            ' SetTotal stores the value on the charge row, so computing a price also updates each
            ' row's total.
            Charge.SetTotal(Charge.Amount)
            Total += Charge.Amount
          Case Else
            Montant = Me.GetPrice_Rounded(Cost * Charge.Pourcentage / 100.0#)
            If Charge.Type = ProjectCharge.TypeCalculCharges.Pourcentage_Maximum Or Charge.Type = ProjectCharge.TypeCalculCharges.Pourcentage_Minimum_Maximum Then
              If Montant > Charge.Maximum Then
                Montant = Charge.Maximum
              End If
            End If
            ' Minimum is checked after Maximum, so under Pourcentage_Minimum_Maximum with Minimum
            ' above Maximum the Minimum wins.
            If Charge.Type = ProjectCharge.TypeCalculCharges.Pourcentage_Minimum Or Charge.Type = ProjectCharge.TypeCalculCharges.Pourcentage_Minimum_Maximum Then
              If Montant < Charge.Minimum Then
                Montant = Charge.Minimum
              End If
            End If
            Charge.SetTotal(Montant)
            Total += Montant
        End Select
      Next
    End If
    Return Cost + Total
  End Function
  '
  '==========================================================================================
  '
  Public ReadOnly Property Keys As String()
    Get
      Return Me.sDataCharges.Keys2(Me.mParent.Code)
    End Get
  End Property
  '
  '==========================================================================================
  '
#Region "Private Functions"

  ''' <summary>
  ''' Uses the price rounding of the plugin reached four Parent steps up.
  ''' </summary>
  Private Function GetPrice_Rounded(ByVal Value As Double) As Double
    Return mParent.Parent.Parent.Parent.Plugin.ArroundPrice.GetRounded(Value)
  End Function

#End Region
End Class
