' Reads and updates radiology bookings, equipment blocks and several lookup lists through OleDb,
' using the connection string from AppSettings. Every method builds its own AppSettings,
' connection and command, so no state is shared between calls. Each method puts its SQL together
' from text pieces and binds positional "?" parameters in the order they appear. It then either
' runs an update inside a transaction or loads a reader into a DataTable. On any exception the
' method logs the message with the current request URL and returns Nothing, and Finally disposes
' the command and connection. The SQL is Oracle-flavoured (SYSDATE, DECODE, TRUNC, (+) outer
' joins).
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core.BaseEials

Partial Public Class CssdDAL

    ''' <summary>
    ''' Updates the one EQUIPMENTBLOCK row whose EQ_BLOCK_NO equals EQBLK_No, setting remarks,
    ''' cancel flag and user, and stamping EDIT_DATE from the database clock rather than the web
    ''' server. On success it hands back the same DTO it was given. A Nothing remark or user throws
    ''' when trimmed, and the method then returns Nothing because the Catch has no Return.
    ''' </summary>
    Public Function CancelBlockApp(ByVal _RadiologyAppDTO As Core.RadiologyAppomntDTO) As Core.RadiologyAppomntDTO
        Dim appSett As New AppSettings
        Dim dbTrans As OleDb.OleDbTransaction = Nothing
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim DB As New ClassDbFunctions
        Dim Rst As System.Data.OleDb.OleDbDataReader
        Dim objDT As DataTable
        Dim Sqlstr As String = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString

            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The command must be enlisted in the transaction (next line), because OleDb refuses
            ' to execute a command on a connection with a pending transaction unless the command
            ' carries it.
            dbTrans = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTrans

            'Main query

            Sqlstr = " UPDATE EQUIPMENTBLOCK "
            Sqlstr = Sqlstr & "SET   "
            Sqlstr = Sqlstr & "       REMARKS    = ?, "
            Sqlstr = Sqlstr & "       BLOCK_CANCEL   = ?, "
            Sqlstr = Sqlstr & "       US_CODE        = ?, "
            Sqlstr = Sqlstr & "       EDIT_DATE     = SYSDATE "
            Sqlstr = Sqlstr & " WHERE  EQ_BLOCK_NO        = ? "

            ' OleDb ignores parameter names, so these four values bind purely by position:
            ' REMARKS, BLOCK_CANCEL, US_CODE, then EQ_BLOCK_NO. Reordering either the SET list or
            ' these lines misassigns the columns.
            dbCommand.Parameters.AddWithValue("?", _RadiologyAppDTO.EQBLK_Remarks.Trim)
            ' CStr sends the cancel value as text, whatever its type in the DTO.
            dbCommand.Parameters.AddWithValue("?", CStr(_RadiologyAppDTO.EQBLK_Cancel))
            dbCommand.Parameters.AddWithValue("?", _RadiologyAppDTO.EQBLK_User.Trim)
            dbCommand.Parameters.AddWithValue("?", _RadiologyAppDTO.EQBLK_No)

            dbCommand.CommandText = Sqlstr.Trim
            dbCommand.ExecuteNonQuery()

            ' The affected-row count is not checked, so an unknown block number still commits and
            ' returns the DTO as if it had been updated.
            dbTrans.Commit()
            dbConnection.Close()
            Return _RadiologyAppDTO
        Catch ex As Exception
            ' dbTrans is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If dbTrans IsNot Nothing Then
                If dbTrans IsNot Nothing Then dbTrans.Rollback()
            End If
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            ' Disposing here also closes the connection when an exception skipped the explicit
            ' Close.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one patient's bookings, newest first, with a serial number, status text and doctor,
    ''' patient and equipment names. With FutureApp True, only bookings dated today or later are
    ''' returned. Otherwise the window starts nBackDays before ToDate and has no upper bound, so
    ''' bookings after ToDate are included too. A Nothing PTNO throws at Trim and yields Nothing.
    ''' </summary>
    Public Function GetRadioAppointmentHistory(ByVal PTNO As String, ByVal ToDate As DateTime, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim objDT As New DataTable
        Dim lstUserGroup As New List(Of Core.UserGroupDto)
        Dim sSql = ""
        Dim dtfrom As Date
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            If Not FutureApp Then
                ' Example: a ToDate on day 20 with nBackDays 5 gives a start of day 15. A negative
                ' nBackDays moves the start after ToDate. In the FutureApp case dtfrom stays at
                ' its default and is never used.
                dtfrom = ToDate.AddDays(-1 * nBackDays)
            End If

            dbCommand.Connection = dbConnection

            '----- Main Query 
            sSql = "   SELECT ROW_NUMBER () OVER (ORDER BY ptd_datetime DESC) slno, "
            sSql = sSql & "         ptd_datetime Ptd_datetime, "
            sSql = sSql & "         INITCAP (DOC_NAME) DOC_NAME, "
            sSql = sSql & "         Status, "
            sSql = sSql & "         REMARKS, "
            sSql = sSql & "         val, "
            sSql = sSql & "         APPSTATUS, "
            sSql = sSql & "         PT_NO, "
            sSql = sSql & "         PatientName, "
            sSql = sSql & "        initcap(MechName) MechName "
            sSql = sSql & "    FROM (SELECT RADIOLOGYBOOKING.BOOK_DATE, "
            ' The timestamp is rebuilt from BOOK_FRMTIME alone, date and hh24:mi with ":00"
            ' appended, so seconds are dropped: 09:30:45 becomes 09:30:00.
            sSql = sSql & "                 TO_DATE ( "
            sSql = sSql & "                       TO_CHAR (RADIOLOGYBOOKING.BOOK_FRMTIME, 'dd/MM/yyyy') "
            sSql = sSql & "                    || ' ' "
            sSql = sSql & "                    || TO_CHAR (BOOK_FRMTIME, 'hh24:mi') "
            sSql = sSql & "                    || ':00', "
            sSql = sSql & "                    'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "                    ptd_datetime, "
            sSql = sSql & "                 DOC_NAME, "
            ' Precedence: PTC_MARK 'Y' gives Visited even for a cancelled booking; next
            ' BOOK_CANCEL 'Y' gives Cancelled. Otherwise the sign of booking day minus today
            ' decides: -1 (past) is Not Visited, and 0 or 1 (today or later) is Pending.
            sSql = sSql & "                 DECODE ( "
            sSql = sSql & "                    PTC_MARK, "
            sSql = sSql & "                    'Y', 'Visited', "
            sSql = sSql & "                    DECODE ( "
            sSql = sSql & "                       BOOK_CANCEL, "
            sSql = sSql & "                       'Y', 'Cancelled', "
            sSql = sSql & "                       DECODE ( "
            sSql = sSql & "                          SIGN ( "
            sSql = sSql & "                             TRUNC (RADIOLOGYBOOKING.BOOK_DATE) "
            sSql = sSql & "                             - TRUNC (SYSDATE)), "
            sSql = sSql & "                          -1, 'Not Visited', "
            sSql = sSql & "                          'Pending'))) "
            sSql = sSql & "                    Status, "
            sSql = sSql & "                 REMARKS, "
            ' val is 1 when the patient visited or BOOK_STATUS is 'C', else 0.
            sSql = sSql & "                 DECODE (PTC_MARK, 'Y', 1, DECODE (BOOK_STATUS, 'C', 1, 0)) val, "
            ' 'R' only while the booking's end time is still after now. A past or NULL BOOK_TOTIME
            ' gives 'O', since the comparison is not true.
            sSql = sSql & "                 CASE WHEN BOOK_TOTIME > SYSDATE THEN 'R' ELSE 'O' END "
            sSql = sSql & "                    AS APPSTATUS, "
            sSql = sSql & "                 RADIOLOGYBOOKING.PT_NO, "
            sSql = sSql & "                 INITCAP (Patient.PTC_PTNAME) PatientName, "
            sSql = sSql & "                 EQUIPMENTS.EQ_NAME MechName "
            sSql = sSql & "            FROM RADIOLOGYBOOKING, doctor, Patient,equipments "
            ' The (+) outer joins keep bookings with no matching doctor or equipment, leaving
            ' those names NULL. The Patient join is inner, so a booking without a patient row is
            ' dropped.
            sSql = sSql & "           WHERE     RADIOLOGYBOOKING.do_code = doctor.do_code(+) "
            sSql = sSql & "           and RADIOLOGYBOOKING.EQ_CODE=EQUIPMENTS.EQ_CODE(+) "
            sSql = sSql & "                 AND RADIOLOGYBOOKING.PT_NO = Patient.PT_NO "

            If FutureApp Then
                sSql = sSql & "                 AND TRUNC (RADIOLOGYBOOKING.BOOK_DATE) >= TRUNC (SYSDATE) and "
            Else
                ' The date is written into the text with the invariant culture in the same
                ' dd/MM/yyyy mask that To_Date parses, so the server's regional settings cannot
                ' change it. Both branches end in "and" so the patient condition below completes
                ' the clause.
                sSql = sSql & "                 AND trunc(RADIOLOGYBOOKING.BOOK_DATE) >= To_Date('" & dtfrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "
            End If

            ' The patient number is the only bound parameter in this query. The closing
            ' parenthesis ends the inline view opened after FROM.
            sSql = sSql & "        RADIOLOGYBOOKING.pt_no= ?"
            sSql = sSql & ") order by  ptd_datetime desc "
            dbCommand.Parameters.AddWithValue("?", PTNO.Trim)
            dbCommand.CommandText = sSql
            Using Rst = dbCommand.ExecuteReader
                objDT.Load(Rst)
            End Using
            dbConnection.Close()
            Return objDT
        Catch ex As Exception
            ' The full SQL text is logged first, so the exact statement that failed can be
            ' inspected alongside the exception.
            appSett.SaveTextToFile(sSql, Nothing, "", "")
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active procedures (code and description, sorted by description) that are mapped and
    ''' marked for one equipment type and machine. UPPER lets lower-case 'y' flags count as set.
    ''' </summary>
    Public Function GetProceduresOfEquipment(ByVal MachineCode As String, ByVal EquipmenttypeCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim objDT As New DataTable
        Dim sSql = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            '----- Main Query 
            sSql = " SELECT  "
            sSql = sSql & "     P.PDC_DESC,   "
            sSql = sSql & "    P.PD_CODE  "
            sSql = sSql & " FROM    PRODESCRIPTION P,  EQUIPMENT_PROCEDUREMAPPING M "
            sSql = sSql & "WHERE  "
            sSql = sSql & "    P.PD_CODE = M.PD_CODE "
            sSql = sSql & "    AND   M.EQ_TYPE_CODE = ? "
            sSql = sSql & "    AND   M.EQ_CODE = ? "
            sSql = sSql & "    AND   UPPER (P.PDC_STATUS) = 'Y' "
            sSql = sSql & "    AND   UPPER (M.PROCMARKED) = 'Y' "
            sSql = sSql & " ORDER BY P.PDC_DESC  "
            ' Type code binds before machine code to match the order of the ? markers. Nothing
            ' becomes an empty string, which Oracle treats as NULL, so such a call returns no rows
            ' rather than failing.
            dbCommand.Parameters.AddWithValue("?", If(EquipmenttypeCode, ""))
            dbCommand.Parameters.AddWithValue("?", If(MachineCode, ""))
            dbCommand.CommandText = sSql
            Using Rst = dbCommand.ExecuteReader
                objDT.Load(Rst)
            End Using
            dbConnection.Close()
            Return objDT
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns code and title-cased name of active doctors whose speciality belongs to a department
    ''' of type 'A', sorted by name. The joins are inner, so a doctor without a speciality or
    ''' department row is left out.
    ''' </summary>
    Public Function GetDoctorsForAyur() As DataTable
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim objDT As New DataTable
        Dim sSql = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            '----- Main Query 
            sSql = " SELECT  "
            sSql = sSql & "    D.DO_CODE,    "
            sSql = sSql & "   INITCAP(D.DOC_NAME) DOC_NAME "
            sSql = sSql & " FROM    DOCTOR D,SPECIALITY S,DEPARTMENT DP "
            sSql = sSql & " WHERE  "
            sSql = sSql & "     D.SP_CODE = S.SP_CODE AND "
            sSql = sSql & "     DP.DP_CODE = S.DP_CODE AND "
            sSql = sSql & "     DP.DPC_DPTYPE = 'A' AND "
            sSql = sSql & "     D.DOC_STATUS = 'Y' "
            sSql = sSql & " ORDER BY D.DOC_NAME  "
            dbCommand.CommandText = sSql
            Using Rst = dbCommand.ExecuteReader
                objDT.Load(Rst)
            End Using
            dbConnection.Close()
            Return objDT
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active doctors from VW_DOCTOR in departments of type 'R', limited to the session's
    ''' HoCode and optionally filtered by name. It needs a live HTTP session, because the hospital
    ''' code is read from it.
    ''' </summary>
    Public Function GetDoctorsForRadiology(Optional ByVal sFilter As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim objDT As New DataTable
        Dim sSql = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            '----- Main Query 
            sSql = " SELECT  "
            sSql = sSql & "    D.DO_CODE,    "
            sSql = sSql & "   INITCAP(D.DOC_NAME) DOC_NAME "
            sSql = sSql & " FROM    VW_DOCTOR D,SPECIALITY S,DEPARTMENT DP "
            sSql = sSql & " WHERE  "
            sSql = sSql & "     D.SP_CODE = S.SP_CODE AND "
            sSql = sSql & "     DP.DP_CODE = S.DP_CODE AND "
            sSql = sSql & "     DP.DPC_DPTYPE = 'R' AND "
            sSql = sSql & "     D.DOC_STATUS = 'Y' "
            sSql = sSql & "      AND D.MH_CODE = ? "
            ' Convert.ToString turns a missing session value into an empty string, which Oracle
            ' treats as NULL, so no doctors match.
            dbCommand.Parameters.AddWithValue("?", Convert.ToString(Web.HttpContext.Current.Session("HoCode")))
            ' The filter is a case-insensitive substring match: "sm" is bound as SM and wrapped in
            ' %, matching any name containing it. Any % or _ typed by the caller also acts as a
            ' wildcard. Its parameter is added after MH_CODE because binding is positional.
            If Not sFilter = "" Then
                sSql = sSql & "AND UPPER(D.DOC_NAME) Like ('%' || ? || '%') "
                dbCommand.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            sSql = sSql & " ORDER BY D.DOC_NAME  "
            dbCommand.CommandText = sSql
            Using Rst = dbCommand.ExecuteReader
                objDT.Load(Rst)
            End Using
            dbConnection.Close()
            Return objDT
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns code and description of every REFHOSP row with status 'Y', sorted by description. It
    ''' takes no parameters.
    ''' </summary>
    Public Function GetReferenceHospitals() As DataTable
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim objDT As New DataTable
        Dim sSql = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            '----- Main Query 
            sSql = " SELECT  "
            sSql = sSql & "     RH_CODE,    "
            sSql = sSql & "   RHC_DESC  "
            sSql = sSql & " FROM    REFHOSP "
            sSql = sSql & "WHERE  "
            sSql = sSql & "    RHC_STATUS = 'Y' "
            sSql = sSql & " ORDER BY RHC_DESC  "
            dbCommand.CommandText = sSql
            Using Rst = dbCommand.ExecuteReader
                objDT.Load(Rst)
            End Using
            dbConnection.Close()
            Return objDT
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active REFDOCTOR rows. Unlike the other doctor lookups, DOC_NAME comes back as
    ''' stored, without INITCAP.
    ''' </summary>
    Public Function GetReferenceDoctors() As DataTable
        Dim appSett As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim objDT As New DataTable
        Dim sSql = ""
        Try
            dbConnection.ConnectionString = appSett.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            '----- Main Query 
            sSql = " SELECT  "
            sSql = sSql & "     DO_CODE,    "
            sSql = sSql & "    DOC_NAME  "
            sSql = sSql & " FROM  REFDOCTOR "
            sSql = sSql & "WHERE  "
            sSql = sSql & "   DOC_STATUS = 'Y' "
            sSql = sSql & " ORDER BY DOC_NAME "
            dbCommand.CommandText = sSql
            Using Rst = dbCommand.ExecuteReader
                objDT.Load(Rst)
            End Using
            dbConnection.Close()
            Return objDT
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
End Class
