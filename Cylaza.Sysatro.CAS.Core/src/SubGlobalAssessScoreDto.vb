''' <summary>
''' Carries an assessment record as public fields, not properties, with seven Integer SAN_ scores
''' that each start at 0. IP_NO and VSC_SLNO start as "", while the other String fields start as
''' Nothing.
''' </summary>
Public Class SubGlobalAssessScoreDto
    Inherits DTO
    Public IP_NO As String = ""
    Public PT_No As String
    Public Do_Code As String
    Public VSC_SLNO As String = ""
    Public US_Code As String
    Public sac_slno As String
    Public sac_date As DateTime
    Public SAD_EDDate As DateTime
    Public mh_code As String
    Public SAN_WEIGHTCHANGE As Integer = 0
    Public SAN_CHANGEFOOD As Integer = 0
    Public SAN_GISYMPTOM As Integer = 0
    Public SAN_FUNCSTATUS As Integer = 0
    Public SAN_DISEASESTATE As Integer = 0
    Public SAN_LOSSOFSUBFAT As Integer = 0
    Public SAN_PRESENCEOEDEMA As Integer = 0
End Class
