Imports ObvaNex.Library
Imports ObvaNex.SaleEstimates

''' <summary>
''' Generator that writes a spreadsheet with a header row and one row per selected, non-folder
''' specification key.
''' </summary>
Public Class Generate_ODS
    Inherits gn_Generate

#Region "Variables privées"

    Public mSale As SaleEstimates_Class = Nothing
    Private mOutputFileName As String = ""
    Private mSelectionOnly As Boolean = False

#End Region

    ''' <summary>
    ''' Retourne le nom de ce générateur.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Codial (Fichier ODS)"
        End Get
    End Property

    ''' <summary>
    ''' Retourne la liste des balise à substituer.
    ''' </summary>
    ''' <param name="Before">Entoure chaque balise de ce préfixe concaténé à '<' et de ce suffixe concaténé à '>'.</param>
    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim ret As New List(Of String)

        Return ret.ToArray
    End Function

    ''' <summary>
    ''' Renseigne, dans "Into" avec les noeuds feuilles, la liste des balise à substituer.
    ''' </summary>
    ''' <param name="Into">Reçoit les noeuds feuilles représentant les balises à utiliser.</param>
    Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
        ' Pas utilisé.
    End Sub

    ''' <summary>
    ''' Initialise ce générateur.
    ''' </summary>
    ''' <param name="Sale">Devis en cours.</param>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        With New frmGenerate_ODS(Sale)
            If .ShowDialog <> Windows.Forms.DialogResult.OK Then .Close() : .Dispose() : Return False
            ' mSale and the options are stored only when the dialog returns OK, so a cancelled
            ' dialog leaves earlier values untouched.
            mSale = Sale
            mOutputFileName = .txtOutputFileName.Text
            mSelectionOnly = .chkSelectionOnly.Checked
            .Close() : .Dispose()
        End With
        Return True
    End Function

    ''' <summary>
    ''' Lance la génération du devis courant avec le modèle défini.
    ''' </summary>
    Public Overrides Sub Generate()
        ' An existing file is deleted only after the user confirms. Cancel leaves it in place and
        ' writes nothing.
        If IO.File.Exists(mOutputFileName) Then
            If MsgBox(Generals.Translator.Translate(Translation.Message.PleaseOverride, mOutputFileName), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
            IO.File.Delete(mOutputFileName)
        End If

        Dim ODS As New odsDocument()
        ODS.Initialize()

        Try
            With ODS.WorkSheets.WorkSheet(0)
                .Cellule(0, 0).SetValueString("Reference")
                .Cellule(0, 1).SetValueString("Title")
                .Cellule(0, 2).SetValueString("Unit")
                .Cellule(0, 3).SetValueString("Price_UnitTTC")
                .Cellule(0, 4).SetValueString("Quantity_Total")

                Dim Keys() As String = mSale.EstimatedSpecifications.Keys
                If Keys Is Nothing = False Then
                    For I = 0 To Keys.Length - 1
                        If mSelectionOnly = True AndAlso mSale.EstimatedSpecifications.Selections.ContainsKey(Keys(I)) = False Then
                            Continue For
                        End If
                        If Generals.IsFolder(Keys, Keys(I), mSale.EstimatedSpecifications.CodeDelimitation) Then
                            Continue For
                        End If
                        ' Rows use I + 1 so that row 0 stays the header. Because the row index
                        ' follows the key index, a skipped key leaves its row empty. For example,
                        ' if key 2 is skipped, row 3 stays blank.
                        .Cellule(I + 1, 0).SetValueString(mSale.EstimatedSpecifications.GetStringValue(Keys(I), "Reference"))
                        .Cellule(I + 1, 1).SetValueString(mSale.EstimatedSpecifications.GetStringValue(Keys(I), "Title"))
                        .Cellule(I + 1, 2).SetValueString(mSale.EstimatedSpecifications.GetStringValue(Keys(I), "Unit"))
                        .Cellule(I + 1, 3).SetValueCurrency(mSale.EstimatedSpecifications.GetDoubleValue(Keys(I), "Price_UnitTTC"))
                        .Cellule(I + 1, 4).SetValueCurrency(mSale.EstimatedSpecifications.GetDoubleValue(Keys(I), "Quantity_Total"))
                    Next
                End If
            End With
            ' The file is written only after every row is filled. An exception before this point
            ' saves nothing.
            ODS.SaveAs(mOutputFileName)
            ODS.Dispose()
            ODS = Nothing
        Catch ex As Exception
            mSale.SendError(ex)
            MsgBox(ex.Message)
            ' A failure while disposing is swallowed, so it cannot replace the error already
            ' reported above.
            Try
                ODS.Dispose()
                ODS = Nothing
            Catch ex2 As Exception : End Try
        End Try
    End Sub

End Class
