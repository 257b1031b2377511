' Moves the schema from version 36 to 37 by calling ColumnSetDefault with False on every Hidden
' flag column that Conversion_34_35 renamed. It goes table by table in the same order and with the
' same progress values as that step. It then sets a string default on the two Contractors columns
' that Conversion_35_36 added.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports ObvaNex.Utils

Friend Class Conversion_36_37
    Inherits Conversion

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
    ''' The column names here are the post-rename spellings, so this step relies on the names
    ''' produced by Conversion_34_35 and Conversion_35_36 rather than the Hiden names of version 34.
    ''' </summary>
    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        SetProgress(0)
        ColumnSetDefault("Articles", "Hidden", False)
        SetProgress(4)
        ColumnSetDefault("Articles", "HiddenCode", False)
        SetProgress(8)
        ColumnSetDefault("Articles", "HiddenPrice", False)
        SetProgress(12)
        ColumnSetDefault("Articles", "HiddenQty", False)
        SetProgress(16)

        ColumnSetDefault("BuildingContract", "Hidden", False)
        SetProgress(22)
        ColumnSetDefault("BuildingContract", "HiddenCode", False)
        SetProgress(26)
        ColumnSetDefault("BuildingContract", "HiddenPrice", False)
        SetProgress(30)
        ColumnSetDefault("BuildingContract", "HiddenQty", False)
        SetProgress(34)

        ColumnSetDefault("Contractors", "Hidden", False)
        SetProgress(38)
        ColumnSetDefault("Contractors", "HiddenCode", False)
        SetProgress(42)

        ColumnSetDefault("Dimensions", "Hidden", False)
        SetProgress(50)
        ColumnSetDefault("TechnicalSpecifications", "Hidden", False)
        SetProgress(54)
        ColumnSetDefault("TechnicalSpecifications", "HiddenCode", False)
        SetProgress(59)

        ColumnSetDefault("Works", "Hidden", False)
        SetProgress(63)
        ColumnSetDefault("Works", "HiddenCode", False)
        SetProgress(68)
        ColumnSetDefault("Works", "HiddenPrice", False)
        SetProgress(72)
        ColumnSetDefault("Works", "HiddenQty", False)
        SetProgress(77)

        ColumnSetDefault("Works", "BuildingContract_Hidden", False)
        SetProgress(81)
        ColumnSetDefault("Works", "BuildingContract_HiddenCode", False)
        SetProgress(86)
        ColumnSetDefault("Works", "BuildingContract_HiddenPrice", False)
        SetProgress(90)
        ColumnSetDefault("Works", "BuildingContract_HiddenQty", False)

        ' These two defaults target the columns created in Conversion_35_36. They run after the
        ' last flag default with no progress update between them and the final 100.
        ColumnSetDefault("Contractors", "State_Name", "")
        ColumnSetDefault("Contractors", "Country_Name", "")

        SetProgress(100)
    End Sub

End Class
