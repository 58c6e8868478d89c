' Turns a pending stock transfer into a received purchase entry, and checks whether stock from an
' existing purchase is still on hand. SavePendingTranferredStock reads one STOCKTRANSFER header
' and its STOCKTRANSFERDETL lines. It then takes a new serial from FB_LAST_PUSLNO and a purchase
' number from GetPurchaseNO, writes one purmast row and one PURDETL row per line, and marks the
' transfer as converted, all inside one OleDb transaction. CheckGRNIssued joins PURDETL to
' pstmedstock for one serial and asks GetitnqtyInpststock for each line's quantity. Both methods
' read the session values HoCode and StoreCounter, so they need a live HttpContext.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns "T" followed by the new purchase serial on success. Returns "I" when a detail line
    ''' has no IT_CODE or its item is not in MEDDESC, and in that case everything is rolled back.
    ''' When an exception is caught it logs it and returns Nothing, because the Catch block has no
    ''' Return.
    ''' </summary>
    Function SavePendingTranferredStock(slno As String, hocode As String, stcode As String, uscode As String, txcode As String) As String
        Dim objSettings As New AppSettings
        Dim ObjSqlCommand As New OleDb.OleDbCommand
        Dim ObjSqlConnection As New OleDb.OleDbConnection
        ' Stays Nothing until BeginTransaction runs, so the Catch block checks it before rolling
        ' back; a failure while opening the connection therefore skips the rollback.
        Dim ObjSqlTransaction As OleDb.OleDbTransaction
        Dim strSql As String = ""
        Dim strStatus As String
        Dim orderno As String = ""
        Dim issno As String = ""
        Dim purno As String = ""
        Dim bill As String = ""
        Dim billdate As String = " "
        Dim recdate As String = " "
        Dim cesstot As Integer = 0
        Dim ggrncheck As Boolean = False
        Dim dtTransferedPharmacy As New DataTable

        Dim dtGRNDetl As New DataTable
        Try
            ObjSqlConnection.ConnectionString = objSettings.GetConnectionString
            ObjSqlConnection.Open()
            ObjSqlCommand.Connection = ObjSqlConnection
            Dim DbFunctions As New ClassDbFunctions
            ' Every later command shares this transaction, so the header insert, the detail
            ' inserts and the transfer update are committed together or not at all.
            ObjSqlTransaction = ObjSqlConnection.BeginTransaction()
            ObjSqlCommand.Transaction = ObjSqlTransaction
            strSql = "SELECT SIC_SLNO, "
            strSql &= "  SID_DATE, "
            strSql &= "  SI_NO, "
            strSql &= "  SU_CODE, "
            strSql &= "  SIC_ISSUEDBY, "
            strSql &= "  PUN_AMOUNT, "
            strSql &= "  TRANSFEREDFROM, "
            strSql &= "  US_CODE, "
            strSql &= "  PUC_FINYEAR, "
            strSql &= "  STC_CONVSTCODE, "
            strSql &= "  STC_CONVPUCSLNO, "
            strSql &= "  STD_CONVDT, "
            strSql &= "  STC_CONVUSCODE, "
            strSql &= "  STC_MARK, "
            strSql &= "  STC_CANCEL, "
            strSql &= "  STC_CANCELDT, "
            strSql &= "  STC_CANCELUSCODE, "
            strSql &= "  SUC_TRANSFEREDHOCODE "
            strSql += "FROM STOCKTRANSFER "
            ' OleDb binds ? placeholders by position, not by name, so the AddWithValue calls below
            ' must follow the order of the placeholders in the text.
            strSql = strSql + "where SIC_SLNO=? and SUC_TRANSFEREDHOCODE=?"
            ObjSqlCommand.CommandText = strSql
            ObjSqlCommand.Parameters.Clear()
            ObjSqlCommand.Parameters.AddWithValue("SIC_SLNO", If(slno, ""))
            ObjSqlCommand.Parameters.AddWithValue("SUC_TRANSFEREDHOCODE", If(hocode, ""))

            Using dr As OleDb.OleDbDataReader = ObjSqlCommand.ExecuteReader
                dtTransferedPharmacy.Load(dr)
            End Using

            strSql = "SELECT SIC_SLNO, "
            strSql &= "  ITC_DOCTYPE, "
            strSql &= "  ITC_DOCNO, "
            strSql &= "  IT_CODE, "
            strSql &= "  ITC_SLNO, "
            strSql &= "  ITD_DOCDT, "
            strSql &= "  ITC_PURTYPE, "
            strSql &= "  ITN_PRATE, "
            strSql &= "  ITC_MRPTYPE, "
            strSql &= "  ITN_MRP, "
            strSql &= "  ITN_STRIP, "
            strSql &= "  ITN_PACK, "
            strSql &= "  SIC_ITCSLNO, "
            strSql &= "  ITC_BATCHNO, "
            strSql &= "  ITD_EXPDATE, "
            strSql &= "  SIN_QTY, "
            strSql &= "  SU_CODE, "
            strSql &= "  TX_CODE, "
            strSql &= "  SIN_ORDER, "
            strSql &= "  ITN_ORIGINALMRP, "
            strSql &= "  itc_TRANSFEREDHOCODE "
            strSql &= " FROM STOCKTRANSFERDETL "
            ' Here the head-office code comes before the serial, the reverse of the header query,
            ' and the parameters are added in that same order.
            strSql = strSql + " where itc_TRANSFEREDHOCODE=? and SIC_SLNO=? "
            ObjSqlCommand.CommandText = strSql
            ObjSqlCommand.Parameters.Clear()
            ObjSqlCommand.Parameters.AddWithValue("itc_TRANSFEREDHOCODE", If(hocode, ""))
            ObjSqlCommand.Parameters.AddWithValue("SIC_SLNO", If(slno, ""))

            Using dr As OleDb.OleDbDataReader = ObjSqlCommand.ExecuteReader
                dtGRNDetl.Load(dr)
            End Using




            ' Only the exact value "Ver4" selects the one-argument FB_LAST_PUSLNO call; a missing
            ' setting becomes "Ver15", and every other value takes the two-argument form.
            Dim strNoDBSplit As String = System.Configuration.ConfigurationManager.AppSettings("CheckVersionNo")
            If IsNothing(strNoDBSplit) Then
                strNoDBSplit = "Ver15"
            End If
            ObjSqlCommand.Parameters.Clear()
            If strNoDBSplit = "Ver4" Then
                strSql = " SELECT FB_LAST_PUSLNO(trunc(sysdate)) FROM DUAL "
            Else

                ' The current year is written into the SQL text as a number, while the session
                ' HoCode is bound to the single placeholder.
                strSql = " SELECT FB_LAST_PUSLNO(" & Date.Now.Year & ",?) FROM DUAL "
                ObjSqlCommand.Parameters.AddWithValue("HoCode", If(HttpContext.Current.Session("HoCode"), ""))
            End If
            ObjSqlCommand.CommandText = strSql
            ' The scalar becomes issno, which is reused as PUC_SLNO in the header and every detail
            ' row, as STC_CONVPUCSLNO in the transfer update, and in the returned status.
            issno = ObjSqlCommand.ExecuteScalar

            ' Reads the first row of the purchase-number settings for the trimmed session
            ' StoreCounter; a null or blank purchasenum throws, and the Catch block rolls back and
            ' logs.
            Dim dsettings As DataTable = GetPurchaseNO(Trim(HttpContext.Current.Session("StoreCounter")))
            If Not IsDBNull(dsettings.Rows(0)("purchasenum")) AndAlso Len(Trim(dsettings.Rows(0)("purchasenum"))) > 0 Then
                purno = Trim(dsettings.Rows(0)("purchasenum"))
            Else
                Throw New Exception("Unable to generate purchase number(puno)")
            End If


            ' Builds the supplier bill number from the transfer header, for example head-office
            ' code H1 and SI_NO 25 give "H1-Trns25". If the header query found no row, Rows(0)
            ' throws and the Catch block rolls back.
            bill = dtTransferedPharmacy.Rows(0).Item("SUC_TRANSFEREDHOCODE") & "-Trns" & dtTransferedPharmacy.Rows(0).Item("SI_NO")
            Dim dt As DataTable = GetGRNbasedParameters(stcode)
            Dim grnforpostcode As String = "N"
            ' grnforpostcode stays "N" unless the store's GRN parameters return a row; only the
            ' exact value "Y" selects the approval-pending form of the insert below.
            If dt.Rows.Count > 0 Then

                grnforpostcode = dt.Rows(0)("PSC_PURAPPROVALFORPOST")
            End If
            Dim set1 As New SettingsDAL
            ' The financial year comes from today's date, not from the transfer date.
            Dim strFinYear As String = set1.GetFinancialYear(Date.Now.Date)
            ObjSqlCommand.Parameters.Clear()
            strSql = "   Insert into purmast ( "
            strSql += "  PU_NO ,"
            strSql += "  PUC_SLNO	,"
            strSql += "  puc_finyear ,"
            strSql += "  us_code,"
            strSql += "  PUD_DATE ,"
            strSql += "  PUD_RECDATE ,"
            strSql += "  st_code,	"
            strSql += "  SU_CODE, "
            strSql += "   PUC_TYPE ,"
            strSql += "   PUC_BILLNO ,"
            strSql += "  PUD_BILLDATE, "
            strSql += "  PUN_AMOUNT	,"
            strSql += "  pun_tax ,"
            strSql += "  PUN_CESS ,"
            strSql += "  pun_othramt,"
            strSql += "  transferedfrom ,"
            strSql += "   puc_issuetrans ,PUC_MHCODE,"
            ' This column list must match the value list further down. With "Y" only puc_approval
            ' is written. Otherwise the approving user, puc_approval and the approval date are
            ' written, so the purchase is approved at once.
            If grnforpostcode = "Y" Then
                strSql += "     puc_approval"
            Else
                strSql += "  puc_appuscode, "
                strSql += "     puc_approval , "
                strSql += "  puc_appdate "
            End If
            strSql += "   )"
            strSql += "     VALUES ( "
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("PU_NO", If(purno, ""))
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("PUC_SLNO", If(issno, ""))
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("puc_finyear", If(strFinYear, ""))
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("us_code", If(uscode, ""))
            ' PUD_DATE and PUD_RECDATE both get today's date with the time removed.
            strSql += "      TRUNC(sysdate), "
            strSql += "      TRUNC(sysdate), "
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("st_code", If(stcode, ""))
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("SU_CODE", dtTransferedPharmacy.Rows(0).Item("su_code"))
            ' PUC_TYPE is the fixed literal 'R' and uses no parameter slot, so the next parameter
            ' added is the bill number.
            strSql += "      'R', "
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("PUC_BILLNO", If(bill, ""))
            ' The bill date is the transfer's SID_DATE, formatted as dd/MM/yyyy and parsed back by
            ' to_date. It is written into the SQL text, so it uses no placeholder.
            strSql += "     to_date('" & (New ClassDbFunctions).GetDateString(dtTransferedPharmacy.Rows(0).Item("SID_DATE"), "dd/MM/yyyy") & "','dd/mm/yyyy') , "

            ' The transfer amount goes in as literal text. Tax, cess and other amounts are always
            ' zero for a transfer.
            strSql += "      " & dtTransferedPharmacy.Rows(0).Item("PUN_AMOUNT") & ", "
            strSql += "      0, "
            strSql += "      0, "
            strSql += "      0, "
            strSql += "      ?, "
            ObjSqlCommand.Parameters.AddWithValue("transferedfrom", dtTransferedPharmacy.Rows(0).Item("TRANSFEREDFROM"))
            ' puc_issuetrans is always 'Y'. PUC_MHCODE is the session HoCode, converted with
            ' ToString.
            strSql += "      'Y',?, "
            ObjSqlCommand.Parameters.AddWithValue("PUC_MHCODE", HttpContext.Current.Session("HoCode").ToString)

            ' With "Y" the purchase is stored unapproved ('N'). Otherwise the approving user is
            ' the uscode argument, approval is 'Y', and the date is today.
            If grnforpostcode = "Y" Then
                strSql += "      'N' "
            Else
                strSql += "  ?, "
                ObjSqlCommand.Parameters.AddWithValue("puc_appuscode", If(uscode, ""))
                strSql += "      'Y', "
                strSql += "  TRUNC(sysdate) "
            End If

            strSql += "     )"
            ObjSqlCommand.CommandText = strSql

            Dim intStatus As Integer = ObjSqlCommand.ExecuteNonQuery()


            ' Counts only the detail lines actually inserted, giving 1, 2, 3 and so on; it feeds
            ' both ITC_SLNO and pdn_order.
            Dim slno1 As Integer = 0

            For Each dr As DataRow In dtGRNDetl.Rows
                If Not IsDBNull(dr("IT_CODE")) Then
                    slno1 = slno1 + 1
                    ObjSqlCommand.Parameters.Clear()
                    ' Oracle TO_CHAR with format '000' pads the counter to three digits with a
                    ' leading sign space, for example 3 gives " 003". The Trim on ITC_SLNO below
                    ' turns this into "003".
                    strSql = " Select TO_CHAR('" & slno1 & "','000') from DUAL "
                    ObjSqlCommand.CommandText = strSql
                    Dim itemslno As Object = ObjSqlCommand.ExecuteScalar
                    ' Checks that the item exists in MEDDESC. No row or a null result rolls back
                    ' the whole conversion, including the purmast header already inserted, and
                    ' returns "I".
                    strSql = " Select it_code from MEDDESC WHERE MEDDESC.IT_CODE=? "
                    ObjSqlCommand.CommandText = strSql
                    ObjSqlCommand.Parameters.AddWithValue("IT_CODE", dr("IT_CODE"))
                    Dim itcheck As Object = ObjSqlCommand.ExecuteScalar
                    If IsDBNull(itcheck) Or itcheck Is Nothing Then

                        ObjSqlTransaction.Rollback()
                        ObjSqlConnection.Close()

                        Return "I"
                    End If
                    ' Clears the IT_CODE parameter from the check query; without this it would
                    ' take the first placeholder position of the insert.
                    ObjSqlCommand.Parameters.Clear()
                    strSql = "   Insert into PURDETL ( "
                    strSql += "  PU_NO 	,"
                    strSql += "  PUD_DATE	,"
                    strSql += "  PUC_SLNO ,	"
                    strSql += "  itc_batchno ,"
                    strSql += "  ITD_EXPDATE	,"
                    strSql += "  ITC_PURTYPE,"
                    strSql += "  PDN_QTY, "
                    strSql += "  ITC_FRETYPE,"
                    strSql += "  PDN_FREE ,"
                    strSql += "  PDN_RATE	,"
                    strSql += "  PDN_TAXAMT ,"
                    strSql += "  ITC_MRPTYPE	,"
                    strSql += "  ITN_MRP	,"
                    strSql += "  ITN_ORIGINALMRP,"
                    strSql += "  IT_CODE	,"
                    strSql += "  ITN_STRIP	,"
                    strSql += "  ITN_PACK	,"
                    strSql += "  st_code	,"
                    strSql += "  SU_CODE	,"
                    strSql += "  PDC_TYPE ,"
                    strSql += "  ITC_SLNO, "
                    strSql += "  pdn_order	,"
                    strSql += "  pun_cess ,"
                    strSql += "  pdn_stval	,"
                    strSql += "   TX_CODE,PUC_MHCODE "
                    strSql += "   )"
                    strSql += "     VALUES ( "
                    strSql += "      ?, "
                    ObjSqlCommand.Parameters.AddWithValue("PU_NO", If(purno, ""))
                    strSql += "      TRUNC(sysdate), "
                    strSql += "      ?, "
                    ObjSqlCommand.Parameters.AddWithValue("PUC_SLNO", If(issno, ""))
                    strSql += "      ?, "
                    ' DBNull detail values are replaced by an empty string before binding.
                    ObjSqlCommand.Parameters.AddWithValue("itc_batchno", If(IsDBNull(dr("ITC_BATCHNO")), "", dr("ITC_BATCHNO")))
                    ' A present expiry date goes into the SQL as a to_date literal in dd/mm/yyyy
                    ' form and takes no placeholder.
                    strSql += "      " & If(IsDBNull(dr("itd_expdate")), "", "  to_date('" & (New ClassDbFunctions).GetDateString(dr("itd_expdate"), "dd/MM/yyyy") & "','dd/mm/yyyy')") & " , "
                    ' Each transferred line gets fixed values: purchase type 'N', free type 'N',
                    ' free quantity 0 and tax amount 0.
                    strSql += "      'N', "
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("PDN_QTY", If(IsDBNull(dr("sin_qty")), "", dr("sin_qty")))
                    strSql += "      'N', "
                    strSql += "      0, "
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("PDN_RATE", If(IsDBNull(dr("itn_prate")), "", dr("itn_prate")))
                    strSql += "      0, "
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("ITC_MRPTYPE", If(IsDBNull(dr("itc_mrptype")), "", dr("itc_mrptype")))

                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("ITN_MRP", If(IsDBNull(dr("ITN_MRP")), "", dr("ITN_MRP")))
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("ITN_ORIGINALMRP", If(IsDBNull(dr("ITN_ORIGINALMRP")), "", dr("ITN_ORIGINALMRP")))
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("IT_CODE", If(IsDBNull(dr("IT_CODE")), "", dr("IT_CODE")))
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("ITN_STRIP", If(IsDBNull(dr("ITN_STRIP")), "", dr("ITN_STRIP")))
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("ITN_PACK", If(IsDBNull(dr("ITN_PACK")), "", dr("ITN_PACK")))
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("st_code", If(stcode, ""))
                    strSql += "     ?, "
                    ObjSqlCommand.Parameters.AddWithValue("SU_CODE", dtTransferedPharmacy.Rows(0).Item("su_code"))
                    ' PDC_TYPE is the literal 'D', followed by the trimmed three-digit ITC_SLNO.
                    strSql += "     'D' , "
                    strSql += "     ? , "
                    ObjSqlCommand.Parameters.AddWithValue("ITC_SLNO", Trim(itemslno))
                    ' pdn_order is the same counter as ITC_SLNO without padding, for example '3'
                    ' against "003"; pun_cess is 0.
                    strSql += "     '" & slno1 & "' , "
                    strSql += "      0, "
                    strSql += "     ? , "
                    ' The stock value column gets the purchase rate again, so PDN_RATE and
                    ' pdn_stval are equal for every line.
                    ObjSqlCommand.Parameters.AddWithValue("pdn_stval", If(IsDBNull(dr("itn_prate")), "", dr("itn_prate")))
                    ' The last two placeholders take the txcode argument, which is the same for
                    ' every line, and the session HoCode.
                    strSql += "      ?,?) "
                    ObjSqlCommand.Parameters.AddWithValue("TX_CODE", If(txcode, ""))
                    ObjSqlCommand.Parameters.AddWithValue("PUC_MHCODE", HttpContext.Current.Session("HoCode").ToString)
                    ObjSqlCommand.CommandText = strSql
                    Dim rowdetl As Integer = ObjSqlCommand.ExecuteNonQuery()


                Else
                    ' A detail line without IT_CODE stops the conversion: the header and any lines
                    ' already inserted are rolled back, and the caller gets "I".
                    ObjSqlTransaction.Rollback()
                    ObjSqlConnection.Close()

                    Return "I"
                End If


            Next



            ' Marks the transfer as converted using the same serial and head-office key as the
            ' first read. It records the store, the new purchase serial, the full sysdate
            ' timestamp (time kept, unlike the TRUNC dates above) and the user, and sets STC_MARK
            ' to 'Y'.
            ObjSqlCommand.Parameters.Clear()
            strSql = "UPDATE STOCKTRANSFER "
            strSql += "SET STC_CONVSTCODE       = ?, "
            ObjSqlCommand.Parameters.AddWithValue("STC_CONVSTCODE", If(stcode, ""))
            strSql += "  STC_CONVPUCSLNO        = ?, "
            ObjSqlCommand.Parameters.AddWithValue("STC_CONVPUCSLNO", If(issno, ""))
            strSql += "  STD_CONVDT             = sysdate, "
            strSql += "  STC_CONVUSCODE         = ?, "
            ObjSqlCommand.Parameters.AddWithValue("STC_CONVUSCODE", If(uscode, ""))
            strSql += "  STC_MARK               = 'Y' "
            strSql += "WHERE SIC_SLNO           = ? "
            ObjSqlCommand.Parameters.AddWithValue("SIC_SLNO", If(slno, ""))
            strSql += "AND SUC_TRANSFEREDHOCODE = ?"
            ObjSqlCommand.Parameters.AddWithValue("SUC_TRANSFEREDHOCODE", If(hocode, ""))
            ObjSqlCommand.CommandText = strSql
            Dim intUpdateorder As Integer = ObjSqlCommand.ExecuteNonQuery()
            ' Commits only after the header, every detail line and the transfer update have
            ' succeeded.
            ObjSqlTransaction.Commit()
            ObjSqlConnection.Close()

            ' For example, a serial of "1234" gives the status "T1234".
            strStatus = "T" & Trim(issno)

            Return strStatus
        Catch ex As Exception
            ' Rolls back any uncommitted work and then logs the method name, the message and the
            ' request URL.
            If ObjSqlTransaction IsNot Nothing Then ObjSqlTransaction.Rollback()
            objSettings.SaveTextToFile("Method : " _
                                               + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " _
                                               + Reflection.MethodBase.GetCurrentMethod().Name _
                                               + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally

            ' Runs on every path, including the early "I" returns, which close the connection
            ' before returning.
            ObjSqlCommand.Dispose()
            ObjSqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object. True means no matching stock line was
    ''' found, or at least one line has a quantity of zero or less. False means every line still has
    ''' stock. Nothing means an exception was logged.
    ''' </summary>
    Public Function CheckGRNIssued(ByVal PucSlno As String)
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim qty As Decimal
        Try
            ' Uses the class's shared _sqlCon and _OleDbCommand rather than local objects, and
            ' disposes both in the Finally block.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSql = "     SELECT PURDETL.ITC_BATCHNO , "
            strSql += "       PURDETL.ITD_EXPDATE , "
            strSql += "       PURDETL.ITC_PURTYPE , "
            strSql += "       PURDETL.PDN_QTY , "
            strSql += "       PURDETL.ITC_FRETYPE , "
            strSql += "       PURDETL.PDn_FREE , "
            strSql += "       PURDETL.PDN_RATE , "
            strSql += "       PURDETL.PDN_TAXAMT , "
            strSql += "       PURDETL.PDN_DISPER , "
            strSql += "       PURDETL.PDN_DISAMT , "
            strSql += "       PURDETL.ITC_MRPTYPE , "
            strSql += "       PURDETL.ITN_MRP , "
            strSql += "       PURDETL.ITN_ORIGINALMRP , "
            strSql += "       PURDETL.ITN_STRIP , "
            strSql += "       PURDETL.PUD_DATE, "
            strSql += "       PURDETL.IT_CODE , "
            strSql += "       PURDETL.pdC_TYPE , "
            strSql += "       PURDETL.ITN_PACK , "
            strSql += "       PURDETL.PDC_DOCNO , "
            strSql += "       PURDETL.puc_SLNO , "
            strSql += "       PURDETL.PDD_DOCDT , "
            strSql += "       PURDETL.pdn_TAXPER , "
            strSql += "       PURDETL.TX_CODE , "
            strSql += "       PURDETL.PDC_CANCEL , "
            strSql += "       PURDETL.ITC_SLNO , "
            strSql += "       PURDETL.ITC_FLAG , "
            strSql += "       PURDETL.MCC_BATCHRQD , "
            ' docno is a fixed column of blanks, returned only so the result set has that column.
            strSql += "       '          ' docno, "
            strSql += "       PURDETL.su_Code , "
            strSql += "       PURDETL.ST_CODE , "
            strSql += "       NVL(PSTMEDSTOCK.ITN_QTY,0.00)ITN_QTY, "
            strSql += "       NVL(PSTMEDSTOCK.ITN_PRATE,0.00)ITN_PRATE, "
            strSql += "       NVL(PSTMEDSTOCK.ITN_MRP,0.00)ITN_MRP, "
            strSql += "       PSTMEDSTOCK.itc_docno, "
            strSql += "       PSTMEDSTOCK.it_code , "
            strSql += "       PSTMEDSTOCK.itc_slno , "
            strSql += "       PSTMEDSTOCK.itC_DOCTYPE, "
            strSql += "       PSTMEDSTOCK.pdn_barcode "
            strSql += "     FROM PURDETL , "
            strSql += "       pstmedstock "
            strSql += "     WHERE "
            ' Lines are matched to stock where the stock document number equals the purchase
            ' serial, on the same item, item serial and store, with document type 'P'. The store
            ' is the session StoreCounter.
            strSql += "        PURDETL.PUC_SLNO      = ?  "
            strSql += "       AND  PSTMEDSTOCK.st_code     = ?   "
            strSql += "       and PSTMEDSTOCK.itc_docno=PURDETL.PUC_SLNO  "
            strSql += "     AND  PURDETL.it_code         = PSTMEDSTOCK.it_code "
            strSql += "     AND  PURDETL.itc_slno        = PSTMEDSTOCK.itc_slno "
            strSql += "     AND  PURDETL.st_code         = PSTMEDSTOCK.st_code "
            strSql += "     AND  PSTMEDSTOCK.itC_DOCTYPE = 'P'"

            _OleDbCommand.CommandText = strSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("PUC_SLNO", If(PucSlno, ""))
            _OleDbCommand.Parameters.AddWithValue("st_code", If(HttpContext.Current.Session("StoreCounter"), ""))

            Using dr As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using


            If IsNothing(dt) Then
                Return True
            Else
                ' No joined stock line, for example when nothing was posted to pstmedstock for
                ' this serial and store, counts as issued and returns True.
                If dt.Rows.Count = 0 Then
                    Return True
                End If
            End If
            For Each r As DataRow In dt.Rows
                ' Quantity is looked up per stock line by store, item, document number, item
                ' serial and document type. For example, with quantities 5, 0 and 2, the loop
                ' returns True at the second line.
                qty = Me.GetitnqtyInpststock(r("ST_CODE"), r("IT_CODE"), r("itc_docno"), r("itc_slno"), r("itC_DOCTYPE"))

                If qty <= 0 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " _
                                               + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " _
                                               + Reflection.MethodBase.GetCurrentMethod().Name _
                                               + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing after logging the exception.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

End Class
