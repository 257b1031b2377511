''' <summary>
''' Failure of an operation on a PDF form, with the message the PDF library recorded.
''' </summary>
Public Class ExceptionPDF
    Inherits Exception

    Public Sub New(ByVal PDF As PDFLibrary)
        MyBase.New(PDF.LastErrorMessage)
    End Sub

End Class
