' Represents one article of the materials catalogue, held as a key/value row that carries its
' code, texts, display flags, unit and a chain of prices. Each price setter rebuilds the chain in
' a ValuesDefinition: purchase times the FG rate gives production, production times the Ben rate
' gives unit price, and the unit price times the VAT rate gives the TTC price, with the VAT amount
' as their difference. An attached article sends each change to its owning ArticlesDefinition
' first and then copies it into its own row. An article built from the second constructor has no
' owner and only changes its row. When purchase or FG rate changes, the new values are also pushed
' to the work–article link table, and linked works are made to recompute.
<ComClass()>
Partial Public Class ArticleDefinition
  Implements Library.IElementPrice
  Implements Library.IElementCode
#Region "Dim Global"
  ''' <summary>
  ''' Owning collection; Nothing for an article built by the second constructor, and every Update
  ''' call, link update and folder test is guarded on it.
  ''' </summary>
  Private mParent As ArticlesDefinition
  ''' <summary>
  ''' Kept even when detached, because rounding and the VAT table are both reached through it.
  ''' </summary>
  Private mMaterials As Materials_Class
  ''' <summary>
  ''' May stay Nothing, either for a detached article or when building the links failed, so users of
  ''' ContractorsLink must check it.
  ''' </summary>
  Private mContractorsLink As Article_Contractors_Links
  ''' <summary>
  ''' Single store of the article's data: every getter reads this row, and every setter writes it
  ''' after the owner has been updated.
  ''' </summary>
  Private Row As Library.Row
  ''' <summary>
  ''' Read once per instance; used when a row has no Unit and forced as the unit of any folder.
  ''' </summary>
  Private default_Unit As String = GeneralsMat.Translator.GetDefaultUnit
#End Region
#Region "Constructor"

  ''' <summary>
  ''' Attaches the article to an existing row of its owner. CheckRow only adds missing columns to
  ''' that row, so values already there are kept.
  ''' </summary>
  Public Sub New(ByRef Parent As ArticlesDefinition, ByRef Row As Library.Row)
    If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ValueIsInvalid, "Parent")
    If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ValueIsInvalid, "Row")
    ' The code is the key passed to every owner Update call, so a row without a code is refused
    ' here.
    If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ValueIsInvalid, "Code")

    Me.mParent = Parent
    Me.mMaterials = Parent.Parent
    Me.Row = Row

    ' Runs before the contractor links are built, so any getter used from then on finds every
    ' column.
    CheckRow()

    ' A failure while building the contractor links is swallowed: the article stays usable, and
    ' ContractorsLink then returns Nothing.
    Try
      Me.mContractorsLink = New Article_Contractors_Links(Me)
    Catch ex As System.Exception
      Me.mContractorsLink = Nothing
    End Try

  End Sub
  ''' <summary>
  ''' Builds a detached article with a fresh row. The given Code always wins over a Code column in
  ''' CopyFromRow, and every other column is copied across.
  ''' </summary>
  Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByRef CopyFromRow As Library.Row)
    If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ValueIsInvalid, "Code")
    If Materials Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ValueIsInvalid, "Materials")
    Me.mParent = Nothing 'Not attached at the Articles
    Me.mMaterials = Materials
    Me.mContractorsLink = Nothing

    Row = New Library.Row
    Row.Add1("Code", Code)
    ' A Nothing or empty source gives a row holding only the code plus the defaults from CheckRow.
    If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
      Dim Keys() As String
      Keys = CopyFromRow.Keys
      For i As Integer = 0 To Keys.Length - 1
        If Keys(i) <> "Code" Then
          Row.Add(Keys(i), CopyFromRow.Item(Keys(i)))
        End If
      Next
    End If

    CheckRow()

  End Sub
  ''' <summary>
  ''' Releases the row and the contractor links and drops the owner reference; the article must not
  ''' be read after this, since Row is then Nothing.
  ''' </summary>
  Public Sub Dispose() Implements Library.IElementCode.Dispose
    If Me.Row IsNot Nothing Then
      Me.Row.Dispose()
      Me.Row = Nothing
    End If
    Me.mParent = Nothing
    If Me.mContractorsLink IsNot Nothing Then
      Me.mContractorsLink.Dispose()
      Me.mContractorsLink = Nothing
    End If
    GC.SuppressFinalize(Me)
  End Sub
  ''' <summary>
  ''' Adds each expected column only when it is absent and never overwrites one. Strings go in
  ''' through Add1, booleans through Add4, doubles through Add3 and the VAT code through Add2,
  ''' matching the typed readers in the getters. Quantity and price start hidden, and every amount
  ''' starts at zero.
  ''' </summary>
  Private Sub CheckRow()
    If Not Row.ContainsKey("Reference") Then Row.Add1("Reference", "")
    If Not Row.ContainsKey("Title") Then Row.Add1("Title", "")
    If Not Row.ContainsKey("Description") Then Row.Add1("Description", "")
    If Not Row.ContainsKey("Hidden") Then Row.Add4("Hidden", False)
    If Not Row.ContainsKey("HiddenCode") Then Row.Add4("HiddenCode", False)

    If Not Row.ContainsKey("Unit") Then Row.Add1("Unit", Me.default_Unit)
    If Not Row.ContainsKey("HiddenPrice") Then Row.Add4("HiddenPrice", True)
    If Not Row.ContainsKey("Price_Purchase") Then Row.Add3("Price_Purchase", 0)
    If Not Row.ContainsKey("Price_RateFG") Then Row.Add3("Price_RateFG", 0)
    If Not Row.ContainsKey("Price_Production") Then Row.Add3("Price_Production", 0)
    If Not Row.ContainsKey("Price_RateBen") Then Row.Add3("Price_RateBen", 0)
    If Not Row.ContainsKey("Price_Unit") Then Row.Add3("Price_Unit", 0)
    If Not Row.ContainsKey("Price_CodeVAT") Then Row.Add2("Price_CodeVAT", 0)
    If Not Row.ContainsKey("Price_UnitVAT") Then Row.Add3("Price_UnitVAT", 0)
    If Not Row.ContainsKey("Price_UnitTTC") Then Row.Add3("Price_UnitTTC", 0)
    If Not Row.ContainsKey("HiddenQty") Then Row.Add4("HiddenQty", True)
    If Not Row.ContainsKey("Labor") Then Row.Add4("Labor", False)
    If Not Row.ContainsKey("Quantity_Multiple") Then Row.Add3("Quantity_Multiple", 0)

  End Sub
