' Configures the shared database plugin for the Status table, whose entries are keyed by the Name
' column and need no code options.
Imports System.Data.OleDb
Imports ObvaNex.Library

Public Class Status
    Inherits Plugin_DB

    Public Sub New()
        mNameTable = "Status"
        mNameColumnOfCode = "Name"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' No Parameters row is read here. Format and delimitation are blanked and auto-resize is
        ' forced True, with no setter overrides.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        ' *****************************************************************************************************************************
        ' Options d'apparences
        ' *****************************************************************************************************************************
        ' Annulation des propriétés non nécessaires
        mCodeFormat = ""
        mCodeDelimitation = ""
        mAutoResizeCodeFormat = True
        Return True
    End Function


End Class
