' Draws one day cell of the month grid, highlights it as today or selected, and turns
' double-clicks and context-menu choices into eventRequestForCalendar requests that carry the
' cell's date. Hovering starts a 1.2-second timer; when it fires, the preview popup built in the
' dayPreview setter opens at the mouse. The popup closes once the mouse has left both the cell and
' the popup, or when the popup is clicked. The popup exists only after dayPreview is assigned, so
' the popup routines check it for Nothing first.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Threading
Imports System.Timers
Imports TalreNia.UCTabCalendar
Imports RBControl

Partial Public Class ucDayBox
    Implements IDayBox
#Region "Member"

    Private _representedDate As Date
    Private _isSelected As Boolean
    Private _isToday As Boolean
    Private _popupOverviewDayElement As ucDayBoxLarge
    Private _personalDayOverViewPopup As Popup
    Public Event eventRequestForCalendar As IDayBox.eventRequestForCalendarEventHandler Implements IDayBox.eventRequestForCalendar
    ''' <summary>
    ''' Elapsed fires on a thread-pool thread, so showPopupOverview has to marshal to the
    ''' dispatcher; the 1200 ms interval is the hover delay.
    ''' </summary>
    Private WithEvents hoverTimer As New Timers.Timer With {.Interval = 1200, .Enabled = False}
#End Region
#Region "Init"
    Public ReadOnly Property RepresentedDate As Date
        Get
            Return _representedDate
        End Get

    End Property

    Public Property IsToday As Boolean Implements IDayBox.IsToday
        Get
            Return _isToday
        End Get
        Set(value As Boolean)
            _isToday = value
            updateHighlighting()
        End Set
    End Property

    Public Property IsSelected As Boolean Implements IDayBox.IsSelected
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            updateHighlighting()
        End Set
    End Property


    Public Property dayPreview As ucDayBoxLarge
        Get
            Return _popupOverviewDayElement
        End Get
        Set(value As ucDayBoxLarge)
            ' Wraps the preview in a padded, shadowed border inside a fixed-width popup placed at
            ' the mouse pointer. StaysOpen keeps it from closing on outside clicks, which leaves
            ' closing to hidePopupOverview and closePopupForGood.
            _popupOverviewDayElement = value
            Dim _dayoverviewBorderHolder As New Border
            Dim _dayoverviewDropshadow As New DropShadowEffect
            _dayoverviewDropshadow.ShadowDepth = 6
            _dayoverviewBorderHolder.Effect = _dayoverviewDropshadow
            _dayoverviewBorderHolder.BorderThickness = New Thickness(1)
            _dayoverviewBorderHolder.Child = _popupOverviewDayElement
            _dayoverviewBorderHolder.Padding = New Thickness(5)
            _personalDayOverViewPopup = New Primitives.Popup
            _personalDayOverViewPopup.AllowsTransparency = True
            _personalDayOverViewPopup.Placement = PlacementMode.Mouse

            _personalDayOverViewPopup.IsOpen = False
            _personalDayOverViewPopup.StaysOpen = True

            _personalDayOverViewPopup.Child = _dayoverviewBorderHolder
            _personalDayOverViewPopup.Width = 400

            AddHandler Me.MouseEnter, AddressOf Me.startHoverTimer
            AddHandler Me.MouseLeave, AddressOf Me.hidePopupOverview

            AddHandler _personalDayOverViewPopup.MouseLeave, AddressOf Me.hidePopupOverview
            AddHandler _personalDayOverViewPopup.MouseDown, AddressOf closePopupForGood
        End Set
    End Property

    Public Sub New(ByRef _displayDate As Date)

        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _representedDate = _displayDate
        ' Comparing formatted day strings ignores the time of day, so a date of today at 14:30
        ' still marks the cell as today.
        If RepresentedDate.ToString("dd.MM.yyyy") = Date.Today.ToString("dd.MM.yyyy") Then
            Me.IsToday = True
        End If

    End Sub
