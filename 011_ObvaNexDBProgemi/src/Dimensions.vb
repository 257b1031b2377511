''' <summary>
''' After base initialization succeeds, attaches itself to the DefinePlugin passed in, which must be
''' a DefinePlugin, so that plugin's Dispose releases it.
''' </summary>
Public Class Dimensions
    Inherits Library.DimensionsGeneric

    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        With DirectCast(MyDefPlugin, DefinePlugin)
            .Dimensions = Me
            Return True
        End With
    End Function
End Class
