''' <summary>
''' Holds one semen analysis report. HideResult and ProvisionalResult implement ICommondata, and
''' ReturnRemark and ReturnStatus implement ILabVerificationCheckDTO, so code that works through
''' either interface reads and writes these same values. Most readings come as value, normal range
''' and unit string triples, such as PusCellsCount, PusCellsNormal and PusCellsUnit. The actively,
''' sluggishly and non-motile first and second hour values are Double, but the moderately motile
''' pair are strings. Most strings start empty, but every property from BillNo on has no
''' initializer, so each starts as Nothing until it is set.
''' </summary>
Public Class SemenAnalysisDto
    Inherits DTO
    Implements ICommondata
    Implements Cylaza.Sysatro.CAS.Core.ILabVerificationCheckDTO


    Public Property AbnormalFormValue As String = ""
    Public Property AbnormalFormRange As String = ""
    Public Property AbsoluteSpermCount As String = ""
    Public Property AbsoluteSpermNormal As String = ""
    Public Property AbsoluteSpermUnit As String = ""
    Public Property ActivelyMotileFirstHR As Double
    Public Property ActivelyMotileSecondHR As Double
    Public Property ApproxSpermCount As String = ""
    Public Property ApproxSpermNormal As String = ""
    Public Property ApproxSpermUnit As String = ""
    Public Property ClinicDetails As String = ""
    Public Property Colour As String = ""
    Public Property DoubleHead As String = ""
    Public Property EpithCellsCount As String = ""
    Public Property EpithCellsNormal As String = ""
    Public Property EpithCellsUnit As String = ""
    Public Property FructEstimationCount As String = ""
    Public Property FructEstimationNormal As String = ""
    Public Property GiantHead As String = ""
    Public Property ImmatureCellsCount As String = ""
    Public Property Liquification As String = ""
    Public Property LongBifidTail As String = ""
    Public Property LongNeck As String = ""
    Public Property MicroHead As String = ""
    Public Property NonMotileFirstHR As Double
    Public Property NonMotileSecondHR As Double
    Public Property NormalFormsValue As String = ""
    Public Property NormalFormsRange As String = ""
    Public Property Odour As String = ""
    Public Property ParasitesCount As String = ""
    Public Property ParasitesNormal As String = ""
    Public Property ParasitesUnit As String = ""
    Public Property ProvisionalDiagnosis As String = ""
    Public Property PusCellsCount As String = ""
    Public Property PusCellsNormal As String = ""
    Public Property PusCellsUnit As String = ""
    Public Property RBCsCount As String = ""
    Public Property RBCsNormal As String = ""
    Public Property RBCsUnit As String = ""
    Public Property Reaction As String = ""
    Public Property SluggishlyMotileFirstHR As Double
    Public Property SluggishlyMotileSecondHR As Double
    Public Property CollectedDateTime As System.DateTime = Nothing
    Public Property Comments As String = ""
    Public Property EntryDate As System.DateTime = Nothing
    Public Property ExaminedDateTime As System.DateTime = Nothing
    Public Property SerialNo As String = ""
    Public Property Viscosity As String = ""
    Public Property Volume As String = ""
    Public Property SAC_OVAL As String = ""
    Public Property SAC_OVALRANGE As String = ""
    Public Property SAC_ROUND As String = ""
    Public Property SAC_ROUNDRANGE As String = ""
    Public Property SAC_DOUBLE As String = ""
    Public Property SAC_TAPERING As String = ""
    Public Property SAC_RUDIMENTARY As String = ""
    Public Property SAC_SPERMAUG As String = ""
    Public Property SAC_SPERMAUGNORMAL As String = ""
    Public Property ModeratelyMotileFirstHR As String = ""
    Public Property ModeratelyMotileSecondHR As String = ""
    Public Property BillNo As String
    Public Property BmcCnt As String
    Public Property EntryDone As String
    Public Property HideResult As String Implements ICommondata.HideResult
    Public Property OuCode As String
    Public Property PdCode As String
    Public Property PdSubCode As String
    Public Property ProvisionalResult As String Implements ICommondata.ProvisionalResult
    Public Property ReturnRemark As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus As String Implements ILabVerificationCheckDTO.ReturnStatus
End Class
