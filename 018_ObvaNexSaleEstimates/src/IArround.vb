''' <summary>
''' Arrondie
''' </summary>
''' <remarks></remarks>
<ComClass()> _
Partial Public Class ArroundDefinition
    Implements ObvaNex.Library.IArround

#Region "Constructor"
    ''' <summary>
    ''' Initialise une nouvelle instance de la <see cref="ArroundDefinition"/> class.
    ''' </summary>
    ''' <param name="Arround">arrondie</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Arround As Integer)
        ' The format is built once here. An Arround of 2 gives "# ##0.00;- # ##0.00", where
        ' the part after ';' is used for negative values.
        mArround = Arround
        If mArround > 0 Then
            sFormat = "# ##0." & New String("0"c, mArround) _
                & ";- # ##0." & New String("0"c, mArround)
        Else
            ' Zero or a negative Arround gives a format with no decimal part.
            sFormat = "# ##0;- # ##0"
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Obtient arrondie par défaut
    ''' </summary>
    ''' <value>arrondie par défaut.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property DefaultArround() As Integer Implements ObvaNex.Library.IArround.DefaultArround
        Get
            Return mArround
        End Get
    End Property

    ''' <summary>
    ''' Obtient format par défaut
    ''' </summary>
    ''' <value>Format par défaut.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property DefaultFormat() As String Implements ObvaNex.Library.IArround.DefaultFormat
        Get
            Return sFormat
        End Get
    End Property

    ''' <summary>
    ''' Obtient arrondie
    ''' </summary>
    ''' <value>arrondie.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Arround() As Integer
        Get
            Return mArround
        End Get
    End Property

    ''' <summary>
    ''' Obtient format
    ''' </summary>
    ''' <value>Format.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Format() As String
        Get
            Return sFormat
        End Get
    End Property

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Public Overridable Overloads Function GetRounded(ByVal Value As Object) As Double
        ' Math.Round rounds midpoints to even, so with Arround 0, 2.5 gives 2 and 3.5 gives 4.
        ' Arround must lie between 0 and 15, or Math.Round throws ArgumentOutOfRangeException.
        Return Math.Round(Library.Generals.GetDouble(Value), mArround)
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Public Overridable Overloads Function GetRounded(ByVal Value As Double) As Double
        Return Math.Round(Library.Generals.GetDouble(Value), mArround)
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Public Overridable Overloads Function GetRounded(ByVal Value As String) As Double
        Return Math.Round(Library.Generals.GetDouble(Value), mArround)
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne la chaine formatée
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <returns>Chaine formatée.</returns>
    ''' <remarks></remarks>
    Public Overridable Overloads Function GetFormated(ByVal Value As Double) As String
        ' The shown digits come from the format's decimal places. The value is not passed
        ' through GetRounded first.
        Return Strings.Format(Value, sFormat)
    End Function

#Region "obsolete"
    ''' <summary>
    ''' Obtient arrondie
    ''' </summary>
    ''' <value>arrondie.</value>
    ''' <remarks></remarks>
    Private ReadOnly Property Item(ByVal Unit As String) As Integer Implements ObvaNex.Library.IArround.Arround
        Get
            ' Unit is ignored, so every unit gets the same number of decimals.
            Return mArround
        End Get
    End Property

    ''' <summary>
    ''' Obtient format
    ''' </summary>
    ''' <value>Format.</value>
    ''' <remarks></remarks>
    Private ReadOnly Property ItemFormat(ByVal Unit As String) As String Implements ObvaNex.Library.IArround.Format
        Get
            Return sFormat
        End Get
    End Property

    ''' <summary>
    ''' [SCRIPT] Retourne la chaine formatée
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Chaine formatée.</returns>
    ''' <remarks></remarks>
    Private Overloads Function GetFormated(ByVal Value As Double, ByVal Unit As String) As String Implements ObvaNex.Library.IArround.GetFormated
        ' Unit is ignored, so every unit gets the same format.
        Return Strings.Format(Value, sFormat)
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Private Overloads Function GetRounded(ByVal Value As Double, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(Library.Generals.GetDouble(Value), mArround)
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Private Overloads Function GetRounded(ByVal Value As Object, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(Library.Generals.GetDouble(Value), mArround)
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Private Overloads Function GetRounded(ByVal Value As String, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(Library.Generals.GetDouble(Value), mArround)
    End Function
#End Region

    ''' <summary>
    ''' Converti vers un Object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToObject() As Object Implements Library.IArround.ToObject
        ' Returns this instance itself to callers that only hold the interface.
        Return Me
    End Function

End Class

''' <summary>
''' Arrondie de quantité
''' </summary>
''' <remarks></remarks>
<ComClass()> _
Partial Public Class ArroundQuantityDefinition
    Implements ObvaNex.Library.IArround

#Region "Constructor"
    ''' <summary>
    ''' Initialise une nouvelle instance de la <see cref="ArroundQuantityDefinition"/> class.
    ''' </summary>
    ''' <param name="Sale">matSale parent</param>
    ''' <param name="DefaultArround">Objet parent</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef Sale As SaleEstimates_Class, ByVal DefaultArround As Integer)
        ' Sale is required because the decimals of a unit are looked up in its Dimensions on
        ' every call.
        If Sale Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.MsgEx_ParameterUndefine, "Sale")
        mDefaultArround = DefaultArround
        mMatSale = Sale
    End Sub
#End Region

    ''' <summary>
    ''' Obtient arrondie par défaut
    ''' </summary>
    ''' <value>arrondie par défaut.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property DefaultArround() As Integer Implements ObvaNex.Library.IArround.DefaultArround
        Get
            Return mDefaultArround
        End Get
    End Property

    ''' <summary>
    ''' Obtient format par défaut
    ''' </summary>
    ''' <value>Format par défaut.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property DefaultFormat() As String Implements ObvaNex.Library.IArround.DefaultFormat
        Get
            ' Built on each access, with no caching. A default of 3 gives "# ##0.000;- #
            ' ##0.000".
            If mDefaultArround > 0 Then
                Return "# ##0." & New String("0"c, mDefaultArround) & ";- # ##0." & New String("0"c, mDefaultArround)
            Else
                Return "# ##0;- # ##0"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Obtient arrondie
    ''' </summary>
    ''' <value>arrondie.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Arround(ByVal Unit As String) As Integer Implements ObvaNex.Library.IArround.Arround
        Get
            ' Unit must not be Nothing. An empty unit, a unit with no dimension code, or a
            ' failure to read its Arround value all fall back to the default.
            If Unit.Length > 0 Then
                Dim Code As String = mMatSale.Dimensions.GetCodeOfUnit(Unit)
                If Code.Length > 0 Then
                    ' Any exception from the lookup is swallowed, so rounding and formatting
                    ' keep working with the default decimals.
                    Try
                        Return mMatSale.Dimensions.GetIntegerValue(Code, "Arround")
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return mDefaultArround
        End Get
    End Property

    ''' <summary>
    ''' Obtient format
    ''' </summary>
    ''' <value>Format.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property Format(ByVal Unit As String) As String Implements ObvaNex.Library.IArround.Format
        Get
            ' The decimals of the unit are looked up again on every call, so a changed
            ' dimension takes effect at once.
            Dim Arround As Integer = Me.Arround(Unit)
            If Arround > 0 Then
                Return "# ##0." & New String("0"c, Arround) & ";- # ##0." & New String("0"c, Arround)
            Else
                Return "# ##0;- # ##0"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Print a formated number
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Chaine formatée.</returns>
    ''' <remarks></remarks>
    Public Function GetFormated(ByVal Value As Double, ByVal Unit As String) As String Implements ObvaNex.Library.IArround.GetFormated
        Return Strings.Format(Value, Me.Format(Unit))
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Public Overloads Function GetRounded(ByVal Value As Double, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        ' Rounds to the decimals of the unit. A unit with Arround 3 turns 1.23456 into 1.235.
        ' Midpoints round to even, and an Arround outside 0 to 15 throws
        ' ArgumentOutOfRangeException.
        Return Math.Round(Library.Generals.GetDouble(Value), Arround(Unit))
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Public Overloads Function GetRounded(ByVal Value As Object, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(Library.Generals.GetDouble(Value), Arround(Unit))
    End Function

    ''' <summary>
    ''' [SCRIPT] Retourne une valeur arrondie
    ''' </summary>
    ''' <param name="Value">valeur</param>
    ''' <param name="Unit">Unité</param>
    ''' <returns>Valeur arrondie.</returns>
    ''' <remarks></remarks>
    Public Overloads Function GetRounded(ByVal Value As String, ByVal Unit As String) As Double Implements ObvaNex.Library.IArround.GetRounded
        Return Math.Round(Library.Generals.GetDouble(Value), Arround(Unit))
    End Function

    ''' <summary>
    ''' Converti vers un Object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToObject() As Object Implements Library.IArround.ToObject
        Return Me
    End Function

End Class
