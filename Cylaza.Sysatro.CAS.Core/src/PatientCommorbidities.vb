''' <summary>
''' Carries three String values, CommorbidityCode, PatientNo and CommStat, as plain get/set
''' properties on top of its DTO base. None has an initializer, so all read as Nothing until set,
''' and no setter validates.
''' </summary>
Public Class PatientCommorbidities : Inherits DTO

    Private _CommorbidityCode As String
    Private _PatientNo As String
    Private _CommStat As String

    Public Property CommorbidityCode As String
        Get
            Return _CommorbidityCode
        End Get
        Set(value As String)
            _CommorbidityCode = value
        End Set
    End Property

    Public Property PatientNo As String
        Get
            Return _PatientNo
        End Get
        Set(value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property CommStat As String
        Get
            Return _CommStat
        End Get
        Set(value As String)
            _CommStat = value
        End Set
    End Property
End Class
