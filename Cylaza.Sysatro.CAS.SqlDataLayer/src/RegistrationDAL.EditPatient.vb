' Saves an edit to a patient, writing the edit log, the new field values and the audit row in one
' database transaction, and offers two lookups that call database functions for advance-booking
' checks. Editpatient locks EDITLOGMAST and takes the next serial from MAX + 1. It writes a
' PATIENT log master row with one detail row per changed field, then rewrites the whole patient
' row. It then either logs and updates the patient's CFORM row or inserts a new one for a
' foreigner, and adds an APPLOG row when anything was logged. CheckAdvanceBook and
' CheckAdvanceBookBlock each open their own connection, bind positional parameters to a single
' function call and return its result as text. Any failure in the three methods is logged through
' AppSettings.SaveTextToFile and rethrown wrapped as "Failed".
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Returns True only after the commit and throws on any failure, so it never returns False.
    ''' pateditdetlist carries the patient field changes, CformList carries the CFORM field changes,
    ''' and _applogDto's fields are copied into APPLOG as given.
    ''' </summary>
    Public Function Editpatient(_patientDto As PatientDto, _patienteditDto As patienteditlog, _applogDto As ApplogDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _dbFunctions As ClassDbFunctions
        Dim SQL As String = ""
        Dim _DbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        ' Left unassigned until BeginTransaction, so the Catch must test it for Nothing when Open
        ' itself fails.
        Dim _OleDbTransaction As OleDbTransaction
        _DbConnection = New OleDbConnection
        ' Used here only to format the two log timestamps.
        _dbFunctions = New ClassDbFunctions
        ' Holds the edit serial as text. It is reused for every detail row of a master row and is
        ' recomputed for the CFORM log.
        Dim CFormeditnum As String

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _dbCommand.Connection = _DbConnection
            ' Every later statement runs in this transaction, so the log rows, patient update,
            ' CFORM change and APPLOG row are committed together or rolled back together.
            _OleDbTransaction = _DbConnection.BeginTransaction()
            _dbCommand.Transaction = _OleDbTransaction
            ' Other sessions that try to lock or change EDITLOGMAST wait until this transaction
            ' ends, so the MAX read below and the inserts that use it are not interleaved with
            ' theirs.
            SQL = " LOCK TABLE EDITLOGMAST IN EXCLUSIVE MODE "
            _dbCommand.CommandText = SQL
            _dbCommand.ExecuteNonQuery()
            ' NVL turns the MAX of an empty table into '0', so the first serial issued is 1.
            SQL = " Select nvl(Max ( EDN_SLNO ),'0') From EDITLOGMAST   "
            _dbCommand.CommandText = SQL
            ' The scalar comes back as an Object, and adding 1 and storing the sum in a String
            ' relies on VB's late conversion. A maximum of 41 gives "42".
            CFormeditnum = _dbCommand.ExecuteScalar() + 1
            ' The master row is written only when there are patient field changes. With an empty
            ' list the loop below adds nothing, so no detail row is left without its master.
            If _patienteditDto.pateditdetlist.Count > 0 Then
                SQL = " INSERT INTO ""EDITLOGMAST"" (""EDN_SLNO"", "
                SQL &= "                           ""EDC_PARENTKEY"", "
                SQL &= "                           ""EDC_PARENTTABLE"", "
                SQL &= "                           ""EDC_USER"", "
                SQL &= "                           ""EDD_DATE"", "
                SQL &= "                           ""EDC_REMARK"") "
                ' The same serial is written into every detail row below, which ties them to this
                ' master row.
                SQL &= "     VALUES ('" & CFormeditnum & "', "
                SQL &= "             '" & Replace(_patientDto.PtNo, "'", "''") & "', "
                SQL &= "             '" & "PATIENT" & "', "
                SQL &= "             '" & _patientDto.UserCode & "', "
                ' The timestamp comes from the web server clock, and the format asks for 24-hour
                ' hours to match the hh24 mask, so 14:05:09 stays 14.
                SQL &= "             TO_DATE('" & _dbFunctions.GetDateString(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                SQL &= "             NULL) "
                _dbCommand.CommandText = SQL
                _dbCommand.ExecuteScalar()
            End If
            ' One detail row per changed field, all under the serial above. Only the old and new
            ' values have their quotes doubled, while the column name and description go in as
            ' given.
            For Each item As patienteditdetllog In _patienteditDto.pateditdetlist
                SQL = " INSERT INTO ""EDITLOGDETL"" (""EDN_SLNO"", "
                SQL &= "                           ""EDC_COLUMN"", "
                SQL &= "                           ""EDC_VALUEOLD"", "
                SQL &= "                           ""EDC_VALUENEW"", "
                SQL &= "                           ""EDC_COLUMNDESC"") "
                SQL &= "     VALUES ('" & CFormeditnum & "', "
                SQL &= "             '" & item.EDC_COLUMN & "', "
                ' A Nothing value makes .Replace throw, which sends control to the Catch and rolls
                ' back everything written so far.
                SQL &= "             '" & item.EDC_VALUEOLD.Replace("'", "''") & "', "
                SQL &= "             '" & item.EDC_VALUENEW.Replace("'", "''") & "', "
                SQL &= "             '" & item.EDC_COLUMNDESC & "') "
                _dbCommand.CommandText = SQL
                _dbCommand.ExecuteScalar()
            Next

            ' Every listed column is rewritten from the DTO, whether or not it appears in the
            ' change list.
            SQL = "Update Patient "
            SQL &= "Set Ptc_Ptname = '" & Trim(_patientDto.PtFirstName).ToUpper.Trim.Replace("'", "''")
            ' Middle and last names are appended with a leading space only when non-blank, so
            ' "john", "" and "smith" give "JOHN SMITH".
            SQL &= IIf(Trim(_patientDto.PtMiddleName) <> "", " " & Trim(_patientDto.PtMiddleName).ToUpper.Trim.Replace("'", "''"), "") & IIf(Trim(_patientDto.PtLastName) <> "", " " & Trim(_patientDto.PtLastName).ToUpper.Trim.Replace("'", "''"), "") & "',"
            SQL &= "Firstname = '" & Trim(_patientDto.PtFirstName).ToUpper.Trim.Replace("'", "''") & "',"
            SQL &= "Middlename = '" & Trim(_patientDto.PtMiddleName).ToUpper.Replace("'", "''") & "',"
            SQL &= "Lastname = '" & Trim(_patientDto.PtLastName).ToUpper.Replace("'", "''") & "',"
            SQL &= "Ptc_Sex = '" & Trim(_patientDto.PtGender) & "',"
            ' The date of birth is sent date-only with the invariant culture, matching the
            ' dd/mm/yyyy mask whatever the server culture, and any time of day is dropped.
            SQL &= "Ptd_Dob = TO_DATE('" & _patientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
            ' The three ages and the other numeric fields below are placed unquoted, so each
            ' value's text becomes the SQL literal, for example Ptn_Yearage = 34.
            SQL &= "Ptn_Yearage = " & _patientDto.YearAge & ","
            SQL &= "Ptn_Monthage = " & _patientDto.MonthAge & ","
            SQL &= "Ptn_Dayage = " & _patientDto.DayAge & ","
            SQL &= "Sa_Code = '" & _patientDto.SalutationCode & "',"
            SQL &= "Ptc_Loadd1 = '" & Trim(_patientDto.PtAddress1.Trim.ToUpper.Replace("'", "''")) & "',"
            SQL &= "Ptc_Loadd2 = '" & _patientDto.PtAddress2.Trim.ToUpper.Replace("'", "''") & "',"
            SQL &= "Ptc_Loadd3 = '" & Trim(_patientDto.PtAddress3.Trim.ToUpper.Replace("'", "''")) & "',"
            SQL &= "Ptc_Loadd4 = '" & Trim(_patientDto.PtAddress4.Trim.ToUpper.Replace("'", "''")) & "',"
            SQL &= "Ptc_Mobile = '" & Trim(_patientDto.PtMobile) & "',"
            SQL &= "Ptc_Email = '" & Trim(_patientDto.PtEmail) & "',"
            SQL &= "Ptc_Fax = '" & Trim(_patientDto.PtFax) & "',"
            SQL &= "Ptc_Language = '" & Trim(_patientDto.PtLanguage) & "',"
            SQL &= "Ptc_Pradd1 = '" & Trim(_patientDto.PrAdd1).Replace("'", "''") & "',"
            SQL &= "Ptc_Pradd2 = '" & Trim(_patientDto.PrAdd2).Replace("'", "''") & "',"
            SQL &= "Ptc_Pradd3 = '" & Trim(_patientDto.PrAdd3).Replace("'", "''") & "',"
            SQL &= "Ptc_Prphone = '" & Trim(_patientDto.PrPhone) & "',"
            SQL &= "Ptc_Relation = '" & Trim(_patientDto.NextOfKin).Replace("'", "''") & "',"
            SQL &= "Ptc_Lophone = '" & Trim(_patientDto.PtHomePhone) & "',"
            SQL &= "Rg_Code = '" & _patientDto.PtRegionCode & "',"
            SQL &= "Rl_Code = '" & _patientDto.PtReligionCode & "',"
            SQL &= "Oc_Code = '" & _patientDto.OccupationCode & "',"
            SQL &= "Or_Code = '" & _patientDto.Organisation & "',"
            SQL &= "Ms_Code = '" & _patientDto.MartalStatus & "',"
            SQL &= "Re_Code='" & _patientDto.KinRelation & "',"
            SQL &= "Is_Code='" & _patientDto.SourceInfoCode & "',"
            SQL &= "Ptc_Bloodgroup = '" & _patientDto.BloodGorupCode & "',"
            ' The same blood group code fills both Ptc_Bloodgroup and BG_CODE.
            SQL &= "BG_CODE = '" & _patientDto.BloodGorupCode & "',"
            SQL &= "Pt_Code = '" & Trim(_patientDto.PatientType) & "',"
            ' The edit date uses the database SYSDATE, while the log rows use the web server
            ' clock, so the two timestamps can differ.
            SQL &= "Ptd_Eddate = " & "Sysdate, "
            SQL &= "Nc_Code = '" & _patientDto.PtNationalityCode & "',"
            SQL &= "Ptc_Nationality = '" & Trim(_patientDto.PtNationality) & "',"
            SQL &= "Sc_Code = '" & _patientDto.SchemeCode & "',"
            SQL &= "Us_Code = '" & Trim(_patientDto.UserCode) & "',"
            SQL &= "Ptc_Pttype = '" & Trim(_patientDto.ptType) & "',"
            SQL &= "Ptc_Civilcardno ='" & _patientDto.PtCivilCardNo & "',"
            SQL &= "Ptc_Servno = '" & _patientDto.PtServiceNo & "',"
            SQL &= "Ptc_Lopin = '" & _patientDto.PtPinCode & "',"
            SQL &= "Ptc_Patientimagepath = '" & _patientDto.PTC_PATIENTIMAGEPATH & "',"
            SQL &= "Ptc_Patientimagename = '" & _patientDto.PTC_PATIENTIMAGENAME & "', "
            SQL &= "Ptc_Mothername = '" & _patientDto.Ptc_MotherName.Replace("'", "''") & "',"
            SQL &= "Ptc_Fathername = '" & _patientDto.Ptc_FatherName.Replace("'", "''") & "',"
            SQL &= "Ptn_Relage = " & _patientDto.ptRelAge & ","
            SQL &= "Ptc_Relsex = '" & _patientDto.ptRelSex & "',"
            SQL &= "Ptc_Cncode = '" & _patientDto.ptc_cncode & "',"
            SQL &= "Vt_Code = '" & _patientDto.vt_code & "',"
            SQL &= "St_Code = '" & _patientDto.st_code & "',"
            SQL &= "Ptn_Annincome = " & _patientDto.ptAnnInCome & ","
            SQL &= "Tk_Code = '" & _patientDto.Tk_Code & "',"
            SQL &= "Ptc_Dtcode = '" & _patientDto.Ptc_Dtcode & "',"
            SQL &= "Ptc_Pradd4 = '" & _patientDto.Ptc_PrAdd4.Replace("'", "''") & "',"
            SQL &= "Ptc_Pradd5 = '" & _patientDto.Ptc_PrAdd5.Replace("'", "''") & "',"
            SQL &= "Ptc_Prrgcode = '" & _patientDto.Ptc_Prrgcode & "',"
            SQL &= "Ptc_Prpin = '" & _patientDto.Ptc_Prpin & "',"
            SQL &= "Ptc_Prtkcode = '" & _patientDto.Ptc_Prtkcode & "',"
            SQL &= "Ptc_Prdtcode = '" & _patientDto.Ptc_Prdtcode & "',"
            SQL &= "Ptc_Prstcode = '" & _patientDto.Ptc_Prstcode & "',"
            SQL &= "Ptc_Kincontactno = '" & _patientDto.Ptc_Kincontactno & "',"
            SQL &= "Ptc_Guardian = '" & Replace(_patientDto.Ptc_Guardian, "'", "''") & "',"
            SQL &= "Ptc_Guard_Recode = '" & _patientDto.Ptc_Guard_Recode & "',"
            SQL &= "Ptc_Spouse = '" & Replace(_patientDto.Ptc_Spouse, "'", "''") & "',"
            SQL &= "Ptc_Retired = '" & _patientDto.Ptc_Retired & "',"
            SQL &= "Ptc_Empid = '" & _patientDto.Ptc_Empid & "',"
            SQL &= "Srm_Ed_Vc_Relation = '" & _patientDto.Srm_Ed_Vc_Relation & "',"
            SQL &= "Ptc_Desig = '" & _patientDto.Ptc_Desig & "',"
            SQL &= "Ptc_Offphone = '" & _patientDto.Ptc_Offphone & "',"
            SQL &= "Ptc_Spouseoccode = '" & _patientDto.Ptc_Spouseoccode & "',"
            SQL &= "Ptc_Spousebgcode = '" & _patientDto.Ptc_Spousebgcode & "',"
            SQL &= "Ptc_Rhstatus = '" & _patientDto.Ptc_Rhstatus & "',"
            SQL &= "Ptc_Spouserhstatus = '" & _patientDto.Ptc_Spouserhstatus & "',"
            SQL &= "Ptn_Marriageage = " & _patientDto.Ptn_Marriageage & ","
            SQL &= "Ptn_Spousemarriageage = " & _patientDto.Ptn_Spousemarriageage & ","
            SQL &= "Ptc_Qualification = '" & _patientDto.Ptc_Qualification.Replace("'", "''") & "',"
            SQL &= "Ptc_Spousequalifiation = '" & _patientDto.Ptc_Spousequalifiation.Replace("'", "''") & "',"
            SQL &= "Ptc_Custapprovalno = '" & _patientDto.Ptc_Custapprovalno & "',"
            ' A 12-hour clock with an invariant AM/PM designator matches the mask's AM token,
            ' which accepts either value, so 14:30 goes in as "02:30:00 PM".
            SQL &= "Ptd_Custapprovaldt = to_date('" & _patientDto.Ptd_Custapprovaldt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
            SQL &= "Ptc_Offempid = '" & _patientDto.Ptc_Offempid & "',"
            ' The last SET column has no trailing comma before the WHERE clause.
            SQL &= "ptc_foreigner = '" & _patientDto.Foreigner & "'"
            ' Here PtNo is trimmed, whereas the log master rows store it untrimmed.
            SQL &= " Where Pt_No = '" & Trim(_patientDto.PtNo).Replace("'", "''") & "'"
            _dbCommand.CommandText = SQL
            _dbCommand.ExecuteScalar()
            ' With CFORM changes, the CFORM row is logged and updated. Otherwise a foreigner gets
            ' a new CFORM row, and if neither holds CFORM is left alone.
            If _patienteditDto.CformList.Count > 0 Then
                SQL = " Select nvl(Max ( EDN_SLNO ),'0') From EDITLOGMAST   "
                _dbCommand.CommandText = SQL
                ' MAX is read again inside the same lock. If the PATIENT log took 42, the CFORM
                ' log gets 43. If no PATIENT log was written, both reads give the same value.
                CFormeditnum = _dbCommand.ExecuteScalar() + 1
                SQL = " INSERT INTO ""EDITLOGMAST"" (""EDN_SLNO"", "
                SQL &= "                           ""EDC_PARENTKEY"", "
                SQL &= "                           ""EDC_PARENTTABLE"", "
                SQL &= "                           ""EDC_USER"", "
                SQL &= "                           ""EDD_DATE"", "
                SQL &= "                           ""EDC_REMARK"") "
                SQL &= "     VALUES ('" & CFormeditnum & "', "
                SQL &= "             '" & Replace(_patientDto.PtNo, "'", "''") & "', "
                ' The "CFORM" parent table separates these log rows from the "PATIENT" rows that
                ' have the same patient key.
                SQL &= "             '" & "CFORM" & "', "
                SQL &= "             '" & _patientDto.UserCode & "', "
                SQL &= "             TO_DATE('" & _dbFunctions.GetDateString(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                SQL &= "             NULL) "
                _dbCommand.CommandText = SQL
                _dbCommand.ExecuteScalar()
                For Each item As patienteditdetllog In _patienteditDto.CformList
                    SQL = " INSERT INTO ""EDITLOGDETL"" (""EDN_SLNO"", "
                    SQL &= "                           ""EDC_COLUMN"", "
                    SQL &= "                           ""EDC_VALUEOLD"", "
                    SQL &= "                           ""EDC_VALUENEW"", "
                    SQL &= "                           ""EDC_COLUMNDESC"") "
                    SQL &= "     VALUES ('" & CFormeditnum & "', "
                    SQL &= "             '" & item.EDC_COLUMN & "', "
                    SQL &= "             '" & item.EDC_VALUEOLD.Replace("'", "''") & "', "
                    SQL &= "             '" & item.EDC_VALUENEW.Replace("'", "''") & "', "
                    SQL &= "             '" & item.EDC_COLUMNDESC & "') "
                    _dbCommand.CommandText = SQL
                    _dbCommand.ExecuteScalar()
                Next

                ' The row is matched by trimmed pt_no, and an UPDATE that matches no row changes
                ' nothing without raising an error.
                SQL = "UPDATE CFORM "
                SQL &= " SET CFC_NATIONALTY = '" & Trim(_patientDto.FNationality) & "', CFC_PASSPORTNO = '" & Trim(_patientDto.PassportNo.Replace("'", "''"))
                SQL &= "',CFC_ISSUEPLACE = '" & Trim(_patientDto.IssuePlace.Replace("'", "''")) & "',"
                ' All four CFORM dates are sent date-only in invariant dd/MM/yyyy form, matching
                ' their masks.
                SQL &= " CFD_ISSUEDDATE = TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                SQL &= " CFD_PASSPORTEXPIRY = TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                SQL &= " CFD_DOCDATE = TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                SQL &= " CFD_DOCEXPIRY = TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                SQL &= " CFC_DOCISSUE = '" & Trim(_patientDto.IssuesDetails.Replace("'", "''")) & "',CFC_REMARKS = '" & Trim(_patientDto.PassRemarks.Replace("'", "''")) & "', CFC_DOCNO ='" & Trim(_patientDto.DocNo.Replace("'", "''")) & "', "
                SQL &= " CFD_EDDATE= SYSDATE "
                SQL &= " where pt_no='" & Trim(_patientDto.PtNo).Replace("'", "''") & "'"
                _dbCommand.CommandText = SQL
                _dbCommand.ExecuteScalar()
            ElseIf _patientDto.Foreigner = "Y" Then
                SQL = "INSERT INTO CFORM"
                SQL &= "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                SQL &= "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                SQL &= " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                SQL &= " VALUES ('" & Trim(_patientDto.PtNo).Replace("'", "''") & "','" & Trim(_patientDto.FNationality) & "','" & Trim(_patientDto.PassportNo.Replace("'", "''"))
                SQL &= "','" & Trim(_patientDto.IssuePlace.Replace("'", "''")) & "',TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                ' The document-issue details are trimmed in the update above but not in this
                ' insert.
                SQL &= " TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , '" & Trim(_patientDto.DocNo.Replace("'", "''")) & "', '" & _patientDto.IssuesDetails.Replace("'", "''") & "',"
                SQL &= " TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), "
                SQL &= " TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                SQL &= "'" & Trim(_patientDto.PassRemarks.Replace("'", "''")) & "',SYSDATE)"
                _dbCommand.CommandText = SQL
                _dbCommand.ExecuteScalar()
            End If
            ' The APPLOG row depends only on the two change lists, so a CFORM insert for a
            ' foreigner with no logged changes adds no APPLOG row.
            If _patienteditDto.pateditdetlist.Count > 0 Or _patienteditDto.CformList.Count > 0 Then
                ' Inserting row in applog table
                With _applogDto
                    SQL = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    SQL &= "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE  "
                    ' APD_DATE takes the database SYSDATE, while APD_DOCDATE comes from the DTO.
                    SQL &= ", apc_mhcode, APC_MACHINE , APC_OSUSER , APC_MODULEFROM  ) VALUES ( '" & .APC_MODULE & "' , SYSDATE ,  "
                    ' Only the before, after and reason texts have their quotes doubled, and the
                    ' other APPLOG values go in as given.
                    SQL &= "'" & .APC_DOCNO & "' ,to_date('" & .APD_DOCDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), '" & .APC_TYPE & "' , '" & Replace(.APC_BEFORE, "'", "''") & "' , '" & .APC_ACTION & "' , '" & Replace(.APC_AFTER, "'", "''") & "' ,  "
                    SQL &= "'" & .PT_NO & "' , '" & .US_CODE & "' , '" & Replace(.APC_REASON, "'", "''") & "' , '" & .CREATED_US_CODE & "' , '" & .apc_mhcode & "','" & .APC_MACHINE & "','" & .APC_OSUSER & "','" & .APC_MODULEFROM & "')  "
                    _dbCommand.CommandText = SQL
                    _dbCommand.ExecuteNonQuery()
                End With
            End If
            ' The commit releases the EDITLOGMAST lock. Disposing the already closed connection in
            ' Finally is allowed.
            _OleDbTransaction.Commit()
            _DbConnection.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes the log rows, the patient and CFORM changes and the audit row,
            ' and releases the table lock.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            ' Building the log text reads HttpContext.Current.Request.RawUrl, so this handler
            ' needs a current HTTP request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see the message "Failed " with the original exception as InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs after Return True as well as after the rethrow.
            _dbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, the scalar from the database function CHK_ADVANCEBOOKING for a visit date,
    ''' patient number and hospital code.
    ''' </summary>
    Public Function CheckAdvanceBook(visitdate As DateTime, ptno As String, mhcode As String) As String
        Dim _AppSettings As New AppSettings
        Dim SQL As String = ""
        Dim _DbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim results As String = "0"
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _dbCommand.Connection = _DbConnection
            ' The three placeholders are bound by position, so the parameters must be added in the
            ' function's argument order. Selecting from dual yields exactly one row.
            SQL = "Select CHK_ADVANCEBOOKING(to_date(?,'dd/mm/yyyy'),?,?) from dual "
            ' The visit date goes as invariant dd/MM/yyyy text for to_date to parse, and its time
            ' of day is dropped.
            _dbCommand.Parameters.AddWithValue("?", visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            ' A Nothing ptno is sent as SQL NULL, while an empty string is sent as given. CObj
            ' gives both operands of If the type Object.
            _dbCommand.Parameters.AddWithValue("?", If(ptno, CObj(DBNull.Value)))
            _dbCommand.Parameters.AddWithValue("?", If(mhcode, CObj(DBNull.Value)))
            ' Setting the text after adding the parameters works because binding happens at
            ' execution.
            _dbCommand.CommandText = SQL
            ' The scalar Object is converted implicitly to String on assignment.
            results = _dbCommand.ExecuteScalar()
            Return results
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _dbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Like CheckAdvanceBook, but calls chk_advanceblock with five arguments: visit date, ptno,
    ''' type, docode and mhcode.
    ''' </summary>
    Public Function CheckAdvanceBookBlock(visitdate As DateTime, ptno As String, type As String, docode As String, mhcode As String) As String
        Dim _AppSettings As New AppSettings
        Dim SQL As String = ""
        Dim _DbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim results As String = "0"
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _dbCommand.Connection = _DbConnection
            ' Five positional placeholders, filled in the order the parameters are added below.
            SQL = "Select chk_advanceblock(to_date(?,'dd/mm/yyyy'),?,?,?,?) from dual "
            _dbCommand.Parameters.AddWithValue("?", visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            _dbCommand.Parameters.AddWithValue("?", If(ptno, CObj(DBNull.Value)))
            ' Each of type, docode and mhcode becomes SQL NULL when it is Nothing.
            _dbCommand.Parameters.AddWithValue("?", If(type, CObj(DBNull.Value)))
            _dbCommand.Parameters.AddWithValue("?", If(docode, CObj(DBNull.Value)))
            _dbCommand.Parameters.AddWithValue("?", If(mhcode, CObj(DBNull.Value)))
            _dbCommand.CommandText = SQL
            results = _dbCommand.ExecuteScalar()
            Return results
        Catch ex As Exception
            ' Like Editpatient's handler, this logs the error with the request URL and rethrows it
            ' wrapped as "Failed ".
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' No transaction is opened here because the method only reads. Disposal runs on
            ' success and on failure.
            _dbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
End Class
