''' <summary>
''' Runs the base initialization, then casts the plugin to DefinePlugin and registers itself there,
''' so DefinePlugin.Dispose releases this object.
''' </summary>
Public Class Dimensions : Inherits Library.DimensionsGeneric

    Public Overrides Function Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        Dim MyHerculeDefPlugin As ObvaNex.DB_Hercule.DefinePlugin = MyDefPlugin
        MyHerculeDefPlugin.Dimensions = Me
        Return True
    End Function
End Class
