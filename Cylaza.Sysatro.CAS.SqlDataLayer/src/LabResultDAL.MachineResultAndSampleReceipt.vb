' Three lab result routines: one replaces a machine-entered test result and logs its previous
' values, and two list samples waiting for receipt and sub-tests waiting for acceptance. Each
' method opens its own OleDb connection from AppSettings and binds values as positional ?
' parameters in the order their markers appear. Failures are logged through SaveTextToFile with
' the request URL. Session values UsCode and HoCode supply the editing user and the current
' hospital code. The update routine reports "T" or "F", while the two queries return a DataTable
' or Nothing on error.
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Imports System.Web

Partial Public Class LabResultDAL


    ''' <summary>
    ''' Copies the current testresult row for a bill serial, main procedure, sub-test and sample
    ''' number into testresult_log, then overwrites its result with Result. NormType "C" writes the
    ''' character column tsc_result; any other value writes tsn_result. Returns "T" after commit. It
    ''' returns "F" when the row is missing, is already checked, or any step fails, and any work
    ''' done since BeginTransaction is rolled back.
    ''' </summary>
    Public Function UpdateMechineResultChanges(ByVal BmcSlno As String, ByVal PdCode As String, ByVal TestPdCode As String, ByVal Result As String, ByVal NormType As String, ByVal SmcSlno As String) As Char
        Dim appConfig As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim dbTransaction As OleDbTransaction = Nothing
        Dim CommandText As String = ""
        Dim dbfunctions = New ClassDbFunctions


        Dim objTbl As New DataTable
        Try
            dbConnection.ConnectionString = appConfig.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            CommandText = "SELECT BMC_SLNO,BMC_CNT,PD_CODE,TSC_PDCODESUB,PT_NO,TSC_RESULT,TSN_RESULT,TSC_NORMAL,TSN_FROM_NORM,TSN_TO_NORM,TSD_ENTDATE "
            CommandText = CommandText & " FROM testresult "
            CommandText = CommandText & " WHERE testresult.bmc_slno    = ? "
            dbCommand.Parameters.AddWithValue("?", BmcSlno.Trim)
            CommandText = CommandText & " AND testresult.pd_code       = ? "
            dbCommand.Parameters.AddWithValue("?", PdCode.Trim)
            CommandText = CommandText & " AND testresult.tsc_pdcodesub = ?"
            dbCommand.Parameters.AddWithValue("?", TestPdCode.Trim)
            CommandText = CommandText & " AND testresult.Smc_Slno = ?"
            ' If() sends DBNull when SmcSlno is Nothing. An equality test against NULL matches no
            ' row, so such a call finds nothing and returns "F".
            dbCommand.Parameters.AddWithValue("?", If(SmcSlno, DBNull.Value))
            dbCommand.CommandText = CommandText
            Using objdReader As OleDbDataReader = dbCommand.ExecuteReader
                objTbl.Load(objdReader)
            End Using

            ' This existence check runs before the transaction starts, so a missing row returns
            ' "F" without writing anything.
            If objTbl.Rows.Count <= 0 Then
                Throw New Exception("No data found on test result")
            End If
            ' The transaction covers the log insert and the update, so either both are kept or
            ' neither is; the earlier read is outside it.
            dbTransaction = dbConnection.BeginTransaction
            dbCommand.Transaction = dbTransaction
            ' Parameters are cleared before each new statement because the command object is
            ' reused, and OleDb would otherwise bind the leftover values to the new ? markers by
            ' position.
            dbCommand.Parameters.Clear()

            CommandText = "INSERT "
            CommandText = CommandText & "INTO testresult_log "
            CommandText = CommandText & "  ( "
            CommandText = CommandText & "    BMC_SLNO, "
            CommandText = CommandText & "    BMC_CNT, "
            CommandText = CommandText & "    PD_CODE, "
            CommandText = CommandText & "    TSC_PDCODESUB, "
            CommandText = CommandText & "    PT_NO, "
            CommandText = CommandText & "    TSC_RESULT , "
            CommandText = CommandText & "    TSN_RESULT , "
            CommandText = CommandText & "    TSD_EDDATE, "
            CommandText = CommandText & "    TSC_EDUSCODE, "
            CommandText = CommandText & "    TSC_ACTION, "
            CommandText = CommandText & "    TSC_REASON, "
            CommandText = CommandText & "    TSC_MODIFIEDFROM, "
            CommandText = CommandText & "    TSC_NORMAL, "
            CommandText = CommandText & "    TSN_FROM_NORM, "
            CommandText = CommandText & "    TSN_TO_NORM , "
            CommandText = CommandText & "    PANIC_FROM , "
            CommandText = CommandText & "    PANIC_TO, "
            CommandText = CommandText & "    TSC_CHECKUSCODE, "
            CommandText = CommandText & "    TSD_CHECKDATE, "
            CommandText = CommandText & "    TSD_ENTDATE, "
            CommandText = CommandText & "    TSC_FCHECKUSCODE, "
            CommandText = CommandText & "    TSD_FCHECKDATE, "
            CommandText = CommandText & "    TSC_PREPUSCODE "
            CommandText = CommandText & "  ) "
            CommandText = CommandText & "  VALUES "
            CommandText = CommandText & "  ( "
            CommandText = CommandText & " ? ,"
            ' Only Rows(0) supplies the logged values, while the UPDATE below applies to every
            ' unchecked row matching the same keys.
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("BMC_SLNO"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("BMC_CNT"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("PD_CODE"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("TSC_PDCODESUB"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("PT_NO"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("TSC_RESULT"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("TSN_RESULT"))
            ' TSD_EDDATE takes the database clock (sysdate). The next ? is the editing user from
            ' Session("UsCode"), or DBNull when the session has none.
            CommandText = CommandText & " sysdate,"
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UsCode"), DBNull.Value))
            ' Fixed audit values: action 'E' plus literal text for the reason and modified-from
            ' columns. They are SQL literals rather than parameters, so they do not shift the ?
            ' order.
            CommandText = CommandText & " 'E' ,"
            CommandText = CommandText & " 'EDITED THOUGH MECHINE RESULT SELECTION PROCESS' ,"
            CommandText = CommandText & " 'RESULT VERIFICATION MECHINE RESULT  EDITING' ,"
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("TSC_NORMAL"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("TSN_FROM_NORM"))
            CommandText = CommandText & " ? ,"
            dbCommand.Parameters.AddWithValue("?", objTbl.Rows(0)("TSN_TO_NORM"))
            ' PANIC_FROM, PANIC_TO, TSC_CHECKUSCODE and TSD_CHECKDATE are logged as NULL, as are
            ' the final-check and preparer columns after the entry date.
            CommandText = CommandText & " NULL ,"
            CommandText = CommandText & " NULL,"
            CommandText = CommandText & " NULL ,"
            CommandText = CommandText & " NULL ,"
            ' The original entry date is embedded as text and parsed back with to_date. The .NET
            ' pattern dd/MM/yyyy hh:mm:ss tt and the SQL mask dd/MM/yyyy hh:mi:ss am both describe
            ' a 12-hour clock with a meridian marker, so they must change together. A NULL entry
            ' date is logged as null.
            If Not IsDBNull(objTbl.Rows(0)("TSD_ENTDATE")) Then
                CommandText = CommandText & " to_date('" & New ClassDbFunctions().GetDateString(objTbl.Rows(0)("TSD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh:mi:ss am') ,"
            Else
                CommandText = CommandText & " null ,"
            End If
            CommandText = CommandText & " NULL ,"
            CommandText = CommandText & " NULL ,"
            CommandText = CommandText & " NULL "
            CommandText = CommandText & "  )"

            dbCommand.CommandText = CommandText

            dbCommand.ExecuteNonQuery()
            dbCommand.Parameters.Clear()

            CommandText = " UPDATE testresult "
            CommandText = CommandText & " SET "
            ' Only one result column changes; the other keeps its old value, which the log row now
            ' also holds.
            If NormType = "C" Then
                CommandText = CommandText & "  tsc_result   = ?  "
                dbCommand.Parameters.AddWithValue("?", Result.Trim)
            Else
                CommandText = CommandText & "   tsn_result     = ? "
                dbCommand.Parameters.AddWithValue("?", Result.Trim)
            End If
            CommandText = CommandText & " WHERE bmc_slno   = ? "
            dbCommand.Parameters.AddWithValue("?", BmcSlno.Trim)
            CommandText = CommandText & " AND pd_code      = ? "
            dbCommand.Parameters.AddWithValue("?", PdCode.Trim)
            ' nvl(TSC_CHECKED,'N')='N' leaves checked rows untouched. A zero row count is turned
            ' into an exception below, so the log insert is rolled back and "F" returned.
            CommandText = CommandText & " AND tsc_pdcodesub= ? and nvl(TSC_CHECKED,'N')='N' and smc_slno= ?"
            dbCommand.Parameters.AddWithValue("?", TestPdCode.Trim)
            dbCommand.Parameters.AddWithValue("?", If(SmcSlno, DBNull.Value))


            dbCommand.CommandText = CommandText
            If dbCommand.ExecuteNonQuery() <= 0 Then
                Throw New Exception("No unchecked test result found to update")
            End If
            dbTransaction.Commit()
            dbConnection.Close()
            Return "T"
        Catch ex As Exception
            ' dbTransaction is still Nothing when the failure happens before BeginTransaction, and
            ' then there is nothing to roll back.
            If dbTransaction IsNot Nothing Then
                If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            End If
            appConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "F"
        Finally
            dbCommand.Dispose()

            dbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists samples for lab outlet LabCode and the session hospital (HoCode) that still await
    ''' receipt. A row qualifies when the sample is neither accepted nor cancelled, the test is
    ''' neither entered nor checked, and its delivery flag is 'Y' or unset. The inner DISTINCT query
    ''' gathers bill, patient, ward and source-hospital details per test. The outer query formats
    ''' the sample date, groups on every selected column and orders by bill number. Returns the
    ''' DataTable typed as Object, or Nothing on error.
    ''' </summary>
    Public Function GetSammpleReceiptDataGrouping(ByVal LabCode As Object, ByVal dateFom As Date, ByVal dateTo As Date, ByVal acceptedSample As Boolean, Optional ByVal _filter As String = "")
        Dim appConfig As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim CommandText As String = ""
        Dim objTbl As New DataTable
        Dim ClinicalUser As String
        ClinicalUser = appConfig.GetClinicalUser()

        Try
            dbConnection.ConnectionString = appConfig.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            CommandText = "SELECT BMC_SLNO, "
            ' "Sample#" is a quoted alias, so the # and the exact name survive; it must be quoted
            ' the same way in the inner select, outer select and GROUP BY.
            CommandText = CommandText & "  ""Sample#"", "
            CommandText = CommandText & "  BMC_CNT, "
            CommandText = CommandText & "  PD_CODE, "
            CommandText = CommandText & "  TO_CHAR(SMC_DATE,'dd/MM/yyyy HH12:mi AM') SMC_DATE, "
            CommandText = CommandText & "  BM_NO, "
            CommandText = CommandText & "  BMC_CACR, "
            CommandText = CommandText & "  BMD_DATE, "
            CommandText = CommandText & "  PT_NO, "
            CommandText = CommandText & "  PTC_NAME, "
            CommandText = CommandText & "  TSC_SMPACCEPTED, "
            CommandText = CommandText & "  TSD_SMPACCEPTEDDT, "
            CommandText = CommandText & "  BMC_IPOP, "
            CommandText = CommandText & "  TESTREMARKS, "
            CommandText = CommandText & "  PDC_DESC, "
            CommandText = CommandText & "  WG_CODE, "
            CommandText = CommandText & "  TSC_WORKLISTNO, "
            CommandText = CommandText & "  TSC_WLCSLNO, "
            CommandText = CommandText & "  PG_CODE, "
            CommandText = CommandText & "  SexAge, "
            CommandText = CommandText & "  nurBed  ,TSC_FRMHCODE ,   MHC_DESC  ,mhc_alias, NS_CODE, NSC_DESC, TSD_BARCODEGEN "
            CommandText = CommandText & "FROM "
            CommandText = CommandText & "  (SELECT DISTINCT B.BMC_SLNO, "
            CommandText = CommandText & "    B.SMC_SLNO ""Sample#"", "
            CommandText = CommandText & "    A.BMC_CNT, "
            CommandText = CommandText & "    A.PD_CODE, "
            ' The displayed date is the test's BMD_COLL when set, otherwise the sample's SMC_DATE.
            ' The date range filter below still tests B.SMC_DATE.
            CommandText = CommandText & "    NVL (A.BMD_COLL, B.SMC_DATE) SMC_DATE, "
            CommandText = CommandText & "    C.BM_NO, "
            CommandText = CommandText & "    C.BMC_CACR, "
            CommandText = CommandText & "    C.BMD_DATE, "
            CommandText = CommandText & "    A.PT_NO, "
            ' The salutation alias and a dot are prefixed to the title-cased name. With no
            ' SALUTATION row the subquery yields NULL, which || treats as empty, so the name
            ' appears without a prefix.
            CommandText = CommandText & "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION WHERE C.SA_CODE=SALUTATION.SA_CODE )|| INITCAP (C.PTC_NAME) PTC_NAME, "
            CommandText = CommandText & "    A.TSC_SMPACCEPTED, "
            CommandText = CommandText & "    A.TSD_SMPACCEPTEDDT, "
            CommandText = CommandText & "    C.BMC_IPOP, "
            CommandText = CommandText & "    A.TESTREMARKS, "
            CommandText = CommandText & "    d.PDC_DESC, "
            CommandText = CommandText & "    A.WG_CODE, "
            CommandText = CommandText & "    A.TSC_WORKLISTNO, "
            CommandText = CommandText & "    A.TSC_WLCSLNO, "
            CommandText = CommandText & "    A.PG_CODE, "
            ' Builds age and sex text, with missing parts becoming 0 and a missing sex becoming O.
            ' For example, years 34, months 2, day age null and sex F give "34Y 2M 0D/F".
            CommandText = CommandText & "    (SELECT NVL(patient.ptn_yearage,0) "
            CommandText = CommandText & "      ||'Y ' "
            CommandText = CommandText & "      || NVL(patient.ptn_monthage,0) "
            CommandText = CommandText & "      || 'M ' "
            CommandText = CommandText & "      || NVL(patient.ptn_dayage,0) "
            CommandText = CommandText & "      || 'D' "
            CommandText = CommandText & "      ||'/' "
            CommandText = CommandText & "      ||NVL(patient.ptc_sex,'O') "
            CommandText = CommandText & "    FROM patient "
            CommandText = CommandText & "    WHERE patient.pt_no=c.pt_no "
            CommandText = CommandText & "    ) SexAge, "
            ' Ward and bed come from the outer-joined admission and bed rows. For a bill without
            ' an admission these columns are NULL rather than the row being dropped.
            CommandText = CommandText & "    (SELECT nurstation.nsc_desc "
            CommandText = CommandText & "      ||'/' "
            CommandText = CommandText & "      || bed.BDC_NO "
            CommandText = CommandText & "    FROM nurstation "
            CommandText = CommandText & "    WHERE nurstation.ns_code=bed.ns_code "
            CommandText = CommandText & "    ) nurBed  ,   "
            CommandText = CommandText & " (SELECT NURSTATION.NS_CODE "
            CommandText = CommandText & " FROM NURSTATION "
            CommandText = CommandText & " WHERE NURSTATION.NS_CODE=BED.NS_CODE "
            CommandText = CommandText & " ) NS_CODE, "
            CommandText = CommandText & " (SELECT NURSTATION.NSC_DESC "
            CommandText = CommandText & " FROM NURSTATION "
            CommandText = CommandText & " WHERE NURSTATION.NS_CODE=BED.NS_CODE "
            CommandText = CommandText & " ) NSC_DESC, "
            CommandText = CommandText & " (select MULTIHOSPITAL.mhc_alias from  MULTIHOSPITAL where A.TSC_FRMHCODE=MULTIHOSPITAL.mh_code) mhc_alias,   "
            CommandText = CommandText & " (select MULTIHOSPITAL.MHC_DESC from  MULTIHOSPITAL where A.TSC_FRMHCODE=MULTIHOSPITAL.mh_code) MHC_DESC ,A.TSC_FRMHCODE, A.TSD_BARCODEGEN   "

            CommandText = CommandText & "  FROM TESTRESULT A, "
            CommandText = CommandText & "    SAMPLECOLLECTION B, "
            CommandText = CommandText & "    BILLMAST C, "
            CommandText = CommandText & "    PRODESCRIPTION D , "
            CommandText = CommandText & "    ipadmiss, "
            CommandText = CommandText & "    bed "
            CommandText = CommandText & "  WHERE A.BMC_SLNO               = B.BMC_SLNO "
            CommandText = CommandText & "  AND A.SMC_SLNO                 = B.SMC_SLNO "
            ' (+) marks the optional side of each join, so bills without ipadmiss, and admissions
            ' without a bed, still yield rows.
            CommandText = CommandText & "  AND c.ip_no                    =ipadmiss.ip_no(+) "
            CommandText = CommandText & "  AND ipadmiss.bd_code           =bed.bd_code(+) "
            CommandText = CommandText & "  AND A.pd_code                  = B.pd_code "
            CommandText = CommandText & "  AND NVL (B.SMC_ACCEPTED, 'N') IN ('N') "
            CommandText = CommandText & "  AND NVL (A.TSC_ENTERED, 'N')   = 'N' "
            CommandText = CommandText & "  AND NVL(A.TSC_CHECKED,'N')     = 'N' "
            CommandText = CommandText & "  AND A.BMC_SLNO                 = C.BMC_SLNO "
            CommandText = CommandText & "  AND NVL (b.SMC_CANCEL, 'N')   <> 'C' "
            ' Two positional parameters are bound in text order: LabCode first, then the session
            ' hospital code. Either one becomes DBNull when Nothing, which matches no row.
            CommandText = CommandText & " AND A.LABOUTLET                = ? "
            dbCommand.Parameters.AddWithValue("?", If(LabCode, DBNull.Value))
            CommandText = CommandText & "  AND A.pd_code                  = D.PD_CODE "
            CommandText = CommandText & "  AND NVL(A.TSC_SMPDELIVERED,'Y')='Y' "
            CommandText = CommandText & "       AND A.TSC_MHCODE = ?"
            dbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))


            ' A date not supplied arrives as Nothing, i.e. Date.MinValue. The range applies only
            ' when both dates are set and covers whole days, from 00:00:00 on dateFom to 23:59:59
            ' on dateTo. The dates are inlined as text literals, so they do not affect the ?
            ' order.
            If Not dateFom = Nothing And Not dateTo = Nothing Then
                CommandText = CommandText & " and B.SMC_DATE between to_date('" & New ClassDbFunctions().GetDateString(dateFom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"


                CommandText = CommandText & " and  to_date('" & New ClassDbFunctions().GetDateString(dateTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            End If

            ' _filter is appended raw with no leading AND, so the caller supplies its own
            ' connector, e.g. " AND A.WG_CODE='X'". It lands inside the subquery and can use the
            ' aliases A to D.
            If _filter.Trim.Length > 0 Then

                CommandText = CommandText & _filter.Trim
            End If

            ' Closes the derived table. The outer GROUP BY lists every output column and uses the
            ' minute-precision TO_CHAR of the date, so two rows for the same test whose dates
            ' differ only in seconds collapse into one.
            CommandText = CommandText & " ) "
            CommandText = CommandText & "GROUP BY BMC_SLNO, "
            CommandText = CommandText & "  ""Sample#"", "
            CommandText = CommandText & "  BMC_CNT, "
            CommandText = CommandText & "  PD_CODE, "
            CommandText = CommandText & "  TO_CHAR(SMC_DATE,'dd/MM/yyyy HH12:mi AM'), "
            CommandText = CommandText & "  BM_NO, "
            CommandText = CommandText & "  BMC_CACR, "
            CommandText = CommandText & "  BMD_DATE, "
            CommandText = CommandText & "  PT_NO, "
            CommandText = CommandText & "  PTC_NAME, "
            CommandText = CommandText & "  TSC_SMPACCEPTED, "
            CommandText = CommandText & "  TSD_SMPACCEPTEDDT, "
            CommandText = CommandText & "  BMC_IPOP, "
            CommandText = CommandText & "  TESTREMARKS, "
            CommandText = CommandText & "  PDC_DESC, "
            CommandText = CommandText & "  WG_CODE, "
            CommandText = CommandText & "  TSC_WORKLISTNO, "
            CommandText = CommandText & "  TSC_WLCSLNO, "
            CommandText = CommandText & "  PG_CODE, "
            CommandText = CommandText & "  SexAge, "
            CommandText = CommandText & "  nurBed "
            CommandText = CommandText & " ,   TSC_FRMHCODE  ,     MHC_DESC, mhc_alias, NS_CODE, NSC_DESC, TSD_BARCODEGEN"
            CommandText = CommandText & "    ORDER BY BM_NO"

            dbCommand.CommandText = CommandText


            Using objdReader As OleDbDataReader = dbCommand.ExecuteReader
                objTbl.Load(objdReader)
            End Using


            dbConnection.Close()
            Return objTbl

        Catch exp As Exception
            appConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()

            dbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns sub-test rows (serial, count, sub-code, sample number) of one main procedure on one
    ''' bill that have a sample number but are not yet accepted. The three ? parameters bind serial,
    ''' count and main code, in that order.
    ''' </summary>
    Public Function GetDataForAcceptence(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal MainPdCode As String) As DataTable
        Dim appConfig As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim CommandText As String = ""
        Dim objTbl As New DataTable
        Dim ClinicalUser As String
        ClinicalUser = appConfig.GetClinicalUser()
        Try
            dbConnection.ConnectionString = appConfig.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            CommandText = "select bmc_slno,bmc_cnt,tsc_pdcodesub,smc_slno from testresult " & _
            " where bmc_slno= ? and bmc_cnt= ? and pd_code= ?  "
            dbCommand.Parameters.AddWithValue("?", BmcSlno.Trim())
            dbCommand.Parameters.AddWithValue("?", BmcCnt.Trim())
            dbCommand.Parameters.AddWithValue("?", MainPdCode.Trim())
            ' nvl(smc_slno,'N') <> 'N' drops rows without a sample number, so only tests already
            ' given one are returned. The tsc_smpaccepted test skips rows already accepted,
            ' treating NULL as not accepted.
            CommandText = CommandText & " and nvl(tsc_smpaccepted,'N') = 'N' and nvl(smc_slno,'N') <> 'N'"

            dbCommand.CommandText = CommandText

            Using objdReader As OleDbDataReader = dbCommand.ExecuteReader
                objTbl.Load(objdReader)
            End Using
            dbConnection.Close()
            Return objTbl

        Catch exp As Exception
            appConfig.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()

            dbConnection.Dispose()

        End Try

    End Function


End Class
