' Serves the room-blocking screens of inpatient admission: it lists free beds, creates, edits and
' cancels blocks, and reads block records back through Oracle SQL sent over OLE DB. Each method
' opens its own connection from AppSettings, binds values to positional "?" markers and disposes
' the command and connection in Finally, so no connection or transaction is shared between calls.
' A block row in ROOMBLOCKING and the BDC_OCCUP flag on its BED row are kept in step: saving sets
' the bed to 'B' and cancelling sets it back to 'A', each inside one transaction. Read methods
' return Nothing, and count methods return 0, after logging any exception.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SqlDbHelper
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Data.OleDb
Imports System.Globalization
Imports System.XML

Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns beds that are active (BDC_STATUS 'Y') and free (BDC_OCCUP 'A'), ordered by bed
    ''' number, with their nursing station, room type and room alias; an empty rtcode means every
    ''' room type, otherwise only that type.
    ''' </summary>
    Public Function RMBlockGetBed(ByVal searchval As String, Optional ByVal rtcode As String = "") As Datatable
        Dim oappset As New AppSettings
        Dim oConsysatrocas As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim tblBedcount As New DataTable
        Dim strSql As String = ""

        ' The Catch-and-log pattern below reads HttpContext.Current.Request, so this and the other
        ' methods expect to run inside a web request.
        Try
            oConsysatrocas.ConnectionString = oappset.GetConnectionString
            oConsysatrocas.Open()
            oleDbCmd.Connection = oConsysatrocas

            strSql = "SELECT BED.BD_CODE, "
            strSql += "         BED.BDC_NO, "
            strSql += "         NURSTATION.NSC_ALIAS, "
            strSql += "         ROOMTYPE.RTC_DESC,ROOMTYPE.RT_CODE, "
            strSql += "         NVL (BED.BDC_OCCUP, 'A') BDC_OCCUP, "
            strSql += "         NVL (BED.BDC_HOUR, 'N') BDC_HOUR, "
            strSql += "         BED.BDC_MINHOUR, "
            strSql += "         ROOMMASTER.RMC_ALIAS, "
            strSql += "         ROOMTYPE.RC_CODE, "
            strSql += "         ROOMTYPE.RMC_COMMONOCCUPTYPE,BED.BDC_VIPBED "
            strSql += "    FROM BED, "
            strSql += "         NURSTATION, "
            strSql += "         ROOMTYPE, "
            strSql += "         ROOMMASTER "
            strSql += "   WHERE     (NURSTATION.NS_CODE = BED.NS_CODE) "
            ' The Oracle (+) outer join keeps beds that have no ROOMMASTER row; RMC_ALIAS is then
            ' null for them.
            strSql += "         AND ROOMMASTER.RM_CODE(+) = BED.RM_CODE "
            strSql += "         AND (ROOMTYPE.RT_CODE = BED.RT_CODE) "
            strSql += "         AND ( (BED.BDC_STATUS = 'Y')) "
            strSql += "         AND BED.BDC_OCCUP='A' "
            ' The filter text and its parameter are added together because OLE DB binds "?"
            ' markers by position, not by name.
            If rtcode <> "" Then
                strSql += " and BED.RT_CODE=?"
                oleDbCmd.Parameters.AddWithValue("RT_CODE", rtcode)
            End If
            strSql += "ORDER BY BED.BDC_NO ASC "
            oleDbCmd.CommandText = strSql

            ' Load copies every row into the DataTable before the reader is closed, so the table
            ' stays usable after the connection is disposed.
            Using sdr As OleDbDataReader = oleDbCmd.ExecuteReader
                tblBedcount.Load(sdr)
            End Using
            oConsysatrocas.Close()
            Return tblBedcount

        Catch ex As Exception
            oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                              " , Exception: " & ex.Message & _
                              " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, which is what they get on any failure instead of an
            ' empty table.
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oConsysatrocas.Dispose()


        End Try
    End Function
    ''' <summary>
    ''' Counts DEATHREGMAST rows for the patient, so any value above zero means a death record
    ''' exists; 0 is also returned when the query fails.
    ''' </summary>
    Public Function RmBlockCheckDeath(ByVal ptno As String) As Integer
        Dim oappset As New AppSettings
        Dim oConsysatrocas As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim strSql As String = ""
        Dim rtnVal As Int32 = 0

        Try
            oConsysatrocas.ConnectionString = oappset.GetConnectionString
            oConsysatrocas.Open()
            oleDbCmd.Connection = oConsysatrocas

            strSql = "select count ( *) from DEATHREGMAST where pt_no =? "
            oleDbCmd.CommandText = strSql
            ' A null patient number is bound as an empty string, so the query still runs and
            ' normally counts nothing.
            oleDbCmd.Parameters.AddWithValue("PT_NO", If(ptno, ""))
            rtnVal = oleDbCmd.ExecuteScalar
            Return rtnVal

        Catch ex As Exception
            oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                              " , Exception: " & ex.Message & _
                              " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oleDbCmd.Dispose()
            oConsysatrocas.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the patient's open blocks: rows not cancelled and not yet released, so a result above
    ''' zero means the patient already holds a bed.
    ''' </summary>
    Public Function CheckRoomBlocked(ByVal ptno As String) As Integer
        Dim oappset As New AppSettings
        Dim oConsysatrocas As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim retval As Integer = 0
        Dim strSql As String = ""
        retval = 0

        Try
            oConsysatrocas.ConnectionString = oappset.GetConnectionString
            oConsysatrocas.Open()
            oleDbCmd.Connection = oConsysatrocas

            ' NVL makes a null RBC_CANCEL count as not cancelled, while RBC_RELEASED must be
            ' exactly 'N', so a row with a null release flag is not counted here.
            strSql = "SELECT count ( *) FROM ROOMBLOCKING WHERE PT_NO =? AND NVL ( RBC_CANCEL , 'N' ) <> 'C' AND RBC_RELEASED ='N' "
            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("PT_NO", If(ptno, ""))
            retval = oleDbCmd.ExecuteScalar
            Return retval

        Catch ex As Exception
            oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                              " , Exception: " & ex.Message & _
                              " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0

        Finally
            oleDbCmd.Dispose()
            oConsysatrocas.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Creates a block in one transaction: it takes a new serial number, inserts the ROOMBLOCKING
    ''' row and marks the bed 'B', retrying from the start when the insert fails on PK_ROOMBLOCKING.
    ''' </summary>
    Public Function saveRoomBlocking(ByVal ptno As String, ByVal bdcode As String, ByVal blkdHr As String, ByVal blkDate As Date, ByVal blkPurpose As String, _
                                     ByVal uscode As String, ByVal HoCode As String) As Boolean
        Dim oConsysatrocas As New OleDbConnection()
        Dim oappset As New AppSettings
        Dim oleDbCmdsave As New OleDbCommand
        Dim trnsaction As OleDbTransaction
        Dim retval As Integer = 0
        Dim strSql As String = ""
        Dim sqlstr As String = ""
        Dim retryBlock As Boolean = False
        ' The connection is opened once, outside the loop, so every retry begins a fresh
        ' transaction on the same open connection.
        oConsysatrocas.ConnectionString = oappset.GetConnectionString
        oConsysatrocas.Open()
        oleDbCmdsave.Connection = oConsysatrocas

        While (True)
            trnsaction = oConsysatrocas.BeginTransaction()
            oleDbCmdsave.Transaction = trnsaction
            retryBlock = False
            Try
                ' The current year is written into the SQL as text and the HoCode is bound, so the
                ' generated serial depends on both; the value is read back as a string and stored
                ' in strSql.
                sqlstr = " select GEN_ROOMBLOCKINGSLNO('" + Date.Now.Year.ToString() + "',?) from dual "
                oleDbCmdsave.CommandText = sqlstr
                oleDbCmdsave.Parameters.Clear()
                oleDbCmdsave.Parameters.AddWithValue("HoCode", If(HoCode, ""))
                strSql = oleDbCmdsave.ExecuteScalar()

                sqlstr = " INSERT INTO ""ROOMBLOCKING"" (""PT_NO"", "
                sqlstr += "                            ""BD_CODE"", "
                sqlstr += "                            ""RBN_BLOCKEDHR"", "
                sqlstr += "                            ""RBD_DATE"", "
                sqlstr += "                            ""US_CODE"", "
                sqlstr += "                            ""RBC_MHCODE"", "
                sqlstr += "                            ""RBC_SLNO"", "
                sqlstr += "                            ""RBC_PURPOSE"", "
                sqlstr += "                            ""RBC_CANCEL"") "
                sqlstr += "     VALUES (?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                ' The date is written as text with the invariant culture; 14:30 renders as
                ' 02:30:00 PM, and the Oracle mask 'hh:mi:ss AM' accepts either AM or PM in that
                ' position.
                sqlstr += "             to_date('" & blkDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'),"
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             NULL) "
                oleDbCmdsave.CommandText = sqlstr
                oleDbCmdsave.Parameters.Clear()
                ' These seven values must stay in the same order as the seven "?" markers in
                ' VALUES, with the to_date text sitting between the third and fourth markers.
                oleDbCmdsave.Parameters.AddWithValue("PT_NO", If(ptno, ""))
                oleDbCmdsave.Parameters.AddWithValue("BD_CODE", If(bdcode, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBN_BLOCKEDHR", If(blkdHr, ""))
                oleDbCmdsave.Parameters.AddWithValue("US_CODE", If(uscode, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBC_MHCODE", If(HoCode, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBC_SLNO", If(strSql, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBC_PURPOSE", If(blkPurpose, ""))
                retval = oleDbCmdsave.ExecuteNonQuery

                ' Setting BDC_OCCUP to 'B' takes the bed out of RMBlockGetBed, which lists only
                ' beds with 'A'.
                sqlstr = "  UPDATE BED SET BDC_OCCUP ='B' WHERE BD_CODE =?"
                oleDbCmdsave.CommandText = sqlstr
                oleDbCmdsave.Parameters.Clear()
                oleDbCmdsave.Parameters.AddWithValue("BD_CODE", If(bdcode, ""))
                retval = oleDbCmdsave.ExecuteNonQuery

                ' The block row and the bed flag are committed together, so one is never saved
                ' without the other.
                trnsaction.Commit()
                oConsysatrocas.Close()
                Return True
            Catch ex As Exception
                ' On an error naming PK_ROOMBLOCKING the transaction is rolled back and the loop
                ' starts again, fetching a new serial number for the next attempt.
                If ex.Message.Contains("PK_ROOMBLOCKING") Then
                    trnsaction.Rollback()
                    retryBlock = True
                    Continue While
                End If
                oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                              " , Exception: " & ex.Message & _
                                              " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return False
            Finally
                ' Disposal is skipped while retrying so the next pass of the loop can still use
                ' the open connection and command.
                If Not retryBlock Then
                    oleDbCmdsave.Dispose()
                    oConsysatrocas.Dispose()
                End If

            End Try
        End While

    End Function
    ''' <summary>
    ''' Updates an existing block, found by its serial number, with a new bed, blocked hours, date
    ''' and purpose; the bed occupancy flags are not changed here, and ptno, uscode and HoCode are
    ''' not used in the statement.
    ''' </summary>
    Public Function editRoomBlocking(ByVal slno As String, ByVal ptno As String, ByVal bdcode As String, ByVal blkdHr As String, ByVal blkDate As Date, ByVal blkPurpose As String, _
                                 ByVal uscode As String, ByVal HoCode As String) As Boolean
        Dim oConsysatrocas As New OleDbConnection()
        Dim oappset As New AppSettings
        Dim oleDbCmdsave As New OleDbCommand
        Dim trnsaction As OleDbTransaction
        Dim retval As Integer = 0
        Dim sqlstr As String = ""
        oConsysatrocas.ConnectionString = oappset.GetConnectionString
        oConsysatrocas.Open()
        oleDbCmdsave.Connection = oConsysatrocas

        While (True)
            trnsaction = oConsysatrocas.BeginTransaction()
            oleDbCmdsave.Transaction = trnsaction
            Try

                sqlstr = " UPDATE ROOMBLOCKING SET BD_CODE=?,"
                sqlstr += "RBN_BLOCKEDHR= ?, "
                ' Uses the same date text and mask as saveRoomBlocking, so 14:30 is written as
                ' 02:30:00 PM.
                sqlstr += "RBD_DATE=  " + "to_date('" & blkDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM')" + ", "
                sqlstr += "RBC_PURPOSE=  ? WHERE RBC_SLNO= ?"
                oleDbCmdsave.CommandText = sqlstr
                oleDbCmdsave.Parameters.Clear()
                ' The order here follows the markers: bed, hours, purpose, then the serial number
                ' in the WHERE clause.
                oleDbCmdsave.Parameters.AddWithValue("BD_CODE", If(bdcode, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBN_BLOCKEDHR", If(blkdHr, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBC_PURPOSE", If(blkPurpose, ""))
                oleDbCmdsave.Parameters.AddWithValue("RBC_SLNO", If(slno, ""))
                retval = oleDbCmdsave.ExecuteNonQuery

                trnsaction.Commit()
                oConsysatrocas.Close()
                Return True
            Catch ex As Exception
                If ex.Message.Contains("PK_ROOMBLOCKING") Then
                    Continue While
                End If
                oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                              " , Exception: " & ex.Message & _
                                              " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return False
            Finally
                oleDbCmdsave.Dispose()
                oConsysatrocas.Dispose()
            End Try
        End While

    End Function
    ''' <summary>
    ''' Lists every block for one HoCode, whatever its cancel or release state, with the highest
    ''' serial number first.
    ''' </summary>
    Public Function GetRoomBlock(ByVal HoCode As String) As Datatable
        Dim oappset As New AppSettings
        Dim oConsysatrocas As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim tblQueue As New DataTable
        Dim strSql As String = ""

        Try
            oConsysatrocas.ConnectionString = oappset.GetConnectionString
            oConsysatrocas.Open()
            oleDbCmd.Connection = oConsysatrocas
            strSql = "SELECT RBC_SLNO, "
            strSql += "         RBC_CANCEL, "
            strSql += "         RBC_MHCODE, "
            strSql += "         RBC_RELEASED, "
           
            ' The date is returned as text in the same 'dd/MM/yyyy hh:mi:ss AM' shape that the
            ' save and edit methods write, for example 02:30:00 PM for 14:30.
            strSql += " TO_CHAR(RBD_DATE,'dd/MM/yyyy hh:mi:ss AM') RBD_DATE, "
            strSql += "         RBD_RELEASEDDT, "
            strSql += "         RBN_BLOCKEDHR, "
            strSql += "         ROOMBLOCKING.BD_CODE, "
            strSql += "         ROOMBLOCKING.PT_NO, "
            ' With the outer join to PATIENT, a block without a matching patient shows its purpose
            ' text in the name column instead of null.
            strSql += "        NVL(PATIENT.PTC_PTNAME,ROOMBLOCKING.RBC_PURPOSE)PTC_PTNAME, "
            ' The room type code is read through a scalar subquery on the block's bed, which gives
            ' the same value as the joined BED row.
            strSql += "         (SELECT rt_code "
            strSql += "            FROM bed "
            strSql += "           WHERE bed.bd_code = ROOMBLOCKING.BD_CODE) "
            strSql += "            rt_code, "
            strSql += "            BED.BDC_NO, "
            strSql += "             ROOMTYPE.RTC_ALIAS, "
            strSql += "          ROOMTYPE.RTC_DESC "
            strSql += "    FROM ROOMBLOCKING, PATIENT,bed,roomtype "
            strSql += "   WHERE BED.BD_CODE =ROOMBLOCKING.BD_CODE   and "
            strSql += "   ROOMTYPE.RT_CODE=BED.RT_CODE  and "
            ' PATIENT is the only outer-joined table, so blocks whose bed or room type row is
            ' missing are left out of the result.
            strSql += "    ROOMBLOCKING.PT_NO = PATIENT.PT_NO(+) AND RBC_MHCODE = ? "
            strSql += "   ORDER BY  RBC_SLNO DESC "
            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("RBC_MHCODE", If(HoCode, ""))
            Using sdr As OleDbDataReader = oleDbCmd.ExecuteReader
                tblQueue.Load(sdr)
            End Using
            oConsysatrocas.Close()
            Return tblQueue

        Catch ex As Exception
            oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                              " , Exception: " & ex.Message & _
                              " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oleDbCmd.Dispose()
            oConsysatrocas.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the single block matching a serial number, with patient name, bed number and room
    ''' type alias, for loading into an edit form.
    ''' </summary>
    Public Function GetRoomBlockSearchData(ByVal slno As String) As Datatable
        Dim oappset As New AppSettings
        Dim oConsysatrocas As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim tblQueue As New DataTable
        Dim strSql As String = ""

        Try
            oConsysatrocas.ConnectionString = oappset.GetConnectionString
            oConsysatrocas.Open()
            oleDbCmd.Connection = oConsysatrocas
            strSql += "SELECT ROOMBLOCKING.PT_NO, "
            strSql += "       PATIENT.PTC_PTNAME, "
            strSql += "       ROOMBLOCKING.BD_CODE, "
            strSql += "       RBN_BLOCKEDHR, "
            ' Unlike GetRoomBlock and GetRoomReleaseData, RBD_DATE is returned here as a date
            ' value, not formatted text.
            strSql += "       RBD_DATE, "
            strSql += "       ROOMBLOCKING.US_CODE, "
            strSql += "       RBC_RELEASED, "
            strSql += "       RBD_RELEASEDDT, "
            strSql += "       RBC_MHCODE, "
            strSql += "       RBC_SLNO, "
            strSql += "       RBC_PURPOSE, "
            strSql += "       rbc_cancel, "
            strSql += "       (SELECT rt_code "
            strSql += "            FROM bed "
            strSql += "           WHERE bed.bd_code = ROOMBLOCKING.BD_CODE) "
            strSql += "            rt_code, "
            strSql += "            BED.BDC_NO, "
            strSql += "             ROOMTYPE.RTC_ALIAS "
            strSql += "  FROM ROOMBLOCKING, PATIENT,bed,roomtype "
            strSql += " WHERE ROOMBLOCKING.PT_NO = PATIENT.PT_NO(+) "
            strSql += " AND BED.BD_CODE =ROOMBLOCKING.BD_CODE   and "
            strSql += "   ROOMTYPE.RT_CODE=BED.RT_CODE  and ROOMBLOCKING.RBC_SLNO = ? "

            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("RBC_SLNO", If(slno, ""))
            Using sdr As OleDbDataReader = oleDbCmd.ExecuteReader
                tblQueue.Load(sdr)
            End Using
            oConsysatrocas.Close()
            Return tblQueue

        Catch ex As Exception
            oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                              " , Exception: " & ex.Message & _
                              " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oleDbCmd.Dispose()
            oConsysatrocas.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Cancels a block in one transaction: it marks the row 'C', sets the bed back to 'A' so it is
    ''' listed as free again, and writes an APPLOG audit row from the supplied DTO.
    ''' </summary>
    Public Function CancelRoomBlock(ByVal slno As String, ByVal bdcode As String, ByVal _applogDto As ApplogDto) As Boolean
        Dim oConsysatrocas As New OleDbConnection()
        Dim oappset As New AppSettings
        Dim oleDbCmdSave As New OleDbCommand
        Dim trnsaction As OleDbTransaction
        Dim retval As Integer = 0
        Dim sqlstr As String = ""
        oConsysatrocas.ConnectionString = oappset.GetConnectionString
        oConsysatrocas.Open()
        oleDbCmdSave.Connection = oConsysatrocas

        While (True)
            trnsaction = oConsysatrocas.BeginTransaction()
            oleDbCmdSave.Transaction = trnsaction
            Try
                ' A row with RBC_CANCEL 'C' drops out of CheckRoomBlocked and GetRoomReleaseData,
                ' which both treat only null or 'N' as not cancelled.
                sqlstr = " UPDATE ""ROOMBLOCKING"" SET ""RBC_CANCEL"" = 'C' WHERE ""RBC_SLNO"" = ? "
                oleDbCmdSave.CommandText = sqlstr
                oleDbCmdSave.Parameters.Clear()
                oleDbCmdSave.Parameters.AddWithValue("RBC_SLNO", If(slno, ""))
                retval = oleDbCmdSave.ExecuteNonQuery
                sqlstr = ""
                ' The bed is freed by the bdcode passed in, not by the bed stored on the block
                ' row, so the caller must pass the bed of the same block.
                sqlstr = "update BED SET BDC_OCCUP ='A' WHERE BD_CODE =? "
                oleDbCmdSave.CommandText = sqlstr
                oleDbCmdSave.Parameters.Clear()
                oleDbCmdSave.Parameters.AddWithValue("BD_CODE", If(bdcode, ""))
                retval = oleDbCmdSave.ExecuteNonQuery
                sqlstr = ""
                sqlstr += "INSERT INTO APPLOG (APC_MODULE, "
                sqlstr += "                    APD_DATE, "
                sqlstr += "                    APC_DOCNO, "
                sqlstr += "                    APD_DOCDATE, "
                sqlstr += "                    APC_TYPE, "
                sqlstr += "                    APC_BEFORE, "
                sqlstr += "                    APC_ACTION, "
                sqlstr += "                    APC_AFTER, "
                sqlstr += "                    PT_NO, "
                sqlstr += "                    US_CODE, "
                sqlstr += "                    CREATED_US_CODE, "
                sqlstr += "                    APC_MHCODE) "
                sqlstr += "     VALUES (?, "
                sqlstr += "             SYSDATE, "
                sqlstr += "             ?, "
                ' .Date drops the time part, so the document date is always stored at midnight,
                ' which this format renders as 12:00:00 AM.
                sqlstr += "            to_date( '" + Convert.ToDateTime(_applogDto.APD_DOCDATE).Date.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'),"
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?, "
                sqlstr += "             ?) "
                oleDbCmdSave.CommandText = sqlstr
                oleDbCmdSave.Parameters.Clear()
                ' CObj lets the two-argument If accept property types that are not strings; a
                ' Nothing property is then bound as an empty string.
                oleDbCmdSave.Parameters.AddWithValue("APC_MODULE", If(CObj(_applogDto.APC_MODULE), ""))
                oleDbCmdSave.Parameters.AddWithValue("APC_DOCNO", If(CObj(_applogDto.APC_DOCNO), ""))
                oleDbCmdSave.Parameters.AddWithValue("APC_TYPE", If(CObj(_applogDto.APC_TYPE), ""))
                oleDbCmdSave.Parameters.AddWithValue("APC_BEFORE", If(CObj(_applogDto.APC_BEFORE), ""))
                oleDbCmdSave.Parameters.AddWithValue("APC_ACTION", If(CObj(_applogDto.APC_ACTION), ""))
                oleDbCmdSave.Parameters.AddWithValue("APC_AFTER", If(CObj(_applogDto.APC_AFTER), ""))
                oleDbCmdSave.Parameters.AddWithValue("PT_NO", If(CObj(_applogDto.PT_NO), ""))
                oleDbCmdSave.Parameters.AddWithValue("US_CODE", If(CObj(_applogDto.US_CODE), ""))
                oleDbCmdSave.Parameters.AddWithValue("CREATED_US_CODE", If(CObj(_applogDto.CREATED_US_CODE), ""))
                oleDbCmdSave.Parameters.AddWithValue("APC_MHCODE", If(CObj(_applogDto.apc_mhcode), ""))
                retval = oleDbCmdSave.ExecuteNonQuery
                ' The cancel flag, the freed bed and the log row are committed together.
                trnsaction.Commit()
                oConsysatrocas.Close()
                Return True
            Catch ex As Exception
                If ex.Message.Contains("PK_ROOMBLOCKING") Then
                    Continue While
                End If
                oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                              " , Exception: " & ex.Message & _
                                              " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return False
            Finally
                oleDbCmdSave.Dispose()
                oConsysatrocas.Dispose()
            End Try
        End While

    End Function
    ''' <summary>
    ''' Returns the blocks across all HoCodes that are still open, neither released nor cancelled,
    ''' with the bed number and release fields, so they can be listed for release.
    ''' </summary>
    Public Function GetRoomReleaseData() As Datatable
        Dim oappset As New AppSettings
        Dim oConsysatrocas As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim tblQueue As New DataTable
        Dim strSql As String = ""

        Try
            oConsysatrocas.ConnectionString = oappset.GetConnectionString
            oConsysatrocas.Open()
            oleDbCmd.Connection = oConsysatrocas
            strSql = "SELECT ROOMBLOCKING.PT_NO, "
            strSql += "       PATIENT.PTC_PTNAME, "
            strSql += "       ROOMBLOCKING.BD_CODE, "
            strSql += "       RBN_BLOCKEDHR, "
            strSql += "       to_char(RBD_DATE,'dd/MM/yyyy hh:mi:ss AM') RBD_DATE, "
            strSql += "       ROOMBLOCKING.US_CODE, "
            strSql += "       RBC_RELEASED, "
            strSql += "       RBD_RELEASEDDT, "
            strSql += "       RBC_MHCODE, "
            strSql += "       RBC_SLNO, "
            strSql += "       rbc_cancel, "
            strSql += "       RBC_RELEASEUSCODE, "
            strSql += "       RMC_AUTORELEASED, "
            strSql += "       BED.BDC_NO "
            strSql += "  FROM ROOMBLOCKING, PATIENT,bed "
            strSql += " WHERE     ROOMBLOCKING.PT_NO = PATIENT.PT_NO(+) "
            ' NVL makes a null release or cancel flag count as 'N'; a cancelled row has 'C' and is
            ' therefore excluded.
            strSql += "       AND NVL (RBC_RELEASED, 'N') = 'N' "
            strSql += "       AND NVL (RBC_CANCEL, 'N') = 'N' "
            ' This is an inner join, so a block whose bed row no longer exists does not appear.
            strSql += "       AND ROOMBLOCKING.BD_CODE=BED.BD_CODE "
            oleDbCmd.CommandText = strSql
            Using sdr As OleDbDataReader = oleDbCmd.ExecuteReader
                tblQueue.Load(sdr)
            End Using
            oConsysatrocas.Close()
            Return tblQueue

        Catch ex As Exception
            oappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                              " , Exception: " & ex.Message & _
                              " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                              " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oleDbCmd.Dispose()
            oConsysatrocas.Dispose()

        End Try

    End Function
End Class
