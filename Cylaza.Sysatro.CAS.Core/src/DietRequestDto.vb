''' <summary>
''' Holds a request record as plain get/set properties: identifying codes, remarks, a status, and
''' three groups of user code plus date for the request, scheduling and stopping steps. The class
''' enforces no workflow. Any date may be set in any order, and a stop can be recorded without a
''' schedule. Most String fields start as "", and every DateTime field starts as DateTime.MinValue
''' until assigned.
''' </summary>
Public Class DietRequestDto
    Inherits DTO

    Private _DRC_SLNO As String = ""
    Public Property DRC_SLNO() As String
        Get
            Return _DRC_SLNO
        End Get
        Set(ByVal value As String)
            _DRC_SLNO = value
        End Set
    End Property
    Private _Pt_NO As String = ""
    Public Property Pt_NO() As String
        Get
            Return _Pt_NO
        End Get
        Set(ByVal value As String)
            _Pt_NO = value
        End Set
    End Property
    Private _IP_NO As String = ""
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property
    Private _DO_CODE As String = ""
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' There is no check that DRD_STARTDATE falls on or after DRD_REQDATE. For example, setting a
    ''' request date of the 10th and a start date of the 5th is stored without complaint.
    ''' </summary>
    Private _DRD_REQDATE As DateTime
    Public Property DRD_REQDATE() As DateTime
        Get
            Return _DRD_REQDATE
        End Get
        Set(ByVal value As DateTime)
            _DRD_REQDATE = value
        End Set
    End Property

    Private _DRD_STARTDATE As DateTime
    Public Property DRD_STARTDATE() As DateTime
        Get
            Return _DRD_STARTDATE
        End Get
        Set(ByVal value As DateTime)
            _DRD_STARTDATE = value
        End Set
    End Property

    Private _DRC_REQREMARK As String = ""
    Public Property DRC_REQREMARK() As String
        Get
            Return _DRC_REQREMARK
        End Get
        Set(ByVal value As String)
            _DRC_REQREMARK = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only String field in the class with no initializer. It reads as Nothing until
    ''' set, so code that calls string methods on it, such as Trim or Length, fails on a fresh
    ''' instance.
    ''' </summary>
    Private _DRC_REQSTATUS As String
    Public Property DRC_REQSTATUS() As String
        Get
            Return _DRC_REQSTATUS
        End Get
        Set(ByVal value As String)
            _DRC_REQSTATUS = value
        End Set
    End Property

    Private _MHCODE As String = ""
    Public Property MHCODE() As String
        Get
            Return _MHCODE
        End Get
        Set(ByVal value As String)
            _MHCODE = value
        End Set
    End Property

    Private _REQ_USCODE As String = ""
    Public Property REQ_USCODE() As String
        Get
            Return _REQ_USCODE
        End Get
        Set(ByVal value As String)
            _REQ_USCODE = value
        End Set
    End Property

    ''' <summary>
    ''' EDDATE is a separate value from DRD_REQDATE. Setting one never updates the other.
    ''' </summary>
    Private _EDDATE As DateTime
    Public Property EDDATE() As DateTime
        Get
            Return _EDDATE
        End Get
        Set(ByVal value As DateTime)
            _EDDATE = value
        End Set
    End Property

    Private _SCHDULE_USCODE As String = ""
    Public Property SCHDULE_USCODE() As String
        Get
            Return _SCHDULE_USCODE
        End Get
        Set(ByVal value As String)
            _SCHDULE_USCODE = value
        End Set
    End Property

    Private _SCHDULED_DATE As DateTime
    Public Property SCHDULED_DATE() As DateTime
        Get
            Return _SCHDULED_DATE
        End Get
        Set(ByVal value As DateTime)
            _SCHDULED_DATE = value
        End Set
    End Property

    ''' <summary>
    ''' STOP_DATE, STOP_REMARK, STOP_USCODE and STOP_EDDATE are filled independently. A stop is
    ''' recognisable only by what callers put in them, and an unset STOP_DATE reads as
    ''' DateTime.MinValue.
    ''' </summary>
    Private _STOP_DATE As DateTime
    Public Property STOP_DATE() As DateTime
        Get
            Return _STOP_DATE
        End Get
        Set(ByVal value As DateTime)
            _STOP_DATE = value
        End Set
    End Property
    Private _STOP_REMARK As String = ""
    Public Property STOP_REMARK() As String
        Get
            Return _STOP_REMARK
        End Get
        Set(ByVal value As String)
            _STOP_REMARK = value
        End Set
    End Property

    Private _STOP_USCODE As String = ""
    Public Property STOP_USCODE() As String
        Get
            Return _STOP_USCODE
        End Get
        Set(ByVal value As String)
            _STOP_USCODE = value
        End Set
    End Property

    Private _STOP_EDDATE As DateTime
    Public Property STOP_EDDATE() As DateTime
        Get
            Return _STOP_EDDATE
        End Get
        Set(ByVal value As DateTime)
            _STOP_EDDATE = value
        End Set
    End Property
End Class
