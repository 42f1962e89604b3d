' Shows one day's appointments in a grid of quarter-hour rows and lets the user move them by drag
' and drop. The constructor stores a day-of-year number and a fallback weekday name.
' initializeWindow then picks that day's appointments from CalendarManager, sets the weekday label
' and fills the grid. A drag starts in DayBoxAppointment_LeftMouseDown, which packs the control
' and its row into a DataObject, and appointmentGrid_Drop reads both back, moves the control and
' rewrites the appointment's times. The next and previous handlers step _dayOfYear and rerun
' initializeWindow, stepping the weekday label themselves when no appointment supplies a date.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ucDayOverview

    ''' <summary>
    ''' Appointments whose start falls on the shown day; replaced on every initializeWindow call.
    ''' </summary>
    Private _appointmentList As New List(Of Appointment)

    ''' <summary>
    ''' Raised by raiseOpenAppointment with the appointment to open.
    ''' </summary>
    Public Event openAppointment(appoint As Appointment)
    ''' <summary>
    ''' Day number within the year, as DateTime.DayOfYear gives it; zero skips the appointment
    ''' lookup.
    ''' </summary>
    Dim _dayOfYear As Integer
    ''' <summary>
    ''' Weekday name shown when no appointment supplies a date; the navigation handlers clear it to
    ''' signal that case.
    ''' </summary>
    Dim _dayOfWeek As String
    Dim sortedList As New List(Of List(Of Appointment))

    Public Sub New(dayOfYear As Integer, dayOfWeek As String)

        InitializeComponent()

        _dayOfYear = dayOfYear
        _dayOfWeek = dayOfWeek

        initializeWindow()
    End Sub
    Private Sub initializeWindow()


        ' A zero day number falls through to the fallback label without querying appointments.
        If Not IsNothing(_dayOfYear) AndAlso Not _dayOfYear = 0 Then
            ' Only DayOfYear is compared, so appointments from any year with the same day number
            ' match; appointments without a start time are skipped.
            _appointmentList = CalendarManager.appointmentList.FindAll(Function(apt) apt.startTime.HasValue AndAlso DirectCast(apt.startTime, DateTime).DayOfYear = _dayOfYear)
            If _appointmentList.Count > 0 Then
                ' The first matching appointment's date decides the German weekday name.
                GetWeekDays(_appointmentList(0).startTime)
            Else
                lblDayOfWeek.Content = _dayOfWeek
            End If
        Else
            lblDayOfWeek.Content = _dayOfWeek
        End If

        ' Runs on every branch, after the list and label are set.
        fillAppointmentGrid()

    End Sub
    ''' <summary>
    ''' Maps the date's weekday to its German name and writes it to the label; this label text is
    ''' what the navigation handlers later compare against.
    ''' </summary>
    Public Sub GetWeekDays(currentDate As DateTime)
        Dim _dayOfWeek As String

        Select Case currentDate.DayOfWeek
            Case DayOfWeek.Monday
                _dayOfWeek = "Montag"
            Case DayOfWeek.Tuesday
                _dayOfWeek = "Dienstag"
            Case DayOfWeek.Wednesday
                _dayOfWeek = "Mittwoch"
            Case DayOfWeek.Thursday
                _dayOfWeek = "Donnerstag"
            Case DayOfWeek.Friday
                _dayOfWeek = "Freitag"
            Case DayOfWeek.Saturday
                _dayOfWeek = "Samstag"
            Case DayOfWeek.Sunday
                _dayOfWeek = "Sonntag"
            Case Else
                _dayOfWeek = "Wochentag unbekannt"
        End Select

        lblDayOfWeek.Content = _dayOfWeek
    End Sub
    Private Sub raiseOpenAppointment(appoint As Appointment)
        RaiseEvent openAppointment(appoint)
    End Sub

    Public Sub ShowOnlyMainHours()
        Dim i = 0
        Dim k = 0

        ' By the drop handler's mapping of row r to (r - 4) * 15 minutes, rows 36 through 83 cover
        ' 08:00 to 19:45 and every other row gets zero height; nothing here restores hidden rows.
        For Each r As RowDefinition In labelGrid.RowDefinitions
            If i < 36 Then
                r.Height = New GridLength(0)
            ElseIf i > 83 Then
                r.Height = New GridLength(0)
            End If
            i += 1
        Next

        ' Uses the same indices on the appointment grid, so its rows stay aligned with the labels.
        For Each a As RowDefinition In appointmentGrid.RowDefinitions
            If k < 36 Then
                a.Height = New GridLength(0)
            ElseIf k > 83 Then
                a.Height = New GridLength(0)
            End If
            k += 1
        Next
    End Sub
    ''' <summary>
    ''' Collapses the hour column and the TimeBox row and gives the appointments column all
    ''' remaining width.
    ''' </summary>
    Public Sub hideFirstColumn()
        ColumnHour.Width = New GridLength(0)
        TimeBox.Height = New GridLength(0)
        ColumnAppointments.Width = New GridLength(1, GridUnitType.Star)
    End Sub

    Private Sub DayBoxAppointment_LeftMouseDown(sender As Object, e As MouseEventArgs)
        Dim dragData As DataObject

        dragData = New DataObject

        ' The row is stored so the drop handler can ignore a drop onto the same row.
        dragData.SetData("oldRowNumber", Grid.GetRow(sender))
        dragData.SetData("appointmentObject", sender)


        ' The data placed here is read back in appointmentGrid_Drop.
        DragDrop.DoDragDrop(Me, dragData, DragDropEffects.Move)

    End Sub

    Private Sub ucDayOverview_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Scrolls so the ScrollToThisPoint marker sits at the top, using its vertical offset
        ' inside its parent.
        Dim parentContainer = CType(VisualTreeHelper.GetParent(ScrollToThisPoint), UIElement)
        Dim relativeLocation As System.Windows.Point = ScrollToThisPoint.TranslatePoint(New Point(), parentContainer)

        ScrMain.ScrollToVerticalOffset(relativeLocation.Y)
    End Sub

    Private Sub appointmentGrid_Drop(sender As Object, e As DragEventArgs) Handles appointmentGrid.Drop
        Dim appointmentObject As DayBoxAppointmentControl
        Dim oldRowNumber As Double
        Dim newRowNumber As Double
        Dim dateTimeNew As DateTime
        Dim minutsNew As Integer

        If e.Data.GetDataPresent("appointmentObject") And e.Data.GetDataPresent("oldRowNumber") Then

            appointmentObject = e.Data.GetData("appointmentObject")
            oldRowNumber = e.Data.GetData("oldRowNumber")
            ' The source is whatever element of the grid was hit, such as an empty time slot.
            newRowNumber = Grid.GetRow(e.Source)


            ' Drops on row zero or on the unchanged row are ignored.
            If Not IsNothing(appointmentObject) AndAlso newRowNumber > 0 AndAlso Not oldRowNumber = newRowNumber Then

                Grid.SetRow(appointmentObject, newRowNumber)

                ' Row 4 is midnight and each row is a quarter hour: row 40 gives (40 - 4) * 15 =
                ' 540 minutes, that is 09:00.
                minutsNew = (newRowNumber - 4) * 15
                ' Keeps the appointment's date and replaces only its time of day; the end keeps
                ' its distance from the start.
                dateTimeNew = DirectCast(appointmentObject.myApt.startTime, DateTime).Date
                dateTimeNew = dateTimeNew.AddMinutes(minutsNew)
                ' Duration is read before startTime is overwritten; for example, 10:00 to 11:30
                ' dropped on row 40 becomes 09:00 to 10:30.
                Dim duration As TimeSpan = DirectCast(appointmentObject.myApt.endTime, DateTime) - DirectCast(appointmentObject.myApt.startTime, DateTime)
                appointmentObject.myApt.startTime = dateTimeNew
                appointmentObject.myApt.endTime = dateTimeNew + duration


            End If

        End If
    End Sub

    Private Sub MonthGoNext_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles MonthGoNext.MouseLeftButtonUp

        ' The current label is captured before initializeWindow can overwrite it.
        Dim lbl = CType(lblDayOfWeek.Content, String)
        _dayOfYear += 1
        ' Clearing the fallback name leaves the label empty when the new day has no appointments,
        ' which the check below detects.
        _dayOfWeek = ""
        initializeWindow()

        ' An empty label means no appointment dated the new day, so the weekday is stepped forward
        ' from the saved name; an unrecognised name leaves the label empty.
        If String.IsNullOrEmpty(lblDayOfWeek.Content)

            If lbl.Equals("Freitag") Then
                lblDayOfWeek.Content = "Samstag"
            ElseIf lbl.Equals("Samstag") Then
                lblDayOfWeek.Content = "Sonntag"
            ElseIf lbl.Equals("Sonntag") Then
                lblDayOfWeek.Content = "Montag"
            ElseIf lbl.Equals("Montag") Then
                lblDayOfWeek.Content = "Dienstag"
            ElseIf lbl.Equals("Dienstag") Then
                lblDayOfWeek.Content = "Mittwoch"
            ElseIf lbl.Equals("Mittwoch") Then
                lblDayOfWeek.Content = "Donnerstag"
            ElseIf lbl.Equals("Donnerstag") Then
                lblDayOfWeek.Content = "Freitag"
            End If

        End If

    End Sub
    Private Sub MonthGoPrev_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles MonthGoPrev.MouseLeftButtonUp

        ' Mirrors the forward handler, stepping one day back.
        Dim lbl = CType(lblDayOfWeek.Content, String)
        _dayOfYear -= 1
        _dayOfWeek = ""
        initializeWindow()

        ' Uses the same fallback, stepping the saved name one weekday back.
        If String.IsNullOrEmpty(lblDayOfWeek.Content)

            If lbl.Equals("Freitag") Then
                lblDayOfWeek.Content = "Donnerstag"
            ElseIf lbl.Equals("Samstag") Then
                lblDayOfWeek.Content = "Freitag"
            ElseIf lbl.Equals("Sonntag") Then
                lblDayOfWeek.Content = "Samstag"
            ElseIf lbl.Equals("Montag") Then
                lblDayOfWeek.Content = "Sonntag"
            ElseIf lbl.Equals("Dienstag") Then
                lblDayOfWeek.Content = "Montag"
            ElseIf lbl.Equals("Mittwoch") Then
                lblDayOfWeek.Content = "Dienstag"
            ElseIf lbl.Equals("Donnerstag") Then
                lblDayOfWeek.Content = "Mittwoch"
            End If

        End If
    End Sub
End Class
