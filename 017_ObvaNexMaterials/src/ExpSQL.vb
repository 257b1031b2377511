' Builds one SQL Server script from the materials data by splitting the work into per-table
' background jobs and then concatenating their output. The constructor copies the caller's options
' into shared fields, because the shared writer methods read these fields while running on the
' worker threads. Export registers one BackgroundWorker per table that is to be written and shows
' the Progress dialog. Each DoWork handler writes its table into its own slot of tempFile. Once
' the dialog returns OK, Export copies the filled slots into the target file in slot order and
' deletes the temp files. The mode flags decide whether each table script only creates tables,
' empties existing tables first, or writes an IF EXISTS update-else-insert for every row.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library.Translation.GeneralsLibrary
Imports ObvaNex.Library.Translation.GeneralsMat
Imports ObvaNex.Materials.Translation.GeneralsMat

''' <summary>
''' Hides the class from COM clients even when the assembly itself is COM-visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class ExpSQL : Implements IDisposable

''' <summary>
''' The data source for every writer method. It is Shared, so a second ExpSQL instance replaces the
''' value for all instances, and Dispose on any instance clears it.
''' </summary>
Private Shared Materials As Materials_Class
''' <summary>
''' The path of the merged script. The constructor rejects an empty value, and Export overwrites any
''' existing file at this path.
''' </summary>
Private Shared FileName As String
''' <summary>
''' When True, the script begins with CREATE DATABASE and USE, and every table is created without
''' testing whether it exists. The constructor then forces ErazeTableBefore and FindIfExist to
''' False.
''' </summary>
Private Shared CreateDatabase As Boolean
''' <summary>
''' Used only when CreateDatabase is True. It is written as a bracketed identifier, with any ']'
''' doubled.
''' </summary>
Private Shared NameOfDatabase As String
''' <summary>
''' Honoured only when CreateDatabase is False. In that case each table block emits a DELETE FROM
''' inside the branch that runs when the table exists.
''' </summary>
Private Shared ErazeTableBefore As Boolean
''' <summary>
''' True exactly when neither CreateDatabase nor ErazeTableBefore is set. This is the same condition
''' under which the writer methods emit per-row IF EXISTS / UPDATE / ELSE before each INSERT.
''' </summary>
Private Shared FindIfExist As Boolean
''' <summary>
''' A value of -1 exports every table plus all link tables. Any other value limits which workers
''' Export creates, and makes the Selections of that table filter the rows written.
''' </summary>
Private Shared SelectionInSelectedTable As TableOfMaterial.Name

'####################################################################
'
' Constructor and Destructor classes
'
'####################################################################
Public Sub New(ByRef mMaterials As Materials_Class, ByVal mFileName As String, _
             ByVal mCreateDatabase As Boolean, _
             ByVal mNameOfDatabase As String, _
             ByVal mErazeTableBefore As Boolean, _
             ByVal mSelectionInSelectedTable As TableOfMaterial.Name)
' Both argument checks run before any shared field is assigned, so a rejected construction leaves
' the values of the previous instance in place.
If mMaterials Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Message.Error104, "Materials_Class")
' Len returns 0 for Nothing as well as for "", so both a missing path and an empty path are
' rejected here.
If Len(mFileName) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Message.Error104, "FileName")

' Every option is stored in a Shared field, because ToSQL, ToSQLLink, ToSQLVersion and
' ToSQLParameters are Shared and read these fields directly.
ExpSQL.Materials = mMaterials
ExpSQL.FileName = mFileName
ExpSQL.CreateDatabase = mCreateDatabase
ExpSQL.NameOfDatabase = mNameOfDatabase
ExpSQL.SelectionInSelectedTable = mSelectionInSelectedTable

' Resolves the three mode flags. Create=True gives Erase=False and Find=False. Create=False with
' Erase=True gives Find=False. Create=False with Erase=False gives Find=True.
If ExpSQL.CreateDatabase Then
  ExpSQL.ErazeTableBefore = False
  ExpSQL.FindIfExist = False
Else
  ExpSQL.ErazeTableBefore = mErazeTableBefore
  ' When tables are emptied first, rows cannot already exist, so the update-before-insert lookup
  ' is turned off.
  If ExpSQL.ErazeTableBefore Then
    ExpSQL.FindIfExist = False
  Else
    ExpSQL.FindIfExist = True
  End If
End If
End Sub

''' <summary>
''' Only the shared Materials reference is released here. The other shared option fields keep their
''' values until the next constructor call.
''' </summary>
Public Sub Dispose() Implements IDisposable.Dispose
Materials = Nothing
' Tells the runtime not to run a finalizer for this instance once Dispose has been called.
GC.SuppressFinalize(Me)
End Sub

'#####################################################################
'
' Progress classes
'
'#####################################################################
#Region "Progress classes"
' Works
Private WithEvents ExpWorkerWorks As System.ComponentModel.BackgroundWorker
' Articles
Private WithEvents ExpWorkerArticles As System.ComponentModel.BackgroundWorker
' BuildingContract
Private WithEvents ExpWorkerBuildingContract As System.ComponentModel.BackgroundWorker
' TechnicalSpecifications
Private WithEvents ExpWorkerTechnicalSpecifications As System.ComponentModel.BackgroundWorker
' Contractors
Private WithEvents ExpWorkerContractors As System.ComponentModel.BackgroundWorker
' Dimensions
Private WithEvents ExpWorkerDimensions As System.ComponentModel.BackgroundWorker
' VATs
Private WithEvents ExpWorkerVATs As System.ComponentModel.BackgroundWorker
' Parameters
Private WithEvents ExpWorkerParameters As System.ComponentModel.BackgroundWorker
' Version
Private WithEvents ExpWorkerVersion As System.ComponentModel.BackgroundWorker
' Work_Work 
Private WithEvents ExpWorkerWork_Work As System.ComponentModel.BackgroundWorker
' Work_Article 
Private WithEvents ExpWorkerWork_Article As System.ComponentModel.BackgroundWorker
' Work_TechnicalSpecification 
Private WithEvents ExpWorkerWork_TechnicalSpecification As System.ComponentModel.BackgroundWorker
' Work_Contractor 
Private WithEvents ExpWorkerWork_Contractor As System.ComponentModel.BackgroundWorker
' Article_Contractor 
Private WithEvents ExpWorkerArticle_Contractor As System.ComponentModel.BackgroundWorker
#End Region

''' <summary>
''' Runs the whole export. It registers the workers, waits on the Progress dialog, then merges the
''' temp files. A failure or cancellation at any stage is passed to Materials.SendError instead of
''' being thrown, so a caller sees Export return normally in every case.
''' </summary>
Public Sub Export()

