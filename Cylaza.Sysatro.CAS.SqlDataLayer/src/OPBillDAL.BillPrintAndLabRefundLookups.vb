' Read-side lookups for bill refunds and printing, plus one print-counter update. Each method
' opens its own OleDb connection from AppSettings, builds a single SQL statement by concatenating
' text, runs it once and disposes the command and connection in Finally. Caller values are put
' inside single-quoted literals with their quotes doubled. On any exception a method writes the
' error to the log through SaveTextToFile and returns a fallback instead of throwing: Nothing, 0,
' False, or, for GetBillItem, the table object. GetPrintCount and UpdateBillForPrint share the
' same sPrint switch between the summary and detail counters of opbillmast.
Imports System
Imports Cylaza.Sysatro.CAS.SqlDataLayer.Connector
Imports Cylaza.Sysatro.CAS.Core.Entities.Clinic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Partial Public Class OPBillDAL

#Region "Search Patient Bill Refund"
    ''' <summary>
    ''' Lists employees for selection, joining the payroll department, designation and company
    ''' tables and sorting by name. A row with a NULL active flag counts as active, and only rows
    ''' whose resign/suspend status is S or NULL are kept.
    ''' </summary>
    Public Function GetEmployee(ByVal Filter As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim dt As New DataTable()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Dim sPayroll As String
        Try
            ' The payroll prefix is joined straight onto the table names, so it has to carry its
            ' own separator. Payemploymast is the one table that gets no prefix.
            sPayroll = objAppSettings.GetPayrollUser()
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            ' INITCAP title-cases the name, designation and department, so the caller receives
            ' display-ready text rather than the stored casing.
            sqlquery = " SELECT INITCAP (EMPLOYMAST.EMC_NAME) EMC_NAME, "
            sqlquery = sqlquery & "       EMPLOYMAST.EMC_ALIAS, "
            sqlquery = sqlquery & "       INITCAP (DESIGMAST.DSC_DESC) DSC_DESC,"
            sqlquery = sqlquery & "       INITCAP (DEPTMAST.DPC_DESC) DPC_DESC,"
            sqlquery = sqlquery & "       EMPLOYMAST.EMD_DOJ,"
            sqlquery = sqlquery & "       EMPLOYMAST.EM_CODE,"
            sqlquery = sqlquery & "       company.coc_name "

            sqlquery = sqlquery & "  FROM Payemploymast EMPLOYMAST,"

            sqlquery = sqlquery & "       " & sPayroll & "DEPTMAST, "
            sqlquery = sqlquery & "       " & sPayroll & "DESIGMAST, "
            sqlquery = sqlquery & "       " & sPayroll & "company "
            sqlquery = sqlquery & " WHERE     EMPLOYMAST.DP_CODE =DEPTMAST.DP_CODE "
            sqlquery = sqlquery & "       AND EMPLOYMAST.DS_CODE =DESIGMAST.DS_CODE "
            sqlquery = sqlquery & "       AND EMPLOYMAST.co_code =company.co_code "

            ' Because of NVL, a NULL EML_ACTIVE becomes T and passes this test, and only an
            ' explicit F is excluded.
            sqlquery = sqlquery & "       AND (NVL (EMPLOYMAST.EML_ACTIVE, 'T') <> 'F') "
            sqlquery = sqlquery & "       AND NVL (EMPLOYMAST.EMC_RES_SUS_STATUS, 'S') = 'S' "
            ' The filter is appended verbatim after the last AND condition and before ORDER BY, so
            ' it must begin with its own AND. A blank or whitespace filter adds nothing.
            If Filter.Trim <> "" Then
                sqlquery = sqlquery + Filter
            End If
            sqlquery = sqlquery & "       order by  EMPLOYMAST.EMC_NAME asc"
            command.CommandText = sqlquery
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            ' When no employee matches, this returns an empty table. Nothing is returned only on
            ' failure.
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches one employee by alias (EMC_ALIAS), excluding resigned staff with status R. A NULL
    ''' status is treated as S and kept.
    ''' </summary>
    Public Function GetEmployeeDetails(ByVal empcode As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim dt As New DataTable()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Try
            Dim sPayroll As String
            sPayroll = objAppSettings.GetPayrollUser()
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            ' The years column joins age and sex, so age 34 with sex F gives 34 / Female. Any code
            ' other than M, F, T or O shows as Other.
            sqlquery = " SELECT EM_CODE,EMC_ALIAS,EMC_NAME,EMD_DOJ,to_char(emn_ageyrs)||' / '||decode(emc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') years, "
            sqlquery = sqlquery + "DPC_DESC,DSC_DESC ,EMC_RES_SUS_STATUS,COC_NAME "
            sqlquery = sqlquery & "FROM " & sPayroll & "EMPLOYMAST," & sPayroll & "deptmast," & sPayroll & "desigmast," & sPayroll & "company "
            sqlquery = sqlquery & "where EMPLOYMAST.DP_CODE = deptmast.DP_CODE "
            sqlquery = sqlquery & "and EMPLOYMAST.ds_code = desigmast.DS_CODE "
            sqlquery = sqlquery & "and EMPLOYMAST.co_code = company.co_code  "
            sqlquery = sqlquery & "And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R' "
            ' With no NVL here, EML_ACTIVE <> 'F' is unknown for a NULL flag, so such rows are
            ' dropped, unlike in GetEmployee. Quote doubling turns an input of A'1 into the
            ' literal 'A''1'.
            sqlquery = sqlquery + "and EML_ACTIVE <>'F' and EMC_ALIAS = '" & Replace(empcode, "'", "''") & "'  "
            command.CommandText = sqlquery
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads how many copies of a bill have been printed. An sPrint of S reads the summary counter
    ''' OPN_PRINTCOPY, and any other value reads the detail counter OPN_DETPRINTCOPY. A NULL counter
    ''' reads as 1.
    ''' </summary>
    Public Function GetPrintCount(ByVal opcslno As String, ByVal sPrint As String) As Integer
        Dim objAppSettings As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        ' Declared as String, so the scalar is held as text and converted back with CInt on
        ' return. The initial 0 becomes "0".
        Dim iPrintCopy As String = 0
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection

            ' Both branches alias the column as BMN_PRINTCOPY, so the result shape is the same
            ' whichever counter is read.
            If sPrint = "S" Then
                sqlquery = "select NVL(OPN_PRINTCOPY,1) BMN_PRINTCOPY from opbillmast where opc_slno='" & Replace(opcslno, "'", "''") & "'  "
            Else
                sqlquery = "select NVL(OPN_DETPRINTCOPY,1) BMN_PRINTCOPY from opbillmast where opc_slno='" & Replace(opcslno, "'", "''") & "'  "
            End If

            command.CommandText = sqlquery
            command.CommandText = sqlquery
            ' Only the first column of the first row is used, which is the single counter of the
            ' bill whose serial matches.
            iPrintCopy = command.ExecuteScalar

            Return CInt(iPrintCopy)
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A return of 0 means the read failed, because a successful read of a NULL counter
            ' gives 1.
            Return 0
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds one to a bill's print counter inside its own transaction, using the same sPrint switch
    ''' as GetPrintCount.
    ''' </summary>
    Public Function UpdateBillForPrint(ByVal opcslno As String, ByVal sPrint As String) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim command As New OleDbCommand()
        Dim transaction As OleDbTransaction = Nothing
        Dim connection As New OleDbConnection()
        Dim sqlQuery As String = ""
        Dim iPrintCopy As String = 0
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            ' NVL(…,0)+1 turns a NULL counter into 1 and a counter of 3 into 4. So a never-printed
            ' bill reads 1 in GetPrintCount both before and after its first increment.
            If sPrint = "S" Then
                sqlQuery = "     update opbillmast set OPN_PRINTCOPY = nvl(OPN_PRINTCOPY,0)+1  where opc_slno = '" & Replace(opcslno, "'", "''") & "' "

            Else
                sqlQuery = "     update opbillmast set OPN_DETPRINTCOPY = nvl(OPN_DETPRINTCOPY,0)+1  where opc_slno = '" & Replace(opcslno, "'", "''") & "' "


            End If

            command.CommandText = sqlQuery


            ' The affected-row count is not checked, so a serial that matches no bill still
            ' commits and returns True.
            command.ExecuteNonQuery()
            transaction.Commit()
            Return True
        Catch ex As Exception
            ' The rollback runs only if BeginTransaction succeeded. Otherwise the transaction is
            ' still Nothing when the exception arrives.
            If transaction IsNot Nothing Then transaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every bill counter of an outlet with its code and bill-number setting. An outlet may
    ''' yield several rows, or none.
    ''' </summary>
    Public Function GetBCCode(ByVal oucode As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim dt As New DataTable()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sqlquery = " select bc_code,BLC_BILLNO from billcounter where billcounter.OU_CODE ='" & Replace(oucode, "'", "''") & "'  "
            command.CommandText = sqlquery
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the header of one uncancelled bill, matched on bill number, outlet, CN code and
    ''' BMC_CACR, whose date is not after the end of the given day. The row is joined to patient,
    ''' patient type, salutation, doctor, outlet and, optionally, customer.
    ''' </summary>
    Public Function GetBillDetail(ByVal bmno As String, ByVal bmddate As String, ByVal oucode As String, ByVal cncode As String, ByVal bmccacr As String) As DataTable
        Dim sqlquery As String = ""
        Dim objAppSettings As New AppSettings()
        Dim command As New OleDbCommand()
        Dim connection As New OleDbConnection()
        Dim dt As New DataTable()
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection

            sqlquery = " select billmast.pt_no , billmast.ptc_name , salutation.sac_alias,billmast.sa_code , billmast.bmc_slno , doctor.doc_name , billmast.dmc_slno , billmast.bmc_patient ,  "
            sqlquery = sqlquery + "rc_code , billmast.cu_code , nvl ( bmc_inhouse , 'N' ) , BMC_CACR , bmc_ptcode , billmast.bmc_mlc , ptc_desc,CUSTOMER.CUC_NAME,OUTLET.OUC_DESC, billmast.do_code,BILLMAST.MH_CODE , BILLMAST.BMD_DATE    "
            sqlquery = sqlquery + "from billmast , salutation , doctor,PATTYPE,patient,customer,outlet "
            sqlquery = sqlquery + "where PATIENT.PT_NO =BILLMAST.PT_NO and  PATTYPE.PT_CODE =PATIENT.PT_CODE and  billmast.bm_no ='" & Replace(bmno, "'", "''") & "' and "
            ' bmddate must be a dd/MM/yyyy string. Appending 23:59:59 makes the bound cover the
            ' whole of that day, so a bill dated later the same day still matches.
            sqlquery = sqlquery + " billmast.bmd_date <=TO_DATE ('" & Replace(bmddate, "'", "''") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            ' The (+) outer join keeps bills with no customer, whose customer name comes back
            ' NULL. The doctor, salutation and outlet joins are inner joins, so a bill missing any
            ' of them is not returned.
            sqlquery = sqlquery & "and billmast.ou_code ='" & Replace(oucode, "'", "''") & "' and billmast.cn_code ='" & Replace(cncode, "'", "''") & "' and billmast.bmc_cacr ='" & Replace(bmccacr, "'", "''") & "' and CUSTOMER.CU_CODE (+)=BILLMAST.CU_CODE   "
            ' A NULL cancel flag counts as not cancelled, and only patient types whose status is Y
            ' are included.
            sqlquery = sqlquery & "and billmast.do_code =doctor.do_code and billmast.sa_code =salutation.sa_code and nvl(billmast.BMC_CANCEL,'N')='N' and ( PATTYPE.PTC_STATUS ='Y' )  "
            sqlquery = sqlquery & "and OUTLET.OU_CODE =BILLMAST.OU_CODE  "
            command.CommandText = sqlquery
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the bcd_date of one bill counter as text, converted from the scalar by the usual VB
    ''' rules.
    ''' </summary>
    Public Function GetRefundDate(ByVal bccode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Dim bdate As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sqlquery = " select billcounter.bcd_date from billcounter where billcounter.bc_code ='" & Replace(bccode, "'", "''") & "'  "
            command.CommandText = sqlquery
            ' A NULL date cannot be converted to String, so it raises an error that lands in the
            ' Catch and yields Nothing.
            bdate = command.ExecuteScalar

            Return bdate
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function GEN_REFUND_NO for a lab refund number built from the three
    ''' arguments.
    ''' </summary>
    Public Function GetLabRefundNo(ByVal bmcacr As String, ByVal cncode As String, ByVal blcbillno As String) As String
        Dim objAppSettings As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Dim blcRFNO As String = "0"
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sqlquery = "Select GEN_REFUND_NO( '" & Replace(bmcacr, "'", "''") & "','" & Replace(cncode, "'", "''") & "','" & Replace(blcbillno, "'", "''") & "') from dual"
            command.CommandText = sqlquery
            Dim RefundNoResult As Object = command.ExecuteScalar
            ' A NULL from the function leaves the default "0", so callers can tell "no number"
            ' ("0") apart from a failed call (Nothing).
            If Not IsDBNull(RefundNoResult) Then
                blcRFNO = RefundNoResult
            End If


            Return blcRFNO
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the text result of F_CHK_DUE for a patient and hospital code. There is no DBNull
    ''' guard, so a NULL result is caught like any other error and returns Nothing.
    ''' </summary>
    Public Function GetRefundDueAmount(ByVal ptno As String, ByVal mhcode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Dim blcRFNO As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sqlquery = "Select F_CHK_DUE( '" & Replace(ptno, "'", "''") & "','" & Replace(mhcode, "'", "''") & "') from dual"
            command.CommandText = sqlquery
            blcRFNO = command.ExecuteScalar

            Return blcRFNO
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks GEN_RFSLNO for a refund serial for a financial year and hospital code.
    ''' </summary>
    Public Function GetLabRefundSlNo(ByVal finyear As String, ByVal mhcode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim sqlquery As String = ""
        Dim blcRFNO As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            sqlquery = "Select GEN_RFSLNO( '" & Replace(finyear, "'", "''") & "','" & Replace(mhcode, "'", "''") & "') from dual"
            command.CommandText = sqlquery
            Dim RfSlnoResult As Object = command.ExecuteScalar
            ' Unlike GetLabRefundNo, a NULL result here becomes an empty string rather than "0".
            If Not IsDBNull(RfSlnoResult) Then
                blcRFNO = RfSlnoResult
            End If


            Return blcRFNO
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the lines of one bill at one outlet, joined to product description and, optionally,
    ''' lab, for the refund grid.
    ''' </summary>
    Public Function GetBillItem(ByVal bmcslno As String, ByVal oucode As String) As DataTable
        Dim sqlquery As String = ""
        Dim objAppSettings As New AppSettings()
        Dim command As New OleDbCommand()
        Dim connection As New OleDbConnection()
        Dim dt As New DataTable()
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            ' REFUNDAMT is the amount still refundable: a net amount of 500 with 120 already
            ' refunded gives 380. NVL treats a line with no refund yet as 0.
            sqlquery = " select (billdetl.BMN_NETAMT-NVL(billdetl.BDN_REFUNDAMT,'0')) REFUNDAMT,  billdetl.pdn_qty, "
            sqlquery += "billdetl.pdn_rate, "
            sqlquery += "billdetl.bmn_disper , "
            sqlquery += "billdetl.bmn_disamt, "
            sqlquery += "billdetl.pd_code, "
            sqlquery += "  pdc_desc, "
            sqlquery = sqlquery & "billdetl.lb_code, "
            sqlquery = sqlquery & " LABMAST.LBC_DESC, "
            sqlquery = sqlquery & "nvl(billdetl.bdn_refund,0)bdn_refund, "
            sqlquery = sqlquery & "billdetl.bmc_cnt, "
            ' rfn_qty and the later disamt, refundamt, deduct and copay columns are constant
            ' '0.00' text, so every row starts with these fields at zero.
            sqlquery = sqlquery & "  '0.00' rfn_qty, "
            sqlquery = sqlquery & "billdetl.bmc_patient, "
            sqlquery = sqlquery & "billdetl.bmn_netamt, "
            sqlquery = sqlquery & "billdetl.bdn_refundamt, "
            sqlquery = sqlquery & "billdetl.bmc_slno,billdetl.bmc_coll, "
            sqlquery = sqlquery & "pdc_desc,NVL(billdetl.RPC_SCHEME,'N')RPC_SCHEME,NVL(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "

            sqlquery = sqlquery & "billmast.sc_applicable,nvl(billdetl.BMN_DEDUCTPER,0)BMN_DEDUCTPER,nvl(billdetl.BMN_DEDUCT,0)BMN_DEDUCT, "
            sqlquery = sqlquery & "BMC_CONSOLIDATEIPOPPKCODE, "
            sqlquery = sqlquery & "nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ipoppackage, "
            sqlquery = sqlquery & "  '0.00' AS disamt, "
            sqlquery = sqlquery & "       '0.00' AS refundamt, "
            sqlquery = sqlquery & "       '0.00' AS deduct, "
            sqlquery = sqlquery & "       '0.00' AS copay, "

            ' The img and pkimg columns hold relative image paths when a line is under a scheme or
            ' part of a consolidated IP/OP package, and an empty string otherwise.
            sqlquery = sqlquery & " case when NVL(billdetl.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img, "
            sqlquery = sqlquery & " case when nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ='Y' then '../Img/Scheme.png'else'' end pkimg  "

            sqlquery = sqlquery & "from billdetl, billmast,prodescription, labmast "
            sqlquery = sqlquery & "where billdetl.pd_code =  prodescription.pd_code "
            ' The (+) outer join keeps lines that have no lab code. Their LBC_DESC comes back
            ' NULL.
            sqlquery = sqlquery & "and LABMAST.LB_CODE (+)=BILLDETL.LB_CODE  "
            sqlquery = sqlquery & "and  billdetl.bmc_slno=billmast.bmc_slno  "
            sqlquery = sqlquery + "and billdetl.bmc_slno = '" & Replace(bmcslno, "'", "''") & "' "
            sqlquery = sqlquery & "and billdetl.ou_code='" & Replace(oucode, "'", "''") & "'   "

            command.CommandText = sqlquery
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other lookups, failure returns the table object as it stands rather than
            ' Nothing, so callers never receive a null here.
            Return dt
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function

#End Region

End Class
