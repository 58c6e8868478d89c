' Builds and runs Oracle SQL over OLE DB for the monthly stock close of outlets and stores, and
' for a reorder-level listing. GetMonthlyStockOutletDetails and GetMonthlyStockStoreDetails list
' candidate units with their opening, last-processed and previous-month dates.
' ValidateStoreorOutlet checks one unit for unposted transactions in a chosen month, and
' MonthlyStockProcessing calls a stored procedure for each selected unit. Most methods reuse the
' class-level connection and command and dispose them in Finally, while GetIndentNo,
' MonthlyStockProcessing and GetItemwiseReorderUpdation open their own. Every method logs failures
' through SaveTextToFile and returns Nothing, except MonthlyStockProcessing, which returns the
' exception message.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyStoreDAL

#Region "Monthly Stock"
    ''' <summary>
    ''' Returns the distinct indent numbers linked to one purchase order as one comma-separated
    ''' string. It follows indentmast to indentdetl by INC_SLNO and indentdetl to PORDMAST by
    ''' POC_SLNO, so indents 101 and 205 on the order give "101,205". It uses its own connection,
    ''' not the class-level one.
    ''' </summary>
    Function GetIndentNo(ByVal SerialNo As String) As String
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim oAppSetting As New AppSettings
        Dim str As String
        Dim cmdtext As String = ""
        Dim ogatepassdetl As New DataTable
        Dim oracleversion As String
        Try
            ' The configured version string picks the aggregate function, so it must match the
            ' database that the connection string points to.
            oracleversion = oAppSetting.GetOracleVersion()
            _OleDbConnection.ConnectionString = oAppSetting.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' Only the exact value "10" takes the WM_CONCAT branch. WM_CONCAT yields a CLOB, so
            ' DBMS_LOB.SUBSTR keeps its first 3000 characters as plain text. Any other value uses
            ' LISTAGG ordered by IN_NO.
            If (oracleversion = "10") Then

                cmdtext = "select DBMS_LOB.SUBSTR(wm_concat(IN_NO),3000,1)  indentno from "

            Else
                cmdtext = "select listagg(IN_NO,',') within group(order by IN_NO) indentno from"

            End If
            ' The inner DISTINCT keeps an indent number once even when several of its detail lines
            ' point at the same order.
            cmdtext = cmdtext & "	 (	 select  distinct indentmast.IN_NO"

            cmdtext = cmdtext & "	 from indentmast , indentdetl , PORDMAST where "
            cmdtext = cmdtext & "	 indentmast.INC_SLNO = indentdetl.INC_SLNO and"
            cmdtext = cmdtext & "	 indentdetl.POC_SLNO = PORDMAST.POC_SLNO and "
            ' Doubling single quotes keeps the serial number inside the SQL literal: O'1 becomes
            ' 'O''1'.
            cmdtext = cmdtext & "	 PORDMAST.POC_SLNO ='" & Replace(SerialNo, "'", "''") & "' order by  indentmast.IN_NO asc )"

            _OleDbCommand.CommandText = cmdtext
            ' Concatenating with an empty string turns a NULL aggregate, returned when no indent
            ' is linked, into an empty string instead of DBNull.
            str = _OleDbCommand.ExecuteScalar() & ""
            Return str
        Catch ex As Exception
            ' The log entry includes the request URL from HttpContext.Current, which exists only
            ' while a web request is being served.
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active stock-keeping outlets for monthly processing in two UNION ALL branches. One
    ''' branch takes the outlet's own open and stock-edit dates, the other the dates of the linked
    ''' active pharmacy row. sFilterConditions1 is appended to the first branch and
    ''' sFilterConditions to the second. Each is raw SQL pasted after the last join condition, so it
    ''' must start with AND and end with a space.
    ''' </summary>
    Function GetMonthlyStockOutletDetails(Optional ByVal sFilterConditions As String = "", Optional ByVal sFilterConditions1 As String = "") As DataTable
        Dim cmdtext As String = ""
        Dim ogatepassdetl As New DataTable
        Dim HospitalType As Object
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' HOC_CENTRALHOSPITAL picks the join target: "Y" joins outlets to multihospital, and
            ' anything else joins them to hospital. Convert.ToString turns a missing value into an
            ' empty string, which takes the hospital branch.
            Dim cmdText1 As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            _OleDbCommand.CommandText = cmdText1
            HospitalType = Convert.ToString(_OleDbCommand.ExecuteScalar())
            cmdtext = "SELECT OUTLET.OUC_DESC, "
            cmdtext = cmdtext & " OUTLET.OU_CODE, "
            cmdtext = cmdtext & " OUTLET.OUC_ALIAS, "
            cmdtext = cmdtext & " OUTLET.OUC_STATUS, "
            cmdtext = cmdtext & " OUTLET.OUC_STOCK, "
            ' opendate keeps the time with an AM/PM marker, while open_date is the date only. Both
            ' are text, not date values.
            cmdtext = cmdtext & " to_char(oud_opendate,'dd/MM/yyyy hh:mi:ss AM') opendate , "
            cmdtext = cmdtext & " to_char(oud_opendate,'dd/MM/yyyy') open_date , "
            cmdtext = cmdtext & " oud_stedit stedit, "
            ' process is the last stock-edit date, or the open date when the outlet has never been
            ' processed.
            cmdtext = cmdtext & " to_char(NVL(oud_stedit,oud_opendate),'dd/MM/yyyy hh:mi:ss AM') process , "
            ' last_date is the first day of the month before the last stock edit. A stock edit on
            ' 15 March gives 01/02 of that year at 12:00:00 AM. With no stock edit it is NULL.
            cmdtext = cmdtext & " TO_CHAR(trunc(add_months(oud_stedit,-1),'month'),'dd/MM/yyyy hh:mi:ss AM') last_date, "
            cmdtext = cmdtext & " 'N' sel, "
            cmdtext = cmdtext & " ouc_type "
            ' Both alternatives alias to mhc_desc and mhCode, so the result has the same columns
            ' whichever hospital table is joined.
            If HospitalType = "Y" Then
                cmdtext = cmdtext & " ,multihospital.mhc_desc mhc_desc  "
                cmdtext = cmdtext & ", multihospital.mh_code mhCode  "
            Else
                cmdtext = cmdtext & "  ,hospital.HOC_NAME mhc_desc  "
                cmdtext = cmdtext & "  ,hospital.HO_code mhCode  "
            End If
            ' processMonth shows the full date of the last edit, or only the month of opening when
            ' no edit has been made.
            cmdtext = cmdtext & " ,nvl(to_char(oud_stedit,'DD MON YYYY'),to_char(oud_opendate,'MON YYYY')) processMonth "
            cmdtext = cmdtext & " ,TO_CHAR(trunc(add_months(oud_stedit,-1),'month'),'MON YYYY') lastMonth   "
            cmdtext = cmdtext & " ,'Outlet' Type,'N' Valid "


            cmdtext = cmdtext & "FROM OUTLET "
            If HospitalType = "Y" Then
                cmdtext = cmdtext & " , multihospital "
            Else
                cmdtext = cmdtext & " ,hospital "
            End If
            ' This branch keeps only outlets flagged active and stock-keeping, and excludes type
            ' 'P'.
            cmdtext = cmdtext & "WHERE ( outlet.ouc_status = 'Y' ) "
            cmdtext = cmdtext & "AND ( outlet.ouc_stock = 'Y' ) "
            cmdtext = cmdtext & "AND outlet.ouc_type <> 'P' "

            If HospitalType = "Y" Then
                cmdtext = cmdtext & " AND multihospital.mh_code = outlet.ouc_mhcode "
            Else
                cmdtext = cmdtext & " AND hospital.HO_CODE      = outlet.ouc_mhcode "
            End If

            If sFilterConditions1 <> "" Then
                cmdtext = cmdtext & sFilterConditions1
            End If
            ' Both branches must list the same number of columns in the same order, because UNION
            ' ALL matches columns by position and takes their names from the first branch.
            cmdtext = cmdtext & "UNION ALL "

            cmdtext = cmdtext & "SELECT OUTLET.OUC_DESC, "
            cmdtext = cmdtext & " OUTLET.OU_CODE, "
            cmdtext = cmdtext & " OUTLET.OUC_ALIAS, "
            cmdtext = cmdtext & " OUTLET.OUC_STATUS, "
            cmdtext = cmdtext & " OUTLET.OUC_STOCK, "
            cmdtext = cmdtext & " to_char(phd_open,'dd/MM/yyyy hh:mi:ss AM') opendate , "
            cmdtext = cmdtext & " to_char(phd_open,'dd/MM/yyyy') open_date , "

            cmdtext = cmdtext & " phd_stedit stedit, "
            cmdtext = cmdtext & " to_char(NVL(phd_stedit,phd_open),'dd/MM/yyyy hh:mi:ss AM') process , "
            cmdtext = cmdtext & " TO_CHAR(trunc(add_months(phd_stedit,-1),'month'),'dd/MM/yyyy hh:mi:ss AM') last_date,  "
            cmdtext = cmdtext & " 'N' sel, "
            cmdtext = cmdtext & " ouc_type "
            If HospitalType = "Y" Then
                cmdtext = cmdtext & ", multihospital.mhc_desc mhc_desc  "
                cmdtext = cmdtext & ", multihospital.mh_code mhCode  "
            Else
                cmdtext = cmdtext & "  ,hospital.HOC_NAME mhc_desc  "
                cmdtext = cmdtext & "  ,hospital.HO_code mhCode  "
            End If
            cmdtext = cmdtext & " ,nvl(to_char(phd_stedit,'DD MON YYYY'),to_char(phd_open,'MON YYYY')) processMonth "
            cmdtext = cmdtext & " ,TO_CHAR(trunc(add_months(phd_stedit,-1),'month'),'MON YYYY') lastMonth   "
            cmdtext = cmdtext & " ,'Outlet' Type,'N' Valid "

            ' The pharmacy branch does not filter on outlet status, stock flag or type, so an
            ' outlet with an active pharmacy row can appear in both branches.
            cmdtext = cmdtext & "FROM outlet, "
            cmdtext = cmdtext & " pharmacy "
            If HospitalType = "Y" Then
                cmdtext = cmdtext & " , multihospital "
            Else
                cmdtext = cmdtext & " ,hospital "
            End If
            cmdtext = cmdtext & "WHERE outlet.ou_code = pharmacy.ou_code "
            cmdtext = cmdtext & "AND pharmacy.phc_status = 'Y' "

            If HospitalType = "Y" Then
                cmdtext = cmdtext & " AND multihospital.mh_code    = outlet.ouc_mhcode "
            Else
                cmdtext = cmdtext & " AND hospital.HO_CODE         = outlet.ouc_mhcode "
            End If

            If sFilterConditions <> "" Then
                cmdtext = cmdtext & sFilterConditions
            End If

            ' ORDER BY 1 sorts the combined rows by their first column, the outlet description.
            cmdtext = cmdtext & "ORDER BY 1 ASC"
            _OleDbCommand.CommandText = cmdtext
            Using osdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ogatepassdetl.Load(osdr)
            End Using
            Return ogatepassdetl
        Catch ex As Exception
            _appSetting.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active stores from pstparam, with columns aliased to the outlet list's names, ouc_type
    ''' fixed to 'S' and Type to 'Store'. sFilterConditions is raw SQL pasted just before ORDER BY,
    ''' so it must start with AND and end with a space.
    ''' </summary>
    Function GetMonthlyStockStoreDetails(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim cmdtext As String = ""
        Dim ogatepassdetl As New DataTable
        Dim HospitalType As Object
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim cmdText1 As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            _OleDbCommand.CommandText = cmdText1
            HospitalType = Convert.ToString(_OleDbCommand.ExecuteScalar())
            cmdtext = "SELECT pstparam.psc_desc ouc_desc, "
            cmdtext = cmdtext & " pstparam.st_code ou_code, "
            cmdtext = cmdtext & " pstparam.psc_desc ouc_alias, "
            cmdtext = cmdtext & " 'Y' ouc_status, "
            cmdtext = cmdtext & " 'Y' ouc_stock, "
            ' Dates here use dashes (dd-MM-yyyy), where the outlet list uses slashes.
            cmdtext = cmdtext & " TO_CHAR(psd_stdate,'dd-MM-yyyy hh:mi:ss AM') opendate, "
            cmdtext = cmdtext & " TO_CHAR(psd_stdate,'dd-MM-yyyy') open_date, "
            cmdtext = cmdtext & " psd_edit oud_stedit, "
            cmdtext = cmdtext & " TO_CHAR(NVL(psd_edit,psd_stdate),'dd-MM-yyyy hh:mi:ss AM') process, "
            cmdtext = cmdtext & " TO_CHAR(TRUNC(add_months(psd_edit, -1),'month'),'dd-MM-yyyy hh:mi:ss AM') last_date, "
            ' Unlike the outlet list, processMonth is always month and year only, taken from the
            ' last edit or else from the start date.
            cmdtext = cmdtext & " TO_CHAR( NVL(psd_edit,psd_stdate),'MON YYYY') processMonth, "
            cmdtext = cmdtext & " TO_CHAR( TRUNC(add_months(psd_edit,-1),'month'),'MON YYYY') lastMonth, "
            cmdtext = cmdtext & " 'N' sel, "
            cmdtext = cmdtext & " 'S' ouc_type, "
            ' This query also returns an mh_code column, which the outlet query does not have, and
            ' its columns are in a different order.
            cmdtext = cmdtext & " psc_mhcode mh_code "
            If HospitalType = "Y" Then
                cmdtext = cmdtext & ", multihospital.mhc_desc mhc_desc  "
                cmdtext = cmdtext & ", multihospital.mh_code mhCode  "
            Else
                cmdtext = cmdtext & "  ,hospital.HOC_NAME mhc_desc  "
                cmdtext = cmdtext & "  ,hospital.HO_code mhCode  "
            End If
            cmdtext = cmdtext & " ,'Store' Type,'N' Valid "

            cmdtext = cmdtext & "FROM pstparam,store "
            If HospitalType = "Y" Then
                cmdtext = cmdtext & " , multihospital "
            Else
                cmdtext = cmdtext & " ,hospital "
            End If

            If HospitalType = "Y" Then
                cmdtext = cmdtext & " where multihospital.mh_code    = pstparam.psc_mhcode "
            Else
                cmdtext = cmdtext & " where hospital.HO_CODE         = pstparam.psc_mhcode "
            End If

            cmdtext = cmdtext & " and store.st_code = pstparam.st_code  "
            ' A NULL store status counts as inactive.
            cmdtext = cmdtext & " AND NVL(STORE.STC_STATUS,'N') ='Y' "

            If sFilterConditions <> "" Then
                cmdtext = cmdtext & sFilterConditions
            End If
            cmdtext = cmdtext & "ORDER BY psc_desc"

            _OleDbCommand.CommandText = cmdtext
            Using osdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ogatepassdetl.Load(osdr)
            End Using
            Return ogatepassdetl
        Catch ex As Exception
            _appSetting.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Checks one outlet or store for transactions in the process month that are still unmarked and
    ''' uncancelled. It returns the first failing check as one of the AlertMsg codes, or "Success".
    ''' Outlets run up to four checks in a fixed order and stores run one. An sType other than
    ''' "Outlet" or "Store" returns Nothing, as does any failure. An omitted processdate is the Date
    ''' default, month 1 of year 1.
    ''' </summary>
    Function ValidateStoreorOutlet(ByVal sCode As String, ByVal sType As String, ByVal opendate As Date, ByVal mhCode As String, Optional ByVal processdate As Date = Nothing) As Object
        Dim cmdtext As String = ""
        Dim ogatepassdetl As New DataTable
        Dim ValidateMonth As Object
        Dim pharcnt As Object
        Dim sCount As Object
        Dim isuccount As Object
        Dim deptconsumptioncnt As Object
        Dim chk_MRET_SALES As Object
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            If sType = "Outlet" Then
                ' This outlet's PHC_MRETMARK flag decides whether the mretdetl check runs, and NVL
                ' makes a NULL flag 'N'. With no phaparam row the result is Nothing, which does
                ' not equal "Y" in the later comparison.
                cmdtext = "select nvl(PHC_MRETMARK,'N') PHC_MRETMARK  from phaparam where ou_code = '" & Replace(sCode, "'", "''") & "' and phc_mhcode='" & Replace(mhCode.Trim, "'", "''") & "'"
                _OleDbCommand.CommandText = cmdtext
                chk_MRET_SALES = _OleDbCommand.ExecuteScalar()

                cmdtext = "SELECT NVL(COUNT(ou_code),0) "
                cmdtext = cmdtext & "FROM sismeddetl "
                cmdtext = cmdtext & "WHERE sic_mark                              = 'N' "
                cmdtext = cmdtext & "AND NVL(sic_cancel,'N')                     = 'N' "
                ' Month and year are passed as quoted numbers, such as '3' for March. Oracle
                ' converts them to compare with EXTRACT's numeric result.
                cmdtext = cmdtext & "  AND   ( EXTRACT(Month FROM sid_date) ='" & processdate.Month & "' ) "
                cmdtext = cmdtext & "AND ( EXTRACT(YEAR FROM sid_date)           ='" & processdate.Year & "' ) "
                cmdtext = cmdtext & "AND ou_code                                 ='" & Replace(sCode, "'", "''") & "'"
                _OleDbCommand.CommandText = cmdtext
                ValidateMonth = _OleDbCommand.ExecuteScalar()

                ' The count is an Object compared late-bound. Any unmarked, uncancelled sale row
                ' in the month stops here with AlertMsg1, and Finally still disposes on Exit
                ' Function.
                If ValidateMonth > 0 Then
                    ValidateStoreorOutlet = "AlertMsg1"
                    Exit Function
                End If
                cmdtext = " Select Count(ou_code)  From Pharmacy Where ou_code= '" & Replace(sCode, "'", "''") & "'"
                _OleDbCommand.CommandText = cmdtext
                pharcnt = _OleDbCommand.ExecuteScalar()

                ' The return check runs only for outlets that have a Pharmacy row and whose
                ' PHC_MRETMARK is "Y".
                If pharcnt > 0 AndAlso chk_MRET_SALES = "Y" Then

                    cmdtext = "SELECT NVL(COUNT(ou_code),0) cnt "
                    cmdtext = cmdtext & "FROM mretdetl "
                    cmdtext = cmdtext & "WHERE mret_mark = 'N' "
                    ' mrc_cancel is compared without NVL, so rows with a NULL cancel flag are not
                    ' counted.
                    cmdtext = cmdtext & "AND mrc_cancel = 'N' "
                    cmdtext = cmdtext & "AND ou_code ='" & Replace(sCode, "'", "''") & "'"
                    ' The range runs from processdate itself to the last day of its month. A
                    ' process date on the 15th checks only the 15th to the month's end, while the
                    ' other checks cover the whole month.
                    cmdtext = cmdtext & "AND mrd_date BETWEEN to_date('" & processdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')"
                    cmdtext = cmdtext & " AND last_day(to_date('" & processdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'))"
                    _OleDbCommand.CommandText = cmdtext
                    sCount = _OleDbCommand.ExecuteScalar()
                    If sCount > 0 Then
                        ValidateStoreorOutlet = "AlertMsg2"
                        Exit Function
                    End If
                End If
                cmdtext = " SELECT nvl(COUNT(imc_oucode),0) cnt "
                cmdtext = cmdtext & " FROM deptissuedetl "
                ' A NULL mark is treated as 'Y', so only rows explicitly marked 'N' count. A NULL
                ' cancel flag counts as not cancelled.
                cmdtext = cmdtext & " WHERE    nvl(idc_mark,'Y') = 'N' "
                cmdtext = cmdtext & "  AND   nvl(imc_cancel,'N') = 'N' "
                cmdtext = cmdtext & "  AND   ( EXTRACT(Month FROM imd_date) ='" & processdate.Month & "' ) "
                cmdtext = cmdtext & "  AND   ( EXTRACT(YEAR FROM imd_date) ='" & processdate.Year & "' ) "
                cmdtext = cmdtext & "  AND imc_oucode ='" & Replace(sCode, "'", "''") & "'"
                _OleDbCommand.CommandText = cmdtext
                isuccount = _OleDbCommand.ExecuteScalar()
                If isuccount > 0 Then
                    ValidateStoreorOutlet = "AlertMsg3"
                    Exit Function
                End If
                ' Same rule as the issue check: an explicit 'N' mark is needed, and a NULL cancel
                ' flag counts as 'N'. A hit returns AlertMsg5.
                cmdtext = "Select Nvl(Count(*),0) Cnt "
                cmdtext = cmdtext & "From Deptconsumptiondetl "
                cmdtext = cmdtext & "Where Nvl(Dcc_Mark,'Y') = 'N' "
                cmdtext = cmdtext & "And Nvl(Dcc_Cancel,'N') = 'N' "
                cmdtext = cmdtext & "And (Extract(Month From Ded_Date) = '" & processdate.Month & "' ) "
                cmdtext = cmdtext & "And (Extract(Year From Ded_Date) = '" & processdate.Year & "' ) "
                cmdtext = cmdtext & "And Deptconsumptiondetl.Ou_Code = '" & Replace(sCode, "'", "''") & "'"
                _OleDbCommand.CommandText = cmdtext
                deptconsumptioncnt = _OleDbCommand.ExecuteScalar()
                If deptconsumptioncnt > 0 Then
                    ValidateStoreorOutlet = "AlertMsg5"
                    Exit Function
                End If
                ' Reached only when every outlet check found zero rows.
                ValidateStoreorOutlet = "Success"

            ElseIf sType = "Store" Then
                cmdtext = " SELECT COUNT(st_code) CNT "
                cmdtext = cmdtext & " FROM  storeretdetl "
                ' Here a NULL mark counts as 'N', so rows with no mark are counted too.
                cmdtext = cmdtext & " WHERE  nvl(smc_mark,'N') = 'N' "
                cmdtext = cmdtext & "  AND   nvl(smc_cancel,'N') = 'N' "
                cmdtext = cmdtext & "  AND   ( EXTRACT(Month FROM smd_date) ='" & processdate.Month & "' ) "
                cmdtext = cmdtext & "  AND   ( EXTRACT(YEAR FROM smd_date) ='" & processdate.Year & "' ) "
                cmdtext = cmdtext & "  AND   st_code ='" & Replace(sCode, "'", "''") & "'"
                _OleDbCommand.CommandText = cmdtext
                sCount = _OleDbCommand.ExecuteScalar()
                If sCount > 0 Then
                    ValidateStoreorOutlet = "AlertMsg4"
                    Exit Function
                End If
                ValidateStoreorOutlet = "Success"
            End If

        Catch ex As Exception
            _appSetting.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Asks Oracle for the last day of procesdate's month: any day in February of a leap year gives
    ''' the 29th. On failure it returns Nothing, which the Date return type turns into
    ''' Date.MinValue.
    ''' </summary>
    Function LastDate(ByVal procesdate As Date) As Date
        Dim cmdtext As String = ""
        Dim ogatepassdetl As New DataTable
        Dim Validate As Object
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            cmdtext = "select last_day(to_date('" & procesdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'))  from dual "
            _OleDbCommand.CommandText = cmdtext
            ' The scalar is an Object holding an Oracle DATE, and returning it relies on
            ' late-bound conversion to Date.
            Validate = _OleDbCommand.ExecuteScalar()
            Return Validate
        Catch ex As Exception
            _appSetting.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Calls the monthly close procedure once for each entry in MonthlyStockProcessList, passing
    ''' the unit code, month and year. No transaction is opened here, so calls that ran before a
    ''' failure are not rolled back by this method. The exception message is returned instead of
    ''' "True".
    ''' </summary>
    Function MonthlyStockProcessing(ByVal _PharmacyStoreDTO As PharmacyStoreDTO) As String
        Dim mAppSetting As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim mcmdtext As String = ""
        Dim oStoredetl As New DataTable
        Dim iExistingCount As Integer = 0
        Dim iSuccessCount As Integer = 0
        Dim strSuccess As String
        Dim objID As Object
        Try
            _OleDbConnection.ConnectionString = mAppSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            For Each item As PharmacyStoreDTO In _PharmacyStoreDTO.MonthlyStockProcessList
                iExistingCount = iExistingCount + 1
                ' Only the exact text "Outlet" calls the outlet procedure. Any other sType,
                ' including Nothing, goes to the store procedure.
                If item.sType = "Outlet" Then
                    ' Month and year are inlined as unquoted integers, for example 3 and the
                    ' four-digit year. Only the code is a quoted literal.
                    mcmdtext = "BEGIN PROC_outletMONTHLYPROCESS('" & Replace(item.OutorStoreCode, "'", "''") & "'," & item.processdate.Month & "," & item.processdate.Year & ") ;END; "
                Else
                    mcmdtext = "BEGIN PROC_STMONTHLYPROCESS('" & Replace(item.OutorStoreCode, "'", "''") & "', " & item.processdate.Month & "," & item.processdate.Year & ") ;END; "
                End If
                _OleDbCommand.CommandText = mcmdtext
                objID = _OleDbCommand.ExecuteNonQuery()
            Next
            ' Success is reported as the string "True", not a Boolean, so callers compare text.
            strSuccess = "True"
            Return strSuccess
        Catch ex As Exception
            mAppSetting.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return ex.Message
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Lists active items of the given categories held in one store, with quantity on hand and the
    ''' min, max and reorder levels from pstmeddetl. Only items whose auto-reorder flag is 'Y' or
    ''' NULL are included. It opens its own connection.
    ''' </summary>
    Function GetItemwiseReorderUpdation(ByVal StoreCode As String, ByVal MedCat As String) As DataTable

        Dim oAppSetting As New AppSettings
        Dim dt As New DataTable
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim cmdTxt As String = ""
        Try
            _OleDbConnection.ConnectionString = oAppSetting.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            Dim medCatHolders As New System.Collections.Generic.List(Of String)
            ' MedCat may be a plain comma list or a list of quoted SQL literals. Each piece is
            ' trimmed, a surrounding pair of single quotes is stripped and doubled quotes are
            ' undone, so "'01', 'A''B'" gives the values 01 and A'B.
            For Each medCatItem As String In MedCat.Split(","c)
                Dim medCatValue As String = medCatItem.Trim()
                If medCatValue.Length >= 2 AndAlso medCatValue.StartsWith("'") AndAlso medCatValue.EndsWith("'") Then
                    medCatValue = medCatValue.Substring(1, medCatValue.Length - 2).Replace("''", "'")
                End If
                ' Empty pieces, such as one left by a trailing comma or a bare '', add no
                ' placeholder.
                If medCatValue.Length = 0 Then
                    Continue For
                End If
                ' One ? and one parameter are added for each value, in the same order. OLE DB
                ' binds by position, and these are the query's only placeholders because the store
                ' code is inlined.
                medCatHolders.Add("?")
                _OleDbCommand.Parameters.AddWithValue("?", medCatValue)
            Next
            cmdTxt = " SELECT MEDDESC.ITC_DESC, "
            cmdTxt += "         MEDDESC.ITN_PACK, "
            cmdTxt += "         MEDDESC.ITN_STRIP, "
            cmdTxt += "         MEDCATEGORY.MCC_DESC, "
            cmdTxt += "         (nvl(pstmeddetl.ITN_QOH,0)) QTY, "
            cmdTxt += "         (nvl(pstmeddetl.ITN_MINQTY,0))  MINSTOCK, "
            cmdTxt += "         (nvl(pstmeddetl.ITN_MAXQTY,0)) MAXSTOCK, "
            cmdTxt += "         (nvl(pstmeddetl.ITN_REMINLVL,0)) MINROL, "
            cmdTxt += "         (nvl(pstmeddetl.ITN_REMAXLVL,0)) MAXROL, "
            cmdTxt += "         (nvl(pstmeddetl.ITN_REMEDLVL,0))  MEDROL, "
            cmdTxt += "         pstmeddetl.IT_CODE, "
            cmdTxt += "         MEDDESC.ITN_LEADDAYS, "
            ' LEADQTY is a constant 0 column.
            cmdTxt += "         0 LEADQTY "

            cmdTxt += "    FROM MEDCATEGORY, "
            cmdTxt += "         MEDDESC, "
            cmdTxt += "         pstmeddetl, "
            cmdTxt += "         MEDSTORE "
            cmdTxt += "   WHERE     (MEDDESC.IT_CODE = MEDSTORE.IT_CODE) "
            cmdTxt += "         AND (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            cmdTxt += "         AND (pstmeddetl.IT_CODE = MEDDESC.IT_CODE) "
            cmdTxt += "         AND (MEDDESC.MC_CODE IN (" & String.Join(",", medCatHolders.ToArray()) & ")) "
            ' Ties each stock row to the same store as its MEDSTORE row, so only the selected
            ' store's levels appear.
            cmdTxt += "         AND pstmeddetl.ST_CODE = MEDSTORE.ST_CODE "
            cmdTxt += "         AND nvl(MEDDESC.ITC_STATUS,'N')='Y'"
            cmdTxt += "         And Nvl(Meddesc.Itc_Autoreordupd,'Y') = 'Y' "
            ' The store code is a quoted literal, not a parameter, so the parameter list holds
            ' exactly the IN-list values.
            cmdTxt &= "         AND MEDSTORE.ST_CODE = '" & Replace(StoreCode, "'", "''") & "' "
            cmdTxt += " ORDER BY MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC "
            _OleDbCommand.CommandText = cmdTxt
            Using SDR As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(SDR)
            End Using
            Return dt
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " " & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

End Class
