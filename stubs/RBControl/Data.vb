' Stand-in for the RBControl framework of the host application: its data classes, kept in memory.
' They touch no WPF type when constructed, so tests can create them.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports RBControl.ACLs

Public Interface IAppointment
    Property startTime As Date
    Property endTime As Date
    ReadOnly Property isAllDayEvent As Boolean
    ReadOnly Property isToday As Boolean
    ReadOnly Property isDone As Boolean
    ReadOnly Property isInPast As Boolean
    ReadOnly Property isNow As Boolean
    ReadOnly Property isInFuture As Boolean
    ReadOnly Property subject As String
    ReadOnly Property assignedUsers As List(Of Users)
    ReadOnly Property appointmentColor As Brush
    ReadOnly Property appointmentID As Integer?
    ReadOnly Property translatedTableName As String
End Interface

''' <summary>
''' A record of the host's database. Save stores it in the database of its RootNameSpace and
''' announces it through ObjectCreationManager.ObjectAddedOrChanged. Two records are equal when
''' they are of one type and have the same ID in the same namespace.
''' </summary>
Public MustInherit Class BaseClassData
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _ID As Integer?
    Private _RootNameSpace As String
    Private _isDeleted As Boolean
    Private _isInactive As Boolean
    Private _editMode As Boolean
    Private _backup As BaseClassData

    Protected Sub SetValue(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional name As String = "")
        field = value
        OnPropertyChanged(name)
    End Sub

    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Property ID As Integer?
        Get
            Return _ID
        End Get
        Set(value As Integer?)
            SetValue(_ID, value)
        End Set
    End Property

    Public Property RootNameSpace As String
        Get
            Return _RootNameSpace
        End Get
        Set(value As String)
            SetValue(_RootNameSpace, value)
        End Set
    End Property

    Public Property isDeleted As Boolean
        Get
            Return _isDeleted
        End Get
        Set(value As Boolean)
            SetValue(_isDeleted, value)
        End Set
    End Property

    Public Property isInactive As Boolean
        Get
            Return _isInactive
        End Get
        Set(value As Boolean)
            SetValue(_isInactive, value)
        End Set
    End Property

    Public ReadOnly Property editMode As Boolean
        Get
            Return _editMode
        End Get
    End Property

    ''' <summary>
    ''' A locked record can't be edited, moved or deleted.
    ''' </summary>
    Public Overridable ReadOnly Property editIsLocked As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property canMoveOrDelete As Boolean
        Get
            Return Not editIsLocked
        End Get
    End Property

    Public Overridable ReadOnly Property translatedTableName As String
        Get
            Return Me.GetType().Name
        End Get
    End Property

    Public ReadOnly Property translatedDocumentName As String
        Get
            Return translatedTableName & " #" & ID
        End Get
    End Property

    ''' <summary>
    ''' Starts editing under parent (the record itself, or the one it belongs to): keeps the
    ''' current values for CancelEdit. Returns False for a locked record.
    ''' </summary>
    Public Function BeginNestedEdit(parent As BaseClassData, Optional keepValues As Boolean = False, Optional ignoreLock As Boolean = False, Optional silent As Boolean = False) As Boolean
        If editIsLocked AndAlso Not ignoreLock Then Return False
        If Not _editMode OrElse Not keepValues Then _backup = DirectCast(MemberwiseClone(), BaseClassData)
        _editMode = True
        Return True
    End Function

    ''' <summary>
    ''' Puts back the values kept by BeginNestedEdit.
    ''' </summary>
    Public Sub CancelEdit()
        If _editMode AndAlso _backup IsNot Nothing Then
            Dim t As Type = Me.GetType()
            While t IsNot GetType(Object)
                For Each f In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly)
                    If Not GetType([Delegate]).IsAssignableFrom(f.FieldType) Then f.SetValue(Me, f.GetValue(_backup))
                Next
                t = t.BaseType
            End While
            OnPropertyChanged("")
        End If
        _editMode = False
    End Sub

    ''' <summary>
    ''' Stores the record and returns its ID, or -1 when there is no database for its namespace.
    ''' </summary>
    Public Overridable Function Save() As Integer
        If Not ObjectCreationManager.store(Me) Then Return -1
        _editMode = False
        ObjectCreationManager.announce(Me)
        Return ID.Value
    End Function

    Public Function Delete() As Boolean
        isDeleted = True
        Return Save() >= 0
    End Function

    Public Function Undelete() As Boolean
        isDeleted = False
        Return Save() >= 0
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, BaseClassData)
        If other Is Nothing OrElse Not ID.HasValue Then Return ReferenceEquals(Me, obj)
        Return other.GetType() Is Me.GetType() AndAlso ID.Equals(other.ID) AndAlso RootNameSpace = other.RootNameSpace
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(ID.HasValue, ID.Value, RuntimeHelpers.GetHashCode(Me))
    End Function
