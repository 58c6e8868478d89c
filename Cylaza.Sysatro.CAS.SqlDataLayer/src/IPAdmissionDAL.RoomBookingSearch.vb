' Read-only lookups for in-patient admission screens, run against an Oracle database through
' OleDb: room booking searches, a single booking, room allocation history, discharge lists,
' admission details, and single values from database functions. Each method opens its own
' connection from the AppSettings connection string and builds its SQL text. It binds the '?'
' markers by position, then either loads a DataTable or reads a scalar, and disposes the command
' and connection in Finally. The methods share no state, so they can be called in any order. On an
' exception each one logs through AppSettings.SaveTextToFile with the current request URL and
' returns Nothing, except getipno, which returns an empty string; with Option Strict Off, scalar
' Object results go into String variables without explicit casts.
Option Strict Off
Imports System.Data.OleDb
Imports System.IO
Imports System.Globalization
Imports System.Web


Partial Public Class IPAdmissionDAL


    ''' <summary>
    ''' Returns the room bookings for one hospital code whose BKD_DATE falls between the start of
    ''' frmDate's day and the last second of toDate's day, newest first, with an optional extra
    ''' predicate. The dates are formatted to text and embedded in the SQL, and the hospital code is
    ''' the only bound parameter.
    ''' </summary>
    Public Function GetRoomBookingSearchData(ByVal MhCode As String, ByVal frmDate As DateTime, ByVal toDate As DateTime, Optional ByVal sFilterConditions As String = "") As DataTable

        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlStr As String = ""
        dt = New DataTable

        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            ' BKD_DATE and BKD_BOOKING come back as text through to_char, so the DataTable columns
            ' are strings, not dates. BKD_DATE uses a 12-hour clock with AM/PM, so 14:05 becomes
            ' "02:05:00 PM".
            sqlStr = "   SELECT BEDBOOKING.BK_SLNO, "
            sqlStr = sqlStr & "        to_char(BEDBOOKING.BKD_DATE,'dd/MM/yyyy hh:mi:ss AM') BKD_DATE,"
            sqlStr = sqlStr & "         BEDBOOKING.PT_NO, "
            sqlStr = sqlStr & "         BEDBOOKING.PTC_PTNAME, "
            sqlStr = sqlStr & "         BEDBOOKING.RT_CODE, "
            sqlStr = sqlStr & "         BEDBOOKING.DO_CODE, "
            sqlStr = sqlStr & "         to_char(BEDBOOKING.BKD_BOOKING,'dd/MM/yyyy') BKD_BOOKING, "
            ' Status codes A, C and F are turned into words. The CASE has no ELSE, so any other
            ' code, or a null, comes back as a null BKC_CANCEL.
            sqlStr = sqlStr & "  case when   BEDBOOKING.BKC_CANCEL ='A'  then 'Allotted' "
            sqlStr = sqlStr & "      when   BEDBOOKING.BKC_CANCEL ='C'  then 'Cancelled' "
            sqlStr = sqlStr & "      when   BEDBOOKING.BKC_CANCEL ='F'  then 'Carry Forward' "
            sqlStr = sqlStr & "     end as BKC_CANCEL, "
            sqlStr = sqlStr & "         ROOMTYPE.RTC_DESC, "
            sqlStr = sqlStr & "         DOCTOR.DOC_NAME "
            ' Comma joins make ROOMTYPE and DOCTOR inner joins, so a booking whose RT_CODE or
            ' DO_CODE has no matching row is left out of the results.
            sqlStr = sqlStr & "    FROM BEDBOOKING,ROOMTYPE,DOCTOR "
            sqlStr = sqlStr & "   WHERE BEDBOOKING.BKC_MHCODE = ? "
            sqlStr = sqlStr & "   AND BEDBOOKING.RT_CODE=ROOMTYPE.RT_CODE "
            sqlStr = sqlStr & "   AND DOCTOR.DO_CODE=BEDBOOKING.DO_CODE  "
            ' The from date is cut to midnight of its day and the to date is extended to 23:59:59,
            ' so both end days are included whole; a from value at 14:30 still matches a booking
            ' made at 09:00 that day. InvariantCulture keeps the '/' separators fixed, which the
            ' dd/mm/yyyy mask of TO_DATE needs whatever the thread culture is.
            sqlStr = sqlStr & " AND  BEDBOOKING.BKD_DATE between TO_DATE ('" & frmDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')   "
            sqlStr = sqlStr & " AND  TO_DATE ('" & toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "

            ' The caller's filter is pasted in as raw SQL after AND, so it must be a complete
            ' predicate, and an empty string adds nothing. AND binds tighter than OR, so a filter
            ' containing OR needs its own parentheses, or it would match rows outside the hospital
            ' and date limits.
            If sFilterConditions.Length > 0 Then
                sqlStr = sqlStr & "AND "
                sqlStr = sqlStr & sFilterConditions
            End If
            ' The qualified name refers to the table's date column, not the to_char alias, so the
            ' order follows the real timestamp rather than the text.
            sqlStr = sqlStr & "ORDER BY BEDBOOKING.BKD_DATE DESC "
            objCmd.CommandText = sqlStr
            ' OleDb binds '?' markers by position, and this single parameter fills the BKC_MHCODE
            ' marker. A Nothing code is replaced by an empty string, so the parameter is given a
            ' string value.
            objCmd.Parameters.AddWithValue("?", If(MhCode, ""))

            ' DataTable.Load reads the whole result, and the Using block closes the reader before
            ' Finally disposes the connection.
            Using drTemp As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(drTemp)
            End Using

            Return dt

        Catch Exp As Exception
            ' The log entry reads HttpContext.Current.Request, so this path depends on running
            ' inside an ASP.NET request. After logging, Nothing is returned, so callers must check
            ' for Nothing before using the table.
            appSett.SaveTextToFile("Method : " & _
             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             System.Reflection.MethodBase.GetCurrentMethod().Name & _
             " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
             " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and error paths, after the return value is set, so
            ' the connection is released whether Return dt or Return Nothing ran.
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one booking by its serial number BK_SLNO, including the hospital and reason codes.
    ''' Unlike the search above, it returns the status as its stored code, so callers compare
    ''' against A, C or F themselves.
    ''' </summary>
    Public Function GetRoomBookingData(ByVal Slno As String) As DataTable

        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlStr As String = ""
        dt = New DataTable

        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            sqlStr = "   SELECT BEDBOOKING.BK_SLNO, "
            sqlStr = sqlStr & "           to_char(BEDBOOKING.BKD_DATE,'dd/MM/yyyy hh:mi:ss AM') BKD_DATE, "
            sqlStr = sqlStr & "            BEDBOOKING.PT_NO,  "
            sqlStr = sqlStr & "            BEDBOOKING.PTC_PTNAME,    "
            sqlStr = sqlStr & "            BEDBOOKING.RT_CODE,            "
            sqlStr = sqlStr & "            BEDBOOKING.do_code,           "
            sqlStr = sqlStr & "           to_char(BEDBOOKING.BKD_BOOKING,'dd/MM/yyyy') BKD_BOOKING,    "
            sqlStr = sqlStr & "            BEDBOOKING.BKC_CANCEL, "
            sqlStr = sqlStr & "            BEDBOOKING.BKC_MHCODE,BEDBOOKING.RS_CODE, "
            sqlStr = sqlStr & "                ROOMTYPE.RTC_DESC, "
            sqlStr = sqlStr & "         DOCTOR.DOC_NAME, "
            sqlStr = sqlStr & "         ADMNREASON.RSC_DESC "
            ' ROOMTYPE and DOCTOR are inner joins, while the (+) on ADMNREASON makes that one an
            ' outer join. A booking with no matching RS_CODE still comes back, with RSC_DESC null,
            ' but one missing its room type or doctor returns no row.
            sqlStr = sqlStr & "    FROM BEDBOOKING,ROOMTYPE,DOCTOR,ADMNREASON "
            sqlStr = sqlStr & "WHERE BEDBOOKING.BK_SLNO = ? "
            sqlStr = sqlStr & "  AND BEDBOOKING.RT_CODE=ROOMTYPE.RT_CODE "
            sqlStr = sqlStr & "   AND DOCTOR.DO_CODE=BEDBOOKING.DO_CODE "
            sqlStr = sqlStr & "   AND ADMNREASON.RS_CODE(+)=BEDBOOKING.RS_CODE "
            objCmd.CommandText = sqlStr
            objCmd.Parameters.AddWithValue("?", If(Slno, ""))

            Using drTemp As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(drTemp)
            End Using

            Return dt

        Catch Exp As Exception
            appSett.SaveTextToFile("Method : " & _
             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             System.Reflection.MethodBase.GetCurrentMethod().Name & _
             " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
             " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gets an IP number for a patient number and hospital code by calling the FIND_IPNO database
    ''' function through the one-row DUAL table.
    ''' </summary>
    Public Function getipno(ByVal patno As String, ByVal mhcode As String) As String
        Dim objAppsett As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim ipno As String
        ipno = ""
        Try
            conn.ConnectionString = objAppsett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            ' The two markers are filled in the order the parameters are added below: patient
            ' number first, then hospital code. Swapping the two AddWithValue lines would swap the
            ' function's arguments.
            sqlQuery = " select  NVL(FIND_IPNO(?,?),'') from dual "
            objCmd.CommandText = sqlQuery
            objCmd.Parameters.AddWithValue("?", If(patno, ""))
            objCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Concatenating with "" turns a DBNull or Nothing scalar into an empty string, so
            ' success yields a string. The error path also returns "", so a caller sees the same
            ' value for a failure and for no IP number.
            ipno = objCmd.ExecuteScalar & ""
            Return ipno
        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads IPD_WDATE from IPPARAM for a hospital code and returns it as text; Convert.ToString
    ''' gives "" for a DBNull value.
    ''' </summary>
    Public Function getdat(ByVal mhcode As String) As String
        Dim objAppsett As New AppSettings
        Dim dt As New DataTable
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim datt As String
        datt = ""
        Try
            conn.ConnectionString = objAppsett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            sqlQuery = " select ipd_wdate from ipparam where mh_code =? "
            objCmd.CommandText = sqlQuery
            objCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using drTemp As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(drTemp)
            End Using
            ' If no row matches, datt stays "", while an exception returns Nothing. If several
            ' rows match, only the first one the reader returned is used.
            If dt.Rows.Count > 0 Then datt = Convert.ToString(dt.Rows(0)(0))
            Return datt

        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists every room allocation in RMALL for one IP number, oldest occupancy first, with bed,
    ''' nursing station, room type, doctor and the recording user's name.
    ''' </summary>
    Public Function getpatdetails(ByVal ipno As String) As DataTable
        Dim objAppsett As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim patdt As System.Data.DataTable
        patdt = New DataTable
        Try
            conn.ConnectionString = objAppsett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            sqlQuery = " SELECT ipadmiss.pt_no,   "
            sqlQuery = sqlQuery & "            salutation.sac_alias,   "
            sqlQuery = sqlQuery & "            ipadmiss.ptc_ptname,   "
            sqlQuery = sqlQuery & "            doctor.doc_name,   "
            sqlQuery = sqlQuery & "            BED.BDC_NO,     "
            sqlQuery = sqlQuery & "         NURSTATION.NSC_ALIAS,     "
            ' decode maps P and B to words, and any other value gives null.
            sqlQuery = sqlQuery & "        decode(RMALL.RMC_OCCUPBY,'P','Patient','B','By Stander') RMC_OCCUPBY,  "
            sqlQuery = sqlQuery & "         RMALL.RMD_OCCUPDATE,   "
            sqlQuery = sqlQuery & "          RMALL.RMD_RELESEDATE ,        "
            ' Counts the days stayed: both dates are cut to midnight and subtracted, and sysdate
            ' stands in for an allocation not yet released. An allocation occupied at 23:00 and
            ' released two calendar days later at 01:00 gives 2, and a same-day release gives 0.
            sqlQuery = sqlQuery & "            TRUNC (nvl(RMD_RELESEDATE,sysdate)) -TRUNC(RMD_OCCUPDATE)dt, "
            sqlQuery = sqlQuery & "              rmall.rm_slno,   "
            sqlQuery = sqlQuery & "            rmall.ip_no,   "
            sqlQuery = sqlQuery & "            rmall.bd_code,   "
            sqlQuery = sqlQuery & "            rmall.rmc_occuptype,   "
            sqlQuery = sqlQuery & "            rmall.RMc_RELESEtype,  "
            sqlQuery = sqlQuery & "            rmall.RMC_OCCUPBY,  "
            sqlQuery = sqlQuery & "            rmall.RMC_RLNO,   "
            sqlQuery = sqlQuery & "            rmall.RMN_NO  , rmall.ip_no    , users.usc_name, bed.rt_code,  "
            sqlQuery = sqlQuery & "            ROOMTYPE.RT_CODE , ROOMTYPE.RTC_DESC,ROOMTYPE.RTC_ALIAS   "
            sqlQuery = sqlQuery & "    FROM RMALL,     "
            sqlQuery = sqlQuery & "         BED,     "
            sqlQuery = sqlQuery & "         NURSTATION  , ipadmiss,  "
            sqlQuery = sqlQuery & "         roomtype, salutation, doctor, users  "
            ' Every join is an inner join, including USERS and SALUTATION. An allocation whose
            ' bed, station, admission, salutation, room type, doctor or user has no matching row
            ' drops out of the list.
            sqlQuery = sqlQuery & "   WHERE ( BED.BD_CODE = RMALL.BD_CODE ) and    "
            sqlQuery = sqlQuery & "         ( NURSTATION.NS_CODE = BED.NS_CODE )    and   "
            sqlQuery = sqlQuery & "            ( rmall.ip_no = ipadmiss.ip_no) and   "
            sqlQuery = sqlQuery & "            ( ipadmiss.sa_code = salutation.sa_code) and   "
            sqlQuery = sqlQuery & "            (ROOMTYPE.RT_CODE =BED.RT_CODE ) and  "
            sqlQuery = sqlQuery & "            ( ipadmiss.do_code = doctor.do_code) and   rmall.us_code = users.us_code and  "
            sqlQuery = sqlQuery + "            rmall.ip_no = ?  "
            sqlQuery = sqlQuery + "order by rmall.rmd_occupdate  "

            objCmd.CommandText = sqlQuery
            objCmd.Parameters.AddWithValue("?", If(ipno, ""))
            Using drTemp As OleDbDataReader = objCmd.ExecuteReader()
                patdt.Load(drTemp)
            End Using
            Return patdt
        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up a patient name by patient number as a single scalar. Option Strict Off lets the
    ''' Object from ExecuteScalar be converted to String implicitly, and no matching row yields
    ''' Nothing.
    ''' </summary>
    Public Function getpat(ByVal patnum As String) As String
        Dim objAppsett As New AppSettings
        Dim dt As New DataTable
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim pat As String
        pat = ""
        Try
            conn.ConnectionString = objAppsett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            sqlQuery = " select ptc_ptname from patient where pt_no =?  "
            objCmd.CommandText = sqlQuery
            objCmd.Parameters.AddWithValue("?", If(patnum, ""))
            pat = objCmd.ExecuteScalar
            Return pat
        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls the CHK_IPNO_DUPL database function with the patient number and hospital code, bound
    ''' in that order, and returns its one result as text.
    ''' </summary>
    Public Function getippat(ByVal patnum As String, ByVal mhcode As String) As String
        Dim objAppsett As New AppSettings
        Dim dt As New DataTable
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim pat As String
        pat = ""
        Try
            conn.ConnectionString = objAppsett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn
            ' NVL makes a null function result read as 'Y', so a caller cannot tell a null from a
            ' 'Y' returned by the function itself.
            sqlQuery = " select NVL(CHK_IPNO_DUPL(?,?),'Y') from dual "
            objCmd.CommandText = sqlQuery
            objCmd.Parameters.AddWithValue("?", If(patnum, ""))
            objCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            pat = objCmd.ExecuteScalar
            Return pat
        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Get Discharge Details
    ''' </summary>
    Public Function GetDischargeDetail(ByVal frmVal As DateTime, ByVal toVal As DateTime, ByVal mhcode As String, Optional ByVal Callfrom As String = "") As DataTable
        ' Lists discharged admissions for one hospital code whose IPD_DISC lies within the whole
        ' days from frmVal to toVal, latest discharge first and then by patient number. When
        ' called with "WE", the list is limited to doctors linked to the logged-in user.
        Dim dt As New DataTable
        Dim sqlQuery As String = ""
        Dim objConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim appSett As New AppSettings
        Try
            objConn.ConnectionString = appSett.GetConnectionString
            objConn.Open()
            cmd.Connection = objConn
            sqlQuery = "         "
            sqlQuery = sqlQuery & "         SELECT IPADMISS.IP_NO,   IPADMISS.IPD_DATE,   IPADMISS.PT_NO, initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME,  "
            sqlQuery = sqlQuery & "   IPADMISS.PTC_SEX,   IPADMISS.PTC_LOADD1,   IPADMISS.PTC_LOADD2,   IPADMISS.PTC_LOADD3,   IPADMISS.PTC_LOADD4,  "
            sqlQuery = sqlQuery & "      IPADMISS.PTC_LOPIN,   IPADMISS.PTC_LOPHONE,   IPADMISS.SA_CODE, IPADMISS.IPD_DISC, IPADMISS.IPC_STATUS ,   "
            sqlQuery = sqlQuery & "       IPADMISS.DO_CODE,IPADMISS.RS_CODE, ADMNREASON.RSC_DESC, ADMNREASON.RSN_ADVANCE,  ADMNREASON.RSN_ROUGH,  "
            sqlQuery = sqlQuery & "        ipadmiss.ptn_dayage, ipadmiss.ptn_monthage, ipadmiss.ptn_yearage,   "
            ' The doctor's name is prefixed with the alias of the doctor's own salutation, taken
            ' from a scalar subquery, so alias X and name Y give "X. Y". If the doctor has no
            ' salutation, Oracle's || skips the null and the result is ". Y".
            sqlQuery = sqlQuery & "                ((select SALUTATION.SAC_ALIAS from salutation where salutation.sa_code=DOCTOR.sa_code)  || '. ' || DOCTOR.DOC_NAME)doc_name   ,  BED.BDC_NO,     "
            sqlQuery = sqlQuery & "         NURSTATION.NSC_ALIAS,     "
            sqlQuery = sqlQuery & "        decode(RMALL.RMC_OCCUPBY,'P','Patient','B','By Stander') RMC_OCCUPBY,  "
            sqlQuery = sqlQuery & "         RMALL.BD_CODE , SALUTATION.SAC_ALIAS,patient.PTC_PATIENTIMAGENAME as PtPhoto              FROM IPADMISS, ADMNREASON,DOCTOR,RMALL,patient,     "
            sqlQuery = sqlQuery & "         BED,     "
            sqlQuery = sqlQuery & "         NURSTATION,SALUTATION    WHERE "
            ' nvl turns a null status into a space, so admissions with no IPC_STATUS are excluded
            ' along with those whose status is a space.
            sqlQuery = sqlQuery & "          ipadmiss.rs_code = admnreason.rs_code and nvl(ipadmiss.ipc_status, ' ')  <> ' ' "
            ' This uses the same whole-day range as the booking search: the from date at midnight
            ' and the to date at 23:59:59, both formatted with InvariantCulture to fit the
            ' dd/MM/yyyy mask.
            sqlQuery = sqlQuery & "  and ipd_disc between to_date('" & frmVal.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
            sqlQuery = sqlQuery & "          and to_date('" & toVal.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlQuery = sqlQuery & "  and (  IPADMISS.IPC_MHCODE= ?)AND IPADMISS.DO_CODE = DOCTOR.DO_CODE AND IPADMISS.SA_CODE =SALUTATION.SA_CODE "
            ' The hospital parameter is added as soon as its marker is written, so it is first in
            ' the collection. The optional user-code marker comes later in the text, and because
            ' binding is by position, its parameter must be added after this one.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            sqlQuery = sqlQuery & "  and  PATIENT.PT_NO =IPADMISS.PT_NO      AND  ( BED.BD_CODE = RMALL.BD_CODE ) and    "
            sqlQuery = sqlQuery & "         ( NURSTATION.NS_CODE = BED.NS_CODE ) and    "
            sqlQuery = sqlQuery & "         ( ( RMALL.IP_NO = IPADMISS.IP_NO ) AND    "
            ' Only allocations with release type D, or none, are joined, so a patient with several
            ' such RMALL rows appears once per row.
            sqlQuery = sqlQuery & "         ( nvl(RMALL.RMC_RELESETYPE,'D') = 'D') )  "
            ''for we reports
            If Callfrom = "WE" Then
                ' The doctor must be linked in USERDRLINK to the session's USerCODE.
                ' Convert.ToString turns a missing session value into an empty string rather than
                ' Nothing.
                sqlQuery = sqlQuery & " and  ipadmiss.do_code in (select do_code from userdrlink where us_code=?) "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("USerCODE")))
            End If
            sqlQuery = sqlQuery & " ORDER BY IPADMISS.ipd_disc desc,IPADMISS.PT_NO ASC   "
            cmd.CommandText = sqlQuery
            Using drTemp As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(drTemp)
            End Using
            ' The connection is closed before returning, and Dispose in Finally still runs
            ' afterwards.
            objConn.Close()
            Return dt
        Catch exp As Exception
            ' The catch logs but has no Return, so the function reaches End Function and returns
            ' Nothing, the same error result the other methods return explicitly.
            appSett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the details of one admission together with its bed, nursing station and occupancy,
    ''' found by matching the admission's BD_CODE against RMALL rows for the same IP number.
    ''' </summary>
    Public Function Getname(ByVal ipno As String) As DataTable
        Dim dt As New DataTable
        Dim sqlQuery As String = ""
        Dim objConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim appSett As New AppSettings
        Try
            objConn.ConnectionString = appSett.GetConnectionString
            objConn.Open()
            cmd.Connection = objConn
            sqlQuery = "  SELECT IPADMISS.IP_NO,  "
            sqlQuery = sqlQuery + "         IPADMISS.IPD_DATE,  "
            sqlQuery = sqlQuery + "         IPADMISS.PT_NO,  "
            sqlQuery = sqlQuery + "         INITCAP (IPADMISS.PTC_PTNAME) PTC_PTNAME,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_SEX,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_LOADD1,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_LOADD2,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_LOADD3,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_LOADD4,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_LOPIN,  "
            sqlQuery = sqlQuery + "         IPADMISS.PTC_LOPHONE,  "
            sqlQuery = sqlQuery + "         IPADMISS.SA_CODE,  "
            sqlQuery = sqlQuery + "         IPADMISS.IPD_DISC,  "
            sqlQuery = sqlQuery + "         IPADMISS.IPC_STATUS,  "
            sqlQuery = sqlQuery + "         IPADMISS.DO_CODE,  "
            sqlQuery = sqlQuery + "         IPADMISS.RS_CODE,  "
            sqlQuery = sqlQuery + "         ADMNREASON.RSC_DESC,  "
            sqlQuery = sqlQuery + "         ADMNREASON.RSN_ADVANCE,  "
            sqlQuery = sqlQuery + "         ADMNREASON.RSN_ROUGH,  "
            sqlQuery = sqlQuery + "         ipadmiss.ptn_dayage,  "
            sqlQuery = sqlQuery + "         ipadmiss.ptn_monthage,  "
            sqlQuery = sqlQuery + "         ipadmiss.ptn_yearage,  "
            sqlQuery = sqlQuery + "         SALUTATION.SA_CODE,  "
            sqlQuery = sqlQuery + "         SALUTATION.SAC_DESC,  "
            sqlQuery = sqlQuery + "         SALUTATION.SAC_SEX,  "
            sqlQuery = sqlQuery + "         SALUTATION.SAC_ALIAS,  "
            sqlQuery = sqlQuery + "         DOCTOR.DO_CODE,  "
            sqlQuery = sqlQuery + "         DOCTOR.DOC_NAME,  "
            sqlQuery = sqlQuery + "         DOCTOR.DOC_ALIAS,  "
            sqlQuery = sqlQuery + "         BED.BDC_NO,  "
            sqlQuery = sqlQuery + "         NURSTATION.NSC_ALIAS,  "
            sqlQuery = sqlQuery + "        decode(RMALL.RMC_OCCUPBY,'P','Patient','B','By Stander') RMC_OCCUPBY,  "
            sqlQuery = sqlQuery + "         RMALL.BD_CODE  "
            sqlQuery = sqlQuery + "    FROM IPADMISS,  "
            sqlQuery = sqlQuery + "         ADMNREASON,  "
            sqlQuery = sqlQuery + "         SALUTATION,  "
            sqlQuery = sqlQuery + "         DOCTOR,  "
            sqlQuery = sqlQuery + "         NURSTATION,   "
            sqlQuery = sqlQuery + "         BED,  "
            sqlQuery = sqlQuery + "         RMALL "
            ' RMALL must match both IP_NO and the admission's BD_CODE. An admission with no
            ' allocation record for that bed returns no rows, and one with several allocations of
            ' that bed returns one row per allocation.
            sqlQuery = sqlQuery & "   WHERE IPADMISS.IP_NO = ? "
            sqlQuery = sqlQuery + "   and    IPADMISS.RS_CODE = ADMNREASON.RS_CODE  "
            sqlQuery = sqlQuery + "   and IPADMISS.SA_CODE = SALUTATION.SA_CODE  "
            sqlQuery = sqlQuery + "   and IPADMISS.DO_CODE = DOCTOR.DO_CODE  "
            sqlQuery = sqlQuery + "  and NURSTATION.NS_CODE = BED.NS_CODE  "
            sqlQuery = sqlQuery + "  and IPADMISS.BD_CODE = BED.BD_CODE  "
            sqlQuery = sqlQuery + "  and IPADMISS.BD_CODE = RMALL.BD_CODE  "
            sqlQuery = sqlQuery + "  and BED.BD_CODE = RMALL.BD_CODE  "
            sqlQuery = sqlQuery + "  and IPADMISS.IP_NO = RMALL.IP_NO  "
            sqlQuery = sqlQuery + "  "
            cmd.CommandText = sqlQuery
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            Using drTemp As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(drTemp)
            End Using
            objConn.Close()
            Return dt
        Catch exp As Exception
            appSett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Passes a patient number to the VALD_PTNO database function and returns its result as text.
    ''' Option Strict Off allows the implicit Object-to-String conversion of the scalar, and Nothing
    ''' is returned on error.
    ''' </summary>
    Public Function findValidPtno(ByVal ptno As String) As String
        Dim objAppsett As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim ptno1 As String

        ptno1 = ""
        Try
            conn.ConnectionString = objAppsett.GetConnectionString()
            conn.Open()
            objCmd.Connection = conn

            sqlQuery = " select VALD_PTNO(?) from dual   "

            objCmd.CommandText = sqlQuery
            objCmd.Parameters.AddWithValue("?", If(ptno, ""))
            ptno1 = objCmd.ExecuteScalar
            Return ptno1
        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
