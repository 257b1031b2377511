' Wraps a keyed table of VAT rates (sData) behind the IElements collection contract and exposes
' each row as a VATDefinition keyed by a numeric string code. Reads go straight to the table.
' Writes first check the table's ReadOnly flag, and Add and Remove then call RefreshControlView so
' registered ControlToView instances redraw; when none are registered, the table itself is
' refreshed instead. Removing a rate needs a replacement code, which is written into the
' Price_CodeVAT column of the parent's articles and works before the row is deleted. Two worker
' threads can exist: one validating the table through CheckTableBegin and one refreshing through
' RefreshAsynch. Dispose stops both, releases the selections and drops the table and parent
' references, so the object must not be used afterwards.
Imports ObvaNex.Library
Imports System.Threading

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class VATsDefinition
    Implements _VATsDefinition
    Implements ObvaNex.Library.IElements(Of ObvaNex.Materials.VATDefinition)

    '-----------------------------------------------
    'Variables por tecto-------------------------------------------
    Friend mParent As Materials_Class 'Padre del objeto
    ''' <summary>
    ''' Every property and method reads or writes through this table, and Dispose sets it to
    ''' Nothing, so no member may be called after Dispose.
    ''' </summary>
    Friend sData As ITable1 'Contiene los datos
    'Interno
    Friend mSelections As SelectionsDefinition
    '-------------------------------------------------------------------------------------
    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As ITable1)
        ' Both arguments are required; a missing one throws ExceptionTranslated 52308 with the
        ' argument name before any field is set.
        If Parent Is Nothing Then Throw New ExceptionTranslated(52308, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(52308, "Data")

        'Resto de elementos
        'Inicializamos
        mParent = Parent
        sData = Data
        ' The selection set is built over the same table, so its entries refer to codes in sData;
        ' Remove drops a deleted code from it.
        mSelections = New SelectionsDefinition(sData)
    End Sub
    '-------------------------------------------------------------------------------------
    Public Sub Dispose() Implements _VATsDefinition.Dispose, IElements(Of VATDefinition).Dispose
        'aborta el hilo para refrescar en la clase asincronamente
        If Not tResfreshAsynch Is Nothing Then
            ' A thread is aborted only while it is alive. Once it has ended the
            ' reference is simply dropped.
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If

        'Hilo de comprobación de la tabla
        If Not thCheck Is Nothing Then
            ' The check thread is stopped with the same steps as CheckTableEnd.
            If thCheck.ThreadState = ThreadState.Running Then thCheck.Abort()
            thCheck = Nothing
        End If

        ' Assigning Nothing to a Boolean gives False, so InCheckingTable reports that no check is
        ' in progress.
        mInCheckingTable = Nothing
        If Not mUpdateControlView Is Nothing Then
            ' Clearing the registered views means this object no longer holds references to them
            ' once it is disposed.
            mUpdateControlView.Clear()
            mUpdateControlView = Nothing
        End If


        'Resto de elementos
        If Not mSelections Is Nothing Then mSelections.Dispose()
        mSelections = Nothing

        'Variables por tecto
        sData = Nothing
        mParent = Nothing
        ' Tells the runtime not to run a finalizer for this instance, because cleanup has been
        ' done here.
        GC.SuppressFinalize(Me)
    End Sub

#Region " CheckTable "
    ''' <summary>
    ''' Holds the background thread that runs CheckTable; CheckTableBegin replaces it, and
    ''' CheckTableEnd and Dispose clear it.
    ''' </summary>
    Dim thCheck As Thread = Nothing
    ''' <summary>
    ''' True while a check is under way; the Nothing assigned here and elsewhere means False.
    ''' </summary>
    Dim mInCheckingTable As Boolean = Nothing
    Public ReadOnly Property InCheckingTable() As Boolean
        Get
            Return mInCheckingTable
        End Get
    End Property

    ''' <summary>
    ''' Starts CheckTable on a new thread and returns at once; any earlier check thread is ended
    ''' first, so only one is tracked.
    ''' </summary>
    Public Sub CheckTableBegin() Implements _VATsDefinition.CheckTableBegin
        If Not thCheck Is Nothing Then CheckTableEnd()

        ' Set before the thread starts, so InCheckingTable reads True immediately, even before
        ' CheckTable has begun running.
        mInCheckingTable = True
        thCheck = New Thread(AddressOf CheckTable)
        thCheck.Start()
    End Sub
    ''' <summary>
    ''' Stops the tracked check thread and resets the flag; it is harmless when no check was
    ''' started.
    ''' </summary>
    Public Sub CheckTableEnd() Implements _VATsDefinition.CheckTableEnd
        If Not thCheck Is Nothing Then
            If thCheck.ThreadState = ThreadState.Running Then thCheck.Abort()
            thCheck = Nothing
        End If

        mInCheckingTable = Nothing
    End Sub
    ''' <summary>
    ''' An empty table gets a default entry with key "0" and Rate 0.0; otherwise every key must be
    ''' numeric, because the Item and Remove overloads convert codes with CInt. The first
    ''' non-numeric key raises 52353 with that key. Any exception is shown to the parent as a
    ''' critical message box instead of propagating.
    ''' </summary>
    Public Sub CheckTable()
        Dim VATs As String()

        If Not sData Is Nothing Then
            mInCheckingTable = True
            Try
                ' Example: a fresh table with Count 0 ends up with one row "0" whose Rate is 0.0,
                ' and the key loop is skipped.
                If sData.Count = 0 _
                Then
                    'Añade tipo
                    Using Row As New Row
                        'Predefinimos los tipos de registros
                        Row.Add3("Rate", 0.0#)
                        'Añadimos el tipo
                        sData.Add("0", Row)
                    End Using
                    ' Exit Try jumps past the key checks to the lines after End Try, so the flag
                    ' is still reset.
                    Exit Try
                End If

                'Comprobaciones
                Dim i As Integer
                VATs = sData.Keys
                For i = 0 To VATs.Length - 1
                    ' IsNumeric accepts a key such as "21"; a key such as "A1" stops the loop and
                    ' goes to the Catch.
                    If Not IsNumeric(VATs(i)) Then Throw New ExceptionTranslated(52353, VATs(i))
                Next


            Catch e As Exception
                GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, e)
            End Try
        End If
        ' Reached whether the check passed, seeded a row or failed, because the Catch swallows the
        ' exception.
        mInCheckingTable = Nothing
        VATs = Nothing
    End Sub
#End Region

#Region "Propiedades"
    '-------------------------------------------------------------------------------------------------------------
#Region "Code Propertys"
    ''' <summary>
    ''' The code-format properties pass straight through to the table; GetCodeProperty combines
    ''' them.
    ''' </summary>
    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements _VATsDefinition.AutoResizeCodeFormat, ObvaNex.Library.IElements(Of VATDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property CodeDelimitation() As String Implements _VATsDefinition.CodeDelimitation, ObvaNex.Library.IElements(Of VATDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property CodeFormat() As String Implements _VATsDefinition.CodeFormat, ObvaNex.Library.IElements(Of VATDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Count() As Integer Implements _VATsDefinition.Count, IElements(Of VATDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetCodeProperty(ByVal Code As String) As Code Implements _VATsDefinition.GetCodeProperty, IElements(Of VATDefinition).GetCodeProperty
        ' Builds a Code from the current keys and the table's delimiter, format and auto-resize
        ' flag, so the result reflects the keys as they are at the time of the call.
        Return New Library.Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function
#End Region
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetKeys(ByVal Filters As Library.FiltersDefinition) As String() Implements _VATsDefinition.GetKeys, IElements(Of VATDefinition).GetKeys
        ' Filtering is done by the table; the result is the keys of the matching rows.
        Return sData.GetKeys(Filters)
    End Function
    '-------------------------------------------------------------------------------------------------------------
    Public Function IndexOf(ByVal Code As String) As Integer Implements _VATsDefinition.IndexOf, IElements(Of VATDefinition).IndexOf
        Dim Keys As String() = sData.Keys

        ' A missing or empty key list gives -1, the same answer as a code that is not found.
        ' Example: keys {"0","21"} and code "21" give 1.
        If Keys Is Nothing OrElse Keys.Length = 0 Then Return -1

        Return Array.IndexOf(Keys, Code)
    End Function
    '-------------------------------------------------------------------------------------------------------------
    Default Public ReadOnly Property Item(ByVal Code As Integer) As VATDefinition
        Get
            ' The row is looked up by the integer value as given; when no row comes back, the
            ' getter returns Nothing instead of throwing.
            Dim Row As Row = sData.Rows(Code)

            ' Each call wraps the row in a new VATDefinition, so two reads of the same code give
            ' distinct objects.
            If Row Is Nothing = True Then Return Nothing Else Return New VATDefinition(Me, Row)
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Default Public ReadOnly Property Item(ByVal Code As String) As VATDefinition Implements ObvaNex.Library.IElements(Of VATDefinition).Item
        Get
            ' A null or empty code is sent to the integer overload as -1 instead of being
            ' converted.
            If Code Is Nothing OrElse Code.Length = 0 Then Return Item(-1)

            ' CInt converts the key text, so "21" reads row 21; a non-numeric code throws
            ' InvalidCastException here.
            Return Item(CInt(Code))
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Keys() As String() Implements IElements(Of VATDefinition).Keys, _VATsDefinition.Keys
        Get
            Return sData.Keys
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements _VATsDefinition.GetStringValue, IElements(Of VATDefinition).GetStringValue
        ' Reads one column of the row keyed by Code and returns the stored value's ToString.
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements _VATsDefinition.GetDoubleValue, IElements(Of VATDefinition).GetDoubleValue
        ' The conversion of the stored value to Double is left to the library helper GetDouble;
        ' GetIntegerValue does the same with GetInteger.
        Return GetDouble(sData.Rows(Code, NameOfColumn))
    End Function
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements _VATsDefinition.GetIntegerValue, IElements(Of VATDefinition).GetIntegerValue
        Return GetInteger(sData.Rows(Code, NameOfColumn))
    End Function
    '-------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property ElementsParent() As Object Implements IElements(Of VATDefinition).Parent
        Get
            ' The parent is exposed twice: publicly as Materials_Class through Parent, and as
            ' Object through this private IElements implementation.
            Return mParent
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Parent() As Materials_Class
        Get
            Return mParent
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property [ReadOnly]() As Boolean Implements _VATsDefinition.ReadOnly, ObvaNex.Library.IElements(Of VATDefinition).[ReadOnly]
        Get
            ' Add, Remove and the Friend Update methods check this same flag before they write.
            Return sData.ReadOnly
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property Selections() As SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of VATDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetSelectionsCOM() As Object Implements _VATsDefinition.GetSelectionsCOM, IElements(Of VATDefinition).GetSelectionsCOM
        ' COM callers get the same selection object as Selections, typed as Object.
        Return mSelections
    End Function
    '-------------------------------------------------------------------------------------------------------------
#End Region

#Region "Load/Refresh"
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Refresh() Implements _VATsDefinition.Refresh, IElements(Of VATDefinition).Refresh
        ' Refreshes the table and then the registered views. Any exception from either step is
        ' caught and dropped, so a refresh started on another thread by RefreshAsynch does not
        ' surface errors.
        Try
            'REfresca el origen de datos
            sData.Refresh()
            'Refresca los controles enlazados
            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Dim tResfreshAsynch As Thread
    ''' <summary>
    ''' Runs Refresh on a new thread. A refresh still in progress is aborted first, so at most one
    ''' refresh thread is tracked. IsSynch or WaitSynch tells the caller when it has ended.
    ''' </summary>
    Public Sub RefreshAsynch() Implements _VATsDefinition.RefreshAsynch, IElements(Of VATDefinition).RefreshAsynch
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If

        'Creamos el hilo
        tResfreshAsynch = New Thread(AddressOf Refresh)

        'Lanzamos el hilo.
        tResfreshAsynch.Start()
    End Sub
    ''' <summary>
    ''' IsSynch does not block; WaitSynch is the blocking counterpart.
    ''' </summary>
    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of VATDefinition).IsSynch
        Get
            ' True when no refresh thread exists or it has ended.
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------
    Public Sub WaitSynch() Implements _VATsDefinition.WaitSynch, IElements(Of VATDefinition).WaitSynch
        ' Join blocks the caller until the refresh thread ends; with no live thread the call
        ' returns at once.
        If Not tResfreshAsynch Is Nothing AndAlso tResfreshAsynch.IsAlive Then
            tResfreshAsynch.Join()
        End If
    End Sub
    '-------------------------------------------------------------------------------------------------------------
