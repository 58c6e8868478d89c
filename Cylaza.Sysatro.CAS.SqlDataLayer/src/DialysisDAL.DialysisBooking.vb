' Saves, cancels and reads dialysis appointment bookings, and reads patient advance balances,
' using OLE DB commands against an Oracle schema. Every method opens its own connection from
' AppSettings.GetConnectionString and disposes it in Finally, so no connection or transaction
' state is shared between calls. Writes run inside one transaction per call: SaveDialBooking
' writes the booking row and then mirrors its confirmation flag onto the linked DIALYSISVISIT row
' before committing both. The read methods load results into a DataTable. On any exception the
' methods log through AppSettings.SaveTextToFile and return False or Nothing instead of
' rethrowing.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.ClsAppointmentBDL
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Data.OleDb


Partial Public Class DialysisDAL

    ''' <summary>
    ''' Inserts a new booking when EditMode is anything other than "E", otherwise updates the
    ''' existing row picked by DBN_SLNO. Then, in the same transaction, it sets DVC_CONFIRM on the
    ''' visit row. Returns True after commit. Any exception during the SQL steps rolls back both
    ''' writes and returns False; a Nothing string field reached by Trim() throws here too and takes
    ''' the same path.
    ''' </summary>
    Public Function SaveDialBooking(ByVal _dialDTO As Cylaza.Sysatro.CAS.Core.DialAppoinment) As Boolean

        Dim cls As New AppSettings
        Dim cmd As OleDbCommand
        Dim oleConn As New OleDbConnection()
        Dim oleTrans As OleDbTransaction
        cmd = New OleDbCommand()
        Dim _sSQl As String = ""
        Dim _Recordno As String = ""
        oleConn.ConnectionString = cls.GetConnectionString()
        ' The connection is opened and the transaction started before the Try, so a failure to
        ' connect or begin is thrown to the caller rather than turned into False.
        oleConn.Open()
        cmd.Connection = oleConn
        oleTrans = oleConn.BeginTransaction()
        cmd.Transaction = oleTrans

        Try
            ' A Nothing EditMode compares as an empty string in VB, so it takes the insert path.
            If _dialDTO.EditMode <> "E" Then

                ' The exclusive lock is held until Commit or Rollback. It makes the MAX+1 read
                ' below and the INSERT atomic across callers, so two concurrent saves cannot
                ' receive the same serial number.
                _sSQl = "LOCK TABLE DIALYSISBOOKING IN EXCLUSIVE MODE"
                cmd.CommandText = _sSQl
                cmd.ExecuteNonQuery()
                ' NVL covers the empty table: MAX over no rows is NULL, and NULL+1 stays NULL, so
                ' the first booking gets 1. With an existing highest serial of 41 the new row gets
                ' 42.
                _sSQl = "SELECT NVL (MAX (DBN_SLNO) + 1, 1) AS MAXSLNO FROM DIALYSISBOOKING"
                cmd.CommandText = _sSQl
                _dialDTO.DBN_SLNO = cmd.ExecuteScalar()
                ' OLE DB binds "?" placeholders by position, not by name, so the two values must
                ' be added in this order: patient number, then hospital code. Nothing is replaced
                ' by an empty string.
                _sSQl = "SELECT FIND_IPNO(?,?) FROM DUAL"
                cmd.CommandText = _sSQl
                cmd.Parameters.AddWithValue("?", If(_dialDTO.PT_NO, ""))
                cmd.Parameters.AddWithValue("?", If(_dialDTO.MultiHospitalCode, ""))

                Dim lIpno As Object
                lIpno = cmd.ExecuteScalar
                ' The parameters must be cleared here, or the two FIND_IPNO values would bind to
                ' the first two placeholders of the INSERT and shift every later value.
                cmd.Parameters.Clear()
                'Retrieving improvement 309-Availability-Book-Appointment screen should allow the user to define whether the appointment is for Equipment or Equipment Type
                With _dialDTO
                    ' The serial number, dates and ages are written into the SQL text as literals,
                    ' and the other 26 values are "?" placeholders. The AddWithValue calls below
                    ' must therefore match the placeholder order in this column list exactly.
                    ' DBC_BOOKSTATUS is inserted as '', which Oracle stores as NULL.
                    _sSQl = "INSERT INTO DIALYSISBOOKING (" & _
                                " DBN_SLNO,EQ_CODE,EQ_TYPE_CODE, " & _
                                " DBC_REFDOCODE,RD_CODE,PT_NO, " & _
                                " SA_CODE,DBC_PTNAME,DBC_PTADD1, DBC_PTADD2," & _
                                " DBC_PTMOBILE,DBC_PTEMAIL,DBC_PTSEX, " & _
                                " DBC_PTPREFIX,DBD_PTDOB,DBN_PTDAYAGE, " & _
                                " DBN_PTMONTHAGE,DBN_PTYEARAGE,DBC_REMARKS, " & _
                                " DBC_CONFIRM,DBC_CONFIRMREMARKS,DBC_RDNOTES,DBD_BOOKDATE, " & _
                                " DBD_BOOKFRMTIME, DBD_BOOKTOTIME,DBC_BOOKSTATUS, DBC_BOOKCANCEL," & _
                                " DBC_ISDNA, " & _
                                " DV_SLNO,RH_CODE,DBD_ENTDATE,DBD_EDITDATE, US_CODE," & _
                                " DBC_MARK,IP_NO,DBC_EMERGENCYMARK,DBD_ADVEDDATE,DBC_PROCCOMPLETEREMARKS)" & _
                                " VALUES (" & "" & _
                                .DBN_SLNO & ",?,?, " & _
                                "?,?,?," & _
                                " ?,?,?,?, " & _
                                "?,?,?, " & _
                                "?,TO_DATE('" & .DBD_PTDOB.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," & .DBN_PTDAYAGE & ", " & _
                                "" & .DBN_PTMONTHAGE & "," & .DBN_PTYEARAGE & ",?, " & _
                                "?,?,?,TO_DATE('" & .DBD_BOOKDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," & _
                                "TO_DATE('" & .DBD_BOOKFRMTIME.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), TO_DATE('" & .DBD_BOOKTOTIME.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yy HH12:MI:SS AM')," & _
                                "'',?, "
                    ' This placeholder is DBC_ISDNA, the only placeholder in that column-list
                    ' line.
                    _sSQl = _sSQl & "?,"
                    ' Entry and edit dates both come from the database clock (sysdate), not from
                    ' the application server.
                    _sSQl = _sSQl & "?,?,sysdate,sysdate, ?," & _
                                  "?,?,?,TO_DATE('" & _
                                      .DBD_ADVEDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),?)"
                    ' From here the order must follow the placeholders: equipment, equipment type,
                    ' referring doctor, RD_CODE, patient, salutation, then patient details. Trim()
                    ' is applied to each string and throws if the field is Nothing.
                    cmd.Parameters.AddWithValue("?", .EQ_CODE.Trim())
                    cmd.Parameters.AddWithValue("?", .EQ_TYPE_CODE.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_REFDOCODE.Trim())
                    cmd.Parameters.AddWithValue("?", .RD_CODE.Trim())
                    cmd.Parameters.AddWithValue("?", .PT_NO.Trim())
                    cmd.Parameters.AddWithValue("?", .SA_CODE.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_PTNAME.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_PTADD1.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_PTADD2.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_PTMOBILE.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_PTEMAIL.Trim())
                    ' Flag fields go through CStr so they bind as strings whatever their declared
                    ' type.
                    cmd.Parameters.AddWithValue("?", CStr(.DBC_PTSEX))
                    cmd.Parameters.AddWithValue("?", .DBC_PTPREFIX.Trim())
                    cmd.Parameters.AddWithValue("?", .DBC_REMARKS.Trim())
                    cmd.Parameters.AddWithValue("?", CStr(.DBC_CONFIRM))
                    cmd.Parameters.AddWithValue("?", .DBC_CONFIRMREMARKS.Trim())
                    ' Only DBC_RDNOTES, among the trimmed-text fields, is guarded against Nothing;
                    ' the others need a value.
                    cmd.Parameters.AddWithValue("?", If(.DBC_RDNOTES, ""))
                    cmd.Parameters.AddWithValue("?", CStr(.DBC_BOOKCANCEL))
                    cmd.Parameters.AddWithValue("?", CStr(.DBC_ISDNA))
                    cmd.Parameters.AddWithValue("?", .DV_SLNO.Trim())
                    cmd.Parameters.AddWithValue("?", .RH_CODE.Trim())
                    cmd.Parameters.AddWithValue("?", .UserCode.Trim())
                    cmd.Parameters.AddWithValue("?", CStr(.DBC_MARK))
                    cmd.Parameters.AddWithValue("?", .IP_NO.Trim())
                    cmd.Parameters.AddWithValue("?", CStr(.DBC_EMERGENCYMARK))
                    cmd.Parameters.AddWithValue("?", .DBC_PROCCOMPLETEREMARKS.Trim())

                End With
            Else

                ' The edit path runs the same FIND_IPNO lookup and clears its parameters before
                ' building the UPDATE, for the same positional-binding reason as the insert path.
                _sSQl = "SELECT FIND_IPNO(?,?) FROM DUAL"
                cmd.CommandText = _sSQl
                cmd.Parameters.AddWithValue("?", If(_dialDTO.PT_NO, ""))
                cmd.Parameters.AddWithValue("?", If(_dialDTO.MultiHospitalCode, ""))
                Dim iObscure As Object
                iObscure = cmd.ExecuteScalar
                cmd.Parameters.Clear()
                ' Only referral, contact, remarks, time slot, confirmation, reference hospital,
                ' confirmation remarks and the emergency flag can change in edit mode. Equipment,
                ' patient details and the booking date stay as first inserted.
                _sSQl = "UPDATE DIALYSISBOOKING SET "
                _sSQl = _sSQl & " DBC_REFDOCODE=?,"
                _sSQl = _sSQl & " DBC_PTMOBILE=?,"
                _sSQl = _sSQl & " DBC_PTEMAIL = ?,"
                _sSQl = _sSQl & " DBC_REMARKS=?,"
                ' "hh:mm:ss tt" with InvariantCulture matches Oracle's 'HH12:MI:SS AM'. For
                ' example, 14:30 on 5 March 2024 becomes '05/03/2024 02:30:00 PM'.
                _sSQl = _sSQl & " DBD_BOOKFRMTIME=TO_DATE('" & _dialDTO.DBD_BOOKFRMTIME.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                _sSQl = _sSQl & " DBD_BOOKTOTIME=TO_DATE('" & _dialDTO.DBD_BOOKTOTIME.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                _sSQl = _sSQl & " DBC_CONFIRM=?,"
                _sSQl = _sSQl & " RH_CODE=?,"
                _sSQl = _sSQl & " DBC_CONFIRMREMARKS=?, "
                _sSQl = _sSQl & " DBD_EDITDATE=SYSDATE ,"
                _sSQl = _sSQl & " DBC_EMERGENCYMARK=?"
                _sSQl = _sSQl & " WHERE "
                ' The booking serial goes into the text as a literal, so it is not one of the
                ' bound parameters. The eight values added next match the eight "?" in the SET
                ' list in order.
                _sSQl = _sSQl & " DBN_SLNO=" & _dialDTO.DBN_SLNO & ""
                cmd.Parameters.AddWithValue("?", _dialDTO.DBC_REFDOCODE.Trim())
                cmd.Parameters.AddWithValue("?", _dialDTO.DBC_PTMOBILE.Trim())
                cmd.Parameters.AddWithValue("?", _dialDTO.DBC_PTEMAIL.Trim())
                cmd.Parameters.AddWithValue("?", _dialDTO.DBC_REMARKS.Trim())
                cmd.Parameters.AddWithValue("?", _dialDTO.DBC_CONFIRM.ToString().Trim())
                cmd.Parameters.AddWithValue("?", _dialDTO.RH_CODE.Trim())
                cmd.Parameters.AddWithValue("?", _dialDTO.DBC_CONFIRMREMARKS.Trim())
                cmd.Parameters.AddWithValue("?", CStr(_dialDTO.DBC_EMERGENCYMARK))
                ' A Nothing PT_NO compares equal to "" in VB, so the patient-number condition is
                ' added only when a real value is supplied. Its parameter is added last to match
                ' the trailing placeholder.
                If (_dialDTO.PT_NO <> "") Then
                    _sSQl = _sSQl & "AND PT_NO=?"
                    cmd.Parameters.AddWithValue("?", _dialDTO.PT_NO)
                End If
            End If

            ' Both branches end here, and one ExecuteNonQuery runs either the INSERT or the
            ' UPDATE.
            cmd.CommandText = _sSQl
            cmd.ExecuteNonQuery()
            ' The visit update has its own single placeholder. Leftover booking parameters would
            ' otherwise bind ahead of it.
            cmd.Parameters.Clear()
            ' Only the exact value "Y" confirms the visit. Any other value, including empty,
            ' writes 'N', so the visit flag always follows the booking's confirmation.
            If (_dialDTO.DBC_CONFIRM = "Y") Then
                _sSQl = "update dialysisvisit set DVC_CONFIRM='" & "Y" & "' where DV_SLNO=?"
            Else
                _sSQl = "update dialysisvisit set DVC_CONFIRM='" & "N" & "' where DV_SLNO=?"
            End If
            cmd.CommandText = _sSQl
            ' A Nothing DV_SLNO binds as an empty string. In Oracle that matches no visit rows,
            ' and the statement still succeeds.
            cmd.Parameters.AddWithValue("?", If(_dialDTO.DV_SLNO, ""))
            cmd.ExecuteNonQuery()

            ' The booking write and the visit flag are committed together. The commit also
            ' releases the table lock taken on the insert path.
            oleTrans.Commit()
            oleConn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes whichever writes had already run and releases the exclusive lock.
            oleTrans.Rollback()
            ' Building the log message reads HttpContext.Current.Request. This only works while an
            ' HTTP request is being served.
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            cmd.Dispose()
            oleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per dialysis visit on _Date, with patient, prescribing doctor, session and
    ''' salutation details. A left join to DIALYSISBOOKING shows whether an appointment exists. On
    ''' error it logs and falls through, so VB returns Nothing.
    ''' </summary>
    Public Function GetAllDialysisPatientsWithAppoinment(ByVal _Date As Date, Optional _Filter As String = "") As DataTable

        Dim cls As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim oleConn As New OleDbConnection()
        Dim sSql As String = ""

        Try
            oleConn.ConnectionString = cls.GetConnectionString()
            oleConn.Open()
            cmd.Connection = oleConn

            ' Each visit row is combined with the patient's salutation alias and name. For
            ' example, alias "mr" and name "JOHN DOE" give "Mr.John Doe" after INITCAP.
            sSql = " SELECT   distinct D.Dv_slno, D.*,"
            sSql = sSql & "        initcap(s.sac_alias ||'.'||p.PTC_PTNAME) as PTC_PTNAME,"
            sSql = sSql & "        P.PTC_SEX,"
            sSql = sSql & "        P.PTN_DAYAGE,"
            sSql = sSql & "        P.PTN_MONTHAGE,"
            sSql = sSql & "        P.PTN_YEARAGE,"
            sSql = sSql & "        DP.DO_CODE,"
            sSql = sSql & "        P.PTC_NATIONALITY,"
            sSql = sSql & "        P.PTC_PATIENTIMAGENAME,"
            sSql = sSql & "        initcap((select sac_alias from salutation where salutation.sa_code = doc.sa_code) || '' || DOC.DOC_NAME) as doc_name,"
            sSql = sSql & "        DS.DSC_DESC,"
            sSql = sSql & "        INITCAP (S.sac_alias) sac_alias,"
            ' A visit with no confirmation flag is reported as 'N'.
            sSql = sSql & "    NVL (D.DVC_CONFIRM, 'N') Confirmed,"
            ' A visit with no booking row has a NULL DB.DV_SLNO through the outer join, which NVL
            ' turns into 0 and so gives ''. A booking with DBC_BOOKCANCEL 'Y' gives 'Cancelled'.
            ' Any other booking gives 'Taken'.
            sSql = sSql & "     DECODE (NVL (DB.DV_SLNO, 0), 0, '',DECODE (DB.DBC_BOOKCANCEL,'Y','Cancelled','Taken')) APCONFIRM,"
            sSql = sSql & "        D.DV_SLNO,"
            sSql = sSql & "        P.PTD_DOB,"
            sSql = sSql & "        P.PTC_MOBILE    "
            sSql = sSql & "   FROM DIALYSISVISIT D,"
            sSql = sSql & "        PATIENT P,"
            sSql = sSql & "        DOCTOR DOC,"
            sSql = sSql & "        DIALYSISSESSION DS,"
            sSql = sSql & "        salutation S,"
            sSql = sSql & "        dialysis_prescription DP,"
            sSql = sSql & "        DIALYSISBOOKING DB"
            ' TO_DATE without a time part yields midnight. The equality therefore matches only
            ' DVD_DATE values stored with no time of day.
            sSql = sSql & "      WHERE D.PT_NO=P.PT_NO AND D.DVD_DATE=to_date('" & _Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            sSql = sSql & "             AND DP.DP_SLNO = D.DP_SLNO"
            sSql = sSql & "        AND DOC.DO_CODE = DP.DO_CODE"
            sSql = sSql & "        AND DS.DS_CODE = D.DS_CODE"
            ' The (+) makes DIALYSISBOOKING the optional side, so visits without an appointment
            ' are still returned.
            sSql = sSql & "        AND D.DV_SLNO = DB.DV_SLNO(+)"
            sSql = sSql & "        AND P.sa_code = S.sa_code "
            ' The filter is trimmed and appended right after the last condition, which ends with a
            ' space. The caller must start it with a conjunction such as AND.
            If _Filter.Trim.Length > 0 Then
                sSql = sSql & _Filter.Trim
            End If

            cmd.CommandText = sSql
            ' DataTable.Load consumes the whole reader before the connection is closed.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            oleConn.Close()

            Return dt

        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmd.Dispose()
            oleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Cancels a booking only when DBC_BOOKCANCEL is "Y". It writes the flag, remarks, user and
    ''' edit date, then commits. For any other value no statement runs and the function ends without
    ''' a Return, so VB returns False.
    ''' </summary>
    Public Function CancelAppoinmentShedule(ByVal DialDTO As DialAppoinment) As Boolean
        Dim cls As New AppSettings
        Dim oleTrans As OleDbTransaction

        Dim _ClsDBManager As New ClassDbFunctions
        Dim cmd As New OleDbCommand
        Dim oleConn As New OleDbConnection()
        Dim _sSql As String = ""

        Try
            oleConn.ConnectionString = cls.GetConnectionString()
            oleConn.Open()
            cmd.Connection = oleConn
            ' oleTrans is assigned here. If opening the connection fails first, it is still
            ' Nothing, which is why the Catch checks it before rolling back.
            oleTrans = oleConn.BeginTransaction()
            cmd.Transaction = oleTrans

            If (DialDTO.DBC_BOOKCANCEL = "Y") Then
                _sSql = " UPDATE DIALYSISBOOKING "
                _sSql = _sSql & "SET   "
                _sSql = _sSql & "       DBC_BOOKCANCEL    = ?, "
                _sSql = _sSql & "       DBC_REMARKS   = ?, "
                _sSql = _sSql & "       US_CODE        =?, "
                _sSql = _sSql & "       DBD_EDITDATE     = SYSDATE "
                ' The booking serial is written into the text as a literal. The three "?" bind, in
                ' order, to the cancel flag, remarks and user code added below.
                _sSql = _sSql & " WHERE  DBN_SLNO        =" & DialDTO.DBN_SLNO & " "
                cmd.CommandText = _sSql
                cmd.Parameters.AddWithValue("?", CStr(DialDTO.DBC_BOOKCANCEL))
                cmd.Parameters.AddWithValue("?", DialDTO.DBC_REMARKS.Trim())
                cmd.Parameters.AddWithValue("?", DialDTO.UserCode.Trim())
                cmd.ExecuteNonQuery()
                oleTrans.Commit()
                oleConn.Close()
                Return True
            End If

        Catch ex As Exception
            ' The transaction is rolled back only if it was actually started. The failure is then
            ' logged and reported as False.
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            cmd.Dispose()
            oleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns display-ready appointment rows with readable column aliases, leaving out cancelled
    ''' bookings. A non-empty Bk_Slno limits the result to that booking serial. On error it returns
    ''' Nothing.
    ''' </summary>
    Public Function GetAppointmentDetailsByBookNo(ByVal Bk_Slno As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim filter As String = ""
        Dim cls As New AppSettings
        Dim cmd As New OleDbCommand
        Dim oleConn As New OleDbConnection()
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSql_past As String = ""
        Dim l_count As Integer = 0
        Dim dtblAppointmentDetails As DataTable
        Try
            oleConn.ConnectionString = cls.GetConnectionString()
            oleConn.Open()
            cmd.Connection = oleConn
            sSql = "         SELECT DBD_BOOKDATE,"
            sSql = sSql & "        DBC_EMERGENCYMARK,"
            sSql = sSql & "        DIALYSISBOOKING.PT_NO ""Patient Id"","
            ' Any dots in the alias are stripped and exactly one is added back. For example, "Mr."
            ' and "jane roe" give "Mr.Jane Roe".
            sSql = sSql & "        INITCAP (replace(salutation.sac_alias,'.','')|| '.'||dbc_ptname) ""Patient Name"","

            sSql = sSql & "        DECODE (DBC_PTSEX,  'M', 'Male',  'F', 'Female') ""Gender"","
            ' Age is shown in the largest non-zero unit. For example, year 5 gives "5 Yrs". Year 0
            ' and month 3 give "3 Months". Year 0, month 0 and day 12 give "12 Days".
            sSql = sSql & "        DECODE ("
            sSql = sSql & "           NVL (DBN_PTYEARAGE, 0),"
            sSql = sSql & "           0, DECODE (NVL (DBN_PTMONTHAGE, 0),"
            sSql = sSql & "                      0, NVL (DBN_PTDAYAGE, 0) || ' Days',"
            sSql = sSql & "                      DBN_PTMONTHAGE || ' Months'),"
            sSql = sSql & "           DBN_PTYEARAGE || ' Yrs')"
            sSql = sSql & "           ""Age"","
            sSql = sSql & "        INITCAP ("
            ' In Oracle '' is NULL, so each address line that is present is followed by a space,
            ' and a missing line contributes nothing.
            sSql = sSql & "           DECODE (NVL (DBC_PTADD1, ''), '', '', DBC_PTADD1 || ' ')"
            sSql = sSql & "           || DECODE (NVL (DBC_PTADD2, ''), '', '', DBC_PTADD2 || ' '))"
            sSql = sSql & "           ""Address"","
            sSql = sSql & "        INITCAP (DOCTOR.DOC_NAME) ""Consult Doctor"","
            sSql = sSql & "        INITCAP (REFHOSP.RHC_DESC) ""Reference Hospital"","
            sSql = sSql & "        INITCAP (REFDOCTOR.DOC_NAME) ""Reference Doctor"","
            sSql = sSql & "         INITCAP (EQUIPMENTS.EQ_NAME) ""Equipment"","
            sSql = sSql & "        INITCAP (EQUIPMENT_TYPES.EQ_TYPE) ""Equipment Type"","
            sSql = sSql & "        DBC_PTMOBILE ""Mobile"","
            ' DECODE treats NULL as matching NULL. A NULL booking status therefore falls through
            ' to DBC_MARK: 'Y' shows 'Arrived', NULL shows 'Non Show', and any other mark gives
            ' NULL.
            sSql = sSql & "              DECODE (DBC_BOOKSTATUS,"
            sSql = sSql & "                'A', 'Arrived',"
            sSql = sSql & "                 'C', 'Completed',"
            sSql = sSql & "                 '', DECODE (DBC_MARK,  'Y', 'Arrived',  '', 'Non Show'))"
            sSql = sSql & "           ""Status"","
            sSql = sSql & "        TO_CHAR (DBD_BOOKFRMTIME, 'HH:MI:SS AM') ""From"","
            sSql = sSql & "        TO_CHAR (DBD_BOOKTOTIME, 'HH:MI:SS AM') ""To"","
            sSql = sSql & "        DBC_REMARKS,"
            sSql = sSql & "        DBD_COMPLETEDTIME ""Completed Time"","
            sSql = sSql & "        USERS.USC_NAME ""User"","

            sSql = sSql & "      D.IP_NO, "
            ' The bed number comes from the inpatient admission for the visit's IP_NO. It is NULL
            ' when there is no admission, and Oracle raises an error if the subquery returns more
            ' than one row.
            sSql = sSql & "       (SELECT BED.BDC_NO "
            sSql = sSql & "          FROM bed, ipadmiss "
            sSql = sSql & "         WHERE BED.BD_CODE = IPADMISS.BD_CODE AND IPADMISS.IP_NO = D.IP_NO) "
            sSql = sSql & "          BDC_NO "
            sSql = sSql & "   FROM DIALYSISBOOKING,"
            sSql = sSql & "        EQUIPMENTS,"
            sSql = sSql & "        EQUIPMENT_TYPES,"
            sSql = sSql & "        REFDOCTOR,"
            sSql = sSql & "        REFHOSP,"
            sSql = sSql & "        DOCTOR,"
            sSql = sSql & "        SALUTATION,"
            sSql = sSql & "        dialysis_prescription DP,"
            sSql = sSql & "        USERS,"
            sSql = sSql & "        DIALYSISVISIT D"
            sSql = sSql & "  WHERE     USERS.US_CODE(+) = DIALYSISBOOKING.US_CODE"
            sSql = sSql & "        AND SALUTATION.SA_CODE(+) = DIALYSISBOOKING.SA_CODE"
            sSql = sSql & "        AND EQUIPMENTS.EQ_CODE = DIALYSISBOOKING.EQ_CODE"
            sSql = sSql & "        AND EQUIPMENT_TYPES.EQ_TYPE_CODE(+) = DIALYSISBOOKING.EQ_TYPE_CODE"
            sSql = sSql & "        AND REFDOCTOR.DO_CODE(+) = DIALYSISBOOKING.DBC_REFDOCODE"
            sSql = sSql & "        AND REFHOSP.RH_CODE(+) = DIALYSISBOOKING.RH_CODE"
            sSql = sSql & "        AND DOCTOR.DO_CODE = DP.DO_CODE"
            sSql = sSql & "        AND DP.DP_SLNO = D.DP_SLNO"
            sSql = sSql & "        AND D.DV_SLNO = DIALYSISBOOKING.DV_SLNO(+)"
            ' NVL keeps bookings with no cancel flag, and visits with no booking row, instead of
            ' discarding them as NULL comparisons.
            sSql = sSql & "        AND NVL (DIALYSISBOOKING.dbc_BOOKCANCEL, 'N') <> 'Y'"

            ' The single parameter is added before any filter text. A filter that adds its own "?"
            ' placeholders would need values after this one.
            If (Bk_Slno <> "") Then
                sSql = sSql & " AND DIALYSISBOOKING.DBN_SLNO=? "
                cmd.Parameters.AddWithValue("?", Bk_Slno)
            End If

            ' The filter is appended untrimmed and directly after "<> 'Y'". It must start with a
            ' space and a conjunction.
            If (_sFilter <> "") Then
                sSql = sSql & _sFilter
            End If

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            oleConn.Close()

            Return dt

        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-row DataTable with ADVANCEAMOUNT. For an outpatient, an empty IpNo selects the
    ''' OPADVANCE balance of the patient at the session hospital. Otherwise it sums the admission's
    ''' IPADVANCE receipts less refunds. Both queries leave out rows marked 'C', and a missing
    ''' cancel flag counts as not cancelled.
    ''' </summary>
    Public Function GetAdvanceAmountforPatient(ByVal PatientNo As String, ByVal IpNo As String) As DataTable
        Dim cls As New AppSettings
        Dim oleConn As New OleDbConnection
        Dim oleCmd As New OleDbCommand
        Dim _sSql As String = ""
        Dim dt As New DataTable

        Try
            oleConn.ConnectionString = cls.GetConnectionString()
            oleConn.Open()
            oleCmd.Connection = oleConn


            ' A Nothing IpNo also compares equal to "" in VB and takes the outpatient branch.
            If (IpNo = "") Then
                ' The balance is taken per receipt as amount minus refund minus settled. For
                ' example, 1000, 200 and 300 leave 500. NVL sits inside SUM, so a receipt with any
                ' NULL part counts as 0, and no matching receipts at all gives DBNull.
                _sSql = _sSql & "                 SELECT SUM(NVL(((ARN_AMOUNT - ARN_REFUND) - ARD_SETTLED),0)) ADVANCEAMOUNT"
                _sSql = _sSql & "  FROM OPADVANCE"
                _sSql = _sSql & "  WHERE PT_NO =?"
                _sSql = _sSql & "  AND MH_CODE =? and nvl(ARC_CANCEL,'Y') <>'C'"
                oleCmd.Parameters.AddWithValue("?", PatientNo.Trim())
                ' A missing "HoCode" session value makes CStr return Nothing, which is then bound
                ' as an empty string.
                oleCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            Else
                ' Here NULL refunds count as 0, and the outer NVL returns 0 when there are no
                ' receipts. For example, receipts 1000 with refund 100 and 500 with no refund give
                ' 1400.
                _sSql = " SELECT (NVL(SUM(ARN_AMOUNT - NVL(ARN_REFUND,0)), 0)) ADVANCEAMOUNT "
                _sSql = _sSql & "  FROM IPADVANCE "
                _sSql = _sSql & " WHERE IP_NO = ? and nvl(ARC_CANCEL,'Y')<>'C' "
                oleCmd.Parameters.AddWithValue("?", IpNo)
            End If

            oleCmd.CommandText = _sSql
            Using dr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oleConn.Close()
            Return dt

        Catch ex As Exception
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' Close is repeated here so the connection is closed on the error path too. Closing an
            ' already closed OleDbConnection does nothing.
            oleConn.Close()
            oleCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function


End Class
