' Moves the database schema from version 34 to 35 by renaming twenty-one BIT columns across six
' tables, replacing the Hiden spelling with Hidden in each column name. FromVersion and ToVersion
' identify the step, and DoWork, overriding the base Conversion, issues one ColumnReName per
' column and reports progress through SetProgress between calls. The renames run in a fixed order:
' Articles, BuildingContract, Contractors, Dimensions, TechnicalSpecifications, then Works.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports ObvaNex.Utils

Friend Class Conversion_34_35
    Inherits Conversion

    ''' <summary>
    ''' Together with ToVersion, this marks the class as the 34 to 35 step, and Conversion_35_36
    ''' starts at 35, continuing the sequence.
    ''' </summary>
    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 34
        End Get
    End Property
    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 35
        End Get
    End Property


    ''' <summary>
    ''' Each call passes the table, the old name, the new name, the type BIT and the same trailing
    ''' False, False, Nothing arguments. Progress values climb from 0 to 100 and never decrease, but
    ''' in uneven steps, for example 16 to 22 after the fourth rename.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        SetProgress(0)
        ColumnReName("Articles", "Hiden", "Hidden", "BIT", False, False, Nothing)
        SetProgress(4)
        ColumnReName("Articles", "HidenCode", "HiddenCode", "BIT", False, False, Nothing)
        SetProgress(8)
        ColumnReName("Articles", "HidenPrice", "HiddenPrice", "BIT", False, False, Nothing)
        SetProgress(12)
        ColumnReName("Articles", "HidenQty", "HiddenQty", "BIT", False, False, Nothing)
        SetProgress(16)

        ColumnReName("BuildingContract", "Hiden", "Hidden", "BIT", False, False, Nothing)
        SetProgress(22)
        ColumnReName("BuildingContract", "HidenCode", "HiddenCode", "BIT", False, False, Nothing)
        SetProgress(26)
        ColumnReName("BuildingContract", "HidenPrice", "HiddenPrice", "BIT", False, False, Nothing)
        SetProgress(30)
        ColumnReName("BuildingContract", "HidenQty", "HiddenQty", "BIT", False, False, Nothing)
        SetProgress(34)

        ColumnReName("Contractors", "Hiden", "Hidden", "BIT", False, False, Nothing)
        SetProgress(38)
        ColumnReName("Contractors", "HidenCode", "HiddenCode", "BIT", False, False, Nothing)
        SetProgress(42)

        ColumnReName("Dimensions", "Hiden", "Hidden", "BIT", False, False, Nothing)
        SetProgress(50)
        ColumnReName("TechnicalSpecifications", "Hiden", "Hidden", "BIT", False, False, Nothing)
        SetProgress(54)
        ColumnReName("TechnicalSpecifications", "HidenCode", "HiddenCode", "BIT", False, False, Nothing)
        SetProgress(59)

        ColumnReName("Works", "Hiden", "Hidden", "BIT", False, False, Nothing)
        SetProgress(63)
        ColumnReName("Works", "HidenCode", "HiddenCode", "BIT", False, False, Nothing)
        SetProgress(68)
        ColumnReName("Works", "HidenPrice", "HiddenPrice", "BIT", False, False, Nothing)
        SetProgress(72)
        ColumnReName("Works", "HidenQty", "HiddenQty", "BIT", False, False, Nothing)
        SetProgress(77)

        ' Works also holds four flag columns with a BuildingContract_ prefix, and these are
        ' renamed the same way. The last of them has no progress report of its own before the
        ' final 100.
        ColumnReName("Works", "BuildingContract_Hiden", "BuildingContract_Hidden", "BIT", False, False, Nothing)
        SetProgress(81)
        ColumnReName("Works", "BuildingContract_HidenCode", "BuildingContract_HiddenCode", "BIT", False, False, Nothing)
        SetProgress(86)
        ColumnReName("Works", "BuildingContract_HidenPrice", "BuildingContract_HiddenPrice", "BIT", False, False, Nothing)
        SetProgress(90)
        ColumnReName("Works", "BuildingContract_HidenQty", "BuildingContract_HiddenQty", "BIT", False, False, Nothing)

        SetProgress(100)
    End Sub

End Class
