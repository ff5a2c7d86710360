' Stand-in for the RBControl framework, written from the program's calls: the ribbon and other
' controls, brushes and small helpers.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media

''' <summary>The main window, through which the pages open other pages.</summary>
Public Interface IfrmMain
    Function CreateTabContent(tag As String, Optional objectToSet As BaseClassData = Nothing) As TabItem
    Function openTabPage(obj As BaseClassData, Optional tabTag As String = Nothing) As TabItem
End Interface

Public Enum TaskStatus
    Open
    Done
End Enum

''' <summary>Button and key types. Both enums share their numbers, so a key maps to either.</summary>
Public Enum ButtonTypeWiwamed
    UNKNOWN = 0
    ESC = 1
    Refresh = 2
    Search = 3
    STRG_I = 10
    STRG_X = 11
    STRG_E = 12
    ELO_Publish = 20
    IwiwaDocumentation = 21
End Enum

Public Enum ButtonTypeDranolor
    UNKNOWN = 0
    SEARCH = 3
    PRINT = 4
    PRINTPREVIEW = 5
    EXPORT = 6
    excel = 7
End Enum

Public Class RibbonTabWiWaMed
    Inherits RibbonTab

    Public Enum TabGroups
        aMode
        Common
        vMode
        addNewMode
        addNewofListItemMode
    End Enum

    Public Shared ReadOnly TabGroupProperty As DependencyProperty = DependencyProperty.Register("TabGroup", GetType(TabGroups), GetType(RibbonTabWiWaMed), New PropertyMetadata(TabGroups.aMode))

    Public Property TabGroup As TabGroups
        Get
            Return CType(GetValue(TabGroupProperty), TabGroups)
        End Get
        Set(value As TabGroups)
            SetValue(TabGroupProperty, value)
        End Set
    End Property
End Class

Public Class RibbonGroupWiWaMed
    Inherits RibbonGroup

    Public Enum RibbonGroupTypes
        NoActions
        Actions
    End Enum

    Public Shared ReadOnly RibbonGroupTypeProperty As DependencyProperty = DependencyProperty.Register("RibbonGroupType", GetType(RibbonGroupTypes), GetType(RibbonGroupWiWaMed), New PropertyMetadata(RibbonGroupTypes.Actions))

    Public Property RibbonGroupType As RibbonGroupTypes
        Get
            Return CType(GetValue(RibbonGroupTypeProperty), RibbonGroupTypes)
        End Get
        Set(value As RibbonGroupTypes)
            SetValue(RibbonGroupTypeProperty, value)
        End Set
    End Property
End Class

Public Class RibbonButtonWiWaMed
    Inherits RibbonButton

    Public Shared ReadOnly RibbonButtonTypeProperty As DependencyProperty = DependencyProperty.Register("RibbonButtonType", GetType(ButtonTypeWiwamed), GetType(RibbonButtonWiWaMed), New PropertyMetadata(ButtonTypeWiwamed.UNKNOWN))

    Public Property RibbonButtonType As ButtonTypeWiwamed
        Get
            Return CType(GetValue(RibbonButtonTypeProperty), ButtonTypeWiwamed)
        End Get
        Set(value As ButtonTypeWiwamed)
            SetValue(RibbonButtonTypeProperty, value)
        End Set
    End Property
End Class

Public Class RibbonButtonDranoLor
    Inherits RibbonButtonWiWaMed

    Public Shadows Property RibbonButtonType As ButtonTypeDranolor
        Get
            Return CType(MyBase.RibbonButtonType, ButtonTypeDranolor)
        End Get
        Set(value As ButtonTypeDranolor)
            MyBase.RibbonButtonType = CType(value, ButtonTypeWiwamed)
        End Set
    End Property
End Class

Public Class ButtonWiwamed
    Inherits Button
End Class

Public Class ButtonDranolor
    Inherits ButtonWiwamed
End Class

Public Class RBCDataGrid
    Inherits DataGrid

    Public Sub New()
    End Sub
End Class

''' <summary>A date and a time (HH:mm) in one bindable Value.</summary>
Public Class DateTimePicker
    Inherits UserControl

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Date?), GetType(DateTimePicker),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf valueChanged))

    Private ReadOnly datePart As New DatePicker
    Private ReadOnly timePart As New TextBox With {.Width = 50, .Margin = New Thickness(4, 0, 0, 0)}
    Private updating As Boolean

    Public Sub New()
        Dim panel As New DockPanel
        DockPanel.SetDock(timePart, Dock.Right)
        panel.Children.Add(timePart)
        panel.Children.Add(datePart)
        Content = panel
        AddHandler datePart.SelectedDateChanged, Sub() partsChanged()
        AddHandler timePart.LostFocus, Sub() partsChanged()
    End Sub

    Public Property Value As Date?
        Get
            Return CType(GetValue(ValueProperty), Date?)
        End Get
        Set(value As Date?)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Sub valueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = CType(d, DateTimePicker)
        If picker.updating Then Return
        picker.updating = True
        Dim newValue = CType(e.NewValue, Date?)
        picker.datePart.SelectedDate = If(newValue.HasValue, newValue.Value.Date, CType(Nothing, Date?))
        picker.timePart.Text = If(newValue.HasValue, newValue.Value.ToString("HH:mm"), "")
        picker.updating = False
    End Sub

    Private Sub partsChanged()
        If updating Then Return
        Dim time As TimeSpan
        If Not TimeSpan.TryParse(timePart.Text, time) Then time = TimeSpan.Zero
        updating = True
        Value = If(datePart.SelectedDate.HasValue, datePart.SelectedDate.Value.Date + time, CType(Nothing, Date?))
        updating = False
    End Sub
End Class

''' <summary>Plain stand-in for the document archive (ELO), which cannot be had.</summary>
Public Class UCELODownloader
    Inherits UserControl

    Public Sub New()
        Content = New TextBlock With {.Text = "Das Dokumentenarchiv (ELO) ist nicht verbunden.", .Margin = New Thickness(5)}
    End Sub
End Class

Public Class GlobalBrushes
    Public Class Wiwamed
        Public Class Text
            Public Shared ReadOnly Property Invalid As Brush = Brushes.Red
        End Class
    End Class
End Class

Public Class OpenWebsiteCommand
    Public Shared Sub OpenWebsite(url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            LogManager.logError(ex, "Die Adresse " & url & " konnte nicht geöffnet werden.", True)
        End Try
    End Sub
End Class

Public Class VisualTreeHelpers
    Public Shared Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
        While parent IsNot Nothing AndAlso Not TypeOf parent Is T
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return CType(parent, T)
    End Function
End Class
