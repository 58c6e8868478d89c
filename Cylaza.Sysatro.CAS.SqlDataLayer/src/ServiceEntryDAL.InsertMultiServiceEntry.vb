' Saves a whole multi service entry grid to PATSERVICE through one OleDb command inside one
' transaction, clearing the command's parameters before each statement. One GEN_SERVICE_NO is
' fetched up front from the first row's hospital code and shared by every row inserted in the
' call. Each row then chooses insert, update or cancel from its ServiceCancel flag. The insured
' net change of all rows is summed in _PrevValue during the loop and applied to IPCREDITLIMIT once
' afterwards, and any exception rolls back every statement of the call.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

Partial Public Class ServiceEntryDAL

#Region "Insert Multi Service Entry"
    ''' <summary>
    ''' Saves the multi service entry screen in one transaction, as InsertEquipServiceEntry does
    ''' for equipment: ServiceCancel "I" (or "A" with ServiceSlno "NIL") inserts a PATSERVICE row
    ''' with the next GEN_SERVICE_SLNO under one GEN_SERVICE_NO, "A" updates the row, "C" cancels
    ''' it. Besides the common columns it writes what GetInfoOnMultiServiceEntry reads back: the
    ''' discount category, hospital rate, rate info and the tax columns. The bill of the admission
    ''' is marked modified, and for insured lines IPCREDITLIMIT.CREDIT_GIVEN moves by the net
    ''' change. crdLmtPntNo is not used here. Returns "True", or Nothing after rollback and logging.
    ''' </summary>
    Public Function InsertMultiServiceEntry(ByVal _ServiceEntryDtoList As List(Of ServiceEntryDto), Optional ByVal crdLmtPntNo As String = "") As String
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings
        Dim settingDAL As New SettingsDAL
        ' Starts as Nothing so the Catch block rolls back only when BeginTransaction was reached;
        ' a failure while opening the connection just logs.
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim Success As String
        ' Holds the IP_No of the last row the loop visited, and the credit step after the loop
        ' adjusts only that admission.
        Dim _IpNo As String = ""
        ' Signed sum of insured net amounts: an inserted or updated insured row adds its new net,
        ' an updated row subtracts its stored insured net, and a cancelled insured row subtracts
        ' its screen net.
        Dim _PrevValue As Double = 0
        Dim _servId As String = ""
        Dim _sqlQueryString As String
        Try
            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            ' With an empty list no number is generated and the loop does nothing; _IpNo stays
            ' empty, so the call just commits and returns "True".
            If (_ServiceEntryDtoList.Count > 0) Then
                Dim _finYearId As String = settingDAL.GetFinancialYear(Date.Now.Date)
                ' The number depends only on today's financial year and the first row's hospital
                ' code, and later rows reuse it even when their hospital code differs.
                _OleDbCommand.CommandText = "select GEN_SERVICE_NO(" & Bind(_OleDbCommand, _finYearId) & "," & Bind(_OleDbCommand, _ServiceEntryDtoList.Item(0).MultiHospitalCode) & ") from dual"
                _servId = _OleDbCommand.ExecuteScalar.ToString
            End If

            For Each dto As ServiceEntryDto In _ServiceEntryDtoList
                ' An "A" row whose ServiceSlno is "NIL" has no stored row yet, so it is inserted;
                ' isNew is taken before ServiceCancel is cleared below.
                Dim isNew As Boolean = dto.ServiceCancel = "I" Or (dto.ServiceCancel = "A" And dto.ServiceSlno = "NIL")
                Dim isInsured As Boolean = dto.RPC_Scheme = "Y"
                ' Computed from the row's screen values before any branch: qty 3, rate 100 and
                ' concession 20 give 280.
                Dim netValue As Double = dto.ServiceQty * dto.ServiceRate - dto.ServiceConcession
                _IpNo = dto.IP_No

                ' Rows with any other flag neither mark the bill nor touch PATSERVICE.
                If isNew OrElse dto.ServiceCancel = "A" OrElse dto.ServiceCancel = "C" Then
                    ' The admission's open bill is marked as modified, as in InsertEquipServiceEntry.
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = "Update Disbillmast Set Dmc_Edituscode = " & Bind(_OleDbCommand, HttpContext.Current.Session("UserCode")) & ",Dmc_Detmodified = 'Y' Where Ip_No = " & Bind(_OleDbCommand, dto.IP_No) & " And Nvl(Dmc_Cancel,'N') = 'N'"
                    _OleDbCommand.ExecuteNonQuery()
                End If

                If isNew Then
                    ' The insert below writes SVC_CANCEL as the literal NULL, whatever this field
                    ' held.
                    dto.ServiceCancel = ""
                    _OleDbCommand.Parameters.Clear()
                    ' The serial uses the calendar year of the database clock, while the service
                    ' number above uses the financial year.
                    _OleDbCommand.CommandText = "select GEN_SERVICE_SLNO(to_char(sysdate, 'YYYY')," & Bind(_OleDbCommand, dto.MultiHospitalCode) & ") from dual"
                    dto.ServiceSlno = CStr(_OleDbCommand.ExecuteScalar())
                    dto.ServiceNo = _servId.Trim
                    _sqlQueryString = "INSERT INTO PATSERVICE (SV_SLNO, SVC_NO, SVC_CANCEL, SVC_MHCODE, US_CODE, SVD_DATE, "
                ElseIf dto.ServiceCancel = "A" Then
                    _OleDbCommand.Parameters.Clear()
                    ' The stored insured net is backed out before the row is overwritten. A stored
                    ' 2 x 100 less 20 lowers _PrevValue by 180; new insured values giving 280
                    ' later raise it by 280, a net change of 100.
                    _OleDbCommand.CommandText = "SELECT NVL(SUM((SVN_QTY*SVN_RATE)-NVL(SVN_DISAMT,0)),0) FROM PATSERVICE WHERE SV_SLNO = " & Bind(_OleDbCommand, dto.ServiceSlno) & " AND NVL(SVC_CANCEL,'N') = 'N' AND NVL(RPC_SCHEME,'N')='Y'"
                    ' Appending "" turns a DBNull result into an empty string, which Val reads as
                    ' 0.
                    _PrevValue -= Val(_OleDbCommand.ExecuteScalar & "")
                    _sqlQueryString = "UPDATE PATSERVICE SET "
                ElseIf dto.ServiceCancel = "C" Then
                    _OleDbCommand.Parameters.Clear()
                    ' A cancel only flags the row, which stays in PATSERVICE.
                    _OleDbCommand.CommandText = "UPDATE PATSERVICE SET SVC_CANCEL = 'C' WHERE SV_SLNO = " & Bind(_OleDbCommand, dto.ServiceSlno)
                    _OleDbCommand.ExecuteNonQuery()
                    ' The subtracted amount is netValue from the screen values, not the stored
                    ' row.
                    If isInsured Then _PrevValue -= netValue
                    ' Skips the shared column write and the addition at the end of the loop, so a
                    ' cancelled amount is counted once.
                    Continue For
                Else
                    Continue For
                End If

                ' The columns the INSERT and the UPDATE below write, and their values in the same order.
                Dim aCols() As String = {"PD_CODE", "DO_CODE", "SVN_QTY", "SVN_RATE", "SVN_DISPER", "SVN_DISAMT", "DA_CODE", "DC_CODE", "BD_CODE",
                    "RC_CODE", "IP_NO", "OU_CODE", "SVD_EDDATE", "SVC_FINYEAR", "RPC_SCHEME", "IP_COPAYMENTPER", "IP_COPAYMENT", "INS_SLNO",
                    "SVC_PACKAGE", "SVC_PKCODE", "SVN_HOSPITALRATE", "SVC_RATEINFO", "SVC_TAXCODE", "SVN_TAXPER", "SVN_TOTTAX", "SVN_TOTTAXCH", "SVN_TOTTAXCR",
                    "SVC_TAXONNET", "SVN_TAXSPLITPER", "SVN_TAXSPLIT1", "SVN_TAXSPLIT2", "SVN_TAXSPLIT1CH", "SVN_TAXSPLIT2CH", "SVN_TAXSPLIT1CR", "SVN_TAXSPLIT2CR"}
                ' Placeholders are positional, so vals must match aCols in count (35) and order.
                ' Empty DA, DC, INS_Slno and package codes become Nothing and later DBNull, and
                ' tax values pass through Val, so a blank string is stored as 0.
                Dim vals As Object() = {dto.ProcedureCode, dto.DoctorCode, dto.ServiceQty, dto.ServiceRate, dto.ServiceDiscPersnt, dto.ServiceDiscAmt,
                                        If(dto.DA_Code = "", Nothing, dto.DA_Code), If(dto.DC_Code = "", Nothing, dto.DC_Code),
                                        dto.BD_Code, dto.RC_Code, dto.IP_No, dto.OU_Code, dto.Service_EdtDate, dto.Service_FinYear, dto.RPC_Scheme,
                                        dto.IP_CoPayPercnt, dto.IP_coPayamt, If(dto.INS_Slno = "", Nothing, dto.INS_Slno), dto.svc_package,
                                        If(dto.svc_pkcode = "", Nothing, dto.svc_pkcode), dto.Service_HospitalRate, dto.Service_RateInfo,
                                        dto.svn_taxcode, Val(dto.svc_taxPer), Val(dto.svc_tot_tax), Val(dto.tot_taxch), Val(dto.tot_taxcr),
                                        dto.taxon_net, Val(dto.SVN_TAXSPLITPER), Val(dto.SVN_TAXSPLIT1), Val(dto.SVN_TAXSPLIT2),
                                        Val(dto.SVN_TAXSPLIT1CH), Val(dto.SVN_TAXSPLIT2CH), Val(dto.SVN_TAXSPLIT1CR), Val(dto.SVN_TAXSPLIT2CR)}
                _OleDbCommand.Parameters.Clear()
                If isNew Then
                    ' The insert's five leading placeholders take serial, service number, hospital
                    ' code, user code and service date, in this order.
                    _OleDbCommand.Parameters.AddWithValue("?", dto.ServiceSlno)
                    _OleDbCommand.Parameters.AddWithValue("?", dto.ServiceNo)
                    _OleDbCommand.Parameters.AddWithValue("?", If(dto.MultiHospitalCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(dto.US_Code, ""))
                    ' An unset ServiceDate (Date.MinValue) is stored as the current server time.
                    _OleDbCommand.Parameters.AddWithValue("?", If(dto.ServiceDate = Date.MinValue, Now, dto.ServiceDate))
                    ' Yields five leading placeholders, the literal NULL for SVC_CANCEL, then 35
                    ' placeholders, one per entry of aCols.
                    _sqlQueryString &= String.Join(", ", aCols) & ") VALUES (?, ?, NULL, ?, ?, ?, " & String.Join(", ", Enumerable.Repeat("?", aCols.Length)) & ")"
                Else
                    ' Produces "PD_CODE = ?, ..., SVN_TAXSPLIT2CR = ?" plus a trailing key
                    ' placeholder, which the serial added after the values fills.
                    _sqlQueryString &= String.Join(" = ?, ", aCols) & " = ? WHERE SV_SLNO = ?"
                End If
                For Each v As Object In vals
                    ' CObj makes both branches Object, so a missing value is sent as DBNull rather
                    ' than Nothing.
                    _OleDbCommand.Parameters.AddWithValue("?", If(v Is Nothing, CObj(DBNull.Value), v))
                Next
                If Not isNew Then _OleDbCommand.Parameters.AddWithValue("?", dto.ServiceSlno)
                _OleDbCommand.CommandText = _sqlQueryString
                _OleDbCommand.ExecuteNonQuery()
                ' For an update this completes the swap of stored net for new net; for an insert
                ' it adds the whole new net.
                If isInsured Then _PrevValue += netValue
            Next

            ' As in InsertEquipServiceEntry: the insured net change is added to the credit given
            ' when the admission has a credit limit.
            If _IpNo.Length > 0 AndAlso _PrevValue <> 0 Then
                Dim Datatab As DataTable = CheckCreditLimit(_IpNo.Trim)
                ' Only admissions with a positive CREDIT_LIMIT row are adjusted; no row or a zero
                ' limit leaves the credit untouched.
                If Not IsNothing(Datatab) AndAlso Datatab.Rows.Count > 0 AndAlso Datatab.Rows(0)("CREDIT_LIMIT") > 0 Then
                    ' Decimal places above 2 are capped at 3: HON_DECIMAL 4 gives 3, while 2 stays
                    ' 2.
                    Dim Decimals As Integer = Val(If(Datatab.Rows(0)("HON_DECIMAL") > 2, 3, Datatab.Rows(0)("HON_DECIMAL")))
                    ' _PrevValue is reused as the new total: CREDIT_GIVEN 1000 plus a change of
                    ' 100.456 at 2 decimals gives 1100.46.
                    _PrevValue = Convert.ToDouble(Math.Round(Convert.ToDecimal(Datatab.Rows(0)("CREDIT_GIVEN") + _PrevValue), Decimals))
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN=" & Bind(_OleDbCommand, _PrevValue) & " WHERE IP_NO=" & Bind(_OleDbCommand, _IpNo) & " "
                    ' Throwing here sends control to the Catch, which rolls back every row already
                    ' written.
                    If _OleDbCommand.ExecuteNonQuery() = 0 Then
                        Throw New Exception("NO ROW UPDATED. " & _OleDbCommand.CommandText)
                    End If
                End If
            End If
            _OleDbTransaction.Commit()
            Success = "True"
        Catch ex As Exception
            ' The error is logged before the rollback; the message reads HttpContext.Current, so
            ' this path needs a live request.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            ' Nothing, rather than "True", tells the caller the save failed.
            Success = Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
        Return Success
    End Function
#End Region

End Class
