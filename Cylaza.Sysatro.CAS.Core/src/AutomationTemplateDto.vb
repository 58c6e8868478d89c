''' <summary>
''' Holds one record as plain properties, each backed by a private field that the getter returns and
''' the setter overwrites with no check or conversion. The class inherits DTO, so instances also
''' carry whatever DTO declares. No property reads another, so they can be set in any order. String
''' fields start as empty strings and the Long and Integer fields start at zero. The two Date fields
''' keep the Date default of midnight, 1 January 0001, until they are assigned.
''' </summary>
Public Class AutomationTemplateDto : Inherits DTO

    Private _ATN_SLNO As Long = 0
    Public Property ATN_SLNO() As Long
        Get
            Return _ATN_SLNO
        End Get
        Set(ByVal value As Long)
            _ATN_SLNO = value
        End Set
    End Property

    Private _ATC_NAME As String = ""
    Public Property ATC_NAME() As String
        Get
            Return _ATC_NAME
        End Get
        Set(ByVal value As String)
            _ATC_NAME = value
        End Set
    End Property

    Private _ATC_TYPE As String = ""
    Public Property ATC_TYPE() As String
        Get
            Return _ATC_TYPE
        End Get
        Set(ByVal value As String)
            _ATC_TYPE = value
        End Set
    End Property

    Private _ATC_FIELDNAME As String = ""
    Public Property ATC_FIELDNAME() As String
        Get
            Return _ATC_FIELDNAME
        End Get
        Set(ByVal value As String)
            _ATC_FIELDNAME = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the Long ATN_SLNO, this is an Integer, so it tops out at 2,147,483,647. Converting a
    ''' larger value with CInt throws OverflowException before the setter runs.
    ''' </summary>
    Private _ATN_ORDER As Integer = 0
    Public Property ATN_ORDER() As Integer
        Get
            Return _ATN_ORDER
        End Get
        Set(ByVal value As Integer)
            _ATN_ORDER = value
        End Set
    End Property

    Private _CU_CODE As String = ""
    Public Property CU_CODE() As String
        Get
            Return _CU_CODE
        End Get
        Set(ByVal value As String)
            _CU_CODE = value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Private _ATD_ENTDATE As Date
    Public Property ATD_ENTDATE() As Date
        Get
            Return _ATD_ENTDATE
        End Get
        Set(ByVal value As Date)
            _ATD_ENTDATE = value
        End Set
    End Property

    Private _ATD_EDTDATE As Date
    Public Property ATD_EDTDATE() As Date
        Get
            Return _ATD_EDTDATE
        End Get
        Set(ByVal value As Date)
            _ATD_EDTDATE = value
        End Set
    End Property
End Class
