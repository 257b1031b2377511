' Renames the "Hiden…" columns to "Hidden…" spellings across eight tables when upgrading from
' version 36 to 37. DoWork calls ColumnReName once per column, each time with type "BIT" and the
' flag False, and reports a rising progress value between calls until it reaches 100.
' Conversion_40_41 later sets defaults on the renamed columns, so it depends on the new names
' written here.
Option Strict On
Option Explicit On 
Option Infer Off


Imports System.ComponentModel

Friend Class Conversion_36_37
    Inherits Conversion

    ''' <summary>
    ''' FromVersion and ToVersion together describe the step from 36 to 37, and ToVersion matches
    ''' the FromVersion of Conversion_37_38, so the classes form a chain from 36 through 41.
    ''' </summary>
    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 36
        End Get
    End Property


    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 37
        End Get
    End Property

    ''' <summary>
    ''' Has the signature of a BackgroundWorker DoWork handler. The renames run strictly one after
    ''' another, and the progress values only grow, ending at 100 after the last rename.
    ''' </summary>
    Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)

        SetProgress(0)
        ColumnReName("Articles", "Hiden", "Hidden", "BIT", False)
        SetProgress(4)
        ColumnReName("Articles", "HidenCode", "HiddenCode", "BIT", False)
        SetProgress(8)
        ColumnReName("Articles", "HidenPrice", "HiddenPrice", "BIT", False)
        SetProgress(12)
        ColumnReName("Articles", "HidenQty", "HiddenQty", "BIT", False)
        SetProgress(16)
        ColumnReName("BuildingContract", "Hiden", "Hidden", "BIT", False)
        SetProgress(24)
        ColumnReName("BuildingContract", "HidenCode", "HiddenCode", "BIT", False)
        SetProgress(28)
        ColumnReName("BuildingContract", "HidenPrice", "HiddenPrice", "BIT", False)
        SetProgress(32)
        ColumnReName("BuildingContract", "HidenQty", "HiddenQty", "BIT", False)
        SetProgress(36)
        ColumnReName("Contractors", "Hiden", "Hidden", "BIT", False)
        SetProgress(40)
        ColumnReName("Contractors", "HidenCode", "HiddenCode", "BIT", False)
        SetProgress(44)
        ColumnReName("Dimensions", "Hiden", "Hidden", "BIT", False)
        SetProgress(48)
        ColumnReName("EstimatedSpecifications", "Hiden", "Hidden", "BIT", False)
        SetProgress(49)
        ColumnReName("EstimatedSpecifications", "HidenCode", "HiddenCode", "BIT", False)
        SetProgress(50)
        ColumnReName("EstimatedSpecifications", "HidenPrice", "HiddenPrice", "BIT", False)
        SetProgress(54)
        ColumnReName("EstimatedSpecifications", "HidenQty", "HiddenQty", "BIT", False)
        SetProgress(58)
        ' EstimatedSpecifications also holds copies of the BuildingContract flags under a
        ' BuildingContract_ prefix. These four are renamed the same way, which gives this table
        ' eight renames in all.
        ColumnReName("EstimatedSpecifications", "BuildingContract_Hiden", "BuildingContract_Hidden", "BIT", False)
        SetProgress(62)
        ColumnReName("EstimatedSpecifications", "BuildingContract_HidenCode", "BuildingContract_HiddenCode", "BIT", False)
        SetProgress(66)
        ColumnReName("EstimatedSpecifications", "BuildingContract_HidenPrice", "BuildingContract_HiddenPrice", "BIT", False)
        SetProgress(70)
        ColumnReName("EstimatedSpecifications", "BuildingContract_HidenQty", "BuildingContract_HiddenQty", "BIT", False)
        SetProgress(74)
        ColumnReName("Locations", "Hiden", "Hidden", "BIT", False)
        SetProgress(80)
        ColumnReName("Quantitative", "Hiden", "Hidden", "BIT", False)
        SetProgress(84)
        ColumnReName("Quantitative", "HidenCode", "HiddenCode", "BIT", False)
        SetProgress(90)
        ColumnReName("TechnicalSpecifications", "Hiden", "Hidden", "BIT", False)
        SetProgress(95)
        ColumnReName("TechnicalSpecifications", "HidenCode", "HiddenCode", "BIT", False)
        SetProgress(100)

    End Sub
End Class
