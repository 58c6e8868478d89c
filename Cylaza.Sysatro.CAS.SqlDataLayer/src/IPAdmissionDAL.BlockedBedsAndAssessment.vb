' Read-only lookups for the admission workflow: states, foreign-national passport data, patient
' demographics, pharmacy dues, IP eligibility, bed blocks, free beds and admission assessments.
' Each method opens its own OleDb connection from the AppSettings connection string, runs one
' query with positional "?" markers and returns either a DataTable or a single scalar. The methods
' share no state: each creates, uses and disposes its own command and connection, so they can be
' called in any order. The SQL is Oracle dialect (NVL, to_char, dual, the (+) outer join). On
' failure each method logs the error and returns Nothing or 0 instead of throwing.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core.IPAdmission
Imports Cylaza.Sysatro.CAS.Core.Master
Imports Cylaza.Sysatro.CAS.Core.Common
Imports System.Web

Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the codes and descriptions of active states, limited to one nationality when a code
    ''' is given and covering every nationality when it is not.
    ''' </summary>
    Function GetAllStateByNationality(ByVal nationalitycode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQL = strSQL & "SELECT ST_CODE, ST_DESC   "
            strSQL = strSQL & "FROM STATE  "
            ' VB string comparison treats Nothing as equal to "", so a null code also falls to the
            ' Else branch and returns all active states.
            If nationalitycode <> "" Then
                strSQL = strSQL & "WHERE STC_STATUS='Y' and NC_CODE=?  "
                ' The parameter is added only in this branch, which keeps the number of bound
                ' values equal to the number of "?" markers in the text.
                objCommand.Parameters.AddWithValue("?", nationalitycode)
            Else
                strSQL = strSQL & "WHERE STC_STATUS='Y'  "
            End If
            objCommand.CommandText = strSQL
            ' Load copies every row before the Using block closes the reader, so the table stays
            ' usable after the connection closes.
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so the catch path expects to run
            ' inside a web request; the message records the class name, the method name and the
            ' raw request URL.
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here means the query failed, as opposed to an empty table, which means no
            ' matching states.
            Return Nothing
        Finally
            ' Disposal sits in Finally so the connection is released on the error path too, where
            ' the Close call in the Try block is skipped.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the foreign-national record (nationality, passport and document data, remarks) from
    ''' cform for one patient number, as zero or more rows.
    ''' </summary>
    Function ForienerDetails(ByVal ptno As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Only the issue date is converted to dd/mm/yyyy text in SQL; the passport expiry and
            ' document dates keep their database type, so callers format the two kinds
            ' differently.
            strSQL = "select PT_NO,CFC_NATIONALTY,CFC_PASSPORTNO,CFC_ISSUEPLACE,nvl(to_char(CFD_ISSUEDDATE,'dd/mm/yyyy'),'')  AS ISSUEDDATE,CFD_PASSPORTEXPIRY,"
            strSQL = strSQL & " CFC_DOCNO, CFC_DOCISSUE, CFD_DOCDATE, CFD_DOCEXPIRY,CFC_REMARKS from cform where pt_no=?"
            ' A null patient number is bound as an empty string so the single "?" marker always
            ' gets a value.
            objCommand.Parameters.AddWithValue("?", If(ptno, ""))

            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Asks the database function F_CHK_DUE about one patient and hospital code and hands back its
    ''' scalar result as a string; on error it returns Nothing.
    ''' </summary>
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim appsetting As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As OleDb.OleDbCommand
        objCommand = New OleDb.OleDbCommand
        Dim functionReturnValue As String
        Dim strdata As String = ""
        Dim strsql As String = ""
        Dim DueRes As String = "0"
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            strdata = appsetting.GetClinicalUser

            objCommand.Connection = objConnection
            ' Selecting from dual runs the function once per call. The two values are bound in the
            ' order of the markers: patient number first, hospital code second.
            strsql = "Select F_CHK_DUE (?,?) from dual "
            objCommand.Parameters.AddWithValue("?", If(Pt_No, ""))
            objCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objCommand.CommandText = strsql
            ' ExecuteScalar returns Object, and assigning it to the String variable relies on VB's
            ' implicit conversion of the function's result.
            DueRes = objCommand.ExecuteScalar
            functionReturnValue = DueRes
            Return functionReturnValue
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers need to tell this Nothing, which marks a failed query, apart from a real
            ' result returned by F_CHK_DUE.
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads one patient's registration row: name, local and permanent address lines, age parts,
    ''' birth date, relations, guardian, parents and classification codes.
    ''' </summary>
    Function GetPatientDetails(ByVal ptno As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQL = " select ptc_ptname , ptc_loadd1 , ptc_loadd2 , ptc_loadd3 , "
            strSQL = strSQL & " ptc_loadd4 , ptc_lophone , ptc_lopin , sa_code , ptc_type ,  "
            strSQL = strSQL & " ptc_sex , ptn_yearage , ptn_dayage , ptn_monthage ,  "
            strSQL = strSQL & " ptd_dob , ptc_ladocode , ptc_petname , re_code , ptc_relation ,  "
            strSQL = strSQL & " pt_code , PTD_DATE , ptc_nationality , trim ( ptc_mobile ) ptc_mobile, "
            strSQL = strSQL & "  sc_code , ptc_pradd2 , ptc_pradd3 , ptc_pradd4 , ptc_pradd5 ,  "
            ' The two NVL expressions have no alias, so their DataTable column names are generated
            ' by the provider rather than fixed; code that reads them by position depends on this
            ' select order.
            strSQL = strSQL & "  nvl ( ptc_mlc , 'N' ) , ptc_pttype , rl_code , NVL ( PTC_INHOUSE , 'N' ) ,  "
            strSQL = strSQL & "  ptc_guardian , ptc_guard_recode , ptc_mothername , ptc_fathername ,  "
            strSQL = strSQL & "  ptc_qualification , ptc_spousequalifiation , ptn_marriageage , st_code ,  "
            strSQL = strSQL & "  rg_code , oc_code , ptc_docname , ms_code from patient where  pt_no =?  "
            ' The method reads only from patient, with a single filter on pt_no; an unknown number
            ' yields an empty table rather than Nothing.
            objCommand.Parameters.AddWithValue("?", If(ptno, ""))
            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the patient's active payment-type rows for a hospital code that allow inpatient
    ''' admission, and returns the count as a string.
    ''' </summary>
    Public Function CheckIpApplicable(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim appsetting As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As OleDb.OleDbCommand
        objCommand = New OleDb.OleDbCommand
        Dim functionReturnValue As String
        Dim strdata As String = ""
        Dim strsql As String = ""
        Dim DueRes As String = "0"
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            strdata = appsetting.GetClinicalUser
            objCommand.Connection = objConnection
            strsql = " SELECT Count ( *) From patient_paymentType  "
            strsql = strsql & "WHERE PT_NO =?  "
            strsql = strsql & "AND MH_CODE =? "
            ' Both flags must be 'Y'. A row that is active but not marked IP-applicable, or the
            ' reverse, is not counted.
            strsql = strsql & " and PTC_STATUS ='Y' and PTC_IPAPPLICABLE ='Y'  "
            ' Patient number is bound first and hospital code second, matching the order of the
            ' "?" markers above.
            objCommand.Parameters.AddWithValue("?", If(Pt_No, ""))
            objCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objCommand.CommandText = strsql
            ' The Count value is converted to text. For example, two matching rows give "2", and
            ' none gives "0". A failure returns Nothing, not "0".
            DueRes = objCommand.ExecuteScalar
            functionReturnValue = DueRes
            Return functionReturnValue
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the patient's current bed blocks in ROOMBLOCKING that are neither released nor
    ''' cancelled: one row per bed code and serial number, with the number of matching rows.
    ''' </summary>
    Function GetBlockedBed(ByVal ptno As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQL = " SELECT  COUNT(*) count,BD_CODE,RBC_SLNO  "
            strSQL = strSQL & "FROM ROOMBLOCKING  "
            strSQL = strSQL & "WHERE  "
            strSQL = strSQL & "ROOMBLOCKING.PT_NO =? "
            ' NVL counts a null flag as 'N', so a block that was never released or cancelled
            ' counts as current.
            strSQL = strSQL & "AND NVL(RBC_RELEASED,'N') ='N'   "
            strSQL = strSQL & "And NVL(RBC_CANCEL,'N')='N' "
            ' Grouping folds duplicate rows together. For example, three open rows for the same
            ' bed and serial number come back as one row with count 3. No open blocks gives an
            ' empty table.
            strSQL = strSQL & "GROUP BY BD_CODE,RBC_SLNO  "
            objCommand.Parameters.AddWithValue("?", If(ptno, ""))

            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts active beds for a hospital code whose occupancy is null or 'A', joined to nurse
    ''' station, room type and an optional room.
    ''' </summary>
    Public Function checkbedoccupancy(ByVal mhcode As String) As Integer
        Dim objCommand As New OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        Dim appsetting As New AppSettings
        Dim functionReturnValue As Integer
        Dim strsql As String = ""
        Dim getcount As Integer = 0
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strsql = strsql & "SELECT COUNT ( *) "
            strsql = strsql & "FROM BED , "
            strsql = strsql & "  NURSTATION , "
            strsql = strsql & "  ROOMTYPE , "
            strsql = strsql & "  ROOMMASTER "
            strsql = strsql & "WHERE ( NURSTATION.NS_CODE = BED.NS_CODE ) "
            strsql = strsql & "AND ( ROOMTYPE.RT_CODE     = BED.RT_CODE ) "
            ' The (+) makes ROOMMASTER an outer join, so a bed without a room row is still
            ' counted. The nurse station and room type joins are inner joins, so a bed missing
            ' either of those is left out.
            strsql = strsql & "AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE) "
            strsql = strsql & "AND ( ( BED.BDC_STATUS     = 'Y' ) ) "
            ' NVL counts a bed with no occupancy value as 'A', so it is included in the count.
            strsql = strsql & "AND NVL(bed.bdc_occup,'A') = 'A' "
            strsql = strsql & "AND BED.BDC_MHCODE         =? "
            objCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objCommand.CommandText = strsql
            ' Count comes back as a numeric Object and is converted implicitly to Integer.
            getcount = objCommand.ExecuteScalar
            functionReturnValue = getcount
            Return functionReturnValue
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Zero is returned on error as well, so a failure looks the same as having no beds in
            ' the count.
            Return 0
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the room type, room category, nurse-station alias and bed number for one bed code,
    ''' used to describe a blocked bed.
    ''' </summary>
    Function GetBlockedBedDetails(ByVal bedcode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQL = " select roomtype.rc_code,roomtype.rt_code,bed.BDC_NO,bed.BD_CODE,NURSTATION.NSC_ALIAS ,ROOMTYPE.RTC_ALIAS,ROOMTYPE.RTC_DESC,ROOMCATEGORY.RCC_DESC,"
            ' Room types with no common-occupancy value are reported as 'N'.
            strSQL = strSQL & " nvl(roomtype.rmc_commonoccuptype,'N') rmc_commonoccuptype, bed.ns_code          "
            strSQL = strSQL & " from bed, NURSTATION,ROOMTYPE,ROOMCATEGORY  "
            ' All joins are inner joins, so if the bed code is unknown, or its room type, category
            ' or nurse station row is missing, the table comes back empty.
            strSQL = strSQL & " where bed.rt_code = roomtype.rt_code and NURSTATION.NS_CODE = BED.NS_CODE"
            strSQL = strSQL & " and bed.BD_CODE=? and ROOMTYPE.RT_CODE = BED.RT_CODE and ROOMCATEGORY.rc_code=roomtype.rc_code"
            objCommand.Parameters.AddWithValue("?", If(bedcode, ""))
            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the patient's final assessments with reason code 'AD'. The filters are the same as in
    ''' CheckFinalAssessment, so both methods return the same number.
    ''' </summary>
    Public Function CheckIsAssessment(ByVal PatientNo As String) As Integer
        Dim objCommand As New OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        Dim appsetting As New AppSettings
        Dim functionReturnValue As Integer
        Dim strsql As String = ""
        Dim getcount As Integer = 0
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strsql = " SELECT count ( *) FROM PATIENTASSESSMENT  "
            strsql = strsql & "WHERE PT_NO =?  "
            ' Both conditions must hold: a non-final assessment, or a final one with another
            ' reason code, is not counted.
            strsql = strsql & "AND PATIENTASSESSMENT.PAC_FINALASSESSMENT ='Y'  "
            strsql = strsql & "AND PAC_ASSREASONCODE ='AD' "
            objCommand.Parameters.AddWithValue("?", If(PatientNo, ""))

            objCommand.CommandText = strsql
            ' The count converts implicitly to Integer. A failed query also returns 0, the same as
            ' having no assessment.
            getcount = objCommand.ExecuteScalar
            functionReturnValue = getcount
            Return functionReturnValue
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the room category code and admission reason code from the patient's final 'AD'
    ''' assessments.
    ''' </summary>
    Function GettingAssessmentDetails(ByVal ptno As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Nothing in the query limits the result to one row, so a patient with several final
            ' 'AD' assessments gives one row for each.
            strSQL = " SELECT PAC_ROOMCATCODE,PAC_ADMREASONCODE  "
            strSQL = strSQL & "FROM PATIENTASSESSMENT WHERE PT_NO = ?  "
            strSQL = strSQL & "AND PATIENTASSESSMENT.PAC_FINALASSESSMENT ='Y' "
            strSQL = strSQL & "AND PAC_ASSREASONCODE='AD'  "
            objCommand.Parameters.AddWithValue("?", If(ptno, ""))
            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the beds that can be offered in the assessment: every active bed of the hospital code
    ''' that is free, plus the given bed even when it is occupied, ordered by bed number.
    ''' </summary>
    Function GettingAssessmentBedDetails(ByVal bedcode As String, ByVal mhcode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQL = " SELECT  BED.BD_CODE,   BED.BDC_NO , bed.ns_code, ROOMCATEGORY.RCC_DESC,    "
            strSQL = strSQL & "NURSTATION.NSC_ALIAS ,ROOMTYPE.RTC_ALIAS ,roomtype.rc_code ,NURSTATION.ns_code,roomtype.rt_code,"
            ' Beds with no BDC_HOUR value come back as 'N'. BDC_MINHOUR and the room alias are
            ' returned as stored, and the alias is null when the bed has no room row.
            strSQL = strSQL & "BED.BDC_OCCUP,  nvl(BED.BDC_HOUR,'N')     BDC_HOUR,               "
            strSQL = strSQL & "BED.BDC_MINHOUR, ROOMMASTER.RMC_ALIAS  , "
            strSQL = strSQL & "ROOMTYPE.RC_CODE,ROOMTYPE.RMC_COMMONOCCUPTYPE      "
            strSQL = strSQL & "FROM BED , NURSTATION , ROOMTYPE ,ROOMMASTER,ROOMCATEGORY        "
            strSQL = strSQL & "WHERE ( NURSTATION.NS_CODE = BED.NS_CODE )        "
            strSQL = strSQL & "and ( ROOMTYPE.RT_CODE = BED.RT_CODE )    "
            strSQL = strSQL & "AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE)     "
            strSQL = strSQL & "and ( ( BED.BDC_STATUS = 'Y' ) )  "
            ' The OR keeps the caller's bed in the list. For example, if bed code X is already
            ' occupied, it is still returned alongside the free beds, so a bed already chosen for
            ' this patient can remain selected.
            strSQL = strSQL & "and (nvl(bed.bdc_occup,'A') = 'A' OR bd_code =?)   "
            strSQL = strSQL & "AND BED.BDC_MHCODE =? and ROOMCATEGORY.rc_code=ROOMTYPE.rc_code "
            strSQL = strSQL & "ORDER BY BED.BDC_NO     ASC   "
            ' Binding is positional: bedcode must be added first because its "?" comes before the
            ' hospital-code "?" in the WHERE clause, and swapping the two calls would swap the
            ' filters.
            objCommand.Parameters.AddWithValue("?", If(bedcode, ""))
            objCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the patient's final assessments with reason code 'AD'. The filter is the same as in
    ''' CheckIsAssessment; a failed query also returns 0.
    ''' </summary>
    Public Function CheckFinalAssessment(ByVal PatientNo As String) As Integer
        Dim objCommand As New OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        Dim appsetting As New AppSettings
        Dim functionReturnValue As Integer
        Dim strsql As String = ""
        Dim getcount As Integer = 0
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strsql = " SELECT count(*) FROM PATIENTASSESSMENT WHERE PT_NO = ? "
            strsql = strsql & "AND PATIENTASSESSMENT.PAC_FINALASSESSMENT ='Y' "
            strsql = strsql & "AND PAC_ASSREASONCODE='AD'  "
            objCommand.Parameters.AddWithValue("?", If(PatientNo, ""))

            objCommand.CommandText = strsql
            ' Count converts implicitly to Integer, so the caller gets a number such as 0 or 1
            ' rather than text.
            getcount = objCommand.ExecuteScalar
            functionReturnValue = getcount
            Return functionReturnValue
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Like GettingAssessmentDetails, but it also joins ROOMCATEGORY to add the category
    ''' description for each final 'AD' assessment.
    ''' </summary>
    Function GettingFinalAssessmentDetails(ByVal ptno As String) As DataTable
        Dim appsetting As New AppSettings
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            objConnection.ConnectionString = appsetting.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQL = " SELECT PAC_ROOMCATCODE,PAC_ADMREASONCODE,ROOMCATEGORY.RCC_desc    "
            strSQL = strSQL & "FROM PATIENTASSESSMENT,ROOMCATEGORY WHERE PT_NO =? "
            ' This is an inner join, so an assessment whose room category code has no ROOMCATEGORY
            ' row is left out here, although GettingAssessmentDetails would still return it.
            strSQL = strSQL & "AND PATIENTASSESSMENT.PAC_FINALASSESSMENT ='Y' and  PATIENTASSESSMENT.PAC_ROOMCATCODE =ROOMCATEGORY.RC_CODE  "
            strSQL = strSQL & "AND PAC_ASSREASONCODE='AD'  "
            objCommand.Parameters.AddWithValue("?", If(ptno, ""))

            objCommand.CommandText = strSQL
            Using objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


End Class
