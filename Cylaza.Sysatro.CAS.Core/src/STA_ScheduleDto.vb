''' <summary>
''' One medicine of an admission as the drug schedule screens handle it: the prescribed item, its
''' schedule serial (PDC_SLNO) once scheduled, and the dose and frequency it is given by.
''' </summary>
Public Class STA_ScheduleDto
    Inherits DTO
    Public Property IpNo As String = ""
    Public Property PtNo As String = ""
    Public Property PdcSlno As String = ""
    Public Property ItemCode As String = ""
    ''' <summary>
    ''' EMN_CODE of an external medicine; 0 for a stocked item (ItemCode).
    ''' </summary>
    Public Property ExtMedCode As Long
    Public Property FreqCode As String = ""
    Public Property DsCode As String = ""
    Public Property Dose As Double
    Public Property DosageDesc As String = ""
    Public Property RouteCode As String = ""
    Public Property PeriodType As String = ""
    Public Property DoCode As String = ""
    Public Property OpnKey As Long
End Class
