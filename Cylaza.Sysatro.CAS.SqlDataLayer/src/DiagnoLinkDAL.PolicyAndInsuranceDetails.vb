' Reads and writes a patient's insurance details for outpatient, pharmacy and inpatient bills over
' OLE DB, building Oracle-style SQL text from arguments and ASP.NET session values.
' SavePolicyDetails runs several UPDATE statements on one connection and one transaction, so they
' commit or roll back together. The three readers each open their own connection, load one query
' into a DataTable and dispose the connection. SavePolicyDetails and the two policy readers narrow
' their statements by the session key "hoCode" when the session flag "CentralHospital" is "Y",
' while GetICDMandatoryDL always filters by "hoCode". Failures are logged through
' AppSettings.SaveTextToFile and reported as False or Nothing instead of being thrown.
Imports System.Web
Imports System.Web.HttpContext
Imports System
Imports System.Configuration.ConfigurationSettings
Imports System.Configuration
Imports System.Data

Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Security.Cryptography

Imports System.Data.OleDb


Partial Public Class DiagnoLinkDAL
    ''' <summary>
    ''' Picks its UPDATE statements from OPIP and ModuleName, runs them in order on one shared
    ''' command, and returns True after the commit or False after a logged rollback. Each branch
    ''' runs some statements itself and leaves the last one in sqlStr, which the common
    ''' ExecuteNonQuery after the branches runs.
    ''' </summary>
    Public Function SavePolicyDetails(ByVal ModuleName As String, ByVal PtNo As String, ByVal OPIP As String, ByVal InsuranceNo As String, ByVal IpNo As String, ByVal ModuleNo As String, Optional ByVal PolicyNo As String = "", Optional ByVal CardNo As String = "", Optional ByVal ClaimNo As String = "", Optional ByVal ApprovalCode As String = "", Optional ByVal Romcode As String = "", Optional ByVal encounter As String = "", Optional ByVal vscslno As String = "", Optional ByVal emirateid As String = "") As Boolean
        Dim ObjAppSettings As New AppSettings
        Dim Ocon As OleDbConnection
        Dim oComm As New OleDbCommand
        Ocon = New OleDbConnection
        Dim otrans As OleDbTransaction
        Dim hospcode As String
        Dim sqlStr As String = ""
        Dim sqlStr2 As String = ""
        Try
            ' Single quotes are doubled so the values can sit inside quoted SQL literals, so
            ' "O'Brien" becomes "O''Brien". PolicyNo, CardNo and ClaimNo are doubled where they
            ' are used instead.
            PtNo = Replace(PtNo, "'", "''")
            InsuranceNo = Replace(InsuranceNo, "'", "''")
            IpNo = Replace(IpNo, "'", "''")
            ModuleNo = Replace(ModuleNo, "'", "''")
            ApprovalCode = Replace(ApprovalCode, "'", "''")
            Romcode = Replace(Romcode, "'", "''")
            encounter = Replace(encounter, "'", "''")
            vscslno = Replace(vscslno, "'", "''")
            emirateid = Replace(emirateid, "'", "''")
            Ocon.ConnectionString = ObjAppSettings.GetConnectionString
            Ocon.Open()
            oComm.Connection = Ocon
            ' Every statement below is bound to this transaction, so an exception in a later
            ' update also undoes the earlier ones.
            otrans = Ocon.BeginTransaction
            oComm.Transaction = otrans
            ' Each hospital filter below is added only when this flag is "Y". The code value
            ' itself comes from the separate session key "hoCode".
            hospcode = HttpContext.Current.Session("CentralHospital")
            ' Trace for OPIP "OP" and ModuleName "OPC" with an encounter: the opbillmast update
            ' runs, then visitdetl, then the Patinsurance update left in sqlStr, then the patient
            ' update if emirateid is set.
            If OPIP = "OP" Then

                If ModuleName = "OPR" Then
                    ' For "OPR" this is the only statement, and it is run by the common
                    ' ExecuteNonQuery after the branches.
                    sqlStr = "UPDATE Patinsurance Set Ins_Policyno = '" & PolicyNo.Replace("'", "''") & "',Inc_Memberid='" & CardNo.Replace("'", "''") & "' " & _
                        "WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "' "
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If

                ElseIf ModuleName = "OPC" Then
                    ' Sets the claim number and approval code on the outpatient bill whose serial
                    ' is ModuleNo.
                    sqlStr = "UPDATE Opbillmast Set Opc_Insclame = '" & ClaimNo.Replace("'", "''") & "'"
                    sqlStr = sqlStr & " ,Ins_Opapprovalcode='" & ApprovalCode & "' "
                    sqlStr = sqlStr & " WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "' and opc_slno='" & ModuleNo & "'"
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If
                    ' This update runs at once, because sqlStr is reused next for the Patinsurance
                    ' statement.
                    oComm.CommandText = sqlStr
                    oComm.ExecuteNonQuery()

                    ' Built here but run only after the optional visit update below, because the
                    ' visit update uses its own string, sqlStr2.
                    sqlStr = "UPDATE Patinsurance Set Ins_Policyno = '" & PolicyNo.Replace("'", "''") & "',Inc_Memberid='" & CardNo.Replace("'", "''") & "' " & _
                        "WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "'"
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If
                    'added on 06/05
                    If encounter <> "" Then
                        ' The encounter code goes on the visit row picked by vscslno. Nothing is
                        ' written when encounter is empty.
                        sqlStr2 = "Update visitdetl Set VSC_ECCODE  = '" & encounter & "' "
                        sqlStr2 = sqlStr2 & "  Where vsc_slno = '" & vscslno & "'  "
                        If hospcode = "Y" Then
                            sqlStr2 = sqlStr2 & " AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                        End If
                        oComm.CommandText = sqlStr2
                        oComm.ExecuteNonQuery()
                    End If
                ElseIf ModuleName = "PBL" Then
                    'added on 16/06
                    sqlStr = "Update Pbillmast Set Bmc_Insclame ='" & ClaimNo.Replace("'", "''") & "'"
                    ' Same pharmacy bill update as the OPIP "PBL" path below, keyed by bmc_slno =
                    ' ModuleNo.
                    sqlStr = sqlStr & ",Ins_Phapprovalcode = '" & ApprovalCode & "' "
                    sqlStr = sqlStr & " Where ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "' and bmc_slno='" & ModuleNo & "'"

                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If
                    oComm.CommandText = sqlStr
                    oComm.ExecuteNonQuery()

                    ' Left in sqlStr for the common execution after the branches.
                    sqlStr = "UPDATE Patinsurance Set Ins_Policyno = '" & PolicyNo.Replace("'", "''") & "',Inc_Memberid='" & CardNo.Replace("'", "''") & "' " & _
                        "WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "'"
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If
                Else
                    ' Any other ModuleName updates only the patient's policy and member numbers.
                    sqlStr = "UPDATE Patinsurance Set Ins_Policyno = '" & PolicyNo.Replace("'", "''") & "',Inc_Memberid='" & CardNo.Replace("'", "''") & "' " & _
                        "WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "'"
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If

                End If

            End If

            ' Pharmacy bills can also arrive with OPIP "PBL". This path builds the same two
            ' statements as the "OP"/"PBL" path.
            If OPIP = "PBL" AndAlso ModuleName = "PBL" Then
                'added on 16/06
                sqlStr = "Update Pbillmast Set Bmc_Insclame ='" & ClaimNo.Replace("'", "''") & "'"
                sqlStr = sqlStr & ",Ins_Phapprovalcode = '" & ApprovalCode & "' "
                sqlStr = sqlStr & " Where ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "' and bmc_slno='" & ModuleNo & "'"

                If hospcode = "Y" Then
                    sqlStr = sqlStr & " AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                oComm.CommandText = sqlStr
                oComm.ExecuteNonQuery()

                sqlStr = "UPDATE Patinsurance Set Ins_Policyno = '" & PolicyNo.Replace("'", "''") & "',Inc_Memberid='" & CardNo.Replace("'", "''") & "' " & _
                    "WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "'"
                If hospcode = "Y" Then
                    sqlStr = sqlStr & " AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            End If


            ' Inpatient order: Patinsurance, the admission approval code, the optional room and
            ' encounter codes, then the discharge bill claim, which runs last through the common
            ' ExecuteNonQuery.
            If OPIP = "IP" Then
                sqlStr = "UPDATE Patinsurance Set Ins_Policyno = '" & PolicyNo.Replace("'", "''") & "',Inc_Memberid = '" & CardNo.Replace("'", "''") & "' " & _
                            "WHERE ins_slno = '" & InsuranceNo & "' AND PT_NO='" & PtNo & "' "
                If hospcode = "Y" Then
                    sqlStr = sqlStr & " AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                oComm.CommandText = sqlStr
                oComm.ExecuteNonQuery()

                ' The admission row is keyed by IpNo, and its hospital column is IPC_MHCODE rather
                ' than MH_CODE.
                sqlStr = "Update Ipadmiss Set Ipc_Inspprovalcode = '" & ApprovalCode & "' "
                sqlStr = sqlStr & "  Where Ip_No = '" & IpNo & "'  "

                If hospcode = "Y" Then
                    sqlStr = sqlStr & " AND IPC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                oComm.CommandText = sqlStr
                oComm.ExecuteNonQuery()
                'added on 06/05
                If Romcode <> "" Then
                    ' The room code is written only when Romcode is non-empty, so an empty
                    ' argument keeps the stored value.
                    sqlStr = "Update Ipadmiss Set IPN_RMCODE  = '" & Romcode & "' "
                    sqlStr = sqlStr & "  Where Ip_No = '" & IpNo & "'  "
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND IPC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If
                    oComm.CommandText = sqlStr
                    oComm.ExecuteNonQuery()
                End If
                'added on 08/05
                If encounter <> "" Then
                    ' The encounter code is written only when encounter is non-empty.
                    sqlStr = "Update Ipadmiss Set IPC_ECCODE  = '" & encounter & "' "
                    sqlStr = sqlStr & "  Where Ip_No = '" & IpNo & "'  "
                    If hospcode = "Y" Then
                        sqlStr = sqlStr & " AND IPC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                    End If
                    oComm.CommandText = sqlStr
                    oComm.ExecuteNonQuery()
                End If

                ' The discharge bill is matched on ModuleNo, IpNo and PtNo together.
                sqlStr = "UPDATE disbillmast Set Dmc_Insclaim = '" & ClaimNo.Replace("'", "''") & "' " & _
                "WHERE DMC_SLNO = '" & ModuleNo & "' And IP_NO = '" & IpNo & "' AND PT_NO = '" & PtNo & "' and dmc_slno='" & ModuleNo & "' "
                If hospcode = "Y" Then
                    sqlStr = sqlStr & " AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If

            End If
            ' Runs whichever statement the branches left last in sqlStr.
            oComm.CommandText = sqlStr
            oComm.ExecuteNonQuery()

            'added on 30/06
            If emirateid <> "" Then
                ' The Emirates ID update is keyed only by patient number, with no hospital filter.
                sqlStr = "Update patient set PTC_CIVILCARDNO='" & emirateid & "' where pt_no='" & PtNo & "' "
                oComm.CommandText = sqlStr
                oComm.ExecuteNonQuery()
            End If

            ' Commit is reached only when every statement above ran without an exception.
            otrans.Commit()
            Return True
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' otrans is still Nothing when the failure happened before BeginTransaction, for
            ' example on Open.
            If otrans IsNot Nothing Then otrans.Rollback()
            Return False
        Finally
            ' Runs on both the return and the failure path, releasing the command and the
            ' connection.
            oComm.Dispose()
            Ocon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the approval, policy, card and claim details for one admission's discharge bills
    ''' joined to the insurance, policy and TPA masters. The result is an empty table when nothing
    ''' matches and Nothing after a logged failure.
    ''' </summary>
    Public Function GetIPPolicyDetails(ByVal InsuranceNo As String, ByVal IpNo As String, ByVal PtNo As String, Optional ByVal tpain As String = "", Optional ByVal topup As String = "") As DataTable
        Dim ObjDt As New Data.DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Ocon As OleDbConnection
        Dim oComm As New OleDbCommand
        Ocon = New OleDbConnection
        Dim sqlStr As String = ""
        Dim multi As String
        ' A missing "Multi" setting is treated as "N".
        multi = ConfigurationManager.AppSettings("Multi")

        If IsNothing(multi) Then
            multi = "N"
        End If


        Try
            InsuranceNo = Replace(InsuranceNo, "'", "''")
            IpNo = Replace(IpNo, "'", "''")
            PtNo = Replace(PtNo, "'", "''")
            Ocon.ConnectionString = ObjAppSettings.GetConnectionString
            Ocon.Open()
            oComm.Connection = Ocon
            Dim hospcode As Object
            ' Held as Object, so the comparisons with "Y" below are late-bound; a missing session
            ' value does not equal "Y".
            hospcode = HttpContext.Current.Session("CentralHospital")

            sqlStr = "SELECT i.Ipc_Inspprovalcode ApprovalCode,p.Ins_Policyno,p.Inc_Memberid Cardno,d.Dmc_Insclaim ClaimNo,INSURANCEMASTER.INC_DESC,INSURANCEMASTER.INC_PAYERID,"

            ' Only a multi-hospital setup at a central hospital with tpain "T" reads the receiver
            ' ID from TPAMASTER. Every other case reads it from INSURANCEMASTER, so the column
            ' name in the result differs accordingly.
            If multi = "Y" And hospcode = "Y" Then
                If tpain = "I" Then
                    sqlStr = sqlStr & "INSURANCEMASTER.INC_RECEIVERID"
                ElseIf tpain = "T" Then
                    sqlStr = sqlStr & "TPAMASTER.TPC_RECEIVERID"
                Else
                    sqlStr = sqlStr & "INSURANCEMASTER.INC_RECEIVERID"
                End If
            Else
                sqlStr = sqlStr & "INSURANCEMASTER.INC_RECEIVERID"
            End If
            ' nvl turns missing room and encounter codes into empty strings, so callers get no
            ' null in those columns.
            sqlStr = sqlStr & ",Policymaster.POC_NAME,TPAMASTER.TPA_NAME,nvl(i.IPN_RMCODE,'')RMCODE,nvl(IPC_ECCODE,'')IPC_ECCODE  " & _
             "FROM patinsurance p,disbillmast d,ipadmiss i,INSURANCEMASTER,Policymaster,TPAMASTER " & _
             "WHERE i.ip_no = d.ip_no " & _
             "AND d.DMC_CANCEL IS NULL "
            ' topup "Y" links the insurance row through the bill's co-pay insurance serial.
            ' Otherwise it is linked through the admission's own insurance serial.
            If topup = "Y" Then
                sqlStr = sqlStr & "AND d.DMC_COPAYDED_INSSLNO(+) = p.ins_slno "
            Else
                sqlStr = sqlStr & "AND i.INS_SLNO = p.ins_slno(+) "
            End If
            sqlStr = sqlStr & "AND i.PT_NO = p.PT_NO(+) " & _
                 "AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) " & _
                 "AND Policymaster.PO_CODE(+) = p.PO_CODE "
            ' With "Multi" = "N", the policy must belong to the same insurer. At a central
            ' hospital with "Multi" = "Y", the policy is limited to the session hospital and
            ' linked by insurer for "I" or by TPA for "T". Any other tpain adds no link.
            If multi = "N" Then
                sqlStr = sqlStr & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
            ElseIf multi = "Y" And hospcode = "Y" Then
                sqlStr = sqlStr & "AND POLICYMASTER.MH_CODE='" & HttpContext.Current.Session("HoCode").ToString.Trim & "' "
                If tpain = "I" Then
                    sqlStr = sqlStr & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                ElseIf tpain = "T" Then
                    sqlStr = sqlStr & " AND TPAMASTER.TP_CODE = POLICYMASTER.TP_CODE "
                End If
            End If
            ' The patient and admission numbers always restrict the rows.
            sqlStr = sqlStr & "AND TPAMASTER.TP_CODE(+) = p.TP_CODE " & _
                "AND p.PT_NO = '" & PtNo & "'  AND d.ip_no = '" & IpNo & "' "

            ' An empty InsuranceNo leaves out this filter and returns every matching insurance row
            ' for the admission.
            If InsuranceNo <> "" Then
                sqlStr = sqlStr & " AND p.ins_slno = '" & InsuranceNo & "'"
            End If
            oComm.CommandText = sqlStr
            ' The reader is closed by Using after Load, before the connection is disposed in
            ' Finally.
            Using odr As OleDbDataReader = oComm.ExecuteReader
                ObjDt.Load(odr)
            End Using
            Return ObjDt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, which marks a failure, separately from an empty
            ' table, which means no rows.
            Return Nothing
        Finally
            oComm.Dispose()
            Ocon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one patient insurance row by serial, with names and descriptions from the TPA,
    ''' patient, insurer, policy, organisation and scheme tables.
    ''' </summary>
    Public Function LoadInsDetails(ByVal InsuranceNo As String, Optional ByVal tpain As String = "") As DataTable
        Dim ObjDt As New Data.DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Ocon As OleDbConnection
        Dim oComm As New OleDbCommand
        Ocon = New OleDbConnection
        Dim sqlStr As String = ""
        Dim multi As String
        multi = ConfigurationManager.AppSettings("Multi")

        If IsNothing(multi) Then
            multi = "N"
        End If

        Try
            InsuranceNo = Replace(InsuranceNo, "'", "''")
            Ocon.ConnectionString = ObjAppSettings.GetConnectionString
            Ocon.Open()
            oComm.Connection = Ocon
            Dim hospcode As Object
            hospcode = HttpContext.Current.Session("CentralHospital")
            ' All conditions sit inside one parenthesis opened after WHERE, which the serial
            ' filter at the end closes.
            sqlStr = "SELECT PATINSURANCE.*, " & _
                    "  TPAMASTER.TPA_NAME, " & _
                    "  PATIENT.PTC_PTNAME, " & _
                    "  INSURANCEMASTER.INC_DESC, " & _
                    "  INSURANCEMASTER.INC_REMARKS, " & _
                    "  INSURANCEMASTER.INC_STATUS, " & _
                    "  INSURANCEMASTER.INC_WEBSITE, " & _
                    "  INSURANCEMASTER.IND_EDDATE, " & _
                    "  POLICYMASTER.POC_NAME, " & _
                    "  POLICYMASTER.POC_TYPE, " & _
                    "  ORGANISATION.ORC_DESC , " & _
                    "  ORGANISATION.ORC_ALIAS, " & _
                    "  ORGANISATION.ORC_SERVICE, " & _
                    "  SCHEMEMAST.SCC_DESC " & _
                    "FROM TPAMASTER, " & _
                    "  PATINSURANCE, " & _
                    "  PATIENT, " & _
                    "  INSURANCEMASTER, " & _
                    "  POLICYMASTER, " & _
                    "  ORGANISATION, " & _
                    "  SCHEMEMAST " & _
                    "WHERE ( (PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+)) " & _
                    "AND (PATIENT.PT_NO(+)            = PATINSURANCE.PT_NO) "

            ' The scheme is reached through the policy, not through PATINSURANCE.
            sqlStr = sqlStr & "AND POLICYMASTER.SC_CODE=SCHEMEMAST.SC_CODE(+) "

            sqlStr = sqlStr & "AND (PATINSURANCE.IN_CODE     = INSURANCEMASTER.IN_CODE(+)) " & _
            "AND (PATINSURANCE.PO_CODE     = POLICYMASTER.PO_CODE(+)) " & _
            "AND (PATINSURANCE.OR_CODE     = ORGANISATION.OR_CODE(+)) "

            ' Same "Multi" rules as in GetIPPolicyDetails, except that here any tpain other than
            ' "I", including an empty one, links the policy by TPA.
            If multi = "N" Then
                sqlStr = sqlStr & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
            ElseIf multi = "Y" And hospcode = "Y" Then
                sqlStr = sqlStr & "AND POLICYMASTER.MH_CODE='" & HttpContext.Current.Session("HoCode").ToString.Trim & "' "
                If tpain = "I" Then
                    sqlStr = sqlStr & " AND INSURANCEMASTER.IN_CODE = POLICYMASTER.IN_CODE "
                Else
                    sqlStr = sqlStr & " AND TPAMASTER.TP_CODE = POLICYMASTER.TP_CODE "
                End If
            End If


            ' The closing parenthesis here matches the one opened after WHERE.
            sqlStr = sqlStr & "AND PATINSURANCE.INS_SLNO     ='" & InsuranceNo & "')"
            oComm.CommandText = sqlStr
            Using odr As OleDbDataReader = oComm.ExecuteReader
                ObjDt.Load(odr)
            End Using
            Return ObjDt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure is logged and returned as Nothing, while a serial that matches no row
            ' gives an empty table.
            Return Nothing
        Finally
            oComm.Dispose()
            Ocon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the diagnosis-mandatory setting from INSURANCEPARAM for the session hospital.
    ''' </summary>
    Public Function GetICDMandatoryDL() As DataTable
        Dim ObjDt As New Data.DataTable
        Dim ObjAppSettings As New AppSettings
        Dim Ocon As OleDbConnection
        Dim oComm As New OleDbCommand
        Ocon = New OleDbConnection
        Dim sqlStr As String = ""
        Try
            Ocon.ConnectionString = ObjAppSettings.GetConnectionString
            Ocon.Open()
            oComm.Connection = Ocon
            ' Filters by "hoCode" whatever the "CentralHospital" flag holds, so an unset session
            ' code returns no row.
            sqlStr = "SELECT INC_DIAGMANDATORY FROM INSURANCEPARAM WHERE MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
            oComm.CommandText = sqlStr
            Using odr As OleDbDataReader = oComm.ExecuteReader
                ObjDt.Load(odr)
            End Using
            Return ObjDt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing, which marks a logged failure, apart from an empty table,
            ' which means no setting row.
            Return Nothing
        Finally
            oComm.Dispose()
            Ocon.Dispose()
        End Try
    End Function

End Class
