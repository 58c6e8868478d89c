''' <summary>
''' Holds plain records of values with no behaviour of their own: four classes whose every property
''' reads or writes one private backing field, with no validation, conversion or change
''' notification. Field initializers set the starting state, so a new object reports empty strings
''' and zero numbers until a caller assigns something, while fields without initializers take the
''' language defaults for their types. Setters accept any value of the declared type, including
''' Nothing for strings, so the empty-string defaults last only until a caller overwrites them. No
''' class refers to another, so objects can be filled and read in any order and copying values
''' between them is left to the caller.
''' </summary>
Public Class FormatedFormTemplate
    ''' <summary>
    ''' FormId is an Integer starting at 0 here, whereas FreeFormTemplateDTO stores its FormId as a
    ''' String, so moving a value between the two needs an explicit conversion, for example 12
    ''' becoming "12".
    ''' </summary>
    Private _FormId As Integer = 0
    Private _ReportType As String = ""
    Private _ReportName As String = ""
    ''' <summary>
    ''' This field has no initializer, yet as an Integer it still starts at 0, so a zero code cannot
    ''' be told apart from an assigned zero.
    ''' </summary>
    Private _ReportTypeCode As Integer
    Private _PdCode As String = ""
    Private _UserCode As String = ""
    Private _FormatedData As String = ""
    Private _FormatedImpression As String = ""
    ''' <summary>
    ''' Status starts as the character Y, while FreeFormTemplateDTO's Status starts as N; code that
    ''' builds either object without setting Status gets these differing starting values.
    ''' </summary>
    Private _Status As Char = "Y"

    ''' <summary>
    ''' Each property in these classes is a direct pass-through: the getter returns the field and
    ''' the setter stores the value unchanged, so any range, length or format rule must be enforced
    ''' by the caller.
    ''' </summary>
    Public Property FormId() As Integer
        Get
            Return _FormId
        End Get
        Set(ByVal value As Integer)
            _FormId = value
        End Set
    End Property
    Public Property ReportType() As String
        Get
            Return _ReportType
        End Get
        Set(ByVal value As String)
            _ReportType = value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            Return _ReportName
        End Get
        Set(ByVal value As String)
            _ReportName = value
        End Set
    End Property
    Public Property ReportTypeCode() As Integer
        Get
            Return _ReportTypeCode
        End Get
        Set(ByVal value As Integer)
            _ReportTypeCode = value
        End Set
    End Property
    Public Property PdCode() As String
        Get
            Return _PdCode
        End Get
        Set(ByVal value As String)
            _PdCode = value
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
    ''' <summary>
    ''' FormatedData and FormatedImpression are stored exactly as given; any markup or structure
    ''' inside the text is neither parsed nor checked here.
    ''' </summary>
    Public Property FormatedData() As String
        Get
            Return _FormatedData
        End Get
        Set(ByVal value As String)
            _FormatedData = value
        End Set
    End Property
    Public Property FormatedImpression() As String
        Get
            Return _FormatedImpression
        End Get
        Set(ByVal value As String)
            _FormatedImpression = value
        End Set
    End Property
    Public Property Status() As Char
        Get
            Return _Status
        End Get
        Set(ByVal value As Char)
            _Status = value
        End Set
    End Property
End Class

