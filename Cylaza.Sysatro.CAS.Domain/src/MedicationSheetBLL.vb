''' <summary>
''' Passes medication sheet and drug schedule status queries to MedicationSheetDAL. It creates a new
''' DAL per call through the fully qualified name, because this file has no Imports, and returns
''' results unchanged.
''' </summary>
Public Class MedicationSheetBLL

    ''' <summary>
    ''' ScheduleType is optional; when omitted, the DAL receives an empty string.
    ''' </summary>
    Public Function LoadMedicationSheet(ByVal IpNo As String, ByVal DoCode As String, Optional ByVal ScheduleType As String = "") As DataTable

        Dim objMedicationSheetDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.MedicationSheetDAL()
        Return objMedicationSheetDAL.LoadMedicationSheet(IpNo, DoCode, ScheduleType)

    End Function

    Public Function GetLastStatusForPrescribedMedicine(_ipNo As String, DoCode As String, ItCode As String, sPdcSlno As String) As DataTable
        ' Four keys go to the DAL (IP number, DoCode, item code and sPdcSlno), and its DataTable
        ' is returned as is.
        Dim objMedicationSheetDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.MedicationSheetDAL()
        Return (objMedicationSheetDAL.GetLastStatusForPrescribedMedicine(_ipNo, DoCode, ItCode, sPdcSlno))
    End Function

    Public Function GetDrugschedulestatus(_ipNo As String, pdcslno As String, ItCode As String) As DataTable
        Dim objMedicationSheetDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.MedicationSheetDAL()
        Return (objMedicationSheetDAL.GetDrugschedulestatus(_ipNo, pdcslno, ItCode))
    End Function

    Public Function GetDrugscheduleCompletedstatus(_ipNo As String, pdcslno As String, ItCode As String) As Double
        ' Takes the same three arguments as GetDrugschedulestatus but yields a Double from the DAL
        ' rather than a DataTable.
        Dim objMedicationSheetDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.MedicationSheetDAL()
        Return (objMedicationSheetDAL.GetDrugscheduleCompletedstatus(_ipNo, pdcslno, ItCode))
    End Function

End Class
