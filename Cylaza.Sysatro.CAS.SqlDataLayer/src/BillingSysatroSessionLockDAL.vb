' Reads record-lock entries for billing screens from an Oracle database through OleDb, and deletes
' them on request. Each method opens its own connection from AppSettings, runs one statement, and
' closes the connection again. Every SELECT renames its columns to one shared set of names
' (opn_orasid, opn_oraSERIAL, OPC_MACHINE, CLOSED_US_CODE, VSC_SLNOUNIQ, trc_screen and the rest),
' so callers can treat rows from different cases alike. KillSession takes the screen, key, sid and
' serial of such a row and removes the matching transblcklog entry inside a transaction.
' getVSesion reports the database session of its own connection. Each method catches exceptions,
' logs them through AppSettings.SaveTextToFile, and returns Nothing or False.
Imports System.Data.OleDb
Public Class BillingSysatroSessionLockDAL

    ''' <summary>
    ''' Every method in this class sets this from AppSettings.GetClinicalUser before it opens its
    ''' connection.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Lists completed, unbilled doctor visits for one mhcode that still carry a session id. The
    ''' rows come from visit_doctors joined to visitkey rather than from transblcklog. Returns an
    ''' empty table when nothing matches and Nothing when an error was logged.
    ''' </summary>
    Public Function case1fetchdata(ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            ' docalias and uscalias come from scalar subqueries on doctor and users, and each
            ' subquery must yield at most one row. OP_NO, trc_screen and TRC_WEBSESSIONID are
            ' empty literals so that the column set matches the transblcklog queries.
            sQuery += "SELECT opn_orasid, "
            sQuery += "  opn_oraSERIAL, "
            sQuery += "  OPC_MACHINE, "
            sQuery += "  OPC_OSUSER, "
            sQuery += "  CLOSED_US_CODE, "
            sQuery += "  (SELECT DOC_NAME FROM doctor WHERE do_code=visit_doctors.do_code "
            sQuery += "  ) docalias, "
            sQuery += "  (SELECT usc_alias FROM users WHERE us_code=visit_doctors.CLOSED_US_CODE "
            sQuery += "  ) uscalias, "
            sQuery += "  do_code, "
            sQuery += "  VSC_SLNOUNIQ, "
            sQuery += "  ops_processdt,'' OP_NO, "
            sQuery += "  pt_no, "
            sQuery += "  '' trc_screen ,'' TRC_WEBSESSIONID "
            sQuery += "FROM visit_doctors, "
            sQuery += "  visitkey "
            sQuery += "WHERE VSC_SLNOUNIQ          = visitkey.VSC_SLNO "
            ' NVL counts a null bill status as 'N', so visits never billed are included along with
            ' explicit 'N'. opn_orasid > 0 keeps only visits with a recorded session id, and a
            ' null sid fails this test as well.
            sQuery += "AND NVL(VSC_BILLSTATUS,'N') ='N' "
            sQuery += "AND OPC_VISITCOMPLETION     ='Y' "
            sQuery += "AND opn_orasid              > 0 and  visit_doctors.DOC_MHCODE = ?"
            ' OleDb binds '?' markers by position and ignores the parameter name. If replaces
            ' Nothing with an empty string, so the marker always receives a value.
            oCMD.Parameters.AddWithValue("?", If(mhcode, ""))

            oCMD.CommandText = sQuery
            ' DataTable.Load consumes the whole reader before Using disposes it, so the table
            ' stays usable after the connection closes.
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' The log text combines the class and method names, the exception message and the
            ' RawUrl of the current HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (failure, already logged) apart from an empty DataTable
            ' (no matching rows).
            Return Nothing
        Finally
            ' Runs on every path, including the returns inside Try and Catch, so command and
            ' connection are released even when Open or the query throws.
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists transblcklog locks of module 'BL' on screen 'BLED' for one MH_CODE, joined to billmast
    ''' so that only locks on existing bills appear. Columns are renamed to the visit-query names.
    ''' For example, TRN_ORASID becomes opn_orasid and bmc_slno becomes VSC_SLNOUNIQ, which are the
    ''' values KillSession matches through orasid and trcslno.
    ''' </summary>
    Public Function case5fetchdata(ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            sQuery += "SELECT TRN_ORASID opn_orasid, "
            sQuery += "  TRN_ORASERIAL opn_oraSERIAL, "
            sQuery += "  trc_MACHINE OPC_MACHINE, "
            sQuery += "  trc_OSUSER OPC_OSUSER, "
            sQuery += "  trc_EDUSCODE CLOSED_US_CODE, "
            sQuery += "  (SELECT DOC_NAME FROM doctor WHERE do_code=billmast.do_code "
            sQuery += "  ) docalias, "
            sQuery += "  (SELECT usc_alias FROM users WHERE us_code=billmast.US_CODE "
            sQuery += "  ) uscalias, "
            sQuery += "  do_code, "
            sQuery += "  BM_NO AS OP_NO,"
            sQuery += "  bmc_slno VSC_SLNOUNIQ, "
            sQuery += "  TRD_DATE ops_processdt, "
            sQuery += "  pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sQuery += "FROM transblcklog, "
            sQuery += "  billmast "
            ' The join key is the bill serial: TRC_PKSLNO in the lock log holds billmast.bmc_slno
            ' for this module.
            sQuery += "WHERE transblcklog.TRC_PKSLNO = billmast.bmc_slno "
            sQuery += "AND TRC_MODULE                ='BL' "
            ' MH_CODE is unqualified, so only one of the two joined tables may have a column of
            ' that name or the statement becomes ambiguous.
            sQuery += "AND TRC_SCREEN                ='BLED' and MH_CODE = ?"
            oCMD.Parameters.AddWithValue("?", If(mhcode, ""))
            oCMD.CommandText = sQuery
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same shape as case5fetchdata but for screen 'RFGN' within module 'BL'. KillSession cases "5"
    ''' and "6" share one DELETE and differ only by the screen value passed to them.
    ''' </summary>
    Public Function case6fetchdata(ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            sQuery += "SELECT TRN_ORASID opn_orasid, "
            sQuery += "  TRN_ORASERIAL opn_oraSERIAL, "
            sQuery += "  trc_MACHINE OPC_MACHINE, "
            sQuery += "  trc_OSUSER OPC_OSUSER, "
            sQuery += "  trc_EDUSCODE CLOSED_US_CODE, "
            sQuery += "  (SELECT DOC_NAME FROM doctor WHERE do_code=billmast.do_code "
            sQuery += "  ) docalias, "
            sQuery += "  (SELECT usc_alias FROM users WHERE us_code=billmast.US_CODE "
            sQuery += "  ) uscalias, "
            sQuery += "  do_code, "
            sQuery += "  BM_NO AS OP_NO,"
            sQuery += "  bmc_slno VSC_SLNOUNIQ, "
            sQuery += "  TRD_DATE ops_processdt, "
            sQuery += "  pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sQuery += "FROM transblcklog, "
            sQuery += "  billmast "
            sQuery += "WHERE transblcklog.TRC_PKSLNO = billmast.bmc_slno "
            sQuery += "AND TRC_MODULE                ='BL' "
            sQuery += "AND TRC_SCREEN                ='RFGN' and MH_CODE = ?"
            oCMD.Parameters.AddWithValue("?", If(mhcode, ""))
            oCMD.CommandText = sQuery
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists every transblcklog lock of module 'OP' on screen 'CACL', with no mhcode filter and no
    ''' join. Doctor, patient and bill fields are therefore empty literals, and VSC_SLNOUNIQ carries
    ''' the raw trc_pkslno.
    ''' </summary>
    Public Function case4fetchdata() As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            sQuery += "SELECT TRN_ORASID opn_orasid, "
            sQuery += "  TRN_ORASERIAL opn_oraSERIAL, "
            sQuery += "  trc_MACHINE OPC_MACHINE, "
            sQuery += "  trc_OSUSER OPC_OSUSER, "
            sQuery += "  trc_EDUSCODE CLOSED_US_CODE,'' docalias,'' uscalias, "
            sQuery += "  '' do_code, '' OP_NO,"
            sQuery += "  trc_pkslno VSC_SLNOUNIQ, "
            sQuery += "  TRD_DATE ops_processdt, "
            sQuery += "  '' pt_no,trc_screen  ,'' TRC_WEBSESSIONID "
            sQuery += "FROM transblcklog "
            ' No parameters are added here, so this text must contain no '?' marker.
            sQuery += "WHERE TRC_MODULE ='OP' "
            sQuery += "AND TRC_SCREEN   ='CACL'"
            oCMD.CommandText = sQuery
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the transblcklog rows for one lock. Cases "5" and "6" target module 'BL' and cases
    ''' "12" and "13" target module 'PB', each filtered by trcscrn and trcslno. Returns True after
    ''' the commit even when no row matched, because the row count from ExecuteNonQuery is not
    ''' checked.
    ''' </summary>
    Public Function KillSession(ByVal selectcase As String, ByVal trcslno As String, ByVal docode As String, ByVal orasid As String, ByVal oraserial As String, ByVal trcscrn As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim OID As OleDbTransaction
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection
            ' The command is enlisted in the transaction before it runs, because OleDb refuses to
            ' execute a command on a connection with a pending local transaction unless the
            ' command carries that transaction.
            OID = oConnection.BeginTransaction
            oCMD.Transaction = OID
            If selectcase = "5" Or selectcase = "6" Then
                sQuery += "DELETE "
                sQuery += "FROM transblcklog "
                sQuery += "WHERE TRC_MODULE  ='BL' "
                ' Parameters are added in the order their '?' markers appear: screen, key, then
                ' sid and serial when they are given.
                sQuery += "AND TRC_SCREEN    = ? "
                oCMD.Parameters.AddWithValue("?", If(trcscrn, ""))
                sQuery += "AND TRC_PKSLNO  = ? "
                oCMD.Parameters.AddWithValue("?", If(trcslno, ""))

                ' An empty sid adds IS NULL and no parameter, which keeps the marker count equal
                ' to the parameter count. VB string comparison treats Nothing as empty, so Nothing
                ' also takes the IS NULL branch. Example: orasid "123" and oraserial "" produce
                ' three parameters, and the text ends with TRN_ORASID = ? AND TRN_ORASERIAL is
                ' null.
                If orasid <> "" Then
                    sQuery += "AND TRN_ORASID     = ? "
                    oCMD.Parameters.AddWithValue("?", orasid)
                Else
                    sQuery = sQuery & " AND TRN_ORASID  is null  "
                End If
                If oraserial <> "" Then
                    sQuery += "  AND TRN_ORASERIAL = ? "
                    oCMD.Parameters.AddWithValue("?", oraserial)
                Else
                    sQuery = sQuery & " AND TRN_ORASERIAL is null  "
                End If

            ElseIf selectcase = "12" Or selectcase = "13" Then
                ' Identical to the 'BL' branch except for module 'PB', which matches the pbillmast
                ' locks listed by case12fetchdata and case13fetchdata.
                sQuery += "DELETE "
                sQuery += "FROM transblcklog "
                sQuery += "WHERE TRC_MODULE  ='PB' "
                sQuery += "AND TRC_SCREEN    = ? "
                oCMD.Parameters.AddWithValue("?", If(trcscrn, ""))
                sQuery += "AND TRC_PKSLNO  = ? "
                oCMD.Parameters.AddWithValue("?", If(trcslno, ""))

                If orasid <> "" Then
                    sQuery += "AND TRN_ORASID     = ? "
                    oCMD.Parameters.AddWithValue("?", orasid)
                Else
                    sQuery = sQuery & " AND TRN_ORASID  is null  "
                End If
                If oraserial <> "" Then
                    sQuery += "  AND TRN_ORASERIAL = ? "
                    oCMD.Parameters.AddWithValue("?", oraserial)
                Else
                    sQuery = sQuery & " AND TRN_ORASERIAL is null  "
                End If
            End If

            oCMD.CommandText = sQuery
            oCMD.ExecuteNonQuery()
            ' The delete becomes permanent only here. An exception before Commit skips it, and the
            ' method returns False.
            OID.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns this connection's own Oracle session. sys_context('USERENV','SID') yields the
    ''' current session id, which selects its terminal, OS user, SID and SERIAL# from v$session. The
    ''' connection is opened and closed within this call, so the row describes that short-lived
    ''' session, not any session used by the other methods.
    ''' </summary>
    Public Function getVSesion() As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            sQuery = "  select terminal , osuser,SID,SERIAL# "
            sQuery += "    from v$session where SID in (SELECT sys_context('USERENV', 'SID') FROM DUAL)  "

            oCMD.CommandText = sQuery
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counterpart of case5fetchdata for module 'PB' and screen 'PBED', joining pbillmast instead
    ''' of billmast on bmc_slno.
    ''' </summary>
    Public Function case12fetchdata(ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            sQuery += "SELECT TRN_ORASID opn_orasid, "
            sQuery += "  TRN_ORASERIAL opn_oraSERIAL, "
            sQuery += "  trc_MACHINE OPC_MACHINE, "
            sQuery += "  trc_OSUSER OPC_OSUSER, "
            sQuery += "  trc_EDUSCODE CLOSED_US_CODE, "
            sQuery += "  (SELECT DOC_NAME FROM doctor WHERE do_code=pbillmast.do_code "
            sQuery += "  ) docalias, "
            sQuery += "  (SELECT usc_alias FROM users WHERE us_code=pbillmast.US_CODE "
            sQuery += "  ) uscalias, "
            sQuery += "  do_code, "
            sQuery += "  BM_NO AS OP_NO,"
            sQuery += "  bmc_slno VSC_SLNOUNIQ, "
            sQuery += "  TRD_DATE ops_processdt, "
            sQuery += "  pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sQuery += "FROM transblcklog, "
            sQuery += "  pbillmast "
            sQuery += "WHERE transblcklog.TRC_PKSLNO = pbillmast.bmc_slno "
            sQuery += "AND TRC_MODULE                ='PB' "
            sQuery += "AND TRC_SCREEN                ='PBED' and MH_CODE = ?"
            oCMD.Parameters.AddWithValue("?", If(mhcode, ""))
            oCMD.CommandText = sQuery
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists 'PB' locks on screen 'RFGN' against pbillmast. KillSession case "13" deletes such a
    ''' lock from its trc_screen, VSC_SLNOUNIQ, opn_orasid and opn_oraSERIAL values.
    ''' </summary>
    Public Function case13fetchdata(ByVal mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sQuery As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCMD.Connection = oConnection

            sQuery += "SELECT TRN_ORASID opn_orasid, "
            sQuery += "  TRN_ORASERIAL opn_oraSERIAL, "
            sQuery += "  trc_MACHINE OPC_MACHINE, "
            sQuery += "  trc_OSUSER OPC_OSUSER, "
            sQuery += "  trc_EDUSCODE CLOSED_US_CODE, "
            sQuery += "  (SELECT DOC_NAME FROM doctor WHERE do_code=pbillmast.do_code "
            sQuery += "  ) docalias, "
            sQuery += "  (SELECT usc_alias FROM users WHERE us_code=pbillmast.US_CODE "
            sQuery += "  ) uscalias, "
            sQuery += "  do_code, "
            sQuery += "  BM_NO AS OP_NO,"
            sQuery += "  bmc_slno VSC_SLNOUNIQ, "
            sQuery += "  TRD_DATE ops_processdt, "
            sQuery += "  pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sQuery += "FROM transblcklog, "
            sQuery += "  pbillmast "
            sQuery += "WHERE transblcklog.TRC_PKSLNO = pbillmast.bmc_slno "
            sQuery += "AND TRC_MODULE                ='PB' "
            sQuery += "AND TRC_SCREEN                ='RFGN' and MH_CODE = ?"
            ' As in the other fetch methods, this single positional parameter fills the MH_CODE
            ' marker at the end of the text.
            oCMD.Parameters.AddWithValue("?", If(mhcode, ""))
            oCMD.CommandText = sQuery
            Using drDataSet As OleDbDataReader = oCMD.ExecuteReader()
                oDataTable.Load(drDataSet)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCMD.Dispose()
            oConnection.Dispose()
        End Try

    End Function
End Class
