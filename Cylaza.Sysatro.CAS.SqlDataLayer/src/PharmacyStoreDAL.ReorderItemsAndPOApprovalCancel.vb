' Builds and runs Oracle queries through OLE DB for pharmacy store work: listing items that have
' fallen below a chosen reorder level, listing approved purchase orders that are still open,
' removing approvals from purchase orders with an audit trail, and reading the cancel flag of a
' store request. Each method opens its own connection from AppSettings, binds values to positional
' "?" placeholders and disposes the command and connection in Finally. On failure, each method
' logs the message, the class and method name and the request URL, then returns an error value
' instead of throwing. Only the approval cancel method writes data, and it does all its writes in
' one transaction.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Math
Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Returns a DataTable of items held by the requesting store (reqStCode, reqMhCode) whose stock
    ''' is below the MIN, MED or MAX reorder level, limited to items that also appear under
    ''' DescStcode and DescMhCode. On error it returns the exception message as a String, so callers
    ''' must check the type of the result.
    ''' </summary>
    Public Function GetReorderLevelItem(ByVal ReorderLevel As String, ByVal reqMhCode As String, ByVal reqStCode As String, ByVal DescMhCode As String, ByVal DescStcode As String) As Object
        Dim OleDbTransaction As OleDbTransaction
        Dim cm As New OleDbCommand()
        Dim cn As New OleDbConnection()
        Dim appSetting As New AppSettings()
        Dim dt As DataTable = New DataTable()
        Try
            cn.ConnectionString = appSetting.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            Dim SQL As String = ""

            ' The outer query rounds Qty up to a whole number of strips; every other column passes
            ' through unchanged from the inner query.
            SQL += "  Select Itemslno,Dbserialno,Itemcancel,Itemorder,Slno,Medcode,Medalias,Medcatcode,Medcatname,Medname,Reorderlevel,"
            SQL += " Reolevel,Reoqty,"
            ' Example: Qty 25 and Medstrips 10 give Mod 5, so Qty becomes 25 + (10 - 5) = 30; Qty
            ' 20 stays 20.
            SQL += " Case When Mod((Qty),(Medstrips)) > 0 Then (Qty) + ((Medstrips)- Mod((Qty),(Medstrips))) Else (Qty) End Qty, "
            SQL += " Uom,Remarks1,Remarks,Asset,Oqoh,Qoh,Medstrips,Box,Unit,Unitqty,Itc_Purtype,Pqty From"
            SQL += " ("
            SQL += " SELECT"
            ' itemslno, itemorder and slno all hold the same sequence, ordered by the item name in
            ' initial caps.
            SQL += "   ROW_NUMBER() OVER(    ORDER BY"
            SQL += "          initcap(itc_desc) ASC"
            SQL += "  ) itemslno,"
            SQL += "          '' dbserialno,"
            SQL += "          'N' itemcancel,"
            SQL += "  ROW_NUMBER() OVER("
            SQL += "      ORDER BY"
            SQL += "          initcap(itc_desc) ASC"
            SQL += "  ) itemorder,"
            SQL += "  ROW_NUMBER() OVER("
            SQL += "      ORDER BY"
            SQL += "          initcap(itc_desc) ASC"
            SQL += "  ) slno,"
            SQL += "  meddesc.it_code medcode,"
            SQL += "  meddesc.itc_alias medalias,"
            SQL += "  medcategory.mc_code medcatcode,"
            SQL += "  medcategory.mcc_desc medcatname,"
            SQL += "  meddesc.itc_desc medname,"
            ' OLE DB binds "?" by position, so each AddWithValue call must follow the SQL fragment
            ' that holds its placeholder. ReorderLevel is bound five times because it appears in
            ' five DECODEs.
            SQL += "  DECODE(?,'MIN','Minimum','MED','Medium','MAX','Maximum','') reorderlevel,"
            cm.Parameters.AddWithValue("?", If(ReorderLevel, ""))
            SQL += "  nvl(pstmeddetl.itn_reorderqty,0) reolevel,"
            ' reoqty is the stock target for the chosen level, and qty is that target minus the
            ' quantity on hand. For example, a MAX level of 100 with 30 on hand gives qty 70
            ' before rounding to strips.
            SQL += "  DECODE(?,'MIN',nvl(pstmeddetl.itn_reminlvl,0),'MED',nvl(pstmeddetl.itn_remedlvl,0),'MAX',nvl(pstmeddetl.itn_remaxlvl,0),0) reoqty,"
            cm.Parameters.AddWithValue("?", If(ReorderLevel, ""))
            SQL += "  DECODE(?,'MIN',nvl(pstmeddetl.itn_reminlvl,0),'MED',nvl(pstmeddetl.itn_remedlvl,0),'MAX',nvl(pstmeddetl.itn_remaxlvl,0),0) - nvl(pstmeddetl.itn_qoh,0) qty,"
            cm.Parameters.AddWithValue("?", If(ReorderLevel, ""))
            SQL += "  uom.unc_alias uom,"
            SQL += "  DECODE(?,'MIN','Minimum Reorder Level','MED','Medium Reorder Level','MAX','Maximum Reorder Level','') remarks1,"
            cm.Parameters.AddWithValue("?", If(ReorderLevel, ""))
            SQL += "          '' remarks,"
            SQL += "  nvl(meddesc.itc_assestitem,'N') asset,"
            SQL += "  nvl(pstmeddetl.itn_qoh,0) oqoh,"
            SQL += "  nvl(pstmeddetl.itn_qoh,0) qoh,"
            ' A null or zero strip count becomes 1, which keeps Mod in the outer query from
            ' working with zero.
            SQL += "  DECODE(nvl(meddesc.itn_strip,1),0,1,nvl(meddesc.itn_strip,1) ) medstrips,"
            ' Box is pack times strips, and each value defaults to 1 in the same way. For example,
            ' pack 5 and strip 10 give 50.
            SQL += "  ( DECODE(nvl(meddesc.itn_pack,1),0,1,nvl(meddesc.itn_pack,1) ) ) * ( DECODE(nvl(meddesc.itn_strip,1),0,1,nvl(meddesc.itn_strip,1) ) ) box,"
            SQL += "          'N' unit,Meddesc.Itc_Purtype,"
            SQL += "  DECODE(?,'MIN',nvl(pstmeddetl.itn_reminlvl,0),'MED',nvl(pstmeddetl.itn_remedlvl,0),'MAX',nvl(pstmeddetl.itn_remaxlvl,0),0) unitqty, "
            cm.Parameters.AddWithValue("?", If(ReorderLevel, ""))
            ' PQty sums the requested minus supplied quantity for this item across the requesting
            ' store's requests that are neither closed nor cancelled, which shows how much is
            ' already on order.
            SQL += " ( SELECT ROUND(NVL (SUM (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY), '0'),2) SRN_QTY "
            SQL += "  FROM STRMEDDETL, STRMEDMAST "
            SQL += " WHERE     STRMEDMAST.SRC_SLNO = STRMEDDETL.SRC_SLNO "
            SQL += "       AND STRMEDDETL.IT_CODE=MEDDESC.IT_CODE "
            SQL += "       AND STRMEDMAST.ST_CODE = ? "
            cm.Parameters.AddWithValue("?", If(reqStCode, ""))
            SQL += "       AND STRMEDDETL.SRC_DESTMHCODE = ?"
            cm.Parameters.AddWithValue("?", If(reqMhCode, ""))
            SQL += "       AND NVL(STRMEDMAST.SRC_CLOSE,'N') = 'N' "
            SQL += "       AND NVL(STRMEDMAST.SRC_CANCEL,'N') = 'N' ) PQty"
            SQL += "  FROM "
            SQL += "  pstmeddetl,"
            SQL += "  meddesc,"
            SQL += "  tax,"
            SQL += "  medcategory,"
            SQL += "  medstore,"
            SQL += "  uom "
            SQL += " WHERE  "
            ' Keeps only items that also exist in the stock detail of the Desc store and Desc
            ' code, then restricts the rows to the requesting store itself.
            SQL += "  pstmeddetl.it_code IN (SELECT it_code FROM pstmeddetl WHERE st_code = ? and pstmeddetl.PSC_MHCODE=?) "
            cm.Parameters.AddWithValue("?", If(DescStcode, ""))
            cm.Parameters.AddWithValue("?", If(DescMhCode, ""))

            SQL += "  and   pstmeddetl.st_code = ?"
            cm.Parameters.AddWithValue("?", If(reqStCode, ""))
            SQL += "  AND   pstmeddetl.psc_mhcode = ?"
            cm.Parameters.AddWithValue("?", If(reqMhCode, ""))
            ' The tax, category, uom and medstore joins are inner joins, so an item that has no
            ' matching row in any of them is left out.
            SQL += "  and   tax.tx_code = meddesc.tx_code"
            SQL += "  AND   medcategory.mc_code = meddesc.mc_code"
            SQL += "  AND   uom.un_code = meddesc.un_code"
            ' Only active items (status 'Y') that are not blocked are listed; a null status counts
            ' as inactive.
            SQL += "  AND   nvl(meddesc.itc_status,'N') = 'Y'"
            SQL += "  AND   nvl(meddesc.itc_block,'N') = 'N'"
            SQL += "  AND   meddesc.it_code = medstore.it_code"
            SQL += "  AND   pstmeddetl.it_code = medstore.it_code"
            SQL += "  AND   pstmeddetl.st_code = medstore.st_code"

            ' The quantity on hand must be strictly below the chosen level, which keeps qty
            ' positive. For any other ReorderLevel no stock filter is added, and the DECODE
            ' columns fall back to 0 or an empty label.
            If ReorderLevel = "MIN" Then
                SQL += "  AND  pstmeddetl.itn_qoh < nvl(pstmeddetl.itn_reminlvl,0) "
            ElseIf ReorderLevel = "MED" Then
                SQL += " AND  itn_qoh < nvl(pstmeddetl.ITN_REMEDLVL,0) "
            ElseIf ReorderLevel = "MAX" Then
                SQL += " AND  itn_qoh < nvl(pstmeddetl.ITN_REMAXLVL,0) "
            End If

            SQL += ") "

            cm.CommandText = SQL
            Using reader = cm.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If OleDbTransaction IsNot Nothing Then
                OleDbTransaction.Rollback()
            End If
            ' The message string is returned in place of a table; the caller decides what to show.
            Return ex.Message
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function
#Region "ISSUE NOTE"
    ''' <summary>
    ''' Lists purchase orders for hocode within the date range that are approved, not cancelled or
    ''' closed, not yet received against and not expired, with the newest first. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function POApprovedList(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal stcode As String = "", Optional ByVal hocode As String = "", Optional ByVal sucode As String = "") As DataTable
        Dim objAppSett As New AppSettings()
        Dim dtIssList As New DataTable
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cm As New System.Data.OleDb.OleDbCommand

        Dim sql As String = ""
        Try
            cn.ConnectionString = objAppSett.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            sql = "SELECT ROW_NUMBER () OVER ( ORDER BY PORDMAST.POD_DATE DESC ) SL, "
            sql &= "  PORDMAST.POC_SLNO, "
            sql &= "  PORDMAST.PO_NO, "
            sql &= "  TO_CHAR (PORDMAST.POD_DATE, 'dd/MM/yyyy') POD_DATE, "
            sql &= "  PORDMAST.SU_CODE, "
            sql &= "  INITCAP (SUPPLIER.SUC_NAME) SUC_NAME, "
            sql &= "  PORDMAST.POC_TYPE, "
            sql &= "  DECODE (NVL(PORDMAST.POC_TYPE,''),'P','Pending Req','S','Stock Order','P','Specific Order','B','Balance','R','Repeat','I','Initial') TYPEDESC, "
            sql &= "  INITCAP (PORDMAST.POC_REPNAME) POC_REPNAME, "
            sql &= "  PORDMAST.PON_AMOUNT PON_AMOUNT, "
            sql &= "  NVL(PORDMAST.POC_CANCEL,'N') POC_CANCEL, "
            sql &= "  NVL(PORDMAST.POC_CLOSE,'N') POC_CLOSE, "
            sql &= "  INITCAP (USERS.USC_NAME) USC_NAME, "
            sql &= "  INITCAP (POC_DELIVERY) POC_DELIVERY, "
            sql &= "  TO_CHAR (POD_VALIDUPTO, 'dd/MM/yyyy') POD_VALIDUPTO, "
            ' EXPIRY gives the days left until POD_VALIDUPTO: a date 5 days ahead shows 5, today
            ' or a null date shows an empty string, and a past date shows 'Expired'.
            sql &= "  DECODE (SIGN (DECODE (NVL (POD_VALIDUPTO, ''), '', 0, TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE))), -1, 'Expired',0, '', TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE)) EXPIRY, "
            sql &= "  PO_APPR_USR, "
            sql &= "  INITCAP(PSC_DESC) PSC_DESC "
            sql &= "FROM PORDMAST, "
            sql &= "  SUPPLIER, "
            sql &= "  USERS, "
            sql &= "  PSTPARAM "
            sql &= "WHERE SUPPLIER.SU_CODE           = PORDMAST.SU_CODE "
            sql &= "AND USERS.US_CODE                = PORDMAST.US_CODE "
            sql &= "AND PORDMAST.ST_CODE             = PSTPARAM.ST_CODE "
            sql &= "AND PORDMAST.SU_CODE            IS NOT NULL "
            sql &= "AND NVL(PORDMAST.POC_CANCEL,'N') ='N' "
            sql &= "AND NVL(PORDMAST.POC_CLOSE,'N')  ='N' "
            ' hocode is always the first bound value; stcode and sucode follow only when they are
            ' supplied, which matches the order of their placeholders.
            sql &= "AND PORDMAST.POC_MHCODE          =? "
            cm.Parameters.AddWithValue("?", If(hocode, ""))
            If stcode <> "" Then
                sql &= "AND PORDMAST.ST_CODE=? "
                cm.Parameters.AddWithValue("?", stcode)
            End If
            ' The dates go in as dd/MM/yyyy literals, so to_date gives midnight; rows on Tdate
            ' whose time is after midnight fall outside the upper bound.
            sql &= "AND PORDMAST.POD_DATE >=to_date('" & New ClassDbFunctions().GetDateString(Fdate, "dd/MM/yyyy") & "', 'dd/mm/yyyy')   "
            sql &= "AND PORDMAST.POD_DATE <=to_date('" & New ClassDbFunctions().GetDateString(Tdate, "dd/MM/yyyy") & "','dd/mm/yyyy')  "
            ' A PO counts as approved when an approving user is recorded or when at least one
            ' approval step has been completed.
            sql &= "AND (PO_APPR_USR IS NOT NULL  or nvl(PORDMAST.PON_TOTAPPROVALSCOMP,0)>0)"
            ' The supplied plus free supplied quantity over the uncancelled detail lines must be
            ' exactly 0. A PO that has no such lines gives a NULL sum, so it is left out.
            sql &= "AND (SELECT SUM(PDN_SUPQTY+PDN_SUPFRQTY) "
            sql &= "  FROM PORDDETL "
            sql &= "  WHERE PORDDETL.POC_SLNO                     =PORDMAST.poc_slno And Nvl(Porddetl.Poc_Cancel,'N') = 'N') = 0 "
            ' Validity must be at least one day ahead, or absent; a PO that expires today is
            ' excluded.
            sql &= "AND ( TRUNC (POD_VALIDUPTO)-TRUNC (SYSDATE)   > 0 "
            sql &= "OR TRUNC (POD_VALIDUPTO)   - TRUNC (SYSDATE) IS NULL ) "
            ' Nothing converts to 0 here, so the test means that sucode holds a non-blank
            ' character. It is bound as one value in the IN list.
            If Len(Trim(sucode)) > Nothing Then
                sql &= "AND PORDMAST.SU_CODE in (?)"
                cm.Parameters.AddWithValue("?", sucode)
            End If
            sql &= "ORDER BY PORDMAST.POD_DATE DESC, "
            sql &= "  PORDMAST.PO_NO"

            cm.CommandText = sql
            Using idr As OleDbDataReader = cm.ExecuteReader
                dtIssList.Load(idr)
            End Using
            cn.Close()
            Return dtIssList
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes the approval from each listed purchase order: it clears the approval fields, deletes
    ''' the approval detail rows and writes an APPLOG entry holding the old values. All orders share
    ''' one transaction. Returns "Success" or "False" for the last order found, an empty string if
    ''' none were found, or the exception message.
    ''' </summary>
    Public Function CancelPOApprDisp(ByVal POCSLNO As List(Of POApprove), ByVal appName As String, ByVal OsUser As String, ByVal MachineName As String) As String
        Dim objAppSett As New AppSettings()
        Dim dt As Data.DataTable
        Dim cm As New System.Data.OleDb.OleDbCommand
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim OleDbTransaction As System.Data.OleDb.OleDbTransaction
        Dim sql As String = ""
        Dim Msg As String = ""
        dt = New Data.DataTable
        Dim result As String = ""
        cn.ConnectionString = objAppSett.GetConnectionString()
        cn.Open()
        cm.Connection = cn
        ' Every statement in the loop runs on this transaction, so a failure on any order undoes
        ' the changes for all of them.
        OleDbTransaction = cn.BeginTransaction()
        cm.Transaction = OleDbTransaction
        Dim ApprUsr As Object
        Dim ApprRemarks As Object
        Dim AppDt As Object
        Try

            For Each item In POCSLNO
                Dim dt1 As New Data.DataTable
                ApprUsr = Nothing
                ApprRemarks = Nothing
                AppDt = Nothing
                sql = "SELECT poc_slno, "
                sql &= "  po_no, "
                sql &= "  PO_APPR_USR, "
                sql &= "  POD_APPRDATE, "
                sql &= "  POC_APPREMARK, "
                sql &= "  POC_SLNO, "
                sql &= "  POD_APPRDATE ,nvl(PON_TOTAPPROVALSCOMP,0) PON_TOTAPPROVALSCOMP "
                sql &= " FROM PORDMAST "
                sql &= " WHERE POC_SLNO=? "

                cm.CommandText = sql
                ' The command is reused for each statement, so its parameters are cleared before
                ' each new set is bound.
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("?", If(item.POC_SLNO, ""))
                Using idr As OleDbDataReader = cm.ExecuteReader
                    dt1.Load(idr)
                End Using
                If dt1.Rows.Count > 0 Then
                    ' VB Or evaluates both sides. PON_TOTAPPROVALSCOMP is wrapped in nvl in the
                    ' query, so it is never DBNull.
                    If (Not IsDBNull(dt1.Rows(0).Item("PO_APPR_USR")) Or dt1.Rows(0).Item("PON_TOTAPPROVALSCOMP") > 0) Then
                        ' The previous user, remark and date are kept only so they can be written
                        ' to APC_BEFORE in the audit row.
                        If Not IsDBNull(dt1.Rows(0).Item("PO_APPR_USR")) Then
                            ApprUsr = dt1.Rows(0).Item("PO_APPR_USR").ToString()
                        End If

                        If Not IsDBNull(dt1.Rows(0).Item("POC_APPREMARK")) Then
                            ApprRemarks = dt1.Rows(0).Item("POC_APPREMARK").ToString()
                        End If
                        If Not IsDBNull(dt1.Rows(0).Item("POD_APPRDATE")) Then
                            AppDt = dt1.Rows(0).Item("POD_APPRDATE")
                        End If
                        ' Resets the order to unapproved, including the approval count, which
                        ' takes it out of POApprovedList.
                        sql = "update PORDMAST set "
                        sql &= " PO_APPR_USR ='', POD_APPRDATE= NULL,POC_APPREMARK='',PON_TOTAPPROVALSCOMP=0 "
                        sql &= " where POC_SLNO =? "
                        cm.CommandText = sql
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("?", If(item.POC_SLNO, ""))
                        cm.ExecuteNonQuery()

                        ' Removes the per-step approval records, so a new approval starts again
                        ' from no completed steps.
                        sql = "DELETE FROM PORDAPPROVALDETL WHERE POC_SLNO=?"
                        cm.CommandText = sql
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("?", If(item.POC_SLNO, ""))
                        cm.ExecuteNonQuery()


                        ' The audit insert binds ten values, and their order must match the ten
                        ' "?" placeholders in the VALUES list.
                        cm.Parameters.Clear()
                        sql = ""
                        sql = " INSERT INTO APPLOG (APC_MODULE, "
                        sql &= "                    APD_DATE, "
                        sql &= "                    APC_DOCNO, "
                        sql &= "                    APD_DOCDATE, "
                        sql &= "                    APC_TYPE, "
                        sql &= "                    APC_BEFORE, "
                        sql &= "                    APC_ACTION, "
                        sql &= "                    APC_AFTER, "
                        sql &= "                    PT_NO, "
                        sql &= "                    US_CODE, "
                        sql &= "                    APC_REASON, "
                        sql &= "                    CREATED_US_CODE, "
                        sql &= "                    APC_MHCODE, "
                        sql &= "                    APC_MACHINE, "
                        sql &= "                    APC_OSUSER, "
                        sql &= "                    APC_MODULEFROM) "
                        sql &= "     VALUES ('PH', "
                        sql &= "             SYSDATE, "
                        sql &= "             ?, "
                        cm.Parameters.AddWithValue("?", If(item.POC_SLNO, ""))
                        ' AppDt is written as a 12-hour text literal with AM/PM, which matches the
                        ' HH12 and AM format mask.
                        sql &= "             TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDt, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), "
                        sql &= "             'CANCEL APPROVEL', "

                        sql &= "             ?, "
                        ' APC_BEFORE stores the old state as text, for example "ApprDt : ...
                        ' AppovedRemarks : ... ApprUsr : ... ApprCount : 2".
                        cm.Parameters.AddWithValue("?", "ApprDt : " & AppDt & " AppovedRemarks : " & ApprRemarks & " ApprUsr : " & ApprUsr & " ApprCount : " & dt1.Rows(0).Item("PON_TOTAPPROVALSCOMP"))
                        sql &= "             'C', "
                        sql &= "            ?,"
                        cm.Parameters.AddWithValue("?", "CancelledUser :" & HttpContext.Current.Session("UserCode"))
                        sql &= "             ?, "
                        ' PT_NO receives the order serial number read back from PORDMAST.
                        cm.Parameters.AddWithValue("?", dt1.Rows(0).Item("poc_slno"))
                        sql &= "             ?, "
                        cm.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                        sql &= "             ?, "
                        ' APC_REASON takes the remark passed in on the item, not the old approval
                        ' remark.
                        cm.Parameters.AddWithValue("?", If(item.POC_APPREMARK, ""))
                        sql &= "             ?, "
                        cm.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                        sql &= "             ?, "
                        cm.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
                        sql &= "             ?, "
                        cm.Parameters.AddWithValue("?", If(MachineName, ""))
                        sql &= "             ?, "
                        cm.Parameters.AddWithValue("?", If(OsUser, ""))
                        ' The application version is placed directly into the SQL text as the
                        ' value for APC_MODULEFROM.
                        sql &= "               'Store Ver. " & objAppSett.GetVersionNumber().ToString() & "'"
                        sql &= "               )"

                        cm.CommandText = sql
                        Dim i As Integer = cm.ExecuteNonQuery()
                        ' Msg is overwritten for each order. Orders with no PORDMAST row leave it
                        ' unchanged.
                        Msg = "Success"
                    Else
                        Msg = "False"
                    End If
                End If

            Next
            ' Commits only after every order in the list has been processed.
            OleDbTransaction.Commit()
            cn.Close()
            result = Msg
            Return result
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolls back the whole batch and returns the exception text in place of a status.
            OleDbTransaction.Rollback()
            result = ex.Message
            Return result
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Returns the SRC_CANCEL flag of the store request, with null read as 'N'. It returns Nothing
    ''' both when no request matches and when an error occurs.
    ''' </summary>
    Public Function checkIssuetoStoreRequestCancelled(ByVal reqNo As String) As String
        Dim objAppSett As New AppSettings()
        Dim cm As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sql As String = ""
        Dim err As String = ""
        Try
            cn.ConnectionString = objAppSett.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            sql = ""
            sql = sql & " select nvl(SRC_CANCEL,'N') SRC_CANCEL " & _
                            " from strmedmast where src_slno=? "

            cm.CommandText = sql
            cm.Parameters.AddWithValue("?", If(reqNo, ""))
            ' ExecuteScalar returns the first column of the first row, or Nothing when there are
            ' no rows; the value is converted implicitly to String.
            err = cm.ExecuteScalar
            Return err

        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
