' Reads the Euclide XML file named by the plugin and registers its units of measure in the
' inherited unit table. Each "unitadimisura" child of "prezzario" has its symbol normalized, then
' either a new dimension and unit are added or the existing row's rounding is updated. Its id is
' mapped in IdUnit to the final unit key. The base Initializes must succeed first, and the plugin
' keeps a reference so its Dispose can release this object.
Imports ObvaNex.Library.Math
Imports System.Collections
Imports System.Collections.Generic
Imports System.Xml
Imports ObvaNex.Library

Public Class Dimensions
    Inherits DimensionsGeneric

    Public IdUnit As New Dictionary(Of Integer, String)

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        Dim MyDefLib As DefinePlugin = CType(MyDefPlugin, DefinePlugin)
        MyDefLib.Dimensions = Me
        Dim xDocument As New XmlDocument()
        ' External resources referenced by the XML are not fetched while loading.
        xDocument.XmlResolver = Nothing
        xDocument.Load(MyDefPlugin.FileName)
        Dim xNode As XmlElement = xDocument.DocumentElement("prezzario")
        Dim TmpDic As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        Dim Line As XmlNode
        Dim Iterator As IEnumerator = xNode.ChildNodes.GetEnumerator
        While Iterator.MoveNext
            Line = CType(Iterator.Current, XmlNode)
            If Line.Name = "unitadimisura" Then
                Dim MyKey As String = Line.Attributes("simbolo").Value.Trim
                ' A trailing dot is dropped, so "m." and "m" map to the same unit key.
                If MyKey.EndsWith(".") Then MyKey = MyKey.Substring(0, MyKey.Length - 1)
                If MyKey.Length > 0 Then
                    MyKey = DimensionsGeneric.ConvertUnit(MyKey)
                    Dim xRow As Row = MyBase.GetRowByUnit(MyKey)
                    If xRow Is Nothing Then
                        'que ce passe t'il si l'unité est "irconnaissable"
                        Dim DimProt As DimensionProtected = MyBase.AddDimension(MyKey)
                        xRow = MyBase.AddUnit(DimProt, MyKey, MyKey, 1, CType(Line.Attributes("decimali").Value, Integer)).ToRow
                    Else
                        xRow("Arround") = Line.Attributes("decimali").Value
                    End If
                    ' A duplicate unitaDiMisuraId makes Add throw and aborts initialization.
                    IdUnit.Add(Line.Attributes("unitaDiMisuraId").Value, MyKey)
                Else
                    ' An empty symbol falls back to the unit of row "008.001".
                    IdUnit.Add(Line.Attributes("unitaDiMisuraId").Value, Me.Rows("008.001")("Unit"))
                End If
            End If
        End While

        Return True
    End Function
End Class
