' Renumbers estimated-specification and article codes on a BackgroundWorker after the code format
' or separator has changed. Each DoWork handler first stores the new format and separator in the
' Parameters table, then gets paired old and new code lists from CreateListFormatedCode. For each
' pair that differs, it rewrites the main table and then the link tables that hold that code. A
' cancellation raises a translated exception, and the catch swallows it once e.Cancel is set, so
' the worker ends as cancelled rather than failed. UpdateBuildingContracts only creates and
' disposes its worker here.
Imports System.ComponentModel
Imports System.Data.Common

Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Imports ObvaNex.SaleEstimates

Partial Friend Class frmParameters
    Inherits frmIOkCancel

#Region " Automatisation des Numéros "

    Partial Private Class UpdateEstimatedSpecifications
        Inherits UpdateTable

#Region " Worker "


        ''' <summary>
        ''' Runs on the worker thread. Cancelled before it starts, it leaves with e.Cancel set, so
        ''' the worker is reported as cancelled.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork
            If Worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If

            Try
                Dim str As String
                Dim Codesbefore() As String = Nothing
                Dim CodesAfter() As String = Nothing
                Dim i As Integer

                ' When neither the format nor the separator changed, nothing is written to the
                ' database and only the final 100% progress is reported.
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then

                    ' Every occurrence of the old separator in the new format is swapped for the
                    ' new one, so a format A.B with "." changed to "-" is stored as A-B.
                    str = FormatCodeAfter

                    If SeparatorAfter <> SeparatorBefore Then
                        str = Replace(str, SeparatorBefore, SeparatorAfter)
                    End If

                    ' Zero affected rows means the FormatCodeWork parameter row is missing, so the
                    ' work stops before any code is renamed.
                    Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(str) & " WHERE [Id]='FormatCodeWork';", mCon)
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New ExceptionTranslated(Message.ERROR_SAVING_FORMAT)
                        End If
                    End Using

                    ' The separator is saved even when only the format changed, and the same
                    ' missing-row check applies.
                    Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeWork';", mCon)
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New ExceptionTranslated(Message.ERROR_SAVING_PARAMETERS)
                        End If
                    End Using

                    ' Keeps FormatCodeAfter equal to the separator-adjusted value that was just
                    ' stored.
                    FormatCodeAfter = str

                    ' With an empty format the parameters are saved but existing codes are left as
                    ' they are.
                    If str.Length > 0 Then
                        ' The two arrays start as Nothing and are filled by this call, which pairs
                        ' them by index so Codesbefore(i) is renamed to CodesAfter(i). It also
                        ' receives e and can set e.Cancel itself.
                        CreateListFormatedCode(Worker, e, Codesbefore, CodesAfter, "EstimatedSpecifications", "Code")

                        ' A cancellation during list building is turned into an exception that the
                        ' catch below swallows, because e.Cancel is already set.
                        If e.Cancel Then
                            Throw New ExceptionTranslated(Message.CANCELED_BY_USER)
                        End If

                        ' Only pairs whose codes differ touch the database, and cancellation is
                        ' checked only before those pairs.
                        For i = 0 To Codesbefore.Length - 1
                            If Codesbefore(i) <> CodesAfter(i) Then
                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.CANCELED_BY_USER)
                                End If

                                'Tables EstimatedSpecifications
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecifications] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    ' The main row must exist; zero updated rows stops the whole
                                    ' run with an exception that the catch rethrows.
                                    If cmd.ExecuteNonQuery() = 0 Then
                                        Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If
                                End Using

                                'Tables EstimatedSpecification_Articles_Links
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Articles_Links] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    ' Link tables may have no rows for this code, so their
                                    ' affected-row counts are ignored.
                                    cmd.ExecuteNonQuery()
                                End Using

                                'Table EstimatedSpecification_Works_Links
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Works_Links] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                ' This link table holds estimated-specification codes in two
                                ' columns, Code and CodeWork, so both are rewritten.
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Works_Links] SET [CodeWork]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [CodeWork]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                'Table EstimatedSpecification_TechnicalSpecifications_Links
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_TechnicalSpecifications_Links] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Contractors_Links] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Quantitative_Links] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                'Tables Batch
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Batch] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [BatchAllocation] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If

                            ' Progress is i divided by the last index. With 5 codes and i = 2 this
                            ' gives 2/4*100 = 50. Math.Max avoids a division by zero when there is
                            ' a single code, which reports 0 and then 100 below.
                            Worker.ReportProgress(CInt(i / Math.Max(Codesbefore.Length - 1, 1) * 100))

                        Next
                    End If
                End If

                ' Reached whether or not anything was renamed, so the caller always sees
                ' completion.
                Worker.ReportProgress(100)
            Catch ex As Exception
                ' Cancellation exceptions end quietly with e.Cancel set. Any other error is
                ' rethrown, and BackgroundWorker hands it to RunWorkerCompleted as e.Error.
                If e.Cancel Then Return
                Throw
            End Try
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Applies the same rename sequence to article codes, using the FormatCodeArticle and
    ''' DelimitationCodeArticle parameters.
    ''' </summary>
    Private Class UpdateArticles
        Inherits UpdateTable

#Region " Worker "
        ''' <summary>
        ''' Declared WithEvents so the Handles clause below binds DoWork. The constructor creates
        ''' it.
        ''' </summary>
        Public WithEvents Worker As BackgroundWorker

        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork
            If Worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If

            Try
                Dim str As String
                Dim Codesbefore() As String = Nothing
                Dim CodesAfter() As String = Nothing
                Dim i As Integer

                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then

                    str = FormatCodeAfter

                    If SeparatorAfter <> SeparatorBefore Then
                        str = Replace(str, SeparatorBefore, SeparatorAfter)
                    End If

                    ' A missing FormatCodeArticle row aborts before any article code changes.
                    Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(str) & " WHERE [Id]='FormatCodeArticle';", mCon)
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New ExceptionTranslated(Message.ERROR_SAVING_FORMAT)
                        End If
                    End Using

                    ' The article separator is stored alongside the format, and a missing row
                    ' aborts the run.
                    Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeArticle';", mCon)
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New ExceptionTranslated(Message.ERROR_SAVING_PARAMETERS)
                        End If
                    End Using

                    FormatCodeAfter = str

                    If str.Length > 0 Then
                        ' Old and new article codes come back as index-matched arrays built from
                        ' the Articles table's Code column.
                        CreateListFormatedCode(Worker, e, Codesbefore, CodesAfter, "Articles", "Code")


                        ' Cancellation inside the list builder is surfaced here and swallowed by
                        ' the catch.
                        If e.Cancel Then
                            Throw New ExceptionTranslated(Message.CANCELED_BY_USER)
                        End If

                        For i = 0 To Codesbefore.Length - 1
                            If Codesbefore(i) <> CodesAfter(i) Then

                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.CANCELED_BY_USER)
                                End If

                                'Tables Articles
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Articles] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    ' If no article row carries the old code, the run stops and
                                    ' the error reaches the worker's completion handler.
                                    If cmd.ExecuteNonQuery() = 0 Then
                                        Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If
                                End Using

                                'Table EstimatedSpecification_Articles_Links
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [EstimatedSpecification_Articles_Links] SET [CodeArticle]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [CodeArticle]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using

                                'Table Article_Contractors_Links
                                Using cmd As DbCommand = Plugin_DB.GetCommand("UPDATE [Article_Contractors_Links] SET [Code]=" & SQL.GetStringForDB(CodesAfter(i)) & " WHERE [Code]=" & SQL.GetStringForDB(Codesbefore(i)) & ";", mCon)
                                    cmd.ExecuteNonQuery()
                                End Using
                            End If

                            ' Uses the same per-index progress formula as the
                            ' estimated-specification worker.
                            Worker.ReportProgress(CInt(i / Math.Max(Codesbefore.Length - 1, 1) * 100))

                        Next
                    End If
                End If

                Worker.ReportProgress(100)

            Catch ex As Exception
                If e.Cancel Then Return
                Throw
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Passes the settings to UpdateTable and creates the worker. ReportProgress and
        ''' CancelAsync require WorkerReportsProgress and WorkerSupportsCancellation to be True, and
        ''' this constructor leaves both at their default of False, so the caller must set them
        ''' before starting.
        ''' </summary>
        Public Sub New(ByRef Connexion As DbConnection, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
            Worker = New BackgroundWorker
        End Sub

        ''' <summary>
        ''' CancelAsync only raises CancellationPending, which DoWork checks before each changed
        ''' code. The worker is then disposed and cleared before the base class is disposed.
        ''' </summary>
        Public Overrides Sub Dispose()
            If Not Worker Is Nothing Then
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose()
                Worker = Nothing
            End If

            MyBase.Dispose()
        End Sub
    End Class

    Partial Private Class UpdateBuildingContracts
        Inherits UpdateTable

#Region " Worker "
        ''' <summary>
        ''' No DoWork handler for this worker appears here, so this class only owns its lifetime.
        ''' </summary>
        Public WithEvents Worker As BackgroundWorker

#End Region

        ''' <summary>
        ''' Same setup as UpdateArticles: the settings go to UpdateTable and a fresh worker is
        ''' created.
        ''' </summary>
        Public Sub New(ByRef Connexion As DbConnection, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
            Worker = New BackgroundWorker
        End Sub

        ''' <summary>
        ''' Requests cancellation if the worker is running, then releases it before base disposal,
        ''' in the same order as UpdateArticles.
        ''' </summary>
        Public Overrides Sub Dispose()
            If Not Worker Is Nothing Then
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose()
                Worker = Nothing
            End If

            MyBase.Dispose()
        End Sub
    End Class

#End Region

End Class
