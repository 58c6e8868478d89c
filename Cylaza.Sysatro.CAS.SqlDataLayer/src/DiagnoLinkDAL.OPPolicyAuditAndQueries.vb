' Reads insurance and policy details for patient insurance records and bills, marks bills as
' audited, and records and lists insurance queries raised against a bill, all over OLE DB against
' an Oracle schema. Each method opens its own connection from AppSettings.GetConnectionString and
' binds values to positional '?' placeholders in the order they appear in the SQL. Each method
' disposes its command and connection in Finally. The Multi app setting and the session entries
' CentralHospital, HoCode and UserCode shape the statements. Failures are logged through
' AppSettings.SaveTextToFile and reported as Nothing or False instead of being thrown, and the two
' writing methods roll back their transaction on error. SendQuery appends numbered rows to
' INS_QUERY, and GetQueryList reads them back by bill serial and patient number.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Web.HttpContext


Partial Public Class DiagnoLinkDAL

#Region "Methods"

#Region "GetOPPolicyDetails"
    ''' <summary>
    ''' Function to get op policy details
    ''' </summary>
    ''' <param name="ModuleName">Module as parameter</param>
    ''' <param name="ModuleNo">No as parameter</param>
    ''' <param name="InsuranceNo">Insurance as parameter</param>
    ''' <returns>Datatable</returns>
    ''' <remarks>return all payer details for the insurance</remarks>
    Public Function GetOPPolicyDetails(ByVal ModuleName As String, ByVal ModuleNo As String, ByVal InsuranceNo As String, Optional ByVal Pt_No As String = "", Optional ByVal TopUp As String = "", Optional ByVal tpain As String = "") As DataTable
        ' Builds one of four SELECT statements keyed on ModuleName, then narrows it with the Multi
        ' setting, the CentralHospital session flag and tpain. Each '?' is bound by AddWithValue
        ' right where its placeholder is appended, because OLE DB matches parameters by position,
        ' not by name.
        Dim dtMasters As New DataTable()
        Dim objAppSettings As New AppSettings

        Dim cmdGet As New OleDb.OleDbCommand
        Dim cnGet As New OleDb.OleDbConnection()
        Dim strSqlQuery As String = ""
        Dim multi As String
        ' A missing Multi key comes back as Nothing and is treated as 'N', which adds the plain
        ' insurer-to-policy join in each branch. With 'Y' but a CentralHospital flag other than
        ' 'Y', or with any other value, neither join variant is added.
        multi = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(multi) Then
            multi = "N"
        End If

        Try

            'open connection
            cnGet.ConnectionString = objAppSettings.GetConnectionString
            ' Each call opens a fresh connection, so nothing is shared between methods or between
            ' calls.
            cnGet.Open()
            cmdGet.Connection = cnGet

            'get the records
            Dim cenHos As Object = Current.Session("CentralHospital")

            ' OPR and the default branch look the insurance row up directly by ins_slno. OPC and
            ' PBL start from a bill serial in ModuleNo and reach the insurance row through the
            ' bill.
            If ModuleName = "OPR" Then

                strSqlQuery = "Select Ins_Policyno,Inc_Memberid Cardno,INSURANCEMASTER.INC_DESC,INSURANCEMASTER.INC_PAYERID,"
                ' Example: Multi 'Y', CentralHospital 'Y' and tpain 'T' select
                ' TPAMASTER.TPC_RECEIVERID, while tpain 'I' selects the insurer's receiver id. Any
                ' other tpain in this mode appends no receiver column, which still parses because
                ' the text before it already ends with a comma. Outside this mode the insurer's
                ' receiver id is always selected.
                If multi = "Y" And cenHos = "Y" Then
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & "TPAMASTER.TPC_RECEIVERID,"
                    End If
                Else
                    strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                End If
                strSqlQuery = strSqlQuery & "POLICYMASTER.POC_NAME,TPAMASTER.TPA_NAME From Patinsurance,INSURANCEMASTER,POLICYMASTER,TPAMASTER "
                strSqlQuery = strSqlQuery & " where"
                strSqlQuery = strSqlQuery & " ins_slno= ? AND "
                ' If() turns a Nothing insurance number into an empty string, so the parameter
                ' always has a value.
                cmdGet.Parameters.AddWithValue("?", If(InsuranceNo, ""))
                ' Oracle's (+) marks the optional side of an outer join, so a patient insurance
                ' row with no matching insurer or policy still comes back with those columns null.
                strSqlQuery = strSqlQuery & " Patinsurance.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                strSqlQuery = strSqlQuery & " AND Patinsurance.PO_CODE = POLICYMASTER.PO_CODE(+) "
                ' This equality has no (+), so it drops rows whose insurer and policy do not
                ' match, including rows where either master row is missing.
                If multi = "N" Then
                    strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                ElseIf multi = "Y" And cenHos = "Y" Then
                    strSqlQuery = strSqlQuery & "AND POLICYMASTER.MH_CODE=? "
                    cmdGet.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE = POLICYMASTER.TP_CODE "
                    End If
                End If
                ' The TPA is joined optionally, so rows without a TPA code still appear.
                strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE(+) = Patinsurance.TP_CODE "
            ElseIf ModuleName = "OPC" Then
                ' ClaimNo and ApprovalCode come from the bill row. Visit data is reached from the
                ' bill's visit number through visitmast to visitdetl, and both of those joins are
                ' optional.
                strSqlQuery = "Select A.Ins_Policyno Ins_Policyno,A.Inc_Memberid Cardno,B.Opc_Insclame ClaimNo,B.Ins_Opapprovalcode ApprovalCode,INSURANCEMASTER.INC_DESC,INSURANCEMASTER.INC_PAYERID,"
                If multi = "Y" And cenHos = "Y" Then
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & "TPAMASTER.TPC_RECEIVERID,"
                    End If
                Else
                    strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                End If
                strSqlQuery = strSqlQuery & " POLICYMASTER.POC_NAME,TPAMASTER.TPA_NAME,nvl(VSC_ECCODE,'')VSC_ECCODE,nvl(visitdetl.vsc_slno,'')vsc_slno From Patinsurance A,Opbillmast B,INSURANCEMASTER,POLICYMASTER,TPAMASTER,visitdetl,visitmast "
                ' ModuleNo carries the bill serial here and is bound first, because its
                ' placeholder is the first in the text.
                strSqlQuery = strSqlQuery & " where B.OPC_SLNO = ?  "
                cmdGet.Parameters.AddWithValue("?", If(ModuleNo, ""))
                strSqlQuery = strSqlQuery & "and B.OP_VISTNO=visitmast.VSC_SLNOUNIQ(+) AND visitmast.vsc_slno =visitdetl.vsc_slno(+) "
                ' With TopUp 'Y', the insurance row is the one named in the bill's co-pay
                ' deduction column instead of its own ins_slno, so the same bill can be read for
                ' either insurance.
                If TopUp = "Y" Then
                    strSqlQuery = strSqlQuery & " AND A.ins_slno = B.OPC_COPAYDED_INSSLNO(+) "
                Else
                    strSqlQuery = strSqlQuery & " AND A.ins_slno = B.ins_slno(+) "
                End If

                ' A Nothing or empty InsuranceNo skips this filter, so every insurance row the
                ' bill links to is returned. When present, its parameter falls between the bill
                ' serial and any head-office code, matching the placeholder order.
                If Not InsuranceNo = "" Then
                    strSqlQuery = strSqlQuery & " AND A.ins_slno= ?"
                    cmdGet.Parameters.AddWithValue("?", InsuranceNo)
                End If
                strSqlQuery = strSqlQuery & " AND A.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                strSqlQuery = strSqlQuery & " AND A.PO_CODE = POLICYMASTER.PO_CODE(+) "
                If multi = "N" Then
                    strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                ElseIf multi = "Y" And cenHos = "Y" Then
                    strSqlQuery = strSqlQuery & "AND POLICYMASTER.MH_CODE=? "
                    cmdGet.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE = POLICYMASTER.TP_CODE "
                    End If
                End If
                strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE(+) = A.TP_CODE "
            ElseIf ModuleName = "PBL" Then
                ' Same shape as the OPC branch, but it reads pbillmast through its BMC_ columns
                ' and has no visit joins.
                strSqlQuery = "Select A.Ins_Policyno Ins_Policyno,A.Inc_Memberid Cardno,B.Bmc_Insclame ClaimNo,B.Ins_Phapprovalcode ApprovalCode,INSURANCEMASTER.INC_DESC,INSURANCEMASTER.INC_PAYERID,"
                If multi = "Y" And cenHos = "Y" Then
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & "TPAMASTER.TPC_RECEIVERID,"
                    End If
                Else
                    strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                End If
                strSqlQuery = strSqlQuery & " POLICYMASTER.POC_NAME,TPAMASTER.TPA_NAME From Patinsurance A,pbillmast B,INSURANCEMASTER,POLICYMASTER,TPAMASTER "
                strSqlQuery = strSqlQuery & " where B.BMC_SLNO = ?"
                cmdGet.Parameters.AddWithValue("?", If(ModuleNo, ""))
                If TopUp = "Y" Then
                    strSqlQuery = strSqlQuery & " AND A.ins_slno = B.bmc_copayded_insslno(+) "
                Else
                    strSqlQuery = strSqlQuery & " AND A.ins_slno = B.ins_slno(+) "
                End If

                If Not InsuranceNo = "" Then
                    strSqlQuery = strSqlQuery & " AND A.ins_slno= ?"
                    cmdGet.Parameters.AddWithValue("?", InsuranceNo)
                End If

                strSqlQuery = strSqlQuery & " AND A.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                strSqlQuery = strSqlQuery & " AND A.PO_CODE = POLICYMASTER.PO_CODE(+) "
                If multi = "N" Then
                    strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                ElseIf multi = "Y" And cenHos = "Y" Then
                    strSqlQuery = strSqlQuery & "AND POLICYMASTER.MH_CODE=? "
                    cmdGet.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE = POLICYMASTER.TP_CODE "
                    End If
                End If
                strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE(+) = A.TP_CODE "

            Else
                ' Any other ModuleName, including an empty one, falls back to the direct lookup by
                ' insurance serial, the same as OPR.
                strSqlQuery = "Select Ins_Policyno,Inc_Memberid Cardno,INSURANCEMASTER.INC_DESC,INSURANCEMASTER.INC_PAYERID,"
                If multi = "Y" And cenHos = "Y" Then
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & "TPAMASTER.TPC_RECEIVERID,"
                    End If
                Else
                    strSqlQuery = strSqlQuery & "INSURANCEMASTER.INC_RECEIVERID,"
                End If
                strSqlQuery = strSqlQuery & "POLICYMASTER.POC_NAME,TPAMASTER.TPA_NAME From Patinsurance,INSURANCEMASTER,POLICYMASTER,TPAMASTER "
                strSqlQuery = strSqlQuery & " where ins_slno= ?"
                cmdGet.Parameters.AddWithValue("?", If(InsuranceNo, ""))
                strSqlQuery = strSqlQuery & " AND Patinsurance.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                strSqlQuery = strSqlQuery & " AND Patinsurance.PO_CODE = POLICYMASTER.PO_CODE(+) "
                If multi = "N" Then
                    strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                ElseIf multi = "Y" And cenHos = "Y" Then
                    strSqlQuery = strSqlQuery & "AND POLICYMASTER.MH_CODE=? "
                    cmdGet.Parameters.AddWithValue("?", Current.Session("HoCode").ToString.Trim)
                    If tpain = "I" Then
                        strSqlQuery = strSqlQuery & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                    ElseIf tpain = "T" Then
                        strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE = POLICYMASTER.TP_CODE "
                    End If
                End If
                strSqlQuery = strSqlQuery & " AND TPAMASTER.TP_CODE(+) = Patinsurance.TP_CODE "
            End If

            ' Added for every branch whenever the session flag is 'Y', whatever Multi holds, and
            ' bound last because its placeholder is the last in the text. Convert.ToString gives
            ' an empty string when the session entry is missing.
            If cenHos = "Y" Then
                strSqlQuery = strSqlQuery & " AND  POLICYMASTER.MH_CODE=? "
                cmdGet.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
            End If
            cmdGet.CommandText = strSqlQuery

            ' DataTable.Load consumes the reader before Using closes it. With no matching rows,
            ' the table still carries the selected columns but has zero rows.
            Using reader As OleDb.OleDbDataReader = cmdGet.ExecuteReader()
                dtMasters.Load(reader)
            End Using

            Return dtMasters
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, since errors are logged and not rethrown.
            Return Nothing
        Finally
            ' Finally runs after the return value is captured, so the connection is released on
            ' both the success and the error path.
            cmdGet.Dispose()
            cnGet.Dispose()
        End Try
    End Function
