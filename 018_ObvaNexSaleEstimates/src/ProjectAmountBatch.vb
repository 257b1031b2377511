' Reads the totals of one batch, identified by code and VAT code, from the batch data of the
' generalities and keeps them as read-only values. The row is read once in the constructor, so
' each instance is a snapshot taken at the time of its construction.
Imports ObvaNex.Library

<ComClass()>
Public Class ProjectAmountBatch
    Implements IDisposable

#Region "Properties"
    Private mParent As ProjectAmount
    Private mCode As String
    Private mCodeVAT As Integer
    Private mTotal As Double
    Private mTotalTTC As Double
    ''' <summary>
    ''' All totals are copied from the row, so they do not follow later edits to it.
    ''' </summary>
    Private mTotalTTCReserved As Double
#End Region

#Region "New & Delete"
    Public Sub New(ByRef Parent As ProjectAmount, ByVal Code As String, ByVal CodeVAT As Integer)
        MyBase.New()
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Parent")
        mParent = Parent
        ' The row is found by the code and the VAT code turned into a string; Using releases it
        ' once the fields are copied.
        Using BatchRow As Row = Parent.Parent.sDataBatch.Rows(Code, CStr(CodeVAT))
            ' Code and CodeVAT are read back from the row instead of being taken from the
            ' arguments.
            mCode = CStr(BatchRow.Item("Code"))
            mCodeVAT = BatchRow.Item2("CodeVAT")
            mTotal = BatchRow.Item3("Total")
            mTotalTTC = BatchRow.Item3("TotalTTC")
            mTotalTTCReserved = BatchRow.Item3("TotalTTCReserved")
        End Using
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


    Public ReadOnly Property Code() As String
        Get
            Return mCode
        End Get
    End Property


    Public ReadOnly Property CodeVAT() As Integer
        Get
            Return mCodeVAT
        End Get
    End Property


    Public ReadOnly Property Total() As Double
        Get
            Return mTotal
        End Get
    End Property


    Public ReadOnly Property TotalTTC() As Double
        Get
            Return mTotalTTC
        End Get
    End Property


    Public ReadOnly Property TotalTTCReserved() As Double
        Get
            Return mTotalTTCReserved
        End Get
    End Property

#End Region

End Class
