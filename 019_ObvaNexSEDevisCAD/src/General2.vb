' Helpers that build fragments of SQL INSERT and UPDATE text, turning a value into its database
' literal according to a column type. AddValueInRequeteAdd and AddValueInRequeteUpdate append to
' strings the caller owns, passed ByRef. Each appended fragment starts with ", ", so the
' accumulated text begins with a leading comma. Both skip a Nothing value, returning False and
' leaving the strings untouched. GetValue replaces an empty value with a default for its type,
' while GetValueOfCode converts the value unchanged and throws for types it does not handle.
Imports System.Data.Common
Imports ObvaNex.Library

Module General2
    ''' <summary>
    ''' Keeps the value list and the column list in step. For example, from two empty strings, an
    ''' Integer column named Qty with value 5 leaves sComCol as ", [Qty]" and adds ", " plus the
    ''' integer literal to sComVal.
    ''' </summary>
    Public Function AddValueInRequeteAdd(ByRef tmpVal As Object, ByRef mColumn As ObvaNex.Library.Column, ByRef sComVal As String, ByRef sComCol As String) As Boolean
        If tmpVal Is Nothing Then Return False
        sComVal &= ", " & GetValue(tmpVal, mColumn.Type)
        sComCol &= ", [" & mColumn.NameInDB & "]"
        Return True
    End Function
    ''' <summary>
    ''' Appends one ", [Column]=literal" pair, so repeated calls build the SET list of an UPDATE.
    ''' </summary>
    Public Function AddValueInRequeteUpdate(ByRef tmpVal As Object, ByRef mColumn As ObvaNex.Library.Column, ByRef sCom As String) As Boolean
        If tmpVal Is Nothing Then Return False
        sCom &= ", [" & mColumn.NameInDB & "]=" & GetValue(tmpVal, mColumn.Type)
        Return True
    End Function
    ''' <summary>
    ''' Has no default for empty input, and Boolean is not among its cases, so a Boolean column
    ''' falls to Case Else and throws the translated error naming the type.
    ''' </summary>
    Public Function GetValueOfCode(ByVal Value As Object, ByRef TypeColumnOfCode As ColumnTypeDefinition) As String
        Select Case TypeColumnOfCode
            Case ColumnTypeDefinition.TypeDate
                Return SQL.GetDateForDB(Value, TypeQuerySQL.SELECTquery)
            Case ColumnTypeDefinition.TypeReal
                Return SQL.GetDoubleForDB(Value)
            Case ColumnTypeDefinition.TypeInteger
                Return SQL.GetIntegerForDB(Value)
            Case ColumnTypeDefinition.TypeString
                Return SQL.GetStringForDB(Value)
            Case Else
                Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.ValueNotBeRetreivedWithThisType, TypeColumnOfCode.ToString)
        End Select
    End Function
    Public Function GetValue(ByVal Value As Object, ByRef TypeColumnOfCode As ColumnTypeDefinition) As String
        Select Case TypeColumnOfCode
            Case ColumnTypeDefinition.TypeBoolean
                ' Len returns 0 for Nothing and for an empty string, so both take the default
                ' branch; an empty Boolean becomes True.
                If Len(Value) = 0 Then
                    Return SQL.GetBooleanForDB(True)
                Else
                    Return SQL.GetBooleanForDB(Value)
                End If
            Case ColumnTypeDefinition.TypeInteger
                ' An empty Integer is written as 0, just as an empty Real is below.
                If Len(Value) = 0 Then
                    Return SQL.GetIntegerForDB(0)
                Else
                    Return SQL.GetIntegerForDB(Value)
                End If
            Case ColumnTypeDefinition.TypeReal
                If Len(Value) = 0 Then
                    Return SQL.GetDoubleForDB(0)
                Else
                    Return SQL.GetDoubleForDB(Value)
                End If
            Case ColumnTypeDefinition.TypeDate
                If Len(Value) = 0 Then
                    ' An empty date is written as Date.MinValue, formatted the same way as in
                    ' GetValueOfCode.
                    Return SQL.GetDateForDB(Date.MinValue, TypeQuerySQL.SELECTquery)
                Else
                    Return SQL.GetDateForDB(Value, TypeQuerySQL.SELECTquery)
                End If
            Case ColumnTypeDefinition.TypeString
                Return SQL.GetStringForDB(Value)
            Case Else
                ' Any other column type is inserted as its plain ToString text, with no
                ' conversion.
                Return Value.ToString
        End Select
    End Function
End Module
