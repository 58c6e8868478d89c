Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Inpatient dashboard figures of one hospital (mhcode), read from IPADMISS, RMALL and BED as the
''' admission and bed screens keep them. Every method logs a failure and returns Nothing.
''' </summary>
Public Class IPDashboardDAL
    ''' <summary>
    ''' Admissions of the hospital admitted from fdate through tdate (whole days), with patient,
    ''' doctor, bed, ward and discharge date, newest first.
    ''' </summary>
    Public Function GetPatientList(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim sSql As String = "SELECT IPADMISS.IP_NO, IPADMISS.PT_NO, INITCAP(IPADMISS.PTC_PTNAME) PTC_PTNAME, IPADMISS.PTC_SEX, IPADMISS.PTN_YEARAGE, IPADMISS.IPD_DATE, IPADMISS.IPD_DISC, " &
                             "IPADMISS.DO_CODE, DOCTOR.DOC_NAME, BED.BDC_NO, NURSTATION.NSC_DESC, NVL(IPADMISS.IPC_STATUS,'') IPC_STATUS " &
                             "FROM IPADMISS, DOCTOR, BED, NURSTATION WHERE IPADMISS.DO_CODE = DOCTOR.DO_CODE(+) AND IPADMISS.BD_CODE = BED.BD_CODE(+) " &
                             "AND BED.NS_CODE = NURSTATION.NS_CODE(+) AND IPADMISS.IPC_MHCODE = ? AND IPADMISS.IPD_DATE >= ? AND IPADMISS.IPD_DATE < ? ORDER BY IPADMISS.IPD_DATE DESC"
        Return GetTable(sSql, If(mhcode, ""), fdate.Date, tdate.Date.AddDays(1))
    End Function

    ''' <summary>
    ''' Bed occupancy for fdate through tdate: the hospital's active beds, the period's days, the bed
    ''' days occupied by patients (RMALL allocations, clipped to the period, an open allocation running
    ''' to the period's end) and BOR, their percentage of beds times days.
    ''' </summary>
    Public Function GetBOR(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim dFrom As Date = fdate.Date, dTo As Date = tdate.Date.AddDays(1)
        Dim sSql As String = "SELECT TOTBEDS, DAYS, OCCUPIEDDAYS, DECODE(TOTBEDS * DAYS, 0, 0, ROUND(OCCUPIEDDAYS * 100 / (TOTBEDS * DAYS), 2)) BOR FROM (" &
                             "SELECT (SELECT COUNT(*) FROM BED WHERE BED.BDC_STATUS = 'Y' AND BED.BDC_MHCODE = ?) TOTBEDS, (? - ?) DAYS, " &
                             "(SELECT NVL(SUM(LEAST(NVL(RMALL.RMD_RELESEDATE, ?), ?) - GREATEST(RMALL.RMD_OCCUPDATE, ?)), 0) FROM RMALL, IPADMISS " &
                             "WHERE RMALL.IP_NO = IPADMISS.IP_NO AND RMALL.RMC_OCCUPBY = 'P' AND IPADMISS.IPC_MHCODE = ? AND RMALL.RMD_OCCUPDATE < ? " &
                             "AND NVL(RMALL.RMD_RELESEDATE, ?) > ?) OCCUPIEDDAYS FROM DUAL)"
        Return GetTable(sSql, If(mhcode, ""), dTo, dFrom, dTo, dTo, dFrom, If(mhcode, ""), dTo, dTo, dFrom)
    End Function

    ''' <summary>
    ''' Average length of stay, in days, of the hospital's discharged admissions, with their count.
    ''' </summary>
    Public Function GetALOS(ByVal mhcode As String) As DataTable
        Dim sSql As String = "SELECT COUNT(*) DISCHARGES, NVL(ROUND(AVG(IPD_DISC - IPD_DATE), 2), 0) ALOS FROM IPADMISS " &
                             "WHERE IPC_MHCODE = ? AND IPD_DISC IS NOT NULL AND IPD_DATE IS NOT NULL"
        Return GetTable(sSql, If(mhcode, ""))
    End Function

    ''' <summary>
    ''' The hospital's active beds: in all, occupied and available (a bed without occupancy flag
    ''' counts as available, as the bed screens take it).
    ''' </summary>
    Public Function totbed(ByVal mhcode As String) As DataTable
        Dim sSql As String = "SELECT COUNT(*) TOTBED, SUM(DECODE(NVL(BDC_OCCUP,'A'),'A',0,1)) OCCUPIED, SUM(DECODE(NVL(BDC_OCCUP,'A'),'A',1,0)) AVAILABLE " &
                             "FROM BED WHERE BDC_STATUS = 'Y' AND BDC_MHCODE = ?"
        Return GetTable(sSql, If(mhcode, ""))
    End Function

    Private Function GetTable(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            objCommand.CommandText = sSql
            For Each oValue As Object In values
                objCommand.Parameters.AddWithValue("?", oValue)
            Next
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
End Class
