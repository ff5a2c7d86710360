' Runs a tab where a user signs in with a typed token, picks a workspace, clocks in, starts and
' ends paid or unpaid pauses, books produced and scrap amounts against open project positions,
' clocks out, and approves pending scrap. Shared state is the signed-in user held in baseObject
' (read through baseUser) and the lazily loaded, cached list of scrap rows awaiting approval.
' resetForm clears both, cancels pending edits and returns to user selection; the clock, pause and
' commit actions all call it after saving. The first visible load calls resetForm, then
' TabReloaded, which rebuilds the project grids for the chosen workspace; toggleButtons then
' derives button states from the user's clock-in, pause and forgotten clock-out flags. Booking
' runs in order: startBookProjects opens the clock-out tab, addProjectBooking collects unsaved
' bookings on the working time, and commitBookProjects sets end times and saves all touched
' objects in one SaveObjects call.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports RBControl

Public Class UCTabBDE
#Region "Variables"
    ''' <summary>
    ''' Set after the first visible Loaded event, so the grid height and resetForm run only once;
    ''' later Loaded events only reload the tab.
    ''' </summary>
    Private _isDataInitialized As Boolean = False
#End Region
    ''' <summary>
    ''' Queries once, on first read, for project working times whose scrap amount is above zero and
    ''' whose approved scrap is still NULL, and caches the result. editScrapAmount and
    ''' commitScrapAmount depend on getting this same cached instance, because the edits made in one
    ''' are saved by the other. Callers never get Nothing.
    ''' </summary>
    Private ReadOnly Property scrapApprovalList As List(Of CustomerProgramming.QualaLia.ProjectWorkingTime)
        Get
            If IsNothing(_scrapApprovalPositions) Then
                _scrapApprovalPositions = ObjectCreationManager.getListByFilter("approvedScrapAmount is NULL AND scrapAmount > 0", GetType(RBControl.CustomerProgramming.QualaLia.ProjectWorkingTime), Configs.QualaLiaConfig.RootNameSpace).Cast(Of CustomerProgramming.QualaLia.ProjectWorkingTime).ToList
            End If
            If IsNothing(_scrapApprovalPositions) Then
                _scrapApprovalPositions = New List(Of CustomerProgramming.QualaLia.ProjectWorkingTime)
            End If
            Return _scrapApprovalPositions
        End Get
    End Property
    ''' <summary>
    ''' Nothing means the scrap rows are not loaded yet; resetForm sets it back to Nothing, so the
    ''' next read queries again.
    ''' </summary>
    Private _scrapApprovalPositions As List(Of CustomerProgramming.QualaLia.ProjectWorkingTime)
    ''' <summary>
    ''' Reading this runs the scrap query when the cache is empty. toggleButtons uses it to decide
    ''' whether the scrap confirm button is shown.
    ''' </summary>
    Private ReadOnly Property scrapApprovalNeeded As Boolean
        Get
            Return scrapApprovalList.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(ACLs.Users)
        End Get
    End Property
    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return Configs.QualaLiaConfig.RootNameSpace
        End Get
    End Property
    ''' <summary>
    ''' The base class gets an empty grid list for overview edit mode, so it has no grids here to
    ''' switch into edit mode.
    ''' </summary>
    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            Return New List(Of Grid)
        End Get
    End Property

    ''' <summary>
    ''' Backing collection for the project grids. ReSetOverview and TabReloaded replace it with a
    ''' new instance, so each grid bound to it must have its ItemsSource set again after a
    ''' replacement.
    ''' </summary>
    Public Property dgvOverView As New ObservableCollection(Of BaseClassData)

    ''' <summary>
    ''' Loaded can fire again whenever the tab is re-attached. Hidden loads are skipped. Because
    ''' resetForm runs only on the first visible load, later loads keep the signed-in user and any
    ''' pending bookings.
    ''' </summary>
    Private Sub UCTabBDE_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If IsVisible Then
            If Not _isDataInitialized Then
                If Not IsNothing(GlobalWindow) AndAlso CType(GlobalWindow, Window).Height < 800 Then
                    dgProjPositions.MaxHeight = 600
                Else
                    dgProjPositions.MaxHeight = 600
                End If
                resetForm()
                _isDataInitialized = True
            End If
            TabReloaded()
        End If
    End Sub
    Public Delegate Sub reSetOverviewDelegate(dgvOverView As List(Of BaseClassData))
    ''' <summary>
    ''' When called off the UI thread, it calls itself again through Dispatcher.Invoke; an
    ''' interrupted wait is swallowed and the grid is left as it was. On the UI thread it wraps the
    ''' list in a new collection, binds dgOverview to it and selects the first row.
    ''' </summary>
    Public Overloads Sub ReSetOverview(objectList As List(Of BaseClassData))
        If Not Dispatcher.CheckAccess Then
            Try
                Dispatcher.Invoke(New reSetOverviewDelegate(AddressOf ReSetOverview), New Object() {objectList})
            Catch ex As ThreadInterruptedException
            End Try
        Else
            If Not IsNothing(dgOverview) Then
                dgvOverView = New ObservableCollection(Of BaseClassData)(objectList)
                dgOverview.ItemsSource = dgvOverView
                dgOverview.SelectedIndex = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' After the base refresh, the button states are derived again from the current user.
    ''' </summary>
    Protected Overrides Sub refreshContent()
        MyBase.refreshContent()

        toggleButtons()
    End Sub

    ''' <summary>
    ''' Has no filter step of its own; the workspace filter is applied inside TabReloaded.
    ''' </summary>
    Public Overrides Sub ActualizeFilter()
    End Sub
    ''' <summary>
    ''' Each read returns a new Button that is not part of this control's layout.
    ''' </summary>
    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return New Button
        End Get
    End Property
    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return New Button
        End Get
    End Property
    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return New Button
        End Get
    End Property
    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return txtSelectUser
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no row is selected or the selected row is not a ProjectPosition, so callers
    ''' only need to check for Nothing.
    ''' </summary>
    Private ReadOnly Property selectedProjectPos As CustomerProgramming.QualaLia.ProjectPosition
        Get
            If Not IsNothing(dgProjPositions.SelectedItem) AndAlso TypeOf (dgProjPositions.SelectedItem) Is CustomerProgramming.QualaLia.ProjectPosition Then
                Return dgProjPositions.SelectedItem
            Else
                Return Nothing
            End If

        End Get
    End Property
    ''' <summary>
    ''' A clocked-in user's stored workspace takes precedence over the combo box, so pause and
    ''' booking actions keep the workspace of the open working time. Otherwise the combo box choice
    ''' is used, or Nothing when neither exists.
    ''' </summary>
    Private ReadOnly Property selectedWorkspace As Dictionary
        Get
            If Not IsNothing(baseUser) AndAlso baseUser.isClockedIn Then
                Return baseUser.currentWorkspace
            ElseIf Not IsNothing(cboxSelectWorkspace.SelectedItem) Then
                Return cboxSelectWorkspace.SelectedItem
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Typed view of baseObject, which selectBaseUserFromTextToken sets and resetForm clears. It is
    ''' Nothing when no user is signed in or baseObject holds another type, and almost every action
    ''' checks for that first.
    ''' </summary>
    Private ReadOnly Property baseUser As CustomerProgramming.QualaLia.BDEUser
        Get
            If Not IsNothing(baseObject) AndAlso TypeOf (baseObject) Is CustomerProgramming.QualaLia.BDEUser Then
                Return baseObject
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Rebuilds the project and position grids. The queried project list is filtered again in
    ''' memory to keep only projects that are not closed, are started and are not fully exported.
    ''' When a Dictionary workspace is selected, only projects that list it among their current
    ''' workspaces remain. Any failure is logged and the grids keep their previous content.
    ''' </summary>
    Public Overrides Sub TabReloaded()
        Try
            Dim projectList = ObjectCreationManager.getListByFilter("false", "closed", GetType(CustomerProgramming.QualaLia.Project), RootNameSpace, True).Cast(Of CustomerProgramming.QualaLia.Project).ToList
            projectList = projectList.FindAll(Function(x) Not x.closed AndAlso Not x.notStarted AndAlso Not x.fullyExported)

            If Not IsNothing(cboxSelectWorkspace.SelectedItem) AndAlso TypeOf (cboxSelectWorkspace.SelectedItem) Is RBControl.Dictionary Then
                projectList = projectList.FindAll(Function(x) x.currentWorkspaces.Contains(cboxSelectWorkspace.SelectedItem))
            End If
            ' dgOverview gets the unsorted list. The next line builds a separate collection for
            ' the other two grids, ordered by closed (False first) and then by dueTo.
            ReSetOverview(projectList.Cast(Of BaseClassData).ToList)
            dgvOverView = New ObservableCollection(Of BaseClassData)(dgvOverView.Cast(Of CustomerProgramming.QualaLia.Project).ToList.OrderBy(Function(x) x.closed).ThenBy(Function(x) x.dueTo).Cast(Of BaseClassData).ToList)
            Dim projectPosList As New List(Of CustomerProgramming.QualaLia.ProjectPosition)
            For Each projectObj In projectList
                For Each projectPosObj In projectObj.projectPositions
                    ' Object.Equals also matches two Nothing values. So with no workspace
                    ' selected, only positions that have no workspace are offered.
                    If Object.Equals(projectPosObj.workspace, cboxSelectWorkspace.SelectedItem) Then
                        ' Example: a position with targetAmount 100 and amount 40 is listed, and
                        ' at amount 100 it drops out. An amount above the target also differs, so
                        ' such a position stays listed.
                        If Not projectPosObj.cancellation AndAlso projectPosObj.amount <> projectPosObj.targetAmount Then
                            'Only positions which are (partly) unfinished shall be selectable by editing
                            projectPosList.Add(projectPosObj)
                        End If
                    End If
                Next
            Next
            dgProjPositions.ItemsSource = projectPosList


            dgReadOnlyProjects.ItemsSource = dgvOverView
            dgProjects.ItemsSource = dgvOverView
            dgReadOnlyProjects.SelectedIndex = 0

            ' Called after the ItemsSource assignments, so the scrap button check and the buttons
            ' match the reloaded state.
            toggleButtons()

            LogManager.logDebug("BDE tab reloaded", True, Nothing)
        Catch ex As Exception
            LogManager.logError(ex, "Failed to sort projectlist", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets each listed control from baseUser. With no user, the token box and the workspace combo
    ''' box are enabled and every action button here is collapsed. Reading scrapApprovalNeeded may
    ''' run the scrap query.
    ''' </summary>
    Private Sub toggleButtons()
        txtSelectUser.IsEnabled = IsNothing(baseUser)

        BtnClockIn.Visibility = If(Not IsNothing(baseUser) AndAlso Not baseUser.isClockedIn, Visibility.Visible, Visibility.Collapsed)
        ' Clock-in is visible to any signed-in user who is not clocked in. It is enabled only when
        ' a workspace is known and no forgotten clock-out is pending; a forgotten clock-out is
        ' handled through BtnBookForgottenProjects.
        BtnClockIn.IsEnabled = Not IsNothing(selectedWorkspace) AndAlso Not IsNothing(baseUser) AndAlso Not baseUser.forgotClockOut
        BtnConfirmScrapAmount.Visibility = If(scrapApprovalNeeded AndAlso Not IsNothing(baseUser) AndAlso baseUser.canConfirmScrapAmount, Visibility.Visible, Visibility.Collapsed)

        BtnBookProjects.Visibility = If(Not IsNothing(baseUser) AndAlso baseUser.isClockedIn, Visibility.Visible, Visibility.Collapsed)
        BtnBookForgottenProjects.Visibility = If(Not IsNothing(baseUser) AndAlso baseUser.forgotClockOut, Visibility.Visible, Visibility.Collapsed)


        ' Both pause buttons appear only while clocked in and not paused, and the end-pause button
        ' only while paused, so a pause can never be started on top of another.
        BtnClockPausePaid.Visibility = If(Not IsNothing(baseUser) AndAlso baseUser.isClockedIn AndAlso Not baseUser.isInPause, Visibility.Visible, Visibility.Collapsed)
        BtnClockPauseUnpaid.Visibility = If(Not IsNothing(baseUser) AndAlso baseUser.isClockedIn AndAlso Not baseUser.isInPause, Visibility.Visible, Visibility.Collapsed)
        BtnEndPause.Visibility = If(Not IsNothing(baseUser) AndAlso baseUser.isClockedIn AndAlso baseUser.isInPause, Visibility.Visible, Visibility.Collapsed)
        ' The caption follows the open working time: when its paidPause is set, the button ends
        ' the other activity rather than the pause.
        BtnEndPause.Content = If(Not IsNothing(baseUser) AndAlso Not IsNothing(baseUser.currentWorkingTime) AndAlso baseUser.currentWorkingTime.paidPause, "Andere Tätigkeit beenden", "Pause beenden")


        ' The workspace is locked while clocked in, because selectedWorkspace uses the stored
        ' workspace then anyway.
        cboxSelectWorkspace.IsEnabled = IsNothing(baseUser) OrElse Not baseUser.isClockedIn

        BtnCancel.Visibility = If(Not IsNothing(baseUser), Visibility.Visible, Visibility.Collapsed)
    End Sub
    ''' <summary>
    ''' The base class handles the event first. If it did not, a ribbon button is marked handled and
    ''' then set back to unhandled, since the Select has no cases, and the Select on tag has no
    ''' cases either. The last line then marks every event that reaches it as handled.
    ''' </summary>
    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            MyBase.HandleRibbonButtonEvent(sender, e)
            If e.Handled Then Exit Sub
            If Not IsNothing(sender) AndAlso TypeOf (sender) Is RibbonButtonDranoLor Then
                Dim RibbonButton As RibbonButtonDranoLor = sender
                e.Handled = True
                Select Case RibbonButton.RibbonButtonType

                    Case Else
                        e.Handled = False

                End Select
            End If

            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then
                Select Case sender.tag
                End Select
            End If
            e.Handled = True

        Catch ex As Exception
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Enter starts a lookup only once the token has at least four characters; a shorter token lets
    ''' Enter pass on unhandled.
    ''' </summary>
    Private Sub txtSelectUser_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If txtSelectUser.Password.Length >= 4 AndAlso e.Key = Key.Enter Then
            selectBaseUserFromTextToken()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter moves from the amount box to the scrap box only when an amount has been typed, so the
    ''' two boxes are filled in that order.
    ''' </summary>
    Private Sub txtProjBookingPosAmount_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter AndAlso txtProjBookingPosAmount.Text.Length > 0 Then
            txtProjBookingPosScrapAmount.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Enter with a scrap amount present adds the booking. Handled keeps the Enter from reaching
    ''' other handlers.
    ''' </summary>
    Private Sub txtProjBookingPosScrapAmount_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If txtProjBookingPosScrapAmount.Text.Length >= 0 AndAlso e.Key = Key.Enter AndAlso txtProjBookingPosScrapAmount.Text.Length > 0 Then
            e.Handled = True
            addProjectBooking()
        End If
    End Sub

    ''' <summary>
    ''' Looks up users by the typed token. Single quotes are doubled so the token stays inside the
    ''' filter's string literal. Exactly one match signs the user in. Zero or several matches log
    ''' the count and clear the token, the user and the name label, so a token shared by several
    ''' users signs no one in.
    ''' </summary>
    Private Sub selectBaseUserFromTextToken()
        Dim userList = ObjectCreationManager.getListByFilter("loginToken ='" & txtSelectUser.Password.Replace("'", "''") & "'", GetType(CustomerProgramming.QualaLia.BDEUser), RootNameSpace).Cast(Of CustomerProgramming.QualaLia.BDEUser).ToList
        If userList.Count = 1 Then
            baseObject = userList.First
            lblLoginUserName.Content = baseUser.abbreviatedName
            ' Setting SelectedItem raises cboxSelectWorkspace_SelectionChanged, which reloads the
            ' grids for that workspace: the current one when clocked in, the forgotten working
            ' time's one when a clock-out was forgotten. Otherwise focus moves to the combo box so
            ' a workspace can be picked.
            If baseUser.isClockedIn Then
                cboxSelectWorkspace.SelectedItem = baseUser.currentWorkspace
            ElseIf baseUser.forgotClockOut Then
                cboxSelectWorkspace.SelectedItem = baseUser.forgottenWorkingTime.workspace
            Else
                cboxSelectWorkspace.Focus()
            End If
            toggleButtons()
        Else
            LogManager.logInfo(userList.Count & " Benutzer mit diesem Token  gefunden.", True, False)
            txtSelectUser.Password = ""
            baseObject = Nothing
            lblLoginUserName.Content = ""
        End If
    End Sub

    ''' <summary>
    ''' With no key mappings loaded, every key is ignored here, including Escape. Keys that
    ''' findKeyType maps to print, print preview, search or export are not passed to the base.
    ''' Unmapped keys reach the base only when they are Escape, and every other mapped key is passed
    ''' on.
    ''' </summary>
    Public Overrides Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If IsNothing(L0BasicTabContent.keysAndTooltips) OrElse L0BasicTabContent.keysAndTooltips.Count = 0 Then
        Else
            Dim KeyType As ButtonTypeDranolor = findKeyType(e)
            Select Case KeyType
                Case ButtonTypeDranolor.UNKNOWN
                    Select Case e.Key
                        Case Key.Escape
                            MyBase.GlobalKeyPress(sender, e)
                    End Select
                Case ButtonTypeDranolor.PRINT, ButtonTypeDranolor.PRINTPREVIEW, ButtonTypeDranolor.SEARCH, ButtonTypeDranolor.EXPORT
                Case Else
                    MyBase.GlobalKeyPress(sender, e)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Picking a workspace before anyone is signed in tries the typed token as a sign-in, so Enter
    ''' is not required first. The tab reloads on every change. That includes resetForm setting
    ''' SelectedItem to Nothing, which also lands here.
    ''' </summary>
    Private Sub cboxSelectWorkspace_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxSelectWorkspace.SelectionChanged
        If IsNothing(baseUser) AndAlso Not IsNothing(cboxSelectWorkspace.SelectedItem) Then
            If Not String.IsNullOrEmpty(txtSelectUser.Password) Then
                selectBaseUserFromTextToken()
                If IsNothing(baseUser) Then LogManager.logInfo("Kein Benutzer ausgewählt.", True, False)
            Else
                LogManager.logInfo("Sie müssen einen Benutzer auswählen.", True, False)
            End If
        End If
        TabReloaded()
    End Sub

    Private Sub dgProjects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgProjects.SelectionChanged

    End Sub

    ''' <summary>
    ''' Fills the info label and both internal description boxes from the chosen position.
    ''' addProjectBooking later writes back whatever text is left in those boxes. The production
    ''' notice is shown only when the article has the extra field table, the field exists and its
    ''' value is not DBNull; otherwise the box is cleared.
    ''' </summary>
    Private Sub dgProjPositions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgProjPositions.SelectionChanged
        If Not IsNothing(selectedProjectPos) Then
            lblSelectProjectPosInfo.Content = selectedProjectPos.project.translatedFullDocumentName & ", Position " & selectedProjectPos.position & " - " & selectedProjectPos.description
            txtProjBookingArticleInternalDesc.Text = selectedProjectPos.project.articleProp.internalDescription
            txtProjBookingPosInternalDesc.Text = selectedProjectPos.internalDescription

            If selectedProjectPos.project.articleProp.extraFieldTableAvailable AndAlso selectedProjectPos.project.articleProp.extraFieldAvailable("ProductionNotice") AndAlso Not IsDBNull(selectedProjectPos.project.articleProp.extraFieldRow("ProductionNotice")) Then
                txtProjBookingArticleProductionNotice.Text = selectedProjectPos.project.articleProp.extraFieldRow("ProductionNotice")
            Else
                txtProjBookingArticleProductionNotice.Text = ""
            End If
        Else
            lblSelectProjectPosInfo.Content = "Kein Projekt ausgewählt"
            txtProjBookingArticleInternalDesc.Text = ""
            txtProjBookingPosInternalDesc.Text = ""
            txtProjBookingArticleProductionNotice.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' Creates a working time starting now in the selected workspace and saves it. A Save result
    ''' with a value counts as success; otherwise the edit is cancelled. In both cases the user's
    ''' working times are refreshed and resetForm signs the user out of the tab.
    ''' </summary>
    Private Sub clockIn()
        If Not IsNothing(baseUser) AndAlso Not baseUser.isClockedIn AndAlso Not IsNothing(selectedWorkspace) Then
            Dim workingTime As New CustomerProgramming.QualaLia.WorkingTime(True)
            workingTime.BeginEdit(workingTime)
            workingTime.bdeUser = baseUser
            workingTime.startTime = DateTime.Now
            workingTime.workspace = selectedWorkspace
            If workingTime.Save.HasValue Then
                LogManager.logInfo(baseUser.fullName & " eingestempelt um " & workingTime.startTime.ToString("HH:mm"), True, True)
            Else
                workingTime.CancelEdit(workingTime)
            End If
            baseUser.refreshWorkingTimes()
            resetForm()
        End If
    End Sub
    ''' <summary>
    ''' Both pause buttons use this handler, and the sender decides the type: pauseType 1 for the
    ''' paid button, 0 otherwise. A pause is a child working time of the current one. It is created
    ''' only when the current working time has no parent, so pauses never nest.
    ''' </summary>
    Private Sub clockPause(sender As Object, e As RoutedEventArgs)
        Dim isPaid = Object.Equals(sender, BtnClockPausePaid)
        If Not IsNothing(baseUser) AndAlso baseUser.isClockedIn AndAlso Not IsNothing(baseUser.currentWorkingTime) AndAlso IsNothing(baseUser.currentWorkingTime.parentWorkingTime) Then
            Dim workingTime As New CustomerProgramming.QualaLia.WorkingTime(True)
            workingTime.BeginEdit(workingTime)
            workingTime.bdeUser = baseUser
            workingTime.parentWorkingTime = baseUser.currentWorkingTime
            workingTime.workspace = workingTime.parentWorkingTime.workspace
            workingTime.startTime = DateTime.Now
            Dim list = ObjectType.getTypeListForTypeGroup("WorkingTime", Nothing, False)
            If isPaid Then
                workingTime.pauseType = 1
            Else
                workingTime.pauseType = 0
            End If
            If workingTime.Save.HasValue Then
                LogManager.logInfo(baseUser.fullName & ": " & If(workingTime.paidPause, "Andere Tätigkeit", "Pause") & " gestempelt um " & workingTime.startTime.ToString("HH:mm"), True, True)
            Else
                workingTime.CancelEdit(workingTime)
            End If
            baseUser.refreshWorkingTimes()
            resetForm()
        End If
    End Sub
    ''' <summary>
    ''' Ends the open pause by setting its end time to now and saving it. The success message is
    ''' logged when the parent working time is not in edit mode, or when it is and its own save
    ''' succeeds.
    ''' </summary>
    Private Sub clockOutPause()
        If Not IsNothing(baseUser) AndAlso baseUser.isClockedIn AndAlso baseUser.isInPause Then
            Dim workingTime = baseUser.currentWorkingTime
            workingTime.BeginEdit(workingTime)
            workingTime.endTime = DateTime.Now
            If Not workingTime.isModified Then
                ' Only logs. The save below is still attempted.
                LogManager.logDebug(workingTime.translatedDocumentName & " WAS NOT MODIFIED -> clockOutPause won't save.", True, Nothing)
            End If
            If workingTime.Save.HasValue Then
                If Not workingTime.parentWorkingTime.editMode OrElse workingTime.parentWorkingTime.Save.HasValue Then LogManager.logInfo(baseUser.fullName & ": " & If(workingTime.paidPause, "Andere Tätigkeit", "Pause") & "  beendet um " & workingTime.endTime.Value.ToString("HH:mm"), True, True)
            Else
                workingTime.CancelEdit(workingTime)
            End If
            resetForm()
        End If
    End Sub
    ''' <summary>
    ''' Opens the clock-out tab for one of two cases. For a normal clock-out, commitBookProjects
    ''' takes the end time as now. For a forgotten clock-out, the end time box is shown and enabled,
    ''' because commit then needs a typed time. The booking grid starts empty, and the start time
    ''' shows the forgotten working time's start, else the current one's.
    ''' </summary>
    Private Sub startBookProjects()
        If Not IsNothing(baseUser) Then
            LogManager.logDebug("Starting to book projects for " & baseUser.translatedDocumentName, True, Nothing)
            tabBDEClockOut.Visibility = Visibility.Visible
            tabBDEClockOut.IsSelected = True
            tabBDESelectUser.Visibility = Visibility.Collapsed
            txtProjBookingEndTime.IsEnabled = baseUser.forgotClockOut
            dgProjectPosBookings.ItemsSource = Nothing
            If baseUser.forgotClockOut Then
                lblBookProjects.Content = baseUser.fullName & ": Arbeitszeit im Bereich " & baseUser.forgottenWorkingTime.workspace.value & " nachbuchen"
                ' The workspace is filled only if none is picked. Through SelectionChanged, this
                ' makes the position grid show the forgotten working time's workspace.
                If IsNothing(cboxSelectWorkspace.SelectedItem) Then cboxSelectWorkspace.SelectedItem = baseUser.forgottenWorkingTime.workspace
            Else
                lblBookProjects.Content = baseUser.fullName & ": Arbeitszeit im Bereich " & baseUser.currentWorkspace.value & "  buchen"
            End If
            lblProjBookingEndTime.Visibility = If(baseUser.forgotClockOut, Visibility.Visible, Visibility.Collapsed)
            txtProjBookingEndTime.Visibility = If(baseUser.forgotClockOut, Visibility.Visible, Visibility.Collapsed)
            lblEndTimeInfo.Visibility = If(baseUser.forgotClockOut, Visibility.Visible, Visibility.Collapsed)
            If Not IsNothing(baseUser.forgottenWorkingTime) Then
                txtProjBookingStartTime.Text = baseUser.forgottenWorkingTime.startTime.ToString("dd.MM.yyyy HH:mm")
            ElseIf Not IsNothing(baseUser.currentWorkingTime) Then
                txtProjBookingStartTime.Text = baseUser.currentWorkingTime.startTime.ToString("dd.MM.yyyy HH:mm")
            Else
                txtProjBookingStartTime.Text = ""
            End If
        Else
            MsgBox("Kann Projekte nicht buchen, Benutzer nicht eingestempelt.")
        End If
    End Sub

    ''' <summary>
    ''' Adds or updates one booking for the selected position on the user's working time. Nothing is
    ''' saved here; commitBookProjects saves it. A missing position, amount or scrap amount logs a
    ''' message, focuses the missing box where there is one, and returns without changes. Other
    ''' failures are logged by the catch.
    ''' </summary>
    Private Sub addProjectBooking()
        Try
            If Not IsNothing(baseUser) Then
                Dim projPos = selectedProjectPos
                If IsNothing(projPos) Then
                    LogManager.logInfo("Keine Projektposition ausgewählt.", True, False)
                    Exit Sub
                ElseIf String.IsNullOrEmpty(txtProjBookingPosAmount.Text) Then
                    LogManager.logInfo("Keine Menge eingegeben.", True, False)
                    txtProjBookingPosAmount.Focus()
                    Exit Sub
                ElseIf String.IsNullOrEmpty(txtProjBookingPosScrapAmount.Text) Then
                    LogManager.logInfo("Keine Ausschussmenge eingegeben.", True, False)
                    txtProjBookingPosScrapAmount.Focus()
                    Exit Sub
                End If

                ' The clocked-in working time is preferred; the forgotten one is used only when
                ' not clocked in. Without either, the booking is aborted.
                Dim workingTime As CustomerProgramming.QualaLia.WorkingTime = Nothing
                If baseUser.isClockedIn Then
                    workingTime = baseUser.currentWorkingTime
                ElseIf baseUser.forgotClockOut Then
                    workingTime = baseUser.forgottenWorkingTime
                End If
                If Not IsNothing(workingTime) Then
                    If Not workingTime.editMode Then workingTime.BeginEdit(baseUser)
                Else
                    Throw New Exception("Kann keine Arbeitszeit buchen, 'WorkingTime' Objekt nicht vorhanden.")
                End If
                ' While paused, the current working time is the pause child, so the booking moves
                ' to its parent and every booking lands on the main working time.
                If Not IsNothing(workingTime.parentWorkingTime) Then
                    workingTime = workingTime.parentWorkingTime
                End If
                ' If BeginEdit still leaves the position outside edit mode, the booking stops
                ' before any amount is changed.
                If Not projPos.editMode Then
                    projPos.BeginEdit(baseUser)
                    If Not projPos.editMode Then Throw New Exception("Kann die Projektposition nicht editieren, breche ab.")
                End If

                ' Non-empty description boxes are written to the article and the position and then
                ' cleared, so the next booking does not write the same text again. The article
                ' enters a nested edit tied to the working time.
                If Not String.IsNullOrEmpty(txtProjBookingArticleInternalDesc.Text) Then
                    If Not projPos.project.articleProp.editMode Then projPos.project.articleProp.BeginNestedEdit(workingTime, False, True, False)
                    projPos.project.articleProp.internalDescription = txtProjBookingArticleInternalDesc.Text
                    txtProjBookingArticleInternalDesc.Text = ""
                End If
                If Not String.IsNullOrEmpty(txtProjBookingPosInternalDesc.Text) Then
                    projPos.internalDescription = txtProjBookingPosInternalDesc.Text
                    txtProjBookingPosInternalDesc.Text = ""
                End If


                ' Reuses an existing booking for the same position, so repeated entries update
                ' that booking instead of adding a second one.
                Dim projWorkingTime As CustomerProgramming.QualaLia.ProjectWorkingTime = Nothing
                For Each pwt In workingTime.projectWorkingTimeList
                    If Object.Equals(pwt.projectPosition, projPos) Then
                        LogManager.logInfo("Für Projekt " & projPos.project.headerText & " - " & projPos.description & " wurde bereits eine Projektbuchung eingefügt, diese wurde aktualisiert.", True, False)
                        projWorkingTime = pwt
                    End If
                Next
                If IsNothing(projWorkingTime) Then
                    projWorkingTime = New CustomerProgramming.QualaLia.ProjectWorkingTime
                    projWorkingTime.BeginNestedEdit(baseUser, False, True, False)
                End If
                ' Decimal.Parse uses the current culture. Non-numeric input throws before any amount
                ' is changed, and the catch below logs it.
                projWorkingTime.scrapAmount = Decimal.Parse(txtProjBookingPosScrapAmount.Text)
                ' An updated booking takes its earlier amount back from the position it was added to.
                Dim previousAmount As Decimal = projWorkingTime.amount
                projWorkingTime.amount = Decimal.Parse(txtProjBookingPosAmount.Text)
                ' Example: position amount 40, an earlier booking of 10 here, new input 15. First
                ' 40 − 10 = 30, then 30 + 15 = 45. A new booking has no position yet, so only the
                ' addition applies.
                If Not IsNothing(projWorkingTime.projectPosition) Then projWorkingTime.projectPosition.amount -= previousAmount
                projPos.amount += projWorkingTime.amount
                projWorkingTime.projectPosition = projPos
                projWorkingTime.workingTime = workingTime
                If Not workingTime.projectWorkingTimeList.Contains(projWorkingTime) Then workingTime.projectWorkingTimeList.Add(projWorkingTime)

                ' Clearing ItemsSource first forces the grid to rebind. Only bookings whose ID has
                ' no value are listed.
                dgProjectPosBookings.ItemsSource = Nothing
                dgProjectPosBookings.ItemsSource = workingTime.projectWorkingTimeList.FindAll(Function(x) Not x.ID.HasValue)

                txtProjBookingPosAmount.Text = ""
                txtProjBookingPosScrapAmount.Text = ""
                ' Advances to the next position so several positions can be booked in a row. On
                ' the last row the selection stays where it is.
                If dgProjPositions.SelectedIndex + 1 < dgProjPositions.Items.Count Then

                    dgProjPositions.SelectedIndex = dgProjPositions.SelectedIndex + 1
                    dgProjPositions.UpdateLayout()
                    dgProjPositions.ScrollIntoView(dgProjPositions.SelectedItem)
                End If

                txtProjBookingPosAmount.Focus()
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Projekt-Buchung konnte nicht hinzugefügt werden.", True, False)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the selected booking from its working time's list and takes its amount back from its
    ''' position, reversing addProjectBooking. Example: a position at 45 with a booking of 15
    ''' returns to 30. The grid is then rebound to the bookings whose ID has no value.
    ''' </summary>
    Private Sub removeProjectBooking(sender As Object, e As EventArgs)
        If Not IsNothing(dgProjectPosBookings) AndAlso Not IsNothing(dgProjectPosBookings.SelectedItem) Then
            Dim proWrkTime As CustomerProgramming.QualaLia.ProjectWorkingTime = dgProjectPosBookings.SelectedItem
            If Not IsNothing(proWrkTime.workingTime) AndAlso proWrkTime.workingTime.projectWorkingTimeList.Contains(proWrkTime) Then
                Dim list = proWrkTime.workingTime.projectWorkingTimeList
                list.Remove(proWrkTime)
                If Not IsNothing(proWrkTime.projectPosition) Then proWrkTime.projectPosition.amount -= proWrkTime.amount
                proWrkTime.workingTime.projectWorkingTimeList = list
                dgProjectPosBookings.ItemsSource = Nothing
                dgProjectPosBookings.ItemsSource = proWrkTime.workingTime.projectWorkingTimeList.FindAll(Function(x) Not x.ID.HasValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clocks out and saves everything booked since startBookProjects. Any failure shows a message
    ''' box with the reason and logs it. Pending edits then stay in place until resetForm runs.
    ''' </summary>
    Private Sub commitBookProjects()
        Try
            If Not IsNothing(baseUser) Then
                Dim gridObjList As New List(Of BaseClassData)
                Dim workingTime As CustomerProgramming.QualaLia.WorkingTime = Nothing
                If baseUser.forgotClockOut Then
                    workingTime = baseUser.forgottenWorkingTime
                    If Not String.IsNullOrEmpty(txtProjBookingEndTime.Text) Then
                        ' Separators are stripped, and exactly four digits are then required.
                        ' Example: "17:10", "17.10" and "1710" all become "1710", giving 17 h 10
                        ' min on the start day. "9:30" becomes "930", length 3, and is rejected.
                        ' An hour above 23 makes the DateTime constructor throw, which the catch
                        ' reports.
                        Dim formatedInput = txtProjBookingEndTime.Text.Replace(":", "").Replace("-", "").Replace(".", "").Replace(" ", "")
                        If formatedInput.Length <> 4 OrElse Not IsNumeric(formatedInput) Then Throw New Exception("Kann nicht ausbuchen. '" & txtProjBookingEndTime.Text & "' wird nicht als Uhrzeit erkannt. (Bitte als 17:10 oder 1700 angeben).")
                        Dim formatHours As Integer = Integer.Parse(formatedInput.Substring(0, 2))
                        Dim formatMinutes As Integer = Integer.Parse(formatedInput.Substring(2, 2))
                        If Not workingTime.editMode Then workingTime.BeginEdit(baseUser)
                        workingTime.endTime = New DateTime(workingTime.startTime.Year, workingTime.startTime.Month, workingTime.startTime.Day, formatHours, formatMinutes, 0)
                    Else
                        Throw New Exception("Kann nicht ausbuchen. Arbeitszeitende wurde nicht gesetzt.")
                    End If
                ElseIf baseUser.isClockedIn OrElse (Not IsNothing(baseUser.currentWorkingTime) AndAlso baseUser.currentWorkingTime.editMode) Then
                    workingTime = baseUser.currentWorkingTime
                    If Not workingTime.editMode Then
                        LogManager.logDebug(workingTime.translatedDocumentName & " was not in Editmode, this should NOT happen!", True, Nothing)
                        workingTime.BeginEdit(baseUser)
                    End If
                    workingTime.endTime = DateTime.Now
                End If
                If IsNothing(workingTime) Then
                    Throw New Exception("Kann keine Arbeitszeit buchen, 'WorkingTime' Objekt nicht vorhanden.")
                End If
                gridObjList.Add(workingTime)
                ' When the committed time is a child, its still-open parent is given the same end
                ' time and is saved with it.
                If Not IsNothing(workingTime.parentWorkingTime) AndAlso Not workingTime.parentWorkingTime.hasEndTime Then
                    workingTime.parentWorkingTime.BeginEdit(baseUser)
                    workingTime.parentWorkingTime.endTime = workingTime.endTime
                    gridObjList.Add(workingTime.parentWorkingTime)
                End If
                ' Any child (pause) still open gets the end time's hour and minute on its own
                ' start date, so no pause stays open after clock-out.
                If Not IsNothing(workingTime.childWorkingTimeList) Then
                    For Each pause In workingTime.childWorkingTimeList
                        If Not pause.endTime.HasValue Then
                            pause.BeginNestedEdit(baseUser, False, True, False)
                            pause.endTime = New DateTime(pause.startTime.Year, pause.startTime.Month, pause.startTime.Day, workingTime.endTime.Value.Hour, workingTime.endTime.Value.Minute, 0)
                            gridObjList.Add(pause)
                        End If
                    Next
                End If
                ' Bookings made during a pause sit on the parent working time (see addProjectBooking).
                Dim bookedWorkingTime = If(workingTime.parentWorkingTime, workingTime)
                ' Bookings, then each distinct position, project and article are collected, so
                ' SaveObjects receives the whole booking set in one call.
                If Not IsNothing(bookedWorkingTime.projectWorkingTimeList) Then
                    gridObjList.AddRange(bookedWorkingTime.projectWorkingTimeList)
                    For Each projWtime In bookedWorkingTime.projectWorkingTimeList
                        If Not IsNothing(projWtime.projectPosition) Then
                            If Not gridObjList.Contains(projWtime.projectPosition) Then gridObjList.Add(projWtime.projectPosition)
                            If Not gridObjList.Contains(projWtime.projectPosition.project) Then gridObjList.Add(projWtime.projectPosition.project)
                        End If
                        If Not IsNothing(projWtime.projectPosition.project.articleProp) AndAlso Not IsNothing(projWtime.projectPosition.project.articleProp.isModified) AndAlso Not gridObjList.Contains(projWtime.projectPosition.project.articleProp) Then gridObjList.Add(projWtime.projectPosition.project.articleProp)
                    Next
                End If
                ' If the working time itself has no changes, nothing at all is saved and its edit
                ' is cancelled.
                If Not workingTime.isModified Then
                    LogManager.logInfo("Kann nicht Ausstempeln, " & workingTime.translatedDocumentName & " wurde nicht geändert (nichts zu speichern).", True, False)
                    workingTime.CancelEdit(workingTime.editedByObject)
                Else
                    ' After a successful save, any object still in edit mode must be unmodified
                    ' and is cancelled. A modified one raises an error, because its changes were
                    ' not stored.
                    If BaseClassData.SaveObjects(gridObjList, True) Then
                        For Each obj In gridObjList
                            If obj.editMode Then
                                If Not obj.isModified Then
                                    obj.CancelEdit(obj.editedByObject)
                                Else
                                    Throw New Exception(obj.translatedDocumentName & " wurde beim Projektbuchen geändert aber nicht gespeichert, Objekt befindet sich noch im Editmode.")
                                End If
                            End If
                        Next
                        LogManager.logInfo(baseUser.fullName & "(ID: " & baseUser.usersID & ") ausgestempelt um " & workingTime.endTime.Value.ToString("HH:mm"), True, True)
                        ' The working times are refreshed before resetForm, so the next sign-in
                        ' sees the closed working time.
                        baseUser.refreshWorkingTimes()
                        resetForm()
                    Else
                        Throw New Exception(baseUser.fullName & " konnte nicht ausgestempelt werden, Fehler beim Speichern!")
                    End If
                End If
            Else
                Throw New Exception("Kein Benutzer ausgewählt.")
            End If
        Catch ex As Exception
            MsgBox("Kann nicht ausstempeln. " & ex.Message)
            LogManager.logError(ex, "Ausstempeln nicht möglich", True, False)
        End Try
    End Sub
#Region "ScrapApproval"
    ''' <summary>
    ''' Shows the scrap tab with every pending row and puts each row into a nested edit. When the
    ''' signed-in user may confirm scrap, rows this user booked are pre-filled with the reported
    ''' scrap as the approved amount; the other rows stay empty for manual entry.
    ''' </summary>
    Private Sub editScrapAmount()
        tabBDEConfirmScrap.Visibility = Visibility.Visible
        tabBDEConfirmScrap.IsSelected = True
        tabBDESelectUser.Visibility = Visibility.Collapsed
        grpScrapAmount.Header = "Ausschuss bestätigen: " & scrapApprovalList.Count & " ausstehend"
        dgScrap.ItemsSource = scrapApprovalList
        dgScrap.SelectedIndex = 0
        For Each proWrkTime In scrapApprovalList
            proWrkTime.BeginNestedEdit(baseUser, False, True, False)
            If baseUser.canConfirmScrapAmount AndAlso Object.Equals(proWrkTime.workingTime.bdeUser, baseUser) Then
                proWrkTime.approvedScrapAmount = proWrkTime.scrapAmount
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each row in edit mode with an approved scrap above zero, every position of the same
    ''' project with a lower position number loses that amount, and the row's own position gains it
    ''' as scrapAmount. Example: approving 3 on position 2 takes position 1 from 50 to 47 and raises
    ''' position 2's scrapAmount by 3.
    ''' </summary>
    Private Sub commitScrapAmount()
        Try
            ' Starts with every pending row; the affected projects are appended. Only objects that
            ' are modified are saved.
            Dim list As List(Of BaseClassData) = scrapApprovalList.Cast(Of BaseClassData).ToList
            Dim proWrkTimeList = scrapApprovalList
            proWrkTimeList.OrderBy(Function(x) x.projectPositionID).ToList()
            For Each proWrkTime In proWrkTimeList
                If proWrkTime.approvedScrapAmount.HasValue AndAlso proWrkTime.approvedScrapAmount > 0 AndAlso proWrkTime.editMode Then
                    LogManager.logDebug(proWrkTime.translatedDocumentName & " - " & proWrkTime.projectPosition.translatedFullDocumentName & ": Berechne Reduzierung der Menge für freigegebenen Ausschuss: " & proWrkTime.approvedScrapAmount.Value, True, Nothing)
                    If Not IsNothing(proWrkTime.projectPosition) AndAlso Not IsNothing(proWrkTime.projectPosition.project) Then
                        If Not list.Contains(proWrkTime.projectPosition.project) Then list.Add(proWrkTime.projectPosition.project)
                        If Not proWrkTime.projectPosition.project.editMode Then proWrkTime.projectPosition.project.BeginEdit(baseUser)
                        If Not proWrkTime.projectPosition.editMode Then proWrkTime.projectPosition.BeginNestedEdit(baseUser, False, True, False)
                        If proWrkTime.projectPosition.position = 1 Then
                            LogManager.logDebug(proWrkTime.projectPosition.translatedFullDocumentName & ": Ausschuss wurde für Position 1 gesetzt, Reduzierung anderer Positionsmengen nicht notwendig.", True, Nothing)
                        End If
                        For Each projPos In proWrkTime.projectPosition.project.projectPositions
                            If projPos.position < proWrkTime.projectPosition.position Then
                                ' A reduction that would take an amount below zero aborts the
                                ' whole approval. Example: amount 2 with an approved scrap of 3
                                ' throws instead of setting −1.
                                If projPos.amount >= proWrkTime.approvedScrapAmount Then
                                    LogManager.logDebug(projPos.translatedFullDocumentName & " Menge wird reduziert von " & projPos.amount & " auf " & projPos.amount - proWrkTime.approvedScrapAmount.Value, True, Nothing)
                                    projPos.amount = projPos.amount - proWrkTime.approvedScrapAmount.Value
                                Else
                                    Throw New Exception(proWrkTime.translatedDocumentName & ", " & projPos.translatedFullDocumentName & ": Menge kann nicht  von " & projPos.amount & " auf " & projPos.amount - proWrkTime.approvedScrapAmount.Value & " reduziert werden, da sie sonst negativ werden würde.")
                                End If
                            End If
                        Next
                        proWrkTime.projectPosition.scrapAmount += proWrkTime.approvedScrapAmount.Value
                    Else
                        Throw New Exception(proWrkTime.translatedDocumentName & ": Ausschussfreigabe speichern nicht möglich: Projektposition oder Projekt nicht gesetzt.")
                    End If
                End If
            Next

            ' resetForm runs on success and clears the cache; the local list still holds the
            ' objects, so any of them left in edit mode are cancelled afterwards.
            If BaseClassData.SaveObjects(list.FindAll(Function(x) x.isModified).ToList, True) Then
                resetForm()
            Else
                Throw New Exception("Speichern fehlgeschlagen")
            End If
            For Each obj In list
                If obj.editMode Then obj.CancelEdit(obj.editedByObject)
            Next
        Catch ex As Exception
            ' The reductions made before the failure are undone, so that a retry starts from the
            ' stored amounts. The approved amounts that were typed stay.
            For Each proWrkTime In scrapApprovalList
                If Not IsNothing(proWrkTime.projectPosition) AndAlso Not IsNothing(proWrkTime.projectPosition.project) AndAlso proWrkTime.projectPosition.project.editMode Then proWrkTime.projectPosition.project.CancelEdit(proWrkTime.projectPosition.project.editedByObject)
            Next
            MessageBox.Show("Ausschussfreigabe kann nicht gespeichert werden: " & ex.Message, "Ausschussfreigabe fehlgeschlagen", MessageBoxButton.OK)
            LogManager.logError(ex, "Ausschussfreigabe fehlgeschlagen.", True, False)
        End Try
    End Sub
#End Region
#Region "NavButtonEvents"
    ''' <summary>
    ''' The four navigation handlers move the selection by one row, stopping at either end.
    ''' UpdateLayout lets the grid create the newly selected row before ScrollIntoView. Focus
    ''' returns to the entry box so typing can continue.
    ''' </summary>
    Private Sub previousScrapPosition()
        If dgScrap.SelectedIndex - 1 >= 0 Then

            dgScrap.SelectedIndex = dgScrap.SelectedIndex - 1
            dgScrap.UpdateLayout()
            dgScrap.ScrollIntoView(dgScrap.SelectedItem)
        End If
        txtScrapApprovedBound.Focus()
    End Sub
    Private Sub nextScrapPosition()
        If dgScrap.SelectedIndex + 1 < dgScrap.Items.Count Then
            dgScrap.SelectedIndex = dgScrap.SelectedIndex + 1
            dgScrap.UpdateLayout()
            dgScrap.ScrollIntoView(dgScrap.SelectedItem)
        End If
        txtScrapApprovedBound.Focus()
    End Sub

    Private Sub previousProjPosition()
        If dgProjPositions.SelectedIndex - 1 >= 0 Then

            dgProjPositions.SelectedIndex = dgProjPositions.SelectedIndex - 1
            dgProjPositions.UpdateLayout()
            dgProjPositions.ScrollIntoView(dgProjPositions.SelectedItem)
        End If
        txtProjBookingPosAmount.Focus()
    End Sub
    Private Sub nextProjPosition()
        If dgProjPositions.SelectedIndex + 1 < dgProjPositions.Items.Count Then
            dgProjPositions.SelectedIndex = dgProjPositions.SelectedIndex + 1
            dgProjPositions.UpdateLayout()
            dgProjPositions.ScrollIntoView(dgProjPositions.SelectedItem)
        End If
        txtProjBookingPosAmount.Focus()
    End Sub

#End Region
    ''' <summary>
    ''' Signs the user out of the tab. Edits are cancelled on the user, on the pending scrap rows,
    ''' on the current and forgotten working times with their bookings, and on the forgotten
    ''' bookings' positions. The scrap rows are cancelled before the cache is dropped, because
    ''' afterwards they can no longer be reached.
    ''' </summary>
    Private Sub resetForm()

        If Not IsNothing(baseUser) Then
            baseUser.CancelEdit(baseUser)
            lblLoginUserName.Content = ""
            For Each sp As CustomerProgramming.QualaLia.ProjectWorkingTime In scrapApprovalList
                If sp.editMode Then sp.CancelEdit(sp.editedByObject)
            Next
            If Not IsNothing(baseUser.currentWorkingTime) Then
                For Each pwt In baseUser.currentWorkingTime.projectWorkingTimeList
                    If pwt.editMode Then pwt.CancelEdit(pwt.editedByObject)
                Next
                ' Positions are reloaded before the working time's edit is cancelled.
                baseUser.currentWorkingTime.reloadPositions()
                If baseUser.currentWorkingTime.editMode Then baseUser.currentWorkingTime.CancelEdit(baseUser.currentWorkingTime.editedByObject)
            End If
            If Not IsNothing(baseUser.forgottenWorkingTime) Then
                baseUser.forgottenWorkingTime.reloadPositions()
                baseUser.forgottenWorkingTime.CancelEdit(baseUser.forgottenWorkingTime.editedByObject)
                For Each pwt In baseUser.forgottenWorkingTime.projectWorkingTimeList
                    pwt.CancelEdit(pwt.editedByObject)
                    If Not IsNothing(pwt.projectPosition) AndAlso pwt.projectPosition.editMode Then pwt.projectPosition.CancelEdit(pwt.projectPosition.editedByObject)
                Next
            End If

        End If
        ' Cleared after the cancel steps, because those steps read the user through baseUser.
        baseObject = Nothing
        _scrapApprovalPositions = Nothing

        txtSelectUser.Password = ""
        txtProjBookingEndTime.Text = ""
        txtProjBookingPosAmount.Text = ""
        txtProjBookingPosScrapAmount.Text = ""
        txtProjBookingArticleInternalDesc.Text = ""
        txtProjBookingPosInternalDesc.Text = ""
        dgProjectPosBookings.ItemsSource = Nothing
        ' Raises SelectionChanged, which reloads the grids with no workspace and no user.
        cboxSelectWorkspace.SelectedItem = Nothing
        tabBDEClockOut.Visibility = Visibility.Collapsed
        tabBDEConfirmScrap.Visibility = Visibility.Collapsed
        tabBDESelectUser.Visibility = Visibility.Visible
        tabBDESelectUser.IsSelected = True
        txtSelectUser.Focus()
        ' Runs last, so the buttons reflect the signed-out state.
        toggleButtons()
    End Sub

    ''' <summary>
    ''' Focuses the amount box whenever the clock-out tab makes it visible, so entry can start at
    ''' once.
    ''' </summary>
    Private Sub txtProjBookingPosAmount_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles txtProjBookingPosAmount.IsVisibleChanged
        If txtProjBookingPosAmount.IsVisible Then txtProjBookingPosAmount.Focus()
    End Sub
    ''' <summary>
    ''' Focuses the token box only when it is empty, so a token already being typed keeps its
    ''' current focus.
    ''' </summary>
    Private Sub txtSelectUser_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles txtSelectUser.IsVisibleChanged
        If txtSelectUser.IsVisible AndAlso txtSelectUser.Password.Length = 0 Then txtSelectUser.Focus()
    End Sub
    ''' <summary>
    ''' Focuses the approval box when the scrap tab shows it and it is still empty.
    ''' </summary>
    Private Sub txtScrapApprovedBound_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles txtScrapApprovedBound.IsVisibleChanged
        If txtScrapApprovedBound.IsVisible AndAlso txtScrapApprovedBound.Text.Length = 0 Then txtScrapApprovedBound.Focus()
    End Sub

End Class
