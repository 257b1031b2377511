' Wraps one work record, held as a Row of named fields, and keeps its dependent values consistent.
' On construction CheckRow fills any missing field with a default; each setter then sends the
' change through the owning WorksDefinition's Update (when attached) before copying it into the
' Row. Prices form a chain: purchase to production by Price_RateFG, production to unit by
' Price_RateBen, and unit to TTC by the VAT rate. Each price setter recomputes the downstream
' values, or back-solves a rate, in one ValuesDefinition batch. A work with linked articles or
' sub-works sums their costs instead, and changes are pushed to the works returned by
' UpdatePriceLinked. A work created without a parent edits only its own Row.
Imports ObvaNex.Library

''' <summary>
''' ComClass exposes the public members to COM callers; ToObject hands back this same instance typed
''' as Object.
''' </summary>
<ComClass()> _
Public Class WorkDefinition
    Implements IElementPriceRate
    Implements IElementCode

    ''' <summary>
    ''' Builds a work bound to an existing row of the parent collection. Parent, Row and a non-empty
    ''' Code are required and each missing one throws a translated IsNull error naming the argument.
    ''' </summary>
    Public Sub New(ByRef Parent As WorksDefinition, ByRef Row As Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.IsNull, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.IsNull, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.IsNull, "Code")

        mParent = Parent
        ' The Materials root is taken from the parent collection's own Parent, so the work shares
        ' the model of its collection for VAT rates, rounding, articles and dimensions.
        mMaterials = Parent.Parent
        Me.Row = Row

        ' Defaults are filled only after mParent is assigned, because CheckRow's IsFolder test
        ' reads mParent. A folder code therefore gets HiddenQty and HiddenPrice True, and any
        ' other code gets False.
        CheckRow()

        ' Each link collection is built independently. One whose construction throws is left
        ' Nothing, and the price rollup checks each link for Nothing before reading its keys, so a
        ' failing link type just contributes nothing.
        Try
            mWorksLink = New Work_Works_Links(Me)
        Catch ex As Exception
            mWorksLink = Nothing
        End Try

        Try
            mArticlesLink = New Work_Articles_Links(Me)
        Catch ex As Exception
            mArticlesLink = Nothing
        End Try

        Try
            mContractorsLink = New Work_Contractors_Links(Me)
        Catch ex As Exception
            mContractorsLink = Nothing
        End Try

        Try
            mTechnicalSpecificationsLink = New Work_TechnicalSpecifications_Links(Me)
        Catch ex As Exception
            mTechnicalSpecificationsLink = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds a detached work that owns a new Row. The Code argument always wins, and when
    ''' CopyFromRow has entries every other key is copied from it. With no parent, IsFolder is False
    ''' and no link collections exist, so prices are plain values with no rollup and no store
    ''' updates.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, Optional ByRef CopyFromRow As Row = Nothing)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.IsNull, "Code")
        If Materials Is Nothing Then Throw New ExceptionTranslated(Translation.Message.IsNull, "Materials")

        mMaterials = Materials
        mParent = Nothing
        mWorksLink = Nothing
        mArticlesLink = Nothing
        mContractorsLink = Nothing
        mTechnicalSpecificationsLink = Nothing

        Row = New Row
        Row.Add1("Code", Code)
        If Not CopyFromRow Is Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Keys() As String = CopyFromRow.Keys

            For i As Integer = 0 To Keys.Length - 1
                ' Code was already added from the argument, so skipping it here keeps the source
                ' row's code from being copied over.
                If Keys(i) <> "Code" Then
                    Row.Add(Keys(i), CopyFromRow.Item(Keys(i)))
                End If
            Next
        End If

        ' Defaults are filled after the copy, so copied values are kept and only absent fields get
        ' defaults.
        CheckRow()
    End Sub

    ''' <summary>
    ''' Releases the Row and every link collection and drops the parent reference. Each field is
    ''' checked for Nothing and then set to Nothing, so a second call does nothing further. Almost
    ''' every member reads Row, so the object cannot be used afterwards.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not Row Is Nothing Then
            Row.Dispose()
            Row = Nothing
        End If
        If Not mWorksLink Is Nothing Then
            mWorksLink.Dispose()
            mWorksLink = Nothing
        End If
        If Not mArticlesLink Is Nothing Then
            mArticlesLink.Dispose()
            mArticlesLink = Nothing
        End If
        If Not mContractorsLink Is Nothing Then
            mContractorsLink.Dispose()
            mContractorsLink = Nothing
        End If
        If Not mTechnicalSpecificationsLink Is Nothing Then
            mTechnicalSpecificationsLink.Dispose()
            mTechnicalSpecificationsLink = Nothing
        End If

        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds a field with a default only when its key is missing, so existing values are never
    ''' overwritten and the rest of the class can read any field without a ContainsKey check. The
    ''' Add1 to Add4 calls line up with the string, integer, double and boolean fields that Item,
    ''' Item2, Item3 and Item4 later read.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Reference") Then Row.Add1("Reference", "")
        If Not Row.ContainsKey("Title") Then Row.Add1("Title", "")
        If Not Row.ContainsKey("Description") Then Row.Add1("Description", "")
        If Not Row.ContainsKey("Hidden") Then Row.Add4("Hidden", False)
        If Not Row.ContainsKey("HiddenCode") Then Row.Add4("HiddenCode", False)
        ' Folders default to hidden quantity and hidden price. For a detached work IsFolder is
        ' False, so both default to False.
        If Not Row.ContainsKey("HiddenQty") Then Row.Add4("HiddenQty", IIf(IsFolder, True, False))
        If Not Row.ContainsKey("HiddenPrice") Then Row.Add4("HiddenPrice", IIf(IsFolder, True, False))
        ' default_Unit is set by its field initializer, which runs before any constructor body, so
        ' it already holds the translator's default here.
        If Not Row.ContainsKey("Unit") Then Row.Add1("Unit", default_Unit)
        If Not Row.ContainsKey("Price_Purchase") Then Row.Add3("Price_Purchase", 0)
        If Not Row.ContainsKey("Price_RateFG") Then Row.Add3("Price_RateFG", 0)
        If Not Row.ContainsKey("Price_Production") Then Row.Add3("Price_Production", 0)
        If Not Row.ContainsKey("Price_RateBen") Then Row.Add3("Price_RateBen", 0)
        If Not Row.ContainsKey("Price_Unit") Then Row.Add3("Price_Unit", 0)
        If Not Row.ContainsKey("Price_CodeVAT") Then Row.Add2("Price_CodeVAT", 0)
        If Not Row.ContainsKey("Price_UnitVAT") Then Row.Add3("Price_UnitVAT", 0)
        If Not Row.ContainsKey("Price_UnitTTC") Then Row.Add3("Price_UnitTTC", 0)
        If Not Row.ContainsKey("BuildingContract_CodeAffected") Then Row.Add1("BuildingContract_CodeAffected", "")
        If Not Row.ContainsKey("BuildingContract_CodeEnd") Then Row.Add1("BuildingContract_CodeEnd", "")
        If Not Row.ContainsKey("BuildingContract_Title") Then Row.Add1("BuildingContract_Title", "")
        If Not Row.ContainsKey("BuildingContract_Description") Then Row.Add1("BuildingContract_Description", "")
        If Not Row.ContainsKey("BuildingContract_Hidden") Then Row.Add4("BuildingContract_Hidden", False)
        If Not Row.ContainsKey("BuildingContract_HiddenCode") Then Row.Add4("BuildingContract_HiddenCode", False)
        If Not Row.ContainsKey("BuildingContract_HiddenPrice") Then Row.Add4("BuildingContract_HiddenPrice", False)
        If Not Row.ContainsKey("BuildingContract_HiddenQty") Then Row.Add4("BuildingContract_HiddenQty", False)
        If Not Row.ContainsKey("BuildingContract_ClosesCovered") Then Row.Add4("BuildingContract_ClosesCovered", False)
        If Not Row.ContainsKey("BuildingContract_Reserved") Then Row.Add4("BuildingContract_Reserved", False)
        If Not Row.ContainsKey("BuildingContract_Weighting") Then Row.Add3("BuildingContract_Weighting", 0#)
        If Not Row.ContainsKey("Formula") Then Row.Add1("Formula", "")
        If Not Row.ContainsKey("Quantity_Formula") Then Row.Add3("Quantity_Formula", 0)
        If Not Row.ContainsKey("Quantity_Multiple") Then Row.Add3("Quantity_Multiple", 0)
    End Sub

    Public Function ToObject() As Object
        Return Me
    End Function

    ''' <summary>
    ''' Private implementation of IElementCode.Parent. It returns the same mParent as the public
    ''' Parent property, which is Nothing for a detached work.
    ''' </summary>
    Private ReadOnly Property ElementParent() As Object Implements IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As WorksDefinition
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' May be Nothing when the work is detached or when building the link collection failed in the
    ''' constructor, so callers must check before use. The same holds for the three link properties
    ''' below.
    ''' </summary>
    Public ReadOnly Property WorksLink() As Work_Works_Links
        Get
            Return mWorksLink
        End Get
    End Property

    Public ReadOnly Property ArticlesLink() As Work_Articles_Links
        Get
            Return mArticlesLink
        End Get
    End Property

    Public ReadOnly Property ContractorsLink() As Work_Contractors_Links
        Get
            Return mContractorsLink
        End Get
    End Property

    Public ReadOnly Property TechnicalSpecificationsLink() As Work_TechnicalSpecifications_Links
        Get
            Return mTechnicalSpecificationsLink
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the parent collection with this work's code. A detached work gets Nothing.
    ''' </summary>
    Public Function GetCodeProperty() As Code Implements ObvaNex.Library.IElementCode.GetCodeProperty
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(Row.Item("Code"))
    End Function

    ''' <summary>
    ''' Returns the Row field that backs every property. Edits made directly on it skip the setters,
    ''' so neither the parent's Update nor any price recalculation runs.
    ''' </summary>
    Public Function GetRow() As Row Implements ObvaNex.Library.IElementCode.GetRow
        Return Row
    End Function

    ''' <summary>
    ''' Folder status is decided by Generals.IsFolder, using all keys of the parent collection and
    ''' its code delimiter. A detached work is never a folder, so none of the folder rules in the
    ''' setters apply to it.
    ''' </summary>
    Public ReadOnly Property IsFolder() As Boolean Implements ObvaNex.Library.IElementCode.IsFolder
        Get
            If mParent Is Nothing Then Return False
            Return Generals.IsFolder(mParent.Keys, Row.Item("Code"), mParent.CodeDelimitation)
        End Get
    End Property

    ''' <summary>
    ''' Read-only because the code is the key passed to every mParent.Update call in this class.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IElementCode.Code
        Get
            Return Row.Item("Code")
        End Get
    End Property

    ''' <summary>
    ''' As in the other simple setters, the parent store is updated first and the Row only
    ''' afterwards. If Update throws, the Row keeps its old value and stays in step with the store.
    ''' </summary>
    Public Property Title() As String
        Get
            Return Row.Item("Title")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Title", value)
            End If
            Row.Item("Title") = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Row.Item("Description")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Description", value)
            End If
            Row.Item("Description") = value
        End Set
    End Property

    Public Property Reference() As String
        Get
            Return Row.Item("Reference")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Reference", value)
            End If
            Row.Item("Reference") = value
        End Set
    End Property

    ''' <summary>
    ''' Folders carry no unit of their own, so any value given is replaced by default_Unit. Unit
    ''' also drives GetQuantity_Rounded and the unit conversion in the cost rollup.
    ''' </summary>
    Public Property Unit() As String
        Get
            Return Row.Item("Unit")
        End Get
        Set(ByVal value As String)
            If IsFolder Then
                value = Me.default_Unit
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Unit", value)
            End If
            Row.Item("Unit") = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Hidden", value)
            End If
            Row.Item("Hidden") = value
        End Set
    End Property

    Public Property HiddenCode() As Boolean
        Get
            Return Row.Item4("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "HiddenCode", value)
            End If
            Row.Item("HiddenCode") = value
        End Set
    End Property

    Public Property HiddenPrice() As Boolean
        Get
            Return Row.Item4("HiddenPrice")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "HiddenPrice", value)
            End If
            Row.Item("HiddenPrice") = value
        End Set
    End Property

    ''' <summary>
    ''' Folders always keep quantity hidden: True is forced whatever is passed, matching the default
    ''' CheckRow gives them.
    ''' </summary>
    Public Property HiddenQty() As Boolean
        Get
            Return Row.Item4("HiddenQty")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = True
            End If

            If Not Parent Is Nothing Then
                mParent.Update(Row.Item("Code"), "HiddenQty", value)
            End If
            Row.Item("HiddenQty") = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the affected code and the end code with the building contract's delimiter; for example
    ''' "A", "." and "3" give "A.3". A detached work throws, because the delimiter is read through
    ''' the parent chain.
    ''' </summary>
    Public ReadOnly Property BuildingContract_Code() As String Implements ObvaNex.Library.IElementPriceRate.BuildingContract_Code
        Get
            If Not Row.ContainsKey("BuildingContract_CodeAffected") Then Return ""
            If Not Row.ContainsKey("BuildingContract_CodeEnd") Then Return ""

            If mParent Is Nothing Then
                Throw New ExceptionTranslated(Translation.Message.NotAvailableIn, "Parent")
            End If

            Return Row.Item("BuildingContract_CodeAffected") & mParent.Parent.BuildingContract.CodeDelimitation & Row.Item("BuildingContract_CodeEnd")
        End Get
    End Property

    ''' <summary>
    ''' Assigns the affected building-contract code and picks an end code under it that no work
    ''' holds yet. Folders get an empty code. A non-empty value must already exist in the building
    ''' contract, or an exception names this work and the value. Both fields are written together in
    ''' one Update batch.
    ''' </summary>
    Public Property BuildingContract_CodeAffected() As String
        Get
            Return Row.Item("BuildingContract_CodeAffected")
        End Get
        Set(ByVal value As String)
            If IsFolder Then
                value = ""
            End If

            If Not Parent Is Nothing Then
                Using v As ValuesDefinition = CreateValuesDefinition()
                    Dim Code As String
                    If value.Length > 0 Then
                        If mParent.Parent.BuildingContract.IndexOf(value) < 0 Then
                            Throw New ExceptionTranslated(Translation.Message.BuildingContractCodeAffectedNotExist_CodeAffected, Row.Item("Code"), value)
                        End If

                        ' Builds the candidate full code from the affected code, the delimiter,
                        ' and the current end code or "1" when there is none. Affected "A",
                        ' delimiter "." and no end code give "A.1", which MakeFormatCode then
                        ' formats against the building contract data.
                        Code = value & mParent.Parent.BuildingContract.CodeDelimitation & IIf(BuildingContract_CodeEnd.Length > 0, Row.Item("BuildingContract_CodeEnd"), "1")
                        Code = Generals.MakeFormatCode(Code, mParent.Parent.BuildingContract.sData)

                        Using f As New FiltersDefinition(CType(mParent.Parent.BuildingContract.sData, ITable).Columns)
                            f.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, value)
                            ' The end part is everything after the affected code and one delimiter
                            ' character, so for "A.1" the filter looks for end code "1".
                            f.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, Code.Substring(value.Length + 1))
                            Dim ListKeys() As String = Parent.sData.GetKeys(f)

                            ' While some work already uses this affected/end pair, GetNextCode
                            ' steps to the following code and the end-code filter (item 1, the
                            ' second one added) is refreshed. The loop ends on the first pair that
                            ' no work holds.
                            Do While Not ListKeys Is Nothing AndAlso ListKeys.Length > 0
                                Code = Generals.GetNextCode(Code, mParent.Parent.BuildingContract.sData)

                                f.Item(1).Value1 = Code.Substring(value.Length + 1)
                                ListKeys = mParent.GetKeys(f)
                            Loop
                        End Using

                        ' The chosen end code is stored. A blank affected code clears the end code
                        ' instead, so an end code never remains without its affected part.
                        v.Add("BuildingContract_CodeEnd", Code.Substring(value.Length + 1))
                    Else
                        v.Add("BuildingContract_CodeEnd", "")
                    End If
                    v.Add("BuildingContract_CodeAffected", value)

                    ' The parent is updated first; then the Row copies both values back from the
                    ' batch so Row and store hold the same pair.
                    mParent.Update(Row.Item("Code"), v)
                    Row.Item("BuildingContract_CodeAffected") = v.Item(v.IndexOf("BuildingContract_CodeAffected")).Value
                    Row.Item("BuildingContract_CodeEnd") = v.Item(v.IndexOf("BuildingContract_CodeEnd")).Value
                End Using
            Else
                ' A detached work skips the existence and uniqueness checks and stores the value
                ' as given.
                Row.Item("BuildingContract_CodeAffected") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the end code under the current affected code. Folders, and works with no affected code,
    ''' get an empty end code. A non-empty end code already used under the same affected code is
    ''' rejected, with the formatted full code in the message; unlike the affected-code setter, no
    ''' alternative is searched for.
    ''' </summary>
    Public Property BuildingContract_CodeEnd() As String
        Get
            Return Row.Item("BuildingContract_CodeEnd")
        End Get
        Set(ByVal value As String)
            If IsFolder OrElse Len(BuildingContract_CodeAffected) = 0 Then value = ""

            If Not Parent Is Nothing Then
                Using v As ValuesDefinition = CreateValuesDefinition()
                    If Len(value) > 0 Then
                        Using f As New FiltersDefinition(CType(mParent.Parent.BuildingContract.sData, ITable).Columns)
                            f.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, BuildingContract_CodeAffected)
                            f.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, value)
                            Dim ListKeys() As String = mParent.sData.GetKeys(f)

                            If Not ListKeys Is Nothing AndAlso ListKeys.Length > 0 Then
                                Dim Code As String = BuildingContract_CodeAffected & mParent.Parent.BuildingContract.CodeDelimitation & value
                                Code = Generals.MakeFormatCode(Code, mParent.Parent.BuildingContract.sData)

                                Throw New ExceptionTranslated(Translation.Message.CodeAlreadyExists_Codes, Code)
                            End If
                        End Using
                    Else
                        ' An empty end code also clears the affected code in the batch.
                        v.Add("BuildingContract_CodeAffected", "")
                    End If
                    v.Add("BuildingContract_CodeEnd", value)

                    mParent.Update(Row.Item("Code"), "BuildingContract_CodeEnd", value)
                    ' The affected code is in the batch only when it was being cleared, so it is
                    ' copied to the Row just in that case.
                    If v.IndexOf("BuildingContract_CodeAffected") >= 0 Then
                        Row.Item("BuildingContract_CodeAffected") = v.Item(v.IndexOf("BuildingContract_CodeAffected")).Value
                    End If
                    Row.Item("BuildingContract_CodeEnd") = v.Item(v.IndexOf("BuildingContract_CodeEnd")).Value
                End Using
            Else
                Row.Item("BuildingContract_CodeEnd") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets both building-contract parts at once. When attached, a pair is kept only if both parts
    ''' are non-empty, otherwise both are cleared. A kept pair needs an existing affected code and
    ''' must not already be held by any work, or it throws with the formatted full code. Folders end
    ''' with both parts cleared.
    ''' </summary>
    Public Sub SetBuildingContract_Code(ByVal CodeAffected As String, ByVal CodeEnd As String)
        If IsFolder Then
            CodeAffected = ""
            CodeEnd = ""
        End If

        If Not Parent Is Nothing Then
            Using v As ValuesDefinition = CreateValuesDefinition()
                If CodeAffected.Length > 0 AndAlso CodeEnd.Length > 0 Then
                    If Parent.Parent.BuildingContract.IndexOf(CodeAffected) < 0 Then
                        Throw New ExceptionTranslated(Translation.Message.BuildingContractCodeAffectedNotExist_CodeAffected, Row.Item("Code"), CodeAffected)
                    End If

                    Using f As New FiltersDefinition(CType(Parent.sData, ITable).Columns)
                        f.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, CodeAffected)
                        f.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, CodeEnd)
                        Dim ListKeys() As String = mParent.sData.GetKeys(f)

                        If Not ListKeys Is Nothing AndAlso ListKeys.Length > 0 Then
                            Dim Code As String = CodeAffected & Parent.Parent.BuildingContract.CodeDelimitation & CodeEnd
                            Code = Generals.MakeFormatCode(Code, Parent.Parent.BuildingContract.sData)

                            Throw New ExceptionTranslated(Translation.Message.CodeAlreadyExists_Codes, Code)
                        End If
                    End Using

                    v.Add("BuildingContract_CodeAffected", CodeAffected)
                    v.Add("BuildingContract_CodeEnd", CodeEnd)
                Else
                    v.Add("BuildingContract_CodeAffected", "")
                    v.Add("BuildingContract_CodeEnd", "")
                End If

                mParent.Update(Row.Item("Code"), v)
                Row.Item("BuildingContract_CodeAffected") = v.Item(v.IndexOf("BuildingContract_CodeAffected")).Value
                Row.Item("BuildingContract_CodeEnd") = v.Item(v.IndexOf("BuildingContract_CodeEnd")).Value
            End Using
        Else
            ' A detached work stores both parts as given, with no checks.
            Row.Item("BuildingContract_CodeAffected") = CodeAffected
            Row.Item("BuildingContract_CodeEnd") = CodeEnd
        End If
    End Sub

    ''' <summary>
    ''' Folders get no building-contract title: any value is replaced with an empty string. The
    ''' description setter below follows the same rule.
    ''' </summary>
    Public Property BuildingContract_Title() As String
        Get
            Return Row.Item("BuildingContract_Title")
        End Get
        Set(ByVal value As String)
            If IsFolder Then
                value = ""
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_Title", value)
            End If
            Row.Item("BuildingContract_Title") = value
        End Set
    End Property

    Public Property BuildingContract_Description() As String
        Get
            Return Row.Item("BuildingContract_Description")
        End Get
        Set(ByVal value As String)
            If IsFolder Then
                value = ""
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_Description", value)
            End If
            Row.Item("BuildingContract_Description") = value
        End Set
    End Property

    ''' <summary>
    ''' Folders are always stored with this flag False. The same rule holds for the other
    ''' building-contract flags below.
    ''' </summary>
    Public Property BuildingContract_Hidden() As Boolean
        Get
            Return Row.Item4("BuildingContract_Hidden")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = False
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_Hidden", value)
            End If
            Row.Item("BuildingContract_Hidden") = value
        End Set
    End Property

    Public Property BuildingContract_HiddenCode() As Boolean
        Get
            Return Row.Item4("BuildingContract_HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = False
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_HiddenCode", value)
            End If
            Row.Item("BuildingContract_HiddenCode") = value
        End Set
    End Property

    Public Property BuildingContract_HiddenPrice() As Boolean
        Get
            Return Row.Item4("BuildingContract_HiddenPrice")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = False
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_HiddenPrice", value)
            End If
            Row.Item("BuildingContract_HiddenPrice") = value
        End Set
    End Property

    Public Property BuildingContract_HiddenQty() As Boolean
        Get
            Return Row.Item4("BuildingContract_HiddenQty")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = False
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_HiddenQty", value)
            End If
            Row.Item("BuildingContract_HiddenQty") = value
        End Set
    End Property

    Public Property BuildingContract_ClosesCovered() As Boolean
        Get
            Return Row.Item4("BuildingContract_ClosesCovered")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = False
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_ClosesCovered", value)
            End If
            Row.Item("BuildingContract_ClosesCovered") = value
        End Set
    End Property

    Public Property BuildingContract_Reserved() As Boolean
        Get
            Return Row.Item4("BuildingContract_Reserved")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then
                value = False
            End If

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_Reserved", value)
            End If
            Row.Item("BuildingContract_Reserved") = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the purchase price, but a contractor link marked Selected for this work overrides the
    ''' given value with that link's Price_Purchase. If several are selected, the first returned key
    ''' wins. The result then goes through Price_PurchaseNotUpdateByContractor, which does the
    ''' recalculation. UpdatePriceLinked reassigns this property on other works, so their selected
    ''' contractor price is re-read each time.
    ''' </summary>
    Public Property Price_Purchase() As Double
        Get
            Return Row.Item3("Price_Purchase")
        End Get
        Set(ByVal value As Double)
            If Not mParent Is Nothing Then
                Using c As New FiltersDefinition(CType(mParent.sDataContractorsLink, ITable).Columns)
                    c.Add("Code", Row.Item("Code"))
                    c.Add("Selected", True)
                    Dim ListKeys() As KeyDefinition2 = mParent.sDataContractorsLink.GetKeys(c)
                    If Not ListKeys Is Nothing AndAlso ListKeys.Length > 0 Then
                        value = mParent.sDataContractorsLink.Rows(ListKeys(0).Code, ListKeys(0).Code2, "Price_Purchase")
                    End If
                End Using
            End If

            Me.Price_PurchaseNotUpdateByContractor = value ' paramétre de passage interne pour forcer la mise à jour du prix
        End Set
    End Property

    ''' <summary>
    ''' Recomputes the whole price chain from a purchase price without consulting contractors.
    ''' Folders zero every price. A work with article or sub-work links ignores the value and sums
    ''' its components; otherwise the value is the purchase price and production follows from the
    ''' stored Price_RateFG. Unit, TTC and VAT then follow from Price_RateBen and the VAT rate, the
    ''' batch goes to the parent and the Row, and linking works are re-priced.
    ''' </summary>
    Friend Property Price_PurchaseNotUpdateByContractor() As Double
        Get
            Return Row.Item3("Price_Purchase")
        End Get
        Set(ByVal value As Double)
            Using v As ValuesDefinition = CreateValuesDefinition()
                If IsFolder Then
                    v.Add("Price_Purchase", 0#)
                    v.Add("Price_Production", 0#)
                    v.Add("Price_Unit", 0#)
                    v.Add("Price_UnitVAT", 0#)
                    v.Add("Price_UnitTTC", 0#)
                Else
                    ' The value is rounded before use, but in the rollup branch it is discarded
                    ' and the component sums are used instead.
                    value = GetPrice_Rounded(value)
                    Dim ListArticles() As String = Nothing
                    If Not mArticlesLink Is Nothing Then
                        ListArticles = mArticlesLink.Keys
                    End If
                    Dim ListWorks() As String = Nothing
                    If Not mWorksLink Is Nothing Then
                        ListWorks = mWorksLink.Keys
                    End If

                    ' Any key array that is not Nothing selects the rollup, even an empty one. In
                    ' that case both sums stay 0.
                    If Not ListArticles Is Nothing OrElse Not ListWorks Is Nothing Then
                        Dim PriceProduction As Double = 0
                        Dim PricePurchase As Double = 0
                        Dim n As Integer
                        If Not ListArticles Is Nothing Then
                            For n = 0 To ListArticles.Length - 1
                                Using a As ArticleDefinition = mParent.Parent.Articles.Item(ListArticles(n))
                                    Using al As Work_Articles_Link = mArticlesLink.Links(ListArticles(n))
                                        ' The link quantity is converted from the article's unit
                                        ' into this work's unit and rounded. The line cost is the
                                        ' article's purchase price times that quantity, rounded,
                                        ' and production adds the link's own Price_RateFG.
                                        ' Example: price 5, quantity 3 and link rate 10 give 15
                                        ' purchase and 16.5 production, if rounding leaves them
                                        ' unchanged.
                                        Dim Quantity As Double = GetQuantity_Rounded(mParent.Parent.Dimensions.ConvertQuantity2(a.Unit, Me.Unit, al.Quantity))
                                        Dim PriceP As Double = GetPrice_Rounded(a.Price_Purchase * Quantity)

                                        PricePurchase += PriceP
                                        PriceProduction += GetPrice_Rounded(PriceP * (1 + al.Price_RateFG / 100))
                                    End Using
                                End Using
                            Next
                        End If

                        If Not ListWorks Is Nothing Then
                            For n = 0 To ListWorks.Length - 1
                                ' Sub-works are priced the same way from their own stored
                                ' Price_Purchase, so their earlier rollups feed into this one.
                                Using w As WorkDefinition = mParent.Parent.Works.Item(ListWorks(n))
                                    Using wl As Work_Works_Link = mWorksLink.Links(ListWorks(n))
                                        Dim Quantity As Double = GetQuantity_Rounded(mParent.Parent.Dimensions.ConvertQuantity2(w.Unit, Me.Unit, wl.Quantity))
                                        Dim PriceP As Double = GetPrice_Rounded(w.Price_Purchase * Quantity)

                                        PricePurchase += PriceP
                                        PriceProduction += GetPrice_Rounded(PriceP * (1 + wl.Price_RateFG / 100))
                                    End Using
                                End Using
                            Next
                        End If

                        v.Add("Price_Purchase", PricePurchase)
                        ' The overall rate is back-solved from the sums: 15 and 16.5 give ((16.5 /
                        ' 15) - 1) * 100 = 10. A zero purchase total would divide by zero, so the
                        ' rate is set to 0 instead.
                        If PricePurchase = 0 Then
                            v.Add("Price_RateFG", 0#)
                        Else
                            v.Add("Price_RateFG", GetRate_Rounded(((PriceProduction / PricePurchase) - 1) * 100))
                        End If
                        v.Add("Price_Production", PriceProduction)
                    Else
                        v.Add("Price_Purchase", value)

                        ' For a plain work, production = purchase × (1 + Price_RateFG / 100); 100
                        ' at 10 gives 110. A rate read that throws is treated as 0.
                        Dim r As Double = 0.0#
                        Try
                            r = GetRate_Rounded(Price_RateFG)
                        Catch ex As Exception
                        End Try
                        v.Add("Price_Production", GetPrice_Rounded(v.Item(v.IndexOf("Price_Purchase")).ToDouble * (1 + r / 100)))
                    End If

                    ' The unit price adds the margin: 110 at 20 gives 132. The VAT rate then gives
                    ' TTC (132 at 20 gives 158.4), and the VAT amount is TTC minus unit, 26.4. A
                    ' failing rate lookup counts as 0.
                    Dim rB As Double = 0.0#
                    Try
                        rB = GetRate_Rounded(Price_RateBen)
                    Catch ex As Exception
                    End Try
                    v.Add("Price_Unit", GetPrice_Rounded(v.Item(v.IndexOf("Price_Production")).ToDouble * (1 + rB / 100)))

                    Dim rV As Double = 0.0#
                    Try
                        rV = Me.GetRate
                    Catch ex As Exception
                    End Try
                    v.Add("Price_UnitTTC", GetPrice_Rounded(v.Item(v.IndexOf("Price_Unit")).ToDouble * (1 + rV / 100)))
                    v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - v.Item(v.IndexOf("Price_Unit")).ToDouble)
                End If

                ' The parent store is written first and the Row afterwards, both from the same
                ' batch values.
                If Not Parent Is Nothing Then
                    mParent.Update(Row.Item("Code"), v)
                End If

                Row.Item("Price_Purchase") = v.Item(v.IndexOf("Price_Purchase")).Value
                Row.Item("Price_Production") = v.Item(v.IndexOf("Price_Production")).Value
                Row.Item("Price_Unit") = v.Item(v.IndexOf("Price_Unit")).Value
                Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value
            End Using

            ' Linking works are re-priced only after this work's Row is final, because their
            ' rollup reads this work's Price_Purchase.
            If Not Parent Is Nothing Then
                UpdatePriceLinked()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the overhead rate and recomputes production from the stored purchase price, then unit,
    ''' TTC and VAT; folders get 0. Example: purchase 100 at 10 gives production 110. When attached,
    ''' the rate is also pushed to link rows that follow this work's rate, and the works that link
    ''' to this one are re-priced.
    ''' </summary>
    Public Property Price_RateFG() As Double
        Get
            Return Row.Item3("Price_RateFG")
        End Get
        Set(ByVal value As Double)
            If IsFolder Then value = 0
            Using v As ValuesDefinition = CreateValuesDefinition()
                value = GetRate_Rounded(value)
                v.Add("Price_RateFG", value)

                ' Me.Price_Purchase reads the stored purchase price; it is not recomputed or
                ' checked against contractors here.
                v.Add("Price_Production", GetPrice_Rounded(Me.Price_Purchase * (1 + value / 100)))

                Dim r As Double = 0.0#
                Try
                    r = GetRate_Rounded(Me.Price_RateBen)
                Catch ex As Exception
                End Try
                v.Add("Price_Unit", GetPrice_Rounded(v.Item(v.IndexOf("Price_Production")).ToDouble * (1 + r / 100)))

                Dim rV As Double = 0.0#
                Try
                    rV = Me.GetRate
                Catch ex As Exception
                End Try
                v.Add("Price_UnitTTC", GetPrice_Rounded(v.Item(v.IndexOf("Price_Unit")).ToDouble * (1 + rV / 100)))
                v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - v.Item(v.IndexOf("Price_Unit")).ToDouble)

                If Not mParent Is Nothing Then
                    mParent.Update(Row.Item("Code"), v)
                End If
                Row.Item("Price_RateFG") = v.Item(v.IndexOf("Price_RateFG")).Value

                Row.Item("Price_Production") = v.Item(v.IndexOf("Price_Production")).Value
                Row.Item("Price_Unit") = v.Item(v.IndexOf("Price_Unit")).Value
                Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value
            End Using

            ' Link rates are updated before the linked works are re-priced, so the new rates are
            ' in place when those works recompute.
            If Not mParent Is Nothing Then
                UpdatePriceOfLinks(value)
                UpdatePriceLinked()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the production price and back-solves the missing side. A work with article or sub-work
    ''' links ignores the value and only re-runs its rollup by reassigning its own purchase price.
    ''' Otherwise, a zero production zeroes purchase. With no stored purchase, purchase is derived
    ''' from the rate (110 at 10 gives 100); with a purchase already set, the rate is derived (120
    ''' over 100 gives 20). Unit, TTC and VAT then follow.
    ''' </summary>
    Public Property Price_Production() As Double
        Get
            Return Row.Item3("Price_Production")
        End Get
        Set(ByVal value As Double)
            Dim ListArticles() As String = Nothing
            If Not mArticlesLink Is Nothing Then
                ListArticles = mArticlesLink.Keys
            End If
            Dim ListWorks() As String = Nothing
            If Not mWorksLink Is Nothing Then
                ListWorks = mWorksLink.Keys
            End If

            If Not ListArticles Is Nothing OrElse Not ListWorks Is Nothing Then
                Me.Price_PurchaseNotUpdateByContractor = Me.Price_PurchaseNotUpdateByContractor 'MODIF PriceOnWork = Price Work + Price_Articles + Prices_Works
                Exit Property
            End If

            If IsFolder Then value = 0

            Using v As ValuesDefinition = CreateValuesDefinition()
                v.Add("Price_Production", GetPrice_Rounded(value))

                If v.Item(v.IndexOf("Price_Production")).ToDouble = 0 Then
                    v.Add("Price_Purchase", 0#)
                ElseIf Generals.GetDouble(Row.Item("Price_Purchase")) = 0 Then
                    Dim r As Double = 0.0#
                    Try
                        r = GetRate_Rounded(Me.Price_RateFG)
                    Catch ex As Exception
                    End Try

                    v.Add("Price_Purchase", GetPrice_Rounded(v.Item(v.IndexOf("Price_Production")).ToDouble / (1 + r / 100)))
                Else
                    v.Add("Price_RateFG", GetRate_Rounded(((v.Item(v.IndexOf("Price_Production")).ToDouble / Me.Price_Purchase) - 1) * 100))
                End If

                Dim rB As Double = 0.0#
                Try
                    rB = GetRate_Rounded(Me.Price_RateBen)
                Catch ex As Exception
                End Try
                v.Add("Price_Unit", GetPrice_Rounded(v.Item(v.IndexOf("Price_Production")).ToDouble * (1 + rB / 100)))

                Dim rV As Double = 0.0#
                Try
                    rV = Me.GetRate
                Catch ex As Exception
                End Try
                v.Add("Price_UnitTTC", GetPrice_Rounded(v.Item(v.IndexOf("Price_Unit")).ToDouble * (1 + rV / 100)))
                v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - v.Item(v.IndexOf("Price_Unit")).ToDouble)

                If Not mParent Is Nothing Then
                    mParent.Update(Row.Item("Code"), v)
                End If

                ' Purchase and rate are in the batch only in the branches that set them, so each
                ' is copied to the Row only when present.
                If v.IndexOf("Price_Purchase") >= 0 Then Row.Item("Price_Purchase") = v.Item(v.IndexOf("Price_Purchase")).Value
                If v.IndexOf("Price_RateFG") >= 0 Then Row.Item("Price_RateFG") = v.Item(v.IndexOf("Price_RateFG")).Value
                Row.Item("Price_Production") = v.Item(v.IndexOf("Price_Production")).Value
                Row.Item("Price_Unit") = v.Item(v.IndexOf("Price_Unit")).Value
                Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value

                ' Link rates are pushed only when the rate changed, and linking works are
                ' re-priced whenever purchase or rate changed. A zero production counts as a
                ' purchase change because purchase was set to 0.
                If Not mParent Is Nothing Then
                    If v.IndexOf("Price_RateFG") >= 0 Then
                        UpdatePriceOfLinks(v.Item(v.IndexOf("Price_RateFG")).ToDouble)
                    End If
                    If v.IndexOf("Price_RateFG") >= 0 Or v.IndexOf("Price_Purchase") >= 0 Then
                        UpdatePriceLinked()
                    End If
                End If
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Sets the margin rate and recomputes unit, TTC and VAT from the stored production price;
    ''' production 110 at 20 gives unit 132. Purchase and production are untouched, so no linking
    ''' works are re-priced. Folders get 0.
    ''' </summary>
    Public Property Price_RateBen() As Double
        Get
            Return Row.Item3("Price_RateBen")
        End Get
        Set(ByVal value As Double)
            If IsFolder Then value = 0

            Using v As ValuesDefinition = CreateValuesDefinition()
                v.Add("Price_RateBen", GetRate_Rounded(value))

                v.Add("Price_Unit", GetPrice_Rounded(Me.Price_Production * (1 + v.Item(v.IndexOf("Price_RateBen")).ToDouble / 100)))

                Dim r As Double = 0.0#
                Try
                    r = Me.GetRate
                Catch ex As Exception
                End Try
                v.Add("Price_UnitTTC", GetPrice_Rounded(v.Item(v.IndexOf("Price_Unit")).ToDouble * (1 + r / 100)))
                v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - v.Item(v.IndexOf("Price_Unit")).ToDouble)

                If Not mParent Is Nothing Then
                    mParent.Update(Row.Item("Code"), v)
                End If
                Row.Item("Price_RateBen") = v.Item(v.IndexOf("Price_RateBen")).Value

                Row.Item("Price_Unit") = v.Item(v.IndexOf("Price_Unit")).Value
                Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Sets the unit price by back-solving. With no production price yet, production is derived
    ''' from the stored margin rate and set through Price_Production (132 at 20 gives 110), which
    ''' then recomputes unit from it. Otherwise the margin rate is derived, e.g. unit 121 over
    ''' production 110 gives 10, and TTC and VAT follow.
    ''' </summary>
    Public Property Price_Unit() As Double
        Get
            Return Row.Item3("Price_Unit")
        End Get
        Set(ByVal value As Double)
            If IsFolder Then value = 0

            If Me.Price_Production = 0 Then
                Me.Price_Production = GetPrice_Rounded(value / (1 + Me.Price_RateBen / 100))
            Else
                Using v As ValuesDefinition = CreateValuesDefinition()
                    v.Add("Price_Unit", GetPrice_Rounded(value))

                    v.Add("Price_RateBen", GetPrice_Rounded(((v.Item(v.IndexOf("Price_Unit")).ToDouble / Me.Price_Production) - 1) * 100))

                    Dim r As Double = 0.0#
                    Try
                        r = Me.GetRate
                    Catch ex As Exception
                    End Try
                    v.Add("Price_UnitTTC", GetPrice_Rounded(v.Item(v.IndexOf("Price_Unit")).ToDouble * (1 + r / 100)))
                    v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - v.Item(v.IndexOf("Price_Unit")).ToDouble)

                    If Not mParent Is Nothing Then
                        mParent.Update(Row.Item("Code"), v)
                    End If
                    Row.Item("Price_RateBen") = v.Item(v.IndexOf("Price_RateBen")).Value

                    Row.Item("Price_Unit") = v.Item(v.IndexOf("Price_Unit")).Value
                    Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                    Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value
                End Using
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the VAT code and recomputes TTC and VAT from the stored unit price. The rate is looked
    ''' up for the new code directly, because GetRate would still read the old code from the Row. A
    ''' missing VAT table or a failing lookup gives rate 0.
    ''' </summary>
    Public Property Price_CodeVAT() As Integer
        Get
            Return Row.Item2("Price_CodeVAT")
        End Get
        Set(ByVal value As Integer)
            If IsFolder Then value = 0

            Using v As ValuesDefinition = CreateValuesDefinition()
                v.Add("Price_CodeVAT", value)

                Dim r As Double = 0.0#
                Try
                    If Not mMaterials.VATs Is Nothing Then
                        r = mMaterials.VATs.GetRate(value)
                    End If
                Catch ex As Exception
                End Try
                v.Add("Price_UnitTTC", GetPrice_Rounded(Me.Price_Unit * (1 + r / 100)))
                v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - Me.Price_Unit)

                If Not mParent Is Nothing Then
                    mParent.Update(Row.Item("Code"), v)
                End If
                Row.Item("Price_CodeVAT") = v.Item(v.IndexOf("Price_CodeVAT")).Value

                Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Returns the rate for the stored VAT code, or 0 when the materials model has no VAT table.
    ''' Callers in this class wrap it in Try and use 0 on failure.
    ''' </summary>
    Public Function GetRate() As Double Implements IElementPriceRate.GetRate
        If Not mMaterials.VATs Is Nothing Then
            Return mMaterials.VATs.GetRate(Me.Price_CodeVAT)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Read-only: each price setter stores it as TTC minus unit, and folders store it as 0.
    ''' </summary>
    Public ReadOnly Property Price_UnitVAT() As Double
        Get
            Return Row.Item3("Price_UnitVAT")
        End Get
    End Property

    ''' <summary>
    ''' Sets the price including VAT and back-solves. Unit is TTC / (1 + VAT / 100); 120 at 20 gives
    ''' 100. With no production price yet, production is derived by also dividing out the margin
    ''' rate and set through Price_Production. Otherwise the margin rate is derived; unit 100 over
    ''' production 80 gives 25.
    ''' </summary>
    Public Property Price_UnitTTC() As Double
        Get
            Return Row.Item3("Price_UnitTTC")
        End Get
        Set(ByVal value As Double)
            If IsFolder Then value = 0

            Dim r As Double = 0.0#
            Try
                r = Me.GetRate
            Catch ex As Exception
            End Try

            If Me.Price_Production = 0 Then
                Me.Price_Production = GetPrice_Rounded(GetPrice_Rounded(value / (1 + r / 100)) / (1 + Me.Price_RateBen / 100))
            Else
                Using v As ValuesDefinition = CreateValuesDefinition()
                    v.Add("Price_UnitTTC", GetPrice_Rounded(value))

                    v.Add("Price_Unit", GetPrice_Rounded(v.Item(v.IndexOf("Price_UnitTTC")).ToDouble / (1 + r / 100)))
                    v.Add("Price_UnitVAT", v.Item(v.IndexOf("Price_UnitTTC")).ToDouble - v.Item(v.IndexOf("Price_Unit")).ToDouble)
                    v.Add("Price_RateBen", GetRate_Rounded(((v.Item(v.IndexOf("Price_Unit")).ToDouble / Me.Price_Production) - 1) * 100))

                    If Not mParent Is Nothing Then
                        mParent.Update(Row.Item("Code"), v)
                    End If
                    Row.Item("Price_RateBen") = v.Item(v.IndexOf("Price_RateBen")).Value

                    Row.Item("Price_Unit") = v.Item(v.IndexOf("Price_Unit")).Value
                    Row.Item("Price_UnitTTC") = v.Item(v.IndexOf("Price_UnitTTC")).Value
                    Row.Item("Price_UnitVAT") = v.Item(v.IndexOf("Price_UnitVAT")).Value
                End Using
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rounded with the rate rounding rule; folders get 0.
    ''' </summary>
    Public Property BuildingContract_Weighting() As Double
        Get
            Return Row.Item3("BuildingContract_Weighting")
        End Get
        Set(ByVal value As Double)
            If IsFolder Then value = 0

            value = GetRate_Rounded(value)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "BuildingContract_Weighting", value)
            End If
            Row.Item("BuildingContract_Weighting") = value
        End Set
    End Property

    ''' <summary>
    ''' Stores a quantity formula and its evaluated result. An empty formula gives quantity 0;
    ''' otherwise the Formula class computes it and the result is rounded by this work's unit.
    ''' Folders get an empty formula. Evaluation happens before any update, so if Calcul throws
    ''' nothing is stored.
    ''' </summary>
    Public Property Formula() As String
        Get
            Return Row.Item("Formula")
        End Get
        Set(ByVal value As String)
            If IsFolder Then value = ""

            Using v As ValuesDefinition = CreateValuesDefinition()
                v.Add("Formula", value)
                Dim Qty As Double = 0
                If Len(value) = 0 Then
                    v.Add("Quantity_Formula", 0#)
                Else
                    Dim f As New Formula(value)
                    f.Calcul()
                    Qty = GetQuantity_Rounded(f.Value)
                End If
                v.Add("Quantity_Formula", Qty)

                If Not mParent Is Nothing Then
                    mParent.Update(Row.Item("Code"), v)
                End If

                Row.Item("Formula") = v.Item(v.IndexOf("Formula")).Value
                Row.Item("Quantity_Formula") = v.Item(v.IndexOf("Quantity_Formula")).Value
            End Using
        End Set
    End Property

    Public ReadOnly Property Quantity_Formula() As Double
        Get
            Return Row.Item3("Quantity_Formula")
        End Get
    End Property

    ''' <summary>
    ''' Stored as given without rounding; folders get 0.
    ''' </summary>
    Public Property Quantity_Multiple() As Double
        Get
            Return Row.Item3("Quantity_Multiple")
        End Get
        Set(ByVal value As Double)
            If IsFolder Then value = 0

            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Quantity_Multiple", value)
            End If
            Row.Item("Quantity_Multiple") = value
        End Set
    End Property

    ''' <summary>
    ''' Re-prices each work returned by Keys2 for this code in the works-link table by reassigning
    ''' its own Price_Purchase. This runs that work's full setter: contractor override, a rollup
    ''' that reads this work's new prices, and its own UpdatePriceLinked, so the change climbs level
    ''' by level. Requires a parent, which both callers check.
    ''' </summary>
    Private Sub UpdatePriceLinked()
        Dim k() As String = Parent.sDataWorksLink.Keys2(Code)
        If Not k Is Nothing Then
            For i As Integer = 0 To k.Length - 1
                Dim w As WorkDefinition = Parent.Item(k(i))
                w.Price_Purchase = w.Price_Purchase
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies a new Price_RateFG onto every works-link row whose CodeWork is this work and whose
    ''' Price_RateFG_FromWork flag is True, in one Updates call. Rows without the flag keep their
    ''' own rate. Errors are ignored, so a failure here does not stop the rate change itself.
    ''' </summary>
    Private Sub UpdatePriceOfLinks(ByVal value As Double)
        Using w As FiltersDefinition = New FiltersDefinition(CType(Parent.sDataWorksLink, ITable).Columns)
            w.Add(FilterCondition.And, "CodeWork", FilterOperator.Equal, Code)
            w.Add(FilterCondition.And, "Price_RateFG_FromWork", FilterOperator.Equal, True)

            Using v As ValuesDefinition = New ValuesDefinition(CType(Parent.sDataWorksLink, ITable).Columns)
                v.Add("Price_RateFG", value)

                Try
                    Parent.sDataWorksLink.Updates(w, v)
                Catch ex As Exception

                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Depth of the code, computed by Generals.GetLevelCode with the parent's delimiter; -1 marks a
    ''' detached work.
    ''' </summary>
    Public Function GetLevel() As Integer Implements ObvaNex.Library.IElementCode.GetLevel
        If mParent Is Nothing Then Return -1
        Return Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

    ''' <summary>
    ''' The three rounding helpers defer to the materials plugin. Quantity rounding also depends on
    ''' the Row's Unit, so changing Unit changes how quantities are rounded.
    ''' </summary>
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mMaterials.Plugin.ArroundPrice.GetRounded(Value)
    End Function

    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        Return mMaterials.Plugin.ArroundRate.GetRounded(Value)
    End Function

    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        Return mMaterials.Plugin.ArroundQuantity.GetRounded(Value, Row.Item("Unit"))
    End Function

    ''' <summary>
    ''' Returns a batch bound to the parent table's columns when attached; a detached work gets an
    ''' unbound batch, whose values are only copied back into the Row.
    ''' </summary>
    Private Function CreateValuesDefinition() As ValuesDefinition
        If mParent Is Nothing Then Return New ValuesDefinition
        Return New ValuesDefinition(CType(mParent.sData, ITable).Columns)
    End Function

    ''' <summary>
    ''' Owning collection; Nothing for a work created by the detached constructor. When it is
    ''' Nothing, store updates, folder checks, the contractor override and link re-pricing are all
    ''' skipped.
    ''' </summary>
    Private mParent As WorksDefinition
    ''' <summary>
    ''' Materials root, set by both constructors; it supplies the VAT rates and the rounding plugin.
    ''' </summary>
    Private mMaterials As Materials_Class

    ''' <summary>
    ''' Backing record for every property: code, texts, flags, prices and quantities all live here.
    ''' </summary>
    Private Row As Row
    ''' <summary>
    ''' Link collections; each is Nothing when detached or when its construction failed.
    ''' </summary>
    Private mWorksLink As Work_Works_Links
    Private mArticlesLink As Work_Articles_Links
    Private mContractorsLink As Work_Contractors_Links
    Private mTechnicalSpecificationsLink As Work_TechnicalSpecifications_Links

    ''' <summary>
    ''' Set by the field initializer before either constructor body runs, so CheckRow and the Unit
    ''' setter can rely on it.
    ''' </summary>
    Private default_Unit As String = Translator.GetDefaultUnit()
End Class
