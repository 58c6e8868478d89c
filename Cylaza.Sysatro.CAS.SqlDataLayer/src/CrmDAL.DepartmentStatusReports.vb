' Builds Oracle SQL for department ticket reports and for a user's menu, runs it over OLE DB and
' returns the rows as a DataTable. The three department methods use the class fields _sqlCon and
' _OleDbCommand. Because Finally disposes both, each call sets the connection string again before
' opening. GetUserMenuData creates its own settings, connection and command instead. Text inputs
' have their single quotes doubled and are spliced into the SQL, while Date inputs are written as
' dd/MM/yyyy and read back with TO_DATE. Errors are logged with the request URL; the department
' methods rethrow, and the menu method returns Nothing.
#Region "Namespace "
Imports System.Data
Imports System.Data.SqlClient
Imports FentaVo.Sysatro.CAS.Core
Imports System
Imports System.Text.RegularExpressions
Imports System.Web


#End Region

Partial Public Class CrmDAL


    ''' <summary>
    ''' Returns one row per ticket date with counts of one department's tickets in status OPN, PDG
    ''' and CLD. Each inner select counts only its own status and puts 0 in the other two columns,
    ''' and the outer SUM by date merges them. For example, 4 open and 2 closed tickets on one day
    ''' give the single row 4, 0, 2. A date with no tickets in any of the three statuses produces no
    ''' row.
    ''' </summary>
    Function GetDeptStatusReport(ByVal FDate As Date, ByVal TDate As Date, ByVal Dept As String) As DataTable
        Dim sql As String = ""
        Dim tbl_DeptStatus As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Doubling single quotes keeps a quote inside the SQL literal, so O'K is sent as O''K.
            Dept = Replace(Dept, "'", "''")

            sql += "SELECT trunc(tsdate) tsdate, "
            sql += "  SUM(cntopn) cntopn, "
            sql += "  SUM(cntpend) cntpend, "
            sql += "  SUM(cntclose) cntclose "
            sql += "FROM( "
            sql += "  (SELECT crmtickets.GR_CODE dpcode, "
            sql += "    FBGROUP.GRC_DESC dpdesc, "
            sql += "    TRUNC(CRMTICKETS.TSD_DATE) tsdate, "
            sql += "    COUNT(*) cntopn, "
            sql += "    0 cntpend, "
            sql += "    0 cntclose "
            sql += "  FROM crmtickets, "
            sql += "    CRMTICKETSTATUS, "
            sql += "    FBGROUP "
            sql += "  WHERE crmtickets.GR_CODE        =FBGROUP.GR_CODE "
            sql += "  AND crmtickets.TSC_ID           =CRMTICKETSTATUS.TSC_ID "
            sql += "  AND Crmticketstatus.Tsc_Id      ='OPN' "
            sql += "  AND crmtickets.GR_CODE          ='" & Dept & "' "
            ' Both bounds compare against TRUNC of the ticket date, so the whole of TDate counts,
            ' including a ticket at 17:30 that day. The invariant culture keeps the text in the
            ' dd/mm/yyyy shape the TO_DATE mask expects, whatever the server culture.
            sql += "  AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & FDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += "  AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & TDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += "  GROUP BY crmtickets.GR_CODE, "
            sql += "    FBGROUP.GRC_DESC, "
            sql += "    TRUNC(CRMTICKETS.TSD_DATE) "
            sql += "  ) "
            ' Column names of a UNION come from its first branch, so the outer query reads cntopn,
            ' cntpend and cntclose by those names. The later branches only have to keep the same
            ' column positions.
            sql += "UNION ALL "
            sql += "  (SELECT crmtickets.GR_CODE dpcode, "
            sql += "    FBGROUP.GRC_DESC dpdesc, "
            sql += "    TRUNC(CRMTICKETS.TSD_DATE) tsdate, "
            sql += "    0 cntopen, "
            sql += "    COUNT(*) cntpend, "
            sql += "    0 cntclose "
            sql += "  FROM crmtickets, "
            sql += "    CRMTICKETSTATUS, "
            sql += "    FBGROUP "
            sql += "  WHERE crmtickets.GR_CODE        =FBGROUP.GR_CODE "
            sql += "  AND crmtickets.TSC_ID           =CRMTICKETSTATUS.TSC_ID "
            sql += "  AND Crmticketstatus.Tsc_Id      ='PDG' "
            sql += "  AND crmtickets.GR_CODE          ='" & Dept & "' "
            sql += "  AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & FDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += "  AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & TDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += "  GROUP BY crmtickets.GR_CODE, "
            sql += "    FBGROUP.GRC_DESC, "
            sql += "    TRUNC(CRMTICKETS.TSD_DATE) "
            sql += "  ) "
            sql += "UNION ALL "
            sql += "  (SELECT crmtickets.GR_CODE dpcode, "
            sql += "    FBGROUP.GRC_DESC dpdesc, "
            sql += "    TRUNC(CRMTICKETS.TSD_DATE) tsdate, "
            sql += "    0 cntopen, "
            sql += "    0 cntpend, "
            sql += "    COUNT(*) cntclose "
            sql += "  FROM crmtickets, "
            sql += "    CRMTICKETSTATUS, "
            sql += "    FBGROUP "
            sql += "  WHERE crmtickets.GR_CODE        =FBGROUP.GR_CODE "
            sql += "  AND crmtickets.TSC_ID           =CRMTICKETSTATUS.TSC_ID "
            sql += "  AND Crmticketstatus.Tsc_Id      ='CLD' "
            sql += "  AND crmtickets.GR_CODE          ='" & Dept & "' "
            sql += "  AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & FDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += "  AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & TDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += "  GROUP BY crmtickets.GR_CODE, "
            sql += "    FBGROUP.GRC_DESC, "
            sql += "    TRUNC(CRMTICKETS.TSD_DATE) "
            sql += "  )) "
            ' Grouping only by date drops the code and description columns, because the WHERE
            ' clauses already fix the department.
            sql += "GROUP BY tsdate "
            sql += "ORDER BY tsdate ASC"

            _OleDbCommand.CommandText = sql
            ' Load copies every row before the reader closes, so the returned table stays usable
            ' after Finally disposes the connection.
            Using OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                tbl_DeptStatus.Load(OleDbDataReader)
            End Using


            Return tbl_DeptStatus
        Catch ex As Exception
            ' _oleDbTrans is a class field that this method never sets, so a rollback happens only
            ' if another call left a transaction there.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()

            ' Building the log text reads HttpContext.Current, so outside a web request this line
            ' itself throws NullReferenceException.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Only the message is carried into the new exception. The original type and stack
            ' trace stay in the logged ex.
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts one department's tickets per issue option between FDate and ToDt, with the most
    ''' frequent first. ToDt arrives as text and is placed into TO_DATE as it is, so the caller must
    ''' pass day/month/year text that matches the dd/mm/yyyy mask.
    ''' </summary>
    Function GetDeptIssueDetl(ByVal FDate As Date, ByVal ToDt As String, ByVal Dept As String) As DataTable
        Dim sql As String = ""
        Dim tbl_DeptIssuedetl As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Dept = Replace(Dept, "'", "''")
            ' Quote doubling does not check the format. Text that does not fit the mask fails in
            ' TO_DATE when the query runs, and is then logged and rethrown.
            ToDt = Replace(ToDt, "'", "''")

            sql += " SELECT CRMTICKETS.PFOP_SLNO, "
            sql += "   Pfoptions.Pfc_Option issue, "
            sql += "   COUNT(*) cnt "
            sql += " FROM CRMTICKETS, "
            sql += "   PFOPTIONS "
            ' The inner join to PFOPTIONS leaves out tickets whose PFOP_SLNO has no option row.
            sql += " WHERE Crmtickets.Pfop_Slno      =Pfoptions.Pfop_Slno "
            sql += " AND crmtickets.GR_CODE          ='" & Dept & "' "
            sql += " AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & FDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sql += " AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & ToDt & "', 'dd/mm/yyyy') "
            sql += " GROUP BY Crmtickets.Pfop_Slno, "
            sql += "   Pfoptions.Pfc_Option "
            ' Rows with equal counts come back in no fixed order.
            sql += " ORDER BY cnt DESC"

            _OleDbCommand.CommandText = sql
            Using OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                tbl_DeptIssuedetl.Load(OleDbDataReader)
            End Using


            Return tbl_DeptIssuedetl
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts one department's tickets per subgroup, with the highest count first. Both bounds are
    ''' day/month/year text parsed with the dd/mm/yyyy mask. The end day counts in full because the
    ''' ticket date is truncated.
    ''' </summary>
    Function GetDeptGroupDetl(ByVal FromDt As String, ByVal ToDt As String, ByVal Dept As String) As DataTable
        Dim sql As String = ""
        Dim tbl_DeptGroupdetl As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Dept = Replace(Dept, "'", "''")
            FromDt = Replace(FromDt, "'", "''")
            ToDt = Replace(ToDt, "'", "''")

            sql += "SELECT Crmtickets.sg_code, "
            sql += "  Fbsubgroup.Sgc_Desc SGDESC, "
            sql += "  COUNT(*) cnt "
            sql += "FROM Crmtickets, "
            sql += "  FBSUBGROUP "
            ' Tickets whose SG_CODE has no FBSUBGROUP row are not counted.
            sql += "WHERE Crmtickets.Sg_Code=Fbsubgroup.Sg_Code "
            sql += "AND crmtickets.GR_CODE          ='" & Dept & "' "
            sql += "AND TRUNC(CRMTICKETS.TSD_DATE) >= TO_DATE ('" & FromDt & "', 'dd/mm/yyyy') "
            sql += "AND TRUNC(CRMTICKETS.TSD_DATE) <= TO_DATE ('" & ToDt & "', 'dd/mm/yyyy') "
            sql += "GROUP BY Crmtickets.sg_code, "
            sql += "  Fbsubgroup.Sgc_Desc "
            sql += "ORDER BY cnt DESC "


            _OleDbCommand.CommandText = sql
            Using OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                tbl_DeptGroupdetl.Load(OleDbDataReader)
            End Using


            Return tbl_DeptGroupdetl
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one module's menu rows, or Nothing after logging an error. Web menu entries and
    ''' dynamic report entries are joined with UNION ALL. Report entries all point to the same
    ''' report form page and carry their RPT_CODE as ReportCode, while web menu entries carry -1.
    ''' The parameters are untyped, so each is converted with CStr before quote doubling. UserName
    ''' is used only to pick the branch.
    ''' </summary>
    Function GetUserMenuData(ByVal HoCode, ByVal UserId, ByVal UserName, ByVal sModule, ByVal ReportType, ByVal MenuType)
        Dim objAppSett As New AppSettings
        Dim OraCon As New OleDb.OleDbConnection
        Dim OraCmd As New OleDb.OleDbCommand
        Dim DataTable As New DataTable
        Dim sql As String = ""
        Dim CentalHoFlg As String = ""
        Try
            OraCon.ConnectionString = objAppSett.GetConnectionString()
            OraCon.Open()
            OraCmd.Connection = OraCon

            ReportType = Replace(CStr(ReportType), "'", "''")
            sModule = Replace(CStr(sModule), "'", "''")
            MenuType = Replace(CStr(MenuType), "'", "''")
            UserId = Replace(CStr(UserId), "'", "''")
            HoCode = Replace(CStr(HoCode), "'", "''")

            ' ReportType may be a comma-separated list. Turning each comma into ',' builds an IN
            ' list, so E,R becomes ('E','R') in the query.
            ReportType = ReportType.Replace(",", "','")
            ' The query has no WHERE clause, so ExecuteScalar gives the first column of the first
            ' row, and NVL turns a null flag into N. If HOSPITAL has no rows, the flag stays
            ' Nothing and the test below takes the userclinics branch.
            sql = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
            OraCmd.CommandText = sql
            CentalHoFlg = OraCmd.ExecuteScalar

            ' These two user names get every entry of the module with no rights check. All other
            ' users go through webrights in the Else branch.
            If UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR" Then
                sql = " Select * From ( "
                sql += " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,"
                sql += " NVL(A.CMENU_URL,' ') MenuURL, b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode,NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID "
                sql += " From WebMenu A,submenu B where A.CMODULE=B.CMODULE   "
                ' A blank MenuType adds no type filter, so entries of every menu type are
                ' returned.
                If MenuType.Trim.Length > 0 Then
                    sql += " AND B.CMENU_TYPE='" & MenuType.Trim & "' "
                End If
                sql += " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & sModule & "' AND B.ENTRY_REPORT in ('" & ReportType & "') "
                sql += " Union All "
                sql += " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../DynReport/DynReportForm.aspx' MenuUrl, "
                sql += " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode, '' CMENU_UNIQUEID From Mmreports A,Submenu B "
                ' The report half finds the module's MODL_CODE through its short name in
                ' Mmdynmodule.
                sql += " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME='" & sModule & "' AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                If MenuType.Trim.Length > 0 Then
                    sql += " AND B.CMENU_TYPE='" & MenuType.Trim & "' "
                End If
                sql += " AND B.CMODULE='" & sModule & "' AND B.ENTRY_REPORT in ('" & ReportType & "')) "
                ' Rows are sorted by the submenu's order, then by each entry's own order within
                ' that submenu.
                sql += "  Order By MenuGroupOrder,MenuOrder  "
            Else
                sql = " Select Menu.* from ( "
                sql += " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,NVL(A.CMENU_URL,'') MenuURL, "
                ' This branch adds a constant View column of 0 to both halves, so its rows have
                ' one more column than the super-user branch.
                sql += " b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode, NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID, 0 View from  "
                sql += " WebMenu A,submenu B where A.CMODULE=B.CMODULE "
                If MenuType.Trim.Length > 0 Then
                    sql += " AND B.CMENU_TYPE='" & MenuType.Trim & "' "
                End If
                sql += " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & sModule & "' AND B.ENTRY_REPORT in ('" & ReportType & "') "
                sql += " Union All "
                sql += " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../DynReport/DynReportForm.aspx' MenuUrl, "
                sql += " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode, '' CMENU_UNIQUEID,0 View From Mmreports A,Submenu B "
                sql += " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME='" & sModule & "' AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                If MenuType.Trim.Length > 0 Then
                    sql += " AND B.CMENU_TYPE='" & MenuType.Trim & "' "
                End If
                sql += " AND B.CMODULE='" & sModule & "' AND B.ENTRY_REPORT in ('" & ReportType & "')"
                ' The (+) marks make webrights an outer join, but requiring NVIEW = 1 then drops
                ' entries with no rights row. Only entries with a viewing right for the group
                ' chosen below remain.
                sql += " ) Menu, webrights where Menu.Module=webrights.CMODULE(+) and Menu.MenuId= webrights.NSUBMENU_ID(+) AND nvl(webrights.NVIEW,0) =1 AND nvl(webrights.NVIEW,0) =1 and "

                ' When the central flag is N, rights come from the user's group in users.
                ' Otherwise they come from the groups that userclinics grants this user at HoCode
                ' with NVIEW = 1.
                If CentalHoFlg = "N" Then
                    sql += "  webrights.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code='" & UserId & "')"
                Else
                    sql += "  webrights.GRP_KEY in ( Select GRP_KEY from userclinics where us_code='" & UserId & "' and MH_CODE='" & HoCode & "' and NVIEW=1  )"
                End If

                sql += "  order by MenuGroupOrder,MenuOrder "
            End If

            OraCmd.CommandText = sql
            Using oraReader As OleDb.OleDbDataReader = OraCmd.ExecuteReader
                DataTable.Load(oraReader)
            End Using

            OraCon.Close()
            Return DataTable

        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing instead of an exception here, so they must check for it before
            ' using the table.
            Return Nothing
        Finally
            OraCmd.Dispose()
            OraCon.Dispose()
        End Try

    End Function

End Class
