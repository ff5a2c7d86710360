' Opens, places and tracks tab pages in the main window and in detached windows. Each TabItem's
' tag selects a registered TabInfo, and the nested TabManagement keeps a shared per-tag list of
' the TabItems created. After the constructor wires each WawiTabControl, DisplayInitialTabs
' creates one empty collapsed item per tag. CreateTabContent and openTabPage later attach that
' item to the focused control and fill it with content built by reflection. Moves, closes and
' drops pass through moveTabItemToWawiTabControl and showHideTabControls, which keep visibility,
' focus and the ribbon in step. Each change raises OpenTabsChanged, which saves the open tags.
Imports RBControl
Imports RBControl.ACLControl
Imports RBControl.ACLs
Imports RBControl.Configs
Imports RBControl.DBs
Imports RBControl.LogManager
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class BDETabManager

    ''' <summary>
    ''' Shown as the tab's content by initializeTabItemMAIN when no content object could be created
    ''' for a tag.
    ''' </summary>
    Private pageNotExistendText As String = "Diese Seite existiert noch nicht."

    Private _globalwindow As IfrmMain
    ''' <summary>
    ''' Backing field of TabControlInFocus; showHideTabControls resets it to the left control when
    ''' its wrapper has been dropped from _tabControls.
    ''' </summary>
    Private _tabControlInFocus As WawiTabControl
    Private _splitterVertical As GridSplitter

    ''' <summary>
    ''' Holds the very list object passed to the constructor, so wrappers added by
    ''' createDetachedTabControl and removed by showHideTabControls are also visible through the
    ''' caller's reference.
    ''' </summary>
    Private _tabControls As List(Of WawiTabControl)

    ''' <summary>
    ''' Set by initWawiTabControl from each wrapper's Location, so the last wrapper seen with Left
    ''' or Right wins. Both must be set or the constructor skips DisplayInitialTabs; moveTabItem,
    ''' drop handling and the focus fallback all rely on them.
    ''' </summary>
    Private tabctrlLeft As WawiTabControl = Nothing
    Private tabctrlRight As WawiTabControl = Nothing
    Private tabCtrlDetachedShared As TabControl = Nothing

    ''' <summary>
    ''' Running counter for names given to unnamed TabControls, e.g. 'TLeft1' then 'TLeft2'; the
    ''' names must differ because wrappers are looked up by TabControl.Name.
    ''' </summary>
    Private numberingTabControls As Integer = 0
    ''' <summary>
    ''' While False, handleOpenTabsChanged saves nothing; DisplayInitialTabs sets it only when
    ''' doNotInitializeTabs is False.
    ''' </summary>
    Private tabsInitialized As Boolean = False

    ''' <summary>
    ''' Static registry shared by every BDETabManager instance: TagToContent maps a tag to its
    ''' TabInfo and _tabCollection maps a tag to the TabItems created for it. Most lookups first
    ''' pass through IsValidTag and answer Nothing, an empty string, 0 or False for unknown tags
    ''' instead of throwing.
    ''' </summary>
    Protected Class TabManagement
        ''' <summary>
        ''' One list per tag, in creation order; the first entry is the empty item made by
        ''' DisplayInitialTabs, which FirstTabItem returns and CreateTabContent fills, and later
        ''' entries come from tags allowing several instances.
        ''' </summary>
        Private Shared _tabCollection As New Dictionary(Of String, List(Of TabItem))

        ''' <summary>
        ''' The Dictionary with the link between tag and TabInfo
        ''' also to be added here.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared TagToContent As Dictionary(Of String, TabInfo)
