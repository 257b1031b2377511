''' <summary>Editor of states_xx.txt: code and name of each state of one country.</summary>
Public Class frmStates
    Inherits frmIXML_Element_2

    Public Sub New()
        MyBase.New(New String() {"code", "name"})
        Name = "frmStates"
        Text = "States"
    End Sub

End Class
