' Wraps one technical-specification link row holding the owning specification's Code, a
' CodeTechnicalSpecification and any extra copied columns. One constructor adopts an existing
' table row. The others build a fresh Row, either detached with an explicit SaleEstimates object
' and no parent, or under a parent collection with optional initial values from a ValuesDefinition
' or another Row. Every constructor requires both key columns to be non-empty, and Dispose
' disposes the row that GetRow hands out without copying.
Imports ObvaNex.Library

<ComClass()> Public Class EstimatedSpecification_TechnicalSpecifications_Link
    Implements IDisposable

#Region "Dichiarazioni private"

    ''' <summary>
    ''' Owned by this object: Dispose disposes it, and GetRow returns this same instance.
    ''' </summary>
    Private Row As Row
    Private mParent As EstimatedSpecification_TechnicalSpecifications_Links
    ''' <summary>
    ''' ReadOnly, so set only in constructors; three derive it three levels above the parent
    ''' collection, and the detached one takes it as an argument.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates_Class

#End Region
#Region "Costruttori e distruttori"

    ' **********************************************************
    '  Function:		<ClassInitialize>
    ' **********************************************************
    Public Sub New(ByRef Parent As EstimatedSpecification_TechnicalSpecifications_Links, ByRef Row As Row)

        'controlla i parametri
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Row")
        ' An existing row must already carry both key columns with non-zero length; it is adopted
        ' as is, not copied.
        If Len(Row.Item("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Code")
        If Len(Row.Item("CodeTechnicalSpecification")) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "CodeTechnicalSpecification")
        '---
        mParent = Parent
        mSaleEstimates = mParent.Parent.Parent.Parent
        Me.Row = Row

    End Sub
    ' **********************************************************
    '  Function:		<ClassInitialize>
    ' **********************************************************
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByVal CodeTechnicalSpecification As String)

        'controlla i parametri
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Code")
        If Len(CodeTechnicalSpecification) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "CodeTechnicalSpecification")
        If SaleEstimates Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "SaleEstimates")
        '---
        mSaleEstimates = SaleEstimates
        ' Links built this way have no parent, so Parent returns Nothing.
        mParent = Nothing
        Row = New Row
        Row.Add1("Code", Code)
        Row.Add1("CodeTechnicalSpecification", CodeTechnicalSpecification)

    End Sub
    ' **********************************************************
    '  Function:		<ClassInitialize>
    ' **********************************************************
    Public Sub New(ByRef Parent As EstimatedSpecification_TechnicalSpecifications_Links, ByVal Code As String, ByVal CodeTechnicalSpecification As String, ByRef InitialValues As ValuesDefinition)

        'controlla i parametri
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Parent")
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Code")
        If Len(CodeTechnicalSpecification) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "CodeTechnicalSpecification")
        '---
        mParent = Parent
        mSaleEstimates = mParent.Parent.Parent.Parent
        Row = New Row
        Row.Add1("Code", Code)
        Row.Add1("CodeTechnicalSpecification", CodeTechnicalSpecification)
        '---
        If InitialValues IsNot Nothing Then

            ' Field names come from Keys while the loop bound is Count, so both must agree in
            ' length.
            Dim Field() As String = InitialValues.Keys
            Dim Key As Integer

            For Key = 0 To InitialValues.Count - 1

                ' Key columns in the initial values are skipped so the constructor arguments
                ' always define the key; initial values Code="X" and Note="n" add only Note.
                If Field(Key) <> "Code" And Field(Key) <> "CodeTechnicalSpecification" Then Row.Add(Field(Key), InitialValues(Field(Key)).Value)

            Next

        End If

    End Sub
    ' **********************************************************
    '  Function:		<ClassInitialize>
    ' **********************************************************
    Public Sub New(ByRef Parent As EstimatedSpecification_TechnicalSpecifications_Links, ByVal Code As String, ByVal CodeTechnicalSpecification As String, ByRef InitialValues As Row)

        'controlla i parametri
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Parent")
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "Code")
        If Len(CodeTechnicalSpecification) = 0 Then Throw New ExceptionTranslated(Translation.Message.Error_Parameter_is_null, "CodeTechnicalSpecification")
        '---
        mParent = Parent
        mSaleEstimates = mParent.Parent.Parent.Parent
        Row = New Row
        Row.Add1("Code", Code)
        Row.Add1("CodeTechnicalSpecification", CodeTechnicalSpecification)
        '---
        If InitialValues IsNot Nothing Then

            Dim Field() As String = InitialValues.Keys
            Dim Key As Integer

            For Key = 0 To InitialValues.Count - 1

                ' Same copy as the ValuesDefinition overload, except the Row indexer yields the
                ' value directly rather than an item with Value.
                If Field(Key) <> "Code" And Field(Key) <> "CodeTechnicalSpecification" Then Row.Add(Field(Key), InitialValues(Field(Key)))

            Next

        End If

    End Sub
    '----
    Public Sub Dispose() Implements IDisposable.Dispose

        ' The Nothing check makes a repeated Dispose harmless; mSaleEstimates stays set because it
        ' is ReadOnly.
        If Row IsNot Nothing Then

            Row.Dispose()
            Row = Nothing

        End If
        '----
        mParent = Nothing
        GC.SuppressFinalize(Me)

    End Sub

#End Region
#Region "Metodi"

    Public Function GetRow() As Row

        ' Returns the internal row itself, so changes through it affect this link and Dispose
        ' disposes the same instance.
        Return Row

    End Function

#End Region
#Region "Proprieta"

    Public ReadOnly Property Parent() As EstimatedSpecification_TechnicalSpecifications_Links
        Get

            Return mParent

        End Get
    End Property
    Public ReadOnly Property Code() As String
        Get
            ' Key values are read from the row on each access, so they reflect changes made
            ' through GetRow.
            Return Row("Code")
        End Get
    End Property
    Public ReadOnly Property CodeTechnicalSpecification() As String
        Get
            Return Row("CodeTechnicalSpecification")
        End Get
    End Property

#End Region

End Class
