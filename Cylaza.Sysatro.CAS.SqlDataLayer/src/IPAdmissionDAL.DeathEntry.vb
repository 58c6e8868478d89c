' Reads, searches and deletes death-registration records and their ICD diagnosis codes in an
' Oracle database over OLE DB, and reads two IPPARAM settings. Each method opens its own
' connection from AppSettings, builds its SQL by string concatenation with single quotes doubled,
' and disposes the command and connection in Finally, so calls share no state and can run in any
' order. Admission rows from IPADMISS and ICD category and code searches supply the values for an
' entry, saved entries are reloaded or listed from DEATHREGMAST and DEATHICDS, and
' DeleteDeathEntry removes an entry inside one transaction. Most lookups log a failure and return
' Nothing, while GetDuplicateRegNo rethrows and DeleteDeathEntry returns False. With Option Strict
' Off, the ExecuteScalar results are assigned to Integer and String without explicit casts.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IPAdmissionDAL

     ''' <summary>
     ''' Returns every admission of patient Ptn, newest IPD_DATE first, with bed, nurse station,
     ''' doctor and salutation joined in. The result is an empty table when nothing matches and
     ''' Nothing on any failure.
     ''' </summary>
     Public Function Getdata(ByVal Ptn As String, Optional ByVal sFrom As String = "") As DataTable
        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            SQL = "    "
            SQL = SQL + "SELECT IPADMISS.PTC_PTNAME,  "
            SQL = SQL + "       IPADMISS.PTC_LOADD1,  "
            SQL = SQL + "       IPADMISS.PTC_LOADD2,  "
            SQL = SQL + "       IPADMISS.PTC_LOADD3,  "
            SQL = SQL + "       IPADMISS.PTC_LOADD4,  "
            ' DECODE turns the stored code into a label, so 'T' becomes 'Transgender', and any
            ' code not listed, such as 'X', becomes 'Other'.
            SQL = SQL + "       DECODE (IPADMISS.PTC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other','Other') PTC_SEX,  "

            SQL = SQL + "       IPADMISS.RE_CODE,  "
            SQL = SQL + "       IPADMISS.PTC_RELATION,  "
            SQL = SQL + "       IPADMISS.PTN_DAYAGE,  "
            SQL = SQL + "       IPADMISS.PTN_MONTHAGE,  "
            SQL = SQL + "       IPADMISS.PTN_YEARAGE,  "
            SQL = SQL + "       IPADMISS.SA_CODE,  "
            SQL = SQL + "       IPADMISS.do_code,  "
            SQL = SQL + "       IPADMISS.Ip_no,  "
            SQL = SQL + "       IPADMISS.bd_code,  "
            SQL = SQL + "       ipd_date,  "
            SQL = SQL + "       BED.ns_code,  "
            SQL = SQL + "       BED.BDC_NO,  "
            SQL = SQL + "       nsc_desc,  "
            SQL = SQL + "       DOCTOR.DOC_NAME, "
            SQL = SQL + "       SALUTATION.SAC_ALIAS "
            SQL = SQL + "  FROM IPADMISS,  "
            SQL = SQL + "       BED,  "
            SQL = SQL + "       nurstation,  "
            SQL = SQL + "       DOCTOR,SALUTATION "
            ' Doubling each single quote keeps the patient number inside its SQL literal, so a
            ' value like O'Neil is sent as 'O''Neil'.
            SQL = SQL + " WHERE     IPADMISS.PT_NO = '" + Replace(Ptn, "'", "''") + "' "
            SQL = SQL + "       AND IPADMISS.IP_NO = IPADMISS.Ip_no  "
            ' The (+) outer joins keep an admission that has no bed or nurse station, and those
            ' columns come back null. DOCTOR and SALUTATION are inner joins, so an admission
            ' without a matching doctor or salutation is left out.
            SQL = SQL + "       AND BED.BD_CODE(+) = IPADMISS.BD_CODE  "
            SQL = SQL + "       AND NURSTATION.NS_CODE(+) = BED.NS_CODE  "
            SQL = SQL + "       AND IPADMISS.DO_CODE = DOCTOR.DO_CODE  "
            ' With sFrom "DE", only admissions whose Ipd_Disc is null are listed. Any other value,
            ' including the default "", lists them all.
            If sFrom = "DE" Then
                SQL = SQL + " And Ipadmiss.Ipd_Disc Is Null "
            End If
            SQL = SQL + "       AND IPADMISS.SA_CODE=SALUTATION.SA_CODE order by IPADMISS.IPD_DATE desc"
            Cmd.CommandText = SQL
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(Dr)
            End Using
            Con.Close()
            Return dt
        Catch Ex As Exception
            ' The log text reads HttpContext.Current.Request, so outside a web request this line
            ' itself throws out of the catch.
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the ICD codes recorded against death entry dr_slno, each with its description and
    ''' category. ROWNUM numbers the rows in retrieval order, since the query has no ORDER BY.
    ''' </summary>
    Public Function GetDeathReason(ByVal dr_slno As String) As DataTable
        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            Dim DeathRes As New DataTable
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            SQL = "SELECT ROWNUM Slno, "
            SQL = SQL + "       DEATHICDS.DR_SLNO, "
            SQL = SQL + "       ICDSCODES.IT_CODE AS IT_CODE, "
            ' IC_CODE is returned twice, as Code and OldCode, so a caller can edit Code and still
            ' know which stored row it came from.
            SQL = SQL + "       DEATHICDS.IC_CODE AS Code, "
            SQL = SQL + "       DEATHICDS.IC_CODE AS OldCode, "
            SQL = SQL + "       ICDSCODES.ICC_ALIAS, "
            SQL = SQL + "       ICDSCODES.ICC_DESC ICDSDescription, "
            SQL = SQL + "       DEATHICDS.DIC_MHCODE, "
            SQL = SQL + "       DEATHICDS.ODN_REPORT  Icdtype, "
            SQL = SQL + "       DEATHICDS.PRIMARY Icdlevel, "
            SQL = SQL + "       DEATHICDS.ICC_VERSION, "
            SQL = SQL + "       ICDSCATEGORY.ITC_DESC Category "
            SQL = SQL + "  FROM DEATHICDS, ICDSCODES, ICDSCATEGORY "
            SQL = SQL + " WHERE     ICDSCODES.IC_CODE = DEATHICDS.IC_CODE "
            ' The inner join to ICDSCATEGORY leaves out any code whose category row is missing.
            SQL = SQL + "       AND icdscategory.IT_CODE = ICDSCODES.IT_CODE "
            SQL = SQL + "     AND DEATHICDS.ICC_VERSION=ICDSCODES.ICC_VERSION(+)  "
            SQL = SQL + "       AND DEATHICDS.DR_SLNO = '" + Replace(dr_slno, "'", "''") + "' "

            Cmd.CommandText = SQL
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                DeathRes.Load(Dr)
            End Using
            Con.Close()
            Return DeathRes

        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Case-insensitive substring search on category description, capped at 50 rows. A % or _ in
    ''' searchval acts as a LIKE wildcard, and a Nothing searchval throws on ToUpper, which is
    ''' caught, so Nothing is returned.
    ''' </summary>
    Public Function GetICDSCategory(ByVal searchval As String) As DataTable
        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            Dim DeathRes As New DataTable
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            SQL = "SELECT * FROM ICDSCATEGORY Category WHERE upper(ITC_DESC) like '%" + searchval.ToUpper.Replace("'", "''") + "%' and rownum <= 50"
            Cmd.CommandText = SQL
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                DeathRes.Load(Dr)
            End Using
            Con.Close()
            Return DeathRes

        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches ICD codes, optionally within one category, by description words and by code prefix,
    ''' and returns at most 50 rows with the code trimmed.
    ''' </summary>
    Public Function GetICDSDescription(ByVal icdscat As String, Optional icdnamefilter As String = "", Optional icdcodefilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim dt As New DataTable
        Dim SQL as string = ""
        Try
            Dim dstype As New DataTable
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con

            ' An empty icdscat drops the category condition, so codes from all categories are
            ' searched.
            If icdscat <> "" Then
                SQL = "SELECT trim(ICODE.IC_CODE) Code,ICODE.ICC_DESC ICDSDescription , ICAT.IT_CODE , ICAT.ITC_DESC FROM ICDSCODES ICODE , ICDSCATEGORY ICAT WHERE ICODE.IT_CODE='" + Replace(icdscat, "'", "''") + "'AND ICODE.IT_CODE = ICAT.IT_CODE and rownum <= 50"
            Else
                SQL = "SELECT trim(ICODE.IC_CODE) Code,ICODE.ICC_DESC ICDSDescription , ICAT.IT_CODE , ICAT.ITC_DESC FROM ICDSCODES ICODE , ICDSCATEGORY ICAT WHERE  ICODE.IT_CODE = ICAT.IT_CODE and rownum <= 50"
            End If

            If icdnamefilter.Length > 0 Then
                ' Each space starts a new LIKE condition, so every word must appear in any order.
                ' For example "acute renal" becomes upper(ICC_DESC) like '%ACUTE%' and
                ' upper(ICC_DESC) like '%RENAL%'. Two spaces in a row give a '%%' condition that
                ' matches any description that is not null.
                SQL = SQL + " and  (upper(ICODE.ICC_DESC) like '%" + icdnamefilter.ToUpper.Replace("'", "''").Replace(" ", "%' and upper(ICODE.ICC_DESC) like '%") + "%') "
            End If

            If icdcodefilter.Length > 0 Then
                ' The code filter matches by prefix only, so "A0" matches every code beginning
                ' with A0.
                SQL = SQL + " and upper(ICODE.IC_CODE) like '" + icdcodefilter.ToUpper.Replace("'", "''") + "%'"
            End If
            cmd.CommandText = SQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dstype.Load(dr)
            End Using
            Con.Close()
            Return dstype
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads death entries filtered by patient number, by DR_SLNO, or both, with doctor names,
    ''' relation and, for inpatients, bed and nurse station. ROWNUM numbers the rows as Slno.
    ''' </summary>
    Public Function GetDeathDetails(ByVal Ptn As String, ByVal drslno As String, Optional ByVal IPOP As String = "") As DataTable
        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            Dim DeathRes As New DataTable
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            ' The quoted names are all upper case, so Oracle treats them the same as the unquoted
            ' column names.
            SQL = "  SELECT rownum Slno,""DR_SLNO"",   "
            SQL = SQL & "       ""DR_NO"",   "
            SQL = SQL & "       ""DRD_DATE"",   "
            SQL = SQL & "       ""PT_NO"",   "
            SQL = SQL & "       DEATHREGMAST.SA_CODE,   "
            SQL = SQL & "       DEATHREGMAST.DRC_TYPE,  "
            SQL = SQL & "       SALUTATION.SAC_ALIAS,   "
            SQL = SQL & "       ""PTC_PTNAME"",   "
            SQL = SQL & "       ""PTC_LOADD1"",   "
            SQL = SQL & "       ""PTC_LOADD2"",   "
            SQL = SQL & "       ""PTC_LOADD3"",   "
            SQL = SQL & "       ""PTC_LOADD4"",   "
            SQL = SQL & "       ""DRC_SEX"",   "
            SQL = SQL & "       ""PTN_YEARAGE"",   "
            SQL = SQL & "       ""PTN_MONTHAGE"",   "
            SQL = SQL & "       ""PTN_DAYAGE"",   "
            SQL = SQL & "       DEATHREGMAST.RE_CODE,   "
            SQL = SQL & "       ""DRC_RELATIVE"",   "
            SQL = SQL & "       ""DRD_ADMN"",   "
            SQL = SQL & "       ""DRD_DEATH"",   "
            SQL = SQL & "       DRC_ADDOCODE,   "
            SQL = SQL & "       D1.DOC_NAME DR_ADMITTED,   "
            SQL = SQL & "       DRC_DECDOCODE,   "
            SQL = SQL & "       d2.DOC_NAME DR_DECALRED,   "
            SQL = SQL & "       ""DRC_TYPE"",   "
            SQL = SQL & "       ""IPOP"",   "
            SQL = SQL & "       DEATHREGMAST.US_CODE,   "
            SQL = SQL & "       ""DRC_MHCODE"",   "
            SQL = SQL & "       ""DRC_REGNO"",   "
            ' DRD_REPORTDT comes back as dd/MM/yyyy text, not as a date, so a caller has to parse
            ' it to compare dates.
            SQL = SQL & "       ""IP_NO"",vsc_slno,to_char(DRD_REPORTDT,'dd/MM/yyyy') DRD_REPORTDT,   "
            ' When IPOP is "O", the bed and nurse station columns and tables are left out
            ' entirely. For an outpatient result, ns_code, BD_CODE, BDC_NO and NSC_DESC do not
            ' exist as columns.
            If IPOP <> "O" Then
                SQL = SQL & "        BED.ns_code,BED.BD_CODE,"
                SQL = SQL & "       BED.BDC_NO,NURSTATION.NSC_DESC , "
            End If
            SQL = SQL & "       RELATION.REC_DESC, "
            SQL = SQL & "       DEATHREGMAST.DRC_BRAUGHTDEAD, "
            SQL = SQL & "       DEATHREGMAST.DRC_MLC "
            SQL = SQL & "  FROM DEATHREGMAST,SALUTATION,DOCTOR d1,DOCTOR d2,Relation "
            If IPOP <> "O" Then
                SQL = SQL & " ,BED,NURSTATION   "
            End If
            ' WHERE 1=1 lets each optional filter start with AND. With both Ptn and drslno empty,
            ' every death entry is returned.
            SQL = SQL & " WHERE 1=1 "
            If Ptn <> "" Then
                SQL = SQL & " AND DEATHREGMAST.PT_NO='" + Replace(Ptn, "'", "''") + "' "
            End If
            If drslno <> "" Then
                SQL = SQL & " AND DEATHREGMAST.DR_SLNO='" + Replace(drslno, "'", "''") + "' "

            End If
            SQL = SQL & " AND SALUTATION.SA_CODE=DEATHREGMAST.SA_CODE   "
            ' Both doctor joins are outer joins, so a missing admitting or declaring doctor gives
            ' a null name, not a missing row.
            SQL = SQL & " AND DEATHREGMAST.DRC_ADDOCODE=D1.DO_CODE(+)   "
            SQL = SQL & " AND DEATHREGMAST.DRC_DECDOCODE=d2.DO_CODE(+)   "

            If IPOP <> "O" Then
                SQL = SQL & " AND DEATHREGMAST.BD_CODE=BED.BD_CODE(+) AND NURSTATION.NS_CODE(+)=BED.NS_CODE  "
            End If
            SQL = SQL & " AND DEATHREGMAST.RE_CODE=RELATION.RE_CODE(+) "

            Cmd.CommandText = SQL
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                DeathRes.Load(Dr)
            End Using
            Con.Close()
            Return DeathRes

        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts death entries that already carry registration number RegNo, so a result above zero
    ''' means the number is in use. Unlike the lookups above, a failure is logged and rethrown, so
    ''' it is never read as a count of zero.
    ''' </summary>
    Public Function GetDuplicateRegNo(ByVal RegNo As String) As Integer
        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            Dim iCheck As Integer = 0
            SQL = " SELECT count(*) FROM DEATHREGMAST WHERE DEATHREGMAST.DRC_REGNO='" + Replace(RegNo, "'", "''") + "' "
            Cmd.CommandText = SQL
            iCheck = CInt(Cmd.ExecuteScalar)
            Con.Close()
            Return iCheck
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists death entries with the user who recorded them, newest DR_SLNO first and then by
    ''' patient name.
    ''' </summary>
    Public Function SearchDeathEntry(Optional ByVal CallFrom As String = "", Optional ByVal _filter As String = "") As DataTable

        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Try
            Dim dsDeath As New DataTable
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            SQL = " SELECT DEATHREGMAST.DR_SLNO, "
            SQL = SQL & "         DEATHREGMAST.PT_NO, "
            SQL = SQL & "         DEATHREGMAST.SA_CODE, "
            SQL = SQL & "         DEATHREGMAST.PTC_PTNAME, "
            ' The dates come back as text in a 12-hour dd/MM/yyyy hh:mi:ss AM form, so sorting on
            ' these columns sorts the text.
            SQL = SQL & "         to_char(DEATHREGMAST.DRD_DEATH,'dd/MM/yyyy hh:mi:ss AM') DRD_DEATH, "
            SQL = SQL & "   to_char(DEATHREGMAST.DRD_DATE,'dd/MM/yyyy hh:mi:ss AM')DRD_DATE, "
            SQL = SQL & "         DEATHREGMAST.DR_NO, "
            SQL = SQL & "         DEATHREGMAST.IPOP, "
            SQL = SQL & "         DEATHREGMAST.IP_NO, "
            SQL = SQL & "         DEATHREGMAST.VSC_SLNO, "
            SQL = SQL & "         SALUTATION.SAC_ALIAS, "
            SQL = SQL & "         USERS.USC_NAME "
            SQL = SQL & "    FROM DEATHREGMAST, SALUTATION, USERS "
            SQL = SQL & "   WHERE     DEATHREGMAST.US_CODE = USERS.US_CODE "
            SQL = SQL & "   AND     DEATHREGMAST.US_CODE = USERS.US_CODE "
            ' Callers passing "MD" or "CA" see entries of every IPOP value. Any other CallFrom,
            ' including the default "", limits the list to inpatient entries, 'I'.
            If (CallFrom = "MD" Or CallFrom = "CA") Then

            Else
                SQL = SQL & "         AND DEATHREGMAST.IPOP = 'I' "
            End If


            SQL = SQL & "         AND SALUTATION.SA_CODE = DEATHREGMAST.SA_CODE "
            ' _filter is added to the SQL text as is, after AND, so it must already be a complete
            ' condition on these tables with its own quoting.
            If _filter <> "" Then
                SQL = SQL & "   AND     " & _filter & ""
            End If


            SQL = SQL & "ORDER BY DEATHREGMAST.DR_SLNO DESC, DEATHREGMAST.PTC_PTNAME "
            Cmd.CommandText = SQL
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                dsDeath.Load(Dr)
            End Using
            Con.Close()
            Return dsDeath

        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + Ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the listed ICD rows and the master row of death entry drslno, then writes an APPLOG
    ''' cancel record, all in one transaction. It returns True on commit and False after a rollback.
    ''' </summary>
    Public Function DeleteDeathEntry(ByVal IcdList As List(Of String), ByVal drslno As String, ByVal HoCode As String, ByVal ptno As String, ByVal uscode As String, ByVal slno As String) As Boolean
        Dim Con As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim SQL As String = ""
        Dim dt As New DataTable
        Dim AppLocationID As Integer = 0
        Dim cf As New ClassDbFunctions
        Con.ConnectionString = _AppSettings.GetConnectionString
        ' Open and BeginTransaction run before the Try, so a failure there reaches the caller as
        ' an exception and not as False.
        Con.Open()
        Cmd.Connection = Con
        Dim trans As OleDbTransaction
        trans = Con.BeginTransaction()
        Cmd.Transaction = trans
        Try
            ' Only the codes in IcdList are removed from DEATHICDS, so any code not in the list
            ' keeps its row. An empty list removes none.
            For Each item As String In IcdList
                SQL = " DELETE FROM ""DEATHICDS"" WHERE ""DR_SLNO"" = '" & Replace(drslno, "'", "''") & "' AND ""IC_CODE"" = '" & Replace(item, "'", "''") & "' "
                Cmd.CommandText = SQL
                ' AppLocationID only receives the affected-row count and is overwritten by each
                ' statement.
                AppLocationID = CInt(Cmd.ExecuteNonQuery())
                SQL = ""
            Next
            ' If no master row matches drslno, this deletes nothing, and the log insert and commit
            ' still go ahead, so True is returned.
            SQL = "DELETE FROM ""DEATHREGMAST"" WHERE ""DR_SLNO"" = '" & Replace(drslno, "'", "''") & "'  "
            Cmd.CommandText = SQL
            AppLocationID = CInt(Cmd.ExecuteNonQuery())
            ' The log uses slno as the document number and in both before and after texts. For
            ' slno 125, APC_BEFORE is 'DEATH ENTRY REGISTRATION(125)' and APC_AFTER is 'DEATH
            ' ENTRY CANCELLED(125)', with action 'C'.
            SQL = " INSERT INTO APPLOG (APC_MODULE, "
            SQL += "                    APD_DATE, "
            SQL += "                    APC_DOCNO, "
            SQL += "                    APD_DOCDATE, "
            SQL += "                    APC_TYPE, "
            SQL += "                    APC_BEFORE, "
            SQL += "                    APC_ACTION, "
            SQL += "                    APC_AFTER, "
            SQL += "                    PT_NO, "
            SQL += "                    US_CODE, "
            SQL += "                    CREATED_US_CODE, "
            SQL += "                    APC_MHCODE) "
            SQL += "     VALUES ('IP', "
            SQL += "              SYSDATE, "
            SQL += "             '" & Replace(slno, "'", "''") & "', "
            SQL += "              SYSDATE, "
            SQL += "             'DEATH ENTRY', "
            SQL += "             'DEATH ENTRY REGISTRATION(" & Replace(slno, "'", "''") & ")', "
            SQL += "             'C', "
            SQL += "             'DEATH ENTRY CANCELLED(" & Replace(slno, "'", "''") & ")', "
            SQL += "             '" & Replace(ptno, "'", "''") & "', "
            SQL += "             '" & Replace(uscode, "'", "''") & "', "
            ' uscode is stored as both US_CODE and CREATED_US_CODE.
            SQL += "             '" & Replace(uscode, "'", "''") & "', "
            SQL += "             '" & Replace(HoCode, "'", "''") & "') "
            Cmd.CommandText = SQL
            AppLocationID = CInt(Cmd.ExecuteNonQuery())
            trans.Commit()
            Con.Close()
            Return True

        Catch ex As Exception
            ' Rolling back undoes every delete in this call, so either the whole entry goes with
            ' its log record or nothing changes.
            trans.Rollback()
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the gender-wise room allocation setting for hospital mhcode. NVL gives 'B' when the
    ''' column is null. With no IPPARAM row for mhcode, or on a failure, Result stays Nothing.
    ''' </summary>
    Public Function GRWAIPparam(ByVal mhcode As String) As String
        Dim Con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _AppSettings As New AppSettings
        Dim sqlstr As String = ""
        Dim Result As String
        Try
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con
            sqlstr = " SELECT NVL(IPC_GENDERWISEROOMALLOCATION,'B') GWRA " &
                     " FROM IPPARAM WHERE  MH_CODE = '" & Replace(mhcode, "'", "''") & "'"
            cmd.CommandText = sqlstr
            Result = cmd.ExecuteScalar()
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
        ' Result is returned after Finally, so a logged failure still returns Nothing, not an
        ' exception.
        Return Result
    End Function

    ''' <summary>
    ''' Reads ipc_roomallotslip for mhcode. With no matching IPPARAM row, or on a failure, Nothing
    ''' is returned, and there is no NVL default here.
    ''' </summary>
    Public Function RoomAllotSlipIPparam(ByVal mhcode As String) As String
        Dim Con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim _AppSettings As New AppSettings
        Dim sqlstr As String = ""
        Dim Result As String
        Try
            Con.ConnectionString = _AppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con
            sqlstr = "select ipc_roomallotslip from ipparam where MH_CODE='" & Replace(mhcode, "'", "''") & "'"
            cmd.CommandText = sqlstr
            Result = cmd.ExecuteScalar()
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
        Return Result
    End Function

End Class
