' Builds and runs one of three Oracle-style queries that score suppliers against the
' VENDOREVAL_MAST ranges and returns the matching rows as a DataTable. For "QA" the score is the
' share of received quantity that was not returned. For "DL" it is the share of received quantity
' that arrived within the supplier's lead time. For any other type the supplier's credit period is
' used directly. The method opens the class-level connection, runs the text through the shared
' OleDb command, and disposes both when it finishes. On an exception it logs the error and returns
' Nothing.
Imports System
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreClasses
Imports System.Data.OleDb

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' EvalType picks the branch and is matched exactly and case-sensitively against "QA" and "DL".
    ''' fDate and tDate bound the receipt or delivery dates inclusively in both dated branches. The
    ''' result holds one row per scored document for QA and DL, and one row per supplier otherwise.
    ''' </summary>
    Public Function SupplierEvaluationDetails(ByVal EvalType As String, ByVal fDate As DateTime, ByVal tDate As DateTime, ByVal stcode As String) As DataTable
        ' The query is built by appending to this string, so each fragment must end with a space
        ' or comma to stay separate from the next one.
        Dim strSQL As String = ""
        ' Filled from the reader once the query has run. Its columns come from whichever SELECT
        ' list the branch built.
        Dim CoaData As New DataTable

        Try
            ' The connection string is fetched again on every call, and the connection is opened
            ' before the command is attached to it.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' In the quality branch, totval for each document is 100 × (supplied − returned) /
            ' supplied. For example, 200 units received and 10 returned give (200 − 10) / 200 ×
            ' 100 = 95. The row is kept only when a VENDOREVAL_MAST row of type QA has a range
            ' that contains 95.
            If EvalType = "QA" Then

                strSQL += "SELECT supplier.SUC_NAME, "
                strSQL += "  supplier.su_code, "
                strSQL += "  VMN_WEIGHTAGE , "
                strSQL += "  PUC_SLNO, "
                strSQL += "  puc_billno, "
                strSQL += "  st_code, "
                strSQL += "  pono, "
                strSQL += "  fdate , "
                strSQL += "  tdate, "
                strSQL += "  receiveddate "
                ' VENDOREVAL_MAST is not joined by any key. It is cross-combined with each
                ' document row and then filtered by type and range in the outer WHERE, so a
                ' document with no matching range is dropped.
                strSQL += "FROM VENDOREVAL_MAST, "
                strSQL += "  (SELECT PUC_SLNO, "
                strSQL += "    puc_billno, "
                strSQL += "    su_code, "
                strSQL += "    st_code, "
                strSQL += "    pono, "
                strSQL += "    fdate , "
                strSQL += "    tdate, "
                ' The DECODE returns 0 when nothing was supplied, which avoids a division by zero.
                ' A document that has only returns therefore scores 0.
                strSQL += "    DECODE(SUM(totalsuppval),0,0,(SUM((totalsuppval - refundval )) / SUM(totalsuppval))* 100) totval, "
                strSQL += "    receiveddate "
                strSQL += "  FROM "
                ' This first of four UNION ALL legs adds up the quantities received on purchase
                ' bills. Its refundval is fixed at 0, so the outer SUM adds supplies and returns
                ' that come from different legs.
                strSQL += "    (SELECT purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      purmast.st_code, "
                ' In this branch pono is an empty literal, which Oracle treats as NULL. Purchase
                ' rows and return rows therefore still group together in the outer query.
                strSQL += "      '' pono, "
                ' Each date is formatted as dd/MM/yyyy HH:mm:ss, and the hh24:mi:ss mask reads it
                ' back. The two formats must stay in step, or TO_DATE will reject the text or
                ' misread the hour.
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + " ', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                ' This normalises each line to base units. With type 'B' the quantity is
                ' multiplied by strip and pack, with 'P' by strip only, and otherwise it is used
                ' as is. For example, quantity 2 with strip 10 and pack 5 gives 100 for 'B' and 20
                ' for 'P'. A null strip or pack counts as 1, and a null free quantity counts as 0.
                ' The free quantity is converted the same way using ITC_FRETYPE.
                strSQL += "      NVL(SUM(DECODE( NVL(PURDETL.ITC_PURTYPE,'N'),'B',PURDETL.PDN_QTY * NVL(PURDETL.ITN_STRIP,1) * NVL (PURDETL.ITN_PACK,1),'P', PURDETL.PDN_QTY * NVL(PURDETL.ITN_STRIP,1), PURDETL.PDN_QTY) + DECODE( NVL(PURDETL.ITC_FRETYPE,'N'),'B',NVL (PURDETL.PDN_FREE, 0) * NVL(PURDETL.ITN_STRIP,1) * NVL(PURDETL.ITN_PACK,1),'P', NVL(PURDETL.PDN_FREE,0) * NVL(PURDETL.ITN_STRIP,1), NVL(PURDETL.PDN_FREE,0))),0) totalsuppval, "
                strSQL += "      0 refundval, "
                strSQL += "      pud_recdate receiveddate "
                strSQL += "    FROM purmast, "
                strSQL += "      purdetl "
                strSQL += "    WHERE purmast.PUC_SLNO  = purdetl.PUC_SLNO "
                ' Detail lines of type 'P' and 'D' both count toward the supplied quantity here.
                ' The delivery branch counts only 'P'.
                strSQL += "    AND purdetl.pdc_type   IN ('P','D') "
                ' Cancelled bills are excluded because only rows with a null cancel flag pass.
                strSQL += "    AND purmast.PUC_CANCEL IS NULL "
                ' BETWEEN includes both ends, so a receipt stamped exactly at tDate is counted.
                strSQL += "    AND pud_recdate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                ' Grouping also by PDC_DOCNO can split one bill into several rows. The outer GROUP
                ' BY merges them again because pono is blank here.
                strSQL += "    GROUP BY purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      pud_recdate, "
                strSQL += "      purmast.st_code, "
                strSQL += "      PDC_DOCNO, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') , "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    UNION ALL "
                ' This leg does the same for goods receipts, using GRN columns and the delivery
                ' date in place of the purchase receipt date.
                strSQL += "    SELECT grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      '' pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                strSQL += "      NVL(SUM(DECODE( NVL(grndetl.ITC_PURTYPE,'N'),'B',grndetl.GRN_QTY * NVL(grndetl.ITN_STRIP,1) * NVL (grndetl.ITN_PACK,1),'P', grndetl.GRN_QTY * NVL(grndetl.ITN_STRIP,1), grndetl.GRN_QTY) + DECODE( NVL(grndetl.ITC_FRETYPE,'N'),'B',NVL (grndetl.GRN_FREE, 0) * NVL(grndetl.ITN_STRIP,1) * NVL(grndetl.ITN_PACK,1),'P', NVL(grndetl.GRN_FREE,0) * NVL(grndetl.ITN_STRIP,1), NVL(grndetl.GRN_FREE ,0))),0) totalsuppval , "
                strSQL += "      0 refundval, "
                strSQL += "      grd_deldate receiveddate "
                strSQL += "    FROM grnmast, "
                strSQL += "      grndetl "
                ' Unlike the purchase leg, this leg puts no filter on the detail type.
                strSQL += "    WHERE grnmast.GRC_SLNO  = grndetl.GRC_SLNO "
                strSQL += "    AND grnmast.GRC_CANCEL IS NULL "
                strSQL += "    AND grd_deldate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      grd_deldate, "
                strSQL += "      GRC_DOCNO, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss'), "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    UNION ALL "
                ' This leg adds returned quantities (returned plus returned free, nulls as 0)
                ' against purchase bills. Its totalsuppval is 0, so it adds only to refundval.
                strSQL += "    SELECT purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      purmast.st_code, "
                strSQL += "      '' pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                ' Returned quantities are not converted by strip or pack, unlike the supplied
                ' quantities they are subtracted from.
                strSQL += "      0.00 totalsuppval, "
                strSQL += "      NVL(SUM((NVL(PRN_QTY,0) + NVL(PRN_FREE,0))),0) refundval, "
                strSQL += "      pud_recdate receiveddate "
                strSQL += "    FROM purmast, "
                strSQL += "      PURETDETL "
                ' Return lines are linked through itc_docno, and ITC_DOCTYPE 'P' marks lines that
                ' belong to purchase bills.
                strSQL += "    WHERE PURETDETL.itc_docno= purmast.PUC_SLNO "
                strSQL += "    AND ITC_DOCTYPE          = 'P' "
                strSQL += "    AND purmast.PUC_CANCEL  IS NULL "
                ' Only returns whose cancel flag is exactly 'N' are counted. A null flag does not
                ' match.
                strSQL += "    AND PURETDETL.prc_cancel ='N' "
                strSQL += "    AND pud_recdate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      pud_recdate, "
                strSQL += "      purmast.st_code, "
                strSQL += "      '', "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') , "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    UNION ALL "
                ' This leg does the same for returns against goods receipts, which are marked with
                ' ITC_DOCTYPE 'G'.
                strSQL += "    SELECT grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      '' pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                strSQL += "      0.00 totalsuppval, "
                strSQL += "      NVL(SUM((NVL(PRN_QTY,0) + NVL(PRN_FREE,0))),0) refundval, "
                strSQL += "      grd_deldate receiveddate "
                strSQL += "    FROM grnmast, "
                strSQL += "      PURETDETL "
                strSQL += "    WHERE PURETDETL.itc_docno= grnmast.GRC_SLNO "
                strSQL += "    AND ITC_DOCTYPE          = 'G' "
                strSQL += "    AND grnmast.GRC_CANCEL  IS NULL "
                strSQL += "    AND grd_deldate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    AND PURETDETL.prc_cancel='N' "
                strSQL += "    AND grd_deldate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grd_deldate, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      '', "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss'), "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    ) "
                ' Rows from all four legs that share a document, receipt date, supplier, store,
                ' pono and period are merged here, so that supplied and returned amounts sit in
                ' the same SUM.
                strSQL += "  GROUP BY PUC_SLNO, "
                strSQL += "    puc_billno, "
                strSQL += "    su_code, "
                strSQL += "    receiveddate, "
                strSQL += "    st_code, "
                strSQL += "    pono, "
                strSQL += "    fdate , "
                strSQL += "    tdate "
                ' The inner result is named avrgval, and its supplier code is joined to the
                ' supplier table for the display name.
                strSQL += "  )avrgval, "
                strSQL += "  supplier "
                strSQL += "WHERE avrgval.su_code = supplier.su_code "
                ' The evaluation type is placed in the text as a literal, with each single quote
                ' doubled so that it cannot end the string early.
                strSQL += "AND VMC_TYPE          = '" + Replace(EvalType, "'", "''") + "' "
                ' For each document, this keeps the weightage row whose inclusive range contains
                ' the computed percentage.
                strSQL += "AND totval BETWEEN VMN_RANGEFROM AND VMN_RANGETO "
                ' The output is sorted by supplier name first, so all rows for a supplier come
                ' together.
                strSQL += "ORDER BY supplier.SUC_NAME, "
                strSQL += "  su_code, "
                strSQL += "  PUC_SLNO, "
                strSQL += "  receiveddate, "
                strSQL += "  puc_billno, "
                strSQL += "  st_code, "
                strSQL += "  pono, "
                strSQL += "  fdate , "
                strSQL += "  tdate"
            ElseIf EvalType = "DL" Then
                ' In the delivery branch, totval is supplywint / totalsuppval rounded to two
                ' decimals and then multiplied by 100. For example, 37 of 40 units on time gives
                ' 0.925, which rounds to 0.93 and yields 93. The result therefore has
                ' whole-percent precision.
                strSQL += "SELECT supplier.SUC_NAME, "
                strSQL += "  supplier.su_code, "
                strSQL += "  VMN_WEIGHTAGE , "
                strSQL += "  PUC_SLNO, "
                strSQL += "  puc_billno, "
                strSQL += "  st_code, "
                strSQL += "  pono, "
                strSQL += "  fdate , "
                strSQL += "  tdate, "
                strSQL += "  receiveddate "
                strSQL += "FROM VENDOREVAL_MAST, "
                strSQL += "  (SELECT PUC_SLNO, "
                strSQL += "    puc_billno, "
                strSQL += "    su_code, "
                strSQL += "    st_code, "
                strSQL += "    pono, "
                strSQL += "    fdate , "
                strSQL += "    tdate, "
                ' When total supplied is 0 or null, the score is 0 and no division happens.
                strSQL += "    DECODE( NVL(SUM(NVL(totalsuppval,0)),0) ,0,0, ROUND(SUM(NVL(supplywint,0)) / SUM(NVL(totalsuppval,0)),2)*100 ) totval, "
                strSQL += "    receiveddate "
                strSQL += "  FROM "
                ' The first two legs give the total quantity received per document with supplywint
                ' at 0. The last two give the quantity that passed the lead-time test with
                ' totalsuppval at 0.
                strSQL += "    (SELECT purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      purmast.st_code, "
                ' Here pono carries the order document number. Each order on a bill therefore
                ' becomes its own scored row.
                strSQL += "      PDC_DOCNO pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                strSQL += "      NVL(SUM(DECODE( NVL(PURDETL.ITC_PURTYPE,'N'),'B',PURDETL.PDN_QTY * NVL(PURDETL.ITN_STRIP,1) * NVL (PURDETL.ITN_PACK,1),'P', PURDETL.PDN_QTY * NVL(PURDETL.ITN_STRIP,1), PURDETL.PDN_QTY) + DECODE( NVL(PURDETL.ITC_FRETYPE,'N'),'B',NVL(PURDETL.PDN_FREE,0) * NVL(PURDETL.ITN_STRIP,1) * NVL(PURDETL.ITN_PACK,1),'P', NVL(PURDETL.PDN_FREE,0) * NVL(PURDETL.ITN_STRIP,1), NVL(PURDETL.PDN_FREE,0))),0) totalsuppval, "
                strSQL += "      0 supplywint, "
                strSQL += "      pud_recdate receiveddate "
                strSQL += "    FROM purmast, "
                strSQL += "      purdetl "
                strSQL += "    WHERE purmast.PUC_SLNO  = purdetl.PUC_SLNO "
                ' Only detail lines of type 'P' count, in both the total and the on-time legs, so
                ' the two are measured on the same lines.
                strSQL += "    AND pdc_type           IN ('P') "
                strSQL += "    AND purmast.PUC_CANCEL IS NULL "
                strSQL += "    AND pud_recdate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      pud_recdate, "
                strSQL += "      purmast.st_code, "
                strSQL += "      PDC_DOCNO, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') , "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    UNION ALL "
                ' This is the goods-receipt version of the total leg, restricted to grc_type 'P'.
                strSQL += "    SELECT grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      GRC_DOCNO pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                strSQL += "      NVL(SUM(DECODE( NVL(grndetl.ITC_PURTYPE,'N'),'B',grndetl.GRN_QTY * NVL(grndetl.ITN_STRIP,1) * NVL (grndetl.ITN_PACK,1),'P', grndetl.GRN_QTY * NVL(grndetl.ITN_STRIP,1), grndetl.GRN_QTY) + DECODE( NVL(grndetl.ITC_FRETYPE,'N'),'B',NVL (grndetl.GRN_FREE, 0) * NVL(grndetl.ITN_STRIP,1) * NVL(grndetl.ITN_PACK,1),'P', NVL(grndetl.GRN_FREE,0) * NVL(grndetl.ITN_STRIP,1), NVL(grndetl.GRN_FREE ,0))),0) totalsuppval , "
                strSQL += "      0 supplywint, "
                strSQL += "      grd_deldate receiveddate "
                strSQL += "    FROM grnmast, "
                strSQL += "      grndetl "
                strSQL += "    WHERE grnmast.GRC_SLNO  = grndetl.GRC_SLNO "
                strSQL += "    AND grc_type           IN ('P') "
                strSQL += "    AND grnmast.GRC_CANCEL IS NULL "
                strSQL += "    AND grd_deldate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grd_deldate, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      GRC_DOCNO, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss'), "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    UNION ALL "
                ' This leg repeats the purchase quantity formula but puts the result in
                ' supplywint. Rows reach it only if the HAVING test below passes.
                strSQL += "    SELECT purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      purmast.st_code, "
                strSQL += "      PDC_DOCNO pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                strSQL += "      0.00 totalsuppval, "
                strSQL += "      NVL(SUM(DECODE( NVL(PURDETL.ITC_PURTYPE,'N'),'B',PURDETL.PDN_QTY * NVL(PURDETL.ITN_STRIP,1) * NVL (PURDETL.ITN_PACK,1),'P', PURDETL.PDN_QTY * NVL(PURDETL.ITN_STRIP,1), PURDETL.PDN_QTY) + DECODE( NVL(PURDETL.ITC_FRETYPE,'N'),'B',NVL (PURDETL.PDN_FREE, 0) * NVL(PURDETL.ITN_STRIP,1) * NVL(PURDETL.ITN_PACK,1),'P', NVL(PURDETL.PDN_FREE,0) * NVL(PURDETL.ITN_STRIP,1), NVL(PURDETL.PDN_FREE,0))),0) supplywint, "
                strSQL += "      pud_recdate receiveddate "
                strSQL += "    FROM purmast, "
                strSQL += "      purdetl, "
                ' The order master supplies the order date, and the supplier table supplies the
                ' lead time used in HAVING.
                strSQL += "      PORDMAST, "
                strSQL += "      supplier "
                strSQL += "    WHERE supplier.su_code  = purmast.su_code "
                ' Detail lines are tied to their order through the document number. Lines without
                ' a matching order drop out of the on-time leg only, so they lower the score.
                strSQL += "    AND purdetl.pdc_docno   = PORDMAST.POC_SLNO "
                strSQL += "    AND purmast.PUC_SLNO    = purdetl.PUC_SLNO "
                strSQL += "    AND pdc_type           IN ('P') "
                strSQL += "    AND purmast.PUC_CANCEL IS NULL "
                strSQL += "    AND pud_recdate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY purmast.PUC_SLNO, "
                strSQL += "      puc_billno, "
                strSQL += "      purmast.su_code, "
                strSQL += "      pud_recdate, "
                strSQL += "      purmast.st_code, "
                strSQL += "      PDC_DOCNO, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') , "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                ' Date subtraction gives days. The test sums the gap over every grouped line, so
                ' three lines each 4 days after the order give 12 and are compared with the lead
                ' time as one figure. A null lead time is treated as 365 days.
                strSQL += "    HAVING SUM(pud_recdate - PORDMAST.POD_DATE) <= MAX(NVL(sun_leadtime,365)) "
                strSQL += "    UNION ALL "
                ' This is the goods-receipt version of the on-time leg. It uses GRC_DOCNO and the
                ' delivery date against the order date.
                strSQL += "    SELECT grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      GRC_DOCNO pono, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') fdate, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') tdate, "
                strSQL += "      0.00 totalsuppval, "
                strSQL += "      NVL(SUM(DECODE( NVL(grndetl.ITC_PURTYPE,'N'),'B',grndetl.GRN_QTY * NVL(grndetl.ITN_STRIP,1) * NVL (grndetl.ITN_PACK,1),'P', grndetl.GRN_QTY * NVL(grndetl.ITN_STRIP,1), grndetl.GRN_QTY) + DECODE( NVL(grndetl.ITC_FRETYPE,'N'),'B',NVL (grndetl.GRN_FREE, 0) * NVL(grndetl.ITN_STRIP,1) * NVL(grndetl.ITN_PACK,1),'P', NVL(grndetl.GRN_FREE,0) * NVL(grndetl.ITN_STRIP,1), NVL(grndetl.GRN_FREE ,0))),0) supplywint, "
                strSQL += "      grd_deldate receiveddate "
                strSQL += "    FROM grnmast, "
                strSQL += "      grndetl, "
                strSQL += "      PORDMAST, "
                strSQL += "      supplier "
                strSQL += "    WHERE supplier.su_code  = grnmast.su_code "
                strSQL += "    AND grndetl.GRC_DOCNO   = PORDMAST.POC_SLNO "
                strSQL += "    AND grnmast.GRC_SLNO    = grndetl.GRC_SLNO "
                strSQL += "    AND grc_type           IN ('P') "
                strSQL += "    AND grnmast.GRC_CANCEL IS NULL "
                strSQL += "    AND grd_deldate BETWEEN TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                strSQL += "    GROUP BY grnmast.GRC_SLNO, "
                strSQL += "      grc_delno, "
                strSQL += "      grd_deldate, "
                strSQL += "      grnmast.su_code, "
                strSQL += "      grnmast.st_code, "
                strSQL += "      GRC_DOCNO, "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(fDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss'), "
                strSQL += "      TO_DATE ('" + _genFun.GetDateString(tDate, "dd/MM/yyyy HH:mm:ss") + "', 'dd/MM/yyyy hh24:mi:ss') "
                ' The same summed-gap rule applies here: when the total days exceed the supplier's
                ' lead time, the whole receipt group adds nothing to supplywint.
                strSQL += "    HAVING SUM(grd_deldate - PORDMAST.POD_DATE) <= MAX(NVL(sun_leadtime,365)) "
                strSQL += "    ) "
                ' Total and on-time rows for the same document and pono merge here, so the ratio
                ' above compares matching quantities.
                strSQL += "  GROUP BY PUC_SLNO, "
                strSQL += "    puc_billno, "
                strSQL += "    su_code, "
                strSQL += "    st_code, "
                strSQL += "    receiveddate, "
                strSQL += "    pono, "
                strSQL += "    fdate , "
                strSQL += "    tdate "
                strSQL += "  )avrgval, "
                strSQL += "  supplier "
                ' From here the filtering by type and range works the same way as in the quality
                ' branch.
                strSQL += "WHERE avrgval.su_code = supplier.su_code "
                strSQL += "AND VMC_TYPE          = '" + Replace(EvalType, "'", "''") + "' "
                strSQL += "AND totval BETWEEN VMN_RANGEFROM AND VMN_RANGETO "
                strSQL += "ORDER BY supplier.SUC_NAME, "
                strSQL += "  su_code, "
                strSQL += "  puc_billno, "
                strSQL += "  receiveddate, "
                strSQL += "  st_code, "
                strSQL += "  pono, "
                strSQL += "  fdate , "
                strSQL += "  tdate"
            Else
                ' Any other type scores each supplier by credit period alone and returns only
                ' name, code and weightage, with no date filtering.
                strSQL = "  select SUC_NAME, su_code,VMN_WEIGHTAGE from VENDOREVAL_MAST, "
                ' A null credit period is treated as 0, so such suppliers match a range that
                ' starts at 0.
                strSQL += "(select supplier.SUC_NAME,supplier.su_code,nvl(SUN_CRDPERIOD,0) SUN_CRDPERIOD from supplier "
                strSQL += " )crval "
                ' Both range bounds are inclusive. A credit period of 30 matches both a 0–30 row
                ' and a 30–60 row, and the supplier then appears twice.
                strSQL += "where (crval.SUN_CRDPERIOD between VMN_RANGEFROM and VMN_RANGETO ) "
                strSQL += "and VMC_TYPE = '" + Replace(EvalType, "'", "''") + "' "
                strSQL += "order by SUC_NAME,su_code  "
            End If
            ' The finished text runs on the shared command, which was bound to the open connection
            ' earlier.
            _OleDbCommand.CommandText = strSQL
            ' The reader is closed by Using as soon as Load has copied every row into the table.
            Using objReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                CoaData.Load(objReader)
            End Using
            ' If no rows match, an empty table is returned, not Nothing.
            Return CoaData
        Catch ex As Exception
            ' The log entry combines the class and method names, the message and the current
            ' request URL, and the exception is passed along with it.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, which marks a failure, as opposed to an empty table,
            ' which means no matches.
            Return Nothing
        Finally
            ' This runs on success, on failure and after the Return. It disposes the shared
            ' command and connection whatever the outcome.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
