' Background jobs that change the code format and separator for the Quantitative, Locations and
' UserParameters tables, then rewrite the codes already stored. Each job runs in its worker's
' DoWork. It first writes the new format and delimiter into the Parameters table. When the format
' is not empty, it asks CreateListFormatedCode for parallel before and after code lists, then
' updates each changed code in its own table and, for quantities and locations, in the matching
' column of the link table. A cancel request throws a translated exception that the catch
' swallows, so the worker ends as cancelled, while any other error is rethrown.
Imports System.Drawing
Imports System.Data.Common
Imports ObvaNex.Library
Imports System.ComponentModel
Imports ObvaNex.Library.Translation

Partial Friend Class frmParameters
    Inherits ObvaNex.Library.frmIOkCancel
#Region "TabPage : Codifications"
    Partial Private Class UpdateQuantities
        Inherits UpdateTable
        ''' <summary>
        ''' Runs on the worker's thread. Nothing is rewritten unless the format or the separator
        ''' changed; otherwise only the final progress of 100 is reported.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
            If Worker.CancellationPending Then
                e.Cancel = True
                ' Leaving with e.Cancel set makes the worker report a cancellation, not an error.
                Exit Sub
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim sFormatCodeAfter As String = FormatCodeAfter
                    ' Replace swaps every occurrence of the old separator. For example, format
                    ' "00.00" with the separator changing from "." to "-" becomes "00-00".
                    If SeparatorAfter <> SeparatorBefore Then sFormatCodeAfter = Replace(sFormatCodeAfter, SeparatorBefore, SeparatorAfter)
                    ' Zero affected rows means no FormatCodeQuantity row exists. The translated
                    ' error is then rethrown by the catch, because e.Cancel is not set.
                    Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(sFormatCodeAfter) & " WHERE [Id]='FormatCodeQuantity';", mCon), System.Data.Common.DbCommand)
                        If cmd.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Message.NoModificationDatabase)
                    End Using
                    Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeQuantity';", mCon), System.Data.Common.DbCommand)
                        If cmd.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Message.NoUpdateDatabase)
                    End Using
                    ' Stores the adjusted format back in the shared field before the child codes
                    ' are listed.
                    FormatCodeAfter = sFormatCodeAfter
                    ' With an empty format only the two parameters change, and no stored code is
                    ' rewritten.
                    If sFormatCodeAfter.Length > 0 Then
                        'Try updating the children
                        Dim ConcernedListBefore As String() = Nothing
                        Dim ConcernedListAfter As String() = Nothing
                        ' Fills the two arrays so that index i of each refers to the same stored
                        ' code in Quantitative.Code. The call also receives the worker and e, and
                        ' e.Cancel is checked right after it.
                        CreateListFormatedCode(Me.Worker, e, ConcernedListBefore, ConcernedListAfter, "Quantitative", "Code")
                        If e.Cancel Then Throw New ExceptionTranslated(Message.UserCancelledOperation)
                        For iRow As Integer = 0 To ConcernedListBefore.Length - 1
                            ' Unchanged codes skip both updates but still report progress.
                            If ConcernedListBefore(iRow) <> ConcernedListAfter(iRow) Then
                                ' Cancellation is only checked before a changed row, so codes
                                ' already rewritten keep their new form. e.Cancel is set before
                                ' the throw so that the catch exits quietly.
                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.UserCancelledOperation)
                                End If
                                ' Finds the row by its old code. Zero updated rows raises a plain
                                ' exception, which is rethrown.
                                Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Quantitative] SET [Code]=" & SQL.GetStringForDB(ConcernedListAfter(iRow)) & " WHERE [Code]=" & SQL.GetStringForDB(ConcernedListBefore(iRow)) & ";", mCon), System.Data.Common.DbCommand)
                                    If cmd.ExecuteNonQuery = 0 Then Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                End Using
                                ' Link rows follow the renamed code. Zero rows is accepted here,
                                ' since a code may have no links.
                                Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Quantitative_Links] SET [CodeQuantity]=" & SQL.GetStringForDB(ConcernedListAfter(iRow)) & " WHERE [CodeQuantity]=" & SQL.GetStringForDB(ConcernedListBefore(iRow)) & ";", mCon), System.Data.Common.DbCommand)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If
                            ' Progress is iRow divided by the larger of Length-1 and 1, times 100.
                            ' With 5 codes, iRow 2 gives 2/4*100 = 50 and the last row gives 100;
                            ' with a single code, Math.Max avoids dividing by zero and the row
                            ' reports 0.
                            Worker.ReportProgress(iRow / Math.Max(ConcernedListBefore.Length - 1, 1) * 100)
                        Next iRow
                    End If
                End If
                'Final inventory
                Worker.ReportProgress(100)
            Catch ex As Exception
                ' A cancellation leaves e.Cancel set and ends quietly. Throw rethrows any other
                ' error with its original stack.
                If e.Cancel Then Exit Sub
                Throw
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Same job as for quantities, applied to the Locations table, its FormatCodeLocation and
    ''' DelimitationCodeLocation parameters, and the CodeLocation link column.
    ''' </summary>
    Private Class UpdateLocations
        Inherits UpdateTable
        ''' <summary>
        ''' WithEvents lets the Handles clause on Work_DoWork attach to this worker, which is
        ''' created with each instance.
        ''' </summary>
        Public WithEvents Worker As New BackgroundWorker
        Public Sub New(ByRef Connexion As System.Data.Common.DbConnection, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub
        ''' <summary>
        ''' CancelAsync only raises a request, which a running DoWork sees at its next check. The
        ''' worker is then disposed and cleared before the base is disposed.
        ''' </summary>
        Public Overrides Sub Dispose()
            If Not Worker Is Nothing Then
                If Worker.IsBusy Then
                    Worker.CancelAsync()
                End If
                Worker.Dispose()
                Worker = Nothing
            End If
            MyBase.Dispose()
        End Sub
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
            ' The sender stays valid even if Dispose clears the field.
            Dim Worker As BackgroundWorker = CType(sender, BackgroundWorker)
            ' A cancel requested before the work begins exits at once, with no database change.
            If Worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim sFormatCodeAfter As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then sFormatCodeAfter = Replace(sFormatCodeAfter, SeparatorBefore, SeparatorAfter)
                    ' Zero rows means the FormatCodeLocation parameter row is missing, and the
                    ' translated error is rethrown.
                    Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(sFormatCodeAfter) & " WHERE [Id]='FormatCodeLocation';", mCon), System.Data.Common.DbCommand)
                        If cmd.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Message.NoModificationDatabase)
                    End Using
                    Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeLocation';", mCon), System.Data.Common.DbCommand)
                        If cmd.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Message.NoUpdateDatabase)
                    End Using
                    FormatCodeAfter = sFormatCodeAfter
                    If sFormatCodeAfter.Length > 0 Then
                        'Try updating the children
                        Dim ConcernedListBefore As String() = Nothing
                        Dim ConcernedListAfter As String() = Nothing
                        ' Lists the before and after codes from Locations.Code, in the same
                        ' parallel order.
                        CreateListFormatedCode(Worker, e, ConcernedListBefore, ConcernedListAfter, "Locations", "Code")
                        If e.Cancel Then Throw New ExceptionTranslated(Message.UserCancelledOperation)
                        For iRow As Integer = 0 To ConcernedListBefore.Length - 1
                            If ConcernedListBefore(iRow) <> ConcernedListAfter(iRow) Then
                                ' Once e.Cancel is set, the catch swallows the translated
                                ' exception and the codes already changed remain.
                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.UserCancelledOperation)
                                End If
                                Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Locations] SET [Code]=" & SQL.GetStringForDB(ConcernedListAfter(iRow)) & " WHERE [Code]=" & SQL.GetStringForDB(ConcernedListBefore(iRow)) & ";", mCon), System.Data.Common.DbCommand)
                                    If cmd.ExecuteNonQuery = 0 Then Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                End Using
                                ' Zero updated link rows is accepted, because a location may have
                                ' no links.
                                Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Quantitative_Links] SET [CodeLocation]=" & SQL.GetStringForDB(ConcernedListAfter(iRow)) & " WHERE [CodeLocation]=" & SQL.GetStringForDB(ConcernedListBefore(iRow)) & ";", mCon), System.Data.Common.DbCommand)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If
                            ' Same progress formula as for quantities: for example, 3 codes report
                            ' 0, 50 and 100.
                            Worker.ReportProgress(iRow / Math.Max(ConcernedListBefore.Length - 1, 1) * 100)
                        Next iRow
                    End If
                End If
                Worker.ReportProgress(100)
            Catch ex As Exception
                If e.Cancel Then Exit Sub
                Throw
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Same job for the UserParameters table and its FormatCodeUserParameters and
    ''' DelimitationCodeUserParameters parameters. Changed codes are updated in that table only,
    ''' with no link table.
    ''' </summary>
    Private Class UpdateUserParameters
        Inherits UpdateTable
        Public WithEvents Worker As New BackgroundWorker
        Public Sub New(ByRef Connexion As System.Data.Common.DbConnection, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub
        ''' <summary>
        ''' Asks a busy worker to cancel, then disposes it and clears the field before the base is
        ''' disposed.
        ''' </summary>
        Public Overrides Sub Dispose()
            If Not Worker Is Nothing Then
                If Worker.IsBusy Then
                    Worker.CancelAsync()
                End If
                Worker.Dispose()
                Worker = Nothing
            End If
            MyBase.Dispose()
        End Sub
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
            ' The sender stays valid even if Dispose clears the field.
            Dim Worker As BackgroundWorker = CType(sender, BackgroundWorker)
            If Worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim sFormatCodeAfter As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then sFormatCodeAfter = Replace(sFormatCodeAfter, SeparatorBefore, SeparatorAfter)
                    ' As in the other jobs, a missing parameter row raises a translated error that
                    ' the catch rethrows.
                    Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(sFormatCodeAfter) & " WHERE [Id]='FormatCodeUserParameters';", mCon), System.Data.Common.DbCommand)
                        If cmd.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Message.NoModificationDatabase)
                    End Using
                    Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeUserParameters';", mCon), System.Data.Common.DbCommand)
                        If cmd.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Message.NoUpdateDatabase)
                    End Using
                    FormatCodeAfter = sFormatCodeAfter
                    If sFormatCodeAfter.Length > 0 Then
                        'Try updating the children
                        Dim ConcernedListBefore As String() = Nothing
                        Dim ConcernedListAfter As String() = Nothing
                        ' Lists the before and after codes from UserParameters.Code.
                        CreateListFormatedCode(Worker, e, ConcernedListBefore, ConcernedListAfter, "UserParameters", "Code")
                        If e.Cancel Then Throw New ExceptionTranslated(Message.UserCancelledOperation)
                        For iRow As Integer = 0 To ConcernedListBefore.Length - 1
                            If ConcernedListBefore(iRow) <> ConcernedListAfter(iRow) Then
                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.UserCancelledOperation)
                                End If
                                ' This is the only update per changed code, and zero affected rows
                                ' raises a plain exception.
                                Using cmd As DbCommand = CType(Plugin_DB.GetCommand("UPDATE [UserParameters] SET [Code]=" & SQL.GetStringForDB(ConcernedListAfter(iRow)) & " WHERE [Code]=" & SQL.GetStringForDB(ConcernedListBefore(iRow)) & ";", mCon), System.Data.Common.DbCommand)
                                    If cmd.ExecuteNonQuery = 0 Then Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                End Using
                            End If
                            ' For example, with 5 codes iRow 3 reports 3/4*100 = 75.
                            Worker.ReportProgress(iRow / Math.Max(ConcernedListBefore.Length - 1, 1) * 100)
                        Next iRow
                    End If
                End If
                'Final inventory
                Worker.ReportProgress(100)
            Catch ex As Exception
                ' A cancellation ends the work as cancelled; any other error reaches the worker's
                ' completion.
                If e.Cancel Then Exit Sub
                Throw
            End Try
        End Sub
    End Class
#End Region
End Class
