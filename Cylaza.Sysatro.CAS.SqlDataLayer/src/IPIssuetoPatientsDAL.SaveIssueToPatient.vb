' Saves an issue of medicines to a patient as one pharmacy bill, all inside a single database
' transaction. The issue number is made first, before the connection opens. The master row is
' written next, then one detail row per line carrying the master's BMC_SLNO and BM_NO. After that
' come the inpatient credit update, the optional discount check and the outlet process-date call.
' Any exception rolls every statement back together. The caller gets "True" or Nothing, and on
' success the master DTO keeps the numbers that were assigned.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IPIssuetoPatientsDAL

    ''' <summary>
    ''' Saves an issue to a patient as a pharmacy bill in one transaction, in the rows GetMasterData
    ''' and GetChildDatas read and DeleteIssueToPatient and UpdateIssueToPatient change: the
    ''' PBILLMAST row (number from GenIssueNoForIssueToPatients and the next BMC_SLNO unless the
    ''' master brings them, both put back in it) and one PBILLDETL row per line. As the cancel
    ''' does in reverse, an inpatient bill's credit is added to the admission's IPCREDITLIMIT, the
    ''' discount goes through DISC_CHECK when crdLmtPntNo is given, and OUT_MED_PROCESSDATE runs
    ''' for the outlet. Returns "True", or Nothing after a logged error.
    ''' </summary>
    Public Function SaveIssueToPatient(ByVal IssuetoPatientMast As IPIssuetoPatientsDto, ByVal IssuetoPatientDetl As List(Of IPIssuetoPatientsDto), Optional ByVal crdLmtPntNo As String = "", Optional ByVal _decimalCnt As Integer = 2) As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        ' trans starts as Nothing so the Catch can tell whether a transaction was ever begun.
        Dim trans As OleDb.OleDbTransaction = Nothing
        Dim cmdText As String
        Try
            With IssuetoPatientMast
                If (.BM_NO & "") = "" Then .BM_NO = GenIssueNoForIssueToPatients(.OU_CODE, .IP_NO & "")
            End With
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            trans = connnection.BeginTransaction
            cmd.Transaction = trans

            With IssuetoPatientMast
                If (.BMC_SLNO & "") = "" Then
                    ' TO_NUMBER makes the maximum numeric rather than textual. With rows "9" and
                    ' "10" the next number is 11, where a text maximum would give 10. NVL makes
                    ' the first bill of an empty table 1.
                    cmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(BMC_SLNO)),0)+1 FROM PBILLMAST"
                    cmd.Parameters.Clear()
                    ' Concatenating with "" turns the scalar number into the string the DTO holds.
                    .BMC_SLNO = cmd.ExecuteScalar() & ""
                End If
                ' BMD_DATE takes SYSDATE and BMC_CANCEL the literal 'N', so those two columns have
                ' no argument. The remaining values follow the column order, because OLE DB binds
                ' "?" by position.
                cmdText = "INSERT INTO PBILLMAST (BMC_SLNO, BM_NO, BMD_DATE, PT_NO, HOC_PTNAME, SA_CODE, PTC_SEX, IP_NO, VSC_SLNO, OU_CODE, DO_CODE, BD_CODE, PC_CNTRCODE, "
                cmdText += "BMC_ISSUEDPERSON, BMC_SURGERY, SR_CODE, BMC_CACR, BMC_IPOP, CU_CODE, INS_SLNO, SC_CODE, DA_CODE, DC_CODE, BMN_DISPER, BMN_DISAMT, BMN_GRAMT, BMN_NETAMT, "
                cmdText += "BMN_COLLECTED, BMN_BALANCE, BMN_ADJPAID, BMN_ADJRECV, BMN_OUTSTAND, BMN_CREDIT, BMN_CASH, BMN_CHEQUE, BMN_CARD, RPN_PTPAYABLE, RPN_TOTCOPAYMENT, "
                cmdText += "RPN_FINALPTPAYABLE, BMN_SALETAXCH, BMN_SALETAXCR, BMN_CESSCH, BMN_CESSCR, BMN_TAXSPLIT1CH, BMN_TAXSPLIT1CR, BMN_TAXSPLIT2CH, BMN_TAXSPLIT2CR, "
                cmdText += "BMN_CGSTAMT, BMN_SGSTAMT, BMC_PATIENT, BMC_CLOSE, MRC_SLNO, DMC_SLNO, BMC_FINYEAR, BMC_PINHOUSE, BMC_PTCODE, BMC_MODULE, BMC_MACHINE, BMC_OSUSER, "
                cmdText += "BMC_LOADD1, BMC_LOADD2, US_CODE, MH_CODE, BMC_CANCEL) "
                cmdText += "VALUES (?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, "
                cmdText += "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'N')"
                cmd.CommandText = cmdText
                ' An empty machine name falls back to the client IP, and an empty OS user to the
                ' server process's account. The user and hospital codes come from the ASP.NET
                ' session, and a missing key binds "".
                SetParameters(cmd, .BMC_SLNO, .BM_NO, .PT_NO, .HOC_PTNAME, .SA_CODE, .PTC_SEX, .IP_NO, .Vsc_Slno, .OU_CODE, .DO_CODE, .BD_CODE, .PC_CNTRCODE,
                              .BMC_ISSUEDPERSON, .BMC_SURGERY, .SR_CODE, .BMC_CACR, .BMC_IPOP, .CU_CODE, .INS_SLNO, .SC_CODE, .DA_CODE, .DC_CODE, .BMN_DISPER, .BMN_DISAMT,
                              .BMN_GRAMT, .BMN_NETAMT, .BMN_COLLECTED, .BMN_BALANCE, .BMN_ADJPAID, .BMN_ADJRECV, .BMN_OUTSTAND, .BMN_CREDIT, .BMN_CASH, .BMN_CHEQUE,
                              .BMN_CARD, .RPN_PTPAYABLE, .RPN_TOTCOPAYMENT, .RPN_FINALPTPAYABLE, .BMN_SALETAXCH, .BMN_SALETAXCR, .BMN_CESSCH, .BMN_CESSCR,
                              .BMC_totTaxsplit1Ch, .BMC_totTaxsplit1Cr, .BMC_totTaxsplit2Ch, .BMC_totTaxsplit2Cr, .BMC_cgstTotal, .BMC_sgstTotal, .BMC_PATIENT, .BMC_CLOSE,
                              .MRC_SLNO, .DMC_SLNO, .BMC_FINYEAR, .BMC_PINHOUSE, .BMC_PTCODE, .BMC_MODULE, If(.BMC_MCHINE & "" <> "", .BMC_MCHINE, appset.GetClientIPAddress),
                              If(.BMC_OSUSER & "" <> "", .BMC_OSUSER, Environment.UserName), .BMC_LOADD1, .BMC_LOADD2, HttpContext.Current.Session("UserCode") & "",
                              HttpContext.Current.Session("HoCode") & "")
                cmd.ExecuteNonQuery()
            End With

            ' A line without its own BDN_SLNO is numbered by its position in the list; for
            ' example, the third line gets "3".
            Dim iLine As Integer = 0
            ' Each detail row is written with BDC_CANCEL 'N' and the master's keys.
            ' GetBilledMedicines joins PBILLDETL to PBILLMAST on BMC_SLNO and filters on these
            ' same flags.
            cmdText = "INSERT INTO PBILLDETL (BMC_SLNO, BM_NO, OU_CODE, BMC_CACR, IT_CODE, ITC_DOCNO, ITD_DOCDT, ITC_DOCTYPE, ITC_SLNO, ITC_BATCHNO, ITD_EXPDATE, ITN_PRATE, "
            cmdText += "ITC_PURTYPE, ITN_MRP, ITN_ACTMRP, ITN_ORIGINALMRP, ITC_MRPTYPE, ITN_STRIP, ITN_PACK, SU_CODE, MCC_STOCKABLE, MCC_BATCHRQD, BDN_QTY, BDN_LOOSE, BDN_AMOUNT, "
            cmdText += "TX_CODE, PBC_ACTTXCODE, TXN_SALPER, BMN_SALETAX, BMN_CESS, PBN_CESSPER, BDN_TOTTAXCH, BDN_TOTTAXCR, BDN_TAXSPLIT1CH, BDN_TAXSPLIT1CR, BDN_TAXSPLIT2CH, "
            cmdText += "BDN_TAXSPLIT2CR, BDN_CGSTAMT, BDN_SGSTAMT, BMN_DISPER, BMN_DISAMT, RPN_COPAYMENTPER, RPN_COPAYMENT, RPC_SCHEME, PBC_ITC_BREAKABLE, PBN_ITN_BREAKQTY, "
            cmdText += "PDN_BARCODE, BDN_SLNO, BDC_CANCEL) "
            cmdText += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'N')"
            ' An empty line list still saves the master row and runs the steps that follow.
            For Each oLine As IPIssuetoPatientsDto In IssuetoPatientDetl
                iLine += 1
                With oLine
                    cmd.CommandText = cmdText
                    SetParameters(cmd, IssuetoPatientMast.BMC_SLNO, IssuetoPatientMast.BM_NO, IssuetoPatientMast.OU_CODE, IssuetoPatientMast.BMC_CACR, .IT_CODE, .ITC_DOCNO,
                                  IssueDate(.ITD_DOCDT), .ITC_DOCTYPE, .ITC_SLNO, .ITC_BATCHNO, IssueDate(.ITD_EXPDATE), .ITN_PRATE, .ITC_PURTYPE, .ITN_MRP, .ITN_ACTMRP,
                                  .ITN_ORIGINALMRP, .ITC_MRPTYPE, .ITN_STRIP, .ITN_PACK, .SU_CODE, .MCC_STOCKABLE, .MCC_BATCHRQD, .BDN_QTY, .BDN_LOOSE, .BDN_AMOUNT,
                                  .TX_CODE, .ACTTX_CODE, .TXN_SALPER, .BMN_SALETAX, .BMN_CESS, .Cessper, .BDN_SALETAXCH, .BDN_SALETAXCR, .BMC_Taxsplit1Ch, .BMC_Taxsplit1Cr,
                                  .BMC_Taxsplit2Ch, .BMC_Taxsplit2Cr, .BMC_cgst, .BMC_sgst, .BMN_DISPER, .BMN_DISAMT, .RPN_COPAYMENTPER, .RPN_COPAYMENT, .RPC_SCHEME,
                                  .PBC_ITC_BREAKABLE, .PBN_ITN_BREAKQTY, .PDN_BARCODE, If(.BDN_SLNO & "" <> "", .BDN_SLNO, CStr(iLine)))
                    cmd.ExecuteNonQuery()
                End With
            Next

            With IssuetoPatientMast
                ' The credit of an inpatient bill is added to the credit given on the admission,
                ' as DeleteIssueToPatient takes it off again.
                If (.IP_NO & "").Trim.Length > 0 AndAlso .BMN_CREDIT > 0 Then
                    ' The admission's credit is only updated when a limit row exists and its
                    ' CREDIT_LIMIT is above zero. Otherwise the bill saves without touching
                    ' IPCREDITLIMIT.
                    Dim dtcredit As DataTable = New ServiceEntryDAL().CheckCreditLimit(.IP_NO.Trim)
                    If Not IsNothing(dtcredit) AndAlso dtcredit.Rows.Count > 0 AndAlso dtcredit.Rows(0)("CREDIT_LIMIT") > 0 Then
                        ' The new total is rounded to _decimalCnt places. For example, 1000
                        ' already given plus 250.456 of credit, at 2 places, stores 1250.46.
                        Dim usedamt As Double = System.Math.Round(Convert.ToDecimal(dtcredit.Rows(0)("CREDIT_GIVEN") + .BMN_CREDIT), _decimalCnt)
                        cmd.CommandText = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN=? WHERE IP_NO=? "
                        SetParameters(cmd, usedamt, .IP_NO.Trim)
                        ' A zero-row update throws, which rolls back the whole bill along with it.
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New Exception("NO ROW UPDATED. " & cmd.CommandText)
                        End If
                    End If
                End If
                ' The date is sent as invariant dd/MM/yyyy text and parsed with the same mask, so
                ' the server culture cannot change it. The function's result goes into a local
                ' PL/SQL variable and is not read.
                If crdLmtPntNo <> "" And .BMN_DISAMT <> 0 Then
                    cmd.CommandText = " declare  result number;  begin  result := DISC_CHECK(?,0,?,to_date(?,'dd/MM/yyyy'));  end;"
                    SetParameters(cmd, crdLmtPntNo, .BMN_DISAMT, DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    cmd.ExecuteNonQuery()
                End If
                ' This runs on every save, inside the transaction, so a failure here also undoes
                ' the bill.
                cmd.CommandText = "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?); END;"
                SetParameters(cmd, .OU_CODE)
                cmd.ExecuteNonQuery()
            End With

            ' Nothing is committed until every step has succeeded.
            trans.Commit()
            connnection.Close()
            Return "True"
        Catch ex As Exception
            ' trans is still Nothing when number generation or Open fails, and then there is
            ' nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers compare against the "True" string; Nothing means the error went to the log
            ' file.
            Return Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ' A date left at its default (Date.MinValue) is stored as NULL.
    Private Shared Function IssueDate(ByVal value As Date) As Object
        If value = Date.MinValue Then Return DBNull.Value
        Return value
    End Function

End Class
