' Routes visit work from the web layer to VisitDAL: loading and saving visits, generating tokens
' and checking token blocks, observation marking, donor flags, closing reasons and user lookups.
' SaveVisit is the one path with processing of its own: it passes the visit and patient DTOs
' through ValidateDto before the DAL sees them. All other methods create a VisitDAL per call and
' return its result unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web

Public Class VisitBLL

    Public Function GetVisit(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal ObservationVal As String = "") As VisitDto
        Dim hVisitDAL As New VisitDAL
        ' Only the exact value "Y" is passed on. Anything else, such as "N" or a lowercase "y", is
        ' replaced by an empty string before the DAL call.
        If ObservationVal = "Y" Then
            Return hVisitDAL.GetVisit(VisitSlNo, PatientNo, DoctorCode, ObservationVal)
        Else
            Return hVisitDAL.GetVisit(VisitSlNo, PatientNo, DoctorCode, "")
        End If
    End Function

    Public Function SaveVisit(ByVal _visitDto As VisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As PatientDto, Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal _from As String = "") As Boolean
        Dim hVistDal As New VisitDAL
        ' Both DTOs are rewritten in place before saving. _insuranceDto and _from are forwarded
        ' untouched and do not pass through ValidateDto.
        _visitDto = ValidateDto(_visitDto)
        _patientDto = ValidateDto(_patientDto)
        Return hVistDal.SaveVisit(_visitDto, NewRegistration, _patientDto, _insuranceDto, _from)
    End Function
    ''' <summary>
    ''' Uses reflection to walk every public property of the object's runtime type and rewrites each
    ''' readable String property. Nothing becomes an empty string, and each single quote is doubled,
    ''' so it's becomes it''s. Properties of other types are left alone. The same instance is
    ''' changed and returned, so the caller's object is altered too. Running it twice doubles the
    ''' quotes again: it''s becomes it''''s.
    ''' </summary>
    Private Function ValidateDto(ByVal _dto As DTO) As DTO
        For Each pInfo As System.Reflection.PropertyInfo In _dto.GetType.GetProperties
            If pInfo.CanRead AndAlso pInfo.PropertyType Is GetType(String) Then
                If IsNothing(pInfo.GetValue(_dto, Nothing)) Then
                    pInfo.SetValue(_dto, "", Nothing)
                Else
                    pInfo.SetValue(_dto, pInfo.GetValue(_dto, Nothing).ToString().Replace("'", "''"), Nothing)
                End If
            End If
        Next
        Return _dto
    End Function

    Public Function GetVisitTypeForRegistration(Optional ByVal searchVal As String = "", Optional ByVal right As String = "") As DataTable
        Dim hDal As New VisitDAL
        Return hDal.GetVisitTypeForRegistration(searchVal, right)
    End Function

    Public Function GenerateToken(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal mhCode As String) As DataTable
        Dim hDal As New VisitDAL
        Return hDal.GenerateToken(visitDate, doCode, sessionCode, mhCode)
    End Function

    Public Function CheckTokenBlock(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal tokenNo As String, ByVal ptNo As String, ByVal mhCode As String, Optional ByVal bPriorityCheck As Boolean = False) As DataTable
        Dim hDal As New VisitDAL
        Return hDal.CheckTokenBlock(visitDate, doCode, sessionCode, tokenNo, ptNo, mhCode, bPriorityCheck)
    End Function
    Public Function CAObservationMarkingSave(ByVal VisitNo As String, ByVal DocCode As String, ByVal PtNo As String, ByVal VisitDate As Date, ByVal BedCode As String, ByVal BedCodeIP As String, ByVal RoomCode As String, ByVal HospCode As String, ByVal UserCode As String) As String
        Dim hDal As New VisitDAL
        Return hDal.CAObservationMarkingSave(VisitNo, DocCode, PtNo, VisitDate, BedCode, BedCodeIP, RoomCode, HospCode, UserCode)

    End Function

    Public Function SetPatientAsDonor(ByVal VisitNo As String, ByVal DoCode As String, Optional ByVal sDonor As String = "") As Boolean
        Dim hDal As New VisitDAL
        Return hDal.SetDonor(VisitNo, DoCode, sDonor)
    End Function
    Public Function GetClosingReason(Optional ByVal sFilter As String = "") As DataTable
        Dim hDal As New VisitDAL
        Return hDal.GetClosingReason(sFilter)
    End Function
    Public Function GetUser(ByVal Sword As String, ByVal MhCode As String, Optional ByVal sFilter As String = "") As Data.DataTable
        Dim hDal As New VisitDAL
        Return hDal.GetUser(Sword, MhCode, sFilter)
    End Function

End Class
