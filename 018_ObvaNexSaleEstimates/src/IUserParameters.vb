''' <summary>
''' Parametre utilisateur
''' </summary>
''' <remarks>
''' </remarks>
Public Interface IUserParameter
    Inherits Library.IElementCode

    ''' <summary>
    ''' Obtient ou définit une valeur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Value() As Object
    ''' <summary>
    ''' Type of the value, which picks the parameter's class and dialog.
    ''' </summary>
    ReadOnly Property TypeValue() As Library.TreeViewParameters.FIELD_TYPE
End Interface

''' <summary>
''' Paramètre utilisateur texte
''' </summary>
''' <remarks>
''' </remarks>
Partial Public Class UserParameterText
    Implements IUserParameter

    ''' <summary>
    ''' Defaults that CheckRow fills in for fields a copied row does not supply. A Maximum of 0
    ''' means the text length is unlimited.
    ''' </summary>
    Friend Const default_Value As String = ""
    Friend Const default_Min As Integer = 0
    Friend Const default_Max As Integer = 0
    Friend Const default_Format As String = ""
    Friend Const default_List As String = ""

    Friend ReadOnly mSaleEstimates As SaleEstimates_Class
    Private mRow As Library.Row
    Private mParent As UserParameters

#Region "Constructor"
    ''' <summary>
    ''' Ajoute un nouveau paramètre utilisateur existant
    ''' </summary>
    ''' <param name="Parent">la collection parent</param>
    ''' <param name="Row">Ligne du colleciton</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef Parent As UserParameters, ByRef Row As Library.Row)
        ' The row must already be a text parameter with a non-empty code. Len returns 0 for a
        ' missing code, so that case is rejected too.
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Code")
        If Row.Item("TypeValue") <> Library.TreeViewParameters.FIELD_TYPE.Text Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "TypeValue")
        ' The received row becomes this parameter's storage and is used as given. Unlike the
        ' copy constructor, this one fills in no defaults.
        mParent = Parent
        mSaleEstimates = Parent.Parent
        mRow = Row
    End Sub

    ''' <summary>
    ''' Ajoute un nouveau paramètre utilisateur
    ''' </summary>
    ''' <param name="SaleEstimates">Objet parent</param>
    ''' <param name="Code">code</param>
    ''' <param name="CopyFromRow">Ligne de copie</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByRef CopyFromRow As Library.Row)
        ' Builds a parameter that is not attached to a collection. With no parent, changes
        ' stay in the local row, GetLevel returns -1 and GetCodeProperty returns Nothing.
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Code")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "SaleEstimates")
        mSaleEstimates = SaleEstimates
        mParent = Nothing
        mRow = New Library.Row
        mRow.Add1("Code", Code)
        mRow.Add2("TypeValue", 1)
        If Not CopyFromRow Is Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Fields() As String = CopyFromRow.Keys
            For i As Integer = 0 To Fields.Length - 1
                ' Code and TypeValue were set just above and are skipped here, so the source
                ' row never overrides the new code or the type.
                If Fields(i) <> "Code" AndAlso
                    Fields(i) <> "TypeValue" Then

                    mRow.Add(Fields(i), CopyFromRow.Item(Fields(i)))
                End If
            Next
        End If
        ' Runs after the copy, so only fields missing from the source row get defaults and
        ' copied values are kept.
        CheckRow()
    End Sub

    ''' <summary>
    ''' Libère la mémoire 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IUserParameter.Dispose
        ' After Dispose the row is gone, so any later property access on this instance fails.
        If Not mRow Is Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Check outliners
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckRow()
        If Not mRow.ContainsKey("Value") Then mRow.Add1("Value", default_Value)
        If Not mRow.ContainsKey("Minimum") Then mRow.Add2("Minimum", default_Min)
        If Not mRow.ContainsKey("Maximum") Then mRow.Add2("Maximum", default_Max)
        If Not mRow.ContainsKey("Format") Then mRow.Add1("Format", default_Format)
        If Not mRow.ContainsKey("List") Then mRow.Add1("List", default_List)
    End Sub
