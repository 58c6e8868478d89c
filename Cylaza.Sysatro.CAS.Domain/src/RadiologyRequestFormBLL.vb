' Forwards radiology request form calls to RadiologyRequestFormDAL and adds no checks or
' transformations of its own. Each method builds a fresh data-layer object, makes one call with
' its arguments unchanged and returns that call's result. No state is shared between calls, so
' they can be made in any order.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class RadiologyRequestFormBLL

    ''' <summary>
    ''' If slno is left out, an empty string goes to the data layer rather than no argument. The
    ''' data layer decides how an empty value narrows the lookup.
    ''' </summary>
    Public Function GetSavedPatientRadiologyRequest(ByVal PtNo As String, ByVal vscSlno As String, Optional ByVal slno As String = "") As DataTable

        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.GetSavedPatientRadiologyRequest(PtNo, vscSlno, slno)

    End Function


    Public Function GetPatientOpConsult(ByVal ptno As String, ByVal VscSlno As String, ByVal DoCode As String) As DataTable

        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.GetPatientOpConsult(ptno, VscSlno, DoCode)

    End Function
    Public Function GetSavedRadiologyTestsForPatient(ByVal ptno As String, ByVal VscSlno As String, Optional ByVal slno As String = "") As DataTable

        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.GetSavedRadiologyTestsForPatient(ptno, VscSlno, slno)

    End Function
    ''' <summary>
    ''' The Boolean success flag comes straight from the data layer. Nothing here catches
    ''' exceptions, so a failed save reaches the caller as whatever the data layer raises.
    ''' </summary>
    Public Function SaveRequest(_RadioReqFrmDto As RadiologyRequestFormDto) As Boolean
        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.SaveRequest(_RadioReqFrmDto)
    End Function
    Public Function GetInvestigationRadiology(ByVal ptno As String, ByVal VscSlno As String, ByVal DoCode As String) As DataTable

        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.GetInvestigationRadiology(ptno, VscSlno, DoCode)

    End Function
    ''' <summary>
    ''' An omitted filter is passed on as an empty string.
    ''' </summary>
    Public Function GetDistinctTechnisionName(Optional _filter As String = "") As DataTable

        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.GetDistinctTechnisionName(_filter)

    End Function

    ''' <summary>
    ''' The date of birth comes back as the string the data layer produces; nothing here parses it
    ''' into a date.
    ''' </summary>
    Public Function GetPatientDOB(ByVal PtNo As String) As String

        Dim RadiologyDAL As New RadiologyRequestFormDAL()
        Return RadiologyDAL.GetPatientDOB(PtNo)

    End Function
End Class
