' Records damaged stock and answers the lookups around it, all through OleDb against an Oracle
' database (dual, NVL, to_date and ROWNUM appear in the SQL). SaveDamageEntry writes one PSTDAMAST
' header and one PSTDADETL row per kept item inside a single transaction, and reports the outcome
' as a string code instead of throwing. The other methods read categories, batches, hospital
' settings, requisition lines and the next document number. Each one catches its own exceptions,
' logs them through SaveTextToFile and returns a fallback value. The session values HoCode and
' StoreCounter feed both the serial number and the detail rows, so every call needs a live
' HttpContext with a session.
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyStoreDAL




    ''' <summary>
    ''' Returns "True" after commit, "False" after any exception, "Duplicate_DMNO" when the incoming
    ''' DM_NO equals the current maximum in PSTDAMAST, and "Nothing" when an item has no stock left.
    ''' Only the "True" path commits. Callers must compare these exact strings.
    ''' </summary>
    Public Function SaveDamageEntry(_DamageDto As Core.DamageDto) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbCon As New OleDbConnection
        ' Stays Nothing until BeginTransaction runs. The Catch block tests it so that a failure
        ' while opening the connection does not try to roll back a transaction that does not
        ' exist.
        Dim _OleTrans As OleDbTransaction
        Dim _strQuery As String = ""
        Dim itqty As Decimal
        Dim strSlNo As String = ""
        Dim strRefno As String = ""
        Dim strFinance As String = ""

        Try
            _OleDbCon.ConnectionString = _AppSettings.GetConnectionString()
            Dim ret As String = String.Empty
            _OleDbCon.Open()
            _OleDbCommand.Connection = _OleDbCon
            _OleTrans = _OleDbCon.BeginTransaction

            ' Every command from here until Commit runs on this one transaction, so the serial
            ' lookup, the duplicate check, the header insert and all detail inserts succeed or
            ' fail as one unit.
            _OleDbCommand.Transaction = _OleTrans
            With _DamageDto

                ' The current four-digit year is concatenated into the SQL text as a literal,
                ' while the HoCode is bound as the single positional parameter.
                _OleDbCommand.CommandText = "  select Gen_pstdamage_SlNo(" & DateTime.Now.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & " ,?) from dual "
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(HttpContext.Current.Session("HoCode")))

                strSlNo = Convert.ToString(_OleDbCommand.ExecuteScalar)
                ' Cleared straight away so that the count and max queries below, which take no
                ' parameters, do not carry the HoCode parameter along.
                _OleDbCommand.Parameters.Clear()

                Dim getdtl As New SettingsDAL
                ' The financial year is resolved from today's date, not from the entry's DMD_DATE.
                ' The same value is written to the header's DMC_FINYEAR column.
                strFinance = getdtl.GetFinancialYear(DateTime.Now.Date)

                ' Builds the serial from the HoCode plus the last 8 characters of the generated
                ' value. For example, a returned "ZZ1234567890" with HoCode "H1" becomes
                ' "H134567890". When nothing usable comes back, the fallback is HoCode, then the
                ' two-digit year, then "000001".
                If strSlNo = "" Or IsNothing(strSlNo) Then
                    strSlNo = HttpContext.Current.Session("HoCode") & DateTime.Now.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & "000001"
                Else
                    strSlNo = HttpContext.Current.Session("HoCode") & Right(strSlNo, 8)
                End If
                _OleDbCommand.CommandText = "select count(DM_NO) from PSTDAMAST"
                Dim intcnt As Integer = _OleDbCommand.ExecuteScalar

                ' The max query runs only when the table has rows. If the incoming DM_NO equals
                ' that max, everything rolls back and nothing is written. Only an exact match with
                ' the current maximum is caught here.
                If intcnt > 0 Then
                    _OleDbCommand.CommandText = "select max(DM_NO) from PSTDAMAST"
                    strRefno = _OleDbCommand.ExecuteScalar
                    If strRefno = .DM_NO Then
                        _OleTrans.Rollback()
                        ret = "Duplicate_DMNO"
                        Return ret
                    End If
                End If

                ' Column order here must match the order of the AddWithValue calls below, because
                ' OleDb binds "?" markers by position, not by name. There are 10 columns and 10
                ' parameters.
                _strQuery = _strQuery + " INSERT INTO PSTDAMAST (""DMC_DESCRIPTION"", "
                _strQuery = _strQuery + "                         ""DM_NO"", "
                _strQuery = _strQuery + "                         ""DMC_SLNO"", "
                _strQuery = _strQuery + "                         ""DMD_DATE"", "
                _strQuery = _strQuery + "                         ""DMN_AMOUNT"", "
                _strQuery = _strQuery + "                         ""DMC_CANCEL"", "
                _strQuery = _strQuery + "                         ""US_CODE"", "
                _strQuery = _strQuery + "                         ""DMC_FINYEAR"", "
                _strQuery = _strQuery + "                         ""ST_CODE"", "
                _strQuery = _strQuery + "                         ""DMC_MHCODE"") "
                _strQuery = _strQuery + "     VALUES (?, "
                _strQuery = _strQuery + "              ?, "
                _strQuery = _strQuery + "              ?, "
                ' The to_date mask 'dd/mm/yyyy' must agree with the "dd/MM/yyyy" string that
                ' GetDateString produces for DMD_DATE. If either side changes alone, the insert
                ' fails or stores the wrong date.
                _strQuery = _strQuery + "            to_date(?,'dd/mm/yyyy'), "
                _strQuery = _strQuery + "              ?, "
                _strQuery = _strQuery + "            ?, "
                _strQuery = _strQuery + "             ?, "
                _strQuery = _strQuery + "             ?, "
                _strQuery = _strQuery + "             ?, "
                _strQuery = _strQuery + "             ?) "

                _OleDbCommand.CommandText = _strQuery
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.DMC_DESCRIPTION))
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.DM_NO))
                ' strSlNo comes from the generation step above, not from the DTO. It is trimmed
                ' because the HoCode concatenation may carry spaces. The same value is written
                ' again on every detail row.
                _OleDbCommand.Parameters.AddWithValue("?", strSlNo.Trim)
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(New ClassDbFunctions().GetDateString(.DMD_DATE, "dd/MM/yyyy")))
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.DMN_AMOUNT))
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.DMC_CANCEL))
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.US_CODE))
                ' strFinance is derived here rather than taken from the DTO, so the financial year
                ' the caller sends is never used.
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(strFinance))
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.ST_CODE))
                _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.MH_CODE))
                _OleDbCommand.ExecuteNonQuery()
                ' Inside the nested With obj, a leading dot refers to the item, not the header.
                ' Header fields must therefore be written as _DamageDto.X, as on the DMC_CANCEL
                ' line below.
                For Each obj As DamageItemDto In .DamageItem
                    With obj
                        ' Rows flagged Removed = "1" are skipped entirely. They are neither
                        ' stock-checked nor inserted.
                        If .Removed <> "1" Then
                            ' The stock check is keyed on store, item, document number, document
                            ' serial, document type and batch. Any quantity of zero or less aborts
                            ' the whole save, including the header and any detail rows already
                            ' inserted in this transaction.
                            itqty = GetitnqtyInpststockDamageEntry(.ST_CODE, .IT_CODE, .ITC_DOCNO, .ITC_SLNO, .ITC_DOCTYPE, .ITC_BATCHNO)
                            If itqty <= 0 Then
                                _OleTrans.Rollback()
                                ret = "Nothing"
                                Return ret
                            End If

                            ' The detail insert has 28 columns and 28 positional parameters.
                            ' Adding a column means adding its "?" and its AddWithValue at the
                            ' same position. Three of the columns are dates converted with
                            ' to_date.
                            _strQuery = " INSERT INTO PSTDADETL (""ITC_BATCHNO"", "
                            _strQuery = _strQuery + "                         ""DAN_QTY"", "
                            _strQuery = _strQuery + "                         ""DM_NO"", "
                            _strQuery = _strQuery + "                         ""DMC_SLNO"", "
                            _strQuery = _strQuery + "                         ""DMD_DATE"", "
                            _strQuery = _strQuery + "                         ""ITC_DOCNO"", "
                            _strQuery = _strQuery + "                         ""ITD_DOCDT"", "
                            _strQuery = _strQuery + "                         ""ITC_DOCTYPE"", "
                            _strQuery = _strQuery + "                         ""ITN_PRATE"", "
                            _strQuery = _strQuery + "                         ""ITC_PURTYPE"", "
                            _strQuery = _strQuery + "                         ""ITN_MRP"", "
                            _strQuery = _strQuery + "                         ""ITN_ACTMRP"", "
                            _strQuery = _strQuery + "                         ""ITC_MRPTYPE"", "
                            _strQuery = _strQuery + "                         ""ITN_STRIP"", "
                            _strQuery = _strQuery + "                         ""ITC_SLNO"", "
                            _strQuery = _strQuery + "                         ""MCC_STOCKABLE"", "
                            _strQuery = _strQuery + "                         ""MCC_BATCHRQD"", "
                            _strQuery = _strQuery + "                         ""ITD_EXPDATE"", "
                            _strQuery = _strQuery + "                         ""DAN_QOH"", "
                            _strQuery = _strQuery + "                         ""DAN_AMOUNT"", "
                            _strQuery = _strQuery + "                         ""DMC_CANCEL"", "
                            _strQuery = _strQuery + "                         ""SU_CODE"", "
                            _strQuery = _strQuery + "                         ""ITN_PACK"", "
                            _strQuery = _strQuery + "                         ""TX_CODE"", "
                            _strQuery = _strQuery + "                         ""TXN_SALPER"", "
                            _strQuery = _strQuery + "                         ""ST_CODE"", "
                            _strQuery = _strQuery + "                         ""IT_CODE"", "
                            _strQuery = _strQuery + "                         ""DMC_MHCODE"") "
                            _strQuery = _strQuery + "     VALUES (?, "
                            _strQuery = _strQuery + "           ?, "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "            to_date(?,'dd/mm/yyyy'), "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "            to_date(?,'dd/mm/yyyy'), "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "              ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "          to_date(?,'dd/mm/yyyy'), "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "            ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?, "
                            _strQuery = _strQuery + "             ?) "

                            _OleDbCommand.CommandText = _strQuery
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.ITC_BATCHNO))
                            ' IIf evaluates both branches, then picks one. A Nothing quantity is
                            ' sent as 0, and the other numeric fields follow the same pattern.
                            ' ITC_MRPTYPE defaults to "N", and the text fields ITC_DOCNO and
                            ' TX_CODE default to "".
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.DAN_QTY), 0, .DAN_QTY))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.DM_NO))
                            _OleDbCommand.Parameters.AddWithValue("?", strSlNo.Trim)
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(New ClassDbFunctions().GetDateString(.DMD_DATE, "dd/MM/yyyy")))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITC_DOCNO), "", .ITC_DOCNO))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(New ClassDbFunctions().GetDateString(.ITD_DOCDT, "dd/MM/yyyy")))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.ITC_DOCTYPE))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITN_PRATE), 0, .ITN_PRATE))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITC_PURTYPE), 0, .ITC_PURTYPE))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITN_MRP), 0, .ITN_MRP))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITN_ACTMRP), 0, .ITN_ACTMRP))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITC_MRPTYPE), "N", .ITC_MRPTYPE))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.ITN_STRIP), 0, .ITN_STRIP))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.ITC_SLNO))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.MCC_STOCKABLE))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.MCC_BATCHRQD))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(New ClassDbFunctions().GetDateString(.ITD_EXPDATE, "dd/MM/yyyy")))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.DAN_QOH), 0, .DAN_QOH))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.DAN_AMOUNT), 0, .DAN_AMOUNT))
                            ' The cancel flag comes from the header DTO, so every detail row
                            ' carries the same DMC_CANCEL as its header.
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(_DamageDto.DMC_CANCEL))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.SU_CODE))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.ITN_PACK))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.TX_CODE), "", .TX_CODE))
                            _OleDbCommand.Parameters.AddWithValue("?", IIf(IsNothing(.TXN_SALPER), 0, .TXN_SALPER))
                            ' ST_CODE on the detail row is taken from the session StoreCounter,
                            ' not from the item's ST_CODE, which is used only for the stock check
                            ' above. DMC_MHCODE likewise comes from the session HoCode, whereas
                            ' the header used the DTO's MH_CODE.
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(HttpContext.Current.Session("StoreCounter")))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(.IT_CODE))
                            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(HttpContext.Current.Session("HoCode")))
                            _OleDbCommand.ExecuteNonQuery()
                        End If
                    End With
                Next
            End With
            ' Commit is reached only when every non-removed item passed the stock check and
            ' inserted without error.
            _OleTrans.Commit()
            _OleDbCon.Close()
            ret = "True"
            Return ret
        Catch ex As Exception
            ' Rolls back whatever part of the header and detail inserts had run before the
            ' exception. The error is logged with the request's RawUrl, which also requires a
            ' current HttpContext.
            If _OleTrans IsNot Nothing Then _OleTrans.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            ' The Finally block runs on every exit, including the early returns for duplicates and
            ' missing stock, so the command and connection are always disposed.
            _OleDbCommand.Dispose()
            _OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the next damage number for the current store counter. It returns 1 when
    ''' gen_pstdam_no yields null, because of the NVL, and 0 when an exception is caught. Callers
    ''' can treat 0 as a failure.
    ''' </summary>
    Public Function GetSlNo() As Integer
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbCon As New OleDbConnection
        Dim _strQuery As String = ""
        Dim intCode As Integer
        Try
            _OleDbCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbCon.Open()
            _OleDbCommand.Connection = _OleDbCon
            ' The StoreCounter session value is the only argument to gen_pstdam_no, so numbering
            ' is per store counter. This runs without a transaction.
            _strQuery = "select NVL(gen_pstdam_no(?),1) from dual "
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(HttpContext.Current.Session("StoreCounter")))
            ' ExecuteScalar returns the first column of the first row, and Convert.ToInt32 turns a
            ' missing result (Nothing) into 0.
            intCode = Convert.ToInt32(_OleDbCommand.ExecuteScalar)
            Return intCode
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active medicine categories, optionally filtered by alias, at most the first 50
    ''' by description.
    ''' </summary>
    Public Function GetCategories(Optional ByVal word As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtst As New DataTable
        Try
            ' Uses the instance-level _sqlCon, _OleDbCommand and _appSetting rather than locals,
            ' and disposes the command and connection in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Parameters are cleared first because the command object is not created here, so
            ' earlier calls could have left parameters on it.
            _OleDbCommand.Parameters.Clear()
            strSql = "   SELECT MEDCATEGORY.MCC_DESC, "
            strSql += "         MEDCATEGORY.MC_CODE, "
            strSql += "         MEDCATEGORY.MCC_STOCKABLE, "
            strSql += "         MEDCATEGORY.MCC_BATCHRQD, "
            strSql += "         MEDCATEGORY.MCC_ALIAS "
            strSql += "    FROM MEDCATEGORY "
            strSql += "   WHERE (MEDCATEGORY.MCC_STATUS = 'Y')  "
            ' The alias filter and its parameter are added only for a non-blank word. For example,
            ' " para " binds "%PARA%" and matches aliases containing "para" in any letter case. A
            ' blank word lists all active categories.
            If word.Trim <> String.Empty Then
                strSql += "         AND (UPPER(MEDCATEGORY.MCC_ALIAS) LIKE (UPPER(?))) "
                _OleDbCommand.Parameters.AddWithValue("?", "%" & word.Trim.ToUpper & "%")
            End If
            strSql += "ORDER BY MEDCATEGORY.MCC_DESC ASC "
            ' The ORDER BY sits inside a subquery so that Oracle's ROWNUM limit applies after
            ' sorting, giving the first 50 by description rather than 50 arbitrary rows.
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"
            _OleDbCommand.CommandText = strSql
            Using dtr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dtst.Load(dtr)
            End Using

            ' Returns an empty table when nothing matches, and Nothing only when an exception was
            ' caught.
            Return dtst
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
   
    Public Function GetBatches(ByVal stcode As String, Optional ByVal itCode As String = "", Optional ByVal word As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtst As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSql = "   SELECT PSTMEDSTOCK.ITC_BATCHNO, "
            strSql += "         PSTMEDSTOCK.ITD_EXPDATE, "
            strSql += "         PSTMEDSTOCK.ITC_MRPTYPE, "
            strSql += "         PSTMEDSTOCK.ITN_MRP, "
            strSql += "         PSTMEDSTOCK.ITN_STRIP, "
            strSql += "         PSTMEDSTOCK.ITN_PACK, "
            strSql += "         PSTMEDSTOCK.TX_CODE, "
            strSql += "         TAX.TXN_SALPER, "
            strSql += "         TAX.TXN_PURPER, "
            strSql += "         PSTMEDSTOCK.ITC_DOCNO, "
            strSql += "         PSTMEDSTOCK.ITD_DOCDT, "
            strSql += "         PSTMEDSTOCK.ITC_DOCTYPE, "
            strSql += "         PSTMEDSTOCK.ITC_SLNO, "
            strSql += "         PSTMEDSTOCK.ITN_PRATE, "
            strSql += "         PSTMEDSTOCK.ITC_PURTYPE, "
            strSql += "         PSTMEDSTOCK.SU_CODE, "
            strSql += "         PSTMEDSTOCK.IT_CODE, "
            strSql += "         PSTMEDSTOCK.ITN_QTY, "
            strSql += "         PSTMEDSTOCK.ITN_ORIGINALMRP, "
            strSql += "         PSTMEDSTOCK.PDN_BARCODE, "
            ' Type, ADJTYPE, ADJQTY, ADJVAL, PHYQTY and SFROM are literal values, not stored data.
            ' They return the same text on every row.
            strSql += "         PSTMEDSTOCK.st_code, TAX.TXC_DESC,TAX.TXC_ALIAS,'O' Type,'' ADJTYPE,'' ADJQTY,'' ADJVAL,'' PHYQTY,'DF' SFROM,MEDDESC.ITC_DESC "
            strSql += "    FROM PSTMEDSTOCK, TAX,MEDDESC "
            strSql += "   WHERE     (PSTMEDSTOCK.IT_CODE = ?) "
            strSql += "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE)  AND (PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE)"
            strSql += "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
            strSql += "         AND pstmedstock.st_code = ? "
            strSql += "         AND (PSTMEDSTOCK.ITC_BATCHNO LIKE ?) "
            ' Earliest expiry comes first, then batch number within the same expiry date.
            strSql += "ORDER BY PSTMEDSTOCK.ITD_EXPDATE ASC, PSTMEDSTOCK.ITC_BATCHNO ASC "
            _OleDbCommand.CommandText = strSql
            _OleDbCommand.Parameters.Clear()
            ' The parameter order must follow the "?" order in the SQL: item code, store code,
            ' batch pattern. The store code is the required first argument but binds second.
            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(itCode))
            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(stcode))
            ' The batch pattern is case-sensitive here, unlike the category filter. A blank word
            ' gives "%%", which matches any non-null batch number.
            _OleDbCommand.Parameters.AddWithValue("?", "%" & word.Trim & "%")
            Using dtr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dtst.Load(dtr)
            End Using

            Return dtst
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#Region "Bill Entry"

