' Lets the user pick a program folder and one of the companies listed in its codial.ini, and
' checks each choice by opening and closing an ODBC connection through the plugin library.
' SetParams rebuilds the company list and tests the selected folder. The list's selection handler
' repeats that test once mInLoad is cleared. Closing with OK hands the choice to the library and
' cancels the close if no open connection results, while OkEnabled follows the latest test.
Option Explicit On
Option Infer Off

Imports ObvaNex.Library
Imports System.Data.Odbc

Public Class frmOption
    Private mDefinitionLibrary As DefinePlugin
    ''' <summary>
    ''' Starts True so that selection changes raised while SetParams fills the list do not trigger a
    ''' second connection test; SetParams clears it on both of its exit paths.
    ''' </summary>
    Private mInLoad As Boolean = True

    Public Sub New(ByVal Library As DefinePlugin)
        Me.InitializeComponent()
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        SetParams(mDefinitionLibrary.ProgramPath, mDefinitionLibrary.FileName, False)
    End Sub

    Private Sub frmOption_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(Me.txtProgramFolder.Text, CType(lstDataFolder.SelectedItem, Societe).Folder)
                mDefinitionLibrary.SetConnexion()

                ' A missing or closed first connection is turned into an exception so that the
                ' shared catch block reports it and keeps the form open, like any other failure.
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then
                    Throw New System.Exception("")
                End If
            Catch ex As System.Exception
                Dim myEx As ExceptionTranslated = New ExceptionTranslated(ObvaNex.Library.Translation.Message.omError, ex)
                mDefinitionLibrary.SendErr(myEx)
                ' The error is always passed to SendErr, but the message box appears only when
                ' IsInitialized is true.
                If mDefinitionLibrary.IsInitialized Then MsgBox(myEx.Message)

                OkEnabled = False
                e.Cancel = True ' bloque la fermeture du formulaire
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The load handler passes ShowMessage False, so a failed test at load is reported through
    ''' SendErr only.
    ''' </summary>
    Public Sub SetParams(ProgramPath As String, Folder As String, Optional ShowMessage As Boolean = True)
        mInLoad = True

        OkEnabled = False

        Me.txtProgramFolder.Text = ProgramPath
        ' Trimming the trailing backslash keeps the later "\codial.ini" concatenation from
        ' doubling it; "C:\Codial\" becomes "C:\Codial".
        If Me.txtProgramFolder.Text.EndsWith("\") Then Me.txtProgramFolder.Text = Me.txtProgramFolder.Text.Substring(0, Me.txtProgramFolder.Text.Length - 1)


        lstDataFolder.Items.Clear()
        Dim i As Integer = 1
        Dim NomSociete As String = ReadINIFile(Me.txtProgramFolder.Text & "\codial.ini", "CONFIG", "SOCIETE" & i, "")
        Dim CheminSociete As String = ReadINIFile(Me.txtProgramFolder.Text & "\codial.ini", "CONFIG", "CHEMIN" & i, "")
        ' Entries are read in pairs from index 1 upward, and the loop stops at the first empty
        ' CHEMINn. A gap at CHEMIN3 therefore hides CHEMIN4 and later, and an entry with an empty
        ' name but a path is still added.
        While CheminSociete.Length > 0
            Dim idx As Integer = lstDataFolder.Items.Add(New Societe(NomSociete, CheminSociete))
            ' This is an exact, case-sensitive match, so "C:\Data" does not select "c:\data".
            If CheminSociete = Folder Then lstDataFolder.SelectedIndex = idx
            i += 1
            NomSociete = ReadINIFile(Me.txtProgramFolder.Text & "\codial.ini", "CONFIG", "SOCIETE" & i, "")
            CheminSociete = ReadINIFile(Me.txtProgramFolder.Text & "\codial.ini", "CONFIG", "CHEMIN" & i, "")
        End While
        If lstDataFolder.SelectedIndex < 0 And lstDataFolder.Items.Count > 0 Then lstDataFolder.SelectedIndex = 0

        Try
            ' If the list is empty, SelectedItem is Nothing and reading Folder throws, so control
            ' goes to the catch block and OK stays disabled.
            Using ConnBase As OdbcConnection = Me.mDefinitionLibrary.CreateConnexion(CType(lstDataFolder.SelectedItem, Societe).Folder)
                ConnBase.Close()
            End Using
        Catch ex As System.Exception
            Dim myEx As ExceptionTranslated = New ExceptionTranslated(ObvaNex.Library.Translation.Message.omError, ex)
            mDefinitionLibrary.SendErr(myEx)
            If ShowMessage Then MsgBox(myEx.Message)
            mInLoad = False
            Exit Sub
        End Try

        OkEnabled = True
        mInLoad = False
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property


    ''' <summary>
    ''' ToString returns Name so the list shows the company name, while Folder is kept for the
    ''' connection.
    ''' </summary>
    Private Class Societe
        Public Name As String
        Public Folder As String
        Public Sub New()
        End Sub
        Public Sub New(Name As String, Folder As String)
            Me.Name = Name
            Me.Folder = Folder
        End Sub
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function
    End Class

#Region " API function and methods "
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
#End Region

    Private Sub btChangeFolder_Click(sender As Object, e As System.EventArgs) Handles btChangeFolder.Click
        Dim fb As New FolderBrowserDialog()

        fb.ShowNewFolderButton = False
        fb.Description = "Select the program folder of CODIAL:"
        If Len(txtProgramFolder.Text) > 0 Then fb.SelectedPath = txtProgramFolder.Text

        If fb.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim ProgramPath As String = fb.SelectedPath
            If ProgramPath.EndsWith("\") Then
                ProgramPath = ProgramPath.Substring(0, ProgramPath.Length - 1)
            End If
            ' The current company folder is passed on, so SetParams reselects the same company if
            ' the new ini lists it, and otherwise the first one.
            If lstDataFolder.SelectedItem Is Nothing Then
                SetParams(ProgramPath, "", True)
            Else
                SetParams(ProgramPath, CType(lstDataFolder.SelectedItem, Societe).Folder, True)
            End If
        End If
    End Sub

    Private Sub lstDataFolder_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstDataFolder.SelectedIndexChanged
        If mInLoad Then Exit Sub

        ' Setting the index to 0 raises this event again, and that second call performs the
        ' connection test.
        If lstDataFolder.SelectedIndex < 0 Then
            If lstDataFolder.Items.Count > 0 Then lstDataFolder.SelectedIndex = 0
            Exit Sub
        End If

        Try
            Using ConnBase As OdbcConnection = Me.mDefinitionLibrary.CreateConnexion(CType(lstDataFolder.SelectedItem, Societe).Folder)
                ConnBase.Close()
            End Using
            OkEnabled = True
        Catch ex As System.Exception
            OkEnabled = False
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function ReadINIFile(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, Optional ByVal DefaultValue As String = "") As String
        ' GetPrivateProfileString writes into this 1024-character buffer and returns the count
        ' copied, not counting the terminator, so longer values come back truncated. A zero return
        ' yields "".
        Dim strValue As String = Space(1024)
        Dim intSize As Integer = strValue.Length
        Dim intRetVal As Integer
        intRetVal = GetPrivateProfileString(SectionName, KeyName, DefaultValue, strValue, intSize, Trim(INIPath))
        If intRetVal > 0 Then
            Return strValue.Substring(0, intRetVal)
        Else
            Return ""
        End If
    End Function
End Class
