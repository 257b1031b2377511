' Keeps the mapping between a fillable PDF form and the values used to fill it, stored as an XML
' file with the PDF's base name, and fills a copy of the form on demand. CleanFilename runs before
' opening, saving and generating: it turns a PDF path into its XML sibling and builds a missing
' XML from the form's fields through CreateXML. SubOpen deserializes the XML and copies its values
' into this instance. Both Generate overloads resolve each mapped field, write it through
' SetValue, save under a user-chosen name and open the result, with formulas reaching sale data
' through GetValueOfVariable.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports System.Xml.Serialization
Imports VB = Microsoft.VisualBasic

''' <summary>
''' XmlSerializer writes only the public read/write properties Name, ToolTipText and Parameters to
''' the template file, while FileName, Header and Sale live only in memory.
''' </summary>
<Serializable()> Public Class CreatePDF_Define
    Implements IDisposable

#Region " Enumerations "
    ''' <summary>
    ''' Codes 0 to 7 are compared directly with the numbers returned by the PDF library's
    ''' GetFormFieldType, so they must keep these values; CreateXML records only Text, Checkbox,
    ''' RadioButton and List, and SetValue returns False for Parent and the codes from 10000 up
    ''' through its Case Else.
    ''' </summary>
    <Serializable()> Public Enum FIELD_TYPE
        Unknown = 0
        Text = 1
        PushButton = 2
        Checkbox = 3
        RadioButton = 4
        List = 5
        Signature = 6
        Parent = 7
        DateTime = 10000
        ExclGroup = 10001
        NumericEdit = 10002
        PasswordEdit = 10003
    End Enum
#End Region

#Region " Variables "
    ''' <summary> Nom du modèle d'impression en PDF </summary>
    Private mName As String
    Private mToolTipText As String
    ''' <summary> Liste des champs à alimenter mis en correspondance avec le lancement d'un sous-programme ou
    ''' une formule de calcul </summary>
    Private mParameters As New SerializableDictionary(Of String, Value_Define)

    ''' <summary>
    ''' Path of the XML template once CleanFilename has run; Generate derives the PDF template by
    ''' swapping the last three characters, so Devis.xml gives Devis.pdf.
    ''' </summary>
    Private mFileName As String
    ''' <summary>
    ''' Row of sale data read by the fill loop and by GetValueOfVariable; set at the start of
    ''' Generate(Sale) and cleared when it completes.
    ''' </summary>
    Private Header As Row
    ''' <summary>
    ''' Sale being filled, kept so GetValueOfVariable can look up its user parameters while formulas
    ''' are computed.
    ''' </summary>
    Private Sale As SaleEstimates_Class
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Parameterless constructor needed by XmlSerializer, which SubOpen uses to build a temporary
    ''' instance; mParameters already exists through its field initializer.
    ''' </summary>
    Public Sub New()
        mName = ""
        mToolTipText = ""
        mFileName = ""
    End Sub

    ''' <summary>
    ''' Loads a template at once; a PDF path without its XML sibling makes CleanFilename generate
    ''' and save that XML first.
    ''' </summary>
    Public Sub New(ByVal FileName As String)
        SubOpen(FileName)
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Empties and drops the parameter dictionary, disposes the header row and drops the sale
    ''' reference; Open, SubOpen and Generate all work on mParameters.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mParameters IsNot Nothing Then
            mParameters.Clear()
            mParameters = Nothing
        End If

        If Header IsNot Nothing Then
            Header.Dispose()
            Header = Nothing
        End If

        Sale = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Marked XmlIgnore and read-only, so the template path never appears in the saved XML;
    ''' SubOpen, CreateXML and CleanFilename set it through the field.
    ''' </summary>
    <Xml.Serialization.XmlIgnore> Public ReadOnly Property FileName As String
        Get
            Return mFileName
        End Get
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property ToolTipText() As String
        Get
            Return mToolTipText
        End Get
        Set(ByVal Value As String)
            mToolTipText = Value
        End Set
    End Property

    Public Property Parameters As SerializableDictionary(Of String, Value_Define)
        Get
            Return mParameters
        End Get
        Set(ByVal Value As SerializableDictionary(Of String, Value_Define))
            mParameters = Value
        End Set
    End Property
