' Provides data-access methods that each open their own OleDb connection, run SQL, and on any
' exception log through AppSettings.SaveTextToFile before returning a fallback value (False,
' Nothing or an empty string). One method writes tailor delivery rows and their history inside a
' single transaction. The others read a next document number, build a filtered summary grid of
' uniform issue/return documents and washing requests, look up a department description, and build
' a quoted list of employee codes. The SQL relies on Oracle syntax (NVL, DECODE, TO_CHAR, (+)
' outer joins), and several statements read the session value "HoCode", so callers need a live
' HttpContext with session state.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Reflection
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.Utility.CasUtility

Imports System.Web


Partial Public Class LaundryDAL

    ''' <summary>
    ''' Upserts one detail row per delivery item, keyed by serial, tailor code and item code: it
    ''' counts existing rows, then updates or inserts. It then appends every history entry, all in
    ''' one transaction, returning True after commit or False after rollback.
    ''' </summary>
    Public Function InsertDressDeliveryTailor(ByVal _LLdressDeliveryInfo As LLdressDeliveryTailorDto, Optional currentaction As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim trans As OleDbTransaction
        Dim strSQLQueryDtl As String = ""
        Dim strSQLQueryHstry As String = ""
        con.ConnectionString = objAppSettings.GetConnectionString
        con.Open()
        cmd.Connection = con
        ' The transaction is started before both loops so that every detail and history statement
        ' commits or rolls back together.
        trans = con.BeginTransaction
        cmd.Transaction = trans
        Try
            For Each cur As LLdressDeliveryTailorInformation In _LLdressDeliveryInfo.DressDeliveryList
                Dim sqcount As Integer = 0
                ' OleDb placeholders are positional, so the "?" names are ignored and the
                ' AddWithValue calls must follow the placeholder order. A null tailor or item is
                ' sent as an empty string.
                strSQLQueryDtl = "select count(*) from LL_DressDeliveryTailor where DDTN_SERIAL=" & cur.SerialNo & " and DDTC_Tailor_CODE =? and DDTC_ITEM_CODE =?"
                cmd.CommandText = strSQLQueryDtl
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(cur.Tailor, ""))
                cmd.Parameters.AddWithValue("?", If(cur.Item, ""))
                ' ExecuteScalar returns an Object that is converted implicitly to Integer; any
                ' count above zero selects the update branch.
                sqcount = cmd.ExecuteScalar

                strSQLQueryDtl = ""
                ' Clearing here stops the count's two values from binding to the next statement;
                ' each branch re-adds its own values in placeholder order.
                cmd.Parameters.Clear()
                If sqcount > 0 Then
                    ' Replaces the issued quantity rather than adding to it, e.g. a stored 5 and a
                    ' new IssuedQty of 3 leave 3.
                    strSQLQueryDtl = "update LL_DressDeliveryTailor set DDTN_ISSUED_QTY=" & cur.IssuedQty & " where " _
                                                   & "DDTN_SERIAL=" & cur.SerialNo & " and DDTC_Tailor_CODE =? and DDTC_ITEM_CODE =?"
                    cmd.Parameters.AddWithValue("?", If(cur.Tailor, ""))
                    cmd.Parameters.AddWithValue("?", If(cur.Item, ""))
                Else
                    ' The four placeholders bind, in order, user, tailor, item and the session
                    ' "HoCode" to DDTC_US_CODE, DDTC_Tailor_CODE, DDTC_ITEM_CODE and MH_CODE.
                    strSQLQueryDtl = "insert into LL_DressDeliveryTailor(DDTN_SERIAL,DDTN_REFNO,DDTC_US_CODE,DDTC_Tailor_CODE,DDTC_ITEM_CODE,MH_CODE,DDTN_ISSUED_QTY" _
                        & ") values(" & cur.SerialNo & ", " _
                        & cur.ReferenceNo & ", " _
                        & "?, " _
                        & "?, " _
                        & "?, " _
                        & "?, " _
                        & cur.IssuedQty & ")"
                    cmd.Parameters.AddWithValue("?", If(cur.User, ""))
                    cmd.Parameters.AddWithValue("?", If(cur.Tailor, ""))
                    cmd.Parameters.AddWithValue("?", If(cur.Item, ""))
                    ' Convert.ToString turns a missing session entry into an empty string rather
                    ' than Nothing.
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

                End If

                cmd.CommandText = strSQLQueryDtl
                cmd.ExecuteNonQuery()

            Next

            ' History rows are always inserted, with no existence check, so saving the same list
            ' twice writes its history twice.
            For Each cur As LLdressDeliveryTailorInformationHistory In _LLdressDeliveryInfo.DressDeliveryHistory
                strSQLQueryDtl = "insert into LL_DrsDlvryTlrHistory(DDHTN_LIST_ORDER,DDHTN_SERIAL,DDHTC_US_CODE,DDHTC_Tailor_CODE,DDHTC_ITEM_CODE,DDHTN_REQUESTED_QTY, DDHTN_ISSUED_QTY, DDHTN_BALANCE_QTY,DDHTN_CURRENTISSUE_QTY" _
                & ") values(" _
                & cur.ListingNo & ", " _
                & cur.DocSerial & ", " _
                & "?, " _
                & "?, " _
                & "?, " _
                & cur.RequestedQty & ", " _
                & cur.IssuedQty & ", " _
                & cur.BalanceQty & ", " _
                & cur.CurrentQty & ")"
                cmd.CommandText = strSQLQueryDtl
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(cur.User, ""))
                cmd.Parameters.AddWithValue("?", If(cur.Tailor, ""))
                cmd.Parameters.AddWithValue("?", If(cur.Item, ""))
                cmd.ExecuteNonQuery()
            Next

            ' Commit happens only after both loops succeed. Close releases the connection before
            ' returning, and Finally still disposes it.
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            'Write data to log file
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Undoes every detail and history statement issued in this call.
            trans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the highest header serial plus one as text, e.g. a maximum of 41 gives "42". NVL
    ''' makes an empty table give "1". The number is only read here, not reserved.
    ''' </summary>
    Public Function NextDocNoUnfrmIssueReturn(Optional ByVal numLength As Integer = 4) As String
        Dim objAppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim sSQLQuery As String = ""
        Dim sResult As String = ""
        Dim dt As New DataTable
        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            myCommand.Connection = myConnection

            sSQLQuery = "Select (NVL(Max(UIRVN_SERIAL)+1,1)) NextDocNo from LL_UnifromIRVendorHDR"
            myCommand.CommandText = sSQLQuery
            sResult = myCommand.ExecuteScalar

            Return sResult

        Catch ex As Exception
            'Write data to log file
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers get Nothing on failure and must check for it before using the number.
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns one grid combining two summaries. Uniform issue/return documents (ItemType 'U') are
    ''' grouped per document, vendor, dates, transaction type and wash/iron flags. Washing requests
    ''' (ItemType 'L') are grouped per request, vendor and AR date. The same filters are applied to
    ''' both halves, and the result columns take their names from the first branch.
    ''' </summary>
    Public Function SearchGridUnifromIRVendor(ByVal RefDT As DateTime, ByVal EntryDT As DateTime, ByVal vendor As String, ByVal docno As Integer, Optional ByVal RefDate As DateTime = Nothing, Optional ByVal EntryDate As DateTime = Nothing) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dt As New DataTable
        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            myCommand.Connection = myConnection

            sSQLQuery += "SELECT * "
            sSQLQuery += "FROM "
            sSQLQuery += "  (SELECT TO_CHAR(DTL.UIRVN_SERIAL) DocNo, "
            sSQLQuery += "    VENDOR.VENDORNAME, "
            sSQLQuery += "    COUNT(DISTINCT DTL.UIRVC_ITEM_CODE) NoOFitems, "
            ' A null type becomes 'Issue', which does not equal 'I', so such rows sum the
            ' requested quantity and are labelled Return by the TransType DECODE below.
            sSQLQuery += "    DECODE(NVL(DTL.UIC_TRANSTYPE, 'Issue'), 'I', SUM(DTL.UIRVN_ITEM_ISSUED_QTY), SUM(DTL.UIRVN_ITEM_RQSTD_QTY) ) ""Quantity"", "
            ' RateToBePaid adds the stored wash and iron amounts, treating a null sum as 0.
            sSQLQuery += "    NVL(SUM(DTL.UIN_WASHAMOUNT),0) + NVL(SUM(DTL.UIN_IRONAMOUNT),0 ) RateToBePaid, "
            sSQLQuery += "    ( "
            ' Prices requested quantity at vendor rates by flag pair. With qty 10, pressing 2 and
            ' normal rate 3: both flags Y gives 20+30=50, iron only gives 20, wash only gives 30,
            ' and any other pair gives 0. The flags are in GROUP BY, so each group has one pair.
            sSQLQuery += "    CASE "
            sSQLQuery += "      WHEN DTL.UIC_FORWASH = 'Y' "
            sSQLQuery += "      AND DTL.UIC_FORIRON  = 'Y' "
            sSQLQuery += "      THEN( NVL( SUM(VENDORRATE.PRESSING_RATE * DTL.UIRVN_ITEM_RQSTD_QTY), 0 ) + NVL( SUM(VENDORRATE.NRATE * DTL.UIRVN_ITEM_RQSTD_QTY), 0 ) ) "
            sSQLQuery += "      WHEN DTL.UIC_FORWASH = 'N' "
            sSQLQuery += "      AND DTL.UIC_FORIRON  = 'Y' "
            sSQLQuery += "      THEN( NVL( SUM(VENDORRATE.PRESSING_RATE * DTL.UIRVN_ITEM_RQSTD_QTY), 0 ) ) "
            sSQLQuery += "      WHEN DTL.UIC_FORWASH = 'Y' "
            sSQLQuery += "      AND DTL.UIC_FORIRON  = 'N' "
            sSQLQuery += "      THEN( NVL( SUM(VENDORRATE.NRATE * DTL.UIRVN_ITEM_RQSTD_QTY), 0 ) ) "
            sSQLQuery += "      ELSE 0 "
            sSQLQuery += "    END ) RateEligible, "
            sSQLQuery += "    TO_CHAR( UIRVD_REFDATE, 'dd/mm/yyyy' ) ReferenceDate, "
            sSQLQuery += "    TO_CHAR( UIRVD_ENTDATE, 'dd/mm/yyyy' ) EntryDate, "
            sSQLQuery += "    DECODE( ( NVL( DTL.UIC_TRANSTYPE, 'Issue' ) ), 'I', 'Issue', 'Return' ) TransType, "
            sSQLQuery += "    'U' ItemType "
            sSQLQuery += "  FROM LL_UnifromIRVendorDTL DTL, "
            sSQLQuery += "    LL_VENDORRATES VendorRate, "
            sSQLQuery += "    LL_ITEMMASTER ITEMS, "
            sSQLQuery += "    LL_UnifromIRVendorHDR HDR, "
            sSQLQuery += "    LL_VENDORMASTER Vendor "
            sSQLQuery += "  WHERE DTL.UIRVN_SERIAL            = HDR.UIRVN_SERIAL "
            ' Cancelled headers are excluded, and a null cancel flag counts as not cancelled.
            sSQLQuery += "  AND NVL( HDR.UIRVC_cancel, 'N' ) <> 'Y' "
            ' The (+) outer joins keep detail rows with no matching item, vendor or rate; their
            ' rate products are null and NVL turns the sums into 0.
            sSQLQuery += "  AND ITEMS.ITEMCODE(+)             = DTL.UIRVC_ITEM_CODE "
            sSQLQuery += "  AND VENDOR.VENDORCODE(+)          = DTL.UIRVC_VENDOR_CODE "
            sSQLQuery += "  AND VENDORRATE.VENDORCODE(+)      = DTL.UIRVC_VENDOR_CODE "
            sSQLQuery += "  AND VENDORRATE.ITEMCODE(+)        = DTL.UIRVC_ITEM_CODE "
            sSQLQuery += "  and HDR.MH_CODE =?"
            ' This is the first positional value. The values that follow must match the
            ' placeholders in text order: vendor (first half), vendor (second half), then the
            ' request-number pattern.
            myCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' An optional DateTime left as Nothing equals DateTime.MinValue. If EntryDate is set,
            ' only that exact entry day matches. Otherwise, when both RefDT and EntryDT are set,
            ' they act as an inclusive range from 00:00:00 on RefDT's day to 23:59:59 on EntryDT's
            ' day.
            If EntryDate = Nothing Then

                If RefDT <> Nothing And EntryDT <> Nothing Then
                    Dim sDtfrom = RefDT
                    Dim sDtTo = EntryDT

                    ' Invariant-culture dd/MM/yyyy formatting matches the to_date mask whatever
                    ' the server culture is.
                    sSQLQuery &= " and (HDR.UIRVD_ENTDATE >= to_date('" & sDtfrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                    sSQLQuery &= " HDR.UIRVD_ENTDATE <= to_date('" & sDtTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "

                End If

            Else
                sSQLQuery += " AND "
                sSQLQuery += "trunc(HDR.UIRVD_ENTDATE) = To_date('" & EntryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            End If


            ' In VB a Nothing string equals "", so both empty and null vendors skip this
            ' case-insensitive substring filter.
            If vendor <> "" Then
                sSQLQuery += " AND "
                sSQLQuery += "Upper(VENDOR.VENDORNAME) like ?"
                myCommand.Parameters.AddWithValue("?", "%" & vendor.ToUpper() & "%")

            End If

            If RefDate <> Nothing Then
                sSQLQuery += " AND "
                sSQLQuery += "trunc(HDR.UIRVD_REFDATE) = To_date('" & RefDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            ' A docno of zero or less means no document filter; otherwise the header serial must
            ' match exactly.
            If docno > 0 Then
                sSQLQuery += " AND "
                sSQLQuery += "HDR.UIRVN_SERIAL = " & Val(Trim(docno))
            End If
            ' Type and flags are part of the grouping, so one document with mixed issue/return
            ' lines or mixed wash/iron flags appears as several rows.
            sSQLQuery += " GROUP BY "
            sSQLQuery += " TO_CHAR(DTL.UIRVN_SERIAL), "
            sSQLQuery += "    VENDOR.VENDORNAME, "
            sSQLQuery += "    UIRVD_REFDATE, "
            sSQLQuery += "    UIRVD_ENTDATE, "
            sSQLQuery += "    UIC_TRANSTYPE, "
            sSQLQuery += "    DTL.UIC_FORWASH, "
            sSQLQuery += "    DTL.UIC_FORIRON "
            ' The second branch always reports 'Issue' and a null RateEligible. Its differently
            ' spelled aliases are ignored because UNION ALL keeps the first branch's column names.
            sSQLQuery += " UNION ALL "
            sSQLQuery += "  SELECT LL_WASHINGREQDETL.WRC_SLNO ""DOCNO"", "
            sSQLQuery += "    (SELECT LL_VENDORMASTER.VENDORNAME "
            sSQLQuery += "    FROM LL_VENDORMASTER "
            sSQLQuery += "    WHERE LL_VENDORMASTER.VENDORCODE = LL_WASHINGREQDETL.VENDORCODE "
            sSQLQuery += "    ) ""VENORNAME"", "
            sSQLQuery += "    COUNT (DISTINCT LL_WASHINGREQDETL.ITEMCODE) ""NOOFITEMS"", "
            sSQLQuery += "    SUM (LL_WASHINGREQDETL.WRN_QTY) ""Qunatity"", "
            sSQLQuery += "    SUM (LL_WASHINGREQDETL.WRN_TOTALAMT) ""RATETOBEPAID"", "
            sSQLQuery += "    CAST (NULL AS NUMBER) ""RATEELIGIBLE"", "
            sSQLQuery += "    TO_CHAR (LL_WASHINGREQDETL.WRD_ARDATE, 'DD/MM/YYYY') ""REFERENCEDATE"", "
            sSQLQuery += "    (SELECT TO_CHAR( LL_WASHINGREQMAST.WRD_DATE, 'DD/MM/YYYY') "
            sSQLQuery += "    FROM LL_WASHINGREQMAST "
            sSQLQuery += "    WHERE LL_WASHINGREQMAST.WRC_SLNO = LL_WASHINGREQDETL.WRC_SLNO "
            sSQLQuery += "    ) ""ENTRYDATE"", "
            sSQLQuery += "    'Issue' ""TRANSTYPE"", "
            sSQLQuery += "    'L' ItemType "
            sSQLQuery += "  FROM LL_WASHINGREQDETL, "
            ' The vendor master is inner-joined here, so washing lines without a matching vendor
            ' are dropped, unlike the outer join in the first half.
            sSQLQuery += "    LL_WASHINGREQMAST , LL_VENDORMASTER "
            sSQLQuery += "  WHERE LL_WASHINGREQDETL.WRC_SLNO = LL_WASHINGREQMAST.WRC_SLNO "
            sSQLQuery += " AND LL_WASHINGREQDETL.VENDORCODE=LL_VENDORMASTER.VENDORCODE "

            ' Same date choice as above, applied to the washing request master date.
            If EntryDate = Nothing Then
                If RefDT <> Nothing And EntryDT <> Nothing Then
                    Dim sDtfrom = RefDT
                    Dim sDtTo = EntryDT

                    sSQLQuery &= " AND (LL_WASHINGREQMAST.WRD_DATE >= to_date('" & sDtfrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                    sSQLQuery &= " LL_WASHINGREQMAST.WRD_DATE <= to_date('" & sDtTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "

                End If
            Else
                sSQLQuery += " AND "
                sSQLQuery += " trunc(LL_WASHINGREQMAST.WRD_DATE) = To_date('" & EntryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"


            End If

            If vendor <> "" Then
                sSQLQuery += " AND "
                sSQLQuery += "Upper(LL_VENDORMASTER.VENDORNAME) like ?"
                myCommand.Parameters.AddWithValue("?", "%" & vendor.ToUpper() & "%")
            End If
            If RefDate <> Nothing Then
                sSQLQuery += " AND "
                sSQLQuery += "trunc(LL_WASHINGREQDETL.WRD_ARDATE) = To_date('" & RefDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            ' Builds a LIKE pattern of '%', the "HoCode" session value, the current year's last
            ' two digits YY and docno padded to six digits. For docno 42 that gives '%' & HoCode &
            ' YY & '000042', so only current-year request numbers match.
            If docno > 0 Then
                sSQLQuery += " AND "
                sSQLQuery += "LL_WASHINGREQDETL.WRC_SLNO LIKE ? "
                myCommand.Parameters.AddWithValue("?", "%" & Trim(HttpContext.Current.Session("HoCode")) & Right(Now.Year.ToString, 2) & Right("000000" & Trim(docno), 6))
            End If
            sSQLQuery += "  GROUP BY LL_WASHINGREQDETL.WRC_SLNO, "
            sSQLQuery += "    LL_WASHINGREQDETL.VENDORCODE, "
            sSQLQuery += "    LL_WASHINGREQDETL.WRD_ARDATE "
            ' The outer ORDER BY DOCNO decides the final order. DocNo is character data from
            ' TO_CHAR, so it sorts as text, e.g. "10" before "9".
            sSQLQuery += "  ORDER BY 1 "
            sSQLQuery += "  ) "
            sSQLQuery += "ORDER BY DOCNO"

            myCommand.CommandText = sSQLQuery
            ' The reader is fully loaded and closed by Using before Finally disposes the
            ' connection.
            Using dr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt


        Catch ex As Exception
            'Write data to log file
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Nothing signals failure, distinct from an empty table when no rows match.
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the payroll connection string, not the main one. It returns the description for the
    ''' trimmed code, or Nothing when no row matches or an error is logged.
    ''' </summary>
    Public Function GetDeptNameVIAdeptCode(Optional ByVal DeptCode As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim sSQLQuery As String = ""
        Dim sResult As String = ""
        Dim dt As New DataTable
        Try
            myConnection.ConnectionString = objAppSettings.GetPayrollConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            sSQLQuery = "select  A.DPC_DESC from deptmast A " _
                          & " where A.DP_CODE=?"
            myCommand.CommandText = sSQLQuery
            ' With the default argument the lookup runs for an empty code.
            myCommand.Parameters.AddWithValue("?", DeptCode.ToString().Trim())

            sResult = myCommand.ExecuteScalar

            Return sResult

        Catch ex As Exception
            'Write data to log file
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns distinct employee codes whose name contains srchName, case-insensitively, as a
    ''' quoted comma-separated list such as "'c1', 'c2'". An empty srchName adds no filter and
    ''' returns every code.
    ''' </summary>
    Public Function GetEligibleNames(ByVal srchName As String) As String
        Dim objAppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dt As New DataTable
        Dim sResult As String = ""
        Try
            myConnection.ConnectionString = objAppSettings.GetPayrollConnectionString()
            myConnection.Open()
            myCommand.Connection = myConnection

            sSQLQuery = "select distinct EM_CODE from EMPLOYMAST where 1=1 "
            If srchName.Length > 0 Then
                sSQLQuery += " and upper(EMC_Name) like ?"
                myCommand.Parameters.AddWithValue("?", "%" & srchName.Trim().ToUpper() & "%")
            End If
            myCommand.CommandText = sSQLQuery

            Using dr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' Each code is wrapped in single quotes and followed by ", ", leaving a
                    ' trailing separator for the steps below.
                    sResult += "'" & dt.Rows(i)("EM_CODE") & "', "
                Next
            End If
            ' Trim removes the final space, and the next step drops the last comma. For example,
            ' "'c1', 'c2', " becomes "'c1', 'c2'", and no rows gives "".
            sResult = sResult.Trim
            If Right(sResult, 1) = "," Then
                sResult = Left(sResult, Len(sResult) - 1)
            End If
            Return sResult
        Catch ex As Exception
            'Write data to log file
            objAppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error yields the same empty string as no matches, so callers cannot tell the two
            ' apart.
            Return ""
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function
End Class
