' Reads a patient's drug schedules and their dose records from the database over OLE DB using
' Oracle SQL, and returns them as DataTables. GetDrugScheduledStatusForPatient lists each schedule
' for an inpatient number, along with dose counts taken from PATDRUGIVEN. GetPendingDrugStatus
' returns the PATDRUGIVEN rows for one schedule, matched on the same IP_NO and PDC_SLNO pair. Each
' call opens and disposes its own connection, so no state is shared between calls. On any
' exception, the error is logged through AppSettings.SaveTextToFile and Nothing is returned.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports System.Web
Public Class DoctorsDrugScheduleStatusDAL
    ''' <summary>
    ''' The not-completed filter is added only when sCompleted is exactly "N". Any other value, such
    ''' as "Y", also returns completed schedules. A Nothing _IpNo is sent as an empty string.
    ''' </summary>
    Function GetDrugScheduledStatusForPatient(ByVal _IpNo As String, Optional ByVal sCompleted As String = "N") As DataTable
        Dim appsettings As AppSettings = New AppSettings

        Dim da As OleDbDataAdapter
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        cmd = New OleDbCommand
        cn = New OleDbConnection
        Dim dtResult As New DataTable
        Dim sql As String = ""
        Try
            cn.ConnectionString = appsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The outer SELECT * wraps the query so that its inner ORDER BY applies to the whole
            ' result.
            sql = " select * from(SELECT  "
            ' Each count subquery matches PATDRUGIVEN rows on both PDC_SLNO and IP_NO, and a null
            ' PTC_GIVEN is treated as 'N'. ToGiveCount and OmitCount split the 'N' rows by
            ' PTC_OMIT. For example, rows with PTC_GIVEN values Y, Y, R, null (not omitted) and N
            ' (omitted) give GivenCount 2, RejectedCount 1, ToGiveCount 1 and OmitCount 1.
            sql = sql & "(select count(PDC_SLNO)from PATDRUGIVEN where PATDRUGIVEN.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO and PATDRUGSCHMAST.IP_NO=PATDRUGIVEN.IP_NO and  NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'Y' ) as GivenCount,  "
            sql = sql & "(select count(PDC_SLNO)from PATDRUGIVEN where PATDRUGIVEN.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO and PATDRUGSCHMAST.IP_NO=PATDRUGIVEN.IP_NO and  NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'R' ) as RejectedCount,  "
            sql = sql & "(select count(PDC_SLNO)from PATDRUGIVEN where PATDRUGIVEN.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO and PATDRUGSCHMAST.IP_NO=PATDRUGIVEN.IP_NO and  NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'N'  and nvl(PTC_OMIT,'N')='N'  ) as ToGiveCount,  "
            sql = sql & "(select count(PDC_SLNO)from PATDRUGIVEN where PATDRUGIVEN.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO and PATDRUGSCHMAST.IP_NO=PATDRUGIVEN.IP_NO and  NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'N' and nvl(PTC_OMIT,'N')='Y' ) as OmitCount,  "
            ' CompletedDate is the latest PTD_DATE among the given rows, as 12-hour text with an
            ' AM/PM marker. It is null when nothing has been given.
            sql = sql & "(select to_char( max(PTD_DATE),'dd/mm/yyyy hh:mi:ss AM') from PATDRUGIVEN where PATDRUGIVEN.PDC_SLNO=PATDRUGSCHMAST.PDC_SLNO and PATDRUGSCHMAST.IP_NO=PATDRUGIVEN.IP_NO and  NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'Y' ) as CompletedDate,  "
            sql = sql & "       PATDRUGSCHMAST.IP_NO AS   IpNo, "
            sql = sql & "       PATDRUGSCHMAST.PDC_SLNO as PdcSlno, "
            sql = sql & "       PATDRUGSCHMAST.PDD_DATE as PddDate, "
            ' When IT_CODE is null, the item falls back to the EXTMEDICINE row. ItmDesc appends "
            ' - " and the packing size only when a packing size is set, so a description "X" with
            ' packing "10" becomes "X - 10".
            sql = sql & "      nvl(PATDRUGSCHMAST.IT_CODE,EXTMEDICINE.EMN_CODE) as ItmCode, "
            sql = sql & "       nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) as ItmDesc, "
            sql = sql & "       PATDRUGSCHMAST.OTHER_DESC as FreqDesc,  "
            sql = sql & "       PATDRUGSCHMAST.FM_CODE, "
            sql = sql & "       ROUND(PATDRUGSCHMAST.PDN_DOSAGE,0) as DosageQty, "
            sql = sql & "       PATDRUGSCHMAST.PDN_QTY as TotQty, "
            sql = sql & "       PATDRUGSCHMAST.PDN_DAYS as DaysToGive, "
            sql = sql & "       PATDRUGSCHMAST.DO_CODE, "
            sql = sql & "       DOCTOR.DOC_NAME as DocName, "
            sql = sql & "       PATDRUGSCHMAST.PDN_GIVQTY, "
            sql = sql & "       PATDRUGSCHMAST.US_CODE, "
            ' PDD_PROCESS is returned both raw and as formatted text under the name StoppedDate.
            sql = sql & "       PATDRUGSCHMAST.PDD_PROCESS,to_char(PATDRUGSCHMAST.PDD_PROCESS,'dd/mm/yyyy hh:mi:ss AM') StoppedDate, "
            sql = sql & "       nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N') as DrgSchStat, "
            sql = sql & "       PATDRUGSCHMAST.OTHER_DESC OthrDesc, "
            sql = sql & "       PATDRUGSCHMAST.PDN_OPNKEY, "
            sql = sql & "       PATDRUGSCHMAST.VON_SLNO, "
            ' USERNAME comes from the user who discontinued the schedule. It uses the real name,
            ' or the login name when the real name is null, with initcap applied.
            sql = sql & "       PATDRUGSCHMAST.PDC_MHCODE,UOM.UNC_ALIAS ,PATDRUGSCHMAST.PDC_STRENGTH,MEDDESC.CM_CODE GenericCode,PATDRUGSCHMAST.PDC_DISCONTREASON,initcap( nvl(USERS.USC_REALNAME,USERS.USC_NAME )) USERNAME      "
            sql = sql & "  FROM PATDRUGSCHMAST, DOCTOR,MEDDESC,FREQMAST,UOM,EXTMEDICINE,USERS   "
            ' The DOCTOR join is an inner join on PDC_DOCODE, falling back to DO_CODE, so a
            ' schedule with no matching doctor is dropped. The other joins are (+) outer joins, so
            ' a missing lookup leaves its columns null.
            sql = sql & " WHERE (nvl(PATDRUGSCHMAST.PDC_DOCODE,PATDRUGSCHMAST.DO_CODE) = DOCTOR.DO_CODE) "
            sql = sql & " AND (PATDRUGSCHMAST.IT_CODE = MEDDESC.IT_CODE(+)) "
            sql = sql & " AND (PATDRUGSCHMAST.EMN_CODE = EXTMEDICINE.EMN_CODE(+)) "
            sql = sql & " AND (PATDRUGSCHMAST.FM_CODE=FREQMAST.FM_CODE(+)) "
            sql = sql & " AND (PATDRUGSCHMAST.PDC_UNCODE=UOM.UN_CODE(+)) "
            sql = sql & " AND (PATDRUGSCHMAST.PDC_DISCONTUSCODE=USERS.US_CODE(+)) "

            If sCompleted = "N" Then
                sql = sql & " AND nvl(PATDRUGSCHMAST.PDC_COMPLETED,'N')='N' "
            End If

            ' OLE DB binds ? markers by position, so parameters must be added in the same order as
            ' the markers appear in the SQL.
            sql = sql & " AND PATDRUGSCHMAST.IP_NO=? "
            cmd.Parameters.AddWithValue("?", If(_IpNo, String.Empty))
            sql = sql & " ORDER BY  PATDRUGSCHMAST.PDD_DATE DESC) "
            cmd.CommandText = sql
            ' The column names of the table come from the aliases in the SELECT list.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(reader) 'Load DataReader into the DataTable
            End Using
            Return dtResult
        Catch ex As Exception
            ' The log entry includes the raw URL of the current HTTP request. Returning Nothing
            ' lets callers tell a failure apart from an empty result.
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both success and failure, closing the connection.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every PATDRUGIVEN row for the schedule, whatever its given or omitted flags are,
    ''' ordered oldest first by PTD_DATE.
    ''' </summary>
    Function GetPendingDrugStatus(ByVal _IpNo As String, ByVal _PdcSlno As String) As DataTable
        Dim appsettings As AppSettings = New AppSettings

        Dim da As OleDbDataAdapter
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        cmd = New OleDbCommand
        cn = New OleDbConnection
        Dim dtResult As New DataTable
        Dim sql As String = ""
        Try
            cn.ConnectionString = appsettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sql = "SELECT PATDRUGIVEN.IP_NO, "
            sql = sql & "       PATDRUGIVEN.PDC_SLNO, "
            ' GivOnDate is PTD_GIVTIME when one is recorded, and otherwise PTD_DATE.
            sql = sql & "       decode(PATDRUGIVEN.PTD_GIVTIME,null,PATDRUGIVEN.PTD_DATE,PATDRUGIVEN.PTD_GIVTIME) as GivOnDate, "
            sql = sql & "       PATDRUGIVEN.PDN_DOSAGE, "
            sql = sql & "       PATDRUGIVEN.IT_CODE, "
            sql = sql & "       nvl(PATDRUGIVEN.PTC_GIVEN,'N') as DrgGivn, "
            sql = sql & "       nvl(PATDRUGIVEN.PTC_OMIT,'N') as Omitted, "
            sql = sql & "       PATDRUGIVEN.PTD_GIVTIME as DrgGvnTime, "
            sql = sql & "       PATDRUGIVEN.PTC_GIVENBY, "
            sql = sql & "       PATDRUGIVEN.DO_CODE, "
            sql = sql & "       PATDRUGIVEN.PDC_SOS, "
            sql = sql & "       PATDRUGIVEN.PTC_ONCEONLY, "
            sql = sql & "       PATDRUGIVEN.PDC_DOSAGE, "
            sql = sql & "       PATDRUGIVEN.MR_CODE, "
            sql = sql & "       PATDRUGIVEN.PTC_EXTERNALMED, "
            sql = sql & "       PATDRUGIVEN.PTN_OPNKEY, "
            sql = sql & "       PATDRUGIVEN.PTC_GIVENUSCODE, "
            sql = sql & "       PATDRUGIVEN.PTC_DOUBLEVERIFIED, "
            sql = sql & "       PATDRUGIVEN.PTC_DOUBLEVERIFIEDUSER, "
            sql = sql & "       PATDRUGIVEN.PTD_DOUBLEVERIFIEDTIME, "
            sql = sql & "       PATDRUGIVEN.PTD_MARKEDDATE, "
            sql = sql & "       PATDRUGIVEN.PDC_DRSLNO, "
            sql = sql & "       PATDRUGIVEN.VON_SLNO, "
            sql = sql & "       PATDRUGIVEN.PGC_MHCODE, "
            sql = sql & "       PATDRUGIVEN.PTN_REQQTY, "
            sql = sql & "       PATDRUGIVEN.PTC_SCHEDULEFROM, "
            sql = sql & "       PATDRUGIVEN.PTC_STOPPEDDATE, "
            sql = sql & "       PATDRUGIVEN.PTC_NURSEFINISHDATE,PATDRUGIVEN.EMN_CODE "
            sql = sql & "  FROM PATDRUGIVEN "
            sql = sql & "       WHERE PATDRUGIVEN.IP_NO = ? "
            ' The IP number must be added before the serial number because that is the order of
            ' the markers in the SQL. Swapping the two calls would bind each value to the other
            ' column.
            cmd.Parameters.AddWithValue("?", If(_IpNo, String.Empty))
            sql = sql & "       AND PATDRUGIVEN.PDC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(_PdcSlno, String.Empty))
            sql = sql & "    ORDER BY PATDRUGIVEN.PTD_DATE asc"
            cmd.CommandText = sql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dtResult.Load(reader) 'Load DataReader into the DataTable
            End Using
            Return dtResult
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the method above, a failure is logged and reported as Nothing rather than
            ' thrown.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
