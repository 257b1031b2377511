' Folder nodes for two repair-project trees, each holding children in an Items dictionary. Calcul
' is recursive: each child is calculated before its totals are read, so calling it on a root
' recomputes the whole subtree from the bottom up. RPFolder adds up its children's prices per VAT
' code and writes the folder's totals into the estimate table. RPFolderA adds up its children's
' PriceTotal and writes the folder's row in the articles table.
Option Strict Off
Option Explicit On

Imports ObvaNex.Library

Namespace RepairProject
Friend Class RPFolder : Inherits RPItem
    Public Sub New(ByRef Estimate As EstimatedSpecificationsDefinition, Code As String)
        MyBase.New(Estimate, Code)
        Me.Items = New Collections.Generic.Dictionary(Of String, RPItem)
    End Sub

    Public Overrides Sub Dispose()
        If Items Is Nothing = False Then Me.Items.Clear()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Prices is cleared first so repeated calls do not add onto the totals of an earlier run.
    ''' </summary>
    Public Overrides Sub Calcul()
        Me.Prices.Clear()
        For Each oItem As RPItem In Me.Items.Values
            oItem.Calcul()
            ' A subfolder adds all of its VAT buckets; any other child is cast to RPWork and adds
            ' only the bucket for its CodeVAT, so a non-folder child that is not an RPWork makes
            ' the cast throw. Example: works with VAT 1 total 100 and VAT 2 total 50, plus a
            ' subfolder with VAT 1 total 30, give buckets 1: 130 and 2: 50.
            If TypeOf (oItem) Is RPFolder Then
                For Each oVatID As Integer In oItem.Prices.Keys
                    If Me.Prices.ContainsKey(oVatID) = False Then Me.Prices.Add(oVatID, New RPPrice)
                    Me.Prices(oVatID).Price_Total += oItem.Prices(oVatID).Price_Total
                    Me.Prices(oVatID).Price_TotalVAT += oItem.Prices(oVatID).Price_TotalVAT
                    Me.Prices(oVatID).Price_TotalTTC += oItem.Prices(oVatID).Price_TotalTTC
                    Me.Prices(oVatID).Price_Total_Reserved += oItem.Prices(oVatID).Price_Total_Reserved
                    Me.Prices(oVatID).Price_TotalVAT_Reserved += oItem.Prices(oVatID).Price_TotalVAT_Reserved
                    Me.Prices(oVatID).Price_TotalTTC_Reserved += oItem.Prices(oVatID).Price_TotalTTC_Reserved
                Next
            Else
                Dim oVatID As Integer = CType(oItem, RPWork).CodeVAT
                If Me.Prices.ContainsKey(oVatID) = False Then Me.Prices.Add(oVatID, New RPPrice)
                Me.Prices(oVatID).Price_Total += oItem.Prices(oVatID).Price_Total
                Me.Prices(oVatID).Price_TotalVAT += oItem.Prices(oVatID).Price_TotalVAT
                Me.Prices(oVatID).Price_TotalTTC += oItem.Prices(oVatID).Price_TotalTTC
                Me.Prices(oVatID).Price_Total_Reserved += oItem.Prices(oVatID).Price_Total_Reserved
                Me.Prices(oVatID).Price_TotalVAT_Reserved += oItem.Prices(oVatID).Price_TotalVAT_Reserved
                Me.Prices(oVatID).Price_TotalTTC_Reserved += oItem.Prices(oVatID).Price_TotalTTC_Reserved
            End If
        Next

        ' Sums across all VAT buckets; in the example above, Price_Total becomes 130 + 50 = 180.
        Dim oPriceTotal, oPriceTotalVAT, oPriceTotalTTC As Double
        Dim oPriceTotal_Reserved, oPriceTotalVAT_Reserved, oPriceTotalTTC_Reserved As Double
        oPriceTotal = 0
        oPriceTotalVAT = 0
        oPriceTotalTTC = 0
        oPriceTotal_Reserved = 0
        oPriceTotalVAT_Reserved = 0
        oPriceTotalTTC_Reserved = 0
        For Each oPrice In Me.Prices.Values
            oPriceTotal += oPrice.Price_Total
            oPriceTotalVAT += oPrice.Price_TotalVAT
            oPriceTotalTTC += oPrice.Price_TotalTTC
            oPriceTotal_Reserved += oPrice.Price_Total_Reserved
            oPriceTotalVAT_Reserved += oPrice.Price_TotalVAT_Reserved
            oPriceTotalTTC_Reserved += oPrice.Price_TotalTTC_Reserved
        Next
        ' The folder row gets the same sums under both the plain and the BuildingContract columns.
        ' Unit prices, rates and VAT code are zeroed, the quantity is forced to 1 and hidden, and
        ' the unit is set to UnitFolder.
        Dim mValues As New ValuesDefinition(Estimate.sData.Columns)
        'Update prices of Estimate
        mValues.Add("Price_Total", oPriceTotal)
        mValues.Add("Price_TotalTTC", oPriceTotalTTC)
        mValues.Add("Price_TotalVAT", oPriceTotalVAT)
        mValues.Add("BuildingContract_Price_Total", oPriceTotal)
        mValues.Add("BuildingContract_Price_TotalVAT", oPriceTotalVAT)
        mValues.Add("BuildingContract_Price_TotalTTC", oPriceTotalTTC)
        mValues.Add("BuildingContract_Price_Total_Reserved", oPriceTotal_Reserved)
        mValues.Add("BuildingContract_Price_TotalTTC_Reserved", oPriceTotalTTC_Reserved)
        mValues.Add("BuildingContract_Price_TotalVAT_Reserved", oPriceTotalVAT_Reserved)

        mValues.Add("Price_CodeVAT", 0)
        mValues.Add("Price_Purchase", 0.0)
        mValues.Add("Price_Production", 0.0)
        mValues.Add("Price_Unit", 0.0)
        mValues.Add("Price_UnitTTC", 0.0)
        mValues.Add("Price_UnitVAT", 0.0)
        mValues.Add("HiddenQty", True)
        mValues.Add("Formula", "")
        mValues.Add("Quantity_Formula", 0.0)
        mValues.Add("Quantity_Location", 0.0)
        mValues.Add("Quantity", 1.0)
        mValues.Add("Quantity_Multiple", 0.0)
        mValues.Add("Quantity_Total", 1.0)
        mValues.Add("Price_RateFG", 0.0)
        mValues.Add("Price_RateBen", 0.0)
        mValues.Add("Unit", UnitFolder)
        mValues.Add("BuildingContract_CodeAffected", "")
        mValues.Add("BuildingContract_CodeEnd", "")
        mValues.Add("BuildingContract_HiddenQty", True)
        mValues.Add("BuildingContract_Reserved", False)
        mValues.Add("BuildingContract_Weighting", 0.0)
        ' One update for this folder's code writes all the columns above.
        Estimate.sData.Updates(New String() {Code}, mValues)
    End Sub
End Class

Friend Class RPFolderA : Inherits RPItemA
    Public Sub New(ByRef Estimate As EstimatedSpecificationsDefinition, ByRef Aticles As ArticlesDefinition, Code As String)
        MyBase.New(Estimate, Aticles, Code)
        Me.Items = New Collections.Generic.Dictionary(Of String, RPItemA)
    End Sub

    Public Overrides Sub Dispose()
        If Items Is Nothing = False Then Me.Items.Clear()
        MyBase.Dispose()
    End Sub

    Public Overrides Sub Calcul()
        ' A folder article always has quantity 1 and purchase price 0; its PriceTotal is only the
        ' sum of its children's PriceTotal after each child is recalculated.
        Me.Price = 0.0
        Me.Quantity = 1.0
        Me.QuantityMultiple = 0.0
        Me.QuantityTotal = 1.0
        Me.PriceTotal = 0.0
        For Each oItis As RPItemA In Me.Items.Values
            oItis.Calcul()
            Me.PriceTotal += oItis.PriceTotal
        Next

        'Update prices
        Using mValues As New ValuesDefinition(Articles.sData.Columns)
            ' The unit column is written only when the stored unit differs from UnitFolder.
            If UnitFolder <> Articles.sData.Rows(Code, "Unit") Then mValues.Add("Unit", UnitFolder)
            mValues.Add("Price_Purchase", Price)
            mValues.Add("Quantity", Quantity)
            mValues.Add("Quantity_Multiple", QuantityMultiple)
            mValues.Add("Quantity_Total", QuantityTotal)
            mValues.Add("Price_Total", PriceTotal)
            Articles.sData.Updates(New String() {Code}, mValues)
        End Using
    End Sub
End Class
End Namespace
