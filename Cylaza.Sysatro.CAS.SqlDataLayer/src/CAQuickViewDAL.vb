' Builds read-only dashboard counts of clinic visits and pending procedures for a reporting
' period, using Oracle SQL over OLE DB. Each public method receives a period keyword (TODAY,
' WEEKLY or MONTHLY), opens its own connection from AppSettings and assembles one aggregate
' SELECT. The code sets the period condition first and then appends the join and filter clauses.
' Every query is limited to the code stored in the web session under "HoCode", which is bound as a
' positional parameter. The result comes back as a DataTable, or as Nothing after the exception
' has been written to the log through AppSettings.
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core.CoreBusinessLayer
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' The class has no fields and keeps no state between calls, so its methods can be called in any
''' order. Each method repeats the same pattern: open a connection, build the SQL, bind the session
''' code, load the reader, and dispose the command and connection in Finally.
''' </summary>
Public Class CAQuickViewDAL


    ''' <summary>
    ''' Returns one row that splits the period's visits into Admitted, Deceased, Broughtdead,
    ''' Observation and a derived Normal column. The count covers only visits whose doctor belongs
    ''' to a department of type 'C' and whose visit master row matches the session code.
    ''' </summary>
    Public Function LoadCAStatus(ByVal type As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim myconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim mycommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim econ As String = ""
        Dim currentuser As String
        currentuser = ""

        Try
            ' The connection string comes from AppSettings on each call, and the connection lives
            ' only for this call.
            myconnection.ConnectionString = AppSettings.GetConnectionString()
            myconnection.Open()
            currentuser = AppSettings.GetClinicalUser
            mycommand.Connection = myconnection


            ' COUNT(column) counts only non-null values, so an outer-joined table adds to its
            ' count only when it found a match. Normal is TotVisit minus the four category counts.
            ' For example, 10 visits with 2 admitted, 1 deceased, 0 brought dead and 3 in
            ' observation give Normal = 10 - (2+1+0+3) = 4.
            sql = " SELECT COUNT (visitdetl.VSC_SLNO) TotVisit,  "
            sql += " COUNT (visitdetl.VSC_SLNO)-( COUNT (ipadmiss.Ip_no) + COUNT (deathregmast1.DR_SLNO)+  COUNT (TblBroughtdead.pt_no) +COUNT (TblObservation.VSC_SLNO) ) Normal,  "
            sql += "       COUNT (ipadmiss.Ip_no) Admitted,  "
            sql += "       COUNT (deathregmast1.DR_SLNO) Deceased,  "
            sql += "       COUNT (TblBroughtdead.pt_no) Broughtdead,  "
            sql += "       COUNT (TblObservation.VSC_SLNO) Observation  "
            sql += "  FROM visitdetl,  "
            sql += "       visitmast,  "
            sql += "       ipadmiss, Doctor,speciality,department, "
            ' deathregmast is read twice under different filters. NVL maps a null DRC_BRAUGHTDEAD
            ' to 'N', so this view holds every death record that is not flagged 'Y', and those
            ' feed Deceased.
            sql += "       (SELECT *  "
            sql += "          FROM deathregmast  "
            sql += "         WHERE NVL (DRC_BRAUGHTDEAD, 'N') = 'N') deathregmast1,  "
            ' Visit detail rows flagged for observation. A visit is counted under Observation when
            ' its serial number and date match a row in this view.
            sql += "       (SELECT VSC_SLNO, VSD_DATE  "
            sql += "          FROM visitdetl  "
            sql += "         WHERE VSC_OBSERVATION = 'Y') TblObservation,  "
            ' Death records explicitly flagged 'Y' feed the Broughtdead column. They are kept
            ' apart from deathregmast1, so no death record falls into both columns.
            sql += "       (SELECT *  "
            sql += "          FROM deathregmast  "
            sql += "         WHERE NVL (DRC_BRAUGHTDEAD, 'N') = 'Y') TblBroughtdead  "
            sql += " WHERE      "
            ' Each branch writes the first condition after WHERE, and every clause appended later
            ' starts with AND. Callers must therefore pass one of these three exact,
            ' case-sensitive keywords. The dates are formatted with the invariant culture so the
            ' text always matches the 'dd/MM/yyyy' mask given to to_date.
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                ' The range includes both ends: if today is day D, WEEKLY covers D-7 through D,
                ' which is eight calendar days.
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                ' MONTHLY is a fixed 30-day offset and not a calendar month: D-30 through D
                ' inclusive spans 31 calendar days.
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            sql += "       AND visitdetl.VSC_SLNO = VISITMAST.VSC_SLNO         "
            ' The Oracle (+) marks ipadmiss as the optional side of an outer join, so visits
            ' without an admission are kept. The TRUNC date condition counts an admission only
            ' when it falls on the same calendar day as the visit, ignoring the time of day.
            sql += "       AND VISITMAST.pt_no = ipadmiss.pt_no(+)  "
            sql += "       AND TRUNC (VISITMAST.VSD_DATE) = TRUNC (ipd_date(+))  "
            ' The death views join the same way as ipadmiss: same patient and same calendar day,
            ' both optional.
            sql += "       AND VISITMAST.pt_no = deathregmast1.pt_no(+)  "
            sql += "       AND TRUNC (VISITMAST.VSD_DATE) = TRUNC (deathregmast1.DRD_DATE(+))  "
            sql += "       AND VISITMAST.pt_no = TblBroughtdead.pt_no(+)  "
            sql += "       AND TRUNC (VISITMAST.VSD_DATE) = TRUNC (TblBroughtdead.DRD_DATE(+))  "
            ' The observation view joins on the visit serial number as well as the truncated date,
            ' so it matches the visit's own detail row rather than any observation that patient
            ' had.
            sql += "       AND VISITMAST.VSC_SLNO = TblObservation.VSC_SLNO(+)  "
            sql += "       AND TRUNC (VISITMAST.VSD_DATE) = TRUNC (TblObservation.VSD_DATE(+)) "
            ' These three inner joins run from the visit's doctor through speciality to
            ' department. Visits whose doctor, speciality or department rows are missing drop out
            ' of every count, including TotVisit.
            sql += "       AND visitdetl.DO_CODE = doctor.do_code "
            sql += "       AND doctor.sp_code = speciality.sp_code "
            sql += "       And speciality.dp_code = department.dp_code "
            sql += "       AND department.DPC_DPTYPE = 'C' "
            ' OLE DB binds parameters by position, not by name, so the single '?' here takes the
            ' first and only parameter added below.
            sql += "       AND VISITMAST.MH_CODE = ?"
            ' The session value is converted to a string before binding. The query always reads
            ' the current request's session, so this method works only inside an ASP.NET request.
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            mycommand.CommandText = sql
            ' The Using block closes the reader before the connection is closed. DataTable.Load
            ' takes the column names from the SQL aliases, such as TotVisit and Normal.
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(dr)
            End Using
            myconnection.Close()

            Return dt

        Catch ex As Exception
            ' The log entry records the declaring class, the method name, the exception message
            ' and the raw URL of the current request, and the exception object is passed along as
            ' well.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing on any failure, including a failed connection, bad SQL or a
            ' missing HttpContext, so they must test for Nothing before reading rows.
            Return Nothing
        Finally
            ' Finally runs on the success path as well, after the Return value has been set, so
            ' the command and connection are released whether the query succeeded or failed.
            mycommand.Dispose()
            myconnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns one row with TotVisit and MLC, restricted to the same type 'C' departments as
    ''' LoadCAStatus. Here the session code is matched on visitdetl.MH_CODE rather than on the visit
    ''' master.
    ''' </summary>
    Public Function LoadTotvsMLC(ByVal type As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim myconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim mycommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim econ As String = ""
        Dim currentuser As String
        currentuser = ""

        Try
            myconnection.ConnectionString = AppSettings.GetConnectionString()
            myconnection.Open()
            currentuser = AppSettings.GetClinicalUser
            mycommand.Connection = myconnection


            sql = " SELECT COUNT (visitdetl.VSC_SLNO) TotVisit, COUNT (VisitMLC.VSC_SLNO) MLC "
            sql += "  FROM visitdetl, "
            sql += "       visitmast,Doctor,speciality,department,  "
            ' The inline view holds visit master rows flagged VSC_MLC = 'Y'. MLC counts the
            ' period's visits that have such a row.
            sql += "       (SELECT * "
            sql += "          FROM visitmast "
            sql += "         WHERE VSC_MLC = 'Y') VisitMLC "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            sql += "       AND visitdetl.VSC_SLNO = visitmast.VSC_SLNO "
            ' This outer join is on the serial number only. Unflagged visits get nulls from
            ' VisitMLC and still count toward TotVisit.
            sql += "       AND visitdetl.VSC_SLNO = VisitMLC.VSC_SLNO(+) "
            sql += "       AND visitdetl.DO_CODE = doctor.do_code "
            sql += "       AND doctor.sp_code = speciality.sp_code "
            sql += "       And speciality.dp_code = department.dp_code "
            sql += "       AND department.DPC_DPTYPE = 'C' "
            ' This is the only placeholder in the query, so it takes the one parameter added on
            ' the next line.
            sql += "       AND visitdetl.MH_CODE = ?"
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            mycommand.CommandText = sql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(dr)
            End Using
            myconnection.Close()

            Return dt

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns TotVisit and Admisssion, the last spelled as in the SQL alias, for emergency visits
    ''' only. There is no doctor or department filter, unlike the first two methods.
    ''' </summary>
    Public Function LoadErVsAdm(ByVal type As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim myconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim mycommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim econ As String = ""
        Dim currentuser As String
        currentuser = ""

        Try
            myconnection.ConnectionString = AppSettings.GetConnectionString()
            myconnection.Open()
            currentuser = AppSettings.GetClinicalUser
            mycommand.Connection = myconnection


            ' Admisssion counts the visits that matched an ipadmiss row for the same patient on
            ' the same calendar day. The visit count and the admission count come from the same
            ' joined rows.
            sql = " SELECT COUNT (visitdetl.VSC_SLNO) TotVisit, COUNT (ipadmiss.Pt_no) Admisssion "
            sql += "  FROM visitdetl, visitmast, ipadmiss "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            sql += "       AND visitdetl.VSC_SLNO = visitmast.VSC_SLNO "
            sql += "       AND VISITMAST.pt_no = ipadmiss.pt_no(+) "
            ' ipd_date is not qualified with a table name, so it is resolved to ipadmiss by the
            ' column name alone.
            sql += "       AND TRUNC (VISITMAST.VSD_DATE) = TRUNC (ipd_date(+)) "
            ' NVL turns a null EMERGENCY_VISIT into 'N', so only rows explicitly flagged 'Y' are
            ' counted. This condition is not inside an outer join, so it applies to TotVisit too.
            sql += "       AND NVL (EMERGENCY_VISIT, 'N') = 'Y' "
            sql += "       AND visitdetl.MH_CODE =  ?"
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            mycommand.CommandText = sql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(dr)
            End Using
            myconnection.Close()

            Return dt

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns TotVisit and Observation for emergency visits in the period, using the same
    ''' observation view as LoadCAStatus but joined on the visit serial number alone.
    ''' </summary>
    Public Function LoadErVsObservation(ByVal type As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim myconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim mycommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim econ As String = ""
        Dim currentuser As String
        currentuser = ""

        Try
            myconnection.ConnectionString = AppSettings.GetConnectionString()
            myconnection.Open()
            currentuser = AppSettings.GetClinicalUser
            mycommand.Connection = myconnection


            sql = " SELECT COUNT (visitdetl.VSC_SLNO) TotVisit, "
            sql += "       COUNT (TblObservation.VSC_SLNO) Observation "
            sql += "  FROM visitdetl, "
            sql += "       visitmast, "
            ' VSD_DATE is selected by the view, but this query's join does not use it.
            sql += "       (SELECT VSC_SLNO, VSD_DATE "
            sql += "          FROM visitdetl "
            sql += "         WHERE VSC_OBSERVATION = 'Y') TblObservation "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            sql += "       AND visitdetl.VSC_SLNO = visitmast.VSC_SLNO "
            ' Because the join uses only the serial number, a visit counts as Observation whenever
            ' its own detail row carries VSC_OBSERVATION = 'Y'.
            sql += "       AND visitdetl.VSC_SLNO = TblObservation.VSC_SLNO(+) "
            sql += "       AND NVL (EMERGENCY_VISIT, 'N') = 'Y' "
            sql += "       AND visitdetl.MH_CODE = ?"
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            mycommand.CommandText = sql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(dr)
            End Using
            myconnection.Close()

            Return dt

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns PendPro, the number of bill detail lines for nursing procedures that have not yet
    ''' been marked by nursing. The lines come from non-cancelled bills dated in the period for the
    ''' session's code.
    ''' </summary>
    Public Function LoadPendingProReq(ByVal type As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim myconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim mycommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim econ As String = ""
        Dim currentuser As String
        currentuser = ""

        Try
            myconnection.ConnectionString = AppSettings.GetConnectionString()
            myconnection.Open()
            currentuser = AppSettings.GetClinicalUser
            mycommand.Connection = myconnection


            ' COUNT(*) counts joined rows, so a bill with three qualifying detail lines adds 3.
            sql = " SELECT COUNT (*) PendPro "
            sql += "  FROM BILLMAST, BILLDETL, VW_PRODESCRIPTION "
            sql += " WHERE     "
            If type = "TODAY" Then
                ' The bill date is compared over whole days, from 00:00:00 of the first day to
                ' 23:59:59 of the last day. This way, bill timestamps with a time of day still
                ' fall inside the range. For TODAY, both ends are today's date.
                sql += "  BILLMAST.BMD_DATE between  to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sql += "       and to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf type = "WEEKLY" Then
                ' With WEEKLY, the range starts at midnight seven days ago, so it covers eight
                ' calendar days. MONTHLY, below, uses a 30-day offset and covers 31 days.
                sql += "  BILLMAST.BMD_DATE between  to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sql += "       and to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf type = "MONTHLY" Then
                sql += "  BILLMAST.BMD_DATE between  to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sql += "       and to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If

            sql += "       AND  BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            sql += "       AND BILLDETL.PD_CODE = VW_PRODESCRIPTION.PD_CODE "
            ' NVL defaults a null cancel flag to 'N', so bills without the flag count as not
            ' cancelled.
            sql += "       AND NVL (BILLMAST.Bmc_Cancel, 'N') = 'N' "
            ' PDC_NURSPROCEDURE and CLINICALPROCCODE are unqualified, so each is resolved from
            ' whichever of the three sources carries that column. Together they keep only lines
            ' whose procedure is both a nursing procedure and of clinical type 'PROCEDURE'.
            sql += "       AND PDC_NURSPROCEDURE = 'Y' "
            sql += "       AND CLINICALPROCCODE = 'PROCEDURE' "
            ' A line stops counting as pending once BMC_NURSMARKED is set to anything other than
            ' 'N'. A null value is treated as 'N' and still counts.
            sql += "       AND NVL (BILLDETL.BMC_NURSMARKED, 'N') = 'N' "
            ' The single placeholder filters on the bill master's code and takes the one parameter
            ' added below.
            sql += "       AND Billmast.mh_code = ?"
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            mycommand.CommandText = sql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(dr)
            End Using
            myconnection.Close()

            Return dt

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Returns one row with five triage counts for the period's visits: TRImmediate ('I'),
    ''' TRObservation ('O'), TRWait ('W'), TRDismiss ('D') and TRExpectant ('E'). Each count comes
    ''' from its own scalar subquery with the same date range and session code.
    ''' </summary>
    Public Function LoadTriage(ByVal type As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim myconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim mycommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim econ As String = ""
        Dim currentuser As String
        currentuser = ""

        Try
            myconnection.ConnectionString = AppSettings.GetConnectionString()
            myconnection.Open()
            currentuser = AppSettings.GetClinicalUser
            mycommand.Connection = myconnection

            ' Each subquery repeats the whole date-range block, so all five columns cover the same
            ' period. Changing the period logic means editing all five copies the same way.
            sql = "SELECT (SELECT COUNT (visitdetl.VSC_SLNO) "
            sql += "          FROM visitdetl "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' NVL maps a null triage code to 'N'. No subquery counts 'N', so visits without a
            ' triage code, and visits with any other code, appear in none of the five columns.
            sql += "               AND NVL (visitdetl.Vsc_triage, 'N') = 'I' "
            ' Five '?' markers appear in this statement, one per subquery. Because OLE DB binds by
            ' position, each parameter is added right after its own marker is written, which keeps
            ' the parameter order the same as the order of the markers in the text.
            sql += "               AND visitdetl.MH_CODE = ?) "
            ' This is the first of five identical bindings of the session code. Adding or removing
            ' a subquery means adding or removing its binding in the same place.
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sql += "          TRImmediate, "
            sql += "       (SELECT COUNT (visitdetl.VSC_SLNO) "
            sql += "          FROM visitdetl "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' The second subquery counts triage code 'O' and binds the second parameter.
            sql += "               AND NVL (visitdetl.Vsc_triage, 'N') = 'O' "
            sql += "               AND visitdetl.MH_CODE = ?) "
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sql += "          TRObservation, "
            sql += "       (SELECT COUNT (visitdetl.VSC_SLNO) "
            sql += "          FROM visitdetl "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' The third subquery counts triage code 'W' and binds the third parameter.
            sql += "               AND NVL (visitdetl.Vsc_triage, 'N') = 'W' "
            sql += "               AND visitdetl.MH_CODE = ?) "
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sql += "          TRWait, "
            sql += "       (SELECT COUNT (visitdetl.VSC_SLNO) "
            sql += "          FROM visitdetl "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' The fourth subquery counts triage code 'D' and binds the fourth parameter.
            sql += "               AND NVL (visitdetl.Vsc_triage, 'N') = 'D' "
            sql += "               AND visitdetl.MH_CODE = ?) "
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sql += "          TRDismiss, "
            sql += "       (SELECT COUNT (visitdetl.VSC_SLNO) "
            sql += "          FROM visitdetl "
            sql += " WHERE     "
            If type = "TODAY" Then
                sql += "  visitdetl.vsd_date=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "WEEKLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf type = "MONTHLY" Then
                sql += "  visitdetl.vsd_date>=to_date('" & Date.Today().AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sql += " and visitdetl.vsd_date<=to_date('" & Date.Today().ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            ' The last subquery counts triage code 'E' and takes the fifth and last parameter.
            sql += "               AND NVL (visitdetl.Vsc_triage, 'N') = 'E' "
            sql += "               AND visitdetl.MH_CODE = ?) "
            mycommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sql += "          TRExpectant "
            ' Selecting the five scalar subqueries from Oracle's one-row DUAL table yields exactly
            ' one result row, even when every count is zero.
            sql += "  FROM DUAL "

            ' The command text is set only after all five parameters are added. OLE DB binds them
            ' when the command runs, so the order in which the text and parameters were assigned
            ' does not matter, only their positions.
            mycommand.CommandText = sql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(dr)
            End Using
            myconnection.Close()

            Return dt

        Catch ex As Exception
            ' Failures are logged the same way as in the other methods, and Nothing is returned
            ' instead of a table.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()

        End Try
    End Function
End Class
