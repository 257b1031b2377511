''' <summary>
''' Editions a product can hold on a key. DevisCAD's cell codes 1 to 3 (Full, Lite, Education) are
''' the values themselves, as the ObvaNex Actikey stores them as one digit each.
''' </summary>
Friend Enum ModuleType
    None = 0
    Full = 1
    Lite = 2
    Education = 3
    Revendeur
    Render
    Lite_Color
    Lite_Metre
    Draft_Metre_Export_3D_DWG
    Draft_Metre
    Draft_Export_3D_DWG
    Draft
    S2D_Metre
    S2D
    KutchCAD
    Minute3D
    FirstEdition
    KutchCAD_Lite
    Lite_Charpente
    Basic
    Lite_Photo
    Lite_Charpente_Photo
    Basic_Photo
    Basic_Charpente
    Basic_Charpente_Photo
    Architectural
    Universelle
    Undefined
End Enum

''' <summary>
''' Where the banner is shown, in the order of the window's rbBanner, rbBanner2 and rbBanner3.
''' </summary>
Friend Enum BanniereType
    Across
    Along
    No
End Enum

''' <summary>
''' One Sentinel challenge: the query sent to the key and the answer it must give, both written in
''' hexadecimal (two characters a byte).
''' </summary>
Friend Structure TQueryPair
    Dim query As String
    Dim response As String
End Structure

Partial Friend Class HardDongle

#Region "Classe HardDongle"

    Friend Enum TypeDongle
        Actikey_ObvaNex
        Actikey_SoftCAD
        Sentinel
    End Enum

    ''' <summary>
    ''' A key attached to this machine.
    ''' </summary>
    Friend Structure DongleDef
        Public Serial As String
        Public [Type] As TypeDongle
        Public Sub New(ByVal Serial As String, ByVal Type As TypeDongle)
            Me.Serial = Serial
            Me.Type = Type
        End Sub
    End Structure

    ''' <summary>
    ''' Set by ReadDongleUSB while it holds sub-licence 31 of the Sentinel key.
    ''' </summary>
    Private mHaveSubLicences As Boolean = False

    ''' <summary>
    ''' Lists the keys attached: Actikeys of both kinds in slots 0 to 10, then the Sentinel units.
    ''' The network settings are those of the module General.
    ''' </summary>
    Public Sub New()
        Dim Found As New List(Of DongleDef)
        Dim Value As Integer
        Dim retCode As Integer

        mReseaux = General.mReseaux
        mSentinelServer = General.mSentinelServer
        oSuperPro = New Superpro

        For Each ObvaNex As Boolean In New Boolean() {True, False}
            For i As Integer = 0 To 10
                If FindActikey(ObvaNex, i) Then
                    If var5 > -1 Then var5 *= 65536 Else var5 = (65536 - var5) * 65536
                    If var6 < 0 Then var6 = 65536 - var6
                    Found.Add(New DongleDef(Format(var5 + var6, "0000000000"), IIf(ObvaNex, TypeDongle.Actikey_ObvaNex, TypeDongle.Actikey_SoftCAD)))
                End If
            Next
        Next

        Dim Sp As New Superpro
        Sp.RNBOsproFormatPacket()
        Sp.RNBOsproInitialize()
        If Sp.RNBOsproSetContactServer(IIf(mReseaux, mSentinelServer, "RNBO_STANDALONE")) = 0 Then
            retCode = Sp.RNBOsproFindFirstUnit(2368)
            While retCode = 0 OrElse retCode = 70
                If Sp.RNBOsproRead(0, Value) = 0 Then Found.Add(New DongleDef("5510" & Format(Value, "000000"), TypeDongle.Sentinel))
                retCode = Sp.RNBOsproFindNextUnit()
            End While
        End If
        Sp.RNBOsproCleanup()

        Dongles = Found.ToArray
    End Sub

    ''' <summary>
    ''' Gives back what a read of a Sentinel key took: the sub-licence, then the licence.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mHaveSubLicences = True Then oSuperPro.RNBOsproReleaseLicense(31, 1)
        mHaveSubLicences = False
        oSuperPro.RNBOsproReleaseLicense(0, 0)
        oSuperPro.RNBOsproCleanup()
    End Sub

    ''' <summary>
    ''' Reads the attached key with this serial. ConsumeSubLicence applies to a Sentinel key only.
    ''' </summary>
    Public Function GetDongle(ByVal Serial As String, ByVal ConsumeSubLicence As Boolean) As DongleRegistre
        Serial = Replace(Serial, " ", "")
        For Each Dng As DongleDef In Dongles
            If Dng.Serial = Serial Then
                Dim Reg As New DongleRegistre(Serial, True)
                Select Case Dng.Type
                    Case TypeDongle.Actikey_ObvaNex
                        ReadDongleACTIKEY_ObvaNex(Reg, Nothing)
                    Case TypeDongle.Actikey_SoftCAD
                        ReadDongleACTIKEY_SoftCAD(Reg, Nothing)
                    Case TypeDongle.Sentinel
                        ReadDongleUSB(Reg, Nothing, ConsumeSubLicence)
                End Select
                Return Reg
            End If
        Next
        Throw New Exception(cMess.Lang("ClefAbsente", "", "Hardware lock not found!"))
    End Function

    ''' <summary>
    ''' Reads a stored copy of a key, as ReadRegistre gives it. Its length tells the kind of key:
    ''' 15 cells for an ObvaNex Actikey, 66 for a Sentinel key (whose serial is cell 0), any other
    ''' for a SoftCAD Actikey.
    ''' </summary>
    Public Function GetDongle(ByVal DongleReg() As String) As DongleRegistre
        Dim Reg As DongleRegistre
        Select Case DongleReg.Length
            Case 15
                Reg = New DongleRegistre("", True)
                ReadDongleACTIKEY_ObvaNex(Reg, DongleReg)
            Case 66
                Reg = New DongleRegistre("5510" & Format(CInt(DongleReg(0)), "000000"), True)
                ReadDongleUSB(Reg, DongleReg)
            Case Else
                Reg = New DongleRegistre("", True)
                ReadDongleACTIKEY_SoftCAD(Reg, DongleReg)
        End Select
        Return Reg
    End Function

    ''' <summary>
    ''' Asks the Actikey in slot Index for its serial (call 44), with the codes of an ObvaNex key or of
    ''' a SoftCAD key. True when a key answers: cfgLog then holds its number for the next call, and
    ''' var5 and var6 the two words of its serial. Without the key's DLL no key answers.
    ''' </summary>
    Private Function FindActikey(ByVal ObvaNex As Boolean, ByVal Index As Long) As Boolean
        var1 = 44 : var4 = Index
        var5 = 0 : var6 = 0 : var7 = 0 : var8 = 0
        Try
            If ObvaNex Then
                var2 = 14410 : var3 = 2330
                cfgLog = cnrm(var1, var2, var3, var4, var5, var6, var7, var8)
                Return cfgLog <> 0 AndAlso var1 = 1718
            Else
                var2 = 14487 : var3 = 2937
                cfgLog = cnrm_sft(var1, var2, var3, var4, var5, var6, var7, var8)
                Return cfgLog <> 0 AndAlso var1 = 2583
            End If
        Catch ex As Exception
            cfgLog = 0
            Return False
        End Try
    End Function

    Private Function GetQueryData(ByVal Index As Integer) As Byte()
        Return FromHex(QueryTable(Index).query)
    End Function

    Private Function GetResponseData(ByVal Index As Integer) As Byte()
        Return FromHex(QueryTable(Index).response)
    End Function

    ''' <summary>
    ''' The value of a code function on a Sentinel key, read from its cells as the Actikey versions
    ''' read theirs: "0001" gives 999 once the key is read, a product's version or module its cell,
    ''' a date the sum of its cells (2100 once the year reaches 2100), the rent time its two cells
    ''' between 1 and 65529. Any other function, or a key not found, gives 0.
    ''' </summary>
    Private Function ChecksumDongleUSB(ByVal Serial As String, ByVal Index As String) As Integer
        Dim Cells() As Integer
        Select Case Index
            Case "0001" : Cells = Nothing
            Case "4710", "6920" : Cells = New Integer() {15}
            Case "2011", "4529" : Cells = New Integer() {16}
            Case "3112", "1222" : Cells = New Integer() {17}
            Case "5597", "3641" : Cells = New Integer() {18}
            Case "7613" : Cells = New Integer() {34}
            Case "2793" : Cells = New Integer() {35}
            Case "5314" : Cells = New Integer() {54}
            Case "3824" : Cells = New Integer() {55}
            Case "5401" : Cells = New Integer() {40, 41, 42}
            Case "6289" : Cells = New Integer() {52, 53}
            Case "6233" : Cells = New Integer() {44, 45}
            Case "8814" : Cells = New Integer() {61, 39}
            Case "1657" : Cells = New Integer() {63}
            Case "5533" : Cells = New Integer() {56}
            Case "0496" : Cells = New Integer() {37}
            Case "3265" : Cells = New Integer() {31}
            Case Else : Return 0
        End Select

        Dim Reg() As String = ReadRegistreUSB(Serial)
        If Reg Is Nothing Then Return 0
        If Index = "0001" Then Return 999
        If Index = "8814" Then
            For Each Cell As Integer In Cells
                If CInt(Reg(Cell)) > 0 AndAlso CInt(Reg(Cell)) < 65530 Then ChecksumDongleUSB += CInt(Reg(Cell))
            Next
        ElseIf Cells.Length > 1 AndAlso CInt(Reg(Cells(0))) >= 2100 Then
            Return 2100
        Else
            For Each Cell As Integer In Cells
                ChecksumDongleUSB += CInt(Reg(Cell))
            Next
        End If
    End Function

    Private Shared Function FromHex(ByVal Hex As String) As Byte()
        Dim Data(Hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To Data.Length - 1
            Data(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
        Next
        Return Data
    End Function

#End Region

End Class
