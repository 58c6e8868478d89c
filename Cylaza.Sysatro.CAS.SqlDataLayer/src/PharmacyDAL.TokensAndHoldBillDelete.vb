' Reads and updates an Oracle database over OleDb for pharmacy billing screens: today's automatic
' token queue, held bills, tax rows, drug requests, payment totals and billed prescriptions. Each
' public method opens its own connection from AppSettings.GetConnectionString, builds SQL with
' positional "?" placeholders, binds values in placeholder order, and disposes the command and
' connection in Finally. The token queries keep only today's rows (Trunc(Sysdate)) of type 'PB'
' for an outlet, and most also filter on the session's HoCode. Exceptions raised inside a Try are
' logged through SaveTextToFile and become Nothing or False. The private
' AddInListParametersTrimQuotes turns a comma-separated string into bound IN-list parameters for
' two queries.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.DomainObjectsLayer

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns the highest PB token issued today for the outlet, across every Mh_Code. The query
    ''' runs twice: first into dt through a reader, then again through ExecuteScalar, and only the
    ''' scalar result is returned.
    ''' </summary>
    Public Function GetCurrentMaxToken(ByVal ouCode As String) As String
        Dim oAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim strrettoken As String
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()

            'Open the connection.
            cn.Open()
            cmd.Connection = cn
            'Create the SELECT command.
            strSQL = "Select  MAX(ttn_token) AS CurrentMaxToken From tvautotokens "
            strSQL = strSQL & "Where Ttd_Date = Trunc(Sysdate) "
            strSQL = strSQL & "And Ou_Code = ? "
            strSQL = strSQL & "And Trim(Ttc_Type) = 'PB' "
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("?", ouCode & "")
            Dim o As Object
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' With no matching rows, MAX yields a database null and CType to String throws. The
            ' catch then logs the error and the method returns Nothing instead of a token.
            o = cmd.ExecuteScalar() 'need to run a sql scalar query
            strrettoken = CType(o, String)
            Return strrettoken

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this logging assumes it
            ' runs inside a web request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the neighbouring waiting token and returns "token,callcount". Mode "P" gives the
    ''' highest token below iToken; any other mode gives the lowest token above it. Mode "S" also
    ''' marks iToken itself as skipped. Example: waiting tokens 3, 5 and 8 with iToken "5" give 3 in
    ''' mode "P" and 8 otherwise.
    ''' </summary>
    Public Function GetTokenDetails(ByVal ouCode As String, ByVal iToken As String, Optional ByVal sMode As String = "") As String
        Dim oAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim strRetValue As String
        Dim strSQL As String = ""
        Dim sCalledCount As String = ""
        Dim sToken As String = ""

        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The direction is fixed here, so mode "S" takes the Min branch and searches forward
            ' from the skipped token.
            If sMode = "P" Then ' Get the Previous Token
                strSQL = "Select Max(Ttn_Token) Ttn_Token From Tvautotokens "
            Else ' Get the Next token
                strSQL = "Select Min(Ttn_Token) Ttn_Token From Tvautotokens "
            End If

            strSQL = strSQL & "Where Ttd_Date = Trunc(Sysdate) And Ou_Code = ? "
            ' Only tokens that are neither skipped nor arrived count as waiting, so a skipped or
            ' arrived token is never returned as previous or next.
            strSQL = strSQL & "And Trim(Ttc_Type) = 'PB' And Ttc_Skipped ='N' And Ttc_Arrived='N' "
            strSQL = strSQL & "And Mh_Code = ? "
            cmd.Parameters.AddWithValue("?", ouCode & "")
            ' OleDb binds by position, so the two values must be added in the same order as the
            ' Ou_Code and Mh_Code placeholders above.
            cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")

            If sMode = "P" Then ' For Prev Get Those numbers less than passed Token
                ' When iToken is empty, non-numeric or 0, Val gives 0 and no bound is added. Mode
                ' "P" then returns today's highest waiting token, and the other modes return the
                ' lowest.
                If Val(iToken) > 0 Then
                    strSQL = strSQL & "And Nvl(Ttn_Token,0) < ?"
                    cmd.Parameters.AddWithValue("?", iToken)
                End If
            Else 'For Next Get Those Numbers Greater than Passed Token
                If Val(iToken) > 0 Then
                    strSQL = strSQL & "And Nvl(Ttn_Token,0) > ?"
                    cmd.Parameters.AddWithValue("?", iToken)
                End If
            End If
            cmd.CommandText = strSQL
            ' Appending "" turns a missing result into a string. Val of an empty string is 0, so
            ' the call-count lookup below is skipped when no token is found.
            sToken = cmd.ExecuteScalar() & ""

            If Val(sToken) > 0 Then
                ' Reads the call count of the token just found, with Nvl turning a null count into
                ' 0. The earlier parameters are cleared before rebinding because this statement
                ' has its own placeholders.
                strSQL = "Select Nvl(Ttc_Noofcalls,0) From Tvautotokens "
                strSQL = strSQL & "Where Ttd_Date = Trunc(Sysdate) And Ou_Code = ? "
                strSQL = strSQL & "And Trim(Ttc_Type) = 'PB' "
                strSQL = strSQL & "And Mh_Code = ? "
                strSQL = strSQL & "And Ttn_Token = ?"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ouCode & "")
                cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
                cmd.Parameters.AddWithValue("?", sToken)
                sCalledCount = cmd.ExecuteScalar() & ""
            End If

            'Update for Skipping count
            If sMode = "S" Then
                ' The skip update targets the passed iToken, not the token found above. It runs
                ' even when no next token exists, so skipping the last waiting token still marks
                ' it.
                strSQL = "Update Tvautotokens Set Ttc_Skipped = 'Y' "
                strSQL = strSQL & "Where Ttd_Date = Trunc(Sysdate) And Ou_Code = ? "
                strSQL = strSQL & "And Trim(Ttc_Type) = 'PB' And Mh_Code = ? "
                strSQL = strSQL & "And Ttn_Token = ?"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ouCode & "")
                cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
                cmd.Parameters.AddWithValue("?", iToken & "")
                cmd.ExecuteNonQuery()
            End If

            ' When no token is found, both parts are empty and the result is just ",". Callers
            ' split on the comma to get the token and its call count.
            strRetValue = sToken & "," & sCalledCount
            Return strRetValue
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists today's PB tokens for the outlet and the session's HoCode that have been called and
    ''' not skipped, in ascending token order. Decode turns the Y/N flags into "Yes"/"No", with
    ''' nulls read as "No". Call and arrival times are formatted as 12-hour "hh:mi AM" text.
    ''' </summary>
    Public Function GetTokenListDetails(ByVal ouCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()

            'Open the connection.
            cn.Open()
            cmd.Connection = cn
            'Create the SELECT command.
            strSQL = "Select Ttn_Token,Decode(Nvl(Ttc_Called,'N'),'N','No','Yes') Ttc_Called,Ttc_Noofcalls,Decode(Nvl(Ttc_Skipped,'N'),'N','No','Yes') Ttc_Skipped,"
            strSQL = strSQL & "Decode(Nvl(Ttc_Arrived,'N'),'N','No','Yes') Ttc_Arrived,To_Char(Ttd_Calltime,'hh:mi AM') Ttd_Calltime,"
            strSQL = strSQL & "To_Char(Ttd_Arrivedtime,'hh:mi AM') Ttd_Arrivedtime From Tvautotokens "
            strSQL = strSQL & "Where Ttd_Date = Trunc(Sysdate) And Ou_Code = ? "
            ' Nvl treats a null Ttc_Called as 'N' and a null Ttc_Skipped as 'N', so a row with no
            ' flags set is not called and is left out.
            strSQL = strSQL & "And Nvl(Ttc_Called,'N') = 'Y' And Nvl(Ttc_Skipped,'N') = 'N' "
            strSQL = strSQL & "And Trim(Ttc_Type) = 'PB' And Mh_Code = ? Order By Ttn_Token"

            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("?", ouCode & "")
            cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns description and rack details for one or more item codes at an outlet. itCode may be
    ''' a comma-separated list such as "'A1','B2'".
    ''' </summary>
    Public Function GetAdditionalInfoForItem(ByVal itCode As String, ByVal ouCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()

            'Open the connection.
            cn.Open()
            cmd.Connection = cn
            'Create the SELECT command.
            strSQL = "Select Itc_Desc,Rkc_Desc,Rkc_Alias "
            strSQL = strSQL & "From Meddesc,Phameddetl,Psrackmast "
            strSQL = strSQL & "Where Meddesc.It_Code = Phameddetl.It_Code "
            strSQL = strSQL & "And Phameddetl.Ou_Code = ? "
            ' The (+) marks an Oracle outer join, so items with no rack still appear, with empty
            ' Rkc_Desc and Rkc_Alias.
            strSQL = strSQL & "And Phameddetl.Rk_Code = Psrackmast.Rk_Code(+) "
            ' The ouCode parameter is added before the IN-list parameters because its placeholder
            ' comes first in the SQL text; swapping these lines would bind the values to the wrong
            ' columns.
            cmd.Parameters.AddWithValue("?", ouCode & "")
            strSQL = strSQL & "And Meddesc.It_Code In (" & AddInListParametersTrimQuotes(cmd, itCode) & ") "
            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a held bill's detail rows, then its master row, and writes an APPLOG entry recording
    ''' the deletion. Returns True only if all three statements succeed.
    ''' </summary>
    Public Function DeleteHoldBillDetails(ByVal Slno As String, ByVal Ptno As String) As Boolean
        Dim oAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand
        cn = New OleDbConnection

        Dim strSql As String = ""
        Try

            cn.ConnectionString = oAppSettings.GetConnectionString()

            'Open the connection.
            cn.Open()
            cmd.Connection = cn

            ' Slno goes into the SQL as the number returned by Val rather than as a parameter.
            ' "12" deletes serial 12, while a non-numeric value becomes 0.
            strSql = "delete from pbilldetl_Hold where pbn_slno=" & Val(Slno) & ""
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()


            ' The master row is removed after its details. The statements do not share a
            ' transaction, so if a later step fails, earlier deletes stay in place and the method
            ' returns False.
            strSql = "delete from pbillmast_Hold where pbn_slno=" & Val(Slno) & ""
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

            'for App Log

            strSql = " INSERT INTO APPLOG ( "

            ' The Parameters collection is still empty here because both deletes embedded their
            ' value, so the four values added below line up with the four "?" marks in this
            ' INSERT.
            strSql = strSql & "   APC_MODULE,APD_DATE,"
            strSql = strSql & "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
            strSql = strSql & "   APC_BEFORE,APC_ACTION,APC_AFTER,"
            strSql = strSql & "   PT_NO,US_CODE,APC_REASON,"
            strSql = strSql & "   DA_CODE)  "
            strSql = strSql & "VALUES ("
            strSql = strSql & " 'BL', "
            strSql = strSql & " SYSDATE , "
            strSql = strSql & " ?, "
            strSql = strSql & " SYSDATE , "
            strSql = strSql & " 'PHARMACY BILLING', "
            strSql = strSql & " '', "
            strSql = strSql & " 'M', "
            strSql = strSql & " 'DELETE HOLD PHARMACY BILL ' || ?, "
            strSql = strSql & " ?, "
            strSql = strSql & " ? , "
            strSql = strSql & " 'DELETE HOLD PHARMACY BILL', "
            strSql = strSql & " ' ') "

            cmd.CommandText = strSql
            ' Binding order follows the placeholders: APC_DOCNO gets Slno, APC_AFTER gets the
            ' fixed text followed by Ptno, PT_NO gets Ptno, and US_CODE gets the session's
            ' UserCode.
            cmd.Parameters.AddWithValue("?", Slno & "")
            cmd.Parameters.AddWithValue("?", Ptno & "")
            cmd.Parameters.AddWithValue("?", Ptno & "")
            cmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")
            cmd.ExecuteNonQuery()


            Return True


        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False


        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the TAX row for one code. Null sale and cess percentages read as 0, and rownum
    ''' supplies a running Slno column.
    ''' </summary>
    Public Function GetTaxByCode(ByVal txCode As String) As DataTable

        Dim oAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            'Open the connection.
            cn.Open()
            cmd.Connection = cn
            strSql = "SELECT rownum Slno, TX_CODE ,TXC_DESC,nvl(TXN_SALPER,0) TXN_SALPER,TXC_STATUS,nvl(TXN_CESSPER,0) TXN_CESSPER FROM TAX "
            strSql &= " where TX_CODE=?"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", txCode & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            ' Close here is followed by Dispose in Finally; the connection is released on both the
            ' normal and the error path.
            cn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Get Med requested details
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMedRequestDetails(bmcSlno As String, ptno As String) As DataTable

        Dim oAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            'Open the connection.
            cn.Open()
            cmd.Connection = cn

            ' The outer join to USERS keeps requests whose user code has no match, leaving
            ' usc_name empty. The request date is formatted as "dd/mm/yyyy hh:mi:ss AM" text.
            strSql = "SELECT Dr_slno,to_char(DRD_date,'dd/mm/yyyy hh:mi:ss AM') DRD_date ,usc_name from patdrgreqmst,users where patdrgreqmst.us_code=users.us_code(+) "
            strSql = strSql & " and patdrgreqmst.bmc_slno=? and patdrgreqmst.PT_NO=?"

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", bmcSlno & "")
            cmd.Parameters.AddWithValue("?", ptno & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get Paymode wise amount 
    ''' </summary>
    ''' <param name="bmcSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPaymentModewiseAmount(bmcSlno As String) As DataTable

        Dim oAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            'Open the connection.
            cn.Open()
            cmd.Connection = cn

            ' Produces one row per payment type, bank and label, with totals summed over all
            ' listed bills.
            strSql = "SELECT ( SUM(nvl(BMN_CASH,0))) cash,"
            ' Cheque amounts split by Bmc_Banktranstype: 'D' rows count as cheque and 'B' rows
            ' count as Bank, so one Bmn_Cheque value never lands in both columns.
            strSql = strSql & " ( SUM(Decode(Pbillmast.Bmc_Banktranstype,'D',Nvl(Pbillmast.Bmn_Cheque,0),0))) cheque,  "
            strSql = strSql & " (SUM(nvl(BMN_CARD,0))) card,"
            ' Credit is summed only for bills with BMC_CACR 'R'. It adds credit amount, credit
            ' sale tax, credit cess and co-pay credit, so a bill with credit 100, tax 5, cess 1
            ' and co-pay 20 contributes 126.
            strSql = strSql & " (SUM(DECODE(BMC_CACR,'R',(nvl(BMN_CREDIT,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCR,0)),0)))+(SUM(DECODE(BMC_CACR,'R',nvl(bmn_copayded_credit,0),0))) credit,"
            strSql = strSql & " Sum(Decode(Pbillmast.Bmc_Banktranstype,'B',Nvl(Pbillmast.Bmn_Cheque,0),0)) As Bank,"
            strSql = strSql & " Sum(Nvl(BMD_ROUND,0)) RoundOff,  "
            strSql = strSql & " (SUM(nvl(BMN_NETAMT,0))) AMOUNT,"
            strSql = strSql & " SUM(NVL(PBILLMAST.BMN_SALETAXCH,0)+NVL(PBILLMAST.BMN_SALETAXCR,0)+NVL(PBILLMAST.BMN_CESSCH,0)+NVL(PBILLMAST.BMN_CESSCR,0)) TAX,"
            strSql = strSql & " PBILLMAST.BP_CODE, PBILLMAST.Bkc_Code,BKC_DESC,nvl(BPC_PAYTYPES,SWC_DESC) BPC_PAYTYPES "
            ' USERS is an inner join, so bills whose user code has no match drop out. Cancelled
            ' bills are excluded, with a null cancel flag read as not cancelled.
            strSql = strSql & " FROM PBILLMAST, USERS,Bankpaymenttypes,bankmast,SWIPEMACHINES WHERE  PBILLMAST.US_CODE = USERS.US_CODE AND nvl(PBILLMAST.BMC_CANCEL,'N') = 'N' AND  "
            ' bmcSlno is a comma-separated list, and each entry becomes its own bound parameter.
            ' This is the only parameter source for the query.
            strSql = strSql & " BMC_SLNO in (" & AddInListParametersTrimQuotes(cmd, bmcSlno) & ") "
            strSql = strSql & " AND PBILLMAST.bp_code = Bankpaymenttypes.bp_code(+)"
            strSql = strSql & " AND PBILLMAST.BKC_CODE = bankmast.BKC_CODE(+) AND PBILLMAST.SW_CODE = SWIPEMACHINES.SW_CODE(+)"
            ' Groups whose net amounts add up to zero are removed. BPC_PAYTYPES falls back to the
            ' swipe machine description when the payment type has none.
            strSql = strSql & " Group BY PBILLMAST.BP_CODE,PBILLMAST.Bkc_Code,BKC_DESC,nvl(BPC_PAYTYPES,SWC_DESC) having SUM(nvl(BMN_NETAMT,0)) <> 0 "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds every comma-separated entry of values as its own parameter on cmd and returns the
    ''' matching placeholder list. "'A1', 'B2'" adds A1 and B2 and returns "?,?".
    ''' </summary>
    Private Function AddInListParametersTrimQuotes(ByVal cmd As OleDbCommand, ByVal values As String) As String
        ' A Nothing or empty input still yields one empty entry, so the result is a single "?"
        ' bound to an empty string and never an empty IN list.
        Dim items() As String = (values & "").Split(","c)
        Dim marks(items.Length - 1) As String
        For i As Integer = 0 To items.Length - 1
            marks(i) = "?"
            ' Parameters are appended to whatever cmd already holds. The caller must call this at
            ' the point in the SQL text where these placeholders appear relative to other "?"
            ' marks.
            cmd.Parameters.AddWithValue("?", items(i).Trim().Trim("'"c).Trim())
        Next
        Return String.Join(",", marks)
    End Function

    ''' <summary>
    ''' Returns the live billed lines of a bill with their prescription details. Passing Lowercase
    ''' "Y" returns remarks, route and item descriptions in Initcap form.
    ''' </summary>
    Public Function GetBilledPrescDetails(ByVal bmcSlno As String, Optional ByVal Lowercase As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            'Open the connection.
            cn.Open()
            cmd.Connection = cn

            ' The function name is placed just before the parentheses that wrap each text column.
            ' "Initcap" gives Initcap(col); an empty string leaves a plain (col), which returns
            ' the value unchanged.
            If Lowercase = "Y" Then
                Lowercase = "Initcap"
            Else
                Lowercase = ""
            End If


            ' IT_CODE shows the substituted sale code when one exists and falls back to the
            ' prescribed code. PrescitemCode always keeps the prescribed one.
            strSql = "select nvl(PATDRGBILLDET.DRC_SALECODE,PATDRGBILLDET.IT_CODE) IT_CODE ,DRN_QTY, DOSAGE, DRC_MARK , " & Lowercase & "(patdrgreqdet.REMARKS) REMARKS , DAYS, VSN_QTY, patdrgreqdet.MR_CODE, "
            ' Unknown or null period codes fall through to the default 'Days'.
            strSql = strSql & "         DECODE (PERIOD_TYPE, "
            strSql = strSql & "                 'H', 'Hours', "
            strSql = strSql & "                 'D', 'Days', "
            strSql = strSql & "                 'W', 'Weeks', "
            strSql = strSql & "                 'M', 'Months', "
            strSql = strSql & "                 'Y', 'Years', "
            strSql = strSql & "                 'T', 'To be continued', "
            strSql = strSql & "                 'Days') "
            strSql = strSql & " PERIOD_TYPE, VSC_STRENGTH, patdrgreqdet.UN_CODE, FM_CODE, "
            strSql = strSql & " " & Lowercase & "(MEDROUTE.MR_DESC)  MR_DESC, UOM.UNC_DESC,PATDRGBILLDET.DRC_SALECODE," & Lowercase & "(meddesc.itc_desc) BilledItem,PATDRGBILLDET.IT_CODE PrescitemCode, "
            strSql = strSql & " outlet.OUC_DESC "
            strSql = strSql & " from PATDRGBILLDET,patdrgreqdet,uom,medroute,meddesc,PATDRGREQMST,outlet where "
            strSql = strSql & " PATDRGBILLDET.dr_slno=patdrgreqdet.dr_slno and "
            strSql = strSql & " PATDRGBILLDET.IT_CODE=patdrgreqdet.IT_CODE and "
            ' The billed item description is joined on the sale code, not the prescribed code. A
            ' line with no sale code has no meddesc match and is left out.
            strSql = strSql & " PATDRGBILLDET.DRC_SALECODE=meddesc.IT_CODE and "
            strSql = strSql & " patdrgreqdet.un_code=uom.un_code(+) and patdrgreqdet.mr_code=medroute.mr_code(+) and "
            ' Only lines whose sold quantity exceeds their cancelled quantity are returned. With
            ' null quantities read as 0, a line that sold 5 and cancelled 5 is dropped.
            strSql = strSql & " (nvl(PATDRGBILLDET.DRN_SALEQTY,0)-nvl(PATDRGBILLDET.DRN_CANQTY,0))>0 "
            strSql = strSql & " and PATDRGBILLDET.bmc_slno=?"
            strSql = strSql & " and PATDRGREQMST.dr_slno = patdrgreqdet.dr_slno "
            strSql = strSql & " and PATDRGREQMST.OU_CODE = outlet.ou_code(+) "

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", bmcSlno & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
