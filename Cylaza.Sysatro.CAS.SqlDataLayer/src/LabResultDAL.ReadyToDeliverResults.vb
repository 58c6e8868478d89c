' Builds and runs one Oracle query through OleDb that lists lab test results already entered,
' checked and printed, and returns the rows as a DataTable. The rows are filtered by delivery
' status, lab outlet, optional bill dates and a set of optional search fields. A lab parameter
' lookup runs first, and its group-wise setting decides which table's group code a procedure-group
' filter uses. The groupwisepdcode flag chooses between a distinct one-row-per-billed-procedure
' query and a detailed one-row-per-sub-test query that carries result values. Filters are appended
' to the SQL text and their values are added as positional parameters in the same order. Any
' exception is logged and makes the result Nothing.
Imports System.IO
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class LabResultDAL
#Region "Check List Print"

    ''' <summary>
    ''' Returns Nothing instead of throwing when anything fails, so callers must check the result.
    ''' Empty strings for the text filters, and the default Date for either date, skip those
    ''' conditions. DeliveryStatus "Y" selects delivered results and any other value selects
    ''' undelivered ones.
    ''' </summary>
    Public Function GetReadyToDeliverResults(ByVal Prgroup As String, ByVal LabOutLet As String, ByVal MH_Code As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal BillNo As String, ByVal PatientNo As String, ByVal PatientName As String, ByVal MainProcedure As String, ByVal SubProcedure As String, Optional ByVal FilterTxt As String = "", Optional ByVal DeliveryStatus As Char = "Y", Optional ByVal groupwisepdcode As Char = "N", Optional ByVal ServiceNo As String = "", Optional ByVal SampleNo As String = "", Optional ByVal WorklistNo As String = "", Optional ByVal sRhCode As String = "") As DataTable
        ' The connection and command are created before the Try so the Finally block can dispose
        ' them whether or not the query ran; the reader is only assigned once ExecuteReader
        ' succeeds.
        Dim appsetting As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim oDataReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable

        Dim sSql As String = ""
        Dim sSql2 As String = ""

        Try


            ' The lab parameters for this hospital code and outlet are read before the connection
            ' opens; only TestGroupWiseFilter is used below, and only in the sub-test branch. A
            ' Nothing MH_Code or LabOutLet makes Trim throw, which ends in the Catch and a Nothing
            ' result.
            Dim oParam As New LABParameterSettingDTO
            oParam = GetLabParameter(MH_Code.Trim(), LabOutLet.Trim())

            Dim DateCondition As String = ""
            ' Both dates must differ from Date's default value for any date limit; if only one is
            ' set, no date condition is added. The range covers whole days, so equal From and To
            ' dates give that day from 00:00:00 to 23:59:59. The invariant culture keeps the
            ' dd/MM/yyyy text in line with the to_date mask whatever the server culture.
            If FromDate <> Nothing AndAlso ToDate <> Nothing Then
                DateCondition = "AND (billmast.BMD_DATE >= to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and billmast.BMD_DATE <= to_date('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If

            oConnection.ConnectionString = appsetting.GetConnectionString()
            oConnection.Open()
            ' sClinicalUser is a class-level member declared outside this method; it is refreshed
            ' from the application settings on every call.
            sClinicalUser = appsetting.GetClinicalUser
            oCommand.Connection = oConnection

            ' "Y" builds the grouped list: billdetl is joined in and DISTINCT collapses sub-tests,
            ' giving one row per billed procedure with no result values. Any other value builds
            ' the per-sub-test list with results, norms and user and date columns.
            If groupwisepdcode = "Y" Then
                sSql = "SELECT DISTINCT '' SlNo, "
                sSql += "  testresult.BMC_SLNO, "
                sSql += "  NVL(testresult.TSC_URGENT,'L') TSC_URGENT, "
                sSql += "  BILLMAST.BMC_IPOP, "
                sSql += "  testresult.BMC_CNT, "
                sSql += "  billmast.bm_no, "
                sSql += "  '' bed, "
                sSql += "  billmast.pt_no, "
                ' The salutation alias and a dot are prefixed to the bill's patient name. In
                ' Oracle an empty string is NULL and concatenating NULL leaves the other operand,
                ' so a patient with no salutation row gets the bare name, while a NULL alias gives
                ' a leading dot.
                sSql += "  (SELECT NVL(SALUTATION.SAC_ALIAS,'') "
                sSql += "    ||'.' "
                sSql += "  FROM SALUTATION, "
                sSql += "    PATIENT "
                sSql += "  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE "
                sSql += "  AND PATIENT.PT_NO    =billmast.pt_no "
                sSql += "  ) "
                sSql += "  ||(billmast.ptc_name) ptc_name, "
                sSql += "  billmast.bmd_date, "


                sSql += "  (prodescription.pdc_desc) pdc_desc, "
                sSql += "  (SELECT PROGROUP.PGC_DESC "
                sSql += "  FROM PROGROUP "
                sSql += "  WHERE PROGROUP.PG_CODE = testresult.PG_CODE "
                sSql += "  ) PGC_DESC, "


                sSql += "  testresult.PD_CODE, "
                sSql += "  '' TSC_PDCODESUB, "
                sSql += "  BILLMAST.BMC_IPOP, "
                sSql += "  testresult.ip_no, "
                sSql += "  '' entered, "
                sSql += "  '' printed, "
                sSql += "  billmast.mh_code, "

                ' Patient type codes are shown as words: VI becomes VIP, VV becomes VVIP, and NULL
                ' or any other code becomes NO.
                sSql += "  DECODE (NVL(TESTRESULT.TTC_PTTYPE, 'NO'), 'VI', 'VIP', 'VV', 'VVIP', 'NO') TTC_PTTYPE, "

                sSql += "  testresult.PG_CODE, "

                ' Ward description and code come from the inpatient admission's bed. A bill with
                ' no matching IPADMISS row gets NULL for both, because NVL with '' changes nothing
                ' in Oracle, where '' is NULL. The two subqueries repeat the same joins and must
                ' stay in step.
                sSql += "  NVL( "
                sSql += "  (SELECT NURSTATION.NSC_DESC "
                sSql += "  FROM NURSTATION, "
                sSql += "    BED, "
                sSql += "    IPADMISS "
                sSql += "  WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                sSql += "  AND IPADMISS.BD_CODE=BED.BD_CODE "
                sSql += "  AND BED.NS_CODE     =NURSTATION.NS_CODE "
                sSql += "  ),'') NSC_DESC, "

                sSql += "  NVL( "
                sSql += "  (SELECT NURSTATION.NS_CODE "
                sSql += "  FROM NURSTATION, "
                sSql += "    BED, "
                sSql += "    IPADMISS "
                sSql += "  WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                sSql += "  AND IPADMISS.BD_CODE=BED.BD_CODE "
                sSql += "  AND BED.NS_CODE     =NURSTATION.NS_CODE "
                sSql += "  ),'') NS_CODE,REFHOSP.RHC_DESC "

                sSql += "FROM testresult, "
                sSql += "  billmast, "
                sSql += "  billdetl, "
                sSql += "  prodescription, "
                sSql += "  PATINSURANCE,REFHOSP "

                ' Results are matched to the billed procedure by bill serial, count and procedure
                ' code, which ties each grouped row to a main procedure rather than a sub-test.
                ' Cancelled bills are excluded.
                sSql += "WHERE testresult.pd_code                = billdetl.pd_code "
                sSql += "AND testresult.bmc_slno                 = billmast.bmc_slno "
                sSql += "AND billmast.bmc_slno                   =billdetl.bmc_slno "
                sSql += "AND billdetl.bmc_cnt                    = testresult.BMC_CNT "
                sSql += "AND billmast.bmc_cancel                IS NULL "
                sSql += "AND prodescription.pd_code              = billdetl.pd_code "
                ' The (+) outer joins keep bills that have no insurance or referring hospital; for
                ' those, RHC_DESC comes back NULL.
                sSql += "AND billmast.INS_SLNO                   = PATINSURANCE.INS_SLNO(+) "
                sSql += "AND billmast.RH_CODE                   = REFHOSP.RH_CODE(+) "
                ' Only results that have been entered, checked and printed qualify; NULL flags
                ' count as N.
                sSql += "AND NVL (testresult.TSC_ENTERED, 'N')   = 'Y' "
                sSql += "AND NVL (testresult.TSC_CHECKED, 'N')   = 'Y' "
                sSql += "AND NVL (testresult.TSC_PRINTED, 'N')   = 'Y' "

                ' Any DeliveryStatus other than "Y", including lowercase "y", lists results not
                ' yet delivered.
                If DeliveryStatus = "Y" Then
                    sSql += "AND NVL (testresult.TSC_DELIVERED, 'N') = 'Y'   "
                Else
                    sSql += "AND NVL (testresult.TSC_DELIVERED, 'N') = 'N'   "
                End If

                ' Prgroup is a comma-separated list of group codes turned into an IN list: "A,B,"
                ' loses quotes and trailing commas and becomes 'A','B'. It is written into the SQL
                ' text rather than bound, so it adds no "?" and does not shift parameter order.
                If Len(Prgroup) > 0 Then
                    Prgroup = "'" & Prgroup.Replace("'", "").TrimEnd(",").Replace(",", "','") & "'"
                    sSql += "AND testresult.pg_code IN (" & Prgroup & ") "
                End If
                ' OleDb binds "?" markers by position, not by name, so each AddWithValue call must
                ' come in the same order as its marker in the text. The outlet is always the first
                ' parameter, and any new filter's value must be added at the point where its
                ' marker is appended.
                sSql += "AND testresult.LABOUTLET = ?  "
                oCommand.Parameters.AddWithValue("?", LabOutLet)
                If Len(DateCondition) > 0 Then
                    sSql += DateCondition
                End If
                ' Search values are upper-cased and matched as substrings anywhere in the column.
                ' The column itself is not upper-cased, so stored lowercase text will not match.
                If Len(BillNo) > 0 Then
                    sSql += "AND billmast.bm_no like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", BillNo.ToUpper)
                End If
                If Len(PatientNo) > 0 Then
                    sSql += "AND billmast.pt_no like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", PatientNo.ToUpper)
                End If
                ' The service number is read from the PATIENT row of the bill's patient; the main
                ' procedure filter below matches the group description, not the group code.
                If Len(ServiceNo) > 0 Then
                    sSql += "AND (SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO =billmast.pt_no) like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", ServiceNo.ToUpper)
                End If
                If Len(PatientName) > 0 Then
                    sSql += "AND billmast.ptc_name like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", PatientName.ToUpper)
                End If
                If Len(MainProcedure) > 0 Then
                    sSql += "AND (SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = testresult.PG_CODE) like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", MainProcedure.ToUpper)
                End If
                If Len(SubProcedure) > 0 Then
                    sSql += "AND prodescription.pdc_desc like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", SubProcedure.ToUpper)
                End If

                If Len(SampleNo) > 0 Then
                    sSql += "AND TESTRESULT.SMC_SLNO like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", SampleNo.ToUpper)
                End If
                If Len(WorklistNo) > 0 Then
                    sSql += "AND TESTRESULT.TSC_WORKLISTNO like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", WorklistNo.ToUpper)
                End If
                ' The referring hospital code must match exactly and keeps its case, unlike the
                ' substring searches above.
                If Len(sRhCode) > 0 Then
                    sSql += "AND BILLMAST.RH_CODE=? "
                    oCommand.Parameters.AddWithValue("?", sRhCode)
                End If

                ' After trimming, FilterTxt must be exactly one of the lowercase keys, and any
                ' other text adds no condition. "hp" keeps only results flagged H for urgency,
                ' with NULL treated as L.
                If Len(FilterTxt) > 0 Then
                    Select Case FilterTxt.Trim()
                        Case "vip"
                            sSql += "AND nvl(testresult.TTC_PTTYPE,'NO')='VI' "
                        Case "vvip"
                            sSql += "AND nvl(testresult.TTC_PTTYPE,'NO')='VV' "
                        Case "ip"
                            sSql += "AND nvl(BILLMAST.BMC_IPOP,'NO')='I' "
                        Case "op"
                            sSql += "AND nvl(BILLMAST.BMC_IPOP,'NO')='O' "
                        Case "hp"
                            sSql += "AND nvl(testresult.TSC_URGENT,'L')='H' "
                    End Select
                End If
                ' Newest bill dates come first; rows that share a bill date have no defined order.
                sSql += "ORDER BY  "
                sSql += "billmast.bmd_date DESC "
            Else
                ' Each row is one sub-test result, so no DISTINCT is used and billdetl is not
                ' joined.
                sSql = "SELECT '' SlNo, testresult.BMC_SLNO, "
                sSql += "nvl(testresult.TSC_URGENT,'L') TSC_URGENT, "
                sSql += "BILLMAST.BMC_IPOP, "
                sSql += "testresult.BMC_CNT, "
                sSql += "billmast.bm_no, "
                sSql += "'' bed, "
                sSql += "billmast.pt_no, "
                sSql += "  (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||(billmast.ptc_name) ptc_name, "
                sSql += "billmast.bmd_date, "
                sSql += "billmast.ptn_yearage, "
                sSql += "billmast.ptn_monthage, "
                sSql += "billmast.ptn_dayage, "
                sSql += "billmast.ptc_sex, "
                sSql += "(prodescription.pdc_desc) pdc_desc, "
                sSql += "(select PROGROUP.PGC_DESC from PROGROUP where PROGROUP.PG_CODE = testresult.PG_CODE) PGC_DESC, "


                sSql += "testresult.PD_CODE, "
                sSql += "testresult.TSC_PDCODESUB, "
                sSql += "testresult.lt_code, "
                sSql += "testresult.TSC_UNITS, "
                sSql += "testresult.TSC_RESULT, "
                sSql += "testresult.TSN_RESULT, "
                sSql += "testresult.TSC_NORMAL, "
                sSql += "nvl(testresult.TSN_FROM_NORM,0) TSN_FROM_NORM, "
                sSql += "nvl(testresult.TSN_TO_NORM,0) TSN_TO_NORM, "
                sSql += "testresult.TSC_PREPUSCODE, "
                sSql += "testresult.TSC_chekUSCODE, "
                sSql += "testresult.TSC_ENTERED, "
                sSql += "testresult.TSC_checkED, "
                sSql += "testresult.TSC_printed, "
                sSql += "testresult.tsd_entdate, "
                sSql += "testresult.bg_code, "
                sSql += "testresult.BGC_RHTYPE, "
                ' The report type prefers the result's own PDC_testreptype and falls back to the
                ' procedure's PDC_REPTYPE when that is NULL; NVL to '.' marks the missing case for
                ' DECODE.
                sSql += "DECODE (NVL (PDC_testreptype, '.'), '.', PDC_REPTYPE, PDC_testreptype) "
                sSql += "PDC_REPTYPE, "
                sSql += "testresult.ff_Code, "
                sSql += "BILLMAST.BMC_IPOP, "
                sSql += "testresult.ip_no, "
                sSql += "'' entered, "
                sSql += "'' printed, "
                sSql += "billmast.bmc_cacr, "
                sSql += "prodescription.sm_Code, "
                sSql += "billmast.mh_code, "
                sSql += "NVL (TSC_URGENT, 'N') TSC_URGENT, "
                sSql += "DECODE (NVL(TESTRESULT.TTC_PTTYPE, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO') "
                sSql += "TTC_PTTYPE, "

                sSql += "testresult.tsc_provresult_uscode, "
                sSql += "testresult.tsd_provresult_date, "
                sSql += "testresult.TSD_CHECKDATE, "
                sSql += "testresult.TSC_TESTOUTSIDE, "
                sSql += "NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
                sSql += "testresult.PDC_testreptype, "
                ' The norm type likewise prefers the value stored on the result over the procedure
                ' default.
                sSql += "NVL (testresult.TSC_normtype, prodescription.pdc_normtype) "
                sSql += "pdc_normtype,testresult.PG_CODE, "
                sSql += "NVL((SELECT NURSTATION.NSC_DESC "
                sSql += "FROM NURSTATION, "
                sSql += "  BED, "
                sSql += "  IPADMISS "
                sSql += "WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                sSql += "AND IPADMISS.BD_CODE=BED.BD_CODE "
                sSql += "AND BED.NS_CODE     =NURSTATION.NS_CODE "
                sSql += "),'') NSC_DESC, "
                sSql += "NVL((SELECT NURSTATION.NS_CODE "
                sSql += "FROM NURSTATION, "
                sSql += "  BED, "
                sSql += "  IPADMISS "
                sSql += "WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                sSql += "AND IPADMISS.BD_CODE=BED.BD_CODE "
                sSql += "AND BED.NS_CODE     =NURSTATION.NS_CODE "
                sSql += "),'') NS_CODE,REFHOSP.RHC_DESC "

                sSql += "FROM testresult, "
                sSql += "billmast, "
                sSql += "prodescription, "
                sSql += "PATINSURANCE,REFHOSP "
                sSql += "WHERE     testresult.bmc_slno = billmast.bmc_slno "
                sSql += "AND billmast.bmc_cancel IS NULL "
                ' The procedure description is joined on the sub-test code, so pdc_desc and the
                ' SubProcedure search refer to the sub-test, not the billed main procedure.
                sSql += "AND prodescription.pd_code = testresult.TSC_PDCODESUB "
                sSql += "AND billmast.INS_SLNO = PATINSURANCE.INS_SLNO(+) "
                sSql += "AND billmast.RH_CODE = REFHOSP.RH_CODE(+) "
                sSql += "AND NVL (testresult.TSC_ENTERED, 'N') = 'Y'  "
                sSql += "AND NVL (testresult.TSC_CHECKED, 'N') = 'Y'  "
                sSql += "AND NVL (testresult.TSC_PRINTED, 'N') = 'Y' "

                If DeliveryStatus = "Y" Then
                    sSql += "AND NVL (testresult.TSC_DELIVERED, 'N') = 'Y'   "
                Else
                    sSql += "AND NVL (testresult.TSC_DELIVERED, 'N') = 'N'   "
                End If

                ' The IN list is built the same way as in the grouped branch, but the lab setting
                ' chooses the column. "Y" filters on the result's group code, and anything else
                ' filters on the sub-test procedure's group code.
                If Len(Prgroup) > 0 Then
                    Prgroup = "'" & Prgroup.Replace("'", "").TrimEnd(",").Replace(",", "','") & "'"
                    If oParam.TestGroupWiseFilter = "Y" Then
                        sSql += "AND testresult.pg_code IN (" & Prgroup & ") "
                    Else
                        sSql += "AND prodescription.pg_code IN (" & Prgroup & ") "
                    End If

                End If
                ' Parameter order mirrors the grouped branch: outlet, then bill, patient, service,
                ' name, main procedure, sub procedure, sample, worklist and referring-hospital
                ' values, each only when given.
                sSql += "AND testresult.LABOUTLET = ?  "
                oCommand.Parameters.AddWithValue("?", LabOutLet)
                If Len(DateCondition) > 0 Then
                    sSql += DateCondition
                End If
                If Len(BillNo) > 0 Then
                    sSql += "AND billmast.bm_no like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", BillNo.ToUpper)
                End If
                If Len(PatientNo) > 0 Then
                    sSql += "AND billmast.pt_no like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", PatientNo.ToUpper)
                End If
                If Len(ServiceNo) > 0 Then
                    sSql += "AND (SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO =billmast.pt_no) like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", ServiceNo.ToUpper)
                End If
                If Len(PatientName) > 0 Then
                    sSql += "AND billmast.ptc_name like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", PatientName.ToUpper)
                End If
                If Len(MainProcedure) > 0 Then
                    sSql += "AND (SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = testresult.PG_CODE) like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", MainProcedure.ToUpper)
                End If
                If Len(SubProcedure) > 0 Then
                    sSql += "AND prodescription.pdc_desc like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", SubProcedure.ToUpper)
                End If

                If Len(SampleNo) > 0 Then
                    sSql += "AND TESTRESULT.SMC_SLNO like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", SampleNo.ToUpper)
                End If
                If Len(WorklistNo) > 0 Then
                    sSql += "AND TESTRESULT.TSC_WORKLISTNO like '%' || ? || '%' "
                    oCommand.Parameters.AddWithValue("?", WorklistNo.ToUpper)
                End If
                If Len(sRhCode) > 0 Then
                    sSql += "AND BILLMAST.RH_CODE=? "
                    oCommand.Parameters.AddWithValue("?", sRhCode)
                End If

                If Len(FilterTxt) > 0 Then
                    Select Case FilterTxt.Trim()
                        Case "vip"
                            sSql += "AND nvl(testresult.TTC_PTTYPE,'NO')='VI' "
                        Case "vvip"
                            sSql += "AND nvl(testresult.TTC_PTTYPE,'NO')='VV' "
                        Case "ip"
                            sSql += "AND nvl(BILLMAST.BMC_IPOP,'NO')='I' "
                        Case "op"
                            sSql += "AND nvl(BILLMAST.BMC_IPOP,'NO')='O' "
                        Case "hp"
                            sSql += "AND nvl(testresult.TSC_URGENT,'L')='H' "
                    End Select
                End If
                sSql += "ORDER BY  "
                sSql += "billmast.bmd_date DESC "
            End If
            oCommand.CommandText = sSql
            oDataReader = oCommand.ExecuteReader

            ' Load reads every row into the table, and Using disposes the reader before the
            ' connection is closed.
            Using oDataReader
                oDataTable.Load(oDataReader)
            End Using

            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' current web request's raw URL.
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' A failure returns Nothing rather than an empty table, so callers can tell a failed
            ' query from one with no matches.
            Return Nothing
        Finally
            ' Disposal runs on both success and failure, which also releases the connection when
            ' an exception skipped the Close above.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

#End Region

End Class
