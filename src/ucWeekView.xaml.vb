Imports RBControl
Imports RBControl.HelperClasses
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Partial Public Class ucWeekView
    Inherits System.Windows.Controls.UserControl
    Implements ICalendarView

    Public Event EventRequestFromChildToCalendar(ByRef requestType As UCTabCalendar.RequestType, ByRef referenceDate As Date, ByRef referenceObject As RBControl.IAppointment) Implements ICalendarView.EventRequestFromChildToCalendar

    Private _appointmentList As List(Of RBControl.IAppointment)
    Public Property appointmentList As List(Of RBControl.IAppointment) Implements ICalendarView.appointmentList
        Get
            Return _appointmentList
        End Get
        Set(value As List(Of RBControl.IAppointment))
            _appointmentList = value
        End Set
    End Property

    Private _DisplayStartDate As Date
    Private Property displayStartDate As Date Implements ICalendarView.displayStartDate
        Get
            Return _DisplayStartDate
        End Get
        Set(value As Date)
            ' Stores the week start from getCalendarWeekStart, not the given date.
            _DisplayStartDate = CalendarHelper.getCalendarWeekStart(value)
        End Set
    End Property

    Private _appointmentsPerDayList As Dictionary(Of ucDayBoxLarge, List(Of IAppointment))

    ' Kept, so that the handler added while the view is shown can be removed again.
    Private ReadOnly redrawOnAppointmentsChanged As UCTabCalendar.AppointmentsChangedEventHandler = Sub()
                                                                                                      Me.loadDayAndAppointments()
                                                                                                  End Sub
    Public ReadOnly Property viewOption As ICalendarView.ViewOptions Implements ICalendarView.viewOption
        Get
            Return ICalendarView.ViewOptions.WeekView
        End Get
    End Property

    Public Sub New(displayStartDate As Date, appointments As List(Of IAppointment))
        MyBase.New()
        InitializeComponent()
        Me.displayStartDate = displayStartDate
        appointmentList = appointments

        Me.loadDayAndAppointments()

        ' Without refresh the current list is kept unless it is Nothing, and the week is then
        ' redrawn from it. The view follows the event only while it is shown, so a view that the
        ' calendar has replaced is released.
        AddHandler Loaded, Sub() AddHandler UCTabCalendar.AppointmentsChanged, redrawOnAppointmentsChanged
        AddHandler Unloaded, Sub() RemoveHandler UCTabCalendar.AppointmentsChanged, redrawOnAppointmentsChanged
    End Sub

    ''' <summary>
    ''' Lays one day box per weekday, from the week's Monday, into the columns of WeekGrid and fills
    ''' each with the entries of its day.
    ''' </summary>
    Public Sub loadDayAndAppointments(Optional refresh As Boolean = False) Implements ICalendarView.loadDayAndAppointments
        If displayStartDate.Year < 1900 Then Exit Sub

        If IsNothing(appointmentList) Or refresh Then
            appointmentList = UCTabCalendar.LoadAppointmentList(ICalendarView.ViewOptions.WeekView, displayStartDate, refresh)
        End If
        lblDate.Content = displayStartDate.ToString("dd.MM.yyyy") & " - " & displayStartDate.AddDays(6).ToString("dd.MM.yyyy")

        WeekGrid.Children.Clear()
        _appointmentsPerDayList = New Dictionary(Of ucDayBoxLarge, List(Of IAppointment))
        For dayIndex As Integer = 0 To 6
            Dim day As Date = displayStartDate.AddDays(dayIndex)
            Dim dayElement As New ucDayBoxLarge(day, ICalendarView.ViewOptions.WeekView)
            dayElement.LblDayOfWeek.Content = CalendarHelper.TranslateDay(day) & " " & day.ToString("dd.MM.")
            ' Only the first day shows the hours.
            If dayIndex > 0 Then dayElement.hideFirstColumn()
            Grid.SetColumn(dayElement, dayIndex)
            AddHandler dayElement.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement
            AddHandler dayElement.MouseLeftButtonUp, AddressOf DayElement_Click
            WeekGrid.Children.Add(dayElement)

            Dim appointmentsOfDay As List(Of IAppointment) = CalendarManager.getAppointmentsInDay(appointmentList, day.Year, day.Month, day.Day)
            _appointmentsPerDayList.Add(dayElement, appointmentsOfDay)
            fillAppointmentGrid(dayElement, appointmentsOfDay)
        Next
        ' Only the first day shows the hour labels, so once one day shows all hours (its midnight
        ' row 4 is open), every day does, and the rows of all days stay level with the labels.
        If _appointmentsPerDayList.Keys.Any(Function(box) box.appointmentGrid.RowDefinitions(4).Height.Value > 0) Then
            For Each dayElement As ucDayBoxLarge In _appointmentsPerDayList.Keys
                dayElement.toggleOnlyMainHours(False)
            Next
        End If
    End Sub

    Private Sub fillAppointmentGrid(ByRef dayElement As ucDayBoxLarge, ByRef assignedAppointments As List(Of RBControl.IAppointment))

        ' With no appointment list the day is not redrawn and old tabs stay.
        If _appointmentList IsNot Nothing Then

            ' Get all existing appointment tab appointments
            Dim existingAppointmentFields As New List(Of UCAppointmentTabCalendar)
            For Each element In dayElement.appointmentGrid.Children
                ' Exact type match, so subclasses are not collected. Removal happens in a second
                ' pass so Children is not changed while it is enumerated.
                If element.GetType.Equals(GetType(UCAppointmentTabCalendar)) Then existingAppointmentFields.Add(element)
            Next

            ' Remove existing appointment tabs
            For Each existingTabElement As UCAppointmentTabCalendar In existingAppointmentFields
                dayElement.appointmentGrid.Children.Remove(existingTabElement)
            Next

            ' Remove all day events
            dayElement.AllDayEventStack.Children.Clear()

            ' Starting with one empty group puts the first timed appointment in column 0. With
            ' only all-day entries the count stays 1 and the column layout is left as it is.
            Dim appointmentGroups As New List(Of List(Of IAppointment))
            appointmentGroups.Add(New List(Of IAppointment))

            ' Sorts the caller's list in place. Grouping depends on start order, because only each
            ' group's last entry is compared.
            assignedAppointments.Sort(Function(x As IAppointment, y As IAppointment)
                                          Return Date.Parse(x.startTime.ToString).CompareTo(Date.Parse(y.startTime.ToString))
                                      End Function)

            ' Add dynamic apppointment tabs for multiple appointment on one day
            Dim removeAppoinmentFromAdd As New List(Of IAppointment)
            For Each appointment As IAppointment In assignedAppointments
                Dim newGroupNeeded As Boolean = False
                Dim groupFound As Boolean = False

                ' Entries flagged all-day, and any ending after the end of this day, go to the
                ' all-day strip and never join a group.
                If appointment.isAllDayEvent = True Or Date.Compare(appointment.endTime, dayElement.RepresentedDate.Date.AddDays(1)) > 0 Then
                    removeAppoinmentFromAdd.Add(appointment)
                    Dim appointmentTab As New UCAppointmentTabCalendar(appointment, UCBaseAppointmentControl.AppointmentSize.Full, True, False, UCBaseAppointmentControl.ColoringSchemes.CalendarScheme)

                    ' bind mouse down
                    appointmentTab.AddHandler(UIElement.MouseLeftButtonDownEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf DayBoxAppointment_LeftMouseDown), True)
                    ' bind for button bindings
                    AddHandler appointmentTab.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement

                    ' Add appointment to grid
                    dayElement.AllDayEventStack.Children.Add(appointmentTab)
                Else
                    ' First-fit placement: the appointment joins the first group whose last entry
                    ' ends no later than its start. If even the last group collides, a new empty
                    ' group is added and the search repeats. Each group becomes one side-by-side
                    ' column, and 9:00–10:00 and 10:00–11:00 share a group.
                    Do
                        newGroupNeeded = False
                        For Each appoinmentGroup As List(Of IAppointment) In appointmentGroups
                            If appoinmentGroup.Count = 0 Then
                                appoinmentGroup.Add(appointment)
                                GoTo overToNext
                            End If
                            If Date.Parse(appoinmentGroup(appoinmentGroup.Count - 1).endTime.ToString).CompareTo(Date.Parse(appointment.startTime.ToString)) > 0 Then
                                If appointmentGroups.IndexOf(appoinmentGroup) = appointmentGroups.Count - 1 Then newGroupNeeded = True
                            Else
                                appoinmentGroup.Add(appointment)
                                GoTo overToNext
                            End If
                        Next
