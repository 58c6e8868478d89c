' Passes patient file saving, loading, scanned-file-path lookup, deletion, NS case sheets and DS
' patient details straight to the SQL data layer, without checking or altering any argument. No
' DAL instance outlives a call, so the methods can be called in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Holds no fields. Each method builds a new PatientFileDAL and returns its result unchanged.
''' </summary>
Public Class PatientFileBLL
    Public Function Save(ByVal _PatientFileDto As PatientFileDto) As Boolean
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.Save(_PatientFileDto)
    End Function
    ''' <summary>
    ''' PHYSLNO defaults to an empty string and is forwarded as is, so a caller that omits it relies
    ''' on how the data layer treats an empty value.
    ''' </summary>
    Public Function Loadfile(ByVal PatientNo As String, Optional ByVal PHYSLNO As String = "") As DataTable
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.Loadfile(PatientNo, PHYSLNO)
    End Function
    Public Function GetScannedFilePath(ByVal PtNo As String) As DataTable
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.GetScannedFilePath(PtNo)
    End Function
    ''' <summary>
    ''' With no declared return type, the data layer's result comes back typed as Object, so callers
    ''' must cast it themselves.
    ''' </summary>
    Public Function DeletePatientFile(ByVal FileId As String, Optional ByVal PtNo As String = "")
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.DeletePatientFile(FileId, PtNo)
    End Function
    Public Function SaveNSCaseSheet(ByVal _PatientFileDto As PatientFileDto) As Boolean
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.SaveNSCaseSheet(_PatientFileDto)
    End Function
    Public Function LoadNSCaseSheet(ByVal PatientNo As String) As DataTable
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.LoadNSCaseSheet(PatientNo)
    End Function

    ''' <summary>
    ''' ip_no is required, while CVSLno and TrSlno default to empty strings and are forwarded in
    ''' that order.
    ''' </summary>
    Public Function SaveDSPatientDetails(ByVal _PatientFileDto As PatientFileDto, ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "") As Boolean
        Dim _PatientfileDAL As New PatientFileDAL
        Return _PatientfileDAL.SaveDSPatientDetails(_PatientFileDto, ip_no, CVSLno, TrSlno)
    End Function
End Class
