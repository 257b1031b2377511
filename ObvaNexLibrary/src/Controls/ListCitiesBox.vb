''' <summary>
''' The list of the cities of a country (cities_xx.txt beside the program, read as
''' ComboListItemsParams reads a list: code, name, state) that pops up under the postal code and
''' city fields; the first city whose code, or name, starts with the text typed is selected.
''' </summary>
Public Class ListCitiesBox
    Inherits ListBox

    Public Class CitiesItem
        Public Code As String = ""
        Public Name As String = ""
        Public State As String = ""
        Public Overrides Function ToString() As String
            Return Code & " " & Name
        End Function
    End Class

    Private mFileName As String = ""

    ''' <summary>The list file; setting it (again) reads it.</summary>
    <DefaultValue("")>
    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = If(value, "")
            Items.Clear()
            For Each Element As ComboListItemsParams.ComboListItem In ComboListItemsParams.GetList(mFileName, New String() {"code", "name", "state"})
                Dim City As New CitiesItem
                City.Code = Element.Param.Item("code")
                City.Name = Element.Param.Item("name")
                City.State = Element.Param.Item("state")
                Items.Add(City)
            Next
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property Count() As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>The index of the first city whose code starts with Text, -1 for none.</summary>
    Public Function IndexOfCodeStartWith(ByVal Text As String) As Integer
        Return IndexOfStart(Text, AddressOf CodeOf)
    End Function
    ''' <summary>The index of the first city whose name starts with Text (any case), -1 for none.</summary>
    Public Function IndexOfNameStartWith(ByVal Text As String) As Integer
        Return IndexOfStart(Text, AddressOf NameOfCity)
    End Function
    Private Shared Function CodeOf(ByVal City As CitiesItem) As String
        Return City.Code
    End Function
    Private Shared Function NameOfCity(ByVal City As CitiesItem) As String
        Return City.Name
    End Function
    Private Function IndexOfStart(ByVal Text As String, ByVal Field As Func(Of CitiesItem, String)) As Integer
        If String.IsNullOrEmpty(Text) Then Return -1
        For Index As Integer = 0 To Items.Count - 1
            If Field(CType(Items(Index), CitiesItem)).StartsWith(Text, StringComparison.CurrentCultureIgnoreCase) Then Return Index
        Next
        Return -1
    End Function
End Class
