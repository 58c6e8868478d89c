' Supplies the lookups used to build purchase orders: the store's purchase settings, items a
' supplier can replenish, item details for ordering, a supplier's currency, and manufacturer and
' delivery pick-lists. Each method uses the class's shared _sqlCon and _OleDbCommand in the same
' order: it opens the connection, clears the parameters, builds SQL with ? placeholders, adds the
' values, loads the reader into a new DataTable and returns it. OleDb binds ? placeholders by
' position, so the AddWithValue calls must follow the order of the ? marks in the text; the names
' passed are not used for binding. On failure the exception is logged through
' _appSetting.SaveTextToFile and Nothing is returned, and the Finally block disposes the shared
' command and connection either way.
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreLayer.ClinicalMasters
Imports Cylaza.Sysatro.CAS.CoreLayer.OT
Imports Cylaza.Sysatro.CAS.CoreLayer.Laboratory
Imports Cylaza.Sysatro.CAS.CoreLayer.Billing
Imports Cylaza.Sysatro.CAS.CoreLayer.Admission
Imports Cylaza.Sysatro.CAS.CoreLayer.Reports
Imports Cylaza.Sysatro.CAS.CoreLayer.Pharmacy
Imports Cylaza.Sysatro.CAS.CoreLayer.Initialize

Partial Public Class PharmacyStoreDAL

