' Provides the project side of the sale-estimate plugin, which owns one Jet OLE DB connection to a
' single .mdb project file for its whole life. NewProject copies the template to a temporary file,
' and Open attaches an existing file; both then go through SetConnexion. SetConnexion reopens the
' connection in the current read mode, runs the version converters step by step until the file
' matches VersionLibrary, and caches four rounding and currency values from the Parameters table.
' VerificationAndCompact compacts the file in place and reconnects through SetConnexion. Errors
' are reported through the SendError and SendErrorEx events before being rethrown, and Dispose
' deletes the file when it came from the template.
Imports System.IO
Imports ObvaNex.Library
Imports System.Data.OleDb

Public Class DefinePluginProject
    Implements ObvaNex.Library.IDefinePluginProject
    Implements IDisposable

    ''' <summary>
    ''' Shared per-assembly registry subkey; the PathInRegistry property returns it, so the
    ''' constructor reads this subkey.
    ''' </summary>
    Public Shared RegKey As String = Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name()
    Private mFileName As String = ""
    Private mConnexion As OleDbConnection
    ''' <summary>
    ''' Rounding settings cached from the Parameters rows ArroundPrice, ArroundQuantity and
    ''' ArroundRate; SetConnexion reloads them and SetParameter keeps them in step with updates.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    ''' <summary>
    ''' True for a file created by NewProject, and Dispose deletes such a file; Open sets it to
    ''' False for any other file.
    ''' </summary>
    Private mIsTemplate As Boolean = True
    ''' <summary>
    ''' Schema version that SetConnexion converts files up to; the last converter in SetConnexion
    ''' goes from 40 to 41.
    ''' </summary>
    Private Const mVersionLibrary As Integer = 41
    Private mReadOnly As Boolean = False
    ''' <summary>
    ''' Nesting depth of transactions opened through StartTransaction and not yet committed or
    ''' rolled back.
    ''' </summary>
    Private mTransactionStarted As Integer = 0

    ''' <summary>
    ''' Default template path, which the constructor can override from the registry.
    ''' </summary>
    Friend TemplateFileName As String = My.Application.Info.DirectoryPath & "\DBINI\SaleEstimate.mdb"

    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name() & "_" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    Public Event SendError(ByVal NameOfAssembly As String, ByVal Message As String) Implements IDefinePlugin.SendError
    Public Event SendErrorEx(ByVal NameOfAssembly As String, ByRef Ex As System.Exception) Implements IDefinePlugin.SendErrorEx

    Public Sub New()
        Using Key = My.Computer.Registry.CurrentUser.OpenSubKey(PathInRegistry)
            If Key IsNot Nothing Then
                ' If the subkey or the value is missing, the default DBINI template path stays in
                ' place.
                TemplateFileName = DirectCast(Key.GetValue("SaleEstimates_TemplateFileName", TemplateFileName), String)
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close errors are ignored so the connection is still disposed and cleared.
        If mConnexion IsNot Nothing Then
            Try
                mConnexion.Close()
            Catch ex As Exception
            End Try
            mConnexion.Dispose()
            mConnexion = Nothing
        End If
        Try
            ' Only a file created from the template is deleted; a file attached by Open is left on
            ' disk.
            If mIsTemplate AndAlso mFileName.Length > 0 Then File.Delete(mFileName)
        Catch ex As Exception
            SendErr(ex)
        End Try
        GC.SuppressFinalize(Me)
    End Sub
    Public ReadOnly Property PathInRegistry() As String Implements IDefinePluginProject.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property
    ''' <summary>
    ''' Index is ignored; the single connection, or Nothing before a file is attached, is returned
    ''' for every index.
    ''' </summary>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePluginProject.Connexion
        Get
            Return mConnexion
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IDefinePluginProject.Description
        Get
            Return "No description."
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IDefinePluginProject.Name
        Get
            Return "DevisCAD - Sale Estimates"
        End Get
    End Property

    Public ReadOnly Property Version() As System.Version Implements IDefinePluginProject.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    Public ReadOnly Property VersionLibrary() As Integer Implements IDefinePluginProject.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property
    Public ReadOnly Property Logo() As System.Drawing.Image Implements IDefinePluginProject.Logo
        Get
            Return My.Resources.DevisCAD2.ToBitmap
        End Get
    End Property
    Public ReadOnly Property FileName() As String Implements IDefinePluginProject.FileName
        Get
            Return mFileName
        End Get
    End Property
    Friend Sub SetFileName(ByVal FileName As String)
        mFileName = FileName
    End Sub
    Public ReadOnly Property [ReadOnly]() As Boolean Implements IDefinePluginProject.[ReadOnly]
        Get
            Return mReadOnly
        End Get
    End Property
    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePluginProject.SetReadOnly
        mReadOnly = value
        ' When a file is already attached, the connection is reopened so the new mode applies at
        ' once; otherwise the mode takes effect on the next NewProject or Open.
        If mFileName.Length > 0 Then SetConnexion(mFileName)
    End Sub
    Public ReadOnly Property MultiThread() As Boolean Implements IDefinePluginProject.MultiThread
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property ArroundPrice() As Integer Implements IDefinePluginProject.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property
    Public ReadOnly Property ArroundQuantity() As Integer Implements IDefinePluginProject.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property
    Public ReadOnly Property ArroundRate() As Integer Implements IDefinePluginProject.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property
    Public ReadOnly Property SymbolePrice() As String Implements IDefinePluginProject.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property
    Public ReadOnly Property IsTemplate() As Boolean Implements IDefinePluginProject.IsTemplate
        Get
            Return mIsTemplate
        End Get
    End Property
    Public Sub NewProject(ByVal TemporaryFileName As String) Implements IDefinePluginProject.NewProject
        ' Every check runs before File.Copy, so a rejected call creates no file.
        If TemporaryFileName.Length = 0 Then Throw New Exception("The temporary file name is empty.")
        If TemplateFileName = TemporaryFileName Then Throw New Exception("You cannot use the template for the temporary file :" + TemplateFileName)
        If File.Exists(TemporaryFileName) Then Throw New Exception("The temporary file is already exist :" + TemporaryFileName)
        If TemplateFileName.Length = 0 OrElse Not File.Exists(TemplateFileName) Then Throw New Exception("The template is not found: " & TemplateFileName)
        ' One instance serves one project, and a file name already set blocks any second project.
        If mFileName.Length > 0 Then Throw New Exception("You cannot reuse this plugin for another project.")

        mIsTemplate = True
        File.Copy(TemplateFileName, TemporaryFileName, True)
        SetConnexion(TemporaryFileName)
        ' The file name is recorded only after SetConnexion succeeds.
        mFileName = TemporaryFileName
    End Sub
    Public Sub Open(ByVal FileName As String) Implements IDefinePluginProject.Open
        If FileName.Length = 0 Then Throw New Exception("The project file name is empty.")
        If Not File.Exists(FileName) Then Throw New Exception("The project file don't exist :" & FileName)
        If TemplateFileName = FileName Then Throw New Exception("You cannot open the template. Create new project and save it in the template.")
        ' The same file is opened again after a compaction (PluginDefine.VerificationAndCompact).
        If mFileName.Length > 0 AndAlso FileName <> mFileName Then Throw New Exception("You cannot reuse this plugin for another project.")
        ' Reopening the same file keeps the current template flag, so a temporary file from
        ' NewProject is still deleted on Dispose.
        If FileName <> mFileName Then mIsTemplate = False
        SetConnexion(FileName)
        mFileName = FileName
    End Sub
    Friend Sub SetConnexion(ByVal FileName As String)
        Try
            ' Any previous connection is closed and disposed first, because both SetReadOnly and
            ' VerificationAndCompact call this on an attached file.
            If mConnexion IsNot Nothing Then
                Try
                    mConnexion.Close()
                Catch ex As Exception
                End Try
                mConnexion.Dispose()
                mConnexion = Nothing
            End If

            If mReadOnly Then
                ' Mode=Read opens the file read-only when SetReadOnly(True) was called; the
                ' transaction methods are then no-ops.
                mConnexion = New OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source='" & FileName & "';Mode=Read;")
            Else
                mConnexion = New OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source='" & FileName & "';")
            End If
            mConnexion.Open()

            'Conversion des versions
            Using Cmd As New OleDbCommand("SELECT TOP 1 [Number] FROM [Version] ORDER BY [Number] DESC", mConnexion)
                ' Takes the highest Number in the Version table, converted implicitly to Integer.
                Dim Version As Integer = Cmd.ExecuteScalar
                If Version <> VersionLibrary Then
                    Try
                        Dim Conversion As Library.IConversionLibrary = Nothing
                        ' Each pass applies one converter and takes its ToVersion as the new
                        ' version. For example, a file at 38 runs 38_39, then 39_40, then 40_41,
                        ' and stops at 41. A version above VersionLibrary skips the loop, and the
                        ' file is used as is.
                        While Version < VersionLibrary
                            Select Case Version
                                Case 36
                                    Conversion = New Conversion_36_37
                                    Conversion.Start(Me, mConnexion, FileName)
                                Case 37
                                    Conversion = New Conversion_37_38
                                    Conversion.Start(Me, mConnexion, FileName)
                                Case 38
                                    Conversion = New Conversion_38_39
                                    Conversion.Start(Me, mConnexion, FileName)
                                Case 39
                                    Conversion = New Conversion_39_40
                                    Conversion.Start(Me, mConnexion, FileName)
                                Case 40
                                    Conversion = New Conversion_40_41
                                    Conversion.Start(Me, mConnexion, FileName)
                                ' Any version without a converter, including 0 from an empty
                                ' Version table, ends the conversion here.
                                Case Else
                                    Throw New Exception("Invalide version.")
                            End Select

                            Version = Conversion.ToVersion
                        End While

                    Catch ex As Exception
                        ' On a conversion failure the connection is closed and the error is
                        ' rewrapped as a RequestConversion message, which the outer Catch then
                        ' reports and rethrows.
                        mConnexion.Close()
                        mConnexion = Nothing
                        Throw New Library.ExceptionTranslated(Translation.Message.RequestConversion, ex)
                    End Try
                End If
            End Using

            ' Each cached parameter is one scalar read; a missing row gives Nothing, which the
            ' implicit conversion turns into 0 for the integer fields.
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundPrice' ORDER BY [Id]", mConnexion)
                mArroundPrice = Cmd.ExecuteScalar
            End Using

            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundQuantity' ORDER BY [Id]", mConnexion)
                mArroundQuantity = Cmd.ExecuteScalar
            End Using

            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundRate' ORDER BY [Id]", mConnexion)
                mArroundRate = Cmd.ExecuteScalar
            End Using

            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='SymbolePrice' ORDER BY [Id]", mConnexion)
                mSymbolePrice = Cmd.ExecuteScalar
            End Using
        Catch ex As Exception
            ' The failure is reported through SendErrorEx, and the connection is left as Nothing
            ' before the rethrow.
            SendErr(ex)
            If mConnexion IsNot Nothing Then mConnexion.Dispose()
            mConnexion = Nothing
            Throw ex
        End Try

    End Sub
    Public Sub Save() Implements IDefinePluginProject.Save

    End Sub
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePluginProject.ShowParameters
        Dim Result As DialogResult = Windows.Forms.DialogResult.Cancel
        Using F As New frmParameters(Me)
            F.HardDongle(ProductKeyOrelseSerialDongle)
            F.Initialize()
            Result = F.ShowDialog
            F.Close()
        End Using
        ' True only when the parameters dialog closed with OK.
        Return Result = Windows.Forms.DialogResult.OK
    End Function
    Public Sub VerificationAndCompact() Implements IDefinePluginProject.VerificationAndCompact
        ' Compaction needs an open connection, and the file is then released by closing it.
        If mConnexion Is Nothing OrElse mConnexion.State <> ConnectionState.Open Then Throw New Library.ExceptionTranslated(Translation.Message.FileNotOpen) 'Le fichier n'est pas ouvert
        Try
            mConnexion.Close()
            mConnexion = Nothing

            'D'abort, compactage de la base de données
            Dim D As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\tempdb.mdb"
            If File.Exists(D) Then File.Delete(D)
            ' The JRO.JetEngine COM object is late-bound through its ProgID and released as soon
            ' as the compaction ends.
            Dim jro As Object = Activator.CreateInstance(Type.GetTypeFromProgID("JRO.JetEngine"))
            Dim args As Object() = New Object(1) {"Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source='" & mFileName & "';", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & D + ";Jet OLEDB:Engine Type=5"}
            jro.GetType.InvokeMember("CompactDatabase", System.Reflection.BindingFlags.InvokeMethod, Nothing, jro, args)
            Runtime.InteropServices.Marshal.ReleaseComObject(jro)
            jro = Nothing

            'ensuite, déplacement du fichier compacté
            If File.Exists(mFileName & ".bak") Then File.Delete(mFileName & ".bak")
            File.Move(mFileName, mFileName & ".bak")
            File.Move(D, mFileName)

            'Et enfin, reconnexion sur la nouvelle base
            SetConnexion(mFileName)
        Catch ex As Exception
            ' An error at any step is reported and rethrown, and mConnexion may then be Nothing.
            SendErr(ex)
            Throw ex
        End Try
    End Sub
    Public Sub Close() Implements IDefinePluginProject.Close
        ' The connection is only closed here, not disposed; SetConnexion or Dispose disposes it
        ' later.
        If mConnexion IsNot Nothing Then mConnexion.Close()
    End Sub
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

    Public ReadOnly Property IsInitialized() As Boolean Implements Library.IDefinePlugin.IsInitialized
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsTransactionable() As Boolean Implements Library.IDefinePluginProject.IsTransactionable
        Get
            Return True
        End Get
    End Property

    Public Sub StartTransaction() Implements Library.IDefinePluginProject.StartTransaction
        ' Read-only connections skip transactions, and the counter is left unchanged.
        If Me.ReadOnly Then Return
        ' The transaction is opened by a SQL statement on the shared connection, and the counter
        ' rises only after the statement succeeds.
        Using Cmd As New OleDbCommand("BEGIN TRANSACTION", mConnexion)
            Cmd.ExecuteNonQuery()
        End Using
        mTransactionStarted += 1
    End Sub

    Public Sub EndTransaction() Implements Library.IDefinePluginProject.EndTransaction
        If Me.ReadOnly Then Return
        Using Cmd As New OleDbCommand("COMMIT TRANSACTION", mConnexion)
            Cmd.ExecuteNonQuery()
        End Using
        ' Each commit or rollback lowers the depth by one, so TransactionStarted reports True
        ' until every StartTransaction has been matched.
        mTransactionStarted -= 1
    End Sub

    Public Sub CancelTransaction() Implements Library.IDefinePluginProject.CancelTransaction
        If Me.ReadOnly Then Return
        Using Cmd As New OleDbCommand("ROLLBACK TRANSACTION", mConnexion)
            Cmd.ExecuteNonQuery()
        End Using
        mTransactionStarted -= 1
    End Sub

    Public ReadOnly Property TransactionStarted() As Boolean Implements Library.IDefinePluginProject.TransactionStarted
        Get
            Return mTransactionStarted <> 0
        End Get
    End Property

    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements Library.IDefinePlugin.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Récupère les paramètres propres au fournisseur
    ''' </summary>
    ''' <param name="Name">Identifiant du paramètre</param>
    ''' <returns>Valeur actuelle du paramètre</returns>
    Public Function GetParameter(ByVal Name As String) As String
        If mConnexion Is Nothing Then Throw New Exception("Database is not connected.")
        ' The name is passed through SQL.GetStringForDB to build the literal.
        Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]=" & SQL.GetStringForDB(Name), mConnexion)
            Dim Value As Object = Cmd.ExecuteScalar
            ' A NULL value gives an empty string, while a missing Id gives Nothing.
            If Value Is DBNull.Value Then Return ""
            Return CType(Value, String)
        End Using
    End Function

    ''' <summary>
    ''' Change les paramètres propres au fournisseur
    ''' </summary>
    ''' <param name="Name">Identifiant du paramètre</param>
    ''' <param name="Value">Valeur du paramètre</param>
    Public Sub SetParameter(ByVal Name As String, ByVal Value As String)
        If mConnexion Is Nothing Then Throw New Exception("Database is not connected.")
        ' The database is updated before the cache, so a non-numeric value for a rounding Id is
        ' stored before CInt throws. An Id with no row updates nothing and raises no error.
        Using Cmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(Value) & " WHERE [Id]=" & SQL.GetStringForDB(Name), mConnexion)
            Cmd.ExecuteNonQuery()
        End Using
        ' Only the four cached Ids refresh the fields; other Ids are written to the database only.
        Select Case Name
            Case "ArroundPrice" : mArroundPrice = CInt(Value)
            Case "ArroundQuantity" : mArroundQuantity = CInt(Value)
            Case "ArroundRate" : mArroundRate = CInt(Value)
            Case "SymbolePrice" : mSymbolePrice = Value
        End Select
    End Sub
End Class
