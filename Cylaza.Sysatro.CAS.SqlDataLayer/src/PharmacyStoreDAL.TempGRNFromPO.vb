' Runs one SQL query over OLE DB that returns the purchase-order detail lines still open for goods
' receipt, joined with item, tax and category data and using Oracle-style functions (NVL,
' to_char). The method works on the class's shared connection and command fields: it sets the
' connection string, opens the connection, builds the SQL text, binds one positional parameter per
' PO serial number and loads the rows into a DataTable. On any exception it logs the error and
' returns Nothing instead of throwing. The Finally block disposes both shared objects whether the
' query succeeds or fails.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.DBTableType
Imports Cylaza.Sysatro.CAS.SqlDataLayer.Utility

Partial Public Class PharmacyStoreDAL

#Region "Private declarations"
#End Region

#Region "Public methods"

#Region "Function with Object return type"
    ''' <summary>
    ''' This Function Get PO Details For Process Temporary GRN From PO
    ''' </summary>
    ''' <param name="PoslNo">Indicates Poslno</param>
    ''' <param name="Type">Indicates Type</param>
    ''' <returns>DataTable result</returns>      
    Public Function GetDetailsForProcessTempGRNFromPO(ByVal PoslNo As String, Optional Type As String = "") As DataTable
        ' The statement is built piece by piece, so order matters: the IN list and the optional
        ' Type filter sit inside a parenthesis that opens with the IN clause and closes just
        ' before ORDER BY.
        Dim pstrSql As String = ""
        Dim dt As DataTable
        dt = New DataTable()
        Try
            ' The connection string is set again on every call because the connection is a class
            ' field, and the Finally block disposes it.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' ROW_NUMBER uses the same order as the final ORDER BY (PO serial, then PDN_ORDER), so
            ' SLNO runs 1, 2, 3… across all requested POs in display order.
            pstrSql = "   SELECT ROW_NUMBER() OVER (ORDER BY PORDMAST.POC_SLNO,PDN_ORDER ASC) SLNO, PORDDETL.PO_NO docno, "

            pstrSql = pstrSql & "         to_char(PORDDETL.POD_DATE,'dd/MM/yyyy') grd_docdt, "

            pstrSql = pstrSql & "         PORDDETL.POC_SLNO DocSlno, "

            pstrSql = pstrSql & "         PORDDETL.IT_CODE, "

            pstrSql = pstrSql & "         PORDDETL.PDN_QTY ,PORDDETL.ITC_PURTYPE, "

            pstrSql = pstrSql & "         PORDDETL.PDN_FREE,PORDDETL.ITC_FRETYPE, "

            pstrSql = pstrSql & "         PORDDETL.PDN_RATE, "

            pstrSql = pstrSql & "         PORDDETL.PDN_MRP, "

            pstrSql = pstrSql & "         PORDDETL.PDN_DISPER, "

            pstrSql = pstrSql & "         PORDDETL.PDN_VALUE, "

            pstrSql = pstrSql & "         PORDDETL.PDN_DISAMT, "

            pstrSql = pstrSql & "         PORDDETL.PDN_SUPQTY, "

            pstrSql = pstrSql & "         PORDDETL.PDN_SUPFRQTY, "

            pstrSql = pstrSql & "         PORDDETL.POC_CANCEL, "

            pstrSql = pstrSql & "         PORDDETL.TX_CODE, "

            ' NVL turns null GST, MRP and amount columns into 0, and null flags into 'N', so
            ' callers can do arithmetic and comparisons without null checks.
            pstrSql = pstrSql & "                MEDDESC.ITN_LPRATE,nvl(PORDDETL.PDN_ORIGINALMRP,0) POOrginalMRP,NVL(MEDDESC.ITN_CGSTPER,0)ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER,  "

            pstrSql = pstrSql & "       NVL(PORDDETL.PDN_SGSTPER,0) PDN_SGSTPER, NVL(PORDDETL.PDN_CGSTPER,0) PDN_CGSTPER, NVL(PORDDETL.PDN_SGSTAMT ,0) PDN_SGSTAMT, NVL(PORDDETL.PDN_CGSTAMT,0) PDN_CGSTAMT, NVL(PORDDETL.PDN_IGSTPER,0) PDN_IGSTPER, NVL(PORDDETL.PDN_IGSTAMT,0) PDN_IGSTAMT, NVL(PORDMAST.POC_IGSTBILL,'N')POC_IGSTBILL,"

            pstrSql = pstrSql & "   NVL(PON_IGSTAMT,0) PON_IGSTAMT, NVL(PON_CGSTAMT,0)PON_CGSTAMT, NVL(PON_SGSTAMT,0)PON_SGSTAMT, "

            pstrSql = pstrSql & "         MEDDESC.ITN_MRPACK, "

            pstrSql = pstrSql & "         MEDDESC.ITN_MRP, "

            pstrSql = pstrSql & "         MEDDESC.ITN_pack, "

            pstrSql = pstrSql & "         MEDDESC.ITN_strip, "

            pstrSql = pstrSql & "         MEDDESC.ITc_mrptype, "

            pstrSql = pstrSql & "         MEDDESC.ITc_purtype, "

            pstrSql = pstrSql & "         MEDDESC.ITc_fretype, "

            pstrSql = pstrSql & "         NVL (TAX.TXN_PURPER, 0) TXN_PURPER, "

            pstrSql = pstrSql & "         NVL (TAX.TXN_MRPPER, 0) TXN_MRPPER, "

            pstrSql = pstrSql & "         TAX.TX_CODE, "

            pstrSql = pstrSql & "         medcategory.mcc_batchrqd, "

            pstrSql = pstrSql & "         MEDDESC.ITN_ORIGINALMRP, "

            pstrSql = pstrSql & "         PORDDETL.ITc_purtype, "

            pstrSql = pstrSql & "         PORDDETL.ITc_fretype, "

            pstrSql = pstrSql & "         NVL (itn_margin, 0) itn_margin, "

            pstrSql = pstrSql & "         ITC_MRPLESS_STOCKVAL, "

            pstrSql = pstrSql & "         ITC_MARGINREQUIRED, "

            pstrSql = pstrSql & "         NVL (PON_ACTQTY, 0) PON_ACTQTY, "

            pstrSql = pstrSql & "         NVL (PON_ACTFREE, 0) PON_ACTFREE, "

            pstrSql = pstrSql & "         PORDDETL.pdn_originalmrp, "

            pstrSql = pstrSql & "         NVL (PORDDETL.poc_taxonmrp, 'N') poc_taxonmrp, "

            pstrSql = pstrSql & "         meddesc.ITC_DESC, "

            pstrSql = pstrSql & "         meddesc.ITC_ALIAS, "

            pstrSql = pstrSql & "         tax.TXC_DESC, "

            pstrSql = pstrSql & "        nvl( TAX.TXC_FREEQTYTAX,'N') TXC_FREEQTYTAX, "

            pstrSql = pstrSql & "       nvl(tax.TXN_SALPER,0) TXN_SALPER,nvl(PORDDETL.PDN_TAXAMT,0) PDN_TAXAMT, "

            ' SAVED, REMOVED, ROWSUM and ListGrnDetl are constant columns (0 or an empty string)
            ' that exist only so the result table carries them.
            pstrSql = pstrSql & "       0 SAVED, "

            pstrSql = pstrSql & "       0 REMOVED, "

            pstrSql = pstrSql & "       0 ROWSUM ,'' ListGrnDetl"

            ' Nulls count as 0 here, so PON_ACTQTY 10 and PDN_SUPQTY 4 give a BalanceQTY of 6.
            pstrSql = pstrSql & "          ,(NVL (PON_ACTQTY, 0)-NVL(PORDDETL.PDN_SUPQTY,0))BalanceQTY"

            ' This is a comma join, so the tables are linked only by the equality conditions in
            ' the WHERE clause that follows.
            pstrSql = pstrSql & "    FROM PORDDETL,PORDMAST,  "

            pstrSql = pstrSql & "         MEDDESC, "

            pstrSql = pstrSql & "         TAX, "

            pstrSql = pstrSql & "         medcategory "

            pstrSql = pstrSql & "   WHERE     (MEDDESC.IT_CODE = PORDDETL.IT_CODE) and PORDMAST.POC_SLNO=PORDDETL.POC_SLNO "

            pstrSql = pstrSql & "         AND (TAX.TX_CODE = PORDDETL.TX_CODE) "

            pstrSql = pstrSql & "         AND (meddesc.mc_code = medcategory.mc_code) "

            Dim poslNoParts As New List(Of String)
            ' The command is a shared field, so any parameters left from earlier use are cleared
            ' before new ones are bound.
            _OleDbCommand.Parameters.Clear()
            ' PoslNo is a comma-separated list, and each entry is trimmed of spaces and single
            ' quotes: "'12', 13" yields the two values 12 and 13.
            For Each poslNoValue As String In PoslNo.Trim().Split(","c)
                Dim cleanValue As String = poslNoValue.Trim().Trim("'"c)
                If cleanValue <> "" Then
                    poslNoParts.Add("?")
                    ' OLE DB binds "?" placeholders by position, so the "@pN" names are only
                    ' labels; the order of AddWithValue calls must match the order of "?" marks in
                    ' the SQL.
                    _OleDbCommand.Parameters.AddWithValue("@p" & poslNoParts.Count.ToString(), cleanValue)
                End If
            Next
            ' If no usable value remains, IN (NULL) matches no rows, so the method returns an
            ' empty table rather than sending an invalid empty IN ().
            If poslNoParts.Count = 0 Then poslNoParts.Add("NULL")

            pstrSql = pstrSql & "         AND ( (PORDDETL.POC_SLNO IN (" & String.Join(",", poslNoParts) & ")) "

            pstrSql = pstrSql & "          And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "

            ' Drops cancelled or rejected lines and lines whose ordered quantity minus supplied
            ' quantity is zero.
            pstrSql = pstrSql & "   AND  NVL(POC_REJECTED,'N')='N' and NVL(PORDDETL.PDN_QTY,0)-NVL(PORDDETL.PDN_SUPQTY,0)<>0  "


            ' For any Type other than "T" (including the default empty string), a line is kept
            ' only if its actual quantity or actual free quantity still exceeds what has been
            ' supplied.
            If Type.Trim <> "T" Then
                pstrSql = pstrSql & "              AND (PORDDETL.PON_ACTQTY > NVL (PORDDETL.PDN_SUPQTY, 0) "

                pstrSql = pstrSql & "                   OR PORDDETL.PON_ACTFREE > NVL (PORDDETL.PDN_SUPFRQTY, 0)) "

            End If



            pstrSql = pstrSql & ")"

            pstrSql = pstrSql & "ORDER BY PORDMAST.POC_SLNO, PDN_ORDER ASC "

            _OleDbCommand.CommandText = pstrSql
            ' Load reads the whole result set, and Using closes the reader before the table is
            ' returned.
            Using sdr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log entry includes the method name and the request URL, read through
            ' HttpContext.Current.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on failure and an empty table when no rows match, so they must
            ' check for both.
            Return Nothing
        Finally
            ' Finally also runs after either Return, so the shared command and connection are
            ' disposed on both the success and the failure path.
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
#End Region

#End Region

End Class
