''' <summary>
''' Base of the editors of the lists read by ComboListItemsParams and ListCitiesBox
''' (countries.txt, states_xx.txt, cities_xx.txt beside the program): one grid row a list element,
''' one grid column a field of the element (Columns, given by the derived form). Setting FileName
''' reads the list; OK writes it back (IsSaved) and GetItems then gives the new elements for the
''' combo boxes. Errors of reading or writing go to SendError.
''' </summary>
Public Class frmIXML_Element_2
    Inherits frmIOkCancel

    Public Event SendError(ByVal Message As String, ByRef Ex As System.Exception)

    Friend WithEvents dgvElements As System.Windows.Forms.DataGridView

    Private mColumns As String()
    Private mFileName As String = ""
    Private mIsSaved As Boolean = False
    Private mStates As New List(Of String)

    ''' <summary>For the Designer only.</summary>
    Public Sub New()
        Me.New(New String() {"code", "name"})
    End Sub

    ''' <summary>Columns: the fields of an element, in the order of the grid.</summary>
    Protected Sub New(ByVal Columns As String())
        MyBase.New()
        mColumns = Columns
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        dgvElements = New System.Windows.Forms.DataGridView()
        CType(dgvElements, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        dgvElements.AllowUserToAddRows = True
        dgvElements.AllowUserToDeleteRows = True
        dgvElements.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgvElements.Location = New Point(8, 8)
        dgvElements.Name = "dgvElements"
        dgvElements.RowHeadersWidth = 24
        dgvElements.Size = New Size(368, 316)
        dgvElements.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvElements.TabIndex = 0
        For Each Column As String In mColumns
            Dim GridColumn As DataGridViewColumn
            If Column = "state" Then
                GridColumn = New DataGridViewComboBoxColumn With {.FlatStyle = FlatStyle.Flat}
            Else
                GridColumn = New DataGridViewTextBoxColumn()
            End If
            GridColumn.Name = Column
            GridColumn.HeaderText = StrConv(Column, VbStrConv.ProperCase)
            dgvElements.Columns.Add(GridColumn)
        Next
        ClientSize = New Size(384, 361)
        Controls.Add(dgvElements)
        MinimumSize = New Size(260, 200)
        FormBorderStyle = FormBorderStyle.Sizable
        ShowInTaskbar = False
        CType(dgvElements, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    ''' <summary>The list edited; setting it reads the elements (a missing file gives an empty list).</summary>
    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = value
            dgvElements.Rows.Clear()
            Try
                If Not IO.File.Exists(value) Then Return
                For Each Item As ComboListItemsParams.ComboListItem In ComboListItemsParams.GetList(value, mColumns)
                    Dim Values(mColumns.Length - 1) As Object
                    For i As Integer = 0 To mColumns.Length - 1
                        Values(i) = If(Item.Param.ContainsKey(mColumns(i)), Item.Param.Item(mColumns(i)), "")
                        If mColumns(i) = "state" Then AddState(CStr(Values(i)))
                    Next
                    dgvElements.Rows.Add(Values)
                Next
            Catch ex As Exception
                RaiseEvent SendError(ex.Message, ex)
            End Try
        End Set
    End Property

    ''' <summary>True once the list was written by OK.</summary>
    Public ReadOnly Property IsSaved() As Boolean
        Get
            Return mIsSaved
        End Get
    End Property

    ''' <summary>The elements of the list as written, for a ComboListItemsParams.</summary>
    Public Function GetItems() As ComboListItemsParams.ComboListItem()
        Return ComboListItemsParams.GetList(mFileName, mColumns)
    End Function

    ''' <summary>The states a city can be in: the elements of the states' combo box.</summary>
    Public Sub SetStatesItems(ByVal States As ComboBox)
        For Each Item As Object In States.Items
            If TypeOf Item Is ComboListItemsParams.ComboListItem Then AddState(CType(Item, ComboListItemsParams.ComboListItem).Code)
        Next
    End Sub

    Private Sub AddState(ByVal Code As String)
        If mStates.Contains(Code) Then Return
        mStates.Add(Code)
        If dgvElements.Columns.Contains("state") Then CType(dgvElements.Columns("state"), DataGridViewComboBoxColumn).Items.Add(Code)
    End Sub

    Private Sub frmIXML_Element_2_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
        Try
            dgvElements.EndEdit()
            Dim Rows As New List(Of String())
            For Each Row As DataGridViewRow In dgvElements.Rows
                If Row.IsNewRow Then Continue For
                Dim Values(mColumns.Length - 1) As String
                For i As Integer = 0 To mColumns.Length - 1
                    Values(i) = Trim(CStr(If(Row.Cells(i).Value, "")))
                Next
                ' An element needs its code.
                If Values(0).Length > 0 Then Rows.Add(Values)
            Next
            WriteList(mFileName, mColumns, Rows)
            mIsSaved = True
        Catch ex As Exception
            RaiseEvent SendError(ex.Message, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            e.Cancel = True
        End Try
    End Sub

    ''' <summary>
    ''' Writes the list as ComboListItemsParams.GetList reads it: one element a line, each field an
    ''' attribute named after its column, e.g. &lt;item code="FR" name="France" /&gt;.
    ''' </summary>
    Private Shared Sub WriteList(ByVal FileName As String, ByVal Columns As String(), ByVal Rows As List(Of String()))
        Using Writer As New IO.StreamWriter(FileName, False, System.Text.Encoding.UTF8)
            For Each Values As String() In Rows
                Dim Line As New System.Text.StringBuilder("<item")
                For i As Integer = 0 To Columns.Length - 1
                    Line.Append(" " & Columns(i) & "=""" & System.Security.SecurityElement.Escape(Values(i)) & """")
                Next
                Writer.WriteLine(Line.Append(" />").ToString)
            Next
        End Using
    End Sub

End Class
