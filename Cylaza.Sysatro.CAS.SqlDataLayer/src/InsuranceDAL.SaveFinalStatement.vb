' Closes insurance receipts as finally settled, checking each receipt's totals before writing any
' claim status. For each receipt serial in the DTO, it first checks the net balance against the
' receipt master, then the detail sum and, if procedure marking is on, the procedure sum. It then
' writes one Ins_Claimstatus row per bill found in the receipt's details and updates that bill's
' claim flag in the matching bill table. Last, it marks the receipt master finished and records
' any refund. All receipts share one connection, one command and one transaction, which is
' committed only after the last receipt.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Returns "Success" once every receipt is written and committed, or the first check's message
    ''' text. The lists rccslno, RefundAmt, marking, Sessionid and Remarks are read by the same
    ''' index, so each must have at least as many items as rccslno.
    ''' </summary>
    Public Function SaveFinalStatement(ByVal _FinalSettlementDto As FinalSettlementDto) As String
        Dim objOdbcTrans As OleDbTransaction
        Dim BalAmount As Double
        Dim insdate As Date
        Dim Rs As OleDbDataAdapter
        Dim insnumber As Integer
        Dim StrQuery As String = ""
        Dim RccCash As String
        Dim rcccashamt, rccchkamt, rccddamt As Double
        Dim rcccardamt, rcfamt, RcnAmount, MarkAmt, GrossAmount As Double
        Dim Refund As Double
        ' Supplies both the connection string and the error log writer used in the Catch block.
        Dim objAppSettings As New AppSettings
        Dim Refunddate As String
        Dim ds1 As New DataSet
        Dim dsin As DataSet
        Dim refundstring As Boolean
        Dim insslnomax As String
        Dim objDbFunctions As ClassDbFunctions
        Dim Status, EDate As String
        Dim SessionId As String
        Dim Billmodule, Modules As String
        ' These tables and dtMaster1 are reused for every receipt, so each is cleared before it is
        ' loaded.
        Dim dtt1, dtt3, dtt2 As New DataTable()
        Dim tosettle, DetAmt As Double
        Dim settleamt As String
        insslnomax = ""
        Dim dtMaster1, dtDetail As New DataTable
        Dim ColAmt As Double

        refundstring = False
        objDbFunctions = New ClassDbFunctions
        SessionId = ""
        Rs = New OleDbDataAdapter
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            objOdbcTrans = con.BeginTransaction
            cmd.Transaction = objOdbcTrans
            ' Each pass validates and settles one receipt inside the shared transaction. An
            ' earlier receipt's writes are only committed once all later receipts have passed too.
            For i As Integer = 0 To _FinalSettlementDto.rccslno.Count - 1
                dtMaster1.Clear()
                ' The alias Rcn_Amount is the net amount: all five tender columns minus the four
                ' refund columns. For example, cash 600 and card 400 with a cash refund of 100
                ' gives 900. The raw Rcn_Amount column is read separately as MarkAmt. Cancelled
                ' receipts are filtered out.
                StrQuery = "Select Nvl(Rcn_Balamt,0) Balance,(Nvl(Rcn_Cash, 0) + Nvl(Rcn_Chk, 0) + Nvl(Rcn_Dd, 0) + Nvl(Rcn_Card, 0)+ Nvl(Rcn_Neft,0)) - (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) Rcn_Amount, Nvl(Rcn_Cash,0) Rcn_Cash,Nvl(Rcn_Chk,0) Rcn_Chk,Nvl(Rcn_Dd,0) Rcn_Dd,Nvl(Rcn_Card,0) Rcn_Card,Nvl(Rcn_Neft,0) Rcn_Neft, (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) Refund,Rfd_Date,Nvl(Rcn_Amount,0) MarkAmt From Recpcollectionmast Where Rcc_Slno = ? And Nvl(Rcc_Cancel,'N') = 'N'"
                cmd.CommandText = StrQuery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _FinalSettlementDto.rccslno(i).ToString.Trim)
                Using DrDataReader As OleDbDataReader = cmd.ExecuteReader
                    dtMaster1.Load(DrDataReader)
                End Using
                If Not dtMaster1 Is Nothing AndAlso dtMaster1.Rows.Count > 0 Then
                    ' If several master rows match, the values from the last row are the ones used
                    ' by the checks below.
                    For Each dr1 In dtMaster1.Rows
                        BalAmount = CDbl(IIf(IsDBNull(dr1("Balance")) = True, 0, dr1("Balance")))
                        RcnAmount = CDbl(IIf(IsDBNull(dr1("Rcn_Amount")) = True, 0, dr1("Rcn_Amount")))
                        MarkAmt = CDbl(IIf(IsDBNull(dr1("MarkAmt")) = True, 0, dr1("MarkAmt")))
                        rcccashamt = CDbl(IIf(IsDBNull(dr1("Rcn_Cash")) = True, 0, dr1("Rcn_Cash")))
                        rccchkamt = CDbl(IIf(IsDBNull(dr1("Rcn_Chk")) = True, 0, dr1("Rcn_Chk")))
                        rccddamt = CDbl(IIf(IsDBNull(dr1("Rcn_Dd")) = True, 0, dr1("Rcn_Dd")))
                        rcccardamt = CDbl(IIf(IsDBNull(dr1("Rcn_Card")) = True, 0, dr1("Rcn_Card")))
                        Refund = CDbl(IIf(IsDBNull(dr1("Refund")) = True, 0, dr1("Refund")))

                        If IsDBNull(dr1("Rfd_Date")) = False Then
                            Refunddate = dr1("Rfd_Date")
                            insdate = CDate(Refunddate)
                            Refunddate = "To_Date('" & Format(CDate(Refunddate), "dd-MM-yyyy") + "','dd/MM/yyyy')"
                            refundstring = True
                        Else
                            refundstring = False
                        End If

                    Next
                Else
                    Return "Receipt Details Not Found.."
                End If
                ' The stored balance may not exceed the net receipt amount, and the next check
                ' rejects a negative balance.
                If BalAmount > RcnAmount Then
                    Return "Balance Amount Mismatch Found.."
                End If


                If BalAmount < 0 Then
                    Return "Not Enough Balance Found.."
                End If

                ' Sum without Group By always yields one row, and it is NULL when there are no
                ' detail rows, which the code below turns into 0.
                StrQuery = "Select Sum(Nvl(Rcn_Amount,0) + Nvl(Rcn_Extamt,0)) Coll From Recpcollectiondetl Where Nvl(Rcc_Cancel,'N') = 'N' And Rcc_Slno = ?"
                cmd.CommandText = StrQuery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _FinalSettlementDto.rccslno(i).ToString.Trim)
                dtt1.Clear()
                Using DrDataReader As OleDbDataReader = cmd.ExecuteReader
                    dtt1.Load(DrDataReader)
                End Using
                If Not dtt1 Is Nothing AndAlso dtt1.Rows.Count > 0 Then
                    If Not IsDBNull(dtt1.Rows(0)("Coll")) Then
                        BalAmount = Val(dtt1.Rows(0)("Coll"))
                    Else
                        BalAmount = 0
                    End If
                Else
                    Return "Details Not Found Against the Receipt.."
                End If
                ' Formatting to two decimals and reading the value back rounds both sides before
                ' the exact comparison. For example, 799.999 becomes 800.
                tosettle = Val(Format(Val(BalAmount), "#####.00"))
                settleamt = _FinalSettlementDto.RefundAmt(i).ToString.Trim
                ' The details must account for the net amount less this refund. For example, a net
                ' amount of 1000 with a refund of 200 needs a detail total of 800.
                DetAmt = Val(Format(Val(RcnAmount) - Val(settleamt), "#####.00"))
                If tosettle <> DetAmt Then
                    Return "Detail Amount Mismatch Found.."
                End If

                ' With marking "Y", the procedure-level amounts must add up to the raw Rcn_Amount
                ' of the master (MarkAmt), not to the net amount.
                If _FinalSettlementDto.marking(i).ToString.Trim = "Y" Then
                    BalAmount = 0
                    StrQuery = "Select Sum(Nvl(Rpn_Amount,0)) Coll From Recpcollectionprocdetls Where Nvl(Rcc_Cancel,'N') = 'N' And Rcc_Slno = ?"

                    cmd.CommandText = StrQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", _FinalSettlementDto.rccslno(i).ToString.Trim)
                    dtt3.Clear()
                    Using DrDataReader As OleDbDataReader = cmd.ExecuteReader
                        dtt3.Load(DrDataReader)
                    End Using
                    If Not dtt3 Is Nothing AndAlso dtt3.Rows.Count > 0 Then
                        If Not IsDBNull(dtt3.Rows(0)("Coll")) Then
                            BalAmount = Val(dtt3.Rows(0)("Coll"))
                        Else
                            BalAmount = 0
                        End If
                    Else
                        Return "Procedure Wise Details Not Found Against the Receipt "
                    End If
                    tosettle = Val(Format(Val(BalAmount), "#####.00"))
                    DetAmt = Val(Format(Val(MarkAmt), "#####.00"))
                    If tosettle <> DetAmt Then
                        Return "Procedure Marking Amount Mismatch Found.."
                    End If
                End If

                ' The inner query sums each Rcn_Sl and entered-date group. The outer query then
                ' yields one row per bill (Modules, Moduleslno). In that row, Submitted is the
                ' largest single group total, including pending amounts. Settled and Writeoff are
                ' added across the groups, and Settled excludes pending.
                StrQuery = "Select Modules,Moduleslno,Max(Rcd_Entereddate) Rcd_Entereddate,Max(Submitted) Submitted," & _
                        " Sum(Settled) Settled,Sum(Writeoff) Writeoff From ( Select Modules,Moduleslno,Rcn_Sl,Rcd_Entereddate,Sum(Nvl(Rcn_Amount,0)+" & _
                        "Nvl(Rdn_Discount,0)+ Nvl(Rcn_Disput,0)+Nvl(Rcn_Pendamt,0)) Submitted, Sum(Nvl(Rcn_Amount,0)+" & _
                    "Nvl(Rdn_Discount,0)+Nvl(Rcn_Disput,0)) Settled,Sum(Nvl(Rcn_Disput,0)) Writeoff From Recpcollectiondetl Where Nvl(Rcc_Cancel,'N') = 'N' And " & _
                    "Rcc_Slno = ? Group By Modules,Moduleslno,Rcn_Sl,Rcd_Entereddate ) " & _
                    "Group By Modules,Moduleslno"

                cmd.CommandText = StrQuery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _FinalSettlementDto.rccslno(i).ToString.Trim)
                dtt2.Clear()
                Using DrDataReader As OleDbDataReader = cmd.ExecuteReader
                    dtt2.Load(DrDataReader)
                End Using
                ' If the receipt has no detail rows here, no claim status rows are written, but
                ' the receipt is still marked finished below.
                If Not dtt2 Is Nothing Then
                    If dtt2.Rows.Count > 0 Then
                        For Each dr In dtt2.Rows
                            Billmodule = CStr(IIf(IsDBNull(dr("Moduleslno")) = True, "", dr("Moduleslno")))
                            Modules = CStr(IIf(IsDBNull(dr("Modules")) = True, "", dr("Modules")))

                            GrossAmount = CDbl(IIf(IsDBNull(dr("Submitted")) = True, 0, dr("Submitted")))
                            ColAmt = CDbl(IIf(IsDBNull(dr("Settled")) = True, 0, dr("Settled")))
                            rcfamt = CDbl(IIf(IsDBNull(dr("Writeoff")) = True, 0, dr("Writeoff")))
                            If IsDBNull(dr("Rcd_Entereddate")) = False Then
                                EDate = Format(dr("Rcd_Entereddate"), "dd/MM/yyyy")
                            Else
                                EDate = ""
                            End If
                            If EDate <> "" Then
                                ' Any non-empty Status returned by the validator counts as a
                                ' rejected date and ends the method.
                                Status = objDbFunctions.Datevalidnew(EDate, Status)
                                If Status <> "" Then
                                    Return "Invalid Entered Date"
                                Else
                                    ' The date is embedded as an Oracle To_Date literal, or as
                                    ' Null when absent, so it can go straight into the insert and
                                    ' the settled-date updates.
                                    EDate = "To_Date('" & CDate(dr("Rcd_Entereddate")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
                                End If
                            Else
                                EDate = "Null"
                            End If
                            ' With Submitted 500: Settled 500 and Writeoff 500 gives "D", and
                            ' Settled 500 with Writeoff 100 gives "F". Settled 300 gives "P", and
                            ' Settled 0 gives an empty status, which skips the bill-table update.
                            If ColAmt = GrossAmount Then
                                If rcfamt = GrossAmount Then
                                    RccCash = "D"
                                Else
                                    RccCash = "F"
                                End If
                            ElseIf (ColAmt > 0) Then
                                RccCash = "P"
                            Else
                                RccCash = ""
                            End If

                            ' Converts the detail table's module codes to the codes stored in
                            ' Ins_Claimstatus and tested below. Any other code is kept unchanged
                            ' and matches no update branch.
                            If Modules = "IPC" Then
                                Modules = "IP"
                            ElseIf Modules = "OPC" Then
                                Modules = "OP"
                            ElseIf Modules = "OPR" Then
                                Modules = "OB"
                            ElseIf Modules = "BIL" Then
                                Modules = "BL"
                            ElseIf Modules = "PBL" Then
                                Modules = "PH"
                            End If


                            dsin = New DataSet

                            ' The next Inn_Number is one past the highest for this bill and
                            ' module. With no earlier rows, Max gives NULL, so insnumber becomes
                            ' 0. SessionId is reused here to hold the latest Ins_Slno, not a
                            ' session.
                            StrQuery = "Select Max(Nvl(Inn_Number,0))+1 Inn_Number,Max(Ins_Slno) Ins_Slno From Ins_Claimstatus Where Ins_Mainslno = ? And Ins_Module = ?"

                            dsin.Clear()
                            cmd.CommandText = StrQuery
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", Billmodule)
                            cmd.Parameters.AddWithValue("?", Modules)
                            cmd.ExecuteNonQuery()
                            Rs.SelectCommand = cmd
                            Rs.Fill(dsin, "InsDetail")

                            ' When this check fails, insnumber and SessionId keep their values
                            ' from the previous bill or receipt.
                            If dsin.Tables("InsDetail").Rows.Count > 0 Then
                                insnumber = CInt(IIf(IsDBNull(dsin.Tables("InsDetail").Rows(0)("Inn_Number")) = True, 0, dsin.Tables("InsDetail").Rows(0)("Inn_Number")))
                                SessionId = CStr(IIf(IsDBNull(dsin.Tables("InsDetail").Rows(0)("Ins_Slno")) = True, "", dsin.Tables("InsDetail").Rows(0)("Ins_Slno")))
                            End If
                            ' OleDb binds "?" placeholders by position, so the four parameters
                            ' added below must follow this order: bill serial, module, user code
                            ' from the DTO Sessionid, and previous Ins_Slno. Status, date and
                            ' amounts are written into the text directly.
                            StrQuery = "Insert Into Ins_Claimstatus (Ins_Mainslno,Inn_Number,Ins_Module,Ins_Status, Ins_Date,Us_Code,Editdate,Ins_Slno,Ind_Submittedamt,Ind_Writeoffamt,Ind_Settledamt, Inc_Type) Values(?," & insnumber & ",?, '" & RccCash & "'," & EDate & ",?,Sysdate, ?," & CStr(GrossAmount) & "," & CStr(rcfamt) & "," & CStr(ColAmt) & ",'W')"
                            cmd.CommandText = StrQuery
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", Billmodule)
                            cmd.Parameters.AddWithValue("?", Modules)
                            cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Sessionid(i).ToString.Trim)
                            cmd.Parameters.AddWithValue("?", SessionId)
                            cmd.ExecuteNonQuery()
                            StrQuery = ""
                            ' A partial status sets the bill's claim flag to 'T' and stamps the
                            ' in-date. Full or "D" status sets the flag to 'C' and also stores the
                            ' entered date as the settled date.
                            If RccCash = "P" Then
                                If Modules = "OP" Then
                                    StrQuery = "Update Opbillmast Set Opc_Claim = 'T',Opd_Ineddate = Sysdate Where Opc_Slno = ?"
                                ElseIf Modules = "OB" Then
                                    StrQuery = "Update Receiptmast Set Rpc_Claim = 'T',Rpd_Ineddate = Sysdate Where Rpc_Slno = ?"
                                ElseIf Modules = "IP" Then
                                    StrQuery = "Update Disbillmast Set Dmc_Claim = 'T',Dmd_Ineddate = Sysdate Where Dmc_Slno = ?"
                                ElseIf Modules = "BL" Then
                                    StrQuery = "Update Billmast Set Bic_Claim = 'T',Bid_Ineddate = Sysdate Where Bmc_Slno = ?"
                                ElseIf Modules = "PH" Then
                                    StrQuery = "Update Pbillmast Set Bmc_Claim = 'T',Bmd_Ineddate = Sysdate Where Bmc_Slno = ?"
                                End If
                            ElseIf RccCash = "F" Or RccCash = "D" Then
                                If Modules = "OP" Then
                                    StrQuery = "Update Opbillmast Set Opc_Claim = 'C',Opd_Settleddate = " & EDate & ",Opd_Ineddate = Sysdate Where Opc_Slno = ?"
                                ElseIf Modules = "OB" Then
                                    StrQuery = "Update Receiptmast Set Rpc_Claim = 'C',Rpd_Settleddate = " & EDate & ",Rpd_Ineddate = Sysdate Where Rpc_Slno = ?"
                                ElseIf Modules = "IP" Then
                                    StrQuery = "Update Disbillmast Set Dmc_Claim = 'C',Ipd_Settleddate = " & EDate & ",Dmd_Ineddate = Sysdate Where Dmc_Slno = ?"
                                ElseIf Modules = "BL" Then
                                    StrQuery = "Update Billmast Set Bic_Claim = 'C',Bid_Settleddate = " & EDate & ",Bid_Ineddate = Sysdate Where Bmc_Slno = ?"
                                ElseIf Modules = "PH" Then
                                    StrQuery = "Update Pbillmast Set Bmc_Claim = 'C',Bmd_Settleddate = " & EDate & ",Bmd_Ineddate = Sysdate Where Bmc_Slno = ?"
                                End If
                            End If
                            If StrQuery <> "" Then
                                cmd.CommandText = StrQuery
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", Billmodule)
                                cmd.ExecuteNonQuery()
                            End If
                        Next
                    End If
                End If

                ' The timestamp uses the invariant culture and a 12-hour clock with AM/PM, so it
                ' matches the Oracle mask 'dd/MM/yyyy hh:mi:ss AM'. The statement is built in
                ' pieces, and each piece's placeholders are added in text order.
                StrQuery = "Update Recpcollectionmast Set Rcc_Finish = 'F'," & _
                    "Rcc_Finaluscode = ?, " & _
                    "Rcd_Finaldate = To_Date('" + Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), " & _
                    "Rcc_Finalremarks = ?, "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Sessionid(i).ToString.Trim)
                cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Remarks(i).ToString.Trim)
                ' A positive refund goes to the first tender with a positive amount, checked in
                ' this order: cash, cheque, DD, card. If none is positive, no refund column or
                ' refund user is added.
                If Val(_FinalSettlementDto.RefundAmt(i).ToString.Trim) > 0 Then
                    If rcccashamt > 0 Then
                        StrQuery = StrQuery & "Rfn_Cash = Nvl(Rfn_Cash,0) + " & Val(_FinalSettlementDto.RefundAmt(i).ToString.Trim) & ",Rfc_User = ?, Rfd_Date = To_Date('" + Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                        cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Sessionid(i).ToString.Trim)
                    ElseIf rccchkamt > 0 Then
                        StrQuery = StrQuery & "Rfn_Chk = Nvl(Rfn_Chk,0) + " & Val(_FinalSettlementDto.RefundAmt(i).ToString.Trim) & ",Rfc_User = ?, Rfd_Date = To_Date('" + Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                        cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Sessionid(i).ToString.Trim)
                    ElseIf rccddamt > 0 Then
                        StrQuery = StrQuery & "Rfn_Dd = Nvl(Rfn_Dd,0) + " & Val(_FinalSettlementDto.RefundAmt(i).ToString.Trim) & ",Rfc_User = ?, Rfd_Date = To_Date('" + Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                        cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Sessionid(i).ToString.Trim)
                    ElseIf rcccardamt > 0 Then
                        StrQuery = StrQuery & "Rfn_Card = Nvl(Rfn_Card,0) + " & Val(_FinalSettlementDto.RefundAmt(i).ToString.Trim) & ",Rfc_User = ?, Rfd_Date = To_Date('" + Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                        cmd.Parameters.AddWithValue("?", _FinalSettlementDto.Sessionid(i).ToString.Trim)
                    End If
                End If
                ' The balance is zeroed, and the receipt's own cheque/DD number and date are
                ' copied into the refund columns. The receipt serial is the last placeholder, so
                ' it is bound last.
                StrQuery = StrQuery & "Rcn_Balamt = 0, Rfc_Chqddno = Rcc_Chqddno,Rfd_Chqdddate = Rcd_Chqdddate Where Rcc_Slno = ?"
                cmd.Parameters.AddWithValue("?", _FinalSettlementDto.rccslno(i).ToString.Trim)
                cmd.CommandText = StrQuery
                cmd.ExecuteNonQuery()
            Next
            ' One commit covers every receipt in the batch.
            objOdbcTrans.Commit()
            con.Close()
            Return "Success"
        Catch ex As Exception
            ' Rolls back the writes of every receipt processed so far in this call.
            If objOdbcTrans IsNot Nothing Then
                If objOdbcTrans IsNot Nothing Then objOdbcTrans.Rollback()
            End If
            ' The log line reads the current web request's URL, so it depends on
            ' HttpContext.Current being available. After logging, no Return runs, so the caller
            ' receives Nothing.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Disposing the connection also closes it when an early Return or an exception skipped
            ' the Close call.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
