' Data-access routines for physiotherapy scheduling. Each public method creates its own OleDb
' connection from the AppSettings connection string and builds Oracle SQL as text. It then loads
' the rows into a DataTable, or reads a single scalar, and closes and disposes the connection in
' Finally. Most queries are limited to the hospital code held in the current ASP.NET Session under
' "hoCode". Clinical tables are named by putting the GetClinicalUser prefix in front of the table
' name. Every failure is logged through SaveTextToFile and turned into Nothing, False or 0 instead
' of being rethrown. Only PhysioTherapyAutoScheduleInsert writes data: inside one transaction it
' copies a request's start-date result and procedure rows to today's date.
Imports System.Data.OleDb
Imports System.Web

Public Class PhysiothrapyScheduleDAL
    ''' <summary>
    ''' Prefix put in front of clinical table names. Each method that needs it reloads it from
    ''' AppSettings before building SQL, so no method relies on a value left by an earlier call.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Returns DOC_NAME and DO_CODE of active doctors whose speciality has SPC_COSULTDOCTOR equal
    ''' to 'P', sorted by name. An empty docode returns all of them; a non-empty one narrows the
    ''' list to that single code.
    ''' </summary>
    Public Function PhysioTherapyDoctors(Optional ByVal docode As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "  SELECT DOC_NAME,DO_CODE "
            sSQL = sSQL & "    FROM DOCTOR, SPECIALITY "
            sSQL = sSQL & "   WHERE     DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            ' NVL turns a missing SPC_COSULTDOCTOR into 'N', so specialities with no value set are
            ' left out rather than matched.
            sSQL = sSQL & "         AND NVL(SPECIALITY.SPC_COSULTDOCTOR,'N') = 'P' "
            sSQL = sSQL & "         AND doctor.doc_status = 'Y' "
            ' Single quotes in the code are doubled so the value stays inside its SQL string
            ' literal. For example, O'B becomes 'O''B'. The same escaping is used for every text
            ' value spliced into SQL in this class.
            If docode <> "" Then
                sSQL = sSQL & " AND DOCTOR.DO_CODE = '" & Replace(docode, "'", "''") & "' "
            End If
            sSQL = sSQL & "ORDER BY DOC_NAME "

            ObjOleDbCommand.CommandText = sSQL
            ' DataTable.Load reads the whole result set before the reader is disposed. The table
            ' therefore holds its own copy of the rows after the connection closes.
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            ' The Return inside Try still runs the Finally block, so the command and connection
            ' are disposed after the table is handed back.
            Return dtTable
        Catch ex As Exception

            ' The log line holds the class and method names, the exception message and the
            ' request's RawUrl. This uses HttpContext.Current, so these methods expect to run
            ' inside a web request. The caller only sees Nothing and must check for it.
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on both success and failure. Close is already called on success, and
            ' Dispose also closes the connection when an exception skipped that Close.
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same shape as PhysioTherapyDoctors but without the speciality join. It lists every active
    ''' doctor, optionally narrowed to one code.
    ''' </summary>
    Public Function getDefaultdoctorPhysiotherapy(Optional ByVal docode As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "  SELECT DOC_NAME,DO_CODE "
            sSQL = sSQL & "    FROM DOCTOR "
            ' WHERE and the doc_status condition are appended as separate pieces. The optional
            ' code filter must therefore start with AND, as it does below.
            sSQL = sSQL & "   WHERE    "
            sSQL = sSQL & "   doctor.doc_status = 'Y' "
            If docode <> "" Then
                sSQL = sSQL & " AND DOCTOR.DO_CODE = '" & Replace(docode, "'", "''") & "' "
            End If
            sSQL = sSQL & "ORDER BY DOC_NAME "

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active diagnoses for the department of the given doctor. Where a
    ''' PHYSIOTHERAPY_DIAGNOSIS row links a diagnosis to Physio_Code, that row's physio code is
    ''' filled in. It takes two queries on the same connection: first the doctor's dp_code, then the
    ''' diagnosis list filtered by that dp_code as a bound parameter.
    ''' </summary>
    Public Function LoadDiagnosis(ByVal docode As String, Optional ByVal Physio_Code As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim dpCode As String = ""

        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' Finds the department code of an active doctor in an active speciality. Because the
            ' doc_status and spc_status filters have no (+), a doctor whose speciality row is
            ' missing gets no row here.
            sSQL = "select dp_code from doctor,speciality where doctor.SP_CODE=speciality.sp_code(+) and do_code='" & Replace(docode, "'", "''") & "' and doc_status='Y' and spc_status='Y'"
            ObjOleDbCommand.CommandText = sSQL
            ' When no row matches, ExecuteScalar returns Nothing and dpCode stays Nothing. The
            ' If() on the parameter below then turns it into an empty string, so the second query
            ' still runs.
            dpCode = ObjOleDbCommand.ExecuteScalar
            sSQL = "       SELECT DIAG_CODE,"
            sSQL &= "    DIAG_DESC,"
            sSQL &= "   PDN_PHYSIOCODE,"
            sSQL &= "       PDC_REMARKS "
            ' The clinical prefix goes only on OTHERDIAGNOSIS and PHYSIOTHERAPY_DIAGNOSIS. doctor,
            ' speciality and department are referenced without it.
            sSQL &= "        FROM  " & sClinicalUser & "OTHERDIAGNOSIS,"
            sSQL &= "        " & sClinicalUser & "PHYSIOTHERAPY_DIAGNOSIS,doctor,speciality,department "
            ' The (+) on PDN_DIAGCODE keeps every diagnosis even when it has no link row. The link
            ' columns, such as PDN_PHYSIOCODE, then come back empty for that diagnosis.
            sSQL &= "   WHERE DIAG_CODE       = PDN_DIAGCODE(+)"
            sSQL &= "         and doctor.sp_code = speciality.sp_code(+)"
            sSQL &= "    and speciality.dp_code = department.DP_CODE(+)"
            sSQL &= "  and doctor.do_code='" & Replace(docode, "'", "''") & "'"
            ' Putting the physio-code test on the outer-joined side, with (+), limits which link
            ' rows can attach. It does not drop diagnoses that have no link for this code.
            sSQL &= "  AND PDN_PHYSIOCODE(+) ='" & Replace(Physio_Code, "'", "''") & "'"
            sSQL &= "  AND DIAG_STATUS       = 'Y'"
            ' This is the only positional placeholder in the statement. OleDb matches placeholders
            ' by order, not by name, so exactly one parameter must be added before execution.
            sSQL &= "   AND diag_dept         = ?"
            sSQL &= "    ORDER BY DIAG_DESC "
            ObjOleDbCommand.CommandText = sSQL
            ' The parameter is added after the CommandText is replaced. That works because the
            ' first query had no placeholders and the Parameters collection was still empty.
            ObjOleDbCommand.Parameters.Add("diag_dept", OleDbType.VarChar).Value = If(dpCode, "")
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns every column of active TREATMENTMAST rows ordered by TRC_DESC. The column set
    ''' follows the table definition because the query uses select *.
    ''' </summary>
    Public Function Loadtreatment() As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "    select * from  " & sClinicalUser & "TREATMENTMAST where TRC_STATUS='Y' order by TRC_DESC"

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the description and code of procedures recorded in oppatientinvgst for one patient and
    ''' visit. Only rows with CLINICALPROCCODE 'TREATMENT' and the session hospital code are
    ''' included, ordered by description.
    ''' </summary>
    Public Function Loadprocedures(ByVal ptno As String, ByVal vscslno As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "          SELECT Pdc_desc,"
            sSQL = sSQL & "       oppatientinvgst.pd_code "
            sSQL = sSQL & "                 FROM  Prodescription,"
            sSQL = sSQL & "                   " & sClinicalUser & "oppatientinvgst"
            sSQL = sSQL & "                 WHERE oppatientinvgst.pd_code = Prodescription.pd_code"
            sSQL = sSQL & "      AND oppatientinvgst.pt_no    ='" & Replace(ptno, "'", "''") & "'"
            sSQL = sSQL & "      AND CLINICALPROCCODE         ='TREATMENT'"
            ' The hospital code comes from Session("hoCode") at call time, not from a parameter,
            ' so the same call can return different rows for users of different hospitals.
            sSQL = sSQL & "      AND OPC_MHCODE               ='" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "'"
            sSQL = sSQL & "      and vsc_slno='" & Replace(vscslno, "'", "''") & "' order by pdc_desc"
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns distinct active 'TREATMENT' procedures in drprocedure for one doctor, with an
    ''' optional word filter on the description.
    ''' </summary>
    Public Function Loadproceduresip(ByVal docode As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "     select distinct pdc_desc, drprocedure.pd_code from prodescription,drprocedure "
            sSQL = sSQL & "         Where prodescription.pd_code = drprocedure.pd_code"
            sSQL = sSQL & "      and pdc_status='Y' and CLINICALPROCCODE='TREATMENT' and DO_CODE ='" & Replace(docode, "'", "''") & "'  "
            If _sFilter.Length > 0 Then
                ' Each space in the filter becomes a new LIKE clause, so every word must appear in
                ' the description, in any order. For example, "hot pack" produces upper(pdc_desc)
                ' like '%HOT%' and upper(pdc_desc) like '%PACK%'. Quotes are doubled before the
                ' space replacement, so the quotes that replacement inserts are not doubled
                ' themselves. Two spaces in a row produce a '%%' clause, which adds no
                ' restriction.
                sSQL = sSQL & " and  (upper(pdc_desc) like '%" & _sFilter.ToUpper.Replace("'", "''").Replace(" ", "%' and upper(pdc_desc) like '%") & "%') "
            End If
            sSQL = sSQL & "      order by pdc_desc"

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads physiotherapy request rows for a patient. The rows carry diagnosis, treatment, dates,
    ''' duration, doctors, the referral source, a resolved referring-doctor name and req_status.
    ''' ipno, vscslno and PhysioCode each add a filter only when non-empty. sHistory decides whether
    ''' docode means one doctor's latest request or a department-wide history.
    ''' </summary>
    Public Function LoadDetails(ByVal ptno As String, ByVal docode As String, Optional ByVal vscslno As String = "", Optional ByVal ipno As String = "", Optional ByVal sHistory As String = "N", Optional ByVal PhysioCode As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "       SELECT "
            sSQL &= "    diagnosis,"
            sSQL &= "       treatment,"
            sSQL &= "        physiocode,"
            sSQL &= "        phy_startdate,PHY_ENDDATE,"
            sSQL &= "        phn_duration,PHYSIO_DOCODE,"
            sSQL &= "        phc_referedfrom,phy_refdocode,PHC_AUTOGENSCHEDULEIP,"
            ' sSql and sSQL are the same variable, because Visual Basic names are not
            ' case-sensitive.
            sSql &= "        CASE "
            sSql &= "           WHEN phc_referedfrom = 'IN'"
            sSql &= "           THEN"
            sSql &= "               (SELECT"
            sSql &= "               doc_name "
            sSql &= "                FROM  "
            sSql &= "             doctor "
            sSql &= "            WHERE   "
            sSql &= "                do_code = a.phy_refdocode"
            sSql &= "               AND doc_status = 'Y'"
            ' DOCNAME is looked up in doctor when phc_referedfrom is 'IN' and in refdoctor when it
            ' is 'OUT'. Any other value gives null. Both lookups require doc_status 'Y', so an
            ' inactive referring doctor also yields null.
            sSql &= "        ) WHEN phc_referedfrom = 'OUT'"
            sSql &= "          THEN("
            sSql &= "            SELECT"
            sSql &= "              doc_name  "
            sSql &= "           FROM  "
            sSql &= "                refdoctor  "
            sSql &= "           WHERE   "
            sSql &= "              do_code = a.phy_refdocode"
            sSql &= "                AND doc_status = 'Y'"
            sSql &= "            )"
            sSql &= "          else"
            sSql &= "               null "
            sSql &= "       END DOCNAME,req_status  "
            sSQL &= "          FROM   "
            sSQL &= "           " & sClinicalUser & "PHYSIOTHERAPY a"
            sSQL &= "                WHERE"
            sSQL &= "              a.pt_no='" & Replace(ptno, "'", "''") & "'"
            ' The optional filters are applied only for non-empty arguments. Omitting both ipno
            ' and vscslno returns requests across all the patient's visits, subject to the doctor
            ' condition below.
            If ipno <> "" Then
                sSQL &= "             and a.ip_no='" & Replace(ipno, "'", "''") & "'"
            End If
            If vscslno <> "" Then
                sSQL &= "             and a.vsc_slno='" & Replace(vscslno, "'", "''") & "'"
            End If
            If PhysioCode <> "" Then
                ' PhysioCode goes in as an unquoted number through Val. Val reads leading digits
                ' and stops at the first other character, so "12a" filters on 12 and a non-numeric
                ' string filters on 0.
                sSQL &= "             and a.PHYSIOCODE=" & Val(PhysioCode) & ""
            End If
            sSQL &= "              and a.status='Y' "
            ' With sHistory "Y", docode is compared with speciality.dp_code, so every doctor in
            ' that department qualifies. An empty docode then applies no doctor filter at all.
            If sHistory = "Y" Then
                If docode <> "" Then
                    sSQL &= "  AND a.do_code in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code='" & Replace(docode, "'", "''") & "')"
                End If
            Else
                sSQL &= "              and a.do_code='" & Replace(docode, "'", "''") & "' "
                ' Outside history mode, only rows with the newest phy_reqdate for this patient and
                ' doctor are kept. The subquery does not look at ip_no, vsc_slno or the hospital
                ' code. If several rows share that newest date, all of them are returned.
                sSQL &= "              and a.phy_reqdate=(select max(phy_reqdate) from " & sClinicalUser & "PHYSIOTHERAPY " & " where pt_no='" & Replace(ptno, "'", "''") & "' and do_code='" & Replace(docode, "'", "''") & "'  and status='Y')"
            End If
            sSQL &= "             and a.phy_mhcode ='" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "'"
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per scheduled date and session of a physio request, built from
    ''' PHYSIOTHERAPY_PROCEDURE. Each row carries result status, times, stop date, the request's
    ''' start and end dates as dd/mm/yyyy text, and the session name. Results are in date order.
    ''' </summary>
    Public Function GetprevScheduledates(ByVal ptno As String, ByVal physiocode As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "  SELECT"
            ' No procedure-level column is selected, so DISTINCT collapses several procedures
            ' booked on the same date and session into one row.
            sSQL &= "    DISTINCT a.phy_date PDATE,a.PSN_SLNO sessionCode,"
            ' The empty prlist and prdata columns and the constant saved = 1 are fixed values,
            ' present so every row has those columns filled the same way.
            sSQL &= "             a.physiocode,b.PHY_RESULTSTATUS,b.PHY_TIMES,b.PHY_STOPDATE ,to_char(C.PHY_STARTDATE,'dd/mm/yyyy') StartDate, to_char(C.PHY_ENDDATE,'dd/mm/yyyy') Enddate,'' prlist,'' prdata, "
            sSQL &= "             d.PSC_DESC sessionName,1 saved FROM "
            sSQL &= "             " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE a," & sClinicalUser & "PHYSIOTHERAPYRESULT b," & sClinicalUser & "PHYSIOTHERAPY c," & sClinicalUser & "PhysioShiftMst d  "
            sSQL &= "               WHERE  a.PHYSIOCODE=c.PHYSIOCODE and  "
            ' The result and shift-master joins are outer joins on code, date and session. A
            ' scheduled date with no result row still appears, with null result columns.
            sSQL &= "     a.PHYSIOCODE=b.physiocode(+) and a.PHY_DATE=b.phy_date(+) AND a.PSN_SLNO=b.PSN_SLNO(+) AND a.PSN_SLNO    =d.PSN_SLNO(+) and"
            ' NVL makes a request with no REQ_STATUS count as 'N', so only requests explicitly
            ' marked 'Y' return any dates.
            sSQL &= "             a.physiocode = '" & Replace(physiocode, "'", "''") & "' and nvl(C.REQ_STATUS,'N')='Y' "
            sSQL &= "                 AND a.pt_no = '" & Replace(ptno, "'", "''") & "'"
            sSQL &= "                AND a.ppc_mhcode = '" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "' "
            sSQL &= "                order by PDATE asc"

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns distinct scheduled dates with PHY_TIMES for a physio code, patient and session
    ''' hospital. It does not join to PHYSIOTHERAPY, so there is no REQ_STATUS check.
    ''' </summary>
    Public Function GetprevScheduledatesip(ByVal ptno As String, ByVal physiocode As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "  SELECT"
            sSQL &= "    DISTINCT a.phy_date PDATE,"
            sSQL &= "             a.physiocode,b.PHY_TIMES  "
            sSQL &= "              FROM "
            ' The result join is on code and date only, with no session. If two results on one
            ' date have different PHY_TIMES, that date appears once for each distinct value.
            sSQL &= "             " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE a," & sClinicalUser & "PHYSIOTHERAPYRESULT b  "
            sSQL &= "               WHERE   "
            sSQL &= "     a.PHYSIOCODE=b.physiocode(+) and a.PHY_DATE=b.phy_date(+) and"
            sSQL &= "             a.physiocode = '" & Replace(physiocode, "'", "''") & "'"
            sSQL &= "                 AND a.pt_no = '" & Replace(ptno, "'", "''") & "'"
            sSQL &= "                AND a.ppc_mhcode = '" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "' "
            sSQL &= "                order by PDATE asc"

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the procedures scheduled for a physio code on one date, optionally for one session.
    ''' For each procedure it adds its cancel flag, result, continue date, and the day's stop date
    ''' and result status.
    ''' </summary>
    Public Function getprevprocedures(ByVal physiocode As String, ByVal pdate As Date, Optional ByVal session As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "  SELECT distinct "
            ' physiotherapy_procedure joins description and code with '~'. For example,
            ' description Massage and code 7 give Massage~7.
            sSQL &= "   pdc_desc ||'~'||a.pd_code physiotherapy_procedure,"
            sSQL &= "       pdc_desc, a.pd_code,a.phy_remarks, "
            ' Each subquery reads PHYSIOTHERAPYRESULTDETL for this procedure on the truncated
            ' date. Comparing PRN_PHYSIOCODE with b.PHYSIOCODE as well means the subquery yields
            ' null whenever the outer-joined result row b is missing.
            sSQL &= " (select PRC_CANCEL from  " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL where PRN_PHYSIOCODE = '" & Replace(physiocode, "'", "''") & "' AND PRN_PHYSIOCODE = b.PHYSIOCODE and PRC_PDCODE = a.pd_code And PRD_RESULTDATE = Trunc(A.Phy_Date)) PRC_CANCEL, "
            sSQL &= " (select PRC_RESULT from  " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL where PRN_PHYSIOCODE = '" & Replace(physiocode, "'", "''") & "' AND PRN_PHYSIOCODE = b.PHYSIOCODE and PRC_PDCODE = a.pd_code AND PRC_CANCEL is null And PRD_RESULTDATE = Trunc(A.Phy_Date)) as ResultEntered, "
            ' When no detail continue date exists, NVL falls back to the outer query's
            ' PHY_CONTINUEDATE column.
            sSQL &= " nvl((select PHY_CONTINUEDATE from  " & sClinicalUser & "PHYSIOTHERAPYRESULTDETL where PRN_PHYSIOCODE = '" & Replace(physiocode, "'", "''") & "' AND PRN_PHYSIOCODE = b.PHYSIOCODE and PRC_PDCODE = a.pd_code And PRD_RESULTDATE = Trunc(A.Phy_Date)),PHY_CONTINUEDATE) AS PHY_CONTINUEDATE, "
            ' With a session, stop date and result status come from a subquery tied to that
            ' session's result row for the date. Without one, they come from b, which is joined by
            ' code and date only.
            If session <> "" Then
                sSQL &= "  (select PHY_STOPDATE from  " & sClinicalUser & "PHYSIOTHERAPYRESULT  where physiocode='" & Replace(physiocode, "'", "''") & "' and (TRUNC (phy_date) = TO_DATE ('" & pdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))  and psn_slno='" & Replace(session, "'", "''") & "') PHY_STOPDATE,  "
                sSQL &= "  (select PHY_RESULTSTATUS from  " & sClinicalUser & "PHYSIOTHERAPYRESULT  where physiocode='" & Replace(physiocode, "'", "''") & "' and (TRUNC (phy_date) = TO_DATE ('" & pdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))  and psn_slno='" & Replace(session, "'", "''") & "') PHY_RESULTSTATUS  "
            Else
                sSQL &= "  b.PHY_STOPDATE,b.PHY_RESULTSTATUS  "
            End If

            sSQL &= "            FROM "
            sSQL &= "                 " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE a, Prodescription," & sClinicalUser & "PHYSIOTHERAPYRESULT b "
            sSQL &= "                       WHERE   "
            sSQL &= "            a.pd_code=Prodescription.pd_code(+)"
            sSQL &= "                   and a.PHYSIOCODE=b.PHYSIOCODE(+)"
            ' Both sides are truncated to the day, so time-of-day parts on either table do not
            ' stop the match.
            sSQL &= "         and trunc(a.phy_date)=trunc(b.phy_date(+))"
            sSQL &= "             and a.physiocode = '" & Replace(physiocode, "'", "''") & "'"
            ' The date is formatted with the invariant culture as two-digit day, two-digit month
            ' and four-digit year. The Oracle mask uses the same order, so the server's regional
            ' settings cannot swap day and month.
            sSQL &= "   and  (TRUNC (a.phy_date) = TO_DATE ('" & pdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')) "
            sSQL &= "   AND a.PPC_MHCODE = '" & Replace(HttpContext.Current.Session("HoCode"), "'", "''") & "' "
            If session <> "" Then
                sSQL &= "  and a.psn_slno='" & Replace(session, "'", "''") & "'"
            End If

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active frequency master rows, with the serial number, quantity and description,
    ''' ordered by PFN_SLNO.
    ''' </summary>
    Public Function Loadfrequency() As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""

        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = " select   PFN_SLNO,PFN_QTY,PFC_DESC from  " & sClinicalUser & "PhysioFreqMst  where PFC_STATUS='Y' order by PFN_SLNO"
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the session list for a chosen frequency. It reads the frequency's PFN_QTY, then
    ''' returns that many active shift rows. Each row has a constant 'N' result status and an empty
    ''' stop date, giving the same four columns that Loadprevsession returns.
    ''' </summary>
    Public Function Loadsession(ByVal FSLNO As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "    select PFN_QTY from " & sClinicalUser & "PhysioFreqMst where PFN_SLNO='" & Replace(FSLNO, "'", "''") & "' and PFC_STATUS='Y'"
            ObjOleDbCommand.CommandText = sSQL
            ' ExecuteScalar's result is converted to Integer. When no active frequency matches, it
            ' returns Nothing, which converts to 0.
            sessioncount = ObjOleDbCommand.ExecuteScalar
            ' With a quantity of 0 or less, the second query is skipped and an empty DataTable
            ' with no columns is returned.
            If sessioncount > 0 Then
                ' ROWNUM limits output to the first sessioncount rows Oracle produces. For
                ' example, PFN_QTY 3 gives up to three rows. There is no ORDER BY, so which shift
                ' rows are chosen depends on the database's row order.
                sSQL = " Select  PSN_SLNO,PSC_DESC,'N' PHY_RESULTSTATUS,'' PHY_STOPDATE from " & sClinicalUser & "PhysioShiftMst where PSC_STATUS='Y' and ROWNUM <= '" & sessioncount & "'"
                ObjOleDbCommand.CommandText = sSQL
                Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                    dtTable.Load(objDataReader)
                End Using
            End If
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the sessions that have procedures scheduled for a physio code on one date. Each
    ''' session carries its result status and stop date, ordered by session number.
    ''' </summary>
    Public Function Loadprevsession(ByVal physiocode As String, ByVal phydate As Date) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "select distinct a.psn_slno,b.psc_desc, "
            ' Each subquery is tied to the outer row through psn_slno = a.psn_slno, so status and
            ' stop date come from that session's own result row.
            sSQL &= "  (select PHY_RESULTSTATUS from  " & sClinicalUser & "PHYSIOTHERAPYRESULT  where physiocode='" & Replace(physiocode, "'", "''") & "' and (TRUNC (phy_date) = TO_DATE ('" & phydate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))  and psn_slno=a.psn_slno) PHY_RESULTSTATUS,  "
            sSQL &= "  (select PHY_STOPDATE from  " & sClinicalUser & "PHYSIOTHERAPYRESULT  where physiocode='" & Replace(physiocode, "'", "''") & "' and (TRUNC (phy_date) = TO_DATE ('" & phydate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))  and psn_slno=a.psn_slno) PHY_STOPDATE  "
            sSQL &= "     from " & sClinicalUser & "PhysioShiftMst b," & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE a where "
            sSQL &= "    a.psn_slno=b.psn_slno and a.PHYSIOCODE='" & Replace(physiocode, "'", "''") & "'  and  (TRUNC (a.phy_date) = TO_DATE ('" & phydate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')) "
            sSQL &= "  and   a.ppc_mhcode = '" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "' order by psn_slno"
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using

            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active shift sessions, optionally filtered by a substring of PSC_DESC.
    ''' </summary>
    Public Function Loadsessionlist(ByVal sFilter As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection


            sSQL = " Select  PSN_SLNO,PSC_DESC from " & sClinicalUser & "PhysioShiftMst where PSC_STATUS='Y' "
            If sFilter <> "" Then
                ' The filter is trimmed and upper-cased, but PSC_DESC is compared as stored
                ' without upper(). Only descriptions holding that text in uppercase will match.
                sSQL = sSQL & "  AND PSC_DESC LIKE '%" & Replace(sFilter, "'", "''").Trim.ToUpper & "%' "
            End If
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns remarks, the requesting doctor code and doctor name from closed VISITREQMAST rows
    ''' ('Y') for one visit. The inner join to doctor drops requests whose VRC_REQBY has no doctor
    ''' row.
    ''' </summary>
    Public Function getreferenceremark(ByVal visitno As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = " select VRC_REMARKS,VISITREQMAST.VRC_REQBY,DOc_name  from VISITREQMAST,doctor where VSC_SLNO='" & Replace(visitno, "'", "''") & "' and vrc_close='Y' And VISITREQMAST.VRC_REQBY = Doctor.do_code "
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the physio doctor code from clinicalparam for the session hospital as a string.
    ''' </summary>
    Public Function getdefaultphysiodoc() As String
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim defaultphysioDoc As String = ""
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = " select physiodo_code from " & sClinicalUser & "clinicalparam" _
                    & " where mh_code='" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "'"
            ObjOleDbCommand.CommandText = sSQL
            ' When no clinicalparam row exists, ExecuteScalar returns Nothing and the ToString
            ' call throws. The catch logs that and the method returns Nothing. A stored null
            ' arrives as DBNull and becomes an empty string.
            defaultphysioDoc = ObjOleDbCommand.ExecuteScalar.ToString
            ObjOleDbConnection.Close()
            Return defaultphysioDoc
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns CPC_AUTOSCHEDULEIPDEFAULT from clinicalparam for the session hospital.
    ''' </summary>
    Public Function getparameterAUTOSCHEDULEIPDEFAULT() As String
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim AUTOSCHEDULEIPDEFAULT As String = ""
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' NVL returns 'N' when the column is null, but only for an existing row.
            sSQL = " select NVL(CPC_AUTOSCHEDULEIPDEFAULT ,'N') as CPC_AUTOSCHEDULEIPDEFAULT  from " & sClinicalUser & "clinicalparam" _
                 & " where mh_code='" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "'"
            ObjOleDbCommand.CommandText = sSQL
            ' With no matching row, ExecuteScalar gives Nothing and the method returns Nothing,
            ' not 'N'.
            AUTOSCHEDULEIPDEFAULT = ObjOleDbCommand.ExecuteScalar
            ObjOleDbConnection.Close()
            Return AUTOSCHEDULEIPDEFAULT
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the header data for printing a physio request: referring doctor, requesting doctor
    ''' with qualification, start date as dd/mm/yyyy text, duration and physiotherapist. OPIP
    ''' decides whether visitipno is matched against IP_NO ("IP") or VSC_SLNO ("OP").
    ''' </summary>
    Public Function PhysiodetailsPrint(ByVal ptno As String, ByVal physiocode As String, ByVal OPIP As String, ByVal visitipno As String, ByVal docode As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sessioncount As Integer = 1
        Dim sOracleQuery As String = String.Empty
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection

            ' Unlike LoadDetails, the referring-doctor subqueries here do not check doc_status,
            ' and they put 'Dr.' in front of the name. The physiotherapist subquery inner-joins
            ' speciality and department, so a physio doctor without both rows prints as null.
            sOracleQuery = "SELECT" _
                            & "      (" _
                            & "            CASE" _
                            & "                  WHEN PHYSIOTHERAPY.PHC_REFEREDFROM = 'IN'" _
                            & "                  THEN (" _
                            & "                     SELECT" _
                            & "                  'Dr.' || doc_name" _
                            & "                 FROM " _
                            & "                 doctor" _
                            & "              WHERE" _
                            & "                 do_code = physiotherapy.PHY_REFDOCODE" _
                            & "                  ) WHEN PHYSIOTHERAPY.PHC_REFEREDFROM = 'OUT'" _
                            & "                THEN (" _
                            & "                      SELECT" _
                            & "               'Dr.' ||DOC_NAME " _
                            & "                FROM " _
                            & "                 refdoctor " _
                            & "                     WHERE " _
                            & "                       do_code = physiotherapy.PHY_REFDOCODE" _
                            & "                       )" _
                            & "                       ELSE NULL" _
                            & "                     End" _
                            & "               ) AS REFEREDDOCTOR," _
                            & "                      'Dr.' || DOCTOR.DOC_NAME||',' || DOCTOR.DOC_QUAL REQDOCTOR," _
                            & "    to_char( PHYSIOTHERAPY.PHY_STARTDATE,'dd/mm/yyyy') PHY_STARTDATE," _
                            & "                PHYSIOTHERAPY.PHN_DURATION," _
                            & "               (" _
                            & "                   SELECT" _
                            & "                      DOC_NAME || ',' || DOC_QUAL  Physiotherapist" _
                            & "                       FROM " _
                            & "                       DOCTOR," _
                            & "                      speciality," _
                            & "                      department" _
                            & "                       WHERE" _
                            & "                      do_code = PHYSIOTHERAPY.PHYSIO_DOCODE" _
                            & "                      AND doctor.sp_code = speciality.sp_code" _
                            & "                       AND speciality.dp_code = department.dp_code" _
                            & "               ) AS physiotherapist" _
                            & "                     FROM " _
                            & "                       " & sClinicalUser & "PHYSIOTHERAPY," _
                            & "                     doctor" _
                            & "                      WHERE" _
                            & "                       PHYSIOTHERAPY.DO_CODE = DOCTOR.DO_CODE" _
                            & "                AND PHYSIOCODE = '" & Replace(physiocode, "'", "''") & "'" _
                            & "          AND PHYSIOTHERAPY.PT_NO='" & Replace(ptno, "'", "''") & "'" _
                            & "      AND PHYSIOTHERAPY.DO_CODE='" & Replace(docode, "'", "''") & "'"
            ' Any OPIP value other than "IP" or "OP" adds no visit filter. All of the patient's
            ' requests with this code and doctor are then returned.
            If OPIP = "IP" Then
                sOracleQuery = sOracleQuery _
                           & "  AND  PHYSIOTHERAPY.IP_NO ='" & Replace(visitipno, "'", "''") & "'    "
            ElseIf OPIP = "OP" Then
                sOracleQuery = sOracleQuery _
                          & "    AND PHYSIOTHERAPY.VSC_SLNO = '" & Replace(visitipno, "'", "''") & "'  "
            End If


            ObjOleDbCommand.CommandText = sOracleQuery
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure lines for printing, as a UNION ALL of two selects. The first joins
    ''' Prodescription to get each procedure's description. The second takes rows whose PD_CODE is
    ''' '.' and gives them an empty description while keeping their remarks. For "IP", both halves
    ''' add the shift name and number and join on session.
    ''' </summary>
    Public Function PhysioProcedurePrintOPIP(ByVal ptno As String, ByVal physiocode As String, ByVal visitipno As String, ByVal docode As String, ByVal OPIP As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            sSQL = "      select   physiotherapy_procedure.PHY_DATE,Prodescription.PDC_DESC,Physiotherapy_procedure.PHY_REMARKS,"
            sSQL &= "            PHYSIOTHERAPYRESULT.PHY_STOPREASON, PHYSIOTHERAPYRESULT.PHY_STOPDATE"
            ' Each IP-only column, table and join is added to both halves in the same order. A
            ' UNION ALL needs matching column lists, so changing one half alone breaks the
            ' statement.
            If OPIP = "IP" Then
                sSQL &= " ,PHYSIOSHIFTMST.PSC_DESC,PHYSIOSHIFTMST.PSN_SLNO  "
            End If
            sSQL &= "                   from " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE, Prodescription," & sClinicalUser & "PHYSIOTHERAPYRESULT"
            If OPIP = "IP" Then
                sSQL &= "    , " & sClinicalUser & "PHYSIOSHIFTMST  "
            End If
            sSQL &= "                    where physiotherapy_procedure.PHYSIOCODE = physiotherapyresult.PHYSIOCODE"
            If OPIP = "IP" Then
                sSQL &= "                             and physiotherapy_procedure.PSN_SLNO=PHYSIOSHIFTMST.PSN_SLNO"
                sSQL &= "                 and PHYSIOTHERAPYRESULT.PSN_SLNO=physiotherapy_procedure.PSN_SLNO"
            End If
            sSQL &= "          and physiotherapy_procedure.PD_CODE=Prodescription.PD_CODE and "
            sSQL &= "                  physiotherapy_procedure.PHY_DATE = PHYSIOTHERAPYRESULT.PHY_DATE"
            sSQL &= "          and PHYSIOTHERAPY_PROCEDURE.PHYSIOCODE='" & Replace(physiocode, "'", "''") & "' "

            sSQL &= "          AND PHYSIOTHERAPY_PROCEDURE.PT_NO='" & Replace(ptno, "'", "''") & "'"
            sSQL &= "      AND PHYSIOTHERAPY_PROCEDURE.DO_CODE='" & Replace(docode, "'", "''") & "'"
            If OPIP = "IP" Then
                sSQL &= "  AND PHYSIOTHERAPY_PROCEDURE.IP_NO = '" & Replace(visitipno, "'", "''") & "' "
            ElseIf OPIP = "OP" Then
                sSQL &= "    AND PHYSIOTHERAPY_PROCEDURE.VSC_SLNO = '" & Replace(visitipno, "'", "''") & "'  "
            End If
            ' UNION ALL keeps duplicate rows and skips the sort that UNION would need.
            sSQL &= " union all "
            sSQL &= "      select  physiotherapy_procedure.PHY_DATE,'' PDC_DESC,Physiotherapy_procedure.PHY_REMARKS,"
            sSQL &= "            PHYSIOTHERAPYRESULT.PHY_STOPREASON, PHYSIOTHERAPYRESULT.PHY_STOPDATE"
            If OPIP = "IP" Then
                sSQL &= " ,PHYSIOSHIFTMST.PSC_DESC,PHYSIOSHIFTMST.PSN_SLNO  "
            End If
            sSQL &= "                   from " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE," & sClinicalUser & "PHYSIOTHERAPYRESULT"
            If OPIP = "IP" Then
                sSQL &= "    , " & sClinicalUser & "PHYSIOSHIFTMST  "
            End If
            sSQL &= "                    where physiotherapy_procedure.PHYSIOCODE = physiotherapyresult.PHYSIOCODE"
            If OPIP = "IP" Then
                sSQL &= "                             and physiotherapy_procedure.PSN_SLNO=PHYSIOSHIFTMST.PSN_SLNO"
                sSQL &= "                 and PHYSIOTHERAPYRESULT.PSN_SLNO=physiotherapy_procedure.PSN_SLNO"
            End If
            ' The second half is limited to PD_CODE equal to '.', so it never repeats a row from
            ' the first half, which inner-joins on a real Prodescription code.
            sSQL &= "          and physiotherapy_procedure.PD_CODE='.' and "
            sSQL &= "                  physiotherapy_procedure.PHY_DATE = PHYSIOTHERAPYRESULT.PHY_DATE"
            sSQL &= "          and PHYSIOTHERAPY_PROCEDURE.PHYSIOCODE='" & Replace(physiocode, "'", "''") & "' "

            sSQL &= "          AND PHYSIOTHERAPY_PROCEDURE.PT_NO='" & Replace(ptno, "'", "''") & "'"
            sSQL &= "      AND PHYSIOTHERAPY_PROCEDURE.DO_CODE='" & Replace(docode, "'", "''") & "'"
            If OPIP = "IP" Then
                sSQL &= "  AND PHYSIOTHERAPY_PROCEDURE.IP_NO = '" & Replace(visitipno, "'", "''") & "'  "
            ElseIf OPIP = "OP" Then
                sSQL &= "    AND PHYSIOTHERAPY_PROCEDURE.VSC_SLNO = '" & Replace(visitipno, "'", "''") & "' "
            End If
            ' The ORDER BY applies to the whole union and uses the first half's column names. With
            ' any OPIP other than "IP" or "OP", the rows come back unordered.
            If OPIP = "IP" Then
                sSQL &= "   order by phy_date,psn_slno"
            ElseIf OPIP = "OP" Then
                sSQL &= "     order by phy_date"
            End If

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using

            'Clear resources
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns how many result rows for the physio code on the given day have PHY_RESULTSTATUS 'Y'.
    ''' This is a count, not a flag: two such sessions give 2.
    ''' </summary>
    Public Function getresultstatus(ByVal physiocode As String, ByVal phydate As Date) As Integer
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim resultstatus As Integer = 0
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' The day is compared through TRUNC, so results recorded at any time on that date are
            ' counted.
            sSQL = " select count(*)  from " & sClinicalUser & "PHYSIOTHERAPYRESULT  where PHYSIOTHERAPYRESULT.PHYSIOCODE='" & Replace(physiocode, "'", "''") & "' and (TRUNC (PHYSIOTHERAPYRESULT.phy_date) = TO_DATE ('" & phydate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))  and PHYSIOTHERAPYRESULT.PHY_RESULTSTATUS='Y'"
            ObjOleDbCommand.CommandText = sSQL
            resultstatus = ObjOleDbCommand.ExecuteScalar
            ObjOleDbConnection.Close()
            Return resultstatus
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' resultstatus is still 0 when an exception happens before the assignment. A failed
            ' query therefore reads the same as no completed results.
            Return resultstatus
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns result rows for a patient from the visit date onward where docode is the physio
    ''' doctor but a different doctor owns the result. Each row includes that other doctor's name.
    ''' </summary>
    Public Function CheckScheduleStatus(ByVal ptno As String, ByVal visitdate As Date, ByVal docode As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Dim sessioncount As Integer = 1
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' The (+) is on the result side, but the filters on PHYSIOTHERAPYRESULT columns carry
            ' no (+). Only doctors with a result row meeting every condition produce output.
            sSQL = "select physiocode,pt_no,doctor.DOC_NAME from " & sClinicalUser & "PHYSIOTHERAPYRESULT,DOCTOR  where doctor.DO_CODE = PHYSIOTHERAPYRESULT.do_code(+) and  pt_no='" & Replace(ptno, "'", "''") & "' and physiodo_code='" & Replace(docode, "'", "''") & "' and PHYSIOTHERAPYRESULT.do_code <> '" & Replace(docode, "'", "''") & "' "
            sSQL = sSQL & " and  TRUNC (PHYSIOTHERAPYRESULT.phy_date) >= TO_DATE ('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
            sSQL = sSQL & " AND PHYSIOTHERAPYRESULT.PTR_MHCODE  = '" & Replace(HttpContext.Current.Session("HoCode"), "'", "''") & "' "
            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using
            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    'Auto Schedule of Physio Therapy Results
    Public Function PhysioTherapyAutoScheduleInsert(ByVal DoCode As String, ByVal DocDept As String) As Boolean

        ' Auto-generates today's physio entries for inpatient requests handled by DoCode. For each
        ' candidate request without a result row dated today, it copies the result and procedure
        ' rows dated at the request's start date to today, with status 'N'. It then moves the
        ' request's end date to today and adds one to its duration. Everything runs in one
        ' transaction that is committed after the last request.
        Dim ObjAppSettings As New AppSettings

        Dim ObjClassDbFunctions As New ClassDbFunctions
        Dim dt As DataTable
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbTransaction As OleDbTransaction = Nothing
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim Physioval As Integer
        Dim today As Date
        Dim dt1 As DataTable
        Dim sSQL As String = ""
        Dim ipno As String = ""
        Dim DocType As String = ""

        dt = New DataTable
        dt1 = New DataTable
        Try
            ' today is the web server's local date. It is used both for the existence check and as
            ' the new PHY_DATE of the copied rows.
            today = System.DateTime.Today
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' The command is bound to the transaction before any statement runs, because OleDb
            ' requires a command on a connection with an open transaction to carry that
            ' transaction.
            ObjOleDbTransaction = ObjOleDbConnection.BeginTransaction
            ObjOleDbCommand.Transaction = ObjOleDbTransaction


            ' Candidates are only loaded when DocDept is "P". For any other value dt stays empty,
            ' nothing is written or committed, and the function ends without a Return, so it gives
            ' False.
            If DocDept = "P" Then
                sSQL = " SELECT PHYSIOCODE,PHY_STARTDATE,IPADMISS.IP_NO,PHN_DURATION,PHYSIO.CV_SLNO "
                sSQL = sSQL & " FROM " & sClinicalUser & "PHYSIOTHERAPY PHYSIO,IPADMISS,PATCROSSVISIT "
                sSQL = sSQL + " WHERE PHYSIO.IP_NO = IPADMISS.IP_NO AND PHYSIO.PHY_MHCODE = '" & Replace(HttpContext.Current.Session("HoCode"), "'", "''") & "' "
                sSQL = sSQL & " AND PHYSIO.REQ_STATUS = 'Y' AND PHYSIO.PAT_TYPE = 'I' AND PHYSIO.PHYSIO_DOCODE = '" & Replace(DoCode, "'", "''") & "' AND nvl(PHC_AUTOGENSCHEDULEIP,'N')='Y' "
                sSQL = sSQL + " AND PHYSIO.CV_SLNO = patcrossvisit.CV_SLNO(+)  AND NVL(CVC_CLOSE,'N')<>'Y' AND IPADMISS.ipd_disc is null "
                ' Excludes requests whose most recent result row has PHY_RESULTSTATUS 'C'. The
                ' remaining filters require an active inpatient request for this hospital and
                ' physio doctor, an auto-generate flag of 'Y', an open or missing cross visit and
                ' no discharge date.
                sSQL = sSQL + " AND PHYSIO.PHYSIOCODE not in (select PHYSIOTHERAPY.PHYSIOCODE from " & sClinicalUser & "PHYSIOTHERAPYRESULT," & sClinicalUser & "PHYSIOTHERAPY "
                sSQL = sSQL + " where PHYSIOTHERAPYRESULT.PHYSIOCODE = PHYSIOTHERAPY.PHYSIOCODE and PHYSIOTHERAPYRESULT.IP_NO = PHYSIOTHERAPY.IP_NO and PHYSIOTHERAPYRESULT.PHY_RESULTSTATUS = 'C' "
                sSQL = sSQL + " and PHYSIOTHERAPYRESULT.PHY_DATE = (Select max(PHYSIOTHERAPYRESULT.PHY_DATE) from " & sClinicalUser & "PHYSIOTHERAPYRESULT," & sClinicalUser & "PHYSIOTHERAPY "
                sSQL = sSQL + " where PHYSIOTHERAPYRESULT.PHYSIOCODE = PHYSIOTHERAPY.PHYSIOCODE and PHYSIOTHERAPYRESULT.IP_NO = PHYSIOTHERAPY.IP_NO and PHYSIO.PHYSIOCODE = PHYSIOTHERAPYRESULT.PHYSIOCODE))"

                sSQL = sSQL + " ORDER BY PHY_STARTDATE "
                ObjOleDbCommand.CommandText = sSQL
                Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                    dt.Load(objDataReader)
                End Using
            End If


            ' When no candidates are found, the transaction is neither committed nor used. The
            ' function falls through and returns False, even though nothing failed.
            If dt.Rows.Count > 0 Then
                For Each RowLoopVariable As DataRow In dt.Rows
                    ' The parameter list is cleared and refilled for each request. The existence
                    ' check, both inserts and the update each have exactly one ? placeholder, so
                    ' all four statements share this single PHYSIOCODE value.
                    ObjOleDbCommand.Parameters.Clear()
                    ObjOleDbCommand.Parameters.Add("PHYSIOCODE", OleDbType.VarChar).Value = RowLoopVariable("PHYSIOCODE").ToString()
                    ' PHY_DATE is compared for equality with today's date at midnight, so only
                    ' rows stored without a time part count as existing.
                    sSQL = " select * from " & sClinicalUser & "PHYSIOTHERAPYRESULT where  PHYSIOCODE=? and  PHY_DATE = to_date('" & today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') "
                    ObjOleDbCommand.CommandText = sSQL
                    Using dtdr As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                        If dtdr.HasRows = True Then
                            Physioval = 1
                        Else
                            Physioval = 0
                        End If
                    End Using

                    ' A request that already has a row for today is skipped entirely. Its end date
                    ' and duration are left unchanged, so running the routine twice on one day
                    ' adds nothing.
                    If Physioval = 0 Then
                        sSQL = " INSERT INTO " & sClinicalUser & "PHYSIOTHERAPYRESULT(PHYSIOCODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,DEPT_CODE,PHY_RESULTDATE,US_CODE, "
                        sSQL = sSQL + " EDT_DATE,PAT_TYPE,PHYSIODO_CODE,PTR_MHCODE,PHY_RESULTSTATUS,PHY_VSCSLNO,REQ_VISITSLNO,PHY_REFDOCODE, "
                        sSQL = sSQL + " PHYCNT,PHY_RESULTENTRYDATE,PHY_DATE,PHY_TIMES,PHY_REMARKS,CV_SLNO,TR_SLNO,PHY_STOPREASON, "
                        sSQL = sSQL + " PHY_STOPUSCODE,PHY_STOPDATE,PHY_CONTINUEREASON,PHY_CONTINUEUSCODE,PHY_CONTINUEDATE, PSN_SLNO) "

                        ' INSERT ... SELECT copies one row for each result row found on the start
                        ' date. For example, two sessions on the start date give two new rows
                        ' dated today. US_CODE comes from Session("UserCode"), EDT_DATE is
                        ' sysdate, and the status is reset to 'N'.
                        sSQL = sSQL + " SELECT PHYSIOCODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,DEPT_CODE,to_date('" & today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),'" & Replace(HttpContext.Current.Session("UserCode"), "'", "''") & "',sysdate,PAT_TYPE,PHYSIODO_CODE,PTR_MHCODE,'N',PHY_VSCSLNO,REQ_VISITSLNO,PHY_REFDOCODE, "
                        sSQL = sSQL + " PHYCNT,PHY_RESULTENTRYDATE,to_date('" & today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),PHY_TIMES,PHY_REMARKS,CV_SLNO,TR_SLNO,PHY_STOPREASON,"
                        sSQL = sSQL + "PHY_STOPUSCODE,PHY_STOPDATE,PHY_CONTINUEREASON,PHY_CONTINUEUSCODE,PHY_CONTINUEDATE,PSN_SLNO "
                        sSQL = sSQL + " from " & sClinicalUser & "PHYSIOTHERAPYRESULT where PHYSIOCODE=? and  PHY_DATE = to_date('" & CDate(RowLoopVariable("PHY_STARTDATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') "
                        ObjOleDbCommand.CommandText = sSQL
                        ObjOleDbCommand.ExecuteNonQuery()

                        ' The procedure rows are copied the same way from the start date, keeping
                        ' PD_CODE, remarks, result status and session. Only the date, user and
                        ' edit time change.
                        sSQL = "INSERT into " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE(PHYSIOCODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,DEPT_CODE,US_CODE,EDT_DATE,PAT_TYPE, "
                        sSQL = sSQL + " PHYSIODO_CODE,PPC_MHCODE,PHY_DATE,PHY_TIMES,PHY_REMARKS,PD_CODE,PPC_RESULTSTATUS,PSN_SLNO) "

                        sSQL = sSQL + " SELECT PHYSIOCODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,DEPT_CODE,'" & Replace(HttpContext.Current.Session("UserCode"), "'", "''") & "',sysdate,PAT_TYPE, "
                        sSQL = sSQL + " PHYSIODO_CODE,PPC_MHCODE,to_date('" & today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),PHY_TIMES,PHY_REMARKS,PD_CODE,PPC_RESULTSTATUS,PSN_SLNO "
                        sSQL = sSQL + " from " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE where  PHYSIOCODE=? and  PHY_DATE= to_date('" & CDate(RowLoopVariable("PHY_STARTDATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')"
                        ObjOleDbCommand.CommandText = sSQL
                        ObjOleDbCommand.ExecuteNonQuery()

                        ' The duration comes from the value loaded with the candidate row, not
                        ' re-read from the table. For example, a PHN_DURATION of 4 is written back
                        ' as 4+1, giving 5.
                        sSQL = " Update " & sClinicalUser & "PHYSIOTHERAPY set PHY_ENDDATE = to_date('" & today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),PHN_DURATION=" & RowLoopVariable("PHN_DURATION") & "+1  where PHYSIOCODE=? "
                        ObjOleDbCommand.CommandText = sSQL
                        ObjOleDbCommand.ExecuteNonQuery()
                    End If
                Next
                ' A single commit covers every request in the loop. A failure on any one of them
                ' rolls back the work done for all earlier ones too.
                ObjOleDbTransaction.Commit()
                Return True
            End If
        Catch ex As Exception
            ' The rollback undoes every insert and update made since BeginTransaction. The failure
            ' is then logged and the caller receives False.
            If ObjOleDbTransaction IsNot Nothing Then
                If ObjOleDbTransaction IsNot Nothing Then ObjOleDbTransaction.Rollback()
            End If
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            ' Close runs on every path, including when the transaction was begun but never
            ' committed.
            ObjOleDbConnection.Close()
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts completed result rows ('Y') on the requested date for a patient in the session
    ''' hospital, optionally for one doctor. The count is returned as text, for example "2".
    ''' </summary>
    Public Function CheckPhysioRequestDuplication(ByVal Ptno As String, ByVal ReqDate As Date, Optional ByVal DoCode As String = "") As String

        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim ResultCount As Integer = 0
        Dim sSQL As String = ""

        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection

            sSQL = "SELECT count(PHY_DATE) from  " & sClinicalUser & "PHYSIOTHERAPYRESULT "
            ' PHY_DATE is compared for equality with the date at midnight rather than through
            ' TRUNC, so only rows stored without a time part are counted.
            sSQL = sSQL & " Where PHYSIOTHERAPYRESULT.PHY_DATE in( to_date('" & ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')) "
            sSQL = sSQL & " AND PHYSIOTHERAPYRESULT.PT_NO = '" & Replace(Ptno, "'", "''") & "' AND PHYSIOTHERAPYRESULT.PTR_MHCODE = '" & Replace(HttpContext.Current.Session("HoCode"), "'", "''") & "' "
            sSQL = sSQL & " AND nvl(PHYSIOTHERAPYRESULT.PHY_RESULTSTATUS,'N')='Y' "

            If DoCode <> "" Then
                sSQL = sSQL & " AND PHYSIOTHERAPYRESULT.DO_CODE = '" & Replace(DoCode, "'", "''") & "' "
            End If

            ObjOleDbCommand.CommandText = sSQL
            ' The scalar is joined with an empty string, stored in an Integer, and then converted
            ' again to the String return type, so a count of 0 comes back as "0".
            ResultCount = ObjOleDbCommand.ExecuteScalar & ""
            Return ResultCount

        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing from a String function gives the caller Nothing, not "0". Callers
            ' must tell a failed query apart from a zero count.
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    'For History Load
    Public Function GetPhysiotherapyRequest(ByVal ptno As String, ByVal docode As String, ByVal ReqType As String, Optional ByVal vscSlno As String = "", Optional ByVal sHistory As String = "N") As DataTable
        ' Lists a patient's physio requests of type ReqType ("O" or "I"), newest request date
        ' first. Each row carries the physio doctor and requesting doctor names, a rownumber and
        ' the number of completed results. vscSlno filters the visit serial for "O" or the IP
        ' number for "I".
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As OleDbCommand
        Dim ObjOleDbConnection As New OleDbConnection
        ObjOleDbCommand = New OleDbCommand
        Dim dtTable As New DataTable
        Dim sSQL As String = ""
        Try

            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ' row_number numbers the requests by PHY_REQDATE descending, so the newest request
            ' gets rownumber 1. The wrapping select keeps that column available to callers.
            sSQL = "  select * from (SELECT PHYSIOCODE, PT_NO, VSC_SLNO, PHYSIOTHERAPY.DO_CODE, TREATMENT, VSD_DATE, PHY_MHCODE, PHYSIO_DOCODE, PHY_REQDATE,DOCTOR.DOC_NAME,ReqDr.DOC_NAME ReqDrName, "
            sSQL &= " PHY_STARTDATE, PHY_ENDDATE,row_number() over  ( order by PHY_REQDATE desc) rownumber, "
            ' RESULTENTERED counts the request's result rows with status 'Y'. NVL makes null
            ' statuses count as not entered.
            sSQL = sSQL & " (select count(physiocode) from " & sClinicalUser & "PHYSIOTHERAPYRESULT  where physiocode=PHYSIOTHERAPY.physiocode and nvl(PHY_RESULTSTATUS,'N')='Y') RESULTENTERED "
            ' DOCTOR is joined twice: once unaliased for the physio doctor and once as ReqDr for
            ' the requesting doctor. Both joins are outer joins, so a request still appears when
            ' either doctor row is missing.
            sSQL = sSQL & "FROM " & sClinicalUser & "PHYSIOTHERAPY,DOCTOR,DOCTOR ReqDr  WHERE PHYSIOTHERAPY.PHYSIO_DOCODE=DOCTOR.DO_CODE(+) and PHYSIOTHERAPY.DO_CODE=ReqDr.DO_CODE(+) "
            sSQL = sSQL & " AND PT_NO= '" & Replace(ptno, "'", "''") & "'"
            sSQL = sSQL & "  AND PHYSIOTHERAPY.PAT_TYPE= '" & Replace(ReqType, "'", "''") & "'"
            ' History mode treats docode as a department code and matches every doctor in that
            ' department. An empty docode applies no doctor filter. Otherwise docode must equal
            ' the request's doctor exactly.
            If sHistory = "Y" Then
                If docode <> "" Then
                    sSQL = sSQL & "  AND PHYSIOTHERAPY.DO_CODE in (select do_code from doctor,speciality where doctor.sp_code=speciality.sp_code and speciality.dp_code='" & Replace(docode, "'", "''") & "')"
                End If
            Else
                sSQL = sSQL & " AND PHYSIOTHERAPY.DO_CODE= '" & Replace(docode, "'", "''") & "' "
            End If
            sSQL = sSQL & " AND PHY_MHCODE = '" & Replace(HttpContext.Current.Session("hoCode"), "'", "''") & "' and nvl(PHYSIOTHERAPY.REQ_STATUS,'N')='Y' "
            ' A ReqType other than "O" or "I" ignores vscSlno. With a non-empty vscSlno it still
            ' matches only requests whose PAT_TYPE equals that ReqType.
            If vscSlno <> "" And ReqType = "O" Then
                sSQL = sSQL & " AND PHYSIOTHERAPY.VSC_SLNO= '" & Replace(vscSlno, "'", "''") & "'"
            ElseIf vscSlno <> "" And ReqType = "I" Then
                sSQL = sSQL & " AND PHYSIOTHERAPY.IP_NO= '" & Replace(vscSlno, "'", "''") & "'"
            End If
            sSQL = sSQL & " order by PHY_REQDATE desc) "

            ObjOleDbCommand.CommandText = sSQL
            Using objDataReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader()
                dtTable.Load(objDataReader)
            End Using

            ObjOleDbConnection.Close()
            Return dtTable
        Catch ex As Exception

            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try

    End Function

End Class
