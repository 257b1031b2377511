''' <summary>
''' The form (AcroForm) of a PDF file, read and filled through PDFsharp. Fields are numbered from 1
''' in document order, and so are the sub-items of a field (the states of a check box or radio
''' group, the options of a list); 0 means not found. Field titles are the full field names
''' ("parent.child").
''' </summary>
Public Class PDFLibrary
    Implements IDisposable

    Private mDocument As PdfSharp.Pdf.PdfDocument
    Private mFields As New List(Of PdfSharp.Pdf.PdfDictionary)
    Private mTitles As New List(Of String)
    Private mLastErrorMessage As String = ""
    Private mPage As Integer = 1

    ' Field flags (Ff) of button fields and annotation flag (F) of a hidden widget.
    Private Const FlagRadio As Integer = 1 << 15
    Private Const FlagPushButton As Integer = 1 << 16
    Private Const FlagMultiline As Integer = 1 << 12
    Private Const AnnotationHidden As Integer = 2

    Private Sub New(ByVal Document As PdfSharp.Pdf.PdfDocument)
        mDocument = Document
        Dim Form As PdfSharp.Pdf.PdfDictionary = mDocument.AcroForm
        If Form Is Nothing Then Exit Sub
        Dim Fields As PdfSharp.Pdf.PdfArray = Form.Elements.GetArray("/Fields")
        If Fields Is Nothing Then Exit Sub
        For i As Integer = 0 To Fields.Elements.Count - 1
            AddField(Fields.Elements.GetDictionary(i), "")
        Next
    End Sub

    ''' <summary>
    ''' Opens the PDF FileName to read and fill its form; the file itself is read once and left free.
    ''' </summary>
    Public Shared Function GetPDFLibrary(ByVal FileName As String) As PDFLibrary
        Return New PDFLibrary(PdfSharp.Pdf.IO.PdfReader.Open(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(FileName)), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify))
    End Function

    ''' <summary> Keeps the terminal fields (those whose kids, if any, are only widgets). </summary>
    Private Sub AddField(ByVal Field As PdfSharp.Pdf.PdfDictionary, ByVal Prefix As String)
        If Field Is Nothing Then Exit Sub
        Dim Title As String = Field.Elements.GetString("/T")
        If Prefix.Length > 0 Then Title = Prefix & "." & Title
        Dim Kids As PdfSharp.Pdf.PdfArray = Field.Elements.GetArray("/Kids")
        Dim HasChildFields As Boolean = False
        If Kids IsNot Nothing Then
            For i As Integer = 0 To Kids.Elements.Count - 1
                Dim Kid As PdfSharp.Pdf.PdfDictionary = Kids.Elements.GetDictionary(i)
                If Kid IsNot Nothing AndAlso Kid.Elements.ContainsKey("/T") Then
                    HasChildFields = True
                    AddField(Kid, Title)
                End If
            Next
        End If
        If Not HasChildFields Then
            mFields.Add(Field)
            mTitles.Add(Title)
        End If
    End Sub

    ''' <summary> The message of the last operation that failed. </summary>
    Public ReadOnly Property LastErrorMessage() As String
        Get
            Return mLastErrorMessage
        End Get
    End Property

    Public ReadOnly Property FormFieldCount() As Integer
        Get
            Return mFields.Count
        End Get
    End Property

    Private Function Field(ByVal Index As Integer) As PdfSharp.Pdf.PdfDictionary
        If Index < 1 OrElse Index > mFields.Count Then Return Nothing
        Return mFields(Index - 1)
    End Function

    ''' <summary> An entry of the field or, when absent, of its nearest parent that has it. </summary>
    Private Shared Function Inherited(ByVal Dictionary As PdfSharp.Pdf.PdfDictionary, ByVal Key As String) As PdfSharp.Pdf.PdfItem
        Do While Dictionary IsNot Nothing
            If Dictionary.Elements.ContainsKey(Key) Then
                Dim Item As PdfSharp.Pdf.PdfItem = Dictionary.Elements(Key)
                If TypeOf Item Is PdfSharp.Pdf.Advanced.PdfReference Then Item = CType(Item, PdfSharp.Pdf.Advanced.PdfReference).Value
                Return Item
            End If
            Dictionary = Dictionary.Elements.GetDictionary("/Parent")
        Loop
        Return Nothing
    End Function

    Private Shared Function InheritedInteger(ByVal Dictionary As PdfSharp.Pdf.PdfDictionary, ByVal Key As String) As Integer
        Dim Item As PdfSharp.Pdf.PdfItem = Inherited(Dictionary, Key)
        If TypeOf Item Is PdfSharp.Pdf.PdfInteger Then Return CType(Item, PdfSharp.Pdf.PdfInteger).Value
        Return 0
    End Function

    ''' <summary> The widgets (annotations) showing the field: its kids, or the field itself. </summary>
    Private Function Widgets(ByVal Field As PdfSharp.Pdf.PdfDictionary) As List(Of PdfSharp.Pdf.PdfDictionary)
        Dim Result As New List(Of PdfSharp.Pdf.PdfDictionary)
        If Field Is Nothing Then Return Result
        Dim Kids As PdfSharp.Pdf.PdfArray = Field.Elements.GetArray("/Kids")
        If Kids Is Nothing Then
            Result.Add(Field)
        Else
            For i As Integer = 0 To Kids.Elements.Count - 1
                Dim Kid As PdfSharp.Pdf.PdfDictionary = Kids.Elements.GetDictionary(i)
                If Kid IsNot Nothing Then Result.Add(Kid)
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Type of the field: 1 text, 2 push button, 3 check box, 4 radio button, 5 list or combo box,
    ''' 6 signature, 0 unknown (or no such field).
    ''' </summary>
    Public Function GetFormFieldType(ByVal Index As Integer) As Integer
        Dim Item As PdfSharp.Pdf.PdfItem = Inherited(Field(Index), "/FT")
        If Not TypeOf Item Is PdfSharp.Pdf.PdfName Then Return 0
        Select Case CType(Item, PdfSharp.Pdf.PdfName).Value
            Case "/Tx" : Return 1
            Case "/Btn"
                Dim Flags As Integer = InheritedInteger(Field(Index), "/Ff")
                If (Flags And FlagPushButton) <> 0 Then Return 2
                If (Flags And FlagRadio) <> 0 Then Return 4
                Return 3
            Case "/Ch" : Return 5
            Case "/Sig" : Return 6
            Case Else : Return 0
        End Select
    End Function

    Public Function GetFormFieldTitle(ByVal Index As Integer) As String
        If Field(Index) Is Nothing Then Return ""
        Return mTitles(Index - 1)
    End Function

    ''' <summary> Index of the field whose full name is Title, or 0. </summary>
    Public Function FindFormFieldByTitle(ByVal Title As String) As Integer
        Return mTitles.IndexOf(Title) + 1
    End Function

    ''' <summary>
    ''' The sub-items of a field: the "on" states of a check box or of the buttons of a radio group,
    ''' the export values of the options of a list.
    ''' </summary>
    Private Function SubNames(ByVal Index As Integer) As List(Of String)
        Dim Result As New List(Of String)
        Select Case GetFormFieldType(Index)
            Case 3, 4
                For Each Widget As PdfSharp.Pdf.PdfDictionary In Widgets(Field(Index))
                    Dim Appearance As PdfSharp.Pdf.PdfDictionary = Widget.Elements.GetDictionary("/AP")
                    If Appearance Is Nothing OrElse Appearance.Elements.GetDictionary("/N") Is Nothing Then Continue For
                    For Each State As String In Appearance.Elements.GetDictionary("/N").Elements.Keys
                        If State <> "/Off" AndAlso Not Result.Contains(State.Substring(1)) Then Result.Add(State.Substring(1))
                    Next
                Next
            Case 5
                Dim Options As PdfSharp.Pdf.PdfArray = TryCast(Inherited(Field(Index), "/Opt"), PdfSharp.Pdf.PdfArray)
                If Options IsNot Nothing Then
                    For i As Integer = 0 To Options.Elements.Count - 1
                        Dim Item As PdfSharp.Pdf.PdfItem = Options.Elements(i)
                        If TypeOf Item Is PdfSharp.Pdf.Advanced.PdfReference Then Item = CType(Item, PdfSharp.Pdf.Advanced.PdfReference).Value
                        If TypeOf Item Is PdfSharp.Pdf.PdfArray Then
                            Result.Add(CType(Item, PdfSharp.Pdf.PdfArray).Elements.GetString(0))
                        ElseIf TypeOf Item Is PdfSharp.Pdf.PdfString Then
                            Result.Add(CType(Item, PdfSharp.Pdf.PdfString).Value)
                        End If
                    Next
                End If
        End Select
        Return Result
    End Function

    Public Function GetFormFieldSubCount(ByVal Index As Integer) As Integer
        Return SubNames(Index).Count
    End Function

    Public Function GetFormFieldSubName(ByVal Index As Integer, ByVal SubIndex As Integer) As String
        Dim Names As List(Of String) = SubNames(Index)
        If SubIndex < 1 OrElse SubIndex > Names.Count Then Return ""
        Return Names(SubIndex - 1)
    End Function

    Public Function FindFormFieldSubByName(ByVal Index As Integer, ByVal Name As String) As Integer
        Return SubNames(Index).IndexOf(Name) + 1
    End Function

    ''' <summary>
    ''' Index (from 1) of the field called Name in the XFA template of the form, or 0 when the form
    ''' has no XFA part or no such field.
    ''' </summary>
    Public Function GetXFAFormFieldNameIndexOf(ByVal Name As String) As Integer
        If mDocument.AcroForm Is Nothing Then Return 0
        Dim Xfa As PdfSharp.Pdf.PdfItem = Inherited(mDocument.AcroForm, "/XFA")
        Dim Template As PdfSharp.Pdf.PdfDictionary = Nothing
        If TypeOf Xfa Is PdfSharp.Pdf.PdfArray Then
            ' Pairs of a packet name and its stream.
            Dim Packets As PdfSharp.Pdf.PdfArray = CType(Xfa, PdfSharp.Pdf.PdfArray)
            For i As Integer = 0 To Packets.Elements.Count - 2 Step 2
                If Packets.Elements.GetString(i) = "template" Then Template = Packets.Elements.GetDictionary(i + 1)
            Next
        ElseIf TypeOf Xfa Is PdfSharp.Pdf.PdfDictionary Then
            Template = CType(Xfa, PdfSharp.Pdf.PdfDictionary)
        End If
        If Template Is Nothing OrElse Template.Stream Is Nothing Then Return 0
        Dim Xml As New System.Xml.XmlDocument
        Xml.LoadXml(System.Text.Encoding.UTF8.GetString(Template.Stream.UnfilteredValue).Trim(ChrW(&HFEFF), ChrW(0), " "c, CChar(vbCr), CChar(vbLf)))
        Dim Fields As System.Xml.XmlNodeList = Xml.SelectNodes("//*[local-name()='template']//*[local-name()='field']")
        For i As Integer = 0 To Fields.Count - 1
            If CType(Fields(i), System.Xml.XmlElement).GetAttribute("name") = Name Then Return i + 1
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Sets the value of a field: the text of a text field or list, or for a check box or radio
    ''' group the state to turn on ("Off" turns it off). Its look is redrawn. False on failure.
    ''' </summary>
    Public Function SetFormFieldValue(ByVal Index As Integer, ByVal Value As String) As Boolean
        Try
            Dim Target As PdfSharp.Pdf.PdfDictionary = Field(Index)
            Select Case GetFormFieldType(Index)
                Case 1, 5
                    Target.Elements.SetString("/V", Value)
                    Return UpdateAppearanceStream(Index)
                Case 3, 4
                    If Value <> "Off" AndAlso Not SubNames(Index).Contains(Value) Then
                        mLastErrorMessage = "'" & Value & "' is not a state of " & GetFormFieldTitle(Index)
                        Return False
                    End If
                    Target.Elements.SetName("/V", "/" & Value)
                    For Each Widget As PdfSharp.Pdf.PdfDictionary In Widgets(Target)
                        Dim Appearance As PdfSharp.Pdf.PdfDictionary = Widget.Elements.GetDictionary("/AP")
                        Dim IsOn As Boolean = Appearance IsNot Nothing AndAlso Appearance.Elements.GetDictionary("/N") IsNot Nothing AndAlso Appearance.Elements.GetDictionary("/N").Elements.ContainsKey("/" & Value)
                        Widget.Elements.SetName("/AS", If(IsOn, "/" & Value, "/Off"))
                    Next
                    Return True
                Case Else
                    mLastErrorMessage = "Field " & Index & " takes no value."
                    Return False
            End Select
        Catch ex As Exception
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function GetFormFieldValue(ByVal Index As Integer) As String
        Dim Item As PdfSharp.Pdf.PdfItem = Inherited(Field(Index), "/V")
        If TypeOf Item Is PdfSharp.Pdf.PdfName Then Return CType(Item, PdfSharp.Pdf.PdfName).Value.Substring(1)
        If TypeOf Item Is PdfSharp.Pdf.PdfString Then Return CType(Item, PdfSharp.Pdf.PdfString).Value
        Return ""
    End Function

    ''' <summary> Whether the field is shown (its first widget is not hidden). </summary>
    Public Function GetFormFieldVisible(ByVal Index As Integer) As Boolean
        Dim List As List(Of PdfSharp.Pdf.PdfDictionary) = Widgets(Field(Index))
        Return List.Count > 0 AndAlso (List(0).Elements.GetInteger("/F") And AnnotationHidden) = 0
    End Function

    ''' <summary> Shows (Visible 1) or hides (Visible 0) every widget of the field. </summary>
    Public Sub SetFormFieldVisible(ByVal Index As Integer, ByVal Visible As Integer)
        For Each Widget As PdfSharp.Pdf.PdfDictionary In Widgets(Field(Index))
            Dim Flags As Integer = Widget.Elements.GetInteger("/F")
            Widget.Elements.SetInteger("/F", If(Visible <> 0, Flags And Not AnnotationHidden, Flags Or AnnotationHidden))
        Next
    End Sub

    ''' <summary> Border colour of the field's widgets, each part from 0 to 1. </summary>
    Public Sub SetFormFieldBorderColor(ByVal Index As Integer, ByVal Red As Double, ByVal Green As Double, ByVal Blue As Double)
        SetCharacteristic(Index, "/BC", Red, Green, Blue)
    End Sub

    ''' <summary> Background colour of the field's widgets, each part from 0 to 1. </summary>
    Public Sub SetFormFieldBackgroundColor(ByVal Index As Integer, ByVal Red As Double, ByVal Green As Double, ByVal Blue As Double)
        SetCharacteristic(Index, "/BG", Red, Green, Blue)
    End Sub

    Private Sub SetCharacteristic(ByVal Index As Integer, ByVal Key As String, ByVal Red As Double, ByVal Green As Double, ByVal Blue As Double)
        For Each Widget As PdfSharp.Pdf.PdfDictionary In Widgets(Field(Index))
            Dim Characteristics As PdfSharp.Pdf.PdfDictionary = Widget.Elements.GetDictionary("/MK")
            If Characteristics Is Nothing Then
                Characteristics = New PdfSharp.Pdf.PdfDictionary(mDocument)
                Widget.Elements("/MK") = Characteristics
            End If
            Characteristics.Elements(Key) = New PdfSharp.Pdf.PdfArray(mDocument, New PdfSharp.Pdf.PdfReal(Red), New PdfSharp.Pdf.PdfReal(Green), New PdfSharp.Pdf.PdfReal(Blue))
        Next
    End Sub

    ''' <summary> Page (from 1) showing the field's first widget, or 0. </summary>
    Public Function GetFormFieldPage(ByVal Index As Integer) As Integer
        Dim List As List(Of PdfSharp.Pdf.PdfDictionary) = Widgets(Field(Index))
        If List.Count = 0 Then Return 0
        For Page As Integer = 0 To mDocument.Pages.Count - 1
            Dim Annotations As PdfSharp.Pdf.PdfArray = mDocument.Pages(Page).Elements.GetArray("/Annots")
            If Annotations Is Nothing Then Continue For
            For i As Integer = 0 To Annotations.Elements.Count - 1
                If Annotations.Elements.GetDictionary(i) Is List(0) Then Return Page + 1
            Next
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Edge of the field's first widget on its page, in points from the top left corner of the
    ''' page: 0 left, 1 top, 2 width, 3 height.
    ''' </summary>
    Public Function GetFormFieldBound(ByVal Index As Integer, ByVal Edge As Integer) As Double
        Dim List As List(Of PdfSharp.Pdf.PdfDictionary) = Widgets(Field(Index))
        If List.Count = 0 Then Return 0
        Dim Rectangle As PdfSharp.Pdf.PdfRectangle = List(0).Elements.GetRectangle("/Rect")
        Dim Page As Integer = GetFormFieldPage(Index)
        Dim Box As PdfSharp.Pdf.PdfRectangle = mDocument.Pages(If(Page > 0, Page, mPage) - 1).MediaBox
        Select Case Edge
            Case 0 : Return Math.Min(Rectangle.X1, Rectangle.X2) - Box.X1
            Case 1 : Return Box.Y2 - Math.Max(Rectangle.Y1, Rectangle.Y2)
            Case 2 : Return Math.Abs(Rectangle.Width)
            Case 3 : Return Math.Abs(Rectangle.Height)
            Case Else : Return 0
        End Select
    End Function

    Public ReadOnly Property PageCount() As Integer
        Get
            Return mDocument.Pages.Count
        End Get
    End Property

    ''' <summary> Makes Page (from 1) the page that PageWidth and PageHeight measure. </summary>
    Public Sub SelectPage(ByVal Page As Integer)
        If Page >= 1 AndAlso Page <= PageCount Then mPage = Page
    End Sub

    ''' <summary> Width of the selected page, in points. </summary>
    Public ReadOnly Property PageWidth() As Double
        Get
            Return Math.Abs(mDocument.Pages(mPage - 1).MediaBox.Width)
        End Get
    End Property

    ''' <summary> Height of the selected page, in points. </summary>
    Public ReadOnly Property PageHeight() As Double
        Get
            Return Math.Abs(mDocument.Pages(mPage - 1).MediaBox.Height)
        End Get
    End Property

    ''' <summary>
    ''' Redraws the normal appearance of a text or list field's widgets from its value, its default
    ''' appearance (font, size, colour) and its border and background colours. A button keeps the
    ''' appearances of its states. False on failure.
    ''' </summary>
    Public Function UpdateAppearanceStream(ByVal Index As Integer) As Boolean
        Try
            Dim Target As PdfSharp.Pdf.PdfDictionary = Field(Index)
            Dim Type As Integer = GetFormFieldType(Index)
            If Type = 2 OrElse Type = 3 OrElse Type = 4 Then Return True
            If Type <> 1 AndAlso Type <> 5 Then Return False
            Dim Appearance As String = TryCast(Inherited(Target, "/DA"), PdfSharp.Pdf.PdfString)?.Value
            If String.IsNullOrEmpty(Appearance) Then Appearance = TryCast(Inherited(mDocument.AcroForm, "/DA"), PdfSharp.Pdf.PdfString)?.Value
            If String.IsNullOrEmpty(Appearance) Then Appearance = "/Helv 0 Tf 0 g"
            Dim Font As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Appearance, "/([^\s/]+)\s+([0-9.]+)\s+Tf")
            Dim FontName As String = If(Font.Success, Font.Groups(1).Value, "Helv")
            Dim Resources As PdfSharp.Pdf.PdfDictionary = FontResources(FontName)
            Dim Multiline As Boolean = (InheritedInteger(Target, "/Ff") And FlagMultiline) <> 0
            Dim Lines As String() = GetFormFieldValue(Index).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            If Not Multiline Then ReDim Preserve Lines(0)

            For Each Widget As PdfSharp.Pdf.PdfDictionary In Widgets(Target)
                Dim Rectangle As PdfSharp.Pdf.PdfRectangle = Widget.Elements.GetRectangle("/Rect")
                Dim Width As Double = Math.Abs(Rectangle.Width), Height As Double = Math.Abs(Rectangle.Height)
                Dim Size As Double = If(Font.Success, Double.Parse(Font.Groups(2).Value, System.Globalization.CultureInfo.InvariantCulture), 0)
                If Size <= 0 Then Size = If(Multiline, 10, Math.Max(4, Math.Min(12, (Height - 4) * 0.75)))
                Dim Characteristics As PdfSharp.Pdf.PdfDictionary = Widget.Elements.GetDictionary("/MK")
                Dim Content As New System.Text.StringBuilder("/Tx BMC q ")
                If Characteristics IsNot Nothing AndAlso Characteristics.Elements.GetArray("/BG") IsNot Nothing Then
                    Content.Append(ColorOperator(Characteristics.Elements.GetArray("/BG"), False) & " 0 0 " & Number(Width) & " " & Number(Height) & " re f ")
                End If
                If Characteristics IsNot Nothing AndAlso Characteristics.Elements.GetArray("/BC") IsNot Nothing Then
                    Content.Append(ColorOperator(Characteristics.Elements.GetArray("/BC"), True) & " 1 w 0.5 0.5 " & Number(Width - 1) & " " & Number(Height - 1) & " re S ")
                End If
                Content.Append("1 1 " & Number(Width - 2) & " " & Number(Height - 2) & " re W n BT ")
                Content.Append(If(Font.Success, Appearance.Replace(Font.Value, "/" & FontName & " " & Number(Size) & " Tf"), "/Helv " & Number(Size) & " Tf 0 g " & Appearance))
                Dim Top As Double = If(Multiline, Height - 2 - Size, (Height - Size * 0.78) / 2)
                Content.Append(" 2 " & Number(Top) & " Td " & Number(Size * 1.15) & " TL")
                For i As Integer = 0 To Lines.Length - 1
                    Content.Append(If(i = 0, " ", " T* ") & PdfText(Lines(i)) & " Tj")
                Next
                Content.Append(" ET Q EMC")

                Dim Form As New PdfSharp.Pdf.PdfDictionary(mDocument)
                Form.Elements.SetName("/Type", "/XObject")
                Form.Elements.SetName("/Subtype", "/Form")
                Form.Elements("/BBox") = New PdfSharp.Pdf.PdfArray(mDocument, New PdfSharp.Pdf.PdfReal(0), New PdfSharp.Pdf.PdfReal(0), New PdfSharp.Pdf.PdfReal(Width), New PdfSharp.Pdf.PdfReal(Height))
                Form.Elements("/Resources") = Resources
                Form.CreateStream(System.Text.Encoding.ASCII.GetBytes(Content.ToString))
                mDocument.Internals.AddObject(Form)
                Dim Appearances As PdfSharp.Pdf.PdfDictionary = Widget.Elements.GetDictionary("/AP")
                If Appearances Is Nothing Then
                    Appearances = New PdfSharp.Pdf.PdfDictionary(mDocument)
                    Widget.Elements("/AP") = Appearances
                End If
                Appearances.Elements("/N") = Form.Reference
            Next
            Return True
        Catch ex As Exception
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resources naming the font FontName as the form's default resources (DR) do; a font they
    ''' lack is added to them as Helvetica.
    ''' </summary>
    Private Function FontResources(ByVal FontName As String) As PdfSharp.Pdf.PdfDictionary
        Dim Form As PdfSharp.Pdf.PdfDictionary = mDocument.AcroForm
        Dim Defaults As PdfSharp.Pdf.PdfDictionary = Form.Elements.GetDictionary("/DR")
        If Defaults Is Nothing Then
            Defaults = New PdfSharp.Pdf.PdfDictionary(mDocument)
            Form.Elements("/DR") = Defaults
        End If
        Dim Fonts As PdfSharp.Pdf.PdfDictionary = Defaults.Elements.GetDictionary("/Font")
        If Fonts Is Nothing Then
            Fonts = New PdfSharp.Pdf.PdfDictionary(mDocument)
            Defaults.Elements("/Font") = Fonts
        End If
        Dim Font As PdfSharp.Pdf.PdfDictionary = Fonts.Elements.GetDictionary("/" & FontName)
        If Font Is Nothing Then
            Font = New PdfSharp.Pdf.PdfDictionary(mDocument)
            Font.Elements.SetName("/Type", "/Font")
            Font.Elements.SetName("/Subtype", "/Type1")
            Font.Elements.SetName("/BaseFont", "/Helvetica")
            Font.Elements.SetName("/Encoding", "/WinAnsiEncoding")
        End If
        If Font.Reference Is Nothing Then mDocument.Internals.AddObject(Font)
        Fonts.Elements("/" & FontName) = Font.Reference
        Dim Resources As New PdfSharp.Pdf.PdfDictionary(mDocument)
        Dim Used As New PdfSharp.Pdf.PdfDictionary(mDocument)
        Used.Elements("/" & FontName) = Font.Reference
        Resources.Elements("/Font") = Used
        Return Resources
    End Function

    Private Shared Function Number(ByVal Value As Double) As String
        Return Value.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ColorOperator(ByVal Color As PdfSharp.Pdf.PdfArray, ByVal Stroke As Boolean) As String
        Dim Parts As New List(Of String)
        For i As Integer = 0 To Color.Elements.Count - 1
            Parts.Add(Number(Color.Elements.GetReal(i)))
        Next
        Dim Name As String = If(Parts.Count = 1, "g", If(Parts.Count = 4, "k", "rg"))
        Return String.Join(" ", Parts) & " " & If(Stroke, Name.ToUpperInvariant, Name)
    End Function

    ''' <summary> A PDF string literal of Latin-1 text, other characters as "?". </summary>
    Private Shared Function PdfText(ByVal Text As String) As String
        Dim Result As New System.Text.StringBuilder("(")
        For Each C As Char In Text
            Dim Code As Integer = AscW(C)
            If C = "("c OrElse C = ")"c OrElse C = "\"c Then
                Result.Append("\" & C)
            ElseIf Code >= 32 AndAlso Code < 127 Then
                Result.Append(C)
            ElseIf Code >= 160 AndAlso Code <= 255 Then
                Result.Append("\" & Convert.ToString(Code, 8))
            Else
                Result.Append("?")
            End If
        Next
        Return Result.Append(")").ToString
    End Function

    ''' <summary> Writes the PDF to FileName; returns 1, or 0 on failure (see LastErrorMessage). </summary>
    Public Function SaveToFile(ByVal FileName As String) As Integer
        Try
            mDocument.Save(FileName)
            Return 1
        Catch ex As Exception
            mLastErrorMessage = ex.Message
            Return 0
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mDocument IsNot Nothing Then mDocument.Dispose()
        mDocument = Nothing
        mFields.Clear()
        mTitles.Clear()
        GC.SuppressFinalize(Me)
    End Sub

End Class
