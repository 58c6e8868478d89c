' Reads the billing tables over OleDb for cash collection and lab refunds: bill headers, collected
' and net amounts for one or more bill serials, refund counter dates, database-generated refund
' numbers, due amounts and bill items. Each public method opens its own connection from
' AppSettings, builds SQL with positional "?" markers and adds its parameters in exactly the order
' those markers appear. It then loads a DataTable or reads one scalar, and disposes the command
' and connection in Finally. On any exception a method logs the method name, the message and the
' request URL, then returns Nothing, so callers must test for Nothing. Several queries share
' AddCommaListParameters, which expands a comma-separated serial list into markers and must add
' its parameters before any that follow the IN list.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.CoreFramework
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.Common
Imports System.Globalization
Imports System.Web

Partial Public Class BillingDAL


    ''' <summary>
    ''' Returns the header of one bill matched by number, day, outlet, cncode, bmccacr and a
    ''' hospital code taken from the session; cancelled bills (BMC_CANCEL set) are excluded. Doctor,
    ''' salutation and outlet are inner joins, so a bill whose codes have no match there is dropped.
    ''' Patient, patient type and customer are outer joins, and the PTC_STATUS test also admits rows
    ''' with no patient type.
    ''' </summary>
    Public Function GetBillDetail(ByVal bmno As String, ByVal bmddate As Date, ByVal oucode As String, ByVal cncode As String, ByVal bmccacr As String) As DataTable
        Dim dtRefundDetail As DataTable = New DataTable()
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn = New OleDbConnection()
        Dim sqlCommand = New OleDbCommand()
        Dim tmpStr As String = ""
        Dim cDBFn As ClassDbFunctions = New ClassDbFunctions
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn


            ' Some columns are selected more than once and some expressions carry no alias, so
            ' callers reading this table by position depend on the exact order of this select
            ' list.
            tmpStr = " select billmast.pt_no , billmast.ptc_name , salutation.sac_alias,billmast.sa_code , billmast.bmc_slno , doctor.doc_name , billmast.dmc_slno , billmast.bmc_patient,NVL(billmast.bmc_ipop,'O')bmc_ipop, billmast.bmc_ptcode,billmast.sc_code,nvl(bmc_coperbasedon,'N')bmc_coperbasedon, "
            tmpStr += "rc_code , billmast.cu_code , nvl ( bmc_inhouse , 'N' ) , BMC_CACR , bmc_ptcode , billmast.bmc_mlc , ptc_desc,CUSTOMER.CUC_NAME,OUTLET.OUC_DESC,"
            tmpStr += " billmast.do_code,BILLMAST.MH_CODE , to_char(BILLMAST.BMD_DATE,'dd/mm/yyyy'),billmast.PK_CODE,billmast.SC_CODE,billmast.ins_slno,"
            tmpStr += "nvl(billmast.BMC_COPERBASEDON,'N')BMC_COPERBASEDON,BILLMAST.VSC_SLNO,BILLMAST.IP_NO,BILLMAST.BMC_MOBILENO,BILLMAST.BMC_EMAIL   "
            tmpStr += "from billmast , salutation , doctor,PATTYPE,patient,customer,outlet "
            tmpStr += "where PATIENT.PT_NO(+) =BILLMAST.PT_NO and  PATTYPE.PT_CODE(+) =PATIENT.PT_CODE   "
            tmpStr = tmpStr & "and billmast.bm_no =?  "
            ' The range spans the whole calendar day of bmddate, and its time part is ignored. A
            ' value on the 7th of March gives '07/03/<year> 00:00:00' to '07/03/<year> 23:59:59'.
            ' The invariant culture keeps the digits and slashes fixed whatever the thread
            ' culture. These literals are inlined, so they take no place in the parameter order.
            tmpStr = tmpStr & " and billmast.bmd_date between TO_DATE('" & bmddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')    "
            tmpStr = tmpStr & " and TO_DATE('" & bmddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')    "
            tmpStr = tmpStr + "and billmast.ou_code =? and billmast.MH_CODE=? "
            tmpStr = tmpStr & " and billmast.cn_code =? "
            tmpStr = tmpStr & "and billmast.bmc_cacr =? and CUSTOMER.CU_CODE (+)=BILLMAST.CU_CODE   "
            tmpStr = tmpStr & "and billmast.do_code =doctor.do_code and billmast.sa_code =salutation.sa_code and billmast.BMC_CANCEL is null and ( PATTYPE.PTC_STATUS ='Y' or PATTYPE.PTC_STATUS is null)  "
            tmpStr = tmpStr & "and OUTLET.OU_CODE =BILLMAST.OU_CODE  "

            sqlCommand.CommandText = tmpStr
            ' OleDb binds "?" by position, not name, so the order here must stay bm_no, ou_code,
            ' MH_CODE, cn_code, bmc_cacr. Appending "" turns a Nothing argument into an empty
            ' string before binding.
            sqlCommand.Parameters.AddWithValue("?", bmno & "")
            sqlCommand.Parameters.AddWithValue("?", oucode & "")
            ' MH_CODE is not an argument: it comes from the session key "HoCode", so this method
            ' needs a live web session. A missing key binds an empty string.
            sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            sqlCommand.Parameters.AddWithValue("?", cncode & "")
            sqlCommand.Parameters.AddWithValue("?", bmccacr & "")
            ' DataTable.Load consumes the reader, and Using closes it before Finally disposes the
            ' connection.
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtRefundDetail.Load(dr)
            End Using

            ' No match yields an empty table. Nothing is returned only on error.
            Return dtRefundDetail
        Catch ex As Exception
            ' The log line combines class name, method name, exception message and the current
            ' request's RawUrl.
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return value is already computed, so disposal never changes
            ' what the caller receives.
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Gives BMN_OUTCOLL and BMN_NETAMT, one row per matching bill. bmcslno may hold one serial or
    ''' a list such as "101,102" or "'101','102'". Row order is not fixed by the query.
    ''' </summary>
    Public Function GetCashCollectedStatus(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim dt As DataTable = New DataTable()
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn = New OleDbConnection()
        Dim sqlCommand = New OleDbCommand()
        Dim tmpStr As String = ""
        Dim cDBFn As ClassDbFunctions = New ClassDbFunctions
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            ' AddCommaListParameters adds its parameters as it builds the marker list, so it must run
            ' before mhcode and oucode are added. Otherwise the values bind to the wrong markers.
            tmpStr = " SELECT  BMN_OUTCOLL ,BMN_NETAMT FROM billmast WHERE BMC_SLNO in (" & AddCommaListParameters(sqlCommand, bmcslno) & ")  and  MH_CODE = ? and  OU_CODE = ?  "
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", mhcode & "")
            sqlCommand.Parameters.AddWithValue("?", oucode & "")
            Using dtr As OleDbDataReader = sqlCommand.ExecuteReader
                dt.Load(dtr)
            End Using
            ' Closing here is redundant with Dispose in Finally but harmless.
            Conn.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Example: "'A1', 'A2'" splits into "'A1'" and " 'A2'", each cleaned to A1 and A2. Two
    ''' parameters are added and "?,?" is returned. It is Shared because it touches no instance
    ''' state. Values cannot themselves contain commas, and duplicates just repeat a marker, which
    ''' IN tolerates.
    ''' </summary>
    Private Shared Function AddCommaListParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim marks As String = ""
        ' Splitting "" (also what Nothing becomes) yields one empty item, so at least one marker
        ' is always returned and the IN list is never empty.
        For Each item As String In (values & "").Split(","c)
            ' The first Trim brings any quote to the edge, Trim("'"c) strips leading and trailing
            ' quotes, and the last Trim removes spaces that sat inside the quotes, e.g. "' B '"
            ' becomes "B".
            cmd.Parameters.AddWithValue("?", item.Trim().Trim("'"c).Trim())
            ' The comma goes only between markers, so three items give "?,?,?".
            If marks.Length > 0 Then marks &= ","
            marks &= "?"
        Next
        Return marks
    End Function

    ''' <summary>
    ''' Same filter and parameter order as GetCashCollectedStatus. It also returns BMC_CANCEL, with
    ''' 'N' substituted for null so callers can tell cancelled bills apart without testing DBNull.
    ''' </summary>
    Public Function GetCashCollectedStatusForRefund(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim dt As DataTable = New DataTable()
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn = New OleDbConnection()
        Dim sqlCommand = New OleDbCommand()
        Dim tmpStr As String = ""
        Dim cDBFn As ClassDbFunctions = New ClassDbFunctions
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            tmpStr = " SELECT nvl(BMC_CANCEL,'N')BMC_CANCEL , BMN_OUTCOLL ,BMN_NETAMT FROM billmast WHERE BMC_SLNO in (" & AddCommaListParameters(sqlCommand, bmcslno) & ") and  MH_CODE = ? and  OU_CODE = ?  "
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", mhcode & "")
            sqlCommand.Parameters.AddWithValue("?", oucode & "")
            Using dtr As OleDbDataReader = sqlCommand.ExecuteReader
                dt.Load(dtr)
            End Using
            Conn.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' billtype "R" switches to summing receipt collections for one bill. Any other value,
    ''' including the default "", runs the same billmast query as GetCashCollectedStatus.
    ''' </summary>
    Public Function GetCashCollectedStatusForDelete(bmcslno As String, mhcode As String, oucode As String, Optional billtype As String = "") As DataTable
        Dim dt As DataTable = New DataTable()
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn = New OleDbConnection()
        Dim sqlCommand = New OleDbCommand()
        Dim tmpStr As String = ""
        Dim cDBFn As ClassDbFunctions = New ClassDbFunctions
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            If billtype = "R" Then
                ' Only detail rows whose RCC_PARTIALPAY is null or 'N' count; others add 0.
                ' Example: amounts 500 (partial 'Y'), 300 ('N') and null ('N') give 0 + 300 + 0 =
                ' 300. The outer nvl makes no rows give 0, so exactly one row comes back. The
                ' alias reuses BMN_OUTCOLL so callers read one column name in both branches, but
                ' this branch has no BMN_NETAMT.
                tmpStr = "SELECT nvl(SUM( decode(nvl(RCC_PARTIALPAY,'N'),'N',NVL(RECPCOLLECTIONDETL.RCN_AMOUNT,0),0)),0) BMN_OUTCOLL "
                tmpStr = tmpStr + " FROM RECPCOLLECTIONMAST,RECPCOLLECTIONDETL"
                tmpStr = tmpStr + " WHERE(RECPCOLLECTIONMAST.RCC_SLNO = RECPCOLLECTIONDETL.RCC_SLNO)"
                ' Cancelled detail rows are excluded. Here bmcslno binds whole as a single
                ' MODULESLNO value and is not split as a list, and the outlet takes no part in the
                ' filter.
                tmpStr = tmpStr + " AND MODULES = 'BIL' AND MODULESLNO=? AND nvl(RECPCOLLECTIONDETL.RCC_CANCEL,'N') = 'N'  and  RECPCOLLECTIONMAST.MH_CODE = ? "
                sqlCommand.CommandText = tmpStr
                sqlCommand.Parameters.AddWithValue("?", bmcslno & "")
                sqlCommand.Parameters.AddWithValue("?", mhcode & "")
            Else
                ' The in-list markers come first, so AddCommaListParameters must run before mhcode
                ' and oucode are added.
                tmpStr = " SELECT  BMN_OUTCOLL ,BMN_NETAMT FROM billmast WHERE BMC_SLNO in (" & AddCommaListParameters(sqlCommand, bmcslno) & ")  and  MH_CODE = ? and  OU_CODE = ?  "
                sqlCommand.CommandText = tmpStr
                sqlCommand.Parameters.AddWithValue("?", mhcode & "")
                sqlCommand.Parameters.AddWithValue("?", oucode & "")
            End If

            Using dtr As OleDbDataReader = sqlCommand.ExecuteReader
                dt.Load(dtr)
            End Using
            Conn.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the same SQL with the same parameter order as GetCashCollectedStatusForRefund,
    ''' including the 'N' default for BMC_CANCEL.
    ''' </summary>
    Public Function GetCashCollectedStatusForRefundForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim dt As DataTable = New DataTable()
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn = New OleDbConnection()
        Dim sqlCommand = New OleDbCommand()
        Dim tmpStr As String = ""
        Dim cDBFn As ClassDbFunctions = New ClassDbFunctions
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            tmpStr = " SELECT nvl(BMC_CANCEL,'N')BMC_CANCEL , BMN_OUTCOLL ,BMN_NETAMT FROM billmast WHERE BMC_SLNO in (" & AddCommaListParameters(sqlCommand, bmcslno) & ")  and  MH_CODE = ? and  OU_CODE = ?  "
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", mhcode & "")
            sqlCommand.Parameters.AddWithValue("?", oucode & "")
            Using dtr As OleDbDataReader = sqlCommand.ExecuteReader
                dt.Load(dtr)
            End Using
            Conn.Close()
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the counter's bcd_date as text: VB converts the scalar to String, so a date is
    ''' formatted by the current culture. No matching counter gives Nothing. A null date cannot
    ''' convert to String, so it is logged and also ends as Nothing.
    ''' </summary>
    Public Function GetRefundDate(ByVal bccode As String) As String
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn As New OleDbConnection
        Dim sqlCommand = New OleDbCommand
        Dim tmpStr As String = ""
        GetRefundDate = ""
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            tmpStr = " select billcounter.bcd_date from billcounter where billcounter.bc_code =?  "
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", bccode & "")
            GetRefundDate = sqlCommand.ExecuteScalar
            Return GetRefundDate
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns whatever the database function GEN_REFUND_NO yields for these three arguments, bound
    ''' in this order. Appending "" maps a null result to "" instead of failing the string
    ''' conversion.
    ''' </summary>
    Public Function GetLabRefundNo(ByVal bmcacr As String, ByVal cncode As String, ByVal blcbillno As String) As String
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn As New OleDbConnection
        Dim sqlCommand = New OleDbCommand
        Dim tmpStr As String = ""
        GetLabRefundNo = "0"
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            tmpStr = "Select GEN_REFUND_NO( ?,?,?) from dual"
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", bmcacr & "")
            sqlCommand.Parameters.AddWithValue("?", cncode & "")
            sqlCommand.Parameters.AddWithValue("?", blcbillno & "")
            GetLabRefundNo = sqlCommand.ExecuteScalar & ""
            Return GetLabRefundNo
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the database function F_CHK_DUE for this patient and hospital, bound in that order.
    ''' With no "" appended, a null result fails the String conversion and comes back as Nothing
    ''' after logging.
    ''' </summary>
    Public Function GetRefundDueAmount(ByVal ptno As String, ByVal mhcode As String) As String
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn As New OleDbConnection
        Dim sqlCommand = New OleDbCommand
        Dim tmpStr As String = ""
        GetRefundDueAmount = ""
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            tmpStr = "Select F_CHK_DUE( ?,?) from dual"
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", ptno & "")
            sqlCommand.Parameters.AddWithValue("?", mhcode & "")
            GetRefundDueAmount = sqlCommand.ExecuteScalar
            Return GetRefundDueAmount

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the database function GEN_RFSLNO for the financial year and hospital, in that order.
    ''' A null result becomes "".
    ''' </summary>
    Public Function GetLabRefundSlNo(ByVal finyear As String, ByVal mhcode As String) As String
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn As New OleDbConnection
        Dim sqlCommand = New OleDbCommand
        Dim tmpStr As String = ""
        GetLabRefundSlNo = ""
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            tmpStr = "Select GEN_RFSLNO( ?,?) from dual"
            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", finyear & "")
            sqlCommand.Parameters.AddWithValue("?", mhcode & "")
            GetLabRefundSlNo = sqlCommand.ExecuteScalar & ""
            Return GetLabRefundSlNo
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Rows are bill items for one or more bill serial numbers; the list is parsed by
    ''' AddCommaListParameters. There is no hospital (MH_CODE) filter; only the outlet narrows the
    ''' result.
    ''' </summary>
    Public Function GetBillItem(ByVal bmcslno As String, ByVal oucode As String) As DataTable
        Dim dtRefundDetail As DataTable = New DataTable()
        Dim objAppSettings As AppSettings = New AppSettings
        Dim Conn = New OleDbConnection()
        Dim sqlCommand = New OleDbCommand()
        Dim tmpStr As String = ""
        Dim cDBFn As ClassDbFunctions = New ClassDbFunctions

        Try

            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sqlCommand.Connection = Conn
            ' The columns rfn_qty, disamt, refundamt, deduct and copay are string literals '0.00',
            ' not numbers. They give every row placeholder columns for the caller to fill, and
            ' callers must convert before doing arithmetic.
            tmpStr = " select billdetl.pdn_qty, "
            tmpStr += "billdetl.pdn_rate, "
            tmpStr += "billdetl.bmn_disper , "
            tmpStr += "billdetl.bmn_disamt, "
            tmpStr += "billdetl.pd_code, "
            tmpStr += "  pdc_desc, "
            tmpStr += "billdetl.lb_code, "
            tmpStr += " LABMAST.LBC_DESC, "
            tmpStr += "nvl(billdetl.bdn_refund,0)bdn_refund, "
            tmpStr += "billdetl.bmc_cnt, "
            tmpStr += "  '0.00' rfn_qty, "
            tmpStr += "billdetl.bmc_patient, "
            tmpStr += "billdetl.bmn_netamt, "
            tmpStr += "billdetl.bdn_refundamt, "
            tmpStr += "billdetl.bmc_slno,billdetl.bmc_coll, "
            ' pdc_desc is selected twice, and RPC_SCHEME, RPN_COPAYMENTPER, BMN_DEDUCTPER and
            ' BMN_DEDUCT are defaulted with nvl so callers get 'N' or 0 rather than DBNull.
            tmpStr += "pdc_desc,NVL(billdetl.RPC_SCHEME,'N')RPC_SCHEME,NVL(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "
            tmpStr += "billmast.sc_applicable,nvl(billdetl.BMN_DEDUCTPER,0)BMN_DEDUCTPER,nvl(billdetl.BMN_DEDUCT,0)BMN_DEDUCT, "
            tmpStr += "BMC_CONSOLIDATEIPOPPKCODE, "
            tmpStr += "nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ipoppackage, "
            tmpStr += "  '0.00' AS disamt, "
            tmpStr += "       '0.00' AS refundamt, "
            tmpStr += "       '0.00' AS deduct, "
            tmpStr += "       '0.00' AS copay, "
            ' img and pkimg carry relative image paths for scheme and consolidated-package rows.
            ' For other rows the empty string literal comes back from Oracle as null, so the
            ' DataTable holds DBNull there.
            tmpStr += " case when NVL(billdetl.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img, "
            tmpStr += " case when nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ='Y' then '../Img/Scheme.png'else'' end pkimg  "
            ' prodescription is an inner join, so items whose product code has no description are
            ' dropped. labmast is an outer join, so LBC_DESC is null for items without a lab code.
            tmpStr += "from billdetl, billmast,prodescription, labmast "
            tmpStr += "where billdetl.pd_code =  prodescription.pd_code "
            tmpStr += "and LABMAST.LB_CODE (+)=BILLDETL.LB_CODE  "
            tmpStr += "and  billdetl.bmc_slno=billmast.bmc_slno  "
            ' The IN-list markers come before the outlet marker, so AddCommaListParameters adds
            ' its values here, before oucode is added.
            tmpStr = tmpStr & "and billdetl.bmc_slno in (" & AddCommaListParameters(sqlCommand, bmcslno) & ") "
            tmpStr = tmpStr & "and billdetl.ou_code=?   "

            sqlCommand.CommandText = tmpStr
            sqlCommand.Parameters.AddWithValue("?", oucode & "")
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtRefundDetail.Load(dr)
            End Using
            ' No matching items yield an empty table. Nothing is returned only on error.
            Return dtRefundDetail

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            Conn.Dispose()
        End Try

    End Function

End Class
