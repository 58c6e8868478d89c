' Reads appointment rows from an Oracle database over OleDb and returns them as DataTables. There
' are two sources: booking rows from ADVBOOKBLCK, and visit rows from VISITDETL joined to PATIENT
' and VISITMAST. Both are mapped onto the same APBK_ column aliases so callers get one row shape.
' GetAppointmentForDoctor builds a filter and passes it to the private GetDatatable, which splices
' it into both halves of a UNION ALL; GetAppDtls and GetAppointmentAsDt build their own
' statements. Each method opens its own connection and loads the reader into a DataTable; on an
' exception it logs through AppSettings.SaveTextToFile and returns Nothing instead of a table.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class AppointmentDAL

    ''' <summary>
    ''' sFilterConditions is raw SQL written against the booking column names DO_CODE, MH_CODE,
    ''' PTD_DATE and LH_CODE, with no leading WHERE. It is used as given in the booking branch and
    ''' rewritten for the visit branch. With an empty string, the booking branch has no condition
    ''' and the visit branch keeps only its fixed conditions.
    ''' </summary>
    Private Function GetDatatable(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim ulOut As New List(Of UserGroupDto)
        Dim sSql As String = ""

        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' The union is wrapped in the inline view APPOINTMENTDATA, so the final ORDER BY can
            ' use the first branch's aliases and the NVL on APBK_APPSTANDBY.
            sSql = "   SELECT * "
            sSql += "    FROM (SELECT BK_SLNO APBK_SLNO, "
            sSql += "                 LH_CODE APBK_LOCALHOSPITALCODE, "
            sSql += "                 DO_CODE APBK_DOCTORCODE, "
            sSql += "                 PTD_DATE APBK_APPDATE, "
            ' APBK_CAPPDATE is a display string, while APBK_APPDATE keeps the date value for
            ' sorting.
            sSql += "                 TO_CHAR (PTD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            sSql += "                 DON_TOKEN APBK_APPTOKEN, "
            sSql += "                 CS_CODE APBK_SESSIONCODE, "
            sSql += "                 PT_NO APBK_PTNO, "
            sSql += "                 PTD_DATETIME APBK_APPFROM, "
            sSql += "                 PTD_TODATETIME APBK_APPTO, "
            ' Times of day become plain numbers for numeric comparison: 09:30 gives '0930' and
            ' then 930, and 14:05 gives 1405.
            sSql += "                 TO_NUMBER (TO_CHAR (PTD_DATETIME, 'HH24MI')) APBK_APPNFROM, "
            sSql += "                 TO_NUMBER (TO_CHAR (PTD_TODATETIME, 'HH24MI')) APBK_APPNTO, "
            sSql += "                 MH_CODE APBK_APPHOSPITALCODE, "
            sSql += "                 SA_CODE APBK_PTSALUTATIONCODE, "
            sSql += "                 PTC_NAME APBK_PTNAME, "
            sSql += "                 PTC_ADD1 APBK_PTADDRESS, "
            sSql += "                 PTC_EMAIL APBK_PTEMAIL, "
            sSql += "                 PTC_MOBILE APBK_PTMOBILE, "
            sSql += "                 PTC_CONTACT APBK_PTPHONE, "
            sSql += "                 PTC_REMARKS APBK_APPREMARKS, "
            ' The creation time falls back to DOD_EDDATE when ADD_DATE is null.
            sSql += "                 NVL (ADD_DATE, DOD_EDDATE) APBK_APPCREATEDON, "
            sSql += "                 US_CODE APBK_APPUSERCODE, "
            ' Null flags are turned into 'N', so each flag column holds a non-null value.
            sSql += "                 NVL (PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            sSql += "                 NVL (PTC_CONFIRM, 'N') APBK_APPCONFIRM, "
            sSql += "                 NVL (ADC_CANCEL, 'N') APBK_APPCANCEL, "
            sSql += "                 ADV_CANCELREMARK APBK_APPCANCELREMARK, "
            sSql += "                 NVL (PTC_MARK, 'N') APBK_APPARRIVALMARK, "
            sSql += "                 ADV_FROM APBK_APPFROMMODULE, "
            sSql += "                 ADV_EDDATE EDITDATE, "
            sSql += "                 OPDC_CODE, "
            ' 'A' marks booking rows, and the visit branch supplies 'D'. The scalar subqueries
            ' give null when the code is null or has no match, and Oracle raises an error if one
            ' returns more than one row.
            sSql += "                 'A' APPTYPE,ADC_LOPHONE,ADD_DOCREQDT,(select initcap( INTRODUCTIONSOURCE.IS_DESC ) IS_DESC from INTRODUCTIONSOURCE where INTRODUCTIONSOURCE.IS_CODE=ADVBOOKBLCK.IS_CODE) IS_DESC,ADVBOOKBLCK.IS_CODE, "
            sSql += "                 (select initcap(AGENTS.AGC_NAME) AGC_NAME from AGENTS where AGENTS.AG_CODE=ADVBOOKBLCK.AG_CODE) AGC_NAME,ADVBOOKBLCK.AG_CODE,NVL(ADVBOOKBLCK.ADC_CONSULTFEE,'N') ADC_CONSULTFEE,ADVBOOKBLCK.RPC_SLNO,ADVBOOKBLCK.PTC_BYSTANDERMOBILE,NVL(ADVBOOKBLCK.ADC_TELECONSULT,'N') ADC_TELECONSULT,ADVBOOKBLCK.ADC_REALTIMETOKENSTATUS,nvl(ADVBOOKBLCK.ADC_APPTYPE,'D') ADC_APPTYPE  "
            sSql += "            FROM ADVBOOKBLCK "
            ' The filter text goes into the booking branch exactly as the caller wrote it.
            If sFilterConditions.Length > 0 Then
                sSql += " WHERE " & sFilterConditions
            End If

            ' UNION ALL matches columns by position and takes its names from this first branch.
            ' The visit branch must therefore list the same number of columns in the same order.
            sSql += "          UNION ALL "
            ' A visit serial such as 'AB1234' loses its first two characters, becomes 1234 and is
            ' negated to -1234. If the rest of the serial is not numeric, TO_NUMBER fails the
            ' whole query.
            sSql += "          SELECT TO_NUMBER (SUBSTR (A.VSC_SLNO, 3)) * -1 APBK_SLNO, "
            ' This scalar subquery expects HOSPITAL to hold at most one row; more rows make the
            ' statement fail.
            sSql += "                 (SELECT HO_CODE FROM HOSPITAL) APBK_LOCALHOSPITALCODE, "
            sSql += "                 A.DO_CODE APBK_DOCTORCODE, "
            sSql += "                 A.VSD_DATE APBK_APPDATE, "
            sSql += "                 TO_CHAR (A.VSD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            sSql += "                 A.VSN_TOKEN APBK_APPTOKEN, "
            sSql += "                 A.CS_CODE APBK_SESSIONCODE, "
            sSql += "                 A.PT_NO APBK_PTNO, "
            sSql += "                 A.VSD_APPTIME APBK_APPFROM, "
            sSql += "                 A.VSD_TOAPPTIME APBK_APPTO, "
            sSql += "                 TO_NUMBER (TO_CHAR (A.VSD_APPTIME, 'HH24MI')) APBK_APPNFROM, "
            sSql += "                 TO_NUMBER (TO_CHAR (A.VSD_TOAPPTIME, 'HH24MI')) APBK_APPNTO, "
            sSql += "                 A.MH_CODE APBK_APPHOSPITALCODE, "
            sSql += "                 B.SA_CODE APBK_PTSALUTATIONCODE, "
            sSql += "                 B.PTC_PTNAME APBK_PTNAME, "
            sSql += "                 B.PTC_LOADD1 APBK_PTADDRESS, "
            sSql += "                 B.PTC_EMAIL APBK_PTEMAIL, "
            sSql += "                 B.PTC_MOBILE APBK_PTMOBILE, "
            sSql += "                 B.PTC_LOPHONE APBK_PTPHONE, "
            ' Visit rows have no columns for these values, so fixed ones are used: remark
            ' 'D-Visit', not confirmed, not cancelled, arrival marked 'Y', module 'OP'.
            sSql += "                 'D-Visit' APBK_APPREMARKS, "
            sSql += "                 C.VSD_EDDATE APBK_APPCREATEDON, "
            sSql += "                 A.US_CODE APBK_APPUSERCODE, "
            sSql += "                 NVL (A.PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            sSql += "                 'N' APBK_APPCONFIRM, "
            sSql += "                 'N' APBK_APPCANCEL, "
            sSql += "                 ' ' APBK_APPCANCELREMARK, "
            sSql += "                 'Y' APBK_APPARRIVALMARK, "
            sSql += "                 'OP' APBK_APPFROMMODULE, "
            sSql += "                 A.VSD_EDDATE EDITDATE, "
            sSql += "                 A.VSC_OPDCODE OPDC_CODE, "
            ' Nulls and constants fill the booking-only columns so the column count and order
            ' match the first branch.
            sSql += "                 'D' AppType,B.PTC_LOPHONE ADC_LOPHONE,null ADD_DOCREQDT,null IS_DESC,null IS_CODE,null AGC_NAME,null AG_CODE,'N' ADC_CONSULTFEE,C.RPC_SLNO,NULL PTC_BYSTANDERMOBILE,nvl(A.vsc_teleconsult,'N') ADC_TELECONSULT,NULL ADC_REALTIMETOKENSTATUS,'D' ADC_APPTYPE "
            sSql += "            FROM VISITDETL A, PATIENT B, VISITMAST C "
            sSql += "           WHERE     A.PT_NO = B.PT_NO "
            ' In this branch, visits are listed only when their token is from 301 to 750, they
            ' have an appointment time and they are not cancelled.
            sSql += "                 AND A.VSN_TOKEN BETWEEN 301 AND 750 "
            sSql += "                 AND A.VSD_APPTIME IS NOT NULL "
            sSql += "                 AND A.VSC_SLNO = C.VSC_SLNO "
            sSql += "                 AND NVL (A.VSC_CANCEL, 'N') = 'N'  "
            ' The rewrite uses plain substring replacement. For example, "DO_CODE in ('D1') and
            ' MH_CODE='H1'" becomes "A.DO_CODE in ('D1') and A.MH_CODE='H1'". LH_CODE is replaced
            ' after MH_CODE, so the A.MH_CODE it produces is not rewritten again. Reversing those
            ' two lines would yield A.A.MH_CODE. Because sFilterConditions is ByVal, the rewrite
            ' does not reach the caller.
            If sFilterConditions.Length > 0 Then
                sFilterConditions = sFilterConditions.Replace("DO_CODE", "A.DO_CODE")
                sFilterConditions = sFilterConditions.Replace("MH_CODE", "A.MH_CODE")
                sFilterConditions = sFilterConditions.Replace("PTD_DATE", "A.VSD_DATE")
                sFilterConditions = sFilterConditions.Replace("LH_CODE", "A.MH_CODE")
                ' The text before this ends with a complete condition, so the filter is joined
                ' with AND. The filter must itself be a complete boolean expression, because
                ' another AND follows it.
                sSql += "AND " + sFilterConditions
            End If
            ' Visits that carry a booking serial are left out of this branch; only visits with no
            ' BK_SLNO appear here.
            sSql += "                 AND A.BK_SLNO IS NULL "
            sSql += "                ) APPOINTMENTDATA "
            ' Rows sort by date, then start time, then standby flag. At the same time, 'N' rows
            ' come before 'Y' rows.
            sSql += "ORDER BY APBK_APPDATE, APBK_APPFROM, NVL (APBK_APPSTANDBY, 'N') "

            cmd.CommandText = sSql

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                ' DataTable.Load takes every row, and its column names are the first branch's
                ' aliases.
                oDt.Load(reader)
            End Using

            ' The connection is closed before returning; the Finally block disposes it on every
            ' path, including failure.
            con.Close()

            Return oDt

        Catch ex As Exception

            ' The log message combines the class and method names with the exception text and
            ' HttpContext.Current.Request.RawUrl, so this handler relies on a current web request.
            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodBase.GetCurrentMethod().Name + (" , Exception: " _
                            + (ex.Message + (" Exception Path : " & (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)))))))), ex, "", "")

            ' Callers receive Nothing rather than an empty table and must check for it before
            ' reading rows.
            Return Nothing

        Finally
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Queries booking rows only, with fewer columns than GetDatatable. The filter is appended
    ''' straight after FROM ADVBOOKBLCK, so the caller must supply the WHERE keyword and a leading
    ''' space. A filter made only of whitespace is ignored because it is trimmed before the length
    ''' check. The result is Nothing on failure.
    ''' </summary>
    Public Function GetAppDtls(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim ulOut As New List(Of UserGroupDto)
        Dim sSql As String = ""

        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSql = " SELECT BK_SLNO APBK_SLNO, "
            sSql += "                 LH_CODE APBK_LOCALHOSPITALCODE, "
            sSql += "                 DO_CODE APBK_DOCTORCODE, "
            sSql += "                 PTD_DATE APBK_APPDATE, "
            sSql += "                 TO_CHAR (PTD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            sSql += "                 DON_TOKEN APBK_APPTOKEN, "
            sSql += "                 CS_CODE APBK_SESSIONCODE, "
            sSql += "                 PT_NO APBK_PTNO, "
            sSql += "                 PTD_DATETIME APBK_APPFROM, "
            sSql += "                 PTD_TODATETIME APBK_APPTO, "
            sSql += "                 TO_NUMBER (TO_CHAR (PTD_DATETIME, 'HH24MI')) APBK_APPNFROM, "
            sSql += "                 TO_NUMBER (TO_CHAR (PTD_TODATETIME, 'HH24MI')) APBK_APPNTO, "
            sSql += "                 MH_CODE APBK_APPHOSPITALCODE, "
            sSql += "                 SA_CODE APBK_PTSALUTATIONCODE, "
            sSql += "                 PTC_NAME APBK_PTNAME, "
            sSql += "                 PTC_ADD1 APBK_PTADDRESS, "
            sSql += "                 PTC_EMAIL APBK_PTEMAIL, "
            sSql += "                 PTC_MOBILE APBK_PTMOBILE, "
            sSql += "                 PTC_CONTACT APBK_PTPHONE, "
            sSql += "                 PTC_REMARKS APBK_APPREMARKS, "
            sSql += "                 NVL (ADD_DATE, DOD_EDDATE) APBK_APPCREATEDON, "
            sSql += "                 US_CODE APBK_APPUSERCODE, "
            sSql += "                 NVL (PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            sSql += "                 NVL (PTC_CONFIRM, 'N') APBK_APPCONFIRM, "
            sSql += "                 NVL (ADC_CANCEL, 'N') APBK_APPCANCEL, "
            sSql += "                 ADV_CANCELREMARK APBK_APPCANCELREMARK, "
            sSql += "                 NVL (PTC_MARK, 'N') APBK_APPARRIVALMARK, "
            sSql += "                 ADV_FROM APBK_APPFROMMODULE, "
            sSql += "                 ADV_EDDATE EDITDATE, "
            sSql += "                 OPDC_CODE, "
            sSql += "                 'A' APPTYPE,ADC_LOPHONE,ADD_DOCREQDT,(select initcap( INTRODUCTIONSOURCE.IS_DESC ) IS_DESC from INTRODUCTIONSOURCE where INTRODUCTIONSOURCE.IS_CODE=ADVBOOKBLCK.IS_CODE) IS_DESC,ADVBOOKBLCK.IS_CODE, "
            sSql += "                 (select initcap(AGENTS.AGC_NAME) AGC_NAME from AGENTS where AGENTS.AG_CODE=ADVBOOKBLCK.AG_CODE) AGC_NAME,ADVBOOKBLCK.AG_CODE,NVL(ADVBOOKBLCK.ADC_CONSULTFEE,'N') ADC_CONSULTFEE,ADVBOOKBLCK.RPC_SLNO "
            sSql += "            FROM ADVBOOKBLCK "
            ' No separator is added here, so the filter has to supply its own leading space and
            ' keyword, for example " WHERE DO_CODE='D1' ".
            If sFilterConditions.Trim.Length > 0 Then sSql += sFilterConditions
            ' A single SELECT can sort by its own select-list aliases, so no wrapping view is
            ' needed here.
            sSql += "ORDER BY APBK_APPDATE, APBK_APPFROM, NVL (APBK_APPSTANDBY, 'N') "
            cmd.CommandText = sSql

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oDt.Load(reader)
            End Using

            con.Close()

            Return oDt

        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodBase.GetCurrentMethod().Name + (" , Exception: " _
                            + (ex.Message + (" Exception Path : " & (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)))))))), ex, "", "")

            Return Nothing

        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the booking and visit rows for one or more doctors and one hospital across a
    ''' whole-day date range. It adds patient type, nurse-station alias, follow-up, status and visit
    ''' serial columns. Whether visits without an appointment time are included depends on the
    ''' hospital settings read during the call.
    ''' </summary>
    Public Function GetAppointmentAsDt(ByVal sDoctorCode As String, ByVal dFromDate As DateTime, ByVal dToDate As DateTime, ByVal sHospitalCode As String) As DataTable

        Dim oAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim ulOut As New List(Of UserGroupDto)
        Dim sSql As String = ""

        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            ' A comma-separated code list becomes a quoted IN list: "D1,D2" gives "'D1','D2'".
            ' Quotes are doubled first, so a quote inside a code stays literal. Spaces are kept,
            ' so "D1, D2" gives "'D1',' D2'".
            sDoctorCode = "'" + sDoctorCode.Replace("'", "''").Replace(",", "','") + "'"
            sHospitalCode = Replace(sHospitalCode, "'", "''")
            cmd.Connection = con

            sSql = "   SELECT BK_SLNO APBK_SLNO, "
            sSql += "         LH_CODE APBK_LOCALHOSPITALCODE, "
            sSql += "         DO_CODE APBK_DOCTORCODE, "
            sSql += "         PTD_DATE APBK_APPDATE, "
            sSql += "         TO_CHAR (PTD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            sSql += "         DON_TOKEN APBK_APPTOKEN, "
            sSql += "         CS_CODE APBK_SESSIONCODE, "
            sSql += "         PT_NO APBK_PTNO, "
            sSql += "         PTD_DATETIME APBK_APPFROM, "
            sSql += "         PTD_TODATETIME APBK_APPTO, "
            sSql += "         TO_NUMBER (TO_CHAR (PTD_DATETIME, 'HH24MI')) APBK_APPNFROM, "
            sSql += "         TO_NUMBER (TO_CHAR (PTD_TODATETIME, 'HH24MI')) APBK_APPNTO, "
            sSql += "         MH_CODE APBK_APPHOSPITALCODE, "
            sSql += "         SA_CODE APBK_PTSALUTATIONCODE, "
            sSql += "         PTC_NAME APBK_PTNAME, "
            sSql += "         PTC_ADD1 APBK_PTADDRESS, "
            sSql += "         PTC_EMAIL APBK_PTEMAIL, "
            sSql += "         PTC_MOBILE APBK_PTMOBILE, "
            sSql += "         PTC_CONTACT APBK_PTPHONE, "
            sSql += "         PTC_REMARKS APBK_APPREMARKS, "
            ' Unlike the other queries, the creation time here is DOD_EDDATE alone, with no
            ' ADD_DATE fallback.
            sSql += "         DOD_EDDATE APBK_APPCREATEDON, "
            sSql += "         US_CODE APBK_APPUSERCODE, "
            sSql += "         NVL (PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            sSql += "         NVL (PTC_CONFIRM, 'N') APBK_APPCONFIRM, "
            sSql += "         NVL (ADC_CANCEL, 'N') APBK_APPCANCEL, "
            sSql += "         ADV_CANCELREMARK APBK_APPCANCELREMARK, "
            sSql += "         NVL (PTC_MARK, 'N') APBK_APPARRIVALMARK, "
            sSql += "         ADV_FROM APBK_APPFROMMODULE, "
            sSql += "         ADV_EDDATE EDITDATE, OPDC_CODE,'A' AppType, "
            ' The patient type comes from PATIENT, and 'NO' is used when it is null.
            sSql += "         (SELECT nvl(B.ptc_pttype,'NO') FROM PATIENT B WHERE B.PT_NO=ADVBOOKBLCK.PT_NO) pttype, "
            ' This subquery follows the booking's visit request to an admission, its bed and that
            ' bed's nursing station. It gives null when there is no such link and fails if more
            ' than one row matches.
            sSql += "(SELECT Nsc_Alias "
            sSql += "FROM Nurstation, "
            sSql += "  Bed, "
            sSql += "  Ipadmiss, "
            sSql += "  Visitreqmast "
            sSql += "WHERE Nurstation.Ns_Code    =Bed.Ns_Code "
            sSql += "AND Bed.Bd_Code             =Ipadmiss.Bd_Code "
            sSql += "AND Visitreqmast.Vrc_Reqipno=Ipadmiss.Ip_No "
            sSql += "AND Advbookblck.Vrq_Slno    =Visitreqmast.Vrq_Slno "
            ' Booking rows always get VSC_FOLLOWUP 'N' and VSC_STATUS 'N'; only the visit branch
            ' reads real values for these.
            sSql += ")Nsc_Alias,'N' VSC_FOLLOWUP,NVL(ADC_CONSULTFEE,'N') ADC_CONSULTFEE,NVL(ADC_TELECONSULT,'N') ADC_TELECONSULT,NVL(ADC_APPTYPE,'D') ADC_APPTYPE,'N' VSC_STATUS , "
            'code added to show rpc sl no in appdesk
            sSql += "  (select vsc_slno from visitdetl where pt_no=ADVBOOKBLCK.pt_no and do_code=ADVBOOKBLCK.do_code and bk_slno=ADVBOOKBLCK.bk_slno and nvl(visitdetl.vsc_cancel,'N')<>'C') VSC_SLNO,"
            ' Both subqueries look for the booking's non-cancelled visit with the same patient,
            ' doctor and booking serial. Each gives null when none exists and fails if more than
            ' one matches.
            sSql += "  (select rpc_slno from visitdetl,visitmast where visitdetl.vsc_slno=visitmast.vsc_slno and visitdetl.pt_no=ADVBOOKBLCK.pt_no and nvl(visitdetl.vsc_cancel,'N')<>'C' and visitdetl.do_code=ADVBOOKBLCK.do_code and visitdetl.bk_slno=ADVBOOKBLCK.bk_slno)  RPC_SLNO "
            sSql += "    FROM ADVBOOKBLCK "

            'To reduce execution time, we have replaced OR with UNION ALL
            sSql = sSql + "   WHERE     DO_CODE IN (" + sDoctorCode + ")    "
            ' The range covers whole days, from 00:00:00 on the from-date to 23:59:59 on the
            ' to-date; equal dates select that single day. InvariantCulture keeps the dd/MM/yyyy
            ' text matching the Oracle format mask whatever the thread culture is.
            sSql = sSql + "         AND PTD_DATE BETWEEN TO_DATE ('" + dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql + "                                  AND TO_DATE ('" + dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql + "         AND MH_CODE = '" + sHospitalCode + "' "
            ' Column positions in the visit branch must line up with the booking branch above,
            ' because UNION ALL pairs them by position.
            sSql += "UNION ALL "
            'D-VISIT Appoinments

            sSql += " SELECT TO_NUMBER(SUBSTR(A.VSC_SLNO,3))*-1 APBK_SLNO, "
            sSql += "         (SELECT HO_CODE FROM HOSPITAL) APBK_LOCALHOSPITALCODE, "
            sSql += "         A.DO_CODE APBK_DOCTORCODE, "
            sSql += "         A.VSD_DATE APBK_APPDATE, "
            sSql += "         TO_CHAR (A.VSD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, "
            sSql += "         A.VSN_TOKEN APBK_APPTOKEN, "
            sSql += "         A.CS_CODE APBK_SESSIONCODE, "
            sSql += "         A.PT_NO APBK_PTNO, "
            sSql += "         A.VSD_APPTIME APBK_APPFROM, "
            sSql += "         A.VSD_TOAPPTIME APBK_APPTO, "
            sSql += "         TO_NUMBER (TO_CHAR (A.VSD_APPTIME, 'HH24MI')) APBK_APPNFROM, "
            sSql += "         TO_NUMBER (TO_CHAR (A.VSD_TOAPPTIME, 'HH24MI')) APBK_APPNTO, "
            sSql += "         A.MH_CODE APBK_APPHOSPITALCODE, "
            sSql += "         B.SA_CODE APBK_PTSALUTATIONCODE, "
            sSql += "         B.PTC_PTNAME APBK_PTNAME, "
            sSql += "         B.PTC_LOADD1 APBK_PTADDRESS, "
            sSql += "         B.PTC_EMAIL APBK_PTEMAIL, "
            sSql += "         B.PTC_MOBILE APBK_PTMOBILE, "
            sSql += "         B.PTC_LOPHONE APBK_PTPHONE, "
            sSql += "         'D-Visit'  APBK_APPREMARKS, "
            sSql += "         C.VSD_EDDATE APBK_APPCREATEDON, "
            sSql += "         A.US_CODE APBK_APPUSERCODE, "
            sSql += "         NVL (A.PTC_STANDBY, 'N') APBK_APPSTANDBY, "
            sSql += "         'N' APBK_APPCONFIRM, "
            sSql += "         'N' APBK_APPCANCEL, "
            sSql += "         ' ' APBK_APPCANCELREMARK, "
            sSql += "         'Y' APBK_APPARRIVALMARK, "
            sSql += "         'OP'  APBK_APPFROMMODULE, "
            sSql += "         A.VSD_EDDATE EDITDATE, A.VSC_OPDCODE OPDC_CODE,'D' AppType,  "
            ' Names given in this branch are ignored, because the first branch's names win. The
            ' unaliased 'N' sits in the ADC_CONSULTFEE position, so the column order must be kept.
            sSql += "        nvl(B.ptc_pttype,'NO') pttype,'' NSC_DESC,NVL(VSC_FOLLOWUP,'N') VSC_FOLLOWUP,'N', NVL(VSC_TELECONSULT,'N') ADC_TELECONSULT,'D' ADC_APPTYPE,nvl(A.VSC_STATUS,'N') VSC_STATUS,A.VSC_SLNO,C.Rpc_Slno   "
            sSql += "    FROM VISITDETL A, PATIENT B, VISITMAST C "
            ' Every piece appended to this WHERE ends with AND, so a condition must always follow;
            ' the doctor filter closes the chain.
            sSql += "   WHERE   A.PT_NO=B.PT_NO AND   "

            'd-visit appointment will be listed only when appointment mode is 0(both)

            Dim hospitalSettings As New SettingsDAL
            ' Hospital settings are read on each call, with an empty argument.
            Dim hosp As HospitalSettingsDto = hospitalSettings.GetHospitalSettings("")


            ' With AppointmentMode 0, only visits that have an appointment time are listed. Any
            ' other mode also lists visits without one.
            If hosp.AppointmentMode = 0 Then
                sSql += "            A.VSD_APPTIME IS NOT NULL AND "
            End If

            sSql += "           A.VSC_SLNO=C.VSC_SLNO AND "
            ' Here visits whose cancel flag is 'P' are kept as well as 'N', while GetDatatable
            ' keeps only 'N'.
            sSql += "           NVL(A.VSC_CANCEL,'N') IN ('N','P') AND "


            sSql = sSql + "          A.DO_CODE IN (" + sDoctorCode + ") "
            sSql = sSql + "         AND A.VSD_DATE BETWEEN TO_DATE ('" + dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            ' Visits linked to a booking serial are excluded, as in GetDatatable.
            sSql = sSql + "                                  AND TO_DATE ('" + dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND A.BK_SLNO IS NULL "
            sSql = sSql + "         AND A.MH_CODE = '" + sHospitalCode + "'  "
            ' Sorting is by position (4 = APBK_APPDATE, 9 = APBK_APPFROM, 23 = APBK_APPSTANDBY),
            ' since this union is not wrapped in a view. Adding or removing a column before
            ' position 23 in both branches changes what is sorted.
            sSql += " ORDER BY 4, 9, 23 "
            cmd.CommandText = sSql

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                oDt.Load(reader)
            End Using

            con.Close()

            Return oDt

        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + (" : " & (System.Reflection.MethodBase.GetCurrentMethod().Name + (" , Exception: " _
                            + (ex.Message + (" Exception Path : " & (System.Web.HttpContext.Current.Request.RawUrl + (" - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)))))))), ex, "", "")


            Return Nothing

        Finally
            cmd.Dispose()
            con.Dispose()


        End Try

    End Function

    ''' <summary>
    ''' Builds a doctor, date-range and hospital filter in booking column names and passes it to
    ''' GetDatatable, which rewrites it for the visit branch. This method has no Try block, so an
    ''' exception while building the filter reaches the caller. A database failure comes back as
    ''' Nothing.
    ''' </summary>
    Public Function GetAppointmentForDoctor(ByVal Hospital As String, ByVal DoctorId As String, ByVal FromDate As DateTime, ByVal toDate As DateTime) As DataTable

        Dim strFilterString As String = ""
        ' Same quoting as in GetAppointmentAsDt: "D1,D2" becomes "'D1','D2'" for the IN list.
        DoctorId = "'" + DoctorId.Replace("'", "''").Replace(",", "','") + "'"
        ' The filter has no leading WHERE, because GetDatatable adds WHERE in the booking branch
        ' and AND in the visit branch.
        strFilterString = " DO_CODE in (" + DoctorId + ") and PTD_DATE between to_date('" + FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
        strFilterString = strFilterString + " and to_date('" + toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        ' Filtering on MH_CODE applies to both branches: it stays MH_CODE for bookings and becomes
        ' A.MH_CODE for visits.
        strFilterString = strFilterString + " and MH_CODE='" + Replace(Hospital, "'", "''") + "'"
        Return GetDatatable(strFilterString)

    End Function


End Class