' The Finally below deletes every temp file that a worker created, whether the export succeeded,
' failed or was cancelled.
Try
  ' Create the progress structure
  Using Progress As New ObvaNex.Library.Progress(Translator.Translate(Message.ExportSQLTitle), True, True, Materials.Plugin.MultiThread, False)
    ' Each worker will be on a new thread, so the progress bar is on the first thread to enable Cancel
    ExpWorkerVersion = New ComponentModel.BackgroundWorker
    ' Version, Parameters, VATs and Dimensions are registered whatever the selection is. The
    ' position of each table in the final script comes from its tempFile slot index, not from the
    ' order of these Add calls.
    Progress.Add(ExpWorkerVersion, Translator.Translate(Message.Progress662))

    ' Parameters is registered even when a single table is selected, so the format settings of all
    ' loaded classes are always exported.
    ExpWorkerParameters = New System.ComponentModel.BackgroundWorker
    Progress.Add(ExpWorkerParameters, Translator.Translate(Message.Progress663))

    ExpWorkerVATs = New ComponentModel.BackgroundWorker
    Progress.Add(ExpWorkerVATs, Translator.Translate(Message.Progress670))

    ExpWorkerDimensions = New ComponentModel.BackgroundWorker
    Progress.Add(ExpWorkerDimensions, Translator.Translate(Message.Progress669))

    ' A worker that is not created stays Nothing, so its DoWork never runs and its tempFile slot
    ' stays Nothing. The merge and delete loops then skip that slot.
    If SelectionInSelectedTable = -1 OrElse SelectionInSelectedTable = TableOfMaterial.Name.Contractors Then
      ExpWorkerContractors = New System.ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerContractors, Translator.Translate(Message.Progress668))
    End If

    ' The same rule applies here: this worker is created only for a full export (-1) or when
    ' TechnicalSpecifications is the selected table.
    If SelectionInSelectedTable = -1 OrElse SelectionInSelectedTable = TableOfMaterial.Name.TechnicalSpecifications Then
      ExpWorkerTechnicalSpecifications = New System.ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerTechnicalSpecifications, Translator.Translate(Message.Progress667))
    End If

    ' The BuildingContract worker is created only for a full export or when BuildingContract is
    ' the selected table.
    If SelectionInSelectedTable = -1 OrElse SelectionInSelectedTable = TableOfMaterial.Name.BuildingContract Then
      ExpWorkerBuildingContract = New System.ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerBuildingContract, Translator.Translate(Message.Progress666))
    End If

    ' The Articles worker is created only for a full export or when Articles is the selected
    ' table.
    If SelectionInSelectedTable = -1 OrElse SelectionInSelectedTable = TableOfMaterial.Name.Articles Then
      ExpWorkerArticles = New System.ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerArticles, Translator.Translate(Message.Progress665))
    End If

    ' Selecting Works also exports the Work_Works link table, because both sides of that link
    ' belong to Works.
    If SelectionInSelectedTable = -1 OrElse SelectionInSelectedTable = TableOfMaterial.Name.Works Then
      ExpWorkerWorks = New ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerWorks, Translator.Translate(Message.Progress664))

      ' Links
      ExpWorkerWork_Work = New ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerWork_Work, Translator.Translate(Message.Progress671))
    End If

    ' The four cross-table link tables are written only in a full export, where both of their
    ' tables are also written.
    If SelectionInSelectedTable = -1 Then
      ExpWorkerWork_Article = New ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerWork_Article, Translator.Translate(Message.Progress672))

      ExpWorkerWork_TechnicalSpecification = New ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerWork_TechnicalSpecification, Translator.Translate(Message.Progress673))

      ExpWorkerWork_Contractor = New ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerWork_Contractor, Translator.Translate(Message.Progress674))

      ExpWorkerArticle_Contractor = New ComponentModel.BackgroundWorker
      Progress.Add(ExpWorkerArticle_Contractor, Translator.Translate(Message.Progress675))
    End If

    ' Export relies on ShowDialog returning only after the registered workers have finished,
    ' because the merge below reads their temp files. Any result other than OK jumps to the Catch,
    ' so no partial script is written to FileName.
    If Progress.ShowDialog() <> Windows.Forms.DialogResult.OK Then
      ' An error recorded by the Progress response is rethrown as it is. Without one, the non-OK
      ' result is treated as a user cancel and reported with a translated message.
      If Not Progress.Response Is Nothing AndAlso Not Progress.Response.Error Is Nothing Then Throw Progress.Response.Error
      Throw New ExceptionTranslated(Message.Error0010) '  Calcul annulé
    End If
  End Using

  ' The second argument False truncates any existing file instead of appending to it.
  Using sw As New System.IO.StreamWriter(FileName, False)

    ' If it is a new database -> Create
    If CreateDatabase Then
      ' GO separates SQL Server batches. Switching to master comes first so that CREATE DATABASE
      ' runs outside the target database. The USE that follows makes every later CREATE TABLE and
      ' INSERT land in the new database.
      sw.WriteLine("USE master;")
      sw.WriteLine("GO")
      ' Doubling ']' keeps a name such as A]B inside a valid bracketed identifier, giving [A]]B].
      sw.WriteLine("CREATE DATABASE [" & Replace(ExpSQL.NameOfDatabase, "]", "]]") & "];")
      sw.WriteLine("GO")
      sw.WriteLine("USE [" & Replace(ExpSQL.NameOfDatabase, "]", "]]") & "];")
      sw.WriteLine("GO")
      sw.WriteLine()
    End If

    ' Merge the files
    For i As Integer = 0 To tempFile.Length - 1
      ' Slots are filled in fixed order: 0 Works, 1 Articles, 2 BuildingContract, 3
      ' TechnicalSpecifications, 4 Contractors, 5 Dimensions, 6 VATs, 7–11 link tables, 12
      ' Parameters, 13 Version. The merged script follows that order. A slot is empty when its
      ' worker was not created or its data class was Nothing.
      If Len(tempFile(i)) > 0 Then
        Using sr As New System.IO.StreamReader(tempFile(i))
          ' The whole temp file is read into memory and written followed by a line break, so each
          ' table block starts on a fresh line.
          sw.WriteLine(sr.ReadToEnd())
          sr.Close()
        End Using
      End If
    Next

    ' Close the file
    sw.Close()
  End Using

Catch ex As System.Exception
  ' Every exception, including the translated cancel error thrown above, ends here and is reported
  ' under the export title.
  Materials.SendError(Translator.Translate(Message.ExportSQLTitle), ex)
Finally
  ' Eliminate the temp files
  For i As Integer = 0 To tempFile.Length - 1
    ' Runs on success and on failure alike. Only slots that a worker actually filled are deleted.
    If Len(tempFile(i)) > 0 Then
      System.IO.File.Delete(tempFile(i))
    End If
  Next
End Try

