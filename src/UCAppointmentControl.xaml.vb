' Draws one appointment as a single trimmed line of time span and subject, with a tooltip giving
' the full date range and the start of its details. The constructor draws once and hooks the
' appointment's PropertyChanged to a redraw, which Unloaded and Loaded drop and restore as the
' control leaves and enters the screen. Context menu actions either act on the appointment
' directly (toggling done or deleting, each followed by Save) or raise eventRequestForCalendar.
' That event carries a Calendar.RequestType, a date and the appointment ID, so a listener can
' switch views, open an appointment or create one.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports RBControl
Public Class UCAppointmentControl
    Public Enum AppointmentSize
        SizeNormal
        SizeBig
    End Enum
    Public Shared AppointmentHeight As Integer = 21
    ''' <summary>
    ''' The signature matches Calendar's HandleEventRequestForCalendar, including the ByRef
    ''' parameters.
    ''' </summary>
    Public Event eventRequestForCalendar(ByRef requestType As Calendar.RequestType, ByRef referenceDate As Date, ByRef referenceID As String)
    Public AppointmentData As IAppointment
    Public apptType As AppointmentSize
    Public apptInfo As String
    ' displayAppointment takes no arguments; kept, so that it can be removed again.
    Private ReadOnly redrawOnPropertyChanged As ComponentModel.PropertyChangedEventHandler = Sub() displayAppointment()
    ''' <summary>
    ''' Renders once, then re-renders on every PropertyChanged of the appointment while it is shown.
    ''' </summary>
    Public Sub New(ByRef _appointment As Appointment, _apptSize As AppointmentSize)
        InitializeComponent()
        Me.AppointmentData = _appointment
        Me.apptType = _apptSize
        Call displayAppointment()
        AddHandler AppointmentData.PropertyChanged, redrawOnPropertyChanged
    End Sub

    ''' <summary>
    ''' A control off the screen stops following its appointment, so the appointment no longer
    ''' keeps a control that a view has dropped; Loaded takes it up again and redraws.
    ''' </summary>
    Private Sub UCAppointmentControl_Unloaded() Handles Me.Unloaded
        RemoveHandler AppointmentData.PropertyChanged, redrawOnPropertyChanged
    End Sub

    Private Sub UCAppointmentControl_Loaded() Handles Me.Loaded
        ' Removing first keeps a single subscription: the constructor has already added the
        ' handler, and removing one that is not attached does nothing.
        RemoveHandler AppointmentData.PropertyChanged, redrawOnPropertyChanged
        AddHandler AppointmentData.PropertyChanged, redrawOnPropertyChanged
        displayAppointment()
    End Sub

    ''' <summary>
    ''' Reads Value of both start and end time, so the appointment must have both set. Whole-hour
    ''' spans are shortened: 09:00 to 11:00 with subject X shows as "09-11 X", while 09:30 to 11:00
    ''' shows "09:30-11:00 X". All-day events show only a prefix and the subject.
    ''' </summary>
    Private Sub displayAppointment()
        Dim startDate As Date = AppointmentData.startTime.Value
        Dim endDate As Date = AppointmentData.endTime.Value
        If AppointmentData.isAllDayEvent Then
            apptInfo = "GANZTÄGIG: " & AppointmentData.subject
        Else
            If startDate.Minute.Equals(0) And endDate.Minute.Equals(0) Then
                apptInfo = startDate.ToString("HH") & "-" & endDate.ToString("HH") & " " & AppointmentData.subject

            Else
                apptInfo = startDate.ToString("HH:mm") & "-" & endDate.ToString("HH:mm") & " " & AppointmentData.subject
            End If
        End If

        DisplayText.Text = apptInfo
        If AppointmentData.isDone() = True Then
            DisplayText.FontWeight = System.Windows.FontWeights.Normal
        Else
            DisplayText.FontWeight = System.Windows.FontWeights.Bold
        End If


        ' The dates are compared as dd.MM.yyyy text, so the tooltip repeats the date only when the
        ' end falls on another day.
        If startDate.ToString("dd.MM.yyyy") = endDate.ToString("dd.MM.yyyy") Then
            ToolTip = startDate.ToString("dd.MM.yyyy HH:mm") & "-" & endDate.ToString("HH:mm")
        Else

            ToolTip = startDate.ToString("dd.MM.yyyy HH:mm") & "-" & endDate.ToString("dd.MM.yyyy HH:mm")
        End If
        Dim shortDetails As String
        ' Details of 110 characters or more are cut to their first 100 plus "..", so 120
        ' characters become 102. Lengths from 100 to 109 stay whole.
        If AppointmentData.details.Length >= 110 Then
            shortDetails = AppointmentData.details.Substring(0, 100) & ".."
        Else
            shortDetails = AppointmentData.details
        End If
        ToolTip &= " " & Me.AppointmentData.subject & Environment.NewLine & shortDetails

        DisplayText.TextTrimming = System.Windows.TextTrimming.CharacterEllipsis
        ' The ID kept in Tag is what double-click and the change menu entry send as referenceID.
        Me.Tag = AppointmentData.appointmentID
        BorderElement.Background = GlobalBrushes.Dranolor.LightestGray
        VerticalAlignment = VerticalAlignment.Stretch
        ' Without a color, the border keeps whatever brush it had before.
        If Not IsNothing(AppointmentData.appointmentColor) Then
            BorderElement.BorderBrush = AppointmentData.appointmentColor
        End If

        adaptContextMenuTexts()
    End Sub
    ''' <summary>
    ''' Only items whose type is exactly MenuItem are looked at. The done entry's header is
    ''' rewritten on each redraw to offer the opposite of the current state.
    ''' </summary>
    Private Sub adaptContextMenuTexts()
        For Each itm As Object In GridAppointment.ContextMenu.Items
            If itm.GetType Is GetType(MenuItem) Then
                Dim contextItem As MenuItem = CType(itm, MenuItem)
                If contextItem.Name = "ContextMenuApptDone" Then
                    If AppointmentData.isDone = True Then
                        contextItem.Header = "Termin auf nicht erledigt setzen"
                    Else
                        contextItem.Header = "Termin erledigt"
                    End If

                End If
            End If

        Next
    End Sub

    Private Sub GridAppointment_DragEnter(sender As System.Object, e As System.Windows.DragEventArgs) Handles GridAppointment.DragEnter
        e.Effects = DragDropEffects.All
    End Sub
    Private Sub UCAppointmentControl_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDoubleClick
        ' Date.MinValue is passed because opening needs only the ID; Handled stops the
        ' double-click from reaching enclosing elements.
        RaiseEvent eventRequestForCalendar(Calendar.RequestType.OpenAppointment, Date.MinValue, Me.Tag)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Deletion happens only after the user confirms with OK, and Save follows Delete to persist
    ''' it.
    ''' </summary>
    Private Sub ContextMenuApptDelete(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If MessageBox.Show("Soll der Termin " & Me.AppointmentData.subject & " gelöscht werden?", "Termin löschen", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
            Me.AppointmentData.Delete()
            Me.AppointmentData.Save()
        End If

    End Sub

    Private Sub ContextMenuApptChangeClick(sender As System.Object, e As System.Windows.RoutedEventArgs)

        RaiseEvent eventRequestForCalendar(Calendar.RequestType.OpenAppointment, AppointmentData.startTime, Me.Tag)

    End Sub
    ''' <summary>
    ''' BeginEdit comes before the flip, and Save persists the new state.
    ''' </summary>
    Private Sub ContextMenuApptDoneClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.AppointmentData.BeginEdit()
        If AppointmentData.isDone = True Then
            AppointmentData.isDone = False
        Else
            AppointmentData.isDone = True
        End If

        Me.AppointmentData.Save()
    End Sub
    ''' <summary>
    ''' The view switches and the new-appointment entry all use the appointment's start time as the
    ''' reference date.
    ''' </summary>
    Private Sub ContextMenuDayViewClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(Calendar.RequestType.SwitchToDayView, AppointmentData.startTime, Nothing)
    End Sub
    Private Sub ContextMenuWeekViewClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(Calendar.RequestType.SwitchToWeekView, AppointmentData.startTime, Nothing)
    End Sub
    Private Sub ContextMenuMonthViewClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent eventRequestForCalendar(Calendar.RequestType.SwitchToMonthView, AppointmentData.startTime, Nothing)
    End Sub
    Private Sub ContextMenuNewApptClick(sender As System.Object, e As System.Windows.RoutedEventArgs)

        RaiseEvent eventRequestForCalendar(Calendar.RequestType.CreateAppointment, AppointmentData.startTime, Nothing)

    End Sub


End Class
