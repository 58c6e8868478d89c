''' <summary>
''' Carries payment data through the program as six plain classes of public fields with no
''' behaviour. No code here maps one class to another, so callers copy fields across themselves. The
''' amount changes type on the way: it is a Decimal in PGInfo, a String in MobAppPaymentInfo, and a
''' Double in PaymentInfo and PaymentResponseInfo.
''' </summary>
Public Class PGInfo
    Public Amount As Decimal
    Public OrderId As String = ""
    Public TransactionType As String = ""
    Public TransactionFrom As String = ""
    Public GatewayId As String = ""
    Public HoCode As String = ""
    ''' <summary>
    ''' PayStatus starts False, so a new instance reports False until a caller sets it.
    ''' </summary>
    Public PayStatus As Boolean = False
    Public RegFee As Double = 0
    Public ConsFee As Double = 0
    Public DoCode As String = ""
    Public SessionCode As String = ""
    Public HoName As String = ""
    Public Token As String = ""
    Public PatientName As String = ""
    Public DocName As String = ""
End Class
''' <summary>
''' Most fields here have no initializer and start as Nothing. Only Mobile, Email, Token, DoCode and
''' SessionCode start empty, and RegFee and ConsFee start at 0. Because amount is a String, it has
''' to be parsed before any arithmetic.
''' </summary>
Public Class MobAppPaymentInfo
    Public userId As Int32
    Public memberId As String
    Public amount As String
    Public bookingId As String
    Public authToken As String
    Public hospitalCode As String
    Public appointmentDate As String
    Public bookingDisplayId As String
    Public transactionId As String
    Public transactionType As String
    Public Name As String
    Public PtNo As String
    Public Mobile As String = ""
    Public Email As String = ""
    Public Token As String = ""
    Public RegFee As Double = 0
    Public ConsFee As Double = 0
    Public DoCode As String = ""
    Public SessionCode As String = ""
End Class
Public Class PaymentInfo
    Public userId As Int32
    Public memberId As String = ""
    Public PatientId As String = ""
    Public Name As String = ""
    Public MobileNo As String = ""
    Public Email As String = ""
    Public amount As Double
    ''' <summary>
    ''' TranscationType is spelled as it stands here and in PaymentResponseInfo, and callers bind to
    ''' that exact public name.
    ''' </summary>
    Public TranscationType As String = ""
    Public OrderId As String = ""
    Public hospitalCode As String = ""
    Public OrderInfo1 As String = ""
    Public OrderInfo2 As String = ""
    Public OrderInfo3 As String = ""
    Public OrderDisplayId As String = ""
    Public TransactionChannel As String = ""
    Public RegFee As Double = 0
    Public ConsFee As Double = 0
    Public DoCode As String = ""
    Public SessionCode As String = ""
End Class
Public Class PaymentResponseInfo
    Public amount As Double
    Public TranscationType As String = ""
    Public OrderId As String = ""
    Public hospitalCode As String = ""
    Public OrderInfo1 As String = ""
    Public OrderInfo2 As String = ""
    Public OrderInfo3 As String = ""
    Public OrderDisplayId As String = ""
    Public ResponseMessage As String = ""
    Public ResponseTitle As String = ""
    Public ResponseStatus As Boolean
    Public PGTransactionId As String = ""
    Public PGReceiptNo As String = ""
    Public TransactionChannel As String = ""
End Class
''' <summary>
''' Every field starts as an empty string, so an entry read before it is filled gives empty URLs and
''' keys rather than Nothing.
''' </summary>
Public Class PayGatewayDto
    Public MerchantID As String = ""
    Public AccessCode As String = ""
    Public FailureUrl As String = ""
    Public SuccessUrl As String = ""
    Public HashKey As String = ""
    Public PostUrl As String = ""
    Public ServiceProvider As String = ""
    Public GatewayID As String = ""
    Public EncryptionKey As String = ""
    Public OrderStatusUrl As String = ""
End Class

''' <summary>
''' transactionId has no initializer and reads Nothing until assigned.
''' </summary>
Public Class PaymentSuccess
    Public transactionId As String
End Class
