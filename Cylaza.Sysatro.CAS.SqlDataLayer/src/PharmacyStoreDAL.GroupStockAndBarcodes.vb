' Data-access queries and writes for group stock, pending purchase orders, barcode assignment and
' barcode print lists, all built as Oracle-style SQL and run through OleDb. The three read methods
' at the top use the class-level _sqlCon, _OleDbCommand and _appSetting, load a reader into a
' DataTable and dispose the shared connection and command on exit. The later methods each create
' their own AppSettings, connection and command, and the three writers wrap their statements in
' one transaction. UpdateBarcodes stamps barcode numbers onto stock rows, ReservePrintingItems
' files rows under a generated print code, and GetReservedBarcodeDetails and DeleteBarcodeData
' then read or remove rows by that code. Every method logs a failure through SaveTextToFile and
' returns Nothing, or an empty string for ReservePrintingItems, instead of rethrowing.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

#End Region

Partial Public Class PharmacyStoreDAL

#Region "Variable Declaration"

#End Region

    ''' <summary>
    ''' Looks up the CM_CODE of the given item, then returns every item sharing that CM_CODE that is
    ''' listed in the given store, with quantity on hand summed per group. A null ItmCode fails on
    ''' Trim inside the Try block, so it is logged and yields Nothing like any other error.
    ''' </summary>
    Public Function GetGroupStock(ByVal ItmCode As String, ByVal StCode As String) As DataTable

        Dim _SQL As String = ""
        Dim _DT As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _SQL = "   Select MEDDESC.CM_CODE"
            _SQL &= "      ,MEDGENCOMB.CMC_DESC"
            _SQL &= "      ,MEDGENCOMB.CMN_MAXQTY"
            _SQL &= "      ,MEDGENCOMB.CMN_MINQTY"
            _SQL &= "      ,MEDGENCOMB.CMN_REORDLVL"
            _SQL &= "      ,SUM(PSTMEDDETL.ITN_QOH) QOH"


            _SQL &= "             FROM MEDDESC"
            _SQL &= "     ,medstore "
            _SQL &= "     ,MEDGENCOMB "
            _SQL &= "     ,PSTMEDDETL "

            _SQL &= "             WHERE "
            ' The scalar subquery must return one row: no match gives NULL and an empty result,
            ' and several matching rows raise an Oracle error, which lands in the Catch.
            _SQL &= "  MEDDESC.CM_CODE = (select md.CM_CODE from meddesc md where it_code='" & ItmCode.Trim.Replace("'", "''") & "') "
            _SQL &= "      AND    ( MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE )"
            _SQL &= "       AND   ( MEDDESC.IT_CODE = medstore.IT_CODE )"
            _SQL &= "       AND   ( medstore.ST_CODE = '" & StCode.Trim.Replace("'", "''") & "' )"
            ' The (+) outer join keeps items that have no PSTMEDDETL rows; if no item in the group
            ' has any, SUM yields NULL for QOH rather than 0.
            _SQL &= "       AND   ( MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE (+) )"

            ' Grouping only on group-level columns collapses all store items of the CM_CODE into a
            ' single row, so the result has at most one row.
            _SQL &= " GROUP BY MEDDESC.CM_CODE"
            _SQL &= " ,MEDGENCOMB.CMC_DESC"
            _SQL &= " ,MEDGENCOMB.CMN_MAXQTY"
            _SQL &= " ,MEDGENCOMB.CMN_MINQTY"
            _SQL &= " ,MEDGENCOMB.CMN_REORDLVL"


            _OleDbCommand.CommandText = _SQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DT.Load(_OleDbDataReader)
            End Using

            Return _DT

        Catch ex As Exception
            ' Callers must test for Nothing, because a failure returns Nothing while "no data"
            ' returns an empty DataTable.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' These are class-level objects, so they are disposed here whether the query succeeded
            ' or failed.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns open purchase-order lines for one item, joined to their order header and supplier,
    ''' newest POD_DATE first.
    ''' </summary>
    Public Function GetPendingPurchase(ByVal ItmCode As String) As DataTable

        Dim _SQL As String = ""
        Dim _DT As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _SQL = " SELECT PORDDETL.PO_NO, "
            _SQL &= "       PORDDETL.POD_DATE, "
            _SQL &= "       PORDMAST.SU_CODE, "
            ' Purchase-type codes N, B and P become No, Box and Pack; a NULL type is treated as N,
            ' and any other code comes back as NULL because decode has no default.
            _SQL &= "       Decode(nvl(PORDDETL.ITC_PURTYPE,'N'),'N','No','B','Box','P','Pack') ITC_PURTYPE, "
            _SQL &= "       nvl(PORDDETL.PDN_QTY,0) PDN_QTY, "
            _SQL &= "       PORDDETL.T_DLYDATE, "
            _SQL &= "       SUPPLIER.SUC_NAME, "
            _SQL &= "       SUPPLIER.SU_CODE, "
            _SQL &= "       PORDDETL.IT_CODE, "
            _SQL &= "       nvl(PORDDETL.PDN_FREE,0) PDN_FREE, "
            _SQL &= "       nvl(PORDDETL.ITN_STRIP,0) ITN_STRIP, "
            _SQL &= "       nvl(PORDDETL.PDN_SUPQTY,0) PDN_SUPQTY, "
            _SQL &= "      nvl( PORDDETL.PDN_SUPFRQTY,0) PDN_SUPFRQTY, "
            _SQL &= "       PORDDETL.POC_SLNO, "
            _SQL &= "       PORDMAST.POC_SLNO ,PORDDETL.PON_ACTQTY,PORDDETL.PON_ACTFREE"
            _SQL &= "  FROM PORDMAST, PORDDETL, SUPPLIER "
            _SQL &= " WHERE     (PORDDETL.POC_SLNO = PORDMAST.POC_SLNO) "
            _SQL &= "       AND (SUPPLIER.SU_CODE = PORDMAST.SU_CODE) "
            _SQL &= "       AND ( (PORDDETL.IT_CODE = '" & ItmCode.Trim.Replace("'", "''") & "')) "
            ' Both the line and its header must be uncancelled, and the header also not closed or
            ' rejected; NULL in any of these flags counts as 'N'.
            _SQL &= "        And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            _SQL &= "       AND NVL (pordmast.poc_close, 'N') = 'N' "
            _SQL &= "       AND NVL (pordmast.POC_CANCEL, 'N') = 'N' "
            _SQL &= "       AND NVL (pordmast.POC_REJECTED, 'N') = 'N' "
            ' A line is pending while the supplied quantity or the supplied free quantity is
            ' below the ordered amount. A NULL on either side counts as 0, like the nvl
            ' defaults in the select list.
            _SQL &= "       AND (nvl(PORDDETL.PDN_SUPQTY,0) < nvl(porddetl.pdn_qty,0) "
            _SQL &= "            OR nvl(PORDDETL.PDN_SUPFRQTY,0) < nvl(porddetl.pdn_free,0)) order by POD_DATE desc"

            _OleDbCommand.CommandText = _SQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DT.Load(_OleDbDataReader)
            End Using

            Return _DT

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns stock rows with item and supplier details for one or more item codes in one store,
    ''' plus two constant columns, BPRINT set to 'N' and NOCOPY set to 0, on every row.
    ''' </summary>
    Public Function GetBarcodeWiseItemInfo(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable

        Dim _SQL As String = ""
        Dim _DT As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            _SQL = "SELECT PSTMEDSTOCK.IT_CODE, ITC_DESC, ITC_ALIAS, PSTMEDSTOCK.SU_CODE,  "
            _SQL &= "(SELECT SUPPLIER.SUC_NAME FROM SUPPLIER WHERE SUPPLIER.SU_CODE=PSTMEDSTOCK.SU_CODE)   SUC_NAME, "
            _SQL &= "ITC_DOCNO, ITD_DOCDT, ITC_DOCTYPE, ITC_SLNO,  "
            _SQL &= "ITC_BATCHNO, ITD_EXPDATE, PSTMEDSTOCK.ITN_QTY, PSTMEDSTOCK.ITC_PURTYPE, PSTMEDSTOCK.ITN_PRATE,  "
            _SQL &= "PSTMEDSTOCK.ITN_MRP, PSTMEDSTOCK.ITC_MRPTYPE, PSTMEDSTOCK.ITN_STRIP, PSTMEDSTOCK.ITN_PACK,   "
            _SQL &= "PSTMEDSTOCK.ST_CODE, PSTMEDSTOCK.ITN_ORIGINALMRP, PDN_BARCODE,'N' BPRINT,0 NOCOPY  "
            _SQL &= "FROM PSTMEDSTOCK,MEDDESC "
            _SQL &= "WHERE MEDDESC.IT_CODE = PSTMEDSTOCK.IT_CODE AND "
            ' ItemCode is a comma-separated list: quotes are doubled first, then each comma
            ' becomes "', '", so "A1,B2" gives IN ('A1', 'B2'). Only the whole string is trimmed,
            ' so "A1, B2" matches ' B2' with its leading space.
            _SQL &= "PSTMEDSTOCK.IT_CODE in ('" & Replace(Replace(Trim(ItemCode), "'", "''"), ",", "', '") & "') AND PSTMEDSTOCK.ST_CODE='" & Trim(StoreCode).Replace("'", "''") & "' "

            _OleDbCommand.CommandText = _SQL

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DT.Load(_OleDbDataReader)
            End Using

            Return _DT

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Assigns a distinct barcode number to each item, records it in PSTBARCODE and stamps it on
    ''' the matching PSTMEDSTOCK row, all in one transaction. Any exception rolls back every insert
    ''' and update and returns Nothing.
    ''' </summary>
    Public Function UpdateBarcodes(ByVal ItemList As List(Of BarcodeItems)) As BarcodeGeneratedStatus
        Dim cAppSetting As New AppSettings
        Dim sqlSecCmd As New OleDb.OleDbCommand
        Dim sqlSecCon As New OleDb.OleDbConnection
        Dim sqlSecTrans As OleDbTransaction
        Dim strSQL As String = ""
        Dim LastBarCode As Integer
        Dim tmpBarcode As String
        LastBarCode = 0
        Try
            Dim FirstBarCode As Integer = 0
            Dim LatestBarCode As Integer = 0
            sqlSecCon.ConnectionString = cAppSetting.GetConnectionString
            sqlSecCon.Open()
            sqlSecCmd.Connection = sqlSecCon
            sqlSecTrans = sqlSecCon.BeginTransaction
            sqlSecCmd.Transaction = sqlSecTrans

            '**** Get Last NO. ******

            strSQL = "select nvl(last_barcode(sysdate),1) LastBarCode from dual"

            ' The starting number comes from the database function last_barcode for the current
            ' date, with 1 used when it returns NULL.
            sqlSecCmd.CommandText = strSQL
            LastBarCode = CType(sqlSecCmd.ExecuteScalar, Integer)

            tmpBarcode = ""

            ' For each item the candidate number is advanced until PSTBARCODE has no row with it,
            ' so a number already on file is never inserted again.
            For Each Item As BarcodeItems In ItemList
                While True
                    strSQL = "select count(*) from PSTBARCODE where PDN_BARCODE=" & LastBarCode
                    sqlSecCmd.CommandText = strSQL
                    Dim BarCodeExist As Integer = CType(sqlSecCmd.ExecuteScalar, Integer)

                    If BarCodeExist > 0 Then
                        ' The next candidate keeps the characters from position 5 on, adds 1 and
                        ' puts the current four-digit year in front: for 12345678 the suffix 5678
                        ' becomes 5679. Leading zeros in the suffix are lost, so 0042 becomes 43.
                        tmpBarcode = Mid(LastBarCode.ToString, 5)
                        tmpBarcode = Now.Year & (Val(Trim(tmpBarcode)) + 1).ToString
                        LastBarCode = Val(Trim(tmpBarcode))
                    Else
                        Exit While
                    End If
                End While


                ' Rows are written with IT_TYPE 'S' and a NULL EDIDATE, keyed by item, document
                ' type, document number, serial and store.
                strSQL = " INSERT INTO PSTBARCODE ( PDN_BARCODE, IT_CODE, ITC_DOCTYPE, ITC_DOCNO,  "
                strSQL &= "ITC_SLNO, IT_TYPE, STCODE, USCODE, EDIDATE )  "
                strSQL &= "VALUES ( " & LastBarCode & ", '" & Trim(Item.ItemCode).Replace("'", "''") & "', '" & Trim(Item.ItemDocType).Replace("'", "''") & "',  "
                strSQL &= "'" & Trim(Item.ItemDocNo).Replace("'", "''") & "', '" & Trim(Item.ItemSerial).Replace("'", "''") & "', 'S', "
                strSQL &= "'" & Trim(Item.StoreCode).Replace("'", "''") & "', '" & Trim(Item.UserCode).Replace("'", "''") & "', NULL ) "

                sqlSecCmd.CommandText = strSQL
                sqlSecCmd.ExecuteNonQuery()

                ' The stock row is matched on the same five keys as the PSTBARCODE insert, so a
                ' key with no stock row updates nothing.
                strSQL = "update PSTMEDSTOCK set PDN_BARCODE=" & LastBarCode & " where IT_CODE='" & Trim(Item.ItemCode).Replace("'", "''") & "' "
                strSQL &= " and ITC_DOCTYPE='" & Trim(Item.ItemDocType).Replace("'", "''") & "' "
                strSQL &= " and ITC_DOCNO='" & Trim(Item.ItemDocNo).Replace("'", "''") & "' "
                strSQL &= " and ITC_SLNO='" & Trim(Item.ItemSerial).Replace("'", "''") & "' "
                strSQL &= " and ST_CODE='" & Trim(Item.StoreCode).Replace("'", "''") & "' "

                sqlSecCmd.CommandText = strSQL
                sqlSecCmd.ExecuteNonQuery()

                ' The update is executed again here, and its affected-row count decides the
                ' outcome: only when at least one stock row matched is the number recorded as
                ' first or latest and moved on by one; otherwise the same number is tried for the
                ' next item, and the existence check then skips past it.
                Dim UpdateStatus As Integer = sqlSecCmd.ExecuteNonQuery
                If UpdateStatus > 0 Then
                    If FirstBarCode = 0 Then FirstBarCode = LastBarCode
                    LatestBarCode = LastBarCode
                    LastBarCode += 1
                End If
            Next
            Dim _BarcodeGeneratedStatus As New BarcodeGeneratedStatus
            ' Status, StartNo and LastNo are set only when at least one barcode was applied; an
            ' empty list or no matched stock rows commits and returns the object with its
            ' defaults.
            If FirstBarCode > 0 AndAlso LatestBarCode > 0 Then
                _BarcodeGeneratedStatus.StartNo = FirstBarCode
                _BarcodeGeneratedStatus.LastNo = LatestBarCode
                _BarcodeGeneratedStatus.Status = True
            End If
            ' Commit happens only after every item has gone through, so a partial run is never
            ' kept.
            sqlSecTrans.Commit()
            sqlSecCon.Close()
            Return _BarcodeGeneratedStatus
        Catch ex As Exception
            ' sqlSecTrans is Nothing only if the failure came before BeginTransaction, for example
            ' while opening the connection.
            If sqlSecTrans IsNot Nothing Then sqlSecTrans.Rollback()
            cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlSecCmd.Dispose()
            sqlSecCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts every print item under one generated print code in a single transaction and returns
    ''' that code, or an empty string after rolling back on any error.
    ''' </summary>
    Public Function ReservePrintingItems(ByVal PrintingList As List(Of BarcodePrintingItems), ByVal UserCode As String) As String
        Dim cAppSetting As New AppSettings
        Dim sqlSecCmd As New OleDb.OleDbCommand
        Dim sqlSecCon As New OleDb.OleDbConnection
        Dim sqlSecTrans As OleDbTransaction
        Dim strSQL As String = ""
        Dim PrintCode As String
        Dim PrintRow As Integer = 0

        Try
            Dim count As Integer = 0
            Dim FirstBarcode As Integer = 0
            sqlSecCon.ConnectionString = cAppSetting.GetConnectionString
            sqlSecCon.Open()
            sqlSecCmd.Connection = sqlSecCon
            sqlSecTrans = sqlSecCon.BeginTransaction
            sqlSecCmd.Transaction = sqlSecTrans

            '************* Print Code generation **********

            Dim RandomGenerator As New Random

            Dim RandomNo As Integer = RandomGenerator.Next(10000)
            ' The code is the trimmed user code, a random number from 0 to 9999 and the 12-hour
            ' time hhmmss, so user U1, random 42 at 15:04:05 gives U142030405. Two calls can
            ' produce the same code.
            PrintCode = Trim(UserCode) & CStr(RandomNo) & Now.ToString("hhmmss").Trim
            If Len(PrintCode) <= 0 Then
                Throw New Exception("Unable to generate print code")
            End If

            For Each Item As BarcodePrintingItems In PrintingList

                strSQL = " INSERT INTO PSTBARCODEPRINTLIST ( IT_CODE,PBC_BARCODE,PBC_BATCHNO,PBC_DOCTYPE,PBC_PRINTCODE,  "
                strSQL &= "PBD_EXPDATE,PBD_RECEIVEDDATE,PBD_GENDATETIME,PBN_COPIES,PBN_MRP,PBN_ORGMRP,PBN_PURCHRATE,SU_CODE )  "
                strSQL &= "VALUES ('" & Replace(Item.ItemCode, "'", "''") & "', '" & Trim(Item.Barcode).Replace("'", "''") & "', "
                strSQL &= "'" & Trim(Item.Batch).Replace("'", "''") & "', '" & Trim(Item.DocType).Replace("'", "''") & "',  "
                strSQL &= "'" & Trim(PrintCode).Replace("'", "''") & "',  "
                ' Dates are written in invariant culture as dd/MM/yyyy HH:mm:ss, and the to_date
                ' mask uses hh24 to match the 24-hour HH.
                strSQL &= "to_date('" & Item.ExpiryDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                strSQL &= "to_date('" & Item.ReceivedDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                strSQL &= "to_date('" & Item.GeneratedTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                strSQL &= CType(Item.NoOfCopies, String) & ", " & CType(Item.MRP, String) & ",  "
                strSQL &= CType(Item.OrgMRP, String) & ", " & CType(Item.PurchaseRate, String) & ",  "
                strSQL &= "'" & Trim(Item.SupplierCode).Replace("'", "''") & "') "

                sqlSecCmd.CommandText = strSQL
                sqlSecCmd.ExecuteNonQuery()

            Next
            ' All rows share PrintCode, which is what GetReservedBarcodeDetails and
            ' DeleteBarcodeData later look up.
            sqlSecTrans.Commit()
            sqlSecCon.Close()
            Return PrintCode
        Catch ex As Exception
            If sqlSecTrans IsNot Nothing Then sqlSecTrans.Rollback()
            cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            sqlSecCmd.Dispose()
            sqlSecCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every print-list row whose print code is in the comma-separated PrintCode, in a
    ''' transaction, returning True on success and Nothing on failure.
    ''' </summary>
    Public Function DeleteBarcodeData(ByVal PrintCode As String) As Object
        Dim cAppSetting As New AppSettings
        Dim sqlSecCmd As New OleDb.OleDbCommand
        Dim sqlSecCon As New OleDb.OleDbConnection
        Dim sqlSecTrans As OleDbTransaction
        Dim strSQL As String = ""
        Dim cSettingsDal As New SettingsDAL
        Try
            sqlSecCon.ConnectionString = cAppSetting.GetConnectionString
            sqlSecCon.Open()
            sqlSecCmd.Connection = sqlSecCon
            sqlSecTrans = sqlSecCon.BeginTransaction
            sqlSecCmd.Transaction = sqlSecTrans

            Dim placeholders As New List(Of String)
            ' Each part is trimmed, and a part wrapped in single quotes has them removed and
            ' doubled quotes undone, so "'AB1', 'C''D'" binds AB1 and C'D.
            For Each part As String In PrintCode.Split(","c)
                Dim code As String = part.Trim()
                If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                    code = code.Substring(1, code.Length - 2).Replace("''", "'")
                End If
                placeholders.Add("?")
                sqlSecCmd.Parameters.AddWithValue("?", code)
            Next

            strSQL = " DELETE FROM  PSTBARCODEPRINTLIST  "
            strSQL &= "  WHERE  "
            ' One positional ? is emitted per bound value; OleDb binds by order, so the
            ' placeholders and the parameters added above must stay in step.
            strSQL &= "  PBC_PRINTCODE IN (" & String.Join(",", placeholders.ToArray()) & ") "

            sqlSecCmd.CommandText = strSQL
            Dim DeleteStatus As Integer = sqlSecCmd.ExecuteNonQuery

            sqlSecTrans.Commit()
            sqlSecCon.Close()

            ' True is returned even when no row matched the codes.
            Return True
        Catch ex As Exception
            If sqlSecTrans IsNot Nothing Then sqlSecTrans.Rollback()
            cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlSecCmd.Dispose()
            sqlSecCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads back the print-list rows of one print code with item descriptions and supplier names,
    ''' without a transaction.
    ''' </summary>
    Public Function GetReservedBarcodeDetails(ByVal PrintCode As String) As DataTable
        Dim cAppSetting As New AppSettings
        Dim sqlSecCmd As New OleDb.OleDbCommand
        Dim sqlSecCon As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim resultTable, reserve As DataTable
        resultTable = New DataTable
        reserve = New DataTable
        Try
            sqlSecCon.ConnectionString = cAppSetting.GetConnectionString
            sqlSecCon.Open()
            sqlSecCmd.Connection = sqlSecCon

            strSQL = " SELECT PSTBARCODEPRINTLIST.IT_CODE, MEDDESC.ITC_DESC, MEDDESC.ITC_ALIAS, "
            strSQL &= "PBC_BARCODE,PBC_BATCHNO,PBC_DOCTYPE,PBC_PRINTCODE, "
            strSQL &= "PBD_EXPDATE,PBD_GENDATETIME,PBD_RECEIVEDDATE,PBN_COPIES,PBN_MRP,PBN_ORGMRP, "
            strSQL &= "PBN_PURCHRATE,PSTBARCODEPRINTLIST.SU_CODE, "
            strSQL &= "SUPPLIER.SUC_NAME, SUPPLIER.SUC_ALIAS "
            strSQL &= "FROM PSTBARCODEPRINTLIST, SUPPLIER, MEDDESC WHERE  "
            ' Both joins are outer joins, so a row whose supplier or item code has no master
            ' record is still returned, with NULL descriptive columns.
            strSQL &= "SUPPLIER.SU_CODE(+)=PSTBARCODEPRINTLIST.SU_CODE "
            strSQL &= "AND MEDDESC.IT_CODE(+)=PSTBARCODEPRINTLIST.IT_CODE "
            strSQL &= "AND PBC_PRINTCODE='" & Trim(PrintCode).Replace("'", "''") & "'"

            sqlSecCmd.CommandText = strSQL
            Using _OleDbDataReader As OleDbDataReader = sqlSecCmd.ExecuteReader()
                resultTable.Load(_OleDbDataReader)
            End Using
            Return resultTable
        Catch ex As Exception
            cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlSecCmd.Dispose()
            sqlSecCon.Dispose()
        End Try
    End Function

End Class
