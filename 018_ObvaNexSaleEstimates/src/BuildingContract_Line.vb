''' <summary>
''' Represents one building-contract line whose values live in a key/value Row, created in one of
''' three ways: from an existing row under a BuildingContractDefinition, on its own from a
''' SaleEstimates_Class with a code and an optional row to copy, or as a mirror of an
''' EstimatedSpecificationDefinition line. CheckRow runs at the end of every constructor, so each
''' expected key exists before any property reads it. Property setters forward each write first: to
''' the estimate line's parent (under a "BuildingContract_" field name) when the line mirrors an
''' estimate, otherwise to the parent definition, and only then to the local Row. Lines with neither
''' link compute VAT, TTC, reserved amounts and weighting themselves, rounding through the
''' SaleEstimates plugin. Which of mParent and mEstimateLine are set decides IsFolder, GetLevel and
''' every setter's branch.
''' </summary>
<ComClass()>
Public Class BuildingContract_Line
Implements Library.IElementDescription
Implements Library.IElementCode

    ''' <summary>
    ''' Left Nothing only by the standalone constructor; its presence makes GetCodeProperty and
    ''' GetLevel defer to the parent and makes setters forward writes to it.
    ''' </summary>
    Private mParent As BuildingContractDefinition
    ''' <summary>
    ''' Holds every value of the line; here Add1/Add2/Add3/Add4 and Item2/Item3/Item4 are used with
    ''' string, integer, double and boolean values respectively.
    ''' </summary>
    Private Row As Library.Row
    ''' <summary>
    ''' When set, the line mirrors this estimate line: setters push changes to it first and read
    ''' back the totals it recomputes.
    ''' </summary>
    Private mEstimateLine As EstimatedSpecificationDefinition = Nothing
    ''' <summary>
    ''' Supplies the VAT table and the rounding plugin; the parent-based constructors take it from
    ''' Parent.Parent.
    ''' </summary>
    Private mSaleEstimates As SaleEstimates_Class

