' Wraps one stored link between a work and one of its sub-works, holding the link's values in a
' Row: the sub-work code, a rate, whether that rate follows the sub-work, and a quantity. A link
' is either attached to a Work_Works_Links parent or detached with only a Materials_Class. An
' attached link's setters write to the shared link table through the parent first, then to the
' local row, and then make the owning work recompute. A detached link only rounds and changes its
' own row. Every constructor ends with CheckRow, so the three value columns are always present.
Imports ObvaNex.Library

<ComClass()> Public Class Work_Works_Link
    Implements IDisposable

    ''' <summary>
    ''' These defaults apply only when a row lacks the column, so a new link starts with rate 0, the
    ''' rate following the sub-work, and quantity 0.
    ''' </summary>
    Private Const default_Price_RateFG As Double = 0
    Private Const default_Price_RateFG_FromWork As Boolean = True
    Private Const default_Quantity As Double = 0

    Private Row As ObvaNex.Library.Row
    Private mParent As Work_Works_Links
    ''' <summary>
    ''' Used only to reach the plugin's rounding rules. Attached constructors reach it through three
    ''' Parent steps: links, then work, then works collection, then materials.
    ''' </summary>
    Friend ReadOnly mMaterials As Materials_Class

    ''' <summary>
    ''' Keeps the given row's own values and only fills missing defaults. Because Dispose disposes
    ''' Row, disposing this link also disposes the row the caller passed in.
    ''' </summary>
    Public Sub New(ByRef Parent As Work_Works_Links, ByRef Row As ObvaNex.Library.Row)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Parent")
        End If
        If Row Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Row")
        End If
        If Len(Row("Code")) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Code")
        End If
        If Len(Row("CodeWork")) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "CodeWork")
        End If
        mParent = Parent
        mMaterials = mParent.Parent.Parent.Parent
        Me.Row = Row
        CheckRow()
    End Sub

    ''' <summary>
    ''' Detached form with no parent. Work_Works_Links.Add(CodeWork) uses it to build a link before
    ''' the link is stored.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByVal CodeWork As String)
        If Len(Code) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Code")
        End If
        If Len(CodeWork) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "CodeWork")
        End If
        If Materials Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Materials")
        End If
        mMaterials = Materials
        mParent = Nothing

        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeWork", CodeWork)
        CheckRow()
    End Sub

    ''' <summary>
    ''' Copies every InitialValues entry except Code and CodeWork, so the key arguments always win,
    ''' and the copied values are not rounded. For example, {Code:"X", Quantity:2} with Code "A"
    ''' gives Code "A", Quantity 2, Price_RateFG 0 and Price_RateFG_FromWork True.
    ''' </summary>
    Public Sub New(ByRef Parent As Work_Works_Links, ByVal Code As String, ByVal CodeWork As String, ByRef InitialValues As ObvaNex.Library.ValuesDefinition)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Parent")
        End If
        If Len(Code) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Code")
        End If
        If Len(CodeWork) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "CodeWork")
        End If
        mParent = Parent
        mMaterials = mParent.Parent.Parent.Parent
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeWork", CodeWork)

        If Not InitialValues Is Nothing Then
            Dim ListName As String() = InitialValues.Keys
            For i As Integer = 0 To InitialValues.Count - 1
                If ListName(i) <> "Code" And ListName(i) <> "CodeWork" Then
                    Me.Row.Add(ListName(i), InitialValues(InitialValues.IndexOf(ListName(i))).Value)
                End If
            Next
        End If
        CheckRow()
    End Sub

    ''' <summary>
    ''' Same as the previous constructor, but the values are read by name from a Row.
    ''' </summary>
    Public Sub New(ByRef Parent As Work_Works_Links, ByVal Code As String, ByVal CodeWork As String, ByRef InitialValues As ObvaNex.Library.Row)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Parent")
        End If
        If Len(Code) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Code")
        End If
        If Len(CodeWork) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "CodeWork")
        End If
        mParent = Parent
        mMaterials = mParent.Parent.Parent.Parent
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeWork", CodeWork)

        If Not InitialValues Is Nothing Then
            Dim ListName As String() = InitialValues.Keys
            For i As Integer = 0 To InitialValues.Count - 1
                If ListName(i) <> "Code" And ListName(i) <> "CodeWork" Then
                    Me.Row.Add(ListName(i), InitialValues(ListName(i)))
                End If
            Next
        End If
        CheckRow()
    End Sub

    ''' <summary>
    ''' After this call Row is Nothing, so any property access on the link fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Me.Row Is Nothing Then
            Me.Row.Dispose()
            Me.Row = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs after the row is filled, so values already given are never overwritten.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Price_RateFG") Then Row.Add3("Price_RateFG", default_Price_RateFG)
        If Not Row.ContainsKey("Price_RateFG_FromWork") Then Row.Add4("Price_RateFG_FromWork", default_Price_RateFG_FromWork)
        If Not Row.ContainsKey("Quantity") Then Row.Add3("Quantity", default_Quantity)
    End Sub

    Public ReadOnly Property Parent() As Work_Works_Links
        Get
            Return mParent
        End Get
    End Property

    Public Function GetRow() As ObvaNex.Library.Row
        Return Row
    End Function

    Public ReadOnly Property Code() As String
        Get
            Return Row.Item1("Code")
        End Get
    End Property

    Public ReadOnly Property CodeWork() As String
        Get
            Return Row("CodeWork")
        End Get
    End Property

    ''' <summary>
    ''' When attached, the table is updated before the local row. If the table update throws, for
    ''' example because the table is read-only, the row keeps its old value.
    ''' </summary>
    Public Property Price_RateFG() As Double
        Get
            Return Row.Item3("Price_RateFG")
        End Get
        Set(ByVal value As Double)
            If Not mParent Is Nothing Then
                ' While the rate follows the sub-work, an assignment on an attached link is
                ' silently ignored, so Price_RateFG_FromWork must be set to False first. A
                ' detached link accepts the value.
                If Me.Price_RateFG_FromWork Then Exit Property
                value = GetRate_Rounded(value)
                mParent.Update(Row("CodeWork"), "Price_RateFG", value)
            Else
                value = GetRate_Rounded(value)
            End If
            Row("Price_RateFG") = value
            If Not mParent Is Nothing Then
                ' Assigning the property to itself runs the work's setter with an unchanged value,
                ' so whatever that setter does after a change also runs here.
                mParent.Parent.Price_PurchaseNotUpdateByContractor = mParent.Parent.Price_PurchaseNotUpdateByContractor
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning the flag on copies the sub-work's current rate into the table and the row in one
    ''' update. Turning it off keeps the last rate. A detached link changes only its flag.
    ''' </summary>
    Public Property Price_RateFG_FromWork() As Boolean
        Get
            Return Row.Item4("Price_RateFG_FromWork")
        End Get
        Set(ByVal value As Boolean)
            Using Updates As ObvaNex.Library.ValuesDefinition = CreateValuesDefinition()
                Updates.Add("Price_RateFG_FromWork", value)
                If Not Parent Is Nothing Then
                    If value Then
                        ' Parent.Parent.Parent is the works collection, indexed here by CodeWork.
                        ' This gives the sub-work itself, whose rate is copied.
                        Updates.Add("Price_RateFG", Parent.Parent.Parent(Row("CodeWork")).Price_RateFG)
                    End If
                    Parent.Update(Row("CodeWork"), Updates)
                End If
                ' The row is filled from the same Updates that were sent, so the row matches the
                ' table.
                Row("Price_RateFG_FromWork") = Updates(Updates.IndexOf("Price_RateFG_FromWork")).Value
                If Updates.IndexOf("Price_RateFG") >= 0 Then
                    Row("Price_RateFG") = Updates(Updates.IndexOf("Price_RateFG")).Value
                End If
                If Not Parent Is Nothing Then
                    Parent.Parent.Price_PurchaseNotUpdateByContractor = Parent.Parent.Price_PurchaseNotUpdateByContractor
                End If
            End Using
        End Set
    End Property

    ''' <summary>
    ''' The value is rounded before any store. When attached, the parent's table is written first
    ''' and the work recomputes last, in the same order as Price_RateFG.
    ''' </summary>
    Public Property Quantity() As Double
        Get
            Return Row.Item3("Quantity")
        End Get
        Set(ByVal value As Double)
            value = GetQuantity_Rounded(value)
            If Not mParent Is Nothing Then
                mParent.Update(Row("CodeWork"), "Quantity", value)
            End If
            Row("Quantity") = value
            If Not mParent Is Nothing Then
                mParent.Parent.Price_PurchaseNotUpdateByContractor = mParent.Parent.Price_PurchaseNotUpdateByContractor
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rate and quantity use two different plugin rules, ArroundRate and ArroundPrice, so changing
    ''' one does not change the other.
    ''' </summary>
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        Return mMaterials.Plugin.ArroundRate.GetRounded(Value)
    End Function

    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        Return mMaterials.Plugin.ArroundPrice.GetRounded(Value)
    End Function

    ''' <summary>
    ''' An attached link gets a definition built on the link table's columns. A detached link gets
    ''' an empty definition.
    ''' </summary>
    Private Function CreateValuesDefinition() As ObvaNex.Library.ValuesDefinition
        If mParent Is Nothing Then Return New ObvaNex.Library.ValuesDefinition
        Return New ObvaNex.Library.ValuesDefinition(mParent.sData.Columns)
    End Function

End Class
