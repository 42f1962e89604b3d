Imports System.Windows.Controls

''' <summary>
''' Interaction logic for alternativePieces.xaml
''' </summary>
Public Class alternativePieces : Inherits UserControl

End Class
