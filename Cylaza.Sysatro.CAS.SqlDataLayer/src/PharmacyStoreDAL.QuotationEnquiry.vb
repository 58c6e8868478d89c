' Supports quotation enquiries for the pharmacy store: listing a store's suppliers, issuing
' enquiry numbers, saving new or edited enquiries with their item lines, reading them back, and
' cancelling them. SaveQuotationEnquiry and CancelQuotationEnquiry each use a local connection and
' transaction, so header, detail lines and the APPLOG audit row are written together.
' GetQuotationEnquiryNo, GetEnquiryMaster and GetEnquiryDetails use the class-level _sqlCon and
' _OleDbCommand instead. The two query methods limit results to the store and head office held in
' Session StoreCounter and HoCode. An edit calls GetEnquiryDetails to capture the stored item list
' before replacing it, and errors are logged through SaveTextToFile, with Nothing or the string
' "False" returned.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports System.Reflection
Imports System.IO

Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Returns active suppliers (SUC_STATUS 'Y') linked to store StoreCode through SUPPLIERSTORE
    ''' whose SUC_TYPE is 'L' or 'P', where a NULL type counts as 'L'. Names and address lines are
    ''' returned in initcap form but sorted by the stored SUC_NAME.
    ''' </summary>
    Public Function GetAllSupplier(ByVal StoreCode As String) As DataTable
        Dim _dtblSupp As New DataTable
        Dim ObjAppSetting As New AppSettings
        Dim _sqlCommand As New OleDbCommand
        Dim _sqlConn As New OleDbConnection
        Dim _sSQL As String = ""
        Try
            _sqlConn.ConnectionString = ObjAppSetting.GetConnectionString
            _sqlConn.Open()
            _sqlCommand.Connection = _sqlConn
            _sSQL = "   SELECT SUPPLIER.SU_CODE, "
            _sSQL = _sSQL + "         SUPPLIER.SUN_SUPPLY, SUPPLIER.SUC_DELIVERY, "
            _sSQL = _sSQL + "         initcap(SUPPLIER.SUC_NAME) SUC_NAME, "
            _sSQL = _sSQL + "         SUPPLIER.SUC_EMAIL, "
            _sSQL = _sSQL + "         SUPPLIER.SUC_PHONE,SUPPLIER.SUC_CURRENCY,SUPPLIER.SUC_FAX,SUC_MOBILE, "
            _sSQL = _sSQL + "         SUPPLIER.SUC_alias,initcap(SUPPLIER.SUC_ADD1) SUC_ADD1,initcap(SUPPLIER.SUC_ADD2) SUC_ADD2,initcap(SUPPLIER.SUC_ADD3) SUC_ADD3,initcap(SUPPLIER.SUC_ADD4) SUC_ADD4,SUPPLIER.SUC_PERSON,SUPPLIER.SUC_TERMS "
            _sSQL = _sSQL + "    FROM SUPPLIER, SUPPLIERSTORE "
            _sSQL = _sSQL + "   WHERE     SUPPLIER.SU_CODE = SUPPLIERSTORE.SUP_CODE "
            ' StoreCode is inlined with its single quotes doubled, so A'1 becomes 'A''1' and the
            ' literal stays intact.
            _sSQL = _sSQL + "         AND SUPPLIERSTORE.ST_CODE = '" & Replace(StoreCode, "'", "''") & "' "
            _sSQL = _sSQL + "         AND SUPPLIER.SUC_STATUS = 'Y' "
            _sSQL = _sSQL + "         AND NVL (SUC_TYPE, 'L') IN ('L', 'P') "
            _sSQL = _sSQL + " ORDER BY SUPPLIER.SUC_NAME ASC "

            _sqlCommand.CommandText = _sSQL
            Using _concecRead As OleDbDataReader = _sqlCommand.ExecuteReader
                _dtblSupp.Load(_concecRead)
            End Using
            Return _dtblSupp
        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCommand.Dispose()
            _sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function Fn_Getbillnost for a 'QER' document number for head office HoCode
    ''' and store StoreCode, selecting it from dual and returning it as a string.
    ''' SaveQuotationEnquiry makes the same call inside its transaction when it creates an enquiry.
    ''' </summary>
    Public Function GetQuotationEnquiryNo(ByVal StoreCode As String, ByVal HoCode As String) As String
        Dim strSQL As String = ""
        Dim _objcmcode As Object
        Dim _dt As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = " select  Fn_Getbillnost('QER','" & Replace(HoCode, "'", "''") & "','" & Replace(StoreCode, "'", "''") & "') from dual "
            _OleDbCommand.CommandText = strSQL
            _objcmcode = _OleDbCommand.ExecuteScalar()

            Return CStr(_objcmcode)
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves every master in _QEDto.masterlist in one transaction. It returns the serial number of
    ''' the last master handled, an empty string when the list is empty, or "False" after a
    ''' rollback. A master with a blank qec_slno is inserted under new numbers, while one with a
    ''' serial number is logged, updated and has its detail lines deleted. In both cases the full
    ''' _QEDto.itemlist is then inserted as that master's lines.
    ''' </summary>
    Public Function SaveQuotationEnquiry(ByVal _QEDto As QuotationEnquiryDto) As String
        Dim _appSetting As New AppSettings
        Dim _OleDbCommmand As OleDbCommand
        Dim _OleDbTrans As OleDbTransaction
        Dim _oledbSQLconnection As New OleDbConnection
        _OleDbCommmand = New OleDbCommand
        Dim strSql As String = ""
        Dim _qepnumber As String = ""
        Dim _qenumber As String = ""
        _oledbSQLconnection.ConnectionString = _appSetting.GetConnectionString
        _oledbSQLconnection.Open()
        _OleDbCommmand.Connection = _oledbSQLconnection
        ' The transaction begins before Try, so a failed Open or BeginTransaction propagates to
        ' the caller instead of returning "False".
        _OleDbTrans = _oledbSQLconnection.BeginTransaction
        _OleDbCommmand.Transaction = _OleDbTrans
        Dim hdnSlno As Integer = 0
        Try
            Dim _objFinance As New SettingsDAL
            Dim _finyear As String
            ' The financial year is computed once from today's date for all masters and is later
            ' inlined into the SQL without quotes.
            _finyear = _objFinance.GetFinancialYear(DateTime.Now.Date)
            Dim _userName As String = System.Environment.UserName
            If _QEDto.masterlist.Count > 0 Then
                For Each QuotationEnquiryMstDto As QuotationEnquiryMstDto In _QEDto.masterlist
                    If QuotationEnquiryMstDto.qec_slno.Trim.Length = 0 Then
                        ' New enquiry: the serial number comes from fn_quotenquirymast_slno and
                        ' the QE number from Fn_Getbillnost. Both run on this transaction's
                        ' command before the header insert uses them.
                        strSql = " select  fn_quotenquirymast_slno(sysdate,'" & Replace(QuotationEnquiryMstDto.mh_code, "'", "''") & "') from dual "
                        _OleDbCommmand.CommandText = strSql
                        _qenumber = CStr(_OleDbCommmand.ExecuteScalar())


                        strSql = " select  Fn_Getbillnost('QER','" & Replace(QuotationEnquiryMstDto.mh_code, "'", "''") & "','" & Replace(QuotationEnquiryMstDto.st_code, "'", "''") & "') from dual "
                        _OleDbCommmand.CommandText = strSql
                        _qepnumber = CStr(_OleDbCommmand.ExecuteScalar())

                        strSql = "INSERT INTO quotenquirymast(QEC_SLNO , "
                        strSql += "    QE_NO  , "
                        strSql += "    QED_DATE , "
                        strSql += "    ST_CODE  , "
                        strSql += "    SU_CODE , "
                        strSql += "    QEC_REMARKS  , "
                        strSql += "    US_CODE , "
                        strSql += "    QED_EDITDATE , "
                        strSql += "    QEC_CANCEL  , "
                        strSql += "    QEC_FINYEAR , "
                        strSql += "    MH_CODE ) "
                        strSql += "  VALUES ( "
                        strSql += " '" & Replace(_qenumber, "'", "''") & "', "
                        strSql += " '" & Replace(_qepnumber, "'", "''") & "', "
                        strSql += " sysdate, "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.st_code, "'", "''") & "', "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.su_code, "'", "''") & "', "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.qec_remarks, "'", "''") & "', "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.us_code, "'", "''") & "', "
                        strSql += " sysdate, "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.qec_cancel, "'", "''") & "', "
                        strSql += " " & _finyear & ", "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.mh_code, "'", "''") & "') "
                        _OleDbCommmand.CommandText = strSql
                        _OleDbCommmand.ExecuteNonQuery()
                    Else
                        ' Existing enquiry: the caller's serial and QE numbers are reused, so the
                        ' re-inserted detail lines attach to the same header.
                        _qenumber = QuotationEnquiryMstDto.qec_slno.Trim
                        _qepnumber = QuotationEnquiryMstDto.qe_no.Trim

                        ' GetEnquiryDetails runs on the class-level connection, outside this
                        ' transaction, and returns one row per detail line. Its filter must begin
                        ' with AND because it is appended after the session-scoped WHERE clause.
                        Dim _sqlFil As String = "   AND quotenquirymast.QEC_SLNO='" & Replace(QuotationEnquiryMstDto.qec_slno.Trim, "'", "''") & "' "
                        Dim _dtblEnts As DataTable = GetEnquiryDetails(_sqlFil)
                        Dim _dtblHdr As DataTable = _dtblEnts
                        ' GetEnquiryDetails inner-joins the detail lines and MEDDESC, so an
                        ' enquiry without matching lines returns no rows. In that case the header
                        ' fields are read directly on this transaction, with QED_DATE formatted as
                        ' DD/MM/YYYY just as in the joined query.
                        If _dtblEnts.Rows.Count = 0 Then
                            _dtblHdr = New DataTable
                            _OleDbCommmand.CommandText = "SELECT QE_NO, INITCAP(NVL(QEC_REMARKS,'')) QEC_REMARKS, US_CODE, TO_CHAR(QED_DATE,'DD/MM/YYYY') QED_DATE FROM quotenquirymast WHERE QEC_SLNO=?"
                            _OleDbCommmand.Parameters.Clear()
                            _OleDbCommmand.Parameters.AddWithValue("?", QuotationEnquiryMstDto.qec_slno.Trim)
                            Using _hdrRead As OleDbDataReader = _OleDbCommmand.ExecuteReader
                                _dtblHdr.Load(_hdrRead)
                            End Using
                            ' Clearing here leaves no bound value behind for the following
                            ' statements, which have no ? markers.
                            _OleDbCommmand.Parameters.Clear()
                        End If
                        ' Rows(0) requires the header to exist; if neither query found it, this
                        ' line throws and the whole save rolls back.
                        Dim QENmbr As Object = _dtblHdr.Rows(0).Item("QE_NO")
                        Dim QERemarks As Object = _dtblHdr.Rows(0).Item("QEC_REMARKS")
                        Dim CrUser As Object = _dtblHdr.Rows(0).Item("US_CODE")
                        Dim QEdate As Object = _dtblHdr.Rows(0).Item("QED_DATE")

                        Dim _enqItms As String = ""
                        Dim _edtItms As String = ""
                        ' Builds the before-edit list from the stored rows; for example, two lines
                        ' give 'A10 (Qty: 5),B20 (Qty: 2)'. The list is empty when only the header
                        ' was found.
                        For Each _dr As DataRow In _dtblEnts.Rows
                            If _enqItms = "" Then
                                _enqItms = _dr.Item("IT_CODE") & " (Qty: " & _dr.Item("QTY") & ")"
                            Else
                                _enqItms = _enqItms & "," & _dr.Item("IT_CODE") & " (Qty: " & _dr.Item("QTY") & ")"
                            End If
                        Next
                        ' The after-edit list uses the same format but is built from the incoming
                        ' itemlist.
                        For Each _dr As QuotationEnquiryDtlsDto In _QEDto.itemlist
                            If _edtItms = "" Then
                                _edtItms = _dr.it_code & " (Qty: " & _dr.qdn_qty & ")"
                            Else
                                _edtItms = _edtItms & "," & _dr.it_code & " (Qty: " & _dr.qdn_qty & ")"
                            End If
                        Next
                        ' Audit row with action 'M': APC_BEFORE and APC_AFTER hold the two item
                        ' lists, APC_REASON holds the edit reason, US_CODE the editing user and
                        ' CREATED_US_CODE the header's original US_CODE.
                        strSql = " INSERT INTO APPLOG (APC_MODULE, "
                        strSql += "                    APD_DATE, "
                        strSql += "                    APC_DOCNO, "
                        strSql += "                    APD_DOCDATE, "
                        strSql += "                    APC_TYPE, "
                        strSql += "                    APC_BEFORE, "
                        strSql += "                    APC_ACTION, "
                        strSql += "                    APC_AFTER, "
                        strSql += "                    PT_NO, "
                        strSql += "                    US_CODE, "
                        strSql += "                    APC_REASON, "
                        strSql += "                    CREATED_US_CODE, "
                        strSql += "                    apc_mhcode, "
                        strSql += "                    apc_machine, "
                        strSql += "                    apc_osuser, "
                        strSql += "                    apc_modulefrom) "
                        strSql += "     VALUES ('PS', "
                        strSql += "             SYSDATE, "
                        strSql += "             '" & Replace(_qenumber.Trim, "'", "''") & "', "
                        ' QEdate is DD/MM/YYYY text from the query. ParseExact with the invariant
                        ' culture turns it into a date, which is formatted back to dd/MM/yyyy for
                        ' TO_DATE, so text in any other format would throw here.
                        strSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(DateTime.ParseExact(CStr(QEdate), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        strSql += "             'QUOTATION ENQUIRY', "
                        strSql += "             'Item: " & Replace(_enqItms, "'", "''") & "', "
                        strSql += "             'M', "
                        strSql += "             'Item: " & Replace(_edtItms, "'", "''") & "', "
                        strSql += "             '" & Replace(_qepnumber.Trim, "'", "''") & "', "
                        strSql += "             '" & Replace(QuotationEnquiryMstDto.us_code, "'", "''") & "', "
                        strSql += "             '" & Replace(QuotationEnquiryMstDto.editreason, "'", "''") & "', "
                        strSql = strSql & "             '" & CrUser & "', "
                        strSql += "             '" & Replace(QuotationEnquiryMstDto.mh_code.Trim, "'", "''") & "', "
                        strSql += "                 '" & System.Net.Dns.GetHostName() & "',"
                        strSql += "                 '" & _userName.Trim() & "',"
                        strSql += "             'Store Ver. " & _appSetting.GetVersionNumber().ToString & "'"
                        strSql += "               )"
                        _OleDbCommmand.CommandText = strSql
                        _OleDbCommmand.ExecuteNonQuery()


                        ' Remarks, user, cancel flag and financial year are overwritten from the
                        ' DTO, while QE_NO, QED_DATE, ST_CODE and SU_CODE keep their stored
                        ' values.
                        strSql = "UPDATE quotenquirymast SET "
                        strSql += "    QEC_REMARKS = '" & Replace(QuotationEnquiryMstDto.qec_remarks, "'", "''") & "'  , "
                        strSql += "    US_CODE = '" & Replace(QuotationEnquiryMstDto.us_code, "'", "''") & "', "
                        strSql += "    QED_EDITDATE = sysdate , "
                        strSql += "    QEC_CANCEL = '" & Replace(QuotationEnquiryMstDto.qec_cancel, "'", "''") & "'  , "
                        strSql += "    QEC_FINYEAR = " & _finyear & " "

                        strSql += " WHERE  QEC_SLNO='" & Replace(QuotationEnquiryMstDto.qec_slno.Trim, "'", "''") & "'"
                        _OleDbCommmand.CommandText = strSql
                        _OleDbCommmand.ExecuteNonQuery()

                        ' All existing lines are deleted so the loop below can re-insert the whole
                        ' itemlist, numbered from 1. Any line left out of itemlist is therefore
                        ' removed from the enquiry.
                        strSql = "DELETE FROM quotenquirydetl "
                        strSql += " WHERE  QEC_SLNO='" & Replace(QuotationEnquiryMstDto.qec_slno.Trim, "'", "''") & "'"
                        _OleDbCommmand.CommandText = strSql
                        _OleDbCommmand.ExecuteNonQuery()
                    End If

                    ' This loop runs for both new and edited masters, and _slno restarts for each
                    ' master, so three items get QDN_SRNO 1, 2 and 3. Every master receives the
                    ' same itemlist.
                    Dim _slno As Integer = 0
                    For Each QuotationEnquiryDtlsDto As QuotationEnquiryDtlsDto In _QEDto.itemlist
                        _slno = _slno + 1
                        strSql = "INSERT INTO quotenquirydetl(QEC_SLNO , "
                        strSql += "    QE_NO  , "
                        strSql += "    ST_CODE  , "
                        strSql += "    IT_CODE , "
                        strSql += "    QDN_SRNO  , "
                        strSql += "    QDC_PURTYPE , "
                        strSql += "    QDN_QTY , "
                        strSql += "    QDC_CANCEL  )"
                        strSql += "  VALUES ( "
                        strSql += " '" & Replace(_qenumber, "'", "''") & "', "
                        strSql += " '" & Replace(_qepnumber, "'", "''") & "', "
                        strSql += " '" & Replace(QuotationEnquiryMstDto.st_code, "'", "''") & "', "
                        strSql += " '" & Replace(QuotationEnquiryDtlsDto.it_code, "'", "''") & "', "
                        strSql += " " & _slno & ", "
                        strSql += " '" & Replace(QuotationEnquiryDtlsDto.qdc_purtype, "'", "''") & "', "
                        ' Only the quantity is bound as a parameter, so it keeps its own type; the
                        ' other values are inlined with their quotes doubled.
                        strSql += " ?, "
                        strSql += " '" & Replace(QuotationEnquiryDtlsDto.qec_cancel, "'", "''") & "') "
                        _OleDbCommmand.CommandText = strSql
                        _OleDbCommmand.Parameters.Clear()
                        _OleDbCommmand.Parameters.AddWithValue("?", QuotationEnquiryDtlsDto.qdn_qty)
                        _OleDbCommmand.ExecuteNonQuery()
                        _OleDbCommmand.Parameters.Clear()
                    Next
                Next

            End If
            ' The commit covers every header, audit row and detail line written above.
            _OleDbTrans.Commit()
            _oledbSQLconnection.Close()
            Return _qenumber

        Catch ex As Exception
            ' Rollback discards every master processed in this call, including earlier ones that
            ' succeeded, and the caller gets the string "False" instead of an exception.
            _OleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            _OleDbCommmand.Dispose()
            _oledbSQLconnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists enquiry headers with supplier names for the session's StoreCounter and HoCode,
    ''' optionally from enqdate onward and narrowed further by filter. QEC_CANCEL comes back as 'N'
    ''' when it is NULL, and QED_DATE comes back as DD/MM/YYYY text.
    ''' </summary>
    Public Function GetEnquiryMaster(Optional ByVal enqdate As Date = Nothing, Optional ByVal filter As String = "") As DataTable
        Dim strSQL As String = ""
        Dim _dt As New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = "SELECT QEC_SLNO,QE_NO,TO_CHAR(QED_DATE,'DD/MM/YYYY') QED_DATE,"
            strSQL = strSQL + " quotenquirymast.SU_CODE SU_CODE,INITCAP(QEC_REMARKS) QEC_REMARKS,NVL(QEC_CANCEL,'N') QEC_CANCEL, "
            strSQL = strSQL + " INITCAP(SUPPLIER.SUC_NAME) SUC_NAME "
            strSQL = strSQL + " FROM quotenquirymast,SUPPLIER "
            strSQL = strSQL + " WHERE quotenquirymast.SU_CODE=SUPPLIER.SU_CODE "
            ' ToString is called on both session values, so if StoreCounter or HoCode is missing,
            ' the call ends in the catch and returns Nothing.
            strSQL = strSQL + "AND quotenquirymast.ST_CODE = '" + HttpContext.Current.Session("StoreCounter").ToString() + "'"
            strSQL = strSQL + "AND quotenquirymast.MH_CODE = '" + HttpContext.Current.Session("HoCode").ToString() + "'"

            ' An omitted enqdate is Date's default value, whose Ticks is 0, so the date condition
            ' is skipped. A supplied date adds QED_DATE >= that day, passed as dd/mm/yyyy text.
            If Not IsNothing(enqdate) AndAlso enqdate.Ticks > 0 Then
                strSQL = strSQL + " AND QED_DATE >= TO_DATE ('" + enqdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy') "
            End If

            ' filter is appended exactly as written, so it must supply its own leading AND or
            ' ORDER BY.
            If filter.Trim.Length > 0 Then strSQL = strSQL & " " & filter & " "

            _OleDbCommand.CommandText = strSQL
            Using _concec As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_concec)
            End Using

            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per enquiry detail line, joined to its header, supplier and MEDDESC item and
    ''' limited to the session store and head office. The inner joins leave out enquiries whose
    ''' lines, supplier or items have no match.
    ''' </summary>
    Public Function GetEnquiryDetails(Optional ByVal filter As String = "") As DataTable
        Dim strSQL As String = ""
        Dim _dt As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = "SELECT quotenquirymast.QEC_SLNO, "
            strSQL += "  quotenquirymast.QE_NO, "
            strSQL += "  TO_CHAR(QED_DATE,'DD/MM/YYYY') QED_DATE, "
            strSQL += "  quotenquirymast.SU_CODE SU_CODE, "
            strSQL += "  INITCAP(NVL(QEC_REMARKS,'')) QEC_REMARKS, "
            strSQL += "  NVL(quotenquirymast.QEC_CANCEL,'N') QEC_CANCEL, "
            strSQL += "  INITCAP(SUPPLIER.SUC_NAME) SUC_NAME, "
            strSQL += "  MEDDESC.IT_CODE, "
            strSQL += "  MEDDESC.ITC_DESC, "
            strSQL += "  QDN_QTY QTY, "
            strSQL += "  QDC_PURTYPE ITC_PURTYPE, "
            ' DECODE labels the pack type as 'N' No, 'B' Box or 'P' Pack, and any other code gives
            ' NULL because no default is supplied. US_CODE is the header's user, which
            ' SaveQuotationEnquiry writes to CREATED_US_CODE.
            strSQL += "  DECODE(QDC_PURTYPE,'N','No','B','Box','P','Pack') qtyType,quotenquirymast.US_CODE "
            strSQL += "FROM quotenquirymast, "
            strSQL += "  SUPPLIER, "
            strSQL += "  quotenquirydetl, "
            strSQL += "  MEDDESC "
            strSQL += "WHERE quotenquirymast.SU_CODE=SUPPLIER.SU_CODE "
            strSQL += "AND quotenquirymast.QEC_SLNO =quotenquirydetl.QEC_SLNO "
            strSQL += "AND quotenquirydetl.IT_CODE  =MEDDESC.IT_CODE "
            strSQL = strSQL + "AND quotenquirymast.ST_CODE = '" + HttpContext.Current.Session("StoreCounter").ToString() + "'"
            strSQL = strSQL + "AND quotenquirymast.MH_CODE = '" + HttpContext.Current.Session("HoCode").ToString() + "'"

            ' SaveQuotationEnquiry passes a QEC_SLNO condition here to fetch one enquiry's lines.
            If filter.Trim.Length > 0 Then strSQL = strSQL & " " & filter & " "

            _OleDbCommand.CommandText = strSQL
            Using _concec As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_concec)
            End Using

            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks enquiry slno and all its lines as cancelled and logs action 'C' with the reason to
    ''' APPLOG, all in one transaction. A blank slno writes nothing and returns the blank input,
    ''' success returns slno as passed, and failure returns "False".
    ''' </summary>
    Public Function CancelQuotationEnquiry(Optional ByVal slno As String = "", Optional ByVal reason As String = "") As String

        Dim _appSetting As New AppSettings
        Dim _OleDbCommmand As OleDbCommand
        Dim _OleDbTrans As OleDbTransaction
        Dim _oledbSQLconnection As New OleDbConnection
        _OleDbCommmand = New OleDbCommand
        Dim strSql As String = ""

        _oledbSQLconnection.ConnectionString = _appSetting.GetConnectionString
        _oledbSQLconnection.Open()
        _OleDbCommmand.Connection = _oledbSQLconnection
        _OleDbTrans = _oledbSQLconnection.BeginTransaction
        _OleDbCommmand.Transaction = _OleDbTrans

        Try
            If slno.Trim.Length > 0 Then
                strSql = "UPDATE quotenquirymast SET "
                strSql += "    QEC_CANCEL = 'Y'   "
                strSql += " WHERE  QEC_SLNO='" & Replace(slno.Trim, "'", "''") & "'"
                _OleDbCommmand.CommandText = strSql
                _OleDbCommmand.ExecuteNonQuery()

                ' Header and lines use different flag columns, QEC_CANCEL and QDC_CANCEL, but both
                ' are keyed by QEC_SLNO.
                strSql = "UPDATE quotenquirydetl SET "
                strSql += "    QDC_CANCEL = 'Y'   "
                strSql += " WHERE  QEC_SLNO='" & Replace(slno.Trim, "'", "''") & "'"
                _OleDbCommmand.CommandText = strSql
                _OleDbCommmand.ExecuteNonQuery()

                ' The log takes user and head office from Session UserCode and HoCode rather than
                ' from parameters, and a missing session value concatenates as an empty string.
                strSql = " INSERT INTO APPLOG (APC_MODULE, "
                strSql += "                    APD_DATE, "
                strSql += "                    APC_DOCNO, "
                strSql += "                    APC_TYPE, "
                strSql += "                    APC_BEFORE, "
                strSql += "                    APC_ACTION, "
                strSql += "                    APC_AFTER, "
                strSql += "                    US_CODE, "
                strSql += "                    APC_REASON, "
                strSql += "                    APC_MHCODE, "
                strSql += "                    CREATED_US_CODE,APC_MODULEFROM) "
                strSql += "     VALUES ( "
                strSql += "               'PS', "
                strSql += "               SYSDATE, "
                ' APC_DOCNO holds the serial number rather than the QE number, and both APC_BEFORE
                ' and APC_AFTER read 'Cancelling'.
                strSql += "               '" & Replace(slno.Trim, "'", "''") & "' ,"
                strSql += "               'CANCEL QUOTATION ENQUIRY', "
                strSql += "               'Cancelling', "
                strSql += "               'C', "
                strSql += "                'Cancelling', "
                strSql = strSql & "               '" & HttpContext.Current.Session("UserCode") & "',"
                strSql += "               '" & Replace(reason, "'", "''") & "', "
                strSql = strSql & "               '" & HttpContext.Current.Session("HoCode") & "', "
                strSql = strSql & "               '" & HttpContext.Current.Session("UserCode") & "', "
                strSql += "               'Store Ver. " & _appSetting.GetVersionNumber().ToString & "'"
                strSql += "               )"
                _OleDbCommmand.CommandText = strSql
                _OleDbCommmand.ExecuteNonQuery()

            End If

            ' Commit follows the two updates and the log insert; for a blank slno it commits an
            ' empty transaction.
            _OleDbTrans.Commit()
            _oledbSQLconnection.Close()
            Return slno

        Catch ex As Exception
            ' Rollback undoes whichever update already ran before the error is logged.
            _OleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            _OleDbCommmand.Dispose()
            _oledbSQLconnection.Dispose()
        End Try

    End Function

End Class
