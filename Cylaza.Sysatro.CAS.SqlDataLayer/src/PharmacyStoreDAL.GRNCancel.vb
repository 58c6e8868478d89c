' Cancels a goods-receipt purchase, identified by its serial, as a single OleDb transaction, and
' also offers two read-only lookups on pharmacy stock. The cancellation first reads the
' posted-up-to date, then loads the purchase header and checks whether it may be cancelled. It
' marks the header cancelled and walks each saved detail line. For each line it compares the
' received quantity with the matching stock row, cancels the line and calls a database closure
' function for its source document. It then refreshes the store's process date and writes an audit
' row; any exception rolls all of this back. The other two functions list outlets holding an item
' and count marked issue rows for a serial, each on its own connection.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns a refusal message string, True after commit, False after any exception, or Nothing
    ''' when the serial matches no header rows, so callers must handle several result types.
    ''' </summary>
    Public Function CancelGRN(ByVal PucSlno As String, ByVal cancelReason As String)

        Dim _Tran As OleDbTransaction
        Dim _appSetting As New AppSettings
        Dim dtReturn As DataTable
        Dim _sqlCon As New OleDbConnection
        ' One command object carries every statement below, so once its Transaction is set, each
        ' query and update runs inside the same transaction.
        Dim _Command As New OleDbCommand
        Dim query As String = ""
        Dim retInt As Integer = 0
        Dim purDate As DateTime
        ' Receives the PAC_BLKPOSTEDDATA flag, which NVL turns into 'N' when the column is null.
        Dim postedDate As Char
        ' Set together with pred only in the date check below; it decides whether the POST date is
        ' moved back after cancelling.
        Dim blnPurDateChange As Boolean = False
        Dim pred As DateTime

        query = ""
        ' Receives one row per detail line from the header/detail join; only row 0 is read,
        ' because the header columns repeat on every row.
        dtReturn = New DataTable
        postedDate = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _Command.Connection = _sqlCon

            _Tran = _sqlCon.BeginTransaction
            ' The transaction begins before the first read, so the checks and the updates all see
            ' the same session state.
            _Command.Transaction = _Tran

            'Chk GRN Post Unposted
            query = " SELECT pod_date "
            ' Reads the date up to which purchases are already posted, for the PUP flag and the
            ' session's HoCode; the session value has quotes doubled before it is concatenated.
            query = query & " FROM POST WHERE poc_flag = 'PUP' and MH_CODE='" & Replace(Convert.ToString(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            _Command.CommandText = query
            purDate = CDate(_Command.ExecuteScalar)

            query = " SELECT NVL (PAC_BLKPOSTEDDATA, 'N') FROM faparam WHERE FAPARAM.MH_CODE='" & Replace(Convert.ToString(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            _Command.CommandText = query
            postedDate = _Command.ExecuteScalar

            'Query Head Data
            query = " SELECT PURDETL.ITC_FLAG, PURMAST.PU_NO, PURMAST.PUC_BILLNO,PURMAST.PUD_BILLDATE,NVL(PURMAST.PUC_CANCEL,'N')PUC_CANCEL, "
            query = query & "(PURMAST.PUN_AMOUNT+PURMAST.PUN_TAX ) TOTAMOUNT,PURMAST.PUD_DATE,puc_type "
            query = query & "  FROM PURMAST, PURDETL WHERE PURMAST.PUC_SLNO = PURDETL.PUC_SLNO   "
            ' The inner join means a purchase with no detail rows returns nothing and falls into
            ' the Exit Function branch.
            query = query & "  AND PURMAST.PUC_SLNO = '" & Replace(PucSlno, "'", "''") & "' "
            _Command.CommandText = query
            Using dr As OleDbDataReader = _Command.ExecuteReader
                dtReturn.Load(dr)
            End Using
            If Not IsNothing(dtReturn) And dtReturn.Rows.Count > 0 Then
                If dtReturn.Rows(0)("PUC_CANCEL") = "Y" Then
                    Return "Purchase Already Cancelled"
                End If

                ' ITC_FLAG is taken from the first joined detail row only; an 'N' there refuses
                ' the whole cancellation.
                If dtReturn.Rows(0)("ITC_FLAG") = "N" Then
                    Return "Stock Already Issued. Cannot Delete"
                End If

                ' A purchase dated on or before the posted date is refused. For example, with
                ' posted date 31/03 and PUD_DATE 31/03, the method returns the FA message.
                If CDate(dtReturn.Rows(0)("PUD_DATE")) <= purDate Then
                    Return "Cannot cancel GRN Already Posted into FA"
                ElseIf CDate(dtReturn.Rows(0)("PUD_DATE")) < purDate Then
                    pred = CDate(dtReturn.Rows(0)("PUD_DATE"))
                    blnPurDateChange = True
                End If
            Else
                Exit Function
            End If

            ' The header is flagged first; any later refusal returns before Commit, so this update
            ' is never committed in that case.
            query = " UPDATE  PURMAST   SET  PUC_CANCEL  = 'Y' WHERE  PUC_SLNO  = '" & Replace(PucSlno, "'", "''") & "' "
            _Command.CommandText = query
            Dim retRows As Integer = _Command.ExecuteNonQuery

            If retRows > 0 Then
                ' The detail rows must supply PUC_SLNO, ITC_SLNO, IT_CODE, PDC_TYPE and PDC_DOCNO,
                ' since each is read by name in the loop.
                Dim purdetail As DataTable = GetSavedGRNdetailInfo(PucSlno.Trim())

                If Not IsNothing(purdetail) And purdetail.Rows.Count > 0 Then
                    For i As Integer = 0 To purdetail.Rows.Count - 1
                        Dim dtstock As New DataTable
                        query = " SELECT  PSTMEDSTOCK.ITD_EXPDATE ,      "
                        query = query & "        PSTMEDSTOCK.IT_CODE ,          "
                        query = query & "        PSTMEDSTOCK.ITC_BATCHNO ,      "
                        query = query & "        PSTMEDSTOCK.ITN_MRP ,      "
                        query = query & "        PSTMEDSTOCK.ITN_STRIP ,     "
                        query = query & "        nvl(PSTMEDSTOCK.ITN_QTY,0) ITN_QTY,       "
                        query = query & "        PSTMEDSTOCK.SU_CODE ,         "
                        query = query & "        PSTMEDSTOCK.ITC_DOCNO ,          "
                        query = query & "        PSTMEDSTOCK.ITD_DOCDT ,          "
                        query = query & "        PSTMEDSTOCK.ITC_DOCTYPE ,        "
                        query = query & "        PSTMEDSTOCK.ITC_SLNO ,          "
                        query = query & "        PSTMEDSTOCK.ITN_PRATE ,          "
                        query = query & "        PSTMEDSTOCK.ITN_PACK ,       "
                        query = query & "        PSTMEDSTOCK.TX_CODE ,       "
                        query = query & "        PSTMEDSTOCK.ITC_PURTYPE , "
                        query = query & "        PSTMEDSTOCK.ITC_MRPTYPE      "
                        query = query & "    FROM PSTMEDSTOCK       "
                        ' Matches the purchase-type ('P') stock row by document number, line
                        ' serial, item and the session's store counter; ordering by expiry makes
                        ' row 0 the earliest-expiring match.
                        query = query & "    WHERE ( PSTMEDSTOCK.ITC_DOCNO = '" & Replace(Convert.ToString(purdetail.Rows(i)("PUC_SLNO")), "'", "''") & "' )    "
                        query = query & "  and PSTMEDSTOCK.ITC_SLNO='" & Replace(Convert.ToString(purdetail.Rows(i)("ITC_SLNO")), "'", "''") & "'"
                        query = query & "   and      ( PSTMEDSTOCK.ITC_DOCTYPE ='P' )   "
                        query = query & "    and    ( PSTMEDSTOCK.ST_CODE = '" & Replace(Convert.ToString(HttpContext.Current.Session("StoreCounter")), "'", "''") & "' )   "
                        query = query & " and  PSTMEDSTOCK.IT_CODE = '" & Replace(Convert.ToString(purdetail.Rows(i)("IT_CODE")), "'", "''") & "' "
                        query = query & "ORDER BY PSTMEDSTOCK.IT_CODE          ASC,     "
                        query = query & "            PSTMEDSTOCK.ITD_EXPDATE          ASC   "
                        _Command.CommandText = query
                        Using _dataReader As OleDbDataReader = _Command.ExecuteReader
                            dtstock.Load(_dataReader)
                        End Using

                        Dim dtdetl As New DataTable
                        ' Reads the purchase and free quantities with their unit types, plus strip
                        ' and pack sizes that NVL defaults to 1; only row 0 is used.
                        query = "SELECT PDN_QTY, "
                        query = query & "  ITC_PURTYPE, "
                        query = query & "  PDN_FREE, "
                        query = query & "  ITC_FRETYPE, "
                        query = query & "  (SELECT Itc_desc FROM meddesc WHERE meddesc.IT_CODE = purdetl.IT_CODE "
                        query = query & "  ) Itc_desc, "
                        query = query & "  ITC_BATCHNO, "
                        query = query & "  ITC_PURTYPE, "
                        query = query & "  PDN_FREE, "
                        query = query & "  ITC_FRETYPE, "
                        query = query & "  (SELECT Itc_desc FROM meddesc WHERE meddesc.IT_CODE = purdetl.IT_CODE "
                        query = query & "  ) Itc_desc, "
                        query = query & "  ITC_BATCHNO,nvl(ITN_STRIP,1) ITN_STRIP,nvl(ITN_PACK,1) ITN_PACK "
                        query = query & "FROM purdetl "
                        query = query & "WHERE PURDETL.IT_CODE='" & Replace(Convert.ToString(purdetail.Rows(i)("IT_CODE")), "'", "''") & "' "
                        query = query & "AND PURDETL.ITC_SLNO ='" & Replace(Convert.ToString(purdetail.Rows(i)("ITC_SLNO")), "'", "''") & "' "
                        query = query & "AND PURDETL.PUC_SLNO ='" & Replace(Convert.ToString(purdetail.Rows(i)("PUC_SLNO")), "'", "''") & "' "
                        query = query & "AND PURDETL.PDC_TYPE ='" & Replace(Convert.ToString(purdetail.Rows(i)("PDC_TYPE")), "'", "''") & "'"
                        _Command.CommandText = query
                        Using dr As OleDbDataReader = _Command.ExecuteReader
                            dtdetl.Load(dr)
                        End Using
                        ' The quantity check runs only when both a detail row and a stock row were
                        ' found; otherwise the line is cancelled without comparison.
                        If dtdetl.Rows.Count > 0 And dtstock.Rows.Count > 0 Then
                            Dim Pstrip As Integer
                            ' A strip size of zero or below is replaced by 1 so it cannot zero out
                            ' the multiplied quantity; the same rule applies to the pack size
                            ' next.
                            Pstrip = CType(IIf(CInt(Val(dtdetl.Rows(0)("ITN_STRIP"))) > 0, CInt(Val(dtdetl.Rows(0)("ITN_STRIP"))), 1), Integer)

                            Dim Ppack As Integer
                            Ppack = CType(IIf(CInt(Val(dtdetl.Rows(0)("ITN_PACK"))) > 0, CInt(Val(dtdetl.Rows(0)("ITN_PACK"))), 1), Integer)

                            Dim qty As Double = 0

                            ' Converts the purchased quantity to base units. 'N' is taken as is,
                            ' 'B' is multiplied by pack and strip, and anything else by strip
                            ' alone. For example, 'B' with PDN_QTY 2, pack 10 and strip 10 gives
                            ' 200.
                            Select Case dtdetl.Rows(0)("ITC_PURTYPE")
                                Case "N" : qty = CDbl(dtdetl.Rows(0)("PDN_QTY"))
                                Case "B" : qty = CDbl(dtdetl.Rows(0)("PDN_QTY") * Ppack * Pstrip)
                                Case Else : qty = CDbl(dtdetl.Rows(0)("PDN_QTY") * Pstrip)
                            End Select

                            Dim Free As Double = CDbl(If(IsDBNull(dtdetl.Rows(0)("PDN_FREE")), 0, dtdetl.Rows(0)("PDN_FREE")))

                            ' Free goods are added with the same unit rules. Continuing the
                            ' example, PDN_FREE 1 with ITC_FRETYPE 'S' adds 1 × 10, for a total of
                            ' 210.
                            If Free > 0 Then
                                Select Case dtdetl.Rows(0)("ITC_FRETYPE")
                                    Case "N" : qty = qty + Free
                                    Case "B" : qty = qty + (Free * Ppack * Pstrip)
                                    Case Else : qty = qty + (Free * Pstrip)
                                End Select

                            End If

                            ' The stock row must still hold exactly the received quantity
                            ' (ITN_QTY, with NVL to 0); any difference means some of it was
                            ' issued, and the method returns before Commit.
                            If qty = dtstock.Rows(0)("ITN_QTY") Then
                                'Delete Possible
                            Else
                                Return "Stock issue took place. Cannot Delete"
                            End If

                        End If
                        ' Flags only this detail line cancelled, keyed by item, type, purchase
                        ' serial and line serial.
                        query = " UPDATE  PURDETL    SET  PDC_CANCEL  = 'Y' WHERE      IT_CODE  = '" & Replace(Convert.ToString(purdetail.Rows(i)("IT_CODE")), "'", "''") & "' "
                        query = query & " AND  PDC_TYPE  =  '" & Replace(Convert.ToString(purdetail.Rows(i)("PDC_TYPE")), "'", "''") & "' AND  PUC_SLNO  = '" & Replace(Convert.ToString(purdetail.Rows(i)("PUC_SLNO")), "'", "''") & "' AND  ITC_SLNO  =  '" & Replace(Convert.ToString(purdetail.Rows(i)("ITC_SLNO")), "'", "''") & "' "
                        _Command.CommandText = query
                        Dim updatePDC As Integer = _Command.ExecuteNonQuery()

                        ' A 'G' line calls fb_grnclosupdt, and a 'P' line calls fb_poclosupdt,
                        ' with the line's PDC_DOCNO inside an anonymous PL/SQL block. The
                        ' function's result is stored in a local variable and discarded, and other
                        ' types call neither.
                        If purdetail.Rows(i)("PDC_TYPE") = "G" Then
                            'Close GRN - all the GRN Receipts
                            query = "declare result number;"
                            query = query & "  begin"
                            query = query & "  result := fb_grnclosupdt('" & Replace(Convert.ToString(purdetail.Rows(i)("PDC_DOCNO")), "'", "''") & "');"
                            query = query & "  end;"
                            _Command.CommandText = query
                            _Command.ExecuteNonQuery()
                        ElseIf purdetail.Rows(i)("PDC_TYPE") = "P" Then
                            'Close PO - for each Item PO Receipt cancelled
                            query = "declare result number;"
                            query = query & "  begin"
                            query = query & "  result := fb_poclosupdt('" & Replace(Convert.ToString(purdetail.Rows(i)("PDC_DOCNO")), "'", "''") & "');"
                            query = query & "  end;"
                            _Command.CommandText = query
                            _Command.ExecuteNonQuery()
                        End If

                    Next
                End If

                Dim aformat As New ClassDbFunctions

                ' Runs PST_PROCESSDATE for the current system date and the session's store
                ' counter, after all lines are cancelled.
                query = " BEGIN  PST_PROCESSDATE(Sysdate,'" & Replace(Convert.ToString(HttpContext.Current.Session("StoreCounter")), "'", "''") & "'); END; "
                _Command.CommandText = query
                _Command.ExecuteNonQuery()

                Dim DocNo As Object = dtReturn.Rows(0)("PU_NO")
                ' PatientName holds the purchase total (amount plus tax), which appears in the log
                ' text in that position.
                Dim PatientName As Object = dtReturn.Rows(0)("TOTAMOUNT")
                Dim BillNo As Object = dtReturn.Rows(0)("PUC_BILLNO")
                ' Looks up the description of the store whose ST_CODE equals the session's
                ' StoreCounter; if none matches, indexing (0) throws, and the catch rolls back and
                ' returns False.
                Dim HOper As Object = GetStore(HttpContext.Current.Session("HoCode"), "", "", "").Select("[ST_CODE]='" & HttpContext.Current.Session("StoreCounter") & "'")(0).Item("PSC_DESC")
                Dim servDate As DateTime = dtReturn.Rows(0)("PUD_BILLDATE")
                Dim BillType As String = ""
                ' Only puc_type 'C' is logged as CASH; every other value, including unexpected
                ' ones, is logged as CREDIT.
                If dtReturn.Rows(0)("puc_type") = "C" Then
                    BillType = "CASH"
                Else
                    BillType = "CREDIT"
                End If
                ' Yields text such as "CASH( BILL# 123) ( BILLDATE …) 1500 ( store name )", which
                ' is written both as the before and the after value of the log row.
                Dim LogDetails As Object = BillType & "( BILL# " & BillNo & ") ( BILLDATE " & servDate & ") " & PatientName & " ( " & HOper & " )"

                query = " INSERT INTO APPLOG (APC_MODULE, "
                query = query & "                    APD_DATE, "
                query = query & "                    APC_DOCNO, "
                query = query & "                    APD_DOCDATE, "
                query = query & "                    APC_TYPE, "
                query = query & "                    APC_BEFORE, "
                query = query & "                    APC_ACTION, "
                query = query & "                    APC_AFTER, "
                query = query & "                    PT_NO, "
                query = query & "                    US_CODE, "
                query = query & "                    APC_REASON, "
                query = query & "                    CREATED_US_CODE, "
                query = query & "                    apc_mhcode, "
                query = query & "                    apc_machine, "
                query = query & "                    apc_osuser, "
                query = query & "                    apc_modulefrom) "
                query = query & "     VALUES ('PS', "
                query = query & "             SYSDATE, "
                query = query & "             '" & Replace(Convert.ToString(DocNo), "'", "''") & "', "
                query = query & "             TO_DATE('" & New ClassDbFunctions().GetDateString(servDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                query = query & "             'PURCHASE', "
                query = query & "             '" & Replace(Convert.ToString(LogDetails), "'", "''") & "', "
                query = query & "             'C', "
                query = query & "             '" & Replace(Convert.ToString(LogDetails), "'", "''") & "', "
                query = query & "             '" & Replace(Convert.ToString(DocNo), "'", "''") & "', "
                query = query & "             '" & Replace(Convert.ToString(HttpContext.Current.Session("UserCode")), "'", "''") & "', "
                ' The cancel reason is the one value bound as a parameter; OleDb matches "?"
                ' placeholders by position, so this must stay the only placeholder.
                query = query & "             ?, "
                query = query & "             '" & Replace(Convert.ToString(HttpContext.Current.Session("UserCode")), "'", "''") & "', "
                query = query & "             '" & Replace(Convert.ToString(HttpContext.Current.Session("HoCode")), "'", "''") & "', "
                query = query & "             '" & Replace(_appSetting.GetClientIPAddress(), "'", "''") & "', "
                query = query & "             '" & Replace(System.Environment.UserName, "'", "''") & "', "
                query = query & "               'Store Ver. " & _appSetting.GetVersionNumber().ToString() & "'"
                query = query & "               )"
                _Command.CommandText = query
                ' Clears any parameters left on the reused command before adding the single
                ' positional reason value.
                _Command.Parameters.Clear()
                Dim prmt As New OleDb.OleDbParameter("", OleDbType.VarChar)
                prmt.Value = cancelReason
                _Command.Parameters.Add(prmt)
                _Command.ExecuteNonQuery()

                ' When set, moves the posted-up-to date for the PUP flag back to the purchase
                ' date. The date is written as dd/MM/yyyy text and parsed by TO_DATE with the same
                ' mask.
                If blnPurDateChange Then
                    query = "update post set pod_date = TO_DATE('" & New ClassDbFunctions().GetDateString(pred, "dd/MM/yyyy") & "','dd/MM/yyyy') " & _
                            "where  poc_flag = 'PUP' "
                    _Command.CommandText = query
                    _Command.ExecuteNonQuery()
                End If
            End If

            ' Commit is reached only when no refusal returned earlier, so every header, line,
            ' closure, process-date, log and POST change is committed together.
            _Tran.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' _Tran is still Nothing if the failure happened before BeginTransaction, such as a
            ' bad connection string or a failed Open, so rollback is skipped then.
            If _Tran IsNot Nothing Then _Tran.Rollback()
            ' Logs the class and method names, the exception message and the request's raw URL;
            ' the caller only sees False.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on every exit, including the early string returns and the Exit Function path.
            _Command.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the outlets whose quantity on hand of the item for HoCode is above zero, sorted by
    ''' outlet description. An empty table means no stock, and Nothing means an error was logged.
    ''' </summary>
    Public Function GetStockDetailsOfItemPharmacy(ByVal ItemCode As String, ByVal HoCode As String)
        Dim query As String = ""
        Dim dtReturn As DataTable
        dtReturn = New DataTable
        Try
            ' Unlike CancelGRN, this uses a connection and command that are not declared in the
            ' method, with no transaction.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            query = "   SELECT PHAMEDDETL.IT_CODE, "
            query = query & "         PHAMEDDETL.OU_CODE, "
            query = query & "         PHAMEDDETL.ITN_QOH, "
            query = query & "         OUTLET.OUC_DESC "
            query = query & "    FROM PHAMEDDETL, OUTLET "
            query = query & "   WHERE     OUTLET.OU_CODE = PHAMEDDETL.OU_CODE "
            query = query & "         AND PHAMEDDETL.IT_CODE = '" & Replace(ItemCode, "'", "''") & "' "
            query = query & "         AND PHAMEDDETL.PHC_MHCODE = '" & Replace(HoCode, "'", "''") & "' "
            ' Outlets with zero or negative quantity on hand are excluded.
            query = query & "         AND PHAMEDDETL.ITN_QOH > 0 "
            query = query & "ORDER BY OUTLET.OUC_DESC "

            _OleDbCommand.CommandText = query

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtReturn.Load(dr)
            End Using

            Return dtReturn
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts issue-detail rows for the serial with SIC_MARK 'Y'; returns 0 both when none match
    ''' and when an error was logged.
    ''' </summary>
    Public Function Issuedstockcount(ByVal SicSlno As String) As Integer

        Dim query As String = ""
        Dim cnt As Integer = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            query = " SELECT COUNT ( * )  FROM SISMEDDETL WHERE SIC_SLNO ='" & Replace(SicSlno, "'", "''") & "' AND SIC_MARK ='Y' "

            _OleDbCommand.CommandText = query

            ' ExecuteScalar returns an Object holding the COUNT, which is converted implicitly to
            ' Integer.
            cnt = _OleDbCommand.ExecuteScalar

            Return cnt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

End Class
