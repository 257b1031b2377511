''' <summary>
''' One cell (table:table-cell) of a sheet: its typed value, its text and its style.
''' </summary>
Public Class odsCellule
    Implements IDisposable

    Private mDocument As odsDocument
    Friend Element As System.Xml.XmlElement

    Private Shared ReadOnly TypeNames As String() = {"", "float", "percentage", "currency", "date", "time", "boolean", "string"}

    Friend Sub New(ByVal Document As odsDocument, ByVal Element As System.Xml.XmlElement)
        mDocument = Document
        Me.Element = Element
    End Sub

    Public ReadOnly Property ValueType() As odsValueType
        Get
            Return CType(Math.Max(0, Array.IndexOf(TypeNames, Element.GetAttribute("value-type", NsOffice))), odsValueType)
        End Get
    End Property

    Private Function ValueAttribute() As String
        Select Case ValueType
            Case odsValueType.odsFloat, odsValueType.odsPercentage, odsValueType.odsCurrency : Return "value"
            Case odsValueType.odsDate : Return "date-value"
            Case odsValueType.odsTime : Return "time-value"
            Case odsValueType.odsBoolean : Return "boolean-value"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' The value in its stored form: the number, date (ISO 8601) or boolean of a typed cell, else
    ''' the text of the cell ("" when empty). Setting it keeps the cell's type.
    ''' </summary>
    Public Property Value() As String
        Get
            SyncLock mDocument.Lock
                Dim Attribute As String = ValueAttribute()
                If Attribute.Length > 0 AndAlso Element.HasAttribute(Attribute, NsOffice) Then Return Element.GetAttribute(Attribute, NsOffice)
                If Element.HasAttribute("string-value", NsOffice) Then Return Element.GetAttribute("string-value", NsOffice)
                Return GetText(Element)
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock mDocument.Lock
                Dim Attribute As String = ValueAttribute()
                If Attribute.Length = 0 Then
                    SetValue(odsValueType.odsString, "", value, value)
                Else
                    If ValueType = odsValueType.odsTime AndAlso IsDate(value) Then value = System.Xml.XmlConvert.ToString(CDate(value).TimeOfDay)
                    SetValue(ValueType, Attribute, value, value)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Gives the cell its type, value and shown text; a formula or another typed value it held goes.
    ''' </summary>
    Private Sub SetValue(ByVal Type As odsValueType, ByVal Attribute As String, ByVal Value As String, ByVal Text As String)
        SyncLock mDocument.Lock
            For Each Name As String In New String() {"value", "date-value", "time-value", "boolean-value", "string-value", "currency"}
                Element.RemoveAttribute(Name, NsOffice)
            Next
            Element.RemoveAttribute("formula", NsTable)
            Element.RemoveAttribute("value-type", NsCalcExt)
            Element.SetAttribute("value-type", NsOffice, TypeNames(Type))
            If Attribute.Length > 0 Then Element.SetAttribute(Attribute, NsOffice, Value)
            SetText(Element, Text)
        End SyncLock
    End Sub

    Public Sub SetValueString(ByVal Value As String)
        SetValue(odsValueType.odsString, "", "", Value)
    End Sub

    Public Sub SetValueFloat(ByVal Value As Double)
        SetValue(odsValueType.odsFloat, "value", System.Xml.XmlConvert.ToString(Value), Value.ToString(System.Globalization.CultureInfo.CurrentCulture))
    End Sub

    Public Sub SetValueCurrency(ByVal Value As Double)
        SetValue(odsValueType.odsCurrency, "value", System.Xml.XmlConvert.ToString(Value), Value.ToString("N2", System.Globalization.CultureInfo.CurrentCulture))
    End Sub

    Public Sub SetValueDate(ByVal Value As Date)
        SetValue(odsValueType.odsDate, "date-value", Value.ToString(If(Value.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss"), System.Globalization.CultureInfo.InvariantCulture), Value.ToString(System.Globalization.CultureInfo.CurrentCulture))
    End Sub

    ''' <summary>
    ''' Whether the cell's text is bold. Setting it gives the cell its own style, a copy of the one
    ''' it had.
    ''' </summary>
    Public Property Bold() As Boolean
        Get
            SyncLock mDocument.Lock
                Dim Name As String = Element.GetAttribute("style-name", NsTable)
                Dim Style As System.Xml.XmlElement = FindStyle(AutomaticStyles(mDocument.Content), "table-cell", Name)
                If Style Is Nothing Then Style = mDocument.Styles.Find(Name)
                Return GetStyleProperty(Style, "text-properties", NsFo, "font-weight") = "bold"
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock mDocument.Lock
                If UseCached("bold=" & value) Then Exit Property
                Dim Properties As System.Xml.XmlElement = StyleProperties(OwnStyle("bold=" & value), "text-properties")
                Properties.SetAttribute("font-weight", NsFo, If(value, "bold", "normal"))
                Properties.SetAttribute("font-weight-asian", NsStyle, If(value, "bold", "normal"))
                Properties.SetAttribute("font-weight-complex", NsStyle, If(value, "bold", "normal"))
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' A new automatic style for this cell: a copy of its automatic style, or a child of the named
    ''' style it used. Cells of the same style changed the same way (Change) then share it.
    ''' </summary>
    Private Function OwnStyle(ByVal Change As String) As System.Xml.XmlElement
        Dim Name As String = Element.GetAttribute("style-name", NsTable)
        Dim Style As System.Xml.XmlElement = NewAutomaticStyle(mDocument.Content, "table-cell", "ce", Name)
        If Not Style.HasAttribute("parent-style-name", NsStyle) Then Style.SetAttribute("parent-style-name", NsStyle, If(Name.Length = 0, "Default", Name))
        Element.SetAttribute("style-name", NsTable, Style.GetAttribute("name", NsStyle))
        mDocument.StyleCache(Name & vbTab & Change) = Style.GetAttribute("name", NsStyle)
        Return Style
    End Function

    Private Function UseCached(ByVal Change As String) As Boolean
        Dim Made As String = Nothing
        If Not mDocument.StyleCache.TryGetValue(Element.GetAttribute("style-name", NsTable) & vbTab & Change, Made) Then Return False
        Element.SetAttribute("style-name", NsTable, Made)
        Return True
    End Function

    ''' <summary>
    ''' Makes Style the named style this cell's formatting derives from; the cell's own formatting
    ''' (its automatic style) stays above it.
    ''' </summary>
    Public Sub ChangeParentStyle(ByVal Style As odsStyle)
        SyncLock mDocument.Lock
            Dim Name As String = Element.GetAttribute("style-name", NsTable)
            If FindStyle(AutomaticStyles(mDocument.Content), "table-cell", Name) Is Nothing Then
                Element.SetAttribute("style-name", NsTable, Style.InternalName)
            ElseIf Not UseCached("parent=" & Style.InternalName) Then
                OwnStyle("parent=" & Style.InternalName).SetAttribute("parent-style-name", NsStyle, Style.InternalName)
            End If
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
