' Reads laundry and uniform counts for dashboards from an Oracle database over OleDb, and writes,
' looks up and cancels washing and vendor records. Each method opens its own connection from
' AppSettings, binds positional "?" parameters in the order their placeholders appear in the SQL,
' and disposes the command and connection in Finally. Read methods log any exception through
' SaveTextToFile and return Nothing or 0, so callers cannot tell a failure from an empty result by
' the return value alone. The two write methods wrap their statements in one transaction, which is
' committed on success and rolled back on error.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LaundryDAL

    ''' <summary>
    ''' Returns one row per outlet type with summed issue ('I') and return ('R') detail-line counts
    ''' for hospital HoCode; Type picks the date window and Nothing on error.
    ''' </summary>
    Public Function GetIssueAndReturnForDashboard(ByVal HoCode As String, ByVal Type As String) As DataTable
        Dim appSett As New AppSettings
        Dim dt As New DataTable
        Dim ocn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlstr As String = ""
        Try
            ocn.ConnectionString = appSett.GetConnectionString()
            ocn.Open()
            cmd.Connection = ocn
            Dim payuser As String = appSett.GetPayrollUser()
            ' Outlet type codes map to display labels; any code other than D, N, T or O gives a
            ' NULL OUTLETTYPE.
            sqlstr = "SELECT "
            sqlstr &= "  CASE IRC_TYPE "
            sqlstr &= "    WHEN 'D' "
            sqlstr &= "    THEN 'Department' "
            sqlstr &= "    WHEN 'N' "
            sqlstr &= "    THEN 'Nursing Station' "
            sqlstr &= "    WHEN 'T' "
            sqlstr &= "    THEN 'Theatre' "
            sqlstr &= "    WHEN 'O' "
            sqlstr &= "    THEN 'Other Outlets' "
            sqlstr &= "  END AS OUTLETTYPE, "
            ' SUM over a CASE with no ELSE yields NULL, not 0, when an outlet type has no rows of
            ' that transaction type.
            sqlstr &= "  SUM ( "
            sqlstr &= "  CASE "
            sqlstr &= "    WHEN IRC_TRANSTYPE='I' "
            sqlstr &= "    THEN ITEMCOUNT "
            sqlstr &= "  END) AS ISSUE_ITEMCOUNT, "
            sqlstr &= "  SUM ( "
            sqlstr &= "  CASE "
            sqlstr &= "    WHEN IRC_TRANSTYPE='R' "
            sqlstr &= "    THEN ITEMCOUNT "
            sqlstr &= "  END) AS RETURN_ITEMCOUNT "
            sqlstr &= "FROM "
            ' NVL turns a missing header type into 'D', and the outer GROUP BY uses this alias, so
            ' NULL-type and 'D' headers merge under Department.
            sqlstr &= "  (SELECT NVL(LL_ISSUERECEIPTHDR.IRC_TYPE,'D')IRC_TYPE, "
            sqlstr &= "    LL_ISSUERECEIPTDTL.IRC_TRANSTYPE, "
            sqlstr &= "    COUNT(LL_ISSUERECEIPTDTL.IRN_SERIAL) ITEMCOUNT "
            sqlstr &= "  FROM LL_ISSUERECEIPTHDR, "
            sqlstr &= "    LL_ISSUERECEIPTDTL "
            sqlstr &= "  WHERE LL_ISSUERECEIPTHDR.IRN_SERIAL         = LL_ISSUERECEIPTDTL.IRN_SERIAL "
            sqlstr &= "               AND LL_ISSUERECEIPTHDR.MH_CODE = ?               "
            ' The parameter is added right after its placeholder is appended, which keeps the
            ' positional order correct.
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' "Y" keeps rows from 1 January of the current year onward, with no upper bound. "M"
            ' and "W" keep whole days from 30 or 7 days back through today, both ends included:
            ' with today the 15th, "W" spans the 8th to the 15th, eight calendar days. Any other
            ' value adds no date filter at all.
            Select Case Type
                Case "Y"
                    sqlstr &= "       AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE,'YYYY') >= TRUNC (SYSDATE ,'YYYY')  "
                Case "M"
                    sqlstr &= "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) >= "
                    sqlstr &= "                          TRUNC (SYSDATE - 30) "
                    sqlstr &= "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sqlstr &= "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) >= "
                    sqlstr &= "                          TRUNC (SYSDATE - 7) "
                    sqlstr &= "                   AND TRUNC (LL_ISSUERECEIPTHDR.IRD_REFDATE) <= TRUNC (SYSDATE) "
            End Select
            ' Grouping the inner query by IRN_SERIAL as well gives one row per document and
            ' transaction type, with ITEMCOUNT as that document's line count. The outer SUM adds
            ' these up: two Nursing Station issue documents with 3 and 2 lines give
            ' ISSUE_ITEMCOUNT 5.
            sqlstr &= "  GROUP BY LL_ISSUERECEIPTHDR.IRC_TYPE, "
            sqlstr &= "    LL_ISSUERECEIPTDTL.IRC_TRANSTYPE, "
            sqlstr &= "    LL_ISSUERECEIPTDTL.IRN_SERIAL "
            sqlstr &= "  ) "
            sqlstr &= "GROUP BY IRC_TYPE"
            cmd.CommandText = sqlstr
            ' DataTable.Load takes its columns from the reader, so the result columns are
            ' OUTLETTYPE, ISSUE_ITEMCOUNT and RETURN_ITEMCOUNT.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per department description, with counts from uniform issue history
    ''' (ISSUE_DPNAME) and uniform request details (RETURN_DPNAME) for hospital HoCode. Type selects
    ''' the same windows as GetIssueAndReturnForDashboard, applied to each branch's own date column.
    ''' </summary>
    Public Function GetUniformRequstAndIssueForDashboard(ByVal HoCode As String, ByVal Type As String) As DataTable
        Dim appSett As New AppSettings
        Dim dt As New DataTable
        Dim ocn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlstr As String = ""
        Try
            ocn.ConnectionString = appSett.GetConnectionString()
            ocn.Open()
            cmd.Connection = ocn
            ' The payroll user string is placed directly in front of DEPTMAST, so any qualifier it
            ' holds must include its own trailing separator. When it is empty, DEPTMAST is used
            ' unqualified.
            Dim payuser As String = appSett.GetPayrollUser()
            ' ELSE 0 makes a department that appears in only one branch show 0, not NULL, for the
            ' other count.
            sqlstr = "SELECT DPNAME, "
            sqlstr &= "  SUM ( "
            sqlstr &= "  CASE "
            sqlstr &= "    WHEN typ='I' "
            sqlstr &= "    THEN DPCODECOUNT "
            sqlstr &= "    ELSE 0 "
            sqlstr &= "  END) AS ISSUE_DPNAME, "
            sqlstr &= "  SUM ( "
            sqlstr &= "  CASE "
            sqlstr &= "    WHEN typ='R' "
            sqlstr &= "    THEN DPCODECOUNT "
            sqlstr &= "    ELSE 0 "
            sqlstr &= "  END) AS RETURN_DPNAME "
            sqlstr &= "FROM "
            sqlstr &= "  (SELECT COUNT (LL_UNIFORMREQUESTDTL.URC_DP_CODE) DPCODECOUNT, "
            sqlstr &= "    " & payuser & "DEPTMAST.DPC_DESC DPNAME, "
            sqlstr &= "    'R' TYP "
            sqlstr &= "  FROM LL_UNIFORMREQUESTHDR, "
            sqlstr &= "    LL_UNIFORMREQUESTDTL, "
            sqlstr &= "   " & payuser & "DEPTMAST "
            sqlstr &= "  WHERE LL_UNIFORMREQUESTHDR.URN_SERIAL         = LL_UNIFORMREQUESTDTL.URN_SERIAL "
            sqlstr &= "  AND LL_UNIFORMREQUESTDTL.URC_DP_CODE          = " & payuser & "DEPTMAST.DP_CODE "
            sqlstr &= "  AND LL_UNIFORMREQUESTHDR.MH_CODE              =? "
            ' First of two HoCode bindings; the second is added when the issue branch's
            ' placeholder is appended.
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            Select Case Type
                Case "Y"
                    sqlstr &= "       AND TRUNC (LL_UNIFORMREQUESTHDR.URD_REFDATE,'YYYY') >= TRUNC (SYSDATE ,'YYYY')  "
                Case "M"
                    sqlstr &= "                   AND TRUNC (LL_UNIFORMREQUESTHDR.URD_REFDATE) >= "
                    sqlstr &= "                          TRUNC (SYSDATE - 30) "
                    sqlstr &= "                   AND TRUNC (LL_UNIFORMREQUESTHDR.URD_REFDATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sqlstr &= "                   AND TRUNC (LL_UNIFORMREQUESTHDR.URD_REFDATE) >= "
                    sqlstr &= "                          TRUNC (SYSDATE - 7) "
                    sqlstr &= "                   AND TRUNC (LL_UNIFORMREQUESTHDR.URD_REFDATE) <= TRUNC (SYSDATE) "
            End Select
            ' Grouping by code and description means two department codes that share a description
            ' produce separate inner rows. The final GROUP BY DPNAME then adds them together.
            sqlstr &= "  GROUP BY URC_DP_CODE, "
            sqlstr &= " " & payuser & "DEPTMAST.DPC_DESC "
            ' The 'R' branch counts uniform request detail rows and the 'I' branch counts issue
            ' history rows. RETURN_DPNAME therefore carries request counts. UNION ALL keeps two
            ' departments of one branch that share a description and a count.
            sqlstr &= "  UNION ALL "
            sqlstr &= "  SELECT COUNT (LL_UNIFORM_ISSUE_HISTORY.UIHC_DP_CODE) DPCODECOUNT, "
            sqlstr &= "     " & payuser & "DEPTMAST.DPC_DESC DPNAME, "
            sqlstr &= "    'I' TYP "
            sqlstr &= "  FROM LL_UNIFORM_ISSUE, "
            sqlstr &= "    LL_UNIFORM_ISSUE_HISTORY, "
            sqlstr &= "   " & payuser & "DEPTMAST "
            sqlstr &= "  WHERE LL_UNIFORM_ISSUE.UIN_SERIAL                       = LL_UNIFORM_ISSUE_HISTORY.UIHN_SERIAL "
            sqlstr &= "  AND LL_UNIFORM_ISSUE_HISTORY.UIHC_DP_CODE               = " & payuser & "DEPTMAST.DP_CODE "
            sqlstr &= "  AND LL_UNIFORM_ISSUE.MH_CODE                            =? "
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            Select Case Type
                Case "Y"
                    ' The same window rules apply here, measured on the issue history reference
                    ' date rather than the request date.
                    sqlstr &= "       AND TRUNC (LL_UNIFORM_ISSUE_HISTORY.UIHD_REFRENCEDATE,'YYYY') >= TRUNC (SYSDATE ,'YYYY')  "
                Case "M"
                    sqlstr &= "                   AND TRUNC (LL_UNIFORM_ISSUE_HISTORY.UIHD_REFRENCEDATE) >= "
                    sqlstr &= "                          TRUNC (SYSDATE - 30) "
                    sqlstr &= "                   AND TRUNC (LL_UNIFORM_ISSUE_HISTORY.UIHD_REFRENCEDATE) <= TRUNC (SYSDATE) "
                Case "W"
                    sqlstr &= "                   AND TRUNC (LL_UNIFORM_ISSUE_HISTORY.UIHD_REFRENCEDATE) >= "
                    sqlstr &= "                          TRUNC (SYSDATE - 7) "
                    sqlstr &= "                   AND TRUNC (LL_UNIFORM_ISSUE_HISTORY.UIHD_REFRENCEDATE) <= TRUNC (SYSDATE) "
            End Select
            sqlstr &= "  GROUP BY UIHC_DP_CODE, "
            sqlstr &= "    " & payuser & "DEPTMAST.DPC_DESC "
            sqlstr &= "  ) "
            ' Outer grouping collapses the tagged 'R' and 'I' rows into one row per description.
            sqlstr &= "GROUP BY DPNAME"
            cmd.CommandText = sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the 'N'-type department-outlet mappings for a hospital and outlet. Callers treat a
    ''' result above zero as mapped, and 0 also comes back when the query fails.
    ''' </summary>
    Public Function ConfirmOutletMapped(ByVal MHCODE As String, ByVal outlet As String) As Integer
        Dim appSett As New AppSettings
        Dim ocn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlstr As String = ""
        Dim numOfRows As Integer = 0
        Try
            ocn.ConnectionString = appSett.GetConnectionString()
            ocn.Open()
            cmd.Connection = ocn
            sqlstr = "select count(*) from LL_DEPTOUTLETMAPPING where LL_DEPTOUTLETMAPPING.DOC_TYPE='N' and LL_DEPTOUTLETMAPPING.MH_CODE=? and LL_DEPTOUTLETMAPPING.OU_CODE=?"
            cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmd.Parameters.AddWithValue("?", If(outlet, ""))
            cmd.CommandText = sqlstr
            ' The count comes back as an object and is converted implicitly to Integer.
            numOfRows = cmd.ExecuteScalar
            Return numOfRows
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a washing request header and its items in one transaction. "ADD" creates a new serial
    ''' and inserts everything, while "EDIT" applies per-item changes under the existing serial. The
    ''' match on ActionType is case-sensitive, so any other value commits an empty transaction and
    ''' returns True.
    ''' </summary>
    Public Function SaveWashingRequest(ByVal _WRdto As LLwashingRequestMasterDto,
                                       ByVal ActionType As String) As Boolean

        Dim appSett As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim otrans As OleDbTransaction
        Dim Sqlstr As String = ""
        Dim ponumber As String = ""

        ocn.ConnectionString = appSett.GetConnectionString()
        ocn.Open()
        ocm.Connection = ocn
        ' Starts from the serial the DTO already holds, which is the one the EDIT branch uses.
        ponumber = _WRdto.WashingSerial
        Try
' Retry target: every pass opens a fresh transaction on the same open connection.
TryAgain:
            otrans = ocn.BeginTransaction
            ocm.Transaction = otrans

            Try
                If String.Compare(ActionType, "ADD") = 0 Then
                    ' The serial comes from the database function FN_WASHREQSLNO, given the
                    ' current year and the hospital code. It is fetched inside the transaction and
                    ' written back to the DTO, so the caller sees the new serial and the inserts
                    ' below use it.
                    Sqlstr = "select FN_WASHREQSLNO(" & Now.Year & ",?) from dual"
                    ocm.Parameters.Clear()
                    ocm.Parameters.AddWithValue("?", If(_WRdto.MhCode, ""))
                    ocm.CommandText = Sqlstr
                    ponumber = ocm.ExecuteScalar
                    _WRdto.WashingSerial = ponumber
                    Sqlstr = "insert into LL_WASHINGREQMAST (MH_CODE	, WRC_FROMCODE, WRC_FROMTYPE, WRC_REQUESTEDBY, WRC_SLNO, US_CODE, WRD_DATE) values( "
                    Sqlstr = Sqlstr + "?, "
                    Sqlstr = Sqlstr + "?, "
                    Sqlstr = Sqlstr + "?, "
                    Sqlstr = Sqlstr + "?, "
                    Sqlstr = Sqlstr + "?, "
                    Sqlstr = Sqlstr + "?, "
                    ' WRD_DATE combines the day, month and year of RequestDate with the server's
                    ' current clock time, parsed in 24-hour format. InvariantCulture keeps the
                    ' slashes literal whatever the thread culture is.
                    Sqlstr = Sqlstr + "to_date('" & _WRdto.RequestDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + DateTime.Now.ToString("HH:mm:ss") + "','dd/MM/yyyy hh24:mi:ss')) "
                    ocm.Parameters.Clear()
                    ocm.Parameters.AddWithValue("?", If(_WRdto.MhCode, ""))
                    ocm.Parameters.AddWithValue("?", If(_WRdto.DEPTorOUName, ""))
                    ocm.Parameters.AddWithValue("?", If(_WRdto.DEPTorOUstatus, ""))
                    ocm.Parameters.AddWithValue("?", If(_WRdto.RequestedBy, ""))
                    ocm.Parameters.AddWithValue("?", If(_WRdto.WashingSerial, ""))
                    ocm.Parameters.AddWithValue("?", If(_WRdto.User, ""))

                    ocm.CommandText = Sqlstr
                    ocm.ExecuteNonQuery()

                    ' Each item becomes one detail row under the new serial.
                    For Each soi As LLwashingRequestDetailDto In _WRdto.ItemList
                        Sqlstr = "insert into LL_WASHINGREQDETL (WRC_SLNO, ITEMCODE, WRN_QTY, WRC_WASH, WRC_IRON, "
                        Sqlstr = Sqlstr + " WRN_WASHRATE, WRN_IRONRATE, WRN_WASHAMT, WRN_IRONAMT, WRN_TOTALAMT, "
                        Sqlstr = Sqlstr + " WRC_APPROVED, WRC_REJECTED, WRD_ARDATE, VENDORCODE , WRC_ARUSCODE) values( "
                        Sqlstr = Sqlstr + "?, "
                        Sqlstr = Sqlstr + "?, "
                        Sqlstr = Sqlstr + "?, "
                        Sqlstr = Sqlstr + "?, "
                        Sqlstr = Sqlstr + "?, "
                        ' Rate, amount, approval and vendor columns start as NULL and are filled
                        ' by later steps outside this method.
                        Sqlstr = Sqlstr + "NULL,NULL,NULL,NULL,NULL, NULL, NULL, NULL, NULL, NULL)"
                        ocm.Parameters.Clear()
                        ocm.Parameters.AddWithValue("?", If(_WRdto.WashingSerial, ""))
                        ocm.Parameters.AddWithValue("?", If(soi.Item, ""))
                        ocm.Parameters.AddWithValue("?", CStr(soi.Qty))
                        ' Wash and iron flags are trimmed and upper-cased before insert.
                        ocm.Parameters.AddWithValue("?", UCase(Trim(soi.WashStatus)))
                        ocm.Parameters.AddWithValue("?", UCase(Trim(soi.IronStatus)))
                        ocm.CommandText = Sqlstr
                        ocm.ExecuteNonQuery()
                    Next
                ElseIf String.Compare(ActionType, "EDIT") = 0 Then
                    ' Each item's flags are tested in order, and the first match wins. An unsaved
                    ' item is inserted even if it is also marked removed or edited, and an item
                    ' with none of the flags is skipped.
                    For Each soi As LLwashingRequestDetailDto In _WRdto.ItemList
                        If soi.IsSaved = False Then
                            Sqlstr = "insert into LL_WASHINGREQDETL (WRC_SLNO, ITEMCODE, WRN_QTY, WRC_WASH, WRC_IRON, "
                            Sqlstr = Sqlstr + " WRN_WASHRATE, WRN_IRONRATE, WRN_WASHAMT, WRN_IRONAMT, WRN_TOTALAMT, "
                            Sqlstr = Sqlstr + " WRC_APPROVED, WRC_REJECTED, WRD_ARDATE, VENDORCODE , WRC_ARUSCODE) values( "
                            Sqlstr = Sqlstr + "?, "
                            Sqlstr = Sqlstr + "?, "
                            Sqlstr = Sqlstr + "?, "
                            Sqlstr = Sqlstr + "?, "
                            Sqlstr = Sqlstr + "?, "
                            Sqlstr = Sqlstr + "NULL,NULL,NULL,NULL,NULL, NULL, NULL, NULL, NULL, NULL)"
                            ocm.Parameters.Clear()
                            ocm.Parameters.AddWithValue("?", If(_WRdto.WashingSerial, ""))
                            ocm.Parameters.AddWithValue("?", If(soi.Item, ""))
                            ocm.Parameters.AddWithValue("?", CStr(soi.Qty))
                            ocm.Parameters.AddWithValue("?", UCase(Trim(soi.WashStatus)))
                            ocm.Parameters.AddWithValue("?", UCase(Trim(soi.IronStatus)))
                        ElseIf soi.IsRemoved Then
                            Sqlstr = "DELETE FROM  LL_WASHINGREQDETL "
                            Sqlstr = Sqlstr + " WHERE WRC_SLNO=?"
                            Sqlstr = Sqlstr + " AND ITEMCODE=?"
                            ocm.Parameters.Clear()
                            ocm.Parameters.AddWithValue("?", If(_WRdto.WashingSerial, ""))
                            ocm.Parameters.AddWithValue("?", If(soi.Item, ""))
                        ElseIf soi.IsEdited Then
                            Sqlstr = "update LL_WASHINGREQDETL set "
                            Sqlstr = Sqlstr + "WRN_QTY=?, "
                            Sqlstr = Sqlstr + "WRC_WASH=?, "
                            Sqlstr = Sqlstr + "WRC_IRON=? where  "
                            Sqlstr = Sqlstr + "WRC_SLNO=? and ITEMCODE=?"
                            ocm.Parameters.Clear()
                            ocm.Parameters.AddWithValue("?", CStr(soi.Qty))
                            ocm.Parameters.AddWithValue("?", If(soi.WashStatus, ""))
                            ocm.Parameters.AddWithValue("?", If(soi.IronStatus, ""))
                            ocm.Parameters.AddWithValue("?", If(_WRdto.WashingSerial, ""))
                            ocm.Parameters.AddWithValue("?", If(soi.Item, ""))
                        Else
                            Continue For
                        End If
                        ' Shared execution point for the insert, delete and update branches;
                        ' Continue For above bypasses it.
                        ocm.CommandText = Sqlstr
                        ocm.ExecuteNonQuery()
                    Next
                End If
                ' All header and detail writes become visible together here; any exception before
                ' this point discards them through the rollback below.
                otrans.Commit()
                ocn.Close()
                Return True
            Catch ex As Exception
                appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                otrans.Rollback()
                ' A failure that names the header's primary key restarts from TryAgain with a new
                ' transaction, so ADD fetches a fresh serial. This repeats for as long as the
                ' error keeps naming that constraint. Any other error returns False.
                If (InStr(UCase(ex.Message), "PK_LLWASHINGREQMAST", CompareMethod.Text) > 0) Then GoTo TryAgain
                Return False
            End Try
        Finally
            ' The outer Finally runs once, after the final pass of the retry loop, and disposes
            ' the command and connection.
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the MHC_CANCELREMFROMMASTER value for a hospital as an Object. This is Nothing when
    ''' no row matches or the query fails, and DBNull when the column is NULL.
    ''' </summary>
    Public Function LoadParameterForLaundry(ByVal mhcode As String)

        Dim appSett As New AppSettings
        Dim ocn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlstr As String = ""
        Dim numOfRows As Integer = 0
        Try
            ocn.ConnectionString = appSett.GetConnectionString()
            ocn.Open()
            cmd.Connection = ocn
            sqlstr = "SELECT MHC_CANCELREMFROMMASTER from MULTIHOSPITAL where MH_CODE=?"
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = sqlstr
            Return cmd.ExecuteScalar()
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a table of cancellation reasons (RS_CODE, RSC_DESC) of type 'U', or Nothing on
    ''' error.
    ''' </summary>
    Public Function LoadCancelationReasonForLaundry(Optional ByVal mhcode As String = "")

        Dim appSett As New AppSettings
        Dim ocn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlstr As String = ""
        Dim numOfRows As New DataTable
        Try
            ocn.ConnectionString = appSett.GetConnectionString()
            ocn.Open()
            cmd.Connection = ocn
            sqlstr = "SELECT RS_CODE,RSC_DESC FROM CANCELREASON WHERE RSC_TYPE='U'"
            cmd.CommandText = sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                numOfRows.Load(dr)
            End Using
            Return numOfRows
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks a vendor issue/receipt header as cancelled, recording the reason and the cancelling
    ''' user. It returns True after commit even when no row has the serial docNo, and False after
    ''' rollback on error.
    ''' </summary>
    Public Function CancelLaundryWashingVendorRequest(ByVal docNo As Integer, ByVal cnclBy As String, ByVal cnclReason As String)

        Dim appSett As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim otrans As OleDbTransaction = Nothing
        Dim beforeReplace As String = ""
        Dim numOfRows As Integer = 0
        ocn.ConnectionString = appSett.GetConnectionString()
        ocn.Open()
        ocm.Connection = ocn
        Try
            otrans = ocn.BeginTransaction
            ocm.Transaction = otrans
            ' The reason and user are bound as parameters, while the serial is appended to the SQL
            ' text as an integer.
            beforeReplace = "update LL_UnifromIRVendorHDR set UIRVC_CANCEL ='Y', UIRVC_CANCELREASON=?, UIRVC_CANUSCODE=? where UIRVN_SERIAL=" & docNo
            ocm.Parameters.Clear()
            ocm.CommandText = beforeReplace
            ' The reason is bound as LongVarChar so that long text is accepted. OleDb ignores the
            ' empty name and matches by position, so the reason must be added before the user.
            Dim cancelPara As New OleDbParameter("", OleDbType.LongVarChar)
            cancelPara.Value = cnclReason
            ocm.Parameters.Add(cancelPara)
            ocm.Parameters.AddWithValue("?", If(cnclBy, ""))
            ocm.ExecuteNonQuery()
            otrans.Commit()
            Return True
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is Nothing if BeginTransaction itself threw, hence the guard before
            ' rollback.
            If otrans IsNot Nothing Then otrans.Rollback()
            Return False
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function
End Class
