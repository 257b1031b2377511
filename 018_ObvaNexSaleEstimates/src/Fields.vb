' The fields that the pieces of these classes read and set, kept together.

Partial Public Class ArroundDefinition
    Private mArround As Integer
    Private sFormat As String
End Class

Partial Public Class ArroundQuantityDefinition
    Private mDefaultArround As Integer
    Private mMatSale As SaleEstimates_Class
End Class

Partial Public Class ContractorDefinition
    Private mParent As ContractorsDefinition
    Friend Row As Library.Row
End Class

Partial Public Class TechnicalSpecificationDefinition
    Friend Row As Library.Row
End Class

Partial Public Class EstimatedSpecification_Contractors_Links
    Private mParent As EstimatedSpecificationDefinition
End Class

Partial Public Class EstimatedSpecification_Works_Links
    ''' <summary>The line or the sub-work (mParent2) the links belong to; only one is set.</summary>
    Private mParent As EstimatedSpecificationDefinition
    Private mParent2 As SubWorkDefinition
End Class

Partial Public Class EstimatedSpecification_Articles_Links
    ''' <summary>The line or the sub-work (mParent2) the links belong to; only one is set.</summary>
    Private mParent As EstimatedSpecificationDefinition
    Private mParent2 As SubWorkDefinition
End Class

Partial Public Class UserParameterDate
    Private mParent As UserParameters
End Class

Partial Public Class UserParameterInteger
    Private mParent As UserParameters
End Class

Partial Public Class UserParameterDouble
    Private mParent As UserParameters
End Class

Partial Public Class UserParameterList
    Private mParent As UserParameters
End Class

Partial Public Class GeneralitiesDetail
    ''' <summary>The thread of ReadAsynch.</summary>
    Private tRead As System.Threading.Thread
End Class

Partial Friend Class GeneratorSaleTaskQuantitative
    Public Quantities As List(Of QuantityDefinition)
End Class

Namespace RepairProject
    Partial Friend Class RPFolder
        Public Items As Dictionary(Of String, RPItem)
    End Class

    Partial Friend Class RPFolderA
        Public Items As Dictionary(Of String, RPItemA)
    End Class
End Namespace
