' A WPF tab that shows and edits one Appointment, which it keeps in the inherited baseObject.
' Setting the appointment property stores that object and rebuilds a dropdown of per-user
' checkboxes. The Loaded handler rebuilds the same list and syncs the reminder picker and the
' deleted banner. Checking or unchecking a user box creates, restores, reactivates, removes,
' deletes or deactivates that user's AppointmentRelation, then refreshes the dropdown's summary
' text. Ribbon buttons close or delete the appointment, and the two date pickers adjust each other
' whenever end falls before start.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.Configs
Imports RBControl.Converters
Imports RBControl.FilterManager
Imports RBControl.SqlData
Imports RBControl.UICommand
Imports System.Windows.Threading

Public Class UCTabAppointment
    Inherits L1OverViewTabContent

    ''' <summary>
    ''' Shared by every instance and exposed through HeightInWindow and WidthInWindow; nothing in
    ''' this class changes these sizes.
    ''' </summary>
    Private Shared _HeightInWindow As Integer = 700
    Private Shared _WidthInWindow As Integer = 850

    ''' <summary>
    ''' Set only by the appointment setter: True when the assigned appointment has no ID yet, False
    ''' once it has one.
    ''' </summary>
    Private isNewAppointment As Boolean = False
    ''' <summary>
    ''' Read once per instance when the field initializes and returned by the RootNameSpace
    ''' override, which CheckBoxAssignedTo uses to fetch users and the current user; other methods
    ''' read TalreNiaConfig directly.
    ''' </summary>
    Private _RootNameSpace As String = Configs.TalreNiaConfig.RootNameSpace
    '-------------------------------------------------------------------------------------------------

    Public Overrides ReadOnly Property gridForOverviewEditMode As List(Of Grid)
        Get
            ' A new list holding only MainGrid is built on every read.
            Return New List(Of Grid) From {MainGrid}
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewEdit As Button
        Get
            Return BtnOverviewEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Button
        Get
            Return BtnOverviewCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Button
        Get
            Return BtnOverviewSave
        End Get
    End Property


    Public Shared ReadOnly Property HeightInWindow() As Integer
        Get
            Return _HeightInWindow
        End Get
    End Property

    Public Shared ReadOnly Property WidthInWindow() As Integer
        Get
            Return _WidthInWindow

        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return txtSubject
        End Get
    End Property

    Public Overrides ReadOnly Property overViewType As System.Type
        Get
            Return GetType(Appointment)
        End Get
    End Property


    Public Overrides ReadOnly Property RootNameSpace As String
        Get
            Return _RootNameSpace
        End Get
    End Property


    ''' <summary>
    ''' Empty override, so a reload of the tab changes nothing here.
    ''' </summary>
    Public Overrides Sub TabReloaded()
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Rebuilds the user checkboxes, which the appointment setter may already have done; a second
    ''' build finds the existing relations, so HandleCheck adds none twice.
    ''' </summary>
    Private Sub UCTab_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded

        CheckBoxAssignedTo()
        ' Called directly because the Checked and Unchecked events do not report a state the box
        ' already has when the tab loads.
        Me.chkIsReminderSet_checkedChanged()

        ' OrElse keeps isDeleted from being read when no object is set; the banner shows in that
        ' case too.
        Me.tbDeletedInfo.Visibility = If(IsNothing(Me.baseObject) OrElse Me.baseObject.isDeleted, Visibility.Visible, Visibility.Collapsed)

    End Sub

    Private Sub chkIsReminderSet_checkedChanged() Handles chkIsReminderSet.Checked, chkIsReminderSet.Unchecked
        Me.dtpReminder.IsEnabled = Me.chkIsReminderSet.IsChecked
    End Sub

    ''' <summary>
    ''' True shows the four audit labels and leaves overview edit mode; False hides them and enters
    ''' edit mode.
    ''' </summary>
    Private Sub EnableNewMode(enable As Boolean)
        If enable Then
            Me.lblCreatedBy.Visibility = Visibility.Visible
            Me.lblModifyTime.Visibility = Visibility.Visible
            Me.lblCreateTime.Visibility = Visibility.Visible
            Me.lblModifiedBy.Visibility = Visibility.Visible
            Me.DeactivateOverviewEditMode()
        Else
            Me.lblCreatedBy.Visibility = Visibility.Collapsed
            Me.lblModifyTime.Visibility = Visibility.Collapsed
            Me.lblCreateTime.Visibility = Visibility.Collapsed
            Me.lblModifiedBy.Visibility = Visibility.Collapsed
            Me.ActivateOverviewEditMode()
        End If
    End Sub


    Protected Sub chkIsAllDayEvent_Checked(sender As Object, e As RoutedEventArgs) Handles chkIsAllDayEvent.Checked, chkIsAllDayEvent.Unchecked
        If chkIsAllDayEvent.IsChecked Then
            If appointment.startTime.Year = appointment.endTime.Year Then
                If appointment.startTime.DayOfYear <= appointment.endTime.DayOfYear Then
                    Dim date0 As Date = appointment.startTime
                End If
            End If
        End If

    End Sub

    Public Property appointment As Appointment
        Get
            ' Returns Nothing when baseObject is empty; a baseObject of another type makes the
            ' cast fail.
            Return CType(Me.baseObject, Appointment)
        End Get
        Set(value As Appointment)
            ' A Nothing value is ignored, so baseObject and the checkbox list keep their previous
            ' state.
            If Not IsNothing(value) Then
                Me.baseObject = value
                If value.ID.HasValue Then
                    Me.isNewAppointment = False
                Else
                    Me.isNewAppointment = True
                End If
                ' The list is rebuilt for each new appointment because a box's checked state comes
                ' from that appointment's assignments.
                CheckBoxAssignedTo()
            End If

        End Set
    End Property


    ''' <summary>
    ''' Sets baseObject and handles Appointment-Type
    ''' </summary>
    Public Sub New(apt As Appointment)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Goes through the property, so baseObject is set and the checkboxes are built before
        ' Loaded.
        appointment = apt

    End Sub


    Private Sub UCTab_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Init runs first, and only then is the initialization flag cleared.
        Init()
        initialization = False
    End Sub

    Public Sub SetFilters(pendingFilters As List(Of FilterManager.Filter), getAllResults As Boolean)
        ' Only the first filter is used; its Value is converted to an Integer ID and that
        ' Appointment is loaded. A Nothing or empty list leaves the current appointment in place.
        If Not IsNothing(pendingFilters) AndAlso pendingFilters.Count > 0 Then
            appointment = CType(ObjectCreationManager.getObjectByID(CInt(pendingFilters.Item(0).Value), GetType(Appointment), Configs.TalreNiaConfig.RootNameSpace), Appointment)
        End If

    End Sub

    Protected Overrides Sub adaptRibbonMenu()
        ' The base call runs on whatever thread called this method, before the thread check below.
        MyBase.adaptRibbonMenu()
        Try
            ' Off the UI thread the method re-queues itself on the Dispatcher and returns, so the
            ' button loop runs only on the UI thread. Any exception from the check is swallowed
            ' and execution falls through.
            If Not Me.Dispatcher.CheckAccess Then
                'Timer, other Threads, etc
                Me.Dispatcher.Invoke(AddressOf adaptRibbonMenu, DispatcherPriority.Loaded)
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        ' The check button is enabled only while the appointment is not done, and only when the
        ' tab is visible and holds an Appointment. Names are compared in upper case, so case
        ' differences do not matter.
        If Me.IsVisible AndAlso Not IsNothing(Me.baseObject) AndAlso TypeOf Me.baseObject Is Appointment Then
            For Each ribbonButton As RibbonButtonDranoLor In Me.RibbonButtons(GetType(Appointment).Name)
                If ribbonButton.Name.ToUpper = "rbbtnAppointmentCheckAppointment".ToUpper Then
                    ribbonButton.IsEnabled = Not CType(Me.baseObject, Appointment).isDone
                End If
            Next
        End If
    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
        Try
            MyBase.HandleRibbonButtonEvent(sender, e)
            ' The base class gets the event first; if it marks it handled, this tab does nothing.
            If e.Handled Then Return

            If Not IsNothing(sender) AndAlso Not String.IsNullOrEmpty(sender.Name) Then
                Select Case sender.Name.ToString.ToUpper
                    Case "rbbtnAppointmentCheckAppointment".ToUpper
                        IAppointmentHelper.setAppointmentClosed(Me.appointment)
                        ' The ribbon is re-evaluated so the check button turns disabled once
                        ' isDone is set.
                        Me.adaptRibbonMenu()
                    Case "rbbtnAppointmentDeleteAppointment".ToUpper
                        ' The tab is closed only when the helper reports that the deletion
                        ' succeeded.
                        If IAppointmentHelper.setAppointmentDeleted(Me.appointment) Then
                            Me.GlobalWindow.CloseMyTab(Me)
                        End If
                End Select
            End If

            ' Reached for any named or unnamed sender the base left unhandled, including names
            ' matched by no case.
            e.Handled = True
        Catch ex As Exception
            LogManager.logError(ex, "Failed to process Ribbonbutton event.", True)
        End Try

    End Sub

    ''' <summary>
    ''' Extracting UsersID from Name of the named checkbox calling
    ''' </summary>
    Private Function getUsersIDFromCheckboxName(sender) As Integer?
        Try
            ' Takes the text after the first underscore, so "CheckBox_42" gives 42. Without an
            ' underscore, IndexOf returns -1 and the whole name is parsed. Non-numeric text
            ' throws, is logged and yields Nothing, which callers skip.
            Return CInt(sender.Name.Substring(sender.Name.IndexOf("_") + 1))
        Catch ex As Exception
            LogManager.logError(ex, "Failed to find UsersID from Checkbox with name " & sender.name, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets all Checkboxes in listed for user assignment
    ''' </summary>
    Private Sub CheckBoxAssignedTo()
        Try
            ' Clears and recreates all boxes. Each name "CheckBox_" plus the user ID is the only
            ' link back to the user.
            cboUsers.Items.Clear()
            For Each user As Users In ACLManager.userList(Me.RootNameSpace, True)
                Dim cb As New CheckBox With {
                        .Height = 24,
                        .Margin = New Thickness(0, 0, 0, 0),
                        .Name = "CheckBox_" & user.usersID
                    }
                ' Handlers are attached before IsChecked is set below, so a box set to True raises
                ' HandleCheck at once. That creates or reactivates the matching relation, for
                ' example adding the current user to a new appointment.
                AddHandler cb.Checked, AddressOf HandleCheck
                AddHandler cb.Unchecked, AddressOf HandleUnCheck
                cb.Content = user.fullName

                ' Checks the Checkbox if 
                ' 1) appointment is new and no user previously assigned and the given user is the current user
                ' 2) given user is assigned to the appointment
                If Not Me.appointment.ID.HasValue AndAlso Me.appointment.assignedUsers.Count = 0 Then
                    If user.Equals(ACLManager.getCurrentUser(Me.RootNameSpace, False)) Then cb.IsChecked = True
                Else
                    ' This branch covers saved appointments and new ones that already have
                    ' assignments.
                    cb.IsChecked = ACLManager.isUserAssignedTo(Me.appointment.appointmentRelationList(False).Cast(Of Assignment).ToList, user)
                End If
                cboUsers.Items.Add(cb)
            Next
            SetAssignmentTexts()
            ' Keeps the dropdown list short.
            cboUsers.MaxDropDownHeight = 100
        Catch ex As Exception
            LogManager.logError(ex, "Error setting appointment-assignments to comboBox.", True)
        End Try
    End Sub

    Private Sub HandleCheck(sender As Object, e As RoutedEventArgs)

        ' A name that yields no ID makes the whole handler do nothing, not even a text refresh.
        Dim usersID As Integer? = getUsersIDFromCheckboxName(sender)

        If usersID.HasValue Then
            Dim user As Users = ACLManager.getUserObject(RBControl.Configs.TalreNiaConfig.RootNameSpace, usersID)

            'Verknüpfung erstellen, falls noch nicht vorhanden
            Dim assignment As AppointmentRelation = Me.appointment.appointmentRelationList(False).Find(Function(x) x.users.Equals(user))
            ' There are three cases. With no relation, a new one is created in its own nested
            ' edit, with no referenced row. A deleted relation is restored. An existing one is put
            ' into nested edit under the appointment if needed and set active.
            If IsNothing(assignment) Then
                Dim newAssignment As New AppointmentRelation
                newAssignment.BeginNestedEdit(newAssignment)
                newAssignment.RootNameSpace = RBControl.Configs.TalreNiaConfig.RootNameSpace
                newAssignment.users = user
                newAssignment.referencedID = Nothing
                newAssignment.referencedTable = ""
                Me.appointment.addAppointmentRelation(newAssignment)
            ElseIf assignment.isDeleted Then
                assignment.Undelete()
            Else
                If Not assignment.editMode Then
                    assignment.BeginNestedEdit(Me.appointment)
                End If
                assignment.isInactive = False
            End If
            SetAssignmentTexts()
        End If

    End Sub

    Private Sub HandleUnCheck(sender As Object, e As RoutedEventArgs)
        ' Mirrors HandleCheck: the same name parsing and the same lookup of the user's relation.
        Dim usersID As Integer? = getUsersIDFromCheckboxName(sender)

        If usersID.HasValue Then
            Dim user As Users = ACLManager.getUserObject(RBControl.Configs.TalreNiaConfig.RootNameSpace, usersID)

            'Verknüpfung löschen falls vorhanden
            Dim assignment As AppointmentRelation = Me.appointment.appointmentRelationList(False).Find(Function(x) x.users.Equals(user))
            If Not IsNothing(assignment) Then
                ' An unsaved relation has no row to delete, so dropping it from the list is
                ' enough.
                If Not assignment.ID.HasValue Then 'new assignment should be immediately removed
                    Me.appointment.appointmentRelationList(False).Remove(assignment)
                Else
                    ' A saved relation is deleted when canMoveOrDelete allows it; otherwise it
                    ' stays and is marked inactive inside a nested edit under baseObject.
                    If assignment.canMoveOrDelete Then
                        assignment.Delete()
                    Else
                        If Not assignment.editMode Then assignment.BeginNestedEdit(Me.baseObject)
                        assignment.isInactive = True
                    End If
                End If
            End If

            SetAssignmentTexts()
        End If

    End Sub

    Private Sub SetAssignmentTexts()
        Dim assignmentName As String = ""
        ' Walks the boxes in list order, so names appear in the order ACLManager.userList returned
        ' the users. Unchecked boxes and names that yield no ID are skipped.
        For Each cb As CheckBox In cboUsers.Items
            If cb.IsChecked Then
                Dim usersID As Integer? = getUsersIDFromCheckboxName(cb)
                If usersID.HasValue Then
                    Dim user As Users = ACLManager.getUserObject(RBControl.Configs.TalreNiaConfig.RootNameSpace, usersID)
                    assignmentName = assignmentName & user.abbreviatedName & "; "
                End If
            End If
        Next
        ' Removes the trailing "; " separator, so "AB; CD; " becomes "AB; CD" and "A; " becomes "A".
        ' An empty text is left unchanged.
        If assignmentName.Length > 1 Then assignmentName = assignmentName.Remove(assignmentName.Length - 2, 2)
        ' Writes the summary into the combo box text; it is rebuilt from the boxes on every check
        ' and uncheck.
        cboUsers.Text = assignmentName

    End Sub

    Private Sub cboxApptTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxApptTypes.SelectionChanged
        ' When nothing is selected the border keeps its current colour.
        If Not cboxApptTypes.SelectedItem Is Nothing Then
            Dim objType As ObjectType = CType(cboxApptTypes.SelectedItem, ObjectType)
            ' The type's brush is used only if the appointment's typeList contains the type and
            ' the brush exists; otherwise the border turns white. And evaluates both operands.
            If appointment.typeList.Contains(objType) And Not IsNothing(objType.typeColorBrush) Then
                Me.borderShowTypeColor.Background = objType.typeColorBrush
            Else
                Me.borderShowTypeColor.Background = GlobalBrushes.Dranolor.White
            End If
        End If
    End Sub

    Private Sub dpStart_DateChanged(sender As Object, e As RoutedEventArgs) Handles dpStart.DateChanged
        ' This only runs when both dates are set, the start year is after 1970 and the end lies
        ' before the start. The end is moved forward once, by the largest unit in which start
        ' exceeds end, from the year down. Start 10:30 with end 10:15 on the same day gives an end
        ' of 11:15. Setting dpEnd raises dpEnd_DateChanged, which repeats the check from the other
        ' side.
        If Me.dpStart.SelectedDate.HasValue AndAlso Me.dpStart.SelectedDate.Value.Year > 1970 AndAlso Me.dpEnd.SelectedDate.HasValue AndAlso Me.dpEnd.SelectedDate.Value < Me.dpStart.SelectedDate.Value Then
            If Me.dpStart.SelectedDate.Value.Year > Me.dpEnd.SelectedDate.Value.Year Then
                Me.dpEnd.SelectedDate = Me.dpEnd.SelectedDate.Value.AddYears(1)
            ElseIf Me.dpStart.SelectedDate.Value.Month > Me.dpEnd.SelectedDate.Value.Month Then
                Me.dpEnd.SelectedDate = Me.dpEnd.SelectedDate.Value.AddMonths(1)
            ElseIf Me.dpStart.SelectedDate.Value.Day > Me.dpEnd.SelectedDate.Value.Day Then
                Me.dpEnd.SelectedDate = Me.dpEnd.SelectedDate.Value.AddDays(1)
            ElseIf Me.dpStart.SelectedDate.Value.Hour > Me.dpEnd.SelectedDate.Value.Hour Then
                Me.dpEnd.SelectedDate = Me.dpEnd.SelectedDate.Value.AddHours(1)
            ElseIf Me.dpStart.SelectedDate.Value.Minute > Me.dpEnd.SelectedDate.Value.Minute Then
                Me.dpEnd.SelectedDate = Me.dpEnd.SelectedDate.Value.AddHours(1)
            End If
        End If
    End Sub

    Private Sub dpEnd_DateChanged(sender As Object, e As RoutedEventArgs) Handles dpEnd.DateChanged
        ' The mirror of dpStart_DateChanged, but the year check is on end and start is moved.
        ' Start becomes end minus one unit rather than start shifted. Start 10:30 with end 10:15
        ' on the same day passes the equal hours and sets start to 9:15. The resulting
        ' dpStart_DateChanged then finds end after start and stops.
        If Me.dpEnd.SelectedDate.HasValue AndAlso Me.dpEnd.SelectedDate.Value.Year > 1970 AndAlso Me.dpStart.SelectedDate.HasValue AndAlso Me.dpEnd.SelectedDate.Value < Me.dpStart.SelectedDate.Value Then
            If Me.dpStart.SelectedDate.Value.Year > Me.dpEnd.SelectedDate.Value.Year Then
                Me.dpStart.SelectedDate = Me.dpEnd.SelectedDate.Value.AddYears(-1)
            ElseIf Me.dpStart.SelectedDate.Value.Month > Me.dpEnd.SelectedDate.Value.Month Then
                Me.dpStart.SelectedDate = Me.dpEnd.SelectedDate.Value.AddMonths(-1)
            ElseIf Me.dpStart.SelectedDate.Value.Day > Me.dpEnd.SelectedDate.Value.Day Then
                Me.dpStart.SelectedDate = Me.dpEnd.SelectedDate.Value.AddDays(-1)
            ElseIf Me.dpStart.SelectedDate.Value.Hour > Me.dpEnd.SelectedDate.Value.Hour Then
                Me.dpStart.SelectedDate = Me.dpEnd.SelectedDate.Value.AddHours(-1)
            ElseIf Me.dpStart.SelectedDate.Value.Minute > Me.dpEnd.SelectedDate.Value.Minute Then
                Me.dpStart.SelectedDate = Me.dpEnd.SelectedDate.Value.AddHours(-1)
            End If
        End If
    End Sub
End Class
