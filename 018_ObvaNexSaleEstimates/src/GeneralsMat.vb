''' <summary>
''' Shared helpers for the sale-estimate component. The message-box overloads first report an error
''' to the owning object and then show it. The other helpers work on an array of hierarchical codes,
''' where a child is its parent code plus the delimiter plus a suffix. ChangeCode and DuplicateCode
''' validate the target, call ShiftCode to free it when it is taken, then rewrite or append the
''' subtree, recording old-to-new pairs in CopyDefinition results. RemoveCode gathers a subtree into
''' filters or a list without touching the array. The array is passed ByRef and edited in place, and
''' GetAllExludeFolder expects it sorted, as ChangeCode and DuplicateCode leave it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Module GeneralsMat
    ''' <summary>
    ''' Single translator shared by every overload below to turn message keys into text.
    ''' </summary>
    Friend Translator As New Library.Translation
    Friend mFileForUpgrade As String = ""

#Region "Gestione errori"
    ''' <summary>
    ''' Each overload hands the error to the owner's SendError before showing the modal box, so the
    ''' error is reported even while the dialog waits. The return value is the button the user
    ''' pressed, and this one shows the exception's own message untranslated.
    ''' </summary>
    Public Function SendMessageBox(ByRef IProp As frmIProperty, ByVal Buttons As MsgBoxStyle, _
                                ByVal Ex As Exception) As MsgBoxResult
        IProp.ParentClass.SendError(Ex)
        Return MsgBox(Ex.Message, Buttons)
    End Function
    ''' <summary>
    ''' Values are formatted into the translated text of Key, and the same string is both reported
    ''' to IProp's parent class and shown.
    ''' </summary>
    Public Function SendMessageBox(ByRef IProp As frmIProperty, ByVal Buttons As MsgBoxStyle, _
                              ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Object) As MsgBoxResult
        Dim ErrorMessage As String = Translator.Translate(Key, Values)

        IProp.ParentClass.SendError(ErrorMessage)
        Dim Result = MsgBox(ErrorMessage, Buttons)
        Return Result
    End Function
    ''' <summary>
    ''' Same as the Object overload, but the inserted values are message keys that Translate
    ''' resolves themselves.
    ''' </summary>
    Public Function SendMessageBox(ByRef IProp As frmIProperty, ByVal Buttons As MsgBoxStyle, _
                              ByVal Key As Library.Translation.Message, ByVal ParamArray Values As Library.Translation.Message()) As MsgBoxResult
        Dim ErrorMessage As String = Translator.Translate(Key, Values)

        IProp.ParentClass.SendError(ErrorMessage)
        Dim Result = MsgBox(ErrorMessage, Buttons)
        Return Result
    End Function
    ''' <summary>
    ''' Overloads taking SaleEstimates_Class report straight to that object rather than through a
    ''' form's ParentClass.
    ''' </summary>
    Public Function SendMessageBox(ByRef Sale As SaleEstimates_Class, ByVal Buttons As MsgBoxStyle, _
                              ByVal Ex As Exception) As MsgBoxResult

        Sale.SendError(Ex)
        Dim Result = MsgBox(Ex.Message, Buttons)
        Return Result
    End Function
    Public Function SendMessageBox(ByRef Sale As SaleEstimates_Class, ByVal Buttons As MsgBoxStyle, _
                              ByVal Key As Library.Translation.Message) As MsgBoxResult
        Dim ErrorMessage As String = Translator.Translate(Key)

        Sale.SendError(ErrorMessage)
        Dim Result = MsgBox(ErrorMessage, Buttons)
        Return Result
    End Function
    Public Function SendMessageBox(ByRef Sale As SaleEstimates_Class, ByVal Buttons As MsgBoxStyle, _
                           ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Object) As MsgBoxResult
        Dim ErrorMessage As String = Translator.Translate(Key, Values)

        Sale.SendError(ErrorMessage)
        Dim Result = MsgBox(ErrorMessage, Buttons)
        Return Result
    End Function
    Public Function SendMessageBox(ByRef Sale As SaleEstimates_Class, ByVal Buttons As MsgBoxStyle, _
                              ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Library.Translation.Message) As MsgBoxResult
        Dim ErrorMessage As String = Translator.Translate(Key, Values)

        Sale.SendError(ErrorMessage)
        Dim Result = MsgBox(ErrorMessage, Buttons)
        Return Result
    End Function

