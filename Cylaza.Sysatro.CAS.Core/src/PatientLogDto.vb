' Holds one log entry: a key, a patient number, an entry date and several strings that describe an
' action. The class is NotInheritable, so no class can derive from it, and it adds these
' properties to what it inherits from DTO. Every property only stores its value. The Strings start
' as Nothing and EntryDate as Date.MinValue.
Option Strict On
Public NotInheritable Class PatientLogDto
    Inherits DTO
    Private _LogTransKey As String
    Public Property LogTransKey() As String
        Get
            Return _LogTransKey
        End Get
        Set(value As String)
            _LogTransKey = value
        End Set
    End Property

    Private _PatientNo As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(value As String)
            _PatientNo = value
        End Set
    End Property

    ''' <summary>
    ''' EntryDate holds date and time together, so a value assigned from Date.Today carries midnight
    ''' as its time.
    ''' </summary>
    Private _EntryDate As Date
    Public Property EntryDate() As Date
        Get
            Return _EntryDate
        End Get
        Set(value As Date)
            _EntryDate = value
        End Set
    End Property

    Private _LogType As String
    Public Property LogType() As String
        Get
            Return _LogType
        End Get
        Set(value As String)
            _LogType = value
        End Set
    End Property

    Private _ActionHead As String
    Public Property ActionHead() As String
        Get
            Return _ActionHead
        End Get
        Set(value As String)
            _ActionHead = value
        End Set
    End Property

    Private _ActionRemarks As String
    Public Property ActionRemarks() As String
        Get
            Return _ActionRemarks
        End Get
        Set(value As String)
            _ActionRemarks = value
        End Set
    End Property

    Private _ActionWith As String
    Public Property ActionWith() As String
        Get
            Return _ActionWith
        End Get
        Set(value As String)
            _ActionWith = value
        End Set
    End Property

    Private _ClinicCode As String
    Public Property ClinicCode() As String
        Get
            Return _ClinicCode
        End Get
        Set(value As String)
            _ClinicCode = value
        End Set
    End Property

    ''' <summary>
    ''' ActionMode is free text, and nothing here limits it to a fixed set of values.
    ''' </summary>
    Private _ActionMode As String
    Public Property ActionMode() As String
        Get
            Return _ActionMode
        End Get
        Set(value As String)
            _ActionMode = value
        End Set
    End Property
End Class
