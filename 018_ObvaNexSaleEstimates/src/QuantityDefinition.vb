' Wraps one quantity row and keeps it in step with its owning quantitative table when there is a
' parent; without a parent it works only on its own row. The first constructor takes the parent
' and its row; the second builds a new parent-less row from a code plus copied columns. Every
' setter follows one rule: if a parent exists, write the parent's table first, then write the
' local row. The Formula setter evaluates the formula into Quantity and Formula2 when Calculate is
' on. For a quantity with a parent, it also pushes the new quantity into every quantitative link
' that uses this code and resets Quantity_Location on the affected estimated specifications,
' recording undo rows. The Calculate and Unit setters re-run Formula so the stored quantity
' follows the new setting.
Option Strict Off
Option Explicit On

Imports ObvaNex.Library
Imports ObvaNex.Library.Formula
Imports ObvaNex.Library.Xml
Imports ObvaNex.Library.Translation
Imports ObvaNex.Materials

<ComClass()>
Public Class QuantityDefinition
    Implements IElementCode

    ''' <summary>
    ''' Nothing for an instance built by the second constructor; many members branch on this
    ''' (Parent.Update is skipped, the Quantity setter only writes when it is Nothing, GetLevel
    ''' returns -1).
    ''' </summary>
    Private mParent As QuantitativeDefinition
    ''' <summary>
    ''' Source of the quantity rounding rules, the estimated specifications and the undo list; the
    ''' first constructor takes it from Parent.Parent.
    ''' </summary>
    Private mSaleEstimates As SaleEstimates_Class
    '''<summary>
    ''' Contains row of Quantity
    '''</summary> 
    Private Row As Row

    ''' <summary>
    ''' Field initializers run before the constructor body, so this value is ready when CheckRow
    ''' fills a missing Unit column.
    ''' </summary>
    Private default_Unit As String = GeneralsMat.Translator.GetDefaultUnit()

