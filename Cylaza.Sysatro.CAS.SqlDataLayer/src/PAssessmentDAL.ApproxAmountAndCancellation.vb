' Reads and updates inpatient assessment data through OleDb, opening a fresh connection from
' AppSettings on every call. GetApproxAmountUptoDate runs one large UNION ALL query that totals a
' patient's uncancelled charges up to a date. The list methods build filtered SELECT text and load
' the reader into a DataTable, and CancelAssessment runs three updates in one transaction. Most
' values are embedded in the SQL text with single quotes doubled; only a few go in as positional
' '?' parameters, whose number and order must match the placeholders. Failures inside the Try
' blocks are logged through AppSettings.SaveTextToFile, which reads HttpContext.Current.Request,
' and the method then returns 0, Nothing or False.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Base
Imports System.Data.OleDb
Imports System.Web
Imports System.Transactions
Imports FentaVo.Mediware.CAS.Core

Partial Public Class PAssessmentDAL


    ''' <summary>
    ''' To get the Approximate Amount for the InPatient
    ''' </summary>
    ''' <param name="ip_no">IP Number</param>
    ''' <returns>Total Amount for the Particular Patient</returns>
    ''' <remarks></remarks>
    Public Function GetApproxAmountUptoDate(ByVal ip_no As String, ByVal _date As Date, Optional ByVal MH_CODE As String = "") As Long
        Dim appSetting As New AppSettings
        Dim dtResult As New DataTable
        Dim dbCon As New OleDbConnection
        Dim cmdGetData As New OleDb.OleDbCommand
        Dim sQuery As String = ""
        Dim _Result As New Long
        Dim _Amount As Long = 0
        Try
            dbCon.ConnectionString = appSetting.GetConnectionString
            dbCon.Open()
            cmdGetData.Connection = dbCon

            '' ACC_CODE changed to MH_CODE

            sQuery = "   SELECT NVL (SUM (Amount), 0) AMOUNT "
            ' Each UNION ALL branch sums one charge source for the IP number, grouped by its own
            ' hospital-code column. The outer SELECT adds the branch totals, and NVL turns an
            ' empty union into 0 when no outer GROUP BY is added.
            sQuery = sQuery & "    FROM (  SELECT SUM ( "
            ' Service charge is quantity times rate, minus discount, minus copayment. For example,
            ' 3 × 200 − 50 − 100 = 450.
            sQuery = sQuery & "                      ( (NVL (PATSERVICE.SVN_QTY, 0) "
            sQuery = sQuery & "                         * NVL (PATSERVICE.SVN_RATE, 0)) "
            sQuery = sQuery & "                       - NVL (patservice.svn_disamt, 0)) "
            sQuery = sQuery & "                      - NVL (IP_COPAYMENT, 0)) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   SVC_MHCODE MHCODE "
            sQuery = sQuery & "              FROM (PATSERVICE) "
            ' The IP number is trimmed and its quotes doubled so that it stays inside the literal.
            ' A Nothing ip_no throws inside the Try, so it is logged and the method returns 0.
            sQuery = sQuery & "             WHERE (    (PATSERVICE.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            sQuery = sQuery & "                    AND (PATSERVICE.SVC_CANCEL IS NULL) "
            ' NVL maps NULL to a single space, so rows with a NULL or blank dmc_slno pass. Any row
            ' carrying a real dmc_slno is left out of the total.
            sQuery = sQuery & "                    AND NVL (patservice.dmc_slno, ' ') = ' ') "
            ' TRUNC drops the time of day, so every row dated on _date itself still counts. Each
            ' "<= ?" here is one of the ten date placeholders bound below.
            sQuery = sQuery & "                   AND TRUNC (patservice.svd_date) <= "
            ' The optional hospital-code condition is appended right after the date placeholder,
            ' so it stays inside this branch's WHERE and ahead of its GROUP BY.
            sQuery = sQuery & "                          ?" & If(MH_CODE.Trim.Length > 0, " and SVC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "'", "")
            sQuery = sQuery & "          GROUP BY SVC_MHCODE "
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' Visit charge is rate minus discount minus copayment; there is no quantity here.
            sQuery = sQuery & "                      (NVL (PATVISIT.VSN_RATE, 0) - NVL (PATVISIT.VSN_DISAMT, 0)) "
            sQuery = sQuery & "                      - NVL (VSN_COPAYMENT, 0)) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   IVC_MHCODE MHCODE "
            sQuery = sQuery & "              FROM PATVISIT "
            sQuery = sQuery & "             WHERE (    (PATVISIT.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            sQuery = sQuery & "                    AND (PATVISIT.VSC_CANCEL IS NULL) "
            sQuery = sQuery & "                    AND NVL (PATVISIT.dmc_slno, ' ') = ' ') "
            sQuery = sQuery & "                   AND TRUNC (PATVISIT.VSD_DATE) <= "
            sQuery = sQuery & "                          ?" & If(MH_CODE.Trim.Length > 0, " and IVC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "'", "")
            sQuery = sQuery & "          GROUP BY IVC_MHCODE "
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' The PBILLMAST branch takes the final patient payable, less BMN_MRETAMTIP and total
            ' copayment.
            sQuery = sQuery & "                      (NVL (RPN_FINALPTPAYABLE, 0) - NVL (BMN_MRETAMTIP, 0)) "
            sQuery = sQuery & "                      - NVL (RPN_TOTCOPAYMENT, 0)) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   MH_CODE "
            sQuery = sQuery & "              FROM PBILLMAST "
            sQuery = sQuery & "             WHERE (PBILLMAST.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            ' A NULL cancel flag is treated as 'N', so only bills explicitly flagged with another
            ' value are excluded.
            sQuery = sQuery & "                   AND (NVL (PBILLMAST.BMC_CANCEL, 'N') = 'N' "
            sQuery = sQuery & "                        AND NVL (PBILLMAST.dmc_slno, ' ') = ' ') "
            sQuery = sQuery & "                   AND TRUNC (PBILLMAST.BMD_DATE) <= "
            sQuery = sQuery & "                          ?" & If(MH_CODE.Trim.Length > 0, " and MH_CODE='" & MH_CODE.Trim.Replace("'", "''") & "'", "")
            sQuery = sQuery & "          GROUP BY MH_CODE "
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' The BILLMAST branch takes patient payable, less refund and total copayment.
            sQuery = sQuery & "                      (NVL (RPN_PTPAYABLE, 0) - NVL (BMN_REFUND, 0)) "
            sQuery = sQuery & "                      - NVL (RPN_TOTCOPAYMENT, 0)) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   MH_CODE "
            sQuery = sQuery & "              FROM BILLMAST "
            sQuery = sQuery & "             WHERE (BILLMAST.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            sQuery = sQuery & "                   AND (NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            sQuery = sQuery & "                        AND NVL (BILLMAST.dmc_slno, ' ') = ' ') "
            sQuery = sQuery & "                   AND TRUNC (BILLMAST.BMD_DATE) <= "
            sQuery = sQuery & "                          ?" & If(MH_CODE.Trim.Length > 0, " and MH_CODE='" & MH_CODE.Trim.Replace("'", "''") & "' ", " ")
            sQuery = sQuery & "          GROUP BY MH_CODE "
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' Surgery amount is nine fee components, minus three discounts, minus nine copayment
            ' amounts. Each term is wrapped in NVL so that one NULL column does not null the whole
            ' row.
            sQuery = sQuery & "                      (  NVL (SRN_OPERATION, 0) "
            sQuery = sQuery & "                       + NVL (SRN_THEATER, 0) "
            sQuery = sQuery & "                       + NVL (srn_chief, 0) "
            sQuery = sQuery & "                       + NVL (SRN_GUEST, 0) "
            sQuery = sQuery & "                       + NVL (srn_1stasst, 0) "
            sQuery = sQuery & "                       + NVL (srn_2ndasst, 0) "
            sQuery = sQuery & "                       + NVL (srn_3rdasst, 0) "
            sQuery = sQuery & "                       + NVL (SRN_ANTEST, 0) "
            sQuery = sQuery & "                       + NVL (SRN_ANTEST2, 0)) "
            sQuery = sQuery & "                      - (  NVL (srn_operdis, 0) "
            sQuery = sQuery & "                         + NVL (srn_theardis, 0) "
            sQuery = sQuery & "                         + NVL (srn_antdis, 0)) "
            sQuery = sQuery & "                      - (  NVL (SRN_CHIEFCOPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_GUESTOPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_1STACOPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_2NDACOPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_3RDAOPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_ANT1OPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_ANT2OPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_OPERCOPAYAMT, 0) "
            sQuery = sQuery & "                         + NVL (SRN_THERCOPAYAMT, 0))) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   PTC_MHCODE "
            sQuery = sQuery & "              FROM PATSURGERY "
            sQuery = sQuery & "             WHERE     (patsurgery.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            sQuery = sQuery & "                   AND (patsurgery.SRC_CANCEL IS NULL) "
            sQuery = sQuery & "                   AND NVL (patsurgery.dmc_slno, ' ') = ' ' "
            sQuery = sQuery & "                   AND TRUNC (patsurgery.srd_date) <= "
            sQuery = sQuery & "                          ?" & If(MH_CODE.Trim.Length > 0, " and PTC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "'", "")
            sQuery = sQuery & "          GROUP BY PTC_MHCODE "
            sQuery = sQuery & "          UNION ALL "
            ' These extra surgery amounts are summed with no discount or copayment taken off. Rows
            ' are selected by SR_SLNO from the patient's surgeries that pass the same cancel,
            ' dmc_slno and date tests.
            sQuery = sQuery & "            SELECT SUM (NVL (PATSUROTHER.PDN_AMOUNT, 0)) AMOUNT, POC_MHCODE "
            sQuery = sQuery & "              FROM patsurother "
            sQuery = sQuery & "             WHERE patsurother.SR_SLNO IN "
            sQuery = sQuery & "                      (SELECT PATSURGERY.SR_SLNO "
            sQuery = sQuery & "                         FROM PATSURGERY "
            sQuery = sQuery & "                        WHERE     (PATSURGERY.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            sQuery = sQuery & "                              AND (PATSURGERY.SRC_CANCEL IS NULL) "
            sQuery = sQuery & "                              AND NVL (patsurgery.dmc_slno, ' ') = ' ' "
            sQuery = sQuery & "                              AND TRUNC (patsurgery.srd_date) <= "
            ' Here the hospital-code condition is appended inside the subquery, and the ")" that
            ' closes the subquery comes after it.
            sQuery = sQuery & "                                     ?" & If(MH_CODE.Trim.Length > 0, " and POC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "'", "") & ") "
            sQuery = sQuery & "          GROUP BY POC_MHCODE "
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' Surgery detail amount is amount minus discount minus copayment.
            sQuery = sQuery & "                      (NVL (PATSURDETL.SRN_AMOUNT, 0) "
            sQuery = sQuery & "                       - NVL (patsurdetl.srn_discount, 0)) "
            sQuery = sQuery & "                      - NVL (patsurdetl.RPN_COPAYMENT, 0)) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   PDC_MHCODE "
            sQuery = sQuery & "              FROM PATSURDETL "
            sQuery = sQuery & "             WHERE PATSURDETL.SR_SLNO IN "
            sQuery = sQuery & "                      (SELECT PATSURGERY.SR_SLNO "
            sQuery = sQuery & "                         FROM PATSURGERY "
            sQuery = sQuery & "                        WHERE     (PATSURGERY.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "') "
            sQuery = sQuery & "                              AND (PATSURGERY.SRC_CANCEL IS NULL) "
            sQuery = sQuery & "                              AND NVL (patsurgery.dmc_slno, ' ') = ' ' "
            sQuery = sQuery & "                              AND TRUNC (patsurgery.srd_date) <= "
            sQuery = sQuery & "                                     ?" & If(MH_CODE.Trim.Length > 0, " and PDC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "'", "") & ") "
            sQuery = sQuery & "          GROUP BY PDC_MHCODE "
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' Daily rent is RDN_AMOUNT times whole days from occupation to release. A room not yet
            ' released is measured to the midnight after _date ("? + 1"). For example, occupied at
            ' 10:00 on day 1 with _date on day 3 gives 2.58 days; TRUNC makes that 2, so the
            ' charge is 2 × RDN_AMOUNT.
            sQuery = sQuery & "                      (RR.RDN_AMOUNT "
            sQuery = sQuery & "                       * (TRUNC ( "
            sQuery = sQuery & "                             NVL (RMD_RELESEDATE, ? + 1) "
            sQuery = sQuery & "                             - (RM.RMD_OCCUPDATE))))) "
            sQuery = sQuery & "                      AS AMOUNT, "
            sQuery = sQuery & "                   RM.RMC_MHCODE "
            sQuery = sQuery & "              FROM rmrentdetl RR, RMALL RM "
            sQuery = sQuery & "             WHERE     RR.IP_NO = RM.IP_NO "
            sQuery = sQuery & "                   AND RR.RM_slno = RM.RM_slno "
            ' A NULL or 'N' BDC_HOUR puts the row in this daily branch and 'Y' puts it in the
            ' hourly branch below. Any other value falls in neither.
            sQuery = sQuery & "                   AND NVL (RM.BDC_HOUR, 'N') = 'N' "
            sQuery = sQuery & "                   AND RM.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "' "
            ' Neither rent branch filters on the occupation date; _date only enters as the
            ' fallback end of an open stay.
            sQuery = sQuery & If(MH_CODE.Trim.Length > 0, "                   AND RM.RMC_MHCODE = '" & MH_CODE.Trim.Replace("'", "''") & "' ", " ")
            sQuery = sQuery & "          GROUP BY RM.RMC_MHCODE "
            '--------------------------------------------------------------------------------------------------------
            sQuery = sQuery & "          UNION ALL "
            sQuery = sQuery & "            SELECT SUM ( "
            ' If the hour rate is 0, the flat RDN_AMOUNT is charged. Otherwise, elapsed is the
            ' DATE difference in days, not truncated here. The charge is BDC_MINHOUR × rate when
            ' BDC_MINHOUR exceeds elapsed, and elapsed × rate otherwise. For example, minimum 6,
            ' rate 100 and elapsed 0.5 give 600.
            sQuery = sQuery & "                      DECODE ( "
            sQuery = sQuery & "                         NVL (RD.RDN_HOURRATE, 0), "
            sQuery = sQuery & "                         0, RD.RDN_AMOUNT, "
            sQuery = sQuery & "                         CASE "
            sQuery = sQuery & "                            WHEN (NVL (RM.BDC_MINHOUR, 0) > "
            sQuery = sQuery & "                                     (NVL (RMD_RELESEDATE, ? + 1) "
            sQuery = sQuery & "                                      - (RM.RMD_OCCUPDATE))) "
            sQuery = sQuery & "                            THEN "
            sQuery = sQuery & "                               (NVL (RM.BDC_MINHOUR, 0) "
            sQuery = sQuery & "                                * NVL (RD.RDN_HOURRATE, 0)) "
            sQuery = sQuery & "                            ELSE "
            sQuery = sQuery & "                               (NVL ( "
            sQuery = sQuery & "                                   (NVL (RMD_RELESEDATE, ? + 1) "
            sQuery = sQuery & "                                    - (RM.RMD_OCCUPDATE)), "
            sQuery = sQuery & "                                   0) "
            sQuery = sQuery & "                                * NVL (RD.RDN_HOURRATE, 0)) "
            sQuery = sQuery & "                         END)) "
            sQuery = sQuery & "                      AMOUNT, "
            sQuery = sQuery & "                   RM.RMC_MHCODE "
            sQuery = sQuery & "              FROM rmrentdetl RD, RMALL RM "
            sQuery = sQuery & "             WHERE     (RD.IP_NO = RM.IP_NO) "
            sQuery = sQuery & "                   AND RD.RM_slno = RM.RM_slno "
            sQuery = sQuery & "                   AND NVL (RM.BDC_HOUR, 'N') = 'Y' "
            sQuery = sQuery & "                   AND RM.IP_NO = '" & ip_no.Trim.Replace("'", "''") & "' "
            sQuery = sQuery & If(MH_CODE.Trim.Length > 0, "                   AND RM.RMC_MHCODE = '" & MH_CODE.Trim.Replace("'", "''") & "' ", " ")
            ' The ")" closes the derived table that the outer SELECT sums.
            sQuery = sQuery & "          GROUP BY RM.RMC_MHCODE) "
            '-------------------------------------------------------------------------------------------------------------------

            If MH_CODE.Trim.Length > 0 Then
                sQuery = sQuery & "GROUP BY MHCODE "
                sQuery = sQuery & "  HAVING MHCODE = '" & MH_CODE.Trim.Replace("'", "''") & "' "
            End If

            ' There are ten placeholders: seven "<= ?" date tests and three "? + 1" rent
            ' fallbacks. All take the same date, so only their count must match. Adding or
            ' removing a "?" above means changing this count.
            For i As Integer = 1 To 10
                cmdGetData.Parameters.AddWithValue("?", _date.Date)
            Next
            cmdGetData.CommandText = sQuery
            ' The scalar is converted implicitly to Long. A missing row (Nothing) becomes 0, and
            ' any fractional amount is rounded to a whole number.
            _Amount = cmdGetData.ExecuteScalar
            If Not IsNothing(_Amount) Then
                _Result = _Amount
                Return _Result
            Else
                Return 0
            End If
        Catch ex As Exception
            ' Callers see 0 both when there are no charges and when the query fails.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmdGetData.Dispose()
            dbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' To Get the List of Assessments which is in Final Stage and also we allows
    ''' this records to get Edited.
    ''' </summary>
    ''' <param name="Pt_No">Patient Number. Send it Blank to get all the records</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetFinalAssessmentOfInPatients(Optional ByVal Pt_No As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal _fiter As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim dtResult As New DataTable
        Dim dbCon As New OleDbConnection
        Dim cmdGetData As New OleDb.OleDbCommand
        Dim sQuery As String = ""
        Try
            dbCon.ConnectionString = appSetting.GetConnectionString
            dbCon.Open()
            cmdGetData.Connection = dbCon

            ' DateDif is the number of whole days from the admission date to today.
            sQuery = "       SELECT PA.*, P.PTC_PTNAME,RC.RCC_DESC,trunc(sysdate) - trunc(ip.IPD_DATE) as DateDif "
            ' These are inner joins, so an assessment without a matching patient, admission or
            ' room-category row is not listed.
            sQuery = sQuery & "      FROM patientassessment PA, patient P, ipadmiss IP,roomcategory RC"
            sQuery = sQuery & "     WHERE     PA.PT_NO = P.PT_NO"
            sQuery = sQuery & "           AND PA.IP_NO = IP.IP_NO"
            sQuery = sQuery & "           and PA.PAC_ROOMCATCODE=RC.RC_CODE"
            ' Only admissions whose IPC_STATUS is NULL are listed.
            sQuery = sQuery & "           AND ip.IPC_STATUS IS NULL"
            sQuery = sQuery & "           AND PAC_FINALASSESSMENT = 'Y'"
            sQuery = sQuery & "           AND PA.IP_NO IS NOT NULL"
            ' A blank patient number leaves the patient filter off, so every matching assessment
            ' is returned.
            If Pt_No.Trim.Length > 0 Then
                sQuery = sQuery & " and pa.PT_NO='" & Pt_No.Trim.Replace("'", "''") & "' "
            End If

            If MH_CODE.Trim.Length > 0 Then
                sQuery = sQuery & "     and PA.MH_CODE='" & MH_CODE.Trim.Replace("'", "''") & "'"
            End If
            ' The caller's filter is trimmed and joined to the preceding text with no added space.
            ' It must be a complete condition fragment that fits in front of ORDER BY.
            If _fiter.Trim.Length > 0 Then
                sQuery = sQuery + _fiter.Trim
            End If
            sQuery = sQuery & "   order by pa.PAD_ASMTDATE"
            cmdGetData.CommandText = sQuery

            ' With no matching rows the result is an empty table; Nothing is returned only after a
            ' logged failure.
            Using sdr As OleDbDataReader = cmdGetData.ExecuteReader
                dtResult.Load(sdr)
            End Using
            Return dtResult
        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdGetData.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists final assessments whose estimated amount is above the credit limit recorded for the
    ''' admission's customer and hospital code. Customer and patient names are added, and the result
    ''' is Nothing after a logged failure.
    ''' </summary>
    Public Function GetCreditLimitIncreaseList(Optional ByVal _FilterCondition As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim cmdFetch As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dtResult As DataTable = New DataTable
        Dim sSQL As String = ""
        Try
            dbConnection.ConnectionString = objAppsettings.GetConnectionString()
            dbConnection.Open()

            cmdFetch.Connection = dbConnection
            sSQL = "    SELECT PA.*, IC.CREDIT_LIMIT,CU.CUC_NAME,PT.PTC_PTNAME"
            sSQL = sSQL & "     FROM IPCREDITLIMIT IC, PATIENTASSESSMENT PA, IPADMISS IP,CUSTOMER CU,PATIENT PT"
            sSQL = sSQL & "               WHERE PA.IP_NO = IP.IP_NO "
            sSQL = sSQL & "          AND IP.IP_NO = IC.IP_NO"
            ' The credit-limit row must match the admission on IP number, customer and hospital
            ' code. Without an IPCREDITLIMIT row, the assessment does not appear.
            sSQL = sSQL & "          AND IP.CU_CODE = IC.CU_CODE"
            sSQL = sSQL & "          AND IP.CU_CODE=CU.CU_CODE"
            sSQL = sSQL & "          AND IP.IPC_MHCODE = IC.MH_CODE"
            sSQL = sSQL & "          AND PA.MH_CODE=IP.IPC_MHCODE"
            sSQL = sSQL & "          AND PA.PT_NO=PT.PT_NO"
            ' A NULL limit or estimate counts as 0. For example, a limit of 50000 lists an
            ' estimate of 65000 but not one of exactly 50000.
            sSQL = sSQL & "          AND NVL(IC.CREDIT_LIMIT,0)<NVL(PA.PAN_ESTAMOUNT,0) "
            sSQL = sSQL & "          AND PA.PAC_FINALASSESSMENT='Y'"
            ' Admissions with a NULL or 'N' status are included.
            sSQL = sSQL & "          and nvl(IP.IPC_STATUS,'N')='N'"
            ' Unlike the other methods, this hospital-code condition is always added, even when
            ' MH_CODE is blank.
            sSQL = sSQL & "          AND PA.MH_CODE='" & MH_CODE.Trim.Replace("'", "''") & "'" 'ACC_CODE changed to MH_CODE
            ' The filter is appended after trimming, and there is no ORDER BY, so row order is
            ' left to the database.
            If _FilterCondition.Trim.Length > 0 Then
                sSQL = sSQL + _FilterCondition.Trim
            End If
            cmdFetch.CommandText = sSQL

            Using sdr As OleDbDataReader = cmdFetch.ExecuteReader
                dtResult.Load(sdr)
            End Using
            dbConnection.Close()

            Return dtResult
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dbConnection.Close()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' To Get the List of Main DIADNOSIS
    ''' </summary>
    ''' <param name="sFilterConditions"></param>
    ''' <returns></returns>
    ''' <remarks>To Get the List of Main DIADNOSIS</remarks>
    Public Function GetDIagnosis(Optional ByVal sFilterConditions As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim cmdFetch As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dtResult As DataTable = New DataTable
        Dim sSQL As String = ""
        Try

            dbConnection.ConnectionString = objAppsettings.GetConnectionString()
            dbConnection.Open()
            cmdFetch.Connection = dbConnection
            ' Only codes with ICC_STATUS 'Y' are searched.
            sSQL = "  select IC_CODE,ICC_DESC from icdscodes where ICC_STATUS='Y' "
            ' This is a case-insensitive "contains" match: "fever" becomes LIKE '%FEVER%'. The
            ' text is not trimmed, and any % or _ in it act as LIKE wildcards.
            sSQL = sSQL & "         AND UPPER(ICC_DESC ) LIKE '%" & sFilterConditions.ToUpper.Replace("'", "''") & "%' "
            ' The extra filter goes after the LIKE clause's trailing space and before ORDER BY; it
            ' is trimmed, so it needs its own connector.
            If _filter.Trim.Length > 0 Then
                sSQL = sSQL & _filter.Trim
            End If
            sSQL = sSQL & "order by ICC_DESC asc  "
            ' ROWNUM is applied outside the sorted subquery, so the result holds the first 99
            ' descriptions in alphabetical order, not 99 arbitrary rows.
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM < 100"
            cmdFetch.CommandText = sSQL

            Using sdr As OleDbDataReader = cmdFetch.ExecuteReader
                dtResult.Load(sdr)
            End Using

            dbConnection.Close()
            Return dtResult

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmdFetch.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' To get the list of Surgery
    ''' </summary>
    ''' <param name="sFilterConditions">Surgery Desc</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetSurgerySearch(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim cmdFetch As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dtResult As DataTable = New DataTable
        Dim sSQL As String = ""
        Try

            dbConnection.ConnectionString = objAppsettings.GetConnectionString()
            dbConnection.Open()
            cmdFetch.Connection = dbConnection
            ' Returns active surgeries ('Y' status) whose description contains the search text,
            ' ignoring case.
            sSQL = "  SELECT A.SRC_DESC , "
            sSQL = sSQL & "         A.SR_CODE "
            sSQL = sSQL & "    FROM SURMAST A "
            sSQL = sSQL & "   WHERE "
            sSQL = sSQL & "          A.SRC_STATUS = 'Y' "
            sSQL = sSQL & "         AND UPPER(A.SRC_DESC ) LIKE '%" & sFilterConditions.ToUpper.Replace("'", "''") & "%' "
            sSQL = sSQL & " ORDER BY A.SRC_DESC "
            ' Sorting happens inside and ROWNUM outside, so at most 49 surgeries come back, in
            ' description order.
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM < 50"
            cmdFetch.CommandText = sSQL

            Using sdr As OleDbDataReader = cmdFetch.ExecuteReader
                dtResult.Load(sdr)
            End Using

            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdFetch.Dispose()
            dbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns a one-column table holding the declaration text of the assessment with the given
    ''' code; it is empty if none matches.
    ''' </summary>
    Public Function GetDeclaration(ByVal _AssCode As String) As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim cmdFetch As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dtResult As DataTable = New DataTable
        Dim sSQL As String = ""
        Try
            dbConnection.ConnectionString = objAppsettings.GetConnectionString()
            dbConnection.Open()
            cmdFetch.Connection = dbConnection
            ' The code is passed as text and converted by TO_NUMBER. A non-numeric code raises a
            ' database error, which is logged, and Nothing is returned.
            sSQL = " select PAC_DECLARATION from patientassessment where pan_code=TO_NUMBER(?) "
            cmdFetch.CommandText = sSQL
            Dim Param_AssCode As New OleDbParameter("?", OleDbType.VarChar)
            Param_AssCode.Value = _AssCode.Trim
            cmdFetch.Parameters.Add(Param_AssCode)
            Using sdr As OleDbDataReader = cmdFetch.ExecuteReader
                dtResult.Load(sdr)
            End Using
            dbConnection.Close()
            Return dtResult
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdFetch.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' To Cancel the Assessment.
    ''' </summary>
    ''' <param name="AssessNo">Assessement No selected in the Grid for Cancellation</param>
    ''' <param name="Remark">Remark or Reason given by the user for Cancellatiion</param>
    ''' <returns>Boolean. True for Success - False for Failure</returns>
    ''' <remarks></remarks>
    Public Function CancelAssessment(ByVal AssessNo As String, ByVal Remark As String, ByVal MhCode As String) As Boolean
        Dim objAppsettings As AppSettings = New AppSettings
        Dim DbConnection As New OleDbConnection
        Dim DbCommand As New OleDbCommand
        Dim DbTransaction As OleDbTransaction
        Dim sSQL As String = ""
        ' The connection and transaction are set up before the Try. A failure here reaches the
        ' caller as an exception instead of being logged and returning False. It also means
        ' DbTransaction is always set by the time the Catch runs Rollback.
        DbConnection.ConnectionString = objAppsettings.GetConnectionString()
        DbConnection.Open()
        DbCommand.Connection = DbConnection
        DbTransaction = DbConnection.BeginTransaction
        DbCommand.Transaction = DbTransaction
        Try

            ' ACC_CODE changed to MH_CODE
            sSQL = " UPDATE patientassessment "
            ' The remark goes in as the only '?' parameter. The assessment number and hospital
            ' code are embedded with doubled quotes.
            sSQL = sSQL & "   SET PAC_CANCEL = 'Y',PAC_CANCELREMARKS=? "
            sSQL = sSQL & " WHERE PAN_CODE = '" & AssessNo.Trim.Replace("'", "''") & "' and MH_CODE='" & MhCode.Trim.Replace("'", "''") & "'    "
            DbCommand.CommandText = sSQL
            DbCommand.Parameters.Clear()
            Dim Param_Remarks As New OleDbParameter("?", OleDbType.LongVarChar)
            Param_Remarks.Value = Remark.Trim
            DbCommand.Parameters.Add(Param_Remarks)
            DbCommand.ExecuteNonQuery()
            ' This marks the surgery requests tied to the assessment with status 'X', limited to
            ' the same hospital code.
            sSQL = " update patsurreqmast set 	SRC_ASSESSTATUS='X'	where PAN_CODE='" & AssessNo.Trim.Replace("'", "''") & "' and MH_CODE='" & MhCode.Trim.Replace("'", "''") & "'	"
            DbCommand.CommandText = sSQL
            DbCommand.ExecuteNonQuery()

            '----For Bed Shift
            sSQL = " update bedshiftrequest set BSC_ASSESSREMARKS=?,BSC_ASSESSTATUS='X'	where PAN_CODE='" & AssessNo.Trim.Replace("'", "''") & "'	"
            DbCommand.CommandText = sSQL
            ' Parameters are cleared and the remark is added again, so this statement's single '?'
            ' gets exactly one value.
            DbCommand.Parameters.Clear()
            Dim Param_RemarksBed As New OleDbParameter("?", OleDbType.LongVarChar)
            Param_RemarksBed.Value = Remark.Trim
            DbCommand.Parameters.Add(Param_RemarksBed)
            DbCommand.ExecuteNonQuery()


            ' All three updates commit together. An update that matches no rows does not throw, so
            ' the method can return True even when nothing was changed.
            DbTransaction.Commit()
            DbConnection.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes whichever of the three updates had already run before the
            ' failure.
            DbTransaction.Rollback()
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            DbCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

End Class
