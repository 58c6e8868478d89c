' Saves one purchase order and all its dependent rows in a single OleDb transaction, and can also
' split unsaved items of an earlier order into a new order. An existing order, identified by a
' non-empty serial number, is updated after an audit row records its old and new type, supplier,
' amount and store. A new order gets generated serial and PO numbers and is inserted. The detail
' lines, each line's charges and the order-level charges are then inserted, updated or deleted
' according to their Saved and Removed flags. After the commit, the terms-and-conditions text is
' replaced over a separate OracleClient connection. The whole body sits in a loop that retries the
' save with the next number when the database rejects a duplicate serial or PO number.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL


#Region "Purchase Order"

    ''' <summary>
    ''' Save The Purchase Order
    ''' </summary>
    Public Function SavePurchaseOrder(ByVal PODTO As PurchaseOrderMasterDTO) As PurchaseOrderMasterDTO
        ' ConnClass supplies the OleDb connection string, the client IP address, the version
        ' number and the SaveTextToFile logging used in the Catch. A single OleDbCommand is reused
        ' for every statement in the method, so each step overwrites CommandText and clears
        ' Parameters before binding its own values. Leftover parameters from an earlier statement
        ' would otherwise be bound to the wrong placeholders.
        Dim ConnClass As New AppSettings
        Dim cmd As New OleDbCommand
        Dim Myconnection As New OleDbConnection
        Dim dt As New DataTable
        Dim dtable As New DataTable
        Dim strSql As String = ""
        ' st is the transaction opened on each pass of the loop. Every statement from the audit
        ' insert to the copied order charges runs inside it. They are therefore committed together
        ' by st.Commit, or rolled back together in the general Catch, and the database never holds
        ' a master without its detail lines from a failed save.
        Dim st As OleDbTransaction
        ' itemcode gathers a quoted, comma-separated list of every detail item code visited in the
        ' detail loop, including lines flagged as removed. The close-and-split step later uses it
        ' as a NOT IN list to find lines of the original order that this save does not carry.
        Dim itemcode As String = ""
        ' After the detail loop, commomothchrg holds the POC_REMARK of the last detail line it
        ' visited. The split step writes that same remark onto every line it copies into the new
        ' order.
        Dim commomothchrg As Object
        ' strPoc carries a serial number worked out in the Catch block into the next pass of the
        ' loop. The insert branch consumes it and resets it to empty the first time it reads it,
        ' so a later pass asks the database for a number again.
        Dim strPoc As String = ""
        Dim strNewString As String = ""
        Dim UserNameOS As String
        ' strPO plays the same role for the PO number. The Catch fills it after a duplicate PO
        ' number error, and the insert branch uses it once before clearing it.
        Dim strPO As String = ""
        ' Each pass opens the connection and starts a fresh transaction. A pass ends with Return,
        ' either the saved object or Nothing after a general failure. For the two duplicate-number
        ' errors recognised in the Catch, it ends with Continue While so the save is attempted
        ' again with an incremented number.
        While True
            Myconnection.ConnectionString = ConnClass.GetConnectionString
            Myconnection.Open()
            cmd.Connection = Myconnection
            st = Myconnection.BeginTransaction()
            ' OleDb requires this assignment. A command on a connection with a pending local
            ' transaction fails to execute unless its Transaction property points at that
            ' transaction.
            cmd.Transaction = st
            Try
                With PODTO
                    ' A non-empty serial number means the order already exists in PORDMAST and is
                    ' updated in place. An empty one sends the order to the insert branch, which
                    ' produces the serial and PO numbers. Both retry paths in the Catch clear
                    ' POCSLNO, so a retried save always goes through the insert branch.
                    If .POCSLNO.Trim.Length > 0 Then

                        ' Environment.UserName is the account of the process running this code,
                        ' not the web user. It is stored in apc_osuser of the audit row, while the
                        ' application user goes into US_CODE.
                        UserNameOS = Environment.UserName

                        ' The stored type is read before the master update runs, so the audit text
                        ' can show the value before the change next to the incoming PODTO.TYPE.
                        ' When no row has this serial, ExecuteScalar returns Nothing.
                        strSql = " Select POC_TYPE from PORDMAST where POC_SLNO='" & PODTO.POCSLNO.Trim & "'"
                        cmd.CommandText = strSql

                        Dim objvar As Object
                        objvar = cmd.ExecuteScalar()
                        Dim Status1 As String = "" 'POC_TYPE
                        ' Each one-letter stored type code is turned into a word for the audit
                        ' text. For example, a stored "B" gives "BALANCE". A code other than S, P,
                        ' I, B or R, or a missing row, leaves Status1 empty, and the before text
                        ' then starts directly with the bracket.
                        If objvar = "S" Then
                            Status1 = "STOCK"
                        ElseIf objvar = "P" Then
                            Status1 = "SPECIFIC"
                        ElseIf objvar = "I" Then
                            Status1 = "INITIAL"
                        ElseIf objvar = "B" Then
                            Status1 = "BALANCE"
                        ElseIf objvar = "R" Then
                            Status1 = "REPEAT"
                        End If
                        Dim Status As String = "" 'PODTO.Type
                        ' The same mapping is applied to the incoming type and gives the "after"
                        ' side of the audit text. The stored and incoming values can differ when
                        ' the user changes the order type.
                        If PODTO.TYPE = "S" Then
                            Status = "STOCK"
                        ElseIf PODTO.TYPE = "P" Then
                            Status = "SPECIFIC"
                        ElseIf PODTO.TYPE = "I" Then
                            Status = "INITIAL"
                        ElseIf PODTO.TYPE = "B" Then
                            Status = "BALANCE"
                        ElseIf PODTO.TYPE = "R" Then
                            Status = "REPEAT"
                        End If
                        ' The amount stored before this save is the "before" value of the audit
                        ' text, and the incoming NETAMOUNT is the "after" value.
                        strSql = " Select PON_AMOUNT from PORDMAST where POC_SLNO='" & PODTO.POCSLNO.Trim & "'"
                        cmd.CommandText = strSql
                        Dim AmendAmt As Object 'PON_AMOUNT
                        AmendAmt = cmd.ExecuteScalar()
                        strSql = ""
                        ' The supplier name currently linked to the order is found through the
                        ' SU_CODE held on its PORDMAST row, because the incoming SUCODE may
                        ' already name a different supplier.
                        strSql = "  SELECT SUC_NAME  FROM supplier  WHERE SU_CODE=(Select SU_CODE from PORDMAST where POC_SLNO='" & PODTO.POCSLNO.Trim & "')  "
                        cmd.CommandText = strSql
                        Dim Incharge As Object   'SUC_NAME
                        Incharge = cmd.ExecuteScalar()

                        strSql = ""

                        ' The supplier name for the incoming SUCODE fills the "after" side. When
                        ' nothing has changed, it matches the name read just above.
                        strSql = "  SELECT SUC_NAME  FROM supplier  WHERE SU_CODE='" & PODTO.SUCODE.Trim & "'  "
                        cmd.CommandText = strSql
                        Dim Incharge1 As Object 'SUC_NAME
                        Incharge1 = cmd.ExecuteScalar()

                        ' The creator stored on the order goes into CREATED_US_CODE of the audit
                        ' row, while US_CODE records the user making this change.
                        strSql = "select us_code from pordmast where poc_slno='" & PODTO.POCSLNO.Trim & "'"
                        cmd.CommandText = strSql
                        Dim usercode As Object 'us_code
                        usercode = cmd.ExecuteScalar()
                        Dim ho As Object

                        ' The store table that GetStore returns for the session's HoCode is
                        ' filtered to the row whose ST_CODE matches the order's store, and its
                        ' PSC_DESC is used in both halves of the audit text. When no row matches,
                        ' indexing with (0) raises an exception, which reaches the general Catch.
                        ' The whole save is then rolled back and Nothing is returned. Running this
                        ' needs HttpContext.Current, that is, a live web request with session
                        ' state.
                        ho = GetStore(HttpContext.Current.Session("HoCode"), "", "", "").Select("[ST_CODE]='" & PODTO.STCODE & "'")(0)("PSC_DESC")

                        ' The audit row records a modification ('M') of a 'PURCHASE ORDER' under
                        ' module 'PS'. It is written before the master update inside the same
                        ' transaction, so it persists only if the whole save commits.
                        strNewString = " INSERT INTO APPLOG (APC_MODULE, "
                        strNewString = strNewString & "                    APD_DATE, "
                        strNewString = strNewString & "                    APC_DOCNO, "
                        strNewString = strNewString & "                    APD_DOCDATE, "
                        strNewString = strNewString & "                    APC_TYPE, "
                        strNewString = strNewString & "                    APC_BEFORE, "
                        strNewString = strNewString & "                    APC_ACTION, "
                        strNewString = strNewString & "                    APC_AFTER, "
                        strNewString = strNewString & "                    PT_NO, "
                        strNewString = strNewString & "                    US_CODE, "
                        strNewString = strNewString & "                    APC_REASON, "
                        strNewString = strNewString & "                    CREATED_US_CODE, "
                        strNewString = strNewString & "                    apc_mhcode, "
                        strNewString = strNewString & "                    apc_machine, "
                        strNewString = strNewString & "                    apc_osuser, "
                        strNewString = strNewString & "                    apc_modulefrom) "
                        strNewString = strNewString & "     VALUES ('PS', " ' APC_MODULE
                        strNewString = strNewString & "             SYSDATE, " ' APD_DATE
                        strNewString = strNewString & "             '" & PODTO.PONO.Trim & "', " ' APC_DOCNO
                        ' Dates are formatted with the invariant culture as dd/MM/yyyy and read by
                        ' TO_DATE with the same mask. The thread's regional settings therefore
                        ' cannot change the day and month order that reaches the database.
                        strNewString = strNewString & "             TO_DATE ('" & PODTO.PODDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), " ' APD_DOCDATE
                        strNewString = strNewString & "             'PURCHASE ORDER', " ' APC_TYPE
                        ' The two placeholders are bound by position to parBefore and then
                        ' parAfter, added below. OleDb ignores the "?" names and matches values
                        ' strictly in the order they are added to Parameters.
                        strNewString = strNewString & "             ?, " ' APC_BEFORE
                        strNewString = strNewString & "             'M', " ' APC_ACTION
                        strNewString = strNewString & "             ?, " ' APC_AFTER
                        strNewString = strNewString & "             '" & PODTO.PONO.Trim & "', " ' PT_NO
                        strNewString = strNewString & "             '" & PODTO.US_CODE & "', " ' US_CODE
                        strNewString = strNewString & "             '', "                      ' APC_REASON
                        strNewString = strNewString & "             '" & usercode & "', "         ' CREATED_US_CODE
                        ' The last four values fill apc_mhcode, apc_machine with the client IP,
                        ' apc_osuser with the process account, and apc_modulefrom with the text
                        ' "Store Ver. " followed by the configured version number.
                        strNewString = strNewString & "             '" & PODTO.POC_MHCODE.Trim & "', "


                        strNewString = strNewString & "                 '" & ConnClass.GetClientIPAddress & "',"
                        strNewString = strNewString & "                 '" & UserNameOS.Trim & "',"
                        strNewString = strNewString & "               'Store Ver. " & ConnClass.GetVersionNumber.ToString & "'"
                        strNewString = strNewString & "               )"


                        cmd.CommandText = strNewString
                        ' Parameters are cleared because the reused command may still hold values
                        ' from earlier statements. Only the two audit values must remain for this
                        ' insert.
                        cmd.Parameters.Clear()

                        Dim parBefore As New OleDbParameter("?", OleDbType.VarChar)
                        ' The before text joins the type word, the supplier name in brackets, the
                        ' stored amount and the store description. For example, STOCK, supplier X,
                        ' 1500 and store Main give "STOCK(X)1500( Main )". The after text has two
                        ' spaces inside its last bracket, so the same values give "STOCK(X)1500(
                        ' Main )".
                        parBefore.Value = Status1 & "(" & Incharge & ")" & AmendAmt & "( " & ho & " )"
                        cmd.Parameters.Add(parBefore)

                        Dim parAfter As New OleDbParameter("?", OleDbType.VarChar)
                        parAfter.Value = Status & "(" & Incharge1 & ")" & PODTO.NETAMOUNT & "(  " & ho & " )"
                        cmd.Parameters.Add(parAfter)

                        cmd.ExecuteNonQuery()

                        ' The update rewrites the editable master columns of the existing row,
                        ' found by POC_SLNO. Free-text columns use "?" placeholders, while codes
                        ' and amounts are spliced into the text. PO_NO, POC_TYPE, the order date
                        ' and the reference, quotation and enquiry numbers and dates are not
                        ' touched, so they keep the values given at insert.
                        strSql = " UPDATE ""PORDMAST"" "
                        strSql = strSql & "   SET ""POC_REPNAME"" = ?,"
                        ' Amounts here are written inside quotes, and the database converts them
                        ' to numbers. The text produced by each value's ToString must therefore
                        ' read as a number to the database.
                        strSql = strSql & "       ""PON_AMOUNT"" = '" & PODTO.NETAMOUNT & "', "
                        strSql = strSql & "       ""POC_GSTSUPPLIER"" = '" & PODTO.RegisteredSupplier & "', "
                        strSql = strSql & "       ""PON_IGSTAMT"" = '" & PODTO.IGSTAMT & "', "
                        strSql = strSql & "       ""PON_CGSTAMT"" = '" & PODTO.CGSTAMT & "', "
                        strSql = strSql & "       ""PON_SGSTAMT"" = '" & PODTO.SGSTAMT & "', "
                        strSql = strSql & "       ""POC_IGSTBILL"" = '" & PODTO.InterStateGST & "', "
                        strSql = strSql & "       ""ST_CODE"" = '" & PODTO.STCODE.Trim & "', "
                        strSql = strSql & "       ""POC_DELIVERY"" = ?,"
                        strSql = strSql & "       ""POC_PAYMENT"" = ?,"
                        strSql = strSql & "       ""POC_REMARK"" = ?,"
                        strSql = strSql & "       ""POC_DISPATCH"" = ?,"
                        strSql = strSql & "       ""POC_BUDGET"" = ?,"
                        strSql = strSql & "       ""PUR_PATH"" = ?,"
                        strSql = strSql & "       ""PDN_EXRATE"" = '" & PODTO.PDN_EXRATE & "', "
                        strSql = strSql & "       ""PON_CESS"" = '" & PODTO.PON_CESS & "', "
                        strSql = strSql & "       ""SU_CODE""='" & PODTO.SUCODE.Trim & "',"
                        strSql = strSql & "       ""PON_TAXAMT"" = '" & PODTO.PON_TAXAMT & "', "
                        strSql = strSql & "       ""POC_REQHOCODE"" = '" & PODTO.REQFOR & "', "
                        strSql = strSql & "       ""MF_CODE"" = '" & PODTO.MF_CODE.Trim & "', "
                        strSql = strSql & "       ""PM_CODE"" = '" & PODTO.PM_CODE.Trim & "', "
                        strSql = strSql & "       ""POD_VALIDUPTO"" = TO_DATE ('" & PODTO.POD_VALIDUPTO.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        ' For a Date value, comparing with Nothing tests for the default value,
                        ' DateTime.MinValue. An unset expected delivery date is stored as the
                        ' database's current date instead of that default.
                        If (PODTO.pod_edd) = Nothing Then
                            strSql = strSql & "       ""POD_EDD"" = sysdate, "
                        Else
                            strSql = strSql & "POD_EDD=TO_DATE ('" & PODTO.pod_edd.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        End If
                        ' PON_ITOTHRAMT and PON_OTHRAMT are spliced without quotes, so an empty or
                        ' non-numeric text form would break the statement's syntax rather than
                        ' just its value.
                        strSql = strSql & "       ""POC_PRIORTYPE"" = '" & PODTO.POC_PRIORITY & "',PON_ITOTHRAMT=" & PODTO.PON_ITOTHRAMT & ",PON_OTHRAMT=" & PODTO.PON_OTHRAMT & ","
                        strSql = strSql & " POC_INFORMSUPPLIER='" & PODTO.InformedtoSupplier & "' "
                        strSql = strSql & "       ,""POC_SPECIALAPPROVALREQ"" = '" & PODTO.POC_SPECIALAPPROVALREQ.Trim & "' "
                        'Added on 09-12-2016
                        strSql = strSql & " ,Poc_Itemdetails = ?,Poc_AdvanceDetails = ?,Pon_Advamount  = " & PODTO.AdvanceAmount & ","
                        strSql = strSql & " Poc_Workorder = ?"
                        strSql = strSql & " WHERE ""POC_SLNO"" = '" & PODTO.POCSLNO.Trim & "' "
                        cmd.CommandText = strSql

                        ' The update text has ten placeholders, and the ten parameters below are
                        ' added in the same order: REPNAME, DELIVERY, PAYMENT, REMARK, DISPATCH,
                        ' BUDGET, PUR_PATH, item details, advance details and work order. Adding,
                        ' removing or moving a "?" column requires the same change to this
                        ' sequence.
                        cmd.Parameters.Clear()
                        ' Parameters are used so that apostrophes in the remarks are saved

                        Dim par5 As New OleDbParameter("?", OleDbType.VarChar)
                        par5.Value = PODTO.REPNAME
                        cmd.Parameters.Add(par5)

                        Dim par2 As New OleDbParameter("?", OleDbType.VarChar)
                        par2.Value = PODTO.DELIVERY
                        cmd.Parameters.Add(par2)

                        Dim par4 As New OleDbParameter("?", OleDbType.VarChar)
                        par4.Value = PODTO.PAYMENT
                        cmd.Parameters.Add(par4)

                        Dim par8 As New OleDbParameter("?", OleDbType.VarChar)
                        par8.Value = PODTO.REMARK
                        cmd.Parameters.Add(par8)

                        Dim par3 As New OleDbParameter("?", OleDbType.VarChar)
                        par3.Value = PODTO.DISPATCH
                        cmd.Parameters.Add(par3)

                        Dim par1 As New OleDbParameter("?", OleDbType.VarChar)
                        par1.Value = PODTO.BUDGET
                        cmd.Parameters.Add(par1)

                        Dim parPODPATH As New OleDbParameter("?", OleDbType.VarChar)
                        parPODPATH.Value = PODTO.PUR_PATH
                        cmd.Parameters.Add(parPODPATH)

                        Dim parItemDetails As New OleDbParameter("?", OleDbType.VarChar)
                        ' If(x, "") substitutes empty text when the property is Nothing, so the
                        ' placeholder always receives a value and the column is set to empty text.
                        parItemDetails.Value = If(PODTO.ItemDetails, "")
                        cmd.Parameters.Add(parItemDetails)

                        Dim parAdvanceDetails As New OleDbParameter("?", OleDbType.VarChar)
                        parAdvanceDetails.Value = If(PODTO.AdvanceDetails, "")
                        cmd.Parameters.Add(parAdvanceDetails)

                        Dim parWorkorder As New OleDbParameter("?", OleDbType.VarChar)
                        parWorkorder.Value = If(PODTO.Workorder, "")
                        cmd.Parameters.Add(parWorkorder)

                        cmd.ExecuteNonQuery()
                    Else

                        ' A serial carried over from a failed pass is reused exactly once.
                        ' Otherwise FB_LAST_POSLNO returns one from the year of the machine
                        ' running this code and the POC_MHCODE. The result is written back into
                        ' PODTO, so the caller sees it in the returned object.
                        If strPoc.Trim.Length > 0 Then
                            PODTO.POCSLNO = strPoc.Trim
                            strPoc = ""
                        Else
                            strSql = "select FB_LAST_POSLNO(" & System.DateTime.Now.ToString("yyyy") & ",'" & PODTO.POC_MHCODE.Trim & "') from dual"
                            cmd.CommandText = strSql
                            PODTO.POCSLNO = cmd.ExecuteScalar

                        End If

                        ' For Retrying the PO Number
                        If strPO.Trim.Length > 0 Then
                            ' A PO number carried over from a duplicate-number failure is reused
                            ' once. Otherwise gen_porderno generates one for the order's store.
                            ' Like the serial, it is stored in PODTO and reaches the caller
                            ' through the returned object.
                            PODTO.PONO = strPO.Trim
                            strPO = ""
                        Else
                            strSql = " select  gen_porderno('" & PODTO.STCODE & "') from dual "
                            cmd.CommandText = strSql
                            PODTO.PONO = cmd.ExecuteScalar
                        End If

                        ' The new master row starts with POC_CANCEL and POC_CLOSE as NULL. It has
                        ' thirteen placeholders, filled in this order: REPNAME; DELIVERY, PAYMENT,
                        ' REMARK, DISPATCH, BUDGET, PUR_PATH; REFNO, QUOTNO, ENQUIRYNO; item
                        ' details, advance details, work order. The parameters added below follow
                        ' the same sequence.
                        strSql = " INSERT INTO ""PORDMAST"" (""POD_DATE"", "
                        strSql = strSql & "                        ""SU_CODE"", "
                        strSql = strSql & "                        ""POC_TYPE"", "
                        strSql = strSql & "                        ""POC_REPNAME"", "
                        strSql = strSql & "                        ""POC_CANCEL"", "
                        strSql = strSql & "                        ""PON_AMOUNT"", "
                        strSql = strSql & "                        ""POC_CLOSE"", "
                        strSql = strSql & "                        ""POC_SLNO"", "
                        strSql = strSql & "                        ""PO_NO"", "
                        strSql = strSql & "                        ""US_CODE"", "
                        strSql = strSql & "                        ""POC_FINYEAR"", "
                        strSql = strSql & "                        ""ST_CODE"", "
                        strSql = strSql & "                        ""POC_DELIVERY"", "
                        strSql = strSql & "                        ""POC_PAYMENT"", "
                        strSql = strSql & "                        ""POC_REMARK"", "
                        strSql = strSql & "                        ""POC_DISPATCH"", "
                        strSql = strSql & "                        ""POC_BUDGET"", "
                        strSql = strSql & "                        ""PUR_PATH"", "
                        strSql = strSql & "                        ""MF_CODE"", "
                        strSql = strSql & "                        ""POC_REFNO"", "
                        strSql = strSql & "                        ""POC_QUOTNO"", "
                        strSql = strSql & "                        ""POC_ENQUIRYNO"", "
                        strSql = strSql & "                        ""POD_QUOT_DATE"", "
                        strSql = strSql & "                        ""POD_ENQUIRY_DATE"", "
                        strSql = strSql & "                        ""PDN_EXRATE"", "
                        strSql = strSql & "                        ""PON_CESS"", "
                        strSql = strSql & "                        ""PON_TAXAMT"", "
                        strSql = strSql & "                        ""POC_MHCODE"", "
                        strSql = strSql & "                        ""POD_VALIDUPTO"", "
                        strSql = strSql & "                        ""POC_GSTSUPPLIER"", ""PON_IGSTAMT"", ""PON_CGSTAMT"", ""PON_SGSTAMT"", ""POC_IGSTBILL"", "
                        strSql = strSql & "                        ""POD_EDD"",""POC_PRIORTYPE"",""PON_ITOTHRAMT"",""PON_OTHRAMT"",""POC_REQHOCODE"",POC_INFORMSUPPLIER,POC_SPECIALAPPROVALREQ, "
                        ' Added on 09th Dec 2016
                        strSql = strSql & "                         Poc_Itemdetails,Poc_AdvanceDetails,Pon_Advamount,Poc_Workorder  ) "
                        strSql = strSql & "     VALUES (TO_DATE ('" & PODTO.PODDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        strSql = strSql & "             '" & PODTO.SUCODE.Trim & "', "
                        strSql = strSql & "             '" & PODTO.TYPE & "', "
                        strSql = strSql & "             ?, "
                        strSql = strSql & "             NULL, "
                        ' NETAMOUNT, the exchange rate, cess, tax and GST amounts are spliced
                        ' without quotes in this insert. Their string forms must read as numbers
                        ' to the database, or the statement fails and goes to the general Catch.
                        strSql = strSql & "            " & PODTO.NETAMOUNT & ", "
                        strSql = strSql & "            NULL, "
                        strSql = strSql & "             '" & PODTO.POCSLNO.Trim & "', "
                        strSql = strSql & "             '" & PODTO.PONO.Trim & "', "
                        strSql = strSql & "             '" & PODTO.US_CODE.Trim & "', "
                        ' POC_FINYEAR comes from the caller, while the serial generator above is
                        ' given the calendar year from the local clock. The two values are set
                        ' independently.
                        strSql = strSql & "             '" & PODTO.POCFINYEAR & "', "
                        strSql = strSql & "             '" & PODTO.STCODE.Trim & "', "
                        strSql = strSql & "             ?, "
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             '" & PODTO.MF_CODE.Trim & "', "
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             ?, "
                        strSql = strSql & "             ?,"
                        strSql = strSql & "             TO_DATE ('" & PODTO.POD_QUOT_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        strSql = strSql & "             TO_DATE ('" & PODTO.POD_ENQUIRY_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        strSql = strSql & "             " & PODTO.PDN_EXRATE & ", "
                        strSql = strSql & "            " & PODTO.PON_CESS & ", "
                        strSql = strSql & "            " & PODTO.PON_TAXAMT & ", "
                        strSql = strSql & "             '" & PODTO.POC_MHCODE & "', "
                        ' An unset validity date, the Date default, becomes the database's current
                        ' date. Any other value is written with the dd/MM/yyyy mask.
                        If PODTO.POD_VALIDUPTO = Nothing Then
                            strSql = strSql & " sysdate,"
                        Else
                            strSql = strSql & "             TO_DATE ('" & PODTO.POD_VALIDUPTO.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "

                        End If

                        strSql = strSql & "             '" & PODTO.RegisteredSupplier & "', "
                        strSql = strSql & "            " & PODTO.IGSTAMT & ", "
                        strSql = strSql & "            " & PODTO.CGSTAMT & ", "
                        strSql = strSql & "            " & PODTO.SGSTAMT & ", "
                        strSql = strSql & "             '" & PODTO.InterStateGST & "', "
                        ' An unset expected delivery date follows the same fallback and is stored
                        ' as the database's current date.
                        If PODTO.pod_edd = Nothing Then
                            strSql = strSql & " sysdate,"
                        Else
                            strSql = strSql & "             TO_DATE ('" & PODTO.pod_edd.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        End If
                        strSql = strSql & "             '" & PODTO.POC_PRIORITY & "'," & PODTO.PON_ITOTHRAMT & "," & PODTO.PON_OTHRAMT & ",'" & PODTO.REQFOR & "','" & PODTO.InformedtoSupplier & "','" & PODTO.POC_SPECIALAPPROVALREQ & "',"
                        'Added on 09-12-2016
                        strSql = strSql & "?,?," & PODTO.AdvanceAmount & ",?"
                        strSql = strSql & ")"
                        cmd.CommandText = strSql

                        cmd.Parameters.Clear()

                        ' Parameters are used so that apostrophes in the remarks are saved

                        Dim par9 As New OleDbParameter("?", OleDbType.VarChar)
                        par9.Value = PODTO.REPNAME
                        cmd.Parameters.Add(par9)

                        Dim par7 As New OleDbParameter("?", OleDbType.VarChar)
                        par7.Value = PODTO.DELIVERY
                        cmd.Parameters.Add(par7)

                        Dim par6 As New OleDbParameter("?", OleDbType.VarChar)
                        par6.Value = PODTO.PAYMENT
                        cmd.Parameters.Add(par6)

                        Dim par13 As New OleDbParameter("?", OleDbType.VarChar)
                        par13.Value = PODTO.REMARK
                        cmd.Parameters.Add(par13)

                        Dim par10 As New OleDbParameter("?", OleDbType.VarChar)
                        par10.Value = PODTO.DISPATCH
                        cmd.Parameters.Add(par10)

                        Dim par12 As New OleDbParameter("?", OleDbType.VarChar)
                        par12.Value = PODTO.BUDGET
                        cmd.Parameters.Add(par12)

                        Dim parPODPATH As New OleDbParameter("?", OleDbType.VarChar)
                        parPODPATH.Value = PODTO.PUR_PATH
                        cmd.Parameters.Add(parPODPATH)

                        Dim par11 As New OleDbParameter("?", OleDbType.VarChar)
                        ' REFNO, QUOTNO and ENQUIRYNO are written only when an order is first
                        ' inserted. The update branch leaves them unchanged, and the split step
                        ' copies them from the original master.
                        par11.Value = PODTO.POC_REFNO
                        cmd.Parameters.Add(par11)
                        Dim par22 As New OleDbParameter("?", OleDbType.VarChar)
                        par22.Value = PODTO.POC_QUOTNO
                        cmd.Parameters.Add(par22)
                        Dim par33 As New OleDbParameter("?", OleDbType.VarChar)
                        par33.Value = PODTO.POC_ENQUIRYNO
                        cmd.Parameters.Add(par33)

                        Dim parItemDetails As New OleDbParameter("?", OleDbType.VarChar)
                        parItemDetails.Value = If(PODTO.ItemDetails, "")
                        cmd.Parameters.Add(parItemDetails)
                        Dim parAdvanceDetails As New OleDbParameter("?", OleDbType.VarChar)
                        parAdvanceDetails.Value = If(PODTO.AdvanceDetails, "")
                        cmd.Parameters.Add(parAdvanceDetails)
                        Dim parWorkorder As New OleDbParameter("?", OleDbType.VarChar)
                        parWorkorder.Value = If(PODTO.Workorder, "")
                        cmd.Parameters.Add(parWorkorder)

                        cmd.ExecuteNonQuery()
                        ' When the new order amends an earlier one, the new row records the source
                        ' serial in POC_AMFROMSLNO. Only if POCCLOSE is also "Y" does the source
                        ' row get POC_AMEND and POC_CLOSE set to 'Y' and a forward link
                        ' POC_AMTOSLNO to the new serial, which links the pair in both directions.
                        If PODTO.AmendMendStatus = "Y" Then
                            strSql = " UPDATE PORDMAST "
                            strSql = strSql & "   SET PORDMAST.POC_AMFROMSLNO = '" & PODTO.AmendMendFromSlno.Trim & "' "
                            strSql = strSql & " WHERE PORDMAST.POC_SLNO = '" & PODTO.POCSLNO.Trim & "' "
                            cmd.CommandText = strSql
                            cmd.ExecuteNonQuery()
                            If PODTO.POCCLOSE = "Y" Then
                                strSql = " UPDATE PORDMAST "
                                strSql = strSql & "   SET PORDMAST.POC_AMEND = 'Y', POC_CLOSE = 'Y', POC_AMTOSLNO = '" & PODTO.POCSLNO.Trim & "' "
                                strSql = strSql & " WHERE PORDMAST.POC_SLNO = '" & PODTO.AmendMendFromSlno.Trim & "' "
                                cmd.CommandText = strSql
                                cmd.ExecuteNonQuery()

                            End If
                        End If

                    End If

                    ' Save the Item Details here

                    Dim itemCount As Integer = 0
                    ' Every line in ListDetailDTO is visited whatever its flags. Its item master
                    ' values are refreshed and its code joins itemcode. The flags then choose
                    ' insert, update or delete, and the line's own charges are processed
                    ' afterwards. These steps change the DTO objects the caller passed in.
                    For Each al As PurchaseOrderDetailDTO In PODTO.ListDetailDTO
                        With al
                            Dim dtfillmrp As New DataTable
                            ' MRP, pack and strip are read from the item master meddesc, with nvl
                            ' turning nulls into 0. When the item code is not in meddesc, the line
                            ' keeps the values it already carried.
                            strSql = "select  nvl(MEDDESC.ITN_MRP,0) ITN_MRP,nvl(MEDDESC.ITN_PACK,0) ITN_PACK,nvl(ITN_STRIP,0) ITN_STRIP from meddesc where it_code=?"
                            cmd.CommandText = strSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", al.IT_CODE.Trim)
                            Using drpur As OleDbDataReader = cmd.ExecuteReader
                                dtfillmrp.Load(drpur)
                            End Using
                            If dtfillmrp.Rows.Count > 0 Then
                                .PDN_MRP = dtfillmrp.Rows(0).Item("ITN_MRP")
                                .PON_PACK = dtfillmrp.Rows(0).Item("ITN_PACK")
                                .ITN_STRIP = dtfillmrp.Rows(0).Item("ITN_STRIP")
                            End If
                            strSql = ""
                            commomothchrg = .POC_REMARK 'Approve remarks

                            ' Apostrophes are doubled because the list later becomes string
                            ' literals inside a DataTable.Select expression. For example, codes A1
                            ' and then B'2 build "'A1','B''2',". The trailing comma is trimmed off
                            ' just before the list is used.
                            itemcode = itemcode + "'" + al.IT_CODE.Trim.Replace("'", "''") + "',"
                            ' Saved False with Removed False marks a new line, which is inserted.
                            ' A saved line that is not removed is updated. A removed line is
                            ' deleted by item code and serial, and a line that was never saved but
                            ' is removed still reaches that delete, which then matches no row.
                            If (.Saved = False) And (.Removed = False) Then
                                itemCount = itemCount + 1
                                ' itemCount counts only the lines inserted by this call, so new
                                ' lines are numbered 1, 2, 3 in list order whatever lines already
                                ' exist. For example, a list of saved, new, new gives the two new
                                ' lines PDN_ORDER 1 and 2. Updated lines keep the PDN_ORDER they
                                ' carry.
                                .PDN_ORDER = itemCount
                                strSql = " INSERT INTO ""PORDDETL"" (""IT_CODE"", "
                                strSql = strSql & "                        ""ITC_PURTYPE"", "
                                strSql = strSql & "                        ""PDN_QTY"", "
                                strSql = strSql & "                        ""ITC_FRETYPE"", "
                                strSql = strSql & "                        ""PDN_FREE"", "
                                strSql = strSql & "                        ""PDN_RATE"", "
                                strSql = strSql & "                        ""TX_CODE"", "
                                strSql = strSql & "                        ""PDN_DISPER"", "
                                strSql = strSql & "                        ""PDN_DISAMT"", "
                                strSql = strSql & "                        ""PDN_ORIGINALMRP"", "
                                strSql = strSql & "                        ""T_DLYDATE"", "
                                strSql = strSql & "                        ""PDN_VALUE"", "
                                strSql = strSql & "                        ""POC_SLNO"", "
                                strSql = strSql & "                        ""PDN_SUPQTY"", "
                                strSql = strSql & "                        ""POD_DATE"", "
                                strSql = strSql & "                        ""PO_NO"", "
                                strSql = strSql & "                        ""PDN_SUPFRQTY"", "
                                strSql = strSql & "                        ""POC_CANCEL"", "
                                strSql = strSql & "                        ""ITN_STRIP"", "
                                strSql = strSql & "                        ""PDN_TAXAMT"", "
                                strSql = strSql & "                        ""IN_NO"", "
                                strSql = strSql & "                        ""QU_NO"", "
                                strSql = strSql & "                        ""ST_CODE"", "
                                strSql = strSql & "                        ""PDC_QUOTDOCNO"", "
                                strSql = strSql & "                        ""PDN_MRP"", "
                                strSql = strSql & "                        ""PDN_ORDER"", "
                                strSql = strSql & "                        ""PDN_SPECIFICATION"", "
                                strSql = strSql & "                        ""PON_CESS"", "
                                strSql = strSql & "                        ""POC_MHCODE"", "
                                strSql = strSql & "                        ""PON_PACK"", "
                                strSql = strSql & "                        ""PON_TAXPER"", "
                                strSql = strSql & "                        ""PDN_IGSTAMT"", "
                                strSql = strSql & "                        ""PDN_IGSTPER"", "
                                strSql = strSql & "                        ""PDN_CGSTAMT"", "
                                strSql = strSql & "                        ""PDN_SGSTAMT"", "
                                strSql = strSql & "                        ""PDN_CGSTPER"", "
                                strSql = strSql & "                        ""PDN_SGSTPER"", "
                                strSql = strSql & "                        ""POC_TAXONMRP"",""POC_REMARK"",""PON_OTHRAMT"",""PON_ITOTHRAMT"") "

                                strSql = strSql & "     VALUES (?, "
                                strSql = strSql & "             '" & al.ITC_PURTYPE.ToString.Trim & "', "
                                strSql = strSql & "             '" & al.PDN_QTY & "', "
                                strSql = strSql & "             '" & al.ITC_FRETYPE & "', "
                                strSql = strSql & "             '" & al.PDN_FREE & "', "
                                strSql = strSql & "             '" & al.PDN_RATE & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PDN_DISPER & "', "
                                strSql = strSql & "             '" & al.PDN_DISAMT & "', "
                                strSql = strSql & "             '" & al.PDN_ORIGINALMRP & "', "
                                ' The delivery date is written with the dd/MM/yyyy invariant
                                ' format and matching mask. Each line's POD_DATE repeats the
                                ' master's order date, so both tables carry it.
                                strSql = strSql & "              TO_DATE ('" & al.T_DLYDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                                strSql = strSql & "             '" & al.PDN_VALUE & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PDN_SUPQTY & "', "
                                strSql = strSql & "             TO_DATE ('" & PODTO.PODDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PDN_SUPFRQTY & "', "
                                strSql = strSql & "            NULL, "
                                ' Val reads the leading number of the text and gives 0 for empty
                                ' or non-numeric text. A strip count of "0", "" or text is
                                ' therefore stored as 1. For example, "0" becomes 1, while "10"
                                ' stays "10".
                                If Val(al.ITN_STRIP.Trim) = 0 Then
                                    al.ITN_STRIP = 1
                                End If
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PDN_TAXAMT & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PDN_MRP & "', "
                                strSql = strSql & "             '" & al.PDN_ORDER & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PON_CESS & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & al.PON_PACK & "', "
                                strSql = strSql & "             '" & al.PON_TAXPER & "', "
                                strSql = strSql & "             '" & al.Iamt & "', "
                                strSql = strSql & "             '" & al.Iper & "', "
                                strSql = strSql & "             '" & al.Camt & "', "
                                strSql = strSql & "             '" & al.Samt & "', "
                                strSql = strSql & "             '" & al.Cper & "', "
                                strSql = strSql & "             '" & al.Sper & "', "

                                strSql = strSql & "             '" & al.POC_TAXONMRP & "',?,"
                                strSql = strSql & al.PON_OTHRAMT & "," & al.PON_ITOTHRAMT & ") "
                                cmd.CommandText = strSql
                                ' The insert has twelve placeholders, bound in order: item code,
                                ' tax code, serial, PO number, strip, IN_NO, QU_NO, store,
                                ' quotation document number, specification, POC_MHCODE and remark.
                                ' The serial, PO number, store and POC_MHCODE come from the
                                ' master, so every line shares them.
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", al.IT_CODE.Trim)
                                cmd.Parameters.AddWithValue("?", al.TX_CODE.Trim)
                                cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                cmd.Parameters.AddWithValue("?", PODTO.PONO.Trim)
                                cmd.Parameters.AddWithValue("?", al.ITN_STRIP.Trim)
                                cmd.Parameters.AddWithValue("?", al.IN_NO.Trim)
                                cmd.Parameters.AddWithValue("?", al.QU_NO.Trim)
                                cmd.Parameters.AddWithValue("?", PODTO.STCODE.Trim)
                                cmd.Parameters.AddWithValue("?", al.PDC_QUOTDOCNO.Trim)

                                Dim parSpec As New OleDbParameter("?", OleDbType.VarChar)
                                parSpec.Value = al.PDN_SPECIFICATION.Trim
                                cmd.Parameters.Add(parSpec)
                                cmd.Parameters.AddWithValue("?", PODTO.POC_MHCODE.Trim)

                                Dim parrrr1 As New OleDbParameter("?", OleDbType.VarChar)
                                parrrr1.Value = al.POC_REMARK
                                cmd.Parameters.Add(parrrr1)

                                cmd.ExecuteNonQuery()

                                ' For an amendment, each newly inserted line also marks the same
                                ' item on the source order, AmendMendFromSlno, with POC_AMEND =
                                ' 'Y'. Updated and deleted lines do not mark the source.
                                If PODTO.AmendMendStatus = "Y" Then
                                    strSql = " UPDATE PORDDETL "
                                    strSql = strSql & "   SET POC_AMEND='Y' "
                                    strSql = strSql & " WHERE IT_CODE = ? AND POC_SLNO = ? "
                                    cmd.CommandText = strSql
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("?", If(al.IT_CODE, ""))
                                    cmd.Parameters.AddWithValue("?", PODTO.AmendMendFromSlno.Trim)
                                    cmd.ExecuteNonQuery()
                                End If

                            Else
                                If (.Removed = False) Then
                                    ' The update finds the line by item code and this order's
                                    ' serial, so an item code is expected to appear at most once
                                    ' per order. If several rows match, they all receive the same
                                    ' values. Nine placeholders are bound in order: tax code,
                                    ' serial, PO number, store, POC_MHCODE, specification, remark,
                                    ' then item code and serial for the WHERE clause.
                                    strSql = " UPDATE ""PORDDETL"" "
                                    strSql = strSql & "   SET ""PDN_QTY"" = '" & al.PDN_QTY & "', "
                                    strSql = strSql & "       ""TX_CODE"" = ?, "
                                    strSql = strSql & "       ""PDN_DISAMT"" = '" & al.PDN_DISAMT & "', "
                                    strSql = strSql & "       ""T_DLYDATE"" =  TO_DATE ('" & al.T_DLYDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                                    strSql = strSql & "       ""PDN_VALUE"" = '" & al.PDN_VALUE & "', "
                                    strSql = strSql & "       ""POC_SLNO"" = ?, "
                                    strSql = strSql & "       ""POD_DATE"" =  TO_DATE ('" & PODTO.PODDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                                    strSql = strSql & "       ""PO_NO"" = ?, "
                                    strSql = strSql & "       ""PDN_TAXAMT"" = '" & al.PDN_TAXAMT & "', "
                                    strSql = strSql & "       ""ST_CODE"" = ?, "
                                    strSql = strSql & "       ""PDN_ORDER"" = '" & al.PDN_ORDER & "', "
                                    strSql = strSql & "       ""PDN_DISPER"" = '" & al.PDN_DISPER & "', "
                                    strSql = strSql & "       ""PON_CESS"" = '" & al.PON_CESS & "', "
                                    strSql = strSql & "       ""PDN_FREE"" = '" & al.PDN_FREE & "', "
                                    strSql = strSql & "       ""POC_MHCODE"" = ?, "
                                    strSql = strSql & "       ""PON_TAXPER"" = '" & al.PON_TAXPER & "', "
                                    strSql = strSql & "       ""PDN_RATE"" = '" & al.PDN_RATE & "', "
                                    strSql = strSql & "       ""PDN_ORIGINALMRP"" = " & al.PDN_ORIGINALMRP & ", "
                                    strSql = strSql & "       ""PDN_IGSTAMT"" = '" & al.Iamt & "', "
                                    strSql = strSql & "       ""PDN_IGSTPER"" = '" & al.Iper & "', "
                                    strSql = strSql & "       ""PDN_CGSTAMT"" = '" & al.Camt & "', "
                                    strSql = strSql & "       ""PDN_SGSTAMT"" = '" & al.Samt & "', "
                                    strSql = strSql & "       ""PDN_CGSTPER"" = '" & al.Cper & "', "
                                    strSql = strSql & "       ""PDN_SGSTPER"" = '" & al.Sper & "', "
                                    strSql = strSql & "       ""POC_TAXONMRP"" = '" & al.POC_TAXONMRP() & "' ,"
                                    strSql = strSql & "       ""PDN_SPECIFICATION"" = ? ,"
                                    strSql = strSql & "       ""POC_REMARK"" = ?,""PON_OTHRAMT""=" & al.PON_OTHRAMT & ",""PON_ITOTHRAMT""=" & al.PON_ITOTHRAMT & ""
                                    strSql = strSql & " WHERE ""IT_CODE"" = ? AND ""POC_SLNO"" = ? "
                                    cmd.CommandText = strSql
                                    cmd.Parameters.Clear()
                                    ' If(x, "") binds empty text when the tax code, PO number,
                                    ' POC_MHCODE or item code is Nothing, so every placeholder
                                    ' gets a value.
                                    cmd.Parameters.AddWithValue("?", If(al.TX_CODE, ""))
                                    cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                    cmd.Parameters.AddWithValue("?", If(PODTO.PONO, ""))
                                    cmd.Parameters.AddWithValue("?", PODTO.STCODE.Trim)
                                    cmd.Parameters.AddWithValue("?", If(PODTO.POC_MHCODE, ""))
                                    Dim parSpec As New OleDbParameter("?", OleDbType.VarChar)
                                    parSpec.Value = al.PDN_SPECIFICATION.Trim
                                    cmd.Parameters.Add(parSpec)
                                    Dim parr As New OleDbParameter("?", OleDbType.VarChar)
                                    parr.Value = al.POC_REMARK
                                    cmd.Parameters.Add(parr)
                                    cmd.Parameters.AddWithValue("?", If(al.IT_CODE, ""))
                                    cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                    cmd.ExecuteNonQuery()

                                Else
                                    ' Deleting the line removes only its PORDDETL row. Its charges
                                    ' are handled by the charge loop below according to each
                                    ' charge's own flags.
                                    strSql = " delete from   PORDDETL where IT_CODE = ? AND POC_SLNO = ?  "
                                    cmd.CommandText = strSql
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("?", If(al.IT_CODE, ""))
                                    cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                    Dim intdettail As Integer = cmd.ExecuteNonQuery()


                                End If


                            End If

                            'Save Details Other charges for Details 

                            For Each alitem As OtherChargesData In al.ListOtherCharge
                                With alitem


                                    ' Item charges use integer flags compared with 1. A charge
                                    ' neither saved nor removed is inserted; a saved one not
                                    ' removed is updated; a removed one is deleted. Each row is
                                    ' matched by charge code, item code and serial, so a charge
                                    ' code is expected once per item per order.
                                    If (Not .Saved = 1) And (Not .Removed = 1) Then
                                        strSql = "INSERT INTO POITEMCHARGES "
                                        strSql = strSql & "  ( "
                                        strSql = strSql & "    POC_SLNO, "
                                        strSql = strSql & "    IT_CODE, "
                                        strSql = strSql & "    CH_CODE, "
                                        strSql = strSql & "    PON_PER, "
                                        strSql = strSql & "    PON_AMOUNT, "
                                        strSql = strSql & "    POC_CANCEL "
                                        strSql = strSql & "  ) "
                                        strSql = strSql & "  VALUES "
                                        strSql = strSql & "  ( "
                                        strSql = strSql & "?,"
                                        strSql = strSql & "?,"
                                        strSql = strSql & "?,"
                                        ' CHN_PER and CALCAMOUNT are spliced as bare numbers in
                                        ' this insert, while the update below writes them quoted.
                                        ' Either form must produce text the database reads as a
                                        ' number.
                                        strSql = strSql & "" & .CHN_PER & ","
                                        strSql = strSql & "" & .CALCAMOUNT & ","
                                        strSql = strSql & "'N'"
                                        strSql = strSql & "  )"
                                        cmd.CommandText = strSql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                        cmd.Parameters.AddWithValue("?", al.IT_CODE.Trim)
                                        cmd.Parameters.AddWithValue("?", .CH_CODE.Trim)
                                        cmd.ExecuteNonQuery()
                                    ElseIf .Removed <> 1 Then
                                        strSql = " UPDATE POITEMCHARGES "
                                        strSql = strSql & " SET PON_PER  ='" & .CHN_PER & "', "
                                        strSql = strSql & "  PON_AMOUNT ='" & .CALCAMOUNT & "' "
                                        strSql = strSql & " WHERE CH_CODE=? "
                                        strSql = strSql & " AND IT_CODE  =? "
                                        strSql = strSql & " AND POC_SLNO =? "
                                        cmd.CommandText = strSql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("?", .CH_CODE.Trim)
                                        cmd.Parameters.AddWithValue("?", al.IT_CODE.Trim)
                                        cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                        cmd.ExecuteNonQuery()
                                    Else
                                        strSql = " Delete from  POITEMCHARGES "
                                        strSql = strSql & " WHERE CH_CODE=? "
                                        strSql = strSql & " AND IT_CODE  =? "
                                        strSql = strSql & " AND POC_SLNO =? "
                                        cmd.CommandText = strSql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("?", .CH_CODE.Trim)
                                        cmd.Parameters.AddWithValue("?", al.IT_CODE.Trim)
                                        cmd.Parameters.AddWithValue("?", PODTO.POCSLNO.Trim)
                                        Dim inti As Integer = cmd.ExecuteNonQuery()
                                    End If
                                End With
                            Next

                        End With

                    Next
                    ' Order-level charges in PORDOTHR follow the same Saved/Removed rule as item
                    ' charges, but are matched on serial, charge code and store. The inserted
                    ' POD_DATE is taken from the order's validity date, not its order date.
                    For Each al As POCommonOtherChrges In PODTO.LisyOtherCharge
                        Dim alitem As POCommonOtherChrges = al
                        With alitem

                            If (Not .Saved = 1) And (Not .Removed = 1) Then
                                strSql = "INSERT "
                                strSql = strSql & "INTO PORDOTHR "
                                strSql = strSql & "  ( "
                                strSql = strSql & "    POC_SLNO, "
                                strSql = strSql & "    POD_DATE, "
                                strSql = strSql & "    CH_CODE, "
                                strSql = strSql & "    CHC_TYPE, "
                                strSql = strSql & "    PON_AMOUNT, "
                                strSql = strSql & "    POC_CANCEL, "
                                strSql = strSql & "    ST_CODE "
                                strSql = strSql & "  ) "
                                strSql = strSql & "  VALUES "
                                strSql = strSql & "  ( "
                                strSql = strSql & "'" & PODTO.POCSLNO.Trim & "',"
                                ' The result of GetDateString is read with the dd/MM/yyyy mask, so
                                ' the two formats must agree for the charge date to be stored
                                ' correctly.
                                strSql = strSql & " to_date('" & New ClassDbFunctions().GetDateString(PODTO.POD_VALIDUPTO, "dd/MM/yyyy") & "','dd/MM/yyyy'),"
                                strSql = strSql & "'" & .CHCode.Trim & "',"
                                strSql = strSql & "'" & .CHC_TYPE.Trim & "',"
                                ' PON_AMOUNT is spliced unquoted, and POC_CANCEL comes from the
                                ' charge object rather than being forced to 'N' as in the copy
                                ' step further down.
                                strSql = strSql & "" & .PON_AMOUNT & ","
                                strSql = strSql & "'" & .POC_CANCEL & "',"
                                strSql = strSql & "'" & PODTO.STCODE.Trim & "'"
                                strSql = strSql & "  )"
                                cmd.CommandText = strSql
                                cmd.ExecuteNonQuery()
                            ElseIf .Removed <> 1 Then
                                strSql = "UPDATE PORDOTHR "
                                strSql = strSql & "SET PON_AMOUNT=" & .PON_AMOUNT & ""
                                strSql = strSql & " WHERE POC_SLNO='" & PODTO.POCSLNO.Trim & "' "
                                strSql = strSql & "AND CH_CODE   = '" & .CHCode.Trim & "' "
                                strSql = strSql & "AND ST_CODE   ='" & PODTO.STCODE.Trim & "'"
                                cmd.CommandText = strSql
                                cmd.ExecuteNonQuery()
                            Else
                                strSql = "delete from PORDOTHR  "
                                strSql = strSql & "WHERE POC_SLNO='" & PODTO.POCSLNO.Trim & "' "
                                strSql = strSql & "AND CH_CODE   = '" & .CHCode.Trim & "' "
                                strSql = strSql & "AND ST_CODE   ='" & PODTO.STCODE.Trim & "'"
                                cmd.CommandText = strSql
                                Dim inti As Integer = cmd.ExecuteNonQuery()

                            End If
                        End With
                    Next
                    ' POCCLOSE = "Y" starts the split. Lines of the original order, orgPOCSLNO,
                    ' whose item codes are missing from this save's list are copied onto a new
                    ' order with freshly generated serial and PO numbers. That new order copies
                    ' the original master's header and charges. The split runs for updated and
                    ' newly inserted orders alike.
                    If .POCCLOSE = "Y" Then
                        strSql = "select FB_LAST_POSLNO(" & System.DateTime.Now.ToString("yyyy") & ",'" & .POC_MHCODE.Trim & "') from dual"
                        cmd.CommandText = strSql
                        Dim maxid As Object

                        ' maxid is the serial and maxidnew the PO number of the split-off order.
                        ' Neither is written back to PODTO, so the caller receives only the main
                        ' order's numbers.
                        maxid = cmd.ExecuteScalar

                        strSql = " select  gen_porderno('" & .STCODE & "') from dual "
                        cmd.CommandText = strSql
                        Dim maxidnew As Object
                        maxidnew = cmd.ExecuteScalar

                        Dim orgi_podtail As DataTable
                        Dim orgi_podtail_new As New DataTable
                        ' GetPurchaseOrderDetailData and GetPurchaseOrderMasterData are methods of
                        ' this class. The code below reads PORDDETL and PORDMAST column names from
                        ' their tables, so those columns must be present in what they return.
                        orgi_podtail = GetPurchaseOrderDetailData(.orgPOCSLNO.Trim, False)
                        Dim pdnvalamt As Double = 0
                        Dim pdntaxamt As Double = 0
                        Dim pdncessamount As Double = 0
                        Dim pdntaxigst As Double = 0
                        Dim pdntaxcgst As Double = 0
                        Dim pdntaxsgst As Double = 0
                        Dim pdnitemtaxamt As Double = 0
                        Dim pdnothtaxamt As Double = 0
                        ' When itemcode is empty, or no original line falls outside it,
                        ' orgi_podtail_new stays an empty table and nothing is split. The count
                        ' check comes first because CopyToDataTable raises an exception on an
                        ' empty sequence.
                        If orgi_podtail.Rows.Count > 0 Then
                            ' -- Checking in purchase order detail
                            If itemcode.Trim.Length > 0 Then
                                itemcode = itemcode.TrimEnd(",")
                                ' The filter has the form it_code NOT IN('A1','B''2'). The doubled
                                ' apostrophe is how the Select expression reads a quote inside a
                                ' literal.
                                If orgi_podtail.Select("it_code NOT IN(" & itemcode & ")").Count > 0 Then
                                    orgi_podtail_new = orgi_podtail.Select("it_code NOT IN(" & itemcode & ")").CopyToDataTable
                                End If
                            End If

                        End If
                        ' Each summed column from the leftover lines becomes the matching header
                        ' total of the new order. For example, leftover lines with PDN_VALUE 100
                        ' and 250 and PDN_TAXAMT 12 and 30 give a new PON_AMOUNT of 350 and
                        ' PON_TAXAMT of 42. The cess, GST and other-charge totals are built the
                        ' same way.
                        If orgi_podtail_new.Rows.Count > 0 Then
                            For K As Integer = 0 To orgi_podtail_new.Rows.Count - 1
                                pdnvalamt = pdnvalamt + orgi_podtail_new.Rows(K).Item("PDN_VALUE")
                                pdncessamount = pdncessamount + orgi_podtail_new.Rows(K).Item("PON_CESS")
                                pdntaxamt = pdntaxamt + orgi_podtail_new.Rows(K).Item("PDN_TAXAMT")
                                pdntaxigst = pdntaxigst + orgi_podtail_new.Rows(K).Item("PDN_IGSTAMT")
                                pdntaxcgst = pdntaxcgst + orgi_podtail_new.Rows(K).Item("PDN_CGSTAMT")
                                pdntaxsgst = pdntaxsgst + orgi_podtail_new.Rows(K).Item("PDN_SGSTAMT")
                                pdnitemtaxamt = pdnitemtaxamt + orgi_podtail_new.Rows(K).Item("PON_ITOTHRAMT")
                                pdnothtaxamt = pdnothtaxamt + orgi_podtail_new.Rows(K).Item("PON_OTHRAMT")
                            Next
                            ' Save the remaining items under the new po_slno and po_no
                            Dim orgi_pomaster As DataTable
                            ' Header fields come from the first row of the original master, and
                            ' Rows(0) raises an exception when that row is missing. Most text
                            ' columns fall back to empty text when null, while each date becomes
                            ' NULL. The amount, cess, tax and GST columns take the sums above, not
                            ' the original header values.
                            orgi_pomaster = GetPurchaseOrderMasterData(.orgPOCSLNO.Trim)
                            Dim pododate As Object = orgi_pomaster.Rows(0).Item("POD_DATE")
                            Dim podquotdate As Object = orgi_pomaster.Rows(0).Item("POD_QUOT_DATE")
                            Dim podenquirydate As Object = orgi_pomaster.Rows(0).Item("POD_ENQUIRY_DATE")
                            Dim podvaliddate As Object = orgi_pomaster.Rows(0).Item("POD_VALIDUPTO")
                            Dim poeddate As Object = orgi_pomaster.Rows(0).Item("POD_EDD")
                            strSql = " INSERT INTO ""PORDMAST"" (""POD_DATE"", "
                            strSql = strSql & "                        ""SU_CODE"", "
                            strSql = strSql & "                        ""POC_TYPE"", "
                            strSql = strSql & "                        ""POC_REPNAME"", "
                            strSql = strSql & "                        ""POC_CANCEL"", "
                            strSql = strSql & "                        ""PON_AMOUNT"", "
                            strSql = strSql & "                        ""POC_CLOSE"", "
                            strSql = strSql & "                        ""POC_SLNO"", "
                            strSql = strSql & "                        ""PO_NO"", "
                            strSql = strSql & "                        ""US_CODE"", "
                            strSql = strSql & "                        ""POC_FINYEAR"", "
                            strSql = strSql & "                        ""ST_CODE"", "
                            strSql = strSql & "                        ""POC_DELIVERY"", "
                            strSql = strSql & "                        ""POC_PAYMENT"", "
                            strSql = strSql & "                        ""POC_REMARK"", "
                            strSql = strSql & "                        ""POC_DISPATCH"", "
                            strSql = strSql & "                        ""POC_BUDGET"", "
                            strSql = strSql & "                        ""PUR_PATH"", "
                            strSql = strSql & "                        ""MF_CODE"", "
                            strSql = strSql & "                        ""POC_REFNO"", "
                            strSql = strSql & "                        ""POC_QUOTNO"", "
                            strSql = strSql & "                        ""POC_ENQUIRYNO"", "
                            strSql = strSql & "                        ""POD_QUOT_DATE"", "
                            strSql = strSql & "                        ""POD_ENQUIRY_DATE"", "
                            strSql = strSql & "                        ""PDN_EXRATE"", "
                            strSql = strSql & "                        ""PON_CESS"", "
                            strSql = strSql & "                        ""PON_TAXAMT"", "
                            strSql = strSql & "                        ""POC_MHCODE"", "
                            strSql = strSql & "                        ""POD_VALIDUPTO"", "
                            strSql = strSql & "                        ""POC_GSTSUPPLIER"", ""PON_IGSTAMT"", ""PON_CGSTAMT"", ""PON_SGSTAMT"", ""POC_IGSTBILL"", "
                            strSql = strSql & "                        ""POD_EDD"",""POC_PRIORTYPE"",""PON_ITOTHRAMT"",""PON_OTHRAMT"",POC_INFORMSUPPLIER) "
                            strSql = strSql & "  VALUES "
                            strSql = strSql & "  ( "
                            ' Oracle date masks ignore case, so 'dd/mm/yyyy' here reads the same
                            ' day-month-year order as the 'dd/MM/yyyy' used elsewhere.
                            If Not IsDBNull(pododate) Then
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(pododate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                            Else
                                strSql = strSql & " NULL, "
                            End If
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("SU_CODE")), orgi_pomaster.Rows(0).Item("SU_CODE"), "") & "', "
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_TYPE")), orgi_pomaster.Rows(0).Item("POC_TYPE"), "") & "', "
                            strSql = strSql & "             ?, "
                            strSql = strSql & "             NULL, "
                            strSql = strSql & "            " & pdnvalamt & ", "
                            strSql = strSql & "            NULL, "
                            ' maxid and maxidnew are Object values returned by ExecuteScalar. Trim
                            ' is resolved at run time, so both must hold strings.
                            strSql = strSql & "             '" & maxid.Trim & "', "
                            strSql = strSql & "             '" & maxidnew.Trim & "', "
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("US_CODE")), orgi_pomaster.Rows(0).Item("US_CODE"), "") & "', "
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_FINYEAR")), orgi_pomaster.Rows(0).Item("POC_FINYEAR"), "") & "', "
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("ST_CODE")), orgi_pomaster.Rows(0).Item("ST_CODE"), "") & "', "
                            strSql = strSql & "             ?, "
                            strSql = strSql & "             ?,"
                            strSql = strSql & "             ?,"
                            strSql = strSql & "             ?,"
                            strSql = strSql & "             ?,"
                            strSql = strSql & "             ?,"
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("MF_CODE")), orgi_pomaster.Rows(0).Item("MF_CODE"), "") & "', "
                            strSql = strSql & "             ?,"
                            strSql = strSql & "             ?, "
                            strSql = strSql & "             ?,"
                            If Not IsDBNull(podquotdate) Then
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(podquotdate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                            Else
                                strSql = strSql & " NULL, "
                            End If
                            If Not IsDBNull(podenquirydate) Then
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(podenquirydate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                            Else
                                strSql = strSql & " NULL, "
                            End If
                            strSql = strSql & "             " & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("PDN_EXRATE")), orgi_pomaster.Rows(0).Item("PDN_EXRATE"), "") & ", "
                            strSql = strSql & "            " & pdncessamount & ", "
                            strSql = strSql & "            " & pdntaxamt & ", "
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_MHCODE")), orgi_pomaster.Rows(0).Item("POC_MHCODE"), "") & "', "
                            If Not IsDBNull(podvaliddate) Then
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(podvaliddate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                            Else
                                strSql = strSql & " NULL, "
                            End If
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_GSTSUPPLIER")), orgi_pomaster.Rows(0).Item("POC_GSTSUPPLIER"), "") & "', "
                            strSql = strSql & "            " & pdntaxigst & ", "
                            strSql = strSql & "            " & pdntaxcgst & ", "
                            strSql = strSql & "            " & pdntaxsgst & ", "
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_IGSTBILL")), orgi_pomaster.Rows(0).Item("POC_IGSTBILL"), "") & "', "
                            If Not IsDBNull(poeddate) Then
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(poeddate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                            Else
                                strSql = strSql & " NULL, "
                            End If
                            ' InformedtoSupplier comes from the incoming PODTO rather than the
                            ' original master. The new master gets no POC_REQHOCODE,
                            ' special-approval flag, item details, advance details or work order
                            ' columns.
                            strSql = strSql & "             '" & IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_PRIORTYPE")), orgi_pomaster.Rows(0).Item("POC_PRIORTYPE"), "") & "'," & pdnitemtaxamt & "," & pdnothtaxamt & ",'" & .InformedtoSupplier & "')"
                            cmd.CommandText = strSql

                            ' Ten parameters follow in this order: REPNAME; DELIVERY, PAYMENT,
                            ' REMARK, DISPATCH, BUDGET, PUR_PATH; REFNO, QUOTNO, ENQUIRYNO. Each
                            ' is taken from the original master, with null turned into empty text.
                            cmd.Parameters.Clear()

                            ' Parameters are used so that apostrophes in the remarks are saved

                            Dim par1 As New OleDbParameter("?", OleDbType.VarChar)
                            par1.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_REPNAME")), orgi_pomaster.Rows(0).Item("POC_REPNAME"), "")
                            cmd.Parameters.Add(par1)

                            Dim par2 As New OleDbParameter("?", OleDbType.VarChar)
                            par2.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_DELIVERY")), orgi_pomaster.Rows(0).Item("POC_DELIVERY"), "")
                            cmd.Parameters.Add(par2)

                            Dim par3 As New OleDbParameter("?", OleDbType.VarChar)
                            par3.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_PAYMENT")), orgi_pomaster.Rows(0).Item("POC_PAYMENT"), "")
                            cmd.Parameters.Add(par3)

                            Dim par4 As New OleDbParameter("?", OleDbType.VarChar)
                            par4.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_REMARK")), orgi_pomaster.Rows(0).Item("POC_REMARK"), "")
                            cmd.Parameters.Add(par4)

                            Dim par5 As New OleDbParameter("?", OleDbType.VarChar)
                            par5.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_DISPATCH")), orgi_pomaster.Rows(0).Item("POC_DISPATCH"), "")
                            cmd.Parameters.Add(par5)

                            Dim par6 As New OleDbParameter("?", OleDbType.VarChar)
                            par6.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_BUDGET")), orgi_pomaster.Rows(0).Item("POC_BUDGET"), "")
                            cmd.Parameters.Add(par6)

                            Dim parPODPATH As New OleDbParameter("?", OleDbType.VarChar)
                            parPODPATH.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("PUR_PATH")), orgi_pomaster.Rows(0).Item("PUR_PATH"), "")
                            cmd.Parameters.Add(parPODPATH)

                            Dim par7 As New OleDbParameter("?", OleDbType.VarChar)
                            par7.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_REFNO")), orgi_pomaster.Rows(0).Item("POC_REFNO"), "")
                            cmd.Parameters.Add(par7)
                            Dim par111 As New OleDbParameter("?", OleDbType.VarChar)
                            par111.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_QUOTNO")), orgi_pomaster.Rows(0).Item("POC_QUOTNO"), "")
                            cmd.Parameters.Add(par111)
                            Dim par222 As New OleDbParameter("?", OleDbType.VarChar)
                            par222.Value = IIf(Not IsDBNull(orgi_pomaster.Rows(0).Item("POC_ENQUIRYNO")), orgi_pomaster.Rows(0).Item("POC_ENQUIRYNO"), "")
                            cmd.Parameters.Add(par222)
                            cmd.ExecuteNonQuery()

                            ' Save the Item Details here
                            Dim intItemcount As Integer = 0
                            strSql = ""

                            ' For each leftover line, MRP and pack are read fresh from meddesc and
                            ' PDN_ORDER restarts at 1. The serial and PO number are the new ones.
                            ' Store and POC_MHCODE come from PODTO rather than the original line,
                            ' and a strip count of 0 becomes 1.
                            For i As Integer = 0 To orgi_podtail_new.Rows.Count - 1
                                Dim dtfillmrp1 As New DataTable
                                strSql = "select  nvl(MEDDESC.ITN_MRP,0) ITN_MRP,nvl(MEDDESC.ITN_PACK,0) ITN_PACK from meddesc where it_code=?"
                                cmd.CommandText = strSql
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("IT_CODE")))
                                Using drpurr As OleDbDataReader = cmd.ExecuteReader
                                    dtfillmrp1.Load(drpurr)
                                End Using
                                ' PDN_MRP and PON_PACK stay Nothing when the item is missing from
                                ' meddesc. Nothing joins as empty text, so the quoted values
                                ' become ''.
                                Dim PDN_MRP As Object
                                Dim PON_PACK As Object
                                If dtfillmrp1.Rows.Count > 0 Then
                                    PDN_MRP = dtfillmrp1.Rows(0).Item("ITN_MRP")
                                    PON_PACK = dtfillmrp1.Rows(0).Item("ITN_PACK")
                                End If
                                strSql = ""
                                intItemcount = intItemcount + 1

                                Dim tdlydate As Object
                                tdlydate = IIf(Not IsDBNull(orgi_podtail_new.Rows(i).Item("T_DLYDATE")), orgi_podtail_new.Rows(i).Item("T_DLYDATE"), "")
                                strSql = " INSERT INTO ""PORDDETL"" (""IT_CODE"", "
                                strSql = strSql & "                        ""ITC_PURTYPE"", "
                                strSql = strSql & "                        ""PDN_QTY"", "
                                strSql = strSql & "                        ""ITC_FRETYPE"", "
                                strSql = strSql & "                        ""PDN_FREE"", "
                                strSql = strSql & "                        ""PDN_RATE"", "
                                strSql = strSql & "                        ""TX_CODE"", "
                                strSql = strSql & "                        ""PDN_DISPER"", "
                                strSql = strSql & "                        ""PDN_DISAMT"", "
                                strSql = strSql & "                        ""PDN_ORIGINALMRP"", "
                                strSql = strSql & "                        ""T_DLYDATE"", "
                                strSql = strSql & "                        ""PDN_VALUE"", "
                                strSql = strSql & "                        ""POC_SLNO"", "
                                strSql = strSql & "                        ""PDN_SUPQTY"", "
                                strSql = strSql & "                        ""POD_DATE"", "
                                strSql = strSql & "                        ""PO_NO"", "
                                strSql = strSql & "                        ""PDN_SUPFRQTY"", "
                                strSql = strSql & "                        ""POC_CANCEL"", "
                                strSql = strSql & "                        ""ITN_STRIP"", "
                                strSql = strSql & "                        ""PDN_TAXAMT"", "
                                strSql = strSql & "                        ""IN_NO"", "
                                strSql = strSql & "                        ""QU_NO"", "
                                strSql = strSql & "                        ""ST_CODE"", "
                                strSql = strSql & "                        ""PDC_QUOTDOCNO"", "
                                strSql = strSql & "                        ""PDN_MRP"", "
                                strSql = strSql & "                        ""PDN_ORDER"", "
                                strSql = strSql & "                        ""PDN_SPECIFICATION"", "
                                strSql = strSql & "                        ""PON_CESS"", "
                                strSql = strSql & "                        ""POC_MHCODE"", "
                                strSql = strSql & "                        ""PON_PACK"", "
                                strSql = strSql & "                        ""PON_TAXPER"", "
                                strSql = strSql & "                        ""PDN_IGSTAMT"", "
                                strSql = strSql & "                        ""PDN_IGSTPER"", "
                                strSql = strSql & "                        ""PDN_CGSTAMT"", "
                                strSql = strSql & "                        ""PDN_SGSTAMT"", "
                                strSql = strSql & "                        ""PDN_CGSTPER"", "
                                strSql = strSql & "                        ""PDN_SGSTPER"", "
                                strSql = strSql & "                        ""POC_TAXONMRP"",""POC_REMARK"",""PON_OTHRAMT"",""PON_ITOTHRAMT"") "

                                strSql = strSql & "     VALUES (?, "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("ITC_PURTYPE") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_QTY") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("ITC_FRETYPE") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_FREE") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_RATE") & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_DISPER") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_DISAMT") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_ORIGINALMRP") & "', "
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(tdlydate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_VALUE") & "', "
                                ' The serial and PO number of the split-off order are spliced
                                ' here, while the order date is the original master's POD_DATE.
                                ' The copied lines therefore keep the date of the order they came
                                ' from.
                                strSql = strSql & "             '" & maxid.Trim & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_SUPQTY") & "', "
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(pododate), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                                strSql = strSql & "             '" & maxidnew.Trim & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_SUPFRQTY") & "', "
                                strSql = strSql & "            NULL, "
                                Dim itstrip As Object
                                If Val(orgi_podtail_new.Rows(i).Item("ITN_STRIP")) = 0 Then
                                    itstrip = 1
                                Else
                                    itstrip = orgi_podtail_new.Rows(i).Item("ITN_STRIP")
                                End If
                                strSql = strSql & "             '" & itstrip & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PDN_TAXAMT") & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & PDN_MRP & "', "
                                strSql = strSql & "             '" & intItemcount & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PON_CESS") & "', "
                                strSql = strSql & "             ?, "
                                strSql = strSql & "             '" & PON_PACK & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("PON_TAXPER") & "', "
                                strSql = strSql & "             '" & If(Not IsDBNull(orgi_podtail_new.Rows(i).Item("PDN_IGSTAMT")), orgi_podtail_new.Rows(i).Item("PDN_IGSTAMT"), "") & "', "
                                strSql = strSql & "             '" & If(Not IsDBNull(orgi_podtail_new.Rows(i).Item("PDN_IGSTPER")), orgi_podtail_new.Rows(i).Item("PDN_IGSTPER"), "") & "', "
                                strSql = strSql & "             '" & If(Not IsDBNull(orgi_podtail_new.Rows(i).Item("PDN_CGSTAMT")), orgi_podtail_new.Rows(i).Item("PDN_CGSTAMT"), "") & "', "
                                strSql = strSql & "             '" & If(Not IsDBNull(orgi_podtail_new.Rows(i).Item("PDN_SGSTAMT")), orgi_podtail_new.Rows(i).Item("PDN_SGSTAMT"), "") & "', "
                                strSql = strSql & "             '" & If(Not IsDBNull(orgi_podtail_new.Rows(i).Item("PDN_CGSTPER")), orgi_podtail_new.Rows(i).Item("PDN_CGSTPER"), "") & "', "
                                strSql = strSql & "             '" & If(Not IsDBNull(orgi_podtail_new.Rows(i).Item("PDN_SGSTPER")), orgi_podtail_new.Rows(i).Item("PDN_SGSTPER"), "") & "', "
                                strSql = strSql & "             '" & orgi_podtail_new.Rows(i).Item("POC_TAXONMRP") & "',?," & orgi_podtail_new.Rows(i).Item("PON_OTHRAMT") & "," & orgi_podtail_new.Rows(i).Item("PON_ITOTHRAMT") & ") "

                                cmd.CommandText = strSql
                                ' Nine placeholders are bound in order: item code, tax code,
                                ' IN_NO, QU_NO, store, quotation document number, specification,
                                ' POC_MHCODE and remark. The remark is commomothchrg, the last
                                ' remark seen in the detail loop, so every copied line shares it.
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("IT_CODE")))
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("TX_CODE")))
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("IN_NO")))
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("QU_NO")))
                                cmd.Parameters.AddWithValue("?", PODTO.STCODE.Trim)
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("PDC_QUOTDOCNO")))
                                Dim parSpec As New OleDbParameter("?", OleDbType.VarChar)
                                parSpec.Value = orgi_podtail_new.Rows(i).Item("PDN_SPECIFICATION")
                                cmd.Parameters.Add(parSpec)
                                cmd.Parameters.AddWithValue("?", PODTO.POC_MHCODE.Trim)
                                Dim parRemark As New OleDbParameter("?", OleDbType.VarChar)
                                parRemark.Value = commomothchrg
                                cmd.Parameters.Add(parRemark)

                                cmd.ExecuteNonQuery()

                                Dim itmchrg As New DataTable
                                strSql = ""
                                ' The line's charges on the original order are read by item code
                                ' and original serial, then inserted under the new serial with
                                ' POC_CANCEL 'N' and their percentage and amount unchanged.
                                strSql = "select IT_CODE,CH_CODE,PON_PER,PON_AMOUNT,POC_CANCEL from POITEMCHARGES where IT_CODE=? and POC_SLNO=?"
                                cmd.CommandText = strSql
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", Convert.ToString(orgi_podtail_new.Rows(i).Item("IT_CODE")))
                                cmd.Parameters.AddWithValue("?", .orgPOCSLNO.Trim)
                                Using drpurr As OleDbDataReader = cmd.ExecuteReader
                                    itmchrg.Load(drpurr)
                                End Using
                                For j As Integer = 0 To itmchrg.Rows.Count - 1
                                    strSql = "INSERT INTO POITEMCHARGES "
                                    strSql = strSql & "  ( "
                                    strSql = strSql & "    POC_SLNO, "
                                    strSql = strSql & "    IT_CODE, "
                                    strSql = strSql & "    CH_CODE, "
                                    strSql = strSql & "    PON_PER, "
                                    strSql = strSql & "    PON_AMOUNT, "
                                    strSql = strSql & "    POC_CANCEL "
                                    strSql = strSql & "  ) "
                                    strSql = strSql & "  VALUES "
                                    strSql = strSql & "  ( "
                                    strSql = strSql & "'" & maxid.Trim & "',"
                                    strSql = strSql & "?,"
                                    strSql = strSql & "?,"
                                    strSql = strSql & "" & itmchrg.Rows(j).Item("PON_PER") & ","
                                    strSql = strSql & "" & itmchrg.Rows(j).Item("PON_AMOUNT") & ","
                                    strSql = strSql & "'N'"
                                    strSql = strSql & "  )"
                                    cmd.CommandText = strSql
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("?", Convert.ToString(itmchrg.Rows(j).Item("IT_CODE")))
                                    cmd.Parameters.AddWithValue("?", Convert.ToString(itmchrg.Rows(j).Item("CH_CODE")))
                                    cmd.ExecuteNonQuery()
                                Next
                            Next
                            strSql = ""
                            Dim purothsl_n As New DataTable
                            ' Every order-level charge of the original order is copied to the new
                            ' serial as it stands, with its own date, type, amount and store, and
                            ' marked not cancelled. Amounts are not scaled to the subset of lines
                            ' that moved.
                            strSql = "select POD_DATE,CH_CODE,CHC_TYPE,PON_AMOUNT,POC_CANCEL,ST_CODE from PORDOTHR where POC_SLNO='" & .orgPOCSLNO.Trim & "'"
                            cmd.CommandText = strSql
                            Using drpurr As OleDbDataReader = cmd.ExecuteReader
                                purothsl_n.Load(drpurr)
                            End Using
                            For j As Integer = 0 To purothsl_n.Rows.Count - 1
                                ' Save other charges data onto the new pono
                                strSql = "INSERT "
                                strSql = strSql & "INTO PORDOTHR "
                                strSql = strSql & "  ( "
                                strSql = strSql & "    POC_SLNO, "
                                strSql = strSql & "    POD_DATE, "
                                strSql = strSql & "    CH_CODE, "
                                strSql = strSql & "    CHC_TYPE, "
                                strSql = strSql & "    PON_AMOUNT, "
                                strSql = strSql & "    POC_CANCEL, "
                                strSql = strSql & "    ST_CODE "
                                strSql = strSql & "  ) "
                                strSql = strSql & "  VALUES "
                                strSql = strSql & "  ( "
                                strSql = strSql & "'" & maxid.Trim & "',"
                                strSql = strSql & "            to_date('" & New ClassDbFunctions().GetDateString(CDate(purothsl_n.Rows(j).Item("POD_DATE")), "dd/MM/yyyy") & "','dd/mm/yyyy'), "
                                strSql = strSql & "'" & purothsl_n.Rows(j).Item("CH_CODE") & "',"
                                strSql = strSql & "'" & purothsl_n.Rows(j).Item("CHC_TYPE") & "',"
                                strSql = strSql & "'" & purothsl_n.Rows(j).Item("PON_AMOUNT") & "',"
                                strSql = strSql & "'N',"
                                strSql = strSql & "'" & purothsl_n.Rows(j).Item("ST_CODE") & "'"
                                strSql = strSql & "  )"
                                cmd.CommandText = strSql
                                cmd.ExecuteNonQuery()
                            Next
                        End If
                    End If
                End With

                ' Commit covers every statement above. The OleDb connection is closed right after,
                ' and the terms step below uses its own OracleClient connection and transaction,
                ' so an error there cannot undo the order data already committed.
                st.Commit()
                Myconnection.Close()

                ' The terms text is replaced, not merged. Any POTERMSTEMPLATE row for the serial
                ' is deleted, then one row is inserted with the text bound to :TermsAndConditions.
                ' OracleClient binds named, colon-prefixed parameters, unlike the positional "?"
                ' used with OleDb above.
                If PODTO.IncludePOTermsAndConditions = "Y" Then
                    strSql = ""
                    Dim UpdateConnection As New OracleConnection
                    Dim oraCmd As New OracleCommand
                    oraCmd.Parameters.Clear()
                    ' GetConnectionStringForFunc supplies the string for the OracleClient
                    ' connection, kept apart from the OleDb string used for the main transaction.
                    UpdateConnection.ConnectionString = ConnClass.GetConnectionStringForFunc
                    UpdateConnection.Open()
                    oraCmd.Connection = UpdateConnection
                    Dim OraTrans As OracleTransaction
                    OraTrans = UpdateConnection.BeginTransaction
                    oraCmd.Transaction = OraTrans
                    Dim CNTIns As Integer
                    strSql = "select count(*) from POTERMSTEMPLATE where POC_SLNO = '" & PODTO.POCSLNO & "' "
                    oraCmd.CommandText = strSql
                    ' The count only decides whether a DELETE is needed. ExecuteScalar's result is
                    ' converted to Integer on assignment.
                    CNTIns = oraCmd.ExecuteScalar()
                    If CNTIns > 0 Then
                        strNewString = "DELETE FROM POTERMSTEMPLATE  WHERE POC_SLNO = '" & PODTO.POCSLNO & "'"
                        oraCmd.CommandText = strNewString
                        oraCmd.ExecuteNonQuery()
                    End If

                    strSql = " INSERT INTO POTERMSTEMPLATE (POC_SLNO, POC_TEMPLATE) values('" & PODTO.POCSLNO.Trim & "',:TermsAndConditions) "
                    oraCmd.CommandText = strSql
                    oraCmd.Parameters.AddWithValue("TermsAndConditions", PODTO.POTermsAndConditions)
                    oraCmd.ExecuteNonQuery()
                    OraTrans.Commit()
                    UpdateConnection.Close()
                End If
                ' The returned object is the same instance the caller passed in. It now carries
                ' the generated serial and PO number, plus the MRP, pack, strip and order values
                ' set on its detail lines.
                Return PODTO

            Catch ex As Exception
                ' A message mentioning PR_PORDMAST is taken to mean the serial already exists. The
                ' next serial is the first four characters plus the numeric value of everything
                ' from the seventh character, incremented and padded to six digits. For example,
                ' "ABCD01000041" gives "ABCD" + "000042" = "ABCD000042". Clearing POCSLNO sends
                ' the retry into the insert branch, which takes strPoc.
                If ex.Message.Contains("PR_PORDMAST") = True Then
                    strPoc = (PODTO.POCSLNO.Trim.Substring(0, 4) & (Val(PODTO.POCSLNO.Substring(6)) + 1).ToString.PadLeft(6, "0"))
                    PODTO.POCSLNO = ""
                    ' Each retry is written to the log with the method name and the number that
                    ' will be tried next.
                    ConnClass.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & MethodInfo.GetCurrentMethod.Name & ", Retry with new number " & strPoc, Nothing, "", "")
                    Continue While
                End If

                ' Retry with the next PO number when the generated one already exists

                If ex.Message.Contains("PORDM_PONO") = True Then
                    ' A message mentioning PORDM_PONO is taken to mean the PO number already
                    ' exists. For example, "000123" gives Val 123, plus 1, padded to "000124".
                    ' POCSLNO is cleared as well, so the next pass also asks FB_LAST_POSLNO for a
                    ' new serial.
                    strPO = (Val(PODTO.PONO.Trim) + 1).ToString.PadLeft(6, "0")
                    PODTO.POCSLNO = ""
                    ConnClass.SaveTextToFile("PharmacyStoreDAL ; Method Name : " & MethodInfo.GetCurrentMethod.Name & ", Retry with new number " & strPO, Nothing, "", "")
                    Continue While

                End If

                ' Any other error is logged with the exception, the request URL and the class
                ' name, and the transaction is rolled back. The method then returns Nothing, so
                ' callers must check for Nothing to detect a failed save.
                ConnClass.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                st.Rollback()
                Return Nothing
            Finally
                ' Finally runs on every exit from the Try, including Return and Continue While.
                ' The command and connection are disposed at the end of each pass.
                cmd.Dispose()
                Myconnection.Dispose()
            End Try
        End While
    End Function

#End Region

End Class
