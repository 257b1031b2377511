' Rewrites the code format of building contracts, technical specifications and contractors, each
' in its own nested class of frmParameters that runs on a BackgroundWorker over the shared
' connection mCon. Each DoWork handler first stores the new format code, with the old separator
' swapped for the new one, and the new separator in the Parameters table. It then asks the
' inherited CreateListFormatedCode for parallel arrays of old and new codes and renames every
' changed code in the main table and in the tables that refer to it. Cancellation is checked
' before starting, after the list is built and before each rename; a cancelled run ends quietly
' while other errors are rethrown to the worker. The Dispose overrides cancel a busy worker and
' release it before the base cleanup, and the quantities class carries only that worker setup and
' disposal.
#Region " Imports "

Imports System.ComponentModel
Imports System.Data.Common
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports System.Xml

#End Region

Partial Friend Class frmParameters
    Inherits frmIOkCancel

#Region "UpdateTable"

    ''' <summary>Parameters's class allowing to update a parameter's table</summary>
    Partial Private Class UpdateBuildingContracts
        Inherits UpdateTable

#Region " Constructor and Destructor "

#End Region

#Region " Methods "

        ''' <summary>
        ''' Runs on the worker thread once RunWorkerAsync is called, reading the before and after
        ''' format and separator values kept in the inherited UpdateTable state and writing through
        ''' mCon.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork

#Region " Allow cancelling before starting "

            If Worker.CancellationPending Then
                ' Cancel Pending
                e.Cancel = True
                ' Leaving with e.Cancel set makes the completion handler see Cancelled without an
                ' Error, as the TechnicalSpecifications worker does.
                Exit Sub
            End If

#End Region

            Try

#Region " Update the Format Code Building Contract "

                ' Nothing is written when both the format code and the separator are unchanged;
                ' the handler then only reports 100 percent.
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then

                    ' The stored format starts from the requested one; for example with
                    ' FormatCodeAfter "X.XX" and the separator moving from "." to "-", the value
                    ' written to Parameters becomes "X-XX".
                    Dim NewFormatCode As String = FormatCodeAfter

#Region " Change the Separator "

                    ' Replace swaps every occurrence of the old separator, not only the first.
                    If SeparatorAfter <> SeparatorBefore Then
                        ' If the separator changed, change everywhere
                        NewFormatCode = Replace(NewFormatCode, SeparatorBefore, SeparatorAfter)
                    End If

#End Region

#Region " Update the Format Code Building Contract in the Parameters Table "

                    ' The parameter row is addressed by its fixed Id, and the value passes through
                    ' SQL.GetStringForDB before it is joined into the statement text.
                    Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                        "UPDATE [Parameters] SET [Value]=" &
                        SQL.GetStringForDB(NewFormatCode) &
                        " WHERE [Id]='FormatCodeBuildingContract';", mCon)

                        ' Zero affected rows means no parameter row carries this Id; the exception
                        ' reaches the Catch below and is rethrown there because e.Cancel is still
                        ' False.
                        If DBCmd.ExecuteNonQuery = 0 Then
                            Throw New ExceptionTranslated(Message.Error_BadUpdateQueryMade)
                        End If

                    End Using

#End Region

#Region " Update the Separator Formatting Code Building Contract in the Parameters Table "

                    Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                        "UPDATE [Parameters] SET [Value]=" &
                        SQL.GetStringForDB(SeparatorAfter) &
                        " WHERE [Id]='DelimitationCodeBuildingContract';", mCon)

                        ' The separator row is only written after the format row was found and
                        ' updated.
                        If DBCmd.ExecuteNonQuery = 0 Then
                            Throw New ExceptionTranslated(Message.Error_NoParameterSeparatorFound)
                        End If

                    End Using

#End Region

                    ' From here on the shared field holds the stored format with the new separator
                    ' rather than the requested one.
                    FormatCodeAfter = NewFormatCode

                    ' An empty format leaves the existing codes as they are; only the Parameters
                    ' rows change.
                    If NewFormatCode.Length > 0 Then

#Region " Recreate the list with the New CodeI "

                        ' Filled by CreateListFormatedCode as two arrays indexed alike: element i
                        ' of the first is a code as it exists now and element i of the second is
                        ' what it becomes, so the loop needs both to have the same length.
                        Dim ListFormatedCodeBefore(), ListFormatedCodeAfter() As String

                        ' Make the list of all the codes
                        CreateListFormatedCode(Worker, e, ListFormatedCodeBefore, ListFormatedCodeAfter, "BuildingContract", "Code")
                        ' The list builder receives the worker and e so it can set e.Cancel
                        ' itself; throwing here sends control to the Catch, which sees e.Cancel
                        ' and exits without an error.
                        If e.Cancel Then
                            Throw New ExceptionTranslated(Message.Err_Canceling)
                        End If

#End Region

#Region " Create the SQL Update Statements "

                        ' Renames one code at a time, the main table first and then the table that
                        ' references it.
                        For i As Integer = 0 To ListFormatedCodeBefore.Length() - 1

                            ' Codes whose formatted form is unchanged produce no statements but
                            ' still count toward progress.
                            If ListFormatedCodeBefore(i) <> ListFormatedCodeAfter(i) Then ' We leave all not updated

                                ' Allow cancel update
                                If Worker.CancellationPending Then
                                    ' Set before throwing so the Catch recognises this as a
                                    ' cancellation rather than a failure.
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.Err_Canceling)
                                End If

#Region " Change the code in DB "

                                ' Matching is by the exact old code, so the update has to hit at
                                ' least one row for the rename to count.
                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [BuildingContract] SET [Code]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [Code]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' No row with the old code means the rename did not apply;
                                    ' this plain Exception is rethrown by the Catch and ends the
                                    ' run with the remaining codes unprocessed.
                                    If DBCmd.ExecuteNonQuery() = 0 Then
                                        Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If

                                End Using

#End Region

#Region " Change all to linked tables "

                                ' Estimated specifications that point to the contract through
                                ' BuildingContract_CodeAffected are moved to the new code so the
                                ' link is kept.
                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [EstimatedSpecifications] SET [BuildingContract_CodeAffected]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [BuildingContract_CodeAffected]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' The row count is not checked because a contract need not be
                                    ' referenced by any estimated specification.
                                    DBCmd.ExecuteNonQuery()

                                End Using

#End Region

                            End If

                            ' Skipped for a single code, where the divisor Length - 1 would be
                            ' zero; the final ReportProgress(100) covers that case.
                            If ListFormatedCodeBefore.Length > 1 Then
                                ' The / operator yields a Double that becomes the Integer
                                ' percentage; with 5 codes, i = 2 gives 2 / 4 * 100 = 50 and the
                                ' last index gives 100.
                                Worker.ReportProgress((i / (ListFormatedCodeBefore.Length - 1)) * 100)
                            End If

                        Next

#End Region

                    End If

                End If

#End Region

                ' Reached on every path that does not throw, including when nothing changed.
                Worker.ReportProgress(100)

            Catch ex As Exception
                ' A cancellation raised inside the Try leaves with e.Cancel True, so the
                ' completion handler sees Cancelled rather than an error.
                If e.Cancel Then Exit Sub
                ' Any other failure is rethrown; the BackgroundWorker hands it to
                ' RunWorkerCompleted as the Error of its event arguments.
                Throw
            End Try

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Same flow for technical specifications; renamed codes are also carried into
    ''' EstimatedSpecification_TechnicalSpecifications_Links.
    ''' </summary>
    Private Class UpdateTechnicalSpecifications
        Inherits UpdateTable

#Region " Constructor and Destructor "

        ''' <summary>
        ''' Connexion is passed ByRef but only forwarded to the base constructor, together with both
        ''' separators, both format codes and the AutoResizeFormatCode flag.
        ''' </summary>
        Public Sub New(ByRef Connexion As DbConnection,
                       ByVal SeparatorBefore As String,
                       ByVal SeparatorAfter As String,
                       ByVal FormatCodeBefore As String,
                       ByVal FormatCodeAfter As String,
                       ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)

            ' Created after the base constructor; assigning the WithEvents field attaches
            ' Work_DoWork to the new worker's DoWork event.
            Worker = New BackgroundWorker()

        End Sub

        ''' <summary>
        ''' Stops and releases the worker before the base class runs its own cleanup.
        ''' </summary>
        Public Overrides Sub Dispose()

            If Worker IsNot Nothing Then
                ' CancelAsync only raises CancellationPending; DoWork stops at its next check, so
                ' Dispose does not wait for the work to end.
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose()
                ' Clearing the WithEvents field detaches the Handles methods, and the Nothing
                ' check makes a second Dispose call skip this block.
                Worker = Nothing
            End If

            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' Declared WithEvents so the Handles clause on Work_DoWork binds to whichever worker is
        ''' assigned.
        ''' </summary>
        Public WithEvents Worker As BackgroundWorker

