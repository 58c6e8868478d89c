' Reads appointment, visit, admission and central-user data from an Oracle database over OLE DB
' and returns each result as a DataTable. Every method follows the same pattern. It opens its own
' connection from AppSettings.GetConnectionString and builds the SQL text piece by piece. It binds
' values to positional ? markers and loads the reader into a new table. On any exception it logs
' the method name, message and request URL through SaveTextToFile and returns Nothing, so callers
' must tell a failure (Nothing) apart from a search with no matches (an empty table).
Imports System.Data.OleDb
Imports System.Data
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class AppointmentDAL


    ''' <summary>
    ''' Finds bookings in ADVBOOKBLCK whose mobile or contact number contains ptPhone and whose name
    ''' contains ptName, newest first. A Nothing ptPhone or ptName throws at Trim, which lands in
    ''' the Catch and yields Nothing.
    ''' </summary>
    Public Function GetUnRegisteredAppointments(ByVal ptPhone As String, ByVal ptName As String, ByVal FrmDate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = True, Optional ByVal DoCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim AppPermissionList As New List(Of UserGroupDto)()
        Dim objDataTable As New DataTable
        Dim ToDate As Date
        Dim sqlcmd As String = ""
        Try
            objDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objDbConnection.Open()
            ' Only the past-inclusive search needs ToDate; it becomes a lower bound nBackDays
            ' before FrmDate, e.g. FrmDate 10/03 with nBackDays 7 gives 03/03, and no upper bound
            ' is applied.
            If FutureApp = False Then
                ToDate = FrmDate.AddDays(-1 * nBackDays)
            End If
            objDbCommand.Connection = objDbConnection

            ' The outer query numbers rows as slno in descending time order. It flags
            ' CurrentDayAppointment 'Y' when the booking falls on the database server's current
            ' date.
            sqlcmd = " select row_number() over (order by ptd_datetime desc) slno, ptd_datetime Ptd_datetime , initcap(DOC_NAME) DOC_NAME , Status ,ptc_remarks, val, APPSTATUS, "
            sqlcmd += "  PT_NO, PatientName,TOKEN,SESSIONNAME,SESSIONCODE,DO_CODE,MH_CODE,BK_SLNO,LH_CODE,decode(trunc(ptd_datetime),trunc(sysdate),'Y','N') CurrentDayAppointment,SERIALNO,MHC_ALIAS,MHC_DESC "
            sqlcmd += " from ( "
            ' ptd_datetime is rebuilt from PTD_DATE's day plus PTD_DATETIME's hour and minute with
            ' seconds set to 00. Status checks in order: Visited if PTC_MARK is 'Y', else
            ' Cancelled if adc_cancel is 'Y', else Not Visited if the day is before today, else
            ' Pending. An unmarked, uncancelled booking from yesterday therefore shows Not
            ' Visited.
            sqlcmd += " select ADVBOOKBLCK.PTD_DATE, To_date(to_char(ADVBOOKBLCK.PTD_DATE,'dd/MM/yyyy') || ' ' || to_char(ptd_datetime,'hh24:mi') || ':00','dd/MM/yyyy hh24:mi:ss') ptd_datetime ,DOC_NAME ,decode(PTC_MARK,'Y','Visited',decode( adc_cancel,'Y','Cancelled',decode(sign(trunc(ADVBOOKBLCK.PTD_DATE)-trunc(sysdate)),-1,'Not Visited','Pending'))) Status ,ptc_remarks, "
            ' val is 1 for visited bookings or those with adc_cancel 'Y', otherwise 0. APPSTATUS
            ' is R while the booking's end time is still ahead of the database clock and O once it
            ' has passed.
            sqlcmd += " decode(PTC_MARK,'Y',1,decode( adc_cancel,'Y',1,0)) val , CASE WHEN PTD_TODATETIME>sysdate THEN 'R' ELSE 'O' END AS  APPSTATUS, "
            sqlcmd += " ADVBOOKBLCK.PT_NO, ADVBOOKBLCK.PTC_NAME PatientName, "
            ' The session name comes from a scalar subquery on CSESSION, so a booking with no
            ' matching session still appears with a null SESSIONNAME.
            sqlcmd += " DON_TOKEN TOKEN,(SELECT CSESSION.CSC_DESC FROM CSESSION WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE ) SESSIONNAME,CS_CODE SESSIONCODE,ADVBOOKBLCK.DO_CODE,ADVBOOKBLCK.MH_CODE,BK_SLNO,ADVBOOKBLCK.LH_CODE,APN_SERIALNO SERIALNO,MULTIHOSPITAL.MHC_ALIAS,MULTIHOSPITAL.MHC_DESC "
            ' Doctor and MULTIHOSPITAL are inner joins, so bookings lacking either row are
            ' excluded. The trailing "and" requires the date clause appended next.
            sqlcmd += " from ADVBOOKBLCK,doctor,MULTIHOSPITAL where doctor.do_code=ADVBOOKBLCK.do_code  and ADVBOOKBLCK.MH_CODE = MULTIHOSPITAL.MH_CODE and "
            If FutureApp = True Then
                ' With FutureApp True the lower bound is the start of the database's current day,
                ' and FrmDate and nBackDays play no part.
                sqlcmd += " ADVBOOKBLCK.PTD_DATE >= trunc(SYSDATE) and "
            Else
                ' The date is written with the invariant culture so its dd/MM/yyyy text matches
                ' the to_date mask whatever the server's regional settings.
                sqlcmd += " ADVBOOKBLCK.PTD_DATE >= To_Date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "
            End If
            ' OLE DB binds ? markers by position, not by name, so the three parameters below must
            ' be added in this order; the phone value is bound twice, once per column.
            sqlcmd += "   (ADVBOOKBLCK.PTC_MOBILE LIKE '%' || ? || '%' OR ADVBOOKBLCK.PTC_CONTACT LIKE '%' || ? || '%' ) AND PTC_NAME LIKE '%' || ? || '%' "
            objDbCommand.Parameters.AddWithValue("@PtMobile", ptPhone.Trim())
            objDbCommand.Parameters.AddWithValue("@PtContact", ptPhone.Trim())
            objDbCommand.Parameters.AddWithValue("@PtName", ptName.Trim())
            ' The doctor filter and its parameter are added only for a non-blank DoCode, after the
            ' first three, keeping the positional order intact.
            If DoCode.Trim.Length > 0 Then
                sqlcmd += "   AND (ADVBOOKBLCK.DO_CODE = ?) "
                objDbCommand.Parameters.AddWithValue("@DoCode", DoCode.Trim())
            End If

            ' Closes the derived table opened after FROM; the outer ORDER BY sorts on the rebuilt
            ' ptd_datetime.
            sqlcmd += ") order by  ptd_datetime desc "

            objDbCommand.CommandText = sqlcmd
            ' DataTable.Load reads the whole result set, and the Using block closes the reader
            ' before the connection is closed.
            Using reader As OleDbDataReader = objDbCommand.ExecuteReader
                objDataTable.Load(reader)
            End Using
            objDbConnection.Close()
            Return (objDataTable)
        Catch ex As Exception
            ' Builds the log text from reflection on the current method and the current HTTP
            ' request's raw URL, then passes the exception itself along.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returs the Past Appointments
    ''' </summary>
    Public Function GetVisitDetails(ByVal Hospital As String, ByVal dFromDate As Date, ByVal dTodate As Date, ByVal username As String) As DataTable
        ' Returns arrived bookings that have a visit record for one hospital, one ADV_FROM value
        ' matching username, and a booking-date range. Its columns use the same ApBk_ naming as
        ' GetCancelledAppointments.
        Dim objAppSettings As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim AppPermissionList As New List(Of UserGroupDto)()
        Dim objDataTable As New DataTable
        Dim sqlcmd As String = ""
        Try
            objDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objDbConnection.Open()

            objDbCommand.Connection = objDbConnection

            sqlcmd = "SELECT A.BK_SLNO ApBk_SLNO, "
            sqlcmd += "  A.LH_CODE ApBk_LocalHospitalCode, "
            sqlcmd += "TO_CHAR(visitmast.VSD_DATE,'dd/MM/yyyy')VSD_DATE,D.CSC_ALIAS,"
            sqlcmd += "  A.DO_CODE ApBk_DoctorCode, "
            sqlcmd += "  A.PTD_DATE ApBk_AppDate, "
            sqlcmd += "  TO_CHAR(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
            sqlcmd += "  A.DON_TOKEN ApBk_AppToken, "
            sqlcmd += "  A.CS_CODE ApBk_SessionCode, "
            sqlcmd += "  A.PT_NO ApBk_PtNo, "
            sqlcmd += "  A.PTD_DATETIME ApBk_AppFrom, "
            sqlcmd += "  A.PTD_TODATETIME ApBk_AppTo, "
            ' Times are also returned as HHMM numbers for numeric comparison, e.g. 09:30 becomes
            ' 930 and 14:05 becomes 1405.
            sqlcmd += "  TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, "
            sqlcmd += "  TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
            sqlcmd += "  A.MH_CODE ApBk_AppHospitalCode, "
            sqlcmd += "  A.SA_CODE ApBk_PtSalutationCode, "
            ' The display name is the salutation alias with its dots removed, then ". " and the
            ' patient name, in initial caps, e.g. alias "Mr." gives "Mr. " before the name.
            ' Because salutation is outer-joined, a missing alias leaves a leading ". ".
            sqlcmd += "  INITCAP(REPLACE(I.SAC_ALIAS,'.','') "
            sqlcmd += "  || '. ' "
            sqlcmd += "  || A.PTC_NAME) ApBk_PtName, "
            sqlcmd += "  NVL(A.PTC_ADD1,' ') ApBk_PtAddress, "
            sqlcmd += "  NVL(A.PTC_EMAIL,' ') ApBk_PtEmail, "
            sqlcmd += "  NVL(A.PTC_MOBILE,'') ApBk_PtMobile, "
            sqlcmd += "  NVL(A.PTC_CONTACT,'') ApBk_PtPhone, "
            sqlcmd += "  NVL(A.PTC_REMARKS,'') ApBk_AppRemarks, "
            ' The created-on value falls back to DOD_EDDATE when ADD_DATE is null.
            sqlcmd += "  NVL(A.ADD_DATE,A.DOD_EDDATE) ApBk_AppCreatedOn, "
            sqlcmd += "  A.US_CODE ApBk_AppUserCode, "
            sqlcmd += "  NVL(A.PTC_STANDBY,'N') ApBk_AppStandBy, "
            sqlcmd += "  NVL(A.PTC_CONFIRM,'N') ApBk_AppConfirm, "
            sqlcmd += "  NVL(A.ADC_CANCEL,'N') ApBk_AppCancel, "
            sqlcmd += "  A.ADV_CANCELREMARK ApBk_AppCancelRemark, "
            sqlcmd += "  NVL(A.PTC_MARK,'N') ApBk_AppArrivalMark, "
            sqlcmd += "  A.ADV_FROM ApBk_AppFromModule, "
            sqlcmd += "  A.ADV_EDDATE EditDate, "

            sqlcmd += "  INITCAP(B.DOC_NAME) DOC_NAME, "
            ' Maps the sex codes M, F, T and O to words; any other code, or a null from the
            ' outer-joined patient, becomes Other.
            sqlcmd += "  DECODE(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, "
            sqlcmd += "  INITCAP(NVL(H.PTC_NATIONALITY,' ')) Nationality, "
            sqlcmd += "  NVL(PTN_YEARAGE,0) YearAge, "
            sqlcmd += "  NVL(PTN_MONTHAGE,0) MonthAge, "
            sqlcmd += "  NVL(PTN_DAYAGE,0) DayAge, "
            ' Prefers the landline stored on the booking and uses the patient record's landline
            ' only when the booking has none.
            sqlcmd += "  NVL(A.ADC_LOPHONE,H.ptc_lophone) ptc_lophone "
            sqlcmd += "    FROM advbookblck A, "
            sqlcmd += "  salutation I, "
            sqlcmd += "  Doctor B, "
            sqlcmd += "  Patient H, "
            sqlcmd += "  visitmast,visitdetl, CSession D "
            ' visitmast, visitdetl and CSession are inner joins, so a booking appears only when it
            ' has a visit detail row and a session. Salutation, doctor and patient are outer joins
            ' marked (+) and do not drop rows.
            sqlcmd += "  WHERE visitmast.VSC_SLNO=visitdetl.VSC_SLNO "
            sqlcmd += "   AND visitdetl.BK_SLNO           =A.BK_SLNO "
            sqlcmd += "   AND A.SA_CODE           =I.SA_CODE(+) "
            sqlcmd += "    AND A.DO_CODE           =B.DO_CODE(+) "
            sqlcmd += "    AND A.PT_NO             =H.PT_NO(+) "
            ' Keeps only bookings marked as arrived; a null mark counts as 'N'.
            sqlcmd += "    AND  NVL(A.PTC_MARK,'N')='Y' "
            sqlcmd += "   AND A.CS_CODE=D.CS_CODE"
            ' Excludes visits whose master row carries any cancel value.
            sqlcmd += "    AND visitmast.VSC_CANCEL is null   "

            sqlcmd += "    and  A.MH_CODE = ?"
            ' A Nothing hospital is bound as an empty string rather than throwing.
            objDbCommand.Parameters.AddWithValue("@MhCode", If(Hospital, String.Empty))
            sqlcmd += "   and A.ADV_FROM = ?"
            ' username is trimmed before binding, so a Nothing username throws here and the method
            ' returns Nothing.
            objDbCommand.Parameters.AddWithValue("@AdvFrom", username.Trim())
            ' The range spans whole days from 00:00:00 on dFromDate to 23:59:59 on dTodate,
            ' ignoring the time part of both arguments; equal dates cover that entire day.
            sqlcmd += "  and A.PTD_DATE > = to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sqlcmd += "   and A.PTD_DATE <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            objDbCommand.CommandText = sqlcmd
            Using reader As OleDbDataReader = objDbCommand.ExecuteReader
                objDataTable.Load(reader)
            End Using
            objDbConnection.Close()
            Return (objDataTable)
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up an active central user (AUC_STATUS 'Y') by username and authorization id and
    ''' returns the matching rows. The caller decides success from the row count, and Nothing comes
    ''' back only on an error.
    ''' </summary>
    Public Function AuthenticateCentralUser(ByVal UserName As String, ByVal gAuthorizationID As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbCommand As New OleDbCommand
        Dim objDbConnection As New OleDbConnection
        Dim objDataTable As New DataTable
        Dim sqlcmd As String = ""
        Try
            objDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection

            ' The username match ignores case because both the column and the bound value
            ' (uppercased below) are compared in upper case. The authorization id must match
            ' exactly after trimming.
            sqlcmd = " SELECT * FROM APICENTRALUSERS WHERE UPPER(AUC_USERNAME) = ? AND AUC_AUTHID = ? AND AUC_STATUS='Y' "
            objDbCommand.Parameters.AddWithValue("@UserName", UserName.Trim().ToUpper())
            objDbCommand.Parameters.AddWithValue("@AuthId", gAuthorizationID.Trim())
            objDbCommand.CommandText = sqlcmd
            Using reader As OleDbDataReader = objDbCommand.ExecuteReader
                objDataTable.Load(reader)
            End Using
            objDbConnection.Close()
            Return (objDataTable)
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to four of the patient's most recent distinct visits, each with doctor name, fee
    ''' and hospital alias and description.
    ''' </summary>
    Public Function GetLastFourVisits(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sqlcmd As String = ""
        Try
            objDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection

            ' Rows are sorted newest first inside the middle query before rownum is applied
            ' outside it. Oracle assigns rownum before an ORDER BY at the same level, so moving
            ' the sort outward would keep four arbitrary rows.
            sqlcmd += "SELECT DISTINCT VSD_DATE, "
            sqlcmd += "  DOC_NAME, "
            sqlcmd += "  VSC_FEES,MHC_ALIAS,MHC_DESC "
            sqlcmd += "FROM "
            sqlcmd += "  (SELECT DISTINCT VSD_DATE, "
            sqlcmd += "    DOC_NAME, "
            sqlcmd += "    VSC_FEES,MHC_ALIAS,MHC_DESC "
            sqlcmd += "  FROM "
            ' The first branch takes visit details recorded directly under the patient number; the
            ' doctor is outer-joined, so a missing doctor leaves DOC_NAME null.
            sqlcmd += "    (SELECT visitdetl.VSD_DATE, "
            sqlcmd += "      DOCTOR.DOC_NAME, "
            sqlcmd += "      visitdetl.VSC_FEES, NVL(MULTIHOSPITAL.MHC_ALIAS,'') MHC_ALIAS,  NVL(MULTIHOSPITAL.MHC_DESC,'') MHC_DESC "
            sqlcmd += "    FROM visitdetl, "
            sqlcmd += "      DOCTOR,MULTIHOSPITAL "
            sqlcmd += "  WHERE visitdetl.pt_no          = ?"
            ' Both ? markers in this query receive the same patient number, once per UNION ALL
            ' branch, in marker order.
            objDbCommand.Parameters.AddWithValue("@VisitPtNo", If(ptno, String.Empty))
            sqlcmd += "        AND visitdetl.MH_CODE  =MULTIHOSPITAL.MH_CODE "
            sqlcmd += "    AND visitdetl.DO_CODE=DOCTOR.DO_CODE(+) "
            ' UNION ALL keeps duplicates between the branches, and the DISTINCT in the enclosing
            ' select then collapses identical date, doctor, fee and hospital rows.
            sqlcmd += "    UNION ALL "
            ' The second branch reaches visit details through VISITKEY rows that carry the patient
            ' number, using the visit date stored on VISITKEY.
            sqlcmd += "    SELECT VISITKEY.VSD_DATE, "
            sqlcmd += "      DOCTOR.DOC_NAME, "
            sqlcmd += "      visitdetl.VSC_FEES, NVL(MULTIHOSPITAL.MHC_ALIAS,'') MHC_ALIAS,  NVL(MULTIHOSPITAL.MHC_DESC,'') MHC_DESC "
            sqlcmd += "    FROM visitdetl, "
            sqlcmd += "      DOCTOR, "
            sqlcmd += "      VISITKEY,MULTIHOSPITAL "
            sqlcmd += "  WHERE VISITKEY.pt_no          = ?"
            objDbCommand.Parameters.AddWithValue("@KeyPtNo", If(ptno, String.Empty))
            sqlcmd += "        AND visitdetl.MH_CODE  =MULTIHOSPITAL.MH_CODE "
            sqlcmd += "     AND visitdetl.VSC_SLNO =VISITKEY.VSC_SLNO(+) "
            sqlcmd += "    AND visitdetl.DO_CODE  =DOCTOR.DO_CODE(+) "
            sqlcmd += "    ) "
            sqlcmd += "  ORDER BY VSD_DATE DESC "
            sqlcmd += "  ) "
            ' rownum < 5 admits rows 1 to 4, so at most four visits come back; the outer ORDER BY
            ' restores date order on that final set.
            sqlcmd += "WHERE rownum <5 "
            sqlcmd += "ORDER BY VSD_DATE DESC"

            objDbCommand.CommandText = sqlcmd
            Using reader As OleDbDataReader = objDbCommand.ExecuteReader
                objDataTable.Load(reader)
            End Using
            objDbConnection.Close()
            Return (objDataTable)
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to four of the patient's latest inpatient admissions with admission and discharge
    ''' dates, doctor name and hospital alias and description.
    ''' </summary>
    Public Function GetLastFourAdmissionDetl(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sqlcmd As String = ""
        Try
            objDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection

            sqlcmd = " SELECT * FROM ( SELECT IPADMISS.IPD_DATE,IPD_DISC, "
            sqlcmd += "  DOCTOR.DOC_NAME,  NVL(MULTIHOSPITAL.MHC_ALIAS,'') MHC_ALIAS,  NVL(MULTIHOSPITAL.MHC_DESC,'') MHC_DESC "
            sqlcmd += " FROM IPADMISS, "
            sqlcmd += "  DOCTOR,MULTIHOSPITAL "
            ' The hospital join on IPC_MHCODE is inner, so admissions without a matching hospital
            ' row are left out, while the doctor join is outer.
            sqlcmd += " WHERE IPADMISS.pt_no   = ?"
            objDbCommand.Parameters.AddWithValue("@PtNo", If(ptno, String.Empty))
            sqlcmd += "  AND IPADMISS.IPC_MHCODE =MULTIHOSPITAL.MH_CODE "
            sqlcmd += " AND IPADMISS.DO_CODE   =DOCTOR.DO_CODE(+) "
            ' Sorting inside the subquery, before rownum < 5 is applied outside, makes the four
            ' rows kept the most recent by IPD_DATE.
            sqlcmd += " ORDER BY IPD_DATE DESC"
            sqlcmd += " ) WHERE rownum             <5 "
            objDbCommand.CommandText = sqlcmd
            Using reader As OleDbDataReader = objDbCommand.ExecuteReader
                objDataTable.Load(reader)
            End Using
            objDbConnection.Close()
            Return (objDataTable)
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bookings for one hospital within a date range, optionally for a single doctor,
    ''' ordered by day and start time. Each row carries ApBk_AppCancel as 'Y' or 'N' together with
    ''' the cancel remark, editor name, speciality, session and both hospital descriptions.
    ''' </summary>
    Public Function GetCancelledAppointments(ByVal HoCode As String, ByVal sDoctors As String, ByVal Fromdate As Date, ByVal todate As Date) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbConnection As New OleDbConnection
        Dim objDbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sqlcmd As String = ""
        Try
            objDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objDbConnection.Open()
            objDbCommand.Connection = objDbConnection

            sqlcmd = " SELECT "
            sqlcmd += "A.BK_SLNO ApBk_SLNO,A.LH_CODE ApBk_LocalHospitalCode,A.DO_CODE ApBk_DoctorCode,A.PTD_DATE ApBk_AppDate,to_char(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
            sqlcmd += "A.DON_TOKEN ApBk_AppToken, A.CS_CODE ApBk_SessionCode, A.PT_NO ApBk_PtNo, A.PTD_DATETIME ApBk_AppFrom, A.PTD_TODATETIME ApBk_AppTo,  "
            sqlcmd += " TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
            sqlcmd += "A.MH_CODE ApBk_AppHospitalCode,A.SA_CODE ApBk_PtSalutationCode,INITCAP(replace(I.SAC_ALIAS,'.','') || '. ' || A.PTC_NAME) ApBk_PtName,nvl(A.PTC_ADD1,' ') ApBk_PtAddress,nvl(A.PTC_EMAIL,' ') ApBk_PtEmail,  "
            sqlcmd += "nvl(A.PTC_MOBILE,'') ApBk_PtMobile,nvl(A.PTC_CONTACT,'') ApBk_PtPhone, nvl(A.PTC_REMARKS,'') ApBk_AppRemarks, "
            sqlcmd += "nvl(A.ADD_DATE,A.DOD_EDDATE) ApBk_AppCreatedOn,A.US_CODE ApBk_AppUserCode,nvl(A.PTC_STANDBY,'N') ApBk_AppStandBy,nvl(A.PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(A.ADC_CANCEL,'N') ApBk_AppCancel,  "
            sqlcmd += "A.ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(A.PTC_MARK,'N') ApBk_AppArrivalMark, A.ADV_FROM ApBk_AppFromModule, A.ADV_EDDATE EditDate , "
            sqlcmd += "INITCAP(B.DOC_NAME) DOC_NAME,INITCAP(C.SPC_DESC) SPC_DESC, INITCAP(D.CSC_DESC) CSC_DESC,E.MHC_DESC AppHospital,F.MHC_DESC LocalHosiptal,INITCAP(nvl(G.USC_NAME,'')) EditedBy,decode(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, H.PTD_DOB Dob, "
            ' The doubled quotes produce a quoted Oracle alias, so the column name stays exactly
            ' "Session" instead of being uppercased.
            sqlcmd += "INITCAP(NVL(H.PTC_NATIONALITY,' ')) Nationality, NVL(PTN_YEARAGE,0) YearAge, NVL(PTN_MONTHAGE,0) MonthAge, NVL(PTN_DAYAGE,0) DayAge,H.PTC_PATIENTIMAGENAME PatientPhoto,NVL(A.ADC_LOPHONE,H.ptc_lophone) ptc_lophone,D.CSC_ALIAS ""Session"" "
            ' Doctor, Speciality, CSession and the booking hospital E are inner joins, so a doctor
            ' without a speciality row drops the booking. Users, Patient, salutation and the local
            ' hospital F are outer joins.
            sqlcmd += "from advbookblck A, Doctor B, Speciality C, CSession D,MultiHospital E,MultiHospital F,Users G,Patient H,salutation I where  "
            sqlcmd += "A.DO_CODE=B.DO_CODE and B.SP_CODE=C.SP_CODE and A.CS_CODE=D.CS_CODE AND "
            sqlcmd += "A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND A.US_CODE=G.US_CODE(+) AND "
            sqlcmd += "A.PT_NO=H.PT_NO(+) and A.SA_CODE=I.SA_CODE(+) AND "

            sqlcmd += "A.LH_CODE= F.MH_CODE(+) "
            ' Whole-day bounds as in GetVisitDetails: 00:00:00 on Fromdate through 23:59:59 on
            ' todate.
            sqlcmd += "and A.PTD_DATE > = to_date('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sqlcmd += " and A.PTD_DATE <= to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' sDoctors is compared as a single doctor code with equality and is added only when
            ' non-blank. A Nothing value throws at Trim, and the method returns Nothing.
            If sDoctors.Trim.Length > 0 Then
                sqlcmd += " and  A.DO_CODE = ?"
                objDbCommand.Parameters.AddWithValue("@DoCode", sDoctors)
            End If
            ' The hospital parameter is added after the optional doctor parameter to match the
            ' order of the ? markers; a Nothing HoCode is bound as an empty string.
            sqlcmd += " and  A.MH_CODE = ?"
            objDbCommand.Parameters.AddWithValue("@MhCode", If(HoCode, String.Empty))
            sqlcmd += " order by A.PTD_DATE, A.PTD_DATETIME"

            objDbCommand.CommandText = sqlcmd
            Using reader As OleDbDataReader = objDbCommand.ExecuteReader
                objDataTable.Load(reader)
            End Using
            objDbConnection.Close()
            Return (objDataTable)
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDbCommand.Dispose()
            objDbConnection.Dispose()
        End Try
    End Function
End Class
