' Saves a held goods-receipt in one database transaction: the header in PURMAST_HOLD, its lines in
' PURDETL_HOLD, and item-level and header-level charges in PURITEMCHARGES_HOLD and PUROTHR_HOLD.
' An existing hold is audited in APPLOG and updated in place. Otherwise a new serial and purchase
' number are generated and the header is inserted. Lines and charges are then replaced by deleting
' the hold's rows and inserting the passed lists, and the result is "T" on commit or "F" after
' logging and rolling back any open transaction.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Every statement runs on one connection under the transaction begun below, so a failure
    ''' anywhere undoes the audit row, the header and the line changes together. The caller's
    ''' objects are changed: a new hold gets PucSlNo, ITC_DOCNO and PuNo assigned, and every charge
    ''' object receives the hold's serial number, so the caller can read them after return.
    ''' </summary>
    Public Function HoldingGRN(ByVal GRNMasterDto As Cylaza.Sysatro.CAS.Core.GRNMasterDTO, Optional ByVal _BatchOtherChargesList As List(Of Cylaza.Sysatro.CAS.Core.GRNbatchOtherCharges) = Nothing, Optional ByVal _GRNCommonChargesList As List(Of Cylaza.Sysatro.CAS.Core.GRNCommonCharges) = Nothing) As String

        Dim trn As OleDbTransaction = Nothing
        Dim appSettings As New AppSettings()
        ' The connection and command are local, so this save does not touch the shared _sqlCon and
        ' _OleDbCommand fields used by the readers.
        Dim oleDbCon = New OleDbConnection()
        Dim Oledbcmd As New OleDbCommand()
        Dim Str As String = ""
        Dim PucSlNo As String = ""
        Dim itgrnnum As String = " "
        ' exchngnum receives the resolved serial number in both branches, and the charge sections
        ' below use it as their key.
        Dim exchngnum As String = ""
        Dim i As Integer = 0
        Dim PbGrnCancel As Boolean = False


        Try

            oleDbCon.ConnectionString = appSettings.GetConnectionString()
            oleDbCon.Open()

            Oledbcmd.Connection = oleDbCon
            ' Its GetDateString output is parsed by the dd/MM/yyyy masks in the SQL below, so both
            ' sides must keep that format.
            Dim ClassDbFunctions As New ClassDbFunctions()
            ' BeginTransaction must follow Open, and the command must be enlisted in the
            ' transaction, for its statements to run inside it.
            trn = oleDbCon.BeginTransaction()
            Oledbcmd.Transaction = trn
            Dim ocon As Object = ""

            Dim puchasetable As New DataTable()

            ' Reads the stored header when a serial number is passed; an empty result sends the
            ' save down the insert branch.
            If Len(Trim(GRNMasterDto.PucSlNo)) > 0 Then
                ocon = "  SELECT PURMAST_HOLD.PUC_BILLNO, PURMAST_HOLD.PUD_BILLDATE,PURMAST_HOLD.PUN_AMOUNT,US_CODE " &
            " FROM PURMAST_HOLD " &
            "WHERE PURMAST_HOLD.PUC_SLNO='" & Replace(Trim(GRNMasterDto.PucSlNo), "'", "''") & "' "
                Oledbcmd.CommandText = ocon

                Using dr As OleDbDataReader = Oledbcmd.ExecuteReader()
                    puchasetable.Load(dr)
                End Using
            End If

            With GRNMasterDto
                ' The update branch runs only when a serial number was passed and its PURMAST_HOLD
                ' row exists. A serial number with no stored row falls to the Else branch and is
                ' replaced by a freshly generated one.
                If Not IsNothing(.PucSlNo) AndAlso Len(Trim(.PucSlNo)) > 0 AndAlso puchasetable.Rows.Count > 0 AndAlso (Not PbGrnCancel) Then

                    If Len(Trim(.PucSlNo)) > 0 Then
                        If puchasetable.Rows.Count > 0 Then
                            ' The operating-system account of the running process, which is
                            ' written to apc_osuser; the application user comes from the DTO.
                            Dim usercode As String = System.Environment.UserName
                            ocon = " Select PURMAST_HOLD.PUC_TYPE from PURMAST_HOLD where PURMAST_HOLD.PUC_SLNO='" & .PucSlNo.Trim & "'"
                            Oledbcmd.CommandText = ocon
                            ' The stored cash/credit type is read before the update overwrites it,
                            ' so the audit row can show the old value.
                            Dim oPucType As Object = Oledbcmd.ExecuteScalar()
                            Dim strCashCredit As String = ""
                            ' 'C' reads as CASH and 'R' as CREDIT; any other value leaves the
                            ' label empty. The incoming type below uses the same mapping.
                            If oPucType = "C" Then
                                strCashCredit = "CASH"
                            ElseIf oPucType = "R" Then
                                strCashCredit = "CREDIT"
                            End If

                            Dim strCashCreditNow As String = ""
                            If CType(.PucType, String) = "C" Then
                                strCashCreditNow = "CASH"
                            ElseIf CType(.PucType, String) = "R" Then
                                strCashCreditNow = "CREDIT"
                            End If

                            ' The audit row records the change: APC_BEFORE holds the stored bill
                            ' and APC_AFTER the incoming one. The action is 'M', the hold's
                            ' purchase number is both APC_DOCNO and PT_NO, and CREATED_US_CODE is
                            ' the stored row's original US_CODE.
                            Str = " INSERT INTO APPLOG (APC_MODULE, "
                            Str &= "                    APD_DATE, "
                            Str &= "                    APC_DOCNO, "
                            Str &= "                    APD_DOCDATE, "
                            Str &= "                    APC_TYPE, "
                            Str &= "                    APC_BEFORE, "
                            Str &= "                    APC_ACTION, "
                            Str &= "                    APC_AFTER, "
                            Str &= "                    PT_NO, "
                            Str &= "                    US_CODE, "
                            Str &= "                    APC_REASON, "
                            Str &= "                    CREATED_US_CODE, "
                            Str &= "                    apc_mhcode, "
                            Str &= "                    apc_machine, "
                            Str &= "                    apc_osuser, "
                            Str &= "                    apc_modulefrom) "
                            Str &= "     VALUES ( "
                            Str &= "               'PS', "
                            Str &= "               SYSDATE, "
                            Str &= "               '" & GRNMasterDto.PuNo.Trim & "', "
                            Str &= "               TO_DATE ('" & GRNMasterDto.PudDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & "dd/MM/yyyy" & "'), "
                            Str &= "               '" & "PURCHASE-HOLD" & "', "
                            ' The before-text is built from the stored row: type label, bill
                            ' number, bill date as dd/MM/yyyy, amount, then a fixed suffix, for
                            ' example CASH( BILL# B7) (BILLDATE dd/MM/yyyy)1500( PHARMACY STORE ).
                            ' The after-text uses the same layout with DTO values, and both have
                            ' their quotes doubled in the SQL.
                            Dim ostr1 As Object = strCashCredit & "( BILL# " & puchasetable.Rows(0).Item("PUC_BILLNO") & ") (BILLDATE " & ClassDbFunctions.GetDateString(CDate(puchasetable.Rows(0).Item("PUD_BILLDATE")), "dd/MM/yyyy") & ")" & puchasetable.Rows(0).Item("PUN_AMOUNT") & "( PHARMACY STORE )"
                            Dim ostr As String = strCashCreditNow & "( BILL# " & .PucBillno & ") (BILLDATE " & ClassDbFunctions.GetDateString(.PudBillDate, "dd/MM/yyyy") & ")" & .PunAmount & "( PHARMACY STORE )"

                            Str &= "             '" & Replace(CStr(ostr1), "'", "''") & "', "
                            Str &= "               'M', "
                            Str &= "               '" & Replace(ostr, "'", "''") & "', "
                            Str &= "                '" & GRNMasterDto.PuNo.Trim & "', "
                            Str &= "               '" & GRNMasterDto.Usercode & "', "
                            Str &= "               '', "
                            Str &= "               '" & puchasetable.Rows(0).Item("US_CODE") & "', "
                            Str &= "               '" & GRNMasterDto.HoCode & "', "
                            ' The name of the host running this code, the OS account and the
                            ' application version are also recorded.
                            Str &= "                '" & System.Net.Dns.GetHostName() & "', "
                            Str &= "               '" & usercode.Trim & "', "
                            Str &= "               '" & "Store Ver. " & appSettings.GetVersionNumber().ToString() & "'"
                            Str &= "               )"

                            'end of app log --------------------------------------------------------------


                            Oledbcmd.CommandText = Str
                            Oledbcmd.ExecuteNonQuery()


                            ' Updates amounts, type, store, dates, bill details and GST fields.
                            ' Supplier, purchase number, purchase date, creating user and
                            ' financial year keep the values stored at first save.
                            Str = " UPDATE  PURMAST_HOLD  "
                            Str &= "   SET  PUN_AMOUNT  = '" & .PunAmount & "', "
                            Str &= "        PUC_TYPE  = '" & .PucType & "', "
                            Str &= "        PUN_TAX  = '" & .PunTax & "', "
                            Str &= "        PUN_OTHRAMT  = '" & .PunOtherAmount & "', "
                            Str &= "        ST_CODE  = '" & .StoreCode & "', "
                            Str &= "        PUN_CESS  = '" & .PunCess & "', "
                            Str &= "        PUN_ROUND  = '" & .PunRound & "', "
                            Str &= "        PUN_CASHDISCOUNT  = '" & .PunCashDiscount & "', "
                            Str &= "        PUN_CASHDISPER  = '" & .PunCashDisPercentage & "', "
                            Str &= "        PUD_RECDATE  = TO_DATE('" & ClassDbFunctions.GetDateString(.PudRecdDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                            Str &= "        PUD_BILLDATE  = TO_DATE('" & ClassDbFunctions.GetDateString(.PudBillDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                            Str &= "        PUC_BILLNO  = '" & Replace(.PucBillno, "'", "''") & "', "
                            Str &= "        PUC_DESC  = '" & Replace(.PucDesc, "'", "''") & "', "
                            Str &= "        PDC_IGSTBILL  = '" & If(.InterStateGST, "Y", "N") & "', "
                            Str &= "        PUC_GSTSUPPLIER  = '" & .RegisteredSupplier & "', "
                            Str &= "        PUN_SGSTAMT  = '" & .SGSTAMT & "', "
                            Str &= "        PUN_CGSTAMT  = '" & .CGSTAMT & "', "
                            Str &= "        PUN_IGSTAMT  = '" & .IGSTAMT & "', "
                            Str &= "        PUN_ITOTHRAMT  = '" & .PunItOtherAmount & "' , "
                            Str &= "        PUD_PAYDUEDATE =  TO_DATE('" & ClassDbFunctions.GetDateString(.PayDueDate, "dd/MM/yyyy") & "','dd/MM/yyyy')  "
                            Str &= " WHERE  PUC_SLNO  = '" & .PucSlNo & "'  "


                            ' Lines and charges below are keyed on these two copies of the serial
                            ' number.
                            PucSlNo = .PucSlNo
                            exchngnum = .PucSlNo
                            Oledbcmd.CommandText = Str
                            Oledbcmd.ExecuteNonQuery()
                        End If
                    End If

                Else

                    If (Not PbGrnCancel) Then
                        Dim puchasenum = New Object()

                        ' Serials written here are zero-padded to 10 characters, so the highest
                        ' text value matches the highest number among them.
                        Str = "SELECT max(PUC_SLNO) FROM PURMAST_HOLD"
                        Oledbcmd.CommandText = Str
                        puchasenum = Oledbcmd.ExecuteScalar()
                        ' The next serial is the highest plus one, padded to 10 digits: 0000000041
                        ' gives 0000000042. An empty table, where MAX returns null, starts at
                        ' 0000000001.
                        If Not IsNothing(puchasenum) AndAlso puchasenum IsNot System.DBNull.Value AndAlso Len(Trim(puchasenum)) > 0 Then

                            .PucSlNo = (Val(puchasenum) + 1).ToString().PadLeft(10, "0")
                        Else

                            .PucSlNo = "1".PadLeft(10, "0")
                        End If
                        ' This guard throws into the Catch, which rolls back and returns "F", if
                        ' no serial was produced.
                        If Len(Trim(.PucSlNo)) <= 0 Then
                            Throw New Exception("Unable to generate serial# for holding bill")

                        End If
                        ' ITC_DOCNO on the DTO also receives the new serial.
                        .ITC_DOCNO = .PucSlNo
                        PucSlNo = .PucSlNo
                        exchngnum = .PucSlNo

                        ' The purchase number comes from GetPurchaseNO for the session's store
                        ' counter, so an HTTP session must be present. A null or blank value
                        ' throws, and an empty table throws at Rows(0); both end in rollback and
                        ' "F".
                        Dim puchasetblnums As DataTable = GetPurchaseNO(Trim(HttpContext.Current.Session("StoreCounter")))
                        If Not IsDBNull(puchasetblnums.Rows(0)("purchasenum")) AndAlso Len(Trim(puchasetblnums.Rows(0)("purchasenum"))) > 0 Then
                            .PuNo = Trim(puchasetblnums.Rows(0)("purchasenum"))

                        Else
                            Throw New Exception("Unable to generate purchase number(puno)")
                        End If
                    End If
                    ' The new header is written with PUC_CANCEL NULL, which the readers treat as
                    ' not cancelled through nvl.
                    Str = " INSERT INTO  PURMAST_HOLD  ( PU_NO , "
                    Str &= "                        PUD_DATE , "
                    Str &= "                        SU_CODE , "
                    Str &= "                        PUC_TYPE , "
                    Str &= "                        PUC_BILLNO , "
                    Str &= "                        PUD_BILLDATE , "
                    Str &= "                        PUD_RECDATE , "
                    Str &= "                        PUN_AMOUNT , "
                    Str &= "                        PUN_TAX , "
                    Str &= "                        PUN_OTHRAMT , "
                    Str &= "                        PUC_SLNO , "
                    Str &= "                        PUC_CANCEL , "
                    Str &= "                        US_CODE , "
                    Str &= "                        PUC_FINYEAR , "
                    Str &= "                        PUC_DESC , "
                    Str &= "                        ST_CODE , "
                    Str &= "                        PUN_CESS , "
                    Str &= "                        PUC_MFCODE , "
                    Str &= "                        PUC_APPROVAL , "
                    Str &= "                        PUC_APPUSCODE , "
                    Str &= "                        PUC_APPDATE , "
                    Str &= "                        PUC_MHCODE , "
                    Str &= "                        PUN_ROUND , "
                    Str &= "                        PUN_CASHDISCOUNT , "
                    Str &= "                        PUN_CASHDISPER , PDC_IGSTBILL, PUN_SGSTAMT, PUN_CGSTAMT, PUN_IGSTAMT, PUC_GSTSUPPLIER, "
                    Str &= "                        PUN_ITOTHRAMT,PUD_PAYDUEDATE ) "
                    Str &= "     VALUES ('" & .PuNo & "', "
                    ' The purchase date keeps its time of day: it is formatted in 12-hour form
                    ' with an AM/PM marker in the invariant culture and parsed by the matching
                    ' hh:mi:ss am mask.
                    Str &= "             to_date('" & .PudDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                    Str &= "             '" & .SupplierCode & "', "
                    Str &= "             '" & (.PucType) & "', "
                    Str &= "             '" & Replace(.PucBillno, "'", "''") & "', "
                    Str &= "            TO_DATE('" & ClassDbFunctions.GetDateString(.PudBillDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    Str &= "           TO_DATE('" & ClassDbFunctions.GetDateString(.PudRecdDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    ' Amount, other amount, round-off, cash discount and item other-amount go in
                    ' unquoted, so each must format as a plain number.
                    Str &= "             " & .PunAmount & ", "
                    Str &= "             '" & .PunTax & "', "
                    Str &= "             " & .PunOtherAmount & ", "
                    Str &= "             '" & .PucSlNo & "', "
                    Str &= "             NULL, "
                    Str &= "             '" & .Usercode & "', "
                    Str &= "             '" & .PucFinYear & "', "
                    Str &= "             '" & Replace(.PucDesc, "'", "''") & "', "
                    Str &= "             '" & .StoreCode & "', "
                    Str &= "            '" & .PunCess & "', "
                    Str &= "             '" & .PucMfcode & "', "
                    Str &= "             '" & .PucApproval & "', "
                    Str &= "            '" & .PucAppUserCode & "', "
                    Str &= "            TO_DATE('" & ClassDbFunctions.GetDateString(.PucAppDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    Str &= "             '" & .HoCode & "', "
                    Str &= "             " & .PunRound & ", "
                    Str &= "             " & .PunCashDiscount & ", "
                    Str &= "             '" & .PunCashDisPercentage & "', "
                    Str &= "             '" & If(.InterStateGST, "Y", "N") & "', "
                    Str &= "             '" & .SGSTAMT & "', "
                    Str &= "             '" & .CGSTAMT & "', "
                    Str &= "             '" & .IGSTAMT & "', "
                    Str &= "             '" & .RegisteredSupplier & "', "
                    Str &= "             " & .PunItOtherAmount & " ,"
                    Str &= "            TO_DATE('" & ClassDbFunctions.GetDateString(.PayDueDate, "dd/MM/yyyy") & "','dd/MM/yyyy') ) "

                    Oledbcmd.CommandText = Str
                    Dim iPuMast As Integer = Oledbcmd.ExecuteNonQuery()

                End If
                ' Lines are replaced, not merged: every stored line of the hold is deleted and the
                ' list below is reinserted, so an empty ListDetailDTO leaves the hold with no
                ' lines.
                Str = " delete from PURDETL_HOLD where  PUC_SLNO  = '" & UCase(Trim(.PucSlNo)) & "' "

                Oledbcmd.CommandText = Str
                Dim iDelPurDtl As Integer = Oledbcmd.ExecuteNonQuery()
                ' Each line DTO becomes one PURDETL_HOLD row, and some of its fields are changed
                ' in place before the insert.
                For Each itemDetail As Cylaza.Sysatro.CAS.Core.GRNDetailsDTO In GRNMasterDto.ListDetailDTO

                    With itemDetail
                        ' The barcode is reset to 0 on every line before saving.
                        .PdnBarcode = 0
                        ' An item that needs no batch gets the hold's serial number as its batch
                        ' and an expiry ten years from today. With 'Y' the entered batch and
                        ' expiry are kept.
                        If .MccBatchRequired = "N" Then
                            .ItcBatchNo = PucSlNo
                            .ItdExpDate = DateAdd(DateInterval.Year, 10, Now.Date())
                        ElseIf .MccBatchRequired = "Y" Then
                        End If

                        ' Looks up the stockable flag of the item's category. The outer select
                        ' from dual returns one row even when the item or category is missing.
                        Str = "select nvl((select nvl(MCC_STOCKABLE,'') from medcategory, meddesc where medcategory.MC_CODE=meddesc.MC_CODE and meddesc.IT_CODE='" & Replace(.ItemCode, "'", "''") & "'),'') MCC_STOCKABLE from dual"
                        Oledbcmd.CommandText = Str
                        Dim mccStockable = Oledbcmd.ExecuteScalar()

                        Str = " INSERT INTO PURDETL_HOLD (ITC_BATCHNO, "
                        Str &= "                     ITD_EXPDATE, "
                        Str &= "                     ITC_PURTYPE, "
                        Str &= "                     PDN_QTY, "
                        Str &= "                     ITC_FRETYPE, "
                        Str &= "                     PDN_FREE, "
                        Str &= "                     PDN_RATE, "
                        Str &= "                     PDN_TAXAMT, "
                        Str &= "                     PDN_DISPER, "
                        Str &= "                     PDN_DISAMT, "
                        Str &= "                     ITC_MRPTYPE, "
                        Str &= "                     ITN_MRP, "
                        Str &= "                     ITN_ORIGINALMRP, "
                        Str &= "                     TX_CODE, "
                        Str &= "                     PU_NO, "
                        Str &= "                     ITN_STRIP, "
                        Str &= "                     IT_CODE, "
                        Str &= "                     ITN_PACK, "
                        Str &= "                     PDC_DOCNO, "
                        Str &= "                     PDD_DOCDT, "
                        Str &= "                     PDN_TAXPER, "
                        Str &= "                     PDC_CANCEL, "
                        Str &= "                     PUD_DATE, "
                        Str &= "                     PDC_TYPE, "
                        Str &= "                     PUC_SLNO, "
                        Str &= "                     ITC_SLNO, "
                        Str &= "                     ITC_FLAG, "
                        Str &= "                     MCC_BATCHRQD, "
                        Str &= "                     SU_CODE, "
                        Str &= "                     PDC_DOCTYPE, "
                        Str &= "                     PDC_DOCSLNO, "
                        Str &= "                     PDN_STVAL, "
                        Str &= "                     PDN_ORDER, "
                        Str &= "                     ST_CODE, "
                        Str &= "                     PDN_BARCODE, "
                        Str &= "                     PUN_CESS, "
                        Str &= "                     PUC_MHCODE, PDC_STOCKABLE, PDN_IGSTAMT,  PDN_IGSTPER, PDN_CGSTAMT, PDN_SGSTAMT, PDN_CGSTPER, PDN_SGSTPER, "
                        Str &= "                     PDN_OTHRAMT, "
                        Str &= "                     PDN_ITOTHRAMT,PDC_OFFERITEM,PDC_HSNCODE) "
                        ' The VALUES entries must match the column list above one for one and in
                        ' the same order.
                        Str &= "     VALUES ('" & Replace(.ItcBatchNo, "'", "''") & "', "
                        Str &= "             TO_DATE('" & ClassDbFunctions.GetDateString(.ItdExpDate, "dd/MM/yyyy") & "','dd/MM/yyyy'),  "
                        Str &= "             '" & .ItcPType & "', "
                        ' Quantities, rate and tax amount go in unquoted, so they must format as
                        ' plain numbers.
                        Str &= "             " & .PdnQty & ", "
                        Str &= "             '" & .ItcFreeType & "', "
                        Str &= "             " & .PdnFree & ", "
                        Str &= "             " & .PdnRate & ", "
                        Str &= "             " & .PdnTaxAmount & ", "
                        Str &= "             '" & .PdndisPer & "', "
                        Str &= "             '" & .PdnDisAmount & "', "
                        Str &= "             '" & .ItcMrpType & "', "
                        Str &= "             '" & .ItnMrp & "', "
                        Str &= "             '" & .ItnOriginalMrp & "', "
                        Str &= "             '" & .TaxCode & "', "
                        ' PU_NO and SU_CODE come from each line DTO, while PUC_SLNO below uses the
                        ' serial number resolved above.
                        Str &= "             '" & .PuNo & "', "
                        Str &= "             '" & .ItnStrip & "', "
                        Str &= "             '" & Replace(.ItemCode, "'", "''") & "', "
                        Str &= "             '" & .ItnPack & "', "
                        Str &= "             '" & .PdcDocNo & "', "
                        ' A missing document date is stored as NULL.
                        If Not IsNothing(.PddDocDate) Then
                            Str &= "             TO_DATE('" & New ClassDbFunctions().GetDateString(.PddDocDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        Else
                            Str &= " NULL,  "
                        End If

                        Str &= "             '" & .PdnTaxPer & "', "
                        ' Every line is saved as not cancelled.
                        Str &= "             'N', "
                        Str &= "              TO_DATE('" & ClassDbFunctions.GetDateString(.PudDate, "dd/MM/yyyy") & "','dd/MM/yyyy'),  "
                        Str &= "             '" & .PdcType & "', "
                        Str &= "             '" & PucSlNo & "', "
                        Str &= "             '" & .ItcSlNo & "', "
                        Str &= "             '" & .ItcFlag & "', "
                        Str &= "             '" & .MccBatchRequired & "', "
                        Str &= "             '" & .SupplierCode & "', "
                        ' A blank document type is stored as NULL rather than as an empty string.
                        If Len(Trim(.PdcDocType)) > 0 Then
                            Str &= "             '" & .PdcDocType & "', "
                        Else
                            Str &= "             NULL, "
                        End If
                        Str &= "             '" & .PdcDocSlNo & "', "
                        Str &= "             '" & .PdnStVal & "', "
                        Str &= "             '" & .PdnOrder & "', "
                        Str &= "             '" & .StoreCode & "', "
                        Str &= "             '" & .PdnBarcode & "', "
                        Str &= "             '" & .PunCess & "', "
                        Str &= "             '" & .MhCode & "', "
                        ' When the lookup returns Nothing the stockable column is NULL; otherwise
                        ' the trimmed flag is stored.
                        If IsNothing(mccStockable) Then
                            Str &= " NULL, "
                        Else
                            Str &= "             '" & Trim(mccStockable) & "', "
                        End If

                        Str &= "             '" & .Iamt & "', "
                        Str &= "             '" & .Iper & "', "
                        Str &= "             '" & .Camt & "', "
                        Str &= "             '" & .Samt & "', "
                        Str &= "             '" & .Cper & "', "
                        Str &= "             '" & .Sper & "', "
                        Str &= "             '" & .PdnOtherAmount & "', "
                        Str &= "             '" & .PdnItOtherAmount & "','" & .offeritem & "', "

                        ' The HSN code is the last value, with its quotes doubled.
                        Str &= "             '" & Replace(.PdcHsnCode, "'", "''") & "') "

                        Oledbcmd.CommandText = Str
                        Dim iPurDetail As Integer = Oledbcmd.ExecuteNonQuery()

                    End With
                Next

                ' Item-level charges are replaced whenever a serial number is known. Existing rows
                ' are deleted even when _BatchOtherChargesList is Nothing, so passing Nothing
                ' clears them.
                If (Len(Trim(exchngnum)) > 0) Then

                    Str = " delete from  PURITEMCHARGES_HOLD where  PUC_SLNO = '" & Trim(exchngnum) & "' "
                    Oledbcmd.CommandText = Str
                    Oledbcmd.ExecuteNonQuery()
                    If Not IsNothing(_BatchOtherChargesList) Then
                        For Each objGRNBatchOtherCharges As GRNbatchOtherCharges In _BatchOtherChargesList
                            ' Each charge object is stamped with the hold's serial number,
                            ' overwriting whatever the caller set.
                            objGRNBatchOtherCharges.PUCslno = exchngnum
                            Str = "INSERT "
                            Str &= "INTO PURITEMCHARGES_HOLD "
                            Str &= "  ( "
                            Str &= "    PUC_SLNO, "
                            Str &= "    PDC_TYPE, "
                            Str &= "    IT_CODE, "
                            Str &= "    ITC_SLNO, "
                            Str &= "    CH_CODE, "
                            Str &= "    PUN_AMOUNT, "
                            Str &= "    PUC_CANCEL "
                            Str &= "  ) "
                            Str &= "  VALUES "
                            Str &= "  ( "
                            Str &= "    '" & objGRNBatchOtherCharges.PUCslno & "', "
                            Str &= "    '" & objGRNBatchOtherCharges.PDCtype & "', "
                            Str &= "    '" & objGRNBatchOtherCharges.ItemCode & "', "
                            Str &= "    '" & objGRNBatchOtherCharges.ITCslno & "', "
                            Str &= "    '" & objGRNBatchOtherCharges.ChargesCode & "', "
                            ' The amount goes in unquoted as a number.
                            Str &= objGRNBatchOtherCharges.Amount & ", "
                            Str &= "    '" & objGRNBatchOtherCharges.CancelStatus & "' "
                            Str &= "  )"

                            Oledbcmd.CommandText = Str
                            Oledbcmd.ExecuteNonQuery()


                        Next
                    End If
                End If

                ' Header-level charges are replaced only when the list is non-empty. Nothing or an
                ' empty list leaves the stored PUROTHR_HOLD rows untouched, unlike the item-level
                ' charges above.
                If Not IsNothing(_GRNCommonChargesList) AndAlso (Len(Trim(exchngnum)) > 0 AndAlso _GRNCommonChargesList.Count > 0) Then

                    Str = " delete from  PUROTHR_HOLD where  PUC_SLNO = '" & Trim(exchngnum) & "' "
                    Oledbcmd.CommandText = Str
                    Oledbcmd.ExecuteNonQuery()
                    For Each objGRNCommonCharges As GRNCommonCharges In _GRNCommonChargesList

                        ' Each common charge is stamped with the hold's serial number before
                        ' insertion.
                        objGRNCommonCharges.PUC_SLNO = exchngnum
                        Str = "INSERT "
                        Str &= "INTO PUROTHR_HOLD "
                        Str &= "  ( "
                        Str &= "    PUC_SLNO, "
                        Str &= "    PUD_DATE, "
                        Str &= "    CH_CODE, "
                        Str &= "    CHC_TYPE, "
                        Str &= "    PUN_AMOUNT, "
                        Str &= "    PUC_CANCEL, "
                        Str &= "    ST_CODE, "
                        Str &= "    PUC_MHCODE "
                        Str &= "  ) "
                        Str &= "  VALUES "
                        Str &= "  ( "
                        Str &= "    '" & objGRNCommonCharges.PUC_SLNO & "', "
                        ' Every charge row takes the header's purchase date, day part only.
                        Str &= "    TO_DATE('" & ClassDbFunctions.GetDateString(GRNMasterDto.PudDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        Str &= "    '" & objGRNCommonCharges.CH_CODE & "', "
                        Str &= "    '" & objGRNCommonCharges.CHC_TYPE & "', "
                        Str &= "    " & objGRNCommonCharges.PUN_AMOUNT & ", "
                        Str &= "    '" & objGRNCommonCharges.PUC_CANCEL & "', "
                        Str &= "    '" & objGRNCommonCharges.ST_CODE & "', "
                        Str &= "    '" & objGRNCommonCharges.PUC_MHCODE & "' "
                        Str &= "  )"

                        Oledbcmd.CommandText = Str
                        Oledbcmd.ExecuteNonQuery()

                    Next
                End If

            End With
            ' The commit comes only after every statement has succeeded. The connection is closed
            ' here and disposed again in Finally.
            trn.Commit()
            oleDbCon.Close()
            Return "T"

        Catch e As Exception
            ' trn is Nothing when the failure came before or during BeginTransaction, for example
            ' while opening the connection; otherwise all changes made so far are rolled back.
            If trn IsNot Nothing Then trn.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & e.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, e, "", "")

            ' Failure is reported as "F" rather than rethrown, so the exception detail is
            ' available only in the log.
            Return "F"
        Finally
            Oledbcmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function
End Class
