' Forwards medicine bill lookups and the recording of acceptance and delivery to
' NSMedicineAcceptDAL, a new DAL object per call, returning its results unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSMedicineAcceptBLL
    Public Function GetMedBillList(ByVal _Oucode As String, ByVal _fromdate As Date, ByVal _todate As Date, Optional ByVal _Callfrom As String = "", Optional ByVal PatientNo As String = "") As DataTable
        Dim _NSMedicineAcceptDal As New NSMedicineAcceptDAL
        Return _NSMedicineAcceptDal.GetMedBillList(_Oucode, _fromdate, _todate, _Callfrom, PatientNo)
    End Function
    Public Function GetMedDetl(ByVal _BillNo As String) As DataTable
        Dim _NSMedicineAcceptDal As New NSMedicineAcceptDAL
        Return _NSMedicineAcceptDal.GetMedDetl(_BillNo)
    End Function
    ''' <summary>
    ''' SaveAcceptance and SaveDelivery take the same List(Of String) shape, and an empty list is
    ''' passed through unchecked.
    ''' </summary>
    Public Function SaveAcceptance(ByVal _DrSlnoList As List(Of String)) As Boolean
        Dim _NSMedicineAcceptDal As New NSMedicineAcceptDAL
        Return _NSMedicineAcceptDal.SaveAcceptance(_DrSlnoList)
    End Function
    Public Function SaveDelivery(ByVal _DrSlnoList As List(Of String)) As Boolean
        Dim _NSMedicineAcceptDal As New NSMedicineAcceptDAL
        Return _NSMedicineAcceptDal.SaveDelivery(_DrSlnoList)
    End Function
    ''' <summary>
    ''' Every filter is optional: strings default to empty, FromDate and ToDate to Date.MinValue
    ''' (the value of Nothing for a Date), and Status to 1. A call with no arguments therefore still
    ''' sends Status 1.
    ''' </summary>
    Public Function GetResults(Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal DateType As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal NurseStation As String = "", Optional ByVal User As String = "", Optional ByVal Status As Integer = 1) As DataTable
        Dim _NSMedicineAcceptDal As New NSMedicineAcceptDAL
        Return _NSMedicineAcceptDal.GetResults(PatientNo, PatientName, DateType, FromDate, ToDate, NurseStation, User, Status)
    End Function
End Class
