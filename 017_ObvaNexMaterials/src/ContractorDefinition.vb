Option Strict Off
Option Explicit On

<ComClass()>
Partial Public Class ContractorDefinition
    Implements ObvaNex.Library.IElementCode

    Private mParent As ContractorsDefinition
    Private Row As ObvaNex.Library.Row

    ''' <summary>
    '''  Contractor definiton Ctor with a Row
    ''' </summary>
    ''' <param name="Parent">Collection parent</param>
    ''' <param name="Row">Row where storage information</param>
    Public Sub New(ByRef Parent As ContractorsDefinition, ByRef Row As ObvaNex.Library.Row)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Stop_ParameterATNull, "Parent")
        End If
        If Row Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Stop_ParameterATNull, "Row")
        End If
        ' Len of Nothing is 0, so a missing or empty Code is rejected the same way.
        If Len(Row("Code")) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.Stop_ParameterATNull, "Code")
        End If

        mParent = Parent
        Me.Row = Row
        Me.CheckRow()
    End Sub

    ''' <summary>
    '''  Contractor definiton Ctor without a Row
    ''' </summary>
    ''' <param name="Materials">Collection parent</param>
    ''' <param name="Code">Unique code key</param>
    ''' <param name="CopyFromRow">Initialization information</param>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByRef CopyFromRow As ObvaNex.Library.Row)
        If Len(Code) = 0 Then
            Throw New ExceptionTranslated(Translation.Message.Stop_ParameterATNull, "Code")
        End If
        If Materials Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Stop_ParameterATNull, "Materials")
        End If

        ' A record built this way starts detached. Setters change only the row, IsFolder is
        ' False, GetLevel returns -1 and GetCodeProperty returns Nothing.
        mParent = Nothing
        Row = New ObvaNex.Library.Row
        Row.Add1("Code", Code)

        If Not CopyFromRow Is Nothing Then
            If CopyFromRow.Count > 0 Then
                Dim Key() As String = CopyFromRow.Keys
                Dim i As Integer

                For i = 0 To Key.Length - 1
                    ' Code is skipped so the key passed in Code stays the record's code, even
                    ' when CopyFromRow carries a different one.
                    If Key(i) <> "Code" Then
                        Row.Add(Key(i), CopyFromRow(Key(i)))
                    End If
                Next
            End If
        End If

        Me.CheckRow()
    End Sub

    ''' <summary>
    ''' After Dispose the row is Nothing, so any property or method that reads the row will
    ''' fail.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not Row Is Nothing Then
            Row.Dispose()
            Row = Nothing
        End If

        mParent = Nothing

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds every expected field that is missing, leaving existing values untouched. Both
    ''' constructors call it, so the getters can read any field without checking for it first.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Reference") Then Row.Add1("Reference", "")
        ' The visibility flags default to False and every text field defaults to an empty
        ' string.
        If Not Row.ContainsKey("Hidden") Then Row.Add4("Hidden", False)
        If Not Row.ContainsKey("HiddenCode") Then Row.Add4("HiddenCode", False)
        If Not Row.ContainsKey("Society") Then Row.Add1("Society", "")
        If Not Row.ContainsKey("Address") Then Row.Add1("Address", "")
        If Not Row.ContainsKey("PostalCode") Then Row.Add1("PostalCode", "")
        If Not Row.ContainsKey("City") Then Row.Add1("City", "")
        If Not Row.ContainsKey("State") Then Row.Add1("State", "")
        If Not Row.ContainsKey("State_Name") Then Row.Add1("State_Name", "")
        If Not Row.ContainsKey("Country") Then Row.Add1("Country", "")
        If Not Row.ContainsKey("Country_Name") Then Row.Add1("Country_Name", "")
        If Not Row.ContainsKey("Phone") Then Row.Add1("Phone", "")
        If Not Row.ContainsKey("Mobile") Then Row.Add1("Mobile", "")
        If Not Row.ContainsKey("Fax") Then Row.Add1("Fax", "")
        If Not Row.ContainsKey("Email") Then Row.Add1("Email", "")
        If Not Row.ContainsKey("WebSite") Then Row.Add1("WebSite", "")
        If Not Row.ContainsKey("Observation") Then Row.Add1("Observation", "")
    End Sub

    Public ReadOnly Property Code() As String Implements ObvaNex.Library.IElementCode.Code
        Get
            Return Row("Code")
        End Get
    End Property

    ''' <summary>
    ''' Only the row changes here. The owning list is not told about the new code.
    ''' </summary>
    Friend Sub SetCode(ByVal NewCode As String)
        Row("Code") = NewCode
    End Sub

    Public Function GetCodeProperty() As ObvaNex.Library.Code Implements ObvaNex.Library.IElementCode.GetCodeProperty
        If mParent Is Nothing Then
            Return Nothing
        Else
            Return mParent.GetCodeProperty(Row("Code"))
        End If
    End Function

    Public Function GetRow() As ObvaNex.Library.Row Implements ObvaNex.Library.IElementCode.GetRow
        Return Row
    End Function

    Public ReadOnly Property IsFolder() As Boolean Implements ObvaNex.Library.IElementCode.IsFolder
        Get
            ' Being a folder depends on the other codes in the owning list, so a detached
            ' record is never treated as one and its contact fields are kept.
            If mParent Is Nothing Then
                Return False
            Else
                Return Generals.IsFolder(mParent.Keys, Row("Code"), mParent.CodeDelimitation)
            End If
        End Get
    End Property

    Private ReadOnly Property IElementCode_Parent() As Object Implements ObvaNex.Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As ContractorsDefinition
        Get
            Return mParent
        End Get
    End Property

    Public Property Reference() As String
        Get
            Return Row.Item1("Reference")
        End Get
        Set(ByVal value As String)
            ' The owning list is updated before the row, so if Update throws, the row keeps
            ' its old value. The same order is used in every setter below.
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Reference", value)
            Row("Reference") = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Hidden", value)
            Row("Hidden") = value
        End Set
    End Property

    Public Property HiddenCode() As Boolean
        Get
            Return Row.Item4("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "HiddenCode", value)
            Row("HiddenCode") = value
        End Set

    End Property

    Public Property Society() As String
        Get
            Return Row.Item1("Society")
        End Get
        Set(ByVal value As String)
            ' Folders hold no company, address or contact data. The value is blanked before
            ' both the list and the row are updated, so neither ever stores text for a folder.
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Society", value)
            Row("Society") = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return Row.Item1("Address")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Address", value)
            Row("Address") = value
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            Return Row.Item1("PostalCode")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "PostalCode", value)
            Row("PostalCode") = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return Row.Item1("City")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "City", value)
            Row("City") = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return Row.Item1("Country")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Country", value)
            Row("Country") = value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return Row.Item1("Phone")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Phone", value)
            Row("Phone") = value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return Row.Item1("Mobile")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Mobile", value)
            Row("Mobile") = value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return Row.Item1("Fax")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Fax", value)
            Row("Fax") = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return Row.Item1("Email")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Email", value)
            Row("Email") = value
        End Set
    End Property

    Public Property WebSite() As String
        Get
            Return Row.Item1("WebSite")
        End Get
        Set(ByVal value As String)
            If Me.IsFolder Then value = ""
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "WebSite", value)
            Row("WebSite") = value
        End Set
    End Property

    Public Property Observation() As String
        Get
            Return Row.Item1("Observation")
        End Get
        Set(ByVal value As String)
            ' Observation is kept for folders too, like Reference and the visibility flags.
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Observation", value)
            Row("Observation") = value
        End Set
    End Property

    Public Function GetLevel() As Integer Implements ObvaNex.Library.IElementCode.GetLevel
        If mParent Is Nothing Then
            ' -1 marks a record with no owning list. Otherwise the level comes from the code
            ' and the list's delimitation.
            Return -1
        Else
            Return GetLevelCode(Me.Code, mParent.CodeDelimitation)
        End If
    End Function

End Class
