' Reads and writes marketing-lead records and their communication history through OLE DB, building
' every SQL statement as concatenated text. The save methods open a connection and start one
' transaction. They fetch new key values from database functions, run their INSERT or UPDATE
' statements and commit only if every statement succeeds; on any error they roll back, log and
' rethrow. The lookup getters return active code/description rows from code tables whose codes
' match columns written by the saves, and the search methods join those tables back to show
' descriptions. Each data method opens and disposes its own connection, and catch blocks read
' HttpContext.Current, so calls are expected inside a web request.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' Holds no connection between calls; the only instance state is sClinicalUser, which each save
''' method overwrites, so one instance can serve any number of calls in any order.
''' </summary>
Public Class LeadManagementDAL

#Region "Variables"

    'ACTIVE CLINICAL USER ID
    Dim sClinicalUser As String

#End Region

    ''' <summary>
    ''' Starts the clinical user empty; each save call replaces it from AppSettings.GetClinicalUser,
    ''' so after a save it holds the value read by the most recent save on this instance.
    ''' </summary>
    Public Sub New()

        Me.sClinicalUser = ""

    End Sub

#Region "Methods"

    ''' <summary>
    ''' Creates a lead when LDCSLNO is empty, otherwise updates the existing lead and writes an
    ''' APPLOG audit row, all in one transaction; it returns True on success and throws on failure,
    ''' so it never returns False.
    ''' </summary>
    Public Function SaveLeadStatus(ByVal _LeadManagementDto As LeadManagementDto) As Boolean
        Dim _AppSettings As New AppSettings
        ' Used only on the insert path, to get the financial year passed to the lead-number
        ' generator.
        Dim _SettingsDAL As New SettingsDAL
        Dim oDBTransaction As OleDbTransaction
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSaveLeadStatus As String = ""
        Dim sLdcslno As String = ""
        Dim sLdcno As String = ""
        Dim sLdc_for As String = ""

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection
            sClinicalUser = _AppSettings.GetClinicalUser()  'retrieving clinical user id
            myCommand.Connection = myConnection

            ' The transaction must be assigned to the command before any Execute call, because an
            ' OLE DB command on a connection with a pending local transaction is rejected unless
            ' it carries that transaction.
            oDBTransaction = myConnection.BeginTransaction()
            myCommand.Transaction = oDBTransaction

            ' VB string equality treats Nothing as equal to "", so a DTO whose LDCSLNO was never
            ' set also takes the insert path.
            If _LeadManagementDto.LDCSLNO = "" Then

                Dim strfinyear As String = ""
                ' The financial year is derived from today's date, while LDC_FINYEAR below is
                ' written from the DTO's FinYear, so the two values come from different sources.
                strfinyear = _SettingsDAL.GetFinancialYear(Date.Now.Date)
                ' The financial-year text is spliced in without quotes, so the generator receives
                ' it as a bare SQL expression rather than a string literal; mhcode is quoted and
                ' escaped.
                sSaveLeadStatus = " Select  gen_leadmgmt_no(" & strfinyear & ",'" & SqlText(_LeadManagementDto.mhcode) & "') from dual "
                myCommand.CommandText = sSaveLeadStatus
                ' ExecuteScalar returns Object, which is converted to String implicitly; a NULL
                ' from the generator arrives as DBNull, which fails that conversion and rolls the
                ' whole save back.
                sLdcno = myCommand.ExecuteScalar

                Dim sSerialno As String = ""

                'Generation of Lead Serial Number (Composite Primary Key)***********
                sSaveLeadStatus = " Select  gen_leadmgmt_slno(" & Date.Today.Year & ",'" & SqlText(_LeadManagementDto.mhcode) & "') from dual "
                ' Unlike LDC_NO, the serial number is generated per calendar year, passed as an
                ' unquoted integer.
                myCommand.CommandText = sSaveLeadStatus
                sSerialno = myCommand.ExecuteScalar

                ' The INSERT is positional: the column list and the VALUES list each hold 33
                ' entries in the same order, so adding or moving a column means editing both lists
                ' at the same position.
                sSaveLeadStatus = "INSERT INTO MKLEAD "
                sSaveLeadStatus = sSaveLeadStatus & " (LDC_SLNO, LDC_NO, LDC_FOR, LDC_PTNO, LDC_PTNAME,"
                sSaveLeadStatus = sSaveLeadStatus & "LDC_SEX, LDD_DOB,  LDN_YEARAGE,LDN_MONTHAGE,LDN_DAYAGE  , SA_CODE, LDC_LOADD1, LDC_LOADD2,"
                sSaveLeadStatus = sSaveLeadStatus & "LDC_LOADD3, LDC_LOADD4, LDC_LOPIN, LDC_LOPHONE, ST_CODE, NC_CODE, RG_CODE, RE_CODE,"
                sSaveLeadStatus = sSaveLeadStatus & "LDC_EMAIL, LTC_CODE, LDC_TITLE, LDC_DESC, LDD_FDATE, LDD_DATE,  IS_CODE,"
                sSaveLeadStatus = sSaveLeadStatus & "US_CODE,  CTC_CODE, LDC_MHCODE, LDC_FINYEAR,ENC_REFPTNO ) "
                ' The first two values are the generated serial and lead numbers; they are not
                ' passed through SqlText because they come from the database, not from the DTO.
                sSaveLeadStatus = sSaveLeadStatus & " VALUES ('" & sSerialno & "', '" & sLdcno & "', '" & SqlText(_LeadManagementDto.LDC_FOR) & "' , '" & SqlText(_LeadManagementDto.PtNo) & "'"
                sSaveLeadStatus = sSaveLeadStatus & " , '" & SqlText(_LeadManagementDto.PtFullName) & "'"
                sSaveLeadStatus = sSaveLeadStatus & ", '" & SqlText(_LeadManagementDto.PtGender) & "',"
                ' Dates are formatted with the invariant culture so that "/" stays a literal slash
                ' whatever the server culture is; a DOB on the 5th of March becomes "05/03/" plus
                ' the four-digit year, matching the 'dd/mm/yyyy' mask. The time of day is dropped.
                sSaveLeadStatus = sSaveLeadStatus & " TO_DATE('" & _LeadManagementDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                ' The three age parts are written unquoted as numbers, followed by the salutation
                ' code for SA_CODE.
                sSaveLeadStatus = sSaveLeadStatus & "" & _LeadManagementDto.YearAge & "," & _LeadManagementDto.MonthAge & "," & _LeadManagementDto.DayAge & "" & ",'" & SqlText(_LeadManagementDto.SalutationCode) & "'"
                sSaveLeadStatus = sSaveLeadStatus & ",'" & SqlText(Trim(_LeadManagementDto.PtAddress1)) & "', '" & SqlText(Trim(_LeadManagementDto.PtAddress2))
                sSaveLeadStatus = sSaveLeadStatus & "', '" & SqlText(Trim(_LeadManagementDto.PtAddress3)) & "', '" & SqlText(_LeadManagementDto.PtAddress4) & "'"
                ' The mobile number goes into LDC_LOPHONE and PtState into ST_CODE; the first
                ' three address lines and the mobile are trimmed before escaping, while PtAddress4
                ' and the pin code are not.
                sSaveLeadStatus = sSaveLeadStatus & ",'" & SqlText(_LeadManagementDto.PtPinCode) & "', '" & SqlText(Trim(_LeadManagementDto.PtMobile)) & "','" & SqlText(Trim(_LeadManagementDto.PtState)) & "', '" & SqlText(_LeadManagementDto.PtNationalityCode) & "', "
                sSaveLeadStatus = sSaveLeadStatus & "'" & SqlText(Trim(_LeadManagementDto.PtRegionCode)) & "', '" & SqlText(Trim(_LeadManagementDto.PtRelationCode)) & "', "
                ' Leadtype fills LTC_CODE, the code column that LeadSearch looks up in MKLEADTYPE
                ' for its LTC_DESC.
                sSaveLeadStatus = sSaveLeadStatus & "'" & SqlText(Trim(_LeadManagementDto.PtEmail)) & "', '" & SqlText(_LeadManagementDto.Leadtype) & "', '" & SqlText(_LeadManagementDto.LeadTitle) & "','" & SqlText(_LeadManagementDto.LeadDesc) & "', "
                sSaveLeadStatus = sSaveLeadStatus & " TO_DATE('" & _LeadManagementDto.FollowUpDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                sSaveLeadStatus = sSaveLeadStatus & " TO_DATE('" & _LeadManagementDto.LDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                ' SourceofInf fills IS_CODE and PrefComm fills CTC_CODE, which LeadDetails and
                ' LeadSearch resolve to descriptions.
                sSaveLeadStatus = sSaveLeadStatus & " '" & SqlText(_LeadManagementDto.SourceofInf) & "', '" & SqlText(_LeadManagementDto.UserCode) & "', '" & SqlText(_LeadManagementDto.PrefComm) & "',"
                sSaveLeadStatus = sSaveLeadStatus & " '" & SqlText(_LeadManagementDto.mhcode) & "','" & SqlText(_LeadManagementDto.FinYear) & "','" & SqlText(_LeadManagementDto.refPtno) & "')"

                myCommand.CommandText = sSaveLeadStatus
                myCommand.ExecuteNonQuery()

            Else

                ' The update leaves LDC_NO, LTC_CODE, LDC_TITLE, LDC_DESC, LDD_DATE, LDC_MHCODE
                ' and LDC_FINYEAR as they were, so the lead type, title, description and entry
                ' date set at creation are not changed here.
                sSaveLeadStatus = "UPDATE MKLEAD"

                sSaveLeadStatus = sSaveLeadStatus & " SET  LDC_FOR = '" & SqlText(_LeadManagementDto.LDC_FOR) & "' , LDC_PTNO = '" & SqlText(_LeadManagementDto.PtNo) & "', LDC_PTNAME = '" & SqlText(Trim(_LeadManagementDto.PtFullName)) & "',"
                sSaveLeadStatus = sSaveLeadStatus & " LDC_SEX = '" & SqlText(_LeadManagementDto.PtGender) & "', "
                sSaveLeadStatus = sSaveLeadStatus & " LDD_DOB = TO_DATE('" & _LeadManagementDto.PtDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                sSaveLeadStatus = sSaveLeadStatus & " LDN_YEARAGE = " & _LeadManagementDto.YearAge & ", LDN_MONTHAGE = " & _LeadManagementDto.MonthAge & ", LDN_DAYAGE = " & _LeadManagementDto.DayAge & ", "
                sSaveLeadStatus = sSaveLeadStatus & "SA_CODE='" & SqlText(_LeadManagementDto.SalutationCode) & "', LDC_LOADD1 = '" & SqlText(_LeadManagementDto.PtAddress1) & "',"
                sSaveLeadStatus = sSaveLeadStatus & "LDC_LOADD2='" & SqlText(Trim(_LeadManagementDto.PtAddress2)) & "', LDC_LOADD3 = '" & SqlText(Trim(_LeadManagementDto.PtAddress3)) & "', LDC_LOADD4 = '" & SqlText(Trim(_LeadManagementDto.PtAddress4)) & "',"

                sSaveLeadStatus = sSaveLeadStatus & "LDC_EMAIL='" & SqlText(Trim(_LeadManagementDto.PtEmail)) & "', LDC_LOPIN = '" & SqlText(Trim(_LeadManagementDto.PtPinCode)) & "', LDC_LOPHONE = '" & SqlText(Trim(_LeadManagementDto.PtMobile)) & "',"
                sSaveLeadStatus = sSaveLeadStatus & "ST_CODE='" & SqlText(Trim(_LeadManagementDto.PtState)) & "', NC_CODE = '" & SqlText(_LeadManagementDto.PtNationalityCode) & "', RG_CODE = '" & SqlText(_LeadManagementDto.PtRegionCode) & "',"
                sSaveLeadStatus = sSaveLeadStatus & "RE_CODE='" & SqlText(_LeadManagementDto.PtRelationCode) & "',"
                ' LDD_EDTE is stamped with the database server's SYSDATE rather than a client-side
                ' time.
                sSaveLeadStatus = sSaveLeadStatus & "IS_CODE='" & SqlText(_LeadManagementDto.SourceofInf) & "', LDD_EDTE = SYSDATE, LDD_FDATE = TO_DATE('" & _LeadManagementDto.FollowUpDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'), "
                sSaveLeadStatus = sSaveLeadStatus & " US_CODE = '" & SqlText(_LeadManagementDto.UserCode) & "', CTC_CODE = '" & SqlText(_LeadManagementDto.PrefComm) & "' , ENC_REFPTNO = '" & SqlText(_LeadManagementDto.refPtno) & "' "
                ' The affected-row count from ExecuteNonQuery is not checked, so an LDCSLNO
                ' matching no row still writes the audit row and commits.
                sSaveLeadStatus = sSaveLeadStatus & " WHERE LDC_SLNO = '" & SqlText(Trim(_LeadManagementDto.LDCSLNO)) & "'"
                myCommand.CommandText = sSaveLeadStatus
                myCommand.ExecuteNonQuery()

                sSaveLeadStatus = ""
                ' The audit row is written only on the update path and in the same transaction, so
                ' the change and its log entry commit or roll back together; APC_BEFORE and
                ' APC_REASON are written as empty strings.
                sSaveLeadStatus = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO ,  "
                sSaveLeadStatus = sSaveLeadStatus & "US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE ) VALUES ( 'SM' , SYSDATE , '" & SqlText(_LeadManagementDto.LDCSLNO) & "' , "
                sSaveLeadStatus = sSaveLeadStatus & " SYSDATE ,'LEAD MANAGEMENT' , "
                sSaveLeadStatus = sSaveLeadStatus & " 'LEAD MANAGEMENT'  ,'M', '' , '" & SqlText(_LeadManagementDto.PtNo) & "' , "
                ' Reads USERCODE and HOCODE from the ASP.NET session; with no current HTTP context
                ' this throws and the lead update is rolled back.
                sSaveLeadStatus = sSaveLeadStatus & " '" & SqlText(CStr(HttpContext.Current.Session("USERCODE"))) & "', '' , '" & SqlText(CStr(HttpContext.Current.Session("USERCODE"))) & "' ,"
                sSaveLeadStatus = sSaveLeadStatus & " '" & SqlText(CStr(HttpContext.Current.Session("HOCODE"))) & "' )  "
                myCommand.CommandText = sSaveLeadStatus
                myCommand.ExecuteNonQuery()
            End If
            ' Commit happens only after every statement above has run; the Finally block disposes
            ' the command and connection on both success and failure.
            oDBTransaction.Commit()
            myConnection.Close()
            Return True
        Catch ex As Exception
            ' oDBTransaction is still Nothing if opening the connection or starting the
            ' transaction failed, so the rollback is skipped in that case.
            If oDBTransaction IsNot Nothing Then oDBTransaction.Rollback()
            ' Logs the method name, the message and the request's raw URL; this line itself needs
            ' HttpContext.Current.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers can still reach the
            ' database error.
            Throw New Exception("Failed to Save Lead Details SaveLeadStatus", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function ' SaveLeadStatus

    ''' <summary>
    ''' Marks leads as converted to patients by setting ENC_PTCONV and ENC_CONVPTNO on each listed
    ''' LDC_SLNO, all in one transaction; any failing item rolls back every earlier update, and an
    ''' empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveLeadPtMapping(ByVal _ReadyToMapLead As ReadyToMapLead) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _SettingsDAL As New SettingsDAL
        Dim oDBTransaction As OleDbTransaction
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSaveLeadStatus As String = ""
        Dim sLdcslno As String = ""
        Dim sLdcno As String = ""
        Dim sLdc_for As String = ""

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection
            sClinicalUser = _AppSettings.GetClinicalUser()  'retrieving clinical user id
            myCommand.Connection = myConnection

            oDBTransaction = myConnection.BeginTransaction()
            myCommand.Transaction = oDBTransaction

            ' Each item's LDC_SLNO is trimmed before matching, so padded keys still find their
            ' row; items with no matching row are passed over without error.
            For Each ReadylListItem As LeadPtMapping In _ReadyToMapLead.ListItems
                sSaveLeadStatus = "UPDATE MKLEAD"

                ' LeadSearch reads ENC_PTCONV back through NVL(ENC_PTCONV,'N'), so a lead never
                ' passed to this method shows as 'N'.
                sSaveLeadStatus = sSaveLeadStatus & " SET  ENC_PTCONV = '" & SqlText(ReadylListItem.ENC_PTCONV) & "' , ENC_CONVPTNO = '" & SqlText(ReadylListItem.ENC_CONVPTNO) & "'"

                sSaveLeadStatus = sSaveLeadStatus & " WHERE LDC_SLNO = '" & SqlText(Trim(ReadylListItem.LDC_SLNO)) & "'"
                myCommand.CommandText = sSaveLeadStatus
                myCommand.ExecuteNonQuery()
            Next
            oDBTransaction.Commit()
            myConnection.Close()
            Return True
        Catch ex As Exception
            If oDBTransaction IsNot Nothing Then oDBTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Lead Details SaveLeadStatus", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function ' SaveLeadPtMapping

    ''' <summary>
    ''' Adds a communication entry for a lead and copies its status and follow-up date onto the
    ''' parent MKLEAD row in the same transaction; existing communications are never modified.
    ''' </summary>
    Public Function SaveLeadCommunication(ByVal _LeadManagementDto As LeadCommunicationDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _SettingsDAL As New SettingsDAL
        Dim oDBTransaction As OleDbTransaction
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSaveLeadStatus As String = ""
        Dim sLdcslno As String = ""
        Dim sLdcno As String = ""
        Dim sLdc_for As String = ""

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection
            sClinicalUser = _AppSettings.GetClinicalUser()  'retrieving clinical user id
            myCommand.Connection = myConnection

            oDBTransaction = myConnection.BeginTransaction()
            myCommand.Transaction = oDBTransaction

            ' Only a DTO with empty or Nothing LCC_SLNO is written; a non-empty LCC_SLNO commits
            ' an empty transaction and still returns True.
            If _LeadManagementDto.LCC_SLNO = "" Then
                ' LCC_NO comes from gen_leadcomm_no called with the parent lead's LDC_SLNO and
                ' LCC_MHCODE; GetFollowUpCnt issues the same call with the same arguments.
                sSaveLeadStatus = " Select  gen_leadcomm_no('" & SqlText(_LeadManagementDto.LDC_SLNO) & "','" & SqlText(_LeadManagementDto.LCC_MHCODE) & "') from dual "
                myCommand.CommandText = sSaveLeadStatus
                sLdcno = myCommand.ExecuteScalar


                'Generation of Communication Serial Number (Composite Primary Key)***********
                Dim sSerialno As String = ""
                ' The communication's own key is generated per calendar year and LCC_MHCODE,
                ' independently of the parent lead.
                sSaveLeadStatus = " Select  gen_leadcomm_slno(" & Date.Today.Year & ",'" & SqlText(_LeadManagementDto.LCC_MHCODE) & "') from dual "
                myCommand.CommandText = sSaveLeadStatus
                sSerialno = myCommand.ExecuteScalar

                ' The INSERT is positional with 11 columns and 11 values; LED_DATE is taken from
                ' EntDate with its time of day dropped.
                sSaveLeadStatus = "INSERT INTO MKLEADcommu "
                sSaveLeadStatus = sSaveLeadStatus & " (LCC_SLNO, LCC_NO, LDC_SLNO, LSC_CODE, CPC_CODE,CTC_CODE,"
                sSaveLeadStatus = sSaveLeadStatus & "CRC_CODE, LED_DATE, US_CODE, LCC_REMARK, LCC_MHCODE)"
                sSaveLeadStatus = sSaveLeadStatus & " VALUES ('" & sSerialno & "', '" & sLdcno & "', '" & SqlText(_LeadManagementDto.LDC_SLNO) & "' , '" & SqlText(_LeadManagementDto.LSC_CODE) & "'"
                sSaveLeadStatus = sSaveLeadStatus & " , '" & SqlText(_LeadManagementDto.CPC_CODE) & "','" & SqlText(_LeadManagementDto.CTC_CODE) & "'"
                sSaveLeadStatus = sSaveLeadStatus & ", '" & SqlText(_LeadManagementDto.CRC_CODE) & "',"
                sSaveLeadStatus = sSaveLeadStatus & " TO_DATE('" & _LeadManagementDto.EntDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                sSaveLeadStatus = sSaveLeadStatus & "  '" & SqlText(_LeadManagementDto.UserCode) & "', '" & SqlText(_LeadManagementDto.LCC_REMARK) & "',"
                sSaveLeadStatus = sSaveLeadStatus & " '" & SqlText(_LeadManagementDto.LCC_MHCODE) & "')"

                myCommand.CommandText = sSaveLeadStatus
                myCommand.ExecuteNonQuery()

                '---------Updating the status in master table

                sSaveLeadStatus = " UPDATE MKLEAD SET LDD_FDATE =  TO_DATE('" & _LeadManagementDto.FollowUpDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') , "
                ' The parent lead's LSC_CODE becomes this communication's status, which LeadSearch
                ' resolves through MKLEADSTATUS; until a communication is saved, LSC_CODE stays
                ' NULL and LeadSearch shows 'Pending'.
                sSaveLeadStatus = sSaveLeadStatus & " LSC_CODE =  '" & SqlText(_LeadManagementDto.LSC_CODE) & "' "

                ' The parent key is trimmed here but not in the INSERT above, so a padded LDC_SLNO
                ' is stored padded in MKLEADcommu while still matching the lead row.
                sSaveLeadStatus = sSaveLeadStatus & " WHERE LDC_SLNO = '" & SqlText(Trim(_LeadManagementDto.LDC_SLNO)) & "'"
                myCommand.CommandText = sSaveLeadStatus
                myCommand.ExecuteNonQuery()

            End If
            oDBTransaction.Commit()
            myConnection.Close()
            Return True
        Catch ex As Exception
            If oDBTransaction IsNot Nothing Then oDBTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Lead Details SaveLeadCommunication", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function ' SaveLeadCommunication

    ''' <summary>
    ''' Returns active communication types from MKCOMMtype (code, description, alias) sorted by
    ''' description; with the default empty filter every active type is returned.
    ''' </summary>
    Public Function GetCommunicationForLead(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSqlCmd As String = ""
        Dim dt As DataTable
        Dim oUsergroups As New List(Of UserGroupDto)
        dt = New DataTable

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection

            myCommand.Connection = myConnection

            sSqlCmd = "    SELECT MKCOMMtype.CTC_CODE  "
            sSqlCmd = sSqlCmd & "  , MKCOMMtype.CTC_DESC "
            sSqlCmd = sSqlCmd & "  ,  MKCOMMtype.CTC_ALIAS  "

            sSqlCmd = sSqlCmd & "    FROM MKCOMMtype WHERE ( MKCOMMtype.CTC_STATUS = 'Y' ) "

            ' A non-empty filter is treated as one exact CTC_CODE, not as an SQL condition;
            ' passing Nothing fails on Length, and the error is logged and rethrown.
            If sFilterConditions.Length > 0 Then
                sSqlCmd = sSqlCmd & " AND MKCOMMtype.CTC_CODE= '" & SqlText(sFilterConditions) & "'"
            End If

            sSqlCmd = sSqlCmd & "    ORDER BY MKCOMMtype.CTC_DESC  ASC "

            myCommand.CommandText = sSqlCmd

            ' DataTable.Load reads every row before the Using block disposes the reader, so the
            ' table stays usable after the connection is closed.
            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            myConnection.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function 'GetCommunicationForLead

    ''' <summary>
    ''' Returns the value gen_leadcomm_no gives for this lead and mhcode, the same call
    ''' SaveLeadCommunication uses for LCC_NO; on any failure it logs and the function ends without
    ''' a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function GetFollowUpCnt(ByVal ldcslno As String, ByVal mhcode As String) As String
        Dim _AppSettings As New AppSettings
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSqlCmd As String = ""
        Dim srno As String = ""

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection
            myCommand.Connection = myConnection

            sSqlCmd = " Select  gen_leadcomm_no('" & SqlText(ldcslno) & "','" & SqlText(mhcode) & "') from dual "
            myCommand.CommandText = sSqlCmd
            ' A NULL result arrives as DBNull and fails the implicit String conversion, which
            ' lands in the catch block and yields Nothing.
            srno = myCommand.ExecuteScalar


            myConnection.Close()

            Return srno
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            myConnection.Dispose()
        Finally
            myConnection.Dispose()
            myCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active lead types from MKLEADTYPE sorted by description; a non-empty argument
    ''' narrows the result to one exact LTC_CODE.
    ''' </summary>
    Public Function GetLeadType(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSqlCmd As String = ""
        Dim dt As DataTable
        Dim oUsergroups As New List(Of UserGroupDto)
        dt = New DataTable

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection

            myCommand.Connection = myConnection

            sSqlCmd = "    SELECT LTC_CODE  "
            sSqlCmd = sSqlCmd & "  , LTC_DESC "
            sSqlCmd = sSqlCmd & "  ,  LTC_ALIAS  "

            sSqlCmd = sSqlCmd & "    FROM MKLEADTYPE WHERE ( LTC_STATUS = 'Y' ) "

            If sFilterConditions.Length > 0 Then
                sSqlCmd = sSqlCmd & " AND LTC_CODE = '" & SqlText(sFilterConditions) & "'"
            End If

            sSqlCmd = sSqlCmd & "    ORDER BY LTC_DESC  ASC "

            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            myConnection.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function 'GetLeadType

    ''' <summary>
    ''' Returns active lead statuses from MKLEADSTATUS sorted by description, and unlike the other
    ''' lookups also returns LSC_COLOR; a non-empty argument narrows the result to one exact
    ''' LSC_CODE.
    ''' </summary>
    Public Function GetLeadStatus(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSqlCmd As String = ""
        Dim dt As DataTable
        Dim oUsergroups As New List(Of UserGroupDto)
        dt = New DataTable

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection

            myCommand.Connection = myConnection

            sSqlCmd = "    SELECT LSC_CODE  "
            sSqlCmd = sSqlCmd & "  , LSC_DESC "
            sSqlCmd = sSqlCmd & "  ,  LSC_ALIAS,LSC_COLOR  "

            sSqlCmd = sSqlCmd & "    FROM MKLEADSTATUS WHERE ( LSC_STATUS = 'Y' ) "

            If sFilterConditions.Length > 0 Then
                sSqlCmd = sSqlCmd & " AND LSC_CODE = '" & SqlText(sFilterConditions) & "'"
            End If

            sSqlCmd = sSqlCmd & "    ORDER BY LSC_DESC  ASC "

            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            myConnection.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function   'GetLeadStatus

    ''' <summary>
    ''' Returns active communication results from MKCOMMRESULT sorted by description; a non-empty
    ''' argument narrows the result to one exact CRC_CODE.
    ''' </summary>
    Public Function GetLeadResult(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSqlCmd As String = ""
        Dim dt As DataTable
        Dim oUsergroups As New List(Of UserGroupDto)
        dt = New DataTable

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection

            myCommand.Connection = myConnection

            sSqlCmd = "    SELECT CRC_CODE  "
            sSqlCmd = sSqlCmd & "  , CRC_DESC "
            sSqlCmd = sSqlCmd & "  ,  CRC_ALIAS  "

            sSqlCmd = sSqlCmd & "    FROM MKCOMMRESULT WHERE ( CRC_STATUS = 'Y' ) "

            If sFilterConditions.Length > 0 Then
                sSqlCmd = sSqlCmd & " AND CRC_CODE = '" & SqlText(sFilterConditions) & "'"
            End If

            sSqlCmd = sSqlCmd & "    ORDER BY CRC_DESC  ASC "

            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            myConnection.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function   'GetLeadresult

    ''' <summary>
    ''' Returns active communication purposes from MKCOMMPURPOSE sorted by description; a non-empty
    ''' argument narrows the result to one exact CPC_CODE.
    ''' </summary>
    Public Function GetLeadPurpose(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim myConnection As New OleDbConnection  'creating object for connection
        Dim myCommand As New OleDbCommand
        Dim sSqlCmd As String = ""
        Dim dt As DataTable
        Dim oUsergroups As New List(Of UserGroupDto)
        dt = New DataTable

        Try
            myConnection.ConnectionString = _AppSettings.GetConnectionString
            myConnection.Open()  'opening connection

            myCommand.Connection = myConnection

            sSqlCmd = "    SELECT CPC_CODE  "
            sSqlCmd = sSqlCmd & "  , CPC_DESC "
            sSqlCmd = sSqlCmd & "  ,  CPC_ALIAS  "

            sSqlCmd = sSqlCmd & "    FROM MKCOMMPURPOSE WHERE ( CPC_STATUS = 'Y' ) "

            If sFilterConditions.Length > 0 Then
                sSqlCmd = sSqlCmd & " AND CPC_CODE = '" & SqlText(sFilterConditions) & "'"
            End If

            sSqlCmd = sSqlCmd & "    ORDER BY CPC_DESC  ASC "

            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            myConnection.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function  'GetLeadPurpose

    ''' <summary>
    ''' Lists leads matching a caller-supplied condition, with code columns resolved to initcap
    ''' descriptions and dates as dd/mm/yyyy text; on any error it logs and returns Nothing instead
    ''' of throwing, so callers must check for Nothing.
    ''' </summary>
    Public Function LeadSearch(ByVal _Filter As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnector As New OleDbConnection  'creating object for connection
        Dim sSqlCmd As String = ""
        Dim dt As New DataTable

        Try
            myConnector.ConnectionString = _AppSettings.GetConnectionString
            myConnector.Open()  'opening connection

            myCommand.Connection = myConnector

            ' LeadFor shows 'Self' only when LDC_FOR is exactly 'P'; any other value, including
            ' NULL, shows 'Others'.
            sSqlCmd = " SELECT MKLEAD.LDC_NO,MKLEAD.LDC_SLNO,to_char(MKLEAD.LDD_DATE,'dd/mm/yyyy')LDD_DATE,  MKLEAD.LDC_PTNO PTNO, MKLEAD.ENC_REFPTNO REFPTNO,initcap(LDC_DESC)LDC_DESC ,case when MKLEAD.ldc_for='P' then 'Self' Else 'Others' End AS LeadFor,  "
            sSqlCmd = sSqlCmd & "   SALUTATION.SAC_ALIAS,initcap(LDC_PTNAME) LDC_PTNAME,  MKLEAD.LDC_FOR,initcap(MKLEAD.LDC_TITLE)LDC_TITLE,MKLEAD.US_CODE,NVL(USERS.USC_REALNAME,USERS.USC_NAME) USERNAME,LDC_LOPHONE, LDC_EMAIL,  "
            sSqlCmd = sSqlCmd & " (SELECT initcap(CTC_DESC) FROM MKCOMMtype WHERE MKCOMMtype.CTC_CODE = MKLEAD.CTC_CODE) CTC_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT initcap(LTC_DESC) FROM MKLEADTYPE WHERE MKLEADTYPE.LTC_CODE = MKLEAD.LTC_CODE) LTC_DESC,NVL(ENC_PTCONV,'N')ENC_PTCONV,to_char(MKLEAD.LDD_FDATE,'dd/mm/yyyy')LDD_FDATE,"
            ' A lead whose LSC_CODE is NULL or has no MKLEADSTATUS row shows the status 'Pending'.
            sSqlCmd = sSqlCmd & "   NVL((SELECT initcap(LSC_DESC) FROM MKLEADSTATUS WHERE MKLEADSTATUS.LSC_CODE = MKLEAD.LSC_CODE),'Pending') Status,ENC_CONVPTNO "
            ' SALUTATION is an inner join, so a lead whose sa_code has no salutation row is left
            ' out; USERS is outer-joined with (+), so a lead with no matching user still appears
            ' with a NULL USERNAME.
            sSqlCmd = sSqlCmd & "   FROM MKLEAD,users,SALUTATION "
            sSqlCmd = sSqlCmd & "    WHERE  MKLEAD.sa_code = salutation.sa_code    "
            sSqlCmd = sSqlCmd & "   AND MKLEAD.US_CODE=USERS.US_CODE(+) AND "

            ' _Filter is spliced verbatim after the trailing AND and is not escaped, so it must be
            ' a complete condition with any literals already quoted, for example MKLEAD.LDC_MHCODE
            ' = 'X'; an empty filter leaves a dangling AND, the query fails and Nothing is
            ' returned.
            sSqlCmd = sSqlCmd & _Filter
            ' Newest leads come first by entry date, with LDC_NO descending as the tie-breaker
            ' within the same date.
            sSqlCmd = sSqlCmd & "    ORDER BY MKLEAD.LDD_DATE desc ,MKLEAD.LDC_NO desc  "

            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            ' No explicit Close here: disposing the connection in Finally closes it.
            Return dt

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnector.Dispose()
        End Try

    End Function   'LeadSearch

    ''' <summary>
    ''' Returns the full stored record for the lead whose LDC_SLNO equals _Filter, with state,
    ''' nationality, region, relation and introduction-source descriptions; on any error it logs and
    ''' returns Nothing.
    ''' </summary>
    Public Function LeadDetails(ByVal _Filter As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnector As New OleDbConnection  'creating object for connection
        Dim sSqlCmd As String = ""
        Dim dt As New DataTable

        Try
            myConnector.ConnectionString = _AppSettings.GetConnectionString
            myConnector.Open()  'opening connection

            myCommand.Connection = myConnector

            sSqlCmd = " SELECT LDC_SLNO, LDC_NO, LDC_FOR, LDC_PTNO, LDC_PTNAME,"
            ' DOB and follow-up date come back as DD/MM/YYYY text, while LDD_DATE is returned as a
            ' database date value.
            sSqlCmd = sSqlCmd & "LDC_SEX, TO_CHAR(LDD_DOB,'DD/MM/YYYY')LDD_DOB,  LDN_YEARAGE,LDN_MONTHAGE,LDN_DAYAGE  , MKLEAD.SA_CODE, LDC_LOADD1, LDC_LOADD2,"
            sSqlCmd = sSqlCmd & "LDC_LOADD3, LDC_LOADD4, LDC_LOPIN, LDC_LOPHONE, ST_CODE, NC_CODE, RG_CODE, RE_CODE,"
            sSqlCmd = sSqlCmd & "LDC_EMAIL, LTC_CODE, LDC_TITLE, LDC_DESC, TO_CHAR(LDD_FDATE,'DD/MM/YYYY')LDD_FDATE, LDD_DATE,  IS_CODE,"
            sSqlCmd = sSqlCmd & "MKLEAD.US_CODE,  CTC_CODE, LDC_MHCODE, LDC_FINYEAR,ENC_REFPTNO,  "
            sSqlCmd = sSqlCmd & " (SELECT ST_DESC FROM STATE WHERE STATE.ST_CODE = MKLEAD.ST_CODE) ST_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT NCC_NATION FROM NATIONALITY WHERE NATIONALITY.NC_CODE = MKLEAD.NC_CODE) NCC_NATION,"
            sSqlCmd = sSqlCmd & " (SELECT RGC_DESC FROM REGION WHERE REGION.RG_CODE = MKLEAD.RG_CODE) RGC_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT REC_DESC FROM RELATION WHERE RELATION.RE_CODE = MKLEAD.RE_CODE) REC_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT IS_DESC FROM introductionsource WHERE introductionsource.IS_CODE = MKLEAD.IS_CODE) IS_DESC "

            sSqlCmd = sSqlCmd & "   FROM MKLEAD,SALUTATION        "
            ' Unlike LeadSearch and CommSearch, the argument here is a key value and is escaped
            ' and quoted; a lead whose SA_CODE has no SALUTATION row yields an empty table.
            sSqlCmd = sSqlCmd & "  WHERE  ( MKLEAD.LDC_SLNO = '" & SqlText(_Filter) & "' ) and    ( SALUTATION.SA_CODE = MKLEAD.SA_CODE)     "
            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            Return dt

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnector.Dispose()
        End Try

    End Function   'LeadDetails

    ''' <summary>
    ''' Lists communication entries matching a caller-supplied condition, with status, purpose,
    ''' result and type codes resolved to initcap descriptions; on any error it logs and returns
    ''' Nothing.
    ''' </summary>
    Public Function CommSearch(ByVal _Filter As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnector As New OleDbConnection  'creating object for connection
        Dim sSqlCmd As String = ""
        Dim dt As New DataTable

        Try
            myConnector.ConnectionString = _AppSettings.GetConnectionString
            myConnector.Open()  'opening connection

            myCommand.Connection = myConnector

            sSqlCmd = "SELECT  LCC_SLNO, LCC_NO, LDC_SLNO, LSC_CODE, CPC_CODE,CTC_CODE,"
            sSqlCmd = sSqlCmd & "CRC_CODE, to_char(LED_DATE,'dd/mm/yyyy')LED_DATE, MKLEADCOMMU.US_CODE, LCC_REMARK, LCC_MHCODE,NVL(USERS.USC_REALNAME,USERS.USC_NAME) USERNAME,"
            sSqlCmd = sSqlCmd & " (SELECT initcap(LSC_DESC) FROM MKLEADSTATUS WHERE MKLEADSTATUS.LSC_CODE = MKLEADCOMMU.LSC_CODE) LSC_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT initcap(CPC_DESC) FROM MKCommPURPOSE WHERE MKCommPURPOSE.CPC_CODE = MKLEADCOMMU.CPC_CODE) CPC_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT initcap(CRC_DESC) FROM MKCommRESULT WHERE MKCommRESULT.CRC_CODE = MKLEADCOMMU.CRC_CODE) CRC_DESC,"
            sSqlCmd = sSqlCmd & " (SELECT initcap(CTC_DESC) FROM MKCOMMtype WHERE MKCOMMtype.CTC_CODE = MKLEADCOMMU.CTC_CODE) CTC_DESC"
            sSqlCmd = sSqlCmd & "   FROM MKLEADCOMMU,users "
            ' Users are outer-joined, so entries whose US_CODE has no user row still appear; as in
            ' LeadSearch, _Filter must be a complete, already-quoted condition, for example
            ' LDC_SLNO = 'X', because it is appended after the trailing AND.
            sSqlCmd = sSqlCmd & "    WHERE  MKLEADCOMMU.US_CODE=USERS.US_CODE(+) AND    "
            sSqlCmd = sSqlCmd & _Filter
            ' The latest entries come first by LED_DATE, with LCC_NO descending within the same
            ' date.
            sSqlCmd = sSqlCmd & "    ORDER BY MKLEADCOMMU.LED_DATE desc ,MKLEADCOMMU.LCC_NO desc  "

            myCommand.CommandText = sSqlCmd

            Using odr As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(odr)
            End Using

            Return dt

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnector.Dispose()
        End Try

    End Function  'CommSearch

    'Doubles single quotes so that a value can stand inside an SQL string literal
    Private Shared Function SqlText(ByVal sValue As String) As String
        ' Turns O'Brien into O''Brien, so the value stays inside its surrounding quotes; only
        ' single quotes are handled, so it is meant for values placed inside '...' literals, not
        ' for bare numbers or whole conditions.
        Return Replace(sValue, "'", "''")
    End Function

#End Region

End Class
