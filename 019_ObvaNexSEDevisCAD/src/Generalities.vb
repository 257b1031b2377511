' Plugin_DB binding for the Generalities table keyed by Project_Code, which sets an empty code
' format, a "." delimiter and no auto-resize once the base initialisation succeeds.
Imports ObvaNex.Library

Public Class Generalities
    Inherits ObvaNex.Library.Plugin_DB
    Public Sub New()
        Me.mNameTable = "Generalities"
        Me.mNameColumnOfCode = "Project_Code"
    End Sub
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        Dim bRes As Boolean = MyBase.Initializes(MyDefPlugin)
        If bRes = False Then Return False
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        Return bRes
    End Function
End Class
