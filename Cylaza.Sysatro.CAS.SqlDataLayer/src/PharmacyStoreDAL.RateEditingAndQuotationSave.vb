' Writes store rate edits and supplier quotations to the database, and reads two supplier lists
' for reports. SaveRateEditing and SaveQuotation each open their own OLE DB connection and run all
' their statements in one transaction. Each also writes audit rows to APPLOG before changing data,
' so a failure rolls back the audit rows together with the data. SaveQuotation inserts a new
' header when QuoSlNo is blank, numbering it through FB_LAST_QUSLNO and GetQuotationNo; otherwise
' it logs the change and updates the header. It then inserts, updates or deletes each detail line
' according to its Saved and Removed flags. The two report queries use the class-level _sqlCon and
' _OleDbCommand and dispose them when done. Every method logs exceptions through SaveTextToFile
' and returns False or Nothing instead of throwing.
Imports System.Data.OleDB
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region "SaveRateEditing and Quotation"

    ''' <summary>
    ''' Has no As clause, so it returns Object holding True after commit or False after rollback.
    ''' For each DTO it writes one APPLOG row and one PSTMEDSTOCK update, all identified by ItemCode
    ''' and StoreCode. Reason is stored in APC_REASON.
    ''' </summary>
    Public Function SaveRateEditing(ByVal RateEditingList As List(Of RateEditingDto), ByVal ItemCode As String, ByVal StoreCode As String, ByVal ItemName As String, Optional ByVal Reason As String = "")
        Dim appsettings As New AppSettings
        Dim OledbCmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim DtItemList As New DataTable
        Dim dtLoginDet As New DataTable
        Dim tras As OleDbTransaction
        Dim sqlText As String = ""
        Dim HoUsCode As String = ""
        Dim StoreUsCode As String = ""

        ' The connection is opened and the transaction begun before the Try block, so a failure
        ' here reaches the caller without being logged or rolled back. Binding the command to the
        ' transaction makes every later ExecuteNonQuery part of it.
        Con.ConnectionString = appsettings.GetConnectionString
        Con.Open()
        OledbCmd.Connection = Con
        tras = Con.BeginTransaction
        OledbCmd.Transaction = tras
        Try

            Dim UserName As String = System.Environment.UserName
            ' The store description comes from GetStore for the session's head office, filtered to
            ' this ST_CODE; the first row's PSC_DESC is used. If no row matches, indexing (0)
            ' throws, and the Catch rolls back and returns False.
            Dim Module_FullName As Object = GetStore(HttpContext.Current.Session("HoCode"), "", "", "").
                        Select("[ST_CODE]='" & StoreCode & "'")(0)("PSC_DESC")
            ' The loop writes the log row before the stock update for each DTO. Both statements
            ' share the transaction, so no log row survives without its update.
            For Each Row As RateEditingDto In RateEditingList
                With Row

                    ' APC_DOCNO and PT_NO are stored empty. APC_TYPE is 'RATE EDITING' and
                    ' APC_ACTION is 'M'.
                    sqlText = " INSERT INTO APPLOG (APC_MODULE, "
                    sqlText += "                    APD_DATE, "
                    sqlText += "                    APC_DOCNO, "
                    sqlText += "                    APC_TYPE, "
                    sqlText += "                    APC_BEFORE, "
                    sqlText += "                    APC_ACTION, "
                    sqlText += "                    APC_AFTER, "
                    sqlText += "                    PT_NO, "
                    sqlText += "                    US_CODE, "
                    sqlText += "                    APC_REASON, "
                    sqlText += "                    apc_mhcode, "
                    sqlText += "                    apc_machine, "
                    sqlText += "                    apc_osuser, "
                    sqlText += "                    apc_modulefrom) "
                    sqlText += "     VALUES ('PS', "
                    sqlText += "             SYSDATE, "
                    sqlText += "             '', "
                    sqlText += "             'RATE EDITING', "
                    ' For item X, store Main and PrevValue 10, APC_BEFORE is " (X )  ( Main): 10".
                    ' APC_AFTER below has the same form but an extra space after the first
                    ' parenthesis and CurrValue in place of PrevValue.
                    sqlText = sqlText & "             ' (" & Replace(ItemName, "'", "''") & " )  ( " & Replace(Convert.ToString(Module_FullName), "'", "''") & "): " & Replace(.PrevValue, "'", "''") & "', "
                    sqlText += "             'M', "
                    sqlText = sqlText & "             ' ( " & Replace(ItemName, "'", "''") & " )  ( " & Replace(Convert.ToString(Module_FullName), "'", "''") & "): " & Replace(.CurrValue, "'", "''") & "', "
                    sqlText += "             '', "
                    sqlText += "             '" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "', "
                    sqlText += "             '" & Replace(Reason, "'", "''") & "', "
                    sqlText += "             '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "', "
                    ' The client IP comes from AppSettings, while apc_osuser is
                    ' Environment.UserName. That is the account the server process runs under, not
                    ' the web user, who is recorded in US_CODE.
                    sqlText += "             '" & Replace(appsettings.GetClientIPAddress(), "'", "''") & "', "
                    sqlText += "             '" & Replace(UserName.Trim, "'", "''") & "', "
                    sqlText += "             'Store Ver. " & appsettings.GetVersionNumber().ToString() & "')  "
                    OledbCmd.CommandText = sqlText
                    OledbCmd.ExecuteNonQuery()

                    ' The expiry date text from GetDateString is read back with the same
                    ' dd/MM/yyyy mask. Rate, MRP and original MRP are written as quoted strings,
                    ' so Oracle converts them to the column types.
                    sqlText = " UPDATE PSTMEDSTOCK "
                    sqlText += "   SET ITD_EXPDATE = TO_DATE('" & New ClassDbFunctions().GetDateString(.ExpDate, "dd/MM/yyyy") & "'," &
                                "'dd/MM/yyyy'), "
                    sqlText += "       ITN_PRATE = '" & Replace(.PurRate, "'", "''") & "', "
                    sqlText += "       ITN_MRP = '" & Replace(.Mrp, "'", "''") & "', "
                    sqlText += "       ITN_ORIGINALMRP = '" & Replace(.OriginalMrp, "'", "''") & "', "
                    sqlText += "       TX_CODE = '" & Replace(.TaxCode, "'", "''") & "' "
                    ' A stock row is identified by item, document number, document type, serial
                    ' number and store together. An edit whose keys match no row updates nothing
                    ' and raises no error.
                    sqlText += " WHERE     IT_CODE = '" & Replace(ItemCode, "'", "''") & "' "
                    sqlText += "       AND ITC_DOCNO = '" & Replace(.ItemDocNo, "'", "''") & "' "
                    sqlText += "       AND ITC_DOCTYPE = '" & Replace(.DocType, "'", "''") & "' "
                    sqlText += "       AND ITC_SLNO = '" & Replace(.SlNo, "'", "''") & "' "
                    sqlText += "       AND ST_CODE = '" & Replace(StoreCode, "'", "''") & "' "
                    OledbCmd.CommandText = sqlText
                    OledbCmd.ExecuteNonQuery()

                End With

            Next
            ' The commit happens only after every row has succeeded. Any exception inside the loop
            ' rolls back all earlier log rows and updates of this call.
            tras.Commit()
            Con.Close()
            Return True
        Catch ex As Exception
            tras.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.
                                    Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & "" & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OledbCmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a quotation header and its detail lines in one transaction. On success it returns the
    ''' same DTO; for a new quotation, QuoSlNo, QuNo and FinYear are now filled in. On any exception
    ''' it rolls back and returns Nothing.
    ''' </summary>
    Public Function SaveQuotation(ByVal QutDTO As StoreQuotationDTO) As StoreQuotationDTO
        Dim appSettings As New AppSettings
        Dim SqlCon As New OleDbConnection
        Dim OleDbcmd As New OleDbCommand
        Dim sqlText As String
        Dim Iscancel As Integer = 0
        Dim tran As OleDbTransaction
        sqlText = ""
        Try
            SqlCon.ConnectionString = appSettings.GetConnectionString()
            SqlCon.Open()
            OleDbcmd.Connection = SqlCon
            tran = SqlCon.BeginTransaction
            OleDbcmd.Transaction = tran
            ' A blank (after trimming) QuoSlNo marks a new quotation. Any other value is taken to
            ' be an existing QUOTATIONMAST.QUC_SLNO.
            If QutDTO.QuoSlNo.Trim.Length <= 0 Then

                'Saving Header
                Dim settingDl As New SettingsDAL

                ' FB_LAST_QUSLNO receives the current calendar year as four digits and the
                ' head-office code. Its result becomes QuoSlNo. It runs inside the open
                ' transaction, before any row is written.
                sqlText = " select FB_LAST_QUSLNO(" & Date.Now.Date.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & Replace(QutDTO.MhCode.Trim, "'", "''") & "') from dual "
                OleDbcmd.CommandText = sqlText
                QutDTO.QuoSlNo = OleDbcmd.ExecuteScalar()
                ' QuNo comes from GetQuotationNo for the store code, and FinYear from SettingsDAL
                ' for the current date and time. Both are stored on the DTO, so the header and
                ' detail inserts use the same values.
                QutDTO.QuNo = GetQuotationNo(QutDTO.StCode.Trim)
                QutDTO.FinYear = settingDl.GetFinancialYear(DateTime.Now)

                ' The quoted upper-case column names match Oracle's unquoted upper-case names.
                ' QUC_DESC is the only value passed through a ? parameter, and QUC_CANCEL starts
                ' as NULL.
                sqlText = " INSERT INTO """ & "QUOTATIONMAST"" (""QUD_DATE"", "
                sqlText += "                             """ & "SU_CODE"", "
                sqlText += "                             """ & "QUC_TYPE"", "
                sqlText += "                             """ & "QUC_DESC"", "
                sqlText += "                             """ & "QUD_EXPIRY"", "
                sqlText += "                             """ & "QUC_CANCEL"", "
                sqlText += "                             """ & "QUC_SLNO"", "
                sqlText += "                             """ & "QU_NO"", "
                sqlText += "                             """ & "US_CODE"", "
                sqlText += "                             """ & "QUC_FINYEAR"", "
                sqlText += "                             """ & "QUC_MHCODE"", "
                sqlText += "                             """ & "QUC_STCODE""," & """QUN_AMOUNT"") "
                sqlText += "     VALUES (to_date('" & New ClassDbFunctions().GetDateString(QutDTO.Quodate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sqlText += "             '" & Replace(QutDTO.SuCode.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.QuoType, "'", "''") & "', "
                sqlText += "             ?, "
                sqlText += "             to_date('" & New ClassDbFunctions().GetDateString(QutDTO.QuoExpiryDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sqlText += "             NULL, "
                sqlText += "             '" & Replace(QutDTO.QuoSlNo.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.QuNo.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.UserCode.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.FinYear, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.MhCode.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.StCode.Trim, "'", "''") & "'," & QutDTO.TotalAmount & ") "

                OleDbcmd.CommandText = sqlText
                OleDbcmd.Parameters.Clear()
                ' OLE DB binds parameters by position, so the empty name does not matter. The
                ' single parameter fills the single ?. Parameters are cleared first because the
                ' same command object runs every statement in this method.
                Dim Param = New OleDbParameter("", OleDbType.VarChar)
                Param.Value = QutDTO.QuoRepDesc
                OleDbcmd.Parameters.Add(Param)
                OleDbcmd.ExecuteNonQuery()
            Else
                'UPDATE Header 
                Dim supname As String = ""
                Dim supname2 As String = ""
                Dim oldsuppliercode As String = ""
                sqlText = "SELECT SUC_NAME FROM SUPPLIER WHERE SU_CODE ='" & Replace(QutDTO.SuCode.Trim, "'", "''") & "' "
                OleDbcmd.CommandText = sqlText
                supname = OleDbcmd.ExecuteScalar

                sqlText = "select QUOTATIONMAST.su_code from QUOTATIONMAST where QUOTATIONMAST.QUC_SLNO='" & Replace(QutDTO.QuoSlNo.Trim, "'", "''") & "'"
                OleDbcmd.CommandText = sqlText
                oldsuppliercode = OleDbcmd.ExecuteScalar
                sqlText = "SELECT SUC_NAME FROM SUPPLIER WHERE SU_CODE ='" & Replace(oldsuppliercode.Trim, "'", "''") & "' "
                OleDbcmd.CommandText = sqlText
                supname2 = OleDbcmd.ExecuteScalar
                Dim UserName As String = System.Environment.UserName


                ' APC_BEFORE and APC_AFTER read "TEMPORARY  ( name ) " with the old and new
                ' supplier names. APC_DOCNO and PT_NO both hold QuNo. EditReason goes in through
                ' the ? as APC_REASON.
                sqlText = " INSERT INTO APPLOG (APC_MODULE, "
                sqlText += "                    APD_DATE, "
                sqlText += "                    APC_DOCNO, "
                sqlText += "                    APD_DOCDATE, "
                sqlText += "                    APC_TYPE, "
                sqlText += "                    APC_BEFORE, "
                sqlText += "                    APC_ACTION, "
                sqlText += "                    APC_AFTER, "
                sqlText += "                    PT_NO, "
                sqlText += "                    US_CODE, "
                sqlText += "                    APC_REASON, "
                sqlText += "                    CREATED_US_CODE, "
                sqlText += "                    apc_mhcode, "
                sqlText += "                    apc_machine, "
                sqlText += "                    apc_osuser, "
                sqlText += "                    apc_modulefrom) "
                sqlText += "     VALUES ('PS', "
                sqlText += "             SYSDATE, "
                sqlText += "             '" & Replace(QutDTO.QuNo.Trim, "'", "''") & "', "
                sqlText += "            to_date('" & New ClassDbFunctions().GetDateString(QutDTO.Quodate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sqlText += "             'QUOTATION', "
                sqlText += "             'TEMPORARY  ( " & Replace(Trim(supname2), "'", "''") & " ) ', "
                sqlText += "             'M', "
                sqlText += "             'TEMPORARY  ( " & Replace(supname.Trim, "'", "''") & " ) ', "
                sqlText += "             '" & Replace(QutDTO.QuNo.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.UserCode.Trim, "'", "''") & "', "
                sqlText += "             ?, "
                sqlText += "             '" & Replace(QutDTO.UserCode.Trim, "'", "''") & "', "
                sqlText += "             '" & Replace(QutDTO.MhCode.Trim, "'", "''") & "', "
                ' apc_machine here is the server's host name from Dns.GetHostName, whereas
                ' SaveRateEditing stores the client IP.
                sqlText += "                 '" & System.Net.Dns.GetHostName & "',"
                sqlText += "             '" & Replace(UserName, "'", "''") & "', "
                sqlText += "             'Store Ver. " & appSettings.GetVersionNumber().ToString() & "') "

                OleDbcmd.CommandText = sqlText
                OleDbcmd.Parameters.Clear()
                Dim Param As New OleDbParameter("", OleDbType.VarChar)
                Param.Value = QutDTO.EditReason
                OleDbcmd.Parameters.Add(Param)
                OleDbcmd.ExecuteNonQuery()

                ' Only the supplier, type, description, expiry, user and total amount change. The
                ' quotation date, number and financial year keep their stored values, and QUC_DESC
                ' is again bound through the ? parameter.
                sqlText = " UPDATE QUOTATIONMAST "
                sqlText += "   SET SU_CODE = '" & Replace(QutDTO.SuCode.Trim, "'", "''") & "', "
                sqlText += "       QUC_TYPE = '" & Replace(QutDTO.QuoType, "'", "''") & "', "
                sqlText += "       QUC_DESC = ?, "
                sqlText += "       QUD_EXPIRY =  to_date('" & New ClassDbFunctions().GetDateString(QutDTO.QuoExpiryDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                sqlText += "       US_CODE = '" & Replace(QutDTO.UserCode.Trim, "'", "''") & "',QUN_AMOUNT=" & QutDTO.TotalAmount & " "
                sqlText += " WHERE QUOTATIONMAST.QUC_SLNO = '" & Replace(QutDTO.QuoSlNo, "'", "''") & "' "
                OleDbcmd.CommandText = sqlText
                OleDbcmd.Parameters.Clear()
                Dim Param1 As New OleDbParameter("", OleDbType.VarChar)
                Param1.Value = QutDTO.QuoRepDesc
                OleDbcmd.Parameters.Add(Param1)
                OleDbcmd.ExecuteNonQuery()
            End If
            'Detail
            For Each Dtl As StoreQuotationDetlDTO In QutDTO.DtoDetl
                If Dtl.Saved = False And Dtl.Removed = False Then

                    'Insert Detail
                    With Dtl

                        ' The net unit rate is the net amount divided by quantity, for example 120
                        ' / 10 = 12. A zero quantity gives 0 instead of the Infinity or NaN that
                        ' Double division would produce.
                        Dim netCost As Double = If(.NumQuantity = 0, 0, .NumNetAmount / .NumQuantity)
                        sqlText = " INSERT INTO """ & "QUOTATIONDETL"" (""IT_CODE"", "
                        sqlText += "                             """ & "QUN_QTY"", "
                        sqlText += "                             """ & "QUN_FREEQTY"", "
                        sqlText += "                             """ & "QUN_RATE"", "
                        sqlText += "                             """ & "TX_CODE"", "
                        sqlText += "                             """ & "QUN_DISPER"", "
                        sqlText += "                             """ & "QUC_SLNO"", "
                        sqlText += "                             """ & "QUD_DATE"", "
                        sqlText += "                             """ & "QU_NO"", "
                        sqlText += "                             """ & "QUC_CANCEL"", "
                        sqlText += "                             """ & "QUC_MHCODE"", "
                        sqlText += "                             """ & "QUN_DISAMT"",""QUN_NETAMT"",""QUN_TAXAMT"",""QUC_TAXONMRP"",""QUN_MRP"",QUC_PURTYPE,QUC_FRETYPE,QUN_NETUNITRATE) "
                        sqlText += "     VALUES ('" & Replace(.StrItemCode.Trim, "'", "''") & "', "
                        ' Numeric fields are joined into the SQL text as literals. Only the text
                        ' fields are quoted, with their single quotes doubled.
                        sqlText += "             " & .NumQuantity & ", "
                        sqlText += "             " & .NumFreeQuantity & ", "
                        sqlText += "             " & .NumRate & ", "
                        sqlText += "             '" & Replace(.StrTaxCode.Trim, "'", "''") & "', "
                        sqlText += "             " & .NumDiscpercent & ", "
                        ' Each detail line takes QUC_SLNO, QU_NO and QUD_DATE from the header DTO,
                        ' so its keys always match the header saved above.
                        sqlText += "             '" & Replace(QutDTO.QuoSlNo.Trim, "'", "''") & "', "
                        sqlText += "             to_date('" & New ClassDbFunctions().GetDateString(QutDTO.Quodate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        sqlText += "             '" & Replace(QutDTO.QuNo.Trim, "'", "''") & "', "
                        sqlText += "             NULL, "
                        sqlText += "             '" & Replace(QutDTO.MhCode.Trim, "'", "''") & "', "
                        sqlText += "             " & .NumDiscAmount & "," & .NumNetAmount & "," & .NumTaxAmount & ","
                        ' "X" in CharTaxOnMRP stands for no value and is written as SQL NULL. Any
                        ' other value is stored as a quoted string.
                        If .CharTaxOnMRP = "X" Then
                            sqlText += "null ,"
                        Else
                            sqlText += "'" & Replace(.CharTaxOnMRP, "'", "''") & "',"
                        End If

                        sqlText += "" & .NumMrp & ",'" & Replace(.qtyType, "'", "''") & "','" & Replace(.freeType, "'", "''") & "','" & netCost & "') "
                        OleDbcmd.CommandText = sqlText
                        OleDbcmd.ExecuteNonQuery()
                    End With
                ElseIf Dtl.Removed = False Then
                    'Update Row..
                    With Dtl
                        ' The unit rate rule is the same as on insert, so an edited line keeps
                        ' QUN_NETUNITRATE consistent with its new amounts.
                        Dim newCost As Double = If(.NumQuantity = 0, 0, .NumNetAmount / .NumQuantity)
                        sqlText = " UPDATE QUOTATIONDETL "
                        sqlText += "   SET QUN_QTY = " & .NumQuantity & ", "
                        sqlText += "       IT_CODE = '" & Replace(.StrItemCode.Trim, "'", "''") & "', "
                        sqlText += "       QUN_FREEQTY = " & .NumFreeQuantity & ", "
                        sqlText += "       QUN_RATE = " & .NumRate & ", "
                        sqlText += "       TX_CODE = '" & Replace(.StrTaxCode.Trim, "'", "''") & "', "
                        sqlText += "       QUN_DISPER = " & .NumDiscpercent & ", "
                        sqlText += "       QUN_DISAMT = " & .NumDiscAmount & ",QUN_NETAMT=" & .NumNetAmount & ",QUN_TAXAMT=" & .NumTaxAmount & ",QUC_TAXONMRP=" & If(.CharTaxOnMRP = "X", "null", "'" & Replace(.CharTaxOnMRP, "'", "''") & "'") & ",QUN_MRP=" & .NumMrp & " "
                        sqlText += ",QUN_NETUNITRATE=" & newCost & ", "
                        sqlText += "       QUC_PURTYPE = '" & Replace(.qtyType, "'", "''") & "', "
                        sqlText += "       QUC_FRETYPE = '" & Replace(.freeType, "'", "''") & "' "
                        sqlText += " WHERE QUC_SLNO = '" & Replace(QutDTO.QuoSlNo.Trim, "'", "''") & "' "
                        ' When the item on a line was changed, PreItemCode finds the row stored
                        ' under the old code and IT_CODE is set to the new one. Otherwise the row
                        ' is found by the current item code.
                        If .PreItemCode <> "" Then
                            sqlText += "  AND IT_CODE = '" & Replace(.PreItemCode.Trim, "'", "''") & "'"
                        Else
                            sqlText += "  AND IT_CODE = '" & Replace(.StrItemCode.Trim, "'", "''") & "'"
                        End If

                        OleDbcmd.CommandText = sqlText
                        OleDbcmd.ExecuteNonQuery()
                    End With

                Else

                    'Remove Row..
                    sqlText = "   DELETE FROM QUOTATIONDETL"
                    ' Rows are deleted by quotation serial number and item code, so every line of
                    ' that item in the quotation is removed.
                    sqlText += " WHERE QUC_SLNO = '" & Replace(QutDTO.QuoSlNo.Trim, "'", "''") & "' AND IT_CODE = '" & Replace(Dtl.StrItemCode.Trim, "'", "''") & "' "

                    OleDbcmd.CommandText = sqlText
                    Iscancel = OleDbcmd.ExecuteNonQuery()
                End If
            Next

            ' The header, the log row and all detail changes become visible together only at this
            ' commit.
            tran.Commit()
            SqlCon.Close()
            Return QutDTO
        Catch ex As Exception
            ' tran is still Nothing when the failure came before BeginTransaction, for example
            ' while opening the connection. In that case there is nothing to roll back.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.
                                    Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & "" & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbcmd.Dispose()
            SqlCon.Dispose()
        End Try

    End Function

#End Region


#Region "REPORTS"

    ''' <summary>
    ''' Lists suppliers whose SUN_SUPPLY or SUN_ORDER, in upper case, matches sFilterConditions as a
    ''' LIKE pattern, so the caller may pass % wildcards. SUPPLY is 1 when the supply field matched
    ''' and ITEMORDER is 1 when the order field matched. A supplier matching both comes back as a
    ''' single row with both set to 1.
    ''' </summary>
    Public Function GetSupplierListandDays(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim sqlText As String = ""
        Dim dtItemList As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sqlText = " SELECT MAX(su_CODE) CODE, MAX(suc_name) SUC_NAME, SUM(SUPPLY) SUPPLY, SUM(ITEMORDER) ITEMORDER FROM  "
            sqlText += "  ("
            ' The pattern is upper-cased and has its quotes doubled. Because the column is
            ' upper-cased too, the match ignores case.
            sqlText += "SELECT supplier.su_CODE, supplier.suc_name, 1 as Supply, 0 as ItemOrder FROM supplier where UPPER(supplier.sun_supply) like '" & Replace(sFilterConditions.ToUpper, "'", "''") & "' "
            sqlText += "   UNION"
            ' A UNION takes its column names from the first SELECT, so this half's IemOrder values
            ' still appear under ItemOrder. The differing 0/1 flags stop UNION from merging a
            ' supplier's two rows.
            sqlText += "     SELECT supplier.su_CODE, supplier.suc_name,0 as Supply,1 as IemOrder FROM supplier where UPPER(supplier.sun_order) like '" & Replace(sFilterConditions.ToUpper, "'", "''") & "'"
            ' Grouping by code and name folds each supplier's one or two union rows into one. MAX
            ' just returns the shared code and name, and SUM adds the flags.
            sqlText += ") GROUP BY  su_CODE, suc_name"
            sqlText += "     ORDER BY SUC_NAME"
            _OleDbCommand.CommandText = sqlText
            Using objDataReader = _OleDbCommand.ExecuteReader()
                dtItemList.Load(objDataReader)
            End Using
            Return dtItemList
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.
                                    Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & "" & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The shared command and connection are disposed on both success and failure.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the supplier with code sfilter together with each manufacturer linked to it in
    ''' SUPDETL. The result has one row per link, or a single row with null manufacturer columns
    ''' when no link exists. An unknown code gives an empty table, and an exception gives Nothing.
    ''' </summary>
    Public Function GetSupplierdetandManuf(Optional ByVal sfilter As String = "") As DataTable
        Dim sqlText As String = ""
        Dim dtItemList As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sqlText = " SELECT SUPPLIER.SU_CODE, "
            sqlText += "       SUPPLIER.SUC_NAME, "
            sqlText += "       SUPPLIER.SUC_ALIAS, "
            sqlText += "       SUPPLIER.SUC_ADD1, "
            sqlText += "       SUPPLIER.SUC_ADD2, "
            sqlText += "       SUPPLIER.SUC_ADD3, "
            sqlText += "       SUPPLIER.SUC_ADD4, "
            sqlText += "       SUPPLIER.SUC_PERSON, "
            sqlText += "       SUPPLIER.SUC_PHONE, "
            sqlText += "       SUPPLIER.SUC_MOBILE, "
            sqlText += "       SUPPLIER.SUC_EMAIL, "
            sqlText += "       SUPPLIER.SUN_RANK, "
            sqlText += "       SUPPLIER.SUC_STATUS, "
            sqlText += "       SUPPLIER.US_CODE, "
            sqlText += "       SUPPLIER.SUN_SUPPLY, "
            sqlText += "       SUPPLIER.SUN_ORDER, "
            sqlText += "       SUPPLIER.SUN_OUTSTANDING, "
            sqlText += "       MEDMANUF.MFC_DESC, "
            sqlText += "       MEDMANUF.MF_CODE, "
            sqlText += "       MEDMANUF.MFC_ALIAS "
            sqlText += "  FROM SUPPLIER,MEDMANUF,SUPDETL "
            ' Both joins are outer (+), so a supplier without SUPDETL rows, or whose
            ' SUPDETL.MF_CODE has no MEDMANUF entry, is still returned.
            sqlText += "  where SUPPLIER.su_code=SUPDETL.su_code(+) "
            sqlText += "  and SUPDETL.MF_CODE=MEDMANUF.MF_CODE(+) "
            sqlText += "  and  SUPPLIER.su_code='" & Replace(sfilter, "'", "''") & "'"
            _OleDbCommand.CommandText = sqlText
            Using objDataReader = _OleDbCommand.ExecuteReader()
                dtItemList.Load(objDataReader)
            End Using
            Return dtItemList
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.
                                    Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & "" & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' As in GetSupplierListandDays, the class-level command and connection are disposed
            ' whether or not the query succeeded.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try


    End Function

#End Region

End Class
