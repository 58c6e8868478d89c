' Posts a batch of journal, receipt and payment vouchers into the finance tables in one
' transaction and returns the same list with each voucher's serial and number filled in. For each
' voucher the method finds the financial year from its date, checks the book's type against the
' voucher type, reads the next serial and the book's next voucher number, then inserts a header
' row. It then writes one detail row per ledger and one row per cost centre under that ledger.
' Each ledger account and cost centre is checked against the voucher's branch before its row is
' written. Commit happens only after the last voucher, so one failure leaves none of the batch
' posted.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class FAInterfaceDAL

    ''' <summary>
    ''' Dates are read through to_date with the mask yyyy-mm-dd, so VoucherDate, InvoiceDate,
    ''' GrnDate and InstrumentDate must use that form. BookCode, BranchCode, AccountCode,
    ''' CostCentreCode and Amount go into the SQL unquoted, so they must be numeric text.
    ''' </summary>
    Public Function CreateVoucher(ByVal vouchers As List(Of Voucher)) As List(Of Voucher)
        Dim appSetting As New AppSettings
        Using remConnection As New OleDbConnection
            Using _sqlLCmd As New OleDbCommand
                Dim sqlLTran As OleDb.OleDbTransaction
                Dim _result As Integer
                Dim _sqlString As String = ""
                ' idx is the voucher's 1-based position in the list, used only in error messages.
                ' For example, a bad third voucher reports "Voucher [3]".
                Dim idx As Integer = 0
                Dim ds As New DataTable
                Dim _finYearSerial As Integer
                Dim _bookType As String
                Dim _grpupToLedgr As Long
                Dim _voucherNum As Long
                Try
                    ' The finance connection string is used here, not the one used by the
                    ' account-head methods.
                    remConnection.ConnectionString = appSetting.GetConnectionStringFinance
                    remConnection.Open()
                    _sqlLCmd.Connection = remConnection
                    sqlLTran = remConnection.BeginTransaction
                    _sqlLCmd.Transaction = sqlLTran
                    For Each item As Voucher In vouchers
                        Dim voucher As Voucher = item
                        ' Each voucher's type picks one of two posting paths below. Any other type
                        ' aborts the whole batch.
                        idx += 1
                        Select Case voucher.VoucherType
                            Case "Journal"
                                ' The function returns the financial-year serial for the date. A
                                ' null result becomes 0 when assigned to the Integer, and 0 or
                                ' less rejects the voucher.
                                _sqlString = " Select FN_ACC_FINYEAR(to_date('" & (voucher.VoucherDate & "").Replace("'", "''") & "','yyyy-mm-dd')) from dual"
                                _sqlLCmd.CommandText = _sqlString
                                _finYearSerial = _sqlLCmd.ExecuteScalar
                                If _finYearSerial <= 0 Then Throw New Exception("Financial year not found for the voucher date " & voucher.VoucherDate & ". Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                ' Appending "" turns a missing row (Nothing) or a DBNull value
                                ' into an empty string, so an unknown book or branch fails the
                                ' empty check rather than the type check.
                                _sqlString = " Select cbook_type from acc_books where nbook_code=" & voucher.BookCode & " and nbr_code=" & voucher.BranchCode & ""
                                _sqlLCmd.CommandText = _sqlString
                                _bookType = _sqlLCmd.ExecuteScalar & ""
                                If String.IsNullOrEmpty(_bookType) Then Throw New Exception("Book specified in the voucher is not valid. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                If _bookType <> "J" Then Throw New Exception("Book specified in the voucher is not a journal book. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                ' Journals take their serial from the nslno_last_jrn counter, read
                                ' as the stored value plus one. For example, 57 gives 58. This
                                ' serial keys the header, detail and cost-centre rows.
                                _sqlString = " Select nvl(nslno_last_jrn,0)+1 LastSlNo from acc_vhr_slno "
                                _sqlLCmd.CommandText = _sqlString
                                voucher.VoucherSerial = _sqlLCmd.ExecuteScalar
                                ' The voucher number is counted per book, financial year and
                                ' voucher type 'J'. With no matching acc_setup row, ExecuteScalar
                                ' returns Nothing, which becomes 0 in the Long.
                                _sqlString = " Select nvl(nset_lst_vhrno,0)+1 from acc_setup where nbook_code=" & voucher.BookCode & " and nfin_slno=" & _finYearSerial & " and cset_vhr_type='J' "
                                _sqlLCmd.CommandText = _sqlString
                                _voucherNum = _sqlLCmd.ExecuteScalar
                                ' Values are built into the SQL text, with apostrophes doubled in
                                ' each quoted string. The narration is the empty literal, and
                                ' NJRN_INTERFACE is fixed at 1.
                                _sqlString = " insert into acc_journal (NJRN_SLNO, NBOOK_CODE, NJRN_NUMBER, DJRN_DATE, CJRN_NARR, NJRN_INTERFACE, NFIN_SLNO, CJRN_BILLNO,MODULES_CODE,ST_CODE,EDATE,HO_CODE) "
                                _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & voucher.BookCode & "," & _voucherNum & ",to_date('" & (voucher.VoucherDate & "").Replace("'", "''") & "','yyyy-mm-dd'), "
                                _sqlString = _sqlString & " '',1," & _finYearSerial & ",'" & voucher.ReferenceNo.Replace("'", "''") & "','" & voucher.ModuleCode.ToString.Replace("'", "''") & "',"
                                _sqlString = _sqlString & " '" & voucher.StCode.ToString().Replace("'", "''") & "',sysdate,'" & voucher.HoCode.ToString.Replace("'", "''") & "')"
                                _sqlLCmd.CommandText = _sqlString
                                _result = _sqlLCmd.ExecuteNonQuery
                                ' Journal detail rows are numbered from 1. Each cost-centre row
                                ' reuses the row number of the ledger it belongs to.
                                Dim _rcount As Integer = 1
                                For Each ledger As VoucherItem In voucher.Ledgers
                                    Dim vLedger As VoucherItem = ledger
                                    ' The account must exist in the voucher's branch, not just
                                    ' anywhere in acc_accounts.
                                    _sqlString = " select count(nacc_code) from acc_accounts where nacc_code=" & vLedger.AccountCode & " and nbr_code=" & voucher.BranchCode & " "
                                    _sqlLCmd.CommandText = _sqlString
                                    If _sqlLCmd.ExecuteScalar = 0 Then Throw New Exception("Account head [" & vLedger.AccountCode & "] specified in the voucher is not valid. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                    _sqlString = " insert into acc_journal_dtl (NJRN_SLNO, NJDTL_ROWSLNO, NACC_CODE, NJDTL_AMT, CJDTL_NARR,EDATE,CJDTL_BILLNO,DJDTL_BILLDT, SYSATRO_BILLSLNO, CJDTL_GRNNO, DJDTL_GRNDT) "
                                    _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & _rcount & "," & vLedger.AccountCode & ", "
                                    _sqlString = _sqlString & " " & vLedger.Amount & ",'" & vLedger.Narration.Replace("'", "''") & "',sysdate, "
                                    _sqlString = _sqlString & "'" & vLedger.InvoiceNumber.Replace("'", "''") & "',"
                                    ' An empty invoice date is written as SQL null rather than
                                    ' passed to to_date. The GRN date below follows the same rule.
                                    If Not String.IsNullOrEmpty(vLedger.InvoiceDate) Then
                                        _sqlString = _sqlString & "to_date('" & vLedger.InvoiceDate.Replace("'", "''") & "','yyyy-mm-dd'),"
                                    Else
                                        _sqlString = _sqlString & "null,"
                                    End If
                                    _sqlString = _sqlString & "'" & vLedger.BillReferenceSerial.Replace("'", "''") & "',"
                                    _sqlString = _sqlString & "'" & vLedger.GrnNumber.Replace("'", "''") & "',"
                                    If Not String.IsNullOrEmpty(vLedger.GrnDate) Then
                                        _sqlString = _sqlString & "to_date('" & vLedger.GrnDate.Replace("'", "''") & "','yyyy-mm-dd')"
                                    Else
                                        _sqlString = _sqlString & "null"
                                    End If
                                    _sqlString = _sqlString & ")"
                                    _sqlLCmd.CommandText = _sqlString
                                    _result = _sqlLCmd.ExecuteNonQuery
                                    ' A ledger may have no cost centres, in which case only its
                                    ' detail row is written.
                                    For Each costCentre As CostCentreItem In vLedger.CostCentres
                                        Dim cCntre As CostCentreItem = costCentre
                                        _sqlString = " select count(NCCNTR_CODE) from ACC_COST_CENTRE where NCCNTR_CODE=" & cCntre.CostCentreCode & " and nbr_code=" & voucher.BranchCode & " "
                                        _sqlLCmd.CommandText = _sqlString
                                        If _sqlLCmd.ExecuteScalar = 0 Then Throw New Exception("Cost Centre [" & cCntre.CostCentreCode & "] specified in the voucher is not valid. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                        _sqlString = " insert into ACC_JOURNAL_CCENTRE "
                                        _sqlString = _sqlString & "(NJRN_SLNO, NJDTL_ROWSLNO, NCCNTR_CODE, NJRN_CCNTR_AMT) "
                                        ' Cost-centre amounts are stored as absolute values, while
                                        ' the ledger amount keeps its sign. For example, -250.5 is
                                        ' stored as 250.5.
                                        _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & _rcount & "," & cCntre.CostCentreCode & "," & Math.Abs(cCntre.Amount) & " ) "
                                        _sqlLCmd.CommandText = _sqlString
                                        _result = _sqlLCmd.ExecuteNonQuery
                                    Next

                                    ' VoucherNumber is set inside the ledger loop, so a voucher
                                    ' with no ledgers gets its serial but keeps whatever
                                    ' VoucherNumber it came in with.
                                    voucher.VoucherNumber = _voucherNum
                                    _rcount += 1
                                Next
                            Case "ReceiptVoucher", "PaymentVoucher"
                                _sqlString = " Select FN_ACC_FINYEAR(to_date('" & (voucher.VoucherDate & "").Replace("'", "''") & "','yyyy-mm-dd')) from dual"
                                _sqlLCmd.CommandText = _sqlString
                                _finYearSerial = _sqlLCmd.ExecuteScalar
                                If _finYearSerial <= 0 Then Throw New Exception("Financial year not found for the voucher date " & voucher.VoucherDate & ". Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                _sqlString = " Select cbook_type,nacc_code from acc_books where nbook_code=" & voucher.BookCode & " and nbr_code=" & voucher.BranchCode & ""
                                _sqlLCmd.CommandText = _sqlString
                                _bookType = ""
                                ' ds is shared across vouchers, so it is cleared before loading
                                ' this book's row. Without the clear, Rows(0) would still hold an
                                ' earlier voucher's book.
                                ds.Clear()
                                Using dr As OleDbDataReader = _sqlLCmd.ExecuteReader
                                    ds.Load(dr)
                                End Using
                                If ds.Rows.Count > 0 Then
                                    _bookType = ds.Rows(0).Item("cbook_type") & ""
                                    ' The book's own account is kept as the opposite account for
                                    ' later detail rows. A DBNull nacc_code becomes "", whose
                                    ' conversion to Long throws and fails the batch.
                                    _grpupToLedgr = ds.Rows(0).Item("nacc_code") & ""
                                End If
                                If String.IsNullOrEmpty(_bookType) Then Throw New Exception("Book specified in the voucher is not valid. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                ' Receipts and payments both require a cash (C) or bank (B) book.
                                ' Unlike journals, the book type does not depend on the voucher
                                ' type.
                                If Not _bookType = "C" And Not _bookType = "B" Then Throw New Exception("Book specified in the voucher is not a Cash/Bank book. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                ' Receipts and payments share the NSLNO_LAST_CB counter, so their
                                ' serials come from one sequence, separate from the journal one.
                                _sqlString = " Select nvl(NSLNO_LAST_CB,0)+1 LastSlNo from acc_vhr_slno "
                                _sqlLCmd.CommandText = _sqlString
                                voucher.VoucherSerial = _sqlLCmd.ExecuteScalar
                                If voucher.VoucherType = "ReceiptVoucher" Then
                                    _sqlString = " Select nvl(nset_lst_vhrno,0)+1 from acc_setup where nbook_code=" & voucher.BookCode & " and nfin_slno=" & _finYearSerial & " and cset_vhr_type='R' "
                                ElseIf voucher.VoucherType = "PaymentVoucher" Then
                                    _sqlString = " Select nvl(nset_lst_vhrno,0)+1 from acc_setup where nbook_code=" & voucher.BookCode & " and nfin_slno=" & _finYearSerial & " and cset_vhr_type='P' "
                                End If
                                _sqlLCmd.CommandText = _sqlString
                                _voucherNum = _sqlLCmd.ExecuteScalar
                                _sqlString = " insert into acc_cb_book (NVHR_SLNO, NBOOK_CODE, CVHR_V_TYPE,NVHR_NUMBER, DVHR_DATE, NVHR_INTERFACE, NFIN_SLNO,CREMARKS, MODULES_CODE,HO_CODE, ST_CODE,EDATE) "
                                ' CVHR_V_TYPE is R for a receipt and P for a payment. The same
                                ' letter selected the acc_setup row for the voucher number above.
                                _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & voucher.BookCode & ",'" & IIf(voucher.VoucherType = "ReceiptVoucher", "R", "P") & "'," & _voucherNum & ",to_date('" & (voucher.VoucherDate & "").Replace("'", "''") & "','yyyy-mm-dd'), "
                                _sqlString = _sqlString & " 1," & _finYearSerial & ",'" & voucher.ReferenceNo.Replace("'", "''") & "','" & voucher.ModuleCode.Replace("'", "''") & "','" & voucher.HoCode.Replace("'", "''") & "', "
                                _sqlString = _sqlString & " '" & voucher.StCode.Replace("'", "''") & "',sysdate)"
                                _sqlLCmd.CommandText = _sqlString
                                _result = _sqlLCmd.ExecuteNonQuery
                                ' Cash and bank detail rows are numbered from 0, unlike journal
                                ' rows, which start at 1.
                                Dim _rcount As Integer = 0
                                For Each ledger As VoucherItem In voucher.Ledgers
                                    Dim vLedger As VoucherItem = ledger
                                    _sqlString = " select count(nacc_code) from acc_accounts where nacc_code=" & vLedger.AccountCode & " and nbr_code=" & voucher.BranchCode & " "
                                    _sqlLCmd.CommandText = _sqlString
                                    If _sqlLCmd.ExecuteScalar = 0 Then Throw New Exception("Account head [" & vLedger.AccountCode & "] specified in the voucher is not valid. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                    ' Row 0 is written with a null opposite account, and every
                                    ' later row carries the book's account. For example, with book
                                    ' account 1500 and three ledgers, rows 0, 1 and 2 get null,
                                    ' 1500 and 1500.
                                    If _rcount = 0 Then
                                        _sqlString = " insert into acc_cb_dtl (NVHR_SLNO, NVHR_ROWSLNO, NACC_CODE, CVDTL_BILLNO, DVDTL_BILLDT,NVDTL_AMOUNT, CVDTL_NARR, CVDTL_INS_NUM, DVDTL_INS_DATE, CVDTL_INS_BANK, NACC_CODE_OPP,EDATE) "
                                        ' Invoice and instrument dates always go through to_date.
                                        ' An empty value becomes Oracle's empty string, which
                                        ' Oracle treats as null, so to_date yields null.
                                        _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & _rcount & "," & vLedger.AccountCode & ", '" & vLedger.InvoiceNumber.Replace("'", "''") & "',to_date('" & (vLedger.InvoiceDate & "").Replace("'", "''") & "','yyyy-mm-dd'),"
                                        _sqlString = _sqlString & " " & vLedger.Amount & ",'" & vLedger.Narration.Replace("'", "''") & "', "
                                        _sqlString = _sqlString & " '" & vLedger.InstrumentNumber.Replace("'", "''") & "', to_date('" & (vLedger.InstrumentDate & "").Replace("'", "''") & "','yyyy-mm-dd'),'" & vLedger.InstrumentBank.Replace("'", "''") & "',"
                                        _sqlString = _sqlString & " null,sysdate)"
                                    Else
                                        _sqlString = " insert into acc_cb_dtl (NVHR_SLNO, NVHR_ROWSLNO, NACC_CODE, CVDTL_BILLNO, DVDTL_BILLDT,NVDTL_AMOUNT, CVDTL_NARR, CVDTL_INS_NUM, DVDTL_INS_DATE, CVDTL_INS_BANK, NACC_CODE_OPP,EDATE) "
                                        _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & _rcount & "," & vLedger.AccountCode & ", '" & vLedger.InvoiceNumber.Replace("'", "''") & "',to_date('" & (vLedger.InvoiceDate & "").Replace("'", "''") & "','yyyy-mm-dd'),"
                                        _sqlString = _sqlString & " " & vLedger.Amount & ",'" & vLedger.Narration.Replace("'", "''") & "', "
                                        _sqlString = _sqlString & " '" & vLedger.InstrumentNumber.Replace("'", "''") & "', to_date('" & (vLedger.InstrumentDate & "").Replace("'", "''") & "','yyyy-mm-dd'),'" & vLedger.InstrumentBank.Replace("'", "''") & "',"
                                        ' This is the only difference from the row-0 insert: the
                                        ' book's account code replaces null as NACC_CODE_OPP.
                                        _sqlString = _sqlString & " " & _grpupToLedgr & ",sysdate)"
                                    End If
                                    _sqlLCmd.CommandText = _sqlString
                                    _result = _sqlLCmd.ExecuteNonQuery
                                    For Each costCentre As CostCentreItem In vLedger.CostCentres
                                        Dim cCntre As CostCentreItem = costCentre
                                        _sqlString = " select count(NCCNTR_CODE) from ACC_COST_CENTRE where NCCNTR_CODE=" & cCntre.CostCentreCode & " and nbr_code=" & voucher.BranchCode & " "
                                        _sqlLCmd.CommandText = _sqlString
                                        If _sqlLCmd.ExecuteScalar = 0 Then Throw New Exception("Cost Centre [" & cCntre.CostCentreCode & "] specified in the voucher is not valid. Voucher [" & idx & "] Ref [" & voucher.ReferenceNo & "]")
                                        _sqlString = " insert into ACC_CB_CCENTRE "
                                        _sqlString = _sqlString & "(NVHR_SLNO, NVHR_ROWSLNO, NCCNTR_CODE, NCB_CCNTR_AMT) "
                                        _sqlString = _sqlString & "values(" & voucher.VoucherSerial & "," & _rcount & "," & cCntre.CostCentreCode & "," & Math.Abs(cCntre.Amount) & " ) "
                                        _sqlLCmd.CommandText = _sqlString
                                        _result = _sqlLCmd.ExecuteNonQuery
                                    Next
                                    voucher.VoucherNumber = _voucherNum
                                    _rcount += 1
                                Next
                            ' This throw is not an Oracle error, so the catch wraps it as
                            ' "INVALID" and rolls back vouchers already inserted in this call.
                            Case Else
                                Throw New Exception("Unsupported voucher type")
                        End Select
                    Next
                    sqlLTran.Commit()
                    remConnection.Close()
                    Return vouchers
                Catch ex As Exception
                    ' The log line reads HttpContext.Current.Request, so it only works inside an
                    ' ASP.NET request.
                    appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                    If remConnection.State = ConnectionState.Open Then
                        If sqlLTran IsNot Nothing Then sqlLTran.Rollback()
                    End If
                    ' Oracle errors are rethrown unchanged. The validation messages built above
                    ' are not Oracle errors, so they reach the caller only as the inner exception
                    ' of an "INVALID" exception.
                    If ex.Message.IndexOf("ORA-") >= 0 Then
                        Throw
                    Else
                        Throw New Exception("INVALID", ex)
                    End If
                End Try
            End Using
        End Using
    End Function

End Class
