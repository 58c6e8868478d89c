' Reads patient and in-patient admission data from an Oracle database over OleDb for the admission
' screens. Each function opens its own connection from AppSettings, builds SQL text with
' positional "?" markers and adds values in the same order, then runs it. On failure each function
' logs through SaveTextToFile and returns a fallback value instead of throwing. The functions
' share no state; GetPatientById also reads "hoCode" from the current ASP.NET session, and the
' error logging reads the current request URL, so these calls expect to run inside a web request.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.DataLayer
Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the patient's details as a DataTable, or Nothing on any error. Type "IP" (exact,
    ''' case-sensitive) joins the IPADMISS admission rows, so the result carries bed, admission date
    ''' and the admission's scheme. Any other Type reads scheme and visit data from PATIENT alone,
    ''' and can add the names of the requested and requesting doctors.
    ''' </summary>
    Public Function GetPatientById(ByVal PatientId As String, Optional ByVal Type As String = "", Optional ByVal IPNO As String = "", Optional ByVal VRQSLNO As String = "", Optional ByVal DocCode As String = "", Optional ByVal ReqDocCode As String = "") As DataTable
        Dim ApplicationSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dTable As New DataTable
        Dim strsql As String = ""
        Try
            ' The connection is created and owned by this call only, and is closed in every path
            ' by the Finally block.
            con.ConnectionString = ApplicationSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            If Type = "IP" Then
                strsql = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode,ptc_guardian,ptc_mothername,ptc_fathername,A.st_code,st.ST_DESC,"
                ' In the IP branch, registration date PTD_DATE is formatted as a date only. The
                ' other branch also appends a 12-hour time.
                strsql += "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO,nvl(to_char(A.PTD_DATE,'dd/mm/yyyy'),'') AS PTD_DATE, B.SAC_ALIAS PTC_TITLE,  "
                ' PtAge joins only the non-zero parts through decode. For example, 5 years, 0
                ' months and 3 days gives "5Y 3D " with a trailing space, and all three zero gives
                ' an empty value.
                strsql += "A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE, A.PTC_SEX PTC_SEX," &
                "nvl(to_char(A.PTD_DOB ,'dd/mm/yyyy'),'')  AS PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  " &
                "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge," &
                "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  " &
                "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "
                strsql += " A.PTC_PRADD1 PTC_PRADD1, "
                strsql += " A.PTC_PRADD2  PTC_PRADD2, "
                strsql += " A.PTC_PRADD3 PTC_PRADD3, "
                strsql += " A.PTC_PRADD4 PTC_PRADD4,A.CU_CODE, "
                strsql += " A.PTC_PRPIN PRPIN, A.PTC_KINCONTACTNO,"
                strsql += " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
                strsql += " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
                strsql += " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,L.BGC_ALIAS BLGROUP,A.PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
                strsql += "A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  " & _
                "D.RLC_DESC RELIGION, nvl(to_char(A.PTD_RENW,'dd/mm/yyyy'),'') AS PTD_RENW,nvl(to_char(A.PTD_OLDRNW,'dd/mm/yyyy'),'') AS PTD_OLDRNW, F.USC_NAME UserName,  " & _
                " nvl(to_char(A.PTD_EDDATE,'dd/mm/yyyy'),'')  AS PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  " & _
                "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  " & _
                "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  " & _
                "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, " & _
                "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE," & _
                " K.REC_DESC KinRelation,"

                ' A scalar subquery yields the outer-joined doctor J's name only while that doctor
                ' is active and linked to the session's hospital code. Otherwise the value is
                ' null. If more than one row matches, Oracle raises an error, which ends in the
                ' catch block.
                strsql += "(SELECT J.DOC_NAME "
                strsql += "FROM DOCTOR, "
                strsql += "  DOCTOR_MULTI "
                strsql += "WHERE DOCTOR.DO_CODE        =A.PTC_LADOCODE "
                strsql += "AND DOCTOR.DOC_STATUS       ='Y' "
                strsql += "AND DOCTOR_MULTI.DOC_STATUS = 'Y' "
                strsql += "AND DOCTOR.DO_CODE          =DOCTOR_MULTI.DO_CODE "
                strsql += "AND DOCTOR_MULTI.MH_CODE    = ? "
                ' This is the first "?" in the IP query text, so it must be added before PatientId
                ' and IPNO. A missing session value becomes an empty string through & "".
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                strsql += ")LastVisitedDoctor, "

                strsql += " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION,A.PT_CODE as PTCODE,A.PTC_EMPID EmployeeID, "
                ' The cucname and LAST_VISITDATE subqueries are correlated on the patient row and
                ' add no parameters. LAST_VISITDATE here is the raw greatest VSD_DATE.
                strsql += "A.ptc_docname RefDoctor, A.ptc_hosname RefFrom, A.ptc_desig PtDesignation, A.PTC_PRADD5 PTC_PRADD5 ,P.BD_CODE bedcode,nvl(to_char(P.IPD_DATE,'dd/mm/yyyy'),'') AS ADMITDATE,A.PT_CODE, A.BG_CODE,A.PTC_PTTYPE,A.Ptc_Type,A.PTN_REGFEE,A.ptc_Inhouse,A.vsc_slno, A.PTC_CUSTAPPROVALNO, nvl(to_char(A.PTD_CUSTAPPROVALDT,'dd/mm/yyyy'),'') AS PTD_CUSTAPPROVALDT ,st.ST_DESC,P.sc_code, (select CUC_NAME from customer where customer.cu_code=A.cu_code) cucname,(select MAX(VSD_DATE) from  VISITMAST WHERE VISITMAST.PT_NO=A.PT_NO) LAST_VISITDATE, sc.SCC_DESC,  "

                strsql += " A.PTC_MLC "
                strsql += " FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O,IPADMISS P,state st,SCHEMEMAST sc  "
                strsql += "Where   "
                ' Oracle's (+) makes each lookup an outer join. The patient row survives when a
                ' code is null or has no match, and the looked-up description comes back null.
                strsql += " A.SA_CODE=B.SA_CODE(+)  "
                strsql += " and A.RG_CODE=C.RG_CODE(+)  "
                strsql += " and A.RL_CODE=D.RL_CODE(+)   "
                strsql += " and A.US_CODE=F.US_CODE(+)  "
                strsql += " and A.MS_CODE=G.MS_CODE(+)   "
                strsql += " and A.IS_CODE=H.IS_CODE(+)   "
                strsql += " and A.OC_CODE=I.OC_CODE(+)  "
                strsql += " and A.RE_CODE = K.RE_CODE(+)  "
                strsql += " and A.PTC_LADOCODE = J.DO_CODE(+) "
                strsql += " and A.BG_CODE = L.BG_CODE(+) "
                strsql += " and A.OR_CODE = O.OR_CODE(+) "
                strsql += " and E.HO_CODE(+) = A.PTC_MHCODE "
                ' IPADMISS is an inner join. A patient with no admission row gives an empty table.
                ' Several admissions with no IPNO give one row per admission.
                strsql += " and A.PT_NO = P.PT_NO "
                strsql += " and st.st_code(+) = A.st_code "
                strsql += " and P.sc_code = sc.sc_code(+) "
                strsql += " and A.PT_NO=? "
                cmd.Parameters.AddWithValue("?", PatientId & "")
                ' IPNO is optional. When it is empty, no admission filter is added and no extra
                ' parameter is bound.
                If IPNO <> "" Then
                    strsql += " and P.IP_NO=? "
                    cmd.Parameters.AddWithValue("?", IPNO)
                End If
            Else
                strsql = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode,ptc_guardian,ptc_mothername,ptc_fathername,A.st_code,st.ST_DESC,"
                ' This branch formats registration time as well as date, e.g. "dd/mm/yyyy hh:mi:ss
                ' AM".
                strsql += "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO, nvl(to_char(A.PTD_DATE,'dd/mm/yyyy hh:mi:ss AM'),'') AS PTD_DATE, B.SAC_ALIAS PTC_TITLE,  "
                strsql += "A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE, A.PTC_SEX PTC_SEX, nvl(to_char(A.PTD_DOB ,'dd/mm/yyyy'),'')  AS PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  " & _
                "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge," & _
                "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  " & _
                "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "
                strsql += "   A.PTC_PRADD1 PTC_PRADD1, "
                strsql += " A.PTC_PRADD2  PTC_PRADD2, "
                strsql += " A.PTC_PRADD3 PTC_PRADD3, "
                strsql += " A.PTC_PRADD4 PTC_PRADD4,A.CU_CODE, "
                strsql += " A.PTC_PRPIN PRPIN, A.PTC_KINCONTACTNO,"
                strsql += " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
                strsql += " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
                strsql += " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,L.BGC_ALIAS BLGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
                strsql += "A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  " & _
                "D.RLC_DESC RELIGION, nvl(to_char(A.PTD_RENW,'dd/mm/yyyy'),'') AS PTD_RENW, nvl(to_char(A.PTD_OLDRNW,'dd/mm/yyyy'),'') AS PTD_OLDRNW, F.USC_NAME UserName,  " & _
                "nvl(to_char(A.PTD_EDDATE,'dd/mm/yyyy'),'')  AS PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  " & _
                "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  " & _
                "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  " & _
                "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, " & _
                "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE," & _
                "K.REC_DESC KinRelation, "
                strsql += "(SELECT J.DOC_NAME "
                strsql += "FROM DOCTOR, "
                strsql += "  DOCTOR_MULTI "
                strsql += "WHERE DOCTOR.DO_CODE        =A.PTC_LADOCODE "
                strsql += "AND DOCTOR.DOC_STATUS       ='Y' "
                strsql += "AND DOCTOR_MULTI.DOC_STATUS = 'Y' "
                strsql += "AND DOCTOR.DO_CODE          =DOCTOR_MULTI.DO_CODE "
                strsql += "AND DOCTOR_MULTI.MH_CODE    = ? "
                ' This is the first marker of the non-IP query. Every later AddWithValue must
                ' follow the order in which markers appear in the text.
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                strsql += ")LastVisitedDoctor, "

                strsql += " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION,A.PT_CODE as PTCODE,A.PTC_EMPID EmployeeID, "
                strsql += "A.ptc_docname RefDoctor, A.ptc_hosname RefFrom, A.ptc_desig PtDesignation, A.PTC_PRADD5 PTC_PRADD5,"
                ' Both extra doctor columns are added only when all three values are non-empty.
                ' Otherwise ReqToDoctor and ReqByDoctor are absent from the DataTable, not null,
                ' so readers must check that the column exists. VRQSLNO is only tested here and is
                ' never bound.
                If VRQSLNO <> "" And DocCode <> "" And ReqDocCode <> "" Then

                    strsql += "(SELECT DOCTOR.DOC_NAME "
                    strsql += "FROM DOCTOR, "
                    strsql += "  DOCTOR_MULTI "
                    strsql += "WHERE DOCTOR.DOC_STATUS       ='Y' "
                    strsql += "AND DOCTOR_MULTI.DOC_STATUS = 'Y' "
                    strsql += "AND DOCTOR.DO_CODE          =DOCTOR_MULTI.DO_CODE "
                    strsql += "AND DOCTOR.DO_CODE          = ? "
                    ' Marker order inside this block is DocCode, hoCode, ReqDocCode, hoCode,
                    ' matching the four "?" in the two subqueries.
                    cmd.Parameters.AddWithValue("?", DocCode)
                    strsql += "AND DOCTOR_MULTI.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                    strsql += ")ReqToDoctor, "

                    strsql += "(SELECT DOCTOR.DOC_NAME "
                    strsql += "FROM DOCTOR, "
                    strsql += "  DOCTOR_MULTI "
                    strsql += "WHERE DOCTOR.DOC_STATUS       ='Y' "
                    strsql += "AND DOCTOR_MULTI.DOC_STATUS = 'Y' "
                    strsql += "AND DOCTOR.DO_CODE          =DOCTOR_MULTI.DO_CODE "
                    strsql += "AND DOCTOR.DO_CODE          = ? "
                    cmd.Parameters.AddWithValue("?", ReqDocCode)
                    strsql += "AND DOCTOR_MULTI.MH_CODE    = ? "
                    cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                    strsql += ")ReqByDoctor, "

                End If
                ' DO_CODE returns the patient's PTC_LADOCODE only when that doctor is active for
                ' the session hospital, and null otherwise. Its hoCode marker comes after the
                ' optional block, so the optional values are always bound before it.
                strsql += "(SELECT A.PTC_LADOCODE "
                strsql += "FROM DOCTOR, "
                strsql += "  DOCTOR_MULTI "
                strsql += "WHERE DOCTOR.DO_CODE        =A.PTC_LADOCODE "
                strsql += "AND DOCTOR.DOC_STATUS       ='Y' "
                strsql += "AND DOCTOR_MULTI.DOC_STATUS = 'Y' "
                strsql += "AND DOCTOR.DO_CODE          =DOCTOR_MULTI.DO_CODE "
                strsql += "AND DOCTOR_MULTI.MH_CODE    = ? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")
                strsql += ")DO_CODE, "
                ' Here LAST_VISITDATE is the greatest visit date, formatted as text. In the IP branch it is
                ' the greatest DATE value, so the two branches return different column types.
                strsql += "VSC_SLNO,RPC_SLNO,A.PT_CODE,A.PTC_PTTYPE,A.PTN_REGFEE,A.PTN_TOTAL,ptc_Inhouse,A.vsc_slno, A.PTC_CUSTAPPROVALNO,nvl(to_char(A.PTD_CUSTAPPROVALDT,'dd/mm/yyyy'),'') AS PTD_CUSTAPPROVALDT, A.st_code,st.ST_DESC,A.SC_CODE, (select CUC_NAME from customer where customer.cu_code=A.cu_code) cucname,(select NVL(TO_CHAR(MAX(VSD_DATE),'dd/mm/yyyy hh:mi:ss AM'),'') from  VISITMAST WHERE VISITMAST.PT_NO=A.PT_NO) LAST_VISITDATE,sc.SCC_DESC, "

                strsql += " A.PTC_MLC  "
                ' IPADMISS is not joined here, so the scheme is taken from the patient's own
                ' sc_code. A patient with no admission still returns a row.
                strsql += " FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O,state st,SCHEMEMAST sc "
                strsql += " Where   "
                strsql += " A.SA_CODE=B.SA_CODE(+)  "
                strsql += " and A.RG_CODE=C.RG_CODE(+)  "
                strsql += " and A.RL_CODE=D.RL_CODE(+)   "
                strsql += " and A.US_CODE=F.US_CODE(+)  "
                strsql += " and A.MS_CODE=G.MS_CODE(+)   "
                strsql += " and A.IS_CODE=H.IS_CODE(+)   "
                strsql += " and A.OC_CODE=I.OC_CODE(+)  "
                strsql += " and A.RE_CODE = K.RE_CODE(+)  "
                strsql += " and A.PTC_LADOCODE = J.DO_CODE(+) "
                strsql += " and A.BG_CODE = L.BG_CODE(+) "
                strsql += " and A.OR_CODE = O.OR_CODE(+) "
                strsql += " and E.HO_CODE(+) = A.PTC_MHCODE "
                strsql += " and st.st_code(+) = A.st_code "
                strsql += " and A.sc_code= sc.sc_code(+)  "
                ' PatientId is always the last marker in this branch. Without the doctor block the
                ' order is hoCode, hoCode, PatientId (3 values); with it, hoCode, DocCode, hoCode,
                ' ReqDocCode, hoCode, hoCode, PatientId (7 values).
                strsql += " and A.PT_NO=? "
                cmd.Parameters.AddWithValue("?", PatientId & "")
            End If
            cmd.CommandText = strsql
            ' DataTable.Load reads every row before the reader closes. The Using block closes the
            ' reader before the connection is closed below.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dTable.Load(dr)
            End Using
            con.Close()
            Return dTable
        Catch ex As Exception
            ' Returning Nothing instead of an empty table lets callers tell a failed query apart
            ' from a patient with no matching rows. Building the log text reads
            ' HttpContext.Current.Request, which needs a live request.
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the Return in the try block and the Return in the catch
            ' block, so the command and connection are disposed in every case.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function gen_ipadmission_no for a value from the current year and the
    ''' hospital code, and returns it as text. The catch block has no Return, so after an error the
    ''' function yields Nothing, which is VB's default for a String function.
    ''' </summary>
    Public Function FindInPatientNo(ByVal PatientCode As String, ByVal mhcode As String) As String
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim applicationSettings As New AppSettings
        Dim PatientId As String
        Dim sql As String = ""
        Try

            con.ConnectionString = applicationSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Selecting from dual runs the function once and yields a single value, which
            ' ExecuteScalar reads.
            sql = " select gen_ipadmission_no(?,?) from dual "
            ' The year comes from the web server's clock as a four-digit string, not from the
            ' database server.
            cmd.Parameters.AddWithValue("?", System.DateTime.Now.Year.ToString)
            cmd.Parameters.AddWithValue("?", mhcode & "")
            cmd.CommandText = sql

            ' ExecuteScalar returns Object, and the assignment converts it to String implicitly.
            PatientId = cmd.ExecuteScalar()

            Return PatientId
        Catch ex As Exception
            applicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Passes the patient number and hospital code to the database check CHK_IPNO_DUPL and returns
    ''' its text result. It returns Nothing if the call fails.
    ''' </summary>
    Public Function VaildateIpNumberDuplication(ByVal _Pt_No As String, ByVal MhCode As String) As String
        Dim applicationSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim s As String = ""
        Dim sql As String = ""
        Try

            con.ConnectionString = applicationSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' NVL turns a null result from CHK_IPNO_DUPL into 'Y', so callers see 'Y' both for
            ' that value and for a null.
            sql = "SELECT NVL(CHK_IPNO_DUPL(?,?),'Y') FROM DUAL"
            cmd.Parameters.AddWithValue("?", _Pt_No & "")
            cmd.Parameters.AddWithValue("?", MhCode & "")

            cmd.CommandText = sql
            s = cmd.ExecuteScalar()
            Return s


        Catch ex As Exception
            applicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reports open room blockings for a patient as text. The result is the count for the first
    ''' returned bed and slot group; when the patient has no open blocking, ExecuteScalar yields
    ''' Nothing. On error it returns an empty string, so callers can tell these two cases apart.
    ''' </summary>
    Public Function CheckBlockRoomByPatient(ByVal PatientCode As String) As String
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim applicationSettings As New AppSettings
        Dim sql As String
        Dim PatientId As String = ""
        Try
            con.ConnectionString = applicationSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sql = " SELECT COUNT ( *) , BD_CODE , RBC_SLNO FROM ROOMBLOCKING  "
            ' A null released or cancelled flag counts as 'N', so only blockings that are neither
            ' released nor cancelled are counted.
            sql += "WHERE  NVL ( RBC_RELEASED , 'N' ) ='N' And NVL ( RBC_CANCEL , 'N' ) ='N' "
            sql += "AND ROOMBLOCKING.PT_NO =?  "
            cmd.Parameters.AddWithValue("?", PatientCode & "")
            ' Grouping by bed and slot makes one row per blocking. ExecuteScalar reads only the
            ' first column of the first row, and with no ORDER BY, which group comes first is up
            ' to the database.
            sql += " GROUP BY BD_CODE , RBC_SLNO  "

            cmd.CommandText = sql

            ' For example, one open blocking on one bed gives the row (1, bed, slot), and the
            ' function returns "1".
            PatientId = cmd.ExecuteScalar()

            Return PatientId
        Catch ex As Exception
            applicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Overload by parameter count that returns an Integer: the number of final assessments for the
    ''' patient with reason code 'AD'.
    ''' </summary>
    Public Function FindInPatientNo(ByVal PatientCode As String) As Integer
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim applicationSettings As New AppSettings
        Dim sql As String
        Dim PatientId As Integer
        Try
            con.ConnectionString = applicationSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sql = " SELECT count ( *) FROM PATIENTASSESSMENT  "
            sql += "WHERE PT_NO =?  "
            cmd.Parameters.AddWithValue("?", PatientCode & "")
            ' Only rows with PAC_FINALASSESSMENT = 'Y' and reason 'AD' are counted. A null flag
            ' does not match, so it is not counted.
            sql += "AND PATIENTASSESSMENT.PAC_FINALASSESSMENT ='Y'  "
            sql += "AND PAC_ASSREASONCODE ='AD' "

            cmd.CommandText = sql

            ' COUNT always returns one row, so ExecuteScalar gives a number, converted implicitly
            ' to Integer. 0 means no matching assessment.
            PatientId = cmd.ExecuteScalar()

            Return PatientId
        Catch ex As Exception
            applicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error also returns 0, so a failure reads the same as having no matching
            ' assessment.
            Return 0
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
