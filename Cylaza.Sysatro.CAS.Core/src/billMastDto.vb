''' <summary>
''' Carries one bill master record, together with its bill detail records, as plain auto-implemented
''' properties with no logic of their own. Most fields are strings initialised to "", so an unset
''' field reads as empty rather than Nothing. The date fields have no initializer and start at
''' DateTime.MinValue. The two tax fields have their own types and defaults, and the detail list
''' starts as Nothing until a caller assigns one.
''' </summary>
Public NotInheritable Class billMastDto
    Inherits DTO

    Public Property BMC_CACR() As String = ""
    Public Property PT_NO() As String = ""
    Public Property SA_CODE() As String = ""
    Public Property PTC_NAME() As String = ""
    Public Property OU_CODE() As String = ""
    ''' <summary>
    ''' BMD_DATE has no initializer, so a new instance holds DateTime.MinValue, which is the default
    ''' for Date; code checking whether the date was set must compare against that value, not
    ''' Nothing.
    ''' </summary>
    Public Property BMD_DATE() As DateTime
    Public Property BM_NO() As String = ""
    Public Property BMC_SLNO() As String = ""
    ''' <summary>
    ''' The BMN_ fields are strings, so a consumer doing arithmetic must parse them, and the default
    ''' "" fails Decimal.Parse.
    ''' </summary>
    Public Property BMN_GROAMT() As String = ""
    Public Property BMN_NETAMT() As String = ""
    Public Property US_CODE() As String = ""
    Public Property IP_NO() As String = ""
    Public Property BMC_FINYEAR() As String = ""
    ''' <summary>
    ''' BMD_CANDATE, like every Date field here, defaults to DateTime.MinValue rather than an empty
    ''' value.
    ''' </summary>
    Public Property BMD_CANDATE() As DateTime
    Public Property DMC_SLNO() As String = ""
    Public Property BMC_CASHTYPE() As String = ""
    Public Property BMC_NAME() As String = ""
    Public Property BMC_ACCNO() As String = ""
    Public Property BMD_CHQDATE() As DateTime
    Public Property BMC_NO() As String = ""
    Public Property BMN_ADVAMOUNT() As String = ""
    Public Property BMN_REFUNDOP() As String = ""
    Public Property RPN_PTPAYABLE() As String = ""
    Public Property INS_SLNO() As String = ""
    Public Property SC_CODE() As String = ""
    Public Property BMN_ROUND() As String = ""
    Public Property BMN_COLLECTED() As String = ""
    Public Property SC_APPLICABLE() As String = ""
    Public Property BMD_EDDATE() As DateTime
    Public Property BMN_CREDIT() As String = ""
    Public Property BMC_TRANSFER() As String = ""
    Public Property BMC_IPOP() As String = ""
    Public Property BD_NO() As String = ""
    Public Property RC_CODE() As String = ""
    Public Property CU_CODE() As String = ""
    Public Property DO_CODE() As String = ""
    Public Property PTN_YEARAGE() As String = ""
    Public Property PTN_MONTHAGE() As String = ""
    Public Property PTN_DAYAGE() As String = ""
    Public Property BMC_DOCODE() As String = ""
    Public Property PTC_SEX() As String = ""
    Public Property BMN_ADJPAID() As String = ""
    Public Property BMN_ADJRECV() As String = ""
    Public Property BMN_BALANCE() As String = ""
    Public Property BMN_OUTSTAND() As String = ""
    Public Property BMC_PATIENT() As String = ""
    Public Property BMN_OUTNETAMT() As String = ""
    Public Property RH_CODE() As String = ""
    Public Property CO_CODE() As String = ""
    Public Property PR_CODE() As String = ""
    Public Property CN_CODE() As String = ""
    Public Property BMC_CANUSCODE() As String = ""
    Public Property BMC_WESTBILL() As String = ""
    Public Property BMC_REMARKS() As String = ""
    Public Property BMN_OUTCOLL() As String = ""
    Public Property BMC_COLLPRINT() As String = ""
    Public Property BMN_CASH() As String = ""
    Public Property BMN_CHEQUE() As String = ""
    Public Property BMN_CARD() As String = ""
    Public Property BMC_CHQNO() As String = ""
    ''' <summary>
    ''' BMD_EXPDATE likewise reads as DateTime.MinValue when never assigned.
    ''' </summary>
    Public Property BMD_EXPDATE() As DateTime
    Public Property BMC_CARDNO() As String = ""
    Public Property BMC_CARDNAME() As String = ""
    Public Property BMC_SAMPLENO() As String = ""
    Public Property BMC_CONVSLNO() As String = ""
    Public Property MH_CODE() As String = ""
    Public Property BMN_DISAMT() As String = ""
    Public Property BMN_CANCEL() As String = ""
    Public Property RPN_TOTCOPAYMENT() As String = ""
    Public Property PK_CODE() As String = ""
    Public Property BMC_PTCODE() As String = ""
    Public Property BMC_MACHINE() As String = ""
    Public Property BMC_OSUSER() As String = ""
    Public Property BMC_MODULE() As String = ""
    Public Property BMC_NATIONALITY() As String = ""
    Public Property BMC_INHOUSE() As String = ""
    Public Property BMC_MOBILENO() As String = ""

    'Vat changes
    Public Property BMN_TOTTAX() As Decimal = 0
    ''' <summary>
    ''' BMC_TAXONNET defaults to "N" rather than "", so an object that never sets this flag reads as
    ''' "N".
    ''' </summary>
    Public Property BMC_TAXONNET() As String = "N"

    ''' <summary>
    ''' billDetlList has no initializer, so it is Nothing on a new instance; callers must assign a
    ''' list before adding to it or enumerating it.
    ''' </summary>
    Public Property billDetlList() As List(Of billdetlDto)

End Class
