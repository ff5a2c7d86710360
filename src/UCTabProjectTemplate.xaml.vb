' A WPF tab page for project templates that plugs its concrete types, configuration namespace and
' XAML elements into the inherited L3WiWamedTabContent machinery, which then drives the overview
' grid, position editing, filter and buttons. Some properties return a newly created control on
' every read (the read-only position grid, both date pickers, the copy, import and export
' buttons), so state set through one read is not seen on the next. Loading runs through
' InitDataGrid, which moves itself onto the UI thread and uses the initialization flag to hold
' back SelectPositionsToOverview until setup is finished. Ribbon clicks go to the base class
' first, and only the ones it leaves unhandled reach the local checks.
Option Explicit On
Option Infer Off

Imports RBControl
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Interaction logic for UCTabProjectTemplate.xaml
''' </summary>
Public Class UCTabProjectTemplate
    Inherits L3WiWamedTabContent


#Region "Datastates and Codes"

#End Region

#Region "Overrides from L3WiWamedTabCOntent"

    ''' <summary>
    ''' The template type shown as overview rows; positionType below supplies the matching type for
    ''' their positions.
    ''' </summary>
    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(CustomerProgramming.QualaLia.ProjectTemplate)
        End Get
    End Property

    Public Overrides ReadOnly Property positionType As Type
        Get
            Return GetType(CustomerProgramming.QualaLia.ProjectTemplatePosition)
        End Get
    End Property

    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return Configs.QualaLiaConfig.RootNameSpace
        End Get
    End Property

    Public Overrides ReadOnly Property panelLinks As Panel
        Get
            Return spLinks
        End Get
    End Property

    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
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

    Public Overrides ReadOnly Property datagridOverview As RBControl.RBCDataGrid
        Get
            Return DGLeftContent
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsReadOnly As RBControl.RBCDataGrid
        Get
            ' Returns a fresh, unnamed grid on each read instead of an element from the XAML.
            Return New RBCDataGrid()
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As RBControl.RBCDataGrid
        Get
            Return dgPositionEdit
        End Get
    End Property

    Public Overrides ReadOnly Property datePickerFrom As DatePicker
        Get
            ' Each read creates a new picker, and datePickerTo does the same, so no date value
            ' carries over between reads.
            Return New DatePicker
        End Get
    End Property

    Public Overrides ReadOnly Property datePickerTo As DatePicker
        Get
            Return New DatePicker
        End Get
    End Property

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
            ' Like the import and export buttons below, this returns a new button on every read.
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

    Public Overrides ReadOnly Property buttonExportDocument As Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property tabControlDetails As TabControl
        Get
            Return tabCtrlDetails
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return txtHeader
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return txtPosDescription
        End Get
    End Property

    ' ------------------------------------------------------------------------------------------------------
    Protected Overrides Sub InitDataGrid()


        ' The base initialisation runs before the thread check, so a call from a worker thread
        ' runs it there and again inside the re-entry on the UI thread.
        MyBase.InitDataGrid()

        Me.initialization = True

        If Not Me.Dispatcher.CheckAccess Then
            Try
                ' Invoke blocks until InitDataGrid has rerun on the dispatcher thread, where the
                ' Else branch does the selection and clears the flag.
                Me.Dispatcher.Invoke(New L0BasicTabContent.InWrongThreadDelegate(AddressOf Me.InitDataGrid))
            Catch ex As System.Threading.ThreadInterruptedException

            End Try

        Else

            ' Nach der Initialisierung wird jeder gesetzt Filterwert zum Auslösen einer Selektion führen
            SelectPositionsToOverview()
            ' Cleared only on the UI-thread path; from here on SelectPositionsToOverview forwards
            ' to the base class.
            Me.initialization = False

        End If

    End Sub

    Protected Overrides Sub SelectPositionsToOverview()

        ' While InitDataGrid is running, selection requests end here without reaching the base
        ' implementation.
        If initialization = True Then
            Exit Sub
        End If

        MyBase.SelectPositionsToOverview()

    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)

        Try

            MyBase.HandleRibbonButtonEvent(sender, e)
            ' The base class claimed this button, so the local handling is skipped.
            If e.Handled = True Then
                Exit Sub
            End If

            If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonButtonWiWaMed Then
                Dim ThisRibbonButton As RibbonButtonWiWaMed = CType(sender, RibbonButtonWiWaMed)
                e.Handled = True
                ' Every button type reaches Case Else, which sets Handled back to False, so the
                ' name checks below always run for a RibbonButtonWiWaMed.
                Select Case ThisRibbonButton.RibbonButtonType


                    Case Else
                        e.Handled = False

                End Select
            End If

            ' sender is Object, so tag and Name are resolved late-bound; a sender without those
            ' members throws, and the Catch below logs it. A sender with an empty tag skips the
            ' name checks.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.tag) AndAlso e.Handled = False Then
                Dim ButtonName As String = sender.Name.ToString.ToUpper
                ' Both sides are upper-cased, so the name match ignores case, e.g.
                ' "RBBTNPROJECTTEMPLATEGENERATEPROJECTS" matches the second case.
                Select Case ButtonName


                    Case "rbbtnProjectTemplateInsertDocumentDate".ToUpper


                    Case "rbbtnProjectTemplateGenerateProjects".ToUpper


                    Case Else

                End Select
            End If


            ' Set whichever branch ran, so every ribbon event reaching this line ends up marked
            ' handled.
            e.Handled = True

        Catch ex As Exception
            ' The exception is logged here and not rethrown, so the caller continues normally.
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' The Handles clause connects this control's KeyDown event to the base key handling.
    ''' </summary>
    Public Overrides Sub GlobalKeyPress(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        MyBase.GlobalKeyPress(sender, e)
    End Sub

#End Region


#Region "Constructor"

    Public Sub New()

        ' Dieser Aufruf ist erforderlich.
        Me.InitializeComponent()

    End Sub

#End Region

#Region "Delegate functions"

    Public Overrides Sub ActualizeFilter()
        ' Set before the base rebuilds the filter, so every refresh from this tab uses full-text
        ' search.
        Me.filterMng.forceFullTextSearch = True
        MyBase.ActualizeFilter()
    End Sub

#End Region


End Class
