' Reads and writes nurse-station data with Oracle-style SQL over OleDb for an ASP.NET application.
' It covers outlet, station, counter and master lists, per-outlet nursing parameters, patient
' release requests, theatre reschedules, line-and-tube care activities and nursing assessments.
' Each public method opens its own connection from AppSettings.GetConnectionString, binds any ?
' placeholders through AddParameter in the order they appear, reads or writes, and disposes the
' command and connection in Finally. Many queries splice Session("HoCode"), Session("UserCode") or
' Session("OutletCode") into the SQL, so callers must run inside a request with a live session.
' The writers that touch several tables share one transaction and roll it back on any exception;
' failures are logged through SaveTextToFile and become Nothing or False, except in SaveLineTube,
' which rethrows.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class NurseStationDAL

    ''' <summary>
    ''' Text placed directly in front of table names such as ANASTHESIA; the methods that use it
    ''' reload it from AppSettings.GetClinicalUser first, so it holds whatever the latest such call
    ''' on this instance returned.
    ''' </summary>
    Dim sClinicalUser As String
    ''' <summary>
    ''' Starts the prefix empty; the methods that assign it overwrite it before building SQL.
    ''' </summary>
    Sub New()
        sClinicalUser = ""
    End Sub

    ''' <summary>
    ''' Binds the next positional ? placeholder. OleDb ignores the "?" name and matches parameters
    ''' only by the order they were added, so callers must add values in the exact order their
    ''' placeholders appear in the final SQL text, even when the SQL is built in pieces. Every value
    ''' is sent as a string through Convert.ToString, so the database converts it to the type of the
    ''' column it is compared with or stored in.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", Convert.ToString(value))
    End Sub

    ''' <summary>
    ''' Returns active outlets (status and outlet flag both 'Y') of type Type that are assigned to
    ''' the session user for module Cmodule in the session hospital, optionally narrowed to one
    ''' outlet code, sorted by description. Searchval is matched as a substring of code and
    ''' description. Returns Nothing after logging if the query fails, so callers can tell a failure
    ''' (Nothing) from no matches (an empty table).
    ''' </summary>
    Public Function GetOutlets(Optional ByVal Searchval As String = "", Optional ByVal Type As String = "N", Optional Byval Cmodule as String = "", Optional Byval Oucode as string = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " SELECT A.OU_CODE, "
            sSql = sSql & "         A.OUC_DESC, "
            sSql = sSql & "         A.OUC_ALIAS, "
            sSql = sSql & "         A.OUC_STATUS, "
            sSql = sSql & "         A.OUC_STOCK, "
            sSql = sSql & "         A.oun_amount "
            sSql = sSql & "    FROM Outlet A,ASSIGN_OUTLET "
            sSql = sSql & "   WHERE     A.OUC_STATUS = 'Y' "
            sSql = sSql & "         AND A.OUC_OUTLET = 'Y' "
            ' Three placeholders, three parameters in the same order: code and description get
            ' Searchval wrapped in %, while the alias test gets Searchval unchanged, so it matches
            ' an alias only as an exact value or through wildcards the caller put into Searchval.
            sSql = sSql & "         AND (A.OU_CODE LIKE ? OR OUC_DESC LIKE ? OR OUC_ALIAS LIKE ?) "
            AddParameter(oCmd, "%" & Searchval & "%")
            AddParameter(oCmd, "%" & Searchval & "%")
            AddParameter(oCmd, Searchval)
            sSql = sSql & "         AND A.OUC_TYPE = ? "
            AddParameter(oCmd, Type)
            ' ASSIGN_OUTLET ties outlets to users per module; the user and hospital codes come
            ' straight from the session, while the module code is bound as the fifth parameter,
            ' after Type.
            sSql = sSql & "         AND A.OU_CODE=ASSIGN_OUTLET.OU_CODE "
            sSql = sSql & "         AND ASSIGN_OUTLET.US_CODE='" & HttpContext.Current.Session("UserCode") & "' "
            sSql = sSql & "         AND ASSIGN_OUTLET.OUC_CMODULE=? and A.OUC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            AddParameter(oCmd, Cmodule)
            ' Only a non-blank Oucode adds the single-outlet condition and its sixth parameter;
            ' Trim makes a value of spaces count as no filter, yet a non-blank value is bound as
            ' given.
            If Oucode.Trim() <> "" Then
                sSql = sSql & "         AND  A.OU_CODE=?"
                AddParameter(oCmd, Oucode)
            End If
            sSql = sSql & " ORDER BY A.OUC_DESC "


            oCmd.CommandText = sSql
            ' DataTable.Load reads the whole result; the Using block closes the reader before
            ' Finally disposes the connection.
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' Logs declaring type, method name, message and request URL together with the
            ' exception object; the caller only sees the Nothing return.
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection also closes it, so the early Return inside Try still
            ' releases it.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the full column set of every active outlet in the session hospital, sorted by
    ''' description with INITCAP applied. A non-blank _FIlter is appended after " and " as raw SQL,
    ''' so it must be a complete predicate over outlet columns, for example OUC_TYPE='N'; nothing in
    ''' it is bound, so any quotes inside literals must already be doubled.
    ''' </summary>
    Public Function GetAllOutLets(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select OU_CODE,INITCAP(OUC_DESC)OUC_DESC,OUC_ALIAS,OUC_STATUS,OUC_STOCK,US_CODE,OUC_OUTLET,OUD_DATE,OUN_AMOUNT,STN_DAMAGE,STN_BILL,STN_RETURN, "
            sSql = sSql & " OUC_TYPE,OUD_OPENDATE,OUD_EDDATE,AC_CODE,OUD_STEDIT,OUD_GENSTEDIT,OUC_SHOWRATE,PARENTOUTLET,STORE_ISSUE,PHAM_ISSUE, "
            sSql = sSql & " OUC_APPROVAL,OUC_MHCODE,OUC_TRANSFERCLINIC,OUC_MEDTYPE,SU_CODE,OUN_SORTORDER,OUN_EXPALERTDAYS,OUN_STREREQDAYS, "
            sSql = sSql & " OUC_MULTIREQ,OUC_APPLICATION,OUC_MACHINE,OUC_OSUSER,OUN_ITEMEXPLIMIT,OUC_ZEROSTOCKITEM,OUC_REQPRIORITY,OUC_REQ_OUTLETITEM, "
            sSql = sSql & " OUC_DIRECTDEPTISSUEMARK,OUC_DIRECTCHARTISSUE,OUC_DIRECTCHARTISSUEDESC,OUC_STOCKTRANSFERSTCODE,OUC_PHCNTRCODE,OUC_CNTRCODE "
            sSql = sSql & " from outlet where OUC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' and OUC_STATUS='Y' "
            ' Trim is applied both to the test and to the appended text, so a filter of only
            ' spaces leaves the query unchanged.
            If (_FIlter.Trim.Length > 0) Then
                sSql = sSql + " and " + _FIlter.Trim
            End If
            sSql = sSql & " order by OUC_DESC ASC"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists outlets that have a billcounter row and are active in the session hospital, sorted by
    ''' description; _FIlter follows the same raw-predicate rule as in GetAllOutLets. With no
    ''' DISTINCT, an outlet with several billcounter rows appears once per row.
    ''' </summary>
    Public Function GetBillOutLets(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select billcounter.ou_code, ouc_desc from billcounter, outlet where "
            ' nvl(ouc_status,'N') makes an outlet with no status count as inactive.
            sSql = sSql & "billcounter.ou_code=outlet.ou_code and nvl(ouc_status,'N')='Y' "
            sSql = sSql & " and OUC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            If (_FIlter.Trim.Length > 0) Then
                sSql = sSql + " and " + _FIlter.Trim
            End If
            sSql = sSql & "  order by ouc_desc asc "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active nurse stations with their outlet description in the session hospital, sorted
    ''' by station description. Each filter is added only when its argument is non-empty, and its
    ''' parameters are bound at that moment, which keeps binding order equal to placeholder order:
    ''' outlet code, the two search patterns, then the room type.
    ''' </summary>
    Public Function GetNurseStations(Optional ByVal OutletCode As String = "", Optional ByVal sword As String = "", Optional ByVal rtCode As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " Select A.NS_CODE, A.NSC_DESC, A.NSC_ALIAS,B.OUC_DESC from Nurstation A,Outlet B  "
            sSql = sSql & " where A.NSC_STATUS='Y' and A.OU_CODE=B.OU_CODE "
            If OutletCode.Length > 0 Then
                sSql = sSql & " and  A.OU_CODE=? "
                AddParameter(oCmd, OutletCode)
            End If
            If sword <> "" Then
                sSql = sSql & " AND ((A.NSC_DESC like ?) or (A.NSC_ALIAS like ?))"
                ' The search word is upper-cased and wrapped in %, so "ward" becomes "%WARD%", and
                ' is compared against description and alias as they are stored.
                AddParameter(oCmd, "%" & sword.ToUpper() & "%")
                AddParameter(oCmd, "%" & sword.ToUpper() & "%")
            End If
            If rtCode <> "" Then
                ' Keeps only stations that own at least one bed of room type rtCode.
                sSql = sSql & " And A.Ns_Code In (Select Ns_Code From Bed Where Rt_Code = ?)"
                AddParameter(oCmd, rtCode)
            End If
            ' The hospital code is concatenated rather than bound, so it adds no parameter; a new
            ' ? filter added anywhere above still needs its AddParameter call in placeholder
            ' order.
            sSql = sSql & " AND  A.NSC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            sSql = sSql & " order by A.NSC_DESC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the distinct nurse stations, with outlet code, description and sort order, that
    ''' currently hold an undischarged admission under any doctor code in docode, a comma-separated
    ''' list. Rows are ordered by outlet sort order, then outlet description; no hospital filter is
    ''' applied.
    ''' </summary>
    Public Function GetDrwiseNurseStations(ByVal docode As String) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            Dim placeholders As New List(Of String)
            ' One ? and one parameter per list item, in list order: "D1,D2,D3" yields "in (?,?,?)"
            ' bound to D1, D2 and D3. Items are not trimmed, so "D1, D2" binds " D2" with its
            ' leading space.
            For Each code As String In docode.Split(","c)
                placeholders.Add("?")
                AddParameter(oCmd, code)
            Next

            ' A station is reached through bed and IPADMISS, so only beds with an admission count;
            ' DISTINCT folds the many admissions of one station into one row, and nvl(...,99)
            ' places outlets without a sort order after those numbered below 99.
            sSql = " select distinct nsc_desc,nurstation.NS_CODE,OUTLET.OU_CODE as OutletCode,OUTLET.OUC_DESC OutletDesc,nvl(outlet.oun_sortorder,99) as OutletSortOrder from nurstation,bed,IPADMISS,outlet where nurstation.ns_code=bed.ns_code and IPADMISS.bd_code=bed.bd_code and OUTLET.OU_CODE=nurstation.ou_code "
            ' ipd_disc is null keeps patients not yet discharged; the placeholders were bound
            ' before this text was built, which still works because only their count and order
            ' matter.
            sSql = sSql + "and IPADMISS.do_code in (" & String.Join(",", placeholders.ToArray()) & ") and IPADMISS.ipd_disc is null "
            sSql = sSql + " ORDER BY outletsortorder,OutletDesc"

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same row shape as GetDrwiseNurseStations but with no doctor or hospital filter: every nurse
    ''' station holding at least one undischarged admission, sorted by station description.
    ''' </summary>
    Public Function GetFullNurseStations() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select distinct nsc_desc,nurstation.NS_CODE,OUTLET.OU_CODE as OutletCode,OUTLET.OUC_DESC OutletDesc,nvl(outlet.oun_sortorder,99) as OutletSortOrder from nurstation,bed,IPADMISS,outlet where nurstation.ns_code=bed.ns_code and IPADMISS.bd_code=bed.bd_code and OUTLET.OU_CODE=nurstation.ou_code "
            sSql = sSql + "and IPADMISS.ipd_disc is null "
            sSql = sSql + "order by nsc_desc  "

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the nursing notes of one admission with the writing user's name, joining
    ''' PATNURSNOTES.EM_Code to USERS.US_CODE; notes whose EM_Code has no user row are dropped by
    ''' the inner join.
    ''' </summary>
    Public Function GetNursingNotes(ByVal Ip_No As String) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Slno comes from ROW_NUMBER over NTD_Date descending, so the newest note gets 1; the
            ' statement has no outer ORDER BY, so the row order of the table is not tied to Slno.
            sSql = "SELECT ROW_NUMBER() OVER(ORDER BY NTD_Date Desc) AS Slno,NTD_Date AS NursingNote_Date, "
            sSql = sSql & "NTC_DESC AS Nursing_Note, "
            sSql = sSql & "EM_Code AS UseCode,USERS.USC_NAME AS UseName "
            sSql = sSql & " FROM PATNURSNOTES,USERS "
            sSql = sSql & " WHERE IP_NO=? AND PATNURSNOTES.EM_Code=USERS.US_CODE"
            AddParameter(oCmd, Ip_No)
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active nurses with the user code linked through users.usc_nursecode; the left join
    ''' keeps nurses that have no user account.
    ''' </summary>
    Public Function GetNurses(Optional ByVal SqlStr As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "SELECT nr_name,nr_slno,nvl(users.Us_Code,'') UserCode from nurse left join users on nurse.nr_slno=users.usc_nursecode WHERE nr_STATUS='Y' "
            ' SqlStr is raw SQL placed between the status test and "order by", so it must start
            ' with a connective such as " and " and end with a space, for example " and nr_name
            ' like 'A%' ".
            If SqlStr <> "" Then
                sSql = sSql & SqlStr
            End If
            sSql = sSql & "order by nr_name "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active anaesthesia entries from one of two tables chosen by TblFrom: "Y" reads
    ''' AN_CODE and ANC_DESC from ANESTYPE, any other value reads AS_CODE and AS_DESC from
    ''' ANASTHESIA behind the clinical-user prefix. The two results have different column names, so
    ''' callers must know which branch they requested. SqlStr follows the same raw-fragment rule as
    ''' in GetNurses.
    ''' </summary>
    Public Function GetAnaesthasia(Optional ByVal SqlStr As String = "", Optional ByVal TblFrom As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try

            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Reloads the instance field before the Else branch concatenates it in front of
            ' ANASTHESIA; the ANESTYPE branch uses no prefix.
            sClinicalUser = oConfig.GetClinicalUser()
            If TblFrom = "Y" Then
                sSql = "Select AN_CODE, ANC_DESC from ANESTYPE where ANC_STATUS = 'Y' "
                If SqlStr <> "" Then
                    sSql = sSql & SqlStr
                End If
                sSql = sSql & "order by ANC_DESC "
            Else
                sSql = "Select AS_CODE, AS_DESC from " & sClinicalUser & "ANASTHESIA where AS_STATUS = 'Y' "
                If SqlStr <> "" Then
                    sSql = sSql & SqlStr
                End If
                sSql = sSql & "order by AS_DESC "
            End If

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                               " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the blood sugar chart of one admission with recording user, verifying user and a
    ''' readable time label, sorted by date then serial. With dateCondition False, the default, only
    ''' entries on BloodSugarDate's calendar day are returned; True returns the whole admission and
    ''' ignores the date.
    ''' </summary>
    Public Function GetBloodSugarChart(ByVal IPNo As String, ByVal BloodSugarDate As DateTime, Optional ByVal dateCondition As Boolean = False) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oConfig.GetClinicalUser()
            ' Decode maps the six time codes to labels, for example "AL" to "After Lunch"; any
            ' other code gives NULL in TIME_TYPE, while TIME_TYPECODE keeps the raw code.
            sSql = " select U.USC_NAME,B.PAN_SLNO SlNo,to_char(B.BSC_DATE,'DD/MM/YYYY') BSC_DATE  , Decode(B.TIME_TYPE,'BB','Before B Fast','AB','After B Fast','BL','Before Lunch','AL','After Lunch','BD','Before Dinner','AD','After Dinner') TIME_TYPE,B.TIME_TYPE TIME_TYPECODE, B.RES_TIME, B.BLOOD_SUGAR, B.URINE_KETO, B.INSU_TYPE, B.INSU_DOSE, B.US_CODE,"
            ' The verifier name comes from a scalar subquery, so an unverified entry with a null
            ' BSC_VERIFYUSCODE still appears, with a NULL VERIFYUSER.
            sSql = sSql & " B.BSC_VERIFYUSCODE, (select USC_NAME from users where us_code=B.BSC_VERIFYUSCODE) VERIFYUSER  ,"
            sSql = sSql & " B.BSC_ENTDATE"
            sSql = sSql & "  from  BLOOD_SU_CHART B,USERS U "
            ' The recording user is an inner join, so entries whose US_CODE has no USERS row are
            ' left out.
            sSql = sSql & " where B.IP_NO=? AND  " & " B.US_CODE=U.US_CODE  "
            AddParameter(oCmd, IPNo)
            If dateCondition = False Then
                ' The window runs from 00:00:00 to 23:59:59 of one date: day 7 of month 3 is
                ' written as "07/03/" plus the year in both bounds. InvariantCulture keeps "/"
                ' literal, so the text matches the "dd/MM/yyyy" mask whatever the server culture.
                sSql = sSql & " And B.BSC_DATE >=To_Date('" & BloodSugarDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sSql = sSql & " And B.BSC_DATE <= To_Date('" & BloodSugarDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            sSql = sSql & " ORDER BY B.BSC_DATE,B.PAN_SLNO "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception

            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                             " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            oCmd.Dispose()
            oConn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Builds one NurseStationDto from three reads on the same connection: the outlet's NURSEPARAM
    ''' row, the intake and output category names from INOUTPARAM, and the default tax and
    ''' manufacturer codes from IPPARAM for the session hospital. When the outlet has no NURSEPARAM
    ''' row the DTO is still returned, filled only by the later two reads. Returns Nothing if any
    ''' read fails.
    ''' </summary>
    Public Function GetNurseParam(Ou_Code As String) As NurseStationDto
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable

        Try

            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " SELECT NS_KEY, "
            sSql = sSql & "       OU_LABCODE, "
            sSql = sSql & "       PP_CODE, "
            sSql = sSql & "       CN_LABCODE, "
            ' Y/N flags are wrapped in nvl(...,'N'), so the reader yields "N" instead of DBNull
            ' for them and the "Y" tests below read a missing flag as False.
            sSql = sSql & "       NVL (TC_NEEDTHRATE, 'N') TCNEEDTHRATE, "
            sSql = sSql & "       NS_STRFORM, "
            sSql = sSql & "       nvl(NPC_HideDrugSchColumns,'N') HideDrugSchColumns,"
            sSql = sSql & "       nvl(NPC_SHOWSIGNIFICANTDATA,'N') ShowSignificantData,"
            sSql = sSql & "       nvl(NPC_VERBALORDEREYEWITNESS,'N') VerbalOrderEyewitness,"
            sSql = sSql & "       nvl(NPC_SHOWDISCHARGEDPATIENTS,'N') DischargedPatients,"
            sSql = sSql & "       nvl(NPC_BLOCKZEROSTOCKMED,'N') BlockZeroStockMedicine,"
            sSql = sSql & "       OU_PHCODE,CN_PHCODE,npn_NSNoteEdtHrs EditHours,NPN_FIXEDPANEL,npc_ProcReqDefOuCode, "
            sSql = sSql & "         nvl(NPC_QUCKRSLTAUTOVERIFICATION,'N') AutoVerification, "
            sSql = sSql & "         nvl(NPC_LABDETLREQ,'N') LabtypeRequest, "
            sSql = sSql & "         nvl(npc_enablenotification ,'N') ENABLENOTIFICATION,  "
            sSql = sSql & "         NVL(NPC_IOBLADDERIRRGN,'N') SHOWBLADDERIRRGN,"
            sSql = sSql & "         nvl(npc_PathologyReqProc ,'N') PathologyPro, "
            sSql = sSql & "         nvl(NPC_DEFAULTPHARMREQ,'N') DefaultPharmacy,NPC_DFLTREFUNDPHOUCODE, "
            sSql = sSql & "         nvl(npc_BlockBillAfterverify,'N') BlockBillAfterverify,  "
            sSql = sSql & "         nvl(NPC_SCHMEDINREFUND,'N') Shemedinrefund, "
            sSql = sSql & "         nvl(NSC_SHOWDISCINBILLING, 'N') ShowDiscInBilling, "
            sSql = sSql & "         nvl(NPC_MEDREQONDRUGSCH, 'N') EnablePharmReqOnSchedule, "
            sSql = sSql & "         nvl(NPC_SAMPLEREJNOTIFY, 'N') EnableSampleRejectNotify, "
            sSql = sSql & "         nvl(NPN_DRUGMARKHRS, 0) DRUGMARKHRS, "
            sSql = sSql & "         nvl(NPC_BROGHTDRUGSCHEDULE, 'N') BROGHTDRUGSCHEDULE, "
            sSql = sSql & "         NPC_DEFAULTPHCODE"
            sSql = sSql & "  FROM NURSEPARAM "
            sSql = sSql & " WHERE OU_CODE = ?"
            ' The outlet code is trimmed before binding, so a code padded with spaces still
            ' matches.
            AddParameter(oCmd, Trim(Ou_Code))

            oCmd.CommandText = sSql
            Dim obj As New NurseStationDto
            Using dr = oCmd.ExecuteReader()
                ' If several rows come back, each later row overwrites the earlier values, so the
                ' last row read wins.
                While dr.Read()
                    obj.NSKEY = dr("NS_KEY")
                    ' Optional code columns are copied only when non-null, leaving the DTO's
                    ' default otherwise; NS_KEY above is copied directly.
                    If Not IsDBNull(dr("OU_LABCODE")) Then
                        obj.OULABCODE = dr("OU_LABCODE")
                    End If
                    If Not IsDBNull(dr("PP_CODE")) Then
                        obj.PPCODE = dr("PP_CODE")
                    End If
                    If Not IsDBNull(dr("CN_LABCODE")) Then
                        obj.CNLABCODE = dr("CN_LABCODE")
                    End If
                    ' IIf turns the text into a Boolean: "Y" gives True, "N" or any other value
                    ' gives False.
                    obj.HIDEDRUGSCHCOLUMNS = IIf(dr("HideDrugSchColumns") = "Y", True, False)
                    obj.TCNEEDTHRATE = IIf(dr("TCNEEDTHRATE") = "Y", True, False)
                    obj.SHOWSIGNIFICANTDATA = IIf(dr("ShowSignificantData") = "Y", True, False)
                    obj.VERBALORDEREYEWITNESS = IIf(dr("VerbalOrderEyewitness") = "Y", True, False)
                    obj.DISCHARGEDPATIENTS = IIf(dr("DischargedPatients") = "Y", True, False)
                    obj.BLOCKZEROSTOCKMEDICINE = IIf(dr("BlockZeroStockMedicine") = "Y", True, False)
                    If Not IsDBNull(dr("OU_PHCODE")) Then
                        obj.OU_PHCODE = dr("OU_PHCODE")
                    End If
                    If Not IsDBNull(dr("CN_PHCODE")) Then
                        obj.CN_PHCODE = dr("CN_PHCODE")
                    End If

                    If Not IsDBNull(dr("EditHours")) Then
                        obj.LMTENTRYHOURS = dr("EditHours")
                    End If
                    If Not IsDBNull(dr("NPN_FIXEDPANEL")) Then
                        obj.FixedNSPanel = dr("NPN_FIXEDPANEL")
                    End If
                    If Not IsDBNull(dr("npc_ProcReqDefOuCode")) Then
                        obj.NSDefaultOutlet = dr("npc_ProcReqDefOuCode")
                    End If
                    obj.QUCKRSLTAUTOVERIFCATION = IIf(dr("AutoVerification") = "Y", True, False)
                    obj.LabtypeRequest = IIf(dr("LabtypeRequest") = "Y", True, False)
                    obj.PathologyPro = IIf(dr("PathologyPro") = "Y", True, False)
                    ' ENABLENOTIFICATION, like BROGHTDRUGSCHEDULE further down, is assigned the
                    ' raw column text instead of passing through the "Y" test, so any conversion
                    ' depends on the DTO property's type.
                    obj.ENABLENOTIFICATION = dr("ENABLENOTIFICATION")
                    obj.SHOWBLADDERIRRGN = IIf(dr("SHOWBLADDERIRRGN") = "Y", True, False)
                    obj.DefaultPharmacy = IIf(dr("DefaultPharmacy") = "Y", True, False)
                    If Not IsDBNull(dr("NPC_DFLTREFUNDPHOUCODE")) Then
                        obj.Default_OU_PHCODE = dr("NPC_DFLTREFUNDPHOUCODE")
                    End If
                    obj.BlockBillAfterverify = IIf(dr("BlockBillAfterverify") = "Y", True, False)
                    obj.SchMedRefund = IIf(dr("Shemedinrefund") = "Y", True, False)
                    obj.ShowDiscInBilling = IIf(dr("ShowDiscInBilling") = "Y", True, False)
                    obj.EnablePharmReqOnSchedule = IIf(dr("EnablePharmReqOnSchedule") = "Y", True, False)
                    obj.EnableSampleRejectNotify = IIf(dr("EnableSampleRejectNotify") = "Y", True, False)
                    obj.EnableBroughtDrugSchedule = dr("BROGHTDRUGSCHEDULE")
                    If Not IsDBNull(dr("NPC_DEFAULTPHCODE")) Then
                        obj.DefaultPhCode = dr("NPC_DEFAULTPHCODE")
                    End If
                End While
            End Using
            ' Clears the outlet-code parameter so the next, parameterless query does not carry it.
            oCmd.Parameters.Clear()
            ' INOUTPARAM is read without a filter; each row is visited and the last row read
            ' supplies the category names.
            sSql = "SELECT FIRSTIN,SECONDIN,THIRDIN, FIRSTOUT, SECONDOUT, THIRDOUT, FOURTHOUT  from INOUTPARAM"

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                While dr.Read()

                    If Not IsDBNull(dr("FIRSTIN")) Then
                        obj.IntakeCategory1 = dr("FIRSTIN")
                    End If
                    If Not IsDBNull(dr("SECONDIN")) Then
                        obj.IntakeCategory2 = dr("SECONDIN")
                    End If
                    If Not IsDBNull(dr("THIRDIN")) Then
                        obj.IntakeCategory3 = dr("THIRDIN")
                    End If
                    If Not IsDBNull(dr("FIRSTOUT")) Then
                        obj.OutPutCategory1 = dr("FIRSTOUT")
                    End If
                    If Not IsDBNull(dr("SECONDOUT")) Then
                        obj.OutPutCategory2 = dr("SECONDOUT")
                    End If
                    If Not IsDBNull(dr("THIRDOUT")) Then
                        obj.OutPutCategory3 = dr("THIRDOUT")
                    End If
                    If Not IsDBNull(dr("FOURTHOUT")) Then
                        obj.OutPutCategory4 = dr("FOURTHOUT")
                    End If
                End While

            End Using
            ' The command has no parameters at this point, so the session hospital code is
            ' concatenated directly; several rows again resolve to the last one read.
            sSql = "SELECT IPC_DFLTTXCODE,IPC_DFLTMFCODE FROM IPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                While dr.Read()
                    If Not IsDBNull(dr("IPC_DFLTTXCODE")) Then
                        obj.TaxCode = dr("IPC_DFLTTXCODE")
                    End If
                    If Not IsDBNull(dr("IPC_DFLTMFCODE")) Then
                        obj.ManufactCode = dr("IPC_DFLTMFCODE")
                    End If
                End While
            End Using
            oConn.Close()
            Return obj
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves an outlet's nursing parameters in one transaction: updates or inserts its NURSEPARAM
    ''' row, updates the hospital's default tax and manufacturer codes in IPPARAM, updates or
    ''' creates the INOUTPARAM category names, and writes an Applog audit row. Returns True after
    ''' commit, or False after rollback and logging, so no write from a failed call remains.
    ''' </summary>
    Public Function SetNurseParam(_NurseStationDto As NurseStationDto) As Boolean
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oTrans As OleDbTransaction
        Dim sSql As String = ""
        Dim sVals As String = ""
        Dim iRowCount As Integer = 0
        Dim nKey As Long = 0
        Dim nslno As Integer = 0

        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            sClinicalUser = oConfig.GetClinicalUser()
            oCmd.Connection = oConn
            ' The same command object is reused for each step, so setting its Transaction once
            ' places every later statement in this transaction.
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            sVals = "SELECT NS_KEY FROM NURSEPARAM where OU_CODE =? "
            oCmd.CommandText = sVals
            AddParameter(oCmd, _NurseStationDto.OUCODE)
            ' With no row ExecuteScalar returns Nothing, which is not DBNull and converts to 0 for
            ' the Integer, sending the call to the insert branch; IIf evaluates both arms, so the
            ' lookup runs twice.
            iRowCount = IIf(IsDBNull(oCmd.ExecuteScalar), 0, oCmd.ExecuteScalar)
            If iRowCount > 0 Then
                oCmd.Parameters.Clear()
                sSql = "update NURSEPARAM set"
                ' Boolean flags are written as literal 'Y' or 'N' text; only code values use ?
                ' placeholders.
                sSql = sSql & " NPC_HideDrugSchColumns='" & IIf(_NurseStationDto.HIDEDRUGSCHCOLUMNS = True, "Y", "N") & "',"
                sSql = sSql & " NPC_SHOWSIGNIFICANTDATA='" & IIf(_NurseStationDto.SHOWSIGNIFICANTDATA = True, "Y", "N") & "',"
                sSql = sSql & " NPC_VERBALORDEREYEWITNESS='" & IIf(_NurseStationDto.VERBALORDEREYEWITNESS = True, "Y", "N") & "',"
                sSql = sSql & " NPC_SHOWDISCHARGEDPATIENTS ='" & IIf(_NurseStationDto.DISCHARGEDPATIENTS = True, "Y", "N") & "',"
                sSql = sSql & " NPC_BLOCKZEROSTOCKMED = '" & IIf(_NurseStationDto.BLOCKZEROSTOCKMEDICINE = True, "Y", "N") & "',"
                ' The AddParameter calls must follow the ? order of the finished UPDATE:
                ' CN_LABCODE, OU_PHCODE, CN_PHCODE, OU_LABCODE, npn_NSNoteEdtHrs,
                ' NPC_DFLTREFUNDPHOUCODE, NPC_DEFAULTPHCODE, and last OU_CODE in the WHERE.
                sSql = sSql & " CN_LABCODE=?,"
                sSql = sSql & " OU_PHCODE=?,"
                sSql = sSql & " CN_PHCODE=?, "
                sSql = sSql & " OU_LABCODE=? ,"
                sSql = sSql & " npn_NSNoteEdtHrs =?,"
                AddParameter(oCmd, _NurseStationDto.CNLABCODE)
                AddParameter(oCmd, _NurseStationDto.OU_PHCODE)
                AddParameter(oCmd, _NurseStationDto.CN_PHCODE)
                AddParameter(oCmd, _NurseStationDto.OULABCODE)
                AddParameter(oCmd, _NurseStationDto.LMTENTRYHOURS)
                sSql = sSql & " NPC_QUCKRSLTAUTOVERIFICATION='" & IIf(_NurseStationDto.QUCKRSLTAUTOVERIFCATION = True, "Y", "N") & "', "
                sSql = sSql & " NPC_LABDETLREQ='" & IIf(_NurseStationDto.LabtypeRequest = True, "Y", "N") & "', "
                sSql = sSql & " NPC_IOBLADDERIRRGN='" & IIf(_NurseStationDto.SHOWBLADDERIRRGN = True, "Y", "N") & "',"
                sSql = sSql & " npc_PathologyReqProc ='" & IIf(_NurseStationDto.PathologyPro = True, "Y", "N") & "',"
                sSql = sSql & " NPC_DEFAULTPHARMREQ = '" & IIf(_NurseStationDto.DefaultPharmacy = True, "Y", "N") & "',"
                sSql = sSql & " NPC_DFLTREFUNDPHOUCODE =?,"
                AddParameter(oCmd, _NurseStationDto.Default_OU_PHCODE)
                sSql = sSql & " npc_BlockBillAfterverify = '" & IIf(_NurseStationDto.BlockBillAfterverify = True, "Y", "N") & "',"
                sSql = sSql & " NPC_SCHMEDINREFUND = '" & IIf(_NurseStationDto.SchMedRefund = True, "Y", "N") & "',"
                sSql = sSql & " NSC_SHOWDISCINBILLING = '" & IIf(_NurseStationDto.ShowDiscInBilling = True, "Y", "N") & "',"
                sSql = sSql & " NPC_MEDREQONDRUGSCH = '" & IIf(_NurseStationDto.EnablePharmReqOnSchedule = True, "Y", "N") & "',"
                sSql = sSql & " NPC_SAMPLEREJNOTIFY = '" & IIf(_NurseStationDto.EnableSampleRejectNotify = True, "Y", "N") & "', "
                sSql = sSql & " NPC_DEFAULTPHCODE=? "
                sSql = sSql & " WHERE OU_CODE=?"
                AddParameter(oCmd, _NurseStationDto.DefaultPhCode)
                AddParameter(oCmd, _NurseStationDto.OUCODE)
            Else
                oCmd.Parameters.Clear()
                ' Locks NURSEPARAM until the transaction ends, so two concurrent inserts cannot
                ' read the same maximum key.
                oCmd.CommandText = "LOCK TABLE NURSEPARAM IN EXCLUSIVE MODE"
                oCmd.ExecuteNonQuery()
                ' The new key is the largest numeric NS_KEY plus one, so keys 1 to 7 give 8;
                ' to_number makes this query fail if any stored key is not numeric.
                sVals = "SELECT max(to_number(NS_KEY))+1 FROM NURSEPARAM  "
                oCmd.CommandText = sVals
                iRowCount = IIf(IsDBNull(oCmd.ExecuteScalar), 0, oCmd.ExecuteScalar)
                sSql = " INSERT INTO NURSEPARAM (NS_KEY,NPC_HideDrugSchColumns,NPC_SHOWSIGNIFICANTDATA,NPC_VERBALORDEREYEWITNESS,NPC_SHOWDISCHARGEDPATIENTS,"
                sSql = sSql & " NPC_BLOCKZEROSTOCKMED,CN_LABCODE,OU_PHCODE,CN_PHCODE,OU_CODE,OU_LABCODE,npn_NSNoteEdtHrs,NPC_QUCKRSLTAUTOVERIFICATION, NPC_LABDETLREQ,"
                sSql = sSql & " npc_PathologyReqProc,NPC_DEFAULTPHARMREQ,NPC_DFLTREFUNDPHOUCODE,npc_BlockBillAfterverify, NPC_SCHMEDINREFUND, NPC_IOBLADDERIRRGN,"
                sSql = sSql & " NSC_SHOWDISCINBILLING, NPC_MEDREQONDRUGSCH,NPC_SAMPLEREJNOTIFY,NPC_DEFAULTPHCODE )"
                ' VALUES follows the 24-column list one to one: key, five flags, six placeholders
                ' (CN_LABCODE, OU_PHCODE, CN_PHCODE, OU_CODE, OU_LABCODE, npn_NSNoteEdtHrs), four
                ' flags, the refund outlet placeholder, six flags, then NPC_DEFAULTPHCODE. Adding
                ' a column means editing both lists and, for a placeholder, inserting its
                ' AddParameter at the matching position.
                sSql = sSql & "     VALUES ('" & iRowCount & "', "
                sSql = sSql & "             '" & IIf(_NurseStationDto.HIDEDRUGSCHCOLUMNS = True, "Y", "N") & "', "
                sSql = sSql & "             '" & IIf(_NurseStationDto.SHOWSIGNIFICANTDATA = True, "Y", "N") & "', "
                sSql = sSql & "             '" & IIf(_NurseStationDto.VERBALORDEREYEWITNESS = True, "Y", "N") & "', "
                sSql = sSql & "             '" & IIf(_NurseStationDto.DISCHARGEDPATIENTS = True, "Y", "N") & "',"
                sSql = sSql & "             '" & IIf(_NurseStationDto.BLOCKZEROSTOCKMEDICINE = True, "Y", "N") & "',"
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?,?, "
                AddParameter(oCmd, _NurseStationDto.CNLABCODE)
                AddParameter(oCmd, _NurseStationDto.OU_PHCODE)
                AddParameter(oCmd, _NurseStationDto.CN_PHCODE)
                AddParameter(oCmd, _NurseStationDto.OUCODE)
                AddParameter(oCmd, _NurseStationDto.OULABCODE)
                AddParameter(oCmd, _NurseStationDto.LMTENTRYHOURS)
                sSql = sSql & "              '" & IIf(_NurseStationDto.QUCKRSLTAUTOVERIFCATION = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.LabtypeRequest = True, "Y", "N") & "', "

                sSql = sSql & "              '" & IIf(_NurseStationDto.PathologyPro = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.DefaultPharmacy = True, "Y", "N") & "', "
                sSql = sSql & "             ?, "
                AddParameter(oCmd, _NurseStationDto.Default_OU_PHCODE)
                sSql = sSql & "              '" & IIf(_NurseStationDto.BlockBillAfterverify = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.SchMedRefund = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.SHOWBLADDERIRRGN = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.ShowDiscInBilling = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.EnablePharmReqOnSchedule = True, "Y", "N") & "', "
                sSql = sSql & "              '" & IIf(_NurseStationDto.EnableSampleRejectNotify = True, "Y", "N") & "', "
                sSql = sSql & "              ? "
                AddParameter(oCmd, _NurseStationDto.DefaultPhCode)
                sSql = sSql & "   )"
            End If

            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            oCmd.Parameters.Clear()
            sSql = "UPDATE  IPPARAM  SET "
            ' Tax and manufacturer codes are concatenated with single quotes doubled by Replace,
            ' so a code such as O'X is stored intact; if no IPPARAM row matches the session
            ' hospital, the update changes nothing and raises no error.
            sSql = sSql & " IPC_DFLTTXCODE='" & Replace(_NurseStationDto.TaxCode, "'", "''") & "',"
            sSql = sSql & " IPC_DFLTMFCODE='" & Replace(_NurseStationDto.ManufactCode, "'", "''") & "' where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            sVals = "SELECT INOUTKEY FROM INOUTPARAM "
            oCmd.CommandText = sVals
            ' An existing INOUTPARAM key above zero selects the update branch; with no rows
            ' ExecuteScalar gives Nothing, which converts to 0.
            nKey = IIf(IsDBNull(oCmd.ExecuteScalar), 0, oCmd.ExecuteScalar)

            If nKey > 0 Then
                ' The UPDATE has no WHERE, so it rewrites the category names on every INOUTPARAM
                ' row; the seven parameters bind FIRSTIN through FOURTHOUT in column order.
                sSql = "UPDATE  INOUTPARAM  SET "
                sSql = sSql & " FIRSTIN=?,"
                sSql = sSql & " SECONDIN=?,"
                sSql = sSql & " THIRDIN=?,"
                sSql = sSql & " FIRSTOUT=?,"
                sSql = sSql & " SECONDOUT=?,"
                sSql = sSql & " THIRDOUT=?,"
                sSql = sSql & " FOURTHOUT=?"
                AddParameter(oCmd, _NurseStationDto.IntakeCategory1)
                AddParameter(oCmd, _NurseStationDto.IntakeCategory2)
                AddParameter(oCmd, _NurseStationDto.IntakeCategory3)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory1)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory2)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory3)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory4)
            Else
                ' Locks before reading the maximum key, for the same reason as the NURSEPARAM
                ' insert.
                oCmd.CommandText = "LOCK TABLE INOUTPARAM IN EXCLUSIVE MODE"
                oCmd.ExecuteNonQuery()
                sSql = "Select nvl(max(INOUTKEY),0) INOUTKEY from INOUTPARAM "
                oCmd.CommandText = sSql
                ' nvl(max,0)+1 gives 1 on an empty table, and a maximum of 3 gives 4.
                nKey = oCmd.ExecuteScalar + 1
                sSql = " INSERT INTO INOUTPARAM (INOUTKEY,FIRSTIN,SECONDIN,THIRDIN,FIRSTOUT,SECONDOUT,THIRDOUT,FOURTHOUT)"
                sSql = sSql & "     VALUES ('" & nKey & "', "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ?, "
                sSql = sSql & "             ? "
                AddParameter(oCmd, _NurseStationDto.IntakeCategory1)
                AddParameter(oCmd, _NurseStationDto.IntakeCategory2)
                AddParameter(oCmd, _NurseStationDto.IntakeCategory3)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory1)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory2)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory3)
                AddParameter(oCmd, _NurseStationDto.OutPutCategory4)
                sSql = sSql & "   )"
            End If
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            oCmd.Parameters.Clear()
            ' Audit entry with module 'NS', action 'M', the outlet code as the after-value, the
            ' session user as both user and creator, and the session hospital; parameters were
            ' cleared first because only Apc_After is bound.
            sSql = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            sSql = sSql & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            sSql = sSql & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            sSql = sSql & "Values ('NS',Sysdate,Null,Sysdate,'Parameter Setting', "
            sSql = sSql & "Null, " 'Apc_Before,
            sSql = sSql & "'M', " 'Apc_Action,
            sSql = sSql & "?, " 'Apc_After,
            AddParameter(oCmd, "Outlet " & _NurseStationDto.OUCODE)
            sSql = sSql & "Null, " 'Pt_No,
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', " 'Us_Code,
            sSql = sSql & "'Parameter Setting', "  'Apc_Reason,
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', " 'Created_Us_Code,
            sSql = sSql & "'" & HttpContext.Current.Session("HoCode") & "', " 'Apc_Mhcode,
            ' Machine and OS user names come from the web server process that runs this code, not
            ' from the browser client.
            sSql = sSql & "'" & System.Environment.MachineName & "', " 'Apc_Machine,
            sSql = sSql & "'" & System.Environment.UserName & "', " 'Apc_Osuser,
            ' Apc_Modulefrom records the executing assembly's four-part version number.
            sSql = sSql & "'" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString(4) & "') " 'Apc_Modulefrom)
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' oTrans is still Nothing if opening the connection or BeginTransaction failed, so
            ' rollback is skipped in that case.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears the operation status of one admission: an empty or Nothing SetState writes an
    ''' empty string, any other value is stored as given. It is not transactional and not scoped by
    ''' hospital, and it does not check the affected row count, so an unknown ipNo still returns
    ''' True; False only follows a logged exception.
    ''' </summary>
    Public Function SetPatientPreOPPostOP(ByVal ipNo As String, ByVal SetState As String) As Boolean
        Dim oConfig As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim sSql As String = ""

        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            sClinicalUser = oConfig.GetClinicalUser()
            oCmd.Connection = oConn
            If String.IsNullOrEmpty(SetState) Then
                sSql = " UPDATE IPADMISS SET IPC_OPERSTATUS='' WHERE IP_NO=?"
                AddParameter(oCmd, ipNo)
            Else
                sSql = " UPDATE IPADMISS SET IPC_OPERSTATUS=? WHERE IP_NO=?"
                AddParameter(oCmd, SetState)
                AddParameter(oCmd, ipNo)
            End If
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()
            oConn.Close()
            Return True
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a one-column table OPStat for the admission, with 'N' in place of a null
    ''' IPC_OPERSTATUS; an unknown ipNo gives an empty table rather than Nothing. The admission
    ''' number is trimmed before binding.
    ''' </summary>
    Public Function GetPatientPreOPPostOP(ByVal ipNo As String) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            sClinicalUser = oConfig.GetClinicalUser()
            oCmd.Connection = oConn
            sSql = "SELECT nvl(IPC_OPERSTATUS,'N') as OPStat FROM IPADMISS WHERE IP_NO=? "
            AddParameter(oCmd, ipNo.Trim())
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists distinct users holding any web right for module 'NS' whose login name contains
    ''' sFilter, with a display name and the login name.
    ''' </summary>
    Public Function GetNSWebUserRightList(sFilter As String) As DataTable
        Dim oConfig As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            sClinicalUser = oConfig.GetClinicalUser()
            oCmd.Connection = oConn
            sSql = " SELECT DISTINCT webrights.us_code as UserCode,   "
            ' The display name is the real name unless it is null or the literal 'N', in which
            ' case the login name usc_name is shown.
            sSql = sSql & "decode(nvl(users.usc_realname,'N'),'N',users.usc_name,users.usc_realname) UsrName, "
            sSql = sSql & "users.usc_name as loginUsrName  "
            sSql = sSql & " FROM webrights, users  "
            sSql = sSql & " WHERE users.us_code = webrights.us_code  "
            sSql = sSql & " AND webrights.cmodule = 'NS'  "
            ' sFilter is embedded with its quotes doubled rather than bound, so a filter like O'N
            ' still forms valid SQL.
            sSql = sSql & " AND users.usc_name like '%" & Replace(sFilter, "'", "''") & "%' "

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active pharmacy counters of the session hospital, sorted by description; a non-blank
    ''' Cn_code narrows the list to that counter.
    ''' </summary>
    Public Function GetPharmacyCounter(Optional Cn_code As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "   SELECT PC_CNTRCODE, "
            sSql = sSql & "        PCC_DESC, "
            sSql = sSql & "        PCC_ALIAS, "
            sSql = sSql & "         PCC_STATUS, "
            sSql = sSql & "         US_CODE "
            sSql = sSql & "    FROM PHCOUNTER "
            sSql = sSql & "   WHERE PCC_STATUS = 'Y' and PCC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            If Cn_code.Trim() <> "" Then
                sSql = sSql & "         AND  PC_CNTRCODE=?"
                AddParameter(oCmd, Cn_code)
            End If
            sSql = sSql & "ORDER BY PCC_DESC ASC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active billing counters, code and description, of the session hospital, optionally
    ''' narrowed to one CN_CODE.
    ''' </summary>
    Public Function GetBillCounter(Optional Cn_code As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " select CN_CODE, CNC_DESC from blcounter where CNC_STATUS='Y' and BCC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            If Cn_code.Trim() <> "" Then
                sSql = sSql & "         AND  CN_CODE=?"
                AddParameter(oCmd, Cn_code)
            End If
            sSql = sSql & " ORDER BY CNC_DESC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception

            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                             " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active pharmacies of the session hospital as outlet code and name; Ph_Code filters
    ''' on PH_CODE, which is not itself returned, so callers get the OU_CODE linked to that
    ''' pharmacy.
    ''' </summary>
    Public Function GetPharmacyOutlet(Optional Ph_Code As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "select OU_CODE,PHC_NAME from pharmacy where PHC_STATUS ='Y' and PRC_MHCODE ='" & HttpContext.Current.Session("HoCode") & "' "
            If Ph_Code.Trim() <> "" Then
                sSql = sSql & "         AND  PH_CODE=?"
                AddParameter(oCmd, Ph_Code)
            End If
            sSql = sSql & "  order by PHC_NAME"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function f_ippatientreleasereq for a release-request serial, passing the
    ''' year taken from Date.Now at call time and MhCode as the bound parameter.
    ''' </summary>
    Public Function GetSerialNumberForRelieveRequest(_CYear As Integer, Optional MhCode As String = "") As String
        Dim oConfig As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim slno As Object
        Dim scnt As String
        Dim sSql As String = ""
        Dim nYear As Integer
        Dim today As DateTime
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            today = Date.Now
            nYear = today.Year
            oCmd.Connection = oConn
            sSql = "SELECT f_ippatientreleasereq(" & nYear & ",?) FROM DUAL"
            AddParameter(oCmd, MhCode)
            oCmd.CommandText = sSql
            slno = oCmd.ExecuteScalar
            ' A NULL result arrives as DBNull, which CType to String cannot convert; that
            ' exception is logged and Nothing is returned, the same as for a failed call.
            scnt = CType(slno, String)
            Return scnt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the serial of a release request for the admission and patient whose IRC_CANCEL is
    ''' not 'C', with a null cancel flag counting as live. ExecuteScalar takes the first row only,
    ''' so with several live requests the one returned depends on database order; with none the
    ''' result is Nothing.
    ''' </summary>
    Public Function GetSerialNumberForRR(ByVal ipNo As String, ByVal PtNo As String) As String
        Dim oConfig As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim slno As Object
        Dim scnt As String
        Dim sSql As String = ""
        Dim nYear As Integer
        Dim today As DateTime
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            today = Date.Now
            nYear = today.Year
            oCmd.Connection = oConn
            sSql = "SELECT IPC_SLNO from IPPATIENTRELEASEREQ  WHERE"
            sSql = sSql & "   IP_NO =? AND PT_NO=? AND NVL(IRC_CANCEL,'N') <> 'C' "
            AddParameter(oCmd, ipNo)
            AddParameter(oCmd, PtNo)
            oCmd.CommandText = sSql
            slno = oCmd.ExecuteScalar
            scnt = CType(slno, String)
            Return scnt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records a release request and links it to the discharge bill in one transaction: inserts an
    ''' IPPATIENTRELEASEREQ row already marked 'Y' by the session user and not cancelled ('N'), then
    ''' writes its serial onto the matching DISBILLMAST row. Returns False without touching the
    ''' database when IPNo or ipcslno is blank.
    ''' </summary>
    Public Function RelieveRequestSave(ByVal IPNo As String, ByVal PtNo As String, ByVal ipcslno As String, ByVal PtName As String, ByVal MhCode As String, ByVal Remarks As String, ByVal dmcslno As String) As Boolean
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oTrans As OleDbTransaction
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim user As New UserProfileDto

        Try
            If IPNo.Trim.Length > 0 And ipcslno.Trim().Length > 0 Then
                oConn.ConnectionString = oConfig.GetConnectionString()
                oConn.Open()
                oCmd.Connection = oConn
                oTrans = oConn.BeginTransaction
                oCmd.Transaction = oTrans
                sSql = " insert into IPPATIENTRELEASEREQ (IPC_SLNO,PT_NO,IP_NO ,PTC_NAME,IRD_DATE,IRC_USCODE,DMC_SLNO,"
                sSql = sSql & "IRC_MARK,IRC_MARKUSCODE,IRC_MARKDATE,MH_CODE,IRC_CANCEL,IRC_MARKEDREM) values "
                ' Seven placeholders bound in order: serial, patient number, admission number,
                ' patient name, bill serial, hospital code, remarks; the user code is written
                ' inline for both the requester and the marker, and both timestamps come from
                ' sysdate.
                sSql = sSql & "( ? , ? , ? , ? , sysdate,'" & HttpContext.Current.Session("UserCode") & "', ? ,'Y','" & HttpContext.Current.Session("UserCode") & "',sysdate,?,'N',?) "
                AddParameter(oCmd, ipcslno)
                AddParameter(oCmd, PtNo)
                AddParameter(oCmd, IPNo)
                AddParameter(oCmd, PtName)
                AddParameter(oCmd, dmcslno)
                AddParameter(oCmd, MhCode)
                AddParameter(oCmd, Remarks)
                oCmd.CommandText = sSql
                oCmd.ExecuteNonQuery()
                oCmd.Parameters.Clear()
                ' If no DISBILLMAST row matches the admission, patient and bill serial, the update
                ' changes nothing and the request still commits.
                sSql = "UPDATE DISBILLMAST SET IPC_SLNO=?"
                sSql = sSql & "  where IP_NO=? AND PT_NO=? AND DMC_SLNO=?"
                AddParameter(oCmd, ipcslno)
                AddParameter(oCmd, IPNo)
                AddParameter(oCmd, PtNo)
                AddParameter(oCmd, dmcslno)
                oCmd.CommandText = sSql
                oCmd.ExecuteNonQuery()

                oTrans.Commit()
                oConn.Close()
                Return True
            End If
            Return False
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks an admission 'PCO' and records its actual release time, then, when the room type
    ''' releases beds from the nurse station ('NS'), frees the bed by moving it from 'T' to 'A'.
    ''' Runs in one transaction and returns False without database work when ptno or ipno is blank.
    ''' </summary>
    Public Function RRUpdateStatus(ByVal ipno As String, ByVal ptno As String, ByVal bdcode As String, ByVal rtcode As String, Optional ByVal Actreldate As DateTime = Nothing) As Boolean
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oTrans As OleDbTransaction
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim user As New UserProfileDto
        Dim Bedrelfrom As String = ""
        Try
            If ptno.Trim.Length > 0 And ipno.Trim.Length > 0 Then
                oConn.ConnectionString = oConfig.GetConnectionString()
                oConn.Open()
                oCmd.Connection = oConn
                oTrans = oConn.BeginTransaction
                oCmd.Transaction = oTrans
                sSql = "UPDATE  IPADMISS  SET IPC_CURSTATUS='PCO',"
                ' Actreldate defaults to Nothing, which for a DateTime is DateTime.MinValue;
                ' IsNothing on a boxed value type is False, so the comparison with Nothing
                ' decides: an explicit time is formatted with InvariantCulture into a 24-hour
                ' to_date, otherwise SYSDATE is stored.
                If Not IsNothing(Actreldate) And Actreldate <> Nothing Then
                    sSql = sSql & " IPD_ACTRELEASE=to_date('" & Actreldate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                Else
                    sSql = sSql & " IPD_ACTRELEASE=SYSDATE "
                End If
                sSql = sSql & " where IP_NO=? AND PT_NO=?"
                AddParameter(oCmd, ipno)
                AddParameter(oCmd, ptno)
                oCmd.CommandText = sSql
                oCmd.ExecuteNonQuery()
                oCmd.Parameters.Clear()
                sSql = "SELECT RTC_BEDRELEASEFROM FROM ROOMTYPE  WHERE RT_CODE=?"
                AddParameter(oCmd, rtcode)
                oCmd.CommandText = sSql
                ' A missing ROOMTYPE row gives Nothing rather than DBNull, so Bedrelfrom ends up
                ' Nothing, compares unequal to "NS", and the bed is left as it is.
                Bedrelfrom = IIf(IsDBNull(oCmd.ExecuteScalar), "", oCmd.ExecuteScalar)
                If Bedrelfrom = "NS" Then
                    oCmd.Parameters.Clear()
                    ' Only a bed currently in state 'T' changes, so repeating the call or running
                    ' it on a bed already moved on leaves the bed untouched.
                    sSql = "update bed set BDC_OCCUP='A' WHERE BD_CODE=? AND BDC_OCCUP='T'"
                    AddParameter(oCmd, bdcode)
                    oCmd.CommandText = sSql
                    oCmd.ExecuteNonQuery()
                End If
                oTrans.Commit()
                oConn.Close()
                Return True
            End If
            Return False
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists theatre bookings flagged as cancelled or rescheduled for admitted patients, reached
    ''' through room allocation, bed and nurse station, optionally narrowed to an outlet, a nurse
    ''' station or both. Returns the two booking flags and the admission and patient numbers.
    ''' </summary>
    Public Function GeNSSURReschedulelIst(ByVal OutletCode As String, ByVal NSCode As String) As DataTable
        Dim dt As New DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            Dim today As DateTime = DateTime.Now
            Dim nYear As Integer = today.Year
            oCmd.Connection = oConn
            sSql = "SELECT TBC_RESCHEDULE,TB_CANCEL,theatbook.IP_NO,theatbook.PT_NO  from theatbook,patient,IPADMISS,nurstation,rmall,bed,doctor  WHERE "
            sSql = sSql & "  Patient.PT_NO = theatbook.PT_NO AND IPADMISS.IP_NO =theatbook.IP_NO AND"
            ' Each optional condition ends with "and" so the fixed join conditions after it still
            ' complete the WHERE; the outlet code binds first and the station code second,
            ' matching their placeholder order.
            If OutletCode.Length > 0 Then
                sSql = sSql & " nurstation.ou_code = ?  and "
                AddParameter(oCmd, OutletCode)
            End If
            If NSCode.Length > 0 Then
                sSql = sSql & " nurstation.ns_code = ? and "
                AddParameter(oCmd, NSCode)
            End If

            sSql = sSql & "  ipadmiss.ip_no = rmall.ip_no And "
            sSql = sSql & "  ipadmiss.do_code = doctor.do_code and "
            sSql = sSql & "  rmall.bd_code = bed.bd_code and "
            sSql = sSql & "  bed.ns_code = nurstation.ns_Code "
            ' There is no DISTINCT, so a booking appears once for each matching room-allocation
            ' row of its admission.
            sSql = sSql & " AND (TB_CANCEL='Y' OR TBC_RESCHEDULE='Y')"

            oCmd.CommandText = sSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the session hospital's IPC_DISPASSISSUEREQ flag as a string, 'N' when the column is
    ''' null; with no IPPARAM row ExecuteScalar returns Nothing, and so does this method.
    ''' </summary>
    Public Function GetIpparamDet() As String
        Dim oConfig As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        Dim scnt As String
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "SELECT "
            sSql = sSql & " nvl(IPC_DISPASSISSUEREQ,'N') IPC_DISPASSISSUEREQ  "
            sSql = sSql & "  FROM  "
            sSql = sSql & "  IPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            oCmd.CommandText = sSql
            scnt = oCmd.ExecuteScalar
            Return scnt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                      " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table whose ou_code is the outlet's npc_ProcReqDefOuCode; no NURSEPARAM
    ''' row gives an empty table, and a null setting gives one row holding DBNull.
    ''' </summary>
    Public Function GetNSDefaultOutlet(ByVal Oucode As String) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try

            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()

            oCmd.Connection = oConn

            sSql = " SELECT npc_ProcReqDefOuCode ou_code "
            sSql = sSql & "  FROM NURSEPARAM "
            sSql = sSql & " WHERE OU_CODE = ?"
            AddParameter(oCmd, Oucode)

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active manufacturers with INITCAP descriptions, sorted; _FIlter is a raw predicate
    ''' appended after " and ", as in GetAllOutLets.
    ''' </summary>
    Public Function GetManufacturer(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select MF_CODE,initcap(MFC_DESC ) MFC_DESC from medmanuf where MFC_STATUS='Y' "
            If (_FIlter.Trim.Length > 0) Then
                sSql = sSql + " and " + _FIlter.Trim
            End If
            sSql = sSql & "  order by MFC_DESC asc "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns tax codes whose status is 'Y', treating a null status as inactive, with the same raw
    ''' _FIlter rule.
    ''' </summary>
    Public Function GetTaxcode(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select TX_CODE,INITCAP(TXC_DESC) TXC_DESC FROM TAX  WHERE NVL(TXC_STATUS,'N')='Y' "
            If (_FIlter.Trim.Length > 0) Then
                sSql = sSql + " and " + _FIlter.Trim
            End If
            sSql = sSql & "  order by TXC_DESC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active intake categories (IN_TYPE 'I') sorted by name in descending order.
    ''' </summary>
    Public Function GetIntakeCatgory() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select IC_NO,IN_CATEGORY  from  INOUTCATEGORYMASTER where IN_STATUS='Y' and IN_TYPE='I' "
            sSql = sSql & "  order by IN_CATEGORY DESC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Output counterpart of GetIntakeCatgory: active IN_TYPE 'O' categories, names descending.
    ''' </summary>
    Public Function GetOutPutCatgory() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select IC_NO,IN_CATEGORY  from  INOUTCATEGORYMASTER where IN_STATUS='Y' and IN_TYPE='O' "
            sSql = sSql & "  order by IN_CATEGORY DESC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Active nurses with name and serial only, without the user-account join or the extra SQL
    ''' fragment that GetNurses takes.
    ''' </summary>
    Public Function GetNursesList() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "SELECT nr_name,nr_slno from nurse WHERE nr_STATUS='Y' "
            sSql = sSql & "order by nr_name "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the session hospital's two discount-entry settings, AuthorityMand and CategoryMand,
    ''' each 'N' when null; no IPPARAM row gives an empty table.
    ''' </summary>
    Public Function GetDiscDetls() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " SELECT NVL(IPC_ACCEPTAUTHORITY,'N') AuthorityMand,  NVL(ipc_acceptdiscountcategory,'N')CategoryMand  FROM ipparam where mh_code ='" & HttpContext.Current.Session("HoCode") & "' "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct main description of the line-and-tube care master, sorted, with no
    ''' status filter; GetLineTubeDetl takes one of these values as MainDesc.
    ''' </summary>
    Public Function GetLineDesc() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select distinct ltc_MainDesc "
            sSql = sSql & " from LinesandTubesCareMast "
            sSql = sSql & " order by ltc_MainDesc "

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' This logging call passes Nothing as the exception, so only the message text is
            ' recorded.
            oConfig.SaveTextToFile("NurseStationDAL GetOutlets:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active sub-items of one line-or-tube main description, each with its status for
    ''' the given activity; items with no activity record still appear, with lac_status 'N' from nvl
    ''' over the outer join.
    ''' </summary>
    Public Function GetLineTubeDetl(ByVal MainDesc As String, ByVal Activity As String) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = "SELECT LinesandTubesCareMast.ltc_subdesc,LinesandTubesCareMast.LTN_slno,"
            sSql = sSql & " LinesandTubesCareMast.ltd_entdate,nvl(CareActivity.lac_status,'N') as lac_status,"
            sSql = sSql & " CareActivity.ltc_maindesc from LinesandTubesCareMast,"
            sSql = sSql & " (select NVL(LinesandTubesCareActivity.lac_status,'N') AS lac_status,"
            sSql = sSql & " LinesandTubesCareActivity.ltc_maindesc ,ltn_slno"
            sSql = sSql & "  from LinesandTubesCareActivity "
            sSql = sSql & " where linesandtubescareactivity.lac_activity=? "
            sSql = sSql & ") CareActivity"
            sSql = sSql & " where LinesandTubesCareMast.Ltc_MainDesc=? "
            ' Activity is bound before MainDesc because its ? sits inside the inline view, which
            ' comes earlier in the SQL text than the main WHERE.
            AddParameter(oCmd, Activity)
            AddParameter(oCmd, MainDesc)
            ' The (+) marks CareActivity as the optional side of the join on ltn_slno; the inline
            ' view already keeps only records for the requested activity.
            sSql = sSql & " and linesandtubescaremast.ltn_slno          =CareActivity.ltn_slno(+)"
            sSql = sSql & " AND NVL(LinesandTubesCareMast.ltc_status,'N')='Y'"
            sSql = sSql & " order by  Ltc_SubDesc,Ltn_order"

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("NurseStationDAL GetOutlets:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves a batch of line-and-tube care activity settings in one transaction. For each item it
    ''' looks for an activity row with the same main description, activity and ltn_slno: an existing
    ''' row is updated with the session user, order and status, while a missing row is created only
    ''' when the item's status is 'Y'. An empty list commits nothing and returns True; a failure
    ''' rolls back, logs and rethrows a wrapped exception instead of returning False.
    ''' </summary>
    Public Function SaveLineTube(_LineTubeLst As List(Of NurseLineTubeSett)) As Boolean
        Dim oConfig As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oTrans As OleDbTransaction
        Dim sSql As String = ""
        Dim sVals As String = ""
        Dim iRowCount As Integer = 0
        Dim nslno As Integer = 0
        ' A local that shadows the instance field, so this method leaves the field unchanged.
        Dim sClinicalUser As String = ""
        Dim sDate As DateTime = Date.Now
        Try
            sClinicalUser = oConfig.GetClinicalUser()
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans

            ' The same command and transaction serve every item, so each group of statements
            ' starts by clearing the parameter list before binding its own values.
            For Each obj In _LineTubeLst
                With obj
                    If _LineTubeLst.Count > 0 Then
                        oCmd.Parameters.Clear()
                        sSql = "SELECT ltn_slno FROM LinesandTubesCareActivity"
                        sSql = sSql & " where  Ltc_MainDesc=? "
                        sSql = sSql & " and lac_activity=?"
                        sSql = sSql & " and ltn_slno=?"
                        AddParameter(oCmd, .ltc_maindesc)
                        AddParameter(oCmd, .lac_activity)
                        AddParameter(oCmd, .ltn_slno)
                        oCmd.CommandText = sSql

                        oCmd.CommandText = sSql
                        ' Convert.ToInt16 turns a missing row (Nothing) into 0 and throws
                        ' OverflowException for a serial above 32767, which rolls back the whole
                        ' batch.
                        iRowCount = Convert.ToInt16(oCmd.ExecuteScalar())

                        ' A non-zero result means the row exists; that ltn_slno is reused in the
                        ' WHERE of the update below.
                        If iRowCount <> "0" Then
                            oCmd.Parameters.Clear()
                            sSql = "update LinesandTubesCareActivity set "
                            sSql = sSql & " us_code='" & HttpContext.Current.Session("UserCode").ToString.Trim() & "',"
                            sSql = sSql & " ltc_maindesc=? ,"
                            sSql = sSql & " lac_activity=?,"
                            sSql = sSql & " lan_order=?,"
                            AddParameter(oCmd, .ltc_maindesc)
                            AddParameter(oCmd, .lac_activity)
                            AddParameter(oCmd, .lan_order)
                            sSql = sSql & " lad_edtdate=SYSDATE, "
                            ' Any status other than 'Y' is saved as 'N'.
                            If .ltc_status = "Y" Then
                                sSql = sSql & " lac_status = 'Y'"
                            Else
                                sSql = sSql & " lac_status = 'N'"
                            End If
                            sSql = sSql & " where ltn_slno='" & iRowCount & "'"
                            sSql = sSql & " and  ltc_maindesc=?"
                            sSql = sSql & " and  lac_activity=?"
                            AddParameter(oCmd, .ltc_maindesc)
                            AddParameter(oCmd, .lac_activity)
                            oCmd.CommandText = sSql
                            oCmd.ExecuteNonQuery()
                        Else
                            ' A missing row is created only for an active item; GetLineTubeDetl
                            ' already reports items without a row as 'N'.
                            If .ltc_status = "Y" Then
                                Dim today As DateTime = DateTime.Now
                                Dim nYear As Integer = today.Year
                                oCmd.Parameters.Clear()
                                ' Locks the table until the transaction ends, so concurrent saves
                                ' cannot compute the same next lan_slno.
                                oCmd.CommandText = "LOCK TABLE LinesandTubesCareActivity IN EXCLUSIVE MODE"
                                oCmd.ExecuteNonQuery()
                                ' NVL(MAX,0)+1 gives 1 on an empty table, and 42 when the highest
                                ' lan_slno is 41.
                                sSql = "SELECT NVL(MAX(lan_slno),0)+1 NEXTNO  FROM LinesandTubesCareActivity"
                                oCmd.CommandText = sSql

                                oCmd.CommandText = sSql
                                nslno = Convert.ToInt16(oCmd.ExecuteScalar())

                                ' Deletes any row with the same main description, activity and
                                ' ltn_slno before inserting, so this path leaves exactly one row
                                ' for that triple.
                                sSql = " Delete from LinesandTubesCareActivity where ltc_maindesc= ?"
                                sSql = sSql & " and lac_activity=? and ltn_slno=?"
                                AddParameter(oCmd, .ltc_maindesc)
                                AddParameter(oCmd, .lac_activity)
                                AddParameter(oCmd, .ltn_slno)
                                oCmd.CommandText = sSql
                                oCmd.ExecuteNonQuery()
                                oCmd.Parameters.Clear()

                                sSql = " INSERT INTO LinesandTubesCareActivity (lan_slno,ltc_maindesc, "
                                sSql = sSql & " lac_activity, "
                                sSql = sSql & " ltn_slno, "
                                sSql = sSql & " lac_status, "
                                sSql = sSql & "  us_code, "
                                sSql = sSql & " lad_entdate , "
                                sSql = sSql & " lad_edtdate ,"
                                sSql = sSql & " lan_order ) "
                                ' lan_slno is written as quoted text from nslno and the user code
                                ' inline; the four ? bind main description, activity, ltn_slno and
                                ' status, and lan_order binds fifth, after the entry date.
                                sSql = sSql & "  values ('" & nslno & "',? ,?,?,?,'" & HttpContext.Current.Session("UserCode") & "', "
                                AddParameter(oCmd, .ltc_maindesc)
                                AddParameter(oCmd, .lac_activity)
                                AddParameter(oCmd, .ltn_slno)
                                AddParameter(oCmd, .ltc_status)
                                ' The item's own lad_entdate becomes the entry date, formatted
                                ' with InvariantCulture for the to_date mask, while lad_edtdate is
                                ' sysdate.
                                sSql = sSql & "  TO_DATE ('" & .lad_entdate.ToString("dd/MM/yyyy  HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') ,sysdate, "
                                sSql = sSql & "?)"
                                AddParameter(oCmd, .lan_order)
                            End If
                        End If
                    End If
                End With
                ' Runs the statement left in sSql for this item; for a new active item this is
                ' where the INSERT built above is executed.
                oCmd.CommandText = sSql
                oCmd.ExecuteNonQuery()
            Next

            oTrans.Commit()

            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oConfig.SaveTextToFile("Failed to Save Line and Tubes" & ex.Message, Nothing, "", "")
            ' The original exception is kept as InnerException, so callers can still read the
            ' database error.
            Throw New Exception("Failed to Save Line and Tubes", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the show-rate flag and description of the outlet stored in Session("OutletCode"); if
    ''' that session value is missing, ToString throws and the method logs and returns Nothing.
    ''' </summary>
    Public Function GetRateShow() As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = " select OU_CODE,INITCAP(OUC_DESC)OUC_DESC,OUC_SHOWRATE  "
            sSql = sSql & " from outlet where OU_CODE ='" & HttpContext.Current.Session("OutletCode").ToString() & "' "

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & _
                       " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the nursing assessment rows of one assessment serial in the session hospital, with
    ''' patient name, mobile and next-of-kin contact and the doctor's name; a non-empty IpnCnt
    ''' selects one revision. Rows are ordered by serial, then revision descending and entry date
    ''' descending, so the latest revision comes first.
    ''' </summary>
    Public Function LoadAssessmentdetails(ByVal Ipnslno As String, Optional ByVal IPNo As String = "", Optional ByVal Pt_No As String = "", Optional ByVal IpnCnt As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim sWhere As String = ""
        Dim sClinicalUser As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' sClinicalUser here is the local declared above, which shadows the instance field.
            sClinicalUser = oConfig.GetClinicalUser()
            sSql = "select " & sClinicalUser & " IPNURSEASSESSMENT.*,patient.PTC_PTNAME,patient.PTC_MOBILE,patient.PTC_KINCONTACTNO,doctor.doc_name as DocName  from " & sClinicalUser & " IPNURSEASSESSMENT ,Patient,doctor where  "
            sSql = sSql & "  IPN_SLNO= ? "
            AddParameter(oCmd, Ipnslno)
            sSql = sSql & "and Patient.PT_No=" & sClinicalUser & "  IPNURSEASSESSMENT.Pt_No and IPNURSEASSESSMENT.do_code=doctor.do_code AND IPNURSEASSESSMENT.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
            If IpnCnt <> "" Then
                sSql = sSql & "  and ipn_cnt= ?"
                AddParameter(oCmd, IpnCnt)
            End If
            sSql = sSql & "  order by ipn_slno,ipn_cnt desc ,ipd_entdate desc "

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("NureseStationDAL LoadAssessmentdetails:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the pain entries of one nurse assessment serial in the session hospital, with the
    ''' pain character description and a Slno numbered by edit date ascending. Showallentry "Y"
    ''' returns one row per distinct pain entry across all revisions, carrying the highest revision
    ''' count and latest edit date; any other value returns the rows of revision ipnCnt only.
    ''' </summary>
    Public Function GetIPPainAssessments(Optional ByVal ipnSlno As String = "", Optional ByVal ipnCnt As String = "", Optional ByVal Showallentry As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim nIpCode As Integer = 0
        Dim sClinicalUser As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oConfig.GetClinicalUser()
            If Showallentry = "Y" Then
                ' In this branch the first ? sits in the US_CODE subquery of the select list and
                ' the second in the inner WHERE, so ipnSlno is bound twice in that order; the
                ' subquery fetches the user of the row with that serial, the grouped revision and
                ' the same order.
                sSql = "select row_number() OVER (ORDER BY ipd_eddate ASC) Slno, IPN_SLNO,IPN_CNT,IPN_ORDER,IPC_LOCATION,IPC_INTENSITY,IPC_FREQUENCY,NCH_CODE,IPC_DURATION,IPC_RADIATION,MH_CODE,(select US_CODE from " & sClinicalUser & " IPNurseAssessmentPain S where S.IPN_SLNO=?  and S.IPN_CNT=A.IPN_CNT and  S.IPN_ORDER=A.IPN_ORDER) US_CODE,NP_CHARDESC,"
                AddParameter(oCmd, ipnSlno)
                ' The edit date is returned as text in 12-hour form with AM or PM.
                sSql = sSql & " to_char(IPD_EDDATE,'dd/MM/yyyy hh12:mi:ss AM') IPD_EDDATE "
                sSql = sSql & " FROM ( "
                ' Grouping on every descriptive column means an entry whose location, intensity or
                ' other values changed between revisions yields one row per distinct set of
                ' values; order 1 with identical values in revisions 1 and 2 gives one row with
                ' IPN_CNT 2.
                sSql = sSql & " select  IPN_SLNO,MAX(IPN_CNT) IPN_CNT,IPN_ORDER,IPC_LOCATION,IPC_INTENSITY,IPC_FREQUENCY,ipnurseassessmentpain.NCH_CODE,IPC_DURATION,IPC_RADIATION,MH_CODE,NURSE_ASSES_CHARACTER.nch_desc as NP_CHARDESC,"
                sSql = sSql & " MAX(IPD_EDDATE) IPD_EDDATE  "
                sSql = sSql & " from " & sClinicalUser & " IPNurseAssessmentPain ," & sClinicalUser & " NURSE_ASSES_CHARACTER "
                sSql = sSql & " where NURSE_ASSES_CHARACTER.NCH_CODE=IPNurseAssessmentPain.NCH_CODE AND IPN_SLNO=?   AND MH_CODE = '" & HttpContext.Current.Session("HoCode") & "'  "
                AddParameter(oCmd, ipnSlno)
                sSql = sSql & " GROUP BY    IPN_SLNO,IPN_ORDER,IPC_LOCATION,IPC_INTENSITY,IPC_FREQUENCY,ipnurseassessmentpain.NCH_CODE,IPC_DURATION, IPC_RADIATION, MH_CODE, NURSE_ASSES_CHARACTER.nch_desc) A "
            Else
                ' The single-revision branch binds ipnSlno then ipnCnt and takes US_CODE straight
                ' from each row.
                sSql = "select row_number() OVER (ORDER BY ipd_eddate ASC) Slno, IPN_SLNO,IPN_CNT,IPN_ORDER,IPC_LOCATION,IPC_INTENSITY,IPC_FREQUENCY,ipnurseassessmentpain.NCH_CODE,IPC_DURATION,IPC_RADIATION,MH_CODE,US_CODE,NURSE_ASSES_CHARACTER.nch_desc as NP_CHARDESC,"
                sSql = sSql & " to_char(IPD_EDDATE,'dd/MM/yyyy hh12:mi:ss AM') IPD_EDDATE  "
                sSql = sSql & " from " & sClinicalUser & " IPNurseAssessmentPain ," & sClinicalUser & " NURSE_ASSES_CHARACTER "
                sSql = sSql & " where NURSE_ASSES_CHARACTER.NCH_CODE=IPNurseAssessmentPain.NCH_CODE AND IPN_SLNO=? AND IPN_CNT =?  AND MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
                AddParameter(oCmd, ipnSlno)
                AddParameter(oCmd, ipnCnt)
            End If
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("NurseStationDAL GetIPPainAssessments:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's nursing assessments with the recording user's display name and alias and
    ''' the doctor's name, latest revision and entry first within each serial. Filters on admission,
    ''' revision, serial and entry date are each added only when given, in that binding order.
    ''' </summary>
    Public Function GetNurseAssessments(patNo As String, Optional ByVal Ipno As String = "", Optional ByVal IpnCnt As String = "", Optional ByVal IpnSlno As String = "", Optional ByVal sEntryDate As DateTime = Nothing) As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim nIpCode As Integer = 0
        Dim sClinicalUser As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oConfig.GetClinicalUser()
            sSql = "select A.*, Initcap(nvl(B.Usc_RealName,B.USC_NAME)) USC_NAME,B.USC_ALIAS,Initcap(Doctor.Doc_name)Doc_name "
            sSql = sSql & " from " & sClinicalUser & " IPNURSEASSESSMENT A,Users B,Doctor where "
            ' Users and Doctor are outer-joined with (+), so assessments without a matching user
            ' or doctor still come back with nulls in those columns; nvl falls back from the real
            ' name to USC_NAME before INITCAP.
            sSql = sSql & "A.US_CODE=B.US_CODE(+) and A.Do_CODE=Doctor.Do_CODE(+) and A.PT_NO=? "
            AddParameter(oCmd, patNo)

            If Ipno <> "" Then
                sSql = sSql & "  and A.IP_NO=?"
                AddParameter(oCmd, Ipno)
            End If
            If IpnCnt <> "" Then
                sSql = sSql & "  and A.IPN_CNT=?"
                AddParameter(oCmd, IpnCnt)
            End If
            If IpnSlno <> "" Then
                sSql = sSql & "  and A.IPN_SLNO=?"
                AddParameter(oCmd, IpnSlno)
            End If
            ' sEntryDate defaults to Nothing, that is DateTime.MinValue, so any other value counts
            ' as a requested day; trunc drops the time so every entry on that day matches, and
            ' InvariantCulture makes the MM/dd/yyyy text fit its mask.
            If sEntryDate <> Nothing Then
                sSql = sSql & "  and trunc(ipd_entdate)=to_date('" & sEntryDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','MM/dd/yyyy')"
            End If
            sSql = sSql & " order by a.ipn_slno, a.ipn_cnt  DESC, ipd_entdate DESC "
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("NurseStationDal GetNurseAssessments:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per distinct entry day, as dd/mm/yyyy text, of an admission's nursing
    ''' assessments, with assessing doctor, speciality, hospital description, admission date and
    ''' admitting doctor, each doctor name paired with a salutation alias.
    ''' </summary>
    Public Function GetIpNursesAssesmentDate(ByVal InPatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal Ptno As String = "") As System.Data.DataTable
        Dim oConfig As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim nIpCode As Integer = 0
        Dim sClinicalUser As String = ""
        Try
            oConn.ConnectionString = oConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oConfig.GetClinicalUser()
            sSql = "select Distinct to_char(ipnurseassessment.ipd_entdate,'dd/mm/yyyy')ipd_entdate,IPNURSEASSESSMENT.do_code,IPNURSEASSESSMENT.pt_no, "
            sSql = sSql & "  IPNURSEASSESSMENT.ip_no,initcap(doctor.doc_name) doc_name,initcap(multihospital.mhc_desc) mhc_desc,"
            ' Two doctor roles appear: doctor and salutation describe the doctor on the
            ' assessment, while d and s describe the admitting doctor from ipadmiss; each
            ' salutation alias falls back to 'Dr' when its outer join finds none.
            sSql = sSql & "  ipd_date admitdate,nvl(salutation.sac_alias,'Dr') salalias,initcap(d.doc_name) admitdname,nvl(s.sac_alias,'Dr') salali,IPNURSEASSESSMENT.mh_code,"
            sSql = sSql & "  initcap(Speciality.SPC_DESC) Speciality"
            sSql = sSql & "  from " & sClinicalUser & " IPNURSEASSESSMENT IPNURSEASSESSMENT,doctor,multihospital,ipadmiss,salutation, doctor d,salutation s,Speciality where "
            sSql = sSql & "  IPNURSEASSESSMENT.do_code = doctor.do_code"
            sSql = sSql & "  AND doctor.sa_code = salutation.sa_code (+) "
            sSql = sSql & "  AND IPNURSEASSESSMENT.ip_no = ?"
            AddParameter(oCmd, InPatientNo)
            sSql = sSql & "  AND IPNURSEASSESSMENT.ip_no = ipadmiss.ip_no "
            sSql = sSql & "  AND IPNURSEASSESSMENT.mh_code = multihospital.mh_code "
            sSql = sSql & "  AND ipadmiss.do_code = d.do_code "
            sSql = sSql & "  AND d.sa_code = s.sa_code (+) "
            ' Speciality is an inner join on the assessing doctor's SP_CODE, so assessments by a
            ' doctor with no matching speciality are left out.
            sSql = sSql & "  and doctor.SP_CODE = Speciality.SP_CODE"
            ' DoCode filters on the admitting doctor in ipadmiss, not the assessing one;
            ' parameters bind admission number, then DoCode, then Ptno, as their placeholders
            ' appear.
            If DoCode <> "" Then
                sSql = sSql & " AND ipadmiss.do_code = ?"
                AddParameter(oCmd, DoCode)
            End If
            If Ptno <> "" Then
                sSql = sSql & "  and IPNURSEASSESSMENT.pt_no=?"
                AddParameter(oCmd, Ptno)
            End If
            sSql = sSql & " ORDER BY ipd_entdate DESC "

            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            oConfig.SaveTextToFile("NurseStationDal GetIpNursesAssesmentDate:" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
