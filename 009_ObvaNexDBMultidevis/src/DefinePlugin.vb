#Region "Imports"

Imports ObvaNex.Library
#End Region '/Imports

''' <summary>
''' Plug-in definition for the Multidevis databases. It holds the data folder and four Jet
''' connections, plus the decimals and currency symbol read from Params.mdb when the connections
''' open.
''' </summary>
Public Class DefinePlugin

    Implements IDefinePluginLibrary

#Region "Variables"

    ''' <summary>
    ''' Folder where are the WorksApp.mdb file and the data folder.
    ''' </summary>
    ''' <remarks></remarks>
    Dim mFolderDB As String = ""

    ''' <summary>
    ''' The 4 connexions to database.
    ''' 0/Is a link to Bib.Mdb
    ''' 1/Is a link to params.Mdb
    ''' 2/Is a link to WorksApp.Mdb
    ''' 3/Is a link to Clients.Mdb
    ''' </summary>
    ''' <remarks></remarks>
    Dim mConnexion(3) As Data.Common.DbConnection

    ''' <summary>
    ''' Number of decimal for the price
    ''' </summary>
    ''' <remarks></remarks>
    Dim mArroundPrice As Integer = 0

    ''' <summary>
    ''' Number of decimal for the quantity.
    ''' Value: 2 for public version, 4 for professionnal version.
    ''' </summary>
    ''' <remarks></remarks>
    Dim mArroundQuantity As Integer = 0

    ''' <summary>
    ''' Number of decimal for the rate.
    ''' Value: 6
    ''' </summary>
    ''' <remarks></remarks>
    Dim mArroundRate As Integer = 0

    ''' <summary>
    ''' Symbole of the money. Value: "F", "€", "$", ...
    ''' </summary>
    ''' <remarks></remarks>
    Dim mSymbolePrice As String = ""

    ''' <summary>
    ''' True if parameters are saved.
    ''' </summary>
    ''' <remarks></remarks>
    Dim mIsParametred As Boolean = False

    ''' <summary>
    ''' Version of the library. 
    ''' 1/For the library version 1.0.
    ''' 2/For the the database architecture. Includes 2 files: Bib.mdb and Params.mdb.
    ''' Rules is adding columns, not deleted columns. 
    ''' Primary key stay at the top of tables.
    ''' 
    ''' 4 Septembre 2009
    ''' 3/Includes:
    '''  a./Foreigner Keys.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const mVersionLibrary As Integer = 3

#End Region '/Variables

    ''' <summary>
    ''' Dimension -> Item1 -> Unite Simple -> Unite PAO -> ...
    ''' </summary>
    ''' <remarks></remarks>
    Public Dimensions As Dimensions = Nothing

    ''' <summary>
    ''' Set True by finding the registry key in New, by SetParameters, or by
    ''' SetConnexionParameters.
    ''' </summary>
    Private mIsInitialized As Boolean = False

    Private ReadOnly NameOfAssembly As String

    Private Const DefaultFolderPath As String = "C:\Program Files\dynalog\multidevis\data"

#Region "Events"
    Public Event SendError(ModulName As String, Message As String) Implements IDefinePlugin.SendError
    Public Event SendErrorEx(ModulName As String, ByRef Ex As Exception) Implements IDefinePlugin.SendErrorEx
#End Region '/Events

    ''' <summary>
    ''' Built from the assembly name only, so all versions of this plug-in share one registry
    ''' key.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & Reflection.Assembly.GetExecutingAssembly.GetName.Name

    Public Sub New()
        NameOfAssembly = Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
        ' The same key is written by SetParameters. If the key is missing, the default folder
        ' is used and IsInitialized stays False. If the key exists without a "Data" value, the
        ' default folder is used but the plug-in still counts as initialized.
        Using mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If mKey IsNot Nothing Then
                mFolderDB = mKey.GetValue("Data", DefaultFolderPath)
                mIsInitialized = True
            Else
                mFolderDB = DefaultFolderPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' To close all database.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() _
    Implements IDisposable.Dispose

        'Close connection
        If mConnexion IsNot Nothing Then _
        Close()

        ' Disposed here because Dimensions.Initializes attaches itself to this plug-in.
        If Dimensions IsNot Nothing Then
            Dimensions.Dispose()
            Dimensions = Nothing
        End If

        ' Dispose has released everything, so finalization is not needed.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Get if the library is initialised
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsInitialized() As Boolean _
    Implements IDefinePlugin.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property

    ''' <summary>
    ''' Get a string to write in the registry.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property PathInRegistry() As String _
    Implements IDefinePlugin.PathInRegistry
        Get
            ' The same key that New reads and SetParameters writes.
            Return RegKey
        End Get
    End Property

    ''' <summary>
    ''' To get a connexion.
    ''' </summary>
    ''' <param name="Index">Item(0): link to Bib.Mdb,
    ''' Item(1): link to Params.mdb,
    ''' Item(2): link to WorksApp.Mdb,
    ''' Item(3): link to Clients.mdb</param>
    ''' <value>Look the name of the library, here (Item,ItemConnector)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Connexion(ByVal Index As Integer) _
    Implements IDefinePluginLibrary.Connexion
        Get
            ' Valid indexes are 0 to 3. Slots are Nothing before SetConnexion and after Close.
            Return mConnexion(Index)
        End Get
    End Property

    ''' <summary>
    ''' Descrition of the library
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Description() As String _
    Implements IDefinePluginLibrary.Description
        Get
            Return "Connecteur pour les bases de données de Multidevis©." & vbCrLf & "Multidevis© est une marque déposé de SAGE©."
        End Get
    End Property

    ''' <summary>
    ''' Name of the library. Multidevis
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String _
    Implements IDefinePluginLibrary.Name
        Get
            Return "Multidevis"
        End Get
    End Property

    ''' <summary>
    ''' Version of this library
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As Version _
    Implements IDefinePluginLibrary.Version
        Get
            Return Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    ''' <summary>
    ''' To get the version of the library.
    ''' Every editor can use this library.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Readonly Property VersionLibrary() As Integer _
    Implements IDefinePluginLibrary.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property

    ''' <summary>
    ''' Get the Logo.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Logo() As System.Drawing.Image _
    Implements IDefinePluginLibrary.Logo
        Get
            Try
                ' The stream stays open because the image reads from it for its whole life.
                Dim mStream As New IO.MemoryStream
                My.Resources.MultiDevis.Save(mStream)
                mStream.Position = 0
                Return System.Drawing.Image.FromStream(mStream, True, True)
            Catch ex As Exception
                ' Any failure of the stream route falls back to the icon's own bitmap.
                Return My.Resources.MultiDevis.ToBitmap
            End Try
        End Get
    End Property

    ''' <summary>
    ''' If true, it's not necessary to add Format for the library.
    ''' Ex: Nomenclature doesn't need it, but Multidevis need it.
    ''' Less heavy into SaleEstimate.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean _
    Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' To get the last (if initialised) file name.
    ''' To get the path of database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName() As String _
    Implements IDefinePluginLibrary.FileName
        Get
            ' Returns the data folder, not a file name.
            Return mFolderDB
        End Get
    End Property

    ''' <summary>
    ''' Deciamle for the price.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ArroundPrice As Integer _
    Implements IDefinePluginLibrary.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property

    ''' <summary>
    ''' Decimale for the quantity. Ex: 2 for public version, 4 for professional version.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ArroundQuantity As Integer _
    Implements IDefinePluginLibrary.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property

    ''' <summary>
    ''' Decimale for the rate.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>6</remarks>
    Public ReadOnly Property ArroundRate As Integer _
    Implements IDefinePluginLibrary.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property

    ''' <summary>
    ''' Get the symbole of price (Fr, $, €, ...)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SymbolePrice As String _
    Implements IDefinePluginLibrary.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property

    ''' <summary>
    ''' If true, plugin is moved.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsMoved() As Boolean Implements IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' If true, plugin is movable and can be moved.
    ''' If IsMoved is set to True, set to True too.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsMovable() As Boolean Implements IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True if the parameters can be saved. 
    ''' False if the parameters is on an other system than registry.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsParametersSavable() As Boolean _
    Implements IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True if Parameters are saved into register of Windows.
    ''' False if are just into memory.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsParametersSaved() As Boolean _
    Implements IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property

    ''' <summary>
    ''' If True, Sale Estimates can not write anything into database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property [ReadOnly]() As Boolean _
    Implements IDefinePluginLibrary.ReadOnly
        Get
            ' Always True. SetReadOnly does nothing, so the value cannot change.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' To say to the user he wanna modify the database.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub SetReadOnly(ByVal value As Boolean) _
    Implements IDefinePluginLibrary.SetReadOnly

    End Sub

    Public ReadOnly Property MultiThread() As Boolean _
    Implements IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' To save parameters of the library.
    ''' </summary>
    ''' <param name="FolderDB">The folder for the database (abstract).</param>
    ''' <remarks></remarks>
    Friend Sub SetParameters(ByVal FolderDB As String)

        mFolderDB = FolderDB

        'Save
        If Not IsParametersSaved Then
            ' The registry is written only while mIsParametred is False. Once
            ' SetConnexionParameters has set it, the folder comes from the project and the
            ' registry entry is left unchanged.
            Dim mKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
            If mKey Is Nothing Then
                ' Creates the key on first save, so a later constructor finds it and starts
                ' initialized.
                mKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            End If

            'Data
            mKey.SetValue("Data", mFolderDB)

            mKey.Close()
            mKey.Dispose()
        End If

        ' Marked initialized even when the registry was not written.
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' To assign FileName property with parameter.
    ''' </summary>
    ''' <param name="FileNameFromProject">???</param>
    ''' <remarks></remarks>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) _
    Implements IDefinePluginLibrary.SetConnexion

        'Translation
        Dim mEx As New ExceptionTranslated(Translation.Message.ThisFunctionNotImplemented)
        ' The error is raised as an event before it is thrown, so listeners see it even if the
        ' caller catches the exception. This overload always throws.
        SendErr(mEx)
        Throw mEx
    End Sub

    ''' <summary>
    ''' To save and assign parameters and assign FileName property (database).
    ''' </summary>
    ''' <param name="ParametersFromProject"></param>
    ''' <remarks></remarks>
    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) _
    Implements IDefinePluginLibrary.SetConnexionParameters
        ' Takes back the string returned by GetParametersForProject, which is the folder path.
        mFolderDB = ParametersFromProject

        'Save
        mIsParametred = True

        'Open
        SetConnexion()
        ' Only reached if SetConnexion did not throw. A failed open leaves the folder and
        ' mIsParametred already changed.
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Assign Properties and private variables of this Class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetConnexion() _
    Implements IDefinePluginLibrary.SetConnexion

        'Close
        If mConnexion IsNot Nothing Then _
        Close()

        'Open
        mConnexion = CreateConnexion(mFolderDB)

        'Arround for the price
        Using mCommande As New OleDb.OleDbCommand("SELECT [Decimale] FROM [Monnaie] WHERE [Numero]=1 ORDER BY [Numero];", mConnexion(1))
            ' ExecuteScalar returns an Object that is converted to Integer implicitly. If no
            ' Monnaie row has Numero 1, the result is Nothing, which converts to 0 decimals.
            ' Quantity and rate decimals below are fixed at 2 and 6 and are never read from
            ' the database.
            mArroundPrice = mCommande.ExecuteScalar
        End Using

        'Arround for the quantity
        mArroundQuantity = 2

        'Arround for the rate
        mArroundRate = 6
        ' The symbol is read from the same Monnaie row as the price decimals. If that row is
        ' missing, the symbol becomes Nothing, not "".
        Using mCommande As New OleDb.OleDbCommand("SELECT [Symbole] FROM [Monnaie] WHERE [Numero]=1 ORDER BY [Numero];", mConnexion(1))
            mSymbolePrice = mCommande.ExecuteScalar
        End Using
    End Sub

    ''' <summary>
    ''' To create a connexion to the database
    ''' </summary>
    ''' <param name="ThisFolderDB">Path to the forder of the database</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CreateConnexion(ByVal ThisFolderDB As String) As OleDb.OleDbConnection()

        'Parameters
        Dim mConnexion(3) As OleDb.OleDbConnection

        Try
            'Openning of WorkApp.mdb
            mConnexion(2) = New OleDb.OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & _
                                                      SQL.GetStringForDB(ThisFolderDB & "\WorksApp.Mdb") & ";")
            ' Each database is opened right after it is created. A failure at any step jumps
            ' to the cleanup, which closes whatever is already open.
            mConnexion(2).Open()

            'Get the path of the bibliothèque. Item 0 is the link to the Bib.Mdb used.
            Dim mBiblio As String = mFolderDB & "\Bib\Perso\Bib.mdb"
            ' Defaut=-1 is how Jet stores True. WorksApp.Mdb is opened first because it holds
            ' the path of the default Bib.mdb, and Bib.mdb has to be resolved before it can be
            ' opened.
            Using mCommande As New OleDb.OleDbCommand("SELECT [Chemin] FROM [Bib] WHERE [Defaut]=-1 ORDER BY [Code Bib]", mConnexion(2))
                ' Any error from the query keeps the default path under Bib\Perso. The stored
                ' Chemin is joined straight to "Bib.mdb", so it must end with a separator. For
                ' example, "D:\Data\Bib\" gives "D:\Data\Bib\Bib.mdb".
                Try
                    'Path + Name of Library
                    Dim mChemin As Object = mCommande.ExecuteScalar
                    If mChemin IsNot Nothing AndAlso Not IsDBNull(mChemin) Then mBiblio = mChemin & "Bib.mdb"
                Catch ex As Exception
                End Try
            End Using

            'Open Bib.mdb
            mConnexion(0) = New OleDb.OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & _
                                                        SQL.GetStringForDB(mBiblio) & ";")
            ' The Bib.mdb path comes from the WorksApp query and is not under ThisFolderDB.
            mConnexion(0).Open()

            'Open Params.mdb
            mConnexion(1) = New OleDb.OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & _
                                                      SQL.GetStringForDB(ThisFolderDB & "\Shared\Params.Mdb") & ";")
            mConnexion(1).Open()

            'Open Clients.mdb
            mConnexion(3) = New OleDb.OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & _
                                                      SQL.GetStringForDB(ThisFolderDB & "\Shared\Clients.mdb") & ";")
            mConnexion(3).Open()
        Catch ex As Exception

            'Send error
            SendErr(ex)

            'Close all connecion
            Try
                ' Each slot has its own Try, so a slot that was never created (Nothing) does
                ' not stop the rest from closing. The first failure can happen before any
                ' connection exists.
                mConnexion(0).Close()
                mConnexion(0).Dispose()
            Catch exIn As Exception
            End Try
            Try
                mConnexion(1).Close()
                mConnexion(1).Dispose()
            Catch exIn As Exception
            End Try
            Try
                mConnexion(2).Close()
                mConnexion(2).Dispose()
            Catch exIn As Exception
            End Try
            Try
                mConnexion(3).Close()
                mConnexion(3).Dispose()
            Catch exIn As Exception
            End Try
            ' This clears only the local array. The caller's field is not assigned, because
            ' the exception leaves before the return.
            mConnexion = Nothing

            'Resend error
            Throw ex
        End Try

        ' Index order is 0 Bib, 1 Params, 2 WorksApp, 3 Clients, the same order that Connexion
        ' and Close use.
        Return mConnexion
    End Function

    ''' <summary>
    ''' To show a window to parameting the library.
    ''' </summary>
    ''' <param name="ProductKeyOrelseSerialDongle">product Key or elseSerial Dongle</param>
    ''' <returns>True if parameters is assigned</returns>
    ''' <remarks></remarks>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean _
    Implements IDefinePlugin.ShowParameters
        ' Returns True only when the dialog closes with OK.
        Using mForm As New frmOption(Me)
            Return (mForm.ShowDialog = DialogResult.OK)
        End Using
    End Function

    Public Sub VerificationAndCompact() _
    Implements IDefinePluginLibrary.VerificationAndCompact

    End Sub

    ''' <summary>
    ''' To close all connections on database.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() _
    Implements IDefinePlugin.Close
        ' With On Error Resume Next, a slot that is Nothing or already closed does not stop
        ' the other slots from closing. Afterwards all four slots are Nothing, but the array
        ' itself is kept.
        On Error Resume Next

        'Number 0
        mConnexion(0).Close()
        mConnexion(0).Dispose()
        mConnexion(0) = Nothing

        'Number 1
        mConnexion(1).Close()
        mConnexion(1).Dispose()
        mConnexion(1) = Nothing

        'Number 2
        mConnexion(2).Close()
        mConnexion(2).Dispose()
        mConnexion(2) = Nothing

        'Number 3
        mConnexion(3).Close()
        mConnexion(3).Dispose()
        mConnexion(3) = Nothing
    End Sub

    ''' <summary>
    ''' To send the error into the handle SendError.
    ''' </summary>
    ''' <param name="Message">Error</param>
    ''' <remarks></remarks>
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub

    ''' <summary>
    ''' To send the error into the handle SendError.
    ''' </summary>
    ''' <param name="Ex">Error</param>
    ''' <remarks></remarks>
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

    ''' <summary>
    ''' Demand to create a newDatabase
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase

    End Sub

    ''' <summary>
    ''' Return True if IDefinePlugin.CreateNewDatabase can be used.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' To get to get parameters
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        ' Returns the folder path. SetConnexionParameters accepts this same string.
        Return mFolderDB
    End Function

    ''' <summary>
    ''' True if the library can add custom link between table.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements IDefinePluginLibrary.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property

