' Adapts the shared tab base class to working-time records. It names WorkingTime as the overview
' type and ProjectWorkingTime as the position type, and hands the base this view's XAML controls
' through overriding read-only properties. Several of those properties return new controls instead
' of elements of this view. The constructor runs InitDataGrid, which moves itself onto the UI
' thread and uses the initialization flag to hold back SelectPositionsToOverview while the grids
' are set up. The ribbon and key handlers pass work to the base class first and then decide
' whether the event ends here.
Imports System.ComponentModel
Imports System.Reflection.Emit
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports BraviFen.DatagridColumnResizeBehavior
Imports RBControl
Imports RBControl.Configs
Imports RBControl.CustomerProgramming.QualaLia


Public Class UCTabWorkingTime

    Inherits L3WiWamedTabContent

    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(WorkingTime)
        End Get
    End Property

    Public Overrides ReadOnly Property positionType As Type
        Get
            Return GetType(ProjectWorkingTime)
        End Get
    End Property

    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return QualaLiaConfig.RootNameSpace
        End Get
    End Property

    '###########################################################################################
    '# control element dedinition
    '###########################################################################################
    Public Overrides ReadOnly Property panelLinks As Panel
        Get
            Return spLinks
        End Get
    End Property

    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            ' A new one-element list is built on every read, so changes to a returned list are not
            ' seen by later reads.
            Return New List(Of Grid) From {GridOverviewEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property gridForDetailEditMode As List(Of Grid)
        Get
            Return New List(Of Grid) From {GridDetailEditMode}
        End Get
    End Property

    Public Overrides ReadOnly Property gridForTabControl As Grid
        Get
            Return TabGlobalGrid
        End Get
    End Property

    Public Overrides ReadOnly Property datagridOverview As RBCDataGrid
        Get
            Return dgLeftContent
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsReadOnly As RBCDataGrid
        Get
            ' Each read creates a separate, empty grid, so any setting a caller makes on it is
            ' gone at the next read.
            Return New RBCDataGrid()
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As RBCDataGrid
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

    '###########################################################################################

    Public Overrides ReadOnly Property expanderOverview As Expander
        Get
            Return expOverview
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

    Public Overrides ReadOnly Property buttonDetailCopy As Button
        Get
            ' Like the import and export buttons below, this builds a new Button on every read,
            ' and it does not belong to this view's layout.
            Return New Button()
        End Get
    End Property

    Public Overrides ReadOnly Property buttonClearSearch As Button
        Get
            Return btnClearSearch
        End Get
    End Property

    Public Overrides ReadOnly Property buttonImportPosition As Button
        Get
            Return New Button()
        End Get
    End Property

    Public Overrides ReadOnly Property buttonImportDocument As Button
        Get
            Return New Button()
        End Get
    End Property

    Public Overrides ReadOnly Property buttonExportDocument As Button
        Get
            Return New Button()
        End Get
    End Property

    Public Overrides ReadOnly Property tabControlDetails As TabControl
        Get
            Return tabCtrlDetails
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            ' Overview edit mode and detail edit mode both give first focus to the same text box.
            Return txtBDEUserID
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return txtBDEUserID
        End Get
    End Property

    '###########################################################################################

    Protected Overrides Sub InitDataGrid()

        ' The base initialisation runs before the thread check. A call from a background thread
        ' therefore runs it there, and again when the method re-enters on the UI thread.
        MyBase.InitDataGrid()
        ' This is set before the thread check, so every SelectPositionsToOverview reached inside
        ' this method is skipped by the override below, including the one on the UI-thread branch.
        initialization = True

        If Not Dispatcher.CheckAccess Then
            Try
                ' Invoke waits until the UI thread has run this whole method again. That second
                ' run clears initialization before control returns here.
                Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf InitDataGrid))
            Catch ex As System.Threading.ThreadInterruptedException

            End Try
        Else
            SelectPositionsToOverview()
            initialization = False
        End If
    End Sub

    Protected Overrides Sub SelectPositionsToOverview()

        ' This blocks the base selection while InitDataGrid is still running.
        If Not initialization Then
            MyBase.SelectPositionsToOverview()
        End If

    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)

        Try
            ' If the base class already handled the button, nothing below runs and its Handled
            ' value is kept.
            MyBase.HandleRibbonButtonEvent(sender, e)
            If e.Handled Then Exit Sub
            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonWiWaMed Then
                Dim btn = DirectCast(sender, RibbonButtonWiWaMed)
                ' Handled is raised only for the type switch and lowered afterwards, so the name
                ' check below still runs.
                e.Handled = True
                Select Case btn.RibbonButtonType

                End Select
                e.Handled = False
            End If

            ' The Tag and Name members of sender are read late-bound, so they must exist on the
            ' runtime type. A Nothing or empty Tag skips this block.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(CStr(sender.tag)) Then

                If Not e.Handled Then
                    ' Both sides are upper-cased, so button names match regardless of letter case.
                    Select Case sender.Name.ToString.ToUpper
                        Case "rbbtnWorkingTimeInsertDocumentDate".ToUpper

                        Case "rbbtnWorkingTimeGenerateProjects".ToUpper

                    End Select

                End If

            End If

            ' Every event that reaches this point is marked handled, which stops further routing
            ' to ordinary handlers whichever branch was taken.
            e.Handled = True

        Catch ex As Exception
            ' Any exception from the base handler or from the late-bound member access is logged
            ' here and not rethrown.
            Call LogManager.logError(ex, "Failed to process Ribbonbutton event.", True, False)

        End Try

    End Sub

    Public Overrides Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' With no key map loaded, the key is ignored completely and even the base handler is not
        ' called.
        If Not IsNothing(keysAndTooltips) AndAlso keysAndTooltips.Count <> 0 Then
            Select Case findKeyType(e)
                ' The four key types listed first have no action here and are not forwarded, so
                ' the base class never sees them.
                Case ButtonTypeWiwamed.STRG_I

                Case ButtonTypeWiwamed.Search

                Case ButtonTypeWiwamed.STRG_X

                Case ButtonTypeWiwamed.STRG_E

                Case ButtonTypeWiwamed.ESC
                    ' An ESC match is forwarded only when the physical key really is Escape.
                    Select Case e.Key
                        Case Key.Escape
                            Call MyBase.GlobalKeyPress(sender, e)
                    End Select
                ' Keys that map to any other type keep the base class behaviour.
                Case Else
                    Call MyBase.GlobalKeyPress(sender, e)

            End Select
        End If

    End Sub

    '###########################################################################################
    'Sub-/Function definition
    '###########################################################################################
    'new()
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' This runs after InitializeComponent, so the named controls returned by the properties
        ' above already exist when the base class sets up its grids.
        Call InitDataGrid()
    End Sub

    Public Overrides Sub ActualizeFilter()

        ' Set before the base call so this tab's filter always uses full-text search.
        filterMng.forceFullTextSearch = True

        MyBase.ActualizeFilter()
    End Sub

End Class
