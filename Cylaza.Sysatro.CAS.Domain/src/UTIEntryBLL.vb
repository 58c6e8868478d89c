' Passes UTI form requests straight through to UTIEntryDAL: mapping procedures, saving a form
' entry with its list of detail rows, and loading previous entries, antibiotic entries, diagnoses
' and mapped procedure results for a patient and IP number. Each method builds a fresh UTIEntryDAL
' and returns its result unchanged. No state is kept between calls, and any check or exception
' comes from the data layer.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class UTIEntryBLL

    Public Function InsertMappedProcedures(ByVal _procMapDto As UTIProcedureMapDTO) As Boolean
        Dim hUALDal As New UTIEntryDAL
        Return hUALDal.InsertMappedProcedures(_procMapDto)
    End Function

    Public Function LoadMappedProcedures() As DataTable
        Dim hUALDal As New UTIEntryDAL
        Return hUALDal.LoadMappedProcedures()
    End Function
    ''' <summary>
    ''' Hands the single entry DTO and the list of DTOs to the DAL together in one call. Nothing
    ''' here checks the list or pairs it with the single entry.
    ''' </summary>
    Public Function SaveUTIFormEntry(ByVal _UTIEntryDto As UTIEntryDTO, ByVal _UTIEntrylistDto As List(Of UTIEntryDTO)) As Boolean
        Dim hUTIDAL As New UTIEntryDAL
        Return hUTIDAL.SaveUTIFormEntry(_UTIEntryDto, _UTIEntrylistDto)
    End Function
    Public Function LoadUTIMaxSlno(ByVal PtNo As String, IpNo As String, DoCode As String) As String
        Dim hUTIDAL As New UTIEntryDAL
        Return hUTIDAL.LoadUTIMaxSlno(PtNo, IpNo, DoCode)
    End Function
    ''' <summary>
    ''' NewPageMode defaults to an empty string when omitted and is forwarded unchanged.
    ''' LoadPrevUTIAntibioEntry below treats it the same way.
    ''' </summary>
    Public Function LoadPrevUTIEntryView(ByVal PtNo As String, IpNo As String, DoCode As String, Optional ByVal NewPageMode As String = "") As Data.DataTable
        Dim hUTIDAL As New UTIEntryDAL
        Return hUTIDAL.LoadPrevUTIEntryView(PtNo, IpNo, DoCode, NewPageMode)
    End Function
    Public Function LoadPrevUTIAntibioEntry(ByVal PtNo As String, IpNo As String, DoCode As String, Optional ByVal NewPageMode As String = "") As Data.DataTable
        Dim hUTIDAL As New UTIEntryDAL
        Return hUTIDAL.LoadPrevUTIAntibioEntry(PtNo, IpNo, DoCode, NewPageMode)
    End Function
    Public Function LoadPreviousDiagnosis(ByVal PtNo As String, IpNo As String) As Data.DataTable
        Dim hUTIDAL As New UTIEntryDAL
        Return hUTIDAL.LoadPreviousDiagnosis(PtNo, IpNo)
    End Function
    Public Function LoadMappedProcedureResults(ByVal PtNo As String, IpNo As String) As Data.DataTable
        Dim hUTIDAL As New UTIEntryDAL
        Return hUTIDAL.LoadMappedProcedureResults(PtNo, IpNo)
    End Function
End Class
