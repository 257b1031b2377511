' Lets a host push printer settings into mSaleEstimates.Printer and builds the dynamic "view"
' entries shared by the control's context menus. The host calls Menu_ClearView first, then
' Menu_AddView once per view, adding parents before their children, then Menu_DisabledView and
' Menu_CheckedView by id. Each view id is stored in its menu items' Tag. A click sends that id to
' the frame through SendMessageToFrame, with WM_COMMAND for a plain view and message 1527 for a
' select-into entry. The per-menu lists, mViewMenuType and the IdMenu counter are shared state
' that only Menu_ClearView resets, while Menu_CreatePDF separately fills the GeneratePDF submenus
' from PDF files on disk.
Imports VB = Microsoft.VisualBasic

Imports ObvaNex.Library

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    '-------------------------------------------------------------
    'Modalita' di impostazione stampante 
    '-------------------------------------------------------------
    Public Sub SetPrintConfiguration( _
                            ByVal PrinterName As String, _
                            ByVal bPrintToFile As Boolean, _
                            ByVal Duplex As Integer, _
                            ByVal Collate As Boolean, _
                            ByVal Color As Boolean, _
                            ByVal Copies As Integer, _
                            ByVal Landscape As Boolean, _
                            ByVal PaperSource As Integer, _
                            ByVal PaperSize As Integer, _
                            ByVal PrinterResolution As Integer _
                                            )


        ' Each numeric argument is matched against the printer's own collections in a fixed order,
        ' and the first match wins: paper source by Kind then RawKind, paper size by Kind,
        ' RawKind, Height then Width, and resolution by Kind, X then Y. When nothing matches, the
        ' default page setting keeps whatever value it already had, and no error is raised.
        Try
            Dim bFound As Boolean
            Dim i, j, k, l, m As Integer
            Dim n, o As Integer
            Dim p As Integer
            '
            With mSaleEstimates.Printer.PrinterSettings
                ' The printer name is set first because PaperSources, PaperSizes and
                ' PrinterResolutions describe the printer currently named in these settings, so
                ' the lookups below read the new printer's lists.
                .PrinterName = PrinterName
                .PrintToFile = bPrintToFile
                .Copies = Copies
                ' The integer is cast straight to the Duplex enum with no range check.
                .Duplex = CType(Duplex, System.Drawing.Printing.Duplex)
                .Collate = Collate
                'Origine carta
                bFound = False
                ' Comparing the enum Kind first picks a standard source; the RawKind pass below
                ' then covers driver-specific sources whose Kind is only reported as Custom.
                For i = 0 To .PaperSources.Count - 1
                    If CInt(.PaperSources.Item(i).Kind) = CInt(PaperSource) Then
                        bFound = True
                        .DefaultPageSettings.PaperSource = .PaperSources.Item(i)
                        Exit For
                    End If
                Next
                If Not bFound Then
                    For i = 0 To .PaperSources.Count - 1
                        If .PaperSources.Item(i).RawKind = CInt(PaperSource) Then
                            .DefaultPageSettings.PaperSource = .PaperSources.Item(i)
                            Exit For
                        End If
                    Next
                End If
                'Grandezza
                bFound = False
                ' Paper size tries the standard Kind, then the driver RawKind, and finally a bare
                ' dimension in hundredths of an inch matched against Height and then Width.
                For j = 0 To .PaperSizes.Count - 1
                    If .PaperSizes.Item(j).Kind = CInt(PaperSize) Then
                        bFound = True
                        .DefaultPageSettings.PaperSize = .PaperSizes.Item(j)
                        Exit For
                    End If
                Next
                If Not bFound Then
                    For k = 0 To .PaperSizes.Count - 1
                        If .PaperSizes.Item(k).RawKind = CInt(PaperSize) Then
                            bFound = True
                            .DefaultPageSettings.PaperSize = .PaperSizes.Item(k)
                            Exit For
                        End If
                    Next
                End If
                ' A value that matched no Kind or RawKind is treated as a height, so a caller can
                ' pick a size by one of its dimensions.
                If Not bFound Then
                    For l = 0 To .PaperSizes.Count - 1
                        If .PaperSizes.Item(l).Height = CInt(PaperSize) Then
                            bFound = True
                            .DefaultPageSettings.PaperSize = .PaperSizes.Item(l)
                            Exit For
                        End If
                    Next
                End If
                If Not bFound Then
                    For m = 0 To .PaperSizes.Count - 1
                        If .PaperSizes.Item(m).Width = CInt(PaperSize) Then
                            bFound = True
                            .DefaultPageSettings.PaperSize = .PaperSizes.Item(m)
                            Exit For
                        End If
                    Next
                End If
                'Risoluzione Stampante
                bFound = False
                ' PrinterResolutionKind values are zero or negative (Custom is 0, Draft to High
                ' are -1 to -4), so a positive number such as 600 never matches here. It falls
                ' through to the X pass and selects the first resolution whose horizontal dpi is
                ' 600.
                For n = 0 To .PrinterResolutions.Count - 1
                    If CInt(.PrinterResolutions(n).Kind) = _
                       CInt(PrinterResolution) Then
                        bFound = True
                        .DefaultPageSettings.PrinterResolution = .PrinterResolutions(n)
                        Exit For
                    End If
                Next
                If Not bFound Then
                    For o = 0 To .PrinterResolutions.Count - 1
                        If .PrinterResolutions(o).X = _
                           CInt(PrinterResolution) Then
                            bFound = True
                            .DefaultPageSettings.PrinterResolution = .PrinterResolutions(o)
                            Exit For
                        End If
                    Next
                End If

                ' Last fallback, so bFound is no longer needed; a value matching no Kind, X or Y
                ' leaves the resolution unchanged.
                If Not bFound Then
                    For p = 0 To .PrinterResolutions.Count - 1
                        If .PrinterResolutions(p).Y = _
                           CInt(PrinterResolution) Then
                            .DefaultPageSettings.PrinterResolution = .PrinterResolutions(p)
                            Exit For
                        End If
                    Next
                End If

                ' Color and orientation are applied on every call, whatever the lookups found.
                .DefaultPageSettings.Color = Color
                .DefaultPageSettings.Landscape = Landscape
            End With
        Catch ex As Exception
            ' The error is reported through mSaleEstimates and then rethrown, so the caller still
            ' sees the failure.
            mSaleEstimates.SendError(ex)
            Throw ex
        End Try

    End Sub


