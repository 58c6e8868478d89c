' Saves the laundry module's documents and opening stock, and keeps the stock tables in step,
' using Oracle-style SQL over OLE DB. The three uniform and dress-making saves turn each item into
' an ordered value array and hand it to SaveLaundryDocument. That method writes the header and
' lines in one transaction. The issue/receipt save and the opening-stock save run their own
' transactions and change stock through MoveLaundryStock and AddLiveStock. Those two methods
' update a row or insert one, using the caller's command, so they join the caller's transaction.
' Reads go through LaundryQueryTable. On failure they log through LogLaundryError and return
' Nothing. The hospital code comes from the session "HoCode" unless a caller passes one.
Partial Public Class LaundryDAL

    ''' <summary>
    ''' Saves an issue/receipt document (LL_ISSUERECEIPTHDR/DTL, the rows HeaderSearchResultDATA and
    ''' DtlsSearchResultDATA read back) and moves the stock: an issue ("I") takes the items from the
    ''' laundry's live stock (LL_ITEMLIVESTOCK) into the department's or outlet's stock
    ''' (LL_DEPTOUTLETSTOCK), a receipt moves them back. "goForAdd" numbers a new document;
    ''' "goForEdit" undoes the document's earlier lines before writing the new ones. One
    ''' transaction; False after a logged failure.
    ''' </summary>
    Public Function InsertLLissueReceipt(ByVal _LLissueReceiptDto As Cylaza.Sysatro.CAS.Core.LLissueReceiptDto, Optional ByVal AddorEdit As String = "goForAdd") As Boolean
        Dim appset As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim OraTrans As OleDb.OleDbTransaction = Nothing
        ' Appending "" turns a missing session value (Nothing) into an empty string instead of
        ' raising an error.
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Try
            With _LLissueReceiptDto
                ' Only "D" counts as a department; any other value, including empty, is treated as
                ' the outlet side.
                Dim bDept As Boolean = .WhetherDEPTorNS & "" = "D"
                ' For the outlet side a nursing station code wins when present, otherwise the
                ' outlet code; either one is stored in IRC_OU_CODE below.
                Dim sPlace As String = IIf(bDept, .DepartmentCode, IIf(.NursingStationCode & "" <> "", .NursingStationCode, .OutletCode)) & ""
                ' The comparison is trimmed and case-insensitive; any other text, including the
                ' default, takes the add path.
                Dim bEdit As Boolean = String.Compare(AddorEdit.Trim, "goForEdit", True) = 0
                objConnection.ConnectionString = appset.GetConnectionString
                objConnection.Open()
                objCommand.Connection = objConnection
                OraTrans = objConnection.BeginTransaction
                objCommand.Transaction = OraTrans
                If Not bEdit Then
                    ' An exclusive table lock lasts until commit or rollback, so a second add that
                    ' is running waits here and cannot insert a header between this one's number
                    ' draw and its insert.
                    OPBillDAL.OpBillSql(objCommand, "LOCK TABLE LL_ISSUERECEIPTHDR IN EXCLUSIVE MODE").ExecuteNonQuery()
                    ' Val turns the returned text into a number. A caller's ReferenceNo of 0 means
                    ' "none", so the new serial is used in its place.
                    .SerialNo = Val(NextDocNo(5))
                    If .ReferenceNo = 0 Then .ReferenceNo = .SerialNo
                End If
                If bEdit Then
                    Dim oOld As New DataTable
                    ' Issued and received quantities are summed because the insert below always
                    ' writes 0 in the column the line does not use. So the sum is the line's one
                    ' quantity.
                    Using oReader As OleDb.OleDbDataReader = OPBillDAL.OpBillSql(objCommand, "select D.IRC_ITEMCODE, D.IRC_TRANSTYPE, NVL(D.IRN_ISSUED_QTY,0) + NVL(D.IRN_RECEIVED_QTY,0) QTY, H.IRC_TYPE, H.IRC_DP_CODE, H.IRC_OU_CODE " &
                                                                         "from LL_ISSUERECEIPTDTL D, LL_ISSUERECEIPTHDR H where D.IRN_SERIAL = H.IRN_SERIAL and H.IRN_SERIAL = ?", .SerialNo).ExecuteReader()
                        oOld.Load(oReader)
                    End Using
                    ' The reversal uses the header's stored type and place, not the new ones. For
                    ' example, an old issue of 5 to department A passes -5, which adds 5 back to
                    ' live stock and takes 5 from A, even if the edit moves the document
                    ' elsewhere.
                    For Each oRow As DataRow In oOld.Rows
                        ' Undoing an issue is a receipt of the same quantity, and the other way round.
                        MoveLaundryStock(objCommand, oRow("IRC_ITEMCODE") & "", IIf(oRow("IRC_TRANSTYPE") & "" = "I", -1, 1) * Val(oRow("QTY") & ""),
                                         oRow("IRC_TYPE") & "" = "D", IIf(oRow("IRC_TYPE") & "" = "D", oRow("IRC_DP_CODE"), oRow("IRC_OU_CODE")) & "", sHoCode)
                    Next
                    ' The old lines go only after their stock has been reversed; the new lines are
                    ' then inserted fresh.
                    OPBillDAL.OpBillSql(objCommand, "delete from LL_ISSUERECEIPTDTL where IRN_SERIAL = ?", .SerialNo).ExecuteNonQuery()
                    ' On edit the serial, IRN_REFNO and the entry date are kept; only the listed
                    ' header columns change. The column not used for the place is blanked.
                    OPBillDAL.OpBillSql(objCommand, "update LL_ISSUERECEIPTHDR set IRD_REFDATE = ?, IRC_TYPE = ?, IRC_DP_CODE = ?, IRC_OU_CODE = ?, IRC_REMARKS = ?, EM_CODE = ?, IRC_US_CODE = ? where IRN_SERIAL = ?",
                               .ReferenceDate, .WhetherDEPTorNS, IIf(bDept, sPlace, ""), IIf(bDept, "", sPlace), .Remarks, .HKemployee, .UserCode, .SerialNo).ExecuteNonQuery()
                Else
                    ' The entry date is the database's sysdate, and the document belongs to the
                    ' session hospital.
                    OPBillDAL.OpBillSql(objCommand, "insert into LL_ISSUERECEIPTHDR(IRN_SERIAL, IRN_REFNO, IRD_REFDATE, IRD_ENTDATE, IRC_TYPE, IRC_DP_CODE, IRC_OU_CODE, IRC_REMARKS, EM_CODE, IRC_US_CODE, MH_CODE) values(?,?,?,sysdate,?,?,?,?,?,?,?)",
                               .SerialNo, .ReferenceNo, .ReferenceDate, .WhetherDEPTorNS, IIf(bDept, sPlace, ""), IIf(bDept, "", sPlace), .Remarks, .HKemployee, .UserCode, sHoCode).ExecuteNonQuery()
                End If
                ' nLine is a 1-based position, used as the list serial only for items that bring
                ' no positive ItemListOrderSerial of their own.
                Dim nLine As Integer = 0
                For Each oItem As Cylaza.Sysatro.CAS.Core.LLissueReceiptITEMdto In .ItemList
                    nLine += 1
                    ' When the document's TransType is set it applies to every line. Otherwise
                    ' each line decides for itself: IssuedQty 0 with ReceivedQty 3 gives "R".
                    Dim sTrans As String = IIf(.TransType <> Nothing, CStr(.TransType), IIf(oItem.IssuedQty > 0, "I", "R"))
                    ' Only the quantity column matching sTrans is written; the other gets 0, which
                    ' the edit path relies on.
                    OPBillDAL.OpBillSql(objCommand, "insert into LL_ISSUERECEIPTDTL(IRN_SERIAL, IRN_LIST_SERIAL, IRC_ITEMCODE, IRN_ISSUED_QTY, IRN_RECEIVED_QTY, IRC_TRANSTYPE, IRC_REMARKS, IRC_DAMAGED, IRC_DMAPPROVED, IRC_DMAPPROVEDBY, MH_CODE) " &
                               "values(?,?,?,?,?,?,?,?,?,?,?)",
                               .SerialNo, IIf(oItem.ItemListOrderSerial > 0, oItem.ItemListOrderSerial, nLine), oItem.ItemCode, IIf(sTrans = "I", oItem.IssuedQty, 0), IIf(sTrans = "I", 0, oItem.ReceivedQty),
                               sTrans, oItem.ItemRemarks, CStr(oItem.DamageMark), CStr(oItem.IsApproved), oItem.ApprovedBy, sHoCode).ExecuteNonQuery()
                    ' An issue of 4 passes +4: live stock falls by 4 and the place gains 4. A
                    ' receipt of 3 passes -3: live stock rises by 3 and the place loses 3.
                    MoveLaundryStock(objCommand, oItem.ItemCode, IIf(sTrans = "I", oItem.IssuedQty, -oItem.ReceivedQty), bDept, sPlace, sHoCode)
                Next
            End With
            ' Commit comes only after every line and stock move has run, so a failure on any line
            ' leaves no header, lines or stock change behind.
            OraTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            ' OraTrans is still Nothing if opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If OraTrans IsNot Nothing Then OraTrans.Rollback()
            ' Logging reads HttpContext.Current.Request, so this path needs a live web request.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally runs after both returns, so the command and connection are always released.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a uniform collection-for-washing document (LL_UNIFORM_CW_HDR/DTL) as
    ''' SearchGridUniformCollectionWashing and the detail search read it.
    ''' </summary>
    Public Function InsertLLuniformCollectionWashing(ByVal _Main As Cylaza.Sysatro.CAS.Core.LLuniformCollectionWashingDtoMain, ByVal currentaction As String) As Boolean
        Dim oRows As New List(Of Object())
        Dim bEdit As Boolean = String.Compare(currentaction.Trim, "goForEdit", True) = 0
        ' A new serial is drawn only for an add that has none yet; an edit keeps the serial it was
        ' given.
        If Not bEdit AndAlso _Main.SerialNo = 0 Then _Main.SerialNo = Val(NextDocNoUnfrmCollectionWashing(5))
        ' The reference defaults to the serial on both add and edit whenever the caller left it 0.
        If _Main.ReferenceNo = 0 Then _Main.ReferenceNo = _Main.SerialNo
        For Each oItem As Cylaza.Sysatro.CAS.Core.LLuniformCollectionWashingDtoDTL In _Main.ItemList
            ' The array's order must match the detail column list passed below. The first value is
            ' the 1-based line number built from the list's current count.
            oRows.Add(New Object() {oRows.Count + 1, oItem.Department, oItem.Employee, oItem.Item, oItem.Received_QTY, oItem.Returned_QTY})
        Next
        Return SaveLaundryDocument(bEdit, "LL_UNIFORM_CW_HDR", "UCWN_SERIAL", _Main.SerialNo, New String() {"UCWN_REFNO", "UCWD_REFDATE", "UCWC_US_CODE", "UCWC_REMARKS"},
                                   New Object() {_Main.ReferenceNo, _Main.ReferenceDate, _Main.User, _Main.Remarks}, "UCWD_ENTDATE",
                                   "LL_UNIFORM_CW_DTL", New String() {"UCWN_LIST_SERIAL", "UCWC_DP_CODE", "UCWC_US_CODE", "UCWC_ITEM_CODE", "UCWN_ITEM_RECEIVED_QTY", "UCWN_ITEM_RETURNED_QTY"}, oRows)
    End Function

    ''' <summary>
    ''' Saves a dress making request to a tailor (LL_DressMakingRequestHDR/DTL) as
    ''' SearchGridDressMakingRequestTailor and the detail search read it.
    ''' </summary>
    Public Function InsertLLdressMakingRequestTailor(ByVal _Hdr As Cylaza.Sysatro.CAS.Core.LLdressMakingTailorRequestDtoHDR, ByVal currentaction As String) As Boolean
        Dim oRows As New List(Of Object())
        Dim bEdit As Boolean = String.Compare(currentaction.Trim, "goForEdit", True) = 0
        ' Same numbering rule as the collection-washing save, with this document's own number
        ' source.
        If Not bEdit AndAlso _Hdr.SerialNo = 0 Then _Hdr.SerialNo = Val(NextDocNoDressMakingRequestTailor(5))
        If _Hdr.ReferenceNo = 0 Then _Hdr.ReferenceNo = _Hdr.SerialNo
        For Each oItem As Cylaza.Sysatro.CAS.Core.LLdressMakingTailorRequestDtoDTL In _Hdr.ItemList
            ' RequestedQty is passed through Val, so an empty value becomes 0. A line with no
            ' tailor takes the header's tailor.
            oRows.Add(New Object() {oRows.Count + 1, oItem.Item, Val(oItem.RequestedQty & ""), IIf(oItem.Tailor & "" = "", _Hdr.Tailor, oItem.Tailor), oItem.DRN_REQPERITEM, oItem.DRN_TOTREQUIREMENT})
        Next
        Return SaveLaundryDocument(bEdit, "LL_DressMakingRequestHDR", "DMRN_SERIAL", _Hdr.SerialNo, New String() {"DMRN_REFNO", "DMRD_REFDATE", "DMRC_US_CODE", "DMRC_TLR_CODE", "DMRC_REMARKS"},
                                   New Object() {_Hdr.ReferenceNo, _Hdr.ReferenceDate, _Hdr.User, _Hdr.Tailor, _Hdr.Remarks}, "DMRD_ENTDATE",
                                   "LL_DressMakingRequestDTL", New String() {"DMRN_LIST_SERIAL", "DMRC_ITEM_CODE", "DMRN_ITEM_RQSTD_QTY", "DMRC_TLR_CODE", "DRN_REQPERITEM", "DRN_TOTREQUIREMENT"}, oRows)
    End Function

    ''' <summary>
    ''' Saves a uniform issue to / return from a vendor (LL_UnifromIRVendorHDR/DTL) with the
    ''' washing and ironing rates and amounts, as SearchGridUnifromIRVendor reads them.
    ''' </summary>
    Public Function InsertLLuniformIssueReturnVendor(ByVal _Hdr As Cylaza.Sysatro.CAS.Core.LLuniformIssueReturnVendorDtoHDR, ByVal currentaction As String) As Boolean
        Dim oRows As New List(Of Object())
        Dim bEdit As Boolean = String.Compare(currentaction.Trim, "goForEdit", True) = 0
        If Not bEdit AndAlso _Hdr.SerialNo = 0 Then _Hdr.SerialNo = Val(NextDocNoUnfrmIssueReturn(5))
        If _Hdr.ReferenceNo = 0 Then _Hdr.ReferenceNo = _Hdr.SerialNo
        For Each oItem As Cylaza.Sysatro.CAS.Core.LLuniformIssueReturnVendorDtoDTL In _Hdr.ItemList
            ' A line with no vendor takes the header's vendor. The thirteen values line up
            ' one-to-one with the thirteen detail columns below.
            oRows.Add(New Object() {oRows.Count + 1, oItem.Item, oItem.IssuedQty, oItem.ReturnedQty, IIf(oItem.Vendor & "" = "", _Hdr.Vendor, oItem.Vendor), oItem.ForWash, oItem.ForIron,
                                    oItem.WashRate, oItem.IronRate, oItem.WashAmount, oItem.IronAmount, oItem.TotalAmount, oItem.TransType})
        Next
        Return SaveLaundryDocument(bEdit, "LL_UnifromIRVendorHDR", "UIRVN_SERIAL", _Hdr.SerialNo, New String() {"UIRVN_REFNO", "UIRVD_REFDATE", "UIRVC_US_CODE", "UIRVC_VENDOR_CODE", "UIRVC_REMARKS"},
                                   New Object() {_Hdr.ReferenceNo, _Hdr.ReferenceDate, _Hdr.User, _Hdr.Vendor, _Hdr.Remarks}, "UIRVD_ENTDATE",
                                   "LL_UnifromIRVendorDTL", New String() {"UIRVN_LIST_SERIAL", "UIRVC_ITEM_CODE", "UIRVN_ITEM_ISSUED_QTY", "UIRVN_ITEM_RQSTD_QTY", "UIRVC_VENDOR_CODE", "UIC_FORWASH",
                                   "UIC_FORIRON", "UIN_WASHRATE", "UIN_IRONRATE", "UIN_WASHAMOUNT", "UIN_IRONAMOUNT", "UIN_TOTALMOUNT", "UIC_TRANSTYPE"}, oRows)
    End Function

    ''' <summary>
    ''' The vendor's stock of each uniform item before FrmDate: issued to the vendor less returned.
    ''' </summary>
    Public Function GetVenderOpenStock(ByVal VenderCode As String, ByVal FrmDate As Date) As DataTable
        ' Passing the day before FrmDate as the end date makes the outer filter "before FrmDate".
        ' So OPENSTOCK and CLOSINGSTOCK are then equal, and the issued and returned columns are 0.
        ' For FrmDate the 10th, rows entered before the 10th count.
        Return GetVenderStock(VenderCode, FrmDate, FrmDate.AddDays(-1))
    End Function

    ''' <summary>
    ''' Per uniform item with the vendor: the stock before fdate (OPENSTOCK), issued and returned
    ''' from fdate to todate, and the stock at the end (CLOSINGSTOCK).
    ''' </summary>
    Public Function GetVenderStock(ByVal vendCode As String, ByVal fdate As Date, ByVal todate As Date) As DataTable
        ' Signed quantity: a line with no trans type counts as an issue and adds its issued
        ' quantity; any other type subtracts its returned (RQSTD) quantity. An issue of 10 and a
        ' return of 4 give 6.
        Const sQty As String = "DECODE(NVL(DTL.UIC_TRANSTYPE,'I'),'I',NVL(DTL.UIRVN_ITEM_ISSUED_QTY,0),-NVL(DTL.UIRVN_ITEM_RQSTD_QTY,0))"
        Try
            ' Values follow the order of the ? marks: fdate three times for the CASE columns, then
            ' vendor, hospital and the day after todate. Entry dates carry a time from sysdate, so
            ' "< todate + 1" takes in all of todate. CLOSINGSTOCK therefore equals OPENSTOCK +
            ' ISSUEDQTY - RETURNEDQTY. Cancelled headers are left out. The outer join keeps items
            ' missing from the item master, with a null name.
            Return LaundryQueryTable("SELECT DTL.UIRVC_ITEM_CODE ITEMCODE, ITEMS.ITEMNAME, SUM(CASE WHEN HDR.UIRVD_ENTDATE < ? THEN " & sQty & " ELSE 0 END) OPENSTOCK, " &
                                     "SUM(CASE WHEN HDR.UIRVD_ENTDATE >= ? AND NVL(DTL.UIC_TRANSTYPE,'I') = 'I' THEN NVL(DTL.UIRVN_ITEM_ISSUED_QTY,0) ELSE 0 END) ISSUEDQTY, " &
                                     "SUM(CASE WHEN HDR.UIRVD_ENTDATE >= ? AND NVL(DTL.UIC_TRANSTYPE,'I') <> 'I' THEN NVL(DTL.UIRVN_ITEM_RQSTD_QTY,0) ELSE 0 END) RETURNEDQTY, SUM(" & sQty & ") CLOSINGSTOCK " &
                                     "FROM LL_UnifromIRVendorDTL DTL, LL_UnifromIRVendorHDR HDR, LL_ITEMMASTER ITEMS WHERE DTL.UIRVN_SERIAL = HDR.UIRVN_SERIAL AND ITEMS.ITEMCODE(+) = DTL.UIRVC_ITEM_CODE " &
                                     "AND NVL(HDR.UIRVC_CANCEL,'N') <> 'Y' AND DTL.UIRVC_VENDOR_CODE = ? AND HDR.MH_CODE = ? AND HDR.UIRVD_ENTDATE < ? GROUP BY DTL.UIRVC_ITEM_CODE, ITEMS.ITEMNAME ORDER BY ITEMS.ITEMNAME",
                                     fdate.Date, fdate.Date, fdate.Date, vendCode & "", System.Web.HttpContext.Current.Session("HoCode") & "", todate.Date.AddDays(1))
        Catch ex As Exception
            ' Callers get Nothing rather than an empty table on failure, so they must test for it.
            LogLaundryError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every active laundry item with its opening stock (LL_OPENINGSTOCK) and live stock for the
    ''' hospital; items without either show 0.
    ''' </summary>
    Public Function GetAllItemsForOpeningstock(ByVal HoCode As String) As DataTable
        Try
            ' The hospital tests sit inside the (+) outer joins, so an item with rows only for
            ' other hospitals still appears, with 0 quantities and a null LLD_DATE. The hospital
            ' code is bound twice, once per join.
            Return LaundryQueryTable("SELECT LL_ITEMMASTER.ITEMCODE, LL_ITEMMASTER.ITEMNAME, LL_ITEMMASTER.ITEM_TYPE, NVL(LL_OPENINGSTOCK.LLN_QTY,0) LLN_QTY, LL_OPENINGSTOCK.LLD_DATE, " &
                                     "NVL(LL_ITEMLIVESTOCK.LLN_STOCK,0) LLN_STOCK FROM LL_ITEMMASTER, LL_OPENINGSTOCK, LL_ITEMLIVESTOCK WHERE NVL(LL_ITEMMASTER.STATUS,'N') = 'Y' " &
                                     "AND LL_OPENINGSTOCK.ITEMCODE(+) = LL_ITEMMASTER.ITEMCODE AND LL_OPENINGSTOCK.MH_CODE(+) = ? " &
                                     "AND LL_ITEMLIVESTOCK.ITEMCODE(+) = LL_ITEMMASTER.ITEMCODE AND LL_ITEMLIVESTOCK.MH_CODE(+) = ? ORDER BY LL_ITEMMASTER.ITEMNAME",
                                     HoCode & "", HoCode & "")
        Catch ex As Exception
            LogLaundryError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores each item's opening stock (LL_OPENINGSTOCK, one row per item and hospital) and
    ''' moves its live stock by the change from the opening stock stored before. One transaction.
    ''' </summary>
    Public Function SaveLLOpeningStock(ByVal LLOpeningStockList As List(Of Cylaza.Sysatro.CAS.Core.LLOpeningstockDto)) As Boolean
        Dim appset As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim OraTrans As OleDb.OleDbTransaction = Nothing
        Try
            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            OraTrans = objConnection.BeginTransaction
            objCommand.Transaction = OraTrans
            For Each oItem As Cylaza.Sysatro.CAS.Core.LLOpeningstockDto In LLOpeningStockList
                ' Each item may name its own hospital; an empty one falls back to the session
                ' hospital.
                Dim sHoCode As String = IIf(oItem.HoCode & "" = "", System.Web.HttpContext.Current.Session("HoCode") & "", oItem.HoCode)
                ' The quantity stored before is read before it is deleted. SUM with NVL gives 0
                ' when there is no row and totals any duplicate rows.
                Dim nOld As Double = Val(OPBillDAL.OpBillSql(objCommand, "select NVL(SUM(LLN_QTY),0) from LL_OPENINGSTOCK where ITEMCODE = ? and MH_CODE = ?", oItem.ItemCode, sHoCode).ExecuteScalar() & "")
                ' Deleting and then inserting keeps one row per item and hospital, whether or not
                ' a row existed.
                OPBillDAL.OpBillSql(objCommand, "delete from LL_OPENINGSTOCK where ITEMCODE = ? and MH_CODE = ?", oItem.ItemCode, sHoCode).ExecuteNonQuery()
                ' An unset LldDate is stored as today.
                OPBillDAL.OpBillSql(objCommand, "insert into LL_OPENINGSTOCK(ITEMCODE, LLD_DATE, LLN_QTY, US_CODE, LLD_EDITDATE, MH_CODE) values(?,?,?,?,sysdate,?)",
                           oItem.ItemCode, IIf(oItem.LldDate = Nothing, Date.Today, oItem.LldDate), oItem.LlnQty, oItem.UserCode, sHoCode).ExecuteNonQuery()
                ' Only the change reaches live stock. An old 20 and new 25 add 5; a new 15
                ' subtracts 5; a first save adds the whole quantity; saving the same value again
                ' adds 0.
                AddLiveStock(objCommand, oItem.ItemCode, oItem.LlnQty - nOld, sHoCode)
            Next
            OraTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            If OraTrans IsNot Nothing Then OraTrans.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Active outlets of the session hospital, by code, description/alias words and type.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal OutletCode As String = "", Optional ByVal sfilter As String = "", Optional ByVal otype As String = "") As DataTable
        Dim sSql As String = "SELECT OU_CODE, OUC_DESC, OUC_ALIAS, OUC_TYPE FROM OUTLET WHERE OUC_STATUS = 'Y' AND OUC_MHCODE = ? "
        ' The value list starts with the hospital, so each filter below appends its values in the
        ' same order as its ? marks.
        Dim oValues As New List(Of Object)(New Object() {System.Web.HttpContext.Current.Session("HoCode") & ""})
        Try
            ' In a single-line If, the statements after the colon are also conditional, so the SQL
            ' text and its value are added together or not at all.
            If OutletCode <> "" Then sSql &= "AND OU_CODE = ? " : oValues.Add(OutletCode)
            If otype <> "" Then sSql &= "AND OUC_TYPE = ? " : oValues.Add(otype)
            ' The search is case-insensitive containment: "lin" becomes "%LIN%", bound twice for
            ' the description and alias marks.
            If sfilter <> "" Then sSql &= "AND (UPPER(OUC_DESC) LIKE ? OR UPPER(OUC_ALIAS) LIKE ?) " : oValues.AddRange(New Object() {"%" & sfilter.ToUpper & "%", "%" & sfilter.ToUpper & "%"})
            Return LaundryQueryTable(sSql & "ORDER BY OUC_DESC", oValues.ToArray())
        Catch ex As Exception
            LogLaundryError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves the laundry's department/outlet mapping (LL_DEPTOUTLETMAPPING, read back by
    ''' GetSavedOutlets): removed saved rows are deleted, new rows inserted, with DOC_TYPE D, N, T
    ''' or O for the department, nursing station, theatre and other lists. LaundryOutlet becomes the
    ''' hospital's default laundry outlet (MHC_DEFLDOUCODE). One transaction.
    ''' </summary>
    Public Function SaveOutletMapping(ByVal LLDeptOutletmappingDto As Cylaza.Sysatro.CAS.Core.LaundryOutletMappingDTO, Optional ByVal LaundryOutlet As String = "", Optional ByVal LaundryHsptl As String = "") As Boolean
        Dim appset As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim OraTrans As OleDb.OleDbTransaction = Nothing
        ' An explicit hospital overrides the session one for both the default outlet and every
        ' mapping row.
        Dim sHoCode As String = IIf(LaundryHsptl = "", System.Web.HttpContext.Current.Session("HoCode") & "", LaundryHsptl)
        Try
            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            OraTrans = objConnection.BeginTransaction
            objCommand.Transaction = OraTrans
            ' An empty LaundryOutlet leaves the hospital's default laundry outlet unchanged.
            If LaundryOutlet <> "" Then
                OPBillDAL.OpBillSql(objCommand, "update MULTIHOSPITAL set MHC_DEFLDOUCODE = ? where MH_CODE = ?", LaundryOutlet, sHoCode).ExecuteNonQuery()
            End If
            With LLDeptOutletmappingDto
                ' Each pair holds the DOC_TYPE letter and the list it applies to; the four lists
                ' are handled in the order D, N, T, O.
                For Each oList As Object() In New Object()() {New Object() {"D", .LstDeptDto}, New Object() {"N", .LstNsDto}, New Object() {"T", .LstTheatDto}, New Object() {"O", .LstOtherDto}}
                    For Each oItem As Cylaza.Sysatro.CAS.Core.LaundryOutletMappingDTO In CType(oList(1), List(Of Cylaza.Sysatro.CAS.Core.LaundryOutletMappingDTO))
                        ' An item's own Type, when set, overrides its list's letter.
                        Dim sType As String = IIf(oItem.Type & "" = "", oList(0), oItem.Type)
                        ' Removed rows are only deleted. Saved rows are deleted and then inserted
                        ' again, so they are not duplicated. New rows are only inserted. NVL on
                        ' both sides lets a stored null code match a null value.
                        If oItem.Removed Or oItem.Saved Then
                            OPBillDAL.OpBillSql(objCommand, "delete from LL_DEPTOUTLETMAPPING where NVL(DP_CODE,' ') = NVL(?,' ') and NVL(OU_CODE,' ') = NVL(?,' ') and DOC_TYPE = ? and MH_CODE = ?",
                                       oItem.DpCode, oItem.OuCode, sType, sHoCode).ExecuteNonQuery()
                        End If
                        If Not oItem.Removed Then
                            OPBillDAL.OpBillSql(objCommand, "insert into LL_DEPTOUTLETMAPPING(DP_CODE, OU_CODE, DOC_TYPE, MH_CODE) values(?,?,?,?)", oItem.DpCode, oItem.OuCode, sType, sHoCode).ExecuteNonQuery()
                        End If
                    Next
                Next
            End With
            OraTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            If OraTrans IsNot Nothing Then OraTrans.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes a laundry document in one transaction: a new header (serial, its columns, entry date
    ''' now and the session hospital) or, when editing, the header's columns updated and its lines
    ''' deleted; then the lines, each numbered under the serial. False after a logged failure.
    ''' </summary>
    Private Function SaveLaundryDocument(ByVal bEdit As Boolean, ByVal sHdrTable As String, ByVal sSerialCol As String, ByVal nSerial As Double, ByVal aHdrCols() As String, ByVal aHdrVals() As Object,
                                         ByVal sEntDateCol As String, ByVal sDtlTable As String, ByVal aDtlCols() As String, ByVal oDtlRows As List(Of Object())) As Boolean
        Dim appset As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim OraTrans As OleDb.OleDbTransaction = Nothing
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Try
            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            OraTrans = objConnection.BeginTransaction
            objCommand.Transaction = OraTrans
            If bEdit Then
                ' Joining with " = ?, " and ending with " = ?" gives, for columns X and Y, "set X
                ' = ?, Y = ? where SERIAL = ?". The values are the header values in column order,
                ' then the serial. The entry date and MH_CODE are not touched on edit.
                OPBillDAL.OpBillSql(objCommand, "update " & sHdrTable & " set " & String.Join(" = ?, ", aHdrCols) & " = ? where " & sSerialCol & " = ?", aHdrVals.Concat(New Object() {nSerial}).ToArray()).ExecuteNonQuery()
                ' The detail table must use the same serial column name as the header table.
                OPBillDAL.OpBillSql(objCommand, "delete from " & sDtlTable & " where " & sSerialCol & " = ?", nSerial).ExecuteNonQuery()
            Else
                ' For four header columns this builds "values(?, ?, ?, ?, ?, sysdate, ?)", bound
                ' to the serial, the four header values and the hospital. aHdrVals must match
                ' aHdrCols in length and order.
                OPBillDAL.OpBillSql(objCommand, "insert into " & sHdrTable & "(" & sSerialCol & ", " & String.Join(", ", aHdrCols) & ", " & sEntDateCol & ", MH_CODE) values(?, " &
                           String.Join(", ", Enumerable.Repeat("?", aHdrCols.Length)) & ", sysdate, ?)", New Object() {nSerial}.Concat(aHdrVals).Concat(New Object() {sHoCode}).ToArray()).ExecuteNonQuery()
            End If
            For Each oRow As Object() In oDtlRows
                ' Each row is bound as serial, then its own values, then hospital. A row with six
                ' values needs six detail columns, giving eight ? marks in all.
                OPBillDAL.OpBillSql(objCommand, "insert into " & sDtlTable & "(" & sSerialCol & ", " & String.Join(", ", aDtlCols) & ", MH_CODE) values(?, " & String.Join(", ", Enumerable.Repeat("?", aDtlCols.Length)) & ", ?)",
                           New Object() {nSerial}.Concat(oRow).Concat(New Object() {sHoCode}).ToArray()).ExecuteNonQuery()
            Next
            OraTrans.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            If OraTrans IsNot Nothing Then OraTrans.Rollback()
            ' The log names the header table in place of the method name, so failures from the
            ' three callers can be told apart.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & sHdrTable & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves nQty of an item from the laundry's live stock to the department's (bDept) or outlet's
    ''' stock; a negative quantity moves it back.
    ''' </summary>
    Private Sub MoveLaundryStock(ByVal oCmd As OleDb.OleDbCommand, ByVal sItem As String, ByVal nQty As Double, ByVal bDept As Boolean, ByVal sPlace As String, ByVal sHoCode As String)
        ' Live stock moves by the opposite amount, so the total across the two tables stays the
        ' same.
        AddLiveStock(oCmd, sItem, -nQty, sHoCode)
        Dim sCol As String = IIf(bDept, "DP_CODE", "OU_CODE")
        ' If no row was updated, the item has no stock row at this place yet, so one is inserted
        ' with nQty as its stock. On a receipt that row starts negative.
        If OPBillDAL.OpBillSql(oCmd, "update LL_DEPTOUTLETSTOCK set STOCKQTY = NVL(STOCKQTY,0) + ? where " & sCol & " = ? and MH_CODE = ? and ITEMCODE = ?", nQty, sPlace, sHoCode, sItem).ExecuteNonQuery() = 0 Then
            OPBillDAL.OpBillSql(oCmd, "insert into LL_DEPTOUTLETSTOCK(ITEMCODE, MH_CODE, " & sCol & ", STOCKQTY) values(?,?,?,?)", sItem, sHoCode, sPlace, nQty).ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Adds a signed quantity to an item's live stock for a hospital. It runs on the caller's
    ''' command, so it commits or rolls back with the caller's transaction.
    ''' </summary>
    Private Sub AddLiveStock(ByVal oCmd As OleDb.OleDbCommand, ByVal sItem As String, ByVal nQty As Double, ByVal sHoCode As String)
        ' Update first; if no row exists for the item and hospital, insert one holding nQty.
        If OPBillDAL.OpBillSql(oCmd, "update LL_ITEMLIVESTOCK set LLN_STOCK = NVL(LLN_STOCK,0) + ? where ITEMCODE = ? and MH_CODE = ?", nQty, sItem, sHoCode).ExecuteNonQuery() = 0 Then
            OPBillDAL.OpBillSql(oCmd, "insert into LL_ITEMLIVESTOCK(ITEMCODE, MH_CODE, LLN_STOCK) values(?,?,?)", sItem, sHoCode, nQty).ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Runs one query on its own connection, outside any transaction, and loads the whole result
    ''' into a table. Values bind to the ? marks in order. Callers may pass a single array, as
    ''' GetOutlets does, which VB takes as the whole ParamArray.
    ''' </summary>
    Private Function LaundryQueryTable(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
        Dim appset As New AppSettings
        Dim oTable As New DataTable
        ' The Using blocks close the reader and connection even when the query throws; the
        ' exception then reaches the caller's Catch.
        Using oConn As New OleDb.OleDbConnection, oCmd As New OleDb.OleDbCommand
            oConn.ConnectionString = appset.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            Using oReader As OleDb.OleDbDataReader = OPBillDAL.OpBillSql(oCmd, sSql, values).ExecuteReader()
                oTable.Load(oReader)
            End Using
        End Using
        Return oTable
    End Function

    ''' <summary>
    ''' Writes a log entry in the same format as the inline logging, naming the method passed in.
    ''' </summary>
    Private Sub LogLaundryError(ByVal ex As Exception, ByVal oMethod As System.Reflection.MethodBase)
        Dim appset As New AppSettings
        appset.SaveTextToFile("Method : " & oMethod.DeclaringType.Name & " : " & oMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & oMethod.DeclaringType.Name, ex, "", "")
    End Sub

End Class