End Class

''' <summary>
''' Loads the units of measure from the Unite table of Bib.mdb and maps each unit to its primary
''' unit.
''' </summary>
Public Class Dimensions

    Inherits DimensionsGeneric

    ''' <summary>
    ''' Unite -> Unite Primary;
    ''' </summary>
    ''' <remarks></remarks>
    Public UnitConvertion As New SerializableDictionary(Of String, String)

    Public Overloads Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' The base initialization must succeed first. If it fails, nothing is loaded and the
        ' plug-in is not linked.
        If MyBase.Initializes(MyDefPlugin) = False Then _
        Return False

        ' Throws if MyDefPlugin is not this library's DefinePlugin.
        Dim mDefPlugin As DefinePlugin = CType(MyDefPlugin, DefinePlugin)

        'Add to the defPlugin
        mDefPlugin.Dimensions = Me

        Try
            Dim mPlugin_DB As New Plugin_DB(TypeQuerySQL.Read, 1)
            ' Reads the table "Unite", keyed on the column "Unite", through this plug-in's
            ' connections.
            mPlugin_DB.Initializes("Unite", "Unite", mDefPlugin)

            'Get the primary keys.
            Dim mKeys() As String = mPlugin_DB.Keys

            For mBcl = 0 To mKeys.Length - 1
                ' Empty keys are skipped, so they never reach the dictionary.
                If Len(mKeys(mBcl)) <> 0 Then

                    '"Unite Primaire" from "Unite" and conversion
                    Dim mUnitePrimary As String = DimensionsGeneric.ConvertUnit(mKeys(mBcl))

                    'Add at the dictionnary
                    UnitConvertion.Add(mKeys(mBcl), mUnitePrimary)

                    ' An existing unit only takes its decimals from "Nb Decimale". An unknown
                    ' unit gets a new dimension named after its Designation, holding one unit
                    ' with factor 1.
                    Dim mRow As Row = GetRowByUnit(mKeys(mBcl))
                    If mRow Is Nothing Then
                        Dim mDimensionProtected As DimensionProtected = mDimensions.AddDimension(mPlugin_DB.Rows(mKeys(mBcl), "Designation"))

                        mDimensions.AddUnit(mDimensionProtected, _
                                            mPlugin_DB.Rows(mKeys(mBcl), "Designation"), mUnitePrimary, 1, _
                                            mPlugin_DB.Rows(mKeys(mBcl), "Nb Decimale"))
                    Else
                        mRow("Arround") = mPlugin_DB.Rows(mKeys(mBcl), "Nb Decimale")
                    End If

                End If
            Next
        Catch ex As Exception
            ' Any error, including a duplicate key in UnitConvertion, returns False. Entries
            ' added before the error stay, and the plug-in keeps its link to this object.
            Return False
        End Try

        Return True
    End Function

End Class