#End Region
  Public Function ToObject() As Object

    Return Me

  End Function
  Public Function GetCodeProperty() As Library.Code Implements ObvaNex.Library.IElementCode.GetCodeProperty
    ' Detached articles have no code property and return Nothing.
    Return If(mParent Is Nothing, Nothing, mParent.GetCodeProperty(Row.Item("Code")))
  End Function
  Public Function GetRow() As Library.Row Implements ObvaNex.Library.IElementCode.GetRow
    Return Row
  End Function
  Public ReadOnly Property IsFolder() As Boolean Implements ObvaNex.Library.IElementCode.IsFolder
    Get
      ' A detached article is never a folder, so the folder rules in the setters (zero prices,
      ' default unit, no labor) apply only to attached articles.
      Return If(mParent Is Nothing, False, Library.Generals.IsFolder(mParent.Keys, Row.Item("Code"), mParent.CodeDelimitation))
    End Get
  End Property
#Region "Xml link with Materials"
  Private ReadOnly Property IElementCode_Parent() As Object Implements Library.IElementCode.Parent
    Get
      Return mParent
    End Get
  End Property
  Public ReadOnly Property Parent() As ArticlesDefinition
    Get
      Return mParent
    End Get
  End Property
  Public ReadOnly Property ContractorsLink() As Article_Contractors_Links
    Get
      Return mContractorsLink
    End Get
  End Property
