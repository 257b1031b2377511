' Exports the materials tables into a zip archive holding one XML file, and imports such an
' archive back into the tables. Export registers one BackgroundWorker per section with a
' Library.Progress dialog. Each DoWork handler builds a detached section element on the Shared
' document when its table exists. After an OK result, Export appends those sections under a
' Materials root, saves a temporary file and zips it. Import unzips that file and checks the
' root's Type, then runs one worker per section that finds its element and adds or updates rows.
' The constructor must run first, since both directions read Shared fields it sets.
Imports System.Xml
Imports System.IO
Imports System.Globalization
Imports System.ComponentModel
Imports Ionic.Zip
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

''' <summary>
''' Most of the state lives in Shared fields that every instance has in common. Creating a second
''' ExpImpXML or disposing one therefore changes what a running Export or Import of another instance
''' reads. The XmlElement section fields are the only per-instance state besides the worker fields.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class ExpImpXML
    Implements IDisposable

    ''' <summary>
    ''' Source of every table read on export and target of every table written on import. Its Plugin
    ''' also supplies the root attributes and the flag handed to the export dialog. Set by the
    ''' constructor and cleared by Dispose.
    ''' </summary>
    Private Shared Materials As Materials_Class
    ''' <summary>
    ''' Path of the zip archive: Export writes it and Import opens it. The constructor rejects
    ''' Nothing as well as an empty path, because Len of Nothing is 0.
    ''' </summary>
    Private Shared FileName As String
    ''' <summary>
    ''' The value -1, cast to the enum, means every table: all rows are exported and so are all link
    ''' sections. Any other value limits export to that table's section plus VATs and Dimensions,
    ''' and limits rows to those in each table's Selections.
    ''' </summary>
    Private Shared SelectionInSelectedTable As TableOfMaterial.Name
    ''' <summary>
    ''' Section elements filled by the export workers. They are created on ThisDocument but not
    ''' attached to it. Export appends each one that is not Nothing under the root after the dialog
    ''' closes, so a section left Nothing is simply absent from the file.
    ''' </summary>
    Protected XmlWorks As XmlElement = Nothing
    Protected XmlArticles As XmlElement = Nothing
    Protected XmlBuildingContract As XmlElement = Nothing
    Protected XmlTechnicalSpecifications As XmlElement = Nothing
    Protected XmlContractors As XmlElement = Nothing
    Protected XmlDimensions As XmlElement = Nothing
    Protected XmlVATs As XmlElement = Nothing
    ''' <summary>
    ''' Link sections. Works_Works follows the Works selection; the four sections that join two
    ''' different tables are filled only when every table is exported and both tables exist.
    ''' </summary>
    Protected XmlWork_Work As XmlElement = Nothing
    Protected XmlWork_Article As XmlElement = Nothing
    Protected XmlWork_TechnicalSpecification As XmlElement = Nothing
    Protected XmlWork_Contractor As XmlElement = Nothing
    Protected XmlArticle_Contractor As XmlElement = Nothing
    ''' <summary>
    ''' Written as the root's Type attribute and compared exactly on import. A file whose root Type
    ''' differs is refused with a translated error that names the archive.
    ''' </summary>
    Public Const TypeDocument As String = "Library of materials"
    ''' <summary>
    ''' Shared between the public methods and the worker handlers. Export builds into it, Import
    ''' loads into it, and every handler reads it. Export and Import set it back to Nothing when
    ''' they finish without error.
    ''' </summary>
    Private Shared ThisDocument As XmlDocument = Nothing
    ''' <summary>
    ''' Number format used for the exported NumberDecimalSeparator attribute and passed to GetDouble
    ''' for every Double column read on import.
    ''' </summary>
    Private Shared Culture As CultureInfo

    ''' <summary>
    ''' Both mandatory arguments are checked before any Shared field is touched. A rejected call
    ''' therefore leaves the fields set by an earlier instance as they were.
    ''' </summary>
    Public Sub New(ByRef mMaterials As Materials_Class, ByVal mFileName As String, ByVal mSelectionInSelectedTable As TableOfMaterial.Name)
        If mMaterials Is Nothing Then Throw New ExceptionTranslated(Library.Translation.Message.MandatoryParameter, "Materials_Class")
        If Len(mFileName) = 0 Then Throw New ExceptionTranslated(Library.Translation.Message.MandatoryParameter, "FileName")
        Materials = mMaterials
        FileName = mFileName
        SelectionInSelectedTable = mSelectionInSelectedTable
        ' InvariantCulture is read-only, so a clone is kept; Import can then change
        ' NumberDecimalSeparator on it without an exception. Each new instance resets the
        ' separator to the invariant one, even after an earlier Import changed it.
        Culture = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
    End Sub

    ''' <summary>
    ''' Materials, ThisDocument and Culture are Shared, so this clears them for every instance.
    ''' FileName and SelectionInSelectedTable keep their values. A later Export or Import reads
    ''' Materials, so it needs a newly constructed instance first.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Materials = Nothing
        ThisDocument = Nothing
        Culture = Nothing
        XmlWorks = Nothing
        XmlArticles = Nothing
        XmlBuildingContract = Nothing
        XmlTechnicalSpecifications = Nothing
        XmlContractors = Nothing
        XmlDimensions = Nothing
        XmlVATs = Nothing
        XmlWork_Work = Nothing
        XmlWork_Article = Nothing
        XmlWork_TechnicalSpecification = Nothing
        XmlWork_Contractor = Nothing
        XmlArticle_Contractor = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region "Export"
    ''' <summary>
    ''' Runs the section workers inside the progress dialog, then assembles, saves and zips the
    ''' document. Errors from any step go to the caller. The temporary file is deleted at the end
    ''' only when saving and zipping have both succeeded.
    ''' </summary>
    Public Sub Export()
        ' Materials.Plugin.MultiThread is the only flag taken from the data; the others are fixed.
        ' The Using block disposes the dialog even when an exception leaves the method below.
        Using Progress As New Library.Progress(GeneralsMat.Translator.Translate(Library.Translation.Message.ExportingDatasInFile), True, True, Materials.Plugin.MultiThread, True)
            Dim bElem As XmlAttribute
            'Create XML document
            ThisDocument = New XmlDocument

            'Create list of workers
            'Works in worker
            ExpWorkerVATs = New BackgroundWorker
            ' VATs and Dimensions get a worker whatever table is selected, so a single-table file
            ' still carries both sections.
            Progress.Add(ExpWorkerVATs, GeneralsMat.Translator.Translate(Library.Translation.Message.Vats))
            ExpWorkerDimensions = New BackgroundWorker
            Progress.Add(ExpWorkerDimensions, GeneralsMat.Translator.Translate(Library.Translation.Message.Dimensions))
            ' A table's worker is created only for -1 or for that table itself. When no worker is
            ' created, the matching section field stays Nothing, and Export leaves that section
            ' out of the file.
            If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) OrElse SelectionInSelectedTable = TableOfMaterial.Name.Contractors Then
                ExpWorkerContractors = New BackgroundWorker
                Progress.Add(ExpWorkerContractors, GeneralsMat.Translator.Translate(Library.Translation.Message.Contractors))
            End If
            If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) OrElse SelectionInSelectedTable = TableOfMaterial.Name.TechnicalSpecifications Then
                ExpWorkerTechnicalSpecifications = New BackgroundWorker
                Progress.Add(ExpWorkerTechnicalSpecifications, GeneralsMat.Translator.Translate(Library.Translation.Message.TechnicalSpecifications))
            End If
            If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) OrElse SelectionInSelectedTable = TableOfMaterial.Name.BuildingContract Then
                ExpWorkerBuildingContract = New BackgroundWorker
                Progress.Add(ExpWorkerBuildingContract, GeneralsMat.Translator.Translate(Library.Translation.Message.BuildingContract))
            End If
            If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) OrElse SelectionInSelectedTable = TableOfMaterial.Name.Articles Then
                ExpWorkerArticles = New BackgroundWorker
                Progress.Add(ExpWorkerArticles, GeneralsMat.Translator.Translate(Library.Translation.Message.Articles))
            End If
            ' Selecting Works also exports the links between works, since both come from
            ' Materials.Works.
            If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) OrElse SelectionInSelectedTable = TableOfMaterial.Name.Works Then
                ExpWorkerWorks = New BackgroundWorker
                Progress.Add(ExpWorkerWorks, GeneralsMat.Translator.Translate(Library.Translation.Message.Works))
                ExpWorkerWork_Work = New BackgroundWorker
                Progress.Add(ExpWorkerWork_Work, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorks))
            End If
            ' The four cross-table link sections are exported only with -1, so they appear in a
            ' file only next to the sections of both tables they join.
            If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) Then
                ExpWorkerWork_Article = New BackgroundWorker
                Progress.Add(ExpWorkerWork_Article, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndArticles))
                ExpWorkerWork_TechnicalSpecification = New BackgroundWorker
                Progress.Add(ExpWorkerWork_TechnicalSpecification, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndTechnicalSpecifications))
                ExpWorkerWork_Contractor = New BackgroundWorker
                Progress.Add(ExpWorkerWork_Contractor, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndContractors))
                ExpWorkerArticle_Contractor = New BackgroundWorker
                Progress.Add(ExpWorkerArticle_Contractor, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenArticlesAndContractors))
            End If

            ' The section fields are read only after an OK result. Otherwise the error recorded in
            ' Progress.Response is rethrown if there is one, and a translated cancellation error
            ' is raised if not; in both cases nothing is written to disk.
            If Progress.ShowDialog() <> DialogResult.OK Then
                If Progress.Response IsNot Nothing AndAlso Progress.Response.Error IsNot Nothing Then Throw Progress.Response.Error
                Throw New ExceptionTranslated(Library.Translation.Message.CancellationRequested)
            End If

            'FillDocument
            'FillPluginAttributes
            Dim xElem As XmlElement = ThisDocument.CreateElement("Materials")

            bElem = ThisDocument.CreateAttribute("Type")
            bElem.Value = TypeDocument
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("Name")
            bElem.Value = Materials.Plugin.Name
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("Version")
            bElem.Value = Materials.Plugin.Version.Major & "." & Materials.Plugin.Version.Minor & "." & Materials.Plugin.Version.Revision
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("SymbolePrice")
            bElem.Value = Materials.Plugin.SymbolePrice
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("ArroundPrice")
            bElem.Value = Materials.Plugin.ArroundPrice.Arround
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("ArroundQuantity")
            bElem.Value = Materials.Plugin.ArroundQuantity.DefaultArround
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("ArroundRate")
            bElem.Value = Materials.Plugin.ArroundRate.Arround
            xElem.Attributes.Append(bElem)

            bElem = ThisDocument.CreateAttribute("NumberDecimalSeparator")
            ' ToXML writes Doubles with a point, and this attribute tells Import which separator
            ' to set on Culture when reading them back. For a newly constructed instance the
            ' cloned invariant culture gives a point.
            bElem.Value = Culture.NumberFormat.NumberDecimalSeparator
            xElem.Attributes.Append(bElem)

            ' Link sections are appended before the table sections. Import searches the root's
            ' children by name, so this order does not matter when reading.
            If XmlArticle_Contractor IsNot Nothing Then xElem.AppendChild(XmlArticle_Contractor)
            If XmlWork_Contractor IsNot Nothing Then xElem.AppendChild(XmlWork_Contractor)
            If XmlWork_TechnicalSpecification IsNot Nothing Then xElem.AppendChild(XmlWork_TechnicalSpecification)
            If XmlWork_Article IsNot Nothing Then xElem.AppendChild(XmlWork_Article)
            If XmlWork_Work IsNot Nothing Then xElem.AppendChild(XmlWork_Work)

            If XmlVATs IsNot Nothing Then xElem.AppendChild(XmlVATs)
            If XmlDimensions IsNot Nothing Then xElem.AppendChild(XmlDimensions)
            If XmlContractors IsNot Nothing Then xElem.AppendChild(XmlContractors)
            If XmlTechnicalSpecifications IsNot Nothing Then xElem.AppendChild(XmlTechnicalSpecifications)
            If XmlBuildingContract IsNot Nothing Then xElem.AppendChild(XmlBuildingContract)
            If XmlArticles IsNot Nothing Then xElem.AppendChild(XmlArticles)
            If XmlWorks IsNot Nothing Then xElem.AppendChild(XmlWorks)
            ' The root is attached only now. Until here, the sections existed as detached elements
            ' created by the shared document.
            ThisDocument.AppendChild(xElem)

            'Delete temporaire file if exist
            Dim FichierTemporaire As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\Materials.xml"
            ' A failed delete is ignored. If the old file really cannot be replaced, the Save
            ' below raises the error instead.
            Try
                File.Delete(FichierTemporaire)
            Catch ex As Exception
            End Try

            'Create file temporaire
            ThisDocument.Save(FichierTemporaire)
            ' From here on, only the saved file is used: the archive is built from disk, not from
            ' the document.
            ThisDocument = Nothing 'Close temporaire file

            'Copy temporaire file in file archive
            Using ExportZip As New ZipFile
                ' BestCompression gives the smallest archive at the cost of compression time.
                ExportZip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                'Add file
                With ExportZip
                    ' The file is added under the archive root path given as the second argument.
                    ' Import later reads it back by the entry name Materials.xml.
                    .AddFile(FichierTemporaire, "\")
                    'Save file zip
                    .Save(FileName)
                End With
            End Using

            'Delete temporaire file
            File.Delete(FichierTemporaire)
        End Using
    End Sub

#Region "Workers"

#Region " ExpWorkerWorks "

    ''' <summary>
    ''' Worker for the Works section. WithEvents together with the Handles clause binds
    ''' ExpWorkerWorks_DoWork to it, so the handler runs when RunWorkerAsync is called on this
    ''' worker.
    ''' </summary>
    Private WithEvents ExpWorkerWorks As BackgroundWorker

    ''' <summary>
    ''' If cancellation is already pending, the handler returns before ReportProgress(100), so this
    ''' worker's bar stays where it was.
    ''' </summary>
    Private Sub ExpWorkerWorks_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWorks.DoWork
        If ExpWorkerWorks.CancellationPending Then Exit Sub
        'Works
        If Materials.Works IsNot Nothing Then
            ' CreateElement only creates the element; it stays detached until Export appends it.
            ' If Materials.Works is Nothing, the field stays Nothing and the Works section is left
            ' out.
            XmlWorks = ThisDocument.CreateElement("Works")
            ToXML("Work", Materials.Works.sData, Materials.Works.Selections, XmlWorks, ExpWorkerWorks, e)
        End If
        ' Reported even when the table is Nothing or empty, so the worker ends at 100% unless it
        ' was cancelled at the start or ToXML threw.
        ExpWorkerWorks.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerArticles "

    ''' <summary>
    ''' Worker for the Articles section; every exported row becomes an Article element.
    ''' </summary>
    Private WithEvents ExpWorkerArticles As BackgroundWorker

    ''' <summary>
    ''' An exception thrown inside ToXML is not caught here. BackgroundWorker catches it and reports
    ''' it as the error of this worker when it completes.
    ''' </summary>
    Private Sub ExpWorkerArticles_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerArticles.DoWork
        If ExpWorkerArticles.CancellationPending Then Exit Sub
        'Articles
        If Materials.Articles IsNot Nothing Then
            ' The section is created only when the table exists, so an Articles section in a file
            ' may still hold no rows if the table is empty or nothing is selected.
            XmlArticles = ThisDocument.CreateElement("Articles")
            ToXML("Article", Materials.Articles.sData, Materials.Articles.Selections, XmlArticles, ExpWorkerArticles, e)
        End If
        ExpWorkerArticles.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerBuildingContract "

    ''' <summary>
    ''' Worker for the building contract section.
    ''' </summary>
    Private WithEvents ExpWorkerBuildingContract As BackgroundWorker

    Private Sub ExpWorkerBuildingContract_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerBuildingContract.DoWork
        If ExpWorkerBuildingContract.CancellationPending Then Exit Sub
        'BuildingContracts
        If Materials.BuildingContract IsNot Nothing Then
            XmlBuildingContract = ThisDocument.CreateElement("BuildingContract")
            ' Rows here are named BuildingContract_Line. FromXML does not check row names: it
            ' reads every child of the section.
            ToXML("BuildingContract_Line", Materials.BuildingContract.sData, Materials.BuildingContract.Selections, XmlBuildingContract, ExpWorkerBuildingContract, e)
        End If
        ExpWorkerBuildingContract.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerTechnicalSpecifications "

    ''' <summary>
    ''' Worker for the technical specifications section.
    ''' </summary>
    Private WithEvents ExpWorkerTechnicalSpecifications As BackgroundWorker

    Private Sub ExpWorkerTechnicalSpecifications_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerTechnicalSpecifications.DoWork
        If ExpWorkerTechnicalSpecifications.CancellationPending Then Exit Sub
        'TechnicalSpecifications
        If Materials.TechnicalSpecifications IsNot Nothing Then
            XmlTechnicalSpecifications = ThisDocument.CreateElement("TechnicalSpecifications")
            ' Rows carry the same name as their section, TechnicalSpecifications. Import is not
            ' affected, because it takes all children of the section whatever their names.
            ToXML("TechnicalSpecifications", Materials.TechnicalSpecifications.sData, Materials.TechnicalSpecifications.Selections, XmlTechnicalSpecifications, ExpWorkerTechnicalSpecifications, e)
        End If
        ExpWorkerTechnicalSpecifications.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerContractors "

    ''' <summary>
    ''' Worker for the Contractors section.
    ''' </summary>
    Private WithEvents ExpWorkerContractors As BackgroundWorker

    ''' <summary>
    ''' The Handles clause is what binds this method to ExpWorkerContractors; the method's name
    ''' plays no part in it.
    ''' </summary>
    Private Sub WorkContractors_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerContractors.DoWork
        If ExpWorkerContractors.CancellationPending Then Exit Sub
        'Contractors
        If Materials.Contractors IsNot Nothing Then
            XmlContractors = ThisDocument.CreateElement("Contractors")
            ToXML("Contractor", Materials.Contractors.sData, Materials.Contractors.Selections, XmlContractors, ExpWorkerContractors, e)
        End If
        ExpWorkerContractors.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerDimensions "

    ''' <summary>
    ''' Worker for the Dimensions section, created for every export.
    ''' </summary>
    Private WithEvents ExpWorkerDimensions As BackgroundWorker

    Private Sub ExpWorkerDimensions_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerDimensions.DoWork
        If ExpWorkerDimensions.CancellationPending Then Exit Sub
        'Dimensions
        If Materials.Dimensions IsNot Nothing Then
            XmlDimensions = ThisDocument.CreateElement("Dimensions")
            ' With a single table selected, Dimensions rows are written only if they are listed in
            ' Materials.Dimensions.Selections, because ToXML then filters each table on its own
            ' selections.
            ToXML("Dimension", Materials.Dimensions.sData, Materials.Dimensions.Selections, XmlDimensions, ExpWorkerDimensions, e)
        End If
        ExpWorkerDimensions.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerVATs "

    ''' <summary>
    ''' Worker for the VATs section, created for every export.
    ''' </summary>
    Private WithEvents ExpWorkerVATs As BackgroundWorker

    Private Sub ExpWorkerVATs_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerVATs.DoWork
        If ExpWorkerVATs.CancellationPending Then Exit Sub
        'VATs
        If Materials.VATs IsNot Nothing Then
            XmlVATs = ThisDocument.CreateElement("VATs")
            ' VATs go through ToXMLWithCodeInInteger, which writes no code-format attributes and
            ' no Level or IsFolder. It filters on the VAT selections alone: with Selections
            ' Nothing, every VAT row is written, even in a single-table export.
            ToXMLWithCodeInInteger("VAT", Materials.VATs.sData, Materials.VATs.Selections, ThisDocument, XmlVATs, ExpWorkerVATs, e)
        End If
        ExpWorkerVATs.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerWork_Work "

    ''' <summary>
    ''' Worker for the links between works.
    ''' </summary>
    Private WithEvents ExpWorkerWork_Work As BackgroundWorker

    Private Sub ExpWorkerWork_Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_Work.DoWork
        If ExpWorkerWork_Work.CancellationPending Then Exit Sub
        'Work_Work
        If Materials.Works IsNot Nothing Then
            XmlWork_Work = ThisDocument.CreateElement("Works_Works")
            ' Each link becomes a Work_Work element whose Id and Id2 attributes hold the codes of
            ' the two works.
            ToXMLLinks("Work", "Work", Materials.Works.sDataWorksLink, XmlWork_Work, ExpWorkerWork_Work, e)
        End If
        ExpWorkerWork_Work.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerWork_Article "

    Private WithEvents ExpWorkerWork_Article As BackgroundWorker

    ''' <summary>
    ''' Worker for the links between works and articles.
    ''' </summary>
    Private Sub ExpWorkerWork_Article_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_Article.DoWork
        If ExpWorkerWork_Article.CancellationPending Then Exit Sub
        'Works_Articles
        If Materials.Works IsNot Nothing AndAlso Materials.Articles IsNot Nothing Then
            XmlWork_Article = ThisDocument.CreateElement("Works_Articles")
            ' Runs only when both tables exist. The link rows come from the Works table's article
            ' link data, not from Materials.Articles.
            ToXMLLinks("Work", "Article", Materials.Works.sDataArticlesLink, XmlWork_Article, ExpWorkerWork_Article, e)
        End If
        ExpWorkerWork_Article.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerWork_TechnicalSpecification "

    Private WithEvents ExpWorkerWork_TechnicalSpecification As BackgroundWorker

    ''' <summary>
    ''' Worker for the links between works and technical specifications.
    ''' </summary>
    Private Sub ExpWorkerWork_TechnicalSpecification_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_TechnicalSpecification.DoWork
        If ExpWorkerWork_TechnicalSpecification.CancellationPending Then Exit Sub
        'Works_TechnicalSpecifications
        If Materials.Works IsNot Nothing AndAlso Materials.TechnicalSpecifications IsNot Nothing Then
            XmlWork_TechnicalSpecification = ThisDocument.CreateElement("Works_TechnicalSpecifications")
            ' Needs both Works and TechnicalSpecifications; rows are named
            ' Work_TechnicalSpecification.
            ToXMLLinks("Work", "TechnicalSpecification", Materials.Works.sDataTechnicalSpecificationsLink, XmlWork_TechnicalSpecification, ExpWorkerWork_TechnicalSpecification, e)
        End If
        ExpWorkerWork_TechnicalSpecification.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerWork_Contractor "

    Private WithEvents ExpWorkerWork_Contractor As BackgroundWorker

    ''' <summary>
    ''' Worker for the links between works and contractors.
    ''' </summary>
    Private Sub ExpWorkerWork_Contractor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_Contractor.DoWork
        If ExpWorkerWork_Contractor.CancellationPending Then Exit Sub
        'Works_Contractors
        If Materials.Works IsNot Nothing AndAlso Materials.Contractors IsNot Nothing Then
            XmlWork_Contractor = ThisDocument.CreateElement("Works_Contractors")
            ' Needs both Works and Contractors; the rows come from
            ' Materials.Works.sDataContractorsLink.
            ToXMLLinks("Work", "Contractor", Materials.Works.sDataContractorsLink, XmlWork_Contractor, ExpWorkerWork_Contractor, e)
        End If
        ExpWorkerWork_Contractor.ReportProgress(100)
    End Sub

