' Reads and writes nursing assessments, billed nursing procedures, visit flags, patient and
' certificate searches and ER discharge summaries, with one method per task. Each query method
' opens its own connection from AppSettings: OleDb, or OracleClient in two methods. It prefixes
' clinical tables with GetClinicalUser, builds the SQL by concatenation with string arguments
' quoted through SqlText, and loads the result into a DataTable or reads one scalar. Most queries
' take the hospital code from Session("HoCode"), so they need a current HttpContext with a
' session. Failures are logged through SaveTextToFile and returned as Nothing, False or "Failed".
' Patient search runs GetPatientAsDt, then GetFilterConditions, then GetSearchPatients.
Imports System.Web

Public Class CareDeskDAL
    ''' <summary>
    ''' Returns every Doctor and salutation column for one doctor code. The inner join on sa_code
    ''' means a doctor whose salutation code has no salutation row yields an empty table.
    ''' </summary>
    Public Function GetDoctorName(ByVal DocCode As String) As DataTable
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection
        Dim users As String = ""
        Dim sql As String
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn


            ' SqlText doubles single quotes so the code can sit inside the quoted literal; a null
            ' code becomes an empty literal.
            sql = "select * from Doctor,salutation  where Do_Code='" & SqlText(DocCode) & "'" & " and salutation.sa_code = doctor.sa_code"

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs
        Catch ex As Exception
            ' The log entry carries class name, method name, message and the request URL, which
            ' needs a current HttpContext. Returning Nothing lets callers tell a failure apart
            ' from an empty table, which means no match.
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads one patient's identity, contact, visit serial and date, and the split age from
    ''' PATIENT, with the salutation alias prefixed to the name.
    ''' </summary>
    Public Function GetPatientInformations(ByVal patNo As String, ByVal visitDate As Date) As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""
        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn


            user = _Db.GetClinicalUser

            ' initcap runs over alias, dot and name together: alias 'MR' and name 'ABC' come back
            ' as 'Mr.Abc', because initcap capitalises the letter after the dot.
            cmdText = "select p.PT_NO, initcap(s.sac_alias|| '.' || p.PTC_PTNAME) ptc_ptname , P.PTC_MOBILE,P.PTC_KINCONTACTNO,P.VSC_SLNO,P.VSD_DATE, "
            ' Sex keeps the raw code while Gender spells it out. M, F, T and O map to words, and
            ' any other code, including null, falls to 'Other'.
            cmdText += " P.PTC_SEX Sex,decode(P.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender,"

            ' Age comes back as three separate numbers, unlike the search queries further down,
            ' which join the parts into one string.
            cmdText += " P.PTN_YEARAGE YearAge,"
            cmdText += " P.PTN_MONTHAGE MonthAge,"
            cmdText += " P.PTN_DAYAGE DayAge FROM PATIENT P,salutation s"

            cmdText += " where P.PT_NO='" & SqlText(patNo) & "' "
            ' A patient whose sa_code matches no salutation row returns an empty table.
            cmdText += " and s.sa_code = p.sa_code(+) "
            _comm.CommandText = cmdText

            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns all NURSE_ASSESSMENT rows for the patient and visit in the session hospital, highest
    ''' NA_SLNO first, so row 0 is the latest assessment. The visit defaults to an empty string,
    ''' which becomes an empty literal that Oracle treats as null, so no row matches unless a visit
    ''' is given.
    ''' </summary>
    Public Function GetLastNurseNotes(ByVal patNo As String, Optional ByVal VisitSlno As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            cmdText = "select * from " & user & " NURSE_ASSESSMENT where PT_NO='" & SqlText(patNo) & "' and VSC_SLNO='" & SqlText(VisitSlno) & "' and NAC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' order by NA_SLNO DESC"
            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using
            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the assessments of one visit that carry notes, each with the entering user's name
    ''' and alias, newest ENT_DATE first.
    ''' </summary>
    Public Function GetNurseNotes(ByVal patNo As String, Optional ByVal VisitSlno As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            ' Users is outer-joined on US_CODE, so rows with no user, or an unknown one, still
            ' come back with null USC_NAME and USC_ALIAS.
            cmdText = "select A.*,B.USC_NAME,B.USC_ALIAS from " & user & " NURSE_ASSESSMENT A,Users B where "
            cmdText = cmdText & "A.US_CODE=B.US_CODE(+) and A.PT_NO='" & SqlText(patNo) & "' and A.VSC_SLNO='" & SqlText(VisitSlno) & "' "
            cmdText = cmdText & " and NAC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'  "
            ' CallFrom "ERASSESSMENT" keeps rows that have a complaint, pain or triage entry. Any
            ' other value swaps the complaint test for NURSE_NOTES, so pain or triage alone
            ' qualifies a row either way.
            If CallFrom = "ERASSESSMENT" Then
                cmdText = cmdText & " AND (NAC_COMPLAINT is not null or PAIN is not null or TRIAGE is not null) order by A.ENT_DATE desc"
            Else
                cmdText = cmdText & " AND (NURSE_NOTES is not null or PAIN is not null or TRIAGE is not null) order by A.ENT_DATE desc"
            End If

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the US_CODE of the newest matching assessment with nurse notes. ExecuteScalar reads
    ''' only the first column of the first row, and when nothing matches it yields Nothing, which is
    ''' returned as is.
    ''' </summary>
    Public Function GetNurseNotesOnDate(ByVal patNo As String, Optional ByVal VisitSlno As String = "", Optional ByVal NASLNO As String = "") As String
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection
        Dim _comm As New System.Data.OleDb.OleDbCommand

        Dim Display As String = ""
        Dim user As String = ""
        Dim cmdText As String = ""


        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            ' The Users outer join adds no column to the result and keeps rows whose user is
            ' missing.
            cmdText = "select A.US_CODE from " & user & " NURSE_ASSESSMENT A,Users B where "
            cmdText = cmdText & "A.US_CODE=B.US_CODE(+) and A.PT_NO='" & SqlText(patNo) & "' and A.VSC_SLNO='" & SqlText(VisitSlno) & "' and A.NA_SLNO='" & SqlText(NASLNO) & "'"
            cmdText = cmdText & " and NAC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' and NURSE_NOTES is not null order by A.ENT_DATE desc"

            _comm.CommandText = cmdText
            Display = _comm.ExecuteScalar
            _Conn.Close()
            Return Display 'Return

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the pain rows of one assessment, keyed by both NA_Code and NA_Slno, in the session
    ''' hospital. The character description is outer-joined, so a pain row with no NCH_CODE, or an
    ''' unknown one, comes back with a null NCH_DESC.
    ''' </summary>
    Public Function GetPainAssessment(ByVal NACode As Integer, ByVal NASlno As Integer) As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            cmdText = "select A.*,B.NCH_DESC from " & user & "NURSE_ASSES_PAIN A, " & user & "NURSE_ASSES_CHARACTER B where "
            ' The two keys are Integers and go into the SQL as bare numbers, without quotes.
            cmdText = cmdText & " A.NCH_CODE=B.NCH_CODE(+) and A.NA_Code=" & NACode & " and A.NA_Slno=" & NASlno & " AND A.NPC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "'"

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the whole NURSE_ASSES_CHARACTER table ordered by NCH_CODE, with no hospital filter;
    ''' it is the table whose NCH_CODE and NCH_DESC the pain queries join to.
    ''' </summary>
    Public Function GetPainAssesscharacters() As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            cmdText = "select * from " & user & " NURSE_ASSES_CHARACTER ORDER BY NCH_CODE"
            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every NURSE_ASSES_CATEGORY row. With no declared return type, the DataTable comes
    ''' back typed as Object, so callers must cast it.
    ''' </summary>
    Public Function GetPedAssessCatgory()
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            cmdText = "select * from " & user & " NURSE_ASSES_CATEGORY"
            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns only BGMETER rows with BG_STATUS 'Y', in no set order. LoadNurseAssessments
    ''' outer-joins this table for BG_DESC.
    ''' </summary>
    Public Function GetAllBGMeter(ByVal DeptCode As String) As DataTable
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection
        Dim users As String = ""
        Dim sql As String
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            users = _Db.GetClinicalUser

            sql = "select * from " & users & " BGMETER where BG_STATUS='Y'"

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Only INJDEVICE rows with INJ_STATUS 'Y' are listed. LoadNurseAssessments still shows
    ''' INJ_DESC for older assessments through its outer join, because that join has no status test.
    ''' </summary>
    Public Function GetAllInjDevices(ByVal DeptCode As String) As DataTable
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection
        Dim users As String = ""
        Dim sql As String
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            users = _Db.GetClinicalUser

            sql = "select * from " & users & " INJDEVICE WHERE INJ_STATUS='Y'"

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active NEEDLE rows only (NEE_STATUS 'Y'), all columns, with no ordering.
    ''' </summary>
    Public Function GetAllNeedles(ByVal DPCode As String) As DataTable
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection
        Dim users As String = ""
        Dim sql As String
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            users = _Db.GetClinicalUser

            sql = "select * from " & users & " NEEDLE where NEE_STATUS='Y'"

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active INFILTRATE rows only (IN_STATUS 'Y'), all columns, with no ordering.
    ''' </summary>
    Public Function GetAllInfilterate(ByVal DeptCode As String) As DataTable
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection
        Dim users As String = ""
        Dim sql As String
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            users = _Db.GetClinicalUser

            sql = "select * from " & users & " INFILTRATE where IN_STATUS='Y'"

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one assessment row with patient name, phone numbers and doctor name, in one of two
    ''' modes. With PrevData "Previous" it finds the latest visit of the patient with this doctor
    ''' and the highest assessment serial in that visit. Otherwise it needs the exact ENT_DATE and
    ''' NA_SLNO of a known row.
    ''' </summary>
    Public Function LoadPrevNextAsssessments(ByVal ENT_DATE As Date, ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = "", PrevVisit As String = "", PrevNASlno As String = ""

        Dim rs As DataTable
        rs = New DataTable

        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            ' Step one takes MAX(VSC_SLNO) over rows that have an ER complaint (CallFrom
            ' "ERASSESSMENT") or nurse notes (any other value). With no such row MAX yields null,
            ' ToString gives "", and the final query matches nothing.
            If PrevData = "Previous" Then
                cmdText = "SELECT MAX(VSC_SLNO) VSC_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' "
                If CallFrom = "ERASSESSMENT" Then
                    cmdText = cmdText & " AND NAC_COMPLAINT is not null "
                Else
                    cmdText = cmdText & " AND NURSE_NOTES is not null "
                End If
                _comm.CommandText = cmdText
                PrevVisit = _comm.ExecuteScalar.ToString()
                ' Step two takes the highest NA_SLNO in that visit without the notes test, so the
                ' row picked may be a later assessment of the visit that has no notes or
                ' complaint.
                cmdText = "SELECT MAX(NA_SLNO) NA_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' AND VSC_SLNO = '" & PrevVisit & "' "
                _comm.CommandText = cmdText
                ' When the visit has no assessments, MAX returns DBNull. PrevNASlno then stays
                ' empty and the quoted '' comparison matches no row.
                If Not IsDBNull(_comm.ExecuteScalar) Then
                    PrevNASlno = _comm.ExecuteScalar()
                End If
            End If
            cmdText = "select " & user & " Nurse_assessment.*,patient.PTC_PTNAME,patient.PTC_MOBILE,patient.PTC_KINCONTACTNO,doctor.doc_name as DocName  from " & user & " Nurse_assessment ,Patient,doctor where  "

            If PrevData = "Previous" Then
                cmdText = cmdText & " " & user & " Nurse_assessment.VSC_SLNO='" & PrevVisit & "' AND " & user & " Nurse_assessment.NA_SLNO = '" & PrevNASlno & "' "
            Else

                ' ENT_DATE is formatted with the invariant culture and parsed back by to_date down
                ' to the second, so the caller must pass the exact stored timestamp. A value one
                ' second off returns an empty table.
                cmdText = cmdText & " ENT_DATE=to_date('" & ENT_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "

                cmdText = cmdText & " and Na_Slno= " & NaSlno & " "
            End If


            ' Patient and doctor are inner joins, so an assessment whose patient or doctor row is
            ' missing is dropped. The session hospital filter applies in both modes.
            cmdText = cmdText & "and Patient.PT_No=" & user & "  Nurse_assessment.Pt_No and Nurse_assessment.do_code=doctor.do_code AND Nurse_assessment.NAC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "


            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the pain rows of one assessment serial in the session hospital, with columns renamed
    ''' (NP_CHAR, slno, NP_CHARDESC) plus an empty IPN_CNT column. Unlike GetPainAssessment the
    ''' character join is inner, so a pain row whose NCH_CODE has no character row is left out.
    ''' </summary>
    Public Function GetPainAssessments(ByVal NASlno As Integer) As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            cmdText = "select  NP_LOCATION,NP_INTENSITY,NP_RADIATION,NP_FREQ,NP_DURATION,NURSE_ASSES_PAIN.NCH_CODE AS NP_CHAR,NP_SLNO  AS slno ,"
            cmdText = cmdText & " NURSE_ASSES_CHARACTER.nch_desc as NP_CHARDESC,'' IPN_CNT from " & user & " NURSE_ASSES_PAIN," & user & " NURSE_ASSES_CHARACTER  "
            cmdText = cmdText & " where NA_SLNO=" & NASlno
            cmdText = cmdText & " and  NURSE_ASSES_CHARACTER.NCH_CODE=NURSE_ASSES_PAIN.NCH_CODE AND NURSE_ASSES_PAIN.NPC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the NURSINGREPORT entries of one assessment with the user's name and a formatted
    ''' date. It runs on an OracleClient connection opened from GetConnectionStringForFunc rather
    ''' than on OleDb.
    ''' </summary>
    Public Function GetERNursesNotes(ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New OracleClient.OracleCommand
        Dim _Conn As New OracleClient.OracleConnection
        Dim user As String = ""
        Dim cmdText As String = "", PrevVisit As String = "", PrevNASlno As String = ""
        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable

        Try
            _Conn.ConnectionString = _Db.GetConnectionStringForFunc()
            _Conn.Open()
            _comm.Connection = _Conn

            user = _Db.GetClinicalUser

            ' Previous mode always looks for the latest visit with an ER complaint, then the top
            ' NA_SLNO of that visit, as LoadPrevNextAsssessments does for CallFrom "ERASSESSMENT".
            If PrevData = "Previous" Then
                cmdText = "SELECT MAX(VSC_SLNO) VSC_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' AND NAC_COMPLAINT is not null "
                _comm.CommandText = cmdText
                PrevVisit = _comm.ExecuteScalar.ToString()
                cmdText = "SELECT MAX(NA_SLNO) NA_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' AND VSC_SLNO = '" & PrevVisit & "' "
                _comm.CommandText = cmdText
                If Not IsDBNull(_comm.ExecuteScalar) Then
                    PrevNASlno = _comm.ExecuteScalar()
                End If
            End If

            ' ROW_NUMBER gives a 1-based slno in NA_CODE, NA_SLNO order. nrdDate is preformatted
            ' as day/month/year hours:minutes, so that column holds text, not a date.
            cmdText = "select  ROW_NUMBER() OVER (ORDER BY NA_CODE,NA_SLNO) slno,NR.*,USC_NAME as username,to_char(NR.NRD_DATE,'dd/MM/yyyy hh24:mi') nrdDate from " & user & " NURSINGREPORT NR,USERS "

            If PrevData = "Previous" Then
                ' Val turns an empty previous serial into 0, so with no earlier visit the query
                ' asks for NA_SLNO 0.
                cmdText = cmdText & " where NA_SLNO = " & Val(PrevNASlno) & " AND NR.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
            Else
                cmdText = cmdText & " where NA_SLNO = " & NaSlno & " AND NR.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
            End If
            ' USERS is an inner join, so report rows whose us_code has no user row are dropped.
            cmdText = cmdText & " AND USERS.us_code = NR.us_code "

            _comm.CommandText = cmdText
            Using _DR As OracleClient.OracleDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the NURSE_ASSES_FUNCTIONAL rows for one assessment serial in the session hospital.
    ''' Previous mode resolves the serial from the latest visit that has nurse notes, then takes the
    ''' top NA_SLNO of that visit.
    ''' </summary>
    Public Function GetPeadiacAssessments(ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = "", PrevVisit As String = "", PrevNASlno As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable

        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn

            user = _Db.GetClinicalUser

            If PrevData = "Previous" Then
                cmdText = "SELECT MAX(VSC_SLNO) VSC_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' AND NURSE_NOTES is not null "
                _comm.CommandText = cmdText
                PrevVisit = _comm.ExecuteScalar.ToString()
                cmdText = "SELECT MAX(NA_SLNO) NA_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' AND VSC_SLNO = '" & PrevVisit & "' "
                _comm.CommandText = cmdText
                If Not IsDBNull(_comm.ExecuteScalar) Then
                    PrevNASlno = _comm.ExecuteScalar()
                End If
            End If

            cmdText = "select  * from " & user & " NURSE_ASSES_FUNCTIONAL "

            If PrevData = "Previous" Then
                ' Val of an empty PrevNASlno is 0, so with no earlier visit that has notes, the
                ' query looks up NA_SLNO 0.
                cmdText = cmdText & " where NA_SLNO = " & Val(PrevNASlno) & " AND NFC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
            Else
                cmdText = cmdText & " where NA_SLNO = " & Val(NaSlno) & " AND NFC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
            End If

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one of three patient search queries, limited to the session hospital, and returns the
    ''' rows typed as Object. PatType "IP" lists admissions from ipadmiss and "OP" lists visits from
    ''' visitdetl. Any other value lists distinct patient, doctor and visit-date combinations from
    ''' visitdetl, with vsc_slno and OPIP left empty.
    ''' </summary>
    Public Function GetSearchPatients(ByVal sFilterConditions As String, ByVal usercode As String, Optional ByVal PatType As String = "", Optional ByVal AllDocVisitSearch As Boolean = True)
        Dim _Db As New AppSettings
        Dim _comm As New OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim _Rs As New DataTable
        Dim sql As String = ""
        Dim users As String = ""

        Try

            users = _Db.GetClinicalUser
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            ' In the IP shape, name, mobile, birth date, age and sex come from the ipadmiss row,
            ' while email, nationality, civil card and photo come from patient.
            If PatType = "IP" Then
                sql = " SELECT "
                sql += "  patient.pt_no PtNo,"
                sql += "  INITCAP (ipadmiss.ptc_ptname) PtFullName,"
                sql += "  ipadmiss.ptc_mobile PtMobile,"
                sql += "  ipadmiss.PTD_DOB AS PtDOB,"
                ' Each DECODE drops a zero or null part, so ages 5, 0 and 3 give '5Y 3D ', and all
                ' zeros give an empty string. The same build repeats in the other two shapes.
                sql += "     DECODE (NVL (ipadmiss.PTN_YEARAGE, 0), 0, '', ipadmiss.PTN_YEARAGE || 'Y ')"
                sql += "  || DECODE (NVL (ipadmiss.PTN_MONTHAGE, 0), 0, '', ipadmiss.PTN_MONTHAGE || 'M ')"
                sql += "  || DECODE (NVL (ipadmiss.PTN_DAYAGE, 0), 0, '', ipadmiss.PTN_DAYAGE || 'D ')"
                sql += "     AS PtAge,"
                sql += "  salutation.sac_alias Salutation,DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') SEX,"
                sql += "  ipadmiss.ptc_sex PtGender,"

                sql += "           patient.PTC_EMAIL AS PtEmail,"
                sql += "  INITCAP ((select salutation.sac_alias from salutation where doctor.sa_code = salutation.sa_code) || ' ' || doctor.doc_name) AS docname,"

                sql += "    INITCAP (patient.PTC_NATIONALITY) AS PtNationality,"

                sql += "   NVL(patient.PTC_CIVILCARDNO,'') as PtNationalId,    "
                sql += "  patient.PTC_PATIENTIMAGENAME AS PtPhoto,"
                sql += "  ipadmiss.Do_code DoCode,to_char(ipadmiss.ipd_date,'dd/MM/yyyy') vsd_date,ipadmiss.ip_no vsc_slno,'IP' OPIP,ipadmiss.ipd_date "
                sql += " FROM patient,"
                sql += "      ipadmiss,"
                sql += "      doctor,"
                sql += "      salutation"
                ' When AllDocVisitSearch is False, userdrlink is added here and joined below, so
                ' only active doctors (DOC_STATUS 'Y') linked to usercode appear. The table and
                ' its join conditions must be added or removed together.
                If Not AllDocVisitSearch Then
                    sql += "      ,userdrlink"
                End If
                sql += " where "
                ' sFilterConditions is raw SQL, normally from GetFilterConditions, and is spliced
                ' in first with a trailing 'and'. An empty string leaves only the join conditions
                ' in the WHERE clause.
                If sFilterConditions.Length > 0 Then
                    sql += "   " & sFilterConditions & " and "
                End If

                sql += " patient.pt_no = ipadmiss.pt_no"
                If Not AllDocVisitSearch Then
                    sql += "              AND doctor.do_code = userdrlink.do_code"
                    sql += "              AND userdrlink.us_code = '" & SqlText(usercode) & "'"
                End If
                sql += "              AND doctor.do_code = ipadmiss.do_code"
                sql += "              AND patient.sa_code = salutation.sa_code"
                sql += "             and ipadmiss.IPC_MHCODE='" & HttpContext.Current.Session("hoCode") & "'"
                If Not AllDocVisitSearch Then
                    sql += "      AND DOCTOR.DOC_STATUS='Y'"
                End If
                ' Newest admission first, then by name, using the select-list alias, which Oracle
                ' allows in ORDER BY.
                sql += "     ORDER BY ipd_date desc, PtFullName"
            ElseIf PatType = "OP" Then
                sql = " SELECT "
                sql += "  patient.pt_no PtNo,"
                sql += "  INITCAP (patient.ptc_ptname) PtFullName,"
                sql += "  ptc_mobile PtMobile,"
                sql += "  patient.PTD_DOB AS PtDOB,"
                sql += "     DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')"
                sql += "  || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')"
                sql += "  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')"
                sql += "     AS PtAge,"
                sql += "  salutation.sac_alias Salutation,DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') SEX,"
                sql += "  ptc_sex PtGender,"

                sql += "           patient.PTC_EMAIL AS PtEmail,"
                sql += "  INITCAP ((select salutation.sac_alias from salutation where doctor.sa_code = salutation.sa_code) || ' ' || doctor.doc_name) AS docname,"

                sql += "    INITCAP (patient.PTC_NATIONALITY) AS PtNationality,"

                sql += "   NVL(patient.PTC_CIVILCARDNO,'') as PtNationalId,    "
                sql += "  patient.PTC_PATIENTIMAGENAME AS PtPhoto,"
                sql += "  visitdetl.Do_code DoCode,to_char(visitdetl.vsd_date,'dd/MM/yyyy') vsd_date ,visitdetl.vsc_slno ,'OP' OPIP,visitdetl.vsd_date visitdate "
                sql += " FROM patient,"
                sql += "      visitdetl,"
                sql += "      doctor,"
                sql += "      salutation"
                If Not AllDocVisitSearch Then
                    sql += "      ,userdrlink"
                End If
                sql += " where "
                If sFilterConditions.Length > 0 Then
                    sql += "   " & sFilterConditions & " and "
                End If
                sql += " patient.pt_no = visitdetl.pt_no"
                If Not AllDocVisitSearch Then
                    sql += "              AND doctor.do_code = userdrlink.do_code"

                    sql += "              AND userdrlink.us_code = '" & SqlText(usercode) & "'"
                End If
                sql += "              AND doctor.do_code = visitdetl.do_code"
                sql += "              AND patient.sa_code = salutation.sa_code"
                sql += "             and visitdetl.MH_CODE='" & HttpContext.Current.Session("hoCode") & "'"
                If Not AllDocVisitSearch Then
                    sql += "      AND DOCTOR.DOC_STATUS='Y'"
                End If
                sql += "     ORDER BY visitdate desc,PtFullName"
            Else
                ' DISTINCT merges repeated visits that share patient, doctor and visit date, since
                ' vsc_slno and OPIP are blanked in this shape.
                sql = " SELECT distinct"
                sql += "  patient.pt_no PtNo,"
                sql += "  INITCAP (patient.ptc_ptname) PtFullName,"
                sql += "  ptc_mobile PtMobile,"
                sql += "  patient.PTD_DOB AS PtDOB,"
                sql += "     DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')"
                sql += "  || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')"
                sql += "  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')"
                sql += "     AS PtAge,"
                sql += "  salutation.sac_alias Salutation,DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') SEX,"
                sql += "  ptc_sex PtGender,"
                sql += "           patient.PTC_EMAIL AS PtEmail,"
                sql += "  INITCAP ((select salutation.sac_alias from salutation where doctor.sa_code = salutation.sa_code) || ' ' || doctor.doc_name) AS docname,"
                sql += "    INITCAP (patient.PTC_NATIONALITY) AS PtNationality,"
                sql += "   NVL(patient.PTC_CIVILCARDNO,'') as PtNationalId,    "
                sql += "  patient.PTC_PATIENTIMAGENAME AS PtPhoto,"
                sql += "  visitdetl.Do_code DoCode,to_char(visitdetl.vsd_date,'dd/MM/yyyy') vsd_date,''vsc_slno,'' OPIP,visitdetl.vsd_date visitDate "
                sql += " FROM patient,"
                sql += "      visitdetl,"
                sql += "      doctor,"
                sql += "      salutation"
                If Not AllDocVisitSearch Then
                    sql += "      ,userdrlink"
                End If
                sql += " where "
                If sFilterConditions.Length > 0 Then
                    sql += "   " & sFilterConditions & " and "
                End If
                sql += " patient.pt_no = visitdetl.pt_no"
                If Not AllDocVisitSearch Then
                    sql += "              AND doctor.do_code = userdrlink.do_code"
                    sql += "              AND userdrlink.us_code = '" & SqlText(usercode) & "'"
                    ' Only in this shape is the user-doctor link also restricted to the session
                    ' hospital through ud_mhcode.
                    sql += "  AND userdrlink.ud_mhcode='" & HttpContext.Current.Session("hoCode") & "'"
                End If
                sql += "              AND doctor.do_code = visitdetl.do_code"
                sql += "              AND patient.sa_code = salutation.sa_code"
                sql += "             and visitdetl.mh_code='" & HttpContext.Current.Session("hoCode") & "'"
                If Not AllDocVisitSearch Then
                    sql += "      AND DOCTOR.DOC_STATUS='Y'"
                End If
                ' Sorted by patient number, then newest visit, then doctor name, so each patient's
                ' rows sit together.
                sql += "     ORDER BY PtNo,visitDate desc,docname"

            End If
            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                _Rs.Load(_DR)
            End Using
            _Conn.Close()
            Return _Rs
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches certificates joined to patient, doctor and salutation, keeping one row per patient,
    ''' doctor and certificate date: the one with the highest CID. It uses an OracleClient
    ''' connection from GetConnectionStringForFunc and returns the table typed as Object.
    ''' </summary>
    Public Function GetCertiSearchPatients(ByVal sFilterConditions As String, ByVal usercode As String)
        Dim _Db As New AppSettings
        Dim _comm As New OracleClient.OracleCommand
        Dim _Conn As New OracleClient.OracleConnection
        Dim _Rs As New DataTable
        Dim sql As String = ""
        Dim users As String = ""

        Try

            users = _Db.GetClinicalUser
            _Conn.ConnectionString = _Db.GetConnectionStringForFunc()
            _Conn.Open()
            _comm.Connection = _Conn
            sql = "  select * from (SELECT "
            sql += "  patient.pt_no PtNo,"
            sql += "  INITCAP (patient.ptc_ptname) PtFullName,"
            sql += "  ptc_mobile PtMobile,"
            sql += "  patient.PTD_DOB AS PtDOB,"
            sql += "     DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')"
            sql += "  || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')"
            sql += "  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')"
            sql += "     AS PtAge,"
            sql += "  salutation.sac_alias Salutation,"
            ' Here PtGender holds the spelled-out sex, not the raw code that GetSearchPatients
            ' returns under that name.
            sql += "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PtGender,"

            sql += "           patient.PTC_EMAIL AS PtEmail,"
            sql += "  INITCAP (doctor.doc_name) AS docname,"

            sql += "    INITCAP (patient.PTC_NATIONALITY) AS PtNationality,"

            sql += "  patient.PTC_PATIENTIMAGENAME AS PtPhoto,"
            sql += "  certificates.DO_CODE DoCode, "
            sql += " certificates.CID, certificates.CTNAME,certificates.CDATE "

            sql += " FROM patient,"
            sql += "      doctor,"
            sql += "      salutation,"
            sql += "   " & users & "certificates"
            sql += " where "
            If sFilterConditions.Length > 0 Then
                sql += "   " & sFilterConditions & " AND "
            End If

            sql += "    doctor.do_code = CERTIFICATES.DO_CODE"

            sql += "    AND patient.sa_code = salutation.sa_code"
            sql += "    AND certificates.PATIENTID =patient.pt_no "
            ' The outer filter keeps a row only when its cid is the maximum of its (cdate,
            ' do_code, PATIENTID) group. Two certificates from the same doctor for the same
            ' patient and date therefore yield one row.
            sql += "    ORDER BY CERTIFICATES.CDATE desc,PtFullName ) a  where a.cid in (select max(cid) from " & users & "certificates group by cdate,do_code,PATIENTID )"

            _comm.CommandText = sql
            Using _DR As OracleClient.OracleDataReader = _comm.ExecuteReader()
                _Rs.Load(_DR)
            End Using
            _Conn.Close()
            Return _Rs
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns the criteria into a WHERE fragment with GetFilterConditions and passes it, with the
    ''' other arguments, straight to GetSearchPatients. A failed search comes back as Nothing.
    ''' </summary>
    Public Function GetPatientAsDt(ByVal _Criteria As Core.Criteria, ByVal UserCode As String, Optional ByVal Pattype As String = "", Optional ByVal AllDocVisitSearch As Boolean = True) As DataTable
        Dim strFilter As String = GetFilterConditions(_Criteria)
        Dim rsMaster As DataTable = GetSearchPatients(strFilter, UserCode, Pattype, AllDocVisitSearch)
        Return rsMaster
    End Function

    ''' <summary>
    ''' Builds the same criteria fragment and passes it, with the user code, to
    ''' GetCertiSearchPatients.
    ''' </summary>
    Public Function GetCertPatientAsDt(ByVal _Criteria As Core.Criteria, ByVal UserCode As String, Optional ByVal Pattype As String = "") As DataTable
        Dim strFilter As String = GetFilterConditions(_Criteria)
        Dim rsMaster As DataTable = GetCertiSearchPatients(strFilter, UserCode)
        Return rsMaster
    End Function


    ''' <summary>
    ''' Walks the criteria items in order, adding one condition per item followed by that item's
    ''' link operator, then cuts a trailing AND or OR. Example: PtNo = "P1" linked AND, then
    ''' PtFullName LIKE "ann" linked AND, gives " patient.PT_NO = 'P1' AND upper(PTC_PTNAME) LIKE
    ''' '%ANN%'".
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Core.Criteria) As String
        Dim strFilterConditions As String = ""
        Dim strCondition As String = ""

        Using _enum As IEnumerator(Of Core.CriteriaItem) = _Criteria.GetCriteria.GetEnumerator
            While _enum.MoveNext
                With _enum.Current
                    ' Field names map to column names in the search queries. CertiDate and
                    ' CertiDoCode name CERTIFICATES columns, which only GetCertiSearchPatients
                    ' joins, so they suit only the certificate search.
                    Select Case .Field
                        Case "PtNo"
                            strCondition = "patient.PT_NO"
                        Case "SalutationCode"
                            strCondition = "patient.SA_CODE"
                        Case "PtFullName"
                            strCondition = "PTC_PTNAME"
                        Case "PtFirstName"
                            strCondition = "FIRSTNAME"
                        Case "PtMiddleName"
                            strCondition = "MIDDLENAME"
                        Case "PtLastName"
                            strCondition = "LASTNAME"
                        Case "PtGender"
                            strCondition = "PTC_SEX"
                        Case "PtDOB"
                            strCondition = "PTD_DOB"
                        Case "PtMobile"
                            strCondition = "PTC_MOBILE"
                        Case "PtEmail"
                            strCondition = "PTC_EMAIL"
                        Case "PtNationality"
                            strCondition = "PTC_NATIONALITY"
                        Case "DoCode"
                            strCondition = "Doctor.Do_Code"
                        Case "CertiDate"
                            strCondition = "CERTIFICATES.CDATE"
                        Case "CertiDoCode"
                            strCondition = "CERTIFICATES.DO_CODE"
                        Case "PtNationalId"
                            strCondition = "patient.PTC_CIVILCARDNO"
                    End Select

                    Select Case .Operators.ToUpper
                        ' LIKE compares the upper-cased column with the upper-cased value wrapped
                        ' in %, giving a case-insensitive contains match.
                        Case "LIKE"
                            strCondition = "upper(" & strCondition & ") " & .Operators & " '%" + SqlText(.FieldValue.ToString.ToUpper) + "%'"
                        Case Else
                            ' The value's runtime type picks the literal. String is quoted through
                            ' SqlText; Decimal, Long and Integer go in bare; DateTime is quoted in
                            ' invariant dd/MMM/yyyy form, so the comparison depends on how the
                            ' database converts that text to a date.
                            Select Case .FieldValue.GetType.ToString
                                Case GetType(String).ToString
                                    strCondition = strCondition & " " & .Operators & " '" & SqlText(.FieldValue) & "'"
                                Case GetType(Decimal).ToString, GetType(Long).ToString, GetType(Integer).ToString
                                    strCondition = strCondition & " " & .Operators & " " & .FieldValue & ""
                                Case GetType(DateTime).ToString
                                    strCondition = strCondition & " " & .Operators & " '" & CDate(.FieldValue).ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"

                            End Select
                    End Select

                    ' strCondition is cleared after each append, so the next item starts from an
                    ' empty string.
                    If strCondition.Length > 0 Then
                        strFilterConditions = strFilterConditions & " " & strCondition & "" & " " & .LinkOperators
                        strCondition = ""
                    End If
                End With
            End While
        End Using
        ' The check runs on the upper-cased string, so a link operator written 'and' or 'or' is
        ' also cut. An item with an empty link operator leaves only a trailing space.
        If Right(strFilterConditions.ToUpper, 4) = " AND" Then
            strFilterConditions = strFilterConditions.Substring(0, strFilterConditions.Length - 4)
        ElseIf Right(strFilterConditions.ToUpper, 3) = " OR" Then
            strFilterConditions = strFilterConditions.Substring(0, strFilterConditions.Length - 3)
        End If
        Return strFilterConditions
    End Function

    ''' <summary>
    ''' Lists billed nursing treatment procedures for the session hospital. Type "P" gives bills
    ''' with unmarked procedures, one row per bill. Any other Type gives marked procedure rows with
    ''' when and by whom they were marked. Optional arguments narrow by dates, patient, name, doctor
    ''' and procedure.
    ''' </summary>
    Public Function GetPendingProcedure(ByVal Type As String, ByVal usCode As String, Optional ByVal Fdate As Date = Nothing, Optional ByVal Tdate As Date = Nothing, Optional ByVal pt_no As String = "", Optional ByVal ptname As String = "", Optional ByVal do_code As String = "", Optional ByVal PdCode As String = "", Optional ByVal sModule As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim cmdText As String = ""
        Dim users As String = ""
        Dim Display As String = ""
        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        Dim s_Cond As String = ""
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            users = _Db.GetClinicalUser

            ' Each optional filter adds one AND clause to s_Cond, which is appended after the
            ' fixed conditions; an empty argument adds nothing.
            If pt_no <> "" Then
                s_Cond = "AND BILLMAST.pt_no='" & SqlText(pt_no) & "' "
            End If
            If ptname <> "" Then
                ' The name is trimmed, upper-cased and quote-doubled, then matched as a prefix:
                ' 'ab' becomes LIKE 'AB%'.
                s_Cond = s_Cond & "AND Billmast.PTC_NAME like '" & UCase(Trim(Replace(ptname, "'", "''"))) & "%' "
            End If
            If do_code <> "" Then
                s_Cond = s_Cond & "AND Billmast.do_code = '" & SqlText(do_code) & "' "
            End If

            If PdCode <> "" Then
                s_Cond = s_Cond & "AND BILLDETL.PD_CODE = '" & SqlText(PdCode) & "' "
            End If
            If Type = "P" Then
                ' The max() wrappers let the query group only by bill serial and bill date. Age
                ' shows years if non-zero, else months, else days: 0 years and 4 months gives '4
                ' Months'. sac_alias gets a trailing dot unless it already ends in one.
                cmdText = "SELECT * FROM (SELECT max(Billmast.Pt_No) Pt_No,max(initcap(replace(SALUTATION.sac_alias,'.','')||'.'||PATIENT.PTC_PTNAME)) PtName,max(DECODE(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')) SEX, max(decode(nvl(PATIENT.ptn_yearage,0),0,decode(nvl(PATIENT.ptn_monthage,0),0,nvl(PATIENT.ptn_dayage,0)||' Days',PATIENT.ptn_monthage|| ' Months'),PATIENT.ptn_yearage||' Years')) age,max(Billmast.Do_Code) Do_Code,max(decode( substr(sac_alias,length(sac_alias),1),'.',sac_alias,sac_Alias||'.')) sac_alias,max(INITCAP(doc_name)) as doc_name,BILLMAST.BMC_SLNO,max(ptd_dob) ptd_dob,BILLMAST.BMD_DATE LstDate,max(nvl(BMC_PRIORITY,'L')) PRIORITY "
                cmdText = cmdText & "FROM BILLMAST,BILLDETL,PRODESCRIPTION,SALUTATION,DOCTOR,PATIENT "
                cmdText = cmdText & "WHERE  BILLMAST.BMC_SLNO=BILLDETL.BMC_SLNO AND BILLDETL.PD_CODE=PRODESCRIPTION.PD_CODE AND SALUTATION.SA_CODE=BILLMAST.SA_CODE AND BILLMAST.PT_NO=PATIENT.PT_NO AND "
                cmdText = cmdText & "BILLMAST.DO_CODE=DOCTOR.DO_CODE AND NVL (BILLMAST.Bmc_Cancel, 'N') = 'N' AND "
                cmdText = cmdText & "PDC_NURSPROCEDURE='Y' AND CLINICALPROCCODE = 'TREATMENT' AND NVL(BILLDETL.BMC_NURSMARKED,'N')='N' AND BILLMAST.MH_CODE='" & HttpContext.Current.Session("HoCode") & "' "
                ' A Date left at Nothing equals Date.MinValue, so the range applies only when
                ' Fdate is passed. Tdate is then the upper bound and must be given as well.
                If Fdate <> Nothing Then
                    cmdText = cmdText & "AND BILLMAST.BMD_DATE between to_date('" & Fdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') AND to_date('" & Tdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                End If
                cmdText = cmdText & s_Cond

                ' For module "CA" with no doctor chosen, doctors are limited to the user's links
                ' in departments of type 'C' with link type 'O', where null counts as 'O'.
                ' Otherwise any doctor linked to the user qualifies. VB And evaluates both sides,
                ' so do_code must not be Nothing.
                If sModule = "CA" And do_code.Trim() = "" Then
                    cmdText = cmdText & " AND BILLMAST.DO_CODE IN(SELECT DOCTOR.DO_CODE FROM DOCTOR,DEPARTMENT,SPECIALITY,userdrlink WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE "
                    cmdText = cmdText & " AND USERDRLINK.DO_CODE=DOCTOR.DO_CODE and nvl(DEPARTMENT.DPC_DPTYPE,'N')='C'  and nvl(udc_opip,'O')='O' and USERDRLINK.us_code='" & SqlText(usCode) & "' ) "
                Else
                    cmdText = cmdText & " AND BILLMAST.DO_CODE IN(SELECT DO_CODE FROM USERDRLINK WHERE us_code ='" & SqlText(usCode) & "' ) "
                End If

                cmdText = cmdText & " GROUP BY  BILLMAST.BMC_SLNO,BILLMAST.BMD_DATE"
                ' The outer ORDER BY decides the final order: PRIORITY descending as text (null
                ' priority counts as 'L'), then newest bill date.
                cmdText = cmdText & " ORDER BY BILLMAST.BMD_DATE ASC)order by PRIORITY DESC,LstDate desc "

            Else
                ' The marked list returns distinct rows, with LstDate as the marking time and
                ' BMD_NURSUSCODE as the marking user, newest marking first.
                cmdText = "SELECT  distinct Billmast.Pt_No,initcap(replace(SALUTATION.sac_alias,'.','')||'.'||PATIENT.PTC_PTNAME) PtName,DECODE(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') SEX, decode(nvl(PATIENT.ptn_yearage,0),0,decode(nvl(PATIENT.ptn_monthage,0),0,nvl(PATIENT.ptn_dayage,0)||' Days',PATIENT.ptn_monthage|| ' Months'),PATIENT.ptn_yearage||' Years') age,Billmast.Do_Code, decode( substr(sac_alias,length(sac_alias),1),'.',sac_alias,sac_Alias||'.') sac_alias,INITCAP(doc_name) as doc_name,BILLMAST.BMC_SLNO, ptd_dob,BILLDETL.bmd_nursmarkeddt LstDate,BMD_NURSUSCODE "
                cmdText = cmdText & "FROM BILLMAST,BILLDETL,PRODESCRIPTION,SALUTATION,DOCTOR,PATIENT "
                cmdText = cmdText & "WHERE  BILLMAST.BMC_SLNO=BILLDETL.BMC_SLNO AND BILLDETL.PD_CODE=PRODESCRIPTION.PD_CODE AND SALUTATION.SA_CODE=BILLMAST.SA_CODE AND BILLMAST.PT_NO=PATIENT.PT_NO AND "
                cmdText = cmdText & "BILLMAST.DO_CODE=DOCTOR.DO_CODE AND NVL (BILLMAST.Bmc_Cancel, 'N') = 'N' AND "
                cmdText = cmdText & "PDC_NURSPROCEDURE='Y' AND CLINICALPROCCODE = 'TREATMENT' AND nvl(BILLDETL.BMC_NURSMARKED,'N')='Y' AND BILLMAST.MH_CODE='" & HttpContext.Current.Session("HoCode") & "' "
                If Fdate <> Nothing Then
                    cmdText = cmdText & " AND BILLDETL.bmd_nursmarkeddt between to_date('" & Fdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') AND to_date('" & Tdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                End If
                cmdText = cmdText & s_Cond

                If sModule = "CA" And do_code.Trim() = "" Then
                    cmdText = cmdText & " AND BILLMAST.DO_CODE IN(SELECT DOCTOR.DO_CODE FROM DOCTOR,DEPARTMENT,SPECIALITY,userdrlink WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE "
                    cmdText = cmdText & " AND USERDRLINK.DO_CODE=DOCTOR.DO_CODE and nvl(DEPARTMENT.DPC_DPTYPE,'N')='C'  and nvl(udc_opip,'O')='O' and USERDRLINK.us_code='" & SqlText(usCode) & "' ) "
                Else
                    cmdText = cmdText & " AND BILLMAST.DO_CODE IN(SELECT DO_CODE FROM USERDRLINK WHERE us_code ='" & SqlText(usCode) & "' ) "
                End If

                cmdText = cmdText & " ORDER BY BILLDETL.bmd_nursmarkeddt desc"
            End If
            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure lines of one bill. Type "P" lists unmarked lines whose bill-line date
    ''' equals Fdate, sorted by PRIORITY ascending. Any other Type lists marked lines whose marking
    ''' time equals Fdate, with the marking user's name.
    ''' </summary>
    Public Function GetPendingProcedureList(ByVal Type As String, ByVal Fdate As Date, ByVal BmcSlno As String) As DataTable

        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim cmdText As String = ""
        Dim users As String = ""
        Dim Display As String = ""
        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            users = _Db.GetClinicalUser

            If Type = "P" Then
                cmdText = "SELECT BILLDETL.BMD_DATE LSTDATE,BILLDETL.PD_CODE,initcap(pdc_desc) pdc_desc,remarks,nvl(bmc_nursmarked,'N') bmc_nursmarked,bmc_nursremark,nvl(BMC_PRIORITY,'L') PRIORITY FROM BILLDETL,PRODESCRIPTION,PATPROCDREQDET WHERE billdetl.BMC_SLNO='" & SqlText(BmcSlno) & "' "
                cmdText = cmdText & "AND billdetl.PD_CODE=PRODESCRIPTION.pd_code "
                ' PATPROCDREQDET is outer-joined on bill serial and procedure code, so lines with
                ' no matching request detail still come back.
                cmdText = cmdText & "AND billdetl.bmc_slno = PATPROCDREQDET.bmc_slno(+) "
                cmdText = cmdText & "AND PATPROCDREQDET.pd_code(+)=BILLDETL.pd_code "
                cmdText = cmdText & "AND CLINICALPROCCODE = 'TREATMENT' "
                cmdText = cmdText & "AND pdc_nursprocedure = 'Y' "
                cmdText = cmdText & "AND NVL(BILLDETL.BMC_NURSMARKED,'N')='N' "
                ' The date must match to the second. A value with its time cut to midnight finds
                ' only lines stamped exactly at midnight.
                cmdText = cmdText & "AND BILLDETL.BMD_DATE = to_date('" & Fdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') AND BILLDETL.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
                cmdText = cmdText & "ORDER BY PRIORITY asc"
            Else
                cmdText = "SELECT BILLDETL.PD_CODE,Initcap(pdc_desc) pdc_desc,remarks,nvl(bmc_nursmarked,'N') bmc_nursmarked,bmd_nursmarkeddt LstDate,bmc_nursremark,USC_NAME FROM BILLDETL,PRODESCRIPTION,PATPROCDREQDET,USERS WHERE billdetl.BMC_SLNO='" & SqlText(BmcSlno) & "' "
                cmdText = cmdText & "AND billdetl.PD_CODE=PRODESCRIPTION.pd_code "
                cmdText = cmdText & "AND billdetl.bmc_slno = PATPROCDREQDET.bmc_slno(+) "
                cmdText = cmdText & "AND PATPROCDREQDET.pd_code(+)=BILLDETL.pd_code "
                ' USERS is an inner join on the marking user, so a marked line with no
                ' BMD_NURSUSCODE, or an unknown one, is left out.
                cmdText = cmdText & "AND BILLDETL.BMD_NURSUSCODE=USERS.US_CODE "
                cmdText = cmdText & "AND CLINICALPROCCODE = 'TREATMENT' "
                cmdText = cmdText & "AND pdc_nursprocedure = 'Y' "
                cmdText = cmdText & "AND nvl(BILLDETL.BMC_NURSMARKED,'N')='Y'"
                cmdText = cmdText & "AND BILLDETL.bmd_nursmarkeddt =  to_date('" & Fdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') AND BILLDETL.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
                cmdText = cmdText & "ORDER BY bmc_nursmarked asc"
            End If

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns at most nRows active procedures (PD_CODE, PDC_DESC) sorted by description. Type "P"
    ''' lists all of them; any other Type lists only nursing procedures.
    ''' </summary>
    Public Function LoadNurseProcedure(ByVal sWord As String, Optional ByVal Type As String = "", Optional ByVal nRows As Integer = 200) As DataTable

        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim cmdText As String = ""
        Dim users As String = ""
        Dim Display As String = ""
        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn


            cmdText = "SELECT PDC_DESC,PD_CODE FROM prodescription WHERE PDC_STATUS='Y'  "
            If Type = "P" Then

            Else
                cmdText = cmdText & " And PDC_NURSPROCEDURE='Y' "
            End If

            ' sWord is appended as raw SQL after the fixed conditions. It must begin with its own
            ' connector, such as " AND PDC_DESC LIKE 'X%'", and carry its own quoting.
            If sWord <> "" Then
                cmdText = cmdText & sWord
            End If

            cmdText = cmdText & " ORDER BY PDC_DESC ASC"
            ' The row cap wraps the sorted query because Oracle assigns ROWNUM before ORDER BY
            ' within one query level. With nRows 200, the first 200 descriptions in alphabetical
            ' order come back.
            cmdText = "SELECT * FROM (" & cmdText & ") WHERE ROWNUM <= " & nRows

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Marks or unmarks billed nursing procedures in one transaction. For reqtype "P", each item
    ''' with ProcMark True is set to 'Y' with remark, user and current time. For any other reqtype,
    ''' each item with ProcMark False is set back to 'N' with its remark cleared. Items on the other
    ''' side are skipped; an empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveNurseProcedureStatus(ByVal NurseprocDtoList As List(Of Core.NurseProcRequestDto), ByVal reqtype As String) As Boolean
        Dim _Db As New AppSettings
        Dim _comm As New OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim _Trans As OleDb.OleDbTransaction
        Dim cmdText As String = ""
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            ' All updates share this transaction, so one failing item rolls back every earlier
            ' item in the list.
            _Trans = _Conn.BeginTransaction()
            _comm.Transaction = _Trans
            For Each nursProc As Core.NurseProcRequestDto In NurseprocDtoList
                If reqtype = "P" Then
                    If nursProc.ProcMark = True Then
                        cmdText = "UPDATE BILLDETL SET bmc_nursmarked='Y' ,bmd_nursmarkeddt=sysdate ,bmc_nursremark='" & SqlText(nursProc.ProcNurseRemarks) & "'"
                        cmdText = cmdText & ",bmd_nursuscode='" & SqlText(nursProc.ProcUsCode) & "' "
                        cmdText = cmdText & "WHERE BILLDETL.bmc_slno='" & SqlText(nursProc.ProcBmcSlno) & "' "
                        cmdText = cmdText & "AND BILLDETL.PD_CODE='" & SqlText(nursProc.ProcPdCode) & "' AND BILLDETL.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
                        _comm.CommandText = cmdText
                        _comm.ExecuteNonQuery()
                    End If
                Else
                    If nursProc.ProcMark = False Then
                        ' Unmarking still stamps bmd_nursmarkeddt and bmd_nursuscode with the
                        ' current time and the given user.
                        cmdText = "UPDATE BILLDETL SET bmc_nursmarked='N' ,bmd_nursmarkeddt=sysdate ,bmd_nursuscode='" & SqlText(nursProc.ProcUsCode) & "'"
                        cmdText = cmdText & ",bmc_nursremark='' "
                        cmdText = cmdText & "WHERE BILLDETL.bmc_slno='" & SqlText(nursProc.ProcBmcSlno) & "' "
                        cmdText = cmdText & "AND BILLDETL.PD_CODE='" & SqlText(nursProc.ProcPdCode) & "' AND BILLDETL.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
                        _comm.CommandText = cmdText
                        _comm.ExecuteNonQuery()
                    End If
                End If
            Next
            _Trans.Commit()
            _Conn.Close()
            Return True
        Catch ex As Exception
            ' _Trans is still Nothing if opening the connection failed, so rollback runs only
            ' after a transaction was begun.
            If _Trans IsNot Nothing Then _Trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets vsc_status to 'A' on the visitdetl rows of this visit serial and doctor in its own
    ''' transaction. It returns True, typed as Object, even when no row matched.
    ''' </summary>
    Public Function UpdateStatus(ByVal VisitSlno As String, ByVal DoCode As String)
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()
        Dim objDbFunctions As New ClassDbFunctions()
        Dim _trans As OleDb.OleDbTransaction
        Dim Sql As String = ""
        Dim VisitDetail As New Core.HospitalSettingsDto

        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn
            _trans = _Conn.BeginTransaction
            _Command.Transaction = _trans

            Sql = "update visitdetl set vsc_status='A' where vsc_slno='" & SqlText(VisitSlno) & "' and Do_Code='" & SqlText(DoCode) & "'"
            _Command.CommandText = Sql
            _Command.ExecuteNonQuery()

            _trans.Commit()
            _Conn.Close()
            Return True
        Catch ex As Exception
            If _trans IsNot Nothing Then _trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the vsc_status of the visit and doctor as a one-column table. A null status reads as
    ''' 'P', and a missing visit gives no row at all.
    ''' </summary>
    Public Function GetVisitStatus(ByVal VisitSlno As String, ByVal DoCode As String) As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim cmdText As String = "", PrevVisit As String = "", PrevNASlno As String = ""

        Dim rs As DataTable
        rs = New DataTable

        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn

            cmdText = "Select nvl(vsc_status,'P') vsc_status from visitdetl  where vsc_slno='" & SqlText(VisitSlno) & "' and Do_Code='" & SqlText(DoCode) & "'"

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the contact person and number stored on the VISITMAST row of this patient and visit,
    ''' as ContactPerson and ContactNo, with no hospital filter.
    ''' </summary>
    Public Function GetPatientKinDetails(ByVal patNo As String, ByVal VisitSlno As String) As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""

        Dim branchUnit As Integer = 0
        Dim rs As DataTable
        rs = New DataTable
        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            cmdText = "select vsc_contactperson as ContactPerson,vsc_contactno as ContactNo FROM VISITMAST"
            cmdText = cmdText & " where VISITMAST.PT_NO='" & SqlText(patNo) & "' "
            cmdText = cmdText & " AND VISITMAST.VSC_SLNO='" & SqlText(VisitSlno) & "' "
            _comm.CommandText = cmdText

            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the add, edit, delete and view flags from WEBRIGHTS for a module and submenu, with
    ''' nulls read as 0. It covers every group of the user: the user's own group plus any group
    ''' linked to the user in that hospital. Each matching group yields its own row, so the caller
    ''' must combine several rows.
    ''' </summary>
    Public Function CheckAssessmentRights(ByVal HoCode As String, ByVal UserId As String, ByVal sModule As String, ByVal MenuID As String) As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim _Rs As New DataTable
        Dim sql As String = ""


        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn

            sql = " SELECT NVL(NADD,0) NADD, NVL(NEDIT,0) NEDIT,NVL(NDELETE,0) NDELETE ,NVL(NVIEW,0) NVIEW "
            sql += "  FROM WEBRIGHTS "
            sql += " WHERE     CMODULE = '" & SqlText(sModule) & "' "
            sql += "       AND NSUBMENU_ID = '" & SqlText(MenuID) & "' "
            ' A user without a group key contributes 99999 in its place, so only a rights row
            ' keyed with that value can match. UNION ALL keeps duplicate keys, which IN ignores.
            sql += "       AND GRP_KEY IN (SELECT NVL (GRP_KEY, 99999) "
            sql += "                         FROM users "
            sql += "                        WHERE us_code = '" & SqlText(UserId) & "' "
            sql += "                       UNION ALL "
            sql += "                       SELECT GRP_KEY "
            sql += "                         FROM userclinics "
            sql += "                        WHERE us_code = '" & SqlText(UserId) & "' AND MH_CODE = '" & SqlText(HoCode) & "') "

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                _Rs.Load(_DR)
            End Using

            _Conn.Close()

            Return _Rs
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns NSUBMENU_ID and CMENU_UNIQUEID of the WEBMENU entries under one main menu of a
    ''' module; NSUBMENU_ID is the column CheckAssessmentRights filters by.
    ''' </summary>
    Public Function getAssessmentMenuDetails(ByVal sModule As String, ByVal MenuID As String, Optional ByVal menuUniqueID As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim _Rs As New DataTable
        Dim sql As String = ""


        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn

            sql = "SELECT WEBMENU.NSUBMENU_ID, WEBMENU.CMENU_UNIQUEID FROM WEBMENU WHERE WEBMENU.CMODULE='" & SqlText(sModule) & "' AND WEBMENU.NMAIN_MENU='" & SqlText(MenuID) & "'"

            _comm.CommandText = sql
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                _Rs.Load(_DR)
            End Using

            _Conn.Close()

            Return _Rs
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes the result-ready flag and the follow-up flag of a visit and doctor in one update,
    ''' without a transaction. FreeVisit defaults to "N", so a call that omits it resets
    ''' VSC_followup to 'N'.
    ''' </summary>
    Public Function UpdateRsltReadyStatus(ByVal VisitSlno As String, ByVal DoCode As String, ByVal RsltReady As String, Optional ByVal FreeVisit As String = "N") As Boolean
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim Sql As String = ""

        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            Sql = "update visitdetl set VSC_RESULTREADY='" & SqlText(RsltReady) & "',VSC_followup='" & SqlText(FreeVisit) & "'  where vsc_slno='" & SqlText(VisitSlno) & "' and Do_Code='" & SqlText(DoCode) & "'"
            _Command.CommandText = Sql
            _Command.ExecuteNonQuery()

            _Conn.Close()
            Return True

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads the result-ready flag of a visit and doctor, with null read as 'N'. When no row
    ''' matches, ExecuteScalar yields Nothing, which replaces the initial "N" and is returned.
    ''' </summary>
    Public Function LoadRsltReadyStatus(ByVal VisitSlno As String, ByVal DoCode As String) As String
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim Sql As String = ""
        Dim RsltReady As String = "N"
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            Sql = "Select NVL(VSC_RESULTREADY,'N') VSC_RESULTREADY from visitdetl  where vsc_slno='" & SqlText(VisitSlno) & "' and Do_Code='" & SqlText(DoCode) & "'"

            _Command.CommandText = Sql
            RsltReady = _Command.ExecuteScalar
            _Conn.Close()
            Return RsltReady

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads VSC_FOLLOWUP, the flag UpdateRsltReadyStatus writes from FreeVisit, with null read as
    ''' 'N' and a missing row giving Nothing.
    ''' </summary>
    Public Function LoadFreeVisitStatus(ByVal VisitSlno As String, ByVal DoCode As String) As String
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim Sql As String = ""
        Dim RsltReady As String = "N"
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            ' NVL(MH_CODE, session code) equals the session code both for rows of this hospital
            ' and for rows with no hospital code.
            Sql = "Select NVL(VSC_FOLLOWUP,'N') VSC_FOLLOWUP from visitdetl  where vsc_slno='" & SqlText(VisitSlno) & "' and Do_Code='" & SqlText(DoCode) & "' and NVL(MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"

            _Command.CommandText = Sql
            RsltReady = _Command.ExecuteScalar
            _Conn.Close()
            Return RsltReady

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads VSC_FIRST for the visit and doctor under the same hospital rule as
    ''' LoadFreeVisitStatus. Null reads as 'N', and a missing row gives Nothing.
    ''' </summary>
    Public Function LoadVisitStatus(ByVal VisitSlno As String, ByVal DoCode As String) As String
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim Sql As String = ""
        Dim RsltReady As String = "N"
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            Sql = "Select NVL(VSC_FIRST,'N') VSC_FIRST from visitdetl  where vsc_slno='" & SqlText(VisitSlno) & "' and Do_Code='" & SqlText(DoCode) & "' and NVL(MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"

            _Command.CommandText = Sql
            RsltReady = _Command.ExecuteScalar
            _Conn.Close()
            Return RsltReady

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient's assessments with one doctor on one visit date, with device
    ''' descriptions and the hospital's temperature unit. The optional Mhcode narrows them to one
    ''' hospital.
    ''' </summary>
    Public Function LoadNurseAssessments(ByVal Pt_No As String, ByVal DoCode As String, ByVal VisitDate As Date, Optional ByVal Mhcode As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = ""
        Dim oldvitals As Boolean = True

        Dim rs As DataTable
        rs = New DataTable
        Try

            user = _Db.GetClinicalUser
            ' GetVitalsOldMethod picks how Temperature is produced. True returns the stored value,
            ' with null as 0; False converts it using the hospital's UNIT_TEMP.
            oldvitals = _Db.GetVitalsOldMethod()
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            ' The scalar subquery must yield one value, so CLINICALPARAM may hold only one
            ' distinct UNIT_TEMP for the session hospital. A null unit reads as 'F'.
            cmdText = "select G.* ,BG_DESC,INJ_DESC,NEE_DESC,IN_DESC,( select  distinct( NVL (h.UNIT_TEMP, 'F'))  from   " & user & "CLINICALPARAM H where mh_code='" & System.Web.HttpContext.Current.Session("hocode") & "' )  UNIT_TEMP,"
            If oldvitals = False Then
                ' Stored temperatures are treated as Fahrenheit. With unit 'F' they pass through;
                ' with 'C', 98.6 becomes (98.6 - 32) / 1.8 = 37, rounded to two places. Null or 0
                ' stays 0.
                cmdText = cmdText & "(select distinct (DECODE ( NVL (G.OPN_TEMPRATURE, 0), 0, 0, DECODE (NVL (H.UNIT_TEMP, 'F'), 'F',G.OPN_TEMPRATURE, 'C', ROUND ( (G.OPN_TEMPRATURE - 32) / 1.8, 2)))) from  " & user & "CLINICALPARAM H where mh_code = '" & System.Web.HttpContext.Current.Session("hocode") & "') Temperature "
            Else
                cmdText = cmdText & " nvl(G.OPN_TEMPRATURE,0) Temperature "
            End If
            cmdText = cmdText & " FROM " & user & " NURSE_ASSESSMENT G," & user & " BGMETER," & user & " INJDEVICE," & user & " NEEDLE," & user & " INFILTRATE where PT_NO='" & SqlText(Pt_No) & "' and  DO_CODE = '" & SqlText(DoCode) & "' "
            ' The four lookups are outer joins, so an assessment with no meter, device, needle or
            ' infiltrate code is kept, with null descriptions.
            cmdText = cmdText & " And G.BG_CODE=BGMETER.BG_CODE(+) and  G.INJ_CODE=INJDEVICE.INJ_CODE(+) and  G.NEE_CODE=NEEDLE.NEE_CODE(+) and  G.IN_CODE=INFILTRATE.IN_CODE(+)  "
            ' VisitDate is sent as MM/dd/yyyy, so its time of day is dropped before the
            ' comparison.
            cmdText = cmdText & " and to_date( vsd_date)=to_date('" & VisitDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','MM/dd/yyyy') "
            If Mhcode <> "" Then
                cmdText = cmdText & " AND G.NAC_MHCODE = '" & SqlText(Mhcode) & "' "
            End If
            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            _Conn.Close()
            Return rs 'Return
        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves an ER discharge summary. It reuses the visit's existing consultation or saves the
    ''' given one, checks that the visit exists, then updates or inserts the opdisentry row for the
    ''' patient, visit and doctor, committing everything together. Any failure is logged, rolled
    ''' back and returned as False.
    ''' </summary>
    Public Function SaveERDischargeSummary(ByVal _ERDisSummarydto As Core.ERDischargeSummary, ByVal _opConsultDto As Core.OpConsultDto) As Boolean
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()
        Dim _trans As OleDb.OleDbTransaction
        Dim _opConDto As New Core.OpConsultDto
        Dim _This As New OpConsultDAL()
        Dim _rs As New DataTable
        Dim _Rs1 As New DataTable
        Dim cmdText As String = ""
        Dim VisitTransID As String = "0"
        Dim user As String = ""


        ' This call sits outside the Try, so an exception from GetClinicalUser reaches the caller
        ' instead of becoming False.
        user = _Db.GetClinicalUser

        Try
            ' The existing consultation is read before the connection opens, so it is outside the
            ' transaction below.
            _opConDto = _This.GetOpConsultation(_ERDisSummarydto.Vistno, _ERDisSummarydto.Ptno, _ERDisSummarydto.Docode, "N")

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn
            _trans = _Conn.BeginTransaction
            _Command.Transaction = _trans




            ' A new consultation is saved on this connection and transaction, so a later failure
            ' rolls it back together with the summary. When one already exists, the passed
            ' _opConsultDto is replaced and not saved.
            If _opConDto.OpnKey = 0 Then
                _opConsultDto = _This.Save(_opConsultDto, _Conn, _trans, "")
            Else
                _opConsultDto = _opConDto

            End If

            ' A key still at zero means the save failed; throwing here sends control to the
            ' rollback.
            If _opConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' The visit must exist for this patient, visit date, visit serial and doctor. The date
            ' is sent without a time, so the stored VSD_DATE must fall at midnight of that day to
            ' match.
            cmdText = "SELECT * FROM VISITDETL WHERE PT_NO='" & SqlText(_ERDisSummarydto.Ptno) & "' " & _
               "AND VSD_DATE=TO_DATE('" & _ERDisSummarydto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')  " & _
               "AND VISITDETL.VSC_SLNO='" & SqlText(_ERDisSummarydto.Vistno) & "' AND VISITDETL.DO_CODE='" & SqlText(_ERDisSummarydto.Docode) & "' "


            _Command.CommandText = cmdText

            Using _drdt1 As OleDb.OleDbDataReader = _Command.ExecuteReader
                _rs.Load(_drdt1)
            End Using

            If _rs.Rows.Count = 0 Then Throw New Exception("Visit details not found.")

            cmdText = "SELECT * FROM " & user & "opdisentry " & _
                 "WHERE PT_NO='" & SqlText(_ERDisSummarydto.Ptno) & "' AND VSC_SLNO='" & SqlText(_ERDisSummarydto.Vistno) & "' AND DO_CODE='" & SqlText(_ERDisSummarydto.Docode) & "'  "

            _Command.CommandText = cmdText


            Using _drdt As OleDb.OleDbDataReader = _Command.ExecuteReader
                _Rs1.Load(_drdt)
            End Using

            ' An existing row is updated in place with odc_cancel reset to 'N', so saving again
            ' revives a summary cancelled by CancelERDischargeSummary; ENT_DATE is restamped as
            ' well.
            If _Rs1.Rows.Count > 0 Then
                cmdText = " Update " & user & "opdisentry set odc_cancel='N', EDT_DATE=sysdate, "
                cmdText = cmdText & " US_CODE='" & System.Web.HttpContext.Current.Session("UserCode") & "', "
                cmdText = cmdText & " ENT_DATE=sysdate, "
                cmdText = cmdText & " ODC_DISDATE=to_date( '" & _ERDisSummarydto.DischargeTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                cmdText = cmdText & " ODC_MHCODE='" & System.Web.HttpContext.Current.Session("HoCode") & "', "
                cmdText = cmdText & " ODC_SIGNAUTH='" & SqlText(_ERDisSummarydto.SignAuth) & "', "
                cmdText = cmdText & " ODC_ADMISSIONREASON ='" & SqlText(_ERDisSummarydto.ReasonOfAdmission) & "', ODC_COMORBID ='" & SqlText(_ERDisSummarydto.CoMorbid) & "'," _
                                    & "ODC_FINDINGS ='" & SqlText(_ERDisSummarydto.SignificantFindings) & "',"

                cmdText = cmdText & " ODC_FollowupappReq ='" & SqlText(_ERDisSummarydto.FollowUp) & "', ODC_MedicationInstruction ='" & SqlText(_ERDisSummarydto.InstOnmedication) & "'," _
                 & "ODC_DietInstruction ='" & SqlText(_ERDisSummarydto.InstOnDiet) & "', "

                cmdText = cmdText & " ODC_HomeCareInstruction ='" & SqlText(_ERDisSummarydto.HomeCareInst) & "', ODC_Transportationmode ='" & SqlText(_ERDisSummarydto.ModeOfTrans) & "'," _
                 & "ODC_OtherInstruction ='" & SqlText(_ERDisSummarydto.OtherInstructions) & "', "

                cmdText = cmdText & " ODC_dischargecondition ='" & SqlText(_ERDisSummarydto.ConditionOndischarge) & "',ODC_Transportationothdesc  ='" & SqlText(_ERDisSummarydto.ModeOfTransreason) & "'" _
                    & ",ODC_DOCODE='" & SqlText(_ERDisSummarydto.Docode) & "'" _
                   & " Where PT_NO='" & SqlText(_ERDisSummarydto.Ptno) & "' AND VSC_SLNO='" & SqlText(_ERDisSummarydto.Vistno) & "' "

                cmdText = cmdText & " AND DO_CODE='" & SqlText(_ERDisSummarydto.Docode) & "'"
            Else

                ' The insert stores the visit date with its time and sets both stamps to sysdate;
                ' the hospital code comes from the session.
                cmdText = " INSERT INTO " & user & "opdisentry (PT_NO, VSC_SLNO, DO_CODE, VSD_DATE,ODC_DISDATE,  " _
                   & "     ENT_DATE, EDT_DATE, ODC_ADMISSIONREASON, ODC_COMORBID,ODC_FINDINGS, " _
                   & "     ODC_FollowupappReq, ODC_MedicationInstruction, ODC_DietInstruction,ODC_HomeCareInstruction," _
                   & "     ODC_Transportationmode,ODC_OtherInstruction,ODC_dischargecondition,ODC_Transportationothdesc,ODC_MHCODE,ODC_SIGNAUTH,ODC_DOCODE)" _
                   & "     VALUES ('" & SqlText(_ERDisSummarydto.Ptno) & "'," _
                   & "             '" & SqlText(_ERDisSummarydto.Vistno) & "', " _
                   & "             '" & SqlText(_ERDisSummarydto.Docode) & "', " _
                   & "             to_date( '" & _ERDisSummarydto.VisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')," _
                   & "            to_date( '" & _ERDisSummarydto.DischargeTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')," _
                   & "             sysdate," _
                   & "             sysdate," _
                   & "            '" & SqlText(_ERDisSummarydto.ReasonOfAdmission) & "','" & SqlText(_ERDisSummarydto.CoMorbid) & "' ,'" & SqlText(_ERDisSummarydto.SignificantFindings) & "' ," _
                   & "          '" & SqlText(_ERDisSummarydto.FollowUp) & "','" & SqlText(_ERDisSummarydto.InstOnmedication) & "','" & SqlText(_ERDisSummarydto.InstOnDiet) & "','" _
                   & SqlText(_ERDisSummarydto.HomeCareInst) & "',"


                cmdText = cmdText & "   '" & SqlText(_ERDisSummarydto.ModeOfTrans) & "','" & SqlText(_ERDisSummarydto.OtherInstructions) & "','" & SqlText(_ERDisSummarydto.ConditionOndischarge) & "','" _
                    & SqlText(_ERDisSummarydto.ModeOfTransreason) & "',"

                cmdText = cmdText & "   '" & System.Web.HttpContext.Current.Session("HoCode") & "','" & SqlText(_ERDisSummarydto.SignAuth) & "','" & SqlText(_ERDisSummarydto.Docode) & "'   )"


            End If

            _Command.CommandText = cmdText
            _Command.ExecuteNonQuery()
            _trans.Commit()
            _Conn.Close()
            Return True
        Catch ex As Exception
            If _trans IsNot Nothing Then _trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Cancels the ER discharge summary of a patient, visit and doctor by blanking its content
    ''' fields, setting odc_cancel to 'Y' and stamping the user and time. It returns "Success" or
    ''' "Failed" as text.
    ''' </summary>
    Public Function CancelERDischargeSummary(ByVal _ERDisSummarydto As Core.ERDischargeSummary) As String
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()
        Dim _trans As OleDb.OleDbTransaction
        Dim _rs As New DataTable
        Dim cmdText As String = ""
        Dim VisitTransID As String = "0"
        Dim user As String = ""

        user = _Db.GetClinicalUser

        Try

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn
            _trans = _Conn.BeginTransaction
            _Command.Transaction = _trans

            cmdText = "SELECT * FROM VISITDETL WHERE PT_NO='" & SqlText(_ERDisSummarydto.Ptno) & "' " & _
                              "AND VISITDETL.VSC_SLNO='" & SqlText(_ERDisSummarydto.Vistno) & "' AND VISITDETL.DO_CODE='" & SqlText(_ERDisSummarydto.Docode) & "' "


            _Command.CommandText = cmdText

            Using _drdt1 As OleDb.OleDbDataReader = _Command.ExecuteReader
                _rs.Load(_drdt1)
            End Using

            ' A missing visit returns "Failed" before any update; the uncommitted transaction ends
            ' when Finally disposes the connection.
            If _rs.Rows.Count = 0 Then Return "Failed"

            ' Empty strings are written to the content columns, while ODC_DOCODE, ODC_MHCODE and
            ' US_CODE are refreshed.
            cmdText = " Update " & user & "opdisentry set odc_cancel='Y', EDT_DATE=sysdate, "
            cmdText = cmdText & " ODC_DISDATE='',"
            cmdText = cmdText & " ODC_SIGNAUTH='', "
            cmdText = cmdText & " ODC_ADMISSIONREASON ='', ODC_COMORBID ='',ODC_FINDINGS ='',"
            cmdText = cmdText & " ODC_FollowupappReq ='', ODC_MedicationInstruction ='',ODC_DietInstruction ='', "
            cmdText = cmdText & " ODC_HomeCareInstruction ='', ODC_Transportationmode ='',ODC_OtherInstruction ='', "
            cmdText = cmdText & " ODC_dischargecondition ='',ODC_Transportationothdesc  ='',ODC_DOCODE='" & SqlText(_ERDisSummarydto.Docode) & "',"

            cmdText = cmdText & " ODC_MHCODE='" & System.Web.HttpContext.Current.Session("HoCode") & "', "
            cmdText = cmdText & " US_CODE='" & System.Web.HttpContext.Current.Session("UserCode") & "' "
            cmdText = cmdText & " Where PT_NO='" & SqlText(_ERDisSummarydto.Ptno) & "' AND VSC_SLNO='" & SqlText(_ERDisSummarydto.Vistno) & "' "

            ' Only a live row (odc_cancel 'N') is changed. Cancelling twice, or with no summary
            ' present, updates nothing and still returns "Success".
            cmdText = cmdText & " AND DO_CODE='" & SqlText(_ERDisSummarydto.Docode) & "' AND odc_cancel='N' "

            _Command.CommandText = cmdText
            _Command.ExecuteNonQuery()
            _trans.Commit()
            _Conn.Close()
            Return "Success"
        Catch ex As Exception
            If _trans IsNot Nothing Then _trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed"
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the live (odc_cancel 'N') discharge summary of a visit in the given hospital, after
    ''' first checking that the visit exists there. All filters default to empty strings.
    ''' </summary>
    Public Function loadERDischargeSummary(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim _rs As New DataTable
        Dim _Rs1 As New DataTable
        Dim cmdText As String = ""
        Dim user As String = ""
        Dim oldvitals As Boolean = True


        Try
            user = _Db.GetClinicalUser
            oldvitals = _Db.GetVitalsOldMethod()

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            cmdText = "SELECT * FROM VISITDETL WHERE PT_NO='" & SqlText(ptno) & "' " & _
                             "AND  VISITDETL.VSC_SLNO='" & SqlText(visitno) & "' AND VISITDETL.DO_CODE='" & SqlText(docode) & "' AND VISITDETL.MH_CODE='" & SqlText(hocode) & "' "
            _Command.CommandText = cmdText
            Using _drdt1 As OleDb.OleDbDataReader = _Command.ExecuteReader
                _rs.Load(_drdt1)
            End Using

            ' With no visit row, the GoTo skips the second query and returns a table with no
            ' columns and no rows.
            If _rs.Rows.Count = 0 Then GoTo RtnResult


            cmdText = "SELECT * FROM " & user & "opdisentry " & _
                 "WHERE PT_NO='" & SqlText(ptno) & "' AND VSC_SLNO='" & SqlText(visitno) & "' AND DO_CODE='" & SqlText(docode) & "' AND ODC_MHCODE='" & SqlText(hocode) & "' " & _
                 "AND odc_cancel= 'N'  "

            _Command.CommandText = cmdText
            Using _drdt As OleDb.OleDbDataReader = _Command.ExecuteReader
                _Rs1.Load(_drdt)
            End Using

RtnResult:

            _Conn.Close()
            Return _Rs1

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every discharge summary of the patient with this doctor in the given hospital,
    ''' cancelled ones included, in no set order.
    ''' </summary>
    Public Function loadPrevERDischargeSummary(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim _rs As New DataTable
        Dim _Rs1 As New DataTable
        Dim cmdText As String = ""
        Dim user As String = ""
        Dim oldvitals As Boolean = True


        Try
            user = _Db.GetClinicalUser
            oldvitals = _Db.GetVitalsOldMethod()
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            cmdText = "SELECT * FROM " & user & "opdisentry " & _
              "WHERE PT_NO='" & SqlText(ptno) & "'  AND DO_CODE='" & SqlText(docode) & "' AND ODC_MHCODE='" & SqlText(hocode) & "'  "
            _Command.CommandText = cmdText
            Using _drdt As OleDb.OleDbDataReader = _Command.ExecuteReader
                _Rs1.Load(_drdt)
            End Using

            _Conn.Close()
            Return _Rs1

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Works like LoadPrevNextAsssessments, except that in Previous mode the caller supplies the
    ''' previous visit serial instead of the method looking it up.
    ''' </summary>
    Public Function LoadArrivalDate(ByVal ENT_DATE As Date, ByVal NaSlno As Integer, Optional ByVal PrevData As String = "", Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal PrevVisit As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _comm As New System.Data.OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim user As String = ""
        Dim cmdText As String = "", PrevNASlno As String = ""

        Dim rs As DataTable
        rs = New DataTable

        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            user = _Db.GetClinicalUser

            If PrevData = "Previous" Then
                cmdText = "SELECT MAX(NA_SLNO) NA_SLNO FROM " & user & " Nurse_assessment WHERE PT_NO = '" & SqlText(PtNo) & "' AND DO_CODE='" & SqlText(DoCode) & "' AND VSC_SLNO = '" & SqlText(PrevVisit) & "' "
                _comm.CommandText = cmdText
                ' MAX over no rows returns DBNull, so PrevNASlno stays empty and the final query
                ' matches nothing.
                If Not IsDBNull(_comm.ExecuteScalar) Then
                    PrevNASlno = _comm.ExecuteScalar()
                End If
            End If
            cmdText = "select " & user & " Nurse_assessment.*,patient.PTC_PTNAME,patient.PTC_MOBILE,patient.PTC_KINCONTACTNO,doctor.doc_name as DocName  from " & user & " Nurse_assessment ,Patient,doctor where  "

            If PrevData = "Previous" Then
                cmdText = cmdText & " " & user & " Nurse_assessment.VSC_SLNO='" & SqlText(PrevVisit) & "' AND " & user & " Nurse_assessment.NA_SLNO = '" & PrevNASlno & "' "
            Else

                ' Current mode needs the row's exact ENT_DATE, to the second, together with its
                ' NA_SLNO.
                cmdText = cmdText & " ENT_DATE=to_date('" & ENT_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                cmdText = cmdText & " and Na_Slno= " & NaSlno & " "
            End If

            cmdText = cmdText & "and Patient.PT_No=" & user & "  Nurse_assessment.Pt_No and Nurse_assessment.do_code=doctor.do_code AND Nurse_assessment.NAC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "

            _comm.CommandText = cmdText
            Using _DR As OleDb.OleDbDataReader = _comm.ExecuteReader()
                rs.Load(_DR)
            End Using

            Return rs 'Return

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Checks a password against the doctor's SIGNATURE entry. The stored value is trimmed, run
    ''' through Encript in mode "D" and compared without regard to case. A missing entry, a mismatch
    ''' or any error gives False.
    ''' </summary>
    Public Function ValidateUpdatePassword(ByVal DoCode As String, ByVal Password As String) As Boolean
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()
        Dim _trans As OleDb.OleDbTransaction
        Dim Sql As String = "", Pass As String = "", user As String = ""

        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn
            user = _Db.GetClinicalUser

            Sql = "Select SIG_PASS from " & user & "SIGNATURE where do_code='" & SqlText(DoCode) & "'"
            _Command.CommandText = Sql
            ' ExecuteScalar yields Nothing when the doctor has no SIGNATURE row, which leads to
            ' the Else branch.
            Pass = _Command.ExecuteScalar
            If Not Pass Is Nothing Then
                Pass = Encript(Pass.ToString().Trim() + "", "D")
                If Pass.ToUpper = Password.ToUpper Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            If _trans IsNot Nothing Then _trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Shifts every character code by 10: up for mode "E", down for any other mode. "E" turns "AB"
    ''' (65, 66) into "KL" (75, 76), and "D" turns it back. An empty input returns "".
    ''' </summary>
    Private Function Encript(ByVal sPassword As String, Optional ByVal sMode As String = "E") As String

        Dim sNew As String = "", i As Integer
        For i = 1 To Len(sPassword)
            If sMode = "E" Then
                sNew = sNew & Chr(Asc(Mid$(sPassword, i, 1)) + 10)
            Else
                sNew = sNew & Chr(Asc(Mid$(sPassword, i, 1)) - 10)
            End If
        Next
        Encript = sNew

    End Function

    ''' <summary>
    ''' Returns the emergency phone number and initcap hospital description for one hospital, from
    ''' CLINICALPARAM joined to MULTIHOSPITAL. There is one row per CLINICALPARAM row of that
    ''' hospital, and none when either side is missing.
    ''' </summary>
    Public Function GetEmergencyPhno(Optional ByVal hocode As String = "") As DataTable
        Dim _Db As New AppSettings
        Dim _Conn As New OleDb.OleDbConnection()
        Dim _Command As New OleDb.OleDbCommand()

        Dim _rs As New DataTable
        Dim _Rs1 As New DataTable
        Dim cmdText As String = ""
        Dim user As String = ""
        Dim oldvitals As Boolean = True


        Try
            user = _Db.GetClinicalUser
            oldvitals = _Db.GetVitalsOldMethod()

            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _Command.Connection = _Conn

            cmdText = "SELECT nvl(EMERGENCY_PHNO,'') PHNO,initcap(MULTIHOSPITAL.MHC_DESC) MHC_DESC " & _
                 " FROM " & user & "CLINICALPARAM , MULTIHOSPITAL"
            cmdText = cmdText & "  WHERE  " & user & "CLINICALPARAM.MH_CODE=MULTIHOSPITAL.MH_CODE AND MULTIHOSPITAL.MH_CODE='" & SqlText(hocode) & "'  "
            _Command.CommandText = cmdText

            Using _drdt As OleDb.OleDbDataReader = _Command.ExecuteReader
                _Rs1.Load(_drdt)
            End Using


            _Conn.Close()
            Return _Rs1

        Catch ex As Exception
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value fits inside a quoted SQL literal: it's becomes it''s.
    ''' Nothing becomes an empty string, which Oracle reads as null in a comparison.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
End Class
