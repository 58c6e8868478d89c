' Reads and writes CRM ticket notes, ticket status fields and the request-type master table, and
' looks up a patient's admission status and visit key. Every method opens its own OleDb connection
' from the configured connection string. It passes values through positional "?" placeholders,
' which are bound strictly in the order they are added. Writes run inside a transaction that is
' committed on success and rolled back in the Catch block, and they report True or False. Most
' readers log failures and return Nothing. GetIPPatient and CheckingRqstTypeDuplication log and
' then rethrow. GetTicketNotes, GetDepartmentsByGroupId and CheckingRqstTypeDuplication share the
' class-level _OleDbCommand, and each of them resets its Connection, CommandText and Parameters
' before running.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection

Partial Public Class CrmDAL
#Region "Variables"
#End Region
#Region "IP Visit"
    ''' <summary>
    ''' Returns whatever the database function find_admit_ipno yields for the patient number and the
    ''' session's HoCode, or "N" when it yields NULL, because of the NVL. A current HTTP request
    ''' with a session is required, since HoCode is read from HttpContext.Current.Session.
    ''' </summary>
    Public Function GetIPPatient(ByVal PtNo As String) As String
        Dim ts As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Result As String = ""
        Dim SqlCmd As String = ""
        Dim Priority As String = ""
        Try
            sqlCon.ConnectionString = ts.GetConnectionString
            sqlCon.Open()
            cmd.Connection = sqlCon
            SqlCmd = "select nvl(find_admit_ipno(?,?),'N') IPOPSTATUS from dual"
            cmd.CommandText = SqlCmd
            ' Binding order matters: the first "?" is the patient number and the second is HoCode.
            ' Appending "" turns a Nothing value into an empty string before binding.
            cmd.Parameters.AddWithValue("?", PtNo & "")
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            Result = cmd.ExecuteScalar
            sqlCon.Close()
            GetIPPatient = Result
        Catch ex As Exception
            ts.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Only the message is carried into the new exception, so callers lose the original
            ' exception type and stack trace. The full exception is written to the log just above.
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "GetVisitKey"
    ''' <summary>
    ''' Returns VSC_SLNO of the patient's VISITKEY row whose visit date, with the time part dropped
    ''' by TRUNC, equals the given VisitDate. When VisitDate is omitted, it matches the database
    ''' server's current date instead. With no matching row ExecuteScalar returns Nothing, and with
    ''' several rows only the first row's value comes back. Errors are logged and also return
    ''' Nothing, so callers cannot tell "no visit" from a failure.
    ''' </summary>
    Public Function GetVisitKey(ByVal _PatNo As String, Optional ByVal VisitDate As Date = Nothing) As String
        Dim tSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim tTable As New DataTable
        Dim tResult As String = ""
        Dim tSql As String = ""

        Try
            sqlCon.ConnectionString = tSettings.GetConnectionString
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            tSql = " SELECT VISITKEY.VSC_SLNO FROM VISITKEY WHERE VISITKEY.PT_NO=? AND  "
            ' An omitted Date is the default 01/01/0001 00:00:00, so passing that exact value
            ' explicitly also selects today's visits.
            If VisitDate = Nothing Then
                tSql = tSql & " TRUNC(VISITKEY.VSD_DATE)=trunc(sysdate) "
            Else
                ' The date is written into the SQL as a literal in dd/MM/yyyy form and parsed back
                ' with the same mask. For example, 5 March 2024 becomes
                ' to_date('05/03/2024','dd/MM/yyyy'). The patient number remains a bound
                ' parameter.
                tSql = tSql & " TRUNC(VISITKEY.VSD_DATE)=to_date('" & (New ClassDbFunctions).GetDateString(VisitDate, "dd/MM/yyyy") & "','dd/MM/yyyy')"
            End If

            sqlCmd.CommandText = tSql
            sqlCmd.Parameters.AddWithValue("?", _PatNo & "")
            tResult = sqlCmd.ExecuteScalar()
            sqlCon.Close()
            Return tResult
        Catch ex As Exception
            tSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This Close runs even after the one in Try, because closing an already closed
            ' OleDbConnection is allowed.
            sqlCon.Close()
            sqlCmd.Dispose()
            sqlCon.Dispose()
            tSettings = Nothing
        End Try
    End Function