#End Region
#Region "Popup-Modul"

    Private Delegate Sub showPopupOverviewDelegate()
    Private Sub startHoverTimer()
        ' Stopping before starting restarts the countdown, so each new mouse entry waits the full
        ' interval.
        hoverTimer.Stop()
        hoverTimer.Start()
    End Sub
    Private Sub showPopupOverview() Handles hoverTimer.Elapsed
        ' On the timer thread the call re-enters itself through Dispatcher.Invoke and returns. The
        ' UI-thread branch then stops the auto-repeating timer before opening the popup.
        If Not Me.Dispatcher.CheckAccess Then ' then we are not in GUI thread
            Try
                Me.Dispatcher.Invoke(New showPopupOverviewDelegate(AddressOf Me.showPopupOverview), New Object() {})
            Catch ex As System.Threading.ThreadInterruptedException

            End Try
        Else
            hoverTimer.Stop()
            If Not IsNothing(_personalDayOverViewPopup) AndAlso _personalDayOverViewPopup.IsOpen = False Then
                _personalDayOverViewPopup.IsOpen = True
                _personalDayOverViewPopup.BringIntoView()
            End If
        End If
    End Sub
    Private Sub hidePopupOverview()
        hoverTimer.Stop()


        ' Moving from the cell into the popup, or from the popup back into the cell, keeps it open
        ' because the other is still under the mouse; it closes only when neither is.
        If Not IsNothing(_personalDayOverViewPopup) AndAlso _personalDayOverViewPopup.IsOpen AndAlso Not Me.IsMouseOver AndAlso Not _personalDayOverViewPopup.IsMouseOver Then
            _personalDayOverViewPopup.IsOpen = False
        End If
    End Sub

    Private Sub closePopupForGood(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim _p As Popup = TryCast(sender, Popup)
        If Not IsNothing(_p) Then
            _p.IsOpen = False
        End If
    End Sub

#End Region

    Private Sub updateHighlighting() Implements IDayBox.updateHighlighting
        ' Selection takes precedence over today; only the today branch changes the background and
        ' the number colour.
        If IsSelected Then
            dayboxContainer.BorderBrush = GlobalBrushes.RBCOM.Green
            dayboxContainer.BorderThickness = New Thickness(2)
        ElseIf IsToday Then
            dayboxContainer.Background = GlobalBrushes.Dranolor.Gray
            lblDayNumber.Foreground = Brushes.Black
            dayboxContainer.BorderBrush = GlobalBrushes.RBCOM.DarkGray
            dayboxContainer.BorderThickness = New Thickness(2)
        Else
            dayboxContainer.BorderBrush = GlobalBrushes.Dranolor.DarkestGray
            dayboxContainer.BorderThickness = New Thickness(0.5)
        End If
    End Sub


    Private Sub handleDoubleClickNewAppointment(sender As Object, e As MouseButtonEventArgs)
        ' Already-handled events are ignored, and the event is claimed before the request is
        ' raised.
        If Not e.Handled Then
            e.Handled = True
            ' A double-click that started inside an appointment control is not a request for a new
            ' appointment.
            If CBool(isVisualAnchestorMe(e.OriginalSource)) Then
                RaiseEvent eventRequestForCalendar(RequestType.CreateAppointment, RepresentedDate, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks up the Parent chain from the clicked element. Reaching the day box itself, or an
    ''' element without a parent, yields True, while meeting an appointment control as a parent
    ''' yields False. Late binding on obj.Parent lets any object be passed.
    ''' </summary>
    Private Function isVisualAnchestorMe(ByRef obj As Object)
        If Not IsNothing(obj) Then
            If TypeOf (obj) Is ucDayBox Then
                Return True
            ElseIf Not IsNothing(obj.Parent) Then
                If TypeOf obj.Parent Is UCAppointmentTabCalendar Or TypeOf obj.Parent Is UCAppointmentInDashboard Then
                    Return False
                Else
                    Return isVisualAnchestorMe(obj.Parent)
                End If
            End If

        End If
        Return True
    End Function


#Region "Context Menu"
    Private Sub ContextMenuDayViewClick(sender As Object, e As RoutedEventArgs)
        ' Each menu choice raises the same event with a different request type and this cell's
        ' date, leaving the actual switch or creation to the handler.
        RaiseEvent eventRequestForCalendar(RequestType.SwitchToDayView, Me.RepresentedDate, Nothing)
    End Sub
    Private Sub ContextMenuWeekViewClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(RequestType.SwitchToWeekView, Me.RepresentedDate, Nothing)
    End Sub

    Private Sub ContextMenuNewApptClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(RequestType.CreateAppointment, RepresentedDate, Nothing)
    End Sub
    Private Sub ContextMenuNewTicketClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(RequestType.CreateTicket, RepresentedDate, Nothing)
    End Sub
#End Region
End Class