#End Region

#Region "Public Functions"
    '-----------------------------------------------
    Public Function GetRate(ByVal Code As Integer) As Double
        ' Reads the Rate column for the code. Any failure, such as an unknown code, yields 0
        ' instead of an exception; for example, an unknown code 99 returns 0.
        Try
            Return sData.Rows(Code, "Rate")
        Catch ex As Exception
            Return 0
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Add(ByVal Code As String) Implements _VATsDefinition.Add, IElements(Of VATDefinition).Add
        ' The string code is converted with CInt and a new definition is built with no row data,
        ' then handed to the object overload, which does the checks.
        Add(New VATDefinition(mParent, CInt(Code), Nothing))
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Add(ByRef NewItem As VATDefinition) Implements ObvaNex.Library.IElements(Of VATDefinition).Add
        ' A read-only table raises 52346 before anything else is checked.
        If sData.ReadOnly Then Throw New ExceptionTranslated(52346)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(52308, "NewItem")

        'Comprobamos si ya existe
        Dim Keys As String() = sData.Keys
        ' The duplicate check compares the code as text with the existing keys; an existing code
        ' raises 52303 and nothing is added.
        If Not Keys Is Nothing AndAlso Array.IndexOf(Keys, CStr(NewItem.Code)) >= 0 Then Throw New ExceptionTranslated(52303, NewItem.Code)

        'Añadimos el elemento
        sData.Add(NewItem.Code, NewItem.GetRow)

        'Refrescamos los controles
        RefreshControlView()
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Remove(ByVal Code As String) Implements _VATsDefinition.Remove, IElements(Of VATDefinition).Remove

        ' Removal by code string, by array or by item passes 0 as the replacement code, so
        ' articles and works that use the removed rate move to code 0, which must exist in the
        ' table.
        Remove(CInt(Code), 0)
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Remove(ByRef Code As String())
        Dim i As Integer
        ' Codes are removed in array order; an exception on one stops the loop and leaves the
        ' earlier ones removed.
        For i = 0 To Code.Length - 1
            Remove(CInt(Code(i)), 0)
        Next
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Remove(ByRef ThisItem As VATDefinition) Implements ObvaNex.Library.IElements(Of VATDefinition).Remove
        ' A null item raises 52308; otherwise the item's code is removed with replacement 0.
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(52308, "ThisItem")

        Remove(ThisItem.Code, 0)
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Public Sub Remove(ByVal Code As Integer, ByVal UpdateToOlderVAT As Integer)
        ' Checks run in this order: read-only (52346), empty table (52350), only one row (52352),
        ' code not found (52347), replacement not found (52347). Articles and works are touched
        ' only after all of them pass.
        If sData.ReadOnly Then Throw New ExceptionTranslated(52346)

        'Comprobamos si existe
        Dim Keys As String() = sData.Keys
        'Comprobamos si es el único artículo
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(52350)
        ' At least one rate always remains: with keys {"0"}, removal fails even for code 0.
        If Keys.Length - 1 = 0 Then Throw New ExceptionTranslated(52352)

        'Buscamos
        If Array.IndexOf(Keys, CStr(Code)) < 0 Then Throw New ExceptionTranslated(52347, Code)
        ' The replacement code must also exist. Example: keys {"0","21"} and Remove(21, 0) pass
        ' both lookups.
        If Array.IndexOf(Keys, CStr(UpdateToOlderVAT)) < 0 Then Throw New ExceptionTranslated(52347, UpdateToOlderVAT)

        'Buscamos la posición
        Dim i As Integer
        Dim x As Integer = Array.IndexOf(Keys, CStr(Code))
        'Borramos de la matrtiz las claves la posición
        For i = x To Keys.Length - 1 - 1
            Keys(i) = Keys(i + 1)
        Next
        'Redimnsionamos 
        ReDim Preserve Keys(Keys.Length - 1 - 1)

        'Actualizamos a la versión nueva de los IVAs
        If Not mParent.Articles Is Nothing Then
            ' Articles whose Price_CodeVAT equals the removed code get the replacement code.
            ' Exceptions from this update are swallowed, so the deletion goes ahead even if the
            ' reassignment did not happen.
            Using Filtre As New FiltersDefinition(mParent.Articles.sData.Columns)
                'Añadimos el código del iva en las líneas de valores
                Filtre.Add(FilterCondition.And, "Price_CodeVAT", FilterOperator.Igual, Code)

                'Actualizamos los artículos al IVA que se indica
                Using Values As New ValuesDefinition(mParent.Articles.sData.Columns)
                    'Añadimos los valores
                    Values.Add("Price_CodeVAT", UpdateToOlderVAT)
                    'Actualizamos
                    Try
                        mParent.Articles.Updates(Filtre, Values)
                    Catch ex As Exception
                    End Try
                End Using
            End Using
        End If
        'Actualizamos a la versión nueva de los IVAs
        If Not mParent.Works Is Nothing Then
            ' Works are reassigned the same way, filtering on Price_CodeVAT and swallowing any
            ' exception from the update.
            Using Filtre As New FiltersDefinition(mParent.Works.sData.Columns)
                'Añadimos el código del iva en las líneas de valores
                Filtre.Add(FilterCondition.And, "Price_CodeVAT", FilterOperator.Igual, Code)

                'Actualizamos las obras al IVA que se indica
                Using Values As New ValuesDefinition(mParent.Works.sData.Columns)
                    'Añadimos los valores
                    Values.Add("Price_CodeVAT", UpdateToOlderVAT)
                    'Actualizamos
                    Try
                        mParent.Works.Updates(Filtre, Values)
                    Catch ex As Exception
                    End Try
                End Using
            End Using
        End If

        'Eliminamos el artículo del origen de datos
        sData.Remove(New String() {CStr(Code)})


        'Elimnamos el código de la selección
        mSelections.Remove(Code)

        'refrescamos los controles enlazados
        RefreshControlView()
    End Sub
    '-------------------------------------------------------------------------------------------------------------
