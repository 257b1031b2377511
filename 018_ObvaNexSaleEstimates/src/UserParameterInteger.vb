' Wraps one integer-valued user parameter stored in a Library.Row, either adopted from an owning
' UserParameters collection or built detached for a SaleEstimates_Class. The detached constructor
' copies a template row's extra keys and then runs CheckRow, which only adds keys still missing.
' Every setter first calls the parent's Update when a parent exists and then writes the local row,
' so both stay in step. Value is clamped into Minimum and Maximum when written, and it follows
' either bound that moves past it.
Imports ObvaNex.Library

Partial Public Class UserParameterInteger
    Implements IUserParameter

    ''' <summary>
    ''' Defaults used by CheckRow for keys that neither the template nor the constructor supplied; a
    ''' bare detached parameter therefore ranges from -99999 to 99999.
    ''' </summary>
    Friend Const default_Value As String = ""
    Friend Const default_Min As Integer = -99999
    Friend Const default_Max As Integer = 99999
    Friend Const default_Format As String = "# ##0"
    Friend Const default_List As String = ""

    ''' <summary>
    ''' Estimate set whose parameter keys and article delimiter decide IsFolder.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates_Class

    ''' <summary>
    ''' Holds every property; when adopted from the collection this is the collection's own row
    ''' object, not a separate one.
    ''' </summary>
    Private mRow As Library.Row

    ''' <summary>
    ''' Accepts an existing collection row without running CheckRow, so missing keys are not filled
    ''' in here.
    ''' </summary>
    Public Sub New(ByRef Parent As UserParameters,
                   ByRef Row As Library.Row)

        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Code")
        ' A row of any other TypeValue is refused, using the null-parameter message with
        ' "TypeValue" as its argument.
        If Row.Item("TypeValue") <> Library.TreeViewParameters.FIELD_TYPE.VALOR_INTEIRO Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "TypeValue")

        mParent = Parent
        ' The estimate set comes from the collection's Parent so that IsFolder can consult it.
        mSaleEstimates = Parent.Parent

        mRow = Row

    End Sub

    ''' <summary>
    ''' Creates a parameter with no parent: Update is never called, GetLevel gives -1 and
    ''' GetCodeProperty gives Nothing.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class,
                   ByVal Code As String,
                   ByRef CopyFromRow As Library.Row)

        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Code")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "SaleEstimates")

        mSaleEstimates = SaleEstimates

        mParent = Nothing

        mRow = New Library.Row
        mRow.Add1("Code", Code)
        mRow.Add2("TypeValue", Library.TreeViewParameters.FIELD_TYPE.VALOR_INTEIRO)

        If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Keys As String() = CopyFromRow.Keys
            For k As Integer = 0 To Keys.Length - 1
                ' The template may not replace the code just given or the fixed integer type.
                If Keys(k) <> "Code" AndAlso Keys(k) <> "TypeValue" Then
                    mRow.Add(Keys(k), CopyFromRow.Item(Keys(k)))
                End If
            Next
        End If

        ' Runs after the copy so that copied keys are kept and only the rest get defaults, e.g. a
        ' template with Minimum 0 keeps 0 while Maximum becomes 99999.
        CheckRow()

    End Sub

    ''' <summary>
    ''' Also disposes a row that came from the collection through the first constructor; properties
    ''' read afterwards find a Nothing row.
    ''' </summary>
    Public Sub Dispose() Implements IUserParameter.Dispose
        If mRow IsNot Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckRow()

        If mRow.ContainsKey("Value") = False Then mRow.Add1("Value", default_Value)
        If mRow.ContainsKey("Minimum") = False Then mRow.Add2("Minimum", default_Min)
        If mRow.ContainsKey("Maximum") = False Then mRow.Add2("Maximum", default_Max)
        If mRow.ContainsKey("Format") = False Then mRow.Add1("Format", default_Format)
        If mRow.ContainsKey("List") = False Then mRow.Add1("List", default_List)

    End Sub

    Public ReadOnly Property IsFolder As Boolean Implements IUserParameter.IsFolder

        Get
            If mSaleEstimates Is Nothing Then Return False

            ' Decided by Library.Generals.IsFolder from all parameter keys, this code and the
            ' articles' delimiter; False when there is no estimate set.
            Return Library.Generals.IsFolder(mSaleEstimates.UserParameters.Keys,
                                             mRow.Item("Code"),
                                             mSaleEstimates.Articles.CodeDelimitation)
        End Get

    End Property

    Public ReadOnly Property Parent As Object Implements IUserParameter.Parent
        Get
            Return mParent
        End Get
    End Property


    Public ReadOnly Property Code As String Implements IUserParameter.Code
        Get
            Return mRow.Item("Code")
        End Get
    End Property

    ''' <summary>
    ''' Interface callers pass an Object, which CInt converts before it goes through the clamping
    ''' Value setter.
    ''' </summary>
    Private Property IUserParameter_Value As Object Implements IUserParameter.Value
        Get
            Return Value
        End Get
        Set(value As Object)
            Me.Value = CInt(value)
        End Set
    End Property

    Property Value As Integer
        Get
            Return mRow.Item2("Value")
        End Get
        Set(value As Integer)
            ' The value is normalised by GetInteger and then clamped, e.g. 120000 is stored as
            ' 99999 and -150000 as -99999 under the default bounds.
            value = Library.Generals.GetInteger(value)
            If value > mRow.Item2("Maximum") Then value = mRow.Item2("Maximum")
            If value < mRow.Item2("Minimum") Then value = mRow.Item2("Minimum")
            ' The parent is told the clamped number before the local row changes.
            If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Value", value)
            mRow.Item("Value") = value
        End Set
    End Property

    ReadOnly Property TypeValue As Library.TreeViewParameters.FIELD_TYPE Implements IUserParameter.TypeValue
        Get
            Return Library.TreeViewParameters.FIELD_TYPE.VALOR_INTEIRO
        End Get
    End Property

    Public Property Minimum As Integer
        Get
            Return mRow.Item2("Minimum")
        End Get
        Set(ByVal value As Integer)
            ' A Minimum above the current value also raises the value, e.g. value 3 with Minimum 7
            ' gives two Updates and a stored value of 7; the new Minimum is not checked against
            ' Maximum.
            If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Minimum", value)
            mRow.Item("Minimum") = value
            If mRow.Item2("Value") < value Then
                If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Value", value)
                mRow.Item("Value") = value
            End If
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return mRow.Item2("Maximum")
        End Get
        Set(ByVal value As Integer)
            ' A Maximum below the current value also lowers the value, e.g. value 200 with Maximum
            ' 150 stores 150 in both places.
            If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Maximum", value)
            mRow.Item("Maximum") = value
            If mRow.Item2("Value") > value Then
                If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Value", value)
                mRow.Item("Value") = value
            End If
        End Set
    End Property

    Public Property Format As String
        Get
            Return mRow.Item1("Format")
        End Get
        Set(ByVal value As String)
            ' Stored unchecked; it takes effect only in GetValueFormated.
            If mParent IsNot Nothing Then mParent.Update(mRow.Item("Code"), "Format", value)
            mRow.Item("Format") = value
        End Set
    End Property

    Public Function GetCodeProperty() As Library.Code Implements IUserParameter.GetCodeProperty
        ' Without a parent there is nothing to look the code up in, so Nothing is returned.
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(mRow.Item("Code"))
    End Function

    Public Function GetLevel() As Integer Implements IUserParameter.GetLevel
        ' Depth of the code under the parent's delimiter, or -1 when detached.
        If mParent Is Nothing Then Return -1
        Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

    ''' <summary>
    ''' Hands out the live row; writes made through it skip clamping and Update.
    ''' </summary>
    Public Function GetRow() As Library.Row Implements IUserParameter.GetRow
        Return mRow
    End Function

    Public Function GetValueFormated() As String

        Dim Format As String = Me.Format
        ' A non-empty Format goes through Strings.Format, and an empty one returns the Integer
        ' through VB's implicit conversion to String.
        If Format.Length > 0 Then Return Strings.Format(Value, Format)
        Return Value

    End Function

End Class
