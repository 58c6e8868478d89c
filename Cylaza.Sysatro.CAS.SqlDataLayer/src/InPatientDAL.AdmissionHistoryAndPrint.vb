' Reads inpatient data over OLE DB with Oracle SQL (nvl, decode, INITCAP, TO_CHAR and (+) outer
' joins) for admission history screens and printouts. Each method news up its own AppSettings for
' the connection string, opens a fresh connection, builds the query by string concatenation with
' single quotes in inputs doubled, and loads the rows into a DataTable (or reads one scalar).
' Finally always disposes the command and connection. The methods share no data with one another
' except the class-level sClinicalUser, which several of them overwrite before use, so no call
' order is needed. On any exception they log through AppSettings.SaveTextToFile and return
' Nothing, so callers must tell Nothing apart from an empty table.
Imports System.Data.SqlClient
Imports FentaVo.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Data
Imports System.Data.OleDb

Partial Public Class InPatientDAL

#Region "GetBasicProcedureRate"

    ''' <summary>
    ''' Returns the hospital, minimum and maximum rate of procedures; with the default empty ProCode
    ''' no filter is added and every row of VW_prodescription comes back.
    ''' </summary>
    Public Function GetBasicProcedureRate(Optional ByVal ProCode As String = "") As DataTable
        Dim appLog As New AppSettings
        Dim dt As New DataTable
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString

            oConn.Open()
            oCmd.Connection = oConn
            ' nvl turns a NULL rate into 0, so a procedure with no maximum set reads MaxRate = 0
            ' rather than DBNull, and callers can convert the columns without null checks.
            strQuery = "SELECT"

            strQuery = strQuery & " nvl ( PDN_RATE , 0 ) as HospitalRate,"
            strQuery = strQuery & " nvl ( PDN_MINIMUMRATE , 0 ) MinRate ,"
            strQuery = strQuery & " nvl ( PDN_MAXIMUMRATE , 0 ) MaxRate"
            strQuery = strQuery & " from VW_prodescription"

            If ProCode.Length > 0 Then
                ' Doubling each quote keeps the value inside the literal, so a code such as AB'1
                ' is sent as 'AB''1' and compared as AB'1.
                strQuery = strQuery & " where pd_code ='" & Replace(ProCode, "'", "''") & "' "
            End If

            oCmd.CommandText = strQuery
            ' DataTable.Load consumes the whole reader, and the Using closes it before Finally
            ' disposes the command and connection.
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            ' The log text reads the current request's RawUrl, so these methods expect to run
            ' inside an HTTP request; the message carries class name, method name and exception
            ' text.
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure to the caller.
            Return Nothing
        Finally
            ' Disposing the connection also closes it, which also covers the early Return inside
            ' Try.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region
