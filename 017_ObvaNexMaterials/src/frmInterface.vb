' Declares the controls of a Windows Forms window that inherits from Library.frmIFORM: a main menu
' strip, two tool strips inside a tool-strip container, two context menus, many menu items and
' buttons, and seven CollectorView controls. Every control field is declared WithEvents, so any
' handler written with a Handles clause attaches to whatever instance the field currently holds.
' Three private fields hold a Materials_Class, a frmFind and a Thread; none of them is assigned in
' this code. Dispose releases the designer's component container and then always hands control to
' the base class.
Imports ObvaNex.Library
Imports System.io
Imports System.Drawing.Printing
Imports System.Threading

<System.Runtime.InteropServices.ComVisible(False)> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmInterface
    Inherits Library.frmIFORM

    'Riferimento richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because this and every control field below is WithEvents, assigning a different control to
    ''' one of them detaches Handles-bound handlers from the old instance and attaches them to the
    ''' new one. Replacing a field at runtime therefore changes which control raises the form's
    ''' events, while the old control stays wherever it was placed.
    ''' </summary>
    Friend WithEvents tscContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents btWorks As System.Windows.Forms.ToolStripButton
    Friend WithEvents btArticles As System.Windows.Forms.ToolStripButton
    Friend WithEvents btBuildingContract As System.Windows.Forms.ToolStripButton
    Friend WithEvents btTechnicalSpecification As System.Windows.Forms.ToolStripButton
    Friend WithEvents btDimensions As System.Windows.Forms.ToolStripButton
    Friend WithEvents btVATs As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' tsActions and tsMain further down are the two ToolStrip fields of this form; the
    ''' ToolStripButton fields are items and raise events only once they are placed on one of those
    ''' strips.
    ''' </summary>
    Friend WithEvents tsActions As System.Windows.Forms.ToolStrip
    Friend WithEvents btContractors As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' hMnuMain is the only MenuStrip field here, so it is the only candidate for the form's main
    ''' menu; mnuWork and mnuBuildingContract further down are ContextMenuStrip fields, which appear
    ''' only when shown against a control.
    ''' </summary>
    Friend WithEvents hMnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdition As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExportLibrary As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExportSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditionSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUnSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFind As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuManual As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ContextMenuStrip is shown on demand, typically on right-click of a control it is assigned
    ''' to. Its items, such as the mnuWork entries that follow, raise Click like any other
    ''' ToolStripMenuItem.
    ''' </summary>
    Friend WithEvents mnuWork As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuWorkAddUnder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkAddBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkModify As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkUnselectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUnSelectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLongCodeAndTitle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLongCodeOnly As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTitleOnly As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btModify As System.Windows.Forms.ToolStripButton
    Friend WithEvents btAddSameLevel As System.Windows.Forms.ToolStripButton
    Friend WithEvents btAddUnder As System.Windows.Forms.ToolStripButton
    Friend WithEvents btDuplicate As System.Windows.Forms.ToolStripButton
    Friend WithEvents btShift As System.Windows.Forms.ToolStripButton
    Friend WithEvents btRemove As System.Windows.Forms.ToolStripButton
    Friend WithEvents btSelectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btSelectByParameters As System.Windows.Forms.ToolStripButton
    Friend WithEvents btUnselectAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btUnselectByParameters As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuWorkSelectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkUnselectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkDuplicate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkShift As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTechnicalSpecificationseparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuTechnicalSpecificationRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTechnicalSpecificationselectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTechnicalSpecificationselectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTechnicalSpecificationUnselectall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTechnicalSpecificationUnselectByParameters As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The mnuBuildingContract items repeat the pattern of the mnuWork items: modify, add,
    ''' duplicate, shift, remove and selection commands, plus the extra ModifyGravity entry.
    ''' </summary>
    Friend WithEvents mnuBuildingContract As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuBuildingContractModify As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractModifyGravity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBuildingContractAddBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractAddUnder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractDuplicate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractShift As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBuildingContractRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractSelectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractUnselectall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractUnselectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsMain As System.Windows.Forms.ToolStrip
    Friend WithEvents mnuViewSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewOpenAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewCloseAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEraseMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShortCodeAndTitle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShortCodeOnly As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWorkClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDimensionClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContractorClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArticleClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTechnicalSpecificationClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBuildingContractClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVATSClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsSeparator1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' All seven CollectorView fields share one type from ObvaNex.Library, so code that treats them
    ''' alike can pass any of them through a single CollectorView-typed parameter.
    ''' </summary>
    Friend WithEvents cvVATS As ObvaNex.Library.CollectorView
    Friend WithEvents cvDimensions As ObvaNex.Library.CollectorView
    Friend WithEvents cvContractors As ObvaNex.Library.CollectorView
    Friend WithEvents cvArticles As ObvaNex.Library.CollectorView
    Friend WithEvents cvTechnicalSpecification As ObvaNex.Library.CollectorView
    Friend WithEvents cvBuildingContract As ObvaNex.Library.CollectorView
    Friend WithEvents cvWorks As ObvaNex.Library.CollectorView
    Friend WithEvents mnuPrintSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrintView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewDB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSeparator0 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectPlugin As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Not WithEvents, so no Handles clause can bind to events of this object. It is Nothing until
    ''' some code assigns it, and anything that reads it before then gets Nothing.
    ''' </summary>
    Private mMaterials As Materials_Class
    ''' <summary>
    ''' Stays Nothing until assigned, so any code that reuses this form reference has to check for
    ''' Nothing before calling into it.
    ''' </summary>
    Private fFind As frmFind
    ''' <summary>
    ''' Windows Forms controls may only be touched from the thread that created them. Any work that
    ''' runs on this thread and needs to update the controls declared above therefore has to marshal
    ''' the update back, for example through Invoke.
    ''' </summary>
    Private tInitAsynch As Thread

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over this method by default when only user code
    ''' is being debugged.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block guarantees that the base Dispose still runs even if releasing the
        ' component container throws.
        Try
            ' disposing is False when the call comes from the finalizer; other managed objects may
            ' already be finalized then, so the container is only touched on an explicit Dispose.
            ' components stays Nothing when the form holds no component that needs a container.
            If disposing AndAlso components IsNot Nothing Then
                ' Disposing the container disposes every component that was added to it.
                components.Dispose()
            End If
        Finally
            ' Passes the same flag on to frmIFORM, so the base chain runs its own cleanup whether
            ' or not the container existed or its disposal failed.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
