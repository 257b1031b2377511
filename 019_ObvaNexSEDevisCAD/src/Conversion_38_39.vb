' Upgrades from version 38 to 39 by creating two lookup tables, Types and Status, each keyed on a
' Name text column, and seeding them with fixed names. Each table is created before its RowInsert
' calls because the rows are inserted into that table.
Option Strict On
Option Explicit On 
Option Infer Off


Imports System.ComponentModel

Friend Class Conversion_38_39
    Inherits Conversion

    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 38
        End Get
    End Property


    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 39
        End Get
    End Property

    Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)
        SetProgress(0)
        TableCreate("Types", "Name", "text(255)", True)
        SetProgress(5)
        RowInsert("Types", "Name", "New")
        SetProgress(10)
        RowInsert("Types", "Name", "Renovation")
        SetProgress(15)
        RowInsert("Types", "Name", "Industrial building")
        SetProgress(20)
        RowInsert("Types", "Name", "Timber frame")
        SetProgress(25)
        RowInsert("Types", "Name", "Metal frame")

        ' Progress jumps from 25 to 50 at this point, so the Types half reports up to a quarter
        ' and the Status half covers 50 to 70 before the final 100.
        SetProgress(50)
        TableCreate("Status", "Name", "text(255)", True)
        SetProgress(55)
        RowInsert("Status", "Name", "In progress")
        SetProgress(60)
        RowInsert("Status", "Name", "Negotiation")
        SetProgress(65)
        RowInsert("Status", "Name", "Refused")
        SetProgress(70)
        RowInsert("Status", "Name", "Accepted")

        SetProgress(100)
    End Sub
End Class
