Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Brushes


Imports RBControl
Imports RBControl.HelperClasses
Imports System.Windows
Imports RBControl.GlobalBrushes
Imports System.ComponentModel
Imports RBControl.LogManager
Imports RBControl.BaseControlData
Imports TalreNia.UCBaseAppointmentControl
Imports TalreNia.UCTabCalendar

Public Class ucMonthView
    Inherits UserControl
    Implements ICalendarView

#Region "Class Members"
    ''' <summary>
    ''' Always the 1st of a month when set through displayStartDate.
    ''' </summary>
    Private _DisplayStartDate As DateTime

    Private _appointmentList As List(Of IAppointment)
    ''' <summary>
    ''' One box per day of the shown month, in day order, so index + 1 is the day number.
    ''' </summary>
    Private _dayItemList As List(Of ucDayBox)

    ''' <summary>
    ''' Matches loadDayAndAppointments so it can be queued through Dispatcher.BeginInvoke.
    ''' </summary>
    Private Delegate Sub delegateAction(reloadMe As Boolean)


#Region "Events"


    Public Structure MonthChangedEventArgs
        ''' <summary>
        ''' Alter displayStartDate des Kalenders
        ''' </summary>
        ''' <remarks>beinhaltet auch den Wechsel des Jahres</remarks>
        Public OldDisplayStartDate As DateTime
        Public NewDisplayStartDate As DateTime
    End Structure

    Public Delegate Sub DisplayMonthChangedEventHandler(ByVal e As MonthChangedEventArgs)
    Public Event DisplayMonthChanged As DisplayMonthChangedEventHandler

    Public Event EventRequestFromChildToCalendar As ICalendarView.EventRequestFromChildToCalendarEventHandler Implements ICalendarView.EventRequestFromChildToCalendar

#End Region

#End Region


#Region "Interface"

#Region "Function"
    ''' <summary>
    ''' Lädt Tage und Appointmentlist neu (damit die Funtion nicht zuviel macht, wird BuildCalendarUI() separat aufgerufen
    ''' </summary>
    ''' <remarks>
    ''' Das muss immer separat aufgerufen werden!</remarks>
    Public Sub loadDayAndAppointments(Optional refresh As Boolean = False) Implements ICalendarView.loadDayAndAppointments
        ' Does nothing until the control is loaded; the Loaded handler schedules the first call.
        If Me.IsLoaded AndAlso Not IsNothing(displayStartDate) Then
            If displayStartDate.Year < 1900 OrElse displayStartDate.Month = 0 Then
                ' Log Nothing - just exit
                Exit Sub
            End If

            ' The day boxes are rebuilt before loading so that _dayItemList matches the month in
            ' displayStartDate.
            If IsNothing(appointmentList) Or refresh = True Then
                BuildCalendarUI()
                appointmentList = UCTabCalendar.LoadAppointmentList(ICalendarView.ViewOptions.MonthView, displayStartDate, refresh)
            End If

            If IsNothing(appointmentList) Then Throw New Exception("Failed to fetch AppointmentList.")

            ' No day boxes exist when BuildCalendarUI exited early on a year before 1900.
            If IsNothing(_dayItemList) OrElse _dayItemList.Count <= 0 Then
                Exit Sub
            End If

            ' Preview
            For Each ucDay In _dayItemList

                ' Fallback size for boxes that are not visible or not laid out yet. Measured sizes
                ' replace it only when they are above 0.
                Dim maxHeight As Integer = 80 : Dim maxwidth As Integer = 100

                If ucDay.IsVisible Then
                    If ucDay.DayAppointmentsStack.ActualHeight > 0 Then
                        maxHeight = CInt(ucDay.DayAppointmentsStack.ActualHeight)
                    End If

                    If ucDay.DayAppointmentsStack.ActualWidth > 0 Then
                        maxwidth = CInt(ucDay.DayAppointmentsStack.ActualWidth)
                    End If
                End If

                Dim valueAppointmentHeight As Integer = 21
                Dim valueAppointmentWidth As Integer = CInt(ucDay.DayAppointmentsStack.ActualWidth - 5)
                ' Day number of this box. This relies on _dayItemList holding one box per day in
                ' ascending order, as BuildCalendarUI builds it.
                Dim i As Integer = _dayItemList.IndexOf(ucDay) + 1
                Dim appCounter As Integer = 0

                Dim currentDay As DateTime
                Try
                    ' Fails when i is past the end of the month. The whole pass then stops, so
                    ' later boxes are not filled.
                    currentDay = New DateTime(displayStartDate.Year, displayStartDate.Month, i)
                Catch ex As Exception
                    logError(ex, "Failed to create date " & i & "." & displayStartDate.Month & "." & displayStartDate.Year, True, False)
                    Exit Sub
                End Try

                Dim aptListofDay As List(Of IAppointment) = CalendarManager.getAppointmentsInDay(appointmentList, displayStartDate.Year, displayStartDate.Month, i)

                ucDay.DayAppointmentsStack.Children.Clear()

                ' Generate Day Preview Popup
                If RBControl.Configs.TalreNiaConfig.PreviewPopups Then
                    If aptListofDay.Count > 0 Then
                        ' A new preview control is built on each pass for days with appointments;
                        ' days without appointments get none assigned here.
                        Dim dayPreview As ucDayBoxLarge = New ucDayBoxLarge(currentDay, ICalendarView.ViewOptions.DayView, True)
                        showAppointmentsInPopup(dayPreview, aptListofDay)
                        ucDay.dayPreview = dayPreview
                    End If
                End If

                ' Calculate appointments fitting with calculated heights etc.
                Dim calcheight As Integer = maxHeight
                For Each apt As IAppointment In aptListofDay

                    ' Width estimate of 5 units per subject character. Subjects wider than the box
                    ' use the large control, but both sizes reserve the same 21 units of height.
                    ' Example: with maxHeight 80, three appointments fit (80 - 63 = 17) and the
                    ' fourth drives calcheight below 0. Since calcheight only keeps falling, that
                    ' one and all later ones are left out and counted in the "+N" label.
                    Dim subjectWidth As Integer = apt.subject.Length * 5
                    calcheight = calcheight - valueAppointmentHeight
                    If calcheight >= 0 Then
                        Dim tmpApp As UCAppointmentTabCalendar
                        If subjectWidth > maxwidth Then
                            tmpApp = New UCAppointmentTabCalendar(apt, UCBaseAppointmentControl.AppointmentSize.LargeForCalendar, _displayUsernames, False, UCBaseAppointmentControl.ColoringSchemes.CalendarScheme)
                        Else
                            tmpApp = New UCAppointmentTabCalendar(apt, UCBaseAppointmentControl.AppointmentSize.UltraSmall, _displayUsernames, False, UCBaseAppointmentControl.ColoringSchemes.CalendarScheme)
                        End If
                        ' Registered with handledEventsToo set to True so the drag also starts
                        ' when the appointment control marks the mouse-down as handled.
                        tmpApp.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf DayBoxAppointment_LeftMouseDownDrag), True)
                        AddHandler tmpApp.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement
                        ucDay.DayAppointmentsStack.Children.Add(tmpApp)
                        appCounter += 1
                    End If
                Next

                ' "+N" shows how many of the day's appointments were not drawn. Example: 5
                ' appointments with 3 drawn gives "+2". The label is hidden when everything fit or
                ' when nothing was drawn.
                If appCounter = 0 Or (aptListofDay.Count - appCounter) <= 0 Then
                    ucDay.lblPlacementForPopup.Content = String.Empty
                    ucDay.lblPlacementForPopup.Visibility = Windows.Visibility.Collapsed
                Else
                    ucDay.lblPlacementForPopup.Visibility = Windows.Visibility.Visible
                    ucDay.lblPlacementForPopup.Content = "+" & (aptListofDay.Count - appCounter)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Darstellung des Appointment pop Fenster
    ''' </summary>
    ''' <param name="popupDay"></param>
    ''' <param name="popupAptList">nur Appointments für den Tag</param>
    ''' <remarks></remarks>
    Public Sub showAppointmentsInPopup(ByRef popupDay As ucDayBoxLarge, ByRef popupAptList As List(Of IAppointment))
        ' Does nothing for dates before 1900, the same limit loadDayAndAppointments uses.
        If IsNothing(displayStartDate) OrElse displayStartDate.Year < 1900 Then Exit Sub

        Try

            popupDay.LblDayOfWeek.Content = CalendarHelper.TranslateDay(popupDay.RepresentedDate)

            If IsNothing(popupAptList) Then Exit Sub

            ' Delete existing appointments
            ' =================================================================================================================
            ' 1. Filter out all UCAppointments first as we do not have a dedicated for Child Element and the weekview also has other children
            Dim lstChildContent As New List(Of UCAppointmentTabCalendar)
            ' Only controls of exactly type UCAppointmentTabCalendar are removed, so Borders and
            ' other children stay. They are collected first because removing items while
            ' enumerating Children would break the enumeration.
            For Each obj As Object In popupDay.appointmentGrid.Children
                If obj.GetType.Equals(GetType(UCAppointmentTabCalendar)) Then
                    lstChildContent.Add(obj)
                End If
            Next

            ' 2. Delete from Grid
            For Each child As UCAppointmentTabCalendar In lstChildContent
                popupDay.appointmentGrid.Children.Remove(child)
            Next

            ' 3. Clear possible AllDayEventStack
            popupDay.AllDayEventStack.Children.Clear()


            ' Divide into separate lists and cols (if needed)
            ' =================================================================================================================
            Dim listOfAppointmentLists As New List(Of List(Of IAppointment))
            listOfAppointmentLists.Add(New List(Of IAppointment))

            ' BugFix #2140
            ' Sort appointmentlist according to startdate
            ' IMPORTANT: Comparision really needs to be done in full short :(
            ' As we are still using Access backend, milliseconds wont be displayed. But LINQ doesnt like short
            ' Therefore we need to shorten the DateTimeStamp for the comparision and only for that
            popupAptList.Sort(Function(x, y) (DateTime.Parse(x.startTime.ToString).CompareTo(DateTime.Parse(y.startTime.ToString))))

            ' Sort appointments into corresponding sublists depending on time conflict
            Dim listOfAllDayEvents As New List(Of IAppointment)

            For Each apt As IAppointment In popupAptList

                Dim newColumnNeeded As Boolean = False
                Dim columnFound As Boolean = False

                ' #2082 AllDayEvents robust für einspaltige Darstellung
                ' All-day entries and those running past the end of the day are shown apart, in the
                ' strip, and kept out of the columns.
                If apt.isAllDayEvent = True Or apt.endTime > popupDay.RepresentedDate.Date.AddDays(1) Then
                    listOfAllDayEvents.Add(apt)
                    Dim tmpApp = New UCAppointmentTabCalendar(apt, UCBaseAppointmentControl.AppointmentSize.UltraSmall, _displayUsernames, False, UCBaseAppointmentControl.ColoringSchemes.CalendarScheme)
                    AddHandler tmpApp.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement
                    popupDay.AllDayEventStack.Children.Add(tmpApp)
                    Continue For
                End If

                ' Überschreibung der Lokalen Variable um die Reihe an Conflict Checks zu beenden
                ' Insbesondere nach einem Zuweising einer bestehenden AppointmentList/Column
                While columnFound = False

                    newColumnNeeded = False
                    For Each aptCol As List(Of IAppointment) In listOfAppointmentLists
                        If aptCol.Count = 0 Then
                            aptCol.Add(apt)
                            Exit For
                        End If

                        'Check End of last Entry against new.Start for Date-Overlap
                        If DateTime.Parse(aptCol(aptCol.Count - 1).endTime.ToString).CompareTo(DateTime.Parse(apt.startTime.ToString)) > 0 Then
                            ' Entry conflicts with date - check next list
                            ' Break if last List is reached and no suitable column found
                            If listOfAppointmentLists.IndexOf(aptCol) = listOfAppointmentLists.Count - 1 Then
                                ' Set only when the last column conflicts as well: no existing
                                ' column fits and a new one must be added.
                                newColumnNeeded = True
                                Continue For
                            End If
                        Else
                            ' Free Space found - add appointment to list
                            aptCol.Add(apt)
                            Exit For
                        End If

                    Next
                    ' Es wurde keine freie Col an Appointments gefunden
                    ' => eine neue Spalte wird angelegt
                    If newColumnNeeded = True Then
                        listOfAppointmentLists.Add(New List(Of IAppointment))
                    Else
                        columnFound = True
                    End If
                End While

            Next

            ' Define columns if more than 1 exist
            If listOfAppointmentLists.Count > 1 Then
                ' Set Current Widths of Columns
                popupDay.appointmentGrid.ColumnDefinitions.Clear()
                For gridWidth As Integer = 0 To listOfAppointmentLists.Count - 1
                    Dim GridCol As New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)}
                    popupDay.appointmentGrid.ColumnDefinitions.Add(GridCol)
                Next

                ' Now Span init Border Columns over all columns
                For Each child As Object In popupDay.appointmentGrid.Children
                    ' Borders and the quarter-hour labels are spanned over all columns so they
                    ' still cover the full width after the columns are added.
                    If child.GetType.Equals(GetType(Border)) OrElse TypeOf child Is Label Then
                        Grid.SetColumnSpan(child, listOfAppointmentLists.Count)
                    End If
                Next
            End If

            ' Draw all appointments
            For Each list As List(Of IAppointment) In listOfAppointmentLists
                For Each apt As IAppointment In list

                    Dim aptControl As New UCAppointmentTabCalendar(apt, UCBaseAppointmentControl.AppointmentSize.UltraSmall, _displayUsernames, False, UCBaseAppointmentControl.ColoringSchemes.CalendarScheme)
                    Dim aptListIndex As Integer
                    Dim Subconflicts As Boolean = False

                    aptListIndex = listOfAppointmentLists.IndexOf(list)

                    ' The control widens one column at a time into the following columns. It stops
                    ' at the first column that holds any overlapping appointment and never spans
                    ' back into earlier columns.
                    While aptListIndex < listOfAppointmentLists.Count - 1
                        ' Schleife für jede AppointmentList
                        Dim listFollowingCol As List(Of IAppointment) = listOfAppointmentLists(aptListIndex + 1)
                        For Each appFollowingCol As IAppointment In listFollowingCol
                            ' Schleife für jeden Appoingment in dieser AppointmentList
                            If Not ((DateTime.Compare(apt.startTime, appFollowingCol.startTime) > 0 And DateTime.Compare(apt.startTime, appFollowingCol.endTime) > 0) Or (DateTime.Compare(apt.endTime, appFollowingCol.endTime) < 0 And DateTime.Compare(apt.endTime, appFollowingCol.startTime) < 0)) Then
                                Subconflicts = True
                                Exit For
                            End If
                        Next
                        ' Columnspan 
                        Dim colSpan As Integer = Grid.GetColumnSpan(aptControl)
                        If Not Subconflicts Then
                            ' Increase Span of current appointemnt
                            Grid.SetColumnSpan(aptControl, colSpan + 1)
                        Else
                            ' Set Current Columspan
                            Grid.SetColumnSpan(aptControl, colSpan)
                        End If

                        aptListIndex += 1
                        ' END For Next Column
                        If Subconflicts Then
                            Exit While
                        End If
                    End While

                    ' Set Sizes of control depending on Height
                    ' An entry that began on an earlier day starts at this day's midnight.
                    Dim aptStarttime As DateTime = If(apt.startTime < popupDay.RepresentedDate.Date, popupDay.RepresentedDate.Date, apt.startTime)
                    Dim aptEndtime As DateTime = apt.endTime

                    ' Row 0 of the appointment's own grid is set to star so it takes the remaining
                    ' height of the row span.
                    aptControl.GridAppointment.RowDefinitions.Item(0).Height = New GridLength(1, GridUnitType.Star)
                    AddHandler aptControl.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement

                    ' Set grid spanning
                    ' ====================================================================================================================
                    Dim aptSpan As Integer
                    ' One grid row per 15 minutes, with 4 heading rows above the first time row.
                    ' Example: 10:00-11:30 starts in row 600 / 15 + 4 = 44 and spans 6 rows. Zero
                    ' or negative durations get a span of 1 here, and the check below raises every
                    ' span under 2 to 2.
                    aptSpan = CInt((aptEndtime - aptStarttime).TotalMinutes / 15)
                    If aptSpan <= 0 Then aptSpan = 1

                    ' Check first if apt row span did not accidently failed
                    '"+4" Used for initial rowspan (Heading / Subject ....)}
                    Grid.SetRow(aptControl, CInt(aptStarttime.TimeOfDay.TotalMinutes / 15 + 4))
                    Grid.SetRowSpan(aptControl, aptSpan)
                    ' Check to ensure minmum of 2 rows for our UCAppoinmentControl
                    If aptSpan < 2 Then
                        Grid.SetRowSpan(aptControl, 2)
                    End If

                    ' Die Column für das Appointment wird anhand der Columnlist gesetzt
                    Grid.SetColumn(aptControl, listOfAppointmentLists.IndexOf(list))

                    ' ADD Appointment
                    popupDay.addAppointmentToGrid(aptControl)
                Next

            Next
        Catch ex As Exception
            logError(ex, "Failed in showAppointment Popup", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Liste an Appointments wird gehalten um Daten zu laden und disposen zu können
    ''' </summary>
    ''' <remarks></remarks>
    Public Property appointmentList As List(Of IAppointment) Implements ICalendarView.appointmentList
        Get
            Return _appointmentList
        End Get
        Set(ByVal value As List(Of IAppointment))
            _appointmentList = value
        End Set
    End Property

    ''' <summary>
    ''' Interfaceimplementierung
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property displayStartDate As Date Implements ICalendarView.displayStartDate
        Get
            Return _DisplayStartDate
        End Get
        Set(ByVal DateTimeValue As Date)
            If Not IsNothing(DateTimeValue) Then
                If DateTimeValue.Year < 1900 Then
                    DateTimeValue = Today
                End If

                ' The setter always stores the 1st of the month, and years before 1900 fall back
                ' to the current month.
                If DateTimeValue.Day = 1 Then
                    _DisplayStartDate = DateTimeValue
                Else
                    _DisplayStartDate = New DateTime(DateTimeValue.Year, DateTimeValue.Month, 1)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property viewOption As ICalendarView.ViewOptions Implements ICalendarView.viewOption
        Get
            Return ICalendarView.ViewOptions.MonthView
        End Get
    End Property

    Protected _dispusern As Boolean = True

    Protected Property _displayUsernames As Boolean
        Get
            Return _dispusern
        End Get
        Set(ByVal value As Boolean)
            _dispusern = value
        End Set
    End Property

#End Region
#End Region

    Public Sub New(displayStartDate As DateTime, appointments As List(Of IAppointment), displayUsernames As Boolean)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Me.displayStartDate = displayStartDate
        Me.appointmentList = appointments
        Me._displayUsernames = displayUsernames

        init()
    End Sub

    Public Sub New()

        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        init()

    End Sub

    ' Kept, so that the handler added while the view is shown can be removed again.
    Private ReadOnly redrawOnAppointmentsChanged As UCTabCalendar.AppointmentsChangedEventHandler = Sub()
                                                          ' Called without refresh, so the cached
                                                          ' appointmentList is redrawn and is only reloaded if
                                                          ' it is Nothing.
                                                          loadDayAndAppointments()
                                                      End Sub

    Private Sub init()
        ' The view follows the event only while it is shown, so a view that the calendar has
        ' replaced is released.
        AddHandler Loaded, Sub() AddHandler UCTabCalendar.AppointmentsChanged, redrawOnAppointmentsChanged
        AddHandler Unloaded, Sub() RemoveHandler UCTabCalendar.AppointmentsChanged, redrawOnAppointmentsChanged
    End Sub

    'DrawTab wird aufgerufen wenn das User Controle geladen wird
    Private Sub MonthView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        BuildCalendarUI()
        ' Deferred to ContextIdle so the new day boxes are laid out first and their ActualHeight
        ' and ActualWidth are known when appointments are fitted. False means a list passed to the
        ' constructor is reused instead of reloaded.
        Dispatcher.BeginInvoke(New delegateAction(AddressOf loadDayAndAppointments),
                               Windows.Threading.DispatcherPriority.ContextIdle, False)

    End Sub

    ''' <summary>
    ''' used to drag appointments over whole screen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DayBoxAppointment_LeftMouseDownDrag(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' Package the data.
        Dim data As New DataObject()
        data.SetData("appointmentObject", sender)
        ' The start point is taken relative to this view, the same reference
        ' DayBoxAppointment_Drop uses for its distance check.
        data.SetData("dragStartPosition", e.GetPosition(Me))

        ' Inititate the drag-and-drop operation.
        DragDrop.DoDragDrop(Me, data, DragDropEffects.Move)
    End Sub

    Private Function determineDayOfWeek(ByRef selectedDate As DateTime)
        ' Maps the Sunday-first DayOfWeek (Sunday = 0) to a Monday-first index, Monday 0 through
        ' Sunday 6, which matches the order of the header cells.
        Dim dayOfWeek As Integer = selectedDate.DayOfWeek - 1
        If dayOfWeek < 0 Then
            dayOfWeek = 6
        End If
        Return dayOfWeek
    End Function


    Private Sub BuildCalendarUI()
        If _DisplayStartDate.Year < 1900 Then
            Exit Sub
        End If

        Dim DaysInMonth As Integer = CalendarHelper.getDaysInMonth(_DisplayStartDate)

        Dim OffSetDays As Integer = determineDayOfWeek(_DisplayStartDate)
        Dim RowIndex As Integer = 0
        Dim weekRow As New WeekOfDaysControls()
        ' All header cells are reset before the current day is coloured, so a highlight from an
        ' earlier month does not stay.
        For i As Integer = 0 To GridWeekDayHeader.Children.Count - 1
            CType(GridWeekDayHeader.Children(i), Border).Background = Transparent
        Next

        ' A new list is made on every build, and key navigation and the appointment fill work on
        ' the boxes in this list.
        _dayItemList = New List(Of ucDayBox)
        'ClearUI
        MonthViewGrid.Children.Clear()
        AddRowsToMonthGrid(DaysInMonth, OffSetDays)

        MonthYearLabel.Content = MonthName(displayStartDate.Month) & " " & displayStartDate.Year

        For i As Integer = 1 To DaysInMonth

            If i <> 1 Then
                ' A new week row starts when day i falls on a Monday, that is when i + OffSetDays
                ' - 1 is a multiple of 7. Example: the month starts on a Wednesday (OffSetDays 2),
                ' so day 6 gives 6 + 2 - 1 = 7 and opens row 1. Day 1 is skipped so a month that
                ' starts on a Monday does not add an empty first row.
                If Math.IEEERemainder(i + OffSetDays - 1, 7) = 0 Then
                    'Gridwork DayOCtrl
                    Grid.SetRow(weekRow, RowIndex)
                    ' The finished week is added when the next Monday starts.
                    MonthViewGrid.Children.Add(weekRow)
                    weekRow = New WeekOfDaysControls()
                    RowIndex += 1
                End If
            End If

            Dim currentDay As New DateTime(displayStartDate.Year, displayStartDate.Month, i)
            Dim uCDayBox As ucDayBox = createDaybox(currentDay)

            'coloring the current day
            If uCDayBox.RepresentedDate.Date = Date.Today Then
                Dim dayOfWeek As Integer = determineDayOfWeek(uCDayBox.RepresentedDate)

                CType(GridWeekDayHeader.Children(dayOfWeek), Border).Background = GlobalBrushes.Dranolor.Green

            End If

            ' Column within the week row: Monday lands in column 1 and Sunday in column 7. Example
            ' with OffSetDays 2: day 1 goes to 1 - 0 + 2 = 3 (Wednesday), and day 6 in row 1 goes
            ' to 6 - 7 + 2 = 1 (Monday).
            Dim ioffsetdays As Integer = i - (RowIndex * 7) + OffSetDays
            If ioffsetdays < 0 Then Throw New Exception("MonthView: Calculated Column is < 0 : ioffsetdays <0 will cause an exception! -> SET TO 0 FOR TESTING -> TODO ")
            Grid.SetColumn(uCDayBox, ioffsetdays)
            AddHandler uCDayBox.Drop, AddressOf DayBoxAppointment_Drop
            weekRow.WeekRowGrid.Children.Add(uCDayBox)
            _dayItemList.Add(uCDayBox)

        Next

        ' Adds the final, possibly partial week, which the loop never adds itself.
        Grid.SetRow(weekRow, RowIndex)
        MonthViewGrid.Children.Add(weekRow)

    End Sub


    ''' <summary>
    ''' Method to move appointment by dropping it on a next month button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MonthPrevNext_Drop(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent("appointmentObject") AndAlso TypeOf sender Is Button Then
            Dim tmpButtonObj As Button = sender
            Dim tmpApp As UCAppointmentTabCalendar = e.Data.GetData("appointmentObject")

            If Not IsNothing(tmpApp.AppointmentData.startTime) Then
                Dim startTime As DateTime = tmpApp.AppointmentData.startTime
                Dim endTime As DateTime = tmpApp.AppointmentData.endTime
                Dim startDate As DateTime
                Dim endDate As DateTime

                If tmpButtonObj.Name = btnMonthGoNext.Name Then
                    ' Move one month
                    ' Set StartDate
                    startDate = startTime.AddMonths(1)
                    ' Moving forward puts the start on the 1st of the next month, keeping hour and
                    ' minute and dropping seconds.
                    startDate = New DateTime(startDate.Year, startDate.Month, 1, startDate.Hour, startDate.Minute, 0)
                ElseIf tmpButtonObj.Name = btnMonthGoPrev.Name Then
                    ' Set StartDate
                    startDate = startTime.AddMonths(-1)
                    Dim daysinmonth As Integer = DateTime.DaysInMonth(startDate.Year, startDate.Month)
                    ' Moving back puts the start on the last day of the previous month, keeping hour
                    ' and minute and dropping seconds.
                    startDate = New DateTime(startDate.Year, startDate.Month, daysinmonth, startDate.Hour, startDate.Minute, 0)
                Else
                    Exit Sub
                End If
                ' Set EndDate: it keeps its distance in calendar days from the start, at its own
                ' hour and minute.
                endDate = startDate.Date.AddDays((endTime.Date - startTime.Date).Days).AddHours(endTime.Hour).AddMinutes(endTime.Minute)

                If Not IsNothing(tmpApp) AndAlso Not IsNothing(startDate) Then
                    e.Handled = True
                    If CType(tmpApp.AppointmentData, BaseClassData).editIsLocked = False Then

                        ' The record is put into edit, both times are assigned, then it is saved.
                        ' The SwitchToMonthView request afterwards makes the calendar reload.
                        CType(tmpApp.AppointmentData, BaseClassData).BeginNestedEdit(CType(tmpApp.AppointmentData, BaseClassData), False, True, False)
                        tmpApp.AppointmentData.startTime = startDate
                        tmpApp.AppointmentData.endTime = endDate
                        CType(tmpApp.AppointmentData, BaseClassData).Save()

                        ' Notify Calendar to refresh
                        RaiseEvent EventRequestFromChildToCalendar(UCTabCalendar.RequestType.SwitchToMonthView, displayStartDate, Nothing)
                    Else
                        If TypeOf tmpApp.AppointmentData Is Ticket AndAlso Not CType(tmpApp.AppointmentData, Ticket).isOpen Then
                            logInfo(CType(tmpApp.AppointmentData, BaseClassData).translatedDocumentName & " ist bereits geschlossen und kann nicht verschoben werden.", True, False)
                        Else
                            logInfo(CType(tmpApp.AppointmentData, BaseClassData).translatedDocumentName & " kann nicht verschoben werden: " & CType(tmpApp.AppointmentData, BaseClassData).translatedTableName & " ist gesperrt.", True, False)
                        End If
                    End If

                End If
            End If
        End If
    End Sub

    Private Sub DayBoxAppointment_Drop(sender As Object, e As DragEventArgs)
        'Drag und Drop handling#
        'sender = Daybox Object

        ' Do not drag when mouse-moves are done within the boundaries of the DopTarget (this event also fires then for drag/drop eventually intended for other fields...)
        ' Check Boundary
        If e.Data.GetDataPresent("dragStartPosition") Then
            Dim dragStartPosition As Point = e.Data.GetData("dragStartPosition") 'determine drag position
            Dim mousePos As Point = e.GetPosition(Me)

            ' Drops less than 30 units from the drag start are ignored. Without a stored start
            ' position the check is skipped.
            If (dragStartPosition - mousePos).Length >= 30 Then ' Minimal mouse drag distance to start drag; used rather high value to prevent accidential drags
            Else
                Exit Sub ' do not drag when mouse-moves are done within the boundaries of the DropTarget
            End If
        End If

        If e.Data.GetDataPresent("appointmentObject") AndAlso TypeOf sender Is ucDayBox Then
            Dim tmpControl As ucDayBox = sender
            Dim tmpDay As Integer = tmpControl.RepresentedDate.Day
            Dim tmpApp As UCAppointmentTabCalendar = e.Data.GetData("appointmentObject")

            If Not IsNothing(tmpApp.AppointmentData.startTime) Then
                e.Handled = True
                Dim startTime As DateTime = tmpApp.AppointmentData.startTime
                Dim endTime As DateTime = tmpApp.AppointmentData.endTime
                ' Dropping on the same day number changes nothing. The new year and month come
                ' from the target box.
                If Not IsNothing(tmpApp) AndAlso tmpDay > 0 And (Not startTime.Day = tmpDay) Then

                    ' Calculate difference of appointment source/destination
                    ' ----------------------------------------------------------
                    ' #2128 Multiday Drag/Drop Month View
                    ' In case of a multiday appointment the enddate still needs to be preserved
                    ' Therefore we calculate the difference of start day and enddate
                    ' after the appointment was shifted (and keep the original timestamps!)
                    Dim offsetEndDate As Integer = 0
                    If startTime.Date <> endTime.Date Then
                        If MessageBoxResult.Cancel = MessageBox.Show(tmpApp.AppointmentData.translatedTableName & " ist ein mehrtägiger Termin - trotzdem verschieben?", "Termin verschieben.", MessageBoxButton.OKCancel) Then
                            Exit Sub
                        End If
                        ' The distance in calendar days between start and end is kept. Example:
                        ' Monday 9:00 to Wednesday 17:00 is 2 days, so the end lands two days after
                        ' the target day at 17:00.
                        offsetEndDate = (endTime.Date - startTime.Date).Days
                    End If
                    ' ----------------------------------------------------------

                    Dim startDate As DateTime = New DateTime(tmpControl.RepresentedDate.Year, tmpControl.RepresentedDate.Month, tmpDay, startTime.Hour, startTime.Minute, 0)
                    ' Hours and minutes are kept and seconds are dropped.
                    Dim endDate As DateTime = New DateTime(tmpControl.RepresentedDate.Year, tmpControl.RepresentedDate.Month, tmpDay, endTime.Hour, endTime.Minute, 0)
                    'Ggf. Verschobenes Enddate muss berücksichtigt werden
                    endDate = endDate.AddDays(offsetEndDate)

                    ' Locked records are left unchanged, and the user only gets a log message for
                    ' a closed Ticket or a locked table.
                    If CType(tmpApp.AppointmentData, BaseClassData).editIsLocked = False Then
                        CType(tmpApp.AppointmentData, BaseClassData).BeginNestedEdit(CType(tmpApp.AppointmentData, BaseClassData), False, True, False)
                        tmpApp.AppointmentData.startTime = startDate
                        tmpApp.AppointmentData.endTime = endDate
                        CType(tmpApp.AppointmentData, BaseClassData).Save()

                        ' Notify Calendar to refresh
                        RaiseEvent EventRequestFromChildToCalendar(UCTabCalendar.RequestType.SwitchToMonthView, displayStartDate, Nothing)
                    Else
                        If TypeOf tmpApp.AppointmentData Is Ticket AndAlso Not CType(tmpApp.AppointmentData, Ticket).isOpen Then
                            logInfo(CType(tmpApp.AppointmentData, BaseClassData).translatedDocumentName & " ist bereits geschlossen und kann nicht verschoben werden.", True, False)
                        Else
                            logInfo(CType(tmpApp.AppointmentData, BaseClassData).translatedDocumentName & " kann nicht verschoben werden: " & CType(tmpApp.AppointmentData, BaseClassData).translatedTableName & " ist gesperrt.", True, False)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Function createDaybox(ByRef targetDate As DateTime) As ucDayBox

        ' Use DateTime inside ucBox for database writes; no DB writes for no time-values - hence choose 10 o'clock for no reason
        Dim tmpTargetDate As New DateTime(targetDate.Year, targetDate.Month, targetDate.Day, 10, 0, 0)

        Dim uCDayBox As New ucDayBox(tmpTargetDate)

        uCDayBox.lblDayNumber.Content = targetDate.Day.ToString()
        ' Tag holds the day number as text.
        uCDayBox.Tag = targetDate.Day.ToString()
        uCDayBox.BorderThickness = New Thickness(1, 1, 0, 1)
        uCDayBox.BorderBrush = GlobalBrushes.Dranolor.LightestGray

        AddHandler uCDayBox.eventRequestForCalendar, AddressOf delegateEventRequestFromChildElement

        ' Daybox Mousehandling
        ' ====================================================================================================================
        AddHandler uCDayBox.MouseRightButtonDown, AddressOf DayElement_Click
        AddHandler uCDayBox.MouseLeftButtonDown, AddressOf DayElement_Click

        ' Change selected Daybox by arrow key
        AddHandler uCDayBox.PreviewKeyDown, AddressOf dayElement_PreviewKeyDown

        Return uCDayBox

    End Function

    Private Sub AddRowsToMonthGrid(ByVal DaysInMonth As Integer, ByVal OffSetDays As Integer)
        MonthViewGrid.RowDefinitions.Clear()
        Dim gridLength As New GridLength(60, GridUnitType.Star)
        Dim RowsToAdd As Integer
        Dim RowsPresent As Integer
        Dim cntofCol As Integer = determineDayOfWeek(displayStartDate.AddDays(DaysInMonth - 1))
        RowsPresent = 7 - cntofCol + 1
        ' Number of week rows. Example: 31 days starting on a Wednesday (OffSetDays 2) end on a
        ' Friday (cntofCol 4), so RowsPresent is 4 and CInt(37 / 7) = CInt(5.29) = 5 rows. A
        ' 28-day February starting on a Monday ends on a Sunday: CInt(30 / 7) = 4 rows.
        RowsToAdd = CInt((DaysInMonth + OffSetDays + RowsPresent) / 7)
        For i As Integer = 1 To RowsToAdd
            Dim rowDefinition As New RowDefinition()
            rowDefinition.Height = gridLength
            MonthViewGrid.RowDefinitions.Add(rowDefinition)
        Next
    End Sub

    Private Sub UpdateMonth(ByVal MonthsToAdd As Integer)
        'afterMonthChanged e
        Dim tMonthChangedEventArgs As New MonthChangedEventArgs()
        ' The old value is read from the field before the setter normalizes the new one. The
        ' DisplayMonthChanged handler then rebuilds the grid.
        tMonthChangedEventArgs.OldDisplayStartDate = _DisplayStartDate

        'change of month
        displayStartDate = _DisplayStartDate.AddMonths(MonthsToAdd)

        'after Change of month
        tMonthChangedEventArgs.NewDisplayStartDate = _DisplayStartDate
        RaiseEvent DisplayMonthChanged(tMonthChangedEventArgs)
    End Sub

    Private Sub MonthGoNext_Click(sender As Object, e As RoutedEventArgs)
        displayStartDate = displayStartDate.AddMonths(1)
        loadDayAndAppointments(True)
    End Sub

    Private Sub MonthGoPrev_Click(sender As Object, e As RoutedEventArgs)
        displayStartDate = displayStartDate.AddMonths(-1)
        loadDayAndAppointments(True)
    End Sub

    ''' <summary>
    ''' User selected a single day
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DayElement_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Implements ICalendarView.DayElement_Click
        ' Only single clicks change the selection. All boxes are deselected first so that at most
        ' one stays selected.
        If e.ClickCount = 1 Then
            e.Handled = True
            For Each dayBox In _dayItemList
                dayBox.IsSelected = False
            Next

            Dim tmpDay As ucDayBox = sender
            If Not IsNothing(tmpDay) Then
                tmpDay.IsSelected = True
                tmpDay.Focus()
            End If
        End If
    End Sub

    Private Sub delegateEventRequestFromChildElement(ByRef requestType As UCTabCalendar.RequestType, ByRef referenceDate As Date, ByRef referenceObject As IAppointment) Implements ICalendarView.delegateEventRequestFromChildElement
        RaiseEvent EventRequestFromChildToCalendar(requestType, referenceDate, referenceObject)
    End Sub

    Private Sub MonthView_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    End Sub


    ''' <summary>
    ''' Rebuilds and reloads without refresh, so the cached appointment list is reused.
    ''' </summary>
    Private Sub updateUIAfterChangeMonth() Handles Me.DisplayMonthChanged
        BuildCalendarUI()
        loadDayAndAppointments()
    End Sub


#Region "Handle DayBox Navigation with Keys"
    Private Sub dayElement_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Rücksetzen der Markierung
        Dim selectIndex As Integer = 0
        For Each tmpDay As ucDayBox In _dayItemList
            If tmpDay.IsSelected Then
                tmpDay.IsSelected = False
                selectIndex = _dayItemList.IndexOf(tmpDay)
            End If
        Next
        ' Increase or decrease index based on key pressed
        Select Case e.Key
            Case Key.Left
                If selectIndex > 0 Then selectIndex = selectIndex - 1
                e.Handled = True
            Case Key.Right
                If selectIndex < _dayItemList.Count - 1 Then selectIndex = selectIndex + 1
                e.Handled = True
        End Select
        ' Final Selection of new Daybox
        _dayItemList.Item(selectIndex).IsSelected = True
    End Sub

    Private Sub ucMonthView_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
    End Sub
#End Region

End Class
