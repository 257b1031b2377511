'''<remarks>
''' Permet de gérer les civilités
''' </remarks>
<ComClass()>
Public Class Client_Civilities
    Implements IDisposable

    ''' <summary>
    ''' Both arguments are required; Data is the table this list reads and edits, and Dispose only
    ''' drops the reference to it.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneralitiesDefinition, ByRef Data As Library.ITable1)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Parent")
        If Data Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_0_cannot_be_Null, "Data")

        Me.mParent = Parent
        Me.sData = Data
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.sData = Nothing
        Me.mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region " Propriétés "

    Friend sData As Library.ITable1
    Private mParent As GeneralitiesDefinition

    Public ReadOnly Property Count() As Integer
        Get
            ' The count comes straight from the table, so it matches Keys and the positions used
            ' by Item.
            Return Me.sData.Count
        End Get
    End Property

    Public Function GetKeys(ByVal Filters As ObvaNex.Library.FiltersDefinition) As String()
        Return Me.sData.GetKeys(Filters)
    End Function

    Public Function IndexOf(ByVal Code As String) As Integer
        Dim k As String() = Me.sData.Keys
        If k Is Nothing OrElse k.Length = 0 Then Return -1
        ' Array.IndexOf compares codes exactly; an empty table gives -1.
        Return Array.IndexOf(Of String)(k, Code)
    End Function

    Public ReadOnly Property Item(ByVal Index As Integer) As String
        Get
            ' The index is first turned into a key through Keys, then the value of the table's
            ' first column is read for that key; an index outside Keys throws.
            Return CStr(Me.sData.Rows(Me.sData.Keys(Index), sData.Columns(0).Name))
        End Get
    End Property

    Public ReadOnly Property Keys() As String()
        Get
            Return Me.sData.Keys
        End Get
    End Property

    Public ReadOnly Property Parent() As GeneralitiesDefinition
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean
        Get
            Return Me.sData.ReadOnly
        End Get
    End Property

    Public Sub Refresh()
        ' Actualise les données
        Me.sData.Refresh()
    End Sub

#End Region

#Region " Ajout "

    Public Sub Add(ByVal Name As String)
        ' Ajoute une civilité
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        ' Nothing and the empty string are both rejected, since the name is used as the row key.
        If Name Is Nothing OrElse Name.Length = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.F52101_ValueNotDefined, "Name")

        ' The name is the key and no other values are stored.
        Me.sData.Add(Name, Nothing)
    End Sub

#End Region

#Region " Suppression "

    Public Sub Remove(ByVal Name As String)
        ' Supprime une civilité
        If Me.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        Dim k As String() = Me.sData.Keys
        ' An empty table throws NoCode before the remove is attempted.
        If k Is Nothing OrElse k.Length = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NoCode)

        ' Removes the row keyed by the given name.
        Me.sData.Remove(New String() {Name})
    End Sub

#End Region
#Region " methodes "
    Friend Sub Rename(ByVal Name As String, ByVal ToName As String)
        If sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
        ' Writes ToName into the first column of the row keyed by Name; the row's key itself is
        ' passed unchanged.
        Me.sData.Update(Name, Me.sData.Columns(0).Name, ToName)
    End Sub
#End Region


End Class
