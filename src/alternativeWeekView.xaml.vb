Imports System.Windows.Controls

''' <summary>
''' Interaction logic for alternativeWeekView.xaml
''' </summary>
Public Class alternativeWeekView : Inherits UserControl

End Class
