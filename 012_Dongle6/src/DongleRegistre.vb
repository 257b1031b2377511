''' <summary>
''' Holds a licence record as two integer registers and loads and stores them through the Dongle2
''' client. When the record is not read from the physical dongle, the constructor fetches both
''' registers, decrypts them with ToArray and copies them in, and throws if neither read returned
''' data. The typed properties each map to fixed register slots, and any slot at or above 1000000
''' counts as unset. Save and SaveOneInstance encrypt a register with ToEncryptedByte and write it
''' back. SetValidated, IsValidated, the save methods and WakeServer each build their own client,
''' with credentials from GetCredentialDongle2 and a proxy taken from the current user's registry.
''' </summary>
Friend Class DongleRegistre
    ''' <summary>
    ''' Set once by the constructor. Read, Save and SaveOneInstance pass it unchanged, while
    ''' SetValidated and IsValidated strip its spaces first. IsSentinel and the SubLimit setter test
    ''' its prefix.
    ''' </summary>
    Public ReadOnly Serial As String
    ''' <summary>
    ''' The main register has 47 slots, indexed 0 to 46, and each starts at 1000000, the marker the
    ''' getters treat as unset. Slots 0-5 hold module types and 6-17 hold major/minor version pairs.
    ''' Slots 18-33 hold dates and settings, with 32-33 being the DateFrom hour and minute. Slots
    ''' 34-46 hold flags and SubLimit.
    ''' </summary>
    Private Registre() As Integer = New Integer() { _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000, _
        1000000}
    ''' <summary>
    ''' A separate four-slot register, read with ReadDongleOneInstance and written only by
    ''' SaveOneInstance. The Rent* properties map to its slots 0-3, in order.
    ''' </summary>
    Private RegistreOneInstance() As Integer = New Integer() { _
        1000000, _
        1000000, _
        1000000, _
        1000000}
    ''' <summary>
    ''' When True, the constructor skips every server read, so both registers keep their unset
    ''' markers and HaveCode stays False.
    ''' </summary>
    Public ReadOnly FromDongle As Boolean

    ''' <summary>
    ''' Whether the object can be built depends on the server: with FromDongle False, a successful
    ''' read of either register is required, or the constructor throws.
    ''' </summary>
    Public Sub New(ByVal Serial As String, ByVal FromDongle As Boolean)
        Me.Serial = Serial
        Me.FromDongle = FromDongle
        If FromDongle = True Then
            'On n'enregistre pas sur AMEN.ORG, on utilisera la dongle sinon
        Else
            ' Each network method creates a client, sets its credentials and proxy, makes its
            ' calls, then disposes it. Nothing keeps a client between calls.
            Dim DD2 As Dongle2.Dongle2 = New Dongle2.Dongle2
            DD2.Credentials = GetCredentialDongle2()
            'Gestion du proxy
            Try
                ' Opens the settings key read-only. If it is missing, it is created empty, so
                ' every GetValue below returns its default and no proxy is set.
                Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ObvaNex\Dongle", False)
                If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\ObvaNex\Dongle", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                ' A missing Proxy_Used value defaults to 0 and converts to False, leaving the
                ' client's own proxy settings in place.
                Dim use_proxy As Boolean = regKey.GetValue("Proxy_Used", 0)
                If use_proxy = True Then
                    ' With an empty Proxy_Name, the proxy is built without credentials. Otherwise
                    ' the stored password is decrypted with UnCryptPWD and passed along with the
                    ' name.
                    If Len(regKey.GetValue("Proxy_Name", "")) = 0 Then
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing)
                    Else
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing, New System.Net.NetworkCredential(regKey.GetValue("Proxy_Name", ""), UnCryptPWD(regKey.GetValue("Proxy_PWD", ""))))
                    End If
                End If
                regKey.Close()
            Catch ex As Exception
                ' Any registry or proxy-construction failure clears the proxy instead of aborting
                ' the read.
                DD2.Proxy = Nothing
            End Try
            ' The two reads are independent, so a failure in the first still lets the second run
            ' and set HaveCode.
            Try
                'Enregistrement des variables
                Dim Data() As Byte = DD2.ReadDongle(Serial)
                If Not Data Is Nothing Then
                    ' ToArray always returns an array sized to Registre (47 entries), so the
                    ' length clamp below only matters when the target is shorter.
                    Dim Temp() As Integer = ToArray(Data)
                    Dim LR As Integer = Temp.Length
                    ' The copy length is clamped to the destination. For example, a 47-entry
                    ' result copied into a 47-slot register copies all 47, including any zeros
                    ' ToArray left for fields missing from the decrypted text.
                    If LR > Registre.Length Then LR = Registre.Length
                    Array.Copy(Temp, Registre, LR)
                    ' Set as soon as one register has data, so a failed second read does not cause
                    ' the "no codes" exception.
                    mHaveCode = True
                End If
            Catch ex As Exception
                'On ne fait rien
            End Try
            Try
                'Enregistrement des variables
                Dim Data() As Byte = DD2.ReadDongleOneInstance(Serial)
                If Not Data Is Nothing Then
                    Dim Temp() As Integer = ToArray(Data)
                    Dim LR As Integer = Temp.Length
                    ' Here the clamp applies: the 47-entry result from ToArray is cut to 4, so
                    ' only its first four values reach RegistreOneInstance.
                    If LR > RegistreOneInstance.Length Then LR = RegistreOneInstance.Length
                    Array.Copy(Temp, RegistreOneInstance, LR)
                    mHaveCode = True
                End If
            Catch ex As Exception
                'On ne fait rien
            End Try
            ' Disposal is attempted after both reads whatever their outcome, and its exceptions
            ' are swallowed.
            Try
                'fermeture du webservice
                DD2.Dispose()
            Catch ex As Exception
                'on sait pas pourquoi, mais ça merde parfois
            End Try
            ' Only reached on the server path: if neither read produced data, construction fails
            ' and the caller gets no object.
            If Me.HaveCode = False Then Throw New Exception("There is no codes")
        End If
    End Sub
    ''' <summary>
    ''' True once the constructor has copied data into either register. It is never set on the
    ''' FromDongle path.
    ''' </summary>
    Public ReadOnly Property HaveCode() As Boolean
        Get
            Return mHaveCode
        End Get
    End Property
    ''' <summary>
    ''' VB runs field initializers before the constructor body, so this False is in place before the
    ''' reads above set it, even though it is declared later.
    ''' </summary>
    Private mHaveCode As Boolean = False
    ''' <summary>
    ''' A 32-byte key buffer and, below, a 16-byte IV buffer, matching Rijndael's 256-bit key and
    ''' 128-bit block. ToEncryptedByte and ToArray share them, so data written by one can be read by
    ''' the other.
    ''' </summary>
    Private MPEncryptionDongle() As Byte = New Byte(31) {}
    Private IVEncryptionDongle() As Byte = New Byte(15) {}

#Region "Accesseurs"
    ''' <summary>
    ''' Raw slot access with no unset-marker handling. Valid indexes are 0-46, and anything else
    ''' raises the array's index exception.
    ''' </summary>
    Friend Function GetRegistre(ByVal Index As Integer) As Integer
        Return Registre(Index)
    End Function
    Friend Sub SetRegistre(ByVal Index As Integer, ByVal Value As Integer)
        Registre(Index) = Value
    End Sub
    ''' <summary>
    ''' Sends the space-stripped serial to the server and swallows every failure, so callers cannot
    ''' tell whether it succeeded. Call IsValidated to check.
    ''' </summary>
    Public Sub SetValidated()
        Dim DD2 As Dongle2.Dongle2 = Nothing
        Try
            DD2 = New Dongle2.Dongle2
            DD2.Credentials = GetCredentialDongle2()
            'Gestion du proxy
            Try
                Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ObvaNex\Dongle", False)
                If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\ObvaNex\Dongle", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Dim use_proxy As Boolean = regKey.GetValue("Proxy_Used", 0)
                If use_proxy = True Then
                    If Len(regKey.GetValue("Proxy_Name", "")) = 0 Then
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing)
                    Else
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing, New System.Net.NetworkCredential(regKey.GetValue("Proxy_Name", ""), UnCryptPWD(regKey.GetValue("Proxy_PWD", ""))))
                    End If
                End If
                regKey.Close()
            Catch ex As Exception
                DD2.Proxy = Nothing
            End Try
            DD2.SetValidated(Me.Serial.Replace(" ", ""))
        Catch ex As Exception
            'On ne fait rien
        End Try
        ' Runs whether or not the block above succeeded. Any exception from Dispose, including
        ' when DD2 was never created, lands in the empty handler.
        Try
            'fermeture du webservice
            DD2.Dispose()
        Catch ex As Exception
            'on sait pas pourquoi, mais ça merde parfois
        End Try
    End Sub
    ''' <summary>
    ''' Starts as False and changes only if the server call completes, so any network, credential or
    ''' proxy failure reads as not validated.
    ''' </summary>
    Public Function IsValidated() As Boolean
        Dim DD2 As Dongle2.Dongle2 = Nothing
        IsValidated = False
        Try
            DD2 = New Dongle2.Dongle2
            DD2.Credentials = GetCredentialDongle2()
            'Gestion du proxy
            Try
                Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ObvaNex\Dongle", False)
                If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\ObvaNex\Dongle", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Dim use_proxy As Boolean = regKey.GetValue("Proxy_Used", 0)
                If use_proxy = True Then
                    If Len(regKey.GetValue("Proxy_Name", "")) = 0 Then
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing)
                    Else
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing, New System.Net.NetworkCredential(regKey.GetValue("Proxy_Name", ""), UnCryptPWD(regKey.GetValue("Proxy_PWD", ""))))
                    End If
                End If
                regKey.Close()
            Catch ex As Exception
                DD2.Proxy = Nothing
            End Try
            ' Sends the serial with spaces removed, for example "12 34" becomes "1234", the same
            ' form SetValidated sends.
            IsValidated = DD2.IsValidated(Me.Serial.Replace(" ", ""))
        Catch ex As Exception
            'On ne fait rien
        End Try
        Try
            'fermeture du webservice
            DD2.Dispose()
        Catch ex As Exception
            'on sait pas pourquoi, mais ça merde parfois
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when WriteDongle reports success. Exceptions are reported through
    ''' envoiMail and give False.
    ''' </summary>
    Public Function Save() As Boolean
        Save = False
        Dim DD2 As Dongle2.Dongle2 = Nothing
        Try
            DD2 = New Dongle2.Dongle2
            DD2.Credentials = GetCredentialDongle2()
            'Gestion du proxy
            Try
                Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ObvaNex\Dongle", False)
                If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\ObvaNex\Dongle", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Dim use_proxy As Boolean = regKey.GetValue("Proxy_Used", 0)
                If use_proxy = True Then
                    If Len(regKey.GetValue("Proxy_Name", "")) = 0 Then
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing)
                    Else
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing, New System.Net.NetworkCredential(regKey.GetValue("Proxy_Name", ""), UnCryptPWD(regKey.GetValue("Proxy_PWD", ""))))
                    End If
                End If
                regKey.Close()
            Catch ex As Exception
                DD2.Proxy = Nothing
            End Try
            ' The whole 47-slot register is serialised and encrypted, unset markers included, so
            ' unset fields come back as unset on the next read.
            Dim Data() As Byte = ToEncryptedByte(Registre)
            If DD2.WriteDongle(Serial, Data) = True Then Save = True
        Catch ex As Exception
            envoiMail("DongleRegistre_Save", "Erreur enregistrement sur serveur AMEN.", ex)
        End Try
        Try
            'fermeture du webservice
            DD2.Dispose()
        Catch ex As Exception
            'on sait pas pourquoi, mais ça merde parfois
        End Try
    End Function
    ''' <summary>
    ''' Same flow as Save, but writes the four-slot register through WriteDongleOneInstance and
    ''' reports failures under its own label.
    ''' </summary>
    Public Function SaveOneInstance() As Boolean
        SaveOneInstance = False
        Dim DD2 As Dongle2.Dongle2 = Nothing
        Try
            DD2 = New Dongle2.Dongle2
            DD2.Credentials = GetCredentialDongle2()
            'Gestion du proxy
            Try
                Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ObvaNex\Dongle", False)
                If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\ObvaNex\Dongle", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Dim use_proxy As Boolean = regKey.GetValue("Proxy_Used", 0)
                If use_proxy = True Then
                    If Len(regKey.GetValue("Proxy_Name", "")) = 0 Then
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing)
                    Else
                        DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing, New System.Net.NetworkCredential(regKey.GetValue("Proxy_Name", ""), UnCryptPWD(regKey.GetValue("Proxy_PWD", ""))))
                    End If
                End If
                regKey.Close()
            Catch ex As Exception
                DD2.Proxy = Nothing
            End Try
            Dim Data() As Byte = ToEncryptedByte(RegistreOneInstance)
            If DD2.WriteDongleOneInstance(Serial, Data) = True Then SaveOneInstance = True
        Catch ex As Exception
            envoiMail("DongleRegistre_SaveOneInstance", "Erreur enregistrement sur serveur AMEN.", ex)
        End Try
        Try
            'fermeture du webservice
            DD2.Dispose()
        Catch ex As Exception
            'on sait pas pourquoi, mais ça merde parfois
        End Try
    End Function
#End Region

#Region "Fonctions"
    ''' <summary>
    ''' Joins the values with "|" and encrypts the text with the shared key and IV. Returns Nothing
    ''' if encryption throws, and ToArray reverses the process.
    ''' </summary>
    Private Function ToEncryptedByte(ByRef Data() As Integer) As Byte()
        If Data Is Nothing Then Return Nothing
        Dim ms As New System.IO.MemoryStream
        Dim s As String = ""
        Dim i As Integer
        ' Builds the pipe-separated text. For example, {3, 5, 1000000} becomes "3|5|1000000|"
        ' here, and the trailing bar is cut on the next step.
        For i = 0 To UBound(Data)
            s = s & Data(i) & "|"
        Next
        s = Left(s, Len(s) - 1)
        Try
            'Crypte le fichier
            Dim tdes As New System.Security.Cryptography.RijndaelManaged
            tdes.GenerateKey()
            ' The encryptor uses the MPEncryptionDongle and IVEncryptionDongle buffers, which
            ' ToArray must use too for the round trip to work.
            Dim cryptStream As New System.Security.Cryptography.CryptoStream(ms, tdes.CreateEncryptor(MPEncryptionDongle, IVEncryptionDongle), System.Security.Cryptography.CryptoStreamMode.Write)
            Dim cryptWriter As New System.IO.StreamWriter(cryptStream)
            cryptWriter.Write(s)
            ' Closing the writer flushes its text and the final padded block into the memory
            ' stream. MemoryStream.ToArray still works after the stream is closed.
            cryptWriter.Close()
            cryptStream.Close()
            ToEncryptedByte = ms.ToArray
        Catch ex As Exception
            ToEncryptedByte = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decrypts with the shared key and IV and splits on "|". Returns an array as long as Registre,
    ''' whichever register the caller fills. A decryption failure propagates to the constructor's
    ''' handler.
    ''' </summary>
    Private Function ToArray(ByRef Data() As Byte) As Integer()
        If Data Is Nothing Then Throw New Exception("Data is empty.")
        Dim decryptString As String = ""
        Dim Temp() As Byte = Data
        Dim datastream As New System.IO.MemoryStream(Temp)
        Dim tdes As New System.Security.Cryptography.RijndaelManaged
        Dim cryptStream As New System.Security.Cryptography.CryptoStream(datastream, tdes.CreateDecryptor(MPEncryptionDongle, IVEncryptionDongle), System.Security.Cryptography.CryptoStreamMode.Read)
        Dim cryptReader As New System.IO.StreamReader(cryptStream)
        decryptString = cryptReader.ReadToEnd
        decryptString.ToString()
        cryptReader.Close()
        Dim ArrExploded() As String = Split(decryptString, "|")
        ' Sized to the main register regardless of caller. Slots past the last parsed field keep
        ' the Integer default 0, not 1000000.
        Dim Result() As Integer = New Integer(UBound(Registre)) {}
        Dim i As Integer
        For i = 0 To UBound(Result)
            ' Stops early when the text has fewer fields. For example, "3|5" fills slots 0 and 1
            ' and leaves slots 2-46 at 0.
            If i > UBound(ArrExploded) Then Exit For
            Try
                ' Relies on VB's implicit String-to-Integer conversion. A field that will not
                ' convert, such as "x" or an empty piece, throws and is stored as the unset marker
                ' instead.
                Result(i) = ArrExploded(i)
            Catch ex As Exception
                Result(i) = 1000000
            End Try
        Next i
        Return Result
    End Function
    ''' <summary>
    ''' Decrypts the embedded Base64 constant with locally built key and IV buffers into the service
    ''' password. Returns Nothing on any failure, so the client is then used without credentials.
    ''' </summary>
    Private Shared Function GetCredentialDongle2() As System.Net.NetworkCredential
        Dim IV() As Byte = New Byte(15) {}
        Dim MP() As Byte = New Byte(31) {}
        Dim decryptString As String
        Try
            Dim Temp() As Byte = System.Convert.FromBase64String("PLACEHOLDER_ENCRYPTED_PASSWORD")
            Dim datastream As New System.IO.MemoryStream(Temp)
            Dim tdes As New System.Security.Cryptography.RijndaelManaged
            Dim cryptStream As New System.Security.Cryptography.CryptoStream(datastream, tdes.CreateDecryptor(MP, IV), System.Security.Cryptography.CryptoStreamMode.Read)
            Dim cryptReader As New System.IO.StreamReader(cryptStream)
            decryptString = cryptReader.ReadToEnd
            decryptString.ToString()
            cryptReader.Close()
            ' Pairs the fixed user name with the decrypted text, trimmed of surrounding
            ' whitespace.
            GetCredentialDongle2 = New Net.NetworkCredential("ProtDongle2", decryptString.Trim)
        Catch ex As Exception
            GetCredentialDongle2 = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decrypts a Base64 proxy password read from the registry, using the same scheme as
    ''' GetCredentialDongle2. Any failure, including bad Base64 or a bad block, gives "" instead of
    ''' an exception.
    ''' </summary>
    Private Shared Function UnCryptPWD(ByVal Texte As String) As String
        Dim IV() As Byte = New Byte(15) {}
        Dim MP() As Byte = New Byte(31) {}
        Dim decryptString As String
        Try
            Dim Temp() As Byte = System.Convert.FromBase64String(Texte)
            Dim datastream As New System.IO.MemoryStream(Temp)
            Dim tdes As New System.Security.Cryptography.RijndaelManaged
            Dim cryptStream As New System.Security.Cryptography.CryptoStream(datastream, tdes.CreateDecryptor(MP, IV), System.Security.Cryptography.CryptoStreamMode.Read)
            Dim cryptReader As New System.IO.StreamReader(cryptStream)
            decryptString = cryptReader.ReadToEnd
            decryptString.ToString()
            cryptReader.Close()
            UnCryptPWD = decryptString.Trim()
        Catch ex As Exception
            UnCryptPWD = ""
        End Try
    End Function
    ''' <summary>
    ''' Issues a single IsValidated request for a fixed serial and discards the result. Using
    ''' disposes the client, and every failure is swallowed.
    ''' </summary>
    Friend Shared Sub WakeServer()
        Try
            Using DD2 As New Dongle2.Dongle2
                DD2.Credentials = GetCredentialDongle2()
                'Gestion du proxy
                Try
                    Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ObvaNex\Dongle", False)
                    If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\ObvaNex\Dongle", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Dim use_proxy As Boolean = regKey.GetValue("Proxy_Used", 0)
                    If use_proxy = True Then
                        If Len(regKey.GetValue("Proxy_Name", "")) = 0 Then
                            DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing)
                        Else
                            DD2.Proxy = New System.Net.WebProxy(CStr(regKey.GetValue("Proxy_Address", "")), True, Nothing, New System.Net.NetworkCredential(regKey.GetValue("Proxy_Name", ""), UnCryptPWD(regKey.GetValue("Proxy_PWD", ""))))
                        End If
                    End If
                    regKey.Close()
                Catch ex As Exception
                    DD2.Proxy = Nothing
                End Try
                DD2.IsValidated("5510000001")
            End Using
        Catch ex As Exception
            'On ne fait rien  
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A pure prefix test on Serial: "5510..." is True, anything else is False. It also decides
    ''' whether the SubLimit setter keeps its value.
    ''' </summary>
    Public ReadOnly Property IsSentinel() As Boolean
        Get
            Return (Serial.StartsWith("5510"))
        End Get
    End Property
    ''' <summary>
    ''' Unset slots read as -1, so this is False unless both limits are stored. For example,
    ''' HardLimit 3 with SubLimit 2 gives True, and HardLimit 1 gives False whatever SubLimit is.
    ''' </summary>
    Public ReadOnly Property HaveSubLimit() As Boolean
        Get
            Return (HardLimit > 1 AndAlso SubLimit > 0)
        End Get
    End Property

#Region "Version"
    ''' <summary>
    ''' Six module properties map to slots 0-5 in order. Each returns Undefined when unset,
    ''' otherwise the stored integer cast to ModuleType with no range check.
    ''' </summary>
    Public Property Module_ArchiTECHPC() As ModuleType
        Get
            If Registre(0) >= 1000000 Then
                Return ModuleType.Undefined
            Else
                Return CType(Registre(0), ModuleType)
            End If
        End Get
        Set(ByVal Value As ModuleType)
            ' Stores the enum's underlying value directly. Writing a value of 1000000 or more
            ' would read back as Undefined.
            Registre(0) = Value
        End Set
    End Property
    Public Property Module_DevisCAD() As ModuleType
        Get
            If Registre(1) >= 1000000 Then
                Return ModuleType.Undefined
            Else
                Return CType(Registre(1), ModuleType)
            End If
        End Get
        Set(ByVal Value As ModuleType)
            Registre(1) = Value
        End Set
    End Property
    Public Property Module_KutchCAD() As ModuleType
        Get
            If Registre(2) >= 1000000 Then
                Return ModuleType.Undefined
            Else
                Return CType(Registre(2), ModuleType)
            End If
        End Get
        Set(ByVal Value As ModuleType)
            Registre(2) = Value
        End Set
    End Property
    Public Property Module_Minute3D() As ModuleType
        Get
            If Registre(3) >= 1000000 Then
                Return ModuleType.Undefined
            Else
                Return CType(Registre(3), ModuleType)
            End If
        End Get
        Set(ByVal Value As ModuleType)
            Registre(3) = Value
        End Set
    End Property
    Public Property Module_EdiConvert() As ModuleType
        Get
            If Registre(4) >= 1000000 Then
                Return ModuleType.Undefined
            Else
                Return CType(Registre(4), ModuleType)
            End If
        End Get
        Set(ByVal Value As ModuleType)
            Registre(4) = Value
        End Set
    End Property
    Public Property Module_SoftCAD3D() As ModuleType
        Get
            If Registre(5) >= 1000000 Then
                Return ModuleType.Undefined
            Else
                Return CType(Registre(5), ModuleType)
            End If
        End Get
        Set(ByVal Value As ModuleType)
            Registre(5) = Value
        End Set
    End Property

    ''' <summary>
    ''' Each version is split over two slots, the integer part and a two-digit fraction. This pair
    ''' uses 6 and 7, and the five properties below use 8/9, 10/11, 12/13, 14/15 and 16/17. Returns
    ''' -1 if either slot is unset.
    ''' </summary>
    Public Property Version_ArchiTECHPC() As Double
        Get
            If Registre(6) >= 1000000 Or Registre(7) >= 1000000 Then
                Return -1
            Else
                ' Rebuilds the text with the current culture's decimal separator so the Double
                ' conversion parses it. For example, slots 3 and 5 give "3" & sep & "05", which is
                ' 3.05.
                Return CType(Registre(6) & My.Application.Culture.NumberFormat.NumberDecimalSeparator & Format(Registre(7), "00"), Double)
            End If
        End Get
        Set(ByVal Value As Double)
            ' Fix drops the fraction toward zero, so 3.5 stores 3 here.
            Registre(6) = Fix(Value)
            ' Rounds the remaining fraction to two places through Format. For 3.5, this gives 0.5.
            Dim Temp As Double = Format(Value - Registre(6), "0.00")
            If Temp <> 0 Then
                ' Substring(2) skips the leading "0" and the separator. For example, 0.5 formats
                ' as "0.50", giving "50", so slot 7 is 50 and the getter returns 3.50.
                Registre(7) = CType(Format(Temp, "0.00").Substring(2), Integer)
            Else
                Registre(7) = 0
            End If
        End Set
    End Property
    Public Property Version_DevisCAD() As Double
        Get
            If Registre(8) >= 1000000 Or Registre(9) >= 1000000 Then
                Return -1
            Else
                Return CType(Registre(8) & My.Application.Culture.NumberFormat.NumberDecimalSeparator & Format(Registre(9), "00"), Double)
            End If
        End Get
        Set(ByVal Value As Double)
            Registre(8) = Fix(Value)
            Dim Temp As Double = Format(Value - Registre(8), "0.00")
            If Temp <> 0 Then
                Registre(9) = CType(Format(Temp, "0.00").Substring(2), Integer)
            Else
                Registre(9) = 0
            End If
        End Set
    End Property
    Public Property Version_KutchCAD() As Double
        Get
            If Registre(10) >= 1000000 Or Registre(11) >= 1000000 Then
                Return -1
            Else
                Return CType(Registre(10) & My.Application.Culture.NumberFormat.NumberDecimalSeparator & Format(Registre(11), "00"), Double)
            End If
        End Get
        Set(ByVal Value As Double)
            Registre(10) = Fix(Value)
            Dim Temp As Double = Format(Value - Registre(10), "0.00")
            If Temp <> 0 Then
                Registre(11) = CType(Format(Temp, "0.00").Substring(2), Integer)
            Else
                Registre(11) = 0
            End If
        End Set
    End Property
    Public Property Version_Minute3D() As Double
        Get
            If Registre(12) >= 1000000 Or Registre(13) >= 1000000 Then
                Return -1
            Else
                Return CType(Registre(12) & My.Application.Culture.NumberFormat.NumberDecimalSeparator & Format(Registre(13), "00"), Double)
            End If
        End Get
        Set(ByVal Value As Double)
            Registre(12) = Fix(Value)
            Dim Temp As Double = Format(Value - Registre(12), "0.00")
            If Temp <> 0 Then
                Registre(13) = CType(Format(Temp, "0.00").Substring(2), Integer)
            Else
                Registre(13) = 0
            End If
        End Set
    End Property
    Public Property Version_EdiConvert() As Double
        Get
            If Registre(14) >= 1000000 Or Registre(15) >= 1000000 Then
                Return -1
            Else
                Return CType(Registre(14) & My.Application.Culture.NumberFormat.NumberDecimalSeparator & Format(Registre(15), "00"), Double)
            End If
        End Get
        Set(ByVal Value As Double)
            Registre(14) = Fix(Value)
            Dim Temp As Double = Format(Value - Registre(14), "0.00")
            If Temp <> 0 Then
                Registre(15) = CType(Format(Temp, "0.00").Substring(2), Integer)
            Else
                Registre(15) = 0
            End If
        End Set
    End Property
    Public Property Version_SoftCAD3D() As Double
        Get
            If Registre(16) >= 1000000 Or Registre(17) >= 1000000 Then
                Return -1
            Else
                Return CType(Registre(16) & My.Application.Culture.NumberFormat.NumberDecimalSeparator & Format(Registre(17), "00"), Double)
            End If
        End Get
        Set(ByVal Value As Double)
            Registre(16) = Fix(Value)
            Dim Temp As Double = Format(Value - Registre(16), "0.00")
            If Temp <> 0 Then
                Registre(17) = CType(Format(Temp, "0.00").Substring(2), Integer)
            Else
                Registre(17) = 0
            End If
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Built from year, month and day in slots 18-20 and hour and minute in 32-33. Any unset slot
    ''' or impossible combination yields 2000-01-01 00:00.
    ''' </summary>
    Public Property DateFrom() As Date
        Get
            If Registre(18) >= 1000000 OrElse Registre(19) >= 1000000 OrElse Registre(20) >= 1000000 OrElse _
            Registre(32) >= 1000000 OrElse Registre(33) >= 1000000 Then
                Return New Date(2000, 1, 1, 0, 0, 0)
            End If
            Dim TmpDate As Date
            Try
                ' The Date constructor rejects out-of-range parts, such as month 13 or day 31 in
                ' April, which the handler turns into the 2000-01-01 fallback.
                TmpDate = New Date(Registre(18), Registre(19), Registre(20), Registre(32), Registre(33), 0)
            Catch ex As Exception
                TmpDate = New Date(2000, 1, 1, 0, 0, 0)
            End Try
            Return TmpDate
        End Get
        Set(ByVal Value As Date)
            ' Any year of 2100 or later is replaced by 2100-10-15 00:00, so such dates do not
            ' round-trip.
            If Value.Year >= 2100 Then
                Registre(18) = 2100
                Registre(19) = 10
                Registre(20) = 15
                Registre(32) = 0
                Registre(33) = 0
            Else
                Registre(18) = Value.Year
                Registre(19) = Value.Month
                Registre(20) = Value.Day
                Registre(32) = Value.Hour
                Registre(33) = Value.Minute
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date only, from slots 21-23, with the same unset and invalid fallback to 2000-01-01 and the
    ''' same 2100 cap in the setter.
    ''' </summary>
    Public Property DateTo() As Date
        Get
            If Registre(21) >= 1000000 OrElse Registre(22) >= 1000000 OrElse Registre(23) >= 1000000 Then _
                Return New Date(2000, 1, 1)
            Dim TmpDate As Date
            Try
                TmpDate = New Date(Registre(21), Registre(22), Registre(23))
            Catch ex As Exception
                TmpDate = New Date(2000, 1, 1, 0, 0, 0)
            End Try
            Return TmpDate
        End Get
        Set(ByVal Value As Date)
            If Value.Year >= 2100 Then
                Registre(21) = 2100
                Registre(22) = 10
                Registre(23) = 15
            Else
                Registre(21) = Value.Year
                Registre(22) = Value.Month
                Registre(23) = Value.Day
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same scheme as DateTo, using slots 24-26.
    ''' </summary>
    Public Property DateToDis() As Date
        Get
            If Registre(24) >= 1000000 OrElse Registre(25) >= 1000000 OrElse Registre(26) >= 1000000 Then _
                Return New Date(2000, 1, 1)
            Dim TmpDate As Date
            Try
                TmpDate = New Date(Registre(24), Registre(25), Registre(26))
            Catch ex As Exception
                TmpDate = New Date(2000, 1, 1, 0, 0, 0)
            End Try
            Return TmpDate
        End Get
        Set(ByVal Value As Date)
            If Value.Year >= 2100 Then
                Registre(24) = 2100
                Registre(25) = 10
                Registre(26) = 15
            Else
                Registre(24) = Value.Year
                Registre(25) = Value.Month
                Registre(26) = Value.Day
            End If
        End Set
    End Property
    ''' <summary>
    ''' Slot 27, which returns -1 when unset. The setter stores any integer unchecked.
    ''' </summary>
    Public Property Language() As Integer
        Get
            If Registre(27) >= 1000000 Then Return -1
            Return Registre(27)
        End Get
        Set(ByVal value As Integer)
            Registre(27) = value
        End Set
    End Property
    ''' <summary>
    ''' Slot 28. Any non-zero value reads as True.
    ''' </summary>
    Public Property APJViewer() As Boolean
        Get
            If Registre(28) >= 1000000 Then Return False
            Return (Registre(28) <> 0)
        End Get
        Set(ByVal value As Boolean)
            ' CInt(True) is -1 in VB, so True is stored as -1, which the getter's non-zero test
            ' still reads as True.
            Registre(28) = CInt(value)
        End Set
    End Property
    ''' <summary>
    ''' Slot 29. An unset slot reads as Across rather than an error value.
    ''' </summary>
    Public Property Banniere() As BanniereType
        Get
            If Registre(29) >= 1000000 Then Return BanniereType.Across
            Return Registre(29)
        End Get
        Set(ByVal value As BanniereType)
            Registre(29) = value
        End Set
    End Property
    ''' <summary>
    ''' Slot 30, which returns -1 when unset.
    ''' </summary>
    Public Property CodeDis() As Integer
        Get
            If Registre(30) >= 1000000 Then Return -1
            Return Registre(30)
        End Get
        Set(ByVal value As Integer)
            Registre(30) = value
        End Set
    End Property

    ''' <summary>
    ''' Slot 31, which returns -1 when unset. HaveSubLimit needs it above 1.
    ''' </summary>
    Public Property HardLimit() As Integer
        Get
            If Registre(31) >= 1000000 Then Return -1
            Return Registre(31)
        End Get
        Set(ByVal value As Integer)
            Registre(31) = value
        End Set
    End Property
    '32 : DateFrom H
    '33 : DateFrom M
    Public Property CanUpdateArchiTECHPC() As Boolean
        Get
            If Registre(34) >= 1000000 Then Return False
            ' Only a stored 1 reads as True. Any other value falls out of the getter with
            ' Boolean's default False. This 0/1 flag pattern repeats for slots 35-40 and 42-46.
            If Registre(34) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(34) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property CanUpdateDevisCAD() As Boolean
        Get
            If Registre(35) >= 1000000 Then Return False
            If Registre(35) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(35) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property CanUpdateKutchCAD() As Boolean
        Get
            If Registre(36) >= 1000000 Then Return False
            If Registre(36) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(36) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property CanUpdateEdiConvert() As Boolean
        Get
            If Registre(37) >= 1000000 Then Return False
            If Registre(37) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(37) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property CanUpdateMinute3D() As Boolean
        Get
            If Registre(38) >= 1000000 Then Return False
            If Registre(38) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(38) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property CanUpdateSoftCAD3D() As Boolean
        Get
            If Registre(39) >= 1000000 Then Return False
            If Registre(39) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(39) = IIf(value, 1, 0)
        End Set
    End Property
    ''' <summary>
    ''' Slot 40, using the same 0/1 encoding as the update flags.
    ''' </summary>
    Public Property Redway() As Boolean
        Get
            If Registre(40) >= 1000000 Then Return False
            If Registre(40) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(40) = IIf(value, 1, 0)
        End Set
    End Property
    ''' <summary>
    ''' Slot 41, which returns -1 when unset.
    ''' </summary>
    Public Property SubLimit() As Integer
        Get
            If Registre(41) >= 1000000 Then Return -1
            Return Registre(41)
        End Get
        Set(ByVal value As Integer)
            ' Only serials passing IsSentinel keep the given value. For every other serial, 0 is
            ' stored whatever is passed, so HaveSubLimit stays False.
            If Me.IsSentinel = True Then
                Registre(41) = value
            Else
                Registre(41) = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Slots 42-46 hold further 0/1 flags with the same read rule: only 1 is True.
    ''' </summary>
    Public Property Materials() As Boolean
        Get
            If Registre(42) >= 1000000 Then Return False
            If Registre(42) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(42) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property Renovation() As Boolean
        Get
            If Registre(43) >= 1000000 Then Return False
            If Registre(43) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(43) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property CompatibilityWithFull() As Boolean
        Get
            If Registre(44) >= 1000000 Then Return False
            If Registre(44) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(44) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property Terrain() As Boolean
        Get
            If Registre(45) >= 1000000 Then Return False
            If Registre(45) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(45) = IIf(value, 1, 0)
        End Set
    End Property
    Public Property ArchiWIZARD() As Boolean
        Get
            If Registre(46) >= 1000000 Then Return False
            If Registre(46) = 1 Then Return True
        End Get
        Set(ByVal value As Boolean)
            Registre(46) = IIf(value, 1, 0)
        End Set
    End Property
    ''' <summary>
    ''' The four Rent properties use RegistreOneInstance slots 0-3, which return -1 when unset. They
    ''' persist only through SaveOneInstance, not Save.
    ''' </summary>
    Public Property RentPreviousHour() As Integer
        Get
            If RegistreOneInstance(0) >= 1000000 Then Return -1
            Return RegistreOneInstance(0)
        End Get
        Set(ByVal value As Integer)
            RegistreOneInstance(0) = value
        End Set
    End Property
    Public Property RentPreviousMinute() As Integer
        Get
            If RegistreOneInstance(1) >= 1000000 Then Return -1
            Return RegistreOneInstance(1)
        End Get
        Set(ByVal value As Integer)
            RegistreOneInstance(1) = value
        End Set
    End Property
    Public Property RentNewHour() As Integer
        Get
            If RegistreOneInstance(2) >= 1000000 Then Return -1
            Return RegistreOneInstance(2)
        End Get
        Set(ByVal value As Integer)
            RegistreOneInstance(2) = value
        End Set
    End Property
    Public Property RentNewMinute() As Integer
        Get
            If RegistreOneInstance(3) >= 1000000 Then Return -1
            Return RegistreOneInstance(3)
        End Get
        Set(ByVal value As Integer)
            RegistreOneInstance(3) = value
        End Set
    End Property
End Class