End Class

''' <summary>
''' A calendar entry: an appointment or a ticket.
''' </summary>
Public MustInherit Class CalendarEntry
    Inherits BaseClassData
    Implements IAppointment

    Private _startTime As Date
    Private _endTime As Date
    Private _isDone As Boolean
    Private _subject As String = ""
    Private _isAllDayEvent As Boolean

    Public Property startTime As Date Implements IAppointment.startTime
        Get
            Return _startTime
        End Get
        Set(value As Date)
            SetValue(_startTime, value)
        End Set
    End Property

    Public Property endTime As Date Implements IAppointment.endTime
        Get
            Return _endTime
        End Get
        Set(value As Date)
            SetValue(_endTime, value)
        End Set
    End Property

    Public Property isDone As Boolean Implements IAppointment.isDone
        Get
            Return _isDone
        End Get
        Set(value As Boolean)
            SetValue(_isDone, value)
        End Set
    End Property

    Public Property subject As String Implements IAppointment.subject
        Get
            Return _subject
        End Get
        Set(value As String)
            SetValue(_subject, value)
        End Set
    End Property

    Public Property isAllDayEvent As Boolean Implements IAppointment.isAllDayEvent
        Get
            Return _isAllDayEvent
        End Get
        Set(value As Boolean)
            SetValue(_isAllDayEvent, value)
        End Set
    End Property

    Public ReadOnly Property isToday As Boolean Implements IAppointment.isToday
        Get
            Return startTime.Date <= Date.Today AndAlso endTime.Date >= Date.Today
        End Get
    End Property

    Public ReadOnly Property isInPast As Boolean Implements IAppointment.isInPast
        Get
            Return endTime < Date.Now
        End Get
    End Property

    Public ReadOnly Property isNow As Boolean Implements IAppointment.isNow
        Get
            Return startTime <= Date.Now AndAlso endTime >= Date.Now
        End Get
    End Property

    Public ReadOnly Property isInFuture As Boolean Implements IAppointment.isInFuture
        Get
            Return startTime > Date.Now
        End Get
    End Property

    Public ReadOnly Property appointmentID As Integer? Implements IAppointment.appointmentID
        Get
            Return ID
        End Get
    End Property

    Public Overridable ReadOnly Property appointmentColor As Brush Implements IAppointment.appointmentColor
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property translatedTableName As String Implements IAppointment.translatedTableName
        Get
            Return MyBase.translatedTableName
        End Get
    End Property

    Public MustOverride ReadOnly Property assignmentList As List(Of Assignment)

    Public ReadOnly Property assignedUsers As List(Of Users) Implements IAppointment.assignedUsers
        Get
            Return assignmentList.Select(Function(a) a.users).Where(Function(u) u IsNot Nothing).ToList()
        End Get
    End Property
End Class

Public Class Appointment
    Inherits CalendarEntry

    Private _isReminderSet As Boolean
    Private _reminderDueBy As Date?
    Private _reminderMinutesBeforeStart As Integer
    Private _appointmentType As ObjectType
    Private ReadOnly _relations As New List(Of AppointmentRelation)

    Public Overrides ReadOnly Property translatedTableName As String
        Get
            Return "Termin"
        End Get
    End Property

    Public Property isReminderSet As Boolean
        Get
            Return _isReminderSet
        End Get
        Set(value As Boolean)
            SetValue(_isReminderSet, value)
        End Set
    End Property

    Public Property reminderDueBy As Date?
        Get
            Return _reminderDueBy
        End Get
        Set(value As Date?)
            SetValue(_reminderDueBy, value)
        End Set
    End Property

    Public Property reminderMinutesBeforeStart As Integer
        Get
            Return _reminderMinutesBeforeStart
        End Get
        Set(value As Integer)
            SetValue(_reminderMinutesBeforeStart, value)
        End Set
    End Property

    Public Property appointmentType As ObjectType
        Get
            Return _appointmentType
        End Get
        Set(value As ObjectType)
            SetValue(_appointmentType, value)
        End Set
    End Property

    Public Overrides ReadOnly Property appointmentColor As Brush
        Get
            Return appointmentType?.typeColorBrush
        End Get
    End Property

    ''' <summary>
    ''' The types an appointment can have: the ObjectTypes stored in its namespace.
    ''' </summary>
    Public ReadOnly Property typeList As List(Of ObjectType)
        Get
            Return ObjectCreationManager.getListByFilter("", GetType(ObjectType), RootNameSpace).Cast(Of ObjectType).ToList()
        End Get
    End Property

    ''' <summary>
    ''' The appointment's own list of relations, deleted and inactive ones included. A reload
    ''' drops the ones that were never saved, as a fresh read from the database would.
    ''' </summary>
    Public ReadOnly Property appointmentRelationList(reload As Boolean) As List(Of AppointmentRelation)
        Get
            If reload Then _relations.RemoveAll(Function(r) Not r.ID.HasValue)
            Return _relations
        End Get
    End Property

    Public Sub addAppointmentRelation(relation As AppointmentRelation)
        _relations.Add(relation)
        OnPropertyChanged(NameOf(assignedUsers))
    End Sub

    ''' <summary>
    ''' The active relations, those of assigned users.
    ''' </summary>
    Public Overrides ReadOnly Property assignmentList As List(Of Assignment)
        Get
            Return _relations.Where(Function(r) Not r.isDeleted AndAlso Not r.isInactive).Cast(Of Assignment).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Saves the appointment with its relations.
    ''' </summary>
    Public Overrides Function Save() As Integer
        Dim result As Integer = MyBase.Save()
        If result >= 0 Then
            For Each relation In _relations
                If String.IsNullOrEmpty(relation.RootNameSpace) Then relation.RootNameSpace = RootNameSpace
                relation.Save()
            Next
        End If
        Return result
    End Function
