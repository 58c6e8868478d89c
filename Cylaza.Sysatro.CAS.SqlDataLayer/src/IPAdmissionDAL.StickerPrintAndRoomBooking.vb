' Reads inpatient sticker data, ward, room, doctor and admission-reason lookups, open-admission
' counts and room bookings from an Oracle database through OLE DB. Each method builds its SQL text
' and binds values positionally to ? placeholders, so the order of the AddWithValue calls must
' match the order of the marks in the text. Each method opens its own connection from AppSettings,
' loads a DataTable or a single value, and disposes the command and connection in Finally, so no
' state is shared between calls. On failure every method logs through SaveTextToFile.
' IPStickerPrint, IPAdmissionStickerPrint, GetPatientCount and checkRoomBooking then rethrow a
' wrapped exception, while the other readers return Nothing.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpContext

Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns a patient's admissions at one site whose IPC_STATUS is null, with formatted dates,
    ''' an age text, and ward, bed, doctor and department names for the sticker. With IPNo left
    ''' empty, every such admission comes back. With an IPNo, only that admission is returned.
    ''' </summary>
    Public Function IPStickerPrint(ByVal ptno As String, ByVal mhcode As String, Optional ByVal IPNo As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            strSql += "SELECT PATIENT.PT_NO, "
            strSql += "  PATIENT.PTC_PTNAME, "
            strSql += " PATIENT.PTC_MRDSERNO, "
            strSql += "  TO_CHAR(PATIENT.PTD_DATE,'dd/MM/yyyy') PTD_DATE, "
            strSql += "  PATIENT.PTC_LOADD1, "
            strSql += "  PATIENT.PTC_LOADD2, "
            strSql += "  PATIENT.PTC_LOADD3, "
            strSql += "  PATIENT.PTC_LOPIN, "
            strSql += "  PATIENT.PTC_MOBILE, "
            strSql += "  PATIENT.PTC_LOPHONE, "
            ' Age shows only the largest nonzero unit: years if ptN_YEARAGE is nonzero, else
            ' months, else days, else a single space. A patient with 0 years, 5 months and 12 days
            ' gets "5M". NVL turns null parts into 0 before they are tested.
            strSql += "  (DECODE ( NVL (PATIENT.ptN_YEARAGE, 0),0, DECODE ( NVL (PATIENT.ptN_MONTHAGE, 0),0, DECODE (NVL (PATIENT.ptN_DAYAGE, 0),0, ' ', TO_CHAR (PATIENT.ptN_DAYAGE) "
            strSql += "  || 'D'), TO_CHAR (PATIENT.ptN_MONTHAGE) "
            strSql += "  || 'M'), TO_CHAR (PATIENT.ptN_YEARAGE) "
            strSql += "  || 'Y')) Age, "
            ' DECODE has no default here, so a sex code other than M, F, T or O, including null,
            ' comes back as null.
            strSql += "  DECODE (PATIENT.ptc_sex, 'M', 'MALE', 'F', 'FEMALE','T','TRANSGENDER','O','OTHER') ptc_sex, "
            strSql += "  ipadmiss.BD_CODE, "
            strSql += "  TO_CHAR(ipadmiss.IPD_DATE,'dd/MM/yyyy hh:mi:ss AM') IPD_DATETIME, "
            strSql += "  TO_CHAR(ipadmiss.IPD_DATE,'dd/MM/yyyy') IPD_DATE, "
            strSql += "  bed.BDC_NO, "
            strSql += "  nurstation.NSC_DESC, "
            strSql += "  salutation.SAC_ALIAS, "
            strSql += "  patient.SA_CODE, "
            strSql += "  region.RGC_DESC, "
            strSql += "  district.DT_DESC,ipadmiss.IP_NO,DOCTOR.DOC_NAME,DEPARTMENT.DPC_DESC,patient.PTC_MRDSERNO, "
            strSql += "  FIRSTNAME,MIDDLENAME,LASTNAME,nurstation.NSC_ALIAS,patient.PTC_IPNUMBER "
            strSql += " FROM patient, "
            strSql += "  doctor, "
            strSql += "  ipadmiss, "
            strSql += "  bed, "
            strSql += "  nurstation, "
            strSql += "  salutation, "
            strSql += "  region, "
            strSql += "  district,SPECIALITY,DEPARTMENT "
            strSql += "WHERE ipadmiss.DO_CODE   =DOCTOR.DO_CODE "
            ' Placeholders bind by position, so parameters are added in the order their marks
            ' appear: patient number, then the optional admission number, then the site code.
            ' Moving a clause without moving its AddWithValue shifts every later value.
            strSql += "AND PATIENT.PT_NO        =? "
            ' A Nothing patient number is bound as an empty string, which Oracle treats as null,
            ' so no row matches and an empty table is returned.
            dbcommand.Parameters.AddWithValue("@ptno", If(ptno, ""))
            ' The clause and its parameter are added or skipped together, which keeps the
            ' positional order intact when IPNo is omitted.
            If IPNo <> "" Then
                strSql += "AND IPADMISS.IP_NO        =? "
                dbcommand.Parameters.AddWithValue("@ipno", IPNo)
            End If
            strSql += "AND bed.BD_CODE          =ipadmiss.BD_CODE "
            strSql += "AND ipadmiss.PT_NO       =patient.PT_NO "
            strSql += "AND bed.NS_CODE          =nurstation.NS_CODE "
            ' The (+) marks make salutation, district and region outer joins, so a missing code
            ' still returns the row with those columns null. Doctor, speciality, department, bed
            ' and nurse station are inner joins, so an admission missing any of them drops out.
            strSql += "AND patient.SA_CODE      =salutation.SA_CODE(+) "
            strSql += "AND district.DT_CODE(+)  =ipadmiss.DT_CODE "
            strSql += "AND region.RG_CODE(+)    =ipadmiss.RG_CODE "
            strSql += "AND DOCTOR.SP_CODE    =SPECIALITY.SP_CODE "
            strSql += "AND SPECIALITY.DP_CODE    =DEPARTMENT.DP_CODE AND ipadmiss.IPC_MHCODE=? "
            dbcommand.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            strSql += "AND ipadmiss.IPC_STATUS IS NULL"

            dbcommand.CommandText = strSql
            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            ' Finally runs after both the Return in Try and the Throw in Catch, so the command and
            ' connection are disposed on every path.
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per visit of the patient, with upper-cased address lines and the department
    ''' of the visit doctor, for the admission sticker. The query has no ORDER BY, so rows come back
    ''' in no set order.
    ''' </summary>
    Public Function IPAdmissionStickerPrint(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            strSql = " SELECT PATIENT.PT_NO, "
            strSql += "       PATIENT.PTC_PTNAME,to_char(PATIENT.PTD_DATE,'dd/MM/yyyy') PTD_DATE, "
            strSql += "       UPPER(PATIENT.PTC_LOADD1) PTC_LOADD1, "
            strSql += "       UPPER(PATIENT.PTC_LOADD2) PTC_LOADD2, "
            strSql += "       UPPER(PATIENT.PTC_LOADD3) PTC_LOADD3, PATIENT.PTC_LOPIN,PATIENT.PTC_MOBILE,PATIENT.PTC_LOPHONE, "
            ' Here each age unit ends with a slash and a sex letter is appended, so 34 years with
            ' sex 'M' gives "34Y/M". Any sex other than 'M', null included, gives 'F'. With every
            ' age part zero, the text is a space followed by the letter.
            strSql += "        (DECODE ( "
            strSql += "             NVL (PATIENT.ptN_YEARAGE, 0), "
            strSql += "             0, DECODE ( "
            strSql += "                   NVL (PATIENT.ptN_MONTHAGE, 0), "
            strSql += "                   0, DECODE (NVL (PATIENT.ptN_DAYAGE, 0), "
            strSql += "                              0, ' ', "
            strSql += "                              TO_CHAR (PATIENT.ptN_DAYAGE) || 'D/'), "
            strSql += "                   TO_CHAR (PATIENT.ptN_MONTHAGE) || 'M/'), "
            strSql += "             TO_CHAR (PATIENT.ptN_YEARAGE) || 'Y/') "
            strSql += "          || DECODE (PATIENT.ptc_sex, 'M', 'M', 'F')) "
            strSql += "            Age, "
            strSql += "       DEPARTMENT.DP_CODE, "
            strSql += "       DEPARTMENT.DPC_DESC, "
            strSql += "       DEPARTMENT.DPC_ALIAS,DEPARTMENT.DPC_DPTYPE, "
            strSql += "       VISITDETL.VSD_DATE "
            ' PATIENT has no join condition to the other tables. Both PATIENT and VISITDETL are
            ' limited to the same patient number, so the result is that one patient row repeated
            ' for each of the patient's visits.
            strSql += "  FROM patient, department, doctor,visitdetl,SPECIALITY "
            strSql += "  where VISITDETL.DO_CODE=DOCTOR.DO_CODE "
            strSql += "  and DOCTOR.SP_CODE = SPECIALITY.SP_CODE  "
            strSql += "  and   SPECIALITY.DP_CODE   = DEPARTMENT.DP_CODE "
            strSql += "  and VISITDETL.PT_NO=? "
            dbcommand.Parameters.AddWithValue("@visitptno", If(ptno, ""))
            ' The same patient number fills both placeholders, so it is added twice in order.
            ' Dropping either call leaves a placeholder unbound.
            strSql += " and PATIENT.PT_NO=? "
            dbcommand.Parameters.AddWithValue("@ptno", If(ptno, ""))

            dbcommand.CommandText = strSql
            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active nurse stations whose description contains sWord, ignoring case, sorted by
    ''' description. Only when frompage is "NS" is the list also limited to the given user and unit
    ''' codes. Any other value, including the empty default, ignores usCode and oucode.
    ''' </summary>
    Public Function GetNursingStations(Optional ByVal usCode As String = "", Optional ByVal oucode As String = "", Optional ByVal frompage As String = "", Optional ByVal sWord As String = "") As DataTable

        Dim dt As New DataTable
        Dim appSett As New AppSettings()

        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""

        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            If frompage = "NS" Then
                strSql = " SELECT NURSTATION.NS_CODE,NURSTATION.NSC_DESC,NURSTATION.OU_CODE FROM NURSTATION"
                strSql += " WHERE NSC_STATUS='Y' AND NURSTATION.US_CODE=? AND NURSTATION.OU_CODE=? "
                dbcommand.Parameters.AddWithValue("@uscode", If(usCode, ""))
                dbcommand.Parameters.AddWithValue("@oucode", If(oucode, ""))
                ' The search word is written into the SQL text rather than bound. Doubling each
                ' single quote keeps it inside the literal, so "a'b" is searched as A''B. An empty
                ' word gives '%%', which matches every non-null description. A Nothing sWord
                ' throws on Trim, is caught, and the method returns Nothing.
                strSql += " AND UPPER(NSC_DESC) like '%" + sWord.Trim.ToUpper.Replace("'", "''") + "%' "
                strSql += " ORDER BY NURSTATION.NSC_DESC ASC"
            Else
                strSql = " SELECT NURSTATION.NS_CODE,NURSTATION.NSC_DESC,NURSTATION.OU_CODE FROM NURSTATION"
                strSql += " WHERE NSC_STATUS='Y' "
                ' This branch binds no parameters, so the command runs with an empty parameter
                ' collection.
                strSql += " AND UPPER(NSC_DESC) like '%" + sWord.Trim.ToUpper.Replace("'", "''") + "%' "
                strSql += " ORDER BY NURSTATION.NSC_DESC ASC"

            End If
            dbcommand.CommandText = strSql
            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            GetNursingStations = dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the sticker readers, a failure here yields Nothing, so callers must check for
            ' it before using the table.
            GetNursingStations = Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active room types for one site, sorted by description. On failure it logs and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetRoomType(ByVal mhCOde As String) As DataTable
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            strSql = " SELECT  ROOMTYPE.RT_CODE ,ROOMTYPE.RTC_DESC ,ROOMTYPE.RTC_ALIAS ,ROOMTYPE.RMC_COMMONOCCUPTYPE ,ROOMTYPE.RC_CODE  " & _
              " FROM ROOMTYPE WHERE ( ROOMTYPE.RTC_STATUS = 'Y' )  AND ROOMTYPE.RTC_MHCODE =? ORDER BY ROOMTYPE.RTC_DESC   ASC "
            dbcommand.Parameters.AddWithValue("@mhcode", If(mhCOde, ""))
            dbcommand.CommandText = strSql
            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' A doctor is listed for a site only when active both in DOCTOR and in the DOCTOR_MULTI row
    ''' for that site. Rows sort by DOC_ORDER and then by name, and in ascending order Oracle places
    ''' null DOC_ORDER values last.
    ''' </summary>
    Public Function GetDoctorList(ByVal HoCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbcommand As New OleDbCommand
        Dim dbCon As New OleDbConnection
        dt = New DataTable
        Dim strSql As String = ""
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            dbcommand.Connection = dbCon
            strSql = "   SELECT DOCTOR.DO_CODE, "
            strSql += "         DOCTOR.DOC_NAME, "
            strSql += "         DOCTOR.DOC_ALIAS, "
            strSql += "         doc_qual "
            strSql += "    FROM DOCTOR, DOCTOR_MULTI "
            strSql += "   WHERE     (DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE) "
            strSql += "         AND (DOCTOR_MULTI.MH_CODE = ?) "
            dbcommand.Parameters.AddWithValue("@hocode", If(HoCode, ""))
            strSql += "         AND (DOCTOR.DOC_STATUS = 'Y') "
            strSql += "         AND (DOCTOR_MULTI.DOC_STATUS = 'Y') "
            strSql += "ORDER BY DOCTOR.DOC_ORDER, DOCTOR.DOC_NAME ASC "
            dbcommand.CommandText = strSql


            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every active admission reason, with no site filter and no parameters. The quoted
    ''' names must stay upper case because Oracle matches quoted identifiers exactly.
    ''' </summary>
    Public Function GetAdmissionReason() As DataTable
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            strSql = " SELECT  ""ADMNREASON"".""RS_CODE"" ," & _
                    "           ""ADMNREASON"".""RSC_DESC""  " & _
                    "   FROM ""ADMNREASON""  " & _
                    "    WHERE ( ADMNREASON.RSC_STATUS = 'Y' )  " & _
                    "ORDER BY ""ADMNREASON"".""RSC_DESC""  " & _
                    "        ASC   "

            dbcommand.CommandText = strSql
            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's admissions that have no discharge date. A result of 0 means no
    ''' admission is open, and anything above 0 means at least one still is.
    ''' </summary>
    Public Function GetPatientCount(ByVal patno As String) As Integer
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            strSql = "select count (*) from ipadmiss where pt_no =? and ipd_disc is null"
            dbcommand.Parameters.AddWithValue("@patno", If(patno, ""))

            dbcommand.CommandText = strSql
            ' COUNT always yields one row, so ExecuteScalar returns a value here. Oracle reports
            ' it as a number that CInt converts to Integer.
            Dim cnt As Integer = CInt(dbcommand.ExecuteScalar)
            Return cnt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    Public Function GetPatientName(ByVal patno As String) As String
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection

            ' The result is whatever the database function VALD_PTNO returns for the given number,
            ' read from DUAL as a single value. On failure the method logs and returns Nothing.
            strSql = "select VALD_PTNO(?)  from dual"
            dbcommand.Parameters.AddWithValue("@patno", If(patno, ""))

            dbcommand.CommandText = strSql
            Dim patientName As String = CStr(dbcommand.ExecuteScalar)
            Return patientName

        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts BEDBOOKING rows for the patient on the given day, so a result above 0 means a booking
    ''' already exists for that date.
    ''' </summary>
    Public Function checkRoomBooking(ByVal ptno As String, ByVal RSdate As Date) As Integer
        Dim appSett As New AppSettings
        Dim dbCon As OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbCon = New OleDbConnection

        Dim strSql As String = ""
        Dim Count As Integer = 0
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            dbcommand.Connection = dbCon

            ' The date is inlined with invariant culture, so the text always fits the 'dd/MM/yyyy'
            ' mask: 7 January becomes "07/01/" plus the four-digit year. TO_DATE yields midnight
            ' and the equality applies no TRUNC, so a BKD_BOOKING stored with a time of day does
            ' not match.
            strSql = " select count(*) from BEDBOOKING where PT_NO =? " & _
                     " and BKD_BOOKING =to_date ('" & RSdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ,'dd/MM/yyyy') "
            ' Only the patient number is bound. The date lives in the SQL text, so there is one
            ' placeholder and one parameter.
            dbcommand.Parameters.AddWithValue("@ptno", If(ptno, ""))

            dbcommand.CommandText = strSql
            Count = CInt(dbcommand.ExecuteScalar)
            Return Count
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            dbcommand.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bed bookings with room-type and doctor names, newest booking date first. On failure it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Function GetRoomBookingDetails(ByVal sql As String) As DataTable
        Dim appSett As New AppSettings
        Dim dt As DataTable
        Dim dbConnection As OleDb.OleDbConnection
        Dim dbcommand As New OleDbCommand
        dbConnection = New OleDb.OleDbConnection
        Dim strSql As String = ""
        dt = New DataTable
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbcommand.Connection = dbConnection
            strSql = " SELECT BEDBOOKING.BK_SLNO,BEDBOOKING.BKD_DATE,BEDBOOKING.PT_NO,    "
            strSql += "BEDBOOKING.PTC_PTNAME,BEDBOOKING.RT_CODE,BEDBOOKING.DO_CODE,    "
            strSql += "BEDBOOKING.BKD_BOOKING,BEDBOOKING.BKC_CANCEL,ROOMTYPE.RTC_DESC,DOCTOR.DOC_NAME  "
            strSql += "FROM BEDBOOKING,DOCTOR,ROOMTYPE ,users  "
            ' Doctor and room type are outer joins, so a booking without either still appears with
            ' a null name.
            strSql += "WHERE BEDBOOKING.do_code=doctor.do_code(+) and BEDBOOKING.rt_code=ROOMTYPE.rt_code(+) "

            ' The caller's text is appended right after the join conditions with nothing bound. It
            ' must therefore be empty or start with AND, and it must end with a space because
            ' ORDER BY follows with no separator.
            strSql += sql

            ' Rows are sorted only by BKD_DATE descending, so bookings with the same date come
            ' back in no fixed order.
            strSql += "ORDER BY BEDBOOKING.BKD_DATE desc   "


            dbcommand.CommandText = strSql
            Using dr As OleDbDataReader = dbcommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
