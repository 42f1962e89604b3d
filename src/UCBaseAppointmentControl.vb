' Shows one appointment or ticket record as a WPF tile; concrete subclasses supply the text
' blocks, border, grid and date format. The constructor, Loaded and the record's PropertyChanged
' all run handlePropertyChanged, which strikes deleted records through and rearms the reminder
' timer. Loaded and PropertyChanged also run displayAppointment, which restyles the tile and
' rebuilds its subject and time texts. Two System.Timers.Timer instances raise Elapsed on pool
' threads, so their handlers re-enter themselves through the Dispatcher before touching the tile.
' One raises the reminder event and starts the shared blink storyboard; the other hides the tile
' 20 seconds after blink has shown it. Context menu handlers change the record or raise
' eventRequestForCalendar.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports RBControl
Imports RBControl.Configs
Imports RBControl.ACLs
''' <summary>
''' Must be subclassed: the abstract members at the end hand this class the visual parts it colours
''' and fills.
''' </summary>
Public MustInherit Class UCBaseAppointmentControl
    Inherits L0BasicTabContent
    ''' <summary>
    ''' Parameterless delegates that let the timer handlers and blink pass themselves to
    ''' Dispatcher.Invoke and run again on the UI thread.
    ''' </summary>
    Private delegate Sub timerElapsedDelegate()
    Private delegate Sub simpleDelegate()
    ''' <summary>
    ''' In this class only DayViewLarge and SizeNormal change anything, both in adaptAppearance; the
    ''' other values make no difference here.
    ''' </summary>
    Public Enum AppointmentSize
        SizeNormal
        SizeBig
        DayViewLarge
        LargeForCalendar
        UltraSmall
        Full
        SmallApt
    End Enum
    ''' <summary>
    ''' Picks the border and background rules in adaptAppearance and decides whether
    ''' DisplayedDateTime writes multi-day entries. DashboardScheme also decides whether
    ''' toggleAppointmentClosed writes its done text.
    ''' </summary>
    Public Enum ColoringSchemes
        CalendarScheme
        DashboardScheme
        CustomerDashboardScheme
        ReminderScheme
    End Enum

    ''' <summary>
    ''' Read from the config once, when the instance is created, and returned unchanged by the
    ''' override below.
    ''' </summary>
    Private _L0RootNameSpace As String = TalreNiaConfig.RootNameSpace

    Public Overrides ReadOnly Property L0RootNameSpace As String
        Get
            Return _L0RootNameSpace
        End Get
    End Property

#Region "Constructor"

    Public Sub New(
                   ByRef appointment As IAppointment,
                   apptSize As AppointmentSize,
                   displayUserNames As Boolean,
                   Optional ByVal useReminder As Boolean = False,
                   Optional ByRef colorscheme As ColoringSchemes = ColoringSchemes.CalendarScheme
                  )
        Me.apptSize = apptSize
        AppointmentData = appointment
        coloringScheme = colorscheme
        Me.useReminder = useReminder
        Me.displayUsernames = displayUserNames

        ' A Nothing argument means every property changed, so both the strikethrough and the
        ' reminder decision are evaluated.
        handlePropertyChanged(Nothing, Nothing)

        If Not IsNothing(AppointmentData) Then
            ' The record is cast to INotifyPropertyChanged; a record that does not implement it
            ' makes DirectCast throw here.
            AddHandler DirectCast(AppointmentData, ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf handlePropertyChanged
        End If

        ' The storyboard is Shared: the first instance loads it from the resources and every later
        ' tile reuses that one object.
        If IsNothing(blinkingStoryBoard) Then
            blinkingStoryBoard = CType(FindResource("Storyboard.Widget.Blinking"), Media.Animation.Storyboard)
        End If

        ' Writes the subject now if the subject text block already exists; the method checks for
        ' Nothing itself.
        adaptDisplayedText()
    End Sub

#Region "Timers"
    ''' <summary>
    ''' One-shot 20-second timer (AutoReset off) that blink starts and whose handler hides the tile
    ''' again.
    ''' </summary>
    Private WithEvents blinkTimer As Timers.Timer = New Timers.Timer With {.Interval = 20000, .AutoReset = False, .Enabled = False}

    'Blinking on Reminder
    ''' <summary>
    ''' This function runs on a different thread
    ''' </summary>
    Private Sub blinkTimer_Elapsed() Handles blinkTimer.Elapsed
        'invoked the Dispatcher to run this method
        If Not Dispatcher.CheckAccess() Then
            ' The synchronous Invoke runs this same method on the UI thread; an interrupt of the
            ' waiting pool thread is swallowed.
            Try
                Dispatcher.Invoke(
                        New timerElapsedDelegate(AddressOf blinkTimer_Elapsed))
            Catch ex As ThreadInterruptedException
            End Try
            Exit Sub
        End If

        Try
            ' Leaves the timer off, so the next blink call passes its Not Enabled check and can
            ' start a new cycle.
            If blinkTimer.Enabled Then
                blinkTimer.Stop()
                blinkTimer.Enabled = False
            End If
            'hide(disable) widget
            Visibility = Visibility.Hidden
        Catch ex As Exception
            LogManager.logError(ex, "Failed in blinktimer_elapsed")
        End Try
    End Sub

    '2.Timer for Reminding
    Private WithEvents reminderTimer As Timers.Timer
    ''' <summary>
    ''' Attached through Handles to whatever Timer the WithEvents field holds, so each new Timer
    ''' built in initializeReminderTimer is hooked up when it is assigned.
    ''' </summary>
    Private Sub reminderTimer_Elapsed() Handles reminderTimer.Elapsed
        Try
            'invoked the Dispatcher to run this method
            If Not Dispatcher.CheckAccess() Then
                Try
                    Dispatcher.Invoke(
                            New timerElapsedDelegate(AddressOf reminderTimer_Elapsed))
                Catch ex As ThreadInterruptedException
                    Exit Sub
                End Try
                Exit Sub
            End If

            'Remove the reminder the first time it was triggered.
            reminderTimer.Stop()
            ' The timer is built with AutoReset left at its default of True, so the Stop above
            ' keeps it from firing again each interval. The conditions are checked again at fire
            ' time, because the record may have been finished or its reminder cleared since the
            ' timer was armed.
            If _reminderHandling AndAlso Not AppointmentData.isDone AndAlso DirectCast(AppointmentData, Appointment).isReminderSet Then
                RaiseEvent reminder(Me)
                ' The storyboard is started and nothing in this class stops it; the tile keeps
                ' blinking.
                BorderApptColoring.BeginStoryboard(blinkingStoryBoard)
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Failed during reminder elapsed.")
        End Try
    End Sub

