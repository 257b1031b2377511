''' <summary>
''' The main window: the keys attached, what the chosen one holds, and its jobs. The hidden lists
''' and radio buttons hold the texts ReadDongle shows.
''' </summary>
Public Class DongleDefinition

    ''' <summary>
    ''' The serial of the key chosen in the list, or typed in it.
    ''' </summary>
    Public ReadOnly Property Serial() As String
        Get
            Return Replace(cmbSerial.Text, " ", "")
        End Get
    End Property

    Private Sub DongleDefinition_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each Dng As HardDongle.DongleDef In Dongles.Dongles
            cmbSerial.Items.Add(Dng.Serial)
        Next
        If cmbSerial.Items.Count > 0 Then cmbSerial.SelectedIndex = 0
        ReadDongle(Nothing)
    End Sub

    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRead.Click
        ReadDongle(Nothing)
    End Sub

    ''' <summary>
    ''' Programs the key from its licence record on the server, then shows what it holds.
    ''' </summary>
    Private Sub btnProgram_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnProgram.Click
        Try
            Dongles.ApplyCode(Serial)
            ReadDongle(Nothing)
        Catch ex As Exception
            lblMessage.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Applies the activation code to the key chosen. A serial no attached key carries keeps the
    ''' first type, so the code is still checked and then finds no key.
    ''' </summary>
    Private Sub btnApplyCode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApplyCode.Click
        Dim Dng As New HardDongle.DongleDef(Serial, HardDongle.TypeDongle.Actikey_ObvaNex)
        Dim CodeFunc As String = txtCodeFunc.Text
        For Each Found As HardDongle.DongleDef In Dongles.Dongles
            If Found.Serial = Serial Then Dng = Found
        Next
        Try
            Dongles.ApplyCode(Dng, CodeFunc, txtCodeValue.Text)
        Catch ex As Exception
            lblMessage.Text = ex.Message
        End Try
    End Sub

End Class
