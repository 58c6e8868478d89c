' Reads billing configuration and refund figures: bill counter settings per unit, outpatient and
' nursing parameters, refund totals and request counts, package names, and single values computed
' by database functions for scheme rate, scheme discount, bill number lookup and patient number
' validation. Each method stands alone. It opens its own OleDb connection from the AppSettings
' connection string, binds its arguments to positional placeholders, loads a DataTable or reads
' one scalar, and disposes the command and connection in Finally. No state is shared between
' methods, and no call order is required. Failures are logged through AppSettings.SaveTextToFile;
' every method except CheckValidOpNumber then returns Nothing, while that one rethrows.
Imports System
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

#Region "Recipt maintenance"
Partial Public Class BillingDAL
    ''' <summary>
    ''' Returns the bill counter rows that match both the OPD code and the unit code.
    ''' BCC_SAMEPTTYPEBILL is forced to 'N' when null, so callers can compare it without a DBNull
    ''' check. BCC_INPAT_DEFPAYMODE is returned as stored and may be DBNull. A pair with no match
    ''' gives an empty table.
    ''' </summary>
    Public Function GetSameBillTypeStatus(ByVal opdcode As String, ByVal oucode As String) As DataTable

        Dim Query As String = ""
        Dim dt As New DataTable
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            Query = " select nvl ( BCC_SAMEPTTYPEBILL , 'N' ) BCC_SAMEPTTYPEBILL, BCC_INPAT_DEFPAYMODE from BILLCOUNTER where BCC_OPDCODE = ? AND OU_CODE = ?  "
            oledbcomm.CommandText = Query
            ' OleDb binds "?" placeholders by position, not by name, so these calls must stay in
            ' the same order as BCC_OPDCODE and OU_CODE in the query. A Nothing argument is sent
            ' as an empty string.
            oledbcomm.Parameters.AddWithValue("?", If(opdcode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(oucode, ""))
            Using oWReader As OleDbDataReader = oledbcomm.ExecuteReader()
                dt.Load(oWReader)
            End Using
            ' Close returns the connection before the table is handed back. The Dispose calls in
            ' Finally also run on this path, and they are what release the connection when an
            ' exception skips this line.
            oledbConn.Close()
            Return dt

        Catch ex As Exception
            ' The log entry carries the class and method name, the exception message and the
            ' current request's raw URL, so this handler relies on HttpContext.Current being set,
            ' which means a web request must be in progress.
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of an empty table lets callers tell a failed query from
            ' one that matched no rows. Callers therefore need a Nothing check before reading
            ' Rows.
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every billcounter row for the unit, because nothing in the query limits the result
    ''' to one counter. Most flag columns fall back to 'N' when null. The exceptions are BLC_BILLNO,
    ''' which defaults to 'O', outletwise_items, which defaults to 'Y', and the two rounding
    ''' columns, which default to 0. Columns such as bcn_for, bcn_back, the cash and credit type
    ''' codes, LBC_COUNTER and bcc_billnoprefix come back as stored.
    ''' </summary>
    Public Function GetBillSettingsDetails(ByVal oucode As String) As DataTable

        Dim Query As String = ""
        Dim dt As New DataTable
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            ' The query is built from fragments, so each fragment must keep its comma or space at
            ' the joins. Dropping one merges two column names, or an alias and a keyword, into a
            ' single invalid token.
            Query = " select bcc_nameedit , nvl ( BCC_ACCEPTAUTHORITY , 'N' ) BCC_ACCEPTAUTHORITY, bcn_for , "
            Query += " bcn_back , NVL ( BLC_BILLNO , 'O' ) BLC_BILLNO, NVL ( BCC_SMPNOFROMBILL , 'N' ) BCC_SMPNOFROMBILL, "
            Query += " nvl ( SCHEME_PROCEDURENAME , 'N' ) SCHEME_PROCEDURENAME, nvl ( SCHEME_ITEMSONLY , 'N' ) SCHEME_ITEMSONLY,"
            Query += " nvl ( bcn_item_catg_selection , 'N' ) bcn_item_catg_selection, nvl ( outletwise_items , 'Y' ) outletwise_items, "
            Query += "  nvl ( bcc_diableallratefield , 'N' ) bcc_diableallratefield, BCC_CASHTYPE , BCC_CREDITTYPE ,"
            Query += " BCC_COMPLITYPE, BCC_OPCREDITTYPE, BCC_IPCREDITTYPE, "
            Query += "  nvl ( bcc_reqselection , 'N' ) bcc_reqselection, nvl ( bcc_acceptcategory , 'N' ) bcc_acceptcategory, "
            Query += " NVL(BCC_ALIASENTRYINBILLING,'N') bcc_aliasentryinbilling, nvl ( smp_required , 'N' ) smp_required,"
            Query += " nvl(BCC_SEP_CASHCOLLECTION,'N') BCC_SEP_CASHCOLLECTION,NVL(bcn_netdecround,'0') bcn_netdecround,LBC_COUNTER,NVL(bcc_ptnomust,'') bcc_ptnomust, "
            ' BCC_ITEMDUPLICATEALERT is exposed under the alias BCC_ITEMDUPLICATE, so callers must
            ' read the shorter name from the result table.
            Query += " nvl(BCC_ITEMDUPLICATEALERT,'N') BCC_ITEMDUPLICATE,nvl(BCC_BLOCKCREDITNONREGPAT,'N') BCC_BLOCKCREDITNONREGPAT, "
            Query += " nvl(BCC_TOKENGEN_BILL,'N') BCC_TOKENGEN_BILL,bcc_billnoprefix,Nvl(Bcn_Creditdecround,0) Bcn_Creditdecround "
            Query = Query & " from billcounter where ou_code = ? "

            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(oucode, ""))
            Using oWReader As OleDbDataReader = oledbcomm.ExecuteReader()

                dt.Load(oWReader)

            End Using
            oledbConn.Close()
            Return dt

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes no argument, because the MH_CODE filter comes from the session value "HoCode". The
    ''' method must therefore run inside a request that has session state. A null back-days value
    ''' becomes 365 and a null edit mode becomes 'D'. opc_char is returned as stored.
    ''' </summary>
    Public Function GetVisitBasedOpCreditDetails() As DataTable

        Dim Query As String = ""
        Dim dt As New DataTable
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            'The below select statement is used to read visit based Oper and IP Credit type IP&OP
            Query = " select opc_char , nvl ( OPC_VISITBASEDOPCREDIT , 'N' ) OPC_VISITBASEDOPCREDIT,nvl(OPN_BACKDAYS,365)OPN_BACKDAYS,Nvl(Opc_Backdayseditmode,'D') Opc_Backdayseditmode from VW_OPPARAM where MH_CODE= ?"
            oledbcomm.CommandText = Query
            ' Concatenating with "" turns a missing session entry (Nothing) into an empty string,
            ' so Nothing is never passed to the parameter.
            oledbcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Using oWReader As OleDbDataReader = oledbcomm.ExecuteReader()

                dt.Load(oWReader)

            End Using
            oledbConn.Close()
            Return dt

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums the net amount of non-cancelled refund detail lines for one bill, optionally narrowed
    ''' by Bmc_Cnt and Pd_Code. A null Rfc_Cancel counts as 'N', so unflagged rows are included. SUM
    ''' yields null when nothing matches and Nvl turns that into 0, so a successful call returns one
    ''' row, holding 0 when there are no refunds.
    ''' </summary>
    Public Function GetBillRefundDetails(ByVal bmcslno As String, Optional ByVal bmcCnt As String = "", Optional ByVal pdCode As String = "") As DataTable

        Dim Query As String = ""
        Dim dt As New DataTable
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn

            Query = "Select Nvl(Sum(Rfn_Netamt),0) Rfn_Netamt From Refundbilldetl Where Bmc_Slno = ? And Nvl(Rfc_Cancel,'N') = 'N' "
            ' The bill parameter is added before any optional clause is appended, so its position
            ' matches the first placeholder.
            oledbcomm.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' Each optional clause is appended together with its parameter, which keeps
            ' placeholder order and parameter order in step. In VB, comparing Nothing with "" by
            ' <> gives False, so omitting the argument and passing Nothing both skip the filter.
            ' Example: bmcCnt "2" and pdCode "" add one "And Bmc_Cnt = ?" clause and bind two
            ' parameters, the bill number and then "2".
            If bmcCnt <> "" Then
                Query += " And Bmc_Cnt = ? "
                oledbcomm.Parameters.AddWithValue("?", bmcCnt)
            End If

            If pdCode <> "" Then
                Query += " And Pd_Code = ? "
                oledbcomm.Parameters.AddWithValue("?", pdCode)
            End If

            ' CommandText is assigned only after all optional clauses are appended. Moving it
            ' above them would send a query without those filters while their parameters are still
            ' bound.
            oledbcomm.CommandText = Query
            Using oWReader As OleDbDataReader = oledbcomm.ExecuteReader()
                dt.Load(oWReader)
            End Using
            oledbConn.Close()
            Return dt

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns PKC_DESC for one package code. An unknown code gives an empty table, while Nothing
    ''' is returned only on failure.
    ''' </summary>
    Public Function getpackname(ByVal pkcode As String) As DataTable

        Dim Query As String = ""
        Dim dt As New DataTable
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn


            Query = "select PKC_DESC from packagemaster where pk_code= ? "
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(pkcode, ""))
            Using oWReader As OleDbDataReader = oledbcomm.ExecuteReader()
                dt.Load(oWReader)
            End Using
            oledbConn.Close()
            Return dt

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts refund requests of type 'BIL' for the given module serial number and MH code,
    ''' returning one row whose column is named COUNT. Only rows whose RFC_CANCEL is exactly 'N' are
    ''' counted. Unlike GetBillRefundDetails there is no Nvl here, so a row with a null cancel flag
    ''' is not counted.
    ''' </summary>
    Public Function GetBillRefundRequestDetails(ByVal bmcslno As String, ByVal mhcode As String) As DataTable

        Dim Query As String = ""
        Dim dt As New DataTable
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn


            Query = " SELECT nvl(COUNT(*),0) COUNT FROM REFUNDREQMAST  WHERE RFC_MODULESLNO = ?  AND RFC_CANCEL='N' AND MH_CODE= ? And Rfc_Type = 'BIL' "
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(bmcslno, ""))
            oledbcomm.Parameters.AddWithValue("?", If(mhcode, ""))
            Using oWReader As OleDbDataReader = oledbcomm.ExecuteReader()
                dt.Load(oWReader)
            End Using
            oledbConn.Close()
            Return dt

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Reads the two lab codes and the show-discount flag (null becomes 'N') from nurseparam for
    ''' one unit. There is no explicit Close here; the Dispose in Finally closes the connection on
    ''' both the success path and the failure path.
    ''' </summary>
    Public Function GetNursparamDetails(ByVal oucode As String) As DataTable

        Dim dt As New DataTable
        Dim Query As String = ""
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions
        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            Query = " select OU_LABCODE,CN_LABCODE,nvl(nsc_ShowDiscinBilling,'N')nsc_ShowDiscinBilling from nurseparam where OU_CODE= ? "
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(oucode, ""))
            Using oWreader As OleDbDataReader = oledbcomm.ExecuteReader()
                dt.Load(oWreader)
            End Using
            Return dt

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Evaluates the database function FIND_OUBILLNO against DUAL, passing the bill number and then
    ''' the unit code in that order, and returns its single value as a string.
    ''' </summary>
    Public Function GetPrevBmcSlNo(ByVal v_billNo As String, ByVal v_oucode As String) As String

        Dim Query As String = ""
        Dim v_Bmcslno As String = ""
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            Query = "SELECT FIND_OUBILLNO(?, ?) FROM DUAL"
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(v_billNo, ""))
            oledbcomm.Parameters.AddWithValue("?", If(v_oucode, ""))
            ' VB's & operator treats both Nothing and DBNull as empty text, so a null function
            ' result comes back as "". A failure returns Nothing, which lets callers tell the two
            ' cases apart.
            v_Bmcslno = oledbcomm.ExecuteScalar & ""
            Return v_Bmcslno

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Totals net amount, tax and cess over every refund bill for one bill serial number whose
    ''' rfc_cancel is null, so any row carrying a cancel value is excluded. A null tax or cess
    ''' counts as 0 row by row. Example: refunds with net 100 and 50, tax 5 and null, and null cess
    ''' on both give 150 + 5 + 0 = 155, returned as the string "155".
    ''' </summary>
    Public Function GetRefundAmount(ByVal bmcslno As String) As String

        Dim Query As String = ""
        Dim v_Bmcslno As String = ""
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions
        v_Bmcslno = ""
        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn

            ' The outer NVL gives 0 when no row matches. It also applies when every RFN_NETAMT is
            ' null: the SUM of net is then null, which makes the whole addition null, and 0 is
            ' returned even if tax or cess is present.
            Query = " SELECT NVL(sum(RFN_NETAMT)+sum(NVL(RFN_TOTTAX,0))+sum(NVL(RFN_TOTCESS,0)),0) FROM REFUNDBILLMAST WHERE BMC_SLNO = ? and rfc_cancel is null  "
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(bmcslno, ""))
            v_Bmcslno = oledbcomm.ExecuteScalar & ""
            Return v_Bmcslno

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Delegates the rate lookup to the database function GET_SCHEMERATE, passing sccode, billtype,
    ''' rccode, pdcode and mhcode by position. That order must match the function's parameter list,
    ''' because OleDb ignores parameter names. A null result becomes "", and a failure returns
    ''' Nothing.
    ''' </summary>
    Public Function GetSchemeRate(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String

        Dim Query As String = ""
        Dim v_rate As String = ""
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions
        v_rate = ""
        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            Query = "SELECT GET_SCHEMERATE(?, ?, ?, ?, ?) FROM DUAL"
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(sccode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(billtype, ""))
            oledbcomm.Parameters.AddWithValue("?", If(rccode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(pdcode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(mhcode, ""))
            v_rate = oledbcomm.ExecuteScalar & ""
            Return v_rate

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Takes the same five arguments in the same order as GetSchemeRate but evaluates
    ''' GET_SCHEMEdiscount instead. It returns the function's value as a string, or "" when that
    ''' value is null.
    ''' </summary>
    Public Function GetSchemeDiscount(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String

        Dim Query As String = ""
        Dim v_rate As String = ""
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions
        v_rate = ""
        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn
            Query = "SELECT GET_SCHEMEdiscount(?, ?, ?, ?, ?) FROM DUAL"
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(sccode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(billtype, ""))
            oledbcomm.Parameters.AddWithValue("?", If(rccode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(pdcode, ""))
            oledbcomm.Parameters.AddWithValue("?", If(mhcode, ""))
            v_rate = oledbcomm.ExecuteScalar & ""
            Return v_rate

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads the copayment percentage from the receipt detail lines of one receipt serial number.
    ''' The filter RPN_COPAYMENTPER&lt;&gt;'0' drops zero and null percentages. ExecuteScalar keeps
    ''' only the first column of the first row, so when several lines match, the value returned
    ''' follows the row order the database produces. When no line matches, ExecuteScalar gives
    ''' Nothing and the method returns "".
    ''' </summary>
    Public Function GetCopayPercentage(ByVal rpcslno As String) As String

        Dim Query As String = ""
        Dim v_perc As String = ""
        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions
        v_perc = ""
        Try
            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()
            oledbcomm.Connection = oledbConn

            Query = " select nvl(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER  from receiptdetl where rpc_slno= ? and  RPN_COPAYMENTPER<>'0' "
            oledbcomm.CommandText = Query
            oledbcomm.Parameters.AddWithValue("?", If(rpcslno, ""))
            v_perc = oledbcomm.ExecuteScalar & ""
            Return v_perc

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Runs the database function VALD_PTNO on a patient number and returns its value as a string,
    ''' or "0" when the function returns null. Unlike the other methods, a failure is logged and
    ''' then rethrown inside a new exception. Callers must therefore handle exceptions rather than
    ''' test for Nothing.
    ''' </summary>
    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String

        Dim SetupInfo As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim sqlquery1, sqlQuery As String
        Dim ClinicalUser As String = ""
        sqlQuery = "0"

        Try

            oledbConn.ConnectionString = SetupInfo.GetConnectionString()
            oledbConn.Open()

            ClinicalUser = SetupInfo.GetClinicalUser()

            oledbcomm.Connection = oledbConn
            sqlquery1 = "Select VALD_PTNO(?) from dual "
            oledbcomm.CommandText = sqlquery1
            oledbcomm.Parameters.AddWithValue("?", If(Pt_No, ""))

            ' ExecuteScalar runs once for the DBNull test and again on the Else path, so a
            ' non-null result comes from a second execution of VALD_PTNO.
            If IsDBNull(oledbcomm.ExecuteScalar()) Then
            Else
                sqlQuery = CStr(oledbcomm.ExecuteScalar())
            End If

            Return sqlQuery

        Catch ex As Exception
            SetupInfo.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The inner exception carries the original error and stack trace to the caller; the
            ' outer message is only "Failed ".
            Throw New Exception("Failed ", ex)
        Finally
            oledbcomm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
End Class
#End Region
