' Writes values into spreadsheet cells, applies named cell styles to them, and lists a table's
' column keys as parameter names. SetValue picks how a value is written: by the value's runtime
' type when no column is given, or by the column's declared type otherwise. It reports through
' IsEmpty whether the cell ended up holding content. ApplyStyle looks up a style by name, adding a
' level suffix for folder rows. The two GetParameters overloads expose the same column keys, one
' as a flat string list and one as tree nodes.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Xml
Imports ObvaNex.Library
Imports ObvaNex.Materials
Partial Public Class gn_ODS
    Implements IGenerate

    ''' <summary>
    ''' Holds a background worker together with the row it starts from and the worksheet it writes
    ''' into. Dispose asks a busy worker to cancel before disposing it, then drops both references.
    ''' </summary>
    Private Class tWorker : Implements IDisposable
        Public Worker As New BackgroundWorker
        Public StartRow As odsRow = Nothing
        Public WriteIn As odsWorkSheet

        Public Sub Dispose() Implements IDisposable.Dispose
            If Worker IsNot Nothing Then
                ' CancelAsync only signals cancellation and does not wait, so the worker may still
                ' be finishing when Dispose is called.
                If Worker.IsBusy Then Worker.CancelAsync()
                Worker.Dispose() : Worker = Nothing
            End If
            StartRow = Nothing
            WriteIn = Nothing
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Partial Private MustInherit Class DefStructureTableInitial : Implements IDisposable
        Protected Sub SetValue(ByVal Cellule As odsCellule, ByVal Column As Column, ByVal Value As Object, ByRef IsEmpty As Boolean)
            ' IsEmpty starts True and is cleared only on the paths below that write content, or
            ' that always count as content.
            IsEmpty = True
            If Column Is Nothing Then
                If TypeOf (Value) Is Boolean Then
                    ' When booleans are numeric, BoolTrue or BoolFalse is written as a float and
                    ' the cell always counts as filled. Otherwise the chosen text is written, and
                    ' the cell counts as filled only if that text has at least one character.
                    If gODS.BoolIsNumeric Then
                        Cellule.SetValueFloat(IIf(CBool(Value), gODS.BoolTrue, gODS.BoolFalse))
                        IsEmpty = False
                    ElseIf CBool(Value) Then
                        Cellule.SetValueString(gODS.BoolTrue)
                        If gODS.BoolTrue.Length > 0 Then IsEmpty = False
                    Else
                        Cellule.SetValueString(gODS.BoolFalse)
                        If gODS.BoolFalse.Length > 0 Then IsEmpty = False
                    End If
                ElseIf TypeOf (Value) Is Double OrElse TypeOf (Value) Is Integer Then
                    ' XmlConvert gives culture-independent text, so 2.5 is written as "2.5" even
                    ' where the local decimal separator is a comma.
                    Cellule.Value = XmlConvert.ToString(Value)
                    IsEmpty = False
                ElseIf TypeOf (Value) Is Date Then
                    ' A cell already typed as date or time keeps its type and gets the XML form
                    ' of the time as is, with no zone; any other cell goes through SetValueDate.
                    If Cellule.ValueType = odsValueType.odsDate Or Cellule.ValueType = odsValueType.odsTime Then
                        Cellule.Value = XmlConvert.ToString(CDate(Value), XmlDateTimeSerializationMode.Unspecified)
                    Else
                        Cellule.SetValueDate(CDate(Value))
                    End If
                    IsEmpty = False
                Else
                    ' Types not matched above, such as Decimal or Long, reach the non-String
                    ' branch. There the CStr text is assigned to Value directly instead of going
                    ' through SetValueString.
                    If TypeOf (Value) Is String Then
                        Cellule.SetValueString(CStr(Value))
                        If Value.ToString.Length > 0 Then IsEmpty = False
                    Else
                        Cellule.Value = CStr(Value)
                        If CStr(Value).Length > 0 Then IsEmpty = False
                    End If
                End If
            Else
                ' With a column, its declared type alone decides the format; the runtime type of
                ' Value is not checked.
                Select Case Column.Type
                    Case ColumnTypeDefinition.Decimal, ColumnTypeDefinition.Integer
                        Cellule.Value = XmlConvert.ToString(Value)
                        IsEmpty = False
                    Case ColumnTypeDefinition.Boolean
                        If gODS.BoolIsNumeric Then
                            Cellule.SetValueFloat(IIf(CBool(Value), gODS.BoolTrue, gODS.BoolFalse))
                            IsEmpty = False
                        ElseIf CBool(Value) Then
                            Cellule.SetValueString(gODS.BoolTrue)
                            If gODS.BoolTrue.Length > 0 Then IsEmpty = False
                        Else
                            Cellule.SetValueString(gODS.BoolFalse)
                            If gODS.BoolFalse.Length > 0 Then IsEmpty = False
                        End If
                    Case ColumnTypeDefinition.Date
                        If Cellule.ValueType = odsValueType.odsDate Or Cellule.ValueType = odsValueType.odsTime Then
                            Cellule.Value = XmlConvert.ToString(CDate(Value), XmlDateTimeSerializationMode.Unspecified)
                        Else
                            Cellule.SetValueDate(CDate(Value))
                        End If
                        IsEmpty = False
                    Case ColumnTypeDefinition.Html
                        ' In the principal table, with the hide option on, the Code column shows
                        ' only what GetEndCode returns for the data's code delimiter.
                        If IsTablePrincipal AndAlso Column.Name = "Code" AndAlso gODS.HideLowerLevelOfCode Then
                            Value = Generals.GetEndCode(CStr(Value), Data.CodeDelimitation)
                        End If
                        ' The value is loaded as RTF first, then as plain text if that fails, and
                        ' finally as an empty string. Only the plain text reaches the cell, so any
                        ' formatting is dropped.
                        Using XmlToProcess As New RichTextBoxDraw
                            Try
                                XmlToProcess.Rtf = CStr(Value)
                            Catch eRTF As Exception
                                Try
                                    XmlToProcess.Text = CStr(Value)
                                Catch eText As Exception
                                    XmlToProcess.Text = ""
                                End Try
                            End Try
                            Cellule.SetValueString(XmlToProcess.Text)
                            If XmlToProcess.Text.Length > 0 Then IsEmpty = False
                        End Using
                    ' If conversion fails, the error is sent to mSale, the cell keeps its previous
                    ' value and IsEmpty stays True.
                    Case Else
                        Try
                            Cellule.Value = XmlConvert.ToString(Value)
                        Catch ex As Exception
                            gODS.mSale.SendError(ex)
                        End Try
                End Select
            End If
        End Sub
        ''' <summary>
        ''' Folder rows use the name plus "_" and the level plus one; for example, "Row" at level 0
        ''' becomes "Row_1". When the lookup yields Nothing, the cell keeps its current parent
        ''' style.
        ''' </summary>
        Protected Sub ApplyStyle(ByVal Cellule As odsCellule, ByVal NamedCellule As String, ByVal ElementLevel As Integer, ByVal IsFolder As Boolean)
            Dim StyleToApply As odsStyle = Nothing
            If IsFolder Then
                StyleToApply = gODS.mOds.Styles.CelluleStyles(String.Concat(NamedCellule, "_", CStr(ElementLevel + 1)))
            Else
                StyleToApply = gODS.mOds.Styles.CelluleStyles(NamedCellule)
            End If
            If StyleToApply IsNot Nothing Then Cellule.ChangeParentStyle(StyleToApply)
        End Sub
        ''' <summary>
        ''' Returns a header entry built from What, followed by each column key prefixed with
        ''' Before. For example, Before "T." with keys A and B gives the header, then "T.A" and
        ''' "T.B".
        ''' </summary>
        Public Overridable Function GetParameters(ByVal Before As String) As String()
            Dim Parameters() As String
            Dim fullParameters As New List(Of String)
            fullParameters.Add(String.Concat("[---", Me.What.ToString, "---]"))
            Parameters = Data.Columns.KeysAll
            For i As Integer = 0 To Parameters.Length - 1
                fullParameters.Add(String.Concat(Before, Parameters(i)))
            Next
            Return fullParameters.ToArray
        End Function
        ''' <summary>
        ''' Adds one node named after What, shown with image index 2, and one child per column key.
        ''' The node stays childless when KeysAll returns Nothing.
        ''' </summary>
        Public Overridable Sub GetParameters(ByRef Into As TreeNode)
            Dim Parameters() As String
            Dim RootData As TreeNode = Into.Nodes.Add(Me.What.ToString)
            RootData.ImageIndex = 2 : RootData.SelectedImageIndex = 2
            Parameters = Data.Columns.KeysAll
            If Not Parameters Is Nothing Then
                For i As Integer = 0 To Parameters.Length - 1
                    RootData.Nodes.Add(Parameters(i))
                Next
            End If
        End Sub
    End Class
End Class
