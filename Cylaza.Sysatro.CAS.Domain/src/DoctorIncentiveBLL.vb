' Thin business layer for doctor incentive work: listing bills, reading bill details and updating
' doctor share amounts. Each method creates a new DoctorIncentiveDAL for one call and returns its
' result unchanged, with no checks here. Filters arrive as a Dictionary of string pairs plus a
' type string, and updates arrive as lists of DoctorShareDto.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class DoctorIncentiveBLL
    Public Function GetBillsForIncentiveEdit(ByVal dicFilter As Dictionary(Of String, String), ByVal sType As String) As DataTable
        Return New DoctorIncentiveDAL().GetBillsForIncentiveEdit(dicFilter, sType)
    End Function
    Public Function GetBillDetailsForIncentiveEdit(ByVal billSlno As String, ByVal sType As String) As DataTable
        Return New DoctorIncentiveDAL().GetBillDetailsForIncentiveEdit(billSlno, sType)
    End Function

    Public Function UpdateDoctorShareAmount(ByVal _ListDoctorShare As List(Of DoctorShareDto)) As Boolean
        Return New DoctorIncentiveDAL().UpdateDoctorShareAmount(_ListDoctorShare)
    End Function
    Public Function GetDoctors(ByVal mhCode As String, Optional ByVal sWord As String = "", Optional ByVal sRad As String = "") As DataTable
        Return New DoctorIncentiveDAL().GetDoctors(mhCode, sWord, sRad)
    End Function
    Public Function DoctorIncentiveUpdation(ByVal _docList As List(Of DoctorShareDto), ByVal Fdate As DateTime, ByVal Tdate As DateTime, Optional ByVal sRad As String = "") As Boolean
        ' Fdate and Tdate are DateTime values, so any time part is passed on as well; sRad
        ' defaults to empty.
        Return New DoctorIncentiveDAL().DoctorIncentiveUpdation(_docList, Fdate, Tdate, sRad)
    End Function
End Class
