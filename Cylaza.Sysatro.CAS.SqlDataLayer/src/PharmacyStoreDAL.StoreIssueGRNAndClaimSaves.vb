' Writes pharmacy store documents (issues, GRNs, temporary GRNs and purchase claims) to an Oracle
' database through OleDb. Each public save hands a lambda to OPBillDAL.SaveInTransaction, which
' supplies the command the lambda runs all its statements on. Inside, the work follows one order:
' generate the document's serial and number and write them back onto the caller's DTO, insert the
' master row, insert each detail row with any per-line follow-up, then run PST_PROCESSDATE for the
' store. Every value goes in as a positional "?" parameter through StoreParam, and dates through
' StoreDate, so unset Chars and dates become NULL. The three issue entry points share
' SaveStoreIssue and differ only in its two flags.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Store saves: issues to outlets and stores (SISMEDMAST/SISMEDDETL), GRN (PURMAST/PURDETL),
''' temporary GRN (GRNMAST/GRNDETL) and purchase claims (PURCLAIMAST/PURCLAIDETL). Each runs in
''' one transaction on its own connection and, as the other store saves, ends with
''' PST_PROCESSDATE for the store; stock follows the detail rows as for the other store saves.
''' </summary>
Partial Public Class PharmacyStoreDAL

#Region "Issue to Store"
    ''' <summary>
    ''' Issues items from the store to an outlet: the SISMEDMAST row and its SISMEDDETL lines
    ''' (read by GetStoreIssueDetails and cancelled by CancelIssuetoStore). SIC_SLNO comes from
    ''' FB_LAST_SISLNO and SI_NO from the store's PSTPARAM counter, as
    ''' SaveGRNConversionToDirectStoreIssue takes them, and both are set on the DTO. The flag is
    ''' not used. Returns True, or False after rollback and logging.
    ''' </summary>
    Public Function SavIssuetoStore(ByVal StoreIssueMasterdto As StoreIssueMasterDto, Optional ByVal bFlag As Boolean = False) As Object
        ' Neither flag is set: a plain issue keeps the DTO's SIC_MARK, or "N" when it is empty,
        ' and writes no request rows.
        Return SaveStoreIssue(StoreIssueMasterdto, False, False, "SavIssuetoStore")
    End Function

    ''' <summary>
    ''' Issues items against a store request (SR_NO holds the request's SRC_SLNO): as
    ''' SavIssuetoStore, plus one STRMEDISSUEDETL row per line linking requested item (IT_CODE)
    ''' and issued item (SMC_ISSITCODE, else IT_CODE), read by GetStoreIssueDetailsFromRequest,
    ''' and the request is closed (STRMEDMAST.SRC_CLOSE 'Y', which CancelIssuetoStore reopens).
    ''' </summary>
    Public Function SavIssuetoStoreFromRequest(ByVal StoreIssueMasterdto As StoreIssueMasterDto, Optional ByVal bFlag As Boolean = False) As Object
        ' fromRequest is True, so each line also gets its request link row and the request is
        ' closed after the lines.
        Return SaveStoreIssue(StoreIssueMasterdto, True, False, "SavIssuetoStoreFromRequest")
    End Function

    ''' <summary>
    ''' Direct issue, as SavIssuetoStore, with the issue marked as received (SIC_MARK 'Y') unless
    ''' the store's PSC_DIRECTISS_ACKMNT asks for an acknowledgement, as
    ''' SaveGRNConversionToDirectStoreIssue does; read by GetDirectStoreIssueItemDetails and
    ''' cancelled by CancelDirectIssuetoOutlet.
    ''' </summary>
    Public Function SaveDirectIssuetoStore(ByVal StoreIssueMasterdto As StoreIssueMasterDto, Optional ByVal bFlag As Boolean = False) As Object
        ' direct is True, so SIC_MARK is worked out from the store's parameters instead of being
        ' taken from the DTO.
        Return SaveStoreIssue(StoreIssueMasterdto, False, True, "SaveDirectIssuetoStore")
    End Function

    ''' <summary>
    ''' Shared body of the three issue saves. fromRequest adds the STRMEDISSUEDETL rows and the
    ''' STRMEDMAST close, and direct overrides the mark. methodName is the name SaveInTransaction is
    ''' given for the call. The DTO is changed in place: SIC_SLNO, SI_NO and an empty SIC_FINYEAR
    ''' are filled in before any insert.
    ''' </summary>
    Private Function SaveStoreIssue(ByVal dto As StoreIssueMasterDto, ByVal fromRequest As Boolean, ByVal direct As Boolean, ByVal methodName As String) As Object
        Return OPBillDAL.SaveInTransaction("PharmacyStoreDAL", methodName, Sub(objCommand As OleDbCommand)
            Dim strSql As String = ""
            With dto
                ' An empty SIC_MHCODE is taken from the web session's "HoCode", so this path needs
                ' a live request context. Appending "" turns a missing session value into an empty
                ' string rather than Nothing.
                Dim mhCode As String = If(String.IsNullOrEmpty(.SIC_MHCODE), CStr(HttpContext.Current.Session("HoCode")) & "", .SIC_MHCODE)
                Dim sicMark As String = If(String.IsNullOrEmpty(.SIC_MARK), "N", .SIC_MARK)
                ' Worked case for a direct issue: the mark starts as "Y", and becomes "N" only
                ' when the store's first parameter row has PSC_DIRECTISS_ACKMNT = "Y". With no
                ' parameter row, or a NULL flag, it stays "Y".
                If direct Then
                    Dim dtblStorePrms As DataTable = GetStoreParams(.ST_CODE)
                    sicMark = "Y"
                    If dtblStorePrms IsNot Nothing AndAlso dtblStorePrms.Rows.Count > 0 AndAlso Not IsDBNull(dtblStorePrms.Rows(0)("PSC_DIRECTISS_ACKMNT")) AndAlso CStr(dtblStorePrms.Rows(0)("PSC_DIRECTISS_ACKMNT")) = "Y" Then
                        sicMark = "N"
                    End If
                End If
                ' The issue serial comes from FB_LAST_SISLNO, keyed by the calendar year (not the
                ' financial year) and the hospital code. A NULL result would make CStr throw
                ' inside the transaction, so the save fails.
                objCommand.CommandText = "select FB_LAST_SISLNO(?,?) from dual"
                objCommand.Parameters.AddWithValue("?", Now.Year.ToString())
                objCommand.Parameters.AddWithValue("?", mhCode)
                .SIC_SLNO = CStr(objCommand.ExecuteScalar()).Trim()
                objCommand.Parameters.Clear()
                ' The number is the store's PSN_LSINO plus one. Oracle's to_char keeps a leading
                ' sign position, so 41 gives " 000042", and Trim leaves "000042". The counter is
                ' only read here.
                objCommand.CommandText = "select to_char(psn_lsino + 1, '000000') Slno from pstparam where st_code = ?"
                objCommand.Parameters.AddWithValue("?", .ST_CODE & "")
                .SI_NO = CStr(objCommand.ExecuteScalar()).Trim()
                ' The financial year is looked up for today only when the caller gave none.
                If String.IsNullOrEmpty(.SIC_FINYEAR) Then .SIC_FINYEAR = New SettingsDAL().GetFinancialYear(Now.Date)

                objCommand.Parameters.Clear()
                ' SID_DATE is the database SYSDATE and SIC_CANCEL starts NULL. The remaining 17
                ' placeholders are filled in the order of the array below, and that order must
                ' match the column list because OleDb parameters are positional.
                strSql = "INSERT INTO SISMEDMAST (OU_CODE,SIC_ISSUEDBY,SIC_RECVDBY,SIC_MANINNO,SI_NO,SID_DATE,SRD_DATE,SIN_AMOUNT,SIC_SLNO,SIC_CANCEL,US_CODE,SR_NO,"
                strSql = strSql & "OUC_STOCK,SIC_FINYEAR,ST_CODE,SIC_MARK,SIC_MHCODE,SIC_DESTSTCODE,SIC_DESTMHCODE) "
                strSql = strSql & "VALUES (?,?,?,?,?,SYSDATE,?,?,?,NULL,?,?,?,?,?,?,?,?,?)"
                objCommand.CommandText = strSql
                ' An unset SRD_DATE goes in as NULL. SIN_AMOUNT goes through Val, so an empty or
                ' non-numeric string is written as 0. An empty UserCode falls back to the
                ' session's "UserCode", and an empty OUC_STOCK to "N".
                For Each v As Object In New Object() {.OU_CODE, .SIC_ISSUEDBY, .SIC_RECVDBY, .SIC_MANINNO, .SI_NO, If(.SRD_DATE = Date.MinValue, Nothing, CObj(.SRD_DATE)),
                                                      Val(.SIN_AMOUNT), .SIC_SLNO, If(String.IsNullOrEmpty(.UserCode), HttpContext.Current.Session("UserCode"), .UserCode),
                                                      .SR_NO, If(String.IsNullOrEmpty(.OUC_STOCK), "N", .OUC_STOCK), .SIC_FINYEAR, .ST_CODE, sicMark, mhCode, .SIC_DESTSTCODE, .SIC_DESTMHCODE}
                    StoreParam(objCommand, v)
                Next
                objCommand.ExecuteNonQuery()

                ' lineNo counts the lines in list order, starting at 1. It supplies the default
                ' line serial and the default order.
                Dim lineNo As Integer = 0
                For Each det As StoreIssueDetailDTO In .SIC_DETL
                    lineNo += 1
                    ' When the line names a substitute, SISMEDDETL's IT_CODE holds the issued
                    ' item, not the requested one.
                    Dim issuedItem As String = If(String.IsNullOrEmpty(det.SMC_ISSITCODE), det.IT_CODE, det.SMC_ISSITCODE)
                    objCommand.Parameters.Clear()
                    strSql = "INSERT INTO SISMEDDETL (ITC_BATCHNO,ITD_EXPDATE,SIN_QTY,ITN_MRP,SIC_SLNO,SI_NO,SID_DATE,IT_CODE,ITC_DOCTYPE,ITD_DOCDT,ITN_PRATE,ITN_STRIP,"
                    strSql = strSql & "ITC_SLNO,SIC_CANCEL,ITC_DOCNO,SU_CODE,ITN_PACK,TX_CODE,SR_NO,ITC_PURTYPE,ITC_MRPTYPE,SIC_ITCSLNO,OU_CODE,OUC_STOCK,SIC_MARK,"
                    strSql = strSql & "SIN_ORDER,ST_CODE,ITN_ORIGINALMRP,PDN_BARCODE,SIC_MHCODE,SIC_DESTSTCODE,SIC_DESTMHCODE,SIC_UOMTYPE,SIN_UOMQTY) "
                    ' The header's SIC_SLNO, SI_NO, SR_NO, OU_CODE, ST_CODE, mark and hospital
                    ' code are repeated on every line, so a line can be matched to its issue
                    ' without a join.
                    strSql = strSql & "VALUES (?,?,?,?,?,?,SYSDATE,?,?,?,?,?,?,NULL,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                    objCommand.CommandText = strSql
                    ' Line defaults, traced for the third line: an empty SIC_ITCSLNO becomes "003"
                    ' and an empty SIN_ORDER becomes the integer 3. Empty destination codes fall
                    ' back to the header's. An empty SIN_UOMQTY is written as NULL rather than 0,
                    ' unlike the quantities passed through Val.
                    For Each v As Object In New Object() {det.ITC_BATCHNO, If(det.ITD_EXPDATE = Date.MinValue, Nothing, CObj(det.ITD_EXPDATE)), Val(det.SIN_QTY), Val(det.ITN_MRP),
                                                          .SIC_SLNO, .SI_NO, issuedItem, det.ITC_DOCTYPE, If(det.ITD_DOCDT = Date.MinValue, Nothing, CObj(det.ITD_DOCDT)),
                                                          Val(det.ITN_PRATE), Val(det.ITN_STRIP), det.ITC_SLNO, det.ITC_DOCNO, det.SU_CODE, Val(det.ITN_PACK), det.TX_CODE,
                                                          .SR_NO, det.ITC_PURTYPE, det.ITC_MRPTYPE, If(String.IsNullOrEmpty(det.SIC_ITCSLNO), lineNo.ToString("000"), det.SIC_ITCSLNO),
                                                          .OU_CODE, If(String.IsNullOrEmpty(.OUC_STOCK), "N", .OUC_STOCK), sicMark,
                                                          If(String.IsNullOrEmpty(det.SIN_ORDER), CObj(lineNo), det.SIN_ORDER), .ST_CODE, det.ITN_ORIGINALMRP, det.PDN_BARCODE,
                                                          mhCode, If(String.IsNullOrEmpty(det.SIC_DESTSTCODE), .SIC_DESTSTCODE, det.SIC_DESTSTCODE),
                                                          If(String.IsNullOrEmpty(det.SIC_DESTMHCODE), .SIC_DESTMHCODE, det.SIC_DESTMHCODE),
                                                          det.SIC_UOMTYPE, If(String.IsNullOrEmpty(det.SIN_UOMQTY), Nothing, CObj(Val(det.SIN_UOMQTY)))}
                        StoreParam(objCommand, v)
                    Next
                    objCommand.ExecuteNonQuery()

                    ' Each issued line is linked to its request line. An empty SRC_SLNO on the
                    ' line falls back to the header's SR_NO. An empty SMN_QTY uses the issued
                    ' SIN_QTY.
                    If fromRequest Then
                        objCommand.Parameters.Clear()
                        objCommand.CommandText = "INSERT INTO STRMEDISSUEDETL (SIC_SLNO,SRC_SLNO,IT_CODE,SMC_ISSITCODE,SMN_QTY,SIC_CANCEL) VALUES (?,?,?,?,?,NULL)"
                        StoreParam(objCommand, .SIC_SLNO)
                        StoreParam(objCommand, If(String.IsNullOrEmpty(det.SRC_SLNO), .SR_NO, det.SRC_SLNO))
                        StoreParam(objCommand, det.IT_CODE)
                        StoreParam(objCommand, issuedItem)
                        StoreParam(objCommand, Val(If(String.IsNullOrEmpty(det.SMN_QTY), det.SIN_QTY, det.SMN_QTY)))
                        objCommand.ExecuteNonQuery()
                    End If
                Next

                ' This runs once, after all lines are written, and closes the whole request
                ' whatever quantities were issued.
                If fromRequest Then
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = "UPDATE STRMEDMAST SET SRC_CLOSE = 'Y' WHERE SRC_SLNO = ?"
                    StoreParam(objCommand, .SR_NO)
                    objCommand.ExecuteNonQuery()
                End If

                objCommand.Parameters.Clear()
                ' The process-date procedure runs last, after all rows of the issue are inserted
                ' in this transaction.
                objCommand.CommandText = " BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                StoreParam(objCommand, .ST_CODE)
                objCommand.ExecuteNonQuery()
            End With
        End Sub)
    End Function
#End Region

#Region "GRN"
    ''' <summary>
    ''' Saves a GRN as HoldingGRN holds one, into PURMAST, PURDETL, PURITEMCHARGES and PUROTHR
    ''' (the rows GetSavedGRNmasterInfo, GetSavedGRNdetailInfo and CancelGRN read): the next
    ''' PUC_SLNO (ten digits) and PU_NO from gen_purchaseno are set on the DTO. Lines against a
    ''' purchase order ('P') or temporary GRN ('G') update their closing as CancelGRN does, and a
    ''' held GRN (HeldGRNPucSlNo) is removed from the hold tables. Returns "T", or "F" after
    ''' rollback and logging, as HoldingGRN does.
    ''' </summary>
    Public Function SaveGRN(ByVal GRNMasterDto As GRNMasterDTO, Optional ByVal _BatchOtherChargesList As List(Of GRNbatchOtherCharges) = Nothing, Optional ByVal _GRNCommonChargesList As List(Of GRNCommonCharges) = Nothing, Optional ByVal HeldGRNPucSlNo As String = "") As String
        ' SaveInTransaction gives a Boolean, and it is turned into the "T"/"F" string only after
        ' the lambda has finished.
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PharmacyStoreDAL", "SaveGRN", Sub(Oledbcmd As OleDbCommand)
            Dim Str As String = ""
            With GRNMasterDto
                ' An empty Usercode falls back to UsCode.
                Dim userCode As String = If(String.IsNullOrEmpty(.Usercode), .UsCode, .Usercode)
                ' The serial is the highest numeric PUC_SLNO plus one, padded to ten digits: a
                ' highest value of 123 gives "0000000124", and an empty table gives "0000000001".
                ' The same value is used as ITC_DOCNO.
                Oledbcmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(PUC_SLNO)),0)+1 FROM PURMAST"
                .PucSlNo = CStr(Oledbcmd.ExecuteScalar()).PadLeft(10, "0"c)
                .ITC_DOCNO = .PucSlNo
                ' The parameter list is empty at this point because the serial query used none, so
                ' this store code is the only parameter.
                Oledbcmd.CommandText = "select gen_purchaseno(?) purchasenum from dual"
                StoreParam(Oledbcmd, .StoreCode)
                .PuNo = CStr(Oledbcmd.ExecuteScalar()).Trim()
                If String.IsNullOrEmpty(.PucFinYear) Then .PucFinYear = New SettingsDAL().GetFinancialYear(Now.Date)

                Oledbcmd.Parameters.Clear()
                Str = "INSERT INTO PURMAST (PU_NO,PUD_DATE,SU_CODE,PUC_TYPE,PUC_BILLNO,PUD_BILLDATE,PUD_RECDATE,PUN_AMOUNT,PUN_TAX,PUN_OTHRAMT,PUC_SLNO,PUC_CANCEL,"
                Str &= "US_CODE,PUC_FINYEAR,PUC_DESC,ST_CODE,PUN_CESS,PUC_MFCODE,PUC_APPROVAL,PUC_APPUSCODE,PUC_APPDATE,PUC_MHCODE,PUN_ROUND,PUN_CASHDISCOUNT,"
                Str &= "PUN_CASHDISPER,PDC_IGSTBILL,PUN_SGSTAMT,PUN_CGSTAMT,PUN_IGSTAMT,PUC_GSTSUPPLIER,PUN_ITOTHRAMT,PUD_PAYDUEDATE,PUC_WORKORDER) "
                Str &= "VALUES (?,?,?,?,?,?,?,?,?,?,?,NULL,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                Oledbcmd.CommandText = Str
                ' An unset PudDate is saved as the current date and time. Char fields go through
                ' CStr, and an unset Char is written as NULL by StoreParam. InterStateGST is
                ' stored as "Y" or "N". The unset optional dates are written as NULL through
                ' StoreDate.
                For Each v As Object In New Object() {.PuNo, If(.PudDate = Date.MinValue, Now, .PudDate), .SupplierCode, CStr(.PucType), .PucBillno, StoreDate(.PudBillDate),
                                                      StoreDate(.PudRecdDate), .PunAmount, .PunTax, .PunOtherAmount, .PucSlNo, userCode, .PucFinYear, .PucDesc, .StoreCode,
                                                      .PunCess, .PucMfcode, CStr(.PucApproval), .PucAppUserCode, StoreDate(.PucAppDate), .HoCode, .PunRound, .PunCashDiscount,
                                                      .PunCashDisPercentage, If(.InterStateGST, "Y", "N"), .SGSTAMT, .CGSTAMT, .IGSTAMT, .RegisteredSupplier,
                                                      .PunItOtherAmount, StoreDate(.PayDueDate), .PUC_WORKORDER}
                    StoreParam(Oledbcmd, v)
                Next
                Oledbcmd.ExecuteNonQuery()

                For Each itemDetail As GRNDetailsDTO In .ListDetailDTO
                    ' Lines flagged Removed are skipped entirely, so they get no PURDETL row and
                    ' no closing update.
                    If itemDetail.Removed Then Continue For
                    With itemDetail
                        ' For items that need no batch, the GRN serial becomes the batch number
                        ' (for example "0000000124"), and the expiry is set to ten years from
                        ' today's date. Both are written back onto the line DTO.
                        If .MccBatchRequired = "N"c Then
                            .ItcBatchNo = GRNMasterDto.PucSlNo
                            .ItdExpDate = DateAdd(DateInterval.Year, 10, Now.Date())
                        End If
                        Oledbcmd.Parameters.Clear()
                        ' Oracle treats '' as NULL, so an unset stockable flag still comes back as
                        ' DBNull. An item missing from the lookup gives Nothing. Both cases are
                        ' written as NULL in PDC_STOCKABLE.
                        Oledbcmd.CommandText = "select nvl(MCC_STOCKABLE,'') from medcategory, meddesc where medcategory.MC_CODE=meddesc.MC_CODE and meddesc.IT_CODE=?"
                        StoreParam(Oledbcmd, .ItemCode)
                        Dim mccStockable As Object = Oledbcmd.ExecuteScalar()

                        Oledbcmd.Parameters.Clear()
                        Str = "INSERT INTO PURDETL (ITC_BATCHNO,ITD_EXPDATE,ITC_PURTYPE,PDN_QTY,ITC_FRETYPE,PDN_FREE,PDN_RATE,PDN_TAXAMT,PDN_DISPER,PDN_DISAMT,ITC_MRPTYPE,"
                        Str &= "ITN_MRP,ITN_ORIGINALMRP,TX_CODE,PU_NO,ITN_STRIP,IT_CODE,ITN_PACK,PDC_DOCNO,PDD_DOCDT,PDN_TAXPER,PDC_CANCEL,PUD_DATE,PDC_TYPE,PUC_SLNO,"
                        Str &= "ITC_SLNO,ITC_FLAG,MCC_BATCHRQD,SU_CODE,PDC_DOCTYPE,PDC_DOCSLNO,PDN_STVAL,PDN_ORDER,ST_CODE,PDN_BARCODE,PUN_CESS,PUC_MHCODE,PDC_STOCKABLE,"
                        Str &= "PDN_IGSTAMT,PDN_IGSTPER,PDN_CGSTAMT,PDN_SGSTAMT,PDN_CGSTPER,PDN_SGSTPER,PDN_OTHRAMT,PDN_ITOTHRAMT,PDC_OFFERITEM,PDC_HSNCODE) "
                        ' PDC_CANCEL is always inserted as 'N'. Each remaining value follows the
                        ' array order below.
                        Str &= "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'N',?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                        Oledbcmd.CommandText = Str
                        ' Line-level values fall back to the header: supplier, store and hospital
                        ' code when empty, and the current date when the line's PudDate is unset.
                        ' An unset ItcFlag Char compares equal to Nothing and is saved as "Y".
                        For Each v As Object In New Object() {.ItcBatchNo, StoreDate(.ItdExpDate), CStr(.ItcPType), .PdnQty, CStr(.ItcFreeType), .PdnFree, .PdnRate,
                                                              .PdnTaxAmount, .PdndisPer, .PdnDisAmount, CStr(.ItcMrpType), .ItnMrp, .ItnOriginalMrp, .TaxCode,
                                                              GRNMasterDto.PuNo, .ItnStrip, .ItemCode, .ItnPack, .PdcDocNo, StoreDate(.PddDocDate), .PdnTaxPer,
                                                              If(.PudDate = Date.MinValue, Now.Date, .PudDate), CStr(.PdcType), GRNMasterDto.PucSlNo, .ItcSlNo,
                                                              If(.ItcFlag = Nothing, "Y", CStr(.ItcFlag)), CStr(.MccBatchRequired), If(String.IsNullOrEmpty(.SupplierCode), GRNMasterDto.SupplierCode, .SupplierCode),
                                                              If(.PdcDocType = Nothing, Nothing, CStr(.PdcDocType)), .PdcDocSlNo, .PdnStVal, .PdnOrder,
                                                              If(String.IsNullOrEmpty(.StoreCode), GRNMasterDto.StoreCode, .StoreCode), .PdnBarcode, .PunCess,
                                                              If(String.IsNullOrEmpty(.MhCode), GRNMasterDto.HoCode, .MhCode), If(mccStockable Is Nothing OrElse IsDBNull(mccStockable), Nothing, Trim(CStr(mccStockable))),
                                                              .Iamt, .Iper, .Camt, .Samt, .Cper, .Sper, .PdnOtherAmount, .PdnItOtherAmount, .offeritem, .PdcHsnCode}
                            StoreParam(Oledbcmd, v)
                        Next
                        Oledbcmd.ExecuteNonQuery()

                        ' Closing of the purchase order or temporary GRN the line came from, as
                        ' CancelGRN recomputes it.
                        If (.PdcType = "P"c Or .PdcType = "G"c) AndAlso Not String.IsNullOrEmpty(.PdcDocNo) Then
                            Oledbcmd.Parameters.Clear()
                            Oledbcmd.CommandText = "declare result number; begin result := " & If(.PdcType = "P"c, "fb_poclosupdt", "fb_grnclosupdt") & "(?); end;"
                            StoreParam(Oledbcmd, .PdcDocNo)
                            Oledbcmd.ExecuteNonQuery()
                        End If
                    End With
                Next

                ' Each charge is stamped with the new serial before insert, which also changes the
                ' caller's charge objects.
                If _BatchOtherChargesList IsNot Nothing Then
                    For Each charge As GRNbatchOtherCharges In _BatchOtherChargesList
                        charge.PUCslno = .PucSlNo
                        Oledbcmd.Parameters.Clear()
                        Oledbcmd.CommandText = "INSERT INTO PURITEMCHARGES (PUC_SLNO,PDC_TYPE,IT_CODE,ITC_SLNO,CH_CODE,PUN_AMOUNT,PUC_CANCEL) VALUES (?,?,?,?,?,?,?)"
                        For Each v As Object In New Object() {charge.PUCslno, charge.PDCtype, charge.ItemCode, charge.ITCslno, charge.ChargesCode, charge.Amount, charge.CancelStatus}
                            StoreParam(Oledbcmd, v)
                        Next
                        Oledbcmd.ExecuteNonQuery()
                    Next
                End If
                If _GRNCommonChargesList IsNot Nothing Then
                    For Each charge As GRNCommonCharges In _GRNCommonChargesList
                        charge.PUC_SLNO = .PucSlNo
                        Oledbcmd.Parameters.Clear()
                        Oledbcmd.CommandText = "INSERT INTO PUROTHR (PUC_SLNO,PUD_DATE,CH_CODE,CHC_TYPE,PUN_AMOUNT,PUC_CANCEL,ST_CODE,PUC_MHCODE) VALUES (?,?,?,?,?,?,?,?)"
                        ' The charge date is the header's PudDate without its time, or today when
                        ' unset. PUN_AMOUNT goes through Val. Empty store and hospital codes fall
                        ' back to the GRN header's.
                        For Each v As Object In New Object() {charge.PUC_SLNO, If(.PudDate = Date.MinValue, Now.Date, .PudDate.Date), charge.CH_CODE, charge.CHC_TYPE,
                                                              Val(charge.PUN_AMOUNT), charge.PUC_CANCEL, If(String.IsNullOrEmpty(charge.ST_CODE), .StoreCode, charge.ST_CODE),
                                                              If(String.IsNullOrEmpty(charge.PUC_MHCODE), .HoCode, charge.PUC_MHCODE)}
                            StoreParam(Oledbcmd, v)
                        Next
                        Oledbcmd.ExecuteNonQuery()
                    Next
                End If

                ' Only when the GRN came from a hold are its held rows deleted, in the listed
                ' order with PURMAST_HOLD last. The table names come from this fixed list, and the
                ' serial is trimmed before it is matched.
                If Not String.IsNullOrEmpty(HeldGRNPucSlNo) Then
                    For Each holdTable As String In New String() {"PURITEMCHARGES_HOLD", "PUROTHR_HOLD", "PURDETL_HOLD", "PURMAST_HOLD"}
                        Oledbcmd.Parameters.Clear()
                        Oledbcmd.CommandText = "DELETE FROM " & holdTable & " WHERE PUC_SLNO = ?"
                        StoreParam(Oledbcmd, HeldGRNPucSlNo.Trim())
                        Oledbcmd.ExecuteNonQuery()
                    Next
                End If

                Oledbcmd.Parameters.Clear()
                ' The process date is updated once, after all GRN rows, charges and hold
                ' deletions.
                Oledbcmd.CommandText = " BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                StoreParam(Oledbcmd, .StoreCode)
                Oledbcmd.ExecuteNonQuery()
            End With
        End Sub)
        Return If(bSaved, "T", "F")
    End Function

    ''' <summary>
    ''' Saves a temporary GRN: the GRNMAST row (GR_NO from GEN_GRNNO as getGrnNo takes it, next
    ''' GRC_SLNO, both set on the DTO) and its GRNDETL lines not removed, the rows
    ''' GetTemperoryGrnMasterBySlNo, GetTemporaryGRNDetailsBySlNo and CancelTemporaryGRN read;
    ''' lines against a purchase order update its closing (fb_poclosupdt). Returns the DTO with
    ''' RetFlag "N", or Nothing after rollback and logging. sMode is not used.
    ''' </summary>
    Public Function SaveTemporaryGRN(ByVal MainDTO As TemporaryGrnMasterDTO, Optional ByVal sMode As String = "") As Object
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PharmacyStoreDAL", "SaveTemporaryGRN", Sub(Oledbcmd As OleDbCommand)
            Dim Str As String = ""
            With MainDTO
                ' An empty UesrCode falls back to Usercode.
                Dim userCode As String = If(String.IsNullOrEmpty(.UesrCode), .Usercode, .UesrCode)
                ' The serial works as in SaveGRN, the highest numeric value plus one padded to ten
                ' digits, and here it is taken from GRNMAST.
                Oledbcmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(GRC_SLNO)),0)+1 FROM GRNMAST"
                .GrcSLNO = CStr(Oledbcmd.ExecuteScalar()).PadLeft(10, "0"c)
                .ITC_DOCNO = .GrcSLNO
                Oledbcmd.CommandText = " select GEN_GRNNO(?) from dual "
                StoreParam(Oledbcmd, .StoreCode)
                .GR_NO = CStr(Oledbcmd.ExecuteScalar()).Trim()
                If String.IsNullOrEmpty(.GRC_FINYEAR) Then .GRC_FINYEAR = New SettingsDAL().GetFinancialYear(Now.Date)
                ' The default date is stored on the DTO, so the master row and every detail row
                ' share one GRD_DATE value.
                If .GRD_DATE = Date.MinValue Then .GRD_DATE = Now

                Oledbcmd.Parameters.Clear()
                Str = "INSERT INTO GRNMAST (GRC_SLNO,GR_NO,GRD_DATE,SU_CODE,GRC_DELNO,GRD_DELDATE,GRN_AMOUNT,GRC_CANCEL,GRC_CLOSED,US_CODE,GRC_FINYEAR,ST_CODE,"
                Str &= "GRC_MHCODE,GRC_MFCODE,GRC_IGSTBILL,GRN_SGSTAMT,GRN_CGSTAMT,GRN_IGSTAMT,GRC_GSTSUPPLIER) "
                ' A new temporary GRN is inserted with both GRC_CANCEL and GRC_CLOSED as 'N'.
                ' Empty GST bill and supplier flags default to "N".
                Str &= "VALUES (?,?,?,?,?,?,?,'N','N',?,?,?,?,?,?,?,?,?,?)"
                Oledbcmd.CommandText = Str
                For Each v As Object In New Object() {.GrcSLNO, .GR_NO, .GRD_DATE, .SupplierCode, .GRC_DELNO, StoreDate(.GRD_DELDATE), .GrnAmount, userCode,
                                                      .GRC_FINYEAR, .StoreCode, .HoCode, .GRC_MFCODE, If(String.IsNullOrEmpty(.GRC_IGSTBILL), "N", .GRC_IGSTBILL),
                                                      .GRN_SGSTAMT, .GRN_CGSTAMT, .GRN_IGSTAMT, If(String.IsNullOrEmpty(.GRC_GSTSUPPLIER), "N", .GRC_GSTSUPPLIER)}
                    StoreParam(Oledbcmd, v)
                Next
                Oledbcmd.ExecuteNonQuery()

                For Each det As TemporaryGrnDetailsDTO In .ListDetailDTO
                    If det.REMOVED Then Continue For
                    With det
                        ' Each line is stamped with the master's serial and number before it is
                        ' inserted. This changes the caller's line DTOs.
                        .GRC_SLNO = MainDTO.GrcSLNO
                        .GR_NO = MainDTO.GR_NO
                        ' This is the same batch rule as SaveGRN: the serial becomes the batch
                        ' number, with an expiry ten years from today.
                        If .BatchRequired = "N"c Then
                            .BatchNo = MainDTO.GrcSLNO
                            .ExpDate = DateAdd(DateInterval.Year, 10, Now.Date())
                        End If
                        Oledbcmd.Parameters.Clear()
                        Str = "INSERT INTO GRNDETL (GRC_SLNO,GR_NO,GRD_DATE,IT_CODE,MCC_BATCHRQD,GRC_TYPE,ITN_STRIP,ITN_PACK,ITC_SLNO,ITC_BATCHNO,ITD_EXPDATE,GRC_DOCNO,GRD_DOCDT,"
                        Str &= "GRN_QTY,GRN_FREE,GRN_RATE,ITN_MRP,GRN_TAXPER,GRN_TAXAMT,GRN_MRKQTY,GRN_MRKFREE,TX_CODE,GRC_CANCEL,ITC_MRPTYPE,ITC_PURTYPE,ITC_FRETYPE,"
                        Str &= "ITC_FLAG,ITC_TMP,GRC_DOCTYPE,GRN_ACTQTY,GRN_ACTFREE,SU_CODE,ST_CODE,GRN_DISAMT,GRN_DISPER,ITN_ORIGINALMRP,PDN_BARCODE,GRN_QOH,GRN_BCQOH,"
                        Str &= "GRC_MHCODE,GRC_TAXONMRP,GRC_OFFERITEM,GDN_CGSTPER,GDN_SGSTPER,GDN_IGSTPER,GDN_CGSTAMT,GDN_SGSTAMT,GDN_IGSTAMT) "
                        ' GRC_CANCEL is a literal 'N'. All other values follow the array order
                        ' below.
                        Str &= "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'N',?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                        Oledbcmd.CommandText = Str
                        For Each v As Object In New Object() {.GRC_SLNO, .GR_NO, MainDTO.GRD_DATE, .ItemCode, CStr(.BatchRequired), CStr(.GRC_TYPE), .Strip, .Pack, .ITC_SLNO,
                                                              .BatchNo, StoreDate(.ExpDate), .GRC_DOCNO, StoreDate(.GRD_DOCDT), .GRN_QTY, .GRN_FREE, .GRN_RATE, .ITN_MRP,
                                                              .GRN_TAXPER, .GRN_TAXAMT, .GRN_MRKQTY, .GRN_MRKFREE, .TaxCode, CStr(.MrpType), CStr(.PurType), CStr(.FreeType),
                                                              If(.ITC_FLAG = Nothing, "Y", CStr(.ITC_FLAG)), CStr(.ITC_TMP), CStr(.GRC_DOCTYPE), .GRN_ACTQTY, .GRN_ACTFREE,
                                                              If(String.IsNullOrEmpty(.SupplierCode), MainDTO.SupplierCode, .SupplierCode),
                                                              If(String.IsNullOrEmpty(.StoreCode), MainDTO.StoreCode, .StoreCode), .GRN_DISAMT, .GRN_DISPER, .ITN_ORIGINALMRP,
                                                              .PDN_BARCODE, .GRN_QOH, .GRN_BCQOH, If(String.IsNullOrEmpty(.HoCode), MainDTO.HoCode, .HoCode), CStr(.GRC_TAXONMRP),
                                                              CStr(.GRC_OFFERITEM), .GDN_CGSTPER, .GDN_SGSTPER, .GDN_IGSTPER, .GDN_CGSTAMT, .GDN_SGSTAMT, .GDN_IGSTAMT}
                            StoreParam(Oledbcmd, v)
                        Next
                        Oledbcmd.ExecuteNonQuery()

                        ' Only purchase-order lines trigger a closing update here. A temporary GRN
                        ' has no 'G' case.
                        If .GRC_TYPE = "P"c AndAlso Not String.IsNullOrEmpty(.GRC_DOCNO) Then
                            Oledbcmd.Parameters.Clear()
                            Oledbcmd.CommandText = "declare result number; begin result := fb_poclosupdt(?); end;"
                            StoreParam(Oledbcmd, .GRC_DOCNO)
                            Oledbcmd.ExecuteNonQuery()
                        End If
                    End With
                Next

                Oledbcmd.Parameters.Clear()
                Oledbcmd.CommandText = " BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                StoreParam(Oledbcmd, .StoreCode)
                Oledbcmd.ExecuteNonQuery()
                ' The flag is set only once every statement has succeeded. After a failure the
                ' caller receives Nothing instead of the DTO.
                .RetFlag = "N"c
            End With
        End Sub)
        Return If(bSaved, MainDTO, Nothing)
    End Function
