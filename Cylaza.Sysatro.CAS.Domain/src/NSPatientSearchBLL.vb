' Forwards patient search, visit and doctor lookups, discount checks and updates, and credit limit
' reads to NSPatientSearchDAL, creating a new DAL object in every method. The BLL adds no logic:
' arguments go through unchanged and results come back as the DAL returns them.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSPatientSearchBLL
    ''' <summary>
    ''' Calls GetPatientAsDt with the Criteria object as given; Pattype and OPIP default to empty
    ''' strings.
    ''' </summary>
    Public Function GetPatientListasdt(ByVal _Criteria As Criteria, ByVal UserCode As String, Optional ByVal Pattype As String = "", Optional ByVal OPIP As String = "") As DataTable
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.GetPatientAsDt(_Criteria, UserCode, Pattype, OPIP)
    End Function
    ''' <summary>
    ''' Forwards to GetSalutationList, spelled differently from this method, with UserCode and sword
    ''' unchanged.
    ''' </summary>
    Public Function GetSalutaionList(ByVal UserCode As String, ByVal sword As String) As DataTable
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.GetSalutationList(UserCode, sword)
    End Function
    Public Function GetVisitDetails(ByVal Ptno As String) As DataTable
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.GetVisitDetails(Ptno)
    End Function
    Public Function GetVisitDoctorName(ByVal DOCODE As String) As DataTable
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.GetVisitDoctorName(DOCODE)
    End Function
    Public Function GetAvailableDIscountBalance(ByVal ptno As String) As String
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.GetAvailableDIscountBalance(ptno)
    End Function
    ''' <summary>
    ''' PatientWiseDiscCheck and UpdateDiscount take the same PntNo, PrevDisc and CurDisc triple,
    ''' and both return a String from the DAL; nothing here compares the two Double values.
    ''' </summary>
    Public Function PatientWiseDiscCheck(ByVal PntNo As String, ByVal PrevDisc As Double, ByVal CurDisc As Double) As String
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.PatientWiseDiscCheck(PntNo, PrevDisc, CurDisc)
    End Function
    Public Function UpdateDiscount(ByVal PntNo As String, ByVal PrevDisc As Double, ByVal CurDisc As Double) As String
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.UpdateDiscount(PntNo, PrevDisc, CurDisc)
    End Function
    Public Function GetPatientCreditLimt(ByVal IPNO As String, ByVal CuCode As String) As DataTable
        Dim _NSPatientSearchDAL As New NSPatientSearchDAL
        Return _NSPatientSearchDAL.GetPatientCreditLimt(IPNO, CuCode)
    End Function

End Class
