' Loads an exported text file as an in-memory table of works. Initializes checks the header line
' and reads the code delimiter. It registers the file's dimensions and units in the shared
' Dimensions object and converts the code format line. It then parses each record through
' ExtractValues into a Row keyed by its formatted code. After the file is closed, MakeKeys builds
' the key list and rows whose key is a folder get price and quantity hidden.
Imports ObvaNex.Library
Imports System.Windows.Forms
Imports System.Globalization

Public Class Works
    Inherits Plugin_DB_Memory


    Private mDimensions As Dimensions
    Private Const TypeDocument As String = Chr(3) & "This file is exported by ArchiTECH.PC"
    Private Const StrDim As String = "dim:"
    Private Const StrUnite As String = "+unit:"
    ''' <summary>
    ''' Shared by all instances, and each constructor call replaces it with a copy of the invariant
    ''' culture using ".", so prices and unit factors parse the same on any machine locale.
    ''' </summary>
    Private Shared Culture As CultureInfo

    Public Sub New()
        mCodeFormat = ""
        ' These defaults hold only until Initializes reads the delimiter and the code format from
        ' the file.
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
        Culture = CType(Globalization.CultureInfo.InvariantCulture.Clone, CultureInfo)
        Culture.NumberFormat.NumberDecimalSeparator = "."
    End Sub

    Public Overrides Function Initializes( _
        ByRef MyDefPlugin As IDefinePlugin _
    ) As Boolean

        MyBase.Initializes(MyDefPlugin)

        ' DirectCast requires MyDefPlugin to be a DefinePlugin; any other implementation throws
        ' here.
        mDimensions = DirectCast(MyDefPlugin, DefinePlugin).Dimensions

        With mColumns.Add("Title", "Title", mNameTable)
            .Type = ColumnTypeDefinition.Text
        End With
        With mColumns.Add("Unit", "Unit", mNameTable)
            .Type = ColumnTypeDefinition.Text
        End With
        With mColumns.Add("Hidden", "Hidden", mNameTable)
            .Type = ColumnTypeDefinition.Boolean
        End With
        With mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
            .Type = ColumnTypeDefinition.Boolean
        End With
        With mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
            .Type = ColumnTypeDefinition.Boolean
        End With
        With mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
            .Type = ColumnTypeDefinition.Boolean
        End With

        With mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
            .Type = ColumnTypeDefinition.Decimal
        End With
        With mColumns.Add("Price_Production", "Price_Production", mNameTable)
            .Type = ColumnTypeDefinition.Decimal
        End With
        With mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
            .Type = ColumnTypeDefinition.Decimal
        End With
        With mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
            .Type = ColumnTypeDefinition.Decimal
        End With

        Dim StreamFile As New IO.StreamReader(MyDefPlugin.FileName, System.Text.Encoding.GetEncoding(1252))

        Dim New_Step As String = ""
        Try
            New_Step = StreamFile.ReadLine

            ' The first line must equal the header constant exactly, control character included,
            ' so any other file is rejected before anything is registered.
            If New_Step <> TypeDocument Then
                Throw New ExceptionTranslated(Translation.Message.Exception_FileIsNotValidType, MyDefPlugin.FileName)
            End If

            ' The second line is the delimiter between code levels; GetFormatCodeFromLISFile and
            ' folder detection both depend on it.
            mCodeDelimitation = StreamFile.ReadLine

            New_Step = StreamFile.ReadLine

            Dim myDimProtected As DimensionProtected = Nothing

            ' Each "dim:" line sets myDimProtected, and the "+unit:" lines after it attach further
            ' units to that dimension.
            Do While New_Step.StartsWith(StrDim) Or New_Step.StartsWith(StrUnite)
                If New_Step.StartsWith(StrDim) Then
                    ' dim:Largeur;mm;+unit:MM;mm;1;2
                    Dim DefDim As String = Mid(New_Step, 1 + 4)
                    Dim Tmp As String = Generals.GetValPos(DefDim, 1, ";").ToLower
                    ' A unit code that is already known (compared in lowercase) means the
                    ' dimension exists, so it is found as the parent code of that unit's row
                    ' instead of being added twice. A new dimension's first unit gets factor 1.
                    If mDimensions.GetRowByUnit(Tmp) Is Nothing Then
                        myDimProtected = mDimensions.AddDimension(Generals.GetValPos(DefDim, 0, ";"))
                        mDimensions.AddUnit(myDimProtected, Generals.GetValPos(DefDim, 2, ";"), Tmp, 1, ReadOnlyDefinition.Implicate)
                    Else

                        myDimProtected = mDimensions.Dimension(Generals.GetParentCode(mDimensions.GetRowByUnit(Tmp)("Code"), mDimensions.CodeDelimitation))
                    End If
                Else
                    Dim DefDim As String = Mid(New_Step, 1 + 6)
                    Dim Tmp As String = Generals.GetValPos(DefDim, 0, ";").ToLower
                    If mDimensions.GetRowByUnit(Tmp) Is Nothing Then
                        ' A "+unit:" line before any "dim:" has no dimension to attach to and
                        ' aborts the load.
                        If myDimProtected Is Nothing Then
                            Throw New ExceptionTranslated(Translation.Message.Exception_UnitParentNotFound, Tmp)
                        End If
                        ' Field 2 is the conversion factor, parsed with Culture, so "0.001" reads
                        ' as one thousandth on every locale.
                        mDimensions.AddUnit(myDimProtected, Generals.GetValPos(DefDim, 1, ";"), Tmp, Generals.GetDouble(Generals.GetValPos(DefDim, 2, ";"), Culture), ReadOnlyDefinition.Implicate)
                    End If
                End If

                ' Reaching the end of the file here jumps straight to closing the stream, so no
                ' records are loaded.
                If StreamFile.EndOfStream Then
                    GoTo BodyEnd
                End If

                New_Step = StreamFile.ReadLine
            Loop

            ' Lines are skipped until a "code format:" line or a blank line.
            Do While New_Step.Length > 0 AndAlso Not New_Step.StartsWith("code format:")
                If StreamFile.EndOfStream Then
                    GoTo BodyEnd
                End If

                New_Step = StreamFile.ReadLine
            Loop

            If New_Step.Length > 0 Then
                If New_Step.StartsWith("code format:") Then
                    New_Step = New_Step.Substring(Len("code format:"))
                    mCodeFormat = GetFormatCodeFromLISFile(New_Step)
                End If
            End If
            ' A blank line separates the header from the records, and everything up to it is
            ' skipped.
            Do While New_Step.Length > 0
                If StreamFile.EndOfStream Then
                    GoTo BodyEnd
                End If
                New_Step = StreamFile.ReadLine
            Loop

            Dim myRow As New Row
            Dim StrTmp As String = ""

            ' A record can span several lines, since its description may hold line breaks. Lines
            ' are joined with line breaks until ExtractValues accepts the text, and only then is
            ' the buffer cleared. A line that opens a record (six fields before "|;") ends a
            ' buffer that never parsed: that text is dropped and the buffer starts at this line.
            Do While Not StreamFile.EndOfStream
                If StrTmp <> "" AndAlso Not (New_Step.Contains("|;") AndAlso Split(Split(New_Step, "|;")(0), "|").Length >= 6) Then
                    StrTmp &= vbNewLine & New_Step
                Else
                    StrTmp = New_Step
                End If

                If Me.ExtractValues(StrTmp, myRow) Then
                    mRows.Add(CStr(myRow(mNameColumnOfCode)), myRow)
                    StrTmp = ""
                End If
                New_Step = StreamFile.ReadLine
            Loop

            ' The loop stops once the last line has been read but before it is handled, so that
            ' line is merged or started here and parsed one final time; an unparsed leftover is
            ' discarded.
            If StrTmp <> "" AndAlso Not (New_Step.Contains("|;") AndAlso Split(Split(New_Step, "|;")(0), "|").Length >= 6) Then
                StrTmp &= vbNewLine & New_Step
            Else
                StrTmp = New_Step
            End If

            If Me.ExtractValues(StrTmp, myRow) Then
                mRows.Add(CStr(myRow(mNameColumnOfCode)), myRow)
                StrTmp = ""
            End If

        Catch ex As Exception
            ' The stream is closed on any failure, including a bad header or unit line, before the
            ' exception leaves Initializes.
            StreamFile.Close()
            Throw ex
        End Try

