''' <summary>
''' Once base initialization succeeds, stores itself in the plugin's Dimensions field; otherwise
''' returns False.
''' </summary>
Public Class Dimensions
    Inherits DimensionsGeneric
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        DirectCast(MyDefPlugin, DefinePlugin).Dimensions = Me
        Return True
    End Function
End Class
