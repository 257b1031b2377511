' Exports the specifications of a sale estimate as a tab-separated text file. Initialize must run
' first: it shows the generation dialog and keeps the chosen file name, encoding, selection filter
' and open-after flag in fields that Generate later reads. Generate asks before replacing an
' existing file, writes one line per non-folder specification, and can then start a process on the
' finished file.
Option Explicit On

Imports System.IO
Imports ObvaNex.Library

Public Class SpecificationExporter
    Inherits ObvaNex.SaleEstimates.gn_Generate

    ''' <summary>
    ''' Holds the sale passed to Initialize; Generate reads its EstimatedSpecifications, and Dispose
    ''' clears it before calling the base class.
    ''' </summary>
    Friend mSale As SaleEstimates.SaleEstimates_Class = Nothing
    Dim mOutputFileName As String = ""
    Dim mOpenIt As Boolean = True
    Dim mSelectionOnly As Boolean = False
    ''' <summary>
    ''' Index chosen in the encoding combo box: 0 selects Windows code page 1252, and any other
    ''' index selects UTF-16 (Encoding.Unicode).
    ''' </summary>
    Dim mEncoding As Integer = 0

    Public Overrides Sub Dispose()
        mSale = Nothing
        MyBase.Dispose()
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "HERAKLES ERP - GPAO"
        End Get
    End Property

    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim Params As New List(Of String)
        Return Params.ToArray
    End Function

    Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is not confirmed with OK, and then leaves the output settings
    ''' unchanged. The form's values are read before it is closed and disposed.
    ''' </summary>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        mSale = CType(Sale, SaleEstimates.SaleEstimates_Class)
        Dim myForm As New frmGenerate(Me)
        If myForm.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            myForm.Close()
            myForm.Dispose()
            Return False
        End If
        mOutputFileName = myForm.txtOutputFileName.Text
        mOpenIt = myForm.chkOpenIt.Checked
        mSelectionOnly = myForm.chkSelectionOnly.Checked
        mEncoding = myForm.cmbEncoding.SelectedIndex
        myForm.Close()
        myForm.Dispose()
        Return True ' Avec la poursuite
    End Function

    Public Overrides Sub Generate()
        If System.IO.File.Exists(mOutputFileName) = True Then
            ' Choosing Cancel leaves the existing file alone and writes nothing.
            If MsgBox(Translator.Translate(Translation.Message.Existing_file__0__Do_you_really_want_to_overload_it, mOutputFileName), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                Exit Sub
            Else
                System.IO.File.Delete(mOutputFileName)
            End If
        End If

        Dim myWriter As StreamWriter = New StreamWriter(mOutputFileName, False, CType(IIf(mEncoding = 0, System.Text.Encoding.GetEncoding(1252), System.Text.Encoding.Unicode), Text.Encoding))

        Dim Keys() As String = mSale.EstimatedSpecifications.Keys()
        Dim Qte As String
        Dim Prix As String
        Dim PrixTotal As String
        Dim Libelle As String
        Dim Unit As String
        ' Keys are written in the order EstimatedSpecifications.Keys returns them.
        For i As Integer = 0 To Keys.Length - 1
            ' When only the selection is exported, keys that are not in Selections are skipped.
            If mSelectionOnly = True AndAlso mSale.EstimatedSpecifications.Selections.ContainsKey(Keys(i)) = False Then
                Continue For
            End If
            ' Folder keys are grouping nodes, so they are skipped and only leaf specifications
            ' become lines.
            If IsFolder(Keys, Keys(i), mSale.EstimatedSpecifications.CodeDelimitation) = True Then
                Continue For
            End If
            Libelle = mSale.EstimatedSpecifications.GetStringValue(Keys(i), "Title")
            Qte = mSale.EstimatedSpecifications.GetStringValue(Keys(i), "Quantity_Total")
            Unit = mSale.EstimatedSpecifications.GetStringValue(Keys(i), "Unit")
            Prix = mSale.EstimatedSpecifications.GetStringValue(Keys(i), "Price_UnitTTC")
            PrixTotal = mSale.EstimatedSpecifications.GetStringValue(Keys(i), "Price_TotalTTC")
            Dim Ref As String = mSale.EstimatedSpecifications.GetStringValue(Keys(i), "Reference")
            ' Each line has seven tab-separated fields: reference, title, total quantity, unit,
            ' unit price incl. tax, total price incl. tax, and the reference again.
            myWriter.WriteLine(Ref & vbTab & Libelle & vbTab & Qte & vbTab & Unit & vbTab & Prix & vbTab & PrixTotal & vbTab & Ref)
        Next

        myWriter.Close()
        myWriter.Dispose()


        ' The Process object is closed right after it starts, which releases the handle without
        ' waiting for the started program.
        If mOpenIt = True Then
            Dim myprc As New Process
            myprc.StartInfo.FileName = mOutputFileName
            myprc.Start()
            myprc.Close()
        End If

    End Sub

End Class
