Option Explicit On
Option Infer Off

'Definizione dei codici di aliquote IVA
<ComClass()> _
Public Class VATDefinition
    Implements Library.IElementCode

    ''' <summary>
    ''' Builds the rate from a row owned by the parent collection. It rejects a missing parent or
    ''' row, and a Code that is empty or not numeric, because the Code property reads that value
    ''' back as an Integer.
    ''' </summary>
    Public Sub New(ByRef Parent As VATsDefinition, ByRef Row As Library.Row)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MancanzaInformazioni, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MancanzaInformazioni, "Row")
        If Len(Row.Item("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MancanzaInformazioni, "Code")
        If Not IsNumeric(Row.Item("Code")) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NumericoRichiesto)

        mParent = Parent
        ' The materials object is taken from the parent's own parent, so GetRate_Rounded can reach
        ' the plugin's rounding rules.
        mMaterials = Parent.Parent
        Me.Row = Row
        ' Both constructors finish here, so every instance has a Rate key before any property is
        ' read.
        CheckRow()
    End Sub

    ''' <summary>
    ''' Builds a detached rate with no parent from a new row holding the given Code. Every other key
    ''' of CopyFromRow is copied, so copying {Code=22, Rate=10} with Code 4 gives {Code=4, Rate=10}.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class, ByVal Code As Integer, ByRef CopyFromRow As Library.Row)
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MancanzaInformazioni, "Code")
        If Materials Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MancanzaInformazioni, "Materials")

        mMaterials = Materials
        ' With no parent, GetCodeProperty returns Nothing, IsFolder returns False and the Rate
        ' setter only writes the local row.
        mParent = Nothing

        Row = New Library.Row
        Row.Add2("Code", Code)

        If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
            Dim Keys() As String = CopyFromRow.Keys
            Dim i As Integer
            For i = 0 To Keys.Length - 1
                ' The source's Code is skipped so the Code added above is the one the row keeps.
                If Keys(i) <> "Code" Then
                    Row.Add(Keys(i), CopyFromRow.Item(Keys(i)))
                End If
            Next
        End If

        CheckRow()
    End Sub

    '' <summary>
    '' Distrugge l'istanza
    '' </summary>

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only the row and the parent link are released here; mMaterials stays set.
        If Row IsNot Nothing Then Row.Dispose() : Row = Nothing
        mParent = Nothing

        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckRow()
        ' A row without Rate starts at 0.0.
        If Not Row.ContainsKey("Rate") Then Row.Add3("Rate", 0R)
    End Sub
    '' <summary>
    '' Row corrispondente alla risorsa
    '' </summary>

    Protected Friend Row As Library.Row

    '' <summary>
    '' Elemento padre
    '' </summary>
    Public ReadOnly Property Parent() As VATsDefinition
        Get
            Return mParent
        End Get
    End Property

    ''come stringa
    Public Overrides Function ToString() As String
        ' For example, Code 4 with Rate 10 gives "4 - 10".
        Return Code & " - " & Rate
    End Function

    ''' <summary>
    ''' Oggetto come oggetto non tipizzato
    ''' </summary>
    Public Function ToObject() As Object
        Return Me
    End Function


    ' INIZIO IMPLEMENTAZIONE INTERFACCE *******************************************************************************

#Region "IElementCode"

    Private ReadOnly Property IElementCode_Code() As String Implements Library.IElementCode.Code
        Get
            ' The interface exposes the same row value as a String, while the public Code property
            ' returns it as an Integer.
            Return Row.Item("Code")
        End Get
    End Property

    ''' <summary>
    ''' Torna l'ID dell'oggetto: il codice della risorsa
    ''' </summary>
    Public ReadOnly Property Code() As Integer
        Get
            Return Row.Item("Code")
        End Get
    End Property

    Function GetCodeProperty() As Library.Code Implements Library.IElementCode.GetCodeProperty
        If mParent Is Nothing Then Return Nothing

        ' The lookup is delegated to the parent collection, keyed by this row's Code.
        Return mParent.GetCodeProperty(Row.Item("Code"))
    End Function

    Public Function GetRow() As Library.Row Implements Library.IElementCode.GetRow
        Return Row
    End Function

    ''' <summary>
    ''' Torna la nature della risorsa utilizzata nei viewers
    ''' </summary>

    Public ReadOnly Property IsFolder() As Boolean Implements Library.IElementCode.IsFolder
        Get
            If mParent Is Nothing Then Return False

            ' Folder status comes from the parent's key list, this code and the parent's code
            ' delimitation.
            Return Library.Generals.IsFolder(mParent.Keys, Me.Row.Item("Code"), mParent.CodeDelimitation)
        End Get
    End Property

    Private ReadOnly Property IVisibleItem_Parent() As Object Implements Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' The body is empty, so the function returns the Integer default of 0.
    ''' </summary>
    Public Function GetLevel() As Integer Implements Library.IElementCode.GetLevel

    End Function

