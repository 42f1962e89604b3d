' Shows one appointment inside the tab calendar by handing the base appointment control its own
' named XAML elements for subject, time, colouring border and layout grid. The base constructor
' receives the appointment and display options, then InitializeComponent builds the elements. A
' double-click is marked handled and opens the appointment's tab page, so the surrounding day box
' does not treat it as a request for a new appointment.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports TalreNia.UCTabCalendar
Imports RBControl

Partial Public Class UCAppointmentTabCalendar
    Inherits UCBaseAppointmentControl

#Region "Member Calendar"
    Protected Overrides ReadOnly Property DayMonthFormat As String
        Get
            Return ""

        End Get
    End Property
    ''' <summary>
    ''' These element overrides return Nothing until InitializeComponent has run, and that happens
    ''' only after the base constructor returns.
    ''' </summary>
    Public Overrides ReadOnly Property TextDisplaySubject As TextBlock
        Get
            Return tbDisplaySubject
        End Get
    End Property
    Public Overrides ReadOnly Property TextDisplayTime As TextBlock
        Get
            Return tbDisplayTime
        End Get
    End Property

    Public Overrides Property BorderApptColoring As Border
        Get
            Return BorderElement
        End Get
        Set(value As Border)
            BorderElement = value
        End Set
    End Property

    Public Overrides ReadOnly Property GridUCWidget As Grid
        Get
            Return GridAppointment
        End Get
    End Property
    Public Sub New(ByRef appointment As RBControl.IAppointment, ByVal apptSize As AppointmentSize, ByVal displayUserNames As Boolean, Optional usereminder As Boolean = False, Optional ByRef colorscheme As ColoringSchemes = ColoringSchemes.CalendarScheme)
        MyBase.New(appointment, apptSize, displayUserNames, usereminder, colorscheme)
        ' Dieser Aufruf ist für den Designer erforderlich.

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub UCAppointmentTabCalendar_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
        e.Handled = True
        openAppointmentObjectTabPage()
    End Sub
    Protected Overrides Sub adaptAppearance()
        MyBase.adaptAppearance()


    End Sub
#End Region

End Class