#End Region
#Region "Ticket Notes"
    ''' <summary>
    ''' Inserts a new note when NotesID is 0; otherwise it updates the note identified by both
    ''' TicketSlNo and NotesID. The connection and transaction are opened before Try, so failures
    ''' there reach the caller as exceptions instead of a False result. For a new note, the
    ''' generated id is written back into _ticketNotes.NotesID, and the object keeps that id even if
    ''' the insert later rolls back.
    ''' </summary>
    Public Function SaveTicketNotes(ByVal _ticketNotes As Core.CrmTicketNotes) As Boolean
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim Result As Boolean
        Dim strSQL As String = ""
        Dim isNewNote As Boolean = False
        sqlCon.ConnectionString = tsSettings.GetConnectionString
        sqlCon.Open()
        sqlCmd.Connection = sqlCon
        sqlTran = sqlCon.BeginTransaction
        sqlCmd.Transaction = sqlTran
        Try
            If _ticketNotes.NotesID = 0 Then
                isNewNote = True

                ' The exclusive lock is held until Commit or Rollback. Two concurrent saves
                ' therefore cannot both read the same MAX(CN_NID) and insert the same id; the
                ' second one waits.
                sqlCmd.CommandText = "LOCK TABLE CRMNOTES IN EXCLUSIVE MODE"
                sqlCmd.ExecuteNonQuery()
                ' The next id is the current maximum plus one. With a maximum of 41 the new note
                ' gets 42. On an empty table, NVL turns the NULL maximum into 0, so the first note
                ' gets 1.
                strSQL = "select NVL(MAX(CN_NID),0) from CRMNOTES"
                sqlCmd.CommandText = strSQL
                _ticketNotes.NotesID = sqlCmd.ExecuteScalar + 1

                strSQL = "INSERT "
                strSQL += "INTO CRMNOTES "
                strSQL += "  ( "
                strSQL += "    CN_NID, "
                strSQL += "    CT_SLNO, "
                strSQL += "    CND_POSTEDDATE, "
                strSQL += "    US_CODE, "
                strSQL += "    CNC_NOTES, "
                strSQL += "    CNC_CANCEL "
                strSQL += "  ) "
                strSQL += "  VALUES "
                strSQL += "  ( "
                ' The id is concatenated into the SQL as a numeric literal. The remaining four
                ' values are bound to the "?" placeholders that follow.
                strSQL += " " & CStr(_ticketNotes.NotesID) & " ,"
                strSQL += " ?, "
                strSQL += " sysdate , "
                strSQL += " ?  , "
                strSQL += " ?  , "
                strSQL += " ?  "
                strSQL += "  )"

            Else
                strSQL = "UPDATE CRMNOTES "
                strSQL += "SET CND_POSTEDDATE      =sysdate, "
                strSQL += "  US_CODE         = ? , "
                strSQL += "  CNC_NOTES       = ? , "
                strSQL += "  CNC_CANCEL        = ? "
                ' The row count from ExecuteNonQuery is not checked. A NotesID that does not
                ' belong to the given ticket updates nothing and still commits and returns True.
                strSQL += "WHERE CT_SLNO    = ? and CN_NID=" & _ticketNotes.NotesID & ""
            End If
            sqlCmd.Parameters.Clear()
            sqlCmd.CommandText = strSQL

            ' The note text is bound with an explicit VarChar type, so its parameter type is fixed
            ' rather than inferred from the value as AddWithValue does.
            Dim _note As New Data.OleDb.OleDbParameter("?", Data.OleDb.OleDbType.VarChar)
            _note.Value = _ticketNotes.TicketNotes
            ' Placeholder order differs between the two statements. INSERT expects ticket, user,
            ' notes, cancel flag; UPDATE expects user, notes, cancel flag, ticket. That is why
            ' TicketSlNo is added first for a new note and last for an edit.
            If isNewNote Then
                sqlCmd.Parameters.AddWithValue("?", _ticketNotes.TicketSlNo & "")
            End If
            sqlCmd.Parameters.AddWithValue("?", _ticketNotes.UserCode & "")
            sqlCmd.Parameters.Add(_note)
            sqlCmd.Parameters.AddWithValue("?", _ticketNotes.IsCancelled & "")
            If Not isNewNote Then
                sqlCmd.Parameters.AddWithValue("?", _ticketNotes.TicketSlNo & "")
            End If

            sqlCmd.ExecuteNonQuery()
            strSQL = ""
            ' Committing also releases the CRMNOTES table lock taken for new notes.
            sqlTran.Commit()
            sqlCon.Close()
            Result = True
        Catch ex As Exception
            sqlTran.Rollback()
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Result = False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns a ticket's notes whose CNC_CANCEL is NULL or 'N', together with the posting user's
    ''' name from USERS. The inner join leaves out any note whose US_CODE has no USERS row. Passing
    ''' a nonzero _NoteSlno narrows the result to that one note, and the default 0 returns all of
    ''' them. Errors are logged and return Nothing.
    ''' </summary>
    Public Function GetTicketNotes(ByVal _TicketSlNo As String, Optional ByVal _NoteSlno As Integer = 0) As DataTable
        Dim ts As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Table As New DataTable
        Dim SqlCmd As String = ""
        Try
            sqlCon.ConnectionString = ts.GetConnectionString
            sqlCon.Open()
            _OleDbCommand.Connection = sqlCon

            SqlCmd = "SELECT CRMNOTES.CND_POSTEDDATE, "
            SqlCmd += "  CRMNOTES.US_CODE, "
            SqlCmd += "  CRMNOTES.CNC_NOTES, "
            SqlCmd += "  USERS.USC_NAME,CRMNOTES.CN_NID "
            SqlCmd += " FROM CRMNOTES, "
            SqlCmd += "  USERS "
            SqlCmd += " WHERE CRMNOTES.US_CODE =USERS.US_CODE "
            SqlCmd += " AND CT_SLNO            = ? "
            SqlCmd += " AND NVL(CNC_CANCEL,'N')='N'"

            If _NoteSlno <> 0 Then
                ' The note id is concatenated as an integer literal, so only the ticket serial is
                ' bound as a parameter.
                SqlCmd += " AND CRMNOTES.CN_NID=" & _NoteSlno & ""
            End If


            _OleDbCommand.CommandText = SqlCmd
            ' Clearing is needed because _OleDbCommand is shared, and parameters left from an
            ' earlier use would otherwise shift the positional binding.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", _TicketSlNo & "")

            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Table.Load(reader)
            End Using
            Return Table
        Catch ex As Exception
            ts.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCon.Close()
            _OleDbCommand.Dispose()
            sqlCon.Dispose()
            ts = Nothing
        End Try
    End Function
#End Region
#Region "Ticket Details"
    ''' <summary>
    ''' Overwrites eight ticket columns from the passed object and stamps TSD_DATE with the server
    ''' time, matching the row by CT_SLNO. Each value is bound as a string via "&amp; """, so a
    ''' Nothing property becomes an empty string, which Oracle stores as NULL. The nine AddWithValue
    ''' calls must stay in placeholder order, with CT_SLNO last.
    ''' </summary>
    Public Function UpdateTicketStaus(ByVal _ticket As Core.CrmTickets) As Boolean
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim strSQL As String = ""
        sqlCon.ConnectionString = tsSettings.GetConnectionString
        sqlCon.Open()
        sqlCmd.Connection = sqlCon
        sqlTran = sqlCon.BeginTransaction
        sqlCmd.Transaction = sqlTran
        Try
            strSQL = "UPDATE CRMTICKETS "
            strSQL += "SET CP_CODE      = ?, "
            strSQL += "  TSC_ID         = ?, "
            strSQL += "  CTC_AGENTUSCODE= ?, "
            strSQL += "  MH_CODE        = ?, "
            strSQL += "  GR_CODE        = ?, "
            strSQL += "  SG_CODE        = ?, "
            strSQL += "  PFOP_SLNO      = ?, "
            strSQL += "  TSD_DATE       = sysdate ,"
            strSQL += "  US_CODE        = ? "
            strSQL += "WHERE CT_SLNO    = ?"

            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.AddWithValue("?", _ticket.CP_CODE & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.TSC_ID & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.AgentUserCode & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.MH_CODE & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.GR_CODE & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.SG_CODE & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.PFOP_SLNO & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.US_CODE & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.CT_SLNO & "")
            sqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            sqlTran.Rollback()
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The argument is matched against FBSUBGROUP.SG_CODE, and the method returns the code and
    ''' description of the FBGROUP row that subgroup belongs to. An unknown code yields an empty
    ''' table, while an error is logged and returns Nothing.
    ''' </summary>
    Public Function GetDepartmentsByGroupId(ByVal GroupCode As String) As DataTable
        Dim ts As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Table As New DataTable
        Dim SqlCmd As String = ""
        Try
            sqlCon.ConnectionString = ts.GetConnectionString
            sqlCon.Open()
            _OleDbCommand.Connection = sqlCon

            SqlCmd = "SELECT FBGROUP.GR_CODE, "
            SqlCmd += "  FBGROUP.GRC_DESC "
            SqlCmd += "FROM FBGROUP, "
            SqlCmd += "  FBSUBGROUP "
            SqlCmd += "WHERE FBSUBGROUP.GR_CODE=FBGROUP.GR_CODE "
            SqlCmd += "AND FBSUBGROUP.SG_CODE  = ?"
            _OleDbCommand.CommandText = SqlCmd
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", GroupCode & "")

            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Table.Load(reader)
            End Using
            Return Table
        Catch ex As Exception
            ts.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCon.Close()
            _OleDbCommand.Dispose()
            sqlCon.Dispose()
            ts = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Writes only the cancel flag and the cancelling user, and stamps TSD_CANCELDATE with the
    ''' server time. The flag value comes from the caller, so the same call can store any value
    ''' there. No other ticket column changes.
    ''' </summary>
    Public Function CancelTicket(ByVal _ticket As Core.CrmTickets) As Boolean
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim strSQL As String = ""
        sqlCon.ConnectionString = tsSettings.GetConnectionString
        sqlCon.Open()
        sqlCmd.Connection = sqlCon
        sqlTran = sqlCon.BeginTransaction
        sqlCmd.Transaction = sqlTran
        Try
            strSQL = "UPDATE CRMTICKETS "
            strSQL += "SET TSC_CANCEL      = ?, "
            strSQL += "  TSC_CANCELUSCODE = ?, "
            strSQL += "  TSD_CANCELDATE     = sysdate "
            strSQL += " WHERE CT_SLNO    = ?"

            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.AddWithValue("?", _ticket.TSC_CANCEL & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.TSC_CANCELLUSCODE & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.CT_SLNO & "")
            sqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            sqlTran.Rollback()
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Updates the cancel flag, cancelling user and cancel date of the one note matched by
    ''' TicketSlNo and NotesID. Because GetTicketNotes returns only notes whose flag is NULL or 'N',
    ''' storing any other value hides the note from it.
    ''' </summary>
    Public Function CancelTicketNotes(ByVal _ticketNotes As Core.CrmTicketNotes) As Boolean
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim strSQL As String = ""
        sqlCon.ConnectionString = tsSettings.GetConnectionString
        sqlCon.Open()
        sqlCmd.Connection = sqlCon
        sqlTran = sqlCon.BeginTransaction
        sqlCmd.Transaction = sqlTran
        Try
            strSQL = "UPDATE CRMNOTES "
            strSQL += "SET CNC_CANCEL      = ?, "
            strSQL += "  CNC_CANUSCODE = ?, "
            strSQL += "  CND_CANDATE     = sysdate "
            ' NotesID is concatenated as a literal, so only three "?" placeholders remain, bound
            ' as flag, user and ticket in that order.
            strSQL += "WHERE CT_SLNO    = ? and CN_NID=" & _ticketNotes.NotesID & ""


            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.AddWithValue("?", _ticketNotes.IsCancelled & "")
            sqlCmd.Parameters.AddWithValue("?", _ticketNotes.CancelUserCode & "")
            sqlCmd.Parameters.AddWithValue("?", _ticketNotes.TicketSlNo & "")
            sqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            sqlTran.Rollback()
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets only the assigned agent on the ticket. Nothing checks whether another agent already
    ''' holds it, so the last call wins.
    ''' </summary>
    Public Function PickupTicket(ByVal _ticket As Core.CrmTickets) As Boolean
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim strSQL As String = ""
        sqlCon.ConnectionString = tsSettings.GetConnectionString
        sqlCon.Open()
        sqlCmd.Connection = sqlCon
        sqlTran = sqlCon.BeginTransaction
        sqlCmd.Transaction = sqlTran
        Try
            strSQL = "UPDATE CRMTICKETS "
            strSQL += "SET CTC_AGENTUSCODE= ? "
            strSQL += "WHERE CT_SLNO    = ?"

            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.AddWithValue("?", _ticket.AgentUserCode & "")
            sqlCmd.Parameters.AddWithValue("?", _ticket.CT_SLNO & "")
            sqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
            sqlCon.Close()
            Return True
        Catch ex As Exception
            sqlTran.Rollback()
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function
#End Region
#Region "Request Code"
    ''' <summary>
    ''' Returns every request type, or only the one whose CR_CODE equals slno when slno is
    ''' non-empty. A code with no match yields an empty table, while an error is logged and returns
    ''' Nothing.
    ''' </summary>
    Public Function LoadRqstTypeDetails(Optional ByVal slno As String = "") As DataTable
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim cTable As New DataTable
        Dim strSQL As String = ""
        Try
            sqlCon.ConnectionString = tsSettings.GetConnectionString
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            strSQL += "SELECT CR_CODE, "
            strSQL += "  CRC_STATUS, "
            strSQL += "  CRC_DESC "
            strSQL += "  FROM CRMREQUESTTYPES "
            If slno <> "" Then
                strSQL += "   Where CR_CODE= ?"
                ' The parameter is added only together with the WHERE clause that contains its
                ' placeholder, which keeps the number of "?" and bound values equal.
                sqlCmd.Parameters.AddWithValue("?", slno & "")
            End If
            sqlCmd.CommandText = strSQL
            Using sdrCategory As OleDbDataReader = sqlCmd.ExecuteReader
                cTable.Load(sdrCategory)
            End Using
            sqlCon.Close()

            Return cTable
        Catch ex As Exception
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new request type when CR_CODE is empty; otherwise it updates the description and
    ''' status of that code. In VB, a CR_CODE of Nothing also compares equal to "", so it too takes
    ''' the insert path. The generated code is not written back into _CrmRqst, and the connection is
    ''' opened before Try, so failures there propagate instead of returning False.
    ''' </summary>
    Public Function SaveCRMRqstType(ByVal _CrmRqst As CrnRqstType) As Boolean
        Dim tsSettings As New AppSettings
        Dim sqlCon As New System.Data.OleDb.OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim sqlTran As OleDbTransaction
        Dim ClsFns As New ClassDbFunctions
        Dim RqstCode As String = ""
        Dim bResult As Boolean
        Dim strSQL As String = ""
        sqlCon.ConnectionString = tsSettings.GetConnectionString
        sqlCon.Open()
        sqlCmd.Connection = sqlCon
        sqlTran = sqlCon.BeginTransaction
        sqlCmd.Transaction = sqlTran
        Try
            If _CrmRqst.CR_CODE = "" Then
                ' Only the code generation receives the trimmed, upper-cased description. The
                ' INSERT below stores CRC_DESC exactly as the caller passed it.
                RqstCode = ClsFns.GetMasterMaxNo(_CrmRqst.CRC_DESC.Trim().ToUpper(), "CRMREQUESTTYPES", "CR_CODE", 4, "")
                strSQL = "INSERT INTO CRMREQUESTTYPES(CR_CODE , "
                strSQL += "    CRC_DESC  , "
                strSQL += "    CRC_STATUS ) "
                strSQL += "  VALUES ( "
                strSQL += " ?, "
                strSQL += " ?, "
                strSQL += " ?) "
                sqlCmd.CommandText = strSQL
                sqlCmd.Parameters.AddWithValue("?", RqstCode & "")
                sqlCmd.Parameters.AddWithValue("?", _CrmRqst.CRC_DESC & "")
                sqlCmd.Parameters.AddWithValue("?", _CrmRqst.CRC_STATUS & "")
                sqlCmd.ExecuteNonQuery()
            Else
                strSQL = " UPDATE CRMREQUESTTYPES "
                strSQL += "   SET "
                strSQL += "       CRC_DESC = ?, "
                strSQL += "       CRC_STATUS = ? "
                strSQL += " WHERE CR_CODE = ? "
                sqlCmd.CommandText = strSQL
                sqlCmd.Parameters.AddWithValue("?", _CrmRqst.CRC_DESC & "")
                sqlCmd.Parameters.AddWithValue("?", _CrmRqst.CRC_STATUS & "")
                sqlCmd.Parameters.AddWithValue("?", _CrmRqst.CR_CODE & "")
                sqlCmd.ExecuteNonQuery()
            End If
            sqlTran.Commit()
            sqlCon.Close()
            bResult = True
        Catch ex As Exception
            sqlTran.Rollback()
            tsSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bResult = False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
        ' bResult is set in both Try and Catch, so the value returned reflects whether the commit
        ' ran.
        Return bResult
    End Function
    ''' <summary>
    ''' The stored description and the trimmed Request are both upper-cased, so the match ignores
    ''' case. Failures are logged and rethrown rather than returned as Nothing.
    ''' </summary>
    Public Function CheckingRqstTypeDuplication(ByVal Request As String) As DataTable
        Dim _SqlCmd As String = ""
        Dim CrmRqst As New DataTable
        Try
            ' Uses the class-level _sqlCon and _appSetting rather than locals, and disposes both
            ' the shared connection and the shared command in Finally. A returned table with zero
            ' rows means no stored description matches.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _SqlCmd = "SELECT CR_CODE FROM CRMREQUESTTYPES WHERE UPPER(CRC_DESC)= ?"
            _OleDbCommand.CommandText = _SqlCmd
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", Request.Trim().ToUpper() & "")
            ' Each matching CR_CODE becomes a row, so stored descriptions that differ only in case
            ' or in surrounding spaces of the input all appear.
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                CrmRqst.Load(reader)
            End Using
            Return CrmRqst
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region
End Class
