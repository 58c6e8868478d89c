''' <summary>
''' Flat record extending DTO that holds a visit's identifiers plus many free-text history and
''' examination fields, each property only storing and returning its field. No string field has an
''' initializer, so all of them read Nothing until set. VSD_DATE, LMP, ENT_DATE and ED_DATE read
''' DateTime.MinValue until set, which cannot be told apart from a stored MinValue. OpnKey is an
''' Integer here, unlike the Long OpnKey of GraphicalRadiologyDto. Assigning a Long above 2147483647
''' to it therefore throws OverflowException.
''' </summary>
Public Class GynecologyDto
    Inherits DTO
    Private _OpnKey As Integer
    Private _PtNo As String
    Private _VisitSlno As String
    Private _DoCode As String
    Private _VSD_DATE As DateTime
    Private _G_VALUE As String
    Private _A_VALUE As String
    Private _P_VALUE As String
    Private _ALIVE As String
    Private _OBST_OTHERS As String
    Private _MENSUS As String
    Private _LMP As DateTime
    Private _CONTACEPTION As String
    Private _PGH_OTHERS As String
    Private _DM As String
    Private _HT As String
    Private _MALIGNANCY As String
    Private _FH_OTHERS As String
    Private _BLOOD_DISORDER As String
    Private _BLOOD_GROUP As String
    Private _RH As String
    Private _SMOKING As String
    Private _SH_OTHERS As String
    Private _US_FINDINGS As String
    Private _US_CODE As String
    Private _ENT_DATE As DateTime
    Private _ED_DATE As DateTime
    Private _MS_CODE As String
    Private _OPC_COMPLAINT As String
    Private _OPC_OUTSIDEINV As String
    Private _SPECIAL_COMMENTS As String
    Private _CURRMEDI As String
    Private _LOCALEXAM As String
    Private _PLAN_TREATMENT As String
    Private _OTHER_REPORTS As String
    Private _FINDINGS As String
    Private _MEDICINE As String

    Public Property OpnKey() As Integer
        Get
            Return _OpnKey
        End Get
        Set(value As Integer)
            _OpnKey = value
        End Set
    End Property


    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(value As String)
            _PtNo = value
        End Set
    End Property


    Public Property VisitSlno() As String
        Get
            Return _VisitSlno
        End Get
        Set(value As String)
            _VisitSlno = value
        End Set
    End Property


    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(value As String)
            _DoCode = value
        End Set
    End Property

    Public Property VSD_DATE() As DateTime
        Set(value As DateTime)
            _VSD_DATE = value
        End Set
        Get
            Return _VSD_DATE
        End Get
    End Property

    Public Property G_VALUE() As String
        Get
            Return _G_VALUE
        End Get
        Set(value As String)
            _G_VALUE = value
        End Set
    End Property

    Public Property A_VALUE() As String
        Get
            Return _A_VALUE
        End Get
        Set(value As String)
            _A_VALUE = value
        End Set
    End Property

    Public Property P_VALUE() As String
        Get
            Return _P_VALUE
        End Get
        Set(value As String)
            _P_VALUE = value
        End Set
    End Property

    Public Property ALIVE() As String
        Get
            Return _ALIVE
        End Get
        Set(value As String)
            _ALIVE = value
        End Set
    End Property

    Public Property OBST_OTHERS() As String
        Get
            Return _OBST_OTHERS
        End Get
        Set(value As String)
            _OBST_OTHERS = value
        End Set
    End Property

    Public Property MENSUS() As String
        Get
            Return _MENSUS
        End Get
        Set(value As String)
            _MENSUS = value
        End Set
    End Property

    Public Property LMP() As DateTime
        Set(value As DateTime)
            _LMP = value
        End Set
        Get
            Return _LMP
        End Get
    End Property

    Public Property CONTACEPTION() As String
        Get
            Return _CONTACEPTION
        End Get
        Set(value As String)
            _CONTACEPTION = value
        End Set
    End Property

    Public Property PGH_OTHERS() As String
        Get
            Return _PGH_OTHERS
        End Get
        Set(value As String)
            _PGH_OTHERS = value
        End Set
    End Property

    Public Property DM() As String
        Get
            Return _DM
        End Get
        Set(value As String)
            _DM = value
        End Set
    End Property

    Public Property HT() As String
        Get
            Return _HT
        End Get
        Set(value As String)
            _HT = value
        End Set
    End Property

    Public Property MALIGNANCY() As String
        Get
            Return _MALIGNANCY
        End Get
        Set(value As String)
            _MALIGNANCY = value
        End Set
    End Property

    Public Property FH_OTHERS() As String
        Get
            Return _FH_OTHERS
        End Get
        Set(value As String)
            _FH_OTHERS = value
        End Set
    End Property

    Public Property BLOOD_DISORDER() As String
        Get
            Return _BLOOD_DISORDER
        End Get
        Set(value As String)
            _BLOOD_DISORDER = value
        End Set
    End Property

    Public Property BLOOD_GROUP() As String
        Get
            Return _BLOOD_GROUP
        End Get
        Set(value As String)
            _BLOOD_GROUP = value
        End Set
    End Property

    Public Property RH() As String
        Get
            Return _RH
        End Get
        Set(value As String)
            _RH = value
        End Set
    End Property

    Public Property SMOKING() As String
        Get
            Return _SMOKING
        End Get
        Set(value As String)
            _SMOKING = value
        End Set
    End Property

    Public Property SH_OTHERS() As String
        Get
            Return _SH_OTHERS
        End Get
        Set(value As String)
            _SH_OTHERS = value
        End Set
    End Property

    Public Property US_FINDINGS() As String
        Get
            Return _US_FINDINGS
        End Get
        Set(value As String)
            _US_FINDINGS = value
        End Set
    End Property

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(value As String)
            _US_CODE = value
        End Set
    End Property


    Public Property ENT_DATE() As DateTime
        Get
            Return _ENT_DATE
        End Get
        Set(value As DateTime)
            _ENT_DATE = value
        End Set
    End Property

    Public Property ED_DATE() As DateTime
        Set(value As DateTime)
            _ED_DATE = value
        End Set
        Get
            Return _ED_DATE
        End Get
    End Property


    Public Property MS_CODE() As String
        Get
            Return _MS_CODE
        End Get
        Set(value As String)
            _MS_CODE = value
        End Set
    End Property

    Public Property OPC_COMPLAINT() As String
        Get
            Return _OPC_COMPLAINT
        End Get
        Set(value As String)
            _OPC_COMPLAINT = value
        End Set
    End Property

    Public Property OPC_OUTSIDEINV() As String
        Get
            Return _OPC_OUTSIDEINV
        End Get
        Set(value As String)
            _OPC_OUTSIDEINV = value
        End Set
    End Property

    Public Property SPECIAL_COMMENTS() As String
        Get
            Return _SPECIAL_COMMENTS
        End Get
        Set(value As String)
            _SPECIAL_COMMENTS = value
        End Set
    End Property

    Public Property CURRMEDI() As String
        Get
            Return _CURRMEDI
        End Get
        Set(value As String)
            _CURRMEDI = value
        End Set
    End Property

    Public Property LOCALEXAM() As String
        Get
            Return _LOCALEXAM
        End Get
        Set(value As String)
            _LOCALEXAM = value
        End Set
    End Property

    Public Property PLAN_TREATMENT() As String
        Get
            Return _PLAN_TREATMENT
        End Get
        Set(value As String)
            _PLAN_TREATMENT = value
        End Set
    End Property

    Public Property OTHER_REPORTS() As String
        Get
            Return _OTHER_REPORTS
        End Get
        Set(value As String)
            _OTHER_REPORTS = value
        End Set
    End Property

    Public Property FINDINGS() As String
        Get
            Return _FINDINGS
        End Get
        Set(value As String)
            _FINDINGS = value
        End Set
    End Property

    Public Property MEDICINE() As String
        Get
            Return _MEDICINE
        End Get
        Set(value As String)
            _MEDICINE = value
        End Set
    End Property

End Class
