''' <summary>
''' Plain property containers for ICU chart data, with no behaviour of their own. Each entry class
''' carries the same key fields: an admission number, doctor code, a date plus a separate time
''' value, patient number and user code. These are followed by the class's own chart values and a
''' serial number. The sum class keeps only the admission number and date, with fields named as
''' sums. String properties have no initializer, so they stay Nothing until assigned.
''' </summary>
Public Class ICUIntakeOutputDto

    Public Property IP_NO As String
    Public Property DO_CODE As String
    Public Property ICD_DATE As Date
    ''' <summary>
    ''' Typed Date like ICD_DATE, so the time of day travels inside a full Date value.
    ''' </summary>
    Public Property ICD_TIME As Date
    Public Property INOthCode As String
    Public Property InOthValue As Decimal
    Public Property Urine As Decimal
    Public Property OutOthCode As String
    Public Property OutOthValue As Decimal
    Public Property Nasogastric As Decimal
    Public Property PT_NO As String
    Public Property US_CODE As String
    Public Property InSlNO As String

End Class

Public Class ICUInOutSumDto

    Public Property IP_NO As String
    Public Property ICD_DATE As Date
    ''' <summary>
    ''' The other-intake and other-output sums are String, while the urine and nasogastric sums are
    ''' Decimal.
    ''' </summary>
    Public Property INOthSum As String
    Public Property UrineSum As Decimal
    Public Property OutOthSum As String
    Public Property NasogastricSum As Decimal
    Public Property SlNO As String


End Class

Public Class ICUSoftDietdto
    Public Property IP_NO As String
    Public Property DO_CODE As String
    Public Property ICD_DATE As Date
    Public Property ICD_TIME As Date
    Public Property SpProcedure As String
    Public Property StatOrders As String
    Public Property SoftDiet As String
    Public Property PT_NO As String
    Public Property US_CODE As String
    Public Property ChartSLNO As String


End Class
Public Class ICUETTdto
    Public Property IP_NO As String
    Public Property DO_CODE As String
    Public Property ICD_DATE As Date
    Public Property ICD_TIME As Date
    Public Property EttSize As Decimal
    Public Property CVPLineSite As String
    Public Property FoleysCath As String
    Public Property ETTDay As String
    Public Property CVPLineDay As String
    Public Property FoleysCathDay As String
    Public Property PacingCath As String
    Public Property ArtLineSite As String
    Public Property PacingCathDay As String
    ''' <summary>
    ''' Day values here are String, unlike the Decimal EttSize.
    ''' </summary>
    Public Property ArtLineDay As String

    Public Property PT_NO As String
    Public Property US_CODE As String
    Public Property ChartSLNO As String

End Class
Public Class ICUClinicalConditiondto
    Public Property IP_NO As String
    Public Property DO_CODE As String
    Public Property ICD_DATE As Date
    Public Property ICD_TIME As Date
    Public Property Condition As String
    Public Property Morning As String
    Public Property Afternoon As String
    Public Property Night As String
    Public Property PT_NO As String
    Public Property US_CODE As String
    Public Property ChartSLNO As String
End Class