#Region " NetsmartDaigosisList "
    ''' <summary>
    ''' Lists diagnoses recorded during inpatient consultations for one patient, newest consultation
    ''' first, with the doctor's name and ICD description looked up per row.
    ''' </summary>
    Public Function GetNSDiagnosisList(ByVal PtNo As String) As DataTable
        Dim dtNSDiag As New DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""
        Dim strCUser As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            ' The clinical user value is placed directly in front of the table names with nothing
            ' added between, so it must carry its own separator or be empty.
            strCUser = appLog.GetClinicalUser()
            oConn.Open()

            oCmd.Connection = oConn
            strQuery = "SELECT "
            strQuery = strQuery & "   T1.DO_CODE,  "
            ' The doctor name comes from a scalar subquery: a consultation whose DO_CODE has no
            ' DOCTOR row still returns with DOCNAME NULL, but a DO_CODE matching several DOCTOR
            ' rows makes Oracle raise an error, which ends in the Catch.
            strQuery = strQuery & "  (SELECT  "
            strQuery = strQuery & "  T3.DOC_NAME"
            strQuery = strQuery & "   FROM DOCTOR T3 "
            strQuery = strQuery & "  WHERE T1.DO_CODE = T3.DO_CODE) "
            strQuery = strQuery & "   AS DOCNAME, "
            strQuery = strQuery & "  T1.VSD_DATE, "
            strQuery = strQuery & "  T2.DG_CODE, "
            strQuery = strQuery & " T2.icd_code,"
            ' Same rule for the ICD description: no match gives NULL, several matches fail the
            ' whole query.
            strQuery = strQuery & "   (SELECT  "
            strQuery = strQuery & "   icc_desc "
            strQuery = strQuery & "   FROM icdscodes "
            strQuery = strQuery & "  WHERE icdscodes.ic_code = T2.icd_code) "
            strQuery = strQuery & "  AS DIAGNOSIS, "
            strQuery = strQuery & "  T2.ICD_CODE AS ICD_CODE, "
            strQuery = strQuery & "  T2.PRIMARY AS STATUS "
            strQuery = strQuery & "  FROM " & strCUser & "IPPATIENTCONSULT T1, "
            strQuery = strQuery & "   " & strCUser & "IPDIAGNOSIS T2 "
            ' A diagnosis belongs to a consultation only when both OPN_KEY and VSC_SLNO match;
            ' consultations without diagnoses produce no rows.
            strQuery = strQuery & "  WHERE T1.OPN_KEY = T2.OPN_KEY "
            strQuery = strQuery & "  AND T1.VSC_SLNO=T2.VSC_SLNO "
            strQuery = strQuery & "  AND T1.PT_NO = '" & Replace(PtNo, "'", "''") & "' "
            strQuery = strQuery & "  ORDER BY T1.VSD_DATE DESC "


            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dtNSDiag.Load(dr)
            End Using

            Return dtNSDiag
        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads IPC_CROSSVSCODE from IPPARAM for the hospital code held in session key HoCode.
    ''' </summary>
    Public Function GetIPCrossVisitCode() As String
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()

            oCmd.Connection = oConn
            strQuery = "SELECT "

            strQuery = strQuery & " IPC_CROSSVSCODE  "
            strQuery = strQuery & "  FROM  "

            ' The hospital code comes from session state rather than a parameter, so the result
            ' depends on the caller's session.
            strQuery = strQuery & "  IPPARAM where MH_CODE='" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "'"

            oCmd.CommandText = strQuery
            ' ExecuteScalar returns only the first column of the first row; with no matching row
            ' it returns Nothing, and a NULL column value fails the cast to String, which lands in
            ' the Catch and also yields Nothing.
            Dim sCrossVs As String = CType(oCmd.ExecuteScalar, String)

            Return sCrossVs
        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
           & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#Region "GetPatientAdmissonsList"

    ' SELECT FOR PRIVILEGE IPD
    Public Function GetPatientAdmissonsList(ByVal PatientNo As String) As DataTable
        ' Lists a patient's admissions joined to their consultation record, attending doctor and
        ' hospital name, most recent admission first.
        Dim dt As New DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' Writes the shared sClinicalUser member, which is then used as the prefix of
            ' IPPATIENTCONSULT below.
            sClinicalUser = appLog.GetClinicalUser()

            ' DISTINCT collapses the duplicates that appear when one admission has several
            ' IPPATIENTCONSULT rows with the same doctor and hospital values.
            strQuery = "   SELECT DISTINCT IPADMISS.IPD_DATE AdmissionDate, "
            strQuery = strQuery & "                  IPADMISS.IPD_DISC DischargeDate, "
            strQuery = strQuery & "                  IPPATIENTCONSULT.DO_CODE DoCode, "
            strQuery = strQuery & "                  INITCAP(DOCTOR.DOC_NAME) DoctorName, "
            strQuery = strQuery & "                  IP_NO,MULTIHOSPITAL.MHC_DESC,DOCTOR.doc_qual  "
            strQuery = strQuery & "    FROM IPADMISS, " & sClinicalUser & "IPPATIENTCONSULT, DOCTOR,MULTIHOSPITAL "
            ' An admission is linked to its consultation by IP_NO equal to VSC_SLNO; admissions
            ' with no such consultation row are left out.
            strQuery = strQuery & "   WHERE     IPADMISS.IP_NO = IPPATIENTCONSULT.VSC_SLNO "
            strQuery = strQuery & "         AND IPADMISS.DO_CODE = DOCTOR.DO_CODE "
            ' A blank or all-space PatientNo adds no patient filter, so every admission in the
            ' table is returned; a non-blank value is trimmed before comparing.
            If (Not (PatientNo.Trim.Length <= 0)) Then
                strQuery = strQuery & "      AND IPADMISS.PT_NO  = '" & Replace(PatientNo.Trim, "'", "''") & "' "
            End If

            strQuery = strQuery & "     AND IPADMISS.IPC_MHCODE  = MULTIHOSPITAL.MH_CODE "
            strQuery = strQuery & " ORDER BY IPD_DATE DESC "

            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region

#Region "GetPatientAdmissonsIPTreatment"
    ''' <summary>
    ''' Same admission list as GetPatientAdmissonsList but without the consultation join, so
    ''' admissions lacking a consultation row are included, and with a salutation alias for the
    ''' doctor.
    ''' </summary>
    Public Function GetPatientAdmissonsIPTreatment(ByVal PatientNo As String) As DataTable
        Dim dt As New DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = appLog.GetClinicalUser()

            strQuery = "   SELECT DISTINCT IPADMISS.IPD_DATE AdmissionDate, "
            strQuery = strQuery & "                  IPADMISS.IPD_DISC DischargeDate, "
            strQuery = strQuery & "                  IPADMISS.DO_CODE DoCode, "
            strQuery = strQuery & "                  INITCAP(DOCTOR.DOC_NAME) DoctorName, "
            ' The (+) marks SALUTATION as the outer side, so a doctor without a matching
            ' salutation still appears and nvl fills SalAlias with 'Dr'.
            strQuery = strQuery & "                  IP_NO,MULTIHOSPITAL.MHC_DESC,IPADMISS.IP_NO,nvl(SALUTATION.SAC_ALIAS,'Dr') SalAlias  "
            strQuery = strQuery & "    FROM IPADMISS,DOCTOR,MULTIHOSPITAL,SALUTATION "
            strQuery = strQuery & "   WHERE IPADMISS.DO_CODE = DOCTOR.DO_CODE and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "

            ' As above, an empty or blank PatientNo returns admissions for all patients.
            If (Not (PatientNo.Trim.Length <= 0)) Then
                strQuery = strQuery & "      AND IPADMISS.PT_NO  = '" & Replace(PatientNo.Trim, "'", "''") & "' "
            End If

            strQuery = strQuery & "     AND IPADMISS.IPC_MHCODE  = MULTIHOSPITAL.MH_CODE "
            strQuery = strQuery & " ORDER BY IPD_DATE DESC "

            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region
