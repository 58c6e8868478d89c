' Reads a patient's bills over a date window from an Oracle database through OLE DB, one method
' for general bill lines and one for pharmacy bills net of returns, each returning a DataTable.
' Both methods open their own connection, build the SQL text step by step and bind the IP number
' and MH code as positional parameters. Both put the dates straight into the text through
' invariant-culture dd/MM/yyyy strings. On any exception both log through AppSettings and return
' Nothing, and they dispose the command and connection on every path.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web

Partial Public Class ApproximateDAL

#Region "Public Methods"


    ''' <summary>
    ''' Returns one row per non-cancelled bill detail line whose master has the given IP number, the
    ''' MH code, BMC_CACR of 'I' and a blank DMC_SLNO. Bill dates must be on or before fromdate and,
    ''' when ApproxStartDate is given, on or after it. Rows come oldest first.
    ''' </summary>
    Public Function GetGeneralBillDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As DateTime, Optional ByVal ApproxStartDate As DateTime = Nothing) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strSql As String = ""
        Dim objDatatable As New DataTable
        Try
            ' A new connection is opened on each call and disposed in Finally, so no connection
            ' state is shared between calls.
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection


            strSql = "SELECT BILLMAST.BM_NO, "
            strSql &= "  TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy')BMD_DATE, "
            strSql &= "  nvl(PRODESCRIPTION.PDC_DESC,'')PDC_DESC, "
            strSql &= "  nvl(BILLDETL.PDN_QTY,'0')PDN_QTY, "
            strSql &= "  nvl(BILLDETL.PDN_RATE,'0')PDN_RATE, "
            strSql &= "  nvl(BILLDETL.BMN_DISAMT,'0')BMN_DISAMT,"
            strSql &= "  nvl(BILLDETL.RPN_COPAYMENT,'0')RPN_COPAYMENT,"
            strSql &= "  nvl(BILLDETL.BDN_REFUNDAMT,'0')BMN_REFUND,nvl(BMN_DEDUCT,'0')BMN_DEDUCT,  "
            ' AMOUNT is quantity times rate less line discount and line refund, with NVL giving
            ' zero for nulls; quantity 2, rate 50, discount 10 and refund 5 give 100 - 10 - 5 =
            ' 85.
            strSql &= "  ( NVL(BILLDETL.PDN_QTY,'0')* NVL(BILLDETL.PDN_RATE,'0'))- NVL (BILLDETL.BMN_DISAMT, 0) - NVL (BILLDETL.BDN_REFUNDAMT, 0) AMOUNT,"
            strSql &= "  DOCTOR.DOC_NAME,BILLMAST.ou_code,NVL(BILLDETL.BDN_TOTTAX,0) TOTTAX, "
            ' Rettax is a correlated subquery summing tax on non-cancelled refund rows that match
            ' this line's product, count and bill serial; with no such rows it yields 0.
            strSql &= " Nvl((Select Nvl(sum(Rfn_Tottax),0) From Refundbilldetl Where Pd_Code =  Billdetl.Pd_Code"
            strSql &= "  And Bmc_Cnt = Billdetl.Bmc_Cnt And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno"
            ' Pk_Code comes from the detail line only when the master's Pk_Code is null; if the
            ' master has one, the column is null.
            strSql &= " And Nvl(Rfc_Cancel,'N') = 'N'),0) Rettax,Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billdetl.Pk_Code,Null) Pk_Code "
            strSql &= "FROM BILLMAST, "
            strSql &= "  DOCTOR, "
            strSql &= "  BILLDETL, "
            strSql &= "  PRODESCRIPTION "
            strSql &= "WHERE BILLMAST.BMC_SLNO             =BILLDETL.BMC_SLNO "
            strSql &= "AND BILLDETL.PD_CODE                =PRODESCRIPTION.PD_CODE "
            ' The (+) outer join keeps bills with no matching doctor, whose DOC_NAME is then null.
            strSql &= "AND BILLMAST.DO_CODE                =DOCTOR.DO_CODE(+) "
            strSql &= "AND (BILLMAST.IP_NO                 = ?) "
            ' OLE DB binds ? placeholders by position, not by name, so each AddWithValue call must
            ' come in the order its ? appears in the text; a null ipno is bound as an empty
            ' string.
            objOleDbCommand.Parameters.AddWithValue("ipno", If(ipno, ""))
            strSql &= "AND (NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            ' Only bills whose DMC_SLNO is null or a single space pass this filter.
            strSql &= "AND NVL (BILLMAST.dmc_slno, ' ')    = ' ') "
            ' Omitting ApproxStartDate leaves it as DateTime.MinValue, which equals Nothing, so
            ' the lower bound is added only when a real date is passed; that bound starts at
            ' midnight of that day.
            If ApproxStartDate <> Nothing Then
                strSql &= " and BILLMAST.BMD_DATE>=to_date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            ' TRUNC drops the time from the bill date and fromdate is formatted without time, so a
            ' bill stamped late in the evening of the cut-off day is still included.
            strSql &= "AND TRUNC (BILLMAST.BMD_DATE)      <= TO_DATE('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSql &= "AND BILLMAST.MH_CODE                         =? "
            objOleDbCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            strSql &= "AND BILLMAST.BMC_CACR               ='I' "
            strSql &= " order by BILLMAST.BMD_DATE asc "

            objOleDbCommand.CommandText = strSql

            ' Load reads every row from the reader before the Using block disposes it.
            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDatatable.Load(objDataReader)
            End Using
            Return objDatatable
        Catch ex As Exception
            ' The log text holds the class and method names, the exception message and the current
            ' request's raw URL, and callers get Nothing instead of an exception, so they must
            ' check for Nothing.
            Dim strMessage As String
            strMessage = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name() & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            objAppSettings.SaveTextToFile(strMessage, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and the error path, releasing the command and
            ' connection after the table has been filled.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per pharmacy bill number, bill day and doctor, or per package as well when
    ''' sWithPack is exactly "Y". Each row merges that bill's sales totals with the totals of its
    ''' matching returns, using the same patient, cancellation, DMC_SLNO and date filters as the
    ''' general bill query.
    ''' </summary>
    Public Function GetPharmacyDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As DateTime, Optional ByVal ApproxStartDate As DateTime = Nothing, Optional ByVal sWithPack As String = "N") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strSql As String = ""
        Dim objDatatable As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection


            strSql = "Select Bm_No,To_Char(Bmd_Date,'dd/MM/yyyy') Bmd_Date,"
            ' This scalar subquery looks up the category description configured for the MH code,
            ' so its ? is the first placeholder and mhcode must be bound first.
            strSql &= "(Select Pcc_Desc From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code = ?)) Pcc_Desc,"
            objOleDbCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            strSql &= "Sum(Nvl(Bmn_Saletaxch,0)) + Sum(Nvl(Bmn_Saletaxcr,0)) Bmn_Saletaxch,"
            strSql &= "Sum(Nvl(Bmn_Cessch,0)) + Sum(Nvl(Bmn_Cesscr,0)) Bmn_Cessch,"
            ' Amount is net sales less net returns; net sales of 500 and returns of 120 gross with
            ' 20 discount give 500 - 100 = 400.
            strSql &= "Sum(Nvl(Bmn_Netamt,0)) - Sum(Nvl(Retnetamt,0)) Amount,"
            strSql &= "Sum(Nvl(Retgross,0)) Bmn_Mretamt,"
            ' The final payable adds the summed charge-side sale tax to the summed patient-payable
            ' amount.
            strSql &= "Sum(Nvl(Billpayable,0)) + Sum(Nvl(Bmn_Saletaxch,0)) Rpn_Finalptpayable,"
            strSql &= "Doc_Name,"
            strSql &= "Sum(Nvl(Bmn_Disamt,0)) Bmn_Disamt,"
            strSql &= "Sum(Nvl(Rpn_Totcopayment,0)) Rpn_Totcopayment,"
            strSql &= "Sum(Nvl(Bmn_Gramt,0)) Bmn_Gramt,"
            strSql &= "Sum(Nvl(Rettaxch,0)) + Sum(Nvl(Rettaxcr,0)) Taxret "
            ' Pk_Code is selected only for "Y"; any other value, including "y", makes the outer
            ' grouping merge all packages of a bill into one row.
            If sWithPack = "Y" Then
                strSql &= ",Pk_Code "
            End If
            ' The inner query is a UNION ALL of a sales branch and a returns branch with identical
            ' column lists, each setting the other branch's columns to 0 so that the outer SUMs
            ' can add both sides per bill.
            strSql &= "From ( "
            strSql &= "Select Pbillmast.Bm_No,Pbillmast.Bmd_Date,Doctor.Doc_Name,"
            strSql &= "Sum(Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0)) Bmn_Gramt,"
            strSql &= "Sum(Nvl(Pbilldetl.Bmn_Disamt,0)) Bmn_Disamt,"
            strSql &= "Sum(Nvl(Pbilldetl.Bdn_Amount,0)) Bmn_Netamt,"
            ' Credit applies only when the bill master has an Sc_Code and the line's Rpc_Scheme is
            ' not 'N'; it is the line amount less copayment.
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,Nvl(Pbilldetl.Bdn_Amount,0)- Nvl(Pbilldetl.Rpn_Copayment,0)) ) ) Bmn_Credit,"
            strSql &= "Sum(Nvl(Pbilldetl.Bdn_Tottaxch,0)) Bmn_Saletaxch,"
            strSql &= "Sum(Nvl(Pbilldetl.Bdn_Tottaxcr,0)) Bmn_Saletaxcr,"
            ' Cess counts as charged when the bill has no Sc_Code or the line is not on a scheme,
            ' and as credit otherwise, so each line's cess falls in exactly one of the two
            ' columns.
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bmn_Cess,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',Nvl(Pbilldetl.Bmn_Cess ,0),0))) Bmn_Cessch,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,Nvl(Pbilldetl.Bmn_Cess,0)))) Bmn_Cesscr,"
            strSql &= "Sum(Nvl(Pbilldetl.Rpn_Copayment,0)) Rpn_Totcopayment,"
            ' For a scheme line on a bill with an Sc_Code, the patient pays only the copayment;
            ' amount 300 with copayment 50 gives Billpayable 50 and Bmn_Credit 250, while any
            ' other line puts its full amount in Billpayable.
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',Nvl(Pbilldetl.Bdn_Amount,0),Nvl(Pbilldetl.Rpn_Copayment,0)) ) ) Billpayable,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Bdn_Amount,0),Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bdn_Amount,0),0))) Pt_Noninsurd,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Bdn_Tottaxch,0),0))) Taxinsch,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Bdn_Tottaxcr,0),0))) Taxinscr,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Bdn_Tottaxch,0),Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bdn_Tottaxch,0),0))) Taxnoninsch,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Bdn_Tottaxcr,0),Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bdn_Tottaxcr,0),0))) Taxnoninscr,"
            strSql &= "Sum(Nvl(Bdn_Taxsplit1ch,0)) Split1ch,"
            strSql &= "Sum(Nvl(Bdn_Taxsplit2ch,0)) Split2ch,"
            strSql &= "Sum(Nvl(Bdn_Taxsplit1cr,0)) Split1cr,"
            strSql &= "Sum(Nvl(Bdn_Taxsplit2cr,0)) Split2cr,"
            ' Zeros keep the sales branch's columns aligned with the returns branch so the UNION
            ' ALL lines up by position.
            strSql &= "0 Retgross,"
            strSql &= "0 Retnetamt,"
            strSql &= "0 Retdiscount,"
            strSql &= "0 Rettaxch,"
            strSql &= "0 Rettaxcr,"
            strSql &= "0 Retcessch,"
            strSql &= "0 Retcesscr,"
            strSql &= "0 Retptpay,"
            strSql &= "0 Retcopay,"
            strSql &= "0 Retnoninsured,"
            strSql &= "0 Retcredit,"
            strSql &= "0 Rettaxinsch,"
            strSql &= "0 Rettaxinscr,"
            strSql &= "0 Rettaxnoninsch,"
            strSql &= "0 Rettaxnoninscr,"
            strSql &= "0 Retsplit1ch,"
            strSql &= "0 Retsplit2ch,"
            strSql &= "0 Retsplit1cr,"
            strSql &= "0 Retsplit2cr,"
            strSql &= "Pbilldetl.Pk_Code "
            strSql &= "From Pbillmast,Pbilldetl,Doctor "
            strSql &= "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            strSql &= "And Pbillmast.Do_Code = Doctor.Do_Code(+) "
            strSql &= "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            strSql &= "And Pbillmast.Bmc_Cacr = 'I' "
            ' Here the placeholder is the second ?, after the MH code in the select list.
            strSql &= "And Ip_No = ? "
            objOleDbCommand.Parameters.AddWithValue("ipno1", If(ipno, ""))
            strSql &= "And Nvl(Pbillmast.Dmc_Slno, ' ') = ' ' "
            If ApproxStartDate <> Nothing Then
                strSql &= "And Pbillmast.Bmd_Date >= To_Date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            strSql &= "And Trunc(Pbillmast.Bmd_Date) <= To_Date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' The sales branch is grouped by package as well, so one bill can give several inner
            ' rows that the outer query sums again.
            strSql &= "Group By Pbilldetl.Pk_Code,Pbillmast.Bm_No,Pbillmast.Bmd_Date,Doctor.Doc_Name "
            ' The returns branch repeats the column list with zeros for every sales column.
            strSql &= "Union All "
            strSql &= "Select Pbillmast.Bm_No,Pbillmast.Bmd_Date,Doctor.Doc_Name,"
            strSql &= "0 Bmn_Gramt,"
            strSql &= "0 Bmn_Disamt,"
            strSql &= "0 Bmn_Netamt,"
            strSql &= "0 Bmn_Credit,"
            strSql &= "0 Bmn_Saletaxch,"
            strSql &= "0 Bmn_Saletaxcr,"
            strSql &= "0 Bmn_Cessch,"
            strSql &= "0 Bmn_Cesscr,"
            strSql &= "0 Rpn_Totcopayment,"
            strSql &= "0 Billpayable,"
            strSql &= "0 Pt_Noninsurd,"
            strSql &= "0 Taxinsch,"
            strSql &= "0 Taxinscr,"
            strSql &= "0 Taxnoninsch,"
            strSql &= "0 Taxnoninscr,"
            strSql &= "0 Split1ch,"
            strSql &= "0 Split2ch,"
            strSql &= "0 Split1cr,"
            strSql &= "0 Split2cr,"
            strSql &= "Sum(Nvl(Mretdetl.Mrn_Amount,0)) Retgross,"
            ' Return net is the return amount less its discount, per line, before summing.
            strSql &= "Sum(Nvl(Mretdetl.Mrn_Amount,0) - (Nvl(Mretdetl.Mrn_Disamt,0))) Retnetamt,"
            strSql &= "Sum(Nvl(Mretdetl.Mrn_Disamt,0)) Retdiscount,"
            strSql &= "Sum(Nvl(Mrn_Tottaxch,0)) Rettaxch,"
            strSql &= "Sum(Nvl(Mrn_Tottaxcr,0)) Rettaxcr,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Cess,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',Nvl(Mretdetl.Mrn_Cess, 0),0))) Retcessch,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,Nvl(Mretdetl.Mrn_Cess,0)))) Retcesscr,"
            ' The patient's share of a return follows the same rule as Billpayable: the net
            ' return, or only the return copayment for a scheme line on a bill with an Sc_Code.
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Decode(Nvl(Mretdetl.Rpc_Scheme, 'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)), (Nvl(Mretdetl.Rpn_Rtcopayment,0))))) Retptpay,"
            strSql &= "Sum(Nvl(Mretdetl.Rpn_Rtcopayment,0)) Retcopay,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Decode(Nvl(Mretdetl.Rpc_Scheme, 'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),0))) Retnoninsured,"
            strSql &= "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt ,0)) - (Nvl(Mretdetl.Rpn_Rtcopayment,0))))) Retcredit,"
            strSql &= "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mrn_Tottaxch,0),0)) Rettaxinsch,"
            strSql &= "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mrn_Tottaxcr,0),0)) Rettaxinscr,"
            strSql &= "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',Nvl(Mrn_Tottaxch,0),0)) Rettaxnoninsch,"
            strSql &= "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',Nvl(Mrn_Tottaxcr,0),0)) Rettaxnoninscr,"
            strSql &= "Sum(Nvl(Mrn_Taxsplit1ch,0)) Retsplit1ch, Sum(Nvl(Mrn_Taxsplit2ch,0)) Retsplit2ch,"
            strSql &= "Sum(Nvl(Mrn_Taxsplit1cr,0)) Retsplit1cr, Sum(Nvl(Mrn_Taxsplit2cr,0)) Retsplit2cr,"
            strSql &= "Pbilldetl.Pk_Code "
            strSql &= "From Mretdetl,Pbillmast,Pbilldetl,Doctor "
            ' Each return line is tied to the bill line it came from through the bill serial, item
            ' code and the three document fields, so the return takes on that line's Pk_Code.
            strSql &= "Where Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql &= "And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno "
            strSql &= "And Pbilldetl.It_Code = Mretdetl.It_Code "
            strSql &= "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno "
            strSql &= "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype "
            strSql &= "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno "
            strSql &= "And Pbillmast.Do_Code = Doctor.Do_Code(+) "
            strSql &= "And Pbillmast.Bmc_Cacr = 'I' "
            ' The return lines themselves must also have Mrc_Cacr 'I' and must not be cancelled,
            ' besides the bill-level filters.
            strSql &= "And Mretdetl.Mrc_Cacr = 'I' "
            strSql &= "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' "
            strSql &= "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            strSql &= "And Pbillmast.Ip_No = ? "
            ' This third placeholder gets the IP number again, since the returns branch has its
            ' own filter.
            objOleDbCommand.Parameters.AddWithValue("ipno2", If(ipno, ""))
            strSql &= "And Nvl(Pbillmast.Dmc_Slno, ' ') = ' ' "
            If ApproxStartDate <> Nothing Then
                strSql &= "And Pbillmast.Bmd_Date >= To_Date('" & ApproxStartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            End If
            strSql &= "And Trunc(Pbillmast.Bmd_Date) <= To_Date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' The closing parenthesis ends the inline view that the outer SELECT aggregates.
            strSql &= "Group By Pbilldetl.Pk_Code,Pbillmast.Bm_No,Pbillmast.Bmd_Date,Doctor.Doc_Name) "
            ' The outer grouping uses the bill day as text, so rows of one bill number on one day
            ' with one doctor are merged whatever the time of day.
            strSql &= "Group By Bm_No,To_Char(Bmd_Date,'dd/MM/yyyy'),Doc_Name "
            ' This must match the Pk_Code added to the select list above, since a selected column
            ' missing from GROUP BY makes Oracle reject the query.
            If sWithPack = "Y" Then
                strSql &= ",Pk_Code "
            End If
            ' The day text is turned back into a date so that rows sort by date and not by string;
            ' the plain "dd/MM/yyyy" text alone would not sort by date.
            strSql &= "Order By To_Date(To_Char(Bmd_Date,'dd/MM/yyyy'),'dd/MM/yyyy') Asc "

            objOleDbCommand.CommandText = strSql

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDatatable.Load(objDataReader)
            End Using
            Return objDatatable
        Catch ex As Exception
            Dim strMessage As String
            strMessage = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name() & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            objAppSettings.SaveTextToFile(strMessage, ex, "", "")
            ' As in the general bill query, a failure is logged and the caller receives Nothing.
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

#End Region

End Class
