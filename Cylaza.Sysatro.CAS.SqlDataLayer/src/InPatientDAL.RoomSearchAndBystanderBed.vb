' Oracle data access for in-patient beds: it searches active beds, draws a room-allocation serial
' from the GEN_RMALL_SLNO database function, records a bystander bed allocation in RMALL, and
' reads an admission's still-open RMALL rows. Each method opens its own OleDb connection from
' AppSettings and disposes the command and connection in Finally. Values are bound to positional ?
' placeholders, so parameters are added in the same order as their placeholders appear in the SQL
' text. The columns GetExistingBedDetails selects are the ones SaveBedForBystander reads from its
' list of existing occupants. On an exception each method logs the message and request URL, then
' returns Nothing, or "False" after a rollback for the save.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.BedAllocationDto
Imports Cylaza.Sysatro.CAS.Core.PatientRegistrationDto
Imports Cylaza.Sysatro.CAS.Core.RoomRateMultiplierDto
Imports System.Data.OleDb

Partial Public Class InPatientDAL
    ''' <summary>
    ''' Builds one SELECT from whichever filters are non-empty and returns active beds in active
    ''' wards of the session's hospital, ordered by bed number; returns Nothing if anything throws.
    ''' </summary>
    Public Function SearchRoom(Optional ByVal Search_Val As String = "", Optional bedOccup As String = "", Optional ByVal NsCode As String = "", Optional ByVal BdCode As String = "", Optional ByVal rtCode As String = "") As DataTable
        Dim Data_Table As New DataTable
        Dim AppSetting As AppSettings = New AppSettings
        Dim oleCmd As OleDbCommand = New OleDbCommand
        Dim oleConn As OleDbConnection = New OleDbConnection
        Dim sSQLQuery As String = ""
        Try
            oleConn.ConnectionString = AppSetting.GetConnectionString
            oleConn.Open()
            oleCmd.Connection = oleConn

            ' A NULL BDC_OCCUP is reported and filtered as 'A', both here and in the occupancy
            ' conditions below.
            sSQLQuery = "  SELECT BED.BD_CODE,    "
            sSQLQuery += "          BED.BDC_NO AS Bed_Number,    "
            sSQLQuery += "         NURSTATION.NSC_ALIAS AS Ward,    "
            sSQLQuery += "             ROOMTYPE.RTC_ALIAS AS Room_Type, BED.BDC_VIPBED,NVL(BED.BDC_ALLOWCATGCHANGE,'N') BDC_ALLOWCATGCHANGE, BED.BDC_SHAREDBED, "
            sSQLQuery += "             NVL(ROOMTYPE.RC_CODE,'')   AS Room_Category, NVL(bed.bdc_occup,'A') AS bdc_occup, "
            sSQLQuery += "             NVL(ROOMTYPE.RT_CODE,'')   AS Room_TypeCode, ROOMTYPE.ICU As ICU, "
            sSQLQuery += "        ROOMTYPE.RMC_SHAREDROOMTYPE "
            sSQLQuery += "     FROM BED JOIN  NURSTATION ON (BED.NS_CODE = NURSTATION.NS_CODE) JOIN"
            sSQLQuery += "    ROOMTYPE ON  (BED.RT_CODE = ROOMTYPE.RT_CODE)         "
            sSQLQuery += "               WHERE   ( BED.BDC_STATUS = 'Y')  AND (NURSTATION.NSC_STATUS = 'Y') "
            ' Only the exact value "A" restricts the result to free beds; any other value,
            ' including the default "", also admits beds marked 'O'.
            If bedOccup = "A" Then
                sSQLQuery += "   AND NVL (bed.bdc_occup, 'A') = 'A' "
            Else
                sSQLQuery += " AND (NVL (bed.bdc_occup, 'A') = 'A' or bed.bdc_occup='O')"
            End If
            ' One search text is matched as a substring against bed number, ward alias and room
            ' type alias, so it needs three parameters in that order.
            If Search_Val <> "" Then
                sSQLQuery += " AND ((upper(BED.BDC_NO) LIKE ?) OR ( NURSTATION.NSC_ALIAS LIKE ?) OR( ROOMTYPE.RTC_ALIAS LIKE ?)) "
                ' Only the bed number is compared case-insensitively; both sides are upper-cased.
                ' The two aliases are matched against the text as typed.
                oleCmd.Parameters.AddWithValue("?", "%" + Search_Val.ToUpper + "%")
                oleCmd.Parameters.AddWithValue("?", "%" + Search_Val + "%")
                oleCmd.Parameters.AddWithValue("?", "%" + Search_Val + "%")
            End If

            ' NsCode, rtCode and BdCode may each hold several codes joined by "','";
            ' AddInListParameters turns them into bound placeholders.
            If NsCode <> "" Then
                sSQLQuery += " AND  NURSTATION.NS_CODE in (" & AddInListParameters(oleCmd, NsCode) & ")"
            End If

            If rtCode <> "" Then
                sSQLQuery += " AND ROOMTYPE.RT_CODE IN (" + AddInListParameters(oleCmd, rtCode) + ")"
            End If

            If BdCode <> "" Then
                sSQLQuery += " AND  BED.BD_CODE in (" & AddInListParameters(oleCmd, BdCode) & ")"
            End If
            ' The hospital condition is always applied; a missing "HoCode" session value is bound
            ' as "".
            sSQLQuery += " AND  NURSTATION.NSC_MHCODE =?"
            oleCmd.Parameters.AddWithValue("?", If(Web.HttpContext.Current.Session("HoCode"), ""))
            sSQLQuery += "               ORDER BY BED.BDC_NO          ASC"
            oleCmd.CommandText = sSQLQuery
            Using MyDataReader As OleDbDataReader = oleCmd.ExecuteReader()
                Data_Table.Load(MyDataReader)
            End Using

            Return Data_Table
        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits values on the three-character separator "','" and adds one parameter per piece,
    ''' returning the matching placeholder list. For example "W1','W2','W3" yields "?,?,?" with
    ''' parameters W1, W2, W3, while a value with no separator yields a single "?".
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim parts As String() = values.Split(New String() {"','"}, StringSplitOptions.None)
        Dim placeholders As String = ""
        For Each part As String In parts
            If placeholders <> "" Then
                placeholders += ","
            End If
            placeholders += "?"
            ' Parameters go onto cmd in call order, so the caller must invoke this exactly where
            ' the returned text lands in its SQL.
            cmd.Parameters.AddWithValue("?", part)
        Next
        Return placeholders
    End Function

    ''' <summary>
    ''' Returns the string produced by GEN_RMALL_SLNO for the current year and the given hospital
    ''' code, or Nothing if the call fails.
    ''' </summary>
    Public Function GetSerialNumberForBedAllocation(ByVal _CYear As Integer, Optional ByVal MhCode As String = "") As String
        Dim AppSetting As AppSettings = New AppSettings
        Dim oleCmd As OleDbCommand = New OleDbCommand
        Dim oleConn As OleDbConnection = New OleDbConnection
        Dim getSerialNoQuery As String = ""

        Dim DbOperationResult As Object
        Dim getSlno As String

        Try
            oleConn.ConnectionString = AppSetting.GetConnectionString
            oleConn.Open()
            Dim currentDate As Date
            currentDate = Date.Now
            Dim year As Integer = currentDate.Year
            oleCmd.Connection = oleConn
            ' The year comes from the server clock at call time and is written into the SQL as a
            ' number; only the hospital code is bound.
            getSerialNoQuery = "SELECT GEN_RMALL_SLNO(" & year & ",?) FROM DUAL"
            oleCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            oleCmd.CommandText = getSerialNoQuery
            DbOperationResult = oleCmd.ExecuteScalar
            getSlno = DbOperationResult
        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The caller gets Nothing both on a database error and on a failed conversion of the
            ' scalar result.
            getSlno = Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try

        Return getSlno

    End Function


    ''' <summary>
    ''' Within one transaction, inserts an active RMALL row for the DTO's admission and bed. When
    ''' _MultiOccup is "Y", it also moves every other admission in _ExistPntsLst: it inserts a 'T'
    ''' row for them under the same RM_SLNO and closes their previous row. Returns "True" after
    ''' commit, or "False" after rollback.
    ''' </summary>
    Public Function SaveBedForBystander(ByVal _BedAllocationDto As BedAllocationDto, ByVal _ExistPntsLst As DataTable, Optional ByVal _MultiOccup As String = "") As String
        Dim AppSetting As AppSettings = New AppSettings
        Dim oTrans As OleDbTransaction
        Dim oleCmd As OleDbCommand = New OleDbCommand
        Dim oleConn As OleDbConnection = New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim NoOfRowsAffected As String = ""
        Dim PkSlno As String = ""
        Try
            oleConn.ConnectionString = AppSetting.GetConnectionString
            oleConn.Open()
            oleCmd.Connection = oleConn
            ' Every statement below shares this transaction, so a failure in any moved row also
            ' undoes the main insert.
            oTrans = oleConn.BeginTransaction()
            oleCmd.Transaction = oTrans
            ' The invariant culture keeps "tt" as AM/PM so it matches the Oracle mask 'hh:mi:ss
            ' am'. For example, 14:07:09 becomes "02:07:09 PM" and parses back to 14:07:09.
            Dim OccupyDateTime As String = _BedAllocationDto.OccupyDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
            Dim _Dt As New DataTable
            Dim _ParameterSettingsDAL As New ParameterSettingsDAL
            _Dt = _ParameterSettingsDAL.RetrieveparamData(_BedAllocationDto.MultiHospitalCode)
            ' The next sequence number for this admission's allocations. If the admission has no
            ' RMALL rows, MAX gives NULL and the value becomes an empty string.
            sSqlQuery = "select max(rmn_no)+1 from rmall where IP_NO=?"
            oleCmd.CommandText = sSqlQuery
            oleCmd.Parameters.Clear()
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocationDto.IpNo, ""))
            Dim _Rmnno As String = oleCmd.ExecuteScalar.ToString
            Dim _BedAllocation As BedAllocationDto = _BedAllocationDto

            ' Fixed values: occupancy type 'A', empty release date, release type and RLNO,
            ' updated-from 'A', BDC_HOUR 'N' and BDC_MINHOUR '0'.
            sSqlQuery = " INSERT INTO RMALL( "
            sSqlQuery += " RM_SLNO, IP_NO, BD_CODE,  RMD_OCCUPDATE, RMC_OCCUPTYPE,  "
            sSqlQuery += " RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
            sSqlQuery += " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR) VALUES ( "
            sSqlQuery += "? ,"
            sSqlQuery += "?,"
            sSqlQuery += "?,"
            sSqlQuery += " to_date('" & OccupyDateTime & "','dd/MM/yyyy hh:mi:ss am'), "
            sSqlQuery += "'A', "
            sSqlQuery += "'', "
            sSqlQuery += "'', "
            sSqlQuery += "?, "
            sSqlQuery += "'', "
            sSqlQuery += "?, "
            sSqlQuery += "?,?,'A',?,?,"
            sSqlQuery += " ?,?,?,'N','0')"

            oleCmd.CommandText = sSqlQuery
            oleCmd.Parameters.Clear()
            ' The twelve parameters follow the placeholder order: serial, IP, bed, occupied-by,
            ' user, RMN_NO, hospital, category, type, machine, OS user and insert module.
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.Slno, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.IpNo, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.BedNo, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.AllocationType, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.UserCode, ""))
            oleCmd.Parameters.AddWithValue("?", _Rmnno)
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.MultiHospitalCode, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.RoomCategory, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.RoomType, ""))
            oleCmd.Parameters.AddWithValue("?", If(AppSetting.GetClientIPAddress, ""))
            oleCmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.INSMODULE, ""))
            NoOfRowsAffected = oleCmd.ExecuteNonQuery

            ' Other occupants are processed only when _MultiOccup is "Y" and the list has rows.
            ' Their column names match what GetExistingBedDetails returns.
            If _MultiOccup = "Y" Then
                If _ExistPntsLst.Rows.Count > 0 Then
                    For Each _existRow In _ExistPntsLst.Rows
                        ' Rows of the admission just allocated are skipped, so it never gets a 'T'
                        ' row or has its own open row closed here.
                        If _existRow("IP_NO").ToString <> _BedAllocationDto.IpNo Then
                            Dim _year As Integer
                            Dim _ExistRmnNo As String
                            _year = Date.Now.Year
                            ' Each moved row gets the next RMN_NO of its own admission, read
                            ' inside the same transaction.
                            sSqlQuery = "select max(rmn_no)+1 from rmall where IP_NO=?"
                            oleCmd.CommandText = sSqlQuery
                            oleCmd.Parameters.Clear()
                            oleCmd.Parameters.AddWithValue("?", _existRow("IP_NO"))
                            _ExistRmnNo = oleCmd.ExecuteScalar.ToString
                            sSqlQuery = " INSERT INTO RMALL( "
                            sSqlQuery += " RM_SLNO, IP_NO, BD_CODE,  "
                            sSqlQuery += "   RMD_OCCUPDATE,"
                            sSqlQuery += "   RMC_OCCUPTYPE, "
                            sSqlQuery += " RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE,RMC_UPDATEDFROM,RMC_RCCODE,RMC_RTCODE, "
                            sSqlQuery += " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "
                            sSqlQuery += "? ,"
                            sSqlQuery += "?,"
                            sSqlQuery += "?,"
                            sSqlQuery += " to_date('" & OccupyDateTime & "','dd/MM/yyyy hh:mi:ss am'), "
                            ' 'T' marks the occupant's new row, written with the same occupy time
                            ' as the main allocation.
                            sSqlQuery += "'T', "
                            sSqlQuery += "'', "
                            sSqlQuery += "'', "
                            sSqlQuery += "?, "
                            sSqlQuery += "'', "
                            sSqlQuery += "?, "
                            sSqlQuery += "?,?,'A',?,?, "

                            ' The statement is left open because the PK_CODE value is decided
                            ' below, and CommandText is assigned only after it is closed.
                            sSqlQuery += " ?,?,?,'N','0',"
                            oleCmd.Parameters.Clear()
                            ' The moved occupant's row reuses the new allocation's serial, tying
                            ' it to this allocation, while keeping the occupant's own bed,
                            ' occupied-by, category and type.
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.Slno, ""))
                            oleCmd.Parameters.AddWithValue("?", _existRow("IP_NO"))
                            oleCmd.Parameters.AddWithValue("?", _existRow("BD_CODE"))
                            oleCmd.Parameters.AddWithValue("?", _existRow("RMC_OCCUPBY"))
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.UserCode, ""))
                            oleCmd.Parameters.AddWithValue("?", _ExistRmnNo)
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.MultiHospitalCode, ""))
                            oleCmd.Parameters.AddWithValue("?", _existRow("RMC_RCCODE"))
                            oleCmd.Parameters.AddWithValue("?", _existRow("RMC_RTCODE"))
                            oleCmd.Parameters.AddWithValue("?", If(AppSetting.GetClientIPAddress, ""))
                            oleCmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.INSMODULE, ""))
                            ' A DBNull PK_CODE is written as an empty literal; otherwise it
                            ' becomes the thirteenth bound parameter, matching the last
                            ' placeholder.
                            If Not IsDBNull(_existRow("PK_CODE")) Then
                                sSqlQuery += " ?)"
                                oleCmd.Parameters.AddWithValue("?", _existRow("PK_CODE"))
                            Else
                                sSqlQuery += " '') "
                            End If

                            oleCmd.CommandText = sSqlQuery
                            NoOfRowsAffected = oleCmd.ExecuteNonQuery
                            ' Closes the occupant's previous row at the same time with release
                            ' type 'T', recording the new serial in RMC_RLNO.
                            sSqlQuery = "UPDATE RMALL "
                            sSqlQuery += " SET RMD_RELESEDATE=to_date('" + OccupyDateTime + "','dd/MM/yyyy hh:mi:ss am'),RMC_RELESETYPE='T',RMC_RLNO=?,"
                            sSqlQuery += " RMC_UPDATEDFROM='A', "
                            sSqlQuery += " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                            ' The previous row is found by its own serial, admission, occupied-by
                            ' and the DTO's hospital code.
                            sSqlQuery += " WHERE RM_SLNO=? AND IP_NO=?"
                            sSqlQuery += " AND RMC_OCCUPBY=? AND RMC_MHCODE=?"

                            oleCmd.CommandText = sSqlQuery
                            oleCmd.Parameters.Clear()
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocationDto.Slno, ""))
                            oleCmd.Parameters.AddWithValue("?", If(AppSetting.GetClientIPAddress, ""))
                            oleCmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocation.UPDMODULE, ""))
                            oleCmd.Parameters.AddWithValue("?", _existRow("RM_SLNO"))
                            oleCmd.Parameters.AddWithValue("?", _existRow("IP_NO"))
                            oleCmd.Parameters.AddWithValue("?", _existRow("RMC_OCCUPBY"))
                            oleCmd.Parameters.AddWithValue("?", If(_BedAllocationDto.MultiHospitalCode, ""))
                            oleCmd.ExecuteNonQuery()

                        End If
                    Next
                End If
            End If

            _BedAllocation = Nothing
            ' Commit happens only after the main insert and all moved rows succeed.
            oTrans.Commit()
            oleConn.Close()
            Return "True"

        Catch ex As Exception
            ' oTrans is still Nothing if the connection failed before BeginTransaction, so the
            ' rollback is skipped then.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the admission's RMALL rows that have no release type, each with its room type's ICU
    ''' flag. It can optionally filter by RMC_OCCUPBY, and returns Nothing on failure.
    ''' </summary>
    Public Function GetExistingBedDetails(ByVal _IpNo As String, Optional _OccupType As String = "") As DataTable
        Dim _BedAllocationDto As New BedAllocationDto
        Dim AppSetting As AppSettings = New AppSettings
        Dim oleCmd As OleDbCommand = New OleDbCommand
        Dim oleConn As OleDbConnection = New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim resultDs As New DataTable
        Try
            oleConn.ConnectionString = AppSetting.GetConnectionString
            oleConn.Open()
            oleCmd.Connection = oleConn
            sSqlQuery = "  SELECT RMALL.RM_SLNO,RMALL.IP_NO,RMALL.BD_CODE,RMALL.RMD_OCCUPDATE,RMALL.RMC_OCCUPTYPE,RMALL.RMD_RELESEDATE,RMALL.RMC_RELESETYPE,RMALL.RMC_OCCUPBY,RMALL.RMC_RLNO,RMALL.US_CODE,RMALL.RMN_NO,RMALL.RMC_RCCODE,RMALL.RMC_RTCODE,ROOMTYPE.ICU As ICU,RMALL.PK_CODE  "
            ' Comma joins with the conditions below; a row whose room type or resolved category
            ' has no match is dropped.
            sSqlQuery += "          FROM  RMALL,ROOMTYPE,ROOMCATEGORY WHERE    "
            sSqlQuery += "         IP_NO =?    "
            oleCmd.Parameters.AddWithValue("?", If(_IpNo, ""))
            ' A NULL release type marks an allocation as still open; released rows are excluded.
            sSqlQuery += "             AND Rmc_ReleseType Is Null "
            sSqlQuery += " AND (RMALL.RMC_RTCODE = ROOMTYPE.RT_CODE) "
            ' The row's own category code is used when set, otherwise the room type's category
            ' decides the ROOMCATEGORY match.
            sSqlQuery += " AND (NVL(RMALL.RMC_RCCODE,ROOMTYPE.RC_CODE) = ROOMCATEGORY.RC_CODE)"

            ' The occupant filter is appended after the IP_NO condition, so its parameter is added
            ' second.
            If _OccupType <> "" Then
                sSqlQuery += "     AND RMC_OCCUPBY =?"
                oleCmd.Parameters.AddWithValue("?", _OccupType)
            End If

            oleCmd.CommandText = sSqlQuery
            Using myDataReader As OleDbDataReader = oleCmd.ExecuteReader()
                resultDs.Load(myDataReader)
            End Using

            Return resultDs

        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

End Class
