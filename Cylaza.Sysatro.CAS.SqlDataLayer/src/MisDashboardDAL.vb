' Builds one Oracle query that gathers a single day's activity figures for one hospital code and
' returns them as a DataTable for a dashboard. GetLiveDashboard joins eight aggregate SELECTs with
' UNION ALL. Each SELECT yields one row: an Id, a Type key, a numeric Value, four extra values, a
' unit symbol and a display title. The connection string comes from AppSettings, and the reader is
' loaded directly into the table. Errors are passed to AppSettings.SaveTextToFile, and the method
' still returns the table, which may then have no rows.
Imports System.Data
Imports System.Reflection
''' <summary>
''' Keeps no fields, so calls share no state; each call opens and disposes its own connection and
''' command.
''' </summary>
Public Class MisDashboardDAL
    ''' <summary>
    ''' Returns eight rows with Ids 1, 3, 4, 5, 6, 8, 9 and 10, in that order, for the calendar day
    ''' of FilterDate. Each branch aggregates without GROUP BY, so every branch returns its row even
    ''' when no source rows match.
    ''' </summary>
    Public Function GetLiveDashboard(ByVal sHospitalCode As String, ByVal FilterDate As Date) As DataTable

        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim oTable As New DataTable
        ' Stays empty and is passed to SaveTextToFile only when an exception is logged; sCallFrom
        ' below is used the same way.
        Dim sExceptionPath As String = ""
        Dim sSQL As String = ""
        Dim sCallFrom As String = ""
        ' Divisor for every money figure, so the Advance and Revenue rows are reported in
        ' thousands; it is written into the SQL text as a literal.
        Dim ioutAmountCheck As Integer = 1000
        ' Unit label placed in the UnitSymbol column of the money rows so it matches the division
        ' by ioutAmountCheck.
        Dim sOutAmountFlag As String = "K"
        ' Decimal places used by ROUND in the Revenue row only; the Advance row has 2 fixed in its
        ' SQL text.
        Dim iOutDecimalFlag As Integer = 2
        Try

            ' The connection string must be set before Open, and the command is bound to the
            ' connection that is already open.
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            ' UNION ALL takes its column names from this first branch, so every later branch's
            ' figures appear under Value, Value1 to Value4, UnitSymbol and Title, whatever aliases
            ' those branches use.
            sSQL = "   Select 1 Id,'visit' Type, nvl(Sum(Newvisit),0) Value ,nvl(Sum(Revisit),0) Value1,0 Value2,0 Value3,0 Value4,'Nos' UnitSymbol,'Visit' Title From ( "
            ' DECODE counts a visit as new only when Vsc_ent is 'N'. Any other value, including
            ' NULL, counts as a revisit, so each visit lands in exactly one of the two sums.
            sSQL = sSQL & "            Select  Trunc(a.Vsd_date) Visitdate,  Decode (a.Vsc_ent, 'N',1,0) Newvisit, Decode (a.Vsc_ent, 'N',0,1) Revisit "
            sSQL = sSQL & "            From  Visitdetl a "
            ' Doubling each single quote keeps the hospital code inside its SQL string literal.
            ' Every branch below repeats this for its own hospital column.
            sSQL = sSQL & "            Where Nvl(a.Vsc_cancel, 'N') = 'N' and Nvl(a.Vsd_refund,'N') = 'N' and a.Mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            ' The window runs from midnight to 23:59:59 of FilterDate's day, and any time of day
            ' in FilterDate is dropped. The invariant culture makes the '/' separators literal, so
            ' the text always matches the dd/MM/yyyy mask that to_date expects.
            sSQL = sSQL & "                  a.Vsd_date  between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "     )  "
            sSQL = sSQL & " union all      "
            ' Counts admissions whose admission timestamp falls in the day. COUNT already returns
            ' 0 on an empty set.
            sSQL = sSQL & "     Select  3 Id,'Admission' Type, nvl(Count(a.Ip_no),0) Value ,0 Value1, 0 Value2,0 Value3,0 Value4,'Nos' UnitSymbol,'Admission' Title "
            sSQL = sSQL & "            From   Ipadmiss a "
            sSQL = sSQL & "            Where   a.ipc_mhcode='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "             a.ipd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & " union all "
            ' Uses the same table as the admission row but filters on the discharge timestamp, so
            ' a patient admitted and discharged on the same day adds 1 to both rows.
            sSQL = sSQL & "     Select  4 Id,'Discharge' Type,nvl(Count(a.Ip_no),0) Value , 0 Value1, 0 Value2,0 Value3,0 Value4,'Nos' UnitSymbol,'Discharge' Title  "
            sSQL = sSQL & "            From   Ipadmiss a "
            sSQL = sSQL & "            Where   a.ipc_mhcode='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "            a.Ipd_disc between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            sSQL = sSQL & " union all "
            ' Bills marked cancelled with 'Y' go into Value1; every other bill, including a NULL
            ' flag, goes into Value. NVL turns the NULL SUM of an empty day into 0.
            sSQL = sSQL & "  Select  5 Id,'LabBills' Type, nvl(sum(Decode (a.Bmc_cancel,'Y',0,1)),0) Value , nvl(sum(Decode (a.Bmc_cancel,'Y',1,0)),0) Value1, 0 Value2,0 Value3,0 Value4,'Nos' UnitSymbol,'Lab & Radiology Bills' Title "
            sSQL = sSQL & "            From  Billmast a  Where a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "             a.Bmd_date  between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            sSQL = sSQL & " union all "
            ' Same split as the lab row, applied to pharmacy bills.
            sSQL = sSQL & " Select 6 Id,'PharmacyBills' Type, nvl(sum(Decode (a.Bmc_cancel,'Y',0,1)),0) Value , nvl(sum(Decode (a.Bmc_cancel,'Y',1,0)),0) Value1, 0 Value2,0 Value3,0 Value4 ,'Nos' UnitSymbol,'Pharmacy Bills' Title     "
            sSQL = sSQL & "            From Pbillmast a  Where a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "             a.Bmd_date   between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"


            sSQL = sSQL & " union all "
            ' Percentage of active beds that are occupied. For example, 45 occupied and 60 beds
            ' gives round((45/60)*100,2) = 75.
            sSQL = sSQL & "  Select 8 Id,'Occupancy' Type, round((Sum(Occupiedcount) / Sum(Bedcount))*100,2)  Value , 0 Value1, 0 Value2, 0 Value3, 0 Value4   ,'%' UnitSymbol,'Occupancy' Title  From ( "
            sSQL = sSQL & "            Select Trunc(Sysdate) Occupancydate , Count(a.Ip_no) Occupiedcount , 0 Bedcount "
            ' A patient counts as occupying a bed when FilterDate's midnight lies between
            ' admission and discharge. A patient not yet discharged uses the current time as the
            ' end.
            sSQL = sSQL & "            From  Ipadmiss a  Where   a.ipc_mhcode='" & sHospitalCode.Replace("'", "''") & "' and   to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') between a.IPD_DATE and nvl(a.IPD_DISC,sysdate) "
            sSQL = sSQL & "            Union All  "
            ' Supplies the bed total as a separate row. The outer SUMs add its 0 Occupiedcount to
            ' the patient row's 0 Bedcount, which gives both totals in one row. Beds are counted
            ' by BDC_STATUS 'Y' only, with no date filter.
            sSQL = sSQL & "            Select  Trunc(Sysdate) Occupancydate, 0 Occupiedcount, count(bd_code) Bedcount  from bed where  BDC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' and BDC_STATUS='Y' "
            sSQL = sSQL & "     )   "
            sSQL = sSQL & " union all "
            ' Total of uncancelled advances for the day, in thousands. For example, 125000
            ' collected becomes round(125000/1000,2) = 125 with UnitSymbol 'K'.
            sSQL = sSQL & " Select   9 Id,'Advance' Type,  round(nvl(Sum(Netamount),0)/" & ioutAmountCheck & ",2)  Value , 0 Value1, 0 Value2,0 Value3,0 Value4,'" & sOutAmountFlag & "' UnitSymbol,'Advance' Title      "
            sSQL = sSQL & " From ( "
            ' The advance amounts come from four separate advance tables stacked with UNION ALL.
            ' Each table keeps only rows not cancelled (NULL counts as 'N') for the same hospital
            ' and day.
            sSQL = sSQL & "        Select  Nvl(Arn_amount,0) Netamount , Trunc(Ard_date) AdvanceDate "
            sSQL = sSQL & "        From    IPadvance  Where Nvl(Arc_cancel,'N') = 'N' and IAC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                Ard_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "        Union All "
            sSQL = sSQL & "        Select Nvl(Arn_amount,0) Netamount,Trunc(Ard_date) AdvanceDate "
            sSQL = sSQL & "        From   OPadvance Where Nvl(Arc_cancel,'N') = 'N' and MH_CODE='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "               Ard_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "        Union All "
            sSQL = sSQL & "        Select Nvl(Arn_amount,0) Netamount,Trunc(Ard_date) AdvanceDate "
            sSQL = sSQL & "        From   Phadvanceentry  Where  Nvl(Arc_cancel,'N') = 'N' and ARC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "               Ard_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "        Union All "
            sSQL = sSQL & "        Select Nvl(Arn_amount,0) Netamount , Trunc(Ard_date) AdvanceDate "
            sSQL = sSQL & "        From   Advanceentry  Where Nvl(Arc_cancel,'N') = 'N' and ARC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "               Ard_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "    ) "
            sSQL = sSQL & "        Union All "
            ' This branch gives no alias for Id, which is allowed because the names come from the
            ' first branch. Through the column positions, OP revenue becomes Value, IP revenue
            ' Value1, cash Value2, credit Value3 and discount Value4, each divided by
            ' ioutAmountCheck and rounded to iOutDecimalFlag places.
            sSQL = sSQL & " Select 10, 'Revenue' Type, round(nvl(Sum(OPamount),0)/" & ioutAmountCheck & "," & iOutDecimalFlag & ") OPamount, round(nvl(Sum(IPamount),0)/" & ioutAmountCheck & "," & iOutDecimalFlag & ") IPamount, "
            sSQL = sSQL & "    round(nvl(Sum(Cashbill),0)/" & ioutAmountCheck & "," & iOutDecimalFlag & ") Cashbill, round(nvl(Sum(Creditbill),0)/" & ioutAmountCheck & "," & iOutDecimalFlag & ") Creditbill,round(nvl(Sum(Discount),0)/" & ioutAmountCheck & "," & iOutDecimalFlag & ") Discount, "
            sSQL = sSQL & "   '" & sOutAmountFlag & "' UnitSymbol,'Revenue' Title  From ( "
            ' Each bill amount goes to OP or IP by Bmc_ipop and to cash or credit by Bmc_cacr.
            ' Only 'C' and 'R' rows pass the filter, so each amount lands in exactly one of the
            ' two. Cancel flags 'N', 'P' or NULL are included.
            sSQL = sSQL & "      Select Trunc(a.Bmd_date) Billdate, Decode(a.Bmc_ipop,'IP', 0, a.Bmn_netamt) OPamount , Decode(a.Bmc_ipop,'IP', a.Bmn_netamt,0) IPamount , "
            sSQL = sSQL & "             Decode(a.Bmc_cacr,'C',a.Bmn_netamt,0)  Cashbill, Decode(a.Bmc_cacr,'R',a.Bmn_netamt,0)  Creditbill , Nvl(a.Bmn_disamt,0) Discount "
            sSQL = sSQL & "             From   Pbillmast a  Where Nvl(a.Bmc_cancel,'N') In ('N','P') and a.Bmc_cacr In ('C','R') and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                    a.Bmd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All "
            ' Return amounts are multiplied by -1, so the outer SUM nets them against sales. For
            ' example, 5000 billed and 800 returned on OP cash gives 4200 in both OPamount and
            ' Cashbill.
            sSQL = sSQL & "      Select Trunc(a.Mrd_date) Billdate, Decode(a.Mrc_ipop,'IP', 0,a.Mrn_Netamt)  * -1 OPamount , Decode(a.Mrc_ipop,'IP', a.Mrn_Netamt,0)  * -1 IPamount , "
            sSQL = sSQL & "             Decode(a.Mrc_cacr,'C',a.Mrn_Netamt,0) * -1  Cashbill, Decode(a.Mrc_cacr,'R',a.Mrn_Netamt,0)  * -1 Creditbill , Nvl(a.Mrn_disamt,0) * -1 Discount "
            sSQL = sSQL & "             From Mretmast a   Where Nvl(a.Mrc_cancel,'N') In ('N','P')  and Mrc_cacr In ('C','R')  and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Mrd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All "
            sSQL = sSQL & "      Select Trunc(a.Bmd_date)  Billdate, Decode(a.Bmc_ipop,'IP', 0, a.Bmn_netamt) OPamount , Decode(a.Bmc_ipop,'IP', a.Bmn_netamt,0) IPamount , "
            sSQL = sSQL & "             Decode(a.Bmc_cacr,'C',a.Bmn_netamt,0)  Cashbill, Decode(a.Bmc_cacr,'R',a.Bmn_netamt,0)  Creditbill , Nvl(a.Bmn_disamt,0) Discount          "
            sSQL = sSQL & "             From Billmast a  Where  Nvl(a.Bmc_cancel,'N') In ('N','P') and a.Bmc_cacr In ('C','R') and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Bmd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All "
            ' The IP/OP split for a bill refund is read from the original bill through the join on
            ' bmc_slno. The cash/credit split and the amounts come from the refund row itself.
            sSQL = sSQL & "      Select Trunc(a.Rfd_date) Billdate, Decode(b.Bmc_ipop,'IP', 0,a.Rfn_Netamt)  * -1 OPamount , Decode(b.Bmc_ipop,'IP', a.Rfn_Netamt,0)  * -1 IPamount , "
            sSQL = sSQL & "             Decode(a.Rfc_cacr,'C',a.Rfn_Netamt,0) * -1  Cashbill, Decode(a.Rfc_cacr,'R',a.Rfn_Netamt,0)  * -1 Creditbill , Nvl(a.Rfn_disamt,0) * -1 Discount "
            ' Only refunds with no roc_slno are taken. A refund without a matching Billmast row is
            ' dropped by the inner join.
            sSQL = sSQL & "             From Refundbillmast a , Billmast b  Where  a.bmc_slno = b.bmc_slno and Nvl(a.Rfc_cancel,'N') In ('N','P') and a.Rfc_cacr   In ('C','R')  and a.roc_slno is null  and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Rfd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            sSQL = sSQL & "      Union All                   "

            ' Receipts always count as OP revenue and add nothing to IPamount.
            sSQL = sSQL & "      Select Trunc(a.Rpd_date)  Billdate, a.Rpn_netamt  OPamount , 0 IPamount , "
            sSQL = sSQL & "             Decode(a.Rpc_cacr,'C',a.Rpn_netamt,0)  Cashbill, Decode(a.Rpc_cacr,'R',a.Rpn_netamt,0)  Creditbill , Nvl(a.Rpn_disamt,0) Discount          "
            sSQL = sSQL & "             From Receiptmast a  Where  Nvl(a.Rpc_cancel,'N') In ('N','P') and a.Rpc_cacr In ('C','R') and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Rpd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All       "
            ' Receipt refunds are negated and, like receipts, count only toward OP.
            sSQL = sSQL & "      Select Trunc(a.Rfd_date) Billdate,a.Rfn_Netamt  * -1 OPamount , 0  IPamount , "
            sSQL = sSQL & "             Decode(a.Rfc_cacr,'C',a.Rfn_Netamt,0) * -1  Cashbill, Decode(a.Rfc_cacr,'R',a.Rfn_Netamt,0)  * -1 Creditbill , Nvl(a.Rfn_disamt,0) * -1 Discount "
            sSQL = sSQL & "             From Refundreceiptmast a  Where  Nvl(a.Rfc_cancel,'N') In ('N','P') and a.Rfc_cacr   In ('C','R')  and a.roc_slno is null  and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Rfd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All      "
            ' Discharge bills always count as IP revenue. Unlike the other revenue sources, this
            ' one accepts only cancel flag 'N' or NULL, not 'P'.
            sSQL = sSQL & "      Select Trunc(a.Dmd_date)  Billdate, 0  OPamount , a.Dmn_netamt  IPamount , "
            sSQL = sSQL & "             Decode(a.Dmc_cacr,'C',a.Dmn_netamt,0)  Cashbill, Decode(a.Dmc_cacr,'R',a.Dmn_netamt,0)  Creditbill , Nvl(a.Dmn_discount,0) Discount          "
            sSQL = sSQL & "             From Disbillmast  a  Where  Nvl(a.Dmc_cancel,'N') = 'N' and a.Dmc_cacr In ('C','R') and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Dmd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All    "
            ' IP refunds are negated against IPamount and have no OP part.
            sSQL = sSQL & "      Select Trunc(a.Rid_date) Billdate, 0 OPamount , a.Rin_Netamt  * -1  IPamount , "
            sSQL = sSQL & "             Decode(a.Ric_cacr,'C',a.Rin_Netamt,0) * -1  Cashbill, Decode(a.Ric_cacr,'R',a.Rin_Netamt,0)  * -1 Creditbill , Nvl(a.Rin_discount,0) * -1 Discount "
            sSQL = sSQL & "             From Iprefundmast a  Where  Nvl(a.Ric_cancel,'N') In ('N','P') and a.Ric_cacr   In ('C','R')  and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Rid_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All    "
            ' OP bills count only toward OP revenue. Their cancel flag column is Opn_cancel, not
            ' an Opc_ name.
            sSQL = sSQL & "      Select Trunc(a.Opd_date)  Billdate, a.Opn_netamt OPamount , 0  IPamount , "
            sSQL = sSQL & "             Decode(a.Opc_cacr,'C',a.Opn_netamt,0)  Cashbill, Decode(a.Opc_cacr,'R',a.Opn_netamt,0)  Creditbill , Nvl(a.Opn_discount,0) Discount          "
            sSQL = sSQL & "             From Opbillmast  a  Where  Nvl(a.Opn_cancel,'N') In ('N','P') and a.Opc_cacr In ('C','R') and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Opd_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "      Union All    "
            ' OP bill refunds are negated against OPamount, mirroring the OP bills above.
            sSQL = sSQL & "      Select Trunc(a.Rod_date) Billdate,a.Ron_Netamt  * -1 OPamount , 0  IPamount , "
            sSQL = sSQL & "             Decode(a.Roc_cacr,'C',a.Ron_Netamt,0) * -1  Cashbill, Decode(a.Roc_cacr,'R',a.Ron_Netamt,0)  * -1 Creditbill , Nvl(a.Ron_discount,0) * -1 Discount "
            sSQL = sSQL & "             From Opbillrefundmast a  Where  Nvl(a.Roc_cancel,'N') In ('N','P') and a.Roc_cacr   In ('C','R')  and  a.mh_code='" & sHospitalCode.Replace("'", "''") & "' and "
            sSQL = sSQL & "                  a.Rod_date between to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSQL = sSQL & "                  and to_date('" & FilterDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSQL = sSQL & "   )  "
            oCommand.CommandText = sSQL

            ' The Using block closes the reader once Load has read every row, before the
            ' connection is closed below.
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oTable.Load(oReader)
            End Using
            ' Closing here releases the connection on success; the Finally block disposes it on
            ' every path.
            oConnection.Close()
            Return oTable

        Catch ex As Exception
            'Handle the Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , " & _
                            "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, sExceptionPath, sCallFrom)
        Finally
            ' Runs whether the query succeeded or not, so the connection and command are released
            ' even after an exception.
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        ' Reached only after the Catch has logged an exception. The caller gets the table as it
        ' stood, usually with no rows, rather than an exception.
        Return oTable

    End Function

End Class
