' A day calendar view that shows one date in a single large day box and lays that day's
' appointments out on a grid of 15-minute rows, placing overlapping entries side by side in
' columns. All-day entries and those running past midnight go to a strip instead. The shown date,
' the appointment list and the day box are shared state: the constructor stores the first two and
' then builds the box, which loads and fills at once. Paging moves the date, updates the box and
' reloads with refresh. Each appointment control and the day box forward their requests through
' the view's one event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports RBControl
Imports RBControl.HelperClasses

Partial Public Class ucDayView
    Inherits UserControl
    Implements ICalendarView

    ''' <summary>
    ''' Stored as given, so the in-place sort in fillAppointmentGrid reorders the caller's list too;
    ''' Nothing here makes loadDayAndAppointments fetch a list.
    ''' </summary>
    Private _appointmentList As List(Of IAppointment)

    Public Property appointmentList As List(Of IAppointment) Implements ICalendarView.appointmentList
        Get
            Return _appointmentList
        End Get
        Set(value As List(Of IAppointment))
            _appointmentList = value
        End Set
    End Property

    ''' <summary>
    ''' Paging moves this by whole days and keeps its time part; a year below 1900 stops any loading
    ''' or filling.
    ''' </summary>
    Private _DisplayStartDate As Date

    Public Property displayStartDate As Date Implements ICalendarView.displayStartDate
        Get
            Return _DisplayStartDate
        End Get
        Set(value As Date)
            _DisplayStartDate = value
        End Set
    End Property

    Public Event EventRequestFromChildToCalendar As ICalendarView.EventRequestFromChildToCalendarEventHandler Implements ICalendarView.EventRequestFromChildToCalendar


    ''' <summary>
    ''' Created once per BuildCalendarUI and reused by every later fill; paging changes its
    ''' RepresentedDate instead of replacing it.
    ''' </summary>
    Dim DayElement As ucDayBoxLarge

    ' Kept, so that the handler added while the view is shown can be removed again.
    Private ReadOnly redrawOnAppointmentsChanged As UCTabCalendar.AppointmentsChangedEventHandler = Sub()
                                                                                                      Me.loadDayAndAppointments()
                                                                                                  End Sub

    Public ReadOnly Property viewOption As ICalendarView.ViewOptions Implements ICalendarView.viewOption
        Get
            Return ICalendarView.ViewOptions.DayView
        End Get
    End Property

    ''' <summary>
    ''' The date and list must be stored before BuildCalendarUI runs, since it reads both and only
    ''' fetches appointments when the list is Nothing.
    ''' </summary>
    Public Sub New(_displayDate As Date, appointments As List(Of IAppointment))
        MyBase.New()
        InitializeComponent()
        _DisplayStartDate = _displayDate
        appointmentList = appointments

        Me.BuildCalendarUI()

        ' Without refresh the current list is kept unless it is Nothing, and the grid is then
        ' redrawn from it. The view follows the event only while it is shown, so a view that the
        ' calendar has replaced is released.
        AddHandler Loaded, Sub() AddHandler UCTabCalendar.AppointmentsChanged, redrawOnAppointmentsChanged
        AddHandler Unloaded, Sub() RemoveHandler UCTabCalendar.AppointmentsChanged, redrawOnAppointmentsChanged
    End Sub

    Private Sub BuildCalendarUI()
        ' Clearing the container before adding keeps exactly one day box in it even if this runs
        ' again.
        Me.DayElement = New ucDayBoxLarge(displayStartDate, ICalendarView.ViewOptions.WeekView, False)


        DayElementContainer.Children.Clear()
        DayElementContainer.Children.Add(DayElement)

        ' The default Date (year 1) lands here, leaving an empty box with no handlers and no
        ' appointments.
        If displayStartDate.Year >= 1900 Then
            AddHandler DayElement.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement
            AddHandler DayElement.MouseLeftButtonUp, AddressOf Me.DayElement_Click

            Me.loadDayAndAppointments()
        End If
    End Sub
    ''' <summary>
    ''' Called with refresh False at build time and on AppointmentsChanged, and with True by paging,
    ''' which passes refresh on to the list loader.
    ''' </summary>
    Public Sub loadDayAndAppointments(Optional refresh As Boolean = False) Implements ICalendarView.loadDayAndAppointments
        If IsNothing(displayStartDate) = False Then
            If displayStartDate.Year >= 1900 Then
                lblDayOfWeek.Content = CalendarHelper.TranslateDay(displayStartDate)
                ' Paging sets the box's RepresentedDate before calling here, so the label colour
                ' follows the newly shown day.
                If DayElement.IsToday Then
                    lblDayOfWeek.Foreground = Brushes.Red
                Else
                    lblDayOfWeek.Foreground = GlobalBrushes.VELNEVIA.DarkGray
                End If


                If IsNothing(appointmentList) Or refresh Then
                    appointmentList = UCTabCalendar.LoadAppointmentList(ICalendarView.ViewOptions.DayView, displayStartDate, refresh)
                End If

                Me.fillAppointmentGrid()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the box from scratch on each call. Any exception is logged and swallowed, so a
    ''' failure partway leaves the grid partly filled.
    ''' </summary>
    Private Sub fillAppointmentGrid()
        Try
            If appointmentList IsNot Nothing Then
                Dim appointmentsToRemove As New List(Of UCAppointmentTabCalendar)

                ' Matches are gathered first and removed in a second loop, because removing from
                ' Children while enumerating it would throw.
                For Each AppointmentElement In DayElement.appointmentGrid.Children
                    If AppointmentElement.GetType.Equals(GetType(UCAppointmentTabCalendar)) Then
                        appointmentsToRemove.Add(AppointmentElement)
                    End If
                Next

                For Each aptToRemove As UCAppointmentTabCalendar In appointmentsToRemove
                    DayElement.appointmentGrid.Children.Remove(aptToRemove)
                Next


                DayElement.AllDayEventStack.Children.Clear()

                ' Each inner list holds non-overlapping appointments in start order; filling
                ' starts with one empty column.
                Dim appointmentColumns As New List(Of List(Of IAppointment))
                appointmentColumns.Add(New List(Of IAppointment))
                ' Sorting by start lets the placement loop compare only a column's last entry with
                ' the new one.
                appointmentList.Sort(Function(x, y) x.startTime.CompareTo(y.startTime))
                Dim HiddenAppointments As New List(Of IAppointment)

                For Each _appointment In appointmentList
                    Dim addNewColumn As Boolean = False
                    Dim addedAppointment As Boolean = False

                    ' All-day appointments and those running past the end of the shown day go to the
                    ' strip. They never enter a column, so they take no space in the time grid.
                    If _appointment.isAllDayEvent Or _appointment.endTime > displayStartDate.Date.AddDays(1) Then
                        HiddenAppointments.Add(_appointment)


                        Dim ucApp As New UCAppointmentTabCalendar(_appointment, UCBaseAppointmentControl.AppointmentSize.SmallApt, True, False)
                        ucApp.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf DayBoxAppointment_LeftMouseDown), True)
                        AddHandler ucApp.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement
                        DayElement.AllDayEventStack.Children.Add(ucApp)

                    Else
                        ' Columns are tried left to right. For 9:00-10:00, 9:30-11:00 and
                        ' 10:00-10:30, the second overlaps column one, so a column is added and
                        ' the retry puts it there. The third fits back into column one.
                        While addedAppointment = False
                            'put this in the column, in which there is no overlap
                            addNewColumn = False
                            For Each column In appointmentColumns
                                If column.Count = 0 Then
                                    column.Add(_appointment)
                                    Exit For
                                Else
                                    Dim currentApp As IAppointment = column.Item(column.Count - 1)
                                    ' An end equal to the new start is not greater, so
                                    ' back-to-back entries share a column.
                                    If Date.Parse(currentApp.endTime.ToString).CompareTo(Date.Parse(_appointment.startTime.ToString)) > 0 Then
                                        ' A new column is requested only when the last column also
                                        ' overlaps; earlier overlapping columns just let the loop
                                        ' move on.
                                        If appointmentColumns.IndexOf(column) = appointmentColumns.Count - 1 Then
                                            addNewColumn = True
                                        End If
                                    Else
                                        column.Add(_appointment)
                                        Exit For
                                    End If
                                End If
                            Next

                            If addNewColumn Then
                                appointmentColumns.Add(New List(Of IAppointment))
                            Else
                                addedAppointment = True
                            End If
                        End While
                    End If
                Next

                ' Paging and refresh reuse the same day box, so the previous fill's columns are
                ' cleared first; a single column uses the grid's one implicit column.
                DayElement.appointmentGrid.ColumnDefinitions.Clear()
                If appointmentColumns.Count > 1 Then

                    For i As Integer = 0 To appointmentColumns.Count - 1
                        Dim col As New ColumnDefinition
                        col.Width = New GridLength(1, GridUnitType.Star)
                        DayElement.appointmentGrid.ColumnDefinitions.Add(col)
                    Next

                    ' Border and Label children are the background rows, and spanning them across
                    ' every column keeps them full width.
                    For Each element In DayElement.appointmentGrid.Children
                        If element.GetType.Equals(GetType(Border)) OrElse TypeOf element Is Label Then
                            Grid.SetColumnSpan(element, appointmentColumns.Count)
                        End If
                    Next
                End If

                ' Every placed appointment gets a fresh control, positioned by its column, its
                ' start row and a span widened over free columns to its right.
                For Each column In appointmentColumns
                    For Each _appointment As IAppointment In column


                        Dim Apt As New UCAppointmentTabCalendar(_appointment, UCBaseAppointmentControl.AppointmentSize.SmallApt, True)

                        Dim currentColumnIndex As Integer = appointmentColumns.IndexOf(column)

                        Dim hasSiblings As Boolean = False

                        Dim columnSpan As Integer

                        ' The span starts at the default 1 and grows by one for each following
                        ' column with no overlapping entry, stopping at the first that has one.
                        ' With three columns and an overlap only in the third, an entry in the
                        ' first spans 2.
                        While currentColumnIndex < appointmentColumns.Count - 1

                            Dim nextColumn As List(Of IAppointment) = appointmentColumns(currentColumnIndex + 1)
                            For Each currentAppointment As IAppointment In nextColumn

                                ' Both comparisons are strict, so here an entry that starts
                                ' exactly when another ends counts as overlapping, unlike in
                                ' column placement.
                                If (_appointment.startTime > currentAppointment.startTime And _appointment.startTime > currentAppointment.endTime) Or _
                               (_appointment.endTime < currentAppointment.endTime And _appointment.endTime < currentAppointment.startTime) Then
                                    'No overlap
                                Else
                                    hasSiblings = True
                                End If
                                If hasSiblings Then Exit For
                            Next
                            columnSpan = Grid.GetColumnSpan(Apt)
                            If hasSiblings Then
                                Grid.SetColumnSpan(Apt, columnSpan)
                            Else
                                Grid.SetColumnSpan(Apt, columnSpan + 1)
                            End If
                            currentColumnIndex += 1
                            If hasSiblings Then Exit While
                        End While
                        Dim rowSpan As Integer

                        ' An entry that began on an earlier day spans from 0:00 to its end. The second
                        ' branch compares only the day of the month, not the month or year.
                        If _appointment.startTime.Date < displayStartDate.Date Then
                            ' The Double result is rounded when stored in the Integer, so an end
                            ' at 1:30 gives 6 rows and one at 0:07 gives 0.
                            rowSpan = _appointment.endTime.TimeOfDay.TotalMinutes / 15
                        ElseIf _appointment.startTime.Day > displayStartDate.Day Then
                            rowSpan = 1416
                        Else
                            ' For 9:00-10:30 this gives 90 / 15 = 6 rows, for 22:00-0:00 8 rows.
                            rowSpan = (_appointment.endTime - _appointment.startTime).TotalMinutes / 15
                        End If
                        ' Spans of 0 and below (an entry that ends before it starts) and 1 all end up
                        ' at 2 rows after the check below, so every appointment is at least two rows tall.
                        If rowSpan <= 0 Then rowSpan = 1


                        Apt.GridAppointment.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
                        ' Passing True for handledEventsToo still starts a drag when a child
                        ' control of the appointment has already handled the mouse press.
                        Apt.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf DayBoxAppointment_LeftMouseDown), True)
                        AddHandler Apt.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement

                        ' For a 9:00 start the row is 540 / 15 + 4 = 44; an entry that began on an
                        ' earlier day starts at 0:00, row 4.
                        Grid.SetRow(Apt, If(_appointment.startTime.Date < displayStartDate.Date, 0, _appointment.startTime.TimeOfDay.TotalMinutes) / 15 + 4)
                        Grid.SetRowSpan(Apt, rowSpan)
                        If rowSpan < 2 Then
                            Grid.SetRowSpan(Apt, 2)
                        End If
                        Grid.SetColumn(Apt, appointmentColumns.IndexOf(column))

                        DayElement.addAppointmentToGrid(Apt)

                    Next
                Next

            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed in fillAppointmentGrid.")

        End Try

    End Sub

    ''' <summary>
    ''' Refresh is needed here: without it the previous day's list, not being Nothing, would be
    ''' redrawn for the new date.
    ''' </summary>
    Private Sub DayGoNext_Click(sender As Object, e As RoutedEventArgs)
        _DisplayStartDate = _DisplayStartDate.AddDays(1)
        DayElement.RepresentedDate = _DisplayStartDate
        Me.loadDayAndAppointments(True)
    End Sub

    Private Sub DayGoPrev_Click(sender As Object, e As RoutedEventArgs)
        _DisplayStartDate = _DisplayStartDate.AddDays(-1)
        DayElement.RepresentedDate = _DisplayStartDate
        Me.loadDayAndAppointments(True)

    End Sub

    ''' <summary>
    ''' The dragged control and its current grid row travel under the keys oldRowNumber and
    ''' appointmentObject. WPF's DoDragDrop does not return until the drag ends.
    ''' </summary>
    Private Sub DayBoxAppointment_LeftMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Dim dragData As New DataObject
        dragData.SetData("oldRowNumber", Grid.GetRow(CType(sender, UIElement)))
        dragData.SetData("appointmentObject", sender)

        DragDrop.DoDragDrop(Me, dragData, DragDropEffects.Move)

    End Sub

    ''' <summary>
    ''' Only single clicks clear the box's selection; double clicks leave it as it is.
    ''' </summary>
    Private Sub DayElement_Click(sender As Object, e As MouseButtonEventArgs) Implements ICalendarView.DayElement_Click
        If e.ClickCount = 1 Then
            DayElement.IsSelected = False
        End If
    End Sub

    ''' <summary>
    ''' The day box and every appointment control, in the strip and the grid, are wired here, so all
    ''' their requests reach the calendar through this one event with the arguments unchanged.
    ''' </summary>
    Private Sub delegateEventRequestFromChildElement(ByRef requestType As UCTabCalendar.RequestType, ByRef referenceDate As Date, ByRef referenceObject As IAppointment) Implements ICalendarView.delegateEventRequestFromChildElement
        RaiseEvent EventRequestFromChildToCalendar(requestType, referenceDate, referenceObject)
    End Sub
End Class
