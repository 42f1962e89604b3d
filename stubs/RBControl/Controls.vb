' Stand-in for the RBControl framework of the host application: the base classes of the tabs and
' the controls it offers. The host window is reached late-bound (getMyRibbonTabs, OpenTabPage).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports RBControl.ACLs

Public MustInherit Class L0BasicTabContent
    Inherits UserControl

    Public Delegate Sub InWrongThreadDelegate()

    Public MustOverride ReadOnly Property L0RootNameSpace As String

    Protected MustOverride Sub refreshContent()

    ''' <summary>
    ''' The host window the control is shown in, or Nothing.
    ''' </summary>
    Public ReadOnly Property GlobalWindow As Object
        Get
            Return Window.GetWindow(Me)
        End Get
    End Property
End Class

''' <summary>
''' A tab that shows one record, baseObject, as its DataContext. Its edit, save and cancel buttons
''' switch the record between viewing and editing: while viewing, the parts of
''' gridForOverviewEditMode other than those buttons are disabled.
''' </summary>
Public MustInherit Class L1OverViewTabContent
    Inherits L0BasicTabContent

    Private _baseObject As BaseClassData

    Public MustOverride ReadOnly Property gridForOverviewEditMode As List(Of Grid)
    Public MustOverride ReadOnly Property buttonOverviewEdit As Button
    Public MustOverride ReadOnly Property buttonOverviewCancel As Button
    Public MustOverride ReadOnly Property buttonOverviewSave As Button
    Public MustOverride ReadOnly Property overViewEditModeFirstFocus As UIElement
    Public MustOverride ReadOnly Property overViewType As Type
    Public MustOverride ReadOnly Property RootNameSpace As String
    Public MustOverride Sub TabReloaded()

    Public Overrides ReadOnly Property L0RootNameSpace As String
        Get
            Return RootNameSpace
        End Get
    End Property

    ''' <summary>
    ''' True until the subclass has finished setting itself up.
    ''' </summary>
    Protected Property initialization As Boolean = True

    Public Property baseObject As BaseClassData
        Get
            Return _baseObject
        End Get
        Set(value As BaseClassData)
            _baseObject = value
            DataContext = value
            ' A record that was never saved is new and starts in edit mode.
            If value IsNot Nothing AndAlso Not value.ID.HasValue Then ActivateOverviewEditMode() Else DeactivateOverviewEditMode()
        End Set
    End Property

    Public Sub New()
        AddHandler IsVisibleChanged, Sub() If IsVisible Then adaptRibbonMenu()
    End Sub

    ''' <summary>
    ''' Joins the edit, save and cancel buttons.
    ''' </summary>
    Protected Sub Init()
        AddHandler buttonOverviewEdit.Click, Sub() ActivateOverviewEditMode()
        AddHandler buttonOverviewSave.Click, Sub()
                                                 If baseObject IsNot Nothing AndAlso baseObject.Save() >= 0 Then
                                                     DeactivateOverviewEditMode()
                                                     adaptRibbonMenu()
                                                 End If
                                             End Sub
        AddHandler buttonOverviewCancel.Click, Sub()
                                                   If baseObject IsNot Nothing Then baseObject.CancelEdit()
                                                   DeactivateOverviewEditMode()
                                               End Sub
    End Sub

    Public Sub ActivateOverviewEditMode()
        If baseObject Is Nothing Then Exit Sub
        If Not baseObject.editMode AndAlso Not baseObject.BeginNestedEdit(baseObject) Then Exit Sub
        setOverviewEditMode(True)
        overViewEditModeFirstFocus?.Focus()
    End Sub

    Public Sub DeactivateOverviewEditMode()
        If baseObject IsNot Nothing Then setOverviewEditMode(False)
    End Sub

    Private Sub setOverviewEditMode(editing As Boolean)
        Dim buttons = {buttonOverviewEdit, buttonOverviewSave, buttonOverviewCancel}
        For Each grid In gridForOverviewEditMode
            For Each child As UIElement In grid.Children
                If Not buttons.Any(Function(b) b Is child OrElse child.IsAncestorOf(b)) Then child.IsEnabled = editing
            Next
        Next
        buttonOverviewEdit.IsEnabled = Not editing
        buttonOverviewSave.IsEnabled = editing
        buttonOverviewCancel.IsEnabled = editing
    End Sub

    ''' <summary>
    ''' Rereads the record into the tab.
    ''' </summary>
    Protected Overrides Sub refreshContent()
        DataContext = Nothing
        DataContext = baseObject
    End Sub

    ''' <summary>
    ''' The host hands each ribbon event of the shown tab here. The framework's tabs share no
    ''' ribbon control, so the event is left unhandled for the subclass.
    ''' </summary>
    Public Overridable Sub HandleRibbonButtonEvent(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Enables the buttons of the record type's ribbon tab while the tab shows a record.
    ''' </summary>
    Protected Overridable Sub adaptRibbonMenu()
        If Not Dispatcher.CheckAccess() OrElse overViewType Is Nothing Then Exit Sub
        For Each button In RibbonButtons(overViewType.Name)
            button.IsEnabled = baseObject IsNot Nothing
        Next
    End Sub

    Protected Function RibbonButtons(tabName As String) As List(Of RibbonButtonDranoLor)
        Return ribbonControls(Of RibbonButtonDranoLor)(tabName)
    End Function

    Protected Function RibbonRadioButtons(tabName As String) As List(Of RibbonRadioButton)
        Return ribbonControls(Of RibbonRadioButton)(tabName)
    End Function

    Private Function ribbonControls(Of T)(tabName As String) As List(Of T)
        Dim result As New List(Of T)
        Dim window As Object = GlobalWindow
        If window Is Nothing Then Return result
        For Each ribbonTab As DependencyObject In window.getMyRibbonTabs(tabName)
            collect(ribbonTab, result)
        Next
        Return result
    End Function

    Private Shared Sub collect(Of T)(parent As DependencyObject, result As List(Of T))
        For Each child In LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject)()
            If TypeOf child Is T Then result.Add(DirectCast(CObj(child), T))
            collect(child, result)
        Next
    End Sub

    ''' <summary>
    ''' Opens the record that the shown appointment's relations point to.
    ''' </summary>
    Protected Sub OpenReferencedObjectInTabPage(sender As Object, e As RoutedEventArgs)
        Dim relation = TryCast(baseObject, Appointment)?.appointmentRelationList(False).Find(Function(r) r.referencedID.HasValue)
        If relation Is Nothing OrElse GlobalWindow Is Nothing Then Exit Sub
        Dim referenced = DBs.DataBaseManager.allRecords.FirstOrDefault(Function(r) r.GetType().Name = relation.referencedTable AndAlso r.ID = relation.referencedID)
        If referenced IsNot Nothing Then GlobalWindow.OpenTabPage(referenced)
    End Sub

    ''' <summary>
    ''' Creates a new appointment for the users and has the host open it.
    ''' </summary>
    Protected Sub openNewAppointment(startTime As Date, Optional endTime As Date? = Nothing, Optional subject As String = "", Optional referencedObject As BaseClassData = Nothing, Optional assignees As List(Of Users) = Nothing)
        Dim rns As String = Configs.TalreNiaConfig.RootNameSpace
        Dim apt As New Appointment With {.RootNameSpace = rns, .startTime = startTime, .endTime = If(endTime, startTime.AddHours(1)), .subject = subject}
        For Each user In If(assignees, New List(Of Users)).Where(Function(u) u IsNot Nothing)
            apt.addAppointmentRelation(New AppointmentRelation With {.RootNameSpace = rns, .users = user, .referencedID = referencedObject?.ID, .referencedTable = referencedObject?.GetType().Name})
        Next
        GlobalWindow?.OpenTabPage(apt)
    End Sub

    ''' <summary>
    ''' Creates a new ticket, due at dueTo, for the users and has the host open it.
    ''' </summary>
    Protected Sub openNewTicket(dueTo As Date, subject As String, text As String, Optional customerID As Integer? = Nothing, Optional assignees As List(Of Users) = Nothing)
        Dim rns As String = Configs.TroubleTicketConfig.RootNameSpace
        Dim ticket As New Ticket With {.RootNameSpace = rns, .startTime = dueTo, .endTime = dueTo, .subject = subject, .text = text, .customerID = customerID}
        For Each user In If(assignees, New List(Of Users)).Where(Function(u) u IsNot Nothing)
            ticket.assignmentList.Add(New Assignment With {.RootNameSpace = rns, .users = If(ACLs.ACLManager.getUserObject(rns, user.usersID), user)})
        Next
        GlobalWindow?.OpenTabPage(ticket, rns)
    End Sub
End Class

''' <summary>
''' Edits a date with its time of day.
''' </summary>
Public Class DateTimePicker
    Inherits UserControl

    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(SelectedDate), GetType(Date?), GetType(DateTimePicker),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                      Sub(d, e) DirectCast(d, DateTimePicker).onSelectedDateChanged()))

    Public Event DateChanged As RoutedEventHandler

    Private ReadOnly datePart As New DatePicker
    Private ReadOnly timePart As New TextBox With {.Width = 45, .VerticalContentAlignment = VerticalAlignment.Center}
    Private showing As Boolean

    Public Sub New()
        Dim panel As New StackPanel With {.Orientation = Orientation.Horizontal}
        panel.Children.Add(datePart)
        panel.Children.Add(timePart)
        Content = panel
        AddHandler datePart.SelectedDateChanged, Sub() takeInput()
        AddHandler timePart.LostFocus, Sub() takeInput()
    End Sub

    Public Property SelectedDate As Date?
        Get
            Return CType(GetValue(SelectedDateProperty), Date?)
        End Get
        Set(value As Date?)
            SetValue(SelectedDateProperty, value)
        End Set
    End Property

    Private Sub onSelectedDateChanged()
        showing = True
        datePart.SelectedDate = SelectedDate?.Date
        timePart.Text = If(SelectedDate.HasValue, SelectedDate.Value.ToString("HH:mm"), "")
        showing = False
        RaiseEvent DateChanged(Me, New RoutedEventArgs())
    End Sub

    Private Sub takeInput()
        If showing Then Exit Sub
        If Not datePart.SelectedDate.HasValue Then
            SelectedDate = Nothing
            Exit Sub
        End If
        Dim time As TimeSpan
        If Not TimeSpan.TryParse(timePart.Text, time) Then time = If(SelectedDate.HasValue, SelectedDate.Value.TimeOfDay, TimeSpan.Zero)
        SelectedDate = datePart.SelectedDate.Value.Date + time
    End Sub
End Class

Public Enum ButtonTypeDranolor
    buttonNewAppointment
    buttonNewTicket
    buttonInsertComment
End Enum

''' <summary>
''' A ribbon button that says what it does through its type.
''' </summary>
Public Class RibbonButtonDranoLor
    Inherits RibbonButton

    Public Property RibbonButtonType As ButtonTypeDranolor
End Class
