''' <summary>
''' Holds one article-to-contractor link as a keyed row of values (codes, reference, title,
''' selection flag, initial price, two discount rates, purchase price) and keeps the three prices
''' consistent when any one of them is set. Each constructor fills the row and then calls CheckRow,
''' which adds a default for every missing column so the getters can read all of them. Each setter
''' first passes the new values to the parent collection's Update when a parent exists, then writes
''' them into the row. When the link is selected, it also copies the purchase price up to the parent
''' collection's own Parent. Rounding goes through the plugin rounders of the sale estimate, reached
''' through the parent chain or passed in directly.
''' </summary>
<ComClass()> _
Public Class Article_Contractors_Link
Implements System.IDisposable

    '**********************************************************************
    '*                     DESCRIPTION DES VARIABLES 
    '**********************************************************************
    Private Const default_Reference As String = "" 'Base sur la table ESTIMATE.ARTICLE_CONTRACTOR
    Private Const default_Title As String = "" 'Base sur la table ESTIMATE.ARTICLE_CONTRACTOR
    Private Const default_Selected As Boolean = False
    Private Const default_Price_Initial As Double = 0
    Private Const default_Price_RateDiscount1 As Double = 0
    Private Const default_Price_RateDiscount2 As Double = 0
    Private Const default_Price_Purchase As Double = 0

    ''' <summary>
    ''' The only storage for the link's values; every property reads and writes this row by column
    ''' name.
    ''' </summary>
    Private Row As ObvaNex.Library.Row
    ''' <summary>
    ''' Stays Nothing for links built with the sale estimate constructor, in which case setters skip
    ''' Update, skip clearing other selections and skip the price copy upward.
    ''' </summary>
    Private mParent As Article_Contractors_Links
    ''' <summary>
    ''' Needed by GetPrice_Rounded and GetRate_Rounded, so it must be set by every constructor even
    ''' when there is no parent.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates.SaleEstimates_Class 'Necessaire pour la tarification des prix lots d'articles avec PlugIn

    '*****************************
    '*  METHODES - INITIALISEUR  *
    '*****************************
    Public Sub New(ByRef Parent As SaleEstimates.Article_Contractors_Links, ByRef Row As ObvaNex.Library.Row)
        If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Parent")
        If Row Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Row")
        ' Code and CodeContractor must already be present and non-empty in the supplied row, since
        ' this constructor adds neither.
        If Len(Row.Item("Code")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Code")
        If Len(Row.Item("CodeContractor")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "CodeContractor")

        Me.mParent = Parent
        ' Takes the sale estimate four Parent steps up from the collection, so the whole chain
        ' must be populated before a link is built this way.
        Me.mSaleEstimates = Me.mParent.Parent.Parent.Parent
        ' The given row object itself is kept, so setter changes are visible to any other holder
        ' of that row.
        Me.Row = Row
        Me.CheckRow()
    End Sub

    'Pour un attachement d'un article sur un corps d'état sans que l'article ne soit attaché à un métré
    Public Sub New(ByRef SaleEstimates As SaleEstimates.SaleEstimates_Class, ByVal Code As String, ByVal CodeContractor As String)
        ' Builds a link not held by any collection; only the two codes are stored and CheckRow
        ' supplies the rest.
        If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Code")
        If Len(CodeContractor) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "CodeContractor")
        If SaleEstimates Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "SaleEstimates")

        Me.mSaleEstimates = SaleEstimates
        Me.mParent = Nothing
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        Me.CheckRow()
    End Sub

    ''' <summary>
    ''' Like the row constructor, but the codes come as arguments and optional extra columns come
    ''' from a ValuesDefinition.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates.Article_Contractors_Links, ByVal Code As String, ByVal CodeContractor As String, ByRef InitialValues As ObvaNex.Library.ValuesDefinition)
        If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Parent")
        If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Code")
        If Len(CodeContractor) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "CodeContractor")

        Me.mParent = Parent
        Me.mSaleEstimates = Parent.Parent.Parent.Parent
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        ' Entries named Code or CodeContractor are skipped so the arguments always win over the
        ' initial values.
        If InitialValues IsNot Nothing Then
            Dim Keys() As String
            Keys = InitialValues.Keys
            For kp As Integer = 0 To InitialValues.Count - 1
                ' Each key's value is looked up again by IndexOf rather than by loop position.
                If Keys(kp) <> "Code" And Keys(kp) <> "CodeContractor" Then Me.Row.Add(Keys(kp), InitialValues.Item(InitialValues.IndexOf(Keys(kp))).Value)
            Next kp
        End If
        ' Runs after the initial values are copied so that supplied columns are kept and only the
        ' missing ones get defaults.
        Me.CheckRow()
    End Sub

    Public Sub New(ByRef Parent As SaleEstimates.Article_Contractors_Links, ByVal Code As String, ByVal CodeContractor As String, ByRef InitialValues As ObvaNex.Library.Row)
        If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Parent")
        If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "Code")
        If Len(CodeContractor) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.ArgumentNullOrEmpty, "CodeContractor")

        Me.mParent = Parent
        Me.mSaleEstimates = Parent.Parent.Parent.Parent
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        If InitialValues IsNot Nothing Then
            Dim Keys() As String
            Keys = InitialValues.Keys
            For kp As Integer = 0 To InitialValues.Count - 1
                ' Same copy as the ValuesDefinition constructor, but values are read from the
                ' source row by key.
                If Keys(kp) <> "Code" And Keys(kp) <> "CodeContractor" Then Me.Row.Add(Keys(kp), InitialValues.Item(Keys(kp)))
            Next kp
        End If
        ' Defaults are applied last, as in the other constructors.
        Me.CheckRow()
    End Sub

    ''' <summary>
    ''' After this the row is Nothing, so any later property access on the link fails.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Me.Row IsNot Nothing Then
            Me.Row.Dispose()
            Me.Row = Nothing
        End If
        Me.mParent = Nothing
        'Note: s'il y a un processus proprietaire terminer le dispose par une boucle sur les Filiales
        '      sinon terminer le Dispose par GC.SuppressFinalize(Me) 
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds only absent columns; existing values, including zero or empty ones, are never
    ''' overwritten.
    ''' </summary>
    Private Sub CheckRow()
        'Controle et initialisation des variables si elles ne sont pas preinitialisees par une table
        If Not Me.Row.ContainsKey("Reference") Then Me.Row.Add1("Reference", default_Reference)
        If Not Me.Row.ContainsKey("Title") Then Me.Row.Add1("Title", default_Title)
        ' The Boolean column uses Add4 and the Double columns use Add3, matching the Item4 and
        ' Item3 reads in the getters.
        If Not Me.Row.ContainsKey("Selected") Then Me.Row.Add4("Selected", default_Selected)
        If Not Me.Row.ContainsKey("Price_Initial") Then Me.Row.Add3("Price_Initial", default_Price_Initial)
        If Not Me.Row.ContainsKey("Price_RateDiscount1") Then Me.Row.Add3("Price_RateDiscount1", default_Price_RateDiscount1)
        If Not Me.Row.ContainsKey("Price_RateDiscount2") Then Me.Row.Add3("Price_RateDiscount2", default_Price_RateDiscount2)
        If Not Me.Row.ContainsKey("Price_Purchase") Then Me.Row.Add3("Price_Purchase", default_Price_Purchase)
    End Sub

    '***************************
    '*  METHODES - ARTICLE_CONTRACTOR	*
    '***************************
    Public ReadOnly Property Parent() As Article_Contractors_Links
        Get
            Return Me.mParent
        End Get
    End Property

    Public Function GetRow() As Library.Row
        Return Me.Row
    End Function

    '********************
    '* OBVANEX.ARTICLE_CONTRACTOR *
    '********************
    Public ReadOnly Property Code As String
        Get
            Return CType(Me.Row.Item("Code"), String)
        End Get
    End Property

    Public ReadOnly Property CodeContractor As String
        Get
            Return CType(Me.Row.Item("CodeContractor"), String)
        End Get
    End Property

    Public Property Reference As String
        Get
            Return CType(Me.Row.Item("Reference"), String)
        End Get
        Set(value As String)
            ' The parent is told before the row changes, so if Update throws the row keeps its old
            ' value.
            If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), "Reference", value)
            Me.Row.Item("Reference") = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return CType(Me.Row.Item("Title"), String)
        End Get
        Set(value As String)
            If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), "Title", value)
            Me.Row.Item("Title") = value
        End Set
    End Property

    Public Property Selected As Boolean
        Get
            Return Me.Row.Item4("Selected")
        End Get
        Set(value As Boolean)
            ' Same ordering as the other setters: parent Update first, then the row.
            If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), "Selected", value)
            Me.Row.Item("Selected") = value
            ' Clearing other selections and copying the price only happen when a parent exists and
            ' the new value is True; setting False touches nothing else.
            If Me.mParent IsNot Nothing Then
                If value Then
                    'Met a false tous les autres articles du meme lot
                    Dim Keys() As String
                    ' Gets the contractor keys of every link for this article's code from the
                    ' table three Parent steps up.
                    Keys = Me.mParent.Parent.Parent.sDataContractorsLink.Keys(Me.mParent.Parent.Code)
                    For etp As Integer = 0 To Keys.Length - 1
                        ' Skips this link's own contractor so it stays selected.
                        If Keys(etp) <> Me.Row.Item("CodeContractor") Then
                            ' Only links currently marked Selected are updated, so a link that is
                            ' already False gets no Update call.
                            If Me.mParent.Parent.Parent.sDataContractorsLink.Rows(Me.mParent.Parent.Code, Keys(etp), "Selected") Then
                                Me.mParent.Parent.Parent.sDataContractorsLink.Update(Me.mParent.Parent.Code, Keys(etp), "Selected", False)
                            End If
                        End If
                    Next etp
                    'Met a jours le prix d'achat de la societe vers l'article, partage le meme pointeur que la propriete Article_Contractor.Price_Purchase
                    'Car le mode de partage de la variable mLink dans la table Article_Contractor.
                    Me.mParent.Parent.Price_Purchase = ObvaNex.Library.Generals.GetDouble(Me.Row.Item("Price_Purchase"))
                End If
            End If
        End Set
    End Property

    Public Property Price_Initial As Double
        Get
            Return Me.Row.Item3("Price_Initial")
        End Get
        Set(value As Double)
            ' Example: with Price_RateDiscount1 = 0.001 and Price_RateDiscount2 = 0.0005, setting
            ' 200 gives 200*(1-0.1) = 180, then 180*(1-0.05) = 171 as purchase price, if rounding
            ' leaves these unchanged.
            Using Values As ObvaNex.Library.ValuesDefinition = Me.CreateValuesDefinition
                'Formule de calcul
                value = Me.GetPrice_Rounded(value)                                 'Round(Value)
                Values.Add("Price_Initial", value)
                ' The discount rates come from the row through their getters and are rounded after
                ' each step, so intermediate rounding can shift the final price.
                value = Me.GetPrice_Rounded(value * (1 - Price_RateDiscount1 * 100))  'Price_Initial=Round(Price_Initial*(1-Price_RateDiscount1*100))
                value = Me.GetPrice_Rounded(value * (1 - Price_RateDiscount2 * 100))  'Price_Initial=Round(Price_Initial*(1-Price_RateDiscount2*100))
                Values.Add("Price_Purchase", value)
                'Alarmes
                If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), Values)
                'Modifie la variable en interne
                Me.Row.Item("Price_Initial") = Values.Item(Values.IndexOf("Price_Initial")).Value
                ' Both columns are written only after the parent Update, so a failing Update
                ' leaves the row unchanged.
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value
                'Modifie Article_Contractor.Price_Purchase si le lien est selectionné
                If Me.mParent IsNot Nothing AndAlso Me.Selected Then
                    ' At this point value holds the new purchase price, not the initial price, and
                    ' that is what is copied up.
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = value
                End If
            End Using
        End Set
    End Property

    Public Property Price_RateDiscount1 As Double
        Get
            Return Me.Row.Item3("Price_RateDiscount1")
        End Get
        Set(value As Double)
            Using Values As ObvaNex.Library.ValuesDefinition = Me.CreateValuesDefinition

                'Formule
                value = Me.GetRate_Rounded(value)
                Values.Add("Price_RateDiscount1", value)
                ' Recomputes the purchase price from the current initial price with the new first
                ' rate and the stored second rate.
                Dim p As Double = Me.Price_Initial
                ' The new rate is used here before it is stored in the row, because the getter
                ' would still return the old one.
                p = Me.GetPrice_Rounded(p * (1 - value * 100))'Price_Purchase=Round(Price_Initial*(1-Price_RateDiscount1*100))
                p = Me.GetPrice_Rounded(p * (1 - Price_RateDiscount2 * 100))  'Price_Purchase=Round(Price_Purchase*(1-Price_RateDiscount2*100))
                Values.Add("Price_Purchase", p)
                'Alarmes
                If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), Values)
                'Modifie la variable en interne
                Me.Row.Item("Price_RateDiscount1") = Values.Item(Values.IndexOf("Price_RateDiscount1")).Value
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value
                'Modifie Article_Contractor.Price_Purchase si le lien est selectionné
                If Me.mParent IsNot Nothing AndAlso Me.Selected Then
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = p
                End If
            End Using
        End Set
    End Property

    Public Property Price_RateDiscount2 As Double
        Get
            Return Me.Row.Item3("Price_RateDiscount2")
        End Get
        Set(value As Double)
            Using Values As ObvaNex.Library.ValuesDefinition = Me.CreateValuesDefinition

                'Formule
                value = Me.GetRate_Rounded(value)
                Values.Add("Price_RateDiscount2", value)
                ' Mirror of the first-rate setter: the stored first rate and the new second rate
                ' are applied in the same order.
                Dim p As Double = Me.Price_Initial
                p = Me.GetPrice_Rounded(p * (1 - Price_RateDiscount1 * 100))'Price_Purchase=Round(Price_Initial*(1-Price_RateDiscount1*100))
                ' The new second rate is used here since the row still holds the old one.
                p = Me.GetPrice_Rounded(p * (1 - value * 100))            'Price_Purchase=Round(Price_Purchase*(1-Price_RateDiscount2*100))
                Values.Add("Price_Purchase", p)
                'Alarmes
                If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), Values)
                'Modifie la variable en interne
                Me.Row.Item("Price_RateDiscount2") = Values.Item(Values.IndexOf("Price_RateDiscount2")).Value
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value
                'Modifie Article_Contractor.Price_Purchase si le lien est selectionné
                If Me.mParent IsNot Nothing AndAlso Me.Selected Then
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = p
                End If
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Works backwards from a purchase price, choosing what to derive by whether the current
    ''' initial price is zero.
    ''' </summary>
    Public Property Price_Purchase As Double
        Get
            Return Me.Row.Item3("Price_Purchase")
        End Get
        Set(value As Double)
            Using Values As ObvaNex.Library.ValuesDefinition = Me.CreateValuesDefinition

                Dim p As Double = Me.Price_Initial
                value = Me.GetPrice_Rounded(value)
                ' With both the initial price and the new purchase price at zero, only the
                ' purchase price is stored and the rates are left alone.
                If p = 0 And value = 0 Then
                    'Price_Initial=0
                    Values.Add("Price_Purchase", value)
                ElseIf p = 0 Then
                    'Price_Initial=0
                    Values.Add("Price_Purchase", value)
                    'Calcul de la remise
                    p = value
                    ' With no initial price, it is rebuilt by undoing both discounts: purchase 171
                    ' with rates 0.0005 and 0.001 gives 171/0.95 = 180, then 180/0.9 = 200.
                    p = Me.GetPrice_Rounded(p / (1 - Price_RateDiscount2 * 100)) 'Price_Purchase=Round(Price_Purchase/(1-Price_RateDiscount2*100))
                    p = Me.GetPrice_Rounded(p / (1 - Price_RateDiscount1 * 100)) 'Price_Purchase=Round(Price_Purchase/(1-Price_RateDiscount1*100))
                    Values.Add("Price_Initial", p)
                Else
                    'Price_Initial<>0
                    Values.Add("Price_Purchase", value)
                    'Calcul de la remise
                    p = Me.GetPrice_Rounded(p * (1 - Price_RateDiscount1 * 100))
                    ' With an initial price, the first rate is kept and the second rate is solved:
                    ' initial 200, rate1 0.001 gives p = 180, and purchase 171 gives
                    ' (1-171/180)/100 = 0.0005.
                    Values.Add("Price_RateDiscount2", Me.GetRate_Rounded((1 - value / p) / 100)) 'Price_RateDiscount2 = CDbl(1 - Price_Purchase / p) / 100
                End If
                'Alarmes
                If Me.mParent IsNot Nothing Then Me.mParent.Update(CType(Me.Row.Item("CodeContractor"), String), Values)
                'Modifie la variable en interne
                If Values.IndexOf("Price_Initial") >= 0 Then Me.Row.Item("Price_Initial") = Values.Item(Values.IndexOf("Price_Initial")).Value
                ' Only the columns that the chosen branch added are written; the others keep their
                ' stored values.
                If Values.IndexOf("Price_RateDiscount2") >= 0 Then Me.Row.Item("Price_RateDiscount2") = Values.Item(Values.IndexOf("Price_RateDiscount2")).Value
                Me.Row.Item("Price_Purchase") = Values.Item(Values.IndexOf("Price_Purchase")).Value
                'Modifie Article_Contractor.Price_Purchase si le lien est selectionné
                If Me.mParent IsNot Nothing AndAlso Me.Selected Then
                    ' Copies the rounded purchase price up only when this link is selected.
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = value
                End If
            End Using
        End Set
    End Property

    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        ' Price rounding depends entirely on the plugin's ArroundPrice rounder of the sale
        ' estimate.
        Return mSaleEstimates.Plugin.ArroundPrice.GetRounded(Value)
    End Function
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        ' Rate rounding uses the separate ArroundRate rounder, so prices and rates may round
        ' differently.
        Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)
    End Function

    Private Function CreateValuesDefinition() As ObvaNex.Library.ValuesDefinition
        ' A standalone link gets an empty definition; a linked one gets a definition built from
        ' the parent table's columns.
        If Me.mParent Is Nothing Then
            Return New ObvaNex.Library.ValuesDefinition
        Else
            Return New ObvaNex.Library.ValuesDefinition(Me.mParent.sData.Columns)
        End If
    End Function

End Class
