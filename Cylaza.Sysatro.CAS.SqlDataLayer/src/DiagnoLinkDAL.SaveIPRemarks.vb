' Records remarks, modifier and an insurance approval code on one charge line, picking the table
' from a module code, and can add an audit row, all inside one OleDb transaction. For each known
' module the method runs a remarks update, then an approval-code update on the same line, then,
' when an ApplogDto is given and both updates touched exactly one row, an APPLOG insert. When the
' session's CentralHospital flag is "Y", each update is also limited to the session's hoCode
' hospital, so the method must run inside an ASP.NET request with session state. Any exception is
' logged through AppSettings, the transaction is rolled back and False is returned; otherwise the
' work is committed and True is returned.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DiagnoLinkDAL
    ''' <summary>
    ''' ModType picks one of nine tables; any other value leaves the statement text empty. Every
    ''' branch's second update sets the approval column without a condition, so a caller that omits
    ''' ApprovalCode overwrites the stored approval code with an empty string.
    ''' </summary>
    Public Function SaveIPRemarks(ByVal ModType As String, ByVal Serial As String, ByVal Remarks As String, ByVal Modifier As String, ByVal IPActivity As String, Optional ByVal ApprovalCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal Toothno As String = "", Optional ByVal pdcode As String = "", Optional ByVal _ApplogDTO As Core.ApplogDto = Nothing, Optional Drgproccode As String = "", Optional ByVal reqcode As String = "") As Boolean
        Dim oTrans As OleDbTransaction
        Dim appln As AppSettings
        Dim con As OleDbConnection
        Dim cmd As New OleDbCommand
        con = New OleDbConnection
        appln = New AppSettings
        Dim strTxt As String = ""
        ' cn and cn1 hold the row counts of the remarks update and the approval update; the audit
        ' row is written only when both are exactly 1.
        Dim cn, cn1 As Integer
        cn = 0
        cn1 = 0

        ' These values are reused in several statements, so their quotes are doubled once here,
        ' turning A'B into A''B inside the SQL literal; Remarks, Modifier, ApprovalCode and
        ' Toothno are doubled where they are used instead.
        Serial = Replace(Serial, "'", "''")
        IPActivity = Replace(IPActivity, "'", "''")
        pdcode = Replace(pdcode, "'", "''")
        Drgproccode = Replace(Drgproccode, "'", "''")
        reqcode = Replace(reqcode, "'", "''")

        Try
            con.ConnectionString = appln.GetConnectionString()
            con.Open()
            cmd.Connection = con
            'New Transaction
            oTrans = con.BeginTransaction()
            ' Both updates and the audit insert run on this one command, so they share the
            ' transaction and commit or roll back together.
            cmd.Transaction = oTrans
            Dim CH As String
            ' A missing session key leaves CH as Nothing, which is not equal to "Y", so no
            ' hospital filter is added.
            CH = HttpContext.Current.Session("CentralHospital")
            If ModType = "SVR" Then
                ' Each branch first sets remarks and modifier on the line matched by its serial
                ' column and activity id column.
                strTxt = " UPDATE Patservice SET SVC_REMARKS = '" + Remarks.Replace("'", "''") + "',SVC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                ' An empty Drgproccode leaves SVC_CPTCODE out of the SET list, so its stored value
                ' is kept.
                If Drgproccode <> "" Then
                    strTxt = strTxt & ",SVC_CPTCODE='" + Drgproccode + "' "
                End If
                strTxt = strTxt + " WHERE Sv_Slno = '" + Serial + "' AND SVC_ACTIVITYID = '" + IPActivity + "'  "
                ' The hospital filter column has a different name in each table, here SVC_MHCODE,
                ' and each branch repeats the same name in its second update.
                If CH = "Y" Then
                    strTxt = strTxt & "AND SVC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                ' The second statement is only built here; it runs after the If block, at the
                ' shared execute step.
                strTxt = "UPDATE Patservice Set Patservice.SVC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Patservice.Sv_Slno = '" + Serial + "' AND SVC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Patservice.SVC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "RMR" Then
                strTxt = " UPDATE Disrmrentdetl SET RDC_REMARKS = '" + Remarks.Replace("'", "''") + "',RDC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE RM_SLNO = '" + Serial + "' AND RDC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND RDC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Disrmrentdetl Set Disrmrentdetl.RDC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Disrmrentdetl.RM_SLNO = '" + Serial + "' AND RDC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Disrmrentdetl.RDC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "OTH" Then
                ' OTH and SUR both write PSC_ columns, but to different tables, and their hospital
                ' filters use POC_MHCODE and PTC_MHCODE.
                strTxt = " UPDATE Patsurother SET PSC_REMARKS = '" + Remarks.Replace("'", "''") + "',PSC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE Sr_Slno = '" + Serial + "' AND SRC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND POC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Patsurother Set Patsurother.PSC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Patsurother.Sr_Slno = '" + Serial + "' AND SRC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Patsurother.POC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "BIL" Then
                strTxt = " UPDATE billdetl SET BDC_REMARKS = '" + Remarks.Replace("'", "''") + "',BDC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                ' An empty reqcode leaves bdc_reqdocode out of the SET list, so its stored value
                ' is kept.
                If reqcode <> "" Then
                    strTxt = strTxt & ",bdc_reqdocode=  '" + reqcode + "' "
                End If
                strTxt = strTxt + " WHERE BMC_SLNO = '" + Serial + "' AND BDC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                ' Unlike the other modules, the BIL approval update matches on pd_code instead of
                ' the activity id, and it also overwrites BDC_TOOTHNO, with an empty string when
                ' Toothno is omitted.
                strTxt = "UPDATE Billdetl Set Billdetl.Ins_Approvalcode = '" + ApprovalCode.Replace("'", "''") + "',BDC_TOOTHNO='" + Toothno.Replace("'", "''") + "' WHERE BMC_SLNO='" + Serial + "' and billdetl.pd_code='" + pdcode + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "PBL" Then
                strTxt = " UPDATE pbilldetl SET PBC_REMARKS = '" + Remarks.Replace("'", "''") + "',PBC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE BMC_SLNO = '" + Serial + "' AND BDC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()

                ' For PBL the approval code goes to INS_PHDTLAPPROVALCODE, filtered by the same
                ' serial and activity id as the remarks update.
                strTxt = "UPDATE pbilldetl Set pbilldetl.INS_PHDTLAPPROVALCODE = '" + ApprovalCode.Replace("'", "''") + "' WHERE BMC_SLNO='" + Serial + "' AND BDC_ACTIVITYID='" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND MH_CODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "VST" Then
                strTxt = " UPDATE Patvisit SET VSC_REMARKS = '" + Remarks.Replace("'", "''") + "',VSC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE Vs_Slno = '" + Serial + "' AND VSC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND IVC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Patvisit Set Patvisit.VSC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Patvisit.Vs_Slno = '" + Serial + "' AND VSC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Patvisit.IVC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "NUR" Then
                strTxt = " UPDATE Disroomdetl SET DRC_REMARKS = '" + Remarks.Replace("'", "''") + "',DRC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE RM_SLNO = '" + Serial + "' AND DRC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND DRC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Disroomdetl Set Disroomdetl.DRC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Disroomdetl.RM_SLNO = '" + Serial + "' AND DRC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Disroomdetl.DRC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "SUR" Then
                strTxt = " UPDATE Patsurgery SET PSC_REMARKS = '" + Remarks.Replace("'", "''") + "',PSC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE Sr_Slno = '" + Serial + "' AND SRC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Patsurgery Set Patsurgery.SRC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Patsurgery.Sr_Slno = '" + Serial + "' AND SRC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Patsurgery.PTC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "SURD" Then
                strTxt = " UPDATE Patsurdetl SET PSC_REMARKS = '" + Remarks.Replace("'", "''") + "',PSC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE Sr_Slno = '" + Serial + "' AND SRC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND PDC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Patsurdetl Set Patsurdetl.PSC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Patsurdetl.Sr_Slno = '" + Serial + "' AND SRC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Patsurdetl.PDC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            ElseIf ModType = "CAN" Then
                strTxt = " UPDATE Canbillmast SET CMC_REMARKS = '" + Remarks.Replace("'", "''") + "',CMC_MODIFIER = '" + Modifier.Replace("'", "''") + "'"
                strTxt = strTxt + " WHERE Cmc_Slno = '" + Serial + "' AND CMC_ACTIVITYID = '" + IPActivity + "'  "
                If CH = "Y" Then
                    strTxt = strTxt & "AND CMC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
                cmd.CommandText = strTxt
                cn = cmd.ExecuteNonQuery()
                strTxt = "UPDATE Canbillmast Set Canbillmast.CMC_INSAPPROVALCODE  = '" + ApprovalCode.Replace("'", "''") + "' WHERE Canbillmast.Cmc_Slno = '" + Serial + "' AND CMC_ACTIVITYID='" + IPActivity + "'   "
                If CH = "Y" Then
                    strTxt = strTxt & "AND Canbillmast.CMC_MHCODE = '" & HttpContext.Current.Session("hoCode") & "' "
                End If
            End If
            ' This runs the approval update built by the matched branch. For an unknown ModType,
            ' strTxt is still empty, so ExecuteNonQuery throws and the catch returns False.
            cmd.CommandText = strTxt
            cn1 = cmd.ExecuteNonQuery()
            ' With no DTO, the empty branch skips straight to the commit and no audit row is
            ' written.
            If _ApplogDTO Is Nothing Then
            ElseIf cn = 1 And cn1 = 1 Then
                ' Any other count, such as 0 when no line matched or 2 when several did, still
                ' commits the updates but writes no audit row.
                With _ApplogDTO
                    strTxt = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    strTxt += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE  "
                    ' OleDb binds the ? placeholders by position, so the AddWithValue calls must
                    ' stay in column order. APD_DATE takes SYSDATE and has no placeholder, which
                    ' leaves 15 parameters for 16 columns.
                    strTxt += ", apc_mhcode , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) VALUES ( ? , SYSDATE ,  ? ," _
                         & "to_date( ?,'dd/mm/yyyy hh12:mi:ss AM'), " _
                         & "? , ? , ? , ? , " _
                          & " ? , ? , ? , ? , ?,?,?,?  )  "
                    cmd.CommandText = strTxt
                    ' The command object is reused from the updates, so its parameter list is
                    ' reset before binding.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("APC_MODULE", Convert.ToString(.APC_MODULE))
                    cmd.Parameters.AddWithValue("APC_DOCNO", Convert.ToString(.APC_DOCNO))
                    ' The invariant culture and the hh…tt pattern match the Oracle mask hh12:mi:ss
                    ' AM; for example, a time of 14:07:09 is sent as 02:07:09 PM.
                    cmd.Parameters.AddWithValue("APD_DOCDATE", .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("APC_TYPE", Convert.ToString(.APC_TYPE))
                    cmd.Parameters.AddWithValue("APC_BEFORE", Convert.ToString(.APC_BEFORE))
                    cmd.Parameters.AddWithValue("APC_ACTION", Convert.ToString(.APC_ACTION))
                    cmd.Parameters.AddWithValue("APC_AFTER", Convert.ToString(.APC_AFTER))
                    cmd.Parameters.AddWithValue("PT_NO", Convert.ToString(.PT_NO))
                    cmd.Parameters.AddWithValue("US_CODE", Convert.ToString(.US_CODE))
                    cmd.Parameters.AddWithValue("APC_REASON", Convert.ToString(.APC_REASON))
                    cmd.Parameters.AddWithValue("CREATED_US_CODE", Convert.ToString(.CREATED_US_CODE))
                    cmd.Parameters.AddWithValue("apc_mhcode", Convert.ToString(.apc_mhcode))
                    cmd.Parameters.AddWithValue("APC_MACHINE", Convert.ToString(.APC_MACHINE))
                    cmd.Parameters.AddWithValue("APC_OSUSER", Convert.ToString(.APC_OSUSER))
                    cmd.Parameters.AddWithValue("APC_MODULEFROM", Convert.ToString(.APC_MODULEFROM))
                    cmd.ExecuteNonQuery()
                End With
            End If

            '''' commit changes
            oTrans.Commit()
            ' The commit is reached only after every statement succeeded, and the Finally block
            ' still runs after this Return.
            Return True

        Catch Ex As Exception
            ' Building the log text reads HttpContext.Current.Request, so the catch itself also
            ' needs a live request.
            appln.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' oTrans is still Nothing when the connection fails to open, because BeginTransaction
            ' was never reached, so there is nothing to roll back.
            If oTrans IsNot Nothing Then
                If oTrans IsNot Nothing Then oTrans.Rollback()
            End If
            Return False
        Finally
            ' This runs after either Return, so the command and connection are released on success
            ' and on failure.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
