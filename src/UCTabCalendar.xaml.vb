' Shows appointments and tickets in a month, week or day view, for one selected user or for all
' users when the ribbon user checkbox is cleared. SetContent is the central path: it records the
' view and start date, gets the items for that period from the shared LoadAppointmentList, builds
' the matching view control, subscribes to its requests and puts it into mainGrid. Ribbon clicks,
' requests from the child view, ACL initialization and object add or change notifications all lead
' back to SetContent. The selected user, start dates, filter flags and cached ribbon controls live
' in shared fields, so all instances read and write the same state. SetContent returns Nothing
' until ACL is initialized for the root namespace.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Documents
Imports System.ComponentModel.TypeConverter
Imports System.Windows.Markup
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.Configs
Imports RBControl.DBs


Partial Public Class UCTabCalendar
    Inherits L1OverViewTabContent

#Region "Fields"

    ''' <summary>
    ''' The edit, cancel and save buttons are instances owned by this control and are exposed only
    ''' through the overriding properties below.
    ''' </summary>
    Private _buttonOverviewEdit As New System.Windows.Controls.Button
    Private _buttonOverviewCancel As New System.Windows.Controls.Button
    Private _buttonOverviewSave As New System.Windows.Controls.Button
    Private _overViewEditModeFirstFocus As UIElement = New System.Windows.Controls.TextBox()
    ''' <summary>
    ''' The overview type reported to the base class is Appointment.
    ''' </summary>
    Private _overViewType As Type = GetType(Appointment)
    Private calendarConfig As Configs.TalreNiaConfig
    ''' <summary>
    ''' Shared backing value for currentStartDate, which normalises and filters what is stored here.
    ''' </summary>
    Private Shared _currentStartDate As DateTime
    ''' <summary>
    ''' Last start date passed to LoadAppointmentList; the ribbon filter handlers reuse it so a
    ''' filter change redraws the same period.
    ''' </summary>
    Private Shared _displayStartDate As DateTime
    ''' <summary>
    ''' Backing field for userCal; Nothing there means the calendar shows all users.
    ''' </summary>
    Private Shared _user As Users
    ''' <summary>
    ''' Ribbon controls are cached in shared fields after the first search through the window's
    ''' Calendar ribbon tabs.
    ''' </summary>
    Private Shared _rbcbSelectUser As ComboBox
    Private Shared _rbchkSelectUser As CheckBox

#End Region 'Fields

#Region "Properties"

    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            ' mainGrid is the only grid used for edit mode; a new list is built on each read.
            Return New List(Of Grid) From {mainGrid}
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return Me._buttonOverviewEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return Me._buttonOverviewCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return Me._buttonOverviewSave
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return Me._overViewEditModeFirstFocus
        End Get
    End Property

    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return Me._overViewType
        End Get
    End Property

    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return Configs.TalreNiaConfig.RootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' Resolves the calendar user. If the ribbon checkbox exists and is unchecked, the user is
    ''' cleared and Nothing is returned. IsChecked is nullable, so an indeterminate checkbox does
    ''' not clear it. Otherwise, when no user is cached, or the cached user has no ID once ACL is
    ''' ready, the current ACL user is loaded. Failing that, a combo box selection replaces a
    ''' different cached user. Example: the box is checked, A is cached with an ID and the combo
    ''' shows B, so B is cached and returned.
    ''' </summary>
    Private Shared Property userCal As Users
        Get
            If Not IsNothing(_rbchkSelectUser) Then
                If _rbchkSelectUser.IsChecked = False Then
                    _user = Nothing
                    Return _user
                End If
            End If
            If IsNothing(_user) OrElse (_user.ID Is Nothing AndAlso ACLManager.isACLInitialized(Configs.TalreNiaConfig.RootNameSpace)) Then
                _user = ACLs.ACLManager.getCurrentUser(Configs.TalreNiaConfig.RootNameSpace, False)
            ElseIf Not IsNothing(_rbcbSelectUser) AndAlso Not IsNothing(_rbcbSelectUser.SelectedItem) Then
                If IsNothing(_user) OrElse Not _user.Equals(_rbcbSelectUser.SelectedItem) Then
                    _user = _rbcbSelectUser.SelectedItem
                End If
            End If
            Return _user
        End Get
        Set(value As Users)
            ' Assigns only when the value differs by Equals.
            If Not Equals(value, _user) Then
                _user = value
            End If

        End Set
    End Property

    Public Property currentViewOption() As ICalendarView.ViewOptions
        Get
            If IsNothing(_viewOption) Then
                _viewOption = _defaultViewOption
            End If
            Return _viewOption
        End Get
        Set(value As ICalendarView.ViewOptions)

            ' The ribbon radio buttons are re-synced only when the option actually changes.
            If Not value = _viewOption Then
                _viewOption = value
                adaptRibbonRadioButtons()
            End If
        End Set
    End Property

    Public Shared Property currentStartDate As DateTime
        Get
            ' The default Date has year 1, so an unset start date falls back to today.
            If IsNothing(_currentStartDate) OrElse _currentStartDate.Year < 1900 Then
                _currentStartDate = DateTime.Today
            End If
            Return _currentStartDate
        End Get
        Set(value As DateTime)
            ' The setter ignores years up to 1900. A call with no date passes the default Date and
            ' keeps the previous start date. For example, SetContent(MonthView) leaves the period
            ' the user was viewing unchanged.
            If Not IsNothing(value) AndAlso value.Year > 1900 Then
                _currentStartDate = value
            End If
        End Set
    End Property

    Protected ReadOnly Property rbcbCalendarSelectUser() As ComboBox
        Get
            ' The lookup runs until a control is found. On the first hit, an existing selection is
            ' moved to the resolved user's usersID.
            If IsNothing(_rbcbSelectUser) Then
                _rbcbSelectUser = findComboBoxSelectUsers()

                If (Not IsNothing(_rbcbSelectUser) AndAlso Not IsNothing(_rbcbSelectUser.SelectedItem) AndAlso Not IsNothing(userCal)) Then
                    _rbcbSelectUser.SelectedValue = userCal.usersID
                End If
            End If
            Return _rbcbSelectUser
        End Get
    End Property

    Protected ReadOnly Property rbchkCalendarSelectUser() As CheckBox
        Get
            ' Looked up lazily in the Calendar ribbon tabs and cached in the shared field once
            ' found.
            If IsNothing(_rbchkSelectUser) Then
                _rbchkSelectUser = findCheckBoxSelectUsers()
            End If
            Return _rbchkSelectUser
        End Get
    End Property

    ''' <summary>
    ''' The UserControl showing Data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Property currentContent As ICalendarView
        Get
            ' An empty view is filled with a month view through SetContent. The result stays
            ' Nothing while ACL is uninitialized, because SetContent then returns Nothing.
            If IsNothing(_currentContent) Then
                _currentContent = SetContent(ICalendarView.ViewOptions.MonthView)
            End If
            Return Me._currentContent
        End Get
        Set(value As ICalendarView)
            Me._currentContent = value
        End Set
    End Property


#End Region 'Properties

#Region "Methodsand Functions"


    ''' <summary>
    ''' Raised after a user selection change has reloaded and rebuilt the view.
    ''' </summary>
    Public Shared Event AppointmentsChanged()

    Public Sub New()
        InitializeComponent()
        ' Both handlers hang on shared manager events, so they fire for changes from any module,
        ' not only this tab.
        AddHandler ACLManager.ACLInitialized, AddressOf handleACLInitialized
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, AddressOf handleObjectAddedOrChanged
    End Sub

    Private Sub Me_Loaded() Handles Me.Loaded
        ' In the designer there is no ACL or database, so nothing is loaded.
        If (DesignerProperties.GetIsInDesignMode(Me)) Then
            Exit Sub
        End If
        ' The user list is loaded once, while the combo box is empty. SelectedValuePath lets the
        ' code select a user by assigning its usersID.
        If Not IsNothing(rbcbCalendarSelectUser) AndAlso rbcbCalendarSelectUser.Items.Count = 0 Then
            rbcbCalendarSelectUser.ItemsSource = (ACLManager.userList(RootNameSpace, True))
            rbcbCalendarSelectUser.SelectedValuePath = "usersID"

        End If
        selectRbcbCalendarUser()

        ' Reading currentContent already tries to build a month view. This call is reached only
        ' when that attempt produced Nothing.
        If IsNothing(currentContent) Then
            SetContent(_defaultViewOption)
        End If
    End Sub

    ''' <summary>
    ''' Selects the current calendar user in the ribbon ComboBox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub selectRbcbCalendarUser()
        ' Only preselects when nothing is selected yet and the resolved user has an ID.
        If Not IsNothing(rbcbCalendarSelectUser) AndAlso IsNothing(rbcbCalendarSelectUser.SelectedValue) AndAlso Not IsNothing(userCal) Then
            If userCal.ID IsNot Nothing Then
                rbcbCalendarSelectUser.SelectedValue = userCal.usersID
            End If
        End If
    End Sub


