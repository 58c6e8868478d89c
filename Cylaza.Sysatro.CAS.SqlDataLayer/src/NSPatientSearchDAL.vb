' Runs patient search and lookup queries written in Oracle SQL over OleDb and returns the results
' as DataTables or single values. A search starts in GetPatientAsDt, which has GetFilterConditions
' check each criteria item's operators, map its field to a column and format its value into WHERE
' text. GetSearchPatients then inserts that text into one of two queries, admitted inpatients or
' the patient register, chosen by OPIP. The other public methods stand alone and serve
' salutations, the latest visit, discount checks and credit limits. Each method builds its own
' AppSettings, connection and command, disposes them in Finally, and logs any exception through
' SaveTextToFile before either returning Nothing or throwing a wrapped exception.
Imports Cylaza.Sysatro.CAS.Core.DAL
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Public Class NSPatientSearchDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser by the three discount methods each time they run, so it
    ''' holds the value fetched by whichever of them ran last on this instance.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Pattype and OPIP go straight to GetSearchPatients, so the result is Nothing whenever that
    ''' query fails, and callers must check for it before using the table.
    ''' </summary>
    Public Function GetPatientAsDt(ByVal _Criteria As Criteria, ByVal UserCode As String, Optional ByVal Pattype As String = "", Optional ByVal OPIP As String = "") As DataTable

        Dim sFilterClause As String
        'see if there are any filters applied
        sFilterClause = GetFilterConditions(_Criteria)
        GetPatientAsDt = GetSearchPatients(sFilterClause, UserCode, Pattype, OPIP)
    End Function
    ''' <summary>
    ''' Builds the WHERE fragment as a run of "column operator value link" pieces. For example, a
    ''' single item PtNo = "A1" linked by AND gives " patient.PT_NO = 'A1' AND", and the trailing
    ''' link is cut off at the end to leave " patient.PT_NO = 'A1'".
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Dim sFilterCriteria, sClause As String
        sFilterCriteria = ""
        sClause = ""
        ' Both operators are checked before any text is built, so one unsupported operator throws
        ' ArgumentException and no partial filter comes back.
        For Each vitm As CriteriaItem In _Criteria.GetCriteria
            If Not IsComparisonOperator(vitm.Operators) OrElse Not IsLinkOperator(vitm.LinkOperators) Then
                Throw New ArgumentException("Unsupported filter operator.")
            End If
            ' Maps the caller's field keys to qualified columns. DoCode, NsCode and OU_CODE name
            ' IPADMISS and NURSTATION, which are joined only in the inpatient query of
            ' GetSearchPatients. LASTNAME is unqualified, so the database resolves it against the
            ' tables in the query's FROM list.
            Select Case vitm.Field
                Case "PtNo"
                    sClause = "patient.PT_NO"
                Case "PtFullName"
                    sClause = "patient.PTC_PTNAME"
                Case "PtFirstName"
                    sClause = "patient.FIRSTNAME"
                Case "PtMiddleName"
                    sClause = "patient.MIDDLENAME"
                Case "PtLastName"
                    sClause = "LASTNAME"
                Case "SalutationCode"
                    sClause = "patient.SA_CODE"
                Case "PtDOB"
                    sClause = "patient.PTD_DOB"
                Case "PtMobile"
                    sClause = "patient.PTC_MOBILE"
                Case "PtResidenceNo"
                    sClause = "patient.PTC_LOPHONE"
                Case "PtNationality"
                    sClause = "patient.PTC_NATIONALITY"
                Case "DoCode"
                    sClause = "IPADMISS.Do_Code"
                Case "NsCode"
                    sClause = "NURSTATION.NS_CODE"
                Case "OU_CODE"
                    sClause = "NURSTATION.OU_CODE"
            End Select
            ' The operator text is placed into the SQL as the caller supplied it, and the
            ' comparison with "LIKE" ignores case. "NOT LIKE" passes validation but takes the Case
            ' Else branch, so its value is compared without upper() and without added wildcards.
            Select Case vitm.Operators.ToUpper
                Case "LIKE"
                    ' Makes LIKE a case-insensitive substring match. Both sides are uppercased and
                    ' the value is wrapped in %, so o'neil becomes upper(patient.PTC_PTNAME) LIKE
                    ' '%O''NEIL%', with the quote doubled.
                    sClause = "upper(" & sClause & ") " & vitm.Operators & " '%" & vitm.FieldValue.ToString.ToUpper.Replace("'", "''") & "%'"
                Case Else
                    ' The literal format follows the runtime type of FieldValue. FieldValue must
                    ' therefore not be Nothing here, because GetType on it throws.
                    Select Case vitm.FieldValue.GetType.ToString
                        Case "System.String"
                            ' Strings are quoted with embedded single quotes doubled, so a value
                            ' containing a quote stays a single SQL literal.
                            sClause = sClause & " " & vitm.Operators & " '" & CStr(vitm.FieldValue).Replace("'", "''") & "'"
                        Case "System.Decimal", "System.Int64", "System.Int32"
                            ' Numbers are added unquoted, so the database compares them as
                            ' numbers.
                            sClause = sClause & " " & vitm.Operators & " " & vitm.FieldValue & ""
                        Case "System.DateTime"
                            ' Dates become quoted text in day, abbreviated month name and
                            ' four-digit year order. InvariantCulture keeps the month names in
                            ' English whatever the server culture is, and the database converts
                            ' the literal when it compares it with the date column.
                            sClause = sClause & " " & vitm.Operators & " '" & (CDate(vitm.FieldValue)).ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
                    End Select
            End Select
            ' After each item its clause and link are appended, and sClause is reset so the next
            ' item starts empty.
            If sClause.Length > 0 Then
                sFilterCriteria = sFilterCriteria & " " & sClause & " " & vitm.LinkOperators
                sClause = ""
            End If
        Next vitm

        ' Removes one trailing " AND" or " OR" left by the last item's link, checking in upper
        ' case so lower-case links are removed too. When the last link is empty the string ends in
        ' a space and nothing is removed.
        If Right(sFilterCriteria.ToUpper, 4) = " AND" Then
            sFilterCriteria = sFilterCriteria.Substring(0, sFilterCriteria.Length - 4)
        ElseIf Right(sFilterCriteria.ToUpper, 3) = " OR" Then
            sFilterCriteria = sFilterCriteria.Substring(0, sFilterCriteria.Length - 3)
        End If
        Return sFilterCriteria
    End Function
    ''' <summary>
    ''' The operator is trimmed and uppercased before matching, so " like " passes, while Nothing
    ''' and anything outside the list fail.
    ''' </summary>
    Private Function IsComparisonOperator(ByVal sOperator As String) As Boolean
        If sOperator Is Nothing Then Return False
        Select Case sOperator.Trim.ToUpper
            Case "=", "<>", "!=", "^=", "<", ">", "<=", ">=", "LIKE", "NOT LIKE"
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Nothing and empty both count as a valid link, because concatenating Nothing in VB adds no
    ''' text and the item then ends the filter.
    ''' </summary>
    Private Function IsLinkOperator(ByVal sOperator As String) As Boolean
        If sOperator Is Nothing Then Return True
        Select Case sOperator.Trim.ToUpper
            Case "", "AND", "OR"
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Returns the loaded DataTable, or Nothing after logging if any step fails. An OPIP of "" or
    ''' "IP" selects the admission query, and any other value selects the patient-register query.
    ''' </summary>
    Public Function GetSearchPatients(ByVal sFilterConditions As String, ByVal usercode As String, Optional ByVal PatType As String = "", Optional ByVal OPIP As String = "")
        Dim oAppSetting As New AppSettings
        Dim oda As OleDbDataAdapter
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sSql As String = ""
        Dim sSqlClause As String = ""
        Try
            sSqlClause = oAppSetting.GetClinicalUser()
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            ocmd.Connection = oconn
            ' When OPIP is empty, the inpatient admission search is used.
            If OPIP = "" Or OPIP = "IP" Then
                sSql = "SELECT IPADMISS.IP_NO,  IPADMISS.IPD_DATE, "

                sSql = sSql & " patient.PT_NO PatientNo,Salutation.SAC_ALIAS,INITCAP (patient.PTC_PTNAME) PTC_PTNAME,  "
                ' Sex codes M, F, T and O are spelled out, and any other code, including null,
                ' falls to 'Other'.
                sSql = sSql & " decode(IPADMISS.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, "
                ' Each address line comes from the admission row and falls back to the patient row
                ' when it is empty. Oracle stores '' as NULL, and DECODE treats two NULLs as
                ' equal, so the comparison with '' catches missing lines.
                sSql = sSql & "    initcap(DECODE (ipadmiss.PTC_LOADD1, '', PATIENT.PTC_LOADD1,ipadmiss.PTC_LOADD1)  || ' ' ||"
                sSql = sSql & "  DECODE (ipadmiss.PTC_LOADD2, '', PATIENT.PTC_LOADD2,ipadmiss.PTC_LOADD2)  ||'  ' ||"
                sSql = sSql & " DECODE (ipadmiss.PTC_LOADD3,'', PATIENT.PTC_LOADD3,ipadmiss.PTC_LOADD3)) AS Address ,"
                sSql = sSql & " IPADMISS.PTC_LOADD4, IPADMISS.PTC_LOPIN, "
                sSql = sSql & "Patient.PTC_MOBILE,"
                sSql = sSql & " patient.PTC_LOPHONE, IPADMISS.SA_CODE, "
                sSql = sSql & "  IPADMISS.IPD_DISC, IPADMISS.IPC_STATUS, "
                sSql = sSql & "  IPADMISS.DO_CODE,   IPADMISS.RS_CODE, "
                sSql = sSql & "  ADMNREASON.RSC_DESC, ADMNREASON.RSN_ADVANCE,    "
                sSql = sSql & " ADMNREASON.RSN_ROUGH,IPADMISS.PTN_DAYAGE,  "
                sSql = sSql & "   IPADMISS.PTN_MONTHAGE,IPADMISS.PTN_YEARAGE, "
                sSql = sSql & "   patient.ptc_mobile,patient.ptc_nationality,        "
                sSql = sSql & "  patient.ptc_ipnumber, "
                ' A missing birth date becomes a fixed far-future timestamp, so ptd_dob is never
                ' null and callers can recognise that value as unknown.
                sSql = sSql & " nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) ptd_dob ,"
                sSql = sSql & "   NVL (PTC_PRECAUTIONALERT, 'N') PTC_PRECAUTIONALERT , "
                sSql = sSql & " Patient.PTC_PATIENTIMAGENAME PatientPhoto,IPADMISS.IP_NO,IPADMISS.DO_CODE, "
                sSql = sSql & "InitCap(salutation.SAC_ALIAS) as Salutation,"
                sSql = sSql & "INITCAP(Doctor.Doc_name) As AdmitDoctorName,"
                sSql = sSql & "bed.bdc_no,nurstation.NSC_ALIAS,"
                sSql = sSql & "decode(Rmall.RMC_OCCUPBY,'P','Patient') RMC_OCCUPBY,nvl(Patient.PTC_PRECAUTIONALERT,'N') As PTC_PRECAUTIONALERT,PTC_PTTYPE, "
                sSql = sSql & " to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy') admitdate,IPC_CURSTATUS ipccurstatus, "
                ' Builds an age label from the year, month and day parts and skips any part that
                ' is zero or null. For example, 34 years, 0 months and 5 days gives "34Y 5D ".
                sSql = sSql & " DECODE(NVL(patient.PTN_YEARAGE, 0), 0, '',  patient.PTN_YEARAGE    || 'Y ')  "
                sSql = sSql & "|| DECODE(NVL(patient.PTN_MONTHAGE, 0), 0, '',  patient.PTN_MONTHAGE|| 'M ')|| DECODE(NVL(patient.PTN_DAYAGE, 0), 0, '',  patient.PTN_DAYAGE || 'D ') AGE "
                sSql = sSql & "   FROM IPADMISS,  ADMNREASON, patient, salutation,bed,nurstation,Doctor,Rmall "
                sSql = sSql & " where "
                ' The caller's filter comes first and is followed by " and ", so the join
                ' conditions below are always appended after it.
                If sFilterConditions.Length > 0 Then
                    sSql = sSql & "   " & sFilterConditions & " and "
                End If
                ' Restricts the results to open admissions, where status and DMC_SLNO are null,
                ' and to the room allotment row that has not been released for the admitted bed.
                ' The salutation join is outer (+), so patients without a salutation still appear.
                sSql = sSql & "   (ADMNREASON.RS_CODE = IPADMISS.RS_CODE)"
                sSql = sSql & "   AND (IPADMISS.IPC_STATUS IS NULL)   "
                sSql = sSql & "   AND IPADMISS.DMC_SLNO IS NULL"
                sSql = sSql & "  AND IPADMISS.PT_NO = patient.pt_no"
                sSql = sSql & "  AND patient.sa_code = salutation.sa_code(+)"
                sSql = sSql & "  AND ipadmiss.bd_code = bed.bd_code "
                sSql = sSql & "  AND bed.ns_code = nurstation.ns_Code "
                sSql = sSql & " AND Doctor.DO_CODE =IPADMISS.DO_CODE "
                sSql = sSql & "   AND RMALL.IP_NO  = IPADMISS.IP_NO"
                sSql = sSql & "  AND RMALL.BD_CODE  = bed.BD_CODE"
                sSql = sSql & "  AND RMALL.RMC_RELESETYPE is null"
            Else
                ' The register query fills the admission columns with empty literals, such as
                ' DO_CODE, bdc_no, NSC_ALIAS, IP_NO and admitdate, and aliases PTD_DATE as
                ' IPD_DATE. Code that reads those column names therefore finds them in both result
                ' shapes.
                sSql = "SELECT "
                sSql = sSql & " patient.PT_NO PatientNo,Salutation.SAC_ALIAS,INITCAP (patient.PTC_PTNAME) PTC_PTNAME,  "
                sSql = sSql & " decode(patient.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, "
                sSql = sSql & "   initcap( PATIENT.PTC_LOADD1  || ' ' ||"
                sSql = sSql & "   PATIENT.PTC_LOADD2  ||'  ' ||"
                sSql = sSql & " PATIENT.PTC_LOADD3) AS Address ,"
                sSql = sSql & " PATIENT.PTC_LOADD4, PATIENT.PTC_LOPIN, "
                sSql = sSql & "Patient.PTC_MOBILE,"
                sSql = sSql & " patient.PTC_LOPHONE, patient.PTN_DAYAGE,  "
                sSql = sSql & "   patient.PTN_MONTHAGE,patient.PTN_YEARAGE, "
                sSql = sSql & "   patient.ptc_mobile,patient.ptc_nationality,        "
                sSql = sSql & "  patient.ptc_ipnumber, "
                sSql = sSql & " nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) ptd_dob ,"
                sSql = sSql & "   NVL (PTC_PRECAUTIONALERT, 'N') PTC_PRECAUTIONALERT , "
                sSql = sSql & " Patient.PTC_PATIENTIMAGENAME PatientPhoto, "
                sSql = sSql & " InitCap(salutation.SAC_ALIAS) as Salutation,"
                sSql = sSql & " nvl(Patient.PTC_PRECAUTIONALERT,'N') As PTC_PRECAUTIONALERT, "
                sSql = sSql & "  '' DO_CODE, '' bdc_no, '' NSC_ALIAS, '' RMC_OCCUPBY, '' IP_NO, '' AdmitDoctorName, PTD_DATE IPD_DATE,PTC_PTTYPE, "
                sSql = sSql & " '' admitdate,'' ipccurstatus, "
                sSql = sSql & " DECODE(NVL(patient.PTN_YEARAGE, 0), 0, '',  patient.PTN_YEARAGE    || 'Y ')  "
                sSql = sSql & "|| DECODE(NVL(patient.PTN_MONTHAGE, 0), 0, '',  patient.PTN_MONTHAGE|| 'M ')|| DECODE(NVL(patient.PTN_DAYAGE, 0), 0, '',  patient.PTN_DAYAGE || 'D ') AGE "
                sSql = sSql & "   FROM  patient, salutation "
                sSql = sSql & " where "

                ' Unlike the inpatient branch, the filter here is not followed by "and", so the
                ' connecting AND is placed before the join instead. With no filter, the join is
                ' the only condition.
                If sFilterConditions.Length > 0 Then
                    sSql = sSql & "   " & sFilterConditions & ""
                    sSql = sSql & "  AND patient.sa_code = salutation.sa_code(+)"
                Else
                    sSql = sSql & "  patient.sa_code = salutation.sa_code(+)"
                End If
            End If
            ocmd.CommandText = sSql
            ' The reader is consumed fully into the DataTable and disposed before the connection
            ' closes.
            Using myDataReader As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(myDataReader)
            End Using
            oconn.Close()
            GetSearchPatients = odt
        Catch ex As Exception
            Dim sMsg As String
            ' The log text reads HttpContext.Current.Request.RawUrl, so these methods expect to
            ' run inside a web request when they reach their Catch blocks.
            sMsg = "Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            oAppSetting.SaveTextToFile(sMsg, ex, "", "")
            ' Failure is reported only through the log and a Nothing result, not by an exception.
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active salutations for the given user code whose description contains sword,
    ''' ignoring case, ordered by alias. Any failure is logged and rethrown wrapped in a new
    ''' exception, unlike the search method.
    ''' </summary>
    Public Function GetSalutationList(ByVal UserCode As String, ByVal sword As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim oda As OleDbDataAdapter
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sSql As String = ""
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            ocmd.Connection = oconn

            sSql = "  SELECT SALUTATION.SA_CODE salcode ,SALUTATION.SAC_DESC ,SALUTATION.SAC_SEX ,SALUTATION.SAC_ALIAS Salname "

            sSql = sSql & "  FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) "
            sSql = sSql & " AND UPPER(SAC_DESC) like '%" & sword.ToUpper.Replace("'", "''") & "%'"
            sSql = sSql & " AND US_CODE='" & Replace(UserCode, "'", "''") & "' "
            sSql = sSql & " ORDER BY SALUTATION.SAC_ALIAS ASC "
            ocmd.CommandText = sSql
            Using myDataReader As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(myDataReader)
            End Using
            oconn.Close()
            GetSalutationList = odt
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Salutation.", ex)
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the patient's highest VSC_SLNO in visitmast and returns the distinct visit date and
    ''' doctor rows recorded under it. When the patient has no visits, the subquery gives null, the
    ''' equality matches nothing, and the table is empty.
    ''' </summary>
    Public Function GetVisitDetails(ByVal PtNo As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim oda As OleDbDataAdapter
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sSql As String = ""
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            ocmd.Connection = oconn

            ' Null visit dates are replaced by a far-future date, so VSD_DATE is never null in the
            ' result.
            sSql = "select distinct nvl(VSD_DATE,to_date('01/01/8000','dd/MM/yyyy')) VSD_DATE , DOC_NAME LASTVISITDOCTOR,PT_NO,DOCTOR.DO_CODE VSTDOCODE "
            sSql = sSql & "from visitdetl , doctor where visitdetl.DO_CODE =doctor.DO_CODE and VSC_SLNO =( select max ( VSC_SLNO ) from visitmast where pt_no ='" & Replace(PtNo, "'", "''") & "' ) "
            ocmd.CommandText = sSql

            Using myDataReader As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(myDataReader)
            End Using
            oconn.Close()
            GetVisitDetails = odt
        Catch ex As Exception

            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same latest-visit lookup as GetVisitDetails but without DISTINCT and with only the
    ''' date and doctor name. Several detail rows for that visit therefore give repeated rows.
    ''' </summary>
    Public Function GetVisitDoctorName(ByVal PtNO As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim oda As OleDbDataAdapter
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sSql As String = ""
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            ocmd.Connection = oconn

            sSql = "select  nvl(VSD_DATE,to_date('01/01/8000','dd/MM/yyyy')) VSD_DATE , DOC_NAME LASTVISITDOCTOR "
            sSql = sSql & "from visitdetl , doctor where visitdetl.DO_CODE =doctor.DO_CODE and VSC_SLNO =( select max ( VSC_SLNO ) from visitmast where pt_no ='" & Replace(PtNO, "'", "''") & "' )"
            ocmd.CommandText = sSql

            Using myDataReader As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(myDataReader)
            End Using
            oconn.Close()
            GetVisitDoctorName = odt
        Catch ex As Exception

            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls the database function Available_discount for one patient through dual and returns its
    ''' scalar result as text. Errors are logged and rethrown, so the "0" default is never returned
    ''' after a failure.
    ''' </summary>
    Public Function GetAvailableDIscountBalance(ByVal ptno As String) As String
        Dim oAppSetting As New AppSettings
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim sSql As String = ""
        Dim sReturn As String = "0"
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()
            ocmd.Connection = oconn
            sSql = "select Available_discount('" & Replace(ptno, "'", "''") & "') from dual "
            ocmd.CommandText = sSql
            sReturn = ocmd.ExecuteScalar
            oconn.Close()
            Return sReturn
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Passes the patient number, the previous and current discounts as quoted literals, and
    ''' today's server date truncated to the day by the dd/MM/yyyy to_date, to PTWISE_DISCCHECK. Its
    ''' scalar result is returned as text.
    ''' </summary>
    Public Function PatientWiseDiscCheck(ByVal PntNo As String, ByVal PrevDisc As Double, ByVal CurDisc As Double) As String
        Dim oAppSetting As New AppSettings
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim sSql As String = ""
        Dim sReturn As String = "0"
        Dim sMsg As String
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()
            ocmd.Connection = oconn
            ' Both discount values are wrapped in quotes, so the database converts the text to the
            ' function's parameter types.
            sSql = "select PTWISE_DISCCHECK(" & "'" & Replace(PntNo, "'", "''") & "'" & "," & "'" & PrevDisc & "'" & "," & "'" & CurDisc & "'" & ",to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & "," & "'" & "dd/MM/yyyy'" & ")) from dual"
            ocmd.CommandText = sSql
            sReturn = ocmd.ExecuteScalar
            oconn.Close()
            Return sReturn
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the same call shape as PatientWiseDiscCheck with the same arguments but calls
    ''' DISC_CHECK instead, and returns its scalar result as text.
    ''' </summary>
    Public Function UpdateDiscount(ByVal PntNo As String, ByVal PrevDisc As Double, ByVal CurDisc As Double) As String
        Dim oAppSetting As New AppSettings
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim sSql As String = ""
        Dim sReturn As String = "0"
        Dim sMsg As String
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()
            ocmd.Connection = oconn
            sSql = "select DISC_CHECK(" & "'" & Replace(PntNo, "'", "''") & "'" & "," & "'" & PrevDisc & "'" & "," & "'" & CurDisc & "'" & ",to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & "," & "'" & "dd/MM/yyyy'" & ")) from dual"
            ocmd.CommandText = sSql
            sReturn = ocmd.ExecuteScalar
            oconn.Close()
            Return sReturn
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the credit limit and credit given for one admission and customer code, with nulls
    ''' reported as 0. No matching row gives an empty table, and a failure is logged and gives
    ''' Nothing.
    ''' </summary>
    Public Function GetPatientCreditLimt(ByVal IPNO As String, ByVal CuCode As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim oda As OleDbDataAdapter
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sSql As String = ""
        Try
            oconn.ConnectionString = oAppSetting.GetConnectionString()
            oconn.Open()
            ocmd.Connection = oconn
            sSql = " SELECT NVL(CREDIT_LIMIT,0)as CREDIT_LIMIT, NVL(CREDIT_GIVEN , 0)as CREDIT_GIVEN FROM IPCREDITLIMIT "
            sSql = sSql & " WHERE IP_NO ='" & Replace(IPNO, "'", "''") & "' and CU_CODE='" & Replace(CuCode, "'", "''") & "'"
            ocmd.CommandText = sSql
            Using myDataReader As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(myDataReader)
            End Using

            oconn.Close()
            GetPatientCreditLimt = odt
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

End Class
