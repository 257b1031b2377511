' Manages the sub-work links of one work inside a two-key table that all works share. The first
' key is the owning work's code and the second is the linked work's code. Add checks that the
' table is writable, that both codes are existing works, that the link is not a duplicate and that
' it forms no cycle, before storing it. Reads filter on the owning work's code and hand out new
' Work_Works_Link objects over the stored rows. Adding or removing makes the owning work recompute
' unless an internal caller passes UpdateParent False.
Imports ObvaNex.Library

<ComClass()> Public Class Work_Works_Links
    Implements IDisposable

    ''' <summary>
    ''' This comes from the works collection, so its rows are shared by every work. Most members
    ''' here select by mParent.Code.
    ''' </summary>
    Friend sData As Library.ITable2
    Public Sub New(ByRef Parent As WorkDefinition)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Parent")
        sData = Parent.Parent.sDataWorksLink
        If sData Is Nothing Then Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Library")
        mParent = Parent
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sData = Nothing
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Parent() As WorkDefinition
        Get
            Return mParent
        End Get
    End Property
    Private mParent As WorkDefinition


    ''' <summary>
    ''' Builds a temporary detached link with default values (quantity 0, rate following the
    ''' sub-work) and disposes it once it is stored.
    ''' </summary>
    Public Function Add(ByVal CodeWork As String) As Boolean
        Using NewLink As Work_Works_Link = New Work_Works_Link(mParent.Parent.Parent, mParent.Code, CodeWork)
            Return Add(NewLink, True)
        End Using
    End Function
    Public Function Add(ByRef NewLink As Work_Works_Link) As Boolean
        Return Add(NewLink, True)
    End Function
    ''' <summary>
    ''' The checks run in this order, and nothing is stored if any of them throws. Passing
    ''' UpdateParent False skips the purchase-price refresh, so internal callers can refresh once
    ''' after several changes.
    ''' </summary>
    Friend Function Add(ByRef NewLink As Work_Works_Link, ByVal UpdateParent As Boolean) As Boolean
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LibrariesEmpty)
        If NewLink Is Nothing Then Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "NewLink")
        If mParent.Parent.IndexOf(NewLink.Code) < 0 Then Throw New ExceptionTranslated(Translation.Message.Empty_inexistant, NewLink.Code)
        If mParent.Parent.IndexOf(NewLink.CodeWork) < 0 Then Throw New ExceptionTranslated(Translation.Message.Empty_inexistant, NewLink.CodeWork)
        'Verifie s'il existe deja
        If Me.IndexOf(NewLink.CodeWork) >= 0 Then Throw New ExceptionTranslated(Translation.Message.EmpyLinks_KeyAllreadyExist, NewLink.CodeWork, NewLink.Code)
        'Verifie la refence circulaire
        Dim ListTest As New List(Of String)
        ' Seeding the list with the owning code makes a link from a work to itself fail at once.
        ' For example, if B already links to A, adding B under A starts with [A], visits B, finds
        ' A among B's sub-works and returns "A", so Add throws.
        ListTest.Add(NewLink.Code)
        Dim ret As String = NoCircularReference(ListTest, NewLink.CodeWork)
        If Len(ret) > 0 Then Throw New ExceptionTranslated(Translation.Message.WorkLinks_CircularRefrence, ret)
        ' The link's row is stored under the pair (Code, CodeWork).
        sData.Add(NewLink.Code, NewLink.CodeWork, NewLink.GetRow)
        If UpdateParent Then
            ' Assigning Price_Purchase to itself runs the work's setter with an unchanged value,
            ' so the work reacts to the new link.
            mParent.Price_Purchase = mParent.Price_Purchase
        End If
        Return True
    End Function

    ''' <summary>
    ''' Depth-first walk that returns the first code already in the list, or "" if none is found. A
    ''' code stays in the list only while its sub-works are visited, so the list holds the current
    ''' path, and a sub-work reached by two branches is no cycle.
    ''' </summary>
    Private Function NoCircularReference(ByRef ListPrecedentWork As List(Of String), ByVal TestCode As String) As String
        If ListPrecedentWork.IndexOf(TestCode) >= 0 Then Return TestCode 'Refernce deja dans le group
        ' A path of 1000 codes throws, naming the first code in the list, which is the owning
        ' work.
        If ListPrecedentWork.Count > 999 Then
            'Cas referend circulaire indirect en cours
            Throw New ExceptionTranslated(Translation.Message.WorkLinks_CircularRefrenceIndirect, ListPrecedentWork(0))
        End If
        ' A code with no matching work is not descended into, but it is still put in the list.
        ListPrecedentWork.Add(TestCode)
        ' Each work fetched by code is disposed when its branch is finished.
        Using bwork = mParent.Parent(TestCode)
            If Not bwork Is Nothing Then
                If bwork.WorksLink IsNot Nothing AndAlso bwork.WorksLink.Count > 0 Then
                    Dim ListSub As String() = bwork.WorksLink.Keys
                    For i As Integer = 0 To ListSub.Length - 1
                        Dim ret As Object = NoCircularReference(ListPrecedentWork, ListSub(i))
                        If Len(ret) > 0 Then Return ret
                    Next
                End If
            End If
        End Using
        ListPrecedentWork.RemoveAt(ListPrecedentWork.Count - 1)
        Return ""
    End Function

    ''' <summary>
    ''' Removes every row whose first key is this work's code in one call, then refreshes the price
    ''' once.
    ''' </summary>
    Public Sub RemoveAll()
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LibrariesEmpty)
        sData.Remove(New String() {mParent.Code})
        mParent.Price_Purchase = mParent.Price_Purchase
    End Sub

    Public Sub Remove(ByVal CodeWork As String)
        ' The temporary link only supplies the key pair, and its default values are never stored.
        Using Work_Works_Link As New Work_Works_Link(mParent.Parent.Parent, mParent.Code, CodeWork)
            Remove(Work_Works_Link, True)
        End Using
    End Sub
    Friend Sub Remove(ByVal CodeWork As String, ByVal UpdateParent As Boolean)
        Using Work_Works_Link As New Work_Works_Link(mParent.Parent.Parent, mParent.Code, CodeWork)
            Remove(Work_Works_Link, UpdateParent)
        End Using
    End Sub
    Public Sub Remove(ByVal Link As Work_Works_Link)
        Remove(Link, True)
    End Sub
    ''' <summary>
    ''' Only Link.Code and Link.CodeWork are used, so any link object with matching keys removes the
    ''' stored row.
    ''' </summary>
    Friend Sub Remove(ByVal Link As Work_Works_Link, ByVal UpdateParent As Boolean)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LibrariesEmpty)
        If Link Is Nothing Then Throw New ExceptionTranslated(Translation.Message.VariableMandatory_ConstructeurParam, "Link")
        sData.Remove(New Library.KeyDefinition2(Link.Code, Link.CodeWork))
        If UpdateParent Then
            mParent.Price_Purchase = mParent.Price_Purchase
        End If
    End Sub

    ''' <summary>
    ''' Writes only the table and refreshes no price. The link setters update their own row and make
    ''' the work recompute themselves.
    ''' </summary>
    Friend Sub Update(ByVal CodeWork As String, ByRef Values As ObvaNex.Library.ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LibrariesEmpty)
        sData.Update(mParent.Code, CodeWork, Values)
    End Sub
    Friend Sub Update(ByVal CodeWork As String, ByVal NamOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LibrariesEmpty)
        sData.Update(mParent.Code, CodeWork, NamOfColumn, Value)
    End Sub
    ''' <summary>
    ''' The condition alone selects the rows, so this update is not limited to this work's code.
    ''' </summary>
    Friend Sub Updates(ByRef Condition As ObvaNex.Library.FiltersDefinition, ByRef Values As ObvaNex.Library.ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.LibrariesEmpty)
        CType(sData, Library.ITable).Updates(Condition, Values)
    End Sub

    Public ReadOnly Property Links(ByVal CodeWork As String) As Work_Works_Link
        Get
            ' Each call returns a new link over the returned row, or Nothing when the pair has no
            ' row. Disposing that link disposes the row object it wraps.
            Dim Rows As ObvaNex.Library.Row = sData.Rows(mParent.Code, CodeWork)
            If Rows Is Nothing Then Return Nothing

            Return New Work_Works_Link(Me, Rows)
        End Get
    End Property
    Public ReadOnly Property Links() As Work_Works_Link()
        Get

            ' When the table returns Nothing, this returns Nothing rather than an empty array.
            Dim Rows As ObvaNex.Library.Row() = sData.RowsAllForCode(mParent.Code)
            If Rows Is Nothing Then Return Nothing

            Dim ListLinks As Work_Works_Link() = New Work_Works_Link(Rows.Length - 1) {}
            For i As Integer = 0 To Rows.Length - 1
                ListLinks(i) = New Work_Works_Link(Me, Rows(i))
            Next
            Return ListLinks
        End Get
    End Property

    ''' <summary>
    ''' Returns the sub-work codes of this work. GetKeysAll returns every pair in the table, and
    ''' GetKeysFrom looks up by the second key part.
    ''' </summary>
    Public ReadOnly Property Keys() As String()
        Get
            Return sData.Keys(mParent.Code)
        End Get
    End Property
    Public Function GetKeysAll() As ObvaNex.Library.KeyDefinition2()
        Return sData.Keys
    End Function
    Public Function GetKeysFrom(ByVal CodeWork As String) As String()
        Return sData.Keys2(CodeWork)
    End Function
    ''' <summary>
    ''' Returns -1 when the work has no links. Array.IndexOf uses ordinal string equality, so the
    ''' match is case-sensitive.
    ''' </summary>
    Public Function IndexOf(CodeWork As String) As Integer
        Dim AllCode As String() = sData.Keys(mParent.Code)
        If TypeOf AllCode Is String() AndAlso Not AllCode Is Nothing AndAlso AllCode.Length > 0 Then
            Return Array.IndexOf(AllCode, CodeWork)
        Else
            Return -1
        End If
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return sData.RowsCountForCode(mParent.Code)
        End Get
    End Property

End Class
