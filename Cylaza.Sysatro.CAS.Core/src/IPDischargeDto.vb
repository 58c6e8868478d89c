''' <summary>
''' Holds one record of eight values behind plain read-write properties, with no logic beyond
''' storing and returning each one. It has no base class and is not sealed, so it can be subclassed.
''' </summary>
Public Class IPDischargeDto
    ''' <summary>
    ''' _Dsslno is a Long that starts at 0. No code here assigns or increments it, so any numbering
    ''' comes from the caller.
    ''' </summary>
    Private _Dsslno As Long
    Private _IPno As String
    ''' <summary>
    ''' None of the three DateTime fields can hold Nothing; an unset one reads DateTime.MinValue. No
    ''' order between AdmDate, DischargeDate and DeathDate is enforced, so a DischargeDate earlier
    ''' than AdmDate is stored without complaint.
    ''' </summary>
    Private _AdmDate As DateTime
    Private _DischargeDate As DateTime
    Private _DeathDate As DateTime
    Private _Tr_slno As String
    Private _Cv_Slno As String
    Private _OtherAdv As String
    Public Property Dsslno() As Long
        Get
            Return _Dsslno
        End Get
        Set(ByVal value As Long)
            _Dsslno = value
        End Set
    End Property
    Public Property IPno() As String
        Get
            Return _IPno
        End Get
        Set(ByVal value As String)
            _IPno = value
        End Set
    End Property
    Public Property AdmDate() As DateTime
        Get
            Return _AdmDate
        End Get
        Set(ByVal value As DateTime)
            _AdmDate = value
        End Set
    End Property
    Public Property DischargeDate() As DateTime
        Get
            Return _DischargeDate
        End Get
        Set(ByVal value As DateTime)
            _DischargeDate = value
        End Set
    End Property
    Public Property DeathDate() As DateTime
        Get
            Return _DeathDate
        End Get
        Set(ByVal value As DateTime)
            _DeathDate = value
        End Set
    End Property
    Public Property Tr_slno() As String
        Get
            Return _Tr_slno
        End Get
        Set(ByVal value As String)
            _Tr_slno = value
        End Set
    End Property
    Public Property Cv_Slno() As String
        Get
            Return _Cv_Slno
        End Get
        Set(ByVal value As String)
            _Cv_Slno = value
        End Set
    End Property
    Public Property OtherAdv() As String
        Get
            Return _OtherAdv
        End Get
        Set(ByVal value As String)
            _OtherAdv = value
        End Set
    End Property
End Class