#End Region

#Region "public methods"
    ''' <summary>
    ''' Callable from any thread. Shows the tile and starts the blink storyboard. After 20 seconds
    ''' blinkTimer_Elapsed hides the tile again. A call made while the timer is running does
    ''' nothing, so it does not extend the 20 seconds.
    ''' </summary>
    Public Sub blink()
        If Not Dispatcher.CheckAccess() Then
            Try
                Dispatcher.Invoke(New simpleDelegate(AddressOf blink))
            Catch ex As ThreadInterruptedException
                Exit Try
            End Try
        Else
            'To Blink the UnitControl:
            If Not blinkTimer.Enabled Then
                'show widget
                Visibility = Visibility.Visible
                BorderApptColoring.BeginStoryboard(blinkingStoryBoard)
                'start timer
                blinkTimer.Enabled = True
                blinkTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the time text. An all-day entry gets a label. A same-day entry gets hours, prefixed
    ''' with its date unless it is today. A multi-day entry is empty in CalendarScheme and otherwise
    ''' shows both ends through formattedDate.
    ''' </summary>
    Public Overridable ReadOnly Property DisplayedDateTime As String
        Get
            Dim outputString As String
            Dim beginDate As DateTime = AppointmentData.startTime
            Dim endDate As DateTime = AppointmentData.endTime

            'ganztägig - still DayMonth
            If AppointmentData.isAllDayEvent Then
                ' Without a DayMonthFormat the all-day label stands alone, without a date.
                If Not String.IsNullOrEmpty(DayMonthFormat) Then
                    outputString = beginDate.ToString(DayMonthFormat) & " GANZTÄGIG"
                Else
                    outputString = "GANZTÄGIG"
                End If
                Return outputString
            End If

            'Wenn auf selben Tag
            If beginDate.Date = endDate.Date Then

                'TRIVIAL CASE: SELBER TAG
                If AppointmentData.isToday Then
                    'Wenn ganze Stunden 01-02 ODER 01:00-02:00
                    If beginDate.Minute.Equals(0) And endDate.Minute.Equals(0) Then
                        ' Whole hours drop the minutes: 09:00 to 10:00 gives "09-10 Uhr", while
                        ' 09:30 to 10:00 gives "09:30-10:00" without the suffix.
                        outputString = beginDate.ToString("HH") & "-" & endDate.ToString("HH") & " Uhr"
                    Else
                        outputString = beginDate.ToString("HH:mm") & "-" & endDate.ToString("HH:mm")
                    End If

                    'NICHT Selber Tag
                Else
                    Dim displayedYear As String = ""
                    ' A start in another year appends "yy" to DayMonthFormat, so the two-digit
                    ' year follows the day and month.
                    If beginDate.Year <> Now.Year Then displayedYear = "yy"

                    'Wenn ganze Stunden: 01-02 ODER 01:00-02:00           
                    If beginDate.Minute.Equals(0) And endDate.Minute.Equals(0) Then
                        outputString = beginDate.ToString(DayMonthFormat & displayedYear & " HH") & "-" & endDate.ToString("HH") & " Uhr"
                    Else
                        outputString = beginDate.ToString(DayMonthFormat & displayedYear & " HH:mm") & "-" & endDate.ToString("HH:mm")
                    End If
                End If

                'Nicht selber TAG
            Else

                'Check Beginn = Selbes DAY - NOW
                Dim hasDateBegin As Boolean = (coloringScheme <> ColoringSchemes.CalendarScheme) 'als HEUTE, JETZT HINZUFÜGEN
                ' Inside this branch hasDateBegin is True exactly when this test's first half is.
                ' A dashboard entry from today 14:00 to tomorrow 10:30 returns "14-" followed by
                ' tomorrow's date in DayMonthFormat and " 10:30".
                If coloringScheme <> ColoringSchemes.CalendarScheme AndAlso AppointmentData.isToday Then
                    If beginDate.Date = Date.Today Then
                        'Wenn ganze Stunden 01-02 ODER 01:00-02:00
                        If beginDate.Minute.Equals(0) And endDate.Minute.Equals(0) Then
                            outputString = beginDate.ToString("HH") & "-" & formattedDate(endDate, hasDateBegin, True)
                        Else
                            outputString = beginDate.ToString("HH:mm") & "-" & formattedDate(endDate, hasDateBegin, True)
                        End If
                        Return outputString
                    End If
                End If

                ' Calendar views show multi-day entries by their placement, so the text stays
                ' empty there.
                If coloringScheme = ColoringSchemes.CalendarScheme Then
                    outputString = ""
                Else
                    ' Reached for non-calendar schemes when the entry does not start today. Each
                    ' end is formatted on its own, with "HEUTE" for an end that falls on today.
                    outputString = formattedDate(beginDate, hasDateBegin, True) & "-" & formattedDate(endDate, hasDateBegin, True)
                End If
            End If

            Return outputString
        End Get
    End Property

    ''' <summary>
    ''' Writes one end of a multi-day entry: with relativeDay a date of today as "HEUTE", any other
    ''' date with DayMonthFormat (and the two-digit year outside the current year); withTime adds the
    ''' time, as whole hours when the minutes are 0, like the same-day texts.
    ''' </summary>
    Private Function formattedDate(value As DateTime, relativeDay As Boolean, withTime As Boolean) As String
        Dim dateText As String
        ' The relative word is used only when the caller asks for it and the date is today.
        If relativeDay AndAlso value.Date = Date.Today Then
            dateText = "HEUTE"
        Else
            dateText = value.ToString(DayMonthFormat & If(value.Year <> Now.Year, "yy", ""))
        End If
        ' The time is added with a leading space: 14:00 becomes " 14" and 14:30 becomes " 14:30".
        If withTime Then dateText &= value.ToString(If(value.Minute.Equals(0), " HH", " HH:mm"))
        Return dateText
    End Function

#End Region

    'Blinking Storyboard
    Private Shared blinkingStoryBoard As Storyboard
    'needs to be multi thread ready

    Public AppointmentData As IAppointment
    ''' <summary>
    ''' Read in adaptAppearance to hide or unwrap the time text.
    ''' </summary>
    Public apptSize As AppointmentSize

