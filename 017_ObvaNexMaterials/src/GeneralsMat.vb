''' <summary>
''' Provides shared helpers for the materials code: message boxes that also report their text as an
''' error, and upkeep of hierarchical codes held in a string array, where a child code is its parent
''' code plus CodeDelimitation plus one more segment. ChangeCode and DuplicateCode check the target
''' code, call ShiftCode to free a target that is already taken, then rename or copy the code with
''' its subtree, record each old/new pair in a CopyDefinition and re-sort the array. RemoveCode
''' gathers a code and its subtree as filters or as a list. AddCode only checks a new code.
''' GetAllExludeFolder and GetAllLotOnly pick leaf codes and top-level codes. Formatting, parent
''' lookup and next-code steps come from Library.Generals.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Module GeneralsMat

    ''' <summary>
    ''' Shared by every SendMessageBox overload and by TableOfMaterial to turn message keys into
    ''' text.
    ''' </summary>
    Friend Translator As New Library.Translation
    Friend mFileForUpgrade As String = ""

    Public Enum wdWrapImage
        wdWrapSquare
        wdWrapTight
        wdWrapThrough
        wdWrapNone
        wdWrapTopBottom
        wdWrapBehind
        wdWrapFront
        wdWrapInline
    End Enum

#Region "SendMessageBox"
    ''' <summary>
    ''' Each overload sends the text to SendError before showing the modal box, so the error report
    ''' does not wait for the user. It returns the button the user pressed.
    ''' </summary>
    Public Function SendMessageBox(ByRef IProp As frmIProperty, ByVal Buttons As MsgBoxStyle, ByVal Ex As Exception) As MsgBoxResult
        IProp.ParentClass.SendError(Ex)
        Return MsgBox(Ex.Message, Buttons)
    End Function
    ''' <summary>
    ''' Values are inserted into the translated text of Key. The next overload takes message keys as
    ''' the values instead of plain objects.
    ''' </summary>
    Public Function SendMessageBox(ByRef IProp As frmIProperty, ByVal Buttons As MsgBoxStyle, ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Object) As MsgBoxResult
        Dim mess As String = Translator.Translate(Key, Values)
        IProp.ParentClass.SendError(mess)
        Return MsgBox(mess, Buttons)
    End Function
    Public Function SendMessageBox(ByRef IProp As frmIProperty, ByVal Buttons As MsgBoxStyle, ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Library.Translation.Message) As MsgBoxResult
        Dim mess As String = Translator.Translate(Key, Values)
        IProp.ParentClass.SendError(mess)
        Return MsgBox(mess, Buttons)
    End Function

    ''' <summary>
    ''' Follows the same pattern, but reports to a Materials_Class instead of the form's
    ''' ParentClass.
    ''' </summary>
    Public Function SendMessageBox(ByRef Materials As Materials_Class, ByVal Buttons As MsgBoxStyle, ByVal Ex As Exception) As MsgBoxResult
        Materials.SendError(Ex)
        Return MsgBox(Ex.Message, Buttons)
    End Function
    Public Function SendMessageBox(ByRef Materials As Materials_Class, ByVal Buttons As MsgBoxStyle, ByVal Key As Library.Translation.Message) As MsgBoxResult
        Dim mess As String = Translator.Translate(Key)
        Materials.SendError(mess)
        Return MsgBox(mess, Buttons)
    End Function
    Public Function SendMessageBox(ByRef Materials As Materials_Class, ByVal Buttons As MsgBoxStyle, ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Object) As MsgBoxResult
        Dim mess As String = Translator.Translate(Key, Values)
        Materials.SendError(mess)
        Return MsgBox(mess, Buttons)
    End Function
    Public Function SendMessageBox(ByRef Materials As Materials_Class, ByVal Buttons As MsgBoxStyle, ByVal Key As Library.Translation.Message, ByVal ParamArray Values() As Library.Translation.Message) As MsgBoxResult
        Dim mess As String = Translator.Translate(Key, Values)
        Materials.SendError(mess)
        Return MsgBox(mess, Buttons)
    End Function
#End Region

    ''' <summary>
    ''' Renames Code to ToCode and moves every key of its subtree with it. Each rename is written to
    ''' Result as an old/new pair. mKeys is changed in place and left sorted.
    ''' </summary>
    Friend Sub ChangeCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, _
                          ByVal Code As String, ByVal ToCode As String, ByRef Result As Library.CopyDefinition)
        Dim LstCodeForUpdate As String
        Dim LstFirstCodeOfUpdate As String
        Dim LstParentNewCode As String
        Dim Ctr As Integer
        Dim Ctr1 As Integer
        Dim LstNewCode1 As String
        Dim LstNuplo As String

        ' ToCode is formatted first, so the checks and the new keys below all use the formatted
        ' form.
        ToCode = Library.Generals.MakeFormatCode(ToCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)

        'nuova struttura non può essere contenuta nella precedente
        'non può essere uguale
        If ToCode.StartsWith(Code & CodeDelimitation) Or ToCode = Code Then
            ' With "." as the delimiter, moving "1.4" to "1.4" or to "1.4.2" is rejected, because
            ' a code cannot move into its own subtree.
            Throw New Library.ExceptionTranslated(52300, Code, ToCode)
        End If

        If Array.IndexOf(mKeys, ToCode) >= 0 Then
            'se la nuova struttura è gia presente
            'la sposto insieme alle sue dipendenze in modo da lasciare il posto di quella Nuova
            LstNuplo = ChrW(&HFFFA) & ChrW(&HFFFA) & ChrW(&HFFFA) & ChrW(&HFFFA) 'con 4 voglio provocare un errore nel caso non faccio in tempo a togliere i codici che gli sono puntati. (al più sono 3 i passaggi?)
            LstFirstCodeOfUpdate = LstNuplo & CodeDelimitation & Code
            For Ctr = 0 To mKeys.Length - 1
                If mKeys(Ctr) = Code Then
                    ' Parking is recorded too, so these keys get two entries in Result: old to
                    ' parked, then parked to final. The entries must be applied in order.
                    Result.Add(mKeys(Ctr), LstFirstCodeOfUpdate)
                    mKeys(Ctr) = LstFirstCodeOfUpdate
                ElseIf mKeys(Ctr).StartsWith(Code & CodeDelimitation) Then
                    ' Substring(Len(Code)) keeps the delimiter and the remaining segments. For
                    ' example, "1.4.2" becomes prefix & ".1.4" & ".2".
                    Result.Add(mKeys(Ctr), LstFirstCodeOfUpdate & mKeys(Ctr).Substring(Len(Code)))
                    mKeys(Ctr) = LstFirstCodeOfUpdate & mKeys(Ctr).Substring(Len(Code))
                End If
            Next

            ' Moves ToCode and its subtree to the next code, cascading through any taken
            ' successors, so ToCode is free for the loop below. Those moves also go into Result.
            ShiftCode(mKeys, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, ToCode, Result, Code)

        Else
            'seleziono le strutture che partono con la nuova
            LstFirstCodeOfUpdate = Code
            'controllo dell'esistenza della parent nella struttura Nuova
            LstParentNewCode = Library.Generals.GetParentCode(ToCode, CodeDelimitation)
            ' A top-level ToCode has an empty parent and is accepted. Otherwise its parent must
            ' already exist, and 52301 is raised before any key changes.
            If Len(LstParentNewCode) > 0 AndAlso Array.IndexOf(mKeys, LstParentNewCode) < 0 Then
                Throw New Library.ExceptionTranslated(52301, LstParentNewCode, ToCode)
            End If
        End If
        'definisco la stringa da controllare per estrapolare i dati subordinati della struttura
        '.Ex:"1.4"----> lstCodeForUpdate = "1.4."
        LstCodeForUpdate = LstFirstCodeOfUpdate & CodeDelimitation
        LstNewCode1 = ""
        ' Example: Code "1.4" with ToCode "2" turns "1.4" into "2" and "1.4.2" into the formatted
        ' form of "2.2". If that code is taken, GetNextCode is applied until a free code is found,
        ' so a descendant can end up with a different last segment. Array.IndexOf also sees
        ' renames already made in this loop.
        For Ctr1 = 0 To mKeys.Length - 1
            If mKeys(Ctr1) = LstFirstCodeOfUpdate Then
                Result.Add(mKeys(Ctr1), ToCode)
                mKeys(Ctr1) = ToCode
            ElseIf mKeys(Ctr1).StartsWith(LstCodeForUpdate) Then
                'Scrivo il nuovo nome struttura: lstcode = nuova prima struttura,+ pezzo tolto della vecchia seconda struttura
                LstNewCode1 = Library.Generals.MakeFormatCode(ToCode & mKeys(Ctr1).Substring(Len(LstFirstCodeOfUpdate)), CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                Do While Array.IndexOf(mKeys, LstNewCode1) >= 0
                    LstNewCode1 = Library.Generals.GetNextCode(LstNewCode1, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
                Result.Add(mKeys(Ctr1), LstNewCode1)
                mKeys(Ctr1) = LstNewCode1
            End If
        Next

        ' Re-sorting restores the order in which a parent comes before its children, which
        ' GetAllExludeFolder expects.
        Array.Sort(mKeys)
    End Sub
    ''' <summary>
    ''' Copies Code and its subtree under ToCode by appending new keys; the original keys stay.
    ''' Copies go into ResultNew, and shifts of a taken target go into ResultUpdate, so new rows can
    ''' be told apart from moved ones.
    ''' </summary>
    Friend Sub DuplicateCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, _
                             ByVal Code As String, ByVal ToCode As String, ByRef ResultNew As Library.CopyDefinition, ByRef ResultUpdate As Library.CopyDefinition)
        Dim LstCodeForUpdate As String
        Dim LstParentNewCode As String
        Dim Ctr As Integer
        Dim LstNewCode As String

        ToCode = Library.Generals.MakeFormatCode(ToCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)

        'nuova struttura non può essere contenuta nella precedente
        'non può essere uguale
        If ToCode.StartsWith(Code & CodeDelimitation) Or ToCode = Code Then
            Throw New Library.ExceptionTranslated(52300, Code, ToCode)
        End If

        ' Code is passed as CodeRemember so the source is tracked through the shift. If ToCode "2"
        ' and Code "3" are both taken, "3" moves to "4", Code becomes "4", and the copy loop below
        ' finds the source at its new place.
        If Array.IndexOf(mKeys, ToCode) >= 0 Then
            'se la nuova struttura è già presente la struttura sulla quale è stato invocato il metodo 
            'deve essere spostata insieme a quella già esistente della quale dovrà spostare tutte le sue dipendenze
            ShiftCode(mKeys, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, ToCode, ResultUpdate, Code)
        Else
            'controllo dell'esistenza della parent nella struttura Nuova
            LstParentNewCode = Library.Generals.GetParentCode(ToCode, CodeDelimitation)
            If Len(LstParentNewCode) > 0 AndAlso Array.IndexOf(mKeys, LstParentNewCode) < 0 Then
                Throw New Library.ExceptionTranslated(52301, LstParentNewCode, ToCode)
            End If
        End If
        'definisco la stringa da controllare per estrapolare i dati subordinati della struttura
        '.Ex:"1.4"----> lstCodeForUpdate = "1.4."
        LstCodeForUpdate = Code & CodeDelimitation
        LstNewCode = ""
        ' The For bound is fixed when the loop starts, so keys appended by ReDim Preserve are not
        ' scanned again. The Array.IndexOf collision check still sees them.
        For Ctr = 0 To mKeys.Length - 1
            If mKeys(Ctr) = Code Then
                ResultNew.Add(mKeys(Ctr), ToCode)
                ' The array grows by one for each copy. Because mKeys is ByRef, the caller
                ' receives the larger array.
                ReDim Preserve mKeys(mKeys.Length)
                mKeys(mKeys.Length - 1) = ToCode
            ElseIf mKeys(Ctr).StartsWith(LstCodeForUpdate) Then
                'Scrivo il nuovo nome struttura: lstcode = nuova prima struttura,+ pezzo tolto della vecchia seconda struttura
                LstNewCode = Library.Generals.MakeFormatCode(ToCode & mKeys(Ctr).Substring(Len(Code)), CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                Do While Array.IndexOf(mKeys, LstNewCode) >= 0
                    LstNewCode = Library.Generals.GetNextCode(LstNewCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
                ResultNew.Add(mKeys(Ctr), LstNewCode)
                ReDim Preserve mKeys(mKeys.Length)
                mKeys(mKeys.Length - 1) = LstNewCode
            End If
        Next
        Array.Sort(mKeys)
    End Sub
    ''' <summary>
    ''' Moves Code and its subtree to GetNextCode(Code). If that code is taken, the recursion moves
    ''' it forward first, so a run of consecutive codes shifts one step each, starting from the
    ''' last. With "2" and "3" taken and "4" free, "3" becomes "4" and then "2" becomes "3". No
    ''' sorting is done here; callers sort afterwards.
    ''' </summary>
    Friend Sub ShiftCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, _
                         ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, _
                         ByVal Code As String, ByRef Result As Library.CopyDefinition, Optional ByRef CodeRemember As String = Nothing)
        Dim LstCodeForUpdate As String
        Dim LstNewCode1 As String
        Dim lstNewCode As String
        Dim Ctr As Integer

        'struttura successivo
        lstNewCode = Library.Generals.GetNextCode(Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)

        'se p il progetto successivo che si vuole modificare é presente
        'lo cambio la prima stringa successiva
        If Array.IndexOf(mKeys, lstNewCode) >= 0 Then
            ' The recursion runs before the loop below, so lstNewCode is already free when Code is
            ' renamed to it and no duplicate key appears.
            ShiftCode(mKeys, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, lstNewCode, Result, CodeRemember)
        End If

        'definisco la stringa da controllare per estrapolare i dati subordinati della struttura
        '.Ex:"1.4"----> lstCodeForUpdate = "1.4."
        LstCodeForUpdate = Code & CodeDelimitation
        LstNewCode1 = ""
        For Ctr = 0 To mKeys.Length - 1
            If mKeys(Ctr) = Code Then
                Result.Add(mKeys(Ctr), lstNewCode)
                ' CodeRemember is passed ByRef through every level of recursion, so a code the
                ' caller tracks follows its key whether it is Code itself or a descendant.
                If CodeRemember = mKeys(Ctr) Then
                    CodeRemember = lstNewCode
                End If
                mKeys(Ctr) = lstNewCode
            ElseIf mKeys(Ctr).StartsWith(LstCodeForUpdate) Then
                'Scrivo il nuovo nome struttura: lstcode = nuova prima struttura,+ pezzo tolto della vecchia seconda struttura
                LstNewCode1 = Library.Generals.MakeFormatCode(lstNewCode & mKeys(Ctr).Substring(Len(Code)), CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                Do While Array.IndexOf(mKeys, LstNewCode1) >= 0
                    LstNewCode1 = Library.Generals.GetNextCode(LstNewCode1, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
                Result.Add(mKeys(Ctr), LstNewCode1)
                If CodeRemember = mKeys(Ctr) Then
                    CodeRemember = LstNewCode1
                End If
                mKeys(Ctr) = LstNewCode1
            End If
        Next
    End Sub

#Region "RemoveCode"
    ''' <summary>
    ''' Collects Code and every key under Code plus the delimiter as equality filters joined by OR
    ''' on NameColumnOfCode, so the combined filter matches the whole subtree. The removals act only
    ''' on the local list; the output is what is added to Result.
    ''' </summary>
    Private Sub RemoveCode(ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal CodeDelimitation As String, ByVal Code As String, ByRef Result As Library.FiltersDefinition)
        Dim mList As New ArrayList(mKeys)
        Dim i As Integer = 0
        ' The delimiter is appended so that Code "1.1" matches "1.1.3" but not "1.10".
        Dim Cod As String = Code & CodeDelimitation

        ' i advances only when nothing is removed, because RemoveAt shifts the later items left
        ' onto the current index.
        While i < mList.Count

            If mList(i) = Code Then
                Result.Add(Library.FilterCondition._OR, NameColumnOfCode, Library.FilterOperator.Equal, mList(i))
                mList.RemoveAt(i)
            Else
                If mList(i).StartsWith(Cod) Then
                    Result.Add(Library.FilterCondition._OR, NameColumnOfCode, Library.FilterOperator.Equal, mList(i))
                    mList.removeAt(i)
                Else
                    i += 1
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Same walk as the overload above, but it gathers the matching codes into a plain list.
    ''' </summary>
    Private Sub RemoveCode(ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal CodeDelimitation As String, ByVal Code As String, ByRef Result As List(Of String))
        Dim mList As New ArrayList(mKeys)
        Dim i As Integer = 0
        Dim Cod As String = Code & CodeDelimitation

        While i < mList.Count

            If mList(i) = Code Then
                Result.Add(mList(i))
                mList.RemoveAt(i)
            Else
                If mList(i).StartsWith(Cod) Then
                    Result.Add(mList(i))
                    mList.removeAt(i)
                Else
                    i += 1
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' When the table has an Editable column, Code's own row must be true, or 52302 is raised
    ''' before anything is collected. Only Code's row is checked; descendants are gathered without
    ''' their own check. Tables without the column have no such limit.
    ''' </summary>
    Friend Sub RemoveCode(ByRef sData As Library.ITable1, ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByRef Result As Library.FiltersDefinition)
        If sData.Columns.IndexOf("Editable") >= 0 Then
            If Not CBool(sData.Rows(Code, "Editable")) Then
                Throw New Library.ExceptionTranslated(52302, Code)
            Else
                RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
            End If
        Else
            RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
        End If
    End Sub
    ''' <summary>
    ''' Same guard as above, feeding the list overload.
    ''' </summary>
    Friend Sub RemoveCode(ByRef sData As Library.ITable1, ByRef mKeys() As String, ByVal NameColumnOfCode As String, ByVal Code As String, ByRef Result As List(Of String))
        If sData.Columns.IndexOf("Editable") >= 0 Then
            If Not CBool(sData.Rows(Code, "Editable")) Then
                Throw New Library.ExceptionTranslated(52302, Code)
            Else
                RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
            End If
        Else
            RemoveCode(mKeys, NameColumnOfCode, sData.CodeDelimitation, Code, Result)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Only checks a new code and adds nothing. The code is formatted, rejected with 52303 if it
    ''' already exists, and rejected with 52301 if it has a parent that is missing. A Nothing mKeys
    ''' counts as empty, so a first top-level code passes.
    ''' </summary>
    Friend Sub AddCode(ByRef mKeys() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, ByRef Code As String)
        Dim mList As New ArrayList
        Dim LstParentCode As String
        Dim LstFormattedCode As String

        If mKeys IsNot Nothing Then
            mList.AddRange(mKeys)
        End If
        LstFormattedCode = Library.Generals.MakeFormatCode(Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
        'controllo che il progetto da aggiungere non sia presente
        If mList.IndexOf(LstFormattedCode) >= 0 Then
            Throw New Library.ExceptionTranslated(52303, LstFormattedCode)
        End If
        LstParentCode = Library.Generals.GetParentCode(LstFormattedCode, CodeDelimitation)
        If LstParentCode.Length > 0 AndAlso mList.IndexOf(LstParentCode) < 0 Then
            Throw New Library.ExceptionTranslated(52301, LstParentCode, Code)
        End If
    End Sub

    ''' <summary>
    ''' Returns the codes that have no children, in reverse array order. This needs mKeys sorted so
    ''' that each parent comes right before its first child. For ["1","1.1","1.2","2"] it returns
    ''' ["2","1.2","1.1"], because "1" is dropped when "1.1" follows it.
    ''' </summary>
    Friend Function GetAllExludeFolder(ByRef mKeys() As String, ByVal CodeDelimitation As String) As List(Of String)
        Dim Code As String
        Dim ctr As Integer
        Dim ToInclude As Boolean

        GetAllExludeFolder = New List(Of String)
        ' The last key is always a leaf in sorted order. An empty array throws here.
        Code = mKeys(mKeys.Length - 1)
        GetAllExludeFolder.Add(Code)
        For ctr = mKeys.Length - 2 To 0 Step -1
            ToInclude = Not ((mKeys(ctr + 1).Length > mKeys(ctr).Length) AndAlso (mKeys(ctr + 1).StartsWith(mKeys(ctr) & CodeDelimitation)))
            If ToInclude Then GetAllExludeFolder.Add(mKeys(ctr))
        Next
    End Function

    ''' <summary>
    ''' Returns the top-level codes, those with no delimiter, in array order.
    ''' </summary>
    Friend Function GetAllLotOnly(ByRef mKeys() As String, ByVal CodeDelimitation As String) As List(Of String)
        Dim ctr As Integer

        GetAllLotOnly = New List(Of String)

        For ctr = 0 To mKeys.Length - 1
            If Not mKeys(ctr).Contains(CodeDelimitation) Then GetAllLotOnly.Add(mKeys(ctr))
        Next
    End Function

    ''' <summary>
    ''' Wraps a raw integer window handle as an IWin32Window so it can serve as the owner of
    ''' WinForms dialogs. Resetting temp in Finally does not affect the wrapper, which keeps its own
    ''' copy of the IntPtr value.
    ''' </summary>
    Friend Function GetWindowFromHwnd(ByVal hwnd As Integer) As IWin32Window
        GetWindowFromHwnd = Nothing
        Dim temp As New System.IntPtr(hwnd) ' creating a system pointer
        Try
            GetWindowFromHwnd = New HandleWindow(temp) ' wrap the handle, attach nothing
        Finally
            temp = System.IntPtr.Zero
        End Try

    End Function

    ''' <summary>
    ''' Only holds the handle value. It neither checks that the window exists nor releases the
    ''' handle.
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
End Module
