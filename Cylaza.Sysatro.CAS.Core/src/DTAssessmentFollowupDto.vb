''' <summary>
''' Public fields carry one record of follow-up values between layers, with no logic of their own.
''' IPNO and VSCSLNO start as empty strings, the other strings start as Nothing, and the two Date
''' fields start at Date's default value. DFNWEIGHT, DFNHEIGHT and DFNBMI are held as text, so
''' nothing here parses or computes them.
''' </summary>
Public Class DTAssessmentFollowupDto
    Inherits DTO
    Public IPNO As String = ""
    Public PTNo As String
    Public DoCode As String
    Public VSCSLNO As String = ""
    Public USCode As String
    Public mhCode As String
    Public DfcSLNO As String
    Public DFNWEIGHT As String
    Public DFNHEIGHT As String
    Public DFNBMI As String
    Public DFDEDDATE As Date
    Public DFNPROTREQ As String
    Public DFNTEE As String
    Public DFCTEE As String
    Public DFDDATETIME As Date
    Public DFCDIETPRESC As String
    Public DFCDIETINTAKE As String

End Class
