' Loads the bill's test-result lines whose results are not yet entered into a DataTable, together
' with patient, product, sample-collection and container details. It does this by building an
' Oracle-style SQL statement (NVL, (+) outer joins, || concatenation) and running it through
' OleDb. One function picks one of three query shapes from IsgroupwiseView. It narrows the rows
' either to a given bill serial or to the newest serial for a bill number at the lab outlet of
' MhCode, and can limit them to a list of product groups. Values are bound through positional ?
' markers, so every AddWithValue call must come in the same order as its marker in the text.
Imports Cylaza.Sysatro.CAS.CoreLibrary
Imports System.Data
Imports System.Data.OleDb

Partial Public Class SampleCollectionDAL

    ''' <summary>
    ''' BillNo is read only when BillSlno is empty. MhCode feeds both the outside-test lookup and
    ''' the outlet lookup. PgCodes is a comma-separated list of group codes, and IsgroupwiseView
    ''' chooses the query shape. On success the caller gets a filled, disconnected table; when an
    ''' exception is caught, it gets Nothing.
    ''' </summary>
    Public Function GetBillDetailsByBillNo(ByVal BillNo As String, Optional ByVal BillSlno As String = "", Optional ByVal MhCode As String = "", Optional ByVal PgCodes As String = "", Optional ByVal IsgroupwiseView As String = "N") As Data.DataTable
        ' CAS supplies the connection string here and the logging routine used in the Catch block.
        Dim CAS As New AppSettings
        Dim cmdGetTRes2 As New OleDbCommand
        Dim SelectCom4 As String = ""
        ' The table is filled completely before the connection is disposed, so the caller can read
        ' it after this method returns.
        Dim dstTRes2 As New DataTable
        Dim dstTResTemp2 As New DataTable
        ' The command and connection are created before Try so that Finally can dispose them even
        ' when Open throws.
        Dim cn As New OleDbConnection
        Try
            cn.ConnectionString = CAS.GetConnectionString
            ' If the connection string is bad or Open fails, control goes straight to the Catch
            ' block, which logs and returns Nothing.
            cn.Open()
            cmdGetTRes2.Connection = cn
            ' Only the exact values "N" and "G" pick the first two shapes; every other value,
            ' including an empty string, falls to the last branch.
            If IsgroupwiseView = "N" Then
                ' This shape yields one row per sub-test result. TSC_MAIN_PDCODESUB and SBGrptest
                ' are blank literals, so those column names still exist in the result when this
                ' shape has no value for them.
                SelectCom4 = " SELECT TESTRESULT.BMC_SLNO,'' TSC_MAIN_PDCODESUB,'' SBGrptest, "
                SelectCom4 += " progroup.PGN_ORDER,"
                SelectCom4 += " progroup.PGC_DESC,"
                SelectCom4 += " prodescription.PDN_ORDER,"
                SelectCom4 += " testresult.TGN_NO,"
                SelectCom4 += "         TESTRESULT.BMC_CNT, "
                SelectCom4 += "         BILLMAST.BM_NO, "
                SelectCom4 += "         '' bED, "
                SelectCom4 += "         BILLMAST.PT_NO, "
                SelectCom4 += "         BILLMAST.PTC_NAME, "
                SelectCom4 += "         BILLMAST.BMD_DATE, "
                ' NVL turns a missing age part into 0, so a patient with only a year age gets
                ' month and day values of 0 rather than null.
                SelectCom4 += "       nvl(BILLMAST.PTN_YEARAGE,0) PTN_YEARAGE, "
                SelectCom4 += "         nvl(BILLMAST.PTN_MONTHAGE,0) PTN_MONTHAGE, "
                SelectCom4 += "        nvl(BILLMAST.PTN_DAYAGE,0) PTN_DAYAGE, "
                SelectCom4 += "         BILLMAST.PTC_SEX, "
                ' PRODESCRIPTION is joined on the sub-test code further down, so Sub is the
                ' sub-test's description. Main is fetched separately from the main PD_CODE.
                SelectCom4 += "         PRODESCRIPTION.PDC_DESC Sub, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Main, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDC_ALIAS FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) MainAlias, "
                ' In this shape Duration and Dur_Type come from the sub-test code; the other two
                ' shapes read them from PD_CODE.
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDN_DURATION FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_PDCODESUB) Duration, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDN_DURTYPE FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_PDCODESUB) Dur_Type, "
                SelectCom4 += "         TESTRESULT.PD_CODE, "
                SelectCom4 += "         TESTRESULT.TSC_PDCODESUB, "
                SelectCom4 += "         TESTRESULT.LT_CODE, "
                SelectCom4 += "         TESTRESULT.TSC_UNITS, "
                SelectCom4 += "         TESTRESULT.TSC_RESULT, "
                SelectCom4 += "         TESTRESULT.TSN_RESULT, "
                SelectCom4 += "         TESTRESULT.TSC_NORMAL, "
                SelectCom4 += "         TESTRESULT.TSN_FROM_NORM, "
                SelectCom4 += "         TESTRESULT.TSN_TO_NORM, "
                SelectCom4 += "         TESTRESULT.TSC_PREPUSCODE, "
                SelectCom4 += "         TESTRESULT.TSC_CHEKUSCODE, "
                SelectCom4 += "         TESTRESULT.TSC_ENTERED, "
                SelectCom4 += "         TESTRESULT.TSC_CHECKED, "
                SelectCom4 += "         TESTRESULT.TSC_PRINTED, "
                SelectCom4 += "         TESTRESULT.TSD_ENTDATE, "
                SelectCom4 += "         TESTRESULT.BG_CODE, "
                SelectCom4 += "         TESTRESULT.BGC_RHTYPE, "
                SelectCom4 += "         PRODESCRIPTION.PDC_REPTYPE, "
                SelectCom4 += "         TESTRESULT.FF_CODE, "
                SelectCom4 += "         BILLMAST.BMC_IPOPIND, "
                ' A bill with no IP/OP value is reported as 'O'.
                SelectCom4 += "         NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP, "
                SelectCom4 += "         TESTRESULT.IP_NO, "
                SelectCom4 += "         '' eNTERED, "
                SelectCom4 += "         '' pRINTED, "
                SelectCom4 += "         BILLMAST.BMC_CACR, "
                SelectCom4 += "         PRODESCRIPTION.SM_CODE, "
                SelectCom4 += "         '' SAMPLENO, "
                SelectCom4 += "         SAMPLETYPE.SMC_DESC Sample, "
                SelectCom4 += "         PROGROUP.PG_CODE, "
                SelectCom4 += "         TESTRESULT.SMC_SLNO, "
                SelectCom4 += "         SA_CODE, "
                ' The result's own outside-test flag wins. Failing that, the product's flag for
                ' this MH_CODE is used, and failing that, 'N'. For example, a null result flag
                ' with a view flag of 'Y' gives 'Y', and no matching view row gives 'N'.
                SelectCom4 += "         NVL (TSC_TESTOUTSIDE, NVL((Select NVL ( PDC_TESTOUTSIDE , 'N' ) FROM VW_PRODESCRIPTION WHERE PD_CODE =TESTRESULT.TSC_PDCODESUB AND MH_CODE =?),'N')) TSC_TESTOUTSIDE, "
                ' This is the first ? in the statement text, so MhCode must be the first parameter
                ' added. OleDb binds by position and ignores the name.
                cmdGetTRes2.Parameters.AddWithValue("MhCode", MhCode)
                SelectCom4 += "         BILLMAST.BMC_NATIONALITY, "
                ' Insurance description is found through the bill's patient-insurance serial; it
                ' is null when the bill has no matching insurance row.
                SelectCom4 += "         (SELECT INC_DESC "
                SelectCom4 += "            FROM INSURANCEMASTER, PATINSURANCE "
                SelectCom4 += "           WHERE PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
                SelectCom4 += "                 AND PATINSURANCE.INS_SLNO = BILLMAST.INS_SLNO) "
                ' LABOUTNAME joins the outlet's MH code and description with a dash, so codes 'A'
                ' and 'Lab' give 'A-Lab'.
                SelectCom4 += "            INSURANCE,TESTRESULT.LABOUTLET , (SELECT OUTLET.OUC_MHCODE||'-'|| OUC_DESC FROM OUTLET WHERE OU_CODE=TESTRESULT.LABOUTLET) LABOUTNAME, "
                ' The Prefix column exists only when a bill serial is passed, so code reading
                ' Prefix from the result must allow for it to be absent.
                If BillSlno <> "" Then
                    SelectCom4 += "         (SELECT SALUTATION.SAC_ALIAS FROM SALUTATION,BILLMAST WHERE  BILLMAST.SA_CODE=SALUTATION.SA_CODE AND BMC_SLNO=?) Prefix, "
                    ' When present, this marker comes second, after MhCode, so the parameter is
                    ' added here rather than with the WHERE clause.
                    cmdGetTRes2.Parameters.AddWithValue("BillSlno", BillSlno)
                End If
                ' A missing default barcode quantity is reported as 1.
                SelectCom4 += "    NVL(PROGROUP.PGC_ALIAS,'') PGC_ALIAS,NVL(PROGROUP.PGN_DEFABARCODEQTY,1) PGN_DEFABARCODEQTY, NVL(PRODESCRIPTION.PDC_BARCODECHAR,'') PDC_BARCODECHAR,"
                SelectCom4 += " PICKUPCONTAINERS.PPC_CONTAINER,NVL(PRODESCRIPTION.PDC_POSTTEST,'N') PDC_POSTTEST,SAMPLECOLLECTION.SMC_DATE,NVL(PG_SAMPCH,'') PG_SAMPCH,"
                SelectCom4 += " NVL(SMC_SAMPLECHAR,'') SMC_SAMPLECHAR,NVL(TSC_TESTOUTSIDEREMARKS,'') TSC_TESTOUTSIDEREMARKS,NVL(TSN_SAMPLEORDER,0) TSN_SAMPLEORDER ,BILLDETL.BDC_REMARKS BillRemark,  "
                SelectCom4 += " PICKUPCONTAINERS.PPC_COLOR "
                ' Comma joins are used; in the conditions below, (+) marks the side that may have
                ' no matching row.
                SelectCom4 += "    FROM TESTRESULT, "
                SelectCom4 += "         BILLMAST, "
                SelectCom4 += "         PRODESCRIPTION, "
                SelectCom4 += "         SAMPLETYPE, "
                SelectCom4 += "         PROGROUP,PICKUPCONTAINERS,SAMPLECOLLECTION,BILLDETL "
                ' BILLDETL is matched on serial, PD_CODE and BMC_CNT together, so each result
                ' pairs with its own bill line even when a test is billed more than once.
                SelectCom4 += "   WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                SelectCom4 += "         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                SelectCom4 += "         AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
                SelectCom4 += "         AND BILLDETL.BMC_CNT = TESTRESULT.BMC_CNT "
                SelectCom4 += "         AND (PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE) "
                SelectCom4 += "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                ' Cancelled bills are skipped.
                SelectCom4 += "         AND BILLMAST.BMC_CANCEL IS NULL "
                ' Joining the product table on the sub-test code is what makes this shape one row
                ' per sub-test.
                SelectCom4 += "         AND PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_PDCODESUB "
                ' Bill lines with no pickup container are still returned, with null container
                ' columns.
                SelectCom4 += "         AND BILLDETL.PP_CODE = PICKUPCONTAINERS.PPC_CODE(+) "
                ' Only results not yet entered are returned; a null flag counts as 'N'.
                SelectCom4 += "         AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'N' "
                ' A line stays if its net minus refund is above zero, or if it was free. For
                ' example, net 500 with refund 500 gives 0 and is dropped, while net 0 is kept
                ' whatever the refund.
                SelectCom4 += "         AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR (NVL(BILLDETL.BMN_NETAMT,0)=0))  "
                ' The same serial is bound again here, because this marker is separate from the
                ' Prefix one.
                If BillSlno <> "" Then
                    SelectCom4 += "         AND TESTRESULT.BMC_SLNO = ? "
                    cmdGetTRes2.Parameters.AddWithValue("BillSlno", BillSlno)
                Else
                    ' Without a serial, the highest BMC_SLNO for the bill number at MhCode's lab
                    ' outlet is used. If serials 10 and 12 both match, 12 is used. If none match,
                    ' the subquery is null and the table comes back empty.
                    SelectCom4 += "         AND TESTRESULT.BMC_SLNO = (SELECT MAX(BMC_SLNO) FROM BILLDETL WHERE BM_NO=? AND ORIGINAL_OUCODE=(SELECT MULTIHOSPITAL.LABOUTLET FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=?)) "
                    ' BillNo then MhCode matches the order of the two markers just added.
                    cmdGetTRes2.Parameters.AddWithValue("BillNo", BillNo)
                    cmdGetTRes2.Parameters.AddWithValue("MhCode", MhCode)
                End If

                ' Sample-collection rows are optional. In this shape they are also matched on the
                ' sub-test code, so each sub-test finds its own sample row.
                SelectCom4 += "         AND TESTRESULT.SMC_SLNO = SAMPLECOLLECTION.SMC_SLNO(+) "
                SelectCom4 += "         AND TESTRESULT.PD_CODE =  SAMPLECOLLECTION.PD_CODE(+) "
                SelectCom4 += "         AND TESTRESULT.TSC_PDCODESUB = SAMPLECOLLECTION.SMC_TSCPDCODE(+) "
                ' A blank or whitespace-only PgCodes adds no group filter.
                If PgCodes.Trim.Length > 0 Then
                    Dim pgMarks As New List(Of String)
                    ' Quotes are stripped and trailing commas dropped before splitting, so
                    ' "'P1','P2'," becomes the two values P1 and P2. Spaces around codes are kept
                    ' as part of each value.
                    For Each pgCode As String In PgCodes.Replace("'", "").TrimEnd(","c).Split(","c)
                        pgMarks.Add("?")
                        ' Every code gets its own marker and its own parameter, so the list length
                        ' is unlimited and the values are never placed in the SQL text.
                        cmdGetTRes2.Parameters.AddWithValue("PgCode", pgCode)
                    Next
                    ' For two codes this appends IN (?,?), and the markers stay in the same order
                    ' as the parameters just added.
                    SelectCom4 += " AND PROGROUP.PG_CODE IN (" & String.Join(",", pgMarks) & ")"
                End If
                ' Rows come out by group order and name, then product order, main code, TGN_NO and
                ' bill count.
                SelectCom4 += "ORDER BY progroup.PGN_ORDER,"
                SelectCom4 += "progroup.PGC_DESC,"
                SelectCom4 += "prodescription.PDN_ORDER,"
                SelectCom4 += "TESTRESULT.PD_CODE,"
                SelectCom4 += "testresult.TGN_NO,testresult.bmc_cnt"
            ElseIf IsgroupwiseView = "G" Then
                ' DISTINCT collapses repeated rows. Main here is the description of TSC_PDCODESUB
                ' and Main2 is the description of TSC_MAIN_PDCODESUB.
                SelectCom4 = " SELECT DISTINCT TESTRESULT.BMC_SLNO,TESTRESULT.TSC_MAIN_PDCODESUB,TESTRESULT.TSC_PDCODESUB, "
                SelectCom4 += " progroup.PGN_ORDER,"
                SelectCom4 += " progroup.PGC_DESC,"
                SelectCom4 += " prodescription.PDN_ORDER,"
                SelectCom4 += " testresult.TGN_NO,"
                SelectCom4 += "         TESTRESULT.BMC_CNT, "
                SelectCom4 += "         BILLMAST.BM_NO, "
                SelectCom4 += "         '' bED, "
                SelectCom4 += "         BILLMAST.PT_NO, "
                SelectCom4 += "         BILLMAST.PTC_NAME, "
                SelectCom4 += "         BILLMAST.BMD_DATE, "
                SelectCom4 += "       nvl(BILLMAST.PTN_YEARAGE,0) PTN_YEARAGE, "
                SelectCom4 += "         nvl(BILLMAST.PTN_MONTHAGE,0) PTN_MONTHAGE, "
                SelectCom4 += "        nvl(BILLMAST.PTN_DAYAGE,0) PTN_DAYAGE, "
                SelectCom4 += "         BILLMAST.PTC_SEX, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.tsc_pdcodesub) Main, "
                SelectCom4 += "  (SELECT PRODESCRIPTION.PDC_DESC "
                SelectCom4 += "   FROM PRODESCRIPTION "
                SelectCom4 += "   WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_MAIN_PDCODESUB "
                SelectCom4 += "   ) Main2,"
                ' The product table is joined on the main PD_CODE in this shape, so MAINALIAS is
                ' the main test's alias and sub is left blank.
                SelectCom4 += "         PRODESCRIPTION.PDC_ALIAS MAINALIAS,'' sub, "
                ' Duration and Dur_Type follow the main PD_CODE in this shape.
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDN_DURATION FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Duration, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDN_DURTYPE FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Dur_Type, "
                SelectCom4 += "         TESTRESULT.PD_CODE, "
                SelectCom4 += "         TESTRESULT.LT_CODE, "
                SelectCom4 += "         TESTRESULT.BG_CODE, "
                SelectCom4 += "         TESTRESULT.BGC_RHTYPE, "
                SelectCom4 += "         PRODESCRIPTION.PDC_REPTYPE, "
                SelectCom4 += "         TESTRESULT.FF_CODE, "
                SelectCom4 += "         BILLMAST.BMC_IPOPIND, "
                SelectCom4 += "         NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP, "
                SelectCom4 += "         TESTRESULT.IP_NO, "
                SelectCom4 += "         '' eNTERED, "
                SelectCom4 += "         '' pRINTED, "
                SelectCom4 += "         BILLMAST.BMC_CACR, "
                SelectCom4 += "         PRODESCRIPTION.SM_CODE, "
                SelectCom4 += "         '' SAMPLENO, "
                SelectCom4 += "         SAMPLETYPE.SMC_DESC Sample, "
                SelectCom4 += "         PROGROUP.PG_CODE, "
                SelectCom4 += "         TESTRESULT.SMC_SLNO, "
                SelectCom4 += "         SA_CODE, "
                SelectCom4 += "         NVL (TSC_TESTOUTSIDE, NVL((Select NVL ( PDC_TESTOUTSIDE , 'N' ) FROM VW_PRODESCRIPTION WHERE PD_CODE =TESTRESULT.TSC_PDCODESUB AND MH_CODE =?),'N')) TSC_TESTOUTSIDE, "
                ' As in the first shape, MhCode is the first positional value and must be added
                ' before any other parameter.
                cmdGetTRes2.Parameters.AddWithValue("MhCode", MhCode)
                SelectCom4 += "         BILLMAST.BMC_NATIONALITY, "
                SelectCom4 += "         (SELECT INC_DESC "
                SelectCom4 += "            FROM INSURANCEMASTER, PATINSURANCE "
                SelectCom4 += "           WHERE PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
                SelectCom4 += "                 AND PATINSURANCE.INS_SLNO = BILLMAST.INS_SLNO) "
                SelectCom4 += "            INSURANCE,TESTRESULT.LABOUTLET , (SELECT OUTLET.OUC_MHCODE||'-'|| OUC_DESC FROM OUTLET WHERE OU_CODE=TESTRESULT.LABOUTLET) LABOUTNAME, "
                ' In this shape and the last one, PGC_ALIAS and PGN_DEFABARCODEQTY are part of the
                ' same text as Prefix, so all three columns appear only when a bill serial is
                ' passed.
                If BillSlno <> "" Then
                    SelectCom4 += "         (SELECT SALUTATION.SAC_ALIAS FROM SALUTATION,BILLMAST WHERE  BILLMAST.SA_CODE=SALUTATION.SA_CODE AND BMC_SLNO=?) Prefix,NVL(PROGROUP.PGC_ALIAS,'') PGC_ALIAS,NVL(PROGROUP.PGN_DEFABARCODEQTY,1) PGN_DEFABARCODEQTY,"
                    cmdGetTRes2.Parameters.AddWithValue("BillSlno", BillSlno)
                End If
                ' Unlike the first shape, PDC_BARCODECHAR is returned as stored, without NVL.
                SelectCom4 += "         PRODESCRIPTION.PDC_BARCODECHAR,PICKUPCONTAINERS.PPC_CONTAINER,NVL(PRODESCRIPTION.PDC_POSTTEST,'N') PDC_POSTTEST,SAMPLECOLLECTION.SMC_DATE,"
                SelectCom4 += " NVL(PG_SAMPCH,'') PG_SAMPCH,NVL(SMC_SAMPLECHAR,'') SMC_SAMPLECHAR,NVL(TSC_TESTOUTSIDEREMARKS,'') TSC_TESTOUTSIDEREMARKS,"
                SelectCom4 += " NVL(TSN_SAMPLEORDER,0) TSN_SAMPLEORDER ,BILLDETL.BDC_REMARKS BillRemark,  "
                SelectCom4 += " PICKUPCONTAINERS.PPC_COLOR "
                SelectCom4 += "    FROM TESTRESULT, "
                SelectCom4 += "         BILLMAST,BILLDETL, "
                SelectCom4 += "         PRODESCRIPTION, "
                SelectCom4 += "         SAMPLETYPE, "
                SelectCom4 += "         PROGROUP,PICKUPCONTAINERS,SAMPLECOLLECTION "
                SelectCom4 += "   WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                ' BILLDETL is matched on PD_CODE, serial and BMC_CNT so each result stays with its
                ' own bill line.
                SelectCom4 += "         AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
                SelectCom4 += "         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                SelectCom4 += "         AND TESTRESULT.BMC_CNT =BILLDETL.BMC_CNT  "
                SelectCom4 += "         AND (PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE) "
                SelectCom4 += "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                SelectCom4 += "         AND BILLMAST.BMC_CANCEL IS NULL "
                ' Joining the product table on PD_CODE gives one product per main test, and the
                ' rows may then repeat, which DISTINCT removes.
                SelectCom4 += "         AND PRODESCRIPTION.PD_CODE = TESTRESULT.PD_CODE "
                SelectCom4 += "         AND BILLDETL.PP_CODE = PICKUPCONTAINERS.PPC_CODE(+) "
                SelectCom4 += "         AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'N' "
                SelectCom4 += "         AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR NVL(BILLDETL.BMN_NETAMT,0)=0)  "
                If BillSlno <> "" Then
                    SelectCom4 += "         AND TESTRESULT.BMC_SLNO = ? "
                    ' Same ordering rule as the first shape: this bill-serial value must follow
                    ' the optional Prefix value.
                    cmdGetTRes2.Parameters.AddWithValue("BillSlno", BillSlno)
                Else
                    ' Same newest-serial lookup as the first shape, bound with BillNo first and
                    ' then MhCode.
                    SelectCom4 += "         AND TESTRESULT.BMC_SLNO = (SELECT MAX(BMC_SLNO) FROM BILLDETL WHERE BM_NO=? AND ORIGINAL_OUCODE=(SELECT MULTIHOSPITAL.LABOUTLET FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=?)) "
                    cmdGetTRes2.Parameters.AddWithValue("BillNo", BillNo)
                    cmdGetTRes2.Parameters.AddWithValue("MhCode", MhCode)
                End If
                ' Sample rows are matched only on sample serial and main PD_CODE here, without the
                ' sub-test code.
                SelectCom4 += "         AND TESTRESULT.SMC_SLNO = SAMPLECOLLECTION.SMC_SLNO(+) "
                SelectCom4 += "         AND TESTRESULT.PD_CODE =  SAMPLECOLLECTION.PD_CODE(+) "
                ' Group filtering works exactly as in the first shape: one marker and one
                ' parameter per comma-separated code.
                If PgCodes.Trim.Length > 0 Then
                    Dim pgMarks As New List(Of String)
                    For Each pgCode As String In PgCodes.Replace("'", "").TrimEnd(","c).Split(","c)
                        pgMarks.Add("?")
                        cmdGetTRes2.Parameters.AddWithValue("PgCode", pgCode)
                    Next
                    SelectCom4 += " AND PROGROUP.PG_CODE IN (" & String.Join(",", pgMarks) & ")"
                End If
                ' Same ordering as the first shape, so both grouped and ungrouped shapes list
                ' groups in PGN_ORDER sequence.
                SelectCom4 += "ORDER BY progroup.PGN_ORDER,"
                SelectCom4 += "progroup.PGC_DESC,"
                SelectCom4 += "prodescription.PDN_ORDER,"
                SelectCom4 += "TESTRESULT.PD_CODE,"
                SelectCom4 += "testresult.TGN_NO,testresult.bmc_cnt"
            Else
                ' The fallback shape lists main tests only. It has no PGN_ORDER, PGC_DESC,
                ' PDN_ORDER or TGN_NO columns, and TSC_PDCODESUB is blank.
                SelectCom4 = " SELECT DISTINCT TESTRESULT.BMC_SLNO,'' TSC_MAIN_PDCODESUB,'' SBGrptest, "

                SelectCom4 += "         TESTRESULT.BMC_CNT, "
                SelectCom4 += "         BILLMAST.BM_NO, "
                SelectCom4 += "         '' bED, "
                SelectCom4 += "         BILLMAST.PT_NO, "
                SelectCom4 += "         BILLMAST.PTC_NAME, "
                SelectCom4 += "         BILLMAST.BMD_DATE, "
                SelectCom4 += "       nvl(BILLMAST.PTN_YEARAGE,0) PTN_YEARAGE, "
                SelectCom4 += "         nvl(BILLMAST.PTN_MONTHAGE,0) PTN_MONTHAGE, "
                SelectCom4 += "        nvl(BILLMAST.PTN_DAYAGE,0) PTN_DAYAGE, "
                SelectCom4 += "         BILLMAST.PTC_SEX, "
                ' MAIN is the main test's own description because the product table is joined on
                ' PD_CODE below.
                SelectCom4 += "         PRODESCRIPTION.PDC_DESC MAIN,PRODESCRIPTION.PDC_ALIAS MAINALIAS,'' sub, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDN_DURATION FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Duration, "
                SelectCom4 += "         (SELECT PRODESCRIPTION.PDN_DURTYPE FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE) Dur_Type, "
                SelectCom4 += "         TESTRESULT.PD_CODE, "
                SelectCom4 += "         '' TSC_PDCODESUB, "
                SelectCom4 += "         TESTRESULT.LT_CODE, "
                SelectCom4 += "         TESTRESULT.BG_CODE, "
                SelectCom4 += "         TESTRESULT.BGC_RHTYPE, "
                SelectCom4 += "         PRODESCRIPTION.PDC_REPTYPE, "
                SelectCom4 += "         TESTRESULT.FF_CODE, "
                SelectCom4 += "         BILLMAST.BMC_IPOPIND, "
                SelectCom4 += "         NVL(BILLMAST.BMC_IPOP,'O') BMC_IPOP, "
                SelectCom4 += "         TESTRESULT.IP_NO, "
                SelectCom4 += "         '' eNTERED, "
                SelectCom4 += "         '' pRINTED, "
                SelectCom4 += "         BILLMAST.BMC_CACR, "
                SelectCom4 += "         PRODESCRIPTION.SM_CODE, "
                SelectCom4 += "         '' SAMPLENO, "
                SelectCom4 += "         SAMPLETYPE.SMC_DESC Sample, "
                SelectCom4 += "         PROGROUP.PG_CODE, "
                SelectCom4 += "         TESTRESULT.SMC_SLNO, "
                SelectCom4 += "         SA_CODE, "
                SelectCom4 += "         NVL (TSC_TESTOUTSIDE, NVL((Select NVL ( PDC_TESTOUTSIDE , 'N' ) FROM VW_PRODESCRIPTION WHERE PD_CODE =TESTRESULT.TSC_PDCODESUB AND MH_CODE =?),'N')) TSC_TESTOUTSIDE, "
                ' MhCode again binds the first marker; the outside-test lookup still reads
                ' TSC_PDCODESUB from the result row.
                cmdGetTRes2.Parameters.AddWithValue("MhCode", MhCode)
                SelectCom4 += "         BILLMAST.BMC_NATIONALITY, "
                SelectCom4 += "         (SELECT INC_DESC "
                SelectCom4 += "            FROM INSURANCEMASTER, PATINSURANCE "
                SelectCom4 += "           WHERE PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
                SelectCom4 += "                 AND PATINSURANCE.INS_SLNO = BILLMAST.INS_SLNO) "
                SelectCom4 += "            INSURANCE,TESTRESULT.LABOUTLET , (SELECT OUTLET.OUC_MHCODE||'-'|| OUC_DESC FROM OUTLET WHERE OU_CODE=TESTRESULT.LABOUTLET) LABOUTNAME, "
                If BillSlno <> "" Then
                    ' Prefix, PGC_ALIAS and PGN_DEFABARCODEQTY are only present when a bill serial
                    ' is passed.
                    SelectCom4 += "         (SELECT SALUTATION.SAC_ALIAS FROM SALUTATION,BILLMAST WHERE  BILLMAST.SA_CODE=SALUTATION.SA_CODE AND BMC_SLNO=?) Prefix,NVL(PROGROUP.PGC_ALIAS,'') PGC_ALIAS,NVL(PROGROUP.PGN_DEFABARCODEQTY,1) PGN_DEFABARCODEQTY,"
                    cmdGetTRes2.Parameters.AddWithValue("BillSlno", BillSlno)
                End If
                SelectCom4 += "         PRODESCRIPTION.PDC_BARCODECHAR,PICKUPCONTAINERS.PPC_CONTAINER,NVL(PRODESCRIPTION.PDC_POSTTEST,'N') PDC_POSTTEST,SAMPLECOLLECTION.SMC_DATE,"
                SelectCom4 += " NVL(PG_SAMPCH,'') PG_SAMPCH,NVL(SMC_SAMPLECHAR,'') SMC_SAMPLECHAR,NVL(TSC_TESTOUTSIDEREMARKS,'') TSC_TESTOUTSIDEREMARKS,"
                SelectCom4 += " NVL(TSN_SAMPLEORDER,0) TSN_SAMPLEORDER,BILLDETL.BDC_REMARKS BillRemark,  "
                SelectCom4 += " PICKUPCONTAINERS.PPC_COLOR "
                SelectCom4 += "    FROM TESTRESULT, "
                SelectCom4 += "         BILLMAST,BILLDETL, "
                SelectCom4 += "         PRODESCRIPTION, "
                SelectCom4 += "         SAMPLETYPE, "
                SelectCom4 += "         PROGROUP,PICKUPCONTAINERS,SAMPLECOLLECTION "
                SelectCom4 += "   WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                SelectCom4 += "         AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
                SelectCom4 += "         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                SelectCom4 += "         AND TESTRESULT.BMC_CNT =BILLDETL.BMC_CNT  "
                SelectCom4 += "         AND (PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE) "
                SelectCom4 += "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                SelectCom4 += "         AND BILLMAST.BMC_CANCEL IS NULL "
                SelectCom4 += "         AND PRODESCRIPTION.PD_CODE = TESTRESULT.PD_CODE "
                SelectCom4 += "         AND BILLDETL.PP_CODE = PICKUPCONTAINERS.PPC_CODE(+) "
                SelectCom4 += "         AND NVL (TESTRESULT.TSC_ENTERED, 'N') = 'N' "
                ' Same refund rule as the other shapes: fully refunded paid lines are left out,
                ' and free lines are kept.
                SelectCom4 += "         AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR NVL(BILLDETL.BMN_NETAMT,0)=0)  "
                If BillSlno <> "" Then
                    SelectCom4 += "         AND TESTRESULT.BMC_SLNO = ? "
                    cmdGetTRes2.Parameters.AddWithValue("BillSlno", BillSlno)
                Else
                    ' Same newest-serial lookup as the other shapes, bound with BillNo first and
                    ' then MhCode.
                    SelectCom4 += "         AND TESTRESULT.BMC_SLNO = (SELECT MAX(BMC_SLNO) FROM BILLDETL WHERE BM_NO=? AND ORIGINAL_OUCODE=(SELECT MULTIHOSPITAL.LABOUTLET FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=?)) "
                    cmdGetTRes2.Parameters.AddWithValue("BillNo", BillNo)
                    cmdGetTRes2.Parameters.AddWithValue("MhCode", MhCode)
                End If
                SelectCom4 += "         AND TESTRESULT.SMC_SLNO = SAMPLECOLLECTION.SMC_SLNO(+) "
                SelectCom4 += "         AND TESTRESULT.PD_CODE =  SAMPLECOLLECTION.PD_CODE(+) "
                ' Group filtering is the same as in the other shapes: one marker and one parameter
                ' per comma-separated code.
                If PgCodes.Trim.Length > 0 Then
                    Dim pgMarks As New List(Of String)
                    For Each pgCode As String In PgCodes.Replace("'", "").TrimEnd(","c).Split(","c)
                        pgMarks.Add("?")
                        cmdGetTRes2.Parameters.AddWithValue("PgCode", pgCode)
                    Next
                    SelectCom4 += " AND PROGROUP.PG_CODE IN (" & String.Join(",", pgMarks) & ")"
                End If
                ' Newest bill date comes first, then bill number, test code, count and
                ' description, so the rows of one bill stay together.
                SelectCom4 += "ORDER BY BILLMAST.BMD_DATE DESC, "
                SelectCom4 += "         BILLMAST.BM_NO, "
                SelectCom4 += "         TESTRESULT.PD_CODE, "
                SelectCom4 += "         TESTRESULT.BMC_CNT, "
                SelectCom4 += "         PRODESCRIPTION.PDC_DESC"
            End If
            ' The text is assigned only after every parameter is added, so the marker count and
            ' the parameter count line up for whichever branch ran.
            cmdGetTRes2.CommandText = SelectCom4.ToString
            ' The Using block closes the reader before Finally disposes the connection.
            Using dtrTRes2 As OleDbDataReader = cmdGetTRes2.ExecuteReader
                ' Load reads every row and builds the columns from the reader's schema, so the
                ' column set depends on the branch and on whether BillSlno was given.
                dstTRes2.Load(dtrTRes2)
            End Using
            ' Finally still runs after this Return, disposing the command and connection once the
            ' table is filled.
            Return dstTRes2
        Catch exn As Exception

            ' The log line records the declaring type, method name, exception message and the
            ' current request's raw URL, and passes the exception itself to the logger.
            CAS.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exn.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exn, "", "")
            ' Callers must check for Nothing, because a failed query does not return an empty
            ' table.
            Return Nothing
        Finally
            ' Disposing here runs on both the success and error paths, so no connection is left
            ' open by this method.
            cmdGetTRes2.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
