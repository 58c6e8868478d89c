' Reads pharmacy store requests, store stock and saved store issues through an OLE DB connection
' and command that are held in class fields and shared by every method here. Each method points
' the connection at the configured database, builds one SQL statement by joining its arguments
' into quoted literals with single quotes doubled, runs it, and disposes the command and
' connection in Finally. The request readers give a count, an approval flag or request lines with
' stock figures, and the batch and quantity readers look up stock per item and store. The
' Loadstore methods reload issue headers and lines. Errors are logged with the current request
' URL; most methods then return Nothing or 0, but GetitnqtyInpststock rethrows, can run inside a
' transaction held in a class field, and leaves the connection open while that transaction exists.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.CoreObjects

Partial Public Class PharmacyStoreDAL




    ''' <summary>
    ''' Counts the lines of one request that still have an open balance, meaning ordered quantity
    ''' minus supplied and cancelled quantities is above 0, with nulls read as 0. For example,
    ''' SRN_QTY 10, SRN_SUPQTY 6 and SRN_CANQTY 4 leave 0 and the line is not counted, while 10, 6
    ''' and 3 leave 1 and it is. A failure is logged and returns 0, the same value as a request with
    ''' nothing open.
    ''' </summary>
    Public Function getreqcount(ByVal srslno As String) As Integer
        Dim Sql As String = ""
        Dim val As Integer = 0
        Try
            ' Unlike the other methods here, this one reuses the connection when it is already
            ' open, and sets the connection string and opens it only otherwise.
            If _sqlCon.State <> ConnectionState.Open Then
                _sqlCon.ConnectionString = _appSetting.GetConnectionString()
                _sqlCon.Open()
            End If
            _OleDbCommand.Connection = _sqlCon

            Sql = " SELECT COUNT (*)COUNTS "
            Sql = Sql & "  FROM strmeddetl "
            ' Doubling each single quote keeps the value inside its quoted literal; every argument
            ' in this file is handled the same way.
            Sql = Sql & " WHERE src_slno = '" & Replace(srslno, "'", "''") & "' "
            Sql = Sql & "       AND (NVL (strmeddetl.SRN_QTY, 0) "
            Sql = Sql & "            - (NVL (strmeddetl.srn_supqty, 0) "
            Sql = Sql & "               + NVL (strmeddetl.SRN_CANQTY, 0))) > 0     "

            _OleDbCommand.CommandText = Sql
            ' COUNT(*) always yields exactly one row, so the scalar is never Nothing here, and the
            ' implicit conversion turns it into an Integer.
            val = _OleDbCommand.ExecuteScalar
            Return val
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            ' The command and connection are class fields released here on success and on failure,
            ' so the next method sets the connection string and opens the connection again before
            ' it runs.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the store-approval flag for one outlet and one store. If the outlet code matches no
    ''' OUTLET row, no row comes back, ExecuteScalar gives Nothing and this method returns Nothing,
    ''' just as it does on an error.
    ''' </summary>
    Public Function getreqapprv(ByVal oucode As String, ByVal stcode As String) As String
        Dim Sql As String = ""
        Dim val As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' NVL on the selected column gives 'N' both when the flag is null and when no approval
            ' row exists for this store.
            Sql = " SELECT NVL (OUTLETSTOREAPPROVAL.OUC_APPROVAL, 'N')OUC_APPROVAL "
            Sql = Sql & "  FROM outlet, OUTLETSTOREAPPROVAL "
            Sql = Sql & " WHERE     OUTLET.OU_CODE = OUTLETSTOREAPPROVAL.OU_CODE(+) "
            ' The (+) on the store-code condition keeps it part of the outer join. Without it, an
            ' outlet with no approval row for this store would return no row instead of 'N'.
            Sql = Sql & "       AND OUTLETSTOREAPPROVAL.ST_CODE(+) = '" & Replace(stcode, "'", "''") & "' "
            Sql = Sql & "       AND OUTLET.ou_code = '" & Replace(oucode, "'", "''") & "'  "

            _OleDbCommand.CommandText = Sql
            val = _OleDbCommand.ExecuteScalar
            Return val
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one request sent to the store (src_reqto 'S') together with item, store
    ''' stock, outlet stock and rack data, filtered by approval type. Columns such as barcode,
    ''' batch, expiry, issueqty, mrp, pmrp and orgmrp are constant '' or '0.00' values and are not
    ''' read from any table. On error it returns Nothing.
    ''' </summary>
    Public Function getitem(ByVal srslno As String, ByVal oucode As String, ByVal stcode As String, ByVal approvaltype As String) As DataTable

        Dim sql As String = ""

        Dim stkdt As DataTable

        stkdt = New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' rownum numbers rows in the order Oracle produces them. There is no ORDER BY, so Slno
            ' follows that order and not any key.
            sql = "   SELECT  rownum Slno, ""STRMEDDETL"".""IT_CODE"" ,    "
            sql = sql & "  '' barcode, "
            sql = sql & "  '' batch, "
            sql = sql & "  '' expiry, '0.00'issueqty,"
            sql = sql & "   ''ITC_DOCTYPE, "
            sql = sql & "       ''ITD_DOCDT, "
            sql = sql & "       MEDDESC.ITN_STRIP   ITN_STRIP,"
            sql = sql & "       ''ITC_SLNO, "
            sql = sql & "       ''ITC_DOCNO, "
            sql = sql & "       ''SU_CODE, "
            sql = sql & "        MEDDESC.ITN_PACK  ITN_PACK, "
            sql = sql & "       ''TX_CODE, "
            sql = sql & "        MEDDESC.ITC_PURTYPE , "
            sql = sql & "       MEDDESC.ITC_MRPTYPE , "
            sql = sql & "  MEDDESC.ITC_DESC, "
            sql = sql & "        ""STRMEDDETL"".""SRN_QTY"" ,    "
            sql = sql & "        ""STRMEDDETL"".""SRC_SLNO"" ,    "
            sql = sql & "        ""STRMEDDETL"".""SR_NO"" ,       "
            sql = sql & "     ""STRMEDDETL"".""SRD_DATE"" ,       "
            sql = sql & "     ""STRMEDDETL"".""SRC_CANCEL"" ,      "
            sql = sql & "      ""STRMEDDETL"".""SRN_SUPQTY"" , "
            sql = sql & "            STRMEDDETL.SRN_ORDER , "
            ' balqty truncates both quantities before subtracting, so SRN_QTY 10.5 and SRN_SUPQTY
            ' 3.7 give 10 - 3 = 7. The cancelled quantity is returned in its own column and is not
            ' part of balqty.
            sql = sql & "            STRMEDDETL.srn_canqty   ,  (trunc(STRMEDDETL.SRN_QTY)-trunc(STRMEDDETL.SRN_SUPQTY))balqty ,"
            sql = sql & "            PSTMEDDETL.RK_CODE ,      "
            sql = sql & "          PSTMEDDETL.ITN_MAXQTY ,      "
            sql = sql & "          PSTMEDDETL.ITN_MINQTY ,        "
            sql = sql & "          PSTMEDDETL.ITN_REMINLVL ,        "
            sql = sql & "          PSTMEDDETL.ITN_REMEDLVL ,         "
            sql = sql & "          PSTMEDDETL.ITN_REMAXLVL ,          "
            sql = sql & "          PSTMEDDETL.ITN_REORDERQTY ,       "
            ' A null store quantity on hand reads as '0.0'. pqoh below does the same for the
            ' outlet's stock row.
            sql = sql & "          nvl(PSTMEDDETL.ITN_QOH,'0.0') qoh ,         "
            sql = sql & "          PSTMEDDETL.ITN_STKVAL     , "
            sql = sql & "               nvl(""PHAMEDDETL"".""ITN_QOH"",'0.0') pqoh, "
            sql = sql & "               ""PHAMEDDETL"".""OU_CODE"", "
            sql = sql & "       ""PHAMEDDETL"".""RK_CODE"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_MAXQTY"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_MINQTY"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_REMINLVL"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_REMEDLVL"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_REMAXLVL"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_REORDERQTY"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_LOSSE"", "
            sql = sql & "       ""PHAMEDDETL"".""ITN_STKVAL"", "
            sql = sql & "       ""PHAMEDDETL"".""ITD_OPDATE"", "
            sql = sql & "       PSRACKMAST.RKC_DESC , "
            sql = sql & "       '0.00'mrp, "
            sql = sql & "       '0.00' pmrp,'0.00' orgmrp "
            ' In these comma joins, STRMEDMAST, MEDDESC, PSTMEDDETL and PSRACKMAST are inner
            ' joins. A request line is therefore dropped when its item has no detail row for
            ' stcode or its rack code has no PSRACKMAST row. PHAMEDDETL is outer-joined, so its
            ' columns are null when the outlet has no row.
            sql = sql & "        FROM ""STRMEDDETL"" , STRMEDmast ,MEDDESC ,PSTMEDDETL,PHAMEDDETL,psrackmast "
            sql = sql & "        WHERE ( STRMEDDETL.SRC_SLNO = '" & Replace(srslno, "'", "''") & "' )  and src_reqto='S' and "
            sql = sql & "STRMEDmast.SRC_SLNO=STRMEDDETL.src_slno  AND "
            sql = sql & "MEDDESC.IT_CODE =STRMEDDETL.IT_CODE  and "
            sql = sql & "PSTMEDDETL.IT_CODE =STRMEDDETL.IT_CODE  and "
            ' The (+) on both PHAMEDDETL conditions, including the outlet code below, keeps that
            ' join outer. The store-code condition on PSTMEDDETL has no (+), so that join stays
            ' inner.
            sql = sql & "PHAMEDDETL.IT_CODE(+) =STRMEDDETL.IT_CODE  and "
            sql = sql & "PSRACKMAST.RK_CODE =PSTMEDDETL.RK_CODE  and " & _
                        " PSTMEDDETL.ST_CODE = '" & Replace(stcode, "'", "''") & "' and " & _
                        "PHAMEDDETL.OU_CODE(+) = '" & Replace(oucode, "'", "''") & "' and "

            ' approvaltype picks the flag that must be 'Y'. 'D' needs the department flag, 'G' the
            ' general flag, and 'N' needs none. 'B' needs the department flag here and the general
            ' flag in the next condition. Any other value makes DECODE return null, which never
            ' equals 'Y', so no rows come back.
            sql = sql & "decode('" & Replace(approvaltype, "'", "''") & "' ,'D', strmeddetl.SRD_DEPAUTH,'G',strmeddetl.SRD_GENAUTH,'N','Y','B',strmeddetl.SRD_DEPAUTH) = 'Y' "
            ' This DECODE tests SRD_GENAUTH only for 'B'; every other type maps to 'Y' and passes.
            sql = sql & "and decode('" & Replace(approvaltype, "'", "''") & "','B',strmeddetl.SRD_GENAUTH,'Y') = 'Y' "

            _OleDbCommand.CommandText = sql
            ' The Using block closes the reader once Load has copied all of its rows into the
            ' table.
            Using sdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                stkdt.Load(sdr)
            End Using


            Return stkdt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " &
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl &
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every PSTMEDSTOCK column for the batches of one item in one store that expire on or
    ''' after itdate. itdate must be text in day/month/four-digit-year order to fit the to_date
    ''' mask. Text that does not fit makes Oracle reject the query, and the method then returns
    ''' Nothing.
    ''' </summary>
    Public Function getitemBatch(ByVal itcode As String, ByVal stcode As String, ByVal itdate As String) As DataTable


        Dim sql As String = ""

        Dim dt As DataTable

        dt = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sql = " select * from PSTMEDSTOCK   "
            sql = sql & "where PSTMEDSTOCK.IT_CODE ='" & Replace(itcode, "'", "''") & "' and PSTMEDSTOCK.ST_CODE ='" & Replace(stcode, "'", "''") & "' "
            sql = sql & " and PSTMEDSTOCK.ITD_EXPDATE >=to_date('" & Replace(itdate.ToString, "'", "''") & "','dd/mm/YYYY') "
            ' Ascending expiry puts the batches that expire soonest first.
            sql = sql & " order by PSTMEDSTOCK.ITD_EXPDATE asc "


            _OleDbCommand.CommandText = sql
            Using sdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(sdr)
            End Using


            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the quantity of one stock row, found by store, item, document number, serial and
    ''' document type, with null read as 0. Unlike the neighbouring readers, it rethrows after
    ''' logging, so the failure reaches the caller.
    ''' </summary>
    Public Function GetitnqtyInpststock(ByVal stcode As String, ByVal itcode As String, ByVal docno As String, ByVal itcslno As String, ByVal doctype As String) As Decimal

        Dim sql As String = ""
        Dim Val As Decimal = 0


        Try

            '''''''''''''for using transaction scope in save method
            _OleDbCommand = New OleDb.OleDbCommand
            ' A new connection is built only when none is open, so a connection already opened for
            ' a transaction keeps being used.
            If IsNothing(_sqlCon) Or _sqlCon.State = ConnectionState.Closed Then
                _sqlCon = New System.Data.OleDb.OleDbConnection
                _sqlCon.ConnectionString = _appSetting.GetConnectionString()
                _sqlCon.Open()
            End If
            _OleDbCommand.Connection = _sqlCon
            ' A command on a connection with a pending local transaction has to be enlisted in it,
            ' so the transaction is attached whenever the field is set.
            If Not IsNothing(_oleDbTrans) Then
                _OleDbCommand.Transaction = _oleDbTrans
            End If
            ''''''''''''''''''''''''end

            sql = " SELECT nvl(ITN_QTY,0) ITN_QTY FROM PSTMEDSTOCK WHERE ST_CODE ='" & Replace(stcode, "'", "''") & "' AND IT_CODE ='" & Replace(itcode, "'", "''") & "'  "
            sql = sql & "AND ITC_DOCNO ='" & Replace(docno, "'", "''") & "' AND ITC_SLNO ='" & Replace(itcslno, "'", "''") & "' AND ITC_DOCTYPE ='" & Replace(doctype, "'", "''") & "'  "
            _OleDbCommand.CommandText = sql
            ' When no stock row matches, ExecuteScalar gives Nothing, which converts to 0.
            Val = _OleDbCommand.ExecuteScalar
            Return Val
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            _OleDbCommand.Dispose()
            ' The connection is disposed only when no transaction is pending, so it stays open for
            ' the rest of the transaction's work.
            If Not IsNothing(_sqlCon) AndAlso IsNothing(_oleDbTrans) Then
                _sqlCon.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the on-hand quantity of one item in one store. No matching row gives Nothing, which
    ''' converts to 0. A null ITN_QOH cannot convert to Decimal, so it ends in the catch, which also
    ''' returns 0.
    ''' </summary>
    Public Function GetitnqtyInpstdtl(ByVal stcode As String, ByVal itcode As String) As Decimal

        Dim sql As String = ""
        Dim Val As Decimal = 0


        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sql = " SELECT ITN_QOH FROM PSTMEDDETL WHERE ST_CODE ='" & Replace(stcode, "'", "''") & "' AND IT_CODE ='" & Replace(itcode, "'", "''") & "'  "
            _OleDbCommand.CommandText = sql
            Val = _OleDbCommand.ExecuteScalar
            Return Val
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0.0
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the issue headers of one store that are linked to a request (sr_no not null), with the
    ''' user name and outlet description, ordered by date and then issue number. Issues whose user
    ''' code has no USERS row are left out. The outlet is outer-joined, so OUC_DESC is null when no
    ''' outlet row matches.
    ''' </summary>
    Public Function LoadstoreDetails(ByVal stcode As String, ByVal filter As String) As DataTable

        Dim sql As String = ""

        Dim dt As DataTable
        dt = New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sql = "  SELECT SISMEDMAST.SI_NO, "
            sql = sql & "         SISMEDMAST.SID_DATE, "
            sql = sql & "         SISMEDMAST.OU_CODE, "
            sql = sql & "         SISMEDMAST.SIC_ISSUEDBY, "
            sql = sql & "         SISMEDMAST.SIC_RECVDBY, "
            sql = sql & "         SISMEDMAST.SIC_CANCEL, "
            sql = sql & "         SISMEDMAST.SIN_AMOUNT, "
            sql = sql & "         SISMEDMAST.SIC_SLNO, "
            sql = sql & "         USERS.USC_NAME, "
            sql = sql & "         OUTLET.OUC_DESC  "
            sql = sql & "    FROM SISMEDMAST, USERS,outlet "
            sql = sql & "   WHERE     SISMEDMAST.US_CODE = USERS.US_CODE "
            sql = sql & "         AND SISMEDMAST.ST_CODE = '" & Replace(stcode, "'", "''") & "' "
            sql = sql & "         AND SISMEDMAST.sr_no IS NOT NULL "
            sql = sql & "         and OUTLET.OU_CODE (+)=SISMEDMAST.OU_CODE  "
            ' filter is added as raw SQL after the last condition and directly before ORDER BY. A
            ' non-empty filter must therefore start with AND and end with a space. An empty string
            ' leaves the query unchanged.
            sql = sql & filter
            sql = sql & "ORDER BY SISMEDMAST.SID_DATE, SISMEDMAST.SI_NO ASC "
            _OleDbCommand.CommandText = sql


            Using sdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(sdr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header of one issue by its serial, with the request number and the outlet
    ''' description. The inner join to STRMEDMAST on the request serial means an issue with no
    ''' matching request row gives an empty table; Nothing means an error.
    ''' </summary>
    Public Function LoadstoreMast(ByVal sislno As String) As DataTable

        Dim sql As String = ""

        Dim dt As DataTable
        dt = New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sql = " SELECT  STRMEDMAST.SR_NO ,  "
            sql = sql & "        SISMEDMAST.SIC_ISSUEDBY ,  "
            sql = sql & "        SISMEDMAST.SIC_RECVDBY ,  "
            sql = sql & "          SISMEDMAST.sic_maninno, "
            sql = sql & "        SISMEDMAST.SI_NO ,        "
            sql = sql & "        SISMEDMAST.SID_DATE ,       "
            sql = sql & "        SISMEDMAST.SRD_DATE ,       "
            sql = sql & "        SISMEDMAST.OU_CODE ,        "
            sql = sql & "        SISMEDMAST.SIN_AMOUNT ,      "
            sql = sql & "        SISMEDMAST.SIC_SLNO ,        "
            sql = sql & "        SISMEDMAST.SIC_CANCEL ,        "
            sql = sql & "        SISMEDMAST.US_CODE ,          "
            ' SR_NO is selected a second time, so the request serial is also available under the
            ' name srslno.
            sql = sql & "        SISMEDMAST.SR_NO srslno , "
            sql = sql & "        sismedmast.sic_mark  ,SISMEDMAST.sic_finyear, sismedmast.ouc_stock, "
            sql = sql & "        sismedmast.st_code,sismedmast.sic_mhcode ,OUTLET.OUC_DESC "
            sql = sql & "FROM  SISMEDMAST ,        "
            sql = sql & "       STRMEDMAST ,outlet      "
            sql = sql & "WHERE ( STRMEDMAST.SRC_SLNO = SISMEDMAST.SR_NO ) and     "
            sql = sql & " OUTLET.OU_CODE (+)=SISMEDMAST.OU_CODE  and "
            sql = sql & "        ( ( SISMEDMAST.SIC_SLNO = '" & Replace(sislno, "'", "''") & "' )  ) "


            _OleDbCommand.CommandText = sql


            Using sdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(sdr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the lines of one saved issue by serial, with request quantities, store stock, rack and
    ''' outlet stock. Aliases such as batch, expiry, issueqty, mrp, pmrp, orgmrp, barcode, balqty,
    ''' qoh and pqoh match column names that getitem returns. Lines whose item has no store detail
    ''' row or no rack row are dropped by the inner joins.
    ''' </summary>
    Public Function LoadstoreDetl(ByVal sislno As String) As DataTable
        Dim sql As String = ""

        Dim dt As DataTable
        dt = New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sql = " SELECT  SISMEDDETL.ITC_BATCHNO batch, SISMEDDETL.ITD_EXPDATE expiry,SISMEDDETL.SIN_QTY issueqty ,     "
            sql = sql & "   SISMEDDETL.ITN_MRP mrp ,SISMEDDETL.SIC_SLNO ,SISMEDDETL.SI_NO ,SISMEDDETL.SID_DATE ,    "
            sql = sql & "   SISMEDDETL.IT_CODE , MEDDESC.ITC_DESC ,SISMEDDETL.ITC_DOCTYPE , SISMEDDETL.ITD_DOCDT ,       "
            sql = sql & "   SISMEDDETL.ITN_PRATE pmrp,SISMEDDETL.ITN_STRIP , SISMEDDETL.ITC_SLNO ,SISMEDDETL.SIC_CANCEL ,         "
            sql = sql & "   SISMEDDETL.ITC_DOCNO , SISMEDDETL.SU_CODE ,SISMEDDETL.ITN_PACK , SISMEDDETL.TX_CODE ,          "
            sql = sql & "    SISMEDDETL.SR_NO , SISMEDDETL.ITC_PURTYPE , SISMEDDETL.ITC_MRPTYPE , SISMEDDETL.SIC_ITCSLNO ,        "
            sql = sql & "    SISMEDDETL.OU_CODE , SISMEDDETL.OUC_STOCK , SISMEDDETL.sic_mark, SISMEDDETL.sin_order, "
            ' P is a constant empty column. ITN_ORIGINALMRP and pdn_barcode come back as orgmrp
            ' and barcode.
            sql = sql & "    SISMEDDETL.ST_CODE,'' P,SISMEDDETL.ITN_ORIGINALMRP orgmrp,SISMEDDETL.pdn_barcode barcode,SISMEDDETL.sic_mhcode, "
            sql = sql & "    ""STRMEDDETL"".""SRN_QTY"",""STRMEDDETL"".""SRN_SUPQTY"",STRMEDDETL.SRN_ORDER,STRMEDDETL.srn_canqty, "
            sql = sql & "       (TRUNC (STRMEDDETL.SRN_QTY) - TRUNC (STRMEDDETL.SRN_SUPQTY)) balqty, PSTMEDDETL.RK_CODE, "
            sql = sql & "       PSTMEDDETL.ITN_REORDERQTY,NVL (PSTMEDDETL.ITN_QOH, '0.0') qoh, PSRACKMAST.RKC_DESC, "
            ' MAX(SIN_QTY) is the only aggregate here, and it carries the same alias, issueqty, as
            ' the plain SIN_QTY column at the start of the list.
            sql = sql & "         NVL (""PHAMEDDETL"".""ITN_QOH"", '0.0') pqoh ,max( SISMEDDETL.SIN_QTY) issueqty "
            sql = sql & "        FROM SISMEDDETL,meddesc,STRMEDDETL ,PSTMEDDETL,psrackmast,PHAMEDDETL   "
            sql = sql & "        WHERE  MEDDESC.IT_CODE =SISMEDDETL.IT_CODE  and  "
            ' STRMEDDETL is joined on the request serial alone and not on the item, so each issue
            ' line meets every line of its request.
            sql = sql & "        STRMEDDETL.SRC_SLNO =SISMEDDETL.SR_NO  and "
            sql = sql & "        PSTMEDDETL.ST_CODE =SISMEDDETL.ST_CODE  and "
            sql = sql & "          PSTMEDDETL.IT_CODE =SISMEDDETL.IT_CODE  and "
            sql = sql & "           PSRACKMAST.RK_CODE = PSTMEDDETL.RK_CODE AND "
            sql = sql & "           PHAMEDDETL.IT_CODE(+) = SISMEDDETL.IT_CODE "
            sql = sql & "          AND PHAMEDDETL.OU_CODE(+) = SISMEDDETL.OU_CODE  AND "
            sql = sql & "         ( SISMEDDETL.SIC_SLNO = '" & Replace(sislno, "'", "''") & "' )    "
            ' The GROUP BY repeats every selected column except the MAX, so only rows that are
            ' equal in all of them merge into one.
            sql = sql & "group by  SISMEDDETL.ITC_BATCHNO , SISMEDDETL.ITD_EXPDATE ,SISMEDDETL.SIN_QTY ,     "
            sql = sql & "     SISMEDDETL.ITN_MRP , SISMEDDETL.SIC_SLNO ,SISMEDDETL.SI_NO ,SISMEDDETL.SID_DATE ,    "
            sql = sql & "      SISMEDDETL.IT_CODE ,MEDDESC.ITC_DESC ,SISMEDDETL.ITC_DOCTYPE , SISMEDDETL.ITD_DOCDT ,       "
            sql = sql & "      SISMEDDETL.ITN_PRATE ,SISMEDDETL.ITN_STRIP ,SISMEDDETL.ITC_SLNO ,SISMEDDETL.SIC_CANCEL ,         "
            sql = sql & "      SISMEDDETL.ITC_DOCNO , SISMEDDETL.SU_CODE ,SISMEDDETL.ITN_PACK ,SISMEDDETL.TX_CODE ,          "
            sql = sql & "      SISMEDDETL.SR_NO , SISMEDDETL.ITC_PURTYPE , SISMEDDETL.ITC_MRPTYPE ,SISMEDDETL.SIC_ITCSLNO ,        "
            sql = sql & "      SISMEDDETL.OU_CODE ,SISMEDDETL.OUC_STOCK ,SISMEDDETL.sic_mark,SISMEDDETL.sin_order, "
            sql = sql & "      SISMEDDETL.ST_CODE, SISMEDDETL.ITN_ORIGINALMRP,SISMEDDETL.pdn_barcode,SISMEDDETL.sic_mhcode, "
            sql = sql & "      ""STRMEDDETL"".""SRN_QTY"", ""STRMEDDETL"".""SRN_SUPQTY"",STRMEDDETL.SRN_ORDER, "
            sql = sql & "       STRMEDDETL.srn_canqty, (TRUNC (STRMEDDETL.SRN_QTY) - TRUNC (STRMEDDETL.SRN_SUPQTY)) , "
            sql = sql & "         PSTMEDDETL.RK_CODE, PSTMEDDETL.ITN_REORDERQTY,NVL (PSTMEDDETL.ITN_QOH, '0.0') , "
            sql = sql & "       PSRACKMAST.RKC_DESC, NVL (""PHAMEDDETL"".""ITN_QOH"", '0.0')  "

            _OleDbCommand.CommandText = sql
            Using sdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(sdr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
