''' <summary>
''' Sealed container pairing single header values with a list of IpNurseAssesPain rows; it does not
''' derive from DTO.
''' </summary>
Public NotInheritable Class NsipassessmentDto

    Public Property Ho_code As String
    Public Property PageMode As Integer = 0

    Public Property PatientNo As String = ""
    Public Property DocCode As String
    Public Property UserCode As String = ""
    Public Property IpNo As String
    Public Property ipnSlno As Integer
    Public Property IpnCnt As String
    Public Property Pain As String
    Public Property PAIN_SCORE As String
    ''' <summary>
    ''' Each instance builds its own empty list, so callers can Add without a null check.
    ''' </summary>
    Public Property LstIpNursePain As List(Of IpNurseAssesPain) = New List(Of IpNurseAssesPain)()


End Class
