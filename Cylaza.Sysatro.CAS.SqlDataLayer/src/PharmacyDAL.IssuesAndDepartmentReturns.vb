' Reads and updates department issue and department return records for the pharmacy data layer,
' using Oracle SQL over OLE DB. Every public method follows the same pattern: open a connection
' from AppSettings, run one query or a short batch, and return a scalar, a DataTable or a flag.
' Values are bound through positional "?" placeholders, so parameters must be added in the order
' their placeholders appear; dates are instead written into the SQL text and converted with
' to_date. On any exception a method logs through SaveTextToFile and returns Nothing or False
' instead of throwing. DeleteDeptReturn is the only method that issues UPDATE statements, and it
' runs them in one transaction.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class PharmacyDAL


    ''' <summary>
    ''' Finds the imc_slno of an issue by its number, outlet code and exact timestamp. Both date
    ''' bounds are the same value formatted to the second, so the &gt;= and &lt;= pair matches only
    ''' rows whose imd_date equals IssueDate to the second.
    ''' </summary>
    Public Function GetIssueSlno(IssueNo As String, IssueDate As DateTime, OuCode As String) As String
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim ret As String
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The .NET pattern "hh:mm:ss tt" with InvariantCulture gives a 12-hour clock with AM
            ' or PM, which fits Oracle's "hh:mi:ss AM" mask, where mi means minutes. For example,
            ' 14:05:09 is written as 02:05:09 PM.
            str = " select imc_slno from deptissuemast where imd_date >= to_date( '" & IssueDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') and imd_date <=to_date( '" & IssueDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') and im_no = ? and ou_code = ?  "
            cmd.CommandText = str
            ' IssueNo binds to im_no and OuCode binds to ou_code only because they are added in
            ' this order. A Nothing argument is sent as String.Empty.
            cmd.Parameters.AddWithValue("?", If(IssueNo, String.Empty))
            cmd.Parameters.AddWithValue("?", If(OuCode, String.Empty))
            ' ExecuteScalar returns the first column of the first row. When no row matches it
            ' returns Nothing, and CStr keeps it as Nothing, so a missing issue and a logged error
            ' both reach the caller as Nothing.
            ret = CStr(cmd.ExecuteScalar())
            Return ret
        Catch ex As Exception
            ' The log line combines the class and method names, the exception message and the
            ' request's RawUrl. It reads HttpContext.Current.Request, which exists only while an
            ' HTTP request is being handled.
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the return path and the error path, so the command and
            ' connection are released however the method leaves.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the issues of one outlet whose day falls between the two bounds, inclusive. trunc
    ''' drops the time from imd_date, so equal from and to dates return every issue of that day
    ''' whatever its time. This method filters on IMC_OUCODE, while GetIssueSlno filters on ou_code.
    ''' </summary>
    Public Function GetIssueNumbers(IssueFromDate As DateTime, IssueToDate As DateTime, OuCode As String) As DataTable
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim tb As New DataTable
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' rownum numbers the rows as slno in the order Oracle produces them; there is no ORDER
            ' BY, so that order is not fixed. IMD_DATE comes back as text with seconds and AM/PM,
            ' which is the precision GetIssueSlno matches on.
            str = " select rownum as slno,deptissuemast.imc_slno,deptissuemast.IM_NO,to_char(deptissuemast.IMD_DATE,'dd/mm/yyyy hh:mi:ss AM')IMD_DATE  from deptissuemast where "
            ' Only the date part of each bound is formatted, so any time of day on IssueFromDate
            ' or IssueToDate is ignored.
            str = str & "trunc(deptissuemast.imd_date) >= to_date( '" & IssueFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')  and "
            str = str & " trunc(deptissuemast.imd_date) <= to_date( '" & IssueToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            str = str & " and deptissuemast.IMC_OUCODE = ? "
            cmd.CommandText = str
            cmd.Parameters.AddWithValue("?", If(OuCode, String.Empty))
            ' The DataTable is filled and the reader is closed at End Using, before Finally
            ' disposes the connection.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                tb.Load(dr)
            End Using
            Return tb

        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one issue that still have quantity left to return. bal_qty is idn_qty
    ''' minus idn_retqty, with a null returned quantity counted as 0, and only lines with bal_qty
    ''' above 0 are kept. For example, 10 issued and 4 returned gives bal_qty 6, while 10 issued and
    ''' 10 returned drops the line.
    ''' </summary>
    Public Function GetIssueDetails(ImcSlNo As String) As DataTable
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim tb As New DataTable
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            str = "SELECT deptissuedetl.it_code,deptissuedetl.imc_slno,"
            str = str & "       MEDDESC.ITC_DESC, "
            str = str & "       deptissuedetl.su_code, "
            str = str & "       supplier.SUC_NAME, "
            str = str & "       deptissuedetl.itc_batchno, "
            str = str & "       to_char(deptissuedetl.itd_expdate,'dd/MM/yyyy') itd_expdate,"
            str = str & "       idn_qty - NVL (idn_retqty, 0) AS bal_qty, "
            str = str & "       deptissuedetl.itc_mrptype, "
            str = str & "      NVL(deptissuedetl.itn_mrp,0) itn_mrp, "
            str = str & "       deptissuedetl.tx_code,tax.TXC_ALIAS,"
            str = str & "       deptissuedetl.itc_purtype, "
            str = str & "       deptissuedetl.itn_prate, "
            str = str & "       deptissuedetl.ou_code, "
            str = str & "       deptissuedetl.ouc_stock, "
            str = str & "       imc_oucode, "
            str = str & "       deptissuedetl.itn_strip, "
            str = str & "       deptissuedetl.mcc_batchrqd, "
            str = str & "       idn_amount, "
            str = str & "       imc_cancel, "
            str = str & "       deptissuedetl.itn_pack, "
            str = str & "       NVL(deptissuedetl.txn_salper,0) txn_salper, "
            str = str & "       deptissuedetl.itc_doctype, "
            str = str & "       deptissuedetl.itc_slno, "
            str = str & "       deptissuedetl.itc_docno, "
            str = str & "       imc_slno, "
            str = str & "       imd_date, "
            str = str & "       deptissuedetl.pdn_barcode, "
            str = str & "       deptissuedetl.ITN_ORIGINALMRP, "
            str = str & "       meddesc.itc_breakable, "
            str = str & "       meddesc.itn_breakqty "
            str = str & "  FROM deptissuedetl, meddesc, supplier,tax,phamedstock "
            str = str & " WHERE     imc_slno = ? "
            str = str & "       AND (idn_qty - NVL (idn_retqty, 0)) > 0 "
            ' The (+) marks supplier as the optional side, so an issue line with no supplier row
            ' is still returned with a null SUC_NAME. meddesc and tax rows must exist for the line
            ' to appear.
            str = str & "       AND SUPPLIER.SU_CODE(+) = DEPTISSUEDETL.SU_CODE "
            str = str & "       AND MEDDESC.IT_CODE = DEPTISSUEDETL.IT_CODE and tax.TX_CODE=deptissuedetl.TX_CODE "
            ' Each line must also match a phamedstock row on item code, document number, document
            ' type and serial number, so a line without its stock row is left out.
            str = str & " And Deptissuedetl.IT_CODE = phamedstock.It_Code And  Deptissuedetl.ITC_DOCNO = phamedstock.ITC_DOCNO "
            str = str & " And deptissuedetl.ITC_DOCTYPE = phamedstock.ITC_DOCTYPE And deptissuedetl.ITC_SLNO = phamedstock.ITC_SLNO"
            str = str & " AND deptissuedetl.ou_code(+) = phamedstock.ou_code "
            cmd.CommandText = str
            cmd.Parameters.AddWithValue("?", If(ImcSlNo, String.Empty))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                tb.Load(dr)
            End Using
            Return tb

        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes one or more serial numbers in a single comma-separated string and splits it with
    ''' SplitInList. One "?" is built per value, so the input 'A1','B2' produces IN(?,?) bound to A1
    ''' and B2. A null or blank input leaves the IN list empty, which Oracle rejects, so the method
    ''' returns Nothing through the Catch block.
    ''' </summary>
    Public Function GetIssuemaster(ImcSlNo As String) As DataTable
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim tb As New DataTable
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            str = " select DEPTISSUEMAST.IMC_TYPE,  "
            str = str & "                      DEPTISSUEMAST.IMD_DATE,  "
            str = str & "                      DEPTISSUEMAST.IMC_SLNO,  "
            ' Double quotes make this identifier case-sensitive in Oracle, and it is not qualified
            ' with a table name, unlike the other columns.
            str = str & "                           ""OU_CODE"",  "
            str = str & "                      DEPTISSUEMAST.IMN_AMOUNT,  "
            str = str & "                      DEPTISSUEMAST.IMC_CANCEL,  "
            str = str & "                      DEPTISSUEMAST.US_CODE,  "
            str = str & "                       DEPTISSUEMAST.IMC_FINYEAR ,  "
            str = str & "                       DEPTISSUEMAST.IMC_MHCODE                           "
            str = str & "                           from deptissuemast "
            Dim slNos As List(Of String) = SplitInList(ImcSlNo)
            str = str & "                           where DEPTISSUEMAST.IMC_SLNO IN(" & String.Join(",", slNos.ConvertAll(Function(x) "?").ToArray()) & ") "
            cmd.CommandText = str
            ' Values are added in list order, which matches the placeholders from left to right.
            For Each slNo As String In slNos
                cmd.Parameters.AddWithValue("?", slNo)
            Next
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                tb.Load(dr)
            End Using
            Return tb
        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Splits a comma list, treating commas inside single quotes as part of the value. It then
    ''' trims each item, strips one pair of enclosing quotes and turns doubled quotes into one. For
    ''' example, 'A,1', B ,'O''K' gives A,1 then B then O'K. Blank input gives an empty list;
    ''' otherwise there is at least one item, and a,,b keeps an empty middle item.
    ''' </summary>
    Private Shared Function SplitInList(list As String) As List(Of String)
        Dim items As New List(Of String)
        If String.IsNullOrWhiteSpace(list) Then
            Return items
        End If
        Dim sb As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        For Each c As Char In list
            ' Every quote flips inQuote. A doubled quote inside a quoted item flips it twice, so
            ' the state is unchanged and the commas after it are still treated correctly.
            If c = "'"c Then inQuote = Not inQuote
            If c = ","c AndAlso Not inQuote Then
                items.Add(sb.ToString())
                sb.Clear()
            Else
                sb.Append(c)
            End If
        Next
        ' The text after the last comma is added here, so a trailing comma produces an empty last
        ' item.
        items.Add(sb.ToString())
        For i As Integer = 0 To items.Count - 1
            Dim item As String = items(i).Trim()
            ' The Length >= 2 check stops a lone quote from counting as both the opening and the
            ' closing quote. An unquoted item is kept as it is after trimming.
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                item = item.Substring(1, item.Length - 2).Replace("''", "'")
            End If
            items(i) = item
        Next
        Return items
    End Function

    ''' <summary>
    ''' Reads the phaparam settings row of one outlet: su_code, the barcode flag with null reported
    ''' as 'N', and PHC_PURRATE_DEPTRET. The table holds as many rows as phaparam has for that
    ''' outlet, which can be none.
    ''' </summary>
    Public Function CheckVisibility(OuCode As String) As DataTable
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            str = " select su_code, nvl(PHC_BARCODE,'N') PHC_BARCODE,PHC_PURRATE_DEPTRET from phaparam where ou_code = ? "
            cmd.CommandText = str
            cmd.Parameters.AddWithValue("?", If(OuCode, String.Empty))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls the database function gen_DEPTRETMASTDRNO with the outlet code. Selecting from dual
    ''' yields exactly one row, and that value is returned as a string; a failure returns Nothing.
    ''' </summary>
    Public Function GetDeptRetMastDrNo(OuCode As String) As String
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim DrNo As String = ""
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            str = "select gen_DEPTRETMASTDRNO(?) from dual"

            cmd.CommandText = str
            cmd.Parameters.AddWithValue("?", If(OuCode, String.Empty))

            DrNo = CStr(cmd.ExecuteScalar())
            Return DrNo
        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the return headers of one outlet for an inclusive day range, newest date first and by
    ''' DR_NO within a day. The result is a DataTable on success and Nothing on error. Each default
    ''' date literal holds only a time, so it falls on DateTime.MinValue's day; leaving out todate
    ''' therefore sets the upper bound to that day.
    ''' </summary>
    Public Function SearchDepartmentReturn(ou_code As String, Optional fromdate As Date = #12:00:00 AM#, Optional todate As Date = #12:00:00 AM#) As Object
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim tb As New DataTable
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The joins to outlet, on DRC_OUCODE, and to users are inner joins, so a return whose
            ' codes have no matching row is not listed.
            str = " SELECT DEPTRETMAST.DR_NO,DEPTRETMAST.DRC_SLNO,OUTLET.OUC_DESC,to_char(DEPTRETMAST.DRD_DATE,'dd/MM/yyyy') DRD_DATE," & _
                   "DEPTRETMAST.DRN_AMOUNT, DEPTRETMAST.DRC_CANCEL, USERS.USC_NAME FROM DEPTRETMAST, outlet,users " & _
                    " WHERE DEPTRETMAST.DRC_OUCODE = outlet.ou_code and DEPTRETMAST.US_CODE=USERS.US_CODE " & _
                                            " AND DEPTRETMAST.OU_CODE = ? and trunc(drd_date)>=to_date('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')" & _
                   "   and trunc(drd_date)<=to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')   " & _
                   "  ORDER BY DEPTRETMAST.DRD_DATE desc,DEPTRETMAST.DR_NO asc  "
            cmd.CommandText = str
            cmd.Parameters.AddWithValue("?", If(ou_code, String.Empty))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                tb.Load(dr)
            End Using
            Return tb
        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the lines of one department return. The DEPTRETDETL columns are aliased to largely the
    ''' same names GetIssueDetails returns (it_code, itc_batchno, bal_qty, imc_slno and others), so
    ''' both results can fill the same line layout. Here bal_qty is the returned quantity DRN_QTY,
    ''' and breakable values default to 'N' and 0.
    ''' </summary>
    Public Function LoadSearchData(DrcSlNo As String) As DataTable
        Dim cm As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim str As String = ""
        Dim tb As New DataTable
        Try
            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Unlike GetIssueDetails, the supplier join here has no (+), so a line with no
            ' supplier row is left out.
            str = " SELECT DEPTRETDETL.IT_CODE it_code,    " & _
                             "            MEDDESC.ITC_DESC, " & _
              "         DEPTRETDETL.SU_CODE su_code, OUTLET.OUC_DESC," & _
              "         supplier.SUC_NAME,    " & _
              "         DEPTRETDETL.DRC_BATCHNO itc_batchno, " & _
              "        to_char(DEPTRETDETL.DRD_EXPDATE,'dd/MM/yyyy') itd_expdate,       " & _
              "         DEPTRETDETL.DRN_QTY bal_qty,    " & _
              "         DEPTRETDETL.DRC_MRPTYPE itc_mrptype,    " & _
              "         DEPTRETDETL.DRN_MRP itn_mrp,    " & _
              "         DEPTRETDETL.TX_CODE tx_code,tax.TXC_ALIAS," & _
              "         DEPTRETDETL.DRC_PURTYPE itc_purtype,    " & _
              "         DEPTRETDETL.DRN_PRATE itn_prate,    " & _
              "         DEPTRETDETL.OU_CODE ou_code,    " & _
              "         DEPTRETDETL.OUC_STOCK ouc_stock,    " & _
              "         DEPTRETDETL.DRC_OUCODE imc_oucode,    " & _
              "         DEPTRETDETL.DRC_SLNO imc_slno,    " & _
              "         DEPTRETDETL.DRN_STRIP itn_strip,    " & _
              "         DEPTRETDETL.DRC_NO,    " & _
              "         DEPTRETDETL.DRC_BATCHRQD mcc_batchrqd,    " & _
              "         to_char(DEPTRETDETL.DRD_DATE,'dd/MM/yyyy') DRD_DATE," & _
              "         DEPTRETDETL.DRN_AMOUNT idn_amount,    " & _
              "         DEPTRETDETL.DRC_CANCEL imc_cancel,    " & _
              "         DEPTRETDETL.DRN_PACK itn_pack,    " & _
              "         DEPTRETDETL.TXN_SALPER txn_salper, " & _
              "         DEPTRETDETL.ITC_DOCTYPE itc_doctype, " & _
              "         DEPTRETDETL.DRC_NO itc_slno, " & _
              "         DEPTRETDETL.ITC_DOCNO, " & _
              "         DEPTRETDETL.IMC_SLNO,'' imd_date," & _
              "         0 as BAL_QTY,             " & _
              "            PDN_BARCODE pdn_barcode, " & _
              "            DEPTRETDETL.ITN_ORIGINALMRP, " & _
              "            nvl(dpc_itc_breakable,'N') itc_breakable, nvl(dpn_itn_breakqty,0)itn_breakqty , DDC_MHCODE " & _
                              "FROM DEPTRETDETL, meddesc, supplier,tax,OUTLET " & _
                              "WHERE DEPTRETDETL.DRC_SLNO = ? " & _
                              " AND SUPPLIER.SU_CODE = DEPTRETDETL.SU_CODE " & _
                              " AND MEDDESC.IT_CODE = DEPTRETDETL.IT_CODE and tax.TX_CODE=DEPTRETDETL.TX_CODE and DEPTRETDETL.DRC_OUCODE=OUTLET.OU_CODE"


            cmd.CommandText = str
            cmd.Parameters.AddWithValue("?", If(DrcSlNo, String.Empty))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                tb.Load(dr)
            End Using
            Return tb

        Catch ex As Exception
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Cancels a department return in one transaction. Each DRC_NO in DrNoList has its detail row
    ''' flagged DRC_CANCEL = 'Y'; then the header receives DrnAmount and is flagged too. Rows are
    ''' flagged, not deleted. An empty DrNoList still cancels the header, and a Nothing DrNoList
    ''' throws in the loop, which ends in rollback and False.
    ''' </summary>
    Public Function DeleteDeptReturn(drcSlno As String, ByVal DrNoList As List(Of String), ByVal DrnAmount As String) As Boolean
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim cm As New AppSettings
        Dim retamt As String = ""
        Dim updstock As String = ""
        Dim tran As OleDbTransaction = Nothing
        Try

            cn.ConnectionString = cm.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Dim recvslno As String = ""
            Dim upddetail As String = ""
            Dim upddetailstock As Integer = 0
            Dim upddetailtscode As Integer = 0
            tran = cn.BeginTransaction()
            ' OLE DB requires every command on a connection with an open transaction to be
            ' enlisted in it. Without this line ExecuteNonQuery would throw.
            cmd.Transaction = tran
            For Each str As String In DrNoList

                upddetail = " UPDATE ""DEPTRETDETL"" SET ""DRC_CANCEL"" = 'Y' WHERE ""DRC_SLNO"" = ? AND ""DRC_NO"" = ?  "
                cmd.CommandText = upddetail
                ' The same command is reused on every pass. Without Clear the positional list
                ' would grow, and later passes would bind the wrong values.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(drcSlno, String.Empty))
                cmd.Parameters.AddWithValue("?", If(str, String.Empty))
                upddetailstock = cmd.ExecuteNonQuery()

            Next


            ' The header is updated only after every detail update has succeeded, so a failure on
            ' any line leaves the header unchanged after rollback.
            updstock = "UPDATE ""DEPTRETMAST"" SET ""DRN_AMOUNT"" = ?, ""DRC_CANCEL"" = 'Y' WHERE ""DRC_SLNO"" = ? "
            cmd.CommandText = updstock
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(DrnAmount, String.Empty))
            cmd.Parameters.AddWithValue("?", If(drcSlno, String.Empty))
            retamt = CStr(cmd.ExecuteNonQuery())

            ' Commit is reached only when all updates succeeded, making the detail and header
            ' cancellations take effect together.
            tran.Commit()

            cn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes every update made before the failure. tran is still Nothing only
            ' when the failure came before BeginTransaction, for example while opening the
            ' connection.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            cm.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


End Class