#End Region

#Region " Methods "

        ''' <summary>
        ''' Same steps as the building contract worker, applied to the
        ''' FormatCodeTechnicalSpecification and DelimitationCodeTechnicalSpecification parameters
        ''' and the TechnicalSpecifications table.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork

#Region " Allow cancelling before starting "

            If Worker.CancellationPending Then
                ' Cancel Pending
                e.Cancel = True
                ' Leaving here with e.Cancel set makes the completion handler report Cancelled
                ' with no Error.
                Exit Sub
            End If

#End Region

            Try

#Region " Update the Format Code Technical Specifications "

                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then

                    Dim NewFormatCode As String = FormatCodeAfter

#Region " Change the Separator "

                    If SeparatorAfter <> SeparatorBefore Then 'If the separator changed, change everywhere
                        NewFormatCode = Replace(NewFormatCode, SeparatorBefore, SeparatorAfter)
                    End If

#End Region

#Region " Update the Format Code Technical Specifications in the Parameters Table "

                    Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                        "UPDATE [Parameters] SET [Value]=" &
                        SQL.GetStringForDB(NewFormatCode) &
                        " WHERE [Id]='FormatCodeTechnicalSpecification';", mCon)

                        ' A missing FormatCodeTechnicalSpecification row stops the run before the
                        ' separator row is touched.
                        If DBCmd.ExecuteNonQuery = 0 Then
                            Throw New ExceptionTranslated(Message.Error_BadUpdateQueryMade)
                        End If

                    End Using

