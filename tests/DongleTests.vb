''' <summary>
''' The dongle tool (012) with no key attached: reading finds none, and activation codes of the
''' wrong form are refused before any key is touched.
''' </summary>
Public Class DongleTests

    ''' <summary>
    ''' Each test starts from new shared objects in General, because ReadDongle and ApplyCode report
    ''' through them and the asserts read the form back.
    ''' </summary>
    Public Sub New()
        Dongle_6.General.cMess = New Dongle_6.clMessage
        Dongle_6.General.Dongles = New Dongle_6.HardDongle
        Dongle_6.General.fDongle = New Dongle_6.DongleDefinition
    End Sub

    <Xunit.Fact>
    Public Sub ReadingWithNoKeyAttachedReportsNoDongle()
        ' ReadDongle writes its result to the form's labels, so the serial goes into the combo
        ' first.
        Dongle_6.General.fDongle.cmbSerial.Text = "5510000042"

        Dongle_6.General.ReadDongle(Nothing)

        Xunit.Assert.Equal("Hardware lock not found!", Dongle_6.General.fDongle.lblMessage.Text)
        Xunit.Assert.Equal("?", Dongle_6.General.fDongle.LblV2.Text)
    End Sub

    <Xunit.Theory>
    <Xunit.InlineData("ABC", "1234567890123456")>
    <Xunit.InlineData("ABCD", "123456789012345")>
    Public Sub ActivationCodeOfTheWrongLengthIsRefused(ByVal CodeFunc As String, ByVal CodeValue As String)
        ' Each refusal test uses the same serial and Sentinel type.
        Dim Dng As New Dongle_6.HardDongle.DongleDef("5510000042", Dongle_6.HardDongle.TypeDongle.Sentinel)

        ' The function must be four characters and the value sixteen. Each case is one character
        ' short in one of them, and either one throws.
        Dim ex As Exception = Xunit.Assert.Throws(Of Exception)(Sub() Dongle_6.General.Dongles.ApplyCode(Dng, CodeFunc, CodeValue))

        Xunit.Assert.Equal("Invalid code.", ex.Message)
    End Sub

    <Xunit.Fact>
    Public Sub ActivationCodeWhoseFunctionIsNotLettersIsRefused()
        Dim Dng As New Dongle_6.HardDongle.DongleDef("5510000042", Dongle_6.HardDongle.TypeDongle.Sentinel)
        Dim CodeFunc As String = "12!?"

        ' Here ApplyCode does not throw. It empties CodeFunc, which is passed by reference, and
        ' shows the refusal on the form.
        Dongle_6.General.Dongles.ApplyCode(Dng, CodeFunc, "1234567890123456")

        Xunit.Assert.Equal("", CodeFunc)
        Xunit.Assert.Equal("Invalid code.", Dongle_6.General.fDongle.lblMessage.Text)
    End Sub

    <Xunit.Fact>
    Public Sub ProgrammingFromTheLicenceServerIsRefused()
        Dim Dng As New Dongle_6.HardDongle.DongleDef("5510000042", Dongle_6.HardDongle.TypeDongle.Sentinel)
        Dim Message As String = ""

        Try
            ' Called without a function and a value, ApplyCode has no codes to apply and throws.
            Dongle_6.General.Dongles.ApplyCode(Dng)
        Catch ex As Exception
            Message = ex.Message
        End Try

        Xunit.Assert.Equal("There is no codes", Message)
    End Sub

End Class
