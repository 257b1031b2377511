' Exports the estimate's specification lines to a tab-separated text file. Initialize keeps the
' sale object and shows frmGenerate to collect the output path, the open-after-export flag, the
' selection-only flag and the encoding choice; Generate reads those fields, so it depends on
' Initialize having returned True first. Generate confirms before overwriting, writes a fixed
' header row, then writes one row per key that passes the selection and folder filters, and can
' then launch the written file.
Imports ObvaNex.Library
Imports ObvaNex.Library.Generals
Imports ObvaNex.SaleEstimates
Imports System
Imports System.IO


Public Class DevisSocGenerator
    Inherits gn_Generate
    ''' <summary>
    ''' Set by Initialize and released by Dispose; Generate reads EstimatedSpecifications from it.
    ''' </summary>
    Friend mSale As SaleEstimates_Class = Nothing
    Dim mOutputFileName As String = ""
    Dim mOpenIt As Boolean = True
    Dim mSelectionOnly As Boolean = False
    ''' <summary>
    ''' Index chosen in the encoding combo box: 0 gives code page 1252 and any other index gives
    ''' Encoding.Unicode (UTF-16).
    ''' </summary>
    Dim mEncoding As Integer = 0


    Public Overrides Sub Dispose()
        mSale = Nothing

        MyBase.Dispose()
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DevisSOC"
        End Get
    End Property

    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim Params As New List(Of String)
        Return Params.ToArray
    End Function

    Public Overrides Sub GetParameters(ByRef Into As TreeNode)
    End Sub

    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        mSale = Sale

        Dim aFrmGenerate As New frmGenerate(Me)
        ' On cancel the dialog is disposed and the fields keep their earlier values, so the caller
        ' must not go on to Generate.
        If aFrmGenerate.ShowDialog <> Windows.Forms.DialogResult.OK Then
            aFrmGenerate.Close()
            aFrmGenerate.Dispose()
            Return False
        End If
        mOutputFileName = aFrmGenerate.txtOutputFileName.Text
        mOpenIt = aFrmGenerate.chkOpenIt.Checked
        mSelectionOnly = aFrmGenerate.chkSelectionOnly.Checked
        mEncoding = aFrmGenerate.cmbEncoding.SelectedIndex
        aFrmGenerate.Close()
        aFrmGenerate.Dispose()
        Return True
    End Function

    Public Overrides Sub Generate()
        Dim aStream As StreamWriter

        ' Declining the prompt ends Generate before any file is opened or written.
        If System.IO.File.Exists(mOutputFileName) Then
            If MsgBox(Translator.Translate(Translation.Message.Existing_file__0__Do_you_really_want_to_overload_it, mOutputFileName), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                Exit Sub
            Else
                System.IO.File.Delete(mOutputFileName)
            End If
        End If


        ' IIf returns Object and evaluates both encodings, so CType is needed to pass a typed
        ' Encoding to the writer.
        aStream = New StreamWriter(mOutputFileName, False, CType(IIf(mEncoding = 0, System.Text.Encoding.GetEncoding(1252), System.Text.Encoding.Unicode), System.Text.Encoding))
        Try

        aStream.WriteLine("Matériau" + ChrW(9) + "Nom_de_macro" + ChrW(9) + "métré_brut" + ChrW(9) + "Unité" + ChrW(9) + "Id_élt_Allmétré" + ChrW(9) + "métré selon unité" + ChrW(9) + "Longueur" + ChrW(9) + "Hauteur" + ChrW(9) + "Largeur" + ChrW(9) + "Volume" + ChrW(9) + "perim, surf" + ChrW(9) + "Fait,aretier,noue,gout,rive" + ChrW(9) + "Formel_13" + ChrW(9) + "Fonction des pièces" + ChrW(9) + "Fonction du parent" + ChrW(9) + "Quantité" + ChrW(9) + "Dimensions")
        Dim aKeys() As String = mSale.EstimatedSpecifications.Keys
        ' Each data row lines up with the 17 header columns: the reference goes under the first
        ' column, the quantity under the third and sixth, the unit under the fourth, "1" under the
        ' sixteenth, and the quantity with dots under the last, leaving the others empty.
        For i As Integer = 0 To aKeys.Length - 1
            If mSelectionOnly AndAlso Not mSale.EstimatedSpecifications.Selections.ContainsKey(aKeys(i)) Then Continue For
            ' Keys that IsFolder reports as folders under the code delimiter produce no row.
            If IsFolder(aKeys, aKeys(i), mSale.EstimatedSpecifications.CodeDelimitation) Then Continue For
            Dim qty As String = mSale.EstimatedSpecifications.GetStringValue(aKeys(i), "Quantity_Total")
            Dim unit As String = mSale.EstimatedSpecifications.GetStringValue(aKeys(i), "Unit")
            ' Units longer than four characters are cut, so "forfait" is written as "forf".
            If unit.Length > 4 Then unit = unit.Substring(0, 4)
            Dim puHT As String = mSale.EstimatedSpecifications.GetStringValue(aKeys(i), "Price_UnitTTC")
            Dim puTTC As String = mSale.EstimatedSpecifications.GetStringValue(aKeys(i), "Price_TotalTTC")
            Dim Ref As String = mSale.EstimatedSpecifications.GetStringValue(aKeys(i), "Reference")

            ' The last column swaps decimal commas for dots, so "12,5" becomes "12.5", while the
            ' two earlier quantity columns keep the comma.
            aStream.WriteLine(Ref + ChrW(9) + ChrW(9) + qty + ChrW(9) + unit + ChrW(9) + ChrW(9) + qty + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + ChrW(9) + "1" + ChrW(9) + qty.Replace(",", "."))
        Next

        Finally
        aStream.Close()
        aStream.Dispose()
        End Try

        ' The file path itself is started as the process, which leaves it to the shell's file
        ' association; Close releases the handle without waiting for that program.
        If mOpenIt Then
            Dim aProcess As New Process
            aProcess.StartInfo.FileName = mOutputFileName
            aProcess.Start()

            aProcess.Close()
        End If

    End Sub

End Class