#End Region

#Region " Update the Separator Formatting Code Technical Specification in the Parameters Table "

                    Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                        "UPDATE [Parameters] SET [Value]=" &
                        SQL.GetStringForDB(SeparatorAfter) &
                        " WHERE [Id]='DelimitationCodeTechnicalSpecification';", mCon)

                        If DBCmd.ExecuteNonQuery = 0 Then
                            Throw New ExceptionTranslated(Message.Error_NoParameterSeparatorFound)
                        End If

                    End Using

#End Region

                    ' Keeps the shared state in line with what was just stored in Parameters.
                    FormatCodeAfter = NewFormatCode

                    If NewFormatCode.Length > 0 Then

#Region " Recreate the list with the New CodeI "

                        Dim ListFormatedCodeBefore(), ListFormatedCodeAfter() As String

                        ' Make the list of all the codes
                        CreateListFormatedCode(Worker, e, ListFormatedCodeBefore, ListFormatedCodeAfter, "TechnicalSpecifications", "Code")
                        ' Set by the list builder when it saw a cancellation; the throw only
                        ' routes control to the quiet exit in the Catch.
                        If e.Cancel Then
                            Throw New ExceptionTranslated(Message.Err_Canceling)
                        End If

#End Region

#Region " Create the SQL Update Statements "

                        For i As Integer = 0 To ListFormatedCodeBefore.Length() - 1

                            If ListFormatedCodeBefore(i) <> ListFormatedCodeAfter(i) Then ' We leave all not updated

                                ' Allow cancel update
                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ExceptionTranslated(Message.Err_Canceling)
                                End If

#Region " Change the code in DB "

                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [TechnicalSpecifications] SET [Code]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [Code]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' Fails the whole run if the old code no longer matches any
                                    ' row.
                                    If DBCmd.ExecuteNonQuery() = 0 Then
                                        Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If

                                End Using

