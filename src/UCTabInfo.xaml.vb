' Fills an information tab with the current user, operating system, product, version, database
' state and clock difference to the database server, and lets the user copy or mail that text.
' Loading the control leads to refreshContent, which the ACL initialization event may trigger
' again later; refreshContent always moves itself onto the UI thread before touching any label.
' Ribbon clicks come in through HandleRibbonButtonEvent and are passed on to the tab's own buttons
' or to refreshContent. The copy and mail actions both build their text with displayedData, which
' reads the labels refreshContent has filled, so a refresh must happen first for the text to be
' current.
Option Explicit On
Option Infer Off

Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports RBControl
''' <summary>
''' Interaction logic for UCTabInfo.xaml
''' </summary>
Partial Public Class UCTabInfo

    Inherits L0BasicTabContent
    ''' <summary>
    ''' Returns Nothing; every lookup in this class uses ObjectCreationManager.defaultRootNameSpace
    ''' instead.
    ''' </summary>
    Public Overrides ReadOnly Property L0RootNameSpace As String = Nothing

    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' While the ACL is not yet initialized, refreshContent runs once now to show the placeholder
    ''' and again when ACLInitialized fires. That event may come from another thread, which
    ''' refreshContent handles. The handler is added once and removes itself when it has run.
    ''' </summary>
    Private Sub Me_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If ACLs.ACLManager.isACLInitialized(ObjectCreationManager.defaultRootNameSpace) Then
            Me.refreshContent()
        Else
            ' Loaded can fire more than once, for example when the control is taken out of the
            ' visual tree and put back. Removing first keeps a single subscription, and removing a
            ' handler that is not attached does nothing.
            RemoveHandler ACLs.ACLManager.ACLInitialized, AddressOf ACLManager_ACLInitialized
            AddHandler ACLs.ACLManager.ACLInitialized, AddressOf ACLManager_ACLInitialized
            refreshContent()
        End If
    End Sub

    Private Sub ACLManager_ACLInitialized(rootNameSpace As String)
        RemoveHandler ACLs.ACLManager.ACLInitialized, AddressOf ACLManager_ACLInitialized
        refreshContent()
    End Sub

    Protected Overrides Sub refreshContent()
        ' Threadübergreifende Operation gefunden:
        ' Ungültiger zugriff auf ein Element, das nicht der
        ' Thread ist, der das Element erstellt hat:
        '   bspw. WPF Elemente
        '   bspw. Zugriff auf GUI Element aus einem Backgroundworker
        If Not Dispatcher.CheckAccess Then ' Wir befinden uns nicht im Thread der Elemente?
            Try
                ' Invoke blocks until refreshContent has run again on the UI thread, where
                ' CheckAccess is true and the Else branch does the work. An interrupted wait
                ' simply ends the refresh.
                Dispatcher.Invoke(New loadGUIContextDelegate(AddressOf refreshContent),
                                  Windows.Threading.DispatcherPriority.Normal)
            Catch ex As Threading.ThreadInterruptedException
                ' Abgebrochen
                Exit Sub
            End Try

        Else ' Wir befinden uns im Thread der Elemente
            Try

                ' Each visible refresh switches the tab control back to the license page.
                If tbctrlMain.IsVisible Then
                    tbctrlMain.SelectedItem = tabLicenseInfo
                End If

                Dim currentRootNameSpace As String = ObjectCreationManager.defaultRootNameSpace
                ' Username
                If ACLs.ACLManager.isACLInitialized(currentRootNameSpace) Then
                    Dim currentUser As ACLs.Users = ACLs.ACLManager.getCurrentUser(currentRootNameSpace)
                    lblUsername.Content = currentUser.userInfo
                Else
                    lblUsername.Content = "<Nicht initialisiert> (erneut öffnen)"
                End If
                ' OS
                lblOS.Content = My.Computer.Info.OSFullName & " " & My.Computer.Info.OSPlatform & " - " & My.Computer.Info.OSVersion
                ' Versionen
                lblProductData.Content = My.Application.Info.ProductName.ToString & " " & My.Application.Info.Trademark.ToString &
                    " | " & My.Application.Info.CompanyName.ToString & " | " & System.Environment.NewLine &
                    My.Application.Info.Copyright.ToString
                lblVersion.Content = My.Application.Info.Version.ToString
                ' DB + Servertime
                Dim currentConfig As IConfig = Configs.ConfigManager.getConfig(currentRootNameSpace)
                ' The online check and the time difference are fetched on every refresh, so a
                ' refresh can take as long as these database calls do.
                Dim isOnline As Boolean = DBs.DataBaseManager.isDBOnline(currentConfig.IWiWaConnectionString)
                Dim serverTimeDifferenceInSeconds As Integer = DBs.DataBaseManager.getServerTimeDifferenceInSeconds(currentRootNameSpace)
                Dim strServerTimeDifference As String
                lblServertime.Foreground = Windows.Media.Brushes.Black
                ' Offline shows "-". A difference of 0 or 1 shows the local time with
                ' "(synchron)". For 300 seconds the minutes branch gives Math.Round(300/60) = "5
                ' Minuten". For 45 seconds the result is "45 Sekunden". The black foreground is
                ' reset on every refresh before either red branch sets it.
                If Not isOnline _
                    OrElse Information.IsNothing(serverTimeDifferenceInSeconds) Then
                    strServerTimeDifference = "-"
                ElseIf serverTimeDifferenceInSeconds <= 1 Then
                    Dim currentTime As DateTime = Date.Now
                    currentTime = currentTime.ToLocalTime
                    strServerTimeDifference = currentTime.ToString & " (synchron)"
                ElseIf serverTimeDifferenceInSeconds > 120 Then
                    lblServertime.Foreground = GlobalBrushes.Wiwamed.Text.Invalid
                    strServerTimeDifference = "Zeitdifferenz: " & Math.Round(Math.Abs(serverTimeDifferenceInSeconds / 60)) & " Minuten"
                Else
                    lblServertime.Foreground = GlobalBrushes.Wiwamed.Text.Invalid
                    strServerTimeDifference = "Zeitdifferenz: " & Math.Round(Math.Abs(serverTimeDifferenceInSeconds)) & " Sekunden"
                End If
                lblDatabase.Content = DBs.DataBaseManager.DBName(currentConfig.IWiWaConnectionString) & " (" & If(isOnline, "online", "offline") & ") "
                lblServertime.Content = strServerTimeDifference
            Catch ex As Exception
                ' The labels keep whatever they were given before the failure, so the tab can show
                ' partly updated data.
                LogManager.logError(ex, "Failed to refresh Tab Info", True, False)
            End Try
        End If
    End Sub

    Private Sub grpKeyCombos_loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grpKeyCombos.Loaded
        ' The legend is built only once, even though Loaded can fire again.
        If Information.IsNothing(grpKeyCombos.Child) Then
            grpKeyCombos.Child = L0BasicTabContent.generateKeyComboInfoLegend()
        End If
    End Sub

    Public Sub HandleRibbonButtonEvent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Sender is late bound here, so a sender without Tag or Name properties raises an error at
        ' run time. Buttons with an empty Tag are ignored completely.
        If Not Information.IsNothing(sender) _
            AndAlso Not String.IsNullOrEmpty(CStr(sender.tag)) _
            Then
            ' Both sides are uppercased, so the name match ignores case.
            Dim btnName As String = sender.Name.ToString.ToUpper
            If btnName = "rbbtnMailInfo".ToUpper Then
                pressButton(btnMailInfo)
            ElseIf btnName = "rbbtnCopyInfo".ToUpper Then
                pressButton(btnCopyInfo)
            End If
            ' This type check runs separately from the name check, so one button could trigger
            ' both a forwarded click and a refresh.
            If TypeOf sender Is RibbonButtonWiWaMed _
                AndAlso DirectCast(sender, RibbonButtonWiWaMed).RibbonButtonType = ButtonTypeWiwamed.Refresh Then
                refreshContent()
            ElseIf TypeOf sender Is RibbonButtonWiWaMed _
                AndAlso DirectCast(sender, RibbonButtonWiWaMed).RibbonButtonType = ButtonTypeWiwamed.IwiwaDocumentation Then
                OpenWebsiteCommand.OpenWebsite("http://software.vendor.example/WiWaMedNG_Benutzerhandbuch.pdf")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Walks gridInfo's children in layout order. A label tagged "Key" adds a bold prefix without a
    ''' line break, and the value label after it ends the line. For example, Key "Version" followed
    ''' by "1.2.3" gives " &lt;b&gt;Version: &lt;/b&gt;1.2.3" plus lineBreak. Every label inside a
    ''' StackPanel becomes its own line.
    ''' </summary>
    Private ReadOnly Property displayedData(Optional ByVal lineBreak As String = Nothing) As String
        Get
            ' Nothing or an empty string falls back to Environment.NewLine.
            If String.IsNullOrEmpty(lineBreak) Then
                lineBreak = System.Environment.NewLine
            End If
            Dim strData As String = ""
            For Each gridContent As Object In gridInfo.Children
                If TypeOf gridContent Is Label Then
                    If CType(gridContent, Label).Tag = "Key" Then
                        strData &= " <b>" & CType(gridContent, Label).Content & ": </b>"
                    Else
                        strData &= gridContent.Content & lineBreak
                    End If
                ElseIf TypeOf gridContent Is StackPanel Then
                    For Each gridPanelContent As Object In CType(gridContent, StackPanel).Children
                        If TypeOf gridPanelContent Is Label Then
                            strData &= gridPanelContent.Content & lineBreak
                        End If
                    Next
                End If
            Next
            Return strData
        End Get
    End Property

    Private Sub btnCopyInfo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The copied text keeps the <b> markup, because the same builder serves the HTML mail.
        My.Computer.Clipboard.SetText(displayedData)
        LogManager.logInfoMessageBox("Die Informationen zur Software wurden in die Zwischenablage kopiert:" & System.Environment.NewLine &
                                     displayedData, "Info", True, True)
    End Sub

    Private Sub btnMailInfo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' The subject adds the user info when the ACL is ready and otherwise only the machine
            ' name.
            Dim strSubject As String = "QualaLia - Example Software GmbH - Versionsinformationen "
            If ACLs.ACLManager.isACLInitialized(ObjectCreationManager.defaultRootNameSpace) Then
                Dim currentUser As ACLs.Users = ACLs.ACLManager.getCurrentUser(ObjectCreationManager.defaultRootNameSpace)
                strSubject &= currentUser.userInfo & " - " & My.Computer.Name
            Else
                strSubject &= My.Computer.Name
            End If
            ' The line break combines an HTML break with a newline, so the body lays out as HTML
            ' and its source still reads line by line.
            Dim mailBody As String = " <br />Versionsinformationen für " & My.Computer.Name & ": <br /><br />" &
            Me.displayedData("<br/> " & System.Environment.NewLine)
            HelperClasses.MailAndFaxHelper.CreateMail(Nothing, Nothing, Nothing, strSubject, CStr(SystemOptionsManager.MailAddressVELNEVIA), mailBody, True, False, True)
        Catch ex As Exception
            LogManager.logError(ex, "Failed to create Mail", True, False)
        End Try
    End Sub

    Private Sub btnManualUpdateCheck_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnManualUpdateCheck.Click
        ' Opens the update tab by its resource tag. Nothing in this class enables the button
        ' again, so it stays disabled for the rest of this control's life.
        openRelatedTabPageByTag(GlobalWindow, ACLs.ACLResource.TagResource.RbUpdate.ToString, Nothing)
        btnManualUpdateCheck.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Has the same parameterless signature as refreshContent, so Dispatcher.Invoke can call
    ''' refreshContent through it.
    ''' </summary>
    Private Delegate Sub loadGUIContextDelegate()

End Class ' UCTabInfo
