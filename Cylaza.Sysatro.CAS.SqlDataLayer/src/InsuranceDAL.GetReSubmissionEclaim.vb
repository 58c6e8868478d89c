' Lists denied insurance e-claims whose denial record carries save status 'H', for a date range
' and optional insurer and TPA codes, and returns them as a DataTable. The single method builds
' one Oracle-dialect statement (TRUNC, NVL, DECODE, || and the (+) outer join) as eight UNION ALL
' branches over different bill tables. Each branch is tied to ECLAIMDENIAL by a module code and a
' composed bill number. Positional OLE DB parameters are added while the text is appended, in the
' same order as their ? markers, so the text and the parameter collection must grow in step. The
' rows are loaded into a DataTable, and any exception is logged through AppSettings, after which
' the method returns Nothing.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Reflection
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns one row per denied bill with company (the TPA name, which may be null), subgroup
    ''' (the insurance description), patient number, invoice number, truncated invoice date, credit
    ''' amount and remarks. Only invoices dated fdte through tdte inclusive are included. Inscodepas
    ''' and tpa are optional filters, and an empty value or Nothing skips them. On any failure the
    ''' method returns Nothing rather than an empty table, so callers must check for Nothing before
    ''' reading rows.
    ''' </summary>
    Public Function GetReSubmissionEclaim(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Inscodepas As String = "", Optional ByVal tpa As String = "") As DataTable
        ' One settings object supplies both the connection string and the log writer used in the
        ' Catch block.
        Dim appSettingsClass As New AppSettings

        ' The connection and command are created outside the Try so the Finally block can dispose
        ' them on every path, including the Return inside the Catch.
        Dim myConn As New OleDb.OleDbConnection
        Dim myCmd As New OleDb.OleDbCommand
        Dim ds As New DataTable
        ' Sql is declared outside the Try so the Catch block can log the statement text as far as
        ' it was built.
        Dim Sql As String = ""
        Dim cond As String = ""

        Try
            ' The connection is opened before any text is appended, so if opening fails, the Catch
            ' logs an empty Sql string.
            myConn.ConnectionString = appSettingsClass.GetConnectionString()
            myConn.Open()

            myCmd.Connection = myConn

            ' The outer SELECT lists only the seven display columns, so the FSTATUS helper used
            ' for filtering never reaches the returned table.
            Sql = " SELECT company, "
            Sql += "       subgroup, "
            Sql += "       ptno, "
            Sql += "       invno, "
            Sql += "       invdate, "
            Sql += "       amt, "
            Sql += "       remarks "
            ' Each of the eight UNION ALL branches has the same shape: a row-level inner select
            ' joined to ECLAIMDENIAL, then grouped by the seven output columns with a per-group
            ' FSTATUS. This first branch reads OPBILLMAST bills whose denial is not a top-up
            ' claim, using the bill's own INS_SLNO and OPN_CREDIT.
            Sql += "  FROM (  SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            ' SUM(DISTINCT) over values that are only 0 or 1 collapses each group to a flag. A
            ' group with only 0s gives 0, a group with only 1s gives 1, and a mixed group gives
            ' 0+1 = 1. So a group qualifies if any of its denial rows has SAVESTATUS 'H', however
            ' many rows share the key.
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (OPBILLMAST.PT_NO) Ptno, "
            Sql += "                         OPBILLMAST.OP_NO InvNo, "
            ' TRUNC drops the time of day, so the value compares cleanly with the midnight bounds
            ' of the final BETWEEN. For example, a bill stamped 15:30 on tdte becomes midnight of
            ' tdte and still matches.
            Sql += "                         TRUNC (OPBILLMAST.OPD_DATE) Invdate, "
            Sql += "                         OPBILLMAST.OPN_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            ' NVL maps a null SAVESTATUS to 'N', and DECODE turns 'H' into 1 and every other
            ' value, including that 'N', into 0.
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            ' These are comma joins, so each table pairing is constrained only by the WHERE
            ' conditions below, and dropping one of them would multiply rows.
            Sql += "                    FROM patinsurance, "
            Sql += "                         OPBILLMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         eclaimdenial "
            Sql += "                   WHERE OPBILLMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            ' A denial is matched by a composed bill number: the first four characters of the
            ' bill's SLNO followed by the bill number. For example, SLNO 'AB12XY' with number
            ' '345' gives 'AB12345'. Every branch uses the same pattern with its own table's
            ' columns.
            Sql += " And ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
            Sql += "                         AND eclaimdenial.MODULE = 'OPC' "
            ' NVL treats a missing top-up flag as 'N', so denials without a flag fall into this
            ' non-top-up branch and not the top-up one.
            Sql += "                         AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'N' "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            ' (+) marks tpamaster as the outer side of the join. An insurance record with no
            ' matching TP_CODE still yields a row, with a null company, instead of being dropped.
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "

            ' In VB, comparing a String with Nothing treats Nothing as an empty string, so both
            ' tests agree. The filter is added only for a non-empty code, and passing "" or
            ' Nothing both mean all insurers.
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                ' OLE DB binds ? markers by position, not by name, so each AddWithValue must
                ' follow the order of the markers in the text. Every branch adds the insurer value
                ' before the TPA value, and the two dates come last. With both filters set, the
                ' command carries 8 × 2 + 2 = 18 parameters.
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            ' The TPA filter is applied independently of the insurer filter and follows the same
            ' empty-or-Nothing rule.
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            ' This closes the row-level subquery. The optional filters must be appended before
            ' this parenthesis so they restrict denial rows before grouping.
            Sql += ") "
            ' Remarks are part of the grouping key, so one bill with two denials carrying
            ' different comments yields two rows, each with its own FSTATUS flag.
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            ' UNION ALL keeps every branch's rows without a duplicate-removing sort, so each
            ' branch's groups pass through unchanged to the outer filter.
            Sql += "        UNION ALL "
            ' The second branch covers the top-up side of OPBILLMAST bills. Insurance comes from
            ' OPC_COPAYDED_INSSLNO and the amount from OPN_COPAYDED_CREDIT, and only denials
            ' flagged 'Y' are taken. Together with the first branch, this splits OPC denials by
            ' the top-up flag.
            Sql += "                 SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (OPBILLMAST.PT_NO) Ptno, "
            Sql += "                         OPBILLMAST.OP_NO InvNo, "
            Sql += "                         TRUNC (OPBILLMAST.OPD_DATE) Invdate, "
            Sql += "                         OPBILLMAST.OPN_COPAYDED_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         OPBILLMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         eclaimdenial "
            Sql += "                   WHERE OPBILLMAST.OPC_COPAYDED_INSSLNO = PATINSURANCE.INS_SLNO "
            Sql += " AND ECLAIMDENIAL.BILLNO=SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO "
            Sql += "                         AND eclaimdenial.MODULE = 'OPC' "
            Sql += "                         AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'Y' "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            Sql += "        UNION ALL "
            ' The third branch covers DISBILLMAST bills with non-top-up IPC denials. Here the
            ' insurance record is reached through IPADMISS, which is joined to the bill by
            ' DMC_SLNO, so a bill needs a matching IPADMISS row to appear.
            Sql += "          SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (DISBILLMAST.PT_NO) Ptno, "
            Sql += "                         DISBILLMAST.DM_NO InvNo, "
            Sql += "                         TRUNC (DISBILLMAST.DMD_DATE) Invdate, "
            Sql += "                         DISBILLMAST.DMN_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         DISBILLMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         Eclaimdenial,IPADMISS "
            Sql += "               WHERE     IPADMISS.INS_SLNO = PATINSURANCE.INS_SLNO "
            Sql += "                         AND DisBILLMAST.DMC_SLNO = IPADMISS.DMC_SLNO "
            Sql += " AND ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
            Sql += "                         AND eclaimdenial.MODULE = 'IPC' "
            Sql += "                         AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'N' "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            Sql += "        UNION ALL "
            ' The fourth branch covers top-up IPC denials. Insurance is taken directly from the
            ' bill's DMC_COPAYDED_INSSLNO and the amount from DMN_COPAYDED_CREDIT, without going
            ' through IPADMISS.
            Sql += "          SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (DISBILLMAST.PT_NO) Ptno, "
            Sql += "                         DISBILLMAST.DM_NO InvNo, "
            Sql += "                         TRUNC (DISBILLMAST.DMD_DATE) Invdate, "
            Sql += "                         DISBILLMAST.DMN_COPAYDED_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         DISBILLMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         Eclaimdenial "
            Sql += "               WHERE      DISBILLMAST.DMC_COPAYDED_INSSLNO = PATINSURANCE.INS_SLNO "
            Sql += "AND ECLAIMDENIAL.BILLNO=SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO "
            Sql += "                         AND eclaimdenial.MODULE = 'IPC' "
            Sql += "                         AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'Y' "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            Sql += "        UNION ALL "
            ' The fifth branch covers BILLMAST bills under module 'BIL'. It has no ECC_TOPUPCLAIM
            ' condition, so top-up and non-top-up denials both count, and the amount is BMN_CREDIT
            ' in either case.
            Sql += "          SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (BILLMAST.PT_NO) Ptno, "
            Sql += "                         BILLMAST.BM_NO InvNo, "
            Sql += "                         TRUNC (BILLMAST.BMD_DATE) Invdate, "
            Sql += "                         BILLMAST.BMN_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         billmast, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         eclaimdenial "
            Sql += "                   WHERE     BILLMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            Sql += "                         AND ECLAIMDENIAL.MODULE = 'BIL' "
            Sql += "AND ECLAIMDENIAL.BILLNO=SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            Sql += "        UNION ALL "
            ' The sixth and seventh branches split PBILLMAST denials under module 'PBL' by the
            ' top-up flag, as the OPC pair does. 'N' uses INS_SLNO with BMN_CREDIT, and 'Y' uses
            ' BMC_COPAYDED_INSSLNO with BMN_COPAYDED_CREDIT.
            Sql += "          SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (PBILLMAST.PT_NO) Ptno, "
            Sql += "                         PBILLMAST.BM_NO InvNo, "
            Sql += "                         TRUNC (PBILLMAST.BMD_DATE) Invdate, "
            Sql += "                         PBILLMAST.BMN_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         PBILLMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         eclaimdenial "
            Sql += "                   WHERE     PBILLMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            Sql += "                         AND ECLAIMDENIAL.MODULE = 'PBL' "
            Sql += "                         AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'N' "
            Sql += " AND ECLAIMDENIAL.BILLNO=SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            Sql += "        UNION ALL "
            Sql += "          SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (PBILLMAST.PT_NO) Ptno, "
            Sql += "                         PBILLMAST.BM_NO InvNo, "
            Sql += "                         TRUNC (PBILLMAST.BMD_DATE) Invdate, "
            Sql += "                         PBILLMAST.BMN_COPAYDED_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         PBILLMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         eclaimdenial "
            Sql += "                   WHERE     PBILLMAST.BMC_COPAYDED_INSSLNO = PATINSURANCE.INS_SLNO "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            Sql += "                         AND ECLAIMDENIAL.MODULE = 'PBL' "
            Sql += "                         AND NVL (ECLAIMDENIAL.ECC_TOPUPCLAIM, 'N') = 'Y' "
            Sql += " AND ECLAIMDENIAL.BILLNO=SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks "
            Sql += "        UNION ALL "
            ' The last branch covers RECEIPTMAST under module 'OPR'. It has no top-up condition
            ' and uses the receipt's RPN_CREDIT as the amount.
            Sql += "          SELECT company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            Sql += "                 remarks, "
            Sql += "                 SUM (DISTINCT FSTATUS) FSTATUS "
            Sql += "            FROM (SELECT (Tpamaster.TPA_Name) company, "
            Sql += "                         (INSURANCEMASTER.INC_DESC) subgroup, "
            Sql += "                         (RECEIPTMAST.PT_NO) Ptno, "
            Sql += "                         RECEIPTMAST.RP_NO InvNo, "
            Sql += "                         TRUNC (RECEIPTMAST.RPD_DATE) Invdate, "
            Sql += "                         RECEIPTMAST.RPN_CREDIT Amt, "
            Sql += "                         ECLAIMDENIAL.ECLAIMCOMMENT remarks, "
            Sql += "                         DECODE (NVL (Eclaimdenial.SAVESTATUS, 'N'), 'H', 1, 0) "
            Sql += "                            FSTATUS "
            Sql += "                    FROM patinsurance, "
            Sql += "                         RECEIPTMAST, "
            Sql += "                         insurancemaster, "
            Sql += "                         tpamaster, "
            Sql += "                         eclaimdenial "
            Sql += "                   WHERE     RECEIPTMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            Sql += "                         AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            Sql += "                         AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            Sql += "                         AND ECLAIMDENIAL.MODULE = 'OPR' "
            ' The mixed-case ReceiptMAST resolves to the same table as RECEIPTMAST because Oracle
            ' folds unquoted identifiers to upper case.
            Sql += " AND ECLAIMDENIAL.BILLNO=SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO "
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                Sql += "       AND PATINSURANCE.IN_CODE = ?"
                myCmd.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                Sql += "       AND PATINSURANCE.TP_CODE = ?"
                myCmd.Parameters.AddWithValue("?", tpa)
            End If
            Sql += ") "
            Sql += "        GROUP BY company, "
            Sql += "                 subgroup, "
            Sql += "                 ptno, "
            Sql += "                 invno, "
            Sql += "                 invdate, "
            Sql += "                 amt, "
            ' The extra parenthesis closes the derived table that wraps all eight branches, so the
            ' WHERE below filters the union as a whole.
            Sql += "                 remarks) "
            ' Both conditions apply after grouping. Fstatus = 1 keeps only groups with at least
            ' one 'H' denial, and one date range covers every branch at once. BETWEEN is
            ' inclusive, so passing the same day as fdte and tdte returns that single day.
            Sql += " WHERE Fstatus = 1 AND invdate BETWEEN ? AND ? "
            ' These two values must be added after all branch filters because their markers are
            ' the last two in the text. .Date strips any time from the arguments to match the
            ' truncated invdate. For example, tdte at 18:00 becomes midnight of that day, which
            ' still equals a bill truncated to the same date.
            myCmd.Parameters.AddWithValue("?", fdte.Date)
            myCmd.Parameters.AddWithValue("?", tdte.Date)
            ' The text is assigned once, after every parameter has been added, because the markers
            ' and the collection are built together above.
            myCmd.CommandText = Sql
            ' The Using block closes the reader before the connection is closed on the next lines.
            Using dr As OleDb.OleDbDataReader = myCmd.ExecuteReader()
                ' DataTable.Load creates the columns from the reader's schema, so the column names
                ' and types are whatever the provider reports for the outer select list.
                ds.Load(dr)
            End Using
            ' The connection is closed explicitly on success; on failure, the Dispose in Finally
            ' releases it instead.
            myConn.Close()
            Return ds
        Catch ex As Exception
            ' The log entry records the declaring type and method name, the exception message and
            ' the current web request's raw URL, and passes the exception object to the writer as
            ' well.
            appSettingsClass.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " " & ", Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A second entry logs the SQL text built up to the failure, which shows which optional
            ' filters were appended. Parameter values are not written.
            appSettingsClass.SaveTextToFile(Sql, Nothing, "", "")
            ' The exception is not rethrown, so the caller sees only a Nothing result and no error
            ' details.
            Return Nothing
        Finally
            ' Finally runs after either Return statement, so the command and connection are
            ' disposed whether the query succeeded or failed.
            myCmd.Dispose()
            myConn.Dispose()
        End Try
    End Function

End Class
