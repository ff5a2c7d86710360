' Stand-in for the RBControl framework, written from the program's calls: the tab page base
' classes, a small working master-detail (overview list, edit of the selected object, its positions).
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports RBControl.DBs

''' <summary>The active filters of a page: column = value pairs.</summary>
Public Class FilterManager
    Public Structure Filter
        Public Tag As String
        Public Value As String
    End Structure

    ''' <summary>Raised by SetFilter; refresh says whether the page reloads now.</summary>
    Public Event FiltersChanged(refresh As Boolean)

    Public Property forceFullTextSearch As Boolean
    Public ReadOnly Property ActiveFilters As New List(Of Filter)

    Public Sub SetFilter(filters As List(Of Filter), refresh As Boolean)
        ActiveFilters.Clear()
        ActiveFilters.AddRange(filters.Where(Function(f) Not String.IsNullOrEmpty(f.Tag) AndAlso Not String.IsNullOrEmpty(f.Value)))
        RaiseEvent FiltersChanged(refresh)
    End Sub

    ''' <summary>The filters as text, "column=value;column=value".</summary>
    Public Function getFilterStringFromFilters() As String
        Return String.Join(";", ActiveFilters.Select(Function(f) f.Tag & "=" & f.Value))
    End Function

    Public Shared Function getFiltersFromFilterString(filterParts As String()) As List(Of Filter)
        Return filterParts.Where(Function(p) p.Contains("=")).Select(Function(p) New Filter With {.Tag = p.Substring(0, p.IndexOf("=")), .Value = p.Substring(p.IndexOf("=") + 1)}).ToList
    End Function
End Class

Public Class L0BasicTabContent
    Inherits UserControl

    Public Delegate Sub InWrongThreadDelegate()

    ''' <summary>The key combinations: key, modifiers, button type (number shared by both enums), legend text.</summary>
    Private Shared ReadOnly keyCombos As New List(Of Tuple(Of Key, ModifierKeys, Integer, String, String)) From {
        Tuple.Create(Key.Escape, ModifierKeys.None, CInt(ButtonTypeWiwamed.ESC), "Esc", "Bearbeitung abbrechen"),
        Tuple.Create(Key.F5, ModifierKeys.None, CInt(ButtonTypeWiwamed.Refresh), "F5", "Aktualisieren"),
        Tuple.Create(Key.F, ModifierKeys.Control, CInt(ButtonTypeWiwamed.Search), "Strg+F", "Suchen"),
        Tuple.Create(Key.I, ModifierKeys.Control, CInt(ButtonTypeWiwamed.STRG_I), "Strg+I", "Neue Position"),
        Tuple.Create(Key.E, ModifierKeys.Control, CInt(ButtonTypeWiwamed.STRG_E), "Strg+E", "Bearbeiten"),
        Tuple.Create(Key.X, ModifierKeys.Control, CInt(ButtonTypeWiwamed.STRG_X), "Strg+X", "Position entfernen"),
        Tuple.Create(Key.P, ModifierKeys.Control, CInt(ButtonTypeDranolor.PRINT), "Strg+P", "Drucken"),
        Tuple.Create(Key.P, ModifierKeys.Control Or ModifierKeys.Shift, CInt(ButtonTypeDranolor.PRINTPREVIEW), "Strg+Umschalt+P", "Druckvorschau"),
        Tuple.Create(Key.E, ModifierKeys.Control Or ModifierKeys.Shift, CInt(ButtonTypeDranolor.EXPORT), "Strg+Umschalt+E", "Exportieren")}

    Public Shared ReadOnly Property keysAndTooltips As Dictionary(Of String, String)
        Get
            Return keyCombos.ToDictionary(Function(k) k.Item4, Function(k) k.Item5)
        End Get
    End Property

    Public Shared Function generateKeyComboInfoLegend() As UIElement
        Dim legend As New Grid With {.Margin = New Thickness(5)}
        legend.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        legend.ColumnDefinitions.Add(New ColumnDefinition)
        For Each entry In keysAndTooltips
            legend.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            Dim combo As New Label With {.Content = entry.Key, .FontWeight = FontWeights.Bold}
            Dim tooltip As New Label With {.Content = entry.Value}
            Grid.SetRow(combo, legend.RowDefinitions.Count - 1)
            Grid.SetRow(tooltip, legend.RowDefinitions.Count - 1)
            Grid.SetColumn(tooltip, 1)
            legend.Children.Add(combo)
            legend.Children.Add(tooltip)
        Next
        Return legend
    End Function

    ''' <summary>The button type of a pressed key combination; an unmapped key is 0 (UNKNOWN).</summary>
    Protected Function findKeyType(e As KeyEventArgs) As ButtonTypeWiwamed
        Dim pressed As Key = If(e.Key = Key.System, e.SystemKey, e.Key)
        Dim combo = keyCombos.FirstOrDefault(Function(k) k.Item1 = pressed AndAlso k.Item2 = Keyboard.Modifiers)
        Return CType(If(combo Is Nothing, 0, combo.Item3), ButtonTypeWiwamed)
    End Function

    Public Overridable ReadOnly Property L0RootNameSpace As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The main window.</summary>
    Public ReadOnly Property GlobalWindow As IfrmMain
        Get
            Return TryCast(Application.Current?.MainWindow, IfrmMain)
        End Get
    End Property

    ''' <summary>A basic page holds no data to reload; the pages with data override this.</summary>
    Protected Overridable Sub refreshContent()
    End Sub

    Protected Sub pressButton(button As Button)
        button.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent, button))
    End Sub

    ''' <summary>An element and everything below it in the logical tree.</summary>
    Protected Shared Function logicalDescendants(root As Object) As List(Of Object)
        Dim found As New List(Of Object)
        If root Is Nothing Then Return found
        found.Add(root)
        If TypeOf root Is DependencyObject Then
            For Each child In LogicalTreeHelper.GetChildren(CType(root, DependencyObject))
                found.AddRange(logicalDescendants(child))
            Next
        End If
        Return found
    End Function

    Public Sub openRelatedTabPageByTag(globalWindow As IfrmMain, tag As String, objectToSet As BaseClassData)
        If globalWindow IsNot Nothing Then globalWindow.CreateTabContent(tag, objectToSet)
    End Sub
End Class

Public Class L1OverViewTabContent
    Inherits L0BasicTabContent

    ''' <summary>The page that shows a table's objects.</summary>
    Private Shared ReadOnly pageOfTable As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Project", "Projects"}, {"WorkingTime", "workingTime"}, {"ProjectTemplate", "ProjectTemplate"}}

    Public Event editModeChangedNotShared(isEdit As Boolean)

    Private _baseObject As BaseClassData
    Private _overViewEditMode As Boolean

    Public ReadOnly Property filterMng As New FilterManager

    Public Overridable ReadOnly Property overViewType As Type
    Public Overridable ReadOnly Property RootNameSpace As String = Configs.QualaLiaConfig.RootNameSpace
    Public Overridable ReadOnly Property gridForOverviewEditMode As List(Of Grid) = New List(Of Grid)
    Public Overridable ReadOnly Property buttonOverviewEdit As Button
    Public Overridable ReadOnly Property buttonOverviewCancel As Button
    Public Overridable ReadOnly Property buttonOverviewSave As Button
    Public Overridable ReadOnly Property overViewEditModeFirstFocus As UIElement

    Public Property baseObject As BaseClassData
        Get
            Return _baseObject
        End Get
        Set(value As BaseClassData)
            _baseObject = value
            onBaseObjectChanged()
        End Set
    End Property

    Protected Overridable Sub onBaseObjectChanged()
        For Each grid In If(gridForOverviewEditMode, New List(Of Grid))
            grid.DataContext = baseObject
        Next
    End Sub

    Public ReadOnly Property overViewEditMode As Boolean
        Get
            Return _overViewEditMode
        End Get
    End Property

    Protected Overridable Sub setOverviewEditMode(isEdit As Boolean)
        _overViewEditMode = isEdit
        For Each grid In If(gridForOverviewEditMode, New List(Of Grid))
            grid.IsEnabled = isEdit
        Next
        raiseEditModeChanged(isEdit)
        If isEdit Then overViewEditModeFirstFocus?.Focus()
        adaptRibbonMenu()
    End Sub

    Protected Sub raiseEditModeChanged(isEdit As Boolean)
        RaiseEvent editModeChangedNotShared(isEdit)
    End Sub

    Protected Overrides Sub refreshContent()
        TabReloaded()
    End Sub

    Public Overridable Sub ActualizeFilter()
        TabReloaded()
    End Sub

    ''' <summary>Reloads the shown object from the database unless it is being edited.</summary>
    Public Overridable Sub TabReloaded()
        If baseObject IsNot Nothing AndAlso baseObject.ID.HasValue AndAlso Not baseObject.editMode Then
            baseObject = ObjectCreationManager.getObjectByID(baseObject.ID.Value, baseObject.GetType, RootNameSpace)
        End If
    End Sub

    Public Sub SetBaseObject(obj As BaseClassData, p2 As Boolean, p3 As Boolean)
        baseObject = obj
    End Sub

    Public Sub SetFilters(filters As List(Of FilterManager.Filter), refresh As Boolean)
        filterMng.SetFilter(filters, False)
        If refresh Then TabReloaded()
    End Sub

    ''' <summary>The framework's own buttons: Refresh reloads.</summary>
    Public Overridable Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        If TypeOf sender Is RibbonButtonWiWaMed AndAlso CType(sender, RibbonButtonWiWaMed).RibbonButtonType = ButtonTypeWiwamed.Refresh Then
            TabReloaded()
            e.Handled = True
        End If
    End Sub

    ''' <summary>Escape cancels an edit, F5 reloads.</summary>
    Public Overridable Sub GlobalKeyPress(sender As Object, e As KeyEventArgs)
        Select Case findKeyType(e)
            Case ButtonTypeWiwamed.ESC
                cancelEditing()
                e.Handled = True
            Case ButtonTypeWiwamed.Refresh
                TabReloaded()
                e.Handled = True
        End Select
    End Sub

    Protected Overridable Sub cancelEditing()
        If overViewEditMode AndAlso baseObject IsNot Nothing Then
            baseObject.CancelEdit(baseObject.editedByObject)
            setOverviewEditMode(False)
        End If
    End Sub

    ''' <summary>
    ''' Opens the clicked element's object in the page that shows its type; an object of a type no
    ''' page shows opens the object it belongs to. A text Tag is a page query ("TabPage=tag;...").
    ''' </summary>
    Protected Sub OpenRelatedTabPage(sender As Object, e As RoutedEventArgs)
        Dim element = TryCast(sender, FrameworkElement)
        If element Is Nothing OrElse GlobalWindow Is Nothing Then Return
        Dim query = TryCast(element.Tag, String)
        If Not String.IsNullOrEmpty(query) Then
            GlobalWindow.CreateTabContent(query)
            Return
        End If
        ' A bound Tag that is empty opens nothing; an unbound one falls back to the DataContext.
        Dim obj = TryCast(element.Tag, BaseClassData)
        If obj Is Nothing AndAlso Not System.Windows.Data.BindingOperations.IsDataBound(element, FrameworkElement.TagProperty) Then obj = TryCast(element.DataContext, BaseClassData)
        While obj IsNot Nothing AndAlso Not pageOfTable.ContainsKey(obj.tableName)
            obj = obj.owner
        End While
        If obj IsNot Nothing Then GlobalWindow.openTabPage(obj, pageOfTable(obj.tableName))
    End Sub

    ''' <summary>The ribbon buttons named "rbbtn" &amp; tag of the page's own window (the main one while it has none).</summary>
    Protected ReadOnly Property RibbonButtons(tag As String) As List(Of FrameworkElement)
        Get
            Return logicalDescendants(If(Window.GetWindow(Me), Application.Current?.MainWindow)).OfType(Of FrameworkElement).Where(Function(e) e.Name.StartsWith("rbbtn" & tag, StringComparison.OrdinalIgnoreCase)).ToList
        End Get
    End Property

    ''' <summary>The page's ribbon buttons are usable outside an edit.</summary>
    Protected Overridable Sub adaptRibbonMenu()
        If overViewType Is Nothing Then Return
        For Each button In RibbonButtons(ObjectCreationManager.tableOf(overViewType))
            button.IsEnabled = Not overViewEditMode
        Next
    End Sub
End Class

Public Class L3WiWamedTabContent
    Inherits L1OverViewTabContent

    Protected initialization As Boolean
    Protected _isDataInitialized As Boolean
    Private _gridInitialized As Boolean
    Private _overviewLoaded As Boolean
    Private _detailEditMode As Boolean
    Private positions As IList

    Public Property dgvOverview As New ObservableCollection(Of BaseClassData)

    Public Overridable ReadOnly Property positionType As Type
    Public Overridable ReadOnly Property panelLinks As Panel
    Public Overridable ReadOnly Property gridForDetailEditMode As List(Of Grid) = New List(Of Grid)
    Public Overridable ReadOnly Property gridForTabControl As Grid
    Public Overridable ReadOnly Property datagridOverview As RBCDataGrid
    Public Overridable ReadOnly Property datagridPositionsReadOnly As RBCDataGrid
    Public Overridable ReadOnly Property datagridPositionsEdit As RBCDataGrid
    Public Overridable ReadOnly Property datePickerFrom As DatePicker
    Public Overridable ReadOnly Property datePickerTo As DatePicker
    Public Overridable ReadOnly Property expanderOverview As Expander
    Public Overridable ReadOnly Property expanderPositions As FrameworkElement
    Public Overridable ReadOnly Property expanderFilter As Expander
    Public Overridable ReadOnly Property panelFilterElements As Panel
    Public Overridable ReadOnly Property textBoxSearchtext As TextBox
    Public Overridable ReadOnly Property buttonDetailNew As Button
    Public Overridable ReadOnly Property buttonDetailEdit As Button
    Public Overridable ReadOnly Property buttonDetailCancel As Button
    Public Overridable ReadOnly Property buttonDetailSave As Button
    Public Overridable ReadOnly Property buttonDetailCopy As Button
    Public Overridable ReadOnly Property buttonClearSearch As Button
    Public Overridable ReadOnly Property buttonImportPosition As Button
    Public Overridable ReadOnly Property buttonImportDocument As Button
    Public Overridable ReadOnly Property buttonExportDocument As Button
    Public Overridable ReadOnly Property tabControlDetails As TabControl
    Public Overridable ReadOnly Property detailEditModeFirstFocus As UIElement

    Public Sub New()
        AddHandler Loaded, Sub()
                               If Not _overviewLoaded Then TabReloaded()
                           End Sub
        AddHandler filterMng.FiltersChanged, AddressOf writeFilterBoxes
    End Sub

    Public ReadOnly Property detailEditMode As Boolean
        Get
            Return _detailEditMode
        End Get
    End Property

    Private ReadOnly Property selectedPosition As BaseClassData
        Get
            Return TryCast(datagridPositionsEdit?.SelectedItem, BaseClassData)
        End Get
    End Property

    ''' <summary>Wires the grids and buttons once.</summary>
    Protected Overridable Sub InitDataGrid()
        If _gridInitialized OrElse Not Dispatcher.CheckAccess() Then Return
        _gridInitialized = True
        If datagridOverview IsNot Nothing Then
            AddHandler datagridOverview.SelectionChanged, Sub()
                                                              If Not overViewEditMode Then baseObject = TryCast(datagridOverview.SelectedItem, BaseClassData)
                                                          End Sub
        End If
        If datagridPositionsEdit IsNot Nothing Then
            AddHandler datagridPositionsEdit.SelectionChanged, Sub()
                                                                   For Each grid In gridForDetailEditMode
                                                                       grid.DataContext = selectedPosition
                                                                   Next
                                                               End Sub
        End If
        wire(buttonOverviewEdit, AddressOf overviewEdit)
        wire(buttonOverviewSave, AddressOf overviewSave)
        wire(buttonOverviewCancel, AddressOf cancelOverviewEdit)
        wire(buttonDetailNew, AddressOf BtnDetailNew_Click)
        wire(buttonDetailEdit, AddressOf detailEdit)
        wire(buttonDetailSave, AddressOf detailSave)
        wire(buttonDetailCancel, AddressOf cancelDetailEdit)
        wire(buttonClearSearch, Sub()
                                    textBoxSearchtext.Text = ""
                                    ActualizeFilter()
                                End Sub)
        If textBoxSearchtext IsNot Nothing Then
            AddHandler textBoxSearchtext.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                                      If e.Key = Key.Enter Then ActualizeFilter()
                                                  End Sub
        End If
        setOverviewEditMode(False)
        setDetailEditMode(False)
    End Sub

    Private Shared Sub wire(button As Button, handler As RoutedEventHandler)
        If button IsNot Nothing Then AddHandler button.Click, handler
    End Sub

    ''' <summary>Shows the positions of the shown object.</summary>
    Protected Overridable Sub SelectPositionsToOverview()
        If datagridPositionsEdit Is Nothing Then Return
        positions = Nothing
        If baseObject IsNot Nothing AndAlso baseObject.ID.HasValue AndAlso positionType IsNot Nothing Then
            ' The object's own list of positions where it has one, so that both edit the same objects.
            Dim listProperty = baseObject.GetType.GetProperties().FirstOrDefault(Function(p) p.PropertyType Is GetType(List(Of )).MakeGenericType(positionType))
            If listProperty IsNot Nothing Then
                positions = CType(listProperty.GetValue(baseObject), IList)
            ElseIf DataBaseManager.columnsOf(ObjectCreationManager.tableOf(positionType)).Contains(baseObject.tableName & "ID") Then
                Dim loaded = ObjectCreationManager.loadList(positionType, "[" & baseObject.tableName & "ID] = $p0", baseObject.ID)
                loaded.ForEach(Sub(p) p.attach(baseObject.tableName, baseObject))
                positions = loaded
            End If
        End If
        datagridPositionsEdit.ItemsSource = If(positions, New List(Of BaseClassData))
        datagridPositionsEdit.Items.Refresh()
    End Sub

    Protected Overrides Sub onBaseObjectChanged()
        MyBase.onBaseObjectChanged()
        If tabControlDetails IsNot Nothing Then tabControlDetails.DataContext = baseObject
        SelectPositionsToOverview()
        adaptRibbonMenu()
    End Sub

#Region "Overview"
    ''' <summary>The filter boxes: TextBoxes of the filter panel named txtFilter&lt;Column&gt;.</summary>
    Private Function filterBoxes() As List(Of TextBox)
        Return logicalDescendants(panelFilterElements).OfType(Of TextBox).Where(Function(b) b.Name.StartsWith("txtFilter")).ToList
    End Function

    Private Sub writeFilterBoxes(refresh As Boolean)
        For Each box In filterBoxes()
            Dim column As String = box.Name.Substring("txtFilter".Length)
            box.Text = filterMng.ActiveFilters.Where(Function(f) f.Tag.Equals(column, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f.Value).FirstOrDefault()
        Next
        If refresh Then loadOverview()
    End Sub

    ''' <summary>Takes the filter boxes' values as the active filters and reloads; a link's filter that no box shows goes.</summary>
    Public Overrides Sub ActualizeFilter()
        filterMng.SetFilter(filterBoxes().Select(Function(b) New FilterManager.Filter With {.Tag = b.Name.Substring("txtFilter".Length), .Value = b.Text}).ToList, False)
        loadOverview()
    End Sub

    Public Overrides Sub TabReloaded()
        loadOverview()
    End Sub

    ''' <summary>Lists the overview objects that match the filters, the dates and the search text.</summary>
    Private Sub loadOverview()
        If overViewType Is Nothing OrElse datagridOverview Is Nothing OrElse overViewEditMode OrElse detailEditMode Then Return
        If Not _gridInitialized Then InitDataGrid()
        Dim table As String = ObjectCreationManager.tableOf(overViewType)
        Dim columns = DataBaseManager.columnsOf(table)
        Dim clauses As New List(Of String)
        Dim parameters As New List(Of Object)
        For Each f In filterMng.ActiveFilters.Where(Function(x) columns.Contains(x.Tag))
            clauses.Add("[" & f.Tag & "] = $p" & parameters.Count)
            parameters.Add(f.Value)
        Next
        Dim dateColumn = overViewType.GetProperties().FirstOrDefault(Function(p) (p.PropertyType Is GetType(Date) OrElse p.PropertyType Is GetType(Date?)) AndAlso columns.Contains(p.Name))
        ' Whole days, whether the column holds a date or a date and time.
        If dateColumn IsNot Nothing AndAlso datePickerFrom?.SelectedDate IsNot Nothing Then
            clauses.Add("date([" & dateColumn.Name & "]) >= date($p" & parameters.Count & ")")
            parameters.Add(datePickerFrom.SelectedDate.Value)
        End If
        If dateColumn IsNot Nothing AndAlso datePickerTo?.SelectedDate IsNot Nothing Then
            clauses.Add("date([" & dateColumn.Name & "]) <= date($p" & parameters.Count & ")")
            parameters.Add(datePickerTo.SelectedDate.Value)
        End If
        Dim searchText As String = textBoxSearchtext?.Text
        If Not String.IsNullOrEmpty(searchText) AndAlso (filterMng.forceFullTextSearch OrElse filterMng.ActiveFilters.Count = 0) Then
            Dim textColumns = DataBaseManager.textColumnsOf(table)
            If textColumns.Count > 0 Then
                clauses.Add("(" & String.Join(" OR ", textColumns.Select(Function(c) "[" & c & "] LIKE $p" & parameters.Count)) & ")")
                parameters.Add("%" & searchText & "%")
            End If
        End If
        Dim where As String = If(clauses.Count = 0, "1 = 1", String.Join(" AND ", clauses)) & " ORDER BY [" & table & "ID] DESC"
        Dim shown = baseObject
        dgvOverview = New ObservableCollection(Of BaseClassData)(ObjectCreationManager.loadList(overViewType, where, parameters.ToArray()))
        datagridOverview.ItemsSource = dgvOverview
        datagridOverview.SelectedIndex = Math.Max(0, dgvOverview.IndexOf(shown))
        If dgvOverview.Count = 0 Then baseObject = Nothing
        _overviewLoaded = True
    End Sub

    Private Sub overviewEdit()
        If baseObject Is Nothing Then Return
        baseObject.BeginEdit(baseObject)
        If baseObject.editMode Then
            setOverviewEditMode(True)
        Else
            LogManager.logInfo(baseObject.translatedDocumentName & " kann nicht bearbeitet werden.", True)
        End If
    End Sub

    Private Sub overviewSave()
        If baseObject IsNot Nothing AndAlso baseObject.Save().HasValue Then
            setOverviewEditMode(False)
            datagridOverview?.Items.Refresh()
            datagridPositionsEdit?.Items.Refresh()
        End If
    End Sub

    Private Sub cancelOverviewEdit()
        If baseObject IsNot Nothing Then baseObject.CancelEdit(baseObject.editedByObject)
        setOverviewEditMode(False)
        datagridOverview?.Items.Refresh()
        datagridPositionsEdit?.Items.Refresh()
    End Sub

    Protected Overrides Sub setOverviewEditMode(isEdit As Boolean)
        MyBase.setOverviewEditMode(isEdit)
        If datagridOverview IsNot Nothing Then datagridOverview.IsEnabled = Not isEdit
        If buttonOverviewEdit IsNot Nothing Then buttonOverviewEdit.IsEnabled = Not isEdit
        If buttonOverviewSave IsNot Nothing Then buttonOverviewSave.IsEnabled = isEdit
        If buttonOverviewCancel IsNot Nothing Then buttonOverviewCancel.IsEnabled = isEdit
    End Sub
#End Region

#Region "Positions"
    ''' <summary>Adds a new position to the shown (saved) object and edits it.</summary>
    Protected Overridable Sub BtnDetailNew_Click(sender As Object, e As RoutedEventArgs)
        If baseObject Is Nothing OrElse Not baseObject.ID.HasValue OrElse positionType Is Nothing OrElse detailEditMode Then Return
        If positions Is Nothing Then SelectPositionsToOverview()
        If positions Is Nothing Then Return
        Dim position = CType(Activator.CreateInstance(positionType), BaseClassData)
        position.attach(baseObject.tableName, baseObject)
        position.BeginEdit(position)
        positions.Add(position)
        datagridPositionsEdit.Items.Refresh()
        datagridPositionsEdit.SelectedItem = position
        setDetailEditMode(True)
    End Sub

    Private Sub detailEdit()
        Dim position = selectedPosition
        If position Is Nothing Then Return
        position.BeginEdit(position)
        If position.editMode Then setDetailEditMode(True)
    End Sub

    Private Sub detailSave()
        Dim position = selectedPosition
        If position IsNot Nothing AndAlso position.Save().HasValue Then
            setDetailEditMode(False)
            datagridPositionsEdit.Items.Refresh()
        End If
    End Sub

    Private Sub cancelDetailEdit()
        Dim position = selectedPosition
        If position IsNot Nothing Then
            position.CancelEdit(position.editedByObject)
            If Not position.ID.HasValue Then positions?.Remove(position)
        End If
        setDetailEditMode(False)
        datagridPositionsEdit?.Items.Refresh()
    End Sub

    Private Sub setDetailEditMode(isEdit As Boolean)
        _detailEditMode = isEdit
        For Each grid In If(gridForDetailEditMode, New List(Of Grid))
            grid.IsEnabled = isEdit
        Next
        If datagridPositionsEdit IsNot Nothing Then datagridPositionsEdit.IsEnabled = Not isEdit
        If buttonDetailNew IsNot Nothing Then buttonDetailNew.IsEnabled = Not isEdit
        If buttonDetailEdit IsNot Nothing Then buttonDetailEdit.IsEnabled = Not isEdit
        If buttonDetailSave IsNot Nothing Then buttonDetailSave.IsEnabled = isEdit
        If buttonDetailCancel IsNot Nothing Then buttonDetailCancel.IsEnabled = isEdit
        raiseEditModeChanged(isEdit OrElse overViewEditMode)
        If isEdit Then detailEditModeFirstFocus?.Focus()
    End Sub

    Protected Overrides Sub cancelEditing()
        If detailEditMode Then
            cancelDetailEdit()
        ElseIf overViewEditMode Then
            cancelOverviewEdit()
        End If
    End Sub
#End Region
End Class

''' <summary>The same page class under its other name.</summary>
Public Class L3DranoLorTabContent
    Inherits L3WiWamedTabContent
End Class
