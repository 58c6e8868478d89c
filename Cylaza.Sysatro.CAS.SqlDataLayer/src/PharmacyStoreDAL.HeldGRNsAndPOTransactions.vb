' Reads held goods-receipt (GRN) records, and one item's purchase history, from the database into
' DataTables. GetHeldGRNs lists held headers. A chosen PUC_SLNO then feeds GetHeldGRNmasterInfo,
' GetHeldGRNdetailInfo, GetHeldCommonOtherCharges and GetHeldBatchWiseOtherCharges, which reload
' that hold's header, lines and charges, the rows HoldingGRN writes. GetPurchaseOrderTransactions
' and GetPurchaseTransactionsDtls total order and receipt quantities per supplier over a date
' range. GetHeldGRNs, GetHeldGRNmasterInfo and GetHeldGRNdetailInfo share the class fields _sqlCon
' and _OleDbCommand, while the other methods open their own connection, and every method logs any
' exception and returns Nothing.
Imports System.IO
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Builds one SELECT over PURMAST_HOLD and supplier. Each non-blank filter adds a clause ending
    ''' in AND, and the fixed cancel test closes the chain, so any mix of User and Store gives a
    ''' complete WHERE clause. Blank or whitespace-only arguments add no filter, so a call with no
    ''' arguments lists every uncancelled hold.
    ''' </summary>
    Public Function GetHeldGRNs(Optional ByVal User As String = "", Optional ByVal Store As String = "", Optional ByVal Manfactr As String = "") As DataTable

        '*********************************************************************************
        'Purpose        : TO GET Held GRN List 
        '*********************************************************************************
        Dim str As String = ""
        Dim Dt As New DataTable
        Try

            ' _sqlCon and _OleDbCommand are class fields shared with GetHeldGRNmasterInfo and
            ' GetHeldGRNdetailInfo. Each call reconfigures and opens them and its Finally disposes
            ' them, so calls on one instance must not run at the same time.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            str = "SELECT  PURMAST_HOLD.PUC_SLNO, PURMAST_HOLD.PUC_BILLNO, "

            str = str & "PURMAST_HOLD.PU_NO,    "
            str = str & "PURMAST_HOLD.PUD_DATE,    "
            str = str & "PURMAST_HOLD.SU_CODE,    "

            str = str & "PURMAST_HOLD.US_CODE ,supplier.SUC_NAME "

            str = str & "FROM PURMAST_HOLD ,supplier  "

            str = str & "WHERE   "

            ' Each value is trimmed and its single quotes doubled before it goes into the literal,
            ' so AB'C is sent as 'AB''C'.
            If Len(Trim(User)) > 0 Then
                str = str & "PURMAST_HOLD.US_CODE = '" & Trim(User).Replace("'", "''") & "' AND "
            End If

            If Len(Trim(Store)) > 0 Then
                str = str & "PURMAST_HOLD.ST_CODE = '" & Trim(Store).Replace("'", "''") & "' AND "
            End If


            If Len(Trim(Manfactr)) > 0 Then
            End If

            ' A hold whose PUC_CANCEL is null counts as not cancelled.
            str = str & "nvl(PURMAST_HOLD.PUC_CANCEL,'N') = 'N'  AND "

            ' The (+) marks supplier as the optional side of an outer join, so a hold whose
            ' SU_CODE has no supplier row is still listed, with a null SUC_NAME.
            str = str & "supplier.su_code(+) = PURMAST_HOLD.SU_CODE            "

            ' The ordering is positional: column 3 is PU_NO and column 2 is PUC_BILLNO, so rows
            ' sort by purchase number, then bill number. Reordering the SELECT list changes the
            ' sort.
            str = str & "order by 3,2  "


            _OleDbCommand.CommandText = str
            ' Dt.Load takes its schema from the reader, so callers see the SELECT's column names
            ' and aliases.
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using
            ' An empty result gives a table with columns and no rows, not Nothing; a Nothing
            ' return means the Catch ran.
            Return Dt
        Catch ex As Exception
            ' Logs the declaring type, method name, message and the current request URL, so an
            ' HTTP request must be in scope.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the header-level charges of one or more holds, joined to their CHARGES definitions.
    ''' PUC_SLNO may carry several serial numbers separated by commas, which the IN list below
    ''' splits.
    ''' </summary>
    Public Function GetHeldCommonOtherCharges(ByVal PUC_SLNO As String) As DataTable
        '*********************************************************************************
        'Purpose        : Common Other Charges - Held GRN
        '*********************************************************************************
        Dim Dt As New DataTable
        Dim bizSettings As New AppSettings
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim sqlCmd As New OleDb.OleDbConnection
        Dim dsPurchaseOtherCharges As DataTable
        Dim sqlQuery As String = ""



        Try

            ' A fresh AppSettings, connection and command are local to this call, so it does not
            ' touch the shared class fields.
            sqlCmd.ConnectionString = bizSettings.GetConnectionString
            sqlCmd.Open()

            oledbCmd.Connection = sqlCmd
            ' row_number() numbers the result 1..n in order of charge description, giving a
            ' display serial; the charge code itself is returned as ChargesCode.
            sqlQuery = "SELECT row_number() over (order by CHARGES.CHC_DESC asc) slno, PUROTHR_HOLD.CH_CODE ChargesCode, "
            sqlQuery &= "  CHARGES.CHC_DESC ChargesName, "
            sqlQuery &= "  CHARGES.CHC_ALIAS ChargesAlias, PUROTHR_HOLD.CHC_TYPE TypeCode, "
            ' decode maps CHC_TYPE 'A' to Addition and 'D' to Deduction, and any other code gives
            ' a null TypeName. TypeCode comes from the held row and TypeName from the CHARGES row.
            sqlQuery &= "  decode(CHARGES.CHC_TYPE,'A','Addition','D','Deduction') TypeName, PUROTHR_HOLD.PUN_AMOUNT Amount, "
            ' A null exclusion flag is reported as 'N'.
            sqlQuery &= " nvl(CHARGES.CHC_EXCLUDESTOCKVAL,'N') EXCLUDESTOCKVAL "

            sqlQuery &= "FROM PUROTHR_HOLD, "
            sqlQuery &= "  CHARGES "

            sqlQuery &= "WHERE NVL(PUC_CANCEL,'N') ='N' "

            ' Quotes are doubled first, then each comma becomes ',' so the text splits into
            ' separate literals: 0000000001,0000000002 yields IN ('0000000001','0000000002'). Only
            ' the outer ends are trimmed, so a space after a comma stays inside the next value.
            sqlQuery = sqlQuery & "AND PUC_SLNO  in ('" & Trim(PUC_SLNO).Replace("'", "''").Replace(",", "','") & "') "


            ' This is an inner join, so a held charge whose CH_CODE has no CHARGES row is left
            ' out.
            sqlQuery &= "AND PUROTHR_HOLD.CH_CODE =CHARGES.CH_CODE"

            oledbCmd.CommandText = sqlQuery

            Using sdr As OleDb.OleDbDataReader = oledbCmd.ExecuteReader()
                Dt.Load(sdr)
            End Using
            dsPurchaseOtherCharges = Dt
            Return dsPurchaseOtherCharges

        Catch ex As Exception
            bizSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            sqlCmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reloads the header rows of the given hold or holds, with supplier and manufacturer names
    ''' looked up and a bill total added. Unlike GetHeldGRNs it applies no cancel filter, so a
    ''' cancelled hold is returned too. pucslno takes the same comma-separated form as
    ''' GetHeldCommonOtherCharges.
    ''' </summary>
    Public Function GetHeldGRNmasterInfo(ByVal pucslno As String) As DataTable

        '*********************************************************************************
        'Purpose        : TO GET HELD GRN GRNMASTER For EDIT mode
        '*********************************************************************************
        Dim str As String = ""
        Dim Dt As New DataTable
        Try

            ' Same shared-field setup and teardown as GetHeldGRNs.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            str = " SELECT  PURMAST_HOLD.PU_NO ,  "
            str = str & "PURMAST_HOLD.PUD_DATE ,    "
            str = str & "PURMAST_HOLD.SU_CODE ,       "
            ' A correlated subquery is used rather than a join, so the header row is kept when no
            ' supplier matches and SUC_NAME is then null.
            str = str & "(SELECT SUPPLIER.SUC_NAME FROM SUPPLIER WHERE SUPPLIER.SU_CODE =  PURMAST_HOLD.SU_CODE) SUC_NAME,  "
            str = str & "PURMAST_HOLD.PUC_TYPE ,        "
            str = str & "PURMAST_HOLD.PUC_BILLNO ,       "
            str = str & "PURMAST_HOLD.PUD_BILLDATE, "
            str = str & "PURMAST_HOLD.PUD_RECDATE, "
            ' TMPAMT is amount + tax + other charges + cess − cash discount, with the last three
            ' read as 0 when null. Example: 1000 + 120 + 30 + 0 − 50 = 1100. pun_amount and
            ' pun_tax are not wrapped in nvl, so a null in either makes TMPAMT null.
            str = str & "PURMAST_HOLD.pun_amount+PURMAST_HOLD.pun_tax + nvl(PURMAST_HOLD.PUN_OTHRAMT,0) + nvl(PURMAST_HOLD.PUN_CESS,0) -nvl(pun_cashdiscount,0)  TMPAMT,    "
            str = str & "PURMAST_HOLD.PUN_AMOUNT,    "
            str = str & "PURMAST_HOLD.PUN_TAX ,        "
            str = str & "nvl(PURMAST_HOLD.PUN_OTHRAMT,0) PUN_OTHRAMT ,        "
            str = str & "PURMAST_HOLD.PUC_SLNO ,         "
            str = str & "PURMAST_HOLD.PUC_CANCEL ,        "
            str = str & "PURMAST_HOLD.US_CODE, "
            str = str & "PURMAST_HOLD.puc_finyear, "
            str = str & "PURMAST_HOLD.PUC_DESC , "
            str = str & "PURMAST_HOLD.ST_CODE, "
            ' Missing IGST-bill and registered-supplier flags come back as 'N'.
            str = str & "PURMAST_HOLD.PUN_CESS, NVL(PDC_IGSTBILL,'N') PDC_IGSTBILL, PUN_SGSTAMT, PUN_CGSTAMT, PUN_IGSTAMT, NVL(PURMAST_HOLD.PUC_GSTSUPPLIER,'N') PUC_GSTSUPPLIER, "


            str = str & "PURMAST_HOLD.PUC_MFCODE PUC_MFCODE, "
            ' The manufacturer description is null when PUC_MFCODE is empty or has no medmanuf
            ' row.
            str = str & "(SELECT medmanuf.MFC_DESC FROM medmanuf WHERE medmanuf.MF_CODE = PURMAST_HOLD.PUC_MFCODE) MFC_DESC,  "
            ' These literal columns give every row cess ' ' and disamt and disper 0.00, as
            ' psn_grn_netround 0 does below, whatever is stored, so the table always carries those
            ' columns.
            str = str & "' ' cess , 0.00 disamt, 0.00 disper,puc_approval,puc_appuscode,puc_appdate, "
            ' Round-off, cash discount, discount percent and item other-charges come back as 0
            ' when null.
            str = str & "PURMAST_HOLD.puc_mhcode, 0 psn_grn_netround, nvl(pun_round,0) pun_round, "
            str = str & "nvl(pun_cashdiscount,0) pun_cashdiscount,nvl(pun_cashdisper,0) pun_cashdisper,nvl(pun_itothramt,0) pun_itothramt,PURMAST_HOLD.PUD_PAYDUEDATE "
            str = str & "FROM PURMAST_HOLD       "

            ' Same comma-to-IN expansion as in GetHeldCommonOtherCharges; a single serial number
            ' gives a one-value IN list.
            str = str & "WHERE  PUC_SLNO  in ('" & Trim(pucslno).Replace("'", "''").Replace(",", "','") & "') "


            _OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using
            Return Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reloads the line items of the given hold or holds with item, unit, tax and stock data.
    ''' MEDDESC and TAX are inner-joined, so a line whose IT_CODE has no MEDDESC row, or whose
    ''' TX_CODE has no TAX row, is dropped from the result.
    ''' </summary>
    Public Function GetHeldGRNdetailInfo(ByVal pucslno As String) As DataTable

        '*********************************************************************************
        'Purpose        : TO GET HELD GRN GRNDETL For EDIT mode
        '*********************************************************************************
        Dim str As String = ""
        Dim Dt As New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' medstockqty comes from PSTMEDSTOCK through the outer join below and is null when no
            ' stock row matches the line.
            str = " SELECT  PURDETL_HOLD.ITC_BATCHNO ,PSTMEDSTOCK.ITN_QTY medstockqty,  "
            str = str & "PURDETL_HOLD.ITD_EXPDATE ,    "
            str = str & "PURDETL_HOLD.ITC_PURTYPE ,      "
            str = str & "PURDETL_HOLD.PDN_QTY ,            "
            str = str & "PURDETL_HOLD.ITC_FRETYPE ,         "
            str = str & "PURDETL_HOLD.PDN_FREE , "
            str = str & "PURDETL_HOLD.PDN_RATE , "
            str = str & "PURDETL_HOLD.PDN_TAXAMT ,    "
            str = str & "PURDETL_HOLD.pdn_disper, "
            str = str & "PURDETL_HOLD.pdn_disamt, "
            str = str & "PURDETL_HOLD.ITC_MRPTYPE ,    "
            str = str & "PURDETL_HOLD.ITN_MRP ,      "
            str = str & "PURDETL_HOLD.ITN_ORIGINALMRP, PDN_IGSTAMT,  PDN_IGSTPER, PDN_CGSTAMT, PDN_SGSTAMT, PDN_CGSTPER, PDN_SGSTPER, "
            str = str & "PURDETL_HOLD.TX_CODE ,           "
            ' A null purchase tax percent reads as 0.
            str = str & "nvl(TAX.TXN_PURPER,0)  TXN_PURPER, TAX.TXN_SALPER ,    TXC_FREEQTYTAX, TAX.TXC_DESC, TXC_ALIAS, "
            ' TXN_MRPPER holds the MRP tax percent only when the tax is flagged to compute
            ' purchase tax on MRP. When that flag is 'N' or null the column is 0, and a null
            ' percent also gives 0.
            str = str & "decode(nvl(TAX.TXC_purtaxcalforMRP,'N'),'N',0,nvl(TAX.txn_mrpper,0)) TXN_MRPPER, "
            ' UNC_ALIAS is null when the item's unit has no UOM row.
            str = str & " MEDDESC.UN_CODE,  (SELECT UNC_ALIAS FROM UOM WHERE MEDDESC.UN_CODE = UOM.UN_CODE )  UNC_ALIAS,  "
            str = str & " MEDDESC.ITC_DESC, MEDDESC.ITC_ALIAS,   "
            str = str & "PURDETL_HOLD.PU_NO ,        "
            str = str & "PURDETL_HOLD.ITN_STRIP ,   "
            str = str & "PURDETL_HOLD.IT_CODE ,  "
            str = str & "PURDETL_HOLD.ITN_PACK ,   "
            str = str & "PURDETL_HOLD.PDC_DOCNO ,    "
            str = str & "PURDETL_HOLD.PDD_DOCDT ,      "
            str = str & "PURDETL_HOLD.PDN_TAXPER ,     "
            str = str & "PURDETL_HOLD.PDC_CANCEL ,       "
            str = str & "PURDETL_HOLD.PUD_DATE ,        "
            str = str & "PURDETL_HOLD.PDC_TYPE ,         "
            ' The source document number depends on PDC_TYPE: 'P' looks up the order number in
            ' pordmast and 'G' the receipt number in grnmast, both keyed by PDC_DOCNO. Any other
            ' type gets an empty string in both columns.
            str = str & "CASE WHEN PURDETL_HOLD.PDC_TYPE='P' THEN (SELECT PO_NO FROM pordmast WHERE pordmast.POC_SLNO=PURDETL_HOLD.PDC_DOCNO) ELSE '' END PO_NO, "
            str = str & "CASE WHEN PURDETL_HOLD.PDC_TYPE='G' THEN (SELECT GR_NO FROM grnmast WHERE grnmast.GRC_SLNO=PURDETL_HOLD.PDC_DOCNO) ELSE '' END GR_NO, "
            str = str & "PURDETL_HOLD.PUC_SLNO ,        "
            str = str & "PURDETL_HOLD.ITC_SLNO ,          "
            str = str & "PURDETL_HOLD.ITC_FLAG ,          "
            str = str & "PURDETL_HOLD.ITC_TMP ,        "
            str = str & "PURDETL_HOLD.MCC_BATCHRQD ,      "
            str = str & "PURDETL_HOLD.SU_CODE  , "
            str = str & "PURDETL_HOLD.pdc_doctype   , "
            str = str & "PURDETL_HOLD.pdc_docslno, "
            ' grnqty, grnfree, val, grn_flag, prateflag, minexpdays and oth_chg_slno are fixed
            ' literals, the same for every row.
            str = str & "PURDETL_HOLD.pdn_stval, 0.000 grnqty, 0.000 grnfree,  "
            str = str & "PURDETL_HOLD.pdn_order, "
            str = str & "PURDETL_HOLD.st_code,0.00 val,PURDETL_HOLD.PDN_BARCODE,PURDETL_HOLD.pun_cess    , 'Y' grn_flag,'Y' prateflag, "
            str = str & "nvl(itn_margin,0) itn_margin, "
            str = str & "ITC_MRPLESS_STOCKVAL,  ITC_MARGINREQUIRED ,PURDETL_HOLD.puc_mhcode,PURDETL_HOLD.puc_taxonmrp, 0 minexpdays, "
            ' A missing stockable flag reads as 'Y' and a missing offer flag as 'N'.
            str = str & "PURDETL_HOLD.PDN_OTHRAMT, PURDETL_HOLD.PDN_ITOTHRAMT, '' oth_chg_slno    , nvl(PURDETL_HOLD.PDC_STOCKABLE,'Y') PDC_STOCKABLE,NVL(PURDETL_HOLD.PDC_OFFERITEM,'N') PDC_OFFERITEM ,PURDETL_HOLD.PDC_HSNCODE    "
            str = str & "FROM PURDETL_HOLD, MEDDESC, TAX,PSTMEDSTOCK     "

            str = str & "WHERE  "

            str = str & "( PURDETL_HOLD.IT_CODE  = MEDDESC.IT_CODE) AND TAX.TX_CODE=PURDETL_HOLD.TX_CODE AND "

            ' The same comma-to-IN expansion as the other held-GRN readers.
            str = str & "( PURDETL_HOLD.PUC_SLNO  in ('" & Trim(pucslno).Replace("'", "''").Replace(",", "','") & "'))  AND "

            ' Stock rows are matched on item, document number and line serial together, all on the
            ' optional (+) side, so lines with no stock row still appear.
            str = str & "(  PURDETL_HOLD.IT_CODE = PSTMEDSTOCK.IT_CODE(+) ) AND  "
            str = str & "(  PURDETL_HOLD.PUC_SLNO = PSTMEDSTOCK.ITC_DOCNO(+) ) AND  "
            str = str & "(  PURDETL_HOLD.ITC_SLNO = PSTMEDSTOCK.ITC_SLNO(+) )  "

            ' Lines come back in saved order (pdn_order), then by line serial, with type, document
            ' date, document number and item code as further tie-breakers.
            str = str & "ORDER BY PURDETL_HOLD.pdn_order ASC, PURDETL_HOLD.ITC_SLNO ASC, PURDETL_HOLD.PDC_TYPE          ASC, "
            str = str & "PURDETL_HOLD.PDD_DOCDT          ASC, "
            str = str & "PURDETL_HOLD.PDC_DOCNO          ASC,            "
            str = str & "PURDETL_HOLD.IT_CODE          ASC   "

            _OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using
            Return Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the item-level charges of one line of a hold. The line is identified by the four
    ''' values HoldingGRN writes into PURITEMCHARGES_HOLD: serial number, line serial, item code and
    ''' line type.
    ''' </summary>
    Public Function GetHeldBatchWiseOtherCharges(ByVal PUC_SLNO As String, ByVal ITC_SLNO As String, ByVal IT_CODE As String, ByVal PDC_TYPE As String) As DataTable
        '*********************************************************************************
        'Purpose        : Batch Wise Other Charges - Held GRN
        '*********************************************************************************
        Dim Dt As New DataTable
        Dim bizSettings As New AppSettings
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim sqlCmd As New OleDb.OleDbConnection
        Dim dsPurchaseOtherCharges As DataTable
        Dim sqlQuery As String = ""

        Try

            sqlCmd.ConnectionString = bizSettings.GetConnectionString
            sqlCmd.Open()

            oledbCmd.Connection = sqlCmd
            sqlQuery &= "SELECT PURITEMCHARGES_HOLD.CH_CODE, "
            sqlQuery &= "  CHARGES.CHC_DESC, CHARGES.CHC_ALIAS, "
            sqlQuery &= "  PURITEMCHARGES_HOLD.PUN_AMOUNT "
            sqlQuery &= "FROM PURITEMCHARGES_HOLD, "
            sqlQuery &= "  CHARGES "

            ' PUC_SLNO is expanded into an IN list as elsewhere; the other three keys must match
            ' exactly after trimming.
            sqlQuery = sqlQuery & "WHERE PUC_SLNO  in ('" & Trim(PUC_SLNO).Replace("'", "''").Replace(",", "','") & "') "
            sqlQuery = sqlQuery & "AND ITC_SLNO              ='" & Trim(ITC_SLNO).Replace("'", "''") & "' "
            sqlQuery = sqlQuery & "AND IT_CODE               ='" & Trim(IT_CODE).Replace("'", "''") & "' "
            ' The line type is upper-cased, so 'p' matches a stored 'P'.
            sqlQuery = sqlQuery & "AND PDC_TYPE              ='" & UCase(Trim(PDC_TYPE)).Replace("'", "''") & "' "
            sqlQuery &= "AND NVL(PUC_CANCEL,'N')   ='N' "
            ' Inner join on CHARGES, so a charge code with no definition is not returned.
            sqlQuery &= "AND PURITEMCHARGES_HOLD.CH_CODE=CHARGES.CH_CODE "

            oledbCmd.CommandText = sqlQuery

            Using sdr As OleDb.OleDbDataReader = oledbCmd.ExecuteReader()
                Dt.Load(sdr)
            End Using
            dsPurchaseOtherCharges = Dt
            Return dsPurchaseOtherCharges

        Catch ex As Exception
            bizSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            sqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals, per supplier, the uncancelled purchase-order lines of one item dated from FrmDate to
    ''' ToDate inclusive, giving ordered, free, pending and pending-free quantities.
    ''' </summary>
    Public Function GetPurchaseOrderTransactions(ByVal FrmDate As Date, ByVal ToDate As Date, ByVal ItemCode As String) As DataTable
        '*********************************************************************************
        'Purpose        : GET PURCHASE ORDER TRANSACTIONS
        '*********************************************************************************
        Dim Dt As New DataTable
        Dim bizSettings As New AppSettings
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim sqlCmd As New OleDb.OleDbConnection
        Dim dsPurOrd As DataTable
        Dim sqlQuery As String = ""

        Try

            sqlCmd.ConnectionString = bizSettings.GetConnectionString
            sqlCmd.Open()

            oledbCmd.Connection = sqlCmd
            ' Doubled quotes make the aliases quoted identifiers, so the DataTable columns carry
            ' spaced names such as Supplier Code.
            sqlQuery = "SELECT SUPPLIER.SUC_ALIAS ""Supplier Code"", "
            sqlQuery &= "  SUPPLIER.SUC_NAME ""Supplier Name"", "
            sqlQuery &= "  SUM(PON_ACTQTY) ""Order Qty"", "
            sqlQuery &= "  SUM(PON_ACTFREE) ""Free Qty"", "
            ' Pending is the ordered minus the supplied quantity, with nulls as 0, summed per
            ' supplier and then raised to 0 if negative. The clamp applies to the sum: lines of
            ' 100−120 and 50−10 give 20, while a lone line of 100−120 gives 0.
            sqlQuery &= "  case when SUM(nvl(PDN_QTY,0) -nvl(PDN_SUPQTY,0)) < 0 then 0 else SUM(nvl(PDN_QTY,0) -nvl(PDN_SUPQTY,0)) end ""Pending Qty"", "
            sqlQuery &= "  case when SUM(nvl(PDN_FREE,0)-nvl(PDN_SUPFRQTY,0)) < 0 then 0 else SUM(nvl(PDN_FREE,0)-nvl(PDN_SUPFRQTY,0)) end ""Pending Free"" "
            sqlQuery &= "FROM PORDMAST, "
            sqlQuery &= "  PORDDETL, "
            sqlQuery &= "  SUPPLIER "
            sqlQuery &= "WHERE PORDMAST.POC_SLNO=PORDDETL.POC_SLNO "
            sqlQuery &= "AND PORDMAST.SU_CODE   =SUPPLIER.SU_CODE "
            ' Only detail lines whose cancel flag is null or 'N' are counted; the header is not
            ' tested for cancellation.
            sqlQuery &= " And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sqlQuery = sqlQuery & "AND PORDDETL.IT_CODE   ='" & Trim(ItemCode).Replace("'", "''") & "' "
            ' Dates are sent as dd/MM/yyyy text in the invariant culture and parsed back by
            ' to_date, so only the day is used. If POD_DATE holds a time of day, rows after
            ' midnight on ToDate fall outside the range.
            sqlQuery = sqlQuery & "AND (PORDDETL.POD_DATE BETWEEN to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
            sqlQuery = sqlQuery & "AND to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' )) "
            sqlQuery &= "GROUP BY SUPPLIER.SUC_ALIAS, "
            sqlQuery &= "  Supplier.Suc_Name "
            sqlQuery &= "ORDER BY SUPPLIER.SUC_NAME"

            oledbCmd.CommandText = sqlQuery

            Using sdr As OleDb.OleDbDataReader = oledbCmd.ExecuteReader()
                Dt.Load(sdr)
            End Using
            dsPurOrd = Dt
            Return dsPurOrd

        Catch ex As Exception
            bizSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            sqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals, per supplier, how much of one item was received from FrmDate to ToDate. It combines
    ''' posted purchase lines with goods-receipt lines, both converted to base units.
    ''' </summary>
    Public Function GetPurchaseTransactionsDtls(ByVal FrmDate As Date, ByVal ToDate As Date, ByVal ItemCode As String) As DataTable
        '*********************************************************************************
        'Purpose        : To Get Purchases Transactions Details
        '*********************************************************************************
        Dim Dt As New DataTable
        Dim bizSettings As New AppSettings
        Dim oledbCmd As New OleDb.OleDbCommand
        Dim sqlCmd As New OleDb.OleDbConnection
        Dim dsPurtrans As DataTable
        Dim sqlQuery As String = ""

        Try

            sqlCmd.ConnectionString = bizSettings.GetConnectionString
            sqlCmd.Open()

            oledbCmd.Connection = sqlCmd

            sqlQuery = "SELECT SCODE ""Supplier Code"", "
            sqlQuery &= "  SNAME ""Supplier Name"" , "
            sqlQuery &= "  SUM(ACTQTY) ""Purchase Qty"", "
            sqlQuery &= "  SUM(ACTFREE) ""Free Qty"" "
            sqlQuery &= "FROM "
            sqlQuery &= "  (SELECT SUPPLIER.SUC_ALIAS SCODE, "
            sqlQuery &= "    SUPPLIER.SUC_NAME SNAME, "
            ' Quantity is converted by purchase type: 'N' keeps PDN_QTY, 'P' multiplies by strips,
            ' and any other type by strips and packs, with a missing strip or pack counted as 1.
            ' Example: 5 with type 'P' and 10 strips gives 50; another type with pack 3 gives 150.
            sqlQuery &= "    DECODE(PURDETL.ITC_PURTYPE,'N',PURDETL.PDN_QTY,'P',PURDETL.PDN_QTY  *NVL(MEDDESC.ITN_STRIP,1),PURDETL.PDN_QTY*NVL(MEDDESC.ITN_STRIP,1)*NVL(MEDDESC.ITN_PACK,1)) ACTQTY, "
            ' Free quantity follows the same rule on ITC_FRETYPE and PDN_FREE.
            sqlQuery &= "    DECODE(PURDETL.ITC_FRETYPE,'N',PURDETL.PDN_FREE,'P',PURDETL.PDN_FREE*NVL(MEDDESC.ITN_STRIP,1),PURDETL.PDN_FREE*NVL(MEDDESC.ITN_STRIP,1)*NVL(MEDDESC.ITN_PACK,1)) ACTFREE "
            sqlQuery &= "  FROM PURDETL,PURMAST, "
            sqlQuery &= "    SUPPLIER, "
            sqlQuery &= "    MEDDESC "
            ' The PURMAST join keeps only lines that have a header, whose cancel flag is tested
            ' below.
            sqlQuery = sqlQuery & "  WHERE PURDETL.SU_CODE=SUPPLIER.SU_CODE and PURMAST.puc_slno=PURDETL.puc_slno "
            sqlQuery = sqlQuery & "  AND MEDDESC.IT_CODE  =PURDETL.IT_CODE "
            sqlQuery = sqlQuery & " AND PURDETL.IT_CODE   ='" & Trim(ItemCode).Replace("'", "''") & "' "
            sqlQuery = sqlQuery & " AND (PURDETL.PUD_DATE BETWEEN to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
            sqlQuery = sqlQuery & " AND to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' )) "
            sqlQuery &= " AND nvl(PURMAST.PUC_CANCEL,'N')='N'"
            ' UNION ALL keeps every row from both sources, so purchase lines and receipt lines
            ' both add into the same supplier total.
            sqlQuery &= " UNION all"
            sqlQuery &= " select  SUPPLIER.SUC_ALIAS SCODE"
            sqlQuery &= " ,SUPPLIER.SUC_NAME SNAME"
            ' Receipt lines use the same base-unit conversion on GRN_QTY and GRN_FREE.
            sqlQuery &= " ,DECODE(grndetl.ITC_PURTYPE,'N',grndetl.GRN_QTY,'P',grndetl.GRN_QTY * NVL(MEDDESC.ITN_STRIP,1),grndetl.GRN_QTY * NVL(MEDDESC.ITN_STRIP"
            sqlQuery &= " ,1) * NVL(MEDDESC.ITN_PACK,1) ) ACTQTY"
            sqlQuery &= " ,DECODE(grndetl.ITC_FRETYPE,'N',grndetl.GRN_FREE,'P',grndetl.GRN_FREE * NVL(MEDDESC.ITN_STRIP,1),grndetl.GRN_FREE * NVL(MEDDESC.ITN_STRIP"
            sqlQuery &= " ,1) * NVL(MEDDESC.ITN_PACK,1) ) ACTFREE from GRNMAST,grndetl,supplier,meddesc"
            sqlQuery &= " where GRNMAST.GRC_slno = grndetl.GRC_SLNO"
            sqlQuery &= " and MEDDESC.IT_CODE = grndetl.IT_CODE"
            sqlQuery &= " and grndetl.SU_CODE = SUPPLIER.SU_CODE"
            sqlQuery = sqlQuery & " AND grndetl.IT_CODE   ='" & Trim(ItemCode).Replace("'", "''") & "' "
            sqlQuery = sqlQuery & " AND (grndetl.GRD_DATE BETWEEN to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
            sqlQuery = sqlQuery & " AND to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' )) "
            ' A receipt counts only when it is neither cancelled nor closed, with a null flag read
            ' as 'N'.
            sqlQuery &= " AND nvl(GRNMAST.GRC_CANCEL,'N')='N'"
            sqlQuery &= " AND nvl(GRNMAST.GRC_CLOSED,'N')='N'"
            sqlQuery &= "  ) "
            ' There is no ORDER BY, so the order of suppliers in the result is not fixed.
            sqlQuery &= "GROUP BY SCODE, "
            sqlQuery &= "  SNAME"

            oledbCmd.CommandText = sqlQuery

            Using sdr As OleDb.OleDbDataReader = oledbCmd.ExecuteReader()
                Dt.Load(sdr)
            End Using
            dsPurtrans = Dt
            Return dsPurtrans

        Catch ex As Exception
            bizSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            sqlCmd.Dispose()
        End Try
    End Function

End Class
