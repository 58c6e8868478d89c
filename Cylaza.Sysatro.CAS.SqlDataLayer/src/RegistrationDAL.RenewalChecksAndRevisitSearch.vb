' Runs registration lookups against an Oracle database over OLE DB: scalar checks that call
' database functions from DUAL, counts of CFORM and patinsurance rows, a flag read from faparam,
' and two patient and visit listings loaded into DataTables. Each method builds its connection
' from AppSettings.GetConnectionString and binds any values to positional ? markers in the order
' they appear in the SQL. It then runs ExecuteScalar or loads a reader into a DataTable, and
' disposes the command and connection in Finally. Failures are written through
' AppSettings.SaveTextToFile with the class name, method name and request URL, then rethrown
' wrapped in a new Exception. Each method opens its own connection, and the only shared state
' touched is the class-level sClinicalUser, which two of them set, so they can be called in any
' order.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data.OleDb
Imports System.Web


Partial Public Class RegistrationDAL

#Region "Private Variables"

#End Region


#Region "Check Token Duplicate"

    ''' <summary>
    ''' Passes the date, p_docode, p_cscode, token, patient number and mh code to the database
    ''' function CHK_TOKEN_DUPLICATION and returns its answer as a one-row DataTable whose single
    ''' column is TokenStatus.
    ''' </summary>
    Public Function CheckTokenDuplicate(ByVal p_date As DateTime, ByVal p_docode As String, ByVal p_cscode As String, ByVal p_token As Integer, ByVal p_ptno As String, ByVal p_mhcode As String) As DataTable

        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim odt As DataTable

        odt = New DataTable
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            ' OLE DB ignores parameter names and fills the ? markers strictly in the order
            ' parameters are added, so the six AddWithValue calls below must stay in the same
            ' order as the function's arguments.
            sSQLString = "Select CHK_TOKEN_DUPLICATION (" _
                       & "TO_DATE(?, 'dd/mm/yyyy')," _
                       & "?, " _
                       & "?, " _
                       & "?, " _
                       & "?," _
                       & "?) AS TokenStatus" _
                       & " from dual"

            ocmd.CommandText = sSQLString
            ' The date travels as text and TO_DATE turns it back into a date, so the .NET pattern
            ' dd/MM/yyyy and the Oracle mask dd/mm/yyyy must agree; the fifth day of the third
            ' month is sent as 05/03 followed by the four-digit year. InvariantCulture keeps the
            ' separator a slash whatever the server culture.
            ocmd.Parameters.AddWithValue("p_date", p_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            ' Null strings are replaced by an empty string so that every placeholder receives a
            ' value; Oracle treats the empty string as NULL.
            ocmd.Parameters.AddWithValue("p_docode", If(p_docode, ""))
            ocmd.Parameters.AddWithValue("p_cscode", If(p_cscode, ""))
            ' The token is bound as its decimal text, so 17 is sent as "17" and Oracle does the
            ' conversion.
            ocmd.Parameters.AddWithValue("p_token", CStr(p_token))
            ocmd.Parameters.AddWithValue("p_ptno", If(p_ptno, ""))
            ocmd.Parameters.AddWithValue("p_mhcode", If(p_mhcode, ""))

            ' Load reads every row the reader returns; a SELECT from dual yields exactly one row.
            Using odr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(odr)
            End Using

            Return odt

        Catch ex As Exception
            ' Ten slots are allocated but only the first seven are filled; String.Concat treats
            ' the unfilled Nothing entries as empty strings.
            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            ' Reading HttpContext.Current.Request assumes the call is made while a web request is
            ' being served.
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            ' The new exception keeps the original as InnerException, so callers see "Failed " as
            ' the message and must look inside it for the database error.
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally runs after the Return as well as after the rethrow, so the connection is
            ' released on both paths; disposing the connection also closes it.
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
#End Region

#Region "Check Pharmacy Due Patient"

    ''' <summary>
    ''' Returns the value of the database function F_CHK_DUE for the patient number and mh code,
    ''' converted to text.
    ''' </summary>
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String

        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String = "0"
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()

            ' Refreshes the class-level sClinicalUser from AppSettings as a side effect of this
            ' call.
            sClinicalUser = oASettings.GetClinicalUser
            ocmd.Connection = ocon

            sSQLString = "Select F_CHK_DUE (?,?) from dual "

            ocmd.CommandText = sSQLString
            ocmd.Parameters.AddWithValue("Pt_No", If(Pt_No, ""))
            ocmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))

            ' ExecuteScalar returns the first column of the first row as Object, and the
            ' assignment converts it to String, so a numeric result such as 250 comes back as
            ' "250". The "0" given to sdue at its declaration is always replaced here, or the
            ' method throws.
            sdue = ocmd.ExecuteScalar()
            sam = sdue
            Return sam


        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
#End Region

#Region "Check Renewal Of Patient"
    ''' <summary>
    ''' Passes a renewal date, today's date, a period and a type to the database function CHK_RENW
    ''' and returns its result as text.
    ''' </summary>
    Public Function CheckRenewalOfPatient(ByVal p_renw As Date, ByVal p_today As Date, ByVal period As Integer, ByVal p_type As String) As String
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String = "0"
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()

            sClinicalUser = oASettings.GetClinicalUser
            ocmd.Connection = ocon

            sSQLString = "Select CHK_RENW (TO_DATE(?, 'dd/mm/yyyy')," _
                                 & "TO_DATE(?, 'dd/mm/yyyy')," _
                       & "?," _
                       & "?) from dual "

            ocmd.CommandText = sSQLString
            ' Both dates make the same dd/MM/yyyy text round trip through TO_DATE as in
            ' CheckTokenDuplicate, so the two masks must keep matching.
            ocmd.Parameters.AddWithValue("p_renw", p_renw.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            ocmd.Parameters.AddWithValue("p_today", p_today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            ' period is bound as an Integer, whereas CheckTokenDuplicate sends its token as text.
            ocmd.Parameters.AddWithValue("period", period)
            ' The order matches the four ? markers: renewal date, today, period, type.
            ocmd.Parameters.AddWithValue("p_type", If(p_type, ""))

            sdue = ocmd.ExecuteScalar()
            sam = sdue
            Return sam
        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function

#End Region

#Region "Get Consultation Fee For OP Visit"

    ''' <summary>
    ''' Calls the database function GetConsultationFeeForOpVisit with six bound values and returns a
    ''' one-row DataTable whose single column is DocConsultFee.
    ''' </summary>
    Public Function GetConsultationFeeForOpVisit(ByVal ptno As String, ByVal docode As String, ByVal vsslno As Date, ByVal vistdate As Date, ByVal sccode As String, ByVal ptcode As String, ByVal mhcode As String) As DataTable
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim odt As DataTable

        odt = New DataTable
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            ' The third marker is passed without TO_DATE, while the fourth is wrapped in TO_DATE,
            ' so vsslno and vistdate reach the function in different forms.
            sSQLString = "Select GetConsultationFeeForOpVisit " _
                       & "(?, " _
                       & "?, " _
                       & "?," _
                       & "TO_DATE(?, 'dd/mm/yyyy')," _
                       & "?," _
                       & "?) as DocConsultFee" _
                       & " from dual"

            ocmd.CommandText = sSQLString
            ' The binding order must follow the markers: ptno, docode, vsslno, vistdate, sccode,
            ' mhcode.
            ocmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            ocmd.Parameters.AddWithValue("docode", If(docode, ""))
            ocmd.Parameters.AddWithValue("vsslno", CStr(vsslno))
            ocmd.Parameters.AddWithValue("vistdate", vistdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            ocmd.Parameters.AddWithValue("sccode", If(sccode, ""))
            ocmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))

            Using odr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(odr)
            End Using

            Return odt

        Catch ex As Exception
            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
#End Region


#Region "Get Patient List For Revisits - From Patient Table & Searchable by Full or Initial Part of Name"

    ''' <summary>
    ''' Lists patients who have at least one visit master row with VSC_CANCEL 'N' and VSC_ENT 'V'
    ''' whose visit detail has VSC_FIRST 'R'. Each row carries the patient's demographic, address
    ''' and lookup descriptions, and an optional caller-built SQL predicate narrows the result.
    ''' </summary>
    Public Function GetPatientListForRevisits(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oASettings As New AppSettings
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim sSQLString As String = ""

        Dim odt As DataTable

        oCmd = New OleDbCommand
        odt = New DataTable

        Try
            oCon.ConnectionString = oASettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon

            ' The query uses Oracle's older join syntax: a (+) on the lookup side makes that table
            ' optional, so a patient with no matching salutation, region, religion, doctor and so
            ' on still appears, with NULL in those columns.
            sSQLString = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode, B.SAC_ALIAS Salutation,"
            sSQLString = sSQLString & "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE,  "
            ' decode maps the sex codes M, F, T and O to words and any other value, including
            ' NULL, to 'Other'.
            sSQLString = sSQLString & "A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE,  decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, TO_CHAR( A.PTD_DOB,'dd-mm-yyyy') PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  "
            ' Builds a compact age from the three parts and skips any part that is zero or NULL;
            ' year 5, month 0, day 12 gives "5Y 12D " with a trailing space.
            sSQLString = sSQLString & "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            sSQLString = sSQLString & "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  "
            sSQLString = sSQLString & "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "
            sSQLString = sSQLString & " A.PTC_PRADD1 PTC_PRADD1, "
            sSQLString = sSQLString & " A.PTC_PRADD2  PTC_PRADD2, "
            sSQLString = sSQLString & " A.PTC_PRADD3 PTC_PRADD3, "
            sSQLString = sSQLString & " A.PTC_PRADD4 PTC_PRADD4, "
            sSQLString = sSQLString & " A.PTC_PRPIN PRPIN, "
            ' Each address part is followed by ", " only when it is not NULL. Parts 1, 2 and 4
            ' filled with A, B and D give "A, B, D", while parts 1 to 3 filled with A, B, C and
            ' part 4 NULL give "A, B, C, ".
            sSQLString = sSQLString & " PTC_PRADD1 || decode(PTC_PRADD1,null,'',', ') || PTC_PRADD2 ||decode(PTC_PRADD2,null,'',', ')|| PTC_PRADD3 ||decode(PTC_PRADD3,null,'',', ')|| PTC_PRADD4 PtAddress, "
            sSQLString = sSQLString & " PTC_LOADD1 || decode(PTC_LOADD1,null,'',', ') || PTC_LOADD2 ||decode(PTC_LOADD2,null,'',', ')|| PTC_LOADD3 ||decode(PTC_LOADD3,null,'',', ')|| PTC_LOADD4 PtLocalAddress, "
            sSQLString = sSQLString & " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE,A.PTC_MHCODE, "
            sSQLString = sSQLString & " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
            sSQLString = sSQLString & " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_ALIAS BLOODGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
            sSQLString = sSQLString & " A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  "
            sSQLString = sSQLString & "D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
            sSQLString = sSQLString & "A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
            sSQLString = sSQLString & "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
            sSQLString = sSQLString & "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
            ' PTC_ACTIVE is the literal 'Y' on every row rather than a stored value.
            sSQLString = sSQLString & "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
            sSQLString = sSQLString & "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
            sSQLString = sSQLString & " K.REC_DESC KinRelation,    DECODE (J.DOC_NAME, NULL, '', 'Dr. ' || J.DOC_NAME) LastVisitedDoctor,   "
            sSQLString = sSQLString & " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION, A.PTC_EMPID EmployeeID,A.PTC_GUARDIAN as Guardian "
            ' VISTMAST and VISITDETL are joined without (+), so they act as inner joins and also
            ' multiply rows: a patient with three qualifying visit details appears three times.
            sSQLString = sSQLString & "FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O ,VISTMAST V1,VISITDETL V2"
            sSQLString = sSQLString & " Where   "
            sSQLString = sSQLString & "A.SA_CODE=B.SA_CODE(+)  "
            sSQLString = sSQLString & "and A.RG_CODE=C.RG_CODE(+)  "
            sSQLString = sSQLString & "and A.RL_CODE=D.RL_CODE(+)   "
            sSQLString = sSQLString & "and A.US_CODE=F.US_CODE(+)  "
            sSQLString = sSQLString & "and A.MS_CODE=G.MS_CODE(+)   "
            sSQLString = sSQLString & "and A.IS_CODE=H.IS_CODE(+)   "
            sSQLString = sSQLString & "and A.OC_CODE=I.OC_CODE(+)  "
            sSQLString = sSQLString & " and A.RE_CODE = K.RE_CODE(+)  "
            sSQLString = sSQLString & " and A.PTC_LADOCODE = J.DO_CODE(+) "
            sSQLString = sSQLString & " and A.BG_CODE = L.BG_CODE(+) "
            sSQLString = sSQLString & " and A.OR_CODE = O.OR_CODE(+) "
            ' These conditions need exact matches on 'N', 'V' and 'R'; rows holding NULL in these
            ' columns do not match.
            sSQLString = sSQLString & " and V1.VSC_CANCEL= 'N' "
            sSQLString = sSQLString & " and V1.VSC_ENT= 'V' "
            sSQLString = sSQLString & " and V2.VSC_FIRST = 'R' "
            sSQLString = sSQLString & " and V1.PT_NO = A.PT_NO "
            sSQLString = sSQLString & " and V2.VSC_SLNO = V1.VSC_SLNO "
            sSQLString = sSQLString & " and A.PTC_MHCODE = E.HO_CODE(+) "

            ' The filter is trimmed and appended after "AND " as raw SQL, so it must be a complete
            ' predicate written against the aliases above, such as A for PATIENT and V1 for
            ' VISTMAST; an empty or blank string returns the unfiltered list.
            If sFilterConditions.Trim.Length > 0 Then
                sSQLString = sSQLString & "AND " & sFilterConditions.Trim
            End If

            ' No parameters are added and no ORDER BY is applied, so the row order is left to the
            ' database.
            oCmd.CommandText = sSQLString

            Using odr As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(odr)
            End Using
            ' Dispose in Finally also closes the connection, so this Close only releases it
            ' earlier on the success path.
            oCon.Close()

            Return odt
        Catch ex As Exception
            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

#End Region

#Region "Today Patient List and Searchable by Full or Initial Part of Name"
    ''' <summary>
    ''' Lists visit masters whose MH_code equals mhcode and whose VSC_ent is 'V' or 'C', one row per
    ''' visit detail, with patient, doctor, user, salutation, receipt and insurance details, newest
    ''' visit date first.
    ''' </summary>
    Public Function GetPatientListForRevisit(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "") As DataTable
        Dim oASettings As New AppSettings
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        Dim sSQLString As String = ""

        Dim odt As DataTable

        oCmd = New OleDbCommand
        odt = New DataTable

        Try
            oCon.ConnectionString = oASettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon

            ' The CASE turns the receipt code C, R, M or O into a label, and any other value,
            ' including a missing receipt, into a single space.
            sSQLString = " SELECT VISITMAST.VS_NO, VISITMAST.VSD_DATE, VISITMAST.VSC_SLNO, case "
            sSQLString = sSQLString & "   when RECEIPTMAST.RPC_CACR ='C'  then 'Cash' "
            sSQLString = sSQLString & "   when RECEIPTMAST.RPC_CACR ='R'  then 'Credit' "
            sSQLString = sSQLString & "   when RECEIPTMAST.RPC_CACR ='M'  then 'Complimentary'              "
            sSQLString = sSQLString & "    WHEN RECEIPTMAST.RPC_CACR ='O' THEN 'OP Credit' ELSE ' ' "
            sSQLString = sSQLString & "   end as RPC_CACR ,SALUTATION.SAC_ALIAS,"

            ' TOTAL is a constant 0 column. VSC_CANCEL defaults to 'N' when NULL, and cancelled
            ' visits are not filtered out, so callers tell them apart by this column.
            sSQLString = sSQLString & " VISITMAST.PT_NO, 0 TOTAL, PATIENT.CU_CODE, nvl( VISITMAST.VSC_CANCEL,'N') AS VSC_CANCEL,  "
            sSQLString = sSQLString & " initcap(PATIENT.ptc_ptname) PTC_PTNAME, PATIENT.PTC_LOADD1 PtAddress,   PATIENT.PTC_LOADD2,    "
            sSQLString = sSQLString & " PATIENT.PTC_LOADD3,  PATIENT.PTC_LOADD4,   PATIENT.PTC_LOPIN,   PATIENT.PTC_LOPHONE, PATIENT.PTC_MOBILE, PATIENT.sa_code sa_code, initcap(users.usc_name) usc_name , "
            sSQLString = sSQLString & " DOCTOR.DOC_NAME DOC_NAME ,VISITDETL.DO_CODE,  patinsurance.in_code AS in_code ,  "
            ' SCHEME is 'Y' when the visit has an ins_slno and 'N' otherwise.
            sSQLString = sSQLString & " RECEIPTMAST.RP_NO RP_NO, decode(VISITMAST.ins_slno, NULL, 'N', 'Y') AS SCHEME ,VISITMAST.ins_slno,  VISITMAST.RPC_SLNO  FROM PATIENT,patinsurance  , VISITMAST,  users ,VISITDETL,DOCTOR,RECEIPTMAST,SALUTATION  "
            ' patinsurance and RECEIPTMAST are outer-joined, so visits without insurance or a
            ' receipt still appear with NULL in those columns. VISITDETL, DOCTOR, users and
            ' SALUTATION are inner joins, which drop visits that lack a match.
            sSQLString = sSQLString & " WHERE  VISITDETL.VSC_SLNO=VISITMAST.VSC_SLNO AND  patinsurance.ins_slno(+) = visitmast.ins_slno AND  VISITMAST.PT_NO = PATIENT.PT_NO(+) AND RECEIPTMAST.RPC_SLNO(+)= VISITMAST.RPC_SLNO AND "
            sSQLString = sSQLString & " DOCTOR.DO_CODE =VISITDETL.DO_CODE AND users.us_code=VISITMAST.us_code and VISITMAST.VSC_ent In ('V','C') and SALUTATION.SA_CODE= PATIENT.SA_CODE and "
            ' This is the statement's only ? marker, bound to mhcode below; with the default empty
            ' mhcode Oracle compares against NULL and no rows match.
            sSQLString = sSQLString & " VISITMAST.MH_code = ? "
            ' The filter is appended untrimmed after " and " and before ORDER BY, so it must be a
            ' bare predicate over the table names used above and must not carry its own ORDER BY
            ' or any ? markers.
            If sFilterConditions.Trim.Length > 0 Then
                sSQLString = sSQLString & " and " & sFilterConditions
            End If
            ' Newest date first; visits on the same date come back in ascending VS_NO.
            sSQLString = sSQLString & " ORDER BY VISITMAST.VSD_DATE desc, VISITMAST.VS_NO ASC  "


            oCmd.CommandText = sSQLString
            oCmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))

            Using odr As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(odr)
            End Using
            oCon.Close()

            Return odt
        Catch ex As Exception
            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function


#End Region

#Region "Gey C Form Status"
    ''' <summary>
    ''' Returns the number of CFORM rows for the patient number as text, for example "0" when none
    ''' exist or "2" when two do.
    ''' </summary>
    Public Function GetCFirmStatus(ByVal ptno As String, ByVal mhcode As String) As String
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            ' COUNT(*) returns a row even when nothing matches, so ExecuteScalar yields a number
            ' here rather than Nothing.
            sSQLString = " select nvl(COUNT(*) ,0) "
            sSQLString = sSQLString & " FROM  CFORM WHERE  PT_NO =  ? "

            ocmd.CommandText = sSQLString
            ocmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            sdue = ocmd.ExecuteScalar()

            sam = sdue
            Return sam
        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
#End Region

#Region "Gey Insurance Patient Status"
    ''' <summary>
    ''' Counts patinsurance rows for the patient number and mh code and returns the count as text;
    ''' "0" means there is no row for that pair.
    ''' </summary>
    Public Function GetPatInsuranceStatus(ByVal ptno As String, ByVal mhcode As String) As String
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            sSQLString = " select nvl(COUNT(*) ,0)"
            sSQLString = sSQLString & " FROM  patinsurance WHERE  PT_NO =  ? and "
            sSQLString = sSQLString & " PTC_MHCODE = ? "

            ocmd.CommandText = sSQLString
            ' ptno and mhcode are added in the order of the two ? markers.
            ocmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            ocmd.Parameters.AddWithValue("mhcode", If(mhcode, ""))
            sdue = ocmd.ExecuteScalar()

            sam = sdue
            Return sam
        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
#End Region

#Region "GetCrossConsultation"
    ''' <summary>
    ''' Returns the result of chk_crossconsultation for the given vscslno. NVL turns a NULL result
    ''' into 'N', so a successful call yields a value rather than Nothing.
    ''' </summary>
    Public Function GetCrossConsultation(ByVal vscslno As String) As String
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            sSQLString = "Select NVL(chk_crossconsultation(?),'N') from dual "

            ocmd.CommandText = sSQLString
            ocmd.Parameters.AddWithValue("vscslno", If(vscslno, ""))
            sdue = ocmd.ExecuteScalar()

            sam = sdue
            Return sam
        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
#End Region


#Region " Get to block posting data "
    ''' <summary>
    ''' Reads PAC_BLKPOSTEDDATA from faparam, with 'N' in place of NULL. ExecuteScalar takes the
    ''' first column of the first row, so only one faparam row is consulted, and an empty table
    ''' returns Nothing.
    ''' </summary>
    Public Function GetBlockPostedData() As String
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            sSQLString = "select nvl (PAC_BLKPOSTEDDATA , 'N') from faparam  "


            ocmd.CommandText = sSQLString
            sdue = ocmd.ExecuteScalar()

            sam = sdue
            Return sam
        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
#End Region



#Region "Get Trans Doctor Details"
    ''' <summary>
    ''' Returns the result of CHK_TRANS_DOCTOR for the given vscslno, or 'N' when the function
    ''' returns NULL.
    ''' </summary>
    Public Function GetTransDoctorDetails(ByVal vscslno As String) As String
        Dim oASettings As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSQLString As String = ""
        Dim sdue As String
        Dim sam As String
        Try

            ocon.ConnectionString = oASettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon

            sSQLString = "Select NVL(CHK_TRANS_DOCTOR(?),'N') from dual "

            ocmd.CommandText = sSQLString
            ocmd.Parameters.AddWithValue("vscslno", If(vscslno, ""))
            sdue = ocmd.ExecuteScalar()

            sam = sdue
            Return sam
        Catch ex As Exception

            Dim stringComponents(9) As String
            stringComponents(0) = "Method : "
            stringComponents(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            stringComponents(2) = " : "
            stringComponents(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
            stringComponents(4) = " , Exception: " & ex.Message
            stringComponents(5) = " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl
            stringComponents(6) = " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oASettings.SaveTextToFile(String.Concat(stringComponents), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
#End Region

End Class
