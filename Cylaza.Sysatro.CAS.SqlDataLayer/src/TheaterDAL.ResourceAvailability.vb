' Reads theater-booking resource data from an Oracle-dialect database over OleDb, scoped to the
' hospital code held in Session("HoCode"). Two methods read per-hospital Y/N flags from
' MULTIHOSPITAL: one says which resources to check for availability and the other says which staff
' get SMS alerts. Three methods list the non-cancelled bookings whose time window overlaps a given
' booking and that use a given doctor, equipment item or nurse. The others look up a doctor, a
' nurse or a booking's emergency flag. Every method opens its own connection, binds values to
' positional ? markers, keeps no fields and disposes the command and connection in Finally.
Imports System.Data.OleDb
Imports System.Web
Imports System.Security.Cryptography

Imports Cylaza.Sysatro.CAS.CoreComponent
Imports Complex = Cylaza.Sysatro.CAS.CoreComponent.Complex
Imports Cylaza.Sysatro.CAS.CoreComponent.CoreEnum
Imports Cylaza.Sysatro.CAS.CoreComponent.ComplexCollection
Imports Cylaza.Sysatro.CAS.CoreComponent.ComplexEventArgs
Imports Cylaza.Sysatro.CAS.CoreComponent.ComplexEventArgsCollection