#End Region

#Region "Purchase Claim"
    ''' <summary>
    ''' Saves a purchase claim as SavePurchaseReturn saves a return: the PURCLAIMAST row (next
    ''' PCC_SLNO, PC_NO from GEN_PURDOCNO as GetPurchaseClaimNumber takes it) and its PURCLAIDETL
    ''' lines not removed, read by GetPurchaseClaimMaster and GetPurchaseClaimDetails and cancelled
    ''' by CancelPurchaseClaim. Mode "" or "S" saves. Returns the claim's PCC_SLNO (also set on
    ''' the DTO), or Nothing after rollback and logging.
    ''' </summary>
    Public Function SavePurchaseClaim(ByVal PurchaseClaimDto As PurchaseClaimDTO, Optional ByVal Mode As String = "") As Object
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PharmacyStoreDAL", "SavePurchaseClaim", Sub(_OleDbCommand As OleDbCommand)
            Dim sSql As String = ""
            ' Only an empty Mode or "S" runs any statement. Any other Mode leaves the
            ' transaction's work empty.
            If Mode = "" Or Mode = "S" Then
                With PurchaseClaimDto
                    ' An empty HoCode falls back to MultiHospitalCode on the DTO base type.
                    Dim mhCode As String = If(String.IsNullOrEmpty(.HoCode), CType(PurchaseClaimDto, DTO).MultiHospitalCode, .HoCode)
                    _OleDbCommand.CommandText = "SELECT NVL(MAX(TO_NUMBER(PCC_SLNO)),0)+1 FROM PURCLAIMAST"
                    ' Unlike the GRN serials, this one is not padded: a highest PCC_SLNO of 57
                    ' gives "58".
                    .PurClaimSlno = CStr(_OleDbCommand.ExecuteScalar())
                    ' A NULL from GEN_PURDOCNO is replaced by "000001", so a claim number is
                    ' always written.
                    _OleDbCommand.CommandText = " SELECT NVL(GEN_PURDOCNO(?),'000001') FROM DUAL "
                    StoreParam(_OleDbCommand, .StoreCode)
                    .PurDocNo = CStr(_OleDbCommand.ExecuteScalar())
                    If String.IsNullOrEmpty(.FinYear) Then .FinYear = New SettingsDAL().GetFinancialYear(DateTime.Now.Date)

                    _OleDbCommand.Parameters.Clear()
                    sSql = "INSERT INTO PURCLAIMAST (SU_CODE,PCC_CACR,PCC_DESC,PCC_SLNO,PC_NO,PCD_DATE,PCN_AMOUNT,PCC_CANCEL,US_CODE,PCC_FINYEAR,ST_CODE,PCC_MHCODE) "
                    ' PCD_DATE is SYSDATE and PCC_CANCEL is 'N'. An empty PurClaimUserCode falls
                    ' back to UserCode on the DTO base type.
                    sSql = sSql & "VALUES (?,?,?,?,?,SYSDATE,?,'N',?,?,?,?)"
                    _OleDbCommand.CommandText = sSql
                    For Each v As Object In New Object() {.SupplierCode, CStr(.CreditOrCash), .PurClaimDesc, .PurClaimSlno, .PurDocNo, .PurClaimTotalAmnt,
                                                          If(String.IsNullOrEmpty(.PurClaimUserCode), CType(PurchaseClaimDto, DTO).UserCode, .PurClaimUserCode), .FinYear, .StoreCode, mhCode}
                        StoreParam(_OleDbCommand, v)
                    Next
                    _OleDbCommand.ExecuteNonQuery()

                    For Each item As PurchaseClaimDetailDTO In .PurchaseClaimDetail
                        If item.Removed Then Continue For
                        _OleDbCommand.Parameters.Clear()
                        sSql = "INSERT INTO PURCLAIDETL (IT_CODE,ITC_BATCHNO,PDN_QTY,ITC_PURTYPE,PDN_RATE,PDN_TAXPER,PDN_TAXAMT,PDN_AMOUNT,PCC_SLNO,TX_CODE,ITN_MRP,ITN_PRATE,"
                        sSql = sSql & "PDC_CANCEL,ITN_STRIP,ITN_PACK,ITC_MRPTYPE,ITC_SLNO,ITD_EXPDATE,ITC_DOCNO,ITD_DOCDT,ITC_DOCTYPE,SU_CODE,PCD_DATE,ST_CODE,PDN_BARCODE,"
                        sSql = sSql & "ITN_ORIGINALMRP,PRC_RETTYPE,PCC_MHCODE,PCN_STVAL) "
                        ' Lines flagged Removed are skipped. Each written line gets PDC_CANCEL 'N'
                        ' and PCD_DATE SYSDATE, plus the claim's serial, store and hospital code.
                        sSql = sSql & "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,'N',?,?,?,?,?,?,?,?,?,SYSDATE,?,?,?,?,?,?)"
                        _OleDbCommand.CommandText = sSql
                        ' A line's supplier falls back to the claim header's when DetSupplierCode
                        ' is empty. Unset Chars and dates are written as NULL.
                        For Each v As Object In New Object() {item.ItemCode, item.BatchNo, item.Qty, CStr(item.PurchaseType), item.Rate, item.TaxPercent, item.TaxAmount,
                                                              item.Amount, .PurClaimSlno, item.TaxCode, item.Mrp, item.PurchaseRate, item.Strip, item.Pack, CStr(item.MrpType),
                                                              item.ItemSlno, StoreDate(item.ExpDate), item.DocNo, StoreDate(item.DocDate), CStr(item.DocType),
                                                              If(String.IsNullOrEmpty(item.DetSupplierCode), .SupplierCode, item.DetSupplierCode), .StoreCode, item.BarCode,
                                                              item.OriginalMrp, CStr(item.PurClaimRetType), mhCode, item.PCNSTVAL}
                            StoreParam(_OleDbCommand, v)
                        Next
                        _OleDbCommand.ExecuteNonQuery()
                    Next

                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.CommandText = "BEGIN PST_PROCESSDATE(SYSDATE,?); END; "
                    StoreParam(_OleDbCommand, .StoreCode)
                    _OleDbCommand.ExecuteNonQuery()
                End With
            End If
        End Sub)
        ' The serial is read after the transaction, so on success it is the value generated inside
        ' the lambda.
        Return If(bSaved, PurchaseClaimDto.PurClaimSlno, Nothing)
    End Function
#End Region

    ''' <summary>Adds a positional parameter as AddParameter does; an unset Char (CStr gives ChrW(0)) is NULL too.</summary>
    Private Shared Sub StoreParam(ByVal cmd As OleDbCommand, ByVal value As Object)
        ' Only a one-character string holding ChrW(0) is mapped to Nothing. Empty strings and
        ' every other value are passed on unchanged.
        AddParameter(cmd, If(TypeOf value Is String AndAlso CStr(value) = ChrW(0), Nothing, value))
    End Sub

    ''' <summary>Date.MinValue (not set) is written as NULL.</summary>
    Private Shared Function StoreDate(ByVal value As Date) As Object
        ' Any date other than Date.MinValue, including one with a time part, is returned as it is.
        If value = Date.MinValue Then Return Nothing
        Return value
    End Function
End Class
