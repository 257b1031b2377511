' Exports sale estimate lines to a tab-separated text file chosen in a dialog. Initialize must
' succeed before Generate. It shows frmDEV and, only on OK, keeps the sale along with the output
' path, the open-after flag and the selection-only flag. Generate then writes a header, a project
' line and one line per non-folder specification, and can open the result. The GetParameters
' overloads list the same seven field names that Generate reads.
Option Explicit On
Option Compare Binary

<ComClass()> _
Public Class gn_DEV
    Inherits gn_Generate

    ' var du fichier
    Private mSale As SaleEstimates_Class
    Private mOutputFileName As String = ""
    Private mOpenIt As Boolean = True
    Private mSelectionOnly As Boolean = False

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DEV File"
        End Get
    End Property
    ''' <summary>
    ''' Sale arrives as Object and is converted to SaleEstimates_Class, so an object of another type
    ''' throws InvalidCastException before the form opens. Writing Sale_p back into the ByRef
    ''' argument hands the caller the same reference. On any result other than OK the fields stay
    ''' unchanged and False is returned.
    ''' </summary>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        Dim Sale_p As SaleEstimates_Class = Sale
        Using frm As New frmDEV(Sale_p)
            Sale = Sale_p
            If frm.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return False
            mSale = Sale
            Me.mOutputFileName = frm.txtOutputFileName.Text
            Me.mOpenIt = frm.chkOpenIt.Checked
            Me.mSelectionOnly = frm.chkSelectionOnly.Checked
            frm.Close()
        End Using
        Return True
    End Function

    Public Overrides Sub Dispose()
        mSale = Nothing
        MyBase.Dispose()
    End Sub

    Public Overrides Sub Generate()

        ' An existing file is deleted only after the user confirms. Cancel leaves the file
        ' untouched and writes nothing.
        If System.IO.File.Exists(mOutputFileName) Then
            If MsgBox(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.FileAlreadyExists001, mOutputFileName), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub

            ' suppression du fichier
            System.IO.File.Delete(mOutputFileName)
        End If

        ' ouverture du fichier sortie
        Using sw As New System.IO.StreamWriter(mOutputFileName, False, System.Text.Encoding.Unicode)
            ' entête
            sw.WriteLine("Code" + ControlChars.Tab + "Designation" + ControlChars.Tab + "Quantite" + ControlChars.Tab + "Unite" + ControlChars.Tab + "PU" + ControlChars.Tab + "Prix" + ControlChars.Tab + "CodeSup" + ControlChars.Tab + "Projet" + ControlChars.Tab + "Plan")
            ' Second line: seven empty quoted fields, then the address name under Projet and the
            ' client name under Plan, giving nine fields like the header.
            sw.WriteLine("""" + """" + ControlChars.Tab + """" + """" + ControlChars.Tab + """" + """" + ControlChars.Tab + """" + """" + ControlChars.Tab + """" + """" + ControlChars.Tab + """" + """" + ControlChars.Tab + """" + """" + ControlChars.Tab + """" + mSale.Generalities.Address.Name + """" + ControlChars.Tab + """" + mSale.Generalities.Client.Name + """")
            ' contenu fichier
            Dim mTotalPrice As String
            Dim mUnitPrice As String
            Dim mQuantity As String
            Dim mCode As String
            Dim mUnit As String
            Dim mTitle As String
            Dim mReference As String

            ' contenu fichier
            Dim keys() As String = mSale.EstimatedSpecifications.Keys
            ' Each kept key gives one line of seven quoted fields, so the last two header columns
            ' stay empty on data lines. Values are written exactly as GetStringValue returns them,
            ' with prices taken from the TTC columns.
            For i As Integer = 0 To keys.Length - 1
                ' With selection-only on, keys missing from Selections are skipped. For example,
                ' among keys 1, 1.1 and 1.2 with only 1.1 selected, at most the 1.1 line is
                ' written.
                If Me.mSelectionOnly = True AndAlso mSale.EstimatedSpecifications.Selections.ContainsKey(keys(i)) = False Then Continue For
                ' Keys that IsFolder reports as folders, judged against the full key list and the
                ' delimiter, produce no line.
                If ObvaNex.Library.Generals.IsFolder(keys, keys(i), mSale.EstimatedSpecifications.CodeDelimitation) Then Continue For

                mCode = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Code")
                mTitle = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Title")
                mQuantity = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Quantity_Total")
                mUnit = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Unit")
                mUnitPrice = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Price_UnitTTC")
                mTotalPrice = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Price_TotalTTC")
                mReference = mSale.EstimatedSpecifications.GetStringValue(keys(i), "Reference")
                sw.WriteLine("""" + mCode + """" + ControlChars.Tab + """" + mTitle + """" + ControlChars.Tab + """" + mQuantity + """" + ControlChars.Tab + """" + mUnit + """" + ControlChars.Tab + """" + mUnitPrice + """" + ControlChars.Tab + """" + mTotalPrice + """" + ControlChars.Tab + """" + mReference + """")
            Next

            ' Closing flushes the file before it may be opened below. The Using block would also
            ' dispose it.
            sw.Close()
        End Using


        ' The output path is used as the process file name. Close releases this Process object
        ' without ending whatever was started.
        If mOpenIt Then
            Using pp As New Process
                pp.StartInfo.FileName = mOutputFileName
                pp.Start()
                pp.Close()
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Returns the seven field names read by Generate, each prefixed with Before. For example,
    ''' Before "Est." gives "Est.Code" first.
    ''' </summary>
    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim returned As New System.Collections.Generic.List(Of String)
        returned.Add(Before + "Code")
        returned.Add(Before + "Title")
        returned.Add(Before + "Quantity_Total")
        returned.Add(Before + "Unit")
        returned.Add(Before + "Price_UnitTTC")
        returned.Add(Before + "Price_TotalTTC")
        returned.Add(Before + "Reference")
        Return returned.ToArray
    End Function
    ''' <summary>
    ''' Adds the same seven names as child nodes, each using image index 2 of the tree's image list.
    ''' </summary>
    Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
        Into.Nodes.Add("Code").ImageIndex = 2
        Into.Nodes.Add("Title").ImageIndex = 2
        Into.Nodes.Add("Quantity_Total").ImageIndex = 2
        Into.Nodes.Add("Unit").ImageIndex = 2
        Into.Nodes.Add("Price_UnitTTC").ImageIndex = 2
        Into.Nodes.Add("Price_TotalTTC").ImageIndex = 2
        Into.Nodes.Add("Reference").ImageIndex = 2
    End Sub

End Class
