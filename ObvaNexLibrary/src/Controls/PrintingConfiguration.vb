''' <summary>
''' The printer set-up of the windows (mnuPrintSetup): the printer dialog on the printer settings
''' of the estimate's or the catalogue's printer, over the window given to Initialize.
''' </summary>
Public Class PrintingConfiguration

    Private mOwner As IWin32Window = Nothing

    Public Sub Initialize(ByVal Handle As IntPtr)
        mOwner = Control.FromHandle(Handle)
    End Sub

    ''' <summary>Shows the dialog; the settings take the choices made when it gives OK.</summary>
    Public Function OpenPrinterPropertiesDialog(ByVal Settings As Printing.PrinterSettings) As DialogResult
        Using Dialog As New PrintDialog
            Dialog.PrinterSettings = Settings
            Dialog.UseEXDialog = True
            Return If(mOwner Is Nothing, Dialog.ShowDialog, Dialog.ShowDialog(mOwner))
        End Using
    End Function
End Class
