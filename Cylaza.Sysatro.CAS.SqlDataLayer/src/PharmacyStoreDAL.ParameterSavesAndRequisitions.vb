' Saves groups of store parameter settings, and lists and cancels store requisitions, against an
' Oracle-style database through OLE DB. Each save method opens its own connection and runs its
' UPDATE statements and an Applog audit insert inside one transaction. It commits only when every
' statement succeeds and rolls back on any exception. Values bind to positional "?" placeholders,
' so they must be added in the order the marks appear, and the shared parameter list is cleared
' between statements. The PSC_STREQFULL flag saved by the request-issue method decides whether
' GetCancellingRequisitions lists one store or the whole hospital.
Imports System.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.IO
Imports System.Net.Mail

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region " Utility Function "

    ''' <summary>
    ''' The function used to save IndentVsQuotation parameters
    ''' </summary>
    ''' <param name="storeParameter">The argument as StoreParameterDto variable passed to be save IndentVsQuotation</param>
    ''' <returns>Return true or false according to operation IndentVsQuotation saving</returns>
    ''' <remarks>This function update the store parameters to database</remarks>
    Public Function SaveIndentVsQuotationParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String) As Boolean

        ' AppSettings supplies both the connection string and the error-log writer used in the
        ' Catch block.
        Dim _appSetting As New AppSettings
        ' Starts as Nothing so the Catch block can tell whether a transaction was ever begun; if
        ' Open fails there is nothing to roll back.
        Dim _oleDbTransaction As OleDbTransaction = Nothing
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim CmdStr As String = ""

        Try
            _OleDbConnection.ConnectionString = _appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The parameter update and the audit insert share this transaction, so a failed audit
            ' insert also undoes the update.
            _oleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTransaction

            With storeParameter

                ' The WHERE clause is appended after the With block, and its store-code parameter
                ' is added last so that it lines up with the fifth "?".
                CmdStr = " " & _
                " UPDATE ""PSTPARAM"" SET ""PSN_POPENDDAYS"" = ?" & _
                ",""PSN_QUOTMANUFWISE"" = ?, ""PSN_INDENTPENDDAYS"" = ?," & _
                 " ""PSC_QUOTBASEDONOFFERITEM"" = ? "

                ' OLE DB ignores the "?" names and binds by position, so these four values must
                ' follow the column order of the SET list. Numeric day counts are sent as strings,
                ' and null text values become empty strings through If(x, "").
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_POPENDDAYS))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSN_QUOTMANUFWISE, ""))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_INDENTPENDDAYS))
                _OleDbCommand.Parameters.AddWithValue("?", If(.QuotationLinkingBasedOnOffer, ""))

            End With

            ' A store code that matches no row updates zero rows without error; the method still
            ' writes the audit row, commits and returns True.
            CmdStr += " WHERE ""ST_CODE"" = ?"
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            ' The same command is reused for the audit insert, so leftover parameters here would
            ' shift every placeholder of the next statement.
            _OleDbCommand.Parameters.Clear()

            'Insert Applog -Start
            CmdStr = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            ' Only seven of the sixteen columns take bound values. Module 'PS', both dates from
            ' Sysdate, type and reason 'Parameter Setting', action 'M' and three Nulls are
            ' literals in the text.
            CmdStr += "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            CmdStr += "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            CmdStr += "Values ('PS',Sysdate,Null,Sysdate,'" & "Parameter Setting" & "', "
            CmdStr += "Null, "
            CmdStr += "'M', "
            CmdStr += "?, "
            CmdStr += "Null, "
            CmdStr += "?, "
            CmdStr += "'" & "Parameter Setting" & "', "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?) "

            ' The seven values below fill, in order, Apc_After, Us_Code, Created_Us_Code,
            ' Apc_Mhcode, Apc_Machine, Apc_Osuser and Apc_Modulefrom. Apc_After records the
            ' parameter group and the store, as "IndentVsQuotation Parameter Store " followed by
            ' the store code.
            _OleDbCommand.Parameters.AddWithValue("?", "IndentVsQuotation Parameter Store " & stcode)
            ' Session values come from the current web request, so this method needs an
            ' HttpContext with session state; a missing session key is stored as an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", System.Environment.MachineName)
            _OleDbCommand.Parameters.AddWithValue("?", System.Environment.UserName)
            ' Apc_Modulefrom receives the executing assembly's version formatted with all four
            ' parts: major, minor, build and revision.
            _OleDbCommand.Parameters.AddWithValue("?", Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString(4))

            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            'Insert Applog -End

            _oleDbTransaction.Commit()
            ' The Finally block disposes the command and connection whether or not this Close is
            ' reached.
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' Rollback is skipped when the failure came before BeginTransaction, for example when
            ' Open throws.
            If _oleDbTransaction IsNot Nothing Then _oleDbTransaction.Rollback()
            ' The log line names the declaring type, the method and the request's RawUrl, so
            ' logging also relies on HttpContext.Current.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + _
                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' In this Boolean function the string "False" converts to False, so callers see the
            ' same result as any other failure.
            Return "False"
        Finally
            _OleDbCommand.Dispose() : _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The function used to save StoreRequestIssue parameters 
    ''' </summary>
    ''' <param name="storeParameter">The argument as StoreParameterDto variable passed to be save  StoreRequestIssue</param>
    ''' <returns>Return true or false according to operation  StoreRequestIssue saving</returns>
    ''' <remarks>This function update the store parameters to database</remarks>
    Public Function SaveStoreRequestIssueParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String, ByVal hocode As String) As Boolean

        Dim _appSetting As New AppSettings
        Dim _oleDbTransaction As OleDbTransaction = Nothing
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim CmdStr As String = ""
        Try
            _OleDbConnection.ConnectionString = _appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The three UPDATEs and the audit insert all run in this one transaction, so a failure
            ' in any of them leaves PSTPARAM, MULTIHOSPITAL and HOSPITAL unchanged.
            _oleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTransaction

            With storeParameter

                ' There are sixteen placeholders, fifteen SET columns and then ST_CODE in the
                ' WHERE clause, and the sixteen AddWithValue calls below follow that order.
                ' PSC_STREQFULL saved here is the flag GetCancellingRequisitions reads to decide
                ' whether its list covers only this store.
                CmdStr = "  UPDATE ""PSTPARAM"" SET ""ST_INTENT"" = ?" & _
                         ",""PSC_SHOWSTOREITEM"" = ?, " & _
                        "  ""PSC_STREQFULL"" = ?" & _
                         ",""PSC_OUTLET"" = ?, ""PSC_SIAMT"" = ?" & _
                         ",""PSC_DIRECTISS_ACKMNT"" = ?," & _
                         """PSC_DIRECTISSUE"" = ?," & _
                         "  ""PSN_PSTSHORTEXP"" = ?" & _
                         ",""PSN_PSTEXP"" = ?," & _
                         """PSC_FOOT_STORE"" = ?," & _
                         """PSC_EXCESSQTY"" = ?," & _
                         """PSC_BATCHSELECTION"" = ?, " & _
                         "   PSC_HIGHPRIORITYLIST = ?," &
                         "PSC_ISSUEDASLOGEDUSER = ?," &
                         "PSC_SR_APPRVLREQ = ? WHERE ""ST_CODE"" = ?"

                _OleDbCommand.Parameters.AddWithValue("?", If(.ST_INTENT, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_SHOWSTOREITEM, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_STREQFULL, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_OUTLET, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_SIAMT, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_DIRECTISS_ACKMNT, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_DIRECTISSUE, ""))
                ' Like the other numeric fields, the two expiry day counts go through CStr rather
                ' than the null-coalescing If.
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_PSTSHORTEXP))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_PSTEXP))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_FOOT_STORE, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_EXCESSQTY, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_BATCHSELECTION, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(.PSC_HIGHPRIORITYLIST, ""))
                ' PSC_ISSUEDASLOGEDUSER takes its value from the IssueByLoginUser property.
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.IssueByLoginUser))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSC_SR_APPRVLREQ))
                _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))

            End With
            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            _OleDbCommand.Parameters.Clear()

            With storeParameter
                ' This setting is stored per hospital in MULTIHOSPITAL, keyed by hocode rather
                ' than by the store code.
                CmdStr = "  UPDATE MULTIHOSPITAL SET MHC_STOCKADJ_PHYSICALQTY = ?" & _
                         " WHERE MH_CODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(.MHC_STOCKADJ_PHYSICALQTY, ""))
                ' hocode is trimmed before binding; a Nothing hocode throws here, which rolls back
                ' the PSTPARAM update already run.
                _OleDbCommand.Parameters.AddWithValue("?", hocode.Trim)
            End With
            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            _OleDbCommand.Parameters.Clear()

            ' HOSPITAL is keyed by the same trimmed hocode, so one hocode value drives both
            ' hospital-level updates.
            CmdStr = "UPDATE HOSPITAL SET HOC_STOCKADJVALUE = ? WHERE HO_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", CStr(storeParameter.HOC_STOCKADJVAL))
            _OleDbCommand.Parameters.AddWithValue("?", hocode.Trim)
            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            _OleDbCommand.Parameters.Clear()

            'Insert Applog -Start
            CmdStr = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            CmdStr += "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            CmdStr += "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            CmdStr += "Values ('PS',Sysdate,Null,Sysdate,'" & "Parameter Setting" & "', "
            CmdStr += "Null, "
            CmdStr += "'M', "
            CmdStr += "?, "
            CmdStr += "Null, "
            CmdStr += "?, "
            CmdStr += "'" & "Parameter Setting" & "', "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?) "

            ' The audit text names only the StoreRequestIssue group and the store, not the two
            ' hospital-level changes made above.
            _OleDbCommand.Parameters.AddWithValue("?", "StoreRequestIssue Parameter Store " & stcode)
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", System.Environment.MachineName)
            _OleDbCommand.Parameters.AddWithValue("?", System.Environment.UserName)
            _OleDbCommand.Parameters.AddWithValue("?", Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString(4))

            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            'Insert Applog -End

            _oleDbTransaction.Commit()
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' Undoes whichever of the three updates had already run before the exception.
            If _oleDbTransaction IsNot Nothing Then _oleDbTransaction.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + _
                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            _OleDbCommand.Dispose() : _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The function used to save ReorderLevel parameters
    ''' </summary>
    ''' <param name="storeParameter">The argument as StoreParameterDto variable passed to be save ReorderLevel</param>
    ''' <returns>Return true or false according to operation ReorderLevelsaving</returns>
    ''' <remarks>This function update the store parameters to database</remarks>
    Public Function SaveReorderLevelParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String) As Boolean

        Dim _appSetting As New AppSettings
        Dim _oleDbTransaction As OleDbTransaction = Nothing
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim CmdStr As String = ""

        Try
            _OleDbConnection.ConnectionString = _appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The reorder update and its audit insert share this transaction.
            _oleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTransaction

            With storeParameter

                ' Five day thresholds and then the store code make six placeholders, bound in the
                ' same order as the AddWithValue calls below.
                CmdStr = "  UPDATE PSTPARAM SET PSN_MIN_DAYS = ?,PSN_MAX_DAYS = ?" & _
                    ",PSN_REMIN_DAYS = ?,PSN_REMED_DAYS = ?, " & _
                    "   PSN_REMAX_DAYS = ? WHERE ""ST_CODE"" = ?"

                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_MIN_DAYS))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_MAX_DAYS))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_REMIN_DAYS))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_REMED_DAYS))
                _OleDbCommand.Parameters.AddWithValue("?", CStr(.PSN_REMAX_DAYS))
                _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))

            End With
            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            _OleDbCommand.Parameters.Clear()

            'Insert Applog -Start
            CmdStr = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            CmdStr += "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            CmdStr += "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            CmdStr += "Values ('PS',Sysdate,Null,Sysdate,'" & "Parameter Setting" & "', "
            CmdStr += "Null, "
            CmdStr += "'M', "
            CmdStr += "?, "
            CmdStr += "Null, "
            CmdStr += "?, "
            CmdStr += "'" & "Parameter Setting" & "', "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?, "
            CmdStr += "?) "

            ' The audit text identifies the ReorderLevel group and the store; the other audit
            ' values are the same session, machine, user and version fields as in the other saves.
            _OleDbCommand.Parameters.AddWithValue("?", "ReorderLevel Parameter Store " & stcode)
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            _OleDbCommand.Parameters.AddWithValue("?", System.Environment.MachineName)
            _OleDbCommand.Parameters.AddWithValue("?", System.Environment.UserName)
            _OleDbCommand.Parameters.AddWithValue("?", Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString(4))

            _OleDbCommand.CommandText = CmdStr
            _OleDbCommand.ExecuteNonQuery()
            'Insert Applog -End

            _oleDbTransaction.Commit()
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' Rolls back the reorder update if the audit insert or the update itself failed.
            If _oleDbTransaction IsNot Nothing Then _oleDbTransaction.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + _
                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            _OleDbCommand.Dispose() : _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists requisitions in hospital mhcode that can still be cancelled. A row qualifies when it
    ''' is not yet cancelled, has SRC_reqto 'S', falls between fdate and tdate, and has at least one
    ''' detail line with zero supplied quantity. fdate and tdate must be day/month/year text because
    ''' they are joined with a time and parsed by to_date. Returns an empty table when nothing
    ''' matches and Nothing when any step throws.
    ''' </summary>
    Public Function GetCancellingRequisitions(ByVal stcode As String, ByVal mhcode As String, Optional ByVal fdate As String = "", Optional ByVal tdate As String = "", Optional ByVal oucode As String = "") As DataTable
        Dim CmdStr As String = ""
        Dim dt As New DataTable
        Try
            ' Uses the class-level connection and command fields instead of locals, and disposes
            ' both in the Finally block.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' psc_streqfull sets the scope. "N" limits the list to this store, while any other
            ' value, or no PSTPARAM row, lists every store in the hospital. A NULL value reads
            ' as an empty string and also lists every store.
            CmdStr = "  select psc_streqfull from pstparam WHERE st_code = ?"
            ' Clears any parameters left on the shared command before the first query binds the
            ' store code.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            _OleDbCommand.CommandText = CmdStr

            Dim streqfl As String = Convert.ToString(_OleDbCommand.ExecuteScalar)
            _OleDbCommand.Parameters.Clear()

            CmdStr = "   SELECT STRMEDMAST.OU_CODE, "
            CmdStr += "          STRMEDMAST.SRD_DATE, "
            CmdStr += "         STRMEDMAST.SR_NO, "
            CmdStr += "         STRMEDMAST.SRC_SLNO, "
            CmdStr += "         STRMEDMAST.SRC_REQUEST, "
            ' ch and remark come back as constant empty columns.
            CmdStr += "         '' ch, "
            CmdStr += "         OUTLET.OUC_DESC, "
            CmdStr += "         MULTIHOSPITAL.MHC_DESC, "
            ' Secdate is the latest IAD_DATE among this requisition's intentauth rows with type
            ' 'G' and a status of 'N' or NULL; it is NULL when no such row exists.
            CmdStr += "         (SELECT MAX (intentauth.IAD_DATE) "
            CmdStr += "            FROM intentauth "
            CmdStr += "           WHERE     intentauth.SRC_SLNO = STRMEDMAST.SRC_SLNO "
            CmdStr += "                 AND intentauth.IAC_TYPE = 'G' "
            CmdStr += "                 AND NVL (intentauth.IAC_STATUS, 'N') = 'N') "
            CmdStr += "            Secdate, "
            ' A NULL priority is reported as 'L'.
            CmdStr += "         NVL (SRD_PRIORITY, 'L') SRD_PRIORITY, "
            CmdStr += "         '' remark "
            CmdStr += "    FROM STRMEDMAST, OUTLET,MULTIHOSPITAL "
            CmdStr += "   WHERE     OUTLET.OU_CODE = STRMEDMAST.OU_CODE "
            CmdStr += "    AND OUTLET.OUC_MHCODE = MULTIHOSPITAL.MH_CODE "
            CmdStr += "    AND STRMEDMAST.SRC_MHCODE = MULTIHOSPITAL.MH_CODE "
            ' NVL makes a NULL SRC_CANCEL count as not cancelled, so only rows marked with a value
            ' other than 'N' drop out.
            CmdStr += "         AND NVL (STRMEDMAST.SRC_CANCEL, 'N') = 'N' "
            CmdStr += "         AND STRMEDMAST.SRC_reqto = 'S' "
            CmdStr += "                 AND  multihospital.MH_CODE = ? "
            ' Each parameter is added right after the clause that holds its "?", so positional
            ' binding stays correct whether or not the optional store and outlet filters are
            ' appended.
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))

            If streqfl = "N" Then
                CmdStr += " AND STRMEDMAST.ST_CODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            End If

            ' The IN subquery keeps a requisition when any one of its detail lines has srn_supqty
            ' = 0, even if other lines have stock supplied.
            CmdStr += "  AND strmedmast.SRC_SLNO IN (SELECT src_slno "
            CmdStr += "                                       FROM strmeddetl "
            CmdStr += "                                      WHERE srn_supqty = 0) "
            ' The range covers whole days, from 00:00:00 on fdate through 23:59:59 on tdate, so a
            ' requisition dated late on tdate is still included.
            CmdStr += "  AND  STRMEDMAST.SRD_DATE between to_date(? || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            _OleDbCommand.Parameters.AddWithValue("?", If(fdate, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(tdate, ""))

            ' Trim and Len treat Nothing as an empty string, so a missing or blank oucode skips
            ' the outlet filter without error.
            If Len(Trim(oucode)) > 0 Then
                CmdStr += "  AND  OUTLET.OU_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", oucode)
            End If

            CmdStr += "ORDER BY OUTLET.OUC_DESC, STRMEDMAST.SR_NO "

            _OleDbCommand.CommandText = CmdStr

            Using dr As OleDbDataReader =
            _OleDbCommand.ExecuteReader()
                ' DataTable.Load reads every row before Using closes the reader.
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + _
                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                    ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, rather than an empty table, signals failure, so callers must check for it.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels one requisition, identified by srcSlNo and srNo, by setting STRMEDMAST.SRC_CANCEL to
    ''' 'Y' with the given reason, but only when nothing has been supplied against it. For example,
    ''' detail lines with supplied quantities 0 and 0 sum to 0 and the cancel goes ahead. A line
    ''' with 5 makes the sum 5, and the method returns False with nothing changed. The audit row
    ''' comes from the caller's ApplogDto and is written only when the update touched a row.
    ''' </summary>
    Public Function UpdateRequisition(ByVal srcSlNo As String, ByVal srNo As String, ByVal reason As String, ByVal _ApplogDTO As ApplogDto) As Boolean


        Dim _AppSetting As New AppSettings
        Dim objdb As ClassDbFunctions = New ClassDbFunctions

        Dim ocmd As OleDbCommand
        Dim oCon As OleDbConnection
        Dim CmdStr As String = ""
        Dim nSAQty As Object
        Dim nSupQty As Integer = 0
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        oCon = New OleDbConnection
        ocmd = New OleDbCommand
        Try

            oCon.ConnectionString = _AppSetting.GetConnectionString()

            oCon.Open()
            ocmd.Connection = oCon
            _OleDbTransaction = oCon.BeginTransaction()

            ocmd.Transaction = _OleDbTransaction

            ' NVL turns the SUM over no detail rows into 0, so a requisition without details
            ' counts as unsupplied.
            CmdStr = "select  nvl(sum(STRMEDDETL.SRN_SUPQTY),0) from STRMEDDETL "
            CmdStr = CmdStr & " WHERE STRMEDDETL.SRC_SLNO = ? AND STRMEDDETL.SR_NO = ?"
            ocmd.Parameters.AddWithValue("?", If(srcSlNo, ""))
            ocmd.Parameters.AddWithValue("?", If(srNo, ""))
            ocmd.CommandText = CmdStr
            nSAQty = ocmd.ExecuteScalar()
            ocmd.Parameters.Clear()
            ' nSAQty is an Object holding the scalar, so this comparison is late-bound; a sum of 0
            ' or less allows cancellation.
            If nSAQty <= 0 Then

                CmdStr = "UPDATE STRMEDMAST "
                CmdStr += "SET SRC_CANCEL = 'Y' , SRC_REASONFORDEL = ? "
                CmdStr = CmdStr & "WHERE SRC_SLNO = ? AND SR_NO = ?"
                ocmd.Parameters.AddWithValue("?", If(reason, ""))
                ocmd.Parameters.AddWithValue("?", If(srcSlNo, ""))
                ocmd.Parameters.AddWithValue("?", If(srNo, ""))

                ocmd.CommandText = CmdStr
                ' nSupQty receives the number of STRMEDMAST rows updated, not a quantity.
                nSupQty = ocmd.ExecuteNonQuery()
                ocmd.Parameters.Clear()
                ' When no master row matches, no audit row is written, yet the transaction still
                ' commits and True is returned.
                If nSupQty > 0 Then

                    With _ApplogDTO
                        ' Eight placeholders take module, type, before, action, after, user,
                        ' hospital code and reason, bound in that order; APD_DATE comes from
                        ' SYSDATE. Null DTO fields are stored as empty strings.
                        CmdStr = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE ,  APC_TYPE ,  "
                        CmdStr += "APC_BEFORE , APC_ACTION , APC_AFTER , US_CODE , "
                        CmdStr += "APC_MHCODE,APC_REASON) VALUES ( ? , SYSDATE ,  "
                        CmdStr += "?, ? , ? , ? ,  "
                        CmdStr += "? , ?, ?)  "

                        ocmd.Parameters.AddWithValue("?", If(.APC_MODULE, ""))
                        ocmd.Parameters.AddWithValue("?", If(.APC_TYPE, ""))
                        ocmd.Parameters.AddWithValue("?", If(.APC_BEFORE, ""))
                        ocmd.Parameters.AddWithValue("?", If(.APC_ACTION, ""))
                        ocmd.Parameters.AddWithValue("?", If(.APC_AFTER, ""))
                        ocmd.Parameters.AddWithValue("?", If(.US_CODE, ""))
                        ocmd.Parameters.AddWithValue("?", If(.apc_mhcode, ""))
                        ocmd.Parameters.AddWithValue("?", If(.APC_REASON, ""))

                        ocmd.CommandText = CmdStr
                        ocmd.ExecuteNonQuery()
                    End With

                End If
                _OleDbTransaction.Commit()
                oCon.Close()

                Return True
            Else
                ' A requisition with stock already supplied leaves here with False after only the
                ' read query; the Finally block still disposes the command and connection.
                Return False
            End If

        Catch ex As Exception

            ' Rolls back both the cancel and the audit insert if either of them fails.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + _
                        System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                        ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + _
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose() : oCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads psn_min, psn_med and psn_max for the store held in session key "StoreCounter", with
    ''' NVL turning NULLs into 0. A store without a PSTPARAM row gives an empty table. A missing
    ''' session value makes ToString throw, which is logged, and the method returns Nothing.
    ''' </summary>
    Public Function GetStoreParameters() As DataTable
        Dim objAppSetting As New AppSettings
        Dim dt As DataTable
        ' These locals share names with the class fields used by GetCancellingRequisitions and
        ' shadow them, so this method opens and disposes its own connection and command.
        Dim _sqlCon As New oleDbConnection
        Dim _OleDbCommand As New oleDbCommand()
        Dim cmdstr As String = ""
        dt = New DataTable
        Try
            _sqlCon.ConnectionString = objAppSetting.GetConnectionString
            _sqlCon.Open()


            _OleDbCommand.Connection = _sqlCon

            cmdstr = " select NVL(psn_min,0) psn_min, NVL(psn_med,0) psn_med, NVL(psn_max,0) psn_max from pstparam where PSTPARAM.ST_CODE = ?"
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("StoreCounter").ToString())

            _OleDbCommand.CommandText = cmdstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + _
                                         ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + _
                                         System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose() : _sqlCon.Dispose()
        End Try
    End Function

#End Region

End Class
