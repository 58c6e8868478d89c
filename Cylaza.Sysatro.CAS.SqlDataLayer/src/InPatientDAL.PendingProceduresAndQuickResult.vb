' Reads in-patient procedure, bed-occupancy, pending-request and quick-result data from an Oracle
' database through OleDb, and cancels quick results. Each method opens its own connection from
' AppSettings.GetConnectionString and builds its SQL as a string, doubling single quotes in most
' caller values. It disposes the command and connection in Finally. Several queries filter on the
' hospital code held in the web session, so the methods expect a live HttpContext, and some also
' set the class-level sClinicalUser field. Failures are not thrown: they are logged and returned
' as Nothing, False or "ER", so callers must check for these.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreDataLayer
Imports System.Reflection

Partial Public Class InPatientDAL

#Region "Ver 8.4"
#End Region

    ''' <summary>
    ''' Returns the description and code of procedures that are active, not groups, allowed in quick
    ''' results and of normal type N, sorted by description. sWord is appended to the WHERE clause
    ''' exactly as given, with no quoting, so a caller must pass a complete condition that starts
    ''' with AND, or an empty string for no extra filter.
    ''' </summary>
    Public Function LoadQuickProcedure(ByVal sWord As String) As DataTable
        Dim oAppset As New AppSettings
        Dim Table As DataTable
        Dim Command As New OleDb.OleDbCommand
        Dim ConstrSelect As String
        Dim Con1 As New OleDb.OleDbConnection
        Dim iRow As Integer
        Dim cOldDesc, cOldId As String
        iRow = 0
        ConstrSelect = ""
        cOldDesc = ""
        cOldId = ""
        Table = New DataTable
        Try
            Con1.ConnectionString = oAppset.GetConnectionString()

            Con1.Open()
            Command.Connection = Con1

            ConstrSelect = "SELECT PDC_DESC,PD_CODE" &
                            " FROM prodescription " &
                            "WHERE PDC_STATUS='Y'" &
                            "AND Pdc_Group = 'N'" &
                            " AND PDC_QUICKRESULT='Y' " &
                            "AND  PDC_NORMTYPE='N' "

            ' An empty sWord adds nothing, so the fixed filters alone pick the rows.
            If sWord <> "" Then
                ConstrSelect = ConstrSelect + sWord
            End If

            ' ORDER BY has to come after any text from sWord, or the extra condition would land
            ' after the sort clause and the SQL would be invalid.
            ConstrSelect = ConstrSelect + " ORDER BY PDC_DESC ASC"

            Command.CommandText = ConstrSelect
            ' DataTable.Load takes the reader's columns as they are, so callers see PDC_DESC and
            ' PD_CODE as column names.
            Using dr As OleDb.OleDbDataReader = Command.ExecuteReader()
                Table.Load(dr)
            End Using

            Return Table
        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and the request's raw URL
            ' through SaveTextToFile, then returns Nothing instead of an empty table.
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the normal Return and the error Return, so the connection is
            ' released on every path.
            Command.Dispose()
            Con1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Asks the database function FIND_ADMIT_IPNO for the patient's current admission number in the
    ''' session hospital. NVL turns a null result into the text 'N'. Callers therefore get an IP
    ''' number, 'N' when the function finds none, or Nothing after an error. The query reads the
    ''' hospital code from the session, not from MhCode.
    ''' </summary>
    Public Function GetCurrentIpNumber(Ptno As String, MhCode As String) As String
        Dim dt As New DataTable
        Dim oAppset As New AppSettings
        Dim command As New OleDb.OleDbCommand
        Dim Con1 As New OleDb.OleDbConnection
        Dim cnString As String = ""
        Try
            Con1.ConnectionString = oAppset.GetConnectionString()
            Con1.Open()
            command.Connection = Con1

            ' Stores the clinical user on the shared class field, where other members of the
            ' partial class can read it.
            sClinicalUser = oAppset.GetClinicalUser()
            ' DUAL is Oracle's one-row table, so the scalar call yields exactly one value: the
            ' function result, or 'N'.
            cnString = " SELECT NVL(FIND_ADMIT_IPNO ('" & Replace(Ptno, "'", "''") & "','" & System.Web.HttpContext.Current.Session("HoCode") & "'),'N') FROM DUAL"

            command.CommandText = cnString

            ' ExecuteScalar returns an Object, which is converted implicitly to the String return
            ' type. Finally disposes the connection only after this value has been read.
            Return command.ExecuteScalar()
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the open occupancy row for a bed in the session hospital, joined with its admission
    ''' to add the patient number and name. A null release type marks the occupancy as not yet
    ''' released, so a bed with no current occupant yields an empty table rather than Nothing.
    ''' </summary>
    Public Function GetRmallDetails(ByVal bedCode As String) As DataTable
        Dim oAppset As New AppSettings
        Dim Con1 As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim cnString As String = ""
        Try
            Con1.ConnectionString = oAppset.GetConnectionString()
            Con1.Open()

            sClinicalUser = oAppset.GetClinicalUser()

            Command.Connection = Con1
            cnString = "   SELECT RMALL.RM_SLNO, IPADMISS.pt_no, IPADMISS.Ptc_PtName,   "
            cnString = cnString & "         RMALL.IP_NO,    "
            cnString = cnString & "         RMALL.BD_CODE,    "
            ' The Oracle mask gives a 12-hour clock with an AM/PM marker. For example, a quarter
            ' past two in the afternoon is returned as text such as 02:15:00 PM, not as a date
            ' value.
            cnString = cnString & "        to_char(RMALL.RMD_OCCUPDATE,'dd/MM/yyyy hh:mi:ss AM') RMD_OCCUPDATE,   "
            cnString = cnString & "         RMALL.RMC_OCCUPTYPE,    "
            cnString = cnString & "         RMALL.RMD_RELESEDATE,    "
            cnString = cnString & "         RMALL.RMC_RELESETYPE,    "
            cnString = cnString & "         RMALL.RMC_OCCUPBY,    "
            cnString = cnString & "         RMALL.RMC_RLNO,    "
            cnString = cnString & "         RMALL.US_CODE,    "
            cnString = cnString & "         RMALL.RMC_RTCODE,    "
            cnString = cnString & "         RMALL.PK_CODE,    "
            cnString = cnString & "            RMALL.RMN_NO , "
            cnString = cnString & "            NVL(RMALL.bdc_hour,'N') bdc_hour, "
            ' NVL gives a missing hourly flag the value 'N' and a missing minimum hours the value
            ' 0, so callers can test these columns without DBNull checks.
            cnString = cnString & "            NVL(RMALL.BDC_MINHOUR ,0) BDC_MINHOUR ,BDC_TELEACTIVATED,RMALL.pk_code,RMC_MHCODE,RMC_REMARKS,RMC_RENTSHARETYPE, NVL(RMC_RCCODE,'') AS RMC_RCCODE "
            cnString = cnString & "    FROM RMALL,IPADMISS   "
            cnString = cnString & "   WHERE RMALL.BD_CODE = '" & Replace(bedCode, "'", "''") & "' AND  "
            ' The admission join below matches both IP number and hospital code. This keeps an
            ' occupancy from pairing with an admission in another hospital that has the same IP
            ' number.
            cnString = cnString & "            (RMALL.RMC_RELESETYPE IS NULL)  "
            cnString = cnString & "         AND   Ipadmiss.ip_no=RMALL.ip_no "
            cnString = cnString & "         AND   Ipadmiss.IPC_MHCODE=RMALL.RMC_MHCODE "
            ' ToString throws when the session has no HoCode. The Catch block handles that, and
            ' the method returns Nothing.
            cnString = cnString & " AND RMALL.RMC_MHCODE = '" & System.Web.HttpContext.Current.Session("HoCode").ToString() & "' "

            Command.CommandText = cnString
            Using dr As OleDb.OleDbDataReader = Command.ExecuteReader()
                dt.Load(dr)
            End Using
            Con1.Close()
            Return dt
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active procedures stored under a template code, with the rate for the session
    ''' hospital, category type, template quantity, container and report type. Passing "ProcSch" as
    ''' CallFrom keeps only nursing procedures. The test is an exact, case-sensitive string match.
    ''' </summary>
    Public Function GetTemplateProcedureList(ByVal TemplateCode As String, Optional ByVal CallFrom As String = "") As DataTable
        Dim dt As New DataTable
        Dim oAppset As New AppSettings
        Dim command As New OleDb.OleDbCommand
        Dim Con1 As New OleDb.OleDbConnection
        Dim cnString As String = ""
        Try
            Con1.ConnectionString = oAppset.GetConnectionString()
            Con1.Open()
            command.Connection = Con1
            cnString = "   SELECT PRODESCRIPTION.PD_CODE, "
            cnString = cnString & "                  PRODESCRIPTION.PDC_DESC, "
            cnString = cnString & "                  PRODESCRIPTION.PDC_ALIAS, "
            ' When the pickup container has no colour, Ppc_Code is the procedure's own container
            ' code. Otherwise the colour is appended after a comma: a code C1 with colour RED is
            ' returned as C1,RED.
            cnString = cnString & "                  Decode(Nvl(Pickupcontainers.Ppc_Color,'N'),'N',Prodescription.Ppc_Code,"
            cnString = cnString & "                  Prodescription.Ppc_Code || ',' || Pickupcontainers.Ppc_Color) Ppc_Code, "
            cnString = cnString & "                  PRODESCRIPTION.PDC_PICKUPBY,Pickupcontainers.Ppc_Color, "
            cnString = cnString & " nvl(vw_prodescription.pdn_rate,0) AS UnitAmount,"
            cnString = cnString & "                  PROCATEGORY.PCC_TYPE,commonproceduredetl.con_qty,PICKUPCONTAINERS.PPC_CONTAINER,nvl(PRODESCRIPTION.PDC_REPTYPE,'N') REPORTTYPE ,"
            ' Amount is template quantity times rate, and NVL gives 0 when either is null. For
            ' example, quantity 2 at rate 150 gives 300.
            cnString = cnString & " NVL ( (commonproceduredetl.con_qty * vw_prodescription.pdn_rate), 0.00) AS Amount"
            cnString = cnString & "    FROM prodescription, vw_prodescription,progroup,PROCATEGORY   ,commonproceduredetl,commonproceduremast,PICKUPCONTAINERS    "
            cnString = cnString & "         WHERE (PRODESCRIPTION.PDC_STATUS = 'Y') "
            cnString = cnString & "         AND PROGROUP.PG_CODE=PRODESCRIPTION.PG_CODE "
            cnString = cnString & "         AND PRODESCRIPTION.PD_CODE =  vw_prodescription.PD_CODE "
            ' The (+) marks are Oracle outer joins. A procedure with no category or no pickup
            ' container still appears, with those columns null.
            cnString = cnString & "         AND  PROCATEGORY.PC_CODE(+)= PRODESCRIPTION.PC_CODE "
            cnString = cnString & "          AND PRODESCRIPTION.pd_code = commonproceduredetl.pd_code"
            cnString = cnString & "        AND commonproceduremast.co_code = commonproceduredetl.co_code"
            cnString = cnString & "           AND PRODESCRIPTION.PPC_CODE=PICKUPCONTAINERS.PPC_CODE(+)"
            cnString = cnString & "   AND COMMONPROCEDUREMAST.co_code = '" & Replace(TemplateCode, "'", "''") & "'"

            ' The nursing filter must be added before the ORDER BY appended below, so the SQL
            ' stays valid.
            If CallFrom = "ProcSch" Then
                cnString = cnString & "          AND PRODESCRIPTION.PDC_NURSPROCEDURE = 'Y'"
            End If

            ' The rate view is filtered to the session hospital. A procedure with no rate row for
            ' this hospital is dropped, not listed with a zero rate.
            cnString = cnString & "         AND  vw_prodescription.MH_CODE ='" & System.Web.HttpContext.Current.Session("HoCode") & "' "
            cnString = cnString & "ORDER BY PRODESCRIPTION.PDC_DESC ASC "

            command.CommandText = cnString
            Using dr As OleDb.OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the drug requests for an admission that are not cancelled and whose detail line is
    ''' not marked. Each row carries generic name, medicine, outstanding quantity and request date
    ''' as text.
    ''' </summary>
    Public Function LoadPendingMedicineDetails(ByVal IpNo As String) As DataTable
        Dim oAppset As New AppSettings
        Dim Con As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim ConstrSelect As String = ""
        Dim oDS1, oDS2 As New DataTable
        Try
            sClinicalUser = oAppset.GetClinicalUser()

            Con.ConnectionString = oAppset.GetConnectionString()
            Con.Open()
            Command.Connection = Con
            ConstrSelect = " SELECT "

            ConstrSelect = ConstrSelect + "    initcap(MEDGENCOMB.CMC_DESC) AS GenericName,"
            ConstrSelect = ConstrSelect + "    MEDDESC.ITC_DESC As Medicine,"
            ' QTY is the quantity still to be issued: requested minus sold. For example, 10
            ' requested and 4 sold gives 6.
            ConstrSelect = ConstrSelect + "     (PATDRGREQDET.DRN_QTY-PATDRGREQDET.DRN_SALEQTY) AS QTY,"
            ConstrSelect = ConstrSelect + "   to_char("
            ConstrSelect = ConstrSelect + "       PATDRGREQMST.DRD_DATE,"
            ConstrSelect = ConstrSelect + "            'dd/mm/yyyy'"
            ConstrSelect = ConstrSelect + "    ) REQDATE"
            ConstrSelect = ConstrSelect + "    from "
            ConstrSelect = ConstrSelect + "   Doctor,Patient,salutation,PATDRGREQMST,PATDRGREQDET,MEDGENCOMB,MEDDESC "
            ConstrSelect = ConstrSelect + "     where "
            ' Doctor and salutation are outer-joined, so a missing doctor or salutation does not
            ' drop the request. Patient is an inner join, so a request whose patient number has no
            ' patient row is left out.
            ConstrSelect = ConstrSelect + "  PATDRGREQMST.DO_CODE = doctor.DO_CODE(+)"
            ConstrSelect = ConstrSelect + "  and PATDRGREQMST.PT_NO= patient.PT_NO"
            ConstrSelect = ConstrSelect + "  and patient.SA_CODE=salutation.SA_CODE(+)"
            ConstrSelect = ConstrSelect + "  and PATDRGREQMST.DRC_CANCEL is null "
            ' NVL treats an unset mark as 'N', so detail lines that were never marked count as
            ' pending.
            ConstrSelect = ConstrSelect + "  and NVL(PATDRGREQDET.DRC_MARK,'N')='N' "
            ConstrSelect = ConstrSelect + "  and PATDRGREQMST.DR_SLNO = PATDRGREQDET.DR_SLNO "
            ConstrSelect = ConstrSelect + "  and MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE "
            ConstrSelect = ConstrSelect + "  and MEDDESC.IT_CODE = PATDRGREQDET.IT_CODE "
            ' Only the IP number limits the rows; this query has no hospital filter from the
            ' session.
            ConstrSelect = ConstrSelect + "  and PATDRGREQMST.IP_NO='" + Replace(IpNo, "'", "''") + "' "
            ConstrSelect = ConstrSelect + "  order by REQDATE desc"
            Command.CommandText = ConstrSelect
            Using dr As OleDb.OleDbDataReader = Command.ExecuteReader()
                oDS2.Load(dr)
            End Using
            Con.Close()
            Return oDS2
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure requests for an admission that are not cancelled and whose detail line
    ''' is marked N, with procedure name, quantity and request date as text.
    ''' </summary>
    Public Function LoadPendingProcedureList(ByVal IpNo As String) As DataTable
        Dim oAppset As New AppSettings
        Dim Con As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim ConstrSelect As String = ""
        Dim oDS1, oDS2 As New DataTable
        Try
            sClinicalUser = oAppset.GetClinicalUser()

            Con.ConnectionString = oAppset.GetConnectionString()
            Con.Open()
            Command.Connection = Con

            ConstrSelect = " SELECT "
            ConstrSelect = ConstrSelect + "    initcap(PRODESCRIPTION.PDC_DESC) AS PROCEDURE,"
            ConstrSelect = ConstrSelect + "    PATPROCDREQDET.PRN_QTY AS QTY,"
            ConstrSelect = ConstrSelect + "   to_char("
            ConstrSelect = ConstrSelect + "       PATPROCDREQMST.PRD_DATE,"
            ConstrSelect = ConstrSelect + "            'dd/mm/yyyy'"
            ConstrSelect = ConstrSelect + "    ) REQDATE"
            ConstrSelect = ConstrSelect + "    from "
            ConstrSelect = ConstrSelect + "   Doctor,Patient,salutation,PATPROCDREQMST,PATPROCDREQDET,PRODESCRIPTION "
            ConstrSelect = ConstrSelect + "     where "
            ConstrSelect = ConstrSelect + "  PATPROCDREQMST.DO_CODE = doctor.DO_CODE(+)"
            ConstrSelect = ConstrSelect + "  and PATPROCDREQMST.PT_NO= patient.PT_NO"
            ConstrSelect = ConstrSelect + "  and patient.SA_CODE = salutation.SA_CODE(+)"
            ConstrSelect = ConstrSelect + "  and PATPROCDREQMST.PRC_CANCEL is null "
            ' Unlike the drug query, this test has no NVL. A detail line whose mark is null fails
            ' the comparison and is not listed as pending.
            ConstrSelect = ConstrSelect + "  and PATPROCDREQDET.PAC_MARK ='N' "
            ConstrSelect = ConstrSelect + "  and PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO "
            ConstrSelect = ConstrSelect + "  and PRODESCRIPTION.PD_CODE = PATPROCDREQDET.PD_CODE "
            ConstrSelect = ConstrSelect + "  and PATPROCDREQMST.IP_NO='" + Replace(IpNo, "'", "''") + "' "
            ConstrSelect = ConstrSelect + "  order by REQDATE ASC"
            Command.CommandText = ConstrSelect
            Using dr As OleDb.OleDbDataReader = Command.ExecuteReader()
                oDS2.Load(dr)
            End Using
            Con.Close()
            Return oDS2
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels one quick result inside a single transaction. It unchecks the test result, flags the
    ''' quick-result row and the bill header and detail as cancelled, and writes a log row. Callers
    ''' get True when the log insert affects a row and the transaction commits, and False after a
    ''' rollback or an error.
    ''' </summary>
    Public Function CancelQuickResult(ByVal PdCode As String, ByVal BMCSlno As String, ByVal BMCnt As String, ByVal PdCodeSub As String, ByVal PatientNo As String, ByVal CancelReason As String, ByVal QRCSlno As String) As Boolean
        Dim dt As New DataTable
        Dim oAppset As New AppSettings
        Dim command As New OleDb.OleDbCommand
        Dim Con1 As New OleDb.OleDbConnection
        Dim cnString As String = ""
        Dim trans As OleDb.OleDbTransaction = Nothing
        Try
            Con1.ConnectionString = oAppset.GetConnectionString()
            Con1.Open()
            command.Connection = Con1
            ' The command is enlisted in the transaction before any statement runs, so all five
            ' statements commit or roll back together.
            trans = Con1.BeginTransaction()
            command.Transaction = trans

            ' The test result is found by bill number, bill count, procedure code and
            ' sub-procedure code. Setting TSC_CHECKED to 'N' returns it to the unchecked state.
            cnString = "UPDATE TESTRESULT SET TSC_CHECKED='N'"
            cnString = cnString + " WHERE BMC_SLNO='" + Replace(BMCSlno, "'", "''") + "' AND BMC_CNT='" + Replace(BMCnt, "'", "''") + "'"
            cnString = cnString + " AND PD_CODE='" + Replace(PdCode, "'", "''") + "' AND TSC_PDCODESUB='" + Replace(PdCodeSub, "'", "''") + "'"

            command.CommandText = cnString
            command.ExecuteNonQuery()

            ' Only QRC_SLNO identifies the quick-result row. Its other columns are not compared
            ' with the bill values passed in.
            cnString = "UPDATE QUICKRESULTS SET QRC_CANCEL='Y'"
            cnString = cnString + " WHERE QRC_SLNO='" + Replace(QRCSlno, "'", "''") + "'"

            command.CommandText = cnString
            command.ExecuteNonQuery()

            'Ver1.3
            cnString = " update BILLMAST "
            ' The bill header is matched by bill number alone, so every count under that bill
            ' number is marked 'C'. The session user is recorded as the cancelling user.
            cnString = cnString & "set BMC_CANCEL='C',BMC_CANUSCODE='" & System.Web.HttpContext.Current.Session("UserCode").ToString & "' "
            cnString = cnString & "where BMC_SLNO='" + Replace(BMCSlno, "'", "''") + "' "
            command.CommandText = cnString
            command.ExecuteNonQuery()
            'Ver1.3

            cnString = "UPDATE BILLDETL SET BMC_CANCEL='C'"
            ' The bill detail update also matches count and procedure code, so only the line for
            ' this procedure is cancelled.
            cnString = cnString + " WHERE BMC_SLNO='" + Replace(BMCSlno, "'", "''") + "' AND BMC_CNT='" + Replace(BMCnt, "'", "''") + "' AND PD_CODE='" + Replace(PdCode, "'", "''") + "'"

            command.CommandText = cnString
            command.ExecuteNonQuery()

            ' The log row records who cancelled the result, when and why. Action 'C' and fixed
            ' text name the quick-result screen as the source.
            cnString = "       INSERT INTO TESTRESULT_LOG (BMC_SLNO, "
            cnString = cnString & "                            BMC_CNT, "
            cnString = cnString & "                            PD_CODE, "
            cnString = cnString & "                            TSC_PDCODESUB, "
            cnString = cnString & "                            PT_NO, "
            cnString = cnString & "                            TSC_RESULT, "
            cnString = cnString & "                            TSN_RESULT, "
            cnString = cnString & "                            TSD_EDDATE, "
            cnString = cnString & "                            TSC_EDUSCODE, "
            cnString = cnString & "                            TSC_ACTION, "
            cnString = cnString & "                            TSC_REASON, "
            cnString = cnString & "                            TSC_MODIFIEDFROM, "
            cnString = cnString & "                            TSC_NORMAL, "
            cnString = cnString & "                            TSN_FROM_NORM, "
            cnString = cnString & "                            TSN_TO_NORM, "
            cnString = cnString & "                            PANIC_FROM, "
            cnString = cnString & "                            PANIC_TO, "
            cnString = cnString & "                            TSC_PREPUSCODE, "
            cnString = cnString & "                            TSD_ENTDATE, "
            cnString = cnString & "                            TSC_CHECKUSCODE, "
            cnString = cnString & "                            TSD_CHECKDATE, "
            cnString = cnString & "                            TSC_FCHECKUSCODE, "
            cnString = cnString & "                            TSD_FCHECKDATE) "
            cnString = cnString & "     VALUES ('" + Replace(BMCSlno, "'", "''") + "', "
            cnString = cnString & "             '" + Replace(BMCnt, "'", "''") + "', "
            cnString = cnString & "             '" + Replace(PdCode, "'", "''") + "', "
            cnString = cnString & "             '" + Replace(PdCodeSub, "'", "''") + "', "
            cnString = cnString & "             '" + Replace(PatientNo, "'", "''") + "', "
            ' The result values, normal ranges, panic limits and the preparing, checking and
            ' final-checking users and dates are all logged as NULL for a cancellation.
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            ' The database clock (sysdate) stamps the edit date, not the web server's clock.
            cnString = cnString & "             sysdate, "
            cnString = cnString & "             '" & System.Web.HttpContext.Current.Session("UserCode") & "', "
            cnString = cnString & "             'C', "
            cnString = cnString & "             '" + Replace(CancelReason, "'", "''") + "', "
            cnString = cnString & "             'RESULT CANCELLED FROM QUICK RESULT', "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL, "
            cnString = cnString & "             NULL) "

            command.CommandText = cnString
            ' The Integer row count converts to Boolean, so any non-zero count commits. Only this
            ' insert's count is tested, so earlier updates that matched no rows still commit.
            If command.ExecuteNonQuery() Then
                trans.Commit()
                Return True
            Else
                trans.Rollback()
                Return False
            End If

        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After a commit or rollback, the transaction's Connection is Nothing. The check rolls
            ' back only a transaction that is still open, for example when a statement threw
            ' partway through.
            If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            command.Dispose()
            Con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks a proposed occupancy date for an admission and returns a code. "LL" means it is not
    ''' after the latest existing occupancy. "LA" means it is not after the admission date. "SU"
    ''' means it falls inside the back-dating window set by ipn_days. "LG" means it is older than
    ''' that window. "ER" means an error occurred. Each comparison needs a strictly later time, so
    ''' an equal time fails the check.
    ''' </summary>
    Public Function CheckOccupDate(ByVal _OccuDate As DateTime, ByVal _ipno As String) As String
        Dim oAppset As New AppSettings
        Dim Con As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        Dim ConstrSelect As String = ""
        Dim OccuSDate, IpAdmissDate As Date
        Dim MaxOccuDate As String = ""
        Dim IpAdmissDate1 As String = ""
        Dim iRets As Integer = 0
        Dim iRet2 As Integer = 0
        Dim iret3 As Integer
        Try
            Con.ConnectionString = oAppset.GetConnectionString()
            Con.Open()
            Command.Connection = Con

            ' MAX over the admission's occupancy rows returns a single value. It is DBNull when
            ' the admission has no occupancy rows.
            ConstrSelect = " select max(RMD_OCCUPDATE) from rmall where ip_no='" & Replace(_ipno, "'", "''") & "'"
            Command.CommandText = ConstrSelect
            ' IIf turns a DBNull result into an empty string. Otherwise the date is converted to
            ' text here and parsed back with CDate below.
            MaxOccuDate = IIf(IsDBNull(Command.ExecuteScalar()) = True, "", Command.ExecuteScalar())
            ' With no earlier occupancy, iRets stays 0 and the method returns "LL". An admission
            ' without occupancy rows can therefore never pass this check.
            If MaxOccuDate.Trim <> "" Then
                OccuSDate = CDate(MaxOccuDate)
                iRets = DateTime.Compare(_OccuDate, OccuSDate)
            End If
            ' A positive result from DateTime.Compare means the proposed date is later than the
            ' latest occupancy.
            If iRets > 0 Then
                ' Same pattern for the admission date: an empty or null date leaves iRet2 at 0,
                ' which leads to "LA".
                ConstrSelect = "select ipd_date from ipadmiss where ip_no='" + Replace(_ipno, "'", "''") + "'"
                Command.CommandText = ConstrSelect
                IpAdmissDate1 = IIf(IsDBNull(Command.ExecuteScalar()) = True, "", Command.ExecuteScalar())
                If IpAdmissDate1.Trim <> "" Then
                    IpAdmissDate = CDate(IpAdmissDate1)
                    iRet2 = DateTime.Compare(_OccuDate, IpAdmissDate)
                End If
                If iRet2 > 0 Then
                    ' ipn_days for the session hospital sets how many days back a date may go. NVL
                    ' makes a null setting 0. When no ipparam row exists, ExecuteScalar returns
                    ' Nothing, which converts to 0.
                    ConstrSelect = "select Nvl(ipn_days,0) from ipparam where mh_code ='" & System.Web.HttpContext.Current.Session("hoCode") & "'"
                    Command.CommandText = ConstrSelect
                    Dim iDays As Integer = Command.ExecuteScalar()
                    ' The cutoff is the current moment minus ipn_days. For example, with ipn_days
                    ' 3, a date 2 days ago compares greater and gives "SU", and a date 5 days ago
                    ' gives "LG". With 0 days, any past date gives "LG".
                    iret3 = DateTime.Compare(_OccuDate, Date.Now.AddDays(-iDays))
                    If iret3 > 0 Then
                        Return "SU"
                    Else
                        Return "LG"
                    End If
                Else
                    Return "LA"
                End If
            Else
                Return "LL"
            End If
        Catch ex As Exception
            oAppset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure, including a date string CDate cannot parse, is logged and reported as
            ' "ER" rather than thrown.
            Return "ER"
        Finally
            Command.Dispose()
            Con.Dispose()
        End Try
    End Function

End Class
