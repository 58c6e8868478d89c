' Reads bill, test-result and sample-collection rows over OleDb using Oracle SQL syntax (NVL, (+)
' outer joins, ||) and returns them as DataTables. Each public method opens its own connection
' from AppSettings, builds its SQL by concatenation, binds values to positional '?' placeholders,
' loads the reader into a new DataTable and disposes the command and connection in Finally. OleDb
' binds parameters by position, not by name, so every AddWithValue call must come in the same
' order as its '?' appears in the finished SQL text. AddInListParameters keeps that order by
' adding its values at the moment its placeholders are spliced in. On any exception a method logs
' the method name, the message and the request URL, then returns Nothing rather than an empty
' table, so callers must test for Nothing.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Web

Partial Public Class SampleCollectionDAL
    ''' <summary>
    ''' Returns the tests on one or more visits whose results are not yet entered. With
    ''' IsgroupwiseView "N" it returns one row per sub-test; with any other value it returns
    ''' DISTINCT rows keyed on the main test. BillSlno, when given, selects the visits directly.
    ''' Otherwise BillNo and MhCode together resolve a single visit. PgCodes optionally limits the
    ''' rows to certain product groups. The column set depends on the branch and on whether BillSlno
    ''' was given, so callers must not assume every column exists.
    ''' </summary>
    Public Function GetBillDetailsByBillNos(ByVal BillNo As String, Optional ByVal BillSlno As String = "", Optional ByVal MhCode As String = "", Optional ByVal PgCodes As String = "", Optional ByVal IsgroupwiseView As String = "N") As DataTable
        Dim appSettings As New Sysatro.CAS.SqlDataLayer.AppSettings
        Dim connection As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Dim dtRows As New DataTable

        Try
            connection.ConnectionString = appSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            ' In this branch PRODESCRIPTION is joined on the sub-test code (TSC_PDCODESUB). Sub
            ' therefore holds each sub-test's description, Main and MainAlias come from the main
            ' PD_CODE through scalar subqueries, and Duration and Dur_Type come from the sub-test.
            If IsgroupwiseView = "N" Then
                sql = " SELECT TESTRESULT.BMC_SLNO, '' TSC_MAIN_PDCODESUB,'' SBGrptest, "
                sql = sql + " progroup.PGN_ORDER,"
                sql = sql + " progroup.PGC_DESC,"
                sql = sql + " prodescription.PDN_ORDER,"
                sql = sql + " testresult.TGN_NO,"
                sql = sql & "        	TESTRESULT.BMC_CNT, "
                sql = sql & "        	BILLMAST.BM_NO, "
                sql = sql & "        	'' bED, "
                sql = sql & "        	BILLMAST.PT_NO, "
                sql = sql & "        	BILLMAST.PTC_NAME, "
                sql = sql & "        	BILLMAST.BMD_DATE, "
                sql = sql & "      	nvl(BILLMAST.PTN_YEARAGE,0) PTN_YEARAGE, "
                sql = sql & "        	nvl(BILLMAST.PTN_MONTHAGE,0) PTN_MONTHAGE, "
                sql = sql & "       	nvl(BILLMAST.PTN_DAYAGE,0) PTN_DAYAGE, "
                sql = sql & "        	BILLMAST.PTC_SEX, "
                sql = sql & "        	PRODESCRIPTION.PDC_DESC Sub, "
                sql = sql & "        	(SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Main, "
                sql = sql & "        	(SELECT PRODESCRIPTION.PDC_ALIAS FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) MainAlias, "
                sql = sql & "        	(SELECT PRODESCRIPTION.PDN_DURATION FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_PDCODESUB) Duration, "
                sql = sql & "        	(SELECT PRODESCRIPTION.PDN_DURTYPE FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_PDCODESUB) Dur_Type, "
                sql = sql & "        	TESTRESULT.PD_CODE, "
                sql = sql & "        	TESTRESULT.TSC_PDCODESUB, "
                sql = sql & "        	TESTRESULT.LT_CODE, "
                sql = sql & "        	TESTRESULT.TSC_UNITS, "
                sql = sql & "        	TESTRESULT.TSC_RESULT, "
                sql = sql & "        	TESTRESULT.TSN_RESULT, "
                sql = sql & "        	TESTRESULT.TSC_NORMAL, "
                sql = sql & "        	TESTRESULT.TSN_FROM_NORM, "
                sql = sql & "        	TESTRESULT.TSN_TO_NORM, "
                sql = sql & "        	TESTRESULT.TSC_PREPUSCODE, "
                sql = sql & "        	TESTRESULT.TSC_CHEKUSCODE, "
                sql = sql & "        	TESTRESULT.TSC_ENTERED, "
                sql = sql & "        	TESTRESULT.TSC_CHECKED, "
                sql = sql & "        	TESTRESULT.TSC_PRINTED, "
                sql = sql & "        	TESTRESULT.TSD_ENTDATE, "
                sql = sql & "        	TESTRESULT.BG_CODE, "
                sql = sql & "        	TESTRESULT.BGC_RHTYPE, "
                sql = sql & "        	PRODESCRIPTION.PDC_REPTYPE, "
                sql = sql & "        	TESTRESULT.FF_CODE, "
                sql = sql & "        	BILLMAST.BMC_IPOPIND, "
                sql = sql & "        	NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP, "
                sql = sql & "        	TESTRESULT.IP_NO, "
                sql = sql & "        	'' eNTERED, "
                sql = sql & "        	'' pRINTED, "
                sql = sql & "        	BILLMAST.BMC_CACR, "
                sql = sql & "        	PRODESCRIPTION.SM_CODE, "
                sql = sql & "        	'' SAMPLENO, "
                sql = sql & "        	SAMPLETYPE.SMC_DESC Sample, "
                sql = sql & "        	PROGROUP.PG_CODE, "
                sql = sql & "        	TESTRESULT.SMC_SLNO, "
                sql = sql & "        	SA_CODE, "
                ' This '?' is the first placeholder in the statement, so MhCode is added right
                ' here, ahead of any IN-list or outlet values. A TSC_TESTOUTSIDE value on the
                ' result row takes precedence, then the hospital-specific flag from
                ' VW_PRODESCRIPTION, and 'N' applies when neither is set.
                sql = sql & "        	NVL (TSC_TESTOUTSIDE, NVL((Select NVL ( PDC_TESTOUTSIDE , 'N' ) FROM VW_PRODESCRIPTION WHERE PD_CODE =TESTRESULT.TSC_PDCODESUB AND MH_CODE =?),'N')) TSC_TESTOUTSIDE, "
                command.Parameters.AddWithValue("MhCode", If(MhCode, ""))
                sql = sql & "        	BILLMAST.BMC_NATIONALITY, "
                sql = sql & "        	(SELECT INC_DESC "
                sql = sql & "           	 FROM INSURANCEMASTER, PATINSURANCE "
                sql = sql & "          	WHERE PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
                sql = sql & "                	AND PATINSURANCE.INS_SLNO = BILLMAST.INS_SLNO) "
                sql = sql & "           	INSURANCE,TESTRESULT.LABOUTLET , (SELECT OUTLET.OUC_MHCODE||'-'|| OUC_DESC FROM OUTLET WHERE OU_CODE=TESTRESULT.LABOUTLET) LABOUTNAME, "
                ' The Prefix column is emitted only on the BillSlno path, so a caller that reaches
                ' this method by bill number gets no Prefix column at all.
                If Not BillSlno = "" Then
                    sql = sql & "        	(SELECT SALUTATION.SAC_ALIAS FROM SALUTATION,BILLMAST WHERE  BILLMAST.SA_CODE=SALUTATION.SA_CODE AND BMC_SLNO  = TESTRESULT.BMC_SLNO) Prefix, "
                End If
                ' PGC_ALIAS, PGN_DEFABARCODEQTY (defaulting to 1) and PDC_BARCODECHAR are always
                ' present in this branch, unlike the group-wise branch.
                sql = sql & "    NVL(PROGROUP.PGC_ALIAS,'') PGC_ALIAS,NVL(PROGROUP.PGN_DEFABARCODEQTY,1) PGN_DEFABARCODEQTY, NVL(PRODESCRIPTION.PDC_BARCODECHAR,'') PDC_BARCODECHAR,PICKUPCONTAINERS.PPC_CONTAINER,NVL(PRODESCRIPTION.PDC_POSTTEST,'N') PDC_POSTTEST,SAMPLECOLLECTION.SMC_DATE,NVL(PG_SAMPCH,'') PG_SAMPCH,NVL(SMC_SAMPLECHAR,'') SMC_SAMPLECHAR,NVL(TSC_TESTOUTSIDEREMARKS,'') TSC_TESTOUTSIDEREMARKS ,BILLDETL.BDC_REMARKS BillRemark   "
                sql = sql + "    FROM TESTRESULT, "
                sql = sql + "         BILLMAST, "
                sql = sql + "         PRODESCRIPTION, "
                sql = sql + "         SAMPLETYPE, "
                sql = sql + "         PROGROUP,PICKUPCONTAINERS,SAMPLECOLLECTION,BILLDETL "
                sql = sql + "   WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                sql = sql + "         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                sql = sql + "         AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
                sql = sql + "         AND (PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE) "
                sql = sql + "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                ' Cancelled bills (BMC_CANCEL not null) and tests whose TSC_ENTERED is 'Y' or any
                ' other value except null or 'N' are left out.
                sql = sql + "         AND BILLMAST.BMC_CANCEL IS NULL "
                sql = sql + "         AND PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_PDCODESUB "
                sql = sql + "         AND PRODESCRIPTION.PPC_CODE = PICKUPCONTAINERS.PPC_CODE(+) "
                sql = sql + "         AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'N' "
                ' A bill line is kept if its refund has not used up the net amount, or if it was
                ' free. For example, net 100 with refund 40 leaves 60 and is kept, net 100 with
                ' refund 100 leaves 0 and is dropped, and net 0 is always kept.
                sql = sql + "         AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR (NVL(BILLDETL.BMN_NETAMT,0)=0))  "
                If Not BillSlno = "" Then
                    sql = sql + "         AND TESTRESULT.BMC_SLNO IN (" + AddInListParameters(command, "BillSlno", BillSlno) + ") "
                Else
                    ' Without BillSlno only one visit comes back: the highest BMC_SLNO among the
                    ' given bill numbers whose ORIGINAL_OUCODE equals the lab outlet that
                    ' MULTIHOSPITAL stores for MhCode. For example, bill rows with slno 5 and 8 at
                    ' that outlet yield only 8. The BillNo placeholders are spliced in before the
                    ' outlet '?', and MhCodeOutlet is added after them to match.
                    sql = sql + "         AND TESTRESULT.BMC_SLNO = (SELECT MAX(BMC_SLNO) FROM BILLDETL WHERE BM_NO IN (" + AddInListParameters(command, "BillNo", BillNo) + ") AND ORIGINAL_OUCODE=(SELECT MULTIHOSPITAL.LABOUTLET FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=?)) "
                    command.Parameters.AddWithValue("MhCodeOutlet", If(MhCode, ""))
                End If
                ' These are outer joins, so tests with no collection row still appear, with a null
                ' SMC_DATE. This branch also matches the sub-test code, which ties each row to its
                ' own collection record.
                sql = sql + "         AND TESTRESULT.SMC_SLNO = SAMPLECOLLECTION.SMC_SLNO(+) "
                sql = sql + "         AND TESTRESULT.PD_CODE =  SAMPLECOLLECTION.PD_CODE(+) "
                sql = sql + "         AND TESTRESULT.TSC_PDCODESUB = SAMPLECOLLECTION.SMC_TSCPDCODE(+) "
                If PgCodes.Trim.Length > 0 Then
                    ' The group codes are written into the SQL as quoted literals rather than
                    ' bound as parameters. Quotes are stripped and trailing commas are trimmed
                    ' first, so "G1,G2," becomes 'G1','G2'. Spaces after commas are not removed.
                    PgCodes = "'" + PgCodes.Replace("'", "").TrimEnd(",").Replace(",", "','") + "'"
                    sql = sql + " AND PROGROUP.PG_CODE IN (" + PgCodes + ")"
                End If
                ' Rows are sorted by group order and group name, then by test order within the
                ' group, then by main test and TGN_NO, so the sub-tests of one main test stay
                ' together.
                sql = sql + "ORDER BY progroup.PGN_ORDER,"
                sql = sql + "progroup.PGC_DESC,"
                sql = sql + "prodescription.PDN_ORDER,"
                sql = sql + "TESTRESULT.PD_CODE,"
                sql = sql + "testresult.TGN_NO"
            Else
                ' Here PRODESCRIPTION is joined on the main PD_CODE. Main is taken from the
                ' sub-test code, Main2 from TSC_MAIN_PDCODESUB, MAINALIAS from the main test, and
                ' Sub is empty. DISTINCT removes rows that come out identical across every
                ' selected column.
                sql = " SELECT DISTINCT TESTRESULT.BMC_SLNO, TESTRESULT.TSC_MAIN_PDCODESUB,TESTRESULT.TSC_PDCODESUB,"
                sql = sql + " progroup.PGN_ORDER,"
                sql = sql + " progroup.PGC_DESC,"
                sql = sql + " prodescription.PDN_ORDER,"
                sql = sql + " testresult.TGN_NO,"
                sql = sql & "        	TESTRESULT.BMC_CNT, "
                sql = sql & "        	BILLMAST.BM_NO, "
                sql = sql & "        	'' bED, "
                sql = sql & "        	BILLMAST.PT_NO, "
                sql = sql & "        	BILLMAST.PTC_NAME, "
                sql = sql & "        	BILLMAST.BMD_DATE, "
                sql = sql & "      	nvl(BILLMAST.PTN_YEARAGE,0) PTN_YEARAGE, "
                sql = sql & "        	nvl(BILLMAST.PTN_MONTHAGE,0) PTN_MONTHAGE, "
                sql = sql & "       	nvl(BILLMAST.PTN_DAYAGE,0) PTN_DAYAGE, "
                sql = sql & "        	BILLMAST.PTC_SEX, "
                sql = sql & "        	(SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.tsc_pdcodesub) Main, "
                sql = sql & "  (SELECT PRODESCRIPTION.PDC_DESC "
                sql = sql & "   FROM PRODESCRIPTION "
                sql = sql & "   WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_MAIN_PDCODESUB "
                sql = sql & "   ) Main2,"
                sql = sql & "       PRODESCRIPTION.PDC_ALIAS MAINALIAS,'' sub, "
                ' Duration and Dur_Type are read from the main test here, whereas the per-sub-test
                ' branch reads them from the sub-test.
                sql = sql & "        	(SELECT PRODESCRIPTION.PDN_DURATION FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Duration, "
                sql = sql & "        	(SELECT PRODESCRIPTION.PDN_DURTYPE FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Dur_Type, "
                sql = sql & "        	TESTRESULT.PD_CODE, "
                sql = sql & "        	TESTRESULT.LT_CODE, "
                sql = sql & "        	TESTRESULT.BG_CODE, "
                sql = sql & "        	TESTRESULT.BGC_RHTYPE, "
                sql = sql & "        	PRODESCRIPTION.PDC_REPTYPE, "
                sql = sql & "        	TESTRESULT.FF_CODE, "
                sql = sql & "        	BILLMAST.BMC_IPOPIND, "
                sql = sql & "        	NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP, "
                sql = sql & "        	TESTRESULT.IP_NO, "
                sql = sql & "        	'' eNTERED, "
                sql = sql & "        	'' pRINTED, "
                sql = sql & "        	BILLMAST.BMC_CACR, "
                sql = sql & "        	PRODESCRIPTION.SM_CODE, "
                sql = sql & "        	'' SAMPLENO, "
                sql = sql & "        	SAMPLETYPE.SMC_DESC Sample, "
                sql = sql & "        	PROGROUP.PG_CODE, "
                sql = sql & "        	TESTRESULT.SMC_SLNO, "
                sql = sql & "        	SA_CODE, "
                sql = sql & "        	NVL (TSC_TESTOUTSIDE, NVL((Select NVL ( PDC_TESTOUTSIDE , 'N' ) FROM VW_PRODESCRIPTION WHERE PD_CODE =TESTRESULT.TSC_PDCODESUB AND MH_CODE =?),'N')) TSC_TESTOUTSIDE, "
                ' As in the other branch, this parameter must be added before any IN-list or
                ' outlet values because its '?' comes first in the statement.
                command.Parameters.AddWithValue("MhCode", If(MhCode, ""))
                sql = sql & "        	BILLMAST.BMC_NATIONALITY, "
                sql = sql & "        	(SELECT INC_DESC "
                sql = sql & "           	 FROM INSURANCEMASTER, PATINSURANCE "
                sql = sql & "          	WHERE PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
                sql = sql & "                	AND PATINSURANCE.INS_SLNO = BILLMAST.INS_SLNO) "
                sql = sql & "           	INSURANCE,TESTRESULT.LABOUTLET , (SELECT OUTLET.OUC_MHCODE||'-'|| OUC_DESC FROM OUTLET WHERE OU_CODE=TESTRESULT.LABOUTLET) LABOUTNAME, "
                If Not BillSlno = "" Then
                    ' In this branch PGC_ALIAS and PGN_DEFABARCODEQTY appear only when BillSlno is
                    ' given. PDC_BARCODECHAR is returned without an NVL default.
                    sql = sql & "        	(SELECT SALUTATION.SAC_ALIAS FROM SALUTATION,BILLMAST WHERE  BILLMAST.SA_CODE=SALUTATION.SA_CODE AND BMC_SLNO =TESTRESULT.BMC_SLNO) Prefix,NVL(PROGROUP.PGC_ALIAS,'') PGC_ALIAS,NVL(PROGROUP.PGN_DEFABARCODEQTY,1) PGN_DEFABARCODEQTY,"
                End If
                sql = sql & "         PRODESCRIPTION.PDC_BARCODECHAR,PICKUPCONTAINERS.PPC_CONTAINER,NVL(PRODESCRIPTION.PDC_POSTTEST,'N') PDC_POSTTEST,SAMPLECOLLECTION.SMC_DATE,NVL(PG_SAMPCH,'') PG_SAMPCH,NVL(SMC_SAMPLECHAR,'') SMC_SAMPLECHAR,NVL(TSC_TESTOUTSIDEREMARKS,'') TSC_TESTOUTSIDEREMARKS ,BILLDETL.BDC_REMARKS BillRemark   "
                sql = sql + "    FROM TESTRESULT, "
                sql = sql + "         BILLMAST,BILLDETL, "
                sql = sql + "         PRODESCRIPTION, "
                sql = sql + "         SAMPLETYPE, "
                sql = sql + "         PROGROUP,PICKUPCONTAINERS,SAMPLECOLLECTION "
                sql = sql + "   WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                sql = sql + "         AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
                sql = sql + "         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                sql = sql + "         AND (PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE) "
                sql = sql + "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                sql = sql + "         AND BILLMAST.BMC_CANCEL IS NULL "
                sql = sql + "         AND PRODESCRIPTION.PD_CODE = TESTRESULT.PD_CODE "
                sql = sql + "         AND PRODESCRIPTION.PPC_CODE = PICKUPCONTAINERS.PPC_CODE(+) "
                sql = sql + "         AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'N' "
                sql = sql + "         AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR NVL(BILLDETL.BMN_NETAMT,0)=0)  "
                If Not BillSlno = "" Then
                    sql = sql + "         AND TESTRESULT.BMC_SLNO IN (" + AddInListParameters(command, "BillSlno", BillSlno) + ") "
                Else
                    sql = sql + "         AND TESTRESULT.BMC_SLNO = (SELECT MAX(BMC_SLNO) FROM BILLDETL WHERE BM_NO IN (" + AddInListParameters(command, "BillNo", BillNo) + ") AND ORIGINAL_OUCODE=(SELECT MULTIHOSPITAL.LABOUTLET FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=?)) "
                    command.Parameters.AddWithValue("MhCodeOutlet", If(MhCode, ""))
                End If
                ' This join does not match the sub-test code, so a test with several collection
                ' rows can produce several rows, which differ only if SMC_DATE differs.
                sql = sql + "         AND TESTRESULT.SMC_SLNO = SAMPLECOLLECTION.SMC_SLNO(+) "
                sql = sql + "         AND TESTRESULT.PD_CODE =  SAMPLECOLLECTION.PD_CODE(+) "
                If PgCodes.Trim.Length > 0 Then
                    PgCodes = "'" + PgCodes.Replace("'", "").TrimEnd(",").Replace(",", "','") + "'"
                    sql = sql + " AND PROGROUP.PG_CODE IN (" + PgCodes + ")"
                End If
                sql = sql + "ORDER BY progroup.PGN_ORDER,"
                sql = sql + "progroup.PGC_DESC,"
                sql = sql + "prodescription.PDN_ORDER,"
                sql = sql + "TESTRESULT.PD_CODE,"
                sql = sql + "testresult.TGN_NO"
            End If
            ' CommandText is set only after every parameter has been added, so the placeholder
            ' count and order are already final.
            command.CommandText = sql
            Using reader As OleDbDataReader = command.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            ' The log line reads the current request's raw URL, so this method expects to run
            ' inside a web request.
            appSettings.SaveTextToFile("Method : " & _
                                    MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                    HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing tells the caller that the query failed. An empty DataTable means
            ' the query succeeded but no rows matched.
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the sample-collection rows for the given comma-separated visit numbers, restricted to
    ''' test results at the lab outlet held in the session. Each row carries the sub-test
    ''' description, the sample type, and the marked, accepted and entered flags, with null flags
    ''' defaulted to 'N'.
    ''' </summary>
    Public Function GetMutliSampleCollectionData(ByVal BmcSlno As String) As DataTable
        'Purpose	: Gets the tests, sample details for a visit in table SAMPLECOLLECTION
        Dim appSettings As New AppSettings
        Dim connection As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Dim dtRows As New DataTable

        Try
            connection.ConnectionString = appSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sql = " SELECT SAMPLECOLLECTION.SMC_SLNO, "
            sql = sql & "       SAMPLECOLLECTION.SMC_DATE, "
            sql = sql & "       SAMPLECOLLECTION.SMC_TSCPDCODE, "
            sql = sql & "       NVL(SAMPLECOLLECTION.SMC_MARKED,'N') SMC_MARKED, "
            sql = sql & "       SAMPLECOLLECTION.BMC_SLNO, "
            sql = sql & "       SAMPLECOLLECTION.US_CODE, "
            sql = sql & "       SAMPLECOLLECTION.PD_CODE, "
            sql = sql & "       BILLDETL.BMC_CNT, "
            sql = sql & "       PRODESCRIPTION.PDC_DESC SUB,'' REASON,NVL(SMC_ACCEPTED,'N') SMC_ACCEPTED,NVL(TSC_ENTERED,'N') TSC_ENTERED, SAMPLETYPE.SMC_DESC Sample  "
            sql = sql & " FROM SAMPLECOLLECTION, "
            sql = sql & "       BILLDETL, "
            sql = sql & "       PRODESCRIPTION, "
            sql = sql & "       TESTRESULT,SAMPLETYPE "
            sql = sql & " WHERE     SAMPLECOLLECTION.BMC_SLNO = BILLDETL.BMC_SLNO "
            ' Collection rows are matched to bill lines on visit, main test and BMC_CNT, and then
            ' to test results on the same keys plus the sub-test code. Each returned row therefore
            ' corresponds to exactly one test-result line.
            sql = sql & "       AND SAMPLECOLLECTION.PD_CODE = BILLDETL.PD_CODE AND SAMPLECOLLECTION.BMC_CNT = BILLDETL.BMC_CNT "
            sql = sql & "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = PRODESCRIPTION.PD_CODE "
            sql = sql & "       AND TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
            ' This is an outer join, so a sub-test with no sample type is still returned, with a
            ' null Sample.
            sql = sql & "       AND PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE(+) "
            sql = sql & "       AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
            sql = sql & "       AND SAMPLECOLLECTION.PD_CODE = TESTRESULT.PD_CODE "
            sql = sql & "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB "
            sql = sql & "       AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            ' This is the first placeholder in the statement, so the session LbCode is added
            ' before the visit list. Convert.ToString turns a missing session value into an empty
            ' string.
            sql = sql & "       AND TESTRESULT.LABOUTLET = ? "
            command.Parameters.AddWithValue("LbCode", Convert.ToString(HttpContext.Current.Session("LbCode")))
            ' BmcSlno is trimmed and then split into one bound parameter per visit. Values may be
            ' quoted or unquoted, as in "'101','102'" or "101,102".
            sql = sql & "       AND SAMPLECOLLECTION.BMC_SLNO IN (" & AddInListParameters(command, "BmcSlno", BmcSlno.Trim) & ") "
            ' Only collection rows that have not been cancelled (SMC_CANCEL null) are returned.
            sql = sql & "       AND SMC_CANCEL IS NULL "
            command.CommandText = sql
            Using reader As OleDbDataReader = command.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & _
                                    MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                    HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the collection rows for the given visits that are still awaiting acceptance and
    ''' belong to test results at OutletCode. Each row also carries the worklist and acceptance
    ''' columns from TESTRESULT, plus the sub-test description. OutletCode is passed as an Object
    ''' and converted to a string when it is bound.
    ''' </summary>
    Public Function GetMultiSampleCollectionDataForAcceptance(ByVal bmcslno As String, ByVal OutletCode As Object, Optional ByVal MhCode As String = "") As DataTable
        Dim appsettings As New Sysatro.CAS.SqlDataLayer.AppSettings
        Dim connection As New OledbConnection
        Dim command As New OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Dim dtRows As New DataTable


        Try
            connection.ConnectionString = appsettings.GetConnectionString
            connection.Open()
            command.Connection = connection

            sql = " SELECT SAMPLECOLLECTION.BMC_SLNO, "
            sql = sql & "       SAMPLECOLLECTION.SMC_SLNO, "
            sql = sql & "       SAMPLECOLLECTION.SMC_TSCPDCODE, "
            sql = sql & "       TESTRESULT.BMC_SLNO, "
            sql = sql & "       TESTRESULT.BMC_CNT, "
            sql = sql & "       TESTRESULT.PD_CODE, "
            sql = sql & "       TESTRESULT.TSC_PDCODESUB, "
            sql = sql & "       NVL (SMC_ACCEPTED, 'N') SMC_ACCEPTED, "
            sql = sql & "       SMD_ACCEPTEDDT, "
            sql = sql & "       SMC_ACCEPTEDUSCODE, "
            sql = sql & "       TSC_WORKLISTNO, "
            sql = sql & "       WG_CODE, "
            sql = sql & "       TSC_SMPACCEPTED, "
            sql = sql & "       TSD_SMPACCEPTEDDT, "
            ' WGC_DESC comes back as an empty column.
            sql = sql & "       '' WGC_DESC, "
            sql = sql & "       TESTREMARKS, "
            sql = sql & "       TSC_WLCSLNO,(SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE = SAMPLECOLLECTION.SMC_TSCPDCODE) SUB "
            sql = sql & "  FROM SAMPLECOLLECTION, TESTRESULT "
            ' A null SMC_ACCEPTED counts as not accepted. A null SMC_CANCEL is treated as 'N' and
            ' kept, so only rows marked 'C' are excluded as cancelled.
            sql = sql & " WHERE     NVL (SMC_ACCEPTED, 'N') = 'N' "
            sql = sql & "       AND NVL (SMC_CANCEL, 'N') <> 'C' "
            ' The visit placeholders appear before the outlet '?' in the text, and
            ' AddInListParameters is called here, before OutletCode is added, so the bound order
            ' matches.
            sql = sql & "       AND SAMPLECOLLECTION.BMC_SLNO IN (" + AddInListParameters(command, "bmcslno", bmcslno) + ") "
            sql = sql & "       AND SAMPLECOLLECTION.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sql = sql & "       AND SAMPLECOLLECTION.BMC_CNT = TESTRESULT.BMC_CNT "
            sql = sql & "       AND SAMPLECOLLECTION.PD_CODE = TESTRESULT.PD_CODE "
            ' The join uses all four keys (visit, count, main test, sub-test), giving one
            ' test-result row per collection row.
            sql = sql & "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB "
            sql = sql & "       AND TESTRESULT.LABOUTLET = ? "
            command.Parameters.AddWithValue("OutletCode", Convert.ToString(OutletCode))
            command.CommandText = sql

            Using reader As OleDbDataReader = command.ExecuteReader
                dt.Load(reader)
            End Using

            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & _
                       MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated value list into a run of '?' placeholders for an IN clause and adds
    ''' one bound parameter per value to the command, in list order. The name is suffixed with the
    ''' running index, giving BillSlno0, BillSlno1 and so on, which keeps the names distinct; OleDb
    ''' still binds by position. For example, "'101', 102,," adds 101 and 102 and returns "?,?". A
    ''' null or blank list adds nothing and returns an empty string.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal command As OleDbCommand, ByVal name As String, ByVal values As String) As String
        Dim placeholders As New List(Of String)
        For Each item As String In If(values, "").Split(","c)
            Dim value As String = item.Trim()
            ' One pair of surrounding single quotes is removed, so pre-quoted lists and plain
            ' lists bind the same values.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2)
            End If
            ' Empty entries, such as those from trailing or doubled commas, are skipped, so they
            ' produce neither a parameter nor a placeholder.
            If value.Length = 0 Then Continue For
            command.Parameters.AddWithValue(name & placeholders.Count.ToString(), value)
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

End Class