''' <summary>
''' Carries one result record in twenty-six flat fields, ten in the first group and sixteen in the
''' second, and adds only these properties to whatever its DTO base supplies.
''' </summary>
Public Class FormatedFormResultDTO
    Inherits DTO

    Private _SCAN_NO As Integer = 0
    Private _PT_NO As String = ""
    ''' <summary>
    ''' SCAN_DATE has no initializer, so it starts as Date.MinValue; a reader that formats it before
    ''' assignment shows that minimum value rather than failing.
    ''' </summary>
    Private _SCAN_DATE As Date
    Private _REFDO_CODE As String = ""
    Private _PTC_PTNAME As String = ""
    Private _SA_CODE As String = ""
    ''' <summary>
    ''' PTC_SEX has no initializer, so a new object holds the null character, and comparing it with
    ''' any letter gives False until it is assigned.
    ''' </summary>
    Private _PTC_SEX As Char
    ''' <summary>
    ''' The three age fields are independent integers starting at 0; nothing here relates them to
    ''' one another or to SCAN_DATE.
    ''' </summary>
    Private _PTN_YEARAGE As Integer = 0
    Private _PTN_MONTHAGE As Integer = 0
    Private _PTN_DAYAGE As Integer = 0


    ''' <summary>
    ''' FORMID is an Integer like FormatedFormTemplate.FormId, so a value can be copied between
    ''' those two without conversion.
    ''' </summary>
    Private _FORMID As Integer = 0
    Private _bmc_slno As String = ""
    Private _pd_code As String = ""
    Private _tsc_pdcodesub As String = ""
    Private _bmc_cnt As String = ""
    Private _ou_code As String = ""
    Private _SRC_RADDOCODE As String = ""
    Private _SCANDATA As String = ""
    Private _IMPRESSION As String = ""
    Private _LT_CODE As String = ""
    Private _TSC_CHECKED As String = ""
    Private _TSC_RESULTHIDE As String = ""
    Private _TSC_ProvUserCode As String = ""
    Private _ReturnStatus As String = ""
    Private _ReturnRemarks As String = ""
    Private _FooterNote As String = ""

    Public Property SCAN_NO() As Integer
        Get
            Return _SCAN_NO
        End Get
        Set(ByVal value As Integer)
            _SCAN_NO = value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property
    Public Property SCAN_DATE() As Date
        Get
            Return _SCAN_DATE
        End Get
        Set(ByVal value As Date)
            _SCAN_DATE = value
        End Set
    End Property
    Public Property REFDO_CODE() As String
        Get
            Return _REFDO_CODE
        End Get
        Set(ByVal value As String)
            _REFDO_CODE = value
        End Set
    End Property
    Public Property PTC_PTNAME() As String
        Get
            Return _PTC_PTNAME
        End Get
        Set(ByVal value As String)
            _PTC_PTNAME = value
        End Set
    End Property
    Public Property SA_CODE() As String
        Get
            Return _SA_CODE
        End Get
        Set(ByVal value As String)
            _SA_CODE = value
        End Set
    End Property
    Public Property PTC_SEX() As Char
        Get
            Return _PTC_SEX
        End Get
        Set(ByVal value As Char)
            _PTC_SEX = value
        End Set
    End Property
    Public Property PTN_YEARAGE() As Integer
        Get
            Return _PTN_YEARAGE
        End Get
        Set(ByVal value As Integer)
            _PTN_YEARAGE = value
        End Set
    End Property
    Public Property PTN_MONTHAGE() As Integer
        Get
            Return _PTN_MONTHAGE
        End Get
        Set(ByVal value As Integer)
            _PTN_MONTHAGE = value
        End Set
    End Property
    Public Property PTN_DAYAGE() As Integer
        Get
            Return _PTN_DAYAGE
        End Get
        Set(ByVal value As Integer)
            _PTN_DAYAGE = value
        End Set
    End Property
    Public Property FORMID() As Integer
        Get
            Return _FORMID
        End Get
        Set(ByVal value As Integer)
            _FORMID = value
        End Set
    End Property
    ''' <summary>
    ''' bmc_slno, pd_code, tsc_pdcodesub and bmc_cnt also appear in AddendumDTO under differently
    ''' cased names; no mapping exists between the classes, so a caller linking the two must copy
    ''' each field itself.
    ''' </summary>
    Public Property bmc_slno() As String
        Get
            Return _bmc_slno
        End Get
        Set(ByVal value As String)
            _bmc_slno = value
        End Set
    End Property
    Public Property pd_code() As String
        Get
            Return _pd_code
        End Get
        Set(ByVal value As String)
            _pd_code = value
        End Set
    End Property
    Public Property tsc_pdcodesub() As String
        Get
            Return _tsc_pdcodesub
        End Get
        Set(ByVal value As String)
            _tsc_pdcodesub = value
        End Set
    End Property
    Public Property bmc_cnt() As String
        Get
            Return _bmc_cnt
        End Get
        Set(ByVal value As String)
            _bmc_cnt = value
        End Set
    End Property
    Public Property ou_code() As String
        Get
            Return _ou_code
        End Get
        Set(ByVal value As String)
            _ou_code = value
        End Set
    End Property
    Public Property SRC_RADDOCODE() As String
        Get
            Return _SRC_RADDOCODE
        End Get
        Set(ByVal value As String)
            _SRC_RADDOCODE = value
        End Set
    End Property
    ''' <summary>
    ''' SCANDATA and IMPRESSION are kept as free text with no size limit or format check, so
    ''' whatever a caller assigns is what a later reader gets back.
    ''' </summary>
    Public Property SCANDATA() As String
        Get
            Return _SCANDATA
        End Get
        Set(ByVal value As String)
            _SCANDATA = value
        End Set
    End Property
    Public Property IMPRESSION() As String
        Get
            Return _IMPRESSION
        End Get
        Set(ByVal value As String)
            _IMPRESSION = value
        End Set
    End Property
    Public Property LT_CODE() As String
        Get
            Return _LT_CODE
        End Get
        Set(ByVal value As String)
            _LT_CODE = value
        End Set
    End Property
    Public Property TSC_CHECKED() As String
        Get
            Return _TSC_CHECKED
        End Get
        Set(ByVal value As String)
            _TSC_CHECKED = value
        End Set
    End Property
    Public Property TSC_RESULTHIDE() As String
        Get
            Return _TSC_RESULTHIDE
        End Get
        Set(ByVal value As String)
            _TSC_RESULTHIDE = value
        End Set
    End Property
    Public Property TSC_ProvUserCode() As String
        Get
            Return _TSC_ProvUserCode
        End Get
        Set(ByVal value As String)
            _TSC_ProvUserCode = value
        End Set
    End Property
    ''' <summary>
    ''' ReturnStatus and ReturnRemarks start empty and are ordinary read-write strings, so an empty
    ''' value and a never-assigned value look the same to a reader.
    ''' </summary>
    Public Property ReturnStatus() As String
        Get
            Return _ReturnStatus
        End Get
        Set(ByVal value As String)
            _ReturnStatus = value
        End Set
    End Property
    Public Property ReturnRemarks() As String
        Get
            Return _ReturnRemarks
        End Get
        Set(ByVal value As String)
            _ReturnRemarks = value
        End Set
    End Property
    Public Property FooterNote() As String
        Get
            Return _FooterNote
        End Get
        Set(ByVal value As String)
            _FooterNote = value
        End Set
    End Property
End Class

''' <summary>
''' Holds one template as eight fields, all strings except the Char Status, and unlike
''' FormatedFormResultDTO it has no base class named here.
''' </summary>
Public Class FreeFormTemplateDTO
    Private _RePortDesc As String = ""
    Private _ShrtName As String = ""
    Private _Heading As String = ""
    Private _Details As String = ""
    ''' <summary>
    ''' The setter stores whatever character it is given, so values other than N and Y are kept
    ''' unchanged.
    ''' </summary>
    Private _Status As Char = "N"
    Private _ReportCode As String = ""
    Private _UsCode As String = ""
    ''' <summary>
    ''' FormId is a String starting empty; an empty FormId has no Integer equivalent, so code
    ''' converting it for comparison with the Integer FormId of the other classes must decide how to
    ''' treat the empty case.
    ''' </summary>
    Private _FormId As String = ""
    Public Property RePortDesc() As String
        Get
            Return _RePortDesc
        End Get
        Set(ByVal value As String)
            _RePortDesc = value
        End Set
    End Property
    Public Property ShrtName() As String
        Get
            Return _ShrtName
        End Get
        Set(ByVal value As String)
            _ShrtName = value
        End Set
    End Property
    Public Property Heading() As String
        Get
            Return _Heading
        End Get
        Set(ByVal value As String)
            _Heading = value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return _Details
        End Get
        Set(ByVal value As String)
            _Details = value
        End Set
    End Property
    Public Property Status() As Char
        Get
            Return _Status
        End Get
        Set(ByVal value As Char)
            _Status = value
        End Set
    End Property
    Public Property ReportCode() As String
        Get
            Return _ReportCode
        End Get
        Set(ByVal value As String)
            _ReportCode = value
        End Set
    End Property

    Public Property UsCode() As String
        Get
            Return _UsCode
        End Get
        Set(ByVal value As String)
            _UsCode = value
        End Set
    End Property
    Public Property FormId() As String
        Get
            Return _FormId
        End Get
        Set(ByVal value As String)
            _FormId = value
        End Set
    End Property

