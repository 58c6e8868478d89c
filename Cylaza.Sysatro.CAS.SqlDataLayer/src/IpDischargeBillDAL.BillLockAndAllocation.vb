' Inpatient discharge-billing data access over OleDb with Oracle SQL, each call opening and
' disposing its own connection. InsertBlockDischargeBill, SelectBlockListForEditing and
' ReleaseLock form an edit lock: the first records who holds a bill or admission, the second
' reports the holder, and the third removes the record and returns status DBP to PDD. All three
' are tied to the current ASP.NET session ID, so they need a request with session state. The other
' methods are single lookups or one procedure call; most log errors through
' AppSettings.SaveTextToFile and return False or Nothing instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Takes the lock in one of two places. With mode "E" it replaces this session's row in
    ''' Transblckiplog for the DTO's key, screen and module. With any other mode, including the
    ''' default empty string, it stamps the admission in Ipadmiss with the processing user,
    ''' terminal, OS user, database SID and serial, and sets status DBP. Both paths run in one
    ''' transaction. Returns True after commit and False after rollback and logging; True does not
    ''' prove that a row changed.
    ''' </summary>
    Public Function InsertBlockDischargeBill(ByVal Blockitem As DischargebillDto, Optional ByVal mode As String = "") As Boolean
        ' AppSettings supplies both the connection string and the log writer used in Catch.
        Dim ArTables As New AppSettings
        Dim thisTransaction As System.Data.OleDb.OleDbTransaction = Nothing
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim trno As Integer = 0
        Dim sqlquery As String = ""

        Try

            Dim Record As DischargebillDto

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The mode E delete and insert must succeed together; if the insert fails, the
            ' rollback restores the session's earlier lock row instead of leaving none.
            thisTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = thisTransaction

            Record = Blockitem

            If mode = "E" Then
                ' Only the row written by this web session is removed, so a row another session
                ' holds for the same key, screen and module is not deleted here.
                sqlquery = "Delete From Transblckiplog Where Trc_Pkslno = ?" & _
                " And Trc_Screen = ? And Trc_Module = ?" & _
                " And Trc_Websessionid = '" & HttpContext.Current.Session.SessionID & "'"

                dbCommand.CommandText = sqlquery
                ' OleDb binds each ? marker by position, not by parameter name, so the order of
                ' AddWithValue calls must match the marker order in the text; the names are labels
                ' only. Null DTO fields are sent as empty strings.
                dbCommand.Parameters.AddWithValue("Trc_Pkslno", If(Record.Trc_Pkslno, ""))
                dbCommand.Parameters.AddWithValue("Trc_Screen", If(Record.Trc_Screen, ""))
                dbCommand.Parameters.AddWithValue("Trc_Module", If(Record.Trc_Module, ""))
                dbCommand.ExecuteNonQuery()


                sqlquery = "Insert Into Transblckiplog(Trc_Module,Trc_Screen,Trc_Pkslno,Trc_Machine,Trc_Osuser,"
                sqlquery = sqlquery & " Trc_Eduscode,Trn_Orasid,Trn_Oraserial,Trd_Date,Trc_Websessionid) Values ("

                sqlquery = sqlquery & "?,?,?, "
                sqlquery = sqlquery & "?,?,?,"
                ' Trd_Date takes Sysdate, the database server's clock rather than the web
                ' server's, and the session ID is written into the text, so only eight markers
                ' need values.
                sqlquery = sqlquery & "?,?,Sysdate, "
                sqlquery = sqlquery & "'" & HttpContext.Current.Session.SessionID & "' )  "

                dbCommand.CommandText = sqlquery
                ' The command still holds the three delete parameters; without Clear they would
                ' take the first markers and shift every binding.
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("Trc_Module", If(Record.Trc_Module, ""))
                dbCommand.Parameters.AddWithValue("Trc_Screen", If(Record.Trc_Screen, ""))
                dbCommand.Parameters.AddWithValue("Trc_Pkslno", If(Record.Trc_Pkslno, ""))
                dbCommand.Parameters.AddWithValue("Trc_Machine", If(Record.Trc_Machine, ""))
                dbCommand.Parameters.AddWithValue("Trc_Osuser", If(Record.Trc_Osuser, ""))
                dbCommand.Parameters.AddWithValue("Trc_Eduscode", If(Record.Trc_Eduscode, ""))
                dbCommand.Parameters.AddWithValue("Trn_Orasid", If(Record.Trn_Orasid, ""))
                dbCommand.Parameters.AddWithValue("Trn_Oraserial", If(Record.Trc_Oraserial, ""))
                dbCommand.ExecuteNonQuery()

            Else
                ' The same user, terminal, OS user, SID and serial values are copied onto the
                ' admission row itself, keyed by Ip_No.
                sqlquery = "Update Ipadmiss Set Ipc_Disbillprocess_Uscode = ?,"

                sqlquery = sqlquery & "Ipc_Disbillpros_Usrterminal = ?,Ipc_Disbillpros_Osuser = ?, "
                sqlquery = sqlquery & "Ipc_Orasid = ?,Ipc_Oraserial = ?,"

                sqlquery = sqlquery & "Ipd_Processeddate = Sysdate,Ipc_Websessionid = '" & HttpContext.Current.Session.SessionID & "',IPC_CURSTATUS='DBP' "

                ' An admission already in status DBC is skipped. A null status also fails the <>
                ' test in SQL, so such a row is not updated either. In both cases no row is
                ' affected and the method still returns True.
                sqlquery = sqlquery & "Where Ip_No = ? and IPC_CURSTATUS<>'DBC'"

                dbCommand.CommandText = sqlquery
                dbCommand.Parameters.AddWithValue("Ipc_Disbillprocess_Uscode", If(Record.Trc_Eduscode, ""))
                dbCommand.Parameters.AddWithValue("Ipc_Disbillpros_Usrterminal", If(Record.Trc_Machine, ""))
                dbCommand.Parameters.AddWithValue("Ipc_Disbillpros_Osuser", If(Record.Trc_Osuser, ""))
                dbCommand.Parameters.AddWithValue("Ipc_Orasid", If(Record.Trn_Orasid, ""))
                dbCommand.Parameters.AddWithValue("Ipc_Oraserial", If(Record.Trc_Oraserial, ""))
                dbCommand.Parameters.AddWithValue("Ip_No", If(Record.IP_NO, ""))
                dbCommand.ExecuteNonQuery()

            End If

            Record = Nothing

            thisTransaction.Commit()
            dbConnection.Close()
            Return True

        Catch ex As Exception
            If thisTransaction IsNot Nothing Then
                If thisTransaction IsNot Nothing Then thisTransaction.Rollback()
            End If
            ' The log entry carries the class and method name, the message and the request's
            ' RawUrl; the exception is not rethrown, so callers see only the False result.
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally disposes the command and the connection on every path, including the returns
            ' inside Try and Catch.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reports who holds a lock. It returns an empty table when nobody does and Nothing after a
    ''' logged error. Mode DBIS reads the holder that the non-E path of InsertBlockDischargeBill
    ''' stamps on the admission, keyed by Ip_No. Any other mode serves as the Trc_Screen value for a
    ''' Transblckiplog lookup limited to module IP and rows with Trc_Notrelease 'N'.
    ''' </summary>
    Public Function SelectBlockListForEditing(ByVal trcpkslno As String, Optional ByVal mode As String = "") As DataTable
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim dttable As New DataTable

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            If mode = "DBIS" Then
                ' Aliases give the admission columns the names used in the Transblckiplog branch
                ' (Trc_Machine, Trc_Osuser, Trc_Websessionid), so callers can read either result
                ' alike; the user code column keeps a different name in each branch.
                sqlquery = "Select Ipc_Disbillpros_Usrterminal Trc_Machine,Ipc_Disbillpros_Osuser Trc_Osuser, "
                sqlquery = sqlquery & "Ipc_Disbillprocess_Uscode,Users.Usc_Name,Ipc_Websessionid Trc_Websessionid "
                ' This is an inner join with Users, so an admission whose processing user code is
                ' null or unknown returns no row, the same as no lock.
                sqlquery = sqlquery & "From Ipadmiss,Users Where Users.Us_Code = Ipadmiss.Ipc_Disbillprocess_Uscode "
                sqlquery = sqlquery & "And Ip_No = ?"
                dbCommand.Parameters.AddWithValue("Ip_No", If(trcpkslno, ""))
            Else
                sqlquery = "Select Trc_Machine,Trc_Osuser,Trc_Eduscode,Users.Usc_Name,Trc_Websessionid From Transblckiplog,Users "
                sqlquery = sqlquery & "Where Users.Us_Code = Transblckiplog.Trc_Eduscode And Trc_Module = 'IP' And Trc_Screen = ? "
                sqlquery = sqlquery & "And Trc_Pkslno = ? And Trc_Notrelease = 'N' "
                ' Here mode doubles as the screen code and is bound before the key to match the
                ' marker order.
                dbCommand.Parameters.AddWithValue("Trc_Screen", If(mode, ""))
                dbCommand.Parameters.AddWithValue("Trc_Pkslno", If(trcpkslno, ""))
            End If


            dbCommand.CommandText = sqlquery

            ' Load copies every row before the reader closes, so the table stays usable after the
            ' connection is disposed.
            Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dttable.Load(dbDataReader)
            End Using


            Return dttable


        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Undoes InsertBlockDischargeBill for the current session. Mode E deletes the DBED screen row
    ''' keyed by the DTO's DMC_SLNO. Any other mode clears the processing columns of the admission
    ''' given by IP_NO. The statements run one after another without a transaction, and any
    ''' exception returns False without a log entry.
    ''' </summary>
    Public Function ReleaseLock(ByVal Blockitem As DischargebillDto, ByVal sMode As String) As Boolean
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim dttable As New DataTable

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            With Blockitem
                If sMode = "E" Then
                    sqlquery = "Delete From Transblckiplog Where Trc_Pkslno = ?" & _
                        " And Trc_Screen = 'DBED' And Trc_Websessionid = '" & HttpContext.Current.Session.SessionID & "'"
                    dbCommand.Parameters.AddWithValue("Trc_Pkslno", If(.DMC_SLNO, ""))
                Else
                    sqlquery = "Update Ipadmiss Set Ipc_Disbillprocess_Uscode = NULL,"
                    sqlquery = sqlquery & "Ipc_Disbillpros_Usrterminal = NULL,Ipc_Disbillpros_Osuser = NULL, "
                    sqlquery = sqlquery & "Ipc_Orasid = NULL,Ipc_Oraserial = NULL,"
                    ' Decode turns status DBP back into PDD and keeps any other status, so DBC
                    ' stays DBC. The session filter means an admission stamped by another session
                    ' is not cleared.
                    sqlquery = sqlquery & "Ipd_Processeddate = NULL,Ipc_Websessionid=NULL,IPC_CURSTATUS=Decode(IPC_CURSTATUS,'DBP','PDD',IPC_CURSTATUS) Where Ip_No = ? " & _
                        "And Ipc_Websessionid = '" & HttpContext.Current.Session.SessionID & "'"
                    dbCommand.Parameters.AddWithValue("Ip_No", If(.IP_NO, ""))

                End If

                dbCommand.CommandText = sqlquery
                dbCommand.ExecuteNonQuery()

                ' This update runs in both modes and always keys on IP_NO, even in mode E, where
                ' the first statement keyed on DMC_SLNO. It returns an admission in DBP that this
                ' session stamped to PDD.
                sqlquery = "Update Ipadmiss Set IPC_CURSTATUS='PDD' where  Ip_No = ? and IPC_CURSTATUS='DBP' And Ipc_Websessionid = '" & HttpContext.Current.Session.SessionID & "'"
                dbCommand.CommandText = sqlquery
                ' Clear drops the first statement's parameter so that Ip_No binds to the only
                ' marker.
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("Ip_No", If(.IP_NO, ""))
                dbCommand.ExecuteNonQuery()
            End With
            Return True

        Catch ex As Exception
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the terminal, OS user, SID and Serial# of the Oracle session that serves this very
    ''' connection, found by matching v$session.SID to sys_context('USERENV','SID'). It needs read
    ''' access to v$session and returns Nothing after a logged error.
    ''' </summary>
    Public Function GetSessionDetails() As DataTable
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim dttable As New DataTable

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            sqlquery = "select terminal,osuser,SID,Serial# from v$session where SID in (SELECT sys_context('USERENV', 'SID') FROM DUAL)"

            dbCommand.CommandText = sqlquery

            Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dttable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dttable


        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                   (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                   " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill's Dmc_Claim flag, with a null flag read as 'N'. If no Disbillmast row has
    ''' that serial, ExecuteScalar returns Nothing and so does the method. After a logged error the
    ''' Boolean False becomes the string "False", which callers must tell apart from a real flag.
    ''' </summary>
    Public Function GetSubmissionStatus(ByVal dmcSlno As String) As String
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim result As String
        Dim status As String = "0"

        Try
            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sqlquery = "Select Nvl(Dmc_Claim,'N') From Disbillmast Where Dmc_Slno = ? "

            dbCommand.CommandText = sqlquery
            dbCommand.Parameters.AddWithValue("Dmc_Slno", If(dmcSlno, ""))
            status = dbCommand.ExecuteScalar()

            result = status

            Return result


        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls PROC_IPCHANGEINSURANCE inside a transaction and commits on success. The method itself
    ''' only returns True when the call completes and False after logging.
    ''' </summary>
    Public Function ReloadProcedureInsurance(ByVal ipno As String, ByVal ptno As String, ByVal mhcode As String, ByVal sccode As String, ByVal insslno As String) As Boolean
        Dim ArTables As New AppSettings
        Dim thisTransaction As System.Data.OleDb.OleDbTransaction
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""

        Try
            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            thisTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = thisTransaction

            ' The BEGIN ... END; wrapper runs the call as one anonymous PL/SQL block. Its five
            ' markers take admission number, patient number, mhcode, sccode and insurance serial
            ' in the order they are added below.
            sqlquery = sqlquery & "BEGIN "
            sqlquery = sqlquery & "  PROC_IPCHANGEINSURANCE(?,?,?,?,?) ; "
            sqlquery = sqlquery & "END;"

            dbCommand.CommandText = sqlquery
            dbCommand.Parameters.AddWithValue("ipno", If(ipno, ""))
            dbCommand.Parameters.AddWithValue("ptno", If(ptno, ""))
            dbCommand.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            dbCommand.Parameters.AddWithValue("sccode", If(sccode, ""))
            dbCommand.Parameters.AddWithValue("insslno", If(insslno, ""))
            dbCommand.ExecuteNonQuery()

            thisTransaction.Commit()
            dbConnection.Close()
            Return True

        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    '*<Summary> Get Recalc Flag For Insurance
    Public Function GetRecalcFlagForInsurance(ByVal insSlno As String) As String
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim result As String

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' Reads the recalculation-required flag of one patient insurance record, with null
            ' read as 'N'. An unknown Ins_Slno returns Nothing, and so does a logged error, so
            ' Nothing does not tell the two cases apart.
            sqlquery = "Select Nvl(Ptc_Iprecalcrequired,'N') Ptc_Iprecalcrequired From Patinsurance Where Ins_Slno = ?"

            dbCommand.CommandText = sqlquery
            dbCommand.Parameters.AddWithValue("Ins_Slno", If(insSlno, ""))
            result = dbCommand.ExecuteScalar()

            Return result


        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                   (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                   " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    '*<Summary> Check Exclude limit
    Public Function GetExcludedCategoryStatus(ByVal insSlno As String, ByVal pcCode As String) As String
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim result As String

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' Reads the exclude-limit flag for one insurance and category pair, with null read as
            ' 'N'. A pair with no row returns Nothing; if the pair matched several rows,
            ' ExecuteScalar would return only the first row's value.
            sqlquery = "Select Nvl(Inc_Excludelimit,'N') ExcludeLimit From Ins_Categwisecopay Where Ins_Slno = ?" & _
                " And Pc_Code = ? "

            dbCommand.CommandText = sqlquery
            dbCommand.Parameters.AddWithValue("Ins_Slno", If(insSlno, ""))
            dbCommand.Parameters.AddWithValue("Pc_Code", If(pcCode, ""))
            result = dbCommand.ExecuteScalar()

            Return result


        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                   (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                   " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a single value: the highest Dpc_Slno among the bill's allocations that are not
    ''' cancelled.
    ''' </summary>
    Public Function GetAllocationDetails(ByVal dmcSlno As String) As String
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim result As String
        Dim status As String = "0"

        Try
            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' Max over no rows still yields one row holding NULL, so Nvl turns "no live
            ' allocation" into 'N' instead of Nothing, and a null Dpc_Cancel counts as not
            ' cancelled. For example, allocations 3 (Dpc_Cancel null) and 5 (Dpc_Cancel 'Y') give
            ' 3.
            sqlquery = "Select Nvl(Max(Dpc_Slno),'N') Dpc_Slno From Disbillpayeealloc Where Dmc_Slno = ? And Nvl(Dpc_Cancel,'N') = 'N' "

            dbCommand.CommandText = sqlquery
            dbCommand.Parameters.AddWithValue("Dmc_Slno", If(dmcSlno, ""))
            status = dbCommand.ExecuteScalar()

            result = status

            Return result


        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' On error, the Boolean False is converted to the string "False".
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row for each uncancelled payee allocation of the bill under the given admission,
    ''' with customer, amounts and the bill's receipt discount. The table is empty when there are
    ''' none, and the method returns Nothing after a logged error.
    ''' </summary>
    Public Function GetBillAllocatonDetails(ByVal dmcSlno As String, ByVal ipNo As String) As DataTable
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim dttable As New DataTable

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' Dmc_Cacr R shows as Credit and C as Cash; any other code shows null. Alloc_Amt and
            ' Settled_Amt count null parts as 0, so Dpn_Ptpayable 1500 with a null Dpn_Credit
            ' gives 1500. The Oracle (+) outer join keeps allocations with no matching customer,
            ' leaving Cu_Code and Cuc_Name null. Discount sums Irn_Discount over the bill's
            ' uncancelled receipts whose type is not A. It is 0 when there are none and repeats
            ' the same total on every row.
            sqlquery = "Select Dp_No,To_Char(Dpd_Date,'dd/MM/yyyy') Dpd_Date,Decode(Dmc_Cacr,'R','Credit','C','Cash') Type,Customer.Cu_Code,Cuc_Name," & _
               " (Nvl(Dpn_Ptpayable,0) + Nvl(Dpn_Credit,0)) Alloc_Amt, (Nvl(Dpn_Ptpayrecvd,0) + Nvl(Dpn_Crrecvd,0)) Settled_Amt, Dpn_Totalamt," & _
               "Nvl((Select Sum(Ipreceipt.Irn_Discount) From Ipreceipt Where Dmc_Slno = ? And Dmc_Type <> 'A' And Irc_Cancel Is Null),0)Discount" & _
               " From Disbillpayeealloc,Customer Where Disbillpayeealloc.Cu_Code = Customer.Cu_Code(+)" & _
               " And Dmc_Slno = ? And Ip_No = ? And Nvl(Dpc_Cancel,'N') = 'N'"

            dbCommand.CommandText = sqlquery
            ' The bill serial is bound twice because it appears twice: first in the discount
            ' subquery, then in the outer filter. Ip_No binds to the last marker.
            dbCommand.Parameters.AddWithValue("Dmc_Slno_Receipt", If(dmcSlno, ""))
            dbCommand.Parameters.AddWithValue("Dmc_Slno", If(dmcSlno, ""))
            dbCommand.Parameters.AddWithValue("Ip_No", If(ipNo, ""))

            Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dttable.Load(dbDataReader)
            End Using

            dbConnection.Close()
            Return dttable

        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each tax code and its split percentage set in Roomdetl for one room type and
    ''' category code. The table is empty when none are set, and the method returns Nothing after a
    ''' logged error.
    ''' </summary>
    Public Function GetRoomtypeWiseTaxDetails(ByVal rtCode As String, ByVal pcCode As String) As DataTable
        Dim ArTables As New AppSettings
        Dim dbConnection As New System.Data.OleDb.OleDbConnection
        Dim dbCommand As New System.Data.OleDb.OleDbCommand
        Dim sqlquery As String = ""
        Dim dttable As New DataTable

        Try

            dbConnection.ConnectionString = ArTables.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sqlquery = "Select Rdc_Taxcode,Rdn_Taxsplitper From Roomdetl Where Rt_Code = ? And Pc_Code = ?"

            dbCommand.CommandText = sqlquery
            dbCommand.Parameters.AddWithValue("Rt_Code", If(rtCode, ""))
            dbCommand.Parameters.AddWithValue("Pc_Code", If(pcCode, ""))

            Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dttable.Load(dbDataReader)
            End Using

            dbConnection.Close()
            Return dttable

        Catch ex As Exception
            ArTables.SaveTextToFile("Method : " + _
                (System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + (" : " + System.Reflection.MethodBase.GetCurrentMethod.Name)) & " , Exception: " & ex.Message & _
                " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