#End Region

#Region " ExpWorkerArticle_Contractor "

    Private WithEvents ExpWorkerArticle_Contractor As BackgroundWorker

    ''' <summary>
    ''' Worker for the links between articles and contractors.
    ''' </summary>
    Private Sub ExpWorkerArticle_Contractor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerArticle_Contractor.DoWork
        If ExpWorkerArticle_Contractor.CancellationPending Then Exit Sub
        'Articles_Contractors
        If Materials.Articles IsNot Nothing AndAlso Materials.Contractors IsNot Nothing Then
            XmlArticle_Contractor = ThisDocument.CreateElement("Articles_Contractors")
            ' The only link section taken from Materials.Articles rather than Materials.Works.
            ToXMLLinks("Article", "Contractor", Materials.Articles.sDataContractorsLink, XmlArticle_Contractor, ExpWorkerArticle_Contractor, e)
        End If
        ExpWorkerArticle_Contractor.ReportProgress(100)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Writes one table into mxElem: first the three code attributes, then one child per exported
    ''' row in the order of sData.Keys. Each row carries Id, Level and IsFolder attributes and one
    ''' child element per column. Worker and e carry progress and cancellation back to the
    ''' BackgroundWorker that called it.
    ''' </summary>
    Private Shared Sub ToXML(ByVal NameTable As String, ByRef sData As ITable1, ByRef mSelections As SelectionsDefinition, ByRef mxElem As XmlElement, ByRef Worker As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Worker.ReportProgress(0)
        Dim bElem As XmlAttribute
        'Data
        'Data code format
        bElem = ThisDocument.CreateAttribute("CodeFormat")
        bElem.Value = sData.CodeFormat
        mxElem.Attributes.Append(bElem)

        'Data code delimitation
        bElem = ThisDocument.CreateAttribute("CodeDelimitation")
        bElem.Value = sData.CodeDelimitation
        mxElem.Attributes.Append(bElem)

        'Data Auto Resize code format
        bElem = ThisDocument.CreateAttribute("AutoResizeCodeFormat")
        bElem.Value = sData.AutoResizeCodeFormat
        mxElem.Attributes.Append(bElem)

        ' An empty table ends here, with attributes but no row elements.
        If sData.Count = 0 Then Exit Sub

        'Data columns
        Dim KeysColumns As String() = sData.Columns.KeysAll

        'Data rows
        Dim Query As String()
        Query = sData.Keys
        If Query IsNot Nothing AndAlso Query.Length > 0 Then
            For iRow As Integer = 0 To Query.Length - 1
                ' With -1 every row is written. Otherwise only rows whose key is in mSelections
                ' are written, and none at all when mSelections is Nothing.
                If SelectionInSelectedTable = CType(-1, TableOfMaterial.Name) OrElse (mSelections IsNot Nothing AndAlso mSelections.ContainsKey(Query(iRow))) Then
                    ' IsFolder is worked out from the whole key list and the row's position in it,
                    ' not from the row alone.
                    Dim IsFolder As Boolean = Generals.IsFolder(Query, iRow, sData.CodeDelimitation)
                    ' The Row is disposed at the end of each pass, including the pass that leaves
                    ' the loop on cancellation.
                    Using aRow As Row = sData.Rows(Query(iRow))
                        Dim xRow As XmlElement = ThisDocument.CreateElement(NameTable)
                        bElem = ThisDocument.CreateAttribute("Id")
                        bElem.Value = Query(iRow)
                        xRow.Attributes.Append(bElem)
                        bElem = ThisDocument.CreateAttribute("Level")
                        ' Level and IsFolder are written for readers of the file; FromXML reads
                        ' only Id and the column elements.
                        bElem.Value = Generals.GetLevelCode(Query(iRow), sData.CodeDelimitation)
                        xRow.Attributes.Append(bElem)
                        bElem = ThisDocument.CreateAttribute("IsFolder")
                        bElem.Value = IsFolder
                        xRow.Attributes.Append(bElem)
                        'Values of rows of this table all columns that coming
                        For iCol As Integer = 0 To KeysColumns.Length - 1
                            ' A column with no value still gets an empty element, so every row
                            ' holds one element per column. On import, an empty element becomes 0,
                            ' False or 0.0 for numbers and Booleans, adds no entry for a date, and
                            ' becomes an empty string for text.
                            Dim xVal As XmlElement = ThisDocument.CreateElement(KeysColumns(iCol))
                            If aRow.Item(KeysColumns(iCol)) IsNot Nothing Then
                                ' The column type is read by position, so KeysAll has to list the
                                ' keys in the same order as Columns.
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Double
                                        ' A Double's ToString uses the current culture, and a
                                        ' comma becomes a point. For example, 1234.5 under a
                                        ' French culture gives "1234,5", which is written as
                                        ' "1234.5".
                                        xVal.InnerXml = Replace(aRow.Item(KeysColumns(iCol)).ToString, ",", ".")
                                    Case ColumnTypeDefinition.Integer
                                        xVal.InnerXml = (aRow.Item(KeysColumns(iCol))).ToString
                                    Case ColumnTypeDefinition.Boolean
                                        ' CInt(True) is -1 in Visual Basic, so the file holds -1
                                        ' or 0. On import, CBool reads either value back.
                                        xVal.InnerXml = CInt(aRow.Item(KeysColumns(iCol)))
                                    Case ColumnTypeDefinition.Date
                                        ' The value is written with CStr, so the file holds
                                        ' the date in the current culture's format.
                                        xVal.InnerXml = CStr(CDate(aRow.Item(KeysColumns(iCol))))
                                    Case Else
                                        ' Text is escaped because InnerXml parses its value as
                                        ' markup. "A<B & C" becomes "A&lt;B &amp; C" and is stored
                                        ' as plain text, not as an element.
                                        xVal.InnerXml = ConvertSymboleTexteInHTML(aRow.Item(KeysColumns(iCol)))
                                End Select
                            End If
                            xRow.AppendChild(xVal)
                        Next

                        mxElem.AppendChild(xRow)

                        ' Progress uses the row's index among all keys, including rows the
                        ' selection skips. With 8 keys, the fourth row (iRow 3) gives 37.5, which
                        ' becomes 38 when converted to Integer.
                        Worker.ReportProgress(iRow / Query.Length * 100)
                        ' Cancellation is checked after the row has been appended, so the current
                        ' row stays in the section and the loop stops. Setting e.Cancel marks the
                        ' worker's run as cancelled.
                        If Worker.CancellationPending Then
                            e.Cancel = True
                            Exit For
                        End If
                    End Using
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Like ToXML, but for tables keyed by plain codes: no code-format attributes and no Level or
    ''' IsFolder. The document is passed in as a parameter, and its name hides the Shared
    ''' ThisDocument inside this method.
    ''' </summary>
    Public Shared Sub ToXMLWithCodeInInteger(ByVal NameTable As String, ByRef sData As ITable1, ByRef mSelections As SelectionsDefinition, ByRef ThisDocument As XmlDocument, ByRef mxElem As XmlElement, ByRef Worker As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Worker.ReportProgress(0)

        Dim bElem As XmlAttribute
        ' An empty table leaves mxElem with no attributes and no children.
        If sData.Count = 0 Then Exit Sub

        'Data columns
        Dim KeysColumns As String() = sData.Columns.KeysAll

        'Data rows
        Dim Query As String()
        ' Keys is used without a Nothing test, so it has to return an array whenever Count is not
        ' zero.
        Query = sData.Keys
        For iRow As Integer = 0 To Query.Length - 1
            ' Here the only filter is mSelections: Nothing exports every row, and otherwise only
            ' selected keys are exported, whatever SelectionInSelectedTable holds.
            If mSelections Is Nothing OrElse mSelections.ContainsKey(Query(iRow)) Then
                Using aRow As Row = sData.Rows(Query(iRow))
                    Dim xRow As XmlElement = ThisDocument.CreateElement(NameTable)
                    bElem = ThisDocument.CreateAttribute("Id")
                    bElem.Value = Query(iRow)
                    xRow.Attributes.Append(bElem)
                    'Values of rows of this table all columns that coming
                    For iCol As Integer = 0 To KeysColumns.Length - 1
                        Dim xVal As XmlElement = ThisDocument.CreateElement(KeysColumns(iCol))
                        If aRow.Item(KeysColumns(iCol)) IsNot Nothing Then
                            ' Values are converted by the same rules as in ToXML, so FromXMLVAT
                            ' can read them back with the same parsing.
                            Select Case sData.Columns(iCol).Type
                                Case ColumnTypeDefinition.Double
                                    xVal.InnerXml = Replace(aRow.Item(KeysColumns(iCol)).ToString, ",", ".")
                                Case ColumnTypeDefinition.Integer
                                    xVal.InnerXml = (aRow.Item(KeysColumns(iCol))).ToString
                                Case ColumnTypeDefinition.Boolean
                                    xVal.InnerXml = CInt(aRow.Item(KeysColumns(iCol)))
                                Case ColumnTypeDefinition.Date
                                    xVal.InnerXml = CStr(CDate(aRow.Item(KeysColumns(iCol))))
                                Case Else
                                    xVal.InnerXml = ConvertSymboleTexteInHTML(aRow.Item(KeysColumns(iCol)))
                            End Select
                        End If
                        xRow.AppendChild(xVal)
                    Next

                    mxElem.AppendChild(xRow)

                    ' Rows skipped by the selection report nothing, so the bar jumps from one
                    ' selected row to the next.
                    Worker.ReportProgress(iRow / Query.Length * 100)
                    If Worker.CancellationPending Then
                        e.Cancel = True
                        Exit For
                    End If
                End Using
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes every link of a two-key table, one element per link, named from both table names:
    ''' "Work" and "Article" give Work_Article. Unlike the other writers, it uses the Shared
    ''' ThisDocument and has no selection filter.
    ''' </summary>
    Public Shared Sub ToXMLLinks(ByVal NameTable As String, ByVal NameTable2 As String, ByRef sData As ITable2, ByRef mxElem As XmlElement, ByRef Worker As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Worker.ReportProgress(0)

        Dim bElem As XmlAttribute

        ' A Nothing link table leaves the section empty. Only the 0% report is made here, and the
        ' calling handler then reports 100%.
        If sData IsNot Nothing Then

            If sData.Count = 0 Then Exit Sub

            'Data columns
            Dim KeysColumns As String() = sData.Columns.KeysAll
            'Data rows
            Dim Query As KeyDefinition2()
            ' Each key holds both codes, and the row is fetched with the pair.
            Query = sData.Keys
            For iRow As Integer = 0 To Query.Length - 1
                Using aRow As Row = sData.Rows(Query(iRow).Code, Query(iRow).Code2)
                    Dim xRow As XmlElement = ThisDocument.CreateElement(NameTable & "_" & NameTable2)
                    bElem = ThisDocument.CreateAttribute("Id")
                    ' Id and Id2 carry the two codes exactly as the table stores them, each in its
                    ' own table's delimitation.
                    bElem.Value = Query(iRow).Code
                    xRow.Attributes.Append(bElem)
                    bElem = ThisDocument.CreateAttribute("Id2")
                    bElem.Value = Query(iRow).Code2
                    xRow.Attributes.Append(bElem)
                    'Values of rows of this table all columns that coming
                    For iCol As Integer = 0 To KeysColumns.Length - 1
                        Dim xVal As XmlElement = ThisDocument.CreateElement(KeysColumns(iCol))
                        If aRow.Item(KeysColumns(iCol)) IsNot Nothing Then
                            Select Case sData.Columns(iCol).Type
                                Case ColumnTypeDefinition.Double
                                    xVal.InnerXml = Replace(aRow.Item(KeysColumns(iCol)).ToString, ",", ".")
                                Case ColumnTypeDefinition.Integer
                                    xVal.InnerXml = aRow.Item(KeysColumns(iCol)).ToString
                                Case ColumnTypeDefinition.Boolean
                                    xVal.InnerXml = CInt(aRow.Item(KeysColumns(iCol)))
                                Case ColumnTypeDefinition.Date
                                    xVal.InnerXml = CStr(CDate(aRow.Item(KeysColumns(iCol))))
                                Case Else
                                    xVal.InnerXml = ConvertSymboleTexteInHTML(aRow.Item(KeysColumns(iCol)))
                            End Select
                        End If
                        xRow.AppendChild(xVal)
                    Next

                    mxElem.AppendChild(xRow)

                    ' iRow starts at 0, so the last link reports just under 100: the tenth of 10
                    ' links gives 90. The handler's own ReportProgress(100) then completes the
                    ' bar.
                    Worker.ReportProgress(iRow / Query.Length * 100)
                    If Worker.CancellationPending Then
                        e.Cancel = True
                        Exit For
                    End If
                End Using
            Next
        End If

    End Sub

    ''' <summary>
    ''' Prepares text for InnerXml by escaping the markup characters and normalising line breaks.
    ''' Nothing and an empty string both return "".
    ''' </summary>
    Private Shared Function ConvertSymboleTexteInHTML(ByVal Texte As String) As String
        If Len(Texte) = 0 Then Return ""

        ' "&" must be replaced first. Otherwise the "&" of each "&lt;", "&gt;" or "&quot;"
        ' produced below would be escaped again, for example into "&amp;lt;".
        Texte = Replace(Texte, "&", "&amp;")
        ' &quot; is valid markup for a quote, so InnerXml stores a plain quote character.
        Texte = Replace(Texte, """", "&quot;")
        Texte = Replace(Texte, "<", "&lt;")
        Texte = Replace(Texte, ">", "&gt;")
        'On Windows (even in .NET) a new line is defined by \r\n
        Texte = Replace(Texte, vbCr, "") 'Ignore any returns
        Texte = Replace(Texte, vbLf, vbCrLf) 'Line feeds are returns
        ' A vertical tab is not a legal XML 1.0 character, so it is removed before the text is
        ' parsed as markup.
        Texte = Replace(Texte, vbVerticalTab, "") 'ignore any vertical tabs

        Return Texte
    End Function

#End Region

#Region "Import"

    ''' <summary>
    ''' Shared option read by the import workers; Import sets it before they start. ErazeBefore
    ''' empties a table before loading, UpdateOnly never adds, AddOnly never updates, and any other
    ''' value both adds and updates.
    ''' </summary>
    Private Shared ImportXmlOption As frmImportXML.XmlImportOption = frmImportXML.XmlImportOption.ErazeBefore
    ''' <summary>
    ''' When True, a table other than Dimensions takes the delimitation, format and auto-resize
    ''' setting stored on the file's section. This happens only right after an ErazeBefore erase of
    ''' that table.
    ''' </summary>
    Private Shared ImportXmlFormatCodes As Boolean = False

    ''' <summary>
    ''' Loads the archive named in the constructor into the tables. The dialog's fourth flag, which
    ''' Export takes from Materials.Plugin.MultiThread, is fixed to True here.
    ''' </summary>
    Public Sub Import(ByVal mImportXmlOption As frmImportXML.XmlImportOption, ByVal mImportXmlFormatCodes As Boolean)
        ImportXmlOption = mImportXmlOption
        ImportXmlFormatCodes = mImportXmlFormatCodes
        Using Progress As New Library.Progress(GeneralsMat.Translator.Translate(Library.Translation.Message.ImportingZIPFileData), True, True, True, False)
            Dim FichierTemporaire As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\Materials.xml"
            ' FileMode.Create truncates any earlier temporary file, so no delete is needed first
            ' as it is on export.
            Using Byte1 As Stream = File.Open(FichierTemporaire, FileMode.Create)
                Using ExportZip1 As New ZipFile(FileName)
                    ' The entry has to be named Materials.xml, as Export writes it; the archive
                    ' indexer looks it up by that name.
                    ExportZip1("Materials.xml").Extract(Byte1)
                End Using
                ' The stream is closed before XmlDocument.Load opens the same path.
                Byte1.Close()
            End Using

            ThisDocument = New XmlDocument
            ' With no resolver, external DTDs or entities named in the file are not fetched while
            ' loading.
            ThisDocument.XmlResolver = Nothing
            ThisDocument.Load(FichierTemporaire)

            ' The root needs a Type attribute equal to TypeDocument. A different value raises the
            ' translated error that names the archive.
            If ThisDocument.FirstChild.Attributes("Type").Value <> TypeDocument Then
                Throw New ExceptionTranslated(Library.Translation.Message.SpecifiedDocumentIsntOfTypeMaterials, FileName)
            End If

            ' Only a one-character separator is applied; a missing or longer value keeps Culture
            ' as it is. For example, a file that states "," makes Culture, which is handed to
            ' GetDouble for every Double column, use "," as its decimal separator.
            If ThisDocument.FirstChild.Attributes("NumberDecimalSeparator") IsNot Nothing AndAlso ThisDocument.FirstChild.Attributes("NumberDecimalSeparator").Value.Length = 1 Then
                Culture.NumberFormat.NumberDecimalSeparator = ThisDocument.FirstChild.Attributes("NumberDecimalSeparator").Value
            End If

            'Create list of workers
            'Works in worker
            ImpWorkerVATs = New BackgroundWorker
            ' Every section gets an import worker, whatever the file holds. A worker whose section
            ' is absent from the file changes nothing.
            Progress.Add(ImpWorkerVATs, GeneralsMat.Translator.Translate(Library.Translation.Message.Vats))
            ImpWorkerDimensions = New BackgroundWorker
            Progress.Add(ImpWorkerDimensions, GeneralsMat.Translator.Translate(Library.Translation.Message.Dimensions))
            ImpWorkerContractors = New BackgroundWorker
            Progress.Add(ImpWorkerContractors, GeneralsMat.Translator.Translate(Library.Translation.Message.Contractors))
            ImpWorkerTechnicalSpecifications = New BackgroundWorker
            Progress.Add(ImpWorkerTechnicalSpecifications, GeneralsMat.Translator.Translate(Library.Translation.Message.TechnicalSpecifications))
            ImpWorkerBuildingContract = New BackgroundWorker
            Progress.Add(ImpWorkerBuildingContract, GeneralsMat.Translator.Translate(Library.Translation.Message.BuildingContract))
            ImpWorkerArticles = New BackgroundWorker
            Progress.Add(ImpWorkerArticles, GeneralsMat.Translator.Translate(Library.Translation.Message.Articles))
            ImpWorkerWorks = New BackgroundWorker
            Progress.Add(ImpWorkerWorks, GeneralsMat.Translator.Translate(Library.Translation.Message.Works))
            ImpWorkerWork_Work = New BackgroundWorker
            Progress.Add(ImpWorkerWork_Work, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorks))
            ImpWorkerWork_Article = New BackgroundWorker
            Progress.Add(ImpWorkerWork_Article, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndArticles))
            ImpWorkerWork_TechnicalSpecification = New BackgroundWorker
            Progress.Add(ImpWorkerWork_TechnicalSpecification, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndTechnicalSpecifications))
            ImpWorkerWork_Contractor = New BackgroundWorker
            Progress.Add(ImpWorkerWork_Contractor, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndContractors))
            ImpWorkerArticle_Contractor = New BackgroundWorker
            Progress.Add(ImpWorkerArticle_Contractor, GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenArticlesAndContractors))

            ' On a result other than OK, the error held in Progress.Response is rethrown if there
            ' is one, and a translated cancellation error is raised if not. In that case Refesh
            ' below is skipped and ThisDocument keeps the loaded document.
            If Progress.ShowDialog() <> DialogResult.OK Then
                If Progress.Response IsNot Nothing AndAlso Progress.Response.Error IsNot Nothing Then Throw Progress.Response.Error
                Throw New ExceptionTranslated(Library.Translation.Message.CancellationRequested)
            End If
        End Using

        ' Reached only after an OK result: the document is released and the materials object is
        ' refreshed with the imported data.
        ThisDocument = Nothing
        Materials.Refesh()
    End Sub

#Region "Workers"

#Region " ImpWorkerWorks "

    ''' <summary>
    ''' Worker for importing the Works section.
    ''' </summary>
    Private WithEvents ImpWorkerWorks As BackgroundWorker

    Private Sub ImpWorkWorks_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerWorks.DoWork
        If ImpWorkerWorks.CancellationPending Then Exit Sub
        'Works
        If Materials.Works IsNot Nothing Then
            ' Each child of the root is cast to XmlElement, so the root must hold only elements; a
            ' comment or text node there raises InvalidCastException. Only the first section named
            ' Works is read.
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Works" Then
                    ' The translated table name is used only in the error messages that FromXML
                    ' raises.
                    FromXML(GeneralsMat.Translator.Translate(Library.Translation.Message.Works), Materials.Works.sData, ThisElement, ImpWorkerWorks, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerWorks.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerArticles "

    Private WithEvents ImpWorkerArticles As BackgroundWorker

    Private Sub ImpWorkerArticles_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerArticles.DoWork
        If ImpWorkerArticles.CancellationPending Then Exit Sub
        'Articles
        If Materials.Articles IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Articles" Then
                    FromXML(GeneralsMat.Translator.Translate(Library.Translation.Message.Articles), Materials.Articles.sData, ThisElement, ImpWorkerArticles, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerArticles.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerBuildingContract "

    Private WithEvents ImpWorkerBuildingContract As BackgroundWorker

    Private Sub ImpWorkerBuildingContract_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerBuildingContract.DoWork
        If ImpWorkerBuildingContract.CancellationPending Then Exit Sub
        'BuildingContracts
        If Materials.BuildingContract IsNot Nothing Then
            ' The section is found by its exact element name; the names of its row elements are
            ' not checked.
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "BuildingContract" Then
                    FromXML(GeneralsMat.Translator.Translate(Library.Translation.Message.BuildingContract), Materials.BuildingContract.sData, ThisElement, ImpWorkerBuildingContract, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerBuildingContract.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerTechnicalSpecifications "

    Private WithEvents ImpWorkerTechnicalSpecifications As BackgroundWorker

    Private Sub ImpWorkerTechnicalSpecifications_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerTechnicalSpecifications.DoWork
        If ImpWorkerTechnicalSpecifications.CancellationPending Then Exit Sub
        'TechnicalSpecifications
        If Materials.TechnicalSpecifications IsNot Nothing Then
            ' As with the other sections, a file from a single-table export may lack this section,
            ' and then the table is untouched.
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "TechnicalSpecifications" Then
                    FromXML(GeneralsMat.Translator.Translate(Library.Translation.Message.TechnicalSpecifications), Materials.TechnicalSpecifications.sData, ThisElement, ImpWorkerTechnicalSpecifications, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerTechnicalSpecifications.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerContractors "

    Private WithEvents ImpWorkerContractors As BackgroundWorker

    Private Sub ImpWorkerContractors_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerContractors.DoWork
        If ImpWorkerContractors.CancellationPending Then Exit Sub
        'Contractors
        If Materials.Contractors IsNot Nothing Then
            ' Contractors are loaded by the batched FromXML, like the other single-key tables
            ' except VATs.
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Contractors" Then
                    FromXML(GeneralsMat.Translator.Translate(Library.Translation.Message.Contractors), Materials.Contractors.sData, ThisElement, ImpWorkerContractors, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerContractors.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerDimensions "

    Private WithEvents ImpWorkerDimensions As BackgroundWorker

    Private Sub ImpWorkerDimensions_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerDimensions.DoWork
        If ImpWorkerDimensions.CancellationPending Then Exit Sub
        'Dimensions
        If Materials.Dimensions IsNot Nothing Then
            ' For Dimensions, FromXML erases only the rows whose Editable column is True before
            ' loading.
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Dimensions" Then
                    FromXML(GeneralsMat.Translator.Translate(Library.Translation.Message.Dimensions), Materials.Dimensions.sData, ThisElement, ImpWorkerDimensions, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerDimensions.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerVATs "

    Private WithEvents ImpWorkerVATs As BackgroundWorker

    Private Sub ImpWorkerVATs_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerVATs.DoWork
        If ImpWorkerVATs.CancellationPending Then Exit Sub
        'VATs
        If Materials.VATs IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "VATs" Then
                    ' VATs use FromXMLVAT, which applies each row at once on this worker's thread
                    ' instead of queuing batches.
                    FromXMLVAT(GeneralsMat.Translator.Translate(Library.Translation.Message.Vats), Materials.VATs.sData, ThisElement, ImpWorkerVATs, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerVATs.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerWork_Work "

    Private WithEvents ImpWorkerWork_Work As BackgroundWorker

    Private Sub ImpWorkWork_Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerWork_Work.DoWork
        If ImpWorkerWork_Work.CancellationPending Then Exit Sub
        'Work_Works
        If Materials.Works IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Works_Works" Then
                    ' "CodeWork" names the column that holds the second code; an update of an
                    ' existing link leaves it out.
                    FromXMLLink(GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorks), "CodeWork", Materials.Works.sDataWorksLink, ThisElement, ImpWorkerWork_Work, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerWork_Work.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerWork_Article "

    Private WithEvents ImpWorkerWork_Article As BackgroundWorker

    Private Sub ImpWorkerWork_Article_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerWork_Article.DoWork
        If ImpWorkerWork_Article.CancellationPending Then Exit Sub
        'Works_Articles
        If Materials.Works IsNot Nothing AndAlso Materials.Articles IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Works_Articles" Then
                    ' Needs both tables; "CodeArticle" is the second-code column that updates
                    ' skip.
                    FromXMLLink(GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndArticles), "CodeArticle", Materials.Works.sDataArticlesLink, ThisElement, ImpWorkerWork_Article, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerWork_Article.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerWork_TechnicalSpecification "

    Private WithEvents ImpWorkerWork_TechnicalSpecification As BackgroundWorker

    Private Sub ImpWorkerWork_TechnicalSpecification_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerWork_TechnicalSpecification.DoWork
        If ImpWorkerWork_TechnicalSpecification.CancellationPending Then Exit Sub
        'Works_TechnicalSpecifications
        If Materials.Works IsNot Nothing AndAlso Materials.TechnicalSpecifications IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Works_TechnicalSpecifications" Then
                    ' Needs both tables; "CodeTechnicalSpecification" is the second-code column
                    ' that updates skip.
                    FromXMLLink(GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndTechnicalSpecifications), "CodeTechnicalSpecification", Materials.Works.sDataTechnicalSpecificationsLink, ThisElement, ImpWorkerWork_TechnicalSpecification, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerWork_TechnicalSpecification.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerWork_Contractor "

    Private WithEvents ImpWorkerWork_Contractor As BackgroundWorker

    Private Sub ImpWorkerWork_Contractor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerWork_Contractor.DoWork
        If ImpWorkerWork_Contractor.CancellationPending Then Exit Sub
        'Works_Contractors
        If Materials.Works IsNot Nothing AndAlso Materials.Contractors IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Works_Contractors" Then
                    ' Needs both tables; "CodeContractor" is the second-code column that updates
                    ' skip.
                    FromXMLLink(GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenWorksAndContractors), "CodeContractor", Materials.Works.sDataContractorsLink, ThisElement, ImpWorkerWork_Contractor, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerWork_Contractor.ReportProgress(100)
    End Sub

#End Region

#Region " ImpWorkerArticle_Contractor "

    Private WithEvents ImpWorkerArticle_Contractor As BackgroundWorker

    Private Sub ImpWorkerArticle_Contractor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWorkerArticle_Contractor.DoWork
        If ImpWorkerArticle_Contractor.CancellationPending Then Exit Sub
        'Articles_Contractors
        If Materials.Articles IsNot Nothing AndAlso Materials.Contractors IsNot Nothing Then
            For Each ThisElement As XmlElement In ThisDocument.FirstChild.ChildNodes
                If ThisElement.Name = "Articles_Contractors" Then
                    ' FromXMLLink splits Articles_Contractors on "_" to find the Articles and
                    ' Contractors sections when the link section gives no delimitation.
                    FromXMLLink(GeneralsMat.Translator.Translate(Library.Translation.Message.LinksBetweenArticlesAndContractors), "CodeContractor", Materials.Articles.sDataContractorsLink, ThisElement, ImpWorkerArticle_Contractor, e)
                    Exit For
                End If
            Next
        End If
        ImpWorkerArticle_Contractor.ReportProgress(100)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' One queued change in a batch: Code plus either AddValues for a new row or UpdateValues for
    ''' an existing one. Each constructor sets exactly one of them, and ThreadXML.StartImport
    ''' chooses add or update by testing whether AddValues is Nothing.
    ''' </summary>
    Private Class ItemXML
        Implements IDisposable

        Public Code As String
        Public AddValues As Row
        Public UpdateValues As ValuesDefinition

        ''' <summary>
        ''' Chosen when the second argument is a Row: this queues an add.
        ''' </summary>
        Public Sub New(ByVal Code As String, ByVal AddValues As Row)
            Me.Code = Code
            Me.AddValues = AddValues
            Me.UpdateValues = Nothing
        End Sub

        ''' <summary>
        ''' Chosen when the second argument is a ValuesDefinition: this queues an update.
        ''' </summary>
        Public Sub New(ByVal Code As String, ByVal UpdateValues As ValuesDefinition)
            Me.Code = Code
            Me.AddValues = Nothing
            Me.UpdateValues = UpdateValues
        End Sub

        ''' <summary>
        ''' Disposes whichever value set the item holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If AddValues IsNot Nothing Then
                AddValues.Dispose()
                AddValues = Nothing
            End If
            If UpdateValues IsNot Nothing Then
                UpdateValues.Dispose()
                UpdateValues = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    ''' <summary>
    ''' A batch of queued changes for one table, applied in list order by StartImport on its own
    ''' thread. Failure keeps the exception so that the thread waiting on the batch can rethrow it.
    ''' </summary>
    Private Class ThreadXML
        Implements IDisposable

        Public sData As ITable1
        Public Values As List(Of ItemXML)
        Public Failure As Exception = Nothing

        ''' <summary>
        ''' Stops at the first failing change, so the items after it in this batch are not applied.
        ''' The exception is stored rather than left unhandled, since an unhandled exception on a
        ''' plain Thread ends the process.
        ''' </summary>
        Public Sub StartImport()
            Try
                For iLoop As Integer = 0 To Values.Count - 1
                    ' Update when AddValues is Nothing, add otherwise.
                    If Values(iLoop).AddValues Is Nothing Then
                        sData.Update(Values(iLoop).Code, Values(iLoop).UpdateValues)
                    Else
                        sData.Add(Values(iLoop).Code, Values(iLoop).AddValues)
                    End If
                Next
            Catch ex As Exception
                Failure = ex
            End Try
        End Sub

        ''' <summary>
        ''' Values starts empty; sData is the table every queued change is applied to.
        ''' </summary>
        Public Sub New(ByRef Data As ITable1)
            Values = New List(Of ItemXML)
            sData = Data
        End Sub

        ''' <summary>
        ''' Empties the list without disposing the items in it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            sData = Nothing
            If Values IsNot Nothing Then
                Values.Clear()
                Values = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Converts a code from the file's delimitation to the table's, then applies the table's code
    ''' format if it has one. For example, "01.02" with "." in the file and "-" in the table becomes
    ''' "01-02" before MakeFormatCode. An empty CodeDelimitation leaves the code as it is, since
    ''' Replace returns its input when the search string is empty.
    ''' </summary>
    Private Shared Function UpdateCode(ByVal Code As String, ByVal CodeDelimitation As String, ByVal ToCodeDelimitation As String, ByVal ToCodeFormat As String, ByVal ToAutoResizeCodeFormat As Boolean) As String
        Code = Replace(Code, CodeDelimitation, ToCodeDelimitation)
        ' With no target format, the code keeps its parts as they are after the delimiter swap.
        If Len(ToCodeFormat) > 0 Then Code = Generals.MakeFormatCode(Code, ToCodeDelimitation, ToCodeFormat, ToAutoResizeCodeFormat)
        Return Code
    End Function

    ''' <summary>
    ''' Joins the started threads in start order and rethrows the first Failure it finds. Threads(i)
    ''' must be the batch that ThreadsXML(i) runs. Threads may hold one more, unstarted batch, which
    ''' the loop does not reach. Joining a thread that has already finished returns at once, so
    ''' repeated calls are cheap.
    ''' </summary>
    Private Shared Sub WaitBatches(ByVal Threads As List(Of ThreadXML), ByVal ThreadsXML As List(Of System.Threading.Thread))
        For iLoop As Integer = 0 To ThreadsXML.Count - 1
            ThreadsXML(iLoop).Join()
            ' The throw happens after that thread has finished. Later threads are not waited for
            ' here; the Catch in FromXML deals with them.
            If Threads(iLoop).Failure IsNot Nothing Then Throw Threads(iLoop).Failure
        Next
    End Sub

    ''' <summary>
    ''' Looks among the siblings of Element for the first element named SectionName and returns its
    ''' CodeDelimitation. It returns "" when there is no such section or attribute.
    ''' </summary>
    Private Shared Function SectionCodeDelimitation(ByVal Element As XmlElement, ByVal SectionName As String) As String
        For Each Section As XmlNode In Element.ParentNode.ChildNodes
            ' The TypeOf test skips non-element nodes that share the name.
            If Section.Name = SectionName AndAlso TypeOf Section Is XmlElement Then Return DirectCast(Section, XmlElement).GetAttribute("CodeDelimitation")
        Next
        Return ""
    End Function

    ' Fonction qui lit les données d'un élément XML pour charger un objet Table
    Private Shared Sub FromXML( _
        ByVal LanguageNameTable As String, _
        ByRef sData As ITable1, _
        ByRef ThisElement As XmlElement, _
        ByRef Worker As BackgroundWorker, _
        ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Reads every row node of one section and queues adds and updates in batches that run on
        ' background threads. Existing codes are matched against a key list taken after any erase.
        Worker.ReportProgress(0)

        ' A read-only table stops the import of this section with a translated error before
        ' anything is erased.
        If sData.ReadOnly Then Throw New ExceptionTranslated(Library.Translation.Message.YouCantModifyThisTable, LanguageNameTable)

        ' Declared outside the Try so that the Catch can reach the threads started so far.
        Dim ThreadsXML As List(Of System.Threading.Thread) = Nothing
        Try
            'Load rows
            Dim CodeDelimitationImporting As String = ThisElement.GetAttribute("CodeDelimitation")
            ' Erasing happens only with ErazeBefore and a non-empty table.
            If ImportXmlOption = frmImportXML.XmlImportOption.ErazeBefore And sData.Count > 0 Then
                'rows are erased
                If ThisElement.Name = "Dimensions" Then
                    'Only rows with Editable = True
                    Using Filters As New ObvaNex.Library.FiltersDefinition(sData.Columns)
                        ' Only rows whose Editable column is True are removed. A failure here is
                        ' ignored and the import goes on over the rows still present.
                        Filters.Add(FilterCondition.And, "Editable", FilterOperator.Equal, True)
                        Try
                            ' Rows kept here are still in the table, so a file row with the same
                            ' code becomes an update of the kept row.
                            sData.Remove(sData.GetKeys(Filters))
                        Catch ex As Exception
                        End Try
                    End Using
                Else
                    Try
                        ' Any other table is emptied in full. If that fails, the worker is marked
                        ' cancelled and a translated error wraps the cause.
                        If sData.Count > 0 Then sData.RemoveAll()
                    Catch ex As Exception
                        e.Cancel = True
                        Throw New ExceptionTranslated(Library.Translation.Message.ImpossibleToEraseTable, ex, LanguageNameTable)
                    End Try

                    ' The file's code settings are adopted only right after a full erase, so no
                    ' existing key is left in the old format.
                    If ImportXmlFormatCodes Then
                        'Code format of the file is imported
                        If ThisElement.Name <> "VATs" Then
                            sData.CodeDelimitation = CodeDelimitationImporting
                            sData.CodeFormat = ThisElement.GetAttribute("CodeFormat")
                            ' The text "True" or "False" that export writes is converted to
                            ' Boolean on assignment.
                            sData.AutoResizeCodeFormat = ThisElement.GetAttribute("AutoResizeCodeFormat")
                        End If
                    End If
                End If
            End If

            ' Read after any adoption above. With ImportXmlFormatCodes, the file's codes keep
            ' their own delimitation and only pass through MakeFormatCode with the adopted format.
            Dim CodeDelimitation As String = sData.CodeDelimitation
            Dim CodeFormat As String = sData.CodeFormat
            Dim AutoResizeCodeFormat As Boolean = sData.AutoResizeCodeFormat

            Dim RowsKeys As ArrayList
            ' A snapshot of the keys after erasing. Codes added by this import are appended to it,
            ' so a second node with the same Id in the file becomes an update queued after the
            ' add, not a second add.
            If sData.Keys IsNot Nothing Then
                RowsKeys = New ArrayList(sData.Keys)
            Else
                RowsKeys = New ArrayList
            End If

            Dim nxNode As XmlNodeList = ThisElement.ChildNodes
            Dim Threads As New List(Of ThreadXML)
            ' The first batch exists before the loop, and iThread is the batch currently being
            ' filled.
            Threads.Add(New ThreadXML(sData))
            Dim iThread As ThreadXML = Threads(0)
            ThreadsXML = New List(Of System.Threading.Thread)
            Dim iLoop As Integer = 0
            For Each xNode As XmlNode In nxNode
                iLoop += 1

                Dim Code As String
                ' The key comes from the row node's Id attribute, converted from the section's
                ' delimitation. A node with no Id raises an exception that ends the section
                ' through the Catch below.
                Code = UpdateCode(xNode.Attributes.ItemOf("Id").Value, CodeDelimitationImporting, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)

                ' Add when the code is new and the option is not UpdateOnly; otherwise update,
                ' unless the option is AddOnly. With AddOnly, a code already in the table is
                ' skipped; with UpdateOnly, a new code is skipped.
                If RowsKeys.IndexOf(Code) < 0 AndAlso (ImportXmlOption <> frmImportXML.XmlImportOption.UpdateOnly) Then
                    'Add datas if datas don't exists and if option "Update only" is'nt set
                    Dim aRow As New ObvaNex.Library.Row
                    'Loop on data from xml
                    For Each xVal As XmlNode In xNode.ChildNodes
                        ' A child named Code, in any letter case, is skipped because the key comes
                        ' from Id. Children whose name is not a column of the table are ignored as
                        ' well.
                        If Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim iCol As Integer = sData.Columns.IndexOf(xVal.Name)
                            If iCol >= 0 Then
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Integer
                                        Dim ValueString As String = xVal.InnerXml
                                        ' An empty element, as written for a missing value,
                                        ' becomes 0; anything else goes through GetInteger.
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, GetInteger(xVal.InnerXml))
                                        Else
                                            aRow.Add(xVal.Name, 0)
                                        End If
                                    Case ColumnTypeDefinition.Boolean
                                        Dim ValueString As String = xVal.InnerXml
                                        ' CBool accepts the "-1" and "0" that export writes,
                                        ' giving True and False.
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, CBool(xVal.InnerXml))
                                        Else
                                            aRow.Add(xVal.Name, False)
                                        End If
                                    Case ColumnTypeDefinition.Double
                                        Dim ValueString As String = xVal.InnerXml
                                        ' Doubles are parsed with Culture, whose decimal separator
                                        ' may have been set from the file.
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, GetDouble(xVal.InnerXml, Culture))
                                        Else
                                            aRow.Add(xVal.Name, 0.0#)
                                        End If
                                    Case ColumnTypeDefinition.Date
                                        Dim ValueString As String = xVal.InnerXml
                                        ' An empty date adds no entry for that column at all,
                                        ' unlike the other types, which get a default.
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, DateTime.Parse(xVal.InnerXml))
                                        End If
                                    Case Else
                                        ' Text is decoded from the markup that InnerXml returns.
                                        aRow.Add(xVal.Name, ConvertSymboleHTMLInTexte(xVal.InnerXml))
                                End Select
                            End If
                        End If
                    Next

                    ' Batches of changes go to background threads. Once the current batch
                    ' holds more than 600 items, it is started before the next item is queued,
                    ' so each batch started here carries 601 items. For 1,500 new rows that
                    ' gives 601, 601 and a last batch of 298, which is started after the loop.
                    ' Each batch starts only after the earlier ones have finished, so only one
                    ' batch writes to the table at a time.
                    If iThread.Values.Count > 600 Then
                        'Start import by thread
                        Dim ThisThread As New System.Threading.Thread(AddressOf iThread.StartImport)
                        WaitBatches(Threads, ThreadsXML)
                        ThisThread.Start()
                        ThreadsXML.Add(ThisThread)
                        'Renew the instan of ThreadXML to new datas
                        Threads.Add(New ThreadXML(sData))
                        iThread = Threads(Threads.Count - 1)
                    End If
                    ' The Row is not disposed here. It belongs to the queued item and is read
                    ' later by the batch thread.
                    iThread.Values.Add(New ItemXML(Code, aRow))
                    ' The new code is recorded at once so that later nodes see it, even though its
                    ' batch has not run yet.
                    RowsKeys.Add(Code)
                ElseIf ImportXmlOption <> frmImportXML.XmlImportOption.AddOnly Then
                    'Update only code of data from xml
                    Dim aRow As New ObvaNex.Library.ValuesDefinition(sData.Columns)
                    'Loop on data from xml
                    For Each xVal As XmlNode In xNode.ChildNodes
                        ' The same column rules apply as for an add, but values go into a
                        ' ValuesDefinition built on the table's columns.
                        If Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim iCol As Integer = sData.Columns.IndexOf(xVal.Name)
                            If iCol >= 0 Then
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Integer
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, GetInteger(xVal.InnerXml))
                                        Else
                                            aRow.Add(xVal.Name, 0)
                                        End If
                                    Case ColumnTypeDefinition.Boolean
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, CBool(xVal.InnerXml))
                                        Else
                                            aRow.Add(xVal.Name, False)
                                        End If
                                    Case ColumnTypeDefinition.Double
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, GetDouble(xVal.InnerXml, Culture))
                                        Else
                                            aRow.Add(xVal.Name, 0.0#)
                                        End If
                                    Case ColumnTypeDefinition.Date
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, DateTime.Parse(xVal.InnerXml))
                                        End If
                                    Case Else
                                        aRow.Add(xVal.Name, ConvertSymboleHTMLInTexte(xVal.InnerXml))
                                End Select
                            End If
                        End If
                    Next

                    ' An update is queued only if at least one known column was read. A node with
                    ' only Code or unknown children changes nothing.
                    If aRow.Count > 0 Then
                        ' Updates share the batches with adds, so an add and a later update of the
                        ' same code are applied in file order.
                        If iThread.Values.Count > 600 Then
                            'Start import by thread
                            Dim ThisThread As New System.Threading.Thread(AddressOf iThread.StartImport)
                            WaitBatches(Threads, ThreadsXML)
                            ThisThread.Start()
                            ThreadsXML.Add(ThisThread)
                            'Renew the instan of ThreadXML to new datas
                            Threads.Add(New ThreadXML(sData))
                            iThread = Threads(Threads.Count - 1)
                        End If
                        iThread.Values.Add(New ItemXML(Code, aRow))
                    End If
                End If

                ' iLoop is counted before reporting, so the last node reports 100. With 4 nodes
                ' the reports are 25, 50, 75 and 100.
                Worker.ReportProgress(iLoop / nxNode.Count * 100)
                If Worker.CancellationPending Then
                    e.Cancel = True
                    ' Cancelling leaves by Exit Sub, so the batch being filled is never
                    ' started and its queued items are dropped. Batches already started are
                    ' waited for first.
                    WaitBatches(Threads, ThreadsXML)
                    Exit Sub
                End If
            Next

            ' The last batch is always started, even when it is empty, and does nothing in
            ' that case. Every batch is waited for before FromXML returns, and an error
            ' raised in a batch is thrown here.
            Dim ThisThread2 As New System.Threading.Thread(AddressOf iThread.StartImport)
            WaitBatches(Threads, ThreadsXML)
            ThisThread2.Start()
            ThreadsXML.Add(ThisThread2)
            WaitBatches(Threads, ThreadsXML)

        Catch ex As Exception
            ' On any error, threads still in the Running state are aborted and the list is cleared
            ' before the exception goes back to the worker.
            If ThreadsXML IsNot Nothing Then
                For iLoop As Integer = 0 To ThreadsXML.Count - 1
                    If ThreadsXML(iLoop).ThreadState = Threading.ThreadState.Running Then ThreadsXML(iLoop).Abort()
                Next
                ThreadsXML.Clear()
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Imports VAT rows directly on the calling thread. It uses the same add and update rules as
    ''' FromXML, but has no batches, no adoption of code settings and no code reformatting.
    ''' </summary>
    Private Shared Sub FromXMLVAT(ByVal NameTable As String, ByRef sData As ITable1, ByRef ThisElement As XmlElement, ByRef Worker As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Worker.ReportProgress(0)

        If sData.ReadOnly Then Throw New ExceptionTranslated(Library.Translation.Message.YouCantModifyThisTable, NameTable)

        ' A failed erase marks the worker cancelled and raises a translated error that wraps the
        ' cause.
        If ImportXmlOption = frmImportXML.XmlImportOption.ErazeBefore And sData.Count > 0 Then
            Try
                'Load rows
                sData.RemoveAll()
            Catch ex As Exception
                e.Cancel = True
                Throw New ExceptionTranslated(Library.Translation.Message.ImpossibleToEraseTable, ex, NameTable)
            End Try
        End If

        Dim CodeDelimitation As String = sData.CodeDelimitation

        Dim RowsKeys As ArrayList
        If sData.Keys IsNot Nothing Then
            RowsKeys = New ArrayList(sData.Keys)
        Else
            RowsKeys = New ArrayList
        End If

        Dim nxNode As XmlNodeList = ThisElement.ChildNodes
        Dim iLoop As Integer = 0
        For Each xNode As XmlNode In nxNode
            iLoop += 1

            Dim Code As String
            ' The table's delimitation is removed from the Id, not converted: with "." as the
            ' delimitation, "2.1" becomes "21". An empty delimitation leaves the Id unchanged.
            Code = Replace(xNode.Attributes.ItemOf("Id").Value, CodeDelimitation, "")

            ' Same choice as in FromXML: UpdateOnly skips new codes and AddOnly skips existing
            ' ones.
            If RowsKeys.IndexOf(Code) < 0 AndAlso (ImportXmlOption <> frmImportXML.XmlImportOption.UpdateOnly) Then
                'Add datas if datas don't exists and if option "Update only" is'nt set
                Using Row As New ObvaNex.Library.Row
                    'Loop on data from xml
                    For Each xVal As XmlNode In xNode.ChildNodes
                        If Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim iCol As Integer = sData.Columns.IndexOf(xVal.Name)
                            If iCol >= 0 Then
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Integer
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            Row.Add(xVal.Name, GetInteger(xVal.InnerXml))
                                        Else
                                            Row.Add(xVal.Name, 0)
                                        End If
                                    Case ColumnTypeDefinition.Boolean
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            Row.Add(xVal.Name, CBool(xVal.InnerXml))
                                        Else
                                            Row.Add(xVal.Name, False)
                                        End If
                                    Case ColumnTypeDefinition.Double
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            Row.Add(xVal.Name, GetDouble(xVal.InnerXml, Culture))
                                        Else
                                            Row.Add(xVal.Name, 0.0#)
                                        End If
                                    Case ColumnTypeDefinition.Date
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            Row.Add(xVal.Name, DateTime.Parse(xVal.InnerXml))
                                        End If
                                    Case Else
                                        Row.Add(xVal.Name, ConvertSymboleHTMLInTexte(xVal.InnerXml))
                                End Select
                            End If
                        End If
                    Next
                    ' Applied at once, so the Using block can dispose the Row right after the
                    ' call.
                    sData.Add(Code, Row)
                End Using
                ' Recorded so that a repeated Id later in the file updates the row instead of
                ' adding it again.
                RowsKeys.Add(Code)
            ElseIf ImportXmlOption <> frmImportXML.XmlImportOption.AddOnly Then
                'Update only code of data from xml
                Using RowToUpdate As New ObvaNex.Library.ValuesDefinition(sData.Columns)
                    'Loop on data from xml
                    For Each xVal As XmlNode In xNode.ChildNodes
                        If Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim iCol As Integer = sData.Columns.IndexOf(xVal.Name)
                            If iCol >= 0 Then
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Integer
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, GetInteger(xVal.InnerXml))
                                        Else
                                            RowToUpdate.Add(xVal.Name, 0)
                                        End If
                                    Case ColumnTypeDefinition.Boolean
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, CBool(xVal.InnerXml))
                                        Else
                                            RowToUpdate.Add(xVal.Name, False)
                                        End If
                                    Case ColumnTypeDefinition.Double
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, GetDouble(xVal.InnerXml, Culture))
                                        Else
                                            RowToUpdate.Add(xVal.Name, 0.0#)
                                        End If
                                    Case ColumnTypeDefinition.Date
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, DateTime.Parse(xVal.InnerXml))
                                        End If
                                    Case Else
                                        RowToUpdate.Add(xVal.Name, ConvertSymboleHTMLInTexte(xVal.InnerXml))
                                End Select
                            End If
                        End If
                    Next

                    ' Nothing is written when no known column was read.
                    If RowToUpdate.Count > 0 Then
                        sData.Update(Code, RowToUpdate)
                    End If
                End Using
            End If

            Worker.ReportProgress(iLoop / nxNode.Count * 100)
            If Worker.CancellationPending Then
                e.Cancel = True
                ' Every row handled before the cancellation is already in the table, since rows
                ' are applied one by one.
                Exit For
            End If
        Next
    End Sub

    ' Fonction qui lit les données d'un élément XML pour charger un objet Table
    Private Shared Sub FromXMLLink( _
        ByVal NameTable As String, _
        ByVal NameColCode2 As String, _
        ByRef sData As ITable2, _
        ByRef ThisElement As XmlElement, _
        ByRef Worker As BackgroundWorker, _
        ByVal e As System.ComponentModel.DoWorkEventArgs)
        Worker.ReportProgress(0)

        ' Link tables follow the same option rules as FromXML, applied directly on the calling
        ' thread. Each link is identified by the pair of its two codes.
        If sData.ReadOnly Then Throw New ExceptionTranslated(Library.Translation.Message.YouCantModifyThisTable, NameTable)

        If ImportXmlOption = frmImportXML.XmlImportOption.ErazeBefore And sData.Count > 0 Then
            Try
                'Load rows
                sData.RemoveAll()
            Catch ex As Exception
                e.Cancel = True
                Throw New ExceptionTranslated(Library.Translation.Message.ImpossibleToEraseTable, ex, NameTable)
            End Try
        End If

        'CodeAplicationByFirst code machine with modification of delimitation
        Dim CodeDelimitationOfTable As String = sData.CodeDelimitation
        ' Each code is converted to its own table's settings: the first uses the primary
        ' delimitation and format, the second uses the settings ending in 2.
        Dim CodeFormatOfTable As String = sData.CodeFormat
        Dim CodeAutoResizeOfTable As Boolean = sData.AutoResizeCodeFormat
        ' GetAttribute gives an empty string when the section has no such attribute.
        ' ToXMLLinks writes no delimitation attributes on link sections, so the delimitation
        ' of the linked table's own section in the file is used then.
        Dim CodeDelimitationImporting As String = ThisElement.GetAttribute("CodeDelimitation")
        If Len(CodeDelimitationImporting) = 0 Then CodeDelimitationImporting = SectionCodeDelimitation(ThisElement, ThisElement.Name.Split("_"c)(0))

        Dim CodeDelimitationOfTable2 As String = sData.CodeDelimitation2
        Dim CodeFormatOfTable2 As String = sData.CodeFormat2
        Dim CodeAutoResizeOfTable2 As Boolean = sData.AutoResizeCodeFormat2
        Dim CodeDelimitationImporting2 As String = ThisElement.GetAttribute("CodeDelimitation2")
        ' The part after "_" names the second table's section: "Works_Articles" gives "Articles",
        ' and for "Works_Works" both parts are "Works".
        If Len(CodeDelimitationImporting2) = 0 Then CodeDelimitationImporting2 = SectionCodeDelimitation(ThisElement, ThisElement.Name.Split("_"c)(1))

        ' Existing links are listed as their two codes joined by "|¤|", the same separator used
        ' below to test a pair. For example, "01" and "A3" give "01|¤|A3". If the two separators
        ' differed, every pair would look new.
        Dim Query As String() = sData.KeysBySeparator("|¤|")
        Dim TabKey As New ArrayList
        If Query IsNot Nothing Then
            TabKey.AddRange(Query)
        End If

        Dim nxNode As XmlNodeList = ThisElement.ChildNodes
        Dim iLoop As Integer = 0
        For Each xNode As XmlNode In nxNode
            iLoop += 1

            ' Every link node needs both an Id and an Id2 attribute.
            Dim Code As String = UpdateCode(xNode.Attributes.ItemOf("Id").Value, CodeDelimitationImporting, CodeDelimitationOfTable, CodeFormatOfTable, CodeAutoResizeOfTable)
            Dim Code2 As String = UpdateCode(xNode.Attributes.ItemOf("Id2").Value, CodeDelimitationImporting2, CodeDelimitationOfTable2, CodeFormatOfTable2, CodeAutoResizeOfTable2)

            ' A pair that is new is added unless the option is UpdateOnly; a known pair is updated
            ' unless the option is AddOnly.
            If TabKey.IndexOf(Code & "|¤|" & Code2) < 0 AndAlso (ImportXmlOption <> frmImportXML.XmlImportOption.UpdateOnly) Then
                'Add datas if datas don't exists and if option "Update only" is'nt set
                Using aRow As New ObvaNex.Library.Row
                    'Loop on data from xml
                    For Each xVal As XmlNode In xNode.ChildNodes
                        If Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) AndAlso _
                           Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) Then
                            Dim iCol As Integer = sData.Columns.IndexOf(xVal.Name)
                            If iCol >= 0 Then
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Integer
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, GetInteger(xVal.InnerXml))
                                        Else
                                            aRow.Add(xVal.Name, 0)
                                        End If
                                    Case ColumnTypeDefinition.Boolean
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, CBool(xVal.InnerXml))
                                        Else
                                            aRow.Add(xVal.Name, False)
                                        End If
                                    Case ColumnTypeDefinition.Double
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, GetDouble(xVal.InnerXml, Culture))
                                        Else
                                            aRow.Add(xVal.Name, 0.0#)
                                        End If
                                    Case ColumnTypeDefinition.Date
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            aRow.Add(xVal.Name, DateTime.Parse(xVal.InnerXml))
                                        End If
                                    Case Else
                                        aRow.Add(xVal.Name, ConvertSymboleHTMLInTexte(xVal.InnerXml))
                                End Select
                            End If
                        End If
                    Next
                    ' The link is added with both codes. The Row is disposed after the call,
                    ' because the change is applied at once.
                    sData.Add(Code, Code2, aRow)
                End Using
                ' Recorded so that a repeated pair later in the file becomes an update.
                TabKey.Add(Code & "|¤|" & Code2)
            ElseIf ImportXmlOption <> frmImportXML.XmlImportOption.AddOnly Then
                'Update only code of data from xml
                Using RowToUpdate As New ObvaNex.Library.ValuesDefinition(sData.Columns)
                    'Loop on data from xml
                    For Each xVal As XmlNode In xNode.ChildNodes
                        ' Besides Code, the column named by NameColCode2 is left out, since the
                        ' pair of codes comes from Id and Id2.
                        If Not String.Equals(xVal.Name, "Code", StringComparison.InvariantCultureIgnoreCase) AndAlso _
                           Not String.Equals(xVal.Name, NameColCode2, StringComparison.InvariantCultureIgnoreCase) Then
                            Dim iCol As Integer = sData.Columns.IndexOf(xVal.Name)
                            If iCol >= 0 Then
                                Select Case sData.Columns(iCol).Type
                                    Case ColumnTypeDefinition.Integer
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, GetInteger(xVal.InnerXml))
                                        Else
                                            RowToUpdate.Add(xVal.Name, 0)
                                        End If
                                    Case ColumnTypeDefinition.Boolean
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, CBool(xVal.InnerXml))
                                        Else
                                            RowToUpdate.Add(xVal.Name, False)
                                        End If
                                    Case ColumnTypeDefinition.Double
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, GetDouble(xVal.InnerXml, Culture))
                                        Else
                                            RowToUpdate.Add(xVal.Name, 0.0#)
                                        End If
                                    Case ColumnTypeDefinition.Date
                                        Dim ValueString As String = xVal.InnerXml
                                        If ValueString.Length > 0 Then
                                            RowToUpdate.Add(xVal.Name, DateTime.Parse(xVal.InnerXml))
                                        End If
                                    Case Else
                                        RowToUpdate.Add(xVal.Name, ConvertSymboleHTMLInTexte(xVal.InnerXml))
                                End Select
                            End If
                        End If
                    Next

                    If RowToUpdate.Count > 0 Then
                        ' Updated only when at least one other known column was read.
                        sData.Update(Code, Code2, RowToUpdate)
                    End If
                End Using
            End If

            Worker.ReportProgress(iLoop / nxNode.Count * 100)
            If Worker.CancellationPending Then
                e.Cancel = True
                ' Links handled before the cancellation stay in the table.
                Exit For
            End If
        Next

    End Sub

    ' Permet de recomposer les entités distagées pour une insertion depuis un champ XML 
    ' Le caractére < est autorisé depuis un champ XLM mais il sera affiché sous la forme &lt;
    Private Shared Function ConvertSymboleHTMLInTexte(ByVal TexteHTML As String) As String
        ' Turns the markup returned by InnerXml back into plain text. For characters stored in
        ' the text, InnerXml gives "&lt;", "&gt;" and "&amp;", so these must be undone. Named
        ' HTML entities are decoded too. Nothing and an empty string both give "", since
        ' Len(Nothing) is 0.
        If Len(TexteHTML) = 0 Then Return ""
        ' Text with no "&" cannot hold an entity, so it is returned unchanged.
        If TexteHTML.IndexOf("&") < 0 Then Return TexteHTML

        ' &nbsp; becomes an ordinary space, not a non-breaking one.
        TexteHTML = Replace(TexteHTML, "&nbsp;", " ") '           Espace insécable  
        ' The replacements run one after another, each on the result of the one before.
        TexteHTML = Replace(TexteHTML, "&quot;", """") '          Guillemets  
        TexteHTML = Replace(TexteHTML, "&lt;", "<") '             Inférieur à  
        TexteHTML = Replace(TexteHTML, "&gt;", ">") '             Supérieur à  
        TexteHTML = Replace(TexteHTML, "&euro;", "€") '            Symbole euro  
        TexteHTML = Replace(TexteHTML, "&oelig;", "œ") '            Accolement o-e minuscules  
        TexteHTML = Replace(TexteHTML, "&Yuml;", "Ÿ") '            Y tréma majuscule  
        TexteHTML = Replace(TexteHTML, "&iexcl;", "¡") '           Point d'exclamation inversé  
        TexteHTML = Replace(TexteHTML, "&cent;", "¢") '            Cent  
        TexteHTML = Replace(TexteHTML, "&pound;", "£") '           Symbole monétaire Livre sterling  
        TexteHTML = Replace(TexteHTML, "&curren;", "¤") '          Symbole monétaire international  
        TexteHTML = Replace(TexteHTML, "&yen;", "¥") '             Symbole monétaire Yen  
        TexteHTML = Replace(TexteHTML, "&brvbar;", "¦") '          Barre verticale scindée  
        ' &brkbar;, &die; and &hibar; give the same characters as &brvbar;, &uml; and &macr;.
        TexteHTML = Replace(TexteHTML, "&brkbar;", "¦") '             ""  
        TexteHTML = Replace(TexteHTML, "&sect;", "§") '            Article  
        TexteHTML = Replace(TexteHTML, "&uml;", "¨") '             Tréma  
        TexteHTML = Replace(TexteHTML, "&die;", "¨") '                ""  
        TexteHTML = Replace(TexteHTML, "&copy;", "©") '            Copyright  
        TexteHTML = Replace(TexteHTML, "&ordf;", "ª") '            Indicateur ordinal féminin  
        TexteHTML = Replace(TexteHTML, "&laquo;", "«") '           Guillemet français ouvrant  
        TexteHTML = Replace(TexteHTML, "&not;", "¬") '             Signe de négation  
        TexteHTML = Replace(TexteHTML, "&shy;", ChrW(&HAD)) '         Trait d'union conditionnel  
        TexteHTML = Replace(TexteHTML, "&reg;", "®") '             Marque déposée  
        TexteHTML = Replace(TexteHTML, "&macr;", "¯") '            Macron  
        TexteHTML = Replace(TexteHTML, "&hibar;", "¯") '              ""  
        TexteHTML = Replace(TexteHTML, "&deg;", "°") '             Signe degré  
        TexteHTML = Replace(TexteHTML, "&plusmn;", "±") '          Signe plus ou moins  
        TexteHTML = Replace(TexteHTML, "&sup2;", "²") '            Exposant 2  
        TexteHTML = Replace(TexteHTML, "&sup3;", "³") '            Exposant 3  
        TexteHTML = Replace(TexteHTML, "&acute;", "´") '           Accent aigu  
        TexteHTML = Replace(TexteHTML, "&micro;", "µ") '           Signe micro  
        TexteHTML = Replace(TexteHTML, "&para;", "¶") '            Paragraphe  
        TexteHTML = Replace(TexteHTML, "&middot;", "·") '          Point médian  
        TexteHTML = Replace(TexteHTML, "&cedil;", "¸") '           Cédille  
        TexteHTML = Replace(TexteHTML, "&sup1;", "¹") '            Exposant 1  
        TexteHTML = Replace(TexteHTML, "&ordm;", "º") '            Indicateur ordinal masculin  
        TexteHTML = Replace(TexteHTML, "&raquo;", "»") '           Guillemet français fermant  
        TexteHTML = Replace(TexteHTML, "&frac14;", "¼") '          Quart  
        TexteHTML = Replace(TexteHTML, "&frac12;", "½") '          Moitié  
        TexteHTML = Replace(TexteHTML, "&frac34;", "¾") '          Trois-quarts  
        TexteHTML = Replace(TexteHTML, "&iquest;", "¿") '          Point d'interrogation inversé  
        TexteHTML = Replace(TexteHTML, "&Agrave;", "À") '          A majuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&Aacute;", "Á") '          A majuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&Acirc;", "Â") '           A majuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&Atilde;", "Ã") '          A majuscule avec tilde  
        TexteHTML = Replace(TexteHTML, "&Auml;", "Ä") '            A majuscule tréma  
        TexteHTML = Replace(TexteHTML, "&Aring;", "Å") '           A majuscule avec un rond au-dessus  
        TexteHTML = Replace(TexteHTML, "&AElig;", "Æ") '           AE majuscules soudées  
        TexteHTML = Replace(TexteHTML, "&Ccedil;", "Ç") '          C majuscule cédille  
        TexteHTML = Replace(TexteHTML, "&Egrave;", "È") '          E majuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&Eacute;", "É") '         E majuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&Ecirc;", "Ê") '          E majuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&Euml;", "Ë") '          E majuscule tréma  
        TexteHTML = Replace(TexteHTML, "&Igrave;", "Ì") '          I majuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&Iacute;", "Í") '         I majuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&Icirc;", "Î") '          I majuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&Iuml;", "Ï") '          I majuscule tréma  
        ' &ETH; and &Dstrok; both give the same capital letter.
        TexteHTML = Replace(TexteHTML, "&ETH;", "Ð") '             D majuscule barré  
        TexteHTML = Replace(TexteHTML, "&Dstrok;", "Ð") '              ""  
        TexteHTML = Replace(TexteHTML, "&Ntilde;", "Ñ") '          N majuscule avec tilde  
        TexteHTML = Replace(TexteHTML, "&Ograve;", "Ò") '          O majuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&Oacute;", "Ó") '         O majuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&Ocirc;", "Ô") '          O majuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&Otilde;", "Õ") '          O majuscule avec tilde  
        TexteHTML = Replace(TexteHTML, "&Ouml;", "Ö") '            O majuscule tréma  
        TexteHTML = Replace(TexteHTML, "&times;", "×") '           Symbole de multiplication  
        TexteHTML = Replace(TexteHTML, "&Oslash;", "Ø") '          O majuscule barré  
        TexteHTML = Replace(TexteHTML, "&Ugrave;", "Ù") '          U majuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&Uacute;", "Ú") '         U majuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&Ucirc;", "Û") '          U majuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&Uuml;", "Ü") '            U majuscule tréma  
        TexteHTML = Replace(TexteHTML, "&Yacute;", "Ý") '          Y majuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&THORN;", "Þ") '           THORN majuscule  
        TexteHTML = Replace(TexteHTML, "&szlig;", "ß") '           Minuscule sz, s dur allemand  
        TexteHTML = Replace(TexteHTML, "&agrave;", "à") '          a minuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&aacute;", "á") '         a minuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&acirc;", "â") '          a minuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&atilde;", "ã") '          a minuscule avec tilde  
        TexteHTML = Replace(TexteHTML, "&auml;", "ä") '            a minuscule tréma  
        TexteHTML = Replace(TexteHTML, "&aring;", "å") '           a minuscule avec un rond au-dessus  
        TexteHTML = Replace(TexteHTML, "&aelig;", "æ") '           ae minuscules soudés  
        TexteHTML = Replace(TexteHTML, "&ccedil;", "ç") '          c minuscule cédille  
        TexteHTML = Replace(TexteHTML, "&egrave;", "è") '          e minuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&eacute;", "é") '         e minuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&ecirc;", "ê") '          e minuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&euml;", "ë") '            e minuscule tréma  
        TexteHTML = Replace(TexteHTML, "&igrave;", "ì") '          i minuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&iacute;", "í") '         i minuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&icirc;", "î") '          i minuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&iuml;", "ï") '            i minuscule tréma  
        TexteHTML = Replace(TexteHTML, "&eth;", "ð") '             d minuscule barré  
        TexteHTML = Replace(TexteHTML, "&ntilde;", "ñ") '          n minuscule avec tilde  
        TexteHTML = Replace(TexteHTML, "&ograve;", "ò") '          o minuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&oacute;", "ó") '         o minuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&ocirc;", "ô") '          o minuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&otilde;", "õ") '          o minuscule avec tilde  
        TexteHTML = Replace(TexteHTML, "&ouml;", "ö") '            o minuscule tréma  
        TexteHTML = Replace(TexteHTML, "&divide;", "÷") '          Symbole de division  
        TexteHTML = Replace(TexteHTML, "&oslash;", "ø") '          o minuscule barré  
        TexteHTML = Replace(TexteHTML, "&ugrave;", "ù") '          u minuscule accent grave  
        TexteHTML = Replace(TexteHTML, "&uacute;", "ú") '         u minuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&ucirc;", "û") '          u minuscule accent circonflexe  
        TexteHTML = Replace(TexteHTML, "&uuml;", "ü") '            u minuscule tréma  
        TexteHTML = Replace(TexteHTML, "&yacute;", "ý") '          y minuscule accent aigu  
        TexteHTML = Replace(TexteHTML, "&thorn;", "þ") '           thorn minuscule  
        TexteHTML = Replace(TexteHTML, "&yuml;", "ÿ") '            y minuscule tréma  

        ' Only decimal references from 32 to 1000 are decoded: "&#233;" becomes "é". Hex forms
        ' such as "&#xE9;", and values below 32 or above 1000, stay as written. Whenever "&#"
        ' appears, the loop makes 969 Replace calls.
        If TexteHTML.IndexOf("&#") >= 0 Then
            ' Each pass replaces one reference form in the whole text, so the order of the numbers
            ' does not affect the result.
            For iLoop As Integer = 32 To 1000
                TexteHTML = Replace(TexteHTML, "&#" & iLoop & ";", ChrW(iLoop))
            Next
        End If

        'Dernière conversion because autres valeurs sont testées dè que le caractere & est rencontré donc mise en derniere)
        TexteHTML = Replace(TexteHTML, "&amp;", "&")

        ' &amp; is decoded last. Text that held the literal "&lt;" is exported as "&amp;lt;"
        ' and comes back as "&lt;". Decoding &amp; first would turn it into "<".
        Return TexteHTML
    End Function

#End Region

End Class