End Sub
#Region "Progress Exports"
'#######################################################################
' 
' Worksheet Work
'
'#######################################################################
Private tempFile(13) As String
''' <summary>
''' Writes slot 0. The handler first checks for cancellation, then creates a temp file, calls ToSQL,
''' and always reports 100 at the end. The other table handlers follow the same pattern with their
''' own slot.
''' </summary>
Private Sub ExpWorkerWorks_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWorks.DoWork
' A cancel requested before this worker starts leaves slot 0 empty, so nothing for Works is merged
' or deleted.
If ExpWorkerWorks.CancellationPending Then Exit Sub

If Not Materials.Works Is Nothing Then
  ' GetTempFileName creates an empty file and returns its path. The slot is set before ToSQL
  ' writes, so the Finally in Export deletes the file even if writing throws.
  tempFile(0) = My.Computer.FileSystem.GetTempFileName
  ' Passing Nothing means all keys. That happens in a full export, or when Works has no Selections
  ' or an empty one. For example, if Works is the selected table and 3 keys are selected, only
  ' those 3 rows are written. IIf evaluates both branches, so Selections is read in every case.
  ToSQL("Works", Materials.Works, IIf(SelectionInSelectedTable = -1 OrElse _
                                      Materials.Works.Selections Is Nothing OrElse Materials.Works.Selections.Count = 0, Nothing, Materials.Works.Selections), _
                                  tempFile(0), ExpWorkerWorks, e)
End If
' Progress reaches 100 even when Works is Nothing, and also after ToSQL returns early on cancel
' with e.Cancel set.
ExpWorkerWorks.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Article
'
'#######################################################################
Private Sub ExpWorkerArticles_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerArticles.DoWork
' Same pattern as the Works handler, using slot 1 and the Articles data.
If ExpWorkerArticles.CancellationPending Then Exit Sub

If Not Materials.Articles Is Nothing Then
  ' The temp file is created before writing so that Export can delete it even if ToSQL throws.
  tempFile(1) = My.Computer.FileSystem.GetTempFileName
  ' Articles.Selections filters the rows only when Articles is the selected table and has at least
  ' one selection. Otherwise Nothing is passed and every article is written.
  ToSQL("Articles", Materials.Articles, IIf(SelectionInSelectedTable = -1 OrElse _
                                            Materials.Articles.Selections Is Nothing OrElse Materials.Articles.Selections.Count = 0, Nothing, Materials.Articles.Selections), _
                                        tempFile(1), ExpWorkerArticles, e)
End If
' This report completes the bar for this worker after ToSQL's per-row reports.
ExpWorkerArticles.ReportProgress(100)
End Sub


'#######################################################################
' 
' Worksheet Building contract
'
'#######################################################################
Private Sub ExpWorkerBuildingContract_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerBuildingContract.DoWork
' Same pattern, using slot 2 and the BuildingContract data.
If ExpWorkerBuildingContract.CancellationPending Then Exit Sub

If Not Materials.BuildingContract Is Nothing Then
  tempFile(2) = My.Computer.FileSystem.GetTempFileName
  ' The selection filter applies only when BuildingContract is the selected table and its
  ' Selections is non-empty.
  ToSQL("BuildingContract", Materials.BuildingContract, IIf(SelectionInSelectedTable = -1 OrElse _
                                                            Materials.BuildingContract.Selections Is Nothing OrElse Materials.BuildingContract.Selections.Count = 0, Nothing, Materials.BuildingContract.Selections), _
                                                        tempFile(2), ExpWorkerBuildingContract, e)
End If
ExpWorkerBuildingContract.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Technical specifications
'
'#######################################################################
Private Sub ExpWorkerTechnicalSpecifications_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerTechnicalSpecifications.DoWork
' Same pattern, using slot 3 and the TechnicalSpecifications data.
If ExpWorkerTechnicalSpecifications.CancellationPending Then Exit Sub

If Not Materials.TechnicalSpecifications Is Nothing Then
  tempFile(3) = My.Computer.FileSystem.GetTempFileName
  ' With no selection, or in a full export, Nothing is passed and every technical specification is
  ' written.
  ToSQL("TechnicalSpecifications", Materials.TechnicalSpecifications, _
        IIf(SelectionInSelectedTable = -1 OrElse Materials.TechnicalSpecifications.Selections Is Nothing OrElse _
            Materials.TechnicalSpecifications.Selections.Count = 0, _
            Nothing, Materials.TechnicalSpecifications.Selections), _
        tempFile(3), ExpWorkerTechnicalSpecifications, e)
End If
ExpWorkerTechnicalSpecifications.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Contractors
'
'#######################################################################
Private Sub ExpWorkerContractors_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerContractors.DoWork
' Same pattern, using slot 4 and the Contractors data.
If ExpWorkerContractors.CancellationPending Then Exit Sub

If Not Materials.Contractors Is Nothing Then
  tempFile(4) = My.Computer.FileSystem.GetTempFileName
  ' The Contractors selection is applied under the same rule as the other tables.
  ToSQL("Contractors", Materials.Contractors, IIf(SelectionInSelectedTable = -1 OrElse _
                                                  Materials.Contractors.Selections Is Nothing OrElse Materials.Contractors.Selections.Count = 0, Nothing, Materials.Contractors.Selections), _
                                              tempFile(4), ExpWorkerContractors, e)
End If
ExpWorkerContractors.ReportProgress(100)
End Sub


'#######################################################################
' 
' Worksheet Dimensions
'
'#######################################################################
Private Sub ExpWorkerDimensions_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerDimensions.DoWork
' Same pattern, using slot 5. ToSQL treats the table name "Dimensions" specially when it reads
' rows.
If ExpWorkerDimensions.CancellationPending Then Exit Sub

If Not Materials.Dimensions Is Nothing Then
  tempFile(5) = My.Computer.FileSystem.GetTempFileName
  ' This worker runs even when another table is selected. In that case SelectionInSelectedTable is
  ' not -1, so a non-empty Dimensions.Selections restricts the rows written.
  ToSQL("Dimensions", Materials.Dimensions, IIf(SelectionInSelectedTable = -1 OrElse _
                                                Materials.Dimensions.Selections Is Nothing OrElse Materials.Dimensions.Selections.Count = 0, Nothing, Materials.Dimensions.Selections), _
                                            tempFile(5), ExpWorkerDimensions, e)
End If
ExpWorkerDimensions.ReportProgress(100)
End Sub


'#######################################################################
' 
' Worksheet VAT
'
'#######################################################################
Private Sub ExpWorkerVATs_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerVATs.DoWork
' Same pattern, using slot 6. ToSQL writes the Code column of VATs as an int instead of a varchar.
If ExpWorkerVATs.CancellationPending Then Exit Sub

If Not Materials.VATs Is Nothing Then
  tempFile(6) = My.Computer.FileSystem.GetTempFileName
  ' As with Dimensions, this worker always runs, and a non-empty VATs.Selections filters rows
  ' whenever the export is not a full one.
  ToSQL("VATs", Materials.VATs, IIf(SelectionInSelectedTable = -1 OrElse _
                                    Materials.VATs.Selections Is Nothing OrElse Materials.VATs.Selections.Count = 0, Nothing, Materials.VATs.Selections), _
                                tempFile(6), ExpWorkerVATs, e)
End If
ExpWorkerVATs.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Work_Work links
'
'#######################################################################
Private Sub ExpWorkerWork_Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_Work.DoWork
' Link handlers call ToSQLLink with a column set and a two-key row table, instead of a data class.
' This one writes slot 7.
If ExpWorkerWork_Work.CancellationPending Then Exit Sub

' Both the Works class and its Works link data must exist. Otherwise slot 7 stays empty and
' nothing for this table is merged.
If Not Materials.Works Is Nothing AndAlso Not Materials.Works.sDataWorksLink Is Nothing Then
  tempFile(7) = My.Computer.FileSystem.GetTempFileName
  ' The columns come from GetColumnsWorksLink and the rows from sDataWorksLink, so each link row
  ' is written with the column names of its own table.
  ToSQLLink("Work_Works_Links", Materials.Works.GetColumnsWorksLink, Materials.Works.sDataWorksLink, tempFile(7), ExpWorkerWork_Work, e)
End If
ExpWorkerWork_Work.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Work_Article links
'
'#######################################################################
Private Sub ExpWorkerWork_Article_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_Article.DoWork
' Writes slot 8, and only in a full export.
If ExpWorkerWork_Article.CancellationPending Then Exit Sub

' Works, Articles and the Works→Articles link data must all be present before anything is written.
If Not Materials.Works Is Nothing AndAlso Not Materials.Articles Is Nothing AndAlso Not Materials.Works.sDataArticlesLink Is Nothing Then
  tempFile(8) = My.Computer.FileSystem.GetTempFileName
  ToSQLLink("Work_Articles_Links", Materials.Works.GetColumnsArticlesLink, Materials.Works.sDataArticlesLink, tempFile(8), ExpWorkerWork_Article, e)
End If
ExpWorkerWork_Article.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Work_TechnicalSpecification links
'
'#######################################################################
Private Sub ExpWorkerWork_TechnicalSpecification_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_TechnicalSpecification.DoWork
' Writes slot 9, and only in a full export.
If ExpWorkerWork_TechnicalSpecification.CancellationPending Then Exit Sub

' The link is written only when both Works and TechnicalSpecifications exist along with the link
' data held by Works.
If Not Materials.Works Is Nothing AndAlso Not Materials.TechnicalSpecifications Is Nothing AndAlso Not Materials.Works.sDataTechnicalSpecificationsLink Is Nothing Then
  tempFile(9) = My.Computer.FileSystem.GetTempFileName
  ToSQLLink("Work_TechnicalSpecifications_Links", Materials.Works.GetColumnsTechnicalSpecificationsLink, Materials.Works.sDataTechnicalSpecificationsLink, tempFile(9), ExpWorkerWork_TechnicalSpecification, e)
End If
ExpWorkerWork_TechnicalSpecification.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Work_Contractor links
'
'#######################################################################
Private Sub ExpWorkerWork_Contractor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerWork_Contractor.DoWork
' Writes slot 10, and only in a full export.
If ExpWorkerWork_Contractor.CancellationPending Then Exit Sub

' Requires Works, Contractors and the contractor link data held by Works.
If Not Materials.Works Is Nothing AndAlso Not Materials.Contractors Is Nothing AndAlso Not Materials.Works.sDataContractorsLink Is Nothing Then
  tempFile(10) = My.Computer.FileSystem.GetTempFileName
  ToSQLLink("Work_Contractors_Links", Materials.Works.GetColumnsContractorsLink, Materials.Works.sDataContractorsLink, tempFile(10), ExpWorkerWork_Contractor, e)
End If
ExpWorkerWork_Contractor.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Article_Contractor links
'
'#######################################################################
Private Sub ExpWorkerArticle_Contractor_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerArticle_Contractor.DoWork
' Writes slot 11. This link data is held by Articles, not by Works.
If ExpWorkerArticle_Contractor.CancellationPending Then Exit Sub

' Requires Articles, Contractors and Articles.sDataContractorsLink.
If Not Materials.Articles Is Nothing AndAlso Not Materials.Contractors Is Nothing AndAlso Not Materials.Articles.sDataContractorsLink Is Nothing Then
  tempFile(11) = My.Computer.FileSystem.GetTempFileName
  ToSQLLink("Article_Contractors_Links", Materials.Articles.GetColumnsContractorsLink, Materials.Articles.sDataContractorsLink, tempFile(11), ExpWorkerArticle_Contractor, e)
End If
ExpWorkerArticle_Contractor.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Parameters
'
'#######################################################################
Private Sub ExpWorkerParameters_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerParameters.DoWork
' Writes slot 12. The parameters come from the plugin and from every loaded class, not from a
' single table.
If ExpWorkerParameters.CancellationPending Then Exit Sub

' The whole Parameters block is skipped when Works is Nothing, even if other classes are loaded.
If Not Materials.Works Is Nothing Then
  tempFile(12) = My.Computer.FileSystem.GetTempFileName
  ToSQLParameters(tempFile(12), ExpWorkerParameters, e)
End If
ExpWorkerParameters.ReportProgress(100)
End Sub

'#######################################################################
' 
' Worksheet Version
'
'#######################################################################
Private Sub ExpWorkerVersion_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWorkerVersion.DoWork
' Writes slot 13, which is the last block of the merged script.
If ExpWorkerVersion.CancellationPending Then Exit Sub

' Version is also gated on Works being loaded, although ToSQLVersion reads only plugin values.
If Not Materials.Works Is Nothing Then
  tempFile(13) = My.Computer.FileSystem.GetTempFileName
  ToSQLVersion(tempFile(13), ExpWorkerVersion, e)
End If
ExpWorkerVersion.ReportProgress(100)
End Sub
#End Region

#Region "Shared Functions"
'#####################################################################
' Shared Function : ToSQL(sClass, Selection,  TempFileName)
'
' Export the titles and the data of the  class into a temp file
'
' arguments
'   sClass                : Class where read the data
'   Selection             : The list of keys to be read (if not given, Nothing, all the keys will be saved)
'   TempFileName          : Name of temponary file to save
'   Worker                :  Return variable of Background worker
'   e                     : Return variable of Background worker
'
'#####################################################################
Private Shared Sub ToSQL(ByVal NameTable As String, _
                       ByRef sClass As Object, ByRef Selection As SelectionsDefinition, _
                       ByVal TempFileName As String, _
                       ByRef Worker As System.ComponentModel.BackgroundWorker, ByVal e As ComponentModel.DoWorkEventArgs)

' Report progress to 'UserState'
Worker.ReportProgress(0)

' i walks the columns and j walks the row keys. Both are reused across the CREATE TABLE pass and
' the row pass.
Dim i As Integer
Dim j As Integer
Dim Keys() As String
' sClass is typed Object, so GetColumns, Count, the indexer and Units are bound at run time.
' GetKeys(sClass) likewise picks the overload that matches the actual class passed in.
Dim Columns As Columns = sClass.GetColumns
Dim ColumnsQuery() As String
'

Using sw As New System.IO.StreamWriter(TempFileName, False)
  ' The banner comment lets a reader of the merged script find where each table block starts.
  sw.WriteLine("-- #####################################################################")
  sw.WriteLine("--")
  sw.WriteLine("-- IMPORTATION OF " & NameTable)
  sw.WriteLine("--")
  sw.WriteLine("-- #####################################################################")
  ' Outside create mode, the CREATE TABLE below becomes the ELSE branch of an IF EXISTS on
  ' INFORMATION_SCHEMA.TABLES, so the table is created only when it is missing. When erasing, the
  ' existing rows are deleted in the IF branch.
  If Not CreateDatabase Then
    sw.WriteLine("IF EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE' AND TABLE_NAME='" & NameTable & "')")
    If ErazeTableBefore Then
      sw.WriteLine("  DELETE FROM [" & NameTable & "];")
    End If
    sw.WriteLine("ELSE")
  End If

  ' Indexes holds the positions of the primary-key columns. The row pass uses these positions to
  ' send key columns to the WHERE list and the other columns to the SET list. This assumes
  ' Columns.KeysAll lists names in the same order as the Columns indexes.
  Dim Indexes As New List(Of Integer)
  Dim PrimaryKeys As New List(Of String)
  sw.WriteLine("  CREATE TABLE [" & NameTable & "](")
  ' Column definitions are collected first, each ending with a comma. The PRIMARY KEY clause
  ' written afterwards closes the list, so the last comma is valid.
  Dim sk As New System.Text.StringBuilder
  For i = 0 To Columns.Count - 1
    With Columns(i)
      ' A primary-key column named code (compared case-insensitively) gets a fixed SQL type.
      ' Because this branch requires IsPrimaryKey, the inner IIf always picks "", and no Unique or
      ' default text is added.
      If .IsPrimaryKey AndAlso .Name.ToLower = "code" Then
        ' For VATs the code column is an int, and the row pass formats its values with
        ' GetIntegerForDB to match.
        If NameTable = "VATs" Then
          sk.AppendLine("   [" & .Name & "] int" & _
             (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
        Else
          ' A negative MaxLength means no declared length, so the key is sized varchar(255). The
          ' text type is not used here, because that type cannot be part of a SQL Server primary
          ' key.
          If .MaxLength < 0 Then
            sk.AppendLine("   [" & .Name & "] varchar(255)" & _
               IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", _
                   IIf(Len(.DefaultValue) > 0, "'" & .DefaultValue & "'", ""))) & ",")
          Else
            sk.AppendLine("   [" & .Name & "] varchar(" & .MaxLength & ")" & _
                          IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", _
                   IIf(Len(.DefaultValue) > 0, "'" & .DefaultValue & "'", ""))) & ",")
          End If
        End If
      Else
        ' Other columns map by Type: BooleanBit→bit, Date→datetime, Decimal→float, Integer→int.
        ' Anything else becomes text when MaxLength is negative, or varchar(MaxLength) otherwise.
        ' Only non-key columns can receive Unique. For example, Name with MaxLength 50 and Unique
        ' gives "[Name] varchar(50) Unique,".
        Select Case .Type
          Case ColumnTypeDefinition.BooleanBit
            ' A bit column never receives Unique, whatever the column's Unique flag says.
            sk.AppendLine("   [" & .Name & "] bit,")
          Case ColumnTypeDefinition.Date
            sk.AppendLine("   [" & .Name & "] datetime" & _
                     (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
          Case ColumnTypeDefinition.Decimal
            sk.AppendLine("   [" & .Name & "] float" & (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
          Case ColumnTypeDefinition.Integer
            sk.AppendLine("   [" & .Name & "] int" & (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
          Case Else
            If .MaxLength < 0 Then
              sk.AppendLine("   [" & .Name & "] text" & _
                 IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", _
                   IIf(Len(.DefaultValue) > 0, "'" & .DefaultValue & "'", ""))) & ",")
            Else
              sk.AppendLine("   [" & .Name & "] varchar(" & .MaxLength & ")" & _
                            IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", _
                   IIf(Len(.DefaultValue) > 0, "'" & .DefaultValue & "'", ""))) & ",")
            End If
        End Select
      End If
      ' The key list is gathered in column order, which also fixes the order of the columns in the
      ' PRIMARY KEY clause.
      If .IsPrimaryKey Then
        Indexes.Add(i)
        PrimaryKeys.Add(.Name)
      End If
    End With
  Next
  sw.Write(sk.ToString)
  ' Join places each key name in its own brackets. Keys {Code} give PRIMARY KEY ([Code]), and keys
  ' {A, B} give PRIMARY KEY ([A], [B]).
  sw.Write("   PRIMARY KEY ([" & Join(PrimaryKeys.ToArray, "], [") & "])")
  sw.WriteLine(");")
  ' GO ends the schema batch, so the table exists before the batch that holds the row statements
  ' runs.
  sw.WriteLine("GO")

  ' With no rows, the method jumps to the final blank line and writes no second GO, because the
  ' schema batch above is already closed.
  If sClass.Count = 0 Then GoTo NextWriteLine

  ' The column names are used both for the INSERT column list and to read each value from the row
  ' by name.
  ColumnsQuery = Columns.KeysAll
  ' Keys fixes the order in which rows are written, and is also the denominator of the progress
  ' percentage.
  Keys = GetKeys(sClass)

  ' It is the Dimensions worksheet
  Dim isDimensions As Boolean
  Dim DefDim As DimensionDefinition
  Dim RowArray As ObvaNex.Library.Row

  Dim ListFN As List(Of String)
  Dim ListSQL As List(Of String)

  ListFN = New List(Of String)
  ' For Dimensions, the indexer can return Nothing for a key. In that case the row is read from
  ' Units under the same key.
  isDimensions = (NameTable.ToLower = "dimensions")
  For j = 0 To Keys.Length - 1
    ' If the level is 4, save the value. If level = -1, save all the keys.
    If Selection Is Nothing OrElse Selection.ContainsKey(Keys(j)) Then
      If isDimensions Then
        DefDim = sClass(Keys(j))
        If DefDim Is Nothing Then
          ' Control values of units
          RowArray = sClass.Units(Keys(j)).GetRow
        Else
          ' Dimension rows come from the definition's GetRow. Other classes use their indexer's
          ' GetRow below.
          RowArray = DefDim.GetRow
        End If
      Else
        RowArray = sClass(Keys(j)).GetRow
      End If

      ' In upsert mode, each row first produces key=value pairs (ListFN) and non-key assignments
      ' (ListSQL). For a table with key Code and column Name, the output is IF EXISTS(SELECT 1
      ' FROM T WHERE [Code]=v) UPDATE [T] SET [Name]=n WHERE [Code]=v, then ELSE, then the INSERT.
      If Not CreateDatabase AndAlso Not ErazeTableBefore Then
        ' Both lists are rebuilt for every row, so values from one row never leak into the WHERE
        ' or SET of the next.
        ListSQL = New List(Of String)
        ListFN = New List(Of String)
        For i = 0 To ColumnsQuery.Length - 1
          If Indexes.IndexOf(i) >= 0 Then
            ' A key named code uses the same type rule as the CREATE TABLE pass: integer for VATs,
            ' string otherwise. This keeps the literal comparable with the declared column type.
            If ColumnsQuery(i).ToLower = "code" Then
              If NameTable.ToLower = "vats" Then
                ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(ColumnsQuery(i))))
              Else
                ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(ColumnsQuery(i))))
              End If
            Else
              ' Other key columns are formatted by their declared Type, with the SQL Server
              ' flavour of date literal.
              Select Case Columns(i).Type
                Case ColumnTypeDefinition.Decimal
                  ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                             ObvaNex.Library.SQL.GetDoubleForDB(RowArray.Item(ColumnsQuery(i))))
                Case ColumnTypeDefinition.Integer
                  ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                             ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(ColumnsQuery(i))))
                Case ColumnTypeDefinition.BooleanBit
                  ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                             ObvaNex.Library.SQL.GetBooleanForDB(RowArray.Item(ColumnsQuery(i))))
                Case ColumnTypeDefinition.Date
                  ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                             ObvaNex.Library.SQL.GetDateForDB(RowArray.Item(ColumnsQuery(i)), TypeQuerySQL.SQLServer))
                Case Else
                  ListFN.Add("[" & ColumnsQuery(i) & "]=" & _
                             ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(ColumnsQuery(i))))
              End Select
            End If
          Else
            ' Non-key columns go to SET and use the same type-to-formatter mapping as the key
            ' columns.
            Select Case Columns(i).Type
              Case ColumnTypeDefinition.Decimal
                ListSQL.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetDoubleForDB(RowArray.Item(ColumnsQuery(i))))
              Case ColumnTypeDefinition.Integer
                ListSQL.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(ColumnsQuery(i))))
              Case ColumnTypeDefinition.BooleanBit
                ListSQL.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetBooleanForDB(RowArray.Item(ColumnsQuery(i))))
              Case ColumnTypeDefinition.Date
                ListSQL.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetDateForDB(RowArray.Item(ColumnsQuery(i)), TypeQuerySQL.SQLServer))
              Case Else
                ListSQL.Add("[" & ColumnsQuery(i) & "]=" & _
                           ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(ColumnsQuery(i))))
            End Select
          End If
        Next
        ' The IF EXISTS, UPDATE and ELSE lines form one statement, with the INSERT written next as
        ' its ELSE branch. An existing row is therefore updated in place, and a missing row is
        ' inserted.
        sw.WriteLine("IF EXISTS(SELECT 1 FROM " & NameTable & _
                     " WHERE " & Join(ListFN.ToArray, " AND ") & ")")

        sw.WriteLine(" UPDATE [" & NameTable & "] SET " & Join(ListSQL.ToArray, ", ") & _
                     " WHERE " & Join(ListFN.ToArray, " AND ") & ";")

        sw.WriteLine("ELSE")
      End If

      ' The values are built in ColumnsQuery order, so the Nth value always lines up with the Nth
      ' name in the INSERT column list.
      ListSQL = New List(Of String)
      For i = 0 To ColumnsQuery.Length - 1
        ' The code column is formatted the same way as in the WHERE clause: integer for VATs,
        ' string for every other table.
        If ColumnsQuery(i).ToLower = "code" Then
          If NameTable.ToLower = "vats" Then
            ListSQL.Add(ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(ColumnsQuery(i))))
          Else
            ListSQL.Add(ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(ColumnsQuery(i))))
          End If
        Else
          Select Case Columns(i).Type
            Case ColumnTypeDefinition.Decimal
              ListSQL.Add(ObvaNex.Library.SQL.GetDoubleForDB(RowArray.Item(ColumnsQuery(i))))
            Case ColumnTypeDefinition.Integer
              ListSQL.Add(ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(ColumnsQuery(i))))
            Case ColumnTypeDefinition.BooleanBit
              ListSQL.Add(ObvaNex.Library.SQL.GetBooleanForDB(RowArray.Item(ColumnsQuery(i))))
            Case ColumnTypeDefinition.Date
              ListSQL.Add(ObvaNex.Library.SQL.GetDateForDB(RowArray.Item(ColumnsQuery(i)), TypeQuerySQL.SQLServer))
            Case Else
              ListSQL.Add(ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(ColumnsQuery(i))))
          End Select
        End If

      Next
      ' In create or erase mode, this INSERT stands alone. In upsert mode, it is the ELSE branch
      ' of the preceding IF.
      sw.WriteLine(" INSERT INTO [" & NameTable & "] ([" & _
                   Join(ColumnsQuery, "], [") & "]) VALUES (" & _
                   Join(ListSQL.ToArray(), ", ") & ");")
    End If

    ' Report the percent of progress to Worker (if requested) and check for cancellation.
    Worker.ReportProgress(j / Keys.Length * 100)
    ' The progress reported just before this line uses j before the row is counted. With 4 keys it
    ' reports 0, 25, 50, 75, and the handler's final ReportProgress(100) completes the bar. A
    ' cancel is checked after every row, whether or not the row was selected.
    If Worker.CancellationPending Then
      ' Set the e.Cancel flag so that the calling object can determine that the task was canceled.
      Try
        ' The stream is closed so the partial temp file is released. The enclosing Using disposes
        ' it again on Exit Sub, which a closed StreamWriter tolerates.
        If Not sw Is Nothing Then sw.Close()
      Catch
      End Try
      ' e.Cancel marks the worker as cancelled. The temp file stays in its slot with partial
      ' content, and Export deletes it in its Finally.
      e.Cancel = True
      Exit Sub
    End If
  Next

  ' This GO ends the batch that holds the row statements for this table.
  sw.WriteLine("GO")
NextWriteLine:
  ' The blank line separates this block from the banner of the next merged file.
  sw.WriteLine()

  sw.Close()
End Using
End Sub

'#####################################################################
' Shared Function : ToSQLLink(NameTable,Columns, Rows, TempFileName)
'
' Export the relations data into a temp file
'
' arguments
'   NameTable             : Name of table in the database
'   Columns               : Columns of table
'   Rows                  : Rows colection
'   TempFileName          : Name of temponary file to save
'   Worker                :  Return variable of Background worker
'   e                     : Return variable of Background worker
'
'#####################################################################
Private Shared Sub ToSQLLink(ByVal NameTable As String, ByVal Columns As Columns, _
                           ByRef sData As Library.ITable2, ByVal TempFileName As String, _
                           ByRef Worker As System.ComponentModel.BackgroundWorker, _
                           ByVal e As System.ComponentModel.DoWorkEventArgs)

' Report progress to 'UserState'
Worker.ReportProgress(0)

' i walks the link columns and j walks the composite row keys.
Dim i As Integer
Dim j As Integer

' Keys holds the column names of the link table. Keys1 holds one composite key per link row.
Dim Keys() As String
Dim Keys1() As String

'
Using sw As New System.IO.StreamWriter(TempFileName, False)
  ' The same banner format as ToSQL, so every block in the merged script is marked the same way.
  sw.WriteLine("-- #####################################################################")
  sw.WriteLine("--")
  sw.WriteLine("-- IMPORTATION OF " & NameTable)
  sw.WriteLine("--")
  sw.WriteLine("-- #####################################################################")
  ' The same existence guard as ToSQL: create only if missing, and delete existing rows first when
  ' erasing.
  If Not CreateDatabase Then
    sw.WriteLine("IF EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE' AND TABLE_NAME='" & NameTable & "')")
    If ErazeTableBefore Then
      sw.WriteLine("  DELETE FROM [" & NameTable & "];")
    End If
    sw.WriteLine("ELSE")
  End If

  ' Indexes records the positions of the key columns, which later route values to the WHERE list
  ' instead of the SET list.
  Dim Indexes As New List(Of Integer)
  Dim PrimaryKeys As New List(Of String)
  sw.WriteLine("  CREATE TABLE [" & NameTable & "](")
  Dim s As New System.Text.StringBuilder
  ' Link columns use the same type mapping as ToSQL's non-code columns. There is no special
  ' code-column rule here, so a string key with MaxLength below 0 is declared as text.
  For i = 0 To Columns.Count - 1
    With Columns(i)
      Select Case .Type
        Case ColumnTypeDefinition.Decimal
          s.AppendLine("   [" & .Name & "] float" & _
                     (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
        Case ColumnTypeDefinition.Integer
          s.AppendLine("   [" & .Name & "] int" & _
            (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
        Case ColumnTypeDefinition.BooleanBit
          ' As in ToSQL, a bit column never receives Unique.
          s.AppendLine("   [" & .Name & "] bit,")
        Case ColumnTypeDefinition.Date
          s.AppendLine("   [" & .Name & "] datetime" & _
                     (IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", ""))) & ",")
        Case Else
          If .MaxLength < 0 Then
            s.AppendLine("   [" & .Name & "] text" & _
               IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", _
                   IIf(Len(.DefaultValue) > 0, "'" & .DefaultValue & "'", ""))) & ",")
          Else
            s.AppendLine("   [" & .Name & "] varchar(" & .MaxLength & ")" & _
                         IIf(.IsPrimaryKey, "", IIf(.Unique, " Unique", _
                   IIf(Len(.DefaultValue) > 0, "'" & .DefaultValue & "'", ""))) & ",")
          End If
      End Select
      If .IsPrimaryKey Then
        Indexes.Add(i)
        PrimaryKeys.Add(.Name)
      End If
    End With
  Next
  sw.Write(s.ToString)
  ' The PRIMARY KEY clause closes the column list that the trailing commas leave open.
  sw.Write("   PRIMARY KEY ([" & Join(PrimaryKeys.ToArray, "], [") & "])")
  sw.WriteLine(");")
  ' GO ends the schema batch before any row batch.
  sw.WriteLine("GO")

  ' Unlike ToSQL, an empty link table writes no row batch and no second GO. Only the blank line is
  ' written.
  If sData.Count <> 0 Then
    Keys = Columns.KeysAll
    ' Each composite key joins the two row keys with "#¤#". Split turns it back into two parts for
    ' the Rows lookup. For example, "W1#¤#A7" becomes Rows("W1", "A7"). Neither part may itself
    ' contain the separator.
    Keys1 = sData.KeysBySeparator("#¤#")

    Dim ListFN As List(Of String)
    Dim ListSQL As List(Of String)

    Dim KeysSearch() As String
    Dim RowArray As ObvaNex.Library.Row

    ListFN = New List(Of String)
    For j = 0 To Keys1.Length - 1
      KeysSearch = Split(Keys1(j), "#¤#")
      ' Only the first two parts of the split key are used, so the link data is expected to be
      ' keyed by exactly two values.
      RowArray = sData.Rows(KeysSearch(0), KeysSearch(1))

      ' The same upsert mode as ToSQL. Key columns build the WHERE clause and the other columns
      ' build SET.
      If Not CreateDatabase AndAlso Not ErazeTableBefore Then
        ListSQL = New List(Of String)
        ListFN = New List(Of String)
        For i = 0 To Keys.Length - 1
          ' The CInt has no effect, because i is already an Integer.
          If Indexes.IndexOf(CInt(i)) >= 0 Then
            Select Case Columns(i).Type
              Case ColumnTypeDefinition.Decimal
                ListFN.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetDoubleForDB(RowArray.Item(Keys(i))))
              Case ColumnTypeDefinition.Integer
                ListFN.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(Keys(i))))
              Case ColumnTypeDefinition.BooleanBit
                ListFN.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetBooleanForDB(CBool(RowArray.Item(Keys(i)))))
              Case ColumnTypeDefinition.Date
                ListFN.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetDateForDB(RowArray.Item(Keys(i)), TypeQuerySQL.SQLServer))
              Case Else
                ListFN.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(Keys(i))))
            End Select
          Else
            ' Non-key link columns are formatted by Type into SET assignments.
            Select Case Columns(i).Type
              Case ColumnTypeDefinition.Decimal
                ListSQL.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetDoubleForDB(RowArray.Item(Keys(i))))
              Case ColumnTypeDefinition.Integer
                ListSQL.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(Keys(i))))
              Case ColumnTypeDefinition.BooleanBit
                ListSQL.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetBooleanForDB(CBool(RowArray.Item(Keys(i)))))
              Case ColumnTypeDefinition.Date
                ListSQL.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetDateForDB(RowArray.Item(Keys(i)), TypeQuerySQL.SQLServer))
              Case Else
                ListSQL.Add("[" & Keys(i) & "]=" & _
                           ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(Keys(i))))
            End Select
          End If
        Next
        sw.WriteLine("IF EXISTS(SELECT 1 FROM " & NameTable & _
                     " WHERE " & Join(ListFN.ToArray, " AND ") & ";)")

        sw.WriteLine(" UPDATE [" & NameTable & "] SET " & Join(ListSQL.ToArray, ", ") & _
                     " WHERE " & Join(ListFN.ToArray, " AND ") & ";")

        sw.WriteLine("ELSE")
      End If

      ' The INSERT values follow the Keys order, matching the column list written with them.
      ListSQL = New List(Of String)
      For i = 0 To Keys.Length - 1
        Select Case Columns(i).Type
          Case ColumnTypeDefinition.Decimal
            ListSQL.Add(ObvaNex.Library.SQL.GetDoubleForDB(RowArray.Item(Keys(i))))
          Case ColumnTypeDefinition.Integer
            ListSQL.Add(ObvaNex.Library.SQL.GetIntegerForDB(RowArray.Item(Keys(i))))
          Case ColumnTypeDefinition.BooleanBit
            ListSQL.Add(ObvaNex.Library.SQL.GetBooleanForDB(RowArray.Item(Keys(i))))
          Case ColumnTypeDefinition.Date
            ListSQL.Add(ObvaNex.Library.SQL.GetDateForDB(RowArray.Item(Keys(i)), TypeQuerySQL.SQLServer))
          Case Else
            ListSQL.Add(ObvaNex.Library.SQL.GetStringForDB(RowArray.Item(Keys(i))))
        End Select

      Next
      ' The INSERT stands alone in create or erase mode, and is the ELSE branch in upsert mode.
      sw.WriteLine(" INSERT INTO [" & NameTable & "] ([" & _
                   Join(Keys, "], [") & "]) VALUES (" & _
                   Join(ListSQL.ToArray(), ", ") & ");")

      ' The percentage uses j before the row is counted. With 5 links it reports 0, 20, 40, 60, 80
      ' before the handler's final 100.
      Worker.ReportProgress(j / Keys1.Length * 100)
      ' A cancel stops after the current row. The partial temp file is left for Export's Finally
      ' to delete.
      If Worker.CancellationPending Then
        ' Set the e.Cancel flag so that the calling object can determine that the task was canceled.
        Try
          If Not sw Is Nothing Then
            sw.Close()
            sw.Dispose()
          End If
        Catch
        End Try
        ' e.Cancel lets the BackgroundWorker report this run as cancelled instead of completed.
        e.Cancel = True
        Exit Sub
      End If
    Next
    ' This GO ends the batch of link rows, and is written only when at least one row exists.
    sw.WriteLine("GO")
  End If
  sw.WriteLine()

  sw.Close()
  ' The explicit Close and Dispose come before the Using disposes the writer again, which is
  ' harmless for a StreamWriter.
  sw.Dispose()
End Using
End Sub

'#####################################################################
' Shared Function : ToSQLVersion(TempFileName)
'
' Export the version information data into a temp file
'
'#####################################################################
Private Shared Sub ToSQLVersion(ByVal TempFileName As String, ByRef Worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)

' Report progress to 'UserState'
Worker.ReportProgress(0)

'
'-- Work table
'#####################################################################
Using sw As New System.IO.StreamWriter(TempFileName, False)
  ' Version has a fixed schema, so no column metadata is read.
  sw.WriteLine("-- #####################################################################")
  sw.WriteLine("--")
  sw.WriteLine("-- IMPORTATION OF Version")
  sw.WriteLine("--")
  sw.WriteLine("-- #####################################################################")
  ' The same existence guard as the other tables: create the table only if missing, and empty it
  ' first when erasing.
  If Not CreateDatabase Then
    sw.WriteLine("IF EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE' AND TABLE_NAME='Version')")
    If ErazeTableBefore Then
      sw.WriteLine("  DELETE FROM [Version];")
    End If
    sw.WriteLine("ELSE")
  End If

  ' The table has three columns keyed on Number, which receives Plugin.VersionLibrary.
  sw.WriteLine("  CREATE TABLE [Version](")
  sw.WriteLine("   [Number] int,")
  sw.WriteLine("   [Description] varchar(255),")
  sw.WriteLine("   [Date] datetime,")
  sw.WriteLine("   PRIMARY KEY ([Number]));")
  sw.WriteLine("GO")

  ' In upsert mode, an existing row with the same library number is refreshed instead of
  ' duplicated.
  If Not CreateDatabase AndAlso Not ErazeTableBefore Then
    sw.WriteLine("IF EXISTS(SELECT 1 FROM Version WHERE [Number]=" & _
                 ObvaNex.Library.SQL.GetIntegerForDB(Materials.Plugin.VersionLibrary) & ")")

    ' The description falls back to the plugin Name when Description is empty. The UPDATE stores
    ' the text as it is, while the INSERT below prefixes it with "From: ".
    sw.WriteLine(" UPDATE [Version] SET [Description]=" & _
                 ObvaNex.Library.SQL.GetStringForDB(IIf(Len(Materials.Plugin.Description) = 0, Materials.Plugin.Name, Materials.Plugin.Description)) & _
                 ", [Date]=" & ObvaNex.Library.SQL.GetDateForDB(Now(), TypeQuerySQL.SQLServer) & " WHERE [Number]=" & ObvaNex.Library.SQL.GetIntegerForDB(Materials.Plugin.VersionLibrary) & ";")
    sw.WriteLine("ELSE")
  End If

  ' This INSERT is the only statement in create or erase mode.
  sw.WriteLine(" INSERT INTO [Version] ([Number], [Description], [Date]) VALUES (" & _
               ObvaNex.Library.SQL.GetIntegerForDB(Materials.Plugin.VersionLibrary) & ", " & _
               ObvaNex.Library.SQL.GetStringForDB("From: " & IIf(Len(Materials.Plugin.Description) = 0, Materials.Plugin.Name, Materials.Plugin.Description)) & _
               ", " & ObvaNex.Library.SQL.GetDateForDB(Now(), TypeQuerySQL.SQLServer) & ");")
  ' GO ends the Version batch, and the blank line separates this block from whatever follows.
  sw.WriteLine("GO")
  sw.WriteLine()

  sw.Close()
  sw.Dispose()
End Using
End Sub

'#####################################################################
' Shared Function : ToSQLParameters(TempFileName)
'
' Export the parameters data into a temp file
'
'#####################################################################
Private Shared Sub ToSQLParameters(ByVal TempFileName As String, ByRef Worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)

' Report progress to 'UserState'
Worker.ReportProgress(0)

'
'-- Work table
'#####################################################################
Dim sw As New System.IO.StreamWriter(TempFileName, False)
' A plain Try is used here instead of Using. On error, the Catch closes the writer and rethrows,
' and the BackgroundWorker then reports the exception as the completion error of this DoWork.
Try
  sw.WriteLine("-- #####################################################################")
  sw.WriteLine("--")
  sw.WriteLine("-- IMPORTATION OF Parameters")
  sw.WriteLine("--")
  sw.WriteLine("-- #####################################################################")

  ' The same existence guard and optional DELETE as the other table blocks.
  If Not CreateDatabase Then
    sw.WriteLine("IF EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE' AND TABLE_NAME='Parameters')")
    If ErazeTableBefore Then
      sw.WriteLine("  DELETE FROM [Parameters];")
    End If
    sw.WriteLine("ELSE")
  End If


  ' The table is a fixed key/value store: Id varchar(50) as the primary key and Value as text.
  sw.WriteLine("  CREATE TABLE [Parameters](")
  sw.WriteLine("   [Id] varchar(50),")
  sw.WriteLine("   [Value] text,")
  sw.WriteLine("   PRIMARY KEY ([Id]));")
  sw.WriteLine("GO")

  ' Every parameter is written with the same pattern: set Id and Value, emit IF EXISTS / UPDATE /
  ' ELSE in upsert mode, then the INSERT. Value is a String, so each property is converted to its
  ' string form on assignment.
  Dim Id As String = ""
  Dim Value As String = ""
  ' The four plugin-level settings (ArroundPrice, ArroundQuantity, ArroundRate, SymbolePrice) are
  ' written whichever classes are loaded.
  Id = "ArroundPrice" : Value = Materials.Plugin.ArroundPrice.Arround
  If Not CreateDatabase AndAlso Not ErazeTableBefore Then
    sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
    sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
    sw.WriteLine("ELSE")
  End If
  sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

  ' For quantities the default rounding is exported, read from DefaultArround instead of from
  ' Arround.
  Id = "ArroundQuantity" : Value = Materials.Plugin.ArroundQuantity.DefaultArround
  If Not CreateDatabase AndAlso Not ErazeTableBefore Then
    sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
    sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
    sw.WriteLine("ELSE")
  End If
  sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

  Id = "ArroundRate" : Value = Materials.Plugin.ArroundRate.Arround
  If Not CreateDatabase AndAlso Not ErazeTableBefore Then
    sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
    sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
    sw.WriteLine("ELSE")
  End If
  sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

  ' SymbolePrice is copied directly from the plugin, without going through a rounding object.
  Id = "SymbolePrice" : Value = Materials.Plugin.SymbolePrice
  If Not CreateDatabase AndAlso Not ErazeTableBefore Then
    sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
    sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
    sw.WriteLine("ELSE")
  End If
  sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

  ' Each loaded class contributes three entries: its code format, its code delimitation and its
  ' auto-resize setting. The Id of each entry is built from the setting name plus the class name.
  If Not Materials.Works Is Nothing Then
    Id = "FormatCodeWork" : Value = Materials.Works.CodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "DelimitationCodeWork" : Value = Materials.Works.CodeDelimitation
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "AutoResizeFormatCodeWork" : Value = Materials.Works.AutoResizeCodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")
  End If

  ' The Articles entries are written only when Articles is loaded, so a missing class simply
  ' leaves its three Ids out of the table.
  If Not Materials.Articles Is Nothing Then
    Id = "FormatCodeArticle" : Value = Materials.Articles.CodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "DelimitationCodeArticle" : Value = Materials.Articles.CodeDelimitation
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "AutoResizeFormatCodeArticle" : Value = Materials.Articles.AutoResizeCodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")
  End If

  ' The BuildingContract entries are written under the same rule: all three appear only when
  ' BuildingContract is loaded.
  If Not Materials.BuildingContract Is Nothing Then
    Id = "FormatCodeBuildingContract" : Value = Materials.BuildingContract.CodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "DelimitationCodeBuildingContract" : Value = Materials.BuildingContract.CodeDelimitation
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "AutoResizeFormatCodeBuildingContract" : Value = Materials.BuildingContract.AutoResizeCodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")
  End If

  ' The TechnicalSpecifications entries are written under the same rule, with Ids ending in
  ' TechnicalSpecification.
  If Not Materials.TechnicalSpecifications Is Nothing Then
    Id = "FormatCodeTechnicalSpecification" : Value = Materials.TechnicalSpecifications.CodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "DelimitationCodeTechnicalSpecification" : Value = Materials.TechnicalSpecifications.CodeDelimitation
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "AutoResizeFormatCodeTechnicalSpecification" : Value = Materials.TechnicalSpecifications.AutoResizeCodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")
  End If

  ' The Contractors entries are written under the same rule, with Ids ending in Contractor.
  If Not Materials.Contractors Is Nothing Then
    Id = "FormatCodeContractor" : Value = Materials.Contractors.CodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "DelimitationCodeContractor" : Value = Materials.Contractors.CodeDelimitation
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")

    Id = "AutoResizeFormatCodeContractor" : Value = Materials.Contractors.AutoResizeCodeFormat
    If Not CreateDatabase AndAlso Not ErazeTableBefore Then
      sw.WriteLine("IF EXISTS(SELECT 1 FROM Parameters WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";)")
      sw.WriteLine(" UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(Value) & " WHERE [Id]=" & ObvaNex.Library.SQL.GetStringForDB(Id) & ";")
      sw.WriteLine("ELSE")
    End If
    sw.WriteLine(" INSERT INTO [Parameters] ([Id], [Value]) VALUES (" & ObvaNex.Library.SQL.GetStringForDB(Id) & ", " & ObvaNex.Library.SQL.GetStringForDB(Value) & ");")
  End If

  ' A single GO ends the batch holding every parameter statement.
  sw.WriteLine("GO")
  sw.WriteLine()

  sw.Close()
  sw.Dispose()
  ' Setting sw to Nothing after a successful close leaves nothing for the Catch to close again.
  sw = Nothing
Catch Ex As System.Exception
  ' The inner Try swallows any error from closing, so the exception rethrown below is the original
  ' one.
  Try
    If Not sw Is Nothing Then
      sw.Close()
      sw.Dispose()
      sw = Nothing
    End If
  Catch
  End Try
  ' The original exception propagates out of the worker, so the export fails instead of merging a
  ' truncated Parameters block.
  Throw Ex
End Try
End Sub

'#####################################################################
'
' Public Shared Function
'
'#####################################################################
#Region "Shared get keys of classes"
''' <summary>
''' These overloads give ToSQL the row keys of each data class. Because ToSQL passes an Object, the
''' overload is chosen at run time from the actual class. The order of the returned keys is the
''' order in which rows are written.
''' </summary>
Public Shared Function GetKeys(ByRef Works As WorksDefinition) As String()
Return Works.sData.Keys
End Function
Public Shared Function GetKeys(ByRef Articles As ArticlesDefinition) As String()
Return Articles.sData.Keys
End Function
Public Shared Function GetKeys(ByRef Buildings As BuildingContractDefinition) As String()
Return Buildings.sData.Keys
End Function
Public Shared Function GetKeys(ByRef Technicals As TechnicalSpecificationsDefinition) As String()
Return Technicals.sData.Keys
End Function
Public Shared Function GetKeys(ByRef Contractors As ContractorsDefinition) As String()
Return Contractors.sData.Keys
End Function
''' <summary>
''' For Dimensions, the keys come from sData. ToSQL then falls back to Units for any key whose
''' definition lookup returns Nothing.
''' </summary>
Public Shared Function GetKeys(ByRef Dimensions As DimensionsDefinition) As String()
Return Dimensions.sData.Keys
End Function
''' <summary>
''' The VATs keys feed the integer-formatted code column that ToSQL writes for this table.
''' </summary>
Public Shared Function GetKeys(ByRef VATs As VATsDefinition) As String()
Return VATs.sData.Keys
End Function
#End Region

#End Region

End Class
