' Data access for outpatient consulting rooms: it lists active rooms, a day's visits, doctor and
' patient rows and a room's occupancy history, assigns and releases rooms, and reports whether a
' patient or doctor has a status 'S' visit today. Every method opens its own OleDb connection from
' AppSettings, sets the class-level sClinicalUser, binds positional "?" parameters and disposes
' the command and connection in Finally. On any exception, each method logs through
' AppSettings.SaveTextToFile and returns a failure value (Nothing, False or "Failed") instead of
' rethrowing. Assignroom and AssignroomConsulted set the room's engaged flag, link the visit to
' the room and insert an occupancy row in one transaction, while Releaseroom clears the flag and
' the link but leaves occupancy rows in place.
Imports System.Data.OleDb

Imports System.Web
Imports System.Reflection

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OpConsultDAL

    ''' <summary>
    ''' Returns the rooms for an OPD and mhcode whose CRC_STATUS is 'Y', or Nothing on failure, so
    ''' callers can tell a failure (Nothing) from no matching rooms (an empty table).
    ''' </summary>
    Public Function OProoms(ByVal mhcode As String, ByVal opdcode As String) As DataTable
        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()
        Dim dbDataTable As New DataTable
        Dim Appsettings As New AppSettings
        Dim Strsql As String = ""
        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            Strsql = " select * from CONSULTINGROOMMASTER where OPDC_CODE=? and CRC_MHCODE=? and CRC_STATUS='Y' "
            Command.CommandText = Strsql
            ' OleDb ignores the "?" names and binds by position, so opdcode must be added before
            ' mhcode to match the SQL, even though the signature lists mhcode first.
            Command.Parameters.AddWithValue("?", If(opdcode, ""))
            Command.Parameters.AddWithValue("?", If(mhcode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                dbDataTable.Load(myReader)
            End Using
            Connection.Close()
            OProoms = dbDataTable
        Catch ex As Exception
            ' The log text combines the method and type names, the exception message and the raw
            ' URL of the current HTTP request.
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            OProoms = Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a day's visits for an mhcode and OPD code, filtered by VSC_STATUS: an empty
    ''' vscstatus matches rows whose status is null, and any other value must match exactly.
    ''' </summary>
    Public Function OP_VisitList(ByVal mhcode As String, ByVal opdcode As String, ByVal vscstatus As String, ByVal appdate As Date) As DataTable
        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()
        Dim dbDataTable As New DataTable
        Dim Appsettings As New AppSettings
        Dim Strsql As String = ""
        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            ' VB string equality treats Nothing as equal to "", so a Nothing vscstatus also takes
            ' the "is null" branch and adds no fourth parameter.
            If vscstatus = "" Then
                Strsql = "select * from visitdetl where VSD_DATE= to_date(?,'dd/MM/yyyy') and MH_CODE=? and VSC_OPDCODE=? and VSC_STATUS is null"
            Else
                Strsql = "select * from visitdetl where VSD_DATE= to_date(?,'dd/MM/yyyy') and MH_CODE=? and VSC_OPDCODE=? and VSC_STATUS =?"
            End If
            Command.CommandText = Strsql
            ' The date is formatted with the invariant culture in the same dd/MM/yyyy pattern as
            ' the to_date mask, so the result does not depend on the server culture; any time part
            ' of appdate is dropped.
            Command.Parameters.AddWithValue("?", appdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Command.Parameters.AddWithValue("?", If(mhcode, ""))
            Command.Parameters.AddWithValue("?", If(opdcode, ""))
            ' This condition must mirror the branch above: the null-status SQL has three
            ' placeholders and the other has four, so the parameter count matches the SQL that was
            ' chosen.
            If vscstatus <> "" Then
                Command.Parameters.AddWithValue("?", vscstatus)
            End If
            Using myReader As OleDbDataReader = Command.ExecuteReader
                dbDataTable.Load(myReader)
            End Using
            Connection.Close()
            OP_VisitList = dbDataTable
        Catch ex As Exception
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            OP_VisitList = Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every doctor column for one DO_CODE; the table is empty when no doctor matches and
    ''' Nothing on failure.
    ''' </summary>
    Public Function doc_details(ByVal docode As String) As DataTable
        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()
        Dim dbDataTable As New DataTable
        Dim Appsettings As New AppSettings
        Dim Strsql As String = ""
        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            Strsql = "select * from doctor where DO_CODE=?"
            Command.CommandText = Strsql
            Command.Parameters.AddWithValue("?", If(docode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                dbDataTable.Load(myReader)
            End Using
            Connection.Close()
            doc_details = dbDataTable
        Catch ex As Exception
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            doc_details = Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    Public Function Pat_details(ByVal patcode As String) As DataTable
        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()
        Dim dbDataTable As New DataTable
        Dim Appsettings As New AppSettings
        Dim Strsql As String = ""
        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            ' This is an inner join, so a patient whose sa_code has no salutation row returns no
            ' row at all; sac_desc comes first, followed by all patient columns.
            Strsql = " select sa.sac_desc,pt.* from patient pt ,salutation sa  where pt.sa_code=sa.sa_code and pt.PT_NO=? "
            Command.CommandText = Strsql
            Command.Parameters.AddWithValue("?", If(patcode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                dbDataTable.Load(myReader)
            End Using
            Connection.Close()
            Pat_details = dbDataTable
        Catch ex As Exception
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Pat_details = Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Assigns a room to a visit: it marks the room engaged, stores the room code on the visit and
    ''' inserts an OPROOMOCCUPANCY row, returning True only when all three steps commit.
    ''' </summary>
    Public Function Assignroom(ByVal asnrm As AssignroomDto) As Boolean
        Dim Trans As OleDbTransaction

        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()

        Dim Appsettings As New AppSettings

        Dim dbManager As New ClassDbFunctions()
        Dim Dtab As New DataTable()
        Dim Strsql As String = ""

        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            ' All later statements run on this transaction, so the flag update, the visit update
            ' and the insert commit together or are rolled back together in Catch.
            Trans = Connection.BeginTransaction()
            Command.Transaction = Trans

            ' The flag is set without reading its current value first; the update affects zero
            ' rows when rcode matches no room, and that does not raise an error.
            Strsql = " update CONSULTINGROOMMASTER set CRC_ENGAGED='Y' where CRC_CODE=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.rcode, ""))
            Command.ExecuteNonQuery()

            Strsql = " update visitdetl set VSC_ROOMCODE=? where VSC_SLNO=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.rcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.vscode, ""))
            Command.ExecuteNonQuery()

            ' The value that the f_roomoccupancy database function returns for the current year
            ' and mhcode becomes the ORC_SLNO of the new row; the call runs inside the same
            ' transaction.
            Strsql = "select f_roomoccupancy(to_char(sysdate, 'YYYY'),?) ORC_SLNO from dual"


            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.mhcode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                Dtab.Load(myReader)
            End Using

            ' ORD_DATE and ORD_EDITDATE both take the database sysdate; ORN_EPISODE is not set
            ' here, unlike in AssignroomConsulted.
            Strsql = " insert into OPROOMOCCUPANCY (ORC_SLNO,ORD_DATE,VSC_SLNO,PT_NO,DO_CODE,US_CODE,ORD_EDITDATE,CRC_CODE,MH_CODE) "
            Strsql = Strsql & " values(?,sysdate,?,?,?,?,sysdate,?,?) "

            Command.CommandText = Strsql
            Command.Parameters.Clear()
            ' A select from dual yields one row, so Rows(0) holds the generated serial, which is
            ' passed as text.
            Command.Parameters.AddWithValue("?", Dtab.Rows(0).Item("ORC_SLNO").ToString())
            Command.Parameters.AddWithValue("?", If(asnrm.vscode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.pcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.dcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.uscode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.rcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.mhcode, ""))
            Command.ExecuteNonQuery()

            Trans.Commit()

            Connection.Close()
            Assignroom = True
        Catch ex As Exception
            ' The rollback undoes the engaged flag and the visit link when any later step throws,
            ' for example the insert; the method then reports False instead of throwing.
            If Trans IsNot Nothing Then Trans.Rollback()
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Assignroom = False
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Behaves like Assignroom but also numbers the patient's occupancies for the current day in
    ''' ORN_EPISODE, so repeat consultations on the same day can be told apart.
    ''' </summary>
    Public Function AssignroomConsulted(ByVal asnrm As AssignroomDto) As Boolean
        Dim Trans As OleDbTransaction

        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()

        Dim Appsettings As New AppSettings

        Dim dbManager As New ClassDbFunctions()
        Dim Dtab As New DataTable()
        Dim Dtab1 As New DataTable()
        Dim Strsql As String = ""

        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            Trans = Connection.BeginTransaction()
            Command.Transaction = Trans

            Strsql = " update CONSULTINGROOMMASTER set CRC_ENGAGED='Y' where CRC_CODE=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.rcode, ""))
            Command.ExecuteNonQuery()

            Strsql = " update visitdetl set VSC_ROOMCODE=? where VSC_SLNO=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.rcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.vscode, ""))
            Command.ExecuteNonQuery()

            Strsql = "select f_roomoccupancy(to_char(sysdate, 'YYYY'),?) ORC_SLNO from dual"


            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.mhcode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                Dtab.Load(myReader)
            End Using

            ' The cast to a number makes the maximum numeric, so episode "10" ranks above "9";
            ' when the patient has no occupancy rows today, max still returns one row whose value
            ' is null.
            Strsql = " select max(cast(ORN_EPISODE as number(10))) ORN_EPISODE from  OPROOMOCCUPANCY WHERE trunc(ORD_DATE)=trunc(sysdate) AND PT_NO=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.pcode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                Dtab1.Load(myReader)
            End Using
            Dim Episode As Integer
            ' A null maximum converts to an empty string and starts the count at 1; otherwise the
            ' next episode is max + 1. For example, existing episodes 1 and 2 give 3.
            If Dtab1.Rows(0).Item("ORN_EPISODE").ToString() = "" Then
                Episode = 1
            Else
                Episode = Convert.ToInt32(Dtab1.Rows(0).Item("ORN_EPISODE")) + 1
            End If

            Strsql = " insert into OPROOMOCCUPANCY (ORC_SLNO,ORD_DATE,VSC_SLNO,PT_NO,DO_CODE,ORN_EPISODE,US_CODE,ORD_EDITDATE,CRC_CODE,MH_CODE) "
            Strsql = Strsql & " values(?,sysdate,?,?,?,?,?,sysdate,?,?) "

            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", Dtab.Rows(0).Item("ORC_SLNO").ToString())
            Command.Parameters.AddWithValue("?", If(asnrm.vscode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.pcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.dcode, ""))
            ' The episode is passed as text in the position of the ORN_EPISODE placeholder, which
            ' is the fifth "?" in the insert.
            Command.Parameters.AddWithValue("?", Episode.ToString())
            Command.Parameters.AddWithValue("?", If(asnrm.uscode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.rcode, ""))
            Command.Parameters.AddWithValue("?", If(asnrm.mhcode, ""))
            Command.ExecuteNonQuery()

            Trans.Commit()

            Connection.Close()
            AssignroomConsulted = True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            AssignroomConsulted = False
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Undoes an assignment by clearing the room's engaged flag and the visit's room code in one
    ''' transaction, returning "Success" or "Failed" as text rather than a Boolean.
    ''' </summary>
    Public Function Releaseroom(ByVal rcode As String, ByVal vscode As String) As String
        Dim Trans As OleDbTransaction

        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()

        Dim Appsettings As New AppSettings

        Dim dbManager As New ClassDbFunctions()
        Dim Dtab As New DataTable()
        Dim Strsql As String = ""

        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            Trans = Connection.BeginTransaction()
            Command.Transaction = Trans

            Strsql = " update CONSULTINGROOMMASTER set CRC_ENGAGED='N' where CRC_CODE=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(rcode, ""))
            Command.ExecuteNonQuery()

            ' Only the visit's room link is cleared; the OPROOMOCCUPANCY rows written at
            ' assignment remain, so GetPatDocDetails still returns them.
            Strsql = " update visitdetl set VSC_ROOMCODE='' where VSC_SLNO=? "
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(vscode, ""))
            Command.ExecuteNonQuery()

            Trans.Commit()

            Connection.Close()
            Releaseroom = "Success"
        Catch ex As Exception
            ' A rollback here keeps the room flag and the visit link consistent, because neither
            ' change persists unless both succeed.
            If Trans IsNot Nothing Then Trans.Rollback()
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Releaseroom = "Failed"
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every occupancy row for a room with the most recent ORD_EDITDATE first, so the first
    ''' row is the latest assignment recorded for that room.
    ''' </summary>
    Public Function GetPatDocDetails(ByVal rcode As String) As DataTable
        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()
        Dim dbDataTable As New DataTable
        Dim Appsettings As New AppSettings
        Dim Strsql As String = ""
        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            Strsql = " Select * from OPROOMOCCUPANCY where CRC_CODE=? order by ORD_EDITDATE desc"
            Command.CommandText = Strsql
            Command.Parameters.AddWithValue("?", If(rcode, ""))
            Using myReader As OleDbDataReader = Command.ExecuteReader
                dbDataTable.Load(myReader)
            End Using
            Connection.Close()
            GetPatDocDetails = dbDataTable
        Catch ex As Exception
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPatDocDetails = Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports who already has a visit with status 'S' dated today. The possible results are
    ''' "Doctor And Patient ", "Patient ", "Doctor " or "No One", and Nothing on failure.
    ''' </summary>
    Public Function Checkroom(ByVal asnrm As AssignroomDto) As String
        Dim Connection As New OleDbConnection()
        Dim Command As New OleDbCommand()

        Dim Appsettings As New AppSettings

        Dim Strsql As String = ""
        Dim llist As String

        Try
            sClinicalUser = Appsettings.GetClinicalUser()
            Connection.ConnectionString = Appsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            ' The comparison with trunc(sysdate) matches only visits whose VSD_DATE equals today's
            ' date with no time part.
            Strsql = "Select VSC_SLNO from visitdetl where VSD_DATE=trunc(sysdate) and vsc_status='S' and pt_no=?"
            Command.CommandText = Strsql
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(asnrm.pcode, ""))
            Dim rs As OleDbDataReader = Command.ExecuteReader
            ' Only the presence of rows is read, and the VSC_SLNO values are ignored; the reader
            ' is closed before the same command is executed again on this connection.
            If rs.HasRows = True Then
                rs.Close()
                ' The doctor check runs in both branches, so the result always reflects both the
                ' patient and the doctor.
                Strsql = "Select VSC_SLNO from visitdetl where VSD_DATE=trunc(sysdate) and vsc_status='S' and do_code=?"
                Command.CommandText = Strsql
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("?", If(asnrm.dcode, ""))
                Dim rs1 As OleDbDataReader = Command.ExecuteReader
                If rs1.HasRows = True Then
                    ' These results end with a trailing space and "No One" does not, so callers
                    ' that compare the exact text must keep those spaces.
                    llist = "Doctor And Patient "
                Else
                    llist = "Patient "
                End If
            Else
                rs.Close()
                Strsql = "Select VSC_SLNO from visitdetl where VSD_DATE=trunc(sysdate) and vsc_status='S' and do_code=?"
                Command.CommandText = Strsql
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("?", If(asnrm.dcode, ""))
                Dim rs1 As OleDbDataReader = Command.ExecuteReader
                If rs1.HasRows = True Then
                    llist = "Doctor "
                Else
                    llist = "No One"
                End If
            End If

            Connection.Close()
            ' The assignment on each branch sets llist before this line, so the returned text
            ' always matches one of the four outcomes.
            Checkroom = llist
        Catch ex As Exception
            Appsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Checkroom = Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

End Class
