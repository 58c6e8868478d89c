''' <summary>
''' Groups a request header with its lines: NsMedReqList holds NSMedRefundReqDto items and stays
''' Nothing until a caller assigns a list.
''' </summary>
Public Class NSMedRefundReqMastDto

    Public Property PT_NO() As String
    Public Property IPNO() As String
    Public Property Pattype() As String
    Public Property DO_CODE() As String
    Public Property US_CODE() As String
    Public Property OU_CODE() As String
    Public Property NsMedReqList() As IList(Of NSMedRefundReqDto)
    Public Property ReqBy() As String
    Public Property PH_CODE() As String
    Public Property BD_CODE() As String
    Public Property NETAMT() As Double
    ''' <summary>
    ''' The only String here given an initial value; the others start as Nothing.
    ''' </summary>
    Public Property Remarks() As String = ""

End Class
