' Partial class constructor that starts each generator with an empty worker list, no sale and
' fixed default values for its reserved, page-break, line-break, title and boolean-text settings.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports ObvaNex.Library
Imports ObvaNex.Materials
Imports System.Windows.Forms

<ComClass()> Partial Public Class gn_ODS
    Implements IGenerate

    Sub New()
        ' The list starts empty, so later code can add workers without meeting a Nothing list.
        mWorkers = New List(Of gn_ODS.tWorker)
        mSale = Nothing
        Me.HideReserved = True
        Me.PageBreakAfterEachTable = True
        Me.SetSummaryInAnotherPage = True
        Me.HideLowerLevelOfCode = False
        Me.LineBreakBeforeLots = False
        Me.LineBreakBeforeChapters = False
        Me.LineBreakBeforeElements = False
        Me.ReplaceTitleLots = False
        Me.ReplaceTitleChapters = False
        Me.ReplaceTitleElements = False
        Me.BoolIsNumeric = False
        ' These defaults match the Visual Basic convention of True as -1 and False as 0.
        Me.BoolTrue = "-1"
        Me.BoolFalse = "0"
        mSimplified = False
    End Sub

End Class
