' Forwards vital-sign reads and saves for admitted patients to IPVitalSignsDAL, keyed mostly by
' the admission number. A fresh DAL object is made on every call, so nothing is shared between
' calls. Most methods pass a DataFrom code defaulting to "N" that this class never inspects, and
' only the DAL acts on it.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class IPVitalSignsBLL

    ''' <summary>
    ''' Vt_slno defaults to an empty string and DataFrom to "N", and both go to the DAL unchanged
    ''' along with the DTO.
    ''' </summary>
    Public Function SaveNSVitalSigns(vitalDto As VitalsDto, Optional Vt_slno As String = "", Optional DataFrom As String = "N") As Boolean
        Dim _vitalDAL As New IPVitalSignsDAL
        Return _vitalDAL.SaveNSVitalSigns(vitalDto, Vt_slno, DataFrom)
    End Function

    Public Function GetDataForNursingStationVitals(IP_No As String, Optional nRows As Integer = 10, Optional DataFrom As String = "N") As DataTable
        Dim _vitalDAL As New IPVitalSignsDAL
        Return _vitalDAL.GetDataForNursingStationVitals(IP_No, nRows, DataFrom)
    End Function

    ''' <summary>
    ''' Forwards to the DAL method named GetVitalsforIP. An omitted IpDate arrives as
    ''' DateTime.MinValue, because Nothing is a DateTime's default value.
    ''' </summary>
    Public Function GetIPPatientVitals(IPNo As String, Optional IpDate As DateTime = Nothing, Optional DataFrom As String = "N", Optional sType As String = "") As DataTable
        Dim _vitalDAL As New IPVitalSignsDAL
        Return _vitalDAL.GetVitalsforIP(IPNo, IpDate, DataFrom, sType)
    End Function

    Public Function GetVitalSignsAnaestheticMachine(ByVal IpNo As String, ByVal FrmDate As Date, ByVal ToDate As Date, Optional ByVal RealTime As Boolean = False) As DataTable
        Dim obj = New IPVitalSignsDAL
        Return obj.GetVitalSignsAnaestheticMachine(IpNo, FrmDate, ToDate, RealTime)
    End Function
    Public Function GetLastHeightAndWeightOfPatientFromVitals(ByVal IpNo As String) As DataTable
        Dim obj = New IPVitalSignsDAL
        Return obj.GetLastHeightAndWeightOfPatientFromVitals(IpNo)
    End Function

    Public Function GetVitalsForAdmHistory(IP_No As String, Optional nRows As Integer = 10, Optional DataFrom As String = "N") As DataTable
        Dim _vitalDAL As New IPVitalSignsDAL
        Return _vitalDAL.GetVitalsForAdmHistory(IP_No, nRows, DataFrom)
    End Function

    ''' <summary>
    ''' SColumnList is handed to the DAL as given, and nRows defaults to 10 as in the other
    ''' row-limited reads.
    ''' </summary>
    Public Function RetrieveTopNRowsOfNSVitals(IP_No As String, SColumnList As String, Optional nRows As Integer = 10, Optional DataFrom As String = "N") As DataTable
        Dim _vitalDAL As New IPVitalSignsDAL
        Return _vitalDAL.RetrieveTopNRowsOfNSVitals(IP_No, SColumnList, nRows, DataFrom)
    End Function


    Public Function FetchVitalsAsPerVtSlno(_VtSlno As String, _IpNo As String, _MhCode As String) As DataTable
        Dim obj = New IPVitalSignsDAL
        Return obj.FetchVitalsAsPerVtSlno(_VtSlno, _IpNo, _MhCode)
    End Function

    ''' <summary>
    ''' Unlike the other methods here, DataFrom defaults to an empty string rather than "N". Omitted
    ''' FromDate and Todate arrive as DateTime.MinValue.
    ''' </summary>
    Public Function RetrieveDataForChartViewIP(_IpNo As String, _MhCode As String, Optional DataFrom As String = "", Optional FromDate As DateTime = Nothing, Optional Todate As DateTime = Nothing) As DataTable
        Dim obj = New IPVitalSignsDAL
        Return obj.RetrieveDataForChartViewIP(_IpNo, _MhCode, DataFrom, FromDate, Todate)
    End Function

End Class
