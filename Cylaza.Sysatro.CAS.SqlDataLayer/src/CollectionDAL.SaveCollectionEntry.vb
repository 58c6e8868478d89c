' Records a payment collection against one billing or refund record, choosing the target table
' from the module name passed in and writing cash, card and cheque details, plus an online-payment
' key for two of the modules. Each module branch builds an UPDATE statement piece by piece and
' appends each value to a list in the same order as its positional placeholders. The shared code
' after the branch binds that list and runs the update. The inpatient procedure call, the main
' update and, for outpatient billing, two visit-table updates all run on one connection inside one
' transaction, which is committed only at the end. Any exception, including an update that touches
' no row, rolls the transaction back, is written to the log file, and becomes a False result
' instead of propagating to the caller.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Partial Public Class CollectionDAL


     ''' <summary>
     ''' mdl selects the table and column family to update. billCollectionDto supplies every value,
     ''' and its BMC_SLNO is used as the serial-number key for every table, whatever its column
     ''' prefix. The method returns True only after a successful commit; every failure path returns
     ''' False, so callers must check the result rather than expect an exception.
     ''' </summary>
     Public Function SaveCollectionEntry(ByVal mdl As String, ByVal billCollectionDto As BillCollectionDto) As Boolean

        ' Stays Nothing until BeginTransaction succeeds; the Catch block relies on that to decide
        ' whether there is anything to roll back.
        Dim sqltrxCollction As OleDbTransaction
        Dim strSQL As String
        ' Holds the procedure call text used by the two branches that can post against an
        ' inpatient number.
        Dim strProcSQL As String
        ' Holds the update values in exactly the order their ? placeholders appear in strSQL.
        ' OleDb binds parameters by position, not by name, so each Add must stay paired with the
        ' SQL fragment appended just before it.
        Dim sqlParams As New List(Of Object)
        Dim ocmdCollction As New OleDbCommand
        Dim OconCollction As New OleDbConnection
        ' Supplies both the connection string and the log-file writer used in the Catch block.
        Dim objAppSettings As New AppSettings
        Dim rowCount As Integer


        Try

            ' The connection must be open before BeginTransaction can be called on it.
            OconCollction.ConnectionString = objAppSettings.GetConnectionString
            OconCollction.Open()
            ocmdCollction.Connection = OconCollction
            sqltrxCollction = OconCollction.BeginTransaction()
            ' ADO.NET refuses to execute a command on a connection with a pending local
            ' transaction unless the command's Transaction is set, so this assignment must come
            ' before any ExecuteNonQuery below.
            ocmdCollction.Transaction = sqltrxCollction


            ' The comparison is against the exact module text, so a caller passing a differently
            ' worded name matches no branch.
            Select Case mdl

                Case "Pharmacy Billing"


                    ' The pharmacy tables mark the record as not cancelled with 'N', while every
                    ' other branch sets its cancel column to NULL. The base fragment ends without
                    ' a trailing comma, so each optional block below opens with a leading comma
                    ' instead.
                    strSQL = "UPDATE PBILLMAST SET BMC_CANCEL='N',"
                    strSQL = strSQL & "BMC_COLLCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    ' sysdate is evaluated by the database server, so the collection time comes
                    ' from the server clock rather than the application's, and it consumes no
                    ' parameter.
                    strSQL = strSQL & "BMD_COLLDATE= sysdate, "
                    strSQL = strSQL & "BMC_COLLUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "BMN_PCOLLEDCASH = ?,"
                    ' CASHAMT is the cash handed over, CASHSETTLED the cash applied, and CASHRET
                    ' the change; the code only copies them and does not check that they agree.
                    sqlParams.Add(billCollectionDto.CASHAMT)
                    strSQL = strSQL & "BMN_CASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHSETTLED)
                    strSQL = strSQL & "BMN_PBALANCECASHRETURN= ? "
                    sqlParams.Add(billCollectionDto.CASHRET)
                    ' The card columns are written only when a positive card amount is present;
                    ' zero or a negative amount leaves any existing card data untouched. With cash
                    ' only, this branch binds 6 values: five base values plus the serial number. A
                    ' card payment adds 8, a cheque adds 8 more, and an online key adds 1, so the
                    ' maximum is 23.
                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",BMN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "BMC_CARDNO= ?, "
                        ' Apostrophes are stripped and surrounding spaces trimmed, so " AB'12 " is
                        ' stored as "AB12". A Nothing card number throws here and ends in the
                        ' Catch block with a False result.
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        ' TO_DATE parses the bound text with the mask 'dd/MM/yyyy'. Oracle masks
                        ' are not case-sensitive, so MM here means the month, just as it does in
                        ' the .NET format string on the next line.
                        strSQL = strSQL & "BMD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        ' InvariantCulture fixes the slash separator and digits regardless of the
                        ' server thread's culture, so the text always matches the TO_DATE mask.
                        ' For example, the fifth day of the third month becomes "05/03/" followed
                        ' by the four-digit year.
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "BMC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_PCARDAPPCODE= ?, "
                        ' RECEIPTNO is stored in the card approval-code column in this branch.
                        sqlParams.Add(billCollectionDto.RECEIPTNO.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BMC_SWBKCODE= ? "
                        sqlParams.Add(billCollectionDto.BMC_SWBKCODE)
                    End If
                    ' As with the card block, the cheque columns are set only for a positive
                    ' cheque amount, and both blocks can apply together when a payment is split.
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",BMN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "BMC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "BMD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "BMC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_NAME= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_BANKTRANSTYPE=?, "
                        sqlParams.Add(billCollectionDto.BMC_BANKTRANSTYPE)
                        strSQL = strSQL & "BP_CODE=?,"
                        sqlParams.Add(billCollectionDto.BP_CODE)
                        strSQL = strSQL & "BKC_CODE=? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    ' The online-payment key is written only when it is non-empty, so an earlier
                    ' key is never overwritten with blank.
                    If Not String.IsNullOrEmpty(billCollectionDto.OnlinePayementKey) Then
                        strSQL = strSQL & ",OPC_KEY=? "
                        sqlParams.Add(billCollectionDto.OnlinePayementKey)
                    End If

                    ' The WHERE clause is appended last, which keeps its serial-number value as
                    ' the final entry in sqlParams, matching the last placeholder.
                    strSQL = strSQL & " WHERE BMC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)

                    ' In Visual Basic, a Nothing string compares equal to "", so both a missing
                    ' and an empty inpatient number skip the procedure call. The call runs here,
                    ' before the main UPDATE, on the same command and transaction, so a later
                    ' failure rolls it back along with the rest.
                    If billCollectionDto.IPNO <> "" Then
                        ' The procedure receives the inpatient number and the collected cash
                        ' amount; the 'B' and 0 arguments are fixed literals in this call.
                        strProcSQL = "begin proc_collcash_upd(?,?,'B',0); End;"
                        ocmdCollction.CommandText = strProcSQL
                        ' Clearing here keeps parameters from any earlier use of the command out
                        ' of the procedure call. The shared code clears the collection again
                        ' before binding the update values.
                        ocmdCollction.Parameters.Clear()
                        ocmdCollction.Parameters.AddWithValue("?", billCollectionDto.IPNO)
                        ocmdCollction.Parameters.AddWithValue("?", billCollectionDto.CASHAMT)
                        ocmdCollction.ExecuteNonQuery()
                    End If


                ' Return branches record only the settled cash: they have no collected-cash or
                ' change columns, no online-payment key and no inpatient procedure call.
                Case "Pharmacy Return"


                    ' The same serial-number field, BMC_SLNO, is used as the key for the return
                    ' table.
                    strSQL = "UPDATE MRETMAST SET MRC_CANCEL='N',"
                    strSQL = strSQL & "MRC_RETCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "MRD_RETDATE= sysdate, "
                    strSQL = strSQL & "MRC_RETUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "MRN_CASH = ? "
                    sqlParams.Add(billCollectionDto.CASHSETTLED)

                    ' The pharmacy return card block has no approval-code column, so it binds 7
                    ' values instead of the 8 bound in the billing branches.
                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",MRN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "MRC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "MRC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "MRD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "MRC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BMC_SWBKCODE= ? "
                        sqlParams.Add(billCollectionDto.BMC_SWBKCODE)
                    End If
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",MRN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "MRC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "MRD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "MRC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "MRC_NAME= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                        strSQL = strSQL & "MRC_BANKTRANSTYPE=?, "
                        sqlParams.Add(billCollectionDto.BMC_BANKTRANSTYPE)
                        strSQL = strSQL & "BP_CODE=?,"
                        sqlParams.Add(billCollectionDto.BP_CODE)
                        strSQL = strSQL & "BKC_CODE=? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    strSQL = strSQL & " WHERE MRC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)


                ' This branch mirrors "Pharmacy Billing" against BILLMAST, with unprefixed column
                ' names and a NULL cancel flag.
                Case "Billing"


                    strSQL = "UPDATE BILLMAST SET BMC_CANCEL= NULL,"
                    strSQL = strSQL & "BMC_COLLCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "BMD_COLLDATE= sysdate, "
                    strSQL = strSQL & "BMC_COLLUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "BMN_COLLEDCASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHAMT)
                    strSQL = strSQL & "BMN_CASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHSETTLED)
                    strSQL = strSQL & "BMN_BALANCECASHRETURN= ? "
                    sqlParams.Add(billCollectionDto.CASHRET)
                    ' The card block binds the same 8 values in the same order as the pharmacy
                    ' billing branch, with RECEIPTNO going to BMC_CARDAPPCODE.
                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",BMN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "BMC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "BMD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "BMC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_CARDAPPCODE= ?, "
                        sqlParams.Add(billCollectionDto.RECEIPTNO.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BMC_SWBKCODE= ? "
                        sqlParams.Add(billCollectionDto.BMC_SWBKCODE)
                    End If
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",BMN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "BMC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "BMD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "BMC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_NAME= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                        strSQL = strSQL & "BMC_BANKTRANSTYPE=?, "
                        sqlParams.Add(billCollectionDto.BMC_BANKTRANSTYPE)
                        strSQL = strSQL & "BP_CODE=?,"
                        sqlParams.Add(billCollectionDto.BP_CODE)
                        strSQL = strSQL & "BKC_CODE=? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    ' As in pharmacy billing, the key is added only when present.
                    If Not String.IsNullOrEmpty(billCollectionDto.OnlinePayementKey) Then
                        strSQL = strSQL & ",OPC_KEY=? "
                        sqlParams.Add(billCollectionDto.OnlinePayementKey)
                    End If
                    strSQL = strSQL & " WHERE BMC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)

                    ' This branch uses the same procedure call with the same arguments as pharmacy
                    ' billing, also run before the main update inside the transaction.
                    If billCollectionDto.IPNO <> "" Then
                        strProcSQL = "begin proc_collcash_upd(?,?,'B',0); End;"
                        ocmdCollction.CommandText = strProcSQL
                        ocmdCollction.Parameters.Clear()
                        ocmdCollction.Parameters.AddWithValue("?", billCollectionDto.IPNO)
                        ocmdCollction.Parameters.AddWithValue("?", billCollectionDto.CASHAMT)
                        ocmdCollction.ExecuteNonQuery()
                    End If


                ' REFUNDBILLMAST columns use the RF prefix, and the return-side columns record the
                ' counter and user under RETCNCODE and RETUSCODE.
                Case "Billing Return"


                    strSQL = "UPDATE REFUNDBILLMAST SET RFC_CANCEL= NULL,"
                    strSQL = strSQL & "RFC_RETCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "RFD_RETDATE= sysdate, "
                    strSQL = strSQL & "RFC_RETUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "RFN_CASH = ? "
                    sqlParams.Add(billCollectionDto.CASHSETTLED)

                    ' In this branch the card block ends with BKC_CODE rather than a switch bank
                    ' code.
                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",RFN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "RFC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RFC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "RFD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RFC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BKC_CODE= ?"
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    ' The bank name goes to RFC_BANKNAME here, while the billing branches use a
                    ' NAME column.
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",RFN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "RFC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "RFD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RFC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RFC_BANKNAME= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                        strSQL = strSQL & "RFC_BANKTRANSTYPE=?, "
                        sqlParams.Add(billCollectionDto.BMC_BANKTRANSTYPE)
                        strSQL = strSQL & "BP_CODE=?,"
                        sqlParams.Add(billCollectionDto.BP_CODE)
                        strSQL = strSQL & "BKC_CODE=? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    strSQL = strSQL & " WHERE RFC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)


                ' Outpatient receipts are the only module that triggers the visit-table updates
                ' after the main update succeeds.
                Case "OP Billing"

                    strSQL = "UPDATE RECEIPTMAST SET RPC_CANCEL= NULL,"
                    strSQL = strSQL & "RPC_COLLCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "RPD_COLLDATE= sysdate, "
                    strSQL = strSQL & "RPC_COLLUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "RPN_COLLEDCASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHAMT)
                    strSQL = strSQL & "RPN_CASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHSETTLED)
                    strSQL = strSQL & "RPN_BALANCECASHRETURN= ? "
                    sqlParams.Add(billCollectionDto.CASHRET)

                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",RPN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "RPC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RPC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "RPD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RPC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "RPC_CARDAPPCODE= ?, "
                        sqlParams.Add(billCollectionDto.RECEIPTNO.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "RPC_SWBKCODE= ?"
                        sqlParams.Add(billCollectionDto.BMC_SWBKCODE)
                    End If
                    ' The cheque number column in RECEIPTMAST is RPC_NO rather than a CHQNO
                    ' column.
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",RPN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "RPC_NO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "RPD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RPC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RPC_NAME= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                        strSQL = strSQL & "RPC_BANKTRANSTYPE = ?, "
                        sqlParams.Add(billCollectionDto.BMC_BANKTRANSTYPE)
                        strSQL = strSQL & "BP_CODE = ?, "
                        sqlParams.Add(billCollectionDto.BP_CODE)
                        strSQL = strSQL & "BKC_CODE = ? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    strSQL = strSQL & " WHERE RPC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)


                ' This branch has the same statement shape as "Billing Return", but it runs
                ' against REFUNDRECEIPTMAST, keyed by RFC_SLNO.
                Case "OP Return"


                    strSQL = "UPDATE REFUNDRECEIPTMAST SET RFC_CANCEL= NULL,"
                    strSQL = strSQL & "RFC_RETCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "RFD_RETDATE= sysdate, "
                    strSQL = strSQL & "RFC_RETUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "RFN_CASH = ? "
                    sqlParams.Add(billCollectionDto.CASHSETTLED)

                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",RFN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "RFC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RFC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "RFD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RFC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BKC_CODE= ?"
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",RFN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "RFC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "RFD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RFC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RFC_BANKNAME= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                        strSQL = strSQL & "RFC_BANKTRANSTYPE=?, "
                        sqlParams.Add(billCollectionDto.BMC_BANKTRANSTYPE)
                        strSQL = strSQL & "BP_CODE=?,"
                        sqlParams.Add(billCollectionDto.BP_CODE)
                        strSQL = strSQL & "BKC_CODE=? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    strSQL = strSQL & " WHERE RFC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)


                ' In OPBILLMAST the cancel column is OPN_CANCEL; like the other non-pharmacy
                ' branches, it is cleared to NULL.
                Case "OP Consolidate"


                    strSQL = "UPDATE OPBILLMAST SET OPN_CANCEL= NULL,"
                    strSQL = strSQL & "OPC_COLLCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "OPD_COLLDATE= sysdate, "
                    strSQL = strSQL & "OPC_COLLUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "OPN_COLLEDCASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHAMT)
                    strSQL = strSQL & "OPN_CASH = ?,"
                    sqlParams.Add(billCollectionDto.CASHSETTLED)
                    strSQL = strSQL & "OPN_BALANCECASHRETURN= ? "
                    sqlParams.Add(billCollectionDto.CASHRET)

                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",OPN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "OPC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "OPC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "OPD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        ' The authorisation code column written in this table is named
                        ' BMC_CCAUTHCODE, unlike the OPC prefix of its neighbours.
                        strSQL = strSQL & "BMC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "OPC_CARDAPPCODE= ?, "
                        sqlParams.Add(billCollectionDto.RECEIPTNO.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "OPC_SWBKCODE= ? "
                        sqlParams.Add(billCollectionDto.BMC_SWBKCODE)
                    End If
                    ' This cheque block binds only 5 values and writes no transfer type, BP_CODE
                    ' or BKC_CODE.
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",OPN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "OPC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "OPD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "OPC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "OPC_BANK= ? "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                    End If
                    strSQL = strSQL & " WHERE OPC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)

                ' Consolidated outpatient refunds use the RO prefix on OPBILLREFUNDMAST and are
                ' keyed by ROC_SLNO.
                Case "OP Consolidate Return"

                    strSQL = "UPDATE OPBILLREFUNDMAST SET ROC_CANCEL= NULL,"
                    strSQL = strSQL & "ROC_RETCNCODE= ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "ROD_RETDATE= sysdate, "
                    strSQL = strSQL & "ROC_RETUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "RON_CASH = ? "
                    sqlParams.Add(billCollectionDto.CASHSETTLED)

                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",RON_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "ROC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "ROC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "ROD_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "ROC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BKC_CODE= ? "
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",RON_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "ROC_CHQNO= ?, "
                        ' The cheque number is bound as passed, without the apostrophe removal and
                        ' trimming the other branches apply.
                        sqlParams.Add(billCollectionDto.CHEQUENO)
                        strSQL = strSQL & "ROD_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "ROC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "ROC_BANKNAME= ? "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                    End If
                    strSQL = strSQL & " WHERE ROC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)

                ' In IPREFUNDMAST the date column comes before the counter code, but because
                ' sysdate takes no placeholder, CN_CODE is still the first bound value.
                Case "IP Refund"


                    strSQL = "UPDATE IPREFUNDMAST SET RIC_CANCEL= NULL,"
                    strSQL = strSQL & "RID_RETDATE=  sysdate, "
                    strSQL = strSQL & "RIC_RETCNCODE =  ?, "
                    sqlParams.Add(billCollectionDto.CN_CODE)
                    strSQL = strSQL & "RIC_RETUSCODE=  ?, "
                    sqlParams.Add(billCollectionDto.US_CODE)
                    strSQL = strSQL & "RIN_CASH = ? "
                    sqlParams.Add(billCollectionDto.CASHSETTLED)

                    ' The card and cheque blocks follow the refund pattern: 7 card values ending
                    ' with BKC_CODE, and 5 cheque values ending with the bank name.
                    If (billCollectionDto.CARDAMT > 0.0) Then
                        strSQL = strSQL & ",RIN_CARD= ?,"
                        sqlParams.Add(billCollectionDto.CARDAMT)
                        strSQL = strSQL & "RIC_CARDNO= ?, "
                        sqlParams.Add(billCollectionDto.CARDNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RIC_CARDNAME= ?,"
                        sqlParams.Add(billCollectionDto.NAMEONCARD.Replace("'", "").Trim)
                        strSQL = strSQL & "RID_EXPDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CARDEXPDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RIC_CCAUTHCODE= ?, "
                        sqlParams.Add(billCollectionDto.AUTHORITYCODE.Replace("'", "").Trim)
                        strSQL = strSQL & "SW_CODE= ?, "
                        sqlParams.Add(billCollectionDto.SW_CODE)
                        strSQL = strSQL & "BKC_CODE= ?"
                        sqlParams.Add(billCollectionDto.BKC_CODE)
                    End If
                    If (billCollectionDto.CHEQUEAMT > 0.0) Then
                        strSQL = strSQL & ",RIN_CHEQUE= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUEAMT)
                        strSQL = strSQL & "RIC_CHQNO= ?, "
                        sqlParams.Add(billCollectionDto.CHEQUENO.Replace("'", "").Trim)
                        strSQL = strSQL & "RID_CHQDATE= TO_DATE (?, 'dd/MM/yyyy'), "
                        sqlParams.Add(billCollectionDto.CHEQUEDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        strSQL = strSQL & "RIC_ACCNO= ? ,"
                        sqlParams.Add(billCollectionDto.CHEQUEBANKACNO.Replace("'", "").Trim)
                        strSQL = strSQL & "RIC_BANKNAME= ? "
                        sqlParams.Add(billCollectionDto.CHEQUEBANK.Replace("'", "").Trim)
                    End If
                    strSQL = strSQL & " WHERE RIC_SLNO=? "
                    sqlParams.Add(billCollectionDto.BMC_SLNO)


            End Select


            ' This shared tail runs for every branch, so strSQL and sqlParams must be complete by
            ' this point.
            ocmdCollction.CommandText = strSQL
            ' The pharmacy and billing branches may already have used this command for the
            ' procedure call, so its two parameters must be removed before the update values are
            ' bound.
            ocmdCollction.Parameters.Clear()
            For Each paramValue As Object In sqlParams
                ' A Nothing value is bound as DBNull.Value, because OleDb needs DBNull rather than
                ' Nothing to send a database NULL. Each parameter is named "?", and only its
                ' position matters.
                ocmdCollction.Parameters.AddWithValue("?", If(paramValue, DBNull.Value))
            Next
            ' ExecuteNonQuery returns the number of rows the UPDATE changed.
            rowCount = ocmdCollction.ExecuteNonQuery()

            ' Zero means no row has the given serial number. Throwing sends control to the Catch
            ' block, which rolls back the whole transaction, including any procedure call made
            ' earlier, and returns False.
            If rowCount <= 0 Then
                Throw New Exception("Cash Collection Entry not Saved..")

            End If

            ' For outpatient receipts, the linked visit rows are un-cancelled too. The subquery
            ' limits this to receipts whose RPC_ENT is not 'B'.
            If mdl = "OP Billing" Then
                strSQL = "UPDATE VISITMAST " & _
                          "SET VSC_CANCEL  = NULL " & _
                          "WHERE rpc_slno IN " & _
                          "  (SELECT rpc_slno " & _
                          "  FROM receiptmast " & _
                          "  WHERE receiptmast.rpc_slno = ? " & _
                          "  AND receiptmast.RPC_ENT   <>'B' " & _
                          "  ) "
                ' The command and transaction are reused, so these updates commit or roll back
                ' together with the receipt update.
                ocmdCollction.CommandText = strSQL
                ocmdCollction.Parameters.Clear()
                ocmdCollction.Parameters.AddWithValue("?", billCollectionDto.BMC_SLNO)
                ' rowCount is overwritten but not checked, so a receipt with no linked visits
                ' still completes successfully.
                rowCount = ocmdCollction.ExecuteNonQuery()

                ' Visit detail rows are found through VISITMAST's link to the receipt, under the
                ' same RPC_ENT filter as the previous statement.
                strSQL = "UPDATE VISITDETL " & _
                          "SET VSC_CANCEL  = NULL " & _
                          "WHERE vsc_slno IN " & _
                          "  (SELECT VISITMAST.VSC_SLNO " & _
                          "  FROM VISITMAST, " & _
                          "    receiptmast " & _
                          "  WHERE receiptmast.rpc_slno=VISITMAST.rpc_slno " & _
                          "  AND receiptmast.rpc_slno  = ? " & _
                          "  AND receiptmast.RPC_ENT  <>'B' " & _
                          "  )"
                ocmdCollction.CommandText = strSQL
                ocmdCollction.Parameters.Clear()
                ' The serial number is bound once here because this statement has a single
                ' placeholder.
                ocmdCollction.Parameters.AddWithValue("?", billCollectionDto.BMC_SLNO)
                rowCount = ocmdCollction.ExecuteNonQuery()
            End If

            ' Nothing is made permanent until this commit; an exception before this point leaves
            ' the database unchanged through the rollback below.
            sqltrxCollction.Commit()

            Return True

        Catch ex As Exception
            ' The transaction is still Nothing when the failure happens while reading the
            ' connection string or opening the connection, and then there is nothing to roll back.
            If sqltrxCollction IsNot Nothing Then
                If sqltrxCollction IsNot Nothing Then sqltrxCollction.Rollback()
            End If
            ' The log entry combines the declaring class name, the method name, the exception
            ' message and the URL of the current web request. This reads HttpContext.Current, so
            ' it depends on being called while a request is being served.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " + "Exception: " + ex.Message + " " + "Exception Path : " _
                   + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures are reported only through this False value and the log file; the exception
            ' is not rethrown.
            Return False
        Finally
            ' Finally runs on both the True and the False return, so the command and the
            ' connection are released on every path.
            ocmdCollction.Dispose()
            OconCollction.Dispose()
        End Try

    End Function


End Class
