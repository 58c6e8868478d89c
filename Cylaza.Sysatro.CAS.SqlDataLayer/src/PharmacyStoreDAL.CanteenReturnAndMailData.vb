' Reads and writes pharmacy store data over OleDb. It loads stock-return rows and item, outlet and
' indent details into DataTables or scalars, saves canteen store returns as master and detail
' rows, and updates mail fields on purchase orders. Most public methods open their own connection
' from AppSettings and build SQL with positional '?' markers. They bind values in marker order,
' either through AddWithValue or through the two private helpers at the end. On an exception they
' log through SaveTextToFile and return Nothing or False. GetStockReturnDetails and the marking
' step in SaveCanteenReturn use the finance connection string; the rest use the main one, and
' writes there run inside one transaction per call.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Both arguments are comma-separated lists whose items may be single-quoted, and each item
    ''' becomes its own bound parameter. A row is returned when its INVCFIN_YEAR is among the slNo
    ''' items and its INVNREF_NO among the RefNO items. Returns Nothing after logging if the query
    ''' fails.
    ''' </summary>
    Public Function GetStockReturnDetails(ByVal slNo As String, ByVal RefNO As String) As DataTable
        Dim _appSet As New AppSettings()
        Dim _sqlConnection As New OleDbConnection
        Dim _oleCommand As New OleDbCommand()
        Dim oleDatatable As New DataTable()
        Dim q1 As String = ""
        Try
            With _sqlConnection
                ' Reads from the finance database, the same connection string SaveCanteenReturn
                ' uses for its marking procedure.
                .ConnectionString = _appSetting.GetConnectionStringFinance()
                .Open()
            End With
            With _oleCommand
                .Connection = _sqlConnection
                ' AddInListParameters adds parameters while the string is being built. VB
                ' evaluates the concatenation left to right, so the slNo values are added before
                ' the RefNO values, matching the order of the two IN lists. For example, slNo =
                ' "'A','B'" and RefNO = "7" give IN(?,?) and IN (?) bound to A, B, 7.
                q1 = "  select  A.CBATCH_NO,A.EXPIRY_DATE,A.INVNQTY,A.CMEDI_ITEMCODE,A.INVNREF_NO,A.INVCFIN_YEAR from VW_MEDI_STOCKRETURN A  WHERE A.INVCFIN_YEAR IN(" & AddInListParameters(_oleCommand, slNo) & ")  AND A.INVNREF_NO IN (" & AddInListParameters(_oleCommand, RefNO) & ")"

                .CommandText = q1
                ' Load reads the reader to the end, so the table is complete before the connection
                ' is closed.
                Using reader As OleDbDataReader = .ExecuteReader()
                    oleDatatable.Load(reader)
                End Using
                _sqlConnection.Close()
                Return oleDatatable
            End With
        Catch ex As Exception
            ' Logs the declaring type, method name, message and the current request's raw URL. The
            ' caller gets Nothing instead of an exception, so it has to check for Nothing.
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, including after the Return inside the
            ' Try.
            _oleCommand.Dispose()
            _sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up a sales detail line with its description, category flags, supplier and tax rate.
    ''' The item code filter is optional, but the other four filters are always applied, so all four
    ''' keys take part in every match.
    ''' </summary>
    Public Function GetItemDetails(ByVal itcode As String, ByVal sicslno As String, ByVal doctype As String, ByVal docno As String, ByVal itemslno As String) As DataTable
        Dim q1 As String = ""
        Dim salesDatatable As New DataTable()
        Dim _sqlConnection As New OleDbConnection
        Dim _oleCommand As New OleDbCommand

        Try
            With _sqlConnection
                .ConnectionString = _appSetting.GetConnectionString()
                .Open()
            End With
            With _oleCommand
                .Connection = _sqlConnection
                q1 += " SELECT b.itc_desc itc_desc, "
                q1 += "  a.itn_mrp itn_mrp, "
                q1 += "  c.mcc_desc mcc_desc, "
                q1 += "  d.suc_name suc_name, "
                q1 += "  d.su_code su_code, "
                q1 += "  a.itn_prate itn_prate, "
                q1 += "  a.itc_purtype itc_purtype , "
                q1 += "  a.itn_originalmrp itn_originalmrp, "
                q1 += "  a.itc_mrptype itc_mrptype, "
                q1 += "  a.itn_strip itn_strip, "
                q1 += "  a.ITC_SLNO ITC_SLNO, "
                q1 += "  a.itn_pack itn_pack, "
                q1 += "  a.tx_code tx_code, "
                q1 += "  c.mcc_stockable, "
                q1 += "  c.mcc_batchrqd, "
                q1 += "  a.sic_cancel,  "
                q1 += "  a.pdn_barcode,  "
                q1 += "  t.txn_salper "
                q1 += "  , a.itd_docdt "
                q1 += " FROM sismeddetl A , "
                q1 += "  meddesc B, "
                q1 += "  medcategory c  , "
                q1 += "  supplier d, Tax t  "
                ' Comma joins with equality conditions pair each detail row with its description,
                ' category, tax and supplier rows, so a detail row lacking any of these is left
                ' out.
                q1 += " WHERE a.it_code  = b.it_code "
                q1 += " AND b.mc_code    = c.mc_code "
                q1 += " AND A.tx_code    = t.tx_code"
                q1 += " AND a.su_code    =d.su_code "
                ' A blank item code drops the condition and its parameter together, keeping
                ' markers and parameters aligned. Trim is called on itcode directly, so it has to
                ' be a string and not Nothing.
                If itcode.Trim.Length > 0 Then
                    q1 += "AND a.it_code    = ? "
                    .Parameters.AddWithValue("?", itcode)
                End If
                ' A Nothing argument is bound as an empty string, so every appended marker always
                ' gets a value.
                q1 += "AND a.sic_slno  = ? "
                .Parameters.AddWithValue("?", If(sicslno, ""))
                q1 += "AND a.itc_doctype= ? "
                .Parameters.AddWithValue("?", If(doctype, ""))
                q1 += "AND a.itc_docno  = ? "
                .Parameters.AddWithValue("?", If(docno, ""))
                q1 += "AND a.itc_slno   = ? "
                .Parameters.AddWithValue("?", If(itemslno, ""))
                q1 += "ORDER BY ITC_DESC "
                .CommandText = q1
                Using dataReader As OleDbDataReader = .ExecuteReader
                    salesDatatable.Load(dataReader)
                End Using
                Return salesDatatable
            End With
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleCommand.Dispose()
            _sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the ouc_stock value of the outlet with the given code. ExecuteScalar yields Nothing
    ''' when no outlet matches, and the error path also returns Nothing, so a caller cannot tell the
    ''' two apart.
    ''' </summary>
    Public Function GetOutletstock(ByVal oucode As String) As String

        Dim q1 As String = ""
        Dim salesDatatable As New DataTable()
        Dim _sqlConnection As New OleDbConnection
        Dim _oleCommand As New OleDbCommand

        Try
            With _sqlConnection
                .ConnectionString = _appSetting.GetConnectionString()
                .Open()
            End With
            With _oleCommand
                .Connection = _sqlConnection

                q1 += "select ouc_stock from outlet where ou_code = ? "
                ' The code is bound as given, without trimming; Nothing becomes an empty string.
                .Parameters.AddWithValue("?", If(oucode, ""))

                .CommandText = q1
                ' The Object result of ExecuteScalar is converted to String implicitly on
                ' assignment.
                Dim max_id As String = .ExecuteScalar()
                Return max_id
            End With
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleCommand.Dispose()
            _sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves each store return in the list as one STORERETMAST row plus one STORERETDETL row per
    ''' detail, all in a single transaction on the main connection. Entries are only processed when
    ''' Type is "S"; with any other Type no statement runs, yet the method still commits and returns
    ''' True. On failure it rolls back and logs, and with no Return on that path the caller receives
    ''' Nothing.
    ''' </summary>
    Public Function SaveCanteenReturn(ByVal _pharstoreList As List(Of StoreReturnMedMasterDTO), Optional ByVal Type As String = "") As Object
        Dim _localSettings As New AppSettings()
        Dim _sqlConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _retValue As Integer
        Dim _retTotAmt As Decimal
        Dim _retValue1 As String
        Dim _retValue2 As String
        Dim Transaction As OleDbTransaction
        Dim q1 As String = ""
        Dim _result As Integer = 0
        Dim Isreq As Boolean
        q1 = ""
        _retValue1 = ""
        _retValue2 = ""
        _retTotAmt = 0
        _retValue = 0

        Try
            With _sqlConnection
                .ConnectionString = _localSettings.GetConnectionString()
                .Open()
                With _OleDbCommand
                    .Connection = _sqlConnection
                    ' One transaction covers the master and detail inserts of every item, so a
                    ' failure on a later item also undoes the inserts of earlier items.
                    Transaction = _sqlConnection.BeginTransaction()
                    .Transaction = Transaction

                    Dim SmNo As String
                    ' An empty list runs no statements, commits an empty transaction and returns
                    ' True.
                    For Each pharstore As StoreReturnMedMasterDTO In _pharstoreList


                        If Type = "S" Then
                            With pharstore
                                ' The serial and return numbers come from database functions
                                ' selected from DUAL inside the same transaction. The results are
                                ' written back onto the DTO, so the caller's list objects are
                                ' changed, and the detail inserts below reuse them.
                                q1 = " SELECT GEN_STRET_SLNO(?,?) FROM DUAL "

                                _OleDbCommand.Parameters.Clear()
                                ' The current year is bound as an integer through AddWithValue
                                ' rather than AddTextParameters, so it keeps its numeric type.
                                _OleDbCommand.Parameters.AddWithValue("?", DateTime.Now.Year)
                                AddTextParameters(_OleDbCommand, .MultiHospitalCode)
                                _OleDbCommand.CommandText = q1
                                ' The generated serial replaces whatever SmcSlno the DTO already
                                ' held.
                                pharstore.SmcSlno = _OleDbCommand.ExecuteScalar


                                q1 = "SELECT GEN_STRET_NO(?) FROM DUAL "
                                _OleDbCommand.Parameters.Clear()
                                AddTextParameters(_OleDbCommand, pharstore.StCode)
                                _OleDbCommand.CommandText = q1
                                ' GEN_STRET_NO is passed only StCode, while GEN_STRET_SLNO above
                                ' was passed the year and MultiHospitalCode.
                                pharstore.SmNo = _OleDbCommand.ExecuteScalar

                                ' Sixteen columns but fourteen markers: SMC_CANCEL is fixed to 'N'
                                ' and SMD_DATE to SYSDATE, so neither takes a parameter.
                                q1 = " INSERT INTO STORERETMAST (OU_CODE, "
                                q1 = q1 & "                          SMC_RETURBY, "
                                q1 = q1 & "                          DO_CODE, "
                                q1 = q1 & "                          SMC_RECVDBY, "
                                q1 = q1 & "                          SMN_AMOUNT, "
                                q1 = q1 & "                          SMC_CANCEL, "
                                q1 = q1 & "                          US_CODE, "
                                q1 = q1 & "                          SMC_SLNO, "
                                q1 = q1 & "                          SMD_DATE, "
                                q1 = q1 & "                          SM_NO, "
                                q1 = q1 & "                          SMC_FINYEAR, "
                                q1 = q1 & "                          SMC_MARK, "
                                q1 = q1 & "                          SMC_TYPE, "
                                q1 = q1 & "                          OUC_STOCK, "
                                q1 = q1 & "                          ST_CODE, "
                                q1 = q1 & "                          SMC_MHCODE) "
                                q1 = q1 & "     VALUES (?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             'N', "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             SYSDATE, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?, "
                                q1 = q1 & "             ?) "

                                _OleDbCommand.Parameters.Clear()
                                ' OleDb binds '?' markers by position, so these values must stay
                                ' in column order, from OuCode into OU_CODE through
                                ' MultiHospitalCode into SMC_MHCODE. Every value, including
                                ' Amounttot, is sent as text by AddTextParameters.
                                AddTextParameters(_OleDbCommand, pharstore.OuCode, pharstore.RetBy, pharstore.DoCode, pharstore.RecBy, pharstore.Amounttot, _
                                                  pharstore.UserCode, pharstore.SmcSlno, pharstore.SmNo, pharstore.SmcFinYr, pharstore.SmcMark, _
                                                  pharstore.SmcType, pharstore.ouc_stock, pharstore.StCode, pharstore.MultiHospitalCode)
                                _OleDbCommand.CommandText = q1
                                Dim _masterRows As Integer = _OleDbCommand.ExecuteNonQuery()

                                ' Details are inserted only when the master insert reports at
                                ' least one affected row. The marking call further down runs
                                ' either way.
                                If _masterRows > 0 Then
                                    For Each pharstoredetial As StoreReturnDetMEDDTO In pharstore.StoreRetDetMed
                                        With pharstoredetial
                                            ' Thirty-five columns and thirty-three markers, since
                                            ' SMD_DATE takes SYSDATE and SMC_CANCEL takes 'N'.
                                            ' Both date columns go through TO_DATE with
                                            ' 'dd/MM/yyyy', the same pattern passed to
                                            ' GetDateString for DocDate and ExpDate.
                                            q1 = " INSERT INTO STORERETDETL (IT_CODE, "
                                            q1 = q1 & "                          ITC_BATCHNO, "
                                            q1 = q1 & "                          SDN_QTY, "
                                            q1 = q1 & "                          OU_CODE, "
                                            q1 = q1 & "                          OUC_STOCK, "
                                            q1 = q1 & "                          SM_NO, "
                                            q1 = q1 & "                          SMC_SLNO, "
                                            q1 = q1 & "                          SMD_DATE, "
                                            q1 = q1 & "                          ITC_DOCNO, "
                                            q1 = q1 & "                          ITD_DOCDT, "
                                            q1 = q1 & "                          ITC_DOCTYPE, "
                                            q1 = q1 & "                          ITN_PRATE, "
                                            q1 = q1 & "                          ITC_PURTYPE, "
                                            q1 = q1 & "                          ITN_MRP, "
                                            q1 = q1 & "                          ITN_ACTMRP, "
                                            q1 = q1 & "                          ITN_ORIGINALMRP, "
                                            q1 = q1 & "                          ITC_MRPTYPE, "
                                            q1 = q1 & "                          ITN_STRIP, "
                                            q1 = q1 & "                          ITC_SLNO, "
                                            q1 = q1 & "                          MCC_STOCKABLE, "
                                            q1 = q1 & "                          MCC_BATCHRQD, "
                                            q1 = q1 & "                          ITD_EXPDATE, "
                                            q1 = q1 & "                          SDN_QOH, "
                                            q1 = q1 & "                          SDN_AMOUNT, "
                                            q1 = q1 & "                          SMC_CANCEL, "
                                            q1 = q1 & "                          SU_CODE, "
                                            q1 = q1 & "                          ITN_PACK, "
                                            q1 = q1 & "                          TX_CODE, "
                                            q1 = q1 & "                          TXN_SALPER, "
                                            q1 = q1 & "                          SMC_MARK, "
                                            q1 = q1 & "                          SMC_TYPE, "
                                            q1 = q1 & "                          SIC_SLNO, "
                                            q1 = q1 & "                          ST_CODE, "
                                            q1 = q1 & "                          PDN_BARCODE, "
                                            q1 = q1 & "                          SDC_MHCODE) "
                                            q1 = q1 & "     VALUES (?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             SYSDATE, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             TO_DATE(?,'dd/MM/yyyy'), "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "              TO_DATE(?,'dd/MM/yyyy'), "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             'N', "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?, "
                                            q1 = q1 & "             ?) "

                                            _OleDbCommand.Parameters.Clear()
                                            ' Every detail row reuses the master's OuCode, SmNo,
                                            ' SmcSlno, SmcMark, SmcType and StCode, which ties it
                                            ' to its master row. SDC_MHCODE, by contrast, takes
                                            ' the detail's own MultiHospitalCode rather than the
                                            ' master's.
                                            AddTextParameters(_OleDbCommand, pharstoredetial.ItCode, pharstoredetial.Batchno, pharstoredetial.Qty, pharstore.OuCode, _
                                                              pharstoredetial.OucStock, pharstore.SmNo, pharstore.SmcSlno, pharstoredetial.DocNo, _
                                                              New ClassDbFunctions().GetDateString(pharstoredetial.DocDate, "dd/MM/yyyy"), _
                                                              pharstoredetial.DocType, pharstoredetial.PRate, pharstoredetial.PurType, pharstoredetial.Mrp, _
                                                              pharstoredetial.ActMarp, pharstoredetial.OrginalMrp, pharstoredetial.MrpType, pharstoredetial.StripQty, _
                                                              pharstoredetial.ItcSlno, pharstoredetial.Stockable, pharstoredetial.BatchRqd, _
                                                              New ClassDbFunctions().GetDateString(pharstoredetial.ExpDate, "dd/MM/yyyy"), _
                                                              pharstoredetial.Qoh, pharstoredetial.Amount, pharstoredetial.SuCode, pharstoredetial.PackQty, _
                                                              pharstoredetial.TaxCode, pharstoredetial.TaxSalPer, pharstore.SmcMark, pharstore.SmcType, _
                                                              pharstoredetial.SicSlno, pharstore.StCode, pharstoredetial.Barcode, pharstoredetial.MultiHospitalCode)
                                            _OleDbCommand.CommandText = q1
                                            ' The row count is not checked. A failing insert still
                                            ' raises an exception, which rolls back the whole
                                            ' transaction in the outer Catch.
                                            Dim _detailRows As Integer = _OleDbCommand.ExecuteNonQuery()
                                        End With

                                    Next


                                End If

                                ' The marking procedure runs on a separate connection to the
                                ' finance database, opened and disposed once per store return. Its
                                ' effect therefore does not follow the commit or rollback of the
                                ' main transaction.
                                Dim _appsetting1 As New AppSettings()
                                Dim _sqlConnection1 As New OleDbConnection
                                Dim _OleDbCommand1 As New OleDbCommand
                                Dim _markTable As New DataTable()
                                Dim _retValue3 As Integer
                                Dim _retValue4 As String = ""

                                Try
                                With _sqlConnection1
                                    .ConnectionString = _localSettings.GetConnectionStringFinance
                                    .Open()
                                End With
                                With _OleDbCommand1
                                    .Connection = _sqlConnection1


                                    ' An anonymous PL/SQL block calls the procedure with the DTO's
                                    ' finyear and refnum, bound as text in that order.
                                    _retValue4 = "BEGIN PR_MEDI_STOCKRETURN_MARK(?,?); END;"
                                    AddTextParameters(_OleDbCommand1, pharstore.finyear, pharstore.refnum)
                                    .CommandText = _retValue4
                                    _retValue3 = .ExecuteNonQuery()

                                End With
                                Finally
                                    ' If the procedure fails, this connection is still disposed
                                    ' and the exception then reaches the outer Catch, which rolls
                                    ' back the main transaction.
                                    _OleDbCommand1.Dispose()
                                    _sqlConnection1.Dispose()
                                End Try
                            End With
                        End If

                    Next

                    ' The commit happens only after every item in the list has been processed
                    ' without an exception.
                    Transaction.Commit()
                    _sqlConnection.Close()
                    Return True
                End With
            End With
        Catch ex As Exception
            ' Transaction is still Nothing when opening the connection failed before
            ' BeginTransaction ran, hence the check.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            _localSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _OleDbCommand.Dispose()
            _sqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads order-preparation lines authorised for purchase order for one store and supplier or
    ''' manufacturer, with item, category, tax and quotation details. Unlike the other methods, it
    ''' uses the class-level _sqlCon and _OleDbCommand instead of locals, and it disposes both in
    ''' Finally.
    ''' </summary>
    Public Function GetINDENTSitemDetailsNoQuotation(ByVal STCODE As String, ByVal SUCODE As String, ByVal MFCODE As String) As DataTable
        Dim q1 As String = ""
        Dim indentDatatable As New DataTable()
        Try
            With _sqlCon
                .ConnectionString = _appSetting.GetConnectionString()
                .Open()
            End With
            With _OleDbCommand
                .Connection = _sqlCon
                ' Clears any parameters left on the class-level command from earlier use before
                ' new ones are bound.
                .Parameters.Clear()

                q1 = " SELECT meddesc.itc_desc, "
                q1 &= "ORDERPREP.IT_CODE,    "
                q1 &= "ORDERPREP.pdN_RATE,    "
                q1 &= "ORDERPREP.SU_CODE  , "
                q1 &= "ORDERPREP.MF_CODE  , "
                q1 &= "ORDERPREP.ORN_QOH    ,      "
                q1 &= "ORDERPREP.ORN_PHQOH,       "
                q1 &= "ORDERPREP.ORN_MEDIUM ,     "
                q1 &= "ORDERPREP.ORN_MINIMUM, "
                q1 &= "ORDERPREP.ORN_MAXIMUM, "
                q1 &= "ORDERPREP.ORN_REORDER, "
                q1 &= "ORDERPREP.ORN_MANUAL, "
                q1 &= "ORDERPREP.ORN_FREE, "
                q1 &= "orderprep.st_code,      "
                q1 &= "medcategory.mcc_alias, "
                q1 &= " orderprep.or_Date, "
                q1 &= "orderprep.in_no, "
                q1 &= "orderprep.qu_no, "
                q1 &= "orderprep.orc_mhcode, "
                q1 &= "meddesc.TX_CODE, "
                ' NVL takes the quotation line's purchase and free types when one is joined;
                ' otherwise it falls back to the item master's values.
                q1 &= "ind_finyear , inc_slno, itn_slno,nvl(QUOTATIONDETL.QUC_PURTYPE,meddesc.ITC_PURTYPE) ITC_PURTYPE,nvl(QUOTATIONDETL.QUC_FRETYPE,meddesc.ITC_FRETYPE) ITC_FRETYPE, "
                q1 &= "MEDDESC.ITN_LPRATE,           "
                q1 &= "MEDDESC.ITN_STRIP,               "
                q1 &= "MEDDESC.ITN_PACK,              "
                q1 &= "MEDDESC.ITC_SALTAX,              "
                q1 &= "MEDDESC.ITN_MRPACK,              "
                q1 &= "MEDDESC.ITN_MRP,  MEDDESC.ITN_ORIGINALMRP,            "
                q1 &= "TAX.TXC_DESC,               "
                q1 &= "TAX.TXN_PURPER,              "
                q1 &= "TAX.TXN_SALPER,              "
                q1 &= "TAX.TXN_MRPPER,            "
                q1 &= "MEDCATEGORY.MCC_STOCKABLE,               "
                q1 &= "MEDCATEGORY.MCC_BATCHRQD,               "
                q1 &= "MEDDESC.ITC_MRPTYPE, "
                q1 &= "ORDERPREP.QUC_SLNO "
                q1 &= " FROM ORDERPREP , meddesc,medcategory,tax,QUOTATIONDETL "
                q1 &= "where orderprep.it_code = meddesc.it_code  "
                q1 &= "and meddesc.mc_code=medcategory.mc_code "
                ' A row qualifies when either its supplier code equals SUCODE or its manufacturer
                ' code equals MFCODE, so a caller may pass a meaningful value for only one of
                ' them.
                q1 = q1 & "AND ((ORDERPREP.SU_CODE = ? AND ORDERPREP.SU_CODE IS NOT NULL) OR (ORDERPREP.MF_CODE = ? AND ORDERPREP.MF_CODE IS NOT NULL)) "
                ' VB's Trim returns an empty string for Nothing. Binding order here is SUCODE,
                ' MFCODE and then STCODE, following the order in which the markers are appended.
                .Parameters.AddWithValue("?", Trim(SUCODE))
                .Parameters.AddWithValue("?", Trim(MFCODE))
                ' The (+) marks Oracle outer joins. Items without a tax row or a matching
                ' quotation line are still returned, with those columns null.
                q1 &= "AND meddesc.TX_CODE=TAX.TX_CODE(+)  "
                q1 = q1 & "AND ORDERPREP.ST_CODE = ?  "
                .Parameters.AddWithValue("?", Trim(STCODE))
                q1 &= "AND INC_POAUTHMARK   = 'Y' "
                q1 &= "and QUOTATIONDETL.QUC_SLNO(+)=ORDERPREP.QUC_SLNO "
                q1 &= "and QUOTATIONDETL.IT_CODE(+)=ORDERPREP.IT_CODE"
                q1 &= " ORDER BY ITC_DESC ASC "

                .CommandText = q1
                Using dataReader As OleDbDataReader = .ExecuteReader
                    indentDatatable.Load(dataReader)
                End Using
                Return indentDatatable
            End With
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores sMailData in Poc_Maildata of the purchase order whose Poc_Slno equals the trimmed
    ''' poSlno. Returns True once the update commits and False after logging on any error.
    ''' </summary>
    Public Function UpdateMailData(ByVal poSlno As String, ByVal sMailData As String) As Boolean
        Dim _localSettings As New AppSettings()
        Dim _sqlConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim Transaction As OleDbTransaction
        Dim q1 As String = ""
        Try
            With _sqlConnection
                .ConnectionString = _localSettings.GetConnectionString()
                .Open()
                With _OleDbCommand
                    .Connection = _sqlConnection
                    Transaction = _sqlConnection.BeginTransaction()
                    .Transaction = Transaction
                    q1 = "Update Pordmast "
                    q1 &= "Set Poc_Maildata = ?"
                    q1 &= "Where Poc_Slno = ? "
                    .CommandText = q1
                    .Parameters.Clear()
                    ' Typed explicitly as LongVarChar, so long mail text is bound as a long
                    ' character value instead of the type AddWithValue would infer. It is added
                    ' first because its marker comes before the Poc_Slno marker.
                    Dim _param2 As New OleDbParameter("?", OleDbType.LongVarChar)
                    _param2.Value = sMailData

                    .Parameters.Add(_param2)
                    ' poSlno must not be Nothing: Trim on Nothing throws, which lands in the Catch
                    ' and returns False.
                    .Parameters.AddWithValue("?", poSlno.Trim())

                    ' The affected-row count is discarded, so a poSlno that matches no order still
                    ' commits and returns True.
                    .ExecuteNonQuery()
                    Transaction.Commit()
                    _sqlConnection.Close()
                    Return True
                End With
            End With
        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            _localSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets Poc_Sendmail to 'Y' for the order with the trimmed poSlno, with the same transaction,
    ''' logging and True/False behaviour as UpdateMailData, including ignoring how many rows
    ''' matched.
    ''' </summary>
    Public Function UpdateSendMailFlag(ByVal poSlno As String) As Boolean
        Dim _localSettings As New AppSettings()
        Dim _sqlConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim Transaction As OleDbTransaction
        Dim q1 As String = ""
        Try
            With _sqlConnection
                .ConnectionString = _localSettings.GetConnectionString()
                .Open()
                With _OleDbCommand
                    .Connection = _sqlConnection
                    Transaction = _sqlConnection.BeginTransaction()
                    .Transaction = Transaction
                    q1 = "Update Pordmast "
                    q1 &= "Set Poc_Sendmail = 'Y'"
                    q1 &= "Where Poc_Slno = ? "
                    .CommandText = q1
                    .Parameters.AddWithValue("?", poSlno.Trim())
                    .ExecuteNonQuery()
                    Transaction.Commit()
                    _sqlConnection.Close()
                    Return True
                End With
            End With
        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            _localSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends one positional parameter per value, in argument order, each converted with
    ''' Convert.ToString. That call turns Nothing into an empty string and formats numbers and dates
    ''' with the current culture. For example, values 5, Nothing and "X" become "5", "" and "X".
    ''' </summary>
    Private Shared Sub AddTextParameters(ByVal command As OleDbCommand, ByVal ParamArray values As Object())
        For Each value As Object In values
            command.Parameters.AddWithValue("?", Convert.ToString(value))
        Next
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into bound parameters and returns the matching markers to place
    ''' inside IN (...). Each item is trimmed, and an item wrapped in single quotes loses them and
    ''' has doubled quotes collapsed to one.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal command As OleDbCommand, ByVal list As String) As String
        Dim placeholders As New List(Of String)
        ' A Nothing or empty list still yields one item, the empty string, so the result is a
        ' single "?" and never an empty IN list.
        For Each item As String In If(list, "").Split(","c)
            Dim value As String = item.Trim()
            ' Example: " 'O''K' " trims to 'O''K', loses its outer quotes and becomes O'K. An item
            ' quoted on one side only is kept as is, and since the split happens first, a comma
            ' inside quotes still splits the item.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            command.Parameters.AddWithValue("?", value)
            placeholders.Add("?")
        Next
        ' Returns, for instance, "?,?,?" for three items; the parameters were already added to the
        ' command in that same order.
        Return String.Join(",", placeholders.ToArray())
    End Function

End Class