#Region "Constructeur et init. des attributs"
    ''' <summary>
    ''' Keeps the caller's row object itself rather than a copy, so CheckRow adds any missing
    ''' default keys directly to that row.
    ''' </summary>
    Sub New(ByRef Parent As BuildingContractDefinition, ByRef Row As Library.Row)

        If Parent Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Parent")
        End If
        If Row Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Row")
        End If
        ' A row whose code is empty is rejected before anything is assigned.
        If Len(Row("Code")) = 0 Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Code")
        End If

        Me.mParent = Parent
        Me.mSaleEstimates = Parent.Parent
        Me.Row = Row

        '
        '   Valeurs par défaut
        '
        CheckRow()

    End Sub
    ''' <summary>
    ''' Standalone line: with mParent Nothing, IsFolder is False and the price setters compute
    ''' totals locally instead of forwarding them.
    ''' </summary>
    Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, Optional ByRef CopyFromRow As Library.Row = Nothing)

        If Len(Code) = 0 Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Code")
        End If
        If SaleEstimates Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "SaleEstimates")
        End If

        Me.mSaleEstimates = SaleEstimates
        Me.mParent = Nothing

        Row = New Library.Row
        ' Code is added before the copy and the loop skips the "Code" key, so the given code
        ' always wins over the one in CopyFromRow.
        Row.Add1("Code", Code)
        If Not CopyFromRow Is Nothing Then
            If CopyFromRow.Count > 0 Then
                Dim Keys() As String = CopyFromRow.Keys
                For i As Integer = 0 To Keys.Length - 1
                    If Not Keys(i) = "Code" Then Row.Add(Keys(i), CopyFromRow(Keys(i)))
                Next
            End If
        End If

        CheckRow()

    End Sub
    ''' <summary>
    ''' Builds the row once from the estimate line's BuildingContract_ values; afterwards only the
    ''' Reserved, Price_CodeVAT and Weighting setters read totals back from it.
    ''' </summary>
    Sub New(ByRef Parent As BuildingContractDefinition, ByRef EstimateLine As EstimatedSpecificationDefinition)

        If Parent Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Parent")
        End If
        If EstimateLine Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "EstimateLine")
        End If
        ' CodeEnd is required because it is always the last segment of the built code.
        If EstimateLine.BuildingContract_CodeEnd.Length = 0 Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "BuildingContract_CodeEnd")
        End If

        Me.mParent = Parent
        Me.mSaleEstimates = Parent.Parent
        Me.mEstimateLine = EstimateLine

        Row = New Library.Row

        '
        '   Chargement à partir de la ligne devis équivalente
        '
        If mEstimateLine.BuildingContract_CodeAffected.Length > 0 Then
            ' With CodeAffected "A", CodeEnd "2" and a delimiter of ".", the code becomes "A.2";
            ' without an affected code it is just "2".
            Row.Add1("Code", mEstimateLine.BuildingContract_CodeAffected & Parent.CodeDelimitation & mEstimateLine.BuildingContract_CodeEnd)
        Else
            Row.Add1("Code", mEstimateLine.BuildingContract_CodeEnd)
        End If
        Row.Add1("Title", mEstimateLine.BuildingContract_Title)
        Row.Add1("Description", mEstimateLine.BuildingContract_Description)

        Row.Add4("Hidden", mEstimateLine.BuildingContract_Hidden)

        Row.Add4("HiddenCode", mEstimateLine.BuildingContract_HiddenCode)
        Row.Add4("HiddenPrice", mEstimateLine.BuildingContract_HiddenPrice)
        Row.Add4("HiddenQty", mEstimateLine.BuildingContract_HiddenQty)

        Row.Add3("Price_Total", mEstimateLine.BuildingContract_Price_Total)
        Row.Add2("Price_CodeVAT", mEstimateLine.Price_CodeVAT)
        Row.Add3("Price_TotalVAT", mEstimateLine.BuildingContract_Price_TotalVAT)
        Row.Add3("Price_TotalTTC", mEstimateLine.BuildingContract_Price_TotalTTC)

        Row.Add3("Price_Total_Reserved", mEstimateLine.BuildingContract_Price_Total_Reserved)
        Row.Add3("Price_TotalVAT_Reserved", mEstimateLine.BuildingContract_Price_TotalVAT_Reserved)
        Row.Add3("Price_TotalTTC_Reserved", mEstimateLine.BuildingContract_Price_TotalTTC_Reserved)
        Row.Add4("Reserved", mEstimateLine.BuildingContract_Reserved)

        Row.Add3("Weighting", mEstimateLine.BuildingContract_Weighting)

        '
        '   Valeurs par défaut
        '
        CheckRow()

    End Sub

    ''' <summary>
    ''' Also disposes a row that was handed to the first constructor, since that row is the same
    ''' object the caller passed in.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If Row IsNot Nothing Then
            Row.Dispose()
            Row = Nothing
        End If

        mParent = Nothing
        mEstimateLine = Nothing
        mSaleEstimates = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Only fills keys that are absent and never overwrites existing values; HiddenPrice and
    ''' HiddenQty default to True, the other flags to False, texts to "" and amounts to 0.
    ''' </summary>
    Private Sub CheckRow()

        If Row.ContainsKey("Title") = False Then Row.Add1("Title", "")
        If Row.ContainsKey("Description") = False Then Row.Add1("Description", "")

        If Row.ContainsKey("Hidden") = False Then Row.Add4("Hidden", False)

        If Row.ContainsKey("HiddenCode") = False Then Row.Add4("HiddenCode", False)
        If Row.ContainsKey("HiddenPrice") = False Then Row.Add4("HiddenPrice", True)
        If Row.ContainsKey("HiddenQty") = False Then Row.Add4("HiddenQty", True)

        If Row.ContainsKey("Price_Total") = False Then Row.Add3("Price_Total", 0)
        If Row.ContainsKey("Price_CodeVAT") = False Then Row.Add2("Price_CodeVAT", 0)
        If Row.ContainsKey("Price_TotalVAT") = False Then Row.Add3("Price_TotalVAT", 0)
        If Row.ContainsKey("Price_TotalTTC") = False Then Row.Add3("Price_TotalTTC", 0)

        If Row.ContainsKey("Price_Total_Reserved") = False Then Row.Add3("Price_Total_Reserved", 0)
        If Row.ContainsKey("Price_TotalVAT_Reserved") = False Then Row.Add3("Price_TotalVAT_Reserved", 0)
        If Row.ContainsKey("Price_TotalTTC_Reserved") = False Then Row.Add3("Price_TotalTTC_Reserved", 0)
        If Row.ContainsKey("Reserved") = False Then Row.Add4("Reserved", False)

        If Row.ContainsKey("Weighting") = False Then Row.Add3("Weighting", 0)

    End Sub
#End Region

#Region "Méthodes"
    Public Function ToObject() As Object
        Return Me
    End Function
    ''' <summary>
    ''' Standalone lines have no code property; otherwise the parent resolves it from this line's
    ''' code.
    ''' </summary>
    Function GetCodeProperty() As Library.Code Implements IElementCode.GetCodeProperty
        If mParent Is Nothing Then
            Return Nothing
        Else
            Return mParent.GetCodeProperty(Row("Code"))
        End If
    End Function
    ''' <summary>
    ''' Returns the live row, so writes made through it bypass the forwarding done by the property
    ''' setters.
    ''' </summary>
    Function GetRow() As Library.Row Implements IElementCode.GetRow
        Return Row
    End Function
#End Region

#Region "Propriétés"
#Region "Read-Only"
    Public ReadOnly Property Code() As String Implements IElementCode.Code
        Get
            Return Row("Code")
        End Get
    End Property
    ''' <summary>
    ''' Under a parent, a line that mirrors no estimate line counts as a folder; standalone lines
    ''' never do.
    ''' </summary>
    ReadOnly Property IsFolder() As Boolean Implements IElementCode.IsFolder
        Get
            If mParent Is Nothing Then
                Return False
            Else
                Return Not IsBecomEstimateSpecification
            End If
        End Get
    End Property
    Private ReadOnly Property IElementCode_Parent As Object Implements Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent As BuildingContractDefinition
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property IsBecomEstimateSpecification() As Boolean
        Get
            Return Not mEstimateLine Is Nothing
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Same pattern as the other flag and text setters: forward to the estimate line's parent keyed
    ''' by the estimate line's code, or else to the parent keyed by this code, then store locally
    ''' even when neither link exists.
    ''' </summary>
    Public Property Description() As String Implements IElementDescription.Description
        Get
            Return Row("Description")
        End Get
        Set(ByVal value As String)
            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Parent.Update(mEstimateLine.Code, "BuildingContract_Description", value)
            ElseIf Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "Description", value)
            End If
            Row("Description") = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Parent.Update(mEstimateLine.Code, "BuildingContract_Hidden", value)
            ElseIf Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "Hidden", value)
            End If
            Row("Hidden") = value
        End Set
    End Property
    Public Property HiddenCode() As Boolean
        Get
            Return Row.Item4("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Parent.Update(mEstimateLine.Code, "BuildingContract_HiddenCode", value)
            ElseIf Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "HiddenCode", value)
            End If
            Row("HiddenCode") = value
        End Set
    End Property

    ''' <summary>
    ''' Reference always reads as empty and any assigned value is discarded.
    ''' </summary>
    Private Property Reference As String Implements Library.IElementDescription.Reference
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Title() As String Implements IElementDescription.Title
        Get
            Return Row("Title")
        End Get
        Set(ByVal value As String)
            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Parent.Update(mEstimateLine.Code, "BuildingContract_Title", value)
            ElseIf Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "Title", value)
            End If
            Row("Title") = value
        End Set
    End Property
    Public Property HiddenPrice() As Boolean
        Get
            Return Row.Item4("HiddenPrice")
        End Get
        Set(ByVal value As Boolean)
            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Parent.Update(mEstimateLine.Code, "BuildingContract_HiddenPrice", value)
            ElseIf Not Parent Is Nothing Then
                Parent.Update(Row("Code"), "HiddenPrice", value)
            End If

            Row("HiddenPrice") = value
        End Set
    End Property
    Public Property HiddenQty() As Boolean
        Get
            Return Row.Item4("HiddenQty")
        End Get
        Set(ByVal value As Boolean)

            ' A line under a parent that mirrors no estimate line always stores False here, and
            ' the parent is not updated.
            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Parent.Update(mEstimateLine.Code, "BuildingContract_HiddenQty", value)
            ElseIf Not Parent Is Nothing Then
                value = False
            End If

            Row("HiddenQty") = value
        End Set
    End Property
    ''' <summary>
    ''' Reserving moves the amounts between the normal and the reserved totals; the mirrored case
    ''' lets the estimate line do this and copies all six totals back.
    ''' </summary>
    Public Property Reserved() As Boolean
        Get
            Return Row.Item4("Reserved")
        End Get
        Set(ByVal value As Boolean)

            If Not mEstimateLine Is Nothing Then
                mEstimateLine.BuildingContract_Reserved = value
                ' Reads the flag back so the row stores whatever the estimate line actually kept.
                value = mEstimateLine.BuildingContract_Reserved

                Row("Price_Total") = mEstimateLine.BuildingContract_Price_Total
                Row("Price_TotalVAT") = mEstimateLine.BuildingContract_Price_TotalVAT
                Row("Price_TotalTTC") = mEstimateLine.BuildingContract_Price_TotalTTC

                Row("Price_Total_Reserved") = mEstimateLine.BuildingContract_Price_Total_Reserved
                Row("Price_TotalVAT_Reserved") = mEstimateLine.BuildingContract_Price_TotalVAT_Reserved
                Row("Price_TotalTTC_Reserved") = mEstimateLine.BuildingContract_Price_TotalTTC_Reserved

            ElseIf Not Parent Is Nothing Then
                value = False

            ElseIf Row("Reserved") <> value Then

                ' Example: Price_Total 100, VAT 20, TTC 120; reserving gives reserved 100/20/120
                ' and normal 0/0/0, and unreserving restores them. Assigning the current value
                ' skips both swaps.
                If value = True Then
                    Row("Price_Total_Reserved") = Row("Price_Total")
                    Row("Price_TotalVAT_Reserved") = Row("Price_TotalVAT")
                    Row("Price_TotalTTC_Reserved") = Row("Price_TotalTTC")
                    Row("Price_Total") = 0.0
                    Row("Price_TotalVAT") = 0.0
                    Row("Price_TotalTTC") = 0.0
                Else
                    Row("Price_Total") = Row("Price_Total_Reserved")
                    Row("Price_TotalVAT") = Row("Price_TotalVAT_Reserved")
                    Row("Price_TotalTTC") = Row("Price_TotalTTC_Reserved")
                    Row("Price_Total_Reserved") = 0.0
                    Row("Price_TotalVAT_Reserved") = 0.0
                    Row("Price_TotalTTC_Reserved") = 0.0
                End If

            End If

            Row("Reserved") = value
        End Set
    End Property

    ReadOnly Property Price_Total() As Double
        Get
            Return Row.Item3("Price_Total")
        End Get
    End Property
    ''' <summary>
    ''' For a standalone line, changing the VAT code recomputes TTC and VAT from the pre-tax total,
    ''' only for the reserved trio when Reserved is True and only for the normal trio otherwise.
    ''' </summary>
    Public Property Price_CodeVAT() As Integer
        Get
            Return Row.Item2("Price_CodeVAT")
        End Get
        Set(ByVal value As Integer)

            If Not mEstimateLine Is Nothing Then
                mEstimateLine.Price_CodeVAT = value
                value = mEstimateLine.Price_CodeVAT

                Row("Price_TotalVAT") = mEstimateLine.BuildingContract_Price_TotalVAT
                Row("Price_TotalTTC") = mEstimateLine.BuildingContract_Price_TotalTTC

                Row("Price_TotalVAT_Reserved") = mEstimateLine.BuildingContract_Price_TotalVAT_Reserved
                Row("Price_TotalTTC_Reserved") = mEstimateLine.BuildingContract_Price_TotalTTC_Reserved
            ElseIf Not Parent Is Nothing Then
                value = 0
            Else

                Dim Rate As Double = 0
                ' A failed rate lookup leaves Rate at 0, so TTC then equals the pre-tax total and
                ' VAT becomes 0.
                Try
                    Rate = GetRate(value)
                Catch ex As Exception
                End Try

                If Reserved = True Then
                    Row("Price_TotalTTC_Reserved") = GetPrice_Rounded(Row.Item3("Price_Total_Reserved") * (1 + Rate / 100))
                    Row("Price_TotalVAT_Reserved") = Row.Item3("Price_TotalTTC_Reserved") - Row.Item3("Price_Total_Reserved")
                Else
                    ' Example: Price_Total 100 with a rate of 20 gives TTC = rounded 120 and VAT =
                    ' 120 − 100 = 20; VAT is taken as a difference so TTC − HT stays exact after
                    ' rounding.
                    Row("Price_TotalTTC") = GetPrice_Rounded(Row.Item3("Price_Total") * (1 + Rate / 100))
                    Row("Price_TotalVAT") = Row.Item3("Price_TotalTTC") - Row.Item3("Price_Total")
                End If

            End If

            Row("Price_CodeVAT") = value
        End Set
    End Property
    Function GetRate() As Double
        Return GetRate(Price_CodeVAT)
    End Function
    ''' <summary>
    ''' Returns 0 when the SaleEstimates has no VAT table; otherwise the table's own lookup decides,
    ''' and it may throw.
    ''' </summary>
    Function GetRate(ByVal CodeVAT As Integer) As Double
        If mSaleEstimates.VATs IsNot Nothing Then
            Return mSaleEstimates.VATs.GetRate(CodeVAT)
        Else
            Return 0
        End If
    End Function

    ReadOnly Property Price_TotalVAT() As Double
        Get
            Return Row.Item3("Price_TotalVAT")
        End Get
    End Property
    ReadOnly Property Price_TotalTTC() As Double
        Get
            Return Row.Item3("Price_TotalTTC")
        End Get
    End Property

    Public Property Weighting() As Double
        Get
            Return Row.Item3("Weighting")
        End Get
        Set(ByVal value As Double)

            ' Folders keep their weighting unchanged; this check runs before any branch, so a
            ' folder's row is never modified here.
            If IsFolder = True Then Exit Property

            If Not mEstimateLine Is Nothing Then
                mEstimateLine.BuildingContract_Weighting = value
                value = mEstimateLine.BuildingContract_Weighting

                Row("Price_Total_Reserved") = mEstimateLine.BuildingContract_Price_Total_Reserved
                Row("Price_TotalVAT_Reserved") = mEstimateLine.BuildingContract_Price_TotalVAT_Reserved
                Row("Price_TotalTTC_Reserved") = mEstimateLine.BuildingContract_Price_TotalTTC_Reserved
            ElseIf Not Parent Is Nothing Then
                value = 0
            Else
                ' The new weighting is rounded with the rate rule before use, and that rounded
                ' value is what gets stored.
                value = GetRate_Rounded(value)

                If Reserved = True Then
                    ' Reads the old weighting from the row to undo it, so the row must not be
                    ' updated before this point. Example: reserved HT 110 with weighting 10 gives
                    ' origin 100; a new weighting of 20 then gives 120.
                    Dim Price_Total_Reserved_Origin As Double = GetPrice_Rounded(Row.Item3("Price_Total_Reserved") / (1 + Row.Item3("Weighting") / 100))
                    Dim Price_TotalTTC_Reserved_Origin As Double = GetPrice_Rounded(Row.Item3("Price_TotalTTC_Reserved") / (1 + Row.Item3("Weighting") / 100))

                    Dim mPrice_Total_Reserved As Double = GetPrice_Rounded(Price_Total_Reserved_Origin * (1 + value / 100))
                    Dim mPrice_TotalTTC_Reserved As Double = GetPrice_Rounded(Price_TotalTTC_Reserved_Origin * (1 + value / 100))

                    Row("Price_Total_Reserved") = mPrice_Total_Reserved
                    ' Reserved VAT is again derived as TTC minus HT from the two rounded figures;
                    ' when the line is not reserved, only the weighting itself changes.
                    Row("Price_TotalVAT_Reserved") = mPrice_TotalTTC_Reserved - mPrice_Total_Reserved
                    Row("Price_TotalTTC_Reserved") = mPrice_TotalTTC_Reserved
                End If

            End If

            Row("Weighting") = value

        End Set
    End Property

    ReadOnly Property Price_Total_Reserved() As Double
        Get
            Return Row.Item3("Price_Total_Reserved")
        End Get
    End Property
    ReadOnly Property Price_TotalVAT_Reserved() As Double
        Get
            Return Row.Item3("Price_TotalVAT_Reserved")
        End Get
    End Property
    ReadOnly Property Price_TotalTTC_Reserved() As Double
        Get
            Return Row.Item3("Price_TotalTTC_Reserved")
        End Get
    End Property

#End Region

#Region "Propriétés Mutualisées"
    ''' <summary>
    ''' Standalone lines return -1; otherwise the level is derived from the code and the parent's
    ''' delimiter.
    ''' </summary>
    Function GetLevel() As Integer Implements IElementCode.GetLevel
        If mParent Is Nothing Then
            Return -1
        Else
            Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
        End If
    End Function
#End Region

#Region "Fonctions privées"
    ''' <summary>
    ''' Rates and prices are rounded by separate rules taken from the SaleEstimates plugin, so every
    ''' locally computed amount follows the plugin's settings.
    ''' </summary>
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)
    End Function
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundPrice.GetRounded(Value)
    End Function

#End Region

End Class
