' Keeps the values of one article used in a specification inside a single Row, identified by
' "Code" and "CodeArticle", and exposes its labour price, quantity and total quantity. Every
' constructor validates the identifiers, builds or takes the row, then calls CheckRow to fill in
' missing values and resolve the article's unit. When the link belongs to a parent collection, the
' Price_RateFG and Quantity setters round the value, write it to the parent and to the row, then
' make the owning definition recalculate. Without a parent, the setters only write to the row.
Imports ObvaNex.Library


''' <summary>
''' Classe que contem as propriedades 
''' dos artigos utilizados numa determinada especificacao
''' </summary>
<ComClass()> _
Public Class EstimatedSpecification_Articles_Link

    Implements IDisposable

    ''' <summary>
    ''' Zero defaults that CheckRow writes when the row lacks these keys.
    ''' </summary>
    Private Const default_Price_RateFG As Double = 0
    Private Const default_Quantity As Double = 0

    ''' <summary>
    ''' Unit passed to quantity rounding. It starts as the translator's default, and CheckRow
    ''' replaces it with the article's own "Unit" when the article can be looked up.
    ''' </summary>
    Private UnitArticle As String = GeneralsMat.Translator.GetDefaultUnit()

    ''' <summary>
    ''' Storage for every value of the link. The properties below read and write it by key.
    ''' </summary>
    Private Row As Row
    ''' <summary>
    ''' Nothing when the object is built by the SaleEstimates constructor. The setters then skip
    ''' rounding, parent updates and recalculation.
    ''' </summary>
    Private mParent As EstimatedSpecification_Articles_Links

    ''' <summary>
    ''' Reached through three Parent levels when a parent is given. It serves the article unit
    ''' lookup and the rounding plugins.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates_Class


    ''' <summary>
    ''' Wraps an existing row that must already hold a non-empty Code and CodeArticle. The row
    ''' object itself becomes the storage, so the defaults added by CheckRow appear in it as well.
    ''' </summary>
    Sub New(ByRef Parent As EstimatedSpecification_Articles_Links, ByRef Row As Library.Row)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Row")
        If (Len(Row("Code")) = 0) Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Code")
        If (Len(Row("CodeArticle")) = 0) Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "CodeArticle")

        mParent = Parent
        mSaleEstimates = mParent.Parent.Parent

        Me.row = Row

        Me.CheckRow()

    End Sub


    ''' <summary>
    ''' Builds a detached link with no parent collection and a fresh row holding only the two
    ''' identifiers.
    ''' </summary>
    Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByVal CodeArticle As String)

        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Code")
        If Len(CodeArticle) = 0 Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "CodeArticle")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "SaleEstimates")

        mSaleEstimates = SaleEstimates
        mParent = Nothing

        Me.row = New Row
        Me.row.Add1("Code", Code)
        Me.row.Add1("CodeArticle", CodeArticle)

        Me.CheckRow()

    End Sub

    ''' <summary>
    ''' Builds a fresh row from the identifiers, then copies the extra initial values. Any "Code" or
    ''' "CodeArticle" entries in them are skipped, so the identifiers passed as arguments are kept.
    ''' </summary>
    Sub New(ByRef Parent As EstimatedSpecification_Articles_Links, ByVal Code As String, ByVal CodeArticle As String, ByRef InitialValues As ValuesDefinition)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Parent")
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Code")
        If Len(CodeArticle) = 0 Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "CodeArticle")

        mParent = Parent
        mSaleEstimates = Parent.Parent.Parent


        Me.row = New Row
        Me.row.Add1("Code", Code)
        Me.row.Add1("CodeArticle", CodeArticle)

        If InitialValues IsNot Nothing Then

            Dim Keys() As String
            Keys = InitialValues.Keys
            ' Walks Keys by position up to Count - 1, so the key array is expected to hold one
            ' entry for each value.
            For i As Integer = 0 To InitialValues.Count - 1
                If (Keys(i) <> "Code") And (Keys(i) <> "CodeArticle") Then
                    Me.row.Add(Keys(i), InitialValues.Item(Keys(i)))
                End If

            Next

        End If

        Me.CheckRow()

    End Sub
    ''' <summary>
    ''' Same as the previous constructor, with the initial values taken from another Row.
    ''' </summary>
    Sub New(ByRef Parent As EstimatedSpecification_Articles_Links, ByVal Code As String, ByVal CodeArticle As String, ByRef InitialValues As Row)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Parent")
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "Code")
        If Len(CodeArticle) = 0 Then Throw New Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.id_52308, "CodeArticle")

        mParent = Parent
        mSaleEstimates = Parent.Parent.Parent

        Me.row = New Row
        Me.row.Add1("Code", Code)
        Me.row.Add1("CodeArticle", CodeArticle)

        If InitialValues IsNot Nothing Then

            Dim Keys() As String
            Keys = InitialValues.Keys
            For i As Integer = 0 To InitialValues.Count - 1
                If (Keys(i) <> "Code") And (Keys(i) <> "CodeArticle") Then
                    Me.row.Add(Keys(i), InitialValues.Item(Keys(i)))
                End If

            Next

        End If

        Me.CheckRow()

    End Sub

    ''' <summary>
    ''' Releases the row and drops the parent reference. mSaleEstimates is ReadOnly and keeps its
    ''' reference.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If Me.row IsNot Nothing Then Me.row.Dispose()
        Me.row = Nothing
        mParent = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Runs at the end of every constructor. It adds any missing Price_RateFG, Quantity or
    ''' Quantity_Total as 0 and keeps existing values.
    ''' </summary>
    Private Sub CheckRow()

        ' The unit lookup needs both the estimate and a non-empty article code. Otherwise
        ' UnitArticle keeps its default.
        If mSaleEstimates IsNot Nothing AndAlso Me.Row.ContainsKey("CodeArticle") AndAlso Me.Row.Item1("CodeArticle").Length > 0 Then

            Me.UnitArticle = mSaleEstimates.Articles.GetStringValue(Me.Row.Item1("CodeArticle"), "Unit")

        End If

        If (Me.Row.ContainsKey("Price_RateFG") = False) Then

            Me.Row.Add3("Price_RateFG", default_Price_RateFG)

        End If


        If Me.Row.ContainsKey("Quantity") = False Then

            Me.Row.Add3("Quantity", default_Quantity)

        End If

        If (Me.Row.ContainsKey("Quantity_Total") = False) Then Me.Row.Add3("Quantity_Total", 0)

    End Sub

    ReadOnly Property Parent As EstimatedSpecification_Articles_Links

        Get
            Return Me.mParent
        End Get

    End Property

    Public Function GetRow() As Row
        Return Me.Row
    End Function

    Public ReadOnly Property Code() As String

        Get
            Return CStr(Me.Row.Item("Code"))
        End Get

    End Property

    Public ReadOnly Property CodeArticle() As String

        Get
            Return CStr(Me.Row.Item("CodeArticle"))
        End Get

    End Property

    ''' <summary>
    ''' Preco da Mao de obra
    ''' </summary>
    Public Property Price_RateFG() As Double

        Get
            Return Me.Row.Item3("Price_RateFG")
        End Get
        Set(ByVal Value As Double)
            ' Only a parent whose Parent is an EstimatedSpecificationDefinition keeps a rounded
            ' rate. For example, setting 12 on a link under a SubWorkDefinition stores 0 in both
            ' the parent and the row.
            If Me.mParent IsNot Nothing Then

                If Me.mParent.Parent IsNot Nothing AndAlso TypeOf Me.mParent.Parent Is EstimatedSpecificationDefinition Then
                    Value = Me.GetRate_Rounded(Value)
                Else
                    Value = 0
                End If
                ' Alterar no pai!
                Me.mParent.Update(Me.Row("CodeArticle"), "Price_RateFG", Value)

            End If
            ' Without a parent, the value is stored exactly as given, with no rounding.
            Me.Row("Price_RateFG") = Value

            If Me.mParent IsNot Nothing Then

                ' Para actualizar o "Price_PurchaseNotUpdateByContractor" | Price_PurchaseNoVerification de acordo com o valor das Quantity
                ' Necessario actualizar com mudanca de nome do Code, pois Code no link tem o numero da especificacao ao contrario da area 'Price_PurchaseNotUpdateByContractor' | 'Price_PurchaseNoVerification' que e apenas "Code"

                If Me.mParent.Parent IsNot Nothing AndAlso TypeOf Me.mParent.Parent Is EstimatedSpecificationDefinition Then

                    ' Assigning the property to itself runs the definition's setter, which
                    ' recalculates using the new rate.
                    Using EstimatedSpecificationDefinition As EstimatedSpecificationDefinition = CType(Me.mParent.Parent, EstimatedSpecificationDefinition)

                    EstimatedSpecificationDefinition.Price_PurchaseNotUpdateByContractor = EstimatedSpecificationDefinition.Price_PurchaseNotUpdateByContractor

                    End Using
                Else

                    ' Any parent that is not an EstimatedSpecificationDefinition is treated as a
                    ' SubWorkDefinition. CType raises an exception if it is neither.
                    Using SubWorkDefinition As SubWorkDefinition = CType(Me.mParent.Parent, SubWorkDefinition)

                    SubWorkDefinition.Price_PurchaseNoVerification = SubWorkDefinition.Price_PurchaseNoVerification

                    End Using

                End If

            End If
        End Set

    End Property

    
    Public Property Quantity() As Double

        Get
            Return Me.Row.Item3("Quantity")
        End Get
        Set(ByVal Value As Double)

            ' A detached link has no totals to combine. For example, setting 2.5 stores 2.5 in
            ' both Quantity and Quantity_Total, unrounded.
            If Me.mParent Is Nothing Then
                Me.Row("Quantity") = Value
                Me.Row("Quantity_Total") = Value
                Exit Property
            End If

            ' Rounding depends on UnitArticle, so the same number can round differently for
            ' articles with different units.
            Value = Me.GetQuantity_Rounded(Value)
            ' Alterar no pai!
            Me.mParent.Update(Me.Row("CodeArticle"), "Quantity", Value)

            Me.Row("Quantity") = Value

            ' UpdateQuantityLinks must run before the total is read back, because Quantity_Total
            ' is taken from the parent's sData, keyed by Code and CodeArticle, rather than
            ' computed here.
            If Me.mParent.Parent IsNot Nothing AndAlso TypeOf Me.mParent.Parent Is EstimatedSpecificationDefinition Then
                Using EstimatedSpecificationDefinition As EstimatedSpecificationDefinition = CType(Me.mParent.Parent, EstimatedSpecificationDefinition)

                    EstimatedSpecificationDefinition.UpdateQuantityLinks(Me)

                    Me.Row("Quantity_Total") = Me.mParent.sData.Rows(Me.Row.Item("Code"), Me.Row.Item("CodeArticle"), "Quantity_Total")
                    ' declenca a atualizacao dos link_articles desta especificacao

                    EstimatedSpecificationDefinition.Price_PurchaseNotUpdateByContractor = EstimatedSpecificationDefinition.Price_PurchaseNotUpdateByContractor

                End Using
            Else
                ' Same sequence for a SubWorkDefinition: update the links, copy the total from
                ' sData, then run the self-assignment of Price_PurchaseNoVerification so it
                ' recalculates.
                Using SubWorkDefinition As SubWorkDefinition = CType(Me.mParent.Parent, SubWorkDefinition)

                    SubWorkDefinition.UpdateQuantityLinks(Me)

                    Me.Row("Quantity_Total") = Me.mParent.sData.Rows(Me.Row.Item("Code"), Me.Row.Item("CodeArticle"), "Quantity_Total")
                    ' declenca a atualizacao dos link_articles desta especificacao

                    SubWorkDefinition.Price_PurchaseNoVerification = SubWorkDefinition.Price_PurchaseNoVerification

                End Using
            End If

        End Set

    End Property

    
    ''' <summary>
    ''' Read-only. It is written only by CheckRow's default and by the Quantity setter.
    ''' </summary>
    Public ReadOnly Property Quantity_Total() As Double

        Get
            Return Me.Row.Item3("Quantity_Total")
        End Get

    End Property


    ' funcoes de arredondamento
    Private Function GetRate_Rounded(ByVal Value As Double) As Double

        ' Rate rounding uses only the value, with no unit. It requires mSaleEstimates to be set.
        Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)

    End Function

    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        ' Quantity rounding also receives the article unit resolved in CheckRow.
        Return mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, Me.UnitArticle)
    End Function


End Class
