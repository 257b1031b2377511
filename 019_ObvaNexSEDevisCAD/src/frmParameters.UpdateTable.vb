' Rewrites the codes stored in one column of a table into a new separator and format, and saves
' the parameter form's fields as each control is validated. UpdateTable reads every code of the
' column over a connection it is given. For each code it swaps the old separator for the new one,
' reformats the code and, while the result is already taken, steps to the next code. It returns
' the original and new codes in two parallel arrays. UpdateEstimatedSpecifications adds a
' BackgroundWorker, which that loop polls for cancellation and uses to report progress. The form
' handlers write each rounding, symbol and auto-resize setting to the plugin parameters, or carry
' a new delimiter into the matching format text box.
Option Explicit On

Imports System.ComponentModel
Imports ObvaNex.Library
Imports ObvaNex.SaleEstimates

Partial Friend Class frmParameters
    Inherits frmIOkCancel

#Region "Update formated code"
    Private Class UpdateTable : Implements IDisposable

        ''' <summary>
        ''' The After separator and format are the target that MakeFormatCode and GetNextCode build
        ''' each new code to; the Before separator is the one searched for in the stored codes.
        ''' </summary>
        Public SeparatorBefore As String
        Public SeparatorAfter As String
        Public FormatCodeBefore As String
        Public FormatCodeAfter As String
        Public AutoResizeFormatCode As Boolean

        ''' <summary>
        ''' The connection is kept as Object and passed to Plugin_DB.GetCommand for both queries.
        ''' </summary>
        Friend mCon As Object

        Public Sub New(ByRef Connexion As Data.Common.DbConnection, SeparatorBefore As String, SeparatorAfter As String, FormatCodeBefore As String, FormatCodeAfter As String, AutoResizeFormatCode As Boolean)
            Me.SeparatorBefore = SeparatorBefore
            Me.SeparatorAfter = SeparatorAfter
            Me.FormatCodeBefore = FormatCodeBefore
            Me.FormatCodeAfter = FormatCodeAfter
            Me.AutoResizeFormatCode = AutoResizeFormatCode
            mCon = Connexion
        End Sub

        ''' <summary>
        ''' Only the reference is cleared; the connection is not closed here, so the caller that
        ''' passed it in still has to close it.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            mCon = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Results go back through the ByRef arrays: tempKeys(i) holds the stored code and
        ''' tempValue(i) its rewritten form, in descending order of the stored codes.
        ''' </summary>
        Public Sub CreateListFormatedCode(ByRef Worker As BackgroundWorker, ByRef e As DoWorkEventArgs, ByRef tempKeys() As String, ByRef tempValue() As String, Table As String, NameColCode As String)

            ' Closing brackets are doubled so that the names stay inside the bracket quoting, e.g.
            ' "a]b" becomes [a]]b].
            Dim safeTable As String = If(Table, "").Replace("]", "]]")
            Dim safeColCode As String = If(NameColCode, "").Replace("]", "]]")

            Dim count As Integer = 0
            ' COUNT of the column sizes the arrays and scales the progress before any row is read.
            Using comCount As Data.Common.DbCommand = CType(Plugin_DB.GetCommand("SELECT COUNT([" & safeColCode & "]) FROM [" & safeTable & "];", mCon), Data.Common.DbCommand)
                count = CInt(comCount.ExecuteScalar())
            End Using

            Using command As Data.Common.DbCommand = CType(Plugin_DB.GetCommand(
                                                           "SELECT [" & safeColCode & "] FROM [" & safeTable & "]" _
                                                           & " ORDER BY [" & safeColCode & "] DESC;", mCon), Data.Common.DbCommand)
                Using reader As Data.Common.DbDataReader = command.ExecuteReader()
                    Dim i As Integer = 0, CodeLines As String
                    ' ReDim takes an upper bound, so each array gets count + 1 slots; a slot that
                    ' no row fills stays Nothing, which never equals a built code in the search
                    ' below.
                    ReDim tempKeys(count)
                    ReDim tempValue(count)
                    Do While reader.Read()

                        ' Cancellation is checked before each row, so rows already filled are kept
                        ' and the rest of the arrays stay Nothing.
                        If Worker.CancellationPending Then
                            e.Cancel = True
                            Exit Do
                        Else
                            CodeLines = reader(0).ToString()
                            ' The code takes the new separator, as the format does: "01.002" with "."
                            ' changed to "-" is read "01-002".
                            If SeparatorAfter <> SeparatorBefore Then CodeLines = CodeLines.Replace(SeparatorBefore, SeparatorAfter)
                            CodeLines = MakeFormatCode(CodeLines, SeparatorAfter, FormatCodeAfter, AutoResizeFormatCode)
                            ' The new code is compared with every code built so far. If "01-002"
                            ' already exists, GetNextCode is called again on its own result until
                            ' it gives one that is not in tempValue, so no two rows end up with
                            ' the same new code.
                            While Array.IndexOf(tempValue, CodeLines) >= 0
                                CodeLines = GetNextCode(CodeLines, SeparatorAfter, FormatCodeAfter, AutoResizeFormatCode, True)
                            End While
                            ' The key is read again from the reader rather than taken from
                            ' CodeLines, which by now holds the rewritten code.
                            tempKeys(i) = CStr(reader(0))
                            tempValue(i) = CodeLines
                            ' The percentage runs from 0 at the first row to 100 at the last: with
                            ' count = 5, row i = 2 reports 2 / 4 * 100 = 50. A count of 0 or 1
                            ' reports 100 directly, which avoids dividing by zero.
                            Worker.ReportProgress(If(count > 1, CInt(i / (count - 1) * 100), 100))
                            i += 1
                        End If
                    Loop
                End Using
            End Using
        End Sub

    End Class

    Partial Private Class UpdateEstimatedSpecifications : Inherits UpdateTable

