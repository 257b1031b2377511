' Loads a table of works from four fixed-width text files, all read with code page 858 from the
' folder given by the plugin definition's FileName. The files are read in a fixed order: headings,
' then families, then subfamilies, then works. Each level's code is the parent's code plus more
' characters, joined with the "." delimiter, so each parent row is added before its children. Only
' work rows get a unit read from the file, visible price and quantity, and an entry in KeysWorks.
' Once every row is loaded, MakeKeys runs.
Option Explicit On

Public Class Works
 Inherits Library.Plugin_DB_Memory
#Region " Variables privées "
 ''' <summary>
 ''' Dimension table taken from the plugin definition; it gives the default unit of row "008.001"
 ''' and is used to find units or add new ones.
 ''' </summary>
 Private mDimensions As Library.Dimensions
#End Region 'Variables privées "
#Region " Variables friend "
 ''' <summary>
 ''' Codes of work-level rows only, in file order; heading, family and subfamily codes are never
 ''' added here.
 ''' </summary>
 Friend KeysWorks As New List(Of String)
#End Region 'Variables friend "
#Region " Initialisation de la classe "
 ''' <summary>
 ''' No code format and no auto-resize, so codes keep whatever length the files give them; the table
 ''' stays writable until SetReadOnly is called.
 ''' </summary>
 Public Sub New()
  MyBase.New()
  MyBase.mCodeFormat = ""
  MyBase.mCodeDelimitation = "."
  MyBase.mAutoResizeCodeFormat = False
  MyBase.mReadOnly = False
 End Sub
 ''' <summary>
 ''' MyDefPlugin must be a DefinePlugin or CType throws. A read error on any file is rethrown to the
 ''' caller; False is returned only when MakeKeys fails.
 ''' </summary>
 Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
  MyBase.Initializes(MyDefPlugin)
  With CType(MyDefPlugin, DefinePlugin)
   mDimensions = .Dimensions
   ' Registers this table on the plugin definition so the rest of the plugin can reach it.
   .Works = Me
   With mColumns.Add("Title", "Title", mNameTable)
    .Type = Library.ColumnTypeDefinition.isString
   End With
   With mColumns.Add("Unit", "Unit", mNameTable)
    .Type = Library.ColumnTypeDefinition.isString
   End With
   With mColumns.Add("Reference", "Reference", mNameTable)
    .Type = Library.ColumnTypeDefinition.isString
   End With
   With mColumns.Add("Hidden", "Hidden", mNameTable)
    .Type = Library.ColumnTypeDefinition.isBoolean
   End With
   With mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
    .Type = Library.ColumnTypeDefinition.isBoolean
   End With
   With mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
    .Type = Library.ColumnTypeDefinition.isBoolean
   End With
   With mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
    .Type = Library.ColumnTypeDefinition.isBoolean
   End With
   With mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
    .Type = Library.ColumnTypeDefinition.isNumeric
   End With
   With mColumns.Add("Price_Production", "Price_Production", mNameTable)
    .Type = Library.ColumnTypeDefinition.isNumeric
   End With
   With mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
    .Type = Library.ColumnTypeDefinition.isNumeric
   End With
   With mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
    .Type = Library.ColumnTypeDefinition.isNumeric
   End With
   Dim Record As String
   Dim Row As Library.Row
   ' Heading line: the first two characters are both the code and the Reference, and the rest is
   ' the title. A line shorter than two characters stops reading this whole file rather than
   ' skipping that line.
   Using sr As New System.IO.StreamReader(MyDefPlugin.FileName & "\Fcorp0.txt", System.Text.Encoding.GetEncoding(858))
    Try
     While sr.EndOfStream = False
      Record = sr.ReadLine
      If Record.Length < 2 Then Exit While
      Row = New Library.Row()
      Row.Add1(mNameColumnOfCode, Record.Substring(0, 2))
      Row.Add1("Reference", Record.Substring(0, 2))
      Row.Add1("Title", Record.Substring(2).Trim)
      ' A blank title is stored as a single space, so Title is never empty.
      If Row.Item1("Title").Length = 0 Then
       Row("Title") = " "
      End If
      Row.Add1("Unit", mDimensions.Rows("008.001").Item("Unit"))
      Row.Add4("Hidden", False)
      Row.Add4("HiddenCode", False)
      ' Heading, family and subfamily rows hide price and quantity; only work rows show them.
      Row.Add4("HiddenPrice", True)
      Row.Add4("HiddenQty", True)
      Row.Add3("Price_Purchase", 0.0)
      Row.Add3("Price_Production", 0.0)
      Row.Add3("Price_Unit", 0.0)
      Row.Add3("Price_UnitTTC", 0.0)
      mRows.Add(Row.Item(mNameColumnOfCode), Row)
     End While
    Catch ex As Exception
     sr.Close()
     Throw ex
    End Try
    sr.Close()
   End Using
   Using sr As New System.IO.StreamReader(MyDefPlugin.FileName & "\Ffam0.txt", System.Text.Encoding.GetEncoding(858))
    Try
     While sr.EndOfStream = False
      Record = sr.ReadLine
      If Record.Length < 5 Then Exit While
      Row = New Library.Row()
      ' Family line: characters 0–1 and 2–4 make the code, so "01ABCRoof" gives "01.ABC" with the
      ' title "Roof".
      Row.Add1(mNameColumnOfCode, Record.Substring(0, 2) & mCodeDelimitation & Record.Substring(2, 3))
      Row.Add1("Title", Record.Substring(5).Trim)
      If Row.Item1("Title").Length = 0 Then
       Row("Title") = " "
      End If
      Row.Add1("Unit", mDimensions.Rows("008.001").Item("Unit"))
      Row.Add4("Hidden", False)
      Row.Add4("HiddenCode", False)
      Row.Add4("HiddenPrice", True)
      Row.Add4("HiddenQty", True)
      Row.Add3("Price_Purchase", 0.0)
      Row.Add3("Price_Production", 0.0)
      Row.Add3("Price_Unit", 0.0)
      Row.Add3("Price_UnitTTC", 0.0)
      mRows.Add(Row.Item(mNameColumnOfCode), Row)
     End While
    Catch ex As Exception
     sr.Close()
     Throw ex
    End Try
    sr.Close()
   End Using
   Using sr As New System.IO.StreamReader(MyDefPlugin.FileName & "\Fsfam0.txt", System.Text.Encoding.GetEncoding(858))
    Try
     While sr.EndOfStream = False
      Record = sr.ReadLine
      If Record.Length < 8 Then Exit While
      Row = New Library.Row()
      ' Subfamily line adds characters 5–7, so "01ABCDEF..." gives "01.ABC.DEF".
      Row.Add1(mNameColumnOfCode, Record.Substring(0, 2) & mCodeDelimitation & Record.Substring(2, 3) & mCodeDelimitation & Record.Substring(5, 3))
      Row.Add1("Title", Record.Substring(8).Trim)
      If Row.Item1("Title").Length = 0 Then
       Row("Title") = " "
      End If
      Row.Add1("Unit", mDimensions.Rows("008.001").Item("Unit"))
      Row.Add4("Hidden", False)
      Row.Add4("HiddenCode", False)
      Row.Add4("HiddenPrice", True)
      Row.Add4("HiddenQty", True)
      Row.Add3("Price_Purchase", 0.0)
      Row.Add3("Price_Production", 0.0)
      Row.Add3("Price_Unit", 0.0)
      Row.Add3("Price_UnitTTC", 0.0)
      mRows.Add(Row.Item(mNameColumnOfCode), Row)
     End While
    Catch ex As Exception
     sr.Close()
     Throw ex
    End Try
    sr.Close()
   End Using
   Using sr As New System.IO.StreamReader(MyDefPlugin.FileName & "\Fouvra0.txt", System.Text.Encoding.GetEncoding(858))
    ' Caches each raw unit text against its resolved unit name, ignoring case by the current
    ' culture, so a new dimension is created at most once for each distinct raw unit.
    Dim UnitConvTab As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    Dim UnitConv As String
    Dim RowDim As Library.Row
    Dim Dim1 As Library.DimensionProtected
    Try
     While sr.EndOfStream = False
      Record = sr.ReadLine
      ' Work line: code in columns 0–12, title in 13–252, unit in 253–254. A line shorter
      ' than 255 characters ends reading, like the headings above.
      If Record.Length < 255 Then Exit While
      Row = New Library.Row()
      ' "01ABCDEF12345" at the start of the line gives "01.ABC.DEF.12345".
      Row.Add1(mNameColumnOfCode, Record.Substring(0, 2) & mCodeDelimitation & Record.Substring(2, 3) & mCodeDelimitation & Record.Substring(5, 3) & mCodeDelimitation & Record.Substring(8, 5))
      Row.Add1("Title", Record.Substring(13, 240).Trim)
      If Row.Item1("Title").Length = 0 Then
       Row("Title") = " "
      End If
      ' A blank two-character unit falls back to the unit of dimension row "008.001" before it is
      ' converted.
      Row.Add1("Unit", Record.Substring(253, 2).Trim)
      If Row.Item1("Unit").Length = 0 Then
       Row("Unit") = mDimensions.Rows("008.001").Item("Unit")
      End If
      ' The raw unit is converted, then looked up by unit. On a cache miss with no matching
      ' dimension, a new dimension named after the converted unit is created and given that unit
      ' with factor 1.0.
      UnitConv = Library.DimensionsGeneric.ConvertUnit(Row.Item("Unit"))
      RowDim = mDimensions.GetRowByUnit(UnitConv)
      If UnitConvTab.ContainsKey(Row.Item("Unit")) = False Then
       If RowDim Is Nothing Then
        Dim1 = mDimensions.AddDimension(UnitConv)
        Dim1 = mDimensions.AddUnit(Dim1, UnitConv, UnitConv, 1.0#, 2)
        UnitConvTab.Add(Row.Item("Unit"), Dim1.Unit)
       Else
        UnitConvTab.Add(Row.Item("Unit"), RowDim.Item("Unit"))
       End If
      End If
      ' Replaces the raw unit text with the resolved unit name, so rows that differ only in case
      ' share one unit.
      Row("Unit") = UnitConvTab(Row.Item("Unit"))
      Row.Add4("Hidden", False)
      Row.Add4("HiddenCode", False)
      Row.Add4("HiddenPrice", False)
      Row.Add4("HiddenQty", False)
      Row.Add3("Price_Purchase", 0.0)
      Row.Add3("Price_Production", 0.0)
      Row.Add3("Price_Unit", 0.0)
      Row.Add3("Price_UnitTTC", 0.0)
      mRows.Add(Row.Item(mNameColumnOfCode), Row)
      ' Only rows from this fourth file are recorded in KeysWorks.
      KeysWorks.Add(Row.Item(mNameColumnOfCode))
     End While
    Catch ex As Exception
     sr.Close()
     Throw ex
    End Try
    sr.Close()
   End Using
   Try
    ' Runs only after all four files are loaded. A failure is sent to the plugin's error handler,
    ' shown in a message box, and the method returns False.
    MakeKeys()
   Catch ex As Exception
    MyBase.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
    MsgBox("Error to create keys in " & mNameTable)
    Return False
   End Try
  End With
  Return True
 End Function
#End Region 'Initialisation de la classe "
#Region " Libération de la mémoire "
 ''' <summary>
 ''' KeysWorks is cleared and released before the base table is disposed.
 ''' </summary>
 Public Overrides Sub Dispose()
  If KeysWorks IsNot Nothing Then
   KeysWorks.Clear()
   KeysWorks = Nothing
  End If
  MyBase.Dispose()
 End Sub
#End Region 'Libération de la mémoire "
#Region " Set "
 ''' <summary>
 ''' One-way switch: nothing in this class sets mReadOnly back to False.
 ''' </summary>
 Friend Sub SetReadOnly()
  mReadOnly = True
 End Sub
#End Region 'Set "
#Region " Méthodes privées "

#End Region 'Méthodes privées "
#Region " Méthodes friend "

#End Region 'Méthodes friend "
End Class