#Region "Helper"

    Private Sub handleACLInitialized(RNS As String)

        ' The event fires for every root namespace. Only this calendar's namespace is handled, and
        ' only once the combo box has a selection.
        If (RNS = Configs.TalreNiaConfig.RootNameSpace AndAlso Not IsNothing(rbcbCalendarSelectUser) AndAlso Not IsNothing(rbcbCalendarSelectUser.SelectedItem)) Then
            selectRbcbCalendarUser()
            If IsNothing(userCal) Then

            Else
                ' Content is rebuilt only for a user with an ID, since loading depends on the
                ' user's identity.
                If userCal.ID IsNot Nothing Then
                    InitDataGrid()
                End If
            End If
        End If
    End Sub

    Private Sub adaptRibbonRadioButtons()
        ' Radio buttons in the Calendar group are matched by name; other buttons in the group are
        ' left untouched.
        For Each rbr In RibbonRadioButtons("Calendar")
            If rbr.Name = "rbbtnCalendarMonthView" Then
                rbr.IsChecked = currentViewOption = ICalendarView.ViewOptions.MonthView
            ElseIf rbr.Name = "rbbtnCalendarWeekView" Then
                rbr.IsChecked = currentViewOption = ICalendarView.ViewOptions.WeekView
            ElseIf rbr.Name = "rbbtnCalendarDayView" Then
                rbr.IsChecked = currentViewOption = ICalendarView.ViewOptions.DayView
            End If
        Next

    End Sub
