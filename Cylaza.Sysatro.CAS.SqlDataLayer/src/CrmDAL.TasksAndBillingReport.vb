' Runs Oracle queries through OLE DB for patient billing reports, patient details and a per-user
' CRM task list, and writes task rows. The read methods use the class-level connection and command
' fields. Each one sets the connection string, opens the connection, clears the parameter list,
' builds the SQL text, binds values by position to ? placeholders, and loads the reader into a new
' DataTable. Dates go into the SQL as dd/MM/yyyy text that TO_DATE reads back, while patient,
' hospital and user codes go through parameters. SaveTask instead makes its own connection,
' command and transaction, so its writes commit or roll back together. On error, the reads log and
' rethrow a new exception carrying only the message, while SaveTask logs, rolls back and returns
' False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class CrmDAL

    ''' <summary>
    ''' Returns one row per doctor, procedure and bill-detail date for one patient, with summed
    ''' money and quantities. The todate argument is used as the lower date bound and fromdate as
    ''' the upper one, both inclusive at midnight of that day. An empty MHCode drops the hospital
    ''' filter; any other value adds it as the second parameter.
    ''' </summary>
    Public Function getAllDoctordrsOrdering(ByVal ptno As String, ByVal todate As Date, ByVal fromdate As Date, Optional ByVal MHCode As String = "") As DataTable
        Dim _OutData As DataTable
        Dim sqlText As String = ""
        _OutData = New DataTable
        Try
            ' The connection and command are class-level fields reused by the other methods, so
            ' every call sets the connection string and clears the parameter list. Leftover
            ' parameters would shift the positional bindings.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' ROW_NUMBER orders by doctor name only, so rows under one doctor get serial numbers
            ' in no fixed order among themselves. A null doctor name from the outer join sorts
            ' last under Oracle's default ascending order.
            sqlText += "SELECT ROW_NUMBER() OVER (order by DOCTOR.DOC_NAME) ""Sl No"", "
            sqlText += "  initcap(DOCTOR.DOC_NAME) ""Doctor"", "
            sqlText += "  initcap(PRODESCRIPTION.PDC_DESC) ""Procedure"", "
            ' Gross is rebuilt as net plus discount. A line with net 900 and discount 100 adds
            ' 1000 to Gross Amount, 100 to Discount and 900 to Net Amount.
            sqlText += "  SUM(BILLDETL.BMN_NETAMT + BILLDETL.BMN_DISAMT) ""Gross Amount"", "
            sqlText += "  SUM(BILLDETL.BMN_DISAMT) ""Discount"", "
            sqlText += "  SUM(BILLDETL.BMN_NETAMT) ""Net Amount"", "
            sqlText += "  SUM( "
            ' Quantities are split by the bill header's BMC_IPOP: 'I' counts toward IP Qty and 'O'
            ' toward OP Qty. Total Qty sums every line, so a header with any other or null value
            ' adds to Total only. Lines of qty 2 (I), 3 (O) and 1 (null) give 2, 3 and 6.
            sqlText += "  CASE "
            sqlText += "    WHEN BILLMAST.BMC_IPOP='I' "
            sqlText += "    THEN BILLDETL.PDN_QTY "
            sqlText += "    ELSE 0 "
            sqlText += "  END) ""IP Qty"", "
            sqlText += "  SUM( "
            sqlText += "  CASE "
            sqlText += "    WHEN BILLMAST.BMC_IPOP='O' "
            sqlText += "    THEN BILLDETL.PDN_QTY "
            sqlText += "    ELSE 0 "
            sqlText += "  END) ""OP Qty"", "
            sqlText += "  SUM(BILLDETL.PDN_QTY) ""Total Qty"" , "
            sqlText += "  doctor.do_code, "
            sqlText += "  BILLDETL.BMD_DATE "
            sqlText += "FROM BILLDETL, "
            sqlText += "  billmast, "
            sqlText += "  PRODESCRIPTION, "
            sqlText += "  DOCTOR "
            ' The (+) is Oracle's outer join marker on DOCTOR, so bill lines whose doctor code is
            ' null or unmatched are still reported, with empty doctor columns. PRODESCRIPTION is
            ' an inner join, so lines without a known procedure are dropped.
            sqlText += "WHERE (DOCTOR.DO_CODE(+)          = billdetl.bmc_DO_CODE) "
            sqlText += "AND (PRODESCRIPTION.PD_CODE       = BILLDETL.PD_CODE) "
            ' BMD_DATE is compared without TRUNC. If it holds a time of day, a line later than
            ' midnight on the upper-bound day falls outside the range.
            sqlText += "AND (BILLDETL.BMD_DATE           >= TO_DATE ('" & _genFun.GetDateString(todate, "dd/MM/yyyy") & " ', 'dd/MM/yyyy') "
            sqlText += "AND BILLDETL.BMD_DATE            <= TO_DATE ('" & _genFun.GetDateString(fromdate, "dd/MM/yyyy") & " ', 'dd/MM/yyyy')) "
            ' NVL treats a null cancel flag as 'N', so only lines flagged with some other value
            ' are excluded.
            sqlText += "AND ( NVL(BILLDETL.BMC_CANCEL,'N')='N' ) "
            sqlText += "AND billmast.bmc_slno =billdetl.bmc_slno "
            ' OLE DB binds ? by position, not by name. PT_NO is the first value and MH_CODE, when
            ' present, the second, matching the placeholder order in the text. A null ptno becomes
            ' an empty string, which Oracle treats as NULL, so it matches no rows.
            sqlText += "AND billmast.PT_NO    =? "
            _OleDbCommand.Parameters.AddWithValue("PT_NO", If(ptno, ""))
            If (MHCode <> "") Then
                sqlText += "AND BILLMAST.MH_CODE  =? "
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", MHCode)
            End If
            ' Grouping includes BMD_DATE, so one doctor and procedure billed on three different
            ' dates yields three rows, newest first within that doctor and procedure.
            sqlText += "GROUP BY DOCTOR.DOC_NAME, "
            sqlText += "  PRODESCRIPTION.PDC_DESC , "
            sqlText += "  doctor.do_code, "
            sqlText += "  BILLDETL.BMD_DATE "
            sqlText += "ORDER BY DOCTOR.DOC_NAME, "
            sqlText += "  PRODESCRIPTION.PDC_DESC, "
            sqlText += "  BILLDETL.BMD_DATE DESC"

            _OleDbCommand.CommandText = sqlText
            Using sdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _OutData.Load(sdr)
            End Using
            Return _OutData
        Catch ex As Exception
            ' Building the log text reads HttpContext.Current.Request, so this path expects to run
            ' inside a web request. The rethrown exception carries only the message; the full
            ' exception goes to the log.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            ' Both class-level fields are disposed here, after success or failure.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the row for one patient number, joined to its salutation, with name, age, address,
    ''' contact and alert columns shaped for display. The table is empty when no patient matches.
    ''' </summary>
    Public Function GetPatientDetails(ByVal ptno As String) As DataTable
        Dim _OutData As DataTable
        Dim sqlText As String = ""
        _OutData = New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            sqlText += "SELECT A.PT_NO AS PtNo, "
            sqlText += "  A.PTD_DATE   AS PtDate, "
            ' The scalar subquery gives every row the same hospital code and needs HOSPITAL to
            ' hold at most one row. With more rows, Oracle raises an error, and the method logs it
            ' and rethrows.
            sqlText += "  (SELECT HO_CODE FROM HOSPITAL "
            sqlText += "  )                     AS HospitalCode , "
            sqlText += "  B.SA_CODE             AS SalutationCode, "
            sqlText += "  InitCap(B.SAC_ALIAS)  AS Salutation, "

            sqlText += "  InitCap(A.PTC_PTNAME) AS PtFullName, "
            sqlText += "  A.FIRSTNAME           AS PtFirstName, "
            sqlText += "  A.MIDDLENAME          AS PtMiddleName, "
            sqlText += "  A.LASTNAME            AS PtLastName , "
            sqlText += "  A.PTC_SEX             AS PtGender, "
            sqlText += "  A.PTD_DOB             AS PtDOB, "

            ' Each non-zero age part gets its unit and a trailing space, and zero or null parts
            ' drop out. Year 5, month 0, day 3 gives '5Y 3D '; all three zero gives an empty
            ' value.
            sqlText += "  DECODE(NVL(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE "
            sqlText += "  ||'Y ') "
            sqlText += "  || DECODE(NVL(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE "
            sqlText += "  || 'M ') "
            sqlText += "  || DECODE(NVL(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE "
            sqlText += "  ||'D ')      AS PtAge, "

            sqlText += "  A.PTC_LOADD1 AS PtAddress1, "
            sqlText += "  A.PTC_LOADD2 AS PtAddress2, "
            sqlText += "  A.PTC_LOADD3 AS PtAddress3, "
            sqlText += "  A.PTC_LOADD4 AS PtAddress4, "

            ' Only the first three address lines are joined. Oracle treats a null part as empty,
            ' so lines 'A', null and 'C' give 'A,,C'.
            sqlText += "  A.PTC_LOADD1 "
            sqlText += "  ||',' "
            sqlText += "  ||A.PTC_LOADD2 "
            sqlText += "  ||',' "
            sqlText += "  ||A.PTC_LOADD3             AS AddressAll, "

            sqlText += "  A.PTC_LOPIN                AS PtPinCode, "
            sqlText += "  A.PTC_LOPHONE              AS PtPhone, "
            sqlText += "  A.PTC_MOBILE               AS PtMobile, "
            sqlText += "  A.PTC_EMAIL                AS PtEmail, "
            sqlText += "  A.PTC_SERVNO               AS PtServiceNo, "
            sqlText += "  A.PTC_CIVILCARDNO          AS PtCivilCardNo, "
            sqlText += "  A.PTC_PATIENTIMAGENAME     AS PtPhoto, "
            sqlText += "  A.PTD_EDDATE               AS EditDate , "
            sqlText += "  InitCap(A.PTC_NATIONALITY) AS PtNationality, "
            sqlText += "  A.IS_CODE SourceInfoCode, "
            ' A null alert flag reads as 'N'. NVL with '' still yields null in Oracle, so null
            ' remarks and relation stay null.
            sqlText += "  NVL(A.Ptc_alert,'N') PtAlert, "
            sqlText += "  NVL(A.ptc_alertrem, '') PtAlertRemarks, "
            sqlText += "  NVL(A.ptc_relation,'') ptc_relation, "
            sqlText += "  A.PT_CODE AS PTCODE "
            sqlText += "FROM PATIENT A, "
            sqlText += "  salutation B "
            sqlText += "WHERE ( A.PT_NO = ? ) "
            _OleDbCommand.Parameters.AddWithValue("PT_NO", If(ptno, ""))
            ' The (+) keeps the patient row when its salutation code is null or unknown, leaving
            ' the salutation columns empty.
            sqlText += "AND A.SA_CODE   =B.SA_CODE(+) "
            ' Column 6 is PtFullName, counting PtNo as 1.
            sqlText += "ORDER BY 6"

            _OleDbCommand.CommandText = sqlText
            Using sdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _OutData.Load(sdr)
            End Using

            ' The connection is closed here and again in Finally; closing an already closed
            ' connection does nothing. In this method the class-level fields are closed, not
            ' disposed.
            _sqlCon.Close()
            Return _OutData
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _sqlCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new task when CTN_SLNO is 0; otherwise it sets or clears completion on an existing
    ''' task owned by US_CODE. Opening the connection and starting the transaction happen before
    ''' Try, so a failure there reaches the caller as an exception instead of False.
    ''' </summary>
    Public Function SaveTask(ByVal _dashboard As Core.CrmDashBoard) As Boolean
        Dim objappSetting As New AppSettings
        Dim oraCmd As New OleDb.OleDbCommand
        Dim dbTran As OleDbTransaction
        Dim sqlCon As New OleDbConnection
        Dim sqlText As String = ""
        Dim ctnslno As Integer
        Dim retVal As Integer
        ' A local connection and command are used instead of the class-level fields, so this
        ' transaction stays apart from the report methods.
        sqlCon.ConnectionString = objappSetting.GetConnectionString()
        sqlCon.Open()
        oraCmd.Connection = sqlCon
        dbTran = sqlCon.BeginTransaction()
        oraCmd.Transaction = dbTran
        retVal = 0
        Try
            If (_dashboard.CTN_SLNO = 0) Then
                ' The exclusive lock lasts until commit or rollback, so two callers cannot both
                ' read the same maximum and insert the same number.
                oraCmd.CommandText = "LOCK TABLE CRMTASKLIST IN EXCLUSIVE MODE"
                oraCmd.ExecuteNonQuery()
                sqlText = "select NVL(MAX(CTN_SLNO),0) from CRMTASKLIST"
                oraCmd.CommandText = sqlText
                ' retVal receives the current maximum. ctnslno comes from running the same query
                ' again and adding one, so an empty table gives 0 and a first task number of 1,
                ' and a maximum of 41 gives 42.
                retVal = CInt(oraCmd.ExecuteScalar())
                ctnslno = CInt(oraCmd.ExecuteScalar() + 1)
                sqlText = "INSERT INTO CRMTASKLIST(CTN_SLNO, "
                sqlText += " CTC_TASKNAME,"
                sqlText += " CTD_POSTDATE, "
                sqlText += " CTC_COMPLETED, "
                sqlText += " US_CODE)  "
                sqlText += "  VALUES( "
                ' The new number goes into the text directly. The task name and user code are
                ' bound, in that order, to the two ? placeholders.
                sqlText += " " & ctnslno & ", "
                sqlText += " ?,"
                oraCmd.Parameters.AddWithValue("CTC_TASKNAME", If(_dashboard.CTC_TASKNAME, ""))
                ' The post date comes from the database clock through SYSDATE, and every new task
                ' starts as not completed.
                sqlText += "  SYSDATE ,"
                sqlText += " 'N', "
                sqlText += " ?)"
                oraCmd.Parameters.AddWithValue("US_CODE", If(_dashboard.US_CODE, ""))
                oraCmd.CommandText = sqlText
                oraCmd.ExecuteNonQuery()
                sqlText = ""
            Else
                ' Only 'Y' and 'N' build an UPDATE. Any other value leaves the text empty, so
                ' ExecuteNonQuery throws and the Catch rolls back and returns False. Because of
                ' the US_CODE condition, a task of another user is left untouched; zero rows
                ' updated still commits and returns True.
                If (_dashboard.CTC_COMPLETED = "Y") Then
                    sqlText += " UPDATE CRMTASKLIST SET CTC_COMPLETED='Y' ,CTD_COMPLETEDON=SYSDATE   "
                    sqlText = sqlText & "     WHERE CTN_SLNO='" & _dashboard.CTN_SLNO & "' AND US_CODE =? "
                    oraCmd.Parameters.AddWithValue("US_CODE", If(_dashboard.US_CODE, ""))
                ElseIf (_dashboard.CTC_COMPLETED = "N") Then
                    ' Assigning '' sets CTD_COMPLETEDON to NULL in Oracle, so reopening a task
                    ' clears its completion date.
                    sqlText += " UPDATE CRMTASKLIST SET CTC_COMPLETED='N' ,CTD_COMPLETEDON=''  "
                    sqlText = sqlText & "     WHERE CTN_SLNO='" & _dashboard.CTN_SLNO & "' AND US_CODE =? "
                    oraCmd.Parameters.AddWithValue("US_CODE", If(_dashboard.US_CODE, ""))
                End If
                oraCmd.CommandText = sqlText
                oraCmd.ExecuteNonQuery()
                sqlText = ""
            End If
            dbTran.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes the insert or update and releases the table lock taken for a new
            ' task.
            dbTran.Rollback()
            objappSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                       & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oraCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's open tasks plus the tasks completed since the start of today, newest post
    ''' date first.
    ''' </summary>
    Public Function GetTaskDetails(ByVal _dashboard As CrmDashBoard) As DataTable
        Dim _OutDt As DataTable
        Dim sqlText As String = ""
        _OutDt = New DataTable
        ' Today's date comes from the web server clock, not the database's SYSDATE. Invariant
        ' culture keeps the dd/MM/yyyy text independent of the thread's culture. At any hour of a
        ' day it selects tasks completed from midnight of that day onward.
        Dim fDate As String = Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlText += " SELECT CTN_SLNO,CTD_POSTDATE,CTC_TASKNAME,"
            sqlText += "    CTC_COMPLETED FROM CRMTASKLIST "
            sqlText += "WHERE CTC_COMPLETED='N' AND US_CODE= ?"
            ' The same user code is bound twice because each half of the UNION ALL has its own
            ' placeholder. The different names do not matter, since OLE DB binds by order.
            _OleDbCommand.Parameters.AddWithValue("US_CODE1", If(_dashboard.US_CODE, ""))
            sqlText += " UNION ALL"
            sqlText += " SELECT CTN_SLNO,CTD_POSTDATE,CTC_TASKNAME,"
            ' A completed task with a null CTD_COMPLETEDON fails this comparison and is not shown.
            ' No task appears in both halves, because the CTC_COMPLETED values differ.
            sqlText += "   CTC_COMPLETED FROM CRMTASKLIST WHERE US_CODE= ? AND CTD_COMPLETEDON>=TO_DATE('" & fDate & "','dd/MM/yyyy') AND CTC_COMPLETED='Y' "
            _OleDbCommand.Parameters.AddWithValue("US_CODE2", If(_dashboard.US_CODE, ""))
            ' This ORDER BY sorts the combined result of both halves.
            sqlText += " ORDER BY CTD_POSTDATE DESC  "
            _OleDbCommand.CommandText = sqlText

            Using sdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _OutDt.Load(sdr)
            End Using
            Return _OutDt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                       & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists, for each visit of one patient in the date range, the counter billing lines and the
    ''' pharmacy billing lines tied to that visit, as one table sorted by visit date, newest first.
    ''' Unlike getAllDoctordrsOrdering, the MH_CODE filter is always applied. An empty MHCode binds
    ''' an empty string, which Oracle compares as NULL, so no rows match.
    ''' </summary>
    Public Function VisitWiseBillingReport(ByVal ptno As String, ByVal fromdate As Date, ByVal todate As Date, Optional ByVal MHCode As String = "") As DataTable
        Dim _OutDt As DataTable
        Dim sqlText As String = ""
        _OutDt = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlText += "SELECT * "
            sqlText += "FROM "
            sqlText += "  (SELECT VS_NO, "
            sqlText += "    VSD_DATE, "
            sqlText += "    VISITDATE, "
            sqlText += "    DOCNAME, "
            sqlText += "    CSC_ALIAS, "
            sqlText += "    VSN_TOKEN, "
            sqlText += "    BM_NO billno, "
            sqlText += "    BMD_DATE, "
            sqlText += "    QTY, "
            ' Counter lines have no loose quantity, so a typed null fills that column to line up
            ' with the pharmacy half of the UNION ALL.
            sqlText += "    CAST(NULL AS INTEGER) LOOSE, "
            ' For counter lines, RATE holds gross (net plus discount) and AMT holds net. In the
            ' pharmacy half they hold the item's actual MRP and the summed bill amount.
            sqlText += "    GROSS RATE, "
            sqlText += "    NET AMT, "
            sqlText += "    PDC_DESC PROCEDURE, "
            sqlText += "    TYPE Type "
            sqlText += "  FROM "
            sqlText += "    (SELECT VISITDETL.VS_NO, "
            sqlText += "      TO_CHAR(VISITDETL.VSD_DATE,'dd/mm/yyyy') VSD_DATE, "
            sqlText += "      TO_DATE(VISITDETL.VSD_DATE,'dd/mm/yyyy') VISITDATE, "
            ' A doctor without a salutation alias shows just the name; otherwise the alias and
            ' name are joined with a space.
            sqlText += "      DECODE(NVL(salutation.sac_alias,'N'),'N', DOCTOR.DOC_NAME, salutation.sac_alias "
            sqlText += "      ||' ' "
            sqlText += "      ||DOCTOR.DOC_NAME) docname, "
            sqlText += "      CSESSION.CSC_ALIAS, "
            sqlText += "      VISITDETL.VSN_TOKEN, "
            ' VSC_FEES here is the token followed by 'Yes' or 'No' from the fees flag. Token 12
            ' with flag 'Y' gives '12 Yes'.
            sqlText += "      VISITDETL.VSN_TOKEN "
            sqlText += "      || ' ' "
            sqlText += "      || "
            sqlText += "      CASE "
            sqlText += "        WHEN VISITDETL.VSC_FEES ='Y' "
            sqlText += "        THEN 'Yes' "
            sqlText += "        ELSE 'No' "
            sqlText += "      END AS VSC_FEES , "
            sqlText += "      VISITDETL.vsD_refund , "
            sqlText += "      VISITDETL.US_CODE, "
            sqlText += "      doctor.doc_name, "
            sqlText += "      USERS.USC_NAME, "
            sqlText += "      PROCATEGORY.PC_CODE, "
            sqlText += "      PROCATEGORY.PCC_DESC TYP, "
            sqlText += "      'Counter Billing' TYPE, "
            sqlText += "      PRODESCRIPTION.PDC_DESC, "
            sqlText += "      BILLMAST.BM_NO, "
            sqlText += "      OUTLET.OUC_ALIAS, "
            sqlText += "      TO_CHAR(BILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE, "
            sqlText += "      BILLDETL.BMN_NETAMT + BILLDETL.BMN_DISAMT gross, "
            sqlText += "      BILLDETL.BMN_DISAMT dis, "
            sqlText += "      BILLDETL.BMN_NETAMT net, "
            sqlText += "      BILLDETL.PDN_QTY qty, "
            sqlText += "      CASE "
            sqlText += "        WHEN billmast.bmc_cacr ='C' "
            sqlText += "        THEN 'Cash' "
            sqlText += "        WHEN billmast.bmc_cacr ='R' "
            sqlText += "        THEN 'Credit' "
            sqlText += "        WHEN billmast.bmc_cacr =' m' "
            sqlText += "        THEN 'Complementary' "
            sqlText += "        ELSE 'OP Credit' "
            sqlText += "      END AS bmc_cacr , "
            sqlText += "      BILLMAST.US_CODE, "
            sqlText += "      billmast.bmc_cacr bmc_cacrcode "
            sqlText += "    FROM CSESSION, "
            sqlText += "      VISITDETL, "
            sqlText += "      salutation, "
            sqlText += "      USERS, "
            sqlText += "      DOCTOR, "
            sqlText += "      BILLDETL, "
            sqlText += "      PRODESCRIPTION, "
            sqlText += "      PROGROUP, "
            sqlText += "      PROCATEGORY, "
            sqlText += "      BILLMAST, "
            sqlText += "      OUTLET "
            sqlText += "    WHERE doctor.SA_CODE  = salutation.SA_CODE(+) "
            sqlText += "    AND VISITDETL.CS_CODE = CSESSION.CS_CODE "
            sqlText += "    AND VISITDETL.DO_CODE = DOCTOR.DO_CODE "
            sqlText += "    AND VISITDETL.US_CODE = USERS.US_CODE "
            ' Placeholders appear in the order PT_NO1, MH_CODE1, PT_NO2, MH_CODE2, and the
            ' parameters are added in that same order. OLE DB needs this because it binds by
            ' position.
            sqlText += "    AND VISITDETL.PT_NO            = ? "
            _OleDbCommand.Parameters.AddWithValue("PT_NO1", If(ptno, ""))
            ' fromdate and todate are formatted as dd/MM/yyyy text without a time part.
            ' TO_DATE reads that text as dd/mm/yyyy. TRUNC drops the visit's
            ' time, so any visit on the todate day is kept.
            sqlText += "    AND TRUNC(VISITDETL.VSD_DATE) >= TO_DATE('" & _genFun.GetDateString(fromdate, "dd/MM/yyyy") & "', 'dd/mm/yyyy') "
            sqlText += "    AND TRUNC(VISITDETL.VSD_DATE) <= TO_DATE('" & _genFun.GetDateString(todate, "dd/MM/yyyy") & "', 'dd/mm/yyyy') "
            sqlText += "    AND VISITDETL.mh_code          = ? "
            _OleDbCommand.Parameters.AddWithValue("MH_CODE1", If(MHCode, ""))
            ' Visits are tied to counter bills through VSC_SLNO, so a visit without a counter bill
            ' contributes no counter rows.
            sqlText += "    AND Visitdetl.Vsc_Slno         =Billmast.Vsc_Slno "
            sqlText += "    AND PROCATEGORY.PC_CODE        = PROGROUP.PC_CODE "
            sqlText += "    AND PROGROUP.PG_CODE           = PRODESCRIPTION.PG_CODE "
            sqlText += "    AND PRODESCRIPTION.PD_CODE     = BILLDETL.PD_CODE "
            sqlText += "    AND USERS.US_CODE              =BILLMAST.US_CODE "
            ' Counter lines are dropped when their line-level cancel flag holds any value, while
            ' the pharmacy half filters on the bill-level flag.
            sqlText += "    AND BILLDETL.BMC_CANCEL       IS NULL "
            sqlText += "    AND billmast.bmc_slno          =billdetl.bmc_slno "
            sqlText += "    AND OUTLET.OU_CODE             = BILLMAST.OU_CODE "
            ' The counter half selects no aggregates, so this GROUP BY merges identical counter
            ' lines of one bill into a single row. Two equal lines of qty 1 appear once, with qty
            ' 1.
            sqlText += "    GROUP BY VISITDETL.VS_NO, "
            sqlText += "      VISITDETL.VSD_DATE, "
            sqlText += "      salutation.sac_alias, "
            sqlText += "      DOCTOR.DOC_NAME, "
            sqlText += "      CSESSION.CSC_ALIAS, "
            sqlText += "      VISITDETL.VSN_TOKEN, "
            sqlText += "      VISITDETL.vsD_refund , "
            sqlText += "      VISITDETL.US_CODE, "
            sqlText += "      doctor.doc_name, "
            sqlText += "      USERS.USC_NAME, "
            sqlText += "      PROCATEGORY.PC_CODE, "
            sqlText += "      PROCATEGORY.PCC_DESC, "
            sqlText += "      PRODESCRIPTION.PDC_DESC, "
            sqlText += "      BILLMAST.BM_NO, "
            sqlText += "      OUTLET.OUC_ALIAS, "
            sqlText += "      BILLMAST.BMD_DATE, "
            sqlText += "      BILLDETL.BMN_NETAMT, "
            sqlText += "      BILLDETL.BMN_DISAMT , "
            sqlText += "      BILLDETL.PDN_QTY, "
            sqlText += "      VISITDETL.VSC_FEES, "
            sqlText += "      billmast.bmc_cacr, "
            sqlText += "      BILLMAST.US_CODE "
            sqlText += "    ORDER BY VISITDETL.VSD_DATE ASC "
            sqlText += "    ) "
            sqlText += "  UNION ALL "
            sqlText += "  SELECT VS_NO, "
            sqlText += "    VSD_DATE, "
            sqlText += "    VISITDATE, "
            sqlText += "    DOCNAME, "
            sqlText += "    CSC_ALIAS, "
            sqlText += "    VSN_TOKEN, "
            sqlText += "    BM_NO billno, "
            sqlText += "    BMD_DATE, "
            sqlText += "    QTY, "
            sqlText += "    LOOSE, "
            sqlText += "    RATE, "
            sqlText += "    AMT, "
            sqlText += "    CMC_DESC "
            sqlText += "    ||' ' "
            sqlText += "    || ITC_DESC PROCEDURE, "
            sqlText += "    Type Type "
            sqlText += "  FROM "
            sqlText += "    (SELECT VISITDETL.VS_NO, "
            sqlText += "      DOCTOR.DOC_NAME, "
            sqlText += "      TO_CHAR(VISITDETL.VSD_DATE,'dd/mm/yyyy') VSD_DATE, "
            sqlText += "      TO_DATE(VISITDETL.VSD_DATE,'dd/mm/yyyy') VISITDATE, "
            sqlText += "      DECODE(NVL(salutation.sac_alias,'N'),'N', DOCTOR.DOC_NAME, salutation.sac_alias "
            sqlText += "      ||' ' "
            sqlText += "      ||DOCTOR.DOC_NAME) docname, "
            sqlText += "      CSESSION.CSC_ALIAS, "
            sqlText += "      VISITDETL.VSN_TOKEN, "
            sqlText += "      VISITDETL.VSN_TOKEN "
            sqlText += "      || ' ' "
            sqlText += "      || "
            sqlText += "      CASE "
            sqlText += "        WHEN VISITDETL.VSC_FEES ='Y' "
            sqlText += "        THEN 'Yes' "
            sqlText += "        ELSE 'No' "
            sqlText += "      END AS VSC_FEES , "
            sqlText += "      VISITDETL.vsD_refund , "
            sqlText += "      VISITDETL.US_CODE, "
            sqlText += "      USERS.USC_NAME, "
            ' Pharmacy rows are summed per bill, item, MRP type and rate. Two lines of the same
            ' item at the same rate with qty 2 and 3 become one row with qty 5.
            sqlText += "      'Pharmacy Billing' Type , "
            sqlText += "      PBILLMAST.PT_NO, "
            sqlText += "      PBILLMAST.BM_NO, "
            sqlText += "      TO_CHAR(PBILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE, "
            sqlText += "      SUM( PBILLDETL.BDN_QTY) qty, "
            sqlText += "      SUM( PBILLDETL.BDN_loose) loose, "
            sqlText += "      PBILLDETL.itc_mrptype ty, "
            sqlText += "      PBILLDETL.ITN_ACTMRP rate, "
            sqlText += "      SUM(PBILLDETL.BDN_AMOUNT) amt, "
            sqlText += "      MEDDESC.ITC_DESC, "
            sqlText += "      MEDGENCOMB.CMC_DESC, "
            sqlText += "      MEDCATEGORY.MCC_alias, "
            sqlText += "      CASE "
            sqlText += "        WHEN PBILLMAST.BMC_CACR ='C' "
            sqlText += "        THEN 'Cash' "
            sqlText += "        WHEN PBILLMAST.BMC_CACR ='R' "
            sqlText += "        THEN 'Credit' "
            sqlText += "        WHEN PBILLMAST.BMC_CACR ='M' "
            sqlText += "        THEN 'Complimentary' "
            sqlText += "        WHEN PBILLMAST.BMC_CACR ='O' "
            sqlText += "        THEN 'OP Credit' "
            sqlText += "        WHEN PBILLMAST.BMC_CACR ='I' "
            sqlText += "        THEN 'InPatient' "
            sqlText += "        WHEN PBILLMAST.BMC_CACR ='Q' "
            sqlText += "        THEN 'Cheque' "
            sqlText += "      END AS BMC_CACR, "
            sqlText += "      PBILLMAST.OU_CODE, "
            sqlText += "      '' cm_code, "
            sqlText += "      MEDDESC.IT_CODE "
            sqlText += "    FROM CSESSION, "
            sqlText += "      VISITDETL, "
            sqlText += "      salutation, "
            sqlText += "      USERS, "
            sqlText += "      DOCTOR, "
            sqlText += "      MEDCATEGORY, "
            sqlText += "      MEDDESC, "
            sqlText += "      PBILLDETL, "
            sqlText += "      PBILLMAST, "
            sqlText += "      MEDGENCOMB "
            sqlText += "    WHERE doctor.SA_CODE     = salutation.SA_CODE(+) "
            sqlText += "    AND VISITDETL.CS_CODE    = CSESSION.CS_CODE "
            sqlText += "    AND VISITDETL.DO_CODE    = DOCTOR.DO_CODE "
            sqlText += "    AND VISITDETL.US_CODE    = USERS.US_CODE "
            sqlText += "    AND ( MEDDESC.MC_CODE    = MEDCATEGORY.MC_CODE ) "
            sqlText += "    AND ( MEDGENCOMB.CM_CODE = MEDDESC.CM_CODE ) "
            sqlText += "    AND ( PBILLDETL.IT_CODE  = MEDDESC.IT_CODE ) "
            sqlText += "    AND ( PBILLMAST.BMC_SLNO = PBILLDETL.BMC_SLNO ) "
            sqlText += "     AND VISITDETL.PT_NO            = ? "
            _OleDbCommand.Parameters.AddWithValue("PT_NO2", If(ptno, ""))
            ' This is the same inclusive day range as the counter half.
            sqlText += "    AND TRUNC(VISITDETL.VSD_DATE) >= TO_DATE('" & _genFun.GetDateString(fromdate, "dd/MM/yyyy") & "', 'dd/mm/yyyy') "
            sqlText += "    AND TRUNC(VISITDETL.VSD_DATE) <= TO_DATE('" & _genFun.GetDateString(todate, "dd/MM/yyyy") & "', 'dd/mm/yyyy') "
            ' A null bill-level cancel flag counts as not cancelled.
            sqlText += "    AND (NVL(PBILLMAST.bmc_cancel,'N')='N') "
            sqlText += "    AND (pbillmast.mh_code            =?) "
            _OleDbCommand.Parameters.AddWithValue("MH_CODE2", If(MHCode, ""))
            sqlText += "    AND Pbillmast.Vsc_Slno            =Visitdetl.Vsc_Slno "
            sqlText += "    GROUP BY 'Billing', "
            sqlText += "      PBILLMAST.BM_NO, "
            sqlText += "      PBILLMAST.PT_NO, "
            sqlText += "      PBILLMAST.BMD_DATE, "
            sqlText += "      PBILLMAST.BMC_CACR, "
            sqlText += "      PBILLMAST.OU_CODE, "
            sqlText += "      PBILLDETL.ITN_ACTMRP, "
            sqlText += "      PBILLDETL.itc_mrptype, "
            sqlText += "      MEDDESC.ITC_DESC, "
            sqlText += "      MEDGENCOMB.CMC_DESC , "
            sqlText += "      MEDcategory.MCc_alias, "
            sqlText += "      MEDDESC.IT_CODE, "
            sqlText += "      VISITDETL.VS_NO, "
            sqlText += "      VSD_DATE, "
            sqlText += "      CSESSION.CSC_ALIAS, "
            sqlText += "      VISITDETL.VSN_TOKEN, "
            sqlText += "      VSC_FEES , "
            sqlText += "      VISITDETL.vsD_refund , "
            sqlText += "      VISITDETL.US_CODE, "
            sqlText += "      doctor.doc_name, "
            sqlText += "      USERS.USC_NAME, "
            sqlText += "      salutation.sac_alias "
            sqlText += "    ) "
            ' The final order comes from the outermost ORDER BY on VISITDATE, newest first; the
            ' inner orderings do not fix the order of the result.
            sqlText += "  ORDER BY VSD_DATE "
            sqlText += "  ) "
            sqlText += "ORDER BY VISITDATE DESC"
            _OleDbCommand.CommandText = sqlText
            Using sdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _OutDt.Load(sdr)
            End Using
            ' The connection is closed here and again in Finally; in this method the class-level
            ' fields are closed, not disposed.
            _sqlCon.Close()
            Return _OutDt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _sqlCon.Close()
        End Try
    End Function

End Class
