' Saves an in-patient receipt in one OleDb transaction, building an INSERT for IPRECEIPT. It first
' opens the connection and begins the transaction, then fills in any missing receipt numbers from
' database generator functions on the same command. Next it records each column together with its
' value, and finally runs the INSERT and commits. The column list and the command's positional
' parameters are filled in step, so their order must stay matched. Any exception rolls back
' whatever was started, logs it, and leaves disposal to the Finally block.
Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class ReceiptEntryDAL

    ''' <summary>
    ''' Saves one in-patient receipt as the IPRECEIPT row that SearchResult and GetIpReceipt read.
    ''' An empty IRC_SLNO is taken from GEN_RECP_SLNO (year, hospital) and an empty IR_NO from
    ''' GEN_RECEIPT_NO_JJ (counter), as GEN_IRCSLNO and GEN_RECEIPT_NO do, and both are set on the
    ''' DTO. Amount strings are read with Val and date strings as dates (empty gives NULL;
    ''' IRD_DATE defaults to now). Returns "True" after the commit, or "False" after rollback and
    ''' logging, as deleteIPreceipt does.
    ''' </summary>
    Public Function SaveIpReceipt(ByVal obj_rcptnty As ReceiptEntryDto) As String
        ' AppSettings supplies both the connection string and the SaveTextToFile logger used in
        ' the Catch block.
        Dim str_Conn As New AppSettings
        Dim dbconn As New System.Data.OleDb.OleDbConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached
        ' before rolling back.
        Dim trans1 As OleDbTransaction = Nothing
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim strSQLQuery As String = ""
        ' Each putValue call names the column its value is for; the INSERT below is built from
        ' these columns in the order they were put.
        Dim cols As New List(Of String)
        ' OleDb binds "?" placeholders by position, so the column name and its parameter must be
        ' added together; adding a parameter any other way between the lookups and the INSERT
        ' would shift every later value onto the wrong column.
        Dim putValue = Sub(col As String, value As Object)
                           cols.Add(col)
                           AddParameter(cmd, value)
                       End Sub
        ' Anything empty or not parseable as a date becomes Nothing. For example, "abc" gives
        ' Nothing rather than an exception.
        Dim toDate = Function(value As String) As Object
                         If String.IsNullOrEmpty(value) OrElse Not IsDate(value) Then Return Nothing
                         Return CDate(value)
                     End Function
        Try
            dbconn.ConnectionString = str_Conn.GetConnectionString()
            dbconn.Open()
            cmd.Connection = dbconn
            trans1 = dbconn.BeginTransaction
            cmd.Transaction = trans1
            With obj_rcptnty
                ' The same hospital code feeds the serial generator and the IPC_MHCODE column, so
                ' the serial and the row agree on the hospital.
                Dim mhCode As Object = If(String.IsNullOrEmpty(.IPC_MHCODE), HttpContext.Current.Session("HoCode"), .IPC_MHCODE)
                If String.IsNullOrEmpty(.IRC_SLNO) Then
                    ' The year comes from the database server's SYSDATE, not the web server's
                    ' clock.
                    cmd.CommandText = "select GEN_RECP_SLNO(TO_CHAR(SYSDATE, 'YYYY') ,?) from dual"
                    AddParameter(cmd, mhCode)
                    ' The generated value is written back onto the DTO before the INSERT. It
                    ' therefore stays on the DTO even if the INSERT later fails and rolls back.
                    .IRC_SLNO = cmd.ExecuteScalar() & ""
                    ' Clearing is required; a leftover parameter would become the first "?" of the
                    ' INSERT.
                    cmd.Parameters.Clear()
                End If
                If String.IsNullOrEmpty(.IR_NO) Then
                    cmd.CommandText = "select GEN_RECEIPT_NO_JJ('',?) from dual"
                    AddParameter(cmd, .CN_CODE)
                    .IR_NO = cmd.ExecuteScalar() & ""
                    cmd.Parameters.Clear()
                End If

                putValue("IRC_SLNO", .IRC_SLNO)
                putValue("IR_NO", .IR_NO)
                ' The two-argument If returns Now whenever toDate gives Nothing, so this column is
                ' never NULL.
                putValue("IRD_DATE", If(toDate(.IRD_DATE), Now))
                putValue("DMC_SLNO", .DMC_SLNO)
                putValue("DMC_TYPE", .DMC_TYPE)
                putValue("PT_NO", .PT_NO)
                ' Val reads only the leading number. "12.50abc" gives 12.5, "" gives 0, and
                ' "1,200" gives 1 because Val stops at the comma.
                putValue("IRN_DISCOUNT", Val(.IRN_DISCOUNT))
                putValue("DA_CODE", .DA_CODE)
                putValue("DC_CODE", .DC_CODE)
                putValue("IRC_DESC", .IRC_DESC)
                putValue("IRN_AMOUNT", Val(.IRN_AMOUNT))
                putValue("IRN_CHEQUE", Val(.IRN_CHEQUE))
                putValue("IRC_CHQNO", .IRC_CHQNO)
                putValue("IRD_CHQDATE", toDate(.IRD_CHQDATE))
                putValue("IRC_ACCNO", .IRC_ACCNO)
                putValue("IRC_BANK", .IRC_BANK)
                putValue("IRN_CARD", Val(.IRN_CARD))
                putValue("IRC_CARDNO", .IRC_CARDNO)
                putValue("IRC_CARDNAME", .IRC_CARDNAME)
                putValue("IRD_CARDEXPDT", toDate(.IRD_CARDEXPDT))
                putValue("IRC_CCAUTHCODE", .IRC_CCAUTHCODE)
                putValue("IRC_CARDAPPCODE", .IRC_CARDAPPCODE)
                putValue("IRN_NEFT", Val(.IRN_NEFT))
                putValue("IRC_NEFTREFNO", .IRC_NEFTREFNO)
                putValue("IRD_NEFTDATE", toDate(.IRD_NEFTDATE))
                putValue("IRC_NEFTBANK", .IRC_NEFTBANK)
                putValue("IRN_BALANCE", Val(.IRN_BALANCE))
                putValue("IRN_REFCHEQ", Val(.IRN_REFCHEQ))
                putValue("IRC_REFCHQNO", .IRC_REFCHQNO)
                putValue("IRD_REFCHQDT", toDate(.IRD_REFCHQDT))
                putValue("IRC_REFACCNO", .IRC_REFACCNO)
                putValue("IRC_REFBANK", .IRC_REFBANK)
                putValue("IRN_REFCARD", Val(.IRN_REFCARD))
                putValue("IRC_REFCARDNO", .IRC_REFCARDNO)
                putValue("IRC_REFCARDNAME", .IRC_REFCARDNAME)
                putValue("IRD_REFCARDEXPDT", toDate(.IRD_REFCARDEXPDT))
                putValue("IRC_REFCCAUTHCODE", .IRC_REFCCAUTHCODE)
                putValue("IRC_REFPATHOLDERNAME", .IRC_REFPATHOLDERNAME)
                putValue("IRC_REFPATACCNO", .IRC_REFPATACCNO)
                putValue("IRC_REFPATBANK", .IRC_REFPATBANK)
                putValue("IRC_REFIFSCNO", .IRC_REFIFSCNO)
                putValue("IRN_COLLECTED", Val(.IRN_COLLECTED))
                putValue("IRN_OUTSTAND", Val(.IRN_OUTSTAND))
                putValue("IRN_ADJPAID", Val(.IRN_ADJPAID))
                putValue("IRN_ADJRECV", Val(.IRN_ADJRECV))
                putValue("IRN_TOTAL", Val(.IRN_TOTAL))
                putValue("IRN_SALETAX", Val(.IRN_SALETAX))
                putValue("IRN_CESS", Val(.IRN_CESS))
                putValue("IRN_SALETAXCOLL", Val(.IRN_SALETAXCOLL))
                putValue("IRN_CESSCOLL", Val(.IRN_CESSCOLL))
                putValue("IRC_CANCEL", .IRC_CANCEL)
                putValue("IRC_CLOSE", .IRC_CLOSE)
                putValue("IRC_FINYEAR", .IRC_FINYEAR)
                putValue("IRC_PATIENT", .IRC_PATIENT)
                putValue("IPC_ENT", .IPC_ENT)
                putValue("CN_CODE", .CN_CODE)
                ' An empty user code falls back to the session's UserCode, the same way the
                ' hospital code does above.
                putValue("US_CODE", If(String.IsNullOrEmpty(.US_CODE), HttpContext.Current.Session("UserCode"), .US_CODE))
                putValue("IPC_MHCODE", mhCode)
                putValue("IRC_HOSBKCCODE", .IRC_HOSBKCCODE)
                putValue("IRC_PAN", .IRC_PAN)
                putValue("IRC_SWBKCODE", .IRC_SWBKCCODE)
                putValue("SW_CODE", .SW_CODE)
                putValue("BP_CODE", .BP_CODE)
                putValue("IRC_BANKTRANSTYPE", .IRC_BANKTRANSTYPE)
                putValue("OPC_KEY", .OnlinePayementKey)
            End With
            ' One "?" is made per recorded column. Three columns A, B, C would give "(A,B,C)
            ' VALUES (?,?,?)". Only literal column names enter the SQL text; all values travel as
            ' parameters.
            strSQLQuery = "INSERT INTO IPRECEIPT (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", Enumerable.Repeat("?", cols.Count)) & ")"
            cmd.CommandText = strSQLQuery
            cmd.ExecuteNonQuery()
            trans1.Commit()
            dbconn.Close()
            Return "True"
        Catch ex As Exception
            ' A failure while opening the connection leaves trans1 as Nothing, so there is nothing
            ' to roll back.
            If trans1 IsNot Nothing Then trans1.Rollback()
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : SaveIpReceipt , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            ' This runs on both paths. Disposing the connection also closes it when the Catch path
            ' left it open.
            cmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function
End Class