#Region " WINDOWS CONTROLS "
    ''' <summary>
    ''' Hidden from the designer's property grid; it only stores a window handle set at run time.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
     Public Property hWndFrame() As IntPtr
        Get
            Return mhWndFrame
        End Get
        Set(ByVal Value As IntPtr)
            mhWndFrame = Value
        End Set

    End Property

    ''' <summary>
    ''' Same pattern as hWndFrame: a run-time handle, not shown in the designer.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
     Public Property hWndChild() As IntPtr
        Get
            Return mhWndChild
        End Get
        Set(ByVal Value As IntPtr)
            mhWndChild = Value
        End Set

    End Property
#End Region

#Region " MENU' "
    ''' <summary>
    ''' Hides the separator that marks where view entries are inserted in each context menu, plus
    ''' both select-into submenus.
    ''' </summary>
    Public Sub Menu_NoView()
        mnuUserParametersSepView1.Visible = False
        mnuQuantitativeSepView1.Visible = False
        mnuLocationsSepView1.Visible = False
        mnuEstimatedSpecsSepView1.Visible = False
        mnuArticleSepView1.Visible = False
        mnuBuildingContractSepView1.Visible = False
        mnuTechnicalSpecificationSepView1.Visible = False
        mnuContractSepView1.Visible = False
        mnuDimensionSepView1.Visible = False
        mnuVATSSepView1.Visible = False
        mnuQuantitativeSelectInto.Visible = False
        mnuEstimatedSpecsSelectInto.Visible = False
    End Sub

    '
    ' Pulizia menu View
    '
    Public Sub Menu_ClearView()
        ' Resets every view list and the type list so a full rebuild starts empty. IdMenu goes
        ' back to 0, so item names restart at mnuViews_0.
        mViewMenuType = New List(Of ViewType)
        Menu_ClearView(mViewMenuUserParameters, mnuUserParameters)
        Menu_ClearView(mViewMenuQuantity, mnuQuantitative)
        Menu_ClearView(mViewMenuQuantityInto, mnuQuantitativeSelectInto)
        Menu_ClearView(mViewMenuLocations, mnuLocations)
        Menu_ClearView(mViewMenuEstimate, mnuEstimatedSpecs)
        Menu_ClearView(mViewMenuEstimateInto, mnuEstimatedSpecsSelectInto)
        Menu_ClearView(mViewMenuArticle, mnuArticle)
        Menu_ClearView(mViewMenuBuilding, mnuBuildingContract)
        Menu_ClearView(mViewMenuTechnical, mnuTechnicalSpecification)
        Menu_ClearView(mViewMenuContractor, mnuContractor)
        Menu_ClearView(mViewMenuDimension, mnuDimension)
        Menu_ClearView(mViewMenuVAT, mnuVATs)
        IdMenu = 0
    End Sub
    '
    ' Sottrutture men‗
    Private Sub Menu_ClearView(ByRef ThisList As List(Of ToolStripMenuItem), ByRef ThisMenu As ContextMenuStrip)
        Dim ThisMenuView As ToolStripMenuItem
        If ThisList IsNot Nothing Then
            For Each ThisMenuView In ThisList
                ' Only top-level entries are found in Items; entries nested under a parent view
                ' are skipped here but leave the menu together with their removed parent.
                If ThisMenu.Items.Contains(ThisMenuView) Then ThisMenu.Items.Remove(ThisMenuView)
            Next
            ThisList.Clear()
        End If
        ThisList = New List(Of ToolStripMenuItem)
    End Sub
    ''' <summary>
    ''' Same cleanup for a host that is a menu item, such as the select-into submenus, whose
    ''' children live in DropDownItems.
    ''' </summary>
    Private Sub Menu_ClearView(ByRef ThisList As List(Of ToolStripMenuItem), ByRef ThisMenu As ToolStripMenuItem)
        Dim ThisMenuView As ToolStripMenuItem
        If ThisList IsNot Nothing Then
            For Each ThisMenuView In ThisList
                If ThisMenu.DropDownItems.Contains(ThisMenuView) Then ThisMenu.DropDownItems.Remove(ThisMenuView)
            Next
            ThisList.Clear()
        End If
        ThisList = New List(Of ToolStripMenuItem)
    End Sub
    '
    ' Aggiunge una voce menu View
    '
    Public Sub Menu_AddView(ByVal IdParent As Integer, _
                            ByVal Id As Integer, _
                            ByVal Text As String, _
                            ByVal Type As ViewType)

        ' One type is recorded per call, so mViewMenuType's index follows the order in which views
        ' were added.
        mViewMenuType.Add(Type)

        ' Each context menu gets its own ToolStripMenuItem, because an item can belong to only one
        ' owner. IdMenu grows with every item created, so after a reset a first call of type SALE
        ' names its twelve items mnuViews_0 to mnuViews_11.
        Menu_AddView(mViewMenuUserParameters, mnuUserParameters, mnuUserParametersSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuQuantity, mnuQuantitative, mnuQuantitativeSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuLocations, mnuLocations, mnuLocationsSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuEstimate, mnuEstimatedSpecs, mnuEstimatedSpecsSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuArticle, mnuArticle, mnuArticleSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuBuilding, mnuBuildingContract, mnuBuildingContractSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuTechnical, mnuTechnicalSpecification, mnuTechnicalSpecificationSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuContractor, mnuContractor, mnuContractSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuDimension, mnuDimension, mnuDimensionSepView1, IdParent, Id, Text)
        Menu_AddView(mViewMenuVAT, mnuVATs, mnuVATSSepView1, IdParent, Id, Text)
        '
        Select Case Type
            ' Only these four types are offered in the two select-into submenus; other types
            ' appear only in the ordinary view lists.
            Case ViewType.NOT_VIEW, ViewType.KETD, ViewType.HAROMD, ViewType.SALE
                Menu_AddView(mViewMenuQuantityInto, mnuQuantitativeSelectInto, IdParent, Id, Text)
                Menu_AddView(mViewMenuEstimateInto, mnuEstimatedSpecsSelectInto, IdParent, Id, Text)
        End Select
    End Sub
    '
    ' Aggiunge una voce menu View
    '
    Private Sub Menu_AddView(ByRef ThisList As List(Of ToolStripMenuItem), _
                             ByRef cMenu As ContextMenuStrip, _
                             ByRef BeforeMenu As ToolStripSeparator, _
                             ByVal IdParent As Integer, _
                             ByVal Id As Integer, _
                             ByVal Text As String)
        '
        Dim nMenuView As ToolStripMenuItem
        ' The menu is passed with the separator that marks the insertion point; new top-level
        ' items go just above it.
        Dim ParentMenuView As ToolStripMenuItem
        Dim ThisMenuView As ToolStripMenuItem
        'Definizione nuova voce men‗
        nMenuView = New ToolStripMenuItem(Text, Nothing, AddressOf Menu_SendShowView)
        ' Tag holds the view id used for parent lookup, disabling, checking and the message sent
        ' on click.
        nMenuView.Tag = Id
        'Id Menu
        nMenuView.Name = "mnuViews_" & IdMenu
        'Aggiunge una voce menu View quantit…
        '
        IdMenu += 1
        ' IdParent 0 means top level. Inserting at the separator's index keeps views in the order
        ' added: with the separator at 5, the first view goes to 5 and the separator moves to 6,
        ' where the next view is inserted.
        If IdParent = 0 Then
            'Menu principale
            cMenu.Items.Insert(cMenu.Items.IndexOf(BeforeMenu), nMenuView)
        Else
            'Trova sotto menu principale
            ParentMenuView = Nothing
            ' The parent is looked up only among items already added to this same list, so a
            ' parent must be added before its children; with duplicate ids the first one wins.
            For Each ThisMenuView In ThisList
                ' Tag is an Object compared with an Integer, which relies on late-bound
                ' comparison.
                If ThisMenuView.Tag = IdParent Then
                    ParentMenuView = ThisMenuView
                    Exit For
                End If
            Next
            ' An unknown parent id does not fail; the item is placed at top level instead.
            If ParentMenuView Is Nothing Then
                cMenu.Items.Insert(cMenu.Items.IndexOf(BeforeMenu), nMenuView)
            Else
                ParentMenuView.DropDownItems.Add(nMenuView)
            End If
        End If
        'Aggiungo menu alla lista
        ThisList.Add(nMenuView)
        '
    End Sub
    '
    ' Aggiunge una voce menu View
    '
    Private Sub Menu_AddView(ByRef ThisList As List(Of ToolStripMenuItem), _
                             ByRef cMenu As ToolStripMenuItem, _
                             ByVal IdParent As Integer, _
                             ByVal Id As Integer, _
                             ByVal Text As String)
        '
        Dim nMenuView As ToolStripMenuItem
        ' Select-into variant: clicks go to Menu_SendSelectIntoView and top-level items are
        ' appended at the end of the host submenu, since there is no separator.
        Dim ParentMenuView As ToolStripMenuItem
        Dim ThisMenuView As ToolStripMenuItem

        nMenuView = New ToolStripMenuItem(Text, Nothing, AddressOf Menu_SendSelectIntoView)
        nMenuView.Tag = Id
        'Id Menu
        nMenuView.Name = "mnuViews_" & IdMenu
        'Aggiunge una voce menu Report
        '
        IdMenu += 1
        If IdParent = 0 Then
            'Menu principale
            cMenu.DropDownItems.Add(nMenuView)
        Else
            'Trova sotto menu principale
            ParentMenuView = Nothing
            For Each ThisMenuView In ThisList
                If ThisMenuView.Tag = IdParent Then
                    ParentMenuView = ThisMenuView
                    Exit For
                End If
            Next
            If ParentMenuView Is Nothing Then
                cMenu.DropDownItems.Add(nMenuView)
            Else
                ParentMenuView.DropDownItems.Add(nMenuView)
            End If
        End If
        'Aggiungo menu alla lista
        ThisList.Add(nMenuView)
        '
    End Sub
    '
    Public Sub Menu_DisabledView(ByVal Id As Integer)
        ' Covers all twelve lists, including both select-into lists, so an id is disabled wherever
        ' it appears.
        Menu_DisabledView(mViewMenuUserParameters, Id)
        Menu_DisabledView(mViewMenuQuantity, Id)
        Menu_DisabledView(mViewMenuQuantityInto, Id)
        Menu_DisabledView(mViewMenuLocations, Id)
        Menu_DisabledView(mViewMenuEstimate, Id)
        Menu_DisabledView(mViewMenuEstimateInto, Id)
        Menu_DisabledView(mViewMenuArticle, Id)
        Menu_DisabledView(mViewMenuBuilding, Id)
        Menu_DisabledView(mViewMenuTechnical, Id)
        Menu_DisabledView(mViewMenuContractor, Id)
        Menu_DisabledView(mViewMenuDimension, Id)
        Menu_DisabledView(mViewMenuVAT, Id)
    End Sub
    '
    Private Sub Menu_DisabledView(ByRef ThisList As List(Of ToolStripMenuItem), ByVal Id As Integer)
        Dim ThisMenuView As ToolStripMenuItem
        ' Only the first item with the id in each list is changed; a duplicate id stays enabled.
        ' The list must not be Nothing, so Menu_ClearView must have run first.
        For Each ThisMenuView In ThisList
            If ThisMenuView.Tag = Id Then
                ThisMenuView.Enabled = False
                Exit For
            End If
        Next
    End Sub
    '
    Public Sub Menu_CheckedView(ByVal Id As Integer)
        ' Unlike disabling, the select-into lists are not included, so their items are never
        ' checked.
        Menu_CheckedView(mViewMenuUserParameters, Id)
        Menu_CheckedView(mViewMenuQuantity, Id)
        Menu_CheckedView(mViewMenuLocations, Id)
        Menu_CheckedView(mViewMenuEstimate, Id)
        Menu_CheckedView(mViewMenuArticle, Id)
        Menu_CheckedView(mViewMenuBuilding, Id)
        Menu_CheckedView(mViewMenuTechnical, Id)
        Menu_CheckedView(mViewMenuContractor, Id)
        Menu_CheckedView(mViewMenuDimension, Id)
        Menu_CheckedView(mViewMenuVAT, Id)
    End Sub
    '
    Private Sub Menu_CheckedView(ByRef ThisList As List(Of ToolStripMenuItem), ByVal Id As Integer)
        Dim ThisMenuView As ToolStripMenuItem
        ' As with disabling, only the first item carrying the id in each list is checked.
        For Each ThisMenuView In ThisList
            If ThisMenuView.Tag = Id Then
                ThisMenuView.Checked = True
                Exit For
            End If
        Next
    End Sub
    '
    ' Evento Click Menu Report 
    '
    Private Sub Menu_SendShowView(ByVal sender As Object, ByVal e As System.EventArgs)
        '
        Dim cMenuItem As ToolStripMenuItem
        '
        cMenuItem = CType(sender, ToolStripMenuItem)
        ' Errors are shown in a message box and not rethrown, so a failed send does not escape the
        ' click event.
        Try
            'Solo quelli senza tabelle esplose
            If cMenuItem.DropDownItems.Count <> 0 Then Exit Sub
            ' The view id from Tag is passed as the message's wParam, with lParam zero.
            SendMessageToFrame(WM_COMMAND, CInt(cMenuItem.Tag), IntPtr.Zero)
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try


    End Sub
    '
    ' Evento Click Menu Seleziona nella report 
    '
    Private Sub Menu_SendSelectIntoView(ByVal sender As Object, ByVal e As System.EventArgs)
        '
        Dim cMenuItem As ToolStripMenuItem
        '
        cMenuItem = CType(sender, ToolStripMenuItem)
        ' Same leaf-only rule and error handling as Menu_SendShowView.
        Try
            'Solo quelli senza tabelle esplose
            If cMenuItem.DropDownItems.Count <> 0 Then Exit Sub
            ' Differs from the plain view click only in sending message number 1527 instead of
            ' WM_COMMAND.
            SendMessageToFrame(1527, CInt(cMenuItem.Tag), IntPtr.Zero)
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
        '
    End Sub
    'Genera men‗ produzione PDF - 12/11/2014
    Private Sub Menu_CreatePDF()
        ' Templates are searched recursively in a folder under the application directory. Its name
        ' comes from Translator.Translate(52380), or "PDF Form" when that returns an empty string.
        Dim ListPDF() As String
        Dim Folder As String
        Dim i As Integer
        Dim cFormPDF As CreatePDF_Define
        '
        Try
            'Oggetto PDF
            Folder = Translator.Translate(52380)
            '
            If Folder.Length = 0 Then Folder = "PDF Form"
            '
            ListPDF = System.IO.Directory.GetFiles(My.Application.Info.DirectoryPath & "\" & Folder, "*.pdf", IO.SearchOption.AllDirectories)
            ' If the folder does not exist, GetFiles throws, and the empty outer Catch swallows
            ' it, so neither clearing branch runs and the menus stay as they were.
            If Not ListPDF Is Nothing Then
                If ListPDF.Length > 0 Then
                    'Lista modelli
                    Menu_CreatePDF_Clear(False)
                    ' Each file gets its own Try, so one file that CreatePDF_Define rejects is
                    ' reported and skipped without stopping the rest.
                    For i = 0 To CInt(ListPDF.Length - 1)
                        Try
                            'Crea pdf
                            cFormPDF = New CreatePDF_Define(ListPDF(i))
                            'Parametri
                            mnuUserParametersGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            ' All nine submenus get separate items that share the same
                            ' CreatePDF_Define instance as Tag, so GeneratePDF_Click sees one
                            ' definition whichever menu was used. The VAT menu is not given these
                            ' entries.
                            mnuQuantitativeGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuLocationsGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuEstimatedSpecsGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuArticleGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuBuildingContractGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuTechnicalSpecificationGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuContractGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                            mnuDimensionGeneratePDF.DropDownItems.Add(New ToolStripMenuItem(cFormPDF.name, Nothing, AddressOf GeneratePDF_Click) With {.Tag = cFormPDF, .ToolTipText = cFormPDF.ToolTipText})
                        Catch ex As Exception
                            mSaleEstimates.SendError(ex)
                        End Try
                    Next
                    '
                Else
                    Menu_CreatePDF_Clear(True)
                End If
            Else
                Menu_CreatePDF_Clear(True)
            End If
            '
        Catch
        End Try
        '
    End Sub
#End Region

End Class
