' Writes a discharge bill's payee split in one OleDb transaction on one connection: payee lines
' first, then the bill master totals, then the advance links, with Commit only after the last
' statement. A single command object is reused for every statement, so its CommandText and
' parameter list are replaced before each execution. Any exception rolls back every insert and
' update made so far, including the insurance increments.
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BedshiftListDAL
    ''' <summary>
    ''' Saves a discharge bill payee allocation in one transaction: one DISBILLPAYEEALLOC row per
    ''' payee line (the rows GetDisbillpayeesearch and GetDisbillPendingsinglesearchLoadmode read
    ''' back), the allocated amounts and claim number on DISBILLMAST, the linked advances in OPBILLADV and the
    ''' insurance used amount. DeleteDisbillPayeeAlloc undoes it. Returns the allocation number,
    ''' or an empty string after rollback and logging on failure.
    ''' </summary>
    Public Function SaveDisbillPayeeAlloc(ByVal Dblpayaloc As DisbillpayeeallocDtomast) As String
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim objAppsettings As AppSettings = New AppSettings
        Dim trans As OleDb.OleDbTransaction = Nothing
        Dim sSqlString As String = ""
        ' The returned number starts from the master's DPNO. When that is empty it is filled from
        ' the first payee line that carries one (see below).
        Dim sDpNo As String = If(Dblpayaloc.DPNO, "")
        Try
            oConnection.ConnectionString = objAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            trans = oConnection.BeginTransaction
            oCommand.Transaction = trans
            ' Each payee line becomes one INSERT. An empty list inserts nothing, but the master
            ' update and the advance links still run.
            For Each objdto As DisbillpayeeallocDto In Dblpayaloc.DisbillpayeeallocList
                sSqlString = "INSERT INTO DISBILLPAYEEALLOC (DPC_SLNO, DPD_DATE, DP_NO, PT_NO, IP_NO, DMC_SLNO, DMC_CACR, DPN_ROWSLNO, CU_CODE, "
                sSqlString += "DPN_CREDIT, DPN_PTPAYABLE, DPN_TOTALAMT, DPD_EDDATE, US_CODE, CN_CODE, DPC_FINYEAR, MH_CODE, DPC_STAFFCREDIT, DPC_EMPCODE, "
                ' The 19 placeholders bind by position to the 19 values added below. DPD_EDDATE
                ' takes SYSDATE and DPC_CANCEL starts as 'N', which is the state
                ' GetDisbillPendingsinglesearchLoadmode filters on.
                sSqlString += "DPC_REMARKS, DPC_CANCEL) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, 'N')"
                oCommand.CommandText = sSqlString
                ' Clearing is needed on every pass because the insurance update at the end of the
                ' previous pass left its own two parameters on the shared command.
                oCommand.Parameters.Clear()
                With objdto
                    oCommand.Parameters.AddWithValue("?", If(.DPC_SLNO, ""))
                    ' An unset line date (Date.MinValue) falls back to the web server's clock, not
                    ' to SYSDATE.
                    oCommand.Parameters.AddWithValue("?", If(.DPD_DATE = Date.MinValue, DateTime.Now, .DPD_DATE))
                    oCommand.Parameters.AddWithValue("?", If(.DP_NO, ""))
                    oCommand.Parameters.AddWithValue("?", If(.PT_NO, ""))
                    oCommand.Parameters.AddWithValue("?", If(.IP_NO, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DMC_SLNO, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DMC_CACR, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DPN_ROWSLNO, ""))
                    oCommand.Parameters.AddWithValue("?", If(.CU_CODE, ""))
                    ' Val converts the amount to a Double. For text it reads only the leading
                    ' number, so "250.75" gives 250.75 and "" gives 0.
                    oCommand.Parameters.AddWithValue("?", Val(.DPN_CREDIT))
                    oCommand.Parameters.AddWithValue("?", Val(.DPN_PTPAYABLE))
                    ' Every line stores the master's total rather than a per-line figure, so all
                    ' rows of one allocation carry the same DPN_TOTALAMT.
                    oCommand.Parameters.AddWithValue("?", Val(Dblpayaloc.DPN_TOTALAMT))
                    oCommand.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    oCommand.Parameters.AddWithValue("?", If(.CN_CODE, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DPC_FINYEAR, ""))
                    oCommand.Parameters.AddWithValue("?", If(.MH_CODE, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DPC_STAFFCREDIT, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DPC_EMPCODE, ""))
                    oCommand.Parameters.AddWithValue("?", If(.DPC_REMARKS, ""))
                End With
                oCommand.ExecuteNonQuery()
                ' Only the first non-empty line number is kept, so later lines cannot overwrite
                ' it.
                If sDpNo.Length = 0 Then sDpNo = If(objdto.DP_NO, "")
                ' The credit given to the patient's insurance is added to its used amount; the
                ' cancellation in DeleteDisbillPayeeAlloc takes it back.
                If Len(objdto.HIC_SLNO) > 0 AndAlso Val(objdto.DPN_CREDIT) <> 0 Then
                    ' NVL makes a null used amount count as 0, so null plus 500 gives 500 instead
                    ' of null.
                    oCommand.CommandText = "UPDATE HOSPINSURANCEMAST SET HIN_USEDAMT = NVL(HIN_USEDAMT,0) + ? WHERE HIC_SLNO = ?"
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", Val(objdto.DPN_CREDIT))
                    oCommand.Parameters.AddWithValue("?", objdto.HIC_SLNO)
                    oCommand.ExecuteNonQuery()
                End If
            Next
            ' Every amount on DISBILLMAST is overwritten with the master DTO's values. The row is
            ' found by bill serial and hospital code together.
            sSqlString = "UPDATE DISBILLMAST SET DMD_DATE = ?, DMC_CACR = ?, DMN_ADVANCECH = ?, DMN_PTPAYABLE = ?, DMN_FINALPTPAYABLE = ?, "
            sSqlString += "DMN_CREDIT = ?, DMN_FINALCREDIT = ?, DMN_SALESTAXCH = ?, DMN_SALESTAXCR = ?, DMN_CESSCH = ?, DMN_CESSCR = ?, "
            ' DMC_INSCLAIM = NVL(?, DMC_INSCLAIM) keeps the stored claim when no new one is given:
            ' Oracle treats the empty string bound below as null. Resetting DMC_SENDFORAPPROVAL to
            ' 'N' takes the bill out of the second branch of GetDischargebillPending.
            sSqlString += "DMC_ALLOCREMARKS = ?, DMC_INSCLAIM = NVL(?, DMC_INSCLAIM), DMC_SENDFORAPPROVAL = 'N' WHERE DMC_SLNO = ? AND MH_CODE = ?"
            oCommand.CommandText = sSqlString
            oCommand.Parameters.Clear()
            With Dblpayaloc
                ' As with the lines, an unset bill date falls back to the web server's clock.
                oCommand.Parameters.AddWithValue("?", If(.DMD_DATE = Date.MinValue, DateTime.Now, .DMD_DATE))
                oCommand.Parameters.AddWithValue("?", If(.DMC_CACR, ""))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_ADVANCECH))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_PTPAYABLE))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_FINALPTPAYABLE))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_CREDIT))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_FINALCREDIT))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_SALESTAXCH))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_SALESTAXCR))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_CESSCH))
                oCommand.Parameters.AddWithValue("?", Val(.DMN_CESSCR))
                oCommand.Parameters.AddWithValue("?", If(.DMC_ALLOCREMARKS, ""))
                oCommand.Parameters.AddWithValue("?", If(.DMC_INSCLAIM, ""))
                oCommand.Parameters.AddWithValue("?", If(.DMC_SLNO, ""))
                oCommand.Parameters.AddWithValue("?", If(.MH_CODE, ""))
            End With
            oCommand.ExecuteNonQuery()
            ' Each advance becomes an OPBILLADV row keyed by the bill serial with module 'IPC'.
            ' DeleteDisbillPayeeAlloc removes links by those same keys.
            For Each objdisdto As DisbillpayeeAdvanceDto In Dblpayaloc.DisbillpayeeAdvance
                oCommand.CommandText = "INSERT INTO OPBILLADV (OPC_SLNO, AR_SLNO, OAC_AMOUNT, OAC_CANCEL, OAC_MHCODE, OAC_MODULE) VALUES (?, ?, ?, ?, ?, 'IPC')"
                oCommand.Parameters.Clear()
                oCommand.Parameters.AddWithValue("?", If(Dblpayaloc.DMC_SLNO, ""))
                oCommand.Parameters.AddWithValue("?", If(objdisdto.AR_SLNO, ""))
                oCommand.Parameters.AddWithValue("?", Val(objdisdto.OAC_AMOUNT))
                ' A missing cancel flag is stored as 'N', the value the delete statement matches
                ' with NVL(Oac_Cancel,'N').
                oCommand.Parameters.AddWithValue("?", If(objdisdto.OAC_CANCEL, "N"))
                oCommand.Parameters.AddWithValue("?", If(objdisdto.OAC_MHCODE, ""))
                oCommand.ExecuteNonQuery()
            Next
            ' Commit is reached only when every line, the master update and every advance insert
            ' have succeeded.
            trans.Commit()
            oConnection.Close()
            Return sDpNo
        Catch ex As Exception
            objAppsettings.SaveTextToFile(("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            ' The rollback also undoes any HIN_USEDAMT increments already applied for earlier
            ' lines.
            If trans IsNot Nothing Then trans.Rollback()
            ' An empty string is the failure signal; a successful save returns the allocation
            ' number, which may itself be empty only if neither the master nor any line carried
            ' one.
            Return ""
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
End Class
