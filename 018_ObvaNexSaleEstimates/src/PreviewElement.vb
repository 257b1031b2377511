''' <summary>
''' Preview of the element of the current code of a view: its fields, each read through the
''' element's property of the same name, and, for the previews that have them, the elements linked
''' to it. Double-clicking a linked element asks (through the preview's Modify event) to edit it;
''' the preview is read again when it was updated.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class PreviewElement
    Inherits ObvaNex.Library.ControlToPreview

    Friend WithEvents tlpFields As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lstLinks As System.Windows.Forms.ListBox

    Protected mSale As SaleEstimates_Class
    Private mFields As String()
    Private mValues As New Dictionary(Of String, TextBox)

    ''' <summary>
    ''' A linked element: the Modify event it is edited through (Work, Article, Quantity, Location)
    ''' and its code.
    ''' </summary>
    Protected Class LinkItem
        Public Kind As String
        Public Code As String
        Public Overrides Function ToString() As String
            Return Kind & " " & Code
        End Function
    End Class

    ''' <summary>
    ''' Fields are laid out top to bottom in the order given, and each name must be unique, since
    ''' mValues.Add throws on a duplicate key. When HasLinks is False, lstLinks stays Nothing, so
    ''' Read never calls ReadLinks and the double-click handler has no list to fire from.
    ''' </summary>
    Protected Sub New(ByRef Sale As SaleEstimates_Class, ByVal HasLinks As Boolean, ByVal ParamArray Fields() As String)
        mSale = Sale
        mFields = Fields
        SuspendLayout()
        tlpFields = New System.Windows.Forms.TableLayoutPanel With {.Name = "tlpFields", .Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .BackColor = Color.White}
        For Each Field As String In Fields
            Dim Value As New TextBox With {.Name = "txt" & Field, .ReadOnly = True, .BorderStyle = BorderStyle.None, .BackColor = Color.White, .Width = 220, .TabStop = False}
            tlpFields.Controls.Add(New Label With {.Name = "lbl" & Field, .Text = Field, .AutoSize = True}, 0, tlpFields.RowCount)
            tlpFields.Controls.Add(Value, 1, tlpFields.RowCount)
            tlpFields.RowCount += 1
            mValues.Add(Field, Value)
        Next
        If HasLinks Then
            ' The list is added before the table, so WinForms docks the later, Top-docked table
            ' first and the Fill-docked list takes the space left below it; swapping the two Adds
            ' would let the list cover the fields.
            lstLinks = New System.Windows.Forms.ListBox With {.Name = "lstLinks", .Dock = DockStyle.Fill, .IntegralHeight = False}
            Controls.Add(lstLinks)
        End If
        Controls.Add(tlpFields)
        BackColor = Color.White
        ' The preview is named after its concrete class, for example "PreviewEstimate".
        Name = Me.GetType.Name
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The element of Code, or Nothing.
    ''' </summary>
    Protected MustOverride Function GetElement(ByVal Code As String) As Object

    ''' <summary>
    ''' The elements linked to the element of Code.
    ''' </summary>
    Protected Overridable Sub ReadLinks(ByVal Code As String, ByVal Links As List(Of LinkItem))
    End Sub

    ''' <summary>
    ''' Raises the Modify event of Link's kind.
    ''' </summary>
    Protected Overridable Sub OnModify(ByVal Link As LinkItem, ByRef IsUpdated As Boolean)
    End Sub

    ''' <summary>
    ''' An item is appended only when no item with the same Kind and Code is already in Links, so
    ''' the same code can appear once as "Work" and once as "Quantity". For example, if Links holds
    ''' Work A and Codes is {A, B, A}, only Work B is added. A Codes of Nothing adds nothing.
    ''' </summary>
    Protected Sub AddLinks(ByVal Links As List(Of LinkItem), ByVal Kind As String, ByVal Codes As IEnumerable(Of String))
        If Codes Is Nothing Then Exit Sub
        For Each Code As String In Codes
            Dim Found As Boolean = False
            For Each L As LinkItem In Links
                If L.Kind = Kind AndAlso L.Code = Code Then Found = True : Exit For
            Next
            If Not Found Then Links.Add(New LinkItem With {.Kind = Kind, .Code = Code})
        Next
    End Sub

    ''' <summary>
    ''' Shows the element of the current code; a failed lookup is sent to the estimate and empties
    ''' the preview.
    ''' </summary>
    Protected Overrides Sub Read()
        ' Element stays Nothing when there is no estimate or the code is empty, so every field
        ' below is blanked and the list is emptied.
        Dim Element As Object = Nothing
        Dim Links As New List(Of LinkItem)
        Try
            If mSale IsNot Nothing AndAlso Me.Code IsNot Nothing AndAlso Me.Code.Length > 0 Then
                Element = GetElement(Me.Code)
                ' Links are read only for a found element and only by previews built with a list.
                If Element IsNot Nothing AndAlso lstLinks IsNot Nothing Then ReadLinks(Me.Code, Links)
            End If
        Catch ex As Exception
            ' The failed lookup drops the element so the fields are emptied rather than left
            ' showing the previous element; any links added before the failure stay in Links and
            ' are still shown.
            mSale.SendError(ex)
            Element = Nothing
        End Try
        ' Each field is read by late binding on the property with exactly the field's name, so
        ' every name passed to the constructor must be a readable property of what GetElement
        ' returns. This runs outside the Try.
        For Each Field As String In mFields
            Dim Value As Object = Nothing
            If Element IsNot Nothing Then Value = CallByName(Element, Field, CallType.Get)
            ' A string array is shown joined by spaces, so {"a", "b"} shows "a b"; Nothing shows
            ' empty text, and any other value goes through CStr.
            If TypeOf Value Is String() Then Value = Join(CType(Value, String()), " ")
            mValues(Field).Text = If(Value Is Nothing, "", CStr(Value))
        Next
        ' The element is disposed once its fields are read, so the preview keeps none, and every
        ' Read gets a fresh one from GetElement.
        If TypeOf Element Is IDisposable Then CType(Element, IDisposable).Dispose()
        If lstLinks IsNot Nothing Then
            lstLinks.Items.Clear()
            ' The list is rebuilt on each Read, so after an edit it shows the links as they now
            ' stand.
            lstLinks.Items.AddRange(Links.ToArray)
        End If
    End Sub

    Private Sub lstLinks_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstLinks.DoubleClick
        Dim Link As LinkItem = TryCast(lstLinks.SelectedItem, LinkItem)
        ' A double-click on empty space leaves SelectedItem as Nothing.
        If Link Is Nothing Then Exit Sub
        ' IsUpdated starts False, so with no handler, or a handler that leaves it alone, the
        ' preview is not read again.
        Dim IsUpdated As Boolean = False
        OnModify(Link, IsUpdated)
        If IsUpdated Then Read()
    End Sub
End Class

''' <summary>Preview of a line of the estimate, with its works, articles, quantities and locations.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewEstimate
    Inherits PreviewElement
    ''' <summary>
    ''' Each Modify event passes IsUpdated ByRef: a handler sets it to True after an edit so that
    ''' the preview reads itself again.
    ''' </summary>
    Public Event ModifyWork(ByVal Code As String, ByRef IsUpdated As Boolean)
    Public Event ModifyArticle(ByVal Code As String, ByRef IsUpdated As Boolean)
    Public Event ModifyQuantity(ByVal Code As String, ByRef IsUpdated As Boolean)
    Public Event ModifyLocation(ByVal Code As String, ByRef IsUpdated As Boolean)

    Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New(Sale, True, "Title", "Reference", "Unit", "Quantity_Total", "Price_Unit", "Price_Total")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.EstimatedSpecifications.Item(Code)
    End Function
    Protected Overrides Sub ReadLinks(ByVal Code As String, ByVal Links As List(Of LinkItem))
        With mSale.EstimatedSpecifications
            ' Works and articles are looked up by the line's code.
            AddLinks(Links, "Work", .sDataWorksLink.Keys(Code))
            AddLinks(Links, "Article", .sDataArticlesLink.Keys(Code))
            ' Each quantitative key carries the quantity in Code and the location in Code2. An
            ' empty part is skipped, and a key with both adds both. Because AddLinks drops
            ' duplicates, a location used by two quantities is listed once.
            Dim Quantities As KeyDefinition2() = .sDataQuantitativeLink.Keys(Code)
            If Quantities IsNot Nothing Then
                For Each K As KeyDefinition2 In Quantities
                    If K.Code.Length > 0 Then AddLinks(Links, "Quantity", {K.Code})
                    If K.Code2.Length > 0 Then AddLinks(Links, "Location", {K.Code2})
                Next
            End If
        End With
    End Sub
    Protected Overrides Sub OnModify(ByVal Link As LinkItem, ByRef IsUpdated As Boolean)
        ' The Kind strings must match those ReadLinks adds. Any other kind raises nothing, leaving
        ' IsUpdated False.
        Select Case Link.Kind
            Case "Work" : RaiseEvent ModifyWork(Link.Code, IsUpdated)
            Case "Article" : RaiseEvent ModifyArticle(Link.Code, IsUpdated)
            Case "Quantity" : RaiseEvent ModifyQuantity(Link.Code, IsUpdated)
            Case "Location" : RaiseEvent ModifyLocation(Link.Code, IsUpdated)
        End Select
    End Sub
End Class

''' <summary>Preview of an article, with the lines of the estimate that use it.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewArticle
    Inherits PreviewElement
    Public Event ModifyWork(ByVal Code As String, ByRef IsUpdated As Boolean)

    Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New(Sale, True, "Title", "Reference", "Unit", "Price_Purchase", "Quantity_Total", "Price_Total")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.Articles.Item(Code)
    End Function
    Protected Overrides Sub ReadLinks(ByVal Code As String, ByVal Links As List(Of LinkItem))
        ' The same article link table that PreviewEstimate reads by line code is read here through
        ' Keys2 with the article's code. Each code found is listed as a Work.
        AddLinks(Links, "Work", mSale.EstimatedSpecifications.sDataArticlesLink.Keys2(Code))
    End Sub
    Protected Overrides Sub OnModify(ByVal Link As LinkItem, ByRef IsUpdated As Boolean)
        ' ReadLinks adds only Work items, so every link raises ModifyWork.
        RaiseEvent ModifyWork(Link.Code, IsUpdated)
    End Sub
End Class

''' <summary>Preview of a quantity, with the lines of the estimate and the locations it is used for.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewQuantity
    Inherits PreviewElement
    Public Event ModifyWork(ByVal Code As String, ByRef IsUpdated As Boolean)
    Public Event ModifyLocation(ByVal Code As String, ByRef IsUpdated As Boolean)

    Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New(Sale, True, "Reference", "Unit", "Formula", "Quantity")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.Quantitative.Item(Code)
    End Function
    Protected Overrides Sub ReadLinks(ByVal Code As String, ByVal Links As List(Of LinkItem))
        ' Here Code of each key is the line, which is always added, and Code2 is the location,
        ' which is added only when not empty.
        Dim Keys As KeyDefinition2() = mSale.EstimatedSpecifications.sDataQuantitativeLink.Keys2(Code)
        If Keys Is Nothing Then Exit Sub
        For Each K As KeyDefinition2 In Keys
            AddLinks(Links, "Work", {K.Code})
            If K.Code2.Length > 0 Then AddLinks(Links, "Location", {K.Code2})
        Next
    End Sub
    Protected Overrides Sub OnModify(ByVal Link As LinkItem, ByRef IsUpdated As Boolean)
        ' ReadLinks adds only Work and Location items, so anything not "Work" raises
        ' ModifyLocation.
        If Link.Kind = "Work" Then RaiseEvent ModifyWork(Link.Code, IsUpdated) Else RaiseEvent ModifyLocation(Link.Code, IsUpdated)
    End Sub
End Class

''' <summary>Preview of a location, with the lines of the estimate and the quantities measured in it.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewLocation
    Inherits PreviewElement
    Public Event ModifyWork(ByVal Code As String, ByRef IsUpdated As Boolean)
    Public Event ModifyQuantity(ByVal Code As String, ByRef IsUpdated As Boolean)

    Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New(Sale, True, "Description")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.Locations.Item(Code)
    End Function
    Protected Overrides Sub ReadLinks(ByVal Code As String, ByVal Links As List(Of LinkItem))
        ' No lookup by location is used here. Every three-part key is scanned instead, keeping
        ' those whose Code3 is this location; Code gives the line and Code2 the quantity.
        Dim Keys As KeyDefinition3() = mSale.EstimatedSpecifications.sDataQuantitativeLink.Keys
        If Keys Is Nothing Then Exit Sub
        For Each K As KeyDefinition3 In Keys
            If K.Code3 <> Code Then Continue For
            AddLinks(Links, "Work", {K.Code})
            ' A key with an empty Code2 still lists its line but no quantity.
            If K.Code2.Length > 0 Then AddLinks(Links, "Quantity", {K.Code2})
        Next
    End Sub
    Protected Overrides Sub OnModify(ByVal Link As LinkItem, ByRef IsUpdated As Boolean)
        ' ReadLinks adds only Work and Quantity items, so anything not "Work" raises
        ' ModifyQuantity.
        If Link.Kind = "Work" Then RaiseEvent ModifyWork(Link.Code, IsUpdated) Else RaiseEvent ModifyQuantity(Link.Code, IsUpdated)
    End Sub
End Class

''' <summary>Preview of a line of the building contract.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewBuildContract
    Inherits PreviewElement
    Sub New(ByRef Sale As SaleEstimates_Class)
        ' With HasLinks False this preview shows its fields only.
        MyBase.New(Sale, False, "Title", "Weighting", "Price_Total", "Price_TotalTTC")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.BuildingContract.Item(Code)
    End Function
End Class

''' <summary>Preview of a technical specification.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewTechnicalSpecification
    Inherits PreviewElement
    Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New(Sale, False, "Title", "Reference")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.TechnicalSpecifications.Item(Code)
    End Function
End Class

''' <summary>Preview of a contractor.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewContractor
    Inherits PreviewElement
    Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New(Sale, False, "Society", "Address", "PostalCode", "City", "Country", "Phone", "Email")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        Return mSale.Contractors.Item(Code)
    End Function
End Class

''' <summary>Preview of a dimension or of one of its units.</summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PreviewDimension
    Inherits PreviewElement
    Sub New(ByRef Sale As SaleEstimates_Class)
        ' "Arround" is read through the element's property of exactly that name.
        MyBase.New(Sale, False, "Title", "Arround")
    End Sub
    Protected Overrides Function GetElement(ByVal Code As String) As Object
        ' A code containing the dimensions' CodeDelimitation is looked up among the units, and any
        ' other code among the dimensions. Read calls this only with a non-empty code.
        If Code.Contains(mSale.Dimensions.CodeDelimitation) Then Return mSale.Dimensions.Units(Code)
        Return mSale.Dimensions.Item(Code)
    End Function
End Class
