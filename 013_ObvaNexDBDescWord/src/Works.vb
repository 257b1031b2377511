' Builds a read-only in-memory table from a tab-separated text file of code, title, unit and
' purchase price. Initializes runs the base setup and declares the columns. For each line it then
' rebuilds the raw code into a dotted hierarchical code, resolves the unit against the plugin's
' Dimensions, adding missing units, and stores the row. MakeKeys then builds the key list, and
' folder rows get price and quantity hidden.
Imports ObvaNex.Library

Public Class Works
    Inherits Plugin_DB_Memory
    Dim mDimensions As Dimensions

    Public Sub New()
        MyBase.New()

        ' The constructor fixes "." as the separator used when rebuilding codes, and marks the
        ' table read-only.
        Me.mCodeFormat = ""
        Me.mCodeDelimitation = "."
        Me.mAutoResizeCodeFormat = False
        Me.mReadOnly = True
    End Sub
    Public Overrides Function Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)

        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

        With mColumns.Add("Title", "Title", mNameTable)
            .Type = ObvaNex.Library.ColumnTypeDefinition.BlobDescription
        End With
        With mColumns.Add("Unit", "Unit", mNameTable)
            .Type = ObvaNex.Library.ColumnTypeDefinition.BlobDescription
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
            .Type = ObvaNex.Library.ColumnTypeDefinition.Double
        End With
        With mColumns.Add("Price_Production", "Price_Production", mNameTable)
            .Type = ObvaNex.Library.ColumnTypeDefinition.Double
        End With
        With mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
            .Type = ObvaNex.Library.ColumnTypeDefinition.Double
        End With
        With mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
            .Type = ObvaNex.Library.ColumnTypeDefinition.Double
        End With

        With mColumns.Add("Reference", "Reference", mNameTable)
            .Type = ObvaNex.Library.ColumnTypeDefinition.BlobDescription
        End With

        ' The file is decoded as ISO-8859-1: each byte gives the character of the same value.
        Dim SR As New System.IO.StreamReader(MyDefPlugin.FileName, System.Text.Encoding.GetEncoding(28591))
        Dim arr() As String
        Dim r As Row
        ' Parallel lists: col1 holds each raw code as read, and col2 holds the rebuilt code at the
        ' same index.
        Dim col1 As New System.Collections.Specialized.StringCollection
        Dim col2 As New System.Collections.Specialized.StringCollection
        Dim i As Integer
        Dim n As String
        Dim s As String
        Dim NewUnit As DimensionProtected
        ' Maps each distinct unit text, compared case-insensitively in the current culture, to its
        ' resolved unit name, so each unit is resolved once.
        Dim dicUnit As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        Try
            While Not SR.EndOfStream
                arr = Split(SR.ReadLine, ControlChars.Tab)
                ' A line with fewer than two fields, such as a blank line, ends the whole read:
                ' Exit Try skips the remaining lines and continues at the Close below.
                If arr.Length < 2 Then Exit Try
                r = New Row
                s = arr(0)

                If col1.Count > 0 Then
                    ' Earlier raw codes are scanned from newest back. The first one that prefixes
                    ' this code makes it a child, and the prefix is replaced by the parent's
                    ' rebuilt code. Example: after "1", the code "1A" becomes "1.A"; then "1A2"
                    ' matches "1A" and becomes "1.A.2". "1.5" after "1" already has the separator
                    ' and stays "1.5". A code equal to an earlier one makes Substring throw, and
                    ' the Catch rethrows it.
                    For i = col1.Count - 1 To 0 Step -1
                        If s.StartsWith(col1(i)) Then
                            If s.Substring(col1(i).Length, 1) = Me.mCodeDelimitation Then
                                s = col2(i) & s.Substring(col1(i).Length)
                            Else
                                s = col2(i) & Me.mCodeDelimitation & s.Substring(col1(i).Length)
                            End If
                            Exit For
                        End If
                    Next
                End If
                ' Every raw code is recorded, matched or not, so a code with no earlier prefix
                ' keeps its text and becomes a root.
                col1.Add(arr(0))
                col2.Add(s)

                r.Add1(Me.mNameColumnOfCode, s)
                r.Add1("Reference", arr(0))
                r.Add1("Title", arr(1).Trim)
                If r.Item1("Title").Length = 0 Then r.Item("Title") = " "
                ' A missing or empty third field takes the Unit of the Dimensions row "008.001".
                If arr.Length > 2 AndAlso arr(2).Length > 0 Then
                    r.Add1("Unit", arr(2))
                    If r.Item1("Unit").Length = 0 Then
                        r.Item("Unit") = mDimensions.Rows("008.001").Item("Unit")
                    End If
                Else
                    r.Add1("Unit", CStr(mDimensions.Rows("008.001").Item("Unit")))
                End If

                ' Purchase price defaults to 0; the production, unit and Price_UnitTTC prices all
                ' start equal to it.
                If arr.Length > 3 AndAlso arr(3).Length > 0 Then
                    r.Add3("Price_Purchase", Generals.GetDouble(arr(3)))
                Else
                    r.Add3("Price_Purchase", 0)
                End If
                r.Add3("Price_Production", CDbl(r.Item("Price_Purchase")))
                r.Add3("Price_Unit", CDbl(r.Item("Price_Purchase")))
                r.Add3("Price_UnitTTC", CDbl(r.Item("Price_Purchase")))
                r.Add4("Hidden", False)
                r.Add4("HiddenCode", False)
                r.Add4("HiddenPrice", False)
                r.Add4("HiddenQty", False)
                ' ConvertUnit normalizes the unit text, which is then looked up in Dimensions.
                ' When no row has it, a new dimension and unit named after the normalized text are
                ' added.
                n = DimensionsGeneric.ConvertUnit(CStr(r.Item("Unit")))
                Dim SpecUnit = mDimensions.GetRowByUnit(n)

                If Not dicUnit.ContainsKey(CStr(r.Item("Unit"))) Then
                    If SpecUnit Is Nothing Then
                        NewUnit = mDimensions.AddDimension(n)
                        NewUnit = mDimensions.AddUnit(NewUnit, n, n, 1, 2)
                        dicUnit.Add(CStr(r.Item("Unit")), NewUnit.Unit)
                    Else
                        dicUnit.Add(CStr(r.Item("Unit")), CStr(SpecUnit.Item("Unit")))
                    End If
                End If
                ' The stored unit is replaced by the cached resolved name, so case variants of one
                ' unit end up with the same text.
                r.Item("Unit") = dicUnit(CStr(r.Item("Unit")))

                mRows.Add(CStr(r.Item(Me.mNameColumnOfCode)), r)
            End While
        Catch ex As Exception
            SR.Close()
            Throw ex
        End Try
        SR.Close()

        Try
            MakeKeys()
        Catch ex As Exception
            ' Failure to build keys is reported to the plugin and the user and makes the load
            ' fail.
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            MsgBox("Error to create keys in " & mNameTable)
            Return False
        End Try

        If Not mKeys Is Nothing Then
            For i = 0 To mKeys.Length - 1
                ' Folder rows get price and quantity hidden; leaf rows keep the False set while
                ' reading.
                If Generals.IsFolder(mKeys, i, mCodeDelimitation) Then
                    With mRows(mKeys(i))
                        .Item("HiddenPrice") = True
                        .Item("HiddenQty") = True
                    End With
                End If
            Next
        End If
        Return True
    End Function
End Class
