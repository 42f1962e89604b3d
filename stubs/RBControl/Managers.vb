' Stand-in for the RBControl framework of the host application: its managers, helpers and
' settings, in memory. The "database" of a namespace is a list of records; nothing is persisted.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl.ACLs

Namespace ACLs

    ''' <summary>
    ''' A user of the host program. Users are records of their namespace, so each namespace has
    ''' its own Users object for one usersID.
    ''' </summary>
    Public Class Users
        Inherits BaseClassData

        Private _ticketList As List(Of Ticket)
        Private _usersID As Integer?
        Private _fullName As String
        Private _abbreviatedName As String
        Private _clerkInitials As String

        Public Property usersID As Integer?
            Get
                Return _usersID
            End Get
            Set(value As Integer?)
                SetValue(_usersID, value)
            End Set
        End Property

        Public Property fullName As String
            Get
                Return _fullName
            End Get
            Set(value As String)
                SetValue(_fullName, value)
            End Set
        End Property

        Public Property abbreviatedName As String
            Get
                Return _abbreviatedName
            End Get
            Set(value As String)
                SetValue(_abbreviatedName, value)
            End Set
        End Property

        Public Property clerkInitials As String
            Get
                Return _clerkInitials
            End Get
            Set(value As String)
                SetValue(_clerkInitials, value)
            End Set
        End Property

        ''' <summary>
        ''' The user's tickets, read once from the store and then kept current by the caller.
        ''' </summary>
        Public ReadOnly Property ticketList As List(Of Ticket)
            Get
                If _ticketList Is Nothing Then
                    _ticketList = ObjectCreationManager.getListByFilter("", GetType(Ticket), RootNameSpace).Cast(Of Ticket).
                        Where(Function(t) t.assignmentList.Any(Function(a) a.usersID = usersID)).ToList()
                End If
                Return _ticketList
            End Get
        End Property

        ''' <summary>
        ''' The user's tickets that run into the days from dateFrom to dateTo, done ones only when
        ''' isDone is set, at most maxCount of them. refresh reads them from the store again.
        ''' </summary>
        Public Function TicketDateRange(dateFrom As Date, dateTo As Date, isDone As Boolean, refresh As Boolean, maxCount As Integer) As List(Of Ticket)
            If refresh Then _ticketList = Nothing
            Return ticketList.Where(Function(t) Not t.isDeleted AndAlso (isDone OrElse Not t.isDone) AndAlso
                                        HelperClasses.CalendarHelper.isInDateRange(t, dateFrom, dateTo)).Take(maxCount).ToList()
        End Function

        Public Overrides Function ToString() As String
            Return fullName
        End Function
    End Class

    ''' <summary>
    ''' The users of each namespace are the Users records stored there. currentUsersID is the user
    ''' who logged in to the host.
    ''' </summary>
    Public Class ACLManager
        Private Shared ReadOnly initialized As New HashSet(Of String)

        Public Shared Event ACLInitialized(rootNameSpace As String)

        Public Shared Property currentUsersID As Integer?

        Public Shared Sub InitializeACL(rootNameSpace As String)
            initialized.Add(rootNameSpace)
            RaiseEvent ACLInitialized(rootNameSpace)
        End Sub

        Public Shared Function isACLInitialized(rootNameSpace As String) As Boolean
            Return initialized.Contains(rootNameSpace)
        End Function

        Public Shared Function userList(rootNameSpace As String, onlyActive As Boolean) As List(Of Users)
            Return ObjectCreationManager.getListByFilter("", GetType(Users), rootNameSpace).Cast(Of Users).
                Where(Function(u) Not onlyActive OrElse Not u.isInactive).ToList()
        End Function

        Public Shared Function getUserObject(rootNameSpace As String, usersID As Integer?) As Users
            Return userList(rootNameSpace, False).Find(Function(u) usersID.HasValue AndAlso u.usersID = usersID)
        End Function

        Public Shared Function getCurrentUser(rootNameSpace As String, Optional onlyActive As Boolean = True) As Users
            Dim user As Users = getUserObject(rootNameSpace, currentUsersID)
            If onlyActive AndAlso user IsNot Nothing AndAlso user.isInactive Then Return Nothing
            Return user
        End Function

        Public Shared Function isUserAssignedTo(assignments As List(Of Assignment), user As Users) As Boolean
            Return user IsNot Nothing AndAlso assignments.Any(Function(a) Not a.isDeleted AndAlso Not a.isInactive AndAlso a.usersID = user.usersID)
        End Function
    End Class
End Namespace

Namespace Configs
    Public Class TalreNiaConfig
        Public Const RootNameSpace As String = "TalreNia"
        ''' <summary>
        ''' Shows a day's entries in a popup when the pointer rests on a day of the month view.
        ''' </summary>
        Public Shared PreviewPopups As Boolean = True
    End Class

    Public Class TroubleTicketConfig
        Public Const RootNameSpace As String = "TroubleTicketSystem"
    End Class

    ''' <summary>
    ''' A namespace's configuration names its database; until the host opens one, the namespace
    ''' runs on the default configuration.
    ''' </summary>
    Public Class ConfigManager
        Public Shared Function isDefaultConfig(rootNameSpace As String) As Boolean
            Return DBs.DataBaseManager.DataBase(rootNameSpace) Is Nothing
        End Function
    End Class
