' Provides InsuranceDAL's data access for insurance bill checks, running OleDb commands in Oracle
' SQL (NVL, To_Date, dual). GetReimbursmentRequests counts reimbursement rows by status over a
' date range. The two insert methods each open their own connection and transaction and draw a
' serial from fn_INS_CHECKedbill_slno. They then write one header row into INS_CHECKEDBILL and one
' INS_CHECKBILLDETL row per checked item, or in edit mode rewrite the detail rows and then update
' or delete the header. GetItemsExistsCount counts detail rows that match optional filters. Every
' method reads the hospital code from the session key "HoCode", so each needs a live HttpContext
' with session state, and each logs failures through AppSettings.SaveTextToFile before returning a
' fallback value.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Globalization

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns four rows, because each SELECT uses count without GROUP BY and so yields one row per
    ''' branch. Each row carries its count in its own column (Req, chk, Ack or Ret) and zeros
    ''' elsewhere, so a caller summing each column gets one line of totals. Returns Nothing, not an
    ''' empty table, when anything throws.
    ''' </summary>
    Public Function GetReimbursmentRequests(fromDate As DateTime, todate As DateTime) As DataTable

        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        ' Ils_Info supplies both the connection string and the error-log writer used in the Catch.
        Dim Ils_Info As AppSettings = New AppSettings
        Dim sql As String = ""

        Dim dt As New DataTable

        Try

            con.ConnectionString = Ils_Info.GetConnectionString
            con.Open()
            cmd.Connection = con
            Dim hocodebased As Object


            ' The "CentralHospital" session value decides whether all four branches are limited to
            ' the session's hospital code.
            hocodebased = HttpContext.Current.Session("CentralHospital")

            ' Each branch filters one RIC_STATUS value ('R', 'C', 'A', 'Y') and its own date
            ' column, and excludes rows whose RIC_CANCEL is anything but 'N' (NULL counts as 'N'
            ' through NVL). The constant zero columns give every branch the same four-column
            ' shape, which UNION ALL requires.
            sql = "SELECT count(pt_no) Req,0 chk,0 Ack,0 Ret"
            sql += "             FROM INS_REIMBURSMENTMAST"
            sql += " WHERE RIC_STATUS ='R'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            ' Only the date part of each argument is used, formatted with the invariant culture so
            ' the separators match the 'dd/MM/yyyy' mask. The fixed 00:00:00 and 23:59:59 suffixes
            ' make the range cover both end days completely.
            sql += " AND RID_RECVDDATE BETWEEN To_Date('" & fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sql += "   AND To_Date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            ' OleDb binds "?" placeholders by position, so each parameter is added at the moment
            ' its placeholder is appended. Because all four branches test the same flag, either
            ' zero or four identical parameters end up bound, in text order.
            If hocodebased = "Y" Then
                sql += "      AND INS_REIMBURSMENTMAST.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            ' UNION ALL keeps every branch row even when two rows are equal. With plain UNION, a
            ' Req branch and a chk branch that both counted zero would both be (0,0,0,0) and would
            ' collapse into one row.
            sql += "             union all"

            sql += " SELECT 0 Req,count(pt_no) chk,0 Ack,0 Ret"
            sql += " FROM INS_REIMBURSMENTMAST"
            sql += " WHERE RIC_STATUS ='C'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sql += " AND RID_CHECKDATE BETWEEN To_Date('" & fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sql += "   AND To_Date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            If hocodebased = "Y" Then
                sql += "      AND INS_REIMBURSMENTMAST.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            sql += " union all"


            sql += " SELECT 0 Req,0 chk, count(pt_no) Ack,0 Ret"
            sql += " FROM INS_REIMBURSMENTMAST"
            sql += " WHERE RIC_STATUS ='A'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sql += " AND RID_ACKDATE BETWEEN To_Date('" & fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sql += "   AND To_Date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            If hocodebased = "Y" Then
                sql += "      AND INS_REIMBURSMENTMAST.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            sql += " union all"


            sql += " SELECT 0 Req,0 chk,0 Ack,count(pt_no) Ret"
            sql += " FROM INS_REIMBURSMENTMAST"
            sql += " WHERE RIC_STATUS ='Y'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sql += " AND RID_RETURNDATE BETWEEN To_Date('" & fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sql += "   AND To_Date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            If hocodebased = "Y" Then
                sql += "      AND INS_REIMBURSMENTMAST.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If


            cmd.CommandText = sql
            ' Load drains the reader into dt, and the Using block closes the reader before Finally
            ' disposes the connection.
            Using dr0 As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr0)
            End Using


            Return dt

        Catch ex As Exception

            Ils_Info.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the Return in Try and the one in Catch, so the command and
            ' connection are disposed on every path that reaches the Try.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves a bill check and returns True once it commits, or False after rolling back. An empty
    ''' EditStatusCode starts a fresh check: old rows for the module/serial are removed, then a
    ''' header with verify count '0' and the new serial is inserted, followed by one detail per
    ''' item. A non-empty code reuses the latest header's serial, rewrites the details, then updates
    ''' the header status or deletes it if no detail was written.
    ''' </summary>
    Public Function InsertCheckedBillInfo(_InsuranceCheckBillDto As InsuranceCheckBillDto, EditStatusCode As String) As Boolean

        Dim Ils_Info As AppSettings = New AppSettings
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim hoCode As String
        Dim sql As String = ""
        Dim InscheckedNo As String = ""
        Dim CNTITEMS As Integer


        ' The connection, transaction and HO_CODE lookup happen before the Try, so an exception
        ' here goes straight to the caller without being logged or rolled back by this method.
        con.ConnectionString = Ils_Info.GetConnectionString
        con.Open()
        cmd.Connection = con

        tran = con.BeginTransaction()
        ' OleDb requires every command on a connection with a pending local transaction to carry
        ' that transaction, so cmd is enlisted once and reused for every statement below.
        cmd.Transaction = tran

        sql = "select HO_CODE from hospital"

        cmd.CommandText = sql
        hoCode = cmd.ExecuteScalar


        sql = ""

        Try
            ' The current year is embedded as a literal and the session hospital code is bound.
            ' The serial is drawn before the mode split, so the edit branch also has a fallback
            ' value if its lookup finds no header.
            sql = "select fn_INS_CHECKedbill_slno('" & Date.Now.Year & "',?) from dual"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            InscheckedNo = cmd.ExecuteScalar


            ' Detail rows for this module/serial are cleared in both modes, so saving the same
            ' check twice never duplicates items. The edit branch's second delete then finds
            ' nothing left to remove.
            sql = " DELETE FROM INS_CHECKBILLDETL WHERE MODULESLNO=? AND MODULES=? "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
            cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
            cmd.ExecuteNonQuery()


            ' In new-check mode every header for the module/serial is removed, whatever its top-up
            ' flag or hospital, so the insert below leaves exactly one header for that pair.
            If EditStatusCode.Trim.Length = 0 Then
                sql = " DELETE FROM INS_CHECKEDBILL WHERE MODULESLNO=? AND MODULES=? "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                cmd.ExecuteNonQuery()
            End If

            If EditStatusCode.Trim.Length = 0 Then

                cmd.Parameters.Clear()
                ' The thirteen listed columns must line up with what is appended in order below:
                ' ten bound parameters, two to_date literals for BILLDATE and ADD_DATE, and the
                ' constant '0' for inn_verifycount.
                sql = "insert into INS_CHECKEDBILL(INC_SLNO,US_CODE, MODULESLNO, MODULES, INS_MHCODE, INS_CHECK, CREDITAMT, BILLNO, BILLDATE, BILLAMOUNT, ADD_DATE,INC_TOPUPCLAIM,inn_verifycount) values("
                sql = sql & "?, "
                ' Appending "" turns a Nothing value into an empty string, so AddWithValue always
                ' receives a string. Amounts such as CreditAmount therefore travel as text and
                ' rely on the database converting them.
                cmd.Parameters.AddWithValue("?", InscheckedNo & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.User & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.CheckStatus & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.CreditAmount & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.BillNo & "")
                ' HH (24-hour) in the .NET format pairs with hh24 in the Oracle mask, and the
                ' invariant culture keeps the '/' and ':' separators fixed. A bill at half past
                ' two in the afternoon is therefore sent as 14:30:00, not 02:30:00.
                sql = sql & "to_date('" & _InsuranceCheckBillDto.BillDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.BillAmount & "")
                sql = sql & "to_date('" & _InsuranceCheckBillDto.EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.TopUpFlag & "")
                ' A freshly created check always starts at verify count '0'; only the resubmission
                ' method computes a higher value.
                sql += " '0') "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""

                ' Every detail row is tied to the header by the same InscheckedNo, while its
                ' module name and serial come from the item dto itself. An empty list leaves a
                ' header with no details, and a Nothing list throws inside the Try, which rolls
                ' everything back.
                For Each dto As InsuranceCheckBillDetailDto In _InsuranceCheckBillDto.CheckedItemsList

                    cmd.Parameters.Clear()
                    sql = "insert into INS_CHECKBILLDETL(INC_SLNO,INS_CHECK, INSCL_ITEMCODE, MODULES, MODULESLNO,INS_CHECKREMARK) values("
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", InscheckedNo & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CheckedStatus & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CHeckListItem & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.ModuleName & "")
                    sql = sql & "?,"
                    cmd.Parameters.AddWithValue("?", dto.ModuleSerial & "")
                    sql = sql & "?)"
                    cmd.Parameters.AddWithValue("?", dto.checkedRemarks & "")
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                Next
                sql = ""

            ElseIf EditStatusCode.Trim.Length > 0 Then

                ' ExecuteScalar returns the first column of the first row. Ordering by
                ' INN_VERIFYCOUNT descending therefore picks the serial of the most recent
                ' verification for this module, serial and top-up flag.
                sql = "select INC_SLNO from INS_CHECKEDBILL where MODULES=? and MODULESLNO=? and INC_TOPUPCLAIM=? order by INN_VERIFYCOUNT desc "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.TopUpFlag & "")
                ' When no header matches, ExecuteScalar returns Nothing, and If keeps the serial
                ' generated above.
                InscheckedNo = If(cmd.ExecuteScalar, InscheckedNo)

                sql = "Delete INS_CHECKBILLDETL where MODULES=? and MODULESLNO=?  "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                cmd.ExecuteNonQuery()
                sql = ""
                ' blnChk turns True as soon as one detail insert reports an affected row. With an
                ' empty CheckedItemsList it stays False, which leads to the header delete below.
                Dim blnChk As Boolean = False
                For Each dto As InsuranceCheckBillDetailDto In _InsuranceCheckBillDto.CheckedItemsList

                    cmd.Parameters.Clear()
                    sql = "insert into INS_CHECKBILLDETL(INC_SLNO,INS_CHECK, INSCL_ITEMCODE, MODULES, MODULESLNO,INS_CHECKREMARK) values("
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", InscheckedNo & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CheckedStatus & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CHeckListItem & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.ModuleName & "")
                    sql = sql & "?,"
                    cmd.Parameters.AddWithValue("?", dto.ModuleSerial & "")
                    sql = sql & "?)"
                    cmd.Parameters.AddWithValue("?", dto.checkedRemarks & "")
                    cmd.CommandText = sql
                    CNTITEMS = cmd.ExecuteNonQuery()
                    sql = ""
                    If CNTITEMS > 0 Then
                        blnChk = True
                    End If

                Next

                ' With no detail saved, every header for the module/serial in the session hospital
                ' is deleted, regardless of top-up flag. Otherwise only headers with the matching
                ' top-up flag get the new INS_CHECK value.
                If blnChk = False Then
                    sql = "Delete INS_CHECKEDBILL where MODULES=? and MODULESLNO=? and INS_MHCODE=? "
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    cmd.ExecuteNonQuery()
                    sql = ""
                Else
                    sql = "Update INS_CHECKEDBILL set INS_CHECK=? where MODULES=? and MODULESLNO=? and INC_TOPUPCLAIM= ?  "
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.CheckStatus & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.TopUpFlag & "")
                    cmd.ExecuteNonQuery()
                    sql = ""
                End If

            End If

            ' Nothing is committed until every delete, insert and update has succeeded, so a
            ' caller never sees a half-saved check.
            tran.Commit()
            con.Close()

            Return True

        Catch ex As Exception
            Ils_Info.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Rolling back also restores the rows deleted earlier in this call, so a failed save
            ' leaves the previous check intact.
            tran.Rollback()
            Return False

        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves a resubmitted check and returns its serial as text: the new serial for a fresh entry,
    ''' or checkno in edit mode. The Catch returns 0, which the String return type turns into "0",
    ''' so callers treat "0" as failure. Unlike InsertCheckedBillInfo, it stores an incremented
    ''' verify count instead of '0'.
    ''' </summary>
    Public Function InsertCheckedBillInfoReSubmission(_InsuranceCheckBillDto As InsuranceCheckBillDto, EditStatusCode As String, checkno As String) As String

        Dim Ils_Info As AppSettings = New AppSettings
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim tran As OleDbTransaction
        Dim hoCode As String
        Dim sql As String = ""
        Dim InscheckedNo As String = ""
        Dim CNTITEMS As Integer
        Dim refNo As String = ""
        Dim Verifycount As String = ""

        con.ConnectionString = Ils_Info.GetConnectionString
        con.Open()
        cmd.Connection = con

        tran = con.BeginTransaction()
        cmd.Transaction = tran

        sql = "select HO_CODE from hospital"

        cmd.CommandText = sql
        hoCode = cmd.ExecuteScalar


        sql = ""
        InscheckedNo = ""
        Try
            refNo = HttpContext.Current.Session("HoCode").ToString
            ' Reads the status of the earlier check checkno within the session hospital. If no row
            ' exists, checkStatus is Nothing, and VB's string equality treats Nothing as "", so
            ' the "P" branch is skipped.
            sql = "Select INS_Check from INS_CHECKEDBILL where INC_SLNO=? and INS_MHCODE=? "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", checkno & "")
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            Dim checkStatus As String = cmd.ExecuteScalar


            If checkStatus = "P" Then
                ' When the earlier check has status "P", its details (matched by serial only) and
                ' its header (matched by serial and hospital) are removed before a replacement is
                ' written.
                sql = " DELETE FROM INS_CHECKBILLDETL WHERE inc_slno=? "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", checkno & "")
                cmd.ExecuteNonQuery()

                sql = " DELETE FROM INS_CHECKEDBILL WHERE inc_slno=? and INS_MHCODE=? "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", checkno & "")
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                cmd.ExecuteNonQuery()

            End If


            ' A new serial is drawn in both modes, but the edit branch overwrites it with checkno,
            ' so only new-check mode stores it.
            sql = "Select fn_INS_CHECKedbill_slno('" & Date.Now.Year & "',?) from dual "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            InscheckedNo = cmd.ExecuteScalar

            ' MAX over zero matching rows still returns one row holding NULL, hence the IsDBNull
            ' test that maps that case to "0".
            sql = "Select Max(INN_VERIFYCOUNT) from INS_CHECKEDBILL where moduleslno=? and modules=? and INS_MHCODE=?  "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
            cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            Dim maxVerify As Object = cmd.ExecuteScalar
            Verifycount = If(IsDBNull(maxVerify), "0", CType(maxVerify, String))

            Dim styCheck As String

            styCheck = _InsuranceCheckBillDto.CheckStatus

            ' Verifycount is a String, so adding 1 converts it to a number late-bound and the
            ' result back to text. Both branches give the same result: no earlier rows turns "0"
            ' into "1", and a previous maximum of 2 gives "3".
            If styCheck = "P" Then

                Verifycount = Verifycount + 1


            Else

                Verifycount = Verifycount + 1


            End If

            If EditStatusCode.Trim.Length = 0 Then


                cmd.Parameters.Clear()
                ' Same thirteen header columns as InsertCheckedBillInfo, but inn_verifycount is
                ' bound too, making eleven positional parameters, added in column order.
                sql = "insert into INS_CHECKEDBILL(INC_SLNO,US_CODE, MODULESLNO, MODULES, INS_MHCODE, INS_CHECK, CREDITAMT, BILLNO, BILLDATE, BILLAMOUNT, ADD_DATE,INC_TOPUPCLAIM,inn_verifycount) values("
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", InscheckedNo & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.User & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.CheckStatus & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.CreditAmount & "")
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.BillNo & "")
                sql = sql & "to_date('" & _InsuranceCheckBillDto.BillDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                sql = sql & "?, "
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.BillAmount & "")
                sql = sql & "to_date('" & _InsuranceCheckBillDto.EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                sql = sql & "?,"
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.TopUpFlag & "")
                sql = sql & "?) "
                cmd.Parameters.AddWithValue("?", Verifycount & "")

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""

                For Each dto As InsuranceCheckBillDetailDto In _InsuranceCheckBillDto.CheckedItemsList

                    cmd.Parameters.Clear()
                    ' INC_SLNO is listed last in this column list, so the serial parameter is
                    ' added last to keep the positional binding aligned.
                    sql = "insert into INS_CHECKBILLDETL(INS_CHECK, INSCL_ITEMCODE, MODULES, MODULESLNO,INS_CHECKREMARK,INC_SLNO) values("
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CheckedStatus & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CHeckListItem & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.ModuleName & "")
                    sql = sql & "?,"
                    cmd.Parameters.AddWithValue("?", dto.ModuleSerial & "")
                    sql = sql & "?,"
                    cmd.Parameters.AddWithValue("?", dto.checkedRemarks & "")

                    sql = sql & "?)"
                    cmd.Parameters.AddWithValue("?", InscheckedNo & "")
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                Next
                sql = ""

            ElseIf EditStatusCode.Trim.Length > 0 Then

                ' Edit mode keeps the caller's checkno as the serial for both the new detail rows
                ' and the return value.
                InscheckedNo = checkno
                ' All details for the module/serial are removed regardless of serial, including
                ' those belonging to earlier verification rounds.
                sql = "Delete INS_CHECKBILLDETL where MODULES=? and MODULESLNO=?"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                cmd.ExecuteNonQuery()
                sql = ""
                Dim blnChk As Boolean = False
                For Each dto As InsuranceCheckBillDetailDto In _InsuranceCheckBillDto.CheckedItemsList

                    cmd.Parameters.Clear()
                    sql = "insert into INS_CHECKBILLDETL(INS_CHECK, INSCL_ITEMCODE, MODULES, MODULESLNO,INS_CHECKREMARK,INC_SLNO) values("
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CheckedStatus & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.CHeckListItem & "")
                    sql = sql & "?, "
                    cmd.Parameters.AddWithValue("?", dto.ModuleName & "")
                    sql = sql & "?,"
                    cmd.Parameters.AddWithValue("?", dto.ModuleSerial & "")
                    sql = sql & "?,"
                    cmd.Parameters.AddWithValue("?", dto.checkedRemarks & "")
                    sql = sql & "?)"
                    cmd.Parameters.AddWithValue("?", InscheckedNo & "")
                    cmd.CommandText = sql
                    CNTITEMS = cmd.ExecuteNonQuery()
                    sql = ""
                    If CNTITEMS > 0 Then
                        blnChk = True
                    End If

                Next

                ' The same rule as in InsertCheckedBillInfo applies, except that the status update
                ' here is also limited to the session hospital code.
                If blnChk = False Then
                    sql = "Delete INS_CHECKEDBILL where MODULES=? and MODULESLNO=? and INS_MHCODE=? "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    cmd.ExecuteNonQuery()
                    sql = ""
                Else
                    sql = "Update INS_CHECKEDBILL set INS_CHECK=? where MODULES=? and MODULESLNO=? and INC_TOPUPCLAIM= ? and INS_MHCODE=?  "
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.CheckStatus & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleName & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.ModuleSerial & "")
                    cmd.Parameters.AddWithValue("?", _InsuranceCheckBillDto.TopUpFlag & "")
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    cmd.ExecuteNonQuery()
                    sql = ""
                End If

            End If

            ' Commit comes after every statement has succeeded. Close is followed by Dispose in
            ' Finally, which is harmless on an already closed connection.
            tran.Commit()
            con.Close()


            Return InscheckedNo

        Catch ex As Exception
            Ils_Info.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Rollback undoes the "P" deletes and any inserts, so the earlier check survives a
            ' failed resubmission.
            tran.Rollback()
            Return 0
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts INS_CHECKBILLDETL rows, adding a filter only for each non-empty argument. For
    ''' example, a module name "X" with the other three empty runs "... where 1=1 and
    ''' ICBD.MODULES=?" with one bound parameter. On any exception, including a Nothing argument
    ''' failing at .Length, Return Nothing yields 0 for an Integer, which looks the same as no
    ''' matches.
    ''' </summary>
    Public Function GetItemsExistsCount(ModuleName As String, ModuleSerial As String, ItemCode As String, ItemCheckedStatus As String) As Integer
        Dim Ils_Info As AppSettings = New AppSettings
        Dim conOracle As New System.Data.OleDb.OleDbConnection()
        Dim cmdoracle As New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim cnt As Integer
        Try
            conOracle.ConnectionString = Ils_Info.GetConnectionString
            conOracle.Open()
            cmdoracle.Connection = conOracle

            ' "where 1=1" lets each optional filter start with " and" whichever ones are present.
            sql = "select count(*) CNTITEMS from INS_CHECKBILLDETL ICBD where 1=1"

            ' Placeholders and parameters are appended in the same fixed order, so positional
            ' binding stays correct for any combination of filters.
            If ModuleName.Length > 0 Then
                sql = sql & " and ICBD.MODULES=?"
                cmdoracle.Parameters.AddWithValue("?", ModuleName)
            End If

            If ModuleSerial.Length > 0 Then
                sql = sql & " and ICBD.MODULESLNO=?"
                cmdoracle.Parameters.AddWithValue("?", ModuleSerial)
            End If

            If ItemCode.Length > 0 Then
                sql = sql & " and ICBD.INSCL_ITEMCODE=?"
                cmdoracle.Parameters.AddWithValue("?", ItemCode)
            End If

            If ItemCheckedStatus.Length > 0 Then
                sql = sql & " and ICBD.INS_CHECK=?"
                cmdoracle.Parameters.AddWithValue("?", ItemCheckedStatus)
            End If
            cmdoracle.CommandText = sql
            ' count(*) always returns one row, and its value is converted implicitly to Integer.
            cnt = cmdoracle.ExecuteScalar
            conOracle.Close()

            Return cnt

        Catch ex As Exception

            Ils_Info.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdoracle.Dispose()
            conOracle.Dispose()
        End Try
    End Function
End Class
