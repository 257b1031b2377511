''' <summary>Control que muestra los datos de un IVA</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewVAT
    Inherits ObvaNex.Library.ControlToPreview

#Region " Controls "

#End Region

#Region " Private Variables "

    ' asociado
    Private mSale As SaleEstimates_Class


#End Region

#Region " Public Properties "

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Without a sale or plugin, the designer's format string stays.
    ''' </summary>
    Sub New(ByRef Sale As SaleEstimates_Class)

        ' Llamada necesaria para el diseñador de componentes.
        InitializeComponent()

        ' asociar
        mSale = Sale
        ' sólo seguimos si hay
        If mSale IsNot Nothing AndAlso mSale.Plugin IsNot Nothing Then
            ' decimales en los importes
            numRate.FormatString = mSale.Plugin.ArroundRate.Format
        End If

    End Sub

#End Region

#Region " Public Methods "


#End Region

#Region " Private Methods "

    ''' <summary>Muestra los datos del IVA actual</summary>
    Protected Overrides Sub Read()
        Dim VAT As VATDefinition = Nothing

        ' Lookup errors go to the estimate instead of the caller; mSale is never Nothing when this
        ' catch runs, because its check is inside the Try.
        Try
            If mSale IsNot Nothing AndAlso mSale.VATs IsNot Nothing Then
                ' mi IVA actual
                VAT = mSale.VATs.Item(Me.Code)
            End If
        Catch ex As Exception
            ' error
            mSale.SendError(ex)
        End Try
        ' A failed or empty lookup leaves VAT as Nothing, so zero is shown instead of the previous
        ' code's rate.
        If VAT IsNot Nothing Then

            numRate.Value = VAT.Rate
            ' da de baja el objeto 
            VAT.Dispose()
            VAT = Nothing

        Else
            numRate.Value = 0
        End If

    End Sub

#End Region

#Region " Protected Methods "

#End Region

End Class
