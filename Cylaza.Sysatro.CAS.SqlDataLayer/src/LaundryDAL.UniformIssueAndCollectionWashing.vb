' Reads and writes the laundry tables for uniform requests, uniform issues, uniform collection and
' washing, tailoring requests, vendors and vendor rates, through OleDb with Oracle SQL (nvl, the
' (+) outer join, TO_DATE). Each method opens its own connection from AppSettings, builds its SQL
' and runs it, then disposes the command and connection in Finally, so no connection is shared
' between calls. On an exception, each method logs through SaveTextToFile with the current
' request's RawUrl and returns a neutral value (Nothing, "", False or 0.0), so callers must test
' for it. InsertLLuniformIssue is the only writer, and it runs all of its statements in one
' transaction.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection

Partial Public Class LaundryDAL

    ''' <summary>
    ''' Returns the detail lines of uniform requests, with the quantity already issued for each, and
    ''' filters by date range, requester, employee and document number. Returns Nothing on any
    ''' error.
    ''' </summary>
    Public Function HRHODrequestedData(ByVal FRMdate As Date, ByVal TOdate As Date, ByVal RequestedCode As String, ByVal EMPname As String, ByVal docno As Integer) As DataTable
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            ' The payroll user string is concatenated straight in front of EMPLOYMAST and
            ' DEPTMAST, so the payroll tables are reached through that prefix rather than through
            ' the laundry schema.
            Dim payrollUser As String = dbConnection.GetPayrollUser()
            dbCon.ConnectionString = dbConnection.GetConnectionString
            dbCon.Open()
            cmd.Connection = dbCon
            ' The (+) markers make LL_Uniform_Issue an outer join on serial, employee, department
            ' and item, so request lines with nothing issued yet still come back, with IssuedQty
            ' shown as 0 by nvl. Serial numbers the rows 1..n in URN_SERIAL order.
            sqlStr = "select row_number() over (order by DTL.URN_SERIAL) as Serial,DTL.URN_SERIAL SLno,LL_UNIFORMREQUESTHDR.URD_REFDATE, DTL.URC_DP_CODE DeptCode," & payrollUser & " DEPTMAST.DPC_DESC DeptName, " & payrollUser & "EMPLOYMAST.EMC_NAME EmpName, DTL.URC_US_CODE EmpCode, DTL.URC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.URC_ITEM_QTY Qty, nvl(LL_Uniform_Issue.UIN_ISSUED_QTY,0) IssuedQty,  '[' || trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) || ']' ""HRHODname"", LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY ""HRHODcode""  from LL_UNIFORMREQUESTDTL DTL,  LL_ITEMMASTER, LL_UNIFORMREQUESTHDR, LL_Uniform_Issue," & payrollUser & "EMPLOYMAST," & payrollUser & "DEPTMAST where LL_Uniform_Issue.UIN_SERIAL(+) = DTL.URN_SERIAL and LL_Uniform_Issue.UIC_EM_CODE(+)=DTL.URC_US_CODE and LL_Uniform_Issue.UIC_DP_CODE(+)=DTL.URC_DP_CODE and LL_Uniform_Issue.UIC_ITEM_CODE(+)=DTL.URC_ITEM_CODE and DTL.URC_DP_CODE= " & payrollUser & "DEPTMAST.DP_CODE and DTL.URC_US_CODE= " & payrollUser & "EMPLOYMAST.EM_CODE and LL_UNIFORMREQUESTHDR.URN_SERIAL=DTL.URN_SERIAL and LL_ITEMMASTER.ITEMCODE=DTL.URC_ITEM_CODE"

            ' A Date compared with Nothing is compared with its default value. Passing the default
            ' for a bound leaves that bound open: only FRMdate set gives >=, only TOdate set gives
            ' <=, and both left at the default add no date filter.
            If FRMdate <> Nothing And TOdate = Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TRUNC(LL_UNIFORMREQUESTHDR.URD_REFDATE) >= TO_DATE('" & FRMdate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'MM/DD/YYYY')"
            End If
            If FRMdate = Nothing And TOdate <> Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TRUNC(LL_UNIFORMREQUESTHDR.URD_REFDATE) <= TO_DATE('" & TOdate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'MM/DD/YYYY')"
            End If
            ' With both bounds set, BETWEEN includes both end days, because TRUNC drops the time
            ' part of URD_REFDATE before the comparison.
            If FRMdate <> Nothing And TOdate <> Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TRUNC(LL_UNIFORMREQUESTHDR.URD_REFDATE) between TO_DATE('" & FRMdate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'MM/DD/YYYY') and TO_DATE('" & TOdate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'MM/DD/YYYY')"
            End If

            ' The text from GetEligibleNames is placed as-is inside IN (...), so it must already
            ' be a comma-separated list of quoted values.
            If RequestedCode.Length > 0 Then
                sqlStr &= " AND "
                sqlStr &= "upper(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY) in (" & GetEligibleNames(RequestedCode) & ")"
            End If

            If EMPname.Length > 0 Then
                sqlStr &= " AND "
                sqlStr &= "upper(DTL.URC_US_CODE) in (" & GetEligibleNames(EMPname) & ")"
            End If

            ' A docno of 0 or less means no document filter.
            If docno > 0 Then
                sqlStr &= " AND "
                sqlStr &= "DTL.URN_SERIAL=" & docno
            End If
            sqlStr &= " order by DTL.URN_SERIAL "

            cmd.CommandText = sqlStr
            ' DataTable.Load takes its columns from the reader, so the result's column names are
            ' the SQL aliases (Serial, SLno, DeptCode, IssuedQty, HRHODcode and so on).
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the codes of employees whose name contains searchSTR (case-insensitive), as a
    ''' quoted, comma-separated list ready to go inside an SQL IN (...). An empty searchSTR returns
    ''' every employee code, and an error returns "".
    ''' </summary>
    Public Function GetEmployeesSearched(Optional ByVal searchSTR As String = "") As String
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Dim sstr As String = ""
        Try
            ' This query uses the payroll connection string and names EMPLOYMAST without the
            ' payroll user prefix used by the other queries.
            dbCon.ConnectionString = dbConnection.GetPayrollConnectionString()
            dbCon.Open()
            cmd.Connection = dbCon

            sqlStr = "select distinct EM_CODE from EMPLOYMAST"
            If searchSTR.Length > 0 Then
                sqlStr &= " WHERE 1 = 1 "

                sqlStr &= " and upper(EMC_NAME) like ?"
                ' The wildcards are added around the upper-cased value, so the match is a contains
                ' search. For example, "ali" becomes "%ALI%".
                cmd.Parameters.AddWithValue("?", "%" & searchSTR.ToUpper & "%")

            End If
            cmd.CommandText = sqlStr
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            ' For codes E1 and E2 the loop builds "'E1', 'E2', ". Trim removes the trailing space
            ' and the next step removes the comma, giving "'E1', 'E2'". With no rows, the result
            ' stays "".
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    sstr &= "'" & dt.Rows(i)("EM_CODE") & "', "
                Next
            End If
            sstr = sstr.Trim
            If Right(sstr, 1) = "," Then
                sstr = Left(sstr, Len(sstr) - 1)
            End If
            GetEmployeesSearched = sstr
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves issued quantities and their history in one transaction. For each issue detail it
    ''' updates the existing row that matches serial, department, employee and item, or inserts a
    ''' row if none exists. It then appends every history entry and returns True only after the
    ''' commit.
    ''' </summary>
    Public Function InsertLLuniformIssue(ByVal _LLuniformIssue As Core.LLuniformIssue, Optional ByVal currentaction As String = "") As Boolean
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Tra As OleDbTransaction
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim ssv As String = ""
        ' The connection is opened before Try, so a failure to open or to begin the transaction
        ' reaches the caller as an exception instead of being logged and returned as False.
        dbCon.ConnectionString = dbConnection.GetConnectionString()
        dbCon.Open()
        cmd.Connection = dbCon
        Tra = dbCon.BeginTransaction
        cmd.Transaction = Tra
        Try
            ' Each detail line runs as check-then-write: a count query decides whether the
            ' following statement is an UPDATE or an INSERT.
            For Each itmMaster As Core.LLuniformIssueDTL In _LLuniformIssue.UnfrmISSUElist
                Dim cc As Integer = 0
                sqlStr = "select count(*) from LL_Uniform_Issue where UIN_SERIAL=" & itmMaster.SerialNo & " and UIC_DP_CODE =? and UIC_EM_CODE =? and UIC_ITEM_CODE =?"
                cmd.CommandText = sqlStr
                ' OleDb binds "?" by position, so the collection is cleared before each statement
                ' and the values are added in the same order as the placeholders. If(x, "") sends
                ' an empty string instead of a null code.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(itmMaster.DepartmentCode, ""))
                cmd.Parameters.AddWithValue("?", If(itmMaster.EmployeeCode, ""))
                cmd.Parameters.AddWithValue("?", If(itmMaster.ItemCode, ""))
                cc = cmd.ExecuteScalar
                sqlStr = ""
                cmd.Parameters.Clear()
                If cc > 0 Then
                    ' The update overwrites UIN_ISSUED_QTY with the detail's IssuedQty rather than
                    ' adding to it, so the caller must pass the running total.
                    sqlStr = "update LL_Uniform_Issue set UIN_ISSUED_QTY=" & itmMaster.IssuedQty & " where "
                    sqlStr &= "UIN_SERIAL=" & itmMaster.SerialNo & " and UIC_DP_CODE =? and UIC_EM_CODE =? and UIC_ITEM_CODE =?"
                    cmd.Parameters.AddWithValue("?", If(itmMaster.DepartmentCode, ""))
                    cmd.Parameters.AddWithValue("?", If(itmMaster.EmployeeCode, ""))
                    cmd.Parameters.AddWithValue("?", If(itmMaster.ItemCode, ""))
                Else
                    sqlStr = "insert into LL_Uniform_Issue(UIN_SERIAL,UIN_REFNO,UIC_US_CODE,UIC_DP_CODE,UIC_EM_CODE,UIC_ITEM_CODE,UIN_ISSUED_QTY,MH_CODE) values("
                    sqlStr &= itmMaster.SerialNo & ", "
                    sqlStr &= itmMaster.ReferenceNo & ", "
                    sqlStr &= "?, "
                    sqlStr &= "?, "
                    sqlStr &= "?, "
                    sqlStr &= "?, "
                    sqlStr &= itmMaster.IssuedQty & ",?)"
                    cmd.Parameters.AddWithValue("?", If(itmMaster.UserCode, ""))
                    cmd.Parameters.AddWithValue("?", If(itmMaster.DepartmentCode, ""))
                    cmd.Parameters.AddWithValue("?", If(itmMaster.EmployeeCode, ""))
                    cmd.Parameters.AddWithValue("?", If(itmMaster.ItemCode, ""))
                    ' MH_CODE comes from the session's HoCode. Concatenating it with "" turns a
                    ' missing session value into an empty string.
                    cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                End If
                cmd.CommandText = sqlStr
                cmd.ExecuteNonQuery()
            Next
            ' History rows are always inserted, never updated, so saving the same issue twice
            ' appends duplicate history entries.
            For Each itmMaster As Core.LLuniformIssueHistory In _LLuniformIssue.TransactionHistory
                sqlStr = "insert into LL_Uniform_Issue_History(UIHN_LIST_ORDER,UIHN_SERIAL,UIHC_US_CODE,UIHC_DP_CODE,UIHC_EM_CODE,UIHC_ITEM_CODE,UIHN_REQUESTED_QTY, UIHN_ISSUED_QTY, UIHN_BALANCE_QTY,UIHN_CURRENTISSUE_QTY) values("
                sqlStr &= itmMaster.ListingNo & ", "
                sqlStr &= itmMaster.DocSerial & ", "
                sqlStr &= "?, "
                sqlStr &= "?, "
                sqlStr &= "?, "
                sqlStr &= "?, "
                sqlStr &= itmMaster.RequestedQty & ", "
                sqlStr &= itmMaster.IssuedQty & ", "
                sqlStr &= itmMaster.BalanceQty & ", "
                sqlStr &= itmMaster.CurrentQty & ")"
                cmd.CommandText = sqlStr
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(itmMaster.User, ""))
                cmd.Parameters.AddWithValue("?", If(itmMaster.Department, ""))
                cmd.Parameters.AddWithValue("?", If(itmMaster.Employee, ""))
                cmd.Parameters.AddWithValue("?", If(itmMaster.Item, ""))
                cmd.ExecuteNonQuery()
            Next

            ' Nothing is visible to other sessions until this commit. Any exception before it
            ' rolls back every detail and history statement together.
            Tra.Commit()
            dbCon.Close()
            Return True
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Tra.Rollback()
            Return False
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Proposes the next collection-and-washing document number as the current maximum UCWN_SERIAL
    ''' plus one. For example, with a maximum of 57 it returns "58". Returns Nothing on error.
    ''' </summary>
    Public Function NextDocNoUnfrmCollectionWashing(Optional ByVal numLength As Integer = 4) As String
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim RefNo As String = ""
        Dim dt As New DataTable
        Try
            dbCon.ConnectionString = dbConnection.GetConnectionString
            dbCon.Open()
            cmd.Connection = dbCon
            ' On an empty table MAX gives NULL, NULL+1 is still NULL, and NVL turns it into 1. The
            ' number is only read, not reserved, so two callers can receive the same value.
            sqlStr = "Select (NVL(Max(UCWN_SERIAL)+1,1)) NextDocNo from LL_UNIFORM_CW_HDR"
            cmd.CommandText = sqlStr
            RefNo = cmd.ExecuteScalar
            Return RefNo
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one summary row per collection-and-washing document, filtered by reference date,
    ''' entry date, remarks text and document number. Returns Nothing on error.
    ''' </summary>
    Public Function SearchGridUniformCollectionWashing(ByVal RefDT As DateTime, ByVal EntryDT As DateTime, ByVal Remarks As String, ByVal docno As Integer) As DataTable
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            dbCon.ConnectionString = dbConnection.GetConnectionString
            dbCon.Open()
            cmd.Connection = dbCon
            ' The inner join to the detail table leaves out headers that have no detail lines. The
            ' counts are of distinct departments, employees and item codes, and the sums are of
            ' received and returned quantities per document. Dates come back as dd/mm/yyyy text.
            sqlStr = "select HDR.UCWN_SERIAL DocNo, count(distinct DTL.UCWC_DP_CODE) NoDepartments,  count(distinct DTL.UCWC_US_CODE) NoEmployees, count(distinct UCWC_ITEM_CODE)  NoUniformTypes, sum(DTL.UCWN_ITEM_RECEIVED_QTY) ReceivedUniforms, sum(DTL.UCWN_ITEM_RETURNED_QTY) ReturnedUniforms,  to_char(UCWD_REFDATE,'dd/mm/yyyy')  ReferenceDate, to_char(UCWD_ENTDATE,'dd/mm/yyyy')   EntryDate, nvl(UCWC_REMARKS,'--')  Remarks from LL_UNIFORM_CW_HDR HDR, LL_UNIFORM_CW_DTL DTL where HDR.UCWN_SERIAL=DTL.UCWN_SERIAL"

            ' Comparing TO_CHAR of the stored date with the same MM/DD/YYYY text matches any time
            ' on that day. The default Date value means no filter.
            If RefDT <> Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TO_CHAR(UCWD_REFDATE, 'MM/DD/YYYY') = '" & RefDT.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            If EntryDT <> Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TO_CHAR(UCWD_ENTDATE, 'MM/DD/YYYY') = '" & EntryDT.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            ' Remarks is bound as a parameter and matched as an upper-cased contains search
            ' against the header remarks.
            If Remarks <> "" Then
                sqlStr &= " AND "
                sqlStr &= "Upper(HDR.UCWC_REMARKS) like ?"
                cmd.Parameters.AddWithValue("?", "%" & Remarks.ToUpper() & "%")
            End If

            If docno > 0 Then
                sqlStr &= " AND "
                sqlStr &= "HDR.UCWN_SERIAL = " & docno
            End If

            ' Every non-aggregated column in the select list appears in GROUP BY. Sorting by
            ' serial in descending order puts the newest documents first.
            sqlStr &= "  group by  HDR.UCWN_SERIAL, UCWD_REFDATE,UCWD_ENTDATE, HDR.UCWC_REMARKS   Order by HDR.UCWN_SERIAL desc"


            cmd.CommandText = sqlStr
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one summary row per dress-making request, with its number of distinct items and
    ''' total requested quantity, using the same filter rules as SearchGridUniformCollectionWashing.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function SearchGridTailorRequest(ByVal RefDT As DateTime, ByVal EntryDT As DateTime, ByVal Remarks As String, ByVal docno As Integer) As DataTable
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            dbCon.ConnectionString = dbConnection.GetConnectionString
            dbCon.Open()
            cmd.Connection = dbCon
            ' The inner join to the detail table means a request header with no detail lines does
            ' not appear.
            sqlStr = "select HDR.DMRN_SERIAL DocNo, count(distinct DTL.DMRC_ITEM_CODE) NoOFitems, sum(DTL.DMRN_ITEM_RQSTD_QTY) RequestedQty,  to_char(DMRD_REFDATE,'dd/mm/yyyy')  ReferenceDate, to_char(DMRD_ENTDATE,'dd/mm/yyyy')   EntryDate, nvl(DMRC_REMARKS,'--')  Remarks from LL_DressMakingRequestHDR HDR, LL_DressMakingRequestDTL DTL where HDR.DMRN_SERIAL=DTL.DMRN_SERIAL"

            If RefDT <> Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TO_CHAR(DMRD_REFDATE, 'MM/DD/YYYY') = '" & RefDT.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            If EntryDT <> Nothing Then
                sqlStr &= " AND "
                sqlStr &= "TO_CHAR(DMRD_ENTDATE, 'MM/DD/YYYY') = '" & EntryDT.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            If Remarks <> "" Then
                sqlStr &= " AND "
                sqlStr &= "Upper(HDR.DMRC_REMARKS) like ?"
                cmd.Parameters.AddWithValue("?", "%" & Remarks.ToUpper() & "%")
            End If

            If docno > 0 Then
                sqlStr &= " AND "
                sqlStr &= "HDR.DMRN_SERIAL = " & docno
            End If

            sqlStr &= "  group by  HDR.DMRN_SERIAL, DMRD_REFDATE,DMRD_ENTDATE, HDR.DMRC_REMARKS   Order by HDR.DMRN_SERIAL desc"


            cmd.CommandText = sqlStr
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code and name of vendors with Status 'Y' for the session's HoCode, sorted by
    ''' name and optionally filtered by the start of the name. Returns Nothing on error.
    ''' </summary>
    Public Function GetVendors(Optional ByVal sfilter As String = "") As DataTable
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim dt As New DataTable
        Try
            dbCon.ConnectionString = dbConnection.GetConnectionString
            dbCon.Open()
            cmd.Connection = dbCon
            ' RPAD pads the vendor code on the right with '0' to four characters and cuts longer
            ' codes to four. For example, "12" becomes "1200".
            sqlStr = "Select RPAD(VM.VENDORCODE,4, '0') VENDORCODE, VM.VENDORNAME VENDORNAME from LL_VENDORMASTER VM"
            sqlStr &= " where VM.Status='Y' and VM.MH_CODE=?"
            cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))

            ' The HoCode parameter is added first and the name parameter second, matching the
            ' order of the "?" placeholders. The filter is a prefix match ("AB%"), not a contains
            ' match.
            If sfilter.Length > 0 Then
                sqlStr &= "  and  upper(VM.VENDORNAME) like ? order by VM.VENDORNAME"
                cmd.Parameters.AddWithValue("?", sfilter.ToUpper & "%")
            Else
                sqlStr &= " order by VM.VENDORNAME "
            End If
            cmd.CommandText = sqlStr
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the pressing rate for a vendor and item pair. Either filter can be left empty, and
    ''' then that condition is not applied.
    ''' </summary>
    Public Function IroningRateOFvendor(Optional ByVal VendorCode As String = "", Optional ByVal ItemCode As String = "") As Double
        Dim dbConnection As New AppSettings
        Dim cmd As New OleDbCommand
        Dim dbCon As New OleDbConnection
        Dim sqlStr As String = ""
        Dim rate As Double = 0.0
        Try
            dbCon.ConnectionString = dbConnection.GetConnectionString
            dbCon.Open()
            cmd.Connection = dbCon
            ' WHERE 1 = 1 lets each optional condition be appended with AND, whatever filters are
            ' present.
            sqlStr = "select  PRESSING_RATE IroningRate  FROM LL_VENDORRATES WHERE 1 = 1"

            If VendorCode.Length > 0 Then
                sqlStr &= " AND upper(VENDORCODE)=?"
                cmd.Parameters.AddWithValue("?", VendorCode.Trim.ToUpper)
            End If

            If ItemCode.Length > 0 Then
                sqlStr &= " AND upper(ITEMCODE)=?"
                cmd.Parameters.AddWithValue("?", ItemCode.Trim.ToUpper)
            End If

            cmd.CommandText = sqlStr
            ' ExecuteScalar gives the first column of the first row. When no row matches, it
            ' returns Nothing, which converts to 0.0. If several rows match, the rate comes from
            ' whichever row the database returns first.
            rate = cmd.ExecuteScalar
            IroningRateOFvendor = rate
        Catch ex As Exception
            dbConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0.0
        Finally
            cmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

End Class
