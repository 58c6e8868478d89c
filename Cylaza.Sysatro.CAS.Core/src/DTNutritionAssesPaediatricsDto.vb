''' <summary>
''' Holds one paediatric nutrition assessment as plain auto-properties with no logic. It extends
''' DTO, so it also carries UserCode and MultiHospitalCode, which stay Nothing until set. Every
''' string declared here starts as an empty string rather than Nothing. Every measurement is an
''' Integer starting at 0, so an unset measurement cannot be told apart from a real zero.
''' NutritionDATETIME has no initialiser and stays DateTime.MinValue until it is assigned.
''' </summary>
Public Class DTNutritionAssesPaediatricsDto
    Inherits DTO

    Property DNN_CODE As String = ""
    Property NutritionDATETIME As DateTime
    Property VSC_SLNO As String = ""
    Property PT_NO As String = ""
    Property IP_NO As String = ""

    Property DO_CODE As String = ""
    Property US_CODE As String = ""
    Property HEADCIRC As Integer = 0
    Property MIDUPARMCIRC As Integer = 0
    Property WEIGHT As Integer = 0

    Property WEIGHTFORHEIGHT As Integer = 0
    Property WEIGHTFORHEIGHTWASTING As String = ""
    Property HEIGHT As Integer = 0
    Property HEIGHTFORAGE As Integer = 0
    Property HEIGHTFORAGESTUNTING As String = ""

    Property CHEWORSWALLOWDIFF As String = ""
    Property ORALNPOIVINATKE As String = ""
    Property TPNPPNTUBEFEED As String = ""

    Property LOSSAPPETITE As String = ""
    Property NAUSEA As String = ""
    Property VOMITING As String = ""
    Property DIARRHOEA As String = ""
    Property MALNUTRITION As String = ""

    Property SEPSIS As String = ""
    Property DISORDERS As String = ""
    Property DYSPHAGIA As String = ""
    Property JUVENILEDIABETES As String = ""

    Property OBESITY As String = ""
    Property OTHERDIAGNOSIS As String = ""
    Property SURGINTERVENTION As String = ""
    Property DROOLINGSALIVA As String = ""
    Property LACTOINTOLERENCE As String = ""
    Property FOODPREFER As String = ""
    Property FOODPREFEROTHER As String = ""
    Property DIETPRESCRIBED As String = ""
    Property MH_CODE As String = ""
    Property DNC_STATUS As String = ""

End Class
