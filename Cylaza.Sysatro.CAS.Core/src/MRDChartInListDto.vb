''' <summary>
''' Carries six read-write values on top of the DTO base type, five strings and one Date. Each
''' property is a direct pass-through to its field with no logic of its own.
''' </summary>
Public Class MRDChartInListDto
    Inherits DTO

    ''' <summary>
    ''' These string fields have no initializer, so on a new instance PatientNo, Do_Code, ChType and
    ''' Vscslno read as Nothing, not an empty string, while ChartOutDate reads as DateTime.MinValue.
    ''' </summary>
    Private _PatientNo As String
    Private _Do_Code As String
    Private _ChType As String
    Private _Vscslno As String
    Private _ChartOutDate As Date
    ''' <summary>
    ''' Unlike the fields above, this one starts as an empty string, so chkinslno reads as Nothing
    ''' only if a caller sets it to Nothing.
    ''' </summary>
    Private _chkinslno As String = ""

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property
    Public Property Do_Code() As String
        Get
            Return _Do_Code
        End Get
        Set(ByVal value As String)
            _Do_Code = value
        End Set
    End Property
    Public Property ChType() As String
        Get
            Return _ChType
        End Get
        Set(ByVal value As String)
            _ChType = value
        End Set
    End Property
    Public Property Vscslno() As String
        Get
            Return _Vscslno
        End Get
        Set(ByVal value As String)
            _Vscslno = value
        End Set
    End Property
    Public Property ChartOutDate() As Date
        Get
            Return _ChartOutDate
        End Get
        Set(ByVal value As Date)
            _ChartOutDate = value
        End Set
    End Property
    Public Property chkinslno() As String
        Get
            Return _chkinslno
        End Get
        Set(value As String)
            _chkinslno = value
        End Set
    End Property
 
End Class