#Region "Purchase Order"
    ''' <summary>
    ''' Returns the purchase settings row in pstparam for store StCode and hospital MhCode, with
    ''' nulls replaced by defaults. Examples are 2 decimal places for GRN quantity and net rounding,
    ''' and 90 for PSN_PURISSDAYS. MHC_GST is read from MULTIHOSPITAL.
    ''' </summary>
    Public Function GetPurchaseOrderParameters(ByVal StCode As Object, ByVal MhCode As Object) As DataTable
        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = "select PSC_MS_POGEN,nvl(PSN_GRNQTYDECIMAL,2) PSN_GRNQTYDECIMAL,nvl(PSN_GRN_NETROUND,2) PSN_GRN_NETROUND,"
            _SqlQuery = _SqlQuery & " nvl(psc_cess,0) psc_cess,nvl(PSN_PURCHTAXMRPWISE,'N') PSN_PURCHTAXMRPWISE,nvl(psc_pogeneration,'N') psc_pogeneration,"
            _SqlQuery = _SqlQuery & " nvl(psn_povaliditydays,0) psn_povaliditydays,nvl(psn_poexpday,0) psn_poexpday,nvl(PSN_QUOTMANUFWISE,'N') PSN_QUOTMANUFWISE,nvl(PSN_PURISSDAYS,90) PSN_PURISSDAYS ,nvl(PSC_SUPP_ITEM,'N') PSC_SUPP_ITEM, (SELECT NVL(MHC_GST,'N')"
            ' This subquery's placeholder comes first in the text, so it is bound to the session's
            ' HoCode value, not to MhCode; MhCode filters pstparam.
            _SqlQuery = _SqlQuery & "  FROM MULTIHOSPITAL WHERE MH_CODE=?) MHC_GST,nvl(pstparam.PSC_PO_APPROVAL,'N') PSC_PO_APPROVAL,nvl(pstparam.PSC_PAYMENTTERMMANDAT,'N') PSC_PAYMENTTERMMANDAT,nvl(pstparam.psc_statecess,'N') psc_statecess "
            _SqlQuery = _SqlQuery & " from pstparam where st_code=? and pstparam.PSC_MHCODE =?"
            ' The order matters: session HoCode, then StCode, then MhCode, matching the three ?
            ' marks in text order.
            _OleDbCommand.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _OleDbCommand.Parameters.AddWithValue("@StCode", StCode.ToString.Trim)
            _OleDbCommand.Parameters.AddWithValue("@MhCode", MhCode.ToString.Trim)
            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing means failure; an empty table means no settings row exists for that store
            ' and hospital.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active items stocked in store StCode that are linked to the supplier in ITEMSUPPLIER
    ''' and whose quantity on hand is below a positive minimum level. Each row carries a suggested
    ''' reorder quantity, and rows are ordered by description.
    ''' </summary>
    Public Function GetSupplierWiseItems(ByVal StCode As String, ByVal SuplierCode As String) As DataTable

        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = "   SELECT MEDDESC.ITC_DESC, "
            _SqlQuery = _SqlQuery & "         MEDDESC.IT_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_ALIAS, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MF_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MG_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MC_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.GE_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.UN_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_PACK, "
            _SqlQuery = _SqlQuery & "         MEDDESC.TX_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_STRIP, "
            ' The suggested quantity is the stored reorder quantity when it is non-zero; otherwise
            ' it is the minimum level minus the quantity on hand. For example, a minimum of 50
            ' with 20 on hand gives 30.
            _SqlQuery = _SqlQuery & "         DECODE (NVL (PSTMEDDETL.ITN_REORDERQTY, 0), "
            _SqlQuery = _SqlQuery & "                 0, (NVL (pstmeddetl.itn_reminlvl, 0) - pstmeddetl.itn_qoh), "
            _SqlQuery = _SqlQuery & "                 PSTMEDDETL.ITN_REORDERQTY) "
            _SqlQuery = _SqlQuery & "            PSTMEDDETL_ITN_REORDERQTY, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_QOH, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_REMINLVL, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_REMEDLVL, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_REMAXLVL, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_LPRATE, "
            _SqlQuery = _SqlQuery & "         meddesc.mc_code, "
            _SqlQuery = _SqlQuery & "         NVL (itc_purtype, 'B') itc_purtype, "
            ' MCN_CESSPER comes from the item's category and defaults to 0.
            _SqlQuery = _SqlQuery & "         NVL (itc_fretype, 'B') itc_fretype,(select nvl(MCN_CESSPER,0) from medcategory where medcategory.mc_code=meddesc.mc_code) MCN_CESSPER,Meddesc.Itn_Margin,Meddesc.Itn_Mrp "
            _SqlQuery = _SqlQuery & "    FROM MEDDESC, PSTMEDDETL "
            _SqlQuery = _SqlQuery & "   WHERE     (PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE) "
            _SqlQuery = _SqlQuery & "         AND (    (MEDDESC.IT_CODE IN (SELECT IT_CODE "
            _SqlQuery = _SqlQuery & "                                         FROM ITEMSUPPLIER "
            _SqlQuery = _SqlQuery & "                                        WHERE SU_CODE = ?)) "
            _SqlQuery = _SqlQuery & "              AND (PSTMEDDETL.ITN_QOH < NVL (PSTMEDDETL.ITN_REMINLVL, 0)) "
            _SqlQuery = _SqlQuery & "              AND PSTMEDDETL.st_code =?) "
            ' Items with no minimum level, or a minimum of 0, are excluded even when their stock
            ' is low.
            _SqlQuery = _SqlQuery & "         AND NVL (PSTMEDDETL.ITN_REMINLVL, 0) > 0 "
            _SqlQuery = _SqlQuery & "         AND meddesc.itc_status = 'Y' "
            _SqlQuery = _SqlQuery & "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            _SqlQuery = _SqlQuery & "                                   FROM medstore "
            _SqlQuery = _SqlQuery & "                                  WHERE medstore.st_code = ?) "
            _SqlQuery = _SqlQuery & "   ORDER BY MEDDESC.ITC_DESC ASC "
            ' Bound in text order: the supplier code, then the store code twice, once for
            ' PSTMEDDETL and once for the medstore subquery.
            _OleDbCommand.Parameters.AddWithValue("@SuplierCode", SuplierCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("@StCode", StCode.Trim)
            _OleDbCommand.Parameters.AddWithValue("@StoreCode", StCode.Trim())

            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same selection as GetSupplierWiseItems, and also returns ITN_ORIGINALMRP. The
    ''' candidate items are those whose manufacturer is linked to the supplier in SUPDETL.
    ''' </summary>
    Public Function GetManufacturerWiseItems(ByVal StCode As String, ByVal SuplierCode As String) As DataTable

        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = " SELECT MEDDESC.ITC_DESC, "
            _SqlQuery = _SqlQuery & "         MEDDESC.IT_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_ALIAS, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MF_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MG_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MC_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.GE_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.UN_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_PACK, "
            _SqlQuery = _SqlQuery & "         MEDDESC.TX_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_STRIP, "
            _SqlQuery = _SqlQuery & "         DECODE (NVL (PSTMEDDETL.ITN_REORDERQTY, 0), "
            _SqlQuery = _SqlQuery & "                 0, (NVL (pstmeddetl.itn_reminlvl, 0) - pstmeddetl.itn_qoh), "
            _SqlQuery = _SqlQuery & "                 PSTMEDDETL.ITN_REORDERQTY) "
            _SqlQuery = _SqlQuery & "            PSTMEDDETL_ITN_REORDERQTY, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_QOH, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_REMINLVL, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_REMEDLVL, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_REMAXLVL, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_LPRATE, "
            _SqlQuery = _SqlQuery & "         meddesc.mc_code, "
            _SqlQuery = _SqlQuery & "         NVL (itc_purtype, 'B') itc_purtype, "
            _SqlQuery = _SqlQuery & "         NVL (itc_fretype, 'B') itc_fretype, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_ORIGINALMRP,(select nvl(MCN_CESSPER,0) from medcategory where medcategory.mc_code=meddesc.mc_code) MCN_CESSPER,Meddesc.Itn_Margin,Meddesc.Itn_Mrp "
            _SqlQuery = _SqlQuery & "    FROM MEDDESC, PSTMEDDETL "
            _SqlQuery = _SqlQuery & "   WHERE     (PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE) "
            _SqlQuery = _SqlQuery & "         AND (    (MEDDESC.MF_CODE IN (SELECT SUPDETL.MF_CODE "
            _SqlQuery = _SqlQuery & "                                         FROM SUPDETL "
            _SqlQuery = _SqlQuery & "                                        WHERE SU_CODE = ?)) "
            ' There is no positive-minimum check here, so an item with no minimum level compares
            ' its quantity on hand with 0 and appears only when stock is negative.
            _SqlQuery = _SqlQuery & "              AND (PSTMEDDETL.ITN_QOH < NVL (PSTMEDDETL.ITN_REMINLVL, 0)) "
            _SqlQuery = _SqlQuery & "              AND PSTMEDDETL.st_code = ?) "
            _SqlQuery = _SqlQuery & "         AND meddesc.itc_status = 'Y' "
            _SqlQuery = _SqlQuery & "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            _SqlQuery = _SqlQuery & "                                   FROM medstore "
            _SqlQuery = _SqlQuery & "                                  WHERE medstore.st_code = ?) "
            _SqlQuery = _SqlQuery & "   ORDER BY MEDDESC.ITC_DESC ASC "
            ' Positional order: supplier code, then the store code for PSTMEDDETL, then the store
            ' code for medstore.
            _OleDbCommand.Parameters.AddWithValue("@SuplierCode", SuplierCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("@StCode", StCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("@StoreCode", StCode.Trim())

            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 100 active, stockable items of store StCode with tax, category, unit and store
    ''' stock, ordered by description. The raw SQL in _filter can narrow the list.
    ''' </summary>
    Public Function GetPurchaseOrderMedicineDetails(ByVal StCode As String, ByVal _filter As String) As DataTable
        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = " SELECT MEDDESC.ITC_DESC, "
            _SqlQuery = _SqlQuery & "         MEDDESC.IT_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_ALIAS, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_LPRATE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.TX_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_STRIP, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_PACK, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_SALTAX, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_MRPACK, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_MRP, "
            _SqlQuery = _SqlQuery & "         TAX.TXC_DESC, "
            _SqlQuery = _SqlQuery & "         TAX.TXN_PURPER, "
            _SqlQuery = _SqlQuery & "         TAX.TXN_SALPER, "
            _SqlQuery = _SqlQuery & "         MEDCATEGORY.MCC_STOCKABLE, "
            _SqlQuery = _SqlQuery & "         MEDCATEGORY.MCC_BATCHRQD, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_MRPTYPE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_PURTYPE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITC_FRETYPE, "
            _SqlQuery = _SqlQuery & "         MEDCATEGORY.MCC_ALIAS, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL.ITN_QOH, "
            _SqlQuery = _SqlQuery & "         MEDDESC.MC_CODE, "
            _SqlQuery = _SqlQuery & "         UOM.UNC_ALIAS, "
            _SqlQuery = _SqlQuery & "         MEDDESC.UN_CODE, "
            _SqlQuery = _SqlQuery & "         MEDDESC.ITN_ORIGINALMRP, "
            _SqlQuery = _SqlQuery & "         ITC_LPTAX "
            _SqlQuery = _SqlQuery & "    FROM MEDDESC, "
            _SqlQuery = _SqlQuery & "         PSTMEDDETL, "
            _SqlQuery = _SqlQuery & "         TAX, "
            _SqlQuery = _SqlQuery & "         MEDCATEGORY, "
            _SqlQuery = _SqlQuery & "         UOM "
            _SqlQuery = _SqlQuery & "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            _SqlQuery = _SqlQuery & "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            _SqlQuery = _SqlQuery & "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            ' The (+) outer joins make the store-stock row optional, so an item without a
            ' PSTMEDDETL row for this store still appears with a null ITN_QOH.
            _SqlQuery = _SqlQuery & "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+)) "
            _SqlQuery = _SqlQuery & "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            _SqlQuery = _SqlQuery & "         AND pstmeddetl.st_code(+) = ? "
            _SqlQuery = _SqlQuery & "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            _SqlQuery = _SqlQuery & "                                   FROM medstore "
            _SqlQuery = _SqlQuery & "                                  WHERE medstore.st_code = ?) "
            _OleDbCommand.Parameters.AddWithValue("@StCode", StCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("@StoreCode", StCode.Trim())
            ' _filter is appended straight after the last condition and before ORDER BY with no
            ' separator added, so it must start with its own AND and end with a space.
            If _filter.Trim.Length > 0 Then
                _SqlQuery = _SqlQuery & _filter
            End If
            _SqlQuery = _SqlQuery & "ORDER BY MEDDESC.ITC_DESC ASC "
            ' Wrapping the query after ORDER BY makes ROWNUM take the first 100 rows in
            ' description order. Filtering on ROWNUM inside the same query would cut the rows
            ' before sorting.
            _SqlQuery = "SELECT * FROM (" & _SqlQuery & ") WHERE ROWNUM <= 100"

            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the row for the supplier's currency (SUC_CURRENCY) with the supplier's name and the
    ''' currency's nationality; edit_rate starts as a copy of CR_RATE. A supplier without a
    ''' currency, or an unknown code, gives an empty table.
    ''' </summary>
    Public Function GetPurchaseOrderCurrencyDetails(ByVal SupCode As String) As DataTable
        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = " SELECT cr_code, "
            _SqlQuery = _SqlQuery & "       cr_name, "
            _SqlQuery = _SqlQuery & "       ns_code, "
            _SqlQuery = _SqlQuery & "       CR_RATE, "
            _SqlQuery = _SqlQuery & "       cr_rate edit_rate, "
            _SqlQuery = _SqlQuery & "       (SELECT SUPPLIER.SUC_NAME "
            _SqlQuery = _SqlQuery & "          FROM supplier "
            _SqlQuery = _SqlQuery & "         WHERE su_code = ?) "
            _SqlQuery = _SqlQuery & "          SUC_NAME, "
            _SqlQuery = _SqlQuery & "       (SELECT NCC_NATION "
            _SqlQuery = _SqlQuery & "          FROM NATIONALITY "
            _SqlQuery = _SqlQuery & "         WHERE NATIONALITY.nc_code = CURRANCYMAST.NS_CODE) "
            _SqlQuery = _SqlQuery & "          NCC_NATION "
            _SqlQuery = _SqlQuery & "  FROM CURRANCYMAST "
            _SqlQuery = _SqlQuery & " WHERE cr_code = (SELECT suc_currency "
            _SqlQuery = _SqlQuery & "                    FROM supplier "
            _SqlQuery = _SqlQuery & "                   WHERE su_code = ?) "
            ' SupCode is bound twice because the text has two ? marks: first for the name
            ' subquery, then for the currency lookup.
            _OleDbCommand.Parameters.AddWithValue("@SupCode", SupCode.Trim())
            _OleDbCommand.Parameters.AddWithValue("@SupCurrencyCode", SupCode.Trim())

            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active manufacturers ordered by description. When Word is given, only those
    ''' whose upper-cased description contains it are returned.
    ''' </summary>
    Public Function GetManufacturer(ByVal Word As String) As DataTable
        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = "  SELECT MEDMANUF.MFC_DESC,MEDMANUF.MF_CODE "
            _SqlQuery = _SqlQuery & "          FROM medmanuf "
            _SqlQuery = _SqlQuery & "         WHERE MEDMANUF.MFC_STATUS='Y' "

            If Word.Trim.Length > 0 Then
                _SqlQuery = _SqlQuery & " and upper(MFC_DESC) like ? "
                ' The parameter is added only together with its placeholder, so the text and the
                ' parameters stay in step. For example, Word ' abc ' searches for %ABC%.
                _OleDbCommand.Parameters.AddWithValue("@Word", "%" & Word.Trim.ToUpper & "%")
            End If

            _SqlQuery = _SqlQuery & "  order by MEDMANUF.MFC_DESC asc "
            ' ROWNUM is applied after ordering, so the 50 rows returned are the first
            ' alphabetically.
            _SqlQuery = "SELECT * FROM (" & _SqlQuery & ") WHERE ROWNUM <= 50"
            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active delivery descriptions, optionally only those containing Word,
    ''' ignoring case. A null POC_STATUS counts as inactive.
    ''' </summary>
    Public Function GetDelivery(ByVal Word As String) As DataTable
        Dim _SqlQuery As String = ""
        Dim _dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            _SqlQuery = " SELECT  PODELIVERYHEAD.POC_DESCRIPTION      "
            _SqlQuery = _SqlQuery & "        FROM PODELIVERYHEAD     "
            _SqlQuery = _SqlQuery & "WHERE NVL(POC_STATUS,'N')='Y'  "
            If Word.Trim.Length > 0 Then
                _SqlQuery = _SqlQuery & " and upper(POC_DESCRIPTION) like ? "
                _OleDbCommand.Parameters.AddWithValue("@Word", "%" & Word.Trim.ToUpper & "%")
            End If
            ' ORDER BY 1 sorts by the only selected column, POC_DESCRIPTION, before the outer
            ' ROWNUM limit takes the first 50.
            _SqlQuery = _SqlQuery & "ORDER BY 1 "
            _SqlQuery = "SELECT * FROM (" & _SqlQuery & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = _SqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(_OleDbDataReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region
End Class
