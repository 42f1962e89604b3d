' Stand-in for the RBControl framework of the host application: the colours of its styles.
Imports System.Windows.Media

Namespace GlobalBrushes
    Friend Module BrushMaker
        Friend Function make(hex As String) As Brush
            Dim brush As Brush = DirectCast(New BrushConverter().ConvertFromString(hex), Brush)
            brush.Freeze()
            Return brush
        End Function
    End Module

    Public Class Dranolor
        Public Shared ReadOnly White As Brush = make("#FFFFFF")
        Public Shared ReadOnly OffWhite As Brush = make("#FAF8F2")
        Public Shared ReadOnly LightestGray As Brush = make("#EEEEEE")
        Public Shared ReadOnly LightGray As Brush = make("#D3D3D3")
        Public Shared ReadOnly Gray As Brush = make("#B4B4B4")
        Public Shared ReadOnly DarkGray As Brush = make("#808080")
        Public Shared ReadOnly DarkestGray As Brush = make("#404040")
        Public Shared ReadOnly Black As Brush = make("#000000")
        Public Shared ReadOnly Green As Brush = make("#8CC63F")
        Public Shared ReadOnly DarkGreen As Brush = make("#2E7D32")
        Public Shared ReadOnly LightOrange As Brush = make("#FFE0B2")
        Public Shared ReadOnly DarkOrange As Brush = make("#EF6C00")

        ''' <summary>
        ''' The colours of a record's state.
        ''' </summary>
        Public Class DataState
            Public Shared ReadOnly LightGray As Brush = make("#D3D3D3")
            Public Shared ReadOnly Gray As Brush = make("#9E9E9E")
            Public Shared ReadOnly Red As Brush = make("#D32F2F")
            Public Shared ReadOnly Yellow As Brush = make("#FBC02D")
        End Class
    End Class

    Public Class VELNEVIA
        Public Shared ReadOnly LightGray As Brush = make("#C8C8C8")
        Public Shared ReadOnly DarkGray As Brush = make("#505050")
        Public Shared ReadOnly Green As Brush = make("#4CAF50")
    End Class

    Public Class RBCOM
        Public Shared ReadOnly Green As Brush = make("#009688")
        Public Shared ReadOnly DarkGray As Brush = make("#555555")
    End Class
End Namespace
