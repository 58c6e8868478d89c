' Builds one Oracle SELECT statement chosen by Type and TypeWise, runs it for a single store and
' returns the rows as a DataTable. Type picks the document family: purchase orders ("PO"), GRNMAST
' receipts ("TmpGRN"), PURMAST receipts ("GRN") or purchase orders with quantity still outstanding
' ("PendPO"). TypeWise picks between a date-range search limited to one item and a lookup by
' document number, and "GRN" has extra PO-number and bill-number modes. Every branch renames its
' columns to the same aliases (PO_NO, POD_DATE, PUC_SLNO, SUC_NAME, PON_AMOUNT and others), so one
' grid can bind to any result by column name. The class's shared connection and OleDbCommand
' fields are opened, used and disposed within this one call, and any exception is logged and
' turned into a Nothing result.
Imports Cylaza.Sysatro.CAS.CoreDataLayer.MW_CAS_DTO
Imports Cylaza.Sysatro.CAS.CoreDataLayer

Partial Public Class PharmacyStoreDAL


#Region "Purchase Return Search Criteria"

    'Gets supplier details for the common supplier search
    Public Function GetSupplierDetailsforCommonSearch(Optional ByVal stcode As String = "", Optional ByVal Type As String = "", Optional ByVal TypeWise As String = "", Optional ByVal Itcode As String = "", Optional ByVal POnumber As String = "", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing) As DataTable

        ' Accumulates the SQL text piece by piece. If Type matches none of "PO", "TmpGRN", "GRN"
        ' or "PendPO", no branch assigns it and it is still empty when it becomes the command
        ' text.
        Dim strStoreCommnd As String = ""

        ' Result table. Its columns are created by Load from the reader schema, so their names are
        ' the SQL aliases of whichever branch ran.
        Dim objPSTCATEGORYDTOCOL As New DataTable()

        Try
            ' The connection string is set on every call because the connection field belongs to
            ' the class instance and has to be configured before Open.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            ' The command is bound to the open connection now. Its text is only assigned after the
            ' branch selection below.
            _OleDbCommand.Connection = _sqlCon

            ' The four Type values are matched exactly as written. Each branch builds a complete
            ' statement and does not add to another branch's text.
            If Type = "PO" Then
                ' "1" and "0" select the date-range mode with an item filter. Any other TypeWise,
                ' including the default "", falls to the lookup by document number.
                If TypeWise = "1" Or TypeWise = "0" Then
                    ' PO date/item mode: joins the order header, the supplier and the order lines,
                    ' keeping orders from the store inside the date range that have a line for
                    ' Itcode. There is no DISTINCT, so an order returns one row per matching line.
                    strStoreCommnd = " SELECT PORDMAST.PO_NO, "
                    strStoreCommnd = strStoreCommnd + "          to_char(PORDMAST.POD_DATE,'dd/MM/yyyy') POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.POC_SLNO PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         NVL(PORDMAST.POC_CLOSE,'N')POC_CLOSE, "
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PORDMAST.POD_VALIDUPTO,'dd/MM/yyyy')POD_VALIDUPTO"
                    strStoreCommnd = strStoreCommnd + "    FROM PORDMAST, SUPPLIER, PORDDETL "
                    ' Both dates are written as dd/MM/yyyy with the invariant culture, so the text
                    ' always matches the 'dd/mm/yyyy' mask given to to_date, whatever the server
                    ' culture. An omitted Fromdate or Todate is Date's default value, which
                    ' becomes 01/01/0001.
                    strStoreCommnd = strStoreCommnd + String.Format("   WHERE     (PORDMAST.POD_DATE >= to_date('{0}','dd/mm/yyyy'))", Fromdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + String.Format("         AND (PORDMAST.POD_DATE <=  to_date('{0}','dd/mm/yyyy'))", Todate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    ' Trims the value and doubles every single quote so it stays inside the quoted
                    ' literal: O'K becomes 'O''K'. Every string parameter is treated this way. A
                    ' parameter passed explicitly as Nothing fails at Trim, which sends control to
                    ' the Catch block.
                    strStoreCommnd = strStoreCommnd + "         AND (PORDMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = PORDMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + "         AND PORDMAST.POC_SLNO = PORDDETL.POC_SLNO "
                    ' The item filter is an exact match on it_code. An empty Itcode becomes '',
                    ' and Oracle treats '' as NULL, so the filter then matches no rows.
                    strStoreCommnd = strStoreCommnd + "         AND PORDDETL.it_code = '" & Itcode.Trim.Replace("'", "''") & "'"
                    strStoreCommnd = strStoreCommnd + " ORDER BY  po_no desc ,pod_date desc, SUPPLIER.SUC_NAME ASC"
                Else
                    ' PO number lookup: exact PO_NO match within the store and no date or item
                    ' filter. PORDDETL is not joined, so order lines cannot multiply the header
                    ' rows.
                    strStoreCommnd = " SELECT PORDMAST.PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PORDMAST.POD_DATE,'dd/MM/yyyy')POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.POC_SLNO PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "          NVL(PORDMAST.POC_CLOSE,'N')POC_CLOSE, "
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PORDMAST.POD_VALIDUPTO,'dd/MM/yyyy') POD_VALIDUPTO"
                    strStoreCommnd = strStoreCommnd + "    FROM PORDMAST, SUPPLIER "
                    strStoreCommnd = strStoreCommnd + "   WHERE     (PORDMAST.PO_NO = '" & POnumber.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (PORDMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = PORDMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + " ORDER BY  po_no desc ,pod_date desc, SUPPLIER.SUC_NAME ASC "
                End If
            ElseIf Type = "TmpGRN" Then
                If TypeWise = "1" Or TypeWise = "0" Then
                    ' The GRNMAST receipt is aliased to the purchase-order column names (GR_NO as
                    ' PO_NO, GRN_AMOUNT as PON_AMOUNT, grd_deldate as POD_VALIDUPTO) and adds a
                    ' GRC_CANCEL flag. Callers bind by name, so the column order in the select
                    ' does not matter.
                    strStoreCommnd = " SELECT GRNMAST.GR_NO PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(GRNMAST.GRD_DATE,'dd/MM/yyyy') POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         GRNMAST.GRC_SLNO PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         GRNMAST.GRN_AMOUNT PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         NVL(GRNMAST.GRC_CLOSED,'N')POC_CLOSE, NVL (GRNMAST.GRC_CANCEL, 'N') GRC_CANCEL, "
                    strStoreCommnd = strStoreCommnd + "         to_char(GRNMAST.grd_deldate,'dd/MM/yyyy') POD_VALIDUPTO"
                    strStoreCommnd = strStoreCommnd + "    FROM GRNMAST, SUPPLIER, GRNDETL "
                    strStoreCommnd = strStoreCommnd + "   WHERE     (GRNMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = GRNMAST.SU_CODE) "
                    ' Same date formatting as the PO branch, applied to GRD_DATE.
                    strStoreCommnd = strStoreCommnd + String.Format("         AND (GRNMAST.GRD_DATE >= TO_DATE('{0}','dd/mm/yyyy'))", Fromdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + String.Format("         AND (GRNMAST.GRD_DATE <= TO_DATE('{0}','dd/mm/yyyy'))", Todate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + "         AND GRNMAST.GRC_SLNO = GRNDETL.GRC_SLNO "
                    ' As in the PO branch, the join to GRNDETL on item code returns one row per
                    ' matching receipt line, because there is no DISTINCT.
                    strStoreCommnd = strStoreCommnd + "         AND GRNDETL.it_code = '" & Itcode.Trim.Replace("'", "''") & "'"
                    strStoreCommnd = strStoreCommnd + " ORDER BY GRNMAST.GR_NO DESC,GRNMAST.GRD_DATE DESC,SUPPLIER.SUC_NAME ASC "
                Else
                    ' Receipt lookup by exact GR_NO within the store, with no detail join and no
                    ' date range.
                    strStoreCommnd = " SELECT GRNMAST.GR_NO PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(GRNMAST.GRD_DATE,'dd/MM/yyyy') POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         GRNMAST.GRC_SLNO PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         GRNMAST.GRN_AMOUNT PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         NVL(GRNMAST.GRC_CLOSED,'N')POC_CLOSE, NVL (GRNMAST.GRC_CANCEL, 'N') GRC_CANCEL, "
                    strStoreCommnd = strStoreCommnd + "         to_char(GRNMAST.grd_deldate,'dd/MM/yyyy') POD_VALIDUPTO"
                    strStoreCommnd = strStoreCommnd + "    FROM GRNMAST, SUPPLIER "
                    strStoreCommnd = strStoreCommnd + "   WHERE     (GRNMAST.GR_NO = '" & POnumber.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (GRNMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = GRNMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + " ORDER BY GRNMAST.GR_NO DESC,GRNMAST.GRD_DATE DESC,SUPPLIER.SUC_NAME ASC "
                End If
            ElseIf Type = "GRN" Then
                'The GRN status column tells whether the GRN is approved, cancelled, posted or editable
                If TypeWise = "1" Or TypeWise = "0" Then
                    ' PURMAST receipt, date/item mode. DISTINCT collapses the repeats caused by
                    ' the PURDETL join, leaving one row per receipt when several of its lines
                    ' carry the item.
                    strStoreCommnd = " SELECT DISTINCT PURMAST.PU_NO PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PURMAST.PUD_DATE,'dd/MM/yyyy') POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.PUC_BILLNO, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PURMAST.PUD_BILLDATE,'dd/MM/yyyy') PUD_BILLDATE, "
                    ' The net amount adds the base, tax, other-charge and cess amounts and
                    ' subtracts the cash discount, with NVL counting a missing part as zero. For
                    ' example, 1000 + 50 + 20 + 10 - 30 gives 1050.
                    strStoreCommnd = strStoreCommnd + "         (  NVL (PURMAST.PUN_AMOUNT, 0) "

                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_TAX, 0) "
                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_OTHRAMT, 0) "
                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_CESS, 0) "
                    strStoreCommnd = strStoreCommnd + "          - NVL (PURMAST.PUN_CASHDISCOUNT, 0)) "
                    strStoreCommnd = strStoreCommnd + "            PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.pud_recdate, "
                    ' The first true WHEN sets GRNStatus. An approved receipt reports approval
                    ' only when the store's pstparam flag requires approval before posting. A
                    ' receipt that is both approved and cancelled shows the approval text under
                    ' that flag, and shows 'GRN Already Cancelled' without it.
                    strStoreCommnd = strStoreCommnd + "  CASE  "
                    ' Each scalar subquery in this CASE must return at most one row, otherwise
                    ' Oracle raises an error and the method returns Nothing. When it returns no
                    ' row, the result is NULL, so the comparison with 'Y' is not true.
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PSC_PURAPPROVALFORPOST,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM pstparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE st_code         =PURMAST.ST_CODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUC_APPROVAL='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN already Approved By ' "
                    strStoreCommnd = strStoreCommnd + "      || "
                    ' Oracle's || treats a NULL operand as empty, so when the approver code has no
                    ' user row the status is just the 'GRN already Approved By ' prefix.
                    strStoreCommnd = strStoreCommnd + "      (SELECT usc_name FROM users WHERE us_code=PURMAST.PUC_APPUSCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    WHEN NVL (PURMAST.PUC_CANCEL, 'N')='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN Already Cancelled' "
                    ' The "posted" case needs the machine's faparam block flag set to 'Y' and the
                    ' receipt date on or before the 'PUP' post date. When no post row exists, the
                    ' date comparison is NULL, and the receipt falls through to 'Editable'.
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PAC_BLKPOSTEDDATA,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM faparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE FAPARAM.MH_CODE=PURMAST.PUC_MHCODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUD_DATE  <= "
                    strStoreCommnd = strStoreCommnd + "      (SELECT pod_date FROM post WHERE poc_flag = 'PUP' AND  post.MH_CODE=PURMAST.PUC_MHCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    THEN 'Cannot edit GRN Already Posted into FA' "
                    strStoreCommnd = strStoreCommnd + "    ELSE 'Editable' "
                    strStoreCommnd = strStoreCommnd + "  END GRNStatus "
                    strStoreCommnd = strStoreCommnd + "    FROM PURMAST, SUPPLIER, PURDETL "
                    strStoreCommnd = strStoreCommnd + "   WHERE     (PURMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = PURMAST.SU_CODE) "
                    ' The date range is written in the same invariant dd/MM/yyyy form as the other
                    ' branches.
                    strStoreCommnd = strStoreCommnd + String.Format("         AND (PURMAST.PUD_DATE >= TO_DATE('{0}','dd/mm/yyyy'))", Fromdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + String.Format("         AND (PURMAST.PUD_DATE <=TO_DATE('{0}','dd/mm/yyyy'))", Todate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + "         AND PURMAST.PUC_SLNO = PURDETL.PUC_SLNO "
                    strStoreCommnd = strStoreCommnd + "         AND PURDETL.it_code = '" & Itcode.Trim.Replace("'", "''") & "'"
                    strStoreCommnd = strStoreCommnd + "  ORDER BY PURMAST.PU_NO desc,POD_DATE desc, SUPPLIER.SUC_NAME "
                ElseIf TypeWise = "2" Then
                    ' TypeWise "2": exact PU_NO lookup within the store. It has the same columns
                    ' and status logic as the date mode, but no PURDETL join and no date or item
                    ' filter.
                    strStoreCommnd = " SELECT DISTINCT PURMAST.PU_NO PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PURMAST.PUD_DATE,'dd/MM/yyyy') POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.PUC_BILLNO, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PURMAST.PUD_BILLDATE,'dd/MM/yyyy') PUD_BILLDATE, "
                    strStoreCommnd = strStoreCommnd + "         (  NVL (PURMAST.PUN_AMOUNT, 0) "

                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_TAX, 0) "
                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_OTHRAMT, 0) "
                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_CESS, 0) "
                    strStoreCommnd = strStoreCommnd + "          - NVL (PURMAST.PUN_CASHDISCOUNT, 0)) "
                    strStoreCommnd = strStoreCommnd + "            PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.pud_recdate, "
                    strStoreCommnd = strStoreCommnd + "  CASE  "
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PSC_PURAPPROVALFORPOST,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM pstparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE st_code         =PURMAST.ST_CODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUC_APPROVAL='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN already Approved By ' "
                    strStoreCommnd = strStoreCommnd + "      || "
                    strStoreCommnd = strStoreCommnd + "      (SELECT usc_name FROM users WHERE us_code=PURMAST.PUC_APPUSCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    WHEN NVL (PURMAST.PUC_CANCEL, 'N')='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN Already Cancelled' "
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PAC_BLKPOSTEDDATA,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM faparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE FAPARAM.MH_CODE=PURMAST.PUC_MHCODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUD_DATE  <= "
                    strStoreCommnd = strStoreCommnd + "      (SELECT pod_date FROM post WHERE poc_flag = 'PUP' AND  post.MH_CODE=PURMAST.PUC_MHCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    THEN 'Cannot edit GRN Already Posted into FA' "
                    strStoreCommnd = strStoreCommnd + "    ELSE 'Editable' "
                    strStoreCommnd = strStoreCommnd + "  END GRNStatus "
                    strStoreCommnd = strStoreCommnd + "    FROM PURMAST, SUPPLIER "
                    strStoreCommnd = strStoreCommnd + "   WHERE     (PURMAST.PU_NO = '" & POnumber.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (PURMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = PURMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + "   ORDER BY PURMAST.PU_NO desc,POD_DATE desc, SUPPLIER.SUC_NAME "
                ElseIf TypeWise = "4" Then
                    ' TypeWise "4": finds receipts that have at least one line of PDC_TYPE 'P'
                    ' whose pdc_docno points to a purchase order whose PO_NO matches POnumber.
                    ' DISTINCT collapses multiple matching lines into one row per receipt.
                    strStoreCommnd = "SELECT DISTINCT PURMAST.PU_NO PO_NO, "
                    strStoreCommnd = strStoreCommnd + "  TO_CHAR(PURMAST.PUD_DATE,'dd/MM/yyyy') POD_DATE, "
                    strStoreCommnd = strStoreCommnd + "  SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "  PURMAST.PUC_BILLNO, "
                    strStoreCommnd = strStoreCommnd + "  PURMAST.PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "  TO_CHAR(PURMAST.PUD_BILLDATE,'dd/MM/yyyy') PUD_BILLDATE, "
                    strStoreCommnd = strStoreCommnd + "  ( NVL (PURMAST.PUN_AMOUNT, 0) + NVL (PURMAST.PUN_TAX, 0) + NVL (PURMAST.PUN_OTHRAMT, 0) + NVL (PURMAST.PUN_CESS, 0) - NVL (PURMAST.PUN_CASHDISCOUNT, 0)) PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "  PURMAST.pud_recdate, "
                    strStoreCommnd = strStoreCommnd + "  CASE  "
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PSC_PURAPPROVALFORPOST,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM pstparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE st_code         =PURMAST.ST_CODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUC_APPROVAL='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN already Approved By ' "
                    strStoreCommnd = strStoreCommnd + "      || "
                    strStoreCommnd = strStoreCommnd + "      (SELECT usc_name FROM users WHERE us_code=PURMAST.PUC_APPUSCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    WHEN NVL (PURMAST.PUC_CANCEL, 'N')='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN Already Cancelled' "
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PAC_BLKPOSTEDDATA,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM faparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE FAPARAM.MH_CODE=PURMAST.PUC_MHCODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUD_DATE  <= "
                    strStoreCommnd = strStoreCommnd + "      (SELECT pod_date FROM post WHERE poc_flag = 'PUP' AND  post.MH_CODE=PURMAST.PUC_MHCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    THEN 'Cannot edit GRN Already Posted into FA' "
                    strStoreCommnd = strStoreCommnd + "    ELSE 'Editable' "
                    strStoreCommnd = strStoreCommnd + "  END GRNStatus "
                    strStoreCommnd = strStoreCommnd + "FROM PURMAST, "
                    strStoreCommnd = strStoreCommnd + "  SUPPLIER, "
                    strStoreCommnd = strStoreCommnd + "  PURDETL "
                    strStoreCommnd = strStoreCommnd + "WHERE PURDETL.PUC_SLNO=PURMAST.PUC_SLNO "
                    strStoreCommnd = strStoreCommnd + "AND PURDETL.PDC_TYPE  ='P' "
                    strStoreCommnd = strStoreCommnd + "         AND (PURMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    ' Because this uses LIKE, % or _ typed by the caller act as wildcards, and a
                    ' value without them behaves as an exact match. The subquery must return at
                    ' most one PO_NO per line.
                    strStoreCommnd = strStoreCommnd + "AND (SELECT po_no FROM PORDMAST WHERE pordmast.poc_slno=purdetl.pdc_docno ) LIKE '" & POnumber.Trim.Replace("'", "''") & "' "
                    strStoreCommnd = strStoreCommnd + "AND (SUPPLIER.SU_CODE = PURMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + " ORDER BY PURMAST.PU_NO desc,POD_DATE desc, SUPPLIER.SUC_NAME "
                Else
                    ' Any other TypeWise, including the default "", searches by supplier bill
                    ' number. TRIM on the stored PUC_BILLNO lets padded values match a trimmed
                    ' POnumber, and LIKE allows wildcards.
                    strStoreCommnd = "  SELECT DISTINCT PURMAST.PU_NO PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PURMAST.PUD_DATE,'dd/MM/yyyy') POD_DATE, "
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.PUC_BILLNO, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PURMAST.PUD_BILLDATE,'dd/MM/yyyy') PUD_BILLDATE, "
                    strStoreCommnd = strStoreCommnd + "         (  NVL (PURMAST.PUN_AMOUNT, 0) "

                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_TAX, 0) "
                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_OTHRAMT, 0) "
                    strStoreCommnd = strStoreCommnd + "          + NVL (PURMAST.PUN_CESS, 0) "
                    strStoreCommnd = strStoreCommnd + "          - NVL (PURMAST.PUN_CASHDISCOUNT, 0)) "
                    strStoreCommnd = strStoreCommnd + "            PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         PURMAST.pud_recdate, "
                    strStoreCommnd = strStoreCommnd + "  CASE  "
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PSC_PURAPPROVALFORPOST,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM pstparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE st_code         =PURMAST.ST_CODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUC_APPROVAL='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN already Approved By ' "
                    strStoreCommnd = strStoreCommnd + "      || "
                    strStoreCommnd = strStoreCommnd + "      (SELECT usc_name FROM users WHERE us_code=PURMAST.PUC_APPUSCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    WHEN NVL (PURMAST.PUC_CANCEL, 'N')='Y' "
                    strStoreCommnd = strStoreCommnd + "    THEN 'GRN Already Cancelled' "
                    strStoreCommnd = strStoreCommnd + "    WHEN (SELECT NVL(PAC_BLKPOSTEDDATA,'N') "
                    strStoreCommnd = strStoreCommnd + "      FROM faparam "
                    strStoreCommnd = strStoreCommnd + "      WHERE FAPARAM.MH_CODE=PURMAST.PUC_MHCODE)='Y' "
                    strStoreCommnd = strStoreCommnd + "    AND PURMAST.PUD_DATE  <= "
                    strStoreCommnd = strStoreCommnd + "      (SELECT pod_date FROM post WHERE poc_flag = 'PUP' AND  post.MH_CODE=PURMAST.PUC_MHCODE "
                    strStoreCommnd = strStoreCommnd + "      ) "
                    strStoreCommnd = strStoreCommnd + "    THEN 'Cannot edit GRN Already Posted into FA' "
                    strStoreCommnd = strStoreCommnd + "    ELSE 'Editable' "
                    strStoreCommnd = strStoreCommnd + "  END GRNStatus "
                    strStoreCommnd = strStoreCommnd + "    FROM PURMAST, SUPPLIER "
                    ' Only quotes are doubled. Wildcard characters in POnumber pass through to
                    ' LIKE unchanged.
                    strStoreCommnd = strStoreCommnd + "   WHERE    TRIM (PURMAST.PUC_BILLNO) LIKE '" & POnumber.Trim.Replace("'", "''") & "' "
                    strStoreCommnd = strStoreCommnd + "         AND PURMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "' "
                    strStoreCommnd = strStoreCommnd + "         AND SUPPLIER.SU_CODE = PURMAST.SU_CODE "
                    ' The GROUP BY lists every PURMAST column used in the select list and in the
                    ' CASE subqueries (ST_CODE, PUC_APPROVAL, PUC_APPUSCODE, PUC_CANCEL,
                    ' PUC_MHCODE). Any column added to either one must also be added here, or
                    ' Oracle rejects the statement as not a GROUP BY expression.
                    strStoreCommnd = strStoreCommnd + "   GROUP BY PURMAST.PU_NO, PURMAST.PUD_DATE, SUPPLIER.SUC_NAME, PURMAST.PUC_BILLNO, PURMAST.PUC_SLNO, PURMAST.PUD_BILLDATE, PURMAST.PUN_AMOUNT, PURMAST.PUN_OTHRAMT, PURMAST.PUN_CASHDISCOUNT, PURMAST.PUN_CESS, PURMAST.PUN_TAX, PURMAST.pud_recdate, PURMAST.ST_CODE, PURMAST.PUC_APPROVAL, PURMAST.PUC_APPUSCODE, PURMAST.PUC_CANCEL, PURMAST.PUC_MHCODE"
                    strStoreCommnd = strStoreCommnd + "   ORDER BY PURMAST.PU_NO desc,POD_DATE desc, SUPPLIER.SUC_NAME "
                End If
            ElseIf Type = "PendPO" Then
                If TypeWise = "1" Or TypeWise = "0" Then
                    ' Pending-PO date/item mode: the same shape as the PO branch, but DISTINCT and
                    ' limited to orders with an outstanding quantity on the line for Itcode.
                    strStoreCommnd = " SELECT DISTINCT PORDMAST.PO_NO, "
                    strStoreCommnd = strStoreCommnd + "          to_char(PORDMAST.POD_DATE,'dd/MM/yyyy') POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.POC_SLNO PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "         NVL(PORDMAST.POC_CLOSE,'N')POC_CLOSE, "
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PORDMAST.POD_VALIDUPTO,'dd/MM/yyyy')POD_VALIDUPTO"
                    strStoreCommnd = strStoreCommnd + "    FROM PORDMAST, SUPPLIER, PORDDETL "
                    strStoreCommnd = strStoreCommnd + String.Format("   WHERE     (PORDMAST.POD_DATE >= to_date('{0}','dd/mm/yyyy'))", Fromdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + String.Format("         AND (PORDMAST.POD_DATE <=  to_date('{0}','dd/mm/yyyy'))", Todate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                    strStoreCommnd = strStoreCommnd + "         AND (PORDMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = PORDMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + "         AND PORDMAST.POC_SLNO = PORDDETL.POC_SLNO "
                    strStoreCommnd = strStoreCommnd + "         AND PORDDETL.it_code = '" & Itcode.Trim.Replace("'", "''") & "'"
                    ' Subtracts the supplied quantity, converted to order units, from the ordered
                    ' quantity. Type 'N' or NULL subtracts it directly, 'B' divides it by pack and
                    ' then by strip, and 'P' divides it by strip only. A zero or NULL divisor
                    ' becomes 1. For example, ordered 10 with type 'B', pack 10, strip 10 and
                    ' supplied 500 gives 500/10/10 = 5, and 10 - 5 = 5 > 0, so the line is
                    ' pending. Any other type yields NULL, which fails the > 0 test.
                    strStoreCommnd = strStoreCommnd + "     AND ((PORDDETL.PDN_QTY  - DECODE(NVL(PORDDETL.ITC_PURTYPE,'N'),'N', PORDDETL.PDN_SUPQTY, 'B', PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.PON_PACK,1),0,1,PORDDETL.PON_PACK) / DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P', PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) >0 "
                    ' The free quantity is tested the same way using the free type and
                    ' supplied-free quantity. A NULL pack becomes 0 here but is then mapped to 1
                    ' by DECODE, matching the ordered-quantity test. Because of the OR, either
                    ' quantity still outstanding keeps the line.
                    strStoreCommnd = strStoreCommnd + " OR       (PORDDETL.PDN_FREE -  DECODE(NVL(PORDDETL.ITC_FRETYPE,'N'),'N', PORDDETL.PDN_SUPFRQTY, 'B', PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.PON_PACK,0),0,1,PORDDETL.PON_PACK) / "
                    strStoreCommnd = strStoreCommnd + " DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P', PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) >0) "
                    ' Excludes orders that are cancelled, closed or rejected, and lines that are
                    ' cancelled, with NULL flags counting as 'N'.
                    strStoreCommnd = strStoreCommnd + "         AND  nvl(PORDMAST.POC_CANCEL,'N')='N' and NVL(PORDMAST.POC_CLOSE,'N')='N'  "
                    strStoreCommnd = strStoreCommnd + "         And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
                    strStoreCommnd = strStoreCommnd + "         AND NVL(PORDMAST.POC_REJECTED,'N')='N' "
                    strStoreCommnd = strStoreCommnd + " ORDER BY  po_no desc ,pod_date desc, SUPPLIER.SUC_NAME ASC"
                Else
                    ' Pending-PO lookup by exact PO_NO. It applies the same open-status and
                    ' outstanding-quantity filters but has no item or date filter, so any pending
                    ' line qualifies the order. DISTINCT keeps one row per order.
                    strStoreCommnd = " SELECT DISTINCT PORDMAST.PO_NO, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PORDMAST.POD_DATE,'dd/MM/yyyy')POD_DATE,"
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.POC_SLNO PUC_SLNO, "
                    strStoreCommnd = strStoreCommnd + "         SUPPLIER.SUC_NAME, "
                    strStoreCommnd = strStoreCommnd + "          NVL(PORDMAST.POC_CLOSE,'N')POC_CLOSE, "
                    strStoreCommnd = strStoreCommnd + "         PORDMAST.PON_AMOUNT, "
                    strStoreCommnd = strStoreCommnd + "         to_char(PORDMAST.POD_VALIDUPTO,'dd/MM/yyyy') POD_VALIDUPTO"
                    strStoreCommnd = strStoreCommnd + "    FROM PORDMAST, SUPPLIER,PORDDETL "
                    strStoreCommnd = strStoreCommnd + "   WHERE     (PORDMAST.PO_NO = '" & POnumber.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (PORDMAST.ST_CODE = '" & stcode.Trim.Replace("'", "''") & "') "
                    strStoreCommnd = strStoreCommnd + "         AND (SUPPLIER.SU_CODE = PORDMAST.SU_CODE) "
                    strStoreCommnd = strStoreCommnd + "         And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
                    strStoreCommnd = strStoreCommnd + "         AND  nvl(PORDMAST.POC_CANCEL,'N')='N' and NVL(PORDMAST.POC_CLOSE,'N')='N'  "
                    strStoreCommnd = strStoreCommnd + "         AND NVL(PORDMAST.POC_REJECTED,'N')='N' "
                    strStoreCommnd = strStoreCommnd + "         AND PORDMAST.POC_SLNO = PORDDETL.POC_SLNO "
                    ' This is the same outstanding-quantity test as the date/item mode. A
                    ' maintainer changing one copy must change the other.
                    strStoreCommnd = strStoreCommnd + "     AND ( (PORDDETL.PDN_QTY  - DECODE(NVL(PORDDETL.ITC_PURTYPE,'N'),'N', PORDDETL.PDN_SUPQTY, 'B', PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.PON_PACK,1),0,1,PORDDETL.PON_PACK) / DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P', PORDDETL.PDN_SUPQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) >0 "
                    strStoreCommnd = strStoreCommnd + " OR       (PORDDETL.PDN_FREE -  DECODE(NVL(PORDDETL.ITC_FRETYPE,'N'),'N', PORDDETL.PDN_SUPFRQTY, 'B', PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.PON_PACK,0),0,1,PORDDETL.PON_PACK) / "
                    strStoreCommnd = strStoreCommnd + " DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1, PORDDETL.ITN_STRIP),'P', PORDDETL.PDN_SUPFRQTY/DECODE(NVL(PORDDETL.ITN_STRIP,0),0,1,PORDDETL.ITN_STRIP))) >0 )"
                    strStoreCommnd = strStoreCommnd + " ORDER BY  po_no desc ,pod_date desc, SUPPLIER.SUC_NAME ASC "

                End If
            End If
            ' The chosen statement becomes the command text. If no Type branch matched, this text
            ' is empty.
            _OleDbCommand.CommandText = strStoreCommnd

            ' The Using block closes the reader before the Return, so the reader is already
            ' released when Finally disposes the command and connection.
            Using x As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                ' Load reads every row and builds the columns from the reader's schema, so an
                ' empty result still produces a table with the aliased columns and zero rows.
                objPSTCATEGORYDTOCOL.Load(x) 'fill the datatable from the DataReader
            End Using

            ' Returning from inside Try still runs the Finally block before the caller gets the
            ' table.
            Return objPSTCATEGORYDTOCOL
        Catch ex As Exception
            ' The log entry records the declaring type, the method name, the message and the
            ' current request's RawUrl. Because it reads HttpContext.Current, the method expects
            ' to run within a web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (the call failed) apart from an empty table (no rows
            ' matched).
            Return Nothing
        Finally
            ' Runs on both success and failure and disposes the command and connection fields that
            ' this class shares.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region
End Class
