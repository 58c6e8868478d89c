' Extends the pharmacy store business class with purchase-order, re-order, dashboard, barcode,
' purchase-return, store-return and store-issue operations. Most methods create a new
' PharmacyStoreDAL for the single call, pass their arguments straight through and return the data
' layer's DataTable, string, flag or DTO unchanged. The re-order and ABC-class save methods go
' through PharmacyStore instead. Only two methods add logic of their own:
' GetPurchaseOrderDetailData reshapes stored order lines into a fixed-column table, and
' SavePurchaseReturn checks the header total against the line amounts before saving. These methods
' keep no fields of their own; the order-detail method reads the store and head-office codes from
' the web session.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Helper
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class PharmacyStoreBLL

#Region "Purchase Order"
    ''' <summary>
    ''' Builds a table with one row per purchase-order line that the data layer returns for PoSlno,
    ''' copying and renaming columns and filling in defaults. Type "A" marks every row as unsaved.
    ''' frmFollowup turns ordered quantities into quantities still outstanding. _frmPOScreen is only
    ''' passed on to the data layer query. If the order has no lines, the result has all its columns
    ''' but no rows.
    ''' </summary>
    Public Function GetPurchaseOrderDetailData(ByVal PoSlno As String, Optional ByVal Type As Char = "E", Optional ByVal _frmPOScreen As Boolean = False, Optional ByVal frmFollowup As Boolean = False) As DataTable
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim dtDetail1 As New DataTable
        Dim dtHosp As New DataTable
        Dim MhMrpTax As String
        Dim freeqty As Object
        ' Reads HttpContext.Current.Session, so this method only works inside a web request that
        ' has a session. The parameter row is read later through its PSN_PURCHTAXMRPWISE column.
        dtHosp = GetPurchaseOrderParameters(System.Web.HttpContext.Current.Session("StoreCounter"), System.Web.HttpContext.Current.Session("HoCode"))
        ' Columns added without a type default to String, so values copied into them are stored as
        ' text. Only the tax and GST columns below are typed Double.
        dt.Columns.Add("Sl")
        dt.Columns.Add("Saved")
        dt.Columns.Add("Removed")
        dt.Columns.Add("un_code")
        dt.Columns.Add("UNC_ALIAS")
        dt.Columns.Add("UNC_DESC")
        dt.Columns.Add("t_dlydate")
        dt.Columns.Add("pdn_exvalue")
        dt.Columns.Add("pdn_originalmrp")
        dt.Columns.Add("pdn_value")
        dt.Columns.Add("pdn_disamt")
        dt.Columns.Add("pdn_disper")
        dt.Columns.Add("TX_CODE")
        dt.Columns.Add("TXC_DESC")
        dt.Columns.Add("pdn_rate")
        dt.Columns.Add("pdn_free")
        dt.Columns.Add("ITC_FRETYPE")
        dt.Columns.Add("FreeType")
        dt.Columns.Add("pdn_qty")
        dt.Columns.Add("ITC_PURTYPE")
        dt.Columns.Add("qtyType")
        dt.Columns.Add("ITN_QOH")
        dt.Columns.Add("MC_CODE")
        dt.Columns.Add("MCC_ALIAS")
        dt.Columns.Add("ITC_ALIAS")
        dt.Columns.Add("it_code")
        dt.Columns.Add("MFC_DESC")
        dt.Columns.Add("ITC_DESC")
        dt.Columns.Add("TXC_FREEQTYTAX")
        dt.Columns.Add("txn_mrpper")
        dt.Columns.Add("txn_purper")
        dt.Columns.Add("taxAmount")
        ' taxAmount is typed Double so the tax stays numeric in the returned table.
        dt.Columns("taxAmount").DataType = GetType(Double)

        dt.Columns.Add("taxper")
        dt.Columns.Add("CeszAmount")
        dt.Columns.Add("ITN_STRIP")
        dt.Columns.Add("PDN_SPECIFICATION")
        dt.Columns.Add("POC_REMARK")
        dt.Columns.Add("QU_NO")
        dt.Columns.Add("IN_NO")
        dt.Columns.Add("PON_OTHRAMT")
        dt.Columns.Add("PO_NO")
        dt.Columns.Add("POC_SLNO")
        dt.Columns.Add("QUD_DATE")
        dt.Columns.Add("CGSTamount")
        ' The CGST and SGST amount, percent and ratio columns are all Double. A non-numeric source
        ' value here fails on assignment instead of being stored as text.
        dt.Columns("CGSTamount").DataType = GetType(Double)
        dt.Columns.Add("SGSTamount")
        dt.Columns("SGSTamount").DataType = GetType(Double)

        dt.Columns.Add("CGSTper")
        dt.Columns("CGSTper").DataType = GetType(Double)
        dt.Columns.Add("SGSTper")
        dt.Columns("SGSTper").DataType = GetType(Double)
        dt.Columns.Add("CGSTratio")
        dt.Columns("CGSTratio").DataType = GetType(Double)
        dt.Columns.Add("SGSTratio")
        dt.Columns("SGSTratio").DataType = GetType(Double)
        dt.Columns.Add("HSNcode")
        dt.Columns.Add("Amended")
        dt.Columns.Add("MCN_CESSPER")
        dt.Columns.Add("itn_margin")
        dt.Columns.Add("Itn_Mrp")
        ' The data layer supplies the raw line rows. Every column read from drow below must exist
        ' in its result, or the indexer throws ArgumentException.
        dtDetail1 = New PharmacyStoreDAL().GetPurchaseOrderDetailData(PoSlno, _frmPOScreen)
        ' Rows are added in the order the data layer returns them, and Sl is copied rather than
        ' renumbered.
        For Each drow As DataRow In dtDetail1.Rows
            dr = dt.NewRow()
            dr("Sl") = drow("Sl")
            ' Saved is 0 when Type is "A" and 1 for any other value, including the default "E".
            If Type = "A" Then
                dr("Saved") = 0
            Else
                dr("Saved") = 1
            End If
            ' Every row starts with Removed = 0, so no line is flagged as removed when first
            ' loaded.
            dr("Removed") = 0
            dr("un_code") = drow("un_code")
            dr("UNC_ALIAS") = drow("UNC_ALIAS")
            dr("UNC_DESC") = drow("UNC_DESC")
            ' Null quotation and indent numbers become empty strings, so callers get "" and never
            ' DBNull for QU_NO or IN_NO.
            If IsDBNull(drow("QU_NO")) Then
                dr("QU_NO") = ""
            Else
                dr("QU_NO") = drow("QU_NO")
            End If
            If IsDBNull(drow("in_no")) Then
                dr("IN_NO") = ""
            Else
                dr("IN_NO") = drow("in_no")
            End If
            If Not IsDBNull(drow("t_dlydate")) Then
                ' The date is written as text with a two-digit day, a two-digit month and a
                ' four-digit year, separated by slashes. InvariantCulture is used, so the
                ' separator does not change with server locale. A null date becomes "".
                dr("t_dlydate") = CDate(drow("t_dlydate")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Else
                dr("t_dlydate") = ""
            End If
            dr("pdn_exvalue") = drow("pdn_exvalue")
            dr("pdn_originalmrp") = drow("pdn_originalmrp")
            dr("pdn_value") = drow("pdn_value")
            dr("pdn_disamt") = drow("pdn_disamt")
            dr("pdn_disper") = drow("pdn_disper")
            dr("TX_CODE") = drow("TX_CODE")
            dr("TXC_DESC") = drow("TXC_DESC")
            dr("pdn_rate") = drow("pdn_rate")
            dr("ITC_FRETYPE") = drow("ITC_FRETYPE")
            dr("FreeType") = drow("FreeType")
            ' In follow-up mode the free and ordered quantities are reduced by the amounts already
            ' supplied. For example, pdn_qty 10 with pdn_supqty 4 gives 6, and pdn_free 2 with
            ' pdn_supfrqty 2 gives 0. Otherwise the ordered figures are copied as they are.
            If frmFollowup Then
                dr("pdn_free") = drow("pdn_free") - drow("pdn_supfrqty")
                dr("pdn_qty") = drow("pdn_qty") - drow("pdn_supqty")
            Else
                dr("pdn_free") = drow("pdn_free")
                dr("pdn_qty") = drow("pdn_qty")
            End If
            dr("ITC_PURTYPE") = drow("ITC_PURTYPE")
            dr("qtyType") = drow("qtyType")
            dr("ITN_QOH") = drow("ITN_QOH")
            dr("MC_CODE") = drow("MC_CODE")
            dr("MCC_ALIAS") = drow("MCC_ALIAS")
            dr("ITC_ALIAS") = drow("ITC_ALIAS")
            dr("it_code") = drow("it_code")
            dr("ITC_DESC") = drow("ITC_DESC")
            dr("TXC_FREEQTYTAX") = drow("TXC_FREEQTYTAX")
            dr("txn_mrpper") = drow("txn_mrpper")
            dr("txn_purper") = drow("txn_purper")

            dr("ITN_STRIP") = drow("ITN_STRIP")
            dr("POC_REMARK") = drow("POC_REMARK")
            dr("PDN_SPECIFICATION") = drow("PDN_SPECIFICATION")
            dr("PO_NO") = drow("PO_NO")
            dr("POC_SLNO") = drow("POC_SLNO")
            dr("QUD_DATE") = drow("QUD_DATE")
            ' The CGST columns first take the IGST amount and percent. The check below decides
            ' whether those are kept.
            dr("CGSTamount") = drow("PDN_IGSTAMT")
            dr("CGSTper") = drow("PDN_IGSTPER")
            ' IGST values are kept only when both the amount and the percent are above zero. For
            ' example, amount 18 and percent 18 are kept. Amount 0 with percent 18, or amount 18
            ' with percent 0, falls back to the stored CGST amount and percent.
            If Not Val(dr("CGSTamount")) > 0 OrElse Not Val(dr("CGSTper")) > 0 Then
                dr("CGSTamount") = drow("PDN_CGSTAMT")
                dr("CGSTper") = drow("PDN_CGSTPER")
            End If
            ' SGST is always taken from its own columns, whichever branch above supplied the CGST
            ' values.
            dr("SGSTamount") = drow("PDN_SGSTAMT")
            dr("SGSTper") = drow("PDN_SGSTPER")
            ' The ratio columns come from the item-level ITN_ CGST and SGST percentages, not from
            ' the order line's PDN_ values used for CGSTper and SGSTper.
            dr("CGSTratio") = drow("ITN_CGSTPER")
            dr("SGSTratio") = drow("ITN_SGSTPER")
            ' ToString turns a DBNull source into an empty string, so these three text columns
            ' never hold DBNull.
            dr("MCN_CESSPER") = drow("MCN_CESSPER").ToString()
            dr("itn_margin") = drow("itn_margin").ToString()
            ' The table column was added as "Itn_Mrp". DataColumnCollection falls back to a
            ' case-insensitive name match, so "itn_mrp" reaches the same column.
            dr("itn_mrp") = drow("itn_mrp").ToString()
            freeqty = drow("pdn_qty")
            If Not IsDBNull(drow("TXC_FREEQTYTAX")) AndAlso drow("TXC_FREEQTYTAX") = "Y" AndAlso Not IsDBNull(drow("pdn_free")) Then
                freeqty = freeqty + drow("pdn_free")
            End If
            MhMrpTax = "P"
            If dtHosp.Rows.Count > 0 Then
                If dtHosp.Rows(0).Item("PSN_PURCHTAXMRPWISE") = "Y" Then
                    MhMrpTax = "M"
                Else
                    MhMrpTax = "P"
                End If
            End If
            If MhMrpTax = "P" Then
                dr("taxAmount") = drow("PDN_TAXAMT")
            Else
                dr("taxAmount") = drow("PDN_TAXAMT")
            End If

            ' taxper and CeszAmount come from the PON_ header-level fields of the joined row, not
            ' from the PDN_ line fields used above.
            dr("taxper") = drow("pon_taxper")

            dr("CeszAmount") = drow("PON_CESS")
            ' "HSNCode" resolves to the "HSNcode" column by the same case-insensitive lookup.
            dr("HSNCode") = drow("HSNCode")
            dr("Amended") = drow("Amended")
            dt.Rows.Add(dr)
            ' AcceptChanges sets every row added so far to Unchanged. A caller that uses RowState
            ' or GetChanges therefore sees only edits made after this method returns.
            dt.AcceptChanges()

        Next
        Return dt
    End Function
    ''' <summary>
    ''' Returns the purchase-order parameter rows for a store and head-office code.
    ''' GetPurchaseOrderDetailData looks only at the first row's PSN_PURCHTAXMRPWISE value.
    ''' </summary>
    Public Function GetPurchaseOrderParameters(ByVal StCode As Object, ByVal MhCode As Object) As DataTable
        Return (New PharmacyStoreDAL().GetPurchaseOrderParameters(StCode, MhCode))
    End Function
    ''' <summary>
    ''' Forwards the store and supplier codes to the data layer and returns its item table.
    ''' </summary>
    Public Function GetSupplierWiseItems(ByVal StCode As String, ByVal SuplierCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetSupplierWiseItems(StCode, SuplierCode))
    End Function
    ''' <summary>
    ''' The second argument is passed to the data layer's manufacturer lookup under the name
    ''' SuplierCode, as it stands.
    ''' </summary>
    Public Function GetManufacturerWiseItems(ByVal StCode As String, ByVal SuplierCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetManufacturerWiseItems(StCode, SuplierCode))
    End Function
    Public Function GetPurchaseOrderMedicineDetails(ByVal StCode As String, ByVal _filter As String) As DataTable
        Return (New PharmacyStoreDAL().GetPurchaseOrderMedicineDetails(StCode, _filter))
    End Function
    Public Function GetPurchaseOrderCurrencyDetails(ByVal SupCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetPurchaseOrderCurrencyDetails(SupCode))
    End Function
    Public Function GetManufacturer(ByVal Word As String) As DataTable
        Return (New PharmacyStoreDAL().GetManufacturer(Word))
    End Function
    Public Function GetDelivery(ByVal Word As String) As DataTable
        Return (New PharmacyStoreDAL().GetDelivery(Word))
    End Function
    ''' <summary>
    ''' Returns the DTO that the data layer gives back after saving, which may differ from the
    ''' instance passed in.
    ''' </summary>
    Public Function SavePurchaseOrder(ByVal PODTO As PurchaseOrderMasterDTO) As PurchaseOrderMasterDTO
        Return (New PharmacyStoreDAL().SavePurchaseOrder(PODTO))
    End Function
    Public Function GetGroupStock(ByVal ItmCode As String, ByVal StCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetGroupStock(ItmCode, StCode))
    End Function
    Public Function GetPendingPurchase(ByVal ItmCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetPendingPurchase(ItmCode))
    End Function
    ''' <summary>
    ''' Returns the data layer's success flag for storing sInform against the order serial Slno.
    ''' </summary>
    Public Function SaveInformToSupplier(ByVal Slno As String, ByVal sInform As String) As Boolean
        Return (New PharmacyStoreDAL().SaveInformToSupplier(Slno, sInform))
    End Function
#End Region 'Purchase Order

#Region "Re-Order Updation"
    ''' <summary>
    ''' All nine arguments, including the day limits for the maximum, minimum and re-order levels,
    ''' pass through unchanged. FromDate and ToDate are strings here, while
    ''' GetItemsByAbcClassForUpdate takes Date values.
    ''' </summary>
    Public Function GetItemsByCategoryForReOrderUpdate(ByVal StoreCode As String, ByVal MedCat As String, ByVal FromDate As String, ByVal ToDate As String, MaxDay As Integer, MinDay As Integer, MaxReOrderDay As Integer, MedReOrderDay As Integer, MinReOrderDay As Integer) As DataTable
        Return (New PharmacyStoreDAL().GetItemsByCategoryForReOrderUpdate(StoreCode, MedCat, FromDate, ToDate, MaxDay, MinDay, MaxReOrderDay, MedReOrderDay, MinReOrderDay))
    End Function
    ''' <summary>
    ''' Takes only the store, category and date range, without the day limits used by
    ''' GetItemsByCategoryForReOrderUpdate.
    ''' </summary>
    Public Function GetItemsByCategoryForReOrderUpdateAsZero(ByVal StoreCode As String, ByVal MedCat As String, ByVal FromDate As String, ByVal ToDate As String) As DataTable
        Return (New PharmacyStoreDAL().GetItemsByCategoryForReOrderUpdateAsZero(StoreCode, MedCat, FromDate, ToDate))
    End Function
    Public Function GetReOrderParams(ByVal StoreCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetReOrderParams(StoreCode))
    End Function
    ''' <summary>
    ''' No return type is declared, so this function returns Object with whatever
    ''' PharmacyStore.SaveReOrderUpdation gives back.
    ''' </summary>
    Public Function SaveReOrderUpdation(ReOrderUpdationList As List(Of ReOrderUpdationStoreDTO), StoreCode As String)
        Return PharmacyStore.SaveReOrderUpdation(ReOrderUpdationList, StoreCode)
    End Function

    ''' <summary>
    ''' Returns Object for the same reason. The list is handed to
    ''' PharmacyStore.SaveReOrderUpdationAsZero as given.
    ''' </summary>
    Public Function SaveReOrderUpdationAsZero(ReOrderUpdationList As List(Of ReOrderUpdationStoreDTO), StoreCode As String)
        Return PharmacyStore.SaveReOrderUpdationAsZero(ReOrderUpdationList, StoreCode)
    End Function
    Public Function GetItemsByAbcClassForUpdate(ByVal StoreCode As String, ByVal MedCat As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Return (New PharmacyStoreDAL().GetItemsByAbcClassForUpdate(StoreCode, MedCat, FromDate, ToDate))
    End Function
    ''' <summary>
    ''' The ABC-class list uses the same ReOrderUpdationStoreDTO type as the re-order saves.
    ''' </summary>
    Public Function SaveAbcClassUpdation(AbcClassUpdationList As List(Of ReOrderUpdationStoreDTO), StoreCode As String)
        Return PharmacyStore.SaveAbcClassUpdation(AbcClassUpdationList, StoreCode)
    End Function
#End Region 'Re-Order Updation

    ''' <summary>
    ''' Same parameters as GetItemsByCategoryForReOrderUpdate, but forwarded to the data layer's
    ''' Sales variant.
    ''' </summary>
    Public Function GetItemsByCategoryForReOrderUpdateSales(ByVal StoreCode As String, ByVal MedCat As String, ByVal FromDate As String, ByVal ToDate As String, MaxDay As Integer, MinDay As Integer, MaxReOrderDay As Integer, MedReOrderDay As Integer, MinReOrderDay As Integer) As DataTable
        Return (New PharmacyStoreDAL().GetItemsByCategoryForReOrderUpdateSales(StoreCode, MedCat, FromDate, ToDate, MaxDay, MinDay, MaxReOrderDay, MedReOrderDay, MinReOrderDay))
    End Function
    ''' <summary>
    ''' Calls the same PharmacyStore.SaveReOrderUpdation as SaveReOrderUpdation, so sales-based and
    ''' plain re-order lists are saved by one routine.
    ''' </summary>
    Public Function SaveReOrderUpdationSales(ReOrderUpdationList As List(Of ReOrderUpdationStoreDTO), StoreCode As String)
        Return PharmacyStore.SaveReOrderUpdation(ReOrderUpdationList, StoreCode)
    End Function
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Return (New PharmacyStoreDAL().GetDashboardSettings(UserGrp, CModule))
    End Function
    ''' <summary>
    ''' The data-layer method is named GetgroupCodeForUser, with a lower-case g; VB name binding
    ''' ignores case.
    ''' </summary>
    Public Function GetGroupCodeForUser(ByVal UserCode As String, ByVal MhCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetgroupCodeForUser(UserCode, MhCode))
    End Function
    Public Function GetPurchaseAndIssueForDashboard(ByVal StoreCode As String, ByVal Type As String) As DataTable
        Return (New PharmacyStoreDAL().GetPurchaseAndIssueForDashboard(StoreCode, Type))
    End Function
    Public Function GetTop10ItemsAndSuppliersForDashboard(ByVal StoreCode As String, ByVal CompType As String, ByVal Type As String) As DataTable
        Return (New PharmacyStoreDAL().GetTop10ItemsAndSuppliersForDashboard(StoreCode, CompType, Type))
    End Function
    ''' <summary>
    ''' Days is an Integer passed straight through; any range check is left to the data layer.
    ''' </summary>
    Public Function GetPurchaseOrderForDashboard(ByVal StoreCode As String, ByVal OrderType As String, ByVal Days As Integer) As DataTable
        Return (New PharmacyStoreDAL().GetPurchaseOrderForDashboard(StoreCode, OrderType, Days))
    End Function
    Public Function GetAlertMessagesForDashboard(ByVal StoreCode As String, ByVal TabType As String) As DataTable
        Return (New PharmacyStoreDAL().GetAlertMessagesForDashboard(StoreCode, TabType))
    End Function

#Region "Barcode Generation"
    Public Function GetBarcodeWiseItemInfo(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetBarcodeWiseItemInfo(ItemCode, StoreCode))
    End Function
    ''' <summary>
    ''' Returns the data layer's BarcodeGeneratedStatus for the whole item list in one call.
    ''' </summary>
    Public Function UpdateBarcodes(ByVal ItemList As List(Of BarcodeItems)) As BarcodeGeneratedStatus
        Return (New PharmacyStoreDAL().UpdateBarcodes(ItemList))
    End Function
    ''' <summary>
    ''' Returns a string from the data layer. DeleteBarcodeData and GetReservedBarcodeDetails below
    ''' are keyed by a PrintCode string.
    ''' </summary>
    Public Function ReservePrintingItems(ByVal PrintingList As List(Of BarcodePrintingItems), ByVal UserCode As String) As String
        Return (New PharmacyStoreDAL().ReservePrintingItems(PrintingList, UserCode))
    End Function
    ''' <summary>
    ''' No return type is declared, so the data layer's result comes back as Object.
    ''' </summary>
    Public Function DeleteBarcodeData(ByVal PrintCode As String)
        Return (New PharmacyStoreDAL().DeleteBarcodeData(PrintCode))
    End Function
    Public Function GetReservedBarcodeDetails(ByVal PrintCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetReservedBarcodeDetails(PrintCode))
    End Function
#End Region 'Barcode Generation
    ''' <summary>
    ''' sFrom defaults to "" and is passed through unchanged.
    ''' </summary>
    Public Function GetBatchDetails(ByVal sWord As String, ByVal ItemCode As String, ByVal StoreCode As String, Optional ByVal sFrom As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetBatchDetails(sWord, ItemCode, StoreCode, sFrom))
    End Function
    ''' <summary>
    ''' Returns the data layer's Decimal rate for the item identified by document number, type, item
    ''' code and serial.
    ''' </summary>
    Public Function GetItemPrate(ByVal ITC_DOCNO As String, ByVal ITC_DECTYPE As String, ByVal IT_CODE As String, ByVal ITC_SLNO As String) As Decimal
        Return (New PharmacyStoreDAL().GetItemPrate(ITC_DOCNO, ITC_DECTYPE, IT_CODE, ITC_SLNO))
    End Function

#Region "Purchase Return "

    Public Function GetPurchaseRetNumber(ByVal StoreCode As String) As String
        Return (New PharmacyStoreDAL().GetPurchaseRetNumber(StoreCode))
    End Function
    Public Function SavePurchaseReturn(ByVal PurchaseReturnDto As PurchaseReturnDTO, Optional ByVal Mode As String = "") As Object
        Dim Itemsum As Decimal
        ' Declared as Decimal and converted to Double for the comparison below.
        Itemsum = 1D
        ' A return is rejected only when the header amount plus tax exceeds the sum of the line
        ' Amount values by more than Itemsum. For example, 100 + 12 - 111.50 = 0.50 passes, but
        ' 100 + 12 - 110 = 2 throws. Lines that add up to more than the header are not rejected by
        ' this check. With no lines the sum is 0, so any header total above 1 throws. A Nothing
        ' detail list makes Sum throw ArgumentNullException before the data layer is reached.
        If CDbl(PurchaseReturnDto.PrnAmount) + CDbl(PurchaseReturnDto.prnTax) - CDbl(PurchaseReturnDto.PurchaseRetDetl.Sum(Function(r) r.Amount)) > CDbl(Itemsum) Then
            ' A plain Exception is thrown, so callers can only tell this case apart by its message
            ' text.
            Throw New Exception("Mismatch between Total amount and itemwise amount")

        End If
        ' Reached only when the total check passes. Mode defaults to "" and is forwarded
        ' unchanged.
        Return (New PharmacyStoreDAL().SavePurchaseReturn(PurchaseReturnDto, Mode))
    End Function

    Public Function GetSupplierListofItem(ByVal ItemCode As String, ByVal BatchCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetSupplierListofItem(ItemCode, BatchCode))
    End Function

#End Region 'Purchase Return

#Region "Purchase Info"
    ''' <summary>
    ''' The four optional filters default to "", and all of them reach the data layer even when
    ''' empty.
    ''' </summary>
    Public Function GetGRNList(ByVal StoreCode As String, ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal itcode As String = "", Optional ByVal pono As String = "", Optional ByVal sGrnNo As String = "", Optional ByVal sSuCode As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetGRNList(StoreCode, fromDate, toDate, itcode, pono, sGrnNo, sSuCode))
    End Function
    Public Function GetPurChaseOrderNo(ByVal StoreCode As String) As String
        Return (New PharmacyStoreDAL().GetPurChaseOrderNo(StoreCode))
    End Function
    ''' <summary>
    ''' Both level flags default to True, so a call with only the store code asks for minimum and
    ''' maximum levels together.
    ''' </summary>
    Public Function GetReorderList(ByVal St_Code As String, Optional ByVal MinLevel As Boolean = True, Optional ByVal MaxLevel As Boolean = True) As DataTable
        Return (New PharmacyStoreDAL().GetReorderList(St_Code, MinLevel, MaxLevel))
    End Function
    ''' <summary>
    ''' fromgrn defaults to False and Supplier to "", and both are passed through as given.
    ''' </summary>
    Public Function GetItemisedDetailsForGRN(ByVal StoreCode As String, ByVal SearchVal As String, ByVal SearchFor As String, Optional ByVal fromgrn As Boolean = False, Optional ByVal Supplier As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetItemisedDetailsForGRN(StoreCode, SearchVal, SearchFor, fromgrn, Supplier))
    End Function
    Public Function GetTaxes(ByVal SearchVal As String) As DataTable
        Return (New PharmacyStoreDAL().GetTaxes(SearchVal))
    End Function
#End Region 'Purchase Info

    ''' <summary>
    ''' Confirm and reject take the same nine arguments in the same order and each returns the data
    ''' layer's Boolean.
    ''' </summary>
    Public Function ConfirmPurchaseOrder(ByVal POSlno As String, ByVal Remark As String, ByVal POno As String, ByVal POname As String, ByVal POtype As String, ByVal POamt As String, ByVal POexp As String, ByVal POdate As Date, ByVal usercode As String) As Boolean
        Return (New PharmacyStoreDAL().ConfirmPurchaseOrder(POSlno, Remark, POno, POname, POtype, POamt, POexp, POdate, usercode))
    End Function
    Public Function RejectPurchaseOrder(ByVal POSlno As String, ByVal Remark As String, ByVal POno As String, ByVal POname As String, ByVal POtype As String, ByVal POamt As String, ByVal POexp As String, ByVal POdate As Date, ByVal usercode As String) As Boolean
        Return (New PharmacyStoreDAL().RejectPurchaseOrder(POSlno, Remark, POno, POname, POtype, POamt, POexp, POdate, usercode))
    End Function

    ''' <summary>
    ''' Unlike confirm and reject, cancel takes no Remark. Its free-text Reason comes last, after
    ''' usercode.
    ''' </summary>
    Public Function CancelPurchaseOrder(ByVal POSlno As String, ByVal POno As String, ByVal POname As String, ByVal POtype As String, ByVal POamt As String, ByVal POexp As String, ByVal POdate As Date, ByVal usercode As String, ByVal Reason As String) As Boolean
        Return (New PharmacyStoreDAL().CancelPurchaseOrder(POSlno, POno, POname, POtype, POamt, POexp, POdate, usercode, Reason))
    End Function

#Region "Store Return Entry"

    Public Function GetMedicineDetails(ByVal Word As String, ByVal stcode As String, ByVal OuCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetMedicineDetails(Word, stcode, OuCode))
    End Function
    Public Function GetMedicineBatchDetails(ByVal Word As String, ByVal OuCode As String, ByVal ItCode As String) As DataTable
        Return (New PharmacyStoreDAL().GetMedicineBatchDetails(Word, OuCode, ItCode))
    End Function
    Public Function GetStoreRetNumber(ByVal StCode As String) As String
        Return (New PharmacyStoreDAL().GetStoreRetNumber(StCode))
    End Function

    ''' <summary>
    ''' Type defaults to "" and the data layer's result is returned as Object.
    ''' </summary>
    Public Function SaveStoreReturn(ByVal StoreRetMastDto As StoreReturnMasterDTO, Optional ByVal Type As String = "") As Object
        Return (New PharmacyStoreDAL().SaveStoreReturn(StoreRetMastDto, Type))
    End Function
    ''' <summary>
    ''' The master and detail lookups for a temporary GRN are both keyed by the same GRCSLNO and
    ''' MHCODE pair.
    ''' </summary>
    Public Function GetTempGrnMastDetails(ByVal GRCSLNO As String, ByVal MHCODE As String) As DataTable
        Return (New PharmacyStoreDAL().GetTempGrnMastDetails(GRCSLNO, MHCODE))
    End Function
    Public Function GetTempGrnDatailDetails(ByVal GRCSLNO As String, ByVal MHCODE As String) As DataTable
        Return (New PharmacyStoreDAL().GetTempGrnDatailDetails(GRCSLNO, MHCODE))
    End Function
    Public Function GetPurchaseReturnList(ByVal StoreCode As String, ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal _ItCode As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetPurchaseReturnList(StoreCode, fromDate, toDate, _ItCode))
    End Function
    Public Function GetStoreReturnList(ByVal StoreCode As String, ByVal fromDate As Date, ByVal ToDate As Date, Optional ByVal itcode As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetStoreReturnList(StoreCode, fromDate, ToDate, itcode))
    End Function

#End Region 'Store Return Entry

#Region "Store Issue Cancel"

    ''' <summary>
    ''' The item filter defaults to "", and the date range uses DateTime values.
    ''' </summary>
    Public Function GetStoreIssueList(ByVal StCode As String, ByVal DateFrm As DateTime, ByVal DateTo As DateTime, Optional ByVal _ItCode As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetStoreIssueList(StCode, DateFrm, DateTo, _ItCode))
    End Function

    ''' <summary>
    ''' FromRequest and plain issue details take the same serial and optional store code but call
    ''' separate data-layer methods.
    ''' </summary>
    Public Function GetStoreIssueDetailsFromRequest(ByVal SicSlno As String, Optional ByVal ST_CODE As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetStoreIssueDetailsFromRequest(SicSlno, ST_CODE))
    End Function
    Public Function GetStoreIssueDetails(ByVal SicSlno As String, Optional ByVal ST_CODE As String = "") As DataTable
        Return (New PharmacyStoreDAL().GetStoreIssueDetails(SicSlno, ST_CODE))
    End Function
    ''' <summary>
    ''' reason defaults to "" and is forwarded as the last argument; the result is returned as
    ''' Object.
    ''' </summary>
    Public Function CancelIssuetoStore(ByVal SicSlno As String, ByVal StCode As String, ByVal SRNo As String, Optional ByVal reason As String = "") As Object
        Return (New PharmacyStoreDAL().CancelIssuetoStore(SicSlno, StCode, SRNo, reason))
    End Function

#End Region 'Store Issue Cancel

#Region "Purchase return from temp grn"
    ''' <summary>
    ''' Takes a single item number and returns the data layer's table for the temporary-GRN purchase
    ''' return.
    ''' </summary>
    Public Function GetItemDetailsFroTempgrn(ByVal ItNo As String) As DataTable
        Return (New PharmacyStoreDAL().GetItemDetailsFroTempgrn(ItNo))
    End Function
#End Region

End Class
