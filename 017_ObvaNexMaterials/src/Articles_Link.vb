' Wraps one link between a work and an article as a row of named values, and manages all links of
' one work, stored in a shared two-key table keyed by work code and article code.
' Work_Articles_Links is built from a WorkDefinition and uses that owner's link table; it adds,
' removes, updates and lists rows, and hands out Work_Articles_Link wrappers around the rows it
' reads. A link with a parent writes each property change through the parent into the table, then
' copies it into its own row, then assigns a price property of the work to itself so that
' property's setter runs again. A link built from Materials_Class alone has no parent and keeps
' values only in its own row; Add and Remove use such links to carry keys and defaults.
Imports ObvaNex.Library

<ComClass()>
Public Class Work_Articles_Link

	Implements IDisposable

#Region "Constants..."

	''' <summary>
	''' Nothing assigned to a Double constant gives 0, so a new link starts with a rate and a
	''' quantity of 0, with the rate taken from the article.
	''' </summary>
	Private Const default_Price_RateFG As Double = Nothing
	Private Const default_Price_RateFG_FromArticle As Boolean = True
	Private Const default_Quantity As Double = Nothing

#End Region

	''' <summary>
	''' Wraps a row read from the link table; Materials is reached through the chain from the link
	''' set to the work, to the work's owner, to Materials. CheckRow then adds any of the three
	''' value columns the row lacks.
	''' </summary>
	Public Sub New(ByRef Parent As Work_Articles_Links, ByRef Row As Row)

		If Parent Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Parent")
		If Row Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Row")
		If Len(Row.Item("Code")) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Code")
		If Len(Row.Item("CodeArticle")) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "CodeArticle")

		Me.mParent = Parent
		Me.mMaterials = Parent.Parent.Parent.Parent
		Me.Row = Row
		CheckRow()

	End Sub

	''' <summary>
	''' Builds a link with no parent: its setters skip table writes, and the
	''' Price_RateFG_FromArticle setter does not copy the article rate.
	''' </summary>
	Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByVal CodeArticle As String)

		If Len(Code) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Code")
		If Len(CodeArticle) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "CodeArticle")
		If Materials Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Materials")

		mMaterials = Materials
		mParent = Nothing
		Row = New Row()
		Row.Add1("Code", Code)
		Row.Add1("CodeArticle", CodeArticle)
		CheckRow()

	End Sub

	''' <summary>
	''' Copies every initial value except Code and CodeArticle, so the explicit arguments win; e.g.
	''' InitialValues {Code=X, Quantity=3} gives the Code argument and Quantity 3, and CheckRow
	''' fills the two rate columns.
	''' </summary>
	Public Sub New(ByRef Parent As Work_Articles_Links, ByVal Code As String, ByVal CodeArticle As String, ByRef InitialValues As ValuesDefinition)

		If Parent Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Parent")
		If Len(Code) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Code")
		If Len(CodeArticle) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "CodeArticle")

		Me.mParent = Parent
		Me.mMaterials = Parent.Parent.Parent.Parent
		Row = New Row()
		Row.Add1("Code", Code)
		Row.Add1("CodeArticle", CodeArticle)
		If Not InitialValues Is Nothing Then
			Dim N() As String = InitialValues.Keys
			For i As Integer = 0 To InitialValues.Count - 1
				If Not N(i) = "Code" And Not N(i) = "CodeArticle" Then _
					Row.Add(N(i), InitialValues.Item(InitialValues.IndexOf(N(i))).Value)
			Next
		End If
		CheckRow()

	End Sub

	''' <summary>
	''' Same as the ValuesDefinition overload, but reads each value from a Row by its key.
	''' </summary>
	Public Sub New(ByRef Parent As Work_Articles_Links, ByVal Code As String, ByVal CodeArticle As String, ByRef InitialValues As Row)

		If Parent Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Parent")
		If Len(Code) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Code")
		If Len(CodeArticle) = 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "CodeArticle")

		Me.mParent = Parent
		Me.mMaterials = Parent.Parent.Parent.Parent
		Row = New Row()
		Row.Add1("Code", Code)
		Row.Add1("CodeArticle", CodeArticle)
		If Not InitialValues Is Nothing Then
			Dim N() As String = InitialValues.Keys
			For i As Integer = 0 To InitialValues.Count - 1
				If Not N(i) = "Code" And Not N(i) = "CodeArticle" Then Row.Add(N(i), InitialValues.Item(N(i)))
			Next
		End If
		CheckRow()

	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose

		If Row IsNot Nothing Then
			Row.Dispose()
			Row = Nothing
		End If
		mParent = Nothing
		GC.SuppressFinalize(Me)

	End Sub

	''' <summary>
	''' Adds only columns that are absent, so values from a table row or from InitialValues are
	''' never overwritten.
	''' </summary>
	Private Sub CheckRow()

		If Not Row.ContainsKey("Price_RateFG") Then _
			Row.Add3("Price_RateFG", default_Price_RateFG)
		If Not Row.ContainsKey("Price_RateFG_FromArticle") Then _
			Row.Add4("Price_RateFG_FromArticle", default_Price_RateFG_FromArticle)
		If Not Row.ContainsKey("Quantity") Then _
			Row.Add3("Quantity", default_Quantity)

	End Sub

	Private Row As Row
	Private mParent As Work_Articles_Links
	Public ReadOnly Property Parent() As Work_Articles_Links
		Get
			Return mParent
		End Get
	End Property
	Public Function GetRow() As Row
		Return Row
	End Function

	Public ReadOnly Property Code() As String
		Get
			Return Row.Item("Code")
		End Get
	End Property

	Public ReadOnly Property CodeArticle() As String
		Get
			Return Row.Item("CodeArticle")
		End Get
	End Property

	Public Property Price_RateFG() As Double
		Get
			Return Row.Item3("Price_RateFG")
		End Get
		Set(ByVal value As Double)

			' With a parent, a new value is ignored while the rate follows the article; otherwise
			' it is rounded by the plugin's rate rounding and written to the table before the
			' local row, so a failing table write leaves the row unchanged. A link without a
			' parent also rounds but stores the value only locally.
			If Not mParent Is Nothing Then
				If Price_RateFG_FromArticle Then Exit Property
				value = GetRate_Rounded(value)
				mParent.Update(Row.Item("CodeArticle"), "Price_RateFG", value)
			Else
				value = GetRate_Rounded(value)
			End If
			Row.Item("Price_RateFG") = value
			' Assigning the work's property its own value runs that property's setter again after
			' the link changed.
			If Not mParent Is Nothing Then _
				mParent.Parent.Price_PurchaseNotUpdateByContractor = mParent.Parent.Price_PurchaseNotUpdateByContractor

		End Set
	End Property
	Public Property Price_RateFG_FromArticle() As Boolean
		Get
			Return Row.Item4("Price_RateFG_FromArticle")
		End Get
		Set(ByVal value As Boolean)
			' Flag and rate are gathered in one ValuesDefinition so both reach the table in a
			' single Update call.
			Using w As ValuesDefinition = CreateValuesDefinition()

				w.Add("Price_RateFG_FromArticle", value)

				If Not mParent Is Nothing Then

					' Turning the flag on copies the article's current rate; e.g. with the article
					' at 12.5, Price_RateFG_FromArticle=True and Price_RateFG=12.5 are written
					' together. Turning it off writes only the flag and keeps the existing rate.
					If value Then
						w.Add("Price_RateFG", mParent.Parent.Parent.Parent.Articles.Item(Row.Item("CodeArticle")).Price_RateFG)
					End If

					mParent.Update(Row.Item("CodeArticle"), w)

				End If

				Row.Item("Price_RateFG_FromArticle") = w.Item(w.IndexOf("Price_RateFG_FromArticle")).Value
				' IndexOf is negative when no rate was added, which happens when the flag is off
				' or the link has no parent.
				If w.IndexOf("Price_RateFG") >= 0 Then Row.Item("Price_RateFG") = w.Item(w.IndexOf("Price_RateFG")).Value

				If Not mParent Is Nothing Then _
					mParent.Parent.Price_PurchaseNotUpdateByContractor = mParent.Parent.Price_PurchaseNotUpdateByContractor

			End Using
		End Set
	End Property

	Public Property Quantity() As Double
		Get
			Return Row.Item3("Quantity")
		End Get
		Set(ByVal value As Double)

			' Quantity rounding needs the work's Unit, so a link without a parent stores the value
			' unrounded.
			If Not mParent Is Nothing Then
				value = GetQuantity_Rounded(value)
				mParent.Update(Row.Item("CodeArticle"), "Quantity", value)
			End If
			Row.Item("Quantity") = value
			If Not mParent Is Nothing Then _
				mParent.Parent.Price_PurchaseNotUpdateByContractor = mParent.Parent.Price_PurchaseNotUpdateByContractor

		End Set
	End Property
#Region "Arrondissement"

	Private Function GetRate_Rounded(ByVal Value As Double) As Double

		Return mMaterials.Plugin.ArroundRate.GetRounded(Value)

	End Function
	Private Function GetQuantity_Rounded(ByVal Value As Double) As Double

		Return mMaterials.Plugin.ArroundQuantity.GetRounded(Value, mParent.Parent.Unit)

	End Function

#End Region

#Region "LOCK..."

	''' <summary>
	''' With a parent, the definition is built over the link table's columns; a link without a
	''' parent gets an empty one.
	''' </summary>
	Private Function CreateValuesDefinition() As ValuesDefinition

		If mParent Is Nothing Then Return New ValuesDefinition()
		Return New ValuesDefinition(mParent.sData.Columns)

	End Function

	Friend ReadOnly mMaterials As Materials_Class

#End Region

End Class

<ComClass()>
Public Class Work_Articles_Links

	Implements IDisposable

	''' <summary>
	''' The two-key link table taken from the work's owner; Dispose only drops the reference and
	''' does not dispose it.
	''' </summary>
	Friend sData As ITable2

	Public Sub New(ByRef Parent As WorkDefinition)

		If Parent Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Parent")
		sData = Parent.Parent.sDataArticlesLink
		If sData Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Library")
		mParent = Parent

	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose

		sData = Nothing
		mParent = Nothing
		GC.SuppressFinalize(Me)

	End Sub

	Public ReadOnly Property Parent() As WorkDefinition
		Get
			Return mParent
		End Get
	End Property
	Private mParent As WorkDefinition
#Region "Add/Remove"

	Public Function Add(ByVal CodeArticle As String) As Boolean

		' A temporary link without a parent supplies the work code, the article code and the
		' CheckRow defaults; it is disposed after its row has been passed to the table.
		Using w As New Work_Articles_Link(mParent.Parent.Parent, mParent.Code, CodeArticle)
			Return Add(w)
		End Using

	End Function
	Public Function Add(ByRef NewLink As Work_Articles_Link) As Boolean

		Return Add(NewLink, True)

	End Function
	''' <summary>
	''' Checks in order: the table is writable, the link is not Nothing, its work code is known to
	''' the work collection, its article exists in Materials, and this work has no link to that
	''' article yet. UpdateParent False lets callers skip the price refresh.
	''' </summary>
	Friend Function Add(ByRef NewLink As Work_Articles_Link, ByVal UpdateParent As Boolean) As Boolean

		If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attempt_to_modify_a_readonly_Library)
		If NewLink Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "NewLink")
		If Not mParent.Parent.IndexOf(NewLink.Code) >= 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Not_Found, NewLink.Code)
		If Not mParent.Parent.Parent.Articles.IndexOf(NewLink.CodeArticle) >= 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Not_Found, NewLink.CodeArticle)
		If IndexOf(NewLink.CodeArticle) >= 0 Then _
			Throw New ExceptionTranslated(Translation.Message.Impossible_add__Already_exist_0_in_1, NewLink.CodeArticle, NewLink.Code)
		sData.Add(NewLink.Code, NewLink.CodeArticle, NewLink.GetRow())
		' Assigning Price_Purchase its own value runs its setter again so the work reflects the
		' new link.
		If UpdateParent Then mParent.Price_Purchase = mParent.Price_Purchase

	End Function

	Public Sub RemoveAll()

		If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attempt_to_modify_a_readonly_Library)

		' Passes only the work code as key, where Remove passes a work and article pair.
		sData.Remove(New String() {mParent.Code})
		mParent.Price_Purchase = mParent.Price_Purchase

	End Sub
	Public Sub Remove(ByVal CodeArticle As String)

		' The temporary link only carries the key pair for the removal; its default values are not
		' used.
		Using w As New Work_Articles_Link(mParent.Parent.Parent, mParent.Code, CodeArticle)
			Remove(w, True)
		End Using

	End Sub
	Friend Sub Remove(ByVal CodeArticle As String, ByVal UpdateParent As Boolean)

		Using w As New Work_Articles_Link(mParent.Parent.Parent, mParent.Code, CodeArticle)
			Remove(w, UpdateParent)
		End Using

	End Sub
	Public Sub Remove(ByVal Link As Work_Articles_Link)

		Remove(Link, True)

	End Sub
	Friend Sub Remove(ByVal Link As Work_Articles_Link, ByVal UpdateParent As Boolean)

		If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attempt_to_modify_a_readonly_Library)
		If Link Is Nothing Then _
			Throw New ExceptionTranslated(Translation.Message.Null_value_not_supported, "Link")
		sData.Remove(New KeyDefinition2(Link.Code, Link.CodeArticle))
		If UpdateParent Then mParent.Price_Purchase = mParent.Price_Purchase

	End Sub