#End Region

#Region " Change all to linked tables "

                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [EstimatedSpecification_TechnicalSpecifications_Links] SET [CodeTechnicalSpecification]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [CodeTechnicalSpecification]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' Link rows are optional, so zero updated rows is accepted
                                    ' here.
                                    DBCmd.ExecuteNonQuery()

                                End Using

#End Region

                            End If

                            ' Same guard against a zero divisor when only one code exists.
                            If ListFormatedCodeBefore.Length > 1 Then
                                Worker.ReportProgress((i / (ListFormatedCodeBefore.Length - 1)) * 100)
                            End If

                        Next

#End Region

                    End If

                End If

#End Region

                Worker.ReportProgress(100)

            Catch ex As Exception
                If e.Cancel Then Exit Sub
                Throw
            End Try

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Contractors follow the same flow, but each renamed code is also carried into three
    ''' referencing tables: estimated specification links, article links and batch allocations.
    ''' </summary>
    Private Class UpdateContractors
        Inherits UpdateTable

#Region " Constructor and Destructor "

        Public Sub New(ByRef Connexion As DbConnection,
                       ByVal SeparatorBefore As String,
                       ByVal SeparatorAfter As String,
                       ByVal FormatCodeBefore As String,
                       ByVal FormatCodeAfter As String,
                       ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)

            Worker = New BackgroundWorker()

        End Sub

        Public Overrides Sub Dispose()

            If Worker IsNot Nothing Then
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose()
                Worker = Nothing
            End If

            MyBase.Dispose()
        End Sub

        Public WithEvents Worker As BackgroundWorker

#End Region

#Region " Methods "

        ''' <summary>
        ''' Uses the FormatCodeContractor and DelimitationCodeContractor parameters and the
        ''' Contractors table; all three link tables are updated inside the same iteration as the
        ''' main rename.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork

#Region " Allow cancelling before starting "

            If Worker.CancellationPending Then
                ' Cancel Pending
                e.Cancel = True
                Exit Sub
            End If

#End Region

            Try

#Region " Update the Format Code "

                ' No change in either the format or the separator means no database access at all.
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then

                    Dim NewFormatCode As String = FormatCodeAfter

#Region " Change the Separator "

                    If SeparatorAfter <> SeparatorBefore Then 'If the separator changed, change everywhere
                        NewFormatCode = Replace(NewFormatCode, SeparatorBefore, SeparatorAfter)
                    End If

#End Region

#Region " Update the Format Code in the Parameters Table "

                    Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                        "UPDATE [Parameters] SET [Value]=" &
                        SQL.GetStringForDB(NewFormatCode) &
                        " WHERE [Id]='FormatCodeContractor';", mCon)

                        If DBCmd.ExecuteNonQuery = 0 Then
                            Throw New ExceptionTranslated(Message.Error_BadUpdateQueryMade)
                        End If

                    End Using

#End Region

#Region " Update the Separator Formatting Code in the Parameters Table "

                    Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                        "UPDATE [Parameters] SET [Value]=" &
                        SQL.GetStringForDB(SeparatorAfter) &
                        " WHERE [Id]='DelimitationCodeContractor';", mCon)

                        If DBCmd.ExecuteNonQuery = 0 Then
                            Throw New ExceptionTranslated(Message.Error_NoParameterSeparatorFound)
                        End If

                    End Using

#End Region

                    FormatCodeAfter = NewFormatCode

                    ' With an empty format the contractor codes and their links stay untouched.
                    If NewFormatCode.Length > 0 Then

#Region " Recreate the list with the New Code "

                        Dim ListFormatedCodeBefore(), ListFormatedCodeAfter() As String

                        ' Make the list of all the codes
                        CreateListFormatedCode(Worker, e, ListFormatedCodeBefore, ListFormatedCodeAfter, "Contractors", "Code")
                        ' Checked right after the list is built, before any contractor row is
                        ' renamed.
                        If e.Cancel Then
                            Throw New ExceptionTranslated(Message.Err_Canceling)
                        End If

