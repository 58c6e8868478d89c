' Reads patient records from an Oracle database over OLE DB for patient lists and the front desk.
' GetPatientList and GetFrontDeskDatatable each open their own connection from AppSettings, build
' one SQL string, load the reader into a DataTable and return it, or log the error and return
' Nothing. GetFilterConditions turns a Criteria collection into a WHERE fragment of column tests
' joined by each item's link operator, and GetPatientAsDt passes that fragment on to GetDatatable.
' Filter text from callers is pasted into the SQL, so it must use the table aliases the queries
' declare, chiefly A for PATIENT.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class PatientDAL

#Region "Variables"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns one row per patient with its lookup descriptions. When sFilterConditions is not
    ''' blank, it is appended after an AND.
    ''' </summary>
    Public Function GetPatientList(Optional sFilterConditions As String = "") As Data.DataTable
        Dim objset As New AppSettings
        Dim strSql As String = ""
        Dim objCon As New System.Data.OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim tblPatients As New DataTable
        Try
            objCon.ConnectionString = objset.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon

            strSql = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode, B.SAC_ALIAS Salutation,"
            strSql = strSql & "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE,  "
            ' M, F, T and O become words, and any other code, null included, falls to the default
            ' 'Other'. PTD_DOB comes back as dd-mm-yyyy text, not as a date.
            strSql = strSql & "A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE,  decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, TO_CHAR( A.PTD_DOB,'dd-mm-yyyy') PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  "
            ' Each non-zero part of the age gets its unit letter and a space, and zero or null
            ' parts are skipped. For example, 5 years, 0 months and 12 days gives '5Y 12D '. An
            ' age that is zero in all three parts gives null.
            strSql = strSql & "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            strSql = strSql & "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  "
            strSql = strSql & "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "

            strSql = strSql & " A.PTC_PRADD1 PTC_PRADD1, "
            strSql = strSql & " A.PTC_PRADD2  PTC_PRADD2, "
            strSql = strSql & " A.PTC_PRADD3 PTC_PRADD3, "
            strSql = strSql & " A.PTC_PRADD4 PTC_PRADD4, "
            strSql = strSql & " A.PTC_PRPIN PRPIN, "
            ' A ', ' follows each of the first three parts only when that part is not null, so
            ' missing parts leave no doubled commas. The local address below is joined by the same
            ' rule.
            strSql = strSql & " PTC_PRADD1 || decode(PTC_PRADD1,null,'',', ') || PTC_PRADD2 ||decode(PTC_PRADD2,null,'',', ')|| PTC_PRADD3 ||decode(PTC_PRADD3,null,'',', ')|| PTC_PRADD4 PtAddress, "
            strSql = strSql & " PTC_LOADD1 || decode(PTC_LOADD1,null,'',', ') || PTC_LOADD2 ||decode(PTC_LOADD2,null,'',', ')|| PTC_LOADD3 ||decode(PTC_LOADD3,null,'',', ')|| PTC_LOADD4 PtLocalAddress, "
            strSql = strSql & " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
            strSql = strSql & " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
            strSql = strSql & " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
            strSql = strSql & " A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  "
            strSql = strSql & "D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
            strSql = strSql & "A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
            strSql = strSql & "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
            strSql = strSql & "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
            ' PTC_ACTIVE is a constant 'Y' on every row and is not read from PATIENT.
            strSql = strSql & "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
            strSql = strSql & "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
            ' The 'Dr. ' prefix is added only when a doctor row matched, so otherwise
            ' LastVisitedDoctor is null.
            strSql = strSql & " K.REC_DESC KinRelation,    DECODE (J.DOC_NAME, NULL, '', 'Dr. ' || J.DOC_NAME) LastVisitedDoctor,   "
            strSql = strSql & " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION, A.PTC_EMPID EmployeeID,A.PTC_GUARDIAN as Guardian "
            strSql = strSql & "FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O  "
            strSql = strSql & "Where   "
            ' Every lookup uses Oracle's (+) on the lookup side, so a patient with a null or
            ' unmatched code still appears, with null lookup columns.
            strSql = strSql & "A.SA_CODE=B.SA_CODE(+)  "

            strSql = strSql & "and A.RG_CODE=C.RG_CODE(+)  "
            strSql = strSql & "and A.RL_CODE=D.RL_CODE(+)   "
            strSql = strSql & "and A.US_CODE=F.US_CODE(+)  "
            strSql = strSql & "and A.MS_CODE=G.MS_CODE(+)   "
            strSql = strSql & "and A.IS_CODE=H.IS_CODE(+)   "
            strSql = strSql & "and A.OC_CODE=I.OC_CODE(+)  "
            strSql = strSql & " and A.RE_CODE = K.RE_CODE(+)  "
            strSql = strSql & " and A.PTC_LADOCODE = J.DO_CODE(+) "
            strSql = strSql & " and A.PTC_BLOODGROUP = L.BG_CODE(+) "
            strSql = strSql & " and A.OR_CODE = O.OR_CODE(+) "
            ' The (+) is on the HOSPITAL side here too, so this is still an outer join on
            ' PTC_MHCODE.
            strSql = strSql & " and E.HO_CODE(+) = A.PTC_MHCODE "
            ' A blank or all-space filter adds nothing, and every patient is returned.
            If sFilterConditions.Trim().Length > 0 Then

                strSql = strSql & "AND " & sFilterConditions.Trim
            End If
            objCmd.CommandText = strSql

            ' Load takes its schema from the reader, so the DataTable column names are the aliases
            ' in the SELECT.
            Using dataReader As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader()

                tblPatients.Load(dataReader)
            End Using

            objCon.Close()

            Return tblPatients

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this path needs an ASP.NET
            ' request. Callers get Nothing and must test for it.
            objset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally disposes the command and connection on both the success and the error path.
            objCmd.Dispose()
            objCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The doctor code and in_code are passed to GetDatatable unchanged. Only the criteria are
    ''' turned into SQL here.
    ''' </summary>
    Public Function GetPatientAsDt(ByVal _Criteria As Criteria, Optional DoctorCode As String = "", Optional ByVal in_code As String = "") As DataTable
        Dim sFilter As String = GetFilterConditions(_Criteria)
        Return GetDatatable(sFilter, DoctorCode, in_code)
    End Function

    ''' <summary>
    ''' Builds the SQL filter conditions from the given criteria
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        ' sFilterCondition collects ' <test> <link>' pieces. sFilter first holds the current
        ' item's column and then its whole test.
        Dim sFilterCondition As String = ""
        Dim sFilter As String = ""

        Dim _CriteriaCollection As IEnumerator(Of CriteriaItem) = Nothing
        Try
            _CriteriaCollection = _Criteria.GetCriteria().GetEnumerator
            Do While _CriteriaCollection.MoveNext
                ' Known field names map to PATIENT columns under alias A. Any other name is used
                ' as raw column text, so it must be valid in the query that receives the fragment.
                Select Case _CriteriaCollection.Current.Field
                    Case "PtNo"
                        sFilter = "A.PT_NO"
                    Case "PtDate"
                        sFilter = "A.PTD_DATE"
                    Case "SalutationCode"
                        sFilter = "A.SA_CODE"
                    Case "PtFullName"
                        sFilter = "A.PTC_PTNAME"
                    Case "PtFirstName"
                        sFilter = "A.FIRSTNAME"
                    Case "PtMiddleName"
                        sFilter = "A.MIDDLENAME"
                    Case "PtLastName"
                        sFilter = "A.LASTNAME"
                    Case "PtGender"
                        sFilter = "A.PTC_SEX"
                    Case "PtDOB"
                        sFilter = "A.PTD_DOB"
                    Case "PtAddress"
                        ' The four local address lines are joined with no separator, so one LIKE
                        ' searches them all at once.
                        sFilter = "A.PTC_LOADD1 || A.PTC_LOADD2 || A.PTC_LOADD3 || A.PTC_LOADD4"
                    Case "PtAddress1"
                        sFilter = "A.PTC_LOADD1"
                    Case "PtAddress2"
                        sFilter = "A.PTC_LOADD2"
                    Case "PtAddress3"
                        sFilter = "A.PTC_LOADD3"
                    Case "PtAddress4"
                        sFilter = "A.PTC_LOADD4"
                    Case "PtPinCode"
                        sFilter = "A.PTC_LOPIN"
                    Case "PtPhone"
                        sFilter = "A.PTC_LOPHONE"
                    Case "PtMobile"
                        sFilter = "A.PTC_MOBILE"
                    Case "PtEmail"
                        sFilter = "A.PTC_EMAIL"
                    Case "PtServiceNo"
                        sFilter = "A.PTC_SERVNO"
                    Case "PtCivilCardNo"
                        sFilter = "A.PTC_CIVILCARDNO"
                    Case "PtPhoto"
                        sFilter = "A.PTC_PATIENTIMAGENAME"
                    Case "EditDate"
                        sFilter = "A.PTD_EDDATE"
                    Case "PtNationality"
                        sFilter = "A.PTC_NATIONALITY"
                    Case "PtNationalId"
                        sFilter = "A.PTC_CIVILCARDNO"
                    Case "PtEmployeeID"
                        sFilter = "A.PTC_EMPID"
                    Case "Organisation"
                        sFilter = "A.ORGANISATIONCODE"
                    Case "PtRegionCode"
                        sFilter = "A.RG_CODE"
                    Case "PtReligionCode"
                        sFilter = "A.RL_CODE"
                    Case "OccupationCode"
                        sFilter = "A.OC_CODE"
                    Case "PtNationalId"
                        sFilter = "A.PTC_CIVILCARDNO"
                    ' Age filters compare only the whole-year count.
                    Case "PtAge"
                        sFilter = "A.PTN_YEARAGE"
                    Case Else
                        sFilter = _CriteriaCollection.Current.Field
                End Select

                ' LIKE upper-cases both the column and the value and wraps the value in %, which
                ' makes a case-insensitive contains test. For example, PtLastName with o'neil
                ' gives upper(A.LASTNAME) LIKE '%O''NEIL%'. The operator keeps the case the caller
                ' gave.
                Select Case _CriteriaCollection.Current.Operators.ToUpper
                    Case "LIKE"
                        sFilter = "upper(" & sFilter & ") " & _CriteriaCollection.Current.Operators & " '%" & _CriteriaCollection.Current.FieldValue.ToString.ToUpper.Replace("'", "''") & "%'"
                    Case Else
                        ' Other operators pick their quoting from the value's runtime type. A
                        ' Nothing FieldValue makes GetType throw, and the exception leaves this
                        ' method after Finally disposes the enumerator.
                        Select Case _CriteriaCollection.Current.FieldValue.GetType().ToString
                            Case "System.String"
                                ' Single quotes inside the string are doubled, so a value such as
                                ' O'Neil stays inside the literal.
                                sFilter = sFilter & " " & _CriteriaCollection.Current.Operators & " '" & Replace(CStr(_CriteriaCollection.Current.FieldValue), "'", "''") & "'"
                            Case "System.Int32", "System.Int64", "System.Decimal"
                                sFilter = sFilter & " " & _CriteriaCollection.Current.Operators & " " & _CriteriaCollection.Current.FieldValue & ""
                            Case "System.DateTime"
                                ' The invariant culture keeps English month abbreviations in
                                ' dd/MMM/yyyy whatever the thread culture is.
                                sFilter = sFilter & " " & _CriteriaCollection.Current.Operators & " '" & CDate(_CriteriaCollection.Current.FieldValue).ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
                        End Select

                End Select

                ' Each test ends with its own LinkOperators value, so the last item leaves a link
                ' dangling, which is trimmed below.
                If sFilter.Length > 0 Then
                    sFilterCondition = sFilterCondition & " " & sFilter & " " & _CriteriaCollection.Current.LinkOperators
                    sFilter = ""
                End If
            Loop
        Finally
            ' Finally disposes the enumerator on the normal path and when a conversion throws.
            If Not _CriteriaCollection Is Nothing Then
                _CriteriaCollection.Dispose()
            End If
        End Try

        ' Only one trailing ' AND' or ' OR' is removed, matched case-insensitively. For example,
        ' items PT_NO = '1' AND and PTC_SEX = 'M' AND give " A.PT_NO = '1' AND A.PTC_SEX = 'M'".
        ' An empty criteria list returns "".
        If Right(sFilterCondition.ToUpper, 4) = " AND" Then
            sFilterCondition = sFilterCondition.Substring(0, sFilterCondition.Length - 4)
        ElseIf Right(sFilterCondition.ToUpper, 3) = " OR" Then
            sFilterCondition = sFilterCondition.Substring(0, sFilterCondition.Length - 3)
        End If

        Return sFilterCondition
    End Function

    ''' <summary>
    ''' Lists ADVBOOKBLCK bookings for the session's hospital code, with patient, doctor, salutation
    ''' and booking-user details. Rows are ordered by PTDATE, then by PTFULLNAME.
    ''' </summary>
    Public Function GetFrontDeskDatatable(Optional conditions As String = "") As DataTable
        Dim objset As New AppSettings
        Dim strSql As String = ""
        Dim objCon As New System.Data.OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim tblPatients As New DataTable
        Try

            sClinicalUser = objset.GetClinicalUser()
            objCon.ConnectionString = objset.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon

            strSql = "   SELECT C.PT_NO AS PTNO, "
            strSql = strSql & "         C.PTD_DATE AS PTDATE, "
            ' The scalar subquery needs HOSPITAL to hold exactly one row. More than one row makes
            ' Oracle raise an error, which the catch below turns into Nothing.
            strSql = strSql & "         (SELECT HO_CODE FROM HOSPITAL) AS HOSPITALCODE, "
            strSql = strSql & "         C.SA_CODE AS SALUTATIONCODE, "
            strSql = strSql & "         INITCAP (B.SAC_ALIAS) AS SALUTATION, "
            ' The full name, mobile, doctor and remarks come from the booking row C, so they are
            ' filled even for bookings with no registered patient. The A columns are null for
            ' those bookings.
            strSql = strSql & "         INITCAP (C.PTC_NAME) AS PTFULLNAME, "
            strSql = strSql & "         A.FIRSTNAME AS PTFIRSTNAME, "
            strSql = strSql & "         A.MIDDLENAME AS PTMIDDLENAME, "
            strSql = strSql & "         A.LASTNAME AS PTLASTNAME, "
            strSql = strSql & "         A.PTC_SEX AS PTGENDER, "
            strSql = strSql & "         A.PTD_DOB AS PTDOB, "
            strSql = strSql & "            DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
            strSql = strSql & "         || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
            strSql = strSql & "         || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D ') "
            strSql = strSql & "            AS PTAGE, "
            ' In Oracle '' is null, and DECODE treats two nulls as equal. So a booking with no
            ' PT_NO shows its own PTC_ADD1, and a registered patient shows the joined local
            ' address.
            strSql = strSql & "         DECODE(C.PT_NO,'',Initcap(C.PTC_ADD1),Initcap(A.PTC_LOADD1) || decode(A.PTC_LOADD1,null,'',', ') || Initcap(A.PTC_LOADD2) ||decode(A.PTC_LOADD2,null,'',', ')|| Initcap(A.PTC_LOADD3) ||decode(A.PTC_LOADD3,null,'',', ')|| Initcap(A.PTC_LOADD4)) AS ADDRESS, "
            strSql = strSql & "         A.PTC_LOADD1 AS PTADDRESS1, "
            strSql = strSql & "         A.PTC_LOADD2 AS PTADDRESS2, "
            strSql = strSql & "         A.PTC_LOADD3 AS PTADDRESS3, "
            strSql = strSql & "         A.PTC_LOADD4 AS PTADDRESS4, "
            strSql = strSql & "         A.PTC_LOPIN AS PTPINCODE, "
            strSql = strSql & "         A.PTC_LOPHONE AS PTPHONE, "
            strSql = strSql & "         C.PTC_MOBILE AS PTMOBILE, "
            strSql = strSql & "         A.PTC_EMAIL AS PTEMAIL, "
            strSql = strSql & "         A.PTC_SERVNO AS PTSERVICENO, "
            strSql = strSql & "         A.PTC_CIVILCARDNO AS PTCIVILCARDNO, "
            strSql = strSql & "         A.PTC_PATIENTIMAGENAME AS PTPHOTO, "
            strSql = strSql & "        A.PTD_EDDATE AS EDITDATE, "
            strSql = strSql & "         INITCAP (A.PTC_NATIONALITY) AS PTNATIONALITY, "
            strSql = strSql & "         A.IS_CODE SOURCEINFOCODE, "
            strSql = strSql & "         NVL (A.PTC_ALERT, 'N') PTALERT, "
            strSql = strSql & "         NVL (Initcap(C.PTC_REMARKS), '') PTALERTREMARKS, "
            strSql = strSql & "         C.DO_CODE AS DOCTORCODE, "
            strSql = strSql & "         C.DON_TOKEN AS TOKEN, "
            strSql = strSql & "         Initcap(D.DOC_NAME) AS DOCTORNAME, "
            ' APPOINMENTDATE uses slashes and BOOKINGDATE uses dashes. Both are 12-hour times with
            ' am or pm.
            strSql = strSql & "         TO_CHAR (C.PTD_DATETIME, 'dd/MM/yyyy hh:mi:ss am') AS APPOINMENTDATE, "
            strSql = strSql & "         TO_CHAR (C.ADD_DATE, 'dd-MM-yyyy hh:mi:ss am') AS BOOKINGDATE, "
            ' 'N' maps to 'No ' with a trailing space, and any other flag maps to a single space.
            strSql = strSql & "         DECODE (C.PTC_STANDBY,  'Y', 'Yes',  'N', 'No ',  ' ') AS STANDBY, "
            ' Because DECODE matches null with '', a null cancel flag reads 'Appointment Fixed'.
            ' Any value other than 'Y' or null gives null.
            strSql = strSql & "         DECODE (C.ADC_CANCEL, "
            strSql = strSql & "                 'Y', 'Appointment Cancelled', "
            strSql = strSql & "                 '', 'Appointment Fixed', "
            strSql = strSql & "                 '') "
            strSql = strSql & "            AS CANCELED, "
            strSql = strSql & "         A.PTC_EMPID AS EMPID, "
            strSql = strSql & "         C.US_CODE, "
            strSql = strSql & "         Initcap(E.USC_NAME) USC_NAME"
            strSql = strSql & "    FROM PATIENT A, "
            strSql = strSql & "         salutation B, "
            strSql = strSql & "         ADVBOOKBLCK C, "
            strSql = strSql & "         DOCTOR D, "
            strSql = strSql & "         USERS E "
            ' DOCTOR is the only inner join, so a booking whose DO_CODE has no doctor row is
            ' dropped. The other tables are outer-joined.
            strSql = strSql & "   WHERE   C.SA_CODE  = B.SA_CODE(+) "
            strSql = strSql & "         AND C.PT_NO =  A.PT_NO (+) "
            strSql = strSql & "         AND C.DO_CODE = D.DO_CODE "
            ' The hospital code comes from the ASP.NET session, with its quotes doubled. A missing
            ' value ends as C.MH_CODE = '', which Oracle treats as null, so no rows match.
            strSql = strSql & "         AND C.MH_CODE = '" & Replace(CStr(Web.HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            strSql = strSql & "         AND C.US_CODE = E.US_CODE(+) "
            ' This test only drops bookings whose PTD_DATE is null.
            strSql = strSql & "         AND TRUNC (C.PTD_DATE) IS NOT NULL "
            ' conditions is appended as it stands, with no AND added, so it must start with its
            ' own connector, for example ' AND C.DO_CODE = ...'.
            If conditions.Trim().Length > 0 Then

                strSql = strSql & conditions.Trim
            End If

            ' The positions refer to the SELECT list: 2 is PTDATE and 6 is PTFULLNAME. Inserting a
            ' column before them changes the sort.
            strSql = strSql & " order by 2, 6"

            objCmd.CommandText = strSql

            Using dataReader As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader()

                tblPatients.Load(dataReader)
            End Using

            objCon.Close()

            Return tblPatients


        Catch ex As Exception
            ' The error is only logged, and the method returns Nothing instead of throwing.
            objset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function


#End Region
End Class
