' Nests a parameterless delegate type and a None/Copy/Cut enum inside SaleInterface.
Option Explicit On
Imports ObvaNex.Library

Partial Public Class SaleInterface
    Inherits UserControl

    Private Delegate Sub dInitializeEndAsynch()
    Friend Enum enCutCopyAction
        None
        Copy
        Cut
    End Enum
End Class