#End Region

    ''' <summary>
    ''' Obtient un code est seulement un dossier
    ''' </summary>
    ''' <value></value>
    ''' <returns> <c>true</c> si Folder; sinon, <c>false</c>.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsFolder() As Boolean Implements IUserParameter.IsFolder
        Get
            ' Works without a parent collection. The folder test looks at every user parameter
            ' key of the estimate and uses the article code delimiter.
            If mSaleEstimates Is Nothing Then Return False
            Return Library.Generals.IsFolder(mSaleEstimates.UserParameters.Keys, mRow("Code"), mSaleEstimates.Articles.CodeDelimitation)
        End Get
    End Property

    ''' <summary>
    ''' Obtient une propriété Parent
    ''' </summary>
    ''' <returns>Objet Flash UserParameters. Nothing si aucun</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Parent() As Object Implements IUserParameter.Parent
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Obtient une propriété Code
    ''' </summary>
    ''' <returns>Objet Code. Nothing si aucun</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Code() As String Implements Library.IElementCode.Code
        Get
            Return mRow("Code")
        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit une valeur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property IObject_Value() As Object Implements IUserParameter.Value
        Get
            Return Value
        End Get
        Set(ByVal value As Object)
            ' Through the interface, a Nothing object reaches the setter as a Nothing string
            ' and is stored as an empty string.
            Me.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou définit une valeur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Value() As String
        Get
            Return mRow.Item1("Value")
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, so the getter and the length check below
            ' never see Nothing.
            If value Is Nothing Then value = ""
            ' A Maximum of 0 means no limit. Otherwise the text is cut: with Maximum 5,
            ' "abcdefgh" becomes "abcde".
            If mRow.Item2("Maximum") > 0 AndAlso value.Length > mRow.Item2("Maximum") Then
                value = value.Substring(0, mRow.Item2("Maximum"))
            End If
            ' The parent collection is updated before the local row. If Update throws, the
            ' local value stays unchanged.
            If Not mParent Is Nothing Then
                mParent.Update(mRow("Code"), "Value", value)
            End If
            mRow("Value") = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient le type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TypeValue() As Library.TreeViewParameters.FIELD_TYPE Implements IUserParameter.TypeValue
        Get
            Return Library.TreeViewParameters.FIELD_TYPE.Text
        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit maximum
    ''' </summary>
    ''' <value>Minimum de la chaine</value>
    ''' <returns>chaine</returns>
    ''' <remarks></remarks>
    Public Property Maximum() As Integer
        Get
            Return mRow.Item2("Maximum")
        End Get
        Set(ByVal value As Integer)
            ' Negative limits are stored as 0, which means unlimited.
            If value < 0 Then value = 0
            If Not mParent Is Nothing Then
                mParent.Update(mRow("Code"), "Maximum", value)
            End If
            mRow("Maximum") = value
            ' Lowering the limit also truncates the stored value, and the parent receives the
            ' Maximum change before the Value change. Raising the limit again does not restore
            ' text already cut.
            If value > 0 AndAlso mRow.Item1("Value").Length > value Then
                Dim val As String = mRow.Item1("Value").Substring(0, value)
                If Not mParent Is Nothing Then
                    mParent.Update(mRow("Code"), "Value", val)
                End If
                mRow("Value") = val
            End If
        End Set
    End Property

    ''' <summary>
    ''' Obtient une propriété Code
    ''' </summary>
    ''' <returns>Objet Code. Nothing si aucun</returns>
    ''' <remarks></remarks>
    Public Function GetCodeProperty() As Library.Code Implements IUserParameter.GetCodeProperty
        ' Code properties are held by the parent collection, so a detached parameter has none.
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(mRow("Code"))
    End Function

    ''' <summary>
    ''' Retourne le niveau de la formule
    ''' </summary>
    ''' <returns>niveau ou -1 si incorrect</returns>
    ''' <remarks></remarks>
    Public Function GetLevel() As Integer Implements IUserParameter.GetLevel
        ' The level needs the parent's code delimiter, so a detached parameter reports -1.
        If mParent Is Nothing Then Return -1
        Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

    ''' <summary>
    ''' Retourne une ligne
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRow() As Library.Row Implements IUserParameter.GetRow
        Return mRow
    End Function

End Class

''' <summary>
''' Paramètre utilisateur oui/non
''' </summary>
''' <remarks>
''' </remarks>
Partial Public Class UserParameterYesNo
    Implements IUserParameter

    ''' <summary>
    ''' Defaults that CheckRow fills in. A yes/no parameter keeps the same Minimum, Maximum,
    ''' Format and List fields as a text parameter, all set to 0 or empty.
    ''' </summary>
    Friend Const default_Value As String = ""
    Friend Const default_MinMax As Integer = 0
    Friend Const default_Format As String = ""
    Friend Const default_List As String = ""

    Friend ReadOnly mSaleEstimates As SaleEstimates_Class
    Private mRow As Library.Row
    Private mParent As UserParameters

