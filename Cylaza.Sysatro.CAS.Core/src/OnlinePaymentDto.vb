''' <summary>
''' Sealed DTO subclass holding one payment record; Amount is Decimal, so values keep exact base-10
''' digits.
''' </summary>
Public NotInheritable Class OnlinePaymentDto
    Inherits DTO

    Public Property OpcKey As String = ""
    Public Property OpdDate As Date
    Public Property TransactionType As String = ""
    Public Property TransactionID As String = ""
    Public Property TransactionInfo As String = ""
    ''' <summary>
    ''' The only String here without an initializer, so it starts as Nothing while the others start
    ''' empty.
    ''' </summary>
    Public Property TransactionFrom As String
    Public Property PortalUser As String = ""
    Public Property MemberSlno As Integer = 0
    Public Property PtNo As String = ""
    Public Property IpNo As String = ""
    Public Property Amount As Decimal
    Public Property PUNSLNO As Integer = 0
    Public Property PgSlno As String = ""


End Class
