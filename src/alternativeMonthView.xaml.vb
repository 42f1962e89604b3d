Imports System.Windows.Controls

''' <summary>
''' Interaction logic for alternativeMonthView.xaml
''' </summary>
Public Class alternativeMonthView : Inherits UserControl

End Class
