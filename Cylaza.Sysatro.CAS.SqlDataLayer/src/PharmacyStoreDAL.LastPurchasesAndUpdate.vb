' Reads the last three purchases of an item and applies edits and deletions to purchase order
' marking rows, using positional OleDb parameters against an Oracle-style schema (NVL, TO_CHAR,
' SYSDATE, to_date). The read method works on the class's shared connection and command fields: it
' finds up to three purchase serial numbers with repeated MAX queries, then joins purchase header
' and detail rows for them. The update method builds its own connection, command and transaction,
' and walks an item list. For each flagged item it writes an APPLOG audit row before changing
' ORDERPREP and INDENTDETL, then commits once at the end. Both methods log exceptions to a file
' and report failure through their return value instead of rethrowing.
Imports System
Imports System.Linq
Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Math
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region "Variable Declaration"
#End Region

    ''' <summary>
    ''' Returns the detail lines of up to three most recent purchases of one item, newest serial
    ''' first, or Nothing if any step throws.
    ''' </summary>
    Public Function Getlastpurchasefordisp(Optional ByVal itcode As String = "") As DataTable
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim puslno As String = ""
        Dim puslno2 As String = ""
        Dim puslno3 As String = ""
        Try
            ' The connection string is set again on each call because the Finally block disposes
            ' both shared objects at the end of every call.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' With an empty item code every lookup is skipped, all three serials stay "", and the
            ' final query still runs with those empty values.
            If itcode <> "" Then
                sSQL = "select Max ( PUC_SLNO ) from purdetl" _
                    & " where it_code = ?"
                _OleDbCommand.CommandText = sSQL
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("it_code", itcode)

                ' MAX over no matching rows yields NULL, so the serial stays "" and the later
                ' lookups are skipped. The scalar query runs twice, once for the check and once
                ' for the value.
                If Not IsDBNull(_OleDbCommand.ExecuteScalar) Then
                    puslno = _OleDbCommand.ExecuteScalar()

                End If


            End If
            ' The second lookup excludes the latest serial, so its MAX is the second-latest
            ' purchase of the item.
            If puslno <> "" Then
                sSQL = "select Max ( PUC_SLNO ) from purdetl" _
                    & " where it_code = ?" _
                    & " and not PUC_SLNO = ?"
                _OleDbCommand.CommandText = sSQL
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("it_code", If(itcode, ""))
                _OleDbCommand.Parameters.AddWithValue("puc_slno", puslno)
                If Not IsDBNull(_OleDbCommand.ExecuteScalar) Then

                    puslno2 = _OleDbCommand.ExecuteScalar()

                End If
            End If
            ' The third lookup excludes the first two serials. For serials 105, 98, 90 and 77, the
            ' three steps give 105, then 98, then 90.
            If puslno2 <> "" Then
                sSQL = "select Max ( PUC_SLNO ) from purdetl" _
                    & " where it_code = ?"
                sSQL = sSQL & "   and not PUC_SLNO in ( ?, ?) "
                _OleDbCommand.CommandText = sSQL
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("it_code", If(itcode, ""))
                _OleDbCommand.Parameters.AddWithValue("puc_slno1", puslno)
                _OleDbCommand.Parameters.AddWithValue("puc_slno2", puslno2)
                If Not IsDBNull(_OleDbCommand.ExecuteScalar) Then

                    puslno3 = _OleDbCommand.ExecuteScalar()
                End If
            End If

            ' NVL turns missing rate, stock value, quantity, free and MRP into 0, and the purchase
            ' date is returned as DD/MM/YYYY text rather than a date value.
            sSQL = " SELECT a.puc_slno slno, " _
                 & "         NVL(b.PDN_RATE,0) rates, " _
                 & "         NVL(b.PDN_STVAL,0) stkvalue, " _
                 & "         a.su_code party, " _
                 & "         TO_CHAR(a.pud_date,'DD/MM/YYYY') pudDAY, " _
                 & "         a.pu_no doc, " _
                 & "         a.puc_billno bill, " _
                 & "         NVL(b.pdn_qty,0) qty, " _
                 & "         NVL(b.pdn_Free,0) free, " _
                 & "         b.itc_purtype purchtype, " _
                 & "         b.itc_fretype freetype, " _
                 & "         b.itc_batchno, " _
                 & "         NVL(b.itn_originalmrp,0) itn_originalmrp " _
                 & "    FROM purmast a, purdetl b " _
                 & "   WHERE     a.puc_slno = b.puc_slno " _
                 & "         AND a.puc_slno IN (?, ?,?) "
            ' A purchase can hold many items, so the item filter keeps only this item's detail
            ' lines within the chosen purchases.
            sSQL = sSQL _
                & "         AND b.it_code = ?"
            sSQL = sSQL & "ORDER BY a.puc_slno DESC, b.it_code DESC "


            _OleDbCommand.CommandText = sSQL
            _OleDbCommand.Parameters.Clear()
            ' OleDb binds parameters by position, not by name, so these four must be added in
            ' placeholder order: three serials, then the item code.
            _OleDbCommand.Parameters.AddWithValue("puc_slno1", puslno)
            _OleDbCommand.Parameters.AddWithValue("puc_slno2", puslno2)
            _OleDbCommand.Parameters.AddWithValue("puc_slno3", puslno3)
            _OleDbCommand.Parameters.AddWithValue("it_code", If(itcode, ""))
            ' Load copies every row into the table, and Using closes the reader before the Finally
            ' block disposes the command and connection.
            Using reader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt

        Catch ex As Exception
            ' The log line carries the class and method names, the exception message and the raw
            ' URL of the current HTTP request.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing, because a failure returns no table rather than an
            ' empty one.
            Return Nothing
        Finally
            ' The shared command and connection are disposed on success and failure alike.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies delete and edit flags from each item in the DTO's ItemList inside one transaction,
    ''' returning True after commit or False after a logged exception.
    ''' </summary>
    Public Function UpdatePruchases(ByVal _PurchaseOrderMarkingDTO As PurchaseOrderMarkingDTO) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim sSQL As String = ""
        Dim dt As New DataTable
        ' These are local objects, not the class fields. The connection opens before the Try, so a
        ' connect failure reaches the caller instead of returning False.
        Dim _sqlConn As New OleDbConnection()
        Dim _OleDbCommand As New OleDbCommand
        _sqlConn.ConnectionString = _AppSettings.GetConnectionString()
        _sqlConn.Open()
        _OleDbCommand.Connection = _sqlConn
        Try
            ' All audit inserts, deletes and updates for every item share this transaction, so one
            ' failing item leaves the whole batch uncommitted.
            Dim _oledbtrna As OleDbTransaction = _sqlConn.BeginTransaction()
            _OleDbCommand.Transaction = _oledbtrna
            sSQL = ""
            With _PurchaseOrderMarkingDTO
                ' Each item is checked for both flags. An item with both set is deleted first, and
                ' the edit that follows then finds no indent row to log.
                For Each _EditEntrylistDTO In _PurchaseOrderMarkingDTO.ItemList
                    With _EditEntrylistDTO
                        If .deletemode = "1" Then
                            ' The audit row is written before the deletes, with action 'C' and the
                            ' item's description, quantity and rate in the before and after texts.
                            sSQL = " INSERT INTO APPLOG (APC_MODULE, "
                            sSQL += "                    APD_DATE, "
                            sSQL += "                    APC_DOCNO, "
                            sSQL += "                    APD_DOCDATE, "
                            sSQL += "                    APC_TYPE, "
                            sSQL += "                    APC_BEFORE, "
                            sSQL += "                    APC_ACTION, "
                            sSQL += "                    APC_AFTER, "
                            sSQL += "                    US_CODE, "
                            sSQL += "                    APC_REASON, "
                            sSQL += "                    CREATED_US_CODE, "
                            sSQL += "                    APC_MODULEFROM) "
                            sSQL += "     VALUES ( "
                            sSQL += "               'PS', "
                            sSQL += "               SYSDATE, "
                            sSQL += "               ?,"
                            ' The document date goes in as a literal built by GetDateString, and
                            ' its dd/MM/yyyy pattern must match the to_date mask.
                            sSQL += "             to_date('" + New ClassDbFunctions().GetDateString(.OR_DATE, "dd/MM/yyyy") + "','dd/MM/yyyy'),"
                            sSQL += "               'DELETE PURCHASE ORDER MARKING', "
                            sSQL += "               ?, "
                            sSQL += "               'C', "
                            sSQL += "               ?, "

                            sSQL += "               ?,"
                            sSQL += "               ?, "
                            sSQL += "               ?, "
                            ' The store version number is written into the SQL text as part of
                            ' APC_MODULEFROM.
                            sSQL += "               'Store Ver. " & _AppSettings.GetVersionNumber().ToString & "'"
                            sSQL += ")"

                            _OleDbCommand.CommandText = sSQL
                            _OleDbCommand.Parameters.Clear()
                            ' Six values fill the six placeholders in column order: document
                            ' number, before text, after text, user, reason and creating user.
                            _OleDbCommand.Parameters.AddWithValue("APC_DOCNO", If(.INC_SLNO, ""))
                            _OleDbCommand.Parameters.AddWithValue("APC_BEFORE", "Item : " & .ITC_DESC & " old Indent qty. : " & .INN_QTY & " New Indent rate : " & .INN_RATE)
                            _OleDbCommand.Parameters.AddWithValue("APC_AFTER", "Item : " & .ITC_DESC & " old Indent qty. : " & .INN_QTY & " old Indent rate : " & .INN_RATE)
                            _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.US_CODE, ""))
                            ' Left keeps at most the first 100 characters of the cancel remarks.
                            _OleDbCommand.Parameters.AddWithValue("APC_REASON", Left(.CancelRemarks, 100))
                            _OleDbCommand.Parameters.AddWithValue("CREATED_US_CODE", If(.US_CODE, ""))
                            _OleDbCommand.ExecuteNonQuery()

                            ' The date condition spans the whole order day, from 00:00:00 to
                            ' 23:59:59, so rows stamped with any time on that day are removed.
                            sSQL = " DELETE FROM   ORDERPREP    "
                            sSQL += "   WHERE       IT_CODE   = ? "
                            sSQL += "       AND   SU_CODE   = ? "
                            sSQL += "       AND   ST_CODE   = ? "
                            sSQL += "       AND OR_DATE  between to_date('" + _genFun.GetDateString(.OR_DATE, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            sSQL += " and  to_date('" + _genFun.GetDateString(.OR_DATE, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                            sSQL += "        AND   IN_NO   = ? "
                            _OleDbCommand.CommandText = sSQL
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("SU_CODE", If(.SU_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("ST_CODE", If(.ST_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("IN_NO", If(.IN_NO, ""))
                            _OleDbCommand.ExecuteNonQuery()

                            ' In Visual Basic, Nothing compares equal to "", so an item without an
                            ' indent serial skips the indent deletion and only its ORDERPREP rows
                            ' go.
                            If .INC_SLNO <> "" Then
                                sSQL = " DELETE FROM ""INDENTDETL"" "
                                sSQL += "      WHERE     ""INC_SLNO"" = ?"
                                sSQL += "            AND ""IT_CODE"" = ?"
                                sSQL += "            AND ""ITN_SLNO"" = ?"
                                _OleDbCommand.CommandText = sSQL
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.Parameters.AddWithValue("INC_SLNO", If(.INC_SLNO, ""))
                                _OleDbCommand.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                                ' Concatenating with "" turns a Nothing serial into an empty
                                ' string before binding.
                                _OleDbCommand.Parameters.AddWithValue("ITN_SLNO", "" & .ITN_SLNO)
                                _OleDbCommand.ExecuteNonQuery()
                            End If
                        End If

                        If .editmode = "1" Then

                            ' The current quantity and rate are read before the update, so the
                            ' audit row can record the values being replaced.
                            sSQL = " SELECT  INN_QTY,INN_RATE from INDENTDETL where ""INC_SLNO"" = ? AND ""IT_CODE"" = ? AND ""ITN_SLNO"" = ?"

                            _OleDbCommand.CommandText = sSQL
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.Parameters.AddWithValue("INC_SLNO", If(.INC_SLNO, ""))
                            _OleDbCommand.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("ITN_SLNO", "" & .ITN_SLNO)
                            ' A fresh table per item keeps rows from an earlier item out of this
                            ' item's before text.
                            dt = New DataTable
                            Using reader = _OleDbCommand.ExecuteReader()
                                dt.Load(reader)
                            End Using

                            ' The audit row is written only when the indent line exists. The
                            ' ORDERPREP update below runs either way.
                            If dt.Rows.Count > 0 Then


                                sSQL = " INSERT INTO APPLOG (APC_MODULE, "
                                sSQL += "                    APD_DATE, "
                                sSQL += "                    APC_DOCNO, "
                                sSQL += "                    APD_DOCDATE, "
                                sSQL += "                    APC_TYPE, "
                                sSQL += "                    APC_BEFORE, "
                                sSQL += "                    APC_ACTION, "
                                sSQL += "                    APC_AFTER, "
                                sSQL += "                    US_CODE, "
                                sSQL += "                    APC_REASON, "
                                sSQL += "                    CREATED_US_CODE,"
                                sSQL += "                    APC_MODULEFROM) "
                                sSQL += "     VALUES ( "
                                sSQL += "               'PS', "
                                sSQL += "               SYSDATE, "
                                sSQL += "                ?,"
                                sSQL += "             to_date('" + New ClassDbFunctions().GetDateString(.OR_DATE, "dd/MM/yyyy") + "','dd/MM/yyyy'),"
                                sSQL += "               'EDIT PURCHASE ORDER MARKING', "
                                sSQL += "                ?, "
                                sSQL += "               'M', "
                                sSQL += "                 ?, "

                                sSQL += "                ?,"
                                ' An edit records an empty reason and action 'M', so only five
                                ' placeholders are bound here.
                                sSQL += "               '', "
                                sSQL += "              ?, "
                                sSQL += "               'Store Ver. " & _AppSettings.GetVersionNumber().ToString & "'"
                                sSQL += "               )"

                                _OleDbCommand.CommandText = sSQL
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.Parameters.AddWithValue("APC_DOCNO", If(.INC_SLNO, ""))
                                ' The before text comes from the row just read, and the after text
                                ' from the DTO's new quantity and rate.
                                _OleDbCommand.Parameters.AddWithValue("APC_BEFORE", "Item : " & .ITC_DESC & " Indent qty. : " & dt.Rows(0).Item("INN_QTY") & " Old Indent rate : " & dt.Rows(0).Item("INN_RATE"))
                                _OleDbCommand.Parameters.AddWithValue("APC_AFTER", "Item : " & .ITC_DESC & " New Indent qty. : " & .INN_QTY & " New Indent rate : " & .INN_RATE)
                                _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.US_CODE, ""))
                                _OleDbCommand.Parameters.AddWithValue("CREATED_US_CODE", If(.US_CODE, ""))
                                _OleDbCommand.ExecuteNonQuery()

                            End If

                            ' This filter compares OR_DATE to midnight of the order day, so unlike
                            ' the delete's day range it matches only rows with no time part.
                            sSQL = " UPDATE ""ORDERPREP"" "
                            sSQL += "   SET ""PDN_RATE"" = ?,"
                            sSQL += "       ""ORN_FREE"" = ?,"
                            sSQL += "       ""ORN_MANUAL"" = ?"
                            sSQL += " WHERE     ""IT_CODE"" = ?"
                            sSQL += "       AND ""SU_CODE"" = ?"
                            sSQL += "       AND ""ST_CODE"" = ?"
                            sSQL += "       AND ""OR_DATE"" = to_date('" + New ClassDbFunctions().GetDateString(.OR_DATE, "dd/MM/yyyy") + "','dd/MM/yyyy')"
                            sSQL += "       AND ""IN_NO"" = ?"
                            sSQL += "       AND ""OR_DATE"" = to_date('" + New ClassDbFunctions().GetDateString(.OR_DATE, "dd/MM/yyyy") + "','dd/MM/yyyy') "

                            _OleDbCommand.CommandText = sSQL
                            _OleDbCommand.Parameters.Clear()
                            ' Rate, free and manual values are bound as strings, with Nothing
                            ' becoming "".
                            _OleDbCommand.Parameters.AddWithValue("PDN_RATE", "" & .PDN_RATE)
                            _OleDbCommand.Parameters.AddWithValue("ORN_FREE", "" & .ORN_FREE)
                            _OleDbCommand.Parameters.AddWithValue("ORN_MANUAL", "" & .ORN_MANUAL)
                            _OleDbCommand.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("SU_CODE", If(.SU_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("ST_CODE", If(.ST_CODE, ""))
                            _OleDbCommand.Parameters.AddWithValue("IN_NO", If(.IN_NO, ""))
                            _OleDbCommand.ExecuteNonQuery()

                            ' Indent quantity and rate are updated only for items that carry an
                            ' indent serial.
                            If .INC_SLNO <> "" Then
                                sSQL = " UPDATE ""INDENTDETL"" "
                                sSQL += "   SET ""INN_QTY"" = ?, ""INN_RATE"" = ? "
                                sSQL += " WHERE ""INC_SLNO"" = ? AND ""IT_CODE"" = ? AND ""ITN_SLNO"" = ?"

                                _OleDbCommand.CommandText = sSQL
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.Parameters.AddWithValue("INN_QTY", "" & .INN_QTY)
                                _OleDbCommand.Parameters.AddWithValue("INN_RATE", "" & .INN_RATE)
                                _OleDbCommand.Parameters.AddWithValue("INC_SLNO", If(.INC_SLNO, ""))
                                _OleDbCommand.Parameters.AddWithValue("IT_CODE", If(.IT_CODE, ""))
                                _OleDbCommand.Parameters.AddWithValue("ITN_SLNO", "" & .ITN_SLNO)
                                _OleDbCommand.ExecuteNonQuery()
                            End If

                        End If
                    End With
                Next
            End With

            ' The commit happens once, after every item has been processed, and any exception
            ' before it skips the commit.
            _oledbtrna.Commit()
            _sqlConn.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' False means nothing from this call was committed, and the details go only to the log
            ' file.
            Return False
        Finally
            ' The command and connection are disposed whether the batch committed or failed.
            _OleDbCommand.Dispose()
            _sqlConn.Dispose()
        End Try

    End Function
End Class
