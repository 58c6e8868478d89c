' Checks a patient record against details sent through an API, and reads the portal's patient, lab
' bill, schedule and appointment lists. Each method builds its own AppSettings and opens its own
' OLE DB connection from GetConnectionString. It then assembles Oracle SQL text, binds optional
' filters as positional "?" values in the order they are appended, and loads the reader into a
' DataTable. The two validation methods declare no return type, so they return Object: the patient
' DataTable on success or a message string on failure, and callers must test which one came back.
' Errors are written with SaveTextToFile and become Nothing, False or a message rather than being
' rethrown.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Linq

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Only one check runs. A non-empty MobileNo selects the mobile test, and DateofBirth is then
    ''' ignored. The birth date is tested only when MobileNo is empty and DateofBirth is not the
    ''' default Date. When both are left out, finding the patient is enough to return the DataTable.
    ''' </summary>
    Public Function ValidatePatientFromAPI(ByVal PatientNo As String, Optional ByVal MobileNo As String = "", Optional ByVal DateofBirth As Date = Nothing)
        Dim _common As New AppSettings
        Try
            Dim objPatient As New PatientDto
            Dim dt As New DataTable
            Dim sqlQuery = ""
            Dim PatientDal As New PatientDAL
            Dim CDB As New ClassDbFunctions

            ' Only the patient number is passed, and every test below reads just the first
            ' returned row.
            dt = PatientDal.GetPatientById(PatientNo, "", "", "", "")
            ' sqlQuery holds the user message, not SQL. A mobile failure replaces "or Date of
            ' Birth" with a space, and a birth-date failure replaces "Mobile Number or", so the
            ' text names only the detail that was checked.
            sqlQuery = "Unable to find the Patient in Hospital with the given details. Please check whether you have updated the Mobile Number or Date of Birth in Hospital."

            If dt.Rows.Count > 0 Then

                If Not MobileNo = "" Then
                    ' A patient with no stored mobile number fails at once, before the portal
                    ' settings are read.
                    If IsDBNull(dt.Rows(0).Item("PTC_MOBILE")) = True Then
                        sqlQuery = sqlQuery.Replace("or Date of Birth", " ")
                        Throw New Exception(sqlQuery)
                    Else
                        Dim objCri As New Criteria
                        Dim hos As New HospitalDAL
                        ' GetHospital with an empty Criteria is indexed at 0. An empty result
                        ' throws, and the catch then returns that exception's message instead of
                        ' the patient message.
                        Dim objHos As HospitalDto = hos.GetHospital(objCri)(0)
                        Dim portalDAL As New PortalUserDAL
                        Dim ds As DataTable = portalDAL.GetPortalSettings(objHos.HospitalCode)
                        Dim rowsToEdit As DataRow() = ds.Select("[MH_CODE]='" & objHos.HospitalCode & "'")
                        Dim EnableVal As String = ""
                        Dim ValidDigitCount As Integer = 0
                        Dim DefCountryPrefix As String = ""
                        ' Without a settings row, EnableVal stays "" and ValidDigitCount stays 0,
                        ' so the strict branch runs. There Right(MobileNo, 0) is "", and the check
                        ' fails for every number.
                        If Not IsNothing(rowsToEdit) AndAlso rowsToEdit.Count > 0 Then
                            EnableVal = rowsToEdit(0).Item("PSC_ENABLEMOBILEVALIDATION")
                            ValidDigitCount = rowsToEdit(0).Item("PSN_VALIDMOBILEDIGITS")
                            DefCountryPrefix = rowsToEdit(0).Item("PSC_DEFCOUNTRYCODE")
                        End If

                        ' "N" selects a loose test. Spaces are removed from both numbers, and the
                        ' entered one need only occur somewhere in the stored one: stored "98 7654
                        ' 3210" and entered "7654 3210" pass.
                        If EnableVal = "N" Then
                            If Not dt.Rows(0).Item("PTC_MOBILE").ToString.Replace(" ", "").IndexOf(MobileNo.Replace(" ", "")) >= 0 Then
                                sqlQuery = sqlQuery.Replace("or Date of Birth", " ")
                                Throw New Exception(sqlQuery)
                            End If
                        Else
                            ' Any other flag value compares only the last ValidDigitCount
                            ' characters of the trimmed input. With 10 digits, entered "+91
                            ' 9876543210" gives "9876543210", which must occur in the trimmed
                            ' stored number. An input shorter than 10 characters fails on length.
                            ' Inner spaces are kept here, unlike in the loose test.
                            Dim _DbMobileNo As String = dt.Rows(0).Item("PTC_MOBILE").ToString.Trim()
                            Dim _MobileNo As String
                            _MobileNo = Microsoft.VisualBasic.Right(MobileNo.ToString.Trim(), ValidDigitCount)
                            If _MobileNo = "" OrElse _MobileNo.Length < ValidDigitCount OrElse Not _DbMobileNo.Contains(_MobileNo) Then
                                sqlQuery = sqlQuery.Replace("or Date of Birth", " ")
                                Throw New Exception(sqlQuery)
                            End If
                        End If

                    End If
                ElseIf Not DateofBirth = Nothing Then
                    ' Reached only when MobileNo is empty. A missing stored birth date fails
                    ' straight away.
                    If IsDBNull(dt.Rows(0).Item("PTD_DOB")) = True Then
                        sqlQuery = sqlQuery.Replace("Mobile Number or", " ")
                        Throw New Exception(sqlQuery)
                    Else
                        ' Both dates pass through the same GetDateString call and "dd/MM/yyyy"
                        ' mask, so they match only when the two formatted strings are equal.
                        If Not CDB.GetDateString(dt.Rows(0).Item("PTD_DOB"), "dd/MM/yyyy") = CDB.GetDateString(DateofBirth, "dd/MM/yyyy") Then
                            sqlQuery = sqlQuery.Replace("Mobile Number or", " ")
                            Throw New Exception(sqlQuery)
                        End If
                    End If
                End If
                Return dt
            Else
                ' A patient number with no record returns the full two-detail message directly,
                ' without going through the catch, so nothing is logged.
                Return sqlQuery
            End If
        Catch ex As Exception
            ' Every failed check and every unexpected error lands here. The inputs are logged and
            ' the exception's message becomes the return value.
            _common.SaveTextToFile("PortalUser ValidatePatient, Validation Failed : PatientNo[" & PatientNo & "], Mobile[" & MobileNo & "],DateOfBirth[" & DateofBirth & "]", Nothing, "", "")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns Object like the method above: the patient DataTable when the name check passes,
    ''' otherwise a message string. An unknown patient number returns the message unlogged.
    ''' </summary>
    Public Function ValidatePatientMRDWithNameFromAPI(ByVal PatientNo As String, Optional ByVal PatientName As String = "")
        Dim _common As New AppSettings
        Try
            Dim objPatient As New PatientDto
            Dim dt As New DataTable
            Dim sqlQuery = ""
            Dim PatientDal As New PatientDAL
            Dim CDB As New ClassDbFunctions
            Dim strFirstFiveChar As String = ""

            dt = PatientDal.GetPatientById(PatientNo, "", "", "", "")
            sqlQuery = "MRD Number is not Matching. Please check in Hospital Records."

            If dt.Rows.Count > 0 Then
                ' A patient without a stored name fails. Otherwise the first five characters of
                ' the upper-cased, trimmed input are kept: "john smith" gives "JOHN " and then
                ' "JOHN" after the second trim.
                If Not IsDBNull(dt.Rows(0).Item("PTC_PTNAME")) = True Then
                    strFirstFiveChar = Microsoft.VisualBasic.Left(PatientName.ToUpper().Trim(), 5).Trim()
                Else
                    Throw New Exception(sqlQuery)
                End If
                ' Both rules must hold. First, the trimmed input must be at least as long as the
                ' shorter of 5 and the trimmed PatientName column. Second, the prefix without
                ' spaces must appear in PTC_PTNAME upper-cased without spaces. A stored name of 3
                ' letters needs at least 3 typed characters, and "JOHN" is found in "JOHNSMITH".
                If PatientName.Trim().Length < Math.Min(5, dt.Rows(0).Item("PatientName").ToString.Trim().Length) OrElse Not dt.Rows(0).Item("PTC_PTNAME").ToString.ToUpper().Replace(" ", "").IndexOf(strFirstFiveChar.Replace(" ", "")) >= 0 Then
                    Throw New Exception(sqlQuery)
                End If
                Return dt
            Else
                Return sqlQuery
            End If
        Catch ex As Exception
            _common.SaveTextToFile("PortalUser ValidatePatientMRDWithNameFromAPI, Validation Failed : PatientNo[" & PatientNo & "], PatientName[" & PatientName & "]", Nothing, "", "")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no PORTALUSER row has this name, compared upper-cased on both sides,
    ''' so "Admin" counts as taken when "ADMIN" exists. Any error also returns False, which reads
    ''' the same as a taken name.
    ''' </summary>
    Public Function CheckAvailability(ByVal Username As String) As Boolean
        Dim _common As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim objSqlCommand As New OleDbCommand

        Dim strSQLString As String = ""
        Dim intCnt As Integer = 0

        Try
            objSqlConnection.ConnectionString = _common.GetConnectionString
            objSqlConnection.Open()

            objSqlCommand.Connection = objSqlConnection

            strSQLString = "Select nvl(count(*),0) from PORTALUSER where upper(PUC_NAME) = ?"
            objSqlCommand.Parameters.AddWithValue("PUC_NAME", Username.ToUpper)

            objSqlCommand.CommandText = strSQLString
            intCnt = Val(objSqlCommand.ExecuteScalar & "")

            objSqlConnection.Close()

            If intCnt = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            _common.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the members linked to one portal user. For each column, the hospital PATIENT row
    ''' (alias B) is preferred when the member's PT_NO matches one. Otherwise the portal's own copy
    ''' (alias A) is used. Returns Nothing on any failure.
    ''' </summary>
    Public Function GetLinkedPatients(ByVal PunCode As Int64) As DataTable
        Dim _common As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim objSqlCommand As New OleDbCommand
        Dim datTemp As New DataTable
        Dim strSQLString As String = ""
        Try
            objSqlConnection.ConnectionString = _common.GetConnectionString
            objSqlConnection.Open()

            objSqlCommand.Connection = objSqlConnection
            ' SLNO numbers rows by the hospital record's name (B.PTC_PTNAME). The final ORDER BY
            ' sorts by member number first, so SLNO need not rise down the result.
            strSQLString = " SELECT ROW_NUMBER () OVER (ORDER BY B.PTC_PTNAME) AS SLNO, "
            strSQLString = strSQLString & "         INITCAP ( "
            ' The salutation alias loses its dots before ". " is added, and INITCAP cases the
            ' whole text: alias "Mr." and name "JOHN DOE" give "Mr. John Doe".
            strSQLString = strSQLString & "               REPLACE (NVL (C.SAC_ALIAS, D.SAC_ALIAS), '.', '') "
            strSQLString = strSQLString & "            || '. ' "
            strSQLString = strSQLString & "            || NVL (B.PTC_PTNAME, A.PTC_NAME)) "
            strSQLString = strSQLString & "            PATIENTNAME, "
            strSQLString = strSQLString & "         NVL (C.SAC_ALIAS, D.SAC_ALIAS) SAC_ALIAS, "
            strSQLString = strSQLString & "         NVL (B.PTC_PTNAME, A.PTC_NAME) PTC_PTNAME, "
            ' A member without a hospital number gets "M" plus the member serial, so member 3
            ' shows as "M3".
            strSQLString = strSQLString & "         NVL(A.PT_NO,'M'||PPN_MEMBERSLNO) PT_NO, "
            strSQLString = strSQLString & "         NVL (B.PTC_MOBILE, A.PTC_MOBILE) PTC_MOBILE, "
            strSQLString = strSQLString & "         NVL (B.PTC_EMAIL, A.PTC_EMAIL) PTC_EMAIL, "
            strSQLString = strSQLString & "         NVL (B.PTD_DOB, A.PTD_DOB) PTD_DOB, "
            strSQLString = strSQLString & "         A.PPN_ACTIVE, "
            strSQLString = strSQLString & "         A.PUN_SLNO, "
            ' Address parts are joined with ", " only before parts that are not null: "12 Main",
            ' null, "City", null gives "12 Main, City".
            strSQLString = strSQLString & "            NVL (B.PTC_LOADD1, A.PTC_ADD1) "
            strSQLString = strSQLString & "         || DECODE (NVL (B.PTC_PRADD1, A.PTC_LOADD2), NULL, '', ', ') "
            strSQLString = strSQLString & "         || NVL (B.PTC_PRADD1, A.PTC_LOADD2) "
            strSQLString = strSQLString & "         || DECODE (NVL (B.PTC_PRADD2, A.PTC_LOADD3), NULL, '', ', ') "
            strSQLString = strSQLString & "         || NVL (B.PTC_PRADD2, A.PTC_LOADD3) "
            strSQLString = strSQLString & "         || DECODE (NVL (B.PTC_PRADD3, A.PTC_LOADD4), NULL, '', ', ') "
            strSQLString = strSQLString & "         || NVL (B.PTC_PRADD3, A.PTC_LOADD4) "
            strSQLString = strSQLString & "            PTADDRESS, "
            strSQLString = strSQLString & "         NVL (A.DNC_CODE, "
            ' DNC_CODE falls back to '-1' for a member with a hospital number and to '-2' for one
            ' without.
            strSQLString = strSQLString & "              CASE WHEN A.PT_NO IS NOT NULL THEN '-1' ELSE '-2' END) "
            strSQLString = strSQLString & "            DNC_CODE, "
            strSQLString = strSQLString & "         A.PPN_MEMBERSLNO ,A.SA_CODE as SalutationCode,A.PTC_SEX as Gender,ptc_recode  as Relation, Relation.REC_DESC,A.PIC_SLNO as InsuranceSlno  "
            strSQLString = strSQLString & "    FROM PORTALPATIENTS A, "
            strSQLString = strSQLString & "         PATIENT B, "
            strSQLString = strSQLString & "         SALUTATION C, "
            strSQLString = strSQLString & "         SALUTATION D, Relation,PortalInsurance   "
            ' The (+) marks are Oracle outer joins, so a portal member stays in the list even with
            ' no matching patient, salutation, relation or insurance row.
            strSQLString = strSQLString & "   WHERE     A.PT_NO = B.PT_NO(+) "
            strSQLString = strSQLString & "         AND B.SA_CODE = C.SA_CODE(+) "
            strSQLString = strSQLString & "         AND A.SA_CODE = D.SA_CODE(+) "
            strSQLString = strSQLString & "         AND A.ptc_recode = Relation.RE_CODE(+) "
            strSQLString = strSQLString & "         AND A.PIC_SLNO = PortalInsurance.PIC_SLNO(+) "
            strSQLString = strSQLString & "         AND A.PUN_SLNO = " & PunCode & " "
            strSQLString = strSQLString & "  ORDER BY  A.PPN_MEMBERSLNO,PTC_PTNAME "
            objSqlCommand.CommandText = strSQLString
            Using dr As OleDbDataReader = objSqlCommand.ExecuteReader()
                datTemp.Load(dr)
            End Using
            objSqlConnection.Close()
            Return datTemp
        Catch ex As Exception
            _common.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

    Public Function GetLabBillList(ByVal PatientNo As String, ByVal PatientName As String, ByVal HospitalCode As String) As DataTable
        Dim _common As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim objSqlCommand As New OleDbCommand
        Dim datTemp As New DataTable
        Dim clinicaluser As String = ""
        Dim strSQLString As String = ""
        Try
            clinicaluser = _common.GetClinicalUser()
            objSqlConnection.ConnectionString = _common.GetConnectionString
            objSqlConnection.Open()

            objSqlCommand.Connection = objSqlConnection

            strSQLString += " select DISTINCT TESTRESULT.PT_NO PT_NO, Billmast.BM_NO,Billmast.BMD_DATE, BILLMAST.PTC_NAME ,TESTRESULT.BMC_SLNO  billSlno,TESTRESULT.TSC_MHCODE  "
            strSQLString += " from TESTRESULT, BILLMAST "
            strSQLString += " where  TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO And  TESTRESULT.TSC_CHECKED = 'Y' AND NVL(TSC_TESTOUTSIDE,'N') = 'N' AND TESTRESULT.PDC_TESTREPTYPE IN ( 'N','I','X') "

            ' Each filter appends its "?" and adds its value at the same time, so values bind in
            ' text order.
            If Not PatientNo = "" Then
                strSQLString += " and TESTRESULT.pt_no = ? "
                objSqlCommand.Parameters.AddWithValue("PatientNo", PatientNo)
            End If
            If Not PatientName = "" Then
                strSQLString += " AND Billmast.PTC_NAME like ? "
                ' The name is trimmed, upper-cased and used as a prefix, so "ann" searches "ANN%".
                objSqlCommand.Parameters.AddWithValue("PatientName", UCase(Trim(PatientName)) & "%")
            End If
            If Not HospitalCode = "" Then
                strSQLString += " and TESTRESULT.TSC_MHCODE = ? "
                objSqlCommand.Parameters.AddWithValue("HospitalCode", HospitalCode)
            End If

            strSQLString += " order by Billmast.BMD_DATE desc "

            objSqlCommand.CommandText = strSQLString
            Using dr As OleDbDataReader = objSqlCommand.ExecuteReader()
                datTemp.Load(dr)
            End Using
            objSqlConnection.Close()
            Return datTemp
        Catch ex As Exception
            _common.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists portal patients with an age column, filtered by any non-empty gender, age or location.
    ''' Returns Nothing on failure.
    ''' </summary>
    Public Function GetUserList(ByVal HospitalCode As String, ByVal Gender As String, ByVal Age As String, ByVal Location As String) As DataTable
        Dim _common As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim objSqlCommand As New OleDbCommand
        Dim datTemp As New DataTable
        Dim sqlQuery = ""
        Try
            objSqlConnection.ConnectionString = _common.GetConnectionString
            objSqlConnection.Open()

            objSqlCommand.Connection = objSqlConnection
            ' Age is whole days since birth divided by 365 and rounded: 10,000 days gives 27.4,
            ' shown as 27. "WHERE 1 =1" lets each filter begin with AND.
            sqlQuery = "select  PT_NO ,PPN_ACTIVE,PTC_NAME, PTC_ADD1,PTC_LOADD2,PTC_LOADD2,PTC_LOADD3,PTC_LOADD4, SA_CODE,PTC_MOBILE,PTC_EMAIL, PTC_SEX ,PTD_DOB,(ROUND((TRUNC(sysDate)-TRUNC(ptd_dob))/365,0)) Age from PortalPatients WHERE 1 =1 "
            If Not Gender = "" Then
                sqlQuery = sqlQuery + " AND PTC_SEX like ?"
                ' Gender is wrapped in % on both sides, so "M" matches any sex value containing M.
                objSqlCommand.Parameters.AddWithValue("Gender", "%" + Gender.ToUpper + "%")
            End If
            If Not Age = "" Then
                ' Keeps patients whose computed age is at or below the given value.
                sqlQuery = sqlQuery + " AND ROUND((TRUNC(sysDate)-TRUNC(ptd_dob))/365,0) <= ?"
                objSqlCommand.Parameters.AddWithValue("Age", Age)
            End If
            If Not Location = "" Then
                ' Location is searched in four address columns. The same pattern is added four
                ' times because each "?" takes the next value by position.
                sqlQuery = sqlQuery + "  AND (UPPER(PTC_ADD1) like ? OR UPPER(PTC_LOADD2) like ? OR UPPER(PTC_LOADD3) like ? OR UPPER(PTC_LOADD4) like ?)"
                objSqlCommand.Parameters.AddWithValue("Location1", "%" + Location.ToUpper + "%")
                objSqlCommand.Parameters.AddWithValue("Location2", "%" + Location.ToUpper + "%")
                objSqlCommand.Parameters.AddWithValue("Location3", "%" + Location.ToUpper + "%")
                objSqlCommand.Parameters.AddWithValue("Location4", "%" + Location.ToUpper + "%")
            End If
            objSqlCommand.CommandText = sqlQuery
            Using dr As OleDbDataReader = objSqlCommand.ExecuteReader()
                datTemp.Load(dr)
            End Using
            objSqlConnection.Close()
            Return datTemp
        Catch ex As Exception
            _common.SaveTextToFile("Failed to Get User List :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stacks three kinds of upcoming items for one patient with UNION ALL: advance bookings,
    ''' future investigation requests and due vaccinations. Six values bind in text order: patient
    ''' and hospital for each of the first two branches, then patient twice for the third.
    ''' </summary>
    Public Function GetScheduleList(ByVal PatientNo As String, ByVal HospitalCode As String) As DataTable
        Dim sqlQuery = ""
        Dim _common As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim objSqlCommand As New OleDbCommand
        Dim datTemp As New DataTable
        Dim clinicaluser As String = ""
        Try
            clinicaluser = _common.GetClinicalUser()
            objSqlConnection.ConnectionString = _common.GetConnectionString
            objSqlConnection.Open()

            objSqlCommand.Connection = objSqlConnection
            ' All branches must give the same column count and order. The output names, such as
            ' Type and Due_DATE, come from this first SELECT.
            sqlQuery = "Select 'App' Type ,to_char(PTD_DATE,'dd/MM/yyyy')  Due_DATE,"
            sqlQuery = sqlQuery + "'AdvanceBooking ' Procedure, PT_NO ,ADVBOOKBLCK.DO_CODE Doctor, "
            sqlQuery = sqlQuery + " DON_TOKEN  Token,DOCTOR.DOC_NAME ,MULTIHospital.MHC_DESC HospitalName "
            sqlQuery = sqlQuery + " from ADVBOOKBLCK, DOCTOR,MULTIHospital"
            sqlQuery = sqlQuery + " where ADVBOOKBLCK.DO_CODE = DOCTOR.DO_CODE  AND PTD_DATE >= trunc(sysdate) and ADVBOOKBLCK.mh_code = MULTIHospital.mh_code and  PT_NO =  ?  AND ADVBOOKBLCK.MH_CODE = ?"
            objSqlCommand.Parameters.AddWithValue("PatientNo1", PatientNo)
            objSqlCommand.Parameters.AddWithValue("HospitalCode1", HospitalCode)
            sqlQuery = sqlQuery + " Union All "
            sqlQuery = sqlQuery + " Select   A.PROCNAME Type,to_char(A.FUTURE_DATE,'dd/MM/yyyy') Due_DATE, "
            sqlQuery = sqlQuery + " B.PDC_DESC Procedure, A.PT_NO,A.DO_CODE Doctor, "
            sqlQuery = sqlQuery + " 0 Token, DOCTOR.DOC_NAME, MULTIHospital.MHC_DESC HospitalName "
            ' The GetClinicalUser text is placed directly before the table name FUTUREINVGSTREQ.
            sqlQuery = sqlQuery + " FROM " + clinicaluser + " FUTUREINVGSTREQ A,    VW_PRODESCRIPTION B, PROGROUP C, PROCATEGORY D,DOCTOR,MULTIHospital "
            sqlQuery = sqlQuery + " WHERE A.PD_CODE = B.PD_CODE AND B.PG_CODE         = C.pg_code AND C.PC_CODE         = D.PC_CODE AND  "
            ' Requests count from the current moment rather than from the start of today. They are
            ' tied to the hospital through the procedure row's MH_CODE.
            sqlQuery = sqlQuery + " A.DO_CODE=DOCTOR.DO_CODE(+) AND A.FUTURE_DATE >= sysdate and A.PT_NO =  ? AND  A.FRC_MHCODE =MULTIHospital.MH_CODE and B.MH_CODE = ?"
            objSqlCommand.Parameters.AddWithValue("PatientNo2", PatientNo)
            objSqlCommand.Parameters.AddWithValue("HospitalCode2", HospitalCode)
            sqlQuery = sqlQuery + " Union All "
            ' Oracle treats '' as null, so DECODE takes its first result when the chart row's
            ' PT_NO is null. That result is the stored due date or, when that is null and DURATION
            ' is set, the patient's birth date plus no_days. The "?" in this sub-select is the
            ' fifth bound value, ahead of the branch's WHERE parameter.
            sqlQuery = sqlQuery + " select 'Vaccination' Type,  to_char(Decode(IMMUNIZATION_CHART.PT_NO,'',Nvl(Due_DATE,nvl2(DURATION,(SELECT PTD_DOB FROM PATIENT WHERE pt_no= ? )+no_days,'')),Due_DATE),'dd/mm/yyyy') Due_DATE,"
            objSqlCommand.Parameters.AddWithValue("PatientNo3", PatientNo)
            sqlQuery = sqlQuery + " VACCINATION Procedure,immunization_chart.pt_no PT_NO  ,'' Doctor,0 Token,'' DOC_NAME , '' HospitalName "
            sqlQuery = sqlQuery + " from  immunization,prodescription,immunization_chart WHERE immunization.imm_slno = prodescription.pd_code AND  IMMUNIZATION.IMM_SLNO = IMMUNIZATION_CHART.IMM_SLNO(+) AND IMMUNIZATION.STATUS = 'Y'  AND Due_DATE > = sysdate And  PT_NO =  ?"
            objSqlCommand.Parameters.AddWithValue("PatientNo4", PatientNo)

            objSqlCommand.CommandText = sqlQuery
            Using dr As OleDbDataReader = objSqlCommand.ExecuteReader()
                datTemp.Load(dr)
            End Using
            objSqlConnection.Close()
            Return datTemp
        Catch ex As Exception
            _common.SaveTextToFile("Failed to Get User List :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists appointments with a derived status, either for one day or from today onward,
    ''' optionally for one doctor and hospital. Returns Nothing on failure.
    ''' </summary>
    Public Function GetAppointmentDetailsForDoctor(ByVal DoCode As String, ByVal HoCode As String, ByVal dDate As String) As DataTable
        Dim _common As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim objSqlCommand As New OleDbCommand
        Dim objList As New List(Of UserGroupDto)
        Dim sqlQuery = ""
        Dim datTemp As New DataTable

        Try
            objSqlConnection.ConnectionString = _common.GetConnectionString
            objSqlConnection.Open()

            objSqlCommand.Connection = objSqlConnection
            sqlQuery = "    SELECT TO_CHAR (ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy') PTD_DATE, "
            sqlQuery = sqlQuery + "    TO_CHAR (PTD_DATETIME, 'hh24:mi') PTD_DATETIME, "
            sqlQuery = sqlQuery + "                 DOC_NAME, "
            ' Status is chosen in order: marked visited, then cancelled, then by date. A booking
            ' dated before today that was neither gives SIGN -1 and reads "Not Visited". Today or
            ' later gives "Pending".
            sqlQuery = sqlQuery + "                 DECODE ( "
            sqlQuery = sqlQuery + "                    PTC_MARK, "
            sqlQuery = sqlQuery + "                    'Y', 'Visited', "
            sqlQuery = sqlQuery + "                    DECODE ( "
            sqlQuery = sqlQuery + "                       ADC_CANCEL, "
            sqlQuery = sqlQuery + "                       'Y', 'Cancelled', "
            sqlQuery = sqlQuery + "                       DECODE ( "
            sqlQuery = sqlQuery + "                          SIGN (TRUNC (ADVBOOKBLCK.PTD_DATE) - TRUNC (SYSDATE)), "
            sqlQuery = sqlQuery + "                          -1, 'Not Visited', "
            sqlQuery = sqlQuery + "                          'Pending'))) "
            sqlQuery = sqlQuery + "                    STATUS, "
            sqlQuery = sqlQuery + "                 PTC_REMARKS, "
            ' VAL is 1 for visited or cancelled bookings and 0 otherwise.
            sqlQuery = sqlQuery + "                 DECODE (PTC_MARK, 'Y', 1, DECODE (ADC_CANCEL, 'Y', 1, 0)) VAL, "
            ' APPSTATUS is R while the slot's end time is still ahead of now, otherwise O.
            sqlQuery = sqlQuery + "                 CASE WHEN PTD_TODATETIME > SYSDATE THEN 'R' ELSE 'O' END "
            sqlQuery = sqlQuery + "                    AS APPSTATUS, "
            sqlQuery = sqlQuery + "                 ADVBOOKBLCK.PT_NO, "
            sqlQuery = sqlQuery + "                  NVL(INITCAP (PATIENT.PTC_PTNAME),INITCAP (ADVBOOKBLCK.PTC_NAME )) PATIENTNAME, "
            sqlQuery = sqlQuery + "                 DON_TOKEN TOKEN, "
            sqlQuery = sqlQuery + "                 (SELECT CSESSION.CSC_DESC "
            sqlQuery = sqlQuery + "                    FROM CSESSION "
            sqlQuery = sqlQuery + "                   WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE) "
            sqlQuery = sqlQuery + "                    SESSIONNAME, "
            sqlQuery = sqlQuery + "                 CS_CODE SESSIONCODE, "
            sqlQuery = sqlQuery + "                 ADVBOOKBLCK.DO_CODE, "
            sqlQuery = sqlQuery + "                 ADVBOOKBLCK.MH_CODE, "
            sqlQuery = sqlQuery + "                 BK_SLNO, "
            sqlQuery = sqlQuery + "                 ADVBOOKBLCK.LH_CODE,NVL(ADVBOOKBLCK.RPC_SLNO,'N') RPC_SLNO "
            sqlQuery = sqlQuery + "            FROM ADVBOOKBLCK, DOCTOR, PATIENT "
            sqlQuery = sqlQuery + "           WHERE     DOCTOR.DO_CODE(+) = ADVBOOKBLCK.DO_CODE "
            sqlQuery = sqlQuery + "                 AND ADVBOOKBLCK.PT_NO = PATIENT.PT_NO(+) "
            ' dDate must be text in dd/MM/yyyy. It is bound twice, once as the day's start and
            ' once with " 23:59:59" added, so the whole day is covered. With no date, bookings
            ' from the start of today onward are returned.
            If Not dDate = "" Then
                sqlQuery = sqlQuery + "               AND ADVBOOKBLCK.PTD_DATE >= TO_DATE(?,'dd/MM/yyyy') "
                sqlQuery = sqlQuery + "               AND ADVBOOKBLCK.PTD_DATE <= TO_DATE(?,'dd/MM/yyyy hh24:mi:ss') "
                objSqlCommand.Parameters.AddWithValue("FromDate", dDate)
                objSqlCommand.Parameters.AddWithValue("ToDate", dDate & " 23:59:59")
            Else
                sqlQuery = sqlQuery + "                 AND ADVBOOKBLCK.PTD_DATE >= TRUNC (SYSDATE)  "
            End If
            If Not DoCode = "" Then
                sqlQuery = sqlQuery + "  AND ADVBOOKBLCK.DO_CODE = ?"
                objSqlCommand.Parameters.AddWithValue("DoCode", DoCode.Trim)
            End If
            If Not HoCode = "" Then
                sqlQuery = sqlQuery + "  AND ADVBOOKBLCK.MH_CODE = ?"
                objSqlCommand.Parameters.AddWithValue("HoCode", HoCode.Trim)
            End If
            objSqlCommand.CommandText = sqlQuery

            Using dr As OleDbDataReader = objSqlCommand.ExecuteReader()
                datTemp.Load(dr)
            End Using
            objSqlConnection.Close()
            Return datTemp
        Catch ex As Exception
            ' The SQL text is logged before the error message.
            _common.SaveTextToFile(sqlQuery, Nothing, "", "")
            _common.SaveTextToFile("Failed to Get Appointment History :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            objSqlCommand.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function

End Class
