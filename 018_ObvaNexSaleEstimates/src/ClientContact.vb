'''<remarks>
''' Cette class gère les coordonnées d'un client
''' </remarks>
<ComClass()>
Public Class ClientContact
    Implements IDisposable
    ' On prépare les valeurs par défaut des champs
#Region "Constantes"
    ''' <summary>
    ''' Defaults are returned when the parent's cached row has no entry for the column; every text
    ''' default is the empty string.
    ''' </summary>
    Private Const default_Code As String = ""
    Private Const default_Name As String = ""
    Private Const default_Address As String = ""
    Private Const default_PostalCode As String = ""
    Private Const default_City As String = ""
    Private Const default_State As String = ""
    Private Const default_Country As String = ""
    Private Const default_Civility As String = ""
    Private Const default_Interlocutor As String = ""
    Private Const default_Phone As String = ""
    Private Const default_Mobile As String = ""
    Private Const default_Fax As String = ""
    Private Const default_Email As String = ""
    ''' <summary>
    ''' Shared ReadOnly because a Uri cannot be a Const; a missing web site reads as Nothing.
    ''' </summary>
    Private Shared ReadOnly default_WebSite As System.Uri = Nothing
    Private Const default_VAT_Number As String = ""

#End Region

#Region "déclaration des propriétés relatives au client"
    ''' <summary>
    ''' All properties read the parent's cached row mRow and write through the parent's table sData
    ''' under the parent's Code, so the parent must be set before any of them is used.
    ''' </summary>
    Private mParent As GeneralitiesDefinition
#End Region

