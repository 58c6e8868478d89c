' Cancels receipt collection lines, locks and unlocks records for editing, marks collection
' masters finished and reads their outstanding balance, against an Oracle database reached through
' OleDb. The ASP.NET session supplies the user code, the web session id and, when its
' CentralHospital flag is "Y", a hoCode that narrows most cancel statements by mh_code.
' LockBillDetails takes or releases a Transblcklog row keyed by module 'WM', screen 'S' plus a
' suffix, and a primary serial. UpdateBillCancelDetails deletes that same kind of row as its last
' step before committing. The cancel path also clears the finished state that InsertFinishBillData
' writes. Each method opens its own connection, and the three that write open their own
' transaction.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Configuration
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Cancels one Recpcollectiondetl line and reverses its amounts on Recpcollectionmast (and, for
    ''' type "E", on the Eclaim tables) in one transaction, returning True only after commit.
    ''' rcnAmt, rcnExtamt and rcnPendamt must parse as numbers: CDbl on their "" defaults throws,
    ''' which lands in the Catch and returns False. When a detail row is found, bmcSlno must be at
    ''' least four characters long.
    ''' </summary>
    Public Function UpdateBillCancelDetails(ByVal rccSlno As String, ByVal bmcSlno As String, Optional ByVal rcnSl As String = "", Optional ByVal rcnAmt As String = "", Optional ByVal rcnPendamt As String = "", Optional ByVal rcnExtamt As String = "", Optional ByVal modules As String = "", Optional ByVal Reason As String = "") As Boolean
        Dim ocmdupdateMs As New OleDbCommand
        Dim oDataTable As DataTable
        Dim ConnRead As New OleDbConnection
        Dim otrans As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim appSettings As New AppSettings
        Dim oAdapter As OleDbDataAdapter
        Dim oDs, oDs1, oDs7 As DataSet
        Dim sqlRead As String = ""
        Dim Rcctype As String = ""
        Dim billno As String = ""
        Dim modu As String = ""
        Dim tds As Double = 0
        Dim remno As String = ""
        Dim chkEclaim As String = ""
        oDataTable = New DataTable
        oAdapter = New OleDbDataAdapter
        oDs = New DataSet
        oDs1 = New DataSet
        oDs7 = New DataSet
        Dim strHosp As String = ""
        modu = ""
        billno = ""
        Rcctype = ""
        remno = ""
        tds = 0
        ' The connection and transaction are opened before the Try, so an open failure reaches the
        ' caller as an exception instead of a False return.
        oConnection.ConnectionString = appSettings.GetConnectionString()
        oConnection.Open()
        ocmdupdateMs.Connection = oConnection
        otrans = oConnection.BeginTransaction()
        ocmdupdateMs.Transaction = otrans
        ' When this flag is "Y", every statement below except the final lock delete gets an extra
        ' "AND mh_code=?" bound to the session hoCode.
        Dim ShowDefaultHoOnly As Object = HttpContext.Current.Session("CentralHospital")
        Try
            ' OleDb binds "?" by position, so each AddWithValue sits right after the text holding
            ' its placeholder, and the optional mh_code value is always added last. Any new
            ' condition must keep this pairing.
            ocmdupdateMs.Parameters.Clear()
            sqlRead = "UPDATE Recpcollectiondetl "
            sqlRead += "SET Rcc_Cancel     = 'C', "
            sqlRead += "  Us_Codeedit      = ?, "
            ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode").ToString().Trim())
            ' Only the day is formatted into the literal; the hour, minute and second parts of the
            ' mask receive no value from it.
            sqlRead += "  Rcd_Editdate     = To_Date('" & (Format(DateTime.Now, "dd/MM/yyyy ")) & "','dd/MM/yyyy hh24:mi:ss'), "
            sqlRead += "  Rcc_Cancelremark = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(Reason, ""))
            sqlRead += "WHERE Rcc_Slno     = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(rccSlno, ""))
            sqlRead += "AND Moduleslno     = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(bmcSlno, ""))
            sqlRead += "AND Modules        = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(modules, ""))
            sqlRead += "AND Rcn_Sl         = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(rcnSl, ""))

            If ShowDefaultHoOnly = "Y" Then
                sqlRead += " AND mh_code=?"
                ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
            End If
            ocmdupdateMs.CommandText = sqlRead
            ocmdupdateMs.ExecuteNonQuery()

            ocmdupdateMs.Parameters.Clear()
            ' Reads back type, bill number, Rem_no and TDS for the line just cancelled. It filters
            ' on Moduleslno and Rcc_Slno only, so Rows(0) is whichever matching row comes first.
            sqlRead = " Select Rcc_type,billno,Rem_no,nvl(RSN_TDS,0) RSN_TDS from Recpcollectiondetl Where Moduleslno = ? and Rcc_Slno     = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(bmcSlno, ""))
            ocmdupdateMs.Parameters.AddWithValue("?", If(rccSlno, ""))
            If ShowDefaultHoOnly = "Y" Then
                sqlRead += " AND mh_code=?"
                ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
            End If
            ocmdupdateMs.CommandText = sqlRead
            ' The SELECT is run once here with its result discarded, then run again by Fill to
            ' load the rows.
            ocmdupdateMs.ExecuteNonQuery()
            oAdapter.SelectCommand = ocmdupdateMs
            oAdapter.Fill(oDs, "Rcctype")
            If oDs.Tables("Rcctype").Rows.Count > 0 Then
                ' IIf maps a DB null to 0, so a null type becomes "0" and skips the "E" branch,
                ' and a null RSN_TDS subtracts nothing from the master.
                Rcctype = IIf(IsDBNull(oDs.Tables("Rcctype").Rows(0)("Rcc_type")), 0, oDs.Tables("Rcctype").Rows(0)("Rcc_type"))
                billno = IIf(IsDBNull(oDs.Tables("Rcctype").Rows(0)("billno")), 0, oDs.Tables("Rcctype").Rows(0)("billno"))
                ' The Eclaim key is the first four characters of bmcSlno plus the stored billno.
                ' For example, "ABCD0012" and "57" give "ABCD57". A bmcSlno shorter than four
                ' characters throws here.
                billno = bmcSlno.Substring(0, 4) + billno
                remno = IIf(IsDBNull(oDs.Tables("Rcctype").Rows(0)("Rem_no")), 0, oDs.Tables("Rcctype").Rows(0)("Rem_no"))
                tds = IIf(IsDBNull(oDs.Tables("Rcctype").Rows(0)("RSN_TDS")), 0, oDs.Tables("Rcctype").Rows(0)("RSN_TDS"))
                ' Only type "E" lines touch the Eclaim tables. Matching denial and fully-paid rows
                ' get PRPC_collection reset to 'N', and the denial master's SETTLED_AMOUNT is
                ' reduced by rcnAmt.
                If Rcctype = "E" Then
                    ocmdupdateMs.Parameters.Clear()
                    sqlRead = "Select count(*) as count from Eclaimdenial where billno=? and rem_no=? "
                    ocmdupdateMs.Parameters.AddWithValue("?", billno)
                    ocmdupdateMs.Parameters.AddWithValue("?", remno)
                    If ShowDefaultHoOnly = "Y" Then
                        sqlRead += " AND mh_code=?"
                        ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                    End If
                    ocmdupdateMs.CommandText = sqlRead
                    ocmdupdateMs.ExecuteNonQuery()
                    oAdapter.SelectCommand = ocmdupdateMs
                    oAdapter.Fill(oDs1, "bill")
                    If oDs1.Tables("bill").Rows.Count > 0 Then
                        ' The count goes through Val, and the update below runs only when at least
                        ' one row matched billno and Rem_no.
                        chkEclaim = IIf(IsDBNull(oDs1.Tables("bill").Rows(0)("count")), 0, Val(oDs1.Tables("bill").Rows(0)("count")))
                        If Val(chkEclaim) > 0 Then
                            ocmdupdateMs.Parameters.Clear()
                            sqlRead = " Update Eclaimdenial set PRPC_collection='N' where billno=? and rem_no=? "
                            ocmdupdateMs.Parameters.AddWithValue("?", billno)
                            ocmdupdateMs.Parameters.AddWithValue("?", remno)
                            If ShowDefaultHoOnly = "Y" Then
                                sqlRead += " AND mh_code=?"
                                ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                            End If
                            ocmdupdateMs.CommandText = sqlRead
                            ocmdupdateMs.ExecuteNonQuery()
                        End If
                    End If

                    ocmdupdateMs.Parameters.Clear()
                    sqlRead = "Select count(*) as count from Eclaimfullypaid where billno=? and rem_no=? "
                    ocmdupdateMs.Parameters.AddWithValue("?", billno)
                    ocmdupdateMs.Parameters.AddWithValue("?", remno)
                    If ShowDefaultHoOnly = "Y" Then
                        sqlRead += " AND mh_code=?"
                        ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                    End If
                    ocmdupdateMs.CommandText = sqlRead
                    ocmdupdateMs.ExecuteNonQuery()
                    ' Fill appends to an existing table, so without this Clear the "bill" table
                    ' would keep the denial count in Rows(0), and the fully-paid check would read
                    ' the wrong number.
                    oDs1.Clear()
                    oAdapter.SelectCommand = ocmdupdateMs
                    oAdapter.Fill(oDs1, "bill")
                    If oDs1.Tables("bill").Rows.Count > 0 Then
                        chkEclaim = IIf(IsDBNull(oDs1.Tables("bill").Rows(0)("count")), 0, Val(oDs1.Tables("bill").Rows(0)("count")))
                        If Val(chkEclaim) > 0 Then
                            ocmdupdateMs.Parameters.Clear()
                            sqlRead = " Update Eclaimfullypaid set PRPC_collection='N' where billno=? and rem_no=? "
                            ocmdupdateMs.Parameters.AddWithValue("?", billno)
                            ocmdupdateMs.Parameters.AddWithValue("?", remno)
                            If ShowDefaultHoOnly = "Y" Then
                                sqlRead += " AND mh_code=?"
                                ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                            End If
                            ocmdupdateMs.CommandText = sqlRead
                            ocmdupdateMs.ExecuteNonQuery()
                        End If
                    End If

                    ocmdupdateMs.Parameters.Clear()
                    ' Takes the cancelled amount back out of the settled total. For example,
                    ' SETTLED_AMOUNT 500 with rcnAmt 200 leaves 300, and a null total is treated
                    ' as 0, giving -200.
                    sqlRead = " Update Eclaimdenialmast set SETTLED_AMOUNT=nvl(SETTLED_AMOUNT,0) - ?  where billno=? and rem_no=? "
                    ocmdupdateMs.Parameters.AddWithValue("?", CDbl(rcnAmt))
                    ocmdupdateMs.Parameters.AddWithValue("?", billno)
                    ocmdupdateMs.Parameters.AddWithValue("?", remno)
                    If ShowDefaultHoOnly = "Y" Then
                        sqlRead += " AND mh_code=?"
                        ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                    End If
                    ocmdupdateMs.CommandText = sqlRead
                    ocmdupdateMs.ExecuteNonQuery()
                End If
            End If
            ocmdupdateMs.Parameters.Clear()
            sqlRead = "UPDATE Recpcollectionmast "
            ' Moves the cancelled amounts back into the balance and out of the collected figures.
            ' For example, Rcn_Balamt 100, rcnAmt 300 and rcnExtamt 50 give Rcn_Balamt 450, with
            ' Rcn_Amount down 300 and Rcn_Etcamt down 50.
            sqlRead += "SET Rcn_Balamt = NVL(Rcn_Balamt,0)  + ? + ?, "
            ocmdupdateMs.Parameters.AddWithValue("?", CDbl(rcnAmt))
            ocmdupdateMs.Parameters.AddWithValue("?", CDbl(rcnExtamt))
            sqlRead += "  Rcn_Amount   = NVL(Rcn_Amount,0)  - ?, "
            ocmdupdateMs.Parameters.AddWithValue("?", CDbl(rcnAmt))
            sqlRead += "  Rcn_Etcamt   = NVL(Rcn_Etcamt,0)  - ?, "
            ocmdupdateMs.Parameters.AddWithValue("?", CDbl(rcnExtamt))
            sqlRead += "  Rcd_Pendamt  = NVL(Rcd_Pendamt,0) - ?, "
            ocmdupdateMs.Parameters.AddWithValue("?", CDbl(rcnPendamt))
            ' The TDS read from the detail row is concatenated into the text rather than bound, so
            ' it adds no placeholder to the positional parameter list.
            sqlRead += "  RCN_TDS  = NVL(RCN_TDS,0) - " & tds & ", "
            ' Clears the finish flag, dates and remarks that InsertFinishBillData sets, so a
            ' cancelled master has to be finished again.
            sqlRead += " RCC_FINISH='N' , RCD_FINALDATE=null, Rcc_Finremarks = null,Rcc_Findate= null "
            sqlRead += "WHERE Rcc_Slno = ? "
            ocmdupdateMs.Parameters.AddWithValue("?", If(rccSlno, ""))

            If ShowDefaultHoOnly = "Y" Then
                sqlRead += " AND mh_code=?"
                ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
            End If
            ocmdupdateMs.CommandText = sqlRead
            ocmdupdateMs.ExecuteNonQuery()

            oDs.Clear()
            ocmdupdateMs.Parameters.Clear()
            sqlRead = "SELECT "

            ' A missing "Extra" setting counts as "N". Only the exact value "Y" leaves Rcn_Etcamt
            ' out of Balance.
            Dim setExtra As String = ConfigurationManager.AppSettings("Extra")
            If IsNothing(setExtra) Then
                setExtra = "N"
            End If
            If setExtra = "Y" Then
                ' Balance is the five Rcn_ payment columns minus the four Rfn_ columns, minus
                ' Rcn_Amount. Totalcollection below is the same net sum without that last
                ' subtraction.
                sqlRead += "((NVL(Rcn_Cash,0) + NVL(Rcn_Chk,0) + NVL(Rcn_Dd,0) + NVL(Rcn_Card,0)+ NVL(RCN_NEFT,0)) - (NVL(Rfn_Cash,0) + NVL(Rfn_Chk,0) + NVL(Rfn_Dd,0) + NVL(Rfn_Card,0)) -( NVL(Rcn_Amount,0))) Balance, "
            Else
                sqlRead += "((NVL(Rcn_Cash,0) + NVL(Rcn_Chk,0) + NVL(Rcn_Dd,0) + NVL(Rcn_Card,0)+ NVL(RCN_NEFT,0)) - (NVL(Rfn_Cash,0) + NVL(Rfn_Chk,0) + NVL(Rfn_Dd,0) + NVL(Rfn_Card,0)) -( NVL(Rcn_Amount,0) + NVL(Rcn_Etcamt,0))) Balance, "
            End If
            sqlRead += "  (NVL(Rcn_Cash,0) + NVL(Rcn_Chk,0) + NVL(Rcn_Dd,0) + NVL(Rcn_Card,0)+ NVL(RCN_NEFT,0)) - (NVL(Rfn_Cash,0) + NVL(Rfn_Chk,0) + NVL(Rfn_Dd,0) + NVL(Rfn_Card,0)) Totalcollection "
            sqlRead += "FROM Recpcollectionmast "
            sqlRead += "WHERE Rcc_Slno = ?"
            ocmdupdateMs.Parameters.AddWithValue("?", If(rccSlno, ""))
            If ShowDefaultHoOnly = "Y" Then
                sqlRead += " AND mh_code=?"
                ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
            End If
            ocmdupdateMs.CommandText = sqlRead
            ocmdupdateMs.ExecuteNonQuery()

            oAdapter.SelectCommand = ocmdupdateMs
            oAdapter.Fill(oDs, "Balance")
            Dim Balance As Double = 0
            Dim Totalcollection As Double = 0
            If oDs.Tables("Balance").Rows.Count > 0 Then
                Balance = IIf(IsDBNull(oDs.Tables("Balance").Rows(0)("Balance")), 0, Val(oDs.Tables("Balance").Rows(0)("Balance")))
                Totalcollection = IIf(IsDBNull(oDs.Tables("Balance").Rows(0)("Totalcollection")), 0, Val(oDs.Tables("Balance").Rows(0)("Totalcollection")))
            Else
                Balance = 0
                Totalcollection = 0
            End If
            ' Balance exceeds Totalcollection exactly when the subtracted amount has gone negative
            ' after the reversal. For example, a net 1000 with Rcn_Amount now -200 gives Balance
            ' 1200 > 1000, so everything above, including the detail cancel, is rolled back. With
            ' no master row both values are 0 and the method goes on.
            If Balance > Totalcollection Then
                otrans.Rollback()
                Return False
            End If

            ' Releases the lock that LockBillDetails takes for screen 'S'||modules and pkslno
            ' bmcSlno. There is no session or mh_code filter here, so lock rows from any session
            ' for that record are removed.
            ocmdupdateMs.Parameters.Clear()
            sqlRead = "DELETE "
            sqlRead += "FROM Transblcklog "
            sqlRead += "WHERE Trc_Module = 'WM' "
            sqlRead += "AND Trc_Screen   = 'S' "
            sqlRead += "  ||?   "
            ocmdupdateMs.Parameters.AddWithValue("?", If(modules, ""))
            sqlRead += "AND Trc_Pkslno = ?"
            ocmdupdateMs.Parameters.AddWithValue("?", If(bmcSlno, ""))
            ocmdupdateMs.CommandText = sqlRead
            ocmdupdateMs.ExecuteNonQuery()
            ' Commit happens only after every step has run. An exception anywhere in the Try
            ' instead logs the error and returns False.
            otrans.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmdupdateMs.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Takes an edit lock when Editcode is 0 and releases it for any other value. It returns
    ''' Nothing on success, because Exit Function leaves the String result unset. It returns
    ''' "Dupilicate" when a different web session holds the lock and "FailInsert" on any exception.
    ''' errstring is ByVal, so only the return value reaches the caller.
    ''' </summary>
    Public Function LockBillDetails(ByVal Editcode As Integer, ByVal pkslno As String, Optional ByVal trscreen As String = "", Optional ByVal errstring As String = "", Optional ByVal Machine As String = "", Optional ByVal OsUser As String = "") As String
        Dim ocmdupdateMs As New OleDbCommand
        Dim oDataTable As DataTable
        Dim ConnRead As New OleDbConnection
        Dim otrans As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim appSettings As New AppSettings
        Dim oAdapter As OleDbDataAdapter
        Dim oDs, oDs1 As DataSet
        Dim editstatus As String
        Dim lockcount As Integer = 0
        Dim sessCount As Integer = 0
        Dim sqlRead As String = ""
        Dim Existuscode As String = ""
        oDataTable = New DataTable
        oAdapter = New OleDbDataAdapter
        oDs = New DataSet
        oDs1 = New DataSet
        ' The connection and transaction are opened before the Try, so failures here reach the
        ' caller as exceptions rather than "FailInsert".
        oConnection.ConnectionString = appSettings.GetConnectionString()
        oConnection.Open()
        ocmdupdateMs.Connection = oConnection
        otrans = oConnection.BeginTransaction()
        ocmdupdateMs.Transaction = otrans
        Try
            If Editcode = 0 Then ''Checking only
                ''1 - to check any one editing in same master other than same session
                ocmdupdateMs.Parameters.Clear()
                ' Step 1 counts lock rows for this record and screen from any session; sqlRead
                ' starts empty, so += builds the full text.
                sqlRead += "SELECT NVL(COUNT(*),0) LockCount "
                sqlRead += "FROM Transblcklog "
                sqlRead += "WHERE Trc_Pkslno = ? "
                ocmdupdateMs.Parameters.AddWithValue("?", If(pkslno, ""))
                sqlRead += "AND Trc_Screen   = 'S' "
                sqlRead += "  ||? "
                ocmdupdateMs.Parameters.AddWithValue("?", If(trscreen, ""))
                sqlRead += "AND Trc_Module = 'WM'"
                ocmdupdateMs.CommandText = sqlRead
                ' The scalar count is converted implicitly to Integer.
                lockcount = ocmdupdateMs.ExecuteScalar
                If lockcount > 0 Then
                    ''2 - to check count exists with same pkslno, screen in trnasblcklog with current session id
                    ocmdupdateMs.Parameters.Clear()
                    sqlRead = "SELECT NVL(COUNT(*),0) SessionCount "
                    sqlRead += "FROM Transblcklog "
                    sqlRead += "WHERE Trc_Pkslno = ? " & "And Trc_Screen = 'S'||? "
                    ocmdupdateMs.Parameters.AddWithValue("?", If(pkslno, ""))
                    ocmdupdateMs.Parameters.AddWithValue("?", If(trscreen, ""))
                    sqlRead += "   And Trc_Module = 'WM' And TRC_WEBSESSIONID = ?"
                    ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session.SessionID.ToString().Trim())
                    ocmdupdateMs.CommandText = sqlRead
                    ' Step 2 counts only the rows owned by the current web session, telling a
                    ' re-entry by the lock holder apart from a clash.
                    sessCount = ocmdupdateMs.ExecuteScalar
                    If sessCount = 0 Then
                        ''Not Master Edited by same session, so return dupilcates exists
                        errstring = "Dupilicate"
                        ' Returns before Commit; nothing has been written on this path, and the
                        ' uncommitted transaction's connection is disposed in Finally.
                        Return errstring
                    End If
                End If
                ' sessCount is still 0 here only when lockcount was 0, because a nonzero lockcount
                ' with sessCount 0 has already returned. So a row is inserted only when no lock
                ' exists, and the holding session re-enters without adding a second row.
                If sessCount = 0 Then
                    ''3 - if count is zero, then insert and return success
                    ocmdupdateMs.Parameters.Clear()
                    ' The lock row stores module 'WM', screen 'S' plus trscreen and the record
                    ' serial, which are the keys later used to delete it, along with the user
                    ' code, date, session id, machine and OS user.
                    sqlRead = "INSERT "
                    sqlRead += "INTO Transblcklog "
                    sqlRead += "  ( "
                    sqlRead += "    Trc_Module, "
                    sqlRead += "    Trc_Screen, "
                    sqlRead += "    Trc_Pkslno, "
                    sqlRead += "    Trc_Eduscode, "
                    sqlRead += "    Trd_Date, "
                    sqlRead += "    TRC_WEBSESSIONID, "
                    sqlRead += "    TRC_MACHINE, "
                    sqlRead += "    TRC_OSUSER "
                    sqlRead += "  ) "
                    sqlRead += "  VALUES "
                    sqlRead += "  ( "
                    sqlRead += "    'WM', "
                    sqlRead += "    'S' "
                    sqlRead += "    ||?, "
                    ocmdupdateMs.Parameters.AddWithValue("?", If(trscreen, ""))
                    sqlRead += "    ?, "
                    ocmdupdateMs.Parameters.AddWithValue("?", If(pkslno, ""))
                    sqlRead += "    ?, "
                    ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode").ToString().Trim())
                    sqlRead += "    To_Date('" & (Format(DateTime.Now, "dd/MM/yyyy ")) & "','dd/MM/yyyy hh24:mi:ss'), "
                    sqlRead += "    ?, "
                    ocmdupdateMs.Parameters.AddWithValue("?", HttpContext.Current.Session.SessionID.ToString().Trim)
                    sqlRead += "    ?, "
                    ocmdupdateMs.Parameters.AddWithValue("?", If(Machine, ""))
                    sqlRead += "    ? "
                    ocmdupdateMs.Parameters.AddWithValue("?", If(OsUser, ""))
                    sqlRead += "  )"
                    ocmdupdateMs.CommandText = sqlRead
                    ocmdupdateMs.ExecuteNonQuery()
                End If
            Else ''Delete 
                ' The release path deletes every lock row for this record and screen, whichever
                ' session inserted it.
                ocmdupdateMs.Parameters.Clear()
                sqlRead = "DELETE "
                sqlRead += "FROM Transblcklog "
                sqlRead += "WHERE Trc_Pkslno = ? "
                ocmdupdateMs.Parameters.AddWithValue("?", If(pkslno, ""))
                sqlRead += "AND Trc_Screen   = 'S' "
                sqlRead += "  ||? "
                ocmdupdateMs.Parameters.AddWithValue("?", If(trscreen, ""))
                sqlRead += "AND Trc_Module = 'WM'"
                ocmdupdateMs.CommandText = sqlRead
                ocmdupdateMs.ExecuteNonQuery()
            End If
            ' The success path for both branches commits and then leaves through Exit Function, so
            ' the caller receives Nothing.
            otrans.Commit()
            oConnection.Close()
            ''success
            Exit Function
        Catch ex As Exception
            ' Check, insert and delete failures all log and then return the same "FailInsert"
            ' string.
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            errstring = "FailInsert"
            Return errstring
        Finally
            ocmdupdateMs.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks a collection master finished with flag 'F', writing uid as both the finishing and
    ''' final user, Remarks, today's date in Rcc_Findate and the database SYSDATE in RCD_FINALDATE.
    ''' It returns True after commit even when rcsno matches no row. An update failure is rolled
    ''' back and returns False, while open and HO_CODE read failures are rethrown after disposal.
    ''' </summary>
    Public Function InsertFinishBillData(ByVal uid As String, ByVal Remarks As String, ByVal rcsno As String) As Boolean
        Dim appSettings As New AppSettings
        Dim ocmdinsertMs As New OleDbCommand
        Dim otrans As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim sqlRead As String = ""
        Dim strCount As String = ""
        Dim strHosp As String = ""
        Try
            oConnection.ConnectionString = appSettings.GetConnectionString()
            oConnection.Open()
            ocmdinsertMs.Connection = oConnection
            otrans = oConnection.BeginTransaction()
            ocmdinsertMs.Transaction = otrans
            ' This read runs outside the main Try, so a failure here reaches the caller as an exception.
            sqlRead = "select HO_CODE from hospital"
            ocmdinsertMs.CommandText = sqlRead
            strHosp = ocmdinsertMs.ExecuteScalar()
        Catch
            ocmdinsertMs.Dispose()
            oConnection.Dispose()
            Throw
        End Try
        ' Resets the text, because the update below is built with += on the same variable used for
        ' the HO_CODE query.
        sqlRead = ""
        Try
            ocmdinsertMs.Parameters.Clear()
            sqlRead += "UPDATE Recpcollectionmast "
            sqlRead += "SET Rcc_Finuscode = ?, "
            ocmdinsertMs.Parameters.AddWithValue("?", If(uid, ""))
            sqlRead += "  Rcc_Findate     = To_Date('" & (Format(DateTime.Now, "dd/MM/yyyy ")) & "','dd/MM/yyyy hh24:mi:ss'), "
            sqlRead += "  Rcc_Finremarks  = ?, "
            ocmdinsertMs.Parameters.AddWithValue("?", If(Remarks, ""))
            sqlRead += "  Rcc_Finish      = 'F', "
            sqlRead += "  RCC_FINALUSCODE = ?, "
            ocmdinsertMs.Parameters.AddWithValue("?", If(uid, ""))
            sqlRead += "  RCD_FINALDATE=SYSDATE "
            sqlRead += " WHERE Rcc_Slno    = ?"
            ocmdinsertMs.Parameters.AddWithValue("?", If(rcsno, ""))
            ocmdinsertMs.CommandText = sqlRead
            ocmdinsertMs.ExecuteNonQuery()
            ' These are the same fields UpdateBillCancelDetails resets to 'N' and null, so a
            ' cancel after finishing reopens the master.
            otrans.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            otrans.Rollback()
            Return False
        Finally
            ocmdinsertMs.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row holding Bal, RCC_FINISH and RCD_FINALDATE for a non-cancelled master, an
    ''' empty table when none matches, or Nothing after a logged error. Bal is (Rcn_Amount +
    ''' Rcn_Etcamt) minus (payments minus refunds). For example, 1000 + 100 billed and 800 paid with
    ''' 50 refunded leaves 350. When "Extra" is not "Y", this is the negative of the Balance checked
    ''' in UpdateBillCancelDetails.
    ''' </summary>
    Public Function GetBalAmtForBillSettlement(ByVal rcsno As String) As DataTable
        Dim oConnection As New OleDbConnection
        Dim ocmdGrid As New OleDbCommand
        Dim oDatagridTable As New DataTable
        Dim oDS As New DataSet
        Dim appSettings As New AppSettings
        Dim Sqlquery As String
        Try
            oConnection.ConnectionString = appSettings.GetConnectionString()
            oConnection.Open()
            ocmdGrid.Connection = oConnection
            Sqlquery = ""
            Sqlquery += "SELECT (NVL(Recpcollectionmast.Rcn_Amount,0) + NVL(Recpcollectionmast.Rcn_Etcamt,0)) - ((NVL(Rcn_Cash,0) + NVL(Rcn_Chk,0) + NVL(Rcn_Dd,0) + NVL(Rcn_Card,0) + NVL(RCN_NEFT,0)) - (NVL(Rfn_Cash,0) + NVL(Rfn_Chk,0) + NVL(Rfn_Dd,0) + NVL(Rfn_Card,0))) Bal, RCC_FINISH,RCD_FINALDATE "
            Sqlquery += "FROM Recpcollectionmast "
            ' NVL makes a null Rcc_Cancel count as 'N', and any other value excludes the row.
            Sqlquery += "WHERE NVL(Rcc_Cancel,'N') = 'N'  And Recpcollectionmast.RCC_slno= ?  "
            ocmdGrid.Parameters.AddWithValue("?", If(rcsno, ""))
            ocmdGrid.CommandText = Sqlquery
            ' Load reads every row before Using closes the reader, which must happen before the
            ' connection is closed below.
            Using readergetDetail As OleDbDataReader = ocmdGrid.ExecuteReader
                oDatagridTable.Load(readergetDetail)
            End Using
            oConnection.Close()
            Return oDatagridTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmdGrid.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
