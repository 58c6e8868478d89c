' Stamps one bill row as first-reviewed, second-reviewed or audited by running one parameterised
' UPDATE inside a transaction. The review stage, the OP/IP/PBL category, the module code and the
' top-up flag together choose the table and the date/user column pair. The row is matched by
' serial number, and also by a hospital code from the session when the session's central-hospital
' flag is "Y". The date comes from the database's SYSDATE and the user from the caller. The method
' returns True after commit, or logs, rolls back and returns False on any exception.
Imports Cylaza.Sysatro.CAS.CoreObjects
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class DiagnoLinkDAL

    ''' <summary>
    ''' Page must be "FirstReview", "SecReview" or "Auditing", and OPIP must be "OP", "PBL" or "IP".
    ''' Under OP, ModuleNo picks Receiptmast (OPR), opbillmast (OPC), pbillmast (PBL) or billmast
    ''' (BIL). Only topup "N" (regular columns) or "Y" (TPUP columns) selects a SET clause, so the
    ''' default "" never does.
    ''' </summary>
    Public Function SaveConfirmReview(ByVal ModuleNo As String, ByVal Slno As String, ByVal Page As String, ByVal OPIP As String, Optional ByVal topup As String = "", Optional ByVal uscode As String = "") As Boolean
        Dim AppSettings As AppSettings = New AppSettings()
        Dim con As OleDbConnection
        Dim com As OleDbCommand = New OleDbCommand()
        Dim trans As OleDbTransaction = Nothing
        con = New OleDbConnection()

        ' Holds the session's "CentralHospital" flag, not a hospital code. The code used in the
        ' filter is read separately from session "hoCode".
        Dim hoCode As String


        ' Builds up the SQL text. Page can match only one of the three stage blocks below, so at
        ' most one block writes the SET part.
        Dim tmpval As String = ""
        Try
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            com.Connection = con
            ' OleDb needs the command's Transaction set whenever its connection has an open
            ' transaction, so the assignment that follows must stay in place.
            trans = con.BeginTransaction()
            com.Transaction = trans

            ' Only the exact value "Y" adds the hospital filter later. A missing session entry
            ' leaves the filter off.
            hoCode = CStr(HttpContext.Current.Session("CentralHospital"))
            ' Example: "FirstReview", "OP", "OPC", "Y" gives "update opbillmast set
            ' OPD_TPUPFIRSTREVDT=SYSDATE,OPC_TPUPFIRSTREVUSCODE = ? where opc_slno= ? ".
            If Page = "FirstReview" Then
                If OPIP = "OP" Then
                    If ModuleNo = "OPR" Then
                        If topup = "N" Then
                            tmpval = "update  Receiptmast set RPD_FIRSTREVIEWDT=SYSDATE,RPC_FIRSTREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  Receiptmast set RPD_TPUPFIRSTREVDT=SYSDATE,RPC_TPUPFIRSTREVUSCODE = ? "
                        End If
                        ' The WHERE clause is appended after the topup branch, whatever topup
                        ' holds, so every branch ends with the serial-number placeholder as the
                        ' last "?" before any hospital filter.
                        tmpval = tmpval & " where rpc_slno= ? "
                    ElseIf ModuleNo = "OPC" Then
                        If topup = "N" Then
                            tmpval = "update  opbillmast set OPD_FIRSTREVIEWDT=SYSDATE,OPC_FIRSTREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  opbillmast set OPD_TPUPFIRSTREVDT=SYSDATE,OPC_TPUPFIRSTREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where opc_slno= ? "
                    ElseIf ModuleNo = "PBL" Then
                        If topup = "N" Then
                            tmpval = "update  pbillmast set BMD_FIRSTREVIEWDT=SYSDATE,BMC_FIRSTREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  pbillmast set BMD_TPUPFIRSTREVDT=SYSDATE,BMC_TPUPFIRSTREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    ElseIf ModuleNo = "BIL" Then
                        If topup = "N" Then
                            tmpval = "update  billmast set BMD_FIRSTREVIEWDT=SYSDATE,BMC_FIRSTREVIEWUSCODE  = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  billmast set BMD_TPUPFIRSTREVDT=SYSDATE,BMC_TPUPFIRSTREVUSCODE  = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    End If
                ElseIf OPIP = "PBL" Then
                    ' Under category PBL, only module PBL builds SQL. The text is identical to the
                    ' OP/PBL branch, so both routes update pbillmast the same way.
                    If ModuleNo = "PBL" Then
                        If topup = "N" Then
                            tmpval = "update  pbillmast set BMD_FIRSTREVIEWDT=SYSDATE,BMC_FIRSTREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  pbillmast set BMD_TPUPFIRSTREVDT=SYSDATE,BMC_TPUPFIRSTREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    End If
                ElseIf OPIP = "IP" Then
                    ' The IP category ignores ModuleNo entirely and always targets disbillmast,
                    ' keyed by DMC_SLNO.
                    If topup = "N" Then
                        tmpval = "update  disbillmast  set DMD_FIRSTREVIEWDT=SYSDATE,DMC_FIRSTREVIEWUSCODE = ? "
                    ElseIf topup = "Y" Then
                        tmpval = "update  disbillmast  set DMD_TPUPFIRSTREVDT=SYSDATE,DMC_TPUPFIRSTREVUSCODE = ? "
                    End If
                    tmpval = tmpval & " where DMC_SLNO= ? "
                End If
            End If
            ' Mirrors the first-review block column for column, using the SECREVIEW and TPUPSECREV
            ' date and user columns.
            If Page = "SecReview" Then
                If OPIP = "OP" Then
                    If ModuleNo = "OPR" Then
                        If topup = "N" Then
                            tmpval = "update  Receiptmast set RPD_SECREVIEWDT=SYSDATE,RPC_SECREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  Receiptmast set RPD_TPUPSECREVDT=SYSDATE,RPC_TPUPSECREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where rpc_slno= ? "
                    ElseIf ModuleNo = "OPC" Then
                        If topup = "N" Then
                            tmpval = "update  opbillmast set OPD_SECREVIEWDT=SYSDATE,OPC_SECREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  opbillmast set OPD_TPUPSECREVDT=SYSDATE,OPC_TPUPSECREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where opc_slno= ? "
                    ElseIf ModuleNo = "PBL" Then
                        If topup = "N" Then
                            tmpval = "update  pbillmast set BMD_SECREVIEWDT=SYSDATE,BMC_SECREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  pbillmast set BMD_TPUPSECREVDT=SYSDATE,BMC_TPUPSECREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    ElseIf ModuleNo = "BIL" Then
                        If topup = "N" Then
                            tmpval = "update  billmast set BMD_SECREVIEWDT=SYSDATE,BMC_SECREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  billmast set BMD_TPUPSECREVDT=SYSDATE,BMC_TPUPSECREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    End If
                ElseIf OPIP = "PBL" Then
                    If ModuleNo = "PBL" Then
                        If topup = "N" Then
                            tmpval = "update  pbillmast set BMD_SECREVIEWDT=SYSDATE,BMC_SECREVIEWUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  pbillmast set BMD_TPUPSECREVDT=SYSDATE,BMC_TPUPSECREVUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    End If
                ElseIf OPIP = "IP" Then
                    If topup = "N" Then
                        tmpval = "update  disbillmast  set DMD_SECREVIEWDT=SYSDATE,DMC_SECREVIEWUSCODE =  ? "
                    ElseIf topup = "Y" Then
                        tmpval = "update  disbillmast  set DMD_TPUPSECREVDT=SYSDATE,DMC_TPUPSECREVUSCODE =  ? "
                    End If
                    tmpval = tmpval & " where DMC_SLNO= ? "
                End If
            End If

            ' Audit stamps also set the audit flag column to the literal 'Y', alongside the date
            ' and user columns.
            If Page = "Auditing" Then
                If OPIP = "OP" Then
                    If ModuleNo = "OPR" Then
                        If topup = "N" Then
                            ' SYSDATE is evaluated by the database server, so the stamp follows
                            ' the server clock rather than the web server's.
                            tmpval = "update  Receiptmast set RPD_AUDITDT=SYSDATE , RPC_AUDIT ='Y',RPC_AUDITUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  Receiptmast set RPD_TPUPAUDITDT=SYSDATE , RPC_TPUPAUDIT ='Y',RPC_TPUPAUDITUSCODE = ? "
                        End If
                        tmpval = tmpval & " where rpc_slno= ? "
                    ElseIf ModuleNo = "OPC" Then
                        If topup = "N" Then
                            tmpval = "update  opbillmast set OPD_AUDITDT=SYSDATE , OPC_AUDIT = 'Y',OPC_AUDITUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  opbillmast set OPD_TPUPAUDITDT=SYSDATE , OPC_TPUPAUDIT = 'Y',OPC_TPUPAUDITUSCODE = ? "
                        End If
                        tmpval = tmpval & " where opc_slno= ? "
                    ElseIf ModuleNo = "PBL" Then
                        If topup = "N" Then
                            tmpval = "update  pbillmast set BMD_AUDITDT=SYSDATE , BMC_AUDIT='Y',BMC_AUDITUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  pbillmast set BMD_TPUPAUDITDT=SYSDATE , BMC_TPUPAUDIT='Y',BMC_TPUPAUDITUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    ElseIf ModuleNo = "BIL" Then
                        If topup = "N" Then
                            tmpval = "update  billmast set BMD_AUDITDT=SYSDATE , BMC_AUDIT='Y',BMC_AUDITUSCODE = ?  "
                        ElseIf topup = "Y" Then
                            tmpval = "update  billmast set BMD_TPUPAUDITDT=SYSDATE , BMC_TPUPAUDIT='Y',BMC_TPUPAUDITUSCODE = ?  "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    End If
                ElseIf OPIP = "PBL" Then
                    If ModuleNo = "PBL" Then
                        If topup = "N" Then
                            tmpval = "update  pbillmast set BMD_AUDITDT=SYSDATE , BMC_AUDIT='Y',BMC_AUDITUSCODE = ? "
                        ElseIf topup = "Y" Then
                            tmpval = "update  pbillmast set BMD_TPUPAUDITDT=SYSDATE , BMC_TPUPAUDIT='Y',BMC_TPUPAUDITUSCODE = ? "
                        End If
                        tmpval = tmpval & " where bmc_slno= ? "
                    End If
                ElseIf OPIP = "IP" Then
                    If topup = "N" Then
                        tmpval = "update  disbillmast  set DMD_AUDITDT=SYSDATE , DMC_AUDIT='Y',DMC_AUDITUSCODE = ?  "
                    ElseIf topup = "Y" Then
                        tmpval = "update  disbillmast  set DMD_TPUPAUDITDT=SYSDATE , DMC_TPUPAUDIT='Y',DMC_TPUPAUDITUSCODE = ?  "
                    End If
                    tmpval = tmpval & " where DMC_SLNO= ? "
                End If
            End If

            ' This is appended after the WHERE, so its placeholder is always the last one in the
            ' text.
            If hoCode = "Y" Then
                tmpval = tmpval & " AND MH_CODE = ? "
            End If

            ' OleDb binds "?" placeholders by position, not by name. Parameters must therefore be
            ' added in text order: user code, serial number, then hospital code. This condition
            ' matches the SET branches, so the user-code value is added only when a SET clause
            ' with its "?" exists. If() turns a Nothing argument into "".
            If topup = "N" OrElse topup = "Y" Then
                com.Parameters.AddWithValue("?", If(uscode, ""))
            End If
            ' The serial number is bound as a string; the shown code does no conversion to a
            ' number type.
            com.Parameters.AddWithValue("?", If(Slno, ""))
            If hoCode = "Y" Then
                ' Convert.ToString returns "" for a missing session value, so the filter then
                ' compares MH_CODE with an empty string.
                com.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            com.CommandText = tmpval
            ' The affected-row count is discarded. An update that matches no row still commits and
            ' returns True.
            com.ExecuteNonQuery()
            trans.Commit()
            Return True
        Catch ex As Exception
            ' The log entry includes the class name, method name, exception message and the
            ' request's raw URL, so it needs an active HttpContext.
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' trans is still Nothing if the connection failed to open or the transaction never
            ' began; in that case there is nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            ' Runs on both the success and failure paths. Disposing the connection also closes it.
            com.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
