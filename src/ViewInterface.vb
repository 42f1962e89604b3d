''' <summary>
''' Calendar view contract that shows its appointment list across viewDays days from
''' displayStartDate, optionally reloading; it handles day element clicks and takes child requests
''' through a sub whose ByRef arguments match its calendar-bound request event.
''' </summary>
Public Interface ViewInterface

    Sub showAppointments(Optional reloadMe As Boolean = False)

    ReadOnly Property viewDays As Integer 'number of days of the current view
    Property appointmentList As List(Of RBControl.Appointment)
    Property displayStartDate As Date

    Event eventRequestFromChildToCalendar(ByRef requestType As Calendar.RequestType, ByRef referenceDate As Date, ByRef referenceID As String)

    Sub delegateEventRequestFromChildElement(ByRef requestType As Calendar.RequestType, ByRef referenceDate As Date, ByRef referenceID As String)
    Sub DayElement_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)


End Interface
