' Converts supplier quotations staged in QUOTATIONMASTSUPP/QUOTATIONDETLSUPP into master and
' detail rows of QUOTATIONMAST/QUOTATIONDETL, and lists the converted quotations that have not yet
' been transferred. SaveQuotationConversion runs one transaction in two passes, first by supplier
' codes and then by manufacturer codes. Each pass gives every source quotation its own serial and
' quotation number. It writes one master row, copies its active item lines, and flags the source
' row as transferred. GetPOConversionMastListData reads the QUOTATIONMAST rows with TRANSFER unset
' or 'N' for a head office, one row per quotation.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Supplier Quotation Conversion"

    ''' <summary>
    ''' Takes comma-separated supplier codes and manufacturer codes and returns True once every
    ''' matching untransferred source quotation is copied and committed. It returns False after a
    ''' rollback and a logged error when any step throws, so a failure leaves no partial conversion
    ''' behind.
    ''' </summary>
    Public Function SaveQuotationConversion(ByVal _Suppliers As String, ByVal _Manufs As String) As Boolean
        Dim _ConvSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim _SupDT As New DataTable
        Dim _MeDT As New DataTable
        Dim _MastDT As New DataTable
        Dim _DetlDT As New DataTable
        ' Running numeric quotation number, seeded from GEN_QUOTATIONNO and increased by one for
        ' each converted source quotation.
        Dim _QtnNo As Long
        Dim _TImps As String = ""
        ' Stays Nothing until BeginTransaction succeeds, so the Catch block rolls back only a
        ' transaction that actually started.
        Dim dbTxn As OleDbTransaction = Nothing


        Try
            _sqlCon.ConnectionString = _ConvSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Every statement below runs on this command and this transaction, so all the reads
            ' see the inserts and updates made earlier in the same call.
            dbTxn = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = dbTxn

            ' Head office, store and user codes come from the web session, so this method needs a
            ' live HttpContext with these keys set.
            Dim HoCode As String = Trim(HttpContext.Current.Session("HoCode"))
            Dim StoreCode As String = Trim(HttpContext.Current.Session("StoreCounter"))
            Dim UserCode As String = Trim(HttpContext.Current.Session("UserCode"))

            _OleDbCommand.Parameters.Clear()
            ' Gets the last serial for this year and head office. If the function returns NULL,
            ' the fallback is the head office code, the two-digit year and "000001". OleDb binds
            ' "?" markers by position, not by name, so the four values must be added in this
            ' order.
            _TImps = "SELECT NVL(FB_LAST_QUSLNO(?,?),(?||?||'000001')) FROM DUAL"
            _OleDbCommand.Parameters.AddWithValue("QU_YEAR", CStr(Now.Year))
            _OleDbCommand.Parameters.AddWithValue("HO_CODE", HoCode)
            _OleDbCommand.Parameters.AddWithValue("HO_PREFIX", HoCode)
            _OleDbCommand.Parameters.AddWithValue("YEAR_PART", Right(Now.Year.ToString, 2))
            _OleDbCommand.CommandText = _TImps
            ' Only the last six characters are used as a counter below. For example, a serial
            ' "AB24000123" gives counter 123.
            Dim _Stk = _OleDbCommand.ExecuteScalar
            If IsNothing(_Stk) Then
                Throw New Exception("Unable to create serial")
            End If

            'Slno
            Dim _QtnProNo As Long = Convert.ToInt64(Right(_Stk.ToString, 6))


            _OleDbCommand.Parameters.Clear()
            ' If GEN_QUOTATIONNO returns NULL, the quotation number starts at "000001", which
            ' converts to 1. Any non-numeric result makes Convert.ToInt64 throw, and the Catch
            ' rolls back.
            _TImps = "SELECT NVL(GEN_QUOTATIONNO(?),'000001')  FROM DUAL"
            _OleDbCommand.Parameters.AddWithValue("ST_CODE", StoreCode)
            _OleDbCommand.CommandText = _TImps
            Dim _QtnTemp = _OleDbCommand.ExecuteScalar
            If IsNothing(_QtnTemp) Then
                Throw New Exception("Unable to create Quotation Number")
            End If

            'Taking Quotation Number
            _QtnNo = Convert.ToInt64(_QtnTemp.ToString)

            ' Pass 1 converts quotations selected by supplier code, and pass 2 converts those
            ' selected by manufacturer code. Pass 1 marks its source rows TRANSFER = 'Y' inside
            ' the same transaction, so pass 2 cannot pick up a quotation that pass 1 already
            ' converted.
            For PhIter As Integer = 1 To 2

                '****** Step 1 ******'
                'If Supplier wise -Group the Maufacturer Specific Quotation and insert one Quotation
                'Maufacturerwise - select the Manufacturer and insert Quotation
                _OleDbCommand.Parameters.Clear()
                ' Gets one row per source quotation with net, tax and discount summed over its
                ' detail lines. The GROUP BY includes QUC_SLNO, so two quotations from the same
                ' supplier stay separate rows.
                _TImps = " SELECT QUOTATIONMASTSUPP.SU_CODE, QUOTATIONMASTSUPP.QUC_MFCODE, "
                _TImps += "QUOTATIONMASTSUPP.QU_NO, "
                _TImps += "QUOTATIONDETLSUPP.QUC_SLNO, "
                _TImps += "QUOTATIONMASTSUPP.QUC_MFCODE, "
                _TImps += "SUM (QUOTATIONDETLSUPP.QUN_NETAMT) QUN_NETAMT, "
                _TImps += "SUM (QUOTATIONDETLSUPP.QUN_TAXAMT) QUN_TAXAMT, "
                _TImps += "SUM (QUOTATIONDETLSUPP.QUN_DISAMT) QUN_DISAMT, "
                _TImps += "QUOTATIONMASTSUPP.QUD_EXPIRY "
                _TImps += "FROM QUOTATIONMASTSUPP, QUOTATIONDETLSUPP "
                _TImps += "WHERE QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO "

                If PhIter = 1 Then
                    'Supplier
                    Dim _Codes() As String = _Suppliers.Split(","c)
                    ' Builds one "?" per code and binds each code in the same order. For example,
                    ' "S1,S2" becomes "IN (?,?)". An empty argument still yields one empty-string
                    ' parameter.
                    _TImps &= "AND QUOTATIONMASTSUPP.SU_CODE IN (" & String.Join(",", Enumerable.Repeat("?", _Codes.Length)) & ") "
                    For Each _Code As String In _Codes
                        _OleDbCommand.Parameters.AddWithValue("SU_CODE", _Code)
                    Next
                ElseIf PhIter = 2 Then
                    'Manufacturer
                    Dim _Codes() As String = _Manufs.Split(","c)
                    _TImps &= "AND QUOTATIONMASTSUPP.QUC_MFCODE IN (" & String.Join(",", Enumerable.Repeat("?", _Codes.Length)) & ") "
                    For Each _Code As String In _Codes
                        _OleDbCommand.Parameters.AddWithValue("QUC_MFCODE", _Code)
                    Next
                End If
                ' Skips quotations that were already transferred or cancelled and counts only
                ' detail lines flagged active, with NULL flags treated as 'N'.
                _TImps += "AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                _TImps += "AND (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                _TImps += "AND (NVL (QUOTATIONDETLSUPP.QUC_ACTIVE, 'N')) = 'Y' "
                _TImps += "GROUP BY QUOTATIONMASTSUPP.SU_CODE, "
                _TImps += "QUOTATIONMASTSUPP.QU_NO, "
                _TImps += "QUOTATIONDETLSUPP.QUC_SLNO, "
                _TImps += "QUOTATIONMASTSUPP.QUC_MFCODE, "
                _TImps += "QUOTATIONMASTSUPP.qud_expiry "

                _OleDbCommand.CommandText = _TImps

                ' A fresh table is made on each pass, so rows from the supplier pass never carry
                ' into the manufacturer pass.
                _SupDT = New DataTable

                Using dbR As OleDbDataReader = _OleDbCommand.ExecuteReader
                    _SupDT.Load(dbR)
                End Using
                If _SupDT.Rows.Count > 0 Then
                    For Each row As DataRow In _SupDT.Rows

                        '****** Step 2 ******'
                        Dim pMast As New QtnConvrtMast

                        ' Every converted quotation takes the current serial and number. Both are
                        ' advanced at the end of this loop body, so each source row gets a
                        ' distinct pair.
                        pMast.QUC_SLNO = _Stk.ToString
                        pMast.QU_NO = _QtnTemp.ToString


                        ' Keeps the source quotation's own number as MANUF_QU_NO, which links the
                        ' new master row back to what the supplier sent.
                        pMast.MANUF_QU_NO = row("QU_NO")
                        pMast.QUD_DATE = Now.Date
                        pMast.SU_CODE = IIf(IsDBNull(row("SU_CODE")), "", row("SU_CODE"))
                        pMast.US_CODE = UserCode
                        ' The financial year is worked out from today's date, not from the
                        ' quotation's date.
                        pMast.QUC_FINYEAR = (New SettingsDAL).GetFinancialYear(Now.Date)
                        pMast.QUC_TYPE = "P"
                        pMast.QUC_MHCODE = HoCode
                        pMast.QUC_STCODE = StoreCode
                        pMast.QUN_AMOUNT = row("QUN_NETAMT")
                        pMast.QUN_TAX = row("QUN_TAXAMT")
                        pMast.QUN_DISCOUNT = row("QUN_DISAMT")
                        ' This is assigned without a DBNull check, unlike SU_CODE and QUC_MFCODE,
                        ' so it depends on the source row having an expiry date.
                        pMast.QUD_EXPIRY = row("QUD_EXPIRY")
                        pMast.QUC_MFCODE = IIf(IsDBNull(row("QUC_MFCODE")), "", row("QUC_MFCODE"))


                        '****** Step 3 ******'
                        _OleDbCommand.Parameters.Clear()
                        ' The master insert mixes bound "?" values with SQL text and literals. The
                        ' parameters must be added in exactly the order their markers appear in
                        ' the growing string.
                        _TImps = " INSERT INTO QUOTATIONMAST (QUC_SLNO, "
                        _TImps += "MANUF_QU_NO, "
                        _TImps += "QU_NO, "
                        _TImps += "QUD_DATE, "
                        _TImps += "SU_CODE, "
                        _TImps += "QUC_TYPE, "
                        _TImps += "QUC_DESC, "
                        _TImps += "QUC_CANCEL, "
                        _TImps += "QUD_EXPIRY, "
                        _TImps += "US_CODE, "
                        _TImps += "QUC_FINYEAR, "
                        _TImps += "QUD_EDDATE, "
                        _TImps += "MF_CODE, "
                        _TImps += "QUC_MHCODE, "
                        _TImps += "QUC_STCODE, "
                        _TImps += "QUN_AMOUNT, "
                        _TImps += "QUN_TAX, "
                        _TImps += "QUN_DISCOUNT) "
                        _TImps += "VALUES (?, "
                        _OleDbCommand.Parameters.AddWithValue("QUC_SLNO", Trim(pMast.QUC_SLNO))
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("MANUF_QU_NO", Trim(pMast.MANUF_QU_NO))
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("QU_NO", Trim(pMast.QU_NO))
                        ' The entry date is today's date joined to the current clock time, in
                        ' dd/MM/yyyy format to match the TO_DATE mask.
                        _TImps += "TO_DATE('" & pMast.QUD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                        ' A supplier-wise quotation stores SU_CODE and leaves MF_CODE NULL. A
                        ' manufacturer-wise quotation does the opposite, which is how the list
                        ' query later tells them apart.
                        If PhIter = 1 Then
                            _TImps += "?, "
                            _OleDbCommand.Parameters.AddWithValue("SU_CODE", Trim(pMast.SU_CODE))
                        ElseIf PhIter = 2 Then
                            _TImps += "NULL, "
                        End If
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("QUC_TYPE", Trim(pMast.QUC_TYPE))
                        _TImps += "NULL, "
                        _TImps += "NULL, "
                        ' The expiry keeps the source date but takes the current time of day.
                        _TImps += "TO_DATE('" & pMast.QUD_EXPIRY.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("US_CODE", Trim(pMast.US_CODE))
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("QUC_FINYEAR", Trim(pMast.QUC_FINYEAR))
                        _TImps += "NULL, "
                        If PhIter = 1 Then
                            _TImps += "NULL, "
                        ElseIf PhIter = 2 Then
                            _TImps += "?, "
                            _OleDbCommand.Parameters.AddWithValue("MF_CODE", Trim(pMast.QUC_MFCODE))
                        End If
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("QUC_MHCODE", Trim(pMast.QUC_MHCODE))
                        _TImps += "?, "
                        _OleDbCommand.Parameters.AddWithValue("QUC_STCODE", Trim(pMast.QUC_STCODE))
                        ' The amounts go into the SQL as text rather than as parameters, so their
                        ' string form must be a valid Oracle number.
                        _TImps += "" & Trim(pMast.QUN_AMOUNT) & ", "
                        _TImps += "" & Trim(pMast.QUN_TAX) & ", "
                        _TImps += "" & Trim(pMast.QUN_DISCOUNT) & ") "
                        _OleDbCommand.CommandText = _TImps
                        _OleDbCommand.ExecuteNonQuery()

                        _OleDbCommand.Parameters.Clear()
                        ' Gets the active item lines of this one source quotation. The inner join
                        ' to MEDDESC drops any line whose item code is not in MEDDESC.
                        _TImps = " SELECT MEDDESC.IT_CODE, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_RATE, "
                        _TImps += "QUOTATIONDETLSUPP.TX_CODE, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_QTY, "
                        _TImps += "QUOTATIONDETLSUPP.QUC_SLNO, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_TAXAMT, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_FREEQTY, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_DISAMT, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_DISPER, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_NETAMT, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_MRP, "
                        _TImps += "QUOTATIONDETLSUPP.QUN_NETUNITRATE, "
                        _TImps += "QUC_ITEMSELTYPE "
                        _TImps += "FROM QUOTATIONDETLSUPP, MEDDESC, QUOTATIONMASTSUPP "
                        _TImps += "WHERE     QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE "
                        _TImps += "AND QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO "
                        _TImps += "AND NVL (QUOTATIONDETLSUPP.QUC_ACTIVE, 'N') = 'Y' "

                        ' The supplier or manufacturer filter is added before the QUC_SLNO filter
                        ' because the parameters bind by position.
                        If PhIter = 1 Then
                            _TImps &= "AND QUOTATIONMASTSUPP.SU_CODE = ? "
                            _OleDbCommand.Parameters.AddWithValue("SU_CODE", Trim(pMast.SU_CODE))
                        ElseIf PhIter = 2 Then
                            _TImps &= "AND QUOTATIONMASTSUPP.QUC_MFCODE = ? "
                            _OleDbCommand.Parameters.AddWithValue("QUC_MFCODE", Trim(pMast.QUC_MFCODE))
                        End If

                        _TImps += "AND QUOTATIONDETLSUPP.QUC_SLNO = ? "
                        _OleDbCommand.Parameters.AddWithValue("QUC_SLNO", Trim(row("QUC_SLNO")))

                        _OleDbCommand.CommandText = _TImps

                        ' A new table for each master row, so lines from the previous quotation
                        ' are not inserted again.
                        _DetlDT = New DataTable

                        Using dbR As OleDbDataReader = _OleDbCommand.ExecuteReader
                            _DetlDT.Load(dbR)
                        End Using

                        If _DetlDT.Rows.Count > 0 Then
                            For Each Itrow As DataRow In _DetlDT.Rows
                                Dim pDetl As New QtnConvrtDetail

                                '****** Step 4 ******'
                                pDetl.QUC_SLNO = _Stk.ToString
                                ' Detail lines take the same serial and number as the master row
                                ' inserted just above, which keeps master and detail joined on
                                ' QUC_SLNO.
                                pDetl.QU_NO = _QtnTemp.ToString
                                pDetl.QUD_DATE = Now.Date
                                pDetl.IT_CODE = Itrow("IT_CODE")
                                pDetl.QUN_RATE = Itrow("QUN_RATE")
                                pDetl.TX_CODE = Itrow("TX_CODE")
                                pDetl.QUN_QTY = Itrow("QUN_QTY")
                                pDetl.QUC_ACTIVE = "Y"
                                pDetl.QUC_MHCODE = HoCode
                                ' QUOT_DOCNO keeps the source supplier quotation's serial, which
                                ' links each new line to its origin.
                                pDetl.QUOT_DOCNO = Itrow("QUC_SLNO")
                                ' Missing tax, discount, net, unit rate, free quantity and MRP
                                ' become 0, and a missing item selection type becomes an empty
                                ' string, so none of them can be NULL in the built SQL.
                                pDetl.QUN_TAXAMT = IIf(IsDBNull(Itrow("QUN_TAXAMT")), 0, Itrow("QUN_TAXAMT"))
                                pDetl.QUN_DISPER = IIf(IsDBNull(Itrow("QUN_DISPER")), 0, Itrow("QUN_DISPER"))
                                pDetl.QUN_DISAMT = IIf(IsDBNull(Itrow("QUN_DISAMT")), 0, Itrow("QUN_DISAMT"))
                                pDetl.QUN_NETAMT = IIf(IsDBNull(Itrow("QUN_NETAMT")), 0, Itrow("QUN_NETAMT"))
                                pDetl.QUN_NETUNITRATE = IIf(IsDBNull(Itrow("QUN_NETUNITRATE")), 0, Itrow("QUN_NETUNITRATE"))
                                pDetl.QUN_FREEQTY = IIf(IsDBNull(Itrow("QUN_FREEQTY")), 0, Itrow("QUN_FREEQTY"))
                                pDetl.QUN_MRP = IIf(IsDBNull(Itrow("QUN_MRP")), 0, Itrow("QUN_MRP"))
                                pDetl.QUC_ITEMSELTYPE = IIf(IsDBNull(Itrow("QUC_ITEMSELTYPE")), "", Itrow("QUC_ITEMSELTYPE"))


                                '****** Step 5 ******'
                                _OleDbCommand.Parameters.Clear()
                                ' Sets QUC_CANCEL to NULL and QUC_ACTIVE to 'Y' and leaves the
                                ' four approval-level user columns and the remarks NULL.
                                _TImps = " INSERT INTO QUOTATIONDETL (QUC_SLNO, "
                                _TImps += "QU_NO, "
                                _TImps += "QUD_DATE, "
                                _TImps += "IT_CODE, "
                                _TImps += "QUN_RATE, "
                                _TImps += "QUN_DISPER, "
                                _TImps += "QUN_DISAMT, "
                                _TImps += "QUN_NETAMT, "
                                _TImps += "QUN_TAXAMT, "
                                _TImps += "QUN_NETUNITRATE, "
                                _TImps += "TX_CODE, "
                                _TImps += "QUC_CANCEL, "
                                _TImps += "QUN_QTY, "
                                _TImps += "QUN_FREEQTY, "
                                _TImps += "QUC_ACTIVE, "
                                _TImps += "US_CODE_LV1, "
                                _TImps += "US_CODE_LV2, "
                                _TImps += "US_CODE_LV3, "
                                _TImps += "US_CODE_LV4, "
                                _TImps += "QUC_REMARKS, "
                                _TImps += "QUN_MRP, "
                                _TImps += "QUOT_DOCNO, "
                                _TImps += "QUC_MHCODE, "
                                _TImps += "QUC_ITEMSELTYPE) "
                                _TImps += "VALUES (?, "
                                _OleDbCommand.Parameters.AddWithValue("QUC_SLNO", Trim(pDetl.QUC_SLNO))
                                _TImps += "?, "
                                _OleDbCommand.Parameters.AddWithValue("QU_NO", Trim(pDetl.QU_NO))
                                _TImps += "TO_DATE('" & pDetl.QUD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                                _TImps += "?, "
                                _OleDbCommand.Parameters.AddWithValue("IT_CODE", Trim(pDetl.IT_CODE))
                                ' As in the master insert, numeric values go in as text while the
                                ' codes stay bound, and the parameter order follows the markers:
                                ' QUC_SLNO, QU_NO, IT_CODE, TX_CODE, QUOT_DOCNO, QUC_MHCODE,
                                ' QUC_ITEMSELTYPE.
                                _TImps += "" & Trim(pDetl.QUN_RATE) & ", "
                                _TImps += "" & Trim(pDetl.QUN_DISPER) & ", "
                                _TImps += "" & Trim(pDetl.QUN_DISAMT) & ", "
                                _TImps += "" & Trim(pDetl.QUN_NETAMT) & ", "
                                _TImps += "" & Trim(pDetl.QUN_TAXAMT) & ", "
                                _TImps += "" & Trim(pDetl.QUN_NETUNITRATE) & ", "
                                _TImps += "?, "
                                _OleDbCommand.Parameters.AddWithValue("TX_CODE", Trim(pDetl.TX_CODE))
                                _TImps += "NULL, "
                                _TImps += "" & Trim(pDetl.QUN_QTY) & ", "
                                _TImps += "" & Trim(pDetl.QUN_FREEQTY) & ", "
                                _TImps += "'Y', "
                                _TImps += "NULL, "
                                _TImps += "NULL, "
                                _TImps += "NULL, "
                                _TImps += "NULL, "
                                _TImps += "NULL, "
                                _TImps += "" & Trim(pDetl.QUN_MRP) & ", "
                                _TImps += "?, "
                                _OleDbCommand.Parameters.AddWithValue("QUOT_DOCNO", Trim(pDetl.QUOT_DOCNO))
                                _TImps += "?, "
                                _OleDbCommand.Parameters.AddWithValue("QUC_MHCODE", Trim(pDetl.QUC_MHCODE))
                                _TImps += "?) "
                                _OleDbCommand.Parameters.AddWithValue("QUC_ITEMSELTYPE", Trim(pDetl.QUC_ITEMSELTYPE))
                                _OleDbCommand.CommandText = _TImps
                                _OleDbCommand.ExecuteNonQuery()
                            Next
                        End If

                        '*********** 20100117 ***********
                        _OleDbCommand.Parameters.Clear()
                        ' Flags the source quotation as transferred, so later runs and pass 2 of
                        ' this run skip it. The flag is set even when it had no lines to copy.
                        _TImps = "UPDATE QUOTATIONMASTSUPP SET TRANSFER = 'Y' WHERE QUC_SLNO = ?"
                        _OleDbCommand.Parameters.AddWithValue("QUC_SLNO", Trim(row("QUC_SLNO")))
                        _OleDbCommand.CommandText = _TImps
                        _OleDbCommand.ExecuteNonQuery()

                        ' Advances both counters. The serial is rebuilt from its first four
                        ' characters plus the counter padded to six digits. For example,
                        ' "AB24000123" becomes "AB24000124".
                        _QtnProNo += 1
                        _QtnNo += 1
                        _Stk = Trim(Left(_Stk.ToString, 4)) & Right("000000" & Trim(_QtnProNo.ToString), 6)
                        _QtnTemp = _QtnNo
                    Next
                End If
            Next

            ' The commit happens only after both passes finish. An exception anywhere before this
            ' point sends control to the rollback.
            dbTxn.Commit()
            _sqlCon.Close()

            Return True

        Catch ex As Exception
            ' Rolls back every insert and update from both passes, then logs the method name,
            ' message and request URL before reporting failure.
            If dbTxn IsNot Nothing Then dbTxn.Rollback()
            _ConvSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per QUOTATIONMAST quotation with TRANSFER unset or 'N' for the given head
    ''' office. It adds supplier and manufacturer names, a PO validity date for the store, an
    ''' unchecked MARK column and an empty POD_EDD. On error it returns Nothing.
    ''' </summary>
    Public Function GetPOConversionMastListData(ByVal MHCODE As String, ByVal Store As String, Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim _TImps As String = ""
        Dim _DT As New DataTable
        Try
            ' Uses the connection, command and settings objects held by the class rather than
            ' local ones, and disposes them in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' MARK is fixed at 'N' and POD_EDD is a typed NULL date. Supplier name, delivery and
            ' manufacturer description come from correlated subqueries, so a missing code gives
            ' NULL rather than dropping the row.
            _TImps = " SELECT 'N' MARK,  QUOTATIONMAST.QU_NO,       "
            _TImps += "QUOTATIONMAST.SU_CODE,     "
            _TImps += "(SELECT SUPPLIER.SUC_NAME  FROM SUPPLIER  WHERE SUPPLIER.SU_CODE =QUOTATIONMAST.SU_CODE) SUC_NAME,   "
            _TImps += "(SELECT SUPPLIER.SUC_DELIVERY  FROM SUPPLIER  WHERE SUPPLIER.SU_CODE =QUOTATIONMAST.SU_CODE) SUC_DELIVERY,   "
            _TImps += "(QUOTATIONMAST.QUN_AMOUNT) AMT,QUOTATIONMAST.TRANSFER, "
            _TImps += "QUOTATIONMAST.QUC_SLNO    ,QUOTATIONMAST.MF_CODE, "
            _TImps += "(SELECT MEDMANUF.MFC_DESC FROM MEDMANUF  WHERE MEDMANUF.MF_CODE=QUOTATIONMAST.MF_CODE) MFC_DESC,  "
            ' The valid-until date is today plus the store's PSN_POVALIDITYDAYS, with NULL days
            ' taken as 0. This "?" comes first in the text, so ST_CODE has to be bound before
            ' QUC_MHCODE.
            _TImps += "QUOTATIONMAST.QUN_TAX,(SELECT  SYSDATE+NVL(PSN_POVALIDITYDAYS,0) FROM PSTPARAM WHERE ST_CODE = ?) POD_VALIDUPTO, cast(null as date)POD_EDD "
            _OleDbCommand.Parameters.AddWithValue("ST_CODE", Trim(Store))
            _TImps += "FROM  MEDDESC,TAX,QUOTATIONMAST, QUOTATIONDETL "
            _TImps += "WHERE QUOTATIONMAST.QUC_SLNO = QUOTATIONDETL.QUC_SLNO  "
            _TImps += "AND     MEDDESC.IT_CODE=QUOTATIONDETL.IT_CODE  "
            ' DECODE matches NULL to NULL, so a line with no tax code falls back to the item's tax
            ' code. Only quotations with at least one line whose tax code exists in TAX are
            ' returned.
            _TImps += "AND     DECODE(QUOTATIONDETL.TX_CODE,NULL,MEDDESC.TX_CODE ,QUOTATIONDETL.TX_CODE) = TAX.TX_CODE  "
            _TImps += "AND     NVL(QUOTATIONMAST.TRANSFER,'N')='N' and  QUOTATIONMAST.QUC_MHCODE=? "
            _OleDbCommand.Parameters.AddWithValue("QUC_MHCODE", Trim(MHCODE))
            ' Grouping on the quotation's own columns folds its many detail lines into one row.
            ' The detail joins only serve as existence filters.
            _TImps += "GROUP BY 'N',QUOTATIONMAST.SU_CODE ,QUOTATIONMAST.TRANSFER, "
            _TImps += "QUOTATIONMAST.QUC_SLNO, QUOTATIONMAST.MF_CODE, QUOTATIONMAST.QUN_AMOUNT, QUOTATIONMAST.QU_NO, "
            _TImps += "QUOTATIONMAST.QUN_DISCOUNT,QUOTATIONMAST.QUN_TAX "
            ' NULLS FIRST on SU_CODE lists manufacturer-wise quotations, which have no supplier,
            ' before the supplier-wise ones. Within each group the largest amounts come first.
            _TImps += "order by QUOTATIONMAST.SU_CODE NULLS FIRST, QUOTATIONMAST.MF_CODE NULLS FIRST, QUOTATIONMAST.QUN_AMOUNT desc "
            _OleDbCommand.CommandText = _TImps
            Using _dbReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DT.Load(_dbReader)
            End Using
            Return _DT
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure, so they must check for it
            ' before use.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region


End Class
