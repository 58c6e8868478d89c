' Data-access routines for inpatient admissions: they set the two credit-block flags and write an
' audit row, read admission and room-booking details, add and update room waitlist entries, and
' list active room types. Each method opens its own OleDb connection from
' AppSettings.GetConnectionString, runs Oracle-style SQL with positional ? parameters, and
' disposes the command and connection in Finally, so no connection or state is shared between
' calls. When an exception is caught, the method logs it through AppSettings.SaveTextToFile and
' returns Nothing, False or 0 instead of throwing. The session values read by saveIpCreditBlock
' and the error logging in every method go through HttpContext.Current, so these methods expect to
' run inside an ASP.NET request. The waitlist methods work on IPRMWAITLIST rows keyed by IP_NO
' plus IP_SLNO.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System
Imports System.Web
Imports System.Reflection

Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Writes both credit-block flags for one admission and an APPLOG audit row in a single
    ''' transaction. It returns True only after Commit. If either statement throws, it returns False
    ''' and Commit is never reached.
    ''' </summary>
    Public Function saveIpCreditBlock(ByVal _ListIpCreditBlock As IpAdmissionDTO) As Boolean
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim trans As OleDbTransaction
        Dim sSql As String = ""
        Dim result As Integer = 0
        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The transaction must be attached to the command before any ExecuteNonQuery, because
            ' OleDb refuses to run a command on a connection with a pending transaction unless the
            ' command carries that transaction.
            trans = cn.BeginTransaction
            cmd.Transaction = trans

            sSql = "   UPDATE IPADMISS SET IPC_BLOCKIPCREDITBL = ?," + _
                    "IPC_BLOCKIPCREDITPH = ?" & _
                    " WHERE IP_NO = ?"

            cmd.CommandText = sSql
            ' OleDb binds ? placeholders by position, not by name. These three AddWithValue calls
            ' must stay in the same order as BL, PH and IP_NO in the SQL. A Nothing value is sent
            ' as an empty string.
            cmd.Parameters.AddWithValue("?", If(_ListIpCreditBlock.IPC_BLOCKIPCREDITBL, ""))
            cmd.Parameters.AddWithValue("?", If(_ListIpCreditBlock.IPC_BLOCKIPCREDITPH, ""))
            cmd.Parameters.AddWithValue("?", If(_ListIpCreditBlock.ipNo, ""))
            ' The row count is not checked, so the audit insert below runs even when no admission
            ' has this IP_NO.
            result = cmd.ExecuteNonQuery

            ' The audit row fixes APC_MODULE to 'IP', both dates to SYSDATE and APC_TYPE to 'IP
            ' CREDIT BLOCK', and sets APC_ACTION and APC_REASON to empty strings. The six
            ' placeholders are, in order: doc number, after-text, patient, user, creating user and
            ' hospital code.
            sSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO ,  "
            sSql = sSql + "US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE ) VALUES ( 'IP' , SYSDATE , ? , "
            sSql = sSql + " SYSDATE ,'IP CREDIT BLOCK' , "

            sSql = sSql + " 'BLOCKIPCREDITPH BLOCKIPCREDITBL'  ,'', ? , ? , "

            sSql = sSql + " ? , '' , ? ,"
            sSql = sSql + " ? )  "

            cmd.CommandText = sSql
            ' Parameters from the UPDATE must be cleared first; otherwise their three values would
            ' bind to the first three placeholders of the INSERT.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(_ListIpCreditBlock.ipNo, ""))
            ' The after-text records the new flag values. For example, BL = "Y" and PH = "N" gives
            ' "IPC_BLOCKIPCREDITBL Y AND IPC_BLOCKIPCREDITPH N". VB string concatenation turns a
            ' Nothing flag into an empty segment.
            cmd.Parameters.AddWithValue("?", "IPC_BLOCKIPCREDITBL " & _ListIpCreditBlock.IPC_BLOCKIPCREDITBL & _
                            " AND IPC_BLOCKIPCREDITPH " & _ListIpCreditBlock.IPC_BLOCKIPCREDITPH)
            cmd.Parameters.AddWithValue("?", If(_ListIpCreditBlock.PatientNo, ""))
            ' The same session user code fills both US_CODE and CREATED_US_CODE. A missing session
            ' key gives Nothing from CStr, which is sent as an empty string.
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("USERCODE")), ""))
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("USERCODE")), ""))
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HOCODE")), ""))
            cmd.ExecuteNonQuery()

            ' Commit runs only after both statements succeed. The explicit Close is repeated by
            ' Dispose in Finally.
            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' The log line names the class, method, exception message and request RawUrl. Reading
            ' RawUrl needs a current HTTP request.
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                        " : " & MethodBase.GetCurrentMethod.Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one admission by IP_NO within hospital code IPC_MHCODE. It returns patient,
    ''' address, doctor, salutation, nursing station, bed, room type and both credit-block flags.
    ''' </summary>
    Public Function IPCreditBlockPatientSearch(ByVal ipno As String, ByVal HoCode As String) As DataTable
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim Table As DataTable = New DataTable()

        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            sSql = "    select IPADMISS.PT_NO,PTC_PTNAME,IPADMISS.SA_CODE, ptc_loadd1,ptc_loadd2,ptc_loadd3,ptc_loadd4,"
            sSql = sSql + " DOCTOR.DOC_NAME, SALUTATION.SAC_ALIAS, IPADMISS.IPD_DATE,NURSTATION.NSC_DESC Nurstation, " + _
                            "BED.BDC_NO,ROOMTYPE.RTC_DESC,IPC_BLOCKIPCREDITBL,IPC_BLOCKIPCREDITPH "
            sSql = sSql + " from ipadmiss, doctor, salutation,NURSTATION,BED,Roomtype "
            sSql = sSql + " where  ipadmiss.IP_NO = ?"
            sSql = sSql + " and IPADMISS.IPC_MHCODE = ? "
            ' The Oracle (+) outer joins keep the admission row when its doctor, salutation, bed
            ' or room type is missing, and return NULL in those columns. NURSTATION is reached
            ' through BED, so it is NULL whenever the bed is.
            sSql = sSql + " and IPADMISS.DO_CODE = DOCTOR.DO_CODE(+)  "
            sSql = sSql + " and IPADMISS.SA_CODE = SALUTATION.SA_CODE(+)"
            sSql = sSql + "  AND IPADMISS.BD_CODE = BED.BD_CODE(+)"
            sSql = sSql + "  AND BED.NS_CODE = NURSTATION.NS_CODE(+) AND IPADMISS.IPC_RTCODE = ROOMTYPE.RT_CODE(+) "

            cmd.CommandText = sSql
            ' Positional binding puts IP_NO first and the hospital code second, matching the order
            ' of the two ? in the WHERE clause.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                Table.Load(reader)
            End Using
            ' An unmatched IP_NO yields an empty table, not Nothing. Nothing comes only from the
            ' catch path.
            Return Table
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                    " : " & MethodBase.GetCurrentMethod.Name & _
                                    " , Exception: " & ex.Message & _
                                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                    MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads an admission's patient name, address, status, doctor and salutation by IP_NO alone,
    ''' with no hospital-code filter.
    ''' </summary>
    Public Function IPBookingGetPatientDetails(ByVal ipno As String) As DataTable
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim Table As DataTable = New DataTable()

        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            sSql = " SELECT IPADMISS.sa_code, "
            sSql = sSql + "       ptc_ptname, "
            sSql = sSql + "       ipd_date, "
            sSql = sSql + "       ptc_loadd1, "
            sSql = sSql + "       ptc_loadd2, "
            sSql = sSql + "       ptc_loadd3, "
            sSql = sSql + "       ptc_loadd4, "
            sSql = sSql + "       IPADMISS.do_code, "
            sSql = sSql + "       IPADMISS.IPC_STATUS, "
            sSql = sSql + "       SALUTATION.SAC_ALIAS, "
            sSql = sSql + "       DOCTOR.DOC_NAME "
            sSql = sSql + "  FROM ipadmiss, SALUTATION,doctor "
            ' Unlike IPCreditBlockPatientSearch, these are inner joins. An admission whose SA_CODE
            ' or DO_CODE has no matching SALUTATION or DOCTOR row therefore returns no rows at
            ' all.
            sSql = sSql + " WHERE ip_no = ? AND SALUTATION.SA_CODE = IPADMISS.SA_CODE and IPADMISS.SA_CODE=SALUTATION.SA_CODE and IPADMISS.DO_CODE=DOCTOR.DO_CODE"

            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(ipno, ""))

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                Table.Load(reader)
            End Using

            Return Table
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                        " : " & MethodBase.GetCurrentMethod.Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one waitlist entry, identified by IP_NO and IP_SLNO within hospital code MH_CODE,
    ''' joined to its admission, doctor, salutation and room type.
    ''' </summary>
    Public Function IPBookingPatientSearch(ByVal ipno As String, ByVal slNo As String, ByVal HoCode As String) As DataTable
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim Table As DataTable = New DataTable()

        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' to_char turns IPD_BOOKED into 12-hour text with an AM/PM marker and IPD_BOOKEDFOR
            ' into day-only text, so both columns come back as strings rather than dates.
            sSql = "  select IPADMISS.PT_NO,PTC_PTNAME,IPADMISS.SA_CODE, to_char(IPRMWAITLIST.IPD_BOOKED,'dd/MM/yyyy hh:mi:ss AM')IPD_BOOKED,IPRMWAITLIST.DO_CODE,  "
            sSql = sSql + "       ptc_loadd1, "
            sSql = sSql + "       ptc_loadd2, "
            sSql = sSql + "       ptc_loadd3, "
            sSql = sSql + "       ptc_loadd4, "
            sSql = sSql + "IPRMWAITLIST.IP_NO,IPRMWAITLIST.IP_SLNO,RTC_DESC,IPRMWAITLIST.IPC_STATUS,IPRMWAITLIST.US_CODE,DOCTOR.DOC_NAME,SALUTATION.SAC_ALIAS,"
            sSql = sSql + "IPADMISS.IPD_DATE, to_char(IPRMWAITLIST.IPD_BOOKEDFOR,'dd/MM/yyyy') IPD_BOOKEDFOR, IPRMWAITLIST.IPC_OCCUPBY,  IPRMWAITLIST.IPC_PRIORITY "
            sSql = sSql + "from IPRMWAITLIST,ipadmiss,doctor,salutation,Roomtype "
            sSql = sSql + "where IPRMWAITLIST.IP_NO=ipadmiss.ip_no  "
            sSql = sSql + "and IPRMWAITLIST.MH_CODE = ? "
            sSql = sSql + "and IPRMWAITLIST.IP_NO = ?  AND IP_SLNO= ? "
            sSql = sSql + "and DOCTOR.DO_CODE=IPRMWAITLIST.DO_CODE  "
            sSql = sSql + "and IPADMISS.SA_CODE=SALUTATION.SA_CODE "
            ' Only the room type is an outer join. A waitlist row whose DO_CODE has no DOCTOR row,
            ' or whose admission has no salutation, is dropped.
            sSql = sSql + " And IPRMWAITLIST.Rt_Code = Roomtype.Rt_Code(+) "
            ' The qualified column sorts by the stored booking date, not by the formatted text of
            ' the alias.
            sSql = sSql + " order by IPRMWAITLIST.IPD_BOOKED "


            cmd.CommandText = sSql
            ' Bind order is hospital code, IP_NO, serial number. This matches the ? order in the
            ' WHERE clause, which differs from the method's parameter order.
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.Parameters.AddWithValue("?", If(slNo, ""))

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                Table.Load(reader)
            End Using

            Return Table

        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                    " : " & MethodBase.GetCurrentMethod.Name & _
                                    " , Exception: " & ex.Message & _
                                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                    MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest IP_SLNO on the waitlist for an admission. When Mode is "Check", only
    ''' rows with IPC_STATUS 'B' count. For example, serials 1 and 2 at 'B' and serial 3 at another
    ''' status give 2 in Check mode and 3 otherwise.
    ''' </summary>
    Public Function IPRoomBookingWaitList(ByVal ipno As String, ByVal Mode As String) As Integer
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim Output As Integer = 0
        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = "select max ( IPRMWAITLIST.IP_SLNO ) from IPRMWAITLIST where ip_no = ? "
            If Mode = "Check" Then
                sSql = sSql + "and IPRMWAITLIST.IPC_STATUS ='B'"
            End If
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            ' When no row matches, MAX yields NULL, ExecuteScalar returns DBNull and CInt throws.
            ' The catch path then logs it and returns 0, so a 0 result means either no entries or
            ' a failure.
            Output = CInt(cmd.ExecuteScalar)
            Return Output
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                        " : " & MethodBase.GetCurrentMethod.Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns IPC_OCCUPBY from a waitlist row of the admission. In Check mode only booked ('B')
    ''' rows with IPC_OCCUPBY 'P' qualify, so any non-Nothing result in that mode is "P".
    ''' </summary>
    Public Function IPRoomBookingCheck(ByVal ipno As String, ByVal Mode As String) As String
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim Output As String = ""
        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = "select IPC_OCCUPBY from IPRMWAITLIST where ip_no = ? "
            If Mode = "Check" Then
                sSql = sSql + "and IPRMWAITLIST.IPC_STATUS ='B' and IPC_OCCUPBY='P'"
            End If
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            ' ExecuteScalar reads the first column of the first row. With several matching rows
            ' and no ORDER BY, the database decides which row comes back. No matching row gives
            ' Nothing.
            Output = CStr(cmd.ExecuteScalar)
            Return Output
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                        " : " & MethodBase.GetCurrentMethod.Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one IPRMWAITLIST row outside any transaction and reports whether a row was written.
    ''' </summary>
    Public Function SaveIPRoomBooking(ByVal BookedDate As Date, ByVal DoCode As String, _
                                      ByVal IpNo As String, ByVal IpSlNo As Integer, ByVal IpcStatus As String, _
                                      ByVal usCode As String, ByVal HoCode As String, ByVal Bookingdate As Date, _
                                      ByVal Rtcode As String, ByVal Occupied As String, ByVal Priority As String) As Boolean

        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim result As Boolean
        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = " INSERT INTO ""IPRMWAITLIST"" (""IPD_BOOKED"", "
            sSql = sSql + "                            ""DO_CODE"", "
            sSql = sSql + "                            ""IP_NO"", "
            sSql = sSql + "                            ""IP_SLNO"", "
            sSql = sSql + "                            ""IPC_STATUS"", "
            sSql = sSql + "                            ""US_CODE"", "
            sSql = sSql + "                            ""MH_CODE"", "
            sSql = sSql + "                            ""IPD_BOOKEDFOR"","
            sSql = sSql + "                            ""RT_CODE"","
            sSql = sSql + "                            ""IPC_OCCUPBY"","
            sSql = sSql + "                            ""IPC_PRIORITY"""
            sSql = sSql + ") "
            ' The booked time is sent as text and parsed back by to_date. Invariant culture keeps
            ' the AM/PM designator in the form the AM mask accepts; for example, 14:05:09 becomes
            ' "02:05:09 PM".
            sSql = sSql + "     VALUES (to_date('" & BookedDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
            sSql = sSql + "             ?, "
            sSql = sSql + "             ?, "
            ' IpSlNo is written into the SQL text rather than bound, so it has no place in the
            ' parameter list below.
            sSql = sSql + "             '" & IpSlNo & "', "
            sSql = sSql + "             ?, "
            sSql = sSql + "             ?, "
            sSql = sSql + "             ?, "
            ' Only the day of Bookingdate is kept; any time part is dropped before to_date.
            sSql = sSql + "             to_date('" & Bookingdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
            sSql = sSql + "             ?, "
            sSql = sSql + "             ?, "
            sSql = sSql + "             ? "
            sSql = sSql + "             ) "


            cmd.CommandText = sSql
            ' These eight values fill the remaining ? in column order: DO_CODE, IP_NO, IPC_STATUS,
            ' US_CODE, MH_CODE, RT_CODE, IPC_OCCUPBY, IPC_PRIORITY. Reordering either list shifts
            ' values into the wrong columns.
            cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            cmd.Parameters.AddWithValue("?", If(IpNo, ""))
            cmd.Parameters.AddWithValue("?", If(IpcStatus, ""))
            cmd.Parameters.AddWithValue("?", If(usCode, ""))
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            cmd.Parameters.AddWithValue("?", If(Rtcode, ""))
            cmd.Parameters.AddWithValue("?", If(Occupied, ""))
            cmd.Parameters.AddWithValue("?", If(Priority, ""))
            ' The affected-row count converts to Boolean, so 1 gives True and 0 gives False.
            result = cmd.ExecuteNonQuery


            Return result

        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                        " : " & MethodBase.GetCurrentMethod.Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists waitlist entries for a hospital code whose IPD_BOOKED falls in a date range, with an
    ''' optional extra condition. It returns a DataTable typed as Object, or Nothing on failure.
    ''' </summary>
    Public Function IPSearchRoomBooking(ByVal HoCode As String, ByVal frmDate As DateTime, _
                                        ByVal toDate As DateTime, Optional ByVal sFilterConditions As String = "") As Object
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim sSql As String = ""
        Dim Table As DataTable = New DataTable()

        Try
            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            sSql = "  select IPADMISS.PT_NO,PTC_PTNAME,IPADMISS.SA_CODE, to_char(IPRMWAITLIST.IPD_BOOKED,'dd/MM/yyyy hh:mi:ss AM')IPD_BOOKED,IPRMWAITLIST.DO_CODE,  "
            sSql = sSql + "IPRMWAITLIST.IP_NO,IPRMWAITLIST.IP_SLNO,ROOMTYPE.RT_CODE,RTC_DESC,IPRMWAITLIST.IPC_STATUS,IPRMWAITLIST.US_CODE,DOCTOR.DOC_NAME,SALUTATION.SAC_ALIAS,"
            sSql = sSql + "IPADMISS.IPD_DATE, to_char(IPRMWAITLIST.IPD_BOOKEDFOR,'dd/MM/yyyy') IPD_BOOKEDFOR, IPRMWAITLIST.IPC_OCCUPBY,  IPRMWAITLIST.IPC_PRIORITY, "
            ' Count1 is the number of RMALL rows for the same admission that have no release type
            ' and the same occupancy value as the waitlist entry.
            sSql = sSql + "(Select Count(*) From Rmall Where Ip_No = Ipadmiss.Ip_No And Rmc_Relesetype Is Null And Rmc_Occupby = Iprmwaitlist.Ipc_Occupby) Count1 "
            sSql = sSql + "from IPRMWAITLIST,ipadmiss,doctor,salutation,Roomtype "
            sSql = sSql + "where IPRMWAITLIST.IP_NO=ipadmiss.ip_no   "
            sSql = sSql + "and IPRMWAITLIST.MH_CODE = ? "
            sSql = sSql + "and DOCTOR.DO_CODE=IPRMWAITLIST.DO_CODE  "
            sSql = sSql + "and IPADMISS.SA_CODE=SALUTATION.SA_CODE "
            sSql = sSql + " And IPRMWAITLIST.Rt_Code = Roomtype.Rt_Code(+) "
            ' Only the date parts of the two arguments are used. The range runs from midnight of
            ' frmDate to 23:59:59 of toDate, so equal from and to dates cover that whole day. Both
            ' dates are inlined as text, leaving the hospital code as the only bound parameter.
            sSql = sSql + " AND  IPRMWAITLIST.IPD_BOOKED between TO_DATE ('" + frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy')   "
            sSql = sSql + " AND  TO_DATE ('" + toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            ' sFilterConditions is appended verbatim after AND. It must be a complete SQL
            ' condition over the query's table names and contain no ? of its own, since only one
            ' parameter is bound. Passing Nothing makes .Length throw, and the method returns
            ' Nothing.
            If sFilterConditions.Length > 0 Then
                sSql += "AND "
                sSql += sFilterConditions
            End If
            sSql = sSql + " order by IPRMWAITLIST.IPD_BOOKED"

            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                Table.Load(reader)
            End Using

            Return Table

        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                    " : " & MethodBase.GetCurrentMethod.Name & _
                                    " , Exception: " & ex.Message & _
                                    " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                    MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets IPC_STATUS on each listed waitlist entry, keyed by IP_NO and IP_SLNO, inside one
    ''' transaction. Commit runs only after every update; on an exception, Commit is skipped and
    ''' False is returned. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function IPRoomBookingUpdate(ByVal _ListRoomBook As List(Of Core.RoomBlockDto)) As Boolean
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim trans As OleDbTransaction
        Dim sSql As String = ""
        Dim result As Integer = 0
        Try

            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            cmd.Transaction = trans


            For Each item As RoomBlockDto In _ListRoomBook
                Dim obj As RoomBlockDto = item
                sSql = "   UPDATE ""IPRMWAITLIST"" " + _
                                     "SET ""IPC_STATUS"" = ? " + _
                                    "WHERE ""IP_NO"" = ? " + _
                                    "AND ""IP_SLNO"" = ?"

                cmd.CommandText = sSql
                ' The command is reused across iterations, so the previous item's parameters must
                ' be cleared before the next three are bound.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(obj.BookingStatus, ""))
                cmd.Parameters.AddWithValue("?", If(obj.PatIpno, ""))
                cmd.Parameters.AddWithValue("?", If(obj.IpSlNo, ""))
                ' An item with no matching entry updates zero rows and does not stop the loop.
                result = cmd.ExecuteNonQuery
            Next

            trans.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                        " : " & MethodBase.GetCurrentMethod.Name & _
                        " , Exception: " & ex.Message & _
                        " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                        MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns active room types (RTC_STATUS 'Y') for a hospital code whose alias contains the
    ''' search text, ordered by description.
    ''' </summary>
    Public Function RMBlockGetBedDetails(ByVal mhcode As String, Optional ByVal searchval As String = "") As DataTable
        Dim m_AppSettings As New AppSettings()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim Table As DataTable = New DataTable()
        Dim sSql As String = ""
        Try

            cn.ConnectionString = m_AppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            sSql = "SELECT  ROOMTYPE.RT_CODE ,ROOMTYPE.RTC_DESC ,ROOMTYPE.RTC_ALIAS ,ROOMTYPE.RMC_COMMONOCCUPTYPE ,ROOMTYPE.RC_CODE   FROM ROOMTYPE WHERE ( ROOMTYPE.RTC_STATUS = 'Y' ) " _
                 & " AND ROOMTYPE.RTC_MHCODE = ? "
            sSql = sSql + "and ROOMTYPE.RTC_ALIAS like ? "
            sSql = sSql + "ORDER BY ROOMTYPE.RTC_DESC   ASC"

            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The search text is upper-cased and wrapped in %, so "dlx" becomes "%DLX%". The
            ' default empty string gives "%%", which matches every non-NULL alias. Passing Nothing
            ' makes ToUpper throw, and the method returns Nothing.
            cmd.Parameters.AddWithValue("?", "%" & searchval.ToUpper & "%")

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                Table.Load(reader)
            End Using
            ' Dispose in Finally follows this Close, and the Using block has already closed the
            ' reader.
            cn.Close()
            Return Table
        Catch ex As Exception
            m_AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & _
                         " : " & MethodBase.GetCurrentMethod.Name & _
                         " , Exception: " & ex.Message & _
                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                         MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
