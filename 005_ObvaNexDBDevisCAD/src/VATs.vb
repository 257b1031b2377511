' Binds the shared database plugin base to the VATs table, keyed by its Code column, and adds a
' grid layout stored as text in the Parameters row 'LayoutVAT'. Initializes loads that text into
' mLayout and caches its UTF-8 bytes in memLayout. The Layout setter compares new layouts against
' that cache, so it writes to the database only when the serialized layout changes.
Imports System.Data.Common

Imports ObvaNex.Library

Public Class VATs
  Inherits Plugin_DB

  ''' <summary>
  ''' UTF-8 bytes of the layout last loaded or saved. The setter compares against it, and it starts
  ''' empty so a table with no stored layout compares as "".
  ''' </summary>
  Private memLayout() As Byte = {}

  Public Sub New()
    mNameTable = "VATs"
    mNameColumnOfCode = "Code"

    mCodeFormat = ""
    mCodeDelimitation = "."
    mAutoResizeCodeFormat = False
    mNotHaveTitle = True
  End Sub

  ''' <summary>
  ''' Returns True whenever the base initialization succeeds; a missing or unreadable layout leaves
  ''' the default view and is not reported.
  ''' </summary>
  Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
    ' Assigned before the base call, so the base initialization sees the plugin's query type.
    mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL

    If Not MyBase.Initializes(MyDefPlugin) Then Return False

    ' Layout
    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutVAT' ORDER BY [Id];", mConnexion)
        mLayout = New TableViewStyle.ViewStyle
        Dim value As String = CStr(cmd.ExecuteScalar)
        ' ExecuteScalar yields Nothing when the row is absent, and CStr keeps it Nothing, so only
        ' a non-empty stored string is opened.
        If value IsNot Nothing AndAlso value.Length > 0 Then
          memLayout = System.Text.Encoding.UTF8.GetBytes(value)
          mLayout.Open(memLayout)
        End If
      End Using
    Catch ex As Exception
    End Try

    Return True
  End Function

  Public Overrides Property Layout() As TableViewStyle.ViewStyle
    Get
      Return MyBase.Layout
    End Get
    Set(ByVal value As TableViewStyle.ViewStyle)
      Try
        Dim newMemLayout() As Byte = {}
        If value IsNot Nothing Then value.Save(newMemLayout)

        Dim sNewLayout As String = New String(System.Text.Encoding.UTF8.GetChars(newMemLayout))
        Dim sCurrentLayout As String = New String(System.Text.Encoding.UTF8.GetChars(memLayout))


        ' An unchanged layout, or Nothing when nothing was stored, skips the UPDATE entirely.
        If sNewLayout.CompareTo(sCurrentLayout) = 0 Then Exit Property

        Using cmd As DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutVAT';", mConnexion)
          AddParameter(cmd, "Value", sNewLayout)
          If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(Translation.Message.RequestFailed)
        End Using

        ' The cache and base layout change only after the UPDATE affected a row, so a failure
        ' leaves both at the old value.
        memLayout = newMemLayout
        MyBase.Layout = value
      Catch ex As Exception
        ' Every failure, including zero rows updated, is reported and then rethrown as one generic
        ' message.
        MyDefPlugin.SendErr(ex)
        Throw New ExceptionTranslated(Translation.Message.RequestFailed)
      End Try
    End Set
  End Property

End Class
