' Writes and reads e-claim data over OleDb. Btngeneratefn, SaveCeedlog and SaveWriteoff each open
' their own connection and one transaction, issue every statement through a single reused command,
' and either commit all their rows together or roll them back. GetInvoiceDetails passes its
' arguments on to EclaimResubmissionDAL. GetPaymentAmt builds one UNION ALL query, with one branch
' per requested module, over the remittance tables. The members share no state beyond the
' connection string from AppSettings and the HTTP context used for logging. On failure the writers
' differ: the first two rethrow a wrapped exception, SaveWriteoff returns "0", and GetPaymentAmt
' returns Nothing.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class EClaimDAL
    ''' <summary>
    ''' Generates an e-claim submission in one transaction: a new INS_ECLAIMSUB row under
    ''' GEN_INSSUBMISSTIONNO (or the existing submission subrefno), its insurer and policy rows
    ''' (INS_ECLAIMSUBDETL), and for every checked bill an INS_CLAIMSTATUS row ('S', the rows the
    ''' invoice reads select by Ins_Subno) with the bill's claim flag set to 'S'. Returns the
    ''' submission number; on failure it rolls back, logs and rethrows.
    ''' </summary>
    Public Function Btngeneratefn(ByVal _EClaimbtngenerateDto As EClaimbtngenerateDto) As String
        Dim oAppsettings As New AppSettings()
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Dim subNo As String = ""
        Try
            conn.ConnectionString = oAppsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' Every statement below runs on this one transaction, so the header, detail and
            ' claim-status rows stay invisible to other sessions until the commit and vanish
            ' together on rollback.
            trans = conn.BeginTransaction
            cmd.Transaction = trans
            With _EClaimbtngenerateDto
                ' A positive subrefno reuses an existing submission: no header, insurer/policy or
                ' INS_PARAM rows are written, and only the checked bills' claim-status rows are
                ' added under that number.
                If .subrefno > 0 Then
                    subNo = CStr(.subrefno)
                Else
                    cmd.CommandText = "Select GEN_INSSUBMISSTIONNO(?) SubNo from dual"
                    cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                    ' Concatenating with "" turns a null scalar result into an empty string, which
                    ' the next line replaces with "1".
                    subNo = cmd.ExecuteScalar() & ""
                    If subNo = "" Then subNo = "1"
                    cmd.Parameters.Clear()
                    ' INC_MARK always starts as 'N' and the submission date comes from the
                    ' database clock, not the client.
                    cmd.CommandText = "INSERT INTO INS_ECLAIMSUB (INN_SUBNO, IND_SUBFROM, IND_SUBTO, INC_TPCODE, INC_INCODE, INC_PHARMONLY, INC_MARK, INC_FILENAME, INS_SUBDTE, MH_CODE) " &
                                      "VALUES (?, ?, ?, ?, ?, ?, 'N', ?, SYSDATE, ?)"
                    cmd.Parameters.AddWithValue("?", subNo)
                    cmd.Parameters.AddWithValue("?", .Fdate.Date)
                    cmd.Parameters.AddWithValue("?", .Tdate.Date)
                    cmd.Parameters.AddWithValue("?", If(.TPAval, ""))
                    cmd.Parameters.AddWithValue("?", If(.Insval, ""))
                    cmd.Parameters.AddWithValue("?", If(.ChkPharmonly, "Y", "N"))
                    cmd.Parameters.AddWithValue("?", If(.XMLFilename, ""))
                    cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    ' Stores the number just issued as the current submission number of key 'SUB'
                    ' for this MH code.
                    cmd.CommandText = "UPDATE INS_PARAM SET INS_SUBNO = ? WHERE INS_KEY = 'SUB' AND INC_MHCODE = ?"
                    cmd.Parameters.AddWithValue("?", subNo)
                    cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                    cmd.ExecuteNonQuery()
                    ' With no insurer/policy list the header is still kept, with no
                    ' INS_ECLAIMSUBDETL rows.
                    If .SubComponents IsNot Nothing Then
                        For Each oNwIns As EclaimbtngeneratedgNwInsDto In .SubComponents
                            cmd.Parameters.Clear()
                            cmd.CommandText = "INSERT INTO INS_ECLAIMSUBDETL (INN_SUBNO, IN_CODE, PO_CODE, MH_CODE) VALUES (?, ?, ?, ?)"
                            cmd.Parameters.AddWithValue("?", subNo)
                            cmd.Parameters.AddWithValue("?", If(oNwIns.Incode, ""))
                            cmd.Parameters.AddWithValue("?", If(oNwIns.Pocode, ""))
                            cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                            cmd.ExecuteNonQuery()
                        Next
                    End If
                End If
                For Each oClaim As EclaimbtngeneratedgecalimDto In .RequestedComponents
                    ' Unchecked bills produce no status row and keep their claim flag.
                    If Not oClaim.chkflg Then Continue For
                    cmd.Parameters.Clear()
                    ' Numbers status rows per bill and module: with rows 1 and 2 already present
                    ' this yields 3, and with none NVL gives 0+1 = 1.
                    cmd.CommandText = "SELECT NVL(MAX(INN_NUMBER),0)+1 FROM INS_CLAIMSTATUS WHERE INS_MAINSLNO = ? AND INS_MODULE = ?"
                    cmd.Parameters.AddWithValue("?", If(oClaim.strmuduleSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(oClaim.Strmodule, ""))
                    Dim innNumber As Integer = CInt(cmd.ExecuteScalar())
                    cmd.Parameters.Clear()
                    ' Status 'S' and type 'W' are fixed literals, and both dates come from
                    ' SYSDATE.
                    cmd.CommandText = "INSERT INTO INS_CLAIMSTATUS (INS_MAINSLNO, INN_NUMBER, INS_MODULE, INS_STATUS, INS_DATE, US_CODE, EDITDATE, INS_SLNO, MH_CODE, INS_SUBNO, " &
                                      "INS_SEQNO, IND_SUBMITTEDAMT, INC_TYPE, INC_TOPBILL) VALUES (?, ?, ?, 'S', SYSDATE, ?, SYSDATE, ?, ?, ?, ?, ?, 'W', ?)"
                    cmd.Parameters.AddWithValue("?", If(oClaim.strmuduleSlno, ""))
                    cmd.Parameters.AddWithValue("?", innNumber)
                    cmd.Parameters.AddWithValue("?", If(oClaim.Strmodule, ""))
                    cmd.Parameters.AddWithValue("?", If(.UserID, ""))
                    cmd.Parameters.AddWithValue("?", If(oClaim.StrInsSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                    cmd.Parameters.AddWithValue("?", subNo)
                    ' The same per-bill number fills both INN_NUMBER and INS_SEQNO.
                    cmd.Parameters.AddWithValue("?", innNumber)
                    cmd.Parameters.AddWithValue("?", oClaim.subamount)
                    cmd.Parameters.AddWithValue("?", If(.ChkTop, "Y", "N"))
                    cmd.ExecuteNonQuery()
                    Dim sClaimFlag As String = ""
                    ' Only these five module codes set a bill's claim flag; any other code still
                    ' gets its status row but leaves sClaimFlag empty, so no update runs. PBL also
                    ' stamps the last-submission date.
                    Select Case oClaim.Strmodule
                        Case "OPC" : sClaimFlag = "Update Opbillmast Set Opc_Claim = 'S' Where Opc_Slno = ?"
                        Case "OPR" : sClaimFlag = "Update Receiptmast Set Rpc_Claim = 'S' Where Rpc_Slno = ?"
                        Case "IPC" : sClaimFlag = "Update Disbillmast Set Dmc_Claim = 'S' Where Dmc_Slno = ?"
                        Case "BIL" : sClaimFlag = "Update Billmast Set Bmc_Claim = 'S' Where Bmc_Slno = ?"
                        Case "PBL" : sClaimFlag = "Update Pbillmast Set Bmc_Claim = 'S', Bmd_Lastsubdt = Sysdate Where Bmc_Slno = ?"
                    End Select
                    If sClaimFlag <> "" Then
                        cmd.Parameters.Clear()
                        cmd.CommandText = sClaimFlag
                        cmd.Parameters.AddWithValue("?", If(oClaim.strmuduleSlno, ""))
                        cmd.ExecuteNonQuery()
                    End If
                Next
            End With
            ' Commit is reached only after every row has been written, so the caller never gets a
            ' submission number for a partly written submission.
            trans.Commit()
            conn.Close()
            Return subNo
        Catch ex As Exception
            ' trans is still Nothing if the connection failed to open, so there is nothing to roll
            ' back in that case.
            If trans IsNot Nothing Then trans.Rollback()
            oAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception travels on as InnerException; callers receive only this
            ' wrapper message.
            Throw New Exception("Failed to generate the e-claim submission", ex)
        Finally
            ' Runs on success and failure alike, releasing the connection even after the explicit
            ' Close.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Logs a CEED submission in one transaction: a CEEDECLAIMLOGMAST row (the row
    ''' GetCeedsubsearch, GetdgCeedSearch and LoadResponse read) under the next CEN_SUBNO, or the
    ''' existing log subrefno rewritten, and its insurer and policy rows (CEEDECLAIMLOGSUBDETL,
    ''' read by GetIncodeCeed and GetPolicycodeCeed). Returns the log number; on failure it rolls
    ''' back, logs and rethrows.
    ''' </summary>
    Public Function SaveCeedlog(ByVal _EClaimbtngenerateDto As EClaimbtngenerateDto) As String
        Dim oAppsettings As New AppSettings()
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Dim subNo As String = ""
        Try
            conn.ConnectionString = oAppsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction
            cmd.Transaction = trans
            With _EClaimbtngenerateDto
                ' A positive subrefno rewrites that log: its detail rows are deleted before the
                ' master row, then both are inserted again under the same number.
                If .subrefno > 0 Then
                    subNo = CStr(.subrefno)
                    cmd.CommandText = "DELETE FROM CEEDECLAIMLOGSUBDETL WHERE CEN_SUBNO = ?"
                    cmd.Parameters.AddWithValue("?", subNo)
                    cmd.ExecuteNonQuery()
                    ' The subNo parameter added above is still bound, so this delete targets the
                    ' same log number.
                    cmd.CommandText = "DELETE FROM CEEDECLAIMLOGMAST WHERE CEN_SUBNO = ?"
                    cmd.ExecuteNonQuery()
                Else
                    ' The next log number is one past the highest: 41 gives 42, and an empty table
                    ' gives 1.
                    cmd.CommandText = "SELECT NVL(MAX(CEN_SUBNO),0)+1 FROM CEEDECLAIMLOGMAST"
                    subNo = CStr(cmd.ExecuteScalar())
                End If
                ' Drops the delete's parameter so the insert's placeholders start from the first
                ' position.
                cmd.Parameters.Clear()
                ' Fields the reads of this log depend on: file name, path, top-up flag,
                ' non-standard code, message and user. The entry date comes from SYSDATE.
                cmd.CommandText = "INSERT INTO CEEDECLAIMLOGMAST (CEN_SUBNO, CED_SUBFROM, CED_SUBTO, CEC_TPCODE, CEC_INCODE, CEC_FILENAME, CEC_PATH, CEC_TOPUPCLAIM, " &
                                  "CEC_NONSTDCODE, CEC_MSG, US_CODE, CED_DATE, MH_CODE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?)"
                cmd.Parameters.AddWithValue("?", subNo)
                cmd.Parameters.AddWithValue("?", .Fdate.Date)
                cmd.Parameters.AddWithValue("?", .Tdate.Date)
                cmd.Parameters.AddWithValue("?", If(.TPAval, ""))
                cmd.Parameters.AddWithValue("?", If(.Insval, ""))
                cmd.Parameters.AddWithValue("?", If(.XMLFilename, ""))
                cmd.Parameters.AddWithValue("?", If(.Filepath, ""))
                cmd.Parameters.AddWithValue("?", If(.ChkTop, "Y", "N"))
                cmd.Parameters.AddWithValue("?", If(.NonStdCode, ""))
                cmd.Parameters.AddWithValue("?", If(.CeedMsg, ""))
                cmd.Parameters.AddWithValue("?", If(.UserID, ""))
                cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                cmd.ExecuteNonQuery()
                ' In a rewrite the old detail rows were already deleted, so a Nothing list leaves
                ' the log with no insurer/policy rows.
                If .SubComponents IsNot Nothing Then
                    For Each oNwIns As EclaimbtngeneratedgNwInsDto In .SubComponents
                        cmd.Parameters.Clear()
                        cmd.CommandText = "INSERT INTO CEEDECLAIMLOGSUBDETL (CEN_SUBNO, IN_CODE, PO_CODE, MH_CODE) VALUES (?, ?, ?, ?)"
                        cmd.Parameters.AddWithValue("?", subNo)
                        cmd.Parameters.AddWithValue("?", If(oNwIns.Incode, ""))
                        cmd.Parameters.AddWithValue("?", If(oNwIns.Pocode, ""))
                        cmd.Parameters.AddWithValue("?", If(.MHCode, ""))
                        cmd.ExecuteNonQuery()
                    Next
                End If
            End With
            trans.Commit()
            conn.Close()
            Return subNo
        Catch ex As Exception
            ' Any failure, including one in the deletes, rolls back the whole rewrite, so the
            ' earlier log remains intact.
            If trans IsNot Nothing Then trans.Rollback()
            oAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to save the CEED log", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The invoice lines of one bill (BillType OPR, BIL or PBL), net of refunds, optionally for one
    ''' CPT code: the procedure reads of EclaimResubmissionDAL, which take the same values.
    ''' </summary>
    Public Function GetInvoiceDetails(ByVal BillType As String, ByVal sBillno As String, Optional ByVal CptCode As String = "", Optional ByVal PdCode As String = "", Optional ByVal Activity As String = "") As DataSet
        ' Empty optional arguments are passed through unchanged; how they filter is decided by the
        ' called method.
        Dim _dto As New EclaimResubmissionDto
        _dto.Modules = BillType
        _dto.Billno = sBillno
        _dto.CptCode = CptCode
        _dto.PdCode = PdCode
        _dto.Activity = Activity
        ' Only PBL is sent to the separate PBL read; every other BillType, including unlisted
        ' ones, goes to GetProcedureDetails.
        If BillType = "PBL" Then Return New EclaimResubmissionDAL().GetProcedureDetailsPBL(_dto)
        Return New EclaimResubmissionDAL().GetProcedureDetails(_dto)
    End Function

    ''' <summary>
    ''' Sums, per customer, pay date and module, what the remittances paid (COPAY) on the claims of
    ''' the modules in billtype (comma separated: BIL, OPC, OPR/OPD, PBL, IP/IPC) between fdte and
    ''' tdte. Only lines not yet collected count unless chkstatus; chkrej keeps only rejected
    ''' lines (nothing paid), chkexneg drops negative lines; a customer code narrows to that
    ''' customer. Nothing on failure.
    ''' </summary>
    Public Function GetPaymentAmt(ByVal billtype As String, ByVal strcustcode As String, ByVal chkrej As Boolean, ByVal chkstatus As Boolean, ByVal hosmulti As String, ByVal MHCode As String, ByVal fdte As Date, ByVal tdte As Date, ByVal chkexneg As Boolean) As DataTable
        Dim appset As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dtout As New DataTable
        Dim strsql As String = ""
        Dim blnFirst As Boolean = False
        Try
            con.ConnectionString = appset.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The outer query numbers rows by customer name and returns PayDate as text in the
            ' Oracle day/month/year, 12-hour format.
            strsql = "SELECT ROW_NUMBER () OVER (ORDER BY custname) Slno, CU_CODE, custname, Payamt, TO_CHAR (PAYDATE,'dd/MM/yyyy hh:mi:ss AM') PayDate, module FROM ( "
            ' Codes that no Case below matches are skipped, so a list such as "BIL,XYZ" produces
            ' only the BIL branch.
            For Each sModule As String In billtype.Split(","c)
                Dim sTable As String = "", sNo As String = "", sSlno As String = "", sLabel As String = sModule
                ' Each code maps to its bill table, bill-number column and serial column; OPD is
                ' labelled OPR and IP is labelled IPC, so the module literal and the remittance
                ' MODULE filter use the normalized code.
                Select Case sModule
                    Case "BIL" : sTable = "BILLMAST" : sNo = "BM_NO" : sSlno = "BMC_SLNO"
                    Case "OPC" : sTable = "OPBILLMAST" : sNo = "OP_NO" : sSlno = "OPC_SLNO"
                    Case "OPR", "OPD" : sTable = "RECEIPTMAST" : sNo = "RP_NO" : sSlno = "RPC_SLNO" : sLabel = "OPR"
                    Case "PBL" : sTable = "PBILLMAST" : sNo = "BM_NO" : sSlno = "BMC_SLNO"
                    Case "IP", "IPC" : sTable = "DISBILLMAST" : sNo = "DM_NO" : sSlno = "DMC_SLNO" : sLabel = "IPC"
                End Select
                If sTable = "" Then Continue For
                ' blnFirst prefixes UNION ALL to every branch after the first; its final value
                ' also tells whether any branch was built.
                If blnFirst Then strsql &= " UNION ALL "
                blnFirst = True
                ' The quoted module literal is taken from the Case mapping, never directly from
                ' billtype.
                strsql &= "SELECT CUSTOMER.CU_CODE CU_CODE, INITCAP (CUSTOMER.CUC_NAME) custname, SUM (NVL (Eclaimdenial.COPAY, 0)) Payamt, ECLAIMDENIALMAST.PAYDATE PayDate, '" & sLabel & "' module "
                strsql &= "FROM Eclaimdenial, " & sTable & ", ECLAIMDENIALMAST, CUSTOMER "
                strsql &= "WHERE ECLAIMDENIALMAST.BILLNO = Eclaimdenial.BILLNO AND ECLAIMDENIALMAST.MODULE = '" & sLabel & "' AND ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO "
                ' Links a remittance line to its bill: characters 5 to 14 of ECLAIMDENIAL.BILLNO
                ' must equal the bill number, and its first four characters must equal the first
                ' four of the bill's serial.
                strsql &= "AND " & sTable & "." & sNo & " = SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10) AND SUBSTR (" & sTable & "." & sSlno & ", 1, 4) = SUBSTR (ECLAIMDENIAL.BILLNO, 1, 4) "
                strsql &= "AND CUSTOMER.CU_CODE = " & sTable & ".CU_CODE AND ECLAIMDENIALMAST.PAYDATE >= ? AND ECLAIMDENIALMAST.PAYDATE <= ? "
                ' OleDb placeholders are positional, so each branch adds its own date pair,
                ' customer and MH values in the order its "?" marks appear in the final text.
                cmd.Parameters.AddWithValue("?", fdte.Date)
                ' Extends the end date to the last second of its day: a tdte of 5 March allows
                ' payments up to 5 March 23:59:59.
                cmd.Parameters.AddWithValue("?", tdte.Date.AddDays(1).AddSeconds(-1))
                ' Without chkstatus only lines whose collection flag is 'N' or null are summed.
                If Not chkstatus Then strsql &= "AND NVL(Eclaimdenial.PRPC_COLLECTION,'N') = 'N' "
                ' chkrej takes precedence: when both flags are set, only zero-paid lines remain
                ' and the non-negative filter is not applied.
                If chkrej Then
                    strsql &= "AND NVL(Eclaimdenial.COPAY,0) = 0 "
                ElseIf chkexneg Then
                    strsql &= "AND NVL(Eclaimdenial.COPAY,0) >= 0 "
                End If
                If Not String.IsNullOrEmpty(strcustcode) Then
                    strsql &= "AND " & sTable & ".CU_CODE = ? "
                    cmd.Parameters.AddWithValue("?", strcustcode)
                End If
                ' The MH filter is added only when hosmulti is exactly "Y".
                If hosmulti = "Y" Then
                    strsql &= "AND " & sTable & ".MH_CODE = ? "
                    cmd.Parameters.AddWithValue("?", If(MHCode, ""))
                End If
                ' Produces one row per customer, pay date and module, summing COPAY over all
                ' matching lines.
                strsql &= "GROUP BY CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME, ECLAIMDENIALMAST.PAYDATE "
            Next
            strsql &= ") ORDER BY custname"
            ' If no code was recognized the built text is never executed and an empty table with
            ' no columns is returned.
            If Not blnFirst Then Return dtout
            cmd.CommandText = strsql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtout.Load(dr)
            End Using
            con.Close()
            Return dtout
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table here, so they must tell a failure
            ' apart from no payments.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Posts write-offs, one receipt collection component at a time: each bill Getwriteoffdetails
    ''' returns for the component's module, customer and pay date gets a RECPCOLLECTIONDETL row of
    ''' type 'W' carrying the written-off amount as its discount, and its remittance lines are
    ''' marked written off (PRPC_WRITEOFF 'Y'), so they leave that read. One transaction per call.
    ''' Returns "1" on success and "0" after a logged failure, as SavePayment does.
    ''' </summary>
    Public Function SaveWriteoff(ByVal RecpcollectionDto As RecpcollectionDto) As String
        Dim oAppsettings As New AppSettings()
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        ' Read before the Try, so an exception from GetMultihosp reaches the caller instead of
        ' producing "0".
        Dim mulhosp As String = GetMultihosp()
        Try
            ' All write-off rows are read before the transaction opens; if any component's read
            ' fails, nothing has been written yet.
            Dim lstRows As New List(Of KeyValuePair(Of RecpcollectionDetlDto, DataRow))
            For Each oDetl As RecpcollectionDetlDto In RecpcollectionDto.RequestedComponents
                Dim dtWriteoff As DataTable = Getwriteoffdetails(oDetl.Modules, oDetl.cuscode, oDetl.PayDate1, mulhosp, oDetl.MHcode)
                If dtWriteoff Is Nothing Then Throw New Exception("Write-off details could not be read for " & oDetl.Modules)
                For Each dr As DataRow In dtWriteoff.Rows
                    lstRows.Add(New KeyValuePair(Of RecpcollectionDetlDto, DataRow)(oDetl, dr))
                Next
            Next
            conn.ConnectionString = oAppsettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction
            cmd.Transaction = trans
            ' rcnSl and lastRcc carry the detail serial numbering from one row to the next within
            ' the same collection.
            Dim rcnSl As Integer = 0
            Dim lastRcc As String = Nothing
            For Each oPair As KeyValuePair(Of RecpcollectionDetlDto, DataRow) In lstRows
                Dim oDetl As RecpcollectionDetlDto = oPair.Key
                Dim dr As DataRow = oPair.Value
                cmd.Parameters.Clear()
                ' On a new collection the next serial is read from the table. The read runs inside
                ' the transaction, so it counts the rows already inserted here: a maximum of 4
                ' gives 5, then 6 for the next row of the same collection.
                If oDetl.rccslno <> lastRcc Then
                    cmd.CommandText = "Select Nvl(Max(Rcn_Sl),0)+1 Rcn_Sl From Recpcollectiondetl Where RCC_SLNO = ? "
                    cmd.Parameters.AddWithValue("?", If(oDetl.rccslno, ""))
                    rcnSl = CInt(cmd.ExecuteScalar())
                    lastRcc = oDetl.rccslno
                    cmd.Parameters.Clear()
                Else
                    rcnSl += 1
                End If
                ' Write-off rows carry zero amount and zero dispute, cancel 'N' and type 'W'; the
                ' only money value they carry is the discount.
                cmd.CommandText = "Insert Into Recpcollectiondetl (Rcc_Slno,Modules,Rcn_Sl,Rc_No,Rcd_Date,Moduleslno,Ou_Code,Cn_Code,Rcn_Amount,Rcn_Disput,Pt_No,Ptc_Ptname, " &
                                  "Rcc_Cancel,Billno,Billdate,Rdn_Discount,Rcd_Entereddate,Rcc_Type,Us_Code,mh_code,E_PAYREFERNCENO,E_PAYSETTLEMENTDATE,REM_NO) " &
                                  "Values (?,?,?,?,Sysdate,?,?,?,0,0,?,?,'N',?,?,?,Sysdate,'W',?,?,?,?,?)"
                cmd.Parameters.AddWithValue("?", If(oDetl.rccslno, ""))
                cmd.Parameters.AddWithValue("?", If(oDetl.Modules, ""))
                cmd.Parameters.AddWithValue("?", rcnSl)
                cmd.Parameters.AddWithValue("?", If(oDetl.rcno, ""))
                cmd.Parameters.AddWithValue("?", dr("Bmcslno"))
                cmd.Parameters.AddWithValue("?", dr("OU_CODE"))
                cmd.Parameters.AddWithValue("?", dr("CN_CODE"))
                cmd.Parameters.AddWithValue("?", dr("PT_NO"))
                cmd.Parameters.AddWithValue("?", dr("PTC_NAME"))
                cmd.Parameters.AddWithValue("?", dr("BILLNO"))
                cmd.Parameters.AddWithValue("?", dr("BILLDATE"))
                ' The written-off amount is stored as Rdn_Discount.
                cmd.Parameters.AddWithValue("?", dr("Writeoffamt"))
                cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                ' The component's MH code is used when present; otherwise the session's HoCode,
                ' and "" if that is missing too.
                cmd.Parameters.AddWithValue("?", If(oDetl.MHcode, If(HttpContext.Current.Session("HoCode"), "")))
                cmd.Parameters.AddWithValue("?", dr("REFERENCENO"))
                cmd.Parameters.AddWithValue("?", dr("PAYDATE"))
                cmd.Parameters.AddWithValue("?", dr("REM_NO"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                ' Matches on ACT_BILLNO from the read rather than BILLNO, and only marks lines
                ' with a nonzero ECLAIMWRITEOFF.
                cmd.CommandText = "Update ECLAIMDENIAL Set PRPC_WRITEOFF = 'Y' Where BILLNO = ? AND REM_NO = ? AND NVL(ECLAIMWRITEOFF,0) <> 0"
                cmd.Parameters.AddWithValue("?", dr("ACT_BILLNO"))
                cmd.Parameters.AddWithValue("?", dr("REM_NO"))
                cmd.ExecuteNonQuery()
            Next
            trans.Commit()
            conn.Close()
            Return "1"
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Unlike the two generators above, the failure is logged before the rollback and is
            ' not rethrown.
            If trans IsNot Nothing Then trans.Rollback()
            ' "0" is also returned when a write-off read came back Nothing, before any transaction
            ' was opened.
            Return "0"
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
