' Supplies a rounding precision and a number format for each unit of a material. A unit name is
' mapped to a unit code, and that unit's "Arround" value is read from the material's Dimensions;
' if that fails, the precision given at construction is used. Format and every GetRounded overload
' go through Arround(Unit), so each call queries the material again and nothing is cached.
' DefaultFormat builds the same pattern from the fallback precision only.
Imports ObvaNex.Library
<ComClass()> _
Public Class ArroundQuantityDefinition
    Implements ObvaNex.Library.IArround

    Private mDefaultArround As Integer
    Private mMatSale As Object

    ''' <summary>
    ''' The material is kept as Object, so Dimensions and its methods are resolved by late binding
    ''' at run time. A missing Mat is rejected here rather than at the first lookup.
    ''' </summary>
    Public Sub New(ByRef Mat As Materials_Class, ByVal DefaultArround As Integer)
        If Mat Is Nothing Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.E_MissingParameter, "Mat")
        mDefaultArround = DefaultArround
        mMatSale = Mat
    End Sub

    Public ReadOnly Property DefaultArround() As Integer Implements ObvaNex.Library.IArround.DefaultArround
        Get
            Return mDefaultArround
        End Get
    End Property

    Public ReadOnly Property DefaultFormat() As String Implements ObvaNex.Library.IArround.DefaultFormat
        Get
            If mDefaultArround > 0 Then
                Return "# ##0." & New String("0", mDefaultArround) & ";- # ##0." & New String("0", mDefaultArround)
            Else
                Return "# ##0;- # ##0"
            End If
        End Get
    End Property

    Public ReadOnly Property Arround(ByVal Unit As String) As Integer Implements ObvaNex.Library.IArround.Arround
        Get
            ' An empty unit skips the lookup and yields the default. Unit must not be Nothing,
            ' since Length is read on it.
            If Unit.Length > 0 Then
                Dim str As String = mMatSale.Dimensions.GetCodeOfUnit(Unit)
                If str.Length > 0 Then
                    Try
                        ' Any exception while reading the unit's value is swallowed, and control
                        ' falls through to the default below.
                        Return mMatSale.Dimensions.GetIntegerValue(str, "Arround")
                    Catch ex As Exception
                        'rien à faire
                    End Try
                End If
            End If
            Return mDefaultArround
        End Get
    End Property

    Public ReadOnly Property Format(ByVal Unit As String) As String Implements ObvaNex.Library.IArround.Format
        Get
            Dim ar As Integer = Arround(Unit)
            If ar > 0 Then
                ' A unit whose precision is 3 gives "# ##0.000;- # ##0.000".
                Return "# ##0." & New String("0", ar) & ";- # ##0." & New String("0", ar)
            Else
                Return "# ##0;- # ##0"
            End If
        End Get
    End Property

    Public Function GetFormated(ByVal Value As Double, ByVal Unit As String) As String Implements _
                    ObvaNex.Library.IArround.GetFormated
        Return Strings.Format(Value, Format(Unit))
    End Function

    Public Function GetRounded(ByVal Value As Double, ByVal Unit As String) As Double Implements _
                    ObvaNex.Library.IArround.GetRounded
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), Arround(Unit))
    End Function

    Public Function GetRounded(ByVal Value As Object, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), Arround(Unit))
    End Function

    Public Function GetRounded(ByVal Value As String, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(ObvaNex.Library.Generals.GetDouble(Value), Arround(Unit))
    End Function

    Public Function ToObject() As Object Implements _
                    ObvaNex.Library.IArround.ToObject
        Return Me
    End Function
End Class
