' Shows one calendar day as a scrollable column of quarter-hour rows, with hour labels beside an
' appointment grid, for use in day view, week view or as a popup. Grid rows map to times through
' getTimeFromRowNumber. The drop, double-click and context-menu handlers all use it, so dragging a
' tile rewrites its start and end and each create request carries the clicked time. Rows before
' 6:00 and from 21:00 are collapsed at construction and expand when an added tile reaches them.
' RepresentedDate, IsToday and IsSelected feed updateHighlighting, and requests to the hosting
' calendar leave through eventRequestForCalendar.
Imports TalreNia.UCTabCalendar
Imports ViewOptions = TalreNia.ICalendarView.ViewOptions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Public Class ucDayBoxLarge
    Inherits UserControl
    Implements IDayBox
    'Herausgelöste Controlerweiterung aus ucDayOverview, für einheitliche Verwendung in allen Kalenderansichten
    Private _representedDate As Date
    Private _isSelected As Boolean
    Private _isToday As Boolean
    ''' <summary>
    ''' Set once in the constructor; in day view it collapses the navigation and fixes the box to
    ''' 300 wide and at most 800 high.
    ''' </summary>
    Private isPopup As Boolean
    Public Event eventRequestForCalendar(ByRef requestType As RequestType, ByRef requestedDate As Date, ByRef Appointment As RBControl.IAppointment) Implements IDayBox.eventRequestForCalendar
    Private _boxWidth As Integer = 500
    Private _viewtype As ViewOptions = ViewOptions.DayView
    ''' <summary>
    ''' Used here and in lastDisplayedHour only for the error message in toggleOnlyMainHours; the
    ''' hidden range itself comes from the row bounds there.
    ''' </summary>
    Private Const firstDisplayedHour As Integer = 6
    Private Const lastDisplayedHour As Integer = 20
    Public Property RepresentedDate As Date
        Get
            Return _representedDate
        End Get
        Set(value As Date)
            _representedDate = value
            ' Only the formatted day is compared, so any time of day on today's date counts as
            ' today; assigning through IsToday also repaints the highlighting.
            If value.ToString("dd.MM.yyyy") = Date.Today.ToString("dd.MM.yyyy") Then
                Me.IsToday = True
            Else
                Me.IsToday = False
            End If
        End Set
    End Property

    Public Property ViewType As ViewOptions
        Get
            Return _viewtype
        End Get
        Set(value As ViewOptions)
            _viewtype = value
            ' The items are late bound. Only exact MenuItem instances are touched: the day or week
            ' item matching the new view is checked and every other item is unchecked, so in month
            ' view none stays checked.
            For Each obj In BorderDayView.ContextMenu.Items
                If obj.GetType Is GetType(MenuItem) Then
                    If obj.Name = "ContextMenuDayboxDayView" And _viewtype = ViewOptions.DayView Then
                        obj.IsChecked = True
                    ElseIf obj.Name = "ContextMenuDayboxWeekView" And _viewtype = ViewOptions.WeekView Then
                        obj.IsChecked = True
                    Else
                        obj.IsChecked = False
                    End If
                End If
            Next
            togglePrevNextBoxesEtc()
        End Set
    End Property


    Public Property IsToday As Boolean Implements IDayBox.IsToday
        Get
            Return _isToday
        End Get
        Set(value As Boolean)
            _isToday = value 'Markiere heutiges Datum, falls aktuelles Datum angezeigt wird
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
    Public Sub New(_displayDate As Date, _viewtype As ICalendarView.ViewOptions, Optional ByRef isPopupView As Boolean = False)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        'Globale Kalenderelemente werden von Oberkakendermodule vorgegeben
        isPopup = isPopupView
        ' isPopup must already be set, because the ViewType setter lays out the box from it;
        ' RepresentedDate follows and triggers the first highlighting.
        Me.ViewType = _viewtype
        Me.RepresentedDate = _displayDate
        ' Sharing the menu lets the new appointment and new ticket handlers read the clicked
        ' label's row from PlacementTarget. MouseDoubleClick is raised only on a Control, so each
        ' quarter-hour label gets the double-click handler itself.
        For Each obj In appointmentGrid.Children
            If TypeOf obj Is Label Then
                DirectCast(obj, Label).ContextMenu = BorderDayView.ContextMenu
                AddHandler DirectCast(obj, Label).MouseDoubleClick, AddressOf handleDoubleClickNewAppointment
            End If
        Next
        ' The box starts collapsed to the main hours; addAppointmentToGrid may expand it again.
        Me.toggleOnlyMainHours(True)
    End Sub
    Public Sub addAppointmentToGrid(ByRef apptCtrl As UCBaseAppointmentControl)
        appointmentGrid.Children.Add(apptCtrl)
        ' The caller has set the tile's rows: any row outside the main rows 28 to 87 (6:00 to
        ' 21:00) expands. Nothing here collapses the rows again.
        If Grid.GetRow(apptCtrl) < 28 OrElse Grid.GetRow(apptCtrl) + Grid.GetRowSpan(apptCtrl) > 88 Then
            Me.toggleOnlyMainHours(False)
        End If
    End Sub

    Private Sub togglePrevNextBoxesEtc()
        ' Week view hides the arrows but keeps their space and shows the weekday label, while day
        ' view collapses all three. Any other view leaves the visibility as it is.
        Select Case Me.ViewType
            Case ViewOptions.WeekView
                DayGoNext.Visibility = Windows.Visibility.Hidden
                DayGoPrev.Visibility = Windows.Visibility.Hidden
                LblDayOfWeek.Visibility = Windows.Visibility.Visible

            Case ViewOptions.DayView
                If isPopup Then
                    DayGoNext.Visibility = Windows.Visibility.Collapsed
                    DayGoPrev.Visibility = Windows.Visibility.Collapsed
                    LblDayOfWeek.Visibility = Windows.Visibility.Collapsed
                    BorderDayView.Width = 300
                    BorderDayView.MaxHeight = 800
                Else
                    DayGoNext.Visibility = Windows.Visibility.Collapsed
                    DayGoPrev.Visibility = Windows.Visibility.Collapsed
                    LblDayOfWeek.Visibility = Windows.Visibility.Collapsed
                End If
        End Select
    End Sub
    Private Sub appointmentGrid_Drop(sender As Object, e As DragEventArgs) Handles appointmentGrid.Drop
        ' Only drags carrying both the tile and its previous row are handled; anything else
        ' dropped here is ignored.
        If e.Data.GetDataPresent("appointmentObject") And e.Data.GetDataPresent("oldRowNumber") Then
            Dim apt As UCAppointmentTabCalendar = e.Data.GetData("appointmentObject")
            Dim oldRow As Double = e.Data.GetData("oldRowNumber")
            Dim newRow As Integer = Grid.GetRow(e.Source)
            ' Row 0 is not a valid target, and dropping on the original row of the same day does
            ' nothing.
            If Not IsNothing(apt) And newRow > 0 And (oldRow <> newRow OrElse apt.AppointmentData.startTime.Date <> _representedDate.Date) Then
                Grid.SetRow(apt, newRow)
                ' For example, row 44 gives (44 - 4) * 15 = 600 minutes, which is 10:00, so a 9:00
                ' to 10:30 entry becomes 10:00 to 11:30.
                Dim newTime As Date = getTimeFromRowNumber(newRow)
                ' The entry keeps its length and is saved, which reloads the view.
                Dim duration As TimeSpan = apt.AppointmentData.endTime - apt.AppointmentData.startTime
                ' If the nested edit cannot be begun, the times are left unchanged and nothing is
                ' saved.
                If Not DirectCast(apt.AppointmentData, RBControl.BaseClassData).BeginNestedEdit(DirectCast(apt.AppointmentData, RBControl.BaseClassData)) Then Exit Sub
                apt.AppointmentData.startTime = newTime
                apt.AppointmentData.endTime = newTime + duration
                DirectCast(apt.AppointmentData, RBControl.BaseClassData).Save()
            End If
        End If
    End Sub
    Private Function getTimeFromRowNumber(ByRef rowNumber As Integer) As Date
        Dim timeToShow As Date = _representedDate.Date
        ' Row 0 or below returns midnight of the represented day.
        If rowNumber > 0 Then
            Dim minutesToAdd As Integer
            ' Row 4 is midnight and each row adds a quarter hour: row 28 is 6:00 and row 87 is
            ' 20:45. Rows 1 to 3 give negative minutes, so row 1 yields 23:15 of the previous day.
            minutesToAdd = (rowNumber - 4) * 15
            timeToShow = timeToShow.AddMinutes(minutesToAdd)
        End If
        Return timeToShow
    End Function
    Private Sub updateHighlighting() Implements IDayBox.updateHighlighting
        Dim bdrColor As Media.Brush
        Dim bdrThickness As Thickness
        Dim fgColor As Media.Brush
        ' Selection wins over today: a selected box on today's date gets the green border and
        ' label, not the red label.
        If IsSelected Then 'Euer Boxenhighlighting
            bdrColor = RBControl.GlobalBrushes.VELNEVIA.Green
            fgColor = RBControl.GlobalBrushes.VELNEVIA.Green
            bdrThickness = New Thickness(1.5)
        ElseIf IsToday Then
            bdrColor = RBControl.GlobalBrushes.Dranolor.LightGray
            fgColor = Media.Brushes.Red
            bdrThickness = New Thickness(0.5, 1.5, 0.5, 1.5)
        Else 'No Highlighting needed
            bdrColor = RBControl.GlobalBrushes.Dranolor.LightGray
            bdrThickness = New Thickness(0.5, 1.5, 0.5, 1.5)
            fgColor = RBControl.GlobalBrushes.VELNEVIA.DarkGray
        End If
        BorderDayView.BorderBrush = bdrColor
        LblDayOfWeek.Foreground = fgColor
        BorderDayView.BorderThickness = bdrThickness
    End Sub
    Public Sub hideFirstColumn()
        ' The hour labels take no width and the appointment column gets all remaining space.
        ColumnHour.Width = New GridLength(0)
        ColumnAppointments.Width = New GridLength(1, GridUnitType.Star)
    End Sub
    Private Sub ucDayBoxLarge_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' If a tile has already expanded the rows before loading, this still scrolls to the
        ' main-hours marker rather than the all-hours one.
        Dim firstParent As UIElement = VisualTreeHelper.GetParent(ScrollPointMainHours)
        Dim mainHoursPoint As Point = ScrollPointMainHours.TranslatePoint(New Point(0, 0), firstParent)
        ScrDayOverview.ScrollToVerticalOffset(mainHoursPoint.Y)
    End Sub

    Public Sub toggleOnlyMainHours(ByRef showOnlyMain As Boolean)
        Try
            Dim counter As Integer = 0
            Dim appointmentRowCounter As Integer = 0
            ' Rows 28 to 87 are 6:00 to 20:45 under getTimeFromRowNumber and are never resized
            ' here; only the rows before and after them change.
            Dim firstDisplayedRow As Integer = 28
            Dim lastDisplayedRow As Integer = 87
            ' Expanded rows get the fixed height of the XAML's quarter-hour rows, so that the hour
            ' labels and the appointment rows stay level (star rows inside the ScrollViewer take
            ' their content's height).
            Dim maxRowHeight As New GridLength(15)
            Dim minRowHeight As New GridLength(0) 'Auto geht nicht wegen dynamischer Größenänderung
            Dim newheight As GridLength = If(showOnlyMain, minRowHeight, maxRowHeight)

            For Each rDef As RowDefinition In gridHourLabels.RowDefinitions
                If counter < firstDisplayedRow Then
                    rDef.Height = newheight
                ElseIf counter > lastDisplayedRow Then
                    rDef.Height = newheight

                End If
                counter += 1
            Next
            ' The appointment rows are resized with the same bounds as the hour labels, so both
            ' grids stay level.
            For Each rDef As RowDefinition In appointmentGrid.RowDefinitions
                If appointmentRowCounter < firstDisplayedRow Then
                    rDef.Height = newheight
                ElseIf appointmentRowCounter > lastDisplayedRow Then
                    rDef.Height = newheight
                End If
                appointmentRowCounter += 1
            Next
            ' After expanding, the view jumps to the all-hours marker; collapsing does not scroll.
            If Not showOnlyMain Then
                Dim firstParent As UIElement = VisualTreeHelper.GetParent(ScrollPointAllHours)
                Dim allHoursPoint As Point = ScrollPointAllHours.TranslatePoint(New Point(0, 0), firstParent)
                ScrDayOverview.ScrollToVerticalOffset(allHoursPoint.Y)
            End If

        Catch ex As Exception
            RBControl.LogManager.logError(ex, "Failed to hide hours 0 -" & firstDisplayedHour & " and " & lastDisplayedHour & " -24", True, False)
        End Try

    End Sub

    Private Sub handleDoubleClickNewAppointment(sender As Object, e As MouseButtonEventArgs)
        ' Marking the click handled stops it bubbling further, then a new appointment is requested
        ' at the clicked quarter hour with no appointment object.
        e.Handled = True
        Dim rowNumber As Integer = Grid.GetRow(e.Source)
        Dim clickedTime As Date = getTimeFromRowNumber(rowNumber)
        RaiseEvent eventRequestForCalendar(RequestType.CreateAppointment, clickedTime, Nothing)
    End Sub

    Private Sub ContextMenuDayViewClick(sender As Object, e As RoutedEventArgs)
        ' The view-switch items only ask the calendar for the change with this day's date; the
        ' check marks are updated when ViewType is set.
        RaiseEvent eventRequestForCalendar(RequestType.SwitchToDayView, _representedDate, Nothing)
    End Sub

    Private Sub ContextMenuWeekViewClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(RequestType.SwitchToWeekView, _representedDate, Nothing)
    End Sub

    Private Sub ContextMenuMonthViewClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(RequestType.SwitchToMonthView, _representedDate, Nothing)
    End Sub
    Private Sub ContextMenuNewApptClick(sender As Object, e As RoutedEventArgs)
        ' Stays 0 when the menu was opened on something other than a label or the casts fail, and
        ' row 0 maps to midnight of this day.
        Dim rowNumber As Integer = 0
        Try
            Dim tempParent As ContextMenu = CType(CType(sender, MenuItem).Parent, ContextMenu)
            If TypeOf tempParent.PlacementTarget Is Label Then
                rowNumber = Grid.GetRow(tempParent.PlacementTarget)
            End If

        Catch ex As Exception

        End Try
        Dim clickedTime As Date = getTimeFromRowNumber(rowNumber)
        RaiseEvent eventRequestForCalendar(RequestType.CreateAppointment, clickedTime, Nothing)

    End Sub

    ''' <summary>
    ''' Same row lookup as ContextMenuNewApptClick, but it requests a ticket instead of an
    ''' appointment.
    ''' </summary>
    Private Sub ContextMenuNewTicketClick(sender As Object, e As RoutedEventArgs)
        Dim rowNumber As Integer = 0
        Try
            Dim tempParent As ContextMenu = CType(CType(sender, MenuItem).Parent, ContextMenu)
            If TypeOf tempParent.PlacementTarget Is Label Then
                rowNumber = Grid.GetRow(tempParent.PlacementTarget)
            End If

        Catch ex As Exception

        End Try
        Dim clickedTime As Date = getTimeFromRowNumber(rowNumber)
        RaiseEvent eventRequestForCalendar(RequestType.CreateTicket, clickedTime, Nothing)

    End Sub
End Class
