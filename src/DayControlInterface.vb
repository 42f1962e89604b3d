''' <summary>
''' Day element contract holding today and selected flags, refreshing highlighting and raising
''' calendar requests.
''' </summary>
Public Interface DayControlInterface

    Property IsToday() As Boolean
    Property IsSelected() As Boolean

    Event eventRequestForCalendar(ByRef requestType As Calendar.RequestType, ByRef referenceDate As Date, ByRef referenceID As String)
    Sub updateHighlighting()


End Interface
