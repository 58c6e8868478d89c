' Saves outpatient receipt bills, consolidated bills and visit keys through OleDb, running each
' save's SQL in one transaction. SaveVisitKey and SaveOPConsoleBill pass their writes as a lambda
' to SaveInTransaction, which owns the connection, commit, rollback and logging. SaveOPBill runs
' the same steps itself but rethrows instead of returning False. Every statement goes through
' OpBillSql, which clears and refills the positional parameters of the one shared command, so each
' statement must run before the next is built. Each column array serves both as SQL column names
' and as DTO property names, and DtoColumnValues returns values in that order, which keeps columns
' and placeholders aligned.
Partial Public Class OPBillDAL

    ''' <summary>
    ''' Opens a visit key (VISITKEY, numbered by gen_visitkey for the visit date) for the patient
    ''' at the hospital and returns it, or "" after a logged failure.
    ''' </summary>
    Public Function SaveVisitKey(ByVal dtVisit As Date, ByVal ptNo As String, ByVal mhCode As String) As String
        ' Declared outside the lambda so that the number generated inside the transaction can be
        ' read once it ends.
        Dim sVscNo As String = ""
        Dim bSaved As Boolean = SaveInTransaction("OPBillDAL", "SaveVisitKey", Sub(ocmdCommand As OleDb.OleDbCommand)
            ' Concatenating with "" turns a Nothing scalar into "" rather than failing here.
            sVscNo = OpBillSql(ocmdCommand, "SELECT gen_visitkey(?,?) from dual", dtVisit, mhCode).ExecuteScalar() & ""
            ' A visit starts with VSD_BILLGENERATED 'N'; both bill saves below set it to 'Y'. The
            ' trimmed number is stored, matching what is returned.
            OpBillSql(ocmdCommand, "INSERT INTO VISITKEY (VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED, VSC_MHCODE, VSC_TAXREQ) VALUES (?, ?, ?, 'N', ?, 'Y')",
                      sVscNo.Trim, dtVisit, Trim(ptNo & ""), mhCode).ExecuteNonQuery()
        End Sub)
        ' If the insert fails, sVscNo already holds a generated number, so only bSaved decides the
        ' result.
        Return If(bSaved, sVscNo.Trim, "")
    End Function

    ''' <summary>
    ''' Saves an OP receipt bill in one transaction and returns its RPC_SLNO. A new bill (mode "")
    ''' is numbered by GEN_RPCSLNO and GEN_RPNO and written to RECEIPTMAST with its lines in
    ''' RECEIPTDETL (linked to the consolidated bill opcSlno when given) and the advances it
    ''' adjusts in OPBILLADV ('OPR'); mode "E" rewrites the bill's columns, lines and advances;
    ''' mode "C" cancels the bill, its lines and advances. With setFlag "Y" the visit is marked
    ''' billed. Edits and cancels are logged in APPLOG. Throws on failure.
    ''' </summary>
    Public Function SaveOPBill(ByVal OPBillingsDTO As Cylaza.Sysatro.CAS.Core.OPBillingsDTO, ByVal OPBillingsDetailsList As List(Of Cylaza.Sysatro.CAS.Core.OPBillingsDetailsDto), ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto, ByVal setFlag As String, Optional ByVal mode As String = "", Optional ByVal sFrom As String = "", Optional ByVal opcSlno As String = "", Optional ByVal _ListAdvance As List(Of Cylaza.Sysatro.CAS.Core.BillingDto) = Nothing) As String
        ' The key RPC_SLNO is left out of this array because it is bound separately: first in the
        ' INSERT, last in the UPDATE's WHERE. Reordering these names is harmless, because the SQL
        ' text and DtoColumnValues both follow this one array.
        Dim aMastCols() As String = {"BL_CODE", "RPC_TYPE", "PT_NO", "SA_CODE", "PTC_NAME", "RPC_CACR", "CU_CODE", "DO_CODE", "RPN_NETAMT", "RPD_DATE", "RP_NO", "RPC_ENT", "CN_CODE", "RPN_GROAMT",
            "RPN_DISAMT", "RPN_REFUND", "RPN_COLLECTED", "RPN_ADJPAID", "RPN_ADJRECV", "RPN_BALANCE", "RPN_OUTSTAND", "RPC_CANCEL", "US_CODE", "RPC_PATIENT", "RPC_FINYEAR", "RPC_WESTBILL", "RPC_COLLPRINT",
            "RPC_CASHTYPE", "RPC_NAME", "RPC_ACCNO", "RPD_CHQDATE", "RPC_CARDNO", "RPD_EXPDATE", "RPC_CARDNAME", "RPC_NO", "VSC_SLNO", "RPN_TOTDEDUCT", "RPN_TOTCOPAYMENT", "RPN_PTPAYABLE", "RPN_CREDIT",
            "RPN_CASH", "RPN_CARD", "RPN_CHEQUE", "INS_SLNO", "SC_CODE", "RPN_ROUND", "RPC_ESIBILLNO", "RPC_ESINO", "RPD_ESIADMOPDATE", "RPD_ESIDISDATE", "MH_CODE", "RPC_MACHINE", "RPC_OSUSER", "RPC_MODULE",
            "RPC_INHOUSE", "RPC_PTCODE", "RPC_CCAUTHCODE", "RPC_CARDAPPCODE", "RPN_COLLEDCASH", "RPN_BALANCECASHRETURN", "RPC_COPERBASEDON", "RPN_ACTCREDIT", "RPD_COLLDATE", "RPC_COLLUSCODE",
            "RPC_COLLCNCODE", "RPC_BANKTRANSTYPE", "BP_CODE", "BKC_CODE", "SW_CODE", "RPN_TOTTAX", "RPN_TOTTAXCH", "RPN_TOTTAXCR", "RPC_TAXONNET", "RPN_TAXSPLIT1", "RPN_TAXSPLIT2", "RPC_STAFFCREDIT", "RPC_EMPCODE"}
        ' RPC_SLNO and RP_NO in this list are overwritten from the master by the loop below before
        ' binding.
        Dim aDetlCols() As String = {"PT_NO", "PD_CODE", "DO_CODE", "RPN_QTY", "RPN_RATE", "RPN_DISPER", "RPN_DISAMT", "DA_CODE", "RPN_NETAMT", "RPN_GROAMT", "RP_NO", "RPD_DATE", "RPC_SLNO", "RPC_CNT",
            "RPC_CACR", "RPC_CODE", "RPN_REFUND", "RPC_CANCEL", "US_CODE", "BL_CODE", "RPC_PATIENT", "RPN_DEDUCT", "OPN_DEDUCTPER", "RPC_SCHEME", "RPN_COPAYMENT", "RPN_COPAYMENTPER", "RPN_ACTUAL", "MH_CODE",
            "DC_CODE", "RPC_ZERORATE", "RPC_TAXCODE", "RPN_TAXPER", "RPN_TOTTAX", "RPN_TOTTAXCH", "RPN_TOTTAXCR", "RPN_TAXSPLITPER", "RPN_TAXSPLIT1", "RPN_TAXSPLIT2", "RPN_TAXSPLIT1CH", "RPN_TAXSPLIT2CH",
            "RPN_TAXSPLIT1CR", "RPN_TAXSPLIT2CR"}
        Dim ahAppSettings As New AppSettings
        ' This method manages its own connection, unlike SaveInTransaction, so it can return the
        ' bill number and rethrow.
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim otraTrana As OleDb.OleDbTransaction = Nothing
        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection
            ' With OleDb, every command on a connection with an open transaction must carry that
            ' transaction, or it will not execute.
            otraTrana = ocnConnection.BeginTransaction
            ocmdCommand.Transaction = otraTrana
            With OPBillingsDTO
                ' A blank hospital code falls back to the session's "HoCode", so this needs a
                ' current web request with a session.
                If .MH_CODE & "" = "" Then .MH_CODE = System.Web.HttpContext.Current.Session("HoCode") & ""
                If mode <> "" Then
                    ' For an edit or a cancel, the bill's 'OPR' advance rows are released first. A
                    ' cancel flags them, and an edit deletes them so the loop below writes the
                    ' current list again.
                    OpBillSql(ocmdCommand, IIf(mode = "C", "UPDATE OPBILLADV SET OAC_CANCEL = 'Y'", "DELETE FROM OPBILLADV") & " WHERE OPC_SLNO = ? AND OAC_MODULE = 'OPR'", .RPC_SLNO).ExecuteNonQuery()
                End If
                ' A cancel only flags the rows. Lines are not rewritten, advances are not
                ' re-added, and the visit flag is not touched.
                If mode = "C" Then
                    ' Bound in "?" order: remarks, session user, then the key. BMD_CANDATE takes
                    ' the database server's date.
                    OpBillSql(ocmdCommand, "UPDATE RECEIPTMAST SET RPC_CANCEL = 'Y', RPC_CANREMARKS = ?, BMD_CANDATE = SYSDATE, BMC_CANUSCODE = ? WHERE RPC_SLNO = ?",
                              .RPC_CANREMARKS, System.Web.HttpContext.Current.Session("UserCode") & "", .RPC_SLNO).ExecuteNonQuery()
                    OpBillSql(ocmdCommand, "UPDATE RECEIPTDETL SET RPC_CANCEL = 'Y' WHERE RPC_SLNO = ?", .RPC_SLNO).ExecuteNonQuery()
                Else
                    If mode = "E" Then
                        ' Joining {"A","B"} with " = ?, " gives "A = ?, B", and the appended " =
                        ' ?" completes "A = ?, B = ?". The key value is concatenated last to match
                        ' the WHERE placeholder.
                        OpBillSql(ocmdCommand, "UPDATE RECEIPTMAST SET " & String.Join(" = ?, ", aMastCols) & " = ?, RPD_EDDATE = SYSDATE WHERE RPC_SLNO = ?",
                                  DtoColumnValues(OPBillingsDTO, aMastCols).Concat(New Object() {.RPC_SLNO}).ToArray()).ExecuteNonQuery()
                        ' Every line is deleted and then written again from the list, so the list
                        ' must carry all of the bill's lines, not only the changed ones.
                        OpBillSql(ocmdCommand, "DELETE FROM RECEIPTDETL WHERE RPC_SLNO = ?", .RPC_SLNO).ExecuteNonQuery()
                    Else
                        ' Numbers are generated only when the caller left them blank. They are
                        ' written back to the DTO so the lines and the return value use them.
                        If .RPC_SLNO & "" = "" Then .RPC_SLNO = OpBillSql(ocmdCommand, "Select GEN_RPCSLNO(?,?) from dual", .RPC_FINYEAR, .MH_CODE).ExecuteScalar() & ""
                        If .RP_NO & "" = "" Then .RP_NO = OpBillSql(ocmdCommand, "Select GEN_RPNO(?,?,'N',?) from dual", .BL_CODE, .RPC_CACR, .MH_CODE).ExecuteScalar() & ""
                        ' The placeholder count is aMastCols.Length plus one for the leading
                        ' RPC_SLNO, matching the key value placed in front of the column values.
                        OpBillSql(ocmdCommand, "INSERT INTO RECEIPTMAST (RPC_SLNO, " & String.Join(", ", aMastCols) & ", RPD_EDDATE) VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aMastCols.Length)) & ", SYSDATE)",
                                  New Object() {.RPC_SLNO}.Concat(DtoColumnValues(OPBillingsDTO, aMastCols)).ToArray()).ExecuteNonQuery()
                    End If
                    ' nCnt counts lines in list order. A line with a blank RPC_CNT takes its
                    ' position: the third line gets "3" even if the earlier lines carried counts
                    ' of their own.
                    Dim nCnt As Integer = 0
                    For Each oDetail As Cylaza.Sysatro.CAS.Core.OPBillingsDetailsDto In OPBillingsDetailsList
                        nCnt += 1
                        ' These assignments change the caller's DTOs, and any serial or receipt
                        ' number a line carried is replaced.
                        oDetail.RPC_SLNO = .RPC_SLNO
                        oDetail.RP_NO = .RP_NO
                        If oDetail.RPC_CNT & "" = "" Then oDetail.RPC_CNT = nCnt.ToString
                        If oDetail.MH_CODE & "" = "" Then oDetail.MH_CODE = .MH_CODE
                        ' OPC_SLNO is appended after the detail columns. An empty opcSlno binds
                        ' DBNull, so the line stays unlinked; otherwise it is tied to that
                        ' consolidated bill, the same link SaveOPConsoleBill sets by UPDATE.
                        OpBillSql(ocmdCommand, "INSERT INTO RECEIPTDETL (" & String.Join(", ", aDetlCols) & ", OPC_SLNO) VALUES (" & String.Join(", ", Enumerable.Repeat("?", aDetlCols.Length)) & ", ?)",
                                  DtoColumnValues(oDetail, aDetlCols).Concat(New Object() {IIf(opcSlno = "", DBNull.Value, opcSlno)}).ToArray()).ExecuteNonQuery()
                    Next
                    ' A Nothing advance list counts as empty, so no OPBILLADV rows are written.
                    For Each oAdvance As Cylaza.Sysatro.CAS.Core.BillingDto In If(_ListAdvance, New List(Of Cylaza.Sysatro.CAS.Core.BillingDto))
                        OpBillSql(ocmdCommand, "INSERT INTO OPBILLADV (OPC_SLNO, AR_SLNO, OAC_AMOUNT, OAC_CANCEL, OAC_MHCODE, OAC_MODULE) VALUES (?, ?, ?, 'N', ?, 'OPR')",
                                  .RPC_SLNO, oAdvance.Ar_Slno, oAdvance.Oac_Amount, .MH_CODE).ExecuteNonQuery()
                    Next
                    ' Runs for both new bills and edits, and only when setFlag is "Y" and the bill
                    ' carries a visit number.
                    If setFlag = "Y" AndAlso .VSC_SLNO & "" <> "" Then
                        OpBillSql(ocmdCommand, "UPDATE VISITKEY SET VSD_BILLGENERATED = 'Y' WHERE VSC_SLNO = ?", .VSC_SLNO).ExecuteNonQuery()
                    End If
                End If
                ' The log row is written in the same transaction, so it commits or rolls back
                ' together with the bill.
                If mode <> "" AndAlso _ApplogDTO IsNot Nothing Then InsertOpBillApplog(ocmdCommand, _ApplogDTO)
            End With
            otraTrana.Commit()
            ocnConnection.Close()
            ' Returns the serial number, which may have been generated above.
            Return OPBillingsDTO.RPC_SLNO
        Catch ex As Exception
            ' The transaction is Nothing only if the failure came before BeginTransaction.
            If otraTrana IsNot Nothing Then otraTrana.Rollback()
            ahAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the InnerException of the one that is thrown.
            Throw New Exception("Failed to save the bill.", ex)
        Finally
            ' On success the connection is already closed. On failure, Dispose closes it.
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a consolidated OP bill in one transaction. The list carries, row by row: the bill
    ''' itself (the row with Dtotype "M", else the first), its category lines (rows with PC_CODE,
    ''' OPBILLDETL), the advances it adjusts (rows with AR_SLNO, OPBILLADV 'OPC') and the bills it
    ''' takes in (rows with RPC_SLNO, BMC_SLNO: their OPC_SLNO is set). A new bill is numbered by
    ''' gen_OPSLNO and GEN_OPNO; mode "E" rewrites it; mode "C" cancels it and releases what it took
    ''' in. The visit (VSC_SLNOUNIQ) is marked billed unless cancelling. Edits and cancels are
    ''' logged in APPLOG. False after a logged failure.
    ''' </summary>
    Public Function SaveOPConsoleBill(ByVal ConsoleDtlsList As List(Of Cylaza.Sysatro.CAS.Core.OPConsoleDetlsDto), ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto, ByVal ipReceipt As Double, Optional ByVal mode As String = "", Optional ByVal partpay As String = "", Optional ByVal surgbill As String = "") As Boolean
        ' Same convention as in SaveOPBill: the key OPC_SLNO is left out and bound on its own.
        Dim aMastCols() As String = {"OP_NO", "OPC_CACR", "OPD_DATE", "OP_VISTNO", "PT_NO", "CU_CODE", "DO_CODE", "OPN_GROSS", "OPN_DISCOUNT", "OPN_ADVANCE", "OPN_NETAMT", "OPN_CANCEL", "US_CODE",
            "OPC_FINYEAR", "BL_CODE", "CN_CODE", "OPN_REFUND", "INS_SLNO", "SC_CODE", "RPN_TOTDEDUCT", "RPN_TOTCOPAYMENT", "RPN_PTPAYABLE", "OPN_CASH", "OPN_CHEQUE", "OPC_CHQNO", "OPD_CHQDATE", "OPC_BANK",
            "OPN_CARD", "OPC_CARDNO", "OPN_CREDIT", "RPN_ORGCOPAYMENT", "OPC_INSCLAME", "OPC_EMPCODE", "MH_CODE", "OPC_BANKTRANSTYPE", "BP_CODE", "OPC_HOSBKCCODE", "SW_CODE", "OPN_TOTTAX", "OPN_TOTCESS",
            "FOLIO", "OPN_OPRECIPT", "OPN_SURGERY", "OPN_BILLING", "OPN_PHARMACY", "OPN_RECVD", "OPC_DESC", "OPC_ACCNO", "OPD_EXPDATE", "INS_OPAPPROVALCODE", "OPC_MACHINE", "OPC_OSUSER", "OPC_MODULE",
            "OPN_COLLEDCASH", "OPN_BALANCECASHRETURN", "BMC_CCAUTHCODE", "OPC_CARDAPPCODE", "OPN_SALETAXCH", "OPN_SALETAXCR", "OPN_CGST", "OPN_SGST", "OPN_TAXSPLIT1CH", "OPN_TAXSPLIT2CH",
            "OPN_TAXSPLIT1CR", "OPN_TAXSPLIT2CR", "OPN_CESSCH", "OPN_CESSCR"}
        ' OPC_SLNO is put in front of these values when a category line is inserted.
        Dim aDetlCols() As String = {"OP_NO", "FOLIO", "OPC_CACR", "OPD_DATE", "RPN_PTPAYABLE", "PC_CODE", "OPDN_OPRECIPT", "OPDN_SURGERY", "OPDN_BILLING", "OPDN_PHARMACY", "OPDN_DISCOUNT", "OPDN_REFUND",
            "RPN_DEDUCT", "RPN_COPAYMENT", "RPN_NOTINSURED", "MH_CODE"}
        ' The result is SaveInTransaction's: True after commit, False after rollback and logging,
        ' including failures thrown inside this lambda.
        Return SaveInTransaction("OPBillDAL", "SaveOPConsoleBill", Sub(ocmdCommand As OleDb.OleDbCommand)
            Dim oMast As Cylaza.Sysatro.CAS.Core.OPConsoleDetlsDto = ConsoleDtlsList.FirstOrDefault(Function(r) r.Dtotype & "" = "M")
            ' With no "M" row, the first row is the master. An empty list throws here, so the save
            ' returns False.
            If oMast Is Nothing Then oMast = ConsoleDtlsList(0)
            With oMast
                If .MH_CODE & "" = "" Then .MH_CODE = System.Web.HttpContext.Current.Session("HoCode") & ""
                If mode <> "" Then
                    ' An edit or a cancel first releases everything the bill holds; an edit then
                    ' writes it again below.
                    OpBillSql(ocmdCommand, IIf(mode = "C", "UPDATE OPBILLADV SET OAC_CANCEL = 'Y'", "DELETE FROM OPBILLADV") & " WHERE OPC_SLNO = ? AND OAC_MODULE = 'OPC'", .OPC_SLNO).ExecuteNonQuery()
                    ' Category lines are deleted for cancels as well, so a cancelled consolidated
                    ' bill keeps no OPBILLDETL rows.
                    OpBillSql(ocmdCommand, "DELETE FROM OPBILLDETL WHERE OPC_SLNO = ?", .OPC_SLNO).ExecuteNonQuery()
                    ' Clears the link from receipt, bill and pharmacy-bill lines so that they are
                    ' free again. An edit links them again below from the rows it is given.
                    For Each sTable As String In New String() {"RECEIPTDETL", "BILLDETL", "PBILLDETL"}
                        OpBillSql(ocmdCommand, "UPDATE " & sTable & " SET OPC_SLNO = NULL WHERE OPC_SLNO = ?", .OPC_SLNO).ExecuteNonQuery()
                    Next
                End If
                If mode = "C" Then
                    OpBillSql(ocmdCommand, "UPDATE OPBILLMAST SET OPN_CANCEL = 'Y' WHERE OPC_SLNO = ?", .OPC_SLNO).ExecuteNonQuery()
                Else
                    If mode = "E" Then
                        ' The SET list is built the same way as in SaveOPBill, with the key
                        ' appended last for the WHERE clause.
                        OpBillSql(ocmdCommand, "UPDATE OPBILLMAST SET " & String.Join(" = ?, ", aMastCols) & " = ? WHERE OPC_SLNO = ?",
                                  DtoColumnValues(oMast, aMastCols).Concat(New Object() {.OPC_SLNO}).ToArray()).ExecuteNonQuery()
                    Else
                        If .OPC_SLNO & "" = "" Then .OPC_SLNO = OpBillSql(ocmdCommand, "Select gen_OPSLNO(?,?) from dual", .OPC_FINYEAR, .MH_CODE).ExecuteScalar() & ""
                        ' The bill number comes from GEN_OPNO with the billing code and the fixed
                        ' arguments 'C' and 'N'.
                        If .OP_NO & "" = "" Then .OP_NO = OpBillSql(ocmdCommand, "Select GEN_OPNO(?,'C','N') from dual", .BL_CODE).ExecuteScalar() & ""
                        OpBillSql(ocmdCommand, "INSERT INTO OPBILLMAST (OPC_SLNO, " & String.Join(", ", aMastCols) & ") VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aMastCols.Length)) & ")",
                                  New Object() {.OPC_SLNO}.Concat(DtoColumnValues(oMast, aMastCols)).ToArray()).ExecuteNonQuery()
                    End If
                    ' Every row is checked for all four roles, the master row included. One row
                    ' can add a category line, an advance and links at the same time.
                    For Each oRow As Cylaza.Sysatro.CAS.Core.OPConsoleDetlsDto In ConsoleDtlsList
                        oRow.OPC_SLNO = .OPC_SLNO
                        ' OP_NO and MH_CODE are filled only when blank, while OPC_SLNO is always
                        ' replaced by the master's.
                        If oRow.OP_NO & "" = "" Then oRow.OP_NO = .OP_NO
                        If oRow.MH_CODE & "" = "" Then oRow.MH_CODE = .MH_CODE
                        If oRow.PC_CODE & "" <> "" Then
                            OpBillSql(ocmdCommand, "INSERT INTO OPBILLDETL (OPC_SLNO, " & String.Join(", ", aDetlCols) & ") VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aDetlCols.Length)) & ")",
                                      New Object() {.OPC_SLNO}.Concat(DtoColumnValues(oRow, aDetlCols)).ToArray()).ExecuteNonQuery()
                        End If
                        If oRow.AR_SLNO & "" <> "" Then
                            OpBillSql(ocmdCommand, "INSERT INTO OPBILLADV (OPC_SLNO, AR_SLNO, OAC_AMOUNT, OAC_CANCEL, OAC_MHCODE, OAC_MODULE) VALUES (?, ?, ?, 'N', ?, 'OPC')",
                                      .OPC_SLNO, oRow.AR_SLNO, oRow.OAC_AMOUNT, .MH_CODE).ExecuteNonQuery()
                        End If
                        If oRow.RPC_SLNO & "" <> "" Then
                            ' A blank RPC_CNT binds "%", which links every line of that receipt. A
                            ' count of "2" matches only line "2", since LIKE without wildcards
                            ' compares exactly.
                            OpBillSql(ocmdCommand, "UPDATE RECEIPTDETL SET OPC_SLNO = ? WHERE RPC_SLNO = ? AND RPC_CNT LIKE ?", .OPC_SLNO, oRow.RPC_SLNO,
                                      IIf(oRow.RPC_CNT & "" = "", "%", oRow.RPC_CNT & "")).ExecuteNonQuery()
                        End If
                        If oRow.BMC_SLNO & "" <> "" Then
                            ' A blank IT_CODE picks BILLDETL, otherwise PBILLDETL. All lines with
                            ' that BMC_SLNO are linked.
                            OpBillSql(ocmdCommand, "UPDATE " & IIf(oRow.IT_CODE & "" = "", "BILLDETL", "PBILLDETL") & " SET OPC_SLNO = ? WHERE BMC_SLNO = ?", .OPC_SLNO, oRow.BMC_SLNO).ExecuteNonQuery()
                        End If
                    Next
                    ' Runs for both new bills and edits. The bill's VSC_SLNOUNIQ is matched
                    ' against VISITKEY's VSC_SLNO.
                    If .VSC_SLNOUNIQ & "" <> "" Then
                        OpBillSql(ocmdCommand, "UPDATE VISITKEY SET VSD_BILLGENERATED = 'Y' WHERE VSC_SLNO = ?", .VSC_SLNOUNIQ).ExecuteNonQuery()
                        ' A blank DO_CODE binds "%" and marks every doctor of the visit. Otherwise
                        ' only that doctor's row is marked.
                        OpBillSql(ocmdCommand, "UPDATE VISIT_DOCTORS SET VSC_BILLSTATUS = 'Y' WHERE VSC_SLNOUNIQ = ? AND DO_CODE LIKE ?", .VSC_SLNOUNIQ,
                                  IIf(.DO_CODE & "" = "", "%", .DO_CODE & "")).ExecuteNonQuery()
                    End If
                End If
                ' Logged only for an edit or cancel, inside the same transaction.
                If mode <> "" AndAlso _ApplogDTO IsNot Nothing Then InsertOpBillApplog(ocmdCommand, _ApplogDTO)
            End With
        End Sub)
    End Function

    ''' <summary>
    ''' The DTO's values for the named columns, read from its properties of the same names. An unset
    ''' date or character, or Nothing, goes as NULL.
    ''' </summary>
    Friend Shared Function DtoColumnValues(ByVal oDto As Object, ByVal aCols() As String) As Object()
        Dim oValues As New List(Of Object)
        For Each sCol As String In aCols
            ' The lookup ignores case but requires a public instance property for each column. A
            ' name with no property leaves GetProperty returning Nothing, so GetValue throws and
            ' the whole save fails.
            Dim oValue As Object = oDto.GetType().GetProperty(sCol, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(oDto, Nothing)
            ' Default values of Date (0001-01-01) and of Char (NUL) count as unset and become
            ' NULL. An empty string stays "".
            If oValue Is Nothing OrElse (TypeOf oValue Is Date AndAlso CDate(oValue) = Nothing) OrElse (TypeOf oValue Is Char AndAlso CChar(oValue) = Nothing) Then
                oValue = DBNull.Value
            ElseIf TypeOf oValue Is Char Then
                ' A set Char is sent as a one-character string.
                oValue = CStr(oValue)
            End If
            oValues.Add(oValue)
        Next
        ' Values come back in the same order as aCols, which is what ties them to the
        ' placeholders.
        Return oValues.ToArray()
    End Function

    ''' <summary>
    ''' Records an edit or cancel in APPLOG, as the other saves of the billing screens do.
    ''' </summary>
    Friend Shared Sub InsertOpBillApplog(ByVal oCmd As OleDb.OleDbCommand, ByVal _ApplogDTO As Cylaza.Sysatro.CAS.Core.ApplogDto)
        With _ApplogDTO
            ' APD_DATE is the database server's date. A blank document date becomes the web
            ' server's current time, and a blank US_CODE becomes the session's "UserCode". The
            ' values follow the column order, because OleDb binds by position.
            OpBillSql(oCmd, "INSERT INTO APPLOG (APC_MODULE, APD_DATE, APC_DOCNO, APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_ACTION, APC_AFTER, PT_NO, US_CODE, APC_REASON, DA_CODE, CREATED_US_CODE, " &
                      "APC_MHCODE, APC_MACHINE, APC_OSUSER, APC_MODULEFROM) VALUES (?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                      .APC_MODULE, .APC_DOCNO, IIf(.APD_DOCDATE = Nothing, DateTime.Now, .APD_DOCDATE), .APC_TYPE, .APC_BEFORE, .APC_ACTION, .APC_AFTER, .PT_NO,
                      IIf(.US_CODE & "" = "", System.Web.HttpContext.Current.Session("UserCode") & "", .US_CODE), .APC_REASON, .DA_CODE, .CREATED_US_CODE, .apc_mhcode, .APC_MACHINE,
                      .APC_OSUSER, .APC_MODULEFROM).ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Sets the command's text and its positional values (Nothing goes as "", an unset date as
    ''' NULL), ready to run. The saves of other DAL classes bind through it too.
    ''' </summary>
    Friend Shared Function OpBillSql(ByVal oCmd As OleDb.OleDbCommand, ByVal sSql As String, ByVal ParamArray values() As Object) As OleDb.OleDbCommand
        ' The command is shared by every statement of a save, so the previous statement's
        ' parameters are dropped. OleDb ignores parameter names and binds by order, so "?" as
        ' every name is enough.
        oCmd.Parameters.Clear()
        For Each oValue As Object In values
            ' Date.MinValue is also the default of Date, so any unset date binds as NULL.
            If TypeOf oValue Is Date AndAlso CDate(oValue) = Date.MinValue Then oValue = DBNull.Value
            ' Nothing is bound as "", while DBNull from DtoColumnValues is not Nothing and still
            ' binds as NULL.
            oCmd.Parameters.AddWithValue("?", If(oValue, ""))
        Next
        oCmd.CommandText = sSql
        ' Returns the same command so that the caller can chain ExecuteScalar or ExecuteNonQuery.
        Return oCmd
    End Function

    ''' <summary>
    ''' Runs the writes of one save on a command of its own connection in one transaction and
    ''' returns True; on failure rolls back, logs it under sClass and sMethod and returns False.
    ''' The saves of other DAL classes run through it too.
    ''' </summary>
    Friend Shared Function SaveInTransaction(ByVal sClass As String, ByVal sMethod As String, ByVal writes As Action(Of OleDb.OleDbCommand)) As Boolean
        Dim ahAppSettings As New AppSettings
        Dim ocmdCommand As New OleDb.OleDbCommand
        Dim ocnConnection As New OleDb.OleDbConnection
        Dim otraTrana As OleDb.OleDbTransaction = Nothing
        Try
            ocnConnection.ConnectionString = ahAppSettings.GetConnectionString
            ocnConnection.Open()
            ocmdCommand.Connection = ocnConnection
            otraTrana = ocnConnection.BeginTransaction
            ocmdCommand.Transaction = otraTrana
            ' The writes run synchronously on this one command. Anything they throw falls into the
            ' Catch, so no partial save is committed.
            writes(ocmdCommand)
            otraTrana.Commit()
            ocnConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, and there is then
            ' nothing to roll back.
            If otraTrana IsNot Nothing Then otraTrana.Rollback()
            ' The log line records the current request's URL, so this also needs a current web
            ' request.
            ahAppSettings.SaveTextToFile("Method : " & sClass & " : " & sMethod & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & sClass, ex, "", "")
            ' The exception is logged but not rethrown. Callers see only False.
            Return False
        Finally
            ' Runs on both paths. After success the connection is already closed.
            ocmdCommand.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function

End Class
