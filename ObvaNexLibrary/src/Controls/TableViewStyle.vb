''' <summary>
''' The layout of a table's view (its grid: the columns shown, the main and secondary data, a break
''' by first level), as the tables keep it (ITable.Layout) and store it as bytes (Save, Open), and
''' the editor of that layout.
''' </summary>
Public Class TableViewStyle

    ''' <summary>From which side of a link the unit of a linked row is taken.</summary>
    Public Enum enUnitOfLinkFrom As Integer
        None = 0
        isOriginal = 1
        ToDestination = 2
        Row = 3
        Column = 4
    End Enum

    ''' <summary>How a tree marks the reserved rows (TreeView.ShowReserved).</summary>
    Public Enum ShowReservedOption As Integer
        NoOption = 0
        Slash = 1
    End Enum

    ''' <summary>One column of the grid.</summary>
    Public Class GridElement
        Public Enum enTypeData As Integer
            Code = 0
            Title = 1
            Value = 2
            Total = 3
        End Enum
        Public Name As String = ""
        Public Caption As String = ""
        Public Width As Integer = 80
    End Class

    ''' <summary>
    ''' The grid: its columns, the index of its main and secondary data (-1 for none) and whether
    ''' a new page starts at each row of the first level.
    ''' </summary>
    Public Class GridStyle
        Public Enum enumData As Integer
            Code = 0
            Name = 1
        End Enum
        Public Enum eMainData As Integer
            eInline = 0
        End Enum
        Public Columns As New List(Of GridElement)
        Public BreakByLevel0 As Boolean = False
        Public MainData As Integer = 0
        Public SecondaryData As Integer = -1
    End Class

    Public Class DataStyle
        Public Grid As New GridStyle
    End Class

    Public Class ViewStyle
        Implements IDisposable

        Public Data As New DataStyle

        ''' <summary>
        ''' Reads a layout written by Save. The bytes may have gone through UTF-8 or UTF-16 text;
        ''' empty bytes leave the layout as it is.
        ''' </summary>
        Public Sub Open(ByVal Bytes As Byte())
            If Bytes Is Nothing OrElse Bytes.Length = 0 Then Exit Sub
            Using Stream As New MemoryStream(Bytes), Reader As XmlReader = XmlReader.Create(Stream)
                Dim Read As ViewStyle = CType(New XmlSerializer(GetType(ViewStyle)).Deserialize(Reader), ViewStyle)
                Data = Read.Data
            End Using
        End Sub
        ''' <summary>
        ''' Writes the layout as XML in ASCII (other characters as references), of an even length, so
        ''' that the bytes come back whole from a UTF-8 or a UTF-16 text.
        ''' </summary>
        Public Sub Save(ByRef Bytes As Byte())
            Dim Settings As New XmlWriterSettings
            Settings.Encoding = New System.Text.ASCIIEncoding
            Using Stream As New MemoryStream
                Using Writer As XmlWriter = XmlWriter.Create(Stream, Settings)
                    Dim Serializer As New XmlSerializer(GetType(ViewStyle))
                    Serializer.Serialize(Writer, Me)
                End Using
                If Stream.Length Mod 2 = 1 Then Stream.WriteByte(32)
                Bytes = Stream.ToArray
            End Using
        End Sub
        Public Function Clone() As ViewStyle
            Dim Bytes As Byte() = Nothing
            Save(Bytes)
            Dim Result As New ViewStyle
            Result.Open(Bytes)
            Return Result
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Data.Grid.Columns.Clear()
        End Sub
    End Class

    ' What the editor asks of the window that opens it (frmInterface of 017, SaleInterface of 018).
    Public Delegate Sub GetNewLayoutHandler(ByRef NewLayout As ViewStyle)
    Public Delegate Sub GetMainDataHandler(ByRef MainData() As String)
    Public Delegate Sub GetDataColumnsHandler(ByVal MainDataIndex As Integer, ByRef DataColumns As Columns, ByRef ReservedColumn As String, ByRef CodeEndColumn As String, ByRef AffectedColumn As String)
    Public Delegate Sub GetSecondaryDataHandler(ByVal MainDataIndex As Integer, ByRef SecondaryData() As String)
    Public Delegate Sub SourceChangedHandler(ByRef fStyle As frmStyleEditor, ByVal MainDataIndex As Integer, ByVal SecondaryDataIndex As Integer)

    ''' <summary>
    ''' Edits a layout: the main data and the secondary (linked) data are picked from the lists the
    ''' window gives, the grid columns from the main data's columns. The window is told of each
    ''' choice (SourceChanged) and answers with the tables through ChangeData. Layout is the result.
    ''' </summary>
    Public Class frmStyleEditor
        Inherits frmIOkCancel

        Private mGetDataColumns As GetDataColumnsHandler
        Private mGetSecondaryData As GetSecondaryDataHandler
        Private mSourceChanged As SourceChangedHandler
        Private mLayout As ViewStyle
        Private mData As Object() = {}
        Private WithEvents cmbMainData As New ComboBox
        Private WithEvents cmbSecondaryData As New ComboBox
        Private lstColumns As New CheckedListBox
        Private chkBreakByLevel0 As New CheckBox

        Public Sub New(ByVal GetNewLayout As GetNewLayoutHandler, ByVal GetMainData As GetMainDataHandler, ByVal GetDataColumns As GetDataColumnsHandler, ByVal GetSecondaryData As GetSecondaryDataHandler, ByVal SourceChanged As SourceChangedHandler)
            MyBase.New()
            mGetDataColumns = GetDataColumns
            mGetSecondaryData = GetSecondaryData
            mSourceChanged = SourceChanged
            GetNewLayout(mLayout)
            If mLayout Is Nothing Then mLayout = New ViewStyle

            cmbMainData.DropDownStyle = ComboBoxStyle.DropDownList
            cmbSecondaryData.DropDownStyle = ComboBoxStyle.DropDownList
            chkBreakByLevel0.Text = "Break by level 0"
            chkBreakByLevel0.AutoSize = True
            cmbMainData.Width = 360
            cmbSecondaryData.Width = 360
            lstColumns.Width = 360
            Dim Panel As New FlowLayoutPanel
            Panel.Dock = DockStyle.Top
            Panel.Height = 290
            Panel.FlowDirection = FlowDirection.TopDown
            lstColumns.Height = 200
            Panel.Controls.AddRange(New Control() {cmbMainData, cmbSecondaryData, lstColumns, chkBreakByLevel0})
            Controls.Add(Panel)
            ClientSize = New Size(384, 330)

            Dim MainData As String() = Nothing
            GetMainData(MainData)
            If MainData IsNot Nothing Then cmbMainData.Items.AddRange(MainData)
            chkBreakByLevel0.Checked = mLayout.Data.Grid.BreakByLevel0
            If mLayout.Data.Grid.MainData >= 0 AndAlso mLayout.Data.Grid.MainData < cmbMainData.Items.Count Then cmbMainData.SelectedIndex = mLayout.Data.Grid.MainData
        End Sub

        ''' <summary>The tables of the data chosen, as the window gives them.</summary>
        Public Sub ChangeData(ByVal Generalities As Object, ByVal ChargesFromCost As Object, ByVal ChargesFromProduct As Object, ByVal Batch As Object,
                              ByVal VATs As Object, ByVal MainData As Object, ByVal MainKeys As String(), ByVal UnitColumn As String,
                              ByVal LinkData As Object, ByVal Direction As LinkDirection, ByVal LinkedData As Object, ByVal LinkedData2 As Object,
                              ByVal ReservedColumn As String, ByVal CodeEndColumn As String, ByVal AffectedColumn As String, ByVal UnitOfLinkFrom As enUnitOfLinkFrom)
            mData = New Object() {Generalities, ChargesFromCost, ChargesFromProduct, Batch, VATs, MainData, MainKeys, UnitColumn,
                                  LinkData, Direction, LinkedData, LinkedData2, ReservedColumn, CodeEndColumn, AffectedColumn, UnitOfLinkFrom}
        End Sub
        ''' <summary>What the last ChangeData gave, in its order.</summary>
        Public ReadOnly Property Data() As Object()
            Get
                Return mData
            End Get
        End Property

        ''' <summary>The layout, as edited once OK is pressed.</summary>
        Public ReadOnly Property Layout() As ViewStyle
            Get
                Return mLayout
            End Get
        End Property

        Private Sub cmbMainData_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbMainData.SelectedIndexChanged
            Dim Secondary As String() = Nothing
            mGetSecondaryData(cmbMainData.SelectedIndex, Secondary)
            cmbSecondaryData.Items.Clear()
            If Secondary IsNot Nothing Then cmbSecondaryData.Items.AddRange(Secondary)
            If mLayout.Data.Grid.SecondaryData >= 0 AndAlso mLayout.Data.Grid.SecondaryData < cmbSecondaryData.Items.Count Then cmbSecondaryData.SelectedIndex = mLayout.Data.Grid.SecondaryData

            Dim DataColumns As Columns = Nothing
            mGetDataColumns(cmbMainData.SelectedIndex, DataColumns, "", "", "")
            lstColumns.Items.Clear()
            If DataColumns IsNot Nothing Then
                For Index As Integer = 0 To DataColumns.Count - 1
                    Dim Name As String = DataColumns.Item(Index).Name
                    lstColumns.Items.Add(Name, HasColumn(Name))
                Next
            End If
            mSourceChanged(Me, cmbMainData.SelectedIndex, cmbSecondaryData.SelectedIndex)
        End Sub
        Private Sub cmbSecondaryData_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbSecondaryData.SelectedIndexChanged
            mSourceChanged(Me, cmbMainData.SelectedIndex, cmbSecondaryData.SelectedIndex)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            If DialogResult <> DialogResult.OK Then Exit Sub
            With mLayout.Data.Grid
                .MainData = cmbMainData.SelectedIndex
                .SecondaryData = cmbSecondaryData.SelectedIndex
                .BreakByLevel0 = chkBreakByLevel0.Checked
                .Columns.RemoveAll(AddressOf IsUnchecked)
                For Each Name As String In lstColumns.CheckedItems
                    If Not HasColumn(Name) Then
                        Dim Element As New GridElement
                        Element.Name = Name
                        Element.Caption = Name
                        .Columns.Add(Element)
                    End If
                Next
            End With
        End Sub
        Private Function IsUnchecked(ByVal c As GridElement) As Boolean
            Return Not lstColumns.CheckedItems.Contains(c.Name)
        End Function
        Private Function HasColumn(ByVal Name As String) As Boolean
            For Each c As GridElement In mLayout.Data.Grid.Columns
                If c.Name = Name Then Return True
            Next
            Return False
        End Function
    End Class

End Class

''' <summary>The data a grid element may show beside the columns (GridStyle.MainData, SecondaryData).</summary>
Public Class TableViewStyle_Tag
    Public Enum TagData As Integer
        None = -1
        Quantity_Rounding = 0
    End Enum
End Class