End Namespace

Namespace DBs
    ''' <summary>
    ''' The database of one namespace: its records, in memory.
    ''' </summary>
    Public Class DataBaseInMemory
        Public ReadOnly Records As New List(Of BaseClassData)
        Public LastID As Integer
    End Class

    Public Class DataBaseManager
        Private Shared ReadOnly dataBases As New Dictionary(Of String, DataBaseInMemory)

        Public Shared Sub openDataBase(rootNameSpace As String)
            If Not dataBases.ContainsKey(rootNameSpace) Then dataBases.Add(rootNameSpace, New DataBaseInMemory)
        End Sub

        Friend Shared ReadOnly Property allRecords As IEnumerable(Of BaseClassData)
            Get
                Return dataBases.Values.SelectMany(Function(db) db.Records)
            End Get
        End Property

        Public Shared Function DataBase(rootNameSpace As String) As DataBaseInMemory
            If rootNameSpace Is Nothing OrElse Not dataBases.ContainsKey(rootNameSpace) Then Return Nothing
            Return dataBases(rootNameSpace)
        End Function
    End Class
End Namespace

Namespace FilterManager
    Public Class Filter
        Public Property Value As Object
    End Class
End Namespace

Namespace Converters
    ''' <summary>Only imported by the module.</summary>
    Public Class ConvertersNamespace
    End Class
End Namespace

Namespace SqlData
    ''' <summary>Only imported by the module.</summary>
    Public Class SqlDataNamespace
    End Class
End Namespace

Namespace UICommand
    ''' <summary>Only imported by the module.</summary>
    Public Class UICommandNamespace
    End Class
End Namespace

