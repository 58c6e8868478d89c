' Reads and writes the Oracle-dialect tables used to post billing, collection and purchase modules
' to an external accounting interface, through OleDb. Every method builds its own connection from
' AppSettings, runs one query, command or PL/SQL block, and disposes the command and connection in
' Finally, so no state is shared between calls. The lookups cover active companies and post types
' with their last transfer date. Other methods run the posting procedures that fill
' TALLYINTERFACEMAST/TALLYINTERFACEDETL, read those rows or their totals back for a date range,
' delete them, or stamp POST.POD_ACCTRANSFERDT. Failures are written to the log file and turned
' into Nothing, False or the exception text rather than rethrown.
Imports System.IO
Imports System.Web

Partial Public Class FAInterfaceDAL


    ''' <summary>
    ''' Returns the active TALLYCOMPANIES rows for one head-office code, sorted by company name. On
    ''' any error it logs and returns Nothing, so callers must tell Nothing apart from an empty
    ''' table.
    ''' </summary>
    Function GetTallyCompanies(Optional ByVal HO_CODE As String = "") As DataTable

        Dim appSett As New AppSettings
        Dim connOle As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim oTable As New DataTable
        Try

            connOle.ConnectionString = appSett.GetConnectionString
            connOle.Open()
            cmd.Connection = connOle

            Query = " SELECT  "
            Query = Query & "   TC_ID, TCC_COMPANYNAME, ACTIVE,TCC_WEBSERVICEURL "
            Query = Query & "FROM TALLYCOMPANIES "
            ' NVL maps a null ACTIVE to 'N', so rows with no flag are treated as inactive and left
            ' out.
            Query = Query & "where  NVL(ACTIVE,'N')='Y' AND TCC_MHCODE =? "
            ' OleDb binds "?" placeholders by the order parameters are added, not by name. Trim is
            ' called directly, so passing Nothing explicitly throws here and the Catch returns
            ' Nothing.
            cmd.Parameters.AddWithValue("HO_CODE", HO_CODE.Trim())
            Query = Query & "order by TCC_COMPANYNAME ASC"
            cmd.CommandText = Query
            Using reader = cmd.ExecuteReader()
                oTable.Load(reader)
            End Using
            connOle.Close()
            Return oTable
        Catch ex As Exception
            appSett.SaveTextToFile("FAInterfaceDAL ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connOle.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists POST rows for one head-office code: the flag, a readable module name and both dates as
    ''' dd/MM/yyyy text. The last transfer date can be read from POD_ACCTRANSFERDT.
    ''' </summary>
    Function GetTallyPostType(Optional ByVal HO_CODE As String = "", Optional ByVal PostType As String = "") As DataTable

        Dim appSett As New AppSettings
        Dim connOle As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim oTable As New DataTable
        Try

            connOle.ConnectionString = appSett.GetConnectionString
            connOle.Open()
            cmd.Connection = connOle

            Query = " SELECT  "
            ' DECODE turns each of the six flag codes into a display name, for example 'PBP'
            ' becomes 'Pharmacy Billing'; any other code would give a null PostTypeName.
            Query = Query & "   POC_FLAG,DECODE (POC_FLAG,'LBP','LAB Billing','IPP','IP Billing','OPP', 'OP Billing','PUP', 'Purchase', "
            Query = Query & "'CBP','Collection','PBP', 'Pharmacy Billing') PostTypeName, TO_CHAR(POD_DATE,'dd/MM/yyyy')POD_DATE ,TO_CHAR(POD_ACCTRANSFERDT,'dd/MM/yyyy')POD_ACCTRANSFERDT "
            Query = Query & " FROM POST "
            Query = Query & " where POC_FLAG IN "

            ' An empty PostType selects all six known flags. Any other value restricts the list to
            ' that single flag, bound as a parameter.
            If PostType = "" Then
                Query = Query & " ('LBP','IPP','OPP','PUP','CBP', 'PBP') "

            Else
                Query = Query & " (?) "
                ' This parameter must be added before HO_CODE, because its placeholder appears
                ' first in the SQL text.
                cmd.Parameters.AddWithValue("PostType", If(PostType, ""))

            End If


            Query = Query & "and  MH_CODE =? "
            cmd.Parameters.AddWithValue("HO_CODE", HO_CODE.Trim())

            Query = Query & "order by POC_FLAG ASC"
            cmd.CommandText = Query
            Using reader = cmd.ExecuteReader()
                oTable.Load(reader)
            End Using
            connOle.Close()
            Return oTable
        Catch ex As Exception
            appSett.SaveTextToFile("FAInterfaceDAL ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per interface detail line for a module and head-office code, joined to its
    ''' master voucher and limited to voucher dates between the two days, both inclusive.
    ''' </summary>
    Function GetTallyInterfaceDetails(ByVal dFromDate As DateTime, ByVal dToDate As DateTime, ByVal xXmlType As String, ByVal MhCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim connOle As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim oTable As New DataTable
        Dim oDbFn As New ClassDbFunctions
        Try

            connOle.ConnectionString = appSett.GetConnectionString
            connOle.Open()
            cmd.Connection = connOle

            Query = "Select TALLYINTERFACEMAST.TID_VOUCHERDATE BILDATE,TALLYINTERFACEMAST.TIC_VOUCHERTYPE TYP,TALLYINTERFACEMAST.TIC_VOUCHERNUMBER VOUCHNO,"
            Query = Query & "  TALLYINTERFACEMAST.TIC_TRANSTYPE,TALLYINTERFACEMAST.ITC_TRANSSLNO , "
            ' The two DECODEs split each amount into Debit and Credit columns. A 'Credit' line of
            ' 500 gives Debit 0 and Credit 500; an amount type that is neither value leaves both
            ' columns null.
            Query = Query & "  Decode (TALLYINTERFACEDETL.TIC_AMOUNTTYPE,'Debit',TALLYINTERFACEDETL.TIN_AMOUNT,'Credit',0) Debit,"
            Query = Query & "  Decode (TALLYINTERFACEDETL.TIC_AMOUNTTYPE,'Debit',0,'Credit', TALLYINTERFACEDETL.TIN_AMOUNT) Credit,"
            Query = Query & "  TALLYINTERFACEDETL.TIC_LEDGERNAME ACCOUNTNAME, TALLYINTERFACEDETL.TIC_NARRATION NARRATION,TALLYINTERFACEMAST.TIC_SLNO UNIQUEID, "
            Query = Query & "  TALLYINTERFACEDETL.TIC_INSTRUMENTNO INSTRUMENTNO, TALLYINTERFACEDETL.TID_INSTRUMENTDATE INSTRUMENTDATE, TALLYINTERFACEDETL.TIC_TRANSTYPE, "
            Query = Query & "  TALLYINTERFACEDETL.ITC_TRANSSLNO,TALLYINTERFACEDETL.TID_INSTRUMENTBANK BNAME ,TALLYINTERFACEDETL.TIC_REFERENCENUMBER REFNO,"
            Query = Query & "  TALLYINTERFACEDETL.TIC_INSTRUMENTTYPE,TALLYINTERFACEDETL.TIC_MODULE "
            Query = Query & "  From TALLYINTERFACEMAST,TALLYINTERFACEDETL "
            Query = Query & "    WHERE "
            Query = Query & "  TALLYINTERFACEMAST.TIC_SLNO=TALLYINTERFACEDETL.TIC_SLNO"
            Query = Query & "  AND TALLYINTERFACEMAST.TIC_MODULE =? AND TALLYINTERFACEMAST.MH_CODE= ? "
            cmd.Parameters.AddWithValue("xXmlType", If(xXmlType, ""))
            cmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))
            ' The dates go into the SQL as literals, not parameters, and widen the range to whole
            ' days: from day 5 to day 7 becomes 05 00:00:00 through 07 23:59:59. The two "?"
            ' placeholders above are therefore the only bound values.
            Query = Query & "  AND   TALLYINTERFACEMAST.TID_VOUCHERDATE  >=TO_DATE('" & oDbFn.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            Query = Query & "  'dd/MM/yyyy HH24:MI:SS') "
            Query = Query & "  AND TALLYINTERFACEMAST.TID_VOUCHERDATE <=TO_DATE('" & oDbFn.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59', "
            Query = Query & "  'dd/MM/yyyy HH24:MI:SS') "
            Query = Query & "  ORDER  BY "
            ' Rows are grouped by calendar day, then voucher, then item number, so the lines of
            ' each voucher stay together in item order.
            Query = Query & "  TRUNC(TALLYINTERFACEMAST.TID_VOUCHERDATE), "
            Query = Query & "  TALLYINTERFACEDETL.TIC_SLNO,TALLYINTERFACEDETL.TIC_ITEMSLNO"
            cmd.CommandText = Query

            Using reader = cmd.ExecuteReader()
                oTable.Load(reader)
            End Using

            connOle.Close()
            Return oTable
        Catch ex As Exception
            appSett.SaveTextToFile("FAInterfaceDAL ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connOle.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets POD_ACCTRANSFERDT on the POST row for one flag and head-office code inside a
    ''' transaction. It returns True after the commit and False after a rollback.
    ''' </summary>
    Function UpdatePostDate(Type As String, dPostDate As DateTime, MhCode As String) As Boolean
        Dim appSett As New AppSettings
        Dim connTdl As New OleDb.OleDbConnection
        Dim dbCmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim Trans As OleDb.OleDbTransaction
        Dim cnt As Integer
        Dim clsDBF As New ClassDbFunctions
        cnt = 0
        connTdl.ConnectionString = appSett.GetConnectionString
        connTdl.Open()
        dbCmd.Connection = connTdl
        Trans = connTdl.BeginTransaction
        dbCmd.Transaction = Trans
        Try
            ' Only the day part of dPostDate survives, because it is formatted as dd/MM/yyyy
            ' before TO_DATE.
            Query = " Update Post set POD_ACCTRANSFERDT = TO_DATE('" & New ClassDbFunctions().GetDateString(dPostDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            Query = Query & " where POC_FLAG = ? and mh_code=? "
            dbCmd.Parameters.AddWithValue("Type", Type.Trim())
            dbCmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))

            dbCmd.CommandText = Query
            dbCmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this error path expects to run
            ' inside a web request.
            Trans.Rollback()
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            connTdl.Close()
            dbCmd.Dispose()
            connTdl.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs PROC_FAPOST through an anonymous PL/SQL block. It returns the string "True" on success
    ''' or the exception message on failure, so callers must compare the result text with "True".
    ''' </summary>
    Function GetProcedureFAPosting(Type As String, mhcode As String, postdate As String, usercode As String, firsttime As String) As String
        Dim appSett As New AppSettings
        Dim cnX As New OleDb.OleDbConnection
        Dim dbCmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim Trans As OleDb.OleDbTransaction
        Dim result As String
        Dim Res As String
        Try
            cnX.ConnectionString = appSett.GetConnectionString
            cnX.Open()
            dbCmd.Connection = cnX
            Trans = cnX.BeginTransaction
            dbCmd.Transaction = Trans

            ' The procedure's sixth argument is bound to a variable declared inside the block, so
            ' only a raised exception reaches this method.
            Query = " declare"
            Query = Query & "  ErrorMessage varchar(200);"
            Query = Query & "BEGIN "
            ' postdate is passed as text and parsed by to_date with 'dd/MM/yyyy'. A string in
            ' another layout raises an Oracle error, which comes back as the returned message.
            Query = Query & "  PROC_FAPOST(?,?,to_date(?,'dd/MM/yyyy'),?,?,Errormessage) ; "
            dbCmd.Parameters.AddWithValue("Type", If(Type, ""))
            dbCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            dbCmd.Parameters.AddWithValue("postdate", If(postdate, ""))
            dbCmd.Parameters.AddWithValue("usercode", If(usercode, ""))
            dbCmd.Parameters.AddWithValue("firsttime", If(firsttime, ""))
            ' The block commits its own work. Trans.Commit afterwards then only closes the
            ' client-side transaction that the command was enlisted in.
            Query = Query & " commit;"
            Query = Query & "  end;"
            dbCmd.CommandText = Query
            result = dbCmd.ExecuteNonQuery()
            Trans.Commit()
            cnX.Close()
            Res = "True"
            Return Res
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ex.Message

        Finally
            dbCmd.Dispose()
            cnX.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes interface rows for one module whose voucher dates fall from postdate through
    ''' posttodate, all detail lines first and then the masters, in one transaction. The Boolean
    ''' result is converted to the string "True" or "False".
    ''' </summary>
    Function DeleteTallyIntermediatetables(Type As String, postdate As String, posttodate As String) As String
        Dim appSett As New AppSettings
        Dim cnX As New OleDb.OleDbConnection
        Dim dbCmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim Trans As OleDb.OleDbTransaction
        Query = ""
        Try
            cnX.ConnectionString = appSett.GetConnectionString
            cnX.Open()
            dbCmd.Connection = cnX
            Trans = cnX.BeginTransaction
            dbCmd.Transaction = Trans

            ' Detail rows are found through their master's TIC_SLNO, so they must be deleted while
            ' the master rows still exist.
            Query = " delete from TALLYINTERFACEDETL where TIC_SLNO IN (Select TIC_SLNO from TALLYINTERFACEMAST where  "
            ' Adding 1 to the end date and using "<" covers all of that day: with a posttodate of
            ' day 7, everything before day 8 00:00 is removed.
            Query = Query + " TIC_Module = ? and TID_VoucherDate>= to_date(?,'dd/MM/yyyy') and TID_VoucherDate< to_date(?,'dd/MM/yyyy') + 1)  "
            dbCmd.Parameters.AddWithValue("Type", If(Type, ""))
            dbCmd.Parameters.AddWithValue("postdate", If(postdate, ""))
            dbCmd.Parameters.AddWithValue("posttodate", If(posttodate, ""))
            dbCmd.CommandText = Query
            dbCmd.ExecuteNonQuery()
            Query = " delete from TALLYINTERFACEMAST  where  TIC_Module = ? and TID_VoucherDate>=to_date(?,'dd/MM/yyyy') and TID_VoucherDate< to_date(?,'dd/MM/yyyy') + 1 "
            ' The second statement has its own three placeholders, so the parameters are cleared
            ' and bound again in the same order.
            dbCmd.Parameters.Clear()
            dbCmd.Parameters.AddWithValue("Type", If(Type, ""))
            dbCmd.Parameters.AddWithValue("postdate", If(postdate, ""))
            dbCmd.Parameters.AddWithValue("posttodate", If(posttodate, ""))
            dbCmd.CommandText = Query
            dbCmd.ExecuteNonQuery()
            Trans.Commit()
            Return True
        Catch ex As Exception

            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCmd.Dispose()
            cnX.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetProcedureFAPosting, but calls PROC_TallyPOST with a company name as the
    ''' fifth argument, and also returns "True" or the exception message.
    ''' </summary>
    Function GetProcedureTallyIntegration(Type As String, mhcode As String, postdate As String, usercode As String, companyname As String) As String
        Dim appSett As New AppSettings
        Dim cnX As New OleDb.OleDbConnection
        Dim dbCmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim Trans As OleDb.OleDbTransaction
        Dim result As String
        Dim Res As String
        Try
            cnX.ConnectionString = appSett.GetConnectionString
            cnX.Open()
            dbCmd.Connection = cnX
            Trans = cnX.BeginTransaction
            dbCmd.Transaction = Trans

            Query = " declare"
            Query = Query & "  ErrorMessage VARCHAR(200);"
            Query = Query & "BEGIN "
            Query = Query & "  PROC_TallyPOST (?,?,to_date(?,'dd/MM/yyyy'),?,?,Errormessage) ; "
            dbCmd.Parameters.AddWithValue("Type", If(Type, ""))
            dbCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            dbCmd.Parameters.AddWithValue("postdate", If(postdate, ""))
            dbCmd.Parameters.AddWithValue("usercode", If(usercode, ""))
            dbCmd.Parameters.AddWithValue("companyname", If(companyname, ""))
            Query = Query & " commit;"
            Query = Query & "  end;"
            dbCmd.CommandText = Query
            result = dbCmd.ExecuteNonQuery()
            Trans.Commit()
            cnX.Close()
            Res = "True"
            Return Res
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ex.Message

        Finally
            dbCmd.Dispose()
            cnX.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sums TIN_AMOUNT over the detail lines of one amount type ('Debit' or 'Credit', as used in
    ''' the DECODEs above) for a module, head-office code and inclusive day range. Calling it once
    ''' per type gives the two totals to compare.
    ''' </summary>
    Function GetTallyInterfaceTotalAmt(ByVal DebitCreditType As String, ByVal dFromDate As DateTime, ByVal dToDate As DateTime, ByVal xXmlType As String, ByVal MhCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim connOle As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim oTable As New DataTable
        Dim oDbFn As New ClassDbFunctions
        Try

            connOle.ConnectionString = appSett.GetConnectionString
            connOle.Open()
            cmd.Connection = connOle
            ' With SUM and no GROUP BY the result is always one row. TotalAmount is DBNull when no
            ' line matches, not zero.
            Query = "Select  Sum(TALLYINTERFACEDETL.TIN_AMOUNT) TotalAmount From TALLYINTERFACEMAST,TALLYINTERFACEDETL  "
            Query = Query & "    WHERE  TALLYINTERFACEDETL.TIC_AMOUNTTYPE =?"
            cmd.Parameters.AddWithValue("DebitCreditType", If(DebitCreditType, ""))
            Query = Query & "  AND TALLYINTERFACEMAST.TIC_SLNO=TALLYINTERFACEDETL.TIC_SLNO"
            Query = Query & "  AND TALLYINTERFACEMAST.TIC_MODULE =? AND TALLYINTERFACEMAST.MH_CODE= ? "
            cmd.Parameters.AddWithValue("xXmlType", If(xXmlType, ""))
            cmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))
            Query = Query & "  AND   TALLYINTERFACEMAST.TID_VOUCHERDATE  >=TO_DATE('" & oDbFn.GetDateString(dFromDate, "dd/MM/yyyy") & " 00:00:00', "
            Query = Query & "  'dd/MM/yyyy HH24:MI:SS') "
            Query = Query & "  AND TALLYINTERFACEMAST.TID_VOUCHERDATE <=TO_DATE('" & oDbFn.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59', "
            Query = Query & "  'dd/MM/yyyy HH24:MI:SS') "
            Query = Query & "  ORDER  BY "
            ' The query is an aggregate, so ORDER BY can only use aggregate expressions; with a
            ' single row it does not change the result.
            Query = Query & "  MIN(TRUNC(TALLYINTERFACEMAST.TID_VOUCHERDATE)), "
            Query = Query & "  MIN(TALLYINTERFACEMAST.ITC_TRANSSLNO),MIN(TALLYINTERFACEDETL.TIC_AMOUNTTYPE) DESC"
            cmd.CommandText = Query
            Using reader = cmd.ExecuteReader()
                oTable.Load(reader)
            End Using
            connOle.Close()

            Return oTable
        Catch ex As Exception
            appSett.SaveTextToFile("FAInterfaceDAL ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connOle.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads tbl_dailyMonitoring rows for a head-office code, choosing the DDC_MODULE values that
    ''' belong to a post-type flag. The date argument does not enter the query.
    ''' </summary>
    Function GetTableMonitoring(ByVal dFromDate As DateTime, ByVal xXmlType As String, ByVal MhCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim connOle As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        Dim oTable As New DataTable
        Dim oDbFn As New ClassDbFunctions
        Try

            connOle.ConnectionString = appSett.GetConnectionString
            connOle.Open()
            cmd.Connection = connOle
            Query = "Select TO_CHAR(DDD_BILLDATE,'dd/mm/yyyy') DDD_BILLDATE,DDC_MODULE,DC_REASON,DDN_FIRSTAMT,DDN_SECONDAMT from  tbl_dailyMonitoring  where  "

            ' Each post-type flag maps to its own set of module codes, for example 'OPP' covers
            ' advances, OP bills, receipts and refund receipts.
            If xXmlType = "LBP" Then
                Query = Query & "   tbl_dailyMonitoring.DDC_MODULE IN ('BILL','BILLREF')"

            ElseIf xXmlType = "OPP" Then
                Query = Query & "   tbl_dailyMonitoring.DDC_MODULE IN ('ADVANCE','OPBILL','OPREC','OPREFREC')"

            ElseIf xXmlType = "IPP" Then
                Query = Query & "   tbl_dailyMonitoring.DDC_MODULE IN ('IPBILL','IP BILL')"

            ElseIf xXmlType = "PBP" Then
                Query = Query & "   tbl_dailyMonitoring.DDC_MODULE IN ('PHBILL','PHREF')"

            ElseIf xXmlType = "PUP" Then
                Query = Query & "   tbl_dailyMonitoring.DDC_MODULE IN ('PURS','PURSREF','PURSTAT')"

            ElseIf xXmlType = "CBP" Then
                Query = Query & "   tbl_dailyMonitoring.DDC_MODULE IN ('CColl')"

            End If


            ' The head-office filter is appended after whichever module list was chosen and is the
            ' only bound parameter.
            Query = Query & "   AND tbl_dailyMonitoring.MH_CODE= ? "
            cmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))

            cmd.CommandText = Query
            Using reader = cmd.ExecuteReader()
                oTable.Load(reader)
            End Using
            connOle.Close()

            Return oTable
        Catch ex As Exception
            appSett.SaveTextToFile("FAInterfaceDAL ; Method Name : " + Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connOle.Dispose()
        End Try
    End Function
End Class