#End Region

#Region " Functions & Subs "
    ''' <summary>
    ''' Clears the current name, tooltip and parameters before SubOpen, so nothing from the previous
    ''' template remains if the new one maps fewer fields.
    ''' </summary>
    Public Sub Open(ByVal FileName As String)
        mName = ""
        mToolTipText = ""

        If mParameters IsNot Nothing Then
            mParameters.Clear()
        End If

        SubOpen(FileName)
    End Sub

    ''' <summary>
    ''' XmlSerializer cannot fill an existing object, so the file is deserialized into a temporary
    ''' instance whose values are copied here; the path is stored only after a successful read.
    ''' </summary>
    Private Sub SubOpen(ByVal FileName As String)
        Dim lReturn As CreatePDF_Define = Nothing

        ' ByRef call: a PDF path comes back as the XML path, with the XML created from the form if
        ' absent; a missing file throws before anything is read.
        CleanFilename(FileName)

        Using lShowFile As New IO.StreamReader(FileName)
            Dim mSerializer As New Xml.Serialization.XmlSerializer(GetType(CreatePDF_Define))
            lReturn = mSerializer.Deserialize(lShowFile)
            lShowFile.Close()
        End Using

        'Variables
        mName = lReturn.Name
        mToolTipText = lReturn.ToolTipText
        ' Clearing again is needed because CreateXML, reached through CleanFilename, may already
        ' have filled mParameters from the form; the file content is what counts.
        mParameters.Clear()

        If lReturn.Parameters.Count > 0 Then
            ' Entries are copied one by one so the Value_Define objects from the file land in this
            ' instance's own dictionary rather than replacing it.
            Dim lKeys As String() = lReturn.Parameters.ToKeysArray

            For Cc As Integer = 0 To lKeys.Length - 1
                mParameters.Add(lKeys(Cc), lReturn.Parameters.Item(lKeys(Cc)))
            Next
        End If

        mFileName = FileName
    End Sub

    ''' <summary>
    ''' Writes the whole instance back over the XML template; CleanFilename requires mFileName to
    ''' exist on disk and, if it points at a PDF, switches the field to the XML path before writing.
    ''' </summary>
    Public Sub Save()
        CleanFilename(mFileName)

        ' False for append means the file is truncated, so parameters removed in memory also
        ' disappear from disk.
        Using lShowFile As New IO.StreamWriter(mFileName, False)
            Dim myWriter As New Xml.Serialization.XmlSerializer(GetType(CreatePDF_Define))
            myWriter.Serialize(lShowFile, Me)
            lShowFile.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Builds a fresh parameter list from the fields of a PDF form and saves it as an XML template
    ''' beside the PDF; it runs only on an instance whose Name is empty, which CleanFilename ensures
    ''' by clearing the name before calling it.
    ''' </summary>
    Public Sub CreateXML(ByRef PDFFileName As String)
        If mName.Length > 0 Then Throw New ExceptionTranslated(Message.GenericException)
        If Not PDFFileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then Throw New ExceptionTranslated(Message.NotAPDFFile, PDFFileName)
        If Not IO.File.Exists(PDFFileName) Then Throw New ExceptionTranslated(Message.FileDoesntExists, PDFFileName)
        ToolTipText = ""
        mParameters.Clear()
        Dim lPDFLibrary As PDFLibrary = PDFLibrary.GetPDFLibrary(PDFFileName)
        Try
            ' Field indices of the library run from 1 to FormFieldCount; only text, check box,
            ' radio button and list fields become parameters, so buttons, signatures and other
            ' kinds are not mapped.
            For Cc As Integer = 1 To lPDFLibrary.FormFieldCount
                Select Case lPDFLibrary.GetFormFieldType(Cc)
                    Case FIELD_TYPE.Text
                        ' Each new parameter starts with an empty value and IsFormula False, which
                        ' the literal branch of Generate skips.
                        AddParameter(lPDFLibrary.GetFormFieldTitle(Cc), New Value_Define("", FIELD_TYPE.Text, Nothing, False))
                    Case FIELD_TYPE.Checkbox
                        ' Sub-items are also numbered from 1 in the library, hence Dd + 1 for the
                        ' 0-based array; a field with three options yields an array of three
                        ' names.
                        Dim lLst As String() = New String(lPDFLibrary.GetFormFieldSubCount(Cc) - 1) {}
                        For Dd As Integer = 0 To lLst.Length - 1
                            lLst(Dd) = lPDFLibrary.GetFormFieldSubName(Cc, Dd + 1)
                        Next
                        AddParameter(lPDFLibrary.GetFormFieldTitle(Cc), New Value_Define("", FIELD_TYPE.Checkbox, lLst, False))
                    Case FIELD_TYPE.RadioButton
                        Dim lLst As String() = New String(lPDFLibrary.GetFormFieldSubCount(Cc) - 1) {}
                        For Dd As Integer = 0 To lLst.Length - 1
                            lLst(Dd) = lPDFLibrary.GetFormFieldSubName(Cc, Dd + 1)
                        Next
                        AddParameter(lPDFLibrary.GetFormFieldTitle(Cc), New Value_Define("", FIELD_TYPE.RadioButton, lLst, False))
                    Case FIELD_TYPE.List
                        Dim lLst As String() = New String(lPDFLibrary.GetFormFieldSubCount(Cc) - 1) {}
                        For Dd As Integer = 0 To lLst.Length - 1
                            lLst(Dd) = lPDFLibrary.GetFormFieldSubName(Cc, Dd + 1)
                        Next
                        AddParameter(lPDFLibrary.GetFormFieldTitle(Cc), New Value_Define("", FIELD_TYPE.List, lLst, False))
                End Select
            Next
        Finally
            ' The library object is released even when a field read throws, before the name and
            ' file are derived.
            If lPDFLibrary IsNot Nothing Then
                lPDFLibrary.Dispose()
            End If
        End Try

        ' Name is the file name without folder or extension: for a path ending in \Devis.pdf the
        ' last 4 characters are dropped and the last backslash-separated part, Devis, is kept.
        Dim lSplit As String() = VB.Split(PDFFileName.Substring(0, PDFFileName.Length - 4), "\")
        mName = lSplit(lSplit.Length - 1)
        ' Dropping only the last three characters keeps the dot, so Devis.pdf becomes Devis.xml.
        mFileName = PDFFileName.Substring(0, PDFFileName.Length - 3) & "xml"
        ' The empty file must exist first because Save passes through CleanFilename, which throws
        ' for a path that is not on disk.
        IO.File.WriteAllText(mFileName, "")
        Save()
    End Sub

    ''' <summary>
    ''' Keeps the first parameter for a title; a later form field with the same title is ignored
    ''' rather than raising a duplicate key error.
    ''' </summary>
    Private Sub AddParameter(ByVal Key As String, ByRef Value As Value_Define)
        If Not mParameters.ContainsKey(Key) Then mParameters.Add(Key, Value)
    End Sub

    ''' <summary>
    ''' Fills a copy of the PDF template with the sale's data and saves it under a name the user
    ''' picks; each mapped field is resolved in a fixed order: formula, then header column, then
    ''' user parameter, then the stored text as a literal.
    ''' </summary>
    Public Sub Generate(ByRef Sale As SaleEstimates_Class)
        If Sale Is Nothing Then Throw New ExceptionTranslated(Message.NothingIs, "SaleEstimates")
        ' Makes sure the template is an XML path with its PDF sibling on disk; the PDF path is
        ' then derived from it.
        CleanFilename(mFileName)
        Dim lOpenFile As String = ""
        Dim lSaveFile As String = mFileName.Substring(0, mFileName.Length - 3) & "pdf"
        Using lPDFLibrary As PDFLibrary = PDFLibrary.GetPDFLibrary(lSaveFile)
            Dim lData As New Formula

            ' The handler lets the formula engine ask this class for variable values; it is
            ' removed on both the success and the failure path so the Formula object stops
            ' referring to this instance.
            AddHandler lData.GetValueOfVariable, AddressOf GetValueOfVariable

            Try
                ' Header and Sale must be set before any formula is computed, since
                ' GetValueOfVariable reads them.
                Me.Sale = Sale
                ' The header row is the one stored under the sale's generalities code in its data
                ' table.
                Header = Sale.Generalities.sData.Rows(Sale.Generalities.Code)

                Using lDialog As New SaveFileDialog
                    With lDialog
                        .AddExtension = True
                        .SupportMultiDottedExtensions = True
                        .OverwritePrompt = True
                        .Filter = "Fichier PDF (*.pdf)|*.pdf"

                        ' Cancelling the dialog skips filling and saving, leaving lOpenFile empty
                        ' so nothing is opened.
                        If .ShowDialog = Windows.Forms.DialogResult.OK Then
                            ' An existing target is removed first; the dialog has already asked
                            ' the user to confirm overwriting.
                            If IO.File.Exists(.FileName) Then IO.File.Delete(.FileName)

                            'Lancement du traitement des données
                            If mParameters.Count > 0 Then
                                Dim lKeys As String() = Parameters.ToKeysArray
                                ' Records the value written for each key; SetValue adds to it, and
                                ' each key is visited once, so Add meets no duplicates.
                                Dim lNodesUpdated As New Dictionary(Of String, String)
                                Dim lOK As Boolean = True

                                For Cc As Integer = 0 To lKeys.Length - 1
                                    ' A key is filled only when the form has it, either as an XFA
                                    ' field name or as a field title; an index of 0 or less counts
                                    ' as absent.
                                    If lPDFLibrary.GetXFAFormFieldNameIndexOf(lKeys(Cc)) > 0 OrElse
                                    lPDFLibrary.FindFormFieldByTitle(lKeys(Cc)) > 0 Then
                                        If mParameters(lKeys(Cc)).IsFormula Then
                                            ' The stored text is the formula itself; its result
                                            ' goes through SetValue like any other value.
                                            lData.Text = mParameters(lKeys(Cc)).Value
                                            Try
                                                lData.Calcul()
                                                lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc), lData.Value, lNodesUpdated)
                                            Catch ex As Exception
                                                ' A formula failure is reported through the sale and
                                                ' the loop goes on with the next field, so one bad
                                                ' formula does not stop the document.
                                                Sale.SendError(ex)
                                            End Try
                                        Else
                                            ' A plain value is first tried as a column name of the
                                            ' header row.
                                            If Header.ContainsKey(mParameters(lKeys(Cc)).Value) Then
                                                lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                        Header.Item1(mParameters(lKeys(Cc)).Value), lNodesUpdated)
                                            Else
                                                ' Next it is tried as the name of a user parameter
                                                ' of the sale; an empty value never reaches this
                                                ' lookup.
                                                If mParameters(lKeys(Cc)).Value.Length > 0 AndAlso
                                                Sale.UserParameters IsNot Nothing AndAlso
                                                Sale.UserParameters.IndexOf(mParameters(lKeys(Cc)).Value) >= 0 Then
                                                    Dim lParam As IUserParameter = Sale.UserParameters(mParameters(lKeys(Cc)).Value)
                                                    ' Numeric and date parameters are written as their
                                                    ' formatted text, yes/no as True or False, and lists
                                                    ' joined with a comma and space, so items A and B
                                                    ' give "A, B".
                                                    Select Case lParam.TypeValue
                                                        Case TreeViewParameters.FIELD_TYPE.Double
                                                            lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                                DirectCast(lParam, UserParameterDouble).GetValueFormated, lNodesUpdated)
                                                        Case TreeViewParameters.FIELD_TYPE.Integer
                                                            lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                                DirectCast(lParam, UserParameterInteger).GetValueFormated, lNodesUpdated)
                                                        Case TreeViewParameters.FIELD_TYPE.YesNo
                                                            lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                                CStr(CBool(lParam.Value)), lNodesUpdated)
                                                        Case TreeViewParameters.FIELD_TYPE.List
                                                            lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                                Join(DirectCast(lParam, UserParameterList).Value, ", "), lNodesUpdated)
                                                        Case TreeViewParameters.FIELD_TYPE.Date
                                                            lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                                DirectCast(lParam, UserParameterDate).GetValueFormated, lNodesUpdated)
                                                        Case Else
                                                            lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                                lParam.Value, lNodesUpdated)
                                                    End Select
                                                Else
                                                    ' Anything else is written as a literal, unless
                                                    ' empty.
                                                    If mParameters(lKeys(Cc)).Value.Length > 0 Then
                                                        lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc),
                                                            mParameters(lKeys(Cc)).Value, lNodesUpdated)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' A zero return from SaveToFile means failure and is raised as an
                            ' ExceptionPDF built from the library.
                            If lPDFLibrary.SaveToFile(.FileName) = 0 Then Throw New ExceptionPDF(lPDFLibrary)
                            lOpenFile = .FileName
                        End If
                    End With
                End Using
                ' Header and Sale are cleared only after a complete run; the handler is removed
                ' just below.
                Header.Dispose()
                Header = Nothing
                Me.Sale = Nothing
            Catch ex As Exception
                RemoveHandler lData.GetValueOfVariable, AddressOf GetValueOfVariable
                lData = Nothing
                Throw ex
            End Try
            RemoveHandler lData.GetValueOfVariable, AddressOf GetValueOfVariable
            lData = Nothing
        End Using

        ' The saved PDF path is handed to Process.Start, and the Process object is closed right
        ' away without waiting for the program it started.
        If lOpenFile.Length > 0 Then
            Using lProcess As New Process
                lProcess.StartInfo.FileName = lOpenFile
                lProcess.Start()
                lProcess.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the sale overload, but plain values come from the caller's dictionary and
    ''' formula errors are dropped silently; Header and Sale are not set here, so formulas see them
    ''' only if they already hold something, otherwise GetValueOfVariable reports each name as not a
    ''' variable.
    ''' </summary>
    Public Sub Generate(ByRef Values As Dictionary(Of String, String))
        CleanFilename(mFileName)
        Dim lSaveFile As String = mFileName.Substring(0, mFileName.Length - 3) & "pdf"
        Dim lOpenFile As String = ""

        Using lPDFLibrary As PDFLibrary = PDFLibrary.GetPDFLibrary(lSaveFile)
            Dim lData As New Formula

            AddHandler lData.GetValueOfVariable, AddressOf GetValueOfVariable

            Try

                Using lDialog As New SaveFileDialog
                    With lDialog
                        .AddExtension = True
                        .SupportMultiDottedExtensions = True
                        .OverwritePrompt = True
                        .Filter = "Fichier PDF (*.pdf)|*.pdf"

                        If .ShowDialog = Windows.Forms.DialogResult.OK Then
                            If IO.File.Exists(.FileName) Then IO.File.Delete(.FileName)

                            'Lancement du traitement des données
                            If mParameters.Count > 0 Then
                                Dim lKeys As String() = Parameters.ToKeysArray
                                Dim lNodesUpdated As New Dictionary(Of String, String)
                                Dim lOK As Boolean = True

                                For Cc As Integer = 0 To lKeys.Length - 1
                                    If lPDFLibrary.GetXFAFormFieldNameIndexOf(lKeys(Cc)) > 0 OrElse
                                    lPDFLibrary.FindFormFieldByTitle(lKeys(Cc)) > 0 Then
                                        If mParameters(lKeys(Cc)).IsFormula Then
                                            lData.Text = mParameters(lKeys(Cc)).Value
                                            Try
                                                lData.Calcul()
                                                lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc), lData.Value, lNodesUpdated)
                                            Catch ex As Exception
                                            End Try
                                        Else
                                            ' The dictionary, keyed by the stored value, replaces
                                            ' the header and user parameter steps; a missing key
                                            ' falls back to the stored text as a literal.
                                            If Values.ContainsKey(mParameters(lKeys(Cc)).Value) Then
                                                lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc), Values(mParameters(lKeys(Cc)).Value), lNodesUpdated)
                                            Else
                                                If mParameters(lKeys(Cc)).Value.Length > 0 Then lOK = lOK And SetValue(lPDFLibrary, lKeys(Cc), mParameters(lKeys(Cc)).Value, lNodesUpdated)
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            If lPDFLibrary.SaveToFile(.FileName) = 0 Then Throw New ExceptionPDF(lPDFLibrary)
                            lOpenFile = .FileName
                        End If
                    End With
                End Using

            Catch ex As Exception
                RemoveHandler lData.GetValueOfVariable, AddressOf GetValueOfVariable
                lData = Nothing
                Throw ex
            End Try
            RemoveHandler lData.GetValueOfVariable, AddressOf GetValueOfVariable
            lData = Nothing
        End Using

        If lOpenFile.Length > 0 Then
            Using lProcess As New Process
                lProcess.StartInfo.FileName = lOpenFile
                lProcess.Start()
                lProcess.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes one value to the field found by title and returns whether the library accepted it;
    ''' choice fields take a 1-based option number or an option name known to
    ''' FindFormFieldSubByName, so with options Oui and Non the value 2 writes Non; a value matching
    ''' neither, and signature or push-button fields, return True without writing.
    ''' </summary>
    Private Function SetValue(ByRef mPDF As PDFLibrary, ByVal Key As String, ByVal Value As Object, ByRef NodesUpdated As Dictionary(Of String, String)) As Boolean
        Dim mPos As Integer = mPDF.FindFormFieldByTitle(Key)

        Select Case mPDF.GetFormFieldType(mPos)
            Case FIELD_TYPE.Unknown
                Return False

            Case FIELD_TYPE.Checkbox,
            FIELD_TYPE.RadioButton,
            FIELD_TYPE.List
                ' IsNumeric is checked first, so an option whose name is made of digits is taken
                ' as a position, not a name.
                If IsNumeric(Value) Then
                    Dim lToPut As String = mPDF.GetFormFieldSubName(mPos, CInt(Value))
                    ' NodesUpdated is filled before writing, so it lists the value even if the
                    ' library then refuses it.
                    NodesUpdated.Add(Key, lToPut)
                    Return mPDF.SetFormFieldValue(mPos, lToPut)
                ElseIf mPDF.FindFormFieldSubByName(mPos, CStr(Value)) > 0 Then
                    NodesUpdated.Add(Key, CStr(Value))
                    Return mPDF.SetFormFieldValue(mPos, CStr(Value))
                End If

            Case FIELD_TYPE.Text
                NodesUpdated.Add(Key, Value)
                Return mPDF.SetFormFieldValue(mPos, CStr(Value))

            Case FIELD_TYPE.Signature, FIELD_TYPE.PushButton
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Turns a template path into the XML path in place, since FileName is ByRef; the given file
    ''' must exist, an .xml path also needs its .pdf sibling, and any other path is treated as the
    ''' PDF, so Devis.pdf becomes Devis.xml, generated from the form if missing.
    ''' </summary>
    Private Sub CleanFilename(ByRef FileName As String)
        If FileName Is Nothing Then FileName = ""
        If FileName.Length = 0 OrElse Not IO.File.Exists(FileName) Then Throw New ExceptionTranslated(Message.FileDoesntExists, FileName)

        ' EndsWith here is case-sensitive, so a path ending in .XML takes the PDF branch.
        If FileName.EndsWith(".xml") Then
            Dim lPDFName As String = String.Concat(FileName.Substring(0, FileName.Length - 3), "pdf")
            If Not IO.File.Exists(lPDFName) Then Throw New ExceptionTranslated(Message.FileDoesntExists, lPDFName)
        Else
            Dim lXMLFile As String = String.Concat(FileName.Substring(0, FileName.Length - 3), "xml")
            If Not IO.File.Exists(lXMLFile) Then
                ' CreateXML throws when Name is not empty, so name, tooltip and parameters are
                ' reset before calling it.
                mName = ""
                mToolTipText = ""
                mParameters.Clear()
                CreateXML(FileName)
            End If
            FileName = lXMLFile
        End If
    End Sub

    ''' <summary>
    ''' Answers the formula engine's request for a variable: a header column of that name wins, then
    ''' a user parameter of the sale; unlike the direct fill in Generate, parameters come back as
    ''' raw typed values rather than formatted text, and IsNotVar is True when neither source knows
    ''' the name.
    ''' </summary>
    Private Sub GetValueOfVariable(ByRef Variable As String, ByRef Value As Object, ByRef IsNotVar As Boolean)
        If Header IsNot Nothing AndAlso Header.ContainsKey(Variable) Then
            Value = Header.Item(Variable)
            IsNotVar = False
        ElseIf Sale IsNot Nothing AndAlso Sale.UserParameters IsNot Nothing AndAlso Sale.UserParameters.IndexOf(Variable) >= 0 Then
            Dim lParam As IUserParameter = Sale.UserParameters(Variable)

            If lParam IsNot Nothing Then
                Select Case lParam.TypeValue
                    Case TreeViewParameters.FIELD_TYPE.Double
                        Value = DirectCast(lParam, UserParameterDouble).Value
                    Case TreeViewParameters.FIELD_TYPE.Integer
                        Value = DirectCast(lParam, UserParameterInteger).Value
                    Case TreeViewParameters.FIELD_TYPE.YesNo
                        Value = DirectCast(lParam, UserParameterYesNo).Value
                    Case TreeViewParameters.FIELD_TYPE.List
                        ' Lists still come back as one string joined with a comma and space.
                        Value = Join(DirectCast(lParam, UserParameterList).Value, ", ")
                    Case TreeViewParameters.FIELD_TYPE.Date
                        Value = DirectCast(lParam, UserParameterDate).Value
                    Case Else
                        ' Any other type is read as a text parameter.
                        Value = DirectCast(lParam, UserParameterText).Value
                End Select

                IsNotVar = False
            Else
                IsNotVar = True
            End If
        Else
            IsNotVar = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' One mapping entry: the text used to fill a field (a formula, a source name or a literal),
    ''' the field's type, its option names for choice fields and the formula flag, serialized by
    ''' hand inside a Value_Define element.
    ''' </summary>
    Public Class Value_Define
        Implements IXmlSerializable, IDisposable