#Region "GetPatientAdmissonsListForPrint"

    ' SELECT FOR PRIVILEGE IPD
    Public Function GetPatientAdmissonsListForPrint(ByVal PatientNo As String, Optional ByVal sIPno As String = "") As DataTable
        ' Returns a patient's admissions with doctor and department names for printing, oldest
        ' first, optionally narrowed to one admission by sIPno.
        Dim dt As New DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = appLog.GetClinicalUser()

            strQuery = "   SELECT  IPADMISS.IPD_DATE AdmissionDate, "
            strQuery = strQuery & "                  IPADMISS.IPD_DISC DischargeDate, "
            strQuery = strQuery & "                  IPADMISS.DO_CODE,DOC_NAME DoctorName, "
            strQuery = strQuery & "                  DPC_DESC DEPARTMENTName, "
            strQuery = strQuery & "                  IP_NO  "
            ' Inner joins through DOCTOR, SPECIALITY and DEPARTMENT drop any admission whose
            ' doctor has no speciality or whose speciality has no department.
            strQuery = strQuery & "    FROM  IPADMISS ,DOCTOR,SPECIALITY,DEPARTMENT "
            strQuery = strQuery & "   WHERE     IPADMISS.DO_CODE=DOCTOR.DO_CODE "
            strQuery = strQuery & "         AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
            ' PT_NO is always filtered; Oracle treats '' as NULL, so an empty PatientNo matches no
            ' rows and gives an empty table.
            strQuery = strQuery & "      AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE  AND PT_NO='" & Replace(PatientNo, "'", "''") & "'"
            ' Only a non-empty sIPno adds the filter; the default "" keeps all of the patient's
            ' admissions.
            If (sIPno <> "") Then
                strQuery = strQuery & "  AND IPADMISS.IP_NO='" & Replace(sIPno, "'", "''") & "' "
            End If
            strQuery = strQuery & "  ORDER BY IPD_DATE ASC "


            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region
