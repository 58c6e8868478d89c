''' <summary>
''' Holds one lead communication record: string codes and a remark, plus three Date values
''' (EditDate, EntDate and FollowUpDt) that keep Date's default until they are set.
''' </summary>
Public NotInheritable  Class LeadCommunicationDto
    Inherits Dto
    Public Property LCC_SLNO() As String
    Public Property LCC_NO() As String
    Public Property LDC_SLNO() As String
    Public Property LSC_CODE() As String
    Public Property EditDate() As Date
    Public Property EntDate() As Date
    Public Property CPC_CODE() As String
    Public Property CRC_CODE() As String
    Public Property US_CODE() As String
    Public Property LCC_REMARK() As String
    Public Property LCC_MHCODE() As String
    Public Property CTC_CODE() As String
    Public Property FollowUpDt() As Date


End Class
