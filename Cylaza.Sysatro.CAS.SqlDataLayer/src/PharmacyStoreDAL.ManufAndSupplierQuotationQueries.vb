' Reads supplier and manufacturer quotations and active generic combinations from the database
' into DataTables. Each query method reuses the class-level connection and command. It sets the
' connection string, opens the connection, binds positional ? parameters in the order their
' markers appear in the SQL, loads a reader into a new DataTable, and disposes both shared objects
' in Finally. The master and detail queries take the same quotation serial number, so a caller can
' list saved quotations, pick a QUC_SLNO and then load its header and lines. A failure is logged
' with the current request URL and returns Nothing, which callers must tell apart from an empty
' table meaning no match.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.IO
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Quotation Post Low of Suppliers Area"

    ''' <summary>
    ''' Returns the header row for one quotation serial number, with supplier and manufacturer names
    ''' looked up and title-cased. No match yields an empty table, not Nothing. The argument is
    ''' trimmed before binding, so a padded key still matches, but a Nothing argument throws inside
    ''' Try and is logged.
    ''' </summary>
    Public Function GetManufAndSupplierWiseQutationMasterData(ByVal Quslno As String) As DataTable
        Dim _Str As String = ""
        Dim _Dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _Str = " SELECT QUD_DATE, "
            _Str &= "       SU_CODE, "
            ' Scalar subqueries rather than joins keep the header row even when SU_CODE or
            ' QUC_MFCODE has no matching row; the name column is then null.
            _Str &= "       (select initcap(SUPPLIER.SUC_NAME) from supplier where SUPPLIER.SU_CODE=QUOTATIONMASTSUPP.SU_CODE) SUC_NAME, "
            _Str &= "       QUC_MFCODE, "
            _Str &= "       (select initcap(MEDMANUF.MFC_DESC) from MEDMANUF where MEDMANUF.MF_CODE=QUOTATIONMASTSUPP.QUC_MFCODE) MFC_DESC, "
            _Str &= "       QUD_EXPIRY, "
            _Str &= "       QUC_DESC, "
            ' A null cancel flag is reported as 'N'.
            _Str &= "      nvl(QUC_CANCEL,'N') QUC_CANCEL, "
            _Str &= "       QUC_SLNO, "
            _Str &= "       QU_NO, "
            _Str &= "       US_CODE, "
            _Str &= "       QUC_FINYEAR, "
            _Str &= "       QUC_MHCODE, "
            _Str &= "       QUC_STCODE, "
            _Str &= "       QUN_AMOUNT, "
            _Str &= "       QUN_TAX, "
            ' Expiry is 'Y' only when the expiry day is before today, comparing whole days. An
            ' expiry two days ago gives sign(-2) = -1 and 'Y'; an expiry today gives sign(0) and
            ' 'N'. A null QUD_EXPIRY makes sign null, which matches no case, so decode falls to
            ' 'N'.
            _Str &= "       QUN_DISCOUNT ,decode(sign(trunc(QUD_EXPIRY)-trunc(sysdate)),-1,'Y','N') Expiry,"

            ' SelectionProcess counts the detail lines on which at least one of the four level
            ' user columns is filled. With three lines where only one has US_CODE_LV2 set, the
            ' value is 1. A quotation with no detail lines gives null, not 0, because SUM over no
            ' rows is null.
            _Str &= "         (SELECT SUM ( "
            _Str &= "                    CASE "
            _Str &= "                       WHEN    QUOTATIONDETLSUPP.US_CODE_LV1 IS NOT NULL "
            _Str &= "                            OR QUOTATIONDETLSUPP.US_CODE_LV2 IS NOT NULL "
            _Str &= "                            OR QUOTATIONDETLSUPP.US_CODE_LV3 IS NOT NULL "
            _Str &= "                            OR QUOTATIONDETLSUPP.US_CODE_LV4 IS NOT NULL "
            _Str &= "                       THEN "
            _Str &= "                          1 "
            _Str &= "                       ELSE "
            _Str &= "                          0 "
            _Str &= "                    END) "
            _Str &= "            FROM QUOTATIONDETLSUPP "
            _Str &= "           WHERE QUOTATIONDETLSUPP.QUC_SLNO = QUOTATIONMASTSUPP.QUC_SLNO) "
            _Str &= "            AS SelectionProcess "

            _Str &= "  FROM QUOTATIONMASTSUPP "

            _Str &= " WHERE QUC_SLNO = ? "

            _OleDbCommand.CommandText = _Str
            ' The command is shared, so parameters left from an earlier call are cleared before
            ' the single ? is bound.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("@QUC_SLNO", Quslno.Trim)
            Using _Reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_Reader)
            End Using

            Return _Dt
        Catch ex As Exception
            ' HttpContext.Current supplies the request URL for the log, so this handler relies on
            ' running inside a web request.
            _appSetting.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                                          & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " _
                                          & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Both shared objects are disposed after every call, successful or not. Each method in
            ' this class reassigns the connection string and reopens before use.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the item lines of one quotation, with item, manufacturer alias and tax details
    ''' looked up per line. Quantity, rate, discount and amount columns are wrapped in nvl, so a
    ''' null in any of them reads as 0.
    ''' </summary>
    Public Function GetManufAndSupplierWiseQutationDetailData(ByVal Quslno As String) As DataTable
        Dim _Str As String = ""
        Dim _Dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' rownum numbers rows as they are fetched, before any sort. Ordering by Slno ascending
            ' therefore returns them in that same numbering, starting at 1.
            _Str = " SELECT rownum Slno, IT_CODE, "
            _Str &= "       (SELECT INITCAP (MEDDESC.ITC_DESC) "
            _Str &= "          FROM meddesc "
            _Str &= "         WHERE meddesc.it_code = QUOTATIONDETLSUPP.IT_code) "
            _Str &= "          ITC_DESC, "
            _Str &= "       (SELECT ITC_STRENGTH "
            _Str &= "          FROM meddesc "
            _Str &= "         WHERE meddesc.it_code = QUOTATIONDETLSUPP.IT_code) "
            _Str &= "          ITC_STRENGTH, "
            _Str &= "       MF_CODE, "
            _Str &= "       (SELECT INITCAP (MEDMANUF.MFC_ALIAS) "
            _Str &= "          FROM medmanuf "
            _Str &= "         WHERE medmanuf.mf_code = QUOTATIONDETLSUPP.MF_CODE) "
            _Str &= "          MFC_ALIAS, "
            _Str &= "      nvl(QUN_ACCEPTQTY,0) QUN_ACCEPTQTY, "
            _Str &= "      nvl(QUN_FREEQTY,0) QUN_FREEQTY, "
            _Str &= "       nvl(QUN_RATE,0) QUN_RATE, "
            _Str &= "       TX_CODE, "
            _Str &= "       (SELECT INITCAP (TAX.TXC_DESC) "
            _Str &= "          FROM tax "
            _Str &= "         WHERE tax.tx_code = QUOTATIONDETLSUPP.TX_CODE) "
            _Str &= "          TXC_DESC, "
            ' Tax percentages default to 0 when TX_CODE is null or unmatched, while TXC_DESC and
            ' TXC_FREEQTYTAX stay null in that case.
            _Str &= "       nvl((SELECT TXN_PURPER "
            _Str &= "          FROM tax "
            _Str &= "         WHERE tax.tx_code = QUOTATIONDETLSUPP.TX_CODE),0) "
            _Str &= "          TXN_PURPER, "
            _Str &= "       nvl((SELECT TXN_MRPPER "
            _Str &= "          FROM tax "
            _Str &= "         WHERE tax.tx_code = QUOTATIONDETLSUPP.TX_CODE),0) "
            _Str &= "          TXN_MRPPER, "
            _Str &= "       (SELECT TXC_FREEQTYTAX "
            _Str &= "          FROM tax "
            _Str &= "         WHERE tax.tx_code = QUOTATIONDETLSUPP.TX_CODE) "
            _Str &= "          TXC_FREEQTYTAX, "
            _Str &= "     nvl(QUN_DISPER,0) QUN_DISPER, "
            _Str &= "       nvl(QUN_DISAMT,0) QUN_DISAMT, "
            _Str &= "       QUC_SLNO, "
            _Str &= "       nvl(QUC_CANCEL,'N') QUC_CANCEL, "
            _Str &= "       ITC_SLNO, "
            _Str &= "       OLDITCD, "
            _Str &= "       QUC_MHCODE, "
            _Str &= "       nvl(QUN_QTY,0) QUN_QTY, "
            ' The stored net amount is exposed under the column name VALUE.
            _Str &= "       nvl(QUN_NETAMT,0) VALUE, "
            _Str &= "       nvl(QUC_TAXONMRP,0) QUC_TAXONMRP, "
            _Str &= "       nvl(QUN_NETUNITRATE,0) QUN_NETUNITRATE, "
            _Str &= "       nvl(QUN_MRP,0) QUN_MRP, "
            _Str &= "       nvl(QUN_TAXPER,0) QUN_TAXPER, "
            _Str &= "       nvl(QUN_TAXAMT,0) QUN_TAXAMT, "
            ' The constants SAVED = 1 and REMOVED = 0 mark every line read from the database as
            ' saved and not removed.
            _Str &= "       1 SAVED, "
            _Str &= "       0 REMOVED "

            _Str &= "  FROM QUOTATIONDETLSUPP "

            _Str &= " WHERE QUOTATIONDETLSUPP.QUC_SLNO = ? order by Slno asc "


            _OleDbCommand.CommandText = _Str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("@QUC_SLNO", Quslno.Trim)
            Using _Reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_Reader)
            End Using

            Return _Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                                          & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " _
                                          & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists quotations for one store and one MhCode, newest first. Filter is appended verbatim
    ''' between the two bound conditions and ORDER BY. It must therefore begin with its own AND and
    ''' add no ? markers, since only two parameters are bound.
    ''' </summary>
    Public Function GetSavedManufAndSupplierWiseQuotations(ByVal Filter As String, ByVal StCode As String, ByVal MhCode As String) As DataTable
        Dim _Str As String = ""
        Dim _Dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' ROW_NUMBER uses the same ordering as the final ORDER BY, so Slno 1 is the first row
            ' returned. For two quotations on the same date, the higher QU_NO gets the lower Slno.
            _Str = " SELECT ROW_NUMBER() OVER (ORDER BY quotationmastsupp.QUD_DATE desc, quotationmastsupp.QU_NO desc) Slno, quotationmastsupp.QU_NO,trunc(QUD_EXPIRY) QUD_EXPIRY,nvl(QUN_AMOUNT,0) QUN_AMOUNT, "
            _Str &= "         quotationmastsupp.QUD_DATE, "
            _Str &= "         quotationmastsupp.SU_CODE, "
            _Str &= "         quotationmastsupp.QUC_DESC, "
            _Str &= "         nvl(quotationmastsupp.QUC_CANCEL,'N') QUC_CANCEL, "
            _Str &= "         quotationmastsupp.QUC_slno, "
            _Str &= "         quotationmastsupp.QUC_MFCODE, "
            _Str &= "         SUPPLIER.SUC_NAME, "
            _Str &= "         USERS.USC_NAME, "
            _Str &= "         MEDMANUF.MFC_DESC, "
            _Str &= "         (SELECT SUM ( "
            _Str &= "                    CASE "
            _Str &= "                       WHEN    QUOTATIONDETLSUPP.US_CODE_LV1 IS NOT NULL "
            _Str &= "                            OR QUOTATIONDETLSUPP.US_CODE_LV2 IS NOT NULL "
            _Str &= "                            OR QUOTATIONDETLSUPP.US_CODE_LV3 IS NOT NULL "
            _Str &= "                            OR QUOTATIONDETLSUPP.US_CODE_LV4 IS NOT NULL "
            _Str &= "                       THEN "
            _Str &= "                          1 "
            _Str &= "                       ELSE "
            _Str &= "                          0 "
            _Str &= "                    END) "
            _Str &= "            FROM QUOTATIONDETLSUPP "
            _Str &= "           WHERE QUOTATIONDETLSUPP.QUC_SLNO = QUOTATIONMASTSUPP.QUC_SLNO) "
            _Str &= "            AS SelectionProcess ,decode(sign(trunc(QUD_EXPIRY)-trunc(sysdate)),-1,'Y','N') Expiry,"
            _Str &= "     (SELECT INITCAP (MEDMANUF.MFC_DESC)  "
            _Str &= "     FROM medmanuf"
            _Str &= "     WHERE MEDMANUF.MF_CODE = quotationmastsupp.QUC_MFCODE ) MFC_DESC,"

            _Str &= "   (select initcap(SUPPLIER.SUC_NAME ) from supplier where SUPPLIER.SU_CODE=quotationmastsupp.SU_CODE) SUC_NAME"
            _Str &= "    FROM quotationmastsupp, "
            _Str &= "         SUPPLIER, "
            _Str &= "         USERS, "
            _Str &= "         MEDMANUF "
            ' USERS is an inner join, so a quotation whose US_CODE has no user row is left out.
            ' SUPPLIER and MEDMANUF use (+) outer joins, so a quotation with only a supplier or
            ' only a manufacturer still appears.
            _Str &= "   WHERE     quotationmastsupp.US_CODE = USERS.US_CODE "
            _Str &= "         AND supplier.su_code(+) = quotationmastsupp.su_code "
            _Str &= "         AND medmanuf.mf_code(+) = quotationmastsupp.QUC_MFCODE "
            _Str &= "         AND quotationmastsupp.quc_stcode = ? "
            _Str &= "         AND quotationmastsupp.quc_mhcode = ? "

            If Filter.Trim.Length > 0 Then
                _Str &= Filter
            End If

            _Str &= " ORDER BY quotationmastsupp.QUD_DATE desc, quotationmastsupp.QU_NO desc "

            _OleDbCommand.CommandText = _Str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("@QUC_STCODE", StCode.Trim())
            ' A Nothing MhCode is bound as an empty string. StCode is trimmed directly, so Nothing
            ' there throws inside Try and is logged.
            _OleDbCommand.Parameters.AddWithValue("@QUC_MHCODE", If(MhCode, ""))

            Using _Reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_Reader)
            End Using

            Return _Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                                          & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " _
                                          & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns active generic combinations ordered by description, optionally narrowed to those
    ''' whose description contains the search text regardless of case. An empty or blank SearchVal
    ''' returns every active row.
    ''' </summary>
    Public Function GetGeneric(Optional ByVal SearchVal As String = "") As DataTable

        Dim _Str As String = ""
        Dim _Dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Parameters are cleared before the optional ones are added, since the shared command
            ' may still hold parameters from an earlier call.
            _OleDbCommand.Parameters.Clear()

            _Str = "   SELECT  MEDGENCOMB.CM_CODE ,  MEDGENCOMB.CMC_DESC , MEDGENCOMB.CMC_ALIAS "
            _Str &= "    FROM  MEDGENCOMB    WHERE cmc_status = 'Y' "
            If (Len(Trim(SearchVal)) > 0) Then
                ' The trimmed, upper-cased search text is wrapped in % on both sides, so "para"
                ' matches any description containing PARA. Each ? takes its own bound value in
                ' marker order, so the same text is added twice.
                _Str &= "AND (upper(CMC_DESC) like '%' || ? || '%' or upper(CMC_DESC) like '%' || ? || '%' )"
                _OleDbCommand.Parameters.AddWithValue("@SEARCH1", Trim(SearchVal).ToUpper)
                _OleDbCommand.Parameters.AddWithValue("@SEARCH2", Trim(SearchVal).ToUpper)
            End If
            _Str &= " ORDER BY  MEDGENCOMB.CMC_DESC  "

            _OleDbCommand.CommandText = _Str

            Using _Reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                _Dt.Load(_Reader)
            End Using

            Return _Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                                          & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " _
                                          & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


End Class
