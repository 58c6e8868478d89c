' Reads laundry data from an Oracle database over OleDb and returns it as DataTables or as a
' single rate. The data covers department and outlet mappings, vendor washing rates, employee pick
' lists, active items with live stock, damage records, and stock held centrally or per department
' and outlet type. Each method builds SQL text, binds values to positional ? markers in the order
' they appear, opens its own connection from AppSettings, loads the rows, and disposes the command
' and connection in Finally. No state is shared between calls. On an exception a method logs
' through SaveTextToFile and returns Nothing, or 0.0 for the rate lookup, so callers must check
' for that.
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core
Imports System.IO

Partial Public Class LaundryDAL
#Region "Laundry"

#Region "Common Function"
    ''' <summary>
    ''' Returns the department and outlet mappings stored for one MH_CODE. Each row carries the
    ''' constant flags SAVED = 1 and REMOVED = 0, so a caller can tell stored rows from rows it adds
    ''' or removes later. A Nothing MhCode is bound as an empty string rather than failing.
    ''' </summary>
    Public Function GetSavedOutlets(ByVal MhCode As String) As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try
            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ' The payroll user value is pasted verbatim in front of DEPTMAST in the SQL text, so
            ' the two together must form a valid table reference.
            Dim sPayrollusername As String = myal.GetPayrollUser()


            ' NVL shows the department description when the mapping has one and falls back to the
            ' outlet description otherwise.
            ssql = "   SELECT NVL (" & sPayrollusername & "DEPTMAST.DPC_DESC, OUTLET.OUC_DESC) DEPNAME, "
            ssql = ssql & "         LL_DEPTOUTLETMAPPING.DP_CODE, "
            ssql = ssql & "         LL_DEPTOUTLETMAPPING.OU_CODE, "
            ssql = ssql & "         LL_DEPTOUTLETMAPPING.DOC_TYPE, "
            ssql = ssql & "         LL_DEPTOUTLETMAPPING.MH_CODE, "
            ssql = ssql & "         1 AS SAVED, "
            ssql = ssql & "         0 AS REMOVED "
            ssql = ssql & "    FROM LL_DEPTOUTLETMAPPING, " & sPayrollusername & "DEPTMAST, OUTLET "
            ' The (+) marks are Oracle outer joins: a mapping row is kept even when its DP_CODE or
            ' OU_CODE matches nothing, and the missing description is then null.
            ssql = ssql & "   WHERE     LL_DEPTOUTLETMAPPING.DP_CODE = " & sPayrollusername & "DEPTMAST.DP_CODE(+) "
            ssql = ssql & "         AND LL_DEPTOUTLETMAPPING.OU_CODE = OUTLET.OU_CODE(+) "
            ssql = ssql & "         AND LL_DEPTOUTLETMAPPING.MH_CODE = ? "
            ' OleDb binds ? markers by position, not by the name given here, so parameters must be
            ' added in the same order as their markers appear in the SQL.
            mycommand.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            ssql = ssql & "ORDER BY LL_DEPTOUTLETMAPPING.DOC_TYPE "
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this method expects to run inside
            ' a web request; the same logging pattern repeats in every method below.
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            ' Disposing the connection closes it; the reader was already closed by its Using block
            ' before the table was returned.
            myconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns NRATE from the first row LL_VENDORRATES yields for the given vendor and item,
    ''' matched case-insensitively after trimming. Either filter is skipped when its argument is
    ''' empty; with both empty the query is just WHERE 1 = 1 and the rate of whichever row comes
    ''' first is returned.
    ''' </summary>
    Public Function WashingRateOFvendor(Optional ByVal VendorCode As String = "", Optional ByVal ItemCode As String = "") As Double
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable

        Dim dWR As Double = 0.0
        Try
            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection

            ' WHERE 1 = 1 lets each optional condition below be appended the same way, starting
            ' with AND.
            ssql = "select NRATE WASHRATE " & _
                " FROM LL_VENDORRATES" & _
                " WHERE 1 = 1"

            ' Passing Nothing explicitly makes Length throw, and the Catch then returns 0.0.
            If VendorCode.Length > 0 Then
                ssql = ssql & " AND upper(VENDORCODE)=?"
                mycommand.Parameters.AddWithValue("VENDORCODE", VendorCode.Trim.ToUpper)
            End If
            If ItemCode.Length > 0 Then
                ssql = ssql & " AND upper(ITEMCODE)=?"
                mycommand.Parameters.AddWithValue("ITEMCODE", ItemCode.Trim.ToUpper)
            End If

            mycommand.CommandText = ssql
            ' ExecuteScalar gives Nothing when no row matches, which converts to 0.0. A null NRATE
            ' comes back as DBNull, whose conversion throws and also ends in the 0.0 return. A
            ' stored rate of zero therefore looks the same as a missing one.
            dWR = mycommand.ExecuteScalar()
            Return dWR
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0.0
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds an employee pick list from the payroll database, optionally filtered by a name
    ''' fragment and a department code prefix. The desig argument chooses the base query: "hod"
    ''' switches to a distinct list of employees who have a linked user with rights rows, while
    ''' "hr", empty or any other value uses the active, not-resigned employee list.
    ''' </summary>
    Public Function GetemployeesForYearlyRequest(Optional ByVal DeptCode As String = "", Optional ByVal sfilter As String = "", Optional ByVal desig As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            ' Default base query: keeps rows whose EML_ACTIVE is not 'F' and whose resign/suspend
            ' status is not 'R'. A null status is treated as 'S' and kept, but a null EML_ACTIVE
            ' fails the comparison and is dropped.
            ssql = "select EM_CODE, EMC_NAME from EMPLOYMAST  WHERE (UPPER (EML_ACTIVE) <> 'F' AND UPPER (NVL(EMC_RES_SUS_STATUS,'S')) <> 'R') "
            If desig.Length > 0 Then
                If desig.Trim.ToLower = "hr" Then
                    ssql = "select EM_CODE, EMC_NAME from EMPLOYMAST  WHERE (UPPER (EML_ACTIVE) <> 'F' AND UPPER (NVL(EMC_RES_SUS_STATUS,'S')) <> 'R') "
                ElseIf desig.Trim.ToLower = "hod" Then
                    ' The hod query joins rights to users to employees and keeps a row when the
                    ' employee is active or not marked 'R'. DISTINCT collapses the duplicates
                    ' produced when one employee has several rights rows.
                    ssql = "select distinct R.EM_CODE EM_CODE, E.EMC_NAME EMC_NAME from AP_RIGHTS A, reg_user R,  EMPLOYMAST E where A.USID=R.USID and  R.EM_CODE=E.EM_CODE and (upper(E.EML_ACTIVE)='T' or upper(E.EMC_RES_SUS_STATUS)<>'R') "
                End If
            End If

            If sfilter.Length > 0 Then

                ' The name filter matches anywhere in the name, case-insensitively: sfilter "ann"
                ' becomes ANN and finds both "ANNA" and "JOANNE".
                ssql = ssql & " and upper(EMC_NAME) like '%' || ? || '%' "
                mycommand.Parameters.AddWithValue("EMC_NAME", sfilter.ToUpper)
            End If
            If DeptCode.Length > 0 Then
                ' The department filter is a prefix match, so DeptCode "10" also matches "101" and
                ' "10A". Its parameter is added after the name parameter, matching the marker
                ' order.
                ssql = ssql & " and upper(DP_CODE) like ? || '%'"
                mycommand.Parameters.AddWithValue("DP_CODE", DeptCode.ToUpper)
            End If
            ' The ORDER BY goes on the inner query so the ROWNUM cut below keeps the first 50
            ' names alphabetically.
            ssql = ssql & " order by EMC_NAME"
            ' The outer SELECT is needed because Oracle assigns ROWNUM before ORDER BY within one
            ' query; the hod list is returned without this limit.
            If desig.Trim.ToLower <> "hod" Then ssql = "SELECT * FROM (" & ssql & ") WHERE ROWNUM <= 50"
            ' Unlike the other methods, this one connects with the payroll connection string, and
            ' only after the SQL text is complete.
            myconnection.ConnectionString = myal.GetPayrollConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function


#Region "Utilities Part"
    ''' <summary>
    ''' Lists active items with their live stock for the MH_CODE held in the session under "hoCode",
    ''' optionally limited to names starting with sfilter and always sorted by name. Only status 'Y'
    ''' counts as active; a null status counts as 'N' and is excluded.
    ''' </summary>
    Public Function loadLaundryItems(Optional ByVal sfilter As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ' RPAD pads the code on the right with zeros to four characters and cuts longer codes
            ' to four: "12" becomes "1200", and "12345" becomes "1234".
            ssql = " SELECT RPAD(LL_ITEMMASTER.ITEMCODE,4, '0') ITEMCODE, "
            ssql = ssql & "       LL_ITEMMASTER.ITEMNAME, "
            ssql = ssql & "       LL_ITEMMASTER.ITEM_TYPE, "
            ssql = ssql & "       LL_ITEMLIVESTOCK.LLN_STOCK "
            ssql = ssql & "  FROM LL_ITEMMASTER, LL_ITEMLIVESTOCK "
            ssql = ssql & " WHERE     LL_ITEMMASTER.ITEMCODE = LL_ITEMLIVESTOCK.ITEMCODE "
            ssql = ssql & "       AND NVL (LL_ITEMMASTER.status, 'N') = 'Y' "
            ssql = ssql & "       AND LL_ITEMLIVESTOCK.MH_CODE = ?  "
            ' The session value goes through Convert.ToString, so a missing key binds an empty
            ' string rather than throwing.
            mycommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(Web.HttpContext.Current.Session("hoCode")))
            If sfilter.Length > 0 Then
                ' The ORDER BY is written in both branches because it must come after the optional
                ' name condition.
                ssql = ssql & " and upper( LL_ITEMMASTER.ITEMNAME) like ? || '%' order by  LL_ITEMMASTER.ITEMNAME"
                mycommand.Parameters.AddWithValue("ITEMNAME", sfilter.ToUpper)

            Else
                ssql = ssql & " order by  LL_ITEMMASTER.ITEMNAME "
            End If

            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns damage records that are not cancelled (LDC_CANCEL 'N') for active items, together
    ''' with each item's live stock for the session's HoCode. Optional filters narrow the rows by
    ''' serial number, remark fragment, exact item code and date range, and results are sorted by
    ''' damage date.
    ''' </summary>
    Public Function GetDamagedItems(Optional ByVal slno As Integer = 0, Optional ByVal FRMdate As Date = Nothing, Optional ByVal TOdate As Date = Nothing, Optional ByVal item As String = "", Optional ByVal Remarks As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ssql = "Select  LL_DAMAGE.LDD_DDATE,LL_ITEMMASTER.ITEMNAME,LL_ITEMMASTER.ITEMCODE,LL_ITEMMASTER.ITEM_TYPE,"
            ssql = ssql & "           LL_DAMAGE.LDN_DQTY,LL_DAMAGE.LDC_REMARK,LL_DAMAGE.LDN_SLNO, LL_ITEMLIVESTOCK.LLN_STOCK "
            ssql = ssql & "       from LL_DAMAGE,LL_ITEMMASTER,LL_ITEMLIVESTOCK where LDC_CANCEL='N' "
            ssql = ssql & "       and LL_ITEMMASTER.ITEMCODE=LL_DAMAGE.ITEMCODE "
            ssql = ssql & "       and  LL_ITEMMASTER.ITEMCODE = LL_ITEMLIVESTOCK.ITEMCODE "
            ssql = ssql & "      AND NVL (LL_ITEMMASTER.status, 'N') = 'Y'"
            ' Only the item's stock row for the current session code is joined, so an item with no
            ' stock row for that code loses its damage records from the result.
            ssql = ssql & "  and LL_ITEMLIVESTOCK.MH_CODE =?"
            mycommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' A serial number of zero or less means no serial filter. A positive one is written
            ' into the SQL as an integer literal rather than bound.
            If slno > 0 Then
                ssql = ssql & "       and LL_DAMAGE.LDN_SLNO=" & slno & " "
            End If
            ' Parameters are added in the same order as their markers: MH_CODE first, then the
            ' remark, then the item code.
            If Remarks <> "" Then
                ssql = ssql & " AND "
                ssql = ssql & "Upper(LL_DAMAGE.LDC_REMARK) like '%' || ? || '%'"
                mycommand.Parameters.AddWithValue("LDC_REMARK", Remarks.ToUpper)
            End If
            ' The item code is compared exactly, with no trimming or case change, unlike the
            ' remark filter above.
            If item <> "" Then
                ssql = ssql & " AND "
                ssql = ssql & "LL_DAMAGE.ITEMCODE=? "
                mycommand.Parameters.AddWithValue("ITEMCODE", item)
            End If
            ' Both dates must be set for the range to apply, and an unset Date equals Nothing, so
            ' a single bound on its own is ignored. And evaluates both sides, which has no effect
            ' here because neither side has side effects.
            If FRMdate <> Nothing And TOdate <> Nothing Then
                ' The range covers whole days inclusively: FRMdate on the 5th and TOdate on the
                ' 7th of a month give the 5th at 00:00:00 through the 7th at 23:59:59. The
                ' invariant culture keeps the text in line with the dd/MM/yyyy mask passed to
                ' to_date.
                ssql = ssql & " and (LL_DAMAGE.LDD_DDATE >= to_date('" + FRMdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                ssql = ssql & " LL_DAMAGE.LDD_DDATE <= to_date('" + TOdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
            End If

            ssql = ssql & " order by  LL_DAMAGE.LDD_DDATE "

            mycommand.CommandText = ssql

            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns item name, type and live stock for every LL_ITEMLIVESTOCK row with a matching item.
    ''' There is no session or status filter, so an item appears once per stock row and inactive
    ''' items are included.
    ''' </summary>
    Public Function GetLaundryMainStock() As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ssql = " SELECT ITEMNAME, ITEM_TYPE, LLN_STOCK "
            ssql = ssql & "  FROM LL_ITEMMASTER, LL_ITEMLIVESTOCK "
            ssql = ssql & " WHERE LL_ITEMMASTER.ITEMCODE = LL_ITEMLIVESTOCK.ITEMCODE "
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns per-department stock from LL_DEPTOUTLETSTOCK with item names, optionally for one
    ''' DP_CODE. The outer join on DEPTMAST keeps stock rows whose department code has no department
    ''' entry, leaving DPC_DESC null. Stock rows without a matching item are dropped by the inner
    ''' join to LL_ITEMMASTER.
    ''' </summary>
    Public Function GetLaundryDepartmentStock(Optional ByVal deptcode As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try
            Dim sPayrollusername As String = myal.GetPayrollUser()
            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ssql = " SELECT DEPTMAST.DPC_DESC, "
            ssql = ssql & "       LL_ITEMMASTER.ITEMNAME, "
            ssql = ssql & "       LL_ITEMMASTER.ITEM_TYPE, "
            ssql = ssql & "    LL_DEPTOUTLETSTOCK.STOCKQTY LLN_STOCK "
            ssql = ssql & "  FROM " & sPayrollusername & "DEPTMAST , "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK , "
            ssql = ssql & "       LL_ITEMMASTER  "
            ssql = ssql & " WHERE     " & sPayrollusername & "DEPTMAST.DP_CODE(+) = LL_DEPTOUTLETSTOCK.DP_CODE "
            ssql = ssql & "       AND LL_DEPTOUTLETSTOCK.ITEMCODE = LL_ITEMMASTER.ITEMCODE "
            ' An empty deptcode leaves out the condition and returns stock rows for all
            ' departments.
            If deptcode.Length > 0 Then
                ssql = ssql & " and LL_DEPTOUTLETSTOCK.DP_CODE = ?"
                mycommand.Parameters.AddWithValue("DP_CODE", deptcode)
            End If
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns stock held at outlets whose OUC_TYPE is 'N', with outlet and item names. The
    ''' deptcode argument is matched against OU_CODE. The inner join to OUTLET drops stock rows with
    ''' no matching outlet or with an outlet of another type.
    ''' </summary>
    Public Function GetLaundryNursingStationStock(Optional ByVal deptcode As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ssql = " SELECT OUTLET.OUC_DESC, "
            ssql = ssql & "       LL_ITEMMASTER.ITEMNAME, "
            ssql = ssql & "       LL_ITEMMASTER.ITEM_TYPE, "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK.STOCKQTY LLN_STOCK "
            ssql = ssql & "  FROM OUTLET , "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK , "
            ssql = ssql & "       LL_ITEMMASTER "
            ssql = ssql & " WHERE     OUTLET.OU_CODE = LL_DEPTOUTLETSTOCK.OU_CODE "
            ssql = ssql & "       AND LL_DEPTOUTLETSTOCK.ITEMCODE = LL_ITEMMASTER.ITEMCODE "
            ssql = ssql & "       AND OUTLET.OUC_TYPE = 'N' "
            If deptcode.Length > 0 Then
                ssql = ssql & " and  LL_DEPTOUTLETSTOCK.OU_CODE = ?"
                mycommand.Parameters.AddWithValue("OU_CODE", deptcode)
            End If
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same query as the 'N' outlet stock list, except it keeps outlets of OUC_TYPE 'T'; deptcode
    ''' is again matched against OU_CODE.
    ''' </summary>
    Public Function GetLaundryTheatreStock(Optional ByVal deptcode As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ssql = " SELECT OUTLET.OUC_DESC, "
            ssql = ssql & "       LL_ITEMMASTER.ITEMNAME, "
            ssql = ssql & "       LL_ITEMMASTER.ITEM_TYPE, "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK.STOCKQTY LLN_STOCK "
            ssql = ssql & "  FROM OUTLET , "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK , "
            ssql = ssql & "       LL_ITEMMASTER  "
            ssql = ssql & " WHERE     OUTLET.OU_CODE = LL_DEPTOUTLETSTOCK.OU_CODE "
            ssql = ssql & "       AND LL_DEPTOUTLETSTOCK.ITEMCODE = LL_ITEMMASTER.ITEMCODE "
            ssql = ssql & "       AND OUTLET.OUC_TYPE = 'T' "
            If deptcode.Length > 0 Then
                ssql = ssql & " and  LL_DEPTOUTLETSTOCK.OU_CODE = ?"
                mycommand.Parameters.AddWithValue("OU_CODE", deptcode)
            End If
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same query shape for outlets of OUC_TYPE 'O', with deptcode matched against OU_CODE. The
    ''' three outlet stock lists differ only in that type letter, so a change to the shared columns
    ''' or joins has to be repeated in each of them.
    ''' </summary>
    Public Function GetLaundryOthersStock(Optional ByVal deptcode As String = "") As DataTable
        Dim myal As New AppSettings
        Dim mydataadapter As System.Data.OleDb.OleDbDataAdapter
        Dim mycommand As New System.Data.OleDb.OleDbCommand
        Dim myconnection As New System.Data.OleDb.OleDbConnection
        Dim ssql As String = ""
        Dim mytable As New DataTable
        Try

            myconnection.ConnectionString = myal.GetConnectionString()
            myconnection.Open()
            mycommand.Connection = myconnection
            ssql = " SELECT OUTLET.OUC_DESC, "
            ssql = ssql & "       LL_ITEMMASTER.ITEMNAME, "
            ssql = ssql & "       LL_ITEMMASTER.ITEM_TYPE, "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK.STOCKQTY LLN_STOCK "
            ssql = ssql & "  FROM OUTLET , "
            ssql = ssql & "       LL_DEPTOUTLETSTOCK , "
            ssql = ssql & "       LL_ITEMMASTER "
            ssql = ssql & " WHERE     OUTLET.OU_CODE = LL_DEPTOUTLETSTOCK.OU_CODE "
            ssql = ssql & "       AND LL_DEPTOUTLETSTOCK.ITEMCODE = LL_ITEMMASTER.ITEMCODE "
            ssql = ssql & "       AND OUTLET.OUC_TYPE = 'O' "
            If deptcode.Length > 0 Then
                ssql = ssql & " and  LL_DEPTOUTLETSTOCK.OU_CODE = ?"
                mycommand.Parameters.AddWithValue("OU_CODE", deptcode)
            End If
            mycommand.CommandText = ssql
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                mytable.Load(dr)
            End Using
            Return mytable
        Catch ex As Exception
            myal.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            mycommand.Dispose()
            myconnection.Dispose()
        End Try
    End Function
#End Region

#End Region

End Class
