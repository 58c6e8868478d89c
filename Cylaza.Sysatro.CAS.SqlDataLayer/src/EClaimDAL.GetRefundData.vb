' Sums, for one bill and a claim submission date, the net refund amounts posted against that bill
' after the submission day, by running one Oracle SQL statement through OleDb. GetRefundData picks
' one of five query shapes by biltype. Each shape is a UNION ALL of per-source refund rows wrapped
' in an outer SUM. The command text and its positional parameters are built side by side, so their
' order has to stay in step. AppSettings supplies the connection string and the error log, while
' GetMultihosp and the session's hoCode value add an optional hospital filter. The single total
' comes back as a Double, or 0 when there are no rows, the total is zero or anything inside the
' Try fails.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports System.Web.UI
Partial Public Class EClaimDAL
    Inherits Page

    ''' <summary>
    ''' Returns the total Net of the query chosen by biltype for the serial number billslno,
    ''' counting only refund rows dated after the start of submdate's day. A billslno of Nothing is
    ''' sent as an empty string. Recognised biltype values are "IPC", "OPC", "BIL", "PBL" and "OPR",
    ''' compared case-sensitively.
    ''' </summary>
    Public Function GetRefundData(ByVal bilno As String, ByVal billslno As String, ByVal topup As Boolean, ByVal biltype As String, ByVal remno As String, ByVal submdate As Date) As Double
        ' Used twice: for the connection string before the query runs, and for SaveTextToFile when
        ' the query fails.
        Dim assett As New AppSettings
        Dim dbcon As New OleDb.OleDbConnection
        Dim DbCom As New OleDb.OleDbCommand
        Dim sqlBatch As String
        ' credit receives the one-row, one-column result of the outer SUM query.
        Dim dt, credit As DataTable
        Dim dbfunctions As New ClassDbFunctions
        ' Read once, before any SQL is built. Only the exact value "Y" adds the hospital-code
        ' predicate after every serial-number placeholder below.
        Dim multihosp As String = GetMultihosp()

        ' Stays 0 unless the query returns a non-null total, so every path that finds nothing
        ' returns 0.
        Dim netamt As Double
        Dim vcodeq As String = ""
        dt = New DataTable
        credit = New DataTable
        netamt = 0
        sqlBatch = ""
        ' The connection is opened before the Try block, so a failure here reaches the caller as
        ' an exception instead of being logged and turned into 0.
        dbcon.ConnectionString = assett.GetConnectionString
        dbcon.Open()
        DbCom.Connection = dbcon
        Try
            ' The IPC shape unions ten subqueries, all keyed on Disbillmast.Dmc_Slno. The first
            ' two take their amounts from refund and return detail tables; the rest take
            ' Rin_Credit from Iprefunditemdetl rows of different Ric_Type values. The Type literal
            ' in each subquery is never read by the outer SELECT, which sums only Net.
            If biltype = "IPC" Then
                ' Net is the refund line's Rfn_Netamt only when Disbillmast.Dmc_Cacr is 'R',
                ' otherwise 0. When Ipadmiss.Sc_Code is null the whole amount counts. When it is
                ' set, the line counts only if Rpc_Scheme is set and not 'N', and then the
                ' copayment is taken off. For example, Rfn_Netamt 500 with Rpn_Rtcopayment 100
                ' gives 400 under a scheme, 0 without one, and 500 if Sc_Code is null.
                vcodeq = "select sum(Net) Net from (select 'BIL' Type," &
                           " Decode(Disbillmast.Dmc_Cacr,'R', (Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," &
                           " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))- (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) Net" &
                           " from Refundbilldetl,Disbillmast,Ipadmiss,Refundbillmast,Billmast,Billdetl,Prodescription" &
                           " Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno" &
                           " And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno" &
                           " And Billmast.Bmc_Slno = Billdetl.Bmc_Slno" &
                           " And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno" &
                           " And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt" &
                           " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No " &
                           " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" &
                           " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" &
                           " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" &
                           " And Billmast.Bmc_Cacr = 'I'" &
                           " And Refundbillmast.Rfc_Cacr = 'I'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                ' OleDb binds "?" placeholders by position and ignores the names, so the repeated
                ' "@slno" and "@hocode" names do not clash. Each AddWithValue must run right after
                ' the SQL that ends with its placeholder, so the IPC shape carries ten slno
                ' values, or twenty when the hospital filter is on.
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                ' The hospital predicate is appended right after this subquery's slno placeholder
                ' and before its date clause, so its parameter is the next one added.
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' The date literal is midnight at the start of submdate's day, and the comparison
                ' is strict, so a row stamped exactly at that midnight is left out while one later
                ' the same day is counted. The literal's layout must match the To_Date mask. This
                ' PBL part nets Mrn_Amount minus Mrn_Disamt by the same scheme rules: 300 less 30
                ' gives 270, and a copayment of 50 under a scheme leaves 220.
                vcodeq += " and Refundbilldetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'PBL' Type," &
                           " Decode(Disbillmast.Dmc_Cacr,'R', (Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mrn_Disamt,0)," &
                           "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) Net" &
                           " From Disbillmast,Pbillmast,Mretdetl,Ipadmiss,Meddesc,PBILLDETL" &
                           " Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno  and  Pbillmast.Bmc_Slno=pbilldetl.Bmc_Slno" &
                           " and Mretdetl.Bmc_Slno=pbilldetl.Bmc_Slno  and Mretdetl.ITC_SLNO  = PBILLDETL.ITC_SLNO   and PBILLDETL.IT_CODE=Mretdetl.It_Code   " &
                           " And Pbilldetl.ITC_DOCNO = Mretdetl.Itc_docno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No" &
                           " And Mretdetl.It_Code = Meddesc.It_Code" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " &
                           " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" &
                           " And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'" &
                           " And Pbillmast.Bmc_Cacr = 'I'" &
                           " And Mretdetl.Mrc_Cacr = 'I'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                ' This is the second slno value, which pairs with the placeholder that closes the
                ' PBL subquery.
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' This and the later IPC parts add Iprefunditemdetl.Rin_Credit as it stands, with
                ' no scheme or copayment adjustment. Here the rows are Ric_Type 'SVR', linked to
                ' Patservice through Rin_Moduleslno, and Ric_Cacr must be 'R'.
                vcodeq += " and Mretdetl.MRD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'SVR' Type," &
                           " Nvl(Rin_Credit,0)  Net" &
                           " From Patservice,Disbillmast,Ipadmiss,Prodescription,Iprefunditemdetl" &
                           " Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No " &
                           " and Patservice.Pd_Code = Prodescription.Pd_Code" &
                           " And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno" &
                           " And Iprefunditemdetl.Rin_Moduleslno = Patservice.Sv_Slno " &
                           " And Iprefunditemdetl.Ric_Type = 'SVR'" &
                           " And Iprefunditemdetl.Ric_Cacr = 'R' " &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Nvl(Patservice.Svc_Cancel,'N') = 'N'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes 'SUG' credit rows whose Sr_Fee is 'OT', matched to Patsurother on both
                ' Sr_Slno and Pd_Code.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'OTH' Type," &
                           " Nvl(Rin_Credit,0)  Net" &
                           " From Patsurother,Patsurgery,Disbillmast,Ipadmiss,Prodescription,Iprefunditemdetl" &
                           " Where Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno" &
                           " And Iprefunditemdetl.Rin_Moduleslno = Patsurother.Sr_Slno " &
                           " And Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno" &
                           " And Patsurgery.Sr_Slno = Patsurother.Sr_Slno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No " &
                           " And Patsurother.Pd_Code = Prodescription.Pd_Code" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " &
                           " And Iprefunditemdetl.Ric_Type = 'SUG'" &
                           " And Iprefunditemdetl.Sr_Fee = 'OT'" &
                           " And Patsurother.Pd_Code = Iprefunditemdetl.Pd_Code " &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " And Nvl(Patsurgery.Src_Cancel,'N') = 'N'" &
                           " And Nvl(Patsurother.Src_Cancel,'N') = 'N'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes Ric_Type 'BIL' credit rows matched to Billdetl on module serial, Pd_Code
                ' and Bmc_Cnt. It is labelled 'BIL' like the first subquery, which is harmless
                ' because labels are not summed.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'BIL' Type," &
                           " Nvl(Rin_Credit,0)  Net" &
                           " From Billdetl,Billmast,Disbillmast,Ipadmiss,Doctor,Prodescription,Iprefunditemdetl,Speciality,Users" &
                           " Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno" &
                           " And Billmast.Bmc_Slno = Billdetl.Bmc_Slno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No" &
                           " And Billdetl.Bmc_Slno = Iprefunditemdetl.Rin_Moduleslno" &
                           " And Billdetl.Pd_Code = Iprefunditemdetl.Pd_Code" &
                           " And Billdetl.Bmc_Cnt = Iprefunditemdetl.Bmc_Cnt" &
                           " And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno" &
                           " And Iprefunditemdetl.Ric_Type = 'BIL'" &
                           " And Billdetl.Pd_Code = Prodescription.Pd_Code" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " &
                           " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" &
                           " And Billmast.Bmc_Cacr = 'I' " &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes Ric_Type 'PHY' credit rows, matched to pharmacy bill lines where the item
                ' code is stored in Iprefunditemdetl.Pd_Code.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                          " Union All" &
                          " Select 'PBL' Type," &
                          " Nvl(Rin_Credit,0)  Net" &
                          " From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Meddesc,Iprefunditemdetl" &
                         " Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno" &
                           " And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No " &
                           " And Pbilldetl.It_Code = Meddesc.It_Code" &
                           " And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno" &
                           " And Pbilldetl.It_Code = Iprefunditemdetl.Pd_Code" &
                           " And Pbillmast.Bmc_Slno = Iprefunditemdetl.Rin_Moduleslno" &
                           " And Iprefunditemdetl.Ric_Type = 'PHY'" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" &
                           " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Pbillmast.Bmc_Cacr = 'I' " &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes Ric_Type 'IPV' credit rows linked to Patvisit. Ipparam is joined on the
                ' admission's IPC_MHCODE, and its Ipc_Vscode must equal the credit row's Pc_Code.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'VST' Type," &
                           " Nvl(Rin_Credit,0)  Net" &
                           " From Patvisit,Disbillmast,Procategory,Ipparam,Ipadmiss,Iprefunditemdetl" &
                           " Where Patvisit.Dmc_Slno = Disbillmast.Dmc_Slno" &
                           " And Ipparam.Ipc_Vscode = Procategory.Pc_Code" &
                           " And Ipadmiss.Ip_No = Disbillmast.Ip_No " &
                           " And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE" &
                           " And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno" &
                           " And Patvisit.Vs_Slno = Iprefunditemdetl.Rin_Moduleslno " &
                           " And Iprefunditemdetl.Pc_Code = Ipparam.Ipc_Vscode" &
                           " And Iprefunditemdetl.Ric_Type = 'IPV'" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" &
                           " And Nvl(Patvisit.Vsc_Cancel,'N') =  'N'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Disbillmast.Dmc_Cacr = 'R' " &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes Ric_Type 'ROM' credit rows. These are joined only through Procategory,
                ' with no module-table link.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'RMR' Type," &
                           " Nvl(Rin_Credit,0)  Net" &
                           " From Disbillmast,Procategory,Iprefunditemdetl,Ipadmiss " &
                           " Where Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno and Disbillmast.Ip_No = Ipadmiss.Ip_No" &
                           " And Iprefunditemdetl.Pc_Code = Procategory.Pc_Code" &
                           " And Iprefunditemdetl.Ric_Type = 'ROM'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes the 'SUG' rows whose Sr_Fee is neither 'OT' nor 'DT'; the OTH and SURD
                ' parts cover those two values. A 'SUG' row with a null Sr_Fee matches none of the
                ' three, because both NOT IN and = are not true for null in SQL.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'SUR' Type," &
                           " Nvl(Rin_Credit,0)  Net" &
                           " From Patsurgery,Disbillmast,Ipadmiss,Surmast,Iprefunditemdetl" &
                           " Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No" &
                           " And Patsurgery.Sr_Code = Surmast.Sr_Code " &
                           " And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno" &
                           " And Iprefunditemdetl.Ric_Type = 'SUG'" &
                           " And Iprefunditemdetl.Sr_Fee Not In ('OT','DT')" &
                           " And Nvl(Patsurgery.Src_Cancel,'N') = 'N'" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Disbillmast.Dmc_Cacr = 'R' " &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " and patsurgery.sr_slno=IPREFUNDITEMDETL.RIN_MODULESLNO" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Takes the 'SUG' rows with Sr_Fee 'DT', matched through Patsurdetl on Pc_Code.
                ' The first string here has no leading space, but the preceding Select text ends
                ' in a comma, so the SQL still parses.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                           " Select 'SURD' Type," &
                           "Nvl(Rin_Credit,0)  Net" &
                           " From Disbillmast,Patsurgery,Patsurdetl,Ipadmiss,Procategory,Iprefunditemdetl" &
                           " Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno" &
                           " And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno" &
                           " And Disbillmast.Ip_No = Ipadmiss.Ip_No" &
                           " And Patsurdetl.Pc_Code = Procategory.Pc_Code" &
                           " And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno " &
                           " And Patsurdetl.Pc_Code = Iprefunditemdetl.Pc_Code" &
                           " And Iprefunditemdetl.Ric_Type = 'SUG'" &
                           " And Iprefunditemdetl.Sr_Fee = 'DT'" &
                           " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" &
                           " And Nvl(Patsurgery.Src_Cancel,'N') = 'N'" &
                           " And Nvl(Patsurdetl.Src_Cancel,'N') = 'N'" &
                           " And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N'" &
                           " And Disbillmast.Dmc_Cacr = 'R' " &
                           " And Iprefunditemdetl.Ric_Cacr = 'R'" &
                           " and patsurgery.sr_slno=IPREFUNDITEMDETL.RIN_MODULESLNO" &
                           " And Disbillmast.Dmc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Disbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Closes the derived table. With no GROUP BY, SUM returns exactly one row, and
                ' HAVING drops it when the total is 0. It also drops the row when there are no
                ' rows at all, because NOT (NULL = 0) is not true. Either way the reader is empty
                ' and netamt stays 0.
                vcodeq += " and Iprefunditemdetl.RID_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') )" &
                "  having not  (SUM (Net) = 0 )"
            ElseIf biltype = "OPC" Then
                ' The OPC shape unions five subqueries keyed on Opbillmast.Opc_Slno. For receipt
                ' refunds, Net is Rpn_Groamt minus Rpn_Disamt when Opc_Cacr is 'R'. Under a
                ' scheme, Rpn_Rtdeduct and the copayment come off as well. For example, 1000 gross
                ' with 100 discount, 50 deduction and 90 copayment gives 760 under a scheme, 0
                ' without one, and 900 if Sc_Code is null.
                vcodeq = "select sum(Net) Net from (Select 'OPR' Type," &
                      "Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," &
                      "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)  Net" &
                      " From Opbillmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Prodescription" &
                      " Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno" &
                      " And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno " &
                      " And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt" &
                      " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" &
                      " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" &
                      " And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'" &
                      " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" &
                      " And Refundreceiptmast.Rfc_Cacr = 'O'" &
                      " And Opbillmast.Opc_Slno  = ? "
                ' This is the first of five slno values for OPC; with the hospital filter on there
                ' are ten parameters, alternating slno and hocode.
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Opbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' For bill refunds, unlike the IPC bill part, the scheme case subtracts
                ' Rpn_Rtdeduct as well as the copayment from Rfn_Netamt.
                vcodeq += " and Refundreceiptdetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                           " Union All" &
                          " Select 'BIL' Type," &
                          "Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," &
                          " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)  Net" &
                          " From Opbillmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Prodescription" &
                          " Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno" &
                          " And Billmast.Bmc_Slno = Billdetl.Bmc_Slno" &
                          " And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno" &
                          " And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt" &
                          " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" &
                          " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " &
                          " And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'" &
                          " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" &
                          " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" &
                          " And Refundbillmast.Rfc_Cacr = 'O'" &
                          " And Opbillmast.Opc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Opbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' For pharmacy returns, Pbillmast and Mretdetl must both have Cacr 'O', while the
                ' amount still depends on Opbillmast.Opc_Cacr being 'R'. No deduction is taken
                ' here, only the copayment.
                vcodeq += " and Refundbilldetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                " Union All" &
                " Select 'PBL' Type," &
                "Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mrn_Disamt,0)," &
                "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)  Net" &
                " From Opbillmast,Pbillmast,Pbilldetl,Mretdetl,Meddesc" &
                " Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno" &
                " And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno " &
                " And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno" &
                " And Pbilldetl.It_Code = Mretdetl.It_Code" &
                " And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno " &
                " And Mretdetl.It_Code = Meddesc.It_Code" &
                " And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'" &
                " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" &
                " And Pbillmast.Bmc_Cacr = 'O'" &
                " And Mretdetl.Mrc_Cacr = 'O'" &
                " And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'" &
                " And Opbillmast.Opc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Opbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' Here the Decode keys on Opbillrefundmast.Roc_Cacr, which the WHERE clause
                ' already fixes to 'R'. The amount branch is therefore always taken, and only the
                ' Sc_Code and scheme tests can zero a line.
                vcodeq += " and Mretdetl.MRD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
              " Union All" &
              " Select 'BIL' Type," &
              "Decode(Opbillrefundmast.Roc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," &
              " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)  Net" &
              " From Opbillmast,Opbillrefundmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Prodescription" &
              " Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno" &
              " And Opbillrefundmast.Roc_Slno = Refundbillmast.Roc_Slno" &
              " And Opbillmast.Opc_Slno = Billdetl.Opc_Slno" &
              " And Billmast.Bmc_Slno = Billdetl.Bmc_Slno" &
              " And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno" &
              " And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt" &
              " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" &
              " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" &
              " And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'" &
              " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" &
              " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" &
              " And Refundbillmast.Rfc_Cacr = 'R' " &
              " And Opbillrefundmast.Roc_Cacr = 'R'" &
              " And Opbillmast.Opc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Opbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' These are receipt refunds reached through Opbillrefundmast, with Roc_Cacr and
                ' Rfc_Cacr both 'R'. The closing text of this subquery also ends the derived table
                ' and applies the same HAVING filter as the IPC shape.
                vcodeq += " and Refundbilldetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
              " Union All" &
  " Select 'OPR' Type," &
  "Decode(Opbillrefundmast.Roc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," &
  "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)  Net" &
  " From Opbillmast,Opbillrefundmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Prodescription" &
  " Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno" &
  " And Opbillrefundmast.Roc_Slno = Refundreceiptmast.Roc_Slno" &
  " And Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno" &
  " And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno" &
  " And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt" &
  " And Refundreceiptdetl.Pd_Code = Receiptdetl.Pd_Code " &
  " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" &
  " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" &
  " And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'" &
  " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" &
  " And Refundreceiptmast.Rfc_Cacr = 'R'" &
  " And Opbillrefundmast.Roc_Cacr = 'R'" &
  " And Opbillmast.Opc_Slno  = ? "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Opbillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                vcodeq += " and Refundreceiptdetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') ) having not  (SUM (Net) = 0 )"
            ElseIf biltype = "BIL" Then
                ' The BIL shape is a single subquery keyed on Billdetl.Bmc_Slno. Its date clause
                ' is part of the initial string, so the optional hospital predicate lands after
                ' it. The placeholder order is still slno then hocode. Net follows the OPC bill
                ' rule but tests Refundbillmast.Rfc_Cacr and Billmast.Sc_Code.
                vcodeq = "select sum(Net) Net from (Select 'BIL' Type," &
                        "Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," &
                        " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)  Net" &
                        " From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription" &
                        " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" &
                        " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" &
                        " And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno" &
                        " And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt" &
                        " And Billdetl.Pd_Code = Refundbilldetl.Pd_Code" &
                        " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " &
                        " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" &
                        " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" &
                        " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" &
                        " And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'" &
                        " And Billdetl.Bmc_Slno  = ? " &
                        " and Refundbilldetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                ' The BIL shape has one slno value, or two parameters when the hospital filter is
                ' on.
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Billmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                ' This closes the derived table that the initial string left open, after the
                ' optional hospital predicate.
                vcodeq += ")  having not  (SUM (Net) = 0 )"
            ElseIf biltype = "PBL" Then
                ' The PBL shape is a single subquery keyed on Pbilldetl.Bmc_Slno. Returns are
                ' matched to bill lines on item code, document number, document type and item
                ' serial, and the amount depends on Mretmast.Mrc_Cacr being 'R'. For example, 200
                ' returned with 20 discount and a 30 copayment gives 150 under a scheme.
                vcodeq = "select sum(Net) Net from (Select 'PBL' Type," &
                        " Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," &
                        "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)  Net" &
                        " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc" &
                        " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno" &
                        " And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno" &
                        " And Pbilldetl.It_Code = Mretdetl.It_Code" &
                        " And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno" &
                        " And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype" &
                        " And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno" &
                        " And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno" &
                        " And Mretdetl.It_Code = Meddesc.It_Code" &
                        " And Nvl(Mretmast.Mrc_Cancel,'N') = 'N'" &
                        " And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'" &
                        " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" &
                        " And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N'" &
                        " And Pbilldetl.Bmc_Slno  = ? " &
                        " and Mretdetl.MRD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    ' Unquoted Oracle identifiers are not case-sensitive, so PBillmast here names
                    ' the same table as Pbillmast in the FROM list.
                    vcodeq &= " AND PBillmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                vcodeq += ")  having not  (SUM (Net) = 0 )"
            ElseIf biltype = "OPR" Then
                ' The OPR shape is a single subquery keyed on Receiptdetl.Rpc_Slno. Refunds with
                ' Rfc_Cacr 'C' or 'R' are joined, but the Decode returns an amount only for 'R',
                ' so 'C' refunds add 0 to the total. The formula otherwise matches the OPC receipt
                ' rule, using Receiptmast.Sc_Code.
                vcodeq = "select sum(Net) Net from (Select 'OPR' Type," &
                        " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," &
                        "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)  Net" &
                        " From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription" &
                        " Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" &
                        " And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno" &
                        " And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt" &
                        " And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code" &
                        " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" &
                        " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" &
                        " And Receiptmast.Rpc_Cacr = 'R'" &
                        " And Refundreceiptmast.Rfc_Cacr In ('C','R')" &
                        " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" &
                        " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" &
                        " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" &
                        " And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N'" &
                        " And Receiptdetl.Rpc_Slno  = ? " &
                        " and Refundreceiptdetl.RFD_DATE > To_Date('" & Format(submdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                DbCom.Parameters.AddWithValue("@slno", If(billslno, ""))
                If multihosp = "Y" Then
                    vcodeq &= " AND Receiptmast.mh_code=?"
                    DbCom.Parameters.AddWithValue("@hocode", Convert.ToString(HttpContext.Current.Session("hoCode")))
                End If
                vcodeq += ")  having not  (SUM (Net) = 0 )"
            End If
            ' Any other biltype leaves vcodeq empty. ExecuteReader then throws because no command
            ' text is set, and the Catch returns 0.
            DbCom.CommandText = vcodeq

            ' The reader is closed by the Using block before the connection is disposed in
            ' Finally.
            Using dbdatareadr As OleDbDataReader = DbCom.ExecuteReader
                credit.Load(dbdatareadr)
            End Using
            ' The HAVING filter can leave no row, and a returned SUM can still be DBNull, so both
            ' are checked before converting.
            If credit.Rows.Count > 0 AndAlso Not IsDBNull(credit.Rows(0)(0)) Then
                netamt = Convert.ToDouble(credit.Rows(0)(0))
            End If
            ' Assigning to the function name sets the return value without leaving the method, so
            ' Finally still runs.
            GetRefundData = netamt
        Catch ex As Exception
            ' The log line records the declaring class, the method name, the exception message and
            ' the current request's RawUrl. This depends on HttpContext.Current being available,
            ' which holds during a web request.
            assett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure from building or running the query, including an unrecognised biltype,
            ' is reported to the caller as a zero refund.
            GetRefundData = 0
        Finally
            ' Runs on both the success and failure paths; disposing the connection also closes it.
            DbCom.Dispose()
            dbcon.Dispose()
        End Try
    End Function
End Class
