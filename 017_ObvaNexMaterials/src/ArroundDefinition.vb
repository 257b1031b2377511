''' <summary>
''' Holds one fixed decimal precision and, once in the constructor, builds a matching number format
''' from it. Both are served through its own members and through IArround. The interface members
''' that take a unit ignore it, so every unit gets the same precision and format. GetRounded
''' converts its input with Generals.GetDouble and rounds with Math.Round. GetFormated applies the
''' stored format string, and ToObject returns the instance itself.
''' </summary>
<ComClass()> _
Public Class ArroundDefinition
    Implements ObvaNex.Library.IArround

    Public Function ToObject() As Object Implements ObvaNex.Library.IArround.ToObject
        Return Me
    End Function

    ''' <summary>
    ''' Fixes the precision for the instance's lifetime. Nothing in this class changes mArround or
    ''' sFormat afterwards, so the two stay in step.
    ''' </summary>
    Public Sub New(ByVal Arround As Integer)
        mArround = Arround
        If mArround > 0 Then
            ' Builds a positive section and a negative section prefixed with "- ", each with
            ' mArround zeros after the point; a precision of 2 gives "# ##0.00;- # ##0.00".
            sFormat = "# ##0." & New String("0", mArround) & ";- # ##0." & New String("0", mArround)
        Else
            ' A precision of zero or below yields an integer-only format.
            sFormat = "# ##0;- # ##0"
        End If
    End Sub

    Protected mArround As Integer
    ReadOnly Property DefaultArround() As Integer Implements ObvaNex.Library.IArround.DefaultArround
        Get
            Return mArround
        End Get
    End Property

    Protected sFormat As String
    ReadOnly Property DefaultFormat() As String Implements ObvaNex.Library.IArround.DefaultFormat
        Get
            Return sFormat
        End Get
    End Property

    ReadOnly Property Arround() As Integer
        Get
            Return mArround
        End Get
    End Property

    ReadOnly Property Format() As String
        Get
            Return sFormat
        End Get
    End Property

    Private ReadOnly Property IArround_Arround(ByVal Unit As String) As Integer Implements ObvaNex.Library.IArround.Arround
        Get
            Return mArround
        End Get
    End Property

    Private ReadOnly Property IArround_Format(ByVal Unit As String) As String Implements ObvaNex.Library.IArround.Format
        Get
            Return sFormat
        End Get
    End Property

    ''' <summary>
    ''' Math.Round without a rounding mode sends midpoints to the even digit, so 0.125 at precision
    ''' 2 gives 0.12; it throws if mArround is outside 0 to 15.
    ''' </summary>
    Public Overridable Function GetRounded(ByVal Value As Object) As Double
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), mArround)
    End Function

    Public Overridable Function GetRounded(ByVal Value As Double) As Double
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), mArround)
    End Function

    Public Overridable Function GetRounded(ByVal Value As String) As Double
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), mArround)
    End Function

    Public Overridable Function GetFormated(ByVal Value As Double) As String
        Return Strings.Format(Value, sFormat)
    End Function

    Private Function IArround_GetFormated(ByVal Value As Double, ByVal Unit As String) As String Implements ObvaNex.Library.IArround.GetFormated
        Return Strings.Format(Value, sFormat)
    End Function

    Private Function IArround_GetRounded(ByVal Value As Double, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), mArround)
    End Function

    Private Function IArround_GetRounded(ByVal Value As Object, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), mArround)
    End Function

    Private Function IArround_GetRounded(ByVal Value As String, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), mArround)
    End Function

End Class