#End Region

    ''' <summary>
    ''' Renames Code and all its descendants to ToCode and ToCode plus each descendant's suffix,
    ''' editing mKeys in place and adding every old-to-new rename to Result in the order performed.
    ''' A key parked under the temporary prefix therefore appears twice in Result: once to the
    ''' prefix and once from it to its final code.
    ''' </summary>
    Friend Sub ChangeCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, ByVal Code As String, ByVal ToCode As String, ByRef Result As Library.CopyDefinition)
        Dim NewParentCode As String
        Dim CodePartial As String
        Dim FilterStartWith As String
        Dim I As Integer
        Dim TempCode As String

        ' ToCode is normalised first so the checks and comparisons below use the same form as the
        ' stored keys.
        ToCode = Library.Generals.MakeFormatCode(ToCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)

        ' Rejects renaming a code onto itself or into its own subtree (error 52300). For example,
        ' with delimiter "." moving "A" to "A.3" is refused.
        If ToCode.StartsWith(Code & CodeDelimitation) Or ToCode = Code Then
            Throw New Library.ExceptionTranslated(52300, Code, ToCode)
        End If

        'Procedo prima a rinominare tutti gli eventuali Code che potrebbero già esistere con il caratere 0xFFFA
        If System.Array.IndexOf(mKeys, ToCode) >= 0 Then
            ' Code's subtree is moved under this prefix before ShiftCode runs, so the shift does
            ' not carry along the keys being renamed, and the final loop then finds them by
            ' CodePartial.
            CodePartial = ChrW(&HFFFA) & ChrW(&HFFFA) & ChrW(&HFFFA) & ChrW(&HFFFA) & CodeDelimitation & Code
            For I = 0 To mKeys.Length - 1
                If mKeys(I) = Code Then
                    Result.Add(mKeys(I), CodePartial)
                    mKeys(I) = CodePartial
                Else
                    If mKeys(I).StartsWith(Code & CodeDelimitation) Then
                        ' Only the leading Code part is swapped, so "A.1.2" becomes the prefix
                        ' plus ".1.2".
                        Result.Add(mKeys(I), CodePartial & mKeys(I).Substring(Len(Code)))
                        mKeys(I) = CodePartial & mKeys(I).Substring(Len(Code))
                    End If
                End If
            Next
            ' Pushes the existing ToCode and its subtree onward so the target is free for the
            ' final loop.
            ShiftCode(mKeys, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, ToCode, Result, Code)
        Else
            CodePartial = Code
            ' When the target is free, its parent must already exist (error 52301), unless ToCode
            ' has no parent at all.
            NewParentCode = Library.Generals.GetParentCode(ToCode, CodeDelimitation)
            If Len(NewParentCode) > 0 AndAlso System.Array.IndexOf(mKeys, NewParentCode) < 0 Then
                Throw New Library.ExceptionTranslated(52301, NewParentCode, ToCode)
            End If
        End If

        FilterStartWith = CodePartial & CodeDelimitation
        TempCode = ""
        For I = 0 To mKeys.Length - 1
            If mKeys(I) = CodePartial Then
                Result.Add(mKeys(I), ToCode)
                mKeys(I) = ToCode
            ElseIf mKeys(I).StartsWith(FilterStartWith) Then
                ' Each descendant is rebased onto ToCode and re-formatted. If that code is already
                ' taken, GetNextCode is applied until a free one is found, so a child may land on
                ' a different suffix than it had.
                TempCode = Library.Generals.MakeFormatCode(ToCode & mKeys(I).Substring(Len(CodePartial)), CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                While Array.IndexOf(mKeys, TempCode) >= 0
                    TempCode = Library.Generals.GetNextCode(TempCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End While
                Result.Add(mKeys(I), TempCode)
                mKeys(I) = TempCode
            End If
        Next
        ' Sorting restores the order that GetAllExludeFolder relies on.
        System.Array.Sort(mKeys)
    End Sub
    ''' <summary>
    ''' Copies Code and its subtree to ToCode without removing the originals. ResultNew gets
    ''' source-to-copy pairs, and ResultUpdate gets the renames of existing keys moved aside by
    ''' ShiftCode.
    ''' </summary>
    Friend Sub DuplicateCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, ByVal Code As String, ByVal ToCode As String, ByRef ResultNew As Library.CopyDefinition, ByRef ResultUpdate As Library.CopyDefinition)
        Dim NewParentCode As String
        Dim FilterStartWith As String
        Dim I As Integer
        Dim TempCode As String

        ToCode = Library.Generals.MakeFormatCode(ToCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)

        If ToCode.StartsWith(Code & CodeDelimitation) Or ToCode = Code Then
            Throw New Library.ExceptionTranslated(52300, Code, ToCode)
        End If

        If System.Array.IndexOf(mKeys, ToCode) >= 0 Then
            ' No parking step is needed here, since the source keys keep their codes.
            ShiftCode(mKeys, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, ToCode, ResultUpdate, Code)
        Else
            NewParentCode = Library.Generals.GetParentCode(ToCode, CodeDelimitation)
            If Len(NewParentCode) > 0 AndAlso System.Array.IndexOf(mKeys, NewParentCode) < 0 Then
                Throw New Library.ExceptionTranslated(52301, NewParentCode, ToCode)
            End If
        End If

        FilterStartWith = Code & CodeDelimitation
        TempCode = ""
        ' The For end value is evaluated once, so copies appended by ReDim Preserve are not
        ' visited again. They are still seen by the IndexOf collision checks of later children.
        For I = 0 To mKeys.Length - 1
            If mKeys(I) = Code Then
                ResultNew.Add(mKeys(I), ToCode)
                ReDim Preserve mKeys(mKeys.Length)
                mKeys(mKeys.Length - 1) = ToCode
            ElseIf mKeys(I).StartsWith(FilterStartWith) Then
                TempCode = Library.Generals.MakeFormatCode(ToCode & mKeys(I).Substring(Len(Code)), CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                While Array.IndexOf(mKeys, TempCode) >= 0
                    TempCode = Library.Generals.GetNextCode(TempCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End While
                ResultNew.Add(mKeys(I), TempCode)
                ReDim Preserve mKeys(mKeys.Length)
                mKeys(mKeys.Length - 1) = TempCode
            End If
        Next
        System.Array.Sort(mKeys)
    End Sub

    ''' <summary>
    ''' Moves Code and its subtree to the code GetNextCode gives for Code, recording the renames in
    ''' Result. CodeRemember is updated by reference when the key it names is moved, letting a
    ''' caller follow that key. mKeys is not re-sorted here.
    ''' </summary>
    Friend Sub ShiftCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, ByVal Code As String, ByRef Result As Library.CopyDefinition, Optional ByRef CodeRemember As String = "")
        Dim I As Integer
        Dim NextCode As String
        Dim FilterStartWith As String
        Dim TempCode As String

        NextCode = Library.Generals.GetNextCode(Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
        ' If the next code is taken, that key is shifted first, recursively, so a run is moved
        ' from its far end backwards. For keys K1, K2, K3, where each is the next code of the one
        ' before and the code after K3 is free, K3 moves first, then K2 onto K3's old code, then
        ' K1, and every target is free when written.
        If System.Array.IndexOf(mKeys, NextCode) >= 0 Then
            ShiftCode(mKeys, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, NextCode, Result, CodeRemember)
        End If

        FilterStartWith = Code & CodeDelimitation
        TempCode = ""
        For I = 0 To mKeys.Length - 1
            If mKeys(I) = Code Then
                Result.Add(mKeys(I), NextCode)
                If CodeRemember = mKeys(I) Then CodeRemember = NextCode
                mKeys(I) = NextCode
            ElseIf mKeys(I).StartsWith(FilterStartWith) Then
                TempCode = Library.Generals.MakeFormatCode(NextCode & mKeys(I).Substring(Len(Code)), CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                While Array.IndexOf(mKeys, TempCode) >= 0
                    TempCode = Library.Generals.GetNextCode(TempCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End While
                Result.Add(mKeys(I), TempCode)
                If CodeRemember = mKeys(I) Then CodeRemember = TempCode
                mKeys(I) = TempCode
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects Code and every descendant as OR-joined equality filters on NameColumnOfCode. Only
    ''' the copy Temp shrinks, so mKeys itself is left as it was.
    ''' </summary>
    Private Sub RemoveCode(ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal CodeDelimitation As String, ByVal Code As String, ByRef Result As Library.FiltersDefinition)
        Dim I As Integer
        Dim Temp As New ArrayList(mKeys)
        Dim FilterStartWith As String

        I = 0
        FilterStartWith = Code & CodeDelimitation
        While I < Temp.Count
            If Temp(I) = Code Then
                Result.Add(Library.FilterCondition.Or, NameColumnOfCode, Library.FilterOperator.Equal, Temp(I))
                Temp.RemoveAt(I)
            Else
                If Temp(I).StartsWith(FilterStartWith) Then
                    Result.Add(Library.FilterCondition.Or, NameColumnOfCode, Library.FilterOperator.Equal, Temp(I))
                    Temp.RemoveAt(I)
                Else
                    I += 1
                End If
            End If
        End While

    End Sub
    ''' <summary>
    ''' Same walk as above, but the matched codes go into a plain list.
    ''' </summary>
    Private Sub RemoveCode(ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal CodeDelimitation As String, ByVal Code As String, ByRef Result As List(Of String))
        Dim I As Integer
        Dim Temp As New ArrayList(mKeys)
        Dim FilterStartWith As String

        I = 0
        FilterStartWith = Code & CodeDelimitation
        While I < Temp.Count
            If Temp(I) = Code Then
                Result.Add(Temp(I))
                Temp.RemoveAt(I)
            Else
                If Temp(I).StartsWith(FilterStartWith) Then
                    Result.Add(Temp(I))
                    Temp.RemoveAt(I)
                Else
                    I += 1
                End If
            End If
        End While
    End Sub
    ''' <summary>
    ''' When the table has an Editable column, only the row for Code itself is checked, and a
    ''' non-editable row raises 52302 before anything is collected. Descendants are not checked.
    ''' </summary>
    Friend Sub RemoveCode(ByRef sData As Library.ITable1, ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByRef Result As Library.FiltersDefinition)
        If CType(sData, Library.ITable).Columns.IndexOf("Editable") < 0 Then
            RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
        Else
            If Not sData.Rows(Code, "Editable") Then Throw New Library.ExceptionTranslated(52302, Code)

            RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
        End If
    End Sub
    ''' <summary>
    ''' List variant with the same Editable check on the row for Code.
    ''' </summary>
    Friend Sub RemoveCode(ByRef sData As Library.ITable1, ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByRef Result As List(Of String))
        If CType(sData, Library.ITable).Columns.IndexOf("Editable") < 0 Then
            RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
        Else
            If Not sData.Rows(Code, "Editable") Then Throw New Library.ExceptionTranslated(52302, Code)

            RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
        End If
    End Sub

    ''' <summary>
    ''' Validates a new code without adding it: the formatted code must not exist (52303), and its
    ''' parent, if any, must exist (52301). mKeys and Code are left unchanged, and Nothing for mKeys
    ''' is treated as an empty set.
    ''' </summary>
    Friend Sub AddCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, ByRef Code As String)
        Dim InsertCode As String
        Dim ParentCode As String
        Dim ListKeys As New ArrayList
        If Not mKeys Is Nothing Then ListKeys.AddRange(mKeys)

        InsertCode = Library.Generals.MakeFormatCode(Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)

        If ListKeys.IndexOf(InsertCode) >= 0 Then
            Throw New Library.ExceptionTranslated(52303, InsertCode)
        End If
        ParentCode = Library.Generals.GetParentCode(InsertCode, CodeDelimitation)

        If ParentCode.Length > 0 AndAlso ListKeys.IndexOf(ParentCode) < 0 Then
            Throw New Library.ExceptionTranslated(52301, ParentCode, Code)
        End If

    End Sub

    ''' <summary>
    ''' Returns the keys that have no child, in reverse order. mKeys must be sorted and non-empty,
    ''' since a child is detected only when it directly follows its parent, and the last key is
    ''' always kept.
    ''' </summary>
    Friend Function GetAllExludeFolder(ByRef mKeys() As String, ByVal CodeDelimitation As String) As List(Of String)
        Dim I As Integer
        Dim Result As New List(Of String)
        Dim Cod1 As String
        Dim Cod2 As String

        Result.Add(mKeys(mKeys.Length - 1))
        For I = mKeys.Length - 2 To 0 Step -1
            Cod2 = mKeys(I)
            Cod1 = mKeys(I + 1)

            ' For example, ["A","A.1","A.2","B"] yields B, A.2, A.1; "A" is dropped because "A.1"
            ' follows it and starts with "A.".
            If Cod1.Length > Cod2.Length AndAlso Cod1.StartsWith(Cod2 & CodeDelimitation) Then
            Else
                Result.Add(Cod2)
            End If
        Next

        Return Result
    End Function
    ''' <summary>
    ''' Top-level keys are those with no delimiter in them, returned in mKeys order.
    ''' </summary>
    Friend Function GetAllLotOnly(ByRef mKeys() As String, ByVal CodeDelimitation As String) As List(Of String)
        Dim I As Integer
        Dim Result As New List(Of String)

        For I = 0 To mKeys.Length - 1
            If Not mKeys(I).Contains(CodeDelimitation) Then
                Result.Add(mKeys(I))
            End If
        Next


        Return Result
    End Function

#Region "Gestione Dipendenza non contenibile direttamente in C#"
    ''' <summary>
    ''' The handle is only wrapped, not attached or created, so a native window can be passed as
    ''' the owner of Windows Forms dialogs.
    ''' </summary>
    Friend Function GetWindowFromHwnd(ByVal hwnd As Integer) As System.Windows.Forms.IWin32Window
        Dim Result As System.Windows.Forms.IWin32Window = Nothing
        Dim MyHwnd As New IntPtr(hwnd)

        Try
            Result = New HandleWindow(MyHwnd)

        Finally
            ' IntPtr is a value type, so clearing this local does not affect the handle already
            ' stored in HandleWindow.
            MyHwnd = IntPtr.Zero
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Holds the handle only; nothing here releases or destroys the window.
    ''' </summary>
    Private Class HandleWindow
        Implements System.Windows.Forms.IWin32Window
        Private ReadOnly mHandle As IntPtr
        Public Sub New(ByVal hwnd As IntPtr)
            mHandle = hwnd
        End Sub
        Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return mHandle
            End Get
        End Property
    End Class
#End Region
End Module
