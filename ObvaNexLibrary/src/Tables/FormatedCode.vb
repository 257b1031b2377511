''' <summary>
''' A text box for a code: on leaving, the code typed is written in the format of its table
''' (CodeFormat, CodeDelimitation, AutoResizeCodeFormat); Keys, the codes of the table, are offered
''' as the text is typed.
''' </summary>
Public Class FormatedCode
    Inherits TextBox
    Implements ITextControl

    Private mKeys() As String = Nothing
    Private mPreviousCode As String = ""

    ''' <summary>
    ''' Raised when the box is entered to change the code; Cancel leaves the code as it is (the
    ''' caller picks it another way).
    ''' </summary>
    Public Event ModifCodeStart(ByVal Sender As Object, ByRef Cancel As Boolean)
    ''' <summary>
    ''' Raised when a changed code is left; Cancel puts the previous code back.
    ''' </summary>
    Public Event ModifCodeEnd(ByVal Sender As ITextControl, ByRef Cancel As Boolean, ByVal PreviousCode As String, ByVal NewCode As String)

    ''' <summary>
    ''' The code this code is affected to (a building-contract line for the end code of an estimate line).
    ''' </summary>
    Public Property CodeAffected As String = ""

    Private Property ITextControl_Text() As String Implements ITextControl.Text
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        Dim Cancel As Boolean = False
        RaiseEvent ModifCodeStart(Me, Cancel)
        Me.ReadOnly = Cancel
        mPreviousCode = Text
        MyBase.OnEnter(e)
    End Sub

    Public Property CodeFormat As String = ""
    Public Property CodeDelimitation As String = "."
    Public Property AutoResizeCodeFormat As Boolean = True

    Public Property Keys() As String()
        Get
            Return mKeys
        End Get
        Set(ByVal value As String())
            mKeys = value
            AutoCompleteCustomSource.Clear()
            If value IsNot Nothing Then AutoCompleteCustomSource.AddRange(value)
            AutoCompleteSource = If(value Is Nothing, AutoCompleteSource.None, AutoCompleteSource.CustomSource)
            AutoCompleteMode = If(value Is Nothing, AutoCompleteMode.None, AutoCompleteMode.SuggestAppend)
        End Set
    End Property

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If Text.Length > 0 Then Text = Generals.MakeFormatCode(Text, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
        If Text <> mPreviousCode Then
            Dim Cancel As Boolean = False
            RaiseEvent ModifCodeEnd(Me, Cancel, mPreviousCode, Text)
            If Cancel Then Text = mPreviousCode Else mPreviousCode = Text
        End If
        MyBase.OnValidating(e)
    End Sub
End Class
