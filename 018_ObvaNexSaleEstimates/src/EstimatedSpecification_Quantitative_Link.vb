' Wraps one quantitative row of an estimated specification. The row is keyed by specification code
' plus a quantity code and a location code, at least one of which must be set, and holds Quantity,
' Coefficient and Quantity_Total, where Quantity_Total is Quantity times Coefficient. A link built
' from SaleEstimates alone has no parent, and its setters change only the local row. A link with a
' parent rounds values and takes Quantity from the quantitative catalog when a quantity code is
' set. It then writes through the parent collection, records an undo entry for the specification
' row and resets that specification's Quantity_Location. Every constructor ends with CheckRow,
' which fills missing numeric columns with 0.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> Public Class EstimatedSpecification_Quantitative_Link
	Implements IDisposable

	''' <summary>
	''' The defaults give a new row Quantity 0, Coefficient 0 and Quantity_Total 0 × 0 = 0.
	''' </summary>
	Private Const default_Quantity As Double = 0
	Private Const default_Coefficient As Double = 0
	''' <summary>
	''' In the parent-row constructor this is the object passed in, not a copy, so the setters
	''' change that row in place.
	''' </summary>
	Private Row As Row
	Private mParent As EstimatedSpecification_Quantitative_Links
	''' <summary>
	''' Set once in each constructor, either passed in or reached through the parent chain. It
	''' supplies the rounding plugins, the quantitative catalog and the undo list.
	''' </summary>
	Friend ReadOnly mSaleEstimates As SaleEstimates_Class

	''' <summary>
	''' Validates the key columns inside the row instead of taking them as arguments, so a row with
	''' neither a quantity code nor a location code is rejected.
	''' </summary>
	Public Sub New(ByRef Parent As EstimatedSpecification_Quantitative_Links, ByRef Row As Row)
		If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Parent")
		If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Row")
		If Len(Row.Item("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Code")
		If Len(Row.Item("CodeQuantity")) = 0 AndAlso Len(Row.Item("CodeLocation")) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "CodeQuantity/CodeLocation")

		mParent = Parent
		mSaleEstimates = mParent.Parent.Parent.Parent
		Me.Row = Row
		CheckRow()
	End Sub
	''' <summary>
	''' The only constructor without a parent: the link stays detached, so its setters skip rounding
	''' of Quantity_Total, storage and undo.
	''' </summary>
	Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByVal CodeQuantity As String, ByVal CodeLocation As String)
		If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Code")
		If Len(CodeQuantity) = 0 AndAlso Len(CodeLocation) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "CodeQuantity/CodeLocation")
		If SaleEstimates Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "SaleEstimates")

		mSaleEstimates = SaleEstimates
		mParent = Nothing
		Row = New Row
		Row.Add1("Code", Code)
		Row.Add1("CodeQuantity", CodeQuantity)
		Row.Add1("CodeLocation", CodeLocation)
		CheckRow()
	End Sub
	''' <summary>
	''' Key columns come from the arguments. Any Code, CodeQuantity or CodeLocation entries in
	''' InitialValues are skipped so they cannot override them, and every other value is copied
	''' before CheckRow adds missing defaults.
	''' </summary>
	Public Sub New(ByRef Parent As EstimatedSpecification_Quantitative_Links, ByVal Code As String, ByVal CodeQuantity As String, ByVal CodeLocation As String, ByRef InitialValues As ValuesDefinition)
		If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Parent")
		If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Code")
		If Len(CodeQuantity) = 0 AndAlso Len(CodeLocation) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "CodeQuantity/CodeLocation")

		mParent = Parent
		mSaleEstimates = Parent.Parent.Parent.Parent
		Row = New Row
		Row.Add1("Code", Code)
		Row.Add1("CodeQuantity", CodeQuantity)
		Row.Add1("CodeLocation", CodeLocation)
		If Not InitialValues Is Nothing Then
			Dim Key() As String = InitialValues.Keys
			For I As Integer = 0 To InitialValues.Count - 1
				If Not Key(I) = "Code" And Not Key(I) = "CodeQuantity" And Not Key(I) = "CodeLocation" Then Row.Add(Key(I), InitialValues(InitialValues.IndexOf(Key(I))).Value)
			Next
		End If
		CheckRow()
	End Sub
	''' <summary>
	''' Same as the ValuesDefinition overload, except that the extra values are read from another
	''' row by key.
	''' </summary>
	Public Sub New(ByRef Parent As EstimatedSpecification_Quantitative_Links, ByVal Code As String, ByVal CodeQuantity As String, ByVal CodeLocation As String, ByRef InitialValues As Row)
		If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Parent")
		If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "Code")
		If Len(CodeQuantity) = 0 AndAlso Len(CodeLocation) = 0 Then Throw New ExceptionTranslated(Translation.Message.Argument_Nothing, "CodeQuantity/CodeLocation")

		mParent = Parent
		mSaleEstimates = Parent.Parent.Parent.Parent
		Row = New Row
		Row.Add1("Code", Code)
		Row.Add1("CodeQuantity", CodeQuantity)
		Row.Add1("CodeLocation", CodeLocation)
		If Not InitialValues Is Nothing Then
			Dim Key() As String = InitialValues.Keys
			For I As Integer = 0 To InitialValues.Count - 1
				If Not Key(I) = "Code" And Not Key(I) = "CodeQuantity" And Not Key(I) = "CodeLocation" Then Row.Add(Key(I), InitialValues.Item(Key(I)))
			Next
		End If
		CheckRow()
	End Sub

	''' <summary>
	''' Also disposes the held row, which is the same object that GetRow returned.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If Not Row Is Nothing Then
			Row.Dispose()
			Row = Nothing
		End If
		mParent = Nothing
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Only adds columns that are missing and keeps existing values, so a loaded Quantity_Total is
	''' not recomputed here.
	''' </summary>
	Private Sub CheckRow()
		If Not Row.ContainsKey("Quantity") Then Row.Add3("Quantity", default_Quantity)
		If Not Row.ContainsKey("Coefficient") Then Row.Add3("Coefficient", default_Coefficient)
		If Not Row.ContainsKey("Quantity_Total") Then Row.Add3("Quantity_Total", default_Quantity * default_Coefficient)
	End Sub

	Public ReadOnly Property Parent() As EstimatedSpecification_Quantitative_Links
		Get
			Return mParent
		End Get
	End Property

	''' <summary>
	''' Returns the held row object itself, so edits made through it skip the setters' rounding,
	''' storage and undo.
	''' </summary>
	Public Function GetRow() As Row
		Return Row
	End Function

	Public ReadOnly Property Code() As String
		Get
			Return Row.Item("Code")
		End Get
	End Property
	Public ReadOnly Property CodeQuantity() As String
		Get
			Return Row.Item("CodeQuantity")
		End Get
	End Property
	Public ReadOnly Property CodeLocation() As String
		Get
			Return Row.Item("CodeLocation")
		End Get
	End Property

	Public Property Quantity() As Double
		Get
			Return Row.Item3("Quantity")
		End Get
		Set(ByVal Value As Double)
			Using values As ValuesDefinition = CreateValuesDefinition()
				If mParent Is Nothing Then
					values.Add("Quantity", Value)
					values.Add("Quantity_Total", Value * Coefficient)
				Else
					' With a quantity code, the argument is replaced by the catalog's Quantity for
					' that code, so the stored value follows the catalog rather than the caller.
					If Len(Row.Item("CodeQuantity")) > 0 Then
                           Value = mSaleEstimates.Quantitative.GetDoubleValue(Row.Item("CodeQuantity"), "Quantity")
                       End If
                       ' Rounding uses the unit chosen by GetQuantity_Rounded, and Quantity_Total
                       ' is rounded again after the multiplication; example: Quantity 2.5 and
                       ' Coefficient 4 give 10 before rounding.
                       Value = GetQuantity_Rounded(Value)
                       values.Add("Quantity", Value)
                       values.Add("Quantity_Total", GetQuantity_Rounded(Value * Coefficient))
					' The parent stores the change first; if that throws, the local row, the undo
					' entry and Quantity_Location stay unchanged.
					mParent.Update(Row.Item("CodeQuantity"), Row.Item("CodeLocation"), values)
				End If
				Row.Item("Quantity") = values(values.IndexOf("Quantity")).Value
				Row.Item("Quantity_Total") = values(values.IndexOf("Quantity_Total")).Value
				If Not mParent Is Nothing Then
					' The undo entry records the specification's row, not this link's row.
					mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Modified, TableOfSaleEstimates.Name.EstimatedSpecification, mParent.Parent.Code, mParent.Parent.GetRow))
					mParent.Parent.Quantity_Location = 0
				End If
			End Using
		End Set
	End Property

	Public Property Coefficient() As Double
		Get
			Return Row.Item3("Coefficient")
		End Get
		Set(ByVal Value As Double)
			' The coefficient is rounded in both modes because rate rounding needs only
			' mSaleEstimates. Quantity_Total is rounded only with a parent, whose unit the
			' quantity rounding needs.
			Value = GetRate_Rounded(Value)
			Using values As ValuesDefinition = CreateValuesDefinition()
				If mParent Is Nothing Then
					values.Add("Coefficient", Value)
					' Uses the current stored Quantity; example: Quantity 3 with a new Coefficient
					' 1.5 gives Quantity_Total 4.5.
					values.Add("Quantity_Total", Quantity * Value)
				Else
					values.Add("Coefficient", Value)
                       values.Add("Quantity_Total", GetQuantity_Rounded(Quantity * Value))
                       mParent.Update(Row.Item("CodeQuantity"), Row.Item("CodeLocation"), values)
				End If
				Row.Item("Coefficient") = values(values.IndexOf("Coefficient")).Value
				Row.Item("Quantity_Total") = values(values.IndexOf("Quantity_Total")).Value
				If Not mParent Is Nothing Then
                       mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Modified, TableOfSaleEstimates.Name.EstimatedSpecification, mParent.Parent.Code, mParent.Parent.GetRow))
                       mParent.Parent.Quantity_Location = 0
                   End If
			End Using
		End Set
	End Property

	Public ReadOnly Property Quantity_Total() As Double
		Get
			Return Row.Item3("Quantity_Total")
		End Get
	End Property

       Private Function GetRate_Rounded(ByVal Value As Double) As Double
           Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)
       End Function
       ''' <summary>
       ''' The unit is looked up in order: the catalog's Unit for the quantity code, then the
       ''' specification's Unit, then the translator's default unit. With no quantity code, the
       ''' specification's Unit is used directly. It reads mParent.Parent, so it is called only on
       ''' links that have a parent.
       ''' </summary>
       Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
           If Len(Row.Item("CodeQuantity")) = 0 Then Return mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, mParent.Parent.Unit)

           Dim unit As String = ""
           unit = mSaleEstimates.Quantitative.GetStringValue(Row.Item("CodeQuantity"), "Unit")
           If unit.Length = 0 Then unit = mParent.Parent.Unit
           If unit.Length = 0 Then unit = GeneralsMat.Translator.GetDefaultUnit
           Return mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, unit)

       End Function
       ''' <summary>
       ''' With a parent, the values are bound to the parent table's columns; a detached link gets
       ''' an unbound definition.
       ''' </summary>
       Private Function CreateValuesDefinition() As ValuesDefinition
           If mParent Is Nothing Then Return New ValuesDefinition
           Return New ValuesDefinition(mParent.sData.Columns)
       End Function

   End Class
