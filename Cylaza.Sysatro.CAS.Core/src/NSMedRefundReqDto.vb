''' <summary>
''' Holds one line of a refund request; NSMedRefundReqMastDto collects these in its NsMedReqList.
''' </summary>
Public Class NSMedRefundReqDto
    Public Sub New()
    End Sub
    Public Property ReqQty() As Integer
    Public Property ReqLse() As Integer
    ''' <summary>
    ''' String properties here have no initializer, so they are Nothing until assigned.
    ''' </summary>
    Public Property OU_CODE() As String
    Public Property IT_CODE() As String
    Public Property DOCNO() As String
    Public Property DOCDT() As Date
    Public Property DOCTYPE() As String
    Public Property PRATE() As Double
    Public Property PTYPE() As String
    ''' <summary>
    ''' MRP is a String while PRATE, MRNAMT and SALEPER are Double, so mixing them needs conversion.
    ''' </summary>
    Public Property MRP() As String
    Public Property MTYPE() As String
    Public Property STRIP() As Integer
    Public Property ITC_SLNO() As String
    Public Property BATCHNO() As String
    Public Property EXPDATE() As Date
    Public Property MRNAMT() As Double
    Public Property PACK() As Integer
    Public Property TX_CODE() As String
    Public Property SALEPER() As Double
    Public Property BMC_SLNO() As String
    Public Property AVBQTY() As Integer
    Public Property AVBLSE() As Integer
    Public Property DO_CODE() As String

End Class
