''' <summary>
''' Base of the property dialogs of 017 and 018 (frmEstimatedSpecification, frmWork, frmArticle,
''' …): the element shown (mElement), the class that owns it (ParentClass, a Materials_Class or a
''' SaleEstimates_Class), the mode the dialog was opened in, and, when several rows are selected,
''' the per-field check boxes (SetCheckedBoxShow) and the options "elements only / folders only"
''' (ShowOption). The Selection_* helpers build the list of codes a selection dialog selects.
''' </summary>
Public Class frmIProperty
    Inherits frmIOkCancel

    ''' <summary>
    ''' The parts name the same mode in several ways; each name stays as an alias of one value.
    ''' </summary>
    Public Enum enMode
        Create = 1
        Add = Create
        AddNew = Create
        _Add = Create
        _Create = Create
        eCreate = Create
        Modify = 2
        Modif = Modify
        Edit = Modify
        _Edit = Modify
        _Modify = Modify
        eModify = Modify
        Properties = Modify
        Propertys = Modify
        Show = Modify
        View = 3
        [ReadOnly] = View
        eDuplicate = 4
        MultiCreate = 5
        MultiModif = 6
        ''' <summary>Rows matching the dialog are added to the selection.</summary>
        Selection = 7
        modeSelection = Selection
        Filter = Selection
        Blank = Selection
        ''' <summary>Rows matching the dialog are removed from the selection.</summary>
        Deselection = 8
        modeEnquiry = Deselection
        Unselection = Deselection
    End Enum

    ''' <summary>
    ''' How the rows of a link table are compared in Selection_GetCodesFrom: on the first linked
    ''' code only, or on the whole key (first and second linked codes).
    ''' </summary>
    Public Enum TypeUseCode
        Code = 0
        Key = 1
    End Enum

    'Required by the Windows Form Designer of the derived dialogs
    Protected components As System.ComponentModel.IContainer

    Protected Friend WithEvents gbOption As System.Windows.Forms.GroupBox
    Protected Friend WithEvents rbOptionAll As System.Windows.Forms.RadioButton
    Protected Friend WithEvents rbOptionElementOnly As System.Windows.Forms.RadioButton
    Protected Friend WithEvents rbOptionFolderOnly As System.Windows.Forms.RadioButton

    ''' <summary>The element shown (a WorkDefinition, an EstimatedSpecificationDefinition, …).</summary>
    Protected mElement As Object = Nothing
    ''' <summary>True when the dialog applies to the selected rows and not only to mElement.</summary>
    Protected mInSelection As Boolean = False
    Private mParentClass As Object = Nothing
    Private mMode As enMode = enMode.Modify
    Private mIsFolder As Boolean = False

    Public Sub New(ByVal Parent As Object, ByVal Mode As enMode, Optional ByVal IsFolder As Boolean = False)
        MyBase.New()
        InitializeOption()
        mParentClass = Parent
        mMode = Mode
        mIsFolder = IsFolder
        ' A dialog opened to be looked at cannot be confirmed.
        If Mode = enMode.View Then OkEnabled = False
    End Sub

    Private Sub InitializeOption()
        gbOption = New System.Windows.Forms.GroupBox()
        rbOptionAll = New System.Windows.Forms.RadioButton()
        rbOptionElementOnly = New System.Windows.Forms.RadioButton()
        rbOptionFolderOnly = New System.Windows.Forms.RadioButton()
        gbOption.SuspendLayout()
        SuspendLayout()
        '
        'rbOptionAll
        '
        rbOptionAll.AutoSize = True
        rbOptionAll.Checked = True
        rbOptionAll.Location = New Point(6, 14)
        rbOptionAll.Name = "rbOptionAll"
        rbOptionAll.TabIndex = 0
        rbOptionAll.Text = "All"
        '
        'rbOptionElementOnly
        '
        rbOptionElementOnly.AutoSize = True
        rbOptionElementOnly.Location = New Point(60, 14)
        rbOptionElementOnly.Name = "rbOptionElementOnly"
        rbOptionElementOnly.TabIndex = 1
        rbOptionElementOnly.Text = "Elements only"
        '
        'rbOptionFolderOnly
        '
        rbOptionFolderOnly.AutoSize = True
        rbOptionFolderOnly.Location = New Point(170, 14)
        rbOptionFolderOnly.Name = "rbOptionFolderOnly"
        rbOptionFolderOnly.TabIndex = 2
        rbOptionFolderOnly.Text = "Folders only"
        '
        'gbOption
        '
        gbOption.Controls.Add(rbOptionAll)
        gbOption.Controls.Add(rbOptionElementOnly)
        gbOption.Controls.Add(rbOptionFolderOnly)
        gbOption.Location = New Point(8, 118)
        gbOption.Name = "gbOption"
        gbOption.Size = New Size(200, 38)
        gbOption.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbOption.TabIndex = 999
        gbOption.TabStop = False
        gbOption.Text = "Apply to"
        gbOption.Visible = False
        Controls.Add(gbOption)
        gbOption.ResumeLayout(False)
        gbOption.PerformLayout()
        ResumeLayout(False)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Beside the buttons, wherever the derived form put them (see frmIOkCancel.OnLoad).
        If gbOption.Location = New Point(8, 118) Then gbOption.Top = ClientSize.Height - 4 - gbOption.Height
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Properties"
    ''' <summary>The Materials_Class or SaleEstimates_Class that owns the element.</summary>
    Public ReadOnly Property ParentClass() As Object
        Get
            Return mParentClass
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Mode() As enMode
        Get
            Return mMode
        End Get
        Set(ByVal value As enMode)
            mMode = value
        End Set
    End Property

    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return mIsFolder
        End Get
    End Property
#End Region

#Region "Values"
    ''' <summary>
    ''' Shows Element. With InSelection the dialog applies to every selected row, so each field
    ''' gets its check box.
    ''' </summary>
    Public Sub SetValues(ByVal Element As Object, Optional ByVal InSelection As Boolean = False)
        mElement = Element
        mInSelection = InSelection
        SetValues()
    End Sub

    ''' <summary>
    ''' The derived dialog fills its controls from mElement, then calls this one.
    ''' </summary>
    Protected Overridable Sub SetValues()
        If mInSelection Then
            SetCheckedBoxShow()
        Else
            SetCheckedBoxHide()
        End If
    End Sub

    ''' <summary>Shows the check box of each field (several rows edited or searched at once).</summary>
    Public Overridable Sub SetCheckedBoxShow()
    End Sub

    ''' <summary>Hides the check box of each field (one row).</summary>
    Public Overridable Sub SetCheckedBoxHide()
    End Sub

    ''' <summary>Shows the choice "all / elements only / folders only" for the selected rows.</summary>
    Public Sub ShowOption()
        gbOption.Visible = True
        gbOption.BringToFront()
    End Sub

    ''' <summary>Delimitation of the codes shown, which tells a folder from an element.</summary>
    Protected Overridable Function GetCodeDelimitation() As String
        Return "."
    End Function
