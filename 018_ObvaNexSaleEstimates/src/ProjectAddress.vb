Imports ObvaNex.Library

''' <summary>
''' Project identity and address fields stored in the parent's row. Each getter returns its default
''' constant when the column is missing from the row.
''' </summary>
<ComClass()>
Public NotInheritable Class ProjectAddress
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Every getter and setter goes through this parent: values are read from and cached in its
    ''' mRow, and written to its sData store under its Code. It is set only by the constructor and
    ''' cleared by Dispose.
    ''' </summary>
    Private mParent As GeneralitiesDefinition

    ''' <summary>
    ''' A getter falls back to one of these constants only when its column key is absent from the
    ''' row, not when the key is present with no value.
    ''' </summary>
    Private Const default_Address As String = ""
    Private Const default_PostalCode As String = ""
    Private Const default_City As String = ""
    Private Const default_State As String = ""
    Private Const default_Country As String = ""
#End Region

#Region "New or Finalize"
    ''' <summary>
    ''' A Nothing parent throws ExceptionTranslated naming "Parent" before any field is set. The
    ''' argument is only read, so passing it ByRef does not let this constructor change the caller's
    ''' variable.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneralitiesDefinition)
        MyBase.New()
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Parent")
        mParent = Parent
    End Sub

    ''' <summary>
    ''' Only the reference to the parent is dropped; the parent itself is not disposed. After this
    ''' call Parent returns Nothing and every other property throws NullReferenceException, since
    ''' each dereferences mParent without a check.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public ReadOnly Property Parent() As GeneralitiesDefinition
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Name has no default of its own and reuses default_Address.
    ''' </summary>
    Public Property Name() As String
        Get
            ' CStr converts whatever the row holds under the key; a stored value with no string
            ' conversion throws InvalidCastException here instead of falling back to the default.
            If Not mParent.mRow.ContainsKey("Project_Name") Then Return default_Address
            Return CStr(mParent.mRow.Item("Project_Name"))
        End Get
        Set(ByVal Value As String)
            ' The store is written before the cached row. If the store update throws, the cached
            ' value stays unchanged. Every setter follows this order.
            mParent.sData.Update(mParent.Code, "Project_Name", Value)
            mParent.mRow.Item("Project_Name") = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            If Not mParent.mRow.ContainsKey("Project_Address") Then Return default_Address
            Return CStr(mParent.mRow.Item("Project_Address"))
        End Get
        Set(ByVal Value As String)
            ' The column name passed to the store and to the row must stay identical, or the store
            ' and the cache would hold the value under different keys.
            mParent.sData.Update(mParent.Code, "Project_Address", Value)
            mParent.mRow.Item("Project_Address") = Value
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            If Not mParent.mRow.ContainsKey("Project_PostalCode") Then Return default_PostalCode
            Return CStr(mParent.mRow.Item("Project_PostalCode"))
        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Project_PostalCode", Value)
            mParent.mRow.Item("Project_PostalCode") = Value
        End Set
    End Property

    Public Property City() As String
        Get
            If Not mParent.mRow.ContainsKey("Project_City") Then Return default_City
            Return CStr(mParent.mRow.Item("Project_City"))
        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Project_City", Value)
            mParent.mRow.Item("Project_City") = Value
        End Set
    End Property

    Public Property State() As String
        Get
            If Not mParent.mRow.ContainsKey("Project_State") Then Return default_State
            Return CStr(mParent.mRow.Item("Project_State"))
        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Project_State", Value)
            mParent.mRow.Item("Project_State") = Value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to default_State, the same default as State.
    ''' </summary>
    Public Property State_Name() As String
        Get
            ' Project_State_Name is a column of its own, separate from Project_State; setting
            ' State leaves State_Name untouched, and the reverse.
            If Not mParent.mRow.ContainsKey("Project_State_Name") Then Return default_State
            Return CStr(mParent.mRow.Item("Project_State_Name"))
        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Project_State_Name", Value)
            mParent.mRow.Item("Project_State_Name") = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            If Not mParent.mRow.ContainsKey("Project_Country") Then Return default_Country
            Return CStr(mParent.mRow.Item("Project_Country"))
        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Project_Country", Value)
            mParent.mRow.Item("Project_Country") = Value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to default_Country, the same default as Country.
    ''' </summary>
    Public Property Country_Name() As String
        Get
            ' Likewise Project_Country_Name is kept apart from Project_Country, and each setter
            ' writes only its own column to the store and the row.
            If Not mParent.mRow.ContainsKey("Project_Country_Name") Then Return default_Country
            Return CStr(mParent.mRow.Item("Project_Country_Name"))
        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Project_Country_Name", Value)
            mParent.mRow.Item("Project_Country_Name") = Value
        End Set
    End Property

End Class
