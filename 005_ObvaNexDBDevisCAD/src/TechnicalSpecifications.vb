''' <summary>
''' The technical specifications (table TechnicalSpecifications) of the library, as
''' BuildingContract: code settings and grid layout as rows of the Parameters table, the code
''' settings locked once any specification has a code.
''' </summary>
Public Class TechnicalSpecifications
    Inherits Plugin_DB

    ''' <summary>
    ''' Bytes of the last loaded or saved layout. The Layout setter compares against them to
    ''' skip unchanged writes. Stays empty when no layout is stored.
    ''' </summary>
    Private memLayout() As Byte = {}

    ''' <summary>
    ''' Plugin_DB works on the table and code column named here, and the three setters count codes
    ''' in mNameTable.
    ''' </summary>
    Public Sub New()
        mNameTable = "TechnicalSpecifications"
        mNameColumnOfCode = "Code"
    End Sub

    Public Overloads Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        ' The cast throws unless the plug-in is this assembly's DefinePlugin. The query type is
        ' set before MyBase.Initializes, so the base already has it when it runs.
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL

        ' When the base fails, none of the Parameters rows below is read, and the code and layout
        ' fields keep their current values.
        If Not MyBase.Initializes(MyDefPlugin) Then
            Return False
        End If

        ' Each setting is read in its own Try, so a missing row or a failing query affects only
        ' that setting. When no row matches, ExecuteScalar gives Nothing, which becomes "".
        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeTechnicalSpecification' ORDER BY [Id];", mConnexion)
                mCodeFormat = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch exp As Exception
            mCodeFormat = ""
        End Try

        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeTechnicalSpecification' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch exp As Exception
            mCodeDelimitation = ""
        End Try

        ' A missing row gives Nothing, which CType turns into False. A value that does not convert
        ' to a Boolean throws, and the field keeps its value.
        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeTechnicalSpecification' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat = CType(cmd.ExecuteScalar, Boolean)
            End Using
        Catch exp As Exception

        End Try

        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutTechnicalSpecification' ORDER BY [Id];", mConnexion)
                ' A fresh ViewStyle replaces the old one before the read. A row that is empty or
                ' missing therefore leaves a blank layout, and memLayout stays as it was.
                mLayout = New ViewStyle
                Dim value As String = CStr(cmd.ExecuteScalar)
                If value IsNot Nothing AndAlso value.Length > 0 Then
                    ' The text is kept as UTF-8 bytes, the same form the Layout setter builds from
                    ' Save, so its comparison matches a layout that has not changed.
                    memLayout = System.Text.Encoding.UTF8.GetBytes(value)
                    mLayout.Open(memLayout)
                End If
            End Using
        Catch exp As Exception

        End Try

        ' True even when every Parameters read failed; the fields then hold their fallbacks.
        Return True

    End Function

    Public Overrides Property CodeDelimitation() As String
        Set(ByVal value As String)

            ' COUNT([Code]) counts only non-null codes. Any count above 0 throws 52700 before the
            ' update, so the stored setting stays as it was.
            Using cmd As DbCommand = Me.GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(52700)
            End Using
            Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='DelimitationCodeTechnicalSpecification';", mConnexion)

                AddParameter(cmd, "Value", value)

                ' Zero rows updated means the Parameters row is missing. The update never inserts
                ' one, and the field keeps its old value.
                If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52701)
            End Using

            ' The field changes only after the row was written, so a failed write leaves memory
            ' and database in agreement.
            mCodeDelimitation = value

        End Set
        Get
            Return MyBase.CodeDelimitation
        End Get
    End Property

    Public Overrides Property CodeFormat() As String
        Set(ByVal value As String)

            Using cmd As DbCommand = Me.GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(52700)
            End Using
            Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='FormatCodeTechnicalSpecification';", mConnexion)

                AddParameter(cmd, "Value", value)

                If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52702)
            End Using

            mCodeFormat = value

        End Set
        Get
            Return MyBase.CodeFormat
        End Get
    End Property

    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Set(ByVal value As Boolean)

            Using cmd As DbCommand = Me.GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(52700)
            End Using
            Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='AutoResizeFormatCodeTechnicalSpecification';", mConnexion)

                ' CStr stores "True" or "False", which the CType read in Initializes turns back
                ' into the Boolean.
                AddParameter(cmd, "Value", CStr(value))

                If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52702)
            End Using

            mAutoResizeCodeFormat = value

        End Set
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
    End Property

#Region "Layout"

    Public Overrides Property Layout() As ViewStyle
        Set(ByVal _value As ViewStyle)

            ' When _value is Nothing, memNew stays empty. Example: memLayout {} and _value Nothing
            ' give "" against "", and the setter exits without writing.
            Dim memNew() As Byte = {}
            Dim strNew As String
            Dim strOld As String
            Try

                If _value IsNot Nothing Then _value.Save(memNew)
                strNew = New String(System.Text.Encoding.UTF8.GetChars(memNew))
                strOld = New String(System.Text.Encoding.UTF8.GetChars(memLayout))
                ' Equal texts skip both the database write and MyBase.Layout.
                If strNew.CompareTo(strOld) = 0 Then Exit Property

                Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutTechnicalSpecification';", mConnexion)

                    AddParameter(cmd, "Value", strNew)

                    If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52714)
                End Using

                ' The bytes are replaced only after the row is written, so after a failure the
                ' next comparison still uses the last saved layout.
                memLayout = memNew
                MyBase.Layout = _value

            Catch ex As Exception
                ' Every failure, including 52714 from the update, is reported with its own
                ' exception first. A new 52714 is then thrown, so the caller sees only that code.
                MyDefPlugin.SendErr(ex)
                Throw New ExceptionTranslated(52714)
            End Try

        End Set

        Get
            Return MyBase.Layout
        End Get
    End Property

#End Region ' Layout

End Class
