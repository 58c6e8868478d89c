' Builds two parallel arrays, 45 OPADVANCE column names and 45 values in the same order, and feeds
' them either to an UPDATE keyed on AR_SLNO or to an INSERT that puts AR_SLNO first, so both
' statements come from one list. Every statement runs on one command enlisted in one transaction,
' including the number generators and the APPLOG insert. The DTO is changed in place: a missing
' hospital code, serial, advance number and date are filled in before the row is written.
Partial Public Class OPAdvanceDAL

    ''' <summary>
    ''' Saves an OP advance in one transaction and returns its AR_SLNO: a new advance (mode "" or
    ''' "S") is numbered by gen_opadv_slno and gen_opadvance_no and written to OPADVANCE, the row
    ''' AdvanceDetails and PrintAdvance read; mode "E" rewrites it; mode "C" cancels it with the
    ''' cancel remarks. Edits and cancels are logged in APPLOG. Returns "" after a logged failure.
    ''' </summary>
    Public Function SaveAdvanceEntry(ByVal _advacnedto As Cylaza.Sysatro.CAS.Core.OPAdvanceDto, ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto, Optional ByVal mode As String = "") As String
        Dim oAppSettings As New AppSettings
        Dim oCommand As New OleDb.OleDbCommand
        Dim oConnection As New OleDb.OleDbConnection
        Dim oTransaction As OleDb.OleDbTransaction = Nothing
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' Every later statement runs on this transaction, so a failure at any step undoes the
            ' advance row and any APPLOG entry together.
            oTransaction = oConnection.BeginTransaction
            oCommand.Transaction = oTransaction
            With _advacnedto
                ' The hospital code is filled in from the session before numbering because
                ' gen_opadv_slno and gen_opadvance_no both take it. The value is written back into
                ' the DTO, so it is also stored in the MH_CODE column.
                If .MH_CODE & "" = "" Then .MH_CODE = System.Web.HttpContext.Current.Session("HoCode") & ""
                If mode = "C" Then
                    ' A cancel changes only the cancel flag, the remarks, the cancelling user and
                    ' EDDATE, and every other column keeps its stored value. A blank cancelling
                    ' user falls back to the session's UserCode.
                    OPBillDAL.OpBillSql(oCommand, "UPDATE OPADVANCE SET ARC_CANCEL = 'Y', ARC_CANREMARKS = ?, ARC_CANUSCODE = ?, EDDATE = SYSDATE WHERE AR_SLNO = ?",
                                        .ARC_CANREMARKS, IIf(.ARC_CANUSCODE & "" = "", System.Web.HttpContext.Current.Session("UserCode") & "", .ARC_CANUSCODE), .SLNO).ExecuteNonQuery()
                Else
                    ' Position N here pairs with position N in aVals. Both arrays hold 45 entries,
                    ' so adding, removing or reordering a column means changing both arrays at the
                    ' same index.
                    Dim aCols() As String = {"ARD_DATE", "AR_NO", "PT_NO", "ARC_DESCRIPTION", "ARN_AMOUNT", "ARN_REFUND", "ARC_TYPE", "ARC_CHEQUNO", "ARC_CHEQDATE", "ARC_BANK", "ARC_CANCEL", "US_CODE",
                        "ARC_ENT", "ARC_FINYEAR", "CN_CODE", "ARD_SETTLED", "ARC_REF", "ARC_TRANSFER", "BL_CODE", "MH_CODE", "ARC_PRINTED", "ARN_PRINTCOPY", "OPC_CARDNO", "OPC_CARDNAME", "OPD_EXPDATE",
                        "ARN_CASH", "ARN_CHEQUE", "ARN_CARD", "OPC_CARDAPPCODE", "OPC_OP", "OPC_IP", "OPC_BILL", "OPC_PHARM", "OPC_OTHER", "OU_CODE", "OPC_IPCNCODE", "OPC_BLCNCODE", "OPC_PHCNCODE",
                        "SW_CODE", "BP_CODE", "BKC_CODE", "OPC_BANKTRANSTYPE", "ARC_SWBKCODE", "OPC_KEY", "IP_NO"}
                    ' Only new saves get numbers and a date. An edit keeps the AR_SLNO, AR_NO and
                    ' date already in the DTO.
                    If mode <> "E" Then
                        ' A serial already present in the DTO is kept as it is. Otherwise
                        ' gen_opadv_slno supplies one from the current year and the hospital code.
                        If .SLNO & "" = "" Then .SLNO = OPBillDAL.OpBillSql(oCommand, "Select gen_opadv_slno(?,?) from dual", DateTime.Now.Year.ToString, .MH_CODE).ExecuteScalar() & ""
                        If .AdvNO & "" = "" Then .AdvNO = OPBillDAL.OpBillSql(oCommand, "Select gen_opadvance_no(?) from dual", .MH_CODE).ExecuteScalar() & ""
                        ' An unassigned Date equals Nothing (its default value), so this catches a
                        ' DTO whose advance date was never set.
                        If .AdvDate = Nothing Then .AdvDate = DateTime.Now
                    End If
                    ' Val turns a blank or non-numeric refund or print-copy value into 0. Unset
                    ' cheque and card-expiry dates are sent as DBNull, so those columns become
                    ' NULL, and a blank cancel flag is stored as N.
                    Dim aVals() As Object = {.AdvDate, .AdvNO, .PT_NO, .AdvDescription, .TotAdvAmount, Val(.AdvRefund & ""), .AdvType, .CheqNo, IIf(.CheqDate = Nothing, DBNull.Value, .CheqDate), .Bank,
                        IIf(.Cancel & "" = "", "N", .Cancel), .US_CODE, .ARC_ENT, .FinYear, .CN_CODE, .ARD_SETTLED, .Chqref, .ARC_TRANSFER, .BL_CODE, .MH_CODE, .Printed, Val(.PrintCopy & ""), .CardNo, .CardName,
                        IIf(.CardExpDate = Nothing, DBNull.Value, .CardExpDate), .CashAmount, .CheqAmount, .CardAmount, .CCAuthCode, .OPC_OP, .OPC_IP, .OPC_BILL, .OPC_PHARM, .Opc_Other, .OU_CODE,
                        .OPC_IPCNCODE, .OPC_BLCNCODE, .OPC_PHCNCODE, .Sw_Code, .Bp_Code, .Bkc_Code, .Opc_Banktranstype, .ARC_SWBKCODE, .OnlinePaymentKey, .Ip_No}
                    If mode = "E" Then
                        ' With columns {A, B} the text is SET A = ?, B = ?, EDDATE = SYSDATE WHERE
                        ' AR_SLNO = ?, so SLNO is appended last to meet the final placeholder.
                        OPBillDAL.OpBillSql(oCommand, "UPDATE OPADVANCE SET " & String.Join(" = ?, ", aCols) & " = ?, EDDATE = SYSDATE WHERE AR_SLNO = ?", aVals.Concat(New Object() {.SLNO}).ToArray()).ExecuteNonQuery()
                    Else
                        ' SLNO is prepended to match the leading AR_SLNO placeholder, which gives
                        ' 46 placeholders for 46 values.
                        OPBillDAL.OpBillSql(oCommand, "INSERT INTO OPADVANCE (AR_SLNO, " & String.Join(", ", aCols) & ", EDDATE) VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aCols.Length)) & ", SYSDATE)",
                                            New Object() {.SLNO}.Concat(aVals).ToArray()).ExecuteNonQuery()
                    End If
                End If
                ' Only edits and cancels are logged, and only when a log DTO is passed. The log
                ' entry shares the transaction, so a later failure removes it too.
                If (mode = "E" Or mode = "C") AndAlso _ApplogDTO IsNot Nothing Then OPBillDAL.InsertOpBillApplog(oCommand, _ApplogDTO)
            End With
            oTransaction.Commit()
            oConnection.Close()
            ' Returns the serial that was passed in or generated above.
            Return _advacnedto.SLNO
        Catch ex As Exception
            ' The rollback runs only if the transaction was started, because a failure while
            ' opening the connection leaves oTransaction as Nothing.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' An empty string marks failure, and the exception detail goes only to the log file.
            Return ""
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
