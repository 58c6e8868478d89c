' Records a medicine return as database rows inside one OLE DB transaction. It fetches the return
' numbers first, one per bill, before any connection is opened. It then works out each bill's
' serial inside the transaction from the current maximum and runs every insert and update through
' the same command using OPBillDAL.OpBillSql. Nothing is committed until every bill, its lines and
' the request link have been written, and any error rolls all of it back, logs it and rethrows.
Partial Public Class MedicineReturnDAL

    ''' <summary>
    ''' Saves a medicine return in one transaction: for each returned bill (_ListBilling, or the
    ''' return itself when the list is empty) an MRETMAST row numbered by GEN_PHA_MRETNO and a
    ''' serial of hospital code, year and a six-digit running number, its lines in MRETDETL and the
    ''' returned quantities added to the bill lines (PBILLDETL), the rows DeleteMedicineReturn and
    ''' the return prints read. A return request (reqNum) is marked done with the first serial.
    ''' Returns the serials, comma separated; throws on failure.
    ''' </summary>
    Public Function SaveMedReturnDetails(ByVal _medicineReturnDto As Cylaza.Sysatro.CAS.Core.MedReturnMastDto, ByVal _ListBilling As List(Of Cylaza.Sysatro.CAS.Core.MedReturnMastDto), ByVal _ListDetlBilling As List(Of Cylaza.Sysatro.CAS.Core.MedicineReturnDetlDto), Optional ByVal reqNum As String = "", Optional ByVal sInsSlno As String = "") As String
        Dim settings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction = Nothing
        Dim oSlnos As New List(Of String)
        ' When no bill list is passed, or it is empty, the single return DTO is wrapped in a
        ' one-item list so that the loop below runs exactly once.
        Dim oBills As List(Of Cylaza.Sysatro.CAS.Core.MedReturnMastDto) = If(_ListBilling IsNot Nothing AndAlso _ListBilling.Count > 0, _ListBilling, New List(Of Cylaza.Sysatro.CAS.Core.MedReturnMastDto)(New Cylaza.Sysatro.CAS.Core.MedReturnMastDto() {_medicineReturnDto}))
        Try
            Dim oReturnNos As New List(Of String)
            For Each oBill As Cylaza.Sysatro.CAS.Core.MedReturnMastDto In oBills
                ' The numbers are fetched in bill order, so oReturnNos(i) pairs with oBills(i) in
                ' the loop below, and & "" turns a Nothing result into an empty string.
                oReturnNos.Add(GeneratePharmacyReturnBillNo(oBill.cacr, oBill.mrcpatient, oBill.oucode, oBill.bmcslno) & "")
            Next
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Every statement from here on goes through cmd, which carries this transaction, so a
            ' later failure also undoes the earlier bills' rows.
            trans = con.BeginTransaction
            cmd.Transaction = trans
            For i As Integer = 0 To oBills.Count - 1
                With oBills(i)
                    ' IIf evaluates both branches, so the session is read even when mhcode is set,
                    ' which means the method needs a live web context either way.
                    Dim sMhCode As String = IIf(.mhcode & "" = "", System.Web.HttpContext.Current.Session("HoCode") & "", .mhcode)
                    ' An unset mrddate is the DateTime default value, and the current time is used
                    ' in its place.
                    Dim dDate As DateTime = IIf(.mrddate = Nothing, DateTime.Now, .mrddate)
                    If sInsSlno <> "" AndAlso .cucode & "" = "" Then
                        ' The customer code is looked up from the insurance record only when an
                        ' insurance serial is given and the bill has no code; no match yields an
                        ' empty string.
                        .cucode = OPBillDAL.OpBillSql(cmd, "select cu_code from insurancemaster where in_code = (select in_code from patinsurance where ins_slno = ?)", sInsSlno).ExecuteScalar() & ""
                    End If
                    Dim sPrefix As String = sMhCode & dDate.ToString("yy")
                    Dim sLast As String = OPBillDAL.OpBillSql(cmd, "select max(MRC_SLNO) from MRETMAST where MRC_SLNO like ?", sPrefix & "%").ExecuteScalar() & ""
                    ' The serial is the prefix followed by the highest existing running number
                    ' plus one. With prefix "AB07" and a stored maximum of "AB07000041", Mid gives
                    ' "000041", Val gives 41, and the result is "AB07000042". With no match, sLast
                    ' is empty, Val gives 0 and the serial is "AB07000001". Beyond 999999 the
                    ' number widens to seven digits.
                    .mrcslno = sPrefix & (Val(Mid(sLast, sPrefix.Length + 1)) + 1).ToString("000000")
                    .mrno = oReturnNos(i)
                    oSlnos.Add(.mrcslno)
                    ' The 44 placeholders are filled in order by the values listed after the SQL,
                    ' so adding a column means changing the Repeat count and the value list
                    ' together. Val(... & "") turns a blank amount into 0.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO MRETMAST (MRC_SLNO, MR_NO, MRD_DATE, BMC_SLNO, PT_NO, MRC_CACR, SA_CODE, HOC_PTNAME, MRC_RECVBY, CU_CODE, MRN_DISPER, MRN_DISAMT, OU_CODE, PC_CNTRCODE, " &
                              "MRN_GRAMT, MRN_NETAMT, MRN_COLLECTED, MRN_BALANCE, MRN_ADJPAID, MRN_ADJRECV, MRN_OUTSTAND, MRN_CGSTAMT, MRN_SGSTAMT, MRN_IGSTAMT, MRC_IGSTBILL, MRC_PATIENT, US_CODE, " &
                              "MRC_FINYEAR, MRC_IPOP, RPN_RTPTPAYABLE, RPN_RTTOTCOPAYMENT, BMN_RTCREDIT, MRN_CASH, MRN_CHEQUE, MRN_CARD, MRN_SALETAXCH, MRN_CESSCH, MRN_SALETAXCR, MRN_CESSCR, " &
                              "RPN_FINALRTPTPAYABLE, MRC_REMARKS, MRC_RETUSCODE, MRC_RETCNCODE, MH_CODE) VALUES (" & String.Join(", ", Enumerable.Repeat("?", 44)) & ")",
                              .mrcslno, .mrno, dDate, .bmcslno, .ptno, .cacr, .sacode, .patientName, .receivedBy, .cucode, Val(.disperc & ""), .disamt, .oucode, .pccentercode,
                              .grossamt, .netamt, .mrncollected, .mrnbalance, .mrnadjpaid, .mrnadjreceived, .mrnoutstand, Val(.totCGSTAmt & ""), Val(.totSGSTAmt & ""), .IGSTAmt, .IGSTBill, .mrcpatient, .uscode,
                              .finyear, .ipop, .rtptpayable, .rttotcopayment, .rtcredit, .mrncash, .mrncheque, .mrncard, .salestaxch, .cessch, .salestaxcr, .cesscr,
                              .finalrtptpayable, .remarks, IIf(.rtuscode & "" = "", .uscode, .rtuscode), .countercode, sMhCode).ExecuteNonQuery()
                    For Each oItem As Cylaza.Sysatro.CAS.Core.MedicineReturnDetlDto In _ListDetlBilling
                        ' With several bills, each line goes only under the bill whose BMCSLNO it
                        ' carries. With a single bill, every line is inserted whatever its
                        ' BMCSLNO.
                        If oBills.Count > 1 AndAlso oItem.BMCSLNO <> .bmcslno Then Continue For
                        ' There are 48 placeholders here, and blank line-level bill, type and unit
                        ' codes fall back to the header's values.
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO MRETDETL (MRC_SLNO, MR_NO, MRD_DATE, BMC_SLNO, IT_CODE, ITC_DOCTYPE, ITC_SLNO, ITC_DOCNO, ITD_DOCDT, ITC_BATCHNO, ITD_EXPDATE, ITC_MRPTYPE, ITN_MRP, " &
                                  "ITN_ORIGINALMRP, ITN_ACTMRP, ITC_PURTYPE, ITN_PRATE, ITN_STRIP, ITN_PACK, MRN_QTY, MRN_LOOSE, MRN_QOH, MRN_LQOH, MRN_AMOUNT, MRN_DISAMT, MRN_DISPER, RPC_SCHEME, " &
                                  "RPN_RTCOPAYMENT, MRC_CACR, TX_CODE, TXN_SALPER, MRN_SALETAX, MRN_CESS, MRN_CESSPER, MRN_CGSTPER, MRN_SGSTPER, MRN_IGSTPER, MRN_CGSTAMT, MRN_SGSTAMT, MRN_IGSTAMT, " &
                                  "MRN_TOTTAXCH, MRN_TOTTAXCR, MRC_TAXONNET, MRET_MARK, OU_CODE, SU_CODE, DO_CODE, MH_CODE) VALUES (" & String.Join(", ", Enumerable.Repeat("?", 48)) & ")",
                                  .mrcslno, .mrno, dDate, IIf(oItem.BMCSLNO & "" = "", .bmcslno, oItem.BMCSLNO), oItem.IT_CODE, oItem.ITC_DOCTYPE, oItem.ITC_SLNO, oItem.ITC_DOCNO, oItem.ITC_DOCDT,
                                  oItem.DRC_BATCHNO, oItem.DRD_EXPDATE, oItem.DRC_MRPTYPE, oItem.DRN_MRP, oItem.ITN_ORIGINALMRP, oItem.ACTMRP, oItem.DRC_PURTYPE, oItem.DRN_PRATE, oItem.DRN_STRIP,
                                  oItem.DRN_PACK, oItem.Qty, oItem.LOOSE, oItem.QOH, oItem.LQOH, oItem.DRN_AMOUNT, oItem.DISCAMT, oItem.DISCPERC, oItem.RPCSCHEME, oItem.COPAYAMT, IIf(oItem.CACR & "" = "", .cacr, oItem.CACR),
                                  oItem.TX_CODE, oItem.TXN_SALPER, oItem.SALESTAX, oItem.CESS, oItem.cessper, Val(oItem.CGSTPerc & ""), Val(oItem.SGSTPerc & ""), oItem.IGSTPer, Val(oItem.CGSTAmt & ""),
                                  Val(oItem.SGSTAmt & ""), oItem.IGSTAmt, oItem.TOTTAXCH, oItem.TOTTAXCR, oItem.taxOnNet, oItem.MRETMARK, IIf(oItem.OU_CODE & "" = "", .oucode, oItem.OU_CODE),
                                  oItem.SU_CODE, oItem.DOCODE, sMhCode).ExecuteNonQuery()
                        ' This adds the returned strip and loose counts to the matching bill line,
                        ' and NVL treats a null running total as 0. If no line matches the five
                        ' keys, nothing changes and no error is raised.
                        OPBillDAL.OpBillSql(cmd, "UPDATE PBILLDETL SET BDN_RETQTY = NVL(BDN_RETQTY,0) + ?, BDN_RETLOS = NVL(BDN_RETLOS,0) + ? WHERE IT_CODE = ? AND BMC_SLNO = ? AND ITC_DOCTYPE = ? AND ITC_SLNO = ? AND ITC_DOCNO = ?",
                                  oItem.Qty, oItem.LOOSE, oItem.IT_CODE, IIf(oItem.BMCSLNO & "" = "", .bmcslno, oItem.BMCSLNO), oItem.ITC_DOCTYPE, oItem.ITC_SLNO, oItem.ITC_DOCNO).ExecuteNonQuery()
                    Next
                End With
            Next
            If reqNum <> "" Then
                ' A request is linked only to the first serial, even when the return spans several
                ' bills.
                OPBillDAL.OpBillSql(cmd, "UPDATE MRETREQMAST SET MRC_SLNO = ? WHERE MRQ_SLNO = ?", oSlnos(0), reqNum).ExecuteNonQuery()
            End If
            _medicineReturnDto.mrcslno = oSlnos(0)
            trans.Commit()
            con.Close()
            ' The serials come back in bill order, for example "AB07000042,AB07000043".
            Return String.Join(",", oSlnos)
        Catch ex As Exception
            ' trans is still Nothing if opening the connection failed, and in that case there is
            ' nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            ' Disposal runs on both the return path and the rethrow path.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
