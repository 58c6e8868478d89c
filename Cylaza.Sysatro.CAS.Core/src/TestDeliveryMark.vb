''' <summary>
''' Defines three data classes keyed by the same BMC_SLNO and TSC_PDCODESUB strings:
''' CorrectivePreventiveActionDto, which inherits from DTO and carries corrective and preventive
''' action text with closing details, TestDeliveryMark and TestAcceptenceMark. None of them contains
''' logic; each property wraps its field directly, and properties declared with no access modifier
''' are Public by Visual Basic default. Both mark classes start Status at "N", and
''' TestAcceptenceMark holds only a subset of TestDeliveryMark's fields.
''' </summary>
Public Class CorrectivePreventiveActionDto
    Inherits DTO

    Private _BMC_SLNO As String
    Property BMC_SLNO() As String
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As String)
            _BMC_SLNO = value
        End Set
    End Property

    Private _BMC_CNT As String
    Property BMC_CNT() As String
        Get
            Return _BMC_CNT
        End Get
        Set(ByVal value As String)
            _BMC_CNT = value
        End Set
    End Property

    Private _PD_CODE As String
    Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property

    Private _TSC_PDCODESUB As String
    Property TSC_PDCODESUB() As String
        Get
            Return _TSC_PDCODESUB
        End Get
        Set(ByVal value As String)
            _TSC_PDCODESUB = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer with no initialiser, so a new record reports 0 cancellations until a value is
    ''' set.
    ''' </summary>
    Private _CancelCnt As Integer
    Property CancelCnt() As Integer
        Get
            Return _CancelCnt
        End Get
        Set(ByVal value As Integer)
            _CancelCnt = value
        End Set
    End Property

    Private _CorrectiveAction As String
    Property CorrectiveAction() As String
        Get
            Return _CorrectiveAction
        End Get
        Set(ByVal value As String)
            _CorrectiveAction = value
        End Set
    End Property

    Private _PreventiveAction As String
    Property PreventiveAction() As String
        Get
            Return _PreventiveAction
        End Get
        Set(ByVal value As String)
            _PreventiveAction = value
        End Set
    End Property

    Private _PAT_id As String
    Property PAT_id() As String
        Get
            Return _PAT_id
        End Get
        Set(ByVal value As String)
            _PAT_id = value
        End Set
    End Property

    Private _IP As String
    Property IP() As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
        End Set
    End Property

    Private _MHCODE As String
    Property MHCODE() As String
        Get
            Return _MHCODE
        End Get
        Set(ByVal value As String)
            _MHCODE = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string, not a Date, so no format is enforced; it starts as Nothing, and anything
    ''' that sorts or compares these values must parse them first.
    ''' </summary>
    Private _CLOSEDDATE As String
    Property CLOSEDDATE() As String
        Get
            Return _CLOSEDDATE
        End Get
        Set(ByVal value As String)
            _CLOSEDDATE = value
        End Set
    End Property

    Private _CLOSEDUSCODE As String
    Property CLOSEDUSCODE() As String
        Get
            Return _CLOSEDUSCODE
        End Get
        Set(ByVal value As String)
            _CLOSEDUSCODE = value
        End Set
    End Property
End Class

''' <summary>
''' Does not inherit from DTO, unlike CorrectivePreventiveActionDto in this file. Property names mix
''' upper and lower case (BMC_SLNO next to pd_code and bmc_cnt), so code that maps names to
''' properties through reflection, which is case-sensitive by default, must use these exact
''' spellings.
''' </summary>
Public Class TestDeliveryMark

    Private _BMC_SLNO As String
    Property BMC_SLNO() As String
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As String)
            _BMC_SLNO = value
        End Set
    End Property

    Private _TSC_PDCODESUB As String
    Property TSC_PDCODESUB() As String
        Get
            Return _TSC_PDCODESUB
        End Get
        Set(ByVal value As String)
            _TSC_PDCODESUB = value
        End Set
    End Property

    Private _pd_code As String
    Property pd_code() As String
        Get
            Return _pd_code
        End Get
        Set(ByVal value As String)
            _pd_code = value
        End Set
    End Property

    Private _bmc_cnt As String
    Property bmc_cnt() As String
        Get
            Return _bmc_cnt
        End Get
        Set(ByVal value As String)
            _bmc_cnt = value
        End Set
    End Property

    Private _destinationmhcode As String
    Property destinationmhcode() As String
        Get
            Return _destinationmhcode
        End Get
        Set(ByVal value As String)
            _destinationmhcode = value
        End Set
    End Property

    ''' <summary>
    ''' A new mark reports "N" until a caller assigns another character.
    ''' </summary>
    Private _Status As Char = "N"
    Public Property Status() As Char
        Get
            Return _Status
        End Get
        Set(ByVal value As Char)
            _Status = value
        End Set
    End Property

    Private _UsCode As String
    Property UsCode() As String
        Get
            Return _UsCode
        End Get
        Set(ByVal value As String)
            _UsCode = value
        End Set
    End Property

    Private _smc_slno As String
    Property smc_slno() As String
        Get
            Return _smc_slno
        End Get
        Set(ByVal value As String)
            _smc_slno = value
        End Set
    End Property

    ''' <summary>
    ''' serialNo and smc_slno are separate strings with no link between them, and both start as
    ''' Nothing.
    ''' </summary>
    Private _serialNo As String
    Property serialNo() As String
        Get
            Return _serialNo
        End Get
        Set(ByVal value As String)
            _serialNo = value
        End Set
    End Property
End Class

''' <summary>
''' Holds the same key pair, Status and UsCode as TestDeliveryMark but none of its other fields, so
''' copying values from a TestDeliveryMark into this type carries only those four and leaves
''' pd_code, bmc_cnt, destinationmhcode, smc_slno and serialNo behind.
''' </summary>
Public Class TestAcceptenceMark
    Private _BMC_SLNO As String
    Property BMC_SLNO() As String
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As String)
            _BMC_SLNO = value
        End Set
    End Property

    Private _TSC_PDCODESUB As String
    Property TSC_PDCODESUB() As String
        Get
            Return _TSC_PDCODESUB
        End Get
        Set(ByVal value As String)
            _TSC_PDCODESUB = value
        End Set
    End Property

    ''' <summary>
    ''' Has the same "N" default as TestDeliveryMark.Status; the two Status fields are separate, and
    ''' nothing keeps them in step.
    ''' </summary>
    Private _Status As Char = "N"
    Public Property Status() As Char
        Get
            Return _Status
        End Get
        Set(ByVal value As Char)
            _Status = value
        End Set
    End Property

    Private _UsCode As String
    Property UsCode() As String
        Get
            Return _UsCode
        End Get
        Set(ByVal value As String)
            _UsCode = value
        End Set
    End Property
End Class