#Region "Définition des propriétés"
    '''<remarks>
    ''' on définit le constructeur d'ou on provient
    ''' </remarks>
    Public Sub New(ByRef Parent As ObvaNex.SaleEstimates.GeneralitiesDefinition)
        ' The parent is stored without a null check; a Nothing parent only fails when a property
        ' is first read or written.
        Me.mParent = Parent
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases the parent reference only; the parent's row and table are left as they are.
        Me.mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    '''<remarks>
    ''' On crée une propriété qui va permettre de revenir tout le long à l'objet parent.
    ''' </remarks>
    Public ReadOnly Property Parent() As GeneralitiesDefinition
        Get
            ' Retourne le parent
            Return Me.mParent
        End Get
    End Property

    Public Property Code() As String
        Get
            ' Retourne le code
            If (Not mParent.mRow.ContainsKey("Client_Code")) Then Return default_Code
            ' The row item is converted to String on return, so the value comes back as text
            ' whatever type the row holds.
            Return Me.mParent.mRow.Item("Client_Code")
        End Get
        Set(ByVal Value As String)
            ' The table is written first, so if Update throws, the cached row keeps its old value
            ' and the getter still matches the stored data.
            mParent.sData.Update(mParent.Code, "Client_Code", Value)
            ' The cache is updated after the table, so the getter returns the new value without
            ' reading the table again.
            mParent.mRow.Item("Client_Code") = Value
        End Set
    End Property

    Public Property Name() As String

        Get
            ' Retourne le nom
            If (Not mParent.mRow.ContainsKey("Client_Name")) Then Return default_Name
            Return Me.mParent.mRow.Item("Client_Name")
        End Get

        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_Name", Value)
            mParent.mRow.Item("Client_Name") = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            ' Retourne l'adresse
            If (Not mParent.mRow.ContainsKey("Client_Address")) Then Return default_Address
            Return Me.mParent.mRow.Item("Client_Address")
        End Get

        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_Address", Value)
            mParent.mRow.Item("Client_Address") = Value
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            ' Retourne le code postal
            If (Not mParent.mRow.ContainsKey("Client_PostalCode")) Then Return default_PostalCode
            Return Me.mParent.mRow.Item("Client_PostalCode")
        End Get
        Set(ByVal Value As String)

            mParent.sData.Update(mParent.Code, "Client_PostalCode", Value)
            mParent.mRow.Item("Client_PostalCode") = Value
        End Set
    End Property

    Public Property City() As String

        Get
            ' Retourne le nom de la ville
            If (Not mParent.mRow.ContainsKey("Client_City")) Then Return default_City
            Return Me.mParent.mRow.Item("Client_City")
        End Get

        Set(ByVal Value As String)

            ' Same write order as the other setters: the table first, then the cached row under
            ' the same column name.
            mParent.sData.Update(mParent.Code, "Client_City", Value)
            mParent.mRow.Item("Client_City") = Value

        End Set
    End Property

    '''<summary>
    ''' On se rends compte que l'état de la ville a deux variables très proches d'ou la présence de variable state et state_name
    ''' </summary>
    Public Property State() As String
        Get
            ' Retourne l'état
            If (Not mParent.mRow.ContainsKey("Client_State")) Then Return default_State
            Return Me.mParent.mRow.Item("Client_State")

        End Get

        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_State", Value)
            mParent.mRow.Item("Client_State") = Value
        End Set
    End Property

    Public Property State_Name() As String
        Get
            ' Retourne l'état
            If (Not mParent.mRow.ContainsKey("Client_State_Name")) Then Return default_State
            ' State_Name has no constant of its own and falls back to default_State.
            Return Me.mParent.mRow.Item("Client_State_Name")

        End Get

        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_State_Name", Value)
            mParent.mRow.Item("Client_State_Name") = Value
        End Set
    End Property




    Public Property Country() As String
        Get
            ' Retourne le pays
            If (Not mParent.mRow.ContainsKey("Client_Country")) Then Return default_Country
            Return Me.mParent.mRow.Item("Client_Country")

        End Get

        Set(ByVal Value As String)

            mParent.sData.Update(mParent.Code, "Client_Country", Value)
            mParent.mRow.Item("Client_Country") = Value
        End Set
    End Property
    Public Property Country_Name() As String
        Get
            ' Retourne le pays
            If (Not mParent.mRow.ContainsKey("Client_Country_Name")) Then Return default_Country
            ' Country_Name also falls back to default_Country.
            Return Me.mParent.mRow.Item("Client_Country_Name")

        End Get

        Set(ByVal Value As String)

            mParent.sData.Update(mParent.Code, "Client_Country_Name", Value)
            mParent.mRow.Item("Client_Country_Name") = Value
        End Set
    End Property

    Public Property Civility() As String
        Get
            ' Retourne la civilité
            If (Not mParent.mRow.ContainsKey("Client_Civility")) Then Return default_Civility
            Return Me.mParent.mRow.Item("Client_Civility")

        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_Civility", Value)
            mParent.mRow.Item("Client_Civility") = Value
        End Set
    End Property

    Public Property Interlocutor() As String

        Get
            ' Retourne l'intervenant principal
            If (Not mParent.mRow.ContainsKey("Client_Interlocutor")) Then Return default_Interlocutor
            Return Me.mParent.mRow.Item("Client_Interlocutor")

        End Get
        Set(ByVal Value As String)
            ' Writes and caches the interlocutor under the parent's code, like every other contact
            ' field.
            mParent.sData.Update(mParent.Code, "Client_Interlocutor", Value)
            mParent.mRow.Item("Client_Interlocutor") = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            ' Retourne le téléphone
            If (Not mParent.mRow.ContainsKey("Client_Phone")) Then Return default_Phone
            Return Me.mParent.mRow.Item("Client_Phone")

        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_Phone", Value)
            mParent.mRow.Item("Client_Phone") = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            ' Retourne le mobile
            If (Not mParent.mRow.ContainsKey("Client_Mobile")) Then Return default_Mobile
            Return Me.mParent.mRow.Item("Client_Mobile")

        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_Mobile", Value)
            mParent.mRow.Item("Client_Mobile") = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            ' Retourne le fax
            If (Not mParent.mRow.ContainsKey("Client_Fax")) Then Return default_Fax
            Return Me.mParent.mRow.Item("Client_Fax")

        End Get
        Set(ByVal Value As String)
            mParent.sData.Update(mParent.Code, "Client_Fax", Value)
            mParent.mRow.Item("Client_Fax") = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            ' Retourne le mail
            If (Not mParent.mRow.ContainsKey("Client_Email")) Then Return default_Email
            Return Me.mParent.mRow.Item("Client_Email")

        End Get
        Set(ByVal Value As String)

            mParent.sData.Update(mParent.Code, "Client_Email", Value)
            mParent.mRow.Item("Client_Email") = Value

        End Set
    End Property

    '''<remarks>
    ''' Le site web ayant un format spécifique, il faut déclarer une class spéciale pour le gérer
    ''' </remarks>
    Public Property WebSite() As System.Uri
        Get
            ' Retourne le site web
            If Not mParent.mRow.ContainsKey("Client_WebSite") Then Return default_WebSite
            ' The stored text is parsed again on every read, so each call returns a new Uri.
            Dim uri As Uri
            Try
                ' Any exception from the Uri constructor, such as a relative address or the empty
                ' string written for Nothing, makes the getter return Nothing instead of failing.
                uri = New Uri(Me.mParent.mRow.Item("Client_WebSite"))
            Catch ex As Exception
                uri = Nothing
            End Try
            Return uri
        End Get
        Set(ByVal Value As System.Uri)
            ' Nothing is stored as an empty string, which later reads back as Nothing through the
            ' getter's catch.
            Dim s As String = ""
            If Not Value Is Nothing Then s = Value.ToString

            ' The table and the cache both get the same string, so a later read parses exactly
            ' what was written.
            mParent.sData.Update(mParent.Code, "Client_WebSite", s)
            mParent.mRow.Item("Client_WebSite") = s

        End Set
    End Property
    Public Property VAT_Number() As String
        Get
            ' Retourne le numéro de TVA
            If Not mParent.mRow.ContainsKey("Client_VAT_Number") Then Return default_VAT_Number
            Return Me.mParent.mRow.Item("Client_VAT_Number")

        End Get
        Set(ByVal Value As String)
            ' Written like the text fields, table first and cache second.
            mParent.sData.Update(mParent.Code, "Client_VAT_Number", Value)
            mParent.mRow.Item("Client_VAT_Number") = Value
        End Set
    End Property
#End Region


End Class
