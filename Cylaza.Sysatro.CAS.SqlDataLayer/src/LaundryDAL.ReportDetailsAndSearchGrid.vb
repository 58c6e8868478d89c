' Builds Oracle queries for the laundry module's report detail grids, the issue/receipt search
' grid and the uniform item lookup, and returns their rows as DataTables. Each public function
' follows the same pattern: it opens its own OleDb connection from AppSettings, builds SQL text,
' loads the reader into a DataTable and disposes the command and connection in Finally. On any
' exception it writes the method name, message and current request URL to the AppSettings log and
' returns Nothing, so every caller must check for Nothing. Both the log call and SearchGridInfo
' read HttpContext.Current, so they need a live web request.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.CAS.Core
Imports System.Web
Imports System.Reflection
Partial Public Class LaundryDAL
#Region "Laundry Module"
#Region "Laundry Reports"


    ''' <summary>
    ''' Returns the detail rows for one document, or for every document, of the module chosen by
    ''' senderName. A serialno above zero picks one document's lines; zero or less lists lines
    ''' across documents. frmDate and toDate default to Nothing (DateTime.MinValue) and only narrow
    ''' the uniform request query when both are supplied. An unrecognised senderName leaves sSQL
    ''' empty, so ExecuteReader fails and the catch returns Nothing.
    ''' </summary>
    Public Function DtlsSearchResultDATA(ByVal serialno As Integer, _
                                     Optional ByVal senderName As String = "", _
                                     Optional ByVal frmDate As DateTime = Nothing, _
                                     Optional ByVal toDate As DateTime = Nothing) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim connection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim PayrolUser As String
        Try
            ' The payroll user text is concatenated directly in front of EMPLOYMAST and DEPTMAST
            ' with no separator added, so it must carry whatever prefix those table references
            ' need.
            PayrolUser = objAppSettings.GetPayrollUser()
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmd.Connection = connection
            Select Case senderName
                Case ""
                    ' Issue/receipt lines for one document: Quantity takes the issued quantity
                    ' when IRC_TRANSTYPE is 'I' and the received quantity otherwise, and Damage
                    ' falls back to 'N' when null. STOCK comes from the live stock row that
                    ' matches both the item and the document's MH_CODE.
                    sSQL = "Select LLS.LLN_STOCK STOCK,LLI.IRN_LIST_SERIAL SLno, LLI.IRC_ITEMCODE ""ItemCode"", LLM.ITEMNAME ItemName, CASE WHEN  LLI.IRC_TRANSTYPE = 'I' THEN  IRN_ISSUED_QTY  ELSE IRN_RECEIVED_QTY END Quantity,  LLI.IRC_REMARKS  ""Remarks"",NVL(LLI.IRC_DAMAGED,'N') Damage from LL_ISSUERECEIPTDTL LLI, LL_ITEMMASTER LLM,LL_ITEMLIVESTOCK LLS where LLM.ITEMCODE=LLI.IRC_ITEMCODE AND LLS.ITEMCODE=LLI.IRC_ITEMCODE AND LLS.MH_CODE=LLI.MH_CODE and IRN_SERIAL=" & serialno
                    sSQL += " order by IRN_LIST_SERIAL "

                Case "uniformRequestHRHOD"
                    If serialno > 0 Then
                        ' HRHODname joins the requester's employee name with the trimmed requester
                        ' type in square brackets. EditMode, SaveMode and RemoveMode are constant
                        ' columns (1, 1, 0) returned to the grid for this single-document view.
                        sSQL = "select URN_LIST_SERIAL SLno,LL_UNIFORMREQUESTHDR.URD_REFDATE, DTL.URC_DP_CODE DeptCode,  " & PayrolUser & _
                            "DEPTMAST.DPC_DESC DeptName,  " & PayrolUser & "EMPLOYMAST.EMC_NAME EmpName, DTL.URC_US_CODE EmpCode, DTL.URC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.URC_ITEM_QTY Qty,   " & _
                            "(select  nvl(" & PayrolUser & "EMPLOYMAST.EMC_NAME,'') from  " & PayrolUser & "EMPLOYMAST where  " & PayrolUser & "EMPLOYMAST.EM_CODE=LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY) || ' [' || trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) || ']' ""HRHODname"",trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) ""HRHODType"", LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY ""HRHODcode"",1 AS EditMode,1 AS SaveMode,0 AS RemoveMode  " & _
                            " from LL_UNIFORMREQUESTDTL DTL, LL_ITEMMASTER, LL_UNIFORMREQUESTHDR, " & PayrolUser & "EMPLOYMAST, " & PayrolUser & "DEPTMAST " & _
                            " where LL_UNIFORMREQUESTHDR.URN_SERIAL=DTL.URN_SERIAL and LL_ITEMMASTER.ITEMCODE=DTL.URC_ITEM_CODE  AND " & PayrolUser & "EMPLOYMAST.EM_CODE=DTL.URC_US_CODE  " & _
                            "  AND " & PayrolUser & "DEPTMAST.DP_CODE=DTL.URC_DP_CODE  AND LL_UNIFORMREQUESTHDR.URN_SERIAL=" & serialno
                        ' Both dates must differ from DateTime.MinValue. The from date is pinned
                        ' to 00:00:00 and the to date to 23:59:59, so the range covers both end
                        ' days completely; a single day is selected by passing the same date
                        ' twice.
                        If (frmDate <> Nothing And toDate <> Nothing) Then
                            ' InvariantCulture keeps the text in dd/MM/yyyy whatever the server
                            ' culture is, which the to_date mask expects.
                            sSQL &= " and (LL_UNIFORMREQUESTHDR.URD_REFDATE >= to_date('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                            sSQL &= " LL_UNIFORMREQUESTHDR.URD_REFDATE <= to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
                            ' Here the GROUP BY is only added when the date range is applied;
                            ' without dates the query goes straight to ORDER BY.
                            sSQL = sSQL + " group by   DTL.URN_SERIAL, LL_UNIFORMREQUESTHDR.URD_REFDATE,  DTL.URC_DP_CODE," & PayrolUser & "DEPTMAST.DPC_DESC,   " & PayrolUser & "EMPLOYMAST.EMC_NAME,  DTL.URC_US_CODE ,  DTL.URC_ITEM_CODE,  LL_ITEMMASTER.ITEMNAME,  DTL.URC_ITEM_QTY,   "
                            sSQL += "URN_LIST_SERIAL, LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY, LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE "
                        End If

                        sSQL += " order by URN_LIST_SERIAL "
                    Else
                        ' The all-requests listing numbers rows by request serial and outer-joins
                        ' LL_Uniform_Issue on employee, department and item, so requests with
                        ' nothing issued still appear with IssuedQty 0.
                        sSQL = "select row_number() over (order by DTL.URN_SERIAL) as Serial,DTL.URN_SERIAL SLno,LL_UNIFORMREQUESTHDR.URD_REFDATE, DTL.URC_DP_CODE DeptCode,  " & PayrolUser & _
                                "DEPTMAST.DPC_DESC DeptName,  " & PayrolUser & "EMPLOYMAST.EMC_NAME EmpName, DTL.URC_US_CODE EmpCode, DTL.URC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.URC_ITEM_QTY Qty, nvl(LL_Uniform_Issue.UIN_ISSUED_QTY,0) IssuedQty,   " & _
                                "(select  nvl(" & PayrolUser & "EMPLOYMAST.EMC_NAME,'') from  " & PayrolUser & "EMPLOYMAST where  " & PayrolUser & "EMPLOYMAST.EM_CODE=LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY) || ' [' || trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) || ']' ""HRHODname"",trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) ""HRHODType"" , LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY ""HRHODcode"",1 AS EditMode " & _
                                " from LL_UNIFORMREQUESTDTL DTL,  LL_ITEMMASTER, LL_UNIFORMREQUESTHDR, LL_Uniform_Issue, " & PayrolUser & "EMPLOYMAST, " & PayrolUser & "DEPTMAST where     " & PayrolUser & "EMPLOYMAST.EM_CODE=DTL.URC_US_CODE    AND " & PayrolUser & "DEPTMAST.DP_CODE=DTL.URC_DP_CODE  and LL_Uniform_Issue.UIC_EM_CODE(+)=DTL.URC_US_CODE and LL_Uniform_Issue.UIC_DP_CODE(+)=DTL.URC_DP_CODE and LL_Uniform_Issue.UIC_ITEM_CODE(+)=DTL.URC_ITEM_CODE and LL_UNIFORMREQUESTHDR.URN_SERIAL=DTL.URN_SERIAL and LL_ITEMMASTER.ITEMCODE=DTL.URC_ITEM_CODE "
                        If (frmDate <> Nothing And toDate <> Nothing) Then
                            sSQL &= " and (LL_UNIFORMREQUESTHDR.URD_REFDATE >= to_date('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                            sSQL &= " LL_UNIFORMREQUESTHDR.URD_REFDATE <= to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
                        End If
                        sSQL = sSQL + " group by   DTL.URN_SERIAL, LL_UNIFORMREQUESTHDR.URD_REFDATE,  DTL.URC_DP_CODE, " & PayrolUser & "  DEPTMAST.DPC_DESC,   " & PayrolUser & ""
                        sSQL += "EMPLOYMAST.EMC_NAME,  DTL.URC_US_CODE ,  DTL.URC_ITEM_CODE,  LL_ITEMMASTER.ITEMNAME,  DTL.URC_ITEM_QTY,   "
                        sSQL += "LL_Uniform_Issue.UIN_ISSUED_QTY, LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY, LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE "

                        ' Newest requests come first because the list is sorted by request serial
                        ' descending.
                        sSQL += " order by DTL.URN_SERIAL desc"
                    End If


                Case "uniformCollectionWashing"
                    If serialno > 0 Then
                        ' Collection/washing lines for one document. The (+) outer joins keep
                        ' detail rows even without a matching header or item, ReturnedQty defaults
                        ' to 0, and DeptName and EmpName are returned as empty string columns.
                        sSQL = "select row_number() over (order by DTL.UCWN_LIST_SERIAL) as Serial,DTL.UCWN_LIST_SERIAL SLno, DTL.UCWC_DP_CODE DeptCode, '' DeptName, '' EmpName, DTL.UCWC_US_CODE EmpCode, DTL.UCWC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.UCWN_ITEM_RECEIVED_QTY ReceivedQty, nvl(DTL.UCWN_ITEM_RETURNED_QTY ,0) ReturnedQty  from LL_UNIFORM_CW_DTL DTL, LL_ITEMMASTER, LL_UNIFORM_CW_HDR where LL_UNIFORM_CW_HDR.UCWN_SERIAL(+) = DTL.UCWN_SERIAL  and LL_ITEMMASTER.ITEMCODE(+)=DTL.UCWC_ITEM_CODE and DTL.UCWN_SERIAL=" & serialno
                        sSQL += " order by DTL.UCWN_LIST_SERIAL"
                    Else
                        ' Same columns as the single-document query, but with no serial condition,
                        ' so every collection/washing line is listed.
                        sSQL = "select row_number() over (order by DTL.UCWN_LIST_SERIAL) as Serial,DTL.UCWN_LIST_SERIAL SLno, DTL.UCWC_DP_CODE DeptCode, '' DeptName, '' EmpName, DTL.UCWC_US_CODE EmpCode, DTL.UCWC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.UCWN_ITEM_RECEIVED_QTY ReceivedQty, nvl(DTL.UCWN_ITEM_RETURNED_QTY ,0) ReturnedQty  from LL_UNIFORM_CW_DTL DTL, LL_ITEMMASTER, LL_UNIFORM_CW_HDR where LL_UNIFORM_CW_HDR.UCWN_SERIAL(+) = DTL.UCWN_SERIAL  and LL_ITEMMASTER.ITEMCODE(+)=DTL.UCWC_ITEM_CODE "
                        sSQL += " order by DTL.UCWN_LIST_SERIAL"
                    End If


                Case "DressMakingRequestTailorHDR"
                    If serialno > 0 Then
                        ' Dress-making lines with the tailor rate found by both item code and the
                        ' line's tailor code; a missing rate gives TailoringRate 0. Only this
                        ' single-document form also returns PrepQuantity and RowMaterialQty.
                        sSQL = "select row_number() over (order by DTL.DMRN_LIST_SERIAL) as Serial,DTL.DMRN_LIST_SERIAL SLno, DTL.DMRC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.DMRN_ITEM_RQSTD_QTY RequiredQty, nvl(TailorRate.NRATE,0) TailoringRate ,DTL.DRN_REQPERITEM PrepQuantity,   DTL.DRN_TOTREQUIREMENT RowMaterialQty from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS, LL_DressMakingRequestHDR  HDR where DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE and DTL.DMRN_SERIAL=" & serialno
                        sSQL += " order by DTL.DMRN_LIST_SERIAL"
                    Else
                        ' The listing form numbers rows by document serial and leaves out the
                        ' per-item preparation and raw-material columns.
                        sSQL = "select row_number() over (order by DTL.DMRN_SERIAL) as Serial,DTL.DMRN_SERIAL SLno, DTL.DMRC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.DMRN_ITEM_RQSTD_QTY RequiredQty, nvl(TailorRate.NRATE,0) TailoringRate  from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS, LL_DressMakingRequestHDR  HDR where DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE"
                        sSQL += " order by DTL.DMRN_SERIAL"
                    End If

                Case "UniformIssueReturnVendorHDR"
                    If serialno > 0 Then
                        ' In this query SLno is the running row number and Serial is the document
                        ' serial, the reverse of the other cases. Null FORIRON and FORWASH flags
                        ' read as 'N', and a null TRANSTYPE reads as 'I'.
                        sSQL = "   SELECT ROW_NUMBER () OVER (ORDER BY DTL.UIRVN_LIST_SERIAL) AS SLno,  "
                        sSQL &= "         DTL.UIRVN_SERIAL Serial,  "
                        sSQL &= "         DTL.UIRVC_ITEM_CODE ItemCode,  "
                        sSQL &= "         ITEMS.ITEMNAME ItemName,  "
                        sSQL &= "         DTL.UIRVN_ITEM_ISSUED_QTY IssuedQty,  "
                        sSQL &= "         DTL.UIRVN_ITEM_RQSTD_QTY ReturnedQty,  "
                        sSQL &= "         NVL(DTL.UIC_FORIRON,'N') FORIRON,  "
                        sSQL &= "         NVL(DTL.UIC_FORWASH,'N')  FORWASH,  "
                        sSQL &= "         DTL.UIN_IRONRATE  IroningRate,  "
                        sSQL &= "         DTL.UIN_IRONAMOUNT  IRONAMOUNT,  "
                        sSQL &= "         DTL.UIN_WASHRATE  WASHRATE,  "
                        sSQL &= "         DTL.UIN_WASHAMOUNT  WASHAMOUNT,  "
                        sSQL &= "         DTL.UIN_TOTALMOUNT TOTALMOUNT, "
                        sSQL &= "         NVL(DTL.UIC_TRANSTYPE,'I') TRANSTYPE  "
                        sSQL &= "    FROM LL_UnifromIRVendorDTL DTL,  "
                        sSQL &= "         LL_ITEMMASTER ITEMS,  "
                        sSQL &= "         LL_UnifromIRVendorHDR HDR  "
                        sSQL &= "   WHERE     DTL.UIRVN_SERIAL = HDR.UIRVN_SERIAL  "
                        sSQL &= "         AND ITEMS.ITEMCODE(+) = DTL.UIRVC_ITEM_CODE  "
                        sSQL &= "         AND DTL.UIRVN_SERIAL =  " & serialno
                        sSQL &= "         ORDER BY DTL.UIRVN_LIST_SERIAL  "

                    Else
                        ' The listing form takes IroningRate from LL_VENDORRATES by item and
                        ' vendor code (0 when missing) instead of the rate stored on the detail
                        ' line.
                        sSQL = "select row_number() over (order by DTL.UIRVN_SERIAL) as Serial,DTL.UIRVN_SERIAL SLno, DTL.UIRVC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.UIRVN_ITEM_ISSUED_QTY IssuedQty, nvl(VendorRate.PRESSING_RATE,0) IroningRate, DTL.UIRVN_ITEM_RQSTD_QTY ReturnedQty  from LL_UnifromIRVendorDTL DTL, LL_VENDORRATES VendorRate, LL_ITEMMASTER ITEMS, LL_UnifromIRVendorHDR  HDR where DTL.UIRVN_SERIAL=HDR.UIRVN_SERIAL and ITEMS.ITEMCODE(+)=DTL.UIRVC_ITEM_CODE and VENDORRATE.ITEMCODE(+)=DTL.UIRVC_ITEM_CODE and VENDORRATE.VENDORCODE(+)=DTL.UIRVC_VENDOR_CODE"
                        sSQL += " order by DTL.UIRVN_SERIAL"
                    End If

            End Select
            cmd.CommandText = sSQL
            ' DataTable.Load consumes the whole reader, and the Using block closes it before the
            ' connection is disposed in Finally.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns issue/receipt document headers for the search grid, filtered by the session's HoCode
    ''' and optionally by entry date range, a department or outlet name, and a document number.
    ''' RefDT and EntryDT act as the from and to bounds on IRD_ENTDATE.
    ''' </summary>
    Public Function SearchGridInfo(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal DEPTNS As String, ByVal nameDEPTNS As String, ByVal docno As Integer) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim connection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim PayrolUser As String
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmd.Connection = connection

            PayrolUser = objAppSettings.GetPayrollUser()
            sSQL = "  SELECT DISTINCT  "
            ' EMC_NAME comes from a correlated lookup in EMPMASTER on the header's EM_CODE.
            sSQL &= "       HDR.IRN_SERIAL DOCNO,  HDR.EM_CODE, (select EMC_NAME  from EMPMASTER where EM_CODE=HDR.EM_CODE) EMC_NAME,"
            sSQL &= "       HDR.IRN_SERIAL,  "
            sSQL &= "       CASE WHEN HDR.IRC_TYPE ='D' THEN 'DEPARTMENT' "
            sSQL &= "       WHEN HDR.IRC_TYPE ='N' THEN  'NURSING STATION' "
            sSQL &= "       WHEN HDR.IRC_TYPE ='T' THEN  'THEATRE' "
            sSQL &= "       ELSE 'OTHER OUTLETS' "
            sSQL &= "       END AS IRCTYPE, "
            ' A header of type 'D' shows the department description; every other type shows the
            ' outlet description.
            sSQL &= "       DECODE (HDR.IRC_TYPE, 'D', D.DPC_DESC, O.OUC_DESC) IRCTYPENAME,  "
            ' Totals are summed over the document's detail rows in subqueries, so the DISTINCT
            ' below still yields one row per header.
            sSQL &= "       (SELECT SUM (IRN_ISSUED_QTY)  "
            sSQL &= "          FROM LL_ISSUERECEIPTDTL  "
            sSQL &= "         WHERE IRN_SERIAL = HDR.IRN_SERIAL)  "
            sSQL &= "          TOTALISSUEDITEMS,  "
            sSQL &= "       (SELECT SUM (IRN_RECEIVED_QTY)  "
            sSQL &= "          FROM LL_ISSUERECEIPTDTL  "
            sSQL &= "         WHERE IRN_SERIAL = HDR.IRN_SERIAL)  "
            sSQL &= "          TOTALRECEIVEDITEMS,  "
            sSQL &= "       HDR.IRD_REFDATE REFERENCEDATE,  "
            sSQL &= "       HDR.IRD_ENTDATE ENTRYDATE , "
            sSQL &= "  (SELECT DTL.IRC_TRANSTYPE   "
            sSQL &= "          FROM LL_ISSUERECEIPTDTL   "
            sSQL &= "         WHERE IRN_SERIAL = HDR.IRN_SERIAL GROUP BY IRC_TRANSTYPE)   "
            sSQL &= "          TRANSTYPE "
            sSQL &= "  FROM LL_ISSUERECEIPTHDR HDR,  "
            sSQL &= "       LL_ISSUERECEIPTDTL DTL,  "
            sSQL &= "        " & PayrolUser & "DEPTMAST  D,  "
            sSQL &= "       LL_DEPTOUTLETMAPPING  DPO, "
            sSQL &= "       OUTLET O "
            sSQL &= " WHERE     HDR.IRN_SERIAL = DTL.IRN_SERIAL  "
            sSQL &= "       AND HDR.IRC_DP_CODE = D.DP_CODE(+)  "
            sSQL &= "       AND HDR.IRC_OU_CODE = O.OU_CODE(+) "
            ' OleDb binds '?' placeholders by position, not by name, so parameters must be added
            ' in the order the placeholders appear: HoCode first, then the name pattern. The
            ' document number is concatenated as text and does not affect that order.
            sSQL &= "       AND HDR.MH_CODE = ?"
            ' Convert.ToString turns a missing session value into an empty string instead of
            ' throwing.
            cmd.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            If (RefDT <> Nothing And EntryDT <> Nothing) Then
                Dim sFromDt As Date = RefDT
                Dim sToDt As Date = EntryDT
                sSQL &= " and (HDR.IRD_ENTDATE >= to_date('" & sFromDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                sSQL &= " HDR.IRD_ENTDATE <= to_date('" & sToDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
            End If
            If nameDEPTNS <> "" Then
                ' DEPTNS "D" matches against department descriptions; any other value matches
                ' outlet descriptions.
                If DEPTNS.ToString.ToUpper.Trim = "D" Then
                    sSQL &= " AND Upper(initcap(D.DPC_DESC)) like ?"
                Else
                    sSQL &= " AND "
                    sSQL &= "UPPER(INITCAP(O.OUC_DESC)) LIKE ?"
                End If
                ' The pattern wraps the upper-cased name in '%', so it matches anywhere in the
                ' description, for example "card" becomes %CARD%.
                cmd.Parameters.AddWithValue("@DeptName", "%" & nameDEPTNS.ToUpper & "%")
            End If
            If docno > 0 Then
                sSQL &= " AND "
                sSQL &= "HDR.IRN_SERIAL = " & docno
            End If
            ' The DISTINCT query is wrapped so the ORDER BY runs on its result, giving the newest
            ' document numbers first.
            sSQL = "select * from (" & sSQL & ") ORDER BY  IRN_SERIAL DESC"
            cmd.CommandText = sSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Dim column As DataColumn
            ' Columns loaded from a reader can come back read-only or length-limited from the
            ' schema, so this opens them up before the loop below overwrites IRCtypeName.
            For Each column In dt.Columns
                column.ReadOnly = False
                If column.ColumnName.Trim.ToUpper = "IRCtypeName".ToString.ToUpper.Trim Then
                    column.MaxLength = 5000
                End If
            Next
            For index = 0 To dt.Rows.Count - 1
                ' Rows whose IRCtype equals "Department" get IRCtypeName replaced by
                ' GetDeptNameVIAdeptCode, called with the current trimmed value.
                If dt.Rows(index)("IRCtype") = "Department" Then
                    Dim DeptName As String = GetDeptNameVIAdeptCode(dt.Rows(index)("IRCtypeName").ToString().Trim)
                    dt.Rows(index)("IRCtypeName") = DeptName
                End If
            Next
            If DEPTNS.ToString.ToUpper.Trim = "D" Then
                If nameDEPTNS <> "" Then
                    dt.CaseSensitive = False
                    ' This repeats the name filter on the replaced department names, ignoring
                    ' case. If no row matches, CopyToDataTable throws, and the catch returns
                    ' Nothing instead of an empty table.
                    dt = dt.Select("IRCtypeName like '%" & nameDEPTNS.ToUpper & "%'").CopyToDataTable
                End If
            End If
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active (Status 'Y') items of ITEM_TYPE 1, sorted by name, optionally limited to names
    ''' starting with sfilter.
    ''' </summary>
    Public Function GetUniforms(Optional ByVal sfilter As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim connection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            cmd.Connection = connection

            ' RPAD sets each item code to four characters, padding on the right with '0' and
            ' cutting longer codes, so 'A1' is returned as 'A100'.
            sSQL = "Select RPAD(IM.ITEMCODE,4, '0') ITEMCODE, IM.ITEMNAME ITEMNAME from LL_ITEMMASTER IM where IM.Status='Y'"

            If sfilter.Length > 0 Then
                sSQL = sSQL & " and IM.ITEM_TYPE=1 and  upper(IM.ITEMNAME) like ? order by IM.ITEMNAME"
                ' The filter is a case-insensitive prefix match: "shi" becomes SHI% and is
                ' compared with the upper-cased item name.
                cmd.Parameters.AddWithValue("@ItemName", sfilter.ToUpper & "%")
            Else
                sSQL = sSQL & " and IM.ITEM_TYPE=1  order by IM.ITEMNAME "
            End If

            cmd.CommandText = sSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try

    End Function

#End Region
#End Region
End Class
