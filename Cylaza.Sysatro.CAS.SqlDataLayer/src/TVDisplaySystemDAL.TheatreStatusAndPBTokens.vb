' Data access for TV display screens, reading and writing an Oracle database through OleDb:
' today's theatre bookings with their display status, pharmacies that use token queues, call
' rooms, visit booking numbers, and daily tokens in Tvautotokens. Each method opens its own
' connection from AppSettings.GetConnectionString, runs its queries and disposes the command and
' connection in Finally. Errors are logged through AppSettings.SaveTextToFile and turned into a
' fallback value (Nothing, 0 or False), so callers must check the result. Placeholders are
' positional "?", so the order of AddWithValue calls must match their order in the SQL; parameter
' names are ignored.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class TVDisplaySystemDAL

    ''' <summary>
    ''' Returns today's theatre bookings that have a display status other than OUT, latest first. An
    ''' empty sThCode means all theatres. On any error it returns Nothing, not an empty table.
    ''' </summary>
    Public Function DisplayTheatreStatus_TV(ByVal HoCode As String, Optional ByVal sThCode As String = "") As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DbConnection As OleDbConnection = New OleDbConnection
        Dim _DbCommand As OleDbCommand = New OleDbCommand
        Dim _ResultDt As New DataTable
        Dim _query As String = ""
        Dim _connName As String = ""
        Dim _RoomType As String = ""

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection


            ' When all three name parts are null, SHORTNAME uses the full name with lowercase
            ' letters and spaces removed. For example "JOHN SMITH" becomes "John Smith" after
            ' INITCAP and then "JS". Otherwise it is built from the first letters of the name
            ' parts: "Anil", null and "Kumar" give "AK", because Oracle treats the null part as
            ' empty.
            _query = "SELECT TB_SLNO, "
            _query += "  INITCAP(P.PTC_PTNAME) ptname, "
            _query += "  NVL(SUBSTR(P.FIRSTNAME, 1, 1) "
            _query += "  ||SUBSTR(P.MIDDLENAME, 1, 1) "
            _query += "  ||SUBSTR(P.LASTNAME, 1, 1),REGEXP_REPLACE(INITCAP(P.PTC_PTNAME),'([[:lower:]]| )')) SHORTNAME, "
            _query += "  T.PT_NO , "
            _query += "  T.TH_CODE, "
            _query += "  T.tbc_shtname, "
            _query += "  Th.Thc_Desc , "
            _query += "  T.DO_CODE, "
            _query += "  T.IP_NO, "
            _query += "  T.TD_CODE, "
            _query += "  TDC_DESC, "
            ' The end date is returned as clock text such as "02:30 PM", so the date part is lost;
            ' use the ORDER BY below when order matters.
            _query += "  TDC_DISPNAME,TO_CHAR(T.TBD_EDDDATE,'HH:MI AM') TBD_EDDDATE "
            _query += "FROM theatbook T, "
            _query += "  PATIENT P, "
            _query += "  THDISPLAYSTATUS, "
            _query += "  Theatre TH "
            _query += "WHERE T.TD_CODE IS NOT NULL "
            _query += "AND P.PT_NO      =T.Pt_No "
            _query += "AND T.TD_CODE    =THDISPLAYSTATUS.TD_CODE "
            _query += "AND TH.Th_Code   =T.Th_Code "
            _query = _query & "AND T.Tbc_Mhcode =? "
            ' This must be added before the optional Th_Code parameter because its placeholder
            ' comes first in the SQL.
            _DbCommand.Parameters.AddWithValue("Tbc_Mhcode", If(HoCode, ""))
            _query += "AND UPPER(THDISPLAYSTATUS.TDC_DESC) <> 'OUT' "
            If sThCode <> "" Then
                _query = _query & " AND TH.Th_Code =? "
                _DbCommand.Parameters.AddWithValue("Th_Code", sThCode)
            End If
            ' TRUNC on both sides compares only the calendar day, so any time of day today
            ' matches.
            _query += "AND TRUNC(T.TBD_EDDDATE) = TRUNC(sysdate) ORDER BY T.TBD_EDDDATE DESC "

            _DbCommand.CommandText = _query

            Using _DbDataReader As OleDbDataReader = _DbCommand.ExecuteReader
                _ResultDt.Load(_DbDataReader)
            End Using
            _DbConnection.Close()
            Return _ResultDt

        Catch ex As Exception
            ' The message includes HttpContext.Current.Request.RawUrl, so building it needs a
            ' current HTTP request.
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
             System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " +
             HttpContext.Current.Request.RawUrl & " - " &
             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists pharmacies marked active whose Phaparam row has Phc_QmanagToken = 'Y', sorted by name.
    ''' </summary>
    Public Function GetAllPharmacy() As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DbConnection As New OleDbConnection
        Dim _DbCommand As New OleDbCommand
        Dim _query As String = ""
        Dim _ResultDt As New DataTable
        Dim _connName As String = ""

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection


            _query = " Select Pharmacy.Ph_Code,Pharmacy.Phc_Name,Pharmacy.Ou_Code From Pharmacy,Phaparam Where "
            _query += " Pharmacy.Ou_Code = Phaparam.Ou_Code And Pharmacy.Phc_Status = 'Y' And Phaparam.Phc_QmanagToken  = 'Y' "
            _query += " And Prc_Mhcode = ? And Phc_Status = 'Y' "
            ' The filter value comes from the session key "HoCode" rather than a parameter; a
            ' missing key gives an empty string.
            _DbCommand.Parameters.AddWithValue("Prc_Mhcode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _query += " Order By Phc_Name Asc"


            _DbCommand.CommandText = _query

            Using _DbDataReader As OleDbDataReader = _DbCommand.ExecuteReader()

                _ResultDt.Load(_DbDataReader)
            End Using

            Return _ResultDt


        Catch ex As Exception

            _AppSettings.SaveTextToFile("TVDisplaySysDAL ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")

            Return Nothing
        Finally

            _DbCommand.Dispose()
            _DbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Computes the next token for a type and Ou_Code today as the highest token today plus one.
    ''' For example, if tokens 1 to 7 exist it returns 8, and with no rows today NVL gives 0 + 1 =
    ''' 1. Because 0 is returned only on error, 0 means failure. Nothing is reserved, so the number
    ''' is not stored until InsertPBToken writes it.
    ''' </summary>
    Public Function getNextPBToken(ByVal tknType As String, ByVal oucode As String) As Integer

        Dim _AppSettings As New AppSettings
        Dim _DbConnection As New OleDbConnection
        Dim _DbCommand As New OleDbCommand
        Dim _query As String = ""
        Dim _nextToken As Integer = 0

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection
            _query = _query & "Select Nvl(Max(Tvautotokens.Ttn_Token),0)+1 From Tvautotokens Where Tvautotokens.Ttd_Date = Trunc(Sysdate) And Tvautotokens.Ttc_Type = ?" &
                " And Tvautotokens.Ou_Code =? "
            _DbCommand.Parameters.AddWithValue("Ttc_Type", If(tknType, ""))
            _DbCommand.Parameters.AddWithValue("Ou_Code", If(oucode, ""))
            _DbCommand.CommandText = _query
            _nextToken = CInt(_DbCommand.ExecuteScalar)
            _DbConnection.Close()
            Return _nextToken


        Catch ex As Exception

            _AppSettings.SaveTextToFile("TVDisplaySystemDal ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")

            Return 0
        Finally

            _DbCommand.Dispose()
            _DbConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Stores one token row for today with Ttc_Arrived = 'N'. The connection and transaction are
    ''' opened outside the Try, so an error there reaches the caller instead of returning False.
    ''' </summary>
    Public Function InsertPBToken(ByVal tknType As String, ByVal tknNo As Integer, ByVal oucode As String) As Boolean


        Dim _AppSettings As New AppSettings
        Dim _DbConnection As New OleDbConnection
        Dim _DbCommand As New OleDbCommand
        Dim _query As String = ""
        Dim _DbTrans As OleDbTransaction
        Dim _MaxSlno As Integer


        _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _DbConnection.Open()
        _DbCommand.Connection = _DbConnection
        _DbTrans = _DbConnection.BeginTransaction
        _DbCommand.Transaction = _DbTrans
        _MaxSlno = 0

        Try
            ' The exclusive lock runs inside the transaction and lasts until Commit. This keeps
            ' the read of the highest Ttn_Slno and the insert together against other sessions that
            ' take the same lock.
            _DbCommand.CommandText = "LOCK TABLE Tvautotokens IN EXCLUSIVE MODE"
            _DbCommand.ExecuteNonQuery()
            ' Ttn_Slno is numbered across the whole table, unlike Ttn_Token, which is counted per
            ' type, Ou_Code and day.
            _query += "Select Nvl(Max(Tvautotokens.Ttn_Slno),0)+1 From Tvautotokens "
            _DbCommand.CommandText = _query
            _MaxSlno = CInt(_DbCommand.ExecuteScalar)
            _query = ""
            _query = _query & "Insert Into Tvautotokens (Ttn_Slno,Ttc_Type,Ttn_Token,Ttd_Date,Ttc_Arrived,Ou_Code,Mh_Code) " & _
            "Values('" & _MaxSlno & "',?," & tknNo & ",TRUNC(sysdate),'N',?,?)"
            ' These three values fill the placeholders in the order Ttc_Type, Ou_Code, Mh_Code.
            ' Mh_Code is read from session key "HoCode".
            _DbCommand.Parameters.AddWithValue("Ttc_Type", If(tknType, ""))
            _DbCommand.Parameters.AddWithValue("Ou_Code", If(oucode, ""))
            _DbCommand.Parameters.AddWithValue("Mh_Code", Convert.ToString(HttpContext.Current.Session("HoCode")))


            _DbCommand.CommandText = _query
            _DbCommand.ExecuteNonQuery()
            _DbTrans.Commit()
            _DbConnection.Close()

            Return (True)
        Catch ex As Exception

            _AppSettings.SaveTextToFile("TVDisplaySystemDal ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")

            Return (False)
        Finally

            _DbCommand.Dispose()
            _DbConnection.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Returns the call rooms of a given type that are mapped to the Ou_Code, sorted by display
    ''' name.
    ''' </summary>
    Public Function GetTvRooms(ByVal sDisplayType As String, ByVal oucode As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim _DbConnection As OleDbConnection = New OleDbConnection
        Dim _DbCommand As OleDbCommand = New OleDbCommand
        Dim _ResultDt As New DataTable
        Dim _query As String = ""
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection

            _query = "select TVPATCALLROOMS.TRN_SLNO, TRC_DISPLAYNAME from TVPATCALLROOMS,TVDISPROOMMAPPING " & _
                     " where  TVPATCALLROOMS.TRN_SLNO=TVDISPROOMMAPPING.TRN_SLNO "
            ' nvl(trc_status,'Y') counts a room with a null status as active.
            _query = _query & " and trc_type=? and TVDISPROOMMAPPING.ou_code=? and nvl(trc_status,'Y')='Y' order by TRC_DISPLAYNAME"
            _DbCommand.Parameters.AddWithValue("trc_type", If(sDisplayType, ""))
            _DbCommand.Parameters.AddWithValue("ou_code", If(oucode, ""))

            _DbCommand.CommandText = _query

            Using _DbDataReader As OleDbDataReader = _DbCommand.ExecuteReader
                _ResultDt.Load(_DbDataReader)
            End Using
            _DbConnection.Close()
            Return _ResultDt


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
             System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & _
             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds VISITDETL booking numbers for a patient, Do_code and visit date. A null BK_SLNO comes
    ''' back as 0. The result is a DataTable returned as Object, or Nothing on error.
    ''' </summary>
    Public Function LoadBkslno(ByVal pt_no As String, ByVal do_code As String, ByVal vsd_date As Date) As Object

        Dim _AppSettings As New AppSettings
        Dim _DbConnection As OleDbConnection = New OleDbConnection
        Dim _DbCommand As OleDbCommand = New OleDbCommand
        Dim _ResultDt As New DataTable
        Dim _query As String = ""
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection

            _query = " SELECT NVL(BK_SLNO,0)BK_SLNO FROM VISITDETL "
            _query = _query & " WHERE PT_NO =? "
            _DbCommand.Parameters.AddWithValue("PT_NO", If(pt_no, ""))
            _query = _query & "  AND Do_code =? "
            _DbCommand.Parameters.AddWithValue("Do_code", If(do_code, ""))
            ' The date is inserted as text through _genFun.GetDateString. The format "dd/MM/yyyy"
            ' must stay in step with the TO_DATE mask 'dd/MM/yyyy'. The result is midnight of that
            ' day, so only VSD_DATE values equal to that moment match.
            _query = _query & " AND VSD_DATE = TO_DATE ('" & _genFun.GetDateString(vsd_date, "dd/MM/yyyy") & "', 'dd/MM/yyyy')  "

            _DbCommand.CommandText = _query

            Using _DbDataReader As OleDbDataReader = _DbCommand.ExecuteReader

                _ResultDt.Load(_DbDataReader)
            End Using

            _DbConnection.Close()
            Return _ResultDt


        Catch ex As Exception

            _AppSettings.SaveTextToFile("LoadBkslno ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source, Nothing, "", "")

            Return Nothing
        Finally

            _DbCommand.Dispose()
            _DbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns active rooms of type sType, "OPR" by default, that are mapped to the session's
    ''' "OpCounter" and to mh_code. When _User has a USN_TRNSLNO above zero, the result is limited
    ''' to that one room.
    ''' </summary>
    Public Function GetOPCounterRooms(ByVal mh_code As String, Optional ByVal _User As String = "", Optional ByVal sType As String = "OPR") As DataTable

        Dim _AppSettings As New AppSettings
        Dim _query As String = ""
        Dim _ResultDt As New DataTable
        Dim _DbConnection As OleDbConnection = New OleDbConnection
        Dim _DbCommand As OleDbCommand = New OleDbCommand
        Dim _UsnSlno As Long = 0
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection


            ' When _User has no row in users, ExecuteScalar gives Nothing and CLng turns it into
            ' 0, so the broader query below is used.
            If Len(_User) > 0 Then
                _query = "select nvl(USN_TRNSLNO,0) USN_TRNSLNO from users where us_code=?"
                _DbCommand.Parameters.AddWithValue("us_code", _User)
                _DbCommand.CommandText = _query
                _UsnSlno = CLng(_DbCommand.ExecuteScalar)
                _query = ""
                ' The same command is reused, so the us_code parameter is cleared here. Otherwise
                ' it would bind to the first placeholder of the next query.
                _DbCommand.Parameters.Clear()
            End If

            If _UsnSlno > 0 Then
                _query = "SELECT TVPATCALLROOMS.TRN_SLNO, TRC_DISPLAYNAME FROM TVPATCALLROOMS,Tvdisproommapping WHERE  Tvdisproommapping.Trn_Slno= Tvpatcallrooms.Trn_Slno and "
                ' In this branch the placeholders run Cn_code, TRC_TYPE, MH_CODE, and the
                ' parameters are added in that order. The else branch uses a different order.
                _query = _query & " Tvdisproommapping.Cn_code=? and  TVPATCALLROOMS.TRC_TYPE=? AND TRC_STATUS='Y' and TVPATCALLROOMS.TRN_SLNO=" & _UsnSlno & " AND  TVPATCALLROOMS.MH_CODE=? ORDER BY TVPATCALLROOMS.TRN_SLNO"
                _DbCommand.Parameters.AddWithValue("Cn_code", Convert.ToString(HttpContext.Current.Session("OpCounter")))
                _DbCommand.Parameters.AddWithValue("TRC_TYPE", If(sType, ""))
                _DbCommand.Parameters.AddWithValue("MH_CODE", If(mh_code, ""))
            Else
                _query = "SELECT TVPATCALLROOMS.TRN_SLNO, TRC_DISPLAYNAME FROM TVPATCALLROOMS,Tvdisproommapping WHERE Tvdisproommapping.Trn_Slno= Tvpatcallrooms.Trn_Slno and TVPATCALLROOMS.TRC_TYPE=? AND"
                _query = _query & "  TRC_STATUS='Y' and Tvdisproommapping.Cn_code=?   AND  TVPATCALLROOMS.MH_CODE=? ORDER BY TVPATCALLROOMS.TRN_SLNO"
                _DbCommand.Parameters.AddWithValue("TRC_TYPE", If(sType, ""))
                _DbCommand.Parameters.AddWithValue("Cn_code", Convert.ToString(HttpContext.Current.Session("OpCounter")))
                _DbCommand.Parameters.AddWithValue("MH_CODE", If(mh_code, ""))
            End If

            _DbCommand.CommandText = _query
            ' The connection is not closed here explicitly; Dispose in Finally releases it.
            Using _DbDataReader As OleDbDataReader = _DbCommand.ExecuteReader

                _ResultDt.Load(_DbDataReader)
            End Using

            Return _ResultDt

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                         System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " +
                                         HttpContext.Current.Request.RawUrl & " - " &
                                         System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try

    End Function

End Class
