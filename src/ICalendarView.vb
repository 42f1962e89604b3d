Imports RBControl

Public Interface ICalendarView
    'Displays the Viewtype, meant for to be selective in the calendar
    ''' <summary>
    ''' Enum Viewoptions
    ''' The options that make the calendar, and thus the needs for views
    ''' </summary>
    ''' <remarks>If more than three needs to be added, do so here, and then add needed code into the calendar view</remarks>
    Enum ViewOptions
        ''' <summary>
        ''' Values are 0, 1, 2 in declaration order; reordering changes the numbers of existing
        ''' members.
        ''' </summary>
        MonthView
        WeekView
        DayView
    End Enum
    ''' <summary>
    ''' Read-only here, so callers learn a view's kind but cannot switch it.
    ''' </summary>
    ReadOnly Property viewOption() As ViewOptions

    Property appointmentList As List(Of IAppointment)
    Property displayStartDate As Date
    ''' <summary>
    ''' Event will propogate requests from every other element in the calender to the top layer
    ''' </summary>
    ''' <param name="requestType">Holds the type of request to save having many different ones, each with their own purpose</param>
    ''' <param name="referenceDate">Holds the focused date when required</param>
    ''' <param name="referenceObject">Holds s various different objects depending on the request tyoe, mostly the appointment in question</param>
    Event EventRequestFromChildToCalendar(ByRef requestType As UCTabCalendar.RequestType,
                                  ByRef referenceDate As Date,
                                  ByRef referenceObject As IAppointment)

    ''' <summary>
    ''' Parameters match the day box request event, so this can be attached to it with AddHandler.
    ''' </summary>
    Sub delegateEventRequestFromChildElement(ByRef requestType As UCTabCalendar.RequestType, ByRef referenceDate As Date, ByRef referenceObject As IAppointment)
    ''' <summary>
    ''' Signature matches MouseButtonEventHandler, so it can handle a day element's mouse button
    ''' events.
    ''' </summary>
    Sub DayElement_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
    'Can choose whether or not the view is meant to be loaded new or refresehed
    ''' <summary>
    ''' Can choose whether or not the view is meant to be loaded new or refresehed
    ''' </summary>
    ''' <param name="refresh">This parameter is optional</param>
    ''' <remarks>Defaults to false, is loaded new</remarks>
    Sub loadDayAndAppointments(Optional ByVal refresh As Boolean = False)


End Interface
