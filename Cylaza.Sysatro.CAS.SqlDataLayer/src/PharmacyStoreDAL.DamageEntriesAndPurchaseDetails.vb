' Reads damage entries and purchase records for a pharmacy store and cancels damage entries, using
' Oracle-style SQL sent through OLE DB. Every method builds its SQL text by concatenation and
' binds values to positional ? placeholders, so each AddWithValue call must follow the order of
' the placeholders in the text. Readers are loaded straight into a DataTable. On any exception the
' method logs through AppSettings.SaveTextToFile, including the current request URL, and returns
' Nothing, or False for the cancel method. The damage-entry methods create and dispose their own
' connection and command. The purchase-return methods reuse the class-level _sqlCon and
' _OleDbCommand, clearing old parameters before each query.
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

#Region "Damage Entry"

    ''' <summary>
    ''' Returns one row per PSTDADETL line of the entry whose DMC_SLNO equals slno. Each row carries
    ''' the header columns from PSTDAMAST, the item description from MEDDESC and the category alias
    ''' from MEDCATEGORY. Because the header and the detail both supply DM_NO, DMC_SLNO, DMD_DATE,
    ''' DMC_CANCEL, ST_CODE and dmc_mhCODE, callers should read those columns by the names the
    ''' loaded table actually gives them.
    ''' </summary>
    Public Function GetDamageEntries(Optional ByVal slno As String = "") As DataTable
        Dim _OleDbCommand As New OleDbCommand()
        Dim sqlCon As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim strCommandText As String = ""
        Dim HRDetailsDataTable As New DataTable
        Dim StoreCode As String = ""
        Try

            StoreCode = HttpContext.Current.Session("StoreCounter")
            sqlCon.ConnectionString = _appSetting.GetConnectionString()
            sqlCon.Open()
            _OleDbCommand.Connection = sqlCon


            strCommandText = " SELECT MEDDESC.MC_CODE, "
            strCommandText = strCommandText + "       MEDCATEGORY.MCC_ALIAS, "
            strCommandText = strCommandText + "       ITc_DEsc, "
            strCommandText = strCommandText + "       PSTDAMAST.DMC_DESCRIPTION, "
            strCommandText = strCommandText + "       PSTDAMAST.DM_NO, "
            strCommandText = strCommandText + "       PSTDAMAST.DMC_SLNO, "
            strCommandText = strCommandText + "       PSTDAMAST.DMD_DATE, "
            strCommandText = strCommandText + "       PSTDAMAST.DMN_AMOUNT, "
            strCommandText = strCommandText + "       PSTDAMAST.DMC_CANCEL, "
            strCommandText = strCommandText + "       PSTDAMAST.US_CODE, "
            strCommandText = strCommandText + "       PSTDAMAST.DMC_FINYEAR, "
            strCommandText = strCommandText + "       PSTDAMAST.ST_CODE, "
            strCommandText = strCommandText + "       PSTDAMAST.dmc_mhCODE, "
            strCommandText = strCommandText + "       PSTDADETL.ITC_BATCHNO, "
            strCommandText = strCommandText + "       PSTDADETL.DAN_QTY, "
            strCommandText = strCommandText + "       PSTDADETL.DM_NO, "
            strCommandText = strCommandText + "       PSTDADETL.DMC_SLNO, "
            ' The detail date is returned as DD/MM/YYYY text, for example 05/03/2024, while the
            ' header's DMD_DATE above stays a date value.
            strCommandText = strCommandText + "       TO_CHAR(PSTDADETL.DMD_DATE,'DD/MM/YYYY') DMD_DATE, "
            strCommandText = strCommandText + "       PSTDADETL.ITC_DOCNO, "
            strCommandText = strCommandText + "       PSTDADETL.ITD_DOCDT, "
            strCommandText = strCommandText + "       PSTDADETL.ITC_DOCTYPE, "
            strCommandText = strCommandText + "       PSTDADETL.ITN_PRATE, "
            ' DECODE turns the purchase-type code into a label: N gives No, P gives Pack and B
            ' gives Box. Any other code, or NULL, yields NULL because no default value is given.
            strCommandText = strCommandText + "       DECODE (PSTDADETL.ITC_PURTYPE, "
            strCommandText = strCommandText + "               'N', 'No', "
            strCommandText = strCommandText + "               'P', "
            strCommandText = strCommandText + "               'Pack', "
            strCommandText = strCommandText + "               'B', 'Box') "
            strCommandText = strCommandText + "          ITC_PURTYPE, "
            strCommandText = strCommandText + "       PSTDADETL.ITN_MRP, "
            strCommandText = strCommandText + "       PSTDADETL.ITN_ACTMRP, "
            strCommandText = strCommandText + "       PSTDADETL.ITC_MRPTYPE, "
            strCommandText = strCommandText + "       PSTDADETL.ITN_STRIP, "
            strCommandText = strCommandText + "       PSTDADETL.ITC_SLNO, "
            strCommandText = strCommandText + "       PSTDADETL.MCC_STOCKABLE, "
            strCommandText = strCommandText + "       PSTDADETL.MCC_BATCHRQD, "
            ' The expiry date is selected twice: as DD/MM/YYYY text under ITD_EXPDATE and as the
            ' raw date under ITD_EXPDATE_1, so a caller gets both a display string and a value it
            ' can compare.
            strCommandText = strCommandText + "       TO_CHAR(PSTDADETL.ITD_EXPDATE,'DD/MM/YYYY') ITD_EXPDATE,PSTDADETL.ITD_EXPDATE ITD_EXPDATE_1, "
            strCommandText = strCommandText + "       PSTDADETL.DAN_QOH, "
            strCommandText = strCommandText + "       PSTDADETL.DAN_AMOUNT, "
            strCommandText = strCommandText + "       PSTDADETL.DMC_CANCEL, "
            strCommandText = strCommandText + "       PSTDADETL.SU_CODE, "
            strCommandText = strCommandText + "       PSTDADETL.ITN_PACK, "
            strCommandText = strCommandText + "       PSTDADETL.TX_CODE, "
            strCommandText = strCommandText + "       PSTDADETL.TXN_SALPER, "
            strCommandText = strCommandText + "       pstdadetl.st_code, "
            strCommandText = strCommandText + "       PSTDADETL.IT_CODE, "
            strCommandText = strCommandText + "       PSTDADETL.dmc_mhCODE "
            ' The comma joins in the WHERE clause are inner joins. A detail line whose IT_CODE has
            ' no MEDDESC row, or whose MC_CODE has no MEDCATEGORY row, is left out of the result.
            strCommandText = strCommandText + "  FROM PSTDADETL, MEDDESC, MEDCATEGORY,PSTDAMAST "
            strCommandText = strCommandText + " WHERE     (MEDDESC.IT_CODE = PSTDADETL.IT_CODE) "
            strCommandText = strCommandText + "       AND (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            strCommandText = strCommandText + "       AND ( (PSTDAMAST.DMC_SLNO = PSTDADETL.DMC_SLNO)) "
            strCommandText = strCommandText + "       AND ( (PSTDADETL.DMC_SLNO = ?)) "
            ' This is the only placeholder in the query, so exactly one parameter is bound. The
            ' value is trimmed before binding.
            _OleDbCommand.Parameters.AddWithValue("?", slno.Trim)

            _OleDbCommand.CommandText = strCommandText

            ' DataTable.Load reads the whole result set. The Using block closes the reader before
            ' Finally disposes the command and the connection.
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                'Check if we have data in the datareader
                HRDetailsDataTable.Load(dr)

            End Using
            Return HRDetailsDataTable
        Catch ex As Exception
            ' The log text is built from the method and type names taken by reflection, plus
            ' HttpContext.Current.Request.RawUrl, so this handler expects to run inside a web
            ' request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure. A query that matches no rows still returns an empty table.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            sqlCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Cancels a damage entry rather than deleting rows. It sets DMC_CANCEL on the PSTDAMAST
    ''' header, then for each item writes an APPLOG audit row and sets DMC_CANCEL on the matching
    ''' PSTDADETL line. All of these statements run on one command inside one transaction. True is
    ''' returned only after the commit.
    ''' </summary>
    Public Function deleteDamageEntry(ByVal _DamageDto As DamageDto) As Boolean
        Dim _appSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim UserTrans As OleDbTransaction
        Dim sqlCon As New OleDbConnection
        Dim strCommandText As String = ""
        Dim StockDataTable As New DataTable

        ' The connection is opened before the Try block, so a failure to connect reaches the
        ' caller as an exception instead of a False result.
        sqlCon.ConnectionString = _appSetting.GetConnectionString()
        sqlCon.Open()
        _OleDbCommand.Connection = sqlCon

        Try
            UserTrans = sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = UserTrans


            strCommandText = ""
            With _DamageDto

                strCommandText = " UPDATE ""PSTDAMAST"" "

                strCommandText = strCommandText & "   SET ""DMC_CANCEL"" = ?"
                strCommandText = strCommandText & " WHERE ""DMC_SLNO"" = ?"

                _OleDbCommand.CommandText = strCommandText
                ' The same command object is reused for every statement, so the old parameters
                ' must be cleared. Otherwise the previous statement's values would be bound
                ' positionally to the new placeholders.
                _OleDbCommand.Parameters.Clear()
                ' Appending "" turns a Nothing value into an empty string before it is bound.
                _OleDbCommand.Parameters.AddWithValue("?", .DMC_CANCEL & "")
                _OleDbCommand.Parameters.AddWithValue("?", Trim(.DMC_SLNO))
                _OleDbCommand.ExecuteNonQuery()

                ' With an empty DamageItem collection only the header update runs, and that update
                ' is still committed.
                For Each _Item In .DamageItem

                    With _Item
                        ' for pstdaparam
                        strCommandText = " INSERT INTO APPLOG (APC_MODULE, "
                        strCommandText = strCommandText & "                    APD_DATE, "
                        strCommandText = strCommandText & "                    APC_DOCNO, "
                        strCommandText = strCommandText & "                    APD_DOCDATE, "
                        strCommandText = strCommandText & "                    APC_TYPE, "
                        strCommandText = strCommandText & "                    APC_BEFORE, "
                        strCommandText = strCommandText & "                    APC_ACTION, "
                        strCommandText = strCommandText & "                    APC_AFTER, "
                        strCommandText = strCommandText & "                    PT_NO, "
                        strCommandText = strCommandText & "                    US_CODE, "
                        strCommandText = strCommandText & "                    APC_REASON, "
                        strCommandText = strCommandText & "                    CREATED_US_CODE, "
                        strCommandText = strCommandText & "                    apc_mhcode, "
                        strCommandText = strCommandText & "                    apc_machine, "
                        strCommandText = strCommandText & "                    apc_osuser, "
                        strCommandText = strCommandText & "                    apc_modulefrom) "
                        ' The eight placeholders are filled in order: APC_DOCNO takes DM_NO, and
                        ' APC_BEFORE and APC_AFTER both take DAN_AMOUNT. US_CODE takes the item's
                        ' US_CODE, and APC_REASON takes Reason_Delete. CREATED_US_CODE takes
                        ' US_CODE again, apc_mhcode takes MH_CODE, and apc_osuser takes US_CODE.
                        ' The remaining columns are literals: module PS, both dates SYSDATE,
                        ' action C, and blanks for PT_NO and apc_machine.
                        strCommandText = strCommandText & "     VALUES ('PS', "
                        strCommandText = strCommandText & "             SYSDATE, "
                        strCommandText = strCommandText & "              ?,"
                        strCommandText = strCommandText & "             SYSDATE, "
                        strCommandText = strCommandText & "             'DAMAGE MEDICINE', "
                        strCommandText = strCommandText & "             ?, "
                        strCommandText = strCommandText & "             'C',"
                        strCommandText = strCommandText & "              ?, "
                        strCommandText = strCommandText & "             ' ', "
                        strCommandText = strCommandText & "              ?,"
                        strCommandText = strCommandText & "              ?,"
                        strCommandText = strCommandText & "             ?,"
                        strCommandText = strCommandText & "             ?,"
                        strCommandText = strCommandText & "             ' ', "
                        strCommandText = strCommandText & "             ?,"
                        ' The version number is written into the SQL text as a quoted literal
                        ' rather than bound as a parameter. It produces a value such as Store Ver.
                        ' followed by whatever GetVersionNumber returns.
                        strCommandText = strCommandText & "             'Store Ver. " & _appSetting.GetVersionNumber().ToString & "'"
                        strCommandText = strCommandText & "               )"
                        _OleDbCommand.CommandText = strCommandText
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("?", .DM_NO & "")
                        ' The before and after texts are identical. For example, a DAN_AMOUNT of
                        ' 125.5 gives "125.5 ( PHARMACY STORE )" in both columns.
                        _OleDbCommand.Parameters.AddWithValue("?", .DAN_AMOUNT & " ( PHARMACY STORE )")
                        _OleDbCommand.Parameters.AddWithValue("?", .DAN_AMOUNT & " ( PHARMACY STORE )")
                        _OleDbCommand.Parameters.AddWithValue("?", .US_CODE & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .Reason_Delete & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .US_CODE & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .MH_CODE & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .US_CODE & "")
                        _OleDbCommand.ExecuteNonQuery()




                        ' The detail line is matched on five keys taken from the item itself:
                        ' DMC_SLNO, ITC_DOCNO, ITC_DOCTYPE, ITC_SLNO and IT_CODE. The cancel flag
                        ' also comes from the item, so the header and the detail lines receive
                        ' whatever values each DTO level holds.
                        strCommandText = " UPDATE ""PSTDADETL"" "

                        strCommandText = strCommandText & "   SET ""DMC_CANCEL"" =?"
                        strCommandText = strCommandText & " WHERE     ""DMC_SLNO"" =?"
                        strCommandText = strCommandText & "       AND ""ITC_DOCNO"" =?"
                        strCommandText = strCommandText & "       AND ""ITC_DOCTYPE"" = ?"
                        strCommandText = strCommandText & "       AND ""ITC_SLNO"" =?"
                        strCommandText = strCommandText & "       AND ""IT_CODE"" = ?"


                        _OleDbCommand.CommandText = strCommandText
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("?", .DMC_CANCEL & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .DMC_SLNO & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .ITC_DOCNO & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .ITC_DOCTYPE & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .ITC_SLNO & "")
                        _OleDbCommand.Parameters.AddWithValue("?", .IT_CODE & "")


                        _OleDbCommand.ExecuteNonQuery()
                    End With

                Next


            End With

            ' The commit happens only after the header and every item have been processed without
            ' an exception.
            UserTrans.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            ' On failure the error is logged and False is returned. The commit above is never
            ' reached, and the connection is disposed in Finally.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally


            _OleDbCommand.Dispose()
            sqlCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Lists PSTDAMAST headers for one store, ordered by date and then by DM_NO, with the user's
    ''' name from USERS. A NULL DMC_CANCEL is reported as N.
    ''' </summary>
    Public Function Viewdamagedetail(Optional ByVal filter As String = "", Optional ByVal stcode As String = "") As DataTable
        Dim _OleDbCommand As New OleDbCommand()
        Dim sqlCon As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim strCommandText As String = ""
        Dim HRDetailsDataTable As New DataTable
        Try


            sqlCon.ConnectionString = _appSetting.GetConnectionString()
            sqlCon.Open()
            _OleDbCommand.Connection = sqlCon


            strCommandText = " SELECT PSTDAMAST.DM_NO, "
            strCommandText += "         PSTDAMAST.DMC_DESCRIPTION, "
            strCommandText += "         PSTDAMAST.DMN_AMOUNT, "
            strCommandText += "          NVL(PSTDAMAST.DMC_CANCEL,'N')DMC_CANCEL, "
            strCommandText += "         PSTDAMAST.DMC_SLNO, "
            strCommandText += "         PSTDAMAST.DMD_DATE, "
            strCommandText += "         USERS.USC_NAME "
            strCommandText += "    FROM PSTDAMAST, USERS "
            ' This is an inner join with USERS, so a header whose US_CODE has no USERS row does
            ' not appear in the list.
            strCommandText += "   WHERE     PSTDAMAST.US_CODE = USERS.US_CODE "
            strCommandText = strCommandText & "         AND PSTDAMAST.ST_CODE = ?"
            _OleDbCommand.Parameters.AddWithValue("?", stcode.Trim)

            ' The filter is inserted verbatim between the store condition and ORDER BY. It must be
            ' a complete SQL fragment that starts with its own separator, such as " AND ...", ends
            ' with a space, and contains no ? placeholders, because only the store code is bound.
            If filter <> "" Then
                strCommandText = strCommandText + "" & filter & ""
            End If
            strCommandText = strCommandText & "ORDER BY PSTDAMAST.DMD_DATE, PSTDAMAST.DM_NO ASC "

            _OleDbCommand.CommandText = strCommandText

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                'Check if we have data in the datareader
                HRDetailsDataTable.Load(dr)

            End Using
            Return HRDetailsDataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            sqlCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Gathers the print data for one damage entry. It returns the detail lines of serial number
    ''' slno at store counter, with the header's user code, item description, category alias, store
    ''' description, pstparam description and user alias.
    ''' </summary>
    Public Function LoadDamageEntryforPrint(Optional ByVal slno As String = "", Optional ByVal counter As String = "") As DataTable
        Dim _OleDbCommand As New OleDbCommand()
        Dim sqlCon As New OleDbConnection
        Dim _appSetting As New AppSettings
        Dim strCommandText As String = ""
        Dim HRDetailsDataTable As New DataTable
        Try


            sqlCon.ConnectionString = _appSetting.GetConnectionString()
            sqlCon.Open()
            _OleDbCommand.Connection = sqlCon
            strCommandText = " SELECT PSTDADETL.ITC_BATCHNO, "
            strCommandText += "       PSTDADETL.ITD_EXPDATE, "
            strCommandText += "       PSTDADETL.DAN_QTY, "
            strCommandText += "       PSTDADETL.ITN_MRP, "
            strCommandText += "       PSTDADETL.IT_CODE, "
            strCommandText += "       PSTDADETL.ITN_PRATE, "
            strCommandText += "       PSTDADETL.DM_NO, "
            strCommandText += "       PSTDADETL.ITN_STRIP, "
            strCommandText += "       PSTDADETL.ITN_PACK, "
            strCommandText += "       PSTDADETL.ITC_PURTYPE, "
            strCommandText += "       PSTDADETL.ITC_MRPTYPE, "
            strCommandText += "       pstdadetl.st_code, "
            strCommandText += "       store.STC_DESC, "
            strCommandText += "       PSTDADETL.ITN_ACTMRP, "
            strCommandText += "       PSTDADETL.DMC_SLNO, "
            strCommandText += "       PSTDADETL.DMD_DATE, "
            strCommandText += "       PSTDADETL.DAN_AMOUNT, "
            strCommandText += "       PSTDAMAST.US_CODE, "
            strCommandText += "       meddesc.itc_desc, "
            strCommandText += "       medcategory.MCC_ALIAS, "
            strCommandText += "       users.USC_ALIAS, "
            strCommandText += "       pstparam.psc_desc "
            strCommandText += "  FROM PSTDADETL, "
            strCommandText += "       PSTDAMAST, "
            strCommandText += "       meddesc, "
            strCommandText += "       medcategory, "
            strCommandText += "       users, "
            strCommandText += "       pstparam, store"
            ' Each parameter is added right after its placeholder is appended, which keeps the
            ' positional order: slno first, then counter.
            strCommandText += " WHERE     (PSTDAMAST.DMC_SLNO = ?) "
            _OleDbCommand.Parameters.AddWithValue("?", slno.Trim)
            strCommandText += "       AND PSTDADETL.ST_CODE=? "
            _OleDbCommand.Parameters.AddWithValue("?", counter.Trim)
            strCommandText += "       AND PSTDADETL.ST_CODE =store.ST_CODE "
            strCommandText += "       AND PSTDAMAST.DMC_SLNO = PSTDADETL.DMC_SLNO "
            ' pstparam is joined on ST_CODE alone. If pstparam holds several rows for a store,
            ' every detail line is repeated once for each of those rows.
            strCommandText += "       AND pstparam.ST_CODE = PSTDADETL.ST_CODE "
            strCommandText += "       AND MEDDESC.IT_CODE = PSTDADETL.IT_CODE "
            strCommandText += "       AND meddesc.mc_code = medcategory.MC_CODE "
            ' The Oracle (+) makes USERS an outer join. A header whose user is missing still
            ' prints, with USC_ALIAS as NULL. In Viewdamagedetail such a header is excluded.
            strCommandText += "       AND users.us_code(+) = PSTDAMAST.US_CODE "

            _OleDbCommand.CommandText = strCommandText

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                'Check if we have data in the datareader
                HRDetailsDataTable.Load(dr)


            End Using
            Return HRDetailsDataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            sqlCon.Dispose()

        End Try

    End Function
