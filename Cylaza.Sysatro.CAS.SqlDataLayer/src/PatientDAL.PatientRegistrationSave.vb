' Saves a patient's registration and foreign-document data, and answers two lookups: active
' patient types and whether a patient has a current visit or access window. Each method opens its
' own OLE DB connection from AppSettings.GetConnectionString and disposes it in Finally. The two
' save methods each run one statement inside a transaction. They choose update or insert by
' whether the patient is already known, and on failure they roll back, log through SaveTextToFile
' and rethrow. All SQL uses positional ? placeholders, so parameters must be added in exactly the
' order their placeholders appear in the text.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PatientDAL

    ''' <summary>
    ''' Writes one PATIENT row in a single transaction. It returns True only after commit. Every
    ''' failure rolls back and throws a wrapped exception, so this method never returns False.
    ''' </summary>
    Public Function SavePatientRegistration(ByVal _PatientDto As PatientDto) As Boolean
        Dim objCommon As New AppSettings()
        Dim objCmd As OleDbCommand
        Dim objTx As System.Data.OleDb.OleDbTransaction = Nothing
        Dim objConn As New System.Data.OleDb.OleDbConnection

        objCmd = New OleDbCommand
        Dim strQuery As String
        strQuery = ""

        Try
            objConn.ConnectionString = objCommon.GetConnectionString()
            objConn.Open()
            ' The shared sClinicalUser field is refreshed from settings on every call, before the
            ' transaction begins.
            sClinicalUser = objCommon.GetClinicalUser()
            objCmd.Connection = objConn
            ' The command must be given the transaction explicitly; OLE DB refuses to run a
            ' command on a connection with a pending local transaction unless its Transaction
            ' property is set.
            objTx = objConn.BeginTransaction
            objCmd.Transaction = objTx

            ' A non-empty PtNo means the row already exists and is updated by pt_no. An empty or
            ' Nothing PtNo takes the insert branch, because VB compares Nothing as equal to "".
            If _PatientDto.PtNo <> "" Then
                strQuery = "UPDATE PATIENT"
                ' Each AddWithValue below is matched to a ? purely by position, so a new SET
                ' column needs its parameter added at the same point in this sequence.
                strQuery = strQuery & " SET PTC_SERVNO= ?, PTC_PTNAME = ?, FIRSTNAME = ?, MIDDLENAME = ? , PTC_MOBILE = ?, "
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtServiceNo))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtFullName))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtFirstName))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtMiddleName))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtMobile))
                ' The date of birth is sent as invariant dd/MM/yyyy text and parsed by TO_DATE
                ' with the matching mask, so neither client culture nor the session date format
                ' affects it. For example, day 9 of month 2 is sent as 09/02 followed by the
                ' four-digit year.
                strQuery = strQuery & " ptc_sex = ?, PTD_DOB = TO_DATE(?, 'dd/mm/yyyy'), PTN_YEARAGE = ?, PTN_MONTHAGE = ?, PTN_DAYAGE = ?, "
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtGender))
                objCmd.Parameters.AddWithValue("?", _PatientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                objCmd.Parameters.AddWithValue("?", _PatientDto.YearAge)
                objCmd.Parameters.AddWithValue("?", _PatientDto.MonthAge)
                objCmd.Parameters.AddWithValue("?", _PatientDto.DayAge)
                ' In this branch ptc_loadd2 is filled from PtCity and ptc_prphone from
                ' PtWorkPhone. The insert branch fills those two columns from PtAddress2 and
                ' PtPhone.
                strQuery = strQuery & "SA_CODE= ?, ptc_loadd2 = ?,"
                ' If(x, "") binds an empty string instead of Nothing. VB's Trim also returns ""
                ' for Nothing, so every string parameter in this method carries a value.
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.SalutationCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtCity, ""))
                strQuery = strQuery & "ptc_email= ?, ptc_fax = ?, ptc_language = ?,"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtEmail))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtFax))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtLanguage))
                strQuery = strQuery & "ptc_pradd2= ?, ptc_pradd1 = ?, ptc_pradd3 = ?,"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PrAdd2))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PrAdd1))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PrAdd3))
                strQuery = strQuery & "ptc_prphone= ?, PTC_FOREIGNER = ?, ptc_relation = ?,"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtWorkPhone))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.Foreigner))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.NextOfKin))
                strQuery = strQuery & "ptc_lophone= ?, rg_code = ?, rl_code = ?,"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtHomePhone))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtRegionCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtReligionCode, ""))
                strQuery = strQuery & "oc_code= ?, or_code = ?, ms_code = ?,"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.OccupationCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.Organisation, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.MartalStatus, ""))
                strQuery = strQuery & "re_code= ?,"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.KinRelation, ""))
                strQuery = strQuery & "IS_CODE= ?,PTC_BLOODGROUP = ?,"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.SourceInfoCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.BloodGorupCode, ""))
                ' PTD_EDDATE takes the database clock through SYSDATE; it is not a placeholder, so
                ' it has no parameter.
                strQuery = strQuery & " pt_code = ?, ptc_loadd1 = ?, ptc_loadd3 = ?, ptc_loadd4 = ?, PTD_EDDATE = SYSDATE "
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PatientType))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress1))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress3))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress4))
                strQuery = strQuery & ", NC_CODE = ?, PTC_NATIONALITY = ? "
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtNationalityCode, ""))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtNationality))
                ' The key placeholder comes last in the text, so the PtNo parameter must stay the
                ' final one added. If no row matches, zero rows change, no error is raised, and
                ' the method still commits and returns True.
                strQuery = strQuery & " WHERE pt_no = ?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtNo))
            Else
                strQuery = "INSERT INTO PATIENT "
                ' The column list fixes the order of the VALUES placeholders below; the two must
                ' be kept aligned one to one.
                strQuery = strQuery & " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,"
                strQuery = strQuery & " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
                strQuery = strQuery & " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
                strQuery = strQuery & " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"
                strQuery = strQuery & " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
                strQuery = strQuery & " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
                strQuery = strQuery & " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
                strQuery = strQuery & " bg_code,PTC_ENT, PTC_CIVILCARDNO)"
                strQuery = strQuery & " VALUES (?,?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtNo))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtServiceNo))
                strQuery = strQuery & ",TO_DATE(?"
                objCmd.Parameters.AddWithValue("?", _PatientDto.PtDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                ' PTC_TYPE receives the literal 'O' in the SQL text, so it consumes no parameter
                ' between middle name and sex.
                strQuery = strQuery & ", 'dd/mm/yyyy') , ?,  ?, ?, 'O', ?,"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtFullName))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtFirstName))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtMiddleName))
                ' Sex binds the raw PtGender value here, whereas the update branch trims it.
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtGender, ""))

                ' The TO_DATE placeholder takes the date of birth; the four following placeholders
                ' take year age, month age, day age and salutation code, in that order.
                strQuery = strQuery & " TO_DATE(?, 'dd/mm/yyyy'),?,?,?,?"
                objCmd.Parameters.AddWithValue("?", _PatientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                objCmd.Parameters.AddWithValue("?", _PatientDto.YearAge)
                objCmd.Parameters.AddWithValue("?", _PatientDto.MonthAge)
                objCmd.Parameters.AddWithValue("?", _PatientDto.DayAge)
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.SalutationCode, ""))
                strQuery = strQuery & ",?, ?, ?, ?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress1))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress3))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtAddress4))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtAddress2, ""))
                strQuery = strQuery & ",?, ?, ?, ?, "
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtHomePhone))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtPhone))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtNationality, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtNationalityCode, ""))
                strQuery = strQuery & "?, ?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtEmail))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtMobile))
                strQuery = strQuery & ",?, ?, "
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtFax))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtRegionCode))
                strQuery = strQuery & "?, ?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtReligionCode))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtLanguage))
                strQuery = strQuery & ",?, ?, "
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.OccupationCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PrAdd2, ""))
                strQuery = strQuery & "?, ?, ?"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.Organisation, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PatientType, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.MartalStatus, ""))
                strQuery = strQuery & ",?, ?, ?, ?  "
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.NextOfKin, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.KinRelation, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PrAdd1, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PrAdd3, ""))
                strQuery = strQuery & ",?,?,"
                ' UserCode is read through the DTO base type, so this value comes from that type's
                ' member.
                objCmd.Parameters.AddWithValue("?", If(CType(_PatientDto, DTO).UserCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.Foreigner, ""))
                strQuery = strQuery & "?,?"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.CountryCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.VisitSlno, ""))
                ' PTC_ENT is fixed to the literal 'N' between the blood group and civil card
                ' placeholders, and CivilCardNo is the last parameter.
                strQuery = strQuery & ",?,'N',? )"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.BloodGorup, ""))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.CivilCardNo))
            End If

            objCmd.CommandText = strQuery
            ' Exactly one statement runs. Commit follows only if it does not throw, so a
            ' constraint violation leaves nothing written.
            objCmd.ExecuteNonQuery()

            objTx.Commit()
            objConn.Close()
            Return True

        Catch ex As Exception
            ' The transaction is null if the failure happened while reading settings or opening
            ' the connection, before BeginTransaction ran; only a started transaction is rolled
            ' back.
            If objTx IsNot Nothing Then objTx.Rollback()
            ' The log entry combines class name, method name, exception message and the current
            ' request's raw URL, so it reads the web request context.
            objCommon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException; callers see one fixed message
            ' regardless of the cause.
            Throw New Exception("Failed to Save Patient SavePatientRegistration", ex)
        Finally
            ' Finally runs after both the successful Return and the rethrow, so the command and
            ' connection are released on every path.
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Upserts the patient's CFORM row, which holds nationality, passport and document details. A
    ''' lookup by PT_NO decides between update and insert, and that check and the write share one
    ''' transaction.
    ''' </summary>
    Public Function SaveForeigner(ByVal _PatientDto As PatientDto) As Boolean
        Dim objCommon As New AppSettings()
        Dim objCmd As OleDbCommand
        Dim objTx As System.Data.OleDb.OleDbTransaction = Nothing
        Dim objConn As New System.Data.OleDb.OleDbConnection

        objCmd = New OleDbCommand
        Dim strQuery As String = ""
        Dim ptno As String = ""

        Try
            objConn.ConnectionString = objCommon.GetConnectionString()
            objConn.Open()
            sClinicalUser = objCommon.GetClinicalUser()
            objCmd.Connection = objConn
            objTx = objConn.BeginTransaction
            objCmd.Transaction = objTx

            strQuery = "Select PT_NO FROM CFORM WHERE PT_NO=?"
            objCmd.CommandText = strQuery
            objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtNo, ""))

            ' When no CFORM row exists, ExecuteScalar returns Nothing. VB compares Nothing as
            ' equal to "", so the insert branch is taken.
            ptno = objCmd.ExecuteScalar()
            ' The lookup parameter is cleared so it is not counted as the first positional
            ' parameter of the write statement.
            objCmd.Parameters.Clear()

            If (ptno <> "") Then
                strQuery = "UPDATE CFORM "
                strQuery = strQuery + " SET CFC_NATIONALTY = ?, CFC_PASSPORTNO = ?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.FNationality))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PassportNo))
                strQuery = strQuery + ",CFC_ISSUEPLACE = ?,"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.IssuePlace))
                ' All four dates use the same pairing of an invariant dd/MM/yyyy string with a
                ' TO_DATE 'dd/mm/yyyy' mask, so they parse the same way whatever the locale.
                strQuery = strQuery + " CFD_ISSUEDDATE = TO_DATE(?,'dd/mm/yyyy') ,"
                objCmd.Parameters.AddWithValue("?", _PatientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strQuery = strQuery + " CFD_PASSPORTEXPIRY = TO_DATE(?,'dd/mm/yyyy'),"
                objCmd.Parameters.AddWithValue("?", _PatientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strQuery = strQuery + " CFD_DOCDATE = TO_DATE(?,'dd/mm/yyyy'),"
                objCmd.Parameters.AddWithValue("?", _PatientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strQuery = strQuery + " CFD_DOCEXPIRY = TO_DATE(?,'dd/mm/yyyy'),"
                objCmd.Parameters.AddWithValue("?", _PatientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                ' Here the SET order is document issue, remarks, then document number. The insert
                ' lists document number before document issue, so each branch's parameter order
                ' follows its own text.
                strQuery = strQuery + " CFC_DOCISSUE = ?,CFC_REMARKS = ?, CFC_DOCNO =?, "
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.IssuesDetails))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PassRemarks))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.DocNo))
                ' CFD_EDDATE is stamped from SYSDATE in both branches and takes no parameter.
                strQuery = strQuery + " CFD_EDDATE= SYSDATE "
                strQuery = strQuery & " WHERE PT_NO = ?"
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.PtNo, ""))
            Else
                strQuery = "INSERT INTO CFORM"
                strQuery = strQuery + "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                strQuery = strQuery + "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                strQuery = strQuery + " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                ' VALUES order follows the column list: PT_NO, nationality, passport, issue place,
                ' issue date, passport expiry, document number, document issue, document date,
                ' document expiry, remarks. The final SYSDATE needs no parameter.
                strQuery = strQuery + " VALUES (?,?,?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PtNo))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.FNationality))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PassportNo))
                strQuery = strQuery + ",?"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.IssuePlace))
                strQuery = strQuery + ",TO_DATE(?, 'dd/mm/yyyy'),"
                objCmd.Parameters.AddWithValue("?", _PatientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strQuery = strQuery + " TO_DATE(?,'dd/mm/yyyy') , ?, ?,"
                objCmd.Parameters.AddWithValue("?", _PatientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.DocNo))
                objCmd.Parameters.AddWithValue("?", If(_PatientDto.IssuesDetails, ""))
                strQuery = strQuery + " TO_DATE(?,'dd/mm/yyyy'), "
                objCmd.Parameters.AddWithValue("?", _PatientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strQuery = strQuery + " TO_DATE(?,'dd/mm/yyyy') ,"
                objCmd.Parameters.AddWithValue("?", _PatientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                strQuery = strQuery & "?,SYSDATE)"
                objCmd.Parameters.AddWithValue("?", Trim(_PatientDto.PassRemarks))
            End If

            objCmd.CommandText = strQuery
            objCmd.ExecuteNonQuery()

            objTx.Commit()
            objConn.Close()
            Return True

        Catch ex As Exception
            If objTx IsNot Nothing Then objTx.Rollback()
            objCommon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The thrown message is the same text used by SavePatientRegistration.
            Throw New Exception("Failed to Save Patient SavePatientRegistration", ex)
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active rows of PATTYPE as a DataTable, optionally narrowed by a description
    ''' substring and an exact type code. Blank arguments add no extra condition.
    ''' </summary>
    Public Function GetPatientType(Optional ByVal sFilterConditions As String = "", Optional ByVal sTypeCode As String = "") As DataTable
        Dim objCommon As New AppSettings()
        Dim dtResult As New DataTable
        Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim strQuery As String = ""
        Try
            objOleDbConnection.ConnectionString = objCommon.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strQuery = " SELECT PT_CODE, PTC_DESC,PTC_TYPE FROM PATTYPE "
            ' NVL makes a null status count as 'N', so only rows explicitly marked 'Y' are
            ' returned. The description test concatenates wildcards around the bound value, making
            ' it a substring match on the untrimmed filter.
            strQuery = strQuery & " WHERE NVL(PTC_STATUS,'N')='Y' AND  PTC_DESC LIKE '%' || ? || '%'"
            objOleDbCommand.Parameters.AddWithValue("?", If(sFilterConditions, ""))

            ' A non-blank filter appends the same substring condition again with the same
            ' untrimmed value, which leaves the result set as the first condition alone gives it.
            ' Spaces stay part of the pattern: the filter " ab" matches only descriptions that
            ' contain a space before ab.
            If sFilterConditions.Trim.Length > 0 Then
                strQuery = strQuery & " AND  PTC_DESC LIKE '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", sFilterConditions)
            End If

            ' The type code is trimmed and compared for exact equality.
            If sTypeCode.Trim.Length > 0 Then
                strQuery = strQuery & " AND  PT_CODE = ?"
                objOleDbCommand.Parameters.AddWithValue("?", sTypeCode.Trim)
            End If

            objOleDbCommand.CommandText = strQuery
            ' DataTable.Load reads every row. The Using block closes the reader before the
            ' connection is closed.
            Using DReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dtResult.Load(DReader)
            End Using
            objOleDbConnection.Close()

            Return dtResult
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure returns Nothing rather than an empty table, so callers can tell an error
            ' from "no matching types".
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any of four checks passes, in this order: a visit dated today, an
    ''' undischarged admission, an open cross-visit on an admission, then an approved and unexpired
    ''' EMR requisition. Later queries run only when earlier counts are zero.
    ''' </summary>
    Public Function Check_PatientVisit(ByVal ptno As String) As Boolean
        Dim objCommon As New AppSettings()
        Dim dtResult As New DataTable
        Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim strQuery As String = ""
        Dim i As Integer = 0
        Dim vType, vDefine, vCount, vDuration As String
        Dim vDate As String
        Dim nowDate, dDate As DateTime
        Dim sDay As Double
        ' The current time is taken once, from the web server's clock. The earlier queries compare
        ' against the database's SYSDATE instead.
        nowDate = DateTime.Now
        Try
            objOleDbConnection.ConnectionString = objCommon.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' trunc(sysdate) is today at midnight, so only visit rows whose vsd_date carries no
            ' time part equal it. COUNT(*) already yields 0 when nothing matches.
            strQuery = "Select nvl(count(*),0) from visitdetl where pt_no=? and vsd_date=trunc(sysdate)"
            objOleDbCommand.CommandText = strQuery
            objOleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            i = objOleDbCommand.ExecuteScalar()
            If i = 0 Then
                ' An admission counts as open while its discharge column ipd_disc is null.
                strQuery = "Select nvl(count(*),0) from Ipadmiss where pt_no=? and ipd_disc is null"
                objOleDbCommand.CommandText = strQuery
                objOleDbCommand.Parameters.Clear()
                objOleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                i = objOleDbCommand.ExecuteScalar()
                If i = 0 Then
                    ' A null cross-visit status is treated as 'P', so only 'C' is excluded. A null
                    ' closed date is treated as now, so open-ended cross-visits pass, as do those
                    ' closing today or later.
                    strQuery = "Select nvl(count(*),0) from PATCROSSVISIT,IPADMISS where PATCROSSVISIT.ip_no=IPADMISS.ip_no and pt_no=? "
                    strQuery = strQuery & "and nvl(PATCROSSVISIT.CV_STATUS,'P')!='C' AND NVL (CVD_CLOSEDDATE, SYSDATE) >= trunc(sysdate)"
                    objOleDbCommand.CommandText = strQuery
                    objOleDbCommand.Parameters.Clear()
                    objOleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                    i = objOleDbCommand.ExecuteScalar()
                    If i = 0 Then
                        ' Rows are ordered by ern_slno descending, and only the first row is read,
                        ' so just the highest-numbered requisition decides the result.
                        strQuery = "Select ERC_REQBY,ERC_APPROVE,ERN_DurationType,ERN_Duration,ERC_APPROVEDATE from EMRREQUISITION where pt_no=?  order by ern_slno desc"
                        objOleDbCommand.CommandText = strQuery
                        objOleDbCommand.Parameters.Clear()
                        objOleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                        Using DReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                            ' Read moves to the first row. If there is none, HasRows is False and
                            ' the method returns False.
                            DReader.Read()
                            If DReader.HasRows = True Then
                                vType = DReader.GetValue(0).Trim
                                vDefine = DReader.GetValue(1)
                                vCount = DReader.GetValue(2)
                                vDuration = DReader.GetValue(3)
                                dDate = DReader.GetValue(4)
                            Else
                                Return False
                            End If
                        End Using
                        ' Only an approval flag of exactly 'Y' can grant access; 'N' or any other
                        ' value returns False.
                        If vDefine = "N" Then
                            Return False
                        ElseIf vDefine = "Y" Then

                            ' The duration is converted to days according to its type: M means
                            ' minutes, H means hours, and anything else is already days. For
                            ' example, 90 with type M gives 90/1440 = 0.0625 days, and 36 with
                            ' type H gives 1.5 days.
                            If vCount = "M" Then
                                sDay = CDbl(vDuration) / 1440
                            ElseIf vCount = "H" Then
                                sDay = CDbl(vDuration) / 24
                            Else
                                sDay = CDbl(vDuration)
                            End If
                            ' The window ends at the approval date plus that many days. An
                            ' approval at 10:00 with 90 minutes yields 11:30, and True is returned
                            ' only while the current time is still before it.
                            vDate = dDate.AddDays(sDay)
                            If nowDate < CDate(vDate) Then
                                Return True
                            Else
                                Return False
                            End If

                        Else
                            Return False
                        End If
                    Else
                        ' An open cross-visit alone is enough; the requisition table is not
                        ' consulted.
                        Return True
                    End If
                Else
                    ' An undischarged admission returns True without checking cross-visits or
                    ' requisitions.
                    Return True
                End If
            Else
                ' A visit recorded today returns True immediately.
                Return True
            End If
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any error, including an unreadable duration or date, is logged and reported as
            ' False, the same answer as "no current visit or approval".
            Return False
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class
