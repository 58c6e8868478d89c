' Reads and updates laundry washing requests, made up of a master row in LL_WASHINGREQMAST and
' item lines in LL_WASHINGREQDETL, through OleDb using Oracle SQL (NVL, DECODE, SYSDATE, TO_CHAR).
' The list query finds a hospital's requests that still have undecided lines. The header and
' detail queries load one request by serial, and UpdateWashingRequestARstatus writes the approve
' or reject decisions back in a single transaction. Every method opens its own connection from
' AppSettings and binds values to positional "?" markers. On an exception it logs through
' SaveTextToFile and returns Nothing, or False for the update. The logging reads
' HttpContext.Current.Request, and the stock updates read the session key "hocode", so these
' methods expect to run inside a web request.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OracleClient

Partial Public Class LaundryDAL

#Region "LL Washing Request"

    ''' <summary>
    ''' Returns the master row for one serial, or an empty table if there is none, with the source
    ''' name resolved into FRMNAME. Callers must handle both an empty table and Nothing, which is
    ''' returned after a logged failure.
    ''' </summary>
    Public Function GetWashingRequestHeaderInfo(ByVal WashingSerial As String) As DataTable

        Dim objAppSettings As New AppSettings()
        Dim objDt As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        objDt = New DataTable
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            ' The payroll user value is placed directly in front of DEPTMAST with no separator
            ' added, so whatever it returns, including any schema qualifier and its dot, becomes
            ' part of the table name.
            Dim strPayrollUser As String = objAppSettings.GetPayrollUser

            '   Get Header Info

            strSQL = " SELECT LL_WASHINGREQMAST.WRC_FROMTYPE, LL_WASHINGREQMAST.WRC_FROMCODE, nvl(LL_WASHINGREQMAST.WRC_REMARKS,' ') REMARKS , "
            ' Type 'D' takes the description from the department table. Every other type,
            ' including NULL, takes it from OUTLET. A code with no matching row leaves FRMNAME
            ' NULL rather than dropping the request.
            strSQL = strSQL & "CASE "
            strSQL = strSQL & "WHEN LL_WASHINGREQMAST.WRC_FROMTYPE = 'D' "
            strSQL = strSQL & "THEN "
            strSQL = strSQL & "(SELECT " & strPayrollUser & "DEPTMAST.DPC_DESC "
            strSQL = strSQL & "FROM " & strPayrollUser & "DEPTMAST "
            strSQL = strSQL & "WHERE " & strPayrollUser & "DEPTMAST.DP_CODE = "
            strSQL = strSQL & "LL_WASHINGREQMAST.WRC_FROMCODE) "
            strSQL = strSQL & "ELSE "
            strSQL = strSQL & "(SELECT OUTLET.OUC_DESC "
            strSQL = strSQL & "FROM OUTLET "
            strSQL = strSQL & "WHERE OUTLET.OU_CODE = LL_WASHINGREQMAST.WRC_FROMCODE) "
            strSQL = strSQL & "END "
            strSQL = strSQL & "FRMNAME, LL_WASHINGREQMAST.WRC_REQUESTEDBY,  "
            ' The date comes back as DD/MM/YYYY text, so callers get a string, and sorting that
            ' column would not be chronological.
            strSQL = strSQL & "TO_CHAR(LL_WASHINGREQMAST.WRD_DATE,'DD/MM/YYYY') WRD_DATE FROM LL_WASHINGREQMAST  "
            strSQL = strSQL & "WHERE LL_WASHINGREQMAST.WRC_SLNO=? "


            objCmd.CommandText = strSQL
            ' OleDb ignores parameter names and binds by position, so the order of AddWithValue
            ' calls must follow the order of the "?" markers. The serial is trimmed so that padded
            ' input still matches.
            objCmd.Parameters.AddWithValue("?", Trim(WashingSerial))
            Using objReader = objCmd.ExecuteReader
                objDt.Load(objReader)
            End Using

            Return objDt
        Catch ex As Exception
            ' The message combines the method name, the exception text and the request's raw URL.
            ' Because the Catch returns Nothing, the failure is visible to the caller only through
            ' the log.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in Try as well, so the command and connection are
            ' released on both the success path and the failure path.
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per item line of the request, joined to its master. Missing approve and
    ''' reject flags default to 'N', and the constant columns Saved, Removed and Edited carry the
    ''' same values on every row.
    ''' </summary>
    Public Function GetWashingRequestDetailInfo(ByVal WashingSerial As String) As DataTable

        Dim objAppSettings As New AppSettings()
        Dim objDt As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        objDt = New DataTable
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            '   Get Detail Info

            strSQL = " SELECT LL_WASHINGREQMAsT.WRC_SLNO, ITEMCODE, WRN_QTY QUANTITY, WRC_WASH WASH, WRC_IRON IRON, NVL(WRC_APPROVED,'N') WRC_APPROVED, nvl(WRC_REJECTED,'N' ) WRC_REJECTED, VENDORCODE, (SELECT VENDORNAME " & _
                "    FROM LL_VENDORMASTER " & _
                " WHERE LL_VENDORMASTER.VENDORCODE = LL_WASHINGREQDETL.VENDORCODE  " & _
                " ) VENDORNAME,"
            ' The (+) marker inside the scalar subquery leaves ITEMNAME NULL when the item code
            ' has no entry in LL_ITEMMASTER, without dropping the line.
            strSQL = strSQL & "(SELECT LL_ITEMMASTER.ITEMNAME FROM LL_ITEMMASTER WHERE LL_ITEMMASTER.ITEMCODE(+)=LL_WASHINGREQDETL.ITEMCODE) ITEMNAME, 1 Saved, 0 Removed, 1 Edited, "
            ' The DECODE reads department stock by DP_CODE for 'D' and outlet stock by OU_CODE
            ' otherwise. The NVL turns a missing stock row into 0. Each subquery is limited to
            ' the request's MH_CODE, so it finds at most one row.
            strSQL = strSQL & "  NVL(DECODE(LL_WASHINGREQMAsT.WRC_FROMTYPE,'D',(SELECT LL_DEPTOUTLETSTOCK.STOCKQTY FROM LL_DEPTOUTLETSTOCK WHERE LL_WASHINGREQDETL.ITEMCODE=LL_DEPTOUTLETSTOCK.ITEMCODE"
            strSQL = strSQL & " AND LL_WASHINGREQMAsT.WRC_FROMCODE=LL_DEPTOUTLETSTOCK.DP_CODE AND LL_DEPTOUTLETSTOCK.MH_CODE=LL_WASHINGREQMAST.MH_CODE"
            strSQL = strSQL & "  ),(SELECT LL_DEPTOUTLETSTOCK.STOCKQTY FROM LL_DEPTOUTLETSTOCK WHERE LL_WASHINGREQDETL.ITEMCODE=LL_DEPTOUTLETSTOCK.ITEMCODE"
            strSQL = strSQL & "  AND LL_WASHINGREQMAsT.WRC_FROMCODE=LL_DEPTOUTLETSTOCK.OU_CODE AND LL_DEPTOUTLETSTOCK.MH_CODE=LL_WASHINGREQMAST.MH_CODE)),0)STOCK"
            ' The comma join is an inner join, so a master with no detail lines, or an unknown
            ' serial, returns an empty table.
            strSQL = strSQL & " FROM LL_WASHINGREQDETL,LL_WASHINGREQMAST where LL_WASHINGREQMAsT.WRC_SLNO=?"
            strSQL = strSQL & " AND LL_WASHINGREQMAST.WRC_SLNO=LL_WASHINGREQDETL.WRC_SLNO"

            objCmd.CommandText = strSQL
            objCmd.Parameters.AddWithValue("?", Trim(WashingSerial))
            Using objReader = objCmd.ExecuteReader
                objDt.Load(objReader)
            End Using

            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the requests for one hospital code that still have wash or iron quantity not yet
    ''' decided. FRMTYPE and FRMNAME are resolved to display text, together with the entering user's
    ''' name and the quantity sums.
    ''' </summary>
    Public Function GetWahingListforAcceptReject(ByVal HoCode As String) As DataTable


        Dim objAppSettings As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        objDt = New DataTable
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            ' As in the header query, this value is prefixed directly onto DEPTMAST.
            Dim strPayrollUser As String = objAppSettings.GetPayrollUser
            strSQL = " SELECT WRC_SLNO, "
            strSQL = strSQL & "REQUESTDATE, "
            strSQL = strSQL & "FRMTYPE, "
            strSQL = strSQL & "FRMNAME, "
            strSQL = strSQL & "REQUESTEDBY, "
            strSQL = strSQL & "USERNAME, "
            strSQL = strSQL & "NVL(WASHITEMS,0) WASHITEMS, "
            strSQL = strSQL & "NVL(IRONITEMS,0) IRONITEMS, "
            strSQL = strSQL & "NVL(UNAPPROVEDWASHITEMS,0) UNAPPROVEDWASHITEMS, "
            strSQL = strSQL & "NVL(UNAPPROVEDIRONITEMS,0) UNAPPROVEDIRONITEMS,WRD_EDDATE "
            strSQL = strSQL & "FROM (SELECT LL_WASHINGREQMAST.WRC_SLNO, LL_WASHINGREQMAST.WRD_EDDATE,"
            strSQL = strSQL & "TO_CHAR (LL_WASHINGREQMAST.WRD_EDDATE, 'DD/MM/YYYY') "
            strSQL = strSQL & "REQUESTDATE, "
            ' DECODE turns the four known type codes into labels, and any other code gives a NULL
            ' FRMTYPE.
            strSQL = strSQL & "DECODE (LL_WASHINGREQMAST.WRC_FROMTYPE, "
            strSQL = strSQL & "'D', 'Department', "
            strSQL = strSQL & "'N', 'Nursing Station', "
            strSQL = strSQL & "'T', 'Theatre', "
            strSQL = strSQL & "'O', 'Other Outlets') "
            strSQL = strSQL & "FRMTYPE, "
            strSQL = strSQL & "CASE "
            strSQL = strSQL & "WHEN LL_WASHINGREQMAST.WRC_FROMTYPE = 'D' "
            strSQL = strSQL & "THEN "
            strSQL = strSQL & "(SELECT " & strPayrollUser & "DEPTMAST.DPC_DESC "
            strSQL = strSQL & "FROM " & strPayrollUser & "DEPTMAST "
            strSQL = strSQL & "WHERE " & strPayrollUser & "DEPTMAST.DP_CODE = "
            strSQL = strSQL & "    LL_WASHINGREQMAST.WRC_FROMCODE) "
            strSQL = strSQL & "ELSE "
            strSQL = strSQL & "(SELECT OUTLET.OUC_DESC "
            strSQL = strSQL & "FROM OUTLET "
            strSQL = strSQL & "WHERE OUTLET.OU_CODE = LL_WASHINGREQMAST.WRC_FROMCODE) "
            strSQL = strSQL & "END "
            strSQL = strSQL & "FRMNAME, "
            strSQL = strSQL & "(SELECT USERS.USC_NAME "
            strSQL = strSQL & "FROM USERS "
            strSQL = strSQL & "WHERE USERS.US_CODE = LL_WASHINGREQMAST.US_CODE) "
            strSQL = strSQL & "USERNAME, "
            strSQL = strSQL & "LL_WASHINGREQMAST.WRC_REQUESTEDBY REQUESTEDBY, "
            ' WASHITEMS and IRONITEMS sum WRN_QTY over lines flagged 'Y' for wash or iron. A
            ' request with no such lines gets NULL here, and the outer select turns that into 0
            ' only for display.
            strSQL = strSQL & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            strSQL = strSQL & "FROM LL_WASHINGREQDETL "
            strSQL = strSQL & "WHERE LL_WASHINGREQDETL.WRC_SLNO = "
            strSQL = strSQL & "LL_WASHINGREQMAST.WRC_SLNO "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_WASH = 'Y') "
            strSQL = strSQL & "WASHITEMS, "
            strSQL = strSQL & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            strSQL = strSQL & "FROM LL_WASHINGREQDETL "
            strSQL = strSQL & "WHERE LL_WASHINGREQDETL.WRC_SLNO = "
            strSQL = strSQL & "LL_WASHINGREQMAST.WRC_SLNO "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_IRON = 'Y') "
            strSQL = strSQL & "IRONITEMS, "
            strSQL = strSQL & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            strSQL = strSQL & "FROM LL_WASHINGREQDETL "
            strSQL = strSQL & "WHERE LL_WASHINGREQDETL.WRC_SLNO = "
            strSQL = strSQL & "LL_WASHINGREQMAST.WRC_SLNO "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_WASH = 'Y' "
            ' These two sums count only lines where both flags are set.
            ' UpdateWashingRequestARstatus sets both flags in its approve branch and in its reject
            ' branch, so these sums measure the quantity already decided.
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_APPROVED IS NOT NULL "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_REJECTED IS NOT NULL) "
            strSQL = strSQL & "UNAPPROVEDWASHITEMS, "
            strSQL = strSQL & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            strSQL = strSQL & "FROM LL_WASHINGREQDETL "
            strSQL = strSQL & "WHERE LL_WASHINGREQDETL.WRC_SLNO = "
            strSQL = strSQL & "LL_WASHINGREQMAST.WRC_SLNO "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_IRON = 'Y' "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_APPROVED IS NOT NULL "
            strSQL = strSQL & "AND LL_WASHINGREQDETL.WRC_REJECTED IS NOT NULL) "
            strSQL = strSQL & "UNAPPROVEDIRONITEMS, "
            strSQL = strSQL & "LL_WASHINGREQMAST.MH_CODE MHCODE "
            strSQL = strSQL & "FROM LL_WASHINGREQMAST) "
            ' The WHERE reads the inner columns, not the NVL'd outer aliases. Example: wash lines
            ' of 5 and 3 with only the 3 decided give 8 <> 3, so the request is listed. Once both
            ' are decided, 8 <> 8 is false, and with no iron lines NULL <> 0 is unknown, so the
            ' request drops out.
            strSQL = strSQL & "WHERE     (WASHITEMS <> NVL(UNAPPROVEDWASHITEMS,0) "
            strSQL = strSQL & "OR  IRONITEMS <> NVL(UNAPPROVEDIRONITEMS,0)) "
            ' The filter on the master's MH_CODE is applied after the subquery. Sorting uses the
            ' raw WRD_EDDATE rather than the REQUESTDATE text, so the order is truly by date,
            ' newest first.
            strSQL = strSQL & "AND MHCODE = ? ORDER BY WRD_EDDATE DESC " ' need to display the latest one

            objCmd.CommandText = strSQL
            objCmd.Parameters.AddWithValue("?", Trim(HoCode))
            Using objReader = objCmd.ExecuteReader
                objDt.Load(objReader)
            End Using

            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every LL_VENDORRATES row for the item, with its normal rate and pressing rate. The
    ''' query has no vendor filter, so the table can hold several rows, and choosing one is left to
    ''' the caller.
    ''' </summary>
    Public Function GetItemRate(ByVal ItemCode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        objDt = New DataTable
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn
            Dim strPayrollUser As String = objAppSettings.GetPayrollUser

            strSQL = " SELECT LL_VENDORRATES.NRATE NRATE, LL_VENDORRATES.PRESSING_RATE "
            strSQL = strSQL & "FROM LL_VENDORRATES "
            strSQL = strSQL & "WHERE LL_VENDORRATES.ITEMCODE = ? "

            objCmd.CommandText = strSQL
            objCmd.Parameters.AddWithValue("?", Trim(ItemCode))
            Using objReader = objCmd.ExecuteReader
                objDt.Load(objReader)
            End Using

            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies each DTO's decision inside one transaction and returns True after commit or False
    ''' after rollback. A rejection only flags the line. An approval stores rates, amounts, vendor
    ''' and user, then moves the quantity into live stock and out of the source department or outlet
    ''' stock. An item with neither status set to "Y" only has its remark written.
    ''' </summary>
    Public Function UpdateWashingRequestARstatus(ByVal ItemList As List(Of LLwashingApprovalRejectDto))

        Dim objAppSettings As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        Dim objTran As OleDbTransaction
        Dim iRetVal As Integer = 0
        Dim sReqFromType As String = ""
        Dim sReqFromCode As String = ""
        objDt = New DataTable
        ' The connection is opened before either Try block, so a failure here reaches the caller
        ' as an exception instead of a False return.
        objConn.ConnectionString = objAppSettings.GetConnectionString
        objConn.Open()
        objCmd.Connection = objConn
        Try
            Try
                ' Every statement below runs on this one command, which carries the transaction,
                ' so all items commit together or roll back together.
                objTran = objConn.BeginTransaction
                objCmd.Transaction = objTran


                For Each item As LLwashingApprovalRejectDto In ItemList

                    ' The master row is read again for each item, because items in the list can
                    ' belong to different requests, and the approve branch needs that row's source
                    ' type and code.
                    strSQL = "SELECT * FROM LL_WASHINGREQMAST   where WRC_SLNO=?"
                    objCmd.CommandText = strSQL
                    objCmd.Parameters.Clear()
                    objCmd.Parameters.AddWithValue("?", Trim(item.WRCslno))

                    ' Clearing first stops rows from an earlier item from staying in the table,
                    ' which would make Rows(0) point at the wrong request.
                    objDt.Clear()
                    Using objReader = objCmd.ExecuteReader
                        objDt.Load(objReader)
                    End Using

                    strSQL = "update LL_WASHINGREQMAST set WRC_REMARKS=?  where WRC_SLNO=?"
                    objCmd.CommandText = strSQL
                    objCmd.Parameters.Clear()
                    ' The remark is prefixed with a space, so a Nothing remark is stored as " ".
                    ' Each item rewrites its request's remark, so when several items share a
                    ' serial the last one processed wins.
                    objCmd.Parameters.AddWithValue("?", " " & item.Remark)
                    objCmd.Parameters.AddWithValue("?", Trim(item.WRCslno))
                    objCmd.ExecuteNonQuery()

                    ' Reject is tested first, so an item with both statuses set to "Y" is treated
                    ' as rejected. Rejection does not change rates, amounts or any stock.
                    If item.RejectStatus = "Y" Then
                        strSQL = "update LL_WASHINGREQDETL set WRC_REJECTED='Y', WRC_APPROVED='N', WRD_ARDATE=SYSDATE "
                        strSQL = strSQL & " where WRC_SLNO=? and ITEMCODE=?"
                        objCmd.CommandText = strSQL
                        objCmd.Parameters.Clear()
                        objCmd.Parameters.AddWithValue("?", Trim(item.WRCslno))
                        objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                        objCmd.ExecuteNonQuery()

                    ElseIf item.ApproveStatus = "Y" Then
                        ' When the master row is missing, both source values are cleared. The
                        ' stock decrement further down then takes the outlet branch.
                        If Not objDt Is Nothing AndAlso objDt.Rows.Count > 0 Then
                            sReqFromType = objDt.Rows(0).Item("WRC_FROMTYPE").ToString()
                            sReqFromCode = objDt.Rows(0).Item("WRC_FROMCODE").ToString()
                        Else
                            sReqFromType = ""
                            sReqFromCode = ""
                        End If
                        strSQL = "update LL_WASHINGREQDETL set WRC_REJECTED='N', WRC_APPROVED='Y', "
                        strSQL = strSQL & "WRN_WASHRATE=?,  "
                        strSQL = strSQL & "WRN_IRONRATE=?,  "
                        strSQL = strSQL & "WRN_WASHAMT=?,  "
                        strSQL = strSQL & "WRN_IRONAMT=?,  "
                        strSQL = strSQL & "WRN_TOTALAMT=?,  "
                        strSQL = strSQL & "VENDORCODE=?,  "
                        strSQL = strSQL & "WRC_ARUSCODE=?,  "
                        strSQL = strSQL & "WRD_ARDATE=SYSDATE  "

                        strSQL = strSQL & " where WRC_SLNO=? and ITEMCODE=?"
                        objCmd.CommandText = strSQL
                        objCmd.Parameters.Clear()
                        ' The values bind in marker order: wash rate, iron rate, wash amount, iron
                        ' amount, total, vendor, user, and then the serial and item for the WHERE.
                        ' A Nothing vendor or user is sent as "".
                        objCmd.Parameters.AddWithValue("?", item.Wrate)
                        objCmd.Parameters.AddWithValue("?", item.Irate)
                        objCmd.Parameters.AddWithValue("?", item.Wamount)
                        objCmd.Parameters.AddWithValue("?", item.Iamount)
                        objCmd.Parameters.AddWithValue("?", item.TotalAmount)
                        objCmd.Parameters.AddWithValue("?", If(item.Vendor, ""))
                        objCmd.Parameters.AddWithValue("?", If(item.User, ""))
                        objCmd.Parameters.AddWithValue("?", Trim(item.WRCslno))
                        objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                        objCmd.ExecuteNonQuery()

                        '-- Item Live Stock Increase [ IE: Stock to be updated when APPROVAL is done ]

                        strSQL = "   SELECT NVL(COUNT(*),0)  LI_CNT FROM LL_ITEMLIVESTOCK WHERE "
                        strSQL = strSQL & " MH_CODE= ?  AND ITEMCODE =?"
                        objCmd.CommandText = strSQL
                        objCmd.Parameters.Clear()
                        objCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hocode")))
                        objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                        ' ExecuteScalar returns an Object, and the assignment converts it to
                        ' Integer.
                        iRetVal = objCmd.ExecuteScalar
                        ' Example: an existing row holding LLN_STOCK 10, approved with Qty 4,
                        ' becomes 14. When no row exists, a new row starting at 4 is inserted
                        ' instead.
                        If iRetVal > 0 Then
                            strSQL = "       UPDATE LL_ITEMLIVESTOCK "
                            strSQL = strSQL & "    SET LLN_STOCK = LLN_STOCK +   ?"
                            strSQL = strSQL & "  WHERE ITEMCODE = ? "
                            strSQL = strSQL & "    AND MH_CODE = ?"

                            objCmd.CommandText = strSQL
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", item.Qty)
                            objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                            objCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hocode")))
                            objCmd.ExecuteNonQuery()
                        Else
                            strSQL = "INSERT INTO      LL_ITEMLIVESTOCK(ITEMCODE,MH_CODE,LLN_STOCK) VALUES "
                            strSQL = strSQL & " ( ?, ?,  "
                            strSQL = strSQL & "  ?)"
                            objCmd.CommandText = strSQL
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                            objCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hocode")))
                            objCmd.Parameters.AddWithValue("?", item.Qty)
                            objCmd.ExecuteNonQuery()
                        End If

                        '------stock details updation in LL_DeptOutletStock ------
                        If sReqFromType = "D" Then
                            strSQL = " UPDATE LL_DEPTOUTLETSTOCK "
                            strSQL = strSQL & "    SET STOCKQTY  =   STOCKQTY  -  ? WHERE                             "
                            strSQL = strSQL & "     DP_CODE = ?  AND"
                            strSQL = strSQL & "    MH_CODE= ? AND ITEMCODE =?"
                            objCmd.CommandText = strSQL
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", item.Qty)
                            objCmd.Parameters.AddWithValue("?", sReqFromCode)
                            objCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hocode")))
                            objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                            objCmd.ExecuteNonQuery()
                        Else
                            strSQL = " UPDATE LL_DEPTOUTLETSTOCK "
                            strSQL = strSQL & "    SET STOCKQTY  =   STOCKQTY  -   ? WHERE                             "
                            strSQL = strSQL & "     ou_code = ?  AND"
                            strSQL = strSQL & "    MH_CODE= ? AND ITEMCODE =?"
                            objCmd.CommandText = strSQL
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", item.Qty)
                            objCmd.Parameters.AddWithValue("?", sReqFromCode)
                            objCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hocode")))
                            objCmd.Parameters.AddWithValue("?", Trim(item.Item))
                            objCmd.ExecuteNonQuery()
                        End If
                    End If
                Next
                ' The commit is reached only after every item has succeeded. An exception from any
                ' statement rolls back all earlier items as well.
                objTran.Commit()
                Return True
            Catch ex As Exception
                objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                ' objTran is Nothing when BeginTransaction itself failed, and the check avoids
                ' calling Rollback on it in that case.
                If objTran IsNot Nothing Then objTran.Rollback()
                Return False
            End Try
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object: the first column of the first row, which
    ''' is Nothing when the hospital code matches no row and DBNull when the default outlet column
    ''' is NULL. A Nothing code is sent as "".
    ''' </summary>
    Public Function GetDefaultLLoutlet(ByVal MhCode As String)
        Dim objAppSettings As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        Dim iRetVal As Object
        iRetVal = New Object
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn

            strSQL = "select MHC_DEFLDOUCODE from  MULTIHOSPITAL where MH_CODE = ? "
            objCmd.CommandText = strSQL
            objCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            iRetVal = objCmd.ExecuteScalar

            Return iRetVal
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same default-outlet lookup as a subquery and returns that outlet's code and
    ''' description. The table is empty when the hospital has no default or the code matches no
    ''' outlet. If the subquery returns more than one row, Oracle raises an error, which is logged
    ''' and returned as Nothing.
    ''' </summary>
    Public Function GetDfltOUCInfo(ByVal Mhcode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        objDt = New DataTable
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCmd.Connection = objConn


            strSQL = " select OU_CODE, OUC_DESC from outlet where OU_CODE= "
            strSQL = strSQL & " (select MHC_DEFLDOUCODE from  MULTIHOSPITAL where MH_CODE = ?)  "


            objCmd.CommandText = strSQL
            objCmd.Parameters.AddWithValue("?", Trim(Mhcode))

            Using objReader = objCmd.ExecuteReader
                objDt.Load(objReader)
            End Using

            Return objDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


#End Region

End Class
