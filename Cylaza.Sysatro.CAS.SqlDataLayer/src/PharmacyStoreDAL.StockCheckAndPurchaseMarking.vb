' Reads pharmacy stock and purchase-order preparation data from an Oracle database through OLE DB,
' and returns each result as a DataTable. Every method runs the same cycle on the class's shared
' _sqlCon and _OleDbCommand: set the connection string, open, attach the command, run a reader (or
' a scalar and then a reader), load the table, and dispose both objects in Finally. The
' stock-check method picks one of eight fixed queries by a code string. The purchase-order methods
' take a store code, and optionally a supplier code, passed as positional "?" parameters. On any
' exception the error is logged with the current request URL and Nothing is returned instead of a
' table.
Option Strict Off
Imports System.Web
Imports System.IO
Imports System.Web.Mail
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class PharmacyStoreDAL

#Region "Method - GetStockCheckDetails"

    ''' <summary>
    ''' Returns stock-check rows for one of eight lists chosen by sfilter. Codes 1 to 4 read
    ''' PSTMEDSTOCK with the store name from PSTPARAM by ST_CODE, and codes 5 to 8 read PHAMEDSTOCK
    ''' with the name from PHARMACY by OU_CODE; all of them join MEDDESC for the description. Any
    ''' other value, including the default empty string, leaves sQuery empty, so ExecuteReader
    ''' throws and the caller gets Nothing. The column set differs by code.
    ''' </summary>
    Public Function GetStockCheckDetails(Optional ByVal sfilter As String = "") As DataTable


        Dim sQuery As String = ""
        Dim dt As DataTable
        dt = New DataTable
        Try
            ' The connection and command are class fields, so this method must open and attach
            ' them itself before running the query; Finally below disposes both on every path.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            ' Negative quantity in store stock, with no rate columns returned. TRUNC drops the
            ' fraction toward zero, so -2.7 shows as -2, and -0.5 passes the filter while showing
            ' 0.
            If sfilter = "1" Then

                sQuery = " SELECT DISTINCT PSTMEDSTOCK.IT_CODE, "
                sQuery = sQuery & "meddesc.ITC_DESC, "
                sQuery = sQuery & "                PSTMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                TO_CHAR(PSTMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                TRUNC(PSTMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                PSTPARAM.PSC_DESC store_desc "
                sQuery = sQuery & "  FROM PSTMEDSTOCK, PSTPARAM,meddesc "
                sQuery = sQuery & " WHERE PSTMEDSTOCK.ITN_QTY < 0 AND PSTMEDSTOCK.ST_CODE = PSTPARAM.ST_CODE "
                sQuery = sQuery & " and PSTMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "

            ElseIf sfilter = "2" Then

                sQuery = " SELECT DISTINCT PSTMEDSTOCK.IT_CODE, "
                sQuery = sQuery & "                meddesc.ITC_DESC, "
                sQuery = sQuery & "                PSTMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                TO_CHAR(PSTMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                 TRUNC(PSTMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                NVL (PSTMEDSTOCK.ITN_PRATE, 0)purchaserate, "
                sQuery = sQuery & "                NVL (PSTMEDSTOCK.ITN_MRP, 0)mrp, "
                sQuery = sQuery & "                PSTPARAM.PSC_DESC store_desc "
                sQuery = sQuery & "  FROM PSTMEDSTOCK, PSTPARAM,MEDDESC "
                sQuery = sQuery & " WHERE NVL(PSTMEDSTOCK.ITN_MRP,0)=0 AND PSTMEDSTOCK.ST_CODE = PSTPARAM.ST_CODE "
                sQuery = sQuery & " AND PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE "

            ElseIf sfilter = "3" Then

                sQuery = " SELECT DISTINCT meddesc.ITC_DESC, "
                sQuery = sQuery & "                  PSTMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                   TO_CHAR(PSTMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                   TRUNC(PSTMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                  PSTMEDSTOCK.ITN_PRATE purchaserate, "
                sQuery = sQuery & "                  PSTMEDSTOCK.ITN_MRP mrp, "
                sQuery = sQuery & "                  PSTPARAM.PSC_DESC store_desc "
                sQuery = sQuery & "    FROM PSTMEDSTOCK, PSTPARAM,MEDDESC "
                sQuery = sQuery & "   WHERE ((NVL(PSTMEDSTOCK.ITN_MRP,0) <= 0 "
                sQuery = sQuery & "         OR NVL(PSTMEDSTOCK.ITN_MRP,0) <= PSTMEDSTOCK.ITN_PRATE) AND PSTMEDSTOCK.ST_CODE = PSTPARAM.ST_CODE) "
                sQuery = sQuery & "         and MEDDESC.IT_CODE=PSTMEDSTOCK.IT_CODE "
                sQuery = sQuery & "ORDER BY PSTPARAM.PSC_DESC "

            ElseIf sfilter = "4" Then

                sQuery = " SELECT DISTINCT PSTMEDSTOCK.IT_CODE, "
                sQuery = sQuery & "meddesc.ITC_DESC, "
                sQuery = sQuery & "                PSTMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                 TO_CHAR(PSTMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                TRUNC(PSTMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                NVL (PSTMEDSTOCK.ITN_PRATE, 0)purchaserate, "
                sQuery = sQuery & "                NVL (PSTMEDSTOCK.ITN_MRP, 0)mrp, "
                sQuery = sQuery & "                PSTPARAM.PSC_DESC store_desc "
                sQuery = sQuery & "  FROM PSTMEDSTOCK, PSTPARAM,meddesc "
                sQuery = sQuery & " WHERE ITN_prate IS NULL AND PSTMEDSTOCK.ST_CODE = PSTPARAM.ST_CODE "
                sQuery = sQuery & " and PSTMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "

            ElseIf sfilter = "5" Then

                sQuery = " SELECT DISTINCT  PHAMEDSTOCK.IT_CODE, "
                sQuery = sQuery & " meddesc.ITC_DESC, "
                sQuery = sQuery & "                PHAMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                 TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                 TRUNC(PHAMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                PHARMACY.PHC_NAME store_desc"
                sQuery = sQuery & "  FROM PHAMEDSTOCK, PHARMACY,MEDDESC "
                sQuery = sQuery & " WHERE PHAMEDSTOCK.ITN_QTY < 0 AND PHAMEDSTOCK.OU_CODE = PHARMACY.OU_CODE "
                sQuery = sQuery & "  and PHAMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "

            ElseIf sfilter = "6" Then

                sQuery = " SELECT DISTINCT PHAMEDSTOCK.IT_CODE, "
                sQuery = sQuery & "meddesc.ITC_DESC, "
                sQuery = sQuery & "                PHAMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                 TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                 TRUNC(PHAMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                NVL (PHAMEDSTOCK.ITN_PRATE, 0)purchaserate, "
                sQuery = sQuery & "                NVL (PHAMEDSTOCK.ITN_MRP, 0)mrp, "
                sQuery = sQuery & "                PHARMACY.PHC_NAME store_desc "
                sQuery = sQuery & "  FROM PHAMEDSTOCK, PHARMACY,meddesc "
                sQuery = sQuery & " WHERE PHAMEDSTOCK.ITN_MRP IS NULL AND PHAMEDSTOCK.OU_CODE = PHARMACY.OU_CODE "
                sQuery = sQuery & " and PHAMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "

            ElseIf sfilter = "7" Then

                sQuery = " SELECT DISTINCT PHAMEDSTOCK.IT_CODE,meddesc.ITC_DESC, "
                sQuery = sQuery & "                  PHAMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                  TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                   TRUNC(PHAMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                sQuery = sQuery & "                NVL (PHAMEDSTOCK.ITN_PRATE, 0)purchaserate, "
                sQuery = sQuery & "                NVL (PHAMEDSTOCK.ITN_MRP, 0)mrp, "
                sQuery = sQuery & "                  PHARMACY.PHC_NAME store_desc "
                sQuery = sQuery & "    FROM PHAMEDSTOCK, PHARMACY,MEDDESC "
                sQuery = sQuery & "   WHERE ((PHAMEDSTOCK.ITN_MRP <= 0 "
                sQuery = sQuery & "         OR PHAMEDSTOCK.ITN_MRP <= ITN_PRATE) AND PHAMEDSTOCK.OU_CODE = PHARMACY.OU_CODE)  "
                sQuery = sQuery & "         and MEDDESC.IT_CODE =PHAMEDSTOCK.IT_CODE "
                sQuery = sQuery & "ORDER BY PHARMACY.PHC_NAME "

            ElseIf sfilter = "8" Then

                sQuery = " SELECT DISTINCT PHAMEDSTOCK.IT_CODE, "
                sQuery = sQuery & "meddesc.ITC_DESC, "
                sQuery = sQuery & "                PHAMEDSTOCK.ITC_BATCHNO, "
                sQuery = sQuery & "                 TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'DD/MM/YYYY')ITD_EXPDATE, "
                sQuery = sQuery & "                 TRUNC(PHAMEDSTOCK.ITN_QTY,0) ITN_QTY, "
                sQuery = sQuery & "                NVL (PHAMEDSTOCK.ITN_PRATE, 0)purchaserate, "
                sQuery = sQuery & "                NVL (PHAMEDSTOCK.ITN_MRP, 0)mrp, "
                sQuery = sQuery & "                PHARMACY.PHC_NAME store_desc "
                sQuery = sQuery & "  FROM PHAMEDSTOCK, PHARMACY,meddesc, medcategory "
                sQuery = sQuery & " WHERE ITN_Prate IS NULL AND PHAMEDSTOCK.OU_CODE = PHARMACY.OU_CODE "
                sQuery = sQuery & " and meddesc.mc_code = medcategory.mc_code "
                sQuery = sQuery & " and PHAMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "

            End If


            ' Every branch uses DISTINCT, so rows identical in all selected columns, such as the
            ' same item, batch, expiry, quantity and store, appear once.
            _OleDbCommand.CommandText = sQuery
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            ' Returning inside Try still runs Finally, so the connection is disposed after the
            ' table is filled; the loaded DataTable is disconnected and stays usable.
            Return dt
        Catch ex As Exception

            ' The log entry records the declaring class, the method name, the exception message
            ' and the raw URL of the current web request, so this path needs HttpContext.Current
            ' to be set.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing; a query that matches nothing returns an empty table,
            ' not Nothing.
            Return Nothing
        Finally
            ' Runs on success and failure alike, so every later call must set the connection
            ' string and open again, as each method here does.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "method- purchaseorder"

    ''' <summary>
    ''' Loads one store's purchase-order settings: the bulk-generation and print flags as stored,
    ''' plus the item limit and validity days with nulls turned into 0. One row is returned per
    ''' PSTPARAM row with that ST_CODE, and none for an unknown code.
    ''' </summary>
    Public Function LoadParamforpurchaseordermarking(Optional ByVal scounter As String = "") As DataTable


        Dim sQuery As String = ""
        Dim dt As DataTable
        dt = New DataTable
        Dim iResult As Integer = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon


            sQuery = "select PSC_PO_BULKGENERATION , pst_poprint , nvl ( psn_poitemlimit , 0 ) polimit , nvl ( psn_povaliditydays , 0 ) povaliditydays from pstparam where st_code = ?"
            _OleDbCommand.CommandText = sQuery
            _OleDbCommand.Parameters.Clear()
            ' OLE DB binds "?" markers by position, not by name. If(...) turns a Nothing store
            ' code into an empty string, so the bound value is never null.
            _OleDbCommand.Parameters.AddWithValue("?", If(scounter, String.Empty))
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the supplier list for marking purchase orders in one store. It first reads the
    ''' store's validity days, then totals each supplier's prepared order value. Each row starts
    ''' unmarked ('N') and carries blank remark and dispatch text, a delivery term, and a
    ''' valid-until date as DD/MM/YYYY text.
    ''' </summary>
    Public Function LoadSupplierDetailsforMarking(Optional ByVal scounter As String = "") As DataTable


        Dim sQuery As String = ""
        Dim dt As DataTable
        dt = New DataTable
        Dim iResult As Integer = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            sQuery = "select nvl ( psn_povaliditydays , 0 ) from pstparam where st_code = ?"
            _OleDbCommand.CommandText = sQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(scounter, String.Empty))
            ' With Option Strict Off, the Object from ExecuteScalar converts implicitly to
            ' Integer. When the store has no row the scalar is Nothing, which converts to 0 and
            ' falls through to today's date below.
            iResult = _OleDbCommand.ExecuteScalar()

            ' The same command is reused for the main query, so its parameters are cleared again
            ' before the store code is bound a second time.
            sQuery = ""

            sQuery = " SELECT 'N' mark, "
            sQuery = sQuery & "         supplier.suc_name, "
            sQuery = sQuery & "         orderprep.su_code, "
            sQuery = sQuery & "         ORDERPREP.ST_CODE, "
            ' For each line, gross is ORN_MANUAL times PDN_RATE, net is gross less QUN_DISPER
            ' percent, and amount is net plus TXN_PURPER percent of net; amounts are summed per
            ' supplier. Example: quantity 10 at rate 5 with a 10% discount and 12% tax gives gross
            ' 50, net 45, tax 5.4 and amount 50.4. A missing discount or tax percent counts as 0.
            sQuery = sQuery & "         SUM ( "
            sQuery = sQuery & "            ( (orderprep.orn_manual * orderprep.pdn_rate) "
            sQuery = sQuery & "             - (  (orderprep.ORN_MANUAL * orderprep.pdn_rate) "
            sQuery = sQuery & "                * NVL (QUOTATIONDETL.QUN_DISPER, 0) "
            sQuery = sQuery & "                * 0.01)) "
            sQuery = sQuery & "            + ( ( (orderprep.orn_manual * orderprep.pdn_rate) "
            sQuery = sQuery & "                 - (  (orderprep.ORN_MANUAL * orderprep.pdn_rate) "
            sQuery = sQuery & "                    * NVL (QUOTATIONDETL.QUN_DISPER, 0) "
            sQuery = sQuery & "                    * 0.01)) "
            sQuery = sQuery & "               * nvl(tax.TXN_PURPER,0) "
            sQuery = sQuery & "               * 0.01)) "
            sQuery = sQuery & "            amt, "
            ' Suppliers with no PODELIVERYHEAD match through the outer join get 'IMMEDIATE'.
            ' POC_PAYMENT is '', which Oracle treats as NULL, so it reads back as DBNull, while
            ' remark and dispatch hold a single space.
            sQuery = sQuery & "         NVL(POC_DESCRIPTION, 'IMMEDIATE') POC_DELIVERY, "
            sQuery = sQuery & "         ' ' POC_REMARK, "
            sQuery = sQuery & "         ' ' POC_DISPATCH, "
            sQuery = sQuery & "         '' POC_PAYMENT, "

            ' iResult is an Integer, so only a number is spliced into the SQL text. Example: 15
            ' gives TO_CHAR(SYSDATE+ 15,...), fifteen days from now; zero or a negative value
            ' gives today.
            If iResult > 0 Then
                sQuery = sQuery & "         TO_CHAR(SYSDATE+ " & iResult & ",'DD/MM/YYYY')pod_validupto "
            Else
                sQuery = sQuery & "         TO_CHAR(SYSDATE,'DD/MM/YYYY') pod_validupto "
            End If

            sQuery = sQuery & "    FROM orderprep, "
            sQuery = sQuery & "         supplier, "
            sQuery = sQuery & "         meddesc, "
            sQuery = sQuery & "         tax, "
            sQuery = sQuery & "         QUOTATIONDETL,PODELIVERYHEAD "
            sQuery = sQuery & "   WHERE     orderprep.su_code = supplier.su_code "
            sQuery = sQuery & "         AND meddesc.it_code = orderprep.it_code "
            ' (+) marks Oracle outer joins. An order line with no matching quotation line is kept
            ' with null quotation columns, and the DECODE below then uses the item's own tax code.
            sQuery = sQuery & "         AND QUOTATIONDETL.IT_CODE(+) = ORDERPREP.IT_CODE "
            sQuery = sQuery & "         AND QUOTATIONDETL.QU_NO(+) = ORDERPREP.QU_NO "
            sQuery = sQuery & "         AND PODELIVERYHEAD.POC_CODE(+) = SUPPLIER.SUC_POC_CODE "
            ' The tax join is inner, so a line whose chosen tax code has no TAX row drops out of
            ' the supplier's total. If none of a supplier's lines remain, that supplier is absent
            ' from the list.
            sQuery = sQuery & "         AND DECODE (QUOTATIONDETL.tx_code, "
            sQuery = sQuery & "                     NULL, MEDDESC.TX_CODE, "
            sQuery = sQuery & "                     QUOTATIONDETL.TX_CODE) = tax.tx_code "
            sQuery = sQuery & "         AND ORDERPREP.ST_CODE = ? "
            ' Grouping by su_code and ST_CODE gives a total per supplier in this store. The
            ' constant and the delivery description are grouped so they can appear in the select
            ' list beside the sum.
            sQuery = sQuery & "GROUP BY 'N', "
            sQuery = sQuery & "         supplier.suc_name, "
            sQuery = sQuery & "         orderprep.su_code, "
            sQuery = sQuery & "         ORDERPREP.ST_CODE,PODELIVERYHEAD.POC_DESCRIPTION "
            sQuery = sQuery & "ORDER BY suc_name "

            _OleDbCommand.CommandText = sQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(scounter, String.Empty))
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the prepared order lines for one store with item, category and rate details. Rows
    ''' are limited to the suppliers named in suCode, or, when suCode is empty, to every supplier
    ''' with lines in that store. Quantity, free quantity and rate appear again as OLDQUANTITY,
    ''' OLDFREEQUANTITY and old_pdn_rate, and every row starts with CANCEL 'N' and selected 'Y'.
    ''' </summary>
    Public Function LoadLastpurchases(Optional ByVal suCode As String = "", Optional ByVal scounter As String = "") As DataTable


        Dim sQuery As String = ""
        Dim dt As DataTable
        dt = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            ' Parameters are cleared before any are added because their count varies with suCode.
            ' Each AddWithValue below must follow the order in which its "?" appears in the text.
            _OleDbCommand.Parameters.Clear()

            sQuery = " SELECT meddesc.itc_desc, "
            sQuery = sQuery & "         ORDERPREP.IT_CODE,    "
            sQuery = sQuery & "         NVL(ORDERPREP.pdN_RATE,0)pdN_RATE,    "
            sQuery = sQuery & "         ORDERPREP.SU_CODE  , "
            sQuery = sQuery & "  NVL(ORDERPREP.ORN_QOH,0) ORN_QOH   ,     "
            sQuery = sQuery & "  NVL(ORDERPREP.ORN_FREE,0) ORN_FREE   ,     "
            sQuery = sQuery & "  NVL(ORDERPREP.ORN_PHQOH,0) ORN_PHQOH,       "
            sQuery = sQuery & "  ORDERPREP.ORN_MEDIUM ,     "
            sQuery = sQuery & "  ORDERPREP.ORN_MINIMUM, "
            sQuery = sQuery & "  ORDERPREP.ORN_MAXIMUM, "
            sQuery = sQuery & "  NVL(ORDERPREP.ORN_REORDER,0) ORN_REORDER, "
            sQuery = sQuery & "  NVL(ORDERPREP.ORN_MANUAL,0) ORN_MANUAL , "
            sQuery = sQuery & "  ORDERPREP.INC_SLNO, "
            sQuery = sQuery & "    orderprep.st_code,      "
            sQuery = sQuery & "medcategory.mcc_alias, "
            sQuery = sQuery & "TO_CHAR(orderprep.or_Date,'DD/MM/YYYY') or_Date , "
            sQuery = sQuery & "orderprep.in_no, "
            sQuery = sQuery & "orderprep.qu_no, "
            sQuery = sQuery & "meddesc.TX_CODE, "
            sQuery = sQuery & "orderprep.ind_finyear,  "
            sQuery = sQuery & "orderprep.INC_SLNO    , "
            sQuery = sQuery & "orderprep.ITN_SLNO    , "
            sQuery = sQuery & "orderprep.OR_DATE, "
            sQuery = sQuery & "'N' CANCEL, "
            sQuery = sQuery & "NVL(ORDERPREP.ORN_MANUAL,0) OLDQUANTITY, "
            sQuery = sQuery & "NVL(ORDERPREP.ORN_FREE,0)   OLDFREEQUANTITY  , "
            sQuery = sQuery & "ORDERPREP.INC_SLNO, "
            sQuery = sQuery & "NVL(ORDERPREP.pdN_RATE,0) old_pdn_rate  , "
            sQuery = sQuery & "meddesc.itn_pack, NVL(meddesc.itn_strip,0) itn_strip, "
            sQuery = sQuery & "meddesc.itc_purtype, "
            sQuery = sQuery & "meddesc.itc_fretype,NVL(MEDDESC.itn_mrp,0) itn_mrp, NVL(meddesc.itn_originalmrp,0) itn_originalmrp,'Y' selected "
            sQuery = sQuery & "FROM ORDERPREP , meddesc,medcategory,tax "
            sQuery = sQuery & "where orderprep.it_code = meddesc.it_code  "
            sQuery = sQuery & "and meddesc.mc_code=medcategory.mc_code "

            If suCode <> "" Then
                ' suCode is a comma-separated list bound as one parameter per entry. Entries are
                ' not trimmed, so "S1,S2" matches both codes while "S1, S2" looks for " S2".
                ' Example: three codes give "in (?,?,?)" and three parameters, followed by the
                ' store-code parameter, four in all.
                Dim suCodes As String() = suCode.Split(","c)
                Dim placeholders(suCodes.Length - 1) As String
                For i As Integer = 0 To suCodes.Length - 1
                    placeholders(i) = "?"
                    _OleDbCommand.Parameters.AddWithValue("?", suCodes(i))
                Next
                sQuery = sQuery & " and orderprep.su_code in (" & String.Join(",", placeholders) & ")"
            Else
                ' Without supplier codes, the subquery takes the store code as its own "?", so the
                ' store code is bound twice. The subquery's join also limits rows to supplier
                ' codes that have a SUPPLIER row.
                sQuery = sQuery & " and orderprep.su_code in(select distinct ORDERPREP.su_code  from ORDERPREP,supplier where ORDERPREP.ST_CODE = ? and orderprep.su_code = supplier.su_code)"
                _OleDbCommand.Parameters.AddWithValue("?", If(scounter, String.Empty))
            End If

            ' The tax and category joins are inner, so items whose TX_CODE has no TAX row, or
            ' whose MC_CODE has no MEDCATEGORY row, are left out.
            sQuery = sQuery & "and meddesc.tx_code=tax.tx_code  "
            sQuery = sQuery & "and orderprep.st_code = ? "
            ' This store-code parameter is always the last one added, matching the last "?" in the
            ' text.
            _OleDbCommand.Parameters.AddWithValue("?", If(scounter, String.Empty))

            sQuery = sQuery & "ORDER BY meddesc.itc_desc ASC "

            _OleDbCommand.CommandText = sQuery
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the print lines of one supplier's prepared order in one store. Each line carries
    ''' item quantities and rate, the supplier's name, two address lines, a contact line, and the
    ''' outlet of the indent it came from. Rows are sorted by outlet label and then by item, so
    ''' lines come out grouped per outlet.
    ''' </summary>
    Public Function LoadpurchaseforPrint(Optional ByVal suCode As String = "", Optional ByVal scounter As String = "") As DataTable


        Dim sQuery As String = ""
        Dim dt As DataTable
        dt = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            sQuery = " SELECT MEDDESC.ITC_DESC, "
            sQuery = sQuery & "         NVL(ORDERPREP.ORN_QOH,0)ORN_QOH, "
            sQuery = sQuery & "         NVL(ORDERPREP.orn_phqoh,0)orn_phqoh, "
            sQuery = sQuery & "         NVL(ORDERPREP.ORN_MANUAL,0) ORN_MANUAL, "
            sQuery = sQuery & "         NVL(ORDERPREP.ORN_Free,0) ORN_Free, "
            sQuery = sQuery & "         NVL(ORDERPREP.PDN_RATE,0) PDN_RATE, "
            sQuery = sQuery & "         SUPPLIER.SUC_NAME, "
            sQuery = sQuery & "         OUTLET.OUC_DESC,OUTLET.OU_CODE, "
            ' Oracle treats '' as NULL and || skips NULLs, so a missing address part leaves only
            ' the two-space gap.
            sQuery = sQuery & "         (NVL (SUPPLIER.SUC_ADD1, '') || '  ' || NVL (SUPPLIER.SUC_ADD2, '')) "
            sQuery = sQuery & "            address1, "
            sQuery = sQuery & "         (NVL (SUPPLIER.SUC_ADD3, '') || '  ' || NVL (SUPPLIER.SUC_ADD4, '')) "
            sQuery = sQuery & "            address2, "
            ' Each CASE yields NULL when its field is empty, so only numbers that are present get
            ' a label. With only a phone, contact is " Phone : " and the number, followed by the
            ' two three-space separators.
            sQuery = sQuery & "         (CASE "
            sQuery = sQuery & "             WHEN SUPPLIER.SUC_PHONE IS NOT NULL "
            sQuery = sQuery & "             THEN "
            sQuery = sQuery & "                ' Phone : ' || SUPPLIER.SUC_PHONE "
            sQuery = sQuery & "          END "
            sQuery = sQuery & "          || '   ' "
            sQuery = sQuery & "          || CASE "
            sQuery = sQuery & "                WHEN SUPPLIER.SUC_FAX IS NOT NULL "
            sQuery = sQuery & "                THEN "
            sQuery = sQuery & "                   ' Fax : ' || SUPPLIER.SUC_FAX "
            sQuery = sQuery & "             END "
            sQuery = sQuery & "          || '   ' "
            sQuery = sQuery & "          || CASE "
            sQuery = sQuery & "                WHEN SUPPLIER.SUC_MOBILE IS NOT NULL "
            sQuery = sQuery & "                THEN "
            sQuery = sQuery & "                   ' Mobile : ' || SUPPLIER.SUC_MOBILE "
            sQuery = sQuery & "             END) "
            sQuery = sQuery & "            contact, "
            ' The scalar subquery repeats the OUC_DESC already joined through OUTLET and adds the
            ' 'Outlet : ' label used for sorting.
            sQuery = sQuery & "         'Outlet : ' "
            sQuery = sQuery & "         || (SELECT OUC_DESC "
            sQuery = sQuery & "               FROM outlet "
            sQuery = sQuery & "              WHERE ou_code = indentmast.ou_code) "
            sQuery = sQuery & "            outlet_desc "
            sQuery = sQuery & "    FROM ORDERPREP, "
            sQuery = sQuery & "         MEDDESC, "
            sQuery = sQuery & "         SUPPLIER, "
            sQuery = sQuery & "         indentmast,outlet "
            sQuery = sQuery & "   WHERE     orderprep.it_code = meddesc.it_code "
            ' These joins are inner, so an order line whose INC_SLNO has no INDENTMAST row, or
            ' whose indent outlet is missing, is not printed.
            sQuery = sQuery & "         AND indentmast.INC_SLNO = ORDERPREP.INC_SLNO "
            sQuery = sQuery & "         AND SUPPLIER.SU_CODE = ORDERPREP.SU_CODE "
            sQuery = sQuery & "         and outlet.ou_code= indentmast.ou_code "
            sQuery = sQuery & "         AND orderprep.su_code = ? "
            sQuery = sQuery & "         AND orderprep.st_code = ? "
            ' The supplier code is bound first and the store code second, matching the order of
            ' the two "?" markers; the ORDER BY appended later holds no marker.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(suCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("?", If(scounter, String.Empty))

            sQuery = sQuery & "ORDER BY outlet_desc, meddesc.itc_desc ASC "

            _OleDbCommand.CommandText = sQuery
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

End Class
