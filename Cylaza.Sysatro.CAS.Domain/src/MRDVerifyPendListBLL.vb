' Returns the verify-pending list from MRDVerifyPendListDAL: PatType is required, the patient
' number defaults to "", and both request dates default to Nothing, which for Date is
' DateTime.MinValue.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region
Public Class MRDVerifyPendListBLL

#Region "Get Verify Pending Details"

    Function GetVerifyPendList(ByVal PatType As String, Optional ByVal PatientNo As String = "", Optional ByVal ReqFromDate As Date = Nothing, Optional ByVal ReqToDate As Date = Nothing) As DataTable

        Dim BlockPatientDAL As MRDVerifyPendListDAL = New MRDVerifyPendListDAL()

        Return BlockPatientDAL.GetVerifyPendList(PatType, PatientNo, ReqFromDate, ReqToDate)

    End Function

#End Region

End Class