#End Region


    ''' <summary>
    '''  'handles event from any kind of TT module --> is called from ObjectCreationManager
    ''' </summary>
    ''' <param name="addedObject"></param>
    ''' <remarks></remarks>
    Protected Sub handleObjectAddedOrChanged(addedObject As BaseClassData)
        Try
            ' Notifications are ignored until InitializeCalendar has succeeded. Only tickets,
            ' appointments and appointment relations pass. An AppointmentRelation passes this
            ' check but matches neither branch below.
            If (Not isInitDone) OrElse
              (Not ((TypeOf (addedObject) Is Ticket) OrElse
                       (TypeOf (addedObject) Is Appointment) OrElse
                       (TypeOf (addedObject) Is AppointmentRelation))) Then
                Exit Sub
            End If

            ' With no user selected, the all-users view is not refreshed by these notifications.
            If (IsNothing(userCal) OrElse userCal.usersID Is Nothing) Then
                LogManager.logDebug("No user selected in Tab Calendar, won't actualize User appointments in calendar.", True)
                Exit Sub
            End If

            If (TypeOf addedObject Is Appointment) Then
                Dim containedAssignemnts = CType(addedObject, Appointment).assignmentList
                ' Redraws only if one of the appointment's assignments belongs to the calendar
                ' user; assignments without a usersID never match.
                If containedAssignemnts.FindAll(Function(x) (If(x.usersID Is Nothing, False, (x.usersID = userCal.usersID)))).Any Then
                    currentContent.loadDayAndAppointments(True)
                    SetContent(currentViewOption, currentStartDate)
                    Exit Sub
                End If
            End If

            If (TypeOf addedObject Is Ticket) Then
                Dim containedAssignemnts = CType(addedObject, Ticket).assignmentList
                If containedAssignemnts.FindAll(Function(x) (If(x.usersID Is Nothing, False, (x.usersID = userCal.usersID)))).Count > 0 Then
                    ' The user's cached ticket list is updated before reloading. An entry equal to
                    ' the ticket is replaced in place, and a new ticket goes to the front.
                    With userCal.ticketList
                        If .Contains(addedObject) Then
                            .Item(.IndexOf(addedObject)) = addedObject
                        Else
                            .Insert(0, addedObject)
                        End If
                    End With
                    currentContent.loadDayAndAppointments(True)
                    SetContent(currentViewOption, currentStartDate)
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and not rethrown, so the event source continues.
            LogManager.logError(ex, "Failed to add " & addedObject.translatedDocumentName & " to calendar.", True)
        End Try
    End Sub

    ''' <summary>
    ''' Load Datagrid
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub InitDataGrid()
        ' Off the UI thread, this method reruns itself synchronously on the dispatcher; an
        ' interruption while waiting is swallowed.
        If Not Dispatcher.CheckAccess() Then
            Try
                Dispatcher.Invoke(New L0BasicTabContent.InWrongThreadDelegate(AddressOf InitDataGrid))
            Catch ex As System.Threading.ThreadInterruptedException
            End Try
        Else
            SetContent(_defaultViewOption)
        End If

    End Sub

    ''' <summary>
    ''' override this function so nothing happens instead of unloading the UsercontrolVersions
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub TabReloaded()

        ' No date is passed, so the month view is rebuilt at the remembered start date instead of
        ' today.
        SetContent(_defaultViewOption)
    End Sub


    Private _currentContent As ICalendarView

    Public Function SetContent(viewOpt As ICalendarView.ViewOptions, Optional selectedDate As Date = Nothing) As ICalendarView

        ' Before ACL is ready, no view is built and Nothing is returned; callers must accept a
        ' Nothing result.
        If Not (ACLManager.isACLInitialized(Configs.TalreNiaConfig.RootNameSpace)) Then Return Nothing
        ' Setting currentViewOption first keeps the ribbon radio buttons in step with the view
        ' about to be built.
        currentViewOption = viewOpt
        currentStartDate = selectedDate

        Dim cont As ICalendarView = Nothing

        ' LoadAppointmentList also writes currentStartDate and _displayStartDate, so the shared
        ' dates match the loaded period.
        Dim alist = LoadAppointmentList(viewOpt, currentStartDate)
        _viewOption = viewOpt

        Select Case _viewOption
            Case ICalendarView.ViewOptions.MonthView
                ' The month view starts on the first day of the month: a start date of the 17th
                ' gives AddDays(-16), which is the 1st. The last argument is True when no user is
                ' selected.
                cont = New ucMonthView(currentStartDate.AddDays(-1 * (currentStartDate.Day - 1)), alist, IsNothing(userCal))

            Case ICalendarView.ViewOptions.WeekView
                cont = New ucWeekView(currentStartDate, alist)
            Case ICalendarView.ViewOptions.DayView
                cont = New ucDayView(currentStartDate, alist)
            Case Else
                ' An unknown option throws before the old view is removed from the grid.
                Throw New Exception("Failed to create Calendar content, unknown Viewoption" & _viewOption.ToString)
        End Select

        If Not IsNothing(cont) Then
            AddHandler cont.EventRequestFromChildToCalendar, AddressOf HandleEventRequestForCalendar
            ' The grid holds a single view: the old one is removed before the new one is added and
            ' stored.
            mainGrid.Children.Clear()
            mainGrid.Children.Add(cont)
            _currentContent = cont

        End If

        ' InitializeCalendar exits immediately after its first successful run, so repeating this
        ' call is cheap.
        If Not ConfigManager.isDefaultConfig(Configs.TalreNiaConfig.RootNameSpace) Then
            InitializeCalendar()
        End If

        Return cont


    End Function


    ''' <summary>
    ''' Set only once a database exists for the namespace and never reset; it also gates
    ''' handleObjectAddedOrChanged.
    ''' </summary>
    Private Shared isInitDone As Boolean = False
    Public Shared Sub InitializeCalendar()
        If isInitDone Then Exit Sub
        If Not IsNothing(DataBaseManager.DataBase(Configs.TalreNiaConfig.RootNameSpace)) Then

            If Not ACLManager.isACLInitialized(Configs.TalreNiaConfig.RootNameSpace) Then
                ACLManager.InitializeACL(Configs.TalreNiaConfig.RootNameSpace)
            End If
            isInitDone = True
        End If
    End Sub

    ''' <summary>
    ''' Rereads all for refresh in the Content
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub refreshContent()
        ' Reloads the data of the existing view without rebuilding it.
        currentContent.loadDayAndAppointments(True)
    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)

        Try
            ' First stage: typed ribbon buttons. New items start today, with the combo's selected
            ' user as the only assignee; with no selection the list holds one Nothing entry.
            If Not IsNothing(sender) AndAlso TypeOf (sender) Is RibbonButtonDranoLor AndAlso Not e.Handled Then

                Dim rbt As ButtonTypeDranolor = CType(sender, RibbonButtonDranoLor).RibbonButtonType
                Select Case rbt
                    Case ButtonTypeDranolor.buttonNewAppointment
                        'only in Calendar Tab
                        Dim dt As DateTime = System.DateTime.Today

                        openNewAppointment(dt, Nothing, "", Nothing, New List(Of Users) From {rbcbCalendarSelectUser.SelectedItem})
                        e.Handled = True
                    Case ButtonTypeDranolor.buttonNewTicket
                        'only in Calendar Tab
                        Dim dt As DateTime = System.DateTime.Today
                        'Using Assignees from Calendar
                        openNewTicket(dt, "Kein Betreff", "", Nothing, New List(Of Users) From {rbcbCalendarSelectUser.SelectedItem})
                        e.Handled = True
                    Case ButtonTypeDranolor.buttonInsertComment
                        ' not better use the current monthview
                        refreshContent()
                        e.Handled = True
                End Select
            End If

            ' The base class sees only events this class left unhandled.
            If Not e.Handled Then MyBase.HandleRibbonButtonEvent(sender, e)

            ' Second stage: dispatch by control name. sender is Object, so Name is resolved at run
            ' time; a sender without it raises an exception that is logged below.
            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.Name) AndAlso Not e.Handled Then
                ' View switches and the Today button jump to today's date.
                Dim startDate As DateTime = Today.Date
                If Not IsNothing(currentContent) Then
                    Dim contentStartDate = currentContent.displayStartDate
                End If

                ' Names are compared in upper case, so their casing in the markup does not matter.
                Dim controlName As String = sender.Name.ToString.ToUpper
                If controlName = "rbbtnCalendarMonthView".ToUpper Then
                    SetContent(ICalendarView.ViewOptions.MonthView, startDate)
                ElseIf controlName = "rbbtnCalendarWeekView".ToUpper Then
                    SetContent(ICalendarView.ViewOptions.WeekView, startDate)
                ElseIf controlName = "rbbtnCalendarDayView".ToUpper Then
                    SetContent(ICalendarView.ViewOptions.DayView, startDate)
                ElseIf controlName = "rbbtnCalendarToday".ToUpper Then
                    SetContent(currentViewOption, startDate)

                ElseIf (controlName = "rbcbCalendarSelectUser".ToUpper OrElse controlName = "rbchkCalendarSelectUser".ToUpper) Then
                    ComboBoxSelectionChanged(sender, e)

                ElseIf controlName = "rbChkCalendarShowDone".ToUpper Then
                    If Not IsNothing(sender) AndAlso (TypeOf sender Is CheckBox OrElse TypeOf sender Is RibbonCheckBox) Then
                        ' RibbonCheckBox derives from CheckBox, so the CheckBox cast covers both
                        ' types.
                        _filterIsDone = CType(sender, CheckBox).IsChecked
                    ElseIf Not IsNothing(sender) AndAlso TypeOf sender Is RibbonToggleButton Then
                        _filterIsDone = CType(sender, RibbonToggleButton).IsChecked

                    End If
                    ' Filter changes redraw the period last loaded, not today.
                    SetContent(_viewOption, _displayStartDate)

                ElseIf controlName = "rbChkCalendarShowDeleted".ToUpper Then
                    If Not IsNothing(sender) AndAlso (TypeOf sender Is CheckBox OrElse TypeOf sender Is RibbonCheckBox) Then
                        _showDeleted = CType(sender, CheckBox).IsChecked

                    ElseIf Not IsNothing(sender) AndAlso TypeOf sender Is RibbonToggleButton Then
                        _showDeleted = CType(sender, RibbonToggleButton).IsChecked

                    End If
                    SetContent(_viewOption, _displayStartDate)


                ElseIf controlName = "rbChkCalendarFilterTypeNone".ToUpper Then
                    ' The None button sets Both only when checked; unchecking it leaves the filter
                    ' as it was.
                    If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonRadioButton Then
                        If CType(sender, RibbonRadioButton).IsChecked = True Then
                            _filterType = FilterForType.Both
                        End If
                        SetContent(_viewOption, _displayStartDate)
                    End If
                ElseIf controlName = "rbChkCalendarFilterTypeAppointment".ToUpper Then
                    If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonRadioButton Then
                        ' Checked shows only appointments; unchecking falls back to Both.
                        _filterType = If(CType(sender, RibbonRadioButton).IsChecked, FilterForType.Appointment, FilterForType.Both)
                        SetContent(_viewOption, _displayStartDate)
                    End If
                ElseIf controlName = "rbChkCalendarFilterTypeTicket".ToUpper Then
                    If Not IsNothing(sender) AndAlso TypeOf sender Is RibbonRadioButton Then
                        _filterType = If(CType(sender, RibbonRadioButton).IsChecked, FilterForType.Ticket, FilterForType.Both)
                        SetContent(_viewOption, _displayStartDate)
                    End If
                End If
            End If
            ' Every path that reaches here marks the event handled, so it does not travel further.
            e.Handled = True

        Catch ex As Exception
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True)
        End Try

    End Sub

    ''' <summary>
    ''' Takes the combo's user, then clears it when the checkbox is unchecked, which switches to all
    ''' users. The content is then reloaded, rebuilt at the current start date, and
    ''' AppointmentsChanged is raised.
    ''' </summary>
    Private Sub ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not (IsNothing(rbcbCalendarSelectUser) OrElse IsNothing(rbcbCalendarSelectUser.SelectedItem)) Then
                userCal = rbcbCalendarSelectUser.SelectedItem
                If (Not IsNothing(rbchkCalendarSelectUser) AndAlso Not rbchkCalendarSelectUser.IsChecked) Then
                    If (Not IsNothing(userCal)) Then
                        userCal = Nothing
                    End If
                End If

                If Not IsNothing(currentContent) Then
                    currentContent.appointmentList = LoadAppointmentList(currentContent.viewOption, currentStartDate)
                    SetContent(currentContent.viewOption, currentStartDate)
                    RaiseEvent AppointmentsChanged()
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Error while setting user in ComboBox. ", True)
        End Try
    End Sub

    ''' <summary>
    ''' suche in Calendar Tab nach dem Control rbcbCalendarSelectUser
    ''' </summary>
    ''' <remarks></remarks>
    Private Function findComboBoxSelectUsers() As ComboBox
        Try
            ' Off the UI thread, the search reruns on the dispatcher but this call returns
            ' Nothing. The cached field stays empty, so the next access searches again.
            If Not Dispatcher.CheckAccess() Then
                Try
                    Dispatcher.Invoke(New L0BasicTabContent.InWrongThreadDelegate(Sub() findComboBoxSelectUsers()))
                Catch threadEx As System.Threading.ThreadInterruptedException
                End Try
                Return Nothing
            End If

            ' The window is used late-bound: it must provide getMyRibbonTabs at run time, or the
            ' exception is logged and Nothing returned.
            Dim thisWindow As Object = Window.GetWindow(Me)

            Dim myTabs = thisWindow.getMyRibbonTabs("Calendar")
            For Each ribbonTab In myTabs
                ' The first matching combo box found in any Calendar tab wins.
                Dim myRBCB As ComboBox = VisualTreeHelpers.FindChild(Of ComboBox)(ribbonTab, "rbcbCalendarSelectUser")
                If Not IsNothing(myRBCB) Then
                    Return myRBCB
                End If
            Next
        Catch ex As Exception
            LogManager.logError(ex, "Was Not able To Set ComboBox rbcbSelectUser. ", True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' suche in Calendar Tab nach dem Control rbchkCalendarSelectUser
    ''' </summary>
    ''' <remarks></remarks>
    Private Function findCheckBoxSelectUsers() As CheckBox
        Try
            ' Same search as for the combo box, but without the UI-thread check.
            Dim thisWindow As Object = Window.GetWindow(Me)
            Dim myTabs = thisWindow.getMyRibbonTabs("Calendar")
            For Each ribbonTab In myTabs
                Dim myRBCB As CheckBox = VisualTreeHelpers.FindChild(Of CheckBox)(ribbonTab, "rbchkCalendarSelectUser")
                If Not IsNothing(myRBCB) Then
                    Return myRBCB
                End If
            Next
        Catch ex As Exception
            LogManager.logError(ex, "Was Not able To findCheckBoxSelectUsers. ", True)
        End Try
        Return Nothing
    End Function
#Region "Events"
    ''' <summary>
    ''' LoadAppointmentList uses this filter: Both loads both kinds, Appointment skips tickets and
    ''' Ticket skips appointments.
    ''' </summary>
    Private Enum FilterForType
        Both = 0
        Appointment = 1
        Ticket = 2
    End Enum
    ''' <summary>
    ''' Month view is the default for first load, tab reload and InitDataGrid.
    ''' </summary>
    Private ReadOnly _defaultViewOption As ICalendarView.ViewOptions = ICalendarView.ViewOptions.MonthView
    ''' <summary>
    ''' Filter flags are shared and set from the ribbon; they apply to every load until changed.
    ''' </summary>
    Private Shared _filterType As FilterForType = FilterForType.Both
    Private Shared _filterIsDone As Boolean = False
    Private Shared _showDeleted As Boolean = False
    Private _viewOption As ICalendarView.ViewOptions

    ''' <summary>
    ''' Requests a child view raises through EventRequestFromChildToCalendar.
    ''' </summary>
    Public Enum RequestType
        SwitchToMonthView
        SwitchToWeekView
        SwitchToDayView
        CreateAppointment
        CreateTicket
        OpenAppointment
    End Enum

    ''' <summary>
    ''' Switch requests rebuild the view at the reference date. Create requests open a form
    ''' prefilled with that date and the combo's selected user. An open request with no reference
    ''' object does nothing.
    ''' </summary>
    Private Sub HandleEventRequestForCalendar(ByRef requestKind As RequestType, ByRef referenceDate As DateTime, ByRef referenceObject As IAppointment)

        Select Case requestKind
            Case RequestType.SwitchToDayView
                SetContent(ICalendarView.ViewOptions.DayView, referenceDate)
            Case RequestType.SwitchToWeekView
                SetContent(ICalendarView.ViewOptions.WeekView, referenceDate)
            Case RequestType.SwitchToMonthView
                SetContent(ICalendarView.ViewOptions.MonthView, referenceDate)
            Case RequestType.CreateAppointment
                openNewAppointment(referenceDate, Nothing, "", Nothing, New List(Of Users) From {rbcbCalendarSelectUser.SelectedItem})

            Case RequestType.CreateTicket
                openNewTicket(referenceDate, "Kein Betreff", "", Nothing, New List(Of Users) From {rbcbCalendarSelectUser.SelectedItem})

            Case RequestType.OpenAppointment
                If (Not IsNothing(referenceObject)) Then
                    OpenExistingIAppointment(referenceObject)
                    Exit Sub
                End If
            Case Else
                ' Unknown request kinds throw instead of being ignored.
                Throw New Exception("Unknown Request Type " & requestKind.ToString)
        End Select

    End Sub
    ''' <summary>
    ''' Computes the period from the view: a day view uses one date for both ends. A week runs from
    ''' the helper's week start to seven days later, so a start on the 10th ends on the 17th. A
    ''' month runs from its first to its last date. Appointments come from the calendar helper.
    ''' Tickets come from the selected user, or from a filter over all users when none is selected.
    ''' </summary>
    Public Shared Function LoadAppointmentList(ByRef viewopt As ICalendarView.ViewOptions, ByRef displayStartDate As DateTime, Optional refresh As Boolean = False) As List(Of IAppointment)
        ' Shared dates are updated here, so later filter redraws and SetContent use the same
        ' period.
        _displayStartDate = displayStartDate

        currentStartDate = displayStartDate

        Dim appts As New List(Of IAppointment)

        Dim dateFrom As Date
        Dim dateto As Date

        Select Case viewopt
            Case ICalendarView.ViewOptions.DayView
                dateFrom = displayStartDate
                dateto = displayStartDate

            Case ICalendarView.ViewOptions.WeekView
                dateFrom = HelperClasses.CalendarHelper.getCalendarWeekStart(displayStartDate)
                dateto = dateFrom.AddDays(7)
            Case ICalendarView.ViewOptions.MonthView
                dateFrom = HelperClasses.CalendarHelper.getFirstDateInMonth(displayStartDate)
                dateto = HelperClasses.CalendarHelper.getLastDateInMonth(displayStartDate)

        End Select
        If _filterType <> FilterForType.Ticket Then
            ' The appointment result replaces the empty list, so tickets are appended after
            ' appointments.
            appts = HelperClasses.CalendarHelper.AppointmentDateRange(userCal, dateFrom, dateto, _filterIsDone, refresh, Nothing, _showDeleted).Cast(Of IAppointment).ToList
        End If

        If Not IsNothing(userCal) Then
            ' The same user is looked up by usersID in the ticket namespace. Tickets load only if
            ' that user exists there with an ID.
            Dim ticketUser As Users = ACLs.ACLManager.getUserObject(Configs.TroubleTicketConfig.RootNameSpace, userCal.usersID)
            If _filterType <> FilterForType.Appointment AndAlso Not IsNothing(ticketUser) Then
                If Not ticketUser.ID Is Nothing Then
                    appts.AddRange(ticketUser.TicketDateRange(dateFrom, dateto, _filterIsDone, refresh, 1000))
                End If
            End If
        Else
            If _filterType <> FilterForType.Appointment Then
                ' With no user selected, tickets for all users are loaded from the filter. It
                ' matches tickets with no due date (year 1900 or earlier) whose document date is
                ' after dateFrom, or tickets due on any day from dateFrom to dateto, both days
                ' included. Dates are written as dd.MM.yyyy.
                Dim ticketList As List(Of IAppointment) = ObjectCreationManager.getListByFilter("( YEAR(dueTo) <= 1900 AND documentdate > '" & dateFrom.ToString("dd.MM.yyyy") &
                                                                                           "') OR (dueTo >= '" & dateFrom.ToString("dd.MM.yyyy") & "' AND dueTo < '" &
                                                                                           dateto.AddDays(1).ToString("dd.MM.yyyy") & "' )", GetType(Ticket), Configs.TroubleTicketConfig.RootNameSpace).Cast(Of IAppointment).ToList
                appts.AddRange(ticketList)
            End If
        End If
        ' Distinct removes items that compare equal, such as a ticket found by more than one
        ' query.
        Return appts.Distinct.ToList

    End Function

    Private Sub OpenExistingIAppointment(iAppt As IAppointment)
        Try
            If IsNothing(iAppt) Then Exit Sub
            Dim thisWindow As Object = Window.GetWindow(Me)
            ' The cast requires the item to be a BaseClassData; otherwise the exception is logged,
            ' including the item's appointmentID.
            Dim baseObject As BaseClassData = CType(iAppt, BaseClassData)
            thisWindow.opentabpage(baseObject)


        Catch ex As Exception
            LogManager.logError(ex, "Could not open existing Appointment #" & iAppt.appointmentID & " . ", True)
        End Try
    End Sub
#End Region 'Events

#End Region 'Methodsand Functions

End Class
