''' <summary>Editor of countries.txt: code and name of each country.</summary>
Public Class frmCountries
    Inherits frmIXML_Element_2

    Public Sub New()
        MyBase.New(New String() {"code", "name"})
        Name = "frmCountries"
        Text = "Countries"
    End Sub

End Class
