' Reads and updates laundry records over OleDb: cancelling a uniform request header, listing and
' approving damaged issue-receipt lines, and summarising washing requests. Each method opens its
' own connection from AppSettings.GetConnectionString and disposes it before returning, so no
' connection or transaction is shared between calls. Damaged lines move through the methods in
' order: a line flagged IRC_DAMAGED appears in GetPendingDamagedItems, UpdateDamageMarking sets
' IRC_DMAPPROVED to 'Y', and the line then appears in GetApprovedItemsForDamageEntry for as long
' as IRC_DMENTERED is not 'Y'. Errors caught inside each Try are logged through SaveTextToFile and
' reported as False or Nothing, not rethrown.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LaundryDAL

    ''' <summary>
    ''' Marks the LL_UNIFORM_CW_HDR row whose UCWN_SERIAL equals docNo as cancelled and stores the
    ''' reason and the cancelling user, inside one transaction. It returns True after the commit and
    ''' False after a caught error. The row count is not checked, so a docNo that matches no row
    ''' still commits and returns True.
    ''' </summary>
    Public Function CancelLaundryRequest(ByVal docNo As Integer, ByVal cnclBy As String, ByVal cnclReason As String)
        Dim appStets As New AppSettings
        Dim Cn As New OleDb.OleDbConnection, Cmd As OleDb.OleDbCommand, Trans As OleDb.OleDbTransaction
        Dim sqlText As String = ""
        Dim Cnt As Integer = 0
        Cmd = New OleDb.OleDbCommand
        Cn.ConnectionString = appStets.GetConnectionString()
        ' The connection is opened before the Try, so a failure while opening reaches the caller
        ' as an exception and not as False.
        Cn.Open()
        Cmd.Connection = Cn
        Try
            Trans = Cn.BeginTransaction()
            Cmd.Transaction = Trans
            ' OleDb parameters are positional, so the two question marks are filled in the order
            ' the parameters are added: the reason first, then the user code.
            sqlText = "update LL_UNIFORM_CW_HDR set UCWC_CANCEL='Y', UCWC_CANCELREASON=?, UCWC_CANUSCODE=? where UCWN_SERIAL=" & docNo

            Cmd.Parameters.Clear()
            Cmd.CommandText = sqlText
            ' The reason is sent as an unnamed LongVarChar parameter, and it binds to the first
            ' question mark only because it is added first.
            Dim canRes As New OleDb.OleDbParameter("", OleDb.OleDbType.LongVarChar)
            canRes.Value = cnclReason
            Cmd.Parameters.Add(canRes)
            ' A Nothing cnclBy is sent as an empty string, not as a database null.
            Cmd.Parameters.AddWithValue("?", If(cnclBy, ""))
            Cmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            appStets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Trans is Nothing when BeginTransaction itself failed, so rollback is attempted only
            ' when a transaction was actually started.
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per issue-receipt detail line that is flagged damaged and not yet approved,
    ''' for headers whose MH_CODE equals HoCode. It returns an empty table when nothing matches and
    ''' Nothing after a caught error.
    ''' </summary>
    Public Function GetPendingDamagedItems(ByVal HoCode As String) As DataTable
        Dim appStets As New AppSettings
        Dim Sqltxt As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            Cn.ConnectionString = appStets.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            ' The value from GetPayrollUser is inserted verbatim in front of DEPTMAST in the
            ' select list, the FROM list and the join, so all three references name the same
            ' table.
            Dim remLinkPath As String = appStets.GetPayrollUser()

            Sqltxt = " SELECT LL_ISSUERECEIPTDTL.IRN_SERIAL,LL_ISSUERECEIPTDTL.IRN_LIST_SERIAL,       LL_ISSUERECEIPTDTL.IRC_ITEMCODE, "
            Sqltxt = Sqltxt + "       LL_ITEMMASTER.ITEMNAME,       LL_ISSUERECEIPTDTL.IRN_RECEIVED_QTY QTY, "
            Sqltxt = Sqltxt + "       LL_ISSUERECEIPTDTL.IRC_REMARKS,      "
            ' OUTLETNAME holds the department description when the header type is 'D' and the
            ' outlet description for every other type.
            Sqltxt = Sqltxt + "         CASE LL_ISSUERECEIPTHDR.IRC_TYPE   WHEN 'D' THEN  " & remLinkPath & "DEPTMAST.DPC_DESC "
            Sqltxt = Sqltxt + "          ELSE OUTLET.OUC_DESC   END   AS OUTLETNAME, "
            ' OUCODE is the detail line's department code, or its outlet code when the department
            ' code is null.
            Sqltxt = Sqltxt + "       NVL (LL_ISSUERECEIPTDTL.IRC_DP_CODE, LL_ISSUERECEIPTDTL.IRC_OU_CODE) OUCODE,LL_ISSUERECEIPTHDR.IRC_TYPE "
            Sqltxt = Sqltxt + "  FROM LL_ISSUERECEIPTDTL,       LL_ISSUERECEIPTHDR, "
            Sqltxt = Sqltxt + "       LL_ITEMMASTER,       OUTLET,       " & remLinkPath & "DEPTMAST "
            Sqltxt = Sqltxt + " WHERE     LL_ISSUERECEIPTDTL.IRC_ITEMCODE = LL_ITEMMASTER.ITEMCODE "
            Sqltxt = Sqltxt + "       AND LL_ISSUERECEIPTHDR.IRN_SERIAL = LL_ISSUERECEIPTDTL.IRN_SERIAL "
            ' The (+) markers make these Oracle outer joins, so a header with no matching outlet
            ' or department row is still returned, with that name null.
            Sqltxt = Sqltxt + "       AND LL_ISSUERECEIPTHDR.IRC_OU_CODE = OUTLET.OU_CODE(+) "
            Sqltxt = Sqltxt + "       AND LL_ISSUERECEIPTHDR.IRC_DP_CODE =  " & remLinkPath & "DEPTMAST.DP_CODE(+) "
            ' Because NVL defaults a null to 'N', a line counts as damaged only when IRC_DAMAGED
            ' is exactly 'Y'. It counts as pending when IRC_DMAPPROVED is null or 'N'.
            Sqltxt = Sqltxt + "       AND NVL (LL_ISSUERECEIPTDTL.IRC_DAMAGED, 'N') = 'Y' "
            Sqltxt = Sqltxt + "AND  NVL (LL_ISSUERECEIPTDTL.IRC_DMAPPROVED , 'N') = 'N' "
            Sqltxt = Sqltxt + "       AND LL_ISSUERECEIPTHDR.MH_CODE=? "

            Cmd.CommandText = Sqltxt
            Cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            ' DataTable.Load reads every row. The Using block closes the reader before Finally
            ' disposes the command and connection.
            Using dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appStets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets IRC_DMAPPROVED to 'Y' and records the approver for each item whose IsApproved is "Y".
    ''' The detail line is found by IRN_SERIAL = SlNo, IRN_LIST_SERIAL = ItemSerialNo and
    ''' IRC_ITEMCODE = ItemCode, and items with any other IsApproved value are skipped. All updates
    ''' share one transaction that is committed after the loop, so an empty list, or one with no
    ''' approved items, commits nothing and still returns True.
    ''' </summary>
    Public Function UpdateDamageMarking(ByVal _LLissueReceiptList As List(Of LLissueReceiptITEMdto)) As Boolean
        Dim appStets As New AppSettings
        Dim Cn As New OleDb.OleDbConnection, Cmd As New OleDb.OleDbCommand, Ctrns As OleDb.OleDbTransaction
        Dim Cnt As Integer = 0
        Dim strSQL As String = ""

        Cn.ConnectionString = appStets.GetConnectionString()
        Cn.Open()
        Cmd.Connection = Cn
        ' The transaction begins before the Try, so a failure to open or to begin reaches the
        ' caller as an exception.
        Ctrns = Cn.BeginTransaction()
        Cmd.Transaction = Ctrns
        Try
            For Each row In _LLissueReceiptList
                With row
                    If .IsApproved = "Y" Then
                        strSQL = " UPDATE  LL_ISSUERECEIPTDTL SET IRC_DMAPPROVED='Y', IRC_DMAPPROVEDBY=? "
                        strSQL = strSQL + " WHERE IRN_SERIAL=" & .SlNo _
                            & " AND IRN_LIST_SERIAL=" & .ItemSerialNo _
                            & " AND IRC_ITEMCODE=? "
                        Cmd.CommandText = strSQL
                        ' The single command is reused for every row, so its parameters are
                        ' cleared each time. ApprovedBy and then ItemCode are added to match the
                        ' order of the two question marks.
                        Cmd.Parameters.Clear()
                        Cmd.Parameters.AddWithValue("?", If(.ApprovedBy, ""))
                        Cmd.Parameters.AddWithValue("?", If(.ItemCode, ""))
                        Cmd.ExecuteNonQuery()
                    End If
                End With
            Next
            ' The commit comes only after every row has been updated, so a caught exception
            ' returns False without reaching it.
            Ctrns.Commit()
            Cn.Close()
            Return True
        Catch ex As Exception
            appStets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns damaged lines that are approved and not yet entered, for headers whose MH_CODE
    ''' equals HoCode, each with the hospital's live stock for the item. It returns Nothing after a
    ''' caught error.
    ''' </summary>
    Public Function GetApprovedItemsForDamageEntry(ByVal HoCode As String) As DataTable
        Dim appStets As New AppSettings
        Dim Sqltxt As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection
        Try
            Cn.ConnectionString = appStets.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            ' The outer ROWNUM numbers the rows 1, 2, 3 and so on in the order the inner query
            ' yields them. There is no ORDER BY, so that order is not fixed. EditMode, RemoveMode,
            ' SaveMode and LDN_SLNO are empty text columns in every row, and Typ is always 'D'.
            Sqltxt = "    SELECT ROWNUM SlNo, X.* FROM (SELECT '' EditMode,'' RemoveMode, '' SaveMode, "
            Sqltxt = Sqltxt + "               LL_ISSUERECEIPTDTL.IRC_ITEMCODE ITEMCODE, LL_ITEMMASTER.ITEMNAME ITEMNAME, "
            ' The received quantity is returned as LDN_DQTY and the detail remarks as LDC_REMARK.
            Sqltxt = Sqltxt + "               LL_ITEMLIVESTOCK.LLN_STOCK,LL_ISSUERECEIPTDTL.IRN_RECEIVED_QTY LDN_DQTY, "
            Sqltxt = Sqltxt + "               LL_ISSUERECEIPTDTL.IRC_REMARKS LDC_REMARK,'' LDN_SLNO, "
            Sqltxt = Sqltxt + "               LL_ISSUERECEIPTDTL.IRN_SERIAL,LL_ISSUERECEIPTDTL.IRN_LIST_SERIAL,'D' Typ "
            Sqltxt = Sqltxt + "          FROM LL_ISSUERECEIPTHDR,LL_ISSUERECEIPTDTL,LL_ITEMMASTER,LL_ITEMLIVESTOCK "
            Sqltxt = Sqltxt + "         WHERE LL_ISSUERECEIPTHDR.IRN_SERIAL = LL_ISSUERECEIPTDTL.IRN_SERIAL "
            Sqltxt = Sqltxt + "               AND LL_ISSUERECEIPTDTL.IRC_ITEMCODE = LL_ITEMMASTER.ITEMCODE "
            ' This is an inner join to LL_ITEMLIVESTOCK. An item without a live-stock row for the
            ' document's hospital is left out.
            Sqltxt = Sqltxt + "               AND LL_ITEMMASTER.ITEMCODE = LL_ITEMLIVESTOCK.ITEMCODE AND LL_ITEMLIVESTOCK.MH_CODE = LL_ISSUERECEIPTHDR.MH_CODE "
            Sqltxt = Sqltxt + "               AND NVL (LL_ISSUERECEIPTDTL.IRC_DAMAGED, 'N') = 'Y' "
            Sqltxt = Sqltxt + "               AND NVL (LL_ISSUERECEIPTDTL.IRC_DMAPPROVED, 'N') = 'Y' "
            ' A line leaves this list once IRC_DMENTERED is 'Y'. A null value or 'N' keeps it in.
            Sqltxt = Sqltxt + "               AND NVL (LL_ISSUERECEIPTDTL.IRC_DMENTERED , 'N') = 'N' "
            Sqltxt = Sqltxt + "               AND LL_ISSUERECEIPTHDR.MH_CODE = ?) X "

            Cmd.CommandText = Sqltxt
            Cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            Using dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appStets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Summarises washing requests for hospital HoCode, with optional filters. Each master row
    ''' gives its date as DD/MM/YYYY text, a type label, the source name, the user name, the
    ''' requester and four quantity sums over its detail lines. A request is kept only when all of
    ''' its wash quantity, or all of its iron quantity, is neither approved nor rejected. It returns
    ''' Nothing after a caught error.
    ''' </summary>
    Public Function SavedWahingListByCriteria(ByVal HoCode As String, Optional ByVal OutletName As String = "", Optional ByVal DepartmentName As String = "", Optional ByVal RequestedCode As String = "", Optional ByVal FRMdate As Date = Nothing, Optional ByVal TOdate As Date = Nothing) As DataTable
        Dim appStets As New AppSettings
        Dim Sqltxt As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            Cn.ConnectionString = appStets.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            Dim remLinkPath As String = appStets.GetPayrollUser()

            ' NVL turns a null wash or iron total into 0 in the output. The unapproved sums stay
            ' null when no line qualifies.
            Sqltxt = " select WRC_SLNO, RequestDate, FrmType, FrmName,RequestedBy, UserName,nvl(WashItems,0) WashItems,nvl(IronItems,0) IronItems, UnapprovedWashItems, UnapprovedIronItems from ( "
            Sqltxt = Sqltxt & " SELECT LL_WASHINGREQMAST.WRC_SLNO, TO_CHAR (LL_WASHINGREQMAST.WRD_EDDATE, 'DD/MM/YYYY') RequestDate, "
            ' DECODE maps 'D', 'N', 'T' and 'O' to their labels. Any other type code gives a null
            ' FrmType.
            Sqltxt = Sqltxt & "DECODE (LL_WASHINGREQMAST.WRC_FROMTYPE, "
            Sqltxt = Sqltxt & "'D', 'Department', "
            Sqltxt = Sqltxt & "'N', 'Nursing Station', "
            Sqltxt = Sqltxt & "'T', 'Theatre', "
            Sqltxt = Sqltxt & "'O', 'Other Outlets') "
            Sqltxt = Sqltxt & "FrmType, "
            ' FrmName is looked up in DEPTMAST when the type is 'D' and in OUTLET for every other
            ' type. A code with no match gives null.
            Sqltxt = Sqltxt & "CASE "
            Sqltxt = Sqltxt & "WHEN LL_WASHINGREQMAST.WRC_FROMTYPE = 'D' "
            Sqltxt = Sqltxt & "THEN "
            Sqltxt = Sqltxt & "(SELECT " & remLinkPath & "DEPTMAST.DPC_DESC "
            Sqltxt = Sqltxt & "FROM " & remLinkPath & "DEPTMAST "
            Sqltxt = Sqltxt & "WHERE " & remLinkPath & "DEPTMAST.DP_CODE = "
            Sqltxt = Sqltxt & "LL_WASHINGREQMAST.WRC_FROMCODE) "
            Sqltxt = Sqltxt & "ELSE "
            Sqltxt = Sqltxt & "(SELECT OUTLET.OUC_DESC "
            Sqltxt = Sqltxt & "FROM outlet "
            Sqltxt = Sqltxt & "WHERE OUTLET.OU_CODE = LL_WASHINGREQMAST.WRC_FROMCODE) "
            Sqltxt = Sqltxt & "END "
            Sqltxt = Sqltxt & "FrmName, "
            Sqltxt = Sqltxt & "(SELECT USERS.USC_NAME "
            Sqltxt = Sqltxt & "FROM users "
            Sqltxt = Sqltxt & "WHERE USERS.US_CODE = LL_WASHINGREQMAST.US_CODE) "
            Sqltxt = Sqltxt & "UserName, LL_WASHINGREQMAST.WRC_REQUESTEDBY RequestedBy, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_WASH = 'Y') "
            Sqltxt = Sqltxt & "WashItems, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_IRON = 'Y') "
            Sqltxt = Sqltxt & "IronItems, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            ' A line counts as unapproved only when both WRC_APPROVED and WRC_REJECTED are null.
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_WASH = 'Y' and LL_WASHINGREQDETL.WRC_APPROVED is null and LL_WASHINGREQDETL.WRC_REJECTED is null)  "
            Sqltxt = Sqltxt & "UnapprovedWashItems, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_IRON = 'Y'  and LL_WASHINGREQDETL.WRC_APPROVED is null and LL_WASHINGREQDETL.WRC_REJECTED is null) "
            Sqltxt = Sqltxt & "UnapprovedIronItems, LL_WASHINGREQMAST.MH_CODE MhCode "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQMAST WHERE 1 = 1 "
            ' OutletName is compared with WRC_FROMTYPE and DepartmentName with WRC_FROMCODE. Each
            ' filter and its parameter are added together, in the same order, so the positional
            ' question marks stay aligned. An empty argument adds neither.
            If Not OutletName = "" Then
                Sqltxt = Sqltxt & " AND LL_WASHINGREQMAST.WRC_FROMTYPE   = ?"
                Cmd.Parameters.AddWithValue("?", Trim(OutletName))
            End If
            If Not DepartmentName = "" Then
                Sqltxt = Sqltxt & " AND LL_WASHINGREQMAST.WRC_FROMCODE   = ?"
                Cmd.Parameters.AddWithValue("?", Trim(DepartmentName))
            End If
            If Not RequestedCode = "" Then
                Sqltxt = Sqltxt & " AND LL_WASHINGREQMAST.WRC_REQUESTEDBY   = ?"
                Cmd.Parameters.AddWithValue("?", Trim(RequestedCode))
            End If
            ' An omitted Date is DateTime.MinValue, so the range applies only when both dates are
            ' supplied. It runs from 00:00:00 on FRMdate to 23:59:59 on TOdate inclusive, with the
            ' day, month and year written using the invariant culture to match the to_date mask.
            If FRMdate <> Nothing And TOdate <> Nothing Then
                Sqltxt = Sqltxt + " AND (LL_WASHINGREQMAST.WRD_EDDATE >= " & "to_date('" & FRMdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                Sqltxt = Sqltxt + " LL_WASHINGREQMAST.WRD_EDDATE <= " & "to_date('" & TOdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            End If
            Sqltxt = Sqltxt & ")"
            ' The outer WHERE compares the inline view's raw sums. For example, wash lines of 3
            ' and 2 with one approved give 5 against 3, which fails. Iron lines of 4 with none
            ' approved give 4 against 4, which keeps the request. A kind with no lines gives null,
            ' which never satisfies its side.
            Sqltxt = Sqltxt & "where (WashItems = UnapprovedWashItems  OR IronItems = UnapprovedIronItems) and MhCode=? "
            ' HoCode is added last because its question mark follows every optional filter in the
            ' text.
            Cmd.Parameters.AddWithValue("?", Trim(HoCode))
            ' Sorting re-parses the DD/MM/YYYY text, so requests from the same day have no fixed
            ' order among themselves.
            Sqltxt = Sqltxt & "ORDER BY TO_DATE(RequestDate, 'DD/MM/YYYY') DESC"

            Cmd.CommandText = Sqltxt

            Using dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appStets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same washing-request summary as SavedWahingListByCriteria for hospital HoCode,
    ''' without the optional filters. It adds the raw WRD_EDDATE column and sorts on it newest
    ''' first, keeping the time of day. It returns Nothing after a caught error.
    ''' </summary>
    Public Function GetSavedWahingList(ByVal HoCode As String) As DataTable
        Dim appStets As New AppSettings
        Dim Sqltxt As String = ""
        Dim dt As New DataTable
        Dim Cmd As New OleDb.OleDbCommand
        Dim Cn As New OleDb.OleDbConnection

        Try
            Cn.ConnectionString = appStets.GetConnectionString()
            Cn.Open()
            Cmd.Connection = Cn
            Dim remLinkPath As String = appStets.GetPayrollUser()


            Sqltxt = " select WRC_SLNO, RequestDate, FrmType, FrmName,RequestedBy, UserName,nvl(WashItems,0) WashItems,nvl(IronItems,0) IronItems, UnapprovedWashItems, UnapprovedIronItems,WRD_EDDATE from ( "
            Sqltxt = Sqltxt & " SELECT LL_WASHINGREQMAST.WRC_SLNO, TO_CHAR (LL_WASHINGREQMAST.WRD_EDDATE, 'DD/MM/YYYY') RequestDate,LL_WASHINGREQMAST.WRD_EDDATE, "
            Sqltxt = Sqltxt & "DECODE (LL_WASHINGREQMAST.WRC_FROMTYPE, "
            Sqltxt = Sqltxt & "'D', 'Department', "
            Sqltxt = Sqltxt & "'N', 'Nursing Station', "
            Sqltxt = Sqltxt & "'T', 'Theatre', "
            Sqltxt = Sqltxt & "'O', 'Other Outlets') "
            Sqltxt = Sqltxt & "FrmType, "
            Sqltxt = Sqltxt & "CASE "
            Sqltxt = Sqltxt & "WHEN LL_WASHINGREQMAST.WRC_FROMTYPE = 'D' "
            Sqltxt = Sqltxt & "THEN "
            Sqltxt = Sqltxt & "(SELECT " & remLinkPath & "DEPTMAST.DPC_DESC "
            Sqltxt = Sqltxt & "FROM " & remLinkPath & "DEPTMAST "
            Sqltxt = Sqltxt & "WHERE " & remLinkPath & "DEPTMAST.DP_CODE = "
            Sqltxt = Sqltxt & "LL_WASHINGREQMAST.WRC_FROMCODE) "
            Sqltxt = Sqltxt & "ELSE "
            Sqltxt = Sqltxt & "(SELECT OUTLET.OUC_DESC "
            Sqltxt = Sqltxt & "FROM outlet "
            Sqltxt = Sqltxt & "WHERE OUTLET.OU_CODE = LL_WASHINGREQMAST.WRC_FROMCODE) "
            Sqltxt = Sqltxt & "END "
            Sqltxt = Sqltxt & "FrmName, "
            Sqltxt = Sqltxt & "(SELECT USERS.USC_NAME "
            Sqltxt = Sqltxt & "FROM users "
            Sqltxt = Sqltxt & "WHERE USERS.US_CODE = LL_WASHINGREQMAST.US_CODE) "
            Sqltxt = Sqltxt & "UserName, LL_WASHINGREQMAST.WRC_REQUESTEDBY RequestedBy, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_WASH = 'Y') "
            Sqltxt = Sqltxt & "WashItems, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_IRON = 'Y') "
            Sqltxt = Sqltxt & "IronItems, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_WASH = 'Y' and LL_WASHINGREQDETL.WRC_APPROVED is null and LL_WASHINGREQDETL.WRC_REJECTED is null)  "
            Sqltxt = Sqltxt & "UnapprovedWashItems, "
            Sqltxt = Sqltxt & "(SELECT SUM (LL_WASHINGREQDETL.WRN_QTY) "
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQDETL "
            Sqltxt = Sqltxt & "WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            Sqltxt = Sqltxt & "AND LL_WASHINGREQDETL.WRC_IRON = 'Y'  and LL_WASHINGREQDETL.WRC_APPROVED is null and LL_WASHINGREQDETL.WRC_REJECTED is null) "
            Sqltxt = Sqltxt & "UnapprovedIronItems, LL_WASHINGREQMAST.MH_CODE MhCode "
            ' This is an inner join to DEPTMAST on WRC_FROMCODE, so a request whose from-code has
            ' no DEPTMAST row is left out, whatever its type.
            Sqltxt = Sqltxt & "FROM LL_WASHINGREQMAST," & remLinkPath & "DEPTMAST where  " _
                & remLinkPath & "DEPTMAST.DP_CODE = LL_WASHINGREQMAST.WRC_FROMCODE )  "
            ' The same rule as the filtered list applies: a request stays only when its wash total
            ' equals its unapproved wash total, or its iron total equals its unapproved iron
            ' total. HoCode is the only parameter.
            Sqltxt = Sqltxt & "where (WashItems = UnapprovedWashItems  OR IronItems = UnapprovedIronItems) and MhCode=?"
            Cmd.Parameters.AddWithValue("?", Trim(HoCode))
            Sqltxt = Sqltxt & " ORDER BY WRD_EDDATE DESC"
            Cmd.CommandText = Sqltxt

            Using dr As OleDb.OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appStets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function


End Class
