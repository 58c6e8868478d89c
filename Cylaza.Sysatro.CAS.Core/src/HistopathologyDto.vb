''' <summary>
''' Holds one histopathology record as auto-implemented properties grouped under the DB Columns
''' region. It derives from DTO and implements ICommondata and ILabVerificationCheckDTO, the same
''' way as the result entry DTO. Most String properties start as an empty string and the Char flags
''' start as N. The properties without initializers start as Nothing, or as the Date default value.
''' </summary>
Public Class HistopathologyDTO
    Inherits DTO
    Implements ICommondata, ILabVerificationCheckDTO


#Region "DB Columns"
    ''' <summary>
    ''' BillNo through ProvisionalResult have no initializer, so unlike the later String properties
    ''' they start as Nothing rather than an empty string.
    ''' </summary>
    Public Property BillNo() As String
    Public Property BmcCnt() As String
    Public Property EntryDone() As String
    Public Property HideResult() As String Implements ICommondata.HideResult
    Public Property OuCode() As String
    Public Property PdCode() As String
    Public Property PdSubCode() As String
    Public Property ProvisionalResult() As String Implements ICommondata.ProvisionalResult
    Public Property BilSlNo() As String = ""
    Public Property Pt_NO() As String = ""
    ''' <summary>
    ''' BillDate has no initializer; Date is a value type, so it starts at the Date default value
    ''' rather than at Nothing.
    ''' </summary>
    Public Property BillDate() As Date
    Public Property LT_CODE() As String = ""
    Public Property LAB_NO() As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Date stores that type's default value, not a null, so an unset
    ''' received date can't be told apart from that default.
    ''' </summary>
    Public Property HPD_RECVD() As Date = Nothing
    Public Property HPD_REPORTON() As Date = Nothing
    Public Property HPC_HISTORY() As String = ""
    Public Property HPC_CLINICAL() As String = ""
    Public Property HPC_SPECIMEN() As String = ""
    Public Property HPC_MACROSCOPIC() As String = ""
    Public Property HPC_MICROSCOPIC() As String = ""
    Public Property HPC_DIAGNOSIS() As String = ""
    Public Property HPC_SITETAKEN() As String = ""
    Public Property HPC_SLNO() As String = ""
    Public Property HPC_CANCEL() As Char = "N"c ' N Normaml C - Cancel 
    Public Property HPC_DOCTOR() As String = ""
    Public Property HDC_HOSP() As String = ""
    Public Property HDC_ADDITIONAL() As String = ""
    Public Property HDC_COMMENT() As String = ""
    Public Property HDC_COMMENTDETL() As String = ""
    ''' <summary>
    ''' This flag and the following check flags each start as the character N; the class itself does
    ''' not check that later values are valid.
    ''' </summary>
    Public Property TSC_ENTERED() As Char = "N"c
    Public Property HPC_HISCHECK() As Char = "N"c
    Public Property HPC_CLICHECK() As Char = "N"c
    Public Property HPC_SPECHECK() As Char = "N"c
    Public Property HPC_MACCHECK() As Char = "N"c
    Public Property HPC_MICCHECK() As Char = "N"c
    Public Property HPC_DIACHECK() As Char = "N"c
    Public Property HPC_SITCHECK() As Char = "N"c
    Public Property HPC_COMCHECK() As Char = "N"c
    Public Property HPC_CLINICALYCORELATED() As Char = "N"c
    ''' <summary>
    ''' ReturnRemark and ReturnStatus have no initializer, so they read as Nothing until the
    ''' verification check sets them.
    ''' </summary>
    Public Property ReturnRemark() As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus() As String Implements ILabVerificationCheckDTO.ReturnStatus
    Public Property FooterNote() As String = ""
    Public Property HPC_ADDENDUM() As String = ""
    Public Property HPD_COLLECT() As Date = Nothing
    Public Property DoubleCheckDoCode() As String = ""



#End Region


End Class
