Imports System.Windows
Imports RBControl

''' <summary>
''' The update page: the running version and the newer one that the update check found.
''' </summary>
Public Class UCTabUpdate
    Inherits L0BasicTabContent

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        refreshContent()
    End Sub

    Protected Overrides Sub refreshContent()
        lblRunningVersion.Content = My.Application.Info.Version.ToString
        lblNewestVersion.Content = If(AutoUpdater.NewestVersion Is Nothing, "-", AutoUpdater.NewestVersion.ToString)
    End Sub
End Class
