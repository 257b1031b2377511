<ComClass()>
Public Class BuildingContract_Line
Implements Library.IElementDescription
Implements Library.IElementCode

    Private mParent As BuildingContractDefinition
    Private Row As Library.Row

#Region "Constructeur et init. des attributs"
    Sub New(ByRef Parent As BuildingContractDefinition, ByRef Row As Library.Row)

        If Parent Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Parent")
        End If
        If Row Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Row")
        End If
        ' An empty code is rejected because the code is the key passed to the parent's Update
        ' calls.
        If Len(Row("Code")) = 0 Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Code")
        End If

        Me.mParent = Parent
        Me.Row = Row

        '
        '   Valeurs par défaut
        '
        CheckRow()

    End Sub
    Sub New(ByRef Materials As Materials_Class, ByVal Code As String, ByRef CopyFromRow As Library.Row)

        If Len(Code) = 0 Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Code")
        End If
        If Materials Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_mandatory, "Materials")
        End If

        ' A line built this way is detached. It is never a folder, GetLevel returns -1,
        ' GetCodeProperty returns Nothing, and its setters change only the row.
        Me.mParent = Nothing

        Row = New Library.Row
        Row.Add1("Code", Code)
        If Not CopyFromRow Is Nothing Then
            If CopyFromRow.Count > 0 Then
                Dim Keys() As String = CopyFromRow.Keys
                For i As Integer = 0 To Keys.Length - 1
                    ' Code is skipped so the given code wins over the copied one.
                    If Not Keys(i) = "Code" Then Row.Add(Keys(i), CopyFromRow(Keys(i)))
                Next
            End If
        End If

        CheckRow()

    End Sub
    ''' <summary>
    ''' After Dispose the row is gone, so properties fail and GetRow returns Nothing. The instance
    ''' must not be used again.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        If Row IsNot Nothing Then
            Row.Dispose()
            Row = Nothing
        End If

        mParent = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Adds only missing keys, so values loaded or copied in are kept. By default the line and its
    ''' code are shown while price and quantity are hidden.
    ''' </summary>
    Private Sub CheckRow()

        If Row.ContainsKey("Title") = False Then Row.Add1("Title", "")
        If Row.ContainsKey("Description") = False Then Row.Add1("Description", "")

        If Row.ContainsKey("Hidden") = False Then Row.Add4("Hidden", False)

        If Row.ContainsKey("HiddenCode") = False Then Row.Add4("HiddenCode", False)
        If Row.ContainsKey("HiddenPrice") = False Then Row.Add4("HiddenPrice", True)
        If Row.ContainsKey("HiddenQty") = False Then Row.Add4("HiddenQty", True)

    End Sub
#End Region

#Region "Méthodes"
    Function GetCodeProperty() As Library.Code Implements ObvaNex.Library.IElementCode.GetCodeProperty
        If mParent Is Nothing Then
            Return Nothing
        Else
            Return mParent.GetCodeProperty(Row("Code"))
        End If
    End Function
    Function GetRow() As Library.Row Implements ObvaNex.Library.IElementCode.GetRow
        Return Row
    End Function
#End Region

#Region "Propriétés"
#Region "Read-Only"
    Public ReadOnly Property Code() As String Implements ObvaNex.Library.IElementCode.Code
        Get
            Return Row("Code")
        End Get
    End Property
    ''' <summary>
    ''' True for a line attached to the catalogue's building contract.
    ''' </summary>
    ReadOnly Property IsFolder() As Boolean Implements ObvaNex.Library.IElementCode.IsFolder
        Get
            Return mParent IsNot Nothing
        End Get
    End Property
    Private ReadOnly Property IElementCode_Parent As Object Implements Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent As BuildingContractDefinition
        Get
            Return mParent
        End Get
    End Property


#End Region

    Public Property Description() As String Implements ObvaNex.Library.IElementDescription.Description
        Get
            Return Row("Description")
        End Get
        Set(ByVal value As String)
            ' The change is passed on before the local row is updated, so if the owner throws, the
            ' row keeps the old value.
            If Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "Description", value)
            End If
            Row("Description") = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "Hidden", value)
            End If
            Row("Hidden") = value
        End Set
    End Property
    Public Property HiddenCode() As Boolean
        Get
            Return Row.Item4("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "HiddenCode", value)
            End If
            Row("HiddenCode") = value
        End Set
    End Property

    ''' <summary>
    ''' The contract line has no reference. Reads always return an empty string and writes are
    ''' ignored.
    ''' </summary>
    Private Property Reference As String Implements Library.IElementDescription.Reference
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Title() As String Implements ObvaNex.Library.IElementDescription.Title
        Get
            Return Row("Title")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row("Code"), "Title", value)
            End If
            Row("Title") = value
        End Set
    End Property
    Public Property HiddenPrice() As Boolean
        Get
            Return Row.Item4("HiddenPrice")
        End Get
        Set(ByVal value As Boolean)
            If Not Parent Is Nothing Then
                Parent.Update(Row("Code"), "HiddenPrice", value)
            End If

            Row("HiddenPrice") = value
        End Set
    End Property
    Public Property HiddenQty() As Boolean
        Get
            Return Row.Item4("HiddenQty")
        End Get
        Set(ByVal value As Boolean)

            If Not Parent Is Nothing Then
                ' On a folder, HiddenQty is always stored as False and is not passed on to the
                ' contract.
                value = False
            End If

            Row("HiddenQty") = value
        End Set
    End Property
#End Region

#Region "Propriétés Mutualisées"
    Function GetLevel() As Integer Implements ObvaNex.Library.IElementCode.GetLevel
        ' A detached line has no delimiter to count levels with, so -1 marks it.
        If mParent Is Nothing Then
            Return -1
        Else
            Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
        End If
    End Function
#End Region

End Class