BodyEnd:

        StreamFile.Close()

        Try
            ' A key failure is reported through SendErr and a message box, and Initializes then
            ' returns False instead of throwing.
            Me.MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            MsgBox("Error to create keys in " & mNameTable)
            Return False
        End Try

        Dim Pos As Integer

        If Not mKeys Is Nothing Then
            For Pos = 0 To mKeys.Length - 1
                ' Rows whose key Generals.IsFolder reports as a folder are group rows, so their
                ' price and quantity are hidden.
                If Generals.IsFolder(mKeys, Pos, mCodeDelimitation) Then
                    Dim CurrentRow As Row = mRows(mKeys(Pos))
                    CurrentRow("HiddenPrice") = True
                    CurrentRow("HiddenQty") = True
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns False while the text is not yet a complete record, so Initializes keeps appending
    ''' lines. NewRow is replaced once the first part has six fields, even if a later check fails;
    ''' the caller uses it only after True.
    ''' </summary>
    Private Function ExtractValues( _
        ByVal Text As String, _
        ByRef NewRow As Row _
    ) As Boolean

        Dim Pos As Integer

        Dim Values() As String = Split(Text, "|;")

        If Values.Length < 2 Then Return False
        ' Code
        Dim StrLine() As String = Split(Values(0), "|")

        ' Of the six or more fields before the first "|;", only the code, title, purchase price
        ' and unit (fields 0, 1, 3 and 4) are read.
        If StrLine.Length < 6 Then Return False

        ' Code
        Dim Code As String = Generals.MakeFormatCode(StrLine(0), Me)
        NewRow = New Row
        NewRow.Add("Code", Code)
        ' Libellé 1
        NewRow.Add("Title", Left(StrLine(1).Trim.Replace(vbNewLine, ""), 255))

        ' Prix
        Try
            ' An unreadable price becomes 0. The production, unit and TTC prices start as copies
            ' of the purchase price.
            NewRow.Add("Price_Purchase", Generals.GetDouble(StrLine(3), Culture))
        Catch ex As Exception
            NewRow.Add("Price_Purchase", 0.0)
        End Try

        NewRow.Add("Price_Production", CDbl(NewRow("Price_Purchase")))
        NewRow.Add("Price_Unit", CDbl(NewRow("Price_Purchase")))
        NewRow.Add("Price_UnitTTC", CDbl(NewRow("Price_Purchase")))

        ' Unité
        NewRow.Add("Unit", Left(StrLine(4).Trim, 5))
        ' Reversing, shrinking by one and reversing back drops the first element (the code part)
        ' and keeps the rest in order.
        Array.Reverse(Values)
        ReDim Preserve Values(Values.Length - 1 - 1)
        Array.Reverse(Values)

        Text = Join(Values, "|;")
        ' Example: "01.02|Wall||12.5|m2||;7;Some text|a|b|REF01" leaves "Some text|a|b|REF01",
        ' giving description "Some text" and reference "REF01". A trailing "|;" would add a fifth
        ' field and reject the text.
        Pos = Text.IndexOf(";")
        If Pos < 0 Then Return False
        Text = Text.Substring(Pos + 1)

        Values = Split(Text, "|")

        If Values.Length <> 4 Then Return False

        NewRow.Add("Description", Values(0).Trim())

        If Len(NewRow("Description")) > 0 Then
            ' The description always ends up as RTF: valid RTF is loaded as is, other text is
            ' loaded as plain text, and the control's Rtf output is written back.
            Using Rich As New RichTextBox
                Try
                    Rich.Rtf = CStr(NewRow("Description"))
                Catch ex As Exception
                    Rich.Text = CStr(NewRow("Description"))
                End Try
                NewRow("Description") = Rich.Rtf
            End Using
        End If

        ' Reference
        NewRow.Add("Reference", Left(Values(3).Trim.Replace(vbNewLine, ""), 255))

        Return True
    End Function

    Private Function GetFormatCodeFromLISFile(ByVal FormatCodeAPC As String) As String
        FormatCodeAPC = FormatCodeAPC.Replace("%.", "").Replace("i", "")

        Dim Values() As String = Split(FormatCodeAPC, mCodeDelimitation)

        ' "5.4.1.2"
        FormatCodeAPC = Space(CInt(Values(0))).Replace(" ", "#")

        Dim Pos As Integer
        For Pos = 1 To Values.Length - 1
            FormatCodeAPC &= mCodeDelimitation & Space(CInt(Values(Pos))).Replace(" ", "#")
        Next
        Return FormatCodeAPC
    End Function

    Private Function GetIsFolder( _
        ByRef Keys As List(Of String), _
        ByVal Position As Integer, ByVal CodeDelimitation As String) As Boolean

        If Keys Is Nothing OrElse Keys.Count = 0 Then Return False

        If Keys.Count - 1 <= Position Then
            Return False
        End If

        ' A key counts as a folder when the next key starts with it plus the delimiter, so
        ' children must follow their parent. For example "01" before "01.02" is a folder, and the
        ' last key never is.
        Return Keys(Position + 1).StartsWith(Keys(Position) & CodeDelimitation)
    End Function

End Class
