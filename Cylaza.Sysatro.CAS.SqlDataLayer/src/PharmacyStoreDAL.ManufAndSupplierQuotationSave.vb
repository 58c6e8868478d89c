' Saves a supplier- or manufacturer-type quotation inside one OleDb transaction: a master row in
' QUOTATIONMASTSUPP and its detail lines in QUOTATIONDETLSUPP. An empty QUC_SLNO means a new
' quotation, so the serial, quotation number and financial year are fetched and a master row is
' inserted. Any other QUC_SLNO loads the stored and the new supplier or manufacturer names, writes
' them as before/after text to APPLOG, and then updates the master. Every detail line is then
' inserted, updated or deleted according to its SAVED and REMOVED flags, and new lines are
' numbered after the highest existing ITC_SLNO. AddQuotationValue binds the positional ? values,
' and GetQuotationNoSupplierAndManufType supplies the quotation number on its own connection.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

    '//__________________________QUOTATION OF MANUFTYPE AND SUPPLIER TYPE ______________________________________

    Public Function SaveMnufAndSupplierQuotation(ByVal DtoMain As Core.QuotationSupplierAndManufTypeMasterDTO) As Core.QuotationSupplierAndManufTypeMasterDTO


        ' Returns the same DTO with QUC_SLNO, QU_NO and QUC_FINYEAR filled in for a new quotation
        ' and ITC_SLNO set on newly inserted lines, or Nothing after any exception, in which case
        ' the transaction is rolled back.
        Dim _appSetting As AppSettings = New AppSettings()
        ' One command object is reused for every statement below, so each step replaces its
        ' CommandText and clears the parameters left by the previous step.
        Dim _sqlCon As OleDbConnection = New OleDbConnection()
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand()

        Dim QUC_SLNO As Integer = 0
        Dim sqlStr As String = ""
        ' Declared outside the Try so the Catch block can roll back.
        Dim trans As OleDb.OleDbTransaction
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' All later statements run in this transaction, so the master row, the log row and
            ' every detail change commit together at the end or not at all.
            trans = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = trans

            ' A QUC_SLNO that is empty or only whitespace selects the new-quotation path. Any
            ' other value is treated as the key of an existing master row.
            If DtoMain.QUC_SLNO.Trim().Length <= 0 Then

                Dim _SettingsDAL As SettingsDAL = New SettingsDAL()
                ' The database function FB_LAST_SUPPQUSLNO is called with the current four-digit
                ' year from the client clock (invariant culture, so the digits do not depend on
                ' thread culture) and the trimmed QUC_MHCODE. Its scalar result becomes QUC_SLNO,
                ' the key that the detail rows below are written under.
                sqlStr = " select FB_LAST_SUPPQUSLNO(" & Date.Now.Date.ToString("yyyy", Globalization.CultureInfo.InvariantCulture) & ",'" & DtoMain.QUC_MHCODE.Trim().Replace("'", "''") & "') from dual  "
                _OleDbCommand.CommandText = sqlStr
                DtoMain.QUC_SLNO = CStr(_OleDbCommand.ExecuteScalar())

                ' GetQuotationNoSupplierAndManufType opens its own connection, so this number is
                ' generated apart from the transaction opened above.
                DtoMain.QU_NO = GetQuotationNoSupplierAndManufType(DtoMain.QUC_STCODE.Trim)
                ' The financial year is derived from today's date through SettingsDAL and stored
                ' with the new master row.
                DtoMain.QUC_FINYEAR = _SettingsDAL.GetFinancialYear(Date.Now.Date)

                sqlStr = " INSERT INTO QUOTATIONMASTSUPP (QUD_DATE, "
                sqlStr &= "                                 SU_CODE, "
                sqlStr &= "                                 QUC_MFCODE, "
                sqlStr &= "                                 QUD_EXPIRY, "
                sqlStr &= "                                 QUC_DESC, "
                sqlStr &= "                                 QUC_CANCEL, "
                sqlStr &= "                                 QUC_SLNO, "
                sqlStr &= "                                 QU_NO, "
                sqlStr &= "                                 US_CODE, "
                sqlStr &= "                                 QUC_FINYEAR, "
                sqlStr &= "                                 QUC_MHCODE, "
                sqlStr &= "                                 QUC_STCODE, "
                sqlStr &= "                                 QUN_AMOUNT, "
                sqlStr &= "                                 QUN_TAX, "
                sqlStr &= "                                 QUN_DISCOUNT) "
                ' trunc(sysdate) stores the database server's date with the time cut off. The
                ' DTO's QUD_DATE is not used when inserting.
                sqlStr &= "     VALUES (trunc(sysdate), "
                sqlStr &= "             '" & DtoMain.SU_CODE.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.QUC_MFCODE.Trim.Replace("'", "''") & "', "
                ' The date string is written and parsed with the same 'dd/MM/yyyy' mask, so both
                ' masks must change together or day and month are read differently.
                sqlStr &= "             to_date('" & (New ClassDbFunctions()).GetDateString(DtoMain.QUD_EXPIRY, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                ' OleDb binds ? placeholders by position. The five parameters added below must
                ' stay in the order QUC_DESC, QUC_CANCEL, QUN_AMOUNT, QUN_TAX, QUN_DISCOUNT to
                ' match the placeholders in this statement.
                sqlStr &= "            ?, "

                sqlStr &= "             ?, "
                sqlStr &= "             '" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.QU_NO.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.US_CODE.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.QUC_FINYEAR.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.QUC_MHCODE.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.QUC_STCODE.Trim.Replace("'", "''") & "', "
                sqlStr &= "             ?, "
                sqlStr &= "             ?, "
                sqlStr &= "             ?) "
                _OleDbCommand.CommandText = sqlStr
                _OleDbCommand.Parameters.Clear()
                ' The free-text description is bound as a VarChar parameter instead of being
                ' concatenated, so quotes in it need no doubling.
                Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                param1.Value = DtoMain.QUC_DESC
                _OleDbCommand.Parameters.Add(param1)
                ' Flag and amount values are passed as strings through CStr, and the database
                ' converts them to the column types.
                AddQuotationValue(_OleDbCommand, CStr(DtoMain.QUC_CANCEL))
                AddQuotationValue(_OleDbCommand, CStr(DtoMain.QUN_AMOUNT))
                AddQuotationValue(_OleDbCommand, CStr(DtoMain.QUN_TAX))
                AddQuotationValue(_OleDbCommand, CStr(DtoMain.QUN_DISCOUNT))
                _OleDbCommand.ExecuteNonQuery()

            Else


                ' supplierName and manfName describe the values being saved, while supName and
                ' mName describe the row as currently stored. Together they form the after and
                ' before text of the APPLOG entry.
                Dim supplierName As String = ""
                Dim supName As String = ""
                Dim suCode As String = ""
                Dim manfName As String = ""
                Dim mfCode As String = ""
                Dim mName As String = ""

                ' A non-empty SU_CODE in the DTO marks the new version as a supplier quotation, so
                ' its supplier name is read. Otherwise the Else block reads the manufacturer
                ' description for QUC_MFCODE.
                If DtoMain.SU_CODE.Trim.Length > 0 Then
                    sqlStr = "SELECT SUC_NAME FROM SUPPLIER WHERE SU_CODE ='" & DtoMain.SU_CODE.Trim.Replace("'", "''") & "' "
                    _OleDbCommand.CommandText = sqlStr
                    ' IIf substitutes an empty string when the name column is DBNull.
                    supplierName = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                    ' Reads the supplier code currently stored for this serial, which is the value
                    ' before the UPDATE further down.
                    sqlStr = "select QUOTATIONMASTSUPP.su_code from QUOTATIONMASTSUPP where QUOTATIONMASTSUPP.QUC_SLNO='" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "'"
                    _OleDbCommand.CommandText = sqlStr
                    suCode = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                    ' If the stored row has a supplier code, the before text uses the supplier
                    ' name. Otherwise the stored QUC_MFCODE is resolved to its MEDMANUF
                    ' description.
                    If IsDBNull(suCode) = False And suCode.Trim.Length > 0 Then
                        sqlStr = "SELECT SUC_NAME FROM SUPPLIER WHERE SU_CODE ='" & suCode.Trim.Replace("'", "''") & "' "
                        _OleDbCommand.CommandText = sqlStr
                        supName = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")
                    Else
                        sqlStr = "select QUOTATIONMASTSUPP.QUC_MFCODE from QUOTATIONMASTSUPP where QUOTATIONMASTSUPP.QUC_SLNO='" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "'"
                        _OleDbCommand.CommandText = sqlStr
                        mfCode = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                        sqlStr = "select MEDMANUF.MFC_DESC from medmanuf where MEDMANUF.MF_CODE='" & mfCode.Trim.Replace("'", "''") & "' "
                        _OleDbCommand.CommandText = sqlStr
                        mName = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                    End If

                Else
                    ' No supplier code in the DTO means a manufacturer quotation, so the new
                    ' manufacturer description is looked up. supplierName stays empty, which makes
                    ' the after text use the (M) form.
                    sqlStr = "select MEDMANUF.MFC_DESC from medmanuf where MEDMANUF.MF_CODE='" & DtoMain.QUC_MFCODE.Trim.Replace("'", "''") & "' "
                    _OleDbCommand.CommandText = sqlStr
                    manfName = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                    ' This lookup of the stored state is the same as in the supplier branch above.
                    sqlStr = "select QUOTATIONMASTSUPP.su_code from QUOTATIONMASTSUPP where QUOTATIONMASTSUPP.QUC_SLNO='" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "'"
                    _OleDbCommand.CommandText = sqlStr
                    suCode = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")


                    If IsDBNull(suCode) = False And suCode.Trim.Length > 0 Then
                        sqlStr = "SELECT SUC_NAME FROM SUPPLIER WHERE SU_CODE ='" & suCode.Trim.Replace("'", "''") & "' "
                        _OleDbCommand.CommandText = sqlStr
                        supName = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")
                    Else
                        sqlStr = "select QUOTATIONMASTSUPP.QUC_MFCODE from QUOTATIONMASTSUPP where QUOTATIONMASTSUPP.QUC_SLNO='" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "'"
                        _OleDbCommand.CommandText = sqlStr
                        mfCode = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                        sqlStr = "select MEDMANUF.MFC_DESC from medmanuf where MEDMANUF.MF_CODE='" & mfCode.Trim.Replace("'", "''") & "' "
                        _OleDbCommand.CommandText = sqlStr
                        mName = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")

                    End If
                End If


                ' Holds the operating-system user name of the running process and is written to
                ' apc_osuser.
                Dim ipAdd As String = System.Environment.UserName

                ' The log row is inserted before the master UPDATE and in the same transaction, so
                ' it persists only if the update and all detail changes commit.
                sqlStr = " INSERT INTO APPLOG (APC_MODULE, "
                sqlStr &= "                    APD_DATE, "
                sqlStr &= "                    APC_DOCNO, "
                sqlStr &= "                    APD_DOCDATE, "
                sqlStr &= "                    APC_TYPE, "
                sqlStr &= "                    APC_BEFORE, "
                sqlStr &= "                    APC_ACTION, "
                sqlStr &= "                    APC_AFTER, "
                sqlStr &= "                    PT_NO, "
                sqlStr &= "                    US_CODE, "
                sqlStr &= "                    APC_REASON, "
                sqlStr &= "                    CREATED_US_CODE, "
                sqlStr &= "                    apc_mhcode, "
                sqlStr &= "                    apc_machine, "
                sqlStr &= "                    apc_osuser, "
                sqlStr &= "                    apc_modulefrom) "
                sqlStr &= "     VALUES ('PS', "
                sqlStr &= "             SYSDATE, "
                sqlStr &= "             '" & DtoMain.QU_NO.Trim.Replace("'", "''") & "', "
                ' The DTO's QUD_DATE is recorded as the document date, using the same dd/MM/yyyy
                ' format and mask pair as the expiry date.
                sqlStr &= "            to_date('" & (New ClassDbFunctions()).GetDateString(DtoMain.QUD_DATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sqlStr &= "             'QUOTATION M AND F', "
                ' APC_BEFORE holds the stored name in the form "TEMPORARY  ( name )(S) " when the
                ' stored row had a supplier. Otherwise it holds the manufacturer description with
                ' (M).
                If supName.Trim.Length > 0 Then
                    sqlStr &= "             '" & "TEMPORARY  ( " & supName.Trim.Replace("'", "''") & " )(S) ', "
                Else
                    sqlStr &= "             '" & "TEMPORARY  ( " & mName.Trim.Replace("'", "''") & " )(M) ', "
                End If
                sqlStr &= "'M', "
                ' APC_AFTER uses the same layout for the new values. A non-empty supplierName
                ' gives the (S) form, and any other case uses manfName with (M).
                If supplierName.Trim.Length > 0 Then
                    sqlStr &= "'" & "TEMPORARY  ( " & supplierName.Trim.Replace("'", "''") & " )(S)', "
                Else
                    sqlStr &= "'" & "TEMPORARY  ( " & manfName.Trim.Replace("'", "''") & " )(M)', "
                End If
                ' The quotation number is written to PT_NO as well as to APC_DOCNO.
                sqlStr &= "             '" & DtoMain.QU_NO.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.US_CODE.Trim.Replace("'", "''") & "', "
                ' This is the statement's only placeholder, and it is bound to EditReason below.
                sqlStr &= "             ?, "

                sqlStr &= "             '" & DtoMain.US_CODE.Trim.Replace("'", "''") & "', "
                sqlStr &= "             '" & DtoMain.QUC_MHCODE.Trim.Replace("'", "''") & "', "
                ' The host name of the machine running this code is recorded as apc_machine.
                sqlStr &= "                 '" & System.Net.Dns.GetHostName & "',"
                sqlStr &= "             '" & ipAdd.Replace("'", "''") & "', "
                ' apc_modulefrom is the text "Store Ver. " followed by the version number from
                ' AppSettings.
                sqlStr &= "             '" & "Store Ver. " & _appSetting.GetVersionNumber().ToString & "'"
                sqlStr &= "               )"
                _OleDbCommand.CommandText = sqlStr
                _OleDbCommand.Parameters.Clear()
                Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                param1.Value = DtoMain.EditReason
                _OleDbCommand.Parameters.Add(param1)
                _OleDbCommand.ExecuteNonQuery()


                ' Both SU_CODE and QUC_MFCODE are written from the DTO, so changing a quotation
                ' between supplier and manufacturer type replaces both columns. QU_NO, QUC_FINYEAR
                ' and QUC_CANCEL are left unchanged.
                sqlStr = " UPDATE QUOTATIONMASTSUPP "
                sqlStr &= "   SET SU_CODE = '" & DtoMain.SU_CODE.Trim.Replace("'", "''") & "', QUC_MFCODE='" & DtoMain.QUC_MFCODE.Trim.Replace("'", "''") & "',"
                sqlStr &= "       QUC_DESC = ?, "
                sqlStr &= "       QUD_EXPIRY =  to_date('" & (New ClassDbFunctions()).GetDateString(DtoMain.QUD_EXPIRY, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sqlStr &= "       US_CODE = '" & DtoMain.US_CODE.Trim.Replace("'", "''") & "',QUN_AMOUNT=?,QUN_TAX=?, QUN_DISCOUNT=? "
                sqlStr &= " WHERE QUOTATIONMASTSUPP.QUC_SLNO = '" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "' "
                _OleDbCommand.CommandText = sqlStr
                _OleDbCommand.Parameters.Clear()
                Dim param2 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                param2.Value = DtoMain.QUC_DESC
                _OleDbCommand.Parameters.Add(param2)
                ' These parameters follow QUC_DESC in the order of the placeholders: amount, tax,
                ' discount.
                AddQuotationValue(_OleDbCommand, DtoMain.QUN_AMOUNT)
                AddQuotationValue(_OleDbCommand, DtoMain.QUN_TAX)
                AddQuotationValue(_OleDbCommand, DtoMain.QUN_DISCOUNT)
                _OleDbCommand.ExecuteNonQuery()


            End If

            Dim maxSlno As Integer = 0

            Dim ITC_SLNO As Integer = 0

            Dim dt As DataTable = New DataTable()

            ' This runs for both new and edited quotations. to_number makes the maximum numeric,
            ' so "010" ranks above "009". With no detail rows, max returns one row holding NULL,
            ' and ITC_SLNO stays 0.
            sqlStr = " select max(to_number(QUOTATIONDETLSUPP.ITC_SLNO)) ITC_SLNO from QUOTATIONDETLSUPP where QUOTATIONDETLSUPP.QUC_SLNO='" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "' "
            _OleDbCommand.CommandText = sqlStr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using


            ' Only a non-NULL maximum replaces the starting value of 0.
            If dt.Rows.Count > 0 Then
                If IsDBNull(dt.Rows(0).Item("ITC_SLNO")) = False Then
                    ITC_SLNO = CInt(dt.Rows(0).Item("ITC_SLNO"))
                End If
            End If

            ' Each line is handled in one of three ways. Unsaved lines are inserted, saved lines
            ' that are not removed are updated, and saved removed lines are deleted.
            For Each obj As Core.QuotationSupplierAndManufTypeDetailDTO In DtoMain.ListDetail

                ' An unsaved line is inserted whatever its REMOVED flag says.
                If obj.SAVED = False Then

                    With obj
                        ITC_SLNO += 1

                        ' The number is left-padded to three digits: 8 becomes "008", 45 becomes
                        ' "045", 123 stays "123". A number of four or more digits matches no
                        ' branch, so .ITC_SLNO keeps its previous value.
                        If CStr(ITC_SLNO).Trim.Length = 1 Then
                            .ITC_SLNO = "00" & CStr(ITC_SLNO)
                        ElseIf CStr(ITC_SLNO).Trim.Length = 2 Then
                            .ITC_SLNO = "0" & CStr(ITC_SLNO)
                        ElseIf CStr(ITC_SLNO).Trim.Length = 3 Then
                            .ITC_SLNO = CStr(ITC_SLNO)
                        End If

                        ''----------------------------------------
                        '' SAVE NEW QUOTATION DETAIL
                        sqlStr = " INSERT INTO QUOTATIONDETLSUPP (IT_CODE, "
                        sqlStr &= "                                 MF_CODE, "
                        sqlStr &= "                                 QUN_ACCEPTQTY, "
                        sqlStr &= "                                 QUN_FREEQTY, "
                        sqlStr &= "                                 QUN_RATE, "
                        sqlStr &= "                                 TX_CODE, "
                        sqlStr &= "                                 QUN_DISPER, "
                        sqlStr &= "                                 QUN_DISAMT, "
                        sqlStr &= "                                 QUC_SLNO, "
                        sqlStr &= "                                 QUC_CANCEL, "
                        sqlStr &= "                                 ITC_SLNO, "
                        sqlStr &= "                                 OLDITCD, "
                        sqlStr &= "                                 QUC_MHCODE, "
                        sqlStr &= "                                 QUN_QTY, "
                        sqlStr &= "                                 QUN_NETAMT, "
                        sqlStr &= "                                 QUC_TAXONMRP, "
                        sqlStr &= "                                 QUN_NETUNITRATE, "
                        sqlStr &= "                                 QUN_MRP, "
                        sqlStr &= "                                 QUN_TAXPER, "
                        sqlStr &= "                                 QUN_TAXAMT) "
                        sqlStr &= "     VALUES ('" & obj.IT_CODE.Trim.Replace("'", "''") & "', "
                        sqlStr &= "             '" & obj.MF_CODE.Trim.Replace("'", "''") & "', "
                        ' The twelve parameters below fill these placeholders in order.
                        ' QUN_ACCEPTQTY and QUN_QTY both receive obj.QUN_QTY, and QUC_CANCEL comes
                        ' from the master DTO.
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?, "
                        sqlStr &= "             '" & obj.TX_CODE.Trim.Replace("'", "''") & "', "
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?, "
                        sqlStr &= "             '" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "', "
                        sqlStr &= "             ?, "
                        sqlStr &= "             '" & obj.ITC_SLNO.Trim.Replace("'", "''") & "', "
                        ' OLDITCD is given the same item code as IT_CODE.
                        sqlStr &= "             '" & obj.IT_CODE.Trim.Replace("'", "''") & "', "
                        sqlStr &= "             '" & obj.QUC_MHCODE.Trim.Replace("'", "''") & "', "
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?, "
                        ' QUC_TAXONMRP is quote-escaped with Replace but, unlike the other codes,
                        ' not trimmed.
                        sqlStr &= "             '" & Replace(obj.QUC_TAXONMRP, "'", "''") & "', "
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?, "
                        sqlStr &= "             ?) "
                        _OleDbCommand.CommandText = sqlStr
                        _OleDbCommand.Parameters.Clear()
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_QTY))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_FREEQTY))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_RATE))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_DISPER))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_DISAMT))
                        AddQuotationValue(_OleDbCommand, CStr(DtoMain.QUC_CANCEL))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_QTY))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_NETAMT))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_NETUNITRATE))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_MRP))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_TAXPER))
                        AddQuotationValue(_OleDbCommand, CStr(obj.QUN_TAXAMT))
                        _OleDbCommand.ExecuteNonQuery()
                    End With

                ElseIf obj.REMOVED = False Then

                    ' Existing lines are matched on QUC_SLNO, IT_CODE and QUC_MHCODE rather than
                    ' ITC_SLNO, so every detail row sharing those three values receives the
                    ' update.
                    With obj
                        ''----------------------------------------
                        '' SAVE EDITED QUOTATION DETAIL

                        sqlStr = " UPDATE QUOTATIONDETLSUPP "
                        sqlStr &= "   SET QUN_ACCEPTQTY = ?, "
                        sqlStr &= "       QUN_FREEQTY = ?, "
                        sqlStr &= "       QUN_RATE = ?, "
                        sqlStr &= "       TX_CODE = '" & .TX_CODE.Trim.Replace("'", "''") & "', "
                        sqlStr &= "       QUN_DISPER = ?, "
                        sqlStr &= "       QUN_DISAMT=?, "
                        sqlStr &= "       QUC_CANCEL=?, "
                        sqlStr &= "       QUN_QTY=?, "
                        sqlStr &= "       QUN_NETAMT=?, "
                        sqlStr &= "       QUC_TAXONMRP='" & Replace(.QUC_TAXONMRP, "'", "''") & "', "
                        sqlStr &= "       QUN_NETUNITRATE=?, "
                        sqlStr &= "       QUN_MRP=?, "
                        sqlStr &= "       QUN_TAXPER=?, "
                        sqlStr &= "       QUN_TAXAMT=? "
                        sqlStr &= " WHERE QUC_SLNO = '" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "' AND IT_CODE = '" & .IT_CODE.Trim.Replace("'", "''") & "' and QUC_MHCODE='" & Replace(obj.QUC_MHCODE, "'", "''") & "' "
                        _OleDbCommand.CommandText = sqlStr
                        _OleDbCommand.Parameters.Clear()
                        ' As in the insert, QUN_ACCEPTQTY and QUN_QTY are both set from QUN_QTY.
                        ' The order of these calls must match the order of the placeholders in the
                        ' SET list.
                        AddQuotationValue(_OleDbCommand, .QUN_QTY)
                        AddQuotationValue(_OleDbCommand, .QUN_FREEQTY)
                        AddQuotationValue(_OleDbCommand, .QUN_RATE)
                        AddQuotationValue(_OleDbCommand, .QUN_DISPER)
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_DISAMT))
                        AddQuotationValue(_OleDbCommand, CStr(.QUC_CANCEL))
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_QTY))
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_NETAMT))
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_NETUNITRATE))
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_MRP))
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_TAXPER))
                        AddQuotationValue(_OleDbCommand, CStr(.QUN_TAXAMT))
                        _OleDbCommand.ExecuteNonQuery()

                    End With

                Else

                    ' The delete uses the same three-column match as the update. rowsAffected is
                    ' not checked, so deleting a row that no longer exists does not raise an
                    ' error.
                    With obj

                        ''----------------------------------------
                        '' REMOVE QUOTATION DETAIL

                        sqlStr = "   DELETE FROM QUOTATIONDETLSUPP"
                        sqlStr &= " WHERE QUC_SLNO = '" & DtoMain.QUC_SLNO.Trim.Replace("'", "''") & "' AND IT_CODE = '" & .IT_CODE.Trim.Replace("'", "''") & "' and QUC_MHCODE='" & Replace(obj.QUC_MHCODE, "'", "''") & "' "
                        _OleDbCommand.CommandText = sqlStr
                        Dim rowsAffected As Integer = _OleDbCommand.ExecuteNonQuery()

                    End With
                End If

            Next

            ' Commit happens only after the master and every detail line succeed. Any exception
            ' before this point leads to the rollback in the Catch.
            trans.Commit()
            _sqlCon.Close()


            Return DtoMain


        Catch ex As Exception
            ' trans is still Nothing if the failure came before BeginTransaction, for example when
            ' opening the connection fails, so there is nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()

            ' The log text includes the declaring type, the method name, the exception message and
            ' the raw URL of the current web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                                           & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " &
                                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing instead of an exception and must test for it.
            Return Nothing
        Finally
            ' Runs on both success and failure. Disposing the connection also closes it if the
            ' Catch path left it open.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Adds one unnamed positional parameter, so the order of calls must follow the order of the ?
    ''' marks in the command text. A Nothing value is bound as DBNull.Value so the column receives
    ''' SQL NULL.
    ''' </summary>
    Private Shared Sub AddQuotationValue(ByVal command As OleDbCommand, ByVal value As Object)
        Dim param As OleDbParameter = New OleDbParameter()
        param.ParameterName = ""
        If value Is Nothing Then
            param.Value = DBNull.Value
        Else
            param.Value = value
        End If
        command.Parameters.Add(param)
    End Sub


    ''' <summary>
    ''' Uses the class-level _sqlCon, _OleDbCommand and _appSetting instead of the save method's
    ''' locals, and disposes them in Finally. It therefore runs on a separate connection outside the
    ''' caller's transaction.
    ''' </summary>
    Public Function GetQuotationNoSupplierAndManufType(ByVal StCode) As String
        Dim sqlStr As String = ""
        Dim dt As DataTable = New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The database function GEN_QUOTATIONNO_SUPP takes the trimmed, quote-escaped store
            ' code and returns the quotation number as a single scalar.
            sqlStr = " select GEN_QUOTATIONNO_SUPP('" & StCode.Trim.Replace("'", "''") & "') from dual "
            _OleDbCommand.CommandText = sqlStr
            Return CStr(_OleDbCommand.ExecuteScalar())
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " _
                            & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " &
                              System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the error is logged and Nothing is returned. The save method stores that
            ' result directly in QU_NO.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function



End Class
