' Provides data access for registration-related reads and updates over an OLE DB connection whose
' string comes from AppSettings.GetConnectionString. Every method opens its own connection, runs
' one statement and disposes the command and connection in Finally, so no connection or
' transaction is shared between calls. Read methods load the reader into a new DataTable; on error
' they log through SaveTextToFile and rethrow wrapped. Update methods run their statement in a
' transaction; they return True after commit, or roll back, log and return False. The patient
' query unions three SELECT branches and appends caller-supplied filter text to each.
Option Explicit On
Option Strict On

#Region "Imports"
Imports System.Data.SqlClient
Imports Oracle.DataAccess
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports System.Data
Imports Oracle.DataAccess.Client
Imports System.Data.OleDb
#End Region
Partial Public Class RegistrationDAL
#Region "Private Variables"
    Private sClinicalUser As String = ""
#End Region
    ''' <summary>
    ''' Reads four flag columns from opcounter for one counter code. Each flag is wrapped in nvl so
    ''' a null column reads as 'N'. The expressions carry no alias, so callers that read by position
    ''' (0 to 3) do not depend on column names generated by the provider. The table is empty when no
    ''' row matches.
    ''' </summary>
    Public Function CheckPaymentType(countercode As String) As DataTable
        Dim ob As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dadCustomers As OleDbDataAdapter
        Dim dtCustomers As DataTable
        Dim cn As New OleDbConnection
        Dim s As String = ""
        dtCustomers = New DataTable
        Try
            ' Each call opens a fresh connection; the Finally block disposes it whether the query
            ' succeeds or fails.
            cn.ConnectionString = ob.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            s = "SELECT nvl ( CNC_CASHTYPE , 'N' ) , nvl ( CNC_CREDITTYPE , 'N' ) , nvl ( CNC_COMPLITYPE , 'N' ) , nvl ( CNC_OPCREDITTYPE , 'N' )"
            s = s + " FROM opcounter "
            s = s + " WHERE cn_code  = ? "
            cmd.CommandText = s
            ' OLE DB binds parameters by position to each ? placeholder and ignores the "@" name.
            ' A Nothing code is sent as "" rather than left unbound.
            cmd.Parameters.AddWithValue("@countercode", If(countercode, ""))
            ' DataTable.Load reads the whole result before Using closes the reader, so the table
            ' stays usable after the connection is disposed in Finally.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtCustomers.Load(dr)
            End Using
            Return dtCustomers
        Catch ex As Exception
            ' The log line is built from the declaring class name, the method name, the exception
            ' message and the raw URL of the current web request.
            ob.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caller gets a generic "Failed " message with the original exception kept as
            ' InnerException, and the Finally block still runs.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns patient rows for hlhie entries with event type 'K7_UPD' as a UNION of three branches
    ''' with identical column lists. The first and third branches inner-join ipadmiss and differ
    ''' only in the appended filter (IPfilter vs IPfilter_DIS). The second outer-joins ipadmiss and
    ''' requires a visitdetl row, then appends OPfilter. Each filter is concatenated straight after
    ''' the branch's last WHERE condition, so it must be empty or start with " AND ". No parameters
    ''' are bound.
    ''' </summary>
    Public Function Get_patdata_K7(ByVal IPfilter As String, ByVal OPfilter As String, ByVal IPfilter_DIS As String, Identity As String) As DataTable
        Dim ob As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dadCustomers As OleDbDataAdapter
        Dim dtCustomers As DataTable
        Dim cn As New OleDbConnection
        Dim s As String = ""
        dtCustomers = New DataTable
        Try
            cn.ConnectionString = ob.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' Identity "0" or "1" returns every matching row. Any other value, including Nothing
            ' (which VB compares equal to ""), takes the Else path and returns at most the three
            ' latest rows. For example, Identity "2" yields the top three by Triggerdate.
            If Identity = "0" Or Identity = "1" Then
                ' RegNo keeps PT_NO unchanged when its first character is a letter. Otherwise the
                ' trailing run of digits is cast to a number and back to text, which drops leading
                ' zeros: PT_NO '0045' becomes '45'. PatientType is 'IP' whenever IP_NO is present.
                s = " SELECT CASE WHEN REGEXP_LIKE(SUBSTR(hlhie.PT_NO, 1, 1), '^[A-Za-z]') THEN hlhie.PT_NO " _
                & " ELSE TO_CHAR(TO_NUMBER(REGEXP_SUBSTR(hlhie.PT_NO, '\d+$')))END AS RegNo, CASE WHEN hlhie.IP_NO IS NULL THEN 'OP' ELSE 'IP' END AS PatientType, " _
                & " ipadmiss.BD_CODE, NVL (bed.BDC_NO, 0)  AS RoomNo, "
                s = s & "  roomtype.RTC_DESC RoomType, " _
                & " patient.PTC_PTNAME FirstName, " _
                & " patient.LASTNAME  LastName, patient.PTC_MOBILE MobileNo, " _
                & " ipadmiss.Ipc_BystanderPhone Bystander_MobileNo, "
                ' Dates come back as 'YYYY-MM-DD HH24:MI:SS' text, and a null date becomes the
                ' fixed string '0000-00-00 00:00:00'. Callers therefore get a string in these
                ' columns, never a null.
                s = s & "   patient.PTC_NATIONALITY  NATIONALITY, " _
                & " hlhie.MH_CODE MH_CODE, patient.PTC_EMAIL  Email, NVL (TO_CHAR (hlhie.ADM_DATE, 'YYYY-MM-DD HH24:MI:SS'), " _
                & " '0000-00-00 00:00:00') "
                s = s & "    AS AdmitDate, NVL (TO_CHAR (hlhie.DISSUMMAPRVDDATE, 'YYYY-MM-DD HH24:MI:SS'), " _
                & " '0000-00-00 00:00:00') " _
                & " AS DischargeDate, " _
                & " hlhie.HHN_CRMRETRYCOUNT, "
                s = s & "  hlhie.HHN_SLNO, " _
                & " hlhie.HHD_DATE Triggerdate, "
                ' Status is 'SEND' only when HHC_CRMUPDSTATUS is 'Y', the value Update_patdata_K7
                ' writes. Any other value, including null, gives 'NEW'.
                s = s & "  CASE WHEN hlhie.HHC_CRMUPDSTATUS = 'Y' THEN 'SEND' ELSE 'NEW' END " _
                & " AS Status, "
                ' PatientStatus maps 'A' to Admission and 'D' to Discharge. Null and every other
                ' value fall through to 'OP'.
                s = s & "   CASE" _
                & "   WHEN hlhie.HHC_ACKMSG IS NULL THEN 'OP' " _
                & " WHEN hlhie.HHC_ACKMSG = 'A' THEN 'Admission' " _
                & " WHEN hlhie.HHC_ACKMSG = 'D' THEN 'Discharge' "
                s = s & "   ELSE  'OP'" _
                & "     END AS PatientStatus "
                ' Joins use Oracle comma syntax with (+) marking the optional side. Bed and
                ' roomtype may be missing, which gives RoomNo 0 and a null RoomType. In this
                ' branch ipadmiss is an inner join, so only rows that have an admission appear.
                s = s & "  FROM hlhie, " _
                & " ipadmiss, " _
                & " bed, " _
                & " roomtype, patient "
                s = s & "  WHERE     hlhie.HHC_CRMEVENTTYPE = 'K7_UPD' " _
                & " AND hlhie.IP_NO = ipadmiss.IP_NO " _
                & " AND ipadmiss.BD_CODE = bed.bd_code(+) " _
                & " AND bed.RT_CODE = roomtype.RT_CODE(+) "
                s = s & "   AND patient.pt_no = hlhie.PT_NO  "

                ' The filter continues the WHERE clause as raw SQL text, so it has to be
                ' syntactically complete on its own, for example " AND hlhie.MH_CODE = '...'".
                s = s & IPfilter

                ' UNION, not UNION ALL, removes identical rows across the branches, so a row
                ' matched by several filters appears once. Every branch must keep the same column
                ' count, order and types.
                s = s & " union "

                s = s & " SELECT CASE WHEN REGEXP_LIKE(SUBSTR(hlhie.PT_NO, 1, 1), '^[A-Za-z]') THEN hlhie.PT_NO " _
              & " ELSE TO_CHAR(TO_NUMBER(REGEXP_SUBSTR(hlhie.PT_NO, '\d+$')))END AS RegNo, CASE WHEN hlhie.IP_NO IS NULL THEN 'OP' ELSE 'IP' END " _
              & " AS PatientType, " _
              & "ipadmiss.BD_CODE, " _
              & " NVL (bed.BDC_NO, 0) " _
              & " AS RoomNo, " _
              & "roomtype.RTC_DESC " _
              & " RoomType, "
                s = s & "  patient.PTC_PTNAME  " _
              & " FirstName, " _
              & " patient.LASTNAME  LastName, patient.PTC_MOBILE  MobileNo, " _
              & "ipadmiss.Ipc_BystanderPhone " _
              & " Bystander_MobileNo, " _
              & " patient.PTC_NATIONALITY "
                s = s & "    NATIONALITY, " _
              & " hlhie.MH_CODE  MH_CODE, patient.PTC_EMAIL  Email, "
                s = s & "   NVL (TO_CHAR (hlhie.ADM_DATE, 'YYYY-MM-DD HH24:MI:SS'), " _
              & " '0000-00-00 00:00:00') " _
              & " AS AdmitDate, "
                s = s & "   NVL (TO_CHAR (hlhie.DISSUMMAPRVDDATE, 'YYYY-MM-DD HH24:MI:SS'), '0000-00-00 00:00:00') AS DischargeDate, "
                s = s & "  hlhie.HHN_CRMRETRYCOUNT, hlhie.HHN_SLNO, hlhie.HHD_DATE " _
              & " Triggerdate, "
                s = s & "        CASE WHEN hlhie.HHC_CRMUPDSTATUS = 'Y' THEN 'SEND' ELSE 'NEW' END  AS Status, "
                s = s & "       CASE " _
              & " WHEN hlhie.HHC_ACKMSG IS NULL THEN 'OP' " _
              & " WHEN hlhie.HHC_ACKMSG = 'A' THEN 'Admission' " _
              & " WHEN hlhie.HHC_ACKMSG = 'D' THEN 'Discharge' "
                s = s & "   ELSE  'OP'" _
              & "     END  AS PatientStatus "
                ' This branch adds visitdetl and joins it on VSC_SLNO without (+), so only hlhie
                ' rows linked to a visit qualify.
                s = s & "   FROM hlhie, " _
              & " ipadmiss, " _
              & " bed, " _
              & " roomtype,  patient, " _
              & " visitdetl "
                ' ipadmiss is outer-joined here, unlike the other branches, so rows with no IP_NO
                ' can appear. Those rows get PatientType 'OP' and a null BD_CODE.
                s = s & "  WHERE     hlhie.HHC_CRMEVENTTYPE = 'K7_UPD' AND hlhie.IP_NO = ipadmiss.IP_NO(+)AND ipadmiss.BD_CODE = bed.bd_code(+) "
                s = s & "     AND bed.RT_CODE = roomtype.RT_CODE(+) AND patient.pt_no = hlhie.PT_NO AND hlhie.VSC_SLNO = visitdetl.VSC_SLNO  "
                s = s & OPfilter
                s = s & " union "

                ' Same select and joins as the first branch; only the appended filter differs,
                ' which lets callers apply a separate condition set for this branch.
                s = s & " SELECT CASE WHEN REGEXP_LIKE(SUBSTR(hlhie.PT_NO, 1, 1), '^[A-Za-z]') THEN hlhie.PT_NO " _
              & " ELSE TO_CHAR(TO_NUMBER(REGEXP_SUBSTR(hlhie.PT_NO, '\d+$')))END AS RegNo, CASE WHEN hlhie.IP_NO IS NULL THEN 'OP' ELSE 'IP' END AS PatientType, " _
              & " ipadmiss.BD_CODE, NVL (bed.BDC_NO, 0)  AS RoomNo, "
                s = s & "  roomtype.RTC_DESC RoomType, " _
              & " patient.PTC_PTNAME FirstName, " _
              & " patient.LASTNAME  LastName, patient.PTC_MOBILE MobileNo, " _
              & " ipadmiss.Ipc_BystanderPhone Bystander_MobileNo, "
                s = s & "   patient.PTC_NATIONALITY  NATIONALITY, " _
              & " hlhie.MH_CODE MH_CODE, patient.PTC_EMAIL  Email, NVL (TO_CHAR (hlhie.ADM_DATE, 'YYYY-MM-DD HH24:MI:SS'), " _
              & " '0000-00-00 00:00:00') "
                s = s & "    AS AdmitDate, NVL (TO_CHAR (hlhie.DISSUMMAPRVDDATE, 'YYYY-MM-DD HH24:MI:SS'), " _
              & " '0000-00-00 00:00:00') " _
              & " AS DischargeDate, " _
              & " hlhie.HHN_CRMRETRYCOUNT, "
                s = s & "  hlhie.HHN_SLNO, " _
              & " hlhie.HHD_DATE Triggerdate, "
                s = s & "  CASE WHEN hlhie.HHC_CRMUPDSTATUS = 'Y' THEN 'SEND' ELSE 'NEW' END " _
              & " AS Status, "
                s = s & "   CASE" _
              & "   WHEN hlhie.HHC_ACKMSG IS NULL THEN 'OP' " _
              & " WHEN hlhie.HHC_ACKMSG = 'A' THEN 'Admission' " _
              & " WHEN hlhie.HHC_ACKMSG = 'D' THEN 'Discharge' "
                s = s & "    ELSE  'OP'" _
              & "    END AS PatientStatus "
                s = s & "  FROM hlhie, " _
              & " ipadmiss, " _
              & " bed, " _
              & " roomtype, patient "
                s = s & "  WHERE     hlhie.HHC_CRMEVENTTYPE = 'K7_UPD' " _
              & " AND hlhie.IP_NO = ipadmiss.IP_NO " _
              & " AND ipadmiss.BD_CODE = bed.bd_code(+) " _
              & " AND bed.RT_CODE = roomtype.RT_CODE(+) "
                s = s & "   AND patient.pt_no = hlhie.PT_NO  "

                s = s & IPfilter_DIS

            Else

                ' Oracle assigns ROWNUM before ORDER BY at the same query level. The union is
                ' therefore wrapped in two inline views so it is sorted first and only then
                ' limited to three rows.
                s = "SELECT * FROM ( SELECT * FROM ("

                s = s & " SELECT CASE WHEN REGEXP_LIKE(SUBSTR(hlhie.PT_NO, 1, 1), '^[A-Za-z]') THEN hlhie.PT_NO " _
             & " ELSE TO_CHAR(TO_NUMBER(REGEXP_SUBSTR(hlhie.PT_NO, '\d+$')))END AS RegNo, CASE WHEN hlhie.IP_NO IS NULL THEN 'OP' ELSE 'IP' END AS PatientType, " _
             & " ipadmiss.BD_CODE, NVL (bed.BDC_NO, 0)  AS RoomNo, "
                s = s & "  roomtype.RTC_DESC RoomType, " _
             & " patient.PTC_PTNAME FirstName, " _
             & " patient.LASTNAME  LastName, patient.PTC_MOBILE MobileNo, " _
             & " ipadmiss.Ipc_BystanderPhone Bystander_MobileNo, "
                s = s & "   patient.PTC_NATIONALITY  NATIONALITY, " _
             & " hlhie.MH_CODE MH_CODE, patient.PTC_EMAIL  Email, NVL (TO_CHAR (hlhie.ADM_DATE, 'YYYY-MM-DD HH24:MI:SS'), " _
             & " '0000-00-00 00:00:00') "
                s = s & "    AS AdmitDate, NVL (TO_CHAR (hlhie.DISSUMMAPRVDDATE, 'YYYY-MM-DD HH24:MI:SS'), " _
             & " '0000-00-00 00:00:00') " _
             & " AS DischargeDate, " _
             & " hlhie.HHN_CRMRETRYCOUNT, "
                s = s & "  hlhie.HHN_SLNO, " _
             & " hlhie.HHD_DATE Triggerdate, "
                s = s & "  CASE WHEN hlhie.HHC_CRMUPDSTATUS = 'Y' THEN 'SEND' ELSE 'NEW' END " _
             & " AS Status, "
                s = s & "   CASE" _
             & "   WHEN hlhie.HHC_ACKMSG IS NULL THEN 'OP' " _
             & " WHEN hlhie.HHC_ACKMSG = 'A' THEN 'Admission' " _
             & " WHEN hlhie.HHC_ACKMSG = 'D' THEN 'Discharge' "
                s = s & "   ELSE  'OP'" _
             & "     END AS PatientStatus "
                s = s & "  FROM hlhie, " _
             & " ipadmiss, " _
             & " bed, " _
             & " roomtype, patient "
                s = s & "  WHERE     hlhie.HHC_CRMEVENTTYPE = 'K7_UPD' " _
             & " AND hlhie.IP_NO = ipadmiss.IP_NO " _
             & " AND ipadmiss.BD_CODE = bed.bd_code(+) " _
             & " AND bed.RT_CODE = roomtype.RT_CODE(+) "
                s = s & "   AND patient.pt_no = hlhie.PT_NO  "

                s = s & IPfilter

                s = s & " union "

                s = s & " SELECT CASE WHEN REGEXP_LIKE(SUBSTR(hlhie.PT_NO, 1, 1), '^[A-Za-z]') THEN hlhie.PT_NO " _
             & " ELSE TO_CHAR(TO_NUMBER(REGEXP_SUBSTR(hlhie.PT_NO, '\d+$')))END AS RegNo, CASE WHEN hlhie.IP_NO IS NULL THEN 'OP' ELSE 'IP' END " _
             & " AS PatientType, " _
             & "ipadmiss.BD_CODE, " _
             & " NVL (bed.BDC_NO, 0) " _
             & " AS RoomNo, " _
             & "roomtype.RTC_DESC " _
             & " RoomType, "
                s = s & "  patient.PTC_PTNAME  " _
             & " FirstName, " _
             & " patient.LASTNAME  LastName, patient.PTC_MOBILE  MobileNo, " _
             & "ipadmiss.Ipc_BystanderPhone " _
             & " Bystander_MobileNo, " _
             & " patient.PTC_NATIONALITY "
                s = s & "    NATIONALITY, " _
             & " hlhie.MH_CODE  MH_CODE, patient.PTC_EMAIL  Email, "
                s = s & "   NVL (TO_CHAR (hlhie.ADM_DATE, 'YYYY-MM-DD HH24:MI:SS'), " _
             & " '0000-00-00 00:00:00') " _
             & " AS AdmitDate, "
                s = s & "   NVL (TO_CHAR (hlhie.DISSUMMAPRVDDATE, 'YYYY-MM-DD HH24:MI:SS'), '0000-00-00 00:00:00') AS DischargeDate, "
                s = s & "  hlhie.HHN_CRMRETRYCOUNT, hlhie.HHN_SLNO, hlhie.HHD_DATE " _
             & " Triggerdate, "
                s = s & "        CASE WHEN hlhie.HHC_CRMUPDSTATUS = 'Y' THEN 'SEND' ELSE 'NEW' END  AS Status, "
                s = s & "       CASE " _
             & " WHEN hlhie.HHC_ACKMSG IS NULL THEN 'OP' " _
             & " WHEN hlhie.HHC_ACKMSG = 'A' THEN 'Admission' " _
             & " WHEN hlhie.HHC_ACKMSG = 'D' THEN 'Discharge' "
                s = s & "   ELSE  'OP'" _
             & "     END  AS PatientStatus "
                s = s & "   FROM hlhie, " _
             & " ipadmiss, " _
             & " bed, " _
             & " roomtype,  patient, " _
             & " visitdetl "
                s = s & "  WHERE     hlhie.HHC_CRMEVENTTYPE = 'K7_UPD' AND hlhie.IP_NO = ipadmiss.IP_NO(+)AND ipadmiss.BD_CODE = bed.bd_code(+) "
                s = s & "     AND bed.RT_CODE = roomtype.RT_CODE(+) AND patient.pt_no = hlhie.PT_NO AND hlhie.VSC_SLNO = visitdetl.VSC_SLNO  "
                s = s & OPfilter
                s = s & " union "

                s = s & " SELECT CASE WHEN REGEXP_LIKE(SUBSTR(hlhie.PT_NO, 1, 1), '^[A-Za-z]') THEN hlhie.PT_NO " _
             & " ELSE TO_CHAR(TO_NUMBER(REGEXP_SUBSTR(hlhie.PT_NO, '\d+$')))END AS RegNo, CASE WHEN hlhie.IP_NO IS NULL THEN 'OP' ELSE 'IP' END AS PatientType, " _
             & " ipadmiss.BD_CODE, NVL (bed.BDC_NO, 0)  AS RoomNo, "
                s = s & "  roomtype.RTC_DESC RoomType, " _
             & " patient.PTC_PTNAME FirstName, " _
             & " patient.LASTNAME  LastName, patient.PTC_MOBILE MobileNo, " _
             & " ipadmiss.Ipc_BystanderPhone Bystander_MobileNo, "
                s = s & "   patient.PTC_NATIONALITY  NATIONALITY, " _
             & " hlhie.MH_CODE MH_CODE, patient.PTC_EMAIL  Email, NVL (TO_CHAR (hlhie.ADM_DATE, 'YYYY-MM-DD HH24:MI:SS'), " _
             & " '0000-00-00 00:00:00') "
                s = s & "    AS AdmitDate, NVL (TO_CHAR (hlhie.DISSUMMAPRVDDATE, 'YYYY-MM-DD HH24:MI:SS'), " _
             & " '0000-00-00 00:00:00') " _
             & " AS DischargeDate, " _
             & " hlhie.HHN_CRMRETRYCOUNT, "
                s = s & "  hlhie.HHN_SLNO, " _
             & " hlhie.HHD_DATE Triggerdate, "
                s = s & "  CASE WHEN hlhie.HHC_CRMUPDSTATUS = 'Y' THEN 'SEND' ELSE 'NEW' END " _
             & " AS Status, "
                s = s & "   CASE" _
             & "   WHEN hlhie.HHC_ACKMSG IS NULL THEN 'OP' " _
             & " WHEN hlhie.HHC_ACKMSG = 'A' THEN 'Admission' " _
             & " WHEN hlhie.HHC_ACKMSG = 'D' THEN 'Discharge' "
                s = s & "    ELSE  'OP'" _
             & "    END AS PatientStatus "
                s = s & "  FROM hlhie, " _
             & " ipadmiss, " _
             & " bed, " _
             & " roomtype, patient "
                s = s & "  WHERE     hlhie.HHC_CRMEVENTTYPE = 'K7_UPD' " _
             & " AND hlhie.IP_NO = ipadmiss.IP_NO " _
             & " AND ipadmiss.BD_CODE = bed.bd_code(+) " _
             & " AND bed.RT_CODE = roomtype.RT_CODE(+) "
                s = s & "   AND patient.pt_no = hlhie.PT_NO  "

                s = s & IPfilter_DIS

                ' The outer ORDER BY refers to the Triggerdate alias from the union branches;
                ' renaming that alias in any branch would break this sort.
                s = s & "  )ORDER BY Triggerdate DESC)WHERE ROWNUM <= 3 "
            End If
            ' Only the built text is executed; nothing is added to Parameters, so literal values
            ' in the filters are used as written.
            cmd.CommandText = s
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtCustomers.Load(dr)
            End Using
            Return dtCustomers
        Catch ex As Exception
            ob.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one hlhie row as processed: it sets HHC_CRMUPDSTATUS to 'Y', so Get_patdata_K7 then
    ''' reports it as 'SEND', and it adds one to HHN_CRMRETRYCOUNT. It returns False instead of
    ''' throwing on any error. It returns True even when no row matches, because the affected-row
    ''' count is not checked.
    ''' </summary>
    Public Function Update_patdata_K7(ByVal HHN_SLNO As String) As Boolean
        Dim ob As New AppSettings
        Dim cmd As New OleDbCommand
        Dim sqltransaction As OleDbTransaction
        Dim cn As New OleDbConnection
        Dim strQuery As String = ""
        Dim referno As Integer = 0
        Try
            Dim intlabrstno As Integer = 0
            Dim intlabtxnslno As Integer = 0
            cn.ConnectionString = ob.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The command's Transaction must be set to the connection's open transaction before it
            ' executes. OLE DB rejects a command on a connection with a pending transaction
            ' otherwise.
            sqltransaction = cn.BeginTransaction
            cmd.Transaction = sqltransaction
            ' If HHN_CRMRETRYCOUNT is null, null + 1 stays null in SQL, so the count does not move
            ' from null.
            strQuery = " update hlhie set  HHN_CRMRETRYCOUNT=HHN_CRMRETRYCOUNT + 1 ,HHC_CRMUPDSTATUS = 'Y' where HHN_SLNO=? "
            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("@HHN_SLNO", If(HHN_SLNO, ""))
            cmd.ExecuteNonQuery()


            sqltransaction.Commit()
            cn.Close()
            ' Assigning to the function name sets the return value; control still passes through
            ' Finally before returning.
            Update_patdata_K7 = True
        Catch ex As Exception
            ' sqltransaction is Nothing when the failure happened before BeginTransaction, for
            ' example in Open, so the check avoids calling Rollback on nothing.
            If sqltransaction IsNot Nothing Then sqltransaction.Rollback()
            ob.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes status into PTC_CONFIRM for the ADVBOOKBLCK rows matching both BK_SLNO and MH_CODE,
    ''' inside its own transaction. It returns True after commit even if zero rows matched. On error
    ''' it rolls back, logs and returns False.
    ''' </summary>
    Public Function Update_patConfirmation_WP(ByVal BK_SLNO As String, mhcode As String, status As String) As Boolean
        Dim ob As New AppSettings
        Dim cmd As New OleDbCommand
        Dim sqltransaction As OleDbTransaction
        Dim cn As New OleDbConnection
        Dim strQuery As String = ""
        Dim referno As Integer = 0
        Try
            Dim intlabrstno As Integer = 0
            Dim intlabtxnslno As Integer = 0
            cn.ConnectionString = ob.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqltransaction = cn.BeginTransaction
            cmd.Transaction = sqltransaction
            strQuery = " update ADVBOOKBLCK set  PTC_CONFIRM = ? where BK_SLNO=? and MH_CODE =? "
            cmd.CommandText = strQuery
            ' Parameters bind by position, so these calls must stay in placeholder order: status,
            ' BK_SLNO, then mhcode. Swapping two of them would write the booking number into
            ' PTC_CONFIRM or match on the wrong column.
            cmd.Parameters.AddWithValue("@status", If(status, ""))
            cmd.Parameters.AddWithValue("@BK_SLNO", If(BK_SLNO, ""))
            cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            cmd.ExecuteNonQuery()

            ' The commit happens only after ExecuteNonQuery succeeds; any earlier exception sends
            ' control to the Catch block's rollback.
            sqltransaction.Commit()
            cn.Close()
            Update_patConfirmation_WP = True
        Catch ex As Exception
            If sqltransaction IsNot Nothing Then sqltransaction.Rollback()
            ob.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the registration fee settings for one hospital code by joining VW_OPPARAM to
    ''' multihospital on MH_CODE. The result includes the fee columns and two flags; the table is
    ''' empty when the code has no row. On error it logs and rethrows like CheckPaymentType.
    ''' </summary>
    Public Function GetFeeForRegistration(ByVal mhcode As String) As DataTable
        Dim ob As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dadCustomers As OleDbDataAdapter
        Dim dtCustomers As DataTable
        Dim cn As New OleDbConnection
        Dim s As String = ""
        dtCustomers = New DataTable
        Try
            cn.ConnectionString = ob.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The two flags are wrapped in nvl so a null reads as 'N', then aliased back to their
            ' column names so callers can still read them by name.
            s = " SELECT opn_regfee , opn_splfee , opc_first , opn_advfee,nvl(mhc_docwiseregren,'N')mhc_docwiseregren,nvl(OPC_SEP_CASHCOLLECTION,'N')OPC_SEP_CASHCOLLECTION  "
            s = s + " FROM VW_OPPARAM,multihospital "
            s = s + " WHERE  "
            s = s + "  MULTIHOSPITAL.MH_CODE =VW_OPPARAM.MH_CODE  "
            ' The hospital code is the single positional parameter; a Nothing code is sent as "".
            s = s + "and VW_OPPARAM.mh_code   = ?  "
            cmd.CommandText = s
            cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtCustomers.Load(dr)
            End Using
            Return dtCustomers
        Catch ex As Exception
            ob.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