overToNext:
                        If newGroupNeeded Then
                            appointmentGroups.Add(New List(Of IAppointment))
                        Else
                            groupFound = True
                        End If

                    Loop Until groupFound
                End If

            Next

            If appointmentGroups.Count > 1 Then
                dayElement.appointmentGrid.ColumnDefinitions.Clear()
                For count As Integer = 0 To appointmentGroups.Count - 1
                    Dim colDef As New ColumnDefinition
                    colDef.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)
                    dayElement.appointmentGrid.ColumnDefinitions.Add(colDef)
                Next

                For Each element As Object In dayElement.appointmentGrid.Children
                    ' Borders and the quarter-hour labels are stretched across every group column.
                    If element.GetType.Equals(GetType(System.Windows.Controls.Border)) OrElse TypeOf element Is Label Then Grid.SetColumnSpan(element, appointmentGroups.Count)
                Next

            End If


            ' Draw missing tabs
            For Each appointmentgroup As List(Of IAppointment) In appointmentGroups
                For Each appointment As IAppointment In appointmentgroup
                    Dim appointmentTab As New UCAppointmentTabCalendar(appointment, UCBaseAppointmentControl.AppointmentSize.Full, True, False, UCBaseAppointmentControl.ColoringSchemes.CalendarScheme)
                    Dim appointmentGroupPosition As Integer = appointmentGroups.IndexOf(appointmentgroup)
                    Dim widthIsOkay As Boolean = False

                    ' The tab widens one column at a time into the following groups. It stops at a
                    ' group holding an overlapping appointment, or at the last column; an empty
                    ' group does not stop it.
                    Do
                        If appointmentGroupPosition >= appointmentGroups.Count - 1 Then Exit Do
                        Dim widthCheckList As List(Of IAppointment) = appointmentGroups(appointmentGroupPosition + 1)

                        For Each widthCheck As IAppointment In widthCheckList
                            ' Counts as overlap unless this appointment lies wholly before or
                            ' wholly after the other. The comparisons are strict, so touching
                            ' times block widening here, though they share a group below.
                            If Not (Date.Compare(appointment.startTime, widthCheck.startTime) > 0 And Date.Compare(appointment.startTime, widthCheck.endTime) > 0 Or Date.Compare(appointment.endTime, widthCheck.endTime) < 0 And Date.Compare(appointment.endTime, widthCheck.startTime) < 0) Then
                                widthIsOkay = True
                                Exit For
                            End If
                        Next

                        Dim lastGroupSpan As Integer = Grid.GetColumnSpan(appointmentTab)
                        If widthIsOkay Then
                            Grid.SetColumnSpan(appointmentTab, lastGroupSpan)
                        Else
                            Grid.SetColumnSpan(appointmentTab, lastGroupSpan + 1)
                        End If
                        appointmentGroupPosition += 1

                    Loop Until widthIsOkay
                    ' An entry that began on an earlier day starts at this day's midnight.
                    Dim appStart As Date = If(appointment.startTime < dayElement.RepresentedDate.Date, dayElement.RepresentedDate.Date, appointment.startTime)
                    Dim appEnd As Date = appointment.endTime
                    appointmentTab.GridAppointment.RowDefinitions(0).Height = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)

                    ' bind mouse down
                    appointmentTab.AddHandler(UIElement.MouseLeftButtonDownEvent, New System.Windows.Input.MouseButtonEventHandler(AddressOf DayBoxAppointment_LeftMouseDown), True)

                    ' bind for button bindings
                    AddHandler appointmentTab.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement

                    ' Rows are 15 minutes. For example, 9:00–10:30 starts at row 540/15 + 4 = 40
                    ' and spans 90/15 = 6 rows; 22:00–0:00 spans 8 rows to the grid's last row. The
                    ' Double result is rounded to Integer.
                    Dim rowSpanCalc As Integer = (appEnd - appStart).TotalMinutes / 15

                    If rowSpanCalc <= 0 Then rowSpanCalc = 1

                    ' Add appointment to grid
                    Grid.SetRow(appointmentTab, (appStart.TimeOfDay.TotalMinutes / 15) + 4)
                    Grid.SetRowSpan(appointmentTab, rowSpanCalc)

                    ' Tabs always span at least 2 rows, so anything under 30 minutes, or ending
                    ' before it starts, is drawn 30 minutes long.
                    If rowSpanCalc < 2 Then Grid.SetRowSpan(appointmentTab, 2)

                    Grid.SetColumn(appointmentTab, appointmentGroups.IndexOf(appointmentgroup))
                    dayElement.addAppointmentToGrid(appointmentTab)
                Next
            Next

        End If

    End Sub

    Private Sub delegateEventRequestFromChildElement(ByRef requestType As UCTabCalendar.RequestType, ByRef referenceDate As Date, ByRef referenceObject As RBControl.IAppointment) Implements ICalendarView.delegateEventRequestFromChildElement
        RaiseEvent EventRequestFromChildToCalendar(requestType, referenceDate, referenceObject)
    End Sub

    Private Sub DayElement_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Implements ICalendarView.DayElement_Click

        If e.ClickCount = 1 Then
            Dim selectedDayElement As ucDayBoxLarge = sender

            ' Selection is exclusive and covers only day boxes that are keys of
            ' _appointmentsPerDayList.
            For Each dayElement As ucDayBoxLarge In Me._appointmentsPerDayList.Keys
                If dayElement.Equals(selectedDayElement) Then
                    dayElement.IsSelected = True
                Else
                    dayElement.IsSelected = False
                End If
            Next
        End If
    End Sub

    Private Sub WeekGoNext_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Writes the field directly. A 7-day step keeps the weekday, so a normalized start stays a
        ' week start.
        Me._DisplayStartDate = Me._DisplayStartDate.AddDays(7)
        Call loadDayAndAppointments(True)
    End Sub

    Private Sub WeekGoPrev_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me._DisplayStartDate = Me._DisplayStartDate.AddDays(-7)
        Call loadDayAndAppointments(True)
    End Sub

    ''' <summary>
    ''' The drop side must read the same "oldRowNumber" and "appointmentObject" keys. DoDragDrop
    ''' blocks until the drag ends.
    ''' </summary>
    Private Sub DayBoxAppointment_LeftMouseDown(sender As Object, e As System.Windows.Input.MouseEventArgs)
        'Initializing  a DataOject to  hold our  data
        Dim data As New DataObject
        'Set the row index of our appointment control 
        'so we can  remove it from  the  grid when dropped into  a new  cell.
        data.SetData("oldRowNumber", Grid.GetRow(sender))
        'Set the actual control we grabbed so that we can use it in
        'the drop function
        data.SetData("appointmentObject", sender)
        'Start the Drag and Drop operation passing our form. 
        'As a  contained  object
        DragDrop.DoDragDrop(Me, data, DragDropEffects.Move)
    End Sub

End Class
