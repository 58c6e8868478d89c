' Holds one record's fields as plain read/write properties on a DTO subclass, where each getter
' returns its own private backing field and each setter overwrites it with no validation, trimming
' or conversion. The identifiers, the date, the free-text fields, the seven numbered NERVE slots,
' the three numbered POTEN slots and the EMG, EEG and PAT_TYPE values are all independent. No
' property reads or changes another, so callers can set them in any order. String fields start as
' Nothing rather than an empty string until a caller assigns them.
Imports System

Public Class ElectroNeurophysiologyDto
    Inherits DTO

    ''' <summary>
    ''' Like every String backing field in this class, it has no initializer, so reading PHY_CODE
    ''' before assignment returns Nothing, and callers that concatenate or compare it have to allow
    ''' for that.
    ''' </summary>
    Private _PHY_CODE As String

    Public Property PHY_CODE As String
        Get
            Return _PHY_CODE
        End Get
        Set(value As String)
            _PHY_CODE = value
        End Set
    End Property

    Private _PT_NO As String

    Public Property PT_NO As String
        Get
            Return _PT_NO
        End Get
        Set(value As String)
            _PT_NO = value
        End Set
    End Property

    Private _VSC_SLNO As String

    Public Property VSC_SLNO As String
        Get
            Return _VSC_SLNO
        End Get
        Set(value As String)
            _VSC_SLNO = value
        End Set
    End Property

    Private _DO_CODE As String

    Public Property DO_CODE As String
        Get
            Return _DO_CODE
        End Get
        Set(value As String)
            _DO_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so this field cannot hold Nothing; an instance whose PHY_DATE was
    ''' never set reports Date's default value, which looks the same as a deliberate assignment of
    ''' that value.
    ''' </summary>
    Private _PHY_DATE As Date

    Public Property PHY_DATE As Date
        Get
            Return _PHY_DATE
        End Get
        Set(value As Date)
            _PHY_DATE = value
        End Set
    End Property

    Private _PHY_CONSULTANT As String

    Public Property PHY_CONSULTANT As String
        Get
            Return _PHY_CONSULTANT
        End Get
        Set(value As String)
            _PHY_CONSULTANT = value
        End Set
    End Property

    Private _DIAGNOSIS As String

    Public Property DIAGNOSIS As String
        Get
            Return _DIAGNOSIS
        End Get
        Set(value As String)
            _DIAGNOSIS = value
        End Set
    End Property

    Private _MEDICATION As String

    Public Property MEDICATION As String
        Get
            Return _MEDICATION
        End Get
        Set(value As String)
            _MEDICATION = value
        End Set
    End Property

    ''' <summary>
    ''' NERVE1 through NERVE7 are separate fields rather than a collection, so an eighth entry would
    ''' need a new field and property, and code that fills them by index has to map each number to
    ''' its property by hand.
    ''' </summary>
    Private _NERVE1 As String

    Public Property NERVE1 As String
        Get
            Return _NERVE1
        End Get
        Set(value As String)
            _NERVE1 = value
        End Set
    End Property

    Private _NERVE2 As String

    Public Property NERVE2 As String
        Get
            Return _NERVE2
        End Get
        Set(value As String)
            _NERVE2 = value
        End Set
    End Property

    Private _NERVE3 As String

    Public Property NERVE3 As String
        Get
            Return _NERVE3
        End Get
        Set(value As String)
            _NERVE3 = value
        End Set
    End Property

    Private _NERVE4 As String

    Public Property NERVE4 As String
        Get
            Return _NERVE4
        End Get
        Set(value As String)
            _NERVE4 = value
        End Set
    End Property

    Private _NERVE5 As String

    Public Property NERVE5 As String
        Get
            Return _NERVE5
        End Get
        Set(value As String)
            _NERVE5 = value
        End Set
    End Property

    Private _NERVE6 As String

    Public Property NERVE6 As String
        Get
            Return _NERVE6
        End Get
        Set(value As String)
            _NERVE6 = value
        End Set
    End Property

    Private _NERVE7 As String

    Public Property NERVE7 As String
        Get
            Return _NERVE7
        End Get
        Set(value As String)
            _NERVE7 = value
        End Set
    End Property

    Private _EMG As String

    Public Property EMG As String
        Get
            Return _EMG
        End Get
        Set(value As String)
            _EMG = value
        End Set
    End Property

    ''' <summary>
    ''' POTEN1 to POTEN3 follow the same fixed-slot pattern as the NERVE fields, and each value is
    ''' stored untouched, so an empty string and Nothing stay distinct.
    ''' </summary>
    Private _POTEN1 As String

    Public Property POTEN1 As String
        Get
            Return _POTEN1
        End Get
        Set(value As String)
            _POTEN1 = value
        End Set
    End Property

    Private _POTEN2 As String

    Public Property POTEN2 As String
        Get
            Return _POTEN2
        End Get
        Set(value As String)
            _POTEN2 = value
        End Set
    End Property

    Private _POTEN3 As String

    Public Property POTEN3 As String
        Get
            Return _POTEN3
        End Get
        Set(value As String)
            _POTEN3 = value
        End Set
    End Property

    Private _EEG As String

    Public Property EEG As String
        Get
            Return _EEG
        End Get
        Set(value As String)
            _EEG = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the value as given, with no check against any list of permitted values, so
    ''' any string is accepted, including an empty one or Nothing.
    ''' </summary>
    Private _PAT_TYPE As String

    Public Property PAT_TYPE As String
        Get
            Return _PAT_TYPE
        End Get
        Set(value As String)
            _PAT_TYPE = value
        End Set
    End Property

End Class
