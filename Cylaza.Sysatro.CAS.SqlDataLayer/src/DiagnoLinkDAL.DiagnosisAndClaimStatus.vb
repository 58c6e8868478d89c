' Data-access helpers for diagnosis codes and claim review state on bills. GetDiagnosisIPOP reads
' diagnosis codes for an inpatient or outpatient context and returns them as one comma-separated
' string, trying fallback tables in turn. GetClaimStatus reads a bill's claim flag.
' CancelReviewProcess clears review and audit markers on a bill and can write an APPLOG row in the
' same transaction. Each method opens its own OLE DB connection from AppSettings, reads
' "CentralHospital" and "hoCode" from the ASP.NET session, and so needs a live HttpContext.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class DiagnoLinkDAL

    ''' <summary>
    ''' Returns the diagnosis codes as a sorted comma-separated string, or Nothing when no table
    ''' yields any code or an error occurs. "IP" tries discharge diagnosis by IPNO, then the latest
    ''' IP diagnosis for the visit, patient and doctor, then the latest OP diagnosis for the patient
    ''' and doctor. "OP" reads either visit-level or bill-level diagnoses. Any other Billmode
    ''' matches neither branch and the function returns Nothing.
    ''' </summary>
    Public Function GetDiagnosisIPOP(ByVal Billmode As String, Optional ByVal IPNO As String = "", Optional ByVal VSC_Slno As String = "", Optional ByVal pt_no As String = "", Optional ByVal Do_Code As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal ModuleName As String = "", Optional ByVal BillNo As String = "") As String
        Dim dt As New DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim CentralHospital As String
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            ' sClinicalUser is not declared in this method and is set here before any query uses
            ' it. It is concatenated directly in front of table names, so it must carry its own
            ' trailing separator or be empty.
            sClinicalUser = _AppSettings.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection

            CentralHospital = HttpContext.Current.Session("CentralHospital")

            If Billmode = "IP" Then
                ' LISTAGG without GROUP BY always produces exactly one row, even when nothing
                ' matches. Its value is NULL in that case, so Rows(0) is always present and the
                ' emptiness test below decides the result. For example, matches "B02" and "A01"
                ' become "A01,B02".
                sSql = "Select listagg( trim(Icd_Code),',') WITHIN GROUP (ORDER BY Icd_Code) Icd_Code From " + sClinicalUser + "discharge_diagnosis A,Icdscodes " _
                       + "Where A.IPNO= ? and A.Icd_code=Icdscodes.Ic_code and A.ICD_VERSION=Icdscodes.ICC_VERSION(+) Order By Icd_Code"
                _OleDbCommand.CommandText = sSql
                ' OLE DB binds "?" placeholders by position, not by name, so parameters must be
                ' added in the order the placeholders appear.
                _OleDbCommand.Parameters.AddWithValue("IPNO", If(IPNO, ""))

                Using UserReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                    dt.Load(UserReader)
                End Using
                ' A NULL aggregate comes back as DBNull, whose ToString is "", so an empty string
                ' here means that no diagnosis matched.
                If dt.Rows(0).Item(0).ToString <> "" Then
                    Return dt.Rows(0).Item(0).ToString
                Else
                    ' Fallback 1 takes only the rows whose opn_key is the highest for this visit,
                    ' patient and doctor, which means the most recent diagnosis entry.
                    sSql = "Select listagg( trim(Icd_Code),',') WITHIN GROUP (ORDER BY Icd_Code) Icd_Code From " + sClinicalUser + "IPDIAGNOSIS A,Icdscodes "
                    sSql &= " WHERE OPN_key = "
                    sSql &= " (SELECT MAX (opn_key) "
                    sSql &= " FROM  " + sClinicalUser + "IPDIAGNOSIS "
                    sSql &= "  WHERE     vsc_slno = ? "
                    sSql &= " AND pt_no = ? "
                    sSql &= " AND do_code = ?)"
                    sSql &= "AND A.ICD_CODE = Icdscodes.IC_CODE Order By Icd_Code "
                    _OleDbCommand.CommandText = sSql
                    ' Without Clear, the IPNO parameter from the first query would stay first and
                    ' shift every positional binding.
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("VSC_SLNO", If(VSC_Slno, ""))
                    _OleDbCommand.Parameters.AddWithValue("PT_NO", If(pt_no, ""))
                    _OleDbCommand.Parameters.AddWithValue("DO_CODE", If(Do_Code, ""))
                    ' Load appends to existing rows when the table has no key, so the previous
                    ' empty row is removed first; otherwise Rows(0) would still be the old result.
                    dt.Clear()
                    Using UserReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                        dt.Load(UserReader)
                    End Using
                    If dt.Rows(0).Item(0).ToString <> "" Then
                        Return dt.Rows(0).Item(0).ToString
                    Else
                        ' Fallback 2 is not limited to the visit: it takes the latest OP diagnosis
                        ' entry for the patient and doctor. The parameter list is rebuilt with two
                        ' values for its two placeholders.
                        sSql = "Select listagg( trim(Icd_Code),',') WITHIN GROUP (ORDER BY Icd_Code) Icd_Code From " + sClinicalUser + "opdiagnosis A,Icdscodes "
                        sSql &= " WHERE opn_key = (SELECT MAX (opn_key) "
                        sSql &= " FROM " + sClinicalUser + "opdiagnosis "
                        sSql &= " WHERE "
                        sSql &= "pt_no = ? AND do_code = ?) "
                        sSql &= "AND A.ICD_CODE = Icdscodes.IC_CODE  Order By Icd_Code"
                        _OleDbCommand.CommandText = sSql
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("PT_NO", If(pt_no, ""))
                        _OleDbCommand.Parameters.AddWithValue("DO_CODE", If(Do_Code, ""))
                        dt.Clear()
                        Using UserReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                            dt.Load(UserReader)
                        End Using
                        If dt.Rows(0).Item(0).ToString <> "" Then
                            Return dt.Rows(0).Item(0).ToString
                        Else
                            ' All three IP sources were empty.
                            Return Nothing
                        End If
                    End If
                End If
            ElseIf Billmode = "OP" Then

                ' In VB, a Nothing string compares equal to "", so a missing VSC_Slno also takes
                ' the bill-level path below.
                If VSC_Slno <> "" Then
                    ' Visit-level path: the parameters are added as VSC_SLNO, DO_CODE, PT_NO to
                    ' match the placeholder order in this text.
                    sSql = "Select listagg( trim(Icd_Code),',') WITHIN GROUP (ORDER BY Icd_Code) Icd_Code From " & sClinicalUser & "OPDIAGNOSIS A,Icdscodes Where A.VSC_SLNO= ? and " _
                           & "A.DO_CODE= ? and A.PT_NO= ? and A.Icd_code=Icdscodes.Ic_code Order By Icd_Code"
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("VSC_SLNO", If(VSC_Slno, ""))
                    _OleDbCommand.Parameters.AddWithValue("DO_CODE", If(Do_Code, ""))
                    _OleDbCommand.Parameters.AddWithValue("PT_NO", If(pt_no, ""))
                    Using UserReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                        dt.Load(UserReader)
                    End Using
                    If dt.Rows(0).Item(0).ToString <> "" Then
                        Return dt.Rows(0).Item(0).ToString
                    Else
                        Return Nothing
                    End If
                Else

                    ' Bill-level path: diagnoses are keyed by module serial, module name, bill
                    ' number and patient. Unlike the other queries, this table name has no
                    ' sClinicalUser prefix.
                    sSql = "Select listagg( trim(Icd_Code),',') WITHIN GROUP (ORDER BY Icd_Code) Icd_Code From OPBillDiagnosis A,Icdscodes "
                    sSql &= " where A.MODULESLNO=? and A.MODULES=? AND A.BILLNO = ?"
                    sSql &= " AND A.PT_NO = ?"
                    sSql &= " AND A.ICD_CODE = Icdscodes.IC_CODE "

                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("MODULESLNO", If(ModuleNo, ""))
                    _OleDbCommand.Parameters.AddWithValue("MODULES", If(ModuleName, ""))
                    _OleDbCommand.Parameters.AddWithValue("BILLNO", If(BillNo, ""))
                    _OleDbCommand.Parameters.AddWithValue("PT_NO", If(pt_no, ""))
                    Using UserReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                        dt.Load(UserReader)
                    End Using
                    If dt.Rows(0).Item(0).ToString <> "" Then
                        Return dt.Rows(0).Item(0).ToString
                    Else
                        Return Nothing
                    End If

                End If
            End If
        Catch ex As Exception
            ' The error is logged with the class, method and request URL, and Nothing is returned.
            ' Callers therefore get the same value for a failure as for "no diagnosis".
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on every exit path, including the early Returns. Disposing the connection also
            ' closes it.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get claim status
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClaimStatus(ByVal billno As String, ByVal modules As String) As String

        ' Returns the claim flag of one bill, with NULL mapped to "N", or Nothing if no bill row
        ' matches or the query fails. The modules code picks the bill table and its key column.
        Dim dt As New DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim CentralHospital As String
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            CentralHospital = HttpContext.Current.Session("CentralHospital")

            ' Supported codes are OPC, OPR, IPC, BIL and PBL. Any other code leaves sSql with no
            ' SELECT, so execution throws and the Catch returns Nothing.
            If modules = "OPC" Then
                ' Each base query ends in a space after its placeholder, so the optional "and
                ' mh_code=?" can be appended directly.
                sSql = "select nvl(OPC_CLAIM,'N') status from opbillmast where opc_slno=? "
            ElseIf modules = "OPR" Then
                sSql = "select nvl(RPC_CLAIM,'N') status from receiptmast where rpc_slno=? "
            ElseIf modules = "IPC" Then
                sSql = "select nvl(DMC_CLAIM,'N') status from disbillmast where dmc_slno=? "
            ElseIf modules = "BIL" Then
                sSql = "select nvl(BIC_CLAIM,'N') status from billmast where Bmc_slno=? "
            ElseIf modules = "PBL" Then
                sSql = "select nvl(BMC_CLAIM,'N') status from pbillmast where Bmc_slno=? "
            End If
            ' The bill number is bound first because its placeholder comes before the optional
            ' mh_code one.
            _OleDbCommand.Parameters.AddWithValue("billno", If(billno, ""))

            ' For a central hospital the lookup is also limited to the session's "hoCode". For
            ' example, "IPC" gives "select nvl(DMC_CLAIM,'N') status from disbillmast where
            ' dmc_slno=? and mh_code=?" bound to billno and then hoCode.
            If CentralHospital = "Y" Then
                sSql &= "and mh_code=?"
                _OleDbCommand.Parameters.AddWithValue("mh_code", If(CStr(HttpContext.Current.Session.Item("hoCode")), ""))
            End If
            _OleDbCommand.CommandText = sSql
            Using UserReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(UserReader)
            End Using
            ' Only the first matching row is used.
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0).Item(0).ToString

            Else
                Return Nothing
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Clears the reviewer user codes, review dates and audit flag of a bill for the given review
    ''' stage and for every later stage, inside one transaction. When _ApplogDTO is supplied and
    ''' exactly one row changed, it also inserts an APPLOG row. Returns True after the commit and
    ''' False after a logged error and rollback.
    ''' </summary>
    Public Function CancelReviewProcess(ByVal billno As String, ByVal modules As String, ByVal review As String, ByVal tpup As String, Optional ByVal _ApplogDTO As ApplogDto = Nothing) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim STR As String = ""
        Dim Status As Integer = 0
        Dim Records As Integer = 0
        Dim _OleDBTransaction As OleDbTransaction

        Dim CentralHospital As String
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The update and the optional log insert share this transaction through the same
            ' command, so they commit or roll back together.
            _OleDBTransaction = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _OleDBTransaction
            CentralHospital = HttpContext.Current.Session("CentralHospital")


            ' Stages cascade: "First" clears first review, second review and audit; "Second"
            ' clears second review and audit; "Audit" clears only the audit fields. Any other
            ' review value or module code leaves STR without an UPDATE, so execution fails and the
            ' method returns False.
            If review = "First" Then
                ' tpup = "Y" selects the TPUP set of review columns, and any other value selects
                ' the standard set. Oracle stores '' as NULL, so these assignments blank the
                ' columns.
                If tpup = "Y" Then
                    If modules = "OPC" Then
                        STR = "update opbillmast set OPC_TPUPFIRSTREVUSCODE='',OPC_TPUPSECREVUSCODE='', OPC_TPUPAUDITUSCODE='',OPD_TPUPFIRSTREVDT='',OPD_TPUPSECREVDT='',OPC_TPUPAUDIT='',OPD_TPUPAUDITDT=''  where opc_slno=? "
                    ElseIf modules = "OPR" Then
                        STR = "update  receiptmast set RPC_TPUPFIRSTREVUSCODE='',RPC_TPUPSECREVUSCODE='', RPC_TPUPAUDITUSCODE='',RPD_TPUPFIRSTREVDT='',RPD_TPUPSECREVDT='',RPC_TPUPAUDIT='',RPD_TPUPAUDITDT=''  where rpc_slno=? "
                    ElseIf modules = "IPC" Then
                        STR = "update disbillmast set DMC_TPUPFIRSTREVUSCODE='',DMC_TPUPSECREVUSCODE='', DMC_TPUPAUDITUSCODE='',DMD_TPUPFIRSTREVDT='',DMD_TPUPSECREVDT='',DMC_TPUPAUDIT='',DMD_TPUPAUDITDT='' where dmc_slno=? "
                    ElseIf modules = "BIL" Then
                        STR = "update billmast set BMC_TPUPFIRSTREVUSCODE='',BMC_TPUPSECREVUSCODE='', BMC_TPUPAUDITUSCODE='',BMD_TPUPFIRSTREVDT='',BMD_TPUPSECREVDT='',BMC_TPUPAUDIT='',BMD_TPUPAUDITDT=''  where Bmc_slno=? "
                    ElseIf modules = "PBL" Then
                        STR = "update pbillmast set BMC_TPUPFIRSTREVUSCODE='',BMC_TPUPSECREVUSCODE='', BMC_TPUPAUDITUSCODE='',BMD_TPUPFIRSTREVDT='',BMD_TPUPSECREVWDT='',BMC_TPUPAUDIT='',BMD_TPUPAUDITDT='' where Bmc_slno=? "

                    End If
                Else
                    If modules = "OPC" Then
                        STR = "update opbillmast set OPC_FIRSTREVIEWUSCODE='',OPC_SECREVIEWUSCODE='',OPC_AUDITUSCODE='',OPD_FIRSTREVIEWDT='',OPD_SECREVIEWDT='',OPC_AUDIT='',OPD_AUDITDT=''  where opc_slno=? "
                    ElseIf modules = "OPR" Then
                        STR = "update  receiptmast set RPC_FIRSTREVIEWUSCODE='',RPC_SECREVIEWUSCODE='', RPC_AUDITUSCODE='',RPD_FIRSTREVIEWDT='',RPD_SECREVIEWDT='',RPC_AUDIT='',RPD_AUDITDT=''  where rpc_slno=? "
                    ElseIf modules = "IPC" Then
                        STR = "update disbillmast set DMC_FIRSTREVIEWUSCODE='',DMC_SECREVIEWUSCODE='', DMC_AUDITUSCODE='',DMD_FIRSTREVIEWDT='',DMD_SECREVIEWDT='',DMC_AUDIT='',DMD_AUDITDT='' where dmc_slno=? "
                    ElseIf modules = "BIL" Then
                        STR = "update billmast set BMC_FIRSTREVIEWUSCODE='',BMC_SECREVIEWUSCODE='', BMC_AUDITUSCODE='',BMD_FIRSTREVIEWDT='',BMD_SECREVIEWDT='',BMC_AUDIT='',BMD_AUDITDT='' where Bmc_slno=? "
                    ElseIf modules = "PBL" Then
                        STR = "update pbillmast set BMC_FIRSTREVIEWUSCODE='',BMC_SECREVIEWUSCODE='', BMC_AUDITUSCODE='',BMD_FIRSTREVIEWDT='',BMD_SECREVIEWDT='',BMC_AUDIT='',BMD_AUDITDT='' where Bmc_slno=? "
                    End If
                End If

            ElseIf review = "Second" Then
                If tpup = "Y" Then
                    If modules = "OPC" Then
                        STR = "update opbillmast set OPC_TPUPSECREVUSCODE='', OPC_TPUPAUDITUSCODE='',OPD_TPUPSECREVDT='',OPC_TPUPAUDIT='',OPD_TPUPAUDITDT=''  where opc_slno=? "
                    ElseIf modules = "OPR" Then
                        STR = "update  receiptmast set RPC_TPUPSECREVUSCODE='', RPC_TPUPAUDITUSCODE='',RPD_TPUPSECREVDT='',RPC_TPUPAUDIT='',RPD_TPUPAUDITDT=''  where rpc_slno=? "
                    ElseIf modules = "IPC" Then
                        STR = "update disbillmast set DMC_TPUPSECREVUSCODE='', DMC_TPUPAUDITUSCODE='',DMD_TPUPSECREVDT='',DMC_TPUPAUDIT='',DMD_TPUPAUDITDT='' where dmc_slno=? "
                    ElseIf modules = "BIL" Then
                        STR = "update billmast set BMC_TPUPSECREVUSCODE='', BMC_TPUPAUDITUSCODE='',BMD_TPUPSECREVDT='',BMC_TPUPAUDIT='',BMD_TPUPAUDITDT=''  where Bmc_slno=? "
                    ElseIf modules = "PBL" Then
                        STR = "update pbillmast set BMC_TPUPSECREVUSCODE='', BMC_TPUPAUDITUSCODE='',BMD_TPUPSECREVWDT='',BMC_TPUPAUDIT='',BMD_TPUPAUDITDT='' where Bmc_slno=? "
                    End If
                Else
                    If modules = "OPC" Then
                        STR = "update opbillmast set OPC_SECREVIEWUSCODE='',OPC_AUDITUSCODE='',OPD_SECREVIEWDT='',OPC_AUDIT='',OPD_AUDITDT=''  where opc_slno=? "
                    ElseIf modules = "OPR" Then
                        STR = "update  receiptmast set RPC_SECREVIEWUSCODE='', RPC_AUDITUSCODE='',RPD_SECREVIEWDT='',RPC_AUDIT='',RPD_AUDITDT=''  where rpc_slno=? "
                    ElseIf modules = "IPC" Then
                        STR = "update disbillmast set DMC_SECREVIEWUSCODE='', DMC_AUDITUSCODE='',DMD_SECREVIEWDT='',DMC_AUDIT='',DMD_AUDITDT='' where dmc_slno=? "
                    ElseIf modules = "BIL" Then
                        STR = "update billmast set BMC_SECREVIEWUSCODE='', BMC_AUDITUSCODE='',BMD_SECREVIEWDT='',BMC_AUDIT='',BMD_AUDITDT='' where Bmc_slno=? "
                    ElseIf modules = "PBL" Then
                        STR = "update pbillmast set BMC_SECREVIEWUSCODE='', BMC_AUDITUSCODE='',BMD_SECREVIEWDT='',BMC_AUDIT='',BMD_AUDITDT='' where Bmc_slno=? "
                    End If

                End If
            ElseIf review = "Audit" Then
                If tpup = "Y" Then
                    If modules = "OPC" Then
                        STR = "update opbillmast set  OPC_TPUPAUDITUSCODE='',OPC_TPUPAUDIT='',OPD_TPUPAUDITDT=''  where opc_slno=? "
                    ElseIf modules = "OPR" Then
                        STR = "update  receiptmast set  RPC_TPUPAUDITUSCODE='',RPC_TPUPAUDIT='',RPD_TPUPAUDITDT=''  where rpc_slno=? "
                    ElseIf modules = "IPC" Then
                        STR = "update disbillmast set  DMC_TPUPAUDITUSCODE='',DMC_TPUPAUDIT='',DMD_TPUPAUDITDT='' where dmc_slno=? "
                    ElseIf modules = "BIL" Then
                        STR = "update billmast set  BMC_TPUPAUDITUSCODE='',BMC_TPUPAUDIT='',BMD_TPUPAUDITDT=''  where Bmc_slno=? "
                    ElseIf modules = "PBL" Then
                        STR = "update pbillmast set BMC_TPUPAUDITUSCODE='', BMC_TPUPAUDIT='',BMD_TPUPAUDITDT='' where Bmc_slno=? "
                    End If
                Else
                    If modules = "OPC" Then
                        STR = "update opbillmast set OPC_AUDITUSCODE='',OPC_AUDIT='',OPD_AUDITDT=''  where opc_slno=? "
                    ElseIf modules = "OPR" Then
                        STR = "update  receiptmast set  RPC_AUDITUSCODE='',RPC_AUDIT='',RPD_AUDITDT=''  where rpc_slno=? "
                    ElseIf modules = "IPC" Then
                        STR = "update disbillmast set  DMC_AUDITUSCODE='',DMC_AUDIT='',DMD_AUDITDT='' where dmc_slno=? "
                    ElseIf modules = "BIL" Then
                        STR = "update billmast set  BMC_AUDITUSCODE='',BMC_AUDIT='',BMD_AUDITDT='' where Bmc_slno=? "
                    ElseIf modules = "PBL" Then
                        STR = "update pbillmast set  BMC_AUDITUSCODE='',BMC_AUDIT='',BMD_AUDITDT='' where Bmc_slno=? "
                    End If
                End If
            End If
            ' The bill-number parameter precedes the optional mh_code parameter, matching the
            ' placeholder order once "and mh_code=?" is appended.
            _OleDbCommand.Parameters.AddWithValue("billno", If(billno, ""))
            If CentralHospital = "Y" Then
                STR &= "and mh_code=?"
                _OleDbCommand.Parameters.AddWithValue("mh_code", If(CStr(HttpContext.Current.Session.Item("hoCode")), ""))
            End If
            _OleDbCommand.CommandText = STR
            ' Records is the number of bill rows updated. Zero is not treated as an error: the
            ' method still commits and returns True.
            Records = _OleDbCommand.ExecuteNonQuery()
            ' The log row is written only when a DTO is given and exactly one bill row was
            ' updated.
            If _ApplogDTO Is Nothing Then
            Else
                If Records = 1 Then
                    With _ApplogDTO
                        ' The insert names 16 columns. APD_DATE takes the database SYSDATE, and
                        ' the other 15 take placeholders bound below in column order.
                        STR = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        STR &= "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE  "
                        STR &= ", apc_mhcode , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) VALUES ( ? , SYSDATE ,  "
                        STR &= "? ,to_date( ?,'dd/mm/yyyy hh12:mi:ss AM'), ? , ? , ? , ? ,  "
                        STR &= "? , ? , ? , ? , ?,?,?,?  )  "
                        _OleDbCommand.CommandText = STR
                        ' The command is reused, so the billno and mh_code parameters must be
                        ' removed before the 15 log parameters are bound.
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("APC_MODULE", If(.APC_MODULE, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_DOCNO", If(.APC_DOCNO, ""))
                        ' The invariant "dd/MM/yyyy hh:mm:ss tt" format matches the to_date mask
                        ' "dd/mm/yyyy hh12:mi:ss AM". For example, a time of 14:07:09 is sent as
                        ' "02:07:09 PM", so the server reads it back unchanged.
                        _OleDbCommand.Parameters.AddWithValue("APD_DOCDATE", .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                        _OleDbCommand.Parameters.AddWithValue("APC_TYPE", If(.APC_TYPE, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_BEFORE", If(.APC_BEFORE, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_ACTION", If(.APC_ACTION, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_AFTER", If(.APC_AFTER, ""))
                        _OleDbCommand.Parameters.AddWithValue("PT_NO", If(.PT_NO, ""))
                        _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.US_CODE, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_REASON", If(.APC_REASON, ""))
                        _OleDbCommand.Parameters.AddWithValue("CREATED_US_CODE", If(.CREATED_US_CODE, ""))
                        ' The hospital code always comes from the session's "hoCode", whether or
                        ' not CentralHospital is "Y".
                        _OleDbCommand.Parameters.AddWithValue("apc_mhcode", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_MACHINE", If(.APC_MACHINE, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_OSUSER", If(.APC_OSUSER, ""))
                        _OleDbCommand.Parameters.AddWithValue("APC_MODULEFROM", If(.APC_MODULEFROM, ""))
                        _OleDbCommand.ExecuteNonQuery()
                    End With
                End If
            End If
            ' True is returned only after the commit succeeds. A failed commit goes to the Catch
            ' instead.
            _OleDBTransaction.Commit()

            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The Nothing check covers failures that happen before BeginTransaction has run, such
            ' as a failed Open.
            If _OleDBTransaction IsNot Nothing Then _OleDBTransaction.Rollback()
            Return False
        Finally
            ' The transaction is not disposed here. Disposing the connection ends it, and any
            ' uncommitted work has already been rolled back in the Catch.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try


    End Function

End Class
