' Builds and runs Oracle queries that report turnaround times, in whole minutes, between steps of
' patient care for one hospital code: consultation, lab billing, sample collection, result entry
' and checking, pharmacy billing and dispensing, radiology arrival and acceptance, and the stages
' of an inpatient discharge. Every public method follows the same path: it creates an AppSettings
' object, opens its own OleDbConnection, concatenates a SQL string from the caller's filters,
' loads the reader into a DataTable and returns it. On any exception the method logs through
' AppSettings.SaveTextToFile and still returns the DataTable instead of rethrowing. The Finally
' block disposes the command and connection whether or not the query succeeded.
Imports System.Data.OleDb
Public Class HospitalDashboardDAL
    ''' <summary>
    ''' Instance-level text taken from AppSettings.GetClinicalUser; most methods overwrite it at the
    ''' start of each call, and only GetConsultationTAT reads it, placing it directly in front of a
    ''' table name.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns one row per distinct patient and step across five UNION ALL branches (OP, LAB,
    ''' SAMPLE, PHARMACY, DISPENSE), each with Type, pt_no, Duration in minutes, EntryDate, name,
    ''' sex and age text. nPeriod defaults to Nothing, which for an Integer is 0, so unlike the
    ''' other methods no minimum-duration filter applies unless the caller passes one.
    ''' </summary>
    Public Function GetConsultationTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = Nothing, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        ' A new AppSettings is created per call; it supplies the connection string and prefix, and
        ' it is also the logger used in the Catch block.
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            ' Must run before the SQL is built, because the OP branch's FROM list inserts this
            ' value immediately before oppatientconsult with no separator added here.
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            ' The connection is opened inside the Try, so a failure to connect is logged and an
            ' empty DataTable is returned.
            Cn.Open()
            Cmd.Connection = Cn
            ' Oracle date subtraction yields days, so multiplying by 60*24 converts to minutes;
            ' for example 0.5 days becomes 720. nvl substitutes the database's current time when
            ' the consultation has not started, so open visits show time waited so far.
            sSql = " select distinct 'OP' Type,visitmast.pt_no,round((nvl(CONSULT_START_DATE,sysdate)-visitmast.vsd_date)*60*24) Duration,"
            sSql += " visitmast.vsd_date EntryDate, patient.ptc_ptname,"
            ' Maps the one-letter sex code to a word; any other code, including null, falls to the
            ' final default 'Other'.
            sSql += " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') sex,"
            ' Picks the largest non-zero age unit: a year age of 45 gives '45 Years'; year 0 and
            ' month 3 give '3 Months'; year 0, month 0 and day 12 give '12 Days'. A null year or
            ' month counts as 0 through nvl.
            sSql += " decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days', "
            sSql += " to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age "
            ' The prefix is concatenated as-is, so whatever GetClinicalUser returns becomes part
            ' of the table reference.
            sSql = sSql + " from visitmast," + sClinicalUser + "oppatientconsult,patient  "
            ' The (+) markers make oppatientconsult the optional side of an Oracle outer join, so
            ' visits with no consultation row still appear with a null CONSULT_START_DATE.
            sSql += " where visitmast.vsc_slno=oppatientconsult.vsc_slno(+) and visitmast.pt_no=oppatientconsult.pt_no(+)  "
            sSql += " AND visitmast.pt_no=patient.pt_no"
            ' Doubling each single quote keeps a quote inside the hospital code from ending the
            ' SQL string literal early.
            sSql = sSql + " and visitmast.mh_code='" & Replace(hoCode, "'", "''") & "' "
            ' Nothing for a DateTime is DateTime.MinValue, so this test means "a date was
            ' supplied"; a caller passing MinValue itself gets the ten-day window instead.
            If dDate <> Nothing Then
                ' The two to_date bounds cover the whole chosen day, from midnight to 23:59:59.
                ' InvariantCulture forces '/' as the separator so the text matches the
                ' 'dd/MM/yyyy' mask whatever the server's culture is.
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                ' Without a date, the window is the last ten 24-hour periods counted back from the
                ' database's current time, not from midnight.
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            ' The comparison is exact and case-sensitive: only "Y" restricts to unfinished steps;
            ' "y", "N" or an empty string include completed ones too.
            If sPending = "Y" Then
                sSql = sSql & " and CONSULT_START_DATE is null "
            End If
            ' The filter uses the unrounded minutes while the Duration column is rounded. With
            ' nPeriod 10, a wait of 10.4 minutes passes and shows as 10, while exactly 10.0
            ' minutes is excluded because the test is strictly greater.
            If nPeriod > 0 Then
                sSql = sSql + " and (nvl(CONSULT_START_DATE,sysdate)-visitmast.vsd_date)*60*24>" & nPeriod & " "
            End If
            ' Each UNION ALL branch must list the same seven columns in the same order and
            ' compatible types; column names come from the first branch. DISTINCT works within a
            ' branch only, and UNION ALL keeps rows repeated across branches, with Type telling
            ' them apart.
            sSql = sSql & " UNION ALL SELECT distinct 'LAB' Type,visitmast.pt_no,round((nvl(bmd_date,sysdate)-patprocdreqmst.PRD_DATE)*60*24) Duration,"
            sSql += " visitmast.vsd_date EntryDate, patient.ptc_ptname,"
            sSql += " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') sex,"
            sSql += " decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days', "
            sSql += " to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age "
            ' The LAB branch measures from the procedure request date to the bill date, joining
            ' visits to procedure requests by visit_slno and pt_no.
            sSql += " FROM visitmast, patprocdreqmst, billmast,patient "
            sSql += " WHERE visitmast.vsc_slno = patprocdreqmst.visit_slno "
            ' billmast is the optional side, so requests not yet billed remain with a null
            ' bmd_date and are timed to the current moment.
            sSql += " and billmast.bmc_slno(+)=patprocdreqmst.bmc_slno"
            sSql += " AND visitmast.pt_no     =patprocdreqmst.pt_no"
            sSql += " AND visitmast.pt_no=patient.pt_no"
            ' Here the hospital filter is on the request table's own code column, not on
            ' visitmast.
            sSql = sSql + " AND patprocdreqmst.PRc_mhcode='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' bmd_date is unqualified, so Oracle resolves it against the tables in this
                ' branch's FROM list.
                sSql = sSql & " and bmd_date is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(bmd_date,sysdate)-patprocdreqmst.PRD_DATE)*60*24>" & nPeriod & " "
            End If
            ' The SAMPLE branch measures from billing to sample collection, with the current time
            ' standing in when no sample date exists.
            sSql = sSql & " UNION ALL SELECT distinct 'SAMPLE' Type,visitmast.pt_no,round((nvl(samplecollection.SMC_DATE,sysdate)-billmast.bmd_date)*60*24) Duration, "
            sSql += " visitmast.vsd_date EntryDate, patient.ptc_ptname,"
            sSql += " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') sex,"
            sSql += " decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days', "
            sSql += " to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age "
            sSql += " FROM visitmast, testresult, billmast,samplecollection,patient "
            ' Visits link to lab bills through VSC_SLNOUNIQ, a different visit key from the
            ' vsc_slno used by the LAB and PHARMACY branches.
            sSql += " WHERE VISITMAST.VSC_SLNOUNIQ = billmast.vsc_slno "
            ' testresult and samplecollection are chained as optional sides, so a bill with no
            ' result or sample row still yields a row with a null collection date.
            sSql += " and billmast.bmc_slno=testresult.bmc_slno(+)"
            sSql += " AND testresult.SMC_SLNO=samplecollection.SMC_SLNO(+)"
            sSql += " AND visitmast.pt_no =billmast.pt_no"
            sSql += " AND visitmast.pt_no=patient.pt_no"
            ' The hospital code is matched on billmast in this branch.
            sSql = sSql + " AND billmast.mh_code ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and samplecollection.SMC_DATE is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(samplecollection.SMC_DATE,sysdate)-billmast.bmd_date)*60*24>" & nPeriod & " "
            End If
            ' The PHARMACY branch measures from the drug request date to the pharmacy bill date in
            ' pbillmast.
            sSql = sSql & " UNION ALL SELECT distinct 'PHARMACY' Type,visitmast.pt_no,round((nvl(bmd_date,sysdate)-patdrgreqmst.DRD_DATE)*60*24) Duration,"
            sSql += " visitmast.vsd_date EntryDate, patient.ptc_ptname,"
            sSql += " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') sex,"
            sSql += " decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days', "
            sSql += " to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age "
            sSql += " FROM visitmast, patdrgreqmst, pbillmast,patient "
            sSql += " WHERE visitmast.vsc_slno = patdrgreqmst.vsc_slno "
            ' As in the LAB branch, the bill is optional, so unbilled drug requests are kept and
            ' timed to the current moment.
            sSql += " and pbillmast.bmc_slno(+)=patdrgreqmst.bmc_slno"
            sSql += " AND visitmast.pt_no     =patdrgreqmst.pt_no"
            sSql += " AND visitmast.pt_no=patient.pt_no"
            sSql = sSql + " AND patdrgreqmst.drc_mhcode='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' bmd_date is unqualified here as well and is resolved against this branch's
                ' tables.
                sSql = sSql & " and bmd_date is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(bmd_date,sysdate)-patdrgreqmst.DRD_DATE)*60*24>" & nPeriod & " "
            End If
            ' The DISPENSE branch measures from the pharmacy bill date to the dispense time.
            sSql = sSql & " UNION ALL SELECT distinct 'DISPENSE' Type,visitmast.pt_no,round((nvl(BMD_DISPENSETIME,sysdate)-BMD_DATE)*60*24) Duration,"
            sSql += " visitmast.vsd_date EntryDate, patient.ptc_ptname,"
            sSql += " decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') sex,"
            sSql += " decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days', "
            sSql += " to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age "
            sSql += " FROM visitmast, patdrgreqmst, pbillmast,patient "
            sSql += " WHERE visitmast.vsc_slno = patdrgreqmst.vsc_slno "
            ' Unlike the PHARMACY branch, this join has no (+), so only drug requests that already
            ' have a pharmacy bill can appear.
            sSql += " and pbillmast.bmc_slno=patdrgreqmst.bmc_slno"
            sSql += " AND visitmast.pt_no     =patdrgreqmst.pt_no"
            sSql += " AND visitmast.pt_no=patient.pt_no"
            sSql = sSql + " AND patdrgreqmst.drc_mhcode='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' With sPending "Y", only billed requests not yet dispensed are listed, each timed
                ' from billing to now.
                sSql = sSql & " and BMD_DISPENSETIME is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(BMD_DISPENSETIME,sysdate)-BMD_DATE)*60*24>" & nPeriod & " "
            End If
            ' The whole five-branch statement is sent as one command, so a syntax error in any
            ' branch fails the entire call.
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                ' DataTable.Load builds the columns from the reader's schema, so the output column
                ' names are those given in the first SELECT branch.
                Dt.Load(dataReader)
            End Using
            ' Close runs only on success; the Finally block's Dispose also releases the connection
            ' when an exception occurs.
            Cn.Close()
            Return Dt
        Catch ex As Exception
            ' The message includes the class and method names from reflection, the exception text
            ' and HttpContext.Current.Request.RawUrl, so this logging relies on running within an
            ' ASP.NET request.
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            ' The caller receives a DataTable rather than an exception, so an empty result can
            ' mean either no matching rows or a logged failure.
            Return Dt
        Finally
            ' Disposal runs after every return path of the Try and Catch blocks.
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Single-branch version of the LAB timing: returns distinct pt_no and Duration from procedure
    ''' request to bill. nPeriod defaults to 10, so by default only waits over ten minutes are
    ''' returned.
    ''' </summary>
    Public Function GetLabRequestTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            ' The prefix is fetched but this query names no prefixed table.
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' Only two columns are returned, so patients with several requests of equal rounded
            ' duration collapse into one row through DISTINCT.
            sSql = " SELECT distinct visitmast.pt_no,round((nvl(bmd_date,sysdate)-patprocdreqmst.PRD_DATE)*60*24) Duration"
            sSql += " FROM visitmast, patprocdreqmst, billmast "
            sSql += " WHERE visitmast.vsc_slno = patprocdreqmst.visit_slno "
            sSql += " and billmast.bmc_slno(+)=patprocdreqmst.bmc_slno"
            sSql += " AND visitmast.pt_no     =patprocdreqmst.pt_no"
            sSql = sSql + " AND patprocdreqmst.PRc_mhcode='" & Replace(hoCode, "'", "''") & "'"
            ' Same whole-day window as the consultation query, applied to the visit date.
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and bmd_date is null "
            End If
            ' Passing 0 or a negative number turns the minimum-duration filter off.
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(bmd_date,sysdate)-patprocdreqmst.PRD_DATE)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Times the step from lab bill to sample collection for one hospital, returning distinct pt_no
    ''' and Duration, with the same pending, date and threshold filters as the other single-step
    ''' methods.
    ''' </summary>
    Public Function GetSampleCollectiontTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' When no collection date exists, nvl uses the current time, so pending samples show
            ' minutes since billing.
            sSql = " SELECT distinct visitmast.pt_no,round((nvl(samplecollection.SMC_DATE,sysdate)-billmast.bmd_date)*60*24) Duration "
            sSql += " FROM visitmast, testresult, billmast,samplecollection "
            sSql += " WHERE VISITMAST.VSC_SLNOUNIQ = billmast.vsc_slno "
            sSql += " and billmast.bmc_slno=testresult.bmc_slno(+)"
            ' The chained outer joins keep bills that have no test result or sample yet, which is
            ' what lets the pending filter find them.
            sSql += " AND testresult.SMC_SLNO=samplecollection.SMC_SLNO(+)"
            sSql += " AND visitmast.pt_no =billmast.pt_no"
            sSql = sSql + " AND billmast.mh_code ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' With sPending "Y" only bills whose linked sample has no collection date are
                ' returned.
                sSql = sSql & " and samplecollection.SMC_DATE is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(samplecollection.SMC_DATE,sysdate)-billmast.bmd_date)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Times pharmacy requests from drug request to pharmacy bill, returning distinct pt_no and
    ''' Duration; this matches the PHARMACY branch of GetConsultationTAT without the patient
    ''' details.
    ''' </summary>
    Public Function GetPharmacyRequestTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            sSql = " SELECT distinct visitmast.pt_no,round((nvl(bmd_date,sysdate)-patdrgreqmst.DRD_DATE)*60*24) Duration"
            sSql += " FROM visitmast, patdrgreqmst, pbillmast "
            sSql += " WHERE visitmast.vsc_slno = patdrgreqmst.vsc_slno "
            ' The outer join keeps requests that have no pharmacy bill; their bmd_date is null and
            ' counted up to the current time.
            sSql += " and pbillmast.bmc_slno(+)=patdrgreqmst.bmc_slno"
            sSql += " AND visitmast.pt_no     =patdrgreqmst.pt_no"
            ' The hospital filter uses the request table's drc_mhcode column.
            sSql = sSql + " AND patdrgreqmst.drc_mhcode='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and bmd_date is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(bmd_date,sysdate)-patdrgreqmst.DRD_DATE)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Times pharmacy dispensing from bill date to dispense time, returning distinct pt_no and
    ''' Duration, matching the DISPENSE branch of GetConsultationTAT.
    ''' </summary>
    Public Function GetPharmacyDispenseTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            sSql = " SELECT distinct visitmast.pt_no,round((nvl(BMD_DISPENSETIME,sysdate)-BMD_DATE)*60*24) Duration"
            sSql += " FROM visitmast, patdrgreqmst, pbillmast "
            sSql += " WHERE visitmast.vsc_slno = patdrgreqmst.vsc_slno "
            ' This is an inner join, so only requests that already have a pharmacy bill are
            ' considered.
            sSql += " and pbillmast.bmc_slno=patdrgreqmst.bmc_slno"
            sSql += " AND visitmast.pt_no     =patdrgreqmst.pt_no"
            sSql = sSql + " AND patdrgreqmst.drc_mhcode='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' With sPending "Y", billed but undispensed requests are listed, timed from the
                ' bill to now.
                sSql = sSql & " and BMD_DISPENSETIME is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(BMD_DISPENSETIME,sysdate)-BMD_DATE)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per uncancelled discharge request of inpatients whose request or planned
    ''' discharge falls on Reqdate, with the timestamps of each discharge stage and the minutes
    ''' between them. It takes no pending or threshold options, and it reads the prefix into a local
    ''' variable rather than the shared field.
    ''' </summary>
    Public Function GetDischargeStatusTAT(ByVal HoCode As String, ByVal Reqdate As DateTime) As DataTable
        Dim Cn As New OleDbConnection
        Dim ObjAppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            Dim sHisUser As String = ""
            ' The prefix is placed directly before dischargesummary further down.
            sHisUser = ObjAppSettings.GetClinicalUser
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' The outer query turns stage timestamps into minute intervals using days*24*60.
            ' medreq runs from the discharge request to the medicine return request, or to now if
            ' there is none yet.
            sSql = "select round((nvl(MEDICINERETURNREQUEST,sysdate)-REQ_DATE)*24*60) medreq,MEDICINERETURNREQUEST,"
            ' Both ends fall back to the current time, so if neither return event exists the
            ' interval is 0. For example, a request at 10:00 with no return request and a current
            ' time of 12:00 gives medreq 120 and medreqBilled 0.
            sSql = sSql & " round((nvl(MedicineReturnFinalised,sysdate)-nvl(MEDICINERETURNREQUEST,sysdate))*24*60) medreqBilled,MedicineReturnFinalised,"
            ' Interval from medicine return finalised to discharge bill generation, with each
            ' missing end replaced by the current time.
            sSql = sSql & " round((nvl(BILLGENERATED,sysdate)-nvl(MedicineReturnFinalised,sysdate))*24*60) disbilled ,BILLGENERATED,"
            sSql = sSql & " round((nvl(BILLRECEIPT,sysdate)-nvl(BILLGENERATED,sysdate))*24*60) disreceipt,BILLRECEIPT,"
            ' Summary preparation is measured from the discharge request itself, not from the
            ' previous stage.
            sSql = sSql & " round((nvl(DISCHARGESUMMARYFINALISED,sysdate)-REQ_DATE)*24*60) dissummPrepared,DISCHARGESUMMARYFINALISED,"
            ' Room cleaning time runs from the cleaning request to the room being ready; only
            ' these intervals and their raw timestamps leave the outer query.
            sSql = sSql & " round((nvl(ROOMREADY,sysdate)-nvl(ROOMCLEANREQUEST,sysdate))*24*60) roomcleaned,ROOMREADY  from ("
            ' The WITH block sits inside the outer query's FROM subquery. patient_information is
            ' the driving set: one row per admission for the hospital, with bed, doctor,
            ' speciality, nursing station and discharge bill details.
            sSql = sSql & " WITH patient_information AS (  SELECT A.pt_no , A.ptc_ptname , b.bdc_no ,c.doc_name,d.spc_desc  ,e.nsc_desc, "
            sSql = sSql & "               A.ip_no , A.dmd_date billdate, b.bd_code,f.dm_no DisBillNo,f.DMC_CACR DisBillMode,f.dmc_slno DisBillSerial,a.ipd_disc DischargeInitiated FROM ipadmiss A ,bed b , doctor c, speciality d,nurstation e,disbillmast f   WHERE "
            ' Bed, nursing station and discharge bill are optional joins, but doctor and
            ' speciality are inner joins, so an admission without a matching doctor and speciality
            ' is left out.
            sSql = sSql & "               A.bd_code = b.bd_code (+) and b.ns_code=e.ns_code(+) and a.dmc_slno=f.dmc_slno(+) AND  A.do_code = c.do_code AND c.sp_code = d.sp_code AND  A.IPC_MHCODE='" & HoCode.Replace("'", "''") & "' and "
            ' Admissions are chosen through their uncancelled discharge requests; nvl uses the
            ' planned discharge date when present and the request date otherwise, and that date
            ' must fall within Reqdate's full day.
            sSql = sSql & "                 A.ip_no IN  (SELECT ip_no  FROM  disrequestdetl WHERE cancel_user IS NULL AND  "
            sSql = sSql & "                nvl(DISCHARGE_DATE,REQ_DATE) BETWEEN to_date('" & Reqdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
            sSql = sSql & "                 AND to_date('" & Reqdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) ), "
            ' Latest uncancelled medicine return request date per admission; nvl treats a null
            ' cancel flag as 'N'.
            sSql = sSql & "        medreturnreq AS   (   SELECT  f.ip_no, MAX(f.mrd_date)  mediretreq  FROM patient_information P   LEFT OUTER JOIN mretreqmast f  on  "
            sSql = sSql & "                                              nvl(f.mrc_cancel,'N') = 'N' AND   f.ip_no = P.ip_no  GROUP BY f.ip_no ), "
            ' Latest discharge-advice drug request and latest issue date per admission, counting
            ' only uncancelled requests flagged 'Y'.
            sSql = sSql & "        dismedication  AS (SELECT g.ip_no,MAX(g.drd_date) dismedication,MAX(g.DRD_ISSUEDATE) dismedicationbill FROM patient_information   LEFT OUTER JOIN patdrgreqmst g ON nvl(g.drc_dischargeadvice,'N') = 'Y'   "
            sSql = sSql & "                                              AND  nvl(g.drc_cancel,'N') = 'N' AND   g.ip_no = patient_information.ip_no GROUP BY  g.ip_no ), "
            ' Latest uncancelled return detail date, reached through the admission's pharmacy
            ' bills.
            sSql = sSql & "        medireturn AS (SELECT h.ip_no,MAX(i.mrd_date) medireturn FROM patient_information p  LEFT OUTER JOIN pbillmast h ON h.ip_no = p.ip_no  "
            sSql = sSql & "                                            LEFT OUTER JOIN  mretdetl i ON nvl(i.mrc_cancel,'N') = 'N' AND i.bmc_slno = h.bmc_slno GROUP BY  h.ip_no ),                                         "
            sSql = sSql & "        medicinesales  AS (SELECT  j.ip_no, MAX(j.bmd_date) medicine FROM patient_information p  LEFT OUTER JOIN pbillmast j "
            sSql = sSql & "                                           ON  nvl(j.bmc_cancel,'N') = 'N' AND  j.ip_no = p.ip_no GROUP BY  j.ip_no ), "
            ' Latest uncancelled receipt against the admission's discharge bill serial, found by
            ' joining ipadmiss back to ipreceipt through dmc_slno.
            sSql = sSql & "        ipreceipt_setle AS (SELECT m.ip_no  , MAX(k.ird_date) settlement  FROM patient_information p  LEFT OUTER JOIN ipadmiss m ON m.ip_no = p.ip_no "
            sSql = sSql & "                                          LEFT OUTER JOIN ipreceipt  k  ON nvl(k.irc_cancel,'N') = 'N' AND k.dmc_slno = m.dmc_slno GROUP BY m.ip_no  ), "
            ' Latest approval date and latest discharge date from the prefixed discharge summary
            ' table, per admission.
            sSql = sSql & "        dissummary AS (SELECT l.ip_no, MAX(l.aprvd_date) DischApprov, MAX(l.DISCHARGEDATE)  dischsumm FROM patient_information p  LEFT OUTER JOIN " & sHisUser & "dischargesummary  l ON  "
            sSql = sSql & "                                           l.ip_no =p. ip_no GROUP BY l.ip_no),  "
            ' Earliest cleaning request and latest cleaned date for the admission, counting only
            ' requests made after the discharge bill date, so cleaning from before billing is
            ' ignored.
            sSql = sSql & "        cleaningrequest AS ( SELECT  MIN(m.REQ_DATE) hkrequest,max(m.CLEANED_DATE)hkcomplete,m.ip_no FROM patient_information p  LEFT OUTER JOIN HK_CLEANING m  "
            sSql = sSql & "                                          ON m.ip_no = p.ip_no  and  m.REQ_DATE > p.billdate GROUP BY m.ip_no ) "
            sSql = sSql & " SELECT  patient_information.pt_no , patient_information.ptc_ptname,patient_information.ip_no,patient_information.bdc_no bed_no,patient_information.doc_name,patient_information.nsc_desc, "
            ' PlanningDate is the planned discharge date, or the request date truncated to
            ' midnight when none is set.
            sSql = sSql & "             patient_information.spc_desc,patient_information.bd_code , drd.req_date  DischargeIntimation,drd.req_date,nvl(drd.discharge_date,trunc(drd.req_date)) PlanningDate,  "
            ' Maps the reason code to text; a code not listed yields null, and the raw code is
            ' also returned as ReasonCode.
            sSql = sSql & "             DECODE (drd.disch_reason, "
            sSql = sSql & "                       'R', 'Recovered', "
            sSql = sSql & "                       'E', 'Expired', "
            sSql = sSql & "                       'Q', 'Discharge on Request', "
            sSql = sSql & "                       'U', 'Unchabged', "
            sSql = sSql & "                       'D', 'Diagnosis Only', "
            sSql = sSql & "                       'A', 'Absconded', "
            sSql = sSql & "                       'T', 'Autopsy', "
            sSql = sSql & "                       'H', 'Transfer to Other hospital', "
            sSql = sSql & "                       'O', 'Others') disch_reason,drd.disch_reason ReasonCode,"
            ' Each CASE keeps an event only if it happened after the discharge request. A null
            ' event becomes req_date minus one day, which fails the test and yields null. With a
            ' request at 10:00, a return request at 09:00 gives null and one at 11:30 is kept.
            sSql = sSql & "             CASE WHEN  nvl(medreturnreq.mediretreq ,drd.req_date-1) >  drd.req_date THEN medreturnreq.mediretreq ELSE null END               MedicineReturnRequest, "
            sSql = sSql & "             CASE WHEN  nvl(dismedication.dismedication ,drd.req_date - 1) >  drd.req_date THEN dismedication.dismedication ELSE null END        DischargeMedicine , "
            ' The approval date is preferred; the summary's discharge date is used only when no
            ' approval exists.
            sSql = sSql & "             nvl(DischApprov ,dissummary.dischsumm )        DischargeSummaryFinalised, "
            sSql = sSql & "             CASE WHEN  nvl(medireturn.medireturn,drd.req_date -1 ) >  drd.req_date THEN medireturn.medireturn ELSE null END        MedicineReturnFinalised, "
            ' The medicine bill counts only when issued after the discharge medicine request; a
            ' null on either side gives null.
            sSql = sSql & "             CASE WHEN  dismedication.dismedicationbill > dismedication.dismedication THEN dismedication.dismedicationbill ELSE NULL END DischargeMedicineBilled,"
            sSql = sSql & "             patient_information.DischargeInitiated,"
            sSql = sSql & "             patient_information.billdate  BillGenerated, patient_information.DisBillNo,patient_information.DisBillMode, patient_information.DisBillSerial,"
            sSql = sSql & "             CASE WHEN  nvl(ipreceipt_setle.settlement,drd.req_date-1 ) >  drd.req_date THEN ipreceipt_setle.settlement ELSE null END        BillReceipt, "
            sSql = sSql & "            cleaningrequest.hkrequest RoomCleanRequest,"
            sSql = sSql & "            cleaningrequest.hkcomplete RoomReady,"
            ' Minutes from discharge request to discharge bill date; the '0' argument is converted
            ' to 0 decimal places. This column is not carried into the outer query's select list.
            sSql = sSql & "            round((patient_information.billdate - drd.req_date) *24*60,'0') Total_time "
            sSql = sSql & "            FROM patient_information   "
            ' Joined by admission only, with no date condition, so an admission with several
            ' uncancelled requests gives one row per request.
            sSql = sSql & "            LEFT OUTER JOIN disrequestdetl drd ON drd.cancel_user IS NULL  AND  drd.ip_no = patient_information.ip_no  "
            sSql = sSql & "            LEFT OUTER JOIN   MedReturnReq  ON MedReturnReq.ip_no =patient_information.ip_no "
            sSql = sSql & "            LEFT OUTER JOIN   dismedication  ON dismedication.ip_no =patient_information.ip_no "
            sSql = sSql & "            LEFT OUTER JOIN   medireturn  ON medireturn.ip_no = patient_information.ip_no "
            sSql = sSql & "           LEFT OUTER JOIN   medicinesales ON medicinesales.ip_no = patient_information.ip_no "
            sSql = sSql & "           LEFT OUTER JOIN   ipreceipt_Setle ON ipreceipt_Setle.ip_no = patient_information.ip_no "
            sSql = sSql & "           LEFT OUTER JOIN   dissummary ON dissummary.ip_no = patient_information.ip_no "
            sSql = sSql & "           LEFT OUTER JOIN   cleaningrequest  ON cleaningrequest.ip_no = patient_information.ip_no "
            ' The sort sits inside the subquery around the WITH block.
            sSql = sSql & "           ORDER BY drd.req_date) "
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            ' On success the connection is closed before the table is returned; the Finally block
            ' disposes it in every case.
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Despite covering more than result entry, returns Type, pt_no and Duration from four UNION
    ''' ALL branches: LABRESULT (sample to result entry), LABVERIFY (entry to check), RADBOOK
    ''' (booking entry to arrival) and RADACCEPT (arrival to acceptance).
    ''' </summary>
    Public Function GetLabResultEntryTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' Duration runs from sample collection to result entry, with the current time standing
            ' in for a missing entry date.
            sSql = " SELECT distinct 'LABRESULT' Type,visitmast.pt_no,round((nvl(testresult.TSD_ENTDATE,sysdate)-samplecollection.SMC_DATE)*60*24) Duration "
            sSql += " FROM visitmast, testresult, billmast,samplecollection "
            sSql += " WHERE VISITMAST.VSC_SLNOUNIQ = billmast.vsc_slno "
            sSql += " and billmast.bmc_slno=testresult.bmc_slno(+)"
            sSql += " AND testresult.SMC_SLNO=samplecollection.SMC_SLNO(+)"
            sSql += " AND visitmast.pt_no =billmast.pt_no"
            sSql = sSql + " AND billmast.mh_code ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and testresult.TSD_ENTDATE is null "
            End If
            If nPeriod > 0 Then
                ' If the sample date is null the difference is null, the comparison is unknown and
                ' the row drops out whenever nPeriod is above 0.
                sSql = sSql + " AND (nvl(testresult.TSD_ENTDATE,sysdate)-samplecollection.SMC_DATE)*60*24>" & nPeriod & " "
            End If
            ' LABVERIFY measures from result entry to result check; its columns line up with the
            ' first branch's three.
            sSql = sSql + " UNION ALL SELECT distinct 'LABVERIFY' Type,visitmast.pt_no,round((nvl(testresult.TSD_CHECKDATE,sysdate)-testresult.TSD_ENTDATE)*60*24) Duration "
            sSql += " FROM visitmast, testresult, billmast,samplecollection "
            sSql += " WHERE VISITMAST.VSC_SLNOUNIQ = billmast.vsc_slno "
            sSql += " and billmast.bmc_slno=testresult.bmc_slno(+)"
            sSql += " AND testresult.SMC_SLNO=samplecollection.SMC_SLNO(+)"
            sSql += " AND visitmast.pt_no =billmast.pt_no"
            sSql = sSql + " AND billmast.mh_code ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' With sPending "Y" only results with no check date are listed, timed from entry
                ' to now.
                sSql = sSql & " and testresult.TSD_CHECKDATE is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(testresult.TSD_CHECKDATE,sysdate)-testresult.TSD_ENTDATE)*60*24>" & nPeriod & " "
            End If
            ' RADBOOK uses the booking table alone and filters by BOOK_DATE, with the hospital
            ' code on BMC_MHCODE.
            sSql = sSql + " UNION ALL SELECT distinct 'RADBOOK' Type,RADIOLOGYBOOKING.pt_no,round((nvl(RADIOLOGYBOOKING.ARRIVED_TIME,sysdate)-RADIOLOGYBOOKING.ENT_DATE)*60*24) Duration "
            sSql += " FROM RADIOLOGYBOOKING "
            sSql = sSql + " WHERE  RADIOLOGYBOOKING.BMC_MHCODE ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and RADIOLOGYBOOKING.BOOK_DATE between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and RADIOLOGYBOOKING.BOOK_DATE >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and RADIOLOGYBOOKING.ARRIVED_TIME is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(RADIOLOGYBOOKING.ARRIVED_TIME,sysdate)-RADIOLOGYBOOKING.ENT_DATE)*60*24>" & nPeriod & " "
            End If
            ' RADACCEPT measures from arrival to the acceptance time recorded on the bill line.
            sSql = sSql + " UNION ALL SELECT distinct 'RADACCEPT' Type,RADIOLOGYBOOKING.pt_no,round((nvl(BILLDETL.bdd_radaccepteddt,sysdate)-RADIOLOGYBOOKING.ARRIVED_TIME)*60*24) Duration "
            sSql += " FROM RADIOLOGYBOOKING,BILLDETL "
            sSql = sSql + " WHERE  RADIOLOGYBOOKING.BMC_MHCODE ='" & Replace(hoCode, "'", "''") & "'"
            ' The (+) marks the booking as the optional side across three key columns, but the
            ' hospital filter above and the ARRIVED_TIME filter below name booking columns without
            ' (+), so only bill lines with a matching booking remain.
            sSql += " and BILLDETL.bmc_slno=RADIOLOGYBOOKING.bmc_slno(+)"
            sSql += " AND BILLDETL.BMC_CNT=RADIOLOGYBOOKING.BMC_CNT(+)"
            sSql += " AND BILLDETL.PD_CODE=RADIOLOGYBOOKING.PD_CODE(+)"
            If dDate <> Nothing Then
                ' This branch's date window applies to the arrival time, not the booking date, so
                ' a booking made on one day and arrived on the next is counted on the arrival day.
                sSql = sSql + " and RADIOLOGYBOOKING.ARRIVED_TIME between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and RADIOLOGYBOOKING.ARRIVED_TIME >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and BILLDETL.bdd_radaccepteddt is null "
            End If
            If nPeriod > 0 Then
                ' A null arrival makes the difference null, so such rows never pass this
                ' threshold.
                sSql = sSql + " AND (nvl(BILLDETL.bdd_radaccepteddt,sysdate)-RADIOLOGYBOOKING.ARRIVED_TIME)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Times result checking from entry date to check date for one hospital, returning distinct
    ''' pt_no and Duration; the query matches the LABVERIFY branch of GetLabResultEntryTAT.
    ''' </summary>
    Public Function GetLabResultVerificationTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' When the entry date is null, Duration is null regardless of the check date.
            sSql = " SELECT distinct visitmast.pt_no,round((nvl(testresult.TSD_CHECKDATE,sysdate)-testresult.TSD_ENTDATE)*60*24) Duration "
            sSql += " FROM visitmast, testresult, billmast,samplecollection "
            sSql += " WHERE VISITMAST.VSC_SLNOUNIQ = billmast.vsc_slno "
            sSql += " and billmast.bmc_slno=testresult.bmc_slno(+)"
            sSql += " AND testresult.SMC_SLNO=samplecollection.SMC_SLNO(+)"
            sSql += " AND visitmast.pt_no =billmast.pt_no"
            sSql = sSql + " AND billmast.mh_code ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and visitmast.vsd_date between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and visitmast.vsd_date >sysdate-10 "
            End If
            If sPending = "Y" Then
                ' With sPending "Y" only results awaiting a check date are returned.
                sSql = sSql & " and testresult.TSD_CHECKDATE is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(testresult.TSD_CHECKDATE,sysdate)-testresult.TSD_ENTDATE)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Times radiology patients from booking entry to arrival, returning distinct pt_no and
    ''' Duration; it matches the RADBOOK branch of GetLabResultEntryTAT.
    ''' </summary>
    Public Function GetRadiologyArrivalTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' Missing arrival times fall back to the current time, so patients not yet arrived
            ' show minutes waited so far.
            sSql = " SELECT distinct RADIOLOGYBOOKING.pt_no,round((nvl(RADIOLOGYBOOKING.ARRIVED_TIME,sysdate)-RADIOLOGYBOOKING.ENT_DATE)*60*24) Duration "
            sSql += " FROM RADIOLOGYBOOKING "
            sSql = sSql + " WHERE  RADIOLOGYBOOKING.BMC_MHCODE ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                ' Filters on BOOK_DATE over the whole day supplied, or the last ten days when no
                ' date is passed.
                sSql = sSql + " and RADIOLOGYBOOKING.BOOK_DATE between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and RADIOLOGYBOOKING.BOOK_DATE >sysdate-10 "
            End If
            ' With sPending "Y" only bookings with no arrival time are returned.
            If sPending = "Y" Then
                sSql = sSql & " and RADIOLOGYBOOKING.ARRIVED_TIME is null "
            End If
            If nPeriod > 0 Then
                sSql = sSql + " AND (nvl(RADIOLOGYBOOKING.ARRIVED_TIME,sysdate)-RADIOLOGYBOOKING.ENT_DATE)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the same query as GetRadiologyArrivalTAT, booking entry to arrival, with the same
    ''' filters and defaults, and returns distinct pt_no and Duration.
    ''' </summary>
    Public Function GetRadiologyBillingTAT(ByVal hoCode As String, Optional ByVal nPeriod As Integer = 10, Optional ByVal dDate As DateTime = Nothing, Optional ByVal sPending As String = "Y") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Cn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""
        Dim Dt As New DataTable
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            Cn.ConnectionString = ObjAppSettings.GetConnectionString
            Cn.Open()
            Cmd.Connection = Cn
            ' Duration is measured from ENT_DATE to ARRIVED_TIME, not from any billing column.
            sSql = " SELECT distinct RADIOLOGYBOOKING.pt_no,round((nvl(RADIOLOGYBOOKING.ARRIVED_TIME,sysdate)-RADIOLOGYBOOKING.ENT_DATE)*60*24) Duration "
            sSql += " FROM RADIOLOGYBOOKING "
            sSql = sSql + " WHERE  RADIOLOGYBOOKING.BMC_MHCODE ='" & Replace(hoCode, "'", "''") & "'"
            If dDate <> Nothing Then
                sSql = sSql + " and RADIOLOGYBOOKING.BOOK_DATE between to_date ('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sSql = sSql + " and to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and RADIOLOGYBOOKING.BOOK_DATE >sysdate-10 "
            End If
            If sPending = "Y" Then
                sSql = sSql & " and RADIOLOGYBOOKING.ARRIVED_TIME is null "
            End If
            If nPeriod > 0 Then
                ' With the default nPeriod of 10, a wait of 10.2 minutes is included and shown as
                ' 10 after rounding.
                sSql = sSql + " AND (nvl(RADIOLOGYBOOKING.ARRIVED_TIME,sysdate)-RADIOLOGYBOOKING.ENT_DATE)*60*24>" & nPeriod & " "
            End If
            Cmd.CommandText = sSql
            Using dataReader As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Cn.Close()
            Return Dt
        Catch ex As Exception
            Dim message As String = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            ObjAppSettings.SaveTextToFile(message, ex, "", "")
            Return Dt
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

End Class
