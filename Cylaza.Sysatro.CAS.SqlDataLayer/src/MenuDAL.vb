' Reads menu, module and access-rights data from an Oracle database through OLE DB and returns it
' as DataTables or single strings. Every public method follows the same cycle. It takes the
' connection string from AppSettings and opens a fresh connection. It then builds one SQL
' statement by concatenating caller values escaped through SqlText and loads the reader into a new
' DataTable. Finally it disposes the command and connection. No state is shared between calls, so
' the methods can be called in any order. On any exception the details and the current request URL
' go to AppSettings.SaveTextToFile and the method returns Nothing, so callers must test the result
' for Nothing rather than catch.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports System.Web.HttpContext


''' <summary>
''' Instances hold no fields; each method creates its own AppSettings, command and connection, so
''' one MenuDAL can serve many calls.
''' </summary>
Public Class MenuDAL

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a SQL string literal, e.g. O'Neil
    ''' becomes O''Neil; it adds no surrounding quotes, so each call site wraps the result in quotes
    ''' itself.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing is passed back unchanged, so a Nothing argument is concatenated into the SQL as
        ' an empty literal instead of throwing here.
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns one module's menu entries for a user, with regular WebMenu pages and dynamic report
    ''' entries in one table. Its columns are Module, MenuGroup, MenuName, MenuId, MenuURL,
    ''' MenuGroupId, MenuGroupOrder, MenuOrder, ReportCode, CMENU_UNIQUEID and WMC_TOOLBUTTON. Two
    ''' privileged user names see every entry; everyone else sees only entries granted to their
    ''' groups.
    ''' </summary>
    Public Function GetUserMenuData(ByVal HoCode As String, ByVal UserId As String, _
                                    ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As String = "E", _
                                    Optional ByVal MenuType As String = "") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtUserMenu As DataTable
        Dim strSql As String
        Dim HospitalCentral As String = ""
        cmdDb = New OleDbCommand
        dtUserMenu = New DataTable
        strSql = ""
        Try
            ' Closing explicitly before returning frees the connection at once; Finally still
            ' disposes both objects on every path, including after an exception.
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            ' Quotes are doubled first and commas turned into quote-comma-quote afterwards. A list
            ' like "E,S" therefore becomes E','S and, inside the surrounding quotes below, yields
            ' IN ('E','S'). Reversing the two steps would double the inserted quotes and break the
            ' list.
            ReportType = SqlText(ReportType).Replace(",", "','")
            ' The central-hospital flag decides below which table supplies the user's groups; NVL
            ' maps a null flag to 'N', and with no WHERE clause ExecuteScalar returns the first
            ' row's value.
            strSql = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
            cmdDb.CommandText = strSql
            HospitalCentral = CStr(cmdDb.ExecuteScalar)
            ' The comparison trims and upper-cases, so the two names match in any case or with
            ' surrounding spaces; a UserName of Nothing throws here and ends in the Catch.
            If (UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR") Then
                strSql = " Select * From ( "
                strSql &= " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,"
                ' The [MISURL] token in stored URLs is replaced by HOC_HMSSPATH from the Hospital
                ' row, which is why Hospital is joined with no join condition.
                strSql &= " Replace(nvl(a.cmenu_url,''),'[MISURL]',HOC_HMSSPATH) MenuURL, b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode,NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID,nvl(WMC_TOOLBUTTON,'N') WMC_TOOLBUTTON"
                strSql &= " From WebMenu A,submenu B,Hospital where A.CMODULE=B.CMODULE   "
                If MenuType.Trim.Length > 0 Then
                    strSql &= " AND B.CMENU_TYPE='" & SqlText(MenuType.Trim()) & "' "
                End If
                ' ReportType gets no further SqlText call because it was already escaped and
                ' expanded into a quoted list above.
                strSql &= " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & SqlText(sModule) & "' AND B.ENTRY_REPORT in ('" & ReportType & "') "
                strSql &= " Union All "
                ' The second half of the union lists dynamic reports. Each report row points to
                ' the fixed DynReportForm page and carries its RPT_CODE, while WebMenu rows carry
                ' -1 as ReportCode, so callers can tell the two kinds apart by that column. Both
                ' halves must keep the same column count and order for UNION ALL.
                strSql &= " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../DynReport/DynReportForm.aspx' MenuUrl, "
                strSql &= " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode, '' CMENU_UNIQUEID,'N' WMC_TOOLBUTTON From Mmreports A,Submenu B "
                ' The correlated subquery maps the module short name to its MODL_CODE through
                ' Mmdynmodule.
                strSql &= " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME='" & SqlText(sModule) & "' AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                If MenuType.Trim.Length > 0 Then
                    strSql &= " AND B.CMENU_TYPE='" & SqlText(MenuType.Trim()) & "' "
                End If
                strSql &= " AND B.CMODULE='" & SqlText(sModule) & "' AND B.ENTRY_REPORT in ('" & ReportType & "')) "
                ' Ordering is applied to the outer select so pages and reports interleave by group
                ' order, then item order, then group id.
                strSql &= "  Order By MenuGroupOrder,MenuOrder,MENUGROUPID  "
            Else
                ' For other users the same union is wrapped as Menu and outer-joined to webrights
                ' on module and submenu id.
                strSql = " Select Menu.* from ( "
                strSql &= " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,Replace(nvl(a.cmenu_url,''),'[MISURL]',HOC_HMSSPATH) MenuURL, "
                strSql &= " b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode, NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID,nvl(WMC_TOOLBUTTON,'N') WMC_TOOLBUTTON from  "
                strSql &= " WebMenu A,submenu B,Hospital where A.CMODULE=B.CMODULE "
                If MenuType.Trim.Length > 0 Then
                    strSql &= " AND B.CMENU_TYPE='" & SqlText(MenuType.Trim()) & "' "
                End If
                strSql &= " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & SqlText(sModule) & "' AND B.ENTRY_REPORT in ('" & ReportType & "') "
                strSql &= " Union All "
                strSql &= " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../DynReport/DynReportForm.aspx' MenuUrl, "
                strSql &= " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode, '' CMENU_UNIQUEID,'N' WMC_TOOLBUTTON From Mmreports A,Submenu B "
                strSql &= " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME='" & SqlText(sModule) & "' AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                If MenuType.Trim.Length > 0 Then
                    strSql &= " AND B.CMENU_TYPE='" & SqlText(MenuType.Trim()) & "' "
                End If
                strSql &= " AND B.CMODULE='" & SqlText(sModule) & "' AND B.ENTRY_REPORT in ('" & ReportType & "')"
                ' The GRP_KEY condition appended next tests a webrights column in the WHERE
                ' clause. Rows with no matching webrights entry therefore have a null GRP_KEY and
                ' are dropped, so only entries granted to one of the user's groups remain.
                strSql &= " ) Menu, webrights where Menu.Module=webrights.CMODULE(+) and Menu.MenuId= webrights.NSUBMENU_ID(+) and "

                ' When the flag is 'N', the single group comes from users, with null mapped
                ' through NVL. Any other flag, including a missing HOSPITAL row, takes the groups
                ' the user holds at clinic HoCode in userclinics.
                If HospitalCentral = "N" Then
                    strSql &= "  webrights.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code='" & SqlText(UserId) & "')"
                Else
                    strSql &= "  webrights.GRP_KEY in ( Select GRP_KEY from userclinics where us_code='" & SqlText(UserId) & "' and MH_CODE='" & SqlText(HoCode) & "')"
                End If

                strSql &= "  order by MenuGroupOrder,MenuOrder,MENUGROUPID "
            End If

            cmdDb.CommandText = strSql

            ' Load consumes the whole reader, and the Using block closes it before the connection
            ' is closed.
            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtUserMenu.Load(dr)
            End Using
            objConn.Close()
            Return dtUserMenu
        Catch ex As Exception
            ' The exception is not rethrown, so a failed query and any other error both reach the
            ' caller only as Nothing.
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the HKC_ENABLEUSERGROUPWISERIGHTS flag for hospital HoCode, giving 'N' when the
    ''' column is null.
    ''' </summary>
    Public Function GetEnableUserSettingsParam(ByVal HoCode As String) As String
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSql As String = ""
        Dim strEnableUserSetting As String
        cmdDb = New OleDbCommand
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            strSql = " Select NVL(HKC_ENABLEUSERGROUPWISERIGHTS,'N') HKC_ENABLEUSERGROUPWISERIGHTS from HKPARAMETER where MH_CODE='" & SqlText(HoCode) & "'"
            cmdDb.CommandText = strSql
            ' With no HKPARAMETER row for HoCode, ExecuteScalar returns Nothing and so does this
            ' method, the same value an error produces.
            strEnableUserSetting = CStr(cmdDb.ExecuteScalar)
            Return strEnableUserSetting
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct modules a user may open, with group description, group code and sort
    ''' keys, ordered by SORTORDER then MGN_ORDER.
    ''' </summary>
    Public Function GetUserModules(ByVal HospitalCode As String, ByVal UserId As String, ByVal UserName As String) As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtUserModules As DataTable
        Dim strSql As String = ""
        cmdDb = New OleDbCommand
        dtUserModules = New DataTable
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            If (UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR") Then
                ' Privileged users get every module that has at least one WebMenu page or one
                ' dynamic report. The outer DISTINCT removes duplicates that UNION ALL keeps when
                ' a module appears in several branches, and NVL gives modules without a group the
                ' code '1'.
                strSql = " Select  distinct MODL_CODE,MODL_NAME,SHT_NAME,SORTORDER,MENUGROUP,NVL(MG_CODE,'1') MG_CODE,MGN_ORDER From ( "
                strSql &= " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER,NVL(C.MGC_DESC,' ') MENUGROUP,C.MG_CODE,C.MGN_ORDER "
                strSql &= " From WebMenu A,MMDYNMODULE B,MODULEGROUPS C where A.CMODULE=B.SHT_NAME AND B.MG_CODE= C.MG_CODE(+)    "
                strSql &= " Union All  "
                strSql &= " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER,NVL(C.MGC_DESC,' ') MENUGROUP,C.MG_CODE,C.MGN_ORDER From Mmreports A,Mmdynmodule B,MODULEGROUPS C  "
                strSql &= " Where A.MODL_CODE=B. MODL_CODE AND B.MG_CODE= C.MG_CODE(+) "
                strSql &= " union all     Select  A.MODL_CODE, "
                strSql &= "  A.MODL_NAME, A.SHT_NAME,A.SORTORDER,  NVL (B.MGC_DESC, ' ') MENUGROUP, B.MG_CODE, "
                ' The third branch always adds the module whose short name is 'MI', whatever menus
                ' or rights exist.
                strSql &= "  B.MGN_ORDER from  Mmdynmodule A,MODULEGROUPS B  where       A.MG_CODE = B.MG_CODE(+)  and   SHT_NAME ='MI'    "
                strSql &= " ) order by SORTORDER,MGN_ORDER "

            Else
                ' For other users both branches join webrights, keeping a module only if one of
                ' its pages or reports is granted to one of the user's groups.
                strSql = " Select  distinct MODL_CODE,MODL_NAME,SHT_NAME,SORTORDER,MENUGROUP,NVL(MG_CODE,'1') MG_CODE,MGN_ORDER From (  "
                strSql &= " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER,NVL(D.MGC_DESC,' ') MENUGROUP,D.MG_CODE,D.MGN_ORDER "
                strSql &= " From WebMenu A,MMDYNMODULE B,webrights C,MODULEGROUPS D where A.CMODULE=B.SHT_NAME and A.CMODULE=C.CMODULE AND B.MG_CODE= D.MG_CODE(+)    "
                ' Unlike the menu queries, the group set here is always the user's own group from
                ' users combined with their userclinics groups for HospitalCode; the
                ' central-hospital flag is not read.
                strSql &= " and  C.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code='" & SqlText(UserId) & "'"
                strSql &= " union all Select GRP_KEY from userclinics where us_code='" & SqlText(UserId) & "' and MH_CODE='" & SqlText(HospitalCode) & "') "
                strSql &= " Union All  "
                strSql &= " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER,NVL(D.MGC_DESC,' ') MENUGROUP,D.MG_CODE,D.MGN_ORDER From Mmreports A,Mmdynmodule B,webrights C,MODULEGROUPS D  "
                ' Reports are matched to rights by RPT_SUBID against NSUBMENU_ID and by module
                ' short name against CMODULE.
                strSql &= " Where A.MODL_CODE=B. MODL_CODE and A.RPT_SUBID=C.NSUBMENU_ID and B.SHT_NAME=C.CMODULE AND B.MG_CODE= D.MG_CODE(+)  "
                strSql &= " and  C.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code='" & SqlText(UserId) & "'"
                strSql &= " union all Select GRP_KEY from userclinics where us_code='" & SqlText(UserId) & "' and MH_CODE='" & SqlText(HospitalCode) & "') "
                strSql &= " union all     Select  A.MODL_CODE, "
                strSql &= "  A.MODL_NAME, A.SHT_NAME, "
                strSql &= "  A.SORTORDER,  NVL (B.MGC_DESC, ' ') MENUGROUP,   B.MG_CODE, "
                strSql &= "  B.MGN_ORDER from  Mmdynmodule A,MODULEGROUPS B  where       A.MG_CODE = B.MG_CODE(+)  and   SHT_NAME ='MI'    "
                strSql &= " ) order by SORTORDER,MGN_ORDER "
            End If

            cmdDb.CommandText = strSql
            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtUserModules.Load(dr)
            End Using
            objConn.Close()
            Return dtUserModules
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns MMDYNMODULE rows ordered by name. An empty or blank ModuleCode returns all rows;
    ''' otherwise only the row whose short name equals the trimmed code is returned. A ModuleCode of
    ''' Nothing throws on Trim inside Try, so the result is then Nothing.
    ''' </summary>
    Public Function GetModuleName(Optional ByVal ModuleCode As String = "") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtUserModules As DataTable
        Dim strSql As String = ""
        cmdDb = New OleDbCommand
        dtUserModules = New DataTable
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            strSql = " SELECT MODL_CODE, "
            strSql &= "       MODL_NAME, "
            strSql &= "       ACTIVE, "
            strSql &= "       SHT_NAME, "
            strSql &= "       SORTORDER "
            strSql &= "  FROM MMDYNMODULE "
            If ModuleCode.Trim.Length > 0 Then
                strSql &= "  WHERE SHT_NAME= '" & SqlText(ModuleCode.Trim) & "' "
            End If
            strSql &= "  ORDER BY MODL_NAME ASC "
            cmdDb.CommandText = strSql
            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtUserModules.Load(dr)
            End Using
            objConn.Close()
            Return dtUserModules
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active EMR menus with their active submenus, ordered by menu sort order and then
    ''' submenu sort order.
    ''' </summary>
    Public Function GetEmrMenu(ByVal UserId As String, ByVal UserName As String, Optional ByVal menuOrder As String = "C") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtEMRmenu As DataTable
        Dim strSql As String = ""
        cmdDb = New OleDbCommand
        dtEMRmenu = New DataTable
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            If (UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR") Then
                strSql = "Select A.EMC_MENUNAME MenuName,A.EMC_MENUDISPNAME MenuDisplayName,B.EMC_SUBMENUNAME SubmenuName ,B.EMC_SUBMENUDISPNAME SubmenuDisplayName,A.EMC_PARAM,B.EDC_PARAM  from emrmenumast A ,emrmenudet B "
                ' The (+) markers make the submenu join outer, status test included, so a menu
                ' with no active submenu still returns one row with null submenu columns.
                strSql &= " where A.EMN_SLNO=B.EMN_SLNO (+) and A.EMC_MENUSTATUS='Y' and B.EMC_SUBMENUSTATUS(+)='Y' "

                ' menuOrder selects the display type. Rows typed 'B' or with no type are always
                ' included, e.g. the default "C" gives IN ('C','B').
                strSql &= " and nvl(EMC_DISPLAYTYPE, 'B') IN ('" & SqlText(menuOrder) & "', 'B')"
                'Note: B is for both user type.

                strSql &= " order by A.EMN_MENUSORTORDER,B.EMN_SUBMENUSORTORDER "
            Else
                strSql = "Select A.EMC_MENUNAME MenuName,A.EMC_MENUDISPNAME MenuDisplayName,B.EMC_SUBMENUNAME SubmenuName ,B.EMC_SUBMENUDISPNAME SubmenuDisplayName,A.EMC_PARAM,B.EDC_PARAM  from emrmenumast A ,emrmenudet B "
                strSql &= " where A.EMN_SLNO=B.EMN_SLNO (+) and A.EMC_MENUSTATUS='Y' and B.EMC_SUBMENUSTATUS(+)='Y' "

                strSql &= " and nvl(EMC_DISPLAYTYPE, 'B') IN ('" & SqlText(menuOrder) & "', 'B')"
                'Note: B is for both user type.

                strSql &= " order by A.EMN_MENUSORTORDER,B.EMN_SUBMENUSORTORDER "
            End If
            cmdDb.CommandText = strSql
            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtEMRmenu.Load(dr)
            End Using
            objConn.Close()
            Return dtEMRmenu
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up WebMenu rows by unique id, optionally limited to module sModule; an empty sModule
    ''' skips that filter.
    ''' </summary>
    Public Function GetMenuDetails(ByVal UniqueId As String, Optional ByVal sModule As String = "") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtUserModules As DataTable
        Dim strSql As String = ""
        cmdDb = New OleDbCommand
        dtUserModules = New DataTable
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            ' No ordering is applied, so when several rows match, their order is left to the
            ' database.
            strSql = "SELECT CMODULE,NSUBMENU_ID,NMAIN_MENU,CMENU_URL FROM WEBMENU "
            strSql &= " WHERE CMENU_UNIQUEID='" & SqlText(UniqueId) & "'"
            If sModule <> "" Then
                strSql &= " AND CMODULE='" & SqlText(sModule) & "'"
            End If
            cmdDb.CommandText = strSql
            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtUserModules.Load(dr)
            End Using
            objConn.Close()
            Return dtUserModules
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the submenu groups of module _MoCode, optionally only those of menu type _MenuType,
    ''' ordered by menu order and then name.
    ''' </summary>
    Public Function GetAllSubMenu(ByVal _MoCode As String, Optional ByVal _MenuType As String = "") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtUserModules As DataTable
        Dim strSql As String = ""
        cmdDb = New OleDbCommand
        dtUserModules = New DataTable
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            strSql = "SELECT NMAIN_MENU,SUBMENU_NAME FROM SUBMENU "
            strSql &= "WHERE CMODULE='" & SqlText(_MoCode) & "' "
            If _MenuType <> "" Then
                strSql &= "AND CMENU_TYPE='" & SqlText(_MenuType) & "' "
            End If
            strSql &= " ORDER BY NMENU_ORDER,SUBMENU_NAME"
            cmdDb.CommandText = strSql

            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtUserModules.Load(dr)
            End Using
            objConn.Close()
            Return dtUserModules
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Treatment-summary variant of GetUserMenuData. WebMenu rows are inner-joined to
    ''' summarydisporder on CMENU_UNIQUEID, so only pages with a summary entry appear, and display,
    ''' print, weightage and transaction columns are added. Dynamic reports are not included, and
    ''' stored URLs come back without the [MISURL] replacement.
    ''' </summary>
    Public Function GetEMRUserMenuData(ByVal HoCode As String, ByVal UserId As String, _
                                       ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As String = "E", _
                                    Optional ByVal MenuType As String = "", Optional ByVal MenuName As String = "", Optional ByVal EdnType As String = "", Optional ByVal DpCode As String = "") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim cmdDb As OleDbCommand
        Dim objConn As New OleDbConnection
        Dim dtUserMenu As DataTable
        Dim strSql As String
        Dim HospitalCentral As String = ""
        cmdDb = New OleDbCommand
        dtUserMenu = New DataTable
        strSql = ""
        Try
            objConn.ConnectionString = clsAppSettings.GetConnectionString()
            objConn.Open()
            cmdDb.Connection = objConn
            ReportType = SqlText(ReportType).Replace(",", "','")
            strSql = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
            cmdDb.CommandText = strSql
            ' The flag is read for both kinds of user but only the non-privileged branch uses it.
            HospitalCentral = CStr(cmdDb.ExecuteScalar)
            If (UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR") Then
                strSql = " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,"
                strSql &= " NVL(A.CMENU_URL,' ') MenuURL, b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode,"
                strSql &= " NVL(A.CMENU_UNIQUEID,'') CMENU_UNIQUEID,nvl(WMC_TOOLBUTTON,'N') WMC_TOOLBUTTON,"
                strSql &= " SDC_MENUNAME,EDN_TYPE,nvl(SDC_DISPSTATUS,'N') DispStatus,nvl(SDC_PRINTSTATUS,'N') PrintStatus,nvl(SDN_WEIGHTAGE,0) SDN_WEIGHTAGE,SDC_TransactionName "
                strSql &= " From WebMenu A,submenu B,summarydisporder where A.CMODULE=B.CMODULE and A.CMENU_UNIQUEID=summarydisporder.CMENU_UNIQUEID   "
                If MenuType.Trim.Length > 0 Then
                    strSql &= " AND B.CMENU_TYPE='" & SqlText(MenuType.Trim()) & "' "
                End If
                ' EdnType takes precedence, so when it is given MenuName is ignored. Val turns it
                ' into a number placed unquoted in the SQL, e.g. "12" gives 12, "12abc" gives 12
                ' and "abc" gives 0.
                If EdnType.Trim.Length > 0 Then
                    strSql &= " AND summarydisporder.EDN_TYPE=" & Val(EdnType) & " "
                ElseIf MenuName.Trim.Length > 0 Then
                    ' Both sides are upper-cased, so menu names match regardless of case.
                    strSql &= " AND upper(summarydisporder.SDC_MENUNAME)='" & SqlText(MenuName.Trim().ToUpper()) & "' "
                End If
                ' Only rows of this one fixed summary type are ever returned.
                strSql &= " AND summarydisporder.SDC_TYPE='TREATMENT SUMMARY' "

                ' DpCode is trimmed only for the emptiness test; the value inserted keeps any
                ' surrounding spaces.
                If DpCode.Trim() <> "" Then
                    strSql &= " AND summarydisporder.DP_CODE='" & SqlText(DpCode) & "' "
                End If

                strSql &= " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & SqlText(sModule) & "' AND B.ENTRY_REPORT in ('" & ReportType & "') "
                strSql &= "  Order By MenuGroupOrder,SDN_ORDER,MenuOrder,MENUGROUPID  "
            Else
                ' SDN_ORDER is selected inside this subquery, unlike the privileged branch,
                ' because the outer ORDER BY can only see the columns of Menu.
                strSql = " Select Menu.* from ( "
                strSql &= " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,NVL(A.CMENU_URL,'') MenuURL, "
                strSql &= " b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode, NVL(A.CMENU_UNIQUEID,'') CMENU_UNIQUEID,"
                strSql &= " nvl(WMC_TOOLBUTTON,'N') WMC_TOOLBUTTON,SDC_MENUNAME,EDN_TYPE,nvl(SDC_DISPSTATUS,'N') DispStatus,nvl(SDC_PRINTSTATUS,'N') PrintStatus,"
                strSql &= " SDN_ORDER,nvl(SDN_WEIGHTAGE,0) SDN_WEIGHTAGE,SDC_TransactionName from  "
                strSql &= " WebMenu A,submenu B,summarydisporder where A.CMODULE=B.CMODULE  and A.CMENU_UNIQUEID=summarydisporder.CMENU_UNIQUEID "
                If MenuType.Trim.Length > 0 Then
                    strSql &= " AND B.CMENU_TYPE='" & SqlText(MenuType.Trim()) & "' "
                End If
                If EdnType.Trim.Length > 0 Then
                    strSql &= " AND summarydisporder.EDN_TYPE=" & Val(EdnType) & " "
                ElseIf MenuName.Trim.Length > 0 Then
                    strSql &= " AND upper(summarydisporder.SDC_MENUNAME)='" & SqlText(MenuName.Trim().ToUpper()) & "' "
                End If
                strSql &= " AND summarydisporder.SDC_TYPE='TREATMENT SUMMARY' "

                If DpCode.Trim() <> "" Then
                    strSql &= " AND summarydisporder.DP_CODE='" & SqlText(DpCode) & "' "
                End If

                strSql &= " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & SqlText(sModule) & "' AND B.ENTRY_REPORT in ('" & ReportType & "') "

                ' As in GetUserMenuData, the GRP_KEY test in the WHERE clause drops rows that
                ' found no webrights entry, leaving only entries granted to the user's groups.
                strSql &= " ) Menu, webrights where Menu.Module=webrights.CMODULE(+) and Menu.MenuId= webrights.NSUBMENU_ID(+) and "

                If HospitalCentral = "N" Then
                    strSql &= "  webrights.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code='" & SqlText(UserId) & "')"
                Else
                    strSql &= "  webrights.GRP_KEY in ( Select GRP_KEY from userclinics where us_code='" & SqlText(UserId) & "' and MH_CODE='" & SqlText(HoCode) & "')"
                End If

                strSql &= "  order by MenuGroupOrder,SDN_ORDER,MenuOrder,MENUGROUPID "
            End If
            cmdDb.CommandText = strSql
            Using dr As OleDbDataReader = cmdDb.ExecuteReader
                dtUserMenu.Load(dr)
            End Using
            objConn.Close()
            Return dtUserMenu
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdDb.Dispose()
            objConn.Dispose()
        End Try
    End Function

End Class
