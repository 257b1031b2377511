' Upgrades from version 37 to 38 by creating the BatchAllocation table with a Code column of
' text(255) and then adding a CodeContractor text column to it, reporting 0, 50 and 100 percent
' along the way.
Option Strict On
Option Explicit On 
Option Infer Off


Imports System.ComponentModel

Friend Class Conversion_37_38
    Inherits Conversion

    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 37
        End Get
    End Property


    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 38
        End Get
    End Property

    Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)

        SetProgress(0)
        TableCreate("BatchAllocation", "Code", "text(255)", True)
        SetProgress(50)
        ColumnCreate("BatchAllocation", "CodeContractor", "text(255)")
        SetProgress(100)

    End Sub
End Class
