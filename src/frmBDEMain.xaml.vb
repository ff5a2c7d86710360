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
        For Each tag As String In BDETabManager.Tags(ObjectCreationManager.defaultRootNameSpace)
            Dim navigationButton As New Button With {.Tag = tag, .Content = BDETabManager.TabTitle(tag), .Margin = New Thickness(2)}
            AddHandler navigationButton.Click, Sub(button As Object, args As RoutedEventArgs) CreateTabContent(CStr(CType(button, Button).Tag))
            spNavigation.Children.Add(navigationButton)
        Next
        Dim tabControls As New List(Of BDETabManager.WawiTabControl) From {
            New BDETabManager.WawiTabControl(BDETabManager.TabLocation.Left, tabctrlLeft, ribbon),
            New BDETabManager.WawiTabControl(BDETabManager.TabLocation.Right, tabctrlRight, ribbon)}
        tabManager = New BDETabManager(Me, tabControls, splitterVertical)
    End Sub

    ''' <summary>Tablet mode gives the page the room: ribbon minimised, navigation collapsed.</summary>
    Public Sub toggleTabletMode(isTabletMode As Boolean)
        ribbon.IsMinimized = isTabletMode
        GridLeftNavigation.Visibility = If(isTabletMode, Visibility.Collapsed, Visibility.Visible)
    End Sub

    Public Function CreateTabContent(tag As String, Optional objectToSet As BaseClassData = Nothing) As TabItem Implements IfrmMain.CreateTabContent
        Return tabManager.CreateTabContent(tag, objectToSet)
    End Function

    Public Function openTabPage(obj As BaseClassData, Optional tabTag As String = Nothing) As TabItem Implements IfrmMain.openTabPage
        Return tabManager.openTabPage(obj, tabTag)
    End Function
End Class