#End Region

#Region "Public Update"
    '-------------------------------------------------------------------------------------------------------------
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        ' These Friend writers only check the read-only flag and pass on to the table; unlike Add
        ' and Remove, they do not call RefreshControlView.
        If sData.ReadOnly Then Throw New ExceptionTranslated(52346)

        sData.Update(Code, NameOfColumn, Value)
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(52346)

        sData.Update(Code, Value)
    End Sub
    '-------------------------------------------------------------------------------------------------------------
    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        ' Applies Values to every row matching the filter, the same pattern Remove uses on
        ' articles and works.
        If sData.ReadOnly Then Throw New ExceptionTranslated(52346)

        sData.Updates(Filtre, Values)
    End Sub
    Private Sub ChangeCode(Code As String, ToCode As String) Implements IElements(Of VATDefinition).ChangeCode
        Throw New System.Exception
    End Sub
    Private Sub DuplicateCode(Code As String, ToCode As String) Implements IElements(Of VATDefinition).DuplicateCode
        Throw New System.Exception
    End Sub
    Private Sub ShiftCode(Code As String) Implements IElements(Of VATDefinition).ShiftCode
        Throw New System.Exception
    End Sub

    '-------------------------------------------------------------------------------------------------------------
#End Region

#Region "Layout for ControlToView"
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetLayout() As ObvaNex.Library.TableViewStyle.ViewStyle Implements _VATsDefinition.GetLayout, IElements(Of VATDefinition).GetLayout
        ' When the table has no stored layout, a new ViewStyle is created below.
        Dim ViewStyle As ObvaNex.Library.TableViewStyle.ViewStyle = sData.Layout.Clone

        'Si no hay Layout, creamos uno y ponemos los dato mínimos y por defecto
        If ViewStyle Is Nothing Then
            ViewStyle = New ObvaNex.Library.TableViewStyle.ViewStyle
        End If
        ' Defaults are applied only when the layout defines no grid columns; a layout that already
        ' has columns is returned as it is.
        If ViewStyle.Data.Grid.Columns.Count = 0 Then
            ViewStyle.Data.Grid.BreakByLevel0 = False
            ViewStyle.Data.Grid.MainData = 6 '"Rate"
            ViewStyle.Data.Grid.SecondaryData = -1
        End If

        Return ViewStyle
    End Function
    '-------------------------------------------------------------------------------------------------------------
