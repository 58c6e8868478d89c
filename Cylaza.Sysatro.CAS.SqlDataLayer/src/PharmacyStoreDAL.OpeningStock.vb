' Reads and writes a pharmacy store's opening-stock records in an Oracle database through OLE DB.
' It offers lookups for manufacturer details, active tax codes and an item's batch-required
' setting, plus loading and saving of opening-stock lines. Each method opens its own connection
' from AppSettings and binds values through positional '?' parameters; on failure it logs the
' error with the request URL and returns Nothing or False. SaveOpeningStock handles a list of DTOs
' in one transaction, choosing insert, conditional update or delete per line. GetOpeningStock
' returns rows whose Saved and Removed columns feed that choice.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class PharmacyStoreDAL

#Region "Opening Stock"
    ''' <summary>
    ''' Despite the SearchVal name, this is an exact match on MF_CODE, so it yields the one
    ''' manufacturer with that code, or an empty table if none matches. Oracle's initcap capitalises
    ''' the first letter of each word in the description and address lines; email and phone come
    ''' back unchanged.
    ''' </summary>
    Public Function GetManuf(Optional ByVal SearchVal As String = "") As DataTable
        Dim ds As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim query As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con

            query = "   SELECT initcap(MEDMANUF.MFC_DESC) MFC_DESC, "
            query = query & "  (MEDMANUF.MFC_EMAIL) MFC_EMAIL, "
            query = query & "   (MEDMANUF.MFC_PHONE) MFC_PHONE, "
            query = query & "    initcap(MEDMANUF.MFC_ADD1) MFC_ADD1, "
            query = query & "    initcap(MEDMANUF.MFC_ADD2) MFC_ADD2, "
            query = query & "    initcap(MEDMANUF.MFC_ADD3) MFC_ADD3, "
            query = query & "    initcap(MEDMANUF.MFC_ADD4) MFC_ADD4 "
            query = query & "    FROM MEDMANUF "
            query = query & "   WHERE   MEDMANUF.MF_CODE=? "
            cmd.Parameters.Clear()
            ' OLE DB binds '?' placeholders by position, not by name, so the parameter name is
            ' only a label; a Nothing argument is sent as an empty string.
            cmd.Parameters.AddWithValue("MF_CODE", If(SearchVal, ""))
            cmd.CommandText = query
            Using dr As OleDbDataReader = cmd.ExecuteReader()

                ds.Load(dr)

            End Using
            Return ds
        Catch ex As Exception
            ' Every method here logs the same way: declaring type, method name, message and the
            ' current request's raw URL, then returns Nothing, so callers must test for Nothing
            ' rather than catch.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns at most 50 active taxes whose description contains the search text in any letter
    ''' case, sorted by description.
    ''' </summary>
    Public Function GetTax(Optional ByVal SearchVal As String = "") As DataTable
        Dim ds As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim query As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con

            query = " SELECT TAX.TX_CODE, "
            query = query & "         TAX.TXC_DESC, "
            query = query & "         NVL (TAX.TXN_PURPER, 0) TXN_PURPER, "
            query = query & "         NVL (TAX.TXN_SALPER, 0) TXN_SALPER, "
            ' The MRP percentage is reported only when the tax is flagged for MRP calculation: a
            ' null or 'N' flag gives 0, any other flag gives txn_mrpper or 0 if that is null.
            query = query & "         DECODE (NVL (TXC_purtaxcalforMRP, 'N'), 'N', 0, NVL (txn_mrpper, 0)) "
            query = query & "            TXN_MRPPER, "
            query = query & "         txc_alias, "
            query = query & "         NVL (TXC_FREEQTYTAX, 'Y') TXC_FREEQTYTAX "
            query = query & "    FROM TAX "
            query = query & "   WHERE (TAX.TXC_STATUS = 'Y') "
            query = query & "   And  upper(TAX.TXC_DESC) Like '%' || ? || '%' "
            query = query & "  ORDER BY TAX.TXC_DESC ASC "
            ' ROWNUM is applied in an outer query because Oracle assigns ROWNUM before ORDER BY;
            ' wrapping keeps the first 50 rows of the sorted list rather than 50 arbitrary rows.
            query = "SELECT * FROM (" & query & ") WHERE ROWNUM <= 50"
            cmd.Parameters.AddWithValue("TXC_DESC", SearchVal.ToUpper())
            cmd.CommandText = query
            Using dr As OleDbDataReader = cmd.ExecuteReader()

                ds.Load(dr)

            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True after committing every line, or False after rolling all of them back, so a
    ''' failure on any one DTO leaves none of the list saved. The connection open and
    ''' BeginTransaction happen before the Try, so exceptions there reach the caller instead of
    ''' producing False. The DTOs are changed in place (Flag, ITC_DOCNO, strip, pack, batch and
    ''' expiry), and callers can read those values after the call.
    ''' </summary>
    Public Function SaveOpeningStock(ByVal OpeningStockList As List(Of OpeningStockDTO))
        Dim objAppsettings As New AppSettings
        Dim objOleDBTransaction As OleDbTransaction
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim dtOpStock As New DataTable
        Dim dtMedDesc As New DataTable
        Dim sql As String = ""
        Dim docno As String = ""
        Dim isEditable As String = ""
        con.ConnectionString = objAppsettings.GetConnectionString
        con.Open()
        cmd.Connection = con
        ' The command is bound to the transaction once and reused for every statement in the loop,
        ' so each query and write below joins the same unit of work.
        objOleDBTransaction = con.BeginTransaction
        cmd.Transaction = objOleDBTransaction
        Try
            ' Each DTO goes down one of three paths: not yet saved is inserted, saved and not
            ' removed is updated if still editable, and removed is deleted.
            For Each OST As OpeningStockDTO In OpeningStockList

                sql = ""

                sql = "   SELECT "
                sql = sql & "         PSTMEDSTOCK.IT_CODE, "
                sql = sql & "         PSTMEDSTOCK.ITC_BATCHNO, "
                sql = sql & "         PSTMEDSTOCK.ITN_MRP, "
                sql = sql & "         PSTMEDSTOCK.ITN_STRIP, "
                sql = sql & "         PSTMEDSTOCK.ITN_QTY, "
                sql = sql & "         PSTMEDSTOCK.SU_CODE, "
                sql = sql & "         PSTMEDSTOCK.ITC_DOCNO, "
                sql = sql & "         PSTMEDSTOCK.ITD_DOCDT, "
                sql = sql & "         PSTMEDSTOCK.ITC_DOCTYPE, "
                sql = sql & "         PSTMEDSTOCK.ITC_SLNO, "
                sql = sql & "         PSTMEDSTOCK.ITN_PRATE, "
                sql = sql & "         PSTMEDSTOCK.ITN_PACK, "
                sql = sql & "         PSTMEDSTOCK.TX_CODE, "
                sql = sql & "         PSTMEDSTOCK.ITC_PURTYPE, "
                sql = sql & "         PSTMEDSTOCK.ITC_MRPTYPE, "
                sql = sql & "         PSTMEDSTOCK.ITN_ORIGINALMRP "
                sql = sql & "    FROM PSTMEDSTOCK "
                ' Reads the existing opening-type ('O') stock rows for this item and store,
                ' earliest expiry first, only to decide the flag below.
                sql = sql & "   WHERE     (PSTMEDSTOCK.ITC_DOCTYPE = 'O') "
                sql = sql & "         AND (PSTMEDSTOCK.IT_CODE = ?) "
                sql = sql & "         AND PSTMEDSTOCK.ST_CODE = ? "
                sql = sql & "ORDER BY PSTMEDSTOCK.IT_CODE ASC, PSTMEDSTOCK.ITD_EXPDATE ASC "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("IT_CODE", If(OST.ItemCode, ""))
                cmd.Parameters.AddWithValue("ST_CODE", If(OST.StoreCode, ""))
                cmd.CommandText = sql
                ' The shared DataTable is cleared before each load so rows from the previous item
                ' do not remain.
                dtOpStock.Clear()
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtOpStock.Load(dr)
                End Using


                ' The flag is "N" when the item has no opening stock row or when the first row
                ' (earliest expiry) has the same quantity as entered, and "Y" otherwise. For
                ' example, existing quantity 10 and entered 12 gives "Y"; entered 10 gives "N".
                If dtOpStock.Rows.Count <= 0 Or dtOpStock Is Nothing Then
                    OST.Flag = "N"
                ElseIf dtOpStock.Rows(0)("ITN_QTY") = OST.Qty Then
                    OST.Flag = "N"
                Else
                    OST.Flag = "Y"
                End If

                If OST.Saved = False Then

                    cmd.Parameters.Clear()
                    sql = " SELECT MIN (ITD_MONDATE) "
                    sql = sql & "  FROM MONPSTCLOSESTOCK "
                    sql = sql & " WHERE ST_CODE = '" + OST.StoreCode + "' "
                    ' Only this statement is executed; the scalar it returns becomes the base for
                    ' the new document number.
                    sql = "SELECT FB_LSTOPDCNO FROM DUAL"
                    cmd.CommandText = sql
                    Dim openningdocno As String = cmd.ExecuteScalar()
                    OST.ITC_DOCNO = openningdocno + 1
                    OST.ITC_DOCNO = OST.ITC_DOCNO.PadLeft(10, "0")

                    ' Pack and strip sizes are taken from the item master, with 0 for nulls, and
                    ' overwrite whatever the DTO carried. If the item has no master row, the DTO's
                    ' own values are kept.
                    sql = " SELECT NVL(MEDDESC.ITN_PACK,0)ITN_PACK,NVL(MEDDESC.ITN_STRIP,0)ITN_STRIP, MEDCATEGORY.MCC_BATCHRQD "
                    sql = sql & "  FROM MEDDESC, MEDCATEGORY "
                    sql = sql & " WHERE MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE AND MEDDESC.IT_CODE = ?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("IT_CODE", If(OST.ItemCode, ""))
                    cmd.CommandText = sql
                    dtMedDesc.Clear()
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dtMedDesc.Load(dr)
                    End Using

                    If dtMedDesc.Rows.Count > 0 Then
                        OST.ITN_STRIP = dtMedDesc.Rows(0)("ITN_STRIP")
                        OST.ITN_PACK = dtMedDesc.Rows(0)("ITN_PACK")
                    End If

                    ' Items whose category needs no batch get the document number as their batch
                    ' number and an expiry exactly ten years after the document date, so both
                    ' NOT-empty columns still receive values.
                    If OST.BatchReqd = "N" Then
                        OST.BatchNo = OST.ITC_DOCNO
                        OST.ExpDate = OST.DocDate.AddYears(10)
                    End If

                    sql = " INSERT INTO PSTMEDSTOP (SU_CODE, "
                    sql = sql & "                        ITC_BATCHNO, "
                    sql = sql & "                        ITD_EXPDATE, "
                    sql = sql & "                        ITN_QTY, "
                    sql = sql & "                        ITC_PURTYPE, "
                    sql = sql & "                        ITN_PRATE, "
                    sql = sql & "                        ITC_MRPTYPE, "
                    sql = sql & "                        ITN_MRP, "
                    sql = sql & "                        TX_CODE, "
                    sql = sql & "                        ITN_STRIP, "
                    sql = sql & "                        ITC_DOCNO, "
                    sql = sql & "                        ITN_PACK, "
                    sql = sql & "                        IT_CODE, "
                    sql = sql & "                        ITD_DOCDT, "
                    sql = sql & "                        ITC_DOCTYPE, "
                    sql = sql & "                        ITC_SLNO, "
                    sql = sql & "                        ITC_FLAG, "
                    sql = sql & "                        MCC_BATCHRQD, "
                    sql = sql & "                        ST_CODE, "
                    sql = sql & "                        STC_MHCODE, "
                    sql = sql & "                       ITN_ORIGINALMRP) "
                    sql = sql & "     VALUES (?, "
                    sql = sql & "           ?, "
                    ' Dates are written into the SQL text, formatted with the invariant culture as
                    ' dd/MM/yyyy, and parsed with the same mask by to_date. This makes the result
                    ' independent of the web server's and the database session's date settings.
                    sql = sql & "             to_date('" & OST.ExpDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sql = sql & "             ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             ?, "
                    sql = sql & "              ?, "
                    sql = sql & "              ?, "
                    sql = sql & "              ?, "
                    sql = sql & "              ?, "
                    sql = sql & "              ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             to_date('" & OST.DocDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    ' The document type is fixed as 'O', matching the 'O' filter used by every
                    ' other opening-stock query in this class.
                    sql = sql & "             'O', "
                    sql = sql & "            ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             ?, "
                    sql = sql & "             ?) "
                    cmd.Parameters.Clear()
                    ' These AddWithValue calls must stay in the same order as the '?' placeholders
                    ' in the column list, skipping the two date columns and ITC_DOCTYPE, which are
                    ' written as literals.
                    cmd.Parameters.AddWithValue("SU_CODE", If(OST.SupplierCode, ""))
                    cmd.Parameters.AddWithValue("ITC_BATCHNO", OST.BatchNo.Trim)
                    cmd.Parameters.AddWithValue("ITN_QTY", ParamOrNull(OST.Qty))
                    cmd.Parameters.AddWithValue("ITC_PURTYPE", ParamOrNull(OST.PurType))
                    cmd.Parameters.AddWithValue("ITN_PRATE", ParamOrNull(OST.PurRate))
                    cmd.Parameters.AddWithValue("ITC_MRPTYPE", ParamOrNull(OST.MrpType))
                    cmd.Parameters.AddWithValue("ITN_MRP", ParamOrNull(OST.Mrp))
                    cmd.Parameters.AddWithValue("TX_CODE", If(OST.TaxCode, ""))
                    cmd.Parameters.AddWithValue("ITN_STRIP", ParamOrNull(OST.ITN_STRIP))
                    cmd.Parameters.AddWithValue("ITC_DOCNO", If(OST.ITC_DOCNO, ""))
                    cmd.Parameters.AddWithValue("ITN_PACK", ParamOrNull(OST.ITN_PACK))
                    cmd.Parameters.AddWithValue("IT_CODE", If(OST.ItemCode, ""))
                    ' The serial number is left-padded to three characters, so "7" is stored as
                    ' "007".
                    cmd.Parameters.AddWithValue("ITC_SLNO", OST.SlNo.PadLeft(3, "0"))
                    cmd.Parameters.AddWithValue("ITC_FLAG", ParamOrNull(OST.Flag))
                    cmd.Parameters.AddWithValue("MCC_BATCHRQD", ParamOrNull(OST.BatchReqd))
                    cmd.Parameters.AddWithValue("ST_CODE", If(OST.StoreCode, ""))
                    cmd.Parameters.AddWithValue("STC_MHCODE", If(OST.HoCode, ""))
                    cmd.Parameters.AddWithValue("ITN_ORIGINALMRP", ParamOrNull(OST.OriginalMrp))
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                ElseIf OST.Removed = False Then
                    ' Before updating, it checks that the matching stock row still has the same
                    ' quantity as the opening row. 'N' means stock has moved since the opening
                    ' entry, and the update is skipped.
                    isEditable = "Y"
                    sql = "SELECT "
                    sql = sql & "  CASE "
                    sql = sql & "    WHEN PSTMEDSTOCK.ITN_QTY <> PSTMEDSTOP.ITN_QTY "
                    sql = sql & "    THEN 'N' "
                    sql = sql & "    ELSE 'Y' "
                    sql = sql & "  END ISEDITABLE "
                    sql = sql & " FROM PSTMEDSTOP, "
                    sql = sql & "  pstmedstock, "
                    sql = sql & "  SUPPLIER, "
                    sql = sql & "  TAX "
                    sql = sql & " WHERE PSTMEDSTOP.SU_CODE  =SUPPLIER.SU_CODE "
                    sql = sql & " AND pstmedstop.it_code    =pstmedstock.it_code "
                    sql = sql & " AND pstmedstop.ITC_DOCTYPE=pstmedstock.ITC_DOCTYPE "
                    sql = sql & " AND pstmedstop.ITC_DOCNO  =pstmedstock.ITC_DOCNO "
                    sql = sql & " AND pstmedstop.ITC_SLNO   =pstmedstock.ITC_SLNO "
                    sql = sql & " AND pstmedstop.ST_CODE    =pstmedstock.ST_CODE "
                    sql = sql & " AND PSTMEDSTOP.TX_CODE    =TAX.TX_CODE(+) "
                    sql = sql & " AND pstmedstop.ITC_DOCNO=?"
                    sql = sql & "  AND pstmedstop.ITC_DOCTYPE=  'O' "
                    sql = sql & " AND pstmedstop.ST_CODE= ? "
                    sql = sql & " AND pstmedstop.STC_MHCODE=? "
                    sql = sql & "  AND pstmedstop.IT_CODE=? "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("ITC_DOCNO", If(OST.ITC_DOCNO, ""))
                    cmd.Parameters.AddWithValue("ST_CODE", If(OST.StoreCode, ""))
                    cmd.Parameters.AddWithValue("STC_MHCODE", If(OST.HoCode, ""))
                    cmd.Parameters.AddWithValue("IT_CODE", If(OST.ItemCode, ""))
                    cmd.CommandText = sql
                    ' Concatenating with "" turns a missing result into an empty string, so when
                    ' no joined row exists (for example, no supplier or stock match), isEditable
                    ' is neither "Y" nor null and no update runs.
                    isEditable = cmd.ExecuteScalar & ""
                    If isEditable = "Y" Then
                        sql = ""
                        ' The rows are keyed by document number, type 'O', store, head-office code
                        ' and item code; the DTO must therefore carry the ITC_DOCNO it was loaded
                        ' with, not a newly generated one.
                        sql = "UPDATE PSTMEDSTOP SET SU_CODE=?, "
                        sql = sql & " ITC_BATCHNO=?,"
                        sql = sql & " ITD_EXPDATE=to_date('" & OST.ExpDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        sql = sql & " ITN_QTY= ?,  "
                        sql = sql & " ITC_PURTYPE=   ?,  "
                        sql = sql & " ITN_PRATE=?, "
                        sql = sql & " ITC_MRPTYPE= ?,  "
                        sql = sql & " ITN_MRP=?,  "
                        sql = sql & "ITN_ORIGINALMRP=?, "
                        sql = sql & " TX_CODE=?,  "
                        sql = sql & " ITN_STRIP=  ?,  "
                        sql = sql & " ITN_PACK= ?,  "
                        sql = sql & " IT_CODE= ?,  "
                        sql = sql & " ITD_DOCDT=to_date('" & OST.DocDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        sql = sql & " ITC_FLAG= ?,  "
                        sql = sql & " MCC_BATCHRQD= ?  "
                        sql = sql & " WHERE ITC_DOCNO=?"
                        sql = sql & "  AND ITC_DOCTYPE=  'O' "
                        sql = sql & " AND ST_CODE= ? "
                        sql = sql & " AND STC_MHCODE=? "
                        sql = sql & "  AND IT_CODE=? "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("SU_CODE", If(OST.SupplierCode, ""))
                        cmd.Parameters.AddWithValue("ITC_BATCHNO", OST.BatchNo.Trim)
                        cmd.Parameters.AddWithValue("ITN_QTY", ParamOrNull(OST.Qty))
                        cmd.Parameters.AddWithValue("ITC_PURTYPE", ParamOrNull(OST.PurType))
                        cmd.Parameters.AddWithValue("ITN_PRATE", ParamOrNull(OST.PurRate))
                        cmd.Parameters.AddWithValue("ITC_MRPTYPE", ParamOrNull(OST.MrpType))
                        cmd.Parameters.AddWithValue("ITN_MRP", ParamOrNull(OST.Mrp))
                        cmd.Parameters.AddWithValue("ITN_ORIGINALMRP", ParamOrNull(OST.OriginalMrp))
                        cmd.Parameters.AddWithValue("TX_CODE", If(OST.TaxCode, ""))
                        cmd.Parameters.AddWithValue("ITN_STRIP", ParamOrNull(OST.ITN_STRIP))
                        cmd.Parameters.AddWithValue("ITN_PACK", ParamOrNull(OST.ITN_PACK))
                        cmd.Parameters.AddWithValue("IT_CODE", If(OST.ItemCode, ""))
                        cmd.Parameters.AddWithValue("ITC_FLAG", ParamOrNull(OST.Flag))
                        cmd.Parameters.AddWithValue("MCC_BATCHRQD", ParamOrNull(OST.BatchReqd))
                        cmd.Parameters.AddWithValue("ITC_DOCNO", If(OST.ITC_DOCNO, ""))
                        cmd.Parameters.AddWithValue("ST_CODE", If(OST.StoreCode, ""))
                        cmd.Parameters.AddWithValue("STC_MHCODE", If(OST.HoCode, ""))
                        ' The different parameter name is harmless because binding is positional;
                        ' what matters is that this last value fills the IT_CODE placeholder in
                        ' the WHERE clause.
                        cmd.Parameters.AddWithValue("WHERE_IT_CODE", If(OST.ItemCode, ""))
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    End If

                Else

                    sql = ""
                    ' Removes the opening line by the same five-part key the update uses; no row
                    ' found simply deletes nothing and raises no error.
                    sql = "DELETE FROM PSTMEDSTOP "
                    sql = sql & " WHERE ITC_DOCNO=?"
                    sql = sql & " AND ITC_DOCTYPE=  'O' "
                    sql = sql & "AND ST_CODE= ? "
                    sql = sql & "AND STC_MHCODE=? "
                    sql = sql & "  AND IT_CODE=? "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("ITC_DOCNO", If(OST.ITC_DOCNO, ""))
                    cmd.Parameters.AddWithValue("ST_CODE", If(OST.StoreCode, ""))
                    cmd.Parameters.AddWithValue("STC_MHCODE", If(OST.HoCode, ""))
                    cmd.Parameters.AddWithValue("IT_CODE", If(OST.ItemCode, ""))
                    cmd.CommandText = sql
                    Dim res As Integer = cmd.ExecuteNonQuery
                End If

            Next
            objOleDBTransaction.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes every insert, update and delete made for earlier DTOs in the list,
            ' not just the one that failed.
            objOleDBTransaction.Rollback()
            objAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each opening-stock line for the item and store, joined to its stock row and
    ''' supplier. The tax join is an outer join, so lines with no tax code still appear with null
    ''' tax columns. Lines with no matching supplier or stock row are left out.
    ''' </summary>
    Public Function GetOpeningStock(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim ds As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim query As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            query = "SELECT PSTMEDSTOP.SU_CODE SupplierCode, "
            query = query & "  PSTMEDSTOP.ITC_BATCHNO BatchNo, "
            query = query & "  PSTMEDSTOP.ITD_EXPDATE ExpDate, "
            query = query & "  PSTMEDSTOP.ITN_QTY Qty, "
            query = query & "  PSTMEDSTOP.ITC_PURTYPE RateUnitID , "
            query = query & "  ( "
            ' Unit codes B, N and P become the labels Box, No and Pack; any other code gives a
            ' null label while the raw code stays in RateUnitID or MrpUnitID.
            query = query & "  CASE PSTMEDSTOP.ITC_PURTYPE "
            query = query & "    WHEN 'B' "
            query = query & "    THEN 'Box' "
            query = query & "    WHEN 'N' "
            query = query & "    THEN 'No' "
            query = query & "    WHEN 'P' "
            query = query & "    THEN 'Pack' "
            query = query & "  END) RateUnit, "
            query = query & "  PSTMEDSTOP.ITN_PRATE Rate, "
            query = query & "  PSTMEDSTOP.ITC_MRPTYPE MrpUnitID , "
            query = query & "  ( "
            query = query & "  CASE PSTMEDSTOP.ITC_MRPTYPE "
            query = query & "    WHEN 'B' "
            query = query & "    THEN 'Box' "
            query = query & "    WHEN 'N' "
            query = query & "    THEN 'No' "
            query = query & "    WHEN 'P' "
            query = query & "    THEN 'Pack' "
            query = query & "  END) MrpUnit, "
            query = query & "  PSTMEDSTOP.ITN_MRP Mrp, "
            query = query & "  PSTMEDSTOP.TX_CODE TaxId, "
            query = query & "  PSTMEDSTOP.ITN_STRIP, "
            query = query & "  PSTMEDSTOP.ITC_DOCNO, "
            query = query & "  PSTMEDSTOP.ITN_PACK, "
            query = query & "  PSTMEDSTOP.IT_CODE , "
            query = query & "  PSTMEDSTOP.ITD_DOCDT, "
            query = query & "  PSTMEDSTOP.ITC_DOCTYPE, "
            query = query & "  PSTMEDSTOP.ITC_SLNO, "
            query = query & "  PSTMEDSTOP.ITC_FLAG, "
            query = query & "  PSTMEDSTOP.MCC_BATCHRQD, "
            query = query & "  PSTMEDSTOP.ST_CODE, "
            query = query & "  PSTMEDSTOP.stc_mhcode, "
            query = query & "  SUPPLIER.SUC_NAME Supplier, "
            query = query & "  TAX.TXC_DESC Tax, "
            ' The constants 1 and 0 fill the Saved and Removed fields that SaveOpeningStock
            ' branches on, so a row sent back unchanged takes its update path rather than the
            ' insert path.
            query = query & "  1 Saved, "
            query = query & "  0 Removed, "
            query = query & "  PSTMEDSTOCK.ITN_QTY STOCKQTY, "
            query = query & "  PSTMEDSTOP.ITN_QTY, "
            ' ISEDITABLE uses the same quantity comparison as SaveOpeningStock's pre-update check,
            ' so the screen can disable lines that the save would skip anyway.
            query = query & "  CASE "
            query = query & "    WHEN PSTMEDSTOCK.ITN_QTY <> PSTMEDSTOP.ITN_QTY "
            query = query & "    THEN 'N' "
            query = query & "    ELSE 'Y' "
            query = query & "  END ISEDITABLE ,"
            query = query & "  PSTMEDSTOP.ITN_ORIGINALMRP OriginalMrp, "
            query = query & "  TAX.TXN_PURPER PurTaxPer, "
            query = query & "  TAX.TXN_SALPER SalTaxPer, "
            query = query & "  TAX.TXN_MRPPER MrpTaxPer, "
            query = query & "  TAX.TXC_ALIAS TaxAlias, "
            query = query & "  TAX.TXC_FREEQTYTAX FreeQtyTaxReq "
            query = query & " FROM PSTMEDSTOP, "
            query = query & "  pstmedstock, "
            query = query & "  SUPPLIER, "
            query = query & "  TAX "
            query = query & "WHERE PSTMEDSTOP.SU_CODE  =SUPPLIER.SU_CODE "
            query = query & "AND pstmedstop.it_code    =pstmedstock.it_code "
            query = query & "AND pstmedstop.ITC_DOCTYPE=pstmedstock.ITC_DOCTYPE "
            query = query & "AND pstmedstop.ITC_DOCNO  =pstmedstock.ITC_DOCNO "
            query = query & "AND pstmedstop.ITC_SLNO   =pstmedstock.ITC_SLNO "
            query = query & "AND pstmedstop.ST_CODE    =pstmedstock.ST_CODE "
            query = query & "AND PSTMEDSTOP.TX_CODE    =TAX.TX_CODE(+) "
            query = query & "AND (PSTMEDSTOP.IT_CODE   = ? "
            query = query & "AND PSTMEDSTOP.ST_CODE    = ?) "
            cmd.Parameters.AddWithValue("IT_CODE", If(ItemCode, ""))
            cmd.Parameters.AddWithValue("ST_CODE", If(StoreCode, ""))
            cmd.CommandText = query
            Using dr As OleDbDataReader = cmd.ExecuteReader()

                ds.Load(dr)

            End Using
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the category's batch-required flag for the item, with 'N' when the flag is null.
    ''' When the item or its category is missing, ExecuteScalar yields Nothing and that is returned.
    ''' </summary>
    Public Function GetBatchRequired(ByVal ItemCode As String) As String
        Dim ds As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim query As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            query = "SELECT nvl(MCC_BATCHRQD,'N') MCC_BATCHRQD "
            query = query & "FROM MEDDESC, "
            query = query & "  MEDCATEGORY "
            query = query & "WHERE MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            query = query & "AND MEDDESC.IT_CODE  =?"
            cmd.Parameters.AddWithValue("IT_CODE", If(ItemCode, ""))
            cmd.CommandText = query
            Dim ID As Object = cmd.ExecuteScalar
            Return ID
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' AddWithValue with a Nothing value leaves the OLE DB parameter without a value, so Nothing is
    ''' replaced with DBNull.Value to write an SQL NULL instead; any other value passes through
    ''' unchanged.
    ''' </summary>
    Private Shared Function ParamOrNull(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        Return value
    End Function


#End Region


End Class