#Region "Constructor"
    ''' <summary>
    ''' Ajoute un nouveau paramètre utilisateur existant
    ''' </summary>
    ''' <param name="Parent">la collection parent</param>
    ''' <param name="Row">Ligne du colleciton</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef Parent As UserParameters, ByRef Row As Library.Row)
        ' The row must already be a yes/no parameter with a non-empty code. Len returns 0 for
        ' a missing code, so that case is rejected too.
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Code")
        If Row.Item("TypeValue") <> Library.TreeViewParameters.FIELD_TYPE.YesNo Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "TypeValue")
        ' The received row is used as given. Unlike the copy constructor, this one fills in no
        ' defaults.
        mParent = Parent
        mSaleEstimates = Parent.Parent
        mRow = Row
    End Sub

    ''' <summary>
    ''' Ajoute un nouveau paramètre utilisateur
    ''' </summary>
    ''' <param name="SaleEstimates">Objet parent</param>
    ''' <param name="Code">code</param>
    ''' <param name="CopyFromRow">Ligne de copie</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByRef CopyFromRow As Library.Row)
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "Code")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ObjectUndefine, "SaleEstimates")
        mSaleEstimates = SaleEstimates
        ' With no parent, value changes stay in the local row only.
        mParent = Nothing
        mRow = New Library.Row
        mRow.Add1("Code", Code)
        mRow.Add2("TypeValue", 2)
        If Not CopyFromRow Is Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Fields() As String = CopyFromRow.Keys
            For i As Integer = 0 To Fields.Length - 1
                ' Code and TypeValue were set just above and are skipped here, so the source
                ' row never overrides the new code or the type.
                If Fields(i) <> "Code" AndAlso
                    Fields(i) <> "TypeValue" Then

                    mRow.Add(Fields(i), CopyFromRow.Item(Fields(i)))
                End If
            Next
        End If
        ' Runs after the copy, so only fields missing from the source row get defaults.
        CheckRow()
    End Sub

    ''' <summary>
    ''' Libère la mémoire 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IUserParameter.Dispose
        If Not mRow Is Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Check outliners
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckRow()
        If Not mRow.ContainsKey("Value") Then mRow.Add1("Value", default_Value)
        If Not mRow.ContainsKey("Minimum") Then mRow.Add2("Minimum", default_MinMax)
        If Not mRow.ContainsKey("Maximum") Then mRow.Add2("Maximum", default_MinMax)
        If Not mRow.ContainsKey("Format") Then mRow.Add1("Format", default_Format)
        If Not mRow.ContainsKey("List") Then mRow.Add1("List", default_List)
    End Sub
#End Region

    ''' <summary>
    ''' Obtient un code est seulement un dossier
    ''' </summary>
    ''' <value></value>
    ''' <returns> <c>true</c> si Folder; sinon, <c>false</c>.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsFolder() As Boolean Implements IUserParameter.IsFolder
        Get
            If mSaleEstimates Is Nothing Then Return False
            Return Library.Generals.IsFolder(mSaleEstimates.UserParameters.Keys, mRow("Code"), mSaleEstimates.Articles.CodeDelimitation)
        End Get
    End Property

    ''' <summary>
    ''' Obtient une propriété Parent
    ''' </summary>
    ''' <returns>Objet Flash UserParameters. Nothing si aucun</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Parent() As Object Implements IUserParameter.Parent
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Obtient une propriété Code
    ''' </summary>
    ''' <returns>Objet Code. Nothing si aucun</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Code() As String Implements Library.IElementCode.Code
        Get
            Return mRow("Code")
        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit une valeur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property IObject_Value() As Object Implements IUserParameter.Value
        Get
            Return Value
        End Get
        Set(ByVal value As Object)
            ' The object is converted to Boolean by the usual VB rules. Nothing becomes False,
            ' and a string that is neither a boolean nor a number throws InvalidCastException.
            Me.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient ou définit une valeur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Value() As Boolean
        Get
            Return mRow.Item4("Value")
        End Get
        Set(ByVal value As Boolean)
            ' The parent collection is updated before the local row. If Update throws, the
            ' local value stays unchanged.
            If Not mParent Is Nothing Then
                mParent.Update(mRow("Code"), "Value", value)
            End If
            mRow("Value") = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient le type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TypeValue() As Library.TreeViewParameters.FIELD_TYPE Implements IUserParameter.TypeValue
        Get
            Return Library.TreeViewParameters.FIELD_TYPE.YesNo
        End Get
    End Property

    ''' <summary>
    ''' Obtient une propriété Code
    ''' </summary>
    ''' <returns>Objet Code. Nothing si aucun</returns>
    ''' <remarks></remarks>
    Public Function GetCodeProperty() As Library.Code Implements IUserParameter.GetCodeProperty
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(mRow("Code"))
    End Function

    ''' <summary>
    ''' Retourne le niveau de la formule
    ''' </summary>
    ''' <returns>niveau ou -1 si incorrect</returns>
    ''' <remarks></remarks>
    Public Function GetLevel() As Integer Implements IUserParameter.GetLevel
        ' The level needs the parent's code delimiter, so a detached parameter reports -1.
        If mParent Is Nothing Then Return -1
        Return Library.Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

    ''' <summary>
    ''' Retourne une ligne
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRow() As Library.Row Implements IUserParameter.GetRow
        Return mRow
    End Function

End Class