#End Region

#Region "Controles de visión.Implementation for WinControls.CollectorView(Of ) (La mejor forma)"
    '-------------------------------------------------------------------------------------------------------------
    Public Sub SetToControlView(ByRef CView As ObvaNex.Library.ControlToView)
        ' A null view is ignored. Otherwise the view is bound to the table, the parent plugin's
        ' rounding settings and the shared selections, with code and title hidden. It is
        ' registered so that later RefreshControlView calls refresh it.
        If CView Is Nothing Then Exit Sub

        'Inicializamos en enlace con los datos
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        CView.ShowCode = ControlToView.eCodeView.No
        CView.ShowTitle = False

        ' The IndexOf check keeps a view registered only once, even when it is set repeatedly.
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub
    Public Sub SetToControlView(ByRef CView As Object) Implements _VATsDefinition.SetToControlView, IElements(Of VATDefinition).SetToControlView
        ' Object overload for COM callers; CType throws InvalidCastException when the object is
        ' not a ControlToView.
        SetToControlView(CType(CView, ControlToView))
    End Sub

    ''' <summary>
    ''' A collector view is also given the parent's printer document, and only its tree view is
    ''' registered for refresh.
    ''' </summary>
    Public Sub SetToCollectorView(ByRef CView As ObvaNex.Library.CollectorView)
        If CView Is Nothing Then Exit Sub

        'Inicializamos en enlace con los datos
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        CView.ShowCode = ControlToView.eCodeView.No
        CView.ShowTitle = False

        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements _VATsDefinition.SetToCollectorView, IElements(Of VATDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub
    ''' <summary>
    ''' Views that RefreshControlView walks; the SetTo methods add to it, SetUpdateControlView
    ''' replaces it and Dispose clears it.
    ''' </summary>
    Protected mUpdateControlView As List(Of ObvaNex.Library.ControlToView) = New List(Of ObvaNex.Library.ControlToView)
    ''' <summary>
    ''' Refreshes every registered non-null view. Example: with two registered views, both refresh
    ''' and sData is left alone; with none, sData.Refresh is called instead, which the comment below
    ''' expects to update views bound to the table.
    ''' </summary>
    Friend Sub RefreshControlView()
        ' Nothing in a Boolean is False, so the flag stays False unless the loop finds at least
        ' one view.
        Dim updated As Boolean = Nothing

        'Actualiza todos los elementos actualizables registrados esta clase
        For Each Control As ObvaNex.Library.ControlToView In mUpdateControlView
            'Refresca el control
            If Not Control Is Nothing Then
                'Indicamos que hemos actualizado al menos un elemento
                updated = True
                'Refresca el control
                Control.Refresh()
            End If
        Next

        'Si no hemos actualizado ningún elemento y tenemos carga de datos, refrescamos el origen de datos
        'Si tenemos cargados los datos, eso hará que se actualicen todos 
        '   los registrados en el mismo origen de datos (todos los enlazados con mData no seran registrados en el mUpdateControlView )
        'Ganamos velocidad de refresco
        If updated = False AndAlso Not sData Is Nothing Then sData.Refresh()
    End Sub
    ''' <summary>
    ''' ToArray returns a new array, so changing it does not alter the registered list.
    ''' </summary>
    Friend Function GetUpdateControlView() As ObvaNex.Library.ControlToView() Implements IElements(Of VATDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces the registered set; a null or empty array leaves it empty. Each control is then
    ''' bound to the table and selections as in SetToControlView and refreshed at once.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls As ObvaNex.Library.ControlToView()) Implements ObvaNex.Library.IElements(Of VATDefinition).SetUpdateControlView
        mUpdateControlView.Clear()
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then mUpdateControlView.AddRange(Controls)

        'Prepara los controles si ya tienen cargado el originar de datos.
        For Each Control As ObvaNex.Library.ControlToView In mUpdateControlView
            Control.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            Control.Refresh()
        Next
    End Sub
    '-------------------------------------------------------------------------------------------------------------
#End Region

#Region "Columns"
    ''' <summary>
    ''' Builds a new column list from the table's columns and appends a decimal Rate column when the
    ''' table has none, so callers always see Rate. Example: columns {Code, Name} give {Code, Name,
    ''' Rate}.
    ''' </summary>
    Public Function GetColumns() As ObvaNex.Library.Columns Implements _VATsDefinition.GetColumns, IElements(Of VATDefinition).GetColumns
        Dim l As New ObvaNex.Library.Columns(sData.Columns.NameOfTable)
        Dim c As ObvaNex.Library.Column

        'Copy original columns from DataBase
        For i As Integer = 0 To sData.Columns.Count - 1
            l.Add(sData.Columns(i))
        Next

        'Añade el campo rate link
        If l.IndexOf("Rate") < 0 _
        Then
            c = New ObvaNex.Library.Column
            c.Name = "Rate"
            c.Type = ColumnTypeDefinition.Decimal
            l.Add(c)
        End If

        Return l
    End Function
#End Region
    '-------------------------------------------------------------------------------------------------------------
#Region " Shorts Functions Code "
    '---------------------------------------------------------------------------------------
    Private Function GetEndCode(ByVal Code As String) As String Implements IElements(Of VATDefinition).GetEndCode
        ' These code helpers delegate to Generals, using the table's delimiter or the table itself
        ' for formatting.
        Return Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function
    '-------------------------------------------------------------------------------
    Private Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of VATDefinition).GetFormatedCode
        Return Generals.MakeFormatCode(Code, sData)
    End Function
    '-------------------------------------------------------------------------------
    Private Function GetParentCode(ByVal Code As String) As String Implements IElements(Of VATDefinition).GetParentCode
        Return Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function
#End Region
    '-------------------------------------------------------------------------------------------------------------

End Class