#End Region

#Region "Public Events"

    ''' <summary>
    ''' Handlers receive the tile itself, so a listener can read ApptInfo or call blink on it.
    ''' </summary>
    Public Delegate Sub reminderEventHandler(ByVal source As UCBaseAppointmentControl)
    ''' <summary>
    ''' Shadows hides any base member of the same name; it is raised only from
    ''' reminderTimer_Elapsed.
    ''' </summary>
    Public Shadows Event reminder As reminderEventHandler

#End Region

#Region "Reminder Property"

    ''' <summary>
    ''' The time text and the subject joined by a space, for reminder listeners.
    ''' </summary>
    Public ReadOnly Property ApptInfo As String
        Get
            Return DisplayedDateTime & " " & AppointmentData.subject
        End Get
    End Property

    ''' <summary>
    ''' Set once by the constructor. It decides, in handlePropertyChanged, whether reminderRunning
    ''' is switched on at all.
    ''' </summary>
    Private useReminder As Boolean = False
    ''' <summary>
    ''' The reminder handling flag written by the reminderRunning setter; it is checked again when
    ''' the timer fires.
    ''' </summary>
    Private _reminderHandling As Boolean = False
    ''' <summary>
    ''' Stored from the constructor; nothing else in this class reads it.
    ''' </summary>
    Private displayUsernames As Boolean = False

    ''' <summary>
    ''' Reads True only while a timer exists, is armed and handling is on. An elapsed timer is
    ''' stopped, so it reads False after the reminder has fired.
    ''' </summary>
    Public Property reminderRunning As Boolean
        Get
            Return Not IsNothing(reminderTimer) AndAlso reminderTimer.Enabled AndAlso _reminderHandling
        End Get
        Set(value As Boolean)
            ' Every assignment rebuilds the timer, even with an unchanged value. Assigning False
            ' stops the current timer.
            Try
                _reminderHandling = value
                initializeReminderTimer()
            Catch ex As Exception
                LogManager.logError(ex, "Failed to set reminder timer.")
                ' On failure the field is cleared, so the getter reports False.
                reminderTimer = Nothing
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Arms reminderTimer for the record's next reminder moment, or leaves it stopped when handling
    ''' is off, the reminder is unset or done, or the moment has already passed.
    ''' </summary>
    Private Sub initializeReminderTimer()
        ' Nothing gives the zero TimeSpan. When no branch sets it, the positive-milliseconds test
        ' below fails and no timer is created.
        Dim dueReminderTimeSpan As TimeSpan = Nothing
        Dim reminderDueDateTime As DateTime

        Try
            ' Any earlier timer is stopped first, so switching off or re-evaluating never leaves a
            ' stale reminder armed.
            If Not IsNothing(reminderTimer) Then reminderTimer.Stop()
            If Not _reminderHandling Then Exit Sub

            ' DirectCast throws for records that are not Appointment; the Catch below logs it.
            With DirectCast(AppointmentData, Appointment)
                If Not .isReminderSet OrElse .isDone Then Exit Sub
                'Falls Erinnerung festgelegt und überfällig
                If Not IsNothing(.reminderDueBy) AndAlso .reminderDueBy > Date.Now Then
                    'Frist: exakt zu einem Datum
                    dueReminderTimeSpan = .reminderDueBy - Date.Now
                ' A due date still in the future takes precedence; otherwise the
                ' minutes-before-start rule applies. With a 10:00 start, 15 minutes and the time
                ' now 09:30, the due time is 09:45 and the interval is 900000 ms.
                ElseIf .reminderMinutesBeforeStart > 0 Then
                    'Frist: X Minuten vor Beginn
                    reminderDueDateTime = .startTime.AddMinutes(-.reminderMinutesBeforeStart)
                    ' A computed moment already past leaves the span at zero, so nothing is armed.
                    If reminderDueDateTime > Date.Now Then
                        dueReminderTimeSpan = reminderDueDateTime - Date.Now
                    End If

                Else
                    ' Neither a future due date nor a positive minute count: no reminder is
                    ' scheduled.
                    Exit Sub
                End If

                ' System.Timers.Timer rejects intervals above Int32.MaxValue milliseconds (about
                ' 24.8 days). A reminder further away gets no timer until this method runs again.
                If Not IsNothing(dueReminderTimeSpan) AndAlso dueReminderTimeSpan.TotalMilliseconds > 0 AndAlso
                        dueReminderTimeSpan.TotalMilliseconds < Int32.MaxValue Then
                    'initialize Timer
                    reminderTimer = New Timers.Timer With {.Interval = dueReminderTimeSpan.TotalMilliseconds, .Enabled = False}
                    ' The timer was created disabled, so the explicit Start arms it.
                    reminderTimer.Stop()
                    reminderTimer.Start()
                End If
            End With

        Catch ex As Exception
            LogManager.logError(ex, "Failed to init the Reminder Timer.")
        End Try
    End Sub

#End Region

#Region "Protected methods"

    Protected Overrides Sub refreshContent()
    End Sub

    ''' <summary>
    ''' Handles the constructor pass, the Loaded pass and every record property change, where a
    ''' Nothing argument counts as any property changed.
    ''' </summary>
    Private Sub handlePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If Not IsInitialized OrElse IsNothing(TextDisplaySubject) Then Exit Sub
        ' A change raised off the UI thread is dropped rather than marshaled, so neither the
        ' strikethrough nor the reminder is updated for it.
        If Not Dispatcher.CheckAccess OrElse Not TextDisplaySubject.CheckAccess Then
            Exit Sub
        End If

        If Not IsNothing(TextDisplaySubject) AndAlso Not IsNothing(TextDisplayTime) Then
            ' The decorations are cleared first, so a record that is undeleted loses its
            ' strikethrough.
            TextDisplaySubject.TextDecorations.Clear()
            TextDisplayTime.TextDecorations.Clear()
            ' The cast assumes every record here derives from BaseClassData.
            If DirectCast(AppointmentData, BaseClassData).isDeleted Then
                TextDisplaySubject.TextDecorations.Add(TextDecorations.Strikethrough)
                TextDisplayTime.TextDecorations.Add(TextDecorations.Strikethrough)
            End If
        End If

        ' Tickets and other non-Appointment records end here and never get a reminder timer.
        If TypeOf (AppointmentData) IsNot Appointment Then
            Exit Sub
        End If

        'Reminder
        If IsNothing(e) OrElse e.PropertyName = GetType(Appointment).GetProperty(NameOf(Appointment.reminderDueBy)).Name OrElse
            e.PropertyName = GetType(Appointment).GetProperty(NameOf(Appointment.isReminderSet)).Name Then

            ' Only a change to the due date or the reminder flag, or a full pass, reaches this
            ' point. The reminder runs only when the tile was created with useReminder and the
            ' record has a reminder set and is not deleted.
            reminderRunning = useReminder AndAlso
                                DirectCast(AppointmentData, Appointment).isReminderSet AndAlso Not _
                                DirectCast(AppointmentData, BaseClassData).isDeleted
        End If
    End Sub

    Protected Sub UCBaseClassAppointment_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The constructor's pass came before InitializeComponent; now the reminder can start.
        handlePropertyChanged(Nothing, Nothing)
        ' Draws the tile now that the subclass's visual parts exist.
        displayAppointment()
        If Not IsNothing(AppointmentData) Then
            ' Every property change redraws the tile. The record handlers are taken up again here
            ' after Unloaded has released them; the constructor's one is removed first, so that
            ' it is added once.
            RemoveHandler DirectCast(AppointmentData, ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf handlePropertyChanged
            AddHandler DirectCast(AppointmentData, ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf handlePropertyChanged
            ' The shared delegate field is used for this handler, so Unloaded can remove the same
            ' instance.
            AddHandler DirectCast(AppointmentData, ComponentModel.INotifyPropertyChanged).PropertyChanged, redrawOnPropertyChanged
        End If

        ' Loaded may fire again after Unloaded; Unloaded removes this handler so the pair stays
        ' balanced.
        AddHandler GridUCWidget.DragEnter, AddressOf GridWidget_DragEnter

    End Sub

    ''' <summary>
    ''' A tile off the screen stops following its record, so the record no longer keeps a tile
    ''' that a view has dropped; Loaded takes the handlers up again and redraws.
    ''' </summary>
    Protected Sub UCBaseClassAppointment_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If Not IsNothing(AppointmentData) Then
            RemoveHandler DirectCast(AppointmentData, ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf handlePropertyChanged
            RemoveHandler DirectCast(AppointmentData, ComponentModel.INotifyPropertyChanged).PropertyChanged, redrawOnPropertyChanged
        End If
        RemoveHandler GridUCWidget.DragEnter, AddressOf GridWidget_DragEnter
    End Sub

    ' displayAppointment takes no arguments; kept, so that it can be removed again.
    Private ReadOnly redrawOnPropertyChanged As ComponentModel.PropertyChangedEventHandler = Sub() displayAppointment()

    ''' <summary>
    ''' Accepting every effect lets a drag show as allowed while it is over the tile.
    ''' </summary>
    Protected Sub GridWidget_DragEnter(sender As Object, e As DragEventArgs)
        e.Effects = DragDropEffects.All
    End Sub

    Protected Sub appointment_DoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDoubleClick
        ' Marked as handled so parent controls do not also react to the double-click.
        e.Handled = True
        openAppointmentObjectTabPage()
    End Sub

    ''' <summary>
    ''' Runs on every redraw. Font weight, context menu, background and, in CalendarScheme, subject
    ''' colour are reset each pass. Border brushes are set only by the matching rules, so a record
    ''' that matches none keeps its last border.
    ''' </summary>
    Protected Overridable Sub adaptAppearance()
        'Positive Background
        If AppointmentData.isDone Then
            TextDisplayTime.FontWeight = FontWeights.Normal
            TextDisplaySubject.FontWeight = FontWeights.Normal
        Else
            TextDisplayTime.FontWeight = FontWeights.Bold
            TextDisplaySubject.FontWeight = FontWeights.Bold
        End If

        ' Hidden keeps the text block's layout space, unlike Collapsed.
        If apptSize = AppointmentSize.DayViewLarge Then
            TextDisplayTime.Visibility = Visibility.Hidden
        End If

        If apptSize = AppointmentSize.SizeNormal Then
            TextDisplayTime.TextWrapping = TextWrapping.NoWrap
        End If

        'Context Menu
        Try
            ' Tickets get their own context menu resource; a missing resource is caught and
            ' logged.
            If TypeOf (AppointmentData) Is Ticket Then
                GridUCWidget.ContextMenu = CType(FindResource("contextMenuTicket"), ContextMenu)
            Else
                GridUCWidget.ContextMenu = CType(FindResource("contextMenuAppointment"), ContextMenu)
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to set contextMenu")
        End Try

        'Schaffe gute Default Border-Background und Vordergrund
        BorderApptColoring.Background = GlobalBrushes.Dranolor.OffWhite
        ' The calendar tile's subject colour from its XAML, so a red from an earlier pass goes.
        If coloringScheme = ColoringSchemes.CalendarScheme Then TextDisplaySubject.Foreground = GlobalBrushes.Dranolor.DarkestGray
        VerticalAlignment = Windows.VerticalAlignment.Stretch

        'Wenn DONE und ...AND Normale Anzeige... = NOD o. GEPLANT (Termin ohne Check erledigt
        If coloringScheme = ColoringSchemes.CalendarScheme AndAlso AppointmentData.isDone Then
            BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.LightGray
            Exit Sub
        End If

        Select Case coloringScheme
            Case ColoringSchemes.CalendarScheme
                'wenn Beide Termin und als Erinnerung anzeigen
                '===> Reminder
                'wenn Erinnerung anzeigen
                '===> Apptcolor

                If TypeOf (AppointmentData) Is Appointment Then 
                    ' Only an appointment that has its own colour sets the border; otherwise the
                    ' earlier brush stays.
                    If Not IsNothing(AppointmentData.appointmentColor) Then BorderApptColoring.BorderBrush = AppointmentData.appointmentColor
                End If

                ' A ticket's orange border and background replace the defaults set above.
                If TypeOf (AppointmentData) Is Ticket Then
                    BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DarkOrange
                    BorderApptColoring.Background = GlobalBrushes.Dranolor.LightOrange
                End If

                ' An unfinished entry already past gets a red subject; the reset above removes it
                ' once the entry is done or moved.
                If AppointmentData.isInPast AndAlso Not AppointmentData.isDone Then
                    TextDisplaySubject.Foreground = GlobalBrushes.Dranolor.DataState.Red
                End If

            ' Checked in the order past, now, future: grey when past and done, red when past and
            ' open, yellow for current, dark green for upcoming.
            Case ColoringSchemes.DashboardScheme, ColoringSchemes.CustomerDashboardScheme

                'Termin
                'bereits vorbei
                If AppointmentData.isInPast Then
                    If AppointmentData.isDone Then
                        BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.Gray
                    Else
                        BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.Red
                    End If
                ElseIf AppointmentData.isNow Then
                    'Anstehend.Als Termin Anzeigen
                    BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.Yellow
                ElseIf AppointmentData.isInFuture Then
                    BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DarkGreen
                End If

            Case ColoringSchemes.ReminderScheme

                ' Same ladder as the dashboard, with tickets also getting the orange background.
                If TypeOf (AppointmentData) Is Ticket Then BorderApptColoring.Background = GlobalBrushes.Dranolor.LightOrange
                'Erinnerung
                'bereits vorbei
                If AppointmentData.isInPast Then
                    If AppointmentData.isDone Then
                        BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.Gray
                    Else
                        BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.Red
                    End If
                ElseIf AppointmentData.isNow Then
                    'Anstehend.Als Termin Anzeigen
                    BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DataState.Yellow
                ElseIf AppointmentData.isInFuture Then
                    BorderApptColoring.BorderBrush = GlobalBrushes.Dranolor.DarkGreen
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the subject only while its block is empty or holds placeholder text. The initials
    ''' prefix is therefore added once, and later calls keep the first text.
    ''' </summary>
    Public Sub adaptDisplayedText()
        Try
            If Not IsNothing(TextDisplaySubject) AndAlso (String.IsNullOrEmpty(TextDisplaySubject.Text) _
                        OrElse TextDisplaySubject.Text = "[Subject]" OrElse TextDisplaySubject.Text.Contains("Subject]")) Then
                ' A ticket with subject "X" and customer 42 reads "Ticket: X (Kunde 42)"; an
                ' appointment shows its subject alone.
                TextDisplaySubject.Text = (If(TypeOf (AppointmentData) Is Ticket, "Ticket: ", "")) &
                AppointmentData.subject & (If(TypeOf (AppointmentData) Is Ticket, " (Kunde " & DirectCast(AppointmentData, Ticket).customerID & ")", ""))

                TextDisplaySubject.TextTrimming = TextTrimming.CharacterEllipsis

                'Displaying Usernames to Clerks in Sub-Appointments
                'Check If not More than 1 User is set, or a User other than self is set
                If AppointmentData.assignedUsers.Count > 1 _
                        OrElse (AppointmentData.assignedUsers.Count = 1 AndAlso Not _
                                AppointmentData.assignedUsers.First().usersID = ACLManager.getCurrentUser(TalreNiaConfig.RootNameSpace).usersID) Then

                    ' Users without initials are skipped. Initials AB and CD give "AB,CD: " in
                    ' front of the subject. The prefix appears when several users are assigned, or
                    ' when the single user is not the current user.
                    Dim userlist As String = String.Join(
                            ",",
                            AppointmentData.assignedUsers.FindAll(Function(x) Not IsNothing(x.clerkInitials)).ToList.
                            Select(Function(x) x.clerkInitials)
                        )
                    TextDisplaySubject.Text = userlist & ": " & TextDisplaySubject.Text
                End If
            End If
        Catch ex As Exception
            ' Failures are logged only at debug level and leave the text as far as it got.
            LogManager.logDebug("Error in adaptDisplayedText: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing until the subclass's time block exists and a record is set. Appearance runs
    ''' before adaptContextMenus because it is the step that picks the context menu.
    ''' </summary>
    Protected Sub displayAppointment()
        If IsNothing(TextDisplayTime) OrElse IsNothing(AppointmentData) Then Exit Sub

        adaptAppearance()
        adaptDisplayedText()

        TextDisplayTime.Text = DisplayedDateTime
        ToolTip = generateTooltip(AppointmentData)
        ' The record's ID in Tag lets code holding the tile identify its record.
        Tag = AppointmentData.appointmentID

        adaptContextMenus(AppointmentData, GridUCWidget.ContextMenu)
    End Sub

    ''' <summary>
    ''' Does nothing while no global window is set.
    ''' </summary>
    Protected Sub openAppointmentObjectTabPage()
        Dim rootObject As BaseClassData =
                        DirectCast(AppointmentData, BaseClassData)

        If IsNothing(GlobalWindow) Then Exit Sub
        If TypeOf (rootObject) Is Ticket Then
            ' Tickets are opened with an extra tag argument; other records open with the default
            ' page.
            GlobalWindow.OpenTabPage(rootObject, "TroubleTicketSystem")
        Else
            GlobalWindow.OpenTabPage(rootObject)
        End If
    End Sub

    ''' <summary>
    ''' Shows the done text only in DashboardScheme and only when setAppointmentClosed reports
    ''' success.
    ''' </summary>
    Protected Sub toggleAppointmentClosed()
        'Toggle isDone
        If setAppointmentClosed(AppointmentData) Then
            If coloringScheme = ColoringSchemes.DashboardScheme Then
                TextDisplayTime.Text = AppointmentData.translatedTableName & " erledigt."
            End If
        End If
    End Sub

    Protected Sub removeAppointmentReminder()
        Dim currentReminder As Appointment

        Try
            ' The thrown exception is caught below and only logged.
            If TypeOf (AppointmentData) IsNot Appointment Then Throw New Exception("Can only remove Reminder from object Type Appointment")
            currentReminder = DirectCast(AppointmentData, Appointment)

            ' The record is edited only after BeginNestedEdit allows it; otherwise an info line is
            ' logged.
            If currentReminder.BeginNestedEdit(currentReminder) Then
                If currentReminder.isReminderSet Then
                    currentReminder.isReminderSet = False
                    currentReminder.reminderMinutesBeforeStart = 0
                    ' The cleared due date lies far in the past, so initializeReminderTimer never
                    ' arms a timer from it.
                    currentReminder.reminderDueBy = #1900-01-01#
                End If
                'Wenn errfolgreich angelegt then no Further
                If currentReminder.Save >= 0 Then
                    TextDisplayTime.Text = " Erinnerung entfernt."
                Else
                    LogManager.logError(Nothing, "Failed to save - remove Appointment Reminder.")
                    Exit Sub
                End If


            Else
                LogManager.logInfo("Kann Termin nicht bearbeiten.")
                Exit Sub
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Failed to remove Appointment Reminder.")
        End Try
    End Sub

    ''' <summary>
    ''' The type test keeps the menu item from reaching the exception inside
    ''' removeAppointmentReminder for tickets.
    ''' </summary>
    Protected Sub ContextMenuApptRemoveReminderClick(sender As Object, e As RoutedEventArgs)
        If TypeOf (AppointmentData) Is Appointment Then
            removeAppointmentReminder()
        End If
    End Sub

    Protected Sub ContextMenuApptDeleteClick(sender As Object, e As RoutedEventArgs)
        setAppointmentDeleted(AppointmentData)
    End Sub

    Protected Sub ContextMenuApptDoneClick(sender As Object, e As RoutedEventArgs)
        toggleAppointmentClosed()
    End Sub

    Protected Sub ContextMenuApptChangeClick(sender As Object, e As RoutedEventArgs)
        openAppointmentObjectTabPage()
    End Sub

    Protected Sub ContextMenuCalendarOpen()
        ' The calendar tab is found by its tag on the global window.
        OpenRelatedTabPageByTag(GlobalWindow, "Calendar")    'Open Tab
    End Sub

    ''' <summary>
    ''' Raise the CalendarRequest-Event to show the DayView of the current Date of this UCBaseAppointment
    ''' </summary>
    Protected Sub ContextMenuDayViewClick(sender As Object, e As RoutedEventArgs)
        ' Each calendar request passes the record's start time and no reference object, so the
        ' listener decides what to do with the date.
        RaiseEvent eventRequestForCalendar(UCTabCalendar.RequestType.SwitchToDayView, AppointmentData.startTime, Nothing)
    End Sub
    ''' <summary>
    ''' Raise the CalendarRequest-Event to show the WeekView of the current Date of this UCBaseAppointment
    ''' </summary>
    Protected Sub ContextMenuWeekViewClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(UCTabCalendar.RequestType.SwitchToWeekView, AppointmentData.startTime, Nothing)
    End Sub
    ''' <summary>
    ''' Raise the CalendarRequest-Event to show the MonthView of the current Date of this UCBaseAppointment
    ''' </summary>
    Protected Sub ContextMenuMonthViewClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(UCTabCalendar.RequestType.SwitchToMonthView, AppointmentData.startTime, Nothing)
    End Sub
    ''' <summary>
    ''' Raise the CalendarRequest-Event to create a new Appointment starting at the startTime of this UCBaseAppointment
    ''' </summary>
    Protected Sub ContextMenuNewApptClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(UCTabCalendar.RequestType.CreateAppointment, AppointmentData.startTime, Nothing)
    End Sub
    ''' <summary>
    ''' Raise the CalendarRequest-Event to create a new Ticket starting at the startTime of this UCBaseAppointment
    ''' </summary>
    Protected Sub ContextMenuNewTicketClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(UCTabCalendar.RequestType.CreateTicket, AppointmentData.startTime, Nothing)
    End Sub

#End Region

    Protected _globalwindow As Window

    'Coloring Scheme
    Protected coloringScheme As ColoringSchemes = ColoringSchemes.CalendarScheme

#Region "abstract members"

    ''' <summary>
    ''' Supplied by subclasses from their XAML. The tile works with whatever instances these return,
    ''' and many methods here check for Nothing before using them.
    ''' </summary>
    Public MustOverride ReadOnly Property TextDisplayTime As TextBlock
    Public MustOverride ReadOnly Property TextDisplaySubject As TextBlock
    Public MustOverride Property BorderApptColoring As Border
    Public MustOverride ReadOnly Property GridUCWidget As Grid
    ''' <summary>
    ''' Joined with the "yy" year suffix and time patterns to form the date texts, so it should hold
    ''' only day and month parts.
    ''' </summary>
    Protected MustOverride ReadOnly Property DayMonthFormat As String

    ''' <summary>
    ''' Shadows hides any base member of the same name; the ByRef parameters let a handler write
    ''' back to the raiser's arguments.
    ''' </summary>
    Public Shadows Event eventRequestForCalendar(ByRef requestType As UCTabCalendar.RequestType, ByRef referenceDate As Date, ByRef referenceObject As IAppointment)
#End Region
End Class