#End Region

#Region "Query Module "
    ''' <summary>
    ''' Sets the audit flag, a SYSDATE timestamp and the auditing user on one bill row. OPIP picks
    ''' the table family, ModuleNo picks the table within OP, and topup switches to the separate
    ''' top-up audit columns. Example: OPIP 'OP', ModuleNo 'OPC' and topup 'N' update OPC_AUDIT,
    ''' OPD_AUDITDT and OPC_AUDITUSCODE in opbillmast where opc_slno matches.
    ''' </summary>
    Public Function SaveAudit(ByVal slNo As String, ByVal OPIP As String, Optional ByVal ModuleNo As String = "", Optional ByVal topup As String = "", Optional ByVal uscode As String = "") As Boolean

        Dim dtQuery As New DataTable()
        Dim objAppSettings As New AppSettings

        Dim cmdGet As New OleDb.OleDbCommand
        Dim cnGet As New OleDb.OleDbConnection()
        Dim strSqlQuery As String = ""

        ' Stays Nothing until BeginTransaction runs, so the Catch checks it before rolling back
        ' when opening the connection fails.
        Dim transaction As OleDb.OleDbTransaction

        Try
            cnGet.ConnectionString = objAppSettings.GetConnectionString
            cnGet.Open()
            cmdGet.Connection = cnGet
            transaction = cnGet.BeginTransaction()
            cmdGet.Transaction = transaction
            If OPIP = "OP" Then
                If ModuleNo = "OPR" Then
                    If topup = "Y" Then
                        strSqlQuery = "update  Receiptmast set RPC_TPUPAUDIT ='Y', RPD_TPUPAUDITDT=SYSDATE  ,RPC_TPUPAUDITUSCODE = ? "
                    Else
                        strSqlQuery = "update  Receiptmast set RPC_AUDIT ='Y', RPD_AUDITDT=SYSDATE  ,RPC_AUDITUSCODE = ? "
                    End If

                    strSqlQuery = strSqlQuery & " where rpc_slno= ? "
                ElseIf ModuleNo = "OPC" Then
                    If topup = "Y" Then
                        strSqlQuery = "update  opbillmast set OPC_TPUPAUDIT ='Y', OPD_TPUPAUDITDT=SYSDATE,OPC_TPUPAUDITUSCODE = ? "
                    Else
                        strSqlQuery = "update  opbillmast set OPC_AUDIT ='Y', OPD_AUDITDT=SYSDATE , OPC_AUDITUSCODE = ? "
                    End If

                    strSqlQuery = strSqlQuery & " where opc_slno= ? "

                ElseIf ModuleNo = "PBL" Then
                    If topup = "Y" Then
                        strSqlQuery = "update  pbillmast set BMC_TPUPAUDIT ='Y', BMD_TPUPAUDITDT=SYSDATE,BMC_TPUPAUDITUSCODE = ?   "
                    Else
                        strSqlQuery = "update  pbillmast set BMC_AUDIT ='Y', BMD_AUDITDT=SYSDATE,BMC_AUDITUSCODE = ? "
                    End If

                    strSqlQuery = strSqlQuery & " where bmc_slno= ? "


                ElseIf ModuleNo = "BIL" Then
                    If topup = "Y" Then
                        strSqlQuery = "update  billmast set BMC_TPUPAUDIT ='Y', BMD_TPUPAUDITDT=SYSDATE ,BMC_TPUPAUDITUSCODE = ?  "
                    Else
                        strSqlQuery = "update  billmast set BMC_AUDIT ='Y', BMD_AUDITDT=SYSDATE ,BMC_AUDITUSCODE = ?  "
                    End If

                    strSqlQuery = strSqlQuery & " where bmc_slno= ? "

                End If
            ElseIf OPIP = "PBL" Then
                If ModuleNo = "PBL" Then
                    If topup = "Y" Then
                        strSqlQuery = "update  pbillmast set BMC_TPUPAUDIT ='Y', BMD_TPUPAUDITDT=SYSDATE,BMC_TPUPAUDITUSCODE = ?   "
                    Else
                        strSqlQuery = "update  pbillmast set BMC_AUDIT ='Y', BMD_AUDITDT=SYSDATE,BMC_AUDITUSCODE = ? "
                    End If

                    strSqlQuery = strSqlQuery & " where bmc_slno= ? "

                End If
            ElseIf OPIP = "IP" Then
                If topup = "Y" Then
                    strSqlQuery = "update  disbillmast  set DMC_TPUPAUDIT ='Y', DMD_TPUPAUDITDT=SYSDATE  ,DMC_TPUPAUDITUSCODE = ?  "
                Else
                    strSqlQuery = "update  disbillmast  set DMC_AUDIT ='Y', DMD_AUDITDT=SYSDATE  ,DMC_AUDITUSCODE = ?  "
                End If

                strSqlQuery = strSqlQuery & " where DMC_SLNO= ? "

            End If
            ' If no branch matched, the command text is still empty, so execution throws and the
            ' method logs, rolls back and returns False.
            cmdGet.CommandText = strSqlQuery
            ' The user code is added before the serial because its placeholder in SET comes before
            ' the one in WHERE.
            cmdGet.Parameters.AddWithValue("?", If(uscode, ""))
            cmdGet.Parameters.AddWithValue("?", If(slNo, ""))

            ' The affected row count is not examined, so a serial that matches no row still
            ' commits and returns True.
            cmdGet.ExecuteNonQuery()

            transaction.Commit()

            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If transaction IsNot Nothing Then transaction.Rollback()
            Return False
        Finally
            cmdGet.Dispose()
            cnGet.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records a new type 'B' query against bill serial slNo, numbered one past the highest
    ''' existing sequence for that serial. It then inserts the query with the session user and
    ''' head-office code, all inside a single transaction.
    ''' </summary>
    Public Function SendQuery(ByVal slNo As String, ByVal Query As String, ByVal ptNo As String, ByVal doCode As String, ByVal Target As String) As Boolean

        Dim dtQuery As New DataTable()
        Dim objAppSettings As New AppSettings

        Dim cmdGet As New OleDb.OleDbCommand
        Dim cnGet As New OleDb.OleDbConnection()
        Dim strSqlQuery As String = ""
        Dim transaction As OleDb.OleDbTransaction

        Try
            cnGet.ConnectionString = objAppSettings.GetConnectionString
            cnGet.Open()
            cmdGet.Connection = cnGet
            transaction = cnGet.BeginTransaction()
            cmdGet.Transaction = transaction

            Dim paramDOCode As OleDb.OleDbParameter
            paramDOCode = New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)

            ' Holds INS_QUERY until commit or rollback, so concurrent senders read the
            ' maximum one after another and get distinct sequence numbers.
            cmdGet.CommandText = "LOCK TABLE INS_QUERY IN EXCLUSIVE MODE"
            cmdGet.ExecuteNonQuery()


            ' NVL covers both null sequences and an empty result. Existing sequences 1 and 2 give
            ' 3, and a serial with no queries gives NVL(null,0)+1 = 1.
            strSqlQuery = " SELECT NVL(MAX(NVL(IQN_SEQUENCE,0)),0)+1 IQN_SEQUENCE FROM INS_QUERY WHERE IQC_TYPE='B' AND IQC_SLNO=? "

            cmdGet.CommandText = strSqlQuery
            cmdGet.Parameters.AddWithValue("?", If(slNo, ""))
            Dim iqSeq As Integer
            ' The scalar is converted to Integer implicitly through late binding.
            iqSeq = cmdGet.ExecuteScalar

            strSqlQuery = " INSERT INTO INS_QUERY(IQC_SLNO,IQC_TYPE, "
            strSqlQuery = strSqlQuery & "IQC_QUERYASK,IQC_US_CODE,IQD_ASKEDDATE,IQC_QUERYASKTO,"
            strSqlQuery = strSqlQuery & "IQC_QUERYTYPE,IQD_EDDATE,IQN_SEQUENCE,MH_CODE,IQC_USERTYPE,DO_CODE,PT_NO) "

            strSqlQuery = strSqlQuery & "values( ?, 'B',?,?,sysdate,?, "
            ' The sequence is written into the statement text instead of being bound. The seven
            ' placeholders take slNo, Query, user code, Target, head-office code, doCode and ptNo
            ' in that order, and the type, query type and user type are fixed literals.
            strSqlQuery = strSqlQuery & "'I',sysdate,'" & iqSeq & "', ?,'I',?,?" & ")"

            cmdGet.CommandText = strSqlQuery
            ' Clear removes the slNo parameter left over from the sequence SELECT. Without it,
            ' every insert value would shift by one position.
            cmdGet.Parameters.Clear()
            cmdGet.Parameters.AddWithValue("?", If(slNo, ""))
            cmdGet.Parameters.AddWithValue("?", If(Query, ""))
            cmdGet.Parameters.AddWithValue("?", Convert.ToString(Current.Session("UserCode")))
            cmdGet.Parameters.AddWithValue("?", If(Target, ""))
            cmdGet.Parameters.AddWithValue("?", Convert.ToString(Current.Session("hoCode")))
            cmdGet.Parameters.AddWithValue("?", If(doCode, ""))
            cmdGet.Parameters.AddWithValue("?", If(ptNo, ""))

            cmdGet.ExecuteNonQuery()

            transaction.Commit()

            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback discards the insert and releases the table lock. The transaction is Nothing
            ' only when the failure happened before BeginTransaction.
            If transaction IsNot Nothing Then transaction.Rollback()
            Return False
        Finally
            cmdGet.Dispose()
            cnGet.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the queries recorded for a bill serial and patient, oldest first, with their reply
    ''' columns alongside. IQC_TYPE is not filtered, so rows of any type for that serial appear.
    ''' </summary>
    Public Function GetQueryList(ByVal slNo As String, ByVal ptNo As String) As DataTable

        Dim dtQueryList As New DataTable()
        Dim objAppSettings As New AppSettings

        Dim cmdGet As New OleDb.OleDbCommand
        Dim cnGet As New OleDb.OleDbConnection()
        Dim strSqlQuery As String = ""

        Try
            cnGet.ConnectionString = objAppSettings.GetConnectionString
            cnGet.Open()
            cmdGet.Connection = cnGet

            strSqlQuery = "Select iqc_slno,iqc_queryask,iqd_askeddate,IQC_QUERYREPLID,IQD_REPLIEDDATE,IQC_QUERYASKTO FROM INS_QUERY  "
            strSqlQuery = strSqlQuery & "WHERE IQC_SLNO = ?"
            ' Both serial and patient number must match, so queries saved by SendQuery under a
            ' different ptNo are not listed.
            strSqlQuery = strSqlQuery & " AND PT_NO   = ? "
            strSqlQuery = strSqlQuery & "ORDER BY iqd_askeddate "

            cmdGet.CommandText = strSqlQuery
            cmdGet.Parameters.AddWithValue("?", If(slNo, ""))
            cmdGet.Parameters.AddWithValue("?", If(ptNo, ""))

            Using reader As OleDb.OleDbDataReader = cmdGet.ExecuteReader()
                dtQueryList.Load(reader)
            End Using

            Return dtQueryList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in GetOPPolicyDetails, a failure returns Nothing rather than an empty table.
            Return Nothing
        Finally
            cmdGet.Dispose()
            cnGet.Dispose()
        End Try
    End Function

#End Region

#End Region


End Class
