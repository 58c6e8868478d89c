''' <summary>
''' Carries one damage-entry item row as a plain property bag with no base class. Every String
''' property starts as an empty string rather than Nothing, each Date property starts at
''' Date.MinValue, and the Saved and Removed flags start False.
''' </summary>
Public Class DamageItemDto
    Public Property ITC_BATCHNO As String = ""
    Public Property DAN_QTY As String = ""
    Public Property IT_CODE As String = ""
    Public Property OUC_STOCK As String = ""
    Public Property DMC_SLNO As String = ""
    Public Property DMD_DATE As Date
    Public Property DM_NO As String = ""
    Public Property ITC_DOCNO As String = ""
    Public Property ITD_DOCDT As Date
    Public Property ITC_DOCTYPE As String = ""
    ''' <summary>
    ''' ITN_PRATE, ITN_MRP and ITN_ACTMRP are Strings here but Double in DepartmentIssueDto, so
    ''' copying values between the two types needs an explicit conversion.
    ''' </summary>
    Public Property ITN_PRATE As String = ""
    Public Property ITC_PURTYPE As String = ""
    Public Property ITN_MRP As String = ""
    Public Property ITN_ACTMRP As String = ""
    Public Property ITC_MRPTYPE As String = ""
    Public Property ITN_STRIP As String = ""
    Public Property ITC_SLNO As String = ""
    Public Property MCC_STOCKABLE As String = ""
    Public Property MCC_BATCHRQD As String = ""
    Public Property ITD_EXPDATE As Date
    Public Property DAN_QOH As String = ""
    Public Property DAN_AMOUNT As String = ""
    Public Property DMC_CANCEL As String = ""
    Public Property SU_CODE As String = ""
    Public Property ITN_PACK As String = ""
    Public Property TX_CODE As String = ""
    Public Property TXN_SALPER As String = ""
    Public Property Saved As Boolean
    Public Property Removed As Boolean
    Public Property Reason_Delete As String = ""
    Public Property ST_CODE As String = ""
    Public Property US_CODE As String = ""
    Public Property MH_CODE As String = ""

End Class
