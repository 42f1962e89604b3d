''' <summary>
''' Declares a calendar day cell that raises request events with a date and appointment, holds today
''' and selected flags, and refreshes its highlighting.
''' </summary>
Public Interface IDayBox
    Event eventRequestForCalendar(ByRef requestType As UCTabCalendar.RequestType,
                                  ByRef referenceDate As Date,
                                  ByRef referenceObject As RBControl.IAppointment)
    Property IsToday As Boolean
    Property IsSelected As Boolean
    Sub updateHighlighting()
End Interface
