''' <summary>
''' Holds one record's values as a flat set of read-write properties on top of DTO, with child lists
''' for detail rows, advance entries and several groups of strings. Every string property starts as
''' an empty string rather than Nothing, and every list is created per instance, so a new object can
''' be read, compared or appended to without null checks. The Date properties have no initializer
''' and start at Date.MinValue.
''' </summary>
Public Class DischargebillDto
    Inherits DTO

    Public Property PT_NO As String = ""
    Public Property DMC_CACR As String = ""
    Public Property CU_CODE As String = ""
    Public Property DMC_DESC As String = ""
    Public Property DMN_TMPADV As String = ""
    Public Property DMN_ROOM As String = ""
    Public Property DMN_SERVICE As String = ""
    Public Property DO_CODE As String = ""
    Public Property EC_CODE As String = ""
    Public Property DMC_SLNO As String = ""
    ''' <summary>
    ''' With no initializer this stays Date.MinValue until set, so code that needs to tell "not set"
    ''' apart must compare against Date.MinValue.
    ''' </summary>
    Public Property DMD_DATE As Date
    Public Property DM_NO As String = ""
    Public Property IP_NO As String = ""
    Public Property DMN_SURGERY As String = ""
    Public Property DMN_NURSING As String = ""
    Public Property DMN_DISCOUNT As String = ""
    Public Property DMN_ADVANCE As String = ""
    Public Property DMC_CANCEL As String = ""
    Public Property DMC_PATIENT As String = ""
    Public Property RS_CODE As String = ""
    ''' <summary>
    ''' Money-like values are kept as strings with no numeric check, so they must be parsed before
    ''' arithmetic; the empty-string default makes Decimal.Parse throw a FormatException, while
    ''' Decimal.TryParse returns False.
    ''' </summary>
    Public Property DMN_GROSS As String = ""
    Public Property DMN_NETAMT As String = ""
    Public Property US_CODE As String = ""
    Public Property DMN_VISIT As String = ""
    Public Property DMN_OTHER As String = ""
    Public Property DMC_PRINT As String = ""
    Public Property DMN_PART As String = ""
    Public Property DMN_RECVD As String = ""
    ''' <summary>
    ''' DMD_FROM and DMD_UPTO both default to Date.MinValue, and nothing here requires DMD_FROM to
    ''' be on or before DMD_UPTO.
    ''' </summary>
    Public Property DMD_FROM As Date
    Public Property DMD_UPTO As Date
    Public Property DMC_TYPE As String = ""
    Public Property DMC_REF As String = ""
    Public Property DMC_NAME As String = ""
    Public Property DMC_FINYEAR As String = ""
    Public Property DMC_ADDRESS As String = ""
    Public Property DMC_WESTBILL As String = ""
    Public Property DMC_DISDETLS As String = ""
    Public Property CN_CODE As String = ""
    Public Property DMN_PTPAYABLE As String = ""
    Public Property DMN_CREDIT As String = ""
    Public Property RPN_TOTCOPAYMENT As String = ""
    Public Property DMC_PRINTCOPY As String = ""
    Public Property DMN_ADVANCECR As String = ""
    Public Property DMN_ADVANCECH As String = ""
    Public Property DMC_INSCLAIM As String = ""
    Public Property DMC_EMPCODE As String = ""
    Public Property DMN_SERVICETAX As String = ""
    ''' <summary>
    ''' Percentages are strings as well, so a value such as "12.5" must be parsed before use and the
    ''' default "" is not zero.
    ''' </summary>
    Public Property DMN_SERVICETAXPER As String = ""
    Public Property DMN_EDCESSTAXPER As String = ""
    Public Property DMN_SHEDCESSTAXPER As String = ""
    Public Property DMN_EDCESSTAX As String = ""
    Public Property DMN_SHEDCESSTAX As String = ""
    Public Property DMN_SERVICEAPPAMT As String = ""
    Public Property DMC_DACODE As String = ""
    Public Property DMN_FINALPTPAYABLE As String = ""
    Public Property DMN_SALESTAXCH As String = ""
    Public Property DMN_SALESTAXCR As String = ""
    Public Property DMN_CESSCH As String = ""
    Public Property DMN_CESSCR As String = ""
    Public Property PK_CODE As String = ""
    Public Property DMN_PACKAGEAMT As String = ""
    Public Property DMN_PACKAGEADJAMT As String = ""
    Public Property DMN_FINALCREDIT As String = ""
    Public Property DMC_COPAYDED_SPLIT As String = ""
    Public Property DMC_COPAYDED_INSSLNO As String = ""
    Public Property DMN_COPAYDED_CREDIT As String = ""
    Public Property DMC_COPAYDED_CUCODE As String = ""
    Public Property DMC_CRCODE As String = ""
    Public Property DMN_EXRATE As String = ""
    Public Property MH_CODE As String = ""
    Public Property DMC_ADMITTYPCODE As String = ""
    Public Property DMC_ADMITTYPE As String = ""
    Public Property DMN_FINALSALESTAXCR As String = ""
    Public Property DMN_FINALCESSCR As String = ""
    Public Property DMC_INHOUSE As String = ""
    ''' <summary>
    ''' The initializer builds a new list for each instance, so two objects never share detail rows
    ''' unless a caller assigns the same list to both.
    ''' </summary>
    Public Property disbilldetlist As List(Of DischargebilldetlDto) = New List(Of DischargebilldetlDto)
    ''' <summary>
    ''' As New is shorthand for the same per-instance creation used on disbilldetlist, so each of
    ''' these string lists starts empty.
    ''' </summary>
    Public Property SVSLNOlist As New List(Of String)
    Public Property VSSLNOlist As New List(Of String)
    Public Property BMCSLNOlist As New List(Of String)
    Public Property SR_SLNOlist As New List(Of String)
    Public Property ARSLNOlist As New List(Of String)
    Public Property PHSLNOlist As New List(Of String)
    Public Property SC_CODE As String = ""
    ''' <summary>
    ''' These Trc fields and the two Tr fields below hold plain strings defaulting to "", with no
    ''' format or length enforced here.
    ''' </summary>
    Public Property Trc_Module As String = ""
    Public Property Trc_Screen As String = ""
    Public Property Trc_Pkslno As String = ""
    Public Property Trc_Machine As String = ""
    Public Property Trc_Osuser As String = ""
    Public Property Trc_Eduscode As String = ""
    Public Property Trn_Orasid As String = ""
    Public Property Trc_Oraserial As String = ""
    Public Property IPC_INSPPROVALCODE As String = ""
    Public Property DMN_TAXSPLIT1 As String = ""
    Public Property DMN_TAXSPLIT2 As String = ""
    Public Property DMN_TAXSPLIT1CH As String = ""
    Public Property DMN_TAXSPLIT2CH As String = ""
    Public Property DMN_TAXSPLIT1CR As String = ""
    Public Property DMN_TAXSPLIT2CR As String = ""
    Public Property DMC_STAFFCREDIT As String = ""
    Public Property DMC_SENDFORAPPROVAL As String = ""
    Public Property DMC_MULTICREDITDISBILL As String = ""
    ''' <summary>
    ''' Like the other lists this starts empty, but the public setter lets a caller replace it with
    ''' Nothing, after which Add or For Each would throw.
    ''' </summary>
    Public Property disbillAdvance As List(Of DisbillAdvanceDto) = New List(Of DisbillAdvanceDto)

End Class
