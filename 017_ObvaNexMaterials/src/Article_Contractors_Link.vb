''' <summary>
''' Wraps one article-to-contractor link record, a Library.Row keyed by Code and CodeContractor,
''' holding reference, title, a selected flag and four price fields. Each constructor fills in
''' missing fields through CheckRow, so every property getter finds its key. When the link has a
''' parent collection, each setter first sends its change to the parent's Update and then copies the
''' value into the local row. Price setters keep Price_Purchase consistent with Price_Initial and
''' the two discount rates. For the selected link, the resulting purchase price is also pushed to
''' the owning article.
''' </summary>
<ComClass()> _
Public Class Article_Contractors_Link
    Implements IDisposable

    Private Const default_Reference As String = ""
    Private Const default_Title As String = ""
    Private Const default_Selected As Boolean = False

    Private Const default_Price_Initial As Double = 0.0
    Private Const default_Price_RateDiscount1 As Double = 0.0
    Private Const default_Price_RateDiscount2 As Double = 0.0
    Private Const default_Price_Purchase As Double = 0.0

    '******************************************************************************
    Private Row As Library.Row
    ''' <summary>
    ''' Parent collection; Nothing when built with the Materials-only constructor, and every setter
    ''' skips propagation in that case.
    ''' </summary>
    Private mParent As Article_Contractors_Links
    ''' <summary>
    ''' Gives access to the plugin's rounding helpers; set by every constructor and left in place by
    ''' Dispose.
    ''' </summary>
    Friend ReadOnly mMaterials As Materials_Class

    '******************************************************************************
    Public Sub New(ByRef Parent As Article_Contractors_Links, ByRef Row As Library.Row)
        ' Wraps an existing row rather than copying it, so later writes to Row are seen by whoever
        ' else holds the same row.
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Row")
        ' Code and CodeContractor together identify the link; an empty value for either is
        ' rejected before any state is set.
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Code")
        If Len(Row.Item("CodeContractor")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "CodeContractor")

        Me.mParent = Parent
        ' Walks four Parent levels up from the links collection to reach the materials object.
        Me.mMaterials = Parent.Parent.Parent.Parent
        Me.Row = Row

        ' Runs last so that fields absent from the supplied row get their defaults before any
        ' property reads them.
        Me.CheckRow()
    End Sub
    ''' <summary>
    ''' Standalone link with no parent: setters change only the local row and never reach a store or
    ''' an article.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByVal CodeContractor As String)
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Code")
        If Len(CodeContractor) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "CodeContractor")
        If Materials Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Materials")

        Me.mMaterials = Materials
        Me.mParent = Nothing

        Me.Row = New Library.Row()
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)

        Me.CheckRow()
    End Sub
    Public Sub New(ByRef Parent As Article_Contractors_Links, ByVal Code As String, ByVal CodeContractor As String, ByRef InitialValues As Library.ValuesDefinition)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Parent")

        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Code")
        If Len(CodeContractor) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "CodeContractor")

        Me.mParent = Parent
        Me.mMaterials = Parent.Parent.Parent.Parent

        Me.Row = New Library.Row()
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        ' A Nothing InitialValues leaves only the two key fields, and CheckRow then supplies
        ' defaults for the rest.
        If Not InitialValues Is Nothing Then
            Dim strFields() As String = InitialValues.Keys
            Dim I As Integer

            '---------------------------------------------------------------
            For I = 0 To InitialValues.Count - 1
                ' Code and CodeContractor are skipped, so the constructor arguments always win
                ' over any values of the same name in InitialValues.
                If Not strFields(I) = "Code" And Not strFields(I) = "CodeContractor" Then
                    Me.Row.Add(strFields(I), InitialValues.Item(InitialValues.IndexOf(strFields(I))).Value)
                End If
            Next I
        End If

        Me.CheckRow()
    End Sub
    ''' <summary>
    ''' Same as the ValuesDefinition overload, but reads each initial value from a Row by key.
    ''' </summary>
    Public Sub New(ByRef Parent As Article_Contractors_Links, ByVal Code As String, ByVal CodeContractor As String, ByRef InitialValues As Library.Row)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Parent")

        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "Code")
        If Len(CodeContractor) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MessageError_ParameterIsNothing, "CodeContractor")

        Me.mParent = Parent
        Me.mMaterials = Parent.Parent.Parent.Parent

        Me.Row = New Library.Row()
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        If Not InitialValues Is Nothing Then
            Dim strFields() As String = InitialValues.Keys
            Dim I As Integer

            '---------------------------------------------------------------
            For I = 0 To InitialValues.Count - 1
                If Not strFields(I) = "Code" And Not strFields(I) = "CodeContractor" Then
                    Me.Row.Add(strFields(I), InitialValues.Item(strFields(I)))
                End If
            Next I
        End If

        Me.CheckRow()
    End Sub

    ''' <summary>
    ''' Releases the row and drops the parent link; mMaterials is ReadOnly and stays set.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Me.Row Is Nothing Then
            Me.Row.Dispose()
            Me.Row = Nothing
        End If
        Me.mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Adds only missing keys, so values already supplied by a constructor are never overwritten.
    ''' Add1 is used for text, Add3 for prices and Add4 for the flag, matching the Item, Item3 and
    ''' Item4 readers in the properties.
    ''' </summary>
    Private Sub CheckRow()
        If Row.ContainsKey("Reference") = False Then
            Me.Row.Add1("Reference", default_Reference)
        End If
        If Row.ContainsKey("Title") = False Then
            Me.Row.Add1("Title", default_Title)
        End If
        If Row.ContainsKey("Selected") = False Then
            Me.Row.Add4("Selected", default_Selected)
        End If

        If Row.ContainsKey("Price_Initial") = False Then
            Me.Row.Add3("Price_Initial", default_Price_Initial)
        End If
        If Row.ContainsKey("Price_RateDiscount1") = False Then
            Me.Row.Add3("Price_RateDiscount1", default_Price_RateDiscount1)
        End If
        If Row.ContainsKey("Price_RateDiscount2") = False Then
            Me.Row.Add3("Price_RateDiscount2", default_Price_RateDiscount2)
        End If
        If Row.ContainsKey("Price_Purchase") = False Then
            Me.Row.Add3("Price_Purchase", default_Price_Purchase)
        End If
    End Sub

    Public ReadOnly Property Parent As Article_Contractors_Links
        Get
            Return Me.mParent
        End Get
    End Property
    Public Function GetRow() As Library.Row
        Return Me.Row
    End Function

    Public ReadOnly Property Code() As String
        Get
            Return Row.Item("Code")
        End Get
    End Property
    Public ReadOnly Property CodeContractor() As String
        Get
            Return Row.Item("CodeContractor")
        End Get
    End Property
    Public Property Reference() As String
        Get
            Return Me.Row.Item("Reference")
        End Get
        Set(ByVal Value As String)
            ' The parent store is updated first, keyed by this link's contractor code, and the
            ' local row is written afterwards; if Update throws, the row keeps its old value.
            If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), "Reference", Value)
            Me.Row.Item("Reference") = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return Me.Row.Item("Title")
        End Get
        Set(ByVal Value As String)
            If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), "Title", Value)
            Me.Row.Item("Title") = Value
        End Set
    End Property
    Public Property Selected() As Boolean
        Get
            Return Me.Row.Item4("Selected")
        End Get
        Set(ByVal Value As Boolean)
            ' Turning the flag off only stores False; turning it on also makes this the single
            ' selected contractor of the article.
            If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), "Selected", Value)
            Me.Row.Item("Selected") = Value
            If Not Me.mParent Is Nothing Then
                If Value Then
                    ' Lists the contractor codes linked to the owning article
                    ' (mParent.Parent.Code) in the shared link table.
                    Dim strKeys() As String = Me.mParent.Parent.Parent.sDataContractorsLink.Keys(Me.mParent.Parent.Code)
                    Dim I As Integer

                    '******************************************************
                    For I = 0 To strKeys.Length - 1
                        ' Every other contractor that is still selected is set to False in the
                        ' table, leaving this link as the only selected one.
                        If Not strKeys(I) = Row.Item("CodeContractor") Then
                            If Me.mParent.Parent.Parent.sDataContractorsLink.Rows(Me.mParent.Parent.Code, strKeys(I), "Selected") Then
                                Me.mParent.Parent.Parent.sDataContractorsLink.Update(Me.mParent.Parent.Code, strKeys(I), "Selected", False)
                            End If
                        End If
                    Next I

                    ' The article takes this contractor's purchase price once the contractor
                    ' becomes the selected one.
                    Me.mParent.Parent.Price_Purchase = Me.Price_Purchase
                End If
            End If
        End Set
    End Property

    Public Property Price_Initial() As Double
        Get
            Return Me.Row.Item3("Price_Initial")
        End Get
        Set(ByVal Value As Double)
            ' Changes are collected into one ValuesDefinition so the parent receives Price_Initial
            ' and the recomputed Price_Purchase in a single Update.
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                Value = Me.GetPrice_Rounded(Value)
                Values.Add("Price_Initial", Value)
                ' The purchase price is derived from the new initial price with both discounts
                ' applied, rounding after each step. For example, with an initial price of 200,
                ' Price_RateDiscount1 = 0.001 and Price_RateDiscount2 = 0.0005, the result is 200
                ' × 0.9 = 180 and then 180 × 0.95 = 171, before rounding.
                Value = Me.GetPrice_Rounded(Value * (1 - Me.Price_RateDiscount1 * 100))
                Value = Me.GetPrice_Rounded(Value * (1 - Me.Price_RateDiscount2 * 100))
                Values.Add("Price_Purchase", Value)
                If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), Values)
                Me.Row.Item("Price_Initial") = Values.Item(Values.IndexOf("Price_Initial")).Value
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value

                If Not Me.mParent Is Nothing Then
                    If Me.Selected Then
                        ' By this point Value holds the derived purchase price, not the initial
                        ' price, so the article receives the purchase price.
                        Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = Value
                    End If
                End If
            End Using
        End Set
    End Property
    Public Property Price_RateDiscount1() As Double
        Get
            Return Me.Row.Item3("Price_RateDiscount1")
        End Get
        Set(ByVal Value As Double)
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                Dim PurchasePrice As Double

                ' The rate is rounded with the rate rounder, not the price rounder, before it is
                ' stored and used.
                Value = Me.GetRate_Rounded(Value)
                Values.Add("Price_RateDiscount1", Value)
                PurchasePrice = Me.Price_Initial

                ' Uses the new discount 1 together with the stored discount 2 to recompute the
                ' purchase price from the current initial price.
                PurchasePrice = Me.GetPrice_Rounded(PurchasePrice * (1 - Value * 100))
                PurchasePrice = Me.GetPrice_Rounded(PurchasePrice * (1 - Me.Price_RateDiscount2 * 100))
                Values.Add("Price_Purchase", PurchasePrice)

                If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), Values)
                Me.Row.Item("Price_RateDiscount1") = Values.Item(Values.IndexOf("Price_RateDiscount1")).Value
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value

                If Not Me.mParent Is Nothing Then
                    If Me.Selected Then
                        Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = PurchasePrice
                    End If
                End If
            End Using
        End Set
    End Property
    Public Property Price_RateDiscount2() As Double
        Get
            Return Me.Row.Item3("Price_RateDiscount2")
        End Get
        Set(ByVal Value As Double)
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                Dim PurchasePrice As Double

                Value = Me.GetRate_Rounded(Value)
                Values.Add("Price_RateDiscount2", Value)
                PurchasePrice = Me.Price_Initial

                ' Mirrors the discount 1 setter: the stored discount 1 is used together with the
                ' new discount 2.
                PurchasePrice = Me.GetPrice_Rounded(PurchasePrice * (1 - Me.Price_RateDiscount1 * 100))
                PurchasePrice = Me.GetPrice_Rounded(PurchasePrice * (1 - Value * 100))
                Values.Add("Price_Purchase", PurchasePrice)

                If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), Values)
                Me.Row.Item("Price_RateDiscount2") = Values.Item(Values.IndexOf("Price_RateDiscount2")).Value
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value

                If Not Me.mParent Is Nothing Then
                    If Me.Selected Then
                        Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = PurchasePrice
                    End If
                End If
            End Using
        End Set
    End Property
    Public Property Price_Purchase() As Double
        Get
            Return Me.Row.Item3("Price_Purchase")
        End Get
        Set(ByVal Value As Double)
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                Dim PurchasePrice As Double

                PurchasePrice = Me.Price_Initial
                Value = Me.GetPrice_Rounded(Value)
                ' The purchase price is set directly, and which other field is recomputed depends
                ' on whether an initial price exists; with both prices at zero, only the purchase
                ' price is stored.
                If PurchasePrice = 0 And Value = 0 Then
                    Values.Add("Price_Purchase", Value)
                ElseIf PurchasePrice = 0 Then
                    Values.Add("Price_Purchase", Value)

                    PurchasePrice = Value
                    PurchasePrice = Me.GetPrice_Rounded(PurchasePrice / (1 - Me.Price_RateDiscount2 * 100))
                    PurchasePrice = Me.GetPrice_Rounded(PurchasePrice / (1 - Me.Price_RateDiscount1 * 100))
                    Values.Add("Price_Initial", PurchasePrice)
                Else
                    Values.Add("Price_Purchase", Value)
                    PurchasePrice = Me.GetPrice_Rounded(PurchasePrice * (1 - Me.Price_RateDiscount1 * 100))
                    ' With an initial price present, the initial price and discount 1 are kept and
                    ' discount 2 absorbs the change. For example, an initial price of 200 with
                    ' discount 1 at 0.001 gives 180; a purchase price of 171 then yields (1 − 171
                    ' / 180) / 100 = 0.0005.
                    Values.Add("Price_RateDiscount2", Me.GetRate_Rounded((1 - Value / PurchasePrice) / 100))
                End If

                If Not Me.mParent Is Nothing Then Me.mParent.Update(Me.Row.Item("CodeContractor"), Values)
                ' Only the fields added in the chosen branch are copied back, so the initial price
                ' and discount 2 change only when they were recomputed.
                If Values.IndexOf("Price_Initial") >= 0 Then
                    Me.Row.Item("Price_Initial") = Values.Item(Values.IndexOf("Price_Initial")).Value
                End If
                If Values.IndexOf("Price_RateDiscount2") >= 0 Then
                    Me.Row.Item("Price_RateDiscount2") = Values.Item(Values.IndexOf("Price_RateDiscount2")).Value
                End If
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value

                If Not Me.mParent Is Nothing Then
                    If Me.Selected Then
                        Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = Value
                    End If
                End If
            End Using
        End Set
    End Property
    '**********************************************************
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return Me.mMaterials.Plugin.ArroundPrice.GetRounded(Value)
    End Function
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        Return Me.mMaterials.Plugin.ArroundRate.GetRounded(Value)
    End Function
    ''' <summary>
    ''' With a parent, the definition is built over the columns of the parent's sData table, so it
    ''' matches what Update expects; without a parent, an empty definition is enough because nothing
    ''' is sent anywhere.
    ''' </summary>
    Private Function CreateValuesDefinition() As Library.ValuesDefinition
        If Me.mParent Is Nothing Then
            Return New Library.ValuesDefinition()
        Else
            Return New Library.ValuesDefinition(CType(Me.mParent.sData, Library.ITable).Columns)
        End If
    End Function

End Class
