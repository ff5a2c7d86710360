Imports System.Windows
Imports System.Windows.Controls
Imports RBControl

''' <summary>
''' The main window: ribbon, navigation and the two tab areas, all handed to the BDETabManager.
''' </summary>
Public Class frmBDEMain
    Implements IfrmMain

    Private tabManager As BDETabManager

    Public Shared ReadOnly Property UpdateURL As String
        Get
            Return Configs.QualaLiaConfig.UpdateURL
        End Get
    End Property

    Private Sub frmBDEMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If tabManager IsNot Nothing Then Return
        ' The update page is opened by the update check, not from the navigation.
        For Each tag As String In BDETabManager.Tags(ObjectCreationManager.defaultRootNameSpace).Where(Function(t) t <> ACLs.ACLResource.TagResource.updateOverview.ToString)
            Dim navigationButton As New Button With {.Tag = tag, .Content = BDETabManager.TabTitle(tag), .Margin = New Thickness(2)}
            AddHandler navigationButton.Click, Sub(button As Object, args As RoutedEventArgs) CreateTabContent(CStr(CType(button, Button).Tag))
            spNavigation.Children.Add(navigationButton)
        Next
        Dim tabControls As New List(Of BDETabManager.WawiTabControl) From {
            New BDETabManager.WawiTabControl(BDETabManager.TabLocation.Left, tabctrlLeft, ribbon),
            New BDETabManager.WawiTabControl(BDETabManager.TabLocation.Right, tabctrlRight, ribbon)}
        tabManager = New BDETabManager(Me, tabControls, splitterVertical)
    End Sub

    ''' <summary>Tablet mode gives the page the room: ribbon minimised, navigation folded but reachable.</summary>
    Public Sub toggleTabletMode(isTabletMode As Boolean)
        ribbon.IsMinimized = isTabletMode
        expNavigation.IsExpanded = Not isTabletMode
    End Sub

    ''' <summary>A tab area that the manager collapses gives its width to the other.</summary>
    Private Sub tabArea_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles tabctrlLeft.IsVisibleChanged, tabctrlRight.IsVisibleChanged
        Dim area = CType(sender, TabControl)
        gridTabAreas.ColumnDefinitions(Grid.GetColumn(area)).Width = If(area.Visibility = Visibility.Visible, New GridLength(1, GridUnitType.Star), New GridLength(0))
    End Sub

    ''' <summary>The open tabs and their filters are saved for the next start.</summary>
    Private Sub frmBDEMain_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        tabManager?.handleOpenTabsChanged()
    End Sub

    Public Function CreateTabContent(tag As String, Optional objectToSet As BaseClassData = Nothing) As TabItem Implements IfrmMain.CreateTabContent
        Return tabManager.CreateTabContent(tag, objectToSet)
    End Function

    Public Function openTabPage(obj As BaseClassData, Optional tabTag As String = Nothing) As TabItem Implements IfrmMain.openTabPage
        Return tabManager.openTabPage(obj, tabTag)
    End Function
End Class
