' Base class for one database schema conversion step that takes a data file from FromVersion to
' ToVersion. Start shows a progress dialog holding a BackgroundWorker whose DoWork handler is the
' derived class's DoWork. That handler uses the protected table, column and row helpers on the
' shared Connexion field, and reports to the dialog through SetProgress and SetTitle. After a
' successful run, Start stamps the [Version] table with ToVersion and hands FileName and Connexion
' back to the caller. Because Connexion is held as Object, GetCommand and AddParameter calls are
' resolved at run time to the OleDb, ODBC or SqlClient overload that matches the actual object.
Imports System.Data.Common

<System.Runtime.InteropServices.ComVisible(False), CLSCompliant(False)> _
Public MustInherit Class Conversion
    Implements ObvaNex.Library.IConversionLibrary, System.IDisposable

    Protected Plugin As DefinePluginProject = Nothing
    ''' <summary>
    ''' Typed as Object so that GetCommand, AddParameter and ParameterSQL calls made with it are
    ''' late bound and pick the provider overload from the runtime connection type. A connection of
    ''' any other type fails at that call.
    ''' </summary>
    Protected Connexion As Object = Nothing
    ''' <summary>
    ''' Set by Start before the dialog is shown and copied back into the caller's ByRef argument at
    ''' the end, so DoWork may replace it.
    ''' </summary>
    Protected FileName As String = ""
    Public MustOverride ReadOnly Property FromVersion() As Integer Implements ObvaNex.Library.IConversionLibrary.FromVersion
    Public MustOverride ReadOnly Property ToVersion() As Integer Implements ObvaNex.Library.IConversionLibrary.ToVersion
    ''' <summary>
    ''' Does the actual conversion. Start attaches it to MyWork.DoWork, so it runs on the worker's
    ''' thread while the progress dialog is open, reading Connexion and FileName.
    ''' </summary>
    Protected MustOverride Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

    ''' <summary>
    ''' Nothing before Start and set back to Nothing when Start finishes, so SetTitle only works
    ''' while Start is running.
    ''' </summary>
    Private MyProgress As ObvaNex.Library.Progress
    ''' <summary>
    ''' A new worker is created in each Start call. SetProgress reports through it, so it belongs
    ''' inside DoWork.
    ''' </summary>
    Private WithEvents MyWork As System.ComponentModel.BackgroundWorker

#Region "Destructeur..."

    ''' <summary>
    ''' Clears the references, disposes any dialog still held, and asks a running worker to cancel
    ''' before disposing it.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        Me.Plugin = Nothing
        Me.Connexion = Nothing

        If MyProgress IsNot Nothing Then

            MyProgress.Dispose()
            MyProgress = Nothing

        End If

        If Me.MyWork IsNot Nothing Then

            ' CancelAsync only raises a request flag; DoWork has to check for it for the work to
            ' actually stop.
            If Me.MyWork.IsBusy Then

                Me.MyWork.CancelAsync()

            End If

            Me.MyWork.Dispose()
            Me.MyWork = Nothing

        End If

        System.GC.SuppressFinalize(Me)

    End Sub

