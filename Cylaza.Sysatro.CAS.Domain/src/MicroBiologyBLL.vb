''' <summary>
''' Entry point for microbiology specimen lookups and for microbiology and pathology requests. Each
''' method creates a new SqlDataLayer.MicroBiologyDAL and returns its result unchanged.
''' SaveMicroBiorequest takes both a list of request DTOs and a separate DTO. SavPathologyRequest
''' returns an Integer, while the update, fetch and cancel methods take an Integer PACODE that
''' defaults to 0 when omitted. Optional serial and visit numbers are forwarded as empty strings.
''' Search and load methods pass raw filter strings through untouched, so any checking of them
''' happens in the data layer.
''' </summary>
Public Class MicroBiologyBLL

    Public Function GetMicroBiologySpecimens() As DataTable

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.GetMicroBiologySpecimens()

    End Function
    Public Function GetMicroBiologySpecialSpecimens() As DataTable

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.GetMicroBiologySpecialSpecimens()

    End Function

    Public Function GetSpecimens(ByVal PdCode As String, ByVal PatNo As String, ByVal IPNo As String, ByVal PRSLNO As String, Optional ByVal VisitNo As String = "") As DataTable

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.GetSpecimens(PdCode, PatNo, IPNo, PRSLNO, VisitNo)

    End Function

    Public Function SaveMicroBiorequest(ByVal lstMicroBioreq As List(Of Core.MicroBiologyDTO), ByVal MicroBioDTO As Core.MicroBiologyDTO) As Boolean

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.SaveMicroBiorequest(lstMicroBioreq, MicroBioDTO)

    End Function

    Public Function DeleteMicroBiorequest(ByVal PatNo As String, ByVal IPNo As String, ByVal Pdcode As String, Optional ByVal PrSlno As String = "") As Boolean

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.DeleteMicroBiorequest(PatNo, IPNo, Pdcode, PrSlno)

    End Function

    Public Function SavPathologyRequest(ByVal _Pathology As Core.PathologyRequestDto) As Integer

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.SavPathologyRequest(_Pathology)

    End Function

    Public Function UpdatePathologyRequest(ByVal _Pathology As Core.PathologyRequestDto, ByVal PACODE As Integer) As Boolean

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.UpdatePathologyRequest(_Pathology, PACODE)

    End Function

    Public Function GetPathologyRequest(ByVal PatientNo As String, ByVal ipno As String, ByVal Pdcode As String, ByVal docode As String, Optional ByVal PrSlno As String = "", Optional ByVal PACODE As Integer = 0) As DataTable

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL

        Return _MicroBioDAL.GetPathologyRequest(PatientNo, ipno, Pdcode, docode, PrSlno, PACODE)

    End Function

    Public Function CancelPathologyRequest(ByVal PatientNo As String, ByVal ipno As String, ByVal docode As String, ByVal Pdcode As String, Optional ByVal PrSlno As String = "", Optional ByVal PACODE As Integer = 0) As Boolean

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL

        Return _MicroBioDAL.CancelPathologyRequest(PatientNo, ipno, docode, Pdcode, PrSlno, PACODE)

    End Function

    Public Function LoadLabTestRequests(ByVal _filter As String, Optional ByVal Labtype As String = "", Optional ByVal _paTHParam As String = "") As DataTable

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.LoadLabTestRequests(_filter, Labtype, _paTHParam)

    End Function

    Public Function SearchPathologyRequest(ByVal _filter As String) As DataTable

        Dim _MicroBioDAL As New SqlDataLayer.MicroBiologyDAL()

        Return _MicroBioDAL.SearchPathologyRequest(_filter)

    End Function


End Class
