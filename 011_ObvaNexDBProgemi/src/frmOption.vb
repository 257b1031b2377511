''' <summary>
''' Options dialog for a plugin that picks a Progemi PROART file and optionally limits work to
''' chosen bordereaux, which are read from the matching PROFOU file. On load it shows the stored
''' file, fills the list and ticks the stored IDs. When the dialog closes with OK, it collects the
''' ticked IDs, passes them with the file path to SetParameters, then calls SetConnexion. If the
''' file did not open, the close is cancelled. OK is disabled at load and is enabled only after a
''' readable file is browsed, so confirming always goes through btChangeFile.
''' </summary>
Public Class frmOption
    Inherits Library.frmIOkCancel
    Private mDefinitionLibrary As DefinePlugin
    Public Sub New(ByVal Library As DefinePlugin)
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        mDefinitionLibrary = Library

    End Sub
    Private Sub frmOption_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.OkEnabled = False
        Me.txtFile.Text = mDefinitionLibrary.FileName

        CreeListBordereaux()
        Dim bordereaux() As String = mDefinitionLibrary.Bordereaux
        If Not bordereaux Is Nothing AndAlso bordereaux.Length > 0 Then
            ' A single empty ID is treated as "no filter", the same as a missing or empty array.
            If bordereaux.Length = 1 AndAlso bordereaux(0) = "" Then
                Me.chkUseBordereaux.Checked = False
            Else
                Me.chkUseBordereaux.Checked = True
                For i As Integer = 0 To Me.chkBordereaux.Items.Count - 1
                    Dim index As Integer
                    ' List items read "Id - Label", so only the text before the first " - " is
                    ' compared. For example, "00012 - Label" matches a stored "00012".
                    index = Array.IndexOf(bordereaux, Split(Me.chkBordereaux.Items.Item(i), " - ")(0))
                    If index > -1 Then
                        Me.chkBordereaux.SetItemChecked(i, True)
                    End If
                Next
            End If
        Else
            Me.chkUseBordereaux.Checked = False
        End If
        Me.chkBordereaux.Enabled = Me.chkUseBordereaux.Checked
    End Sub
    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dim a As String()
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                If Me.chkUseBordereaux.Checked Then
                    a = Nothing
                    For i As Integer = 0 To Me.chkBordereaux.Items.Count - 1
                        If Me.chkBordereaux.GetItemChecked(i) Then
                            If a Is Nothing Then
                                ReDim a(0)
                                a(0) = Split(Me.chkBordereaux.Items.Item(i), " - ")(0)
                            Else
                                ' The array grows by one slot for each ticked item, and the new ID
                                ' goes into the last slot.
                                ReDim Preserve a(a.Length - 1 + 1)
                                a(a.Length - 1) = Split(Me.chkBordereaux.Items.Item(i), " - ")(0)
                            End If
                        End If
                    Next
                    If a Is Nothing Then
                        ' Leaving the filter on with nothing ticked sends an empty array, the same
                        ' as turning the filter off.
                        Me.mDefinitionLibrary.SetParameters(Me.txtFile.Text, New String() {})
                    Else
                        Me.mDefinitionLibrary.SetParameters(Me.txtFile.Text, a)
                    End If
                Else
                    Me.mDefinitionLibrary.SetParameters(Me.txtFile.Text, New String() {})
                End If
                ' The order matters here: the parameters must be set before SetConnexion, and
                ' IsOpened is only meaningful after it.
                Me.mDefinitionLibrary.SetConnexion()
                ' The empty message only routes control into the handler below, which reports a
                ' database connection error, cancels the close and disables OK, so the form stays
                ' open until a working file is chosen. The plug-in keeps no connection, only
                ' whether its file opened.
                If Not Me.mDefinitionLibrary.IsOpened Then
                    Throw New Exception("")
                End If
            Catch ex As Exception
                Dim E_Tr As New Library.ExceptionTranslated(Library.Translation.Message.ErrorConnectionDatabase, ex)
                mDefinitionLibrary.SendErr(E_Tr)
                MsgBox(E_Tr.Message)
                Me.OkEnabled = False
                ' Cancelling the close keeps the dialog open, so the user must pick another file
                ' before OK works again.
                e.Cancel = True
            End Try
        End If
    End Sub
    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property
    Private Sub btChangeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        Using browse As New OpenFileDialog
        browse.AddExtension = True
        ' The pattern accepts PROART followed by any two characters, with the extension ".d".
        browse.Filter = "File Progemi(PROART??.d)|PROART??.d"
        If Len(Me.txtFile.Text) > 0 Then
            browse.FileName = Me.txtFile.Text
        End If
        If browse.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.chkBordereaux.Items.Clear()
            Try
                ' Opening the reader only proves the file can be read; nothing is taken from it.
                Using d As New IO.StreamReader(browse.FileName, True)
                    d.Close()
                End Using
                ' txtFile changes before CreeListBordereaux runs, because that method derives the
                ' PROFOU path from it. If the list fails to load, for example because the PROFOU
                ' file is missing, the path stays changed but OK is disabled.
                Me.txtFile.Text = browse.FileName
                CreeListBordereaux()
                Me.OkEnabled = True
            Catch ex As Exception
                Me.OkEnabled = False
                MsgBox(ex.Message)
            End Try
        End If
        End Using
    End Sub
    Private Sub chkUseBordereaux_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseBordereaux.CheckedChanged
        Me.chkBordereaux.Enabled = Me.chkUseBordereaux.Checked
    End Sub
    Private Sub CreeListBordereaux()
        ' lecture du fichier profou pour cree la liste des bordereaux

        Me.chkBordereaux.Items.Clear()
        If Len(Me.txtFile.Text) = 0 Then
            Exit Sub
        End If
        Dim f As New System.IO.FileInfo(Me.txtFile.Text)
        ' Only the file name is lowercased before the replace. For example, C:\Data\PROART01.D
        ' becomes C:\Data\profou01.d in the same directory.
        Dim fName As String = f.DirectoryName & "\" & f.Name.ToLower.Replace("proart", "profou")
        Dim prf2 As New Works.ProgemiFournisseur
        ' The supplier file is decoded with code page 850.
        Using read As New System.IO.StreamReader(fName, System.Text.Encoding.GetEncoding(850))
            Try
                Do While Not read.EndOfStream
                    ' ReadBlock refills the same prf2 object on each pass, so each item's text is
                    ' built before the next read.
                    Works.ReadBlock(read, prf2)
                    ' An Id made of five NUL characters marks the end of the records, even if the
                    ' stream has more bytes.
                    If prf2.Id = vbNullChar & vbNullChar & vbNullChar & vbNullChar & vbNullChar Then
                        Exit Do
                    End If
                    Me.chkBordereaux.Items.Add(prf2.Id & " - " & prf2.Libelle.Trim)
                Loop
            Catch ex As Exception
                ' The exception is passed on to the caller. btChangeFile catches it and reports
                ' it, while the Load handler does not catch it.
                read.Close()
                Throw ex
            End Try
            read.Close()
        End Using
    End Sub


End Class