#Region "Management of TabPages"

        ''' <summary>
        ''' Runs once before TabManagement is first used. It registers the tags with their titles
        ''' and content types, hands the key list to DataBaseManager.tablesWithTabPages, then looks
        ''' up an application resource named 'DrawingIcon.Tag.' plus the tag for each entry without
        ''' an icon. Any exception in the icon step, for instance when Application.Current is
        ''' Nothing outside a running application, is swallowed and leaves the remaining icons
        ''' Nothing.
        ''' </summary>
        Shared Sub New()
            TagToContent = New Dictionary(Of String, TabInfo) From {
                        {ACLResource.TagResource.Info.ToString, New TabInfo() With {.Title = "Informationen", .TargetElement = GetType(UCTabInfo)}},
                        {ACLResource.TagResource.updateOverview.ToString, New TabInfo() With {.Title = "Update Verfügbar", .TargetElement = GetType(UCTabUpdate)}},
                        {ACLResource.TagResource.BDE.ToString, New TabInfo() With {.Title = "BDE", .TargetElement = GetType(UCTabBDE)}},
                        {ACLResource.TagResource.Projects.ToString, New TabInfo() With {.Title = "Projekte", .TargetElement = GetType(UCTabProject)}},
                        {ACLResource.TagResource.ProjectTemplate.ToString, New TabInfo() With {.Title = "Projektvorlagen", .TargetElement = GetType(UCTabProjectTemplate)}},
                        {ACLResource.TagResource.workingTime.ToString, New TabInfo() With {.Title = "Arbeitszeiten", .TargetElement = GetType(UCTabWorkingTime)}}
                    }

            DataBaseManager.tablesWithTabPages = TagToContent.Keys.ToList

            Try
                For Each current As String In TagToContent.Keys
                    If IsNothing(TagToContent(current).Icon) Then
                        Dim icon As ImageSource = CType(Application.Current.TryFindResource("DrawingIcon.Tag." & current), ImageSource)
                        If Not IsNothing(icon) Then
                            TagToContent(current).Icon = icon
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Registers a TabItem under its tag. Unknown tags are ignored, the list is created on
        ''' first use or when it was set to Nothing, and an item already listed is not added again,
        ''' so repeated calls for the same item are harmless.
        ''' </summary>
        Public Shared Sub addTabItemToCollection(ByVal Tag As String, ByVal tabItem As TabItem)
            If TabManagement.IsValidTag(Tag) Then
                If (Not _tabCollection.ContainsKey(Tag)) Then
                    _tabCollection.Add(Tag, New List(Of TabItem))
                End If
                If IsNothing(_tabCollection(Tag)) Then
                    _tabCollection(Tag) = New List(Of TabItem)
                End If
                If Not _tabCollection(Tag).Contains(tabItem) Then
                    _tabCollection(Tag).Add(tabItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Registered tags give their TabInfo root namespace, which itself falls back to the
        ''' default; the RbUpdate tag, which has no TabInfo, also maps to the default, and any other
        ''' tag yields an empty string.
        ''' </summary>
        Public Shared ReadOnly Property RootNameSpace(tag As String) As String
            Get
                If IsValidTag(tag) Then
                    Return TagToContent(tag).RootNameSpace
                ElseIf Object.Equals(tag, ACLResource.TagResource.RbUpdate.ToString) Then
                    Return ObjectCreationManager.defaultRootNameSpace
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Shared ReadOnly Property TabTitle(ByVal tag As String) As String
            Get
                If IsValidTag(tag) Then
                    Return TagToContent(tag).Title
                Else
                    Return ""
                End If
            End Get
        End Property

        Public Shared ReadOnly Property TabIcon(ByVal tag As String) As ImageSource
            Get
                If IsValidTag(tag) Then
                    Return TagToContent(tag).Icon
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Shared ReadOnly Property IsValidTag(ByVal tag As String) As Boolean
            Get
                ' Null and empty tags are rejected before the lookup because
                ' Dictionary.ContainsKey throws ArgumentNullException on a Nothing key.
                If String.IsNullOrEmpty(tag) Then
                    Return False
                Else
                    Return TagToContent.ContainsKey(tag)
                End If
            End Get
        End Property


        ''' <summary>
        ''' A list with all Tags whose content can be opened as a tab page by this TabManager
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Tags(Optional ByVal RNS As String = "") As List(Of String)
            Get
                ' Without a namespace the result is the tags that already own an entry in
                ' _tabCollection, i.e. those for which a TabItem was created, not simply all
                ' registered tags. With a namespace it filters TagToContent by
                ' TabInfo.RootNameSpace, so a tag registered without one matches the default root
                ' namespace.
                If String.IsNullOrEmpty(RNS) Then
                    Return _tabCollection.Keys.ToList
                Else
                    Dim found As New List(Of String)
                    For Each item As KeyValuePair(Of String, TabInfo) In TagToContent
                        If item.Value.RootNameSpace = RNS Then
                            If Not found.Contains(item.Key) Then
                                found.Add(item.Key)
                            End If
                        End If
                    Next
                    Return found
                End If
            End Get
        End Property

        ''' <summary>
        ''' True as soon as a list exists for a registered tag, even an empty one;
        ''' DisplayInitialTabs and createEmptyTabItem use it to avoid creating a second empty item
        ''' for the same tag.
        ''' </summary>
        Public Shared ReadOnly Property hasInstanceOf(ByVal tag As String) As Boolean
            Get
                If IsValidTag(tag) AndAlso (Not IsNothing(AllTabItems(tag))) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Shared ReadOnly Property canHasMultipleInstances(ByVal tag As String) As Boolean
            Get
                ' Unknown tags count as single-instance.
                If IsValidTag(tag) Then
                    Return TagToContent(tag).MultipleInstances
                Else
                    Return False
                End If
            End Get
        End Property
        Public Shared ReadOnly Property TabItemMinHeight(ByVal tag As String) As Integer
            Get
                ' Unknown tags give 0, as does a TabInfo whose MinHeight was never set, since
                ' Integer fields default to 0.
                If TabManagement.IsValidTag(tag) AndAlso (Not IsNothing(TagToContent(tag).MinHeight)) Then
                    Return TagToContent(tag).MinHeight
                Else
                    Return 0
                End If
            End Get
        End Property
        Public Shared ReadOnly Property TabItemMinWidth(ByVal tag As String) As Integer
            Get
                If TabManagement.IsValidTag(tag) AndAlso (Not IsNothing(TagToContent(tag).MinWidth)) Then
                    Return TagToContent(tag).MinWidth
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the Indicator wether the Tab associated with this tag
        ''' shall be opened in a new window by default.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property openInNewWindow(ByVal tag As String) As Boolean
            Get
                If TabManagement.IsValidTag(tag) Then
                    Return TagToContent(tag).OpenInNewWindow
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the first TabItem created for the tag, for single-instance tags the one shared
        ''' item. Unlike the lookups above it does not go through IsValidTag, so a Nothing tag
        ''' reaches ContainsKey, which throws ArgumentNullException.
        ''' </summary>
        Public Shared ReadOnly Property FirstTabItem(ByVal Tag As String) As TabItem
            Get
                If _tabCollection.ContainsKey(Tag) _
                    AndAlso Not IsNothing(_tabCollection(Tag)) _
                    AndAlso _tabCollection(Tag).Count > 0 Then
                    Return _tabCollection(Tag).FirstOrDefault
                Else
                    'non existend
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Finds the item of this tag that is selected in its TabControl and sits in the currently
        ''' active window, so with several windows open the one in use wins. IsActive is read only
        ''' for an item that is selected and has a window; Nothing when no item qualifies.
        ''' </summary>
        Public Shared ReadOnly Property SelectedTabItem(ByVal Tag As String) As TabItem
            Get
                If _tabCollection.ContainsKey(Tag) _
                    AndAlso Not IsNothing(_tabCollection(Tag)) _
                    AndAlso _tabCollection(Tag).Count > 0 Then
                    Return _tabCollection(Tag).Find(Function(x As TabItem) x.IsSelected And
                                                                        Not IsNothing(Window.GetWindow(x)) AndAlso
                                                                        Window.GetWindow(x).IsActive())
                Else
                    'non existend
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored list itself, so changes made through the result change the registry.
        ''' </summary>
        Public Shared ReadOnly Property AllTabItems(ByVal Tag As String) As List(Of TabItem)
            Get
                If _tabCollection.ContainsKey(Tag) _
                    AndAlso Not IsNothing(_tabCollection(Tag)) Then
                    Return _tabCollection(Tag)
                Else
                    'non existend
                    Return Nothing
                End If
            End Get
        End Property

#End Region
    End Class

    ''' <summary>
    ''' A List of objects to access all required information of a ribbonbutton
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TabInfo
        'Tag ist the Unique Identifier 
        Public Tag As String
        ''' <summary>
        ''' Filled from application resources by TabManagement's static constructor when not set at
        ''' registration; Nothing means the tab has no icon.
        ''' </summary>
        Public Icon As ImageSource
        Public Title As String
        ''' <summary>
        ''' Type whose public parameterless constructor doMagicallyCreateContent invokes to build
        ''' the tab's content.
        ''' </summary>
        Public TargetElement As Type

        'indicates if this tag can be opened in different tabs at the same time
        Public MultipleInstances As Boolean
        ''' <summary>
        ''' indicates the minimal Height of the Contents Parent Tabitem.
        ''' </summary>
        Public MinHeight As Integer
        ''' <summary>
        ''' indicates the minimal Width of the Contents Parent Tabitem.
        ''' </summary>
        Public MinWidth As Integer

        ''' <summary>
        ''' Backing field of RootNameSpace; an empty or Nothing value makes the getter return the
        ''' default root namespace.
        ''' </summary>
        Private _RootNameSpace As String
        ''' <summary>
        ''' Indicates the Location where the Content will be created.
        ''' This will depend on Configuration in future.
        ''' </summary>
        Public Parent As String

        ''' <summary>
        ''' Inndicating wether the content shall be opened in a new window 
        ''' by default.
        ''' </summary>
        ''' <remarks></remarks>
        Public OpenInNewWindow As Boolean
        Public Property RootNameSpace() As String
            Get
                If Not String.IsNullOrEmpty(_RootNameSpace) Then
                    Return _RootNameSpace
                Else
                    Return ObjectCreationManager.defaultRootNameSpace
                End If
            End Get
            Set(ByVal value As String)
                _RootNameSpace = value
            End Set
        End Property
    End Class

    Public Shared ReadOnly Property workspaceList() As List(Of Dictionary)
        Get
            ' Workspaces are the "QualaLia.Workspace" dictionary entries of the configured root
            ' namespace, sorted by value.
            Return Dictionary.fullDictionaryList(QualaLiaConfig.RootNameSpace, False).FindAll(Function(x As RBControl.Dictionary) x.dictionaryName = "QualaLia.Workspace").OrderBy(Function(x As Dictionary) x.value).ToList
        End Get
    End Property

    Public Shared ReadOnly Property isValidTag(ByVal Tag As String) As Boolean
        Get
            Return TabManagement.IsValidTag(Tag)
        End Get
    End Property

    ''' <summary>
    ''' Unknown tags fall back to the tag text itself, whereas TabManagement.TabTitle returns an
    ''' empty string for them.
    ''' </summary>
    Public Shared ReadOnly Property TabTitle(ByVal Tag As String) As String
        Get
            If TabManagement.IsValidTag(Tag) Then
                Return TabManagement.TabTitle(Tag)
            Else
                Return Tag
            End If
        End Get
    End Property

    Public Shared ReadOnly Property TabIcon(ByVal Tag As String) As ImageSource
        Get
            If TabManagement.IsValidTag(Tag) Then
                Return TabManagement.TabIcon(Tag)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Default property, so Me(tag) returns the tag's item that is selected in the active window;
    ''' delegateRibbonButtonEvents relies on it to reach the instance the user is working in.
    ''' </summary>
    Default Public ReadOnly Property TabItem(ByVal Tag As String) As TabItem
        Get
            Return TabManagement.SelectedTabItem(Tag)
        End Get
    End Property

    ''' <summary>
    ''' Wires each supplied WawiTabControl first, because initWawiTabControl is what fills
    ''' tabctrlLeft and tabctrlRight. Initial tabs are set up only when both a Left and a Right
    ''' control were supplied; otherwise an error is logged and no empty items are created.
    ''' </summary>
    Public Sub New(ByRef globalWindow As IfrmMain,
                   ByRef tabcontrols As List(Of WawiTabControl),
                   ByRef splitterVertical As GridSplitter,
                   Optional doNotInitializeTabs As Boolean = False)
        _tabControls = tabcontrols

        _splitterVertical = splitterVertical
        _globalwindow = globalWindow

        For Each tab As WawiTabControl In _tabControls
            initWawiTabControl(tab)
        Next
        If IsNothing(tabctrlLeft) OrElse IsNothing(tabctrlRight) Then
            logError(Nothing, "TabManager: A TabControl is missing.", True, False)
        Else
            'always call this no matter what, 
            'otherwise doubleclick window to maximize will open start tabs, that is not wanted.
            DisplayInitialTabs(doNotInitializeTabs)
        End If
    End Sub

    Private Sub initWawiTabControl(ByRef tbctrlwawi As WawiTabControl)
        Try
            ' Handlers are attached only once per wrapper, guarded by Initialized, because the
            ' same wrapper can pass through here more than once and duplicate handlers would run
            ' every action twice. The location mapping and AllowDrop below are applied on each
            ' call.
            If Not tbctrlwawi.Initialized Then
                'Drop
                AddHandler tbctrlwawi.RibbonWiwamed.Drop, AddressOf tabItem_Drop
                AddHandler tbctrlwawi.TabControl.Drop, AddressOf tabItem_Drop
                ' Only controls other than the right one forward ribbon button clicks and quick
                ' access clicks to this manager; the right control still gets drop, selection and
                ' drag handlers.
                If tbctrlwawi.Location <> TabLocation.Right Then

                    'Ribbon
                    AddHandler tbctrlwawi.RibbonWiwamed.RibbonButtonClickRequested, AddressOf delegateRibbonButtonEvents
                    AddHandler tbctrlwawi.RibbonWiwamed.QuickAccessMenuClickRequested, AddressOf handleQuickAccessMenuClick

                End If
                'preview Mouse move for dragdrop
                AddHandler tbctrlwawi.TabControl.SelectionChanged, AddressOf handleTabControlSelectionChanged
                AddHandler tbctrlwawi.TabControl.PreviewMouseMove, AddressOf tabItem_PreviewMouseMove
                AddHandler tbctrlwawi.TabControl.PreviewMouseLeftButtonDown, AddressOf TabItem_PreviewMouseLeftButtonDown

                'Naming
                If String.IsNullOrEmpty(tbctrlwawi.TabControl.Name) Then
                    numberingTabControls += 1
                    logError(Nothing, "Renamed TabControl, this should not happen anymore", True, False)
                    tbctrlwawi.TabControl.Name = "T" & tbctrlwawi.Location.ToString & numberingTabControls.ToString
                End If
                tbctrlwawi.Initialized = True
            End If
            'FIND TABCONTROL
            Select Case tbctrlwawi.Location
                Case TabLocation.Left
                    tabctrlLeft = tbctrlwawi
                Case TabLocation.Right
                    tabctrlRight = tbctrlwawi
                Case TabLocation.DetachedSingle, TabLocation.DetachedShared
                    If tbctrlwawi.Location = TabLocation.DetachedShared Then
                        tabCtrlDetachedShared = tbctrlwawi.TabControl
                    End If
            End Select
            tbctrlwawi.TabControl.AllowDrop = True

        Catch ex As Exception
            logError(ex, "Failed to init tabcontrol.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' When a ribbon button raises a click event, We want to have the tabitem that relates to the mainframe.
    ''' This was the only way to archieve that
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub delegateRibbonButtonEvents(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The button's Tag names the tab it belongs to. The item for that tag selected in the
        ' active window, if visible and filled, receives the event through a public
        ' HandleRibbonButtonEvent(sender, e) found by reflection, so content types need no shared
        ' interface. Content without that method ignores the click.
        Try
            If Not IsNothing(sender) Then
                ' sender is typed Object, so .tag is resolved late; a sender without a Tag member
                ' throws and ends in the catch below.
                If sender.tag <> "" Then
                    Dim tmp As TabItem = TabItem(CStr(sender.tag))
                    If Not IsNothing(tmp) _
                    AndAlso (tmp.Visibility = Visibility.Visible _
                    And Not IsNothing(tmp.Content)) Then
                        Dim method As System.Reflection.MethodInfo = tmp.Content.GetType.GetMethod("HandleRibbonButtonEvent")
                        If Not IsNothing(method) Then
                            method.Invoke(tmp.Content, New Object() {sender, e})
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Reflection wraps exceptions thrown by the invoked method in a
            ' TargetInvocationException, so the inner message is logged when there is one.
            logError(ex, "An error occured following a RibbonButton click. InnerException:" & If(ex.InnerException, ex).Message, True, False)
        End Try
    End Sub

    Public Shared ReadOnly Property Tags(Optional ByVal RNS As String = "") As List(Of String)
        Get
            Return TabManagement.Tags(RNS)
        End Get
    End Property

    ''' <summary>
    ''' display all registered tabs which shall be displayed only once.
    ''' </summary>
    ''' <param name="doNotInitializeTabs">just ribbonbuttons will be created, the tabs will be 
    ''' expected to be open already</param>
    ''' <remarks>Initial tab creation in code (e.g. creation of datagrid</remarks>
    Public Sub DisplayInitialTabs(Optional doNotInitializeTabs As Boolean = False)
        Try
            ' Every registered tag without an entry gets an empty, collapsed, unattached item;
            ' CreateTabContent and the welcome selection below depend on FirstTabItem finding it.
            ' This part runs even when doNotInitializeTabs is True.
            For Each tag As String In TabManagement.TagToContent.Keys
                If Not TabManagement.hasInstanceOf(tag) Then
                    createEmptyTabItem(tag)
                End If
            Next

            Dim ManuallySetLasttabs As Boolean = False
            ' With doNotInitializeTabs only the empty items are made: restoring, welcome selection
            ' and the ribbon update are skipped, and tabsInitialized stays False so later tab
            ' changes are not saved.
            If Not doNotInitializeTabs Then
                tabsInitialized = True
                'add the last ribbonButtons which were open in user('s) last session
                If WiwamedNGConfig.ShowLastTabs Then
                    Dim lastTabList As New List(Of String)

                    Dim lastTabsWithFiltersList As New Dictionary(Of String, String)
                    ' LastTabs holds comma-separated entries, each a tag optionally followed by
                    ' ':' and a filter string, as GetLastTabs writes it. Example:
                    ' 'BDE,Projects:a;b' gives lastTabList {BDE, Projects} and maps Projects to
                    ' 'a;b', which is later split at ';' into filters. Without any ':' the value
                    ' is only split at commas. A tag saved twice with filters makes Dictionary.Add
                    ' throw, which the outer catch answers by clearing LastTabs.
                    If WiwamedNGConfig.LastTabs.Contains(":") Then
                        Dim list As List(Of String) = WiwamedNGConfig.LastTabs.Split(CChar(",")).ToList
                        For Each tmp As String In list
                            Dim split As String() = tmp.Split(CChar(":"))
                            lastTabList.Add(split(0))
                            If split.Count > 1 Then
                                lastTabsWithFiltersList.Add(split(0), split(1))
                            End If
                        Next
                    Else
                        lastTabList = WiwamedNGConfig.LastTabs.Split(","c).ToList
                    End If


                    ' With the dashboard enabled the welcome tag is handled as if it had been open
                    ' in the last session.
                    If WiwamedNGConfig.ShowDashboard Then
                        If Not lastTabList.Contains(ACLResource.TagResource.Welcome.ToString) Then
                            lastTabList.Add(ACLResource.TagResource.Welcome.ToString)
                        End If
                    End If
                    ' Walks TabManagement.Tags, the tags that already own entries, in the
                    ' registry's key order, so tabs are restored in that order rather than the
                    ' saved one.
                    For Each tabtag As String In TabManagement.Tags
                        If lastTabList.Contains(tabtag) Then
                            Dim createdTabitem As TabItem = CreateTabContent(tabtag)

                            If Not IsNothing(createdTabitem) Then
                                'apply filters of last session
                                If WiwamedNGConfig.ShowLastTabFilters Then
                                    ' Saved filters are reapplied only to content derived from
                                    ' L1OverViewTabContent that has a filter manager, and only
                                    ' when the parsed list is not empty; ActualizeFilter then
                                    ' applies them.
                                    If lastTabsWithFiltersList.ContainsKey(tabtag) AndAlso
                                    Not IsNothing(createdTabitem.Content) AndAlso
                                    GetType(L1OverViewTabContent).IsAssignableFrom(createdTabitem.Content.GetType) Then
                                        Dim tabContent As L1OverViewTabContent = createdTabitem.Content
                                        Dim filters As List(Of FilterManager.Filter) = FilterManager.getFiltersFromFilterString(lastTabsWithFiltersList(tabtag).Split(";"c))
                                        If (Not IsNothing(tabContent.filterMng)) AndAlso filters.Count > 0 Then
                                            tabContent.filterMng.SetFilter(filters, False)
                                            tabContent.ActualizeFilter()
                                        End If
                                    End If
                                End If
                                ' Any successfully created tab counts, which decides below whether
                                ' the welcome tab is still brought forward.
                                ManuallySetLasttabs = True
                            End If

                        End If
                    Next
                End If
                ' The welcome tab is shown and selected on the left when the dashboard is on or
                ' nothing was restored, e.g. with an empty LastTabs; otherwise the selection stays
                ' as the restore left it.
                If (WiwamedNGConfig.ShowDashboard Or Not ManuallySetLasttabs) Then
                    Dim TabItem As TabItem = TabManagement.FirstTabItem(ACLResource.TagResource.Welcome.ToString)
                    If Not IsNothing(TabItem) Then
                        TabItem.Visibility = Visibility.Visible
                        tabctrlLeft.TabControl.SelectedItem = TabItem
                    End If
                End If

                ' The ribbon is adapted last, after the restores have changed the left control's
                ' selection.
                AdaptRibbonMenuToCurrentTab(tabctrlLeft)
            End If


        Catch ex As Exception
            logError(ex, "Die Tabs konnten nicht wiederhergestellt werden, da ein Fehler aufgetreten ist.", True, False)
            ' Clearing and saving LastTabs keeps a broken saved entry from failing again on every
            ' start; errors while saving are ignored.
            Try
                'Delete Configs lastTabs -> Prevent from getting errors every start..
                WiwamedNGConfig.LastTabs = ""
                ConfigManager.saveConfig(GetType(WiwamedNGConfig))
            Catch ex2 As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Persists the current tab list whenever tabs open, close or move, but only after
    ''' DisplayInitialTabs has set tabsInitialized. An empty result is not saved, and neither is a
    ''' list consisting only of the update overview tag, so an update check alone does not replace
    ''' the saved tabs.
    ''' </summary>
    Friend Sub handleOpenTabsChanged() Handles Me.OpenTabsChanged
        If tabsInitialized Then
            Dim newLastTabs As String = GetLastTabs()
            If (Not String.IsNullOrEmpty(newLastTabs)) Then
                If newLastTabs <> ACLResource.TagResource.updateOverview.ToString Then
                    WiwamedNGConfig.saveLastTabs(newLastTabs)
                End If
            End If
        End If
    End Sub

#Region "Close Tab"
    ''' <summary>
    ''' Builds the LastTabs string from the visible, registered items of all controls, in control
    ''' order and then item order. Settings tags are never saved. The four document tags are written
    ''' once each and without filters; other tags get ':' plus their filter string when filter
    ''' saving is on and the content has non-empty filters, e.g. 'Projects:xyz', otherwise the bare
    ''' tag. Errors are logged and yield an empty string, which handleOpenTabsChanged does not save.
    ''' </summary>
    Public Function GetLastTabs() As String
        Try
            Dim tmp As New List(Of String)
            For Each tabcontrol As WawiTabControl In _tabControls

                For Each item As TabItem In tabcontrol.TabControl.Items
                    If item.Visibility = Visibility.Visible AndAlso isValidTag(item.Tag) Then
                        If Not (item.Tag = ACLResource.TagResource.Settings_General.ToString _
                           OrElse item.Tag = ACLResource.TagResource.Settings_MSSQL.ToString _
                           OrElse item.Tag = ACLResource.TagResource.Settings.ToString _
                           OrElse item.Tag = ACLResource.TagResource.Settings_ACL.ToString) Then
                            If item.Tag = ACLResource.TagResource.salesTicket.ToString OrElse
                                item.Tag = ACLResource.TagResource.purchaseRecord.ToString OrElse
                                item.Tag = ACLResource.TagResource.employee.ToString OrElse
                                item.Tag = ACLResource.TagResource.invoice.ToString Then
                                If Not tmp.Contains(CStr(item.Tag)) Then
                                    tmp.Add(CStr(item.Tag))

                                End If
                            Else
                                If WiwamedNGConfig.ShowLastTabFilters Then
                                    If Not IsNothing(item.Content) AndAlso
                                        GetType(L1OverViewTabContent).IsAssignableFrom(item.Content.GetType) Then
                                        Dim tmpTabContent As L1OverViewTabContent = item.Content
                                        If Not IsNothing(tmpTabContent.filterMng) Then
                                            Dim tmpFilterString As String = tmpTabContent.filterMng.getFilterStringFromFilters
                                            If Not String.IsNullOrEmpty(tmpFilterString) Then
                                                tmp.Add(item.Tag & ":" & tmpFilterString)
                                                ' Continue For skips the bare-tag Add below, so a
                                                ' filtered tab is written exactly once, with its
                                                ' filters.
                                                Continue For
                                            End If
                                        End If
                                    End If
                                End If
                                tmp.Add(CStr(item.Tag))
                            End If
                        End If
                    End If
                Next

            Next
            Return String.Join(",", tmp)
        Catch ex As Exception
            logError(ex, "Failed to get lastTabs.", True, False)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Gets the visible tabs as string value from the given tabcontrol, seperated by a ","
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("Use other function without parameters instead")>
    Public Function GetLastTabs(ByRef GridLeftNavigation As Grid) As String
        ' Keeps a visible tab only if some Button inside an Expander of the given grid has an
        ' equal Tag; Expanders whose content is a Grid or a StackPanel are searched and other
        ' content is skipped. The typed For Each loops cast every child, so a grid child that is
        ' not an Expander, or a panel child that is not a Button, throws InvalidCastException.
        Dim tmp As New List(Of String)

        For Each tabcontrol As WawiTabControl In _tabControls

            For Each item As TabItem In tabcontrol.TabControl.Items
                If item.Visibility = Visibility.Visible Then
                    Dim canBeAdded As Boolean = False
                    For Each buttonContainer As Expander In GridLeftNavigation.Children

                        If buttonContainer.Content.GetType() Is GetType(Grid) Then
                            Dim tmpGridLN As Grid = CType(buttonContainer.Content, Grid)
                            For Each button As Button In tmpGridLN.Children
                                If button.Tag.Equals(item.Tag) Then
                                    canBeAdded = True
                                End If
                            Next
                        ElseIf buttonContainer.Content.GetType() Is GetType(StackPanel) Then
                            Dim tmpGridLN As StackPanel = CType(buttonContainer.Content, StackPanel)
                            For Each button As Button In tmpGridLN.Children
                                If button.Tag.Equals(item.Tag) Then
                                    canBeAdded = True
                                End If
                            Next
                        End If
                    Next
                    If canBeAdded Then
                        tmp.Add(CStr(item.Tag))

                    End If
                End If
            Next
        Next
        Return String.Join(",", tmp)
    End Function

    Public Sub CloseTab(ByRef tabItem As TabItem)
        ' Removes the item only when its header is a UCTabHeaderBDE whose closeThisTab is True and
        ' its parent is exactly a TabControl, so the header has the final say. An emptied control
        ' goes through showHideTabControls, which collapses it and drops it if detached. The
        ' item's registration in TabManagement is not touched here.
        If Not IsNothing(tabItem) AndAlso
            Not IsNothing(tabItem.Parent) AndAlso
            Not IsNothing(tabItem.Header) AndAlso
                tabItem.Header.GetType Is GetType(UCTabHeaderBDE) Then

            If CType(tabItem.Header, UCTabHeaderBDE).closeThisTab AndAlso
                Not IsNothing(tabItem.Parent) AndAlso
                tabItem.Parent.GetType Is GetType(TabControl) Then
                Dim parentTabctrl As TabControl = CType(tabItem.Parent, TabControl)
                parentTabctrl.Items.Remove(tabItem)
                If parentTabctrl.Items.Count = 0 Then
                    showHideTabControls()
                End If
                RaiseEvent OpenTabsChanged()
            End If
        End If
    End Sub

#End Region


#Region "performence heavy stuff"
    ''' <summary>
    ''' Adapts the ribbon menu so that it shows the appropriate ribbontabs.
    ''' </summary>
    ''' <param name="tabctrl"></param>
    ''' <remarks>Performance heavy</remarks>
    Private Sub AdaptRibbonMenuToCurrentTab(ByRef tabctrl As TabControl)
        ' Maps a plain TabControl to its wrapper by Name; a control without a registered wrapper
        ' gives Nothing, which the wrapper overload ignores.
        Dim tabctrlName As String = tabctrl.Name
        Dim wtbctrl As WawiTabControl = _tabControls.Find(Function(t As WawiTabControl) t.TabControl.Name = tabctrlName)

        AdaptRibbonMenuToCurrentTab(wtbctrl)
    End Sub
    ''' <summary>
    ''' Finds the wrapper whose TabControl is the item's parent, compared by reference; Nothing when
    ''' the item is unattached or its control is not registered.
    ''' </summary>
    Private Function getTabControlWawiFromTabItem(ByRef item As TabItem) As WawiTabControl
        If Not IsNothing(item.Parent) AndAlso
            TypeOf item.Parent Is TabControl Then
            Dim tabctrl As TabControl = CType(item.Parent, TabControl)
            Return _tabControls.Find(Function(t As WawiTabControl) t.TabControl.Equals(tabctrl))
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Recomputes one wrapper's ribbon from its selected tab: every ribbon tab is first collapsed,
    ''' then the ribbon tabs registered under the selected item's Tag are shown, enabled and
    ''' selected by TabGroup and by the content's edit modes. The modes come from optional public
    ''' overViewEditMode and detailEditMode properties read by reflection and default to False when
    ''' absent.
    ''' </summary>
    Private Sub AdaptRibbonMenuToCurrentTab(ByRef wawitabctrl As WawiTabControl)


        If Not IsNothing(wawitabctrl) AndAlso Not IsNothing(wawitabctrl.TabControl) Then
            Dim dictionaryRibbontabs As Dictionary(Of String, List(Of RibbonTabWiWaMed)) = wawitabctrl.RibbonWiwamed.RibbonTabs
            Dim objectTabctrl As TabControl = wawitabctrl.TabControl
            For Each TabList As List(Of RBControl.RibbonTabWiWaMed) In dictionaryRibbontabs.Values
                For Each element As RBControl.RibbonTabWiWaMed In TabList
                    element.Visibility = Visibility.Collapsed
                Next
            Next
            Dim tabTag As String = Nothing

            Dim tempOverViewEditMode As Boolean = False
            Dim tempDetailEditMode As Boolean = False
            Dim tabItemHasIndividualTabs As Boolean = False
            Try

                If Not IsNothing(objectTabctrl.SelectedItem) Then
                    Dim selectedTabItem As TabItem = CType(objectTabctrl.SelectedItem, TabItem)
                    If Not String.IsNullOrEmpty(selectedTabItem.Tag) Then
                        tabTag = selectedTabItem.Tag
                    End If
                    'overViewEditMode
                    If Not IsNothing(objectTabctrl.SelectedItem.Content) Then
                        Dim tmp As Type = objectTabctrl.SelectedItem.Content.GetType
                        Dim propOverview As System.Reflection.PropertyInfo = tmp.GetProperty("overViewEditMode")
                        If Not IsNothing(propOverview) Then
                            tempOverViewEditMode = propOverview.GetValue(objectTabctrl.SelectedItem.Content)
                        End If
                        Dim propDetail As System.Reflection.PropertyInfo = tmp.GetProperty("detailEditMode")
                        If Not IsNothing(propDetail) Then
                            tempDetailEditMode = propDetail.GetValue(objectTabctrl.SelectedItem.Content)
                        End If
                    End If
                End If
                If Not IsNothing(tabTag) AndAlso dictionaryRibbontabs.ContainsKey(tabTag) Then
                    Dim ribbontabList As List(Of RibbonTabWiWaMed) = dictionaryRibbontabs(tabTag)
                    'check if its a list or single object, changes visibility
                    For Each RibbonTab As RibbonTabWiWaMed In ribbontabList

                        ' In overview edit mode the normal groups stay collapsed from the reset
                        ' above and are disabled; the first one met while nothing was selected is
                        ' still marked selected, and the default ribbon tab is collapsed unless it
                        ' is that tab. Only addNewMode tabs become visible, enabled and selected.
                        If tempOverViewEditMode Then
                            'a mode
                            Select Case RibbonTab.TabGroup
                                Case RibbonTabWiWaMed.TabGroups.aMode _
                                    , RibbonTabWiWaMed.TabGroups.Common _
                                , RibbonTabWiWaMed.TabGroups.vMode _
                                , RibbonTabWiWaMed.TabGroups.addNewofListItemMode
                                    RibbonTab.IsEnabled = False
                                    If Not tabItemHasIndividualTabs Then
                                        RibbonTab.IsSelected = True
                                        tabItemHasIndividualTabs = True
                                        If Not RibbonTab.Tag = wawitabctrl.RibbonWiwamed.DefaultRibbonTab.Tag Then
                                            wawitabctrl.RibbonWiwamed.DefaultRibbonTab.Visibility = Visibility.Collapsed
                                        End If
                                    End If
                                Case RibbonTabWiWaMed.TabGroups.addNewMode
                                    RibbonTab.IsEnabled = True
                                    RibbonTab.Visibility = Visibility.Visible
                                    RibbonTab.IsSelected = True
                                    tabItemHasIndividualTabs = True
                                    ' With detail editing only the NoActions groups stay enabled;
                                    ' without it every group except NoActions is enabled. Example:
                                    ' a ribbon tab with a NoActions group and one other group
                                    ' gives enabled/disabled in detail edit mode and
                                    ' disabled/enabled otherwise.
                                    If tempDetailEditMode Then
                                        For Each tmpgroup As RibbonGroupWiWaMed In RibbonTab.Items
                                            'hide all groups but no active
                                            Select Case tmpgroup.RibbonGroupType
                                                Case RBControl.RibbonGroupWiWaMed.RibbonGroupTypes.NoActions
                                                    tmpgroup.IsEnabled = True
                                                Case Else

                                                    tmpgroup.IsEnabled = False
                                            End Select
                                        Next
                                    Else
                                        For Each tmpgroup As RibbonGroupWiWaMed In RibbonTab.Items
                                            'hide all groups but no active
                                            Select Case tmpgroup.RibbonGroupType
                                                Case RBControl.RibbonGroupWiWaMed.RibbonGroupTypes.NoActions
                                                    tmpgroup.IsEnabled = False
                                                Case Else

                                                    tmpgroup.IsEnabled = True
                                            End Select
                                        Next
                                    End If
                            End Select
                        Else
                            ' Outside edit mode aMode tabs are shown and selected, Common, vMode
                            ' and addNewofListItemMode tabs are shown and enabled, and addNewMode
                            ' tabs are hidden and disabled.
                            Select Case RibbonTab.TabGroup
                                Case RibbonTabWiWaMed.TabGroups.aMode
                                    RibbonTab.IsEnabled = True
                                    RibbonTab.Visibility = Visibility.Visible
                                    RibbonTab.IsSelected = True
                                    tabItemHasIndividualTabs = True
                                Case RibbonTabWiWaMed.TabGroups.Common _
                                    , RibbonTabWiWaMed.TabGroups.vMode _
                                    , RibbonTabWiWaMed.TabGroups.addNewofListItemMode
                                    RibbonTab.Visibility = Visibility.Visible
                                    RibbonTab.IsEnabled = True
                                Case RibbonTabWiWaMed.TabGroups.addNewMode 'add new
                                    RibbonTab.Visibility = Visibility.Collapsed
                                    RibbonTab.IsEnabled = False
                            End Select
                        End If
                    Next
                    ' A tag with its own ribbon tabs turns tablet mode off. A tag without them
                    ' turns it on when the main window is narrower than 1200 units, e.g. Width
                    ' 1100 gives True and 1280 gives False; an unset Width is NaN, which compares
                    ' False. Both casts require the main window to be a frmBDEMain.
                    CType(_globalwindow, frmBDEMain).toggleTabletMode(False)
                Else
                    CType(_globalwindow, frmBDEMain).toggleTabletMode(CType(_globalwindow, FrameworkElement).Width < 1200)
                End If
            Catch ex As Exception
                logError(ex, "Error setting Ribbontabs: ", True, False)
            End Try

        End If

    End Sub
#End Region

#Region "Creating / Opening tab"

    ''' <summary>
    ''' To open a tabpage for given database content
    ''' </summary>
    ''' <param name="baseClassObj">Database object, required to have tablename and ID.
    ''' If ID is not given or set to nothing, A new tabpage should be opened in database edit mode.</param>
    ''' <remarks>Will be called from Contentviewers double click event or over quickAccess ribbon menu option</remarks>
    Public Function openTabPage(ByVal baseClassObj As BaseClassData, Optional ByVal tabTag As String = Nothing) As TabItem

        ' Without an explicit tag the object's table name is used, so it only works for tables
        ' whose names equal registered tags.
        If String.IsNullOrEmpty(tabTag) Then
            tabTag = baseClassObj.tableName
        End If

        Dim cval As Integer? = baseClassObj.ID
        Dim item As TabItem = Nothing

        ' Unknown tags and missing view rights both return Nothing before anything is created; for
        ' the denial message a registered tag without a title falls back to the translated table
        ' name.
        If Not TabManagement.IsValidTag(tabTag) Then
            logError(Nothing, "A Tabpage named '" & tabTag & "' does not exist.", True, False)
            Return Nothing
        ElseIf Not ACLController.IsGranted(ACLOperation.ACLOperationType.View, tabTag, TabManagement.RootNameSpace(tabTag)) Then
            Dim displayTitle As String = TabManagement.TabTitle(tabTag)
            If String.IsNullOrEmpty(displayTitle) Then
                displayTitle = DataBaseManager.translateTableName(tabTag, TabManagement.RootNameSpace(tabTag))
            End If
            logAccessDenied(Nothing, "Zugriff auf " & displayTitle & " verweigert.", True)
            Return Nothing

        Else
            Try

                ' Tags allowing several instances first look for an open item showing the same
                ' record: the ID also goes into a '<tag>ID' filter, and an item whose
                ' L1OverViewTabContent base object has an equal ID is reinitialized and returned.
                ' With ID Nothing the nullable comparison is never True, so no existing item
                ' matches.
                If TabManagement.canHasMultipleInstances(tabTag) Then
                    'first check if ID is already in the list of opened instances. If not, create new tabpage
                    Dim filist As New List(Of RBControl.FilterManager.Filter)

                    If Not IsNothing(cval) Then
                        Dim tmpfil As RBControl.FilterManager.Filter
                        tmpfil.Tag = tabTag & "ID"
                        tmpfil.Value = CStr(cval)
                        filist.Add(tmpfil)
                    End If

                    Dim currenttabItems As List(Of TabItem) = TabManagement.AllTabItems(tabTag)
                    For Each tmpitem As TabItem In currenttabItems
                        Dim tmpcontent As L1OverViewTabContent = TryCast(tmpitem.Content, L1OverViewTabContent)
                        If Not IsNothing(tmpcontent) AndAlso
                            Not IsNothing(tmpcontent.baseObject) Then
                            If tmpcontent.baseObject.ID = cval Then
                                item = initializeTabItemMAIN(tmpitem, filist, baseClassObj)
                                Return item
                            End If
                        End If
                    Next

                    'TabItem exists but has no Content
                    Dim firstTabItem As TabItem = TabManagement.FirstTabItem(tabTag)
                    ' If the first registered item still has no content, a new empty item is made
                    ' for this record and initialized instead; createEmptyTabItem creates a fresh
                    ' item here because the tag allows several instances.
                    If Not IsNothing(firstTabItem) AndAlso
                        IsNothing(firstTabItem.Content) Then
                        firstTabItem = createEmptyTabItem(tabTag)
                        item = initializeTabItemMAIN(firstTabItem, filist, baseClassObj)
                        Return item
                    End If
                End If
                ' All other cases go through CreateTabContent with a query string. For tag
                ' Projects, table Projects and ID 42 it reads 'TabPage=Projects;ProjectsID=42',
                ' which parses back into tag Projects and filter ProjectsID=42. With ID Nothing
                ' the part becomes 'ProjectsID=', which the parser drops because it ends with '='.
                ' CreateTabContent fills the tag's first item.
                item = CreateTabContent("TabPage=" & tabTag & ";" & baseClassObj.tableName & "ID=" & baseClassObj.ID, baseClassObj)
                Return item


            Catch ex As Exception
                logError(Nothing, "Creating Tabpage for tag " & tabTag & " failed.", True, False)
            Finally
                ' Finally also runs after the Return statements above, so an item of a tag
                ' registered with OpenInNewWindow is moved into its own window on every path that
                ' produced an item.
                If Not IsNothing(item) AndAlso
                    TabManagement.openInNewWindow(tabTag) Then
                    moveTabItem(item, TabLocation.DetachedSingle)
                End If
            End Try
        End If
        Return Nothing
    End Function


#Region "initialize tabitem - calls several methods to create the tab"

    ''' <summary>
    ''' Makes the item visible and moves focus to the wrapper holding it, selecting the item and
    ''' adapting that ribbon only when it was not already selected. It runs from the Finally of
    ''' initializeTabItemMAIN, so Nothing and unattached items are skipped; the TabControlInFocus
    ''' check passes whenever a left control exists, because its getter falls back to it.
    ''' </summary>
    Private Sub doTheVisibilityAndFocusThing(ByRef item As TabItem)
        'bring tabitem to front
        If Not IsNothing(item) AndAlso
        Not IsNothing(item.Parent) AndAlso
        Not IsNothing(TabControlInFocus) Then
            item.Visibility = Visibility.Visible
            TabControlInFocus = getTabControlWawiFromTabItem(item)
            If Not TabControlInFocus.TabControl.SelectedItem.Equals(item) Then
                TabControlInFocus.TabControl.SelectedItem = item
                item.IsSelected = True

                AdaptRibbonMenuToCurrentTab(TabControlInFocus)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the item's content with a new instance of the registered TargetElement, built
    ''' through its public parameterless constructor; content derived from L0BasicTabContent also
    ''' receives the item's tag. A type without such a constructor makes GetConstructor return
    ''' Nothing, and the exception from Invoke is logged before the old content is replaced.
    ''' </summary>
    Private Sub doMagicallyCreateContent(ByRef item As TabItem)
        ''### get the target Type for tabitem Content and create it
        Try
            If IsNothing(item) Then
                Exit Sub
            End If
            If TabManagement.TagToContent.ContainsKey(CStr(item.Tag)) Then
                Dim targetContentTab As TabInfo = TabManagement.TagToContent(CStr(item.Tag))
                If Not IsNothing(targetContentTab.TargetElement) Then
                    Dim contentInstance = targetContentTab.TargetElement.GetConstructor(New Type() {}).Invoke(New Object() {})
                    item.Content = contentInstance
                    If Not IsNothing(contentInstance) AndAlso
                            GetType(L0BasicTabContent).IsAssignableFrom(contentInstance.GetType) Then
                        CType(contentInstance, L0BasicTabContent).Tag = item.Tag
                    End If
                End If
            End If
        Catch ex As Exception
            logError(ex, "Creation of content for " & item.Tag & " failed.", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Calls optional public content methods by name in this order: SetBaseObject(object, False,
    ''' False) when an object is given, InitializeMe, TabReloaded when reloadContentOverview is set,
    ''' then SetFilters(filters, True). Missing methods are skipped; each failing call is logged and
    ''' makes the result False without stopping later steps. An item without content returns False
    ''' at once.
    ''' </summary>
    Private Function doMagicalInitialization(ByRef item As TabItem, ByRef filist As List(Of RBControl.FilterManager.Filter), ByRef reloadContentOverview As Boolean, Optional objectToSet As BaseClassData = Nothing) As Boolean
        If IsNothing(item.Content) Then
            Return False
        End If
        Dim success As Boolean = True
        'set the baseclass object of the content
        If Not IsNothing(objectToSet) Then
            'set base object
            Try
                Dim method As System.Reflection.MethodInfo = item.Content.GetType.GetMethod("SetBaseObject")
                If Not IsNothing(method) Then
                    method.Invoke(item.Content, New Object() {objectToSet, False, False})
                End If
            Catch ex As Exception
                logError(ex, "Call of SetBaseObject failed for content " & item.Tag & Environment.NewLine, True, False)
                success = False
            End Try
        End If
        'initialize the tab if it has a method like that.
        Try
            Dim method As System.Reflection.MethodInfo = item.Content.GetType.GetMethod("InitializeMe")
            If Not IsNothing(method) Then
                method.Invoke(item.Content, Nothing)
            End If
        Catch ex As Exception
            logError(ex, "Call of InitializeMe failed for content " & item.Tag & Environment.NewLine, True, False)
            success = False
        End Try

        If reloadContentOverview Then
            Try
                Dim method As System.Reflection.MethodInfo = item.Content.GetType.GetMethod("TabReloaded", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If Not IsNothing(method) Then
                    method.Invoke(item.Content, Nothing)
                End If
            Catch ex As Exception
                logError(ex, "Call of reload failed for content " & item.Tag & Environment.NewLine, True, False)
                success = False
            End Try
        End If

        'filter
        If Not IsNothing(filist) Then
            If filist.Count > 0 Then
                ' Filters are applied only when no object is given, or for an object that has an
                ' ID and is not a temporary object, so a new unsaved record is not filtered.
                If IsNothing(objectToSet) OrElse (objectToSet.ID.HasValue AndAlso Not objectToSet.isTempObject) Then
                    Try
                        Dim method As System.Reflection.MethodInfo = item.Content.GetType.GetMethod("SetFilters", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                        If Not IsNothing(method) Then
                            method.Invoke(item.Content, New Object() {filist, True})
                        End If
                    Catch ex As Exception
                        logError(ex, "Call of SetFilters failed for content " & item.Tag & Environment.NewLine, True, False)
                        success = False
                    End Try
                End If
            End If
        End If


        'allows to change the titles of  object as in ticket order from Auftrag to Angebot
        If Not IsNothing(item.Header) AndAlso
                TypeOf item.Header Is UCTabHeaderBDE AndAlso
                Not IsNothing(objectToSet) Then
            Try
                If TypeOf objectToSet Is Ticket OrElse TypeOf objectToSet Is TicketPosition Or TypeOf objectToSet Is Appointment Then
                    CType(item.Header, UCTabHeaderBDE).TabHeaderTitle = objectToSet.translatedDocumentName
                End If
            Catch ex As Exception
                logError(ex, "Modifying TabHeader title failed for " & item.Tag & Environment.NewLine, True, False)
                success = False
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Quick access entries pass a tag or query string straight to CreateTabContent; the returned
    ''' item is not needed here.
    ''' </summary>
    Private Sub handleQuickAccessMenuClick(tag As String)
        CreateTabContent(tag)
    End Sub

    Private Sub startManualUpdateCheck()
        ' The shared AutoUpdater fields are set before Start, which then checks against the main
        ' window's update URL using the default root namespace.
        Try
            logInfo("Prüfe auf Updates, dies kann einen Moment dauern..", True, False)
            AutoUpdater.ManualUpdateCheck = True
            AutoUpdater.GlobalWindow = _globalwindow

            AutoUpdater.RootNameSpace = ObjectCreationManager.defaultRootNameSpace
            AutoUpdater.Start(frmBDEMain.UpdateURL, "")
        Catch ex As Exception
            logError(ex, "Failed in manual update-check.", True, False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' base method for creating a tabpage.
    ''' </summary>
    ''' <param name="buttonTag"></param>
    ''' <returns></returns>
    ''' <remarks>starts all required actions and decides which method to call and which paramter to give</remarks>
    Public Function CreateTabContent(ByRef buttonTag As String, Optional ByVal objectToSet As BaseClassData = Nothing) As TabItem
        ' Entry point for ribbon and quick access tags as well as query strings; null or empty
        ' input gives Nothing.
        If String.IsNullOrEmpty(buttonTag) Then
            Return Nothing
        Else
            Dim currentTag As String = "" ' if something goes wrong in the methods below, then a nullreferenceException occurs
            Dim tmpnewfilterlist As New List(Of RBControl.FilterManager.Filter)
            Dim item As TabItem = Nothing
            ' The update button opens no tab of its own: it starts the manual check and returns
            ' Nothing. Since buttonTag is ByRef, the caller's variable now holds the update
            ' overview tag.
            If Object.Equals(buttonTag, ACLResource.TagResource.RbUpdate.ToString) Then
                startManualUpdateCheck()
                buttonTag = ACLResource.TagResource.updateOverview.ToString
                Return Nothing
            End If

            Try


                'Aufbau Query kann sein wie folgt:
                'tabPage=Settings;Contact=555;settings=WWsubuser
                'tabPage=ContactOverview
                'tabPage=SalesTicketOverview
                'nur tabPage=xyTabOverview
                If buttonTag.Contains(";") Then
                    Dim tmparr As String() = buttonTag.Split(";"c)
                    'first Element is always the TabPage
                    For Each tmpsubstring As String In tmparr

                        If tmpsubstring.Contains("TabPage") Then
                            currentTag = tmpsubstring.Substring(tmpsubstring.IndexOf("=") + 1)
                        ElseIf tmpsubstring.Contains("=") AndAlso Not tmpsubstring.EndsWith("=") Then
                            Dim tmpfil As RBControl.FilterManager.Filter
                            tmpfil.Tag = tmpsubstring.Substring(0, tmpsubstring.IndexOf("="))
                            tmpfil.Value = tmpsubstring.Substring(tmpsubstring.IndexOf("=") + 1)
                            tmpnewfilterlist.Add(tmpfil)
                        End If
                    Next
                Else
                    currentTag = buttonTag
                End If

                ' The update overview, update and info tags skip these checks, compared
                ' case-insensitively. Every other tag must be registered, the user must not be a
                ' guest, and view rights in the tag's root namespace are required; a denial is
                ' shown to the user only when that namespace's ACL is initialized and otherwise
                ' logged at debug level.
                If currentTag.ToUpper() <> ACLResource.TagResource.updateOverview.ToString.ToUpper Then
                    If currentTag.ToUpper() <> ACLResource.TagResource.RbUpdate.ToString.ToUpper Then
                        If currentTag.ToUpper() <> ACLResource.TagResource.Info.ToString.ToUpper Then
                            If Not TabManagement.IsValidTag(currentTag) Then 'all checks should already be performed with the base Tab
                                logError(Nothing, "A Tabpage named '" & currentTag & "' does not exist.", True, False)
                                Return Nothing
                            ElseIf ACLManager.getCurrentUser(TabManagement.RootNameSpace(currentTag)).isGuestUser Then
                                logError(Nothing, "Sie sind als Gast-User angemeldet.", True, False)
                                Return Nothing
                            ElseIf Not ACLController.IsGranted(ACLOperation.ACLOperationType.View, currentTag, TabManagement.RootNameSpace(currentTag)) Then
                                If ACLManager.isACLInitialized(TabManagement.RootNameSpace(currentTag)) Then
                                    logAccessDenied(Nothing, "Zugriff auf " & TabManagement.TabTitle(currentTag) & " verweigert.", True)
                                Else
                                    logDebug("Zugriff auf " & TabManagement.TabTitle(currentTag) & " verweigert, ACL für RootNameSpace " & TabManagement.RootNameSpace(currentTag) & " ist noch nicht initialisiert.", True, Nothing)
                                End If
                                Return Nothing
                            End If
                        End If
                    End If
                End If

                'The Tag exists but has no Content. Fill it with content
                item = TabManagement.FirstTabItem(currentTag)
                ' Always fills the tag's first registered item, the empty one made by
                ' DisplayInitialTabs; a tag without one gives Nothing, which initializeTabItemMAIN
                ' rejects.
                Return initializeTabItemMAIN(item, tmpnewfilterlist, objectToSet)
            Catch ex As Exception
                logError(ex, "Failed to create TabContent for Tag " & buttonTag & Environment.NewLine, True, False)
            End Try

            Return Nothing
        End If
    End Function

    Public Shared Function getRootNameSpace(tag As String) As String
        Return TabManagement.RootNameSpace(tag)
    End Function

    ''' <summary>
    ''' Main method to open or create a tabitem
    ''' Calls several initialize methods
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="filist">default being nothing, a list of filter objects</param>
    ''' <param name="objectToSet">default being nothing, a databaseobject which is set in relevant tabs</param>
    ''' <returns></returns>
    ''' <remarks>This method is performance heavy</remarks>
    Private Function initializeTabItemMAIN(ByRef item As TabItem,
                                           ByRef filist As List(Of RBControl.FilterManager.Filter),
                                            Optional objectToSet As BaseClassData = Nothing) As TabItem
        ' Shared last step of openTabPage and CreateTabContent: attach the item to a control,
        ' create content if needed, run the optional content methods, and in Finally bring it
        ' forward and raise OpenTabsChanged even after a failure. An unregistered tag makes the
        ' TagToContent lookup throw, which is logged.
        Try
            If IsNothing(item) Then
                Throw New Exception("Cannot initialize Tabitem, item is nothing.")
            End If
            'set ribbons
            Dim ContInfo As TabInfo = TabManagement.TagToContent(CStr(item.Tag))

            Dim reloadContentOverview As Boolean = False

            'checks if TabItem is attached to current tabcontrol
            If Not isTabItemVisible(item) Then
                ' A tag with OpenInNewWindow goes to a window of its own; any other item joins the
                ' focused control unless it is already in it, e.g. a collapsed item still sitting
                ' there.
                If ContInfo.OpenInNewWindow Then
                    moveTabItem(item, TabLocation.DetachedSingle)
                Else
                    If Not TabControlInFocus.TabControl.Items.Contains(item) Then
                        moveTabItemToWawiTabControl(item, TabControlInFocus)
                    End If
                End If
            End If

            ' Catches the case where no move attached the item, e.g. when
            ' moveTabItemToWawiTabControl returned False.
            If IsNothing(item.Parent) Then
                'this should not happen
                logError(Nothing, "Failed to open TabPage, corresponding TabControl not found.", True, False)
                Return Nothing
            End If
            'Create Content for empty tabItem
            If item.Visibility <> Visibility.Visible Or IsNothing(item.Content) Then
                doMagicallyCreateContent(item)
            End If
            'Initialize content
            If Not IsNothing(item.Content) Then
                doMagicalInitialization(item, filist, reloadContentOverview, objectToSet)
            Else
                ' A tag whose content could not be created shows pageNotExistendText instead of an
                ' empty page.
                item.Content = pageNotExistendText
            End If
            Return item
        Catch ex As Exception
            logError(ex, "Failed to create TabContent for Tag " & item.Tag & Environment.NewLine, True, False)
            Return Nothing
        Finally

            doTheVisibilityAndFocusThing(item)
            RaiseEvent OpenTabsChanged()
        End Try

    End Function

    Private Function createEmptyTabItem(ByRef buttonTag As String) As TabItem
        ' A single-instance tag that already has an entry returns its first item, so only one such
        ' item exists. Otherwise a new collapsed TabItem with a UCTabHeaderBDE header and no
        ' content is made and registered; unknown tags throw. The header's close event runs
        ' closeHiddenTabs and its context requests go to handleTabControlRequest, which is how
        ' close, move and detach reach this manager.
        If TabManagement.IsValidTag(buttonTag) AndAlso
            (Not TabManagement.canHasMultipleInstances(buttonTag)) _
            AndAlso TabManagement.hasInstanceOf(buttonTag) Then
            Return TabManagement.FirstTabItem(buttonTag)
        End If

        Dim returnItem As New TabItem
        If Not TabManagement.TagToContent.ContainsKey(buttonTag) Then
            Throw New Exception("Tag '" & buttonTag & "' unknown.")
        End If
        Dim ctinfo As TabInfo = TabManagement.TagToContent(buttonTag)

        Dim TabHeader As UCTabHeaderBDE = New UCTabHeaderBDE(buttonTag, ctinfo.Title)

        returnItem.Header = TabHeader
        returnItem.Content = Nothing
        returnItem.Tag = buttonTag
        AddHandler TabHeader.TabClosed, AddressOf closeHiddenTabs
        AddHandler TabHeader.eventTabControlRequest, AddressOf handleTabControlRequest
        ' Created collapsed and unattached; initializeTabItemMAIN later attaches it and
        ' doTheVisibilityAndFocusThing makes it visible.
        returnItem.Visibility = Visibility.Collapsed
        TabManagement.addTabItemToCollection(buttonTag, returnItem)
        Return returnItem
    End Function
#End Region

#Region "move tabItem"
    ''' <summary>
    ''' Pairs a TabControl with the ribbon shown above it and its TabLocation; the manager finds
    ''' wrappers by control reference or by TabControl.Name. LastSelectedIndex lets
    ''' handleTabControlSelectionChanged skip repeated selections, and Initialized keeps
    ''' initWawiTabControl from attaching handlers twice.
    ''' </summary>
    Public Class WawiTabControl

#Region "Eigenschaften"
        Private _tabManager As BDETabManager
        Private _tabControl As TabControl
        Private _ribbonMenu As UCRibbon
        Public LastSelectedIndex As Integer
        Public Location As TabLocation
        Public Initialized As Boolean = False
        Public ReadOnly Property TabControl() As TabControl
            Get
                ' Left, Right and the detached locations return their control. None logs and
                ' returns Nothing, and callers such as moveTabItemToWawiTabControl then refuse the move.
                Select Case Location
                    Case TabLocation.Left, TabLocation.DetachedShared, TabLocation.DetachedSingle
                        Return Me._tabControl
                    Case TabLocation.Right
                        Return Me._tabControl
                    Case Else
                        logError(Nothing, "TabControl not found.", True, False)
                End Select
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property RibbonWiwamed() As UCRibbon
            Get
                Return Me._ribbonMenu
            End Get
        End Property
#End Region

        ''' <summary>
        ''' This overload stores only the manager and sets no control, ribbon or Location, so
        ''' Location stays None and TabControl logs and returns Nothing; asking for Left or Right
        ''' here is logged as an error.
        ''' </summary>
        Public Sub New(ByRef location As TabLocation, tabManagerObj As BDETabManager)
            Me._tabManager = tabManagerObj
            Select Case location
                Case TabLocation.Left, TabLocation.Right
                    logError(Nothing, "WawiTabControl can only be initialized with Location.Left or Location.Right if the target TabControl from frmMain is provided.", True, False)
            End Select
        End Sub

        ''' <summary>
        ''' The constructor used for working wrappers: the caller supplies the control and its
        ''' ribbon, as createDetachedTabControl does for new windows.
        ''' </summary>
        Public Sub New(ByRef location As TabLocation, ByRef tabCtrl As TabControl, ByRef ribbonMenu As UCRibbon)
            Me._tabControl = tabCtrl
            Me.Location = location
            Me._ribbonMenu = ribbonMenu
        End Sub

    End Class

    ''' <summary>
    ''' The control that new tabs are added to. When unset, the getter takes the last visible
    ''' control in _tabControls, since the loop keeps overwriting, matched by name, and falls back
    ''' to the left control. Setting it ignores Nothing, focuses the control and makes it visible
    ''' and brings it into view if it was hidden.
    ''' </summary>
    Public Property TabControlInFocus As WawiTabControl
        Get
            If IsNothing(_tabControlInFocus) Then
                For Each TabCntrl As WawiTabControl In _tabControls
                    If Not IsNothing(TabCntrl.TabControl) AndAlso TabCntrl.TabControl.Visibility = Visibility.Visible Then
                        _tabControlInFocus = _tabControls.Find(Function(x As WawiTabControl) x.TabControl.Name = TabCntrl.TabControl.Name)
                    End If
                Next
            End If
            'default
            If IsNothing(_tabControlInFocus) Then
                Me._tabControlInFocus = tabctrlLeft
            End If
            Return _tabControlInFocus
        End Get
        Set(value As WawiTabControl)
            If Not IsNothing(value) Then
                If (Not Object.Equals(_tabControlInFocus, value)) Then
                    _tabControlInFocus = value
                End If
                _tabControlInFocus.TabControl.Focus()
                If _tabControlInFocus.TabControl.Visibility <> Visibility.Visible Then
                    _tabControlInFocus.TabControl.Visibility = Visibility.Visible
                    _tabControlInFocus.TabControl.BringIntoView()
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property SelectedTabItemInFocus As TabItem
        Get
            ' The focused control's selected item, provided it lies in the active window. First
            ' throws when no item qualifies; that exception is caught and logged at debug level,
            ' giving Nothing.
            Try
                If Not IsNothing(TabControlInFocus) AndAlso
                    TabControlInFocus.TabControl.Items.Count > 0 Then
                    Return TabControlInFocus.TabControl.Items.Cast(Of TabItem)().First(Function(x As TabItem) x.IsSelected And Not IsNothing(Window.GetWindow(x)) AndAlso Window.GetWindow(x).IsActive())
                End If
            Catch ex As Exception
                logDebug("Error while getting TabItem in Focus " & ex.Message, True, Nothing)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' None means no explicit target, which moveTabItem treats as a toggle between left and right.
    ''' DetachedSingle marks a window opened for one tab; it turns into DetachedShared once a second
    ''' tab is added.
    ''' </summary>
    Public Enum TabLocation
        None = 0
        Left = 1
        Right = 2
        DetachedShared = 3
        DetachedSingle = 4
    End Enum


    ''' <summary>
    ''' Resolves the control to its wrapper by reference; an unregistered control gives Nothing, and
    ''' the move then returns False.
    ''' </summary>
    Private Function moveTabItemToTabControl(ByRef tabIt As TabItem, ByRef targetTabControl As TabControl) As Boolean
        Dim targetCtrl As TabControl = targetTabControl
        Return moveTabItemToWawiTabControl(tabIt, Me._tabControls.Find(Function(t As WawiTabControl) t.TabControl.Equals(targetCtrl)))

    End Function

    ''' <summary>
    ''' Will call a function to move item to the given location
    ''' </summary>
    ''' <param name="tabIt"></param>
    ''' <param name="newLocation"></param>
    ''' <remarks></remarks>
    Private Function moveTabItem(ByRef tabIt As TabItem, Optional newLocation As TabLocation = TabLocation.None) As Boolean
        ' Chooses the target wrapper for a location and delegates to moveTabItemToWawiTabControl.
        ' None toggles: an item on the left goes right and one on the right goes left, while an
        ' item in neither gets no target and the move returns False.
        If IsNothing(tabIt) Then
            Return False
        Else
            Dim targetTabControlWawi As WawiTabControl = Nothing
            Select Case newLocation
                Case TabLocation.Left
                    targetTabControlWawi = tabctrlLeft
                Case TabLocation.Right
                    targetTabControlWawi = tabctrlRight
                Case TabLocation.None
                    'toggle
                    If tabctrlLeft.TabControl.Items.Contains(tabIt) Then
                        targetTabControlWawi = tabctrlRight
                    ElseIf tabctrlRight.TabControl.Items.Contains(tabIt) Then
                        targetTabControlWawi = tabctrlLeft
                    End If
                Case TabLocation.DetachedShared, TabLocation.DetachedSingle
                    ' DetachedShared reuses an existing shared window when there is one;
                    ' DetachedSingle always gets a new window. An item already in a DetachedSingle
                    ' window stays there and True is returned, so that window's tab cannot be
                    ' moved into another detached window; only Left or Right moves it out.
                    If newLocation = TabLocation.DetachedShared Then
                        targetTabControlWawi = _tabControls.Find(Function(t As WawiTabControl) t.Location = TabLocation.DetachedShared)
                    End If
                    Dim parentTabCtrl As WawiTabControl = getTabControlWawiFromTabItem(tabIt)
                    If Not IsNothing(parentTabCtrl) Then
                        If parentTabCtrl.Location = TabLocation.DetachedSingle Then
                            'do not allow to move this frame from detached single tabctrls to other ones.
                            'only the tabitem can be closed, while it will be detached back to tabcontrol left.
                            Return True
                        End If
                    End If
                    If IsNothing(targetTabControlWawi) Then targetTabControlWawi = createDetachedTabControl(newLocation)

            End Select
            Return moveTabItemToWawiTabControl(tabIt, targetTabControlWawi)
        End If
    End Function

    ''' <summary>
    ''' Opens a window with its own ribbon above a new TabControl for detached tabs. The window
    ''' closes when its last tab leaves, and closing it docks its tabs back on the left.
    ''' </summary>
    Private Function createDetachedTabControl(location As TabLocation) As WawiTabControl
        ' The name combines 'T', the location and the current number of wrappers, e.g.
        ' 'TDetachedShared3', because wrappers are looked up by name elsewhere.
        Dim detachedTabControl As New TabControl With {.Name = "T" & location.ToString & _tabControls.Count}
        Dim detachedRibbon As New UCRibbon
        Dim detachedPanel As New DockPanel
        DockPanel.SetDock(detachedRibbon, Dock.Top)
        detachedPanel.Children.Add(detachedRibbon)
        detachedPanel.Children.Add(detachedTabControl)
        ' Making the main window the owner keeps the new window above it and closes it together
        ' with the main window.
        Dim detachedWindow As New Window With {.Title = "QualaLia", .Width = 1000, .Height = 700, .Content = detachedPanel, .AllowDrop = True, .Owner = CType(_globalwindow, Window)}
        Dim detachedWawi As New WawiTabControl(location, detachedTabControl, detachedRibbon)
        _tabControls.Add(detachedWawi)
        ' Registered and initialized before any tab is added, so the move that follows finds the
        ' wrapper and the new control already has its drop and selection handlers.
        initWawiTabControl(detachedWawi)
        ' While the Closing handler empties the window, each removal raises CollectionChanged;
        ' this flag stops that handler from calling Close again on a window that is already
        ' closing.
        Dim isClosing As Boolean = False
        AddHandler CType(detachedTabControl.Items, System.Collections.Specialized.INotifyCollectionChanged).CollectionChanged,
            Sub()
                ' The window closes itself as soon as its last tab has been moved out or closed.
                If detachedTabControl.Items.Count = 0 AndAlso Not isClosing Then detachedWindow.Close()
            End Sub
        AddHandler detachedWindow.Closing,
            Sub()
                isClosing = True
                ' ToList copies the items first because moving each one removes it from the
                ' collection being looped over.
                For Each item As TabItem In detachedTabControl.Items.Cast(Of TabItem).ToList
                    moveTabItem(item, TabLocation.Left)
                Next
            End Sub
        detachedWindow.Show()
        Return detachedWawi
    End Function

    ''' <summary>
    ''' performs the action to move tabItem to the given tabcontrol and set all the indicators like location for it.
    ''' If successfull, the new tab is selected and brougth to front.
    ''' </summary>
    ''' <param name="tabIt"></param>
    ''' <param name="targetWawiTC"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function moveTabItemToWawiTabControl(ByRef tabIt As TabItem, ByRef targetWawiTC As WawiTabControl) As Boolean
        ' A target without wrapper or control is refused. Otherwise the item is removed from its
        ' current control before being added to the target, because a WPF element can have only
        ' one logical parent and adding it while still held by another control throws.
        If IsNothing(targetWawiTC) OrElse IsNothing(targetWawiTC.TabControl) Then
            Return False
        Else
            ' The cast requires a UCTabHeaderBDE header, as createEmptyTabItem creates; the header
            ' is told its new location before the move.
            Dim tabHeader As UCTabHeaderBDE = CType(tabIt.Header, UCTabHeaderBDE)
            tabHeader.TabLocation = targetWawiTC.Location
            If Not IsNothing(tabIt.Parent) Then
                Dim sourceTabCtrl As TabControl = Nothing
                ' The source is found by scanning every registered control rather than trusting
                ' Parent; a parent outside the registered controls makes the move return False.
                For Each tc As WawiTabControl In _tabControls
                    If Not IsNothing(tc.TabControl) AndAlso tc.TabControl.Items.Contains(tabIt) Then
                        sourceTabCtrl = tc.TabControl
                    End If
                Next

                If IsNothing(sourceTabCtrl) Then
                    Return False
                End If

                ' A move within the same control is refused; reordering inside a control is done
                ' by swapTabLocation.
                If sourceTabCtrl.Equals(targetWawiTC.TabControl) Then
                    logDebug("Cannot swap tabs of the same TabControl, because the target TabItem is not known.", True, Nothing)
                    Return False
                Else
                    sourceTabCtrl.Items.Remove(tabIt)
                End If
            End If
            addToTabcontrolSelectAndFocus(tabIt, targetWawiTC)
            ' A single-tab window receiving a second tab becomes shared, so later DetachedShared
            ' moves find it.
            If targetWawiTC.TabControl.Items.Count > 1 AndAlso targetWawiTC.Location = TabLocation.DetachedSingle Then
                targetWawiTC.Location = TabLocation.DetachedShared

            End If
            ' When the target held no other tab, the header location is set again and the item is
            ' selected explicitly.
            If targetWawiTC.TabControl.Items.Count = 1 Then
                tabHeader.TabLocation = targetWawiTC.Location 'needed for title
                tabIt.IsSelected = True
            End If
            ' Visibility of every control and of the splitter is recomputed, then the target's
            ' ribbon follows its new selection.
            showHideTabControls()
            AdaptRibbonMenuToCurrentTab(targetWawiTC)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Will add the item as selected element to the tabcontrol and set the tabcontrol in focus
    ''' </summary>
    ''' <param name="newItem"></param>
    ''' <param name="wawiTabControl"></param>
    ''' <remarks></remarks>
    Private Sub addToTabcontrolSelectAndFocus(ByRef newItem As TabItem, ByRef wawiTabControl As WawiTabControl)
        ' Adding, selecting and then setting focus in this order lets the focus setter show the
        ' target control with the new item already selected.
        wawiTabControl.TabControl.Items.Add(newItem)
        wawiTabControl.TabControl.SelectedItem = newItem
        TabControlInFocus = wawiTabControl
    End Sub

#End Region
#Region "TabMovement 'for the tab itself'"

    Public Sub closeOtherTabs(ByRef item As TabItem)
        ' Items are collected first and closed afterwards because CloseTab removes them from the
        ' collection being enumerated. Items sharing the given item's tag stay open, so other
        ' instances of the same tag survive, and collapsed items are not touched; each close still
        ' depends on the header's closeThisTab.
        If Not IsNothing(item) AndAlso
           Not IsNothing(item.Parent) Then
            Dim tabctrl As TabControl = CType(item.Parent, TabControl)
            Dim tlist As New List(Of TabItem)
            For Each tmp As TabItem In tabctrl.Items
                If tmp.Visibility = Visibility.Visible AndAlso
                    Not tmp.Tag = item.Tag Then
                    tlist.Add(tmp)
                End If
            Next

            For Each tmp As TabItem In tlist
                CloseTab(tmp)
            Next
        End If

    End Sub

    Private Sub closeHiddenTabs(ByVal tabTag As String)
        ' Runs when a tab header reports a close: every collapsed item in every control is
        ' removed, its content cleared and a garbage collection forced. Items are removed after
        ' each control's loop because an ItemCollection cannot change while it is enumerated.
        ' OpenTabsChanged is raised once per control that lost items, and visibility is recomputed
        ' at the end.
        If _tabControls.Count = 0 Then
            Exit Sub
        End If
        Dim removeAbleItems As New List(Of TabItem)
        For t As Integer = _tabControls.Count - 1 To 0 Step -1

            Dim currentTabCntrl As WawiTabControl = _tabControls(t)

            Dim objectTabctrl As TabControl = currentTabCntrl.TabControl


            For Each item As TabItem In objectTabctrl.Items
                If item.Visibility = Windows.Visibility.Collapsed Then
                    'make sure disposable resources like connections get disposed first.

                    If Not IsNothing(item.Content) Then
                        item.Content = Nothing
                        System.GC.Collect()
                    End If
                    removeAbleItems.Add(item)
                End If
            Next
            For Each removeAbleItem As TabItem In removeAbleItems
                objectTabctrl.Items.Remove(removeAbleItem)
            Next
            If removeAbleItems.Count > 0 Then
                RaiseEvent OpenTabsChanged()
            End If
            ' Cleared so the next control does not try to remove this control's items again.
            removeAbleItems.Clear()

        Next t

        showHideTabControls()
    End Sub

    Private Sub handleTabControlRequest(ByRef requestedAction As TabControlRequest, ByRef tabPage As TabItem)
        ' Maps header context requests to actions: MoveTab toggles between left and right,
        ' DetachTab goes to the shared detached window, and UnDetachTab returns the tab to the
        ' left.
        Select Case requestedAction
            Case TabControlRequest.CloseOtherTabs
                closeOtherTabs(tabPage)
            Case TabControlRequest.CloseTab
                CloseTab(tabPage)
            Case TabControlRequest.MoveTab
                moveTabItem(tabPage, TabLocation.None)
            Case TabControlRequest.DetachTab
                moveTabItem(tabPage, TabLocation.DetachedShared)
            Case TabControlRequest.UnDetachTab
                moveTabItem(tabPage, TabLocation.Left)
        End Select
    End Sub
#End Region

    Private Function isTabItemVisible(ByRef item As TabItem) As Boolean
        ' True only for a visible item whose parent is a TabControl; a collapsed empty item or one
        ' not yet attached gives False.
        If item.Visibility = Windows.Visibility.Visible AndAlso
            Not IsNothing(item.Parent) AndAlso
            TypeOf item.Parent Is TabControl Then
            If item.Visibility = Windows.Visibility.Visible Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fires when a tab has been changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub handleTabControlSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from selectors inside the tab content, such as lists or
        ' combo boxes; checkIfCorrectSender drops those so only the TabControl's own selection
        ' changes reach the ribbon logic.
        If Not checkIfCorrectSender(sender, e) Then Exit Sub
        If TypeOf sender Is TabControl Then
            Dim TabCntrl As TabControl = CType(sender, TabControl)
            ' The wrapper is found by TabControl.Name, which initWawiTabControl and
            ' createDetachedTabControl make sure is set.
            Dim wawiTabCntrl As WawiTabControl = _tabControls.Find(Function(tmp As WawiTabControl) tmp.TabControl.Name = TabCntrl.Name)
            Dim selectedIndex As Integer = TabCntrl.SelectedIndex
            ' A cleared selection (-1, the selected tab was closed) is stored too, so that the tab
            ' selected next adapts the ribbon even when it takes the same index.
            If wawiTabCntrl.LastSelectedIndex <> selectedIndex Then
                '1. store the last selectedindex
                wawiTabCntrl.LastSelectedIndex = selectedIndex
                '2. Adapt Ribbon menu
                If selectedIndex >= 0 Then AdaptRibbonMenuToCurrentTab(TabCntrl)
            End If
            ' Marking the event handled keeps it from bubbling further to an enclosing TabControl.
            e.Handled = True
        End If

    End Sub

#Region "Drag and Drop"


    Private _dgPosIsDragging As Boolean = False
    ''' <summary>
    ''' Position of the last left-button press relative to the element that received it;
    ''' tabItem_PreviewMouseMove measures the drag distance from here.
    ''' </summary>
    Private _dgPosDraggingStartPoint As Point

    Private Sub TabItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Not IsNothing(e.Source) Then
            _dgPosDraggingStartPoint = e.GetPosition(e.Source)
        End If
    End Sub
    ''' <summary>
    ''' Ticks of the last mouse move that reached the drag check; two moves less than 1000 ticks
    ''' (0.1 ms) apart count as one event delivered twice.
    ''' </summary>
    Dim ts As Long = 0
    ''' <summary>
    ''' Starts dragging the TabItem whose header is under the pointer once the left button is held
    ''' and the pointer has moved far enough. The drag data is the TabItem itself, which
    ''' tabItem_Drop reads back with GetData(GetType(TabItem)).
    ''' </summary>
    Private Sub tabItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)

        If Mouse.PrimaryDevice.LeftButton = MouseButtonState.Pressed Then
            If TypeOf e.Source Is UCTabHeaderBDE Then
                Dim movingThisTab As TabItem = Nothing

                If TypeOf e.Source Is UCTabHeaderBDE Then
                    movingThisTab = TryCast(e.Source.parent, TabItem)

                Else
                    movingThisTab = TryCast(e.Source, TabItem)
                End If
                If Not IsNothing(movingThisTab) AndAlso Mouse.PrimaryDevice.LeftButton = MouseButtonState.Pressed Then

                    Dim tickDiff As Long = Date.Now.Ticks - ts
                    ts = Date.Now.Ticks
                    If tickDiff < 1000 Then
                        logDebug("Prevented to do drag drop twice because this event is fired twice.", True, Nothing)
                        Exit Sub
                    End If

                    Try
                        Dim currentPosition As Point = e.GetPosition(e.Source)

                        ' The thresholds are the system drag distances plus 8 horizontally and 3
                        ' vertically, so a slightly moved click does not tear a tab off. Example:
                        ' with system minimums of 4, the pointer must move more than 12
                        ' horizontally or more than 7 vertically. DoDragDrop blocks until the drop
                        ' is finished.
                        If Math.Abs(currentPosition.X - _dgPosDraggingStartPoint.X) - 8 > SystemParameters.MinimumHorizontalDragDistance OrElse
                        Math.Abs(currentPosition.Y - _dgPosDraggingStartPoint.Y) - 3 > SystemParameters.MinimumVerticalDragDistance Then
                            DragDrop.DoDragDrop(movingThisTab, movingThisTab, DragDropEffects.All)
                        End If
                    Catch ex As Exception
                        logError(ex, "DoDragDrop failed.", True, False)
                    End Try
                End If
            End If
        End If
    End Sub

    Protected ReadOnly Property getParentWindow(obj As Object) As Window
        Get
            ' Window.GetWindow covers elements placed inside a window; when it yields Nothing the
            ' visual tree is searched upward for a Window instead.
            Dim parentWindow As Window = Window.GetWindow(obj)
            If Not IsNothing(parentWindow) Then
                Return parentWindow
            Else
                parentWindow = VisualTreeHelpers.FindParent(Of Window)(obj)
                Return parentWindow
            End If
        End Get
    End Property

    Public Sub tabItem_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Every wrapper attaches this handler to both its ribbon and its TabControl, and the
        ' routed event bubbles, so the first call marks it handled and later calls return at once.
        ' The target is chosen by the type of e.Source; when no case applies, the sender decides.
        If e.Handled Then
            Exit Sub
        End If
        e.Handled = True
        Dim movingThisTab As TabItem = Nothing
        Dim parentTabCTL As TabControl = Nothing
        Try
            ' Only a TabItem payload, as set by tabItem_PreviewMouseMove, is handled; other
            ' dragged data is ignored.
            movingThisTab = TryCast(e.Data.GetData(GetType(TabItem)), TabItem)
            If IsNothing(movingThisTab) Then
                'what so ever it is, its not a tabitem

                Exit Sub
            End If
            ' The original parent is remembered so the catch can put the item back if a failed
            ' move left it without a parent.
            If Not IsNothing(movingThisTab.Parent) Then
                parentTabCTL = TryCast(movingThisTab.Parent, TabControl)
            End If

            If Not IsNothing(e.Source) Then
                Select Case e.Source.GetType
                    ' Drop on a window or ribbon part: in the main window the left control is the
                    ' target, so a tab dropped from the left detaches into a window of its own and
                    ' a tab from elsewhere comes back to the left. A drop in any other window, or
                    ' where no window is found, also detaches the tab into a single window.
                    Case GetType(Window), GetType(UCRibbon), GetType(RBControl.RibbonTabWiWaMed), GetType(RBControl.RibbonGroupWiWaMed), GetType(RBControl.RibbonButtonWiWaMed)
                        movingThisTab.IsSelected = True
                        Dim targetTabctrl As TabControl = Nothing
                        If e.Source.GetType Is GetType(frmBDEMain) Then
                            targetTabctrl = tabctrlLeft.TabControl
                        Else
                            Dim tparent As Window = getParentWindow(e.Source)
                            If Not IsNothing(tparent) AndAlso tparent.GetType Is GetType(frmBDEMain) Then
                                targetTabctrl = tabctrlLeft.TabControl
                            End If
                        End If

                        If Not IsNothing(targetTabctrl) Then
                            If targetTabctrl.Equals(parentTabCTL) Then
                                'detach
                                moveTabItem(movingThisTab, TabLocation.DetachedSingle)

                            Else
                                moveTabItemToTabControl(movingThisTab, targetTabctrl)
                            End If
                        Else  ''### wenn das entwas geben wuerde, haette ich das doch angelegt...
                            moveTabItem(movingThisTab, TabLocation.DetachedSingle)
                        End If
                        Exit Sub
                    ' A drop on a header targets the TabItem owning it: the same control means
                    ' reordering, another control means a move. A header not directly inside a
                    ' TabItem falls through to the sender check below.
                    Case GetType(UCTabHeaderBDE)

                        Dim headerOfMovingTarget As UCTabHeaderBDE = CType(e.Source, UCTabHeaderBDE)
                        If headerOfMovingTarget.Parent.GetType.Equals(GetType(TabItem)) Then
                            moveTabToTargetTab(movingThisTab, CType(headerOfMovingTarget.Parent, TabItem))
                            Exit Sub
                        End If
                    Case GetType(TabItem)
                        moveTabToTargetTab(movingThisTab, CType(e.Source, TabItem))
                        Exit Sub
                    ' For a drop on the bare control area the sender, the control whose handler is
                    ' running, is the target.
                    Case GetType(TabControl)
                        moveTabItemToTabControl(movingThisTab, CType(sender, TabControl))
                        Exit Sub

                    Case Else
                        logDebug("Target for Drag-Drop is" & e.Source.Name.ToString & ", no handler defined for this type.", True, Nothing)
                        Exit Sub

                End Select
            End If
            ' Reached only when e.Source is Nothing or is a header without a TabItem parent.
            If sender.GetType = GetType(TabItem) Then
                moveTabToTargetTab(movingThisTab, CType(sender, TabItem))
            ElseIf sender.GetType = GetType(TabControl) Then
                moveTabItemToTabControl(movingThisTab, CType(sender, TabControl))
            End If

        Catch ex As Exception
            logError(ex, "Drag-Drop of TabItem failed.", True, False)
            Try
                ' The item is re-added only when it lost its parent; an item still attached
                ' somewhere is left alone.
                If IsNothing(movingThisTab.Parent) AndAlso Not IsNothing(parentTabCTL) Then
                    parentTabCTL.Items.Add(movingThisTab)

                End If
            Catch ex2 As Exception
                logError(ex, "Failed to attach TabItem to original TabControl parent.", True, False)
            End Try
        End Try
    End Sub
    Private Sub moveTabToTargetTab(ByRef tabSource As TabItem, ByRef tabTarget As TabItem)
        ' Dropping onto a tab of the same control, compared by name, reorders; dropping onto a tab
        ' of another control appends the item to that control.
        Dim targetTabCntrl As TabControl = TryCast(tabTarget.Parent, TabControl)
        Dim tabCntrlSource As TabControl = TryCast(tabSource.Parent, TabControl)
        If targetTabCntrl.Name = tabCntrlSource.Name Then
            'swamp location
            swapTabLocation(tabSource, tabTarget)
        Else
            moveTabItemToTabControl(tabSource, targetTabCntrl)
        End If

    End Sub
    Private Sub swapTabLocation(ByRef tabSource As TabItem, ByRef tabTarget As TabItem)
        ' Moves the source to the target's position rather than exchanging the two. Example: items
        ' [A, B, C] and A dropped on C give indices 0 and 2; removing A leaves [B, C], inserting
        ' at 2 gives [B, C, A]. C dropped on A instead gives [C, A, B]. Dropping on nothing, or on
        ' a tab with the same tag, does nothing.
        If IsNothing(tabTarget) Then
            'auf kein Element gedroppt
        ElseIf tabSource.Tag.Equals(tabTarget.Tag) Then
            'selbes Element
        Else
            Dim targetTabCntrl As TabControl = TryCast(tabTarget.Parent, TabControl)
            Dim tabCntrlSource As TabControl = TryCast(tabSource.Parent, TabControl)
            If tabCntrlSource.Name <> targetTabCntrl.Name Then
                moveTabItemToTabControl(tabSource, targetTabCntrl)
            Else
                Dim tabIndexOfSource As Integer = tabCntrlSource.Items.IndexOf(tabSource)
                Dim tabIndexOfTarget As Integer = targetTabCntrl.Items.IndexOf(tabTarget)

                'oberste regel
                tabCntrlSource.Items.Remove(tabSource)
                targetTabCntrl.Items.Insert(tabIndexOfTarget, tabSource)
                targetTabCntrl.SelectedIndex = tabIndexOfTarget
            End If

            showHideTabControls()
        End If
    End Sub
#End Region

    Private Function checkIfCorrectSender(ByVal sender As Object, ByVal e As RoutedEventArgs) As Boolean
        ' Returns True when the event comes from the element handling it, or when sender, args or
        ' OriginalSource are missing. An event from a nested element is marked handled so it stops
        ' bubbling, and False tells the caller to ignore it.
        If IsNothing(sender) OrElse IsNothing(e) OrElse IsNothing(e.OriginalSource) Then
            Return True
        End If
        If Not Object.Equals(e.OriginalSource, sender) Then
            e.Handled = True
            Return False
        Else

            Return True
        End If
    End Function

    Private Sub showHideTabControls()

        ' Brings every control in line with its items: empty controls collapse, others become
        ' visible and get their ribbon adapted. Empty detached wrappers are then dropped from
        ' _tabControls, focus falls back to the left control when its wrapper is gone, and the
        ' splitter shows only while both left and right are visible. Example: closing the last
        ' right tab collapses the right control and hides the splitter.
        For Each tabcontrol As WawiTabControl In _tabControls
            If tabcontrol.TabControl.Items.Count = 0 Then
                tabcontrol.TabControl.Visibility = Visibility.Collapsed
            Else
                If tabcontrol.TabControl.Visibility <> Visibility.Visible Then
                    tabcontrol.TabControl.Visibility = Visibility.Visible
                End If
                AdaptRibbonMenuToCurrentTab(tabcontrol)
            End If
        Next

        _tabControls.RemoveAll(Function(x As WawiTabControl) x.TabControl.Items.Count = 0 AndAlso (x.Location = TabLocation.DetachedShared OrElse x.Location = TabLocation.DetachedSingle))
        ' The focus goes back to the left area when its area was dropped.
        If Not _tabControls.Contains(_tabControlInFocus) Then _tabControlInFocus = tabctrlLeft
        If Not IsNothing(tabctrlLeft) AndAlso Not IsNothing(tabctrlRight) Then
            If tabctrlLeft.TabControl.Visibility = Visibility.Visible AndAlso tabctrlRight.TabControl.Visibility = Visibility.Visible Then
                Me._splitterVertical.Visibility = Visibility.Visible
            Else
                Me._splitterVertical.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

    Private Sub adjustTabTitles(ByRef tbctrlwawi As WawiTabControl)

    End Sub


#Region "bring to front"

    Private Sub bringWindowToFrontHack(ByRef TabWindow As Window)
        ' Activate alone may leave a window behind others; switching Topmost on and straight off
        ' raises the window to the front without keeping it above other windows afterwards.
        If Not TabWindow.IsVisible() Then
            TabWindow.Visibility = Visibility.Visible
        End If
        TabWindow.BringIntoView()
        TabWindow.Activate()
        TabWindow.Topmost = True
        TabWindow.Topmost = False
        TabWindow.Focus()
    End Sub

#End Region

    Private Delegate Sub OpenTabsChangedEventHandler()

    ''' <summary>
    ''' Shared event without arguments, raised after tabs are opened, closed or moved;
    ''' handleOpenTabsChanged handles it and saves the tab list.
    ''' </summary>
    Private Shared Event OpenTabsChanged As OpenTabsChangedEventHandler
End Class
