' Drives the project tab on top of a base tab class. Most overrides just hand the base class the
' named XAML grids, buttons, pickers and expanders it works with. On first load, every open
' project whose mandate position is cancelled is closed in the database, and then the tab reloads;
' with no active filter, the reload re-sorts the overview by closed flag and due date. Ribbon
' clicks go through HandleRibbonButtonEvent, which lets the base class try first and then
' dispatches by the sender's name to routines that close, export, import or correct amounts. The
' closing and export routines end with adaptRibbonMenu, so the Project ribbon buttons follow the
' state of the selected project.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl
Imports RBControl.HelperClasses
Imports RBControl.CustomerProgramming.QualaLia
Imports System.Threading
Imports System.Windows.Controls.Primitives


Public Class UCTabProject
    Inherits RBControl.L3DranoLorTabContent

#Region "Properties"

    ''' <summary>
    ''' Cache behind currentUser, filled on first read.
    ''' </summary>
    Private _currentUser As BDEUser
    ''' <summary>
    ''' Set only after the Loaded pass (closing cancelled projects and the first reload) succeeds,
    ''' so later Loaded events skip that work while a failed pass is retried next time.
    ''' </summary>
    Private didInitialization As Boolean = False

    ''' <summary>
    ''' Asks the ACL manager for the user of this tab's namespace on first read; if that returns
    ''' Nothing, the cache stays empty and the next read asks again.
    ''' </summary>
    Private Property currentUser As BDEUser
        Get
            If IsNothing(_currentUser) Then
                _currentUser = ACLs.ACLManager.getCurrentUser(RootNameSpace) '--> BDEUser
            End If
            Return _currentUser
        End Get
        Set(value As BDEUser)
            _currentUser = value
        End Set
    End Property

    ''' <summary>
    ''' Typed view of baseObject, read fresh on every access; Nothing when no object is set or it is
    ''' not a Project, so callers test for Nothing instead of handling cast failures.
    ''' </summary>
    Private ReadOnly Property baseProject As Project
        Get
            If Not IsNothing(baseObject) AndAlso TypeOf baseObject Is Project Then
                Return DirectCast(baseObject, Project)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reported to the base class as the item type of the overview list; positionType below names
    ''' the detail position type.
    ''' </summary>
    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(Project)
        End Get
    End Property

    Public Overrides ReadOnly Property positionType As Type
        Get
            Return GetType(ProjectPosition)
        End Get
    End Property
    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return Configs.QualaLiaConfig.RootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' Turns full-text search off before every base filter pass, including the one TabReloaded
    ''' triggers when filters are active.
    ''' </summary>
    Public Overrides Sub ActualizeFilter()
        filterMng.forceFullTextSearch = False
        MyBase.ActualizeFilter()
    End Sub

    Public Overrides ReadOnly Property panelLinks As Panel
        Get
            Return spLinks
        End Get
    End Property

    ''' <summary>
    ''' A new one-element list is built on every read; the detail variant below works the same way.
    ''' </summary>
    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            Return New List(Of Grid) From
                    {GridOverviewEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property gridForDetailEditMode As List(Of Grid)
        Get
            Return New List(Of Grid) From
                    {GridDetailEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property gridForTabControl As Grid
        Get
            Return TabGlobalGrid
        End Get
    End Property

    Public Overrides ReadOnly Property datagridOverview As RBControl.RBCDataGrid
        Get
            Return dgLeftContent
        End Get
    End Property

    ''' <summary>
    ''' Each read yields a new grid that sits in no visual tree, so nothing the base class does with
    ''' it reaches the screen.
    ''' </summary>
    Public Overrides ReadOnly Property datagridPositionsReadOnly As RBControl.RBCDataGrid
        Get
            Return New RBControl.RBCDataGrid
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As RBControl.RBCDataGrid
        Get
            Return dgPositionEdit
        End Get
    End Property

    Public Overrides ReadOnly Property datePickerFrom As DatePicker
        Get
            Return DatePickFrom
        End Get
    End Property

    Public Overrides ReadOnly Property datePickerTo As DatePicker
        Get
            Return DatePickTo
        End Get
    End Property

    Public Overrides ReadOnly Property expanderOverview As Expander
        Get
            Return ExpOverview
        End Get
    End Property

    Public Overrides ReadOnly Property expanderPositions As FrameworkElement
        Get
            Return expPositions
        End Get
    End Property

    Public Overrides ReadOnly Property expanderFilter As Expander
        Get
            Return expFilter
        End Get
    End Property

    Public Overrides ReadOnly Property panelFilterElements As Panel
        Get
            Return SPFilterElements
        End Get
    End Property

    Public Overrides ReadOnly Property textBoxSearchtext As TextBox
        Get
            Return txtSearchtext
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailNew As Button
        Get
            Return BtnDetailNew
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailEdit As Button
        Get
            Return BtnDetailEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCancel As Button
        Get
            Return BtnDetailCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return BtnOverviewEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return BtnOverviewCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return BtnOverviewSave
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailSave As Button
        Get
            Return BtnDetailSave
        End Get
    End Property

    ''' <summary>
    ''' Like the import buttons below, this returns a fresh Button outside the visual tree on every
    ''' read, so the user never sees these actions on this tab.
    ''' </summary>
    Public Overrides ReadOnly Property buttonDetailCopy As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonClearSearch As Button
        Get
            Return btnClearSearch
        End Get
    End Property

    Public Overrides ReadOnly Property buttonImportPosition As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonImportDocument As Button
        Get
            Return New Button
        End Get
    End Property

    ''' <summary>
    ''' The same XAML button is also wired directly to exportToMandatePosition through its Handles
    ''' clause.
    ''' </summary>
    Public Overrides ReadOnly Property buttonExportDocument As Button
        Get
            Return BtnMandatePosExport
        End Get
    End Property

    Public Overrides ReadOnly Property tabControlDetails As TabControl
        Get
            Return tabCtrlDetails
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return txtHeaderText
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return txtPosDesc
        End Get
    End Property

    ''' <summary>
    ''' The base class runs first so that a new position exists and is selected; only after that is
    ''' the edit grid's selection read, and CreateNewGUIObject(True) is applied if it is a
    ''' ProjectPosition.
    ''' </summary>
    Protected Overrides Sub BtnDetailNew_Click(sender As Object, e As RoutedEventArgs)
        MyBase.BtnDetailNew_Click(sender, e)
        If Not IsNothing(datagridPositionsEdit.SelectedItem) Then
            Dim detailObj = TryCast(datagridPositionsEdit.SelectedItem, ProjectPosition)
            If Not IsNothing(detailObj) Then
                detailObj.CreateNewGUIObject(True)
            End If
        End If
    End Sub
#End Region

#Region "Override methods"

    ''' <summary>
    ''' Set before InitializeComponent so that TabReloaded's sorting branch is allowed from the very
    ''' first reload.
    ''' </summary>
    Public Sub New()
        _isDataInitialized = True
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Attached to ObjectCreationManager.ObjectAddedOrChanged in InitDataGrid.
    ''' </summary>
    Protected Sub handleObjectAddedOrChanged(addedObject As BaseClassData)
    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            ' Ribbon buttons get special treatment: the Excel button returns without setting
            ' e.Handled, and every other ribbon button is offered to the base class first,
            ' stopping here if the base marked it handled.
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonDranoLor Then
                If CType(sender, RibbonButtonDranoLor).RibbonButtonType = ButtonTypeDranolor.excel Then
                    Return
                End If
                If Not e.Handled Then
                    MyBase.HandleRibbonButtonEvent(sender, e)
                End If
                If e.Handled Then
                    Return
                End If
            End If
            ' Senders with a non-empty Tag are dispatched by Name through late binding; both sides
            ' are upper-cased, so the case of the XAML names does not matter.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) Then
                Select Case sender.Name.ToString.ToUpper

                    Case "sliderThumbnailSize".ToUpper
                        Dim slider = CType(sender, Slider)
                        ' The slider only changes row height while the thumbnail column is shown;
                        ' with thumbnails hidden, rows keep the 30 set by the checkbox. For
                        ' example, slider value 150 with thumbnails on gives 150-high rows.
                        If dgColThumbnail.Visibility = Visibility.Visible Then
                            dgLeftContent.RowHeight = slider.Value
                        End If

                    Case "rbbtnProjectShowThumbnails".ToUpper
                        If TypeOf sender Is CheckBox Then
                            ' IsChecked is nullable, and an indeterminate state counts as
                            ' unchecked. Toggling resets the row height to 100 or 30 and discards
                            ' any earlier slider value.
                            dgColThumbnail.Visibility = If(CType(sender, CheckBox).IsChecked, Visibility.Visible, Visibility.Collapsed)
                            dgLeftContent.RowHeight = If(dgColThumbnail.Visibility = Visibility.Visible, 100, 30)
                        End If

                    Case "rbbtnProjectSetProjectClosed".ToUpper
                        'projekt auf abgeschlossen setzen
                        If IsNothing(baseProject) Then Return
                        ' BeginEdit puts the project in edit mode before the flag changes; Save
                        ' commits it, and adaptRibbonMenu then refreshes the button states for the
                        ' changed project.
                        baseProject.BeginEdit(baseProject)
                        baseProject.closed = True
                        baseProject.Save()
                        adaptRibbonMenu()

                    Case "rbbtnProjectMandatePosExport".ToUpper
                        'auftragsposition übertragen
                        exportToMandatePosition()

                    Case "rbbtnProjectMandatePosImport".ToUpper
                        'projekt mit auftragsposition verknüpfen
                        importMandatePositionToProject()

                    Case "rbbtnProjectCheckMandatePosAmount".ToUpper
                        'menge überprüfen
                        checkAndUpdateProjectTargetAmount()
                End Select
            End If
            ' Reached whether or not a case matched, so every sender that gets this far is marked
            ' handled.
            e.Handled = True
        Catch ex As Exception
            ' Access-denied errors are logged apart from other failures. Nothing is rethrown, and
            ' e.Handled keeps the value it had when the error occurred.
            If TypeOf ex Is UnauthorizedAccessException Then
                LogManager.logAccessDenied(ex, $"Zugriff verweigert: {ex.Message}", True)
            Else
                LogManager.logError(ex, "Fehler in Tab Projekt aufgetreten.", True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Looks for projects whose TargetAmount differs from the Amount of their mandate position.
    ''' Rows without a mandate position give NULL in the comparison, which is not true in SQL, so
    ''' they are not listed. The user confirms once for all found projects; with 3 IDs the prompt
    ''' starts "3 Projekte" and lists the IDs separated by commas.
    ''' </summary>
    Private Sub checkAndUpdateProjectTargetAmount()
        Try
            Dim projectsWithWrongAmount = ObjectCreationManager.ExecuteCommandAndReturnIDs($" SELECT DISTINCT ProjectID From Project LEFT JOIN MandatePosition as mp on mp.MandatePositionID = project.MandatePositionID WHERE mp.Amount <> TargetAmount", RootNameSpace, IsolationLevel.ReadCommitted)
            If projectsWithWrongAmount.Count > 0 Then
                Dim message As String = projectsWithWrongAmount.Count & " Projekte haben eine von der Auftragsposition abweichende Soll-Menge, Soll-Menge automatisch anpassen?" & Environment.NewLine & "Projekte-Nummern: " & String.Join(",", projectsWithWrongAmount)
                LogManager.logDebug(message, True)
                If MessageBoxResult.OK = MessageBox.Show(message, "Falsche Soll-Menge", MessageBoxButton.OKCancel) Then
                    For Each projectID In projectsWithWrongAmount
                        ' Each project is loaded again by ID rather than taken from the overview
                        ' list.
                        Dim currentProject = CType(ObjectCreationManager.getObjectByID(projectID, GetType(Project), RootNameSpace, , IsolationLevel.ReadCommitted), Project)
                        currentProject.BeginEdit(currentProject)
                        ' BeginEdit can leave editMode False, for locked or closed projects as the
                        ' message says; CancelEdit then ends the attempt and the loop moves to the
                        ' next ID.
                        If Not currentProject.editMode Then
                            LogManager.logInfoMessageBox($"{currentProject.translatedDocumentName} kann nicht geändert werden, da es gesperrt/geschlossen ist.", "Info")
                            currentProject.CancelEdit(currentProject)
                            Continue For
                        End If
                        If IsNothing(currentProject.mandatePosition) Then
                            LogManager.logDebug($"{currentProject.translatedDocumentName}Cannot set Project Amount, MandatePosition is nothing.", True)
                            currentProject.CancelEdit(currentProject)
                            Continue For
                        End If
                        LogManager.logDebug($"{currentProject.translatedDocumentName}Setting Project Amount from {currentProject.targetAmount} to {currentProject.mandatePosition.amount}", True)
                        currentProject.targetAmount = currentProject.mandatePosition.amount
                        ' Only positions already in edit mode get the new amount; any others keep
                        ' their old target amount.
                        For Each pPos In currentProject.projectPositions
                            If pPos.editMode Then
                                pPos.targetAmount = currentProject.targetAmount
                            End If
                        Next
                        ' Each project is saved on its own, so an exception later in the loop
                        ' leaves earlier projects saved and skips the rest, because the single Try
                        ' wraps the whole loop.
                        currentProject.Save()
                    Next
                End If
            Else
                LogManager.logInfoMessageBox($"Keine Projekte mit abweichender Soll-Menge gefunden.", "Info")
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to check for mandateposition amount", True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order and the first match wins; only the final branch exports. Four cases mark
    ''' the project for closing: already fully exported, delivery complete, cancelled, or amount
    ''' equal to a positive deliverable amount. For example, amount 10 with deliverable 10 closes
    ''' the project, while amount 0 with deliverable 0 falls through to the exportable check.
    ''' </summary>
    Private Sub exportToMandatePosition() Handles BtnMandatePosExport.Click
        Dim setProjectToClosed As Boolean = False
        If IsNothing(baseProject) Then
            LogManager.logInfo("Kein Projekt ausgewählt.", True)
        ElseIf baseProject.fullyExported Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} wurde bereits abgerechnet.", True)
            setProjectToClosed = True
        ElseIf baseProject.closed Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} ist geschlossen.", True)
        ElseIf IsNothing(baseProject.mandatePosition) Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} hat keine verknüpfte Auftragsposition.", True)
        ElseIf IsNothing(baseProject.mandatePosition.mandate) Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} (" & baseProject.mandatePosition.translatedDocumentName & ") hat keinen verknüpften Auftrag. Projekt wird auf geschlossen gesetzt.", True)
        ElseIf baseProject.mandatePosition.deliveryComplete Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} (" & baseProject.mandatePosition.translatedDocumentName & ") wurde bereits komplett geliefert. Projekt wird auf geschlossen gesetzt.", True)
            setProjectToClosed = True
        ElseIf baseProject.mandatePosition.cancellation Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} (" & baseProject.mandatePosition.translatedDocumentName & ") ist storniert. Projekt wird auf geschlossen gesetzt.", True)
            setProjectToClosed = True
        ElseIf baseProject.mandatePosition.amount = baseProject.mandatePosition.deliverableAmount AndAlso baseProject.mandatePosition.deliverableAmount > 0 Then
            LogManager.logInfo(baseProject.translatedDocumentName & ": Auftrag  " & baseProject.mandatePosition.mandateID & " - " & baseProject.mandatePosition.translatedDocumentName & " war bereits vollständig lieferbar. Projekt wird auf geschlossen gesetzt.", True)
            setProjectToClosed = True
        ElseIf Not baseProject.exportable Then
            LogManager.logInfo($"{baseProject.translatedDocumentName} hat aktuell keine exportierbare Menge.", True)
        Else
            baseProject.exportToMandatePosition()
        End If
        ' The no-project branch never sets the flag, so baseProject is not dereferenced here in
        ' that case; a project that is already closed is not edited again.
        If setProjectToClosed AndAlso Not baseProject.closed Then
            baseProject.BeginEdit(baseProject)
            baseProject.closed = True
            baseProject.Save()
        End If
        ' Runs after every outcome, including when no project is selected.
        adaptRibbonMenu()
    End Sub

    ''' <summary>
    ''' The base class sets its states first. Then, only while the tab is visible and a project is
    ''' selected, the close button is enabled for projects not done and the export button for
    ''' exportable ones; other Project buttons keep what the base set.
    ''' </summary>
    Protected Overrides Sub adaptRibbonMenu()
        MyBase.adaptRibbonMenu()
        If IsVisible AndAlso Not IsNothing(baseProject) Then
            For Each button In MyBase.RibbonButtons("Project")
                Select Case button.Name.ToUpper
                    Case "rbbtnProjectSetProjectClosed".ToUpper
                        'projekt auf abgeschlossen setzen
                        button.IsEnabled = Not baseProject.isDone
                    Case "rbbtnProjectMandatePosExport".ToUpper
                        'auftragsposition übertragen
                        button.IsEnabled = baseProject.exportable
                End Select
            Next
        End If
    End Sub

    Protected Sub OpenToolbarSearchForCustomerWithOpenMandates(sender As Object, e As RoutedEventArgs)
        Try
            ' Opens the search with no base object, filtered to customers with open mandates;
            ' errors are logged instead of propagated.
            DataSearchhelper.OpenToolbarSearch(sender, Nothing, RootNameSpace, UCSearch.FilterOption.customerWithOpenMandates)
        Catch ex As Exception
            LogManager.logError(ex, "Error showing search popup. ", True)
        End Try
    End Sub

    Protected Sub OpenToolbarSearchForImportableMandatePositions(sender As Object, e As RoutedEventArgs)
        ' A numeric customer ID such as 123 becomes the parameter "customerID;123"; an empty or
        ' non-numeric field clears the parameter to an empty string before the search opens.
        If Not String.IsNullOrEmpty(txtCustomerID.Text) AndAlso IsNumeric(txtCustomerID.Text) Then
            CType(sender, Button).CommandParameter = "customerID;" & txtCustomerID.Text
        Else
            CType(sender, Button).CommandParameter = ""
        End If
        DataSearchhelper.OpenToolbarSearch(sender, baseObject, RootNameSpace, UCSearch.FilterOption.importableMandatePositions)
    End Sub

    Protected Sub OpenToolbarSearchForMatchingTemplates(sender As Object, e As RoutedEventArgs)
        DataSearchhelper.OpenToolbarSearch(sender, baseObject, RootNameSpace, UCSearch.FilterOption.listMatchingProjectTemplates)
    End Sub

    Private Sub UCTab_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        ' Skipped in the designer so that opening the XAML does not run database commands.
        If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            If Not didInitialization Then
                Try
                    'updatestatement um projekte auf geschlossen zu setzen bei denen bereits die aufrtragsposition storniert wurde, es ist effektiver dies immer, anstatt regelmäßig das geschlossen flag in der liste zu überprüfen
                    Dim selectProjectsToClose = $"SELECT DISTINCT ProjectID FROM Project as P LEFT JOIN MandatePosition as MP on MP.MandatePositionID = P.MandatePositionID WHERE P.Closed = 0 AND MP.Cancellation = 1"
                    ' The IDs are collected first so the message can list them; the UPDATE below
                    ' reuses the same SELECT as its subquery.
                    Dim affectedProjects = ObjectCreationManager.ExecuteCommandAndReturnIDs(selectProjectsToClose, RootNameSpace, IsolationLevel.ReadCommitted)
                    If affectedProjects.Count > 0 Then
                        'wir bebachten und selecten die projekte, da dann current user und modifieddate richtig gesetzt wird
                        'man könnte dasgleiche ergebnis erzielen indem man den selectstatement oben mit "update p" anfängt, dann kann man den zweiten update an der stelle weglassen, diese sqlquery würde aber nicht gut genug aufgelöst in log, daher vesion mit zweitem statement
                        ObjectCreationManager.ExecuteCommandAndReturnIDs($"UPDATE Project SET Closed = 1 WHERE ProjectID IN ({selectProjectsToClose})", RootNameSpace, IsolationLevel.ReadCommitted)
                        LogManager.logInfoMessageBox($"Folgende Projekte wurden geschlossen da die zugehörige die Auftragsposition storniert wurde: {String.Join(", ", affectedProjects)}{Environment.NewLine}Starten Sie das Programm neu um die aktualisierte Liste zu sehen.", "Info")
                    End If

                    ' The reload runs only after the close pass; an exception in either step
                    ' leaves didInitialization False.
                    TabReloaded()
                    didInitialization = True
                Catch ex As Exception
                    LogManager.logError(ex, "Could not initialize UserFilter. ", True)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only once _isDataInitialized is set. With no active filter, the overview is rebuilt
    ''' with open projects before closed ones (False sorts before True), each group by ascending
    ''' dueTo. For example, open A due later, closed B due earliest and open C due earlier give C,
    ''' A, B. With filters active, ActualizeFilter is used instead.
    ''' </summary>
    Public Overrides Sub TabReloaded()
        MyBase.TabReloaded()
        If _isDataInitialized Then
            Try
                If filterMng.ActiveFilters.Count = 0 Then
                    'must be retained default sorting is given
                    Dim sortedItems = dgvOverview.Cast(Of Project)().ToList().OrderBy(Function(x) x.closed).ThenBy(Function(x) x.dueTo).Cast(Of BaseClassData)().ToList()
                    ' The sorted items go into a new collection that replaces dgvOverview, so the
                    ' grid is rebound to it before the first row is selected.
                    dgvOverview = New ObservableCollection(Of BaseClassData)(sortedItems)
                    datagridOverview.ItemsSource = dgvOverview
                    datagridOverview.SelectedIndex = 0
                    LogManager.logDebug($"Project tab reloaded", True)
                Else
                    ActualizeFilter()
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to sort projectlist", True)
            End Try
        End If
    End Sub

    Protected Overrides Sub refreshContent()
        MyBase.refreshContent()
    End Sub

    Private Sub importMandatePositionToProject()
        ' Builds a modal 1200 by 700 window, kept on top and centered on its owner, that hosts a
        ' mandate search control.
        Dim newProject As New Project(True)
        Dim tmpWin As New Window With {
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Title = "Projekt aus Auftragsposition erstellen",
            .Width = 1200,
            .Height = 700
            }
        If Not IsNothing(newProject) Then
            Dim searchUC As New UCSearchBusinessDocument("Mandate", baseObject, tmpWin, True, "InvoiceLock", "false", "", Configs.DranolorNGConfig.RootNameSpace, "")
            tmpWin.Icon = searchUC.WindowIcon.Source
            tmpWin.Content = searchUC
            tmpWin.Topmost = True
            tmpWin.ShowDialog()
            ' DialogResult is nullable; only an explicit True replaces baseObject with the search
            ' result, and closing the window any other way leaves it unchanged.
            If tmpWin.DialogResult.HasValue AndAlso tmpWin.DialogResult Then
                baseObject = searchUC.resultObject
            End If
        End If
    End Sub

    ''' <summary>
    ''' When called off the UI thread, the method calls itself synchronously through the Dispatcher,
    ''' and that nested call does the work. Because Invoke waits, initialization is back to False
    ''' when the outer call returns, unless the wait is interrupted.
    ''' </summary>
    Protected Overrides Sub InitDataGrid()
        MyBase.InitDataGrid()
        initialization = True
        If Not Dispatcher.CheckAccess() Then
            Try
                Dispatcher.Invoke(New L0BasicTabContent.InWrongThreadDelegate(AddressOf InitDataGrid))
            Catch ex As System.Threading.ThreadInterruptedException
            End Try
        Else
            ' Positions are selected before initialization is cleared and before the change
            ' handler is attached.
            SelectPositionsToOverview()
            initialization = False
            AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectAddedOrChanged
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Opens an article image in the shell's default program. The path is ArticleImagePath followed
    ''' by the Image's Tag, so a tag of "123.jpg" points to that file in the image folder. Only
    ''' existing files ending in ".jpg" (case-insensitive) are opened; ".jpeg" and other extensions
    ''' are ignored, and failures are logged.
    ''' </summary>
    Private Sub openArticleImage(sender As Object, e As EventArgs)
        Try
            If Not IsNothing(sender) AndAlso TypeOf sender Is Image AndAlso Not IsNothing(DirectCast(sender, Image).Source) AndAlso Not IsNothing(sender.Tag) Then
                Dim systempath As String = SystemOptionsManager.ArticleImagePath & DirectCast(sender, Image).Tag.ToString
                If My.Computer.FileSystem.FileExists(systempath) AndAlso systempath.ToLower.EndsWith(".jpg") Then
                    Process.Start(systempath)
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Bild konnte nicht geöffnet werden.", True)
        End Try
    End Sub

End Class
