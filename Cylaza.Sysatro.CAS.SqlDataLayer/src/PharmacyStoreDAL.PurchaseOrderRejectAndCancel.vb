' Data access for purchase orders and pharmacy stock over OLE DB, using Oracle SQL features
' (SYSDATE, to_date, ROWNUM, (+) outer joins, DUAL). The reject and cancel methods each open their
' own connection and transaction. They flag the purchase-order rows, then insert an audit row into
' APPLOG, and commit both together or roll back and return False. The three lookup methods reuse
' the class-level _sqlCon, _appSetting and _OleDbCommand, run one query each, and dispose that
' command and connection in Finally. Errors go to SaveTextToFile and come back as False or Nothing
' rather than being rethrown; session values and the request URL come from HttpContext.Current.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreBusinessLayer
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class PharmacyStoreDAL


#Region " RejectPurchaseOrder  Cancel Request Cancellation Approve "

    ''' <summary>
    ''' Marks the order whose serial is POSlno as both rejected and cancelled, recording the session
    ''' user as approver and Remark as the approval remark. It then logs a 'REJECT PURCHASE ORDER'
    ''' row with action 'R'. True is returned only after the transaction commits.
    ''' </summary>
    Public Function RejectPurchaseOrder(ByVal POSlno As String, ByVal Remark As String,
                                        ByVal POno As String, ByVal POname As String,
                                        ByVal POtype As String, ByVal POamt As String,
                                        ByVal POexp As String, ByVal POdate As Date,
                                        ByVal usercode As String) As Boolean

        Dim appSettings As New AppSettings
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached before
        ' trying to roll back.
        Dim sqlTransaction As OleDbTransaction = Nothing
        Dim sqlCmd As New OleDbCommand()


        Dim sqlCon As New OleDbConnection()
        Dim StrSql As String = ""
        Dim Roll As Integer = 0
        Dim Cnt As Integer
        Dim Exp As Integer
        Try

            Cnt = 0
            Exp = 0
            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            ' The UPDATE and the APPLOG insert share this transaction, so a failing log insert
            ' also undoes the reject flags.
            sqlTransaction = sqlCon.BeginTransaction()
            sqlCmd.Transaction = sqlTransaction
            StrSql = " UPDATE pordmast "
            ' OLE DB binds '?' placeholders by position, not by name, so parameters must be added
            ' in this order: approver, remark, serial number.
            StrSql += "   SET PO_APPR_USR = ? " & _
                      ",POC_APPREMARK=?," & _
                      "POC_REJECTED='Y', " & _
                      "POC_CANCEL='Y' "
            StrSql += " WHERE poc_slno = ? "
            sqlCmd.CommandText = StrSql
            sqlCmd.Parameters.Clear()
            ' The approver comes from the session's UserCode, not from the usercode argument;
            ' Convert.ToString turns a missing session entry into an empty string.
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = Convert.ToString(System.Web.HttpContext.Current.Session("UserCode"))
            Dim oledbparam17 As OleDbParameter = New OleDb.OleDbParameter("?", OleDbType.VarChar)
            ' If Remark is Nothing, Trim throws, and the Catch rolls back and returns False.
            oledbparam17.Value = Remark.Trim()
            sqlCmd.Parameters.Add(oledbparam17)
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = POSlno.Trim()
            ' The affected-row count is not checked, so a serial that matches no row still
            ' produces a log entry and a True result.
            sqlCmd.ExecuteNonQuery()

            StrSql = " INSERT INTO APPLOG (APC_MODULE, "
            StrSql += "                    APD_DATE, "
            StrSql += "                    APC_DOCNO, "
            StrSql += "                    APD_DOCDATE, "
            StrSql += "                    APC_TYPE, "
            StrSql += "                    APC_BEFORE, "
            StrSql += "                    APC_ACTION, "
            StrSql += "                    APC_AFTER, "
            StrSql += "                    US_CODE, "
            StrSql += "                    APC_REASON, "
            StrSql += "                    APC_MHCODE, "
            StrSql += "                    CREATED_US_CODE) "
            StrSql += "     VALUES ( "
            StrSql += "               'PS', "
            StrSql += "               SYSDATE, "
            StrSql += "               ? ,"
            ' The document date is written into the SQL text with the dd/MM/yyyy pattern and
            ' parsed back by to_date with the same mask; both masks must stay identical or day and
            ' month would be read wrongly.
            StrSql += "             to_date('" & New ClassDbFunctions().GetDateString(POdate, "dd/MM/yyyy") & "','dd/MM/yyyy'),"
            StrSql += "               'REJECT PURCHASE ORDER', "
            StrSql += "               ?, "
            StrSql += "               'R', "
            StrSql += "                ?, "
            StrSql += "               ?,"
            StrSql += "               ?, "
            StrSql += "               ?, "
            StrSql += "               ?) "
            sqlCmd.CommandText = StrSql
            sqlCmd.Parameters.Clear()
            ' Seven placeholders follow in order: document number (the serial), before text, after
            ' text, US_CODE, reason, APC_MHCODE from session HoCode, and CREATED_US_CODE.
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = POSlno.Trim()
            ' Before and after text are built the same way, with single quotes removed only from
            ' the supplier name; e.g. POname "Abc's", POtype "L", POamt "100", POexp "X" gives
            ' "New Supplier : AbcsNew Type : L New Amount : 100New Expiary Date : X".
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = "New Supplier : " & POname.Replace("'", "") & "New Type : " & POtype & " New Amount : " & POamt & "New Expiary Date : " & POexp
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = "New Supplier : " & POname.Replace("'", "") & "New Type : " & POtype & " New Amount : " & POamt & "New Expiary Date : " & POexp
            ' If(x, "") replaces Nothing with an empty string, so the parameter value is never
            ' Nothing.
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = If(usercode, "")
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = If(Remark, "")
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = If(usercode, "")
            sqlCmd.ExecuteNonQuery()

            ' Committing only here means the flags and the log row become visible together or not
            ' at all.
            sqlTransaction.Commit()
            sqlCon.Close()
            Return True
        Catch tex As Exception
            ' A failure while opening the connection leaves the transaction Nothing, so there is
            ' nothing to roll back.
            If sqlTransaction IsNot Nothing Then
                If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            End If
            ' The logged message combines class and method names from reflection with the current
            ' request's RawUrl.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & tex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, tex, "", "")
            Return False
        Finally
            ' Finally runs on both the success and failure paths, so the command and connection
            ' are disposed either way.
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region " CancelPurchaseOrder "
    ''' <summary>
    ''' Sets POC_CANCEL on the master row and, when that update touched a row, on every PORDDETL row
    ''' with the same serial; then logs 'CANCEL PURCHASE ORDER' with action 'C' and Reason as
    ''' APC_REASON. Unlike the reject method, it leaves POC_REJECTED and the approver columns
    ''' unchanged.
    ''' </summary>
    Public Function CancelPurchaseOrder(ByVal POSlno As String, ByVal POno As String,
                                        ByVal POname As String,
                                        ByVal POtype As String, ByVal POamt As String,
                                        ByVal POexp As String, ByVal POdate As Date,
                                        ByVal usercode As String, ByVal Reason As String) As Boolean

        Dim appSettings As New AppSettings
        Dim sqlTransaction As OleDbTransaction = Nothing
        Dim sqlCmd As New OleDbCommand()


        Dim sqlCon As New OleDbConnection()
        Dim StrSql As String = ""
        Dim Roll As Integer = 0
        Dim Cnt As Integer
        Dim Exp As Integer
        Try
            Cnt = 0
            Exp = 0

            sqlCon.ConnectionString = appSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sqlTransaction = sqlCon.BeginTransaction()
            sqlCmd.Transaction = sqlTransaction

            StrSql = " UPDATE pordmast "
            StrSql += "   SET pordmast.POC_CANCEL='Y'"
            StrSql += " WHERE poc_slno = ? "
            sqlCmd.CommandText = StrSql
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = POSlno.Trim()
            ' Cnt holds the rows affected; a value of zero skips the detail update.
            Cnt = sqlCmd.ExecuteNonQuery()
            If Cnt > 0 Then
                ' Parameters are not cleared before this statement, so the serial-number parameter
                ' from the master update fills its single placeholder.
                StrSql = "update PORDDETL set  PORDDETL.POC_CANCEL='Y' "
                StrSql += " WHERE poc_slno = ? "
                sqlCmd.CommandText = StrSql
                sqlCmd.ExecuteNonQuery()

            End If


            ' The audit insert runs whether or not Cnt was zero, so an unknown serial still writes
            ' a log row and returns True.
            StrSql = " INSERT INTO APPLOG (APC_MODULE, "
            StrSql += "                    APD_DATE, "
            StrSql += "                    APC_DOCNO, "
            StrSql += "                    APD_DOCDATE, "
            StrSql += "                    APC_TYPE, "
            StrSql += "                    APC_BEFORE, "
            StrSql += "                    APC_ACTION, "
            StrSql += "                    APC_AFTER, "
            StrSql += "                    US_CODE, "
            StrSql += "                    APC_REASON, "
            StrSql += "                    APC_MHCODE, "
            StrSql += "                    CREATED_US_CODE) "
            StrSql += "     VALUES ( "
            StrSql += "               'PS', "
            StrSql += "               SYSDATE, "
            StrSql += "               ? ,"
            StrSql += "             to_date('" & New ClassDbFunctions().GetDateString(POdate, "dd/MM/yyyy") & "','dd/MM/yyyy'),"
            StrSql += "               'CANCEL PURCHASE ORDER', "
            StrSql += "               ?, "
            StrSql += "               'C', "
            StrSql += "                ?, "
            StrSql += "               ?,"
            StrSql += "               ?, "
            StrSql += "               ?, "
            StrSql += "               ?) "
            sqlCmd.CommandText = StrSql
            ' Same parameter order as the reject log, with Reason in place of Remark.
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = POSlno.Trim()
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = "New Supplier : " & POname.Replace("'", "") & "New Type : " & POtype & " New Amount : " & POamt & "New Expiary Date : " & POexp
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = "New Supplier : " & POname.Replace("'", "") & "New Type : " & POtype & " New Amount : " & POamt & "New Expiary Date : " & POexp
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = If(usercode, "")
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = If(Reason, "")
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))
            sqlCmd.Parameters.Add("?", OleDbType.VarChar).Value = If(usercode, "")
            sqlCmd.ExecuteNonQuery()

            ' One commit covers the master flag, the detail flags and the log row.
            sqlTransaction.Commit()
            sqlCon.Close()
            Return True
        Catch tex As Exception
            If sqlTransaction IsNot Nothing Then
                If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & tex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, tex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region " GetMedicineDetails "

    ''' <summary>
    ''' Searches for medicines that have positive stock in unit OuCode, are linked to store stcode
    ''' through both MEDSTORE and PSTMEDDETL, and contain Word in their description or alias
    ''' regardless of case. It returns one row per medicine with summed stock, ordered by
    ''' description and capped at 50 rows. No match gives an empty table; an error gives Nothing.
    ''' </summary>
    Public Function GetMedicineDetails(ByVal Word As String, ByVal stcode As String, ByVal OuCode As String) As DataTable


        Dim StrSql As String = ""
        Dim dt As DataTable
        dt = New DataTable

        Try

            ' The connection and command are class-level objects used by the other lookups too;
            ' Finally disposes them after this call.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            StrSql = "  SELECT MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS, "
            StrSql += "         MEDDESC.IT_CODE, "
            StrSql += "         MEDCATEGORY.MC_CODE, "
            StrSql += "         MEDCATEGORY.MCC_ALIAS, "
            StrSql += "         MEDCATEGORY.MCC_STOCKABLE, "
            ' SUM adds up the quantities of all matching stock rows for an item, and the GROUP BY
            ' collapses them to one row per medicine; two rows holding 4 and 6 give ITN_QTY 10.
            StrSql += "         SUM (PHAMEDSTOCK.ITN_QTY) ITN_QTY, "
            StrSql += "         MEDCATEGORY.MCC_BATCHRQD "
            StrSql += "    FROM MEDDESC, "
            StrSql += "         MEDCATEGORY, "
            StrSql += "         PHAMEDSTOCK, "
            StrSql += "         TAX, "
            StrSql += "         PSTMEDDETL, "
            StrSql += "         MEDSTORE "
            StrSql += "   WHERE     PHAMEDSTOCK.OU_CODE = ? "
            ' The Oracle (+) marks TAX as the optional side, so stock rows whose tax code has no
            ' TAX row are still returned.
            StrSql += "         AND (PHAMEDSTOCK.TX_CODE = TAX.TX_CODE(+)) "
            StrSql += "         AND PHAMEDSTOCK.ITN_QTY > 0 "
            StrSql += "         AND MEDDESC.IT_CODE = PHAMEDSTOCK.IT_CODE "
            StrSql += "         AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            StrSql += "         AND PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE "
            StrSql += "         AND MEDSTORE.IT_CODE = MEDDESC.IT_CODE "
            StrSql += "         AND MEDSTORE.ST_CODE = ? "
            StrSql += "         AND PSTMEDDETL.ST_CODE = ? "
            StrSql += "         AND PSTMEDDETL.ST_CODE = ? "
            StrSql += "         AND (UPPER(ITC_DESC) LIKE ? OR UPPER(ITC_ALIAS) LIKE ?) "
            StrSql += " GROUP BY MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS, "
            StrSql += "         MEDDESC.IT_CODE, "
            StrSql += "         MEDCATEGORY.MC_CODE, "
            StrSql += "         MEDCATEGORY.MCC_ALIAS, "
            StrSql += "         MEDCATEGORY.MCC_STOCKABLE, "
            StrSql += "         MEDCATEGORY.MCC_BATCHRQD "
            StrSql += "ORDER BY MEDDESC.ITC_DESC ASC "
            ' ROWNUM is applied in an outer query after the inner ORDER BY, so the 50 rows kept
            ' are the first 50 by description; filtering on ROWNUM inside would cut rows before
            ' sorting.
            StrSql = "SELECT * FROM (" & StrSql & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = StrSql
            _OleDbCommand.Parameters.Clear()
            ' Six positional parameters, in order: OuCode, stcode for MEDSTORE, stcode twice for
            ' PSTMEDDETL, then the pattern for description and for alias.
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(OuCode, "")
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(stcode, "")
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(stcode, "")
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(stcode, "")
            ' Word is uppercased to match UPPER(column) and wrapped in % for a contains match, so
            ' "cal" becomes "%CAL%". Any % or _ typed by the user also acts as a wildcard, and a
            ' Nothing Word throws and returns Nothing.
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = "%" & Word.ToUpper() & "%"
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = "%" & Word.ToUpper() & "%"

            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ' Load builds the table's columns from the reader's schema, so callers see the
                ' aliased names such as ITN_QTY.
                dt.Load(reader)

            End Using

            Return dt
        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region

#Region " GetMedicineBatchDetails "

    ''' <summary>
    ''' Lists the positive-stock batches of item ItCode in unit OuCode whose batch number contains
    ''' Word. Rows are ordered by earliest expiry and then batch number, capped at 50, and carry the
    ''' tax sale percentage and the category's batch-required flag.
    ''' </summary>
    Public Function GetMedicineBatchDetails(ByVal Word As String, ByVal OuCode As String, ByVal ItCode As String) As DataTable


        Dim StrSql As String = ""

        Dim dt As DataTable
        dt = New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            StrSql = "   SELECT PHAMEDSTOCK.ITC_BATCHNO, "
            StrSql += "         PHAMEDSTOCK.ITD_EXPDATE, "
            StrSql += "         PHAMEDSTOCK.ITC_MRPTYPE, "
            StrSql += "         PHAMEDSTOCK.ITN_MRP, "
            StrSql += "         PHAMEDSTOCK.ITN_STRIP, "
            StrSql += "         PHAMEDSTOCK.ITN_PACK, "
            StrSql += "         PHAMEDSTOCK.TX_CODE, "
            StrSql += "         TAX.TXN_SALPER, "
            StrSql += "         PHAMEDSTOCK.ITC_DOCNO, "
            StrSql += "         PHAMEDSTOCK.ITD_DOCDT, "
            StrSql += "         PHAMEDSTOCK.ITC_DOCTYPE, "
            StrSql += "         PHAMEDSTOCK.ITC_SLNO, "
            StrSql += "         PHAMEDSTOCK.ITN_PRATE, "
            StrSql += "         PHAMEDSTOCK.ITC_PURTYPE, "
            StrSql += "         PHAMEDSTOCK.SU_CODE, "
            StrSql += "         PHAMEDSTOCK.IT_CODE, "
            StrSql += "         PHAMEDSTOCK.OU_CODE, "
            StrSql += "         PHAMEDSTOCK.ITN_LOOSE, "
            StrSql += "        PHAMEDSTOCK.ITN_QTY ITN_QTY, "
            StrSql += "         PHAMEDSTOCK.PDN_BARCODE, "
            ' NVL makes a missing batch-required flag read as 'Y'.
            StrSql += "         NVL(medcategory.mcc_batchrqd,'Y') mcc_batchrqd "
            StrSql += "    FROM PHAMEDSTOCK, TAX ,meddesc,medcategory"
            StrSql += "   WHERE     PHAMEDSTOCK.OU_CODE = ? "
            StrSql += "         AND PHAMEDSTOCK.IT_CODE = ? "
            ' Outer join, so batches whose tax code has no TAX row still appear, with TXN_SALPER
            ' null.
            StrSql += "         AND (PHAMEDSTOCK.TX_CODE = TAX.TX_CODE(+)) "
            StrSql += "         AND PHAMEDSTOCK.ITN_QTY > 0 "
            StrSql += "        AND meddesc.it_code             = phamedstock.it_code "
            StrSql += "         AND medcategory.mc_code         = meddesc.mc_code"
            StrSql += "         AND (UPPER(PHAMEDSTOCK.ITC_BATCHNO) LIKE ?)  "
            StrSql += " ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC, PHAMEDSTOCK.ITC_BATCHNO ASC "
            ' The ROWNUM wrap keeps the 50 earliest-expiring batches after sorting.
            StrSql = "SELECT * FROM (" & StrSql & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = StrSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(OuCode, "")
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(ItCode, "")
            ' Unlike GetMedicineDetails, Word is trimmed first. An empty or blank Word gives "%%",
            ' which matches every non-null batch number.
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = "%" & Word.Trim().ToUpper() & "%"

            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)

            End Using

            Return dt
        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region

#Region " GetStoreRetNumber "

    ''' <summary>
    ''' Asks the database function GEN_STRET_NO for a value for store StCode by selecting it from
    ''' DUAL, and returns it as a string; an error returns Nothing.
    ''' </summary>
    Public Function GetStoreRetNumber(ByVal StCode As String) As String


        Dim StrSql As String = ""

        Dim dt As DataTable
        dt = New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            StrSql = " SELECT GEN_STRET_NO(?) FROM DUAL"

            _OleDbCommand.CommandText = StrSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(StCode, "")
            ' ExecuteScalar returns the first column of the first row. The Finally block still
            ' disposes the shared command and connection after this Return value is computed.
            Return CStr(_OleDbCommand.ExecuteScalar())

        Catch exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region

End Class
