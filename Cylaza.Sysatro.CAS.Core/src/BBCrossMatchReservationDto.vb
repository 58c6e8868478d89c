''' <summary>
''' Holds one record's values as plain read-write properties, and each one stores and returns its
''' private field unchanged, with no validation, conversion or checks between fields. Callers fill
''' it field by field and read it back. Nothing in the class says which fields must be set or in
''' what order. Only IsProcessed and BrdDate have explicit starting values; the other fields start
''' as Nothing.
''' </summary>
Public Class BBCrossMatchReservationDto


    Private _BrcSlNo As String
    Private _PatientNo As String
    Private _BscBagNo As String
    ''' <summary>
    ''' Starts as the Char N, not a String, and keeps that value until a caller assigns another.
    ''' </summary>
    Private _IsProcessed As Char = "N"c
    Private _BrCode  As String
    Private _UserCode As String
    ''' <summary>
    ''' Date.MinValue equals the default of an unassigned Date, so an unset date reads as that value
    ''' and cannot be told apart from one deliberately set to it.
    ''' </summary>
    Private _BrdDate As Date = Date.MinValue
    Private _MHCode As String

    Public Property BrcSlNo() As String
        Get
            Return _BrcSlNo
        End Get
        Set(ByVal value As String)
            _BrcSlNo = value
        End Set
    End Property

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property BscBagNo() As String
        Get
            Return _BscBagNo
        End Get
        Set(ByVal value As String)
            _BscBagNo = value
        End Set
    End Property

    Public Property IsProcessed() As Char
        Get
            Return _IsProcessed
        End Get
        Set(ByVal value As Char)
            _IsProcessed = value
        End Set
    End Property

    Public Property BrCode() As String
        Get
            Return _BrCode
        End Get
        Set(ByVal value As String)
            _BrCode = value
        End Set
    End Property

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property

    Public Property BrdDate() As Date
        Get
            Return _BrdDate
        End Get
        Set(ByVal value As Date)
            _BrdDate = value
        End Set
    End Property

    Public Property MHCode() As String
        Get
            Return _MHCode
        End Get
        Set(ByVal value As String)
            _MHCode = value
        End Set
    End Property
End Class
