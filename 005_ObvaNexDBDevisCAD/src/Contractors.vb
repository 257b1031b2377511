' Serves the contractors table either from the database, through the inherited Plugin_DB members,
' or from the Outlook address lists when the plugin definition asks for Outlook. Initializes picks
' the mode once, and each overridden member then branches on mUseOutlook, handing database mode to
' MyBase. In Outlook mode MakeKeys walks every address list and entry to build the codes in mKeys,
' the parallel titles in mTitles and, per list, the entry codes in mKeysComplet. Reads and writes
' split a code on the delimitation, find the list with GetCarnet and the entry with GetAddress,
' then read or edit the contact item behind it. Outlook writes first pass through CallUserModif,
' which can cancel them. The code format, delimitation, auto-resize flag and layout come from the
' Parameters table in both modes.
#Region "Imports"

Imports ObvaNex.Library
Imports System.Windows.Forms
Imports Microsoft.Win32

#End Region ' Imports

''' <summary>
''' In Outlook mode a code is either a list name alone or a list name, the delimitation and an entry
''' name. With '¤', list 'ListA' and entry 'EntryB' give 'ListA¤EntryB'. Any '¤' inside either name
''' is removed first, so Split yields one or two parts.
''' </summary>
Public Class Contractors
    Inherits Plugin_DB

#Region "Public"

    ''' <summary>
    ''' Create the table to manage the contractors.
    ''' </summary>
    Public Sub New()
        ' The constructor only names the table and its code column; no connection or Outlook
        ' object exists until Initializes runs.
        mNameTable = "Contractors"
        mNameColumnOfCode = "Code"
    End Sub

    ''' <summary>
    ''' Initializes the table.
    ''' </summary>
    ''' <param name="MyDefPlugin">Definition of access and communication.</param>
    ''' <returns>Return <see langword="true"/> if initialization is good, otherwise <see langword="false"/>.</returns>
    ''' <remarks>This method must be called just after having set the parent of the window containing this instance object and the language.</remarks>
    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        'Set the type of SQL query
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL
        ' The cast to DefinePlugin throws for any other IDefinePlugin implementation. The
        ' UseOutlook flag read here fixes the mode for the life of the instance, since nothing
        ' else assigns mUseOutlook.
        mUseOutlook = CType(MyDefPlugin, DefinePlugin).UseOutlook
        If mUseOutlook Then
            Try
                ' The application is created late-bound through CreateObject and held as Object,
                ' so every later Outlook call is resolved at run time. If it cannot be created,
                ' the error is reported, shown, and initialization returns False.
                mOutlook = CreateObject("Microsoft.Office.Interop.Outlook.Application")
            Catch ex As Exception
                MyDefPlugin.SendErr(ex)
                MsgBox(ex.Message)
                Return False
            End Try
            ' MyBase.Initializes is not called in this branch, so the definition, connection and
            ' read-only flag are set here. The connection is still needed because the Parameters
            ' queries below run in both modes.
            Me.MyDefPlugin = MyDefPlugin
            mConnexion = MyDefPlugin.Connexion(mIndexConnexion)
            If mConnexion Is Nothing Then Return False
            mReadOnly = MyDefPlugin.ReadOnly
            ' The delimitation and format queries below overwrite these values in every case,
            ' using an empty string when the row is missing or the query fails. Auto-resize keeps
            ' True if its query fails.
            mCodeFormat = ""
            mCodeDelimitation = "¤"
            mAutoResizeCodeFormat = True
            'Hide = 6 (contact), Reference = 1 (text)
            mColumns = New Library.Columns("Outlook")
            ' The Outlook column set is declared in code. Its names must match the keys of
            ' GetEmptyRow and the column names handled by Rows and Update; only Code is the
            ' primary key.
            With mColumns
                With .Add("Code", "Code", .NameOfTable)
                    .IsPrimaryKey = True
                    .Unique = True
                    .Type = Library.ColumnTypeDefinition.PrimaryKey
                End With
                With .Add("Reference", "Reference", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Reference
                End With
                ' Hidden and HiddenCode map to the contact user properties APCHidden and
                ' APCHiddenCode, and Reference maps to APCReference. The text columns below map to
                ' business fields of the contact.
                With .Add("Hidden", "Hidden", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Hidden
                End With
                With .Add("HiddenCode", "HiddenCode", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Hidden
                End With
                'Contact
                With .Add("Society", "Society", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Address", "Address", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("PostalCode", "PostalCode", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("City", "City", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("State", "State", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                ' State and Country are never read from or written to Outlook and always read as
                ' empty. The contact's state and country text travel through State_Name and
                ' Country_Name.
                With .Add("State_Name", "State_Name", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Country", "Country", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Country_Name", "Country_Name", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Phone", "Phone", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Mobile", "Mobile", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Fax", "Fax", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("Email", "Email", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                With .Add("WebSite", "WebSite", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.Text
                End With
                ' Observation is typed RFT. On write, the converter's plain Text, not its Rtf,
                ' goes into the contact body.
                With .Add("Observation", "Observation", .NameOfTable)
                    .IsPrimaryKey = False
                    .Unique = False
                    .Type = Library.ColumnTypeDefinition.RFT
                End With
            End With
            ' MakeKeys needs mOutlook and the delimitation set above. If it fails, for example
            ' when two address lists reduce to the same name, the failure is reported as Err52704
            ' and initialization returns False.
            Try
                MakeKeys()
            Catch ex As Exception
                Dim MyEx As New Library.ExceptionTranslated(Translation.Message.Err52704, ex)
                MyDefPlugin.SendErr(MyEx)
                MsgBox(MyEx.Message)
                Return False
            End Try
        Else
            ' Database mode relies on MyBase.Initializes. If that returns False, the Parameters
            ' reads below are not attempted.
            If Not MyBase.Initializes(MyDefPlugin) Then Return False
        End If
        Try
            ' ExecuteScalar gives Nothing when the FormatCodeContractor row is missing, which
            ' becomes an empty format. A query error is swallowed with the same result.
            mCodeFormat = CType(GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeContractor' ORDER BY [Id]"), Data.Common.DbCommand).ExecuteScalar()
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch ex As Exception
            mCodeFormat = ""
        End Try
        Try
            ' Same pattern for the delimitation: a missing row or a failing query leaves it as an
            ' empty string.
            mCodeDelimitation = CType(GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeContractor' ORDER BY [Id]"), Data.Common.DbCommand).ExecuteScalar()
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try
        Try
            ' The setter and the options store the text of a Boolean ('True'), which CBool reads
            ' as well as '1'. If the query fails, the value set earlier is kept.
            mAutoResizeCodeFormat = CBool(CType(GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeContractor' ORDER BY [Id]"), Data.Common.DbCommand).ExecuteScalar())
        Catch ex As Exception

        End Try
        Try
            ' mLayout is replaced with a fresh view style before loading. A missing or empty
            ' LayoutContractor row leaves that default in place, and memLayout keeps its previous
            ' bytes (empty on a new instance).
            mLayout = New Library.TableViewStyle.ViewStyle
            Dim Temp As String = CType(GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutContractor' ORDER BY [Id];"), Data.Common.DbCommand).ExecuteScalar()
            If Temp IsNot Nothing Then
                If Temp.Length > 0 Then
                    ' memLayout keeps the UTF-8 bytes of the text exactly as stored, so the Layout
                    ' setter compares a new layout against what the database holds.
                    memLayout = Text.Encoding.UTF8.GetBytes(Temp)
                    mLayout.Open(memLayout)
                End If
            End If
        Catch ex As Exception
        End Try
        If mUseOutlook Then
            ' A '.' delimitation in Outlook mode is reported but does not fail initialization. The
            ' check uses the value just loaded from Parameters.
            If mCodeDelimitation = "." Then
                Beep()
                MyDefPlugin.SendErr("Your code delimitation of contact is not valid." & vbCrLf & "Change by another character.")
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the reference to the late-bound Outlook application is dropped here before
    ''' MyBase.Dispose runs.
    ''' </summary>
    Public Overrides Sub Dispose()
        mOutlook = Nothing
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Fill the dictionary of codes.
    ''' </summary>
    Protected Overrides Sub MakeKeys()
        ' The caches are emptied before the walk. If enumerating Outlook throws partway, mKeys and
        ' mTitles stay Nothing rather than holding stale keys.
        If mUseOutlook Then
            mKeys = Nothing : mTitles = Nothing : mKeysComplet.Clear()
            Dim Doubles As New List(Of String)
            Dim Keys As New List(Of String)
            Dim Titles As New List(Of String)
            Dim AddressList As Object = mOutlook.Session.AddressLists
            For Each MyAddress As Object In AddressList
                ' Each list contributes its own key, its name without the delimitation, with the
                ' same text as its title. A list therefore shows as a row whose Society is its
                ' name.
                Dim Key As String = MyAddress.Name.Replace(mCodeDelimitation, "")
                Keys.Add(Key) : Titles.Add(Key)
                Dim Codes As New List(Of String)
                ' Each entry's code is the list key, the delimitation and the entry name with the
                ' delimitation removed; entry 'A¤B' in list 'L' gives 'L¤AB'. The first occurrence
                ' goes into Keys, with the contact's company name as title, or empty when the
                ' entry has no contact item. Later occurrences go only to Doubles.
                For Each MyContact As Object In MyAddress.AddressEntries
                    Dim Key2 As String = Key & mCodeDelimitation & MyContact.Name.Replace(mCodeDelimitation, "")
                    If Keys.IndexOf(Key2) < 0 Then
                        Keys.Add(Key2)
                        Dim MyContact2 As Object = MyContact.GetContact()
                        If MyContact2 IsNot Nothing Then
                            Titles.Add(IIf(MyContact2.CompanyName Is Nothing, "", MyContact2.CompanyName))
                        Else
                            Titles.Add("")
                        End If
                    Else
                        Doubles.Add(Key2)
                    End If
                    ' Codes receives every entry, duplicates included, so position i in it matches
                    ' AddressEntries(i + 1). GetAddress uses that match as its fast path.
                    Codes.Add(Key2)
                Next
                ' SortedDictionary.Add throws if two lists reduce to the same key, which aborts
                ' the whole rebuild.
                mKeysComplet.Add(Key, Codes)
            Next
            ' Duplicate codes are reported in one message, joined by ', '. Only the first entry
            ' carrying a duplicated name can be reached by its code, because both lookups in
            ' GetAddress return the first match.
            If Doubles.Count > 0 Then
                Beep()
                If MyDefPlugin IsNot Nothing Then MyDefPlugin.SendErr(Library.Generals.Translator.Translate(Translation.Message.Err52703, Join(Doubles.ToArray, ", ")))
            End If
            ' Keys and Titles were filled in step, so mTitles(i) is the title of mKeys(i). Any
            ' later edit to one array must make the matching edit to the other.
            mKeys = Keys.ToArray : mTitles = Titles.ToArray
        Else
            MyBase.MakeKeys()
        End If
    End Sub

    ''' <summary>
    ''' Return default values to add a new contractor.
    ''' </summary>
    Private Function GetEmptyRow() As Library.Row
        ' Holds every Outlook column with an empty or False default. Rows(Code) thus returns the
        ' full column set even for a list-level code, where only Code and Society are filled.
        Dim MyRow As New Library.Row
        MyRow.Add("Code", "")
        MyRow.Add("Reference", "")
        MyRow.Add("Hidden", False)
        MyRow.Add("HiddenCode", False)
        MyRow.Add("Society", "")
        MyRow.Add("Address", "")
        MyRow.Add("PostalCode", "")
        MyRow.Add("City", "")
        MyRow.Add("State", "")
        MyRow.Add("State_Name", "")
        MyRow.Add("Country", "")
        MyRow.Add("Country_Name", "")
        MyRow.Add("Phone", "")
        MyRow.Add("Mobile", "")
        MyRow.Add("Fax", "")
        MyRow.Add("Email", "")
        MyRow.Add("WebSite", "")
        MyRow.Add("Observation", "")
        Return MyRow
    End Function

#End Region ' Public

#Region "Properties"

#Region "Format Code"

    Public Overrides Property CodeDelimitation() As String
        Get
            Return MyBase.CodeDelimitation
        End Get
        Set(ByVal Value As String)
            ' Refused in Outlook mode and whenever the table already holds rows, since existing
            ' codes would no longer match the new delimitation. The database is written before the
            ' field, so an UPDATE that touches no row (no DelimitationCodeContractor row) raises
            ' Err52701 and leaves the value in memory unchanged.
            If mUseOutlook Then Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            Using Temp As Data.Common.DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If Temp.ExecuteScalar() > 0 Then Throw New Library.ExceptionTranslated(Translation.Message.Err52700)
            End Using
            Using Temp As Data.Common.DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(Value) & " WHERE [Id]='DelimitationCodeContractor';", mConnexion)
                If Temp.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.Err52701)
            End Using
            mCodeDelimitation = Value
        End Set
    End Property

#End Region ' Format Code

#Region "Styles"

    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(ByVal Value As String)
            If mUseOutlook Then Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            Using Temp As Data.Common.DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If Temp.ExecuteScalar() > 0 Then Throw New Library.ExceptionTranslated(Translation.Message.Err52700)
            End Using
            ' Same guards and order as CodeDelimitation. A zero-row UPDATE means the
            ' FormatCodeContractor row is missing; it raises Err52702 and mCodeFormat stays as it
            ' was.
            Using Temp As Data.Common.DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(Value) & " WHERE [Id]='FormatCodeContractor';", mConnexion)
                If Temp.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.Err52702)
            End Using
            mCodeFormat = Value
        End Set
    End Property

    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
        Set(ByVal Value As Boolean)
            If mUseOutlook Then Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            Using Temp As Data.Common.DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If Temp.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(Translation.Message.Err52700)
            End Using
            ' Same guards and order as the other two setters. A missing
            ' AutoResizeFormatCodeContractor row raises Err52702 and the field keeps its value.
            Using Temp As Data.Common.DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(Value) & " WHERE [Id]='AutoResizeFormatCodeContractor';", mConnexion)
                If Temp.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.Err52702)
            End Using
            mAutoResizeCodeFormat = Value
        End Set
    End Property

#End Region ' Styles

#Region "Layout"

    ''' <summary>
    ''' Get the layout of the table.
    ''' </summary>
    ''' <value>Table layout.</value>
    ''' <returns>Return the layout.</returns>
    ''' <remarks>The layout is saved in xml format and then encoded in UTF8.<br/>
    ''' The new layout is compared with the layout previously saved and is written
    ''' to the database only when it has changed.
    ''' </remarks>
    Public Overrides Property Layout() As Library.TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(ByVal Value As Library.TableViewStyle.ViewStyle)
            Try
                ' Starting from an empty array means a Nothing layout is stored and compared as an
                ' empty string.
                Dim Stream(-1) As Byte
                If Value IsNot Nothing Then Value.Save(Stream)
                Dim Result As String = Text.Encoding.UTF8.GetChars(Stream)
                Dim ResultOrigin As String = Text.Encoding.UTF8.GetChars(memLayout)
                ' When the new text equals what was last loaded or saved, nothing is written, and
                ' neither memLayout nor the base layout changes.
                If Result.CompareTo(ResultOrigin) = 0 Then Exit Property
                ' The layout text is passed through the '?' placeholder filled by AddParameter,
                ' not concatenated into the SQL.
                Using Temp As Data.Common.DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutContractor';", mConnexion)
                    AddParameter(Temp, "Value", Result)
                    If Temp.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(Translation.Message.Err52714)
                End Using
                ' memLayout and MyBase.Layout change only after the UPDATE touched a row. Any
                ' failure, including the zero-row throw just above, is reported through SendErr
                ' and rethrown as Err52714.
                memLayout = Stream
                MyBase.Layout = Value
            Catch ex As Exception
                MyDefPlugin.SendErr(ex)
                Throw New ExceptionTranslated(Translation.Message.Err52714)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Bytes of the layout as last read from or written to the LayoutContractor row; empty until
    ''' one of those happens.
    ''' </summary>
    Dim memLayout() As Byte = {}

#End Region ' Layout

#End Region ' Properties

#Region "Rows"

#Region "Getting a row or one column"

    ''' <summary>
    ''' In Outlook mode the row is rebuilt from the contact on every call. Any exception, including
    ''' one from an unknown code, yields Nothing instead of an error.
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String) As Library.Row
        Get
            Try
                If mUseOutlook Then
                    Dim MyRow As Library.Row = GetEmptyRow()
                    MyRow("Code") = Code
                    ' With '¤', 'ListA' splits into one part and gets only Code and Society, the
                    ' list name. 'ListA¤EntryB' splits into two parts and is resolved through
                    ' GetAddress, which reports the miss and returns Nothing when the entry is
                    ' gone.
                    Dim Keys() As String = Split(Code, mCodeDelimitation)
                    If Keys.Length = 1 Then
                        MyRow("Society") = Code
                    Else
                        Dim Address As Object = GetAddress(Keys)
                        If Address Is Nothing Then Return Nothing
                        Dim MyContact As Object = Address.GetContact()
                        If MyContact Is Nothing Then Return Nothing
                        Try
                            ' Each user property is read inside its own guard. A missing property
                            ' or a failing Find gives the default (False, False, empty) instead of
                            ' failing the whole row.
                            Dim MyUP As Object = MyContact.UserProperties.Find("APCHidden")
                            If MyUP IsNot Nothing Then
                                MyRow("Hidden") = MyUP.Value
                            Else
                                MyRow("Hidden") = False
                            End If
                        Catch ex As Exception
                            MyRow("Hidden") = False
                        End Try
                        Try
                            Dim MyUP As Object = MyContact.UserProperties.Find("APCHiddenCode")
                            If MyUP IsNot Nothing Then
                                MyRow("HiddenCode") = MyUP.Value
                            Else
                                MyRow("HiddenCode") = False
                            End If
                        Catch ex As Exception
                            MyRow("HiddenCode") = False
                        End Try
                        Try
                            Dim MyUP As Object = MyContact.UserProperties.Find("APCReference")
                            If MyUP IsNot Nothing Then
                                MyRow("Reference") = MyUP.Value
                            Else
                                MyRow("Reference") = ""
                            End If
                        Catch ex As Exception
                            MyRow("Reference") = ""
                        End Try
                        MyRow("Society") = IIf(MyContact.CompanyName Is Nothing, "", MyContact.CompanyName)
                        ' The fresh company name is written back into the mTitles cache, so later
                        ' Rows(Code, "Society") calls return it.
                        Dim Index As Integer = Array.IndexOf(mKeys, Code)
                        mTitles(Index) = MyRow("Society")
                        ' Each Outlook field is read through IIf with a Nothing check, so absent
                        ' values become empty strings. IIf evaluates both branches, which here are
                        ' only property reads.
                        MyRow("Address") = IIf(MyContact.BusinessAddressStreet Is Nothing, "", MyContact.BusinessAddressStreet)
                        MyRow("PostalCode") = IIf(MyContact.BusinessAddressPostalCode Is Nothing, "", MyContact.BusinessAddressPostalCode)
                        MyRow("City") = IIf(MyContact.BusinessAddressCity Is Nothing, "", MyContact.BusinessAddressCity)
                        MyRow("State") = ""
                        MyRow("State_Name") = IIf(MyContact.BusinessAddressState Is Nothing, "", MyContact.BusinessAddressState)
                        MyRow("Country") = ""
                        MyRow("Country_Name") = IIf(MyContact.BusinessAddressCountry Is Nothing, "", MyContact.BusinessAddressCountry)
                        MyRow("Phone") = IIf(MyContact.BusinessTelephoneNumber Is Nothing, "", MyContact.BusinessTelephoneNumber)
                        MyRow("Mobile") = IIf(MyContact.MobileTelephoneNumber Is Nothing, "", MyContact.MobileTelephoneNumber)
                        MyRow("Fax") = IIf(MyContact.BusinessFaxNumber Is Nothing, "", MyContact.BusinessFaxNumber)
                        MyRow("Email") = IIf(MyContact.Email1Address Is Nothing, "", MyContact.Email1Address)
                        MyRow("WebSite") = IIf(MyContact.WebPage Is Nothing, "", MyContact.WebPage)
                        MyRow("Observation") = IIf(MyContact.Body Is Nothing, "", MyContact.Body)
                    End If
                    Return MyRow
                Else
                    Return MyBase.Rows(Code)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Code and Society are answered without touching Outlook. Code is echoed back, and Society is
    ''' the cached title at the code's index in mKeys, as last set by MakeKeys, Add or Rows(Code).
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get
            Try
                If mUseOutlook Then
                    If NameOfColumn = "Code" Then
                        Return Code
                    ElseIf NameOfColumn = "Society" Then
                        Dim Index As Integer = Array.IndexOf(mKeys, Code)
                        Return mTitles(Index)
                    Else
                        ' For a list-level code, every other column returns a fixed default. An
                        ' unrecognized column name falls out of the Select and reaches the Return
                        ' Nothing below.
                        Dim Keys() As String = Split(Code, mCodeDelimitation)
                        If Keys.Length = 1 Then
                            Select Case NameOfColumn
                                Case "Hidden"
                                    Return False
                                Case "HiddenCode"
                                    Return False
                                Case "Reference"
                                    Return ""
                                Case "Society"
                                    Return Code
                                Case "Address"
                                    Return ""
                                Case "PostalCode"
                                    Return ""
                                Case "City"
                                    Return ""
                                Case "State", "State_Name"
                                    Return ""
                                Case "Country", "Country_Name"
                                    Return ""
                                Case "Phone"
                                    Return ""
                                Case "Mobile"
                                    Return ""
                                Case "Fax"
                                    Return ""
                                Case "Email"
                                    Return ""
                                Case "WebSite"
                                    Return ""
                                Case "Observation"
                                    Return ""
                            End Select
                        Else
                            ' For an entry, the user-property columns return at once with their
                            ' own defaults. Field columns collect into Value, so a Nothing from
                            ' Outlook, State, Country and any unrecognized column name all come
                            ' back as an empty string.
                            Dim Address As Object = GetAddress(Keys)
                            If Address Is Nothing Then Return Nothing
                            Dim MyContact As Object = Address.GetContact()
                            If MyContact Is Nothing Then Return Nothing
                            Dim Value As Object = Nothing
                            Select Case NameOfColumn
                                Case "Hidden"
                                    Try
                                        Dim MyUP As Object = MyContact.UserProperties.Find("APCHidden")
                                        If MyUP Is Nothing Then Return False
                                        Return MyUP.Value
                                    Catch ex As Exception
                                        Return False
                                    End Try
                                Case "HiddenCode"
                                    Try
                                        Dim MyUP As Object = MyContact.UserProperties.Find("APCHiddenCode")
                                        If MyUP Is Nothing Then Return False
                                        Return MyUP.Value
                                    Catch ex As Exception
                                        Return False
                                    End Try
                                Case "Reference"
                                    Try
                                        Dim MyUP As Object = MyContact.UserProperties.Find("APCReference")
                                        If MyUP Is Nothing Then Return ""
                                        Return MyUP.Value
                                    Catch ex As Exception
                                        Return ""
                                    End Try
                                Case "Society"
                                    Value = MyContact.CompanyName
                                Case "Address"
                                    Value = MyContact.BusinessAddressStreet
                                Case "PostalCode"
                                    Value = MyContact.BusinessAddressPostalCode
                                Case "City"
                                    Value = MyContact.BusinessAddressCity
                                Case "State", "Country"
                                    Value = ""
                                Case "State_Name"
                                    Value = MyContact.BusinessAddressState
                                Case "Country_Name"
                                    Value = MyContact.BusinessAddressCountry
                                Case "Phone"
                                    Value = MyContact.BusinessTelephoneNumber
                                Case "Mobile"
                                    Value = MyContact.MobileTelephoneNumber
                                Case "Fax"
                                    Value = MyContact.BusinessFaxNumber
                                Case "Email"
                                    Value = MyContact.Email1Address
                                Case "WebSite"
                                    Value = MyContact.WebPage
                                Case "Observation"
                                    Value = MyContact.Body
                            End Select
                            If Value Is Nothing Then Value = ""
                            Return Value
                        End If
                    End If
                    Return Nothing
                Else
                    Return MyBase.Rows(Code, NameOfColumn)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' In Outlook mode the count is mKeys.Length, which includes one key per address list as well
    ''' as the entries. If mKeys is Nothing, as after a failed MakeKeys, the exception yields 0.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Try
                If mUseOutlook Then
                    Return mKeys.Length
                Else
                    Return MyBase.Count
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

#End Region ' Getting a row or one column

#Region "Setting a row or one column"

    ''' <summary>
    ''' Copying rows is refused in Outlook mode.
    ''' </summary>
    Public Overrides Sub Add(ByRef Codes As Library.CopyDefinition)
        If mUseOutlook Then
            Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
        Else
            MyBase.Add(Codes)
        End If
    End Sub

    ''' <summary>
    ''' A new entry is accepted only for a two-part code. One part would create a list and three or
    ''' more a sub-level; both are refused with Err52705. Row must hold Society and Email, else
    ''' Err52371 names the missing column; OrElse keeps a Nothing Row from throwing first.
    ''' </summary>
    Public Overrides Sub Add(ByVal Code As String, Optional ByRef Row As Library.Row = Nothing)
        If mUseOutlook Then
            'Codes divides
            Dim Keys() As String = Split(Code, mCodeDelimitation)
            If Keys.Length = 1 Then
                MyDefPlugin.SendErr("You cannot create a new address list '" & Code & "' here.")
                Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            End If
            If Keys.Length > 2 Then
                MyDefPlugin.SendErr("You cannot create a subfolder '" & Code & "'.")
                Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            End If
            If Row Is Nothing OrElse Not Row.ContainsKey("Society") Then Throw New Library.ExceptionTranslated(Translation.Message.Err52371, "Society")
            If Not Row.ContainsKey("Email") Then Throw New Library.ExceptionTranslated(Translation.Message.Err52371, "Email")
            ' The entry name comes from Society, not from the code passed in. With '¤', Code
            ' 'ListA¤x' and Society 'Builder¤Co' give Keys {'ListA', 'BuilderCo'}.
            Keys(1) = Row("Society").Replace(mCodeDelimitation, "")
            Code = Join(Keys, mCodeDelimitation)
            Dim Carnet As Object = GetCarnet(Keys)
            Dim MyContact = Carnet.AddressEntries.Add("SMTP", Keys(1))
            MyContact.Update() 'To avoid bug
            ' The contact item behind the new entry receives every column present in Row. Columns
            ' absent from Row are left untouched.
            Dim MyPro As Object = MyContact.GetContact()
            MyPro.CompanyName = Row("Society")
            MyPro.Email1Address = Row("Email")
            Try
                ' A failure while adding or setting a user property is ignored, so the rest of the
                ' contact is still filled and saved.
                MyPro.UserProperties.Add("APCHidden", 6)
                If Row.ContainsKey("Hidden") Then MyPro.UserProperties.Find("APCHidden").Value = Row("Hidden")
            Catch ex As Exception
            End Try
            Try
                MyPro.UserProperties.Add("APCHiddenCode", 6)
                If Row.ContainsKey("HiddenCode") Then MyPro.UserProperties.Find("APCHiddenCode").Value = Row("HiddenCode")
            Catch ex As Exception
            End Try
            Try
                MyPro.UserProperties.Add("APCReference", 1)
                If Row.ContainsKey("Reference") Then MyPro.UserProperties.Find("APCReference").Value = Row("Reference")
            Catch ex As Exception
            End Try
            If Row.ContainsKey("Address") Then MyPro.BusinessAddressStreet = Row("Address")
            If Row.ContainsKey("PostalCode") Then MyPro.BusinessAddressPostalCode = Row("PostalCode")
            If Row.ContainsKey("City") Then MyPro.BusinessAddressCity = Row("City")
            If Row.ContainsKey("State_Name") Then MyPro.BusinessAddressState = Row("State_Name")
            If Row.ContainsKey("Country_Name") Then MyPro.BusinessAddressCountry = Row("Country_Name")
            If Row.ContainsKey("Phone") Then MyPro.BusinessTelephoneNumber = Row("Phone")
            If Row.ContainsKey("Mobile") Then MyPro.MobileTelephoneNumber = Row("Mobile")
            If Row.ContainsKey("Fax") Then MyPro.BusinessFaxNumber = Row("Fax")
            If Row.ContainsKey("WebSite") Then MyPro.WebPage = Row("WebSite")
            If Row.ContainsKey("Observation") Then
                Try
                    ' Observation arrives as RTF and is converted to plain text for the contact
                    ' body. If the conversion throws, the raw value is stored as it is.
                    Using MyConv As New Library.RichTextBoxDraw
                        MyConv.Rtf = Row("Observation")
                        MyPro.Body = MyConv.Text
                    End Using
                Catch ex As Exception
                    MyPro.Body = Row("Observation")
                End Try
            End If
            MyPro.Save()
            ' After Save, the second code part is replaced by Email1DisplayName and the code is
            ' rebuilt. The result is written into Row, passed ByRef, so the caller receives the
            ' code the entry is stored under.
            Keys(1) = MyPro.Email1DisplayName
            Code = Join(Keys, mCodeDelimitation)
            If Not Row.ContainsKey("Code") Then
                Row.Add1("Code", Code)
            Else
                Row("Code") = Code
            End If
            ' Finding the entry again under the rebuilt code confirms it exists. A miss raises
            ' Err52101 after the contact has already been saved.
            Dim MyAddress As Object = GetAddress(Carnet, Keys)
            If MyAddress Is Nothing Then Throw New Library.ExceptionTranslated(Translation.Message.Err52101, "Email")
            MyPro = MyAddress.GetContact()
            If MyPro Is Nothing Then Throw New Library.ExceptionTranslated(Translation.Message.Err52101, "Email")
            ' The caches are updated without a rebuild. The code is added to mKeys, which is then
            ' sorted, and the Society title is inserted at the code's new index so mTitles stays
            ' parallel.
            Dim Keys2 As New List(Of String)(mKeys)
            Keys2.Add(Code) : Keys2.Sort()
            mKeys = Keys2.ToArray
            ' Sorting the list's codes can move them out of AddressEntries order. GetAddress then
            ' misses on its name check and falls back to its scan.
            mKeysComplet(CType(Carnet, Object).Name.Replace(mCodeDelimitation, "")).Add(Code)
            mKeysComplet(CType(Carnet, Object).Name.Replace(mCodeDelimitation, "")).Sort()
            Dim Ind As Integer = Keys2.IndexOf(Code)
            Keys2 = New List(Of String)(mTitles)
            Keys2.Insert(Ind, Row("Society"))
            mTitles = Keys2.ToArray
        Else
            MyBase.Add(Code, Row)
        End If
    End Sub

    Public Overrides Sub Remove(ByRef Code() As String)
        If mUseOutlook Then
            ' Confirmation is asked once for the whole batch; cancelling throws before anything is
            ' deleted.
            CallUserModif()
            If Code IsNot Nothing AndAlso Code.Length > 0 Then
                For Index As Integer = 0 To Code.Length - 1
                    Dim Keys() As String = Split(Code(Index), mCodeDelimitation)
                    ' Codes are handled in order. A list-level code throws Err52705 at its turn,
                    ' after the earlier entries have already been deleted and dropped from the
                    ' caches.
                    If Keys.Length = 1 Then
                        MyDefPlugin.SendErr("You cannot remove address list '" & Code(Index) & "' here.")
                        Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
                    End If
                    ' The entry resolved by GetAddress is deleted. Its code is then removed from
                    ' mKeys, and the title at the same index from mTitles, keeping the two arrays
                    ' aligned.
                    Dim Carnet As Object = GetAddress(Keys)
                    Carnet.Delete()
                    Dim Keys2 As New List(Of String)(mKeys)
                    Dim Ind As Integer = Keys2.IndexOf(Code(Index))
                    Keys2.Remove(Code(Index))
                    mKeys = Keys2.ToArray
                    mKeysComplet.Remove(Code(Index))
                    Keys2 = New List(Of String)(mTitles)
                    Keys2.RemoveAt(Ind)
                    mTitles = Keys2.ToArray
                Next
            End If
        Else
            MyBase.Remove(Code)
        End If
    End Sub

    ''' <summary>
    ''' Removing everything is refused in Outlook mode.
    ''' </summary>
    Public Overrides Sub RemoveAll()
        If mUseOutlook Then
            Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
        Else
            MyBase.RemoveAll()
        End If
    End Sub

    Public Overloads Overrides Sub Update(ByVal Code As String, ByRef Values As Library.ValuesDefinition)
        If mUseOutlook Then
            ' Only columns present in Values are written, and the contact is saved once at the
            ' end. The flags take Value4 while every text column takes Value1. State and Country
            ' are not looked up.
            CallUserModif()
            Dim Keys() As String = Split(Code, mCodeDelimitation)
            If Keys.Length = 1 Then
                MyDefPlugin.SendErr("You cannot update address list '" & Code & "'.")
                Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            End If
            ' GetAddress returns Nothing for an entry it cannot find, and the late-bound
            ' GetContact call on it then throws to the caller.
            Dim MyContact As Object = GetAddress(Keys).GetContact
            Dim Ind As Integer = -1
            Try
                ' Each user property is created on its first write. Each sits in its own guard, so
                ' a failure there does not stop the field writes below.
                Ind = Values.IndexOf("Hidden")
                If 0 <= Ind Then
                    Dim Temp As Object = MyContact.UserProperties.Find("APCHidden")
                    If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCHidden", 6)
                    Temp.Value = Values(Ind).Value4
                End If
            Catch ex As Exception

            End Try
            Try
                Ind = Values.IndexOf("HiddenCode")
                If 0 <= Ind Then
                    Dim Temp As Object = MyContact.UserProperties.Find("APCHiddenCode")
                    If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCHiddenCode", 6)
                    Temp.Value = Values(Ind).Value4
                End If
            Catch ex As Exception

            End Try
            Try
                Ind = Values.IndexOf("Reference")
                If 0 <= Ind Then
                    Dim Temp As Object = MyContact.UserProperties.Find("APCReference")
                    If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCReference", 1)
                    Temp.Value = Values(Ind).Value1
                End If
            Catch ex As Exception

            End Try
            Ind = Values.IndexOf("Society")
            If 0 <= Ind Then MyContact.CompanyName = Values(Ind).Value1
            Ind = Values.IndexOf("Address")
            If 0 <= Ind Then MyContact.BusinessAddressStreet = Values(Ind).Value1
            Ind = Values.IndexOf("PostalCode")
            If 0 <= Ind Then MyContact.BusinessAddressPostalCode = Values(Ind).Value1
            Ind = Values.IndexOf("City")
            If 0 <= Ind Then MyContact.BusinessAddressCity = Values(Ind).Value1
            Ind = Values.IndexOf("State_Name")
            If 0 <= Ind Then MyContact.BusinessAddressState = Values(Ind).Value1
            Ind = Values.IndexOf("Country_Name")
            If 0 <= Ind Then MyContact.BusinessAddressCountry = Values(Ind).Value1
            Ind = Values.IndexOf("Phone")
            If 0 <= Ind Then MyContact.BusinessTelephoneNumber = Values(Ind).Value1
            Ind = Values.IndexOf("Mobile")
            If 0 <= Ind Then MyContact.MobileTelephoneNumber = Values(Ind).Value1
            Ind = Values.IndexOf("Fax")
            If 0 <= Ind Then MyContact.BusinessFaxNumber = Values(Ind).Value1
            Ind = Values.IndexOf("Email")
            If 0 <= Ind Then MyContact.Email1Address = Values(Ind).Value1
            Ind = Values.IndexOf("WebSite")
            If 0 <= Ind Then MyContact.WebPage = Values(Ind).Value1
            Ind = Values.IndexOf("Observation")
            If 0 <= Ind Then
                Try
                    Using MyConv As New Library.RichTextBoxDraw
                        MyConv.Rtf = Values(Ind).Value1
                        MyContact.Body = MyConv.Text
                    End Using
                Catch ex As Exception
                    MyContact.Body = Values(Ind).Value1
                End Try
            End If
            MyContact.Save()
        Else
            MyBase.Update(Code, Values)
        End If
    End Sub

    Public Overloads Overrides Sub Update(ByVal Code As String, ByVal NamOfColumn As String, ByVal Value As Object)
        If mUseOutlook Then
            ' Each recognized column is written and saved at once. State and Country are accepted
            ' and ignored, and an unrecognized name changes nothing. Failures on user properties
            ' are swallowed, while failures on fields propagate.
            CallUserModif()
            Dim Keys() As String = Split(Code, mCodeDelimitation)
            If Keys.Length = 1 Then
                MyDefPlugin.SendErr("You cannot update address list '" & Code & "'.")
                Throw New Library.ExceptionTranslated(Translation.Message.Err52705)
            End If
            Dim MyContact As Object = GetAddress(Keys).GetContact
            Select Case NamOfColumn
                Case "Hidden"
                    Try
                        Dim Temp As Object = MyContact.UserProperties.Find("APCHidden")
                        If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCHidden", 6)
                        Temp.Value = Value
                        MyContact.Save()
                    Catch ex As Exception

                    End Try
                Case "HiddenCode"
                    Try
                        Dim Temp As Object = MyContact.UserProperties.Find("APCHiddenCode")
                        If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCHiddenCode", 6)
                        Temp.Value = Value
                        MyContact.Save()
                    Catch ex As Exception

                    End Try
                Case "Reference"
                    Try
                        Dim Temp As Object = MyContact.UserProperties.Find("APCReference")
                        If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCReference", 1)
                        Temp.Value = Value
                        MyContact.Save()
                    Catch ex As Exception

                    End Try
                Case "Society"
                    MyContact.CompanyName = Value
                    MyContact.Save()
                Case "Address"
                    MyContact.BusinessAddressStreet = Value
                    MyContact.Save()
                Case "PostalCode"
                    MyContact.BusinessAddressPostalCode = Value
                    MyContact.Save()
                Case "City"
                    MyContact.BusinessAddressCity = Value
                    MyContact.Save()
                Case "State", "Country"
                Case "State_Name"
                    MyContact.BusinessAddressState = Value
                    MyContact.Save()
                Case "Country_Name"
                    MyContact.BusinessAddressCountry = Value
                    MyContact.Save()
                Case "Phone"
                    MyContact.BusinessTelephoneNumber = Value
                    MyContact.Save()
                Case "Mobile"
                    MyContact.MobileTelephoneNumber = Value
                    MyContact.Save()
                Case "Fax"
                    MyContact.BusinessFaxNumber = Value
                    MyContact.Save()
                Case "Email"
                    MyContact.Email1Address = Value
                    MyContact.Save()
                Case "WebSite"
                    MyContact.WebPage = Value
                    MyContact.Save()
                Case "Observation"
                    Try
                        Using MyConv As New Library.RichTextBoxDraw
                            MyConv.Rtf = Value
                            MyContact.Body = MyConv.Text
                        End Using
                    Catch ex As Exception
                        MyContact.Body = Value
                    End Try
                    MyContact.Save()
            End Select
        Else
            MyBase.Update(Code, NamOfColumn, Value)
        End If
    End Sub

    Public Overrides Sub Updates(ByRef Filter As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition)
        If mUseOutlook Then
            ' The filter is turned into codes by GetKeys and handed to the code-array overload,
            ' which asks for confirmation and performs the writes.
            Dim Keys() As String = GetKeys(Filter)
            Updates(Keys, Values)
        Else
            MyBase.Updates(Filter, Values)
        End If
    End Sub

    Public Overrides Sub Updates(ByRef Code() As String, ByRef Values As Library.ValuesDefinition)
        If mUseOutlook Then
            ' Confirmation is asked once for the whole batch. Unlike Update, a list-level code
            ' here is reported and skipped, so the remaining codes are still written.
            CallUserModif()
            If Code IsNot Nothing AndAlso Code.Length > 0 Then
                For Index As Integer = 0 To Code.Length - 1
                    Dim Keys() As String = Split(Code(Index), mCodeDelimitation)
                    If Keys.Length = 1 Then
                        MyDefPlugin.SendErr("You cannot update address list '" & Code(Index) & "'.")
                    Else
                        ' Same per-column rules as Update(Code, Values), with one Save per
                        ' contact. A failure on one code leaves the contacts before it already
                        ' saved.
                        Dim MyContact As Object = GetAddress(Keys).GetContact
                        Dim Ind As Integer = -1
                        Try
                            Ind = Values.IndexOf("Hidden")
                            If 0 <= Ind Then
                                Dim Temp As Object = MyContact.UserProperties.Find("APCHidden")
                                If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCHidden", 6)
                                Temp.Value = Values(Ind).Value4
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            Ind = Values.IndexOf("HiddenCode")
                            If 0 <= Ind Then
                                Dim Temp As Object = MyContact.UserProperties.Find("APCHiddenCode")
                                If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCHiddenCode", 6)
                                Temp.Value = Values(Ind).Value4
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            Ind = Values.IndexOf("Reference")
                            If 0 <= Ind Then
                                Dim Temp As Object = MyContact.UserProperties.Find("APCReference")
                                If Temp Is Nothing Then Temp = MyContact.UserProperties.Add("APCReference", 1)
                                Temp.Value = Values(Ind).Value1
                            End If
                        Catch ex As Exception

                        End Try
                        Ind = Values.IndexOf("Society")
                        If 0 <= Ind Then MyContact.CompanyName = Values(Ind).Value1
                        Ind = Values.IndexOf("Address")
                        If 0 <= Ind Then MyContact.BusinessAddressStreet = Values(Ind).Value1
                        Ind = Values.IndexOf("PostalCode")
                        If 0 <= Ind Then MyContact.BusinessAddressPostalCode = Values(Ind).Value1
                        Ind = Values.IndexOf("City")
                        If 0 <= Ind Then MyContact.BusinessAddressCity = Values(Ind).Value1
                        Ind = Values.IndexOf("State_Name")
                        If 0 <= Ind Then MyContact.BusinessAddressState = Values(Ind).Value1
                        Ind = Values.IndexOf("Country_Name")
                        If 0 <= Ind Then MyContact.BusinessAddressCountry = Values(Ind).Value1
                        Ind = Values.IndexOf("Phone")
                        If 0 <= Ind Then MyContact.BusinessTelephoneNumber = Values(Ind).Value1
                        Ind = Values.IndexOf("Mobile")
                        If 0 <= Ind Then MyContact.MobileTelephoneNumber = Values(Ind).Value1
                        Ind = Values.IndexOf("Fax")
                        If 0 <= Ind Then MyContact.BusinessFaxNumber = Values(Ind).Value1
                        Ind = Values.IndexOf("Email")
                        If 0 <= Ind Then MyContact.Email1Address = Values(Ind).Value1
                        Ind = Values.IndexOf("WebSite")
                        If 0 <= Ind Then MyContact.WebPage = Values(Ind).Value1
                        Ind = Values.IndexOf("Observation")
                        If 0 <= Ind Then
                            Try
                                Using MyConv As New Library.RichTextBoxDraw
                                    MyConv.Rtf = Values(Ind).Value1
                                    MyContact.Body = MyConv.Text
                                End Using
                            Catch ex As Exception
                                MyContact.Body = Values(Ind).Value1
                            End Try
                        End If
                        MyContact.Save()
                    End If
                Next
            End If
        Else
            MyBase.Updates(Code, Values)
        End If
    End Sub

#End Region ' Setting a row or one column

#End Region ' Rows

#Region "Outlook"

    ''' <summary>
    ''' Splits the string code, then resolves the list and the entry. The array overload below does
    ''' the same for codes already split.
    ''' </summary>
    Private Function GetAddress(ByVal Code As String) As Object
        Dim Temp() As String = Code.Split(mCodeDelimitation)
        Return GetAddress(GetCarnet(Temp), Temp)
    End Function

    Private Function GetAddress(ByVal Code() As String) As Object
        Return GetAddress(GetCarnet(Code), Code)
    End Function

    ''' <summary>
    ''' Returns the address entry for a two-part code, or Nothing after reporting the miss. A
    ''' Nothing list returns Nothing at once, without a report.
    ''' </summary>
    Private Function GetAddress(ByRef Carnet As Object, ByVal Code() As String) As Object
        If Carnet Is Nothing Then Return Nothing
        Dim Address As Object
        ' Finds the code's position in the cached codes of its list. The dictionary indexer throws
        ' KeyNotFoundException if that list was not present when the cache was built.
        Dim Ind As Integer = mKeysComplet(CType(Carnet, Object).Name.Replace(mCodeDelimitation, "")).IndexOf(Join(Code, mCodeDelimitation))
        If Ind >= 0 Then
            Try
                ' Outlook collections start at 1, hence Ind + 1. The name check guards against the
                ' cache being out of step. With cached codes {'L¤A', 'L¤B'}, 'L¤B' has index 1, so
                ' AddressEntries(2) is tried first.
                Address = Carnet.AddressEntries(Ind + 1)
                If Address.Name = Code(1) Then Return Address
            Catch ex As Exception
            End Try
        End If
        ' Fallback: a linear scan comparing raw entry names with the second code part. An entry
        ' whose own name contains the delimitation had it stripped from its code, so it never
        ' matches here, which is why the message mentions the delimitation.
        For Each Address In Carnet.AddressEntries
            If Address.Name = Code(1) Then Return Address
        Next
        Beep() : MyDefPlugin.SendErr("Your code delimitation of contact is not valid. Change by another character." & vbCrLf & "Or contact is not found (deleted by another application).")
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first address list whose name, with the delimitation removed, equals the first
    ''' code part. Returns Nothing when none matches.
    ''' </summary>
    Private Function GetCarnet(ByVal Code() As String) As Object
        For Each Carnet As Object In mOutlook.Session.AddressLists
            If Carnet.Name.Replace(mCodeDelimitation, "") = Code(0) Then Return Carnet
        Next
        Return Nothing
    End Function

    Private Sub CallUserModif()
        ' Asks before each Outlook change unless the user chose earlier not to be asked again.
        ' That choice is stored in Outlook_DontRemember under DefinePlugin.RegKey in the current
        ' user's hive.
        Dim DontRemember As Boolean = False
        Using MyKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(DefinePlugin.RegKey, True)
            If MyKey IsNot Nothing Then
                ' A missing key or value reads as False, so the dialog is shown. SetValue stores
                ' the Boolean True as its text, which CBool reads back.
                DontRemember = CBool(MyKey.GetValue("Outlook_DontRemember", False))
                MyKey.Close()
            End If
        End Using
        If Not DontRemember Then
            Using MyBox As New Library.frmMessageRemember(Library.Generals.Translator.Translate(Translation.Message.Err52721), False)
                ' Cancel throws Err52314, which aborts the caller's change before any Outlook
                ' object is touched. Any other result lets the change proceed.
                If MyBox.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Throw New Library.ExceptionTranslated(Translation.Message.Err52314)
                If MyBox.DontRememder Then
                    Dim MyKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(DefinePlugin.RegKey, True)
                    ' The key is created when absent so the choice can be stored.
                    If MyKey Is Nothing Then MyKey = My.Computer.Registry.CurrentUser.CreateSubKey(DefinePlugin.RegKey)
                    MyKey.SetValue("Outlook_DontRemember", True)
                    MyKey.Close()
                End If
                MyBox.Close()
            End Using
        End If
    End Sub

#End Region ' Outlook

#Region "Private"

    ''' <summary>
    ''' Late-bound Outlook application created in Initializes. It stays Nothing in database mode and
    ''' is set back to Nothing by Dispose.
    ''' </summary>
    Private mOutlook As Object = Nothing
    ''' <summary>
    ''' Set once in Initializes from the plugin definition. Each overridden member branches on it.
    ''' </summary>
    Dim mUseOutlook As Boolean = False
    ''' <summary>
    ''' Titles parallel to mKeys: the list name for a list code, and the company name, or empty, for
    ''' an entry code.
    ''' </summary>
    Private mTitles() As String
    ''' <summary>
    ''' Key: an address list name without the delimitation. Value: the codes of all entries in that
    ''' list, duplicates included, in AddressEntries order until Add sorts it.
    ''' </summary>
    Private mKeysComplet As New SortedDictionary(Of String, List(Of String))

#End Region ' Private

End Class
