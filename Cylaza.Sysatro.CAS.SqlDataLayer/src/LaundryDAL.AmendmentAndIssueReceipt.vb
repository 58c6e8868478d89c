' Records laundry item amendments in an Oracle-style database through OleDb, and reads them back.
' InsertAmendingItems writes a set of linked rows in one transaction: an amendment header, an
' issue/receipt header, receipt detail rows and damage rows. All of them share the amendment
' serial number. The read methods each run one SELECT on their own connection and load it into a
' DataTable. They return Nothing after logging a failure. cancelAmendingItems reverses an
' amendment by flagging its rows as cancelled and aligning quantities on the linked detail rows;
' each method creates and disposes its own AppSettings, connection and command, so nothing is
' shared between calls.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

Partial Public Class LaundryDAL


#Region "Amendment"

    ''' <summary>
    ''' Returns True after commit, or False after logging and rolling back. The generated amendment
    ''' number, serial number and reference number are written back into the passed DTOs, so the
    ''' caller can read them after the call.
    ''' </summary>
    Public Function InsertAmendingItems(ByVal _laundrydto As LLDamageEntryDto, ByVal _LLissueReceiptDto As LLissueReceiptDto, ByVal _LLamendmentdto As LLAmendment) As Boolean

        Dim appSettings As New AppSettings
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim sqlTransaction As OleDbTransaction
        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim intRowsAffected As Integer
        Dim strInsertQuery As String = String.Empty
        Dim Aslno As Integer
        Dim Dslno As Integer
        Dim Ispresent As Integer
        Dim Dmgcount As Integer
        ' The connection is opened before the Try block. A bad connection string or an unreachable
        ' server therefore throws to the caller instead of being logged and returning False.
        sqlConnection.ConnectionString = appSettings.GetConnectionString()
        sqlConnection.Open()

        sqlCommand.Connection = sqlConnection

        Try
            'begin transaction  
            sqlTransaction = sqlConnection.BeginTransaction()
            sqlCommand.Transaction = sqlTransaction


            ' In Oracle, EXCLUSIVE mode lets other sessions query these three tables but not
            ' change them until this transaction commits or rolls back. That keeps concurrent
            ' inserts out while the next numbers are fetched and used.
            sqlCommand.CommandText = "LOCK TABLE LL_ITEMAMENDMENT, LL_ISSUERECEIPTHDR, LL_DAMAGE IN EXCLUSIVE MODE"
            sqlCommand.ExecuteNonQuery()
            ' This one number is written to the amendment row, to the issue/receipt header's
            ' IAN_SLNO and to every damage row below. It is the key that later reads and the
            ' cancel use to find them.
            _LLamendmentdto.IAN_SLNO = NextAmendmentNo(5)
            Aslno = _LLamendmentdto.IAN_SLNO


            ' The serial number is pasted in as a numeric literal and the date comes from the
            ' database clock. Only the two user-supplied codes go through placeholders.
            strInsertQuery = "insert into LL_ITEMAMENDMENT(IAN_SLNO,IAD_ADATE,US_CODE,MH_CODE) values("
            strInsertQuery += _LLamendmentdto.IAN_SLNO & ", "
            strInsertQuery += "sysdate, "
            strInsertQuery += "?, "
            strInsertQuery += "?) "

            sqlCommand.CommandText = strInsertQuery
            ' The same command object is reused for every statement. Clearing removes the previous
            ' statement's values, which would otherwise bind to the wrong placeholders.
            sqlCommand.Parameters.Clear()
            ' OleDb binds parameters by position, not by name, so the order of these AddWithValue
            ' calls must match the order of the ? marks. A Nothing value is swapped for an empty
            ' string, so each parameter carries a value.
            sqlCommand.Parameters.AddWithValue("@UsCode", If(_LLamendmentdto.US_CODE, String.Empty))
            sqlCommand.Parameters.AddWithValue("@MhCode", If(_LLamendmentdto.MH_CODE, String.Empty))
            sqlCommand.ExecuteNonQuery()
            strInsertQuery = ""


            ' The reference number is set equal to the header serial. The header's IAN_SLNO is set
            ' to Aslno, which ties this receipt back to the amendment.
            _LLissueReceiptDto.SerialNo = NextDocNo(5)
            Dslno = _LLissueReceiptDto.SerialNo
            _LLissueReceiptDto.ReferenceNo = _LLissueReceiptDto.SerialNo

            strInsertQuery = "insert into LL_ISSUERECEIPTHDR(IRN_SERIAL,IRN_REFNO,IRD_REFDATE,IRC_REMARKS,MH_CODE,IRC_US_CODE,IAN_SLNO) values("
            strInsertQuery += _LLissueReceiptDto.SerialNo & ", "
            strInsertQuery += _LLissueReceiptDto.ReferenceNo & ", "
            strInsertQuery += "sysdate, "
            strInsertQuery += "?, "
            strInsertQuery += "?, "
            strInsertQuery += "?,"
            strInsertQuery += "" & Aslno & ")"


            sqlCommand.CommandText = strInsertQuery
            ' The three values bind in order to the IRC_REMARKS, MH_CODE and IRC_US_CODE
            ' placeholders of the header insert.
            sqlCommand.Parameters.Clear()
            sqlCommand.Parameters.AddWithValue("@Remarks", If(_LLissueReceiptDto.Remarks, String.Empty))
            sqlCommand.Parameters.AddWithValue("@MhCode", If(_LLissueReceiptDto.MhCode, String.Empty))
            sqlCommand.Parameters.AddWithValue("@UserCode", If(_LLissueReceiptDto.UserCode, String.Empty))
            sqlCommand.ExecuteNonQuery()
            strInsertQuery = ""


            ' Writes one receipt detail row per item under the new header serial, with remarks
            ' 'AMD' and type 'R'. Because the type is not 'I', GetIssueAndRecieptBySlNo reports
            ' IRN_RECEIVED_QTY as these rows' Quantity. An empty ItemList leaves a header with no
            ' details.
            For Each _irnitem In _LLissueReceiptDto.ItemList
                strInsertQuery = "insert into LL_ISSUERECEIPTDTL(IRN_SERIAL,IRC_ITEMCODE,IRN_RECEIVED_QTY,MH_CODE,IRC_REMARKS,IRC_TRANSTYPE) values("
                strInsertQuery += _LLissueReceiptDto.SerialNo & ", "
                strInsertQuery += "?, "
                strInsertQuery += _irnitem.ReceivedQty & ", "
                strInsertQuery += "?, "
                strInsertQuery += "'AMD', "
                strInsertQuery += "'R') "

                sqlCommand.CommandText = strInsertQuery
                sqlCommand.Parameters.Clear()
                sqlCommand.Parameters.AddWithValue("@ItemCode", If(_irnitem.ItemCode, String.Empty))
                sqlCommand.Parameters.AddWithValue("@MhCode", If(_irnitem.MhCode, String.Empty))
                sqlCommand.ExecuteNonQuery()

            Next


            strInsertQuery = ""

            ' Writes one damage row per item, each carrying Aslno. cancelAmendingItems later finds
            ' these rows by that number and sets their LDC_CANCEL to 'Y'.
            For Each _LLamendmentlistdto In _laundrydto.ItemList

                strInsertQuery = "insert into  LL_DAMAGE(LDD_DDATE,ITEMCODE,LDN_DQTY,LDC_REMARK,MH_CODE,US_CODE,LDC_CANCEL,LDN_SLNO,IAN_SLNO) values("
                strInsertQuery += "sysdate, "
                strInsertQuery += "?, "
                strInsertQuery += _LLamendmentlistdto.Qty & ", "
                strInsertQuery += "?, "
                strInsertQuery += "?, "
                strInsertQuery += "?, "
                strInsertQuery += "?,"
                ' NextDamageDocNo reads on its own connection and does not see the rows this
                ' transaction has written, so the count of damage rows already written is added
                ' to it and each damage row gets its own LDN_SLNO.
                strInsertQuery += "" & (Val(NextDamageDocNo(5)) + Dmgcount) & ","
                ' Dmgcount starts at 0. With three items and NextDamageDocNo returning 40 on every
                ' call, the rows get 40, 41 and 42. Val turns the returned value into a number, so
                ' text that is not numeric counts as 0.
                Dmgcount += 1
                strInsertQuery += "" & Aslno & ")"

                sqlCommand.CommandText = strInsertQuery
                sqlCommand.Parameters.Clear()
                sqlCommand.Parameters.AddWithValue("@ItemCode", If(_LLamendmentlistdto.Itemcode, String.Empty))
                sqlCommand.Parameters.AddWithValue("@Remark", If(_LLamendmentlistdto.Remark, String.Empty))
                sqlCommand.Parameters.AddWithValue("@MhCode", If(_LLamendmentlistdto.MHCode, String.Empty))
                sqlCommand.Parameters.AddWithValue("@UserCode", If(_LLamendmentlistdto.UserCode, String.Empty))
                sqlCommand.Parameters.AddWithValue("@Cancel", If(_LLamendmentlistdto.LDCCancel, String.Empty))
                sqlCommand.ExecuteNonQuery()
            Next

            'commit  
            sqlTransaction.Commit()
            ' The Finally block disposes the connection anyway. This Close only ends it earlier on
            ' the success path.
            sqlConnection.Close()

            Return True

        Catch ex As Exception
            ' The log line names the class and the method, and adds the exception message and the
            ' URL of the current web request. Reading HttpContext.Current.Request ties this catch
            ' block to code running inside a request.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is Nothing when BeginTransaction itself failed, and then there is
            ' nothing to undo. Otherwise every insert is undone, including the amendment and the
            ' header rows.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Return False
        Finally
            ' Runs on both the success and the failure path, releasing the command and the
            ' connection whatever the outcome.
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists amendments that are not cancelled, with the name of the user who made them, ordered by
    ''' amendment date. A null IAC_CANCEL counts as 'N', and only cancelAmendingItems's 'Y' hides a
    ''' row. Leaving out Todate makes the upper bound 01/01/0001 23:59:59, so in practice both dates
    ''' are needed to get rows.
    ''' </summary>
    Public Function Getamendeddetails(Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing) As DataTable


        Dim appSettings As New AppSettings

        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim strSelectQuery As String = String.Empty
        Dim dt As New DataTable

        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()

            sqlCommand.Connection = sqlConnection

            ' This is an inner join on US_CODE, so an amendment whose US_CODE matches no Users row
            ' is left out of the list.
            strSelectQuery = "Select LL_ITEMAMENDMENT.IAN_SLNO,LL_ITEMAMENDMENT.IAD_ADATE,Users.USC_NAME from LL_ITEMAMENDMENT,Users "
            strSelectQuery += "     Where LL_ITEMAMENDMENT.US_CODE=Users.US_CODE"
            strSelectQuery += "           AND NVL (LL_ITEMAMENDMENT.IAC_CANCEL, 'N') = 'N'"
            ' The window starts at midnight on Fromdate and ends at 23:59:59 on
            ' Todate. The invariant culture keeps
            ' the dd/MM/yyyy text in line with the TO_DATE mask whatever the thread culture is. An
            ' omitted date becomes DateTime.MinValue, which is 01/01/0001.
            strSelectQuery += "         and LL_ITEMAMENDMENT.IAD_ADATE >=" & "TO_DATE('" & Fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 12:00:00 AM" & "','dd/MM/yyyy hh:mi:ss AM')" & " and  LL_ITEMAMENDMENT.IAD_ADATE <= " & "TO_DATE('" & Todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 11:59:59 PM" & "','dd/MM/yyyy hh:mi:ss AM')"

            strSelectQuery += "        order by  LL_ITEMAMENDMENT.IAD_ADATE "

            sqlCommand.CommandText = strSelectQuery
            ' No match gives an empty table, and a failure gives Nothing. Callers have to tell
            ' these two cases apart.
            Using sqlDataReader = sqlCommand.ExecuteReader()
                dt.Load(sqlDataReader)
            End Using
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' When IssueOrReturn is "I", reads the live stock of one item for the code. Any other value
    ''' sums department/outlet stock, filtered by DP_CODE when IsDeptOrOutlet is "D" and by OU_CODE
    ''' otherwise. For example, "R" with IsDeptOrOutlet left at "" takes the outlet branch. The
    ''' column is LLN_STOCK in the first case and STOCKQTY in the others.
    ''' </summary>
    Public Function GetItemStockForIssueAndReceipt(HoCode As String, ByVal ItemCode As String, ByVal IssueOrReturn As String, Optional IsDeptOrOutlet As String = "", Optional DeptOrNSCode As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim strSelectQuery As String = String.Empty
        Dim dt As New DataTable

        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()

            sqlCommand.Connection = sqlConnection
            If IssueOrReturn = "I" Then
                strSelectQuery = " SELECT LL_ITEMLIVESTOCK.LLN_STOCK FROM LL_ITEMLIVESTOCK "
                strSelectQuery += " WHERE LL_ITEMLIVESTOCK.MH_CODE = ? AND LL_ITEMLIVESTOCK.ITEMCODE = ? "
            Else
                ' The SUM branches always return one row, and STOCKQTY is null when nothing
                ' matches. The "I" branch returns no rows when the item has no live stock row.
                If IsDeptOrOutlet = "D" Then
                    strSelectQuery = " SELECT SUM (STOCKQTY) STOCKQTY  FROM LL_DEPTOUTLETSTOCK WHERE     LL_DEPTOUTLETSTOCK.MH_CODE = ? "
                    strSelectQuery += " AND LL_DEPTOUTLETSTOCK.ITEMCODE = ?   AND LL_DEPTOUTLETSTOCK.DP_CODE = ? "
                Else

                    strSelectQuery = " SELECT SUM (STOCKQTY) STOCKQTY  FROM LL_DEPTOUTLETSTOCK WHERE     LL_DEPTOUTLETSTOCK.MH_CODE = ? "
                    strSelectQuery += " AND LL_DEPTOUTLETSTOCK.ITEMCODE = ?   AND LL_DEPTOUTLETSTOCK.OU_CODE = ? "

                End If

            End If

            sqlCommand.CommandText = strSelectQuery
            ' These first two values fill the MH_CODE and ITEMCODE placeholders, which come first
            ' in all three queries. The third value is added only for the two-branch case, because
            ' only those queries have a third ? mark.
            sqlCommand.Parameters.AddWithValue("@HoCode", If(HoCode, String.Empty))
            sqlCommand.Parameters.AddWithValue("@ItemCode", If(ItemCode, String.Empty))
            If IssueOrReturn <> "I" Then
                sqlCommand.Parameters.AddWithValue("@DeptOrNSCode", If(DeptOrNSCode, String.Empty))
            End If
            Using sqlDataReader = sqlCommand.ExecuteReader()
                dt.Load(sqlDataReader)
            End Using
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per detail line of the header whose IRN_SERIAL is SlNo and whose MH_CODE is
    ''' HoCode, with item name, current stock and outlet or department details. Detail lines are
    ''' dropped when their item has no item master row, or no live stock row for the header's
    ''' MH_CODE, because those are inner joins.
    ''' </summary>
    Public Function GetIssueAndRecieptBySlNo(HoCode As String, ByVal SlNo As Integer) As DataTable
        Dim appSettings As New AppSettings
        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim strSelectQuery As String = String.Empty
        Dim dt As New DataTable

        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()

            sqlCommand.Connection = sqlConnection
            ' The value from GetPayrollUser is placed directly in front of DEPTMAST in the select
            ' list, the FROM list and the join. Together with DEPTMAST it must form a valid table
            ' reference.
            Dim payrollDb As String = appSettings.GetPayrollUser()
            strSelectQuery = " SELECT CAST(LLS.LLN_STOCK AS INT) STOCK,LL_ISSUERECEIPTDTL.IRN_SERIAL,LL_ISSUERECEIPTHDR.IRD_REFDATE, LL_ISSUERECEIPTHDR.EM_CODE, (select EMC_NAME  from EMPMASTER where EM_CODE=LL_ISSUERECEIPTHDR.EM_CODE) EMC_NAME,"
            strSelectQuery += "LL_ISSUERECEIPTHDR.IRC_TYPE, "
            ' An IRC_TYPE of 'D' takes the name and code from the department table. Any other
            ' value, including null, takes them from OUTLET.
            strSelectQuery += "CASE LL_ISSUERECEIPTHDR.IRC_TYPE "
            strSelectQuery += "WHEN 'D' THEN " & payrollDb & "DEPTMAST.DPC_DESC "
            strSelectQuery += "ELSE OUTLET.OUC_DESC "
            strSelectQuery += "END AS OUTLETNAME, "
            strSelectQuery += "CASE LL_ISSUERECEIPTHDR.IRC_TYPE "
            strSelectQuery += "WHEN 'D' THEN LL_ISSUERECEIPTHDR.IRC_DP_CODE "
            strSelectQuery += "ELSE LL_ISSUERECEIPTHDR.IRC_OU_CODE "
            strSelectQuery += "END AS OUTLETCODE, "
            strSelectQuery += "LL_ISSUERECEIPTHDR.IRC_REMARKS, "
            strSelectQuery += "LL_ISSUERECEIPTDTL.IRC_TRANSTYPE, "
            strSelectQuery += "LL_ISSUERECEIPTDTL.IRN_LIST_SERIAL, "
            strSelectQuery += "LL_ISSUERECEIPTDTL.IRC_ITEMCODE ItemCode, "
            strSelectQuery += "LL_ITEMMASTER.ITEMNAME ItemName, "
            ' An 'I' row shows the issued quantity, and every other type shows the received
            ' quantity. Damage defaults to 'N' when IRC_DAMAGED is null.
            strSelectQuery += "CASE LL_ISSUERECEIPTDTL.IRC_TRANSTYPE "
            strSelectQuery += "WHEN 'I' THEN LL_ISSUERECEIPTDTL.IRN_ISSUED_QTY "
            strSelectQuery += "ELSE LL_ISSUERECEIPTDTL.IRN_RECEIVED_QTY "
            strSelectQuery += "END AS Quantity, "
            strSelectQuery += "LL_ISSUERECEIPTDTL.IRC_REMARKS Remarks,LL_ISSUERECEIPTDTL.IRN_LIST_SERIAL,NVL(LL_ISSUERECEIPTDTL.IRC_DAMAGED,'N') Damage "
            strSelectQuery += "  FROM LL_ISSUERECEIPTHDR, LL_ISSUERECEIPTDTL,LL_ITEMMASTER,OUTLET,LL_ITEMLIVESTOCK LLS," & payrollDb & "DEPTMAST "
            strSelectQuery += " WHERE LL_ISSUERECEIPTHDR.IRN_SERIAL = LL_ISSUERECEIPTDTL.IRN_SERIAL "
            ' The (+) marks make OUTLET and DEPTMAST outer joins. A header that has only a
            ' department code or only an outlet code still returns its rows, with nulls from the
            ' other table.
            strSelectQuery += " AND LL_ISSUERECEIPTHDR.IRC_OU_CODE=OUTLET.OU_CODE(+) "
            strSelectQuery += " AND LL_ISSUERECEIPTHDR.IRC_DP_CODE=" & payrollDb & "DEPTMAST.DP_CODE(+) "
            strSelectQuery += " AND LL_ISSUERECEIPTDTL.IRC_ITEMCODE=LL_ITEMMASTER.ITEMCODE AND LLS.ITEMCODE=LL_ISSUERECEIPTDTL.IRC_ITEMCODE AND LLS.MH_CODE=LL_ISSUERECEIPTHDR.MH_CODE"
            strSelectQuery += "       AND LL_ISSUERECEIPTHDR.MH_CODE = ? "
            strSelectQuery += "       AND LL_ISSUERECEIPTHDR.IRN_SERIAL=" & SlNo & " "


            sqlCommand.CommandText = strSelectQuery
            sqlCommand.Parameters.AddWithValue("@HoCode", If(HoCode, String.Empty))
            Using sqlDataReader = sqlCommand.ExecuteReader()
                dt.Load(sqlDataReader)
            End Using
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the damage rows recorded for amendment slno, with item codes and names, for items
    ''' whose status is 'Y'. The amendment must belong to the hoCode held in the session. No cancel
    ''' flag is checked, so rows cancelled by cancelAmendingItems are returned as well.
    ''' </summary>
    Public Function GetAmendmentItems(Optional slno As Integer = 0) As DataTable


        Dim appSettings As New AppSettings

        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim strSelectQuery As String = String.Empty
        Dim dt As New DataTable

        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()

            sqlCommand.Connection = sqlConnection

            strSelectQuery = " SELECT LL_ITEMMASTER.ITEMCODE,LL_ITEMMASTER.ITEMNAME,LL_DAMAGE.LDN_DQTY Qty,LL_ITEMAMENDMENT.IAN_SLNO FROM LL_ITEMMASTER,  LL_DAMAGE,LL_ITEMAMENDMENT "
            strSelectQuery += "               WHERE     LL_ITEMMASTER.ITEMCODE = ll_damage.ITEMCODE "
            strSelectQuery += "         AND LL_DAMAGE.IAN_SLNO=LL_ITEMAMENDMENT.IAN_SLNO "
            strSelectQuery += "           AND NVL (LL_ITEMMASTER.status, 'N') = 'Y' "

            strSelectQuery += "    AND LL_ITEMAMENDMENT.MH_CODE = ?"

            strSelectQuery += "    AND LL_ITEMAMENDMENT.IAN_SLNO=" & slno & " "

            sqlCommand.CommandText = strSelectQuery
            ' The code comes from the session, not from a parameter, so this method needs a web
            ' request with session state. A missing session value is replaced by an empty string.
            sqlCommand.Parameters.AddWithValue("@HoCode", If(CStr(HttpContext.Current.Session("hoCode")), String.Empty))
            Using sqlDataReader = sqlCommand.ExecuteReader()
                dt.Load(sqlDataReader)
            End Using
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same filter as GetAmendmentItems, but the quantities come from the receipt detail rows of
    ''' the issue/receipt header linked to the amendment. The columns are ITEMCODE, ITEMNAME,
    ''' IAN_SLNO and Qty, which is a different order from GetAmendmentItems.
    ''' </summary>
    Public Function GetAmendmentItemsfromhd(Optional slno As Integer = 0) As DataTable


        Dim appSettings As New AppSettings

        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim strSelectQuery As String = String.Empty
        Dim dt As New DataTable

        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()

            sqlCommand.Connection = sqlConnection

            strSelectQuery = " SELECT LL_ITEMMASTER.ITEMCODE,LL_ITEMMASTER.ITEMNAME,LL_ITEMAMENDMENT.IAN_SLNO, "
            strSelectQuery += "         LL_ISSUERECEIPTDTL.IRN_RECEIVED_QTY Qty FROM  LL_ISSUERECEIPTDTL,LL_ITEMMASTER,LL_ISSUERECEIPTHDR,LL_ITEMAMENDMENT "
            strSelectQuery += "          WHERE LL_ISSUERECEIPTDTL.IRC_ITEMCODE=LL_ITEMMASTER.ITEMCODE  "
            strSelectQuery += "        AND LL_ISSUERECEIPTDTL.IRN_SERIAL=LL_ISSUERECEIPTHDR.IRN_SERIAL  "
            strSelectQuery += "           AND NVL (LL_ITEMMASTER.status, 'N') = 'Y' "
            strSelectQuery += "    AND LL_ITEMAMENDMENT.MH_CODE = ?"
            strSelectQuery += "         AND LL_ISSUERECEIPTHDR.IAN_SLNO=LL_ITEMAMENDMENT.IAN_SLNO AND LL_ITEMAMENDMENT.IAN_SLNO=" & slno & " "


            sqlCommand.CommandText = strSelectQuery
            sqlCommand.Parameters.AddWithValue("@HoCode", If(CStr(HttpContext.Current.Session("hoCode")), String.Empty))
            Using sqlDataReader = sqlCommand.ExecuteReader()
                dt.Load(sqlDataReader)
            End Using
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' In one transaction, finds the issue/receipt header of amendment slno and flags the amendment
    ''' and its damage rows as cancelled. It then sets issued quantity equal to received quantity on
    ''' that header's detail rows. Returns True on commit, or False after logging and rollback.
    ''' </summary>
    Public Function cancelAmendingItems(Optional slno As Integer = 0) As Boolean

        Dim appSettings As New AppSettings
        Dim sqlConnection As OleDbConnection = New OleDbConnection()
        Dim sqlTransaction As OleDbTransaction
        Dim sqlCommand As OleDbCommand = New OleDbCommand()
        Dim intRowsAffected As Integer
        Dim strInsertQuery As String = String.Empty
        Dim Dslno As Integer = 0

        ' As in InsertAmendingItems, an open failure throws to the caller rather than returning
        ' False. Unlike the insert, this method takes no table lock.
        sqlConnection.ConnectionString = appSettings.GetConnectionString()
        sqlConnection.Open()

        sqlCommand.Connection = sqlConnection

        Try
            'begin transaction  
            sqlTransaction = sqlConnection.BeginTransaction()
            sqlCommand.Transaction = sqlTransaction

            strInsertQuery = "select IRN_SERIAL from LL_ISSUERECEIPTHDR where IAN_SLNO=" & slno & " "

            sqlCommand.CommandText = strInsertQuery
            ' ExecuteScalar reads the first column of the first row, so only one header's serial
            ' is used. When no header matches it returns Nothing, which the assignment turns into
            ' 0.
            Dslno = sqlCommand.ExecuteScalar

            ' Setting IAC_CANCEL to 'Y' is what drops this amendment from the list returned by
            ' Getamendeddetails.
            strInsertQuery = "update LL_ITEMAMENDMENT SET IAC_CANCEL='Y'where IAN_SLNO=" & slno & " "
            sqlCommand.CommandText = strInsertQuery
            sqlCommand.ExecuteNonQuery()
            strInsertQuery = ""

            strInsertQuery = "update LL_DAMAGE set LDC_CANCEL='Y' where IAN_SLNO=" & slno & " "
            sqlCommand.CommandText = strInsertQuery
            sqlCommand.ExecuteNonQuery()
            strInsertQuery = ""

            ' Every detail row under the header found above gets its received quantity copied into
            ' IRN_ISSUED_QTY. The received quantity itself is left unchanged.
            strInsertQuery = "update LL_ISSUERECEIPTDTL set IRN_ISSUED_QTY=IRN_RECEIVED_QTY"
            strInsertQuery = strInsertQuery & "                where IRN_SERIAL=" & Dslno & " "
            sqlCommand.CommandText = strInsertQuery
            sqlCommand.ExecuteNonQuery()


            'commit  
            sqlTransaction.Commit()
            sqlConnection.Close()

            Return True

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The rollback undoes whichever of the three updates had already run, so the amendment
            ' is never left partly cancelled.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function


#End Region


End Class
