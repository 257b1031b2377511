' Writes the estimate's specification rows to a tab-separated text file after the user picks
' options in a dialog. Initialize casts the sale object, shows frmGenerate and copies the output
' path, open-after flag, selection-only flag and encoding index into fields. Generate reads only
' those fields and mSale, so it must run after Initialize returned True. Each written line holds
' one leaf row's Reference, Title, Unit, Quantity_Total and Price_TotalTTC.
Imports ObvaNex.Library
Imports ObvaNex.SaleEstimates
Imports ObvaNex.Library.Translation

Public Class DescWordGenerator
    Inherits gn_Generate

    ''' <summary>
    ''' Set by Initialize and read by Generate; Dispose drops it.
    ''' </summary>
    Friend mSale As SaleEstimates_Class = Nothing
    Dim mOutputFileName As String = ""
    Dim mOpenIt As Boolean = True
    Dim mSelectionOnly As Boolean = False
    ''' <summary>
    ''' Selected index of the encoding combo: 0 writes with code page 1252, and any other index
    ''' writes UTF-16 Unicode.
    ''' </summary>
    Dim mEncoding As Integer = 0

    Public Overrides Sub Dispose()
        mSale = Nothing
        MyBase.Dispose()
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DescWord"
        End Get
    End Property

    Public Overloads Overrides Function GetParameters(ByVal Before As String) As String()
        Dim lst As New List(Of String)
        Return lst.ToArray
    End Function
    Public Overloads Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)

    End Sub

    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        mSale = CType(Sale, SaleEstimates_Class)

        Dim FRM As New frmGenerate(Me)
        ' Any result but OK leaves the fields at their previous values and reports failure.
        If FRM.ShowDialog <> Windows.Forms.DialogResult.OK Then
            FRM.Close()
            FRM.Dispose()
            Return False
        End If
        mOutputFileName = FRM.txtOutputFileName.Text
        mOpenIt = FRM.chkOpenIt.Checked
        mSelectionOnly = FRM.chkSelectionOnly.Checked
        mEncoding = FRM.cmbEncoding.SelectedIndex
        FRM.Close()
        FRM.Dispose()
        Return True
    End Function

    Public Overrides Sub Generate()
        Dim fi As String
        ' An existing file is deleted only after the user confirms; Cancel returns before anything
        ' is written.
        If System.IO.File.Exists(mOutputFileName) Then
            fi = Generals.Translator.Translate(Message.FileExistsMustIDeleteIt, CType(mOutputFileName, Object))
            If MsgBox(fi, vbOKCancel) = vbCancel Then Return
            System.IO.File.Delete(mOutputFileName)
        End If
        Dim STR As New System.IO.StreamWriter(mOutputFileName, False, CType(IIf(mEncoding = 0, System.Text.Encoding.GetEncoding(1252), System.Text.Encoding.Unicode), System.Text.Encoding))
        Dim arr() As String = mSale.EstimatedSpecifications.Keys
        Dim Value1 As String
        Dim Value2 As String
        Dim Value3 As String
        Dim Value4 As String
        Dim Value5 As String
        For i As Integer = 0 To arr.Length - 1
            ' With selection only, rows whose key is absent from Selections are left out.
            If mSelectionOnly AndAlso Not mSale.EstimatedSpecifications.Selections.ContainsKey(arr(i)) Then Continue For
            ' Folder rows are skipped, so only leaf rows reach the file.
            If Generals.IsFolder(arr, arr(i), mSale.EstimatedSpecifications.CodeDelimitation) Then Continue For
            Value3 = mSale.EstimatedSpecifications.GetStringValue(arr(i), "Reference")
            Value4 = mSale.EstimatedSpecifications.GetStringValue(arr(i), "Title")
            Value2 = mSale.EstimatedSpecifications.GetStringValue(arr(i), "Unit")
            Value1 = mSale.EstimatedSpecifications.GetStringValue(arr(i), "Quantity_Total")
            Value5 = mSale.EstimatedSpecifications.GetStringValue(arr(i), "Price_TotalTTC")
            ' Column order is Reference, Title, Unit, Quantity_Total, Price_TotalTTC, which is not
            ' the order of the variable numbers.
            STR.WriteLine(Value3 & ControlChars.Tab & Value4 & ControlChars.Tab & Value2 & ControlChars.Tab & Value1 & ControlChars.Tab & Value5)
        Next i
        STR.Close()
        STR.Dispose()
        If mOpenIt Then
            Dim mProcess As New System.Diagnostics.Process
            mProcess.StartInfo.FileName = mOutputFileName
            mProcess.Start()
            mProcess.Close()
        End If
    End Sub
End Class