#End Region

    ''' <summary>
    ''' All three arguments are ByRef. Plugin is only read, while FileName and Connexion receive the
    ''' field values at the end, so whatever DoWork assigns to them reaches the caller.
    ''' </summary>
    Public Sub Start(ByRef Plugin As ObvaNex.Library.IDefinePlugin, ByRef Connexion As System.Data.Common.DbConnection, ByRef FileName As String) Implements ObvaNex.Library.IConversionLibrary.Start

        Me.Plugin = Plugin
        ' The dialog title is the translated UpdateStart message filled with the source and target
        ' version numbers.
        Me.MyProgress = New ObvaNex.Library.Progress(Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.UpdateStart, ObvaNex.Library.RoutinesValidations.GetObjectToString(Me.FromVersion), ObvaNex.Library.RoutinesValidations.GetObjectToString(Me.ToVersion)), False, True, False, True)
        Me.MyWork = New System.ComponentModel.BackgroundWorker
        MyProgress.Add(MyWork, "")
        ' The handler is wired to the same worker that was handed to the dialog through Add, and
        ' it is removed again on both the failure path and the normal path below.
        AddHandler MyWork.DoWork, AddressOf DoWork

        Try

            ' Assigned before ShowDialog so that DoWork already sees them when the dialog runs.
            Me.Connexion = Connexion
            Me.FileName = FileName

            ' Three outcomes end in an exception: the dialog not closing with OK, an error stored
            ' in Response, or a cancelled Response. The error is checked before the cancel flag,
            ' so a real error is not reported as a cancellation.
            If MyProgress.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Throw New System.Exception("Canceled by user")
            Else
                If MyProgress.Response IsNot Nothing AndAlso MyProgress.Response.Error IsNot Nothing Then
                    Throw MyProgress.Response.Error
                End If
                If MyProgress.Response IsNot Nothing AndAlso MyProgress.Response.Cancelled Then
                    Throw New System.Exception("Canceled by user")
                End If
            End If

        Catch ex As System.Exception

            ' On any of those failures the worker is released and the exception rethrown before
            ' the version update, so the [Version] row keeps FromVersion.
            RemoveHandler MyWork.DoWork, AddressOf DoWork
            MyWork.Dispose()
            MyProgress = Nothing

            Throw ex

        End Try

        Try

            ' Only OleDb and SqlClient connections also get a [Date] assignment built by
            ' GetDateForDB. On ODBC, Req stays empty and only [Number] changes.
            Dim Req As String = ""
            If TypeOf Me.Connexion Is System.Data.OleDb.OleDbConnection Then
                Req = ", [Date]=" & ObvaNex.Library.SQL.GetDateForDB("", ObvaNex.Library.TypeQuerySQL.AccessOleDb, True)
            ElseIf TypeOf Me.Connexion Is System.Data.SqlClient.SqlConnection Then
                Req = ", [Date]=" & ObvaNex.Library.SQL.GetDateForDB("", ObvaNex.Library.TypeQuerySQL.SqlServerOleDb, True)
            End If
            ' Example: FromVersion 3 and ToVersion 4 give UPDATE [Version] SET [Number]=<Number
            ' placeholder> ... WHERE [Number]=3, with 4 bound to the placeholder. The row only
            ' moves if it still holds the source version.
            Using Command As System.Data.Common.DbCommand = Me.GetCommand("UPDATE [Version] SET [Number]=" & ObvaNex.Library.Plugin_DB.ParameterSQL(Me.Connexion, "Number") & Req & " WHERE [Number]=" & Me.FromVersion, Me.Connexion)
                ' CObj makes the call late bound, so the AddParameter overload is chosen from the
                ' command's runtime type.
                Me.AddParameter(CObj(Command), "Number", Me.ToVersion)
                Command.ExecuteNonQuery()
            End Using

        Catch ex As System.Exception

        End Try

        RemoveHandler MyWork.DoWork, AddressOf DoWork
        MyWork.Dispose()
        MyProgress = Nothing

        ' Writes the possibly replaced values back through the ByRef parameters.
        FileName = Me.FileName
        Connexion = Me.Connexion

    End Sub

    ''' <summary>
    ''' Meant to be called from DoWork. It forwards the value to the dialog through the worker's
    ''' ReportProgress.
    ''' </summary>
    Protected Sub SetProgress(ByVal Progess As Byte)

        MyWork.ReportProgress(Progess)

    End Sub

    Protected Sub SetTitle(ByVal Title As String)

        Me.MyProgress.Title = Title

    End Sub

    ''' <summary>
    ''' Creates a one-column table unless it already exists. The probe query runs only to see
    ''' whether it fails, and any failure, not just a missing table, leads to the CREATE attempt,
    ''' whose own error propagates. Example: ("Clients","Id","INTEGER") gives CREATE TABLE [Clients]
    ''' ([Id] INTEGER Unique NOT NULL PRIMARY KEY); with Unique set to False the column is only NOT
    ''' NULL.
    ''' </summary>
    Protected Friend Sub TableCreate(ByVal Table As String, ByVal ColmumnIndexed As String, ByVal Type As String, Optional ByVal Unique As Boolean = True)

        Try

            Using cmdtest As System.Data.Common.DbCommand = Me.GetCommand("SELECT TOP 1 * FROM [" & Table & "];", Me.Connexion)
                cmdtest.ExecuteNonQuery()
            End Using

        Catch ex As System.Exception

            Using Command As System.Data.Common.DbCommand = Me.GetCommand("CREATE TABLE [" & Table & "] ([" & ColmumnIndexed & "] " & Type & IIf(Unique, " Unique NOT NULL PRIMARY KEY", " NOT NULL") & ")", Me.Connexion)
                Command.ExecuteNonQuery()
            End Using

        End Try

    End Sub

    ''' <summary>
    ''' Adds the column only if it is missing, so repeating the call is harmless, then checks that
    ''' it now exists. Presence is tested through the field names of a SELECT TOP 1 reader, which
    ''' are available even when the table has no rows.
    ''' </summary>
    Protected Friend Sub ColumnCreate(ByVal Table As String, ByVal Column As String, ByVal Type As String, Optional ByVal IsUnique As Boolean = False, Optional ByVal IsNotNull As Boolean = False, Optional ByVal DefaultValue As Object = Nothing)

        Using CmdVeriif As System.Data.Common.DbCommand = Me.GetCommand("SELECT TOP 1 * FROM [" & Table & "];", Me.Connexion)
            Using reader As System.Data.Common.DbDataReader = CmdVeriif.ExecuteReader
                Dim i As Integer
                For i = 0 To reader.FieldCount - 1
                    If reader.GetName(i) = Column Then
                        reader.Close()
                        CmdVeriif.Dispose()
                        Exit Sub
                    End If
                Next
                reader.Close()
            End Using
        End Using

        Dim Req As String = "ALTER TABLE [" & Table & "] ADD [" & Column & "] " & Type
        ' IsUnique and DefaultValue exclude each other: a unique column never gets a DEFAULT
        ' clause, even when a default is passed. A non-empty string default is inserted exactly as
        ' written, so the caller supplies any quotes, while an empty string becomes two double
        ' quotes. Example: ("T","Qty","INTEGER",False,True,0) gives ALTER TABLE [T] ADD [Qty]
        ' INTEGER DEFAULT 0 NOT NULL.
        If IsUnique Then
            Req &= " Unique"
        ElseIf DefaultValue IsNot Nothing Then
            If DefaultValue.GetType Is GetType(String) Then
                If DefaultValue.ToString.Length = 0 Then
                    Req &= " DEFAULT """""
                Else
                    Req &= " DEFAULT " & DefaultValue
                End If
            ElseIf DefaultValue.GetType Is GetType(Boolean) Then
                Req &= " DEFAULT " & ObvaNex.Library.SQL.GetBooleanForDB(DefaultValue)
            Else
                Req &= " DEFAULT " & DefaultValue
            End If
        End If
        If IsNotNull Then
            Req &= " NOT NULL"
        End If

        Using command As System.Data.Common.DbCommand = Me.GetCommand(Req, Me.Connexion)
            command.ExecuteNonQuery()
        End Using

        ' Re-reads the schema. Reaching the Throw means ALTER TABLE ran but the column still did
        ' not appear.
        Using CmdVeriif As System.Data.Common.DbCommand = Me.GetCommand("SELECT TOP 1 * FROM [" & Table & "];", Me.Connexion)
            Using reader As System.Data.Common.DbDataReader = CmdVeriif.ExecuteReader
                For i As Integer = 0 To reader.FieldCount - 1
                    If reader.GetName(i) = Column Then
                        reader.Close()
                        CmdVeriif.Dispose()
                        Exit Sub
                    End If
                Next
                reader.Close()
            End Using
        End Using

        Throw New System.Exception("Error to create column '" & Column & "' in '" & Table & "'.")

    End Sub

    ''' <summary>
    ''' Drops the column only when present, so a missing column does nothing. Afterwards it re-reads
    ''' the schema and throws if the column is still there.
    ''' </summary>
    Protected Friend Sub ColumnRemove(ByVal Table As String, ByVal Column As String)

        Dim ToDo As Boolean = False

        Using CmdVeriif As System.Data.Common.DbCommand = Me.GetCommand("SELECT TOP 1 * FROM [" & Table & "];", Me.Connexion)
            Using reader As System.Data.Common.DbDataReader = CmdVeriif.ExecuteReader
                Dim i As Integer
                For i = 0 To reader.FieldCount - 1
                    If reader.GetName(i) = Column Then
                        ToDo = True
                        Exit For
                    End If
                Next
                reader.Close()
            End Using
        End Using

        If ToDo Then

            Using Command As System.Data.Common.DbCommand = Me.GetCommand("ALTER TABLE [" & Table & "] DROP COLUMN [" & Column & "]", Me.Connexion)
                Command.ExecuteNonQuery()
            End Using

            Using CmdVeriif As System.Data.Common.DbCommand = Me.GetCommand("SELECT TOP 1 * FROM [" & Table & "];", Me.Connexion)
                Using reader As System.Data.Common.DbDataReader = CmdVeriif.ExecuteReader
                    ToDo = False
                    For i As Integer = 0 To reader.FieldCount - 1
                        If reader.GetName(i) = Column Then
                            ToDo = True
                            Exit For
                        End If
                    Next
                    reader.Close()
                End Using
            End Using

            If ToDo Then
                Throw New System.Exception("Error to remove column '" & Column & "' in '" & Table & "'.")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies ColumnFrom into ColumnTo on every row, since there is no WHERE clause. Nothing
    ''' happens when ColumnFrom is absent, and ColumnTo must already exist or the UPDATE fails.
    ''' </summary>
    Protected Friend Sub ColumnCopy(ByVal Table As String, ByVal ColumnFrom As String, ByVal ColumnTo As String)

        Dim ToDo As Boolean = False

        Using CmdVeriif As System.Data.Common.DbCommand = Me.GetCommand("SELECT TOP 1 * FROM [" & Table & "];", Me.Connexion)
            Using reader As System.Data.Common.DbDataReader = CmdVeriif.ExecuteReader
                Dim i As Integer
                For i = 0 To reader.FieldCount - 1
                    If reader.GetName(i) = ColumnFrom Then
                        ToDo = True
                        Exit For
                    End If
                Next
                reader.Close()
            End Using
        End Using

        If ToDo Then
            Using Command As System.Data.Common.DbCommand = Me.GetCommand("UPDATE [" & Table & "] SET [" & ColumnTo & "] = [" & ColumnFrom & "]", Me.Connexion)
                Command.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Emulates a rename in three steps. The order matters: the target must exist before the copy,
    ''' and the source must still exist during it. If ColumnFrom is missing, the result is just a
    ''' new column with no copied data, because copy and remove both skip. The new column takes its
    ''' type and options from the arguments, not from the old column.
    ''' </summary>
    Protected Friend Sub ColumnReName(ByVal Table As String, ByVal ColumnFrom As String, ByVal ColumnTo As String, ByVal Type As String, Optional ByVal IsUnique As Boolean = False, Optional ByVal IsNotNull As Boolean = False, Optional ByVal DefaultValue As Object = Nothing)

        Me.ColumnCreate(Table, ColumnTo, Type, IsUnique, IsNotNull, DefaultValue)
        Me.ColumnCopy(Table, ColumnFrom, ColumnTo)
        Me.ColumnRemove(Table, ColumnFrom)

    End Sub

    Protected Friend Sub ColumnSetValue(ByVal Table As String, ByVal Column As String, ByVal Value As Object)

        ' Sets Column to Value on every row of the table. The value is bound as a parameter named
        ' after the column rather than written into the SQL text.
        Dim cmd As Object = Me.GetCommand("UPDATE [" & Table & "] SET [" & Column & "] = " & ObvaNex.Library.Plugin_DB.ParameterSQL(Me.Connexion, Column), Me.Connexion)
        Try
            Me.AddParameter(cmd, Column, Value)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the default literal with the same rules as ColumnCreate. Nothing is rejected up front
    ''' with a translated ErrorValue exception that names DefaultValue.
    ''' </summary>
    Protected Friend Sub ColumnSetDefault(ByVal Table As String, ByVal Column As String, ByVal DefaultValue As Object)

        If DefaultValue Is Nothing Then
            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.ErrorValue, "DefaultValue")
        End If

        Dim Req As String = "ALTER TABLE [" & Table & "] ALTER COLUMN [" & Column & "] SET DEFAULT "
        If DefaultValue.GetType Is GetType(String) Then
            If DefaultValue.ToString.Length = 0 Then
                Req &= """"""
            Else
                Req &= DefaultValue
            End If
        ElseIf DefaultValue.GetType Is GetType(Boolean) Then
            Req &= ObvaNex.Library.SQL.GetBooleanForDB(DefaultValue)
        Else
            Req &= DefaultValue
        End If

        Dim cmd As Object = Me.GetCommand(Req, Me.Connexion)
        Try
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    Protected Friend Sub ColumnRemoveDefault(ByVal Table As String, ByVal Column As String)

        ' The command is late bound through the Object-typed cmd, so it is created for whichever
        ' provider Connexion is.
        Dim cmd As Object = Me.GetCommand("ALTER TABLE [" & Table & "] ALTER COLUMN [" & Column & "] DROP DEFAULT", Me.Connexion)
        Try
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a row holding only Value in Column, so every other column must accept null or have a
    ''' default. It returns the INSERT's affected-row count, or 1 when the value already exists.
    ''' Example: inserting "A" into an empty table runs the INSERT and returns 1; a second call
    ''' finds COUNT 1 and returns 1 without inserting.
    ''' </summary>
    Protected Friend Function RowInsert(ByVal Table As String, ByVal Column As String, ByVal Value As Object) As Integer

        Dim n As Integer = 0

        Dim cmd As Object = Me.GetCommand("SELECT COUNT([" & Column & "]) FROM [" & Table & "] WHERE [" & Column & "]=" & ObvaNex.Library.Plugin_DB.ParameterSQL(Me.Connexion, Column) & " ;", Me.Connexion)
        Try
            Me.AddParameter(cmd, Column, Value)
            If cmd.ExecuteScalar = 0 Then
                Dim cmd2 As Object = Me.GetCommand("INSERT INTO [" & Table & "] ([" & Column & "]) VALUES (" & ObvaNex.Library.Plugin_DB.ParameterSQL(Me.Connexion, Column) & ");", Me.Connexion)
                Try
                    ' A fresh parameter is created for cmd2, because a parameter object can belong
                    ' to only one command's collection.
                    Me.AddParameter(cmd2, Column, Value)
                    n = cmd2.ExecuteNonQuery
                Finally
                    If cmd2 IsNot Nothing Then
                        cmd2.Dispose()
                    End If
                End Try
            Else
                n = 1
            End If
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return n

    End Function

    ''' <summary>
    ''' Columns and Values must be non-empty and of equal length. For example, {"A","B"} gives
    ''' INSERT INTO [T] ([A], [B]) VALUES (?, ?) (VALUES (@A, @B) on SqlClient), and values are
    ''' bound in array order.
    ''' </summary>
    Protected Friend Function RowInsert(ByVal Table As String, ByVal Columns As String(), ByVal Values As Object()) As Integer

        If Columns Is Nothing OrElse Columns.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.ErrorValue, "Columns")
        If Values Is Nothing OrElse Values.Length = 0 OrElse Columns.Length <> Values.Length Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.ErrorValue, "Values")

        ' Unlike the single-column overload, no duplicate check is made: the row is always
        ' inserted and the affected count returned.
        Dim n As Integer = 0
        Dim Col As String = ""
        Dim Val As String = ""

        For i As Integer = 0 To Columns.Length - 1
            Col &= ", [" & Columns(i) & "]"
            Val &= ", " & ObvaNex.Library.Plugin_DB.ParameterSQL(Me.Connexion, Columns(i))
        Next

        ' Each loop pass prepended ", ", so dropping the first two characters removes the leading
        ' separator; ", [A], [B]" becomes "[A], [B]".
        Col = Col.Substring(2)
        Val = Val.Substring(2)

        Dim cmd As Object = Me.GetCommand("INSERT INTO [" & Table & "] (" & Col & ") VALUES (" & Val & ")", Me.Connexion)
        Try

            ' Parameters are added in column order. That order has to match the placeholders for
            ' OleDb and ODBC, which bind by position.
            For i As Integer = 0 To Columns.Length - 1
                Me.AddParameter(cmd, Columns(i), Values(i))
            Next

            n = cmd.ExecuteNonQuery

        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return n

    End Function

#Region "OleDb..."

    ''' <summary>
    ''' Shared factories, one set per provider. Calls that pass the Object-typed Connexion or
    ''' command reach them by late binding, which selects the overload from the runtime type.
    ''' </summary>
    Public Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As System.Data.OleDb.OleDbConnection) As System.Data.Common.DbDataAdapter

        Return New OleDb.OleDbDataAdapter(Requete, Connexion)

    End Function

    Public Shared Function GetAdapter(ByVal Command As System.Data.OleDb.OleDbCommand) As System.Data.Common.DbDataAdapter

        Return New OleDb.OleDbDataAdapter(Command)

    End Function

    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As System.Data.OleDb.OleDbConnection) As System.Data.Common.DbCommand

        Return New OleDb.OleDbCommand(Requete, Connexion)

    End Function

    ''' <summary>
    ''' The parameter name is the column name prefixed with "@". OleDb binds by position, so the
    ''' name does not drive matching; the order of the calls does. When Command is Nothing, the
    ''' parameter is still created and returned but attached to nothing.
    ''' </summary>
    Public Shared Function AddParameter(ByVal Command As System.Data.OleDb.OleDbCommand, ByVal NameColumn As String, ByVal Value As Object) As OleDb.OleDbParameter

        Dim p As New OleDb.OleDbParameter("@" & NameColumn, Value)

        If Command IsNot Nothing Then
            Command.Parameters.Add(p)
        End If

        Return p

    End Function

#End Region

#Region "ODBC..."

    Public Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As System.Data.Odbc.OdbcConnection) As System.Data.Common.DbDataAdapter

        Return New Odbc.OdbcDataAdapter(Requete, Connexion)

    End Function

    Public Shared Function GetAdapter(ByVal Command As System.Data.Odbc.OdbcCommand) As System.Data.Common.DbDataAdapter

        Return New Odbc.OdbcDataAdapter(Command)

    End Function

    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As System.Data.Odbc.OdbcConnection) As System.Data.Common.DbCommand

        Return New Odbc.OdbcCommand(Requete, Connexion)

    End Function

    ''' <summary>
    ''' Behaves like the OleDb overload. ODBC also binds by position, so call order matters here
    ''' too.
    ''' </summary>
    Public Shared Function AddParameter(ByVal Command As System.Data.Odbc.OdbcCommand, ByVal NameColumn As String, ByVal Value As Object) As Odbc.OdbcParameter

        Dim p As New Odbc.OdbcParameter("@" & NameColumn, Value)

        If Command IsNot Nothing Then
            Command.Parameters.Add(p)
        End If

        Return p

    End Function

#End Region

#Region "Sql Server..."

    Public Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As System.Data.SqlClient.SqlConnection) As System.Data.Common.DbDataAdapter

        Return New SqlClient.SqlDataAdapter(Requete, Connexion)

    End Function

    Public Shared Function GetAdapter(ByVal Command As System.Data.SqlClient.SqlCommand) As System.Data.Common.DbDataAdapter

        Return New SqlClient.SqlDataAdapter(Command)

    End Function

    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As System.Data.SqlClient.SqlConnection) As System.Data.Common.DbCommand

        Return New SqlClient.SqlCommand(Requete, Connexion)

    End Function

    ''' <summary>
    ''' SqlClient binds by name, so "@" plus NameColumn must equal the placeholder written into the
    ''' SQL text.
    ''' </summary>
    Public Shared Function AddParameter(ByVal Command As System.Data.SqlClient.SqlCommand, ByVal NameColumn As String, ByVal Value As Object) As SqlClient.SqlParameter

        Dim p As New SqlClient.SqlParameter("@" & NameColumn, Value)

        If Command IsNot Nothing Then
            Command.Parameters.Add(p)
        End If

        Return p

    End Function

#End Region

End Class
