' Registers patients in the PATIENT table over OleDb. SaveERPatient inserts a patient and, for
' foreigners with a passport number, a CFORM row. Saveoldpatient inserts a patient taken from an
' OldpatDto together with its ACTFEEDETAILS rows. Getpatientnoexistance counts the rows that
' already carry a given patient number. Every statement is built with positional "?" placeholders,
' and each one is filled by an AddRegistrationParameter call made in the same order, while dates
' are written straight into TO_DATE literals. Both save methods run all their inserts on one
' command inside one transaction, clear the parameters between statements, commit only after the
' last insert and roll back when an exception is raised.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL

#Region "Patient"

    ''' <summary>
    ''' Returns the PT_NO string that was written, or the Boolean False when the work inside Try
    ''' fails, so callers must check the type of the Object they get back. A non-blank sPatientId is
    ''' trimmed and used as the number; otherwise GeneratePatientNo supplies one.
    ''' </summary>
    Public Function SaveERPatient(ByVal _patientDto As PatientDto, Optional ByVal sPatientId As String = "") As Object

        Dim dsPatient As New Data.DataSet
        Dim _classDbFunctions As New ClassDbFunctions
        Dim _connection As OleDbConnection
        Dim _command As OleDbCommand
        Dim _Transtorsave As OleDb.OleDbTransaction
        ' Holds the patient number that is written to PATIENT and CFORM and returned on success.
        Dim sPatNo As String = ""
        ' Receives the PTC_TYPE scalar read from the parameter view, not a list.
        Dim _patientList As String = ""


        Dim _AppSettings As New AppSettings
        _connection = New OleDbConnection
        _command = New OleDbCommand

        Dim strSql As String = ""
        _connection.ConnectionString = _AppSettings.GetConnectionString
        ' The connection is opened and the transaction begun before Try, so a failure here reaches
        ' the caller unlogged and with nothing to roll back.
        _connection.Open()
        _command.Connection = _connection
        _Transtorsave = _connection.BeginTransaction


        'Begin to the Transaction
        _command.Transaction = _Transtorsave

        Try

            ' For example, "  P100 " becomes "P100". An empty or all-blank id falls through to
            ' generation instead.
            If sPatientId.Trim() <> "" Then
                sPatNo = sPatientId.Trim()
            Else
                sPatNo = GeneratePatientNo(Nothing, Nothing, "")
            End If


            ' The number is written back into the DTO so that the PT_NO placeholders of both
            ' inserts read it from there.
            _patientDto.PtNo = sPatNo


            ' NVL turns a null PTC_TYPE into 'C'. ExecuteScalar returns only the first column of
            ' the first row, so OPC_PTCODE is selected but never read. If no row matches, the
            ' result is Nothing.
            strSql = " SELECT NVL(PTC_TYPE,'C') PTC_TYPE, OPC_PTCODE  FROM VW_OPPARAM, PATTYPE "
            strSql = strSql & " WHERE VW_OPPARAM.OPC_PTCODE = PATTYPE.PT_CODE AND VW_OPPARAM.MH_CODE=?"
            _command.CommandText = strSql
            ' The session value HoCode fills the single MH_CODE placeholder. This read runs on the
            ' same command and therefore inside the open transaction.
            AddRegistrationParameter(_command, HttpContext.Current.Session("HoCode"))
            _patientList = _command.ExecuteScalar()
            ' Clearing the parameters lets the INSERT start binding at position zero; a leftover
            ' HoCode value would push every column over by one.
            _command.Parameters.Clear()
            _patientDto.Ptc_Type = _patientList

            ' Most values are placeholders. PTD_DATE, PTD_DOB and PTD_RENW are TO_DATE literals,
            ' and PTC_ENT and BARCODE_PRINTED are the fixed literal 'N'. Because each
            ' AddRegistrationParameter call must sit at its placeholder's position, adding or
            ' moving a column means changing the column list, the VALUES text and the call order
            ' together.
            strSql = "INSERT INTO PATIENT "
            strSql = strSql & " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,PTD_RENW,"
            strSql = strSql & " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
            strSql = strSql & " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
            strSql = strSql & " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"
            strSql = strSql & " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
            strSql = strSql & " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
            strSql = strSql & " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
            strSql = strSql & " bg_code,PTC_ENT, PTC_CIVILCARDNO,PTC_MHCODE,SC_CODE,PTC_LOPIN,RPC_SLNO,PTC_PATIENT,PTN_REGFEE,PTN_TOTAL,PTC_MLC,BARCODE_PRINTED,"
            strSql = strSql & " LASTNAME, IS_CODE,PTC_PTTYPE,PTC_INSURANCECOMPANY,PTC_INSURANCE,DO_CODE,PTC_DTCODE,LG_CODE,PTC_REFCLINICPTNO,PTC_CNCODE)"
            strSql = strSql & " VALUES (?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtNo))
            strSql = strSql & "?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtServiceNo))
            ' The .NET pattern with hh and tt gives a 12-hour time with AM or PM, for example
            ' 15:05:09 becomes 03:05:09 PM, which matches the Oracle mask hh12:mi:ss AM.
            strSql = strSql & " to_date('" & _classDbFunctions.GetDateString(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            strSql = strSql & "?,"
            ' PTC_PTNAME is the full name and the middle name, each trimmed and upper-cased and
            ' joined by one space. For example, " ali " and "k" give "ALI K", and an empty middle
            ' name leaves a trailing space, "ALI ". VB Trim turns Nothing into "", so a missing
            ' part does not throw.
            AddRegistrationParameter(_command, Trim(_patientDto.PtFullName).ToUpper & " " & Trim(_patientDto.PtMiddleName).ToUpper)
            strSql = strSql & "?, ?, ?, ?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtFirstName).ToUpper)
            AddRegistrationParameter(_command, Trim(_patientDto.PtMiddleName).ToUpper)
            AddRegistrationParameter(_command, _patientDto.Ptc_Type)
            AddRegistrationParameter(_command, _patientDto.PtGender)
            ' The birth date is sent as a day/month/year literal with no time part.
            strSql = strSql & " TO_DATE('" & New ClassDbFunctions().GetDateString(_patientDto.PtDOB, "dd/MM/yyyy") & "', 'dd/mm/yyyy'),"
            ' DateTime.Today has no time component, so the stored time is always 00:00:00 even
            ' though the mask allows hours.
            strSql = strSql & " TO_DATE('" & _classDbFunctions.GetDateString(System.DateTime.Today, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), " 'Renewal date
            strSql = strSql & "?,?,?,?,"
            AddRegistrationParameter(_command, _patientDto.YearAge)
            AddRegistrationParameter(_command, _patientDto.MonthAge)
            AddRegistrationParameter(_command, _patientDto.DayAge)
            AddRegistrationParameter(_command, _patientDto.SalutationCode)
            strSql = strSql & "?, ?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtAddress1))
            AddRegistrationParameter(_command, Trim(_patientDto.PtAddress3))
            strSql = strSql & "?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtAddress4))
            strSql = strSql & "?, ?, ?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtAddress2))
            AddRegistrationParameter(_command, Trim(_patientDto.PtHomePhone))
            AddRegistrationParameter(_command, _patientDto.PrPhone)
            strSql = strSql & "?, ?,"
            AddRegistrationParameter(_command, _patientDto.PtNationality)
            AddRegistrationParameter(_command, _patientDto.PtNationalityCode)
            strSql = strSql & "?, ?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtEmail))
            AddRegistrationParameter(_command, Trim(_patientDto.PtMobile))
            strSql = strSql & "?, ?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtFax))
            AddRegistrationParameter(_command, Trim(_patientDto.PtRegionCode))
            strSql = strSql & "?, ?,"
            AddRegistrationParameter(_command, Trim(_patientDto.PtReligionCode))
            AddRegistrationParameter(_command, Trim(_patientDto.PtLanguage))
            strSql = strSql & "?, ?, "
            AddRegistrationParameter(_command, _patientDto.OccupationCode)
            AddRegistrationParameter(_command, _patientDto.PrAdd2)
            strSql = strSql & "?, ?, ?,"
            AddRegistrationParameter(_command, _patientDto.Organisation)
            AddRegistrationParameter(_command, _patientDto.PatientType)
            AddRegistrationParameter(_command, _patientDto.MartalStatus)
            strSql = strSql & "?, ?, ?, ?,  "
            AddRegistrationParameter(_command, _patientDto.NextOfKin)
            AddRegistrationParameter(_command, _patientDto.KinRelation)
            AddRegistrationParameter(_command, _patientDto.PrAdd1)
            AddRegistrationParameter(_command, _patientDto.PrAdd3)
            strSql = strSql & "?,?,"
            ' UserCode is read through a conversion to DTO, so the DTO member is the one that
            ' binds.
            AddRegistrationParameter(_command, CType(_patientDto, DTO).UserCode)
            AddRegistrationParameter(_command, _patientDto.Foreigner)
            strSql = strSql & "?,?,"
            AddRegistrationParameter(_command, _patientDto.CountryCode)
            AddRegistrationParameter(_command, _patientDto.VisitSlno)
            ' The literal 'N' fills PTC_ENT, which sits between the bg_code placeholder and the
            ' PTC_CIVILCARDNO placeholder.
            strSql = strSql & "?,'N',?,? ,"
            AddRegistrationParameter(_command, _patientDto.BloodGorupCode)
            AddRegistrationParameter(_command, _patientDto.PtCivilCardNo)
            AddRegistrationParameter(_command, Trim(_patientDto.mhcode))
            strSql = strSql & "?,?,?, "
            AddRegistrationParameter(_command, _patientDto.SchemeCode)
            AddRegistrationParameter(_command, Trim(_patientDto.PtPinCode))
            AddRegistrationParameter(_command, Trim(_patientDto.rpc_slno))
            ' After the four placeholders PTC_PATIENT to PTC_MLC, the literal 'N' fills
            ' BARCODE_PRINTED.
            strSql = strSql & "?,?,?,?,'N',"
            AddRegistrationParameter(_command, _patientDto.Ptc_Patient)
            AddRegistrationParameter(_command, _patientDto.ptnRegFee)
            AddRegistrationParameter(_command, _patientDto.ptnTotal)
            AddRegistrationParameter(_command, Trim(_patientDto.ptmlc))
            strSql = strSql & "?,?,"
            AddRegistrationParameter(_command, _patientDto.PtLastName)
            AddRegistrationParameter(_command, Trim(_patientDto.SourceInfoCode))
            ' These last eight placeholders map to PTC_PTTYPE through PTC_CNCODE, in the order of
            ' the calls below.
            strSql = strSql & "?,?,?,?,?,?,?,?)"
            AddRegistrationParameter(_command, _patientDto.ptType)
            AddRegistrationParameter(_command, Trim(_patientDto.PtcInsuranceCompany))
            AddRegistrationParameter(_command, Trim(_patientDto.PtcInsurance))
            AddRegistrationParameter(_command, _patientDto.DO_CODE)
            AddRegistrationParameter(_command, _patientDto.DistEmiratesCode)
            AddRegistrationParameter(_command, _patientDto.ptc_lgcode)
            AddRegistrationParameter(_command, Trim(_patientDto.RefClinicMRNNo))
            AddRegistrationParameter(_command, _patientDto.ptc_cncode)

            _command.CommandText = strSql
            ' Any database error raised here jumps to Catch, which rolls back and returns False.
            _command.ExecuteNonQuery()
            _command.Parameters.Clear()

            'Passport details saving in CFORM table
            If _patientDto.Foreigner = "Y" And Trim(_patientDto.PassportNo) <> "" Then
                strSql = "INSERT INTO CFORM"
                strSql = strSql & "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                strSql = strSql & "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                strSql = strSql & " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                ' The first three placeholders take the patient number, the nationality and the
                ' passport number, in that order.
                strSql = strSql & " VALUES (?,?,?"
                AddRegistrationParameter(_command, Trim(_patientDto.PtNo))
                AddRegistrationParameter(_command, Trim(_patientDto.FNationality))
                AddRegistrationParameter(_command, Trim(_patientDto.PassportNo))
                strSql = strSql & ",?"
                AddRegistrationParameter(_command, Trim(_patientDto.IssuePlace))
                ' The invariant culture keeps "/" as the separator whatever the server culture is,
                ' so the text always matches the dd/mm/yyyy mask.
                strSql = strSql & ",TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                strSql = strSql & " TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , ?"
                AddRegistrationParameter(_command, Trim(_patientDto.DocNo))
                strSql = strSql & ", ?,"
                AddRegistrationParameter(_command, _patientDto.IssuesDetails)
                strSql = strSql & " TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), "
                strSql = strSql & " TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                ' The remarks are the last placeholder; CFD_EDDATE comes from the database clock
                ' through SYSDATE, not from .NET.
                strSql = strSql & "?,SYSDATE)"
                AddRegistrationParameter(_command, Trim(_patientDto.PassRemarks))
                _command.CommandText = strSql
                ' ExecuteScalar is used only to run the insert; its result is discarded.
                _command.ExecuteScalar()
                _command.Parameters.Clear()
            End If

            ' The commit happens only after the PATIENT insert and the optional CFORM insert have
            ' both succeeded, so either both rows are kept or neither is.
            _Transtorsave.Commit()
            _connection.Close()
            Return sPatNo
        Catch ex As Exception
            ' The Catch does not rethrow. The failure is only logged, and the caller receives
            ' False where it would otherwise get the patient number.
            _Transtorsave.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            ' Both objects are disposed on every path; on success the connection has already been
            ' closed.
            _command.Dispose()
            _connection.Dispose()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Returns a one-row table with a column named cnt that holds the number of PATIENT rows whose
    ''' pt_no equals ptno. COUNT(*) yields 0 when nothing matches, so callers can test cnt against
    ''' zero. Errors are logged and rethrown wrapped in an exception with the message "Failed ".
    ''' </summary>
    Public Function Getpatientnoexistance(ByVal ptno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim _DataTable As New DataTable

        Dim strSql As String = ""

        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _cmd.Connection = _Connection

            strSql = " select nvl ( count ( *) , 0 ) cnt FROM patient where pt_no=? "

            _cmd.CommandText = strSql
            ' The one placeholder is bound to ptno; no transaction is opened because the query
            ' only reads.
            AddRegistrationParameter(_cmd, ptno)

            ' DataTable.Load copies the rows, so the returned table stays usable after the reader
            ' and the connection are disposed.
            Using RdrCategory As OleDbDataReader = _cmd.ExecuteReader
                _DataTable.Load(RdrCategory)
            End Using

            _Connection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _cmd.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one PATIENT row from the DTO and one ACTFEEDETAILS row for each listoldpat entry,
    ''' all in one transaction, and returns True on success. Unlike SaveERPatient, it rethrows on
    ''' failure instead of returning False. Columns the DTO does not supply are written as NULL or
    ''' ''.
    ''' </summary>
    Public Function Saveoldpatient(ByVal oldpatient As OldpatDto) As Boolean

        Dim _AppSettings As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim _classDbFunctions As New ClassDbFunctions
        Dim _Transtorsave As OleDb.OleDbTransaction
        Dim strSql As String = ""

        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            ' This assigns the class-level field sClinicalUser before the transaction starts.
            sClinicalUser = _AppSettings.GetClinicalUser
            _cmd.Connection = _Connection


            'Begin to the Transaction
            _Transtorsave = _Connection.BeginTransaction
            ' The command joins the transaction so that every insert below commits or rolls back
            ' together.
            _cmd.Transaction = _Transtorsave

            ' The identifiers are quoted and upper-case; Oracle matches quoted names exactly, so
            ' the case of each column must stay as written.
            strSql = " INSERT INTO ""PATIENT"" (""PT_NO"", "
            strSql = strSql & "                       ""PTD_DATE"", "
            strSql = strSql & "                       ""PT_CODE"", "
            strSql = strSql & "                       ""PTC_TYPE"", "
            strSql = strSql & "                       ""SA_CODE"", "
            strSql = strSql & "                       ""PTC_PTNAME"", "
            strSql = strSql & "                       ""PTC_LOADD1"", "
            strSql = strSql & "                       ""PTC_LOADD2"", "
            strSql = strSql & "                       ""PTC_LOADD3"", "
            strSql = strSql & "                       ""PTC_LOADD4"", "
            strSql = strSql & "                       ""PTC_LOPIN"", "
            strSql = strSql & "                       ""PTC_LOPHONE"", "
            strSql = strSql & "                       ""RG_CODE"", "
            strSql = strSql & "                       ""PTC_SEX"", "
            strSql = strSql & "                       ""PTD_DOB"", "
            strSql = strSql & "                       ""PTN_YEARAGE"", "
            strSql = strSql & "                       ""PTN_MONTHAGE"", "
            strSql = strSql & "                       ""PTN_DAYAGE"", "
            strSql = strSql & "                       ""RE_CODE"", "
            strSql = strSql & "                       ""PTC_RELATION"", "
            strSql = strSql & "                       ""OC_CODE"", "
            strSql = strSql & "                       ""OR_CODE"", "
            strSql = strSql & "                       ""PTC_PRADD1"", "
            strSql = strSql & "                       ""PTC_PRADD2"", "
            strSql = strSql & "                       ""PTC_PRADD3"", "
            strSql = strSql & "                       ""PTC_PRADD4"", "
            strSql = strSql & "                       ""PTC_PRPIN"", "
            strSql = strSql & "                       ""PTC_PRPHONE"", "
            strSql = strSql & "                       ""PTC_FILETYPE"", "
            strSql = strSql & "                       ""RL_CODE"", "
            strSql = strSql & "                       ""MS_CODE"", "
            strSql = strSql & "                       ""CU_CODE"", "
            strSql = strSql & "                       ""PTD_RENW"", "
            strSql = strSql & "                       ""PTC_EMAIL"", "
            strSql = strSql & "                       ""PTC_MOBILE"", "
            strSql = strSql & "                       ""DO_CODE"", "
            strSql = strSql & "                       ""RK_CODE"", "
            strSql = strSql & "                       ""PTC_ENT"", "
            strSql = strSql & "                       ""PT_GRPNO"", "
            strSql = strSql & "                       ""PTC_LADOCODE"", "
            strSql = strSql & "                       ""VSD_DATE"", "
            strSql = strSql & "                       ""US_CODE"", "
            strSql = strSql & "                       ""PTC_PATIENT"", "
            strSql = strSql & "                       ""CT_CODE"", "
            strSql = strSql & "                       ""PTN_RELAGE"", "
            strSql = strSql & "                       ""PTC_OCCODE"", "
            strSql = strSql & "                       ""PTC_DOCNAME"", "
            strSql = strSql & "                       ""PTC_HOSNAME"", "
            strSql = strSql & "                       ""PTC_HOSADD1"", "
            strSql = strSql & "                       ""PTC_HOSADD2"", "
            strSql = strSql & "                       ""PTC_MHCODE"", "
            strSql = strSql & "                       ""SC_CODE"", "
            strSql = strSql & "                       ""PTC_KIOSKVIEW"") "
            strSql = strSql & "     VALUES (?, "
            AddRegistrationParameter(_cmd, oldpatient.PT_NO)
            ' Unlike SaveERPatient, the registration date comes from the DTO, using the same
            ' 12-hour pattern and mask.
            strSql = strSql & "             to_date('" & _classDbFunctions.GetDateString(oldpatient.PTD_DATE, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PT_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_TYPE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.SA_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_PTNAME)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_LOADD1)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_LOADD2)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_LOADD3)
            ' PTC_LOADD4 is always written as NULL.
            strSql = strSql & "             NULL, "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_LOPIN)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_LOPHONE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.RG_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_SEX)
            ' CDate converts PTD_DOB to a Date; a value that cannot be converted throws
            ' InvalidCastException, which rolls back the whole save.
            strSql = strSql & "            to_date('" & _classDbFunctions.GetDateString(CDate(oldpatient.PTD_DOB), "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTN_YEARAGE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTN_MONTHAGE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTN_DAYAGE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.RE_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_RELATION)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.OC_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.OR_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_PRADD1)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_PRADD2)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_PRADD3)
            ' PTC_PRADD4 is always written as NULL.
            strSql = strSql & "             NULL, "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_PRPIN)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_PRPHONE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_FILETYPE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.RL_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.MS_CODE)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.CU_CODE)
            strSql = strSql & "             to_date('" & _classDbFunctions.GetDateString(CDate(oldpatient.PTD_RENW), "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_EMAIL)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_MOBILE)
            ' These two NULLs fill DO_CODE and RK_CODE, and the three NULLs after PTC_ENT fill
            ' PT_GRPNO, PTC_LADOCODE and VSD_DATE.
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.PTC_ENT)
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.US_CODE)
            ' PTC_PATIENT gets an empty string literal, which Oracle stores as NULL.
            strSql = strSql & "             '', "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.CT_CODE)
            ' These six NULLs fill PTN_RELAGE, PTC_OCCODE, PTC_DOCNAME, PTC_HOSNAME, PTC_HOSADD1
            ' and PTC_HOSADD2.
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             NULL, "
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.mhcode)
            strSql = strSql & "             ?, "
            AddRegistrationParameter(_cmd, oldpatient.SC_CODE)
            strSql = strSql & "             ?) "
            AddRegistrationParameter(_cmd, oldpatient.PTC_KIOSKVIEW)
            _cmd.CommandText = strSql
            _cmd.ExecuteScalar()
            _cmd.Parameters.Clear()

            ' An empty list skips the loop, so only the PATIENT row is committed; a Nothing list
            ' throws and rolls everything back. Each pass rebuilds the statement and clears the
            ' parameters so the next row binds from position zero.
            For insertoldpat = 0 To oldpatient.listoldpat.Count - 1
                strSql = " INSERT INTO ""ACTFEEDETAILS"" (""DO_CODE"", "
                strSql = strSql & "                             ""VSD_DATE"", "
                strSql = strSql & "                             ""ATN_VISITS"", "
                strSql = strSql & "                             ""ATC_ENT"", "
                strSql = strSql & "                             ""VSC_SLNO"", "
                strSql = strSql & "                             ""VSC_MHCODE"", "
                strSql = strSql & "                             ""PT_NO"") "
                strSql = strSql & "     VALUES (?, "
                AddRegistrationParameter(_cmd, oldpatient.listoldpat(insertoldpat).DO_CODE)
                strSql = strSql & "             to_date('" & _classDbFunctions.GetDateString(oldpatient.listoldpat(insertoldpat).VSD_DATE, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
                strSql = strSql & "             ?, "
                AddRegistrationParameter(_cmd, oldpatient.listoldpat(insertoldpat).ATN_VISITS)
                ' ATC_ENT is always the literal 'O'.
                strSql = strSql & "             'O', "
                strSql = strSql & "             ?, "
                AddRegistrationParameter(_cmd, oldpatient.listoldpat(insertoldpat).VSC_SLNO)
                strSql = strSql & "             ?, "
                AddRegistrationParameter(_cmd, oldpatient.listoldpat(insertoldpat).VSC_MHCODE)
                strSql = strSql & "             ?) "
                ' PT_NO comes from each list item rather than from oldpatient.PT_NO, so each row
                ' is stored under whatever number its item carries.
                AddRegistrationParameter(_cmd, oldpatient.listoldpat(insertoldpat).PT_NO)
                _cmd.CommandText = strSql
                _cmd.ExecuteScalar()
                _cmd.Parameters.Clear()
            Next

            ' The commit comes only after the PATIENT row and every ACTFEEDETAILS row have been
            ' inserted.
            _Transtorsave.Commit()
            _Connection.Close()
            Return True

        Catch ex As Exception
            ' If Open or BeginTransaction failed, _Transtorsave is still Nothing, and this check
            ' avoids a second exception inside Catch.
            If _Transtorsave IsNot Nothing Then _Transtorsave.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception of the one thrown to the
            ' caller.
            Throw New Exception("Failed ", ex)
        Finally
            _cmd.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    'Binds a positional value; a missing value is sent as an empty string, which Oracle stores as NULL
    Private Shared Sub AddRegistrationParameter(ByVal command As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            value = ""
        End If
        ' OleDb ignores the parameter name and binds by position, so the order of calls to this
        ' method decides which placeholder each value fills.
        command.Parameters.AddWithValue("?", value)
    End Sub


End Class
