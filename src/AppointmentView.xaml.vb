' Shows a calendar appointment in a WPF view, either as a new editable entry or as a read-only
' display of an existing one. The constructor picks the mode from whether an appointment is
' passed. It then fills cboUsers with one checkbox per ACL user. Checking or unchecking a box
' updates the shared assignments list (existing appointments only) and rebuilds the summary text
' of user abbreviations. SetAppointment copies the edited fields into the public new* fields for
' the caller to read.
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports RBControl.ACLs
Imports Xceed.Wpf.Toolkit

Public Class AppointmentView
    Private currentDay As Date = Date.Today
    Public newSubject As String
    Public newDetails As String
    Public newStarttime As Date
    Public newEndtime As Date
    Private isNewAppointment As Boolean = False
    ''' <summary>
    ''' Stays Nothing for a new appointment, which is why both check handlers skip it in that mode;
    ''' for an existing one it comes from the appointment's userAssignments.
    ''' </summary>
    Public assignments As List(Of RBControl.ACLs.Assignment)

    Private _appointment As Appointment
    Private _assignedToText As String

    Public Sub New(ByVal apt As Appointment)
        InitializeComponent()
        If IsNothing(apt) Then
            lblErstelltVon.Visibility = Windows.Visibility.Collapsed
            lblAm.Visibility = Windows.Visibility.Collapsed
            lblCreateTime.Visibility = Windows.Visibility.Collapsed
            lblErstelltVonBlue.Visibility = Windows.Visibility.Collapsed
            lblChangedBye.Visibility = Windows.Visibility.Collapsed
            lblChangedByBlue.Visibility = Windows.Visibility.Collapsed
            lblVerknüpfung.Visibility = Windows.Visibility.Collapsed
            lblVerknüpfungblue.Visibility = Windows.Visibility.Collapsed
            ' New appointments default to a 15-minute slot starting now, for example 10:00 to
            ' 10:15.
            dpStarttime.Value = Now
            dpEndtime.Value = Now.AddMinutes(15)
            isNewAppointment = True
            _appointment = New Appointment()
        Else
            lblsubject.Text = apt.subject
            dpStarttime.IsEnabled = False
            dpStarttime.Value = apt.startTime
            dpEndtime.IsEnabled = False
            dpEndtime.Value = apt.endTime
            lblFullText.Text = apt.details
            lblChangedBye.Content = apt.editedBy.FullName
            lblErstelltVon.Content = apt.createdBy.FullName
            lblVerknüpfung.Content = apt.referencedID
            lblCreateTime.Content = apt.createTime
            ' A referencedID of 0 means no link, so the label is blanked instead of showing "0".
            If apt.referencedID = 0 Then
                lblVerknüpfung.Content = ""
            End If
            _appointment = apt
            assignments = _appointment.userAssignments
        End If
        '================================================================================================
        'Multiselect Combobox
        '================================================================================================
        CheckBoxAssignedTo()
    End Sub

    Public Sub SetAppointment()

        ' An empty subject only turns the field red and leaves newSubject as it was, so callers
        ' must check it themselves.
        If String.IsNullOrEmpty(lblsubject.Text) Then
            lblsubject.Background = Brushes.Red
        Else
            newSubject = lblsubject.Text
        End If
        newDetails = lblFullText.Text
        newStarttime = dpStarttime.Value
        newEndtime = dpEndtime.Value
    End Sub

    Private Sub CheckBoxAssignedTo()

        '================================================================================================
        'Gets all Users to the configured ACL an displays them as Checkboxes in the cboUsers Combobox
        '================================================================================================
        For Each user As RBControl.ACLs.User In (RBControl.ACLs.ACLManager.getCompleteACL(CalendarManager.RootNameSpace).Users)
            Dim option1 As New CheckBox()
            ' The user ID is stored in the control name after the first underscore, for example
            ' "CheckBox_42", and the handlers and setAssignmentTexts parse it back from there.
            option1.Name = "CheckBox_" & user.UserID
            ' The handlers are attached before IsChecked is set below, so pre-checking a box
            ' already fires HandleCheck.
            AddHandler option1.Checked, AddressOf HandleCheck
            AddHandler option1.Unchecked, AddressOf HandleUnCheck
            option1.Content = user.FullName
            ' A new appointment pre-checks only the current user. An existing one mirrors its
            ' stored assignments.
            If isNewAppointment Then
                If user.Equals(RBControl.ACLs.ACLManager.getCurrentUser(CalendarManager.RootNameSpace)) Then
                    option1.IsChecked = True
                End If
            Else
                option1.IsChecked = RBControl.ACLs.ACLManager.isUserAssignedTo(assignments, user)
            End If
            cboUsers.Items.Add(option1)
        Next
        ' Builds the summary even when no box was checked, so the combobox text starts as an empty
        ' string.
        setAssignmentTexts()
        cboUsers.MaxDropDownHeight = 100
    End Sub

    Private Sub HandleCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not isNewAppointment Then
            Dim user As RBControl.ACLs.User = RBControl.ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, sender.Name.Substring(sender.Name.IndexOf("_") + 1))
            Dim assignment As RBControl.ACLs.Assignment = assignments.Find(Function(x) x.userObject.Equals(user))
            ' A user with no entry gets a new Assignment. A user whose entry was flagged for
            ' deletion by an earlier uncheck is restored instead of duplicated.
            If IsNothing(assignment) Then
                assignments.Add(New RBControl.ACLs.Assignment(user, -1, ""))
            ElseIf assignment.setToDelete = True Then
                assignment.setToDelete = False
            End If
        End If
        setAssignmentTexts()
    End Sub
    Private Sub HandleUnCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not isNewAppointment Then
            Dim user As RBControl.ACLs.User = RBControl.ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, sender.Name.Substring(sender.Name.IndexOf("_") + 1))
            Dim assignment As RBControl.ACLs.Assignment = assignments.Find(Function(x) x.userObject.Equals(user))
            ' An entry with no AccessRightID, or an ID of 0, is dropped from the list outright.
            ' Entries with any other ID are kept and flagged with setToDelete.
            If IsNothing(assignment.AccessRightID) OrElse assignment.AccessRightID = 0 Then
                assignments.Remove(assignment)
            Else
                assignment.setToDelete = True
            End If
        End If
        setAssignmentTexts()
    End Sub
    Private Sub setAssignmentTexts()
        Dim _text As String = ""
        ' Walks the checkboxes in item order, so the abbreviations follow the ACL user order
        ' rather than the order of clicks.
        For Each check As CheckBox In cboUsers.Items
            If check.IsChecked Then
                Dim user As RBControl.ACLs.User = RBControl.ACLs.ACLManager.getUserObject(CalendarManager.RootNameSpace, CInt(check.Name.Substring(check.Name.IndexOf("_") + 1)))
                _text &= user.AbbreviatedName & "; "
            End If
        Next
        ' Strips the trailing "; ", for example "AB; CD; " becomes "AB; CD" and "A; " becomes "A".
        If _text.Length > 1 Then
            _text = _text.Remove(_text.Length - 2, 2)
        End If
        _assignedToText = _text
        cboUsers.Text = _text
    End Sub

    Private Sub cboTask_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs)
        ' Reapplies the stored summary so the combobox shows the selected abbreviations after the
        ' drop-down closes.
        cboUsers.Text = _assignedToText
    End Sub
End Class
