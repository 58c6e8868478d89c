' Records radiology result deliveries and fetches the result lists used for printing and delivery
' screens, all through OleDb against an Oracle-style schema. SaveDelivery runs in one transaction:
' it writes delivery rows to testresultdelivery, flags the matching scanresult rows as delivered,
' then records film issue in radiologyfilmdetl and radiologyfilmmovementdetl, rolling everything
' back on any error. GetResultPrint and GetResultForPrinting are read-only queries that return a
' DataTable, or Nothing on failure. Both read queries accept comma-separated lists that
' AddInListParameters turns into positional placeholders. Every query binds values by position, so
' the order of Parameters.Add calls must match the order of the ? marks.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RadiologyDAL

#Region "RadiologyResultDelivery"

    ''' <summary>
    ''' Splits a comma-separated list into items, adds one VarChar parameter per item to Cmd, and
    ''' returns the matching "?,?,..." text for an IN clause. Because OleDb parameters are
    ''' positional, call it at the exact point in SQL building where its placeholders appear. For
    ''' example, "'A', 'B''C' , D E" gives three items "A", "B'C" and "DE" and returns "?,?,?".
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal Cmd As OleDbCommand, ByVal List As String) As String
        Dim items As New List(Of String)
        Dim sb As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim i As Integer = 0
        While i < List.Length
            Dim c As Char = List(i)
            ' Inside single quotes every character is kept, including commas and spaces. A quote
            ' that is never closed keeps collecting until the end of the input.
            If inQuote Then
                If c = "'"c Then
                    ' Two quotes in a row inside a quoted item stand for one literal quote. The
                    ' extra increment skips the second quote so it does not close the item.
                    If i + 1 < List.Length AndAlso List(i + 1) = "'"c Then
                        sb.Append("'"c)
                        i += 1
                    Else
                        inQuote = False
                    End If
                Else
                    sb.Append(c)
                End If
            ElseIf c = "'"c Then
                inQuote = True
            ElseIf c = ","c Then
                items.Add(sb.ToString())
                sb.Clear()
            ElseIf Not Char.IsWhiteSpace(c) Then
                sb.Append(c)
            End If
            i += 1
        End While
        ' The last item is always added, even after a trailing comma. An empty List therefore
        ' still yields one empty item and a single "?".
        items.Add(sb.ToString())

        Dim placeholders As New System.Text.StringBuilder
        For Each item As String In items
            If placeholders.Length > 0 Then
                placeholders.Append(",")
            End If
            placeholders.Append("?")
            ' The parameter name is empty because OleDb binds parameters by their order in the
            ' collection, not by name.
            Cmd.Parameters.Add("", OleDbType.VarChar).Value = item
        Next
        Return placeholders.ToString()
    End Function

    ''' <summary>
    ''' Records the delivery of one result, or of every pending checked result on the bill, then
    ''' marks the films issued, all inside one transaction. The function has no declared return
    ''' type. Callers receive Boolean True on success, Boolean False on most failures, or a String
    ''' when the delivery-key error is hit. All DTO string fields used below are trimmed, so a
    ''' Nothing value raises an exception, which is caught and rolled back.
    ''' </summary>
    Public Function SaveDelivery(ByVal RadDeliDTo As RadiologyResultDeliveryDTO)

        Dim MyAppconfig As New AppSettings
        Dim RadDeliDT As DataTable
        Dim Cmd As New OleDbCommand
        Dim Conn As New OleDbConnection
        Dim Trs As OleDbTransaction
        Dim iRowCnt As Integer
        Dim strsql As String = ""
        RadDeliDT = New DataTable
        ' The connection is opened and the transaction started before the Try. A failure here
        ' propagates to the caller instead of producing a False result.
        Conn.ConnectionString = MyAppconfig.GetConnectionString()
        Conn.Open()
        Cmd.Connection = Conn
        Trs = Conn.BeginTransaction

        Cmd.Transaction = Trs

        Try
            With RadDeliDTo

                ' "Y" means deliver every checked result on the bill that has not been delivered
                ' yet, instead of only the result named by the DTO.
                If CType(.ApplayAllBills, String) = "Y" Then


                    ' The query selects the bill's scanresult rows with SCAN_CHECKED = 'Y' whose
                    ' product code has no testresultdelivery row for the same bill, product and
                    ' count. These are the results still waiting for delivery.
                    strsql = "                  SELECT PD_CODE, BMC_CNT, SCAN_NO,BMC_SLNO"
                    strsql = strsql & "   FROM scanresult"
                    strsql = strsql & "  WHERE scanresult.BMC_SLNO = ? AND SCANRESULT.SCAN_CHECKED = 'Y'"
                    strsql = strsql & "        AND SCANRESULT.PD_CODE NOT IN"
                    strsql = strsql & "               (SELECT TESTRESULTDELIVERY.PD_CODE"
                    strsql = strsql & "                  FROM testresultdelivery"
                    strsql = strsql & "                 WHERE     testresultdelivery.BMC_SLNO = scanresult.BMC_SLNO"
                    strsql = strsql & "                       AND TESTRESULTDELIVERY.PD_CODE = SCANRESULT.PD_CODE"
                    strsql = strsql & "                       AND TESTRESULTDELIVERY.BMC_CNT = SCANRESULT.BMC_CNT)"
                    Cmd.CommandText = strsql
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                    Using PtReader As OleDbDataReader = Cmd.ExecuteReader
                        RadDeliDT.Load(PtReader)
                    End Using
                    If RadDeliDT.Rows.Count > 0 Then

                        For Each PdRAd As DataRow In RadDeliDT.Rows
                            ' The product code is written to both PD_CODE and TSC_PDCODESUB. The
                            ' delivery time is the database server's sysdate, not the client
                            ' clock, and the transport mode and type are fixed literals.
                            strsql = "    INSERT INTO testresultdelivery (BMC_SLNO,"
                            strsql = strsql & "                                 BMC_CNT,"
                            strsql = strsql & "                                 PD_CODE,"
                            strsql = strsql & "                                 TSC_PDCODESUB,"
                            strsql = strsql & "                                 TSD_DELIVERYTIME,"
                            strsql = strsql & "                                 TSC_DELIVEREDBY,"
                            strsql = strsql & "                                 TSC_DELIVEREDTO,"
                            strsql = strsql & "                                 TSC_TRANSMODE,"
                            strsql = strsql & "                                 TSC_TYPE)"

                            strsql = strsql & "      VALUES (?,"
                            strsql = strsql & "                             ?,"
                            strsql = strsql & "                             ?,"
                            strsql = strsql & "                             ?,"
                            strsql = strsql & "             sysdate,"

                            strsql = strsql & "                             ?,"
                            strsql = strsql & "                             ?,"
                            strsql = strsql & "                             '',"
                            strsql = strsql & "                             'RAD')"

                            Cmd.CommandText = strsql
                            Cmd.Parameters.Clear()
                            ' There are six values for the six ? marks, in column order: bill,
                            ' count, code, code again, user, delivered-to. Values come from the
                            ' pending row, except the user and recipient, which come from the DTO.
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("BMC_SLNO").ToString()
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("BMC_CNT").ToString()
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("PD_CODE").ToString()
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("PD_CODE").ToString()
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.UsCode
                            Dim parDeliverdTo As New OleDbParameter("", OleDbType.VarChar)
                            parDeliverdTo.Value = RadDeliDTo.DeliverdTo.Trim
                            Cmd.Parameters.Add(parDeliverdTo)
                            Dim intRetval As Integer = Cmd.ExecuteNonQuery
                            ' The scanresult row is flagged delivered, with status 'I', only when
                            ' the delivery insert wrote a row.
                            If intRetval > 0 Then
                                strsql = "                                  UPDATE scanresult "
                                strsql = strsql & "     SET SRC_DELIVERED = 'Y', SRC_REPSTATUS = 'I'"
                                strsql = strsql & "   WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?"
                                Cmd.CommandText = strsql
                                Cmd.Parameters.Clear()
                                Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("BMC_SLNO").ToString()
                                Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("BMC_CNT").ToString()
                                Cmd.Parameters.Add("", OleDbType.VarChar).Value = PdRAd("PD_CODE").ToString()
                                iRowCnt = Cmd.ExecuteNonQuery
                                ' An update that touches no rows throws. The catch block then
                                ' rolls back every insert already made in this loop, so either all
                                ' pending results are delivered or none are.
                                If iRowCnt <= 0 Then
                                    Throw New Exception("scanresult Not Updated in same all bill  delivery")
                                End If

                            End If

                        Next
                        GoTo DeliverFilm
                    Else
                        ' When the all-bills query finds nothing pending, delivery falls back to
                        ' the single result named by the DTO's bill, count and product code. If
                        ' that result was already delivered and the insert clashes on the delivery
                        ' key, the catch returns the already-delivered message.
                        strsql = "    INSERT INTO testresultdelivery (BMC_SLNO,"
                        strsql = strsql & "                                 BMC_CNT,"
                        strsql = strsql & "                                 PD_CODE,"
                        strsql = strsql & "                                 TSC_PDCODESUB,"
                        strsql = strsql & "                                 TSD_DELIVERYTIME,"
                        strsql = strsql & "                                 TSC_DELIVEREDBY,"
                        strsql = strsql & "                                 TSC_DELIVEREDTO,"
                        strsql = strsql & "                                 TSC_TRANSMODE,"
                        strsql = strsql & "                                 TSC_TYPE)"

                        strsql = strsql & "      VALUES (?,"
                        strsql = strsql & "                             ?,"
                        strsql = strsql & "                             ?,"
                        strsql = strsql & "                             ?,"
                        strsql = strsql & "             sysdate,"

                        strsql = strsql & "                             ?,"
                        strsql = strsql & "                             ?,"
                        strsql = strsql & "                             '',"
                        strsql = strsql & "                             'RAD')"

                        Cmd.CommandText = strsql
                        Cmd.Parameters.Clear()
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.UsCode
                        Dim parDeliverdTo As New OleDbParameter("", OleDbType.VarChar)
                        parDeliverdTo.Value = RadDeliDTo.DeliverdTo.Trim
                        Cmd.Parameters.Add(parDeliverdTo)
                        Dim intRY As Integer = Cmd.ExecuteNonQuery
                        If intRY > 0 Then
                            strsql = "                                  UPDATE scanresult "
                            strsql = strsql & "     SET SRC_DELIVERED = 'Y', SRC_REPSTATUS = 'I'"
                            strsql = strsql & "   WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?"
                            Cmd.CommandText = strsql
                            Cmd.Parameters.Clear()
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                            Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                            Dim intROWCOUNT As Integer = Cmd.ExecuteNonQuery
                            If intROWCOUNT <= 0 Then
                                Throw New Exception("scanresult Not Updated in Single Result delivery, else of multiple result row Count")
                            End If

                        End If
                    End If
                Else
                    ' The single-result path works like the fallback above. It inserts one
                    ' delivery row from the DTO values, then flags that scanresult row, throwing
                    ' to roll back if the flag update matches nothing.
                    strsql = "    INSERT INTO testresultdelivery (BMC_SLNO,"
                    strsql = strsql & "                                 BMC_CNT,"
                    strsql = strsql & "                                 PD_CODE,"
                    strsql = strsql & "                                 TSC_PDCODESUB,"
                    strsql = strsql & "                                 TSD_DELIVERYTIME,"
                    strsql = strsql & "                                 TSC_DELIVEREDBY,"
                    strsql = strsql & "                                 TSC_DELIVEREDTO,"
                    strsql = strsql & "                                 TSC_TRANSMODE,"
                    strsql = strsql & "                                 TSC_TYPE)"

                    strsql = strsql & "      VALUES (?,"
                    strsql = strsql & "                             ?,"
                    strsql = strsql & "                             ?,"
                    strsql = strsql & "                             ?,"
                    strsql = strsql & "             sysdate,"

                    strsql = strsql & "                             ?,"
                    strsql = strsql & "                            ?,"
                    strsql = strsql & "                             '',"
                    strsql = strsql & "                             'RAD')"

                    Cmd.CommandText = strsql
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.UsCode
                    Dim parDeliverdTo As New OleDbParameter("", OleDbType.VarChar)
                    parDeliverdTo.Value = RadDeliDTo.DeliverdTo.Trim
                    Cmd.Parameters.Add(parDeliverdTo)
                    Dim intR As Integer = Cmd.ExecuteNonQuery
                    If intR > 0 Then
                        strsql = "                                  UPDATE scanresult "
                        strsql = strsql & "     SET SRC_DELIVERED = 'Y', SRC_REPSTATUS = 'I'"
                        strsql = strsql & "   WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?"
                        Cmd.CommandText = strsql
                        Cmd.Parameters.Clear()
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Dim intRowCount As Integer = Cmd.ExecuteNonQuery
                        If intRowCount <= 0 Then
                            Throw New Exception("scanresult Not Updated in Single Result delivery")
                        End If

                    End If
                End If

