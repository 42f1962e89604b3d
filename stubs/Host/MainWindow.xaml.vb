' The example host: the members of the host's main window that the module calls (late-bound), and
' the dashboard tiles of the current user's appointments of today.
Imports System.Windows.Controls.Ribbon
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.Configs
Imports RBControl.HelperClasses
Imports TalreNia

Class MainWindow

    Public Sub New()
        InitializeComponent()
        fillDashboard()
        AddHandler ObjectCreationManager.ObjectAddedOrChanged, Sub(record) If TypeOf record Is Appointment Then fillDashboard()
    End Sub

    ''' <summary>
    ''' One tile, with its reminder, for each of the logged-in user's appointments of today.
    ''' </summary>
    Private Sub fillDashboard()
        For Each oldTile In Dashboard.Children.OfType(Of UCBaseAppointmentControl)()
            oldTile.reminderRunning = False
        Next
        Dashboard.Children.Clear()
        Dim user As Users = ACLManager.getCurrentUser(TalreNiaConfig.RootNameSpace)
        For Each appointment In CalendarHelper.AppointmentDateRange(user, Date.Today, Date.Today, True, False)
            Dim tile As New UCAppointmentInDashboard(appointment, UCBaseAppointmentControl.AppointmentSize.SizeNormal, True)
            AddHandler tile.reminder, Sub(source) source.blink()
            Dashboard.Children.Add(tile)
        Next
    End Sub

    ''' <summary>
    ''' Hands each ribbon event to the tab shown.
    ''' </summary>
    Private Sub RibbonControl_Event(sender As Object, e As RoutedEventArgs)
        Dim content = TryCast(TryCast(Tabs.SelectedItem, TabItem)?.Content, L1OverViewTabContent)
        If content IsNot Nothing Then content.HandleRibbonButtonEvent(sender, e)
    End Sub

    ''' <summary>
    ''' Shows the ribbon tab of the tab shown (the one with the same Tag) and hides the others.
    ''' </summary>
    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Tabs.SelectionChanged
        If e.OriginalSource IsNot Tabs Then Exit Sub
        Dim tabTag = TryCast(Tabs.SelectedItem, TabItem)?.Tag
        For Each ribbonTab In MainRibbon.Items.OfType(Of RibbonTab)()
            ribbonTab.Visibility = If(Equals(ribbonTab.Tag, tabTag), Visibility.Visible, Visibility.Collapsed)
            If Equals(ribbonTab.Tag, tabTag) Then MainRibbon.SelectedItem = ribbonTab
        Next
    End Sub

    Public Function getMyRibbonTabs(tabTag As String) As List(Of RibbonTab)
        Return MainRibbon.Items.OfType(Of RibbonTab)().Where(Function(tab) tabTag.Equals(tab.Tag)).ToList()
    End Function

    ''' <summary>
    ''' Shows the record in a tab: an appointment in an appointment tab, anything else (a ticket of
    ''' the ticket module) in a plain tab that shows it.
    ''' </summary>
    Public Sub OpenTabPage(record As BaseClassData, Optional tabTag As String = Nothing)
        Dim open = Tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(tab) record.Equals(TryCast(tab.Content, FrameworkElement)?.DataContext))
        If open Is Nothing Then
            Dim content As FrameworkElement
            If TypeOf record Is Appointment Then
                content = New UCTabAppointment(DirectCast(record, Appointment))
            Else
                Dim entry = TryCast(record, IAppointment)
                content = New TextBlock With {.Margin = New Thickness(10), .DataContext = record,
                    .Text = record.translatedDocumentName & Environment.NewLine & entry?.subject & Environment.NewLine & entry?.startTime.ToString("dd.MM.yyyy HH:mm")}
            End If
            open = New TabItem With {.Header = record.translatedDocumentName, .Tag = If(tabTag, record.GetType().Name), .Content = content}
            Tabs.Items.Add(open)
        End If
        Tabs.SelectedItem = open
    End Sub

    Public Sub CloseMyTab(tab As Object)
        Dim item = Tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(t) t.Content Is tab)
        If item IsNot Nothing Then Tabs.Items.Remove(item)
    End Sub

    Public Sub ShowTabPageByTag(tabTag As String)
        Dim item = Tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(t) tabTag.Equals(t.Tag))
        If item IsNot Nothing Then Tabs.SelectedItem = item
    End Sub

End Class