#End Region
#Region "Properties"
  Public ReadOnly Property Code() As String Implements ObvaNex.Library.IElementCode.Code
    Get
      Return Row.Item("Code")
    End Get
  End Property
  Public Property Reference() As String Implements ObvaNex.Library.IElementPrice.Reference
    Get
      Return Row.Item("Reference")
    End Get
    Set(ByVal value As String)
      ' Setter pattern shared by the plain properties: the owner is updated before the local row,
      ' so if Update throws, the row keeps its old value.
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "Reference", value)
      Row.Item("Reference") = value
    End Set
  End Property
  Public Property Title() As String Implements ObvaNex.Library.IElementPrice.Title
    Get
      Return Row.Item("Title")
    End Get
    Set(ByVal value As String)
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "Title", value)
      Row.Item("Title") = value
    End Set
  End Property
  Public Property Description() As String Implements ObvaNex.Library.IElementPrice.Description
    Get
      Return Row.Item("Description")
    End Get
    Set(ByVal value As String)
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "Description", value)
      Row.Item("Description") = value
    End Set
  End Property
  Public Property Hidden() As Boolean Implements ObvaNex.Library.IElementPrice.Hidden
    Get
      Return Row.Item4("Hidden")
    End Get
    Set(ByVal value As Boolean)
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "Hidden", value)
      Row.Item("Hidden") = value
    End Set
  End Property
  Public Property HiddenCode() As Boolean Implements ObvaNex.Library.IElementPrice.HiddenCode
    Get
      Return Row.Item4("HiddenCode")
    End Get
    Set(ByVal value As Boolean)
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "HiddenCode", value)
      Row.Item("HiddenCode") = value
    End Set
  End Property
  Public Property HiddenQty() As Boolean Implements ObvaNex.Library.IElementPrice.HiddenQty
    Get
      Return Row.Item4("HiddenQty")
    End Get
    Set(ByVal value As Boolean)
      ' A folder always has its quantity hidden, whatever value is given.
      If Me.IsFolder Then
        value = True
      End If
      If Not Parent Is Nothing Then mParent.Update(Row.Item("Code"), "HiddenQty", value)
      Row.Item("HiddenQty") = value
    End Set
  End Property

  Public Property HiddenPrice() As Boolean Implements ObvaNex.Library.IElementPrice.HiddenPrice
    Get
      Return Row.Item4("HiddenPrice")
    End Get
    Set(ByVal value As Boolean)
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "HiddenPrice", value)
      Row.Item("HiddenPrice") = value
    End Set
  End Property
  Public Property Labor() As Boolean
    Get
      Return Row.Item4("Labor")
    End Get
    Set(ByVal value As Boolean)
      ' A folder can never be labor.
      If Me.IsFolder Then
        value = False
      End If
      If Parent IsNot Nothing Then mParent.Update(Row.Item("Code"), "Labor", value)
      Row.Item("Labor") = value
    End Set
  End Property
  Public Property Unit() As String
    Get
      Return Row.Item("Unit")
    End Get
    Set(ByVal value As String)
      ' A folder's unit is reset to the default unit.
      If Me.IsFolder Then
        value = Me.default_Unit
      End If
      If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), "Unit", value)
      Row.Item("Unit") = value
    End Set
  End Property
  Public Property Price_Purchase() As Double Implements ObvaNex.Library.IElementPrice.Price_Purchase
    Get
      Return Row.Item3("Price_Purchase")
    End Get
    Set(ByVal value As Double)
      'ContractorsLink.Price_Purchase
      '=> Article.Price_Purchase = existe déjà l'article à le recup
      If mParent IsNot Nothing Then
        ' Looks in the contractor link table for a row with this article's code that is marked
        ' Selected. If one exists, the first match's purchase price replaces the given value, so a
        ' selected contractor overrides a manual entry.
        Using myFilters As New Library.FiltersDefinition(mParent.sDataContractorsLink.Columns)
          myFilters.Add("Code", Row.Item("Code"))
          myFilters.Add("Selected", True)
          Dim keys() As Library.KeyDefinition2 = mParent.sDataContractorsLink.GetKeys(myFilters)
          If keys IsNot Nothing AndAlso keys.Length > 0 Then
            value = mParent.sDataContractorsLink.Rows(keys(0).Code, keys(0).Code2, "Price_Purchase")
          End If
        End Using
      End If
      ' The actual recomputation is done by the internal property, which skips the contractor
      ' lookup.
      Price_PurchaseNotUpdateByContractor = value
    End Set
  End Property
  ''' <summary>
  ''' Sets the purchase price and recomputes the chain. Example, with rounding that leaves these
  ''' figures unchanged: purchase 100, FG rate 10, Ben rate 20 and VAT rate 20 give production 110,
  ''' unit 132, TTC 158.4 and VAT 26.4.
  ''' </summary>
  Friend Property Price_PurchaseNotUpdateByContractor() As Double
    Get
      Return Row.Item3("Price_Purchase")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()
        myvalues.Add("Price_Purchase", GetPrice_Rounded(value))

        Dim TTC As Double
        Dim rFG As Double = 0
        ' An error while reading or rounding a rate is treated as a rate of 0, so the price still
        ' propagates.
        Try
          rFG = GetRate_Rounded(Me.Price_RateFG)
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_Production", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Purchase")).ToDouble * (1 + rFG / 100)))
        Dim r As Double = 0
        Try
          r = GetRate_Rounded(Me.Price_RateBen)
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_Unit", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Production")).ToDouble * (1 + r / 100)))

        TTC = 0
        Try
          TTC = Me.GetRate
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble * (1 + TTC / 100)))
        ' VAT is taken as the difference of the two rounded prices, so the stored TTC always
        ' equals the stored unit price plus the stored VAT.
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble)

        ' All recomputed columns are sent to the owner in one call, before the row is touched.
        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        Row.Item("Price_Purchase") = myvalues.Item(myvalues.IndexOf("Price_Purchase")).Value
        Row.Item("Price_Production") = myvalues.Item(myvalues.IndexOf("Price_Production")).Value
        Row.Item("Price_Unit") = myvalues.Item(myvalues.IndexOf("Price_Unit")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value

      End Using

      ' Runs only once the row holds the new prices, so the works recomputed from it see this
      ' change.
      If mParent IsNot Nothing Then UpdatePriceLinked()
    End Set
  End Property
  ''' <summary>
  ''' Sets the FG rate (rounded) and recomputes production from the current purchase price, then the
  ''' rest of the chain. Example: purchase 100 with a new rate of 15 gives production 115.
  ''' </summary>
  Public Property Price_RateFG() As Double
    Get
      Return Row.Item3("Price_RateFG")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()
        value = GetRate_Rounded(value)
        myvalues.Add("Price_RateFG", value)

        Dim TTC As Double, r As Double
        ' Uses the rounded rate, so the stored rate and the stored production agree.
        myvalues.Add("Price_Production", GetPrice_Rounded(Me.Price_Purchase * (1 + value / 100)))

        r = 0
        Try
          r = GetRate_Rounded(Me.Price_RateBen)
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_Unit", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Production")).ToDouble * (1 + r / 100)))

        TTC = 0
        Try
          TTC = Me.GetRate
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble * (1 + TTC / 100)))
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble)

        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        Row.Item("Price_RateFG") = myvalues.Item(myvalues.IndexOf("Price_RateFG")).Value
        Row.Item("Price_Production") = myvalues.Item(myvalues.IndexOf("Price_Production")).Value
        Row.Item("Price_Unit") = myvalues.Item(myvalues.IndexOf("Price_Unit")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value

      End Using

      ' Link rows get the new rate before the works are recomputed, so each work reads the updated
      ' rate from its link.
      If mParent IsNot Nothing Then
        UpdatePriceOfLinks(value)
        UpdatePriceLinked()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Sets production and keeps the chain consistent in one of three ways. Production 0 clears
  ''' purchase. A purchase of 0 is back-computed from the FG rate (production 110 with rate 10 gives
  ''' 100). Otherwise the FG rate is recomputed (production 120 over purchase 100 gives 20).
  ''' </summary>
  Public Property Price_Production() As Double
    Get
      Return Row.Item3("Price_Production")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()
        myvalues.Add("Price_Production", GetPrice_Rounded(value))

        If myvalues.Item(myvalues.IndexOf("Price_Production")).ToDouble = 0 Then
          myvalues.Add("Price_Purchase", 0)
        ElseIf Me.Price_Purchase = 0 Then
          Dim rFG As Double = 0
          Try
            rFG = GetRate_Rounded(Me.Price_RateFG)
          Catch ex As System.Exception
          End Try
          myvalues.Add("Price_Purchase", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Production")).ToDouble / (1 + rFG / 100)))
        Else
          ' Reached only when the purchase price is not zero, so the division is defined.
          myvalues.Add("Price_RateFG", GetRate_Rounded((myvalues.Item(myvalues.IndexOf("Price_Production")).ToDouble / Me.Price_Purchase - 1) * 100))
        End If

        Dim TTC As Double, r As Double
        r = 0
        Try
          r = GetRate_Rounded(Me.Price_RateBen)
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_Unit", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Production")).ToDouble * (1 + r / 100)))

        TTC = 0
        Try
          TTC = Me.GetRate
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble * (1 + TTC / 100)))
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble)

        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        ' Purchase and FG rate are written back only when the chosen branch computed them.
        If myvalues.IndexOf("Price_Purchase") >= 0 Then Row.Item("Price_Purchase") = myvalues.Item(myvalues.IndexOf("Price_Purchase")).Value
        If myvalues.IndexOf("Price_RateFG") >= 0 Then Row.Item("Price_RateFG") = myvalues.Item(myvalues.IndexOf("Price_RateFG")).Value
        Row.Item("Price_Production") = myvalues.Item(myvalues.IndexOf("Price_Production")).Value
        Row.Item("Price_Unit") = myvalues.Item(myvalues.IndexOf("Price_Unit")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value

        If mParent IsNot Nothing Then
          ' Every branch adds either Purchase or FG rate, so an attached article always reaches
          ' UpdatePriceLinked here; link rates are pushed only when the rate itself changed.
          If myvalues.IndexOf("Price_RateFG") >= 0 Then UpdatePriceOfLinks(myvalues.Item(myvalues.IndexOf("Price_RateFG")).ToDouble)
          If myvalues.IndexOf("Price_RateFG") >= 0 Or myvalues.IndexOf("Price_Purchase") >= 0 Then UpdatePriceLinked()
        End If
      End Using
    End Set
  End Property
  ''' <summary>
  ''' Sets the Ben rate and recomputes unit, TTC and VAT from the current production. Only this row
  ''' and the owner change: no link or work update follows.
  ''' </summary>
  Public Property Price_RateBen() As Double
    Get
      Return Row.Item3("Price_RateBen")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()
        myvalues.Add("Price_RateBen", GetRate_Rounded(value))
        ' Example: production 110 with a Ben rate of 20 gives unit 132.
        myvalues.Add("Price_Unit", GetPrice_Rounded(Me.Price_Production * (1 + myvalues.Item(myvalues.IndexOf("Price_RateBen")).ToDouble / 100)))

        Dim TTC As Double
        TTC = 0
        Try
          TTC = Me.GetRate
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble * (1 + TTC / 100)))
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble)

        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        Row.Item("Price_RateBen") = myvalues.Item(myvalues.IndexOf("Price_RateBen")).Value
        Row.Item("Price_Unit") = myvalues.Item(myvalues.IndexOf("Price_Unit")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value

      End Using

    End Set
  End Property
  ''' <summary>
  ''' Sets the unit price by recomputing the Ben rate against production. Example: unit 150 over
  ''' production 125 gives a rate of 20.
  ''' </summary>
  Public Property Price_Unit() As Double
    Get
      Return Row.Item3("Price_Unit")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If
      ' With no production, no rate can be derived. Instead, production is back-computed (unit 132
      ' with rate 20 gives 110), and the Price_Production setter then rebuilds the unit price
      ' itself.
      If Library.Generals.GetDouble(Me.Price_Production) = 0 Then
        Me.Price_Production = GetPrice_Rounded(value / (1 + Me.Price_RateBen / 100))
        Exit Property
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()
        myvalues.Add("Price_Unit", GetPrice_Rounded(value))
        myvalues.Add("Price_RateBen", GetRate_Rounded((myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble / Me.Price_Production - 1) * 100))

        Dim TTC As Double
        TTC = 0
        Try
          TTC = Me.GetRate
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble * (1 + TTC / 100)))
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble)

        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        Row.Item("Price_RateBen") = myvalues.Item(myvalues.IndexOf("Price_RateBen")).Value
        Row.Item("Price_Unit") = myvalues.Item(myvalues.IndexOf("Price_Unit")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value

      End Using
    End Set
  End Property
  ''' <summary>
  ''' Changing the VAT code keeps the unit price and only recomputes TTC and VAT.
  ''' </summary>
  Public Property Price_CodeVAT() As Integer
    Get
      Return Row.Item2("Price_CodeVAT")
    End Get
    Set(ByVal value As Integer)
      If Me.IsFolder Then
        value = 0
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()

        myvalues.Add("Price_CodeVAT", value)

        Dim TTC As Double
        TTC = 0
        Try
          ' The rate is looked up for the new code, because GetRate would still read the old code
          ' from the row.
          If mMaterials.VATs IsNot Nothing Then TTC = mMaterials.VATs.GetRate(value)
        Catch ex As System.Exception
        End Try
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(Me.Price_Unit * (1 + TTC / 100)))
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - Me.Price_Unit)

        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        Row.Item("Price_CodeVAT") = myvalues.Item(myvalues.IndexOf("Price_CodeVAT")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value

      End Using
    End Set
  End Property
  ''' <summary>
  ''' VAT rate for the code currently in the row, or 0 without a VAT table. Errors from the lookup
  ''' reach the caller; the setters catch them and use 0.
  ''' </summary>
  Public Function GetRate() As Double
    If mMaterials.VATs IsNot Nothing Then
      GetRate = mMaterials.VATs.GetRate(Me.Price_CodeVAT)
    Else
      GetRate = 0
    End If
  End Function
  Public ReadOnly Property Price_UnitVAT() As Double
    Get
      Return Row.Item3("Price_UnitVAT")
    End Get
  End Property
  ''' <summary>
  ''' Sets the TTC price and works backwards: unit = TTC / (1 + VAT/100), VAT = the difference, and
  ''' the Ben rate is recomputed against production. Example: TTC 158.4 at 20 % gives unit 132, and
  ''' over production 110 gives a rate of 20.
  ''' </summary>
  Public Property Price_UnitTTC() As Double
    Get
      Return Row.Item3("Price_UnitTTC")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If

      Dim TTC As Double
      TTC = 0
      Try
        TTC = Me.GetRate
      Catch ex As System.Exception
      End Try
      ' With no production, both divisions are applied in turn, each rounded, and the result is
      ' handed to the Price_Production setter, which rebuilds the rest.
      If Me.Price_Production = 0 Then
        Me.Price_Production = GetPrice_Rounded(GetPrice_Rounded(value / (1 + TTC / 100)) / (1 + Me.Price_RateBen / 100))
        Exit Property
      End If
      Using myvalues As Library.ValuesDefinition = CreateValuesDefinition()
        myvalues.Add("Price_UnitTTC", GetPrice_Rounded(value))
        myvalues.Add("Price_Unit", GetPrice_Rounded(myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble / (1 + TTC / 100)))
        myvalues.Add("Price_UnitVAT", myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).ToDouble - myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble)

        myvalues.Add("Price_RateBen", GetRate_Rounded((myvalues.Item(myvalues.IndexOf("Price_Unit")).ToDouble / Me.Price_Production - 1) * 100))

        If mParent IsNot Nothing Then mParent.Update(Row.Item("Code"), myvalues)

        Row.Item("Price_RateBen") = myvalues.Item(myvalues.IndexOf("Price_RateBen")).Value
        Row.Item("Price_Unit") = myvalues.Item(myvalues.IndexOf("Price_Unit")).Value
        Row.Item("Price_UnitTTC") = myvalues.Item(myvalues.IndexOf("Price_UnitTTC")).Value
        Row.Item("Price_UnitVAT") = myvalues.Item(myvalues.IndexOf("Price_UnitVAT")).Value
      End Using
    End Set
  End Property
  Public Property Quantity_Multiple() As Double Implements ObvaNex.Library.IElementPrice.Quantity_Multiple
    Get
      Return Row.Item3("Quantity_Multiple")
    End Get
    Set(ByVal value As Double)
      If Me.IsFolder Then
        value = 0
      End If
      If Not Parent Is Nothing Then mParent.Update(Row.Item("Code"), "Quantity_Multiple", value)
      Row.Item("Quantity_Multiple") = value
    End Set
  End Property
  ''' <summary>
  ''' Makes every work linked to this article recompute its prices. Assigning each work's purchase
  ''' price to itself triggers that work's own cascade. It reaches the works through Parent, so it
  ''' is only called when the article is attached.
  ''' </summary>
  Private Sub UpdatePriceLinked()
    Dim mWorks As WorksDefinition
    Dim Keys() As String
    mWorks = Parent.Parent.Works
    If mWorks Is Nothing Then Exit Sub
    If mWorks.sDataArticlesLink Is Nothing Then Exit Sub
    Keys = mWorks.sDataArticlesLink.Keys2(Code)
    If Keys Is Nothing Then Exit Sub
    Dim mWork As WorkDefinition
    For i As Integer = 0 To Keys.Length - 1
      mWork = mWorks(Keys(i))
      mWork.Price_Purchase = mWork.Price_Purchase ' On reforce le calcul du recalcul du prix
    Next

  End Sub
  ''' <summary>
  ''' Copies the article's FG rate into the work–article link rows for this code that are flagged to
  ''' take their rate from the article; other link rows keep their own rate. A failure of the bulk
  ''' update is ignored.
  ''' </summary>
  Private Sub UpdatePriceOfLinks(ByVal value As Double)
    Dim mWorks As WorksDefinition
    mWorks = Parent.Parent.Works
    If mWorks Is Nothing Then Exit Sub
    If mWorks.sDataArticlesLink Is Nothing Then Exit Sub

    Using myfilters As New Library.FiltersDefinition(mWorks.sDataArticlesLink.Columns), myvalues As New Library.ValuesDefinition(mWorks.sDataArticlesLink.Columns)
      myfilters.Add(Library.FilterCondition.And, "CodeArticle", Library.FilterOperator.Egual, Code)
      myfilters.Add(Library.FilterCondition.And, "Price_RateFG_FromArticle", Library.FilterOperator.Egual, True)

      myvalues.Add("Price_RateFG", value)

      Try
        mWorks.sDataArticlesLink.Updates(myfilters, myvalues)
      Catch ex As System.Exception
      End Try
    End Using
  End Sub
  ''' <summary>
  ''' Returns -1 for a detached article, which has no code delimiter to measure its depth with.
  ''' </summary>
  Public Function GetLevel() As Integer Implements ObvaNex.Library.IElementCode.GetLevel
    If mParent Is Nothing Then Return -1
    Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
  End Function
#End Region
#Region "IElementPrice"
  ''' <summary>
  ''' A catalogue article is its own library element and is priced by one unit, so these members
  ''' of IElementPrice answer for a quantity of one; setting the quantity changes nothing.
  ''' </summary>
  Private ReadOnly Property IElementPrice_CodeLibrary() As String Implements Library.IElementPrice.CodeLibrary
    Get
      Return Code
    End Get
  End Property
  Private Property IElementPrice_Quantity() As Double Implements Library.IElementPrice.Quantity
    Get
      Return 1
    End Get
    Set(ByVal value As Double)
    End Set
  End Property
  Private ReadOnly Property IElementPrice_Quantity_Total() As Double Implements Library.IElementPrice.Quantity_Total
    Get
      Return 1
    End Get
  End Property
  Private ReadOnly Property IElementPrice_Price_Total() As Double Implements Library.IElementPrice.Price_Total
    Get
      Return Price_Unit
    End Get
  End Property
#End Region
#Region "Private"
  ''' <summary>
  ''' Every stored price goes through the materials plugin's price rounder; rates use a separate
  ''' rounder below.
  ''' </summary>
  Private Function GetPrice_Rounded(ByVal Value As Double) As Double
    Return mMaterials.Plugin.ArroundPrice.GetRounded(Value)
  End Function
  Private Function GetRate_Rounded(ByVal Value As Double) As Double
    Return mMaterials.Plugin.ArroundRate.GetRounded(Value)
  End Function
  ''' <summary>
  ''' When attached, the values are bound to the owner's columns so that Update can match them. A
  ''' detached article gets an unbound set that is used only to compute the values written to its
  ''' own row.
  ''' </summary>
  Private Function CreateValuesDefinition() As Library.ValuesDefinition
    If mParent Is Nothing Then
      Return New Library.ValuesDefinition
    Else
      Return New Library.ValuesDefinition(mParent.sData.Columns)
    End If
  End Function

#End Region
End Class
