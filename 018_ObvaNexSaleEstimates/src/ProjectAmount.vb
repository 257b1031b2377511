' Holds the amounts of a project for one GeneralitiesDefinition. The constructor creates the
' estimated specifications, articles and building contract sub-objects, each pointing back to this
' instance. VAT and batch amounts are instead built anew on each call, and Count follows the VATs
' list of the generalities' parent.
Imports ObvaNex.Library

<ComClass()>
Public Class ProjectAmount
    Implements IDisposable

    Private mParent As GeneralitiesDefinition
    Private mEstimatedSpecifications As ProjectAmountEstimatedSpecifications
    Private mArticles As ProjectAmountArticles
    Private mBuildingContract As ProjectAmountBuildingContract

    ''' <summary>
    ''' mParent must be set before the children are built, because ProjectAmountArticles reads
    ''' Parent.Parent.mRow in its own constructor.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneralitiesDefinition)
        MyBase.New()
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Parent")
        mParent = Parent
        mEstimatedSpecifications = New ProjectAmountEstimatedSpecifications(Me)
        mArticles = New ProjectAmountArticles(Me)
        mBuildingContract = New ProjectAmountBuildingContract(Me)
    End Sub

    ''' <summary>
    ''' Articles and BuildingContract are disposed, while EstimatedSpecifications is only released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mArticles IsNot Nothing Then
            mArticles.Dispose()
            mArticles = Nothing
        End If
        If mBuildingContract IsNot Nothing Then
            mBuildingContract.Dispose()
            mBuildingContract = Nothing
        End If
        mParent = Nothing
        mEstimatedSpecifications = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Parent() As GeneralitiesDefinition
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property EstimatedSpecifications() As ProjectAmountEstimatedSpecifications
        Get
            Return mEstimatedSpecifications
        End Get
    End Property

    Public ReadOnly Property Articles() As ProjectAmountArticles
        Get
            Return mArticles
        End Get
    End Property

    Public ReadOnly Property BuildingContract() As ProjectAmountBuildingContract
        Get
            Return mBuildingContract
        End Get
    End Property

    Public ReadOnly Property VAT(ByVal Index As Integer) As ProjectAmountVAT
        Get
            ' A new ProjectAmountVAT is made on every access, even for the same Index.
            Return New ProjectAmountVAT(Me, Index)
        End Get
    End Property

    Public Function GetProjectAmountVAT(ByVal CodeVAT As Integer) As ProjectAmountVAT
        ' The numeric code is turned into a string key for the VATs lookup, e.g. 20 becomes "20",
        ' and the index found is passed to VAT.
        Return VAT(mParent.Parent.VATs.IndexOf(CStr(CodeVAT)))
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            ' Equals the number of entries in the VATs list of the generalities' parent.
            Return mParent.Parent.VATs.Count
        End Get
    End Property

    Public Function GetBatch(ByVal Code As String, ByVal CodeVAT As Integer) As ProjectAmountBatch
        ' Each call builds a new batch, which reads its row at construction.
        Return New ProjectAmountBatch(Me, Code, CodeVAT)
    End Function

End Class