Namespace BaseControlData
    ''' <summary>Only imported by the module.</summary>
    Public Class BaseControlDataNamespace
    End Class
End Namespace

''' <summary>
''' Creates and finds records in the databases of the namespaces. getListByFilter gets SQL for the
''' host's database; this stand-in has no SQL engine, so it ignores the filter and returns every
''' undeleted record of the type in the namespace, and the caller picks what it shows.
''' </summary>
Public Class ObjectCreationManager
    Public Shared Event ObjectAddedOrChanged(addedObject As BaseClassData)

    Friend Shared Function store(record As BaseClassData) As Boolean
        Dim db = DBs.DataBaseManager.DataBase(record.RootNameSpace)
        If db Is Nothing Then Return False
        If Not record.ID.HasValue Then
            db.LastID += 1
            record.ID = db.LastID
        End If
        If Not db.Records.Contains(record) Then db.Records.Add(record)
        Return True
    End Function

    Friend Shared Sub announce(record As BaseClassData)
        RaiseEvent ObjectAddedOrChanged(record)
    End Sub

    Public Shared Function getObjectByID(id As Integer, type As Type, rootNameSpace As String) As BaseClassData
        Dim db = DBs.DataBaseManager.DataBase(rootNameSpace)
        If db Is Nothing Then Return Nothing
        Return db.Records.Find(Function(r) type.IsInstanceOfType(r) AndAlso r.ID = id)
    End Function

    Public Shared Function getListByFilter(filter As String, type As Type, rootNameSpace As String) As List(Of BaseClassData)
        Dim db = DBs.DataBaseManager.DataBase(rootNameSpace)
        If db Is Nothing Then Return New List(Of BaseClassData)
        Return db.Records.FindAll(Function(r) type.IsInstanceOfType(r) AndAlso Not r.isDeleted)
    End Function
End Class

''' <summary>
''' Writes the host's log to the trace listeners.
''' </summary>
Public Class LogManager
    Public Shared Sub logError(ex As Exception, message As String, Optional notifyUser As Boolean = False, Optional withStackTrace As Boolean = True)
        Trace.TraceError(message & If(ex Is Nothing, "", " " & If(withStackTrace, ex.ToString(), ex.Message)))
    End Sub

    Public Shared Sub logInfo(message As String, Optional notifyUser As Boolean = False, Optional toFile As Boolean = True)
        Trace.TraceInformation(message)
    End Sub

    Public Shared Sub logDebug(message As String, Optional toFile As Boolean = True)
        Debug.WriteLine(message)
    End Sub
End Class

Namespace HelperClasses
    Public Class CalendarHelper
        Private Shared ReadOnly german As New CultureInfo("de-DE")

        ''' <summary>
        ''' The Monday of the week of the date.
        ''' </summary>
        Public Shared Function getCalendarWeekStart(d As Date) As Date
            Return d.Date.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
        End Function

        Public Shared Function getFirstDateInMonth(d As Date) As Date
            Return New Date(d.Year, d.Month, 1)
        End Function

        Public Shared Function getLastDateInMonth(d As Date) As Date
            Return New Date(d.Year, d.Month, getDaysInMonth(d))
        End Function

        Public Shared Function getDaysInMonth(d As Date) As Integer
            Return Date.DaysInMonth(d.Year, d.Month)
        End Function

        ''' <summary>
        ''' The German name of the date's weekday.
        ''' </summary>
        Public Shared Function TranslateDay(d As Date) As String
            Return german.DateTimeFormat.GetDayName(d.DayOfWeek)
        End Function

        ''' <summary>
        ''' True when the entry runs into one of the days from dateFrom to dateTo.
        ''' </summary>
        Friend Shared Function isInDateRange(entry As IAppointment, dateFrom As Date, dateTo As Date) As Boolean
            Return entry.startTime < dateTo.Date.AddDays(1) AndAlso (entry.startTime >= dateFrom.Date OrElse entry.endTime > dateFrom.Date)
        End Function

        ''' <summary>
        ''' The stored appointments of the user (of every user when user is Nothing) that run into the
        ''' days from dateFrom to dateTo: done ones only when isDone is set, deleted ones only when
        ''' showDeleted is, and only those of appointmentType when one is given. The records are in
        ''' memory, so every read is fresh whatever refresh says.
        ''' </summary>
        Public Shared Function AppointmentDateRange(user As Users, dateFrom As Date, dateTo As Date, isDone As Boolean, refresh As Boolean, Optional appointmentType As ObjectType = Nothing, Optional showDeleted As Boolean = False) As List(Of Appointment)
            Dim db = DBs.DataBaseManager.DataBase(Configs.TalreNiaConfig.RootNameSpace)
            If db Is Nothing Then Return New List(Of Appointment)
            Return db.Records.OfType(Of Appointment).Where(
                Function(a) (showDeleted OrElse Not a.isDeleted) AndAlso (isDone OrElse Not a.isDone) AndAlso
                    (appointmentType Is Nothing OrElse appointmentType.Equals(a.appointmentType)) AndAlso
                    (user Is Nothing OrElse a.assignmentList.Any(Function(x) x.usersID = user.usersID)) AndAlso
                    isInDateRange(a, dateFrom, dateTo)).ToList()
        End Function
    End Class