#End Region
#Region "purchase return"


    ''' <summary>
    ''' Finds purchase headers for one store whose bill number matches Billno. It returns the
    ''' supplier name and a computed bill total, ordered by supplier name and then by purchase date.
    ''' </summary>
    Public Function GetSupdetails(ByVal Billno As String, ByVal stcode As String) As DataTable
        Dim purmastDataTable As New DataTable
        Dim StrComandText As String = ""
        Try
            ' These are the class-level connection and command. Clearing the parameters removes
            ' any left from an earlier call that used the same command.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            StrComandText = "   SELECT PURMAST.PU_NO, "
            StrComandText += "        PURMAST.PUD_DATE, "
            StrComandText += "         SUPPLIER.SUC_NAME, "
            StrComandText += "         PURMAST.PUC_BILLNO, "
            StrComandText += "         PURMAST.PUC_SLNO, "
            StrComandText += "         PURMAST.PUD_BILLDATE, "
            ' The total is amount + tax + other amount + cess − cash discount. For example, 1000 +
            ' 50 + 10 + 5 − 15 gives 1050. NVL wraps the whole sum, so if any one column is NULL
            ' the sum is NULL and is reported as 0.00.
            StrComandText += "     NVL ((PURMAST.PUN_AMOUNT + PURMAST.PUN_TAX + PURMAST.PUN_OTHRAMT + PURMAST.PUN_CESS - PURMAST.PUN_CASHDISCOUNT),0.00) PUN_AMOUNT   "
            StrComandText += "    FROM PURMAST, SUPPLIER "
            ' Both sides are trimmed and lowercased, so the match ignores case and surrounding
            ' spaces. Billno goes through LIKE, so it may contain % or _ wildcards: "ab%" matches
            ' a stored "AB123 ".
            StrComandText += "WHERE  lower(trim(PURMAST.PUC_BILLNO)) LIKE lower(trim(?))  and "
            _OleDbCommand.Parameters.AddWithValue("?", Billno & "")
            StrComandText += "        ( PURMAST.ST_CODE = ? ) AND "
            _OleDbCommand.Parameters.AddWithValue("?", stcode.Trim)
            StrComandText += "        ( SUPPLIER.SU_CODE = PURMAST.SU_CODE ) "
            StrComandText += "        order by SUPPLIER.SUC_NAME,PURMAST.PUD_DATE "
            _OleDbCommand.CommandText = StrComandText
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                purmastDataTable.Load(dr) 'LOADS THE DATA INTO THE DATATABLE PURMAST
            End Using
            Return purmastDataTable
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct item lines of one purchase, identified by PUC_SLNO. Each line carries
    ''' its tax description and unit alias and is ordered by pdn_order.
    ''' </summary>
    Public Function GetPuchaseDetails(Optional ByVal pucslno As String = "") As DataTable
        Dim DtSupdetails As New DataTable
        Dim StrComandText As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' DECODE turns the purchase-line type into a label: G gives TEMP GRN, D gives Direct
            ' and P gives PO. Any other type yields NULL.
            StrComandText = " SELECT DECODE (PURDETL.PDC_TYPE, "
            StrComandText += " 'G', 'TEMP GRN', "
            StrComandText += " 'D', 'Direct', "
            StrComandText += " 'P', 'PO') "
            StrComandText += "            PDC_TYPE, "
            StrComandText += "         PURDETL.PDC_DOCNO, "
            StrComandText += "         PURDETL.PDD_DOCDT, "
            StrComandText += "         PURDETL.IT_CODE, "
            StrComandText += "         PURDETL.TX_CODE, "
            StrComandText += "         TAX.TXC_DESC, "
            StrComandText += "         PURDETL.PUC_SLNO, "
            StrComandText += "         PURDETL.ITC_TMP, "
            StrComandText += "         PURDETL.PDC_DOCtype, "
            StrComandText += "         MEDDESC.ITC_DESC, "
            ' PDC_DOCNO is selected a second time as docno, and scrl is a constant single space on
            ' every row.
            StrComandText += "         PURDETL.PDC_DOCNO docno, "
            StrComandText += "         purdetl.pdn_order, "
            StrComandText += "         ' ' scrl, "
            StrComandText += "         uom.unc_alias uom "
            StrComandText += "    FROM PURDETL, "
            StrComandText += "         meddesc, "
            StrComandText += "         uom, "
            StrComandText += "         tax "
            ' The joins to MEDDESC, UOM and TAX are inner joins. A line whose item, unit or tax
            ' code has no matching row is left out.
            StrComandText += "   WHERE     (PURDETL.PUC_SLNO = ?) "
            _OleDbCommand.Parameters.AddWithValue("?", pucslno.Trim)
            StrComandText += "         AND (MEDDESC.IT_CODE = PURDETL.IT_CODE) "
            StrComandText += "         AND (UOM.UN_CODE = MEDDESC.UN_CODE) "
            StrComandText += "         AND (PURDETL.TX_CODE = TAX.TX_CODE) "
            ' GROUP BY has no aggregates here, so it works like DISTINCT over these columns.
            ' ITN_PACK is grouped but not selected, so two lines that differ only in pack still
            ' come back as two identical-looking rows. Columns not listed, such as the batch, do
            ' not split rows.
            StrComandText += "GROUP BY PURDETL.PDC_TYPE, "
            StrComandText += "         PURDETL.PDC_DOCNO, "
            StrComandText += "         PURDETL.PDD_DOCDT, "
            StrComandText += "         PURDETL.ITC_TMP, "
            StrComandText += "         PURDETL.PUC_SLNO, "
            StrComandText += "         PURDETL.IT_CODE, "
            StrComandText += "         PURDETL.ITN_PACK, "
            StrComandText += "         PURDETL.TX_CODE, "
            StrComandText += "         MEDDESC.ITC_DESC, "
            StrComandText += "         TAX.TXC_DESC, "
            StrComandText += "         PURDETL.PDC_DOCtype, "
            StrComandText += "         purdetl.pdn_order, "
            StrComandText += "         uom.unc_alias "
            StrComandText += "ORDER BY purdetl.pdn_order "
            _OleDbCommand.CommandText = StrComandText
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                'Check if weHave data in the datareader
                DtSupdetails.Load(dr)
            End Using
            Return DtSupdetails
        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the full PURDETL lines of one purchase for a single item, narrowed by document type.
    ''' If ITCODE is empty, no query runs and Nothing is returned, which is the same result as a
    ''' failure.
    ''' </summary>
    Public Function GetPuchaseinDetails(Optional ByVal pucslno As String = "", Optional ByVal doctype As String = "", Optional ByVal DOCNO As String = "", Optional ByVal ITCODE As String = "", Optional ByVal pdcdoctype As String = "") As DataTable
        Dim DtSupdetails As New DataTable()
        Dim StrComandText As String = ""
        Dim puractype As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            If ITCODE <> "" Then


                StrComandText = " SELECT  PURDETL.ITC_BATCHNO ,  "
                StrComandText += "        PURDETL.ITD_EXPDATE ,    "
                StrComandText += "        PURDETL.ITC_PURTYPE ,      "
                StrComandText += "        NVL(PURDETL.PDN_QTY,0) PDN_QTY ,            "
                StrComandText += "       PURDETL.ITC_FRETYPE,         "
                StrComandText += "        NVL(PURDETL.PDN_FREE,0) PDN_FREE ,        "
                StrComandText += "        NVL(PURDETL.PDN_RATE,0) PDN_RATE ,       "
                StrComandText += "        NVL(PURDETL.PDN_TAXAMT,0) PDN_TAXAMT ,    "
                StrComandText += "        PURDETL.ITC_MRPTYPE ,    "
                StrComandText += "        NVL(PURDETL.ITN_MRP,0) ITN_MRP,        "
                StrComandText += "        PURDETL.TX_CODE ,           "
                StrComandText += "        PURDETL.PU_NO ,        "
                StrComandText += "        PURDETL.ITN_STRIP ,   "
                StrComandText += "        PURDETL.IT_CODE ,  "
                StrComandText += "        PURDETL.ITN_PACK ,   "
                StrComandText += "        PURDETL.PDC_DOCNO ,    "
                StrComandText += "        PURDETL.PDD_DOCDT ,      "
                StrComandText += "        PURDETL.PDN_TAXPER ,     "
                StrComandText += "        PURDETL.PDC_CANCEL ,       "
                StrComandText += "        PURDETL.PUD_DATE ,        "
                StrComandText += "        PURDETL.PDC_TYPE ,         "
                StrComandText += "        PURDETL.PUC_SLNO ,        "
                StrComandText += "        PURDETL.ITC_SLNO ,          "
                StrComandText += "        PURDETL.ITC_FLAG ,          "
                StrComandText += "        PURDETL.ITC_TMP ,        "
                StrComandText += "        PURDETL.MCC_BATCHRQD ,      "
                StrComandText += "        PURDETL.SU_CODE  , "
                StrComandText += "        purdetl.pdc_doctype   , "
                StrComandText += "        purdetl.pdc_docslno, "
                ' grnqty and grnfree are constant zero columns added to every row.
                StrComandText += "        purdetl.pdn_stval, 0 grnqty, 0 grnfree,  "
                StrComandText += "        purdetl.pdn_order,NVL(pdn_disamt,0) pdn_disamt,NVL(ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, PDN_BARCODE, "
                ' The line value is qty × rate + tax − discount. For example, 10 × 12.5 + 6.25 − 5
                ' = 126.25. Tax and discount default to 0, but a NULL quantity or rate makes the
                ' whole value 0.
                StrComandText += "       NVL( (pdn_qty * pdn_rate) +NVL(pdn_taxamt,0)-NVL(pdn_disamt,0),0) value "
                StrComandText += " FROM PURDETL     "
                StrComandText += "WHERE ( PURDETL.PUC_SLNO = ? ) "
                _OleDbCommand.Parameters.AddWithValue("?", pucslno.Trim)

                ' Maps the caller's label to the stored type code: "GRN" gives G, "Direct" gives
                ' D, and every other value, including an empty string, gives P.
                If doctype.Trim = "GRN" Then
                    puractype = "G"
                ElseIf doctype.Trim = "Direct" Then
                    puractype = "D"
                Else
                    puractype = "P"
                End If

                ' This test uses doctype untrimmed, while the mapping above trims it. A padded
                ' value such as " PO" is coded P but falls to the last branch, so callers should
                ' pass exact labels.
                If doctype = "Direct" Then

                    ' For Direct, the rows are filtered by type and item only, and two parameters
                    ' are bound.
                    StrComandText = StrComandText + "   AND PURDETL.PDC_TYPE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", puractype.Trim)
                    StrComandText = StrComandText + "   AND PURDETL.IT_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", ITCODE.Trim)
                ElseIf doctype = "PO" Then

                    ' For PO, the document number is added as a third filter.
                    StrComandText = StrComandText + "   AND PURDETL.PDC_TYPE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", puractype.Trim)
                    StrComandText = StrComandText + "   AND PURDETL.IT_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", ITCODE.Trim)
                    StrComandText = StrComandText + "   AND PURDETL.PDC_DOCNO=?"
                    _OleDbCommand.Parameters.AddWithValue("?", DOCNO.Trim)
                Else

                    ' Every other label, GRN included, also filters on pdc_doctype, so four
                    ' parameters are bound in placeholder order: type, item, document number,
                    ' document type.
                    StrComandText = StrComandText + "   AND PURDETL.PDC_TYPE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", puractype.Trim)
                    StrComandText = StrComandText + "   AND PURDETL.IT_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("?", ITCODE.Trim)
                    StrComandText = StrComandText + "   AND PURDETL.PDC_DOCNO=?"
                    _OleDbCommand.Parameters.AddWithValue("?", DOCNO.Trim)
                    StrComandText = StrComandText + "   AND PURDETL.pdc_doctype=?"
                    _OleDbCommand.Parameters.AddWithValue("?", pdcdoctype.Trim)
                End If



                ' The ORDER BY is appended after whichever branch ran, so it always follows the
                ' last placeholder.
                StrComandText += "ORDER BY PURDETL.PDC_TYPE          ASC, "
                StrComandText += "        PURDETL.PDD_DOCDT          ASC, "
                StrComandText += "        PURDETL.PDC_DOCNO          ASC,   "
                StrComandText += "        PURDETL.IT_CODE          ASC   "


                _OleDbCommand.CommandText = StrComandText

                Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                    'Check if we have data in the datareader
                    DtSupdetails.Load(dr)
                End Using

                Return DtSupdetails
            End If
            ' This is reached only when ITCODE is empty. The connection opened above is still
            ' disposed in Finally.
            Return Nothing


        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

End Class
