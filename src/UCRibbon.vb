' Defines a WPF Ribbon control whose tabs are grouped by the comma-separated strings in their Tag,
' exposed through the RibbonTabs dictionary. That dictionary is built lazily on first read and
' then reused by the tag lookup, the tab hiding and the ELO button pass. Clicks on tagged ribbon
' buttons are passed on to the host through the RibbonButtonClickRequested event. Context-menu
' handlers recover the tag of the element the menu was opened on and add or remove it as a quick
' access favorite in WiwamedNGConfig. RibbonDesign switches the background and border brushes.
Imports System.Dynamic
Imports System.Windows
Imports System.Windows.Controls.Ribbon
Imports System.ComponentModel
Imports RBControl
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports RBControl.Configs
Imports TaskStatus = RBControl.TaskStatus


Public Class UCRibbon
    'zu erbenden Ribbon festlegen
    Inherits Ribbon

    'Enumeration für möglichen Ribbon Designs festlegen
    Public Enum RibbonColoring
        Gray
        Green
        Orange
    End Enum

    Private _ribbonDesign As RibbonColoring = RibbonColoring.Gray

    'Delegates und Hilfsobjekte anlegen
    Private Delegate Sub InWrongThreadDelegate()
    Public Event RibbonButtonClickRequested(sender As System.Object, e As System.Windows.RoutedEventArgs)
    Public Event QuickAccessMenuClickRequested(tag As String)

    ''' <summary>
    ''' Maps each tag token to every tab carrying it; a tab with several tags appears in several
    ''' lists.
    ''' </summary>
    Private ribbonTabDictionary As New Dictionary(Of String, List(Of RibbonTabWiWaMed))
    Dim CTIWindow As New Window
    Public Property RibbonDesign As UCRibbon.RibbonColoring
        Get
            Return _ribbonDesign
        End Get
        Set
            _ribbonDesign = Value

            Dim converter As New System.Windows.Media.BrushConverter()

            'Zu ladenden Design festlegen
            Select Case Value
                ' Gray restores the default brushes. Orange leaves the current brushes unchanged.
                Case RibbonColoring.Gray
                    ' ClearValue drops the locally set brush so the style or theme value applies
                    ' again, undoing an earlier Green.
                    Me.ClearValue(BackgroundProperty)
                    Me.ClearValue(BorderBrushProperty)
                Case RibbonColoring.Green
                    ' BrushConverter parses the ARGB hex strings; the result is cast because
                    ' ConvertFrom returns Object.
                    Me.Background = CType(converter.ConvertFrom("#FF9DEB7C"), System.Windows.Media.Brush)
                    Me.BorderBrush = CType(converter.ConvertFrom("#FFA5E194"), System.Windows.Media.Brush)
            End Select
        End Set
    End Property

    Public ReadOnly Property DefaultRibbonTab As RibbonTabWiWaMed
        Get
            Return Me.RibbonTabLastResort
        End Get
    End Property

    Public Function GetRibbonTabsByTag(ByVal Tag As String) As List(Of RibbonTabWiWaMed)
        ' Matching is case-insensitive through ToUpper, while dictionary keys are case-sensitive,
        ' so "main" and "Main" can both match. Sorting by key first makes the one that sorts first
        ' win. Returns Nothing when no key matches; a Nothing Tag throws on ToUpper.
        Return (From kvp In RibbonTabs.OrderBy(Function(kvp) kvp.Key) Where kvp.Key.ToUpper = Tag.ToUpper Select kvp.Value).FirstOrDefault()
    End Function

    Public ReadOnly Property RibbonTabs As Dictionary(Of String, List(Of RibbonTabWiWaMed))
        Get

            ' Built only while empty, so tabs added or retagged after the first read are not
            ' picked up.
            If ribbonTabDictionary.Count = 0 Then
                For Each tabObject In Me.Items
                    Dim TabItem As RibbonTabWiWaMed = TryCast(tabObject, RibbonTabWiWaMed)
                    ' Tabs without a tag never enter the dictionary, so no tag lookup or hiding
                    ' reaches them.
                    If Not IsNothing(TabItem) AndAlso Not String.IsNullOrEmpty(TabItem.Tag) Then
                        Dim tabTagString As String = DirectCast(TabItem.Tag, String)
                        If tabTagString.Contains(",") Then
                            ' Split does not trim, so "Main, Admin" yields the keys "Main" and "
                            ' Admin" with a leading space.
                            Dim listTags As List(Of String) = tabTagString.Split(",").ToList
                            For Each tag As String In listTags
                                If ribbonTabDictionary.ContainsKey(tag) Then
                                    ribbonTabDictionary(tag).Add(TabItem)
                                Else
                                    ribbonTabDictionary.Add(tag, New List(Of RibbonTabWiWaMed) From {TabItem})
                                End If
                            Next
                        Else

                            If ribbonTabDictionary.ContainsKey(tabTagString) Then
                                ribbonTabDictionary(tabTagString).Add(TabItem)
                            Else
                                ribbonTabDictionary.Add(tabTagString, New List(Of RibbonTabWiWaMed) From {TabItem})
                            End If

                        End If
                    End If
                Next
            End If

            Return ribbonTabDictionary
        End Get
    End Property


    Public Property ShowQuickAccessToolBar() As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property
    Public ReadOnly Property WiwamedRibbonMenu() As Ribbon
        Get
            Return Me
        End Get
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für Designer erforderlich.
        Try
            ' In the designer InitializeComponent is skipped, so the named parts such as
            ' RibbonAppMenu stay unset there.
            If Not DesignerProperties.GetIsInDesignMode(Me) Then
                InitializeComponent()
                ' Hides and disables the application menu, so it can neither be seen nor opened.
                RibbonAppMenu.Visibility = Visibility.Hidden
                RibbonAppMenu.IsEnabled = False
            End If

        Catch ex As Exception

            ' The exception is logged and swallowed, so the control still gets created, perhaps
            ' only half initialised.
            LogManager.logError(ex, "Error initialising ribbon.", True, False)
        End Try

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub initELOButtons(Optional ByRef firstrun As Boolean = False)
        'check if ELO ist enabled
        If firstrun AndAlso ELOConnectionConfig.EnableELO Then
            ' On a first run with ELO enabled the buttons keep their current state; every other
            ' call syncs them to the setting.
            Exit Sub
        End If

        Dim bList As New List(Of RibbonButtonWiWaMed)
        'iterate through ribbon to add all ELO_Buttons
        For Each list As List(Of RibbonTabWiWaMed) In Me.RibbonTabs.Values
            For Each tab As RibbonTabWiWaMed In list
                ' Each tab item is typed as RibbonGroupWiWaMed in this loop, so tabs are expected
                ' to hold only such groups.
                For Each item As RibbonGroupWiWaMed In tab.Items
                    For Each btn In item.Items
                        ' Exact type comparison: subclasses of RibbonButtonWiWaMed are not
                        ' matched.
                        If Not IsNothing(btn) AndAlso btn.GetType.Equals(GetType(RibbonButtonWiWaMed)) Then
                            Dim rbtn As RibbonButtonWiWaMed = CType(btn, RibbonButtonWiWaMed)
                            If rbtn.RibbonButtonType = ButtonTypeWiwamed.ELO_Publish Then

                                rbtn.IsEnabled = ELOConnectionConfig.EnableELO
                                ' The group is hidden only when the ELO button is its sole item;
                                ' mixed groups stay visible with the button just disabled.
                                If item.Items.Count = 1 Then

                                    item.Visibility = If(ELOConnectionConfig.EnableELO, Visibility.Visible, Visibility.Collapsed)
                                End If
                            End If
                        End If

                    Next

                Next
            Next

        Next
    End Sub

    Public Sub hideRibbonTabs()
        For Each list In Me.RibbonTabs.Values
            For Each ritem In list
                ' A tab listed under several tags is set more than once. Hidden still reserves the
                ' tab's space, unlike Collapsed.
                ritem.Visibility = Visibility.Hidden
            Next
        Next
    End Sub