#Region "BackgroundWorker"
        ''' <summary>
        ''' Declared WithEvents so that the class can handle the worker's events with Handles
        ''' clauses.
        ''' </summary>
        Public WithEvents Worker As New BackgroundWorker
#End Region

        Public Sub New(ByRef Connexion As Data.Common.DbConnection, SeparatorBefore As String, SeparatorAfter As String, FormatCodeBefore As String, FormatCodeAfter As String, AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub

        ''' <summary>
        ''' The worker is asked to stop and released before the base clears the connection.
        ''' </summary>
        Public Overrides Sub Dispose()
            If Worker IsNot Nothing Then
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose()
                Worker = Nothing
            End If
            MyBase.Dispose()
        End Sub

    End Class


#End Region

    Private Sub txtContractorsDelimitation_Validating(sender As Object, e As CancelEventArgs) Handles txtContractorsDelimitation.Validating
        ' The old Separator must be read before it is overwritten on the next line. For example, a
        ' format "00.000" with separator "." and a new delimiter "-" becomes "00-000".
        DirectCast(Me.txtContractorsFormat, System.Windows.Forms.TextBox).Text = DirectCast(Me.txtContractorsFormat, System.Windows.Forms.TextBox).Text.Replace(Me.txtContractorsFormat.Separator, Me.txtContractorsDelimitation.Text)
        Me.txtContractorsFormat.Separator = Me.txtContractorsDelimitation.Text
    End Sub

    Private Sub chkContractorsAutoResize_Validating(sender As Object, e As CancelEventArgs) Handles chkContractorsAutoResize.Validating
        Try
            ' The Boolean is stored as its string form, "True" or "False". A failure is only shown
            ' in a message box; e.Cancel is not set, so focus still moves on.
            mPlugin.SetParameter("AutoResizeFormatCodeContractor", CStr(Me.chkContractorsAutoResize.Checked))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub txtTechDelimitation_Validating(sender As Object, e As CancelEventArgs) Handles txtTechDelimitation.Validating
        DirectCast(Me.txtTechFormat, System.Windows.Forms.TextBox).Text = DirectCast(Me.txtTechFormat, System.Windows.Forms.TextBox).Text.Replace(Me.txtTechFormat.Separator, Me.txtTechDelimitation.Text)
        Me.txtTechFormat.Separator = Me.txtTechDelimitation.Text
    End Sub

    Private Sub chkTechAutoResize_Validating(sender As Object, e As CancelEventArgs) Handles chkTechAutoResize.Validating
        Try
            mPlugin.SetParameter("AutoResizeFormatCodeTechnicalSpecification", CStr(Me.chkTechAutoResize.Checked))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub txtQuantitiesDelimitation_Validating(sender As Object, e As CancelEventArgs) Handles txtQuantitiesDelimitation.Validating
        DirectCast(Me.txtQuantitiesFormat, System.Windows.Forms.TextBox).Text = DirectCast(Me.txtQuantitiesFormat, System.Windows.Forms.TextBox).Text.Replace(Me.txtQuantitiesFormat.Separator, Me.txtQuantitiesDelimitation.Text)
        Me.txtQuantitiesFormat.Separator = Me.txtQuantitiesDelimitation.Text
    End Sub

    Private Sub chkQuantitiesAutoResize_Validating(sender As Object, e As CancelEventArgs) Handles chkQuantitiesAutoResize.Validating
        Try
            mPlugin.SetParameter("AutoResizeFormatCodeQuantity", CStr(Me.chkQuantitiesAutoResize.Checked))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub txtLocationsFormat_Validating(sender As Object, e As CancelEventArgs) Handles txtLocationsFormat.Validating
        Try
            ' This format is written to the parameters as typed; the other delimiter handlers in
            ' this part only update the text box.
            mPlugin.SetParameter("FormatCodeLocation", DirectCast(Me.txtLocationsFormat, System.Windows.Forms.TextBox).Text)
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub txtLocationsDelimitation_Validating(sender As Object, e As CancelEventArgs) Handles txtLocationsDelimitation.Validating
        DirectCast(Me.txtLocationsFormat, System.Windows.Forms.TextBox).Text = DirectCast(Me.txtLocationsFormat, System.Windows.Forms.TextBox).Text.Replace(Me.txtLocationsFormat.Separator, Me.txtLocationsDelimitation.Text)
        Me.txtLocationsFormat.Separator = Me.txtLocationsDelimitation.Text
    End Sub

    ''' <summary>
    ''' This value is saved when the mouse pointer leaves the check box and when the control is
    ''' validated.
    ''' </summary>
    Private Sub chkLocationsAutoResize_MouseLeave(sender As Object, e As EventArgs) Handles chkLocationsAutoResize.MouseLeave, chkLocationsAutoResize.Validating
        ' Saving on MouseLeave as well stores a click on the box even when the control is never
        ' validated.
        Try
            mPlugin.SetParameter("AutoResizeFormatCodeLocation", CStr(Me.chkLocationsAutoResize.Checked))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub txtUserDelimitation_Validating(sender As Object, e As CancelEventArgs) Handles txtUserDelimitation.Validating
        DirectCast(Me.txtUserFormat, System.Windows.Forms.TextBox).Text = DirectCast(Me.txtUserFormat, System.Windows.Forms.TextBox).Text.Replace(Me.txtUserFormat.Separator, Me.txtUserDelimitation.Text)
        Me.txtUserFormat.Separator = Me.txtUserDelimitation.Text
    End Sub

    Private Sub chkUserAutoResize_Validating(sender As Object, e As CancelEventArgs) Handles chkUserAutoResize.Validating
        Try
            mPlugin.SetParameter("AutoResizeFormatCodeUserParameters", CStr(Me.chkUserAutoResize.Checked))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub numArroundPrice_Validating(sender As Object, e As CancelEventArgs) Handles numArroundPrice.Validating
        Try
            ' CInt rounds the Decimal value to the nearest whole number, with halves going to the
            ' even one (2.5 gives 2), so only an integer is stored.
            mPlugin.SetParameter("ArroundPrice", CStr(CInt(Me.numArroundPrice.Value)))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub numArroundQuantity_Validating(sender As Object, e As CancelEventArgs) Handles numArroundQuantity.Validating
        Try
            mPlugin.SetParameter("ArroundQuantity", CStr(CInt(Me.numArroundQuantity.Value)))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub numArroundRate_Validating(sender As Object, e As CancelEventArgs) Handles numArroundRate.Validating
        Try
            mPlugin.SetParameter("ArroundRate", CStr(CInt(Me.numArroundRate.Value)))
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub txtSymbolePrice_Validating(sender As Object, e As CancelEventArgs) Handles txtSymbolePrice.Validating
        Try
            ' The symbol is stored exactly as typed, including an empty string.
            mPlugin.SetParameter("SymbolePrice", Me.txtSymbolePrice.Text)
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

End Class
