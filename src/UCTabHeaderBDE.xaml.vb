' A WPF user control that forms the header of a tab, showing an icon and a title for its parent
' TabItem. It swaps its context menu to match where the tab sits. While the page content is in
' edit mode it shows red bold text with a " *" mark. The constructor sets the title and icon from
' the tag, and Loaded subscribes once to the edit-mode event of an L1OverViewTabContent page.
' Closing collapses the parent TabItem and raises TabClosed with its Tag, and the context-menu
' handlers raise eventTabControlRequest with a request value and the parent tab. All parent
' lookups accept only a Parent whose exact type is TabItem.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports RBControl

Public Class UCTabHeaderBDE

    Inherits System.Windows.Controls.UserControl

    Private _tabLocation As BDETabManager.TabLocation
    Property TabLocation() As BDETabManager.TabLocation

        Get
            Return _tabLocation
        End Get

        Set(value As BDETabManager.TabLocation)

            ' The value is stored before the menu swap, so it is kept even if the resource lookup
            ' below fails.
            _tabLocation = value

            'Hier je nach state die dynamic resources ändern -> Entsprechende Menüs anzeigen
            Try
                ' A missing resource makes FindResource throw, and the empty Catch then leaves the
                ' previous context menu in place; values not listed also keep the old menu.
                Select Case _tabLocation
                    Case BDETabManager.TabLocation.Left
                        UCTabStackP.ContextMenu = FindResource("ContextMenuTabCtrlLeft")
                    Case BDETabManager.TabLocation.Right
                        UCTabStackP.ContextMenu = FindResource("ContextMenuTabCtrlRight")
                    Case BDETabManager.TabLocation.DetachedShared
                        UCTabStackP.ContextMenu = FindResource("ContextMenuTabCtrlDetachedShared")
                    Case BDETabManager.TabLocation.DetachedSingle
                        UCTabStackP.ContextMenu = FindResource("ContextMenuTabCtrlDetachedSingle")
                End Select
            Catch ex As Exception
            End Try

        End Set

    End Property

    Property TabHeaderTitle() As String

        Get
            Return UCTabText.Text
        End Get

        Set(value As String)
            ' Null or empty input is ignored, so the title can never be cleared through this
            ' property; it only changes to a non-empty value.
            If Not String.IsNullOrEmpty(value) Then
                UCTabText.Text = value
            End If
        End Set

    End Property

    Event TabClosed(tabTag As String) 'eventhandler ist in hauptwindow
    Event eventTabControlRequest(ByRef requestedAction As TabControlRequest, ByRef tabPage As TabItem)
    ''' <summary>
    ''' Loaded can fire more than once for the same element, for example when the tab re-enters the
    ''' visual tree, so this flag stops handleEditModeChanged from being subscribed twice.
    ''' </summary>
    Private isHandlerSet As Boolean = False

    ''' <summary>
    ''' The tag chooses the icon and must be non-empty; an empty title keeps whatever text UCTabText
    ''' already has.
    ''' </summary>
    Sub New(ByRef tag As String, ByRef title As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If String.IsNullOrEmpty(tag) Then
            Throw New Exception("Error: Element 'tag' cannot be empty when creating a TabHeader")
        Else
            TabHeaderTitle = title
            changeImageSource(tag)
        End If

    End Sub

    Private Sub UCTabHeader_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        If Not isHandlerSet Then
            'Checken, ob Seite einen Einträgen-Tab hat. Wenn ja, den EditModechanged Eventhandler joinen, um auf Bearbeitungsstatus zu reagieren
            Dim parentTab As TabItem = getParentTabPage()
            If Not IsNothing(parentTab) Then
                If Not IsNothing(parentTab.Content) Then
                    If (GetType(L1OverViewTabContent).IsAssignableFrom(parentTab.Content.GetType)) Then

                        ' getParentTabPage is called a second time here and returns the same
                        ' TabItem checked above.
                        AddHandler CType(getParentTabPage().Content, L1OverViewTabContent).editModeChangedNotShared, AddressOf handleEditModeChanged
                        isHandlerSet = True 'Eventhandler nur EINMAL joinen
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns Parent only when its runtime type is exactly TabItem, so subclasses are rejected;
    ''' any other parent is logged as a fatal error and a null parent returns Nothing without
    ''' logging.
    ''' </summary>
    Private Function getParentTabPage() As TabItem

        Dim parentElement As DependencyObject = Me.Parent

        'Test, ob auch wirklich relevantes Tabpage 
        Try
            If Not IsNothing(parentElement) Then
                If (Not IsNothing(parentElement)) AndAlso
                    (parentElement.GetType = GetType(TabItem)) Then
                    Return CType(parentElement, TabItem)
                Else
                    Throw New Exception("Fehler beim Finden vom parentTab in TabHeader: Parent ist kein TabItem sondern " & parentElement.GetType.ToString)
                End If
            End If
        Catch ex As Exception
            LogManager.logFatalError(ex, "Fehler beim Finden vom parentTab in TabHeader: Parent ist kein TabItem sondern " & If(Not IsNothing(parentElement), parentElement.GetType.ToString, " ist nothing."), True)
        End Try

        'Wenn kein gültiges Tabpage gefunden, gib null zurück
        Return Nothing

    End Function

    Private Sub handleEditModeChanged(isEdit As Boolean)
        Try
            If isEdit Then
                Me.Foreground = Brushes.Red
                Me.FontWeight = System.Windows.FontWeights.Bold

                ' The EndsWith check keeps repeated edit notifications from stacking marks, so
                ' "Orders" becomes "Orders *" once.
                If Not TabHeaderTitle.EndsWith(" *") Then
                    TabHeaderTitle = TabHeaderTitle & " *"
                End If
            Else
                Me.Foreground = Brushes.Black
                Me.FontWeight = System.Windows.FontWeights.Normal

                If TabHeaderTitle.EndsWith(" *") Then
                    ' Replace removes every " *" in the title, not only the trailing one: "A * B
                    ' *" becomes "A B".
                    TabHeaderTitle = TabHeaderTitle.Replace(" *", "")
                End If
            End If

        Catch ex As Exception
            LogManager.logDebug("Failed in UCTabHeader.handleEditModeChanged - " & ex.Message, True, Nothing)
        End Try
    End Sub

    Public Function closeThisTab() As Boolean

        ' parentTab starts as Nothing, so the branch below always runs and resolves the TabItem
        ' from Parent.
        Dim parentTab As TabItem = Nothing 'Wird nur selten gebraucht. Daher erst checken, ob wirklich nötig und dann holen

        If IsNothing(parentTab) Then 'Prüfen, ob das tabItem evt schon übergeben wurde

            If Not IsNothing(Me.Parent) AndAlso 'Test, ob auch parent ein tabitem
            (Me.Parent.GetType = GetType(TabItem)) Then
                parentTab = CType(Me.Parent, TabItem)

                'In Seiten - Content nach Flag suchen, ob gerade Änderungen offen. Wenn ja, Fehlermeldung anzeigen
                If Not IsNothing(parentTab) AndAlso
                Not IsNothing(parentTab.Content) AndAlso
                (GetType(L1OverViewTabContent).IsAssignableFrom(parentTab.Content.GetType)) Then
                    ' Pages in edit mode ask for confirmation; Cancel returns False and leaves the
                    ' tab visible and no event raised.
                    If CType(parentTab.Content, L1OverViewTabContent).overViewEditMode Then

                        If MessageBox.Show("Die Seite " & TabHeaderTitle & " befindet sich im Bearbeitungsmodus. " & Environment.NewLine & "Trotzdem schließen?", "Seite schließen", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then
                            'Seite nicht schließen
                            Return False
                        End If
                    End If
                End If
            Else
                LogManager.logFatalError(Nothing, "Fehler beim Schließen des Tabs: Parent ist kein TabItem sondern " & Me.Parent.GetType.ToString, True)
                Return False
            End If

        End If

        ' The TabItem is only collapsed here, not removed; what happens to it afterwards is left
        ' to the TabClosed handler, which receives the Tag.
        parentTab.Visibility = Visibility.Collapsed
        RaiseEvent TabClosed(parentTab.Tag)

        Return True

    End Function

#Region "Contextmenu Handler"

    Private Sub ContextMenu_CloseOtherTabs(sender As Object, e As System.Windows.RoutedEventArgs)

        ' getParentTabPage may return Nothing, and it is passed on as is, so handlers of
        ' eventTabControlRequest must cope with a null tab.
        Dim parentTab As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.CloseOtherTabs, parentTab)

    End Sub

    Private Sub ContextMenu_MoveToRight(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim parentTab As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.MoveTab, parentTab)

    End Sub

    Private Sub ContextMenu_Detach(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim parentTab As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.DetachTab, parentTab)

    End Sub

    Private Sub ContextMenu_UnDetach(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim parentTab As TabItem = getParentTabPage()
        RaiseEvent eventTabControlRequest(TabControlRequest.UnDetachTab, parentTab)

    End Sub

#End Region

    Private Sub changeImageSource(tag As String)

        'Image - Source holen
        Try 'Prüfen, ob im tag-attribut des parent tabitems ein Verweis auf Pfad zu bild liegt
            ' A registered icon is used first and sized to 20x20; the fallbacks below keep the
            ' image's own size.
            If Not IsNothing(BDETabManager.TabIcon(tag)) Then
                UCTabImage.Source = BDETabManager.TabIcon(tag)
                UCTabImage.Width = 20
                UCTabImage.Height = 20
            Else
                'Icon aus eigens definierten Resourcedictionary
                Dim bmImage As New BitmapImage()
                bmImage.BeginInit()
                bmImage.CacheOption = BitmapCacheOption.OnLoad

                ' The tag becomes the file name, so tag "Test" asks for
                ' "/RBControl;component/Resources/Images/TabPages/32x32/Test.png".
                bmImage.UriSource = New Uri("/RBControl;component/Resources/Images/TabPages/32x32/" & tag & ".png", UriKind.Relative)
                UCTabImage.Source = bmImage
                ' With OnLoad the image is loaded during EndInit, so an invalid path throws here
                ' and reaches the outer Catch.
                bmImage.EndInit()

            End If
        Catch ex As Exception
            'Fehler vermutlich, weil pfad ungültig. Prüfen, ob es eine vordefinierte resource gibt, die den tag wiederspiegelt. Z.B. "Test" -> resource.tab.Test
            'Falls nicht, falle zurück zu "generic.png" -> resource.tab.generic  
            Try
                ' TryFindResource returns Nothing when the key is missing rather than throwing, so
                ' the header is then left without an icon; the generic icon below runs only when
                ' this block throws, for example when the resource is not a BitmapImage.
                Dim bmImage As BitmapImage = CType(Application.Current.TryFindResource("Bitmap.Tab." & tag & ".Small"), BitmapImage)

                UCTabImage.Source = bmImage
            Catch ex2 As Exception
                LogManager.logDebug("Image Resource für Button '" & tag & "' nicht gefunden. Setze Standardicon", True, Nothing)

                Dim bmImage As New BitmapImage()
                bmImage.BeginInit()
                bmImage.CacheOption = BitmapCacheOption.OnLoad

                bmImage.UriSource = New Uri("/RBControl;component/Resources/Images/RBCOM_Icon.png", UriKind.Relative)
                UCTabImage.Source = bmImage
                bmImage.EndInit()
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Only a released middle button closes the tab; other buttons stay unhandled so the
    ''' right-click context menu still opens.
    ''' </summary>
    Private Sub UCTabStackP_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles UCTabStackP.MouseUp
        If e.ChangedButton = Input.MouseButton.Middle AndAlso
        e.ButtonState = Input.MouseButtonState.Released Then

            closeThisTab()
            ' The event is marked handled even when closeThisTab returned False because the user
            ' cancelled.
            e.Handled = True
        Else
            e.Handled = False
        End If
    End Sub

End Class