#Region "Ribbon Quick Access Toolbar Customization"



    Private Sub ContextMenuAddQAT_Click(sender As Object, e As RoutedEventArgs)
        Dim tag As String = GetTagFromContextMenu(e)
        If Not String.IsNullOrEmpty(tag) Then
            WiwamedNGConfig.addFavoriteToQuickAccessToolbar(tag)
        End If
    End Sub

    Private Sub ContextMenuDelQAT_Click(sender As Object, e As RoutedEventArgs)

        Dim tag As String = GetTagFromContextMenu(e)
        If Not String.IsNullOrEmpty(tag) Then
            WiwamedNGConfig.removeFavoriteFromQuickAccessToolbar(tag)
        End If
    End Sub

    Private Sub RibbonButton_clicked(sender As Object, e As RoutedEventArgs)


        If Not IsNothing(sender) Then
            ' Tag is read late-bound; buttons whose tag is empty do not raise the event.
            If sender.tag <> "" Then
                RaiseEvent RibbonButtonClickRequested(sender, e)
            End If
        End If
    End Sub

    Public Shared Function GetTagFromContextMenu(ByRef e As RoutedEventArgs) As String
        Try
            ' Only a MenuItem sitting directly in a ContextMenu is resolved; nested submenu items
            ' fall through to the empty result.
            If e.Source.GetType Is GetType(System.Windows.Controls.MenuItem) Then
                Dim menuItem As System.Windows.Controls.MenuItem = CType(e.Source, System.Windows.Controls.MenuItem)
                If menuItem.Parent.GetType Is GetType(System.Windows.Controls.ContextMenu) Then
                    Dim contextMenu As System.Windows.Controls.ContextMenu = menuItem.Parent
                    ' Case matches the exact runtime type, so derived classes of RibbonButton,
                    ' TabItem or Button return "" rather than their tag.
                    Select Case contextMenu.PlacementTarget.GetType()
                        Case GetType(RibbonButton)
                            Dim ribbonButton As RibbonButton = contextMenu.PlacementTarget
                            Return ribbonButton.Tag
                        Case GetType(System.Windows.Controls.TabItem)
                            Dim tabItem As System.Windows.Controls.TabItem = contextMenu.PlacementTarget
                            Return tabItem.Tag
                        Case GetType(System.Windows.Controls.Button)
                            Dim button As System.Windows.Controls.Button = contextMenu.PlacementTarget
                            Return button.Tag
                        Case Else
                    End Select
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Tag for context menu could not be detected. ", True, False)
        End Try

        ' Callers treat "" as no tag found, which is why both QAT handlers check IsNullOrEmpty.
        Return ""
    End Function

#End Region

End Class
