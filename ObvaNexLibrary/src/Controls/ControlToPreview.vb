''' <summary>
''' Base of the previews a CollectorView shows under its tree (PreviewVAT): it is given the code of
''' the current row and reads it (Read). The edit commands of the windows act on the text box of
''' the preview that holds the focus.
''' </summary>
Public Class ControlToPreview
    Inherits System.Windows.Forms.UserControl

    Private mCode As String = ""

    ''' <summary>The code of the row shown; setting it reads the row again.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Code() As String
        Get
            Return mCode
        End Get
        Set(ByVal value As String)
            mCode = If(value, "")
            Read()
        End Set
    End Property

    ''' <summary>Shows the row of Code; each preview writes its own.</summary>
    Protected Overridable Sub Read()
    End Sub

    ''' <summary>The text box of this preview that holds the focus, if any.</summary>
    Private Function FocusedText() As TextBoxBase
        Dim Active As Control = Me
        Do While TypeOf Active Is ContainerControl AndAlso CType(Active, ContainerControl).ActiveControl IsNot Nothing
            Active = CType(Active, ContainerControl).ActiveControl
        Loop
        Return TryCast(Active, TextBoxBase)
    End Function

    Public Overridable ReadOnly Property IsCutable() As Boolean
        Get
            Dim Text As TextBoxBase = FocusedText()
            Return Text IsNot Nothing AndAlso Not Text.ReadOnly AndAlso Text.SelectionLength > 0
        End Get
    End Property
    Public Overridable ReadOnly Property IsCopyable() As Boolean
        Get
            Dim Text As TextBoxBase = FocusedText()
            Return Text IsNot Nothing AndAlso Text.SelectionLength > 0
        End Get
    End Property
    Public Overridable ReadOnly Property IsPastable() As Boolean
        Get
            Dim Text As TextBoxBase = FocusedText()
            Return Text IsNot Nothing AndAlso Not Text.ReadOnly AndAlso Clipboard.ContainsText
        End Get
    End Property

    Public Overridable Sub Cut()
        If IsCutable Then FocusedText.Cut()
    End Sub
    Public Overridable Sub Copy()
        If IsCopyable Then FocusedText.Copy()
    End Sub
    Public Overridable Sub Paste()
        If IsPastable Then FocusedText.Paste()
    End Sub
    Public Overridable Sub SelectAll()
        Dim Text As TextBoxBase = FocusedText()
        If Text IsNot Nothing Then Text.SelectAll()
    End Sub
    Public Overridable Sub DeselectAll()
        Dim Text As TextBoxBase = FocusedText()
        If Text IsNot Nothing Then Text.DeselectAll()
    End Sub

End Class
