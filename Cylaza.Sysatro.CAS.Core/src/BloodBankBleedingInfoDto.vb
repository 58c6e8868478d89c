''' <summary>
''' Holds the values for one record as read-write properties, and each one stores and returns its
''' private field unchanged, with no validation or logic between fields. The class is
''' NotInheritable, so it cannot be subclassed to add behaviour. Callers fill and read it field by
''' field. Nothing here ties the rejection fields together or derives the duration parts from each
''' other.
''' </summary>
Public NotInheritable Class BloodBankBleedingInfoDto

    
    Private _BleedingCode As String
    Private _ScreeningCode As String
    Private _DonorID As String
    Private _BloodBagNo As String
    ''' <summary>
    ''' No initializer, so an unset instance holds DateTime.MinValue, which callers cannot tell
    ''' apart from an explicitly stored minimum date.
    ''' </summary>
    Private _BleededDate As DateTime
    Private _BleededBy As String
    Private _User As String
    Private _Rack As String
    Private _BleedingType As String
    ''' <summary>
    ''' Duration is kept as three separate integers that start at 0, with no carrying between them.
    ''' Setting DurationSec to 90 stores 90 rather than 1 minute 30 seconds, and negative values are
    ''' accepted.
    ''' </summary>
    Private _DurationHR As Integer
    Private _DurationMin As Integer
    Private _DurationSec As Integer
    Private _BagType As String
    Private _SegmentNo As String
    Private _Lotno As String
    Private _CPDA As String
    ''' <summary>
    ''' Rejected starts as False, while RejectReason and RejectUser start as Nothing. Setting
    ''' Rejected does not fill or clear those two fields, so callers must keep them in step.
    ''' </summary>
    Private _Rejected As Boolean = False
    Private _RejectReason As String
    Private _RejectUser As String
    ''' <summary>
    ''' Starts at 0, so an unset volume reads the same as a recorded volume of 0.
    ''' </summary>
    Private _VolumeCollected As Int32

    ''' <summary>
    ''' Every property below is a direct get and set of its field, in the same order as the field
    ''' list.
    ''' </summary>
    Public Property BleedingCode() As String
        Get
            Return _BleedingCode
        End Get
        Set(ByVal value As String)
            _BleedingCode = value
        End Set
    End Property
    Public Property ScreeningCode() As String
        Get
            Return _ScreeningCode
        End Get
        Set(ByVal value As String)
            _ScreeningCode = value
        End Set
    End Property
    Public Property DonorID() As String
        Get
            Return _DonorID
        End Get
        Set(ByVal value As String)
            _DonorID = value
        End Set
    End Property
    Public Property BloodBagNo() As String
        Get
            Return _BloodBagNo
        End Get
        Set(ByVal value As String)
            _BloodBagNo = value
        End Set
    End Property
    Public Property BleededDate() As DateTime
        Get
            Return _BleededDate
        End Get
        Set(ByVal value As DateTime)
            _BleededDate = value
        End Set
    End Property
    Public Property BleededBy() As String
        Get
            Return _BleededBy
        End Get
        Set(ByVal value As String)
            _BleededBy = value
        End Set
    End Property
    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property
    Public Property Rack() As String
        Get
            Return _Rack
        End Get
        Set(ByVal value As String)
            _Rack = value
        End Set
    End Property
    Public Property BleedingType() As String
        Get
            Return _BleedingType
        End Get
        Set(ByVal value As String)
            _BleedingType = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any Integer, including values above 23 or below 0, and does not spread them into the
    ''' minute or second parts.
    ''' </summary>
    Public Property DurationHR() As Integer
        Get
            Return _DurationHR
        End Get
        Set(ByVal value As Integer)
            _DurationHR = value
        End Set
    End Property
    Public Property DurationMin() As Integer
        Get
            Return _DurationMin
        End Get
        Set(ByVal value As Integer)
            _DurationMin = value
        End Set
    End Property
    Public Property DurationSec() As Integer
        Get
            Return _DurationSec
        End Get
        Set(ByVal value As Integer)
            _DurationSec = value
        End Set
    End Property
    Public Property BagType() As String
        Get
            Return _BagType
        End Get
        Set(ByVal value As String)
            _BagType = value
        End Set
    End Property
    Public Property SegmentNo() As String
        Get
            Return _SegmentNo
        End Get
        Set(ByVal value As String)
            _SegmentNo = value
        End Set
    End Property
    Public Property Lotno() As String
        Get
            Return _Lotno
        End Get
        Set(ByVal value As String)
            _Lotno = value
        End Set
    End Property
    Public Property CPDA() As String
        Get
            Return _CPDA
        End Get
        Set(ByVal value As String)
            _CPDA = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this back to False leaves any RejectReason and RejectUser values in place.
    ''' </summary>
    Public Property Rejected() As Boolean
        Get
            Return _Rejected
        End Get
        Set(ByVal value As Boolean)
            _Rejected = value
        End Set
    End Property

    Public Property RejectReason() As String
        Get
            Return _RejectReason
        End Get
        Set(ByVal value As String)
            _RejectReason = value
        End Set
    End Property
    Public Property RejectUser() As String
        Get
            Return _RejectUser
        End Get
        Set(ByVal value As String)
            _RejectUser = value
        End Set
    End Property
    ''' <summary>
    ''' Typed Int32 while the duration parts use Integer; in VB these are the same type, so values
    ''' move between them without conversion.
    ''' </summary>
    Public Property VolumeCollected() As Int32
        Get
            Return _VolumeCollected
        End Get
        Set(ByVal value As Int32)
            _VolumeCollected = value
        End Set
    End Property

End Class
