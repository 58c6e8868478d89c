' Reads bed occupancy, nurse stations and patient details for a bed from an Oracle-style database
' through OleDb. Every public method builds its own AppSettings, opens a fresh connection, runs
' one query and loads the rows into a DataTable or reads a single value. Bed codes are the link
' between the methods: GetBedStatus lists inpatient and outpatient beds together, and the detail
' methods each take one bed code as a positional parameter. No state is shared between calls. On
' an exception each method logs through SaveTextToFile, and the Finally block disposes the command
' and connection.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core

Public Class CABedStatusDAL

    ''' <summary>
    ''' Returns one row per active bed. Inpatient beds come from BED and outpatient or
    ''' consulting-room beds from BEDOP, joined by UNION ALL and told apart by the Type column, 'IP'
    ''' or 'OP'. Filter is appended right after the last inpatient condition, so it must start with
    ''' a conjunction such as " AND ...". NSCode, when not empty, goes inside an IN list as written,
    ''' so it must already be SQL literals; for example "'A1','B2'" gives "and bed.NS_CODE in
    ''' ('A1','B2')".
    ''' </summary>
    Public Function GetBedStatus(Optional NSCode As String = "", Optional ByVal Filter As String = "", Optional ByVal OPFilter As String = "") As DataTable

        Dim appSettingsSession As New AppSettings
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            conn.ConnectionString = appSettingsSession.GetConnectionString()
            conn.Open()

            Command.Connection = conn

            ' The CASE folds the detailed occupancy codes into 'A' or 'O'; for example 'T' becomes
            ' 'O'. There is no ELSE, so any other code gives a null BDC_OCCUP. The (+) on rgbcolor
            ' is an outer join, so a room type with no colour row still returns its bed, with null
            ' rgn values.
            strQuery = " SELECT BED.BD_CODE, " &
                  "       BED.BDC_NO, " &
              "   CASE" &
              "  WHEN BED.BDC_OCCUP = 'M' THEN 'O'" &
              "   WHEN BED.BDC_OCCUP = 'O' THEN 'O'          " &
              "     WHEN BED.BDC_OCCUP = 'A' THEN 'A'" &
              "  WHEN BED.BDC_OCCUP = 'T' THEN 'O'" &
              "  WHEN BED.BDC_OCCUP = 'R' THEN 'O'" &
              "  WHEN BED.BDC_OCCUP = 'N' THEN 'O'" &
              "   WHEN BED.BDC_OCCUP = 'F' THEN 'O'" &
              "  WHEN BED.BDC_OCCUP = 'B' THEN 'O'" &
              "     WHEN BED.BDC_OCCUP = 'M' THEN 'O'" &
              "   WHEN BED.BDC_OCCUP = 'O' THEN 'O'" &
              "    WHEN BED.BDC_OCCUP = 'D' THEN 'O'" &
              "   End" &
              "   AS BDC_OCCUP," &
                  "       BED.NS_CODE, " &
                  "       NURSTATION.OU_CODE, " &
                  "       NVL(RTC_DESC,'')RTC_DESC, " &
                  "       BED.RT_CODE, " &
                  "       BED.BDN_OCCNO, " &
                  "       rgbcolor.rgn_value1, " &
                  "       rgbcolor.rgn_value2, " &
                  "       rgbcolor.rgn_value3, " &
                  "       NVL(NSC_DESC,'')NSC_DESC, " &
                  "       BED.BDC_VIPBED, 'IP' Type " &
                  "  FROM BED, " &
                  "       NURSTATION, " &
                  "       roomtype, " &
                  "       rgbcolor " &
                  " WHERE     BED.NS_CODE = NURSTATION.NS_CODE " &
                  "       AND BED.RT_CODE = roomtype.rt_code " &
                  "       AND roomtype.rg_code = rgbcolor.rg_code(+) " &
                  "       AND BED.BDC_STATUS = 'Y' AND  RTC_OP = 'Y'"

            strQuery = strQuery + Filter

            If NSCode <> "" Then
                strQuery = strQuery + " and bed.NS_CODE in (" + NSCode + ")"
            End If

            ' This is appended after Filter and the NSCode list and before the UNION ALL, so it
            ' restricts only the inpatient half to active nurse stations.
            strQuery = strQuery & " AND NVL(NSC_STATUS,'N') = 'Y' "

            ' UNION ALL needs both halves to keep the same 14 columns in the same order. Adding a
            ' column to one SELECT means adding a matching column or placeholder to the other.
            strQuery = strQuery & "UNION ALL "

            ' The outpatient half fills the inpatient-only columns with constants: empty station
            ' codes, zero occupancy and colour values, and 'N' for VIP. It maps BDC_OCCUPIED 'N'
            ' to 'OPA' and 'Y' to 'OPO'; any other value gives null. The consulting room's
            ' description and code go into the room type columns.
            strQuery = strQuery & "SELECT TO_CHAR (BEDOP.BD_CODE) BD_CODE, " &
                     "       BEDOP.BDC_DESC BDC_NO, " &
                      "    CASE" &
                      "  WHEN BEDOP.BDC_OCCUPIED = 'N'  THEN 'OPA'" &
                      "  WHEN BEDOP.BDC_OCCUPIED = 'Y'  THEN 'OPO'" &
                       "  END AS BDC_OCCUP," &
                     "       '' NS_CODE, " &
                     "       '' OU_CODE, " &
                     "       Consultingroommaster.CRC_DESC RTC_DESC, " &
                     "       Consultingroommaster.CRC_CODE RT_CODE, " &
                     "       0 BDN_OCCNO, " &
                     "       0 rgn_value1, " &
                     "       0 rgn_value2, " &
                     "       0 rgn_value3, " &
                     "       '' NSC_DESC, " &
                     "       'N' BDC_VIPBED, " &
                     "        'OP' Type " &
                     "  FROM BEDOP, Consultingroommaster " &
                     " WHERE   BEDOP.crc_code = Consultingroommaster.crc_code  " &
                     " And Nvl(Bedop.Bdc_Status,'N') = 'Y'"

            ' OPFilter follows the Bdc_Status condition of the outpatient half only, so it must
            ' also begin with AND.
            strQuery = strQuery & OPFilter

            Command.CommandText = strQuery
            ' The Using block closes the reader once Load has copied every row, before Finally
            ' disposes the connection.
            Using dataReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt
        Catch ex As Exception
            ' The log entry holds the class and method names, the message and the current
            ' request's RawUrl. Callers get Nothing, not an empty table, and must test for it.
            appSettingsSession.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the normal return and the Nothing return, so the connection
            ' is released on either path.
            Command.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the patients tied to one bed, using three UNION ALL branches with one bed-code
    ''' marker each.
    ''' </summary>
    Public Function GetBeddetails(ByVal bno As String) As DataTable

        Dim appSettingsSession As New AppSettings
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            conn.ConnectionString = appSettingsSession.GetConnectionString()
            conn.Open()

            Command.Connection = conn

            ' Branch one covers current room allocations in rmall with no release date. Branch two
            ' covers room blockings that are neither released nor cancelled; PATIENT is
            ' outer-joined to ipadmiss, so a blocked patient without an admission still appears.
            ' Branch three covers admissions whose IPC_STATUS is set and not '0', and marks
            ' Occuptype as 'P'. Age shows years if nonzero, otherwise months, otherwise days; for
            ' example 0 years and 3 months gives '3 Months'. The phone DECODE has no default, so a
            ' null phone gives null, and '12345' gives 'Ph. 12345'. ORDER BY 12 refers to the
            ' twelfth column, bed.bd_code.
            strQuery = "  select ipadmiss.ip_no,ptc_sex,decode(nvl(ptn_Yearage,0),0,decode(nvl(ptn_monthage,0),0, " &
                      "to_char(PTN_DAYAGE)||' Day',to_char(ptn_monthage)||' Months'),to_char(ptn_Yearage)||' Year') age, " &
                      "SCC_DESC, " &
                      "''ipnumber,PTC_PTNAME,PTC_LOADD1, PTC_LOADD2," &
                        "decode(nvl(PTC_LOPHONE,'N'),PTC_LOPHONE, 'Ph. '|| PTC_LOPHONE) PTC_LOPHONE,PTC_LOADD3,BDC_NO,bed.bd_code, " &
                        "pt_no,ipd_date,rmall.RMC_OCCUPBY Occuptype,nvl(ipadmiss.IPC_STATUS,'0') IPC_STATUS " &
                        "from ipadmiss,schememast,bed,rmall " &
                        "where ipadmiss.sc_CODE = schememast.sc_CODE(+) and  " &
                        "dmc_slno is null and ipadmiss.IPC_STATUS is null and " &
                        "rmall.BD_CODE=bed.bd_code and rmall.ip_no=ipadmiss.ip_no " &
                        "and rmall.RMD_RELESEDATE is null And bed.bd_code=? " &
                        "union all " &
                        " select ipadmiss.ip_no,PATIENT.ptc_sex,decode(nvl(PATIENT.ptn_Yearage,0),0,decode(nvl(PATIENT.ptn_monthage,0),0, " &
                        "to_char(PATIENT.PTN_DAYAGE)||' Day',to_char(PATIENT.ptn_monthage)||' Months'),to_char(PATIENT.ptn_Yearage)||' Year') age, " &
                        "SCC_DESC, " &
                        "''ipnumber,PATIENT.PTC_PTNAME PTC_PTNAME,PATIENT.PTC_LOADD1 PTC_LOADD1,PATIENT.PTC_LOADD2 PTC_LOADD2, " &
                        "decode(nvl(PATIENT.PTC_LOPHONE,'N') ,PATIENT.PTC_LOPHONE, 'Ph. '|| PATIENT.PTC_LOPHONE) PTC_LOPHONE,PATIENT.PTC_LOADD3 PTC_LOADD3,BDC_NO,bed.bd_code, " &
                        "PATIENT.pt_no pt_no,ipd_date,'' Occuptype,nvl(ipadmiss.IPC_STATUS,'0') IPC_STATUS " &
                        "from ipadmiss,schememast,bed,ROOMBLOCKING,PATIENT " &
                       " WHERE ROOMBLOCKING.PT_NO = PATIENT.PT_NO and " &
                       "PATIENT.PT_NO = ipadmiss.PT_NO(+) and " &
                       " ipadmiss.sc_CODE = schememast.sc_CODE(+) and  " &
                       "ROOMBLOCKING.BD_CODE=bed.bd_code  " &
                       "and ROOMBLOCKING.RBC_RELEASED = 'N' And NVL(ROOMBLOCKING.RBC_CANCEL,'N') = 'N' And bed.bd_code=? " &
                       "union all " &
                       "select ipadmiss.ip_no,ptc_sex,decode(nvl(ptn_Yearage,0),0,decode(nvl(ptn_monthage,0),0, " &
                       "to_char(PTN_DAYAGE)||' Day',to_char(ptn_monthage)||' Months'),to_char(ptn_Yearage)||' Year') age, " &
                       "SCC_DESC,''ipnumber,PTC_PTNAME,PTC_LOADD1, PTC_LOADD2, " &
                       "decode(nvl(PTC_LOPHONE,'N'),PTC_LOPHONE, 'Ph. '|| PTC_LOPHONE) PTC_LOPHONE,PTC_LOADD3,BDC_NO,bed.bd_code, " &
                       "pt_no,ipd_date,'P',ipadmiss.IPC_STATUS " &
                       "from ipadmiss,schememast,bed " &
                       "where ipadmiss.sc_CODE = schememast.sc_CODE(+) and  " &
                       "dmc_slno is null and nvl(ipadmiss.IPC_STATUS,'0')<>'0' and  " &
                       "ipadmiss.BD_CODE=bed.bd_code And bed.bd_code=? " &
                       "order by 12  "

            Command.CommandText = strQuery

            ' OleDb binds ? markers by position and ignores these names. The same bed code is
            ' added three times, once per branch; with fewer than three, a marker is left without
            ' a value.
            Command.Parameters.AddWithValue("bno1", bno)
            Command.Parameters.AddWithValue("bno2", bno)
            Command.Parameters.AddWithValue("bno3", bno)
            Using dataReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt
        Catch ex As Exception
            ' On failure the caller receives Nothing, not an empty table.
            appSettingsSession.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the active nurse stations, with code, description and alias, whose NSC_MHCODE matches
    ''' the argument.
    ''' </summary>
    Public Function GetFullNurseStations(ByVal mhcode As String) As DataTable

        Dim appSettingsSession As New AppSettings
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            conn.ConnectionString = appSettingsSession.GetConnectionString()
            conn.Open()

            Command.Connection = conn

            strQuery = " SELECT nurstation.NS_CODE, nurstation.NSC_DESC, nurstation.NSC_ALIAS " &
                      "  FROM nurstation " &
                      " WHERE nurstation.NSC_STATUS = 'Y' AND NSC_MHCODE = ? "

            Command.CommandText = strQuery

            ' The single ? marker takes this value by position.
            Command.Parameters.AddWithValue("mhcode", mhcode)
            Using dataReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dataReader)
            End Using

            Return dt
        Catch ex As Exception
            appSettingsSession.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the sex recorded on the newest admission linked to the bed through ipadmiss.BD_CODE,
    ''' with the same IPC_STATUS rule as the third branch of GetBeddetails.
    ''' </summary>
    Public Function Getbedgender(ByVal bdcode As String) As String

        Dim appSettingsSession As New AppSettings
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim sex As String = ""

        Try
            conn.ConnectionString = appSettingsSession.GetConnectionString()
            conn.Open()

            Command.Connection = conn

            ' ExecuteScalar reads only the first column of the first row, so ordering by ipd_date
            ' descending picks the latest admission when several match.
            strQuery = " SELECT  " &
                      "       ptc_sex " &
                      "  FROM ipadmiss,  bed " &
                      " WHERE   " &
                      "        dmc_slno IS NULL " &
                      "       AND NVL (ipadmiss.IPC_STATUS, '0') <> '0' " &
                      "       AND ipadmiss.BD_CODE = bed.bd_code " &
                      "       AND bed.bd_code = ?  " &
                      "ORDER By ipd_date desc "

            Command.CommandText = strQuery

            Command.Parameters.AddWithValue("bdcode", bdcode)
            sex = CStr(Command.ExecuteScalar())

            Return sex

        Catch ex As Exception
            appSettingsSession.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' sex is still "" if the error happened before the scalar was assigned, so callers see
            ' an empty string instead of Nothing.
            Return sex
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns observation patients on an occupied outpatient bed. The visit must name the bed in
    ''' VSC_BDCODE, carry VSC_OBSERVATION 'Y', and the bed must have BDC_OCCUPIED 'Y'. Age follows
    ''' the same years, then months, then days rule as GetBeddetails, written as a CASE here.
    ''' </summary>
    Public Function GetBeddetailsHome(ByVal bno As String) As DataTable

        Dim appSettingsSession As New AppSettings
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            conn.ConnectionString = appSettingsSession.GetConnectionString()
            conn.Open()
            Command.Connection = conn

            strQuery = "SELECT visitdetl.PT_NO, PTC_PTNAME, patient.ptc_sex,bedop.BDC_DESC,bedop.BDD_EDDATE, " &
       "CASE " &
       "WHEN NVL(patient.ptn_Yearage, 0) = 0 THEN " &
       "    CASE " &
       "        WHEN NVL(patient.ptn_monthage, 0) = 0 THEN TO_CHAR(patient.PTN_DAYAGE) || ' Day' " &
       "        ELSE TO_CHAR(patient.ptn_monthage) || ' Months' " &
       "    END " &
       "ELSE TO_CHAR(patient.ptn_Yearage) || ' Year' " &
       "END AS age, " &
       "BDC_DESC " &
       "FROM visitdetl, bedop, patient " &
       "WHERE visitdetl.pt_no = patient.pt_no " &
       "AND visitdetl.VSC_BDCODE = bedop.bd_code " &
       "AND NVL(visitdetl.VSC_OBSERVATION,'N') = 'Y' " &
       "AND bedop.BDC_OCCUPIED = 'Y' " &
       "AND bedop.bd_code = ?"

            Command.CommandText = strQuery

            Command.Parameters.AddWithValue("bno", bno)
            Using dataReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingsSession.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As with the other table methods, a failure yields Nothing after logging.
            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try

    End Function

End Class
