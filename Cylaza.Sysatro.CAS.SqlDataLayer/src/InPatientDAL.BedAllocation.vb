' Records an inpatient's move to a new bed inside one OLE DB transaction, and reads back the
' patient's active bed rows from RMALL. AllocateBedForPatient first releases the patient's
' existing allocation and then inserts the new patient row. It can also insert a bystander row on
' the bed being left. When multiple occupancy is on, it re-inserts and releases every other
' occupant's row with type 'T'. GetBedDetailsOfPatientByIpNo returns the unreleased rows joined
' with bed, ward, room type and category. Both methods take the connection string from
' AppSettings, log failures through SaveTextToFile and dispose the command and connection in
' Finally.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class InPatientDAL

    ''' <summary>
    ''' Returns the text "True" after commit, or "False" after rollback and logging.
    ''' _BedAlloctaionDto describes the new bed. _ExistBeddata supplies the serial of the row being
    ''' released and the old bed's code, category and type. _ExistPntsLst must carry IP_NO, BD_CODE,
    ''' RMC_OCCUPBY, RMC_RCCODE, RMC_RTCODE, PK_CODE and RM_SLNO columns for the multi-occupancy
    ''' step.
    ''' </summary>
    Public Function AllocateBedForPatient(ByVal _BedAlloctaionDto As Cylaza.Sysatro.CAS.Core.BedAllocationDto, ByVal _ExistBeddata As Cylaza.Sysatro.CAS.Core.BedAllocationDto, ByVal _ExistPntsLst As DataTable, Optional ByVal _MultiOccup As String = "", Optional ByVal AllocatePatientBedtoBystander As Boolean = True) As String
        Dim status As String
        Dim newSerl As String
        Dim record As Integer
        Dim myAppSetings As New AppSettings
        Dim sql As String = ""
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection
        Dim tran As OleDbTransaction
        Dim release_dt As String
        newSerl = ""
        record = 0
        Try
            conn.ConnectionString = myAppSetings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            tran = conn.BeginTransaction()
            cmd.Transaction = tran
            Dim currdt As Date = _BedAlloctaionDto.OccupyDate
            ' Formats with a 12-hour clock and AM/PM to fit the Oracle mask used below; for
            ' example, 14:05:09 gives "02:05:09 PM". This single value is spliced into the SQL
            ' text of every statement. It serves as the old rows' release time and the new rows'
            ' occupation time, so both line up exactly.
            release_dt = currdt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
            ' RMN_NO counts a patient's rows; rows numbered 1 to 3 give 4, and a patient with no
            ' rows yields NULL, which becomes "". The value is read once before any insert, so the
            ' patient row and the bystander row get the same number.
            sql = "select max(rmn_no)+1 from rmall where IP_NO=?"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", If(_BedAlloctaionDto.IpNo, ""))
            Dim RmNo As String = cmd.ExecuteScalar().ToString
            Dim ADate As DateTime = DateTime.Now
            ' Closes the existing allocation with release type 'A'. RMC_RLNO receives the new
            ' row's serial, which links the released row to the row replacing it. The affected row
            ' count is not checked, so the inserts still run when nothing matches.
            sql = "UPDATE RMALL SET RMD_RELESEDATE=to_date('" + release_dt + "','dd/MM/yyyy hh:mi:ss am'),RMC_UPDATEDFROM='A',RMC_RELESETYPE='A',RMC_RLNO=?, "
            sql += " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"

            sql += " WHERE RM_SLNO=? AND IP_NO=? AND RMC_OCCUPBY=?"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' The "?" markers are bound by position, so these values must stay in the same order
            ' as the markers: new serial, machine, OS user, module, then the WHERE keys.
            cmd.Parameters.AddWithValue("?", If(_BedAlloctaionDto.Slno, ""))
            cmd.Parameters.AddWithValue("?", If(myAppSetings.GetClientIPAddress, ""))
            cmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
            cmd.Parameters.AddWithValue("?", If(_BedAlloctaionDto.UPDMODULE, ""))
            cmd.Parameters.AddWithValue("?", If(_ExistBeddata.Slno, ""))
            cmd.Parameters.AddWithValue("?", If(_BedAlloctaionDto.IpNo, ""))
            cmd.Parameters.AddWithValue("?", If(_BedAlloctaionDto.AllocationType, ""))
            cmd.ExecuteNonQuery()
            With _BedAlloctaionDto
                ' VB compares Nothing as equal to "", so a missing package code skips the
                ' availability check.
                If .pkCode <> "" Then
                    sql = "select PackageBedAvail(?,?,?)  from dual"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(.pkCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.BedNo, ""))
                    cmd.Parameters.AddWithValue("?", If(.IpNo, ""))
                    ' IIf evaluates both of its arguments, so PackageBedAvail runs twice, and a
                    ' DBNull result becomes 0. A result of zero or less clears pkCode, and the
                    ' insert then stores PK_CODE as ''.
                    Dim Pkinc As Integer = IIf(Not IsDBNull(cmd.ExecuteScalar), cmd.ExecuteScalar, 0)
                    If Pkinc <= 0 Then
                        .pkCode = ""
                    End If
                End If
                ' The new row takes occupy type 'A' and occupant 'P' whatever AllocationType
                ' holds. Release date, release type and RMC_RLNO are written as '', which Oracle
                ' stores as NULL, so the row counts as active. BDC_HOUR and BDC_MINHOUR are fixed
                ' at 'N' and '0'.
                sql = " INSERT INTO RMALL( "
                sql += "   RM_SLNO, IP_NO, BD_CODE,  "
                sql += " RMD_OCCUPDATE,"
                sql += " RMC_OCCUPTYPE, "
                sql += "   RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE,"
                sql += "  RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "
                sql += "? ,"
                sql += "?,"
                sql += "?,"

                sql += " to_date('" + release_dt + "','dd/MM/yyyy hh:mi:ss am'), "
                sql += "'A', "
                sql += "'', "
                sql += "'', "
                sql += "'P', "
                sql += "'', "
                sql += "?, "
                sql += "?,?,'A',?,?, "
                ' The VALUES list is left open here; the PK_CODE branch below appends either a
                ' bound marker or '' together with the closing parenthesis.
                sql += " ?,?,?,'N','0',"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(.Slno, ""))
                cmd.Parameters.AddWithValue("?", If(.IpNo, ""))
                cmd.Parameters.AddWithValue("?", If(.BedNo, ""))
                cmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                cmd.Parameters.AddWithValue("?", RmNo)
                cmd.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                cmd.Parameters.AddWithValue("?", If(.RoomCategory, ""))
                cmd.Parameters.AddWithValue("?", If(.RoomType, ""))
                cmd.Parameters.AddWithValue("?", If(myAppSetings.GetClientIPAddress, ""))
                cmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                cmd.Parameters.AddWithValue("?", If(.INSMODULE, ""))
                If .pkCode <> "" Then
                    sql += " ?)"
                    cmd.Parameters.AddWithValue("?", .pkCode)
                Else
                    sql += "'') "
                End If
                cmd.CommandText = sql
                record = cmd.ExecuteNonQuery()
                ' The bystander row goes on the bed being left, using _ExistBeddata's bed,
                ' category and type. It has occupy type 'C' and occupant 'B'. It shares the new
                ' patient row's serial and RMN_NO and has no PK_CODE column.
                If AllocatePatientBedtoBystander Then
                    sql = " INSERT INTO RMALL( "
                    sql += "   RM_SLNO, IP_NO, BD_CODE,  "
                    sql += " RMD_OCCUPDATE,"
                    sql += " RMC_OCCUPTYPE, "
                    sql += "   RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                    sql += " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR) VALUES ( "
                    sql += "? ,"
                    sql += "?,"
                    sql += "?,"

                    sql += " to_date('" & release_dt & "','dd/MM/yyyy hh:mi:ss am'), "
                    sql += "'C', "
                    sql += "'', "
                    sql += "'', "
                    sql += "'B', "
                    sql += "'', "
                    sql += "?, "
                    sql += "?,?,'A',?,?,"
                    sql += " ?,?,?,'N','0')"
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(.Slno, ""))
                    cmd.Parameters.AddWithValue("?", If(.IpNo, ""))
                    cmd.Parameters.AddWithValue("?", If(_ExistBeddata.BedNo, ""))
                    cmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                    cmd.Parameters.AddWithValue("?", RmNo)
                    cmd.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                    cmd.Parameters.AddWithValue("?", If(_ExistBeddata.RoomCategory, ""))
                    cmd.Parameters.AddWithValue("?", If(_ExistBeddata.RoomType, ""))
                    cmd.Parameters.AddWithValue("?", If(myAppSetings.GetClientIPAddress, ""))
                    cmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                    cmd.Parameters.AddWithValue("?", If(.INSMODULE, ""))
                    record = cmd.ExecuteNonQuery()
                End If
                ' Only runs when _MultiOccup is "Y". An empty table, or a table holding only this
                ' patient's own rows, makes no change.
                If _MultiOccup = "Y" Then
                    If _ExistPntsLst.Rows.Count > 0 Then
                        For Each blis In _ExistPntsLst.Rows
                            ' ToString turns a DBNull IP_NO into "", so such a row is not skipped
                            ' by this test.
                            If blis("IP_NO").ToString <> _BedAlloctaionDto.IpNo Then
                                ' RLNO is that occupant's next RMN_NO, and it is stored in the
                                ' RMN_NO column of the insert below, not in RMC_RLNO.
                                cmd.CommandText = "select max(rmn_no)+1 from rmall where IP_NO=?"
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", blis("IP_NO"))
                                Dim RLNO As String = cmd.ExecuteScalar().ToString
                                cmd.Parameters.Clear()
                                ' Re-creates the occupant on their own bed and room codes with
                                ' occupy type 'T', keeping their occupant type and stamping the
                                ' new serial .Slno. The occupant's current row is then released by
                                ' the update that follows.
                                sql = " INSERT INTO RMALL( "
                                sql += " RM_SLNO, IP_NO, BD_CODE,  "
                                sql += "    RMD_OCCUPDATE,"
                                sql += " RMC_OCCUPTYPE, "
                                sql += " RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                                sql += " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "
                                sql += "? ,"
                                sql = sql & "?,"
                                sql = sql & "?,"
                                sql += " to_date('" + release_dt + "','dd/MM/yyyy hh:mi:ss am'), "
                                sql += "'T', "
                                sql += "'', "
                                sql += "'', "
                                sql = sql & "?, "
                                sql += "'', "
                                sql += "?, "
                                sql = sql & "?,?,'A',?,?, "
                                sql += " ?,?,?,'N','0',"
                                cmd.Parameters.AddWithValue("?", If(.Slno, ""))
                                cmd.Parameters.AddWithValue("?", blis("IP_NO"))
                                cmd.Parameters.AddWithValue("?", blis("BD_CODE"))
                                cmd.Parameters.AddWithValue("?", blis("RMC_OCCUPBY"))
                                cmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                                cmd.Parameters.AddWithValue("?", RLNO)
                                cmd.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                                cmd.Parameters.AddWithValue("?", blis("RMC_RCCODE"))
                                cmd.Parameters.AddWithValue("?", blis("RMC_RTCODE"))
                                cmd.Parameters.AddWithValue("?", If(myAppSetings.GetClientIPAddress, ""))
                                cmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                                cmd.Parameters.AddWithValue("?", If(.INSMODULE, ""))
                                ' The package code is carried over from the occupant's row only
                                ' when it is not DBNull; otherwise the text closes with ''.
                                If Not IsDBNull(blis("PK_CODE")) Then
                                    sql = sql & " ?)"
                                    cmd.Parameters.AddWithValue("?", blis("PK_CODE"))
                                Else
                                    sql += " '') "
                                End If
                                cmd.CommandText = sql
                                record = cmd.ExecuteNonQuery()
                                ' Matches by the occupant's old RM_SLNO and by hospital code, so
                                ' it targets the occupant's previous allocation. It stamps that
                                ' row with release type 'T' and points RMC_RLNO at .Slno.
                                sql = "UPDATE RMALL "
                                sql += " SET RMD_RELESEDATE=to_date('" + release_dt + "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='T',RMC_RLNO=?,"
                                sql += " RMC_UPDATEDFROM='A',"
                                sql += " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                                sql = sql & " WHERE RM_SLNO=? AND IP_NO=?" & " AND RMC_OCCUPBY=? AND RMC_MHCODE=?"
                                cmd.CommandText = sql
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("?", If(.Slno, ""))
                                cmd.Parameters.AddWithValue("?", If(myAppSetings.GetClientIPAddress, ""))
                                cmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                                cmd.Parameters.AddWithValue("?", If(.UPDMODULE, ""))
                                cmd.Parameters.AddWithValue("?", blis("RM_SLNO"))
                                cmd.Parameters.AddWithValue("?", blis("IP_NO"))
                                cmd.Parameters.AddWithValue("?", blis("RMC_OCCUPBY"))
                                cmd.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                                cmd.ExecuteNonQuery()
                            End If
                        Next
                    End If
                End If
            End With


            ' Commit happens only after every statement above succeeds; any exception skips it,
            ' and the catch block rolls the transaction back.
            tran.Commit()
            conn.Close()
            status = "True"
        Catch ex As Exception
            ' tran is still Nothing when opening the connection fails, and in that case there is
            ' nothing to roll back.
            If tran IsNot Nothing Then tran.Rollback()
            myAppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            status = "False"
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return status
    End Function

 
    ''' <summary>
    ''' Returns the patient's allocations whose release date and release type are both NULL. SL_N0
    ''' numbers them from the newest occupation date, starting at 1. The result is an empty table
    ''' when there are none, and Nothing after a logged exception.
    ''' </summary>
    Public Function GetBedDetailsOfPatientByIpNo(ByVal Ip_No As String) As DataTable
        Dim dt As New DataTable
        Dim myAppSettings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sql As String = ""

        Try
            conn.ConnectionString = myAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sql = "  SELECT ROW_NUMBER()OVER (ORDER BY RMD_OCCUPDATE DESC)AS SL_N0, RMALL.BD_CODE,    "
            sql += "         RMALL.RMC_OCCUPBY,    "
            sql += "         RMALL.RMD_OCCUPDATE ,   "
            sql += "         RMALL.RM_SLNO,(SELECT BDC_NO FROM BED WHERE BD_CODE=RMALL.BD_CODE) AS BED_NO ,ROOMTYPE.RT_CODE AS RT_CODE, ROOMTYPE.RTC_DESC AS Room_Type,"
            sql += " ROOMTYPE.RTC_ALIAS AS Room_TypeAlias,NURSTATION.NSC_ALIAS AS Ward, NURSTATION.NS_CODE AS NS_CODE, NURSTATION.NSC_DESC AS Nur_Station,"
            sql += " ROOMCATEGORY.RC_CODE AS Room_CategoryCode,ROOMCATEGORY.RCC_DESC AS Room_Categoryname, ROOMMASTER.RMC_DESC AS RMC_DESC, BED.BDC_SHAREDBED,RMALL.PK_CODE , "
            sql += " NVL(USC_REALNAME,USC_NAME) UserName "
            sql += "    FROM RMALL, NURSTATION, ROOMTYPE, BED, roommaster, ROOMCATEGORY,USERS "
            sql += "    WHERE RMC_RELESETYPE  IS NULL "
            sql += "                AND RMD_RELESEDATE IS NULL "
            sql += "              AND IP_NO=? "
            ' Bed, nurse station and room type are inner joins, so a row lacking any of them is
            ' dropped. The (+) outer joins keep rows that have no room master or user, and those
            ' columns come back null.
            sql += " AND (RMALL.BD_CODE = BED.BD_CODE) "
            sql += " AND  (BED.NS_CODE = NURSTATION.NS_CODE) "
            sql += " AND (RMALL.RMC_RTCODE = ROOMTYPE.RT_CODE) "
            sql += " AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE)  "
            sql += " AND (RMALL.us_code = USERS.us_code(+))  "
            ' A category stored on the RMALL row wins. Only when it is null does the room type's
            ' own category decide the join.
            sql += " AND (NVL(RMALL.RMC_RCCODE,ROOMTYPE.RC_CODE) = ROOMCATEGORY.RC_CODE)"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", If(Ip_No, ""))
            ' The reader is closed before the Return, and the Finally block still runs after it to
            ' dispose the command and connection.
            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
