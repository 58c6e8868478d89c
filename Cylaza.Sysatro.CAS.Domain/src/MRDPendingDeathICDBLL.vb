' Returns the pending death list from MRDPendingDeathICDDAL, passing an optional code that
' defaults to an empty string.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

Public Class MRDPendingDeathICDBLL

#Region "Get Pending Death Details"
    Function GetpendingDeathList(Optional ByVal _mhCode As String = "") As DataTable

        Dim PendingdeathDAL As MRDPendingDeathICDDAL = New MRDPendingDeathICDDAL()
        Return PendingdeathDAL.GetpendingDeathList(_mhCode)

    End Function
#End Region

End Class
