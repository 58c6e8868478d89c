' Fetches TAT tables for the hospital dashboard, one method per department stage. Each method
' creates a new HospitalDashboardDAL and returns its DataTable unchanged. All methods but
' GetDischargeStatusTAT share one signature: hoCode plus optional nPeriod, dDate and sPending.
' Their defaults are filled in here and forwarded like ordinary values.
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class HospitalDashboardBLL

    ''' <summary>
    ''' When left out, nPeriod is 0, dDate is the default Date value (Date.MinValue) and sPending is
    ''' "Y". These go to the DAL as ordinary arguments, so how 0 or MinValue is treated is decided
    ''' there, not here.
    ''' </summary>
    Public Function GetConsultationTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ConsultationDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return ConsultationDAL.GetConsultationTAT(hoCode, nPeriod, dDate, sPending)
    End Function

    Public Function GetLabRequestTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim LabDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return LabDAL.GetLabRequestTAT(hoCode, nPeriod, dDate, sPending)
    End Function

    Public Function GetSampleCollectiontTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim LabDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return LabDAL.GetSampleCollectiontTAT(hoCode, nPeriod, dDate, sPending)
    End Function


    Public Function GetPharmacyDispenseTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim PharmacyDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return PharmacyDAL.GetPharmacyDispenseTAT(hoCode, nPeriod, dDate, sPending)
    End Function

    Public Function GetPharmacyRequestTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim PharmacyDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return PharmacyDAL.GetPharmacyRequestTAT(hoCode, nPeriod, dDate, sPending)
    End Function

    ''' <summary>
    ''' Unlike the other methods, this one takes a required request date and no period or pending
    ''' flag, so it has no defaults to fall back on.
    ''' </summary>
    Public Function GetDischargeStatusTAT(ByVal HoCode As String, ByVal Reqdate As Date) As DataTable
        Dim DischargeDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return DischargeDAL.GetDischargeStatusTAT(HoCode, Reqdate)
    End Function

    ''' <summary>
    ''' Uses the same optional defaults as GetConsultationTAT and passes them through without
    ''' checks.
    ''' </summary>
    Public Function GetLabResultEntryTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim LabDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return LabDAL.GetLabResultEntryTAT(hoCode, nPeriod, dDate, sPending)
    End Function

    Public Function GetLabResultVerificationTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim LabDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return LabDAL.GetLabResultVerificationTAT(hoCode, nPeriod, dDate, sPending)
    End Function
    ''' <summary>
    ''' hoCode, nPeriod, dDate and sPending are forwarded untouched, so a new stage can follow this
    ''' same single-call pattern.
    ''' </summary>
    Public Function GetRadiologyArrivalTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 0, Optional ByVal dDate As Date = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim RadiologyDAL As HospitalDashboardDAL = New HospitalDashboardDAL
        Return RadiologyDAL.GetRadiologyArrivalTAT(hoCode, nPeriod, dDate, sPending)
    End Function

End Class
