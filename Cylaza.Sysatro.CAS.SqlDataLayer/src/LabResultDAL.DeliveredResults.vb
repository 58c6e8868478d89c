' Builds and runs an Oracle query over OleDb that returns lab test results for one lab outlet
' whose entered, checked, printed and delivered flags are all set, with delivery time, deliverer
' and recipient taken from the latest delivery record of each result. Optional caller filters are
' appended as LIKE, equality or fixed clauses, and each bound value is added right after its ?
' placeholder so positions line up. The groupwisepdcode flag chooses between two query shapes:
' distinct rows per billed main procedure, or a detailed row per sub-test carrying result values
' and normal ranges. The rows are loaded into a DataTable, and on any exception the error is
' logged and Nothing is returned instead of a table.
Imports System.Data.OleDb
Imports System.data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient

Partial Public Class LabResultDAL

#Region "Function"

    ''' <summary>
    ''' Returns rows newest bill date first; a text filter that is empty or Nothing is skipped
    ''' because Len returns 0 for both, and no matches give an empty table rather than Nothing.
    ''' Nothing comes back only from the Catch, which also covers MH_Code or LabOutLet being
    ''' Nothing, since both are trimmed before the connection opens.
    ''' </summary>
    Public Function GetDeliverdResults(ByVal Prgroup As String,ByVal LabOutLet As String, ByVal MH_Code As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal BillNo As String, ByVal PatientNo As String, ByVal PatientName As String, ByVal MainProcedure As String, ByVal SubProcedure As String, Optional ByVal FilterTxt As String = "", Optional ByVal DeliveryStatus As Char = "Y"c, Optional ByVal groupwisepdcode As Char = "N"c, Optional ByVal ServiceNo As String = "", Optional ByVal SampleNo As String = "", Optional ByVal WorklistNo As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDBCommand As New System.Data.OleDb.OleDbCommand
        Dim objDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oReader As System.Data.OleDb.OleDbDataReader
        Dim objDataSet As New DataTable
        Dim strSQLQuery As String = ""
        Dim Result As String = ""
        Try
            Dim objLabParameterSettingDTO As New LABParameterSettingDTO
            ' Looks up the lab parameter settings for the trimmed hospital and outlet codes before
            ' any SQL is built; an exception here also lands in the Catch below.
            objLabParameterSettingDTO = GetLabParameter(MH_Code.Trim, LabOutLet.Trim)
            Dim FromToDateSql As String = ""
            ' A DateTime cannot be null, so Nothing here means the default DateTime value; the
            ' range is applied only when both ends differ from that default, otherwise bills of
            ' any date are returned.
            If (Not FromDate = Nothing) AndAlso (Not ToDate = Nothing) Then
                ' The range is inlined as text rather than bound, covering whole days: FromDate is
                ' rendered dd/MM/yyyy with the invariant culture and padded to 00:00:00, ToDate
                ' padded to 23:59:59, so both boundary days count in full. Because nothing is
                ' bound, where this fragment lands in the SQL does not shift the positional
                ' parameters.
                FromToDateSql = "AND (billmast.BMD_DATE >= to_date('" _
                & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " _
                & "and billmast.BMD_DATE <= to_date('" _
                & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            'Settings
            objDBConnection.ConnectionString = objAppSettings.GetConnectionString
            objDBConnection.Open()
            ' Copies the clinical user from AppSettings into the class-level sClinicalUser as a
            ' side effect of the call; the query built below does not read it.
            sClinicalUser = objAppSettings.GetClinicalUser
            objDBCommand.Connection = objDBConnection

            'Making the SQL Query
            If groupwisepdcode = "Y" Then
                ' Grouped shape: DISTINCT collapses rows that agree on every selected column, and
                ' since sub-test codes are not selected (TSC_PDCODESUB is an empty constant),
                ' sub-tests of one procedure with the same delivery details merge into one row.
                ' The constant columns SlNo, bed, entered and printed give the table those column
                ' names without data.
                strSQLQuery = "SELECT DISTINCT '' SlNo, "
                strSQLQuery &= "  testresult.BMC_SLNO, "
                strSQLQuery &= "  NVL(testresult.TSC_URGENT,'L') TSC_URGENT, "
                strSQLQuery &= "  BILLMAST.BMC_IPOP, "
                strSQLQuery &= "  testresult.BMC_CNT, "
                strSQLQuery &= "  billmast.bm_no, "
                strSQLQuery &= "  '' bed, "
                strSQLQuery &= "  billmast.pt_no, "
                ' Prefixes the patient name with the salutation alias and a dot, looked up through
                ' PATIENT by patient number; Oracle's || ignores a null operand, so a patient with
                ' no matching salutation row keeps the bare name.
                strSQLQuery &= "  (SELECT NVL(SALUTATION.SAC_ALIAS,'') "
                strSQLQuery &= "    ||'.' "
                strSQLQuery &= "  FROM SALUTATION, "
                strSQLQuery &= "    PATIENT "
                strSQLQuery &= "  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE "
                strSQLQuery &= "  AND PATIENT.PT_NO    =billmast.pt_no "
                strSQLQuery &= "  ) "
                strSQLQuery &= "  ||(billmast.ptc_name) ptc_name, "
                strSQLQuery &= "  billmast.bmd_date, "
                strSQLQuery &= "  (prodescription.pdc_desc) pdc_desc, "
                strSQLQuery &= "  (SELECT PROGROUP.PGC_DESC "
                strSQLQuery &= "  FROM PROGROUP "
                strSQLQuery &= "  WHERE PROGROUP.PG_CODE = testresult.PG_CODE "
                strSQLQuery &= "  ) PGC_DESC, "
                strSQLQuery &= "  testresult.PD_CODE, "
                strSQLQuery &= "  '' TSC_PDCODESUB, "
                strSQLQuery &= "  BILLMAST.BMC_IPOP, "
                strSQLQuery &= "  testresult.ip_no, "
                strSQLQuery &= "  '' entered, "
                strSQLQuery &= "  '' printed, "
                strSQLQuery &= "  billmast.mh_code, "
                ' Maps the patient type code to a label: 'VI' becomes 'VIP', 'VV' becomes 'VVIP',
                ' and null or any other code becomes 'NO'.
                strSQLQuery &= "  DECODE (NVL(TESTRESULT.TTC_PTTYPE, 'NO'), 'VI', 'VIP', 'VV', 'VVIP', 'NO') TTC_PTTYPE, "
                strSQLQuery &= "  testresult.PG_CODE, "
                strSQLQuery &= "  NVL( "
                ' Nursing station description and code are found through the in-patient
                ' admission's bed; for bills with no matching admission row these scalar
                ' subqueries find nothing.
                strSQLQuery &= "  (SELECT NURSTATION.NSC_DESC "
                strSQLQuery &= "  FROM NURSTATION, "
                strSQLQuery &= "    BED, "
                strSQLQuery &= "    IPADMISS "
                strSQLQuery &= "  WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                strSQLQuery &= "  AND IPADMISS.BD_CODE=BED.BD_CODE "
                strSQLQuery &= "  AND BED.NS_CODE     =NURSTATION.NS_CODE "
                strSQLQuery &= "  ),'') NSC_DESC, "
                strSQLQuery &= "  NVL( "
                strSQLQuery &= "  (SELECT NURSTATION.NS_CODE "
                strSQLQuery &= "  FROM NURSTATION, "
                strSQLQuery &= "    BED, "
                strSQLQuery &= "    IPADMISS "
                strSQLQuery &= "  WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                strSQLQuery &= "  AND IPADMISS.BD_CODE=BED.BD_CODE "
                strSQLQuery &= "  AND BED.NS_CODE     =NURSTATION.NS_CODE "
                strSQLQuery &= "  ),'') NS_CODE, "
                strSQLQuery &= "           TSD_DELIVERYTIME,"
                strSQLQuery &= "       TSC_DELIVEREDBY,"
                strSQLQuery &= "            (SELECT USC_NAME"
                strSQLQuery &= "         FROM users "
                strSQLQuery &= "        WHERE us_code =TSC_DELIVEREDBY) USC_NAME,"
                strSQLQuery &= "       TSC_DELIVEREDTO,REFHOSP.RHC_DESC "
                strSQLQuery &= "FROM testresult, "
                strSQLQuery &= "  billmast, "
                strSQLQuery &= "  billdetl, "
                strSQLQuery &= "  prodescription, "
                strSQLQuery &= "  PATINSURANCE,testresultdelivery,REFHOSP "
                ' Each test result is tied to its billed line through billdetl by bill serial,
                ' count and procedure code, and the description comes from the main procedure
                ' code; bills with bmc_cancel set are excluded.
                strSQLQuery &= "WHERE testresult.pd_code                = billdetl.pd_code "
                strSQLQuery &= "AND testresult.bmc_slno                 = billmast.bmc_slno "
                strSQLQuery &= "AND billmast.bmc_slno                   =billdetl.bmc_slno "
                strSQLQuery &= "AND billdetl.bmc_cnt                    = testresult.BMC_CNT "
                strSQLQuery &= "AND billmast.bmc_cancel                IS NULL "
                strSQLQuery &= "AND prodescription.pd_code              = billdetl.pd_code "
                ' (+) makes PATINSURANCE and REFHOSP outer joins so bills without an insurance or
                ' referring-hospital row are kept, whereas testresultdelivery is an inner join, so
                ' results with no delivery record are dropped.
                strSQLQuery &= "AND billmast.INS_SLNO                   = PATINSURANCE.INS_SLNO(+) "
                strSQLQuery &= "AND billmast.RH_CODE                   = REFHOSP.RH_CODE(+) "
                ' NVL defaults each status flag to 'N', so a result counts only when all four
                ' flags are explicitly 'Y'; a null in any flag excludes it.
                strSQLQuery &= "AND NVL (testresult.TSC_ENTERED, 'N')   = 'Y' "
                strSQLQuery &= "AND NVL (testresult.TSC_CHECKED, 'N')   = 'Y' "
                strSQLQuery &= "AND NVL (testresult.TSC_PRINTED, 'N')   = 'Y' "
                strSQLQuery &= "   AND NVL (testresult.TSC_DELIVERED, 'N') = 'Y'   "
                ' Prgroup is a comma list of group codes, optionally quoted, turned into one
                ' placeholder per code. Example: 'A','B', loses its quotes to A,B, has the
                ' trailing comma trimmed to A,B and splits into two items, giving IN (?,?) with
                ' two bound values.
                If Len(Prgroup) > 0 Then
                    Dim PrgroupItems As String() = Prgroup.Replace("'", "").TrimEnd(",").Split(","c)
                    Prgroup = ""
                    For Each PrgroupItem As String In PrgroupItems
                        If Prgroup.Length > 0 Then Prgroup &= ","
                        Prgroup &= "?"
                        ' OleDb binds by position, not by name, so repeating the name pg_code is
                        ' harmless; what matters is that each value is added in the same order as
                        ' its ? appears in the SQL, which is why every clause and its AddWithValue
                        ' stay side by side.
                        objDBCommand.Parameters.AddWithValue("pg_code", PrgroupItem)
                    Next
                    strSQLQuery &= "AND testresult.pg_code IN (" & Prgroup & ") "
                End If
                ' The outlet clause is always present and always bound, so its value follows any
                ' group codes in parameter order.
                strSQLQuery &= "AND testresult.LABOUTLET = ?  "
                objDBCommand.Parameters.AddWithValue("LABOUTLET", LabOutLet)
                If Len(FromToDateSql) > 0 Then
                    strSQLQuery &= FromToDateSql
                End If
                If Len(BillNo) > 0 Then
                    ' Text filters are substring matches: the input is upper-cased and wrapped in
                    ' %, so a BillNo of ab12 binds %AB12% and matches any bill number containing
                    ' AB12; the column itself is not upper-cased.
                    strSQLQuery &= "AND billmast.bm_no like ? "
                    objDBCommand.Parameters.AddWithValue("bm_no", "%" & BillNo.ToUpper & "%")
                End If
                If Len(PatientNo) > 0 Then
                    strSQLQuery &= "AND billmast.pt_no like ? "
                    objDBCommand.Parameters.AddWithValue("pt_no", "%" & PatientNo.ToUpper & "%")
                End If
                If Len(ServiceNo) > 0 Then
                    ' The service number is held on PATIENT, so it is matched through a scalar
                    ' subquery on the bill's patient number.
                    strSQLQuery &= "AND (SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO =billmast.pt_no) like ? "
                    objDBCommand.Parameters.AddWithValue("PTC_SERVNO", "%" & ServiceNo.ToUpper & "%")
                End If
                If Len(PatientName) > 0 Then
                    strSQLQuery &= "AND billmast.ptc_name like ? "
                    objDBCommand.Parameters.AddWithValue("ptc_name", "%" & PatientName.ToUpper & "%")
                End If
                If Len(MainProcedure) > 0 Then
                    ' The main procedure filter matches the group description from PROGROUP, not
                    ' the group code.
                    strSQLQuery &= "AND (SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = testresult.PG_CODE) like ? "
                    objDBCommand.Parameters.AddWithValue("PGC_DESC", "%" & MainProcedure.ToUpper & "%")
                End If
                If Len(SubProcedure) > 0 Then
                    strSQLQuery &= "AND prodescription.pdc_desc like ? "
                    objDBCommand.Parameters.AddWithValue("pdc_desc", "%" & SubProcedure.ToUpper & "%")
                End If
                If Len(SampleNo) > 0 Then
                    strSQLQuery &= "AND TESTRESULT.SMC_SLNO like ? "
                    objDBCommand.Parameters.AddWithValue("SMC_SLNO", "%" & SampleNo.ToUpper & "%")
                End If
                If Len(WorklistNo) > 0 Then
                    strSQLQuery &= "AND TESTRESULT.TSC_WORKLISTNO like ? "
                    objDBCommand.Parameters.AddWithValue("TSC_WORKLISTNO", "%" & WorklistNo.ToUpper & "%")
                End If
                If Len(sRhCode) > 0 Then
                    ' The referring hospital code is an exact match with its case kept, unlike the
                    ' LIKE filters above.
                    strSQLQuery &= "AND BILLMAST.RH_CODE=? "
                    objDBCommand.Parameters.AddWithValue("RH_CODE", sRhCode)
                End If
                ' FilterTxt adds at most one fixed clause with no parameters; after trimming it
                ' must equal one of the lowercase keywords exactly, and any other value, including
                ' different letter case, adds nothing.
                If Len(FilterTxt) > 0 Then
                    Select Case FilterTxt.Trim()
                        Case "vip"
                            strSQLQuery &= "AND nvl(testresult.TTC_PTTYPE,'NO')='VI' "
                        Case "vvip"
                            strSQLQuery &= "AND nvl(testresult.TTC_PTTYPE,'NO')='VV' "
                        Case "ip"
                            strSQLQuery &= "AND nvl(BILLMAST.BMC_IPOP,'NO')='I' "
                        Case "op"
                            strSQLQuery &= "AND nvl(BILLMAST.BMC_IPOP,'NO')='O' "
                        Case "hp"
                            ' Null urgency counts as 'L', so only rows explicitly marked 'H' pass.
                            strSQLQuery &= "AND nvl(testresult.TSC_URGENT,'L')='H' "
                    End Select
                End If
                ' Ties each result to its delivery rows on bill serial, count, procedure and
                ' sub-procedure, then keeps only the row with the latest TSD_DELIVERYTIME, so a
                ' result delivered several times shows its most recent delivery; two deliveries
                ' sharing that maximum time would both be kept.
                strSQLQuery &= "             AND testresult.bmc_slno = testresultdelivery.bmc_slno"
                strSQLQuery &= "         AND testresult.bmc_cnt = testresultdelivery.bmc_cnt"
                strSQLQuery &= "         AND testresult.pd_code = testresultdelivery.pd_code"
                strSQLQuery &= "         AND testresult.tsc_pdcodesub = testresultdelivery.tsc_pdcodesuB"
                strSQLQuery &= "         AND testresultdelivery.TSD_DELIVERYTIME ="
                strSQLQuery &= "                (SELECT MAX (TSD_DELIVERYTIME)"
                strSQLQuery &= "                   FROM testresultdelivery trd"
                strSQLQuery &= "            WHERE testresult.bmc_slno = trd.bmc_slno "
                strSQLQuery &= "                        AND testresult.bmc_cnt = trd.bmc_cnt"
                strSQLQuery &= "                        AND testresult.pd_code = trd.pd_code"
                strSQLQuery &= "                        AND testresult.tsc_pdcodesub = trd.tsc_pdcodesub)"
                ' Newest bills first, then bill number, procedure code and description within a
                ' date.
                strSQLQuery &= "ORDER BY  "
                strSQLQuery &= "billmast.bmd_date DESC, "
                strSQLQuery &= "billmast.bm_no, "
                strSQLQuery &= "testresult.PD_CODE, "
                strSQLQuery &= "prodescription.pdc_desc "
            Else
                ' Detailed shape: no DISTINCT, one row per sub-test result with patient age and
                ' sex, result text and number, units, normal range, status flags, preparer and
                ' checker codes and blood group.
                strSQLQuery = "SELECT '' SlNo, testresult.BMC_SLNO, "
                strSQLQuery &= "   nvl(testresult.TSC_URGENT,'L') TSC_URGENT, "
                strSQLQuery &= "   BILLMAST.BMC_IPOP, "
                strSQLQuery &= "   testresult.BMC_CNT, "
                strSQLQuery &= "   billmast.bm_no, "
                strSQLQuery &= "   '' bed, "
                strSQLQuery &= "   billmast.pt_no, "
                strSQLQuery &= "   (billmast.ptc_name) ptc_name, "
                strSQLQuery &= "   billmast.bmd_date, "
                strSQLQuery &= "   billmast.ptn_yearage, "
                strSQLQuery &= "   billmast.ptn_monthage, "
                strSQLQuery &= "   billmast.ptn_dayage, "
                strSQLQuery &= "   billmast.ptc_sex, "
                strSQLQuery &= "   (prodescription.pdc_desc) pdc_desc, "
                strSQLQuery &= "   (select PROGROUP.PGC_DESC from PROGROUP where PROGROUP.PG_CODE = testresult.PG_CODE) PGC_DESC, "
                strSQLQuery &= "   testresult.PD_CODE, "
                strSQLQuery &= "   testresult.TSC_PDCODESUB, "
                strSQLQuery &= "   testresult.lt_code, "
                strSQLQuery &= "   testresult.TSC_UNITS, "
                strSQLQuery &= "   testresult.TSC_RESULT, "
                strSQLQuery &= "   testresult.TSN_RESULT, "
                strSQLQuery &= "   testresult.TSC_NORMAL, "
                ' Missing normal range limits read as 0 rather than null.
                strSQLQuery &= "   nvl(testresult.TSN_FROM_NORM,0) TSN_FROM_NORM, "
                strSQLQuery &= "   nvl(testresult.TSN_TO_NORM,0) TSN_TO_NORM, "
                strSQLQuery &= "   testresult.TSC_PREPUSCODE, "
                strSQLQuery &= "   testresult.TSC_chekUSCODE, "
                strSQLQuery &= "   testresult.TSC_ENTERED, "
                strSQLQuery &= "   testresult.TSC_checkED, "
                strSQLQuery &= "   testresult.TSC_printed, "
                strSQLQuery &= "   testresult.tsd_entdate, "
                strSQLQuery &= "   testresult.bg_code, "
                strSQLQuery &= "   testresult.BGC_RHTYPE, "
                ' Report type prefers the test result's own PDC_testreptype and falls back to
                ' prodescription's PDC_REPTYPE when that is null.
                strSQLQuery &= "   DECODE (NVL (PDC_testreptype, '.'), '.', PDC_REPTYPE, PDC_testreptype) "
                strSQLQuery &= "   PDC_REPTYPE, "
                strSQLQuery &= "   testresult.ff_Code, "
                strSQLQuery &= "   BILLMAST.BMC_IPOP, "
                strSQLQuery &= "   testresult.ip_no, "
                strSQLQuery &= "   '' entered, "
                strSQLQuery &= "   '' printed, "
                strSQLQuery &= "   billmast.bmc_cacr, "
                strSQLQuery &= "   prodescription.sm_Code, "
                strSQLQuery &= "   billmast.mh_code, "
                strSQLQuery &= "   NVL (TSC_URGENT, 'N') TSC_URGENT, "
                strSQLQuery &= "   DECODE (NVL(TESTRESULT.TTC_PTTYPE, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO') TTC_PTTYPE, "
                strSQLQuery &= "   testresult.tsc_provresult_uscode, "
                strSQLQuery &= "   testresult.tsd_provresult_date, "
                strSQLQuery &= "   testresult.TSD_CHECKDATE, "
                strSQLQuery &= "   testresult.TSC_TESTOUTSIDE, "
                ' The hidden flag defaults to 'N' when null.
                strSQLQuery &= "   NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
                strSQLQuery &= "   testresult.PDC_testreptype, "
                ' Norm type likewise prefers the value on the test result and falls back to the
                ' procedure's default.
                strSQLQuery &= "   NVL (testresult.TSC_normtype, prodescription.pdc_normtype) "
                strSQLQuery &= "   pdc_normtype, "
                strSQLQuery &= "           TSD_DELIVERYTIME,"
                strSQLQuery &= "       TSC_DELIVEREDBY,"
                strSQLQuery &= "            (SELECT USC_NAME"
                strSQLQuery &= "         FROM users "
                strSQLQuery &= "        WHERE us_code =TSC_DELIVEREDBY) USC_NAME,"
                strSQLQuery &= "       TSC_DELIVEREDTO, "
                strSQLQuery &= "NVL((SELECT NURSTATION.NSC_DESC "
                strSQLQuery &= "FROM NURSTATION, "
                strSQLQuery &= "  BED, "
                strSQLQuery &= "  IPADMISS "
                strSQLQuery &= "WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                strSQLQuery &= "AND IPADMISS.BD_CODE=BED.BD_CODE "
                strSQLQuery &= "AND BED.NS_CODE     =NURSTATION.NS_CODE "
                strSQLQuery &= "),'') NSC_DESC, "
                strSQLQuery &= "NVL((SELECT NURSTATION.NS_CODE "
                strSQLQuery &= "FROM NURSTATION, "
                strSQLQuery &= "  BED, "
                strSQLQuery &= "  IPADMISS "
                strSQLQuery &= "WHERE IPADMISS.IP_NO=BILLMAST.IP_NO "
                strSQLQuery &= "AND IPADMISS.BD_CODE=BED.BD_CODE "
                strSQLQuery &= "AND BED.NS_CODE     =NURSTATION.NS_CODE "
                strSQLQuery &= "),'') NS_CODE,REFHOSP.RHC_DESC "
                ' Unlike the grouped query, billdetl is not joined here.
                strSQLQuery &= "   FROM testresult, "
                strSQLQuery &= "   billmast, "
                strSQLQuery &= "   prodescription, "
                strSQLQuery &= "   PATINSURANCE ,testresultdelivery,REFHOSP "
                strSQLQuery &= "    WHERE     testresult.bmc_slno = billmast.bmc_slno "
                strSQLQuery &= "   AND billmast.bmc_cancel IS NULL "
                ' The description is joined on the sub-procedure code, so each row is labelled
                ' with its own sub-test name rather than the main procedure's.
                strSQLQuery &= "   AND prodescription.pd_code = testresult.TSC_PDCODESUB "
                strSQLQuery &= "   AND billmast.INS_SLNO = PATINSURANCE.INS_SLNO(+) "
                strSQLQuery &= "   AND billmast.RH_CODE = REFHOSP.RH_CODE(+) "
                strSQLQuery &= "   AND NVL (testresult.TSC_ENTERED, 'N') = 'Y'  "
                strSQLQuery &= "   AND NVL (testresult.TSC_CHECKED, 'N') = 'Y'  "
                strSQLQuery &= "   AND NVL (testresult.TSC_PRINTED, 'N') = 'Y' "
                strSQLQuery &= "   AND NVL (testresult.TSC_DELIVERED, 'N') = 'Y'   "
                ' The filter clauses from here on repeat the grouped branch in the same order, so
                ' placeholders and bound values line up the same way in either shape.
                If Len(Prgroup) > 0 Then
                    Dim PrgroupItems As String() = Prgroup.Replace("'", "").TrimEnd(",").Split(","c)
                    Prgroup = ""
                    For Each PrgroupItem As String In PrgroupItems
                        If Prgroup.Length > 0 Then Prgroup &= ","
                        Prgroup &= "?"
                        objDBCommand.Parameters.AddWithValue("pg_code", PrgroupItem)
                    Next
                    strSQLQuery &= "AND testresult.pg_code IN (" & Prgroup & ") "
                End If
                strSQLQuery &= "AND testresult.LABOUTLET = ?  "
                objDBCommand.Parameters.AddWithValue("LABOUTLET", LabOutLet)
                If Len(FromToDateSql) > 0 Then
                    strSQLQuery &= FromToDateSql
                End If
                If Len(BillNo) > 0 Then
                    strSQLQuery &= "AND billmast.bm_no like ? "
                    objDBCommand.Parameters.AddWithValue("bm_no", "%" & BillNo.ToUpper & "%")
                End If
                If Len(PatientNo) > 0 Then
                    strSQLQuery &= "AND billmast.pt_no like ? "
                    objDBCommand.Parameters.AddWithValue("pt_no", "%" & PatientNo.ToUpper & "%")
                End If
                If Len(ServiceNo) > 0 Then
                    strSQLQuery &= "AND (SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO =billmast.pt_no) like ? "
                    objDBCommand.Parameters.AddWithValue("PTC_SERVNO", "%" & ServiceNo.ToUpper & "%")
                End If
                If Len(PatientName) > 0 Then
                    strSQLQuery &= "AND billmast.ptc_name like ? "
                    objDBCommand.Parameters.AddWithValue("ptc_name", "%" & PatientName.ToUpper & "%")
                End If
                If Len(MainProcedure) > 0 Then
                    strSQLQuery &= "AND (SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = testresult.PG_CODE) like ? "
                    objDBCommand.Parameters.AddWithValue("PGC_DESC", "%" & MainProcedure.ToUpper & "%")
                End If
                If Len(SubProcedure) > 0 Then
                    strSQLQuery &= "AND prodescription.pdc_desc like ? "
                    objDBCommand.Parameters.AddWithValue("pdc_desc", "%" & SubProcedure.ToUpper & "%")
                End If
                If Len(SampleNo) > 0 Then
                    strSQLQuery &= "AND TESTRESULT.SMC_SLNO like ? "
                    objDBCommand.Parameters.AddWithValue("SMC_SLNO", "%" & SampleNo.ToUpper & "%")
                End If
                If Len(WorklistNo) > 0 Then
                    strSQLQuery &= "AND TESTRESULT.TSC_WORKLISTNO like ? "
                    objDBCommand.Parameters.AddWithValue("TSC_WORKLISTNO", "%" & WorklistNo.ToUpper & "%")
                End If
                If Len(sRhCode) > 0 Then
                    strSQLQuery &= "AND BILLMAST.RH_CODE=? "
                    objDBCommand.Parameters.AddWithValue("RH_CODE", sRhCode)
                End If
                If Len(FilterTxt) > 0 Then
                    Select Case FilterTxt.Trim()
                        Case "vip"
                            strSQLQuery &= "AND nvl(testresult.TTC_PTTYPE,'NO')='VI' "
                        Case "vvip"
                            strSQLQuery &= "AND nvl(testresult.TTC_PTTYPE,'NO')='VV' "
                        Case "ip"
                            strSQLQuery &= "AND nvl(BILLMAST.BMC_IPOP,'NO')='I' "
                        Case "op"
                            strSQLQuery &= "AND nvl(BILLMAST.BMC_IPOP,'NO')='O' "
                        Case "hp"
                            strSQLQuery &= "AND nvl(testresult.TSC_URGENT,'L')='H' "
                    End Select
                End If
                ' Same latest-delivery selection as in the grouped branch.
                strSQLQuery &= "             AND testresult.bmc_slno = testresultdelivery.bmc_slno"
                strSQLQuery &= "         AND testresult.bmc_cnt = testresultdelivery.bmc_cnt"
                strSQLQuery &= "         AND testresult.pd_code = testresultdelivery.pd_code"
                strSQLQuery &= "         AND testresult.tsc_pdcodesub = testresultdelivery.tsc_pdcodesuB"
                strSQLQuery &= "         AND testresultdelivery.TSD_DELIVERYTIME ="
                strSQLQuery &= "                (SELECT MAX (TSD_DELIVERYTIME)"
                strSQLQuery &= "                   FROM testresultdelivery trd"
                strSQLQuery &= "            WHERE testresult.bmc_slno = trd.bmc_slno "
                strSQLQuery &= "                        AND testresult.bmc_cnt = trd.bmc_cnt"
                strSQLQuery &= "                        AND testresult.pd_code = trd.pd_code"
                strSQLQuery &= "                        AND testresult.tsc_pdcodesub = trd.tsc_pdcodesub)"
                strSQLQuery &= "ORDER BY  "
                strSQLQuery &= "billmast.bmd_date DESC, "
                strSQLQuery &= "billmast.bm_no, "
                strSQLQuery &= "testresult.PD_CODE, "
                strSQLQuery &= "prodescription.pdc_desc "
            End If
            ' The command text is set only once the whole query is assembled; the parameters
            ' collection was filled along the way in placeholder order.
            objDBCommand.CommandText = strSQLQuery

            ' Using disposes the reader once Load has read every row; Load builds the table's
            ' columns from the reader's result columns.
            oReader = objDBCommand.ExecuteReader
            Using oReader
                objDataSet.Load(oReader)
            End Using
            ' Closing here releases the connection before the table is handed back; the Finally
            ' block still disposes both objects on every path.
            objDBConnection.Close()
            Return objDataSet
        Catch ex As Exception
            ' Logs the declaring type, method name, exception message and the raw URL of the
            ' current HTTP request through AppSettings, so this logging relies on running inside a
            ' web request.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any rows already loaded before the failure are discarded along with the table.
            Return Nothing
        Finally
            ' Runs after the Return in Try and the Return in Catch alike, releasing the command
            ' and connection even when Open or ExecuteReader failed.
            objDBCommand.Dispose()
            objDBConnection.Dispose()
        End Try
    End Function

#End Region

End Class