End Class

Public Class Ticket
    Inherits CalendarEntry

    Private _customerID As Integer?
    Private _text As String
    Private ReadOnly _assignments As New List(Of Assignment)

    Public Overrides ReadOnly Property translatedTableName As String
        Get
            Return "Ticket"
        End Get
    End Property

    Public Property customerID As Integer?
        Get
            Return _customerID
        End Get
        Set(value As Integer?)
            SetValue(_customerID, value)
        End Set
    End Property

    Public Property text As String
        Get
            Return _text
        End Get
        Set(value As String)
            SetValue(_text, value)
        End Set
    End Property

    Public ReadOnly Property isOpen As Boolean
        Get
            Return Not isDone
        End Get
    End Property

    ''' <summary>
    ''' A closed ticket can't be changed.
    ''' </summary>
    Public Overrides ReadOnly Property editIsLocked As Boolean
        Get
            Return Not isOpen
        End Get
    End Property

    Public Overrides ReadOnly Property assignmentList As List(Of Assignment)
        Get
            Return _assignments
        End Get
    End Property
End Class

''' <summary>
''' A user assigned to a record.
''' </summary>
Public Class Assignment
    Inherits BaseClassData

    Private _users As Users

    Public Property users As Users
        Get
            Return _users
        End Get
        Set(value As Users)
            SetValue(_users, value)
        End Set
    End Property

    Public ReadOnly Property usersID As Integer?
        Get
            Return users?.usersID
        End Get
    End Property
End Class

''' <summary>
''' The assignment of a user to an appointment, which may also point to another record.
''' </summary>
Public Class AppointmentRelation
    Inherits Assignment

    Private _referencedID As Integer?
    Private _referencedTable As String

    Public Property referencedID As Integer?
        Get
            Return _referencedID
        End Get
        Set(value As Integer?)
            SetValue(_referencedID, value)
        End Set
    End Property

    Public Property referencedTable As String
        Get
            Return _referencedTable
        End Get
        Set(value As String)
            SetValue(_referencedTable, value)
        End Set
    End Property
End Class

''' <summary>
''' A type of record, such as a kind of appointment, with its colour.
''' </summary>
Public Class ObjectType
    Inherits BaseClassData

    Private _name As String
    Private _typeColorBrush As Brush

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            SetValue(_name, value)
        End Set
    End Property

    Public Property typeColorBrush As Brush
        Get
            Return _typeColorBrush
        End Get
        Set(value As Brush)
            SetValue(_typeColorBrush, value)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return name
    End Function
End Class
