' Declares WinHelp command constants and two user32 WinHelpW entry points, one taking integer data
' and one taking string data. It also builds the help file path from the application directory.
Option Strict Off
Option Explicit On

Module win32Hlp
    ' Definitions for WinHelp
    Public Const HELP_CONTEXT As Integer = &H1I
    Public Const HELP_QUIT As Integer = &H2I
    Public Const HELP_INDEX As Integer = &H3I
    Public Const HELP_CONTENTS As Integer = &H3
    Public Const HELP_HELPONHELP As Integer = &H4
    Public Const HELP_SETINDEX As Integer = &H5
    Public Const HELP_SETCONTENTS As Integer = &H5I
    Public Const HELP_CONTEXTPOPUP As Integer = &H8I
    Public Const HELP_FORCEFILE As Integer = &H9I
    Public Const HELP_KEY As Integer = &H101I
    Public Const HELP_COMMAND As Integer = &H102I
    Public Const HELP_PARTIALKEY As Integer = &H105I
    Public Const HELP_FINDER As Integer = &HBI
    ''' <summary>
    ''' Integer dwData suits commands such as HELP_CONTEXT, whose data is a context number.
    ''' </summary>
    Public Declare Unicode Function WinHelp Lib "user32.dll" Alias "WinHelpW" (ByVal hwnd As IntPtr, ByVal HelpFile As String, ByVal wCommand As Integer, ByVal dwData As Integer) As Integer
    Public Declare Unicode Function WinHelp Lib "user32.dll" Alias "WinHelpW" (ByVal hwnd As IntPtr, ByVal HelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer

    ''' <summary>
    ''' The path is computed once, when the module is first used.
    ''' </summary>
    Public ReadOnly HLPFILE As String = My.Application.Info.DirectoryPath & "\architec.hlp"

End Module
