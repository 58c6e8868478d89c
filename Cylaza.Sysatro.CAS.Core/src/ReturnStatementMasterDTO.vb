''' <summary>
''' Header record for one statement, holding its identifying codes, dates and four amount totals as
''' settable properties.
''' </summary>
Public Class ReturnStatementMasterDTO
    ''' <summary>
    ''' SuCode, RefNo, CrSlno, CrNo and CrcFinYear have no initializer, so they stay Nothing until
    ''' set, unlike the empty-string fields.
    ''' </summary>
    Public Property SuCode As String
    Public Property RefNo As String
    Public Property BillDate As DateTime
    Public Property Remark As String = ""

    Public Property CrSlno As String
    Public Property CrNo As String

    Public Property CrDate As DateTime

    Public Property CrAmount As Decimal = 0.0
    Public Property CrRepAmount As Decimal = 0.0
    Public Property CrRejAmount As Decimal = 0.0
    Public Property CrOtherAmount As Decimal = 0.0

    Public Property CrcCancel As Char = "N"

    Public Property CrcFinYear As String
    Public Property usCode As String = ""
    Public Property StCode As String = ""
    Public Property MhCode As String = ""

End Class