Partial Public Class TheaterDAL
    '======================================= SETTINGS FOR AVAILABLITY =============================

    'Resource Availability Constrains
    Public Function GetParamForResourcesAvailability() As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        ' Each method follows this pattern and needs a live ASP.NET request with session state,
        ' because the hospital code and the logged URL both come from HttpContext.Current.
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' NVL turns a NULL setting into 'N', so callers only ever see 'Y', 'N' or whatever
            ' else is stored, never DBNull. When the session's hospital code has no MULTIHOSPITAL
            ' row, the table comes back with zero rows rather than Nothing.
            sSql = " SELECT NVL(MHC_CHKSURGEONAVAILABILIITY,'N')SURGEONAVAIL, " & _
                           " NVL(MHC_CHKANAESTHAVAILABILIITY,'N')ANAESAVAIL, " & _
                           "       NVL(MHC_CHKCIRNURSEAVAILABILIITY,'N') CIRNURSEAVAIL, " & _
                           "      NVL(MHC_CHKSCRUPNURSEAVAILABILIITY,'N') SCRUBNURSEAVAIL, " & _
                           "       NVL(MHC_CHKEQUIPAVAILABILIITY,'N') EQUIPAVAIL " & _
                           " FROM MULTIHOSPITAL "
            sSql += " WHERE MULTIHOSPITAL.MH_CODE = ? "
            ' OleDb ignores the "?" name and binds by order, so this single value fills the one
            ' marker in the WHERE clause.
            Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))


            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            ' Failure is reported only through the log and a Nothing return, so callers must tell
            ' Nothing (an error) apart from an empty table (no match).
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the return value is chosen, so the table handed back is already
            ' filled; the Using block has already closed the reader before this point.
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Doctor Availability of particular TheatBookingSlNo
    Public Function GetDocAvailability(Optional ByVal TheatBookingSlNo As String = "", Optional ByVal DocCode As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' A booking row matches when its TBD_DATE to TBD_ENDDATE window overlaps that of
            ' booking TheatBookingSlNo, bounds included.
            ' For example, a 10:00 to 11:00 booking matches a row spanning 10:30 to 12:00.
            ' Cancelled bookings are left out. The given booking itself also matches when it
            ' holds this doctor.
            sSql = "  SELECT THEATBOOKRESOURCESDETL.DO_CODE, " & _
                        "         PATIENT.PT_NO, " & _
                        "         SALUTATION1.SAC_ALIAS PTC_TITLE, " & _
                        "         PATIENT.PTC_PTNAME, " & _
                        "         decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, " & _
                        "         PATIENT.PTD_DOB, " & _
                        "         NVL (PATIENT.PTN_DAYAGE, 0) PTN_DAYAGE, " & _
                        "         NVL (PATIENT.PTN_MONTHAGE, 0) PTN_MONTHAGE, " & _
                        "         NVL (PATIENT.PTN_YEARAGE, 0) PTN_YEARAGE, " & _
                        "         SURMAST.SRC_DESC SURGERYNAME, " & _
                        "         SURMAST.SRC_TYPE SURGERYTYPE, " & _
                        "         THEATBOOK.TBD_DATE, " & _
                        "         THEATBOOK.TBD_ENDDATE, " & _
                        "            INITCAP (NVL (SALUTATION2.SAC_ALIAS, 'Dr.')) " & _
                        "         || ' ' " & _
                        "         || INITCAP (DOCTOR.DOC_NAME) " & _
                        "            DOC_NAME, THEATBOOKRESOURCESDETL.TBC_TYPE " & _
                        "    FROM THEATBOOKRESOURCESDETL, " & _
                        "         THEATBOOK, " & _
                        "         PATIENT, " & _
                        "         SALUTATION SALUTATION1, " & _
                        "         SALUTATION SALUTATION2, " & _
                        "         SURMAST, " & _
                        "         DOCTOR " & _
                        "   WHERE     THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO " & _
                        "         AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' " & _
                        "         AND THEATBOOK.PT_NO = PATIENT.PT_NO " & _
                        "         AND PATIENT.SA_CODE = SALUTATION1.SA_CODE(+) " & _
                        "         AND THEATBOOKRESOURCESDETL.DO_CODE = DOCTOR.DO_CODE " & _
                        "         AND DOCTOR.SA_CODE = SALUTATION2.SA_CODE(+) " & _
                        "         AND THEATBOOK.SR_CODE = SURMAST.SR_CODE        " & _
                        "         AND (SELECT THEATBOOK.TBD_DATE " & _
                        "                FROM THEATBOOK " & _
                        "               WHERE TB_SLNO = ?) <= THEATBOOK.TBD_ENDDATE " & _
                        "         AND (SELECT THEATBOOK.TBD_ENDDATE " & _
                        "                FROM THEATBOOK " & _
                        "               WHERE TB_SLNO = ?) >= THEATBOOK.TBD_DATE " & _
                        "         AND THEATBOOKRESOURCESDETL.DO_CODE = ? " & _
                        " AND MH_CODE=? "
            ' The values bind by position to the markers in text order: booking number, booking
            ' number, doctor code, hospital code. Any reordering of the SQL needs the same
            ' reordering here. A Nothing argument is sent as an empty string. When no THEATBOOK
            ' row has this number, both scalar subqueries yield NULL, every comparison fails and
            ' the table is empty.
            Cmd.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            Cmd.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            Cmd.Parameters.AddWithValue("?", If(DocCode, ""))
            ' MH_CODE is left unqualified, so it is resolved against whichever joined table owns
            ' that column. This filter limits matches to the session's hospital.
            Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' The ORDER BY is appended after the parameters are added, which is harmless because
            ' the command text is only assigned below. It relies on the trailing space left at the
            ' end of the SELECT string.
            sSql += "ORDER BY THEATBOOK.TBD_DATE ASC "

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Each row is one booking-resource line for this doctor. The sex code is spelled out,
            ' and any unlisted code falls to 'Other'. The doctor's name is prefixed with the
            ' salutation alias, or 'Dr.' when there is none, and both parts pass through INITCAP:
            ' a NULL alias with DOC_NAME 'DOE' gives 'Dr. Doe'. The (+) outer joins keep patients
            ' and doctors that have no salutation, while the plain joins drop bookings without a
            ' PATIENT, SURMAST or DOCTOR match.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Equipments Availability of particular TheatBookingSlNo
    Public Function GetEquipmentAvailability(Optional ByVal TheatBookingSlNo As String = "", Optional ByVal EquimentCode As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' This is the same overlap query as the doctor version, keyed on EQ_CODE and joined to
            ' EQUIPMENTS for EQ_NAME. Its DECODE gives upper-case labels and has no default, so a
            ' sex code other than M, F, T or O comes back as NULL.
            sSql = "  SELECT THEATBOOKRESOURCESDETL.EQ_CODE, " & _
                        "         PATIENT.PT_NO, " & _
                        "         SALUTATION1.SAC_ALIAS PTC_TITLE, " & _
                        "         PATIENT.PTC_PTNAME, " & _
                        "         DECODE (PATIENT.PTC_SEX, " & _
                        "                 'M', 'MALE', " & _
                        "                 'F', 'FEMALE', " & _
                        "                 'T', 'TRANSGENT', " & _
                        "                 'O', 'OTHER') " & _
                        "            PTC_SEX, " & _
                        "         PATIENT.PTD_DOB, " & _
                        "         NVL (PATIENT.PTN_DAYAGE, 0) PTN_DAYAGE, " & _
                        "         NVL (PATIENT.PTN_MONTHAGE, 0) PTN_MONTHAGE, " & _
                        "         NVL (PATIENT.PTN_YEARAGE, 0) PTN_YEARAGE, " & _
                        "         SURMAST.SRC_DESC SURGERYNAME, " & _
                        "         SURMAST.SRC_TYPE SURGERYTYPE, " & _
                        "         THEATBOOK.TBD_DATE, " & _
                        "         THEATBOOK.TBD_ENDDATE, " & _
                        "         EQUIPMENTS.EQ_NAME, THEATBOOKRESOURCESDETL.TBC_TYPE " & _
                        "    FROM THEATBOOKRESOURCESDETL, " & _
                        "         THEATBOOK, " & _
                        "         PATIENT, " & _
                        "         SALUTATION SALUTATION1,     " & _
                        "         SURMAST, " & _
                        "         EQUIPMENTS " & _
                        "   WHERE     THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO " & _
                        "         AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' " & _
                        "         AND THEATBOOK.PT_NO = PATIENT.PT_NO " & _
                        "         AND PATIENT.SA_CODE = SALUTATION1.SA_CODE(+) " & _
                        "         AND THEATBOOKRESOURCESDETL.EQ_CODE =EQUIPMENTS.EQ_CODE  " & _
                        "         AND THEATBOOK.SR_CODE = SURMAST.SR_CODE " & _
                        "         AND (SELECT THEATBOOK.TBD_DATE " & _
                        "                FROM THEATBOOK " & _
                        "               WHERE TB_SLNO = ? ) <= THEATBOOK.TBD_ENDDATE " & _
                        "         AND (SELECT THEATBOOK.TBD_ENDDATE " & _
                        "                FROM THEATBOOK " & _
                        "               WHERE TB_SLNO = ? ) >= THEATBOOK.TBD_DATE " & _
                        "         AND THEATBOOKRESOURCESDETL.EQ_CODE = ?  " & _
                        "         AND MH_CODE = ? "
            ' The positional binding order is the booking number twice, then the equipment code,
            ' then the hospital code, matching the markers top to bottom.
            Cmd.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            Cmd.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            Cmd.Parameters.AddWithValue("?", If(EquimentCode, ""))
            Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' This relies on the trailing space after the last marker in the SELECT string.
            sSql += "ORDER BY THEATBOOK.TBD_DATE ASC "

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' When the booking number is unknown or Nothing, the subqueries return NULL and this
            ' table has no rows.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Nurses Availability of particular TheatBookingSlNo
    Public Function GetNursesAvailability(Optional ByVal TheatBookingSlNo As String = "", Optional ByVal NurseSlno As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' This is the same overlap query keyed on the nurse serial number and joined to NURSE.
            ' NR_NAME is unqualified and passed through INITCAP, so 'RAO' becomes 'Rao'. As in the
            ' equipment query, an unlisted sex code yields NULL.
            sSql = "  SELECT THEATBOOKRESOURCESDETL.NR_SLNO, " & _
                        "         PATIENT.PT_NO, " & _
                        "         SALUTATION1.SAC_ALIAS PTC_TITLE, " & _
                        "         PATIENT.PTC_PTNAME, " & _
                        "         DECODE (PATIENT.PTC_SEX, " & _
                        "                 'M', 'MALE', " & _
                        "                 'F', 'FEMALE', " & _
                        "                 'T', 'TRANSGENT', " & _
                        "                 'O', 'OTHER') " & _
                        "            PTC_SEX, " & _
                        "         PATIENT.PTD_DOB, " & _
                        "         NVL (PATIENT.PTN_DAYAGE, 0) PTN_DAYAGE, " & _
                        "         NVL (PATIENT.PTN_MONTHAGE, 0) PTN_MONTHAGE, " & _
                        "         NVL (PATIENT.PTN_YEARAGE, 0) PTN_YEARAGE, " & _
                        "         SURMAST.SRC_DESC SURGERYNAME, " & _
                        "         SURMAST.SRC_TYPE SURGERYTYPE, " & _
                        "         THEATBOOK.TBD_DATE, " & _
                        "         THEATBOOK.TBD_ENDDATE, " & _
                        "         INITCAP(NR_NAME) NR_NAME, " & _
                        "         THEATBOOKRESOURCESDETL.TBC_TYPE " & _
                        "    FROM THEATBOOKRESOURCESDETL, " & _
                        "         THEATBOOK, " & _
                        "         PATIENT, " & _
                        "         SALUTATION SALUTATION1,     " & _
                        "         SURMAST, " & _
                        "         NURSE " & _
                        "   WHERE     THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO " & _
                        "         AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' " & _
                        "         AND THEATBOOK.PT_NO = PATIENT.PT_NO " & _
                        "         AND PATIENT.SA_CODE = SALUTATION1.SA_CODE(+) " & _
                        "         AND THEATBOOKRESOURCESDETL.NR_SLNO =NURSE.NR_SLNO  " & _
                        "         AND THEATBOOK.SR_CODE = SURMAST.SR_CODE " & _
                        "         AND (SELECT THEATBOOK.TBD_DATE " & _
                        "                FROM THEATBOOK " & _
                        "               WHERE TB_SLNO =  ?) <= THEATBOOK.TBD_ENDDATE " & _
                        "         AND (SELECT THEATBOOK.TBD_ENDDATE " & _
                        "                FROM THEATBOOK " & _
                        "               WHERE TB_SLNO =  ?) >= THEATBOOK.TBD_DATE " & _
                        "         AND THEATBOOKRESOURCESDETL.NR_SLNO = ? " & _
                         "         AND MH_CODE = ? "
            ' The binding order is the booking number twice, then the nurse serial number, then
            ' the hospital code, following the markers in the text.
            Cmd.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            Cmd.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))
            Cmd.Parameters.AddWithValue("?", If(NurseSlno, ""))
            Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            sSql += "ORDER BY THEATBOOK.TBD_DATE ASC "

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Rows are ordered by booking start, so the earliest overlapping booking comes first.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Doctor Details by DoCode
    Public Function GetDoctorByID(ByVal DoCode As String) As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' This first query has no markers, and the parameters are added only after it runs. It
            ' decides which of two doctor lookups follows on the same command.
            sSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"

            Cmd.CommandText = sSql

            ' ExecuteScalar takes the first column of the first row returned. Convert.ToString
            ' turns a NULL or missing value into a string, and any result other than "Y" sends
            ' control to the Else branch.
            Dim tempCHM As Object = Convert.ToString(Cmd.ExecuteScalar())
            If tempCHM = "Y" Then
                ' In the "Y" branch the doctor must be linked in DOCTOR_MULTI to the session's
                ' hospital with DOC_STATUS 'Y'. The name is built as in GetDocAvailability, so an
                ' alias 'MR.' with name 'DOE' gives 'Mr. Doe'.
                sSql = "SELECT DOCTOR.DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,INITCAP(SPECIALITY.SPC_DESC) SPECIALITY,DOCTOR.DOC_MOBILE "
                sSql += "  FROM  DOCTOR,SPECIALITY,DOCTOR_MULTI ,SALUTATION "
                sSql += "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSql += "          AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                sSql += "AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                sSql += "          AND DOCTOR_MULTI.MH_CODE=? "
                sSql += "          AND  DOCTOR_MULTI.DOC_STATUS='Y' "
                sSql += "          AND (DOCTOR.DO_CODE=?)"
                sSql += "  ORDER BY  DOC_NAME ASC "
                ' The hospital code must be added before the doctor code, because MH_CODE's marker
                ' comes first in the text.
                Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                Cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            Else
                ' This branch returns DO_CODE, the raw DOC_NAME and SPC_TYPE, with no speciality
                ' description or mobile number. Callers therefore receive a differently shaped
                ' table depending on the HOSPITAL flag.
                sSql = "SELECT  DO_CODE, DOC_NAME,SPC_TYPE  "
                sSql += "  FROM  DOCTOR,SPECIALITY  "
                sSql += "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSql += "  AND  DOC_STATUS='Y' "
                sSql += "          AND (DOCTOR.DO_CODE=?)"
                sSql += "  ORDER BY  DOC_NAME ASC "
                Cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            End If

            ' Replacing CommandText reuses the same open command, so only the parameters added in
            ' the chosen branch are bound.
            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Nurse Details by ID
    Public Function GetNursesByID(ByVal NurseID As String) As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' Only nurses with nr_STATUS 'Y' are returned, so an inactive or unknown serial number
            ' gives an empty table.
            sSql = "SELECT INITCAP(nr_name) nr_name,nr_slno,NURSE.NRC_MOBILE from nurse WHERE nr_STATUS='Y' and nr_slno =? "
            Cmd.Parameters.AddWithValue("?", If(NurseID, ""))

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    'Parameter for sms alert
    Public Function GetParamForSmsAlert() As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' Each SMS flag defaults to 'N' through NVL, following the same scheme as the
            ' availability flags read from the same MULTIHOSPITAL row.
            sSql = " SELECT  NVL(MHC_ERSMSTOSURGEON,'N')SMSSURGEON, " & _
                           " NVL(MHC_ERSMSTOANESTH,'N')SMSANAES, " & _
                           " NVL(MHC_ERSMSTONURSE,'N')SMSNURSE "
            sSql += "  FROM MULTIHOSPITAL WHERE MH_CODE = ?"
            ' The single marker takes the session's hospital code, so the row read is the one for
            ' the hospital the current user is working in.
            Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' The table holds one row per matching MULTIHOSPITAL record, or none when the hospital
            ' code is absent.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the TBC_EMERGENCY flag of one booking as a string, reading it straight from
    ''' ExecuteScalar instead of loading a DataTable.
    ''' </summary>
    Public Function GetEmergencyStatusByTbSlno(ByVal TheatBookSlno As String) As String
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim Cmd As New OleDb.OleDbCommand
        Dim Conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            Cmd.Connection = Conn

            ' NVL makes an existing booking with a NULL flag report 'N'.
            sSql = " SELECT NVL(THEATBOOK.TBC_EMERGENCY,'N')TBC_EMERGENCY FROM THEATBOOK WHERE THEATBOOK.TB_SLNO=?"
            Cmd.Parameters.AddWithValue("?", If(TheatBookSlno, ""))
            Cmd.CommandText = sSql


            ' ExecuteScalar returns Nothing when no booking has this number, so the caller gets
            ' Nothing for both an unknown booking and an error. A found value is converted
            ' implicitly from Object to String.
            Dim strEmergency As String = Cmd.ExecuteScalar()
            Return strEmergency
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers cannot tell this error return apart from a missing booking; only the log
            ' entry shows which one occurred.
            Return Nothing
        Finally
            Cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    '======================================= SETTINGS FOR AVAILABLITY =============================

End Class
