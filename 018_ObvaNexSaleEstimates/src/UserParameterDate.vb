' Holds one date-valued user parameter whose state lives in a Library.Row keyed by Code,
' TypeValue, Value, Minimum, Maximum, Format and List. The first constructor wraps a row supplied
' by a UserParameters parent. The second builds a detached row from a code and a template row,
' then fills missing keys through CheckRow. When mParent is set, the Value, Minimum, Maximum and
' Format setters call mParent.Update before writing the row, so the parent's copy changes first.
' The range setters also move Value back inside the new bound.
Imports ObvaNex.Library.TreeViewParameters
Imports ObvaNex.Library.Translation

Partial Public Class UserParameterDate : Implements IDisposable, IUserParameter

    Friend Const default_Value As String = ""
    Friend Const default_Format As String = ""
    Friend Const default_List As String = ""
    ''' <summary>
    ''' Set once by either constructor. IsFolder reads its UserParameters keys and Articles
    ''' delimiter from it.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates_Class
    Private mRow As Library.Row

#Region "  Constructors  "

    ''' <summary>
    ''' mRow refers to the same row object as the caller's. CheckRow is not called here, so absent
    ''' Minimum or Maximum keys are covered only by the getters' catch fallbacks.
    ''' </summary>
    Public Sub New(ByRef Parent As UserParameters, ByRef Row As Library.Row)
        If Parent Is Nothing Then
            Throw New Library.ExceptionTranslated(Message.ERR_0_Value_Null, "Parent")
        End If
        If Row Is Nothing Then
            Throw New Library.ExceptionTranslated(Message.ERR_0_Value_Null, "Row")
        End If
        If Len(Row("Code")) = 0 Then
            Throw New Library.ExceptionTranslated(Message.ERR_0_Value_Null, "Code")
        End If
        ' Only rows already typed as Date are accepted.
        If Row("TypeValue") <> FIELD_TYPE.Date Then
            Throw New Library.ExceptionTranslated(Message.ERR_0_Invalid, "TypeValue")
        End If
        mParent = Parent
        mSaleEstimates = Parent.Parent
        mRow = Row
    End Sub

    ''' <summary>
    ''' Detached form: mParent stays Nothing, so setters touch only the local row, GetCodeProperty
    ''' returns Nothing and GetLevel returns -1.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByRef CopyFromRow As Library.Row)
        If Len(Code) = 0 Then
            Throw New Library.ExceptionTranslated(Message.ERR_0_Value_Null, "Code")
        End If
        If SaleEstimates Is Nothing Then
            Throw New Library.ExceptionTranslated(Message.ERR_0_Value_Null, "SaleEstimates")
        End If
        mSaleEstimates = SaleEstimates
        mParent = Nothing
        mRow = New Library.Row
        mRow.Add1("Code", Code)
        mRow.Add2("TypeValue", FIELD_TYPE.Date)
        ' Every template key except Code and TypeValue is copied, so the given code and the Date
        ' type always win. A template holding Code "A" and Format "dd/MM" gives the new code with
        ' Format "dd/MM".
        If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Ks() As String = CopyFromRow.Keys
            Dim I As Integer
            For I = 0 To Ks.Length - 1
                If Ks(I) <> "Code" AndAlso Ks(I) <> "TypeValue" Then mRow.Add(Ks(I), CopyFromRow.Item(Ks(I)))
            Next
        End If
        ' Runs after the copy, so only keys the template lacked receive defaults.
        CheckRow()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposes whichever row is held, including one passed in by the first constructor.
        If mRow IsNot Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckRow()
        If Not mRow.ContainsKey("Value") Then mRow.Add1("Value", default_Value)
        If Not mRow.ContainsKey("Minimum") Then mRow.Add1("Minimum", Date.MinValue)
        If Not mRow.ContainsKey("Maximum") Then mRow.Add1("Maximum", Date.MaxValue)
        If Not mRow.ContainsKey("Format") Then mRow.Add1("Format", default_Format)
        If Not mRow.ContainsKey("List") Then mRow.Add1("List", default_List)
    End Sub

