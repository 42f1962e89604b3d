' Gathers the appointments touching one calendar day: those starting on it plus those still
' running at its midnight.
Option Strict On
Option Explicit On

Imports RBControl

Public Class CalendarManager
    Public Shared Function getAppointmentsInDay(ByRef appointmentList As List(Of RBControl.IAppointment), year As Integer, month As Integer, day As Integer) As Object
        Dim testDate As Date = New Date(year, month, day)
        Dim sameDayApps As List(Of IAppointment) = appointmentList.FindAll(Function(apt) apt.startTime.Year = year AndAlso apt.startTime.Month = month AndAlso apt.startTime.Day = day)
        ' Adds appointments begun earlier that last past midnight, e.g. 23:00 to 00:30.
        sameDayApps.AddRange(appointmentList.FindAll(Function(apt) apt.startTime <= testDate AndAlso apt.endTime >= testDate.AddSeconds(+1)))
        ' Distinct drops appointments found by both searches, such as one starting exactly at
        ' midnight.
        Return sameDayApps.Distinct().ToList()

    End Function

End Class
