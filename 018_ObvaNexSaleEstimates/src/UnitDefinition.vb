' Wraps one unit-of-measure record, held as a library Row with the keys Code, Title, Unit, Factor,
' Hidden, Editable and Arround, and exposes each key as a property. When the object is attached to
' a parent collection, each setter first pushes the change through the grandparent's Update call
' and only then writes the local Row. Renaming a unit or changing its rounding also walks the
' estimate's articles, quantity lines and estimated specifications that use the unit, logging undo
' rows before touching them. A detached instance only changes its own Row.
Imports ObvaNex.Library

<ComClass()> _
Public Class UnitDefinition
    Implements System.IDisposable

#Region "Propietats"

    Private Const default_Factor As Double = 0
    Private Const default_Hidden As Boolean = False
    Private Const default_Editable As Boolean = True
    Private Const default_Arround As Integer = 0

    ''' <summary>
    ''' Backing store for every property. Each getter reads it directly, so the keys must exist;
    ''' both constructors call CheckRow to guarantee that.
    ''' </summary>
    Private Row As ObvaNex.Library.Row

    ''' <summary>
    ''' Stays Nothing for instances built with the second constructor. Every setter tests it before
    ''' propagating, but GetCodeProperty dereferences it unconditionally.
    ''' </summary>
    Private mParent As UnitsDefinition

    ''' <summary>
    ''' Adopts an existing Row rather than copying it, so Dispose later disposes that same Row. Code
    ''' and Unit must be non-empty here; the other keys are filled with defaults if they are absent.
    ''' </summary>
    Public Sub New(ByRef Parent As UnitsDefinition, ByRef Row As ObvaNex.Library.Row)

        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Proporciona_la_propietat, "Parent")
        End If

        If Row Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Proporciona_la_propietat, "Row")
        End If

        ' Len returns 0 both for an empty string and for Nothing, so either case is rejected.
        If Len(Row("Code")) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.Proporciona_la_propietat, "Code")
        End If

        If Len(Row("Unit")) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.Proporciona_la_propietat, "Unit")
        End If

        mParent = Parent

        Me.Row = Row

        CheckRow()

    End Sub

    ''' <summary>
    ''' Builds a detached unit from loose values. SaleEstimates is only checked for Nothing and is
    ''' not stored, and Unit is not validated here, unlike in the other constructor.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByVal Title As String, ByVal Unit As String, ByVal Arround As Double)

        If Len(Code) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.Proporciona_la_propietat, "Code")
        End If

        If SaleEstimates Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Proporciona_la_propietat, "SaleEstimates")
        End If

        ' Without a parent, later setter calls update only this Row and never reach the estimate's
        ' tables or its undo log.
        mParent = Nothing

        Row = New ObvaNex.Library.Row
        Row.Add1("Code", Code)
        Row.Add1("Title", Title)
        Row.Add1("Unit", Unit)
        Row.Add1("Arround", Arround)

        CheckRow()

    End Sub

    ''' <summary>
    ''' Disposes the Row this instance holds, including one received from the caller in the first
    ''' constructor, so the caller must not keep using that Row afterwards.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        If (Not (Row Is Nothing)) Then
            Row.Dispose()
            Row = Nothing
        End If

        mParent = Nothing

        System.GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Adds only the keys that are missing, so values already present in an adopted Row are kept.
    ''' Title defaults to an empty string, Factor to 0, Hidden to False, Editable to True and
    ''' Arround to 0.
    ''' </summary>
    Private Sub CheckRow()

        If Not Row.ContainsKey("Title") Then
            Row.Add1("Title", "")
        End If

        If Not Row.ContainsKey("Factor") Then
            Row.Add3("Factor", default_Factor)
        End If

        If Not Row.ContainsKey("Hidden") Then
            Row.Add4("Hidden", default_Hidden)
        End If

        If Not Row.ContainsKey("Editable") Then
            Row.Add4("Editable", default_Editable)
        End If

        If Not Row.ContainsKey("Arround") Then
            Row.Add2("Arround", default_Arround)
        End If

    End Sub

    ReadOnly Property Parent() As UnitsDefinition
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Returns the instance typed as Object, which is how a COM client can get a plain reference to
    ''' it through this ComClass.
    ''' </summary>
    Public Function ToObject() As Object
        Return Me
    End Function

    Public Function GetRow() As ObvaNex.Library.Row
        Return Row
    End Function

#End Region

#Region "Codi"

    ReadOnly Property Code() As String
        Get
            Return Row("Code")
        End Get
    End Property

    ''' <summary>
    ''' Climbs three levels from the parent collection to look the code up. A detached instance has
    ''' mParent set to Nothing, so calling this on one raises a NullReferenceException.
    ''' </summary>
    Public Function GetCodeProperty() As ObvaNex.Library.Code
        Return mParent.Parent.Parent.GetCodeProperty(Row("Code"))
    End Function

#End Region

#Region "Titol"

    Property Title() As String
        Get
            Return Row("Title")
        End Get
        Set(ByVal Value As String)

            ' An empty title is silently ignored rather than stored. Unlike the other setters,
            ' Title does not check Editable.
            If Len(Value) = 0 Then
                Exit Property
            End If

            If Not mParent Is Nothing Then
                mParent.Parent.Parent.Update(Row("Code"), "Title", Value)
            End If

            Row("Title") = Value

        End Set
    End Property

#End Region

#Region "Unitats"

    Property Unit() As String
        Get
            Return Row("Unit")
        End Get
        Set(ByVal Value As String)

            ' Units flagged as not editable ignore the change without raising an error. The same
            ' rule applies to Factor and Hidden.
            If Not Editable Then
                Exit Property
            End If

            If Len(Value) = 0 Then
                Exit Property
            End If

            If Not mParent Is Nothing Then

                mParent.Parent.Parent.Update(Row("Code"), "Unit", Value)

                ' Row("Unit") still holds the old unit until the last line of this setter, so each
                ' filter below matches the rows that use the old name. Moving that assignment
                ' above this block would make every filter find nothing.
                With mParent.Parent.Parent.Parent

                    '------------------------
                    'Actualitza les unitats de les partides d'obra
                    '------------------------

                    Dim Keys As String()
                    Dim Key As Integer
                    Dim Cols As Library.Columns

                    ' The same three steps run for specifications, articles and quantity lines.
                    ' First the keys whose Unit equals the old name are collected. Then one undo
                    ' row per key is logged with its current value. Finally one bulk update
                    ' rewrites all those rows to the new name.
                    If Not .EstimatedSpecifications Is Nothing AndAlso .EstimatedSpecifications.Count > 0 Then

                        Cols = .EstimatedSpecifications.sData.Columns
                        Using Filters As New FiltersDefinition(Cols)
                            Filters.Add("Unit", Row("Unit"))
                            Keys = .EstimatedSpecifications.sData.GetKeys(Filters)
                            ' If no row uses the unit, neither undo entries nor an update are
                            ' issued for this table.
                            If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                For Key = 0 To UBound(Keys)
                                    .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, Keys(Key), "Unit", .EstimatedSpecifications.GetStringValue(Keys(Key), "Unit")))
                                Next
                                Cols = .EstimatedSpecifications.sData.Columns
                                Using Values As New ValuesDefinition(Cols)
                                    Values.Add("Unit", Value)
                                    .EstimatedSpecifications.Updates(Filters, Values)
                                End Using
                            End If
                        End Using

                    End If

                    If Not .Articles Is Nothing AndAlso .Articles.Count > 0 Then
                        Cols = .Articles.sData.Columns
                        Using Filters As New FiltersDefinition(Cols)
                            Filters.Add("Unit", Row("Unit"))
                            Keys = .Articles.sData.GetKeys(Filters)
                            If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                For Key = 0 To UBound(Keys)
                                    .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Articles, Keys(Key), "Unit", .Articles.GetStringValue(Keys(Key), "Unit")))
                                Next
                                Cols = .Articles.sData.Columns
                                Using Values As New ValuesDefinition(Cols)
                                    Values.Add("Unit", Value)
                                    .Articles.Updates(Filters, Values)
                                End Using
                            End If
                        End Using

                    End If

                    If Not .Quantitative Is Nothing AndAlso .Quantitative.Count > 0 Then
                        Cols = .Quantitative.sData.Columns
                        Using Filters As New FiltersDefinition(Cols)
                            Filters.Add("Unit", Row("Unit"))
                            Keys = .Quantitative.sData.GetKeys(Filters)
                            If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                For Key = 0 To UBound(Keys)
                                    .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Quantitative, Keys(Key), "Unit", .Quantitative.GetStringValue(Keys(Key), "Unit")))
                                Next
                                Cols = .Quantitative.sData.Columns
                                Using Values As New ValuesDefinition(Cols)
                                    Values.Add("Unit", Value)
                                    .Quantitative.Updates(Filters, Values)
                                End Using
                            End If
                        End Using
                    End If

                End With

            End If


            ' Stored last. A parent-less instance reaches this line directly and does not rename
            ' anything else.
            Row("Unit") = Value

        End Set
    End Property

#End Region

#Region "Factor"

    Property Factor() As Double
        Get
            Return Row("Factor")
        End Get
        Set(ByVal Value As Double)

            If Not Editable Then
                Exit Property
            End If

            ' The value is passed through Generals.GetDouble before it is stored locally or sent
            ' to the parent.
            Value = Generals.GetDouble(Value)

            If Not mParent Is Nothing Then
                mParent.Parent.Parent.Update(Row("Code"), "Factor", Value)
            End If

            Row("Factor") = Value

        End Set
    End Property

#End Region

#Region "Ocult"

    Property Hidden() As Boolean
        Get
            Return Row("Hidden")
        End Get
        Set(ByVal Value As Boolean)

            If Not Editable Then
                Exit Property
            End If

            If Not mParent Is Nothing Then
                mParent.Parent.Parent.Update(Row("Code"), "Hidden", Value)
            End If

            Row("Hidden") = Value

        End Set
    End Property

#End Region

#Region "Editable"

    ReadOnly Property Editable() As Boolean
        Get
            Return Row("Editable")
        End Get
    End Property

#End Region

#Region "Arredoniment"

    ''' <summary>
    ''' Number of decimals used to round quantities expressed in this unit. Changing it re-rounds or
    ''' recalculates every article, quantity line and specification that uses the unit.
    ''' </summary>
    Property Arround() As Integer
        Get
            Return Row("Arround")
        End Get
        Set(ByVal Value As Integer)

            ' The new value is sent to the parent store before any recalculation, while the local
            ' Row keeps the old Arround until the end of the setter.
            If Not mParent Is Nothing Then
                mParent.Parent.Parent.Update(Row("Code"), "Arround", Value)

                ' Ps collects codes of specifications linked to a recalculated quantity line. Qs
                ' collects codes of specifications whose article-link quantities were re-rounded
                ' and still need their formula recalculated.
                Dim Ps As New List(Of String)
                Dim Qs As New List(Of String)

                With mParent.Parent.Parent.Parent

                    '------------------------
                    'Actualitza les quantitats dels articles
                    '------------------------

                    Dim Keys As String()
                    Dim KeysQ As KeyDefinition2()
                    Dim Key As Integer
                    Dim Key2 As Integer
                    Dim Quantity As Double
                    Dim KeysQ2 As KeyDefinition2()
                    Dim Key3 As Integer
                    Dim Cols As Library.Columns


                    ' This block reads EstimatedSpecifications.sDataArticlesLink without first
                    ' checking that EstimatedSpecifications is Nothing.
                    If Not .Articles Is Nothing AndAlso Not .Articles.sData Is Nothing Then

                        'On ha hagut vares hores que les quantitats manuals han coincidit amb les calculades i
                        'al canviar el decimals s'ha considerat que s'havien de traure de quantitat manual

                        If Not .EstimatedSpecifications.sDataArticlesLink Is Nothing Then
                            Cols = .Articles.GetColumns
                            Using Filters As New FiltersDefinition(Cols)
                                Filters.Add("Unit", Row.Item1("Unit"))
                                Keys = .Articles.sData.GetKeys(Filters)
                                If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                    Cols = .EstimatedSpecifications.sDataArticlesLink.Columns
                                    Using Filters2 As New FiltersDefinition(Cols)
                                        ' A single filter on CodeArticle is created with an empty
                                        ' placeholder. Its value is then overwritten with each
                                        ' article key inside the loop, so one filter object serves
                                        ' every lookup.
                                        Filters2.Add("CodeArticle", "")
                                        For Key = 0 To UBound(Keys)
                                            Filters2(0).Value = Keys(Key)
                                            KeysQ = .EstimatedSpecifications.sDataArticlesLink.GetKeys(Filters2)
                                            If Not KeysQ Is Nothing AndAlso UBound(KeysQ) >= 0 Then
                                                For Key2 = 0 To UBound(KeysQ)
                                                    ' Each link row is addressed by the pair Code and
                                                    ' Code2. The old quantity is logged to undo before
                                                    ' it is rounded with the plugin's rule for this unit
                                                    ' and written back.
                                                    Quantity = Generals.GetDouble(.EstimatedSpecifications.sDataArticlesLink.Rows(KeysQ(Key2).Code, KeysQ(Key2).Code2, "Quantity"))
                                                    .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, KeysQ(Key2).Code, KeysQ(Key2).Code2, "", "Quantity", Quantity))
                                                    Quantity = .Plugin.ArroundQuantity.GetRounded(Quantity, Row.Item1("Unit"))
                                                    .EstimatedSpecifications.sDataArticlesLink.Update(KeysQ(Key2).Code, KeysQ(Key2).Code2, "Quantity", Quantity)
                                                    ' Qs stays free of duplicates. For example, if
                                                    ' article A is linked to specifications S1 and S2,
                                                    ' Qs becomes {S1, S2} no matter how many link rows
                                                    ' repeat them.
                                                    If Not Qs.Contains(KeysQ(Key2).Code) Then Qs.Add(KeysQ(Key2).Code)
                                                Next
                                            End If
                                        Next
                                    End Using
                                End If
                            End Using

                        End If

                        ' Repeats the outer Articles check that has already passed at this point.
                        If Not .Articles Is Nothing AndAlso Not .Articles.sData Is Nothing Then

                            'Actualitza les unitats de la quantia
                            Cols = .Articles.GetColumns
                            Using Filters As New FiltersDefinition(Cols)
                                Filters.Add("Unit", Row.Item1("Unit"))
                                Keys = .Articles.sData.GetKeys(Filters)
                                If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                    For Key = 0 To UBound(Keys)
                                        Using Article As ArticleDefinition = .Articles.Item(Keys(Key))
                                            .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Articles, Article.Code, Article.GetRow))
                                            ' Assigning the property to itself runs its setter
                                            ' again, so the article's quantity is recalculated
                                            ' with the new rounding. The full row was logged to
                                            ' undo just before.
                                            Article.Quantity_Multiple = Article.Quantity_Multiple
                                        End Using
                                    Next
                                End If
                            End Using

                        End If


                    End If

                    If Not .Quantitative Is Nothing AndAlso .Quantitative.Count > 0 Then
                        Cols = .Quantitative.GetColumns
                        Using Filters As New FiltersDefinition(Cols)
                            Filters.Add("Unit", Row.Item1("Unit"))
                            Keys = .Quantitative.sData.GetKeys(Filters)
                            If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                For Key = 0 To UBound(Keys)
                                    Using Quantity_ As QuantityDefinition = .Quantitative.Item(Keys(Key))
                                        .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Quantitative, Quantity_.Code, Quantity_.GetRow))
                                        ' Self-assignment makes the quantity line recalculate its
                                        ' formula under the new rounding.
                                        Quantity_.Formula = Quantity_.Formula
                                    End Using

                                    '' Actualitza les specificacions per administrar els canvis de les estimacions de les quantitat depenet dels valors que s'han modificat en el pas anterior
                                    If Not .EstimatedSpecifications Is Nothing AndAlso .EstimatedSpecifications.sDataQuantitativeLink.Count > 0 Then
                                        ' Specifications linked to this quantity line move from Qs
                                        ' to Ps, so neither the per-unit pass nor the leftover
                                        ' pass below reformulates them. Continuing the example, if
                                        ' a quantity line in this unit links to S1, then Ps
                                        ' becomes {S1} and Qs becomes {S2}. Ps may hold
                                        ' duplicates, which only affects its Contains checks.
                                        KeysQ2 = .EstimatedSpecifications.sDataQuantitativeLink.Keys2(Keys(Key))
                                        If Not KeysQ2 Is Nothing AndAlso UBound(KeysQ2) >= 0 Then
                                            For Key2 = 0 To UBound(KeysQ2)
                                                If Qs.Contains(KeysQ2(Key2).Code) Then
                                                    Qs.Remove(KeysQ2(Key2).Code)
                                                End If
                                                Ps.Add(KeysQ2(Key2).Code)
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End Using
                    End If

                    If Not .EstimatedSpecifications Is Nothing AndAlso .EstimatedSpecifications.Count > 0 Then
                        Cols = .EstimatedSpecifications.GetColumns
                        Using Filters_3 As New FiltersDefinition(Cols)
                            Filters_3.Add("Unit", Row.Item1("Unit"))
                            Keys = .EstimatedSpecifications.sData.GetKeys(Filters_3)
                            If Not Keys Is Nothing AndAlso UBound(Keys) >= 0 Then
                                For Key3 = 0 To UBound(Keys)
                                    Using EstimatedSpecification As EstimatedSpecificationDefinition = .EstimatedSpecifications.Item(Keys(Key3))
                                        .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, EstimatedSpecification.Code, EstimatedSpecification.GetRow))
                                        ' A specification in this unit is recalculated only if it
                                        ' is not in Ps and its formula is non-empty. Once
                                        ' recalculated, it is dropped from Qs so the leftover pass
                                        ' does not process it twice.
                                        If Not Ps.Contains(EstimatedSpecification.Code) AndAlso EstimatedSpecification.Formula.Length > 0 Then
                                            EstimatedSpecification.Formula = EstimatedSpecification.Formula
                                            ' Continuing the example, if S2 uses this unit and has
                                            ' a formula, it is recalculated here and Qs ends up
                                            ' empty.
                                            If Qs.Contains(Keys(Key3)) Then
                                                Qs.Remove(Keys(Key3))
                                            End If
                                        End If
                                    End Using
                                Next
                            End If
                            'Actualitzar partides que no han estat Actualitzades encara
                            If Qs.Count > 0 Then
                                For Each CodeQ As String In Qs
                                    Using SpecificationFormula As EstimatedSpecificationDefinition = .EstimatedSpecifications.Item(CodeQ)
                                        .Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, SpecificationFormula.Code, SpecificationFormula.GetRow))
                                        SpecificationFormula.Formula = SpecificationFormula.Formula
                                    End Using
                                Next
                            End If

                        End Using
                    End If


                End With

            End If

            Row("Arround") = Value

        End Set
    End Property

#End Region

    ''' <summary>
    ''' Always returns the constant 1, whatever the object's state.
    ''' </summary>
    Public Function GetLevel() As Integer
        Return 1
    End Function

End Class
