' Builds and runs one Oracle query that turns advance receipts flagged OPC_CADEPOSIT = 'Y', and
' their refunds, into paired debit and credit lines for one MH_CODE and an inclusive date range.
' Each payment mode adds two legs to a UNION ALL. Receipts debit the cash, card or cheque account
' and credit ADV, and refunds reverse that. Cash receipts and cash refunds are totalled per day,
' while card and cheque legs are kept per receipt or refund serial. An outer query merges lines
' with equal keys and maps the ADV and CASH placeholders to account descriptions. The rows are
' returned in a DataTable, or Nothing after a logged failure.
Option Explicit On
Option Strict On
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreLogic
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class FAInterfaceDAL
#Region "Collection"

#Region "Reports"

    ''' <summary>
    ''' Returns one row per account line with TYP, BILDATE, UNIQUEID, ACCOUNTNAME, REFNO, BNAME,
    ''' INSTRUMENTNO, INSTRUMENTDATE, FRMBIL, TOBIL, DEBIT and CREDIT. Both days are inclusive: rows
    ''' are read from dFromDate at 00:00:00 through dToDate at 23:59:59, so a dToDate earlier than
    ''' dFromDate yields a table with columns but no rows.
    ''' </summary>
    Public  Function GetCautionDepositConsolidated(ByVal dFromDate As DateTime, _
                                               ByVal dToDate As DateTime, ByVal xXmlType As String, ByVal MhCode As String) As DataTable
        Dim AppConfig As New AppSettings
        Dim resultMem As DataTable
        Dim Dlfunc As ClassDbFunctions
        ' The connection and command are created before the Try so that the Finally block can
        ' dispose them whether the query succeeds or throws.
        Dim SqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim strSQlQuery As String = ""
        resultMem = New DataTable
        Dlfunc = New ClassDbFunctions

        Try
            'create connections
            SqlConn.ConnectionString = AppConfig.GetConnectionString
            ' Opened before the query text is built, so a bad connection string or an unreachable
            ' server lands in the Catch and the method returns Nothing without running anything.
            SqlConn.Open()
            sqlCmd.Connection = SqlConn

            ' Nothing becomes an empty string, and each single quote is doubled so the code stays
            ' one Oracle string literal when it is concatenated into the twelve MH_CODE filters
            ' below; for example A'B becomes A''B.
            MhCode = If(MhCode, "").Replace("'", "''")

            ' Every output column except DEBIT and CREDIT comes from a column in the outer GROUP
            ' BY further down, so lines from different branches that agree on all of those columns
            ' collapse into one row with summed amounts.
            strSQlQuery = " SELECT "
            strSQlQuery += "  TYP, "
            strSQlQuery += "  BILDATE, "
            ' Per-receipt and per-refund lines carry their serial. Daily cash lines carry an empty
            ' serial, which Oracle treats as NULL, so they fall back to TYP followed by the day as
            ' eight digits, day first (ADV plus DDMMYYYY, or REF plus DDMMYYYY). The debit and
            ' credit lines of one day therefore share one UNIQUEID.
            strSQlQuery += "  NVL(AR_SLNO,TYP||TO_CHAR(BILDATE,'DDMMYYYY')) UNIQUEID, "
            strSQlQuery += "  ( "
            strSQlQuery += "    CASE "
            ' Only the ADV and CASH placeholders are mapped here. Card and cheque names already
            ' come from the swipe machine map code or the bank's account description, and they
            ' pass through the ELSE unchanged.
            strSQlQuery += "      WHEN ACCTNAME='ADV' "
            strSQlQuery += "      THEN NVL( "
            strSQlQuery += "        ( "
            ' The scalar subquery reads the account description for the TALLYGENSETTINGS row whose
            ' parameter is TALLY_ADVANCE. It must return at most one row; otherwise Oracle raises
            ' an error, the Catch logs it and the method returns Nothing.
            strSQlQuery += "          SELECT "
            strSQlQuery += "            ACC_ACCOUNTS.CACC_DESC "
            strSQlQuery += "          FROM "
            strSQlQuery += "            TALLYGENSETTINGS, "
            strSQlQuery += "            ACC_ACCOUNTS "
            strSQlQuery += "          WHERE "
            ' Because of (+) on ACC_ACCOUNTS, a settings row that points at a missing account
            ' still returns a row with a NULL description, and NVL then yields the literal ADV.
            ' When there is no settings row at all, the same fallback applies.
            strSQlQuery += "            TALLYGENSETTINGS.TSN_ACCOUNTCODE = ACC_ACCOUNTS.NACC_CODE (+) "
            strSQlQuery += "          AND TSC_PARAMID                    ='TALLY_ADVANCE' "
            strSQlQuery += "        ) "
            strSQlQuery += "        ,'ADV') "
            strSQlQuery += "      WHEN ACCTNAME='CASH' "
            strSQlQuery += "      THEN NVL( "
            strSQlQuery += "        ( "
            strSQlQuery += "          SELECT "
            strSQlQuery += "            ACC_ACCOUNTS.CACC_DESC "
            strSQlQuery += "          FROM "
            strSQlQuery += "            TALLYGENSETTINGS, "
            strSQlQuery += "            ACC_ACCOUNTS "
            strSQlQuery += "          WHERE "
            strSQlQuery += "            TALLYGENSETTINGS.TSN_ACCOUNTCODE = ACC_ACCOUNTS.NACC_CODE (+) "
            ' The same lookup as above, keyed on TALLY_CASH, with the literal CASH as the fallback
            ' and the same one-row limit.
            strSQlQuery += "          AND TSC_PARAMID                    ='TALLY_CASH' "
            strSQlQuery += "        ) "
            strSQlQuery += "        ,'CASH') "
            strSQlQuery += "      ELSE ACCTNAME "
            strSQlQuery += "    END) ACCOUNTNAME, "
            ' REFNO is the display bill number of a single receipt or refund. Daily cash lines
            ' leave it empty and give their bill range in FRMBIL and TOBIL instead.
            strSQlQuery += "  BILLNO REFNO, "
            strSQlQuery += "  BNAME, "
            strSQlQuery += "  INSTRUMENTNO, "
            strSQlQuery += "  INSTRUMENTDATE, "
            strSQlQuery += "  FRMBIL, "
            strSQlQuery += "  TOBIL, "
            ' Amounts are summed again here because the outer GROUP BY can merge lines. Several
            ' branch rows with identical keys are reported as one line carrying their total.
            strSQlQuery += "  SUM(DEBITAMT) DEBIT, "
            strSQlQuery += "  SUM(CREDITAMT) CREDIT "
            strSQlQuery += "FROM "
            strSQlQuery += "  ( "
            ' The first branch fixes the column names of the inline view: TYP, BILDATE, DEBITAMT,
            ' CREDITAMT, AR_SLNO, BILLNO, ACCTNAME, BNAME, INSTRUMENTNO, INSTRUMENTDATE, FRMBIL,
            ' TOBIL. Oracle ignores the aliases in later branches, such as DEBIT, CRDAMT, BLDATE
            ' or RFC_SLNO, so each branch must keep this column order.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'ADV' TYP, "
            strSQlQuery += "      TRUNC(ARD_DATE) BILDATE, "
            strSQlQuery += "      SUM(ARN_CASH) DEBITAMT, "
            strSQlQuery += "      0 CREDITAMT , "
            ' Blank text columns are NULL in Oracle, and this branch groups only by
            ' TRUNC(ARD_DATE), so it cannot carry any per-receipt column.
            strSQlQuery += "      '' AR_SLNO, "
            strSQlQuery += "      '' BILLNO, "
            strSQlQuery += "      'CASH' ACCTNAME, "
            strSQlQuery += "      '' BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            ' For a daily cash line, FRMBIL and TOBIL are the lowest and highest display bill
            ' numbers among that day's qualifying cash receipts.
            strSQlQuery += "      MIN(OPADVANCE.OPC_DISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(OPADVANCE.OPC_DISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      OPADVANCE "
            strSQlQuery += "    WHERE "
            ' Only positive cash amounts on uncancelled, flagged advance rows count. A receipt
            ' paid partly in cash and partly by card or cheque appears in both the cash branches
            ' and the card or cheque branches, each with its own amount.
            strSQlQuery += "      ARN_CASH        >0 "
            strSQlQuery += "    AND OPC_CADEPOSIT ='Y' "
            strSQlQuery += "    AND ARC_CANCEL   IS NULL "
            ' The date string from GetDateString is joined with a fixed time, and the mask expects
            ' day, month and year in that order. If either side changes, the other must change
            ' with it. The fixed times make the range cover whole days.
            strSQlQuery += "    AND ARD_DATE      > =TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy HH24:MI:SS' "
            strSQlQuery += "      ) "
            strSQlQuery += "    AND ARD_DATE         <=TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy HH24:MI:SS') "
            strSQlQuery += "    AND OPADVANCE.MH_CODE = '" & MhCode & "' "
            ' Example: three cash receipts of 500, 300 and 200 on one day give one debit of 1000
            ' to CASH here and, from the next branch, one credit of 1000 to ADV, both with the
            ' same FRMBIL and TOBIL.
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      TRUNC(ARD_DATE) "
            strSQlQuery += "    UNION ALL "
            ' This is the credit leg paired with the daily cash debit. It sums ARN_CASH over
            ' the same rows, filtered on ARN_CASH > 0 and grouped by day.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'ADV' TYP, "
            strSQlQuery += "      TRUNC(ARD_DATE) BILDATE, "
            strSQlQuery += "      0 AS DEBIT, "
            strSQlQuery += "      SUM( ARN_CASH) CREDIT , "
            strSQlQuery += "      '' AR_SLNO, "
            strSQlQuery += "      '' BILLNO, "
            ' Labelling this leg ADV instead of CASH keeps it a separate row after the outer GROUP
            ' BY. With the same label, the two legs of a day would merge into one row holding both
            ' amounts.
            strSQlQuery += "      'ADV' ACCTNAME, "
            strSQlQuery += "      '' BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(OPADVANCE.OPC_DISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(OPADVANCE.OPC_DISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      OPADVANCE "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      ARC_CANCEL               IS NULL "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT ='Y' "
            strSQlQuery += "    AND ARN_CASH                >0 "
            strSQlQuery += "    AND ARD_DATE               >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND ARD_DATE <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND MH_CODE   ='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      TRUNC(ARD_DATE) "
            strSQlQuery += "    UNION ALL "
            ' Card receipts give one line per receipt serial and bill. The debit goes to the swipe
            ' machine's map code, or to the literal CARD when that code is NULL, with the bank
            ' description, the card number and the receipt day as instrument details.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'ADV' TYP, "
            strSQlQuery += "      TRUNC(ARD_DATE) BILDATE, "
            strSQlQuery += "      SUM(ARN_CARD) DEBAMT, "
            strSQlQuery += "      0 CRDAMT, "
            strSQlQuery += "      AR_SLNO , "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSQlQuery += "      NVL(SWIPEMACHINES.SWC_MAPCODE,'CARD') ACCTNAME, "
            strSQlQuery += "      BANKMAST.BKC_DESC BNAME, "
            strSQlQuery += "      OPADVANCE.OPC_CARDNO INSTRUMENTNO, "
            strSQlQuery += "      TRUNC(ARD_DATE) INSTRUMENTDATE, "
            strSQlQuery += "      MIN(OPADVANCE.OPC_DISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(OPADVANCE.OPC_DISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      SWIPEMACHINES, "
            strSQlQuery += "      BANKMAST "
            strSQlQuery += "    WHERE "
            ' These are plain inner joins, so a card receipt whose SW_CODE matches no swipe
            ' machine, or whose machine matches no bank, is left out of this leg.
            strSQlQuery += "      OPADVANCE.SW_CODE         = SWIPEMACHINES.SW_CODE "
            strSQlQuery += "    AND SWIPEMACHINES.BKC_CODE  = BANKMAST.BKC_CODE "
            strSQlQuery += "    AND ARC_CANCEL             IS NULL "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT ='Y' "
            strSQlQuery += "    AND ARN_CARD                >0 "
            strSQlQuery += "    AND ARD_DATE               >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND ARD_DATE <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND OPADVANCE.MH_CODE   ='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            ' Because OPC_DISPBILLNO is part of the grouping, FRMBIL and TOBIL in this branch both
            ' equal BILLNO.
            strSQlQuery += "      AR_SLNO, "
            strSQlQuery += "      TRUNC(ARD_DATE), "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO, "
            strSQlQuery += "      SWIPEMACHINES.SWC_MAPCODE, "
            strSQlQuery += "      BANKMAST.BKC_DESC, "
            strSQlQuery += "      OPADVANCE.OPC_CARDNO "
            strSQlQuery += "    UNION ALL "
            ' The credit leg for each card receipt is booked to ADV without bank or instrument
            ' details. It stays a separate row from the debit leg in the outer query but shares
            ' its AR_SLNO and so its UNIQUEID.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'ADV' TYP, "
            strSQlQuery += "      TRUNC(ARD_DATE) BILDATE, "
            strSQlQuery += "      0 AS DEBIT, "
            strSQlQuery += "      SUM( ARN_CARD) CREDIT , "
            strSQlQuery += "      AR_SLNO, "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSQlQuery += "      'ADV' ACCTNAME, "
            strSQlQuery += "      '' BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(OPADVANCE.OPC_DISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(OPADVANCE.OPC_DISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      SWIPEMACHINES, "
            strSQlQuery += "      BANKMAST, "
            strSQlQuery += "      ACC_ACCOUNTS "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      OPADVANCE.SW_CODE         = SWIPEMACHINES.SW_CODE "
            strSQlQuery += "    AND SWIPEMACHINES.BKC_CODE  = BANKMAST.BKC_CODE "
            strSQlQuery += "    AND BANKMAST.BKN_NACCCODE   = ACC_ACCOUNTS.NACC_CODE(+) "
            strSQlQuery += "    AND ARC_CANCEL             IS NULL "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT ='Y' "
            strSQlQuery += "    AND ARN_CARD                >0 "
            strSQlQuery += "    AND ARD_DATE               >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND ARD_DATE <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND OPADVANCE.MH_CODE   ='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      AR_SLNO, "
            strSQlQuery += "      TRUNC(ARD_DATE), "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO, "
            strSQlQuery += "      ACC_ACCOUNTS.CACC_DESC "
            strSQlQuery += "    UNION ALL "
            ' Cheque receipts follow the card pattern. The difference is that the debit account is
            ' the bank's linked account description, falling back to CHEQUE, and the instrument
            ' number and date come from the cheque fields.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'ADV' TYP, "
            strSQlQuery += "      TRUNC(ARD_DATE) BILDATE, "
            strSQlQuery += "      SUM(ARN_CHEQUE) DEBAMT, "
            strSQlQuery += "      0 CRDAMT, "
            strSQlQuery += "      AR_SLNO , "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSQlQuery += "      NVL(ACC_ACCOUNTS.CACC_DESC,'CHEQUE') ACCTNAME, "
            strSQlQuery += "      BANKMAST.BKC_DESC BNAME, "
            strSQlQuery += "      ARC_CHEQUNO INSTRUMENTNO, "
            strSQlQuery += "      ARC_CHEQDATE INSTRUMENTDATE, "
            strSQlQuery += "      MIN(OPADVANCE.OPC_DISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(OPADVANCE.OPC_DISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      BANKMAST, "
            strSQlQuery += "      ACC_ACCOUNTS "
            strSQlQuery += "    WHERE "
            ' Both joins are outer, so a cheque with no bank code, or with a bank that has no
            ' linked account, still appears with a NULL bank name and the CHEQUE fallback name.
            strSQlQuery += "      OPADVANCE.ARC_BANK        = BANKMAST.BKC_CODE(+) "
            strSQlQuery += "    AND BANKMAST.BKN_NACCCODE   = ACC_ACCOUNTS.NACC_CODE(+) "
            strSQlQuery += "    AND ARC_CANCEL             IS NULL "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT ='Y' "
            strSQlQuery += "    AND ARN_CHEQUE              >0 "
            strSQlQuery += "    AND ARD_DATE               >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND ARD_DATE <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND OPADVANCE.MH_CODE   ='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      AR_SLNO, "
            strSQlQuery += "      TRUNC(ARD_DATE), "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO, "
            strSQlQuery += "      ACC_ACCOUNTS.CACC_DESC, "
            strSQlQuery += "      BANKMAST.BKC_DESC, "
            strSQlQuery += "      ARC_CHEQUNO, "
            strSQlQuery += "      ARC_CHEQDATE "
            strSQlQuery += "    UNION ALL "
            ' The credit leg for each cheque receipt is booked to ADV, and it shares its serial
            ' and bill number with the debit leg above.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'ADV' TYP, "
            strSQlQuery += "      TRUNC(ARD_DATE) BILDATE, "
            strSQlQuery += "      0 AS DEBIT, "
            strSQlQuery += "      SUM( ARN_CHEQUE) CREDIT , "
            strSQlQuery += "      AR_SLNO, "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSQlQuery += "      'ADV' ACCTNAME, "
            strSQlQuery += "      '' BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(OPADVANCE.OPC_DISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(OPADVANCE.OPC_DISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      BANKMAST, "
            strSQlQuery += "      ACC_ACCOUNTS "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      OPADVANCE.ARC_BANK        = BANKMAST.BKC_CODE(+) "
            strSQlQuery += "    AND BANKMAST.BKN_NACCCODE   = ACC_ACCOUNTS.NACC_CODE(+) "
            strSQlQuery += "    AND ARC_CANCEL             IS NULL "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT ='Y' "
            strSQlQuery += "    AND ARN_CHEQUE              >0 "
            strSQlQuery += "    AND ARD_DATE               >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND ARD_DATE <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND OPADVANCE.MH_CODE   ='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      AR_SLNO, "
            strSQlQuery += "      TRUNC(ARD_DATE), "
            strSQlQuery += "      OPADVANCE.OPC_DISPBILLNO, "
            strSQlQuery += "      ACC_ACCOUNTS.CACC_DESC "
            strSQlQuery += "    UNION ALL "
            ' The refund branches start here, with TYP REF and dates taken from RFD_DATE. RFC_CACR
            ' decides the credited account: C rows are credited to CASH, R rows to the swipe
            ' machine account and Q rows to the bank's cheque account.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'REF' TYP, "
            strSQlQuery += "      TRUNC(RFD_DATE) BLDATE, "
            ' Refund legs reverse the receipt legs, with ADV debited and the payment account
            ' credited. C refunds are totalled per day like cash receipts, so one day's C refunds
            ' become a single pair of lines.
            strSQlQuery += "      SUM( NVL(RFN_AMT,0) ) DEBAMT , "
            strSQlQuery += "      0 CRDAMT, "
            ' This alias is ignored. The value fills the AR_SLNO position, and as NULL it makes
            ' UNIQUEID fall back to REF plus the day.
            strSQlQuery += "      ''RFC_SLNO, "
            strSQlQuery += "      '' BILLNO, "
            strSQlQuery += "      'ADV' ACCTNAME, "
            strSQlQuery += "      ''BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(REFUNDOPADVANCE.RFC_OPDISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(REFUNDOPADVANCE.RFC_OPDISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      REFUNDOPADVANCE, "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      PATIENT "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            ' Each refund is joined to its advance through AR_SLNO, and the advance is joined to
            ' PATIENT by PT_NO. A refund whose advance or patient row is missing is dropped, and
            ' the OPC_CADEPOSIT flag is read from the advance.
            strSQlQuery += "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT            ='Y' "
            ' A NULL cancel flag counts as not cancelled. Any value other than N excludes the
            ' refund.
            strSQlQuery += "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSQlQuery += "    AND RFD_DATE                          >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFD_DATE              <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFN_AMT                > 0 "
            ' Refund branches filter on the refund's own MH_CODE, while the receipt branches
            ' filter on the advance's.
            strSQlQuery += "    AND REFUNDOPADVANCE.MH_CODE='" & MhCode & "' "
            strSQlQuery += "    AND RFC_CACR               ='C' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      TRUNC(RFD_DATE) "
            strSQlQuery += "    UNION ALL "
            ' The credit leg of the daily C refund is booked to CASH, so it stays a separate row
            ' from the ADV debit leg of the same day.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'REF' TYP, "
            strSQlQuery += "      TRUNC(RFD_DATE) BLDATE, "
            strSQlQuery += "      0 DEBAMT, "
            strSQlQuery += "      SUM( NVL(RFN_AMT,0) ) CRDAMT , "
            strSQlQuery += "      '' RFC_SLNO, "
            strSQlQuery += "      '' BILLNO, "
            strSQlQuery += "      'CASH' ACCTNAME, "
            strSQlQuery += "      ''BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(REFUNDOPADVANCE.RFC_OPDISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(REFUNDOPADVANCE.RFC_OPDISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      REFUNDOPADVANCE, "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      PATIENT "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSQlQuery += "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT            ='Y' "
            strSQlQuery += "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSQlQuery += "    AND RFD_DATE                          >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFD_DATE              <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFN_AMT                > 0 "
            strSQlQuery += "    AND RFC_CACR               = 'C' "
            strSQlQuery += "    AND REFUNDOPADVANCE.MH_CODE='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      TRUNC(RFD_DATE) "
            strSQlQuery += "    UNION ALL "
            ' R and Q refunds are kept per refund serial and bill number, so in these branches
            ' FRMBIL and TOBIL both equal BILLNO.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'REF' TYP, "
            strSQlQuery += "      TRUNC(RFD_DATE) BLDATE, "
            strSQlQuery += "      SUM( NVL(RFN_AMT,0) ) DEBAMT , "
            strSQlQuery += "      0 CRDAMT, "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSQlQuery += "      'ADV' ACCTNAME, "
            strSQlQuery += "      ''BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(REFUNDOPADVANCE.RFC_OPDISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(REFUNDOPADVANCE.RFC_OPDISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      REFUNDOPADVANCE, "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      PATIENT "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSQlQuery += "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT            ='Y' "
            strSQlQuery += "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSQlQuery += "    AND RFD_DATE                          >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFD_DATE              <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFN_AMT                > 0 "
            strSQlQuery += "    AND RFC_CACR               = 'R' "
            strSQlQuery += "    AND REFUNDOPADVANCE.MH_CODE='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      TRUNC(RFD_DATE), "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO "
            strSQlQuery += "    UNION ALL "
            ' The card account is found through the swipe machine stored on the original advance,
            ' not on the refund. The inner joins drop any R refund whose advance has no matching
            ' machine or bank.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'REF' TYP, "
            strSQlQuery += "      TRUNC(RFD_DATE) BLDATE, "
            strSQlQuery += "      0 DEBAMT, "
            strSQlQuery += "      SUM( NVL(RFN_AMT,0) ) CRDAMT , "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSQlQuery += "      NVL(SWIPEMACHINES.SWC_MAPCODE,'CARD') ACCTNAME, "
            strSQlQuery += "      BANKMAST.BKC_DESC BNAME, "
            ' Card refunds take their instrument number and date from the refund's cheque number
            ' and cheque date fields.
            strSQlQuery += "      RFC_CHEQUNO INSTRUMENTNO, "
            strSQlQuery += "      RFC_CHEQDATE INSTRUMENTDATE, "
            strSQlQuery += "      MIN(REFUNDOPADVANCE.RFC_OPDISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(REFUNDOPADVANCE.RFC_OPDISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      REFUNDOPADVANCE, "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      PATIENT, "
            strSQlQuery += "      SWIPEMACHINES, "
            strSQlQuery += "      BANKMAST "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSQlQuery += "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSQlQuery += "    AND OPADVANCE.SW_CODE                  = SWIPEMACHINES.SW_CODE "
            strSQlQuery += "    AND SWIPEMACHINES.BKC_CODE             = BANKMAST.BKC_CODE "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT            ='Y' "
            strSQlQuery += "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSQlQuery += "    AND RFD_DATE                          >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFD_DATE              <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFN_AMT                > 0 "
            strSQlQuery += "    AND RFC_CACR               = 'R' "
            strSQlQuery += "    AND REFUNDOPADVANCE.MH_CODE='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      TRUNC(RFD_DATE), "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO, "
            strSQlQuery += "      SWIPEMACHINES.SWC_MAPCODE, "
            strSQlQuery += "      BANKMAST.BKC_DESC, "
            strSQlQuery += "      RFC_CHEQUNO, "
            strSQlQuery += "      RFC_CHEQDATE "
            strSQlQuery += "    UNION ALL "
            ' The Q debit leg is booked to ADV per refund serial and bill, with the same shape as
            ' the R debit leg.
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'REF' TYP, "
            strSQlQuery += "      TRUNC(RFD_DATE) BLDATE, "
            strSQlQuery += "      SUM( NVL(RFN_AMT,0) ) DEBAMT , "
            strSQlQuery += "      0 CRDAMT, "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSQlQuery += "      'ADV' ACCTNAME, "
            strSQlQuery += "      ''BNAME, "
            strSQlQuery += "      '' INSTRUMENTNO, "
            strSQlQuery += "      NULL INSTRUMENTDATE, "
            strSQlQuery += "      MIN(REFUNDOPADVANCE.RFC_OPDISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(REFUNDOPADVANCE.RFC_OPDISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      REFUNDOPADVANCE, "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      PATIENT "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSQlQuery += "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT            ='Y' "
            strSQlQuery += "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSQlQuery += "    AND RFD_DATE                          >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFD_DATE              <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFN_AMT                > 0 "
            strSQlQuery += "    AND RFC_CACR               = 'Q' "
            strSQlQuery += "    AND REFUNDOPADVANCE.MH_CODE='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      TRUNC(RFD_DATE), "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO "
            strSQlQuery += "    UNION ALL "
            strSQlQuery += "    SELECT "
            strSQlQuery += "      'REF' TYP, "
            strSQlQuery += "      TRUNC(RFD_DATE) BLDATE, "
            strSQlQuery += "      0 DEBAMT, "
            strSQlQuery += "      SUM( NVL(RFN_AMT,0) ) CRDAMT , "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            ' The credit goes to the resolved bank's linked account through the (+) join below, or
            ' to CHEQUE when that bank has none.
            strSQlQuery += "      NVL(ACC_ACCOUNTS.CACC_DESC, 'CHEQUE') ACCTNAME, "
            strSQlQuery += "      BANKMAST.BKC_DESC BNAME, "
            strSQlQuery += "      RFC_CHEQUNO INSTRUMENTNO, "
            strSQlQuery += "      RFC_CHEQDATE INSTRUMENTDATE, "
            strSQlQuery += "      MIN(REFUNDOPADVANCE.RFC_OPDISPBILLNO) FRMBIL, "
            strSQlQuery += "      MAX(REFUNDOPADVANCE.RFC_OPDISPBILLNO) TOBIL "
            strSQlQuery += "    FROM "
            strSQlQuery += "      REFUNDOPADVANCE, "
            strSQlQuery += "      OPADVANCE, "
            strSQlQuery += "      PATIENT, "
            strSQlQuery += "      BANKMAST, "
            strSQlQuery += "      ACC_ACCOUNTS "
            strSQlQuery += "    WHERE "
            strSQlQuery += "      PATIENT.PT_NO             =OPADVANCE.PT_NO "
            strSQlQuery += "    AND REFUNDOPADVANCE.AR_SLNO = OPADVANCE.AR_SLNO "
            strSQlQuery += "    AND "
            strSQlQuery += "      BANKMAST.BKC_CODE = COALESCE( "
            ' The bank is the one whose code matches, else the lowest-coded bank whose
            ' description matches, so each refund yields one line. A refund that matches
            ' neither is left out, because this join has no (+).
            strSQlQuery += "        (SELECT MIN(B2.BKC_CODE) FROM BANKMAST B2 WHERE B2.BKC_CODE = REFUNDOPADVANCE.RFC_BKCCODE), "
            strSQlQuery += "        (SELECT MIN(B3.BKC_CODE) FROM BANKMAST B3 WHERE B3.BKC_DESC = REFUNDOPADVANCE.RFC_BANK) "
            strSQlQuery += "      ) "
            strSQlQuery += "    AND BANKMAST.BKN_NACCCODE              = ACC_ACCOUNTS.NACC_CODE(+) "
            strSQlQuery += "    AND OPADVANCE.OPC_CADEPOSIT            ='Y' "
            strSQlQuery += "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSQlQuery += "    AND RFD_DATE                          >= TO_DATE('" & Dlfunc.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSQlQuery += "      'dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFD_DATE              <= TO_DATE('" & Dlfunc.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSQlQuery += "    AND RFN_AMT                > 0 "
            strSQlQuery += "    AND RFC_CACR               = 'Q' "
            strSQlQuery += "    AND REFUNDOPADVANCE.MH_CODE='" & MhCode & "' "
            strSQlQuery += "    GROUP BY "
            strSQlQuery += "      RFC_SLNO, "
            strSQlQuery += "      TRUNC(RFD_DATE), "
            strSQlQuery += "      REFUNDOPADVANCE.RFC_OPDISPBILLNO, "
            strSQlQuery += "      ACC_ACCOUNTS.CACC_DESC, "
            strSQlQuery += "      BANKMAST.BKC_DESC, "
            strSQlQuery += "      RFC_CHEQUNO, "
            strSQlQuery += "      RFC_CHEQDATE "
            strSQlQuery += "  ) "
            ' The grouping uses the raw ACCTNAME, not the mapped ACCOUNTNAME. Lines are merged
            ' before the ADV and CASH names are looked up, so two raw names that map to the same
            ' description stay separate rows.
            strSQlQuery += "GROUP BY "
            strSQlQuery += "  TYP, "
            strSQlQuery += "  BILDATE, "
            strSQlQuery += "  AR_SLNO, "
            strSQlQuery += "  BILLNO, "
            strSQlQuery += "  ACCTNAME, "
            strSQlQuery += "  BNAME, "
            strSQlQuery += "  INSTRUMENTNO, "
            strSQlQuery += "  INSTRUMENTDATE, "
            strSQlQuery += "  FRMBIL, "
            strSQlQuery += "  TOBIL "
            ' ADV lines come before REF lines. Within each, rows are ordered by serial, and
            ' because Oracle sorts NULLs last in ascending order, the daily cash lines follow the
            ' per-serial lines. Within one serial the latest day comes first.
            strSQlQuery += "ORDER BY "
            strSQlQuery += "  TYP ASC, "
            strSQlQuery += "  AR_SLNO, "
            strSQlQuery += "  BILDATE DESC, "
            ' The debit leg has CREDIT 0 and the credit leg a positive amount, so for equal type,
            ' serial and day the debit row is listed first.
            strSQlQuery += "  SUM(CREDITAMT) ASC "
            sqlCmd.CommandText = strSQlQuery
            ' DataTable.Load builds its columns from the reader's schema, so an empty result still
            ' gives a table with all twelve columns and no rows. The Using block closes the reader
            ' before the connection is closed.
            Using DataReader As OleDbDataReader = sqlCmd.ExecuteReader
                resultMem.Load(DataReader)
            End Using
            SqlConn.Close()
            Return resultMem
        Catch ex As Exception
            ' A failure in any step, from opening the connection to loading rows, is logged
            ' through AppSettings.SaveTextToFile with the method name, message and source. The
            ' exception is not rethrown.
            AppConfig.SaveTextToFile("FAInterfaceDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Callers must check for Nothing to detect a failure, because a period with no data
            ' returns a table with no rows instead.
            Return Nothing
        Finally
            ' This runs on success and failure alike, so the command and the connection are
            ' disposed whichever path was taken, including when Open itself threw.
            sqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

#End Region
#End Region
End Class
