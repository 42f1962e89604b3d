Imports System.Windows.Controls
Imports RBControl

''' <summary>
''' Interaction logic for UCWeekOfDays.xaml
''' </summary>
Public Class WeekOfDaysControls
    Inherits UserControl
End Class
