' Reads pharmacy stock batches and scheme discount settings from the database over OleDb and
' returns each result as a DataTable. Each function opens its own connection and binds its values
' to positional parameters. Each loads the full reader into a table and disposes the command and
' connection in Finally. On any exception a function logs the method name, message and request URL
' through AppSettings and returns Nothing, so callers must test for Nothing as well as for an
' empty table.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.SqlClient

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns every in-stock batch of one item, earliest expiry first and then by batch number, so
    ''' the first row is the batch that expires soonest.
    ''' </summary>
    Public Function PBPending_BatchDetails(ByVal itemcode As String, ByVal oucode As String, ByVal itemdate As String, Optional mhcode As String = "") As DataTable

        Dim Setting As New AppSettings
        Dim Dt As DataTable
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand


        Dim str As String = ""
        Dt = New DataTable

        Try
            con.ConnectionString = Setting.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' The quoted constants (Slno, DiscAmt, Saved, Qty and the others) come back as fixed
            ' string columns on every row, and Disc falls back to '0' when the item has no generic
            ' discount percent.
            str = "  SELECT '1' Slno, NVL(MEDDESC.ITN_GENDISPER,'0') Disc,'0.00' DiscAmt,'0'Co,'0.00' CoPayAmt,'false' Insured,'false' PK,'0'Saved, '0' Removed,'0' Edited,'2' ItemSlno,''Value,"
            str = str & "meddesc.itc_desc Item,NVL(PHAMEDSTOCK.ITN_STRIP,1) strip,TO_CHAR( PHAMEDSTOCK.ITD_DOCDT,'dd/mm/yyyy') docdt, PHAMEDSTOCK.SU_CODE Sucode, "
            str = str & "  PHAMEDSTOCK.ITC_BATCHNO Batch, TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'dd/mm/yyyy')  Expiry, PHAMEDSTOCK.ITC_MRPTYPE mrptype,PHAMEDSTOCK.ITN_MRP MRP,  "
            str = str & "         NVL(PHAMEDSTOCK.ITN_PACK,1) Pack,  PHAMEDSTOCK.TX_CODE txcode,   TAX.TXN_SALPER Salesperc, PHAMEDSTOCK.ITC_DOCNO docno, "
            str = str & "          PHAMEDSTOCK.ITC_DOCTYPE doctype, PHAMEDSTOCK.ITC_SLNO itcslno, PHAMEDSTOCK.ITN_PRATE Rate, PHAMEDSTOCK.ITC_PURTYPE purtype,"
            str = str & "         PHAMEDSTOCK.IT_CODE ItemCode,  PHAMEDSTOCK.OU_CODE,  PHAMEDSTOCK.ITN_LOOSE, PHAMEDSTOCK.ITN_QTY  , PHAMEDSTOCK.ITC_BATCHNO  ProMastSlNo,"
            ' quanty merges full and loose units. A null or zero loose count gives ITN_QTY
            ' unchanged. A whole ITN_QTY of 5 with 3 loose concatenates to '5.3'. A fractional
            ' ITN_QTY of 2.5 with 3 loose adds 0.3 to give 2.8.
            str = str & "            decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0, "
            str = str & "            nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, "
            str = str & "            to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE))) quanty, "
            str = str & "          PHAMEDSTOCK.ITN_ORIGINALMRP Originalmrp, PHAMEDSTOCK.pdn_barcode BarCode,UOM.UNC_ALIAS UOM,'0' Qty,'0' Loose, nvl(PHAPARAM.PSN_CESS,0)PSN_CESS, "
            str = str & "   MEDDESC.ITC_BREAKABLE Breakable,MEDDESC.ITN_BREAKQTY BreakQty,MEDCATEGORY.MCC_STOCKABLE Stockable,MEDCATEGORY.MCC_BATCHRQD BatchReqrd  "
            str = str & "    FROM PHAMEDSTOCK,meddesc,UOM,TAX,medcategory,PHAPARAM   "
            ' The (+) marks make TAX and PHAPARAM outer joins, so batches without a tax code or
            ' parameter row are kept, with PSN_CESS defaulting to 0. The joins to MEDDESC, UOM and
            ' MEDCATEGORY are inner, so stock rows lacking those master rows are dropped.
            str = str & "   WHERE ( PHAMEDSTOCK.TX_CODE = TAX.TX_CODE(+) ) and   phamedstock.it_code=MEDDESC.IT_CODE  and UOM.UN_CODE =MEDDESC.UN_CODE and "
            str = str & "            MEDCATEGORY.MC_CODE =MEDDESC.MC_CODE  and    phamedstock.it_code = ? and PHAMEDSTOCK.ou_code=PHAPARAM.ou_code(+)  "
            ' OleDb binds ? placeholders by position, so the item code must be added before the
            ' optional unit code. A Nothing item code is sent as an empty string.
            cmd.Parameters.AddWithValue("?", If(itemcode, ""))
            ' In Visual Basic a Nothing string compares equal to "", so both Nothing and empty
            ' skip the unit filter and return batches from all units.
            If oucode <> "" Then
                str = str & "            and phamedstock.ou_code = ?  "
                cmd.Parameters.AddWithValue("?", oucode)
            End If
            ' Batches with zero or negative quantity are excluded.
            str = str & "      and (PHAMEDSTOCK.ITN_QTY > 0 )  "

            str = str & "ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC,    "
            str = str & "         PHAMEDSTOCK.ITC_BATCHNO ASC  "

            cmd.CommandText = str
            ' Load consumes the whole reader inside the Using block, so the table is complete
            ' before the reader closes.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(dr)
            End Using

            Return Dt

        Catch ex As Exception
            Setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' Runs on success and on failure, releasing the connection opened above.
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the scheme status, discount percent and approval flag for one item under one scheme
    ''' code and one HoCode.
    ''' </summary>
    Public Function PB_BatchDiscount(ByVal HoCode As String, ByVal ItemCode As String, ByVal ScCode As String) As DataTable

        Dim Setting As New AppSettings
        Dim Dt As DataTable
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand


        Dim str As String = ""
        Dt = New DataTable

        Try
            con.ConnectionString = Setting.GetConnectionString
            con.Open()
            cmd.Connection = con

            str = " SELECT sc_status, SC_DISCPER, INS_APPROVALREQ "
            str = str & "  FROM schememedicine "
            str = str & " WHERE     SCC_MHCODE = ? "
            str = str & "       AND SC_CODE = ? "
            str = str & "       AND it_code = ? "
            ' The binding order is HoCode, ScCode, ItemCode, matching the placeholder order rather
            ' than the parameter order of the signature.
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            cmd.Parameters.AddWithValue("?", If(ScCode, ""))
            cmd.Parameters.AddWithValue("?", If(ItemCode, ""))

            cmd.CommandText = str
            Using dr As OleDbDataReader = cmd.ExecuteReader
                Dt.Load(dr)
            End Using

            Return Dt

        Catch ex As Exception
            Setting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed query yields Nothing, whereas a valid query with no matching scheme row
            ' yields an empty table.
            Return Nothing

        Finally
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function

End Class
