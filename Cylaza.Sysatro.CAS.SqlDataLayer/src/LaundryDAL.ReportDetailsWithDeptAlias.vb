' Builds and runs one read-only Oracle query that returns the line items of a laundry document as
' a DataTable. The senderName alias chooses which query is built, and serialno and an optional
' date range shape it. In each alias case the SQL text is concatenated by hand: a positive
' serialno narrows the result to one document's lines, while zero or less returns lines of all
' documents. The payroll user prefix from AppSettings is joined straight onto the employee and
' department table names. The connection is opened before the query is built and released in the
' Finally block, and any failure is logged and turned into a Nothing result.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Base
Imports Cylaza.Sysatro.CAS.Core.DL
Imports Cylaza.Sysatro.CAS.Core.CommonConst
Imports Cylaza.Sysatro.CAS.Core.CommonClass.AppUtility
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.SqlDataLayer.DBConstants
Imports System.Data.OracleClient
Imports System.Globalization

''' <summary>
''' Laundry Management System.
''' </summary>
Public Partial Class LaundryDAL

#Region "Laundry Reports Data Access"

    ''' <summary>
    ''' Function is used to get the Details for The Search Result table.
    ''' </summary>
    Public Function DtlsSearchResultDATA__withDepAlias(ByVal serialno As Integer, Optional ByVal senderName As String = "", Optional ByVal frmDate As Date = #12:00:00 AM#, Optional ByVal toDate As Date = #12:00:00 AM#) As DataTable
        ' These are declared outside the Try so the Finally block can dispose the command and
        ' connection on every exit path, including the Return in the Catch.
        Dim appUtil As New AppSettings
        Dim sqlStr = ""
        Dim dtgDetails As New DataTable
        Dim oConnection As New OleDb.OleDbConnection
        Dim selectCommand As New OleDb.OleDbCommand

        Try
            ' The prefix is concatenated directly before EMPLOYMAST and DEPTMAST with no separator
            ' added, so it must carry its own trailing separator, or be empty, for those names to
            ' resolve.
            Dim payRollUser As String = appUtil.GetPayrollUser()
            oConnection.ConnectionString = appUtil.GetConnectionString()
            oConnection.Open()
            selectCommand.Connection = oConnection
            Dim senderNameAlias As String = senderName
            ' An alias that matches none of the cases leaves sqlStr empty when it reaches the
            ' command, and any error from running it lands in the Catch.
            Select Case senderNameAlias
                Case ""
                    ' The empty alias gives the general issue/receipt detail. Quantity takes the
                    ' issued column when IRC_TRANSTYPE is 'I' and the received column otherwise,
                    ' and Damage defaults to 'N'. Stock is matched on both item code and MH_CODE,
                    ' so each line shows the stock for its own MH_CODE. serialno is applied here
                    ' whatever its sign, unlike in the other cases.
                    sqlStr = "Select LLS.LLN_STOCK STOCK,LLI.IRN_LIST_SERIAL SLno, LLI.IRC_ITEMCODE ""ItemCode"", LLM.ITEMNAME ItemName, CASE WHEN  LLI.IRC_TRANSTYPE = 'I' THEN  IRN_ISSUED_QTY  ELSE IRN_RECEIVED_QTY END Quantity,  LLI.IRC_REMARKS  """ & "Remarks" & """,NVL(LLI.IRC_DAMAGED,'N') Damage from LL_ISSUERECEIPTDTL LLI, LL_ITEMMASTER LLM,LL_ITEMLIVESTOCK LLS where LLM.ITEMCODE=LLI.IRC_ITEMCODE AND LLS.ITEMCODE=LLI.IRC_ITEMCODE AND LLS.MH_CODE=LLI.MH_CODE and " & _
                        "IRN_SERIAL=" & serialno

                    sqlStr = sqlStr & " order by IRN_LIST_SERIAL "

                Case "uniformRequestHRHOD"
                    If serialno > 0 Then
                        ' For one request, the requester column is a scalar subquery on the
                        ' employee name followed by the requester type in brackets, so a name with
                        ' type HOD reads 'Name [HOD]'. The constant EditMode, SaveMode and
                        ' RemoveMode columns come back as 1, 1 and 0 on every row.
                        sqlStr = "select URN_LIST_SERIAL SLno, DTL.URC_DP_CODE DeptCode, " & payRollUser & "DEPTMAST.DPC_ALIAS, " & payRollUser & "DEPTMAST.DPC_DESC DeptName,  " & payRollUser & "EMPLOYMAST.EMC_NAME EmpName, DTL.URC_US_CODE EmpCode, " & _
                            "DTL.URC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.URC_ITEM_QTY Qty,   " & _
                            "(select  nvl(" & payRollUser & "EMPLOYMAST.EMC_NAME,'') from  " & payRollUser & "EMPLOYMAST where  " & payRollUser & "EMPLOYMAST.EM_CODE=LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY) || ' [' || trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) || ']' ""HRHODname"", LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY ""HRHODcode"",1 AS EditMode,1 AS SaveMode,0 AS RemoveMode  " & _
                            " from LL_UNIFORMREQUESTDTL DTL, LL_ITEMMASTER, LL_UNIFORMREQUESTHDR, " & payRollUser & "EMPLOYMAST, " & payRollUser & "DEPTMAST " & _
                            " where LL_UNIFORMREQUESTHDR.URN_SERIAL=DTL.URN_SERIAL and LL_ITEMMASTER.ITEMCODE=DTL.URC_ITEM_CODE  AND " & payRollUser & _
                            "EMPLOYMAST.EM_CODE=DTL.URC_US_CODE    AND " & payRollUser & "DEPTMAST.DP_CODE=DTL.URC_DP_CODE  " & _
                            "AND LL_UNIFORMREQUESTHDR.URN_SERIAL=" & serialno

                        ' Comparing a Date with Nothing compares it with the default Date, which
                        ' is also the parameter default, so the filter applies only when both
                        ' dates were passed.
                        If frmDate <> Nothing And toDate <> Nothing Then
                            ' EXISTS keeps a request line only if an issue for the same serial,
                            ' employee, department and item was entered in the range, without
                            ' multiplying lines when several issues match. Dates are formatted
                            ' day/month/year with the invariant culture to match the to_date mask,
                            ' and the start is pinned to 00:00:00.
                            sqlStr = sqlStr & " and exists (select 1 from LL_UNIFORM_ISSUE where LL_UNIFORM_ISSUE.UIN_SERIAL = DTL.URN_SERIAL and LL_UNIFORM_ISSUE.UIC_EM_CODE = DTL.URC_US_CODE and LL_UNIFORM_ISSUE.UIC_DP_CODE = DTL.URC_DP_CODE and LL_UNIFORM_ISSUE.UIC_ITEM_CODE = DTL.URC_ITEM_CODE and LL_UNIFORM_ISSUE.UID_ENTDATE >= to_date('" & frmDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                            ' The end date is pinned to 23:59:59 so issues entered at any time on
                            ' the last day still fall inside the range.
                            sqlStr = sqlStr & " LL_UNIFORM_ISSUE.UID_ENTDATE <= to_date('" & toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
                        End If

                        sqlStr = sqlStr & " order by URN_LIST_SERIAL "
                    Else
                        ' Across all requests the issue table is outer-joined with (+) on serial,
                        ' employee, department and item, so unissued lines still appear, with
                        ' IssuedQty 0 through nvl. Serial is a running row number over the whole
                        ' result.
                        sqlStr = "select row_number() over (order by DTL.URN_SERIAL) as Serial,DTL.URN_SERIAL SLno, DTL.URC_DP_CODE DeptCode,  " & payRollUser & _
                                "DEPTMAST.DPC_DESC DeptName,  " & _
                                payRollUser & _
                                "EMPLOYMAST.EMC_NAME EmpName, DTL.URC_US_CODE EmpCode, " & _
                                "DTL.URC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.URC_ITEM_QTY Qty, " & _
                                "nvl(LL_Uniform_Issue.UIN_ISSUED_QTY,0) IssuedQty,   " & _
                                "(select  nvl(" & payRollUser & "EMPLOYMAST.EMC_NAME,'') from  " & _
                                payRollUser & "EMPLOYMAST where  " & payRollUser & "EMPLOYMAST.EM_CODE=LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY) || ' [' || trim(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY_TYPE) || ']' ""HRHODname"", LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY ""HRHODcode"",1 AS EditMode  " & _
                                "from LL_UNIFORMREQUESTDTL DTL,  LL_ITEMMASTER, LL_UNIFORMREQUESTHDR, LL_Uniform_Issue, " & _
                                payRollUser & "EMPLOYMAST, " & payRollUser & "DEPTMAST " & _
                                "where LL_Uniform_Issue.UIN_SERIAL(+) = DTL.URN_SERIAL   AND " & payRollUser & "EMPLOYMAST.EM_CODE=DTL.URC_US_CODE    AND " & payRollUser & _
                                "DEPTMAST.DP_CODE=DTL.URC_DP_CODE  and LL_Uniform_Issue.UIC_EM_CODE(+)=DTL.URC_US_CODE and LL_Uniform_Issue.UIC_DP_CODE(+)=DTL.URC_DP_CODE " & _
                                "and LL_Uniform_Issue.UIC_ITEM_CODE(+)=DTL.URC_ITEM_CODE and LL_UNIFORMREQUESTHDR.URN_SERIAL=DTL.URN_SERIAL and LL_ITEMMASTER.ITEMCODE=DTL.URC_ITEM_CODE "

                        If frmDate <> Nothing And toDate <> Nothing Then
                            ' The date test carries no (+), so a line without a matching issue has
                            ' a null entry date and fails the comparison; once a range is given,
                            ' only issued lines remain.
                            sqlStr = sqlStr & " and (LL_UNIFORM_ISSUE.UID_ENTDATE >= to_date('" & frmDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                            sqlStr = sqlStr & " LL_UNIFORM_ISSUE.UID_ENTDATE <= to_date('" & toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
                        End If

                        sqlStr = sqlStr & " order by DTL.URN_SERIAL"
                    End If

                Case "uniformCollectionWashing"
                    If serialno > 0 Then
                        ' DeptName and EmpName are returned as empty literals so those columns
                        ' exist for the caller. The header and item master are outer-joined, so a
                        ' detail line without a matching item still returns, with a null ItemName,
                        ' and a missing returned quantity reads as 0.
                        sqlStr = "select row_number() over (order by DTL.UCWN_LIST_SERIAL) as Serial,DTL.UCWN_LIST_SERIAL SLno, DTL.UCWC_DP_CODE DeptCode, '' DeptName, '' EmpName, DTL.UCWC_US_CODE EmpCode, DTL.UCWC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.UCWN_ITEM_RECEIVED_QTY ReceivedQty, nvl(DTL.UCWN_ITEM_RETURNED_QTY ,0) ReturnedQty " & _
                                    " from LL_UNIFORM_CW_DTL DTL, LL_ITEMMASTER, LL_UNIFORM_CW_HDR where LL_UNIFORM_CW_HDR.UCWN_SERIAL(+) = DTL.UCWN_SERIAL  " & _
                                    "and LL_ITEMMASTER.ITEMCODE(+)=DTL.UCWC_ITEM_CODE and DTL.UCWN_SERIAL=" & serialno
                        sqlStr = sqlStr & " order by DTL.UCWN_LIST_SERIAL"
                    Else
                        ' Same shape as the single-document query minus the serial filter; since
                        ' numbering and ordering use the list serial, lines of different documents
                        ' interleave by list position.
                        sqlStr = "select row_number() over (order by DTL.UCWN_LIST_SERIAL) as Serial,DTL.UCWN_LIST_SERIAL SLno, DTL.UCWC_DP_CODE DeptCode, '' DeptName, '' EmpName, DTL.UCWC_US_CODE EmpCode, DTL.UCWC_ITEM_CODE ItemCode, LL_ITEMMASTER.ITEMNAME ItemName, DTL.UCWN_ITEM_RECEIVED_QTY ReceivedQty, nvl(DTL.UCWN_ITEM_RETURNED_QTY ,0) ReturnedQty " & _
                                    " from LL_UNIFORM_CW_DTL DTL, LL_ITEMMASTER, LL_UNIFORM_CW_HDR where LL_UNIFORM_CW_HDR.UCWN_SERIAL(+) = DTL.UCWN_SERIAL  " & _
                                    "and LL_ITEMMASTER.ITEMCODE(+)=DTL.UCWC_ITEM_CODE "
                        sqlStr = sqlStr & " order by DTL.UCWN_LIST_SERIAL"
                    End If

                Case "DressMakingRequestTailorHDR"
                    If serialno > 0 Then
                        ' The tailoring rate is matched on both item and tailor code through outer
                        ' joins and defaults to 0 when no rate row exists. PrepQuantity and
                        ' RowMaterialQty appear only in this single-document form.
                        sqlStr = "select row_number() over (order by DTL.DMRN_LIST_SERIAL) as Serial,DTL.DMRN_LIST_SERIAL SLno, DTL.DMRC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.DMRN_ITEM_RQSTD_QTY RequiredQty, nvl(TailorRate.NRATE,0) TailoringRate ,DTL.DRN_REQPERITEM PrepQuantity,   DTL.DRN_TOTREQUIREMENT RowMaterialQty from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS, LL_DressMakingRequestHDR  HDR where DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE and DTL.DMRN_SERIAL=" & serialno
                        sqlStr = sqlStr & " order by DTL.DMRN_LIST_SERIAL"
                    Else
                        ' Here SLno is the document serial rather than the line serial, and the
                        ' per-item and total requirement columns are left out.
                        sqlStr = "select row_number() over (order by DTL.DMRN_SERIAL) as Serial,DTL.DMRN_SERIAL SLno, DTL.DMRC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.DMRN_ITEM_RQSTD_QTY RequiredQty, nvl(TailorRate.NRATE,0) TailoringRate  from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS, LL_DressMakingRequestHDR  HDR where DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE"
                        sqlStr = sqlStr & " order by DTL.DMRN_SERIAL"
                    End If
                Case "UniformIssueReturnVendorHDR"

                    If serialno > 0 Then
                        ' In this branch SLno is the computed row number and Serial the document
                        ' serial, the reverse of the other branches, so callers reading by column
                        ' name get different meanings.
                        sqlStr = "   SELECT ROW_NUMBER () OVER (ORDER BY DTL.UIRVN_LIST_SERIAL) AS SLno,  "
                        sqlStr = sqlStr & "         DTL.UIRVN_SERIAL Serial,  "
                        sqlStr = sqlStr & "         DTL.UIRVC_ITEM_CODE ItemCode,  "
                        sqlStr = sqlStr & "         ITEMS.ITEMNAME ItemName,  "
                        sqlStr = sqlStr & "         DTL.UIRVN_ITEM_ISSUED_QTY IssuedQty,  "
                        sqlStr = sqlStr & "         DTL.UIRVN_ITEM_RQSTD_QTY ReturnedQty,  "
                        ' Missing iron and wash flags read as 'N' and a missing transaction type
                        ' as 'I', so these columns never come back null.
                        sqlStr = sqlStr & "         NVL(DTL.UIC_FORIRON,'N') FORIRON,  "
                        sqlStr = sqlStr & "         NVL(DTL.UIC_FORWASH,'N')  FORWASH,  "
                        sqlStr = sqlStr & "         DTL.UIN_IRONRATE  IroningRate,  "
                        sqlStr = sqlStr & "         DTL.UIN_IRONAMOUNT  IRONAMOUNT,  "
                        sqlStr = sqlStr & "         DTL.UIN_WASHRATE  WASHRATE,  "
                        sqlStr = sqlStr & "         DTL.UIN_WASHAMOUNT  WASHAMOUNT,  "
                        sqlStr = sqlStr & "         DTL.UIN_TOTALMOUNT TOTALMOUNT, "
                        sqlStr = sqlStr & "         NVL(DTL.UIC_TRANSTYPE,'I') TRANSTYPE  "
                        sqlStr = sqlStr & "    FROM LL_UnifromIRVendorDTL DTL,  "
                        sqlStr = sqlStr & "         LL_ITEMMASTER ITEMS,  "
                        sqlStr = sqlStr & "         LL_UnifromIRVendorHDR HDR  "
                        sqlStr = sqlStr & "   WHERE     DTL.UIRVN_SERIAL = HDR.UIRVN_SERIAL  "
                        sqlStr = sqlStr & "         AND ITEMS.ITEMCODE(+) = DTL.UIRVC_ITEM_CODE  "
                        sqlStr = sqlStr & "         AND DTL.UIRVN_SERIAL =  " & serialno
                        sqlStr = sqlStr & "         ORDER BY DTL.UIRVN_LIST_SERIAL  "
                    Else
                        ' Without a serial, the ironing rate comes from the vendor rate table
                        ' matched on item and vendor, defaulting to 0, instead of the rate and
                        ' amount columns stored on the detail rows.
                        sqlStr = "select row_number() over (order by DTL.UIRVN_SERIAL) as Serial,DTL.UIRVN_SERIAL SLno, DTL.UIRVC_ITEM_CODE ItemCode, ITEMS.ITEMNAME ItemName,DTL.UIRVN_ITEM_ISSUED_QTY IssuedQty, nvl(VendorRate.PRESSING_RATE,0) IroningRate, DTL.UIRVN_ITEM_RQSTD_QTY ReturnedQty  from LL_UnifromIRVendorDTL DTL, LL_VENDORRATES VendorRate, LL_ITEMMASTER ITEMS, LL_UnifromIRVendorHDR  HDR where DTL.UIRVN_SERIAL=HDR.UIRVN_SERIAL and ITEMS.ITEMCODE(+)=DTL.UIRVC_ITEM_CODE and VENDORRATE.ITEMCODE(+)=DTL.UIRVC_ITEM_CODE and VENDORRATE.VENDORCODE(+)=DTL.UIRVC_VENDOR_CODE"
                        sqlStr = sqlStr & " order by DTL.UIRVN_SERIAL"
                    End If
            End Select
            selectCommand.CommandText = sqlStr
            ' DataTable.Load reads every row and takes its column names from the SQL aliases; the
            ' Using closes the reader before the table is returned.
            Using rsData = selectCommand.ExecuteReader()
                dtgDetails.Load(rsData)
            End Using
            Return dtgDetails
        Catch ex As Exception
            ' The log entry includes the request's RawUrl through HttpContext.Current, so this
            ' path expects to run within a web request.
            appUtil.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
            " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On any failure callers receive Nothing rather than an empty table and must check for
            ' it.
            Return Nothing
        Finally
            ' Runs after either Return, releasing the command first and then the connection.
            selectCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

#End Region

End Class
