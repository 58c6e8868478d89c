' Reads patient-registration checks from an Oracle database: block notes on a patient, advance
' bookings, dues, discount figures, date differences, renewal checks, patient-type fee settings,
' past doctor visits, open cross consultations and doctor session availability. Every public
' function builds its own AppSettings, opens a fresh OleDb connection from its connection string,
' runs one query (two in the doctor-session check), and returns either a DataTable or a string.
' Text arguments are bound as positional "?" parameters in the order they are added, while Date
' and Decimal values are formatted into the SQL text with the invariant culture. Most functions
' also assign the class-level sClinicalUser from AppSettings on each call. On any error a function
' logs through AppSettings.SaveTextToFile and throws a new exception wrapping the original, and
' its Finally block disposes the command and connection whether it returned or threw.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.CoreBusinessLayer

Partial Public Class RegistrationDAL


#Region "    Functions "


    ''' <summary>
    ''' Returns the block notes recorded against a patient number, one row per blockpatient row
    ''' whose us_code matches a row in users. A patient with no such rows yields an empty table that
    ''' still has the columns msg and ptc_stop. The query matches CheckBlockPatient except for the
    ''' column alias and the break tag, so callers of this function must read the column named msg.
    ''' </summary>
    Public Function GetRPBlockPatient(ByVal ptno As String) As DataTable

        Dim appset As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection

        Dim strsql As String = ""
        Dim dtresult As DataTable

        dtresult = New DataTable

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            cmd.Connection = conn
            ' Each newline in ptc_desc becomes an HTML break so a multi-line note renders on
            ' separate lines, and the entering user's name is appended after " - ".
            strsql = " select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name msg , ptc_stop from blockpatient , users where users.us_code =blockpatient.us_code and pt_no =?  "
            cmd.CommandText = strsql
            ' OleDb ignores parameter names and binds by position, so "?" is only a placeholder
            ' name. A Nothing patient number is sent as an empty string rather than leaving the
            ' parameter unset.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))

            ' Load reads every row into the table, and the Using closes the reader before Finally
            ' disposes the connection.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            Return dtresult

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this logging path expects to run
            ' inside a web request. The class and method names come from reflection, which is why
            ' the same line appears unchanged in every function.
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get a generic message, and the database error is kept as the InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs after the Return above as well, so the connection is released on both the
            ' success and the failure path.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Asks the database function chk_advancebooking about a patient and a clinic code on a given
    ''' date and returns its scalar result as a string without interpreting it. The arguments reach
    ''' the function in the order date, patient number, clinic code.
    ''' </summary>
    Public Function CheckAdvanceBookingOfPatient(ByVal patientDate As Date, ByVal Pt_No As String, ByVal mhcode As String) As String

        Dim appset As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim result As String
        Dim strsql As String = ""
        Dim iresult As String

        iresult = "0"

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            ' Assigns the class-level sClinicalUser; nothing else in this function reads it.
            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            ' The date is written into the text rather than bound. Formatting it as dd/MM/yyyy
            ' with the invariant culture matches the 'dd/mm/yyyy' mask of TO_DATE, and any time of
            ' day on patientDate is dropped. The two "?" that follow are bound as Pt_No, then
            ' mhcode.
            strsql = "Select chk_advancebooking (TO_DATE('" & patientDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),?,?) from dual "

            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(Pt_No, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            ' ExecuteScalar returns only the first column of the first row, which is converted to
            ' String on assignment.
            iresult = cmd.ExecuteScalar()

            result = iresult


        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Performs the same block-note lookup as GetRPBlockPatient but returns the columns PtMsg and
    ''' ptc_stop and uses '&lt;br/&gt;' as the line break. An empty table means the patient number
    ''' has no block rows joined to a user.
    ''' </summary>
    Public Function CheckBlockPatient(ByVal Pt_No As String) As DataTable

        Dim appset As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection

        Dim strsql As String = ""
        Dim dtresult As DataTable

        Dim iresult As Integer = 0

        dtresult = New DataTable

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            strsql = "select REPLACE(ptc_desc,chr(10),'<br/>') || ' - ' || usc_name PtMsg  , ptc_stop from blockpatient , users where users.us_code =blockpatient.us_code and pt_no =?"
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(Pt_No, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            conn.Close()

            Return dtresult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads hoc_due from the hospital table with no filter, so the first row returned decides the
    ''' answer; the function takes no patient argument. It returns the string "True" when that value
    ''' is positive and "False" otherwise.
    ''' </summary>
    Public Function GetDueOfPatient() As String

        Dim appset As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim result As String
        Dim strsql As String = ""
        Dim iresult As String

        iresult = "0"

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            strsql = "Select hoc_due from hospital "
            cmd.CommandText = strsql

            iresult = cmd.ExecuteScalar()

            ' iresult holds the scalar as a string, and comparing it with 0 converts it to a
            ' number. A value of 2 gives "True", while 0 or a negative value gives "False".
            ' Assigning the Boolean to the String result stores the text "True" or "False".
            If iresult > 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Calls the database function Available_discount for one patient number and reports only
    ''' whether its value is positive, as the string "True" or "False"; the amount itself is not
    ''' returned.
    ''' </summary>
    Public Function Getavldisc(ByVal ptno As String) As String

        Dim appset As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim result As String
        Dim strsql As String = ""
        Dim iresult As String

        iresult = "0"

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            strsql = "select Available_discount(?) from dual "
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(ptno, ""))

            iresult = cmd.ExecuteScalar()

            ' For example, a scalar of 150 yields "True" and a scalar of 0 yields "False".
            If iresult > 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the discount ceilings set for one user at one clinic code: maxdisper from
    ''' GRN_MAXDISCOUTPER and insuredmaxdisc from Insured_MAXDISCOUTPER. No matching USERCLINICS
    ''' row, or a user code absent from users, gives an empty table, which callers must tell apart
    ''' from a row of zeros.
    ''' </summary>
    Public Function userdislimit(ByVal uscode As String, ByVal mhcode As String) As DataTable

        Dim appset As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dtresult As New DataTable
        Dim iresult As Integer = 0
        Dim strsql As String = ""


        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            ' nvl turns a null limit into 0, so a returned row never carries a null limit.
            ' Parameters bind as user code first, then clinic code.
            strsql = "select nvl ( GRN_MAXDISCOUTPER , 0 ) maxdisper , nvl ( Insured_MAXDISCOUTPER , 0 ) insuredmaxdisc from USERCLINICS , users where users.US_CODE =USERCLINICS.us_code and USERCLINICS.us_code =? and USERCLINICS.mh_code =? "
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(uscode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            conn.Close()

            Return dtresult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Computes in the database the gap from toDate forward to fromDate, split into whole years,
    ''' remaining months and leftover days. It returns only whether the years figure is positive, as
    ''' "True" or "False".
    ''' </summary>
    Public Function GettingAppointmentDates(ByVal fromDate As Date, ByVal toDate As Date) As String

        Dim appset As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim result As String
        Dim strsql As String = ""
        Dim iresult As Integer

        iresult = 0

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            ' Years is trunc(months_between(from, to) / 12), months is that whole-month count mod
            ' 12, and days is fromDate minus toDate advanced by the whole months. If fromDate is
            ' 27 whole months and 10 days after toDate, months_between is just over 27, so Years
            ' is 2, months is 3 and days is 10. If fromDate is before toDate, the month count is
            ' negative and Years is zero or less.
            strsql = "select trunc ( months_between ( TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'), TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') ) / 12 ) Years , " & _
                     "mod ( trunc ( months_between ( TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') , TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') ) ) , 12 ) months , " & _
                     "TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') - add_months ( TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') , trunc ( months_between (" & _
                     "TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') , TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') ) ) ) days from dual"

            cmd.CommandText = strsql

            ' ExecuteScalar keeps only the first column, Years, so the months and days columns are
            ' computed but not read here.
            iresult = cmd.ExecuteScalar()

            ' When fromDate is 13 months after toDate, Years is 1 and the result is "True". At 11
            ' months, Years is 0 and the result is "False".
            If iresult > 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Passes a renewal date, today's date, a period and a type code to the database function
    ''' chk_renw. It reports "True" when the function's numeric result is positive and "False"
    ''' otherwise.
    ''' </summary>
    Public Function GettingRenewalDate(ByVal p_renw As Date, ByVal p_today As Date, ByVal p_period As Decimal, ByVal p_type As String) As String

        Dim appset As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim result As String
        Dim strsql As String = ""
        Dim iresult As Integer

        iresult = 0

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            strsql = "Select chk_renw (TO_DATE('" & p_renw.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'), TO_DATE('" & p_today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
            ' The period is written with the invariant culture, so the decimal separator is always
            ' a dot. The value 1.5 stays "1.5", whereas a comma culture would write "1,5" and
            ' split it into two SQL arguments.
            strsql = strsql & p_period.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",?) from dual"

            cmd.CommandText = strsql
            ' The type code is the only bound parameter and fills the fourth argument of chk_renw.
            cmd.Parameters.AddWithValue("?", If(p_type, ""))

            iresult = cmd.ExecuteScalar()

            If iresult > 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the settings of one patient type code: ptc_feetype, ptc_addregfee, DISC_LIMIT,
    ''' Ptc_Optr, and any linked scheme code and description.
    ''' </summary>
    Public Function CheckPatientFee(ByVal Pt_code As String) As DataTable

        Dim appset As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection

        Dim strsql As String = ""
        Dim dtresult As DataTable

        Dim iresult As Integer = 0

        dtresult = New DataTable

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            strsql = "Select ptc_feetype , ptc_addregfee,DISC_LIMIT,Schememast.Sc_Code,Scc_Desc,Ptc_Optr From Pattype,Schememast "
            ' The (+) marks Schememast as the optional side of an outer join. A patient type with
            ' no matching scheme still returns its row, with Sc_Code and Scc_Desc null.
            strsql = strsql & " WHERE Pattype.Ptc_Sccode = Schememast.Sc_Code(+) And pt_code  =?"
            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(Pt_code, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            conn.Close()

            Return dtresult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists one patient's uncancelled visits within a date range, keeping only visits with a
    ''' doctor whose DOC_STATUS is 'Y'. The Pt_code argument is matched against visitdetl.pt_no.
    ''' </summary>
    Public Function Getcrossdoctorlist(ByVal Pt_code As String, ByVal fromdate As Date, ByVal todate As Date) As DataTable

        Dim appset As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection

        Dim strsql As String = ""
        Dim dtresult As DataTable

        Dim iresult As Integer = 0

        dtresult = New DataTable

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            sClinicalUser = appset.GetClinicalUser()
            cmd.Connection = conn

            strsql = "   SELECT DOCTOR.DO_CODE, "
            strsql = strsql & "         DOC_NAME, "
            strsql = strsql & "         DOC_ALIAS, "
            strsql = strsql & "         vsd_date, "
            strsql = strsql & "         VS_NO, "
            ' The val column joins doctor code, visit serial, doctor name and clinic code with
            ' commas into one string, in that order.
            strsql = strsql & "         vsc_slno, doctor.do_code||','||visitdetl.vsc_slno||','||DOCTOR.DOC_NAME||','||Visitdetl.Mh_Code val "
            strsql = strsql & "    FROM visitdetl, DOCTOR "
            strsql = strsql & "   WHERE     visitdetl.DO_CODE = DOCTOR.DO_CODE "
            strsql = strsql & "         AND DOC_STATUS = 'Y' "
            strsql = strsql & "         AND VSC_CANCEL IS NULL "
            ' BETWEEN includes both ends, and both bounds are midnight of their day. A vsd_date
            ' that carries a later time on todate therefore falls outside the range.
            strsql = strsql & "         AND visitdetl.vsd_date BETWEEN TO_DATE ('" & fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strsql = strsql & "                                    AND TO_DATE ('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', "
            strsql = strsql & "                                                 'dd/mm/yyyy') "
            strsql = strsql & "         AND visitdetl.pt_no = ? "
            ' Sorts by visit serial, highest first, so row 0 holds the highest serial in the
            ' range.
            strsql = strsql & "ORDER BY VISITDETL.VSC_SLNO DESC "

            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(Pt_code, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            conn.Close()

            Return dtresult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the open cross-consultation rows for one patient on one date at one ccc_mhcode. Only
    ''' rows with CC_CANCEL and CCC_MARKED both null are kept, so cancelled or already-marked rows
    ''' drop out.
    ''' </summary>
    Public Function GetCrossConsultationDetails(ByVal ccddate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable

        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strsql As String = ""
        Dim dtresult As DataTable

        dtresult = New DataTable

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            cmd.Connection = conn

            strsql = "SELECT"
            strsql = strsql & " CROSSCONSULTATION.CC_SLNO, "
            strsql = strsql & " CROSSCONSULTATION.VSD_DATE,"
            strsql = strsql & " CROSSCONSULTATION.VSC_SLNO,"
            strsql = strsql & " CROSSCONSULTATION.DO_CODE,"
            strsql = strsql & " CROSSCONSULTATION.CCC_DOCODE,"
            strsql = strsql & " CROSSCONSULTATION.CCD_DATE,"
            strsql = strsql & " CROSSCONSULTATION.CC_CANCEL,"
            strsql = strsql & " CROSSCONSULTATION.CCC_MARKED,"
            strsql = strsql & " CROSSCONSULTATION.US_CODE,"
            strsql = strsql & " CROSSCONSULTATION.pt_no  "
            strsql = strsql & " FROM CROSSCONSULTATION  "
            ' Equality with a midnight TO_DATE matches only ccd_date values stored without a time
            ' of day.
            strsql = strsql & " WHERE CROSSCONSULTATION.ccd_date = TO_DATE('" & ccddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            strsql = strsql & " AND CROSSCONSULTATION.CC_CANCEL is Null"
            strsql = strsql & " AND crossconsultation.pt_no =  ?"
            strsql = strsql & " AND CROSSCONSULTATION.CCc_marked is Null"
            strsql = strsql & " AND CROSSCONSULTATION.ccc_mhcode =  ?"

            cmd.CommandText = strsql
            ' Binding order must follow the "?" order in the text: the patient number first, then
            ' the ccc_mhcode value.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            Return dtresult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-row table whose DocSessionValue column holds the answer of a database session
    ''' check for a doctor, a p_cscode value, a date and a clinic code. CHK_DOCSESSION is tried
    ''' first, and chk_docsession_sep is tried only when the first answer is not 'Y'.
    ''' </summary>
    Public Function GetDoctorSessionDetails(ByVal p_docode As String, ByVal p_cscode As String, ByVal p_date As Date, ByVal p_mhcode As String, ByVal DOCVISIT As String) As DataTable

        Dim appset As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim strsql As String = ""
        Dim dtresult As DataTable

        dtresult = New DataTable

        Try
            conn.ConnectionString = appset.GetConnectionString()
            conn.Open()

            cmd.Connection = conn

            ' Selecting from dual yields exactly one row, and nvl turns a null answer into 'N'.
            ' Rows(0) below therefore always exists and holds a value.
            strsql = "Select nvl(CHK_DOCSESSION (?, ?, TO_DATE('" & p_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),?),'N') as DocSessionValue from dual"

            cmd.CommandText = strsql
            cmd.Parameters.AddWithValue("?", If(p_docode, ""))
            cmd.Parameters.AddWithValue("?", If(p_cscode, ""))
            cmd.Parameters.AddWithValue("?", If(p_mhcode, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtresult.Load(dr)
            End Using

            ' Any value other than 'Y', including the 'N' substituted for null, sends control to
            ' the second check.
            If dtresult.Rows(0).Item("DocSessionValue") <> "Y" Then

                ' Clear removes the row but keeps the DocSessionValue column, so the next Load
                ' leaves one row instead of two.
                dtresult.Clear()

                ' Same three parameters, in the same order
                strsql = "Select nvl(chk_docsession_sep (?, ?, TO_DATE('" & p_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),'N',?),'N') as DocSessionValue from dual"

                ' Parameters are not cleared between the two runs, so the values added before the
                ' first ExecuteReader are bound again. The literal 'N' sits between the date and
                ' the clinic code as an extra argument.
                cmd.CommandText = strsql

                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtresult.Load(dr)
                End Using

            End If

            ' The caller receives 'Y' from the first function when it answered 'Y', and otherwise
            ' the second function's answer, with null turned into 'N'.
            Return dtresult

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


#End Region


End Class
