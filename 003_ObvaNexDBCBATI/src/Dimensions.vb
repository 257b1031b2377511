' After base initialization succeeds, this registers itself on the passed DefinePlugin so the
' plugin's Dispose can release it.
Imports ObvaNex.Library

Public Class Dimensions
    Inherits DimensionsGeneric

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        Dim myDefPlugin2 As DefinePlugin = CType(MyDefPlugin, DefinePlugin)
        myDefPlugin2.Dimensions = Me
        Return True
    End Function
End Class
