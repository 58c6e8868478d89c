''' <summary>
''' Ticket record holding many code fields, the caller's name, gender and mobile, a subject and
''' detail, and cancellation data. Age is split into years, months and days, each defaulting to 0.
''' The three Date fields default to Date.MinValue. AgentUserCode and CA_SLNO start as empty
''' strings. CA_SLNO is a String here but an Integer in crmTicketAttachments, so matching the two
''' needs a conversion.
''' </summary>
Public Class CrmTickets
    Public Property CT_SLNO As String
    Public Property MH_CODE As String
    Public Property SA_CODE As String
    Public Property PT_NO As String
    Public Property CTC_NAME As String
    Public Property CTC_GENDER As String
    Public Property CTC_MOBILE As String
    Public Property IS_CODE As String
    Public Property DO_CODE As String
    Public Property CTD_LASTVISITDATE As Date = Nothing
    Public Property CR_CODE As String
    Public Property SG_CODE As Integer
    Public Property GR_CODE As Integer
    Public Property PFOP_SLNO As Integer
    Public Property CP_CODE As String
    Public Property US_CODE As String
    Public Property TSC_ID As String
    Public Property TSC_SUBJECT As String
    Public Property TSC_DETAIL As String
    Public Property TSC_CANCEL As String
    Public Property TSC_CANCELLUSCODE As String
    Public Property TSD_CANELDATE As Date = Nothing
    Public Property TSD_DATE As Date = Nothing
    Public Property AgentUserCode As String = ""
    Public Property YearAge As Integer = 0
    Public Property MonthAge As Integer = 0
    Public Property DayAge As Integer = 0
    Public Property CA_SLNO As String = ""
End Class