DeliverFilm:

                ' The film step runs after either delivery path. It always uses the DTO's own
                ' bill, count and product code, even when the all-bills loop delivered other
                ' products.
                If CType(RadDeliDTo.AllFilimDetails, String) = "Y" Then
                    ' A fresh table is needed because RadDeliDT may still hold the pending-results
                    ' rows from the all-bills query.
                    RadDeliDT = New DataTable
                    strsql = "                      Select fl_CODE"
                    strsql = strsql & "    FROM radiologyfilmdetl"
                    strsql = strsql & "   WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?"
                    Cmd.CommandText = strsql
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                    Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                    Using PtReader As OleDbDataReader = Cmd.ExecuteReader
                        RadDeliDT.Load(PtReader)
                    End Using
                    ' For each film linked to the result, a movement row is inserted and the film
                    ' is marked issued. Neither statement's row count is checked, so a film that
                    ' matches nothing does not abort the transaction.
                    For Each Row In RadDeliDT.Rows

                        strsql = "                        INSERT INTO radiologyfilmmovementdetl (BMC_SLNO,"
                        strsql = strsql & "                                       BMC_CNT,"
                        strsql = strsql & "                                       PD_CODE,"
                        strsql = strsql & "                                       fl_code,"
                        strsql = strsql & "                                       rfd_date,"
                        strsql = strsql & "                                       scan_no,"
                        strsql = strsql & "                                       rfc_remarks,"
                        strsql = strsql & "                                       rfc_type)"

                        strsql = strsql & "     VALUES (?,"
                        strsql = strsql & "                        ?,"
                        strsql = strsql & "                        ?,"
                        strsql = strsql & "                        ?,"
                        strsql = strsql & "             sysdate,"
                        ' The scan number is looked up by a scalar subquery on bill, product and
                        ' count. Its three ? marks take the 5th to 7th parameters in that order,
                        ' which is why the code is added before the count below. No match stores
                        ' NULL; more than one match makes the database raise an error, which rolls
                        ' back the transaction.
                        strsql = strsql & "             (select scan_no from scanresult where BMC_SLNO=? and pd_code=? and BMC_CNT=?  ),"
                        strsql = strsql & "                       ?,"
                        strsql = strsql & "                        'I')"
                        Cmd.CommandText = strsql
                        Cmd.Parameters.Clear()
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = Row("fl_CODE").ToString()
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                        ' The eighth value, for rfc_remarks, is the delivered-to text.
                        Dim parDeliverdTo As New OleDbParameter("", OleDbType.VarChar)
                        parDeliverdTo.Value = RadDeliDTo.DeliverdTo.Trim
                        Cmd.Parameters.Add(parDeliverdTo)

                        Dim intFlmRes As Integer = Cmd.ExecuteNonQuery
                        ' flc_issued is set to 'I' for this film code only, keyed by bill, count,
                        ' product and film.
                        strsql = "    UPDATE radiologyfilmdetl "
                        strsql = strsql & "     SET flc_issued = 'I'"
                        strsql = strsql & "   WHERE     BMC_SLNO = ?"
                        strsql = strsql & "         AND BMC_CNT = ?"
                        strsql = strsql & "         AND PD_CODE = ?"
                        strsql = strsql & "         AND fl_CODE = ?"
                        Cmd.CommandText = strsql
                        Cmd.Parameters.Clear()
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = Row("fl_CODE").ToString()
                        Dim inty As Integer = Cmd.ExecuteNonQuery
                    Next

                Else
                    ' Without the all-films flag, only the single film named by FilmCode is marked
                    ' issued, and no movement row is written. An empty FilmCode skips the film
                    ' step entirely.
                    If RadDeliDTo.FilmCode.Trim.Length > 0 Then

                        strsql = "    UPDATE radiologyfilmdetl "
                        strsql = strsql & "     SET flc_issued = 'I'"
                        strsql = strsql & "   WHERE     BMC_SLNO = ?"
                        strsql = strsql & "         AND BMC_CNT = ?"
                        strsql = strsql & "         AND PD_CODE = ?"
                        strsql = strsql & "         AND fl_CODE = ?"
                        Cmd.CommandText = strsql
                        Cmd.Parameters.Clear()
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcSlno.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.BmcCnt.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.PdCode.Trim
                        Cmd.Parameters.Add("", OleDbType.VarChar).Value = RadDeliDTo.FilmCode.Trim
                        Dim intResults As Integer = Cmd.ExecuteNonQuery

                    End If
                End If
            End With
            ' Commit happens only after every delivery, scanresult flag and film change has
            ' succeeded. Any earlier throw lands in the catch with nothing committed.
            Trs.Commit()
            Conn.Close()
            Return True

        Catch ex As Exception
            ' Rolling back first undoes all delivery and film changes made on this command before
            ' the error is logged.
            Trs.Rollback()
            ' An error whose message names PK_TESTRESULTDELIVERY returns a text message instead of
            ' False. Callers can then tell a clash on the delivery key apart from other failures.
            ' Both branches write the same log entry.
            If ex.Message.Contains("PK_TESTRESULTDELIVERY") Then
                MyAppconfig.SaveTextToFile(
               "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return "The Result is Already Delivered By Another User"
            Else
                MyAppconfig.SaveTextToFile(
                "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return False
            End If
        Finally
            ' Disposing the connection also closes it when the catch path returned without calling
            ' Close.
            Cmd.Dispose()
            Conn.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Retrieves Rads Based on Selected Filters 
    ''' </summary>
    ''' <returns>DataTable</returns>
    Public Function GetResultPrint(ByVal OuCode As Object, ByVal PgCode As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal Mh_Code As String, ByVal DateType As String) As DataTable

        ' The read runs on its own connection without a transaction. Three kinds of values are
        ' bound in placeholder order: the unit code, then each group code from PgCode, then
        ' Mh_Code. The dates are written into the SQL text instead.
        Dim MyAppConfig As New AppSettings
        Dim MyConn As New OleDbConnection
        Dim MyCmd As New OleDbCommand
        Dim myDataTable As New DataTable

        Dim strSQL As String = ""
        Try
            ' A blank group filter becomes a pair of quotes. AddInListParameters reads that as one
            ' quoted empty item, so the IN clause still gets exactly one placeholder.
            If PgCode.Trim = "" Then
                PgCode = "''"
            End If

            MyConn.ConnectionString = MyAppConfig.GetConnectionString()
            MyConn.Open()
            MyCmd.Connection = MyConn
            strSQL = "              SELECT billdetl.BDC_RADORDERNO SRC_RADORDERNO,"
            strSQL = strSQL & "             scanresult.scan_no,"
            strSQL = strSQL & "             scanresult.ip_no,"
            strSQL = strSQL & "             billmast.bmc_slno,"
            strSQL = strSQL & "             billmast.BM_NO,"
            strSQL = strSQL & "             billmast.BMD_DATE,"
            strSQL = strSQL & "             DECODE (billmast.BMC_IPOP, 'I', 'IP', 'OP') bmc_ipopind,"
            strSQL = strSQL & "             billmast.PT_NO,"
            strSQL = strSQL & "            initcap(billmast.PTC_NAME) PTC_NAME,"
            strSQL = strSQL & "             scanresult.PD_CODE,"
            strSQL = strSQL & "            prodescription.pg_code,"
            strSQL = strSQL & "            initcap(prodescription.pdc_desc) pdc_desc,BMC_MOBILENO, "
            strSQL = strSQL & "             NVL (scanresult.scan_CHECKED, 'Y') scan_CHECKED,nvl(PTC_PTTYPE,'N') PTC_PTTYPE,nvl(PTC_MLC,'N') PTC_MLC,nvl(BMC_ER,'N') BMC_ER ,nvl(SCAN_PRINTED,'N') SCAN_PRINTED,nvl(SCAN_ENTERED,'N') SCAN_ENTERED,patient.PTC_EMAIL,scanresult.BMC_CNT"
            strSQL = strSQL & "        FROM scanresult, billmast, prodescription,patient,billdetl"
            ' PATIENT is outer-joined with (+), so results whose patient row is missing are still
            ' returned, with NULL email. The other four tables are inner-joined on bill, product
            ' and count.
            strSQL = strSQL & "       WHERE  SCANRESULT.PT_NO=PATIENT.PT_NO(+) and   scanresult.bmc_slno = billmast.bmc_slno"
            strSQL = strSQL & "            AND billdetl.bmc_slno = billmast.bmc_slno"
            strSQL = strSQL & "            AND scanresult.pd_code = billdetl.pd_code"
            strSQL = strSQL & "            AND scanresult.bmc_cnt = billdetl.bmc_cnt"
            strSQL = strSQL & "             AND billdetl.ORIGINAL_OUCODE = ?"
            ' This value binds to the ORIGINAL_OUCODE placeholder. It must be added before the
            ' group-code parameters, whose placeholders come later in the text. OuCode is typed
            ' Object, so Trim is resolved at run time.
            MyCmd.Parameters.Add("", OleDbType.VarChar).Value = OuCode.Trim()
            strSQL = strSQL & "             AND prodescription.pd_code = scanresult.PD_CODE"
            ' Only results already entered, with TSC_PDCODESUB still NULL, are listed. A NULL
            ' SCAN_ENTERED counts as not entered.
            strSQL = strSQL & "             AND NVL (scanresult.scan_ENTERED, 'N') = 'Y'"
            strSQL = strSQL & "             AND scanresult.TSC_PDCODESUB IS NULL"
            strSQL = strSQL & "             AND prodescription.pg_code IN"
            strSQL = strSQL & "                    (" & AddInListParameters(MyCmd, PgCode.Trim()) & ")"
            ' DateType "E" filters on the scan date; any other value, including Nothing, filters
            ' on the bill-detail date.
            If DateType = "E" Then
                ' The range covers whole days: from 00:00:00 on Fdate to 23:59:59 on Tdate, and
                ' any time part of either argument is ignored. InvariantCulture keeps the "/"
                ' separator fixed, so the text always matches the 'dd/MM/yyyy' mask whatever the
                ' server culture.
                strSQL = strSQL & "             AND  (scan_date) BETWEEN TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')"
                strSQL = strSQL & "                                       AND TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"

            Else
                strSQL = strSQL & "             AND  (billdetl.bmd_date) BETWEEN TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')"
                strSQL = strSQL & "                                       AND TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"

            End If


            ' This ? is the last placeholder, so its parameter is added after the group codes.
            strSQL = strSQL & "             AND billmast.mh_code = ?"
            ' NVL(link, own value) equals the row's own value when the link column is NULL or
            ' points to the row itself. A result linked to a different bill, count or product is
            ' excluded, so only unlinked or primary results appear.
            strSQL = strSQL & "   and scanresult.bmc_slno  = nvl(scanresult.SRC_LINKEDBMCSLNO,scanresult.bmc_slno ) "
            strSQL = strSQL & "   and scanresult.bmc_cnt   = nvl(scanresult.SRC_LINKEDBMCCNT,scanresult.bmc_CNT ) "
            strSQL = strSQL & "   and scanresult.pd_code   = nvl(scanresult.SRC_LINKEDPDCODE,scanresult.pd_code ) "
            ' Newest bill dates come first, then bills by number, then tests by description.
            strSQL = strSQL & "    ORDER BY billdetl.bmd_date DESC, billmast.bm_no, prodescription.pdc_desc"
            MyCmd.CommandText = strSQL
            MyCmd.Parameters.Add("", OleDbType.VarChar).Value = Mh_Code.Trim

            Using PtReader As OleDbDataReader = MyCmd.ExecuteReader
                myDataTable.Load(PtReader)
            End Using

            MyConn.Close()
            Return myDataTable

        Catch ex As Exception
            MyAppConfig.SaveTextToFile(
            "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing, not an empty table, so it must check before
            ' using the result.
            Return Nothing
        Finally
            ' Close runs again here even after the success path closed the connection. Calling
            ' Close on a closed connection does nothing.
            MyConn.Close()
            MyCmd.Dispose()
            MyConn.Dispose()
            MyAppConfig = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the entered results for a set of bills, passed as a comma-separated list that may be
    ''' quoted, such as "'B1','B2'". Each item becomes its own bound parameter. Each row carries
    ''' bill, patient and test details plus fixed selection flags for the print screen. Returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function GetResultForPrinting(ByVal BillNos As String) As DataTable

        Dim MyAppConfig As New AppSettings
        Dim MyConn As New OleDbConnection
        Dim MyCmd As New OleDbCommand
        Dim myDataTable As New DataTable

        Dim strSQL As String = ""
        Try

            MyConn.ConnectionString = MyAppConfig.GetConnectionString()
            MyConn.Open()
            MyCmd.Connection = MyConn
            ' The test description and the patient email come from scalar subqueries, so a missing
            ' match yields NULL, not a dropped row. select_flg, r_protect and SELECT_ALL are
            ' constant columns returned for every row.
            strSQL = "     SELECT scanresult.BMC_SLNO,scanresult.SCAN_NO, "
            strSQL = strSQL & "         scanresult.BMC_CNT,"
            strSQL = strSQL & "         scanresult.PT_NO,"
            strSQL = strSQL & "         scanresult.PD_CODE,"
            strSQL = strSQL & "         scanresult.TSC_PDCODESUB,"
            strSQL = strSQL & "         (SELECT PRODESCRIPTION.PDC_DESC"
            strSQL = strSQL & "            FROM PRODESCRIPTION"
            strSQL = strSQL & "           WHERE PRODESCRIPTION.PD_CODE = scanresult.PD_CODE)"
            strSQL = strSQL & "            ResultTest,"
            strSQL = strSQL & "         BILLMAST.BM_NO,"
            strSQL = strSQL & "         BILLMAST.BMD_DATE,"
            strSQL = strSQL & "         BILLMAST.PTC_NAME,"
            strSQL = strSQL & "         nvl(scanresult.SCAN_PRINTED,'N') SCAN_PRINTED,"
            strSQL = strSQL & "                  'Y' select_flg,"
            strSQL = strSQL & "                  'N' r_protect,"
            strSQL = strSQL & "       nvl(scanresult.SCAN_CHECKED,'N') SCAN_CHECKED,"
            strSQL = strSQL & "         scanresult.SRC_REPSTATUS SRC_REPSTATUS,"
            strSQL = strSQL & "                  'Y' SELECT_ALL,"
            strSQL = strSQL & "         scanresult.IP_NO,"
            ' seq_no is 1 when SRC_REPSTATUS is one of the listed codes and 2 for any other value,
            ' including NULL, which matches no listed code.
            strSQL = strSQL & "         DECODE (scanresult.SRC_REPSTATUS,"
            strSQL = strSQL & "                 'N', 1,"
            strSQL = strSQL & "                  'B', 1,"
            strSQL = strSQL & "                  'G', 1,"
            strSQL = strSQL & "                  'F', 1,"
            strSQL = strSQL & "                  'U', 1,"
            strSQL = strSQL & "                  'S', 1,"
            strSQL = strSQL & "                  'D', 1,"
            strSQL = strSQL & "                  'A', 1,"
            strSQL = strSQL & "                  'Y', 1,"
            strSQL = strSQL & "                  'X', 1,"
            strSQL = strSQL & "                  'I', 1,"
            strSQL = strSQL & "                 2)"
            strSQL = strSQL & "            seq_no,"
            strSQL = strSQL & "         SCAN_PRINTED,prodescription.pg_code,"
            strSQL = strSQL & "       (select ptc_email from patient where patient.pt_no=BILLMAST.PT_NO) ptc_email "
            strSQL = strSQL & "    FROM scanresult, BILLMAST,prodescription"
            ' The bill numbers are bound as parameters through AddInListParameters. This is the
            ' only parameter source in the query, so no ordering concerns arise. Only rows with
            ' SCAN_ENTERED exactly 'Y' are returned; NULL is excluded.
            strSQL = strSQL & "   WHERE   scanresult.pd_code=prodescription.pd_code and  ( (scanresult.BMC_SLNO IN (" & AddInListParameters(MyCmd, BillNos.Trim) & "))"
            strSQL = strSQL & "          AND (scanresult.SCAN_ENTERED = 'Y'))"
            strSQL = strSQL & "         AND (BILLMAST.BMC_SLNO = scanresult.BMC_SLNO)"
            MyCmd.CommandText = strSQL

            ' The query has no ORDER BY, so callers must not rely on the row order.
            Using PtReader As OleDbDataReader = MyCmd.ExecuteReader
                myDataTable.Load(PtReader)
            End Using

            MyConn.Close()
            Return myDataTable

        Catch ex As Exception
            MyAppConfig.SaveTextToFile(
            "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure, including an empty or unparseable bill list rejected by the database,
            ' returns Nothing after logging.
            Return Nothing
        Finally
            MyConn.Close()
            MyCmd.Dispose()
            MyConn.Dispose()
            MyAppConfig = Nothing
        End Try
    End Function
#End Region

End Class
