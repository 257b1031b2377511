''' <summary>
''' Editor of cities_xx.txt: postal code, name and state of each city of one country (the states
''' come from SetStatesItems).
''' </summary>
Public Class frmCities
    Inherits frmIXML_Element_2

    Public Sub New()
        MyBase.New(New String() {"code", "name", "state"})
        Name = "frmCities"
        Text = "Cities"
    End Sub

End Class
