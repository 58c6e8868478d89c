' Stores and reads theatre and operating-table blocking records over OleDb using Oracle SQL (DUAL,
' SYSDATE, NVL, (+) outer joins). BlockUnblockTheatreTable either creates a block or releases one,
' and writes a matching APPLOG audit row in the same transaction. The read methods each open their
' own connection, run one query and return a DataTable or a number. Every "?" placeholder is
' positional and is filled in the order the parameters are added, mostly through
' AddBlockTextParameter. On failure, each public method logs through AppSettings.SaveTextToFile
' and returns False, Nothing or 0 rather than throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Adds one unnamed VarChar parameter. OleDb binds by position, so the call order must follow
    ''' the placeholders in the SQL. A Nothing value is sent as DBNull.Value, so the column receives
    ''' NULL.
    ''' </summary>
    Private Shared Sub AddBlockTextParameter(ByVal cmd As OleDbCommand, ByVal value As String)
        Dim param As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
        If value Is Nothing Then
            param.Value = DBNull.Value
        Else
            param.Value = value
        End If
        cmd.Parameters.Add(param)
    End Sub

    ''' <summary>
    ''' Mode "N" inserts a new block and its audit row, and Mode "E" releases an existing block and
    ''' logs that release. Any other mode runs no statement, commits the empty transaction and still
    ''' returns True. The connection is opened and the transaction begun before the Try, so a
    ''' failure there reaches the caller as an exception instead of False.
    ''' </summary>
    Public Function BlockUnblockTheatreTable(ByVal TheatBlockunblockDto As TheatreBlockDTO) As Boolean

        Dim objAppDB As New AppSettings
        Dim objcn As OleDbConnection
        Dim objcmd As OleDbCommand = New OleDbCommand
        objcn = New OleDbConnection
        Dim retVal As Object
        Dim strSQL As String = ""
        Dim retInt As Integer
        objcn.ConnectionString = objAppDB.GetConnectionString()
        objcn.Open()
        objcmd.Connection = objcn
        Dim tx As OleDbTransaction
        ' Every statement below runs on the same command and this transaction. A block row and its
        ' audit row are therefore committed together or not at all.
        tx = objcn.BeginTransaction()
        objcmd.Transaction = tx

        Try

            With TheatBlockunblockDto
                If .Mode = "N" Then
                    ' The serial number comes from a database function keyed on the application
                    ' server's current year and the hospital code. The year is concatenated into
                    ' the SQL, and only the hospital code is bound.
                    strSQL = "SELECT GEN_BLOCKTHEATRE_SLNO(" & DateTime.Now.Year & ",?) FROM DUAL"
                    objcmd.CommandText = strSQL
                    ' The command object is reused for each statement, so the previous statement's
                    ' parameters must be cleared before new ones are added.
                    objcmd.Parameters.Clear()
                    AddBlockTextParameter(objcmd, .MultiHospitalCode)
                    retVal = objcmd.ExecuteScalar()
                    ' The generated serial is written back onto the DTO. The following inserts
                    ' read it from there, and the caller can see the new number after the call
                    ' returns.
                    .BkSlno = retVal

                    strSQL = " INSERT INTO BLOCKTHEATRE (BLK_SLNO, "
                    strSQL &= "                          TH_CODE, "
                    strSQL &= "                          OT_CODE, "
                    strSQL &= "                          BLOCKED_DT, "
                    strSQL &= "                          BLK_FROM, "
                    strSQL &= "                          BLK_TO, "
                    strSQL &= "                          BLK_CANCEL, "
                    strSQL &= "                          BLC_BLOCKREMARKS, "
                    strSQL &= "                          US_CODE, "
                    strSQL &= "                          BLC_MHCODE) "
                    strSQL &= "     VALUES (?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             SYSDATE, "
                    ' Each timestamp is formatted as a 12-hour time with an AM/PM marker and
                    ' parsed back by TO_DATE. The .NET-style mask passed to GetDateString and the
                    ' Oracle mask must describe the same layout, or the parse fails or shifts the
                    ' time by twelve hours.
                    strSQL &= "             TO_DATE('" & (New ClassDbFunctions).GetDateString(.BkFrom, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy HH12:MI:SS AM'), "
                    strSQL &= "             TO_DATE('" & (New ClassDbFunctions).GetDateString(.BkTo, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy HH12:MI:SS AM'), "
                    ' A new block starts as not cancelled ('N'). GetBlockDetails returns only rows
                    ' whose BLK_CANCEL value is 'N' or NULL.
                    strSQL &= "             'N', "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?) "
                    objcmd.CommandText = strSQL
                    objcmd.Parameters.Clear()
                    ' The bind order is serial, theatre code, table code, block remarks, user code
                    ' and hospital code. This matches the six placeholders in the order they
                    ' appear.
                    AddBlockTextParameter(objcmd, .BkSlno)
                    AddBlockTextParameter(objcmd, .ThCode)
                    AddBlockTextParameter(objcmd, .TabCode)
                    ' The remarks parameter is built directly, so a Nothing value is not converted
                    ' to DBNull here, unlike the other parameters.
                    Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    param1.Value = .BkRemarks
                    objcmd.Parameters.Add(param1)
                    AddBlockTextParameter(objcmd, .UserCode)
                    AddBlockTextParameter(objcmd, .MultiHospitalCode)
                    retInt = objcmd.ExecuteNonQuery()

                    ' The audit row uses module 'TH', type 'Blocking' and action 'M'. Both the
                    ' document number and PT_NO carry the block serial.
                    strSQL = " INSERT INTO APPLOG (APC_MODULE, "
                    strSQL &= "                    APD_DATE, "
                    strSQL &= "                    APC_DOCNO, "
                    strSQL &= "                    APD_DOCDATE, "
                    strSQL &= "                    APC_TYPE, "
                    strSQL &= "                    APC_BEFORE, "
                    strSQL &= "                    APC_ACTION, "
                    strSQL &= "                    APC_AFTER, "
                    strSQL &= "                    PT_NO, "
                    strSQL &= "                    US_CODE, "
                    strSQL &= "                    APC_REASON, "
                    strSQL &= "                    CREATED_US_CODE) "
                    strSQL &= "     VALUES ('TH', "
                    strSQL &= "             SYSDATE, "
                    strSQL &= "             ?, "
                    strSQL &= "        SYSDATE, "
                    strSQL &= "             'Blocking', "
                    strSQL &= "             ?, "
                    strSQL &= "             'M', "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?) "
                    objcmd.CommandText = strSQL
                    objcmd.Parameters.Clear()
                    ' The seven parameters fill DOCNO, BEFORE, AFTER, PT_NO, US_CODE, REASON and
                    ' CREATED_US_CODE. BEFORE and AFTER receive the same descriptive text, and
                    ' REASON receives the block remarks.
                    AddBlockTextParameter(objcmd, .BkSlno)
                    AddBlockTextParameter(objcmd, "TH-Bloking Theatre : " & .ThCode & " Table :" & .TabCode & " From :" & .BkFrom & " To : " & .BkTo)
                    AddBlockTextParameter(objcmd, "TH-Bloking Theatre : " & .ThCode & " Table :" & .TabCode & " From :" & .BkFrom & " To : " & .BkTo)
                    AddBlockTextParameter(objcmd, .BkSlno)
                    AddBlockTextParameter(objcmd, .UserCode)
                    AddBlockTextParameter(objcmd, .BkRemarks)
                    AddBlockTextParameter(objcmd, .UserCode)
                    objcmd.ExecuteNonQuery()
                ' A release only sets BLK_CANCEL to 'Y' and records who released the block, when
                ' and why. The row is kept, which is why its BLOCKED_DT can still be read in the
                ' next step.
                ElseIf .Mode = "E" Then

                    strSQL = " UPDATE BLOCKTHEATRE "
                    strSQL &= "   SET BLK_CANCEL = 'Y', BLC_RELEASEREMARKS = ? ,BLC_RELEASEUSCODE=?,BLD_RELEASEDATE=SYSDATE  "
                    strSQL &= " WHERE BLK_SLNO = ? "
                    objcmd.CommandText = strSQL
                    objcmd.Parameters.Clear()
                    ' The bind order is release remarks, user code and then serial, matching the
                    ' SET placeholders followed by the WHERE placeholder.
                    Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    param1.Value = .RelRemarks
                    objcmd.Parameters.Add(param1)
                    AddBlockTextParameter(objcmd, .UserCode)
                    AddBlockTextParameter(objcmd, .BkSlno)
                    retInt = objcmd.ExecuteNonQuery()

                    ' Reads the original blocking date inside the same transaction. That date
                    ' becomes the audit row's document date, so the release is logged against the
                    ' day the block was made.
                    strSQL = "SELECT   BLOCKED_DT FROM BLOCKTHEATRE WHERE BLK_SLNO =?"
                    objcmd.CommandText = strSQL
                    objcmd.Parameters.Clear()
                    AddBlockTextParameter(objcmd, .BkSlno)
                    Dim retBlockedDate As Object = objcmd.ExecuteScalar()

                    strSQL = " INSERT INTO APPLOG (APC_MODULE, "
                    strSQL &= "                    APD_DATE, "
                    strSQL &= "                    APC_DOCNO, "
                    strSQL &= "                    APD_DOCDATE, "
                    strSQL &= "                    APC_TYPE, "
                    strSQL &= "                    APC_BEFORE, "
                    strSQL &= "                    APC_ACTION, "
                    strSQL &= "                    APC_AFTER, "
                    strSQL &= "                    PT_NO, "
                    strSQL &= "                    US_CODE, "
                    strSQL &= "                    APC_REASON, "
                    strSQL &= "                    CREATED_US_CODE) "
                    strSQL &= "     VALUES ('TH', "
                    strSQL &= "             SYSDATE, "
                    strSQL &= "             ?, "
                    ' Same 12-hour round trip as the insert path. The lowercase Oracle mask
                    ' elements mean the same as the uppercase ones used there.
                    strSQL &= "           to_date('" & (New ClassDbFunctions).GetDateString(CDate(retBlockedDate), "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
                    strSQL &= "             'Unlocking', "
                    strSQL &= "             ?, "
                    strSQL &= "             'M', "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?) "
                    objcmd.CommandText = strSQL
                    objcmd.Parameters.Clear()
                    AddBlockTextParameter(objcmd, .BkSlno)
                    ' The text says "Unblocking" while the type column says 'Unlocking'. Searches
                    ' over APPLOG need to use the exact strings written here.
                    AddBlockTextParameter(objcmd, "TH-Unblocking Theatre : " & .ThCode & " Table :" & .TabCode & " From :" & .BkFrom & " To : " & .BkTo)
                    AddBlockTextParameter(objcmd, "TH-Unblocking Theatre : " & .ThCode & " Table :" & .TabCode & " From :" & .BkFrom & " To : " & .BkTo)
                    AddBlockTextParameter(objcmd, .BkSlno)
                    AddBlockTextParameter(objcmd, .UserCode)
                    AddBlockTextParameter(objcmd, .RelRemarks)
                    AddBlockTextParameter(objcmd, .UserCode)
                    objcmd.ExecuteNonQuery()
                End If

            End With

            ' Commit happens only after every statement in the chosen mode has succeeded. Closing
            ' again in Finally has no effect on an already closed connection.
            tx.Commit()
            objcn.Close()
            Return True

        Catch ex As Exception
            ' Rollback discards any statement that had already run, for example a block insert
            ' whose audit insert then failed. The log message includes the current request's raw
            ' URL taken from HttpContext.Current.
            tx.Rollback()
            objAppDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' False tells the caller that nothing from this call was saved.
            Return False
        Finally
            objcn.Close()
            objcmd.Dispose()
            objcn.Dispose()
            objAppDB = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns one block by serial, with theatre and table descriptions. The (+) outer joins keep
    ''' the block row even when its theatre or table code has no match, leaving the description
    ''' columns null. Released blocks are returned too, because BLK_CANCEL is not filtered. An
    ''' unknown serial gives an empty table, and an error gives Nothing.
    ''' </summary>
    Public Function GetBlockedTable(ByVal Blkslno As String) As DataTable

        Dim objDBTables As New DataTable
        Dim objAppDB As New AppSettings
        Dim objcn As OleDbConnection
        Dim objcmd As OleDbCommand = New OleDbCommand
        objcn = New OleDbConnection
        Dim strSQL As String = ""

        Try

            objcn.ConnectionString = objAppDB.GetConnectionString()
            objcn.Open()
            objcmd.Connection = objcn

            strSQL = " SELECT BLK_SLNO, "
            strSQL &= "       BLOCKTHEATRE.TH_CODE, "
            strSQL &= "       BLOCKTHEATRE.OT_CODE, "
            strSQL &= "       BLK_FROM, "
            strSQL &= "       BLK_TO, "
            strSQL &= "       BLC_BLOCKREMARKS, "
            strSQL &= "       THEATRE.THC_DESC, "
            strSQL &= "       OTTABLES.OTC_DESC "
            strSQL &= "  FROM BLOCKTHEATRE, THEATRE, OTTABLES "
            strSQL &= " WHERE     BLOCKTHEATRE.TH_CODE = THEATRE.TH_CODE(+) "
            strSQL &= "       AND BLOCKTHEATRE.OT_CODE = OTTABLES.OT_CODE(+) "
            strSQL &= "       AND BLK_SLNO = ? "

            objcmd.CommandText = strSQL
            AddBlockTextParameter(objcmd, Blkslno)
            Using dr As OleDbDataReader = objcmd.ExecuteReader()
                ' Load copies every row into the DataTable before the Using block closes the
                ' reader and the connection is disposed.
                objDBTables.Load(dr)
            End Using
            Return objDBTables
        Catch ex As Exception
            objAppDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active blocks for one hospital whose start or end falls on the given calendar day. A
    ''' block that starts before that day and ends after it matches neither condition and is not
    ''' returned.
    ''' </summary>
    Public Function GetBlockDetails(ByVal dCurDate As DateTime, ByVal sOuCode As String, ByVal sMhCode As String) As DataTable

        Dim objDBTables As New DataTable
        Dim objAppDB As New AppSettings
        Dim objcn As OleDbConnection
        Dim objcmd As OleDbCommand = New OleDbCommand
        objcn = New OleDbConnection
        Dim strSQL As String = ""

        Try

            objcn.ConnectionString = objAppDB.GetConnectionString()
            objcn.Open()
            objcmd.Connection = objcn
            strSQL = " SELECT BLK_SLNO, "
            strSQL &= "       BLOCKTHEATRE.TH_CODE, "
            strSQL &= "       BLOCKTHEATRE.OT_CODE, "
            strSQL &= "       BLK_FROM, "
            strSQL &= "       BLK_TO, "
            strSQL &= "       BLC_BLOCKREMARKS, "
            ' STHOUR and ENDHOUR turn a time into decimal hours, rounding the minute fraction to
            ' two places. For example, 09:30 gives 9 + 0.5 = 9.5, and 14:20 gives 14 +
            ' round(20/60, 2) = 14.33.
            strSQL &= "         TO_NUMBER (TO_CHAR (BLK_FROM, 'HH24')) "
            strSQL &= "         + round( TO_NUMBER (TO_CHAR (BLK_FROM, 'MI')) / 60,2) "
            strSQL &= "            STHOUR, "
            strSQL &= "         TO_NUMBER (TO_CHAR (BLK_TO, 'HH24')) "
            strSQL &= "         + round(TO_NUMBER (TO_CHAR (BLK_TO, 'MI')) / 60,2) "
            strSQL &= "            ENDHOUR "
            strSQL &= "  FROM BLOCKTHEATRE "
            ' TRUNC drops the time part of the stored value, so only the day is compared with the
            ' date literal built from dCurDate.
            strSQL &= " WHERE     (TRUNC (BLOCKTHEATRE.BLK_FROM) = TO_DATE ('" & (New ClassDbFunctions).GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            strSQL &= "       OR TRUNC (BLOCKTHEATRE.BLK_TO) = TO_DATE ('" & (New ClassDbFunctions).GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') )"
            strSQL &= "       AND BLOCKTHEATRE.BLC_MHCODE = ? "
            ' NVL treats a NULL cancel flag as 'N', so rows without a flag count as active blocks.
            strSQL &= "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N' "

            objcmd.CommandText = strSQL
            AddBlockTextParameter(objcmd, sMhCode)
            Using dr As OleDbDataReader = objcmd.ExecuteReader()
                objDBTables.Load(dr)
            End Using
            Return objDBTables
        Catch ex As Exception
            objAppDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the hospital's configured number of days for editing blocks, with NVL giving 1 when
    ''' the column is NULL. If no MULTIHOSPITAL row matches, ExecuteScalar returns Nothing and CInt
    ''' turns that into 0, the same value returned on an error.
    ''' </summary>
    Public Function GetBlockEditBackDays(ByVal sMhCode As String) As Integer

        Dim objDBTables As New DataTable
        Dim objAppDB As New AppSettings
        Dim objcn As OleDbConnection
        Dim objcmd As OleDbCommand = New OleDbCommand
        objcn = New OleDbConnection
        Dim strSQL As String = ""

        Try

            objcn.ConnectionString = objAppDB.GetConnectionString()
            objcn.Open()
            objcmd.Connection = objcn

            strSQL = " SELECT NVL (MHN_THEATEDITBLOCKDAYS, 1) MHN_THEATEDITBLOCKDAYS "
            strSQL &= "  FROM MULTIHOSPITAL "
            strSQL &= " WHERE MH_CODE = ? "

            objcmd.CommandText = strSQL
            AddBlockTextParameter(objcmd, sMhCode)
            Dim retInt As Object = objcmd.ExecuteScalar()
            ' CInt converts the Oracle numeric result. A fractional value would be rounded to the
            ' nearest integer.
            Return CInt(retInt)
        Catch ex As Exception
            objAppDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objcmd.Dispose()
            objcn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the INS_SLNO and sc_code columns of the visitkey rows whose VSC_SLNO matches. The
    ''' result is declared as Object but is a DataTable on success and Nothing on error, so callers
    ''' must cast it.
    ''' </summary>
    Public Function GetOPInsurenceAndSchemeDetails(ByVal VisitKey As String) As Object
        Dim objDBTables As New DataTable
        Dim objAppDB As New AppSettings
        Dim objcn As OleDbConnection
        Dim objcmd As OleDbCommand = New OleDbCommand
        objcn = New OleDbConnection
        Dim strSQL As String = ""

        Try

            objcn.ConnectionString = objAppDB.GetConnectionString()
            objcn.Open()
            objcmd.Connection = objcn

            strSQL = " select INS_SLNO,sc_code from       visitkey where  VSC_SLNO=? "
            objcmd.CommandText = strSQL
            AddBlockTextParameter(objcmd, VisitKey)
            Using dr As OleDbDataReader = objcmd.ExecuteReader()
                objDBTables.Load(dr)
            End Using
            ' An unmatched visit key gives an empty DataTable rather than Nothing, so callers
            ' should check the row count as well as testing for Nothing.
            Return objDBTables
        Catch ex As Exception
            objAppDB.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
             & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcn.Dispose()
        End Try
    End Function
End Class