#End Region

    Public ReadOnly Property IsFolder() As Boolean Implements IUserParameter.IsFolder
        Get
            If mSaleEstimates Is Nothing Then Return False
            Return Library.Generals.IsFolder(mSaleEstimates.UserParameters.Keys, mRow("Code"), mSaleEstimates.Articles.CodeDelimitation)
        End Get
    End Property

    Public ReadOnly Property Parent() As Object Implements IUserParameter.Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IUserParameter.Code
        Get
            Return mRow("Code")
        End Get
    End Property

    Private Property IUserParameter_Value() As Object Implements IUserParameter.Value
        Get
            Return Value
        End Get
        Set(ByVal value As Object)
            ' CDate runs before clamping, so a value that cannot convert throws here and the row
            ' is left unchanged.
            Me.Value = CDate(value)
        End Set
    End Property

    Public Property Value() As Date
        Get
            ' If the stored value cannot be read as a Date, the catch stores the current time, in
            ' the parent too when attached, and returns it.
            Try
                Return mRow("Value")
            Catch ex As Exception
                If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Value", Now)
                mRow("Value") = Now
                Return mRow("Value")
            End Try
        End Get
        Set(ByVal value As Date)
            ' Maximum is applied before Minimum. Range 1–31 Jan with input 15 Feb stores 31 Jan;
            ' if Minimum exceeds Maximum, Minimum wins.
            If value > Maximum Then value = Maximum
            If value < Minimum Then value = Minimum
            If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Value", value)
            mRow("Value") = value
        End Set
    End Property

    Public ReadOnly Property TypeValue() As FIELD_TYPE Implements IUserParameter.TypeValue
        Get
            Return FIELD_TYPE.Date
        End Get
    End Property

    Public Property Minimum() As Date
        Get
            ' A missing or unreadable bound reads as Date.MinValue, leaving the lower end
            ' unconstrained.
            Try
                Return mRow("Minimum")
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Get
        Set(ByVal value As Date)
            If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Minimum", value)
            mRow("Minimum") = value
            ' Raising the floor drags Value up: Value 5 Jan, new Minimum 10 Jan gives Value 10
            ' Jan. Maximum is not compared, so the bounds may cross.
            If Me.Value < value Then
                If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Value", value)
                mRow("Value") = value
            End If
        End Set
    End Property

    Public Property Maximum() As Date
        Get
            Try
                Return mRow("Maximum")
            Catch ex As Exception
                ' A missing or unreadable bound reads as Date.MaxValue.
                Return Date.MaxValue
            End Try
        End Get
        Set(ByVal value As Date)
            If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Maximum", value)
            mRow("Maximum") = value
            ' Mirror of the Minimum setter: lowering the ceiling below Value pulls Value down to
            ' it.
            If Me.Value > value Then
                If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Value", value)
                mRow("Value") = value
            End If
        End Set
    End Property

    Public Property Format() As String
        Get
            Return mRow.Item1("Format")
        End Get
        Set(ByVal value As String)
            If mParent IsNot Nothing Then mParent.Update(mRow("Code"), "Format", value)
            mRow.Item1("Format") = value
        End Set
    End Property

    Public Function GetCodeProperty() As Library.Code Implements IUserParameter.GetCodeProperty
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(mRow("Code"))
    End Function

    Public Function GetLevel() As Integer Implements IUserParameter.GetLevel
        ' -1 marks a detached parameter with no delimiter to count levels by.
        If mParent Is Nothing Then Return -1
        Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

    Public Function GetRow() As Library.Row Implements IUserParameter.GetRow
        Return mRow
    End Function

    Public Function GetValueFormated() As String
        Dim Format As String = Me.Format
        ' A non-empty pattern such as "dd/MM/yyyy" goes through Strings.Format. Otherwise the Date
        ' is implicitly converted to a string.
        If Format.Length > 0 Then Return Strings.Format(Value, Format)
        Return Value
    End Function

End Class