#End Region

#Region " Create the SQL Update Statements "

                        For i As Integer = 0 To ListFormatedCodeBefore.Length() - 1

                            If ListFormatedCodeBefore(i) <> ListFormatedCodeAfter(i) Then ' We leave all not updated

                                ' Allow cancel update
                                If Worker.CancellationPending Then
                                    e.Cancel = True
                                    ' Cancellation is only checked before a code is renamed, so a
                                    ' code is never left half moved between the main table and its
                                    ' links.
                                    Throw New ExceptionTranslated(Message.Err_Canceling)
                                End If

#Region " Change the code in DB "

                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [Contractors] SET [Code]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [Code]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' The main row must exist; otherwise the links below would be
                                    ' moved to a code that no contractor carries.
                                    If DBCmd.ExecuteNonQuery() = 0 Then
                                        Throw New Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If

                                End Using

#End Region

#Region " Change all to linked tables "

                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [EstimatedSpecification_Contractors_Links] SET [CodeContractor]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [CodeContractor]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' A contractor need not appear in any estimated specification,
                                    ' so the count is ignored.
                                    DBCmd.ExecuteNonQuery()

                                End Using

#End Region

#Region " Change all to linked tables "

                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [Article_Contractors_Links] SET [CodeContractor]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [CodeContractor]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' Article links are updated whether or not any exist for this
                                    ' code.
                                    DBCmd.ExecuteNonQuery()

                                End Using

#End Region

#Region " Change all to linked tables "

                                Using DBCmd As DbCommand = Plugin_DB.GetCommand(
                                        "UPDATE [BatchAllocation] SET [CodeContractor]=" &
                                        SQL.GetStringForDB(ListFormatedCodeAfter(i)) &
                                        " WHERE [CodeContractor]=" &
                                        SQL.GetStringForDB(ListFormatedCodeBefore(i)) &
                                        ";", mCon)

                                    ' Batch allocations that name the contractor follow the new
                                    ' code; zero rows is allowed.
                                    DBCmd.ExecuteNonQuery()

                                End Using

#End Region

                            End If

                            If ListFormatedCodeBefore.Length > 1 Then
                                ' For 3 codes, i = 0, 1, 2 report 0, 50 and 100 percent.
                                Worker.ReportProgress((i / (ListFormatedCodeBefore.Length - 1)) * 100)
                            End If

                        Next

#End Region

                    End If

                End If

#End Region

                ' Final report so the progress reaches 100 even when no codes changed or only one
                ' existed.
                Worker.ReportProgress(100)

            Catch ex As Exception
                ' A cancelled run exits without raising, while every other exception propagates to
                ' RunWorkerCompleted.
                If e.Cancel Then Exit Sub
                Throw
            End Try

        End Sub

#End Region

    End Class

    ''' <summary>Parameters's class allowing to update a parameter's table</summary>
    Partial Private Class UpdateQuantities
        Inherits UpdateTable

#Region " Constructor and Destructor "

        ''' <summary>
        ''' Passes all arguments unchanged to UpdateTable and then creates the worker for this
        ''' table.
        ''' </summary>
        Public Sub New(ByRef Connexion As DbConnection,
                       ByVal SeparatorBefore As String,
                       ByVal SeparatorAfter As String,
                       ByVal FormatCodeBefore As String,
                       ByVal FormatCodeAfter As String,
                       ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Connexion, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)

            ' Assigning the WithEvents field attaches any Handles Worker methods of this class to
            ' the new worker.
            Worker = New BackgroundWorker()

        End Sub

        ''' <summary>
        ''' Same release order as the other workers: cancel if busy, dispose, clear the field, then
        ''' base cleanup.
        ''' </summary>
        Public Overrides Sub Dispose()

            If Worker IsNot Nothing Then
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose()
                Worker = Nothing
            End If

            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' WithEvents lets Handles clauses on this class bind to the worker created in the
        ''' constructor.
        ''' </summary>
        Public WithEvents Worker As BackgroundWorker

#End Region

    End Class

#End Region

End Class
