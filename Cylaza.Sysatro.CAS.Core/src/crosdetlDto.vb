''' <summary>
''' Holds five String fields for one entry of VisitDto.crdetllist, each starting as an empty string.
''' </summary>
Public NotInheritable Class crosdetlDto

    Public Property CCDC_SLNO() As String = ""
    Public Property CCDC_DOCODE() As String = ""
    Public Property CCDC_CODE() As String = ""
    Public Property CCDN_CRCONSULT() As String = ""
    Public Property CRC_MHCODE() As String = ""

End Class
