' Hosts a calendar tab that shows one of three views (month, week or day) in mainGrid and swaps
' them as the user asks. SetContent is the hub: ribbon buttons, TabReloaded and requests raised by
' the current view all end in it. It builds a new view, hooks that view's request event back to
' HandleEventRequestForCalendar and replaces the grid's children. The shared user and
' LoadAppointmentList decide which appointments a view receives, filtered by the view's number of
' days from its display start date. refreshDgvOverview keeps that user's appointment list current
' as objects are added or changed elsewhere.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl
Imports RBControl.Configs

Public Class Calendar
    Inherits RBControl.TabContentDranoLor
#Region "Controls"
    ''' <summary>
    ''' Every override in this region except gridForDetailEditMode builds a new control on each call
    ''' that sits in no visual tree. The base class gets a usable object, but nothing it does to
    ''' that object appears on screen; only mainGrid is a real element.
    ''' </summary>
    Public Overrides ReadOnly Property gridForOverviewEditMode As Grid
        Get
            Return New Grid()
        End Get
    End Property
    Public Overrides ReadOnly Property gridForDetailEditMode As Grid
        Get
            Return mainGrid
        End Get
    End Property
    Public Overrides ReadOnly Property buttonDetailNew As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property buttonDetailEdit As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property buttonDetailCancel As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property buttonDetailSave As Button
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return New TextBox()
        End Get
    End Property
    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return New Button()
        End Get
    End Property
    Public Overrides ReadOnly Property datagridPositionsEdit As DataGrid
        Get
            Return New DataGrid()
        End Get
    End Property
    ''' <summary>
    ''' refreshDgvOverview compares an added object's exact runtime type against this, so only
    ''' Appointment instances, not subclasses, reach the user's list.
    ''' </summary>
    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(Appointment)
        End Get
    End Property

#End Region
    Public Enum ViewOptions
        MonthView
        WeekView
        DayView
    End Enum
    Public Enum RequestType
        SwitchToMonthView
        SwitchToWeekView
        SwitchToDayView
        CreateAppointment
        OpenAppointment
    End Enum
    Protected Delegate Sub InWrongThreadDelegate()
    ''' <summary>
    ''' Used both for the first view at construction and on every TabReloaded, so a reload returns
    ''' to the month view whatever view was shown before.
    ''' </summary>
    Private Shared ReadOnly defaultViewOption As ViewOptions = ViewOptions.MonthView
    Private _viewOption As ViewOptions
    Private calendarConfig As TalreNiaConfig
    Private currentContent As ViewInterface
    Private Shared _displayStartDate As Date
    Public Shared cultureInfo = New CultureInfo("de-DE")
    ''' <summary>
    ''' Fetched lazily and cached in the shared _user once the ACL manager reports itself
    ''' initialized for the namespace; until then each access returns Nothing and asks again.
    ''' SetContent with a user ID overwrites this cache for every Calendar instance.
    ''' </summary>
    Private Shared ReadOnly Property user As RBControl.ACLs.Users
        Get
            If IsNothing(_user) Then
                If ACLs.ACLManager.isACLInitialized(TalreNiaConfig.RootNameSpace) Then
                    _user = ACLs.ACLManager.getCurrentUser(TalreNiaConfig.RootNameSpace)
                End If
            End If
            Return _user
        End Get
    End Property
    Private Shared _user As RBControl.ACLs.Users
    Public Property ViewOption() As ViewOptions
        Get
            If IsNothing(_viewOption) Then
                _viewOption = defaultViewOption
            End If
            Return _viewOption
        End Get

        Set
            _viewOption = Value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        calendarConfig = Configs.ConfigManager.getConfig(TalreNiaConfig.RootNameSpace)
        InitDataGrid()
    End Sub


    ''' <summary>
    ''' Runs the setup on the UI thread: a call from another thread is re-sent synchronously through
    ''' the Dispatcher into this same method, which then takes the Else branch. An interrupt while
    ''' waiting ends the call with the setup not done.
    ''' </summary>
    Protected Overridable Sub InitDataGrid()
        If Not Dispatcher.CheckAccess Then
            Try

                Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf InitDataGrid))
            Catch ex As ThreadInterruptedException

            End Try

        Else
            SetContent(defaultViewOption)
            ' Subscribed once per instance, at construction; the handler checks type and user
            ' itself.
            AddHandler RNSObjectCreationManager.ObjectAddedOrChanged, AddressOf refreshDgvOverview
        End If
    End Sub
    ''' <summary>
    ''' An object already in the list, found by equality through Contains and IndexOf, is replaced
    ''' in its slot, so its position is kept; a new one goes to the front. Nothing happens while no
    ''' user is known.
    ''' </summary>
    Protected Sub refreshDgvOverview(ByVal addedObject As BaseClassData)
        If addedObject.GetType = overViewType Then
            If Not IsNothing(user) Then
                If user.appointmentList.Contains(addedObject) Then
                    user.appointmentList(user.appointmentList.IndexOf(addedObject)) = addedObject
                Else
                    user.appointmentList.Insert(0, addedObject)
                End If
            End If


        End If
    End Sub
    ''' <summary>
    ''' Redraws only after the data has been initialized, and then always in the default view with
    ''' today's date.
    ''' </summary>
    Public Overrides Sub TabReloaded()
        If _isDataInitialized Then
            SetContent(defaultViewOption)
        End If
    End Sub
    ''' <summary>
    ''' userID -1 keeps the current shared user; selectedDate picks the period to show.
    ''' </summary>
    Public Sub SetContent(viewOpt As ViewOptions, Optional userID As Integer = -1, Optional selectedDate As Date = Nothing)
        ViewOption = viewOpt
        ' A Date passed as Nothing arrives as 01.01.0001, so the year check is what sends an
        ' omitted date to today.
        If IsNothing(selectedDate) OrElse selectedDate.Year < 1900 Then
            selectedDate = Today
        End If
        If userID <> -1 Then
            _user = ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, userID)
            ' The current user stands in only for an ID that names no user.
            If IsNothing(_user) Then _user = ACLs.ACLManager.getCurrentUser(CalendarManager.RootNameSpace)
        End If
        Dim currView As ViewInterface
        Select Case _viewOption
            Case ViewOptions.MonthView
                ' The month view is given the first of the month: for the 17th, AddDays(-16) lands
                ' on the 1st.
                currView = New ucMonthView(selectedDate.AddDays(-1 * (selectedDate.Day - 1)))
            Case ViewOptions.WeekView
                currView = New ucWeekView(selectedDate)
            Case ViewOptions.DayView
                currView = New ucDayView(selectedDate)
            Case Else
                Throw New Exception("Failed to create Calendar content, unknown Viewoption" + _viewOption.ToString)
        End Select

        ' The new view is hooked to this Calendar before it replaces whatever view was shown, so
        ' requests from it reach HandleEventRequestForCalendar.
        If Not IsNothing(currView) Then
            AddHandler currView.eventRequestFromChildToCalendar, AddressOf HandleEventRequestForCalendar
            currentContent = currView
            mainGrid.Children.Clear()
            mainGrid.Children.Add(currView)
        End If
        SetAppointments()
    End Sub

    ''' <summary>
    ''' Button names are matched without regard to case by upper-casing both sides of each
    ''' comparison. View switches keep the start date the current view reports, Today keeps the
    ''' current view type but moves to today, and a new appointment starts today with a default
    ''' subject. e.Handled is set even when no name matched.
    ''' </summary>
    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.Name) Then
            Dim dateToSwitchTo As Date
            Dim today As Date = DateAndTime.Today.Date
            If Not IsNothing(currentContent) Then
                dateToSwitchTo = currentContent.displayStartDate
            Else
                dateToSwitchTo = today
            End If
            Select Case sender.Name.ToString.ToUpper
                Case "rbbtnCalendarMonthView".ToUpper
                    SetContent(ViewOptions.MonthView, , dateToSwitchTo)
                Case "rbbtnCalendarWeekView".ToUpper
                    SetContent(ViewOptions.WeekView, , dateToSwitchTo)
                Case "rbbtnCalendarDayView".ToUpper
                    SetContent(ViewOptions.DayView, , dateToSwitchTo)
                Case "rbbtnCalendarToday".ToUpper
                    SetContent(ViewOption, , today)
                Case "rbbtnNewAppointment".ToUpper
                    Me.openNewAppointment(today, "Kein Betreff", "", Nothing)
            End Select
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Receives requests from the current view; the ByRef parameters mirror the request event's
    ''' signature. Only OpenAppointment uses referenceID, and only when it is non-empty; an unknown
    ''' request type throws.
    ''' </summary>
    Private Sub HandleEventRequestForCalendar(ByRef request As RequestType, ByRef referenceDate As Date, ByRef referenceID As String)
        Select Case request
            Case RequestType.SwitchToDayView
                SetContent(ViewOptions.DayView, , referenceDate)
            Case RequestType.SwitchToWeekView
                SetContent(ViewOptions.WeekView, , referenceDate)
            Case RequestType.SwitchToMonthView
                SetContent(ViewOptions.MonthView, , referenceDate)
            Case RequestType.CreateAppointment
                openNewAppointment(referenceDate, "Kein Betreff", "", Nothing)
            Case RequestType.OpenAppointment
                If Not String.IsNullOrEmpty(referenceID) Then
                    Me.OpenExistingAppointment(referenceID)
                End If
            Case Else
                Throw New Exception("Unknown Request Type " + request.ToString())
        End Select
    End Sub

    ''' <summary>
    ''' Only asks CalendarManager to initialize the calendar, and only when the namespace's
    ''' configuration is not the default one.
    ''' </summary>
    Public Sub SetAppointments()

        If Not ConfigManager.isDefaultConfig(CalendarManager.RootNameSpace) Then
            CalendarManager.InitializeCalendar()
        End If
        If mainGrid.Children.Count > 0 Then
            Dim currContent = mainGrid.Children(0)
        End If

    End Sub


    ''' <summary>
    ''' Shared, so it can fill any view given to it; with no user passed it falls back to the shared
    ''' user. viewDays picks the filter: 1, 7 or 31. Any other count leaves the view's list
    ''' unchanged, and appointments without a start time are always dropped.
    ''' </summary>
    Public Shared Sub LoadAppointmentList(ByRef calUI As ViewInterface, Optional ByRef selectedUser As ACLs.Users = Nothing)
        If IsNothing(selectedUser) Then selectedUser = user
        If Not IsNothing(calUI) Then
            Dim refDate As Date = calUI.displayStartDate
            Select Case calUI.viewDays
                Case 1
                    calUI.appointmentList = selectedUser.appointmentList.FindAll(Function(ByVal apt As Appointment)
                                                                                     If apt.startTime.HasValue Then

                                                                                         ' Matches only appointments that start or end on
                                                                                         ' refDate's day, so one running from the day before
                                                                                         ' to the day after is left out.
                                                                                         Return (apt.startTime.Value.Date = refDate.Date Or apt.endTime.Value.Date = refDate.Date)

                                                                                     End If
                                                                                     Return False
                                                                                 End Function)
                Case 7
                    calUI.appointmentList = selectedUser.appointmentList.FindAll(Function(ByVal apt As Appointment)
                                                                                     If apt.startTime.HasValue Then

                                                                                         ' The window spans refDate through refDate plus 7
                                                                                         ' days, both ends included, across a year end too.
                                                                                         ' For example, 28.12. covers 28.12. to 04.01., i.e.
                                                                                         ' eight days.
                                                                                         Return ((apt.startTime.Value.Date >= refDate.Date And apt.startTime.Value.Date <= refDate.AddDays(7).Date) Or ((apt.endTime.Value.Date >= refDate.Date) AndAlso (apt.endTime.Value.Date <= refDate.AddDays(7).Date)))

                                                                                     End If
                                                                                     Return False
                                                                                 End Function)
                Case 31
                    calUI.appointmentList = selectedUser.appointmentList.FindAll(Function(ByVal apt As Appointment)
                                                                                     If apt.startTime.HasValue Then

                                                                                         ' Month and year must both match, so March of one
                                                                                         ' year does not pick up March of another; a matching
                                                                                         ' start or end month is enough.
                                                                                         Return ((apt.startTime.Value.Month = refDate.Month AndAlso apt.startTime.Value.Year = refDate.Year) Or (apt.endTime.Value.Month = refDate.Month AndAlso apt.endTime.Value.Year = refDate.Year))


                                                                                     End If
                                                                                     Return False
                                                                                 End Function)
            End Select
            _displayStartDate = calUI.displayStartDate
        End If
    End Sub
    ''' <summary>
    ''' The hosting window is reached late-bound and asked for a new tab through a key=value string.
    ''' Any failure there, including a window without that method, is logged rather than thrown.
    ''' </summary>
    Private Sub OpenExistingAppointment(ByVal AppointmentID As String)
        Try
            Dim hh As Object = Window.GetWindow(Me)
            hh.createTabContent("TabPage=Appointment;AppointmentID=" + AppointmentID)

        Catch ex As Exception
            LogManager.logError(ex, "Could not open existing Appointment #" + AppointmentID + " . ", True)
        End Try
    End Sub
End Class
