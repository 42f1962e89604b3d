' The example host: at start it does what the host application does at login, then shows its
' main window.
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.Configs
Imports RBControl.DBs
Imports System.Windows.Media

Class Application

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        For Each rootNameSpace In {TalreNiaConfig.RootNameSpace, TroubleTicketConfig.RootNameSpace}
            DataBaseManager.openDataBase(rootNameSpace)
            Dim usersID As Integer = 0
            For Each name In {"Anna Berger", "Carl Dorn", "Eva Fink"}
                usersID += 1
                Dim initials As String = String.Concat(name.Split(" "c).Select(Function(part) part(0)))
                Dim user As New Users With {.RootNameSpace = rootNameSpace, .usersID = usersID, .fullName = name,
                                            .abbreviatedName = initials, .clerkInitials = initials}
                user.Save()
            Next
        Next
        For Each typeLabel In {"Termin", "Besprechung"}
            Dim appointmentType As New ObjectType With {.RootNameSpace = TalreNiaConfig.RootNameSpace, .name = typeLabel,
                                                        .typeColorBrush = If(typeLabel = "Termin", Brushes.SteelBlue, Brushes.Goldenrod)}
            appointmentType.Save()
        Next
        ACLManager.currentUsersID = 1
        ACLManager.InitializeACL(TalreNiaConfig.RootNameSpace)
        ACLManager.InitializeACL(TroubleTicketConfig.RootNameSpace)

        Dim window As New MainWindow()
        window.Show()
    End Sub

End Class
