' Saves a remark and modifier onto the rows matched by a serial and activity id, and for some
' modules an insurance approval code, inside one OleDb transaction, then may write an audit row. A
' module code chooses the table and key columns. Each UPDATE is built as text with single quotes
' doubled, and is narrowed to the session's hospital code when the session marks a central
' hospital. One statement runs inside the branch and a second runs after it. The audit insert
' depends on both statements affecting exactly one row, and everything commits together or rolls
' back on any exception.
Imports Microsoft.VisualBasic
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web

Partial Public Class DiagnoLinkDAL


    ''' <summary>
    ''' Returns True once the transaction commits, even if the updates matched no rows, and False
    ''' after any exception. It must run inside an ASP.NET request with session state, because
    ''' HttpContext.Current is read for the hospital filter and for error logging. Remarks,
    ''' Modifier, ApprovalCode and Toothno are escaped with the String.Replace instance method, so
    ''' passing Nothing for them, in the branches that use them, ends in the Catch.
    ''' </summary>
    Public Function SaveOPRemarks(ByVal ModuleName As String, ByVal Serial As String, ByVal Remarks As String, ByVal Modifier As String, ByVal OPActivity As String, ByVal ModuleNo As String, Optional ByVal ApprovalCode As String = "", Optional ByVal Toothno As String = "", Optional ByVal pdcode As String = "", Optional ByVal _ApplogDTO As ApplogDto = Nothing, Optional ByVal reqcode As String = "") As Boolean
        Dim cmd As New OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Sqltrans As OleDbTransaction = Nothing
        Dim Appsetting As New AppSettings
        Dim mhCode As String = ""
        Dim status As String = ""
        Dim retValue As Integer = 0
        Dim retvalue1 As Integer = 0
        Dim result As Boolean

        Try
            conn.ConnectionString = Appsetting.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Sqltrans = conn.BeginTransaction()
            cmd.Transaction = Sqltrans

            ' Only the exact value "Y" adds the hospital-code filter. A missing session entry
            ' leaves status as Nothing, which compares unequal to "Y", so the updates then match
            ' the key across all hospital codes.
            status = HttpContext.Current.Session("CentralHospital")

            If ModuleName = "PBL" Then

                mhCode = " UPDATE pbilldetl SET PBC_REMARKS = '" & Remarks.Replace("'", "''") & "',PBC_MODIFIER = '" & Modifier.Replace("'", "''") & "'"
                ' The WHERE text ends with a space because the optional hospital clause that
                ' follows starts directly with AND.
                mhCode = mhCode & " WHERE BMC_SLNO = '" & Replace(Serial, "'", "''") & "' AND BDC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "' "
                If status = "Y" Then

                    mhCode = mhCode & "AND MH_CODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If


                ' The remarks update runs here. The approval-code statement built next is executed
                ' by the shared call after the If block, not in this branch.
                cmd.CommandText = mhCode
                retValue = cmd.ExecuteNonQuery()
                ' This is filtered by serial and activity id, so the approval code goes only on
                ' this line of the bill. If more than one line matches, retvalue1 exceeds 1 and no
                ' applog row is written.
                mhCode = "UPDATE pbilldetl Set pbilldetl.INS_PHDTLAPPROVALCODE = '" & ApprovalCode.Replace("'", "''") & "' WHERE pbilldetl.Bmc_Slno = '" & Replace(Serial, "'", "''") & "' AND BDC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND MH_CODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If

            ElseIf ModuleName = "BIL" Then

                mhCode = " UPDATE billdetl SET BDC_REMARKS = '" & Remarks.Replace("'", "''") & "',BDC_MODIFIER = '" & Modifier.Replace("'", "''") & "'"
                ' bdc_reqdocode is set only when reqcode is non-empty. An omitted or empty value
                ' leaves the stored column unchanged.
                If reqcode <> "" Then
                    mhCode = mhCode & ",bdc_reqdocode=  '" & Replace(reqcode, "'", "''") & "' "
                End If

                mhCode = mhCode & " WHERE BMC_SLNO = '" & Replace(Serial, "'", "''") & "' AND BDC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND MH_CODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If
                cmd.CommandText = mhCode
                retValue = cmd.ExecuteNonQuery()
                ' This statement keys on serial and pd_code instead of activity id. It therefore
                ' sets the approval code and tooth number on every billdetl row of that serial
                ' with that pd_code, and more than one such row stops the audit insert.
                mhCode = "UPDATE billdetl Set billdetl.INS_APPROVALCODE = '" & ApprovalCode.Replace("'", "''") & "',BDC_TOOTHNO='" & Toothno.Replace("'", "''") & "' WHERE billdetl.BMC_SLNO = '" & Replace(Serial, "'", "''") & "' and billdetl.pd_code='" & Replace(pdcode, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND MH_CODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If
            ElseIf ModuleName = "OPR" Then

                mhCode = " UPDATE Receiptdetl SET RPC_REMARKS = '" & Remarks.Replace("'", "''") & "',RPC_MODIFIER = '" & Modifier.Replace("'", "''") & "'"
                mhCode = mhCode & " WHERE Rpc_Slno = '" & Replace(Serial, "'", "''") & "' AND RPC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND MH_CODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "
                 End If
                cmd.CommandText = mhCode
                retValue = cmd.ExecuteNonQuery()
                mhCode = "UPDATE Receiptdetl Set Receiptdetl.RPC_INSAPPROVALCODE  = '" & ApprovalCode.Replace("'", "''") & "' WHERE Receiptdetl.Rpc_Slno = '" & Replace(Serial, "'", "''") & "' and RPC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND MH_CODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If
            ElseIf ModuleName = "OTH" Then
                mhCode = " UPDATE Patsurother SET PSC_REMARKS = '" & Remarks.Replace("'", "''") & "',PSC_MODIFIER = '" & Modifier.Replace("'", "''") & "'"
                mhCode = mhCode & " WHERE Sr_Slno = '" & Replace(Serial, "'", "''") & "' AND SRC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'   "
                If status = "Y" Then

                    ' The hospital-code column name differs per table (POC_MHCODE, PTC_MHCODE,
                    ' PDC_MHCODE versus MH_CODE), so each new branch needs its own.
                    mhCode = mhCode & "AND POC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If


                cmd.CommandText = mhCode
                retValue = cmd.ExecuteNonQuery()
             ElseIf ModuleName = "SUR" Then
                mhCode = " UPDATE Patsurgery SET PSC_REMARKS = '" & Remarks.Replace("'", "''") & "',PSC_MODIFIER = '" & Modifier.Replace("'", "''") & "'"
                mhCode = mhCode & " WHERE Sr_Slno = '" & Replace(Serial, "'", "''") & "' AND SRC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND PTC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "

                End If
                cmd.CommandText = mhCode
                retValue = cmd.ExecuteNonQuery()


            ElseIf ModuleName = "SURD" Then
                mhCode = " UPDATE Patsurdetl SET PSC_REMARKS = '" & Remarks.Replace("'", "''") & "',PSC_MODIFIER = '" & Modifier.Replace("'", "''") & "'"
                mhCode = mhCode & " WHERE Sr_Slno = '" & Replace(Serial, "'", "''") & "' AND SRC_ACTIVITYID = '" & Replace(OPActivity, "'", "''") & "'  "
                If status = "Y" Then

                    mhCode = mhCode & "AND PDC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "
                End If
                cmd.CommandText = mhCode
                retValue = cmd.ExecuteNonQuery()
            End If

            ' For PBL, BIL and OPR this runs the approval-code update. For OTH, SUR and SURD
            ' mhCode was not replaced, so the same remarks update runs a second time. An
            ' unrecognised ModuleName arrives here with mhCode empty and retValue 0, so no audit
            ' row can follow.
            cmd.CommandText = mhCode
            retvalue1 = cmd.ExecuteNonQuery()
            
            ' Without an ApplogDto no audit row is written. With one, the row is written only when
            ' both counts are 1; counts such as 1 and 2, or 0 and 0, skip it while the updates
            ' still commit.
            If _ApplogDTO Is Nothing Then

            ElseIf retValue = 1 And retvalue1 = 1 Then
                With _ApplogDTO
                    ' SYSDATE and to_date are Oracle SQL. APD_DOCDATE is formatted with the
                    ' invariant culture so the designator fits the mask, for example 14:07:09
                    ' becomes "02:07:09 PM" for 'hh12:mi:ss AM'.
                    mhCode = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , " & _
                                                " APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE  " & _
                                                 ", apc_mhcode , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) VALUES ( '" & Replace(.APC_MODULE, "'", "''") & "' , SYSDATE , " & _
                                                " '" & Replace(.APC_DOCNO, "'", "''") & "' ,to_date( '" & .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss AM'), '" & Replace(.APC_TYPE, "'", "''") & "' , '" & Replace(.APC_BEFORE, "'", "''") & "' , '" & Replace(.APC_ACTION, "'", "''") & "' , '" & Replace(.APC_AFTER, "'", "''") & "' , " & _
                                                " '" & Replace(.PT_NO, "'", "''") & "' , '" & Replace(.US_CODE, "'", "''") & "' , '" & Replace(.APC_REASON, "'", "''") & "' , '" & Replace(.CREATED_US_CODE, "'", "''") & "' , '" & Replace(.apc_mhcode, "'", "''") & "','" & Replace(.APC_MACHINE, "'", "''") & "','" & Replace(.APC_OSUSER, "'", "''") & "','" & Replace(.APC_MODULEFROM, "'", "''") & "'  )  "

                    cmd.CommandText = mhCode
                    cmd.ExecuteNonQuery()
                End With
               
            End If

            ' The commit comes after the audit insert, so a failed insert also undoes the updates.
            Sqltrans.Commit()
            result = True
        Catch ex As Exception
            Appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Sqltrans is still Nothing if the failure came from setting the connection string,
            ' Open or BeginTransaction, so there is nothing to roll back.
            If Sqltrans IsNot Nothing Then
                If Sqltrans IsNot Nothing Then Sqltrans.Rollback()
            End If
            result = False
        Finally
            ' Disposing the connection also closes it, on both the success and the failure path.
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return result
    End Function


End Class
  