End Namespace

''' <summary>
''' What the host does with a calendar entry.
''' </summary>
Public Module IAppointmentHelper
    ''' <summary>
    ''' Toggles the entry between done and not done and saves it.
    ''' </summary>
    Public Function setAppointmentClosed(appointment As IAppointment) As Boolean
        Dim entry = TryCast(appointment, CalendarEntry)
        If entry Is Nothing OrElse Not entry.BeginNestedEdit(entry, False, True) Then Return False
        entry.isDone = Not entry.isDone
        Return entry.Save() >= 0
    End Function

    Public Function setAppointmentDeleted(appointment As IAppointment) As Boolean
        Dim entry = TryCast(appointment, BaseClassData)
        If entry Is Nothing OrElse Not entry.canMoveOrDelete Then Return False
        Return entry.Delete()
    End Function

    Public Function generateTooltip(appointment As IAppointment) As Object
        Return appointment.translatedTableName & ": " & appointment.subject & Environment.NewLine &
            appointment.startTime.ToString("dd.MM.yyyy HH:mm") & " - " & appointment.endTime.ToString("dd.MM.yyyy HH:mm")
    End Function

    ''' <summary>
    ''' Joins the items of the framework's entry menus (those whose Tag names an action) to the
    ''' entry; the module's own menu items are left as they are.
    ''' </summary>
    Public Sub adaptContextMenus(appointment As IAppointment, menu As ContextMenu)
        If menu Is Nothing Then Exit Sub
        menu.DataContext = appointment
        For Each item In menu.Items.OfType(Of MenuItem)().Where(Function(i) TypeOf i.Tag Is String)
            RemoveHandler item.Click, AddressOf contextMenuItemClick
            AddHandler item.Click, AddressOf contextMenuItemClick
            If CStr(item.Tag) = "done" Then item.IsChecked = appointment.isDone
        Next
    End Sub

    Private Sub contextMenuItemClick(sender As Object, e As RoutedEventArgs)
        Dim item = DirectCast(sender, MenuItem)
        Dim entry = TryCast(item.DataContext, BaseClassData)
        Select Case CStr(item.Tag)
            Case "done" : setAppointmentClosed(entry)
            Case "delete" : setAppointmentDeleted(entry)
            Case "open"
                Dim hostWindow As Object = Window.GetWindow(DirectCast(item.Parent, ContextMenu).PlacementTarget)
                If TypeOf entry Is Ticket Then hostWindow.OpenTabPage(entry, Configs.TroubleTicketConfig.RootNameSpace) Else hostWindow.OpenTabPage(entry)
        End Select
    End Sub

    ''' <summary>
    ''' Brings the host's tab with the tag forward.
    ''' </summary>
    Public Sub OpenRelatedTabPageByTag(window As Object, tabTag As String)
        If window IsNot Nothing Then window.ShowTabPageByTag(tabTag)
    End Sub
End Module

Public Class VisualTreeHelpers
    ''' <summary>
    ''' The first element below parent of type T and the name, searched through the element
    ''' (logical) tree, which also holds the content of ribbon tabs not shown yet.
    ''' </summary>
    Public Shared Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
        For Each child In LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject)()
            Dim element = TryCast(child, FrameworkElement)
            If TypeOf child Is T AndAlso (String.IsNullOrEmpty(childName) OrElse (element IsNot Nothing AndAlso element.Name = childName)) Then Return DirectCast(child, T)
            Dim found As T = FindChild(Of T)(child, childName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Class
