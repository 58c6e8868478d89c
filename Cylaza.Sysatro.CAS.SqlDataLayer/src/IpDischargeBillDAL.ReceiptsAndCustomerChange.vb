' Reads and updates discharge-billing data for inpatient admissions through OleDb, using
' Oracle-style SQL (Nvl, SYSDATE, the (+) outer join, a PL/SQL block). Each method opens its own
' connection from AppSettings.GetConnectionString and binds positional "?" parameters in the order
' the placeholders appear in the SQL text. Each method disposes the command and connection in
' Finally. Errors are logged through SaveTextToFile along with the current request's raw URL, and
' the method then returns a fallback value instead of throwing. Hospital and user codes come from
' the HttpContext session keys HoCode and UserCode, so these methods need a live web request.
' ChangeIPCustomer and UpdateBillForPrint wrap their writes in a transaction, and ChangeIPCustomer
' refuses admissions that CheckDischargeBilled would also count as billed.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Text.RegularExpressions


Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

Partial Public Class IpDischargeBillDAL

#Region "Discharge Print"


    ''' <summary>
    ''' Returns a one-row table with total Settlement and Discount for a discharge bill. IP receipts
    ''' contribute cash, cheque, card and NEFT, minus balance and refunded cheque or card, counting
    ''' only uncancelled receipts of Dmc_Type C or R. Receipt collections linked by module IPC are
    ''' added only when sFrom is "SC". Example: receipt amount 1000, cheque 500 and balance 100 give
    ''' 1400; with sFrom "SC", a collection of 200 plus TDS 20 adds 220, for 1620.
    ''' </summary>
    Public Function GetReceiptdetails(ByVal dmcSlno As String, Optional sFrom As String = "") As DataTable
        Dim appset As New AppSettings
        Dim oDbcon As New OleDbConnection
        Dim oCom As New OleDbCommand
        Dim oDt As New DataTable

        Dim sSQL As String = ""
        Try
            oDbcon.ConnectionString = appset.GetConnectionString
            oDbcon.Open()
            oCom.Connection = oDbcon

            ' The outer Sum merges the two union rows into one. A branch with no matching rows
            ' yields NULL, which the outer Sum ignores. If neither branch matches, both columns
            ' come back NULL rather than zero.
            sSQL = "Select Sum(Settlement) Settlement,Sum(Discount) Discount From ( " _
                    & "Select Sum((Nvl(Ipreceipt.Irn_Amount,0) + Nvl(Ipreceipt.Irn_Cheque,0) + Nvl(Ipreceipt.Irn_Card,0)+ Nvl(Ipreceipt.Irn_Neft,0)) - " _
                    & "(Nvl(Ipreceipt.Irn_Balance,0) + Nvl(Ipreceipt.Irn_Refcheq,0)+ Nvl(Ipreceipt.Irn_Refcard,0))) Settlement,Sum(Nvl(Irn_Discount,0)) Discount From Ipreceipt" _
                    & " Where Dmc_Slno = ? And Nvl(Irc_Cancel,'N') = 'N' And Ipreceipt.Dmc_Type In ('C','R')" _
                    & " Union All" _
                    & " Select Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0) + Nvl(Recpcollectiondetl.Rcn_Disput,0) + Nvl(Recpcollectiondetl.Rdn_Discount,0) + Nvl(Recpcollectiondetl.Rsn_Tds,0)) Settlement,0 Discount" _
                    & " From Recpcollectionmast,Recpcollectiondetl" _
                    & " Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno And Modules = 'IPC'" _
                    & " And Moduleslno = ? And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N' And Nvl(Recpcollectionmast.Rcc_Cancel,'N') = 'N'" _
                    & " And 'SC' = ? )"

            oCom.CommandText = sSQL
            ' OleDb binds by position, so the first two values feed Dmc_Slno and Moduleslno and
            ' the third feeds the 'SC' test. With the default empty sFrom, that test is false and
            ' the collection branch adds nothing.
            oCom.Parameters.AddWithValue("?", If(dmcSlno, ""))
            oCom.Parameters.AddWithValue("?", If(dmcSlno, ""))
            oCom.Parameters.AddWithValue("?", If(sFrom, ""))

            ' Load drains the reader fully before it closes, so the table is complete before the
            ' connection is closed.
            Using oDr As OleDbDataReader = oCom.ExecuteReader()
                oDt.Load(oDr)
            End Using
            oDbcon.Close()
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                     ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers receive Nothing on any failure and must check for it before reading rows.
            Return Nothing
        Finally
            oCom.Dispose()
            oDbcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds pharmacy and pharmacy-category service totals for the admissions on a discharge bill.
    ''' Column names come from the first select: Pcc_Desc, Net, Ret, Discount, Gross, Taxamt,
    ''' Taxret, Taxableret and pharmacyret. The second branch fills the same positions. Bills and
    ''' services count when their own Dmc_Slno is empty or equal to this bill, so items not yet tied
    ''' to any bill are included.
    ''' </summary>
    Public Function GetTotalReturnAmount(ByVal dmcslno As String) As DataTable
        Dim appset As New AppSettings
        Dim oDbcon As New OleDbConnection
        Dim oCom As New OleDbCommand
        Dim oDt As New DataTable
        Dim sSQL As String = ""

        Try
            oDbcon.ConnectionString = appset.GetConnectionString
            oDbcon.Open()
            oCom.Connection = oDbcon

            ' The description comes from the category configured in Ipparam for the session
            ' hospital, so every pharmacy row carries that same label.
            sSQL = sSQL & "SELECT (Select Pcc_Desc From Procategory Where Pc_Code = (Select Ipc_Phcode From Ipparam Where Mh_Code = ?)) Pcc_Desc, "
            ' Net is bill net less outside collection, minus the inpatient return amount. Example:
            ' net 500, outcoll 50 and returns 100 give 350.
            sSQL = sSQL & "  SUM(NVL(Bmn_Netamt,0) - NVL(Bmn_Outcoll,0))-SUM(NVL(Bmn_Mretamtip,0)) Net, "
            sSQL = sSQL & "  SUM(NVL(Bmn_Mretamtip,0)) Ret , "
            ' Discount and Gross subtract, per bill, the matching discount and amount from return
            ' details marked 'I' in correlated subqueries; NVL turns bills without returns into
            ' zero.
            sSQL = sSQL & "  SUM(NVL(Bmn_Disamt,0))  - SUM(NVL((SELECT SUM(NVL(Mrn_Disamt,0))"
            sSQL = sSQL & "  FROM Mretdetl "
            sSQL = sSQL & "  WHERE Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            sSQL = sSQL & "  AND Mrc_Cacr            = 'I' "
            sSQL = sSQL & "  ),0)) Discount,"
            sSQL = sSQL & "  SUM(NVL(Bmn_Gramt,0))    - SUM(NVL((SELECT SUM(NVL(Mrn_Amount,0))"
            sSQL = sSQL & "  FROM Mretdetl "
            sSQL = sSQL & "  WHERE Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            sSQL = sSQL & "  AND Mrc_Cacr            = 'I' "
            sSQL = sSQL & "  ),0)) Gross,"
            sSQL = sSQL & "  SUM(NVL(Bmn_Saletaxch,0) + NVL(Bmn_Cessch,0) + NVL(Bmn_Saletaxcr,0) + NVL(Bmn_Cesscr,0)) Taxamt, "
            sSQL = sSQL & "  SUM(NVL( "
            sSQL = sSQL & "  (SELECT SUM(NVL(Mrn_Saletax,0) + NVL(Mrn_Cess,0)) "
            sSQL = sSQL & "  FROM Mretdetl "
            sSQL = sSQL & "  WHERE Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            sSQL = sSQL & "  AND Mrc_Cacr            = 'I' "
            sSQL = sSQL & "  ),0)) Taxret, "
            ' Taxableret is a constant zero in both branches.
            sSQL = sSQL & "  0 Taxableret ,"
            ' pharmacyret is returned amount minus returned discount per bill. Example: returns of
            ' 120 with 20 discount give 100.
            sSQL = sSQL & "    SUM(NVL(( select  (sum(nvl(mretdetl.MRN_AMOUNT,0))-sum(nvl(mretdetl.MRN_DISAMT,0)))detlnet from Mretdetl "
            sSQL = sSQL & "   WHERE Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            sSQL = sSQL & " AND Mrc_Cacr            = 'I'),0)) pharmacyret "
            sSQL = sSQL & "FROM Pbillmast, "
            sSQL = sSQL & "  Pharmacy "
            ' The (+) outer join keeps bills whose outlet has no Pharmacy row; they group under a
            ' NULL Phc_Name.
            sSQL = sSQL & "WHERE Pbillmast.Ou_Code                  = Pharmacy.Ou_Code(+) "
            sSQL = sSQL & "AND Pbillmast.Ip_No                      IN (SELECT Ip_No From Disbillmast WHERE Dmc_Slno = ?) "
            sSQL = sSQL & "AND Pbillmast.Bmc_Cancel                 = 'N' "
            sSQL = sSQL & "AND Pbillmast.Bmc_Cacr                   = 'I' "
            ' NVL with the same value on both sides matches rows whose Dmc_Slno is NULL or equals
            ' this bill.
            sSQL = sSQL & "AND NVL(Pbillmast.Dmc_Slno,?) = ? "
            sSQL = sSQL & "GROUP BY Pharmacy.Phc_Name "
            ' Pharmacies whose combined net is zero or negative are dropped from the result.
            sSQL = sSQL & "HAVING SUM(NVL(Bmn_Netamt,0) - NVL(Bmn_Outcoll,0)) > 0 "
            sSQL = sSQL & "UNION ALL "
            sSQL = sSQL & "SELECT Procategory.Pcc_Desc, "
            ' For services, Net is quantity times rate minus discount, and Gross is quantity times
            ' rate. Example: qty 2, rate 150 and discount 30 give net 270, gross 300 and discount
            ' 30, with every return column 0.
            sSQL = sSQL & "  SUM((NVL(Patservice.Svn_Qty,0) * NVL(Patservice.Svn_Rate,0)) - NVL(Patservice.Svn_Disamt,0)), "
            sSQL = sSQL & "  SUM(0), "
            sSQL = sSQL & "  SUM( NVL(Patservice.Svn_Disamt,0)), "
            sSQL = sSQL & "  SUM(NVL(Patservice.Svn_Qty,0) * NVL(Patservice.Svn_Rate,0)) , "
            sSQL = sSQL & "  SUM(0), "
            sSQL = sSQL & "  SUM(0), "
            sSQL = sSQL & "  SUM(0),SUM(0) "
            sSQL = sSQL & "FROM Patservice, "
            sSQL = sSQL & "  Prodescription, "
            sSQL = sSQL & "  Progroup, "
            sSQL = sSQL & "  Procategory, "
            sSQL = sSQL & "  Ipparam "
            sSQL = sSQL & "WHERE Prodescription.Pd_Code               = Patservice.Pd_Code "
            sSQL = sSQL & "AND Progroup.Pg_Code                       = Prodescription.Pg_Code "
            sSQL = sSQL & "AND Progroup.Pc_Code                       = Procategory.Pc_Code "
            sSQL = sSQL & "AND Procategory.Pc_Code                    = Ipparam.Ipc_Phcode "
            sSQL = sSQL & "AND Patservice.Ip_No                       IN (SELECT Ip_No From Disbillmast WHERE Dmc_Slno = ?) "
            ' Cancelled services carry a value in Svc_Cancel, so only rows with NULL there are
            ' summed.
            sSQL = sSQL & "AND Patservice.Svc_Cancel                 IS NULL "
            sSQL = sSQL & "AND NVL(Patservice.Dmc_Slno, ?) = ? "
            sSQL = sSQL & "AND Ipparam.Mh_Code = ? "
            sSQL = sSQL & "GROUP BY Procategory.Pcc_Desc"

            oCom.CommandText = sSQL
            ' Eight values in placeholder order: HoCode for the description subquery, then dmcslno
            ' three times for the pharmacy branch, three times for the service branch, then HoCode
            ' for Ipparam. Reordering any of them shifts every later binding.
            oCom.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            oCom.Parameters.AddWithValue("?", If(dmcslno, ""))
            oCom.Parameters.AddWithValue("?", If(dmcslno, ""))
            oCom.Parameters.AddWithValue("?", If(dmcslno, ""))
            oCom.Parameters.AddWithValue("?", If(dmcslno, ""))
            oCom.Parameters.AddWithValue("?", If(dmcslno, ""))
            oCom.Parameters.AddWithValue("?", If(dmcslno, ""))
            oCom.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            Using oDr As OleDbDataReader = oCom.ExecuteReader()
                oDt.Load(oDr)
            End Using

            ' No explicit Close is made here; the Dispose in Finally closes the connection.
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                     ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            oCom.Dispose()
            oDbcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the room amount and discount percent for a room type, category and room class.
    ''' Scheme-specific rates from Schemermdetl are used when a row exists for the scheme and
    ''' session hospital; otherwise the general Roomdetl rates are used. Both queries alias their
    ''' discount column as Discountper, so callers read the same column names either way.
    ''' </summary>
    Public Function GetRoomtypeWiseDetails(ByVal rtCode As String, ByVal rcCode As String, ByVal scCode As String, ByVal pcCode As String) As DataTable
        Dim appset As New AppSettings
        Dim oDbcon As New OleDbConnection
        Dim oCom As New OleDbCommand
        Dim oDt As New DataTable

        Dim sSQL As String = ""
        Try
            oDbcon.ConnectionString = appset.GetConnectionString
            oDbcon.Open()
            oCom.Connection = oDbcon

            sSQL = "Select Count(*) From Schemermdetl Where Rt_Code = ? And Pc_Code = ? And Sc_Code = ? " _
                 & "And Mh_Code = ? And Rc_Code = ?"

            oCom.CommandText = sSQL
            oCom.Parameters.AddWithValue("?", If(rtCode, ""))
            oCom.Parameters.AddWithValue("?", If(pcCode, ""))
            oCom.Parameters.AddWithValue("?", If(scCode, ""))
            oCom.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            oCom.Parameters.AddWithValue("?", If(rcCode, ""))
            ' COUNT arrives as an Object and is converted implicitly to Integer.
            Dim iCount As Integer = oCom.ExecuteScalar()
            ' Clearing is required because the second query binds from position one; leaving the
            ' five earlier values would misalign its placeholders.
            oCom.Parameters.Clear()

            ' VB compares a Nothing string as equal to "", so a null scCode also falls through to
            ' Roomdetl. Example: scheme S1 with one matching row uses scheme rates, while an empty
            ' scheme code uses Roomdetl.
            If iCount > 0 And scCode <> "" Then
                sSQL = "Select Nvl(Rdn_Amount,0) Rdn_Amount,Nvl(Rdn_Discountper,0) Discountper From Schemermdetl Where Rt_Code = ? And Pc_Code = ? And Sc_Code = ? " _
                    & "And Mh_Code = ? And Rc_Code = ?"
                oCom.Parameters.AddWithValue("?", If(rtCode, ""))
                oCom.Parameters.AddWithValue("?", If(pcCode, ""))
                oCom.Parameters.AddWithValue("?", If(scCode, ""))
                oCom.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                oCom.Parameters.AddWithValue("?", If(rcCode, ""))
            Else
                ' Roomdetl is not filtered by hospital code, so only three values are bound, in
                ' placeholder order.
                sSQL = "Select Nvl(Rdn_Amount,0) Rdn_Amount,Nvl(Rdn_Disper,0) Discountper From Roomdetl Where Rt_Code = ? And Pc_Code = ? And Rc_Code = ?"
                oCom.Parameters.AddWithValue("?", If(rtCode, ""))
                oCom.Parameters.AddWithValue("?", If(pcCode, ""))
                oCom.Parameters.AddWithValue("?", If(rcCode, ""))
            End If

            oCom.CommandText = sSQL
            Using oDr As OleDbDataReader = oCom.ExecuteReader()
                oDt.Load(oDr)
            End Using
            oDbcon.Close()
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                      ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCom.Dispose()
            oDbcon.Dispose()
        End Try
    End Function


    'change ip customer and bill type
    Public Function ChangeIPCustomer(ByVal IPno As String, ByVal PtNo As String, ByVal CuCode As String, ByVal BillType As String, ByVal ApprCode As String, ByVal ApprDate As Date, ByVal Sccode As String, ByVal PrevSccode As String, ByVal insslno As String) As String
        ' Inside one transaction, switches an admission's bill type, writes an APPLOG audit row
        ' and, when the scheme changed, runs PROC_IPCHANGEINSURANCE. Returns "D" if the admission
        ' already has a discharge bill number. Otherwise it returns the row count of the APPLOG
        ' insert as a string, since that is the last assignment to sRes. Returns Nothing on error.
        Dim appset As New AppSettings
        Dim strSQL As String = ""
        Dim oDbcon As New OleDbConnection
        Dim oCom As New OleDbCommand
        Dim Ochek As New ClassDbFunctions
        Dim myTrans As OleDbTransaction
        Try
            oDbcon.ConnectionString = appset.GetConnectionString
            oDbcon.Open()
            oCom.Connection = oDbcon

            myTrans = oDbcon.BeginTransaction()
            oCom.Transaction = myTrans

            ' Matches the test in CheckDischargeBilled but filters by IP number only.
            strSQL = " select count(ip_no) from ipadmiss where DMC_SLNO  is not null  and ip_no=?  "
            oCom.CommandText = strSQL
            oCom.Parameters.AddWithValue("?", If(IPno, ""))
            Dim chkCount As Object = oCom.ExecuteScalar

            ' chkCount is an Object, so this comparison is late bound against the returned count.
            If chkCount > 0 Then
                Return "D"
            End If

            Dim sRes As String
            ' Type R stores the customer code, approval number and approval date. The date is
            ' formatted with the invariant culture to match the to_date mask, so the thread
            ' culture cannot swap day and month.
            If BillType = "R" Then
                strSQL = " update IPADMISS set PTC_TYPE='R',CU_CODE = ?, IPC_CUSTAPPROVALNO = ?,"
                strSQL = strSQL & " IPD_CUSTAPPROVALDT = to_date('" & ApprDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                ' The SC_CODE placeholder is appended under the same condition that later adds its
                ' parameter, which keeps placeholders and values in step.
                strSQL = strSQL & "" & IIf(Sccode <> PrevSccode, ",SC_CODE=?", "") & "  where ip_no = ? "
                oCom.CommandText = strSQL
                oCom.Parameters.Clear()
                oCom.Parameters.AddWithValue("?", If(CuCode, ""))
                oCom.Parameters.AddWithValue("?", If(ApprCode, ""))
                If Sccode <> PrevSccode Then
                    oCom.Parameters.AddWithValue("?", If(Sccode, ""))
                End If
                oCom.Parameters.AddWithValue("?", If(IPno, ""))
                sRes = oCom.ExecuteNonQuery

            ElseIf BillType = "C" Then
                ' Type C clears the customer, approval number and approval date. For any BillType
                ' other than R or C, no update runs but the audit row is still written.
                strSQL = " update IPADMISS set  PTC_TYPE='C',CU_CODE = '', IPC_CUSTAPPROVALNO = '', IPD_CUSTAPPROVALDT =NULL " _
                    & "" & IIf(Sccode <> PrevSccode, ",SC_CODE=?", "") & "  where ip_no = ? "
                oCom.CommandText = strSQL
                oCom.Parameters.Clear()
                If Sccode <> PrevSccode Then
                    oCom.Parameters.AddWithValue("?", If(Sccode, ""))
                End If
                oCom.Parameters.AddWithValue("?", If(IPno, ""))
                sRes = oCom.ExecuteNonQuery
            End If

            Dim HoCode As String = HttpContext.Current.Session("HoCode")

            ' The audit row records module IP, document IP number, type DISCHARGE BILLING, action
            ' C, patient number, session user and a fixed reason; the three placeholders take IP
            ' number, patient number and user code in that order.
            strSQL = " INSERT INTO APPLOG ( "
            strSQL = strSQL & "   APC_MODULE, APD_DATE,  "
            strSQL = strSQL & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            strSQL = strSQL & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            strSQL = strSQL & "   PT_NO, US_CODE, APC_REASON,  "
            strSQL = strSQL & "   DA_CODE)  "
            strSQL = strSQL & "VALUES ("
            strSQL = strSQL & " 'IP', "
            strSQL = strSQL & " SYSDATE , "
            strSQL = strSQL & " ?, "
            strSQL = strSQL & " SYSDATE , "
            strSQL = strSQL & " 'DISCHARGE BILLING', "
            strSQL = strSQL & " '', "
            strSQL = strSQL & " 'C', "
            strSQL = strSQL & "'', "
            strSQL = strSQL & " ?, "
            strSQL = strSQL & " ? , "
            strSQL = strSQL & " 'Change bill type and cucode from insurance search','') "

            oCom.CommandText = strSQL
            oCom.Parameters.Clear()
            oCom.Parameters.AddWithValue("?", If(IPno, ""))
            oCom.Parameters.AddWithValue("?", If(PtNo, ""))
            oCom.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            sRes = oCom.ExecuteNonQuery

            ' The procedure runs on the same transaction, so its changes commit or roll back
            ' together with the admission update and the audit row.
            If Sccode <> PrevSccode Then
                strSQL = "BEGIN "
                strSQL = strSQL & "  PROC_IPCHANGEINSURANCE(?,?,?,?,?) ; "
                strSQL = strSQL & "END;"
                oCom.CommandText = strSQL
                oCom.Parameters.Clear()
                oCom.Parameters.AddWithValue("?", If(IPno, ""))
                oCom.Parameters.AddWithValue("?", If(PtNo, ""))
                oCom.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                oCom.Parameters.AddWithValue("?", If(Sccode, ""))
                oCom.Parameters.AddWithValue("?", If(insslno, ""))
                oCom.ExecuteNonQuery()
            End If

            myTrans.Commit()
            oDbcon.Close()
            Return sRes

        Catch ex As Exception
            ' Rolling back undoes the admission update, the audit insert and any procedure changes
            ' as one unit.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                     ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCom.Dispose()
            oDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the admission rows for this patient and IP number that already have a discharge bill
    ''' number; a result above zero means discharge billing is done. On error, Nothing converts to
    ''' the Integer default of 0.
    ''' </summary>
    Public Function CheckDischargeBilled(ByVal ptno As String, ByVal ipno As String) As Integer
        Dim appset As New AppSettings
        Dim oDbcon As New OleDbConnection
        Dim oCom As New OleDbCommand
        Dim sSQL As String = ""
        Dim iCount As Integer = 0
        Try
            oDbcon.ConnectionString = appset.GetConnectionString
            oDbcon.Open()
            oCom.Connection = oDbcon

            sSQL = " select count(IP_NO)  from ipadmiss where pt_no = ? and ip_no = ? and dmc_slno is not null  "

            oCom.CommandText = sSQL
            oCom.Parameters.AddWithValue("?", If(ptno, ""))
            oCom.Parameters.AddWithValue("?", If(ipno, ""))
            iCount = oCom.ExecuteScalar()

            Return iCount
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                      ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCom.Dispose()
            oDbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores a print-copy count on the discharge bill. An sPrint of "S" writes DMC_PRINTCOPY and
    ''' "D" writes DMN_DTLPRINTCOPY, both set to iPcount (default 1) rather than incremented. Any
    ''' other sPrint leaves the command text empty, so execution throws and the method returns False
    ''' after rollback.
    ''' </summary>
    Public Function UpdateBillForPrint(ByVal dmcSlno As String, ByVal sPrint As String, Optional ByVal iPcount As Integer = 1) As Boolean
        Dim oDbcon As New OleDbConnection
        Dim oCom As New OleDbCommand
        Dim oTran As OleDbTransaction
        Dim appset As New AppSettings
        Dim sqlstr As String = ""
        Try
            oDbcon.ConnectionString = appset.GetConnectionString
            oDbcon.Open()
            oCom.Connection = oDbcon


            oTran = oDbcon.BeginTransaction()
            oCom.Transaction = oTran
            If sPrint = "S" Then

                ' iPcount is an Integer placed into the text directly; only the bill number is
                ' bound as a parameter.
                sqlstr = "update disbillmast set DMC_PRINTCOPY= " & iPcount & " where dmc_slno = ?"
                oCom.Parameters.AddWithValue("?", If(dmcSlno, ""))

            ElseIf sPrint = "D" Then

                sqlstr = "update disbillmast set DMN_DTLPRINTCOPY=" & iPcount & " where dmc_slno = ?"
                oCom.Parameters.AddWithValue("?", If(dmcSlno, ""))

            End If
            oCom.CommandText = sqlstr
            oCom.ExecuteNonQuery()
            ' The connection is not closed explicitly; the Dispose in Finally releases it after
            ' commit.
            oTran.Commit()
            Return True
        Catch ex As Exception
            If oTran IsNot Nothing Then oTran.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                      ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            oCom.Dispose()
            oDbcon.Dispose()
        End Try
    End Function

#End Region

End Class
