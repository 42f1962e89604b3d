' Code-behind for a WPF tab that shows and edits one RBControl.Appointment, which is stored in the
' base class's baseObject and read through the appointment property. Both constructors run
' InitializeComponent and then InitializeMe. InitializeMe starts a blank appointment in edit mode
' when none is set; for an existing one it shows the audit labels and leaves edit mode. SetFilters
' loads an appointment by ID and repeats that step. CheckBoxAssignedTo fills cboUsers with one
' checkbox per ACL user, and their Checked and Unchecked handlers add, undelete, remove or delete
' relations before refreshing the combo text. Ribbon buttons are forwarded to the overview save
' and cancel buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports RBControl

Public Class ucAppointmentView
    Inherits RBControl.TabContentDranoLor

    ''' <summary>
    ''' Decides how CheckBoxAssignedTo ticks boxes: True preselects only the current user, and False
    ''' reads the appointment's relation list.
    ''' </summary>
    Dim isNewAppointment As Boolean = False

    Public Overrides ReadOnly Property gridForOverviewEditMode As Controls.Grid
        Get
            Return MainGrid
        End Get
    End Property

    ''' <summary>
    ''' The overview grid and overview buttons are real controls from the layout, while each detail
    ''' member returns a new, unattached control on every read.
    ''' </summary>
    Public Overrides ReadOnly Property gridForDetailEditMode As Controls.Grid
        Get
            Return New Grid
        End Get
    End Property


    Public Overrides ReadOnly Property buttonDetailNew As Controls.Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailEdit As Controls.Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailCancel As Controls.Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewEdit As Controls.Button
        Get
            Return BtnOverviewEdit
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewCancel As Controls.Button
        Get
            Return BtnOverviewCancel
        End Get
    End Property

    Public Overrides ReadOnly Property buttonOverviewSave As Controls.Button
        Get
            Return BtnOverviewSave
        End Get
    End Property

    Public Overrides ReadOnly Property buttonDetailSave As Controls.Button
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property overViewEditModeFirstFocus As UIElement
        Get
            Return txtSubject
        End Get
    End Property

    Public Overrides ReadOnly Property detailEditModeFirstFocus As UIElement
        Get
            Return New Button
        End Get
    End Property

    Public Overrides ReadOnly Property datagridPositionsEdit As DataGrid
        Get
            Return New DataGrid
        End Get
    End Property


    Public Overrides ReadOnly Property overViewType As Type
        Get
            Return GetType(RBControl.Appointment)
        End Get
    End Property


    Public Overrides Sub TabReloaded()
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        InitializeMe()

    End Sub

    ''' <summary>
    ''' A null appointment takes the new-appointment path: a fresh object is created, put into
    ''' BeginEdit and shown in edit mode with the audit labels hidden. Otherwise the labels are
    ''' shown and edit mode is left. In both cases the checkbox list is rebuilt so its ticks match
    ''' isNewAppointment.
    ''' </summary>
    Private Sub InitializeMe()

        ''If isNewAppointment then Appointment is null
        If IsNothing(appointment) Then
            EnableNewMode(False)
            ' Set before the assignment because the setter calls CheckBoxAssignedTo, which reads
            ' this flag; the setter clears it again if the new object's ID is not -1.
            isNewAppointment = True
            appointment = New RBControl.Appointment
            appointment.BeginEdit()
        Else
            isNewAppointment = False
            Me.EnableNewMode(True)
        End If
        CheckBoxAssignedTo()

    End Sub


    ''' <summary>
    ''' True is the branch InitializeMe uses for an existing appointment: it shows the created and
    ''' modified labels and leaves overview edit mode. False hides them and enters overview edit
    ''' mode.
    ''' </summary>
    Private Sub EnableNewMode(enable As Boolean)
        If enable Then
            lblCreatedBy.Visibility = Windows.Visibility.Visible
            lblModifyTime.Visibility = Windows.Visibility.Visible
            lblCreateTime.Visibility = Windows.Visibility.Visible
            lblModifiedBy.Visibility = Windows.Visibility.Visible
            DeactivateOverviewEditMode()
        Else
            lblCreatedBy.Visibility = Windows.Visibility.Collapsed
            lblModifyTime.Visibility = Windows.Visibility.Collapsed
            lblCreateTime.Visibility = Windows.Visibility.Collapsed
            lblModifiedBy.Visibility = Windows.Visibility.Collapsed
            ActivateOverviewEditMode()
        End If
    End Sub

    ''' <summary>
    ''' Runs on both check and uncheck but only changes the times when the box is ticked, so
    ''' unchecking keeps the midnight range. startTime must have a value at that point, since .Value
    ''' is read.
    ''' </summary>
    Protected Sub chkIsAllDayEvent_Checked(sender As Object, e As RoutedEventArgs) Handles chkIsAllDayEvent.Checked, chkIsAllDayEvent.Unchecked
        If chkIsAllDayEvent.IsChecked Then
            Dim startDate As DateTime = appointment.startTime.Value
            ' Truncates the start to midnight and sets the end to midnight of the next day; 14:30
            ' on one day gives 00:00 that day to 00:00 the day after.
            appointment.startTime = startDate.Date
            appointment.endTime = startDate.Date.AddDays(1)
        End If
    End Sub

    ''' <summary>
    ''' The setter ignores Nothing, so it cannot clear an appointment that is already set. A
    ''' non-null value rebuilds the assignment checkboxes, and an ID other than -1 marks the view as
    ''' editing an existing appointment.
    ''' </summary>
    Public Property appointment As RBControl.Appointment
        Get
            Return CType(baseObject, RBControl.Appointment)
        End Get
        Set(value As RBControl.Appointment)

            If IsNothing(value) = False Then
                baseObject = value

                If value.ID <> -1 Then isNewAppointment = False

                CheckBoxAssignedTo()
            End If

        End Set
    End Property

    Public Sub New(apt As RBControl.Appointment)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' When apt is not Nothing this makes InitializeMe take the existing-appointment branch;
        ' with Nothing the setter does nothing and InitializeMe creates a new appointment.
        appointment = apt

        InitializeMe()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub UCTab_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Runs when WPF raises Initialized; after the base initialization the initialization flag
        ' is cleared.
        MyBase.Init()
        initialization = False
    End Sub

    ''' <summary>
    ''' Only the first filter's Value is used, as the ID of the appointment to load. InitializeMe
    ''' then re-evaluates new or existing mode, while a null or empty list leaves the view
    ''' unchanged.
    ''' </summary>
    Public Sub SetFilters(ByRef pendingFilters As List(Of FilterManager.Filter))
        If IsNothing(pendingFilters) = False Then
            If pendingFilters.Count > 0 Then
                appointment = CType(RNSObjectCreationManager.getObjectByID(pendingFilters.Item(0).Value, GetType(RBControl.Appointment), Configs.TalreNiaConfig.RootNameSpace), RBControl.Appointment)
                InitializeMe()
            End If
        End If
    End Sub

    Public Overrides Sub HandleRibbonButtonEvent(sender As Object, e As System.Windows.RoutedEventArgs)
        If IsNothing(sender) = False AndAlso String.IsNullOrEmpty(sender.Name) = False Then
            ' Names are matched case-insensitively by upper-casing both sides, and the click is
            ' replayed on the matching overview button. The event is marked handled even when the
            ' sender is null or has no name.
            Select Case sender.Name.ToString.ToUpper
                Case "rbbtnSaveAppointment".ToUpper
                    pressButton(BtnOverviewSave)
                Case "rbbtnAbortAppointment".ToUpper
                    pressButton(BtnOverviewCancel)
                Case "rbbtnDeleteAppointment".ToUpper
            End Select
        End If
        e.Handled = True
    End Sub

    Private Sub CheckBoxAssignedTo()

        ' Rebuilds the list from scratch; each checkbox is named CheckBox_ plus the users ID,
        ' which the handlers and SetAssignmentTexts parse back to find the user.
        cboUsers.Items.Clear()
        For Each user As RBControl.ACLs.Users In RBControl.ACLs.ACLManager.getCompleteACL(CalendarManager.RootNameSpace).Users
            Dim cbx As New CheckBox
            cbx.Name = "CheckBox_" & user.usersID
            ' The handlers are attached before IsChecked is set, so ticking a box here raises
            ' Checked and runs HandleCheck during the build. For a new appointment this adds the
            ' current user's relation.
            AddHandler cbx.Checked, AddressOf HandleCheck
            AddHandler cbx.Unchecked, AddressOf HandleUnCheck
            cbx.Content = user.fullName
            If isNewAppointment = True Then
                If user.Equals(RBControl.ACLs.ACLManager.getCurrentUser(CalendarManager.RootNameSpace)) Then
                    cbx.IsChecked = True
                End If
            Else
                cbx.IsChecked = RBControl.ACLs.ACLManager.isUserAssignedTo((From itm As RBControl.ACLs.Assignment In appointment.appointmentRelationList Select itm).ToList(), user)
            End If
            cboUsers.Items.Add(cbx)

        Next

        ' The text is refreshed again here because HandleCheck calls made during the loop saw only
        ' the boxes added so far.
        SetAssignmentTexts()

        cboUsers.MaxDropDownHeight = 100

    End Sub

    Private Sub HandleCheck(sender As Object, e As RoutedEventArgs)
        ' Takes everything after the first underscore as the user ID; "CheckBox_12" has the
        ' underscore at index 8, so the substring starts at 9 and gives "12".
        Dim miUser As RBControl.ACLs.Users = RBControl.ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, sender.Name.Substring(sender.Name.IndexOf("_") + 1))
        ' An existing relation for this user is reused rather than duplicated, and one that was
        ' marked deleted is undeleted.
        Dim relation As RBControl.AppointmentRelation = appointment.appointmentRelationList.Find(Function(x) x.users.Equals(miUser))
        If IsNothing(relation) Then
            Dim newRelation As New RBControl.AppointmentRelation
            newRelation.BeginNestedEdit(False)
            newRelation.RootNameSpace = CalendarManager.RootNameSpace
            newRelation.users = miUser
            newRelation.referencedID = -1
            newRelation.referencedTable = ""
            'Die Zuordnung wird in der Liste sofort hinzugefügt, damit bei einem multiplen Checken der userliste der berite zugeordnete user
            'erkannt wird, beispiels weise wenn die drei letzten angehakt werden, erkennt das Programm ab dem zweiten Hacken, das schon ein User
            'hinzugefügt wird.
            appointment.addAppointmentRelation(newRelation)
        Else
            If relation.isDeleted = True Then relation.Undelete()
        End If

        SetAssignmentTexts()
    End Sub


    Private Sub HandleUnCheck(sender As Object, e As RoutedEventArgs)
        Dim miUser As RBControl.ACLs.Users = RBControl.ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, sender.Name.Substring(sender.Name.IndexOf("_") + 1))
        Dim relation As RBControl.ACLs.Assignment = appointment.appointmentRelationList.Find(Function(x) x.users.Equals(miUser))
        If IsNothing(relation) = False Then

            ' Relations without an access right ID (Nothing or 0) are dropped from the list
            ' outright, while ones with an ID are only marked deleted so a later tick can undelete
            ' them.
            If IsNothing(relation.accessRightID) OrElse relation.accessRightID = 0 Then
                appointment.appointmentRelationList.Remove(relation)
            Else
                relation.Delete()
            End If
        End If
        SetAssignmentTexts()
    End Sub

    Private Sub SetAssignmentTexts()

        ' Builds the text from the tick state of the boxes, not from the relation list, joining
        ' the abbreviated names of ticked users.
        Dim txt As String = ""
        For Each item As CheckBox In cboUsers.Items
            If item.IsChecked Then
                Dim miUser As RBControl.ACLs.Users = RBControl.ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, item.Name.Substring(item.Name.IndexOf("_") + 1))
                txt &= miUser.abbreviatedName & "; "
            End If
        Next

        ' Drops the trailing "; ", e.g. "AB; CD; " becomes "AB; CD" and "A; " becomes "A".
        If txt.Length > 1 Then
            'Den letzten Strichpunkt und das folgende Leerzeichen entfernen
            txt = txt.Remove(txt.Length - 2, 2)
        End If

        cboUsers.Text = txt

    End Sub

    Private Sub cboxApptTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboxApptTypes.SelectionChanged
        If cboxApptTypes.SelectedItem IsNot Nothing Then
            Dim aptType As ObjectType = CType(cboxApptTypes.SelectedItem, ObjectType)
            ' The colour swatch uses the type's brush only when the type is in the appointment's
            ' typeList and has a brush; otherwise it falls back to white.
            If appointment.typeList.Contains(aptType) And IsNothing(aptType.typeColorBrush) = False Then
                borderShowTypeColor.Background = aptType.typeColorBrush
            Else
                borderShowTypeColor.Background = GlobalBrushes.Dranolor.White
            End If
        End If
    End Sub

    Private Sub cboxApptTypes_Loaded(sender As Object, e As RoutedEventArgs) Handles cboxApptTypes.Loaded
        ' Preselecting the first type raises SelectionChanged, which sets the colour swatch once
        ' the combo has loaded.
        If cboxApptTypes.Items.Count > 0 Then
            cboxApptTypes.SelectedItem = cboxApptTypes.Items.Item(0)
        End If
    End Sub


End Class
