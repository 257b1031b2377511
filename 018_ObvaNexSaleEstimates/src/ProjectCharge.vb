' Wraps one project charge, identified by a code and a VAT code, as a Row of typed columns. When
' it has a ProjectCharges parent, each setter writes the parent's charge table, then the local
' row, and then asks the project three levels up to recompute that VAT code. Without a parent, a
' setter only changes the row. CheckRow gives each missing value column a default, so Type and the
' five amounts are always present.
Imports ObvaNex.Library

<ComClass()> _
Public Class ProjectCharge
  Implements IDisposable

  ''' <summary>
  ''' How the charge is calculated; stored in the row as its Integer value, with Pourcentage as the
  ''' default that CheckRow sets.
  ''' </summary>
  Public Enum TypeCalculCharges
    Amount = 0
    Pourcentage = 1
    Pourcentage_Minimum = 2
    Pourcentage_Maximum = 3
    Pourcentage_Minimum_Maximum = 4
  End Enum

  Private mParent As ProjectCharges
  ''' <summary>
  ''' The charge's data; this object owns it and disposes it, including a row passed in through the
  ''' first constructor.
  ''' </summary>
  Private Row As Row

  Public Sub New(ByRef Parent As ProjectCharges, ByRef Row As Row)

    If Parent Is Nothing Then
      Throw New ExceptionTranslated(Translation.Message.SE_ArgumentNull, "Parent")
    End If
    If Row Is Nothing Then
      Throw New ExceptionTranslated(Translation.Message.SE_ArgumentNull, "Row")
    End If

    Me.mParent = Parent
    Me.Row = Row
    Me.CheckRow()

  End Sub

  ''' <summary>
  ''' Builds a charge with no parent, so its setters change only this row and trigger no
  ''' recalculation.
  ''' </summary>
  Public Sub New(ByVal Code As String, ByVal CodeVAT As Integer)

    If Len(Code) = 0 Then
      Throw New ExceptionTranslated(Translation.Message.SE_ArgumentEmpty, "Code")
    End If

    Me.Row = New Row()
    Me.Row.Add1("Code", Code)
    Me.Row.Add2("CodeVAT", CodeVAT)
    Me.CheckRow()

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose

    If Me.Row IsNot Nothing Then
      Me.Row.Dispose()
      Me.Row = Nothing
    End If

    Me.mParent = Nothing
    GC.SuppressFinalize(Me)

  End Sub

  ''' <summary>
  ''' Adds defaults only for absent keys, so values already in a row are kept: Type becomes
  ''' Pourcentage and every amount 0.0.
  ''' </summary>
  Private Sub CheckRow()

    If Me.Row.ContainsKey("Type") = False Then
      Me.Row.Add2("Type", CInt(TypeCalculCharges.Pourcentage))
    End If
    If Me.Row.ContainsKey("Pourcentage") = False Then
      Me.Row.Add3("Pourcentage", 0.0)
    End If
    If Me.Row.ContainsKey("Amount") = False Then
      Me.Row.Add3("Amount", 0.0)
    End If
    If Me.Row.ContainsKey("Minimum") = False Then
      Me.Row.Add3("Minimum", 0.0)
    End If
    If Me.Row.ContainsKey("Maximum") = False Then
      Me.Row.Add3("Maximum", 0.0)
    End If
    If Me.Row.ContainsKey("Total") = False Then
      Me.Row.Add3("Total", 0.0)
    End If

  End Sub

  Public ReadOnly Property Parent() As ProjectCharges
    Get
      Return Me.mParent
    End Get
  End Property

  Public Function ToObject() As Object
    Return Me
  End Function


  ''' <summary>
  ''' Returns the row this object holds; writing to it skips the table update and the recalculation
  ''' that the setters perform.
  ''' </summary>
  Public Function GetRow() As Row
    Return Me.Row
  End Function


  Public ReadOnly Property Code() As String
    Get
      Code = CStr(Me.Row.Item("Code"))
    End Get
  End Property

  Public ReadOnly Property CodeVAT() As Integer
    Get
      CodeVAT = Me.Row.Item2("CodeVAT")
    End Get
  End Property

  Public Property Type() As TypeCalculCharges
    Get
      Return CType(Me.Row.Item2("Type"), TypeCalculCharges)
    End Get
    Set(ByVal value As TypeCalculCharges)
      If Me.mParent IsNot Nothing Then
        ' The table row is addressed by the pair of code and VAT code, both as text. It is written
        ' before the local row and before the recalculation, so the table already holds the new
        ' value when UpdatePrice_VAT runs.
        Me.mParent.sDataCharges.Update(CStr(Me.Row.Item("Code")), CStr(Me.Row.Item("CodeVAT")), "Type", value)
      End If
      Me.Row.Item("Type") = value
      If Me.mParent IsNot Nothing Then
        ' Only this charge's VAT code is recomputed; the same three steps repeat in the
        ' Pourcentage, Amount, Minimum and Maximum setters.
        Me.mParent.Parent.Parent.Parent.UpdatePrice_VAT("", CodeVAT, 0, 0, 0)
      End If
    End Set
  End Property

  Public Property Pourcentage() As Double
    Get
      Return Me.Row.Item3("Pourcentage")
    End Get
    Set(ByVal value As Double)
      If Me.mParent IsNot Nothing Then
        Me.mParent.sDataCharges.Update(CStr(Me.Row.Item("Code")), CStr(Me.Row.Item("CodeVAT")), "Pourcentage", value)
      End If
      Me.Row.Item("Pourcentage") = value
      If Me.mParent IsNot Nothing Then
        Me.mParent.Parent.Parent.Parent.UpdatePrice_VAT("", CodeVAT, 0, 0, 0)
      End If
    End Set
  End Property

  Public Property Amount() As Double
    Get
      Return Me.Row.Item3("Amount")
    End Get
    Set(ByVal value As Double)
      If Me.mParent IsNot Nothing Then
        Me.mParent.sDataCharges.Update(CStr(Me.Row.Item("Code")), CStr(Me.Row.Item("CodeVAT")), "Amount", value)
      End If
      Me.Row.Item("Amount") = value
      If Me.mParent IsNot Nothing Then
        Me.mParent.Parent.Parent.Parent.UpdatePrice_VAT("", CodeVAT, 0, 0, 0)
      End If
    End Set
  End Property

  Public Property Minimum() As Double
    Get
      Return Me.Row.Item3("Minimum")
    End Get
    Set(ByVal value As Double)
      If Me.mParent IsNot Nothing Then
        Me.mParent.sDataCharges.Update(CStr(Me.Row.Item("Code")), CStr(Me.Row.Item("CodeVAT")), "Minimum", value)
      End If
      Me.Row.Item("Minimum") = value
      If Me.mParent IsNot Nothing Then
        Me.mParent.Parent.Parent.Parent.UpdatePrice_VAT("", CodeVAT, 0, 0, 0)
      End If
    End Set
  End Property

  Public Property Maximum() As Double
    Get
      Return Me.Row.Item3("Maximum")
    End Get
    Set(ByVal value As Double)
      If Me.mParent IsNot Nothing Then
        Me.mParent.sDataCharges.Update(CStr(Me.Row.Item("Code")), CStr(Me.Row.Item("CodeVAT")), "Maximum", value)
      End If
      Me.Row.Item("Maximum") = value
      If Me.mParent IsNot Nothing Then
        Me.mParent.Parent.Parent.Parent.UpdatePrice_VAT("", CodeVAT, 0, 0, 0)
      End If
    End Set
  End Property

  Public ReadOnly Property Total() As Double
    Get
      Return Me.Row.Item3("Total")
    End Get
  End Property

  ''' <summary>
  ''' Friend, and unlike the public setters it calls no recalculation, so writing a computed total
  ''' starts no further UpdatePrice_VAT; the local row is set first, then the table when a parent
  ''' exists.
  ''' </summary>
  Friend Sub SetTotal(ByVal Value As Double)
    Row.Item("Total") = Value
    If Me.mParent IsNot Nothing Then
      Me.mParent.sDataCharges.Update(CStr(Me.Row.Item("Code")), CStr(Me.Row.Item("CodeVAT")), "Total", Value)
    End If
  End Sub

End Class
