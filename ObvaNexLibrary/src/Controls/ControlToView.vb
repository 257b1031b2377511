''' <summary>
''' A control that shows the rows of one table by code level (the library's TreeView, and the
''' CollectorView through GetControlToView). The collections of 017 and 018 initialize it on their
''' table and refresh it when the table changes.
''' </summary>
Public Interface ControlToView

    ''' <summary>
    ''' What a node shows of its code. The windows use several names for one choice; each stays as
    ''' an alias of the same value. None is 0, so False given for it means no code.
    ''' </summary>
    Enum eCodeView
        ''' <summary>No code: the title only.</summary>
        None = 0
        No = None
        NoView = None
        Title = None
        Text = None
        ''' <summary>The whole code, every level.</summary>
        [Long] = 1
        LongCode = [Long]
        FullCodeView = [Long]
        Complete = [Long]
        hierarchic = [Long]
        Code = [Long]
        eCodeProperty = [Long]
        ''' <summary>The end code, the last level only.</summary>
        Court = 2
        [Short] = Court
        ShortCode = Court
        ShortCodeView = Court
        ReducedCodeView = Court
        CodeInShort = Court
        totalProtected = Court
        normal = Court
        ''' <summary>The code as the table formats it.</summary>
        Format = 3
        CodeMatériaux = Format
        ''' <summary>The place of the node in its level, from 1, for each level (1.2.1).</summary>
        NumberingLevel = 4
    End Enum

    Sub Initialize(ByRef Data As ITable1, ByRef ArroundPrice As IArround, ByRef ArroundQuantity As IArround, ByRef ArroundRate As IArround, ByRef Selections As SelectionsDefinition)
    Sub Initialize(ByRef Data As ITable1, ByRef ArroundPrice As IArround, ByRef ArroundQuantity As IArround, ByRef ArroundRate As IArround, ByRef Selections As SelectionsDefinition, ByRef Linked As ITable1)
    ''' <summary>Lets go of the table before it is closed; Initialize takes the view up again.</summary>
    Sub Disconnect()
    Sub Refresh()
    ''' <summary>Draws the control again (its selection changed).</summary>
    Sub Invalidate()
    ReadOnly Property Data() As ITable1
    ReadOnly Property Selections() As SelectionsDefinition
    Property ShowCode() As eCodeView
    Property ShowTitle() As Boolean
    Property TitleColumn() As String
    Property ReservedColumn() As String
    Property SubTitle() As String
    Property CodeEndColumn() As String
    Property AffectedColumn() As String
    Property SelectedNode() As String
    Function GetKeys() As String()
    Sub OpenAll()
    Sub CloseAll()
    Sub OnSelections_Changed()
    Sub OnSelectedNode_Changed(ByVal Code As String)

End Interface
