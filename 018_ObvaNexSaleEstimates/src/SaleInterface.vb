Imports System.Runtime.InteropServices
Imports ObvaNex.Library
Imports ObvaNex.Materials

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ClassInterface(ClassInterfaceType.None)> _
Partial Public Class SaleInterface
   Inherits System.Windows.Forms.UserControl

   ''' <summary>
   ''' Container for the non-visual components that the Windows Forms designer creates.
   ''' </summary>
   Private components As System.ComponentModel.IContainer

   Friend WithEvents mnuLocationsGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   ''' <summary>
   ''' Each document kind gets a GeneratePDF item, a GeneratePDFEmpty item and a separator.
   ''' WithEvents lets handlers bind to their events through Handles clauses.
   ''' </summary>
   Friend WithEvents mnuDimensionGeneratePDF As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuDimensionGeneratePDFEmpty As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuDimensionGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuContractGeneratePDF As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuContractGeneratePDFEmpty As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuContractGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuArticleGeneratePDF As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuArticleGeneratePDFEmpty As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuArticleGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuTechnicalSpecificationGeneratePDF As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuTechnicalSpecificationGeneratePDFEmpty As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuTechnicalSpecificationGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuBuildingContractGeneratePDF As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuBuildingContractGeneratePDFEmpty As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuBuildingContractGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuEstimatedSpecsGeneratePDF As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuEstimatedSpecsGeneratePDFEmpty As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuEstimatedSpecsGenerateSep1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents mnuEstimatedSpecsSelectInto As System.Windows.Forms.ToolStripMenuItem
   Friend WithEvents mnuQuantitativeSelectInto As System.Windows.Forms.ToolStripMenuItem
   ''' <summary>
   ''' Bottom toolbar; its buttons and separators are also WithEvents.
   ''' </summary>
   Friend WithEvents tsBottom As System.Windows.Forms.ToolStrip
   Friend WithEvents btRefresh As System.Windows.Forms.ToolStripButton
   Friend WithEvents btRedo As System.Windows.Forms.ToolStripButton
   Friend WithEvents btUndo As System.Windows.Forms.ToolStripButton
   Friend WithEvents btBottomFolder As System.Windows.Forms.ToolStripButton
   Friend WithEvents btBottomCodeText As System.Windows.Forms.ToolStripButton
   Friend WithEvents btFind As System.Windows.Forms.ToolStripButton
   Friend WithEvents btBottomSplit1 As System.Windows.Forms.ToolStripSeparator
   Friend WithEvents btBottomSplit2 As System.Windows.Forms.ToolStripSeparator

   ''' <summary>
   ''' WM_USER (0x400) is where message numbers free for private use begin, and WM_COMMAND is the
   ''' standard 0x111.
   ''' </summary>
   Private Const WM_USER As Integer = 1024
   Private Const WM_COMMAND As Integer = 273
   ''' <summary>
   ''' 1027 equals WM_USER + 3, so it lies in the application-defined range and does not collide
   ''' with system messages below 0x400.
   ''' </summary>
   Private Const USER_MENUADD As Integer = 1027

   Private mSaleEstimates As SaleEstimates_Class
   Private mMaterials As ObvaNex.Materials.Materials_Class
   Private fFind As frmFind
   ''' <summary>
   ''' mViewMenuType holds ViewType values rather than menu items, while each following list holds
   ''' the menu items of one category.
   ''' </summary>
   Private mViewMenuType As List(Of ViewType)
   Private mViewMenuUserParameters As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuQuantity As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuQuantityInto As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuLocations As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuEstimate As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuEstimateInto As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuArticle As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuBuilding As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuTechnical As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuContractor As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuDimension As List(Of System.Windows.Forms.ToolStripMenuItem)
   Private mViewMenuVAT As List(Of System.Windows.Forms.ToolStripMenuItem)
   ''' <summary>
   ''' Code running on this thread must marshal through Invoke before touching these controls,
   ''' because Windows Forms controls belong to the thread that created their handles.
   ''' </summary>
   Private tInitAsynch As System.Threading.Thread

   ''' <summary>
   ''' Returns the native parent window handle, or IntPtr.Zero when there is none. ExactSpelling
   ''' fits because user32 exports GetParent without A/W variants.
   ''' </summary>
   <DllImport("user32.dll", EntryPoint:="GetParent", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
   Private Shared Function GetParent(ByVal hWnd As IntPtr) As IntPtr
   End Function

   ''' <summary>
   ''' Blocks until the target window procedure returns its result. SetLastError keeps the Win32
   ''' error readable through Marshal.GetLastWin32Error, and CharSet Auto selects SendMessageW on
   ''' Unicode systems.
   ''' </summary>
   <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto, SetLastError:=True)> _
   Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
   End Function
End Class
