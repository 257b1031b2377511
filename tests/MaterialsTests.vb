Namespace MaterialsCatalogue

    ''' <summary>
    ''' Test data for the import tests: a catalogue kept in memory whose works and dimensions can be
    ''' written (the suite's own plug-ins read their vendors' files and are read-only).
    ''' </summary>
    Public Class DefinePlugin
        Implements IDefinePluginLibrary

        ''' <summary>
        ''' The catalogue is loaded by this string: OpenCatalogue and the LIS import test pass it to
        ''' Initialize, and it is also returned as both Name and Description.
        ''' </summary>
        Public Const PluginName As String = "Tests - catalogue in memory"
        Public Event SendError(ByVal Name As String, ByVal Message As String) Implements IDefinePlugin.SendError
        Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception) Implements IDefinePlugin.SendErrorEx
        Public ReadOnly Property Name As String Implements IDefinePlugin.Name
            Get
                Return PluginName
            End Get
        End Property
        Public ReadOnly Property Description As String Implements IDefinePlugin.Description
            Get
                Return PluginName
            End Get
        End Property
        Public ReadOnly Property Version As Version Implements IDefinePlugin.Version
            Get
                Return New Version(1, 0)
            End Get
        End Property
        Public ReadOnly Property VersionLibrary As Integer Implements IDefinePlugin.VersionLibrary
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Logo As Drawing.Image Implements IDefinePlugin.Logo
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property FileName As String Implements IDefinePlugin.FileName
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property PathInRegistry As String Implements IDefinePlugin.PathInRegistry
            Get
                ' The plug-in's registry path is a Tests subkey under the program-wide path from
                ' Generals.
                Return Generals.PathInRegistry & "\Tests"
            End Get
        End Property
        ''' <summary>The link tables of the works, as DevisCAD keeps them: a SQLite database in memory, through ODBC.</summary>
        Private mLinks As OdbcConnection
        ''' <summary>
        ''' Index is ignored, so every index gets the same connection. It is opened on first access
        ''' and kept in mLinks. An in-memory SQLite database exists only as long as its connection,
        ''' so the tables are created once per connection. After Close, the next access starts a
        ''' new, empty database. The ODBC driver named SQLite3 must be installed for Open to
        ''' succeed.
        ''' </summary>
        Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePlugin.Connexion
            Get
                If mLinks Is Nothing Then
                    mLinks = New OdbcConnection("Driver=SQLite3;Database=:memory:;")
                    mLinks.Open()
                    ' These table names and their second code columns, CodeWork and
                    ' CodeContractor, must match the ones that Work_Works_Links and
                    ' Work_Contractors_Links set in their constructors.
                    For Each Sql As String In New String() {"CREATE TABLE [Work_Works_Links] ([Code] TEXT, [CodeWork] TEXT, [Quantity] DOUBLE, [Price_RateFG_FromWork] BIT, [Price_RateFG] DOUBLE)",
                                                            "CREATE TABLE [Work_Contractors_Links] ([Code] TEXT, [CodeContractor] TEXT, [Reference] TEXT, [Title] TEXT, [Selected] BIT, [Price_Initial] DOUBLE, [Price_RateDiscount1] DOUBLE, [Price_RateDiscount2] DOUBLE, [Price_Purchase] DOUBLE)"}
                        Using Command As New OdbcCommand(Sql, mLinks)
                            Command.ExecuteNonQuery()
                        End Using
                    Next
                End If
                Return mLinks
            End Get
        End Property
        ''' <summary>
        ''' Prices, quantities and rates are all given two decimal places.
        ''' </summary>
        Public ReadOnly Property ArroundPrice As Integer Implements IDefinePlugin.ArroundPrice
            Get
                Return 2
            End Get
        End Property
        Public ReadOnly Property ArroundQuantity As Integer Implements IDefinePlugin.ArroundQuantity
            Get
                Return 2
            End Get
        End Property
        Public ReadOnly Property ArroundRate As Integer Implements IDefinePlugin.ArroundRate
            Get
                Return 2
            End Get
        End Property
        Public ReadOnly Property SymbolePrice As String Implements IDefinePlugin.SymbolePrice
            Get
                Return "€"
            End Get
        End Property
        Public ReadOnly Property IsInitialized As Boolean Implements IDefinePlugin.IsInitialized
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' False marks the in-memory catalogue as writable, unlike the suite's vendor plug-ins.
        ''' </summary>
        Public ReadOnly Property [ReadOnly] As Boolean Implements IDefinePlugin.ReadOnly
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property MultiThread As Boolean Implements IDefinePlugin.MultiThread
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property ImportLinkAfterTable As Boolean Implements IDefinePlugin.ImportLinkAfterTable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsMovable As Boolean Implements IDefinePluginLibrary.IsMovable
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsMoved As Boolean Implements IDefinePluginLibrary.IsMoved
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsParametersSavable As Boolean Implements IDefinePluginLibrary.IsParametersSavable
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsParametersSaved As Boolean Implements IDefinePluginLibrary.IsParametersSaved
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property IsCanCreateNewDatabase As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property UseLibraryFormatIntoSaleEstimate As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' The body is empty, so ReadOnly stays False whatever value is passed.
        ''' </summary>
        Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePlugin.SetReadOnly
        End Sub
        Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePlugin.ShowParameters
            Return False
        End Function
        Public Sub VerificationAndCompact() Implements IDefinePlugin.VerificationAndCompact
        End Sub
        ''' <summary>
        ''' The links connection is the only resource this plug-in holds. Setting it to Nothing lets
        ''' Connexion build a fresh database if the plug-in is used again.
        ''' </summary>
        Public Sub Close() Implements IDefinePlugin.Close
            If mLinks IsNot Nothing Then mLinks.Dispose() : mLinks = Nothing
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        End Sub
        Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        End Sub
        Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        End Sub
        Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
            Return ""
        End Function
        Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
        End Sub
    End Class

    ''' <summary>The works of the catalogue in memory, with the columns of DevisCAD's (005) Works; it starts empty.</summary>
    Public Class Works
        Inherits Plugin_DB_Memory
        ''' <summary>
        ''' The base call comes first so that mColumns and mNameTable exist before columns are
        ''' added. The columns are then added in groups by type. mReadOnly is cleared and MakeKeys
        ''' runs only after the last column is added.
        ''' </summary>
        Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
            MyBase.Initializes(MyDefPlugin)
            ' Columns in this list keep the type that Add gives by default; the groups below set
            ' Boolean, Double and Integer explicitly.
            For Each Name As String In New String() {"Reference", "Title", "Description", "Unit", "BuildingContract_CodeAffected", "BuildingContract_CodeEnd", "BuildingContract_Title", "BuildingContract_Description"}
                mColumns.Add(Name, Name, mNameTable)
            Next
            For Each Name As String In New String() {"Hidden", "HiddenCode", "HiddenPrice", "HiddenQty", "BuildingContract_Hidden", "BuildingContract_HiddenCode", "BuildingContract_HiddenPrice", "BuildingContract_HiddenQty", "BuildingContract_ClosesCovered", "BuildingContract_Reserved"}
                mColumns.Add(Name, Name, mNameTable).Type = ColumnTypeDefinition.Boolean
            Next
            For Each Name As String In New String() {"Price_Purchase", "Price_RateFG", "Price_Production", "Price_RateBen", "Price_Unit", "Price_UnitVAT", "Price_UnitTTC", "Quantity_Multiple", "BuildingContract_Weighting"}
                mColumns.Add(Name, Name, mNameTable).Type = ColumnTypeDefinition.Double
            Next
            ' Price_CodeVAT is an integer VAT code. The VAT tests set it and read it back as 1 or
            ' 0, and the ODS import uses it to pick the rate for Price_UnitTTC.
            mColumns.Add("Price_CodeVAT", "Price_CodeVAT", mNameTable).Type = ColumnTypeDefinition.Integer
            mReadOnly = False
            MakeKeys()
            Return True
        End Function
    End Class

    ''' <summary>The links between works, and between works and contractors; they start empty.</summary>
    Public Class Work_Works_Links
        Inherits Plugin_DBLink2
        Public Sub New()
            ' The table name matches the table created in DefinePlugin.Connexion.
            ' mNameColumnOfCode2 names the column that holds the linked work's code.
            mNameTable = "Work_Works_Links" : mNameColumnOfCode2 = "CodeWork"
        End Sub
    End Class
    Public Class Work_Contractors_Links
        Inherits Plugin_DBLink2
        Public Sub New()
            ' The same pattern as Work_Works_Links: here the second code column holds the
            ' contractor's code.
            mNameTable = "Work_Contractors_Links" : mNameColumnOfCode2 = "CodeContractor"
        End Sub
    End Class

    ''' <summary>The VAT rates of the catalogue in memory; it starts empty.</summary>
    Public Class VATs
        Inherits Plugin_DB_Memory
        Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
            MyBase.Initializes(MyDefPlugin)
            ' Rate is the only column added. The ODS test reads a rate of 20.0 from it to turn a
            ' unit price of 100 into 120 with tax.
            mColumns.Add("Rate", "Rate", mNameTable).Type = ColumnTypeDefinition.Dbl
            mReadOnly = False
            MakeKeys()
            Return True
        End Function
    End Class

    ''' <summary>The articles of the catalogue in memory, with the columns of its works; it starts empty.</summary>
    Public Class Articles
        Inherits Works
    End Class

    ''' <summary>The generic dimensions, writable.</summary>
    Public Class Dimensions
        Inherits DimensionsGeneric
        ''' <summary>
        ''' Unlike Works and VATs, this checks the base result: a failed base initialisation returns
        ''' False, and the catalogue is made writable only once the base has succeeded.
        ''' </summary>
        Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
            If Not MyBase.Initializes(MyDefPlugin) Then Return False
            mReadOnly = False
            Return True
        End Function
    End Class

End Namespace

''' <summary>
''' The catalogue (017) as the CAD program drives it: a database plug-in loaded by name, the
''' exports and imports of its works, and its window.
''' </summary>
Public Class MaterialsTests

    ''' <summary>
    ''' A catalogue past the licence: the test sets the licence field itself, and the version that
    ''' HardDongle would have recorded.
    ''' </summary>
    Private Shared Function NewMaterials() As Materials_Class
        ' A catalogue created with New alone fails InitializeParameters and Open, as the first
        ' test checks. These two reflection writes set the private state those calls need.
        Dim Materials As New Materials_Class
        ' GetField returns Nothing when a private field is renamed, and SetValue then throws
        ' NullReferenceException. Both names must follow the fields of Materials_Class.
        GetType(Materials_Class).GetField("bHaveDongle", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Materials, CShort(6))
        GetType(Materials_Class).GetField("mVersion", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Materials, New ObvaNex.Materials.VersionDefinition(New Version(3, 0, 0, 0)))
        Return Materials
    End Function

    ''' <summary>Two works of an ARTPRO price file (code, title, unit, price).</summary>
    Private Shared Function OpenArtpro(ByVal Folder As String) As Materials_Class
        ' Each line holds four quoted fields: code, title, unit and price. "12.50" is read back as
        ' 12.5 and "30" as 30.0 by the tests.
        Dim FileName As String = Path.Combine(Folder, "prices.txt")
        File.WriteAllLines(FileName, New String() {"""A1"",""Brick wall"",""m2"",""12.50""", """A2"",""Roof"",""m2"",""30"""})
        Dim Materials As Materials_Class = NewMaterials()
        ' The parameters string is the plug-in name, a tab, then the file to open. Both Initialize
        ' paths below depend on that layout.
        Materials.InitializeParameters(FileName, "ARTPRO" & vbTab & FileName)
        Materials.Open()
        Return Materials
    End Function

    ''' <summary>The writable catalogue in memory (MaterialsCatalogue), empty.</summary>
    Private Shared Function OpenCatalogue() As Materials_Class
        Dim Materials As Materials_Class = NewMaterials()
        ' Empty parameters: the in-memory plug-in needs no file.
        Materials.Initialize(MaterialsCatalogue.DefinePlugin.PluginName, "")
        Materials.Open()
        Return Materials
    End Function

    ''' <summary>Shows the catalogue's window and gives it back.</summary>
    Private Shared Function ShowWindow(ByVal Materials As Materials_Class) As Windows.Forms.Form
        Materials.Show()
        For Each Form As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            ' The window is found by its type name among all open forms. If no form of that type
            ' is open, the function returns Nothing.
            If Form.GetType.Name = "frmInterface" Then Return Form
        Next
        Return Nothing
    End Function

    ''' <summary>A control of the window (its menu items, buttons and views are Friend).</summary>
    Private Shared Function Member(ByVal Window As Windows.Forms.Form, ByVal Name As String) As Object
        ' Only a non-public instance property is looked up, so the name must match exactly; a
        ' missing one gives Nothing, and GetValue then throws. The result is Object, so callers
        ' such as PerformClick and GetKeys are late-bound.
        Return Window.GetType.GetProperty(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Window)
    End Function

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, so each call gets a new folder under
        ' the temp path.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "MaterialsTests_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    <Fact>
    Public Sub Plugin_LoadedByName_OpensItsFile_AndUnknownNamesOrNoLicenceAreRefused()
        Dim Folder As String = NewFolder()
        Using Materials As Materials_Class = OpenArtpro(Folder)
            Assert.Equal("ARTPRO", Materials.Plugin.Name)
            ' Codes come back in the order of the lines of the price file.
            Assert.Equal(New String() {"A1", "A2"}, Materials.Works.Keys)
            Using Work As WorkDefinition = Materials.Works("A1")
                Assert.Equal("Brick wall", Work.Title)
                Assert.Equal(12.5, Work.Price_Purchase)
            End Using
            ' The generic dimensions are available even though the price file holds only works.
            Assert.NotNull(Materials.Dimensions)
        End Using

        Using Materials As Materials_Class = NewMaterials()
            ' An unknown plug-in name is refused with the Bad_plugin message, not a generic error.
            Dim Refused As ExceptionTranslated = Assert.Throws(Of ExceptionTranslated)(Sub() Materials.Initialize("No such plug-in", ""))
            Assert.Equal(Translation.Message.Bad_plugin, Refused.IDMessage)
        End Using
        ' This catalogue skips NewMaterials, so the licence field is left unset and both calls are
        ' expected to throw ExceptionTranslated.
        Using Materials As New Materials_Class
            Assert.Throws(Of ExceptionTranslated)(Sub() Materials.InitializeParameters("", "ARTPRO" & vbTab & "x"))
            Assert.Throws(Of ExceptionTranslated)(Sub() Materials.Open())
        End Using
    End Sub

    <Fact>
    Public Sub Works_ExportedToLIS_AreImportedBackIntoAnotherCatalogue()
        Dim Folder As String = NewFolder()
        Dim LisFile As String = Path.Combine(Folder, "works.lis")
        Using Materials As Materials_Class = OpenArtpro(Folder)
            ' The export runs inside the Using so the file is complete before the catalogue is
            ' disposed and the file is read.
            Materials.LIS_ExportLibrary(LisFile, False)
        End Using
        ' The LIS file is read as code page 1252; reading it with another encoding could garble
        ' non-ASCII titles.
        Assert.Contains("Brick wall", File.ReadAllText(LisFile, Text.Encoding.GetEncoding(1252)))

        Using Target As Materials_Class = NewMaterials()
            Target.Initialize(MaterialsCatalogue.DefinePlugin.PluginName, "")
            Target.Open()
            ' The in-memory catalogue starts empty, so every work found afterwards came from the
            ' import.
            Assert.Equal(0, Target.Works.Count)
            Target.LIS_ImportLibrary(LisFile)
            Dim Titles As New List(Of String)
            ' Only titles are compared; the codes the import assigns are not asserted.
            For Each Code As String In Target.Works.Keys
                Titles.Add(Target.Works.GetStringValue(Code, "Title"))
            Next
            Assert.Contains("Brick wall", Titles)
            Assert.Contains("Roof", Titles)
        End Using
    End Sub

    <Fact>
    Public Sub Works_WithABarInTheirReference_ComeBackFromLIS()
        Dim LisFile As String = Path.Combine(NewFolder(), "works.lis")
        Using Materials As Materials_Class = OpenCatalogue()
            For Each Code As String In New String() {"W1", "W2"}
                Materials.Works.Add(Code)
            Next
            Materials.Works("W1").Title = "Wall"
            ' The reference contains a bar; the test checks that this does not break the record it
            ' is exported in.
            Materials.Works("W1").Reference = "R|1"
            Materials.Works("W2").Title = "Roof"
            Materials.LIS_ExportLibrary(LisFile, False)
        End Using

        Using Target As Materials_Class = OpenCatalogue()
            Target.LIS_ImportLibrary(LisFile)
            Dim Titles As New List(Of String)
            For Each Code As String In Target.Works.Keys
                Titles.Add(Target.Works.GetStringValue(Code, "Title"))
            Next
            ' Exactly two titles in export order: the bar neither split W1's record nor merged it
            ' with W2.
            Assert.Equal(New String() {"Wall", "Roof"}, Titles)
        End Using
    End Sub

    <Fact>
    Public Sub Window_ExportLibrary_WithoutTheRegistryKeyOfANewUser_WritesItsFile()
        ' Passing False means a missing key raises no error. Deleting the tree gives the run the
        ' state of a user who has no saved settings.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Materials_Class.RegKey, False)
        ' AnswerFileDialogs reads FileTyped, so it must be set before the handler is attached.
        FileTyped = Path.Combine(NewFolder(), "library.materials")
        Using Materials As Materials_Class = OpenArtpro(NewFolder())
            Dim Window As Windows.Forms.Form = ShowWindow(Materials)
            AddHandler Windows.Forms.Application.Idle, AddressOf AnswerFileDialogs
            Try
                ' The click runs its handler synchronously. The modal dialogs it opens run their
                ' own message loop, which raises Application.Idle, where AnswerFileDialogs answers
                ' them. The click returns once they are closed.
                Member(Window, "mnuExportLibrary").PerformClick()
            Finally
                RemoveHandler Windows.Forms.Application.Idle, AddressOf AnswerFileDialogs
                ' Hidden runs in Finally, so the window is put away even if the click or a dialog
                ' throws.
                Materials.Hidden()
            End Try
        End Using
        ' This check runs after the Using so the catalogue has finished and been disposed before
        ' the file is checked.
        Assert.True(File.Exists(FileTyped), "no file " & FileTyped)
    End Sub

    ''' <summary>The file that AnswerFileDialogs types into a file dialog.</summary>
    Private Shared FileTyped As String

    ''' <summary>
    ''' Answers the dialog on top: a plug-in's options press "Change...", then OK once a file is
    ''' picked; a file dialog takes FileTyped in its name box; a message box is closed.
    ''' </summary>
    Private Shared Sub AnswerFileDialogs(ByVal sender As Object, ByVal e As EventArgs)
        ' Forms are walked from the last opened, so the topmost dialog is handled first. Only one
        ' form is handled on each Idle event: an options dialog first gets "Change...", on a later
        ' event the file dialog gets the name, and on a later one OK.
        For Index As Integer = Windows.Forms.Application.OpenForms.Count - 1 To 0 Step -1
            Dim Form As Windows.Forms.Form = Windows.Forms.Application.OpenForms(Index)
            If Not (Form.Modal AndAlso Form.Visible) Then Continue For
            If Form.Controls.ContainsKey("btChangeFile") Then
                ' OK is pressed only when the options dialog enables it, that is once a file has
                ' been picked. Until then "Change..." is pressed to open the file dialog.
                If CType(Form, frmIOkCancel).OkEnabled Then Form.AcceptButton.PerformClick() Else CType(Form.Controls("btChangeFile"), Windows.Forms.Button).PerformClick()
            ElseIf Form.GetType.DeclaringType Is GetType(Windows.Forms.MessageBox) Then
                Form.Close()
            Else
                ' Any other modal form is treated as a file dialog. Its editable combo box
                ' receives FileTyped and its accept button is pressed. A form with no such box is
                ' left open.
                For Each Box As Windows.Forms.ComboBox In Form.Controls.OfType(Of Windows.Forms.ComboBox)()
                    If Box.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown Then
                        Box.Text = FileTyped
                        Form.AcceptButton.PerformClick()
                    End If
                Next
            End If
            ' Returning after the first visible modal form leaves other forms for later Idle
            ' events.
            Return
        Next
    End Sub

    <Fact>
    Public Sub Works_ExportedToXmlOdsAndText_HoldEveryWork_AndAreImportedBack()
        Dim Folder As String = NewFolder()
        Dim XmlFile As String = Path.Combine(Folder, "works.materials")
        Dim OdsFile As String = Path.Combine(Folder, "works.ods")
        Dim TxtFile As String = Path.Combine(Folder, "works.txt")
        Dim Unit As String
        ' The text export asks for its layout first; the test accepts the proposed one.
        AcceptDialogs()
        Try
            Using Materials As Materials_Class = OpenArtpro(Folder)
                ' The expected unit is whatever the price-file reader produced for A1, so the
                ' import comparison below does not depend on the literal "m2".
                Unit = Materials.Works.GetStringValue("A1", "Unit")
                Materials.XML_ExportLibrary(XmlFile)
                ' The XML export is read as a zip archive. All its entries are extracted into one
                ' stream and searched as UTF-8 text.
                Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(XmlFile)
                    Dim Content As New MemoryStream
                    For Each Entry As Ionic.Zip.ZipEntry In Zip
                        Entry.Extract(Content)
                    Next
                    Dim Xml As String = Text.Encoding.UTF8.GetString(Content.ToArray)
                    Assert.Contains("A1", Xml)
                    Assert.Contains("Roof", Xml)
                End Using

                Materials.ODS_ExportLibrary(OdsFile, False)
                Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(OdsFile)
                    Dim Content As New MemoryStream
                    ' An ODS file is a zip package whose content.xml holds the sheet's cells, so
                    ' the titles must appear there.
                    Zip("content.xml").Extract(Content)
                    Dim Xml As String = Text.Encoding.UTF8.GetString(Content.ToArray)
                    Assert.Contains("Brick wall", Xml)
                    Assert.Contains("Roof", Xml)
                End Using

                Materials.TXT_ExportLibrary(TxtFile, False)
                Dim Lines As String() = File.ReadAllLines(TxtFile)
                Assert.Contains(Lines, Function(Line) Line.Contains("Brick wall"))
                Assert.Contains(Lines, Function(Line) Line.Contains("Roof"))
            End Using

            ' A selection exported to text: a work whose purchase price is empty is written with
            ' that field left empty. Then the selection and all works are read back: a double quote
            ' in a title and a tab in a description leave each work its own row and each value
            ' under its header.
            Using Materials As Materials_Class = OpenCatalogue()
                Using Row As New Row
                    Row.Add1("Title", "Door 36"" wide") : Row.Add1("Description", "Oak" & vbTab & "door") : Row.Add1("Unit", "u")
                    ' Adding Price_Purchase as Nothing gives B1 an empty purchase price, so the
                    ' export has to write that field empty.
                    Row.Add("Price_Purchase", Nothing)
                    Materials.Works.Add(New WorkDefinition(Materials, "B1", Row))
                End Using
                Materials.Works.Add("B2") : Materials.Works.Add("B3")
                ' B2 is left out of the selection, so its absence below shows that only the
                ' selection was written.
                Materials.Works.Selections.Add("B1") : Materials.Works.Selections.Add("B3")
                Materials.TXT_ExportLibrary(Path.Combine(Folder, "selection.txt"), True)
                Dim Lines As String() = File.ReadAllLines(Path.Combine(Folder, "selection.txt"))
                Assert.Contains(Lines, Function(Line) Line.Contains("Door"))
                Assert.DoesNotContain(Lines, Function(Line) Line.Contains("B2"))
                Materials.TXT_ExportLibrary(Path.Combine(Folder, "all.txt"), False)
            End Using
            For Each FileName As String In New String() {"selection.txt", "all.txt"}
                Using Target As Materials_Class = OpenCatalogue()
                    Target.TXT_ImportLibrary(Path.Combine(Folder, FileName))
                    ' B3 is the last key in both files, since the selection holds B1 and B3 and
                    ' the full file holds B1 to B3. The unit "u" comes back after a description
                    ' that contains a tab, showing the columns did not shift.
                    Assert.Equal(New Object() {"Door 36"" wide", "u", "B3"}, New Object() {Target.Works.GetStringValue("B1", "Title"), Target.Works.GetStringValue("B1", "Unit"), Target.Works.Keys.Last})
                End Using
            Next

            ' Each file is imported into a writable catalogue with the columns of DevisCAD's works.
            For Each FileName As String In New String() {XmlFile, OdsFile, TxtFile}
                Using Target As Materials_Class = OpenCatalogue()
                    If FileName = XmlFile Then
                        Target.XML_ImportLibrary(FileName)
                    ElseIf FileName = OdsFile Then
                        Target.ODS_ImportLibrary(FileName)
                    Else
                        Target.TXT_ImportLibrary(FileName)
                    End If
                    ' The import must give exactly the two source codes, in their order.
                    Assert.Equal(New String() {"A1", "A2"}, Target.Works.Keys)
                    Assert.Equal(New String() {"Brick wall", Unit}, New String() {Target.Works.GetStringValue("A1", "Title"), Target.Works.GetStringValue("A1", "Unit")})
                    Using Work As WorkDefinition = Target.Works("A2")
                        ' The price "30" from the price file comes back as 30.0 from each format.
                        Assert.Equal(New Object() {"Roof", 30.0}, New Object() {Work.Title, Work.Price_Purchase})
                    End Using
                End Using
            Next

            ' A sheet that gives a unit price and a VAT code: the work keeps that code, and its
            ' price with tax is worked out at that code's rate.
            Dim Sheet As New odsDocument
            Sheet.Initialize()
            Dim Cells As String() = {"Code", "B1", "Title", "Door", "Price_Unit", "100", "Price_CodeVAT", "1"}
            ' Cells holds name and value pairs: 8 \ 2 - 1 = 3, so Column runs from 0 to 3. For
            ' example, Column 2 writes Cells(4), "Price_Unit", at index 1 and Cells(5), "100", at
            ' index 2, both in column 3.
            For Column As Integer = 0 To Cells.Length \ 2 - 1
                Sheet.WorkSheets.WorkSheet(0).Cellule(1, Column + 1).SetValueString(Cells(2 * Column))
                Sheet.WorkSheets.WorkSheet(0).Cellule(2, Column + 1).SetValueString(Cells(2 * Column + 1))
            Next
            Sheet.SaveAs(OdsFile)
            Sheet.Dispose()
            Using Target As Materials_Class = OpenCatalogue()
                ' The VAT code must exist before the import so the work's price with tax can be
                ' worked out from its rate.
                Target.VATs.Add("1")
                Target.VATs("1").Rate = 20.0
                Target.ODS_ImportLibrary(OdsFile)
                Using Work As WorkDefinition = Target.Works("B1")
                    ' 100 at a rate of 20.0 gives 100 × 1.20 = 120.0 for Price_UnitTTC. The code 1
                    ' is kept as an integer.
                    Assert.Equal(New Object() {"Door", 1, 100.0, 120.0}, New Object() {Work.Title, Work.Price_CodeVAT, Work.Price_Unit, Work.Price_UnitTTC})
                End Using
            End Using
        Finally
            ' AcceptDialog is detached whatever the outcome, so it cannot answer dialogs in later
            ' tests.
            RemoveHandler Windows.Forms.Application.Idle, AddressOf AcceptDialog
        End Try
    End Sub

    Private Shared Sub AcceptDialogs()
        AddHandler Windows.Forms.Application.Idle, AddressOf AcceptDialog
    End Sub

    ''' <summary>Title, reference and purchase price typed, in turn, into the work dialogs accepted.</summary>
    Private Shared Typed As New Queue(Of String())

    ''' <summary>Presses OK on the first dialog that offers one.</summary>
    Private Shared Sub AcceptDialog(ByVal sender As Object, ByVal e As EventArgs)
        ' Forms are walked in opening order. Only the first visible modal form with an accept
        ' button is handled on each Idle event.
        For Each Form As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If Form.Modal AndAlso Form.AcceptButton IsNot Nothing AndAlso Form.Visible Then
                ' One entry is taken from Typed for each work dialog, that is each form with
                ' fldTitle. Other dialogs are accepted without using the queue.
                If Typed.Count > 0 AndAlso Form.Controls.ContainsKey("fldTitle") Then
                    Dim Values As String() = Typed.Dequeue
                    Form.Controls("fldTitle").Text = Values(0)
                    Form.Controls("fldReference").Text = Values(1)
                    ' Parsing with the invariant culture reads "12.5" with a dot whatever the
                    ' machine's culture.
                    CType(Form.Controls("fldPrice_Purchase"), Windows.Forms.NumericUpDown).Value = Decimal.Parse(Values(2), CultureInfo.InvariantCulture)
                End If
                Form.AcceptButton.PerformClick()
                Return
            End If
        Next
    End Sub

    <Fact>
    Public Sub Window_ToolbarButton_ShowsItsTable()
        Dim Folder As String = NewFolder()
        Using Materials As Materials_Class = OpenArtpro(Folder)
            Dim Window As Windows.Forms.Form = ShowWindow(Materials)
            Try
                Assert.NotNull(Window)
                ' DoEvents processes pending messages so the window has finished loading before
                ' its checked tool is read.
                Windows.Forms.Application.DoEvents()
                Dim ToolChecked As PropertyInfo = Window.GetType.GetProperty("ToolChecked")
                ' The window opens on the Works table.
                Assert.Equal(TableOfMaterial.Name.Works, ToolChecked.GetValue(Window))

                Dim btDimensions As Windows.Forms.ToolStripButton = Member(Window, "btDimensions")
                btDimensions.PerformClick()
                Assert.Equal(TableOfMaterial.Name.Dimensions, ToolChecked.GetValue(Window))
            Finally
                Materials.Hidden()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' ARTPRO opened by name on the file of its registry value, window shown; Tools > Options,
    ''' "Change..." picks another file, OK (issue 21).
    ''' </summary>
    <Fact>
    Public Sub Window_OptionsWithAnotherFile_ReloadsOntoItsWorks()
        Dim Folder As String = NewFolder()
        Dim First As String = Path.Combine(Folder, "prices.asc")
        File.WriteAllLines(First, New String() {"""A1"",""Brick wall"",""m2"",""12.50"""})
        FileTyped = Path.Combine(Folder, "other.asc")
        File.WriteAllLines(FileTyped, New String() {"""B1"",""Floor"",""m2"",""20""", """B2"",""Door"",""U"",""150"""})
        ' The plug-in is opened below with empty parameters, so the file comes from this registry
        ' value. The key is deleted in Finally.
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(DB_ARTPRO.DefinePlugin.RegKey)
            Key.SetValue("FileName", First)
        End Using
        Using Materials As Materials_Class = NewMaterials()
            Materials.Initialize("ARTPRO", "")
            Materials.Open()
            Dim Window As Windows.Forms.Form = ShowWindow(Materials)
            AddHandler Windows.Forms.Application.Idle, AddressOf AnswerFileDialogs
            Try
                Windows.Forms.Application.DoEvents()
                Member(Window, "mnuOptions").PerformClick()
                ' After OK in Options, both the window's view and the catalogue's works must show
                ' only the codes of the second file.
                Assert.Equal(New String() {"B1", "B2"}, Member(Window, "cvWorks").GetKeys)
                Assert.Equal(New String() {"B1", "B2"}, Materials.Works.Keys)
            Finally
                RemoveHandler Windows.Forms.Application.Idle, AddressOf AnswerFileDialogs
                Materials.Hidden()
                Registry.CurrentUser.DeleteSubKeyTree(DB_ARTPRO.DefinePlugin.RegKey, False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PropertyDialog_InSelectionMode_SelectsTheRowsHoldingTheCheckedValues()
        Dim Folder As String = NewFolder()
        Using Materials As Materials_Class = OpenArtpro(Folder)
            ' The dialog type is fetched by name from the catalogue's assembly and built with
            ' Activator, because the test cannot reference it directly.
            Dim DialogType As Type = GetType(Materials_Class).Assembly.GetType("ObvaNex.Materials.frmWork")
            Using Dialog As frmIProperty = CType(Activator.CreateInstance(DialogType, New Object() {Materials, frmIProperty.enMode.Selection, False}), frmIProperty)
                Using Work As WorkDefinition = Materials.Works("A2")
                    ' The dialog is filled with A2's values; in Selection mode, the checked fields
                    ' then say which values to match.
                    Dialog.SetValues(Work, True)
                End Using
                Dialog.Show()
                ' Find with False searches only the dialog's direct children; index 0 throws if
                ' the box is missing. Only the title is checked, so only works titled "Roof" are
                ' selected.
                CType(Dialog.Controls.Find("ckTitle", False)(0), Windows.Forms.CheckBox).Checked = True
                Dialog.AcceptButton.PerformClick()
            End Using
            Assert.Equal(New String() {"A2"}, Materials.Works.Selections.Keys)
        End Using
    End Sub

    <Fact>
    Public Sub Window_VATRateRemoved_MovesItsWorkAndArticleToRate0()
        Using Materials As Materials_Class = OpenCatalogue()
            Dim Window As Windows.Forms.Form = ShowWindow(Materials)
            AcceptDialogs()
            Try
                Windows.Forms.Application.DoEvents()
                ' Switch to the VAT table before the Add button is used, so the clicks add VAT
                ' codes.
                Member(Window, "btVATs").PerformClick()
                Dim btAdd As Windows.Forms.ToolStripButton = Member(Window, "btAddSameLevel")
                btAdd.PerformClick()
                btAdd.PerformClick()
                ' Two clicks give three codes, so code "0" is already present when the VAT table
                ' is shown.
                Assert.Equal(New String() {"0", "1", "2"}, Materials.VATs.Keys)
                Materials.Works.Add("W1")
                Materials.Works("W1").Price_CodeVAT = 1
                Materials.Articles.Add("A1")
                Materials.Articles("A1").Price_CodeVAT = 1
                ' SelectedNode is set late-bound, so the removal below targets code "1".
                Member(Window, "cvVATS").SelectedNode = "1"
                ' The question is answered Yes.
                Member(Window, "btRemove").PerformClick()
                ' Removing code "1" must also move the work and the article that used it to code
                ' 0.
                Assert.Equal(New String() {"0", "2"}, Materials.VATs.Keys)
                Assert.Equal(0, Materials.Works("W1").Price_CodeVAT)
                Assert.Equal(0, Materials.Articles("A1").Price_CodeVAT)
            Finally
                RemoveHandler Windows.Forms.Application.Idle, AddressOf AcceptDialog
                Materials.Hidden()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Works_CodeChanged_KeepTheirSubWorkLinks_AndLeaveALongerSiblingCode()
        Using Materials As Materials_Class = OpenCatalogue()
            For Each Code As String In New String() {"1", "10", "2", "3"}
                Materials.Works.Add(Code)
            Next
            Materials.Works("3").WorksLink.Add("2")
            ' "2" is a sub-work of "3" and has none of its own.
            Materials.Works.ChangeCode("2", "5")
            Assert.Equal(New String() {"5"}, Materials.Works("3").WorksLink.Keys)
            ' "3" is taken, so it moves along; "10" is a sibling of "1", not one of its children.
            Materials.Works.ChangeCode("1", "3")
            ' Before the change the codes are 1, 10, 3 and 5. "1" becomes "3", the old "3" moves
            ' to "4", "5" stays, and "10" is untouched, giving 10, 3, 4 and 5.
            Assert.Equal(New String() {"10", "3", "4", "5"}, Materials.Works.Keys)
        End Using

        ' W2 reaches W5 by two branches (W3 and W4), which is no cycle; W5 back to W1 is one.
        Using Materials As Materials_Class = OpenCatalogue()
            For Each Code As String In New String() {"W1", "W2", "W3", "W4", "W5"}
                Materials.Works.Add(Code)
            Next
            Materials.Works("W2").WorksLink.Add("W3")
            Materials.Works("W2").WorksLink.Add("W4")
            Materials.Works("W3").WorksLink.Add("W5")
            Materials.Works("W4").WorksLink.Add("W5")
            Assert.True(Materials.Works("W1").WorksLink.Add("W2"))
            Assert.Equal(New String() {"W2"}, Materials.Works("W1").WorksLink.Keys)
            ' Add returns a Boolean, so a Function lambda is used. Linking W1 under W5 would close
            ' the loop W1, W2, W3, W5, W1, so it must throw.
            Assert.Throws(Of ExceptionTranslated)(Function() Materials.Works("W5").WorksLink.Add("W1"))
        End Using
    End Sub

    <Fact>
    Public Sub Window_WorkModifiedWithANewTitleReferenceAndPrice_ComesBackChanged()
        Using Materials As Materials_Class = OpenCatalogue()
            Dim Window As Windows.Forms.Form = ShowWindow(Materials)
            AcceptDialogs()
            Try
                Windows.Forms.Application.DoEvents()
                Dim btAdd As Windows.Forms.ToolStripButton = Member(Window, "btAddSameLevel")
                ' The two added works take these values in order and get codes "1" and "2", which
                ' the assertions below use.
                Typed.Enqueue(New String() {"Wall", "W1", "10"})
                Typed.Enqueue(New String() {"Roof", "R1", "20"})
                btAdd.PerformClick()
                btAdd.PerformClick()
                Member(Window, "cvWorks").SelectedNode = "1"
                Typed.Enqueue(New String() {"Brick wall", "B1", "12.5"})
                Member(Window, "btModify").PerformClick()
                Using Work As WorkDefinition = Materials.Works("1")
                    Assert.Equal(New Object() {"Brick wall", "B1", 12.5}, New Object() {Work.Title, Work.Reference, Work.Price_Purchase})
                End Using
                Assert.Equal("Roof", Materials.Works.GetStringValue("2", "Title"))
            Finally
                RemoveHandler Windows.Forms.Application.Idle, AddressOf AcceptDialog
                ' Typed is Shared, so leftover entries are cleared; otherwise they would be typed
                ' into dialogs in other tests.
                Typed.Clear()
                Materials.Hidden()
            End Try
        End Using
    End Sub

    ''' <summary>Printing on the PDF printer that tests/hosts.sh sets up.</summary>
    <Fact>
    Public Sub Window_PreviewThenPrint_WritesThePdfOfTheWorks()
        ' The PDF printer writes its files into the PDF folder of the user profile.
        Dim PdfFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' Starting one second early lets a PDF written in the same second as the test start still
        ' count.
        Dim Start As Date = Date.UtcNow.AddSeconds(-1)
        Using Materials As Materials_Class = OpenArtpro(NewFolder())
            Dim Window As Windows.Forms.Form = ShowWindow(Materials)
            AddHandler Windows.Forms.Application.Idle, AddressOf CloseDialog
            Try
                For Each Item As String In New String() {"mnuPrintView", "mnuPrint"}
                    Member(Window, Item).PerformClick()
                Next
            Finally
                RemoveHandler Windows.Forms.Application.Idle, AddressOf CloseDialog
                Materials.Hidden()
            End Try
        End Using
        ' cups-pdf writes the file after the job is queued.
        Dim Printed As Boolean = False
        ' The folder is polled once a second for up to 60 tries, about a minute in all.
        For Wait As Integer = 1 To 60
            If Directory.Exists(PdfFolder) Then
                For Each Pdf As FileInfo In New DirectoryInfo(PdfFolder).GetFiles("*.pdf")
                    ' A file counts only if it was written after Start and is not empty.
                    If Pdf.LastWriteTimeUtc >= Start AndAlso Pdf.Length > 0 Then Printed = True
                Next
            End If
            If Printed Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        Assert.True(Printed, "no new PDF in " & PdfFolder)
    End Sub

    ''' <summary>Closes the preview (or a message) once it is shown and painted.</summary>
    Private Shared Sub CloseDialog(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the first visible modal form is handled on each Idle event. Its children are
        ' refreshed so they are painted before the form is closed.
        For Each Form As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If Form.Modal AndAlso Form.Visible Then
                For Each Child As Windows.Forms.Control In Form.Controls
                    Child.Refresh()
                Next
                Form.Close()
                Return
            End If
        Next
    End Sub

End Class
