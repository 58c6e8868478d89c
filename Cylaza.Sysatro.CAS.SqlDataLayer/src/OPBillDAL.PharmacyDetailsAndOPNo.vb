' Reads the pharmacy bill lines for one or more bill serial numbers and obtains a generated OP
' number from a database function. Each method opens its own OleDb connection from the AppSettings
' connection string, runs one parameterized command and disposes the command and connection in
' Finally. On any exception the method logs the message, the method name and the current request
' URL through SaveTextToFile and returns Nothing. The two methods share no state and can be called
' in any order.
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Web
Partial Public Class OPBillDAL


    Public Function GetPharmacyDetails(ByVal bmcslno As String) As DataTable
        Dim objsettings As New AppSettings
        Dim dtPharmacyDetails As DataTable
        Dim oconn As OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        oconn = New OleDb.OleDbConnection
        Dim sqlStr As String = ""
        dtPharmacyDetails = New DataTable
        Try
            oconn.ConnectionString = objsettings.GetConnectionString
            oconn.Open()
            oCmd.Connection = oconn
            ''''''''' Select Desc,BatchNo,ExpDate,Loose,Amount,Retqty,DisAmt,Desc from Billing Detail Table ''''''''''''''''''''
            Dim slnoMarkers As New List(Of String)
            ' The input is a comma-separated list whose items may be single-quoted SQL literals.
            ' Each item is trimmed, surrounding quotes are stripped and doubled quotes are
            ' unescaped, so "'B1', 'O''K'" yields B1 and O'K. A Nothing input makes Split throw,
            ' which the Catch turns into a Nothing result.
            For Each slnoItem As String In bmcslno.Split(","c)
                Dim slnoValue As String = slnoItem.Trim()
                If slnoValue.Length >= 2 AndAlso slnoValue.StartsWith("'") AndAlso slnoValue.EndsWith("'") Then
                    slnoValue = slnoValue.Substring(1, slnoValue.Length - 2).Replace("''", "'")
                End If
                ' OleDb binds "?" parameters by position, so each marker is added in the same loop
                ' pass as its value to keep the IN list and the parameter order aligned.
                slnoMarkers.Add("?")
                oCmd.Parameters.AddWithValue("?", slnoValue)
            Next

            ' The Bill CTE derives a unit Rate from MRP by Itc_Mrptype: 'N' keeps MRP, 'B' divides
            ' by pack and strip, and any other value divides by strip only. With MRP 120, pack 2
            ' and strip 10, 'B' gives 6 and any other non-'N' type gives 12. Billitem is 'Y' when
            ' Opc_Slno is null and 'N' otherwise. The Refund CTE totals the non-cancelled return
            ' lines with Mrc_Cacr 'O' for each bill item key. The final select outer-joins Refund
            ' so items with no returns still appear, and subtracts the returned amounts from the
            ' billed ones, so a billed CGST of 10 with returns totalling 4 reports 6. Rows come
            ' back ordered by BDN_SLNO.
            sqlStr = " With Bill as  " & _
"(      " & _
"SELECT Itc_Desc, Pbilldetl.It_Code,Pbilldetl.Itc_Batchno,Pbilldetl.Itd_Expdate,Pbilldetl.Bdn_Qty,Pbilldetl.Bdn_Loose,Pbilldetl.Bdn_Amount, " & _
"       Pbilldetl.Bdn_Retqty,Pbilldetl.Bdn_Retlos,NVL (Pbilldetl.Rpc_Scheme, 'N') Rpc_Scheme,Pbilldetl.Bmn_Disamt,Pbilldetl.Rpn_Copaymentper,        " & _
"       DECODE (Pbilldetl.Itc_Mrptype,'N', Pbilldetl.Itn_Mrp,'B', Pbilldetl.Itn_Mrp / Pbilldetl.Itn_Pack / Pbilldetl.Itn_Strip, " & _
"       Pbilldetl.Itn_Mrp / Pbilldetl.Itn_Strip) Rate,Pbilldetl.Bmn_Disper,Pbilldetl.Bmc_Slno,Pbilldetl.Itc_Docno,Pbilldetl.Itc_Doctype,Pbilldetl.Itc_Slno, " & _
"       Pbilldetl.Itn_Strip,Pbilldetl.Itn_Mrp,Pbilldetl.Itc_Mrptype,Pbilldetl.Itn_Pack,Pbilldetl.BDN_SLNO,DECODE (NVL (Opc_Slno, NULL), NULL, 'Y', 'N') Billitem, " & _
"       NVL (Pbilldetl.Pbn_Itn_Breakqty, Meddesc.Itn_Breakqty) Itn_Breakqty,Ins_Phdtlapprovalcode,Ins_Medappreq Bmc_Approvalreq, " & _
"       Doctor.Doc_Name,nvl(Pbilldetl.Bdn_Refundop,0) Bdn_Refundop,nvl(Pbilldetl.Rpn_Copayment,0) Rpn_Copayment,0 Deduct,0 Deductper, " & _
"       NVL (Txn_Salper, 0) Txn_Salper,NVL (Bdn_Tottaxch, 0) Bdn_Tottaxch,NVL (Bdn_Tottaxcr, 0) Bdn_Tottaxcr,NVL (Bdn_Sgstamt, 0) Bdn_Sgstamt, " & _
"       NVL (Bdn_Cgstamt, 0) Bdn_Cgstamt,NVL (Bdn_Taxsplit1ch, 0) Bdn_Taxsplit1ch,NVL (Bdn_Taxsplit2ch, 0) Bdn_Taxsplit2ch, " & _
"       NVL (Bdn_Taxsplit1cr, 0) Bdn_Taxsplit1cr,NVL (Bdn_Taxsplit2cr, 0) Bdn_Taxsplit2cr, " & _
"       Nvl(Pbilldetl.Pbn_Cessper,0) Cessper, " & _
"       Nvl(Pbilldetl.Bmn_Cess,0) Cess " & _
"  FROM Pbilldetl,Meddesc,Pbillmast,Doctor " & _
" WHERE     (Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno) " & _
"       AND Pbilldetl.It_Code = Meddesc.It_Code " & _
"       AND (Pbillmast.Do_Code = Doctor.Do_Code) " & _
"       AND Pbilldetl.Bmc_Slno IN (" & String.Join(",", slnoMarkers) & ") " & _
" ), " & _
" Refund as " & _
"( " & _
"    SELECT  bill.Bmc_Slno,Bill.It_Code ,Bill.Itc_Docno ,Bill.Itc_Doctype,Bill.Itc_Slno, " & _
"            0 RPN_RTDEDUCT, " & _
"            SUM (NVL (a.RPN_RTCOPAYMENT, 0)) RPN_RTCOPAYMENT, " & _
"            SUM (NVL (a.MRN_TOTTAXCH, 0)) MRN_TOTTAXCH, " & _
"            SUM (NVL (a.MRN_TOTTAXCR, 0)) MRN_TOTTAXCR, " & _
"            SUM (NVL (a.MRN_CGSTAMT, 0)) MRN_CGSTAMT, " & _
"            SUM ( NVL (a.MRN_SGSTAMT, 0)) MRN_SGSTAMT, " & _
"            SUM ( NVL (a.MRN_TAXSPLIT1CH, 0)) MRN_TAXSPLIT1CH, " & _
"            SUM (NVL (a.MRN_TAXSPLIT2CH, 0)) MRN_TAXSPLIT2CH, " & _
"            SUM (NVL (a.MRN_TAXSPLIT1CR, 0)) MRN_TAXSPLIT1CR, " & _
"            SUM ( NVL (a.MRN_TAXSPLIT2CR, 0)) MRN_TAXSPLIT2CR, " & _
"            SUM (NVL (a.Mrn_Amount, 0)- (NVL (a.Mrn_Disamt, 0))) Refund, " & _
"            Sum(Nvl(a.Mrn_Cess,0)) Cess " & _
"             FROM Mretdetl a,Bill " & _
"            WHERE     Bill.Bmc_Slno = a.Bmc_Slno " & _
"                  AND Bill.It_Code = a.It_Code " & _
"                  AND Bill.Itc_Docno = a.Itc_Docno " & _
"                  AND Bill.Itc_Doctype = a.Itc_Doctype " & _
"                  AND Bill.Itc_Slno = a.Itc_Slno " & _
"                  AND a.Mrc_Cacr = 'O' " & _
"                  AND NVL (a.Mrc_Cancel, 'N') = 'N' " & _
"             group by  bill.Bmc_Slno,Bill.It_Code ,Bill.Itc_Docno ,Bill.Itc_Doctype,Bill.Itc_Slno " & _
")  " & _
" Select         " & _
"        Bill.ITC_DESC, Bill.IT_CODE, Bill.ITC_BATCHNO, Bill.ITD_EXPDATE,Bill.Bdn_Qty,Bill.Bdn_Loose,Bill.Bdn_Amount, " & _
"        Bill.Bdn_Retqty,Bill.Bdn_Retlos,Bill.Rpc_Scheme,Bill.Bmn_Disamt,Bill.Rpn_Copaymentper,Bill.Rate,Bill.Bmn_Disper,Bill.BMC_SLNO, Bill.ITC_DOCNO,  " & _
"        Bill.ITC_DOCTYPE, Bill.ITC_SLNO, Bill.ITN_STRIP, Bill.ITN_MRP, Bill.ITC_MRPTYPE, Bill.ITN_PACK, Bill.BDN_SLNO, Bill.BILLITEM, Bill.ITN_BREAKQTY, " & _
"        Bill.INS_PHDTLAPPROVALCODE, Bill.BMC_APPROVALREQ, Bill.DOC_NAME, Bill.BDN_REFUNDOP, Bill.DEDUCT, Bill.DEDUCTPER, " & _
"        Bill.TXN_SALPER,nvl(Refund.Refund,0) Refund, " & _
"        Bill.RPN_COPAYMENT - NVL (refund.RPN_RTCOPAYMENT, 0) RPN_COPAYMENT,      " & _
"        Bill.Bdn_Tottaxch- NVL (refund.MRN_TOTTAXCH, 0) Bdn_Tottaxch,  " & _
"        Bill.Bdn_TottaxCr - NVL (refund.MRN_TOTTAXCR, 0) Bdn_TottaxCr,  " & _
"        Bill.Bdn_Cgstamt - NVL (refund.MRN_CGSTAMT, 0) Bdn_Cgstamt, " & _
"        Bill.Bdn_Sgstamt- NVL (refund.MRN_SGSTAMT, 0) Bdn_Sgstamt,   " & _
"        Bill.BDN_TAXSPLIT1CH - NVL (refund.MRN_TAXSPLIT1CH, 0) BDN_TAXSPLIT1CH, " & _
"        Bill.BDN_TAXSPLIT2CH - NVL (refund.MRN_TAXSPLIT2CH, 0) BDN_TAXSPLIT2CH,  " & _
"        Bill.BDN_TAXSPLIT1CR - NVL (refund.MRN_TAXSPLIT1CR, 0) BDN_TAXSPLIT1CR, " & _
"        Bill.BDN_TAXSPLIT2CR - NVL (refund.MRN_TAXSPLIT2CR, 0) BDN_TAXSPLIT2CR, " & _
"        Bill.Cessper,Bill.Cess - Nvl(Refund.Cess,0) Cess" & _
"   from bill,refund " & _
"        where bill.Bmc_Slno=Refund.Bmc_Slno (+) and bill.It_Code=refund.It_Code(+) and bill.Itc_Docno=refund.Itc_Docno(+) " & _
"        and bill.Itc_Doctype=refund.Itc_Doctype(+) and bill.Itc_Slno=refund.Itc_Slno(+)         " & _
"        order by Bill.BDN_SLNO "
            oCmd.CommandText = sqlStr
            ' The reader is closed by Using before Finally disposes the connection it reads from.
            Using odr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                dtPharmacyDetails.Load(odr)
            End Using
            Return dtPharmacyDetails
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because a failure produces no empty table.
            Return Nothing
        Finally
            oCmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    Public Function GetOPNO(ByVal blcode As String) As String
        Dim objsettings As New AppSettings
        Dim oconn As OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        oconn = New OleDb.OleDbConnection
        Dim sqlStr As String = ""
        ' This assignment sets the function's implicit return variable, so it starts as an empty
        ' string.
        GetOPNO = ""
        Try
            oconn.ConnectionString = objsettings.GetConnectionString
            oconn.Open()
            oCmd.Connection = oconn
            ''Get  Patient Details'''''''''''
            sqlStr = "Select GEN_OPNO( ?,'C','N') from dual"
            oCmd.CommandText = sqlStr
            ' A Nothing code is sent as an empty string, so the parameter always has a value.
            oCmd.Parameters.AddWithValue("?", If(blcode, ""))
            ' ExecuteScalar returns the first column of the first row, which is the function
            ' result, converted to String on assignment.
            GetOPNO = oCmd.ExecuteScalar
            Return GetOPNO
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The failure path returns Nothing rather than the empty string preset on entry.
            Return Nothing
        Finally
            oCmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

End Class
