' Builds a tree of article items from a list of delimited codes on a BackgroundWorker and then
' runs the tree's calculation. The first code becomes the root. A single code yields a lone work
' item; otherwise each later code is placed under the folder named by its middle segments.
' Progress and cancellation go through the worker given to the constructor, and the resulting root
' is read through Item.
Imports ObvaNex.Library

Namespace RepairProject
Partial Friend Class RPArticles
  Implements IDisposable
  '
  Public ReadOnly Generalities As GeneralitiesDefinition
  '
  '==========================================================================================
  '
  Public Keys As String()
  ''' <summary>
  ''' Root of the tree. It is set as soon as Calcul starts, so Item can return a partly built tree
  ''' while the job runs.
  ''' </summary>
  Private mItem As RPItemA
  '
  '==========================================================================================
  '
  Private Worker As System.ComponentModel.BackgroundWorker
  '
  '==========================================================================================
  '
  Public Sub New(ByRef Generalities As GeneralitiesDefinition, ByRef Estimate As EstimatedSpecificationsDefinition, ByRef Articles As ArticlesDefinition, ByVal Keys As String(), ByRef Worker As System.ComponentModel.BackgroundWorker)
    Me.Generalities = Generalities
    Me.Estimate = Estimate
    Me.Articles = Articles
    '
    Me.Keys = Keys
    Me.Worker = Worker
  End Sub
  '
  '==========================================================================================
  '
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Cancels a running job and disposes the worker, so the worker handed to the constructor
    ' cannot be used afterwards.
    If Not Worker Is Nothing Then
      If Worker.IsBusy Then Worker.CancelAsync()
      Worker.Dispose()
      Worker = Nothing
    End If
    '
    If Not Me.mItem Is Nothing Then
      Me.mItem.Dispose()
      Me.mItem = Nothing
    End If
    '
    Me.Keys = Nothing
    '
    GC.SuppressFinalize(Me)
  End Sub
  '
  '==========================================================================================
  '
  Public ReadOnly Property Item As RPItemA
    Get
      Return Me.mItem
    End Get
  End Property
  '
  '==========================================================================================
  '
  Public Sub Calcul(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    ' DoWork handler. Keys must hold at least one code, and each folder must come before the codes
    ' beneath it, because a parent folder is looked up by name when a child is added.
    Dim Code() As String
    Dim Idx0 As Integer
    Dim Idx1 As Integer
    Dim Folder As RPFolderA
    Dim Idx2 As Integer
    ' Local references keep the job on the same data if Dispose clears the fields meanwhile.
    Dim AllKeys As String() = Me.Keys
    Dim BgWorker As System.ComponentModel.BackgroundWorker = Me.Worker
    Dim Root As RPItemA

    If AllKeys.Length = 1 Then
      Root = New RPWorkA(Me.Estimate, Me.Articles, AllKeys(0))
      Me.mItem = Root
      BgWorker.ReportProgress(50)
    Else
      Root = New RPFolderA(Me.Estimate, Me.Articles, AllKeys(0))
      Me.mItem = Root
      For Idx0 = 1 To AllKeys.Length - 1
        If BgWorker.CancellationPending Then
          e.Cancel = True
          Exit Sub
        End If
        ' Segment 0 stands for the root and the last segment names the new item. For example, with
        ' delimiter "." the code "A.B.C" walks Root to B and adds C there.
        Code = AllKeys(Idx0).Split(Me.Articles.CodeDelimitation)
        If Generals.IsFolder(AllKeys, Idx0, Me.Articles.CodeDelimitation) Then
          Folder = Root
          For Idx1 = 1 To Code.Length - 2
            Folder = Folder.Items(Code(Idx1))
          Next
          Folder.Items.Add(Code(Code.Length - 1), New RPFolderA(Me.Estimate, Me.Articles, AllKeys(Idx0)))
        Else
          Folder = Root
          For Idx2 = 1 To Code.Length - 2
            Folder = Folder.Items(Code(Idx2))
          Next
          Folder.Items.Add(Code(Code.Length - 1), New RPWorkA(Me.Estimate, Me.Articles, AllKeys(Idx0)))
        End If
        ' Reports Idx0 out of the key count, so key 2 of 5 reports 40; 100 is sent only after the
        ' calculation.
        BgWorker.ReportProgress(CInt(Idx0 / AllKeys.Length * 100.0#))
      Next
    End If
    ' A cancel requested after the last key still skips Root.Calcul.
    If BgWorker.CancellationPending Then
      e.Cancel = True
      Exit Sub
    End If
    Root.Calcul()
    BgWorker.ReportProgress(100)
  End Sub
End Class
End Namespace
