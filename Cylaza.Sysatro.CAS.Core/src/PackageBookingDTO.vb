''' <summary>
''' Carries one package booking as plain properties over private fields, layered on the DTO base
''' type and sealed with NotInheritable. Setters store values unchanged, so codes and serial numbers
''' travel as strings with no format checks. Isnewpatient starts as "N". The other strings start as
''' Nothing and BookDate as the default Date, 0001-01-01 midnight.
''' </summary>
Public NotInheritable Class PackageBookingDTO
    Inherits DTO

    Private _Slno As String
    Private _PackageCode As String
    ''' <summary>
    ''' A VB Date keeps the time of day as well, and nothing here strips it, so a caller comparing
    ''' booking days must truncate it itself.
    ''' </summary>
    Private _BookDate As Date
    Private _Ptno As String
    Private _PunSlno As String
    ''' <summary>
    ''' Reads "N" on a fresh object until a caller assigns it. The setter accepts any string, so
    ''' nothing limits the flag to "Y" or "N".
    ''' </summary>
    Private _Isnewpatient As String = "N"
    Private _Memberslno As String
    Private _DefOutlet As String
    Private _DefDoctor As String
    Private _PrSlno As String

    Public Property Slno() As String
        Get
            Return _Slno
        End Get
        Set(Value As String)
            _Slno = Value
        End Set
    End Property

    Public Property PackageCode() As String
        Get
            Return _PackageCode
        End Get
        Set(Value As String)
            _PackageCode = Value
        End Set
    End Property

    Public Property BookDate() As Date
        Get
            Return _BookDate
        End Get
        Set(Value As Date)
            _BookDate = Value
        End Set
    End Property

    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(Value As String)
            _Ptno = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared as String here, whereas PortalNewPatientDTO.PunSlno is an Integer, so moving the
    ''' value between the two types needs an explicit conversion.
    ''' </summary>
    Public Property PunSlno() As String
        Get
            Return _PunSlno
        End Get
        Set(Value As String)
            _PunSlno = Value
        End Set
    End Property

    Public Property Isnewpatient() As String
        Get
            Return _Isnewpatient
        End Get
        Set(Value As String)
            _Isnewpatient = Value
        End Set
    End Property

    Public Property Memberslno() As String
        Get
            Return _Memberslno
        End Get
        Set(Value As String)
            _Memberslno = Value
        End Set
    End Property

    Public Property DefOutlet() As String
        Get
            Return _DefOutlet
        End Get
        Set(Value As String)
            _DefOutlet = Value
        End Set
    End Property

    Public Property DefDoctor() As String
        Get
            Return _DefDoctor
        End Get
        Set(Value As String)
            _DefDoctor = Value
        End Set
    End Property

    Public Property PrSlno() As String
        Get
            Return _PrSlno
        End Get
        Set(Value As String)
            _PrSlno = Value
        End Set
    End Property
End Class