#Region "GetPatientVisitListForPrint"
    ''Visit
    Public Function GetPatientVisitListForPrint(ByVal PatientNo As String) As DataTable
        ' Returns a patient's non-cancelled visits with doctor and department names, oldest visit
        ' first.
        Dim dt As New DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            sClinicalUser = appLog.GetClinicalUser()
            strQuery = "   SELECT A.VSD_DATE VisitDate , "
            strQuery = strQuery & "                  initcap(B.DOC_NAME) DoctorName, "
            strQuery = strQuery & "                  DPC_DESC DEPARTMENTName "
            strQuery = strQuery & "    FROM  visitdetl A,Doctor B,Speciality C,Department  "
            strQuery = strQuery & "   WHERE     A.do_code=B.DO_CODE  "
            strQuery = strQuery & "         AND B.SP_CODE=C.SP_CODE "
            ' A visit counts as active only while VSC_CANCEL is NULL; any value there, whatever it
            ' is, excludes the visit.
            strQuery = strQuery & "      AND C.DP_CODE=DEPARTMENT.DP_CODE And A.VSC_CANCEL is null  AND A.PT_NO='" + Replace(PatientNo, "'", "''") + "' ORDER BY VSD_DATE ASC "
            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region
#Region "GetPatientDataForAdmissionPrint"
    ''' <summary>
    ''' Returns the header details for one admission's print: patient name, sex, age, address, bed,
    ''' room type, doctor, department and lookup descriptions.
    ''' </summary>
    Public Function GetPatientDataForAdmissionPrint(ByVal IpNo As String) As DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()

            oCmd.Connection = oConn
            ' AdmitDate keeps the full value while the two TO_CHAR columns give ready-made text,
            ' day/month/year and 12-hour time with AM/PM.
            strQuery = "SELECT IPADMISS.IPD_DATE AdmitDate,TO_CHAR(IPADMISS.IPD_DATE, 'dd/MM/yyyy') AdmitDateOnly,TO_CHAR(IPADMISS.IPD_DATE, 'HH12:MI:SS AM') AdmitTimeOnly, "
            ' Dots are stripped from the salutation alias before one dot and a space are added, so
            ' aliases stored with or without a dot print the same: alias 'Mr.' and name 'ABC XYZ'
            ' give 'Mr. Abc Xyz'.
            strQuery = strQuery & "  INITCAP ( REPLACE (SALUTATION.SAC_ALIAS, '.', '') || '. ' || IPADMISS.PTC_PTNAME)  PatientName, "
            strQuery = strQuery & " IPADMISS.IP_NO InPatient_ID, "
            ' M, F, T and O map to words; any other code, including NULL, falls to the final
            ' default 'Other'.
            strQuery = strQuery & " decode(IPADMISS.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,"
            strQuery = strQuery & " IPADMISS.PTC_TYPE, "
            ' Each age part is appended only when non-zero (NULL counts as 0): 5 years, 0 months,
            ' 3 days gives '5Y 3D ', keeping a trailing space; all zero gives an empty value.
            strQuery = strQuery & " IPADMISS.PTD_DOB,decode(nvl(IPADMISS.PTN_YEARAGE,0),0,'',IPADMISS.PTN_YEARAGE ||'Y ') || decode(nvl(IPADMISS.PTN_MONTHAGE,0),0,'',IPADMISS.PTN_MONTHAGE || 'M ') || decode(nvl(IPADMISS.PTN_DAYAGE,0),0,'',IPADMISS.PTN_DAYAGE ||'D ') as PtAge ,"
            strQuery = strQuery & " IPADMISS.PTN_DAYAGE,IPADMISS.PTN_MONTHAGE,IPADMISS.PTN_YEARAGE,IPADMISS.PTN_YEARAGE,IPADMISS.PTC_LOADD1,IPADMISS.PTC_LOADD2,IPADMISS.PTC_LOADD3,IPADMISS.PTC_LOADD4,IPADMISS.PTC_LOPIN,IPADMISS.PTC_LOPHONE, "
            strQuery = strQuery & " IPADMISS.PTC_RELATION,IPADMISS.BD_CODE,IPADMISS.DO_CODE,IPADMISS.PT_CODE,TRIM (BED.BDC_NO) BedNo, INITCAP (DOCTOR.DOC_NAME) DoctorName,ROOMTYPE.RTC_DESC RoomType,PTC_DESC,RELATION.REC_DESC,RLC_DESC RELIGION,OCC_DESC Occupation,MSC_DESC MARRITALSTATUS,DEPARTMENT.DPC_DESC AS Dep,SPECIALITY.SPC_DESC AS SPECIALTY,ptc_refdoctor IpRefDoctor "
            strQuery = strQuery & " FROM IPADMISS , DOCTOR,   BED,ROOMTYPE,PATTYPE,SALUTATION,RELATION,PATIENT,RELIGION,OCCUPATION,MSTATUS,DEPARTMENT,SPECIALITY "
            strQuery = strQuery & " WHERE "

            ' BED, DOCTOR, ROOMTYPE, PATTYPE, SALUTATION, PATIENT, SPECIALITY and DEPARTMENT are
            ' inner joins, so a missing row in any of them returns no row for the admission.
            strQuery = strQuery & " IP_NO='" + Replace(IpNo, "'", "''") + "'" & "AND IPADMISS.BD_CODE = BED.BD_CODE AND IPADMISS.DO_CODE = DOCTOR.DO_CODE AND BED.RT_CODE = ROOMTYPE.RT_CODE AND IPADMISS.PT_CODE=PATTYPE.PT_CODE"
            ' RELATION, RELIGION, OCCUPATION and MSTATUS are outer-joined with (+), so missing
            ' lookups only leave those descriptions NULL.
            strQuery = strQuery & " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE AND IPADMISS.RE_CODE=RELATION.RE_CODE(+) AND IPADMISS.PT_NO=PATIENT.PT_NO AND PATIENT.RL_CODE=RELIGION.RL_CODE(+)"
            strQuery = strQuery & " AND PATIENT.OC_CODE = occupation.OC_CODE(+) AND PATIENT.MS_CODE = MSTATUS.MS_CODE(+) AND Doctor.SP_CODE = SPECIALITY.SP_CODE AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE"

            strQuery = strQuery & " ORDER BY IPADMISS.IPD_DATE ASC"

            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Returns the admission history entries for a patient, either for one visit serial number or,
    ''' when VscSlno is empty, for the visit date taken from AdmitDate.
    ''' </summary>
    Public Function GetPatient_AdmissionTreatmentSummary(ByVal PatientNo As String, ByVal AdmitDate As Date, ByVal VscSlno As String) As DataTable
        Dim dt As New DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' Sets the shared sClinicalUser member, used as the prefix of the Admissionhistory
            ' table.
            sClinicalUser = appLog.GetClinicalUser()
            strQuery = " select "
            strQuery = strQuery & "AHC_COMPLAINTS as Complaints,"
            strQuery = strQuery & "AHC_HISTORY  as History,"
            strQuery = strQuery & "AHN_RESPIRATION,"
            strQuery = strQuery & "AHN_PULSE,"
            strQuery = strQuery & "AHN_SBP,"
            strQuery = strQuery & "AHN_DBP,"
            strQuery = strQuery & "AHN_TEMPRATURE,"
            strQuery = strQuery & "AHN_WEIGHT,"
            strQuery = strQuery & "AHC_EXAM as GeneralExam,"
            strQuery = strQuery & "AHC_DIAGNOSIS as Diagnosis,"
            strQuery = strQuery & "AHC_ISOLATION,"
            strQuery = strQuery & "AHC_VITALSIGN,"
            strQuery = strQuery & "AHC_DIET,"
            strQuery = strQuery & "AHC_ACTIVITY,"
            strQuery = strQuery & "AHC_PLAN,"
            strQuery = strQuery & "AHN_COST,"

            strQuery = strQuery & "Admissionhistory.DO_CODE, "
            strQuery = strQuery & "AHC_PDOCODE, "
            strQuery = strQuery & "InitCap(Doc_Name) Doc_Name, "
            strQuery = strQuery & "Doc_Qual, "
            strQuery = strQuery & "AHC_EDDATE, "
            strQuery = strQuery & "AHD_ENTRYDATE, "
            strQuery = strQuery & "BDC_NO "
            strQuery = strQuery & " FROM " & sClinicalUser & "Admissionhistory Admissionhistory,Doctor "
            ' DOCTOR is outer-joined on AHC_PDOCODE, not on the row's DO_CODE, so Doc_Name and
            ' Doc_Qual belong to that code and are NULL when it has no doctor.
            strQuery = strQuery & " WHERE Admissionhistory.PT_NO='" + Replace(PatientNo, "'", "''") + "' and Admissionhistory.AHC_PDOCODE=doctor.do_code(+) "
            ' VscSlno takes priority; AdmitDate is used only when VscSlno is empty.
            If (Not (VscSlno = "")) Then
                strQuery = strQuery & " AND Admissionhistory.VSC_SLNO='" + Replace(VscSlno, "'", "''") + "'"
            Else
                ' The date is written as day/month/year with the invariant culture and read back
                ' with the same mask, which drops the time part; a 14:30 AdmitDate therefore
                ' matches AHD_VSDDATE values stored as midnight of that day only.
                strQuery = strQuery & " AND Admissionhistory.AHD_VSDDATE=to_date('" & AdmitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            End If
            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#Region "GetInPatientADDITIONALInfo"
    ''' <summary>
    ''' Returns blood group, nationality, marital status, religion and doctor name for the patient
    ''' on the given inpatient number.
    ''' </summary>
    Public Function GetInPatientADDITIONALInfo(ByVal InPatientCode As String) As DataTable
        Dim appLog As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""
        Dim dt As New DataTable

        Try
            oConn.ConnectionString = appLog.GetConnectionString
            oConn.Open()

            oCmd.Connection = oConn
            ' The double-quoted aliases keep their mixed case as column names, so callers read
            ' them as BloodGroup, Nationality and so on. Marital status and religion are outer
            ' joins and come back NULL when missing, while the I.IP_NO and I.DO_CODE conditions
            ' still require a matching admission and doctor for any row to return.
            strQuery = "select upper(A.PTC_BLOODGROUP) ""BloodGroup"", initcap(A.PTC_NATIONALITY) ""Nationality"", initcap(M.MSC_DESC) ""MaritalStatus"",initcap(R.RLC_DESC) ""Religion"",initcap(D.DOC_NAME) ""Doctor"" from PATIENT A, MSTATUS M, RELIGION R, IPADMISS I, Doctor D where I.PT_NO(+)=A.PT_NO and  A.MS_CODE=M.MS_CODE(+) and A.RL_CODE=R.RL_CODE(+) and I.DO_CODE=D.DO_CODE and I.IP_NO = '" & Replace(InPatientCode, "'", "''") & "'"

            oCmd.CommandText = strQuery
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            appLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
            & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
#End Region

End Class