#End Region

#Region "Selection"
    ''' <summary>
    ''' Codes of AllKeys whose rows in the two-column link table Table (Keys(Code) gives the linked
    ''' codes) link to Codes: to one of them when AnyOf, else to all of them. An empty Codes keeps
    ''' the codes that link to nothing. The result keeps the order of AllKeys.
    ''' </summary>
    Protected Function Selection_GetCodesFrom(ByVal AllKeys As String(), ByVal Table As Object, ByVal Use As TypeUseCode, ByVal ColumnName As String, ByVal AnyOf As Boolean, ByVal Codes As List(Of String)) As List(Of String)
        Dim Result As New List(Of String)
        If AllKeys Is Nothing OrElse Table Is Nothing Then Return Result
        For Each Key As String In AllKeys
            Dim Linked As New List(Of String)
            Dim LinkedKeys As String() = Table.Keys(Key)
            If LinkedKeys IsNot Nothing Then Linked.AddRange(LinkedKeys)
            If Selection_Match(Linked, AnyOf, Codes) Then Result.Add(Key)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Same as above for a three-column link table (Keys(Code) gives KeyDefinition2 of the two
    ''' linked codes). With TypeUseCode.Key both linked codes must be equal, else only the first.
    ''' </summary>
    Protected Function Selection_GetCodesFrom(ByVal AllKeys As String(), ByVal Table As Object, ByVal Use As TypeUseCode, ByVal ColumnName As String, ByVal ColumnName2 As String, ByVal AnyOf As Boolean, ByVal Codes As List(Of KeyDefinition2)) As List(Of String)
        Dim Result As New List(Of String)
        If AllKeys Is Nothing OrElse Table Is Nothing Then Return Result
        For Each Key As String In AllKeys
            Dim Linked As KeyDefinition2() = Table.Keys(Key)
            If Linked Is Nothing Then Linked = New KeyDefinition2() {}
            If Selection_Match(Linked, Use, AnyOf, Codes) Then Result.Add(Key)
        Next
        Return Result
    End Function

    Private Shared Function Selection_Match(ByVal Linked As List(Of String), ByVal AnyOf As Boolean, ByVal Codes As List(Of String)) As Boolean
        If Codes.Count = 0 Then Return Linked.Count = 0
        For i As Integer = 0 To Codes.Count - 1
            If Linked.Contains(Codes(i)) = AnyOf Then Return AnyOf
        Next
        Return Not AnyOf
    End Function

    Private Shared Function Selection_Match(ByVal Linked As KeyDefinition2(), ByVal Use As TypeUseCode, ByVal AnyOf As Boolean, ByVal Codes As List(Of KeyDefinition2)) As Boolean
        If Codes.Count = 0 Then Return Linked.Length = 0
        For i As Integer = 0 To Codes.Count - 1
            Dim IsLinked As Boolean = False
            For Each k As KeyDefinition2 In Linked
                If k.Code = Codes(i).Code AndAlso (Use <> TypeUseCode.Key OrElse k.Code2 = Codes(i).Code2) Then IsLinked = True : Exit For
            Next
            If IsLinked = AnyOf Then Return AnyOf
        Next
        Return Not AnyOf
    End Function

    ''' <summary>
    ''' Merges the codes found by one criterion (CodesOK, or with Equal False the codes of AllKeys
    ''' it did not find) into the codes found so far: only codes found by both stay. An empty
    ''' Codes means no criterion was applied yet.
    ''' </summary>
    Protected Sub Selection_MergeFilter(ByVal AllKeys As String(), ByVal Equal As Boolean, ByRef Codes As List(Of String), ByVal CodesOK As List(Of String))
        Dim Found As New List(Of String)
        If AllKeys IsNot Nothing Then
            For Each Key As String In AllKeys
                If CodesOK.Contains(Key) = Equal AndAlso (Codes.Count = 0 OrElse Codes.Contains(Key)) Then Found.Add(Key)
            Next
        End If
        Codes = Found
    End Sub

    ''' <summary>
    ''' Keeps only the elements or only the folders of Codes, as chosen in the options.
    ''' </summary>
    Protected Sub Selection_ApplyOption(ByVal AllKeys As String(), ByRef Codes As List(Of String))
        If rbOptionAll.Checked Then Return
        Dim Delimitation As String = GetCodeDelimitation()
        Dim FolderOnly As Boolean = rbOptionFolderOnly.Checked
        Dim Found As New List(Of String)
        For Each Code As String In Codes
            If Generals.IsFolder(AllKeys, Code, Delimitation) = FolderOnly Then Found.Add(Code)
        Next
        Codes = Found
    End Sub
#End Region

End Class