#Region " Variables "
        Private mValue As String
        Private mType As FIELD_TYPE
        ''' <summary>
        ''' Option names captured by CreateXML in the order the library numbers them.
        ''' </summary>
        Private mValues As New List(Of String)
        Private mIsFormula As Boolean
#End Region

#Region " Constructors "
        Public Sub New()
            mValue = ""
            mType = FIELD_TYPE.Unknown
            mIsFormula = False
        End Sub

        Public Sub New(ByVal Value As String, ByVal Type As FIELD_TYPE, ByVal Values As String(), ByVal IsFormula As Boolean)
            ' Value is trimmed here and in the setter, so values set in code carry no surrounding
            ' spaces; ReadXml assigns the field directly and keeps the file's text as it is.
            mValue = Value.Trim
            mType = Type
            If Values IsNot Nothing Then mValues.AddRange(Values)
            mIsFormula = IsFormula
        End Sub
#End Region

#Region " Methods "
        ''' <summary>
        ''' Empties and drops the option list; the other fields are plain values.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If mValues IsNot Nothing Then
                mValues.Clear()
                mValues = Nothing
            End If

            GC.SuppressFinalize(Me)
        End Sub
#End Region

#Region " Properties "
        Public Property Value As String
            Get
                Return mValue
            End Get
            Set(ByVal value As String)
                mValue = value.Trim
            End Set
        End Property

        Public Property Type As FIELD_TYPE
            Get
                Return mType
            End Get
            Set(ByVal value As FIELD_TYPE)
                mType = value
            End Set
        End Property

        Public Property Values As List(Of String)
            Get
                Return mValues
            End Get
            Set(ByVal value As List(Of String))
                mValues = value
            End Set
        End Property

        Public Property IsFormula As Boolean
            Get
                Return mIsFormula
            End Get
            Set(ByVal value As Boolean)
                mIsFormula = value
            End Set
        End Property
#End Region

#Region " Functions & Subs "
        ''' <summary>
        ''' No schema is supplied; IXmlSerializable allows returning Nothing.
        ''' </summary>
        Public Function GetSchema() As Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads back what WriteXml writes: a Value_Define wrapper with Value, Type, Values and
        ''' IsFormula children, in any order, matched by lower-cased local name.
        ''' </summary>
        Public Sub ReadXml(reader As Xml.XmlReader) Implements IXmlSerializable.ReadXml
            ' IsEmptyElement must be read before ReadStartElement moves past the tag; an empty
            ' Value_Define leaves every field at its default.
            Dim lIsEmpty As Boolean = reader.IsEmptyElement
            reader.ReadStartElement("Value_Define")
            If Not lIsEmpty Then
                While reader.NodeType <> Xml.XmlNodeType.EndElement
                    ' The same check per child: an empty child such as an empty Value tag is
                    ' consumed by ReadStartElement alone and has no end tag to read.
                    lIsEmpty = reader.IsEmptyElement
                    Select Case reader.LocalName.ToLower
                        Case "value"
                            reader.ReadStartElement("Value")
                            If Not lIsEmpty Then
                                mValue = reader.ReadContentAsString
                                reader.ReadEndElement()
                            End If
                        Case "type"
                            reader.ReadStartElement("Type")
                            If Not lIsEmpty Then
                                Dim lType As String = reader.ReadContentAsString
                                ' The type is stored as the enum name and matched ignoring case;
                                ' an unknown name leaves the type unchanged, Unknown for a new
                                ' instance.
                                Dim lNames As String() = System.Enum.GetNames(GetType(FIELD_TYPE))

                                For Cc As Integer = 0 To lNames.Length - 1
                                    If lNames(Cc).Equals(lType, StringComparison.InvariantCultureIgnoreCase) Then
                                        mType = CInt(System.Enum.Parse(GetType(FIELD_TYPE), lNames(Cc)))
                                        Exit For
                                    End If
                                Next
                                reader.ReadEndElement()
                            End If
                        Case "values"
                            reader.ReadStartElement("Values")
                            If Not lIsEmpty Then
                                ' Each option is a string element; MoveToContent skips whitespace
                                ' so the loop stops on the Values end tag.
                                While reader.NodeType <> Xml.XmlNodeType.EndElement
                                    reader.ReadStartElement("string")
                                    mValues.Add(reader.ReadContentAsString)
                                    reader.ReadEndElement()
                                    reader.MoveToContent()
                                End While
                                reader.ReadEndElement()
                            End If
                        Case "isformula"
                            reader.ReadStartElement("IsFormula")
                            If Not lIsEmpty Then
                                ' IsFormula is read as an XML boolean first, then as an integer
                                ' where any non-zero counts as True, then with Boolean.Parse.
                                Try
                                    mIsFormula = reader.ReadContentAsBoolean
                                Catch ex As Exception
                                    Try
                                        mIsFormula = CBool(reader.ReadContentAsInt)
                                    Catch exx As Exception
                                        mIsFormula = Boolean.Parse(reader.ReadContentAsString)
                                    End Try
                                End Try
                                reader.ReadEndElement()
                            End If
                    End Select
                    reader.MoveToContent()
                End While
                reader.ReadEndElement()
            End If
        End Sub

        ''' <summary>
        ''' Writes all four children each time, with an empty Values element when there are no
        ''' options and the type as its name, such as Checkbox.
        ''' </summary>
        Public Sub WriteXml(writer As Xml.XmlWriter) Implements IXmlSerializable.WriteXml
            writer.WriteStartElement("Value_Define")
            writer.WriteStartElement("Value")
            writer.WriteValue(mValue)
            writer.WriteEndElement()
            writer.WriteStartElement("Type")
            writer.WriteValue(mType.ToString)
            writer.WriteEndElement()
            writer.WriteStartElement("Values")
            If mValues IsNot Nothing AndAlso mValues.Count > 0 Then
                For Each lItem As String In mValues
                    writer.WriteStartElement("string")
                    writer.WriteValue(lItem)
                    writer.WriteEndElement()
                Next
            End If
            writer.WriteEndElement()
            writer.WriteStartElement("IsFormula")
            ' Written as an XML boolean, true or false, which the first ReadXml attempt parses.
            writer.WriteValue(mIsFormula)
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Sub
#End Region
    End Class
End Class
