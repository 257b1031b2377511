' Moves the schema from version 35 to 36 by adding State_Name and Country_Name text(255) columns
' to Contractors. Each column is created with ColumnCreate and then given strDefault through
' ColumnSetValue. Progress is reported at 0, at 50 after the first column, and at 100.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports ObvaNex.Utils

Friend Class Conversion_35_36
    Inherits Conversion

    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 35
        End Get
    End Property
    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 36
        End Get
    End Property


    Protected Overrides Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim strDefault As String

        SetProgress(0)
        ColumnCreate("Contractors", "State_Name", "text(255)", False, False, Nothing)
        strDefault = ""
        ColumnSetValue("Contractors", "State_Name", strDefault)
        SetProgress(50)
        ColumnCreate("Contractors", "Country_Name", "text(255)", False, False, Nothing)
        strDefault = ""
        ColumnSetValue("Contractors", "Country_Name", strDefault)

        SetProgress(100)
    End Sub

End Class