#End Region

    ' FINE IMPLEMENTAZIONE INTERFACCE *********************************************************************************

    Protected Friend WithEvents mMaterials As Materials_Class = Nothing
    ''' <summary>
    ''' This stays Nothing for instances made by the detached constructor.
    ''' </summary>
    Protected Friend WithEvents mParent As VATsDefinition

    Public Property Rate() As Double
        Get
            ' A row missing Rate reads as 0.0 instead of failing.
            If Not Row.ContainsKey("Rate") Then Return 0R
            Return Row.Item("Rate")
        End Get

        Set(ByVal value As Double)
            ' The value is rounded by the plugin before it is stored anywhere, so the parent
            ' record and the row hold the same rounded rate.
            value = GetRate_Rounded(value)

            If Parent IsNot Nothing Then
                Dim CodeDefinition As Integer = Row.Item2("Code")

                '1. Aggiorna record
                Parent.Update(CodeDefinition, "Rate", value)
                ' The parent's record is updated first, then the local row, which keeps both in
                ' step.
                Row.Item("Rate") = value

                '2. Aggiorna articoli
                Dim aArticle As ArticlesDefinition = Parent.Parent.Articles
                If aArticle IsNot Nothing Then
                    ' The filter selects articles whose Price_CodeVAT equals this code. Assigning
                    ' the same code to each one runs that property's setter again after the new
                    ' rate is stored.
                    Dim filter As New Library.FiltersDefinition(aArticle.sData.Columns)
                    Try
                        filter.Add("Price_CodeVAT", CodeDefinition)
                        Dim keys() As String = aArticle.GetKeys(filter)
                        If keys IsNot Nothing AndAlso keys.Length > 0 Then
                            Dim i As Integer
                            For i = 0 To keys.Length - 1
                                aArticle.Item(keys(i)).Price_CodeVAT = CodeDefinition
                            Next
                        End If
                    Finally
                        ' Finally disposes the filter even when GetKeys or an article update
                        ' throws.
                        If filter IsNot Nothing Then filter.Dispose()
                    End Try
                End If

                '3. Aggiorna lavori
                Dim aWork As WorksDefinition = Parent.Parent.Works
                If aWork IsNot Nothing Then
                    ' Works get the same treatment as articles: each work using this code has
                    ' Price_CodeVAT reassigned.
                    Dim filter As New Library.FiltersDefinition(aWork.sData.Columns)
                    Try
                        filter.Add("Price_CodeVAT", CodeDefinition)
                        Dim keys() As String = aWork.GetKeys(filter)
                        If keys IsNot Nothing AndAlso keys.Length > 0 Then
                            Dim i As Integer
                            For i = 0 To keys.Length - 1
                                aWork.Item(keys(i)).Price_CodeVAT = CodeDefinition
                            Next
                        End If
                    Finally
                        If filter IsNot Nothing Then filter.Dispose()
                    End Try
                End If
            Else
                ' A detached rate only changes its own row; no articles or works are touched.
                Row.Item("Rate") = value
            End If
        End Set
    End Property
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        ' The rounding rule comes from the materials plugin's ArroundRate. It needs mMaterials,
        ' which both constructors set.
        Return mMaterials.Plugin.ArroundRate.GetRounded(Value)
    End Function

End Class
