Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Public Class ucDayBoxAppointmentBig

    Public myApt As Appointment

    Public Sub New()
        ' Dieser Aufruf ist fÃ¼r den Designer erforderlich.
        InitializeComponent()
        
        ' FÃ¼gen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Passes myApt, which the owner must set beforehand, or listeners receive Nothing.
    ''' </summary>
    Private Sub DisplayText_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DisplayText.MouseLeftButtonDown
        RaiseEvent openAppointment(myApt)
    End Sub

    Public Event openAppointment(ByVal appoint As Appointment)

End Class
