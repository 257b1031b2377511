' Upgrades from version 39 to 40 by adding state and country name columns as text(255), four to
' Generalities and two to Contractors. Each new column is filled with an empty string right after
' it is created, so rows already in those tables get "" in it.
Option Strict On
Option Explicit On 
Option Infer Off


Imports System.ComponentModel

Friend Class Conversion_39_40
    Inherits Conversion

    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 39
        End Get
    End Property


    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 40
        End Get
    End Property

    Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)
        SetProgress(0)
        ' Conversion_40_41 later makes "" the default of these same six columns, so rows added
        ' afterwards match the value written here.
        ColumnCreate("Generalities", "Project_State_Name", "text(255)")
        ColumnSetValue("Generalities", "Project_State_Name", "")
        SetProgress(25)
        ColumnCreate("Generalities", "Project_Country_Name", "text(255)")
        ColumnSetValue("Generalities", "Project_Country_Name", "")
        SetProgress(50)
        ColumnCreate("Generalities", "Client_State_Name", "text(255)")
        ColumnSetValue("Generalities", "Client_State_Name", "")
        SetProgress(60)
        ColumnCreate("Generalities", "Client_Country_Name", "text(255)")
        ColumnSetValue("Generalities", "Client_Country_Name", "")
        SetProgress(70)
        ColumnCreate("Contractors", "State_Name", "text(255)")
        ColumnSetValue("Contractors", "State_Name", "")
        SetProgress(85)
        ColumnCreate("Contractors", "Country_Name", "text(255)")
        ColumnSetValue("Contractors", "Country_Name", "")

        SetProgress(100)
    End Sub
End Class
