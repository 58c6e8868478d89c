' Reads and writes histopathology entry settings, dashboard definitions, per-group dashboard
' rights, scan-result visit dates and result print blocks through OleDb, using Oracle SQL
' functions such as NVL, DECODE, CHR and TRUNC. Each method opens its own connection from
' AppSettings.GetConnectionString and binds values to positional ? placeholders. Reads return a
' DataTable, or Nothing after logging the error through SaveTextToFile. Writes run every statement
' in one transaction and return True on commit or False after rollback. GetgroupCodeForUser
' supplies a group key, GetDashboardSettings reads that group's rights over the master defaults,
' and SaveDashboardRights rewrites those rights.
#Region "Imports"

Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.IO
Imports System.Web
#End Region

Partial Public Class LabResultDAL

#Region "Variables"
#End Region

#Region "21-12-2015"


    ''' <summary>
    ''' Applies every DTO in the list as one transaction, so either all rows update or none do. An
    ''' empty list commits nothing and returns True. A DTO whose Slno matches no row updates zero
    ''' rows without raising an error.
    ''' </summary>
    Public Function UpdateHistoSetting(LbHstoSetingDtoList As List(Of HistopatholySettingDTO)) As Boolean
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()
        Dim oOleDbTransaction As OleDbTransaction

        Dim isSuccess As Integer
        Dim insCmd As String = ""
        isSuccess = 0
        ' The connection is opened before the Try block, so a failure in GetConnectionString, Open
        ' or BeginTransaction reaches the caller as an exception instead of being logged and
        ' turned into False.
        oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
        oOleDbConnection.Open()
        oOleDbCommand.Connection = oOleDbConnection
        ' The command is enlisted in the transaction here, before the loop, because OleDb rejects
        ' commands on a connection with a pending transaction unless they carry that transaction.
        oOleDbTransaction = oOleDbConnection.BeginTransaction
        oOleDbCommand.Transaction = oOleDbTransaction

        Try

            ' One command object is reused for every DTO, so only its text and parameters change
            ' between iterations.
            For Each dto In LbHstoSetingDtoList
                insCmd = " update HISTOPATHOENTRY_SETTING set "
                insCmd += " HPC_DISPNAME= ? ,"
                insCmd += " HPC_REALNAME= ? ,"
                insCmd += " HPC_STATUS= ? "
                insCmd += " where HP_SLNO= ? "
                oOleDbCommand.CommandText = insCmd
                ' Clearing is required because the command is reused: without it the second DTO
                ' would bind eight values to four placeholders.
                oOleDbCommand.Parameters.Clear()
                ' OleDb binds by position, not by name, so these four AddWithValue calls must stay
                ' in the same order as the ? marks in the SQL. Apostrophes are removed from the
                ' two name fields before binding, so "Dr's note" is stored as "Drs note". A
                ' Nothing Dsipaly or RealName throws here and rolls back the whole batch.
                oOleDbCommand.Parameters.AddWithValue("HPC_DISPNAME", dto.Dsipaly.Replace("'", ""))
                oOleDbCommand.Parameters.AddWithValue("HPC_REALNAME", dto.RealName.Replace("'", ""))
                oOleDbCommand.Parameters.AddWithValue("HPC_STATUS", dto.Status)
                oOleDbCommand.Parameters.AddWithValue("HP_SLNO", dto.Slno)
                oOleDbCommand.ExecuteNonQuery()
            Next

            ' Commit is reached only when every ExecuteNonQuery succeeded, and any exception in
            ' the loop goes to the Rollback below instead.
            oOleDbTransaction.Commit()
            Return True
        Catch ex As Exception
            ' The transaction is rolled back before logging, so a failure while writing the log
            ' cannot leave uncommitted updates pending on the connection.
            oOleDbTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oOleDbConnection.Close()
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


#End Region
#Region "6-02-2017"
    ''' <summary>
    ''' Returns the active dashboards defined for one module, in their default order. A Nothing
    ''' ModuleName is bound as an empty string, which matches only rows whose CMODULE compares equal
    ''' to it. The result holds no per-group overrides; GetDashboardSettings adds those.
    ''' </summary>
    Function GetDashboardMaster(ModuleName As String) As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()

        Dim oReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable()

        Dim strSQLQuery As String = ""
        Dim strErrorQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' DBN_DEFAULTORDER, DBC_DEFAULTGRAPHTYPE and DBC_GRAPHDIMENSION are aliased to
            ' DISPLAYORDER, GRAPHTYPE and GRAPHDIMENSION, the same column names
            ' GetDashboardSettings returns, so callers can read either table the same way.
            strSQLQuery = " SELECT DB_CODE, "
            strSQLQuery += "         DBC_DISPLAYNAME, "
            strSQLQuery += "         DBC_DASHBOARDNOTE, "
            ' DASHBOARDNAOTES joins the display name and the note with a colon and a line feed
            ' (CHR(10)), so name "Sales" and note "Monthly" give "Sales:" and "Monthly" on
            ' separate lines.
            strSQLQuery += "         (DBC_DISPLAYNAME || ':' ||CHR (10)|| DBC_DASHBOARDNOTE) DASHBOARDNAOTES, "
            strSQLQuery += "         DBN_DEFAULTORDER DISPLAYORDER, "
            strSQLQuery += "         DBC_DEFAULTGRAPHTYPE GRAPHTYPE, "
            strSQLQuery += "         DBC_GRAPHDIMENSION GRAPHDIMENSION"
            strSQLQuery += "    FROM DASHBOARDMASTER "
            ' NVL maps a null DBC_ACTIVE to 'N', so only rows explicitly marked 'Y' are listed.
            strSQLQuery += "   WHERE CMODULE = ? AND NVL (DBC_ACTIVE, 'N') = 'Y' "
            strSQLQuery += "ORDER BY DBN_DEFAULTORDER "
            oOleDbCommand.CommandText = strSQLQuery
            oOleDbCommand.Parameters.AddWithValue("CMODULE", If(ModuleName, ""))

            ' DataTable.Load consumes the whole reader inside the Using block, so the connection
            ' can be closed right after without losing rows.
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The query text is logged in a second entry so the failing statement can be
            ' inspected. The bound values are not included, because they live only in the
            ' parameters.
            oAppSettings.SaveTextToFile(strSQLQuery, Nothing, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Type selects the mode. "Add" inserts every DTO as given. "Edit" first deletes the group's
    ''' existing rights for dashboards of CModule and then inserts only complete DTOs. Any other
    ''' Type runs no SQL, yet still commits and returns True. The declared return type is Object,
    ''' but only True or False are returned.
    ''' </summary>
    Function SaveDashboardRights(LstDashboardDto As List(Of DasboardRightsDto), Type As String, Optional ByVal CModule As String = "LR", Optional ByVal UserGroup As String = "") As Object
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()
        Dim oOleDbTransaction As OleDbTransaction

        Dim isSuccess As Integer
        Dim insCmd As String = ""
        isSuccess = 0
        ' As in UpdateHistoSetting, connection and transaction setup sit outside the Try, so their
        ' failures propagate instead of returning False.
        oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
        oOleDbConnection.Open()
        oOleDbCommand.Connection = oOleDbConnection
        oOleDbTransaction = oOleDbConnection.BeginTransaction
        oOleDbCommand.Transaction = oOleDbTransaction

        Try
            ' The Add branch does not delete first, so adding a DB_CODE and UG_KEY pair that
            ' already exists creates a second row or fails on a unique constraint, and a failure
            ' rolls back the whole list.
            If Type = "Add" Then
                For Each dto In LstDashboardDto
                    With dto
                        insCmd = " INSERT INTO DASHBOARDRIGHTS (DB_CODE, "
                        insCmd += "                       UG_KEY, "
                        insCmd += "                       DRN_DISPLAYORDER, "
                        insCmd += "                       DRC_GRAPHTYPE, "
                        insCmd += "                       DRC_GRAPHDIMENSION) "
                        insCmd += "     VALUES (?, "
                        insCmd += "             ?, "
                        insCmd += "             ?, "
                        insCmd += "             ?, "
                        insCmd += "             ?) "

                        oOleDbCommand.CommandText = insCmd
                        oOleDbCommand.Parameters.Clear()
                        oOleDbCommand.Parameters.AddWithValue("DB_CODE", dto.DSlno)
                        oOleDbCommand.Parameters.AddWithValue("UG_KEY", dto.GrpKey)
                        oOleDbCommand.Parameters.AddWithValue("DRN_DISPLAYORDER", dto.DispOrder)
                        ' A Nothing graph type or dimension is stored as an empty string. At read
                        ' time NVL falls back to the master default only for null values, so the
                        ' fallback applies only where Oracle stores the empty string as null.
                        oOleDbCommand.Parameters.AddWithValue("DRC_GRAPHTYPE", If(dto.GrpType, ""))
                        oOleDbCommand.Parameters.AddWithValue("DRC_GRAPHDIMENSION", If(dto.GrpDimension, ""))
                        oOleDbCommand.ExecuteNonQuery()


                    End With
                Next
            ElseIf Type = "Edit" Then

                ' The delete and count are scoped by the UserGroup argument, while each inserted
                ' row takes its key from dto.GrpKey. The two must hold the same group for Edit to
                ' replace rights rather than add to them. A Nothing UserGroup throws at Trim, and
                ' the catch then rolls back.
                Dim Usrgrpid As String
                Usrgrpid = UserGroup
                ' Counting limits the delete to dashboards of this module, so rights the group
                ' holds in other modules are kept.
                insCmd = "SELECT COUNT(*) FROM DASHBOARDRIGHTS "
                insCmd += "     WHERE  "
                insCmd += "           UG_KEY  = ?  AND "
                insCmd += "           DB_CODE IN( SELECT DB_CODE FROM DASHBOARDMASTER WHERE CMODULE=?) "
                oOleDbCommand.CommandText = insCmd
                oOleDbCommand.Parameters.Clear()
                oOleDbCommand.Parameters.AddWithValue("UG_KEY", Usrgrpid.Trim)
                oOleDbCommand.Parameters.AddWithValue("CMODULE", If(CModule, ""))
                ' ExecuteScalar returns the count as an Object, and the comparison with 0 below
                ' relies on late binding to convert it.
                Dim isGrpIdPresent As Object = oOleDbCommand.ExecuteScalar
                If isGrpIdPresent > 0 Then
                    insCmd = ""
                    ' Deleting before the inserts, inside the same transaction, makes Edit a full
                    ' replace: a dashboard left out of the list loses its right, and a failed
                    ' insert restores the old rows on rollback.
                    insCmd = " DELETE FROM DASHBOARDRIGHTS   "
                    insCmd += "     WHERE  "
                    insCmd += "           UG_KEY  = ?  AND "
                    insCmd += "           DB_CODE IN( SELECT DB_CODE FROM DASHBOARDMASTER WHERE CMODULE=?) "
                    oOleDbCommand.CommandText = insCmd
                    oOleDbCommand.Parameters.Clear()
                    oOleDbCommand.Parameters.AddWithValue("UG_KEY", Usrgrpid.Trim)
                    oOleDbCommand.Parameters.AddWithValue("CMODULE", If(CModule, ""))
                    Dim Isdel = oOleDbCommand.ExecuteNonQuery()

                End If
                For Each dto In LstDashboardDto
                    With dto
                        ' Rows with DSlno 0 or no graph type are skipped. For example, a list of
                        ' three DTOs where one has DSlno 0 inserts two rows. Because VB And does
                        ' not short-circuit, both conditions are evaluated on every DTO.
                        If .DSlno <> 0 And Not IsNothing(.GrpType) Then
                            insCmd = ""
                            insCmd = " INSERT INTO DASHBOARDRIGHTS (DB_CODE, "
                            insCmd += "                       UG_KEY, "
                            insCmd += "                       DRN_DISPLAYORDER, "
                            insCmd += "                       DRC_GRAPHTYPE, "
                            insCmd += "                       DRC_GRAPHDIMENSION) "
                            insCmd += "     VALUES (?, "
                            insCmd += "             ?, "
                            insCmd += "             ?, "
                            insCmd += "             ?, "
                            insCmd += "             ?) "

                            oOleDbCommand.CommandText = insCmd
                            oOleDbCommand.Parameters.Clear()
                            oOleDbCommand.Parameters.AddWithValue("DB_CODE", .DSlno)
                            oOleDbCommand.Parameters.AddWithValue("UG_KEY", .GrpKey)
                            oOleDbCommand.Parameters.AddWithValue("DRN_DISPLAYORDER", .DispOrder)
                            oOleDbCommand.Parameters.AddWithValue("DRC_GRAPHTYPE", .GrpType)
                            oOleDbCommand.Parameters.AddWithValue("DRC_GRAPHDIMENSION", If(.GrpDimension, ""))
                            isSuccess = oOleDbCommand.ExecuteNonQuery()

                        End If
                    End With

                Next
            End If


            ' Both modes commit only once every statement succeeded. isSuccess holds the last
            ' insert's row count but does not affect the result.
            oOleDbTransaction.Commit()
            Return True
        Catch ex As Exception
            oOleDbTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oOleDbConnection.Close()
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the dashboards the group holds rights to within a module. Because this is an inner
    ''' join, a dashboard with no DASHBOARDRIGHTS row for the group is omitted rather than shown
    ''' with its defaults.
    ''' </summary>
    Function GetDashboardSettings(UserGrp As String, CModule As String) As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()

        Dim oReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable()

        Dim strSQLQuery As String = ""
        Dim strErrorQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' DASHBOARDNAOTES here joins name and note with only a line feed, without the colon
            ' that GetDashboardMaster inserts.
            strSQLQuery = " SELECT DASHBOARDMASTER.DB_CODE, "
            strSQLQuery += "       DASHBOARDMASTER.DBC_DISPLAYNAME, "
            strSQLQuery += "       DASHBOARDMASTER.DBC_DASHBOARDNOTE, "
            strSQLQuery += "       (   DASHBOARDMASTER.DBC_DISPLAYNAME "
            strSQLQuery += "        || CHR (10) "
            strSQLQuery += "        || DASHBOARDMASTER.DBC_DASHBOARDNOTE) "
            strSQLQuery += "          DASHBOARDNAOTES, "
            ' Each setting prefers the group's override and falls back to the master default when
            ' the override is null. For example, a rights row with DRC_GRAPHTYPE null and a master
            ' default of "Bar" returns GRAPHTYPE "Bar".
            strSQLQuery += "       NVL (DASHBOARDRIGHTS.DRN_DISPLAYORDER, "
            strSQLQuery += "            DASHBOARDMASTER.DBN_DEFAULTORDER) "
            strSQLQuery += "          DISPLAYORDER, "
            strSQLQuery += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHTYPE, "
            strSQLQuery += "            DASHBOARDMASTER.DBC_DEFAULTGRAPHTYPE) "
            strSQLQuery += "          GRAPHTYPE, "
            strSQLQuery += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHDIMENSION, "
            strSQLQuery += "            DASHBOARDMASTER.DBC_GRAPHDIMENSION) "
            strSQLQuery += "          GRAPHDIMENSION, "
            strSQLQuery += "          DBC_UNIQUEID "
            ' The comma-separated FROM list with the join in WHERE is an inner join on DB_CODE.
            strSQLQuery += "  FROM DASHBOARDMASTER, DASHBOARDRIGHTS "
            strSQLQuery += " WHERE     DASHBOARDMASTER.DB_CODE = DASHBOARDRIGHTS.DB_CODE "
            strSQLQuery += "       AND DASHBOARDRIGHTS.UG_KEY = ? "
            strSQLQuery += "       AND DASHBOARDMASTER.CMODULE = ? "
            strSQLQuery += "       AND NVL (DASHBOARDMASTER.DBC_ACTIVE, 'N') = 'Y' "
            ' ORDER BY 5 sorts by the fifth selected column, DISPLAYORDER, so the resolved order
            ' is used. Inserting a column before it changes the sort key.
            strSQLQuery += "       ORDER BY  5 "
            oOleDbCommand.CommandText = strSQLQuery
            ' Parameter order must stay UG_KEY then CMODULE to match the two placeholders in
            ' WHERE.
            oOleDbCommand.Parameters.AddWithValue("UG_KEY", If(UserGrp, ""))
            oOleDbCommand.Parameters.AddWithValue("CMODULE", If(CModule, ""))

            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            oAppSettings.SaveTextToFile(strSQLQuery, Nothing, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the GRP_KEY rows for a user. They come from the per-clinic table when the hospital
    ''' setup is flagged central, and from the user table otherwise.
    ''' </summary>
    Function GetgroupCodeForUser(UserCode As String, MhCode As String) As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()

        Dim oReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable()

        Dim strSQLQuery As String = ""
        Dim strErrorQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' ExecuteScalar reads the first column of the first row only, so with several HOSPITAL
            ' rows the flag comes from whichever row the database returns first.
            strSQLQuery = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"


            oOleDbCommand.CommandText = strSQLQuery
            ' Convert.ToString turns a missing row or DBNull into an empty string, so anything but
            ' "Y" falls through to the USERS lookup.
            Dim isrel = Convert.ToString(oOleDbCommand.ExecuteScalar)


            ' No Clear is needed, because the flag query bound no parameters and these are the
            ' first added to the command.
            If isrel = "Y" Then

                strSQLQuery = "SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE=? AND MH_CODE=?"
                oOleDbCommand.Parameters.AddWithValue("US_CODE", If(UserCode, ""))
                oOleDbCommand.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            Else


                ' In this branch MhCode is ignored, and a user maps to at most the GRP_KEY on the
                ' USERS row.
                strSQLQuery = "SELECT GRP_KEY FROM USERS WHERE US_CODE=?"
                oOleDbCommand.Parameters.AddWithValue("US_CODE", If(UserCode, ""))

            End If

            ' The command text is set once after the branch, so each branch only has to build its
            ' SQL and bind its own parameters in placeholder order.
            oOleDbCommand.CommandText = strSQLQuery

            Using dr As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(dr)
            End Using

            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            oAppSettings.SaveTextToFile(strSQLQuery, Nothing, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per distinct visit day, doctor, test and bill for an inpatient number,
    ''' newest day first. DoCode and the session's HoCode choose which test description is shown.
    ''' </summary>
    Function GetScanDates(IpNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()

        Dim oReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable()

        Dim strSQLQuery As String = ""
        Dim strErrorQuery As String = ""
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            ' The value from GetClinicalUser is prepended directly to the pharmacysettings table
            ' name with no separator added, so it is part of the SQL text rather than a bound
            ' parameter.
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection
            ' TRUNC strips the time from scan_date, and DISTINCT applies to the whole row. Two
            ' scans on the same day for the same bill, test and doctor collapse into one row, but
            ' a second test that day gives a second row with the same date.
            strSQLQuery = " select distinct(trunc(scan_date)) VisitDate,billmast.do_code,doctor.doc_name doctor,"

            ' The scalar subquery reads the pharmacy flag for the doctor and clinic. When it is
            ' 'Y', ProDesc uses the CPT description if present and the plain description
            ' otherwise. When the flag is not 'Y', or no settings row exists, ProDesc is always
            ' pdc_desc.
            strSQLQuery += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"

            strSQLQuery += " AND PHC_MHCODE =?),'Y',decode(prodescription.pdc_cptdesc,null,prodescription.pdc_desc,prodescription.pdc_cptdesc),prodescription.pdc_desc) ProDesc,"

            strSQLQuery += " PRODESCRIPTION.PD_CODE as PdCode,scanresult.bmc_slno,scanresult.bmc_cnt from  scanresult,billmast,doctor,PRODESCRIPTION where"
            strSQLQuery += "    scanresult.bmc_slno=billmast.bmc_slno "
            strSQLQuery += " and billmast.do_code=doctor.do_code "
            strSQLQuery += " and PRODESCRIPTION.pd_code=scanresult.pd_code and TSC_PDCODESUB is null "
            ' Only rows whose TSC_PDCODESUB is null are returned.
            strSQLQuery += " and scanresult.ip_no=?"
            strSQLQuery += " order by trunc(scan_date) desc"
            oOleDbCommand.CommandText = strSQLQuery
            ' The three values must be bound in this order: DO_CODE and PHC_MHCODE for the
            ' subquery, then IP_NO for the outer WHERE. An empty DoCode normally matches no
            ' settings row, so ProDesc falls back to pdc_desc.
            oOleDbCommand.Parameters.AddWithValue("DO_CODE", If(DoCode, ""))
            ' HoCode comes from the current web session, so this method needs a live HttpContext
            ' with session state. A missing key binds an empty string.
            oOleDbCommand.Parameters.AddWithValue("PHC_MHCODE", If(HttpContext.Current.Session("HoCode"), ""))
            oOleDbCommand.Parameters.AddWithValue("IP_NO", If(IpNo, ""))
            Using dr As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same query and binding order as GetScanDates, but filtered by scanresult.Pt_no instead of
    ''' ip_no. Ptno is the last parameter.
    ''' </summary>
    Function GetScanDatesOP(Ptno As String, Optional ByVal DoCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()

        Dim oReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable()

        Dim strSQLQuery As String = ""
        Dim strErrorQuery As String = ""

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection

            strSQLQuery = " select distinct trunc(scan_date) as VisitDate,billmast.do_code,doctor.doc_name doctor,"

            strSQLQuery += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"

            strSQLQuery += " AND PHC_MHCODE =?),'Y',decode(prodescription.pdc_cptdesc,null,prodescription.pdc_desc,prodescription.pdc_cptdesc),prodescription.pdc_desc) ProDesc,"

            strSQLQuery += " PRODESCRIPTION.PD_CODE as PdCode,scanresult.bmc_slno,scanresult.bmc_cnt from  scanresult,billmast,doctor,PRODESCRIPTION where"
            strSQLQuery += " scanresult.bmc_slno=billmast.bmc_slno"
            strSQLQuery += " and billmast.do_code=doctor.do_code"
            strSQLQuery += " AND PRODESCRIPTION.PD_CODE=scanresult.pd_code and TSC_PDCODESUB is null "
            ' Only the patient column in this filter differs from GetScanDates, so changes to the
            ' select list or ProDesc logic must be made in both methods to keep their results
            ' alike.
            strSQLQuery += " and scanresult.Pt_no=?"
            strSQLQuery += " order by trunc(scan_date) desc"
            oOleDbCommand.CommandText = strSQLQuery
            oOleDbCommand.Parameters.AddWithValue("DO_CODE", If(DoCode, ""))
            oOleDbCommand.Parameters.AddWithValue("PHC_MHCODE", If(HttpContext.Current.Session("HoCode"), ""))
            oOleDbCommand.Parameters.AddWithValue("PT_NO", If(Ptno, ""))

            Using dr As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the reasons and blocking user names for active print blocks on one result line,
    ''' newest block first. An empty table means no active block exists for those keys.
    ''' </summary>
    Function GetPrintBlockDetails(BMC_SLNO As String, BMC_CNT As String, PD_CODE As String, TSC_PDCODESUB As String) As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oOleDbConnection As New OleDbConnection()
        Dim oOleDbCommand As New OleDbCommand()

        Dim oReader As OleDb.OleDbDataReader
        Dim oDataTable As New DataTable()

        Dim strSQLQuery As String = ""
        Dim strErrorQuery As String = ""
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection

            ' BlkUsName comes from a scalar subquery and is null when no user matches
            ' RBC_BLOCKUSCODE. If several users matched, the query would fail.
            strSQLQuery = "                SELECT RBC_REASON,"
            strSQLQuery += "            (SELECT USC_NAME"
            strSQLQuery += "               FROM users"
            strSQLQuery += "              WHERE us_code = RBC_BLOCKUSCODE)"
            strSQLQuery += "               BlkUsName"
            strSQLQuery += "       FROM RESULTPRINTBLOCK"
            ' Only blocks with RBC_STATUS 'Y' count, so released blocks kept with another status
            ' are not listed.
            strSQLQuery += "      where RBC_STATUS='Y' "
            strSQLQuery += "      and   BMC_SLNO=? "
            strSQLQuery += "      and   BMC_CNT=? "
            strSQLQuery += "      and   PD_CODE=? "
            strSQLQuery += "      and   TSC_PDCODESUB=? "
            ' Ordering by RBD_BLOCKDATE descending puts the latest block in the first row.
            strSQLQuery += "   ORDER BY RBD_BLOCKDATE DESC "
            oOleDbCommand.CommandText = strSQLQuery
            ' Every key is trimmed before binding, so " 123 " matches "123". A Nothing argument
            ' throws at Trim, and the method then logs the error and returns Nothing.
            oOleDbCommand.Parameters.AddWithValue("BMC_SLNO", BMC_SLNO.Trim)
            oOleDbCommand.Parameters.AddWithValue("BMC_CNT", BMC_CNT.Trim)
            oOleDbCommand.Parameters.AddWithValue("PD_CODE", PD_CODE.Trim)
            oOleDbCommand.Parameters.AddWithValue("TSC_PDCODESUB", TSC_PDCODESUB.Trim)

            Using dr As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