#Region "Constructor/Distructor"

    'Constructeur
    Public Sub New(ByRef Parent As QuantitativeDefinition, ByRef Row As Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.MessageConstructorArgumentCanNotBe0, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Message.MessageConstructorArgumentCanNotBe0, "Row")
        ' A row without a code is refused because the code is the key passed to every
        ' Parent.Update call.
        If Len(Row.Value("Code")) = 0 Then Throw New ExceptionTranslated(Message.MessageConstructorArgumentCanNotBe0, "Code")
        Me.mParent = Parent
        Me.mSaleEstimates = Parent.Parent
        Me.Row = Row
        'Check Row parameters
        CheckRow()
    End Sub

    'Constructeur
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByRef CopyFromRow As Row)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Message.MessageConstructorArgumentCanNotBe0, "Code")
        If SaleEstimates Is Nothing Then Throw New ExceptionTranslated(Message.MessageConstructorArgumentCanNotBe0, "SaleEstimates")
        Me.mSaleEstimates = SaleEstimates
        Me.mParent = Nothing
        ' The new row gets the given code first, then every other column of CopyFromRow;
        ' CopyFromRow may be Nothing or empty, leaving only Code plus the defaults from CheckRow.
        Me.Row = New Row

        'Add the Code
        Me.Row.Add("Code", Code)

        'Add other columns
        If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
            For Each Key In CopyFromRow.Keys
                ' Code is skipped because it was already added from the Code argument, so the
                ' copied row cannot override it.
                If Key <> "Code" Then Me.Row.Add(Key, CopyFromRow.Value(Key))
            Next
        End If
        'Check Row parameters
        CheckRow()
    End Sub

    ''' <summary>
    ''' Releases the row and the parent link; mSaleEstimates is left set.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Row Is Nothing = False Then
            Row.Dispose()
            Row = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds a default only for a missing column and keeps existing values, so the getters can read
    ''' every column. For example, a row holding only Code and Formula "2*3" keeps that formula and
    ''' gains Quantity 0.0 and Unit default_Unit.
    ''' </summary>
    Private Sub CheckRow()
        If Row.ContainsKey("NumLine") = False Then Row.Add("NumLine", 0)
        If Row.ContainsKey("Reference") = False Then Row.Add("Reference", "")
        If Row.ContainsKey("Hidden") = False Then Row.Add("Hidden", False)
        If Row.ContainsKey("HiddenCode") = False Then Row.Add("HiddenCode", False)
        If Row.ContainsKey("Type") = False Then Row.Add("Type", 0)
        If Row.ContainsKey("Formula") = False Then Row.Add("Formula", "")
        If Row.ContainsKey("Formula2") = False Then Row.Add("Formula2", "")
        If Row.ContainsKey("Quantity") = False Then Row.Add("Quantity", 0.0#)
        If Row.ContainsKey("Unit") = False Then Row.Add("Unit", default_Unit)
        If Row.ContainsKey("Calculate") = False Then Row.Add("Calculate", False)
    End Sub
#End Region 'Constructor/Distructor

#Region "IElementCode"
    Public Function ToObject() As Object
        Return Me
    End Function

    Private ReadOnly Property IElementCode_Parent As Object Implements IElementCode.Parent
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property Parent As QuantitativeDefinition
        Get
            Return Me.mParent
        End Get
    End Property

    Public Function GetCodeProperty() As Code Implements IElementCode.GetCodeProperty
        ' A quantity without a parent has no code properties and returns Nothing.
        If Me.mParent Is Nothing Then Return Nothing
        Return Me.mParent.GetCodeProperty(CStr(Me.Row.Value("Code")))
    End Function

    Public Function GetRow() As Row Implements IElementCode.GetRow
        Return Row
    End Function

    Public ReadOnly Property IsFolder As Boolean Implements IElementCode.IsFolder
        Get
            ' Without a parent this is never a folder; otherwise Generals.IsFolder decides from
            ' the parent's keys and code delimiter.
            Return If(Parent Is Nothing, False, Generals.IsFolder(Parent.Keys, Row.Value("Code"), Parent.CodeDelimitation))
        End Get
    End Property
#End Region 'IElementCode

#Region "Read-write properties"
    Public ReadOnly Property Code() As String Implements IElementCode.Code
        Get
            Return CStr(Row.Value("Code"))
        End Get
    End Property
    Public ReadOnly Property Numline() As Integer
        Get
            Return Row.ValueInt("Numline")
        End Get
    End Property

    Public Property Reference() As String
        Get
            Return CStr(Row.Value("Reference"))
        End Get
        Set(ByVal value As String)
            ' Setter pattern used by the properties below: the parent table is updated first under
            ' this code, then the local row, so both stay in step.
            If Parent Is Nothing = False Then Parent.Update(CStr(Row.Value("Code")), "Reference", value)
            Row.Value("Reference") = value
        End Set
    End Property
    Public Property Hidden() As Boolean
        Get
            Return Row.ValueBoo("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If Parent Is Nothing = False Then Parent.Update(CStr(Row.Value("Code")), "Hidden", value)
            Row.Value("Hidden") = value
        End Set
    End Property
    Public Property HiddenCode() As Boolean
        Get
            Return Row.ValueBoo("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If Parent Is Nothing = False Then Parent.Update(CStr(Row.Value("Code")), "HiddenCode", value)
            Row.Value("HiddenCode") = value
        End Set
    End Property
    Public Property Type() As QuantityType
        Get
            ' The type is stored as an integer column and cast to the enum on read.
            Return DirectCast(Row.ValueInt("Type"), QuantityType)
        End Get
        Set(ByVal value As QuantityType)
            If Parent Is Nothing = False Then Parent.Update(CStr(Row.Value("Code")), "Type", value)
            Row.Value("Type") = value
        End Set
    End Property
    Public Property Formula() As String
        Get
            Return CStr(Row.Value("Formula"))
        End Get
        Set(ByVal value As String)
            Dim oFormula As FormulaBox
            Dim oKeys As KeyDefinition3()
            Dim Total As Double
            Dim LQty As Double
            Dim oCodes As Collections.Generic.List(Of String)
            Dim oRow As Row
            Dim oUndo As UndoRow
            ' Without a parent only the local row changes. With Calculate on, FormulaBox evaluates
            ' the text in the current unit, giving Quantity and Formula2 (the text without
            ' variables). With it off, Formula2 is the raw text and Quantity is left unchanged.
            If Me.Parent Is Nothing Then
                If Calculate Then
                    oFormula = New FormulaBox
                    oFormula.Initialize(mSaleEstimates.Plugin.ArroundQuantity)
                    oFormula.Text = value
                    oFormula.Unit = Me.Unit
                    Row.Value("Quantity") = oFormula.Value
                    Row.Value("Formula2") = oFormula.TextWithoutVariable
                Else
                    Row.Value("Formula2") = value
                End If
                Row.Value("Formula") = value
            Else
                ' With a parent, the changes are collected with the parent's columns, sent in a
                ' single Parent.Update, and then copied onto the local row. FormulaBox receives
                ' the parent's data and this code for evaluation.
                Using oValues As ValuesDefinition = Me.CreateValuesDefinition()
                    If Calculate Then
                        oFormula = New FormulaBox
                        oFormula.Initialize(Me.Parent.sData, CStr(Row.Value("Code")), mSaleEstimates.Plugin.ArroundQuantity)
                        oFormula.Text = value
                        oFormula.Unit = Me.Unit
                        oValues.Add("Quantity", oFormula.Value)
                        oValues.Add("Formula2", oFormula.TextWithoutVariable)
                    Else
                        oValues.Add("Formula2", value)
                    End If
                    oValues.Add("Formula", value)
                    Parent.Update(CStr(Row.Value("Code")), oValues)
                    Row.Value("Formula") = value
                    ' Formula2 is always added above, but Quantity only when Calculate is on, so
                    ' the IndexOf checks copy just what was sent.
                    If oValues.IndexOf("Formula2") >= 0 Then Row.Value("Formula2") = oValues(oValues.IndexOf("Formula2")).Value
                    If oValues.IndexOf("Quantity") >= 0 Then Row.Value("Quantity") = oValues(oValues.IndexOf("Quantity")).Value
                End Using

                '1- Recherche du code quantité dans les prestations
                '2- Recalcul des prestations concernées
                '3- Reset de la valeur de localisation à 0

                Using oDataFilters As FiltersDefinition = New FiltersDefinition(mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Columns)
                    ' Selects every quantitative link row whose CodeQuantity is this quantity's
                    ' code.
                    oDataFilters.Add("CodeQuantity", Row.Value("Code"))
                    oKeys = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.GetKeys(oDataFilters)
                    If oKeys IsNot Nothing AndAlso oKeys.Length > 0 Then
                        oCodes = New Collections.Generic.List(Of String)
                        ' Read after the local row was updated, so the links get the new quantity
                        ' when Calculate is on and the unchanged one when it is off.
                        LQty = Row.ValueDbl("Quantity")
                        For LignSE = 0 To oKeys.Length - 1
                            ' Despite its name, Total holds the link's Coefficient. For example,
                            ' quantity 12.5 with coefficient 2 gives Quantity_Total = rounded 25
                            ' in this quantity's unit.
                            Total = CDbl(mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Rows(oKeys(LignSE).Code, oKeys(LignSE).Code2, oKeys(LignSE).Code3, "Coefficient"))
                            Using oValues As ValuesDefinition = New ValuesDefinition(mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Columns)
                                oValues.Add("Quantity", LQty)
                                oValues.Add("Quantity_Total", GetQuantity_Rounded(LQty * Total))
                                ' Each link change is registered in the undo list before it is
                                ' applied to the link table.
                                oUndo = New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.DataQuantitativeLink, oKeys(LignSE).Code, oKeys(LignSE).Code2, oKeys(LignSE).Code3, oValues.ToRow)
                                mSaleEstimates.Undo.AddRow(oUndo)
                                mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Update(oKeys(LignSE).Code, oKeys(LignSE).Code2, oKeys(LignSE).Code3, oValues)
                            End Using
                            ' Collects each linked estimated-specification code once, even when it
                            ' appears in several links.
                            If oCodes.Contains(oKeys(LignSE).Code) = False Then oCodes.Add(oKeys(LignSE).Code)
                        Next

                        'Reset de la quantité
                        If oCodes.Count > 0 Then
                            For LignCode = 0 To oCodes.Count - 1
                                ' For each affected specification, its current row is recorded for
                                ' undo before Quantity_Location is reset to 0.
                                Using oRe As EstimatedSpecificationDefinition = mSaleEstimates.EstimatedSpecifications(oCodes(LignCode))
                                    oRow = oRe.GetRow
                                    oUndo = New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, oRe.Code, oRow)
                                    mSaleEstimates.Undo.AddRow(oUndo)
                                    oRe.Quantity_Location = 0.0#
                                End Using
                            Next
                        End If
                    End If
                End Using
            End If
        End Set
    End Property
    Public ReadOnly Property Formula2() As String
        Get
            Return CStr(Row.Value("Formula2"))
        End Get
    End Property
    Public Property Calculate() As Boolean
        Get
            Return Row.ValueBoo("Calculate")
        End Get
        Set(ByVal value As Boolean)
            ' Re-assigning Formula recomputes Quantity and Formula2 under the new flag. With a
            ' parent, this also pushes the quantity into the links again.
            If Me.Parent Is Nothing = False Then Me.Parent.Update(CStr(Row.Value("Code")), "Calculate", value)
            Row.Value("Calculate") = value
            Me.Formula = CStr(Row.Value("Formula"))
        End Set
    End Property
    Public Property Quantity() As Double
        Get
            Return Row.ValueDbl("Quantity")
        End Get
        Set(ByVal value As Double)
            ' With a parent, direct assignment is ignored and the quantity only comes from the
            ' formula; without a parent, the value is rounded for the current unit before it is
            ' stored.
            If Parent Is Nothing = False Then Exit Property
            value = GetQuantity_Rounded(value)
            Row.Value("Quantity") = value
        End Set
    End Property
    Public Property Unit() As String
        Get
            Return CStr(Row.Value("Unit"))
        End Get
        Set(ByVal value As String)
            If Parent Is Nothing = False Then Parent.Update(CStr(Row.Value("Code")), "Unit", value)
            Row.Value("Unit") = value
            ' The formula is re-applied because both evaluation and rounding depend on the unit.
            Me.Formula = CStr(Row.Value("Formula"))
        End Set
    End Property
#End Region 'Read-write properties

#Region "Public Functions/Procedures"
    Public Function GetLevel() As Integer Implements IElementCode.GetLevel
        ' -1 marks a quantity with no parent, which therefore has no level in a code tree.
        If Parent Is Nothing Then Return -1
        Return Generals.GetLevelCode(Code, Parent.CodeDelimitation)
    End Function
#End Region 'Public Functions/Procedures

#Region "Internal Functions/Procedures"
    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        ' Rounds by the row's current Unit, so a unit change must be stored before rounding.
        Return mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, Row.Value("Unit"))
    End Function

    Private Function CreateValuesDefinition() As ValuesDefinition
        ' In the shown code only the branch with a parent calls this; without a parent a
        ' ValuesDefinition with no columns is returned.
        If Parent Is Nothing Then Return New ValuesDefinition
        Return New ValuesDefinition(Parent.sData.Columns)
    End Function
#End Region 'Internal Functions/Procedures
End Class
