''' <summary>
''' Holds one record of patient, admission and diet codes plus a single date as plain read/write
''' properties over private fields, with no validation or logic. Every String field starts as an
''' empty string, so a new instance reads back "" and not Nothing unless a caller assigns Nothing.
''' Setters store values exactly as given: codes are not trimmed, not checked, and not compared with
''' one another.
''' </summary>
Public Class DietMarkDto
    Inherits DTO

    Private _DM_SLNO As String = ""
    Public Property DM_SLNO() As String
        Get
            Return _DM_SLNO
        End Get
        Set(ByVal value As String)
            _DM_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the String fields, this has no initializer, so it reads as DateTime.MinValue until a
    ''' caller sets it; callers must treat that value as "not set" rather than as a real date.
    ''' </summary>
    Private _DMD_DATE As DateTime
    Public Property DMD_DATE() As DateTime
        Get
            Return _DMD_DATE
        End Get
        Set(ByVal value As DateTime)
            _DMD_DATE = value
        End Set
    End Property

    Private _DMC_SUPTIME As String = ""
    Public Property DMC_SUPTIME() As String
        Get
            Return _DMC_SUPTIME
        End Get
        Set(ByVal value As String)
            _DMC_SUPTIME = value
        End Set
    End Property


    Private _BD_CODE As String = ""
    Public Property BD_CODE() As String
        Get
            Return _BD_CODE
        End Get
        Set(ByVal value As String)
            _BD_CODE = value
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
    Private _DMC_CONSUMETYPE As String = ""
    Public Property DMC_CONSUMETYPE() As String
        Get
            Return _DMC_CONSUMETYPE
        End Get
        Set(ByVal value As String)
            _DMC_CONSUMETYPE = value
        End Set
    End Property


    Private _DT_CODE As String = ""
    Public Property DT_CODE() As String
        Get
            Return _DT_CODE
        End Get
        Set(ByVal value As String)
            _DT_CODE = value
        End Set
    End Property

    Private _OU_CODE As String = ""
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property

    Private _RC_CODE As String = ""
    Public Property RC_CODE() As String
        Get
            Return _RC_CODE
        End Get
        Set(ByVal value As String)
            _RC_CODE = value
        End Set
    End Property

    Private _CS_CODE As String = ""
    Public Property CS_CODE() As String
        Get
            Return _CS_CODE
        End Get
        Set(ByVal value As String)
            _CS_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Pt_NO and IP_NO are independent fields, and nothing here keeps them consistent with each
    ''' other or with Pt_Name.
    ''' </summary>
    Private _Pt_NO As String = ""
    Public Property Pt_NO() As String
        Get
            Return _Pt_NO
        End Get
        Set(ByVal value As String)
            _Pt_NO = value
        End Set
    End Property

    Private _Pt_Name As String = ""
    Public Property Pt_Name() As String
        Get
            Return _Pt_Name
        End Get
        Set(ByVal value As String)
            _Pt_Name = value
        End Set
    End Property
End Class
