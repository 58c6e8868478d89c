' Three data-access methods for patient registration, each opening its own OleDb connection from
' AppSettings and using Oracle SQL functions (NVL, TO_DATE, SYSDATE) with positional "?"
' parameters. One counts a patient's open visit-doctor rows on a given day. Another translates the
' descriptive values in a PatientDto into lookup codes and then inserts or updates one PATIENT
' row, all in a single transaction. The third finds existing patients either by provider and
' patient number or by birth date and mobile number. On error each method logs the current request
' URL to a text file; the count and duplicate checks then throw, while the create method returns
' an empty string.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data
Imports System.Math
Imports System.Web.HttpContext
Imports System.Globalization
Imports System.Reflection

Partial Public Class RegistrationDAL


    ''' <summary>
    ''' Counts Visitmast rows joined to Visit_Doctors for the patient where the visit is neither
    ''' cancelled nor billed, a missing flag counting as 'N'. The visit serial must also appear in
    ''' Visitdetl for the same patient with Rpc_Cacr 'O' on the same day. The time part of dVisit is
    ''' dropped: any time on a day becomes that day's bounds, from 00:00:00 to 23:59:59, in both the
    ''' subquery and the outer filter.
    ''' </summary>
    Public Function CheckVisitcountForPatient(ByVal dVisit As Date, ByVal ptNo As String) As Integer
        Dim Apps As New AppSettings
        Dim clsf As New ClassDbFunctions
        Dim co As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim sSql As String = ""
        Dim iRet As Integer = 0
        Try
            co.ConnectionString = Apps.GetConnectionString()
            co.Open()
            cm.Connection = co
            sSql = "Select Nvl(Count(*),0) Visitcount " & _
                        "From Visitmast,Visit_Doctors " & _
                        "Where Visitmast.Vsc_Slnouniq = Visit_Doctors.Vsc_Slnouniq " & _
                        "And Visitmast.Pt_No = ? " & _
                        "And   Nvl(Vsc_Cancel,'N') = 'N' " & _
                        "And   Nvl(Vsc_Billstatus,'N') = 'N' " & _
                        "And   Visitmast.Vsc_Slno In (Select Vsc_Slno From Visitdetl Where Pt_No = ? And   Visitdetl.Rpc_Cacr = 'O' And   Vsd_Date >= To_Date('" & clsf.GetDateString(dVisit, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And   Vsd_Date <= To_Date('" & clsf.GetDateString(dVisit, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) " & _
                        "And   Vsd_Date >= To_Date('" & clsf.GetDateString(dVisit, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
                        "And   Vsd_Date <= To_Date('" & clsf.GetDateString(dVisit, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            cm.CommandText = sSql
            ' OleDb binds "?" by position, so the patient number is added twice: first for
            ' Visitmast.Pt_No, then for the subquery's Pt_No. A Nothing ptNo is bound as an empty
            ' string.
            cm.Parameters.AddWithValue("?", If(ptNo, ""))
            cm.Parameters.AddWithValue("?", If(ptNo, ""))
            ' A Count query always returns one row, so the scalar is a number and converts to
            ' Integer; no rows matching gives 0.
            iRet = cm.ExecuteScalar
            Return iRet
        Catch ex As Exception
            ' The failure is logged with the class, method and request URL, then wrapped in a new
            ' exception that keeps the original as its inner exception.
            Apps.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed ", ex)
        Finally
            cm.Dispose()
            co.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient number on success: a newly generated one when PtNo is blank, otherwise
    ''' the PtNo passed in. Returns an empty string after a rollback. The DTO is changed in place:
    ''' descriptive fields are replaced by codes, and PtNo and Ptc_Type are filled in.
    ''' </summary>
    Public Function CreatePatientAPI(ByVal _patientDto As PatientDto) As String
        Dim dv As New DataSet
        Dim clsf As New ClassDbFunctions
        Dim Apps As New AppSettings
        Dim co As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim tr As OleDbTransaction
        Dim sSql As String = ""
        Dim sPatientId As String = ""
        Dim sPtType As String = ""

        ' The connection is opened and the transaction begun before the Try, so a failure here
        ' reaches the caller directly rather than being logged and turned into an empty string.
        ' Every lookup and the final write share this transaction.
        co.ConnectionString = Apps.GetConnectionString()
        co.Open()
        cm.Connection = co
        tr = co.BeginTransaction
        cm.Transaction = tr

        Try
            ' Preloading sPatientId with the caller's number is what the update path returns. PtNo
            ' must not be Nothing, because Trim is called on it here and again below.
            If _patientDto.PtNo.Trim <> "" Then
                sPatientId = _patientDto.PtNo
            End If
            ' ExecuteScalar takes the first column of the first row, so only PTC_TYPE is used,
            ' with 'C' when it is null. If the hospital code matches no row, CStr(Nothing) leaves
            ' Ptc_Type as Nothing, and the insert later binds it as "".
            sSql = " SELECT NVL(PTC_TYPE,'C') PTC_TYPE, OPC_PTCODE  FROM VW_OPPARAM, PATTYPE "
            sSql = sSql & " WHERE VW_OPPARAM.OPC_PTCODE = PATTYPE.PT_CODE AND VW_OPPARAM.MH_CODE=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", If(_patientDto.HospitalCode, ""))
            sPtType = CStr(cm.ExecuteScalar())
            _patientDto.Ptc_Type = sPtType

            ' Each lookup uppercases the DTO value and compares it with an uppercased column, so
            ' matching ignores case. The value must be non-null, or ToUpper throws and the whole
            ' call rolls back.
            sSql = "select SA_CODE from SALUTATION where upper(SAC_ALIAS)=? "
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.SalutationCode.ToUpper())
            ' CStr leaves Nothing when no alias matches; the insert and update bind that as ""
            ' through If(..., "").
            _patientDto.SalutationCode = CStr(cm.ExecuteScalar())

            sSql = "Select RL_CODE from religion where upper(RLC_DESC)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.PtReligion.ToUpper())
            ' Appending "" turns both a missing row (Nothing) and a DBNull result into an empty
            ' string, so an unmatched description stores an empty code rather than failing.
            _patientDto.PtReligionCode = cm.ExecuteScalar & ""

            sSql = "Select MS_CODE from mstatus where upper(MSC_ALIAS)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.MartalStatus.ToUpper())
            _patientDto.MartalStatus = cm.ExecuteScalar & ""

            ' On entry PtRegionCode holds the region description, since it is compared with
            ' RGC_DESC; on exit it holds RG_CODE.
            sSql = "Select RG_CODE from REGION where upper(RGC_DESC)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.PtRegionCode.ToUpper())
            _patientDto.PtRegionCode = cm.ExecuteScalar & ""

            sSql = "Select BG_CODE from BLOODGROUP where upper(BGC_ALIAS)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.BloodGorup.ToUpper())
            ' Blood group, occupation and religion keep the description and put the code in a
            ' separate field; the other lookups overwrite the field they read.
            _patientDto.BloodGorupCode = cm.ExecuteScalar & ""

            ' SourceInfoCode enters as a description matched against IS_DESC and leaves as the
            ' IS_CODE written to IS_CODE.
            sSql = "Select IS_CODE from IntroductionSource where upper(IS_DESC)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.SourceInfoCode.ToUpper())
            _patientDto.SourceInfoCode = cm.ExecuteScalar & ""

            sSql = "Select OC_CODE from OCCUPATION where upper(OCC_DESC)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.Occupation.ToUpper())
            _patientDto.OccupationCode = cm.ExecuteScalar & ""

            ' Organisation is matched by ORC_DESC and replaced by OR_CODE, which both write paths
            ' put into or_code.
            sSql = "Select OR_CODE from ORGANISATION where upper(ORC_DESC)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.Organisation.ToUpper())
            _patientDto.Organisation = cm.ExecuteScalar & ""

            ' PatientType is resolved to PT_CODE and written to pt_code. This is separate from
            ' Ptc_Type, which came from the hospital lookup and goes to PTC_TYPE.
            sSql = "Select PT_CODE from PATTYPE where upper(PTC_DESC)=?"
            cm.CommandText = sSql
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("?", _patientDto.PatientType.ToUpper())
            _patientDto.PatientType = cm.ExecuteScalar & ""

            ' From here the SQL text and its parameters are built side by side. Each AddWithValue
            ' must follow the order of its "?" in sSql, because OleDb ignores parameter names.
            cm.Parameters.Clear()
            If _patientDto.PtNo.Trim = "" Then
                ' A blank PtNo means a new patient. The generated number is stored back in the DTO
                ' so that the first parameter and the return value match.
                sPatientId = GeneratePatientNo(Nothing, Nothing, _patientDto.HospitalCode)
                _patientDto.PtNo = sPatientId
                sSql = "INSERT INTO PATIENT "
                sSql = sSql & " (PT_NO,PTC_SERVNO,PTD_DATE, PTC_PTNAME,FIRSTNAME, MIDDLENAME, PTC_TYPE, ptc_sex,PTD_DOB,PTD_RENW,"
                sSql = sSql & " PTN_YEARAGE,PTN_MONTHAGE,PTN_DAYAGE,SA_CODE, ptc_loadd1,ptc_loadd3, PTC_LOADD4 ,"
                sSql = sSql & " PTC_LOADD2,ptc_lophone,PTC_PRPHONE ,ptc_nationality,NC_CODE,"
                sSql = sSql & " ptc_email,ptc_mobile,ptc_fax,rg_code,rl_code,ptc_language,"
                sSql = sSql & " oc_code,ptc_pradd2,or_code,pt_code,ms_code,"
                sSql = sSql & " ptc_relation,re_code,ptc_pradd1,ptc_pradd3,"
                sSql = sSql & " us_code,PTC_FOREIGNER,ct_code,vsc_slno,"
                sSql = sSql & " bg_code,PTC_ENT, PTC_CIVILCARDNO,PTC_MHCODE,SC_CODE,PTC_LOPIN,RPC_SLNO,PTC_PATIENT,PTN_REGFEE,PTN_TOTAL,PTC_MLC,BARCODE_PRINTED,"
                sSql = sSql & " LASTNAME, IS_CODE,PTC_PTTYPE,PTC_INSURANCECOMPANY,PTC_INSURANCE,DO_CODE,ptc_Provider)"
                sSql = sSql & " VALUES (?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtNo))
                sSql = sSql & "?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtServiceNo))
                ' The registration time is embedded as literal text. The .NET mask "hh:mm:ss tt"
                ' matches the Oracle mask "hh12:mi:ss AM", so 14:05:09 is written as "02:05:09 PM"
                ' and read back as 14:05:09.
                sSql = sSql & " to_date('" & clsf.GetDateString(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
                sSql = sSql & "?,"
                ' PTC_PTNAME is the trimmed full name, a space and the middle name, all
                ' uppercased. With an empty middle name, "FULL" becomes "FULL " with a trailing
                ' space.
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtFullName).ToUpper & " " & Trim(_patientDto.PtMiddleName).ToUpper)
                ' These four placeholders are FIRSTNAME, MIDDLENAME, PTC_TYPE and ptc_sex, in that
                ' order.
                sSql = sSql & "?, ?, ?, ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtFirstName).ToUpper)
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtMiddleName).ToUpper)
                cm.Parameters.AddWithValue("?", If(_patientDto.Ptc_Type, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PtGender, ""))
                sSql = sSql & " TO_DATE('" & New ClassDbFunctions().GetDateString(_patientDto.PtDOB, "dd/MM/yyyy") & "', 'dd/mm/yyyy'),"
                ' Date.Today carries no time, so PTD_RENW is stored as today at 00:00:00.
                sSql = sSql & " TO_DATE('" & clsf.GetDateString(Date.Today, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                ' The three ages are joined into the SQL text as numbers rather than bound, so
                ' only the "?" after them (SA_CODE) takes a parameter.
                sSql = sSql & _patientDto.YearAge & "," & _patientDto.MonthAge & "," & _patientDto.DayAge & ",?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.SalutationCode, ""))
                ' The column list orders the local address as ptc_loadd1, ptc_loadd3, PTC_LOADD4,
                ' then PTC_LOADD2, so the DTO fields are bound as Address1, 3, 4 and then 2.
                sSql = sSql & "?, ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress1))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress3))
                sSql = sSql & "?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress4))
                sSql = sSql & "?, ?, ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress2))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtHomePhone))
                cm.Parameters.AddWithValue("?", If(_patientDto.PrPhone, ""))
                sSql = sSql & "?, ?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.PtNationality, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PtNationalityCode, ""))
                sSql = sSql & "?, ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtEmail))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtMobile))
                sSql = sSql & "?, ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtFax))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtRegionCode))
                sSql = sSql & "?, ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtReligionCode))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtLanguage))
                sSql = sSql & "?, ?, "
                cm.Parameters.AddWithValue("?", If(_patientDto.OccupationCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PrAdd2, ""))
                sSql = sSql & "?, ?, ?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.Organisation, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PatientType, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.MartalStatus, ""))
                sSql = sSql & "?, ?, ?, ?,  "
                cm.Parameters.AddWithValue("?", If(_patientDto.NextOfKin, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.KinRelation, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PrAdd1, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PrAdd3, ""))
                sSql = sSql & "?,?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.UserCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.Foreigner, ""))
                sSql = sSql & "?,?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.CountryCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.VisitSlno, ""))
                ' PTC_ENT is written as the literal 'N'; the "?" around it bind bg_code,
                ' PTC_CIVILCARDNO and PTC_MHCODE.
                sSql = sSql & "?,'N',?,? ,"
                cm.Parameters.AddWithValue("?", If(_patientDto.BloodGorupCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PtCivilCardNo, ""))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.mhcode))
                sSql = sSql & "?,?,?, "
                cm.Parameters.AddWithValue("?", If(_patientDto.SchemeCode, ""))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtPinCode))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.rpc_slno))
                ' Four parameters fill PTC_PATIENT, PTN_REGFEE, PTN_TOTAL and PTC_MLC;
                ' BARCODE_PRINTED is fixed at 'N'. Trim turns the fee and total into strings, and
                ' the database converts them.
                sSql = sSql & "?,?,?,?,'N',"
                cm.Parameters.AddWithValue("?", If(_patientDto.Ptc_Patient, ""))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.ptnRegFee))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.ptnTotal))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.ptmlc))
                sSql = sSql & "?,?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.PtLastName, ""))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.SourceInfoCode))
                ' The last five values are PTC_PTTYPE, the two insurance columns, DO_CODE and
                ' ptc_Provider, matching the tail of the column list.
                sSql = sSql & "?,?,?,?,?)"
                cm.Parameters.AddWithValue("?", If(_patientDto.ptType, ""))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtcInsuranceCompany))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtcInsurance))
                cm.Parameters.AddWithValue("?", If(_patientDto.DO_CODE, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.sProvider, ""))
            Else
                ' The update changes the demographic, address, contact and lookup-code columns of
                ' the row with this pt_no and stamps PTD_EDDATE with SYSDATE. PTC_TYPE, the
                ' registration dates, visit, scheme, insurance and provider columns are left
                ' unchanged. Names are written as given, with no uppercasing and no middle name
                ' appended.
                sSql = "UPDATE PATIENT"
                sSql = sSql & " SET PTC_SERVNO= ?, PTC_PTNAME = ?"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtServiceNo))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtFullName))
                sSql = sSql & ", FIRSTNAME = ?"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtFirstName))
                sSql = sSql & ", MIDDLENAME = ? , PTC_MOBILE = ?, "
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtMiddleName))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtMobile))
                sSql = sSql & " ptc_sex = ?"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtGender))
                ' The birth date is formatted with the invariant culture so the digits always fit
                ' the 'dd/mm/yyyy' mask.
                sSql = sSql & ", PTD_DOB = TO_DATE('" & _patientDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                sSql = sSql & " PTN_YEARAGE = " & _patientDto.YearAge & ", PTN_MONTHAGE = " & _patientDto.MonthAge & ", PTN_DAYAGE = " & _patientDto.DayAge & ", "
                sSql = sSql & "SA_CODE=?, ptc_loadd2 = ?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.SalutationCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PtAddress2, ""))
                sSql = sSql & "ptc_email=?, ptc_fax = ?, ptc_language = ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtEmail))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtFax))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtLanguage))
                sSql = sSql & "ptc_pradd2=?, ptc_pradd1 = ?, ptc_pradd3 = ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PrAdd2))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PrAdd1))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PrAdd3))
                sSql = sSql & "ptc_prphone=?, PTC_FOREIGNER = ?, ptc_relation = ?,"
                ' ptc_prphone takes PtWorkPhone here, while the insert fills PTC_PRPHONE from
                ' PrPhone.
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtWorkPhone))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.Foreigner))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.NextOfKin))
                sSql = sSql & "ptc_lophone=?, rg_code = ?, rl_code = ?,"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtHomePhone))
                cm.Parameters.AddWithValue("?", If(_patientDto.PtRegionCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.PtReligionCode, ""))
                sSql = sSql & "oc_code=?, or_code = ?, ms_code = ?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.OccupationCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.Organisation, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.MartalStatus, ""))
                sSql = sSql & "re_code=?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.KinRelation, ""))
                ' The blood group code goes into PTC_BLOODGROUP on update, but into bg_code on
                ' insert.
                sSql = sSql & "IS_CODE=?,PTC_BLOODGROUP = ?,"
                cm.Parameters.AddWithValue("?", If(_patientDto.SourceInfoCode, ""))
                cm.Parameters.AddWithValue("?", If(_patientDto.BloodGorupCode, ""))
                sSql = sSql & " pt_code = ?, ptc_loadd1 = ?, ptc_loadd3 = ?, ptc_loadd4 = ?, PTD_EDDATE = SYSDATE "
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PatientType))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress1))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress3))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtAddress4))
                sSql = sSql & ", NC_CODE = ?, PTC_NATIONALITY = ?"
                cm.Parameters.AddWithValue("?", If(_patientDto.PtNationalityCode, ""))
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtNationality))
                ' If no row has this number, ExecuteNonQuery affects zero rows; the method still
                ' commits and returns the number.
                sSql = sSql & " WHERE pt_no = ?"
                cm.Parameters.AddWithValue("?", Trim(_patientDto.PtNo))
            End If
            cm.CommandText = sSql
            ' One statement is executed, insert or update, and committed; the lookups before it
            ' only read.
            cm.ExecuteNonQuery()
            tr.Commit()
            co.Close()
            Return sPatientId
        Catch ex As Exception
            ' Rolling back discards the write. The empty return is the only failure signal the
            ' caller gets.
            tr.Rollback()
            Apps.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cm.Dispose()
            co.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works in one of two modes. With a provider, it matches the exact patient number and
    ''' provider, ignoring dob and mobileNo. Without one, it matches patients born on dob's day who
    ''' have exactly this mobile number. Returns a table of PTC_PTNAME and PT_NO, which is empty
    ''' when nothing matches.
    ''' </summary>
    Public Function CheckDuplicatePatientAPI(ByVal dob As Date, ByVal mobileNo As String, Optional ByVal sProvider As String = "", Optional ByVal sPatientID As String = "") As DataTable
        Dim Apps As New AppSettings
        Dim co As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            co.ConnectionString = Apps.GetConnectionString()
            co.Open()
            cm.Connection = co
            ' In Visual Basic a Nothing string equals "", so a Nothing provider takes the
            ' date-and-mobile branch.
            If sProvider <> "" Then
                sSql = "Select PTC_PTNAME,PT_NO from PATIENT where PT_NO=?"
                ' The parameters are added in the same order as their placeholders: PT_NO first,
                ' then ptc_Provider.
                cm.Parameters.AddWithValue("?", If(sPatientID, ""))
                sSql = sSql & " AND  ptc_Provider = ?"
                cm.Parameters.AddWithValue("?", sProvider)
            Else
                sSql = "Select PTC_PTNAME,PT_NO from PATIENT where PTD_DOB = TO_DATE('" & dob.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
                sSql = sSql & " AND  PTC_MOBILE = ?"
                cm.Parameters.AddWithValue("?", If(mobileNo, ""))
            End If
            cm.CommandText = sSql

            ' DataTable.Load reads every row; the Using block closes the reader before the table
            ' is returned.
            Using rd = cm.ExecuteReader
                dt.Load(rd)
            End Using
            Return dt
        Catch ex As Exception
            ' Errors are logged and rethrown, so the caller can tell them apart from finding no
            ' duplicates.
            Apps.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cm.Dispose()
            co.Dispose()
        End Try
    End Function
End Class
