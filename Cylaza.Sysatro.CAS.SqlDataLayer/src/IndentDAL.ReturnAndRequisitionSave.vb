' Saves store returns and requisition edits for an outlet, and exposes the return-number
' generator, through OLE DB using SQL in Oracle syntax (dual, sysdate, NVL, (+) joins).
' InsertReturnRequest numbers a return through database functions, writes one STORERETMAST row,
' then writes one Storeretdetl row per item copied from stock tables, all in one transaction.
' UpdateRequisitionRequest sets the requisition priority, then deletes, updates or inserts
' STRMEDDETL lines item by item, and cancels the master once every item was cancelled. Every
' statement uses positional ? parameters, so each AddWithValue must come in the same order as its
' placeholder in the growing SQL text. Outlet, HoCode and user values come from the current
' HttpContext session, and any exception is logged and turns into a Nothing or False result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Net
Imports System.Globalization
Imports System.Web
Partial Public Class IndentDAL

    ''' <summary>
    ''' InsertReturnRequest is used to insert Return Request from Outlet to Parent Store
    ''' </summary>
    Public Function InsertReturnRequest(ByVal _StoreReturn As StoreNewReturnDto) As StoreNewReturnDto
        Dim _DbCommand As New OleDbCommand
        Dim _DbConnection As New OleDbConnection
        Dim _DbTransaction As OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim _DbSelect As String
        Dim _DbInsert As String
        ' The connection and transaction are opened inside the Try, so a failure while opening
        ' them is logged and ends in a Nothing result like any other error.
        Try
            With _DbCommand
                _DbConnection.ConnectionString = _AppSettings.GetConnectionString
                _DbConnection.Open()
                .Connection = _DbConnection
                ' One transaction covers the master row and every detail row, so a failure on any
                ' item leaves neither the master nor earlier items committed.
                _DbTransaction = _DbConnection.BeginTransaction
                _DbCommand.Transaction = _DbTransaction

                ' The return number comes from the database function GEN_STRET_NO for the trimmed
                ' store code and is written back onto the DTO, so the caller receives it in the
                ' returned object. Parameters are cleared after each scalar call because the same
                ' command object is reused for every statement.
                _DbSelect = "SELECT GEN_STRET_NO(?) from dual"
                _DbCommand.CommandText = _DbSelect
                _DbCommand.Parameters.AddWithValue("?", _StoreReturn.StoreCode.Trim)
                _StoreReturn.SrCode = CStr(_DbCommand.ExecuteScalar())
                _DbCommand.Parameters.Clear()

                ' The serial function takes the current year, spliced into the SQL as a literal.
                ' It also takes the HoCode session value, but only when the hospital is set up as
                ' central; the non-central form binds no parameter.
                If GetHospitalSettings().CentralHospital Then
                    _DbSelect = "SELECT GEN_STRET_SLNO('" + DateTime.Now.Year.ToString + "',?) from dual"
                    _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString)
                Else
                    _DbSelect = "SELECT GEN_STRET_SLNO('" + DateTime.Now.Year.ToString + "') from dual"
                End If
                _DbCommand.CommandText = _DbSelect
                ' StoreRetSlno is set on the DTO before the master insert, which binds it as
                ' Smc_Slno.
                _StoreReturn.StoreRetSlno = CStr(_DbCommand.ExecuteScalar())
                _DbCommand.Parameters.Clear()

                ' The master insert is built in pieces, each text fragment followed by the
                ' parameters for its placeholders, because OLE DB binds ? by position. The
                ' optional Smc_Mhcode column is added here and its value later at the matching
                ' spot, so the column list and the values list stay aligned.
                _DbInsert = "Insert Into STORERETMAST (Ou_Code,Sm_No,Smc_Slno,Smd_Date, "
                _DbInsert = _DbInsert & "Smc_Returby,Smn_Amount,Smc_Cancel,Us_Code,Smc_Finyear, "
                _DbInsert = _DbInsert & " Smc_Mark,Smc_Type,Ouc_Stock,St_Code "
                If GetHospitalSettings().CentralHospital Then
                    _DbInsert = _DbInsert & ",Smc_Mhcode  "
                End If
                _DbInsert = _DbInsert & " ,SMC_RECVDBY,SMC_ENTREMARKS "
                _DbInsert = _DbInsert & "  ) values "
                _DbInsert = _DbInsert & "(?,?,?,sysdate, "
                ' Null session or DTO values are bound as empty strings through If(x, "").
                _DbCommand.Parameters.AddWithValue("?", If(CStr(Web.HttpContext.Current.Session("IndentOutletCode")), ""))
                _DbCommand.Parameters.AddWithValue("?", _StoreReturn.SrCode.Trim)
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.StoreRetSlno, ""))
                _DbInsert = _DbInsert & "?,?,"
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.StoreRetBy, ""))
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.StoreRetAmount, ""))
                ' Smc_Cancel and Smc_Mark are fixed to 'N', Smc_Type to 'S' and Ouc_Stock to 'N'
                ' as literals in the master row, whatever OutStockable the DTO carries.
                _DbInsert = _DbInsert & "'N',?,?,'N',"
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.UserCode, ""))
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.StoreRetFinYear, ""))
                _DbInsert = _DbInsert & "'S','N',?"
                _DbCommand.Parameters.AddWithValue("?", _StoreReturn.StoreCode.Trim)
                ' When the hospital is central, Smc_Mhcode takes HoCode right after St_Code,
                ' matching the column added to the list earlier.
                If GetHospitalSettings().CentralHospital Then
                    _DbInsert = _DbInsert & ",?"
                    _DbCommand.Parameters.AddWithValue("?", If(CStr(Web.HttpContext.Current.Session("HoCode")), ""))
                End If
                _DbInsert = _DbInsert & " ,?,? "
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.ReceivedBy, ""))
                _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.sEntryRemarks, ""))
                _DbInsert = _DbInsert & " )  "
                _DbCommand.CommandText = _DbInsert
                _DbCommand.ExecuteNonQuery()

                ' Each return item becomes one INSERT ... SELECT. The parameter list is cleared at
                ' the top of every pass because the command still holds the previous statement's
                ' values. An empty item list writes only the master row.
                For Each _ReturnItem As StoreNewReturnItem In _StoreReturn.RetStoreItem
                    _DbCommand.Parameters.Clear()
                    _DbInsert = "Insert Into Storeretdetl (Ou_Code,Ouc_Stock,Sm_No,Smc_Slno,Smd_Date,It_Code, "
                    _DbInsert = _DbInsert & "Itc_Docno,Itc_Doctype,Itd_Docdt,Itn_Prate,Itc_Purtype,Itn_Mrp,Itn_Actmrp, "
                    _DbInsert = _DbInsert & "Itc_Mrptype,Itn_Strip,Itn_Pack,Itc_Slno,Mcc_Stockable,Mcc_Batchrqd, "
                    _DbInsert = _DbInsert & "Itc_Batchno,Itd_Expdate,Sdn_Qty,Sdn_Amount,Smc_Cancel,Su_Code,Tx_Code, "
                    _DbInsert = _DbInsert & "Txn_Salper,Smc_Mark,Sic_Slno,Smc_Type,St_Code,Pdn_Barcode,Stc_Itc_Breakable, "
                    _DbInsert = _DbInsert & "Stn_Itn_Breakqty  "
                    If GetHospitalSettings().CentralHospital Then
                        _DbInsert = _DbInsert & " ,Sdc_Mhcode   "
                    End If
                    _DbInsert = _DbInsert & " )  "
                    ' OutStockable picks the source table: 'N' copies batch data from Sismeddetl
                    ' and 'Y' copies it from PHAMEDSTOCK. The literal after the first ? writes the
                    ' same flag into the detail row's Ouc_Stock.
                    If _StoreReturn.OutStockable = "N" Then
                        _DbInsert = _DbInsert & " SELECT ?,'N', "
                        _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("IndentOutletCode").ToString.Trim)
                        _DbInsert = _DbInsert & "?,?,sysdate, "
                        _DbCommand.Parameters.AddWithValue("?", _StoreReturn.SrCode.Trim)
                        _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.StoreRetSlno, ""))
                        _DbInsert = _DbInsert & "?,?,?,"
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Item_Code.Trim)
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_No.Trim)
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_Type.Trim)
                        ' Most detail columns are copied from the matched stock row rather than
                        ' sent by the client. These include document date, purchase rate, batch,
                        ' expiry, tax and barcode. Itn_Mrp is selected twice, filling both Itn_Mrp
                        ' and Itn_Actmrp.
                        _DbInsert = _DbInsert & "Itd_Docdt,Itn_Prate,Sismeddetl.Itc_Purtype,Sismeddetl.Itn_Mrp,Sismeddetl.Itn_Mrp,Sismeddetl.Itc_Mrptype,Sismeddetl.Itn_Strip,Sismeddetl.Itn_Pack,Itc_Slno,Mcc_Stockable,Mcc_Batchrqd,Itc_Batchno,Itd_Expdate,"
                        ' Sdn_Qty is bound as a parameter, while Sdn_Amount is computed here and
                        ' spliced in as a literal. Val reads each string's numeric prefix (0 when
                        ' there is none) and the product is rounded to three places. For example,
                        ' quantity "2" and rate "10.1234" give 20.2468, written as 20.247.
                        ' Invariant culture keeps the decimal separator a period whatever the
                        ' server locale.
                        _DbInsert = _DbInsert & "?," & Math.Round((Val(_ReturnItem.Smc_Qty) * Val(_ReturnItem.Itc_PRate)), 3).ToString(CultureInfo.InvariantCulture) & ",'N',"
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Smc_Qty.Trim)
                        ' Sic_Slno takes the item's issue serial and St_Code the store code; the
                        ' stock row's Itc_Breakable and Itn_Breakqty fill Stc_Itc_Breakable and
                        ' Stn_Itn_Breakqty.
                        _DbInsert = _DbInsert & "Su_Code,Sismeddetl.Tx_Code,Txn_Salper,'N',?,'S',?,Pdn_Barcode,Itc_Breakable,"
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Iss_SlNo.Trim)
                        _DbCommand.Parameters.AddWithValue("?", _StoreReturn.StoreCode.Trim)
                        _DbInsert = _DbInsert & "Itn_Breakqty "
                        If GetHospitalSettings().CentralHospital Then
                            _DbInsert = _DbInsert & ",?  "
                            _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                        End If
                        ' These are inner joins, so a stock row with no matching Meddesc,
                        ' Medcategory or Tax row yields no detail row and the item silently
                        ' inserts nothing.
                        _DbInsert = _DbInsert & "     FROM Sismeddetl,Meddesc,Medcategory,Tax "
                        _DbInsert = _DbInsert & "Where Sismeddetl.It_Code = Meddesc.It_Code "
                        _DbInsert = _DbInsert & "And Meddesc.Mc_Code = Medcategory.Mc_Code "
                        _DbInsert = _DbInsert & "And Tax.Tx_Code = Sismeddetl.Tx_Code "
                        ' The filter pins one stock line by store, outlet, item, document type,
                        ' document number, line serial and issue serial. Trim on each column lets
                        ' padded stored values match. If several rows satisfy the filter, each one
                        ' is inserted.
                        _DbInsert = _DbInsert & "AND Trim(SISMEDDETL.ST_CODE) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _StoreReturn.StoreCode.Trim)
                        _DbInsert = _DbInsert & "And Trim(Sismeddetl.Ou_Code) = ? "
                        _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("IndentOutletCode").ToString.Trim)
                        _DbInsert = _DbInsert & "And Trim(Sismeddetl.It_Code) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Item_Code.Trim)
                        _DbInsert = _DbInsert & "And Trim(Sismeddetl.Itc_Doctype) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_Type.Trim)
                        _DbInsert = _DbInsert & "And Trim(Sismeddetl.Itc_Docno) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_No.Trim)
                        _DbInsert = _DbInsert & "And Trim(Sismeddetl.Itc_Slno) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Itc_SlNo.Trim)
                        _DbInsert = _DbInsert & "And Trim(Sismeddetl.Sic_Slno) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Iss_SlNo.Trim)
                        ' Only lines whose Sic_Cancel is 'N' or null and whose SIC_MARK is 'Y' or
                        ' null qualify; the ORDER BY fixes the order in which rows are selected.
                        _DbInsert = _DbInsert & "And NVL(Sic_Cancel,'N')='N' "
                        _DbInsert = _DbInsert & "And NVL(SIC_MARK,'Y') = 'Y' Order By Sismeddetl.Sid_Date, Sismeddetl.Si_No "
                    ElseIf _StoreReturn.OutStockable = "Y" Then
                        _DbInsert = _DbInsert & " SELECT ?,'Y', "
                        _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("IndentOutletCode").ToString.Trim)
                        _DbInsert = _DbInsert & "?,?,sysdate, "
                        _DbCommand.Parameters.AddWithValue("?", _StoreReturn.SrCode.Trim)
                        _DbCommand.Parameters.AddWithValue("?", If(_StoreReturn.StoreRetSlno, ""))
                        _DbInsert = _DbInsert & "?,?,?,"
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Item_Code.Trim)
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_No.Trim)
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_Type.Trim)
                        _DbInsert = _DbInsert & "Itd_Docdt,Itn_Prate,PHAMEDSTOCK.Itc_Purtype,PHAMEDSTOCK.Itn_Mrp,PHAMEDSTOCK.Itn_Mrp,PHAMEDSTOCK.Itc_Mrptype,PHAMEDSTOCK.Itn_Strip,PHAMEDSTOCK.Itn_Pack,Itc_Slno,Mcc_Stockable,Mcc_Batchrqd,Itc_Batchno,Itd_Expdate,"
                        _DbInsert = _DbInsert & "?," & Math.Round((Val(_ReturnItem.Smc_Qty) * Val(_ReturnItem.Itc_PRate)), 3).ToString(CultureInfo.InvariantCulture) & ",'N',"
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Smc_Qty.Trim)
                        _DbInsert = _DbInsert & "Su_Code,PHAMEDSTOCK.Tx_Code,Txn_Salper,'N',?,'S',?,Pdn_Barcode,Itc_Breakable,"
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Iss_SlNo.Trim)
                        _DbCommand.Parameters.AddWithValue("?", _StoreReturn.StoreCode.Trim)
                        _DbInsert = _DbInsert & "Itn_Breakqty "
                        If GetHospitalSettings().CentralHospital Then
                            _DbInsert = _DbInsert & ",?  "
                            _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString.Trim)
                        End If
                        _DbInsert = _DbInsert & "     FROM PHAMEDSTOCK,Meddesc,Medcategory,Tax "
                        _DbInsert = _DbInsert & "Where PHAMEDSTOCK.It_Code = Meddesc.It_Code "
                        _DbInsert = _DbInsert & "And Meddesc.Mc_Code = Medcategory.Mc_Code "
                        _DbInsert = _DbInsert & "And Tax.Tx_Code = PHAMEDSTOCK.Tx_Code "
                        _DbInsert = _DbInsert & "And Trim(PHAMEDSTOCK.Ou_Code) = ? "
                        _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("IndentOutletCode").ToString.Trim)
                        _DbInsert = _DbInsert & "And Trim(PHAMEDSTOCK.It_Code) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Item_Code.Trim)
                        _DbInsert = _DbInsert & "And Trim(PHAMEDSTOCK.Itc_Doctype) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_Type.Trim)
                        _DbInsert = _DbInsert & "And Trim(PHAMEDSTOCK.Itc_Docno) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.SmcDoc_No.Trim)
                        _DbInsert = _DbInsert & "And Trim(PHAMEDSTOCK.Itc_Slno) = ? "
                        _DbCommand.Parameters.AddWithValue("?", _ReturnItem.Itc_SlNo.Trim)
                    Else
                        ' Any OutStockable other than 'N' or 'Y', null included, throws here. The
                        ' Catch then rolls back the master row already inserted, and the method
                        ' returns Nothing.
                        Throw New Exception(" Error : Dto Argument Stockable has no Value ")
                    End If
                    _DbCommand.CommandText = _DbInsert
                    _DbCommand.ExecuteNonQuery()
                Next

                ' The commit comes only after every item has been inserted. The returned DTO
                ' carries the generated SrCode and StoreRetSlno.
                _DbTransaction.Commit()
                InsertReturnRequest = _StoreReturn
            End With
        Catch ex As Exception
            ' The log text combines the declaring type, method name, exception message and request
            ' URL. It reads HttpContext.Current.Request, so logging depends on a current web
            ' request.
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' _DbTransaction is still Nothing when the failure came before BeginTransaction, such
            ' as a failed Open, and then no rollback is attempted.
            If _DbTransaction IsNot Nothing Then _DbTransaction.Rollback()
            InsertReturnRequest = Nothing
        Finally
            ' Disposal runs on success and on failure alike, after the commit or rollback has
            ' already happened.
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' UpdateRequisitionRequest update to selected req slno
    ''' </summary>
    Public Function UpdateRequisitionRequest(ByVal _storeReqDto As StoreNewRequisitionDto) As Boolean
        Dim _DbCommand As New OleDbCommand
        Dim _DbConnection As New OleDbConnection
        Dim _DbTransaction As OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim _DbInsert As String
        Dim _DbDelete As String
        Dim p As OleDbParameter
        Dim cancelCount As Integer
        Dim centralHospitalStatus As Boolean
        Dim approvalStatus As String
        ' remarkIndex records where the remark parameter must go. The remark is bound after the
        ' other values, yet its placeholder sits mid-statement in both the UPDATE and the INSERT.
        Dim remarkIndex As Integer
        Try
            With _DbCommand
                _DbConnection.ConnectionString = _AppSettings.GetConnectionString
                _DbConnection.Open()
                .Connection = _DbConnection
                _DbTransaction = _DbConnection.BeginTransaction
                _DbCommand.Transaction = _DbTransaction

                ' CentralHospital is read once here and reused for every item.
                centralHospitalStatus = GetHospitalSettings().CentralHospital
                ' The priority update selects the master by slno alone. The slno is embedded as a
                ' literal with each single quote doubled, and the priority is the only bound
                ' parameter.
                _DbInsert = "UPDATE STRMEDMAST SET SRD_PRIORITY=? WHERE SRC_SLNO='" & Replace(_storeReqDto.StoreReqSlno.Trim, "'", "''") & "'"
                _DbCommand.CommandText = _DbInsert
                _DbCommand.Parameters.AddWithValue("?", _storeReqDto.StoreReqPriority.Trim)
                _DbCommand.ExecuteNonQuery()

                ' Each item takes one of three paths. A DbSerialNo of "NIL" means the line has no
                ' saved row, so it is inserted. Otherwise a Src_Cancel of 'C' logs and deletes the
                ' line, and anything else updates it.
                For Each _ReqItem As StoreNewRequisItem In _storeReqDto.ReqStoreItem
                    _DbCommand.Parameters.Clear()
                    If _ReqItem.DbSerialNo.Trim <> "NIL" Then
                        ' Cancelled lines are counted so that, after the loop, the master can be
                        ' cancelled when every line was cancelled.
                        If _ReqItem.Src_Cancel = "C" Then
                            cancelCount = cancelCount + 1
                            ' Before the delete, one APPLOG row records the cancellation. It holds
                            ' module 'IT', action 'M', source 'Internal Indent', the session user
                            ' code, HoCode and user name, and the host name.
                            _DbInsert = " INSERT INTO APPLOG (APC_MODULE, "
                            _DbInsert = _DbInsert & "                    APD_DATE, "
                            _DbInsert = _DbInsert & "                    APC_DOCNO, "
                            _DbInsert = _DbInsert & "                    APC_TYPE, "
                            _DbInsert = _DbInsert & "                    APC_BEFORE, "
                            _DbInsert = _DbInsert & "                    APC_ACTION, "
                            _DbInsert = _DbInsert & "                    APC_AFTER, "
                            _DbInsert = _DbInsert & "                    PT_NO, "
                            _DbInsert = _DbInsert & "                    US_CODE, "
                            _DbInsert = _DbInsert & "                    APC_REASON, "
                            _DbInsert = _DbInsert & "                    APC_MHCODE, "
                            _DbInsert = _DbInsert & "                    APC_MACHINE, "
                            _DbInsert = _DbInsert & "                    APC_OSUSER, "
                            _DbInsert = _DbInsert & "                    APC_MODULEFROM) "
                            _DbInsert = _DbInsert & "     VALUES ('IT', "
                            _DbInsert = _DbInsert & "             SYSDATE, "
                            _DbInsert = _DbInsert & "             '', "
                            _DbInsert = _DbInsert & "             'STOCK REQUISITION CANCEL', "
                            _DbInsert = _DbInsert & "             ?, "
                            ' APC_BEFORE and APC_AFTER both hold item code, line order and serial.
                            ' For example, item ABC, order 3 and serial 12 give "(ABC )( 3) : 12"
                            ' and "( ABC )( 3) : 12".
                            _DbCommand.Parameters.AddWithValue("?", "(" & _ReqItem.Item_Code.Trim & " )( " & _ReqItem.SrItem_Order & ") : " & _ReqItem.DbSerialNo)
                            _DbInsert = _DbInsert & "             'M', "
                            _DbInsert = _DbInsert & "             ?, "
                            _DbCommand.Parameters.AddWithValue("?", "( " & _ReqItem.Item_Code.Trim & " )( " & _ReqItem.SrItem_Order & ") : " & _ReqItem.DbSerialNo)
                            _DbInsert = _DbInsert & "             '', "
                            _DbInsert = _DbInsert & "             ?, "
                            _DbCommand.Parameters.AddWithValue("?", If(CStr(Web.HttpContext.Current.Session("UserCode")), ""))
                            _DbInsert = _DbInsert & "             'STOCK REQUISITION CANCEL', "
                            _DbInsert = _DbInsert & "             ?, "
                            _DbCommand.Parameters.AddWithValue("?", If(CStr(Web.HttpContext.Current.Session("HoCode")), ""))
                            _DbInsert = _DbInsert & "             ?, "
                            ' Dns.GetHostName returns the name of the machine running this code,
                            ' that is the web server, not the user's browser.
                            _DbCommand.Parameters.AddWithValue("?", Dns.GetHostName())
                            _DbInsert = _DbInsert & "             ?, "
                            _DbCommand.Parameters.AddWithValue("?", If(CStr(Web.HttpContext.Current.Session("UserName")), ""))
                            _DbInsert = _DbInsert & "             'Internal Indent')  "
                            _DbCommand.CommandText = _DbInsert
                            _DbCommand.ExecuteNonQuery()
                            _DbCommand.Parameters.Clear()

                            'PROCEED TO DELETE 
                            _DbDelete = "DELETE FROM STRMEDDETL  "
                            ' The line to delete is found by its own DbSerialNo plus SRN_ORDER,
                            ' both embedded as literals with single quotes doubled.
                            _DbDelete = _DbDelete & " WHERE SRC_SLNO='" & Replace(_ReqItem.DbSerialNo, "'", "''") & "'"
                            _DbDelete = _DbDelete & "   AND SRN_ORDER= '" & Replace(_ReqItem.SrItem_Order, "'", "''") & "'"
                            _DbCommand.CommandText = _DbDelete
                            _DbCommand.ExecuteNonQuery()
                            ' Continue For skips the shared remark binding and execute below. The
                            ' delete has already run, and the cleared parameter list has no
                            ' placeholder for a remark.
                            Continue For
                        Else
                            'PROCEED TO UPDATE
                            _DbInsert = "UPDATE STRMEDDETL SET "
                            ' The UPDATE rewrites item, quantity, unit-of-measure type and
                            ' quantity, and remark of an existing line; numeric values are sent as
                            ' strings through CStr.
                            _DbInsert = _DbInsert & " IT_CODE =?,"
                            _DbCommand.Parameters.AddWithValue("?", _ReqItem.Item_Code.Trim)
                            _DbInsert = _DbInsert & " SRN_QTY =?,"
                            _DbCommand.Parameters.AddWithValue("?", CStr(_ReqItem.Srn_Qty))
                            _DbInsert = _DbInsert & " SRC_UOMTYPE =?,"
                            _DbCommand.Parameters.AddWithValue("?", _ReqItem.Uom_Type.Trim)
                            _DbInsert = _DbInsert & " SRN_UOMQTY =?,"
                            _DbCommand.Parameters.AddWithValue("?", CStr(_ReqItem.Uom_Qty))
                            ' Four parameters are bound at this point, so remarkIndex is 4. The
                            ' remark is later inserted as the fifth value, matching SRN_REMARK,
                            ' the fifth ?.
                            remarkIndex = _DbCommand.Parameters.Count
                            _DbInsert = _DbInsert & " SRN_REMARK=?"
                            _DbInsert = _DbInsert & " WHERE SRC_SLNO ='" & Replace(_ReqItem.DbSerialNo, "'", "''") & "'"
                            _DbInsert = _DbInsert & " AND SRN_ORDER = '" & Replace(_ReqItem.SrItem_Order, "'", "''") & "'"
                        End If
                    Else
                        ' A new line's order is one more than the highest SRN_ORDER already stored
                        ' under this requisition slno and code. For example, existing orders 1, 2
                        ' and 3 give "4", which is written back onto the item.
                        _DbInsert = "SELECT max(SRN_ORDER)+1"
                        _DbInsert = _DbInsert & " FROM STRMEDDETL"
                        _DbInsert = _DbInsert & " WHERE SRC_SLNO='" & Replace(_storeReqDto.StoreReqSlno.Trim, "'", "''") & "' "
                        _DbInsert = _DbInsert & " AND SR_NO ='" & Replace(_storeReqDto.SrCode.Trim, "'", "''") & "'"
                        _DbCommand.CommandText = _DbInsert
                        _ReqItem.SrItem_Order = _DbCommand.ExecuteScalar().ToString

                        ' approvalStatus decides SRD_DEPAUTH and SRD_GENAUTH of the new line. It
                        ' stays 'N' unless the requisition goes to a store, shown by 'S' as the
                        ' first character of StoreRqtTo, for a non-blank outlet code.
                        approvalStatus = "N"
                        ' An empty StoreRqtTo makes Substring throw, which ends in the Catch with
                        ' a rollback and a False result.
                        If _storeReqDto.StoreRqtTo.Substring(0, 1).Trim = "S" And Len(Trim(_storeReqDto.outletCode)) > 0 Then
                            ' The outer joins keep the outlet row even when OUTLETSTOREAPPROVAL
                            ' has no entry for this store, and NVL then yields 'N'.
                            _DbInsert = " SELECT NVL(OUTLETSTOREAPPROVAL.OUC_APPROVAL,'N')  APPROVE  "
                            _DbInsert = _DbInsert & " FROM OUTLET,OUTLETSTOREAPPROVAL "
                            _DbInsert = _DbInsert & " WHERE OUTLET.OU_CODE = OUTLETSTOREAPPROVAL.OU_CODE(+) "
                            _DbInsert = _DbInsert & " AND OUTLETSTOREAPPROVAL.ST_CODE(+) ='" & Replace(_storeReqDto.StoreCode.Trim, "'", "''") & "'  "
                            _DbInsert = _DbInsert & " AND OUTLET.OU_CODE='" & Replace(_storeReqDto.outletCode.Trim, "'", "''") & "'  "
                            _DbCommand.CommandText = _DbInsert
                            Dim aa As Object = _DbCommand.ExecuteScalar()
                            ' A DBNull result also falls back to 'N'.
                            approvalStatus = IIf(Not IsDBNull(aa), aa, "N")
                        Else
                            approvalStatus = "N"
                        End If

                        _DbInsert = "INSERT INTO STRMEDDETL "
                        _DbInsert = _DbInsert & "( IT_CODE, SRN_QTY, SRC_SLNO, SR_NO, SRD_DATE,SRN_REMARK,"
                        _DbInsert = _DbInsert & "SRC_CANCEL, SRN_ORDER,SRN_QOH,SRD_DEPAUTH,SRD_GENAUTH,SRN_SALEQTY  "
                        If centralHospitalStatus Then
                            _DbInsert = _DbInsert & ",SDC_MHCODE,SRC_DESTMHCODE"
                        End If
                        _DbInsert = _DbInsert & ",SRC_UOMTYPE,SRN_UOMQTY"
                        _DbInsert = _DbInsert & " ) VALUES "
                        _DbInsert = _DbInsert & " ( ?, "
                        _DbCommand.Parameters.AddWithValue("?", _ReqItem.Item_Code.Trim)
                        _DbInsert = _DbInsert & " ?, "
                        _DbCommand.Parameters.AddWithValue("?", CStr(_ReqItem.Srn_Qty))
                        _DbInsert = _DbInsert & " ?,"
                        _DbCommand.Parameters.AddWithValue("?", _storeReqDto.StoreReqSlno.Trim)
                        _DbInsert = _DbInsert & " ?, "
                        _DbCommand.Parameters.AddWithValue("?", _storeReqDto.SrCode.Trim)
                        ' The request date is spliced in as a literal in the dd/MM/yyyy form with
                        ' a 12-hour clock and AM/PM, formatted under the invariant culture so the
                        ' designator fits the to_date mask beside it.
                        _DbInsert = _DbInsert & " to_date('" & _storeReqDto.ReqDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                        ' As in the update path, four values are bound at this point, so
                        ' remarkIndex is 4 and the remark becomes the fifth value, filling
                        ' SRN_REMARK; SRC_CANCEL is written as NULL.
                        remarkIndex = _DbCommand.Parameters.Count
                        _DbInsert = _DbInsert & "?,"
                        _DbInsert = _DbInsert & "   NULL,"
                        _DbInsert = _DbInsert & " ?,? "
                        _DbCommand.Parameters.AddWithValue("?", _ReqItem.SrItem_Order.Trim)
                        _DbCommand.Parameters.AddWithValue("?", If(_ReqItem.Srn_Qoh, ""))
                        ' The two authorisation columns get literals, so no parameter is added.
                        ' 'B' leaves both NULL, 'D' sets only SRD_GENAUTH to 'Y', 'G' sets only
                        ' SRD_DEPAUTH to 'Y', and 'N' sets both to 'Y'.
                        If approvalStatus = "B" Then
                            _DbInsert = _DbInsert & " ,NULL,NULL"
                        ElseIf approvalStatus = "D" Then
                            _DbInsert = _DbInsert & " ,NULL,'Y'"
                        ElseIf approvalStatus = "G" Then
                            _DbInsert = _DbInsert & " ,'Y',NULL"
                        ElseIf approvalStatus = "N" Then
                            _DbInsert = _DbInsert & " ,'Y','Y'"
                        End If
                        _DbInsert = _DbInsert & ",?"
                        _DbCommand.Parameters.AddWithValue("?", If(_ReqItem.Srn_SaleQty, ""))
                        ' Central setups bind HoCode and the DTO's StoreDestMhcode to SDC_MHCODE
                        ' and SRC_DESTMHCODE, the two columns added to the list under the same
                        ' condition.
                        If centralHospitalStatus Then
                            _DbInsert = _DbInsert & ",?,? "
                            _DbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString)
                            _DbCommand.Parameters.AddWithValue("?", _storeReqDto.StoreDestMhcode.Trim)
                        End If
                        _DbInsert = _DbInsert & ",? "
                        _DbCommand.Parameters.AddWithValue("?", _ReqItem.Uom_Type.Trim)
                        _DbInsert = _DbInsert & ",? "
                        _DbCommand.Parameters.AddWithValue("?", CStr(_ReqItem.Uom_Qty))
                        _DbInsert = _DbInsert & " ) "
                    End If

                    ' The remark is bound here for both the update and insert paths. It is
                    ' inserted at remarkIndex rather than appended, which shifts later parameters
                    ' one place so the remark lines up with its mid-statement placeholder.
                    p = New OleDbParameter("?", OleDbType.VarChar)
                    p.Value = _ReqItem.StoreReqRemarks.Trim.Trim
                    _DbCommand.Parameters.Insert(remarkIndex, p)

                    _DbCommand.CommandText = _DbInsert
                    _DbCommand.ExecuteNonQuery()
                Next

                ' When the number of 'C' items equals the item count, every line was deleted and
                ' the master is marked SRC_CANCEL='Y'. An empty item list also meets this test,
                ' since 0 equals 0.
                If _storeReqDto.ReqStoreItem.Count = cancelCount Then
                    _DbCommand.Parameters.Clear()
                    _DbInsert = "UPDATE STRMEDMAST SET SRC_CANCEL='Y' WHERE SRC_SLNO='" & Replace(_storeReqDto.StoreReqSlno.Trim, "'", "''") & "'"
                    _DbCommand.CommandText = _DbInsert
                    _DbCommand.ExecuteNonQuery()
                End If

                ' True is returned only after the commit; any exception leads to a rollback and
                ' False.
                _DbTransaction.Commit()
                UpdateRequisitionRequest = True
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _DbTransaction IsNot Nothing Then _DbTransaction.Rollback()
            UpdateRequisitionRequest = False
        Finally
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs GEN_STRET_NO for a store code outside any transaction and returns the result as a
    ''' DataTable with the single column SMNO, or Nothing after a logged failure.
    ''' </summary>
    Public Function getStoreReturnNo(ByVal storeCode As String) As DataTable
        Dim _DbCommand As New OleDbCommand
        Dim _DbConnection As New OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim _DbSelect As String = ""
        Dim _DbDataTable As New DataTable
        Try
            With _DbCommand
                _DbConnection.ConnectionString = _AppSettings.GetConnectionString
                _DbConnection.Open()
                .Connection = _DbConnection

                _DbSelect = "SELECT GEN_STRET_NO(?) SMNO from dual "
                _DbCommand.CommandText = _DbSelect
                _DbCommand.Parameters.AddWithValue("?", storeCode.Trim)
                ' DataTable.Load consumes the whole reader, and the Using closes the reader before
                ' the command and connection are disposed in Finally.
                Using _OleDbDataReader As OleDbDataReader = _DbCommand.ExecuteReader()
                    _DbDataTable.Load(_OleDbDataReader)
                End Using
                getStoreReturnNo = _DbDataTable
            End With
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            getStoreReturnNo = Nothing
        Finally
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
End Class
