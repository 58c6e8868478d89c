' Reads and writes store requisitions: one header row in STRMEDMAST and its item lines in
' STRMEDDETL, linked by SRC_SLNO, using OleDb with Oracle SQL (nvl, to_char, to_date, (+) outer
' joins, dual). Each method opens its own connection from AppSettings.GetConnectionString and
' disposes the command and connection in Finally, so no state is shared between calls. Parameters
' are positional ? markers, so they bind in the order they are added, not by name. Failures are
' logged and swallowed: readers return Nothing, and writers return False after rolling back their
' transaction.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Public Class StoreRequisitionDAL



    ''' <summary>
    ''' Returns the next SR_NO for the current financial year as the highest existing SR_NO plus
    ''' one, formatted to six digits. If the year has rows up to '000041', to_number gives 41, plus
    ''' one gives 42, and to_char(42,'000000') yields ' 000042'; Oracle keeps a leading position for
    ''' the sign, so a blank comes first. With no rows for the year, nvl supplies '000000', so the
    ''' result is ' 000001'. Returns Nothing on any error.
    ''' </summary>
    Public Function GetNewStoreRequisitionNo() As String
        Dim _dtSlno As New DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim _DAL As New SettingsDAL
        Dim _slno As String

        Try
            Dim SQL As String = ""
            Dim Conn As SettingsDAL = New SettingsDAL()
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co
            ' The year filter is the only parameter; SettingsDAL.GetFinancialYear maps today's
            ' date to a year, and a Nothing result is replaced so AddWithValue is never given a
            ' null.
            SQL = "select to_char ( to_number ( nvl ( max ( sr_no ) , '000000' ) ) + 1 , '000000' ) from STRMEDMAST" _
                & " where src_finyear =?"
            cmd.Parameters.AddWithValue("@finyear", If(_DAL.GetFinancialYear(Date.Now.Date), ""))
            cmd.CommandText = SQL

            ' ExecuteScalar returns the first column of the single aggregate row; the assignment
            ' converts that Object to a String implicitly.
            _slno = cmd.ExecuteScalar
            Return _slno
        Catch ex As Exception
            ' The logged text holds the class and method names, found by reflection, the exception
            ' message and the raw URL of the current web request; the exception is not rethrown.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts rows in sismedmast for one outlet that are neither cancelled nor marked, and returns
    ''' the count as text such as "3". Returns Nothing if the query fails.
    ''' </summary>
    Public Function PendingStoreReqestMaster(outlet As String) As String
        Dim _AppSettings As New AppSettings
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()

        Dim _count As String
        Dim SQL As String = ""
        Dim _dt = New DataTable
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co

            ' nvl makes a null sic_cancel count as 'N', so rows that were never flagged are
            ' included; sic_mark has no nvl, so a row with a null sic_mark is not counted.
            SQL = "  select count (*) from sismedmast" _
             & " where ou_code =?" _
              & " and nvl ( sic_cancel , 'N' ) ='N'" _
             & " and sic_mark ='N'"
            cmd.Parameters.AddWithValue("@outlet", If(outlet, ""))

            cmd.CommandText = SQL

            ' count(*) always returns exactly one row, so ExecuteScalar is never null here and
            ' ToString is safe to call.
            _count = cmd.ExecuteScalar.ToString


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)

            Return Nothing
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
        Return _count
    End Function
    ''' <summary>
    ''' Loads every intentauth row for the requisition's serial number and returns False if any row
    ''' has IAC_STATUS 'Y'. Otherwise it returns True, including when there are no rows at all. An
    ''' error also returns False, so a failed lookup looks the same as a marked row.
    ''' </summary>
    Function CheckForIntentAuthentication(_storereqDto As StoreRequisitionDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()

        Dim SQL As String = ""
        Dim _dt = New DataTable
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co

            SQL = "select *  from  intentauth where  src_slno=?"
            ' A null StoreReqSlno is sent as an empty value rather than raising; the query then
            ' matches no rows and the method returns True.
            cmd.Parameters.AddWithValue("@slno", If(_storereqDto.StoreReqSlno, ""))
            cmd.CommandText = SQL
            Using oledbreader As OleDbDataReader = cmd.ExecuteReader
                _dt.Load(oledbreader)
            End Using
            ' The filter runs in memory on the loaded DataTable, not in SQL; the column name must
            ' match the name the reader returned for intentauth's status column.
            If (_dt.Select("IAC_STATUS = 'Y'").Count > 0) Then
                ' there is one or more rows satisfying the condition
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)

            Return False
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
       
    End Function
    ''' <summary>
    ''' Lists open requisition headers, newest serial first, with outlet, store and pharmacy names
    ''' added through outer joins. A missing lookup row therefore gives a null name and does not
    ''' drop the header. RowSlno numbers the rows 1, 2, 3 in the same descending order. Without a
    ''' DTO, every open header is returned.
    ''' </summary>
    Public Function GetStoreRequestsList(Optional _storeReqDto As StoreRequisitionDto = Nothing) As DataTable
        Dim _AppSettings As New AppSettings
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()

        Dim SQL As String = ""
        Dim _dt = New DataTable
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co

            SQL = "SELECT"
            SQL = SQL & " ROW_NUMBER() OVER(ORDER BY  STRMEDMAST.SRC_SLNO DESC) as RowSlno,"
            SQL = SQL & " STRMEDMAST.OU_CODE OutletCode,"
            SQL = SQL & " Outlet.ouc_desc OutletName, "
            SQL = SQL & " STRMEDMAST.SRC_TYPE ReqType,"
            SQL = SQL & " STRMEDMAST.SRC_REQUEST ReqUser, "
            SQL = SQL & " STRMEDMAST.SRC_REQTO ReqTo,"
            SQL = SQL & " STRMEDMAST.ST_CODE StoreCode,"
            SQL = SQL & " PSTPARAM.PSC_DESC StoreDesc,"
            SQL = SQL & " STRMEDMAST.SRC_PHACODE PharmCode,"
            SQL = SQL & " PHARMACY.PHC_NAME PharmDesc,"
            SQL = SQL & " STRMEDMAST.SR_NO SrNo,"
            ' The request date is returned as text in dd/MM/yyyy form, not as a date value, so
            ' callers get a fixed layout whatever their culture.
            SQL = SQL & " to_char(SRD_DATE,'dd/MM/yyyy') ReqDate,"
            SQL = SQL & " STRMEDMAST.SRC_SLNO StoreReqSlno,"
            SQL = SQL & " STRMEDMAST.US_CODE UserCode,"
            SQL = SQL & " nvl(STRMEDMAST.SRC_CANCEL,'N') ReqCancel, "
            SQL = SQL & " STRMEDMAST.SRC_FINYEAR FinYear,"
            SQL = SQL & " STRMEDMAST.SRD_PRIORITY ReqPriprity"
            SQL = SQL & " FROM STRMEDMAST, Outlet, PSTPARAM, PHARMACY"
            SQL = SQL & " WHERE STRMEDMAST.OU_CODE=Outlet.ou_code(+)"
            SQL = SQL & " AND STRMEDMAST.ST_CODE=PSTPARAM.ST_CODE(+)"
            SQL = SQL & " AND STRMEDMAST.SRC_PHACODE= PHARMACY.PH_CODE(+)"
            If _storeReqDto IsNot Nothing Then
            ' Each filter is added only when its trimmed value is non-empty, and its ? is appended
            ' at the same time as its parameter, so the SQL and parameter order always agree:
            ' outlet, then year, then serial. All three DTO properties must be non-null here,
            ' because Trim on Nothing throws, which ends in the catch and a Nothing result.
            If _storeReqDto.outletCode.Trim.Length > 0 Then
                SQL = SQL & " AND STRMEDMAST.OU_CODE=? "
                cmd.Parameters.AddWithValue("@outlet", _storeReqDto.outletCode.Trim)
            End If

            If _storeReqDto.StoreReqFinYear.Trim.Length > 0 Then
                SQL = SQL & " AND STRMEDMAST.src_finyear=?"
                cmd.Parameters.AddWithValue("@finyear", _storeReqDto.StoreReqFinYear.Trim)
            End If
            If _storeReqDto.StoreReqSlno.Trim.Length > 0 Then
                SQL = SQL & " AND STRMEDMAST.SRC_SLNO=?"
                cmd.Parameters.AddWithValue("@slno", _storeReqDto.StoreReqSlno.Trim)
            End If
            End If
            ' Cancelled ('C') and closed headers are always excluded; a null flag counts as 'N'.
            ' These conditions add no parameters, so they cannot shift the positional binding of
            ' the optional filters above.
            SQL = SQL & " AND nvl(STRMEDMAST.SRC_CANCEL,'N')='N'"
            SQL = SQL & " AND nvl(STRMEDMAST.SRC_CLOSE,'N')='N'"
            SQL = SQL & " ORDER BY STRMEDMAST.SRC_SLNO DESC"
            cmd.CommandText = SQL
            Using oledbreader As OleDbDataReader = cmd.ExecuteReader
                _dt.Load(oledbreader)
            End Using
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function

    Public Function GetRequestedItemList(_storeReqDto As StoreRequisitionDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()

        Dim SQL As String = ""
        Dim _dt = New DataTable
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co

            SQL = "SELECT"
            SQL = SQL & " ROW_NUMBER() OVER(ORDER BY  STRMEDDETL.IT_CODE) as RowSlno,"
            SQL = SQL & " ROW_NUMBER() OVER(ORDER BY  STRMEDDETL.IT_CODE) as IndexSlno,"
            SQL = SQL & " STRMEDDETL.IT_CODE ItemCode, "
            SQL = SQL & " MEDDESC.ITC_DESC MedDesc,"
            SQL = SQL & " STRMEDDETL.SRN_QTY ItemQty,"
            SQL = SQL & " STRMEDDETL.SRN_SUPQTY SupQty,"
            SQL = SQL & " STRMEDDETL.SRC_SLNO SrcSlno,"
            SQL = SQL & " STRMEDDETL.SR_NO SrNo,"
            SQL = SQL & " STRMEDDETL.SRD_DATE ReqDate,"
            SQL = SQL & " nvl(STRMEDDETL.SRC_CANCEL,'N') SrcCancel,"
            SQL = SQL & " STRMEDDETL.SRN_ORDER OrderNo,"
            SQL = SQL & " 0 ReorderLevel,"
            SQL = SQL & " 0 ReorderQty"
            SQL = SQL & " FROM STRMEDDETL,MEDDESC"
            SQL = SQL & " WHERE nvl(STRMEDDETL.SRC_CANCEL,'N')='N'"
            SQL = SQL & " AND STRMEDDETL.SRC_SLNO=?"
            ' The only placeholder is the serial number; StoreReqSlno must be non-null, because
            ' Trim on Nothing would send the call to the catch and return Nothing.
            cmd.Parameters.AddWithValue("@slno", _storeReqDto.StoreReqSlno.Trim)
            SQL = SQL & " AND STRMEDDETL.SRN_SUPQTY=0"
            SQL = SQL & " AND MEDDESC.IT_CODE=STRMEDDETL.IT_CODE(+)"

            cmd.CommandText = SQL
            Using oledbreader As OleDbDataReader = cmd.ExecuteReader
                _dt.Load(oledbreader)
            End Using
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates a requisition in one transaction: it gets a new serial from GEN_STOREREQ, inserts
    ''' the header, then inserts one detail row per item. It returns True only after the commit, and
    ''' False after a rollback. The new serial is written back to _StoreReq.StoreReqSlno before the
    ''' inserts, so the DTO keeps it even when a later step fails and the rows are rolled back.
    ''' </summary>
    Function InsertRequisitionRequest(_StoreReq As StoreRequisitionDto) As Boolean
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim _AppSettings As New AppSettings
        Dim SQL As String
        Dim oledbTrans As OleDbTransaction
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co
            oledbTrans = co.BeginTransaction
            cmd.Transaction = oledbTrans
            'insert into master
            SQL = "SELECT GEN_STOREREQ('" & Date.Now.Year.ToString & "') from dual"
            cmd.CommandText = SQL
            ' The generated serial is reused below as the header's SRC_SLNO and as every detail
            ' row's SRC_SLNO, which links the two tables.
            _StoreReq.StoreReqSlno = cmd.ExecuteScalar
            SQL = "INSERT INTO STRMEDMAST"
            SQL = SQL & " ( OU_CODE, SRC_TYPE, SRC_REQUEST, SRC_REQTO, ST_CODE, "
            SQL = SQL & " SRC_PHACODE, SR_NO, SRD_DATE, SRC_SLNO, US_CODE, "
            SQL = SQL & " SRC_CANCEL, SRC_FINYEAR, SRD_PRIORITY ) VALUES "
            SQL = SQL & " ( ?,"
            cmd.Parameters.AddWithValue("@outlet", _StoreReq.outletCode.Trim)
            SQL = SQL & " ?,"
            cmd.Parameters.AddWithValue("@type", _StoreReq.StoreRqsType.Trim)
            SQL = SQL & "  ?,"
            cmd.Parameters.AddWithValue("@reqby", _StoreReq.StoreRqtBy.Trim)
            SQL = SQL & " ?,"
            cmd.Parameters.AddWithValue("@reqto", _StoreReq.StoreRqtTo.Trim)
            SQL = SQL & "?,"
            cmd.Parameters.AddWithValue("@store", _StoreReq.StoreCode.Trim)
            SQL = SQL & "  ?,"
            cmd.Parameters.AddWithValue("@pharm", _StoreReq.PharmCode.Trim)
            SQL = SQL & " ?,"
            cmd.Parameters.AddWithValue("@srno", _StoreReq.SrCode.Trim)
            ' The date is sent as invariant-culture dd/MM/yyyy text and parsed by to_date, so the
            ' stored date does not depend on the web server's regional settings.
            SQL = SQL + " to_date(?,' dd/MM/yyyy ') ,"
            cmd.Parameters.AddWithValue("@reqdate", _StoreReq.ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            SQL = SQL & " ?,"
            cmd.Parameters.AddWithValue("@slno", If(_StoreReq.StoreReqSlno, ""))
            SQL = SQL & " ?,"
            cmd.Parameters.AddWithValue("@user", If(_StoreReq.UserCode, ""))
            ' SRC_CANCEL is stored as NULL, which the readers' nvl(...,'N') treats as not
            ' cancelled.
            SQL = SQL & " NULL,"
            SQL = SQL & " ?,"
            cmd.Parameters.AddWithValue("@finyear", If(_StoreReq.StoreReqFinYear, ""))
            SQL = SQL & " ? )"
            cmd.Parameters.AddWithValue("@priority", If(_StoreReq.StoreReqPriority, ""))
            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()

            'insert into detl
            For Each itm In _StoreReq.ReqStoreItem
                ' The same command is reused for every row, so the previous row's parameters must
                ' be cleared; otherwise they would bind first and fill this row's placeholders.
                ' Each detail row repeats the header's serial, SR_NO and date, and takes its
                ' SRN_ORDER from the item.
                cmd.Parameters.Clear()
                SQL = "INSERT INTO STRMEDDETL "
                SQL = SQL & "( IT_CODE, SRN_QTY, SRC_SLNO, SR_NO, SRD_DATE,"
                SQL = SQL & "SRC_CANCEL, SRN_ORDER) VALUES "
                SQL = SQL & " ( ?, "
                cmd.Parameters.AddWithValue("@item", itm.Item_Code.Trim)
                SQL = SQL & " ?, "
                ' The quantity is converted to text with CStr and sent as a string, and the
                ' database converts it to a number.
                cmd.Parameters.AddWithValue("@qty", If(CStr(itm.Srn_Qty), ""))
                SQL = SQL & " ?,"
                cmd.Parameters.AddWithValue("@slno", _StoreReq.StoreReqSlno.Trim)
                SQL = SQL & " ?, "
                cmd.Parameters.AddWithValue("@srno", _StoreReq.SrCode.Trim)
                SQL = SQL + " to_date(?,'dd/MM/yyyy'),"
                cmd.Parameters.AddWithValue("@reqdate", _StoreReq.ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                SQL = SQL & "   NULL,"
                SQL = SQL & " ?) "
                cmd.Parameters.AddWithValue("@order", itm.SrItem_Order.Trim)
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
            Next


            ' The commit comes only after the header and every item row have succeeded, so a
            ' failing item leaves no partial requisition.
            oledbTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                            & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                           & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            ' oledbTrans is still Nothing if the connection failed to open before
            ' BeginTransaction, hence the check before Rollback.
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' In one transaction, updates the header's priority and then each item. An item whose
    ''' DbSerialNo is "NIL" is new and is inserted with the next free order number. An existing item
    ''' is either marked cancelled or has its item code and quantity overwritten. Existing lines are
    ''' found by DbSerialNo as SRC_SLNO together with SrItem_Order.
    ''' </summary>
    Public Function UpdateRequisitionRequest(_storeReqDto As StoreRequisitionDto) As Boolean
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim _AppSettings As New AppSettings
        Dim SQL As String
        Dim oledbTrans As OleDbTransaction
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co
            oledbTrans = co.BeginTransaction
            cmd.Transaction = oledbTrans

            'update master
            SQL = "UPDATE STRMEDMAST SET SRD_PRIORITY=? WHERE SRC_SLNO=?"
            cmd.Parameters.AddWithValue("@priority", _storeReqDto.StoreReqPriority.Trim)
            cmd.Parameters.AddWithValue("@slno", _storeReqDto.StoreReqSlno.Trim)
            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()

            'update detl

            For Each itm In _storeReqDto.ReqStoreItem
                cmd.Parameters.Clear()
                ' "NIL" is compared after Trim and is case-sensitive; any other value, including
                ' an empty one, is treated as the serial of an existing line.
                If itm.DbSerialNo.Trim = "NIL" Then
                    SQL = "SELECT max(SRN_ORDER)+1"
                    SQL += " FROM STRMEDDETL"
                    SQL = SQL & " WHERE SRC_SLNO=? "
                    cmd.Parameters.AddWithValue("@slno", _storeReqDto.StoreReqSlno.Trim)
                    SQL = SQL & " AND SR_NO =?"
                    cmd.Parameters.AddWithValue("@srno", _storeReqDto.SrCode.Trim)
                    cmd.CommandText = SQL
                    ' The computed order is stored back on the item, so the caller's DTO holds the
                    ' new line's SRN_ORDER after the call.
                    itm.SrItem_Order = cmd.ExecuteScalar.ToString
                    ' The two SELECT parameters must be removed before the INSERT's five
                    ' parameters are bound.
                    cmd.Parameters.Clear()
                    SQL = "INSERT INTO STRMEDDETL "
                    SQL = SQL & "( IT_CODE, SRN_QTY, SRC_SLNO, SR_NO, SRD_DATE,"
                    SQL = SQL & "SRC_CANCEL, SRN_ORDER) VALUES "
                    SQL = SQL & " ( ?, "
                    cmd.Parameters.AddWithValue("@item", itm.Item_Code.Trim)
                    SQL = SQL & " ?, "
                    cmd.Parameters.AddWithValue("@qty", If(CStr(itm.Srn_Qty), ""))
                    SQL = SQL & " ?,"
                    cmd.Parameters.AddWithValue("@slno", _storeReqDto.StoreReqSlno.Trim)
                    SQL = SQL & " ?, "
                    cmd.Parameters.AddWithValue("@srno", _storeReqDto.SrCode.Trim)
                    SQL = SQL + " to_date(?,'dd/MM/yyyy'),"
                    cmd.Parameters.AddWithValue("@reqdate", _storeReqDto.ReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    SQL = SQL & "   NULL,"
                    SQL = SQL & " ?) "
                    cmd.Parameters.AddWithValue("@order", itm.SrItem_Order.Trim)
                Else
                    ' Cancellation is chosen only when Src_Cancel is exactly "C", untrimmed and
                    ' case-sensitive; anything else takes the update branch.
                    If itm.Src_Cancel = "C" Then
                        SQL = "UPDATE STRMEDDETL SET "
                        SQL = SQL & " SRC_CANCEL ='C'"
                        SQL = SQL & " WHERE SRC_SLNO =?"
                        ' Existing lines are matched on the item's own DbSerialNo, untrimmed,
                        ' rather than on the header's StoreReqSlno.
                        cmd.Parameters.AddWithValue("@slno", itm.DbSerialNo)
                        SQL = SQL & " AND SRN_ORDER = ?"
                        cmd.Parameters.AddWithValue("@order", If(itm.SrItem_Order, ""))
                    Else
                        SQL = "UPDATE STRMEDDETL SET "
                        SQL = SQL & " IT_CODE =?,"
                        cmd.Parameters.AddWithValue("@item", itm.Item_Code.Trim)
                        SQL = SQL & " SRN_QTY =?"
                        cmd.Parameters.AddWithValue("@qty", If(CStr(itm.Srn_Qty), ""))
                        SQL = SQL & " WHERE SRC_SLNO =?"
                        cmd.Parameters.AddWithValue("@slno", itm.DbSerialNo)
                        SQL = SQL & " AND SRN_ORDER = ?"
                        cmd.Parameters.AddWithValue("@order", If(itm.SrItem_Order, ""))
                    End If
                End If
                ' Whichever branch built SQL, it runs here with the parameters that branch bound;
                ' every branch starts from the Clear at the top of the loop.
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
            Next


            'commit
            oledbTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
               & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks only the header as cancelled ('C'); its STRMEDDETL lines keep their own SRC_CANCEL
    ''' values. GetStoreRequestsList then leaves the requisition out, because its
    ''' nvl(SRC_CANCEL,'N') is no longer 'N'. Returns True after the commit, and False after a
    ''' rollback.
    ''' </summary>
    Function CancelRequisitionRequset(_storeReqDto As StoreRequisitionDto) As Boolean
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim _AppSettings As New AppSettings
        Dim SQL As String
        Dim oledbTrans As OleDbTransaction
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co
            oledbTrans = co.BeginTransaction
            cmd.Transaction = oledbTrans

            'cancel master
            SQL = "UPDATE STRMEDMAST SET SRC_CANCEL='C' WHERE SRC_SLNO=?"
            cmd.Parameters.AddWithValue("@slno", _storeReqDto.StoreReqSlno.Trim)

            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()


            'commit
            oledbTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active medicines (ITC_STATUS 'Y') whose quantity on hand in PHAMEDDETL is at or below
    ''' the minimum level there, with their pack, rate and level details, sorted by description. The
    ''' outlet and store codes are fixed in the SQL, and the joins to PHAMEDDETL and PSTMEDDETL are
    ''' inner joins. An item therefore appears only if it has a row in both tables.
    ''' </summary>
    Public Function GetlistForReOrder() As DataTable
        Dim _AppSettings As New AppSettings
        Dim co As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()

        Dim SQL As String = ""
        Dim _dt = New DataTable
        Try
            co.ConnectionString = _AppSettings.GetConnectionString()
            co.Open()
            cmd.Connection = co

            SQL = "SELECT MEDDESC.ITC_DESC, "
            SQL = SQL & "  MEDDESC.IT_CODE,"
            SQL = SQL & "MEDDESC.ITC_ALIAS,"
            SQL = SQL & "MEDDESC.MF_CODE,"
            SQL = SQL & "MEDDESC.MG_CODE,"
            SQL = SQL & "MEDDESC.MC_CODE,"
            SQL = SQL & " MEDDESC.GE_CODE,"
            SQL = SQL & "MEDDESC.UN_CODE,"
            SQL = SQL & "MEDDESC.ITN_PACK,"
            SQL = SQL & "MEDDESC.TX_CODE,"
            SQL = SQL & "MEDDESC.ITN_STRIP,"
            SQL = SQL & "MEDDESC.ITN_LPRATE,"
            SQL = SQL & "PHAMEDDETL.ITN_REMINLVL,"
            SQL = SQL & "PHAMEDDETL.ITN_REMEDLVL,"
            SQL = SQL & "PHAMEDDETL.ITN_REMAXLVL,"
            SQL = SQL & "PHAMEDDETL.ITN_REORDERQTY,"
            ' ITN_QOH is selected from both PHAMEDDETL and PSTMEDDETL under the same column name,
            ' so the two quantities cannot be told apart by name in the result.
            SQL = SQL & "PHAMEDDETL.ITN_QOH, PSTMEDDETL.ITN_QOH"
            SQL = SQL & " FROM MEDDESC,"
            SQL = SQL & "PHAMEDDETL, PSTMEDDETL"
            SQL = SQL & " WHERE PHAMEDDETL.IT_CODE = MEDDESC.IT_CODE  and "
            SQL = SQL & " PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE  and  "
            ' The comparison is inclusive: with a minimum level of 10, a quantity of 10 is listed
            ' and a quantity of 11 is not.
            SQL = SQL & " PHAMEDDETL.ITN_QOH <= PHAMEDDETL.ITN_REMINLVL  and  "
            SQL = SQL & " PHAMEDDETL.OU_CODE = 'C002'   AND MEDDESC.ITC_STATUS = 'Y'"
            SQL = SQL & " AND pstmeddetl.st_code = 'R001'"
            SQL = SQL & " ORDER BY MEDDESC.ITC_DESC ASC   "
            cmd.CommandText = SQL
            Using oledbreader As OleDbDataReader = cmd.ExecuteReader
                _dt.Load(oledbreader)
            End Using
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                            & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            cmd.Dispose()
            co.Dispose()
        End Try
    End Function
End Class
