Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports TalreNia.UCBaseAppointmentControl


Public Class UCAppointmentInDashboard
    Inherits UCBaseAppointmentControl


#Region "Properties"
    ''' <summary>
    ''' The format in of the date in string format for the day month display.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides ReadOnly Property DayMonthFormat() As String
        Get
            Return "dd.MM."
        End Get
    End Property

    ''' <summary>
    ''' The Text display element for the appointment subject.
    ''' </summary>
    Public Overrides ReadOnly Property TextDisplaySubject() As TextBlock
        Get
            Return Me.tbDisplaySubject
        End Get
    End Property

    ''' <summary>
    ''' The Text display element for the appointment date time.
    ''' </summary>
    Public Overrides ReadOnly Property TextDisplayTime() As TextBlock
        Get
            Return Me.tbDisplayTime
        End Get
    End Property


    ''' <summary>
    ''' The element for the appointment coloring.
    ''' </summary>
    Public Overrides Property BorderApptColoring() As Border
        Get
            Return Me.BorderElement
        End Get
        Set(value As Border)
            Me.BorderElement = value
        End Set
    End Property


    ''' <summary>
    ''' The Grid element that defines the appointment area.
    ''' </summary>
    Public Overrides ReadOnly Property GridUCWidget() As Grid
        Get
            Return Me.GridWidget
        End Get
    End Property

    ''' <summary>
    ''' The displayed date time string; an all day event of today is shown as "GANZTÄGIG".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedDateTime As String
        Get
            Dim dateStr = MyBase.DisplayedDateTime
            ' Only an all-day event that falls on today shows the label; all-day events on other
            ' days keep the base date string.
            If AppointmentData.isAllDayEvent And AppointmentData.isToday Then
                dateStr = "GANZTÄGIG"
            End If
            Return dateStr
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The create instance constructor that takes the linked appointment as a parameter.
    ''' </summary>
    ''' <param name="appointment">The Linked appointment.</param>
    Public Sub New(ByRef appointment As RBControl.IAppointment, apptSize As AppointmentSize, Optional useReminder As Boolean = False, Optional ByRef colorscheme As UCBaseAppointmentControl.ColoringSchemes = ColoringSchemes.DashboardScheme)
        ' The base constructor runs before InitializeComponent, so the named elements like
        ' tbDisplaySubject do not exist yet while it executes.
        MyBase.New(appointment, apptSize, False, useReminder, colorscheme)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If colorscheme = ColoringSchemes.DashboardScheme Or
                colorscheme = ColoringSchemes.CustomerDashboardScheme Then
            ' hide the reminder cancel button if not part of the reminder element
            Me.btnApptCancelReminder.Visibility = Windows.Visibility.Collapsed
        ElseIf colorscheme = ColoringSchemes.ReminderScheme Then
            Me.btnApptDone.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub btnApptDone_Click(sender As Object, e As RoutedEventArgs)
        Me.toggleAppointmentClosed()
    End Sub


    Private Sub btnApptCancelReminder_Click(sender As Object, e As RoutedEventArgs)
        ' Only a plain appointment has a reminder to remove; any other type, such as a ticket, is
        ' offered to be closed instead and changes only when the user confirms with OK.
        If TypeOf AppointmentData Is RBControl.Appointment Then
            Me.removeAppointmentReminder()
        Else
            Dim result = MessageBox.Show("Ticket auf erledigt setzen?",
                  "Ticket erledigt", MessageBoxButton.OKCancel)
            If result = MessageBoxResult.OK Then Me.toggleAppointmentClosed()
        End If
    End Sub


    Protected Overrides Sub adaptAppearance()
        MyBase.adaptAppearance()
        ' Set after the base call so this weight wins over anything the base applies.
        Me.TextDisplaySubject.FontWeight = FontWeights.Normal
        If TypeOf AppointmentData Is RBControl.Ticket Then
            ' The keys must match the resource keys in the XAML, or FindResource throws. The
            ' ticket menu has no entry for removing a calendar entry.
            Me.GridWidget.ContextMenu = DirectCast(FindResource("contextMenuTicket"), ContextMenu)
        Else
            Me.GridWidget.ContextMenu = DirectCast(FindResource("contextMenuAppointment"), ContextMenu)
        End If
    End Sub

End Class