#End Region

#Region "Update..."

	''' <summary>
	''' Used by the Work_Articles_Link setters; each write targets the row keyed by this work's code
	''' and the given article.
	''' </summary>
	Friend Sub Update(ByVal CodeArticle As String, ByRef Values As ValuesDefinition)

		If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attempt_to_modify_a_readonly_Library)

		sData.Update(mParent.Code, CodeArticle, Values)

	End Sub
	Friend Sub Update(ByVal CodeArticle As String, ByVal NamOfColumn As String, ByVal Value As Object)

		If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attempt_to_modify_a_readonly_Library)

		sData.Update(mParent.Code, CodeArticle, NamOfColumn, Value)

	End Sub
	''' <summary>
	''' Unlike the other updates, the rows written are chosen by the caller's filter and are not
	''' limited to this work.
	''' </summary>
	Friend Sub Updates(ByRef Condition As FiltersDefinition, ByRef Values As ValuesDefinition)

		If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attempt_to_modify_a_readonly_Library)

		sData.Updates(Condition, Values)

	End Sub

#End Region

#Region "Get Link(s)..."

	''' <summary>
	''' Returns Nothing when this work has no link to the article; each call wraps the row in a new
	''' link object.
	''' </summary>
	Public ReadOnly Property Links(ByVal CodeArticle As String) As Work_Articles_Link
		Get
			Dim w As Row = sData.Rows(mParent.Code, CodeArticle)
			If w Is Nothing Then Return Nothing
			Return New Work_Articles_Link(Me, w)
		End Get
	End Property
	Public ReadOnly Property Links() As Work_Articles_Link()
		Get
			' A null row array gives Nothing, while an empty array gives an empty result, since r
			' is then sized w.Length - 1 = -1.
			Dim w() As Row = sData.RowsAllForCode(mParent.Code)
			If w Is Nothing Then Return Nothing
			Dim r(w.Length - 1) As Work_Articles_Link
			For i As Integer = 0 To w.Length - 1
				r(i) = New Work_Articles_Link(Me, w(i))
			Next
			Return r
		End Get
	End Property
	Public ReadOnly Property Keys() As String()
		Get
			Return sData.Keys(mParent.Code)
		End Get
	End Property
	''' <summary>
	''' Returns keys for the whole table, not only this work's links.
	''' </summary>
	Public Function GetKeysAll() As KeyDefinition2()
		Return sData.Keys
	End Function
	''' <summary>
	''' Looks up keys by article code through Keys2, without filtering by this work.
	''' </summary>
	Public Function GetKeysFrom(ByVal CodeArticle As String) As String()
		Return sData.Keys2(CodeArticle)
	End Function
	''' <summary>
	''' Returns the article's position among this work's link keys, or -1 when the work has no links
	''' or the article is not among them; Add uses it to reject duplicates.
	''' </summary>
	Public Function IndexOf(ByVal CodeArticle As String) As Integer
		Dim w As String() = sData.Keys(mParent.Code)
		If w Is Nothing OrElse w.Length = 0 Then Return -1
		Return Array.IndexOf(w, CodeArticle)
	End Function
	Public ReadOnly Property Count() As Integer
		Get
			Return sData.RowsCountForCode(mParent.Code)
		End Get
	End Property

#End Region

End Class
