' Holds one VAT entry as a Row with a numeric Code and a Rate, either attached to a VATsDefinition
' collection or standalone for a SaleEstimates_Class. Both constructors validate their input,
' store the row and call CheckRow so that Rate is present. Setting Rate rounds the value through
' the estimates' plugin. When the entry is attached, the setter also writes the value to the
' parent and row, then revisits each estimated specification priced with this code, logging each
' one to undo first. Standalone entries have no parent, so GetCodeProperty returns Nothing,
' IsFolder is False and rate changes touch only the row.
Option Explicit On
Imports ObvaNex.Library.Translation

<ComClass()>
Public Class VATDefinition
	Implements Library.IElementCode

	Dim mParent As VATsDefinition
	Dim mSaleEstimates As SaleEstimates_Class = Nothing
	Dim Row As ObvaNex.Library.Row


	''' <summary>
	''' Attached form: Code must be present and numeric, and the owning estimates come from the
	''' parent so that rounding works later.
	''' </summary>
	Sub New(ByRef Parent As VATsDefinition, ByRef Row As ObvaNex.Library.Row)

		If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Message.ItsMandatoryIndicate, "Parent")
		If Row Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Message.ItsMandatoryIndicate, "Row")

		If Len(Row("Code")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Message.ItsMandatoryIndicate, "Code")
		If Not IsNumeric(Row("Code")) Then Throw New ObvaNex.Library.ExceptionTranslated(Message.IsNoValid)

		mParent = Parent
		mSaleEstimates = Parent.Parent

		Me.Row = Row
		CheckRow()
	End Sub
	Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As Integer, Optional ByRef CopyFromRow As ObvaNex.Library.Row = Nothing)

		If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Message.ItsMandatoryIndicate, "Code")
		If SaleEstimates Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Message.ItsMandatoryIndicate, "SaleEstimates")

		mSaleEstimates = SaleEstimates
		mParent = Nothing

		' Code is written first and the copy loop skips it, so the given value wins; for example,
		' copying a row with Code 5 and Rate 10 under Code 7 gives Code 7 and Rate 10.
		Row = New ObvaNex.Library.Row()
		Row.Add2("Code", Code)

		If Not CopyFromRow Is Nothing Then
			If CopyFromRow.Count > 0 Then
				Dim sKeys() As String = CopyFromRow.Keys
				For I As Integer = 0 To sKeys.Length - 1
					If sKeys(I) <> "Code" Then
						Row.Add(sKeys(I), CopyFromRow(sKeys(I)))
					End If
				Next
			End If
		End If

		CheckRow()
	End Sub
	Public Sub Dispose() Implements IDisposable.Dispose
		If Not Row Is Nothing Then
			Row.Dispose()
			Row = Nothing
		End If

		mParent = Nothing

		GC.SuppressFinalize(Me)
	End Sub


	Private Sub CheckRow()

		' Defaults Rate to 0 so the Rate getter never reads a missing key.
		If Row.ContainsKey("Rate") = False Then Row.Add3("Rate", 0.0#)

	End Sub

	Public Function ToObject() As Object
		Return Me
	End Function

	Public Overrides Function ToString() As String
		Return Me.Code & " - " & Me.Rate
	End Function


	Private ReadOnly Property IElementCode_Code() As String Implements ObvaNex.Library.IElementCode.Code
		Get
			Return Row("Code")
		End Get
	End Property
	Public ReadOnly Property [Code]() As Integer
		Get
			Return Row("Code")
		End Get
	End Property
	Public Function GetCodeProperty() As Library.Code Implements Library.IElementCode.GetCodeProperty
		If mParent Is Nothing Then Return Nothing
		Return mParent.GetCodeProperty(Row("Code"))
	End Function
	Public Function GetRow() As Library.Row Implements Library.IElementCode.GetRow
		Return Row
	End Function
	Public ReadOnly Property IsFolder As Boolean Implements IElementCode.IsFolder
		Get
			If mParent Is Nothing Then Return False
			' Folder status is decided from the parent's keys and its code delimitation.
			Return Library.Generals.IsFolder(mParent.Keys, Row.Item("Code"), mParent.CodeDelimitation)
		End Get
	End Property
	Private ReadOnly Property IElementCode_Parent As Object Implements Library.IElementCode.Parent
		Get
			Return mParent
		End Get
	End Property
	Public ReadOnly Property [Parent]() As VATsDefinition
		Get
			Return mParent
		End Get
	End Property
	Public Function GetLevel() As Integer Implements Library.IElementCode.GetLevel
		Return 0
	End Function


	Public Property Rate As Double
		Get
			Return Row.Item3("Rate")
		End Get
		Set(value As Double)
			' Rounding applies in both branches, including for standalone entries.
			value = GetRate_Rounded(value)

			If Not Parent Is Nothing Then

				Dim Code As Integer = Row.Item2("Code")

				' The parent collection is updated before the local row.
				mParent.Update(Code, "Rate", value)

				Row.Item("Rate") = value

				Dim EstimatedSpecifications As EstimatedSpecificationsDefinition = mParent.Parent.EstimatedSpecifications
				If Not EstimatedSpecifications Is Nothing Then

					Using Filter As New Library.FiltersDefinition(((CType(EstimatedSpecifications.sData, Library.ITable)).Columns))


						Filter.Add("Price_CodeVAT", Code)
						Dim sKeys() As String = EstimatedSpecifications.GetKeys(Filter)
						If Not sKeys Is Nothing Then
							If sKeys.Length > 0 Then
								For I As Integer = 0 To sKeys.Length - 1
									' Each line's current row goes to undo before the line is
									' changed; assigning its own VAT code again then runs the
									' Price_CodeVAT setter after the new rate is stored.
									mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, sKeys(I), EstimatedSpecifications.sData.Rows(sKeys(I))))

									EstimatedSpecifications.Item(sKeys(I)).Price_CodeVAT = Code
								Next
							End If
						End If

					End Using
				End If
			Else
				Row.Item("Rate") = value
			End If
		End Set
	End Property
	Private Function GetRate_Rounded(ByVal Value As Double) As Double
		' Relies on mSaleEstimates, which both constructors set.
		Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)
	End Function
End Class
