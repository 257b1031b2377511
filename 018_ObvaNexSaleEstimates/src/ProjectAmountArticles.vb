' Keeps the articles total of a project, read once from the generalities row when the object is
' built.
Imports ObvaNex.Library

<ComClass()>
Public Class ProjectAmountArticles
    Implements IDisposable

#Region "Properties"
    Private mParent As ProjectAmount
    Private mTotal As Double = 0
#End Region

#Region "New & Delete"
    Public Sub New(ByRef Parent As ProjectAmount)
        MyBase.New()
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Parent")
        mParent = Parent
        ' The value is copied at construction, so later changes to the row are not reflected in
        ' Total.
        mTotal = Parent.Parent.mRow.Item3("Project_Total_Articles")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Parent() As ProjectAmount
        Get
            Return mParent
        End Get
    End Property


    Public ReadOnly Property Total() As Double
        Get
            Return mTotal
        End Get
    End Property

#End Region


End Class
