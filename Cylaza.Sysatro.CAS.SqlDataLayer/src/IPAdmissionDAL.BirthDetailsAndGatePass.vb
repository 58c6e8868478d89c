' Reads inpatient data for birth registration and gate-pass screens from an Oracle database
' through OleDb: child admission details, birth doctors, still-birth records, mandatory-field
' settings, open admissions for a patient and a filtered inpatient list. Each method opens its own
' connection from AppSettings, binds values to positional "?" markers, loads the result into a
' DataTable or scalar and disposes the command and connection in Finally. No state is shared
' between methods, so they can be called in any order. Failures are written through SaveTextToFile
' with the method name and the current request URL. Some lookups also read the hospital code from
' the web session.
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Returns the admission row for the child of birth serial Slno, or Nothing after logging if
    ''' the query fails. Null arguments are bound as empty strings, and no row comes back unless the
    ''' child has an open room allocation.
    ''' </summary>
    Public Function loadChildAdmDetails(ByVal Slno As String, ByVal ipno As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim stQuery As String = ""
        Dim Dtrec As New DataTable
        Dim obj As New AppSettings

        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            cmd.Connection = _ConStr

            stQuery = " select IPADMISS.IPC_ADMITDOCODE AdmDoctor, "
            stQuery += "            DOCTOR.DOC_NAME, "
            ' IPD_DATE comes back as text in a 12-hour clock with an AM/PM marker, not as a date,
            ' so callers parse or show it as a string.
            stQuery += "       IPADMISS.IPC_ADMITTYPCODE AdmissionType,IPADMISS.DO_CODE, to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy hh:mi:ss AM')IPD_DATE , "
            stQuery += "       ADMISSIONTYPE.ADC_DESCRIPTION, "
            stQuery += "       BED.BDC_NO,BED.BD_CODE,rmall.RMC_RTCODE,ROOMTYPE.RTC_ALIAS,ADMNREASON.RSC_DESC,IPADMISS.IPC_DIAGNOSIS,IPADMISS.RS_CODE,ROOMTYPE.RC_CODE  "
            stQuery += "       from ipadmiss,BRITHREGDETL,DOCTOR,ADMISSIONTYPE,BED,RMALL,ROOMTYPE,admnreason "
            ' OleDb ignores parameter names and fills the "?" markers by position, so the two
            ' AddWithValue calls below must stay in this order: serial number first, then IP
            ' number.
            stQuery += "       where   BRITHREGDETL.BR_SLNO = ?  AND IPADMISS.IP_NO(+) = ?   and ADMISSIONTYPE.AD_CODE=IPADMISS.IPC_ADMITTYPCODE "
            stQuery += "     AND  IPADMISS.DO_CODE=DOCTOR.DO_CODE "
            stQuery += "     and ADMISSIONTYPE.AD_CODE=IPADMISS.IPC_ADMITTYPCODE "
            stQuery += "     and IPADMISS.BD_CODE=BED.BD_CODE "
            ' Only the RMALL row with no release date and no release type counts as the current
            ' bed allocation. Once the child's room is released the row drops out and the table
            ' comes back empty.
            stQuery += "    and RMALL.RMD_RELESEDATE is null "
            stQuery += "   and RMALL.RMC_RELESETYPE is null "
            ' The room type is reached through the child's own IP number on the birth record, not
            ' through the IPADMISS row, so both must refer to the same stay for the row to appear.
            stQuery += "     and RMALL.IP_NO=BRITHREGDETL.CHILD_IPNO "
            stQuery += "     and ROOMTYPE.RT_CODE=RMALL.RMC_RTCODE and IPADMISS.RS_CODE=ADMNREASON.RS_CODE "
            cmd.CommandText = stQuery
            cmd.Parameters.AddWithValue("@slno", If(Slno, ""))
            cmd.Parameters.AddWithValue("@ipno", If(ipno, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dtrec.Load(dr)
            End Using
            Return Dtrec
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so this method expects to run within a
            ' web request.
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the doctors registered against one birth serial, each joined to DOCTOR for the name.
    ''' Rows whose doctor code has no DOCTOR entry are left out by the inner join.
    ''' </summary>
    Public Function loadBirthDoctor(ByVal slNo As String) As Object
        Dim obj As New AppSettings()
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim stQuery As String = ""
        Dim Dtrec As New DataTable
        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            cmd.Connection = _ConStr
            ' rownum numbers the rows from 1 in the order Oracle returns them, giving a display
            ' serial rather than a stored key.
            stQuery = " SELECT rownum Slno, BRITHREGDOC.BR_SLNO,    "
            ' The doctor code is returned twice, as DO_CODE and DO_CODE_Old. One column can change
            ' in the DataTable while the other keeps the value as loaded.
            stQuery += "         BRITHREGDOC.DO_CODE,BRITHREGDOC.DO_CODE DO_CODE_Old, "
            stQuery += "            BRITHREGDOC.BDC_MHCODE, "
            stQuery += "            DOCTOR.DOC_NAME "
            stQuery += "    FROM BRITHREGDOC,doctor   "
            stQuery += "   WHERE BRITHREGDOC.BR_SLNO = ? and BRITHREGDOC.DO_CODE=DOCTOR.DO_CODE "
            cmd.CommandText = stQuery
            cmd.Parameters.AddWithValue("@slno", If(slNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dtrec.Load(dr)
            End Using

            Return Dtrec

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads still-birth records for one birth serial, with sex, cause, doctor and ICD code with
    ''' its category. It returns Nothing after logging a failure.
    ''' </summary>
    Public Function loadStillBirth(ByVal slNo As String) As Object
        Dim obj As New AppSettings()
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim stQuery As String = ""
        Dim Dtrec As New DataTable
        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            cmd.Connection = _ConStr
            stQuery = " SELECT rownum Slno,stillbrithregdetl.BR_SLNO,  "
            stQuery += "      to_char(stillbrithregdetl.BRD_DATE,'dd/MM/yyyy hh:mi:ss AM') BRD_DATE,"
            ' DECODE maps 'M', 'F', 'T' and 'O' to words, and any other code, including null,
            ' falls to the final default 'Other'.
            stQuery += "       DECODE (stillbrithregdetl.BRC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other','Other') Sex, "
            stQuery += "         stillbrithregdetl.BR_CAUSE CauseOfDeath, "
            stQuery += "       stillbrithregdetl.DO_CODE DoctorCode, "
            stQuery += "       DOCTOR.DOC_NAME DeathEntered, "
            stQuery += "       icdscodes.it_code,    "
            stQuery += "       ICDSCODES.ICC_DESC IcdCodes, "
            stQuery += "       ICDSCATEGORY.ITC_DESC Category, "
            stQuery += "       ICDSCATEGORY.IT_CODE CategoryCode, "
            stQuery += "         stillbrithregdetl.IC_CODE IcdCodesCode,    "
            stQuery += "          STILLBRITHREGDETL.STC_MHCODE     "
            stQuery += "FROM  stillbrithregdetl,doctor,brithregdoc,icdscodes,icdscategory "
            ' The join goes through BRITHREGDOC on the serial, so a birth with two registered
            ' doctors yields each still-birth record twice, once per doctor. DeathEntered is that
            ' doctor's name.
            stQuery += "where brithregdoc.BR_SLNO=stillbrithregdetl.BR_SLNO and "
            stQuery += "      doctor.do_code=brithregdoc.do_code and "
            ' The ICD code and its category are inner joins, so a record without a matching ICD
            ' code or category does not appear.
            stQuery += "      icdscodes.IC_CODE= stillbrithregdetl.IC_CODE and "
            stQuery += "      stillbrithregdetl.BR_SLNO=(?) and "
            stQuery += "        ICDSCODES.IT_CODE=ICDSCATEGORY.IT_CODE"
            cmd.CommandText = stQuery
            cmd.Parameters.AddWithValue("@slno", If(slNo, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dtrec.Load(dr)
            End Using

            Return Dtrec

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns IPC_OPCOUNTERCODE for the given hospital code, or an empty string when no row
    ''' matches.
    ''' </summary>
    Public Function GetIpParamoutlet(Optional ByVal mhcode As String = "") As String
        Dim objAppSett As New AppSettings()
        Dim oCon As New OleDbConnection()
        Dim ocmd As New OleDbCommand()
        Dim stQuery As String = ""
        Try
            oCon.ConnectionString = objAppSett.GetConnectionString()
            oCon.Open()
            ocmd.Connection = oCon
            stQuery = " select IPC_OPCOUNTERCODE from ipparam where mh_code =? "
            ocmd.CommandText = stQuery
            ocmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            ' Concatenating "" turns a missing scalar into an empty string, so callers get text
            ' instead of Nothing when there is no row.
            Dim outlet As String = ocmd.ExecuteScalar() & ""
            oCon.Close()
            Return outlet
        Catch ex As Exception
            ' After a logged failure there is no Return in this branch, so the function ends and
            ' returns Nothing, the String default.
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            oCon.Dispose()
        Finally
            oCon.Dispose()
            ocmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches the MDC_REQ setting for one IP-module field at the session's hospital. With no field
    ''' name, it returns MDC_REQ from the first IP-module row of any field and hospital.
    ''' </summary>
    Public Function GetdetailsforMANDTBirthEntry(Optional ByVal field As String = "") As String
        Dim obj As New AppSettings
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim dt As New DataTable
        Dim strQuery As String = ""

        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            cmd.Connection = _ConStr
            strQuery = "select MDC_REQ from MANDATORYFIELDS where MDC_MODULE='IP'  "
            If field <> "" Then
                ' rownum=1 keeps the scalar to a single row even when the same field is set more
                ' than once for a hospital.
                strQuery &= " AND MDC_FIELD=?  AND MDC_MHCODE=? and rownum=1 "
                cmd.Parameters.AddWithValue("@field", field)
                ' The hospital code comes from Session("HoCode"), and & "" makes a missing session
                ' value an empty string, which matches no row.
                cmd.Parameters.AddWithValue("@mhcode", HttpContext.Current.Session("HoCode") & "")
            End If

            cmd.CommandText = strQuery
            ' ExecuteScalar gives Nothing when no row matches, so an unconfigured field returns
            ' Nothing to the caller.
            Dim value As String = cmd.ExecuteScalar()
            _ConStr.Close()
            Return value

        Catch ex As Exception
            ' Failures are logged here and return an empty string, unlike the Nothing
            ' returned for no match.
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns one row with seven columns, one per BIRTH ENTRY field, each holding that field's
    ''' MDC_REQ for the session's hospital. A field with no setting yields a null in its column.
    ''' </summary>
    Public Function GetMandatoryDetailsBirthEntry() As DataTable

        Dim obj As New AppSettings
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim dt As New DataTable
        Dim strQuery As String = ""

        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            cmd.Connection = _ConStr
            ' Each column is a scalar subquery, so Oracle raises an error if a field is configured
            ' more than once for the same hospital and screen. The Catch below then rethrows it.
            strQuery = " select (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY' and MDC_FIELD='brc_regno' AND MDC_MHCODE=?)  brc_regno, "
            strQuery &= " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY'  and MDC_FIELD='brn_pregduration' AND MDC_MHCODE=?)  brn_pregduration, "
            strQuery &= " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY'  and MDC_FIELD='pr_code' AND MDC_MHCODE=?)  pr_code, "
            strQuery &= " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY' and MDC_FIELD='gv_code' AND MDC_MHCODE=?)  gv_code, "
            strQuery &= " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY' and MDC_FIELD='brd_reportdt' AND MDC_MHCODE=?)  brd_reportdt, "
            strQuery &= " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY' and MDC_FIELD='brn_apgarscore' AND MDC_MHCODE=?)  brn_apgarscore, "
            strQuery &= " (select MDC_REQ from  MANDATORYFIELDS Where MDC_MODULE = 'IP' and MDC_SCREEN='BIRTH ENTRY' and MDC_FIELD='ipc_admittypcode' AND MDC_MHCODE=?)  ipc_admittypcode "
            ' Selecting from dual makes the query return exactly one row, whatever the subqueries
            ' find.
            strQuery &= " from dual "
            cmd.CommandText = strQuery
            ' Each of the seven subqueries has its own positional "?", so the same hospital code
            ' is bound seven times. The count must match the number of "?" markers in the query.
            For i As Integer = 1 To 7
                cmd.Parameters.AddWithValue("@mhcode" & i, HttpContext.Current.Session("HoCode") & "")
            Next

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            _ConStr.Close()
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            ' Unlike the other methods here, a failure is rethrown wrapped in a new exception
            ' after logging, so callers must handle it.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the patient's admissions that have no discharge date, with nurse station, doctor
    ''' name and bed number. An admission whose bed or doctor code has no match is left out by the
    ''' inner joins.
    ''' </summary>
    Public Function gatePassPatientFetch(ByVal ptno As String) As DataTable
        Dim obj As New AppSettings
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim dt As New DataTable
        Dim strQuery As String = ""

        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            cmd.Connection = _ConStr
            strQuery = " SELECT  IPADMISS.PT_NO , "
            strQuery &= "          IPADMISS.IP_NO , "
            strQuery &= "          IPADMISS.RS_CODE , "
            strQuery &= "          IPADMISS.DO_CODE , "
            strQuery &= "          IPADMISS.IPD_DISC , "
            strQuery &= "          IPADMISS.IPC_STATUS , "
            strQuery &= "          IPADMISS.IPD_DATE , "
            strQuery &= "          IPADMISS.SA_CODE , "
            strQuery &= "          IPADMISS.PTC_PTNAME , "
            strQuery &= "          IPADMISS.PTC_LOADD1 , "
            strQuery &= "          IPADMISS.PTC_LOADD2 , "
            strQuery &= "          IPADMISS.PTC_LOADD3 , "
            strQuery &= "          IPADMISS.PTC_LOADD4 , "
            strQuery &= "          IPADMISS.PTC_LOPIN , "
            strQuery &= "          IPADMISS.PTC_LOPHONE , "
            strQuery &= "          IPADMISS.PTC_SEX , "
            strQuery &= "          IPADMISS.PTD_DOB , "
            strQuery &= "          IPADMISS.PTN_YEARAGE , "
            strQuery &= "          IPADMISS.PTN_MONTHAGE , "
            strQuery &= "          IPADMISS.PTN_DAYAGE , "
            strQuery &= "          IPADMISS.RE_CODE , "
            strQuery &= "          IPADMISS.PTC_RELATION , "
            strQuery &= "          IPADMISS.BD_CODE , "
            strQuery &= "          IPADMISS.PTC_TYPE , "
            strQuery &= "          IPADMISS.IP_NO , "
            strQuery &= "          IPADMISS.US_CODE , "
            strQuery &= "          IPADMISS.RC_CODE , "
            strQuery &= "          IPADMISS.DMC_SLNO , "
            strQuery &= "          IPADMISS.DMD_DATE, "
            strQuery &= "          BED.NS_CODE,DOC_NAME,BED.bdc_no "
            strQuery &= "        FROM IPADMISS,BED,DOCTOR "
            strQuery &= "        WHERE ( IPADMISS.PT_NO = ? )   and "
            strQuery &= "                  (BED.BD_CODE = IPADMISS.BD_CODE) AND "
            ' IPD_DISC is null only while the patient has not been discharged, so a discharged
            ' patient returns an empty table.
            strQuery &= "IPADMISS.DO_CODE=DOCTOR.DO_CODE and IPADMISS.IPD_DISC is null "
            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("@ptno", If(ptno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            _ConStr.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds an inpatient search for one hospital from optional filters. An empty string or
    ''' default date leaves that filter out. It returns Nothing after logging a failure.
    ''' </summary>
    Public Function GetIPListSearch(ByVal ptno As String, ByVal ChkPList As String, ByVal dcname As String, ByVal cusname As String, ByVal insname As String, ByVal ptname As String, ByVal phn As String, ByVal admfrom As DateTime, ByVal admto As DateTime, ByVal mhcode As String) As DataTable

        Dim obj As New AppSettings
        Dim cmd As New OleDbCommand
        Dim _ConStr As New OleDbConnection
        Dim stQuery As String = ""
        Dim clinicaluser As String = ""
        Dim Dt As New DataTable
        Try
            _ConStr.ConnectionString = obj.GetConnectionString()
            _ConStr.Open()
            clinicaluser = obj.GetClinicalUser()
            cmd.Connection = _ConStr
            ' The joined rows are wrapped in the subquery "searchful", and every optional filter
            ' below applies to its columns after the outer joins have been resolved.
            stQuery = " select * from  (SELECT ipadmiss.ipd_date,  "
            stQuery &= "       ipadmiss.pt_no,  "
            stQuery &= "       ipadmiss.ip_no,  "
            stQuery &= "       ipadmiss.ptc_ptname,  "
            stQuery &= "       (select nvl(sac_alias,'')sac_alias from salutation where sa_code=ipadmiss.sa_code) sacalias,     "
            ' The nvl calls wrap columns of outer-joined tables, so an admission with no
            ' insurance, scheme or customer still appears, with those columns filled from nvl.
            stQuery &= "       nvl(insurancemaster.inc_desc,'')inc_desc,  "
            stQuery &= "       nvl(insurancemaster.in_code,'')in_code,  "
            stQuery &= "       nvl(customer.cuc_name,'')cuc_name,  "
            stQuery &= "       nvl(customer.cu_code,'')cu_code,  "
            stQuery &= "       nvl(schememast.scc_desc,'')scc_desc,  "
            stQuery &= "       nvl(doctor.doc_name,'')doc_name,  "
            stQuery &= "       nvl(doctor.do_code,'')do_code,  "
            stQuery &= "       ipadmiss.ipc_status,  "
            stQuery &= "       IPADMISS.ptc_loadd1,  "
            stQuery &= "       IPADMISS.ptc_loadd2,  "
            stQuery &= "       IPADMISS.ptc_loadd3,  "
            stQuery &= "       IPADMISS.ptc_loadd4,  "
            stQuery &= "       IPADMISS.ptc_lophone,  "
            stQuery &= "       IPADMISS.ptc_lopin  "
            stQuery &= "  FROM ipadmiss,  "
            stQuery &= "       insurancemaster,  "
            stQuery &= "       schememast,  "
            stQuery &= "       doctor,  "
            stQuery &= "       patinsurance,  "
            stQuery &= "       customer,  "
            stQuery &= "       Patient  "
            stQuery &= " WHERE     insurancemaster.in_code(+) = patinsurance.in_code  "
            stQuery &= "       AND patinsurance.INS_SLNO(+) = ipadmiss.INS_SLNO  "
            stQuery &= "       AND ipadmiss.sc_code = schememast.sc_code(+)  "
            ' Any non-empty ChkPList limits the list to admissions whose status is 'N' or null.
            ' nvl turns a null status into 'N'.
            If (ChkPList <> "") Then
                stQuery &= "        AND NVL(IPADMISS.IPC_STATUS,'N') = 'N' "
            End If
            stQuery &= "       AND ipadmiss.do_code = doctor.do_code  "
            stQuery &= "       AND ipadmiss.CU_CODE = customer.CU_CODE(+)  "
            stQuery &= "       AND ipadmiss.IPC_MHCODE  = ? "
            ' The hospital code is the first "?" in the text, so it is bound first. Each optional
            ' parameter below is added right where its "?" is appended, which keeps names and
            ' positions in step.
            cmd.Parameters.AddWithValue("@mhcode", If(mhcode, ""))
            stQuery &= "       AND patient.pt_no = ipadmiss.pt_no  order by ipadmiss.ipd_date) searchful where searchful.IP_NO is not null "

            ' A DateTime compared with Nothing is compared with DateTime.MinValue, so passing the
            ' default value skips the date bound. The dates go into the SQL text as literals, not
            ' as parameters, so they add no "?" markers.
            If admfrom <> Nothing Then
                ' The time part is replaced, so 14:30 on a day becomes 00:00:00 here and
                ' 23:59:59 for admto, covering both whole days.
                stQuery &= "     and searchful.ipd_date >= to_date('" + admfrom.Date.ToString("dd/MM/yyyy 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
            End If
            If admto <> Nothing Then
                ' Formatting with InvariantCulture fixes day, month and year order to match the
                ' to_date mask, whatever the server culture is.
                stQuery &= "        and searchful.ipd_date <= to_date('" + admto.Date.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
            End If


            If ptno <> "" Then
                stQuery &= "      AND searchful.pt_no=? "
                ' Apostrophes are removed before binding, so a stored patient number containing an
                ' apostrophe will not match.
                cmd.Parameters.AddWithValue("@ptno", ptno.Replace("'", ""))
            End If

            If dcname <> "" Then
                stQuery &= "        AND searchful.DO_CODE = ? "
                cmd.Parameters.AddWithValue("@dcname", dcname)
            End If
            If cusname <> "" Then
                stQuery &= "        AND searchful.CU_CODE = ? "
                cmd.Parameters.AddWithValue("@cusname", cusname)
            End If
            If insname <> "" Then
                stQuery &= "        AND searchful.IN_CODE = ? "
                cmd.Parameters.AddWithValue("@insname", insname)
            End If
            If ptname <> "" Then
                stQuery &= "        AND  upper(searchful.PTC_PTNAME) like ?"
                ' The name is upper-cased with "%" appended, so "smi" becomes "SMI%" and matches
                ' any name starting with it, case-insensitively, through the upper() call in the
                ' SQL.
                cmd.Parameters.AddWithValue("@ptname", ptname.ToUpper().Replace("'", "") & "%")
            End If
            If phn <> "" Then
                stQuery &= "        AND searchful.PTC_LOPHONE=? "
                cmd.Parameters.AddWithValue("@phn", phn.Replace("'", ""))
            End If

            ' The command text is set only after all conditional fragments are appended, because
            ' the parameter list must line up with the final set of "?" markers.
            cmd.CommandText = stQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using
            _ConStr.Close()
            Return Dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType().Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _ConStr.Dispose()
        End Try

    End Function
End Class
