' Collects the location codes of a sale generation as an ordered list without duplicates. Add
' converts each code from the origin delimiter to the target Locations delimiter and formats it.
' IndexOf and Item therefore work on converted codes, not on the raw ones passed in.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> Public Class GeneratorSaleLocations : Implements IDisposable
    Private mItem As List(Of String) = New List(Of String)
    Private mParent As GeneratorSale

    ''' <summary>
    ''' The whole chain of Parent, Sales and Locations is checked up front because Add reads all
    ''' three.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneratorSale)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Parent")
        If Parent.Sales Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Sales")
        If Parent.Sales.Locations Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Locations")
        mParent = Parent
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mItem IsNot Nothing Then
            mItem.Clear()
            mItem = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Item(ByVal Index As Integer) As String
        Get
            Return mItem(Index)
        End Get
    End Property
    Public Function IndexOf(ByVal Code As String) As Integer
        Return mItem.IndexOf(Code)
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return mItem.Count
        End Get
    End Property
    Public Sub Add(ByVal Code As String)
        ' The origin delimiter must be set before the first code is added, or no conversion is
        ' possible.
        If mParent.CodeDelimitationOfLocationOrigine.Length = 0 Then Throw New Exception("Update CodeDelimitationOfQuantitativeOrigine before call 'Initiatlization'!")
        Code = MakeFormatCode(Code.Replace(mParent.CodeDelimitationOfLocationOrigine, mParent.Sales.Locations.CodeDelimitation), mParent.Sales.Locations.sData)
        ' Duplicates are checked after conversion, so two raw codes that format to the same text
        ' are rejected as one.
        If mItem.Contains(Code) Then Throw New ExceptionTranslated(Translation.Message.error_AlreadyExist, Code)
        mItem.Add(Code)
    End Sub
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function GetRange(ByVal start As Integer, ByVal count As Integer) As List(Of String)
        Return mItem.GetRange(start, count)
    End Function
End Class