End Class
''' <summary>
''' Holds one entry as fourteen fields: twelve are strings or an Integer, and two are Dates; none of
''' them is tied by this code to a FormatedFormResultDTO.
''' </summary>
Public Class AddendumDTO
    Private _Aec_No As String = ""
    Private _Bmc_Slno As String = ""
    Private _Bmc_Cnt As String = ""
    Private _Pd_Code As String = ""
    Private _Tsc_Pdcodesub As String = ""
    ''' <summary>
    ''' Aec_Slno is the only numeric field and starts at 0, while Aec_No stays a String, so the two
    ''' cannot be compared without a conversion.
    ''' </summary>
    Private _Aec_Slno As Integer = 0
    Private _Aec_Data As String = ""
    Private _Aec_Ltcode As String = ""
    ''' <summary>
    ''' Aed_Entdate has no initializer and starts at Date.MinValue, which callers may need to treat
    ''' as not set rather than as a real entry time.
    ''' </summary>
    Private _Aed_Entdate As Date
    Private _Aec_Entuscode As String = ""
    ''' <summary>
    ''' Aec_Approved is a free String rather than a Boolean or Char, so the setter accepts any text,
    ''' including Nothing.
    ''' </summary>
    Private _Aec_Approved As String = ""
    ''' <summary>
    ''' Aed_Appdate also starts at Date.MinValue and is stored independently of Aec_Approved and
    ''' Aec_Appuscode, so nothing here keeps an approval date, flag and user code consistent with
    ''' each other.
    ''' </summary>
    Private _Aed_Appdate As Date
    Private _Aec_Appuscode As String = ""
    Private _Aec_Mhcode As String = ""
    Public Property Aec_No() As String
        Get
            Return _Aec_No
        End Get
        Set(ByVal value As String)
            _Aec_No = value
        End Set
    End Property
    Public Property Bmc_Slno() As String
        Get
            Return _Bmc_Slno
        End Get
        Set(ByVal value As String)
            _Bmc_Slno = value
        End Set
    End Property
    Public Property Bmc_Cnt() As String
        Get
            Return _Bmc_Cnt
        End Get
        Set(ByVal value As String)
            _Bmc_Cnt = value
        End Set
    End Property
    Public Property Pd_Code() As String
        Get
            Return _Pd_Code
        End Get
        Set(ByVal value As String)
            _Pd_Code = value
        End Set
    End Property
    Public Property Tsc_Pdcodesub() As String
        Get
            Return _Tsc_Pdcodesub
        End Get
        Set(ByVal value As String)
            _Tsc_Pdcodesub = value
        End Set
    End Property
    Public Property Aec_Slno() As Integer
        Get
            Return _Aec_Slno
        End Get
        Set(ByVal value As Integer)
            _Aec_Slno = value
        End Set
    End Property
    Public Property Aec_Data() As String
        Get
            Return _Aec_Data
        End Get
        Set(ByVal value As String)
            _Aec_Data = value
        End Set
    End Property
    Public Property Aec_Ltcode() As String
        Get
            Return _Aec_Ltcode
        End Get
        Set(ByVal value As String)
            _Aec_Ltcode = value
        End Set
    End Property
    Public Property Aed_Entdate() As Date
        Get
            Return _Aed_Entdate
        End Get
        Set(ByVal value As Date)
            _Aed_Entdate = value
        End Set
    End Property
    Public Property Aec_Entuscode() As String
        Get
            Return _Aec_Entuscode
        End Get
        Set(ByVal value As String)
            _Aec_Entuscode = value
        End Set
    End Property
    Public Property Aec_Approved() As String
        Get
            Return _Aec_Approved
        End Get
        Set(ByVal value As String)
            _Aec_Approved = value
        End Set
    End Property
    Public Property Aed_Appdate() As Date
        Get
            Return _Aed_Appdate
        End Get
        Set(ByVal value As Date)
            _Aed_Appdate = value
        End Set
    End Property
    Public Property Aec_Appuscode() As String
        Get
            Return _Aec_Appuscode
        End Get
        Set(ByVal value As String)
            _Aec_Appuscode = value
        End Set
    End Property
    ''' <summary>
    ''' Aec_Mhcode, like the other string fields in this class, returns the empty string it started
    ''' with until a caller assigns a value.
    ''' </summary>
    Public Property Aec_Mhcode() As String
        Get
            Return _Aec_Mhcode
        End Get
        Set(ByVal value As String)
            _Aec_Mhcode = value
        End Set
    End Property
End Class
