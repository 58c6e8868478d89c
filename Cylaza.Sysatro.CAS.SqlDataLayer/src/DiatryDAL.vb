' Reads and writes dietary data against an OleDb database whose connection string comes from
' AppSettings. The data covers dietary notes, diet bookings and their detail lines, dietary
' parameters, inpatient and bed lookups, and dashboard counts. Every method opens its own
' connection, builds SQL text by string concatenation with most string values quoted through
' SqlText, runs it, and disposes the command and connection in Finally, so no connection outlives
' a call. Many readers first run "select IP_NO from ipadmiss where IPD_DISC is NULL" plus a
' caller-supplied condition, take the first IP_NO returned, and run their main query only when
' that lookup yields a value. Writers run inside an OleDbTransaction that is committed after the
' last statement. Exceptions are logged through AppSettings.SaveTextToFile with the current
' request URL and then swallowed, so callers get Nothing or False instead of an exception.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


''' <summary>
''' No connection, transaction or query result is kept between calls, so the methods can be called
''' in any order. Each write commits on its own; for example, a booking master saved by
''' saveorupdatedietbookmast is already committed before saveorupdatedietdetl writes its lines.
''' </summary>
Public Class DiatryDAL
    ''' <summary>
    ''' Overwritten with AppSettings.GetClinicalUser() at the start of each dashboard and chart
    ''' method. Because it is an instance field, its value is whatever the most recent such call on
    ''' this DiatryDAL instance stored.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Returns the value as text that can be placed between single quotes in a query.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        ' Only single quotes are changed, each doubled so the database reads one quote back: it's
        ' becomes it''s. Convert.ToString accepts Nothing without throwing. The caller must still
        ' put the result between quotes in the SQL text.
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' this the common dal Screen for Dietary Notes.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function updatedietarynotes(ByVal slno As String, ByVal dietarydto As Dietarydto)
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            tran = conn.BeginTransaction()
            cmd.Transaction = tran
            With dietarydto
                ' Rewrites IP_NO, DTC_DESC, US_CODE and DTC_MHCODE of the note whose DT_SLNO
                ' equals slno; PT_NO, DTD_DATE and DTC_CANCEL keep their stored values. If no note
                ' has that DT_SLNO, zero rows change, no error is raised, and the method still
                ' commits and returns True.
                str = "UPDATE DIETNOTE SET IP_NO='" & SqlText(.IP_NO) & "',DTC_DESC='" & SqlText(.DTC_DESC) & "',US_CODE='" & SqlText(.US_CODE) & "',DTC_MHCODE='" & SqlText(.DTC_MHCODE) & "'WHERE DT_SLNO='" & SqlText(slno) & "' "
                cmd.CommandText = str
                cmd.ExecuteNonQuery()
            End With
            tran.Commit()
            conn.Close()
            cn = True
        Catch ex As Exception
            ' tran is only assigned once BeginTransaction succeeds. When the connection string is
            ' bad or Open throws, there is nothing to roll back and this check skips it.
            If tran IsNot Nothing Then tran.Rollback()
            ' Builds the log entry from the declaring type, the method name, the exception message
            ' and HttpContext.Current.Request.RawUrl. Because it reads the current request, every
            ' method here expects to run inside an ASP.NET request. The exception object goes to
            ' SaveTextToFile and is not rethrown.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Runs on both success and failure. Disposing the connection also closes it when the
            ' Try block left before reaching conn.Close.
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return cn
    End Function
    ''' <summary>
    ''' this the common dal Screen for load Previous DietryNotes.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function loadpreviousdietry(ByVal ddate As Date, ByVal _filter As String, ByVal Optional mhcode As String = "", ByVal Optional uscode As String = "")
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' _filter is appended verbatim after "IPD_DISC is NULL", so it must be a complete SQL
            ' condition that starts with AND, such as " AND IP_NO = '...'". An empty filter leaves
            ' every undischarged admission eligible.
            str = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str = str & _filter
            cmd.CommandText = str
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches. VB compares Nothing as equal to "", so in the no-match case the test below
            ' is False, the main query is skipped, and an empty table is returned. When several
            ' admissions match, only the one the database returns first is used.
            LsResult = cmd.ExecuteScalar()
            If LsResult <> "" AndAlso Not IsNothing(ddate) Then
                str = "SELECT DIETNOTE.DT_SLNO   ,DIETNOTE. PT_NO  ,        DIETNOTE.IP_NO  ,"
                str = str & "DIETNOTE. DTD_DATE  , DIETNOTE.DTC_DESC   , DIETNOTE.US_CODE, initcap(nvl(S.SAC_ALIAS,'Dr.') || DOCTOR.DOC_NAME)DOC_NAME,"
                ' PtAge joins the non-zero parts of the stored age, each followed by a space. A
                ' year age of 45, month age of 0 and day age of 3 give '45Y 3D '; parts that are
                ' zero or null are left out. The nvl'd PTN_MONTHAGE, PTN_YEARAGE and PTN_DAYAGE
                ' columns return 0 in place of null.
                str = str & "DTC_MHCODE  , DTC_CANCEL,  IPADMISS.IPD_DATE,IPADMISS.SA_CODE, IPADMISS.PTC_PTNAME,IPADMISS.DO_CODE,PTN_YEARAGE, " _
                        & "decode(nvl(IPADMISS.PTN_YEARAGE,0),0,'',IPADMISS.PTN_YEARAGE ||'Y ') || decode(nvl(IPADMISS.PTN_MONTHAGE,0),0,'',IPADMISS.PTN_MONTHAGE || 'M ') || decode(nvl(IPADMISS.PTN_DAYAGE,0),0,'',IPADMISS.PTN_DAYAGE ||'D ') as PtAge," _
                        & "nvl(IPADMISS.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(IPADMISS.PTN_YEARAGE,0) PTN_YEARAGE,nvl(IPADMISS.PTN_DAYAGE,0) PTN_DAYAGE," _
                        & "IPADMISS.PTC_LOADD1 PTC_LOADD1,IPADMISS.PTC_LOADD2 PTC_LOADD2, IPADMISS.PTC_LOADD3 PTC_LOADD3, IPADMISS.PTC_LOADD4 PTC_LOADD4,"
                str = str & "IPADMISS.PTC_SEX, IPADMISS.PTN_YEARAGE,IPADMISS.PTD_DOB,"
                ' The dietician column is a scalar subquery returning the name of an active doctor
                ' (DOC_STATUS 'Y') linked in DEFAULTUSER_CLINIC to uscode and mhcode. It must find
                ' at most one such doctor; otherwise the database rejects the whole statement and
                ' the method logs the error and returns Nothing. When no doctor is found, the
                ' column is null.
                str = str & "(SELECT initcap(nvl(S.SAC_ALIAS,'Dr.') || DOCTOR.DOC_NAME)DOC_NAME FROM DEFAULTUSER_CLINIC, DOCTOR WHERE(DEFAULTUSER_CLINIC.DO_CODE = DOCTOR.DO_CODE)"
                str = str & "AND DEFAULTUSER_CLINIC.US_CODE = '" & SqlText(uscode) & "'"
                str = str & "AND DEFAULTUSER_CLINIC.MH_CODE = '" & SqlText(mhcode) & "'"
                ' Links each note to its admission and to the admission's attending doctor.
                ' DTC_CANCEL IS NULL hides cancelled notes, and the note must belong to hospital
                ' mhcode as well as to the looked-up IP_NO.
                str = str & "AND (DOCTOR.DOC_STATUS = 'Y')) dietician FROM DIETNOTE, IPADMISS,DOCTOR,SALUTATION S where IPADMISS.IP_NO = DIETNOTE.IP_NO and DTC_MHCODE ='" & SqlText(mhcode) & "' and IPADMISS.IP_NO ='" & SqlText(LsResult) & "' and IPADMISS.DO_CODE=DOCTOR.DO_CODE AND DIETNOTE.DTC_CANCEL IS NULL " _
                    & "and DIETNOTE.DTD_DATE=to_date('" & ddate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                ' The (+) makes SALUTATION the optional side, so a doctor without a matching
                ' salutation is still returned and nvl supplies 'Dr.' as the title.
                str = str & "     AND DOCTOR.SA_CODE=S.SA_CODE(+)  "
                cmd.CommandText = str
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
            End If
            conn.Close()
            ' Holds the table, possibly empty, when the Try block finished; when the catch block
            ' ran, cn is still Nothing and that is what the caller receives.
            cn = dt

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return cn
    End Function
    ''' <summary>
    ''' this the common dal Screen for load patient details.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function LoadPreviousDietaryList(ByVal Optional _filter As String = "", ByVal Optional mhcode As String = "", ByVal Optional uscode As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str = str & _filter
            cmd.CommandText = str
            LsResult = cmd.ExecuteScalar()
            If LsResult <> "" Then
                str = "SELECT DIETNOTE.DT_SLNO   ,DIETNOTE. PT_NO  ,        DIETNOTE.IP_NO  ,"
                str = str & "DIETNOTE. DTD_DATE  , DIETNOTE.DTC_DESC   , DIETNOTE.US_CODE, initcap(nvl(S.SAC_ALIAS,'Dr.') || DOCTOR.DOC_NAME)DOC_NAME,"
                str = str & "DTC_MHCODE  , DTC_CANCEL,  IPADMISS.IPD_DATE,IPADMISS.SA_CODE, IPADMISS.PTC_PTNAME,IPADMISS.DO_CODE,"
                str = str & "IPADMISS.PTC_SEX, IPADMISS.PTN_YEARAGE,"
                ' Here the dietician subquery joins its own salutation table, so the linked doctor
                ' needs a salutation row and the title comes from that doctor's SAC_ALIAS,
                ' defaulting to 'Dr. '. As in the other loaders, the subquery must return at most
                ' one row.
                str = str & "(SELECT nvl(S.SAC_ALIAS,'Dr. ') || DOCTOR.DOC_NAME DOC_NAME FROM DEFAULTUSER_CLINIC, DOCTOR,salutation s WHERE(DEFAULTUSER_CLINIC.DO_CODE = DOCTOR.DO_CODE) and s.sa_code=doctor.sa_code "
                str = str & "     AND DEFAULTUSER_CLINIC.US_CODE = '" & SqlText(uscode) & "'"
                str = str & "     AND DEFAULTUSER_CLINIC.MH_CODE = '" & SqlText(mhcode) & "'"
                str = str & "     AND (DOCTOR.DOC_STATUS = 'Y')) dietician FROM DIETNOTE, IPADMISS,DOCTOR,SALUTATION S where IPADMISS.IP_NO = DIETNOTE.IP_NO and DTC_MHCODE ='" & SqlText(mhcode) & "' and IPADMISS.IP_NO ='" & SqlText(LsResult) & "' and IPADMISS.DO_CODE=DOCTOR.DO_CODE AND DIETNOTE.DTC_CANCEL IS NULL"
                str = str & "     AND DOCTOR.SA_CODE=S.SA_CODE(+)  "
                ' Ascending DTD_DATE lists notes in the order Save stamped them with sysdate.
                str = str & "     ORDER BY DIETNOTE. DTD_DATE  "
                cmd.CommandText = str
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
            End If

            conn.Close()
            ' An empty table here means the lookup matched no undischarged admission, while
            ' Nothing from the catch block means an error. Callers can tell the two apart by
            ' testing for Nothing first.
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' this the common dal Screen for get Ipadmission related details of the paticular Inpatient.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function LoadPatientDetails(ByVal Optional _filter As String = "", ByVal Optional uscode As String = "", ByVal Optional mhcode As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        Dim str1 As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str = str & _filter
            cmd.CommandText = str
            LsResult = cmd.ExecuteScalar()
            If LsResult <> "" Then
                ' Alias A is ipadmiss and B is the attending doctor. PtAge is built as in
                ' loadpreviousdietry: a month age of 4 with the other parts zero gives '4M '.
                str = "select A.sa_code ,A.PT_NO , A.ipd_date ,A.IP_NO,A.PTC_SEX, A.PTD_DOB PTD_DOB, PTN_YEARAGE, decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE,nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,INITCAP (NVL (S.SAC_ALIAS, 'Dr.') || B.DOC_NAME) DOC_NAME,"
                str = str & " initcap(A.ptc_ptname) ptc_ptname ,"
                str = str & "A.PTC_LOADD1 PTC_LOADD1,A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4,"
                str = str & "(SELECT nvl(S.SAC_ALIAS,'Dr. ') || DOCTOR.DOC_NAME DOC_NAME FROM DEFAULTUSER_CLINIC, DOCTOR,salutation s WHERE(DEFAULTUSER_CLINIC.DO_CODE = DOCTOR.DO_CODE) and s.sa_code=doctor.sa_code "
                str = str & "AND DEFAULTUSER_CLINIC.US_CODE = '" & SqlText(uscode) & "'"
                str = str & "AND DEFAULTUSER_CLINIC.MH_CODE = '" & SqlText(mhcode) & "'"
                ' mhcode is used only inside the dietician subquery. The admission row itself is
                ' chosen solely by the looked-up IP_NO, so hospital scoping depends on _filter.
                str = str & "AND (DOCTOR.DOC_STATUS = 'Y')) dietician from ipadmiss A, Doctor B, SALUTATION S where IP_NO ='" & SqlText(LsResult) & "' and A.DO_CODE=B.DO_CODE and  "
                ' The salutation is outer-joined so a doctor without a salutation row still
                ' returns the admission; nvl then supplies 'Dr.' before initcap.
                str = str & "B.SA_CODE=S.SA_CODE(+)  "
                cmd.CommandText = str
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
            End If

            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' this the common dal Screen for get the dietry note serial number.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function getslno() As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The year comes from DateTime.Today on the web server, not from the database clock.
            ' The hospital code is the session hoCode, escaped like any other text value.
            str = "select gen_dietnoteslno (" & System.DateTime.Today.Year & ",'" & SqlText(HttpContext.Current.Session("hoCode")) & "')as slno from dual "
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Save the currently added record
    ''' </summary>
    ''' <param name="dietarydto">Pass the dietaryDTO object as parameter</param>
    ''' <remarks></remarks>
    Public Function Save(ByVal dietarydto As Dietarydto) As Boolean
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim LsResult As String
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            tran = conn.BeginTransaction()
            cmd.Transaction = tran
            With dietarydto
                str = " INSERT INTO DIETNOTE ( "
                str = str & "   DT_SLNO, PT_NO, IP_NO,  DTD_DATE, DTC_DESC,  "
                str = str & "   US_CODE, DTC_MHCODE, DTC_CANCEL) VALUES ( "
                str = str & "'" & SqlText(.DT_SLNO) & "' ,"
                str = str & "'" & SqlText(.PATNO) & "',"
                str = str & "'" & SqlText(.IP_NO) & "',"
                ' DTD_DATE comes from the database clock, so the caller never learns the exact
                ' stored timestamp. loadpreviousdietry compares DTD_DATE to the second and needs
                ' that value, which LoadPreviousDietaryList returns.
                str = str + "sysdate, "
                str = str & "'" & SqlText(.DTC_DESC) & "', "
                str = str & "'" & SqlText(.US_CODE) & "', "
                str = str & "'" & SqlText(.DTC_MHCODE) & "',"
                ' DTC_CANCEL is stored as NULL, the state the note loaders select with "DTC_CANCEL
                ' IS NULL". A new note therefore appears in them as soon as the commit completes.
                str = str + "NULL "
                str = str + ")"
                cmd.CommandText = str
                cmd.ExecuteNonQuery()
            End With
            tran.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get add or edit mode screen details based on ListSlNo.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Getadmittedptdetails(ByVal Optional _filter As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim LsResult As String
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim str1 As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            tran = conn.BeginTransaction()
            cmd.Transaction = tran
            ' Same undischarged-admission lookup as the other loaders, here run inside a
            ' transaction. _filter must be a condition that begins with AND.
            str1 = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str1 = str1 & _filter
            cmd.CommandText = str1
            LsResult = cmd.ExecuteScalar()
            If LsResult <> "" Then
                str1 = "SELECT Ipd_Date , Sa_Code , Ptc_PtName , Ip_No , Do_Code , rs_code FROM IPADMISS WHERE IP_NO ='" & SqlText(LsResult) & "' and nvl ( ipc_status , ' ' ) =' ' "
            End If
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get status of a Patient whether it is NPO or not
    ''' </summary>
    ''' <param name="_filter">Pass the IP_No for which you want to check NPO as parameter</param>
    ''' <remarks>This function is used to inform the dietitian that this pateint is NPO or not</remarks>
    Public Function GetpatientNPOStatus(ByVal Optional _filter As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str = str & _filter
            cmd.CommandText = str
            LsResult = cmd.ExecuteScalar()
            If LsResult <> "" Then
                ' Takes the highest sd_slno among the admission's special-diet rows whose
                ' sdc_cancel is 'N' or null, and returns that row's sdc_npo. With no such row,
                ' max() yields null, IN matches nothing and the table is empty, which callers must
                ' handle separately from an explicit flag value.
                str = "select sdc_npo from specialdiet where sd_slno in ( select max ( sd_slno ) from specialdiet where IP_NO ='" & SqlText(LsResult) & "' and nvl ( sdc_cancel , 'N' ) ='N' ) "
                cmd.CommandText = str
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
            End If
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get HOC hospital diet schedule
    ''' </summary>
    ''' <remarks>This function is used get the hospital parameters diet schedule</remarks>
    Public Function HOCautoschedule() As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT DPC_AUTODIETSCHEDULE " & _
                    "FROM dietparam  "
            cmd.CommandText = str
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Check select Multihospital sbscription parameter DPC_PTDIETCHARGEWITHROOM 
    ''' </summary>
    ''' <remarks>This function is used to check the flag is set to Yes or No</remarks>
    Public Function Chkdietcharge(MH_CODE) As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT DPC_PTDIETCHARGEWITHROOM  " & _
                   "FROM dietparam where DPC_MHCODE='" & SqlText(MH_CODE) & "' "
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Check select inpatient record existance in ipadmiss table
    ''' </summary>
    ''' <param name="_filter">Pass the filter for the existing inpatient record for Query in diet </param>
    ''' <remarks></remarks>
    Public Function chkIPPatient(ByVal _filter As String)
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str = str & _filter
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetch Basic Patient Details based on search key.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetInPatientInfo(ByVal InPatientCode As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim oDataTable As New DataTable
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            LsResult = "SELECT NVL (IPADMISS.IPC_DICREQSTATUS, 'N') IPC_DICREQSTATUS,"
            LsResult = LsResult & " NVL (PATIENT.PTC_PRECAUTIONALERT, 'N') IsPrecautionAlert,"
            LsResult = LsResult & " IPADMISS.IP_NO InPatient_ID,"
            LsResult = LsResult & " IPADMISS.IPD_DATE AdmitDate,IPADMISS.IPD_DISC DischargeDate,"
            ' DBC_DIETTYPE is the diet type of the admission's booking with the highest DB_SLNO,
            ' or null when the admission has no booking.
            LsResult = LsResult & "(SELECT DBC_DIETTYPE FROM DIETBOOKINGMAST WHERE DB_SLNO =( SELECT max ( DB_SLNO ) FROM DIETBOOKINGMAST WHERE IP_NO ='" & SqlText(InPatientCode) & "' ) )DBC_DIETTYPE,"
            LsResult = LsResult & " IPADMISS.SC_CODE ScCode,"
            LsResult = LsResult & " IPADMISS.RC_CODE RcCode,"
            ' SAC_ALIAS has its dots removed and '. ' appended, so an alias stored as 'Mr.' or as
            ' 'Mr' both produce 'Mr. ' before the name. initcap then capitalises the first letter
            ' of each word.
            LsResult = LsResult & " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PatientName ,"
            LsResult = LsResult & " PATIENT.PT_NO PatientNo,"
            LsResult = LsResult & " PATIENT.PTC_SEX Sex,"
            LsResult = LsResult & " PATIENT.PTN_YEARAGE YearAge,"
            LsResult = LsResult & " PATIENT.PTN_MONTHAGE MonthAge,"
            LsResult = LsResult & " PATIENT.PTN_DAYAGE DayAge,"
            ' decode picks the PATIENT address line when the admission's line matches the empty
            ' literal; otherwise it keeps the admission's own line. The same rule applies to each
            ' of the three address columns.
            LsResult = LsResult & " DECODE (ipadmiss.PTC_LOADD1, '', PATIENT.PTC_LOADD1,ipadmiss.PTC_LOADD1) AS address1,"
            LsResult = LsResult & " DECODE (ipadmiss.PTC_LOADD2, '', PATIENT.PTC_LOADD2,ipadmiss.PTC_LOADD2) AS address2,"
            LsResult = LsResult & " DECODE (ipadmiss.PTC_LOADD3,'', PATIENT.PTC_LOADD3,ipadmiss.PTC_LOADD3) AS address3,"
            LsResult = LsResult & " DOCTOR.DO_CODE DoCode,"
            LsResult = LsResult & " initcap(DOCTOR.DOC_NAME) DoctorName,"
            LsResult = LsResult & " NURSTATION.NSC_DESC NursingStation,"
            LsResult = LsResult & " ROOMTYPE.RTC_DESC RoomType,"
            LsResult = LsResult & " trim(BED.BDC_NO) BedNo,"
            LsResult = LsResult & " (BED.BD_CODE) BedCode,"
            LsResult = LsResult & " ADMNREASON.RSC_DESC AdmitReason,"
            ' SystemDate is the database server's sysdate, which gives callers the database clock
            ' rather than the web server's.
            LsResult = LsResult & " sysdate SystemDate"
            LsResult = LsResult & ",PATIENT.PTD_DOB,"
            LsResult = LsResult & "RMALL.RM_SLNO as RMallSlno, "
            LsResult = LsResult & "  NVL(roommaster.RMC_DESC,'') as RMC_DESC "
            LsResult = LsResult & " FROM IPADMISS,PATIENT,DOCTOR,ADMNREASON,RMALL,BED,NURSTATION,ROOMTYPE,SALUTATION,DISREQUESTDETL,roommaster"
            LsResult = LsResult & " WHERE IPADMISS.IP_NO = '" & SqlText(InPatientCode) & "'"
            ' RMALL, BED, NURSTATION, ROOMTYPE, ADMNREASON and SALUTATION are all inner-joined, so
            ' an admission missing any of those rows returns nothing. RMALL is not filtered on
            ' release type, so an admission with several patient-occupied allocations returns one
            ' row per bed, ordered by bed number.
            LsResult = LsResult & " AND IPADMISS.IP_NO = RMALL.IP_NO"
            LsResult = LsResult & " AND IPADMISS.DO_CODE = DOCTOR.DO_CODE"
            LsResult = LsResult & " AND IPADMISS.RS_CODE = ADMNREASON.RS_CODE"
            LsResult = LsResult & " AND IPADMISS.BD_CODE = BED.BD_CODE"
            LsResult = LsResult & " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE"
            LsResult = LsResult & " AND IPADMISS.IP_NO = DISREQUESTDETL.IP_NO(+)"
            LsResult = LsResult & " AND IPADMISS.PT_NO=PATIENT.PT_NO"
            LsResult = LsResult & " AND RMALL.RMC_OCCUPBY = 'P'"
            LsResult = LsResult & " AND RMALL.BD_CODE = BED.BD_CODE"
            LsResult = LsResult & " AND BED.NS_CODE = NURSTATION.NS_CODE"
            LsResult = LsResult & " AND BED.RT_CODE = ROOMTYPE.RT_CODE"
            LsResult = LsResult & " AND roommaster.RM_CODE(+)=BED.RM_CODE "
            LsResult = LsResult & " ORDER BY BED.BDC_NO"
            cmd.CommandText = LsResult
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)

            End Using
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' load the diet particular patient booking details. based the search key.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function loadDietbookingdetails(ByVal _filter As String)
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "select IP_NO from ipadmiss where IPD_DISC is NULL "
            str = str & _filter
            cmd.CommandText = str
            LsResult = cmd.ExecuteScalar()
            If LsResult <> "" Then
                str = "SELECT IPADMISS.Ipd_Date,IPADMISS.Sa_Code,IPADMISS.IP_NO,IPADMISS.Ptc_PtName,IPADMISS.PT_NO,IPADMISS.Do_Code,IPADMISS.rs_code,"
                ' Both subqueries select the booking with the highest DB_SLNO for the admission:
                ' DBC_DIETTYPE is its diet type and DBC_SLNO its number. saveorupdatedietbookmast
                ' does not return the number it generates, so this column is where a booking
                ' number can be read back.
                str = str & "(SELECT DBC_DIETTYPE FROM DIETBOOKINGMAST WHERE DB_SLNO =( SELECT max ( DB_SLNO ) FROM DIETBOOKINGMAST WHERE IP_NO ='" & SqlText(LsResult) & "' ) )DBC_DIETTYPE,"
                str = str & "(SELECT DB_SLNO FROM DIETBOOKINGMAST WHERE DB_SLNO =( SELECT max ( DB_SLNO ) FROM DIETBOOKINGMAST WHERE IP_NO ='" & SqlText(LsResult) & "' ) )DBC_SLNO,"
                str = str & "admnreason.RSC_DESC, admnreason.RSC_DESC, nurstation.nsc_desc, bed.bdc_no"
                str = str & "     FROM IPADMISS, admnreason,nurstation, bed, rmall"
                ' nvl(ipc_status, ' ') = ' ' accepts an admission whose status is null or a single
                ' space. Any other status value hides the admission even though the lookup found
                ' it.
                str = str & "     WHERE IPADMISS.IP_NO ='" & SqlText(LsResult) & "' AND NVL (IPADMISS.ipc_status, ' ') = ' '  AND admnreason.rs_code= IPADMISS.rs_code "
                ' Only the current bed allocation qualifies: it must be occupied by the patient
                ' ('P') and not yet released (RMC_RELESETYPE null). An admission without such an
                ' allocation returns no row.
                str = str & "    and rmall.ip_no = '" & SqlText(LsResult) & "' and RMC_OCCUPBY= 'P'"
                str = str & "    AND rmaLL.RMC_RELESETYPE IS NULL"
                str = str & "    AND rmall.bd_code = bed.bd_code"
                str = str & "   AND bed.ns_code = nurstation.ns_code"
                str = str & "   and rmall.ip_no= IPADMISS.IP_NO"
                cmd.CommandText = str
                Using dr = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
            End If

            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' load the diet type details based the search key.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function loadDiettype(Optional ByVal sFilter As String = "")
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT DT_CODE,DTC_DESC,DTN_TOTCALORIE FROM diettype  where dtc_status ='Y'"
            If sFilter.Trim.Length > 0 Then
                str = str & " And DTC_DESC like'%" & SqlText(sFilter.ToUpper) & "%'  "

            End If
            str = str & "  ORDER BY DTC_DESC  "
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' load the diet schedule type details based on the diet type slno.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function loadSupplytime(Optional ByVal sFilter As String = "", Optional ByVal diettype As String = "")
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT DC_CODE,DCC_DESC FROM dietcomp  where DT_CODE ='" & SqlText(diettype) & "'"
            If sFilter.Trim.Length > 0 Then
                str = str & " And DCC_DESC like'%" & SqlText(sFilter.ToUpper) & "%'  "

            End If
            str = str & "  ORDER BY DCC_DESC  "
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' F05071 get all the cans supply time details .
    ''' </summary>
    ''' <remarks></remarks>
    Public Function getAllSupplytime() As DataTable
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "  SELECT  CS_CODE, CSN_TIME, CSC_DESC  "
            str = str & " FROM cansupplytime  where CSC_STATUS ='Y' "
            str = str & "  ORDER BY CSC_DESC "
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' load the extra item details.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function loadExtraItem(Optional ByVal sFilter As String = "")
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT  FOODITEM.FI_CODE ,FOODITEM.FIC_DESC FIC_DESC,FOODITEM.FIC_GENRATE,FOODITEM.FIC_STAFFRATE,FOODITEM.FIC_STAFF2RATE,FOODITEM.FIC_STAFF3RATE  FROM FOODITEM  WHERE ( FOODITEM.FIC_STATUS = 'Y' )"
            If sFilter.Trim.Length > 0 Then
                str = str & " And FOODITEM.FIC_DESC like'%" & SqlText(sFilter.ToUpper) & "%'  "
            End If
            str = str & "  ORDER BY FOODITEM.FIC_DESC  "
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' checked the diet booking details available or not.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function checkdiatebookimg(ByVal _dietarydto As Dietarydto)
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT  COUNT (*) from dietbookingdetl, dietbookingmast  WHERE ip_no = '" & SqlText(_dietarydto.IP_NO) & "'"
            ' Builds one OR-group across the DTO's lines. For a P line at time T1 and a B line at
            ' time T2, the text becomes " And (( dbc_type = 'P' And cs_code = 'T1') Or ( dbc_type
            ' = 'B' And cs_code = 'T2'))". The final closing parenthesis is added below.
            For i = 0 To _dietarydto.dietbookingdt.Count - 1
                str = str & If(i = 0, " And ((", " Or (")
                str = str & "   dbc_type = '" & SqlText(_dietarydto.dietbookingdt(i).DBC_TYPE) & "'"
                str = str & " And cs_code = '" & SqlText(_dietarydto.dietbookingdt(i).CS_CODE) & "')"
            Next
            ' The closing parenthesis is added only when at least one line was written. With an
            ' empty list no type or time condition is added, so the count covers every
            ' non-cancelled line of the patient in the range.
            If _dietarydto.dietbookingdt.Count > 0 Then str = str & ")"
            str = str & " AND dietbookingdetl.DB_SLNO = dietbookingmast.DB_SLNO  AND dietbookingdetl.DBC_CANCEL = 'N'"
            ' Matches the master's DBD_DATE over whole days, from 00:00:00 of the DTO's DBD_DATE
            ' to 23:59:59 of its DBD_TODATE. Since saveorupdatedietbookmast stores booking dates
            ' at midnight, a booking is counted when its start day falls in the range, whatever
            ' its own end date.
            str = str & " AND dietbookingmast.DBD_DATE BETWEEN to_date('" & _dietarydto.DBD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            str = str & " AND  to_date('" & _dietarydto.DBD_TODATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' save or update the dietbooking details based on the button caption.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function saveorupdatedietbookmast(ByVal _dietarydto As Dietarydto, Optional ByVal status As String = "") As Boolean
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Dim slno As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            tran = conn.BeginTransaction()
            cmd.Transaction = tran
            ' The number is drawn from GEN_CANDIETBOOK_SLNO for the web server's current year and
            ' the DTO's MHCode before the branch is chosen, so the update path also calls the
            ' function. Only the insert path stores the result, and it is not handed back to the
            ' caller.
            str = "select GEN_CANDIETBOOK_SLNO (" & System.DateTime.Today.Year & ",'" & SqlText(_dietarydto.MHCode) & "') from dual"
            cmd.CommandText = str
            slno = cmd.ExecuteScalar()
            With _dietarydto
                If status = "Y" Then
                    ' The update rewrites PT_NO, US_CODE, IP_NO, OU_CODE, DBC_REMARKS and
                    ' DBC_DIETTYPE, and sets DB_SLNO to its own value. DBD_DATE, DBD_TODATE,
                    ' DBC_CANCEL and DMC_MHCODE keep their stored values.
                    str = "UPDATE DIETBOOKINGMAST SET PT_NO='" & SqlText(.PT_NO) & "',US_CODE='" & SqlText(.US_CODE) & "',IP_NO='" & SqlText(.IP_NO) & "',DB_SLNO='" & SqlText(.DB_SLNO) & "',OU_CODE='" & SqlText(.OU_CODE) & "',DBC_REMARKS='" & SqlText(.DBC_REMARKS) & "',DBC_DIETTYPE='" & SqlText(.DBC_DIETTYPE) & "'WHERE DB_SLNO='" & SqlText(.DB_SLNO) & "' "
                Else
                    str = " INSERT INTO DIETBOOKINGMAST ( "
                    str = str & "   PT_NO, DBD_DATE, DBD_TODATE, US_CODE, "
                    str = str & "   IP_NO, DB_SLNO, OU_CODE,DBC_CANCEL,DMC_MHCODE,DBC_DIETTYPE,DBC_REMARKS) VALUES ( "
                    str = str & "'" & SqlText(.PT_NO) & "' ,"
                    ' Only the day part of each date is sent, and the time fields of the mask are
                    ' left unfilled, so both DBD_DATE and DBD_TODATE are stored at midnight of
                    ' their day. The dashboard and clash queries rely on whole-day ranges that
                    ' include midnight.
                    str = str & "to_date('" & .DBD_DATE.ToString("dd/MM/yyyy ", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),to_date('" & .DBD_TODATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    str = str & "'" & SqlText(.US_CODE) & "', "
                    str = str & "'" & SqlText(.IP_NO) & "', "
                    str = str & "'" & SqlText(slno) & "', "
                    str = str & "'" & SqlText(.OU_CODE) & "', "
                    ' DBC_CANCEL comes from the DTO, so the caller sets the initial cancel state.
                    ' The dashboard queries treat both null and 'N' as not cancelled.
                    str = str & "'" & SqlText(.DBC_CANCEL) & "', "
                    str = str & "'" & SqlText(.MHCode) & "', "
                    str = str & "'" & SqlText(.DBC_DIETTYPE) & "', "
                    str = str & "'" & SqlText(.DBC_REMARKS) & "' "
                    str = str + ")"
                End If
                cmd.CommandText = str
                cmd.ExecuteNonQuery()
            End With
            tran.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' save or update the clinical myung choice details. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function saveorupdatedietdetl(ByVal _dietarydto As Dietarydto) As Boolean
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim LsResult As String
        Dim str As String = ""
        Dim str1 As String = ""
        LsResult = ""
        Dim slno As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            tran = conn.BeginTransaction()
            cmd.Transaction = tran
            str = "select GEN_CANDIETBOOK_SLNO (2015,'" & SqlText(_dietarydto.MHCode) & "') from dual"
            cmd.CommandText = str
            slno = cmd.ExecuteScalar()
            With _dietarydto
                ' The delete is keyed on the master DTO's DB_SLNO, while each insert writes the
                ' line's own DB_SLNO. Every line must therefore carry the master's number for the
                ' replacement to stay within one booking.
                str1 = "delete from DIETBOOKINGDETL where DB_SLNO='" & SqlText(.DB_SLNO) & "'"
                cmd.CommandText = str1
                Dim delCount As Integer
                delCount = cmd.ExecuteNonQuery()
                If Not .dietbookingdt Is Nothing AndAlso .dietbookingdt.Count > 0 Then
                    For i = 0 To .dietbookingdt.Count - 1
                        str = " INSERT INTO DIETBOOKINGDETL ( "
                        str = str & "   DBC_TYPE, DT_CODE, CS_CODE, DB_FICODE, "
                        str = str & "   DBN_QTY, DBN_ORDER,DB_SLNO, DBC_CANCEL,DDC_MHCODE,DBC_CHARGEABLE) VALUES ( "
                        str = str & "'" & SqlText(.dietbookingdt(i).DBC_TYPE) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DT_CODE) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).CS_CODE) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DB_FICODE) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DBN_QTY) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DBN_ORDER) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DB_SLNO) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DBC_CANCEL) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DDC_MHCODE) & "', "
                        str = str & "'" & SqlText(.dietbookingdt(i).DBC_CHARGEABLE) & "' "
                        str = str + ")"
                        cmd.CommandText = str
                        Dim instCount As Integer
                        instCount = cmd.ExecuteNonQuery()
                    Next
                End If
            End With
            tran.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' load the particular inpstient previous diet booking details based on the search key.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function loadPreviousdiatary(ByVal Optional slno As String = "")
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""
        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            str = "SELECT DECODE(DBC_TYPE,'P','Patient', 'B','By Stander') DBC_TYPE,DT_CODE,CS_CODE,DB_FICODE,DBN_QTY,DBC_CANCEL,DBN_ORDER,DB_SLNO, dbd_canceldate,nvl(DBC_BILLED,'N') DBC_BILLED ,DDC_MHCODE,DBC_CHARGEABLE FROM  dietbookingdetl where db_slno='" & SqlText(slno) & "'"
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetch Basic Patient Details based on search key.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetInPatientList(Optional ByVal OutletCode As String = "", Optional ByVal NSCode As String = "", Optional ByVal ShowDischargedPatient As Boolean = False, Optional ByVal DischargeTimeLaps As DateTime = Nothing) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim oDataTable As New DataTable
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            LsResult = ""
            LsResult = LsResult & "  SELECT IPADMISS.IP_NO,    "
            LsResult = LsResult & "         IPADMISS.IPD_DATE,    "
            LsResult = LsResult & "         IPADMISS.PT_NO pt_no,    "
            LsResult = LsResult & "       initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) PatientName ,  "
            LsResult = LsResult & "            patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            LsResult = LsResult & "            rmall.bd_code, "
            LsResult = LsResult & "            ipadmiss.do_Code, "
            LsResult = LsResult & "            trim(bed.bdc_no) BedNo, "
            LsResult = LsResult & "            initcap(doctor.doc_name) DoctorName, "
            LsResult = LsResult & "            initcap(admnreason.rsc_desc) Reason,admnreason.rs_code, "
            LsResult = LsResult & "            ipadmiss.sa_code,nvl(IPC_DICREQSTATUS,'N') IsDischargeReq, "
            LsResult = LsResult & "            nvl(ptc_precautionalert,'N') IsPrecautionAlert,ipadmiss.PTN_DAYAGE, ipadmiss.PTN_MONTHAGE, ipadmiss.PTN_YEARAGE,Patient.PTC_SEX, "
            ' InfectStatus reads pat_dis_status for the patient. It is 'CN' when the CN row's
            ' status is 'Y'; otherwise 'VL' when the VL row's status is 'Y'; 'N' when that status
            ' is 'N' or missing; and null for any other VL status. CN wins when both are set, and
            ' each subquery must return at most one row per patient and type.
            LsResult = LsResult & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
            ' Discdate is the discharge day as dd/MM/yyyy text, null for patients not yet
            ' discharged.
            LsResult = LsResult & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,to_char(ipd_disc,'dd/MM/yyyy') as Discdate,initcap(NSC_DESC) NSC_DESC "
            LsResult = LsResult & "    FROM IPADMISS,patient,           "
            LsResult = LsResult & "            doctor, "
            LsResult = LsResult & "            admnreason, "
            LsResult = LsResult & "            rmall, "
            LsResult = LsResult & "            bed, nurstation,Salutation "
            LsResult = LsResult & "    where    patient.pt_no =ipadmiss.pt_no and         "
            LsResult = LsResult & "                ipadmiss.ip_no = rmall.ip_no and  "
            LsResult = LsResult & "            ipadmiss.do_code = doctor.do_code and "
            LsResult = LsResult & "            ipadmiss.rs_code = admnreason.rs_code and "
            LsResult = LsResult & "             nurstation.NSC_STATUS = 'Y' and "
            LsResult = LsResult & "            rmall.bd_code = bed.bd_code and "
            LsResult = LsResult & "            bed.ns_code = nurstation.ns_Code and "
            ' Each optional condition ends with "and ", as do the discharge branches below. The
            ' fixed rmall.rmc_occupby test that follows therefore always completes the WHERE
            ' clause.
            If OutletCode.Length > 0 Then
                LsResult = LsResult & "            nurstation.ou_code = '" & SqlText(OutletCode) & "'  and "
            End If
            If NSCode.Length > 0 Then
                ' NSCode is a comma-separated list. SqlText escapes quotes first, then each comma
                ' becomes ',' so N1,N2 turns into IN('N1','N2'). Spaces are kept, so "N1, N2"
                ' produces ' N2' with a leading space.
                NSCode = SqlText(NSCode).Replace(",", "','")
                LsResult = LsResult & "            nurstation.ns_code IN('" & NSCode & "')  and "
            End If
            ' With ShowDischargedPatient, the clause becomes (still admitted and bed not released)
            ' OR (discharged within a window). Without it, only still-admitted patients with an
            ' unreleased bed are listed.
            If ShowDischargedPatient Then
                LsResult = LsResult & "  (( IPADMISS.IPC_STATUS IS NULL  AND rmall.rmc_relesetype IS NULL) or"
                ' A DischargeTimeLaps left at its default compares equal to Nothing and takes the
                ' else branch. Otherwise the window runs from DischargeTimeLaps to one hour after
                ' now, sent in 12-hour form with a marker: 14:30:00 is written as 02:30:00 PM and
                ' read by the 'hh:mi:ss am' mask, which accepts either marker.
                If DischargeTimeLaps <> Nothing Then
                    LsResult = LsResult & "  (ipd_disc between to_date('" & DischargeTimeLaps.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am') "
                    LsResult = LsResult & " and to_date('" & DateTime.Now.AddHours(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am')) ) and"
                Else
                    ' Without a start time, the window covers every discharge from midnight of the
                    ' web server's today onward, because the date-only string is read as the start
                    ' of that day.
                    LsResult = LsResult & "  ipd_disc >= to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) and "
                End If
            Else
                LsResult = LsResult & "            IPADMISS.IPC_STATUS is null  and   "
                LsResult = LsResult & "            rmall.rmc_relesetype is null and  "
            End If

            LsResult = LsResult & "            rmall.rmc_occupby = 'P' "
            ' Scopes the list to the session HoCode through the admission's IPC_MHCODE.
            LsResult = LsResult & "        And   IPADMISS.IPC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "' "
            LsResult = LsResult & "            and patient.SA_CODE=Salutation.sa_code(+) and SALUTATION.SAC_STATUS = 'Y'"
            LsResult = LsResult & " ORDER BY IPD_DATE"
            cmd.CommandText = LsResult
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Nursing Station Details based on HoCode
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LoadNS()
        Dim cn As Object
        Dim appSetting As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim str As String = ""

        LsResult = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The session key is spelled 'hocode' here and 'hoCode' or 'HoCode' elsewhere. ASP.NET
            ' session keys are not case-sensitive, so all these spellings read the same entry.
            str = "select NSC_DESC, NSC_ALIAS, NS_CODE, OU_CODE " & _
                  " from nurstation " & _
                  " where nurstation.NSC_STATUS = 'Y' and NSC_MHCODE='" & SqlText(HttpContext.Current.Session("hocode")) & "' order by NSC_DESC"
            cmd.CommandText = str
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            cn = dt
            Return cn
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Parameters to perform autoschedule and other reviewer level options
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LoadParameters() As DataTable
        Dim oDataTable As New DataTable
        Dim sSQL As String
        Dim cn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim AS_AppSetting As New AppSettings
        sSQL = ""
        Try
            cn.ConnectionString = AS_AppSetting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' nvl supplies defaults for four flags only. DPC_PTDIETCHARGEWITHROOM and
            ' DPC_ExtraFoodWithoutMap default to 'N', and DPC_PTEXTRAITEMDEFCHARGABLE and
            ' DPC_MODIFYCHARGEABLE default to 'Y'. The other flags come back as stored and may be
            ' null.
            sSQL = " SELECT DPC_AUTOAPPROVAL,DPC_AUTODIETSCHEDULE,NVL(DPC_PTDIETCHARGEWITHROOM,'N') DPC_PTDIETCHARGEWITHROOM,DPC_DIETARYLINK_PASTRY,DPC_BYSTANDERDIETNPO,"
            sSQL = sSQL & " DPC_APPROVALWITHOUTDIETGROUP,NVL(DPC_PTEXTRAITEMDEFCHARGABLE,'Y') DPC_PTEXTRAITEMDEFCHARGABLE,nvl(DPC_ExtraFoodWithoutMap,'N') DPC_ExtraFoodWithoutMap,"
            sSQL = sSQL & " nvl(DPC_MODIFYCHARGEABLE,'Y') DPC_MODIFYCHARGEABLE from DIETPARAM where DPC_MHCODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            cmd.CommandText = sSQL
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            AS_AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Save Newly created dietary parameters
    ''' </summary>
    ''' <param name="_DTSetting">Pass DtTransDTO object as Parameter </param>
    ''' <remarks></remarks>
    Public Function SaveParameters(ByVal _DTSetting As Dietarydto) As Boolean
        Dim cn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim AS_AppSetting As New AppSettings
        Dim sSql As String = ""
        Dim sGeneratedField As String
        Dim iField As Integer = 0
        sGeneratedField = ""
        Try
            cn.ConnectionString = AS_AppSetting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            tran = cn.BeginTransaction()
            cmd.Transaction = tran
            ' DPC_PTEXTRAITEMDEFCHARGABLE and DPC_MODIFYCHARGEABLE are not written here, so
            ' LoadParameters reports them through its nvl default of 'Y'.
            sSql = " INSERT INTO DIETPARAM (DPC_AUTOAPPROVAL,DPC_MHCODE,DPC_AUTODIETSCHEDULE,DPC_PTDIETCHARGEWITHROOM,DPC_DIETARYLINK_PASTRY,DPC_BYSTANDERDIETNPO,DPC_APPROVALWITHOUTDIETGROUP,DPC_ExtraFoodWithoutMap)"
            sSql = sSql & "     VALUES ('" & SqlText(_DTSetting.DPC_AUTOAPPROVAL) & "', "
            sSql = sSql & "             '" & SqlText(HttpContext.Current.Session("hoCode")) & "',"
            sSql = sSql & "             '" & SqlText(_DTSetting.DPC_AUTODIETSCHEDULE) & "', "
            sSql = sSql & "             '" & SqlText(_DTSetting.DPC_PTDIETCHARGEWITHROOM) & "',"
            sSql = sSql & "             '" & SqlText(_DTSetting.DPC_DIETARYLINK_PASTRY) & "', "
            sSql = sSql & "             '" & SqlText(_DTSetting.DPC_BYSTANDERDIETNPO) & "',"
            sSql = sSql & " '" & SqlText(_DTSetting.DPC_APPROVALWITHOUTDIETGROUP) & "','" & SqlText(_DTSetting.DPC_ExtraFoodWithoutMap) & "'  ) "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            ' DPC_AUTODIETSCHEDULE and DPC_DIETARYLINK_PASTRY are mirrored into HOSPITAL, and
            ' DPC_PTDIETCHARGEWITHROOM into MULTIHOSPITAL below, both keyed by the session hoCode.
            ' All three statements share one commit, so the copies are committed together with the
            ' DIETPARAM row.
            sSql = " UPDATE HOSPITAL SET HOC_AUTODIETSCHEDULE='" & SqlText(_DTSetting.DPC_AUTODIETSCHEDULE) & "',HOC_DIETARYLINK_PASTRY ='" & SqlText(_DTSetting.DPC_DIETARYLINK_PASTRY) & "'  WHERE HO_CODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            sSql = " UPDATE MULTIHOSPITAL SET MHC_PTDIETCHARGEWITHROOM ='" & SqlText(_DTSetting.DPC_PTDIETCHARGEWITHROOM) & "' WHERE MH_CODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            AS_AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Update the dietary parameters
    ''' </summary>
    ''' <param name="_DTSetting">Pass DtTransDTO object as parameter</param>
    ''' <remarks></remarks>
    Public Function UpdateParameters(ByVal _DTSetting As Dietarydto) As Boolean
        Dim cn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim AS_AppSetting As New AppSettings
        Dim sSql As String = ""
        Dim sGeneratedField As String
        Dim iField As Integer = 0
        sGeneratedField = ""
        Try
            cn.ConnectionString = AS_AppSetting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            tran = cn.BeginTransaction()
            cmd.Transaction = tran
            ' DPC_MHCODE is set to the same session value used in the WHERE clause, so the row
            ' keeps its hospital code. DPC_PTEXTRAITEMDEFCHARGABLE and DPC_MODIFYCHARGEABLE are
            ' left as stored.
            sSql = " UPDATE DIETPARAM SET DPC_AUTOAPPROVAL='" & SqlText(_DTSetting.DPC_AUTOAPPROVAL) & "' ,DPC_MHCODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "',DPC_AUTODIETSCHEDULE='" & SqlText(_DTSetting.DPC_AUTODIETSCHEDULE) & "',"
            sSql = sSql & "DPC_PTDIETCHARGEWITHROOM='" & SqlText(_DTSetting.DPC_PTDIETCHARGEWITHROOM) & "',DPC_DIETARYLINK_PASTRY='" & SqlText(_DTSetting.DPC_DIETARYLINK_PASTRY) & "',"
            sSql = sSql & "DPC_BYSTANDERDIETNPO='" & SqlText(_DTSetting.DPC_BYSTANDERDIETNPO) & "',DPC_APPROVALWITHOUTDIETGROUP='" & SqlText(_DTSetting.DPC_APPROVALWITHOUTDIETGROUP) & "',"
            sSql = sSql & "DPC_ExtraFoodWithoutMap='" & SqlText(_DTSetting.DPC_ExtraFoodWithoutMap) & "' WHERE DPC_MHCODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "'"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            sSql = " UPDATE HOSPITAL SET HOC_AUTODIETSCHEDULE='" & SqlText(_DTSetting.DPC_AUTODIETSCHEDULE) & "',HOC_DIETARYLINK_PASTRY ='" & SqlText(_DTSetting.DPC_DIETARYLINK_PASTRY) & "'  WHERE HO_CODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            sSql = " UPDATE MULTIHOSPITAL SET MHC_PTDIETCHARGEWITHROOM ='" & SqlText(_DTSetting.DPC_PTDIETCHARGEWITHROOM) & "' WHERE MH_CODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            AS_AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetch the Outlets assigned to the particular user.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetOutlets(Optional Searchval As String = "", Optional ByVal Type As String = "", Optional ByVal Cmodule As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim oDataTable As New DataTable
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            LsResult = ""
            LsResult = LsResult & " SELECT A.OU_CODE, "
            LsResult = LsResult & "         A.OUC_DESC, "
            LsResult = LsResult & "         A.OUC_ALIAS, "
            LsResult = LsResult & "         A.OUC_STATUS, "
            LsResult = LsResult & "         A.OUC_STOCK, "
            LsResult = LsResult & "         A.oun_amount "
            LsResult = LsResult & "    FROM Outlet A,ASSIGN_OUTLET "
            LsResult = LsResult & "   WHERE     A.OUC_STATUS = '" & "Y" & "' "
            LsResult = LsResult & "         AND A.OUC_OUTLET = 'Y' "
            LsResult = LsResult & "         AND A.OUC_TYPE = 'D' "
            LsResult = LsResult & "         AND A.OU_CODE=ASSIGN_OUTLET.OU_CODE "
            LsResult = LsResult & "         AND ASSIGN_OUTLET.US_CODE='" & SqlText(HttpContext.Current.Session("UserCode")) & "' "
            LsResult = LsResult & "         AND ASSIGN_OUTLET.OUC_CMODULE='" & SqlText(Cmodule) & "'"
            LsResult = LsResult & " ORDER BY A.OUC_DESC "
            cmd.CommandText = LsResult
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetch the Bed Details based on the NS_CODE
    ''' </summary>
    ''' <param name="NSCode">Pass the NSCode as parameter</param>
    ''' <remarks></remarks>
    Public Function GetBedStatus(ByVal Optional NSCode As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim oDataTable As New DataTable
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            LsResult = ""
            LsResult = " SELECT BED.BD_CODE,BED.BDC_NO,  "
            ' BDC_OCCUP is passed through when the occupant count BDN_OCCNO is null, 0 or 1, and
            ' replaced by 'M' for any other count. A bed with BDN_OCCNO 2 therefore reports 'M'.
            LsResult = LsResult & "DECODE(NVL(BED.BDN_OCCNO,0),1,BED.BDC_OCCUP,0,BED.BDC_OCCUP,'M')BDC_OCCUP, "
            LsResult = LsResult & "  BED.NS_CODE,NURSTATION.OU_CODE,RTC_DESC ,BED.RT_CODE ,BED.BDN_OCCNO, "
            LsResult = LsResult & "rgbcolor.rgn_value1, rgbcolor.rgn_value2, rgbcolor.rgn_value3 "
            LsResult = LsResult & "    FROM BED,NURSTATION,roomtype,rgbcolor  "
            LsResult = LsResult & "   WHERE BED.NS_CODE=NURSTATION.NS_CODE "
            If NSCode.Length > 0 Then
                NSCode = SqlText(NSCode).Replace(",", "','")
                LsResult = LsResult & "      and      nurstation.ns_code IN('" & NSCode & "') "
            End If
            LsResult = LsResult & "  AND BED.BDC_STATUS = 'Y' and BED.RT_CODE = roomtype.rt_code and "
            ' rgbcolor is outer-joined, so a room type without a colour row still returns its
            ' beds, with null rgn_value columns.
            LsResult = LsResult & "roomtype.rg_code = rgbcolor.rg_code(+) and NURSTATION.NSC_MHCODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            LsResult = LsResult & "ORDER BY BED.BDC_NO "
            cmd.CommandText = LsResult
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns CNN_EDITRATE of the canteen whose ou_code equals CuCode, or an empty table when no
    ''' canteen has that code. Returns Nothing after a logged error.
    ''' </summary>
    Public Function LoadParamCanteen(ByVal CuCode As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim LsResult As String
        Dim oDataTable As New DataTable
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            LsResult = "Select CNN_EDITRATE from canteen where ou_code='" & SqlText(CuCode) & "' "
            cmd.CommandText = LsResult
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard Details
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LoadTodayDietBooking() As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = "select count(DBC_DIETTYPE) cnt,DBC_DIETTYPE  " & _
                      " from DIETBOOKINGMAST "
            ' The range is the web server's today, from 00:00:00 to 23:59:59, written in the
            ' invariant dd/MM/yyyy form that the to_date mask expects.
            sSQLStr = sSQLStr & " where DBD_DATE between to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sSQLStr = sSQLStr & " and to_date('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQLStr = sSQLStr & " and nvl(DBC_CANCEl,'N')='N' " & " and DMC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            sSQLStr = sSQLStr & "group by  DBC_DIETTYPE"
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard chart 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DietBookingChart(ByVal Type As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = "SELECT count(DIETBOOKINGDETL.cs_code) cnt,csc_desc from DIETBOOKINGDETL, DIETBOOKINGMAST, cansupplytime "
            sSQLStr = sSQLStr & " WHERE DIETBOOKINGMAST.DB_slno = DIETBOOKINGDETL.DB_slno And cansupplytime.cs_code = DIETBOOKINGDETL.cs_code And"
            ' With any other Type, the WHERE clause ends in "And" immediately followed by " and
            ' nvl(...)". The statement then fails, the error is logged and Nothing is returned.
            If Type = "YESTER" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.AddDays(-1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "WEEKLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "MONTHLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Only the master's DBC_CANCEL is tested, so detail lines are counted whatever their
            ' own DBC_CANCEL value.
            sSQLStr = sSQLStr & " and nvl(DIETBOOKINGMAST.DBC_CANCEl,'N')='N' " & " and DMC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "' group by DIETBOOKINGDETL.cs_code,csc_desc order by cnt desc"
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard chart Cancellation
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DietBookingCancelChart(ByVal Type As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = "Select * from (SELECT count(DIETBOOKINGDETL.DT_CODE) cnt,DTC_DESC from DIETBOOKINGDETL, DIETBOOKINGMAST, diettype "
            sSQLStr = sSQLStr & " WHERE DIETBOOKINGMAST.DB_slno = DIETBOOKINGDETL.DB_slno And diettype.DT_CODE = DIETBOOKINGDETL.DT_CODE And"
            If Type = "TODAY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "WEEKLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "MONTHLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The grouping and ordering run inside the inner query, and rownum<11 is applied
            ' outside it, because rownum is assigned before ORDER BY. Filtering in the same query
            ' would keep ten arbitrary groups rather than the ten largest.
            sSQLStr = sSQLStr & " and nvl(DIETBOOKINGMAST.DBC_CANCEl,'N')='N' " & " and DMC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "' group by DIETBOOKINGDETL.DT_CODE,DTC_DESC order by cnt desc)  where rownum<11 "
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard chart 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DietBookingVsCancelChart(ByVal Type As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = " select * from ( SELECT COUNT (DIETBOOKINGMAST.DB_SLNO) cnt,department.DP_CODE,DPC_DESC"
            sSQLStr = sSQLStr & " FROM  DIETBOOKINGMAST, Department, ipadmiss, doctor, speciality "
            ' All joins are inner, so a booking whose admission, doctor, speciality or department
            ' row is missing drops out of the counts.
            sSQLStr = sSQLStr & " WHERE "
            sSQLStr = sSQLStr & " ipadmiss.ip_no=DIETBOOKINGMAST.IP_no"
            sSQLStr = sSQLStr & " and ipadmiss.do_code=doctor.do_code"
            sSQLStr = sSQLStr & " and doctor.sp_code=speciality.sp_code"
            sSQLStr = sSQLStr & " and speciality.dp_code=department.dp_code AND "
            If Type = "TODAY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "WEEKLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "MONTHLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            sSQLStr = sSQLStr & " and DMC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "' GROUP BY  DPC_DESC,department.DP_CODE ORDER BY cnt DESC )  where rownum<6"
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard chart 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DietApprovalChart(ByVal Type As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = "select count(pt_no) cnt,nvl(DBC_Approval,'N') DBC_Approval from DIETBOOKINGMAST where "
            If Type = "TODAY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "WEEKLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "MONTHLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            sSQLStr = sSQLStr & " and nvl(DBC_CANCEl,'N')='N'" & " and DMC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            sSQLStr = sSQLStr & " group by  DBC_Approval"
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard chart Approval Detl
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DietApprovalChartDetl(ByVal Type As String) As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = "  SELECT DIETBOOKINGDETL.DB_slno,DBC_BILLED FROM DIETBOOKINGDETL, DIETBOOKINGMAST  where DIETBOOKINGMAST.DB_slno = DIETBOOKINGDETL.DB_slno And "
            If Type = "TODAY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "WEEKLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            ElseIf Type = "MONTHLY" Then
                sSQLStr = sSQLStr & " DBD_DATE BETWEEN TO_DATE ('" & DateTime.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The nested NOT IN removes a booking when every one of its lines has DBC_BILLED =
            ' 'N'. A single line with 'Y' or null places the booking in the innermost set, which
            ' keeps it. For example, lines N and N drop the booking, while lines N and Y keep it
            ' and return two rows, one for each value.
            sSQLStr = sSQLStr & " and DIETBOOKINGDETL.DB_slno not in " & _
                " (SELECT DB_SLNO FROM DIETBOOKINGDETL WHERE NVL (DBC_BILLED, 'N') = 'N' and " & _
                " DB_SLNO NOT IN (SELECT DB_SLNO  FROM DIETBOOKINGDETL WHERE NVL (DBC_BILLED, 'Y') = 'Y') )"
            sSQLStr = sSQLStr & " and nvl(DIETBOOKINGMAST.DBC_CANCEl,'N')='N'" & " and DMC_MHCODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            sSQLStr = sSQLStr & " group by DIETBOOKINGDETL.DB_slno,DBC_BILLED"
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get Today Dashboard chart 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LoadDailyDietChart() As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = "select DDC_DESCRIPTION  from DAILYDIET order by DDC_DESCRIPTION "
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Get the counseling requests
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetCounselingList(DoCode As String, ByVal reqType As String, Optional ByVal CounslDate As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd = New OleDbCommand()
        Dim oDataTable As New DataTable
        Dim sSQLStr As String = ""
        Dim str As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = appSetting.GetClinicalUser()
            cmd.Connection = conn
            sSQLStr = " SELECT * "
            sSQLStr = sSQLStr & "  FROM (SELECT VISITREQMAST.VRQ_SLNO, "
            sSQLStr = sSQLStr & "               (VISITREQMAST.VRD_DATE) VRD_DATE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.PT_NO, "
            sSQLStr = sSQLStr & "               initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' ||PATIENT.PTC_PTNAME)PTC_PTNAME,"
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_REQIPNO,"
            sSQLStr = sSQLStr & "               VISITREQMAST.do_code, "
            sSQLStr = sSQLStr & "               SALUTATION.SAC_ALIAS, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_REQBY, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_REMARKS, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRD_VISITDATE VRD_VISITDATE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VSC_TYPE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_CANCEL, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_CLOSE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VSC_SLNO, "
            sSQLStr = sSQLStr & "               VISITREQMAST.US_CODE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_CLOSEDUSCODE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRD_CLOSEDDATE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VSC_OBSTATUS, "
            sSQLStr = sSQLStr & "               initcap(d1.DOC_NAME) RefferedBy, "
            sSQLStr = sSQLStr & "               initcap(d2.DOC_NAME) RefferedTo "
            sSQLStr = sSQLStr & "          FROM VISITREQMAST, "
            sSQLStr = sSQLStr & "               PATIENT, "
            sSQLStr = sSQLStr & "               DOCTOR d1, "
            sSQLStr = sSQLStr & "               DOCTOR d2, "
            sSQLStr = sSQLStr & "               SALUTATION "
            sSQLStr = sSQLStr & "         WHERE     VISITREQMAST.PT_NO = PATIENT.PT_NO "
            sSQLStr = sSQLStr & "               AND (VISITREQMAST.VSC_TYPE = 'D') "
            sSQLStr = sSQLStr & "               AND VISITREQMAST.VRC_MHCODE = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            ' First branch covers type 'D' requests that are not cancelled. reqType 'Reqst' keeps
            ' only open requests (VRC_CLOSE null), 'Convtd' only closed ones, and any other value
            ' keeps both.
            If reqType = "Reqst" Then
                sSQLStr = sSQLStr & "               AND VISITREQMAST.VRC_CLOSE IS NULL "
            ElseIf reqType = "Convtd" Then
                sSQLStr = sSQLStr & "               AND VISITREQMAST.VRC_CLOSE IS NOT NULL "
            End If
            sSQLStr = sSQLStr & "            AND VISITREQMAST.VRC_CANCEL IS NULL "
            ' RefferedBy is the name of the request's own DO_CODE doctor (d1), and RefferedTo that
            ' of the VRC_REQBY doctor (d2). d2 is outer-joined, so a request without VRC_REQBY
            ' still appears with a null RefferedTo.
            sSQLStr = sSQLStr & "            AND VISITREQMAST.DO_CODE = d1.DO_CODE "
            sSQLStr = sSQLStr & "            AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            sSQLStr = sSQLStr & "            AND VISITREQMAST.VRC_REQBY = d2.DO_CODE(+) "
            sSQLStr = sSQLStr & "            AND VISITREQMAST.DO_CODE='" & SqlText(DoCode) & "'"
            If CounslDate <> "" Then
                ' CounslDate is text expected in dd/MM/yyyy form and is inserted as is, with the
                ' day's first and last second appended. It must fit the to_date mask exactly;
                ' otherwise the query fails and Nothing is returned.
                sSQLStr = sSQLStr & " AND VISITREQMAST.VRD_DATE BETWEEN TO_DATE ('" & SqlText(CounslDate) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & SqlText(CounslDate) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            sSQLStr = sSQLStr & "        UNION ALL "
            sSQLStr = sSQLStr & "        SELECT VISITREQMAST.VRQ_SLNO, "
            sSQLStr = sSQLStr & "              (VISITREQMAST.VRD_DATE), "
            sSQLStr = sSQLStr & "               VISITREQMAST.PT_NO, "
            sSQLStr = sSQLStr & "               initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' ||PATIENT.PTC_PTNAME)PTC_PTNAME,"
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_REQIPNO,"
            sSQLStr = sSQLStr & "               VISITREQMAST.do_code, "
            sSQLStr = sSQLStr & "               SALUTATION.SAC_ALIAS, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_REQBY, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_REMARKS, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRD_VISITDATE VRD_VISITDATE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VSC_TYPE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_CANCEL, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_CLOSE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VSC_SLNO, "
            sSQLStr = sSQLStr & "               VISITREQMAST.US_CODE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRC_CLOSEDUSCODE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VRD_CLOSEDDATE, "
            sSQLStr = sSQLStr & "               VISITREQMAST.VSC_OBSTATUS, "
            sSQLStr = sSQLStr & "               initcap(d1.DOC_NAME) RefferedBy, "
            sSQLStr = sSQLStr & "               initcap(d2.DOC_NAME) RefferedTo "
            sSQLStr = sSQLStr & "          FROM VISITREQMAST, "
            sSQLStr = sSQLStr & "               PATIENT, "
            sSQLStr = sSQLStr & "               obregistration, "
            sSQLStr = sSQLStr & "               DOCTOR d1, "
            sSQLStr = sSQLStr & "               DOCTOR d2, "
            sSQLStr = sSQLStr & "               SALUTATION "
            sSQLStr = sSQLStr & "         WHERE     VISITREQMAST.PT_NO = PATIENT.PT_NO "
            ' Second branch covers type 'P' requests linked to a non-cancelled OBREGISTRATION row
            ' with status 'B'. reqType and CounslDate are applied in this branch as shown, with no
            ' VRC_CLOSE test.
            sSQLStr = sSQLStr & "               AND VISITREQMAST.VRQ_SLNO = OBREGISTRATION.VRQ_SLNO "
            sSQLStr = sSQLStr & "               AND (OBREGISTRATION.OBC_STATUS = 'B') "
            sSQLStr = sSQLStr & "               AND (VISITREQMAST.VSC_TYPE = 'P') "
            sSQLStr = sSQLStr & "               AND VISITREQMAST.VRC_MHCODE = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
            sSQLStr = sSQLStr & "               AND OBREGISTRATION.OBC_CANCEL IS NULL "
            sSQLStr = sSQLStr & "               AND VISITREQMAST.DO_CODE = d1.DO_CODE "
            sSQLStr = sSQLStr & "               AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            sSQLStr = sSQLStr & "               AND VISITREQMAST.DO_CODE='" & SqlText(DoCode) & "'"
            If CounslDate <> "" Then
                sSQLStr = sSQLStr & " AND VISITREQMAST.VRD_DATE BETWEEN TO_DATE ('" & SqlText(CounslDate) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sSQLStr = sSQLStr & " AND TO_DATE ('" & SqlText(CounslDate) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            sSQLStr = sSQLStr & "               AND VISITREQMAST.VRC_REQBY = d2.DO_CODE(+)) CounselReqst " _
                & " where CounselReqst.VSC_TYPE = 'D'"
            ' The ordering applies to the combined rows and uses the first branch's column name
            ' VRD_DATE.
            sSQLStr = sSQLStr & "               order by VRD_DATE asc"
            cmd.CommandText = sSQLStr
            Using dr = cmd.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            conn.Close()
            Return oDataTable
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
