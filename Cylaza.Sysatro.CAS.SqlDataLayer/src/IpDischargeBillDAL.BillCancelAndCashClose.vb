' Handles the database side of cancelling an inpatient discharge bill, and the lookups and checks
' made around it. The lookups find the bill serial for a bill number, read the cash and credit
' amounts received, and read the hospital's user-wise cash close flag. The checks count cash
' closes, day closes and later admissions that touch a bill. Each method opens its own OleDb
' connection from AppSettings, builds SQL text with every input's single quotes doubled, and
' disposes the command and connection in Finally, so calls share no state. Bl_BillCancel is the
' only writer: given a serial such as GetDmcslno returns, it unlinks charges, cancels the bill and
' writes an audit row in one transaction. Errors are logged through SaveTextToFile using
' HttpContext.Current, so a live web request is needed; the first six methods then return Nothing,
' the last three rethrow.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data.OleDb
Imports System.Reflection.MethodBase
Partial Public Class IpDischargeBillDAL
    ''' <summary>
    ''' Looks up the discharge bill serial for a bill number within one hospital code. The result
    ''' starts as "0" and is replaced by the scalar when it is not DBNull. ExecuteScalar returns
    ''' Nothing for an empty result set, which passes that test, so an unknown bill gives Nothing,
    ''' the same as an error.
    ''' </summary>
    Public Function GetDmcslno(ByVal dmno As String, ByVal mhcode As String) As String
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim dmcslno As String
        dmcslno = "0"

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            strSql = strSql & "SELECT dmc_slno FROM disbillmast " & _
                           "WHERE dm_no='" & Replace(dmno, "'", "''") & "' " & _
                           "AND mh_code='" & Replace(mhcode, "'", "''") & "'"

            cmdTemp.CommandText = strSql

            ' ExecuteScalar runs once for this test and again on the next line for the value, so
            ' the query reaches the database twice; each call reads the first column of the first
            ' row.
            If Not IsDBNull(cmdTemp.ExecuteScalar) Then
                dmcslno = cmdTemp.ExecuteScalar
            End If
            Return dmcslno

        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Cancels the discharge bill dmc_slno for admission ipno. On cnTemp it moves a 'DBC' admission
    ''' back to 'PDD' and blanks dmc_slno on the billing and charge tables linked to this bill. It
    ''' also cancels IPC advances, drops the screen block log row, cancels the release request
    ''' unless it is marked, flags the bill master and details with 'C', and adds an APPLOG row.
    ''' Returns the affected-row count last stored in strResult as text, or Nothing after a
    ''' rollback.
    ''' </summary>
    Public Function Bl_BillCancel(ByVal dmc_slno As String, ByVal usercode As String, _
                                      ByVal remarks As String, ByVal daCode As String, _
                                      ByVal ptno As String, ByVal ipno As String, Optional ByVal billno As String = "", Optional ByVal netamount As String = "", Optional ByVal cucode As String = "", _
                                      Optional ByVal paymenttype As String = "") As String
        Dim cmdTemp As OleDbCommand
        Dim dbFunctions As ClassDbFunctions
        Dim cnTemp As OleDbConnection
        Dim strSql As String = String.Empty
        Dim strResult, myresult As String
        Dim appS As New AppSettings
        cnTemp = New OleDbConnection
        cmdTemp = New OleDbCommand
        dbFunctions = New ClassDbFunctions
        Dim OledbTran As OleDb.OleDbTransaction
        Dim paymntmode As String
        Dim cnPastry As New OleDbConnection

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()
            cmdTemp.Connection = cnTemp
            ' The transaction is attached to cmdTemp, so every statement run through this command
            ' commits or rolls back together.
            OledbTran = cnTemp.BeginTransaction
            cmdTemp.Transaction = OledbTran
            ' Reads the pastry switch for the head office code held in session key HoCode, with
            ' NVL giving 'N' when the column is null; a session must therefore exist on the
            ' current request.
            strSql = " select NVL(IPC_PASTRY,'N') IPC_PASTRY from ipparam where Mh_Code ='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            cmdTemp.CommandText = strSql
            Dim blpastry As Object
            blpastry = cmdTemp.ExecuteScalar
            strSql = " select count(*) from ipadmiss where IPC_CURSTATUS ='DBC'  and ip_no='" & Replace(ipno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            Dim DBcount As Object
            DBcount = cmdTemp.ExecuteScalar
            ' COUNT(*) always yields one row, so DBcount is a number; only an admission currently
            ' at 'DBC' is set back to 'PDD' here.
            If DBcount > 0 Then

                strSql = " Update ipadmiss "
                strSql = strSql & "set IPC_CURSTATUS='PDD' Where ip_no='" & Replace(ipno, "'", "''") & "'  "
                cmdTemp.CommandText = strSql
                strResult = cmdTemp.ExecuteNonQuery
            End If
            ' Each UPDATE from here matches on both ip_no and the cancelled serial, so rows tied
            ' to another bill of the same admission keep their link. In billmast, bmn_outcoll is
            ' also set to 0, and the vbTab inside the SQL is only whitespace.
            strSql = "  update billmast set bmn_outcoll = 0" & vbTab & ", dmc_slno = ''  where ip_no =  '" & Replace(ipno, "'", "''") & "'  and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            strSql = " update Pbillmast set  dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            strSql = " update rmrentdetl set  dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            strSql = " update patservice set  dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            strSql = " update PATVISIT set  dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            'Adding Pastry Pending
            If blpastry = "Y" Then
                Dim cmdsqlPastry As New OleDbCommand
                Try
                    cnPastry.ConnectionString = appS.GetConnectionStringPastry()
                    cnPastry.Open()
                    cmdsqlPastry.Connection = cnPastry
                    strSql = " UPDATE PSBILLHDR SET DMC_SLNO = '' WHERE ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
                    cmdsqlPastry.CommandText = strSql
                    cmdsqlPastry.ExecuteNonQuery()
                    cnPastry.Close()
                Finally
                    cmdsqlPastry.Dispose()
                    cnPastry.Dispose()
                End Try
            End If
            'End Pastry
            strSql = " update PATSURGERY set  dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            strSql = " update PATMEDICINE set  dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery

            ' Cancels advance rows whose Opc_Slno equals this serial for module 'IPC'; the NVL
            ' test touches only rows not yet cancelled, so a repeat run changes nothing here.
            strSql = "Update Opbilladv Set Oac_Cancel = 'Y' Where Opc_Slno = '" & Replace(dmc_slno, "'", "''") & "' And Oac_Module = 'IPC' And Nvl(Oac_Cancel,'N') = 'N'"
            cmdTemp.CommandText = strSql
            cmdTemp.ExecuteNonQuery()

            ' Sets the admission still linked to this serial to 'PDD' and clears the link,
            ' whatever its status was before.
            strSql = " update IPADMISS set  IPC_CURSTATUS = 'PDD', dmc_slno = ''  where ip_no = '" & Replace(ipno, "'", "''") & "' and dmc_slno = '" & Replace(dmc_slno, "'", "''") & "'   "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery

            paymntmode = ""
            ' Removes the 'DBED' screen entry for this serial from the IP block log; paymntmode is
            ' reset first because it is rebuilt below as the audit text.
            strSql = "Delete Transblckiplog Where Trc_module = 'IP' And Trc_Screen = 'DBED' And Trc_Pkslno = '" & Replace(dmc_slno, "'", "''") & "'   "
            cmdTemp.CommandText = strSql
            cmdTemp.ExecuteNonQuery()

            ' Any paymenttype other than 'C' or 'R', including the empty default, is logged as
            ' COMPLIMENT.
            If paymenttype = "C" Then
                paymntmode = "CASH"
            ElseIf paymenttype = "R" Then
                paymntmode = "CREDIT"
            Else
                paymntmode = "COMPLIMENT"
            End If

            ' When a customer code is given, its CUC_NAME is appended in parentheses; with
            ' paymenttype 'R' and a customer named ABC the text so far is "CREDIT ( ABC ) ".
            If cucode <> "" Then
                strSql = "SELECT CUC_NAME FROM CUSTOMER  WHERE CU_CODE =  '" & Replace(cucode, "'", "''") & "'  "
                cmdTemp.CommandText = strSql
                Dim curname As Object
                curname = cmdTemp.ExecuteScalar
                paymntmode = paymntmode & " ( " & curname & " ) "
            End If
            ' With netamount "1500" this adds "1,500.00" under a culture that groups thousands
            ' with commas, giving "CASH1,500.00" when there is no customer. An empty netamount,
            ' the default, cannot convert to a number, so FormatNumber throws and the whole cancel
            ' rolls back.
            paymntmode = paymntmode & FormatNumber(netamount, 2)

            Dim Billdmirkflg As String = "N"
            strSql = " SELECT NVL(IRC_MARK,'N')  FROM IPPATIENTRELEASEREQ WHERE DMC_SLNO = '" & Replace(dmc_slno, "'", "''") & "' AND NVL(IRC_CANCEL,'N')='N' "
            cmdTemp.CommandText = strSql
            ' With no open release request the scalar is Nothing, which VB compares as an empty
            ' string, so the requests are cancelled then too. They are kept only when an open
            ' request has IRC_MARK 'Y', and the UPDATE covers every request row for the serial,
            ' open or not.
            Billdmirkflg = cmdTemp.ExecuteScalar
            If Billdmirkflg <> "Y" Then
                'Release Pt Req
                strSql = "  UPDATE IPPATIENTRELEASEREQ SET IRC_CANCEL = 'C' WHERE DMC_SLNO  = '" & Replace(dmc_slno, "'", "''") & "'  "
                cmdTemp.CommandText = strSql
                strResult = cmdTemp.ExecuteNonQuery
            End If
            ' The master and its detail lines are flagged 'C' by serial alone, with no hospital or
            ' admission filter.
            strSql = " update DISBILLMAST "
            strSql = strSql & "set DMC_CANCEL='C'  "
            strSql = strSql & "where dmc_slno='" & Replace(dmc_slno, "'", "''") & "' "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery
            strSql = " update DISBILLDETL "
            strSql = strSql & "set DSC_CANCEL='C' "
            strSql = strSql & "where DMC_SLNO='" & Replace(dmc_slno, "'", "''") & "' "
            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery

            ' The audit row stores the payment text as both the before and after values with
            ' action 'C', the caller's billno as document number, and the database clock for both
            ' dates.
            strSql = " INSERT INTO APPLOG ( "
            strSql = strSql & "   APC_MODULE, APD_DATE,  "
            strSql = strSql & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            strSql = strSql & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            strSql = strSql & "   PT_NO, US_CODE, APC_REASON,  "
            strSql = strSql & "   DA_CODE)  "
            strSql = strSql & "VALUES ("

            strSql = strSql & " 'IP', "
            strSql = strSql & " SYSDATE , "
            strSql = strSql & " '" & Replace(billno, "'", "''") & "', "
            strSql = strSql & " SYSDATE , "
            strSql = strSql & " 'DISCHARGE BILLING', "
            strSql = strSql & " '" & Replace(paymntmode, "'", "''") & "', "
            strSql = strSql & " 'C', "
            strSql = strSql & "'" & Replace(paymntmode, "'", "''") & "', "
            strSql = strSql & " '" & Replace(ptno, "'", "''") & "', "
            strSql = strSql & " '" & Replace(usercode, "'", "''") & "' , "

            ' Remarks are cut to 50 characters before quotes are doubled, so the stored text is at
            ' most 50 characters even when the SQL literal is longer.
            strSql = strSql & " '" & Left(remarks, 50).Replace("'", "''") & "', "

            strSql = strSql & " '" & Replace(daCode, "'", "''") & "' ) "


            cmdTemp.CommandText = strSql
            strResult = cmdTemp.ExecuteNonQuery

            Dim ipcnt As Integer = 0

            strSql = " select count(*)  from ipadmiss where IPC_CURSTATUS ='DBC'  and ip_no= '" & Replace(ipno, "'", "''") & "'  "
            cmdTemp.CommandText = strSql
            ipcnt = cmdTemp.ExecuteNonQuery

            If ipcnt > 0 Then

                strSql = "  Update ipadmiss set IPC_CURSTATUS ='PDD' Where ip_no=: '" & Replace(ipno, "'", "''") & "'  "
                cmdTemp.CommandText = strSql
                strResult = cmdTemp.ExecuteNonQuery
            End If

            ' Commit is reached only after every statement on cnTemp succeeded; any exception
            ' before it goes to the Catch, which rolls all of them back.
            OledbTran.Commit()
            cnTemp.Close()
            myresult = strResult
            Return myresult
        Catch ex As Exception
            ' OledbTran is still Nothing when the failure comes before BeginTransaction, such as a
            ' failed Open, so there is then nothing to roll back.
            If OledbTran IsNot Nothing Then OledbTran.Rollback()
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
            ' cnPastry is created up front, so disposing it here covers both the case where the
            ' pastry branch never ran and the one where it already disposed the connection;
            ' Dispose may be called more than once.
            cnPastry.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads Dmn_Chrecvd for a bill serial and hospital. NVL turns a null column into 0, while a
    ''' missing row makes ExecuteScalar return Nothing, which passes the DBNull test, so the method
    ''' returns Nothing then, as on error.
    ''' </summary>
    Public Function GetReceiptAmount(ByVal dmcslno As String, ByVal mhcode As String) As String
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim dmcamt As String
        dmcamt = "0"

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            strSql = strSql & "Select Nvl(Dmn_Chrecvd,0) Dmn_Chrecvd From Disbillmast " & _
                           "Where Dmc_Slno = '" & Replace(dmcslno, "'", "''") & "' " & _
                           "And Mh_Code = '" & Replace(mhcode, "'", "''") & "' "

            cmdTemp.CommandText = strSql

            If Not IsDBNull(cmdTemp.ExecuteScalar) Then
                dmcamt = cmdTemp.ExecuteScalar
            End If
            Return dmcamt

        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Has the same shape as GetReceiptAmount but reads Dmn_Crrecvd. The alias keeps the name
    ''' Dmn_Chrecvd, which has no effect here because ExecuteScalar takes the first column; a null
    ''' amount reads as 0.
    ''' </summary>
    Public Function CreditGetReceiptAmount(ByVal dmcslno As String, ByVal mhcode As String) As String
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty

        Dim dmcamt As String

        dmcamt = "0"

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp

            strSql = strSql & "Select Nvl(Dmn_Crrecvd,0) Dmn_Chrecvd From Disbillmast " & _
                           "Where Dmc_Slno = '" & Replace(dmcslno, "'", "''") & "' " & _
                           "And Mh_Code = '" & Replace(mhcode, "'", "''") & "' "

            cmdTemp.CommandText = strSql

            If Not IsDBNull(cmdTemp.ExecuteScalar) Then

                dmcamt = cmdTemp.ExecuteScalar
            End If
            Return dmcamt
        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, the answer of database function CHK_IPNO_DUPL for a patient number and
    ''' hospital code. Selecting from DUAL yields exactly one row and NVL replaces a null with 'Y',
    ''' so the starting "0" is never returned and Nothing comes back only on error.
    ''' </summary>
    Public Function CheckDuplicateIpNo(ByVal pt_no As String, ByVal mhcode As String) As String
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim strresult As String
        strresult = "0"

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            strSql = strSql & "SELECT NVL(CHK_IPNO_DUPL('" & Replace(pt_no, "'", "''") & "','" & Replace(mhcode, "'", "''") & "'),'Y') FROM DUAL "

            cmdTemp.CommandText = strSql

            If Not IsDBNull(cmdTemp.ExecuteScalar) Then
                strresult = cmdTemp.ExecuteScalar
            End If
            Return strresult

        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the hospital's MHC_USERWISECASHCLOSE flag, 'N' when null. An unknown hospital code
    ''' yields no row and so Nothing, which callers cannot tell apart from an error.
    ''' </summary>
    Public Function CheckWhetherUserWiseCashClose(ByVal mhcode As String) As String
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim strresult As String
        strresult = "0"

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            strSql = strSql & "select NVL(MHC_USERWISECASHCLOSE,'N')MHC_USERWISECASHCLOSE  from multihospital " & _
                                 " where  mh_code='" & Replace(mhcode, "'", "''") & "'   "

            cmdTemp.CommandText = strSql

            If Not IsDBNull(cmdTemp.ExecuteScalar) Then
                strresult = cmdTemp.ExecuteScalar
            End If
            Return strresult
        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts cash closes by this user dated on or after the bill's day whose 'IP Bill' serial
    ''' range contains dmcslno. BETWEEN includes both ends. An error is logged and passed on.
    ''' </summary>
    Public Function GetCashCloseDetils(ByVal uscode As String, ByVal dmcslno As String, ByVal billdate As DateTime) As Integer
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim strresult As Integer
        strresult = 0

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            strSql = " SELECT COUNT(*)  " & _
                     "FROM CASHCLOSEMAST, CASHCLOSEDETL " & _
                     "WHERE CASHCLOSEMAST.CMC_SLNO = CASHCLOSEDETL.CMC_SLNO  "
            strSql = strSql & " AND CASHCLOSEMAST.US_CODE = '" & Replace(uscode, "'", "''") & "'   "
            ' Only the date part of billdate is sent, formatted with the invariant culture to
            ' match the 'dd/mm/yyyy' mask. Any close on the bill's own day therefore matches
            ' whatever the bill's time; for example, a bill at 18:30 still counts a close made at
            ' 09:00 that day.
            strSql = strSql & " AND  CASHCLOSEMAST.CMD_DATE >= TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            strSql = strSql & " AND CASHCLOSEDETL.CDC_TRANSTYPE ='IP Bill'  "
            ' The serial is sent as a quoted literal, so its place within each range follows the
            ' database's comparison rules for CDC_FROM_SL and CDC_TO_SL.
            strSql = strSql & " AND ('" & Replace(dmcslno, "'", "''") & "'  BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL)  "

            cmdTemp.CommandText = strSql
            ' COUNT(*) returns one row, and its numeric scalar is converted implicitly to Integer.
            strresult = cmdTemp.ExecuteScalar
            Return strresult

        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts day-close ranges for counter cncode whose bill bounds include dmcslno, ends
    ''' inclusive. An error is logged and passed on, so a failed query is not read as an open day.
    ''' </summary>
    Public Function GetIPDayclose(ByVal dmcslno As String, ByVal cncode As String) As Integer
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim strresult As Integer
        strresult = 0

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            strSql = "select count(*)  from IPDAYCLOSE   "
            ' A bill counts as day-closed when it falls inside any range recorded for that counter
            ' code; no date or hospital condition applies.
            strSql = strSql & "where '" & Replace(dmcslno, "'", "''") & "'  between IPDAYCLOSE.DAC_FROM_BL and IPDAYCLOSE.DAC_TO_BL AND CN_CODE ='" & Replace(cncode, "'", "''") & "'  "

            cmdTemp.CommandText = strSql
            strresult = cmdTemp.ExecuteScalar
            Return strresult
        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts admissions of the same patient whose ip_no sorts after the given one. A nonzero
    ''' result means a later admission exists; errors are logged and passed on.
    ''' </summary>
    Public Function CheckDuplicateBill(ByVal ptno As String, ByVal ipno As String) As Integer
        Dim appS As New AppSettings
        Dim cnTemp As OleDbConnection
        Dim cmdTemp As New OleDb.OleDbCommand

        cnTemp = New OleDb.OleDbConnection
        Dim strSql As String = String.Empty
        Dim strresult As Integer
        strresult = 0

        Try
            cnTemp.ConnectionString = appS.GetConnectionString()
            cnTemp.Open()

            cmdTemp.Connection = cnTemp
            ' ip_no is compared as a quoted literal with >, so "later" means greater in the
            ' database's ordering of ip_no, and the given admission itself is never counted.
            strSql = " select count(*)  from ipadmiss where pt_no = '" & Replace(ptno, "'", "''") & "' and ip_no > '" & Replace(ipno, "'", "''") & "'  "


            cmdTemp.CommandText = strSql
            strresult = cmdTemp.ExecuteScalar
            Return strresult
        Catch ex As Exception
            appS.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message _
                            & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmdTemp.Dispose()
            cnTemp.Dispose()
        End Try
    End Function
End Class
