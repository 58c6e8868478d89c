' Builds a single Oracle query through OleDb that lists outpatient advance receipts and advance
' refunds between two dates for one MH_CODE, as balanced debit and credit lines per account. Eight
' sub-selects are joined by UNION ALL. Four come from OPADVANCE: cash, card and cheque debits,
' plus a credit to the advance account. Four come from REFUNDOPADVANCE: a debit to the advance
' account, then a credit to cash, card or cheque chosen by RFC_CACR. The outer select renames the
' 'ADV' and 'CASH' accounts from TALLYGENSETTINGS, regroups and sums. One positional parameter per
' placeholder carries the same MhCode, and a failure is logged and yields Nothing.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Reflection
Imports System.Web
Imports System.Xml
Imports System.Security.Cryptography
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core.DbaseHelper
Imports FentaVo.Sysatro.CAS.Core.FAInterface
Imports FentaVo.Sysatro.CAS.Core.SmsSetup

Partial Public Class FAInterfaceDAL

#Region "All Generated code"

    ''' <summary>
    ''' Returns one row per voucher, account and instrument, with summed DEBIT and CREDIT columns,
    ''' or Nothing if anything throws. Callers must therefore tell Nothing apart from an empty
    ''' table. The query text is assembled in full first, and the parameter count is derived from
    ''' that text at the end, so the text must be final before binding.
    ''' </summary>
    Function GetAdvanceReceipts(dFromDate As Date, dToDate As Date, xXmlType As String, MhCode As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim objCdf As New ClassDbFunctions
        Dim objosql As OleDbCommand
        Dim con As New OleDb.OleDbConnection
        objosql = New OleDbCommand
        Dim strSql As String = ""
        Try
            ' The connection string comes from AppSettings on every call. The connection is opened
            ' before the query is built, so it stays open for the whole assembly, and the Finally
            ' block releases it.
            con.ConnectionString = ObjAppSettings.GetConnectionString
            con.Open()
            objosql.Connection = con

            ' The outer select reads the union below. UNIQUEID carries AR_SLNO for receipts and
            ' RFC_SLNO for refunds, because union columns take their names from the first branch.
            strSql = " SELECT "
            strSql &= "  TYP, "
            strSql &= "  BILDATE, "
            strSql &= "  AR_SLNO UNIQUEID, "
            ' Only the literal account names 'ADV' and 'CASH' are remapped, to the account
            ' description configured under TALLY_ADVANCE or TALLY_CASH. Each subquery must return
            ' at most one row or Oracle raises an error. If it returns no row or a NULL
            ' description, NVL keeps the literal name. Every other ACCTNAME passes through
            ' unchanged.
            strSql &= "  ( "
            strSql &= "    CASE "
            strSql &= "      WHEN ACCTNAME='ADV' "
            strSql &= "      THEN NVL( "
            strSql &= "        ( "
            strSql &= "          SELECT "
            strSql &= "            ACC_ACCOUNTS.CACC_DESC "
            strSql &= "          FROM "
            strSql &= "            TALLYGENSETTINGS, "
            strSql &= "            ACC_ACCOUNTS "
            strSql &= "          WHERE "
            ' The (+) makes ACC_ACCOUNTS the optional side, so a setting whose account code has no
            ' account still gives a row with a NULL description, which NVL then replaces.
            strSql &= "            TALLYGENSETTINGS.TSN_ACCOUNTCODE = ACC_ACCOUNTS.NACC_CODE (+) "
            strSql &= "          AND TSC_PARAMID                    ='TALLY_ADVANCE' "
            strSql &= "        ) "
            strSql &= "        ,'ADV') "
            strSql &= "      WHEN ACCTNAME='CASH' "
            strSql &= "      THEN NVL( "
            strSql &= "        ( "
            strSql &= "          SELECT "
            strSql &= "            ACC_ACCOUNTS.CACC_DESC "
            strSql &= "          FROM "
            strSql &= "            TALLYGENSETTINGS, "
            strSql &= "            ACC_ACCOUNTS "
            strSql &= "          WHERE "
            strSql &= "            TALLYGENSETTINGS.TSN_ACCOUNTCODE = ACC_ACCOUNTS.NACC_CODE (+) "
            strSql &= "          AND TSC_PARAMID                    ='TALLY_CASH' "
            strSql &= "        ) "
            strSql &= "        ,'CASH') "
            strSql &= "      ELSE ACCTNAME "
            strSql &= "    END) ACCOUNTNAME, "
            strSql &= "  BILLNO REFNO, "
            strSql &= "  BNAME, "
            strSql &= "  INSTRUMENTNO, "
            strSql &= "  INSTRUMENTDATE, "
            strSql &= "  PATIENTID, "
            strSql &= "  PATIENTNAME, "
            strSql &= "  CUSTOMERNAME, "
            strSql &= "  SWIPEMACHINENAME, "
            ' Summing here merges branch rows that agree on every grouped column. For example, two
            ' rows for the same voucher and account with debits of 100 and 50 come out as one line
            ' with DEBIT 150.
            strSql &= "  SUM(DEBAMT) DEBIT, "
            strSql &= "  SUM(CRDAMT) CREDIT "
            strSql &= "FROM "
            ' The branches are combined by position, not by name. Each one must keep the same
            ' fourteen columns in the same order as this first branch, or amounts and names will
            ' land in the wrong columns.
            strSql &= "  ( "
            ' Cash receipt branch: debits the CASH account with the cash part of each uncancelled,
            ' non-deposit receipt. The ARN_CASH > 0 filter stops a receipt paid wholly by card or
            ' cheque from producing a zero cash line.
            strSql &= "    SELECT "
            strSql &= "      'ADV' TYP, "
            strSql &= "      SUM(ARN_CASH) DEBAMT, "
            strSql &= "      0 CRDAMT, "
            strSql &= "      AR_SLNO , "
            strSql &= "      TRUNC(ARD_DATE) BILDATE, "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSql &= "      'CASH' ACCTNAME, "
            strSql &= "      ''BNAME, "
            strSql &= "      '' INSTRUMENTNO, "
            strSql &= "      NULL INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO PATIENTID, "
            strSql &= "      PATIENT.PTC_PTNAME PATIENTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      '' SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      OPADVANCE, "
            strSql &= "      PATIENT "
            strSql &= "    WHERE "
            ' Receipts count only when ARC_CANCEL is NULL. Refund branches instead treat a NULL
            ' cancel flag as 'N'.
            strSql &= "      ARC_CANCEL               IS NULL "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT ='N' "
            strSql &= "    AND ARN_CASH                >0 "
            ' The range runs from 00:00:00 on the from date to 23:59:59 on the to date. Equal from
            ' and to dates therefore cover that whole day. The date text is requested as
            ' dd/MM/yyyy so that it matches the TO_DATE mask, and the two must change together.
            strSql &= "    AND ARD_DATE               >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND ARD_DATE <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' This is the first of the eight ? placeholders. Each branch has exactly one, and all
            ' of them are bound to the same MhCode at the end.
            strSql &= "    AND MH_CODE   =? "
            strSql &= "    AND OPADVANCE.PT_NO = PATIENT.PT_NO "
            strSql &= "    GROUP BY "
            strSql &= "      AR_SLNO, "
            strSql &= "      TRUNC(ARD_DATE), "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME "
            strSql &= "    UNION ALL "
            ' Card receipt branch: the account is the swipe machine's map code, or 'CARD' if that
            ' is NULL. The card number becomes the instrument number and the receipt day becomes
            ' the instrument date.
            strSql &= "    SELECT "
            strSql &= "      'ADV' TYP, "
            strSql &= "      SUM(ARN_CARD) DEBAMT, "
            strSql &= "      0 CRDAMT, "
            strSql &= "      AR_SLNO , "
            strSql &= "      TRUNC(ARD_DATE) BILDATE, "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSql &= "      NVL(SWIPEMACHINES.SWC_MAPCODE,'CARD') ACCTNAME, "
            strSql &= "      BANKMAST.BKC_DESC BNAME, "
            strSql &= "      OPADVANCE.OPC_CARDNO INSTRUMENTNO, "
            strSql &= "      TRUNC(ARD_DATE) INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      SWIPEMACHINES.SWC_DESC SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      OPADVANCE, "
            strSql &= "      SWIPEMACHINES, "
            strSql &= "      BANKMAST, "
            strSql &= "      PATIENT "
            strSql &= "    WHERE "
            ' These are plain inner joins. A card receipt whose SW_CODE matches no swipe machine,
            ' or whose machine matches no bank, drops out of this branch.
            strSql &= "      OPADVANCE.SW_CODE         = SWIPEMACHINES.SW_CODE "
            strSql &= "    AND SWIPEMACHINES.BKC_CODE  = BANKMAST.BKC_CODE "
            strSql &= "    AND ARC_CANCEL             IS NULL "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT ='N' "
            strSql &= "    AND ARN_CARD                >0 "
            strSql &= "    AND ARD_DATE               >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND ARD_DATE <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND OPADVANCE.MH_CODE   =? "
            strSql &= "    AND OPADVANCE.PT_NO = PATIENT.PT_NO "
            strSql &= "    GROUP BY "
            strSql &= "      AR_SLNO, "
            strSql &= "      TRUNC(ARD_DATE), "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO, "
            strSql &= "      SWIPEMACHINES.SWC_MAPCODE, "
            strSql &= "      BANKMAST.BKC_DESC, "
            strSql &= "      OPADVANCE.OPC_CARDNO, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      SWIPEMACHINES.SWC_DESC "
            strSql &= "    UNION ALL "
            ' Cheque receipt branch: the account is the description of the bank's linked ledger
            ' account, or 'CHEQUE' when there is none. The instrument columns come from the cheque
            ' number and cheque date.
            strSql &= "    SELECT "
            strSql &= "      'ADV' TYP, "
            strSql &= "      SUM(ARN_CHEQUE) DEBAMT, "
            strSql &= "      0 CRDAMT, "
            strSql &= "      AR_SLNO , "
            strSql &= "      TRUNC(ARD_DATE) BILDATE, "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSql &= "      NVL(ACC_ACCOUNTS.CACC_DESC,'CHEQUE') ACCTNAME, "
            strSql &= "      BANKMAST.BKC_DESC BNAME, "
            strSql &= "      ARC_CHEQUNO INSTRUMENTNO, "
            strSql &= "      ARC_CHEQDATE INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      '' SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      OPADVANCE, "
            strSql &= "      BANKMAST, "
            strSql &= "      ACC_ACCOUNTS, "
            strSql &= "      PATIENT "
            strSql &= "    WHERE "
            ' Both joins are outer (+), so a cheque receipt with no bank, or a bank with no ledger
            ' account, is still listed with 'CHEQUE' as its account.
            strSql &= "      OPADVANCE.ARC_BANK        = BANKMAST.BKC_CODE(+) "
            strSql &= "    AND BANKMAST.BKN_NACCCODE   = ACC_ACCOUNTS.NACC_CODE(+) "
            strSql &= "    AND ARC_CANCEL             IS NULL "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT ='N' "
            strSql &= "    AND ARN_CHEQUE              >0 "
            strSql &= "    AND ARD_DATE               >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND ARD_DATE <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND OPADVANCE.MH_CODE   =? "
            strSql &= "    AND OPADVANCE.PT_NO = PATIENT.PT_NO "
            strSql &= "    GROUP BY "
            strSql &= "      AR_SLNO, "
            strSql &= "      TRUNC(ARD_DATE), "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO, "
            strSql &= "      ACC_ACCOUNTS.CACC_DESC, "
            strSql &= "      BANKMAST.BKC_DESC, "
            strSql &= "      ARC_CHEQUNO, "
            strSql &= "      ARC_CHEQDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME "
            strSql &= "    UNION ALL "
            ' Advance credit branch: credits the advance account with each receipt's summed
            ' ARN_AMOUNT, balancing the payment-mode debits above. It has no amount > 0 filter.
            ' The aliases DEBIT and AMT are ignored, because by position they fill DEBAMT and
            ' CRDAMT.
            strSql &= "    SELECT "
            strSql &= "      'ADV' TYP, "
            strSql &= "      0 AS DEBIT, "
            strSql &= "      SUM( ARN_AMOUNT) AMT , "
            strSql &= "      AR_SLNO , "
            strSql &= "      TRUNC(ARD_DATE) BILDATE, "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO BILLNO, "
            strSql &= "      'ADV' ACCTNAME, "
            strSql &= "      '' BNAME, "
            strSql &= "      '' INSTRUMENTNO, "
            strSql &= "      NULL INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      '' SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      OPADVANCE, "
            strSql &= "      PATIENT "
            strSql &= "    WHERE "
            strSql &= "      ARC_CANCEL               IS NULL "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT ='N' "
            strSql &= "    AND ARD_DATE               >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND ARD_DATE <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND MH_CODE   =? "
            strSql &= "    AND OPADVANCE.PT_NO = PATIENT.PT_NO "
            strSql &= "    GROUP BY "
            strSql &= "      AR_SLNO, "
            strSql &= "      TRUNC(ARD_DATE), "
            strSql &= "      OPADVANCE.OPC_DISPBILLNO, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME "
            ''REFUND START
            strSql &= "    UNION ALL "
            ' Refund debit branch: every uncancelled refund debits the advance account with its
            ' amount, whatever its mode. The three branches below add the matching credit. A
            ' refund whose RFC_CACR is none of 'C', 'R' or 'Q' gets only this debit line.
            strSql &= "    SELECT "
            strSql &= "      'REF' TYP, "
            strSql &= "      SUM( NVL(RFN_AMT,0) ) DEBAMT , "
            strSql &= "      0 CRDAMT, "
            strSql &= "      RFC_SLNO, "
            ' The BLDATE alias is ignored and the value lands under BILDATE by position. Likewise
            ' RFC_SLNO fills the AR_SLNO column.
            strSql &= "      TRUNC(RFD_DATE) BLDATE, "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSql &= "      'ADV' ACCTNAME, "
            strSql &= "      ''BNAME, "
            strSql &= "      '' INSTRUMENTNO, "
            strSql &= "      NULL INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      '' SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      REFUNDOPADVANCE, "
            strSql &= "      OPADVANCE, "
            strSql &= "      PATIENT "
            strSql &= "    WHERE "
            strSql &= "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSql &= "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT            ='N' "
            ' A refund counts unless RFC_CANCEL holds something other than 'N'. A NULL flag counts
            ' as not cancelled.
            strSql &= "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSql &= "    AND RFD_DATE                          >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFD_DATE              <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFN_AMT                > 0 "
            strSql &= "    AND REFUNDOPADVANCE.MH_CODE=? "
            strSql &= "    GROUP BY "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE), "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME "
            'CASH
            strSql &= "    UNION ALL "
            ' Cash refund branch: RFC_CACR = 'C' credits the CASH account, which the outer CASE
            ' may rename to the configured cash account.
            strSql &= "    SELECT "
            strSql &= "      'REF' TYP, "
            strSql &= "      0 DEBAMT, "
            strSql &= "      SUM( NVL(RFN_AMT,0) ) CRDAMT , "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE) BLDATE, "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSql &= "      'CASH' ACCTNAME, "
            strSql &= "      ''BNAME, "
            strSql &= "      '' INSTRUMENTNO, "
            strSql &= "      NULL INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      '' SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      REFUNDOPADVANCE, "
            strSql &= "      OPADVANCE, "
            strSql &= "      PATIENT "
            strSql &= "    WHERE "
            strSql &= "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSql &= "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT            ='N' "
            strSql &= "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSql &= "    AND RFD_DATE                          >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFD_DATE              <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFN_AMT                > 0 "
            strSql &= "    AND RFC_CACR               = 'C' "
            strSql &= "    AND REFUNDOPADVANCE.MH_CODE=? "
            strSql &= "    GROUP BY "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE), "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME "
            'CARD
            strSql &= "    UNION ALL "
            ' Card refund branch: RFC_CACR = 'R' credits the swipe machine's map code, or 'CARD'.
            ' The machine is found through the original receipt's SW_CODE, with inner joins, so a
            ' card refund whose receipt has no matching machine or bank is left out.
            strSql &= "    SELECT "
            strSql &= "      'REF' TYP, "
            strSql &= "      0 DEBAMT, "
            strSql &= "      SUM( NVL(RFN_AMT,0) ) CRDAMT , "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE) BLDATE, "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSql &= "      NVL(SWIPEMACHINES.SWC_MAPCODE,'CARD') ACCTNAME, "
            strSql &= "      BANKMAST.BKC_DESC BNAME, "
            ' Card refunds take their instrument number and date from the refund's cheque columns,
            ' because this table has no separate card fields.
            strSql &= "      RFC_CHEQUNO INSTRUMENTNO, "
            strSql &= "      RFC_CHEQDATE INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      SWIPEMACHINES.SWC_DESC SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      REFUNDOPADVANCE, "
            strSql &= "      OPADVANCE, "
            strSql &= "      PATIENT, "
            strSql &= "      SWIPEMACHINES, "
            strSql &= "      BANKMAST "
            strSql &= "    WHERE "
            strSql &= "      PATIENT.PT_NO                        =OPADVANCE.PT_NO "
            strSql &= "    AND REFUNDOPADVANCE.AR_SLNO            = OPADVANCE.AR_SLNO "
            strSql &= "    AND OPADVANCE.SW_CODE                  = SWIPEMACHINES.SW_CODE "
            strSql &= "    AND SWIPEMACHINES.BKC_CODE             = BANKMAST.BKC_CODE "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT            ='N' "
            strSql &= "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSql &= "    AND RFD_DATE                          >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFD_DATE              <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFN_AMT                > 0 "
            strSql &= "    AND RFC_CACR               = 'R' "
            strSql &= "    AND REFUNDOPADVANCE.MH_CODE=? "
            strSql &= "    GROUP BY "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE), "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO, "
            strSql &= "      SWIPEMACHINES.SWC_MAPCODE, "
            strSql &= "      BANKMAST.BKC_DESC, "
            strSql &= "      RFC_CHEQUNO, "
            strSql &= "      RFC_CHEQDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      SWIPEMACHINES.SWC_DESC "
            'CHEQUE
            strSql &= "    UNION ALL "
            ' Cheque refund branch: RFC_CACR = 'Q' credits the ledger account linked to the
            ' refund's bank, or 'CHEQUE' if the bank has none.
            strSql &= "    SELECT "
            strSql &= "      'REF' TYP, "
            strSql &= "      0 DEBAMT, "
            strSql &= "      SUM( NVL(RFN_AMT,0) ) CRDAMT , "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE) BLDATE, "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO BILLNO, "
            strSql &= "      NVL(ACC_ACCOUNTS.CACC_DESC, 'CHEQUE') ACCTNAME, "
            strSql &= "      BANKMAST.BKC_DESC BNAME, "
            strSql &= "      RFC_CHEQUNO INSTRUMENTNO, "
            strSql &= "      RFC_CHEQDATE INSTRUMENTDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME, "
            strSql &= "      '' CUSTOMERNAME, "
            strSql &= "      '' SWIPEMACHINENAME "
            strSql &= "    FROM "
            strSql &= "      REFUNDOPADVANCE, "
            strSql &= "      OPADVANCE, "
            strSql &= "      PATIENT, "
            strSql &= "      BANKMAST, "
            strSql &= "      ACC_ACCOUNTS "
            strSql &= "    WHERE "
            strSql &= "      PATIENT.PT_NO             =OPADVANCE.PT_NO "
            strSql &= "    AND REFUNDOPADVANCE.AR_SLNO = OPADVANCE.AR_SLNO "
            strSql &= "    AND "
            strSql &= "      BANKMAST.BKC_CODE = COALESCE( "
            ' The bank is the one whose code matches, else the lowest-coded bank whose
            ' description matches, so each refund yields one line. A cheque refund that
            ' matches no bank does not appear.
            strSql &= "        (SELECT MIN(B2.BKC_CODE) FROM BANKMAST B2 WHERE B2.BKC_CODE = REFUNDOPADVANCE.RFC_BKCCODE), "
            strSql &= "        (SELECT MIN(B3.BKC_CODE) FROM BANKMAST B3 WHERE B3.BKC_DESC = REFUNDOPADVANCE.RFC_BANK) "
            strSql &= "      ) "
            ' The join to ACC_ACCOUNTS is outer. A matched bank without a ledger account still
            ' gives a line, with 'CHEQUE' as its account.
            strSql &= "    AND BANKMAST.BKN_NACCCODE              = ACC_ACCOUNTS.NACC_CODE(+) "
            strSql &= "    AND OPADVANCE.OPC_CADEPOSIT            ='N' "
            strSql &= "    AND NVL(REFUNDOPADVANCE.RFC_CANCEL,'N')='N' "
            strSql &= "    AND RFD_DATE                          >= TO_DATE('" & objCdf.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            strSql &= "      'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFD_DATE              <= TO_DATE('" & objCdf.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strSql &= "    AND RFN_AMT                > 0 "
            strSql &= "    AND RFC_CACR               = 'Q' "
            strSql &= "    AND REFUNDOPADVANCE.MH_CODE=? "
            strSql &= "    GROUP BY "
            strSql &= "      RFC_SLNO, "
            strSql &= "      TRUNC(RFD_DATE), "
            strSql &= "      REFUNDOPADVANCE.RFC_OPDISPBILLNO, "
            strSql &= "      ACC_ACCOUNTS.CACC_DESC, "
            strSql &= "      BANKMAST.BKC_DESC, "
            strSql &= "      RFC_CHEQUNO, "
            strSql &= "      RFC_CHEQDATE, "
            strSql &= "      OPADVANCE.PT_NO, "
            strSql &= "      PATIENT.PTC_PTNAME "
            strSql &= "  ) "
            ' The outer grouping lists every non-summed column of the outer select. A row whose
            ' INSTRUMENTDATE or name column is NULL still groups, because Oracle groups NULLs
            ' together.
            strSql &= "GROUP BY "
            strSql &= "  TYP, "
            strSql &= "  BILDATE, "
            strSql &= "  AR_SLNO, "
            strSql &= "  ACCTNAME, "
            strSql &= "  BILLNO, "
            strSql &= "  BNAME, "
            strSql &= "  INSTRUMENTNO, "
            strSql &= "  INSTRUMENTDATE, "
            strSql &= "  PATIENTID, "
            strSql &= "  PATIENTNAME, "
            strSql &= "  CUSTOMERNAME, "
            strSql &= "  SWIPEMACHINENAME "
            ' 'ADV' sorts before 'REF', so all receipts come before all refunds. Within a voucher,
            ' SUM(CRDAMT) ASC puts lines with zero credit first. A cash receipt of 500, for
            ' example, lists its cash debit before its advance credit of 500, and the account name
            ' breaks ties.
            strSql &= "ORDER BY "
            strSql &= "  TYP ASC, "
            strSql &= "  AR_SLNO , "
            strSql &= "  SUM(CRDAMT) ASC, "
            strSql &= "  ACCTNAME ASC "
            objosql.CommandText = strSql
            ' Splitting on ? gives one more piece than there are placeholders: eight ? give nine
            ' pieces, so the loop runs 1 to 8. Any ? added to the text, even inside a literal,
            ' changes the count.
            For i As Integer = 1 To strSql.Split("?"c).Length - 1
                ' OleDb binds parameters by position, so the generated names only need to be
                ' distinct. A Nothing MhCode is sent as an empty string, so each placeholder still
                ' gets a value.
                objosql.Parameters.AddWithValue("MH_CODE" & i, If(MhCode, ""))
            Next
            ' DataTable.Load takes its columns from the reader's schema, so the table's column
            ' names are the outer select's aliases. The Using block closes the reader before the
            ' connection is closed.
            Using odr As OleDb.OleDbDataReader = objosql.ExecuteReader
                dt.Load(odr)
            End Using
            ' The connection is closed here on success. The Finally block disposes it on every
            ' path, including after an exception.
            con.Close()
            Return dt
        Catch ex As Exception
            ' The log line records the class, method name, exception message and source. The
            ' exception is not rethrown, so the caller sees only the Nothing returned below.
            ObjAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " & MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Nothing, not an empty table, signals failure. An empty DataTable means the query ran
            ' and found no rows.
            Return Nothing
        Finally
            ' This runs after either Return, so the command and connection are released whether
            ' the query succeeded or threw.
            objosql.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

End Class
