Imports RBControl
Imports TalreNia
Imports Xunit

''' <summary>
''' Each test builds Appointment entries with only start and end set, and checks which of them
''' getAppointmentsInDay picks for one day.
''' </summary>
Public Class CalendarManagerTests
    Private Shared Function entry(startTime As Date, endTime As Date) As Appointment
        Return New Appointment With {.startTime = startTime, .endTime = endTime}
    End Function

    ''' <summary>
    ''' DirectCast makes a test fail with an InvalidCastException if getAppointmentsInDay returns
    ''' any collection other than a List(Of IAppointment).
    ''' </summary>
    Private Shared Function inDay(entries As List(Of IAppointment), day As Date) As List(Of IAppointment)
        Return DirectCast(CalendarManager.getAppointmentsInDay(entries, day.Year, day.Month, day.Day), List(Of IAppointment))
    End Function

    <Fact>
    Public Sub ReturnsTheEntriesOfTheDayEachOnce()
        Dim startingThatDay = entry(#2026-03-10 09:00#, #2026-03-10 10:00#)
        Dim fromDayBefore = entry(#2026-03-09 22:00#, #2026-03-10 02:00#)
        Dim otherDay = entry(#2026-03-11 09:00#, #2026-03-11 10:00#)
        ' An entry starting exactly at midnight belongs to the day, so three of the four entries
        ' are expected; the count of three also shows that none comes back twice.
        Dim atMidnight = entry(#2026-03-10 00:00#, #2026-03-10 01:00#)
        Dim entries As New List(Of IAppointment) From {startingThatDay, fromDayBefore, otherDay, atMidnight}

        Dim result = inDay(entries, #2026-03-10#)

        Assert.Equal(3, result.Count)
        Assert.Contains(startingThatDay, result)
        Assert.Contains(fromDayBefore, result)
        Assert.Contains(atMidnight, result)
    End Sub

    <Fact>
    Public Sub TakesEntriesRunningThroughTheDayFromAnEarlierDay()
        Dim wholeDay = entry(#2026-03-09 08:00#, #2026-03-11 18:00#)
        ' This entry ends one second after midnight, so it reaches into the day and counts, unlike
        ' an entry that ends at midnight exactly.
        Dim oneSecondIn = entry(#2026-03-09 23:00#, #2026-03-10 00:00:01#)

        Dim result = inDay(New List(Of IAppointment) From {wholeDay, oneSecondIn}, #2026-03-10#)

        Assert.Equal(2, result.Count)
    End Sub

    <Fact>
    Public Sub LeavesOutEntriesEndingAtMidnightAndTheSameDayOfAnotherMonthOrYear()
        ' The end time is exclusive, so an entry that ends at midnight at the start of the tested
        ' day does not reach into that day.
        Dim endingAtMidnight = entry(#2026-03-09 23:00#, #2026-03-10 00:00#)
        ' These entries have the same day number in another month and in another year, so the
        ' match must compare the whole date, not the day alone.
        Dim otherMonth = entry(#2026-04-10 09:00#, #2026-04-10 10:00#)
        Dim otherYear = entry(#2025-03-10 09:00#, #2025-03-10 10:00#)

        Dim result = inDay(New List(Of IAppointment) From {endingAtMidnight, otherMonth, otherYear}, #2026-03-10#)

        Assert.Empty(result)
    End Sub
End Class
