' Reads and updates medical-records data in an Oracle database through OLE DB and returns the
' results as DataTables, strings or Boolean flags to web pages: patient search, visits,
' admissions, diagnoses, chart-out dashboards, missing-chart lists, ICD codes and access rights.
' Each public method opens its own connection from AppSettings, builds SQL text step by step, runs
' it, and disposes the command and connection in Finally, so calls do not depend on each other.
' Values are bound as positional '?' parameters, which OLE DB matches by the order they are added,
' not by name. Hospital and user codes come from the ASP.NET session, and dates are inlined as
' TO_DATE literals. On any exception the method logs through AppSettings.SaveTextToFile and
' returns Nothing, "N" or False instead of throwing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class MRDDAL
    ''' <summary>
    ''' Shared by every call on the same instance; the dashboard and ICD methods overwrite it with
    ''' AppSettings.GetClinicalUser(), while several other methods declare a local of the same name
    ''' that hides it.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Patient search that returns at most 100 rows ordered by name, with age, gender and
    ''' salutation already formatted. The result is typed Object but holds a DataTable, or Nothing
    ''' after a logged failure.
    ''' </summary>
    Public Function GetSearchPatients(sFilterConditions As String, usercode As String, Optional ByVal PatType As String = "") As Object

        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        ' This local hides the class field, so setting it here leaves the field unchanged.
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn

            _SQLString = " SELECT "
            _SQLString += "  patient.pt_no PtNo,"
            _SQLString += "  INITCAP (patient.ptc_ptname) PtFullName,"
            _SQLString += "  ptc_mobile PtMobile,"
            _SQLString += "  patient.PTD_DOB AS PtDOB,"
            ' Joins the non-zero age parts into one string; for example, year age 5, month age 0
            ' and day age 3 give "5Y 3D ". A NULL part is treated as 0 and left out.
            _SQLString += "     DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')"
            _SQLString += "  || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')"
            _SQLString += "  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')"
            _SQLString += "     AS PtAge,"
            _SQLString += "  salutation.sac_alias Salutation,"
            ' Maps the four sex codes to words; any other code, or NULL, gives NULL.
            _SQLString += "   DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female',  'T','Transgender','O','Other') PtGender,"
            _SQLString += "           patient.PTC_EMAIL AS PtEmail,"
            _SQLString += "    INITCAP (patient.PTC_NATIONALITY) AS PtNationality,"
            _SQLString += "  patient.PTC_PATIENTIMAGENAME AS PtPhoto, PATIENT.PTC_MRDSERNO,patient.ptc_ipnumber"

            _SQLString += " FROM patient,"
            _SQLString += "      salutation"
            _SQLString += " where "
            ' The Oracle (+) outer join keeps patients who have no salutation row, with Salutation
            ' NULL.
            _SQLString += "  patient.sa_code = salutation.sa_code(+)"
            ' The filter is appended as raw SQL after " and ", so it must be a complete condition
            ' without a leading AND. A Nothing filter throws at .Length and ends in the Catch.
            If (sFilterConditions.Length > 0) Then
                _SQLString += " and " + sFilterConditions
            End If
            ' Ordering by the alias PtFullName works because ORDER BY in the same query can use
            ' select-list aliases.
            _SQLString += "  ORDER BY PtFullName"
            ' ROWNUM is applied in the outer query, after the inner ORDER BY, so the first 100
            ' names in sort order are kept; for example, 250 matches return rows 1 to 100 of the
            ' sorted list.
            _SQLString = "SELECT * FROM (" & _SQLString & ") WHERE ROWNUM < 101"

            _cmd.CommandText = _SQLString
            ' Load pulls every row into the table before the Using disposes the reader, and the
            ' connection is closed only after that.
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()

            Return _dt
        Catch ex As Exception
            ' Builds the log text from the running method's name and the current request URL.
            ' Outside an HTTP request HttpContext.Current is Nothing, so this line itself throws.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure and must test for it.
            Return Nothing
        Finally
            ' Finally runs after both the Return in Try and the Return in Catch, so the command
            ' and connection are always disposed.
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes the trailing link keyword from a criteria string before delegating to
    ''' GetSearchPatients; the Object result is converted to DataTable on return.
    ''' </summary>
    Public Function GetPatientAsDt(_Criteria As String, UserCode As String, Optional ByVal Pattype As String = "") As DataTable
        ' Cuts at the last "AND" and upper-cases everything, values included; "pt_no = '1' AND "
        ' becomes "PT_NO = '1' ". The search is case-sensitive, so a lowercase "and" is not found,
        ' and LastIndexOf returns -1, which makes Substring throw an ArgumentOutOfRangeException.
        _Criteria = _Criteria.Substring(0, _Criteria.LastIndexOf("AND")).ToUpper()
        Return GetSearchPatients(_Criteria, UserCode, Pattype)
    End Function
    ''' <summary>
    ''' Returns non-cancelled OP visits of one patient with doctor and speciality columns, newest
    ''' first, limited to the last BlckDays days and optionally to one hospital code.
    ''' </summary>
    Public Function GetPatientOPVisitDetails(PtNo As String, Optional mhCode As String = "", Optional BlckDays As Integer = 100) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "  SELECT * "
            _SQLString += "    FROM VISITDETL, DOCTOR, SPECIALITY "
            _SQLString += "    WHERE VISITDETL.DO_CODE = DOCTOR.DO_CODE "
            ' The mhCode placeholder comes before the PT_NO placeholder in the SQL text, and the
            ' parameters are added in that same order; moving either clause means moving its
            ' AddWithValue to match.
            If Not String.IsNullOrEmpty(mhCode) Then
                _SQLString += "    AND VISITDETL.MH_CODE = ? "
                _cmd.Parameters.AddWithValue("?", mhCode)
            End If
            _SQLString += "    AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            ' A NULL cancel flag counts as not cancelled.
            _SQLString += "    AND NVL (VISITDETL.vsc_cancel, 'N') = 'N' "
            _SQLString += "    AND PT_NO = ? "
            ' Nothing becomes an empty string so a value is always bound. Oracle treats '' as
            ' NULL, so in that case PT_NO = ? matches no row and the table comes back empty.
            _cmd.Parameters.AddWithValue("?", If(PtNo, ""))
            _SQLString += "    AND VSD_DATE >= "
            ' The cutoff is midnight today minus BlckDays days, because subtracting a number from
            ' an Oracle DATE subtracts days. With the default 100, a visit 99 days ago is kept and
            ' one 101 days ago is not.
            _SQLString += "                TO_DATE ('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM', 'dd/mm/yyyy hh:mi:ss AM')-" & BlckDays & " "
            _SQLString += " ORDER BY VSD_DATE DESC "
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns OP diagnosis rows for one patient, narrowed by doctor, visit serial and hospital
    ''' code only when those arguments are non-empty.
    ''' </summary>
    Public Function GetOPDiagnosis(ptNo As String, Optional DocCode As String = "", Optional VisitSlno As String = "", Optional mhCode As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = " SELECT * "
            ' The clinical-user value is placed directly in front of the table name, so the table
            ' is looked up under whatever prefix AppSettings returns.
            _SQLString += "  FROM " & sClinicalUser & "OPDIAGNOSIS "
            _SQLString += "       WHERE Pt_no = ? "
            _cmd.Parameters.AddWithValue("?", If(ptNo, ""))
            ' Each optional filter appends its clause and its parameter together, so the order of
            ' placeholders and parameters stays aligned whichever filters are present.
            If Not String.IsNullOrEmpty(DocCode) Then
                _SQLString += " AND     DO_CODE = ? "
                _cmd.Parameters.AddWithValue("?", DocCode)
            End If
            If Not String.IsNullOrEmpty(VisitSlno) Then
                _SQLString += "       AND VSC_SLNO = ? "
                _cmd.Parameters.AddWithValue("?", VisitSlno)
            End If
            If Not String.IsNullOrEmpty(mhCode) Then
                _SQLString += "       AND OPC_MHCODE = ? "
                _cmd.Parameters.AddWithValue("?", mhCode)
            End If

            _cmd.CommandText = _SQLString

            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's admissions with doctor and speciality details whose admission date is
    ''' within BlckDays days before today's midnight, newest first.
    ''' </summary>
    Public Function GetPatientIpAdmissDetails(ptno As String, Optional mhCode As String = "", Optional BlckDays As Integer = 100) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "   SELECT * "
            _SQLString += "    FROM IPADMISS,DOCTOR, SPECIALITY "
            _SQLString += "   WHERE     IPADMISS.DO_CODE = DOCTOR.DO_CODE "
            If Not String.IsNullOrEmpty(mhCode) Then
                _SQLString += "         AND IPADMISS.IPC_MHCODE = ? "
                _cmd.Parameters.AddWithValue("?", mhCode)
            End If
            _SQLString += "         AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            _SQLString += "         AND PT_NO = ? "
            _cmd.Parameters.AddWithValue("?", If(ptno, ""))
            _SQLString += "         AND IPD_DATE >= "
            ' Uses the same cutoff as the OP visit query, midnight today minus BlckDays days,
            ' applied to IPD_DATE; for example, BlckDays = 30 keeps admissions on or after
            ' midnight 30 days ago.
            _SQLString += "                TO_DATE ('" & System.DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM', 'dd/mm/yyyy hh:mi:ss AM') -" & BlckDays & " "
            _SQLString += " ORDER BY IPD_DATE DESC "
            _cmd.CommandText = _SQLString

            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the discharge diagnoses for one admission number and patient, narrowed by doctor and
    ''' hospital code when they are given.
    ''' </summary>
    Public Function GetPatientIpDischargeDiagnosis(IpNo As String, ptNo As String, Optional doCode As String = "", Optional mhCode As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = " SELECT * "
            ' The table name also takes the clinical-user prefix, like OPDIAGNOSIS.
            _SQLString += "  FROM " & sClinicalUser & "discharge_DIAGNOSIS "
            _SQLString += " WHERE IPNO = ? "
            _cmd.Parameters.AddWithValue("?", If(IpNo, ""))
            If Not String.IsNullOrEmpty(doCode) Then
                _SQLString += " AND     DO_CODE = ? "
                _cmd.Parameters.AddWithValue("?", doCode)
            End If
            ' The mandatory patient clause comes after the optional doctor clause, so the binding
            ' order is IpNo, doCode when present, ptNo, then mhCode when present.
            _SQLString += "       AND Pt_no = ? "
            _cmd.Parameters.AddWithValue("?", If(ptNo, ""))
            If Not String.IsNullOrEmpty(mhCode) Then
                _SQLString += "       AND DDC_MHCODE = ? "
                _cmd.Parameters.AddWithValue("?", mhCode)
            End If
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns "Y" when any group of the user, either the user's own group or a group assigned at
    ''' hospital HoCode, has a rights row for the menu item identified by module and unique ID;
    ''' otherwise it returns "N".
    ''' </summary>
    Public Function CheckVerifyRights(HoCode As String, UserId As String, sModule As String, UniqID As String) As String
        Dim objAppSettings As New AppSettings
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = objAppSettings.GetConnectionString
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = " SELECT webmenu.NSUBMENU_ID "
            _SQLString += "  FROM webmenu, webrights "
            _SQLString += " WHERE     webmenu.CMODULE = ? "
            _cmd.Parameters.AddWithValue("?", If(sModule, ""))
            _SQLString += "       AND webmenu.NSUBMENU_ID = webrights.NSUBMENU_ID "
            ' The subquery unites the user's main group, where a NULL group key becomes a fixed
            ' fallback key, with the groups the user holds at this hospital. UNION ALL keeps
            ' duplicates, which does not matter inside IN.
            _SQLString += "       AND webrights.GRP_KEY IN (SELECT NVL (GRP_KEY, 99999) "
            _SQLString += "                                   FROM users "
            _SQLString += "                                  WHERE us_code = ? "
            _cmd.Parameters.AddWithValue("?", If(UserId, ""))
            _SQLString += "                                 UNION ALL "
            _SQLString += "                                 SELECT GRP_KEY "
            _SQLString += "                                   FROM userclinics "
            ' The five placeholders are bound in text order: module, user id, user id again,
            ' hospital code, then unique ID.
            _SQLString += "                                  WHERE us_code = ? AND MH_CODE = ?) "
            _cmd.Parameters.AddWithValue("?", If(UserId, ""))
            _cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            _SQLString += "       AND CMENU_UNIQUEID = ? "
            _cmd.Parameters.AddWithValue("?", If(UniqID, ""))

            _cmd.CommandText = _SQLString
            Using rdr As OleDbDataReader = _cmd.ExecuteReader()
                ' Only the presence of a row matters; no columns are read.
                If rdr.HasRows Then
                    Return "Y"
                Else
                    Return "N"
                End If
            End Using

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed query denies access, because "N" is returned just as when no row is found.
            Return "N"
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the add, edit and delete flags for one menu item across the user's groups. A user in
    ''' several matching groups gets one row per group, and the caller must combine them.
    ''' </summary>
    Public Function CheckMRDRights(HoCode As String, UserId As String, sModule As String, MenuID As String) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            ' NVL turns missing flags into 0, so callers can read the three columns as numbers
            ' without testing for DBNull.
            _SQLString = " SELECT NVL(NADD,0) NADD, NVL(NEDIT,0) NEDIT,NVL(NDELETE,0) NDELETE "
            _SQLString += "  FROM WEBRIGHTS "
            _SQLString += " WHERE     CMODULE = ? "
            _cmd.Parameters.AddWithValue("?", If(sModule, ""))
            _SQLString += "       AND NSUBMENU_ID = ? "
            _cmd.Parameters.AddWithValue("?", If(MenuID, ""))
            ' Uses the same group-key subquery as CheckVerifyRights; here the bind order is
            ' module, menu id, user id, user id, hospital code.
            _SQLString += "       AND GRP_KEY IN (SELECT NVL (GRP_KEY, 99999) "
            _SQLString += "                         FROM users "
            _SQLString += "                        WHERE us_code = ? "
            _cmd.Parameters.AddWithValue("?", If(UserId, ""))
            _SQLString += "                       UNION ALL "
            _SQLString += "                       SELECT GRP_KEY "
            _SQLString += "                         FROM userclinics "
            _SQLString += "                        WHERE us_code = ? AND MH_CODE = ?) "
            _cmd.Parameters.AddWithValue("?", If(UserId, ""))
            _cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with two counts for today's chart-outs at the session hospital: all
    ''' chart-outs and the ones already checked back in.
    ''' </summary>
    Public Function LoadTodayChartinChartout() As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            ' Writes the shared instance field although this query does not use it.
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn

            ' COUNT of a column skips NULLs, so chIn counts only rows with a check-in time. For
            ' example, 12 charts out today with 9 returned gives chOut 12 and chIn 9.
            _SQLString = "select count(CHD_out) chOut,count(chd_in) chIn  from chartout where chd_out between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' The hospital code is read from Session("HoCode") and inlined as a quoted literal.
            _SQLString += "  and chc_mhcode='" & HttpContext.Current.Session("HoCode") & "'"

            _cmd.CommandText = _SQLString

            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts, for the session hospital, the patients whose most recent missing-chart row lies in
    ''' the chosen window and has a type of 'A' or 'D'. Type selects YESTER, WEEKLY or MONTHLY.
    ''' </summary>
    Public Function LoadYesterDaychartinPending(Type As String) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn
            ' Any other Type leaves the SQL empty; executing an empty command throws, so the
            ' method logs and returns Nothing.
            If (Type = "YESTER") Then
                ' The correlated subquery finds each patient's latest chart-out at this hospital,
                ' and the outer row must be that latest one; the date window sits inside the
                ' subquery but tests the outer row a.
                _SQLString += " SELECT count(*) chIn FROM missingchart_doctor a WHERE a.chd_out = (SELECT MAX (b.chd_out) FROM missingchart_doctor b WHERE b.pt_no = a.pt_no and b.CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                ' The YESTER window runs from yesterday 00:00:00 through yesterday 23:59:59, so
                ' today's rows are excluded.
                _SQLString += " and a.CHD_OUT >=to_date('" & DateTime.Today.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  a.CHD_OUT <= to_date('" & DateTime.Today.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                _SQLString += " and TYP1 in('A', 'D') and a.CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            ElseIf (Type = "WEEKLY") Then
                _SQLString += " SELECT count(*) chIn FROM missingchart_doctor a WHERE a.chd_out = (SELECT MAX (b.chd_out) FROM missingchart_doctor b WHERE b.pt_no = a.pt_no  and b.CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                ' WEEKLY runs from seven days before today through the end of today, which is
                ' eight calendar days including today.
                _SQLString += " and a.CHD_OUT >=to_date('" & DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  a.CHD_OUT <= to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                _SQLString += " and TYP1 in('A', 'D')  and a.CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"

            ElseIf (Type = "MONTHLY") Then

                _SQLString += " SELECT count(*) chIn FROM missingchart_doctor a WHERE a.chd_out = (SELECT MAX (b.chd_out) FROM missingchart_doctor b WHERE b.pt_no = a.pt_no  and b.CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                ' MONTHLY runs from 30 days before today through the end of today, which is 31
                ' calendar days.
                _SQLString += " and a.CHD_OUT >=to_date('" & DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  a.CHD_OUT <= to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                _SQLString += " and TYP1 in('A', 'D')  and a.CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"

            End If

            _cmd.CommandText = _SQLString

            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns, for each day in the last seven days and today, how many charts taken out at the
    ''' session hospital have not been checked back in, ordered by day.
    ''' </summary>
    Public Function LoadWeeklychartinPending() As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn

            ' Because chd_in is also required to be NULL, NVL always substitutes sysdate and the
            ' count equals the number of open rows; trunc(chd_out) drops the time so rows group by
            ' calendar day.
            _SQLString = "select count(nvl(chd_in,sysdate)) chIn, trunc(chd_out) chdout from chartout " & _
                            " where chd_out  between to_date('" & System.DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            ' Grouping also by chc_mhcode and chd_in adds no split, since both are fixed by the
            ' WHERE clause, so there is one row per day. Days with nothing open produce no row at
            ' all.
            _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')and chd_in is null and chc_mhcode='" & HttpContext.Current.Session("HoCode") & "' group by trunc(chd_out),chc_mhcode,chd_in  order by chdout"


            _cmd.CommandText = _SQLString

            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same per-day count of charts not yet returned as the weekly query, over a window starting 30
    ''' days before today.
    ''' </summary>
    Public Function LoadMothlyChartinPending() As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn

            ' The window runs from 30 days before today at 00:00:00 through today at 23:59:59.
            _SQLString = "select count(nvl(chd_in,sysdate)) chIn, trunc(chd_out) chdout from chartout " & _
                            " where chd_out  between to_date('" & System.DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')and chd_in is null and chc_mhcode='" & HttpContext.Current.Session("HoCode") & "' group by trunc(chd_out),chc_mhcode,chd_in  order by chdout"

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with two counts over every requisition of the session hospital, with no date
    ''' limit.
    ''' </summary>
    Public Function LoaddChartreqVSissue() As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn

            ' Requested counts rows with a non-NULL RRD_DATE. DECODE yields 1 only for status 'Y'
            ' and NULL otherwise, so issued counts the 'Y' rows; for example, statuses Y, N and Y
            ' give issued 2.
            _SQLString = "select count(RRD_DATE) Requested,count(decode(RRC_CHATOUTSTATUS,'Y',1)) issued from recordrequisition where RRC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row with the number of discharges in the window (ptcount) and the number of
    ''' distinct discharge-diagnosis serials linked to those discharges (icdcount). Type selects
    ''' TODAY, WEEKLY or MONTHLY.
    ''' </summary>
    Public Function LoadDischargeVsICD(Type As String) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn
            ' Two scalar subqueries are selected from DUAL, so the result always has exactly one
            ' row when the SQL is valid. An unknown Type leaves "where  AND", which fails to parse
            ' and makes the method return Nothing.
            _SQLString = " select ( select count(pt_no) from ipadmiss where  "
            If (Type = "TODAY") Then
                _SQLString += "  ipd_disc between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf (Type = "WEEKLY") Then
                _SQLString += "  ipd_disc between to_date('" & System.DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf (Type = "MONTHLY") Then
                _SQLString += "  ipd_disc between to_date('" & System.DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            ' A non-NULL IPC_STATUS marks the admissions that are counted as discharged; the
            ' hospital code again comes from the session.
            _SQLString += " AND ipc_status is  not null AND IPC_MHCode='" & HttpContext.Current.Session("HoCode") & "') ptcount,"
            ' The diagnosis table takes the clinical-user prefix held in the shared field, which
            ' was set a few lines above.
            _SQLString += "(select count(*) from (select B.ds_slno from ipadmiss A, " & sClinicalUser & "discharge_diagnosis B  "
            _SQLString += "where A.ip_no = B.ipno  "
            _SQLString += "and A.ipc_status is  not null   "
            If (Type = "TODAY") Then
                _SQLString += " and A.ipd_disc between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf (Type = "WEEKLY") Then
                _SQLString += " and A.ipd_disc between to_date('" & System.DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf (Type = "MONTHLY") Then
                _SQLString += " and A.ipd_disc between to_date('" & System.DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If

            ' Grouping by ds_slno and counting the groups counts distinct serials; for example,
            ' serials 7, 7 and 9 give icdcount 2.
            _SQLString += "    and A.IPC_MHCode='" & HttpContext.Current.Session("HoCode") & "'  group by B.ds_slno)) icdcount from dual "

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with today's chart-out counts at the session hospital, split by CHC_TYPE
    ''' into the four aliased columns: R, then V/N/C together, then A, then I.
    ''' </summary>
    Public Function LoadChartOutDetails() As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn
            ' Each count is an independent subquery over the same day window, selected from DUAL,
            ' so a type with no rows yields 0 rather than a missing column.
            _SQLString = "select  (SELECT COUNT (*) FROM chartout " & _
            " WHERE " & _
            " CHC_TYPE = 'R' and CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' and " & _
            " CHD_OUT between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
            " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) reqcnt," & _
            "(SELECT COUNT (*)  FROM chartout " & _
            " WHERE  CHC_TYPE in  ('V','N','C') and CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' AND CHD_OUT between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
            " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) ConsultCnt," & _
            "(SELECT COUNT (*)  FROM chartout " & _
            "WHERE  CHC_TYPE= 'A' and CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' AND CHD_OUT between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
            " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) AppCnt," & _
            "(SELECT COUNT (*)  FROM chartout " & _
            "WHERE  CHC_TYPE= 'I' and CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' AND CHD_OUT between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
            " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) AdmissionCnt from dual"


            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts today's chart-outs of types V, N and C at the session hospital per department,
    ''' reached through doctor, speciality and department.
    ''' </summary>
    Public Function LoadDeptwiseChartOutDetails() As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn
            ' These are inner joins, so a chart-out whose doctor has no speciality or department
            ' row is not counted.
            _SQLString = "SELECT  initcap(dpc_desc) dpc_desc,count(pt_no) cnt  FROM chartout, doctor,speciality,department where "
            _SQLString += " chartout.do_code=doctor.do_code and doctor.sp_code=speciality.sp_code and speciality.dp_code=department.dp_code and  CHC_TYPE in  ('V','N','C') "
            _SQLString += " AND  CHC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' and CHD_OUT between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            ' Groups on the raw description while showing it in INITCAP form, so two descriptions
            ' that differ only in case appear as two rows with the same label.
            _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  group by dpc_desc "

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active specialities ordered by description, optionally narrowed to descriptions that
    ''' contain the filter text.
    ''' </summary>
    Public Function GetSpeciality(Optional sFilter As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _dt As DataTable
        Dim _SQLString As String = ""
        _dt = New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn

            _SQLString = "Select SP_CODE, SPC_DESC, SPC_ALIAS, SPC_STATUS, US_CODE, SPD_EDDATE from SPECIALITY"
            _SQLString += " WHERE SPC_STATUS = 'Y'"
            ' Trim ignores a whitespace-only filter. A Nothing filter throws here and the method
            ' returns Nothing.
            If sFilter.Trim.Length > 0 Then
                _SQLString += " And SPC_DESC like '%' || ? || '%'  "
                ' The filter is upper-cased before binding, and Oracle LIKE is case-sensitive, so
                ' it matches only descriptions that contain the text in upper case.
                _cmd.Parameters.AddWithValue("?", sFilter.ToUpper)

            End If
            _SQLString += "order by SPC_DESC asc "
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active regions with the same optional upper-cased "contains" filter as GetSpeciality.
    ''' </summary>
    Public Function GetRegion(Optional sFilter As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _dt As DataTable
        Dim _SQLString As String = ""
        _dt = New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn

            _SQLString = "Select RG_CODE, RGC_DESC, RGC_ALIAS, RGC_STATUS, US_CODE, RGD_EDDATE from REGION "
            _SQLString += " WHERE RGC_STATUS = 'Y'"
            If sFilter.Trim.Length > 0 Then
                _SQLString += " And RGC_DESC like '%' || ? || '%'  "
                _cmd.Parameters.AddWithValue("?", sFilter.ToUpper)

            End If
            _SQLString += "  ORDER BY RGC_DESC  "
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns a Criteria object into a SQL condition string by mapping each item's field name to a
    ''' SPECIALITY column and appending the operator, the formatted value and the item's link
    ''' operator.
    ''' </summary>
    Private Function GetFilterConditions(_Criteria As Criteria) As String
        Dim nx As String = ""
        Dim criteria As String = ""
        ' Items are processed in the order GetCriteria returns them, and each fragment ends with
        ' its own link operator, so the finished string also ends with the last item's link
        ' operator.
        For Each item As CriteriaItem In _Criteria.GetCriteria
            Dim __fld As String = item.Field
            Select Case __fld
                Case "SpCode"
                    criteria = "SP_CODE"
                Case "SpName"
                    criteria = "SPC_DESC"
                Case "SpShortName"
                    criteria = "SPC_ALIAS"
                Case "Active"
                    criteria = "SPC_STATUS"
                Case "SpUserCode"
                    criteria = "US_CODE"
                Case "EditDate"
                    criteria = "SPD_EDDATE"
            End Select

            ' LIKE wraps the value in % on both sides. Other operators quote string values and
            ' insert Decimal and Int64 values unquoted, all by plain concatenation.
            Select Case item.Operators.ToUpper
                Case "LIKE"
                    criteria = criteria + " " + item.Operators + " '%" & item.FieldValue & "%'"
                Case Else
                    Select Case item.FieldValue.GetType.ToString
                        Case "System.String"
                            criteria = criteria + " " + item.Operators + " '" & item.FieldValue & "'"
                        Case "System.Decimal", "System.Int64"
                            criteria = criteria + " " + item.Operators + " " & item.FieldValue & ""
                        Case "System.Datetime"
                            criteria = criteria + " " + item.Operators + " " & item.FieldValue & ""
                    End Select
            End Select
            ' criteria is reset after each append so the next item starts from an empty fragment.
            If criteria.Length > 0 Then
                nx = nx + criteria + " " + item.LinkOperators
                criteria = ""
            End If
        Next
        Return nx
    End Function


    ''' <summary>
    ''' Returns ICD codes of the hospital's ICD version with a Favourite flag for the given doctor,
    ''' filtered by name words, code prefix and version, and optionally cut to nRows. The declared
    ''' result is Object but holds a DataTable, or Nothing after a logged failure.
    ''' </summary>
    Public Function GetICDCodes(Optional DoCode As String = "", Optional bFavourites As Boolean = True, Optional sIcdNameFilter As String = "", Optional sIcdCodeFilter As String = "", Optional nRows As Integer = 0, Optional ByVal ICD_Version As String = "")

        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _dt As DataTable
        Dim _SQLString As String = ""
        _dt = New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn

            _SQLString = "Select * from ("
            ' SLNO numbers the filtered rows 1, 2, 3 in description order, before any row limit is
            ' applied.
            _SQLString += " Select ROW_NUMBER() OVER (ORDER BY A.ICC_DESC) SLNO ,"
            _SQLString += " A.IC_CODE, A.ICC_DESC, A.ICC_ALIAS,A.ICC_REMARK,A.ICC_ORGICDCODE as IccOrgiCdCode,"
            _SQLString += " A.ICC_VERSION,decode(B.DO_CODE,null,'N','Y') Favourite,A.IT_CODE "
            _SQLString += "from icdscodes A, dricd B where "
            ' The outer join to the doctor-favourites table keeps every code. B.DO_CODE is
            ' non-NULL only when this doctor marked the code, which makes Favourite 'Y'.
            _SQLString += " A.IC_CODE=B.IC_CODE(+) "
            _SQLString += " and A.ICC_VERSION=B.ICC_VERSION(+) "
            ' Putting (+) on the doctor condition keeps it part of the outer join, so codes
            ' without a favourite row for this doctor still appear with Favourite 'N'.
            _SQLString += " and B.DO_CODE(+)=? "
            _cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            If sIcdNameFilter.Length > 0 Then
                ' Splitting on single spaces gives one LIKE per word in any order; for example,
                ' "ACUTE RENAL" needs both words in the description. Two spaces in a row give an
                ' empty word whose '%%' matches everything.
                Dim nameWords As String() = sIcdNameFilter.ToUpper.Split(" "c)
                ' The first LIKE is written by hand, so Repeat adds Length - 1 more; for two words
                ' that is one extra clause, and the loop below binds both words in the same order.
                _SQLString += " and  (upper(A.ICC_DESC) like '%' || ? || '%'" & String.Concat(Enumerable.Repeat(" and upper(A.ICC_DESC) like '%' || ? || '%'", nameWords.Length - 1)) & ") "
                For Each nameWord As String In nameWords
                    _cmd.Parameters.AddWithValue("?", nameWord)
                Next
            End If
            If sIcdCodeFilter.Length > 0 Then
                ' This is a prefix match only; "A0" matches codes that start with A0.
                _SQLString += " and upper(A.IC_CODE) like ? || '%'"
                _cmd.Parameters.AddWithValue("?", sIcdCodeFilter.ToUpper)
            End If
            ' Favourite-only filtering needs a doctor code, because without one every Favourite is
            ' 'N' and nothing would remain. A Nothing DoCode throws at .Length.
            If bFavourites And DoCode.Length > 0 Then
                _SQLString += " and decode(B.DO_CODE,null,'N','Y')='Y' "
            End If
            If ICD_Version.Length > 0 Then
                _SQLString += " and A.ICC_VERSION=?"
                _cmd.Parameters.AddWithValue("?", ICD_Version)
            End If
            ' Limits codes to the ICD versions listed in the Hospital table even when ICD_Version
            ' is not given.
            _SQLString += " and A.ICC_VERSION in (Select HOC_ICD_VERSION from Hospital)"
            _SQLString += " order by A.ICC_DESC ) "
            If nRows > 0 Then
                ' The row limit is applied outside the ordered subquery, so nRows = 20 returns the
                ' first 20 codes by description; 0 or less means no limit.
                _SQLString += " where rownum<=" & nRows
            End If
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active doctors of the session hospital by name, optionally narrowed by an upper-cased
    ''' "contains" filter.
    ''' </summary>
    Public Function GetDoctorlist(Optional sFilter As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _dt As DataTable
        Dim _SQLString As String = ""

        _dt = New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn

            _SQLString = "Select DO_CODE, DOC_NAME, DOC_ALIAS, SP_CODE, DOC_STATUS ,US_CODE from vw_doctor "
            ' Unlike the speciality and region lists, this one is limited to the hospital code
            ' held in the session.
            _SQLString += " WHERE DOC_STATUS = 'Y' and MH_CODE='" & HttpContext.Current.Session("HoCode") & "' "
            If sFilter.Trim.Length > 0 Then
                _SQLString += " And DOC_NAME like '%' || ? || '%'  "
                _cmd.Parameters.AddWithValue("?", sFilter.ToUpper)

            End If
            _SQLString += " ORDER BY DOC_NAME ASC "
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists each patient's latest missing-chart entry within the date range, with type, reason,
    ''' check-in and whether an IP chart exists, filtered by OpIp. Omitted dates default to Date's
    ''' minimum value.
    ''' </summary>
    Public Function GetMissingChartList(Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional OpIp As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _dt As DataTable
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        _dt = New DataTable
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "   SELECT a.chd_out, "
            _SQLString += "            decode(TYP1,'A','Admt.',initcap(a.typ)) typ,"
            _SQLString += "         initcap(a.descr)descr,"
            _SQLString += "         initcap(a.RSC_DESC)reason,"
            _SQLString += "            a.chd_in,"
            _SQLString += "         a.us_code,"
            _SQLString += "         a.pt_no,"
            _SQLString += "            initcap(a.ptc_ptname)ptc_ptname,"
            ' For IP rows the IPchart column is fixed at 'N'; other rows take the result of the
            ' database function get_ipchart, called with the patient, chart-out time and session
            ' hospital.
            _SQLString += "         Decode(typ,'IP','N',get_ipchart(a.pt_no,a.chd_out,'" & HttpContext.Current.Session("HoCode") & "')) IPchart"
            _SQLString += "         from missingchart a"
            ' Keeps a row only if it is the patient's latest chart-out; the date bounds sit inside
            ' the subquery but test the outer row a.
            _SQLString += "         where a.chd_out = (select max(b.chd_out) from missingchart b where b.pt_no=a.pt_no"
            ' "12:00:00 AM" to "11:59:59 PM" with the hh:mi:ss AM mask covers whole days, so
            ' Fromdate = Todate returns that single day.
            _SQLString += "         and a.CHD_OUT >=TO_DATE('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh:mi:ss AM') and  a.CHD_OUT <= TO_DATE('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh:mi:ss AM'))"
            ' "Y" keeps type 'A', "B" keeps 'A' and 'D', and any other value, including the
            ' default "", keeps only 'D'.
            If (OpIp = "Y") Then
                _SQLString += "         and TYP1 in('A')"
            ElseIf (OpIp = "B") Then
                _SQLString += "         and TYP1 in('A', 'D')"
            Else
                _SQLString += "         and TYP1 in('D')"
            End If
            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists missing-chart rows per doctor within the date range, with salutation, reason, IP-chart
    ''' flag and a display type, filtered by doctor codes and OP/IP choice and sorted by a
    ''' whitelisted column.
    ''' </summary>
    Public Function GetMissingChartSeldocList(Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional DoCode As String = "", Optional OpIp As String = "", Optional SortOrder As String = "", Optional SortColumn As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        Dim _dt As DataTable
        Dim sClinicalUser As String
        Dim _SQLString As String = ""
        sClinicalUser = ""
        _dt = New DataTable
        Try
            sClinicalUser = appset.GetClinicalUser()
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "   SELECT a.chd_out, "
            ' The nested DECODE gives 'Admt.' for typ1 'A'. For typ1 'D' with typ 'IP' the inner
            ' value is 'D', which equals typ1 and gives 'Discharge'; for typ1 'D' with typ 'Visit'
            ' the inner value is 'C', which does not match, so 'Visit' is shown.
            _SQLString += "            DECODE (typ1, 'A', 'Admt.',"
            _SQLString += "            DECODE(typ1, 'D', DECODE( typ, 'IP', 'D', 'C')), 'Discharge', a.typ) typ,"
            _SQLString += "         a.chd_in, a.us_code,"
            _SQLString += "            a.pt_no,"
            _SQLString += "            B.SAC_ALIAS Salutation,"
            _SQLString += "         a.ptc_ptname,"
            _SQLString += "         initcap(a.dctr_name) dctr_name,"
            _SQLString += "         a.dctr_code,"
            _SQLString += "         initcap(a.session_time) descr,"
            _SQLString += "         DECODE (typ, 'IP', 'N', get_ipchart (a.pt_no, a.chd_out,'" & HttpContext.Current.Session("HoCode") & "')) ipchart,"
            _SQLString += "         a.CHC_TYPE,a.VSCSLNO,a.DCTR_CODE,A.RSC_DESC,A.RS_CODE "
            _SQLString += "         FROM missingchart_doctor a,SALUTATION B,PATIENT P"
            _SQLString += "         WHERE "
            ' Unlike GetMissingChartList, there is no latest-per-patient subquery here, so every
            ' missing-chart row in the window is returned.
            _SQLString += "          a.CHD_OUT >=TO_DATE('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy  hh24:mi:ss') and  a.CHD_OUT <= TO_DATE('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy  hh24:mi:ss')"
            If (DoCode <> "") Then
                ' A comma-separated list such as "D1,D2" becomes IN(?,?) with one parameter per
                ' code, bound in list order. Spaces after commas are kept inside the codes.
                Dim doctorCodes As String() = DoCode.Split(","c)
                _SQLString += "         and a.dctr_code IN(" & String.Join(",", Enumerable.Repeat("?", doctorCodes.Length)) & ") "
                For Each doctorCode As String In doctorCodes
                    _cmd.Parameters.AddWithValue("?", doctorCode)
                Next
            End If
            ' "Y" keeps IP, "B" keeps Visit, New and IP, and any other value keeps Visit and New.
            If (OpIp = "Y") Then
                _SQLString += "         and TYP in('IP') "
            ElseIf (OpIp = "B") Then
                _SQLString += "         and TYP in('Visit','New', 'IP') "
            Else
                _SQLString += "         and TYP in('Visit','New') "
            End If
            ' The (+) marks make PATIENT the preserved side, and the salutation join is outer too,
            ' so a patient without a salutation still appears.
            _SQLString += "and P.pt_no=a.pt_no(+) and P.SA_CODE=B.SA_CODE(+)  "
            ' Sorting applies only when both order and column are given; otherwise rows are
            ' ordered by patient number.
            If (SortOrder <> "" AndAlso SortColumn <> "") Then
                ' Any order other than DESC becomes ASC, so only these two keywords reach the SQL.
                ' An unrecognised column name adds no ORDER BY at all.
                If SortOrder.Trim.ToUpper <> "DESC" Then SortOrder = "ASC"
                If (SortColumn = "Out Date") Then
                    _SQLString += " order by chd_out " + SortOrder + " "
                ElseIf (SortColumn = "Type") Then
                    _SQLString += " order by TYP " + SortOrder + " "
                ElseIf (SortColumn = "Patient ID") Then
                    _SQLString += " order by pt_no " + SortOrder + " "
                ElseIf (SortColumn = "Patient Name") Then
                    _SQLString += " order by ptc_ptname " + SortOrder + " "
                ElseIf (SortColumn = "Description") Then
                    _SQLString += " order by concat(dctr_name,descr) " + SortOrder + " "
                ElseIf (SortColumn = "Reason") Then
                    _SQLString += " order by RSC_DESC " + SortOrder + " "
                End If
            Else
                _SQLString += " order by pt_no"
            End If

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the discharge-type description of an admission by joining its IPC_STATUS to
    ''' DISCHARGETYPE.
    ''' </summary>
    Public Function GetIPCStatusValue(InPatientCode As String) As String
        Dim appset As New AppSettings()
        Dim _cmd As OleDbCommand = New OleDbCommand
        Dim _DBConn As New OleDbConnection
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "SELECT DSC_DESC from DISCHARGETYPE,IPADMISS"
            _SQLString += " WHERE DISCHARGETYPE.DS_CODE=IPADMISS.IPC_STATUS "
            _SQLString += " AND IPADMISS.IP_NO = ? "
            _cmd.Parameters.AddWithValue("?", If(InPatientCode, ""))

            _cmd.CommandText = _SQLString
            ' IIf evaluates both branches, so the scalar query runs more than once. With no
            ' matching row ExecuteScalar yields Nothing, which is not DBNull, so the method
            ' returns Nothing rather than "".
            Dim nx As String = IIf(Not IsDBNull(_cmd.ExecuteScalar), _cmd.ExecuteScalar, "")
            Return nx
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the active analysis types linked to a discharge-status code, with description and
    ''' code.
    ''' </summary>
    Public Function GetDiscAnalysisTypeList(DiscStatusCode As String) As DataTable

        Dim appset As New AppSettings()
        Dim _DBConn As New OleDbConnection
        Dim _cmd As OleDbCommand = New OleDbCommand
        Dim _SQLString As String = ""
        Dim _dt As New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "SELECT DTC_DESC, DISCHARGEANALYSISTYPE.DT_CODE"
            _SQLString += " FROM DISCHARGEANALYSISDETL,DISCHARGEANALYSISTYPE"
            _SQLString += " WHERE DISCHARGEANALYSISDETL.DT_CODE=DISCHARGEANALYSISTYPE.DT_CODE "
            _SQLString += " AND DISCHARGEANALYSISDETL.DS_CODE = ? AND DISCHARGEANALYSISTYPE.DTC_STATUS='Y'"
            _cmd.Parameters.AddWithValue("?", If(DiscStatusCode, ""))
            _cmd.CommandText = _SQLString
            Using dr As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the description of one analysis type code; the scalar handling matches
    ''' GetIPCStatusValue, so an unknown code gives Nothing.
    ''' </summary>
    Public Function GetDiscAnalysisTypeByCode(ByVal dtCode As String) As String

        Dim appset As New AppSettings()
        Dim _DBConn As New OleDbConnection
        Dim _cmd As OleDbCommand = New OleDbCommand
        Dim _SQLString As String = ""
        Dim _dt As New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "SELECT DTC_DESC"
            _SQLString += " FROM DISCHARGEANALYSISTYPE"
            _SQLString += " WHERE "
            _SQLString += " DISCHARGEANALYSISTYPE.DT_CODE = ?"
            _cmd.Parameters.AddWithValue("?", If(dtCode, ""))
            _cmd.CommandText = _SQLString
            ' IIf runs ExecuteScalar for both the test and the value; a DBNull description becomes
            ' "".
            Dim result As String = IIf(Not IsDBNull(_cmd.ExecuteScalar), _cmd.ExecuteScalar, "")
            Return result

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the analysis type on one admission and, when a release date is given, its actual
    ''' release time. It returns True once the UPDATE runs, even if no row matched.
    ''' </summary>
    Public Function SaveDischargeAnalysisType(IpNo As String, DtCode As String, Optional Releasedate As Date = Nothing) As Boolean

        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = "UPDATE ""IPADMISS"" "
            _SQLString += "   SET DT_CODE = ? "
            _cmd.Parameters.AddWithValue("?", If(DtCode, ""))
            ' An omitted Date is Date's minimum value, which compares equal to Nothing, so the
            ' release column is left untouched.
            If (Releasedate <> Nothing) Then
                ' The invariant "hh:mm:ss tt" pattern gives 12-hour text such as "02:05:09 PM",
                ' which the Oracle mask hh:mi:ss AM reads back as 14:05:09.
                _SQLString += ",IPD_ACTRELEASE=to_date('" & Releasedate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
            End If
            _SQLString += " WHERE IP_NO = ? "
            _cmd.Parameters.AddWithValue("?", If(IpNo, ""))

            _cmd.CommandText = _SQLString
            ' The DT_CODE parameter is added before the IP_NO one, matching the order of the two
            ' placeholders; the inlined date has no placeholder.
            _cmd.ExecuteNonQuery()

            _DBConn.Close()
            Return True
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with the number of non-cancelled visits in the window (ptcount) and the
    ''' number of distinct consultations that have an OP diagnosis (icdcount) at the session
    ''' hospital. type selects TODAY, WEEKLY or MONTHLY.
    ''' </summary>
    Public Function LoadVisitVsICD(type As String) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn
            ' An unknown type leaves "where   AND", which fails to parse and makes the method
            ' return Nothing.
            _SQLString = "select ( select COUNT(visitdetl.pt_no) from visitdetl where "

            If type = "TODAY" Then
                _SQLString += "  visitdetl.vsd_date between to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf type = "WEEKLY" Then

                _SQLString += "  visitdetl.vsd_date between to_date('" & System.DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"


            ElseIf type = "MONTHLY" Then

                _SQLString += "  visitdetl.vsd_date between to_date('" & System.DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            End If

            _SQLString += "  AND visitdetl.MH_Code='" & HttpContext.Current.Session("HoCode") & "'"
            ' NULL cancel flags count as not cancelled, as in GetPatientOPVisitDetails.
            _SQLString += "    AND NVL (VISITDETL.vsc_cancel, 'N') = 'N') ptcount, "

            ' Both diagnosis tables take the clinical-user prefix that was just stored in the
            ' shared field.
            _SQLString += "(SELECT COUNT(*) FROM( select A.opn_key from " & sClinicalUser & "opdiagnosis A," & sClinicalUser & "oppatientconsult B  "

            _SQLString += "where B.opn_key = A.opn_key and B.opc_mhcode='" & HttpContext.Current.Session("HoCode") & "' "


            If type = "TODAY" Then
                _SQLString += " and B.vsd_date between to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ElseIf type = "WEEKLY" Then
                _SQLString += " and  B.vsd_date between to_date('" & System.DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"


            ElseIf type = "MONTHLY" Then
                _SQLString += " and  B.vsd_date between to_date('" & System.DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                _SQLString += " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"


            End If

            ' Grouping by opn_key and counting the groups counts consultations with at least one
            ' diagnosis; a consultation with three diagnoses adds 1.
            _SQLString += "    group by A.opn_key)  )icdcount from dual "

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active reasons of type 'M' from the cancel-reason table, with an optional upper-cased
    ''' "contains" filter on the description.
    ''' </summary>
    Public Function GetMissingchartReasonList(Optional sFilter As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _DBConn As New OleDbConnection
        Dim _cmd As OleDbCommand = New OleDbCommand
        Dim _dt As DataTable
        Dim _SQLString As String = ""
        _dt = New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn

            _SQLString = "Select RS_CODE, RSC_DESC, RSC_ALIAS, RSC_STATUS, US_CODE, RSC_TYPE from CANCELREASON"
            _SQLString += " WHERE RSC_STATUS = 'Y' AND RSC_TYPE='M'"
            If sFilter.Trim.Length > 0 Then
                _SQLString += " And RSC_DESC like '%' || ? || '%'  "
                _cmd.Parameters.AddWithValue("?", sFilter.ToUpper)

            End If
            _SQLString += "order by RSC_DESC asc "
            _cmd.CommandText = _SQLString
            Using dr As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes a reason code onto each listed chart-out row in one transaction, so either every
    ''' update commits or, on any error, all are rolled back and False is returned.
    ''' </summary>
    Public Function SaveMissingChart(_MisChartdtoList As List(Of MRDMissingChartDto)) As Boolean
        Dim dbTransaction As OleDbTransaction = Nothing
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            ' The transaction must be set on the command before the first ExecuteNonQuery; OLE DB
            ' rejects a command without it on a connection with a pending transaction.
            dbTransaction = _DBConn.BeginTransaction()
            _cmd.Transaction = dbTransaction
            Dim ls As List(Of MRDMissingChartDto) = _MisChartdtoList
            If _MisChartdtoList.Count > 0 Then
                For Each item In _MisChartdtoList

                    ' The same command is reused, so parameters from the previous item are cleared
                    ' before new ones are added.
                    _cmd.Parameters.Clear()
                    _SQLString = "UPDATE ""CHARTOUT"" "
                    _SQLString += "   SET RS_CODE =   ? "
                    _cmd.Parameters.AddWithValue("?", If(item.RSCODE, ""))
                    ' The row is matched on its chart-out time to the second, written with the
                    ' same 12-hour pattern as SaveDischargeAnalysisType; a stored time with a
                    ' fractional part would not match.
                    _SQLString += "   WHERE CHD_OUT = to_date('" & item.CHDOUT.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
                    _SQLString += "   AND  VSC_SLNO = ?"
                    _cmd.Parameters.AddWithValue("?", If(item.VSCSLNO, ""))
                    _SQLString += "   AND  PT_NO =    ? "
                    _cmd.Parameters.AddWithValue("?", If(item.PTNO, ""))
                    _SQLString += "   AND  CHC_TYPE = ? "
                    _cmd.Parameters.AddWithValue("?", If(item.CHCTYPE, ""))
                    _SQLString += "   AND  DO_CODE =  ? "
                    _cmd.Parameters.AddWithValue("?", If(item.DOCODE, ""))
                    _cmd.CommandText = _SQLString
                    ' An item that matches no row updates nothing and raises no error, so the
                    ' batch still commits.
                    _cmd.ExecuteNonQuery()
                Next
                ' Commit happens only after every item has run; an exception in any item skips it
                ' and reaches the Rollback below.
                dbTransaction.Commit()
                _DBConn.Close()
                Return True
            Else
                ' An empty list commits nothing and falls through to the end of the function, so
                ' the result is False. A Nothing list throws at Count and is caught.
                ls = Nothing
            End If
        Catch ex As Exception
            ' The transaction exists only if the connection opened, so failures before
            ' BeginTransaction skip the rollback.
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active outlets of the given type assigned to the session user for a module at the
    ''' session hospital, matched by search text and optionally limited to one outlet code.
    ''' </summary>
    Public Function GetMRDOutlets(Optional Searchval As String = "", Optional Type As String = "M", Optional Cmodule As String = "", Optional Oucode As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim _DBConn As New OleDbConnection
        Dim _cmd As OleDbCommand = New OleDbCommand
        Dim _SQLString As String = ""
        Dim _dt As New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            _SQLString = " SELECT A.OU_CODE, "
            _SQLString += "         A.OUC_DESC, "
            _SQLString += "         A.OUC_ALIAS, "
            _SQLString += "         A.OUC_STATUS, "
            _SQLString += "         A.OUC_STOCK, "
            _SQLString += "         A.oun_amount "
            _SQLString += "    FROM Outlet A,ASSIGN_OUTLET "
            _SQLString += "   WHERE     A.OUC_STATUS = 'Y' "
            _SQLString += "         AND A.OUC_OUTLET = 'Y' "
            ' The search value is bound three times for the three placeholders. The first two are
            ' "contains" matches, but the alias test is a plain LIKE, so it matches only an exact
            ' alias unless the value has its own wildcards.
            _SQLString += "         AND (A.OU_CODE LIKE '%' || ? || '%' OR OUC_DESC LIKE '%' || ? || '%' OR OUC_ALIAS LIKE ?) "
            _cmd.Parameters.AddWithValue("?", If(Searchval, ""))
            _cmd.Parameters.AddWithValue("?", If(Searchval, ""))
            _cmd.Parameters.AddWithValue("?", If(Searchval, ""))
            _SQLString += "         AND A.OUC_TYPE = ? "
            _cmd.Parameters.AddWithValue("?", If(Type, ""))
            _SQLString += "         AND A.OU_CODE=ASSIGN_OUTLET.OU_CODE "
            ' User code and hospital code come from the session and are inlined, while the module
            ' placeholder on the next line is bound after the type parameter.
            _SQLString += "         AND ASSIGN_OUTLET.US_CODE='" & Web.HttpContext.Current.Session("UserCode") & "' "
            _SQLString += "         AND ASSIGN_OUTLET.OUC_CMODULE=? and A.OUC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            _cmd.Parameters.AddWithValue("?", If(Cmodule, ""))
            ' A Nothing outlet code throws at Trim; the default "" skips the filter.
            If Oucode.Trim <> "" Then
                _SQLString += "         AND  A.OU_CODE=?"
                _cmd.Parameters.AddWithValue("?", Oucode)
            End If
            _SQLString += " ORDER BY A.OUC_DESC "
            _cmd.CommandText = _SQLString
            Using dr As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the patient has a chart taken out today that has not been checked back in.
    ''' False means either none or a logged query failure.
    ''' </summary>
    Public Function CheckChartOutStatus(ptNo As String) As Boolean
        Dim appset As New AppSettings()
        Dim _DBConn As New OleDbConnection
        Dim _cmd As OleDbCommand = New OleDbCommand
        Dim _SQLString As String = ""
        Dim _dt As New DataTable
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            _cmd.Connection = _DBConn
            ' The single placeholder is the patient number; its parameter is added after the first
            ' text block, but the order still matches because the date parts are inlined.
            _SQLString = "  select * from chartout where pt_no=? " & _
                         " and chd_in is null and " & _
                         " CHD_OUT between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _cmd.Parameters.AddWithValue("?", If(ptNo, ""))
            _SQLString += " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            _cmd.CommandText = _SQLString
            Using dr As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr)
            End Using
            ' Only the row count is used; all columns are loaded even though none are read.
            If _dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one death-register record of a patient with admitting and declaring doctor names,
    ''' the guardian and one row per linked ICD code.
    ''' </summary>
    Public Function GetDeathDetails(PtNo As String, DrSlno As String) As DataTable
        Dim appset As New AppSettings()
        Dim _dt As DataTable
        Dim _cmd As OleDbCommand
        Dim _DBConn As New OleDbConnection
        _cmd = New OleDbCommand
        _dt = New DataTable
        Dim _SQLString As String = ""
        Try
            _DBConn.ConnectionString = appset.GetConnectionString()
            _DBConn.Open()
            sClinicalUser = appset.GetClinicalUser()
            _cmd.Connection = _DBConn
            ' ROWNUM is assigned before ORDER BY, so Slno follows fetch order and not necessarily
            ' the sorted order shown.
            _SQLString = " SELECT  rownum Slno,DEATHREGMAST.DR_SLNO,DEATHREGMAST.DR_NO,DEATHREGMAST.DRD_DATE,to_char(DEATHREGMAST.DRD_DEATH,'dd/mm/yyyy') DeathDate,"
            _SQLString += " to_char(DEATHREGMAST.DRD_DEATH,'hh:mi:ss AM') DeathTime,DEATHREGMAST.DRC_TYPE,DEATHREGMAST.RE_CODE,DEATHREGMAST.DRC_RELATIVE, "
            _SQLString += " DEATHREGMAST.DRD_ADMN,DEATHREGMAST.DRD_DEATH,DEATHREGMAST.DRC_ADDOCODE,D1.DOC_NAME DR_ADMITTED,DEATHREGMAST.DRC_DECDOCODE, "
            _SQLString += " d2.DOC_NAME DR_DECALRED,DEATHREGMAST.DRC_TYPE,DEATHREGMAST.IPOP,DEATHREGMAST.US_CODE,DEATHREGMAST.DRC_MHCODE, "
            _SQLString += " to_char(DEATHREGMAST.DRD_REPORTDT,'dd/mm/yyyy') DRD_REPORTDT,ICDSCODES.ICC_DESC,nvl(patient.PTC_FATHERNAME,patient.PTC_GUARDIAN) Guardian "
            _SQLString += " From DEATHREGMAST,DOCTOR d1,DOCTOR d2,patient,DEATHICDS,ICDSCODES "
            ' The doctor and ICD joins are outer, so a record without doctors or ICD codes still
            ' returns one row with NULL names and ICC_DESC; the patient join is inner, so a
            ' missing patient row returns nothing.
            _SQLString += " Where DEATHREGMAST.DRC_ADDOCODE = D1.DO_CODE(+) AND DEATHREGMAST.DRC_DECDOCODE = d2.DO_CODE(+) AND DEATHREGMAST.PT_NO = Patient.PT_NO "
            _SQLString += " AND DEATHICDS.DR_SLNO(+) = DEATHREGMAST.DR_SLNO AND ICDSCODES.IC_CODE(+) = DEATHICDS.IC_CODE AND DEATHREGMAST.PT_NO = ? AND DEATHREGMAST.DR_SLNO = ? "
            _cmd.Parameters.AddWithValue("?", If(PtNo, ""))
            _cmd.Parameters.AddWithValue("?", If(DrSlno, ""))
            ' Rows are ordered by the PRIMARY column of the ICD link and then by Slno.
            _SQLString += " ORDER BY DEATHICDS.PRIMARY,Slno "

            _cmd.CommandText = _SQLString
            Using dr1 As OleDbDataReader = _cmd.ExecuteReader()
                _dt.Load(dr1)
            End Using
            _DBConn.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cmd.Dispose()
            _DBConn.Dispose()
        End Try
    End Function
End Class