#End Region

    ''' <summary>
    ''' Reads the decimal-places setting from HOSPITAL. A null HON_DECIMAL becomes 2 through NVL, no
    ''' row at all gives 0 through Convert.ToInt32 on Nothing, and an exception also returns 0.
    ''' </summary>
    Public Function GetHospitalParam() As Integer
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbCon As New OleDbConnection
        Dim _strQuery As String = ""
        Dim intCode As Integer

        Try

            _OleDbCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbCon.Open()
            _OleDbCommand.Connection = _OleDbCon
            ' No WHERE clause is used, so when HOSPITAL holds several rows, ExecuteScalar takes
            ' the first row the database returns.
            _strQuery = "select nvl(HOSPITAL.HON_DECIMAL,2) HON_DECIMAL from HOSPITAL "
            _OleDbCommand.CommandText = _strQuery
            intCode = Convert.ToInt32(_OleDbCommand.ExecuteScalar)
            Return intCode
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Despite the Integer-style variable name, the value is a String. It returns the
    ''' HOC_CENTRALHOSPITAL value for the given HO_CODE, or Nothing when no row matches or an
    ''' exception is caught.
    ''' </summary>
    Public Function GetCentralHospitalParam(ByVal HoCode As String) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbCon As New OleDbConnection
        Dim _strQuery As String = ""
        Dim intCode As String

        Try

            _OleDbCon.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbCon.Open()
            _OleDbCommand.Connection = _OleDbCon
            _strQuery = "select HOC_CENTRALHOSPITAL from HOSPITAL WHERE HO_CODE=? "
            _OleDbCommand.CommandText = _strQuery
            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(HoCode))
            ' ExecuteScalar gives Nothing when there is no matching row, and that passes through
            ' unchanged as the return value.
            intCode = _OleDbCommand.ExecuteScalar
            Return intCode
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed as Object. It is a DataTable on success
    ''' or Nothing after a logged exception, and callers must cast it.
    ''' </summary>
    Public Function GetREquesitionitemList(ByVal Sr_no As String)
        Dim strSql As String = ""
        Dim dtst As New DataTable
        Try
            ' Shares the instance-level connection and command with GetCategories and GetBatches,
            ' and disposes them in Finally just as those methods do.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSql = "  SELECT ITC_DESC, "
            strSql += "         NVL (SRN_QTY, 0) SRN_QTY, "
            strSql += "         NVL (SRN_SUPQTY, 0) SRN_SUPQTY, "
            ' Null authorisation flags come back as 'N', so callers can compare against "Y"
            ' without checking for DBNull.
            strSql += "         NVL (SRD_DEPAUTH, 'N') SRD_DEPAUTH, "
            strSql += "         NVL (SRD_GENAUTH, 'N') SRD_GENAUTH, "
            ' The pending quantity is the requested quantity minus supplied and cancelled, with
            ' each null treated as 0. For example, SRN_QTY 10, SRN_SUPQTY 4 and a null SRN_CANQTY
            ' give 10 - (4 + 0) = 6.
            strSql += "         NVL (SRN_CANQTY, 0) SRN_CANQTY,  ( NVL (SRN_QTY,0)  - (NVL (SRN_SUPQTY, 0)  + NVL (SRN_CANQTY, 0))) SRN_PNDQTY "
            strSql += "    FROM STRMEDDETL, MEDDESC "
            strSql += "   WHERE STRMEDDETL.IT_CODE = MEDDESC.IT_CODE "
            ' The filter is the requisition's SRC_SLNO, so all lines of one requisition come back
            ' together, sorted by item description.
            strSql += "         AND STRMEDDETL.SRC_SLNO = ? "
            strSql += "ORDER BY ITC_DESC "
            _OleDbCommand.CommandText = strSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", ToParamValue(Sr_no))
            Using dtr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dtst.Load(dtr)
            End Using

            Return dtst
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Converts Nothing to DBNull.Value so the bound parameter reaches the database as SQL NULL,
    ''' and returns any other value unchanged. It is Shared, so every method here can call it
    ''' without an instance.
    ''' </summary>
    Private Shared Function ToParamValue(ByVal value As Object) As Object
        If IsNothing(value) Then
            Return DBNull.Value
        End If
        Return value
    End Function

End Class
