' Each function fetches one block of inpatient billing or lookup data and returns it as a
' DataTable. Every call opens its own OleDb connection from AppSettings.GetConnectionString,
' builds SQL text with positional "?" markers, loads the reader into a new table and disposes the
' command and connection in Finally. OleDb binds parameters by position, not by name, so each
' AddWithValue call must come in the same order as its "?" in the finished text. On any exception
' the method logs through SaveTextToFile and returns Nothing, so callers must tell Nothing apart
' from an empty table. Both the session lookups and the error log read HttpContext.Current, so
' these methods expect to run inside a web request.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Looks up the staff credit company code and payroll value from VW_OPPARAM for the current
    ''' session's hospital code, and adds that company's CUSTOMER name through an inner join. If the
    ''' code has no matching customer, the join drops the row and the table comes back empty.
    ''' </summary>
    Public Function GetStaffcreditcustomer() As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSql = " select VW_OPPARAM.OPC_STAFFCRCOCODE ,VW_OPPARAM.OPC_PAYROLL ,CUSTOMER.CUC_NAME  "

            strSql = strSql + "from VW_OPPARAM,customer "
            strSql = strSql + "where CUSTOMER.CU_CODE =VW_OPPARAM.OPC_STAFFCRCOCODE and VW_OPPARAM.MH_CODE=?"
            ' A missing "HoCode" session entry becomes DBNull. "MH_CODE = NULL" is never true in
            ' SQL, so the result is an empty table, not an error.
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log line holds the class and method names, the exception message and the
            ' request's raw URL, and the exception itself is passed along too.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of rethrowing means a failed query and a caller's null
            ' check are the only signal. An empty DataTable means the query ran and matched
            ' nothing.
            Return Nothing
        Finally
            ' Finally runs after dt.Load has already copied every row, so disposing here does not
            ' affect the returned table.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per uncancelled PATSERVICE line for the given ipno, labelled by its category
    ''' and product description through the PRODESCRIPTION, PROGROUP and PROCATEGORY chain. NVL
    ''' turns missing quantity, rate and discount into 0, so every amount column is numeric.
    ''' </summary>
    Public Function GetServiceDetailedPrint(ByVal ipno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""

        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSql = strSql & "SELECT PROCATEGORY.PC_CODE PC_CODE , "
            strSql = strSql & "  PROCATEGORY.PCC_DESC PCCDESC, "
            strSql = strSql & "  (PRODESCRIPTION.PDC_DESC)PDC_DESC, "
            strSql = strSql & "  TO_CHAR(PATSERVICE.SVD_DATE,'dd/MM/yyyy')SVD_DATE, "
            strSql = strSql & "  NVL(PATSERVICE.SVN_QTY,0)QTY, "
            strSql = strSql & "  NVL(PATSERVICE.SVN_RATE,0)RATE, "

            ' Example: SVN_QTY 2, SVN_RATE 150 and SVN_DISAMT 30 give GROSS 300, DISCOUNT 30 and
            ' NetAmount 270.
            strSql = strSql & "  (NVL(PATSERVICE.SVN_QTY,0) * NVL(PATSERVICE.SVN_RATE,0)) GROSS, "
            strSql = strSql & "  (NVL(SVN_DISAMT,0)) DISCOUNT, "
            strSql = strSql & "  (((NVL(PATSERVICE.SVN_RATE,0) * NVL(PATSERVICE.SVN_QTY,0) - NVL(SVN_DISAMT,0)) )) NetAmount, "

            ' Where RPC_SCHEME is 'N' or NULL, the patient pays the full net amount, as in 270
            ' from the example above. Where it is 'Y', PTPAY is IP_COPAYMENT alone, so a copayment
            ' of 50 gives PTPAY 50.
            strSql = strSql & "  (DECODE(NVL(RPC_SCHEME,'N'),'N',((NVL(PATSERVICE.SVN_QTY,0) * NVL(PATSERVICE.SVN_RATE,0)) - NVL(SVN_DISAMT,0)),NVL(PATSERVICE.IP_COPAYMENT,0))) PTPAY, "
            ' This DECODE defaults to 0, so NONINSURD is 0, not NULL, for scheme 'Y' rows.
            strSql = strSql & "  (DECODE(NVL(RPC_SCHEME,'N'),'N',((NVL(PATSERVICE.SVN_QTY,0) * NVL(PATSERVICE.SVN_RATE,0)) - NVL(SVN_DISAMT,0)),0)) NONINSURD, "
            ' COPAY is the reverse of NONINSURD. With the figures above, scheme 'N' gives
            ' NONINSURD 270 and COPAY 0, while scheme 'Y' gives NONINSURD 0 and COPAY 50.
            strSql = strSql & "  (DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATSERVICE.IP_COPAYMENT,0),0)) COPAY "

            strSql = strSql & "FROM PATSERVICE, "
            strSql = strSql & "  PROCATEGORY, "
            strSql = strSql & "  PROGROUP, "
            strSql = strSql & "  PRODESCRIPTION "
            strSql = strSql & "WHERE PATSERVICE.PD_CODE    = PRODESCRIPTION.PD_CODE "
            strSql = strSql & "AND PRODESCRIPTION.PG_CODE  = PROGROUP.PG_CODE "
            strSql = strSql & "AND PROGROUP.PC_CODE        = PROCATEGORY.PC_CODE "
            strSql = strSql & "AND (PATSERVICE.IP_NO       = ?) "
            ' A Nothing ipno is sent as DBNull, so no PATSERVICE row matches and the table is
            ' empty.
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "AND (PATSERVICE.SVC_CANCEL IS NULL) "
            ' The ordinals sort by the second and third select columns, PCCDESC and then PDC_DESC.
            ' Inserting a column ahead of them changes the sort.
            strSql = strSql & "ORDER BY 2,3"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns uncancelled PATVISIT charges for the ipno, one summed row per visit type, doctor,
    ''' visit date, scheme and copayment. Every row carries the single PROCATEGORY whose code is
    ''' IPPARAM.IPC_VSCODE for the session's hospital code.
    ''' </summary>
    Public Function GetVisitDetailedPrint(ByVal ipno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""

        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSql = strSql & "SELECT PROCATEGORY.PC_CODE, "
            strSql = strSql & "  PROCATEGORY.PCC_DESC, "
            ' Oracle treats a NULL operand of || as empty text, so a missing doctor name still
            ' gives a DocDesc such as "<visit type>, Dr.".
            strSql = strSql & "  VISITYPE.VSC_DESC || ', Dr.' || DOCTOR.DOC_NAME DocDesc, "
            strSql = strSql & "  TO_CHAR(PATVISIT.VSD_DATE,'dd/MM/yyyy')VSD_DATE, "
            ' QTY is the constant 1 even when several visits are summed into one row. Example: two
            ' visits on the same date with rates 500 and 500 and discounts 0 and 100 give GROSS
            ' 1000, DISCOUNT 100, NetAmount 900 and QTY 1.
            strSql = strSql & "  1 QTY, "
            strSql = strSql & "  SUM(NVL(PATVISIT.VSN_RATE,0)) GROSS, "
            strSql = strSql & "  SUM(NVL(PATVISIT.VSN_DISAMT,0)) DISCOUNT, "
            strSql = strSql & "  SUM(((NVL(PATVISIT.VSN_RATE,0)                               - NVL(PATVISIT.VSN_DISAMT,0)))) NetAmount, "
            strSql = strSql & "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',(NVL(PATVISIT.VSN_RATE,0) - NVL(PATVISIT.VSN_DISAMT,0)),NVL(PATVISIT.VSN_COPAYMENT,0))) PTPAY, "
            strSql = strSql & "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',(NVL(PATVISIT.VSN_RATE,0) - NVL(PATVISIT.VSN_DISAMT,0)),0)) NONINSURD, "
            strSql = strSql & "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATVISIT.VSN_COPAYMENT,0),0)) COPAY "
            strSql = strSql & "FROM PATVISIT, "
            strSql = strSql & "  PROCATEGORY, "
            strSql = strSql & "  IPPARAM, "
            strSql = strSql & "  VISITYPE, "
            strSql = strSql & "  DOCTOR "
            ' The category comes from IPPARAM rather than from the visit itself. If no IPPARAM row
            ' exists for the session's hospital code, the whole result is empty.
            strSql = strSql & "WHERE PROCATEGORY.PC_CODE = IPPARAM.IPC_VSCODE "
            strSql = strSql & "AND PATVISIT.IP_NO        = ? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "AND (PATVISIT.VSC_CANCEL IS NULL) "
            strSql = strSql & "AND VISITYPE.VS_CODE      = PATVISIT.VS_CODE "
            strSql = strSql & "AND PATVISIT.DO_CODE      = DOCTOR.DO_CODE "
            strSql = strSql & "AND IPPARAM.MH_CODE = ? "
            ' This is the second "?" in the text, after the ipno marker, so it must stay the
            ' second parameter added.
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            ' Because VSN_COPAYMENT and RPC_SCHEME are grouping keys, visits that differ in scheme
            ' or copayment stay on separate rows even when they share doctor, type and date.
            strSql = strSql & "GROUP BY PC_CODE, "
            strSql = strSql & "  PCC_DESC, "
            strSql = strSql & "  VSN_COPAYMENT, "
            strSql = strSql & "  RPC_SCHEME, "
            strSql = strSql & "  VSC_DESC, "
            strSql = strSql & "  DOC_NAME, "
            strSql = strSql & "  VSD_DATE "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Combines uncancelled bills with BMC_CACR 'I' for the ipno, and the refunds raised against
    ''' their lines, into one row per category, description, bill date, quantity and rate. Both "?"
    ''' markers take the same ipno.
    ''' </summary>
    Public Function GetLabDetailedPrint(ByVal ipno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""

        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSql = strSql & "SELECT Pc_COde PC_CODE, "
            strSql = strSql & "  Pcc_Desc pccdesc, "
            strSql = strSql & "  pdc_desc pdcdesc, "
            strSql = strSql & "  BMD_DATE dte, "
            strSql = strSql & "  Pdn_Qty Qty, "
            strSql = strSql & "  Pdn_Rate Rate, "
            strSql = strSql & "  SUM(NVL(Gross,0))Gross, "
            strSql = strSql & "  SUM(NVL(Discount,0))Discount, "
            strSql = strSql & "  SUM(NVL(Refund,0))Refund, "
            strSql = strSql & "  SUM(NVL(Netamount,0))Netamount, "
            strSql = strSql & "  SUM(NVL(Ptpay,0))Ptpay, "
            strSql = strSql & "  SUM(NVL(Noninsurd,0))Noninsurd, "
            strSql = strSql & "  SUM(NVL(copayment,0))copayment, "
            strSql = strSql & "  SUM(NVL(refundptpay,0))refundptpay "
            strSql = strSql & "FROM "
            ' The inner query first sums sale amounts per product line. The UNION ALL branch below
            ' produces refund amounts in the same column layout, and the outer query then adds the
            ' two together.
            strSql = strSql & "  (SELECT billdetl.Pd_Code, "
            strSql = strSql & "    Procategory.Pc_Code PC_CODE, "
            strSql = strSql & "    Procategory.Pcc_Desc, "
            strSql = strSql & "    Prodescription.pdc_desc, "
            strSql = strSql & "    TO_CHAR(Billdetl.BMD_DATE,'dd/MM/yyyy') BMD_DATE, "
            strSql = strSql & "    NVL(Billdetl.Pdn_Qty,0)Pdn_Qty, "
            strSql = strSql & "    NVL(Billdetl.Pdn_Rate,0)Pdn_Rate, "
            strSql = strSql & "    SUM(NVL(Billdetl.Pdn_Rate,0) * NVL(Billdetl.Pdn_Qty,0)) Gross, "
            strSql = strSql & "    SUM(NVL(Billdetl.Bmn_Disamt,0)) Discount, "
            strSql = strSql & "    0 Refund, "
            strSql = strSql & "    SUM(((NVL(Billdetl.Pdn_Rate,0)                                * NVL(Billdetl.Pdn_Qty,0)) - NVL(Billdetl.Bmn_Disamt,0))) NetAMount, "
            strSql = strSql & "    SUM(DECODE(NVL(Rpc_Scheme,'N'),'N',((NVL(Billdetl.Pdn_Rate,0) * NVL(Billdetl.Pdn_Qty,0)) - NVL(Billdetl.Bmn_Disamt,0)),NVL(Billdetl.Rpn_Copayment,0))) Ptpay, "
            ' This DECODE has no default, so lines with scheme 'Y' give NULL here, and SUM skips
            ' them. The outer NVL(Noninsurd,0) turns a group with only 'Y' lines into 0.
            strSql = strSql & "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',((NVL(Billdetl.Pdn_Rate,0) * NVL(Billdetl.Pdn_Qty,0)) - NVL(Billdetl.Bmn_Disamt,0)))) Noninsurd, "
            strSql = strSql & "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(Billdetl.Rpn_Copayment,0),0)) Copayment, "
            strSql = strSql & "    0 Refundptpay "
            strSql = strSql & "  FROM Billdetl, "
            strSql = strSql & "    Billmast, "
            strSql = strSql & "    Procategory, "
            strSql = strSql & "    Prodescription, "
            strSql = strSql & "    Progroup "
            strSql = strSql & "  WHERE Billmast.Bmc_Slno          = Billdetl.Bmc_Slno "
            strSql = strSql & "  AND Billmast.Ip_No               =? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "  AND Billmast.Bmc_Cacr            = 'I' "
            strSql = strSql & "  AND NVL(Billmast.Bmc_Cancel,'N') = 'N' "
            strSql = strSql & "  AND Billdetl.Pd_Code             = Prodescription.Pd_Code "
            strSql = strSql & "  AND Progroup.Pg_Code             = Prodescription.Pg_Code "
            strSql = strSql & "  AND Procategory.Pc_Code          = Progroup.Pc_Code "
            strSql = strSql & "  GROUP BY billdetl.Pd_Code, "
            strSql = strSql & "    Procategory.Pc_Code, "
            strSql = strSql & "    Procategory.Pcc_Desc, "
            strSql = strSql & "    Prodescription.pdc_desc, "
            strSql = strSql & "    Billdetl.BMD_DATE, "
            strSql = strSql & "    Billdetl.Pdn_Qty, "
            strSql = strSql & "    Billdetl.Pdn_Rate "
            ' Oracle takes UNION ALL column names from the first branch, and the outer query
            ' refers to those names. Columns are matched by position, so both branches must keep
            ' the same column order.
            strSql = strSql & "  UNION ALL "
            strSql = strSql & "  SELECT Refundbilldetl.Pd_Code, "
            strSql = strSql & "    Procategory.Pc_Code, "
            strSql = strSql & "    Procategory.Pcc_Desc, "
            strSql = strSql & "    Prodescription.pdc_desc, "
            strSql = strSql & "    TO_CHAR(Billdetl.BMD_DATE,'dd/MM/yyyy') BMD_DATE, "
            strSql = strSql & "    NVL(Billdetl.Pdn_Qty,0)Pdn_Qty, "
            strSql = strSql & "    NVL(Billdetl.Pdn_Rate,0)Pdn_Rate, "
            ' Refund rows add nothing to gross, discount or patient pay. They report the refunded
            ' net both as a positive Refund and as a negative Netamount, so the outer sum nets it
            ' off.
            strSql = strSql & "    0 Gross, "
            strSql = strSql & "    0 Discount, "
            strSql = strSql & "    SUM(NVL(RFN_NETAMT,0)) Refund, "
            strSql = strSql & "    SUM(NVL(RFN_NETAMT,0)) * -1 Netamount, "
            strSql = strSql & "    0 Ptpay, "
            strSql = strSql & "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(RFN_NETAMT,0),0))      *-1 Noninsurd, "
            strSql = strSql & "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',0,NVL(Rpn_Rtcopayment,0))) *-1 Copayment, "
            ' Refundptpay stays positive: RFN_NETAMT for scheme 'N' lines, or the refunded
            ' copayment Rpn_Rtcopayment for scheme 'Y' lines.
            strSql = strSql & "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(RFN_NETAMT,0),NVL(Rpn_Rtcopayment,0))) Refundptpay "
            strSql = strSql & "  FROM Refundbilldetl, "
            strSql = strSql & "    Billdetl, "
            strSql = strSql & "    Billmast, "
            strSql = strSql & "    Procategory, "
            strSql = strSql & "    Prodescription, "
            strSql = strSql & "    Progroup "
            ' A refund is tied to its bill line by serial number, product code and Bmc_Cnt
            ' together. Refunds whose Rfc_Cancel is anything other than NULL or 'N' are excluded.
            strSql = strSql & "  WHERE Refundbilldetl.Bmc_Slno          = Billdetl.Bmc_Slno "
            strSql = strSql & "  AND Refundbilldetl.Pd_Code             = Billdetl.Pd_Code "
            strSql = strSql & "  AND Billdetl.Bmc_Cnt                   = Refundbilldetl.Bmc_Cnt "
            strSql = strSql & "  AND NVL(Refundbilldetl.Rfc_Cancel,'N') = 'N' "
            strSql = strSql & "  AND Billmast.Bmc_Slno                  = Billdetl.Bmc_Slno "
            strSql = strSql & "  AND Billmast.Ip_No                     =? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "  AND Billmast.Bmc_Cacr                  = 'I' "
            strSql = strSql & "  AND NVL(Billmast.Bmc_Cancel,'N')       = 'N' "
            strSql = strSql & "  AND Billdetl.Pd_Code                   = Prodescription.Pd_Code "
            strSql = strSql & "  AND Progroup.Pg_Code                   = Prodescription.Pg_Code "
            strSql = strSql & "  AND Procategory.Pc_Code                = Progroup.Pc_Code "
            strSql = strSql & "  GROUP BY Refundbilldetl.Pd_Code, "
            strSql = strSql & "    Procategory.Pc_Code, "
            strSql = strSql & "    Procategory.Pcc_Desc, "
            strSql = strSql & "    Prodescription.pdc_desc, "
            strSql = strSql & "    Billdetl.BMD_DATE, "
            strSql = strSql & "    Billdetl.Pdn_Qty, "
            strSql = strSql & "    Billdetl.Pdn_Rate "
            strSql = strSql & "  ) "
            ' Example: a sale of quantity 1 at rate 400 with no discount, fully refunded with
            ' RFN_NETAMT 400, merges into one row with Gross 400, Refund 400 and Netamount 0.
            ' Pd_Code is not a grouping key here, so different products with equal description,
            ' date, quantity and rate merge too.
            strSql = strSql & "GROUP BY PC_Code, "
            strSql = strSql & "  Pcc_Desc, "
            strSql = strSql & "  pdc_desc, "
            strSql = strSql & "  BMD_DATE, "
            strSql = strSql & "  Pdn_Qty, "
            strSql = strSql & "  Pdn_Rate"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns pharmacy bill lines for the ipno from uncancelled bills whose BMC_CACR is 'I', with
    ''' item description, doctor code, scheme and copayment. The query uses three "?" markers, all
    ''' bound to ipno, in the order of the two subqueries and then the main WHERE clause.
    ''' </summary>
    Public Function GetPharmacyDetailedPrint(ByVal ipno As String, Optional mhcode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""

        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSql = strSql & "SELECT pbillmast.IP_NO , "
            strSql = strSql & "  TO_CHAR(pbilldetl.BMD_DATE,'dd/MM/yyyy') BMD_DATE, "
            strSql = strSql & "  pbillmast.DO_CODE, "
            strSql = strSql & "  meddesc.ITC_DESC, "
            strSql = strSql & "  (NVL(pbilldetl.BDN_QTY, 0))QTY, "
            strSql = strSql & "  NVL (pbilldetl.ITN_MRP, 0)RATE, "
            ' GROSS and NETAMT are wrapped in TO_CHAR, so they reach the DataTable as text while
            ' QTY, RATE and DISCOUNT stay numeric. Example: quantity 3 at MRP 20 with discount 5
            ' gives GROSS "60" and NETAMT "55".
            strSql = strSql & "  TO_CHAR((NVL(pbilldetl.BDN_QTY, 0) * NVL (pbilldetl.ITN_MRP, 0))) GROSS, "
            strSql = strSql & "  (NVL(pbilldetl.BMN_DISAMT, 0))DISCOUNT, "
            strSql = strSql & "  TO_CHAR((NVL(pbilldetl.BDN_QTY, 0) * NVL (pbilldetl.ITN_MRP, 0))- (NVL(pbilldetl.BMN_DISAMT, 0)))NETAMT, "
            strSql = strSql & "  NVL(pbilldetl.RPN_COPAYMENT,0)COPAYMENT, "
            strSql = strSql & "  NVL(pbilldetl.RPC_SCHEME,'N') RPC_SCHEME, "
            ' This subquery and the next total the pharmacy bill lines for the ipno on uncancelled
            ' bills whose BMC_CACR is 'I', and repeat that total on every row. Read it once
            ' rather than summing it over rows.
            strSql = strSql & "  (SELECT SUM(DECODE(NVL(Pbilldetl.Rpc_Scheme,'N'),'N',NVL(pbilldetl.Bdn_Amount,0),0)) "
            strSql = strSql & "  FROM Pbilldetl, "
            strSql = strSql & "    Pbillmast "
            strSql = strSql & "  WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql = strSql & "  and pbillmast.IP_NO               =? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "  AND NVL(pbillmast.BMC_CANCEL,'N') ='N' "
            strSql = strSql & "  AND pbillmast.BMC_CACR            = 'I' "
            strSql = strSql & "  ) noninsured, "
            ' For scheme 'N' lines, patpay counts Bdn_Amount in full; for other schemes it counts
            ' only RPN_COPAYMENT.
            strSql = strSql & "  (SELECT SUM(DECODE(NVL(Pbilldetl.Rpc_Scheme,'N'),'N',NVL(pbilldetl.Bdn_Amount,0),NVL(pbilldetl.RPN_COPAYMENT,0))) "
            strSql = strSql & "  FROM Pbilldetl, "
            strSql = strSql & "    Pbillmast "
            strSql = strSql & "  WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql = strSql & "  and pbillmast.IP_NO               =? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "  AND NVL(pbillmast.BMC_CANCEL,'N') ='N' "
            strSql = strSql & "  AND pbillmast.BMC_CACR            = 'I' "
            strSql = strSql & "  ) patpay  "
            strSql = strSql & "FROM pbillmast, "
            strSql = strSql & "  PBILLDETL, "
            strSql = strSql & "  meddesc "
            strSql = strSql & "WHERE pbillmast.IP_NO               =? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "AND (NVL(pbillmast.BMC_CANCEL,'N') ='N') "
            strSql = strSql & "AND pbillmast.BMC_CACR              = 'I' "
            strSql = strSql & "AND PBILLMAST.BMC_SLNO              = PBILLDETL.BMC_SLNO "
            strSql = strSql & "AND meddesc.it_code                 = pbilldetl.it_code "
            ' The grouping has no aggregate over the main rows. Lines that are equal in every
            ' grouped column therefore come back as a single row.
            strSql = strSql & "GROUP BY pbillmast.IP_NO, "
            strSql = strSql & "  pbilldetl.BMD_DATE, "
            strSql = strSql & "  pbillmast.DO_CODE, "
            strSql = strSql & "  pbilldetl.BDN_QTY, "
            strSql = strSql & "  pbilldetl.ITN_MRP, "
            strSql = strSql & "  pbilldetl.BDN_QTY, "
            strSql = strSql & "  pbilldetl.ITN_MRP, "
            strSql = strSql & "  pbilldetl.BMN_DISAMT, "
            strSql = strSql & "  meddesc.ITC_DESC, "
            strSql = strSql & "  pbilldetl.RPN_COPAYMENT, "
            strSql = strSql & "  pbilldetl.RPC_SCHEME"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the room and bed allocations held under the ipno at the given hospital code, one row
    ''' per allocation with occupancy and release times, room type and who occupied it. Here the
    ''' hospital code comes from the mhcode argument, not from the session.
    ''' </summary>
    Public Function GetPatientRoomRentdetailprint(ipno As String, mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql As String = ""

        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            strSql = strSql & "SELECT RM.RMC_MHCODE , "
            strSql = strSql & "  RM.RMC_RTCODE, "
            strSql = strSql & "  RM.BD_CODE, "
            strSql = strSql & "  BD.BDC_NO, "
            strSql = strSql & "  RM.RM_SLNO, "
            strSql = strSql & "  RT.rtc_desc,nvl(RM.BDC_MINHOUR,'0')BDC_MINHOUR,  "
            ' The 'hh:mi' format uses a 12-hour clock with an AM or PM marker, so callers that
            ' parse these strings must use a matching pattern.
            strSql = strSql & "  TO_CHAR(RM.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM')  AS RMD_OCCUPDATE , "
            strSql = strSql & "  TO_CHAR(RM.RMD_RELESEDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_RELESEDATEDet, "
            ' RMD_RELESEDATEDet is NULL while an allocation is still open, but RMD_RELESEDATE
            ' falls back to the database's current time. Callers can use the first to spot open
            ' stays and the second to measure duration up to now.
            strSql = strSql & "  TO_CHAR(NVL(RM.RMD_RELESEDATE,sysdate),'dd/MM/yyyy hh:mi:ss AM')RMD_RELESEDATE , "
            strSql = strSql & "  '0' RDN_DISCOUNTPER,RM.RMC_RELESETYPE,  "
            strSql = strSql & "  RM.RMC_OCCUPBY, "
            strSql = strSql & "  CASE "
            ' Occupancy codes other than 'P' and 'B' fall through the CASE and give a NULL
            ' PATIENTTYPE.
            strSql = strSql & "    WHEN RM.RMC_OCCUPBY='P' "
            strSql = strSql & "    THEN 'PATIENT' "
            strSql = strSql & "    WHEN RM.RMC_OCCUPBY='B' "
            strSql = strSql & "    THEN 'BYSTANDER' "
            strSql = strSql & "  END AS PATIENTTYPE, "
            ' Days and Rent come back as the constant strings '0' and '0.00'. This query computes
            ' neither value.
            strSql = strSql & "  '0' Days, "
            strSql = strSql & "  '0.00' Rent,RM.BDC_HOUR "
            strSql = strSql & "FROM RMALL RM , "
            strSql = strSql & "  BED BD, "
            strSql = strSql & "  ROOMTYPE RT "
            strSql = strSql & "WHERE RM.BD_CODE  = BD.BD_CODE "
            ' The (+) is an Oracle outer join on ROOMTYPE, so an allocation whose room type code
            ' has no match still appears, with a NULL rtc_desc.
            strSql = strSql & "AND RM.RMC_RTCODE =RT.RT_CODE(+) "
            strSql = strSql & "AND RM.IP_NO      = ? "
            cmd.Parameters.AddWithValue("?", If(ipno, CObj(DBNull.Value)))
            strSql = strSql & "AND RM.RMC_MHCODE = ? "
            ' mhcode is the second "?" and must follow the ipno parameter. A Nothing value becomes
            ' DBNull and matches no rows.
            cmd.Parameters.AddWithValue("?", If(mhcode, CObj(DBNull.Value)))
            strSql = strSql & "GROUP BY RM.RMC_MHCODE , "
            strSql = strSql & "  BD.BDC_NO, "
            strSql = strSql & "  RM.RM_SLNO, "
            strSql = strSql & "  RT.rtc_desc, "
            strSql = strSql & "  RM.RMD_OCCUPDATE, "
            strSql = strSql & "  RM.RMD_RELESEDATE, "
            strSql = strSql & "  RM.RMC_OCCUPBY, "
            strSql = strSql & "  RM.RMC_RTCODE, "
            strSql = strSql & "  RM.BD_CODE, "
            strSql = strSql & "  RM.BDC_MINHOUR, "
            strSql = strSql & "  RM.BDC_HOUR, "
            strSql = strSql & "  RM.RMC_RELESETYPE "
            strSql = strSql & "ORDER BY RM.RMD_OCCUPDATE, "
            strSql = strSql & "  RT.rtc_desc ASC"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
