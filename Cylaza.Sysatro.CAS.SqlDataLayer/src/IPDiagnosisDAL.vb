' Provides data access for diagnosis records. It rewrites and deletes the ICD-coded rows in
' IPDIAGNOSIS and the free-text DIAGNOSIS column of ippatientconsult, searches ICDSCODES, keeps
' per-doctor favourite codes in dricd, and reads diagnosis history back as DataTables. Each method
' builds Oracle SQL text, opens its own OleDbConnection from AppSettings.GetConnectionString, and
' releases it through Using. Only the three writing methods, Save, SaveFavourite and
' DeleteDiagnosis, run inside an OleDbTransaction. Save relies on IPConsultDAL to find or create
' the consultation whose OpnKey ties diagnosis rows together, and several readers join on that
' same key. Readers log failures through AppSettings.SaveTextToFile and return Nothing (or 0),
' while writers log, roll back and rethrow wrapped exceptions.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Public Class IPDiagnosisDAL
    ''' <summary>
    ''' Prefix placed directly in front of table names in the SQL text. Each method that puts it
    ''' into SQL first reloads it from AppSettings.GetClinicalUser, so the field is instance state
    ''' shared between calls on the same object rather than per-call input.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Replaces all IPDIAGNOSIS rows of one consultation with the non-removed entries of
    ''' _DiagnosisDtoList and writes the free-text diagnosis, all in one transaction. It returns
    ''' True on success and otherwise throws.
    ''' </summary>
    Public Function Save(_DiagnosisDtoList As List(Of DiagnosisDto), _IPConsultDto As IPConsultDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _IPConsultDAL As IPConsultDAL
        Dim _IPConsultDto2 As IPConsultDto
        Dim _oleDbTransaction As OleDbTransaction
        _IPConsultDAL = New IPConsultDAL
        _IPConsultDto2 = New IPConsultDto
        Dim sDiagnosis As String
        Const sMETHOD_NAME As String = "Save"
        Dim _ClsDbFunctions As New ClassDbFunctions
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim sSql As String = ""
            Try
                sClinicalUser = _AppSettings.GetClinicalUser()
                ' Doubles single quotes because sDiagnosis is spliced inside a quoted SQL literal
                ' in the final UPDATE; e.g. patient's becomes patient''s, which Oracle reads back
                ' as a single quote.
                sDiagnosis = _IPConsultDto.IPOthrDiagnosis.Replace("'", "''")
                ' Looks up an existing consultation for the same visit, patient, doctor and date
                ' before the connection opens. This method's connection and transaction are not
                ' passed to that call, so the lookup runs outside the transaction below.
                _IPConsultDto2 = _IPConsultDAL.GetIPConsultation(_IPConsultDto.VisitSlNo, _IPConsultDto.PatientNo, _IPConsultDto.DoctorCode, _IPConsultDto.VisitDate, _IPConsultDto.CVSlno, _IPConsultDto.TRSlno, Date.MinValue)
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                _oleDbCommand.Connection = _oleDbConnection
                ' The transaction covers the optional consultation insert, the delete, every
                ' insert and the update, so a failure at any step leaves all of them undone.
                _oleDbTransaction = _oleDbConnection.BeginTransaction
                _oleDbCommand.Transaction = _oleDbTransaction
                ' A consultation is found or created only when there is something to record: at
                ' least one list entry (removed entries count here) or non-empty free text. When
                ' both are empty this block is skipped, and the caller's OpnKey is used as given
                ' for the delete and update.
                If _DiagnosisDtoList.Count <> 0 Or _IPConsultDto.IPOthrDiagnosis <> "" Then
                    ' A key of 0 from the lookup means no consultation exists yet, so one is
                    ' inserted on this connection and transaction. Otherwise the fetched DTO
                    ' replaces the caller's, and its OpnKey, VisitSlNo, PatientNo and DoctorCode
                    ' feed the rows below.
                    If _IPConsultDto2.OpnKey = 0 Then
                        _IPConsultDto = _IPConsultDAL.Save(_IPConsultDto, _oleDbConnection, _oleDbTransaction)
                    Else
                        _IPConsultDto = _IPConsultDto2
                    End If
                    ' Catches a consultation save that came back without a key; throwing sends
                    ' control to the Catch, which rolls back.
                    If _IPConsultDto.OpnKey = 0 Then
                        Throw New Exception("Failed to Save IPConsultation.")
                    End If
                End If
                ' Clears every existing row for the key first, so the loop acts as a full
                ' replacement: an entry left out of the list, or flagged Removed, ends up deleted.
                sSql = "Delete from " & sClinicalUser & "IPDIAGNOSIS where opn_key=" & _IPConsultDto.OpnKey
                _oleDbCommand.CommandText = sSql
                _oleDbCommand.ExecuteNonQuery()
                For Each _DiagnosisDto As DiagnosisDto In _DiagnosisDtoList
                    With _DiagnosisDto
                        ' Removed entries need no delete of their own, since the statement above
                        ' already cleared them.
                        If .Removed = True Then
                            Continue For
                        End If
                        ' OleDb binds parameters by position, not by name, so each AddWithValue
                        ' must follow the order of the ? marks in the text. Clearing first stops
                        ' the previous row's values from taking the leading positions.
                        _oleDbCommand.Parameters.Clear()
                        sSql = " INSERT INTO " & sClinicalUser & "IPDIAGNOSIS (opn_key, "
                        sSql &= " VSC_SLNO, "
                        sSql &= " PT_NO, "
                        sSql &= " DO_CODE, "
                        sSql &= " odn_report, "
                        sSql &= " Primary, "
                        sSql &= " icd_code, "
                        sSql &= " icD_Version, "
                        sSql &= " US_CODE,Dg_CODE,DGCAT_CODE) "
                        ' OpnKey, Type, Level and the Dg_CODE number are concatenated as literals,
                        ' while the string fields are bound as parameters. Null strings are sent
                        ' as empty strings via If(x, "").
                        sSql &= " VALUES (" & _IPConsultDto.OpnKey & ", "
                        sSql &= "?, "
                        _oleDbCommand.Parameters.AddWithValue("?", If(_IPConsultDto.VisitSlNo, ""))
                        sSql &= "?, "
                        _oleDbCommand.Parameters.AddWithValue("?", If(_IPConsultDto.PatientNo, ""))
                        sSql &= "?, "
                        _oleDbCommand.Parameters.AddWithValue("?", If(_IPConsultDto.DoctorCode, ""))
                        sSql &= "" & .Type & ", "
                        sSql &= "" & .Level & ", "
                        sSql &= "?, "
                        _oleDbCommand.Parameters.AddWithValue("?", If(.ICD_Code, ""))
                        sSql &= "?, "
                        _oleDbCommand.Parameters.AddWithValue("?", If(.ICD_Version, ""))
                        sSql &= "?,"
                        _oleDbCommand.Parameters.AddWithValue("?", If(.UserCode, ""))
                        ' Dg_CODE gets the numeric part of the ICD code. Val reads leading digits
                        ' and stops at the first other character, then Math.Round to zero places
                        ' applies banker's rounding. E.g. "12.6X" gives 12.6 then 13, "2.5" gives
                        ' 2, and a code starting with a letter such as "A09" gives 0.
                        sSql &= "" & CType(Math.Round(Val(.ICD_Code), 0), String) & ","
                        sSql &= "?) "
                        _oleDbCommand.Parameters.AddWithValue("?", If(.CatCode, ""))
                        _oleDbCommand.CommandText = sSql
                        _oleDbCommand.ExecuteNonQuery()
                    End With
                Next
                _oleDbCommand.Parameters.Clear()
                ' Runs whether or not any coded rows were inserted, so the DIAGNOSIS column ends
                ' up holding the caller's IPOthrDiagnosis text once the escaping is undone by the
                ' database.
                sSql = " Update  " & sClinicalUser & "IPpatientconsult set "
                sSql &= "DIAGNOSIS ='" & sDiagnosis & "' "
                sSql &= " Where OPN_KEY='" & _IPConsultDto.OpnKey & "'"
                _oleDbCommand.CommandText = sSql
                _oleDbCommand.ExecuteNonQuery()
                _oleDbTransaction.Commit()
                _oleDbConnection.Close()
                Return True
            Catch _Exception As Exception
                ' The transaction variable is still Nothing if the failure came before
                ' BeginTransaction, for example while loading the consultation or opening the
                ' connection, hence the check.
                If _oleDbTransaction IsNot Nothing Then _oleDbTransaction.Rollback()
                ' Logs the class and method name, the message and the current web request's raw
                ' URL.
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                ' Checks the database message for the IPDIAGNOSIS_ICD name and turns that case
                ' into a key-violation message. Every other failure gets the generic message, and
                ' the original is kept as InnerException in both cases.
                If _Exception.Message.Contains("IPDIAGNOSIS_ICD") Then
                    Throw New Exception("Primary Key Violation Found.", _Exception)
                End If
                Throw New Exception("Failed to Save Diagnosis.", _Exception)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Searches ICD codes by description words, code prefix and version, flagging the doctor's
    ''' favourites. It returns a DataTable, or Nothing after logging a failure; there is no declared
    ''' return type, so callers receive it as Object.
    ''' </summary>
    Public Function GetItems(Optional DoCode As String = "", Optional bFavourites As Boolean = True, Optional sIcdNameFilter As String = "", Optional sIcdCodeFilter As String = "", Optional nRows As Integer = 0, Optional ICD_Version As String = "")
        Dim _AppSettings As New AppSettings
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _DataTable As New DataTable
            Dim sSql As String = ""
            Dim sExcludeGenericTypes As String = ""
            Try

                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection

                ' The inner query numbers rows by description with ROW_NUMBER and left-joins dricd
                ' on code, version and the given doctor using Oracle (+) syntax, so Favourite is
                ' 'Y' only where that doctor has the code saved. The outer select exists so ROWNUM
                ' can cut the already-ordered result.
                sSql = "Select * from ("
                sSql &= " Select ROW_NUMBER() OVER (ORDER BY A.ICC_DESC) SLNO ,"
                sSql &= " A.IC_CODE, A.ICC_DESC, A.ICC_ALIAS,A.ICC_REMARK,"
                sSql &= " A.ICC_VERSION,decode(B.DO_CODE,null,'N','Y') Favourite "
                sSql &= "from icdscodes A, dricd B where "
                sSql &= " A.IC_CODE=B.IC_CODE(+) "
                sSql &= " and A.ICC_VERSION=B.ICC_VERSION(+) "
                sSql &= " and B.DO_CODE(+)=? "
                ' Bound first because its ? is the first marker in the text; the filters below add
                ' their parameters in the same order as their markers appear.
                _oleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
                ' Each space-separated word must appear somewhere in the upper-cased description,
                ' with all words combined by AND inside one parenthesised group. E.g. "acute
                ' renal" adds like '%ACUTE%' and like '%RENAL%'. Two spaces in a row yield an
                ' empty word and a '%%' pattern.
                If sIcdNameFilter.Length > 0 Then
                    Dim sIcdNameWords As String() = sIcdNameFilter.ToUpper().Split(" "c)
                    sSql &= " and  (upper(A.ICC_DESC) like ?"
                    _oleDbCommand.Parameters.AddWithValue("?", "%" & sIcdNameWords(0) & "%")
                    For nWord As Integer = 1 To sIcdNameWords.Length - 1
                        sSql &= " and upper(A.ICC_DESC) like ?"
                        _oleDbCommand.Parameters.AddWithValue("?", "%" & sIcdNameWords(nWord) & "%")
                    Next
                    sSql &= ") "
                End If
                ' The code filter is an upper-cased prefix match: "j1" becomes 'J1%'.
                If sIcdCodeFilter.Length > 0 Then
                    sSql &= " and upper(A.IC_CODE) like ?"
                    _oleDbCommand.Parameters.AddWithValue("?", sIcdCodeFilter.ToUpper() & "%")
                End If

                ' Keeps only rows the outer join matched; it applies only when bFavourites is True
                ' and DoCode is non-empty.
                If bFavourites = True And DoCode.Length > 0 Then
                    sSql &= " and decode(B.DO_CODE,null,'N','Y')='Y' "
                End If
                ' Without an explicit version, codes are limited to the versions listed in
                ' Hospital.HOC_ICD_VERSION.
                If ICD_Version.Length > 0 Then
                    sSql &= " and A.ICC_VERSION=?"
                    _oleDbCommand.Parameters.AddWithValue("?", ICD_Version)
                Else
                    sSql &= " and A.ICC_VERSION in (Select HOC_ICD_VERSION from Hospital)"
                End If
                sSql &= " order by A.ICC_DESC ) "
                ' An nRows of 0 or less returns every match. A positive value keeps the first
                ' nRows in description order, e.g. 20 returns the first 20 alphabetically.
                If nRows > 0 Then
                    sSql &= " where rownum<=" & nRows
                End If
                _oleDbCommand.CommandText = sSql
                Using _OleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _DataTable.Load(_OleDbDataReader)
                End Using
                _oleDbConnection.Close()
                Return _DataTable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns one patient's ICD-coded diagnoses joined to code text, doctor, consultation date and
    ''' user, optionally narrowed to one consultation key or one VSC_SLNO. Each row is flagged with
    ''' its favourite state for DoCode and with whether the code is excluded under the patient's
    ''' admission scheme.
    ''' </summary>
    Public Function LoadDiagnosis(PatientNo As String, Optional OpnKey As Long = 0, Optional IpDate As Date? = Nothing, Optional DoCode As String = "", Optional IPNo As String = "", Optional SetSqlOrderBy As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "LoadDiagnosis"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _Datatable As New DataTable
            Dim sSql As String = ""
            Dim sFields As String = ""
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection
                ' NVL makes missing ODN_REPORT and PRIMARY values read as 2 in ICD_TYPE and
                ' ICD_LEVEL.
                sSql = " Select A.OPN_KEY, A.VSC_SLNO, A.PT_NO, A.DO_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,A.ICD_CODE, nvl(A.PRIMARY,2) ICD_LEVEL,  "
                ' DoctorName puts the salutation alias, or 'Dr.' when the doctor has none, before
                ' the name, all in Initcap.
                sSql &= " B.ICC_DESC ICD_DESC , D.VSD_DATE,Initcap(NVL(F.SAC_ALIAS,'Dr.') ||' '|| C.DOC_NAME) DoctorName,A.ICD_VERSION,DGCAT_CODE ,D.diagnosis,A.US_CODE UserCode "
                sSql &= " ,B.ICC_VERSION,decode(DR.do_code,null,'N','Y') favourite,'IP' Mod,"
                ' IcdExcluded is 'Y' when SCHEMEICDEXCLUSION lists this code for the scheme of the
                ' admission matching patient, VSC_SLNO and doctor, with a version from Hospital.
                ' No match becomes 'N' via NVL, and DECODE maps 'N' to 'N' and anything else to
                ' 'Y'.
                sSql &= "  DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.ICD_CODE AND SC_CODE= "
                sSql &= " (select sc_code from"
                sSql &= " ipadmiss "
                sSql &= "where pt_no=? "
                ' This is the first ? in the statement, inside the select list, so PatientNo is
                ' bound first. The DoCode, PatientNo and IPNo parameters then follow in text
                ' order, so moving this column means moving this parameter too.
                _oleDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
                sSql &= " AND ipadmiss.IP_NO = D.VSC_SLNO"
                sSql &= " and ipadmiss.do_code=A.DO_CODE) AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded"

                ' Users, salutation and dricd are outer-joined, so a missing user, salutation or
                ' favourite does not drop the row. Doctor and ippatientconsult are inner joins, as
                ' is the code match to ICDSCODES.
                sSql &= "  from  " & sClinicalUser & "IPDIAGNOSIS A,ICDSCODES B,Doctor C," & sClinicalUser & " ippatientconsult D,Users E,salutation F"
                sSql &= "  ,dricd DR  "
                sSql &= " where A.ICD_CODE=B.IC_CODE and "
                sSql &= " A.ICD_VERSION=B.ICC_VERSION(+) AND "
                sSql &= " A.DO_CODE=C.DO_CODE and "
                sSql &= " A.OPN_KEY=D.OPN_KEY "
                sSql &= " and c.sa_code=F.sa_code(+)"
                sSql &= "    AND A.ICD_CODE=DR.IC_CODE(+)  "
                sSql &= " AND DR.DO_CODE(+)=? "
                ' DoCode is trimmed before binding; a value matching no dricd row leaves every
                ' favourite 'N'.
                _oleDbCommand.Parameters.AddWithValue("?", DoCode.Trim())
                sSql &= "and A.us_code=E.us_code(+) "
                sSql &= "and A.PT_NO=? "
                _oleDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))

                ' An OpnKey of 0 or less means all consultations.
                If OpnKey > 0 Then
                    sSql &= "and A.OPN_KEY=" & OpnKey & " "
                End If

                If IPNo <> "" Then
                    sSql &= "and  A.VSC_SLNO=? "
                    _oleDbCommand.Parameters.AddWithValue("?", IPNo)
                End If
                ' Only the exact upper-case string "DESC" reverses the order; any other value
                ' sorts oldest date first.
                If SetSqlOrderBy = "DESC" Then
                    sSql &= "order by D.VSD_DATE DESC "
                Else
                    sSql &= "order by D.VSD_DATE  "
                End If

                _oleDbCommand.CommandText = sSql
                Using _oleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _Datatable.Load(_oleDbDataReader)
                End Using
                _oleDbConnection.Close()
                Return _Datatable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns a patient's diagnoses from the last rowcount distinct consultation dates up to
    ''' VisitDate, newest first. It takes two queries: the first finds where the window starts and
    ''' the second fetches the rows in it.
    ''' </summary>
    Public Function LoadDiagnosis(PatientNumber As String, VisitDate As Date, Optional rowcount As Integer = 5) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _VSD_DATE As Date
        Const sMETHOD_NAME As String = "LoadDiagnosis"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _Datatable As New DataTable
            Dim sSql As String = ""
            Dim sFields As String = ""
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection
                ' Takes distinct dates up to VisitDate, newest first, and keeps the first rowcount
                ' of them with ROWNUM, which applies after the inner ORDER BY. It then returns the
                ' earliest of those. E.g. dates 1, 3, 5 and 7 Jan, VisitDate 6 Jan and rowcount 2
                ' give candidates 5 and 3 Jan, so the result is 3 Jan.
                sSql = "  Select min(VSD_DATE) "
                sSql = sSql & " from "
                sSql = sSql & "( select  distinct VSD_DATE "
                sSql = sSql & "from "
                sSql = sSql & sClinicalUser & "ippatientconsult "
                sSql = sSql & "where VSD_DATE  IS NOT Null and "
                ' Dates go in as invariant dd/MM/yyyy with a matching to_date mask, so local date
                ' settings do not change their meaning; VisitDate's time of day is dropped here.
                sSql = sSql & " VSD_DATE<=to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') And  PT_NO=?"
                _oleDbCommand.Parameters.AddWithValue("?", If(PatientNumber, ""))
                sSql = sSql & " order by VSD_DATE desc) "
                sSql = sSql & "where "
                sSql = sSql & "ROWNUM <=" & rowcount
                _oleDbCommand.CommandText = sSql

                Dim _MinVsdDate As Object = _oleDbCommand.ExecuteScalar
                ' MIN over no rows returns a single NULL, surfacing as DBNull. In that case the
                ' empty table is returned, and Using still closes the connection.
                If _MinVsdDate Is Nothing OrElse IsDBNull(_MinVsdDate) Then Return _Datatable
                _VSD_DATE = CType(_MinVsdDate, Date)

                ' Clears the first query's parameter before the command is reused; otherwise it
                ' would occupy the first position.
                _oleDbCommand.Parameters.Clear()
                sSql = " Select A.OPN_KEY, A.VSC_SLNO, A.PT_NO, A.DO_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,A.ICD_CODE, nvl(A.PRIMARY,2) ICD_LEVEL,  "
                sSql &= " B.ICC_DESC ICD_DESC ,Initcap('Dr. ' || C.DOC_NAME) DoctorName, D.VSD_DATE , "
                sSql &= "A.US_CODE,Initcap(E.USC_NAME) UserName,initcap(E.USC_ALIAS) UserAlias "
                sSql &= "from  " & sClinicalUser & "IPDIAGNOSIS A,ICDSCODES B,Doctor C," & sClinicalUser & " IPPATIENTCONSULT D,Users E "
                sSql &= " where A.ICD_CODE=B.IC_CODE and "
                sSql &= " A.DO_CODE=C.DO_CODE and "
                sSql &= "A.OPN_KEY=D.OPN_KEY "
                sSql &= "and A.us_code=E.us_code(+) "

                sSql = sSql & " and A.PT_NO=? "
                _oleDbCommand.Parameters.AddWithValue("?", If(PatientNumber, ""))
                ' The range widens by a day on each side. With the example above it runs from 2
                ' Jan 00:00 to 7 Jan 23:59:59 (the end of 6 Jan plus one day).
                sSql = sSql & " And D.VSD_DATE between to_date('" & _VSD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')-1 "
                sSql = sSql & " And to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')+1 "
                sSql &= "order by D.VSD_DATE desc "
                _oleDbCommand.CommandText = sSql
                Using _oleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _Datatable.Load(_oleDbDataReader)
                End Using
                _oleDbConnection.Close()
                Return _Datatable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' For each DTO, deletes the doctor's dricd row for that code and re-inserts it when Favourite
    ''' is True, so each entry switches favourite state on or off without leaving two rows. All
    ''' entries commit together or none do, and an empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveFavourite(_DiagnosisDtoList As List(Of DiagnosisDto)) As Boolean
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "SaveFavourite"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim sSql As String = ""
            Dim _oleDbTransaction As OleDbTransaction
            Try
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                _oleDbCommand.Connection = _oleDbConnection
                _oleDbTransaction = _oleDbConnection.BeginTransaction
                _oleDbCommand.Transaction = _oleDbTransaction
                For Each _DiagnosisDto As DiagnosisDto In _DiagnosisDtoList
                    With _DiagnosisDto
                        _oleDbCommand.Parameters.Clear()
                        ' The delete matches doctor and code only, not ICC_VERSION, so a favourite
                        ' for the same code under another version is removed as well.
                        sSql = "Delete from dricd where DO_CODE=? AND IC_CODE= ?"
                        _oleDbCommand.Parameters.AddWithValue("?", If(_DiagnosisDto.Do_Code, ""))
                        _oleDbCommand.Parameters.AddWithValue("?", If(_DiagnosisDto.ICD_Code, ""))
                        _oleDbCommand.CommandText = sSql
                        _oleDbCommand.ExecuteNonQuery()
                        ' A cleared Favourite stops after the delete, which is how a favourite is
                        ' taken away.
                        If .Favourite = True Then
                            _oleDbCommand.Parameters.Clear()
                            sSql = " INSERT INTO dricd "
                            sSql &= "( IC_CODE,DO_CODE,ICC_VERSION)"
                            sSql &= " VALUES(?,?,?) "
                            _oleDbCommand.Parameters.AddWithValue("?", If(_DiagnosisDto.ICD_Code, ""))
                            _oleDbCommand.Parameters.AddWithValue("?", If(_DiagnosisDto.Do_Code, ""))
                            _oleDbCommand.Parameters.AddWithValue("?", If(_DiagnosisDto.ICD_Version, ""))
                            _oleDbCommand.CommandText = sSql
                            _oleDbCommand.ExecuteNonQuery()
                        End If
                    End With
                Next
                _oleDbTransaction.Commit()
                _oleDbConnection.Close()
                Return True
            Catch _Exception As Exception
                If _oleDbTransaction IsNot Nothing Then _oleDbTransaction.Rollback()
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Throw New Exception("Failed to Save Diagnosis Favourite.", _Exception)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reads dricd rows filtered by doctor, by ICD code or by both, comparing trimmed inputs; with
    ''' neither given, every row is returned. The three conditions are mutually exclusive, so at
    ''' most one WHERE clause is added.
    ''' </summary>
    Public Function GetDocFavoriteDiagnosis(Optional DoCode As String = "", Optional IC_CODE As String = "", Optional _Filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "GetDocFavoriteDiagnosis"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _Datatable As New DataTable
            Dim sSql As String = ""
            Dim sFields As String = ""
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sSql = " select  * from   dricd"

                If IC_CODE.Trim().Length > 0 And DoCode.Trim().Length <= 0 Then
                    sSql = sSql & " where  IC_CODE=? "
                    _oleDbCommand.Parameters.AddWithValue("?", IC_CODE.Trim())
                End If

                If IC_CODE.Trim().Length <= 0 And DoCode.Trim().Length > 0 Then
                    sSql = sSql & " where DO_CODE=? "
                    _oleDbCommand.Parameters.AddWithValue("?", DoCode.Trim())
                End If

                If IC_CODE.Trim().Length > 0 And DoCode.Trim().Length > 0 Then
                    sSql = sSql & " where DO_CODE=? AND IC_CODE=? "
                    _oleDbCommand.Parameters.AddWithValue("?", DoCode.Trim())
                    _oleDbCommand.Parameters.AddWithValue("?", IC_CODE.Trim())
                End If

                ' _Filter is appended as raw SQL text after trimming, so it must form a valid
                ' continuation of the statement built so far.
                If _Filter.Trim().Length > 0 Then
                    sSql += _Filter.Trim()
                End If

                _oleDbCommand.Connection = _oleDbConnection
                _oleDbCommand.CommandText = sSql
                Using _oleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _Datatable.Load(_oleDbDataReader)
                End Using
                _oleDbConnection.Close()
                Return _Datatable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the IPDIAGNOSIS rows for the given VSC_SLNO whose primary column equals 1; an empty
    ''' table means no such row exists.
    ''' </summary>
    Public Function CheckPrincipalDiagnosis(IpNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "LoadDiagnosis"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _Datatable As New DataTable
            Dim sSql As String = ""
            Dim sFields As String = ""
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection
                sSql = "select * from " & sClinicalUser & "IPDIAGNOSIS where vsc_slno=?"
                _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))
                sSql = sSql & " and primary=1"
                _oleDbCommand.CommandText = sSql
                Using _oleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _Datatable.Load(_oleDbDataReader)
                End Using
                _oleDbConnection.Close()
                Return _Datatable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the highest opn_key among IPDIAGNOSIS rows for the given VSC_SLNO and patient, with
    ''' NVL turning "no rows" into 0. A failure is logged and also returns 0, so a 0 result covers
    ''' both cases.
    ''' </summary>
    Public Function GetLastDiagnosis(patientNo As String, IpNo As String) As Long
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "GetLastDiagnosis"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim sSql As String = ""
            Dim _IpOpnKey As Long = 0
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection
                sSql = "select nvl(max(opn_key),0) opnKey from " & sClinicalUser & "IPDIAGNOSIS where vsc_slno=?"
                _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))
                sSql = sSql & " and pt_no=?"
                _oleDbCommand.Parameters.AddWithValue("?", If(patientNo, ""))
                _oleDbCommand.CommandText = sSql

                _IpOpnKey = CType(_oleDbCommand.ExecuteScalar, Long)
                Return _IpOpnKey
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return 0
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Lists each consultation for the patient and VSC_SLNO that has coded rows or free-text
    ''' diagnosis. Results come newest consultation key first, with lower ICD_LEVEL values first
    ''' within each key, e.g. level 1 before the NVL default of 2.
    ''' </summary>
    Public Function GetAllDiagnosis(IpNo As String, patientNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "GetAllDiagnosis"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _Datatable As New DataTable
            Dim sSql As String = ""
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection
                sSql = "   SELECT D.OPN_KEY,"
                sSql &= " A.VSC_SLNO,"
                sSql &= " A.PT_NO,"
                sSql &= " A.DO_CODE,"
                sSql &= " NVL (A.ODN_REPORT, 2) ICD_TYPE,"
                sSql &= " A.ICD_CODE,"
                sSql &= " NVL (A.PRIMARY, 2) ICD_LEVEL,"
                sSql &= " B.ICC_DESC ICD_DESC,"
                sSql &= " D.VSD_DATE,"
                sSql &= " InitCap(C.doc_name) DoctorName,"
                sSql &= " A.ICD_VERSION,"
                sSql &= " DGCAT_CODE,"
                sSql &= " B.ICC_VERSION,"
                sSql &= " B.ICC_ORGICDCODE,"
                sSql &= " D.diagnosis,InitCap(NVL(USERS.USC_REALNAME,USERS.USC_NAME)) USERNAME"
                sSql &= " FROM " & sClinicalUser & "IPDIAGNOSIS A,"
                sSql &= "     ICDSCODES B,"
                sSql &= "     Doctor C,"
                sSql &= "     " & sClinicalUser & "ippatientconsult D ,USERS   "
                sSql &= "    WHERE     A.ICD_CODE = B.IC_CODE(+)"
                sSql &= "         AND A.ICD_VERSION=B.ICC_VERSION(+) "
                ' The doctor is taken from the consultation row, not from the diagnosis row.
                sSql &= "          AND D.DO_CODE = C.DO_CODE"
                ' Driving from ippatientconsult with IPDIAGNOSIS outer-joined keeps consultations
                ' that have only free text. Such rows carry null code columns and ICD_LEVEL 2.
                sSql &= "          AND A.OPN_KEY(+)= D.OPN_KEY"
                sSql &= "         AND D.PT_NO = ?"
                _oleDbCommand.Parameters.AddWithValue("?", If(patientNo, ""))
                sSql &= "          AND D.VSC_SLNO = ?"
                _oleDbCommand.Parameters.AddWithValue("?", If(IpNo, ""))
                sSql &= "          AND (A.ICD_CODE is not null or D.diagnosis is not null) "
                ' USERS is inner-joined on the diagnosis row's user, falling back to the
                ' consultation's user, so a row whose resolved user is absent from USERS is left
                ' out. USERNAME prefers USC_REALNAME over USC_NAME.
                sSql &= "          AND NVL(A.US_CODE,D.US_CODE)=USERS.US_CODE"
                sSql &= "         ORDER BY D.opn_key DESC,ICD_LEVEL ASC"
                _oleDbCommand.CommandText = sSql
                Using _oleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _Datatable.Load(_oleDbDataReader)
                End Using
                Return _Datatable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Removes one ICD code from one consultation key in its own transaction; deleting an absent
    ''' code affects no rows and still returns True. Failures are logged, rolled back and rethrown
    ''' with the same two messages Save uses.
    ''' </summary>
    Public Function DeleteDiagnosis(OpnKey As Long, ICD_Code As String) As Boolean
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "DeleteDiagnosis"
        Dim _ClsDbFunctions As New ClassDbFunctions
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim sSql As String = ""
            Dim _oleDbTransaction As OleDbTransaction
            Try
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                _oleDbCommand.Connection = _oleDbConnection
                _oleDbTransaction = _oleDbConnection.BeginTransaction
                _oleDbCommand.Transaction = _oleDbTransaction

                sSql = "DELETE FROM " & sClinicalUser & "IPDIAGNOSIS WHERE "
                sSql = sSql & " OPN_KEY=" & OpnKey & " AND ICD_CODE=?"
                _oleDbCommand.Parameters.AddWithValue("?", If(ICD_Code, ""))
                _oleDbCommand.CommandText = sSql
                _oleDbCommand.ExecuteNonQuery()
                _oleDbTransaction.Commit()
                _oleDbConnection.Close()
                Return True
            Catch _Exception As Exception
                If _oleDbTransaction IsNot Nothing Then _oleDbTransaction.Rollback()
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                If _Exception.Message.Contains("IPDIAGNOSIS_ICD") Then
                    Throw New Exception("Primary Key Violation Found.", _Exception)
                End If
                Throw New Exception("Failed to Save Diagnosis.", _Exception)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the free-text DIAGNOSIS, visit date and doctor name from the patient's consultations
    ''' that have such text, newest date first. A positive nOpnKey keeps only keys numerically below
    ''' it, e.g. 105 keeps keys up to 104, while 0 keeps them all.
    ''' </summary>
    Public Function LoadPreviousIPOtherDiag(PatientNo As String, nOpnKey As Long) As DataTable
        Dim _AppSettings As New AppSettings
        Const sMETHOD_NAME As String = "LoadPreviousIPOtherDiag"
        Using _oleDbConnection As New OleDbConnection, _oleDbCommand As New OleDbCommand
            Dim _Datatable As New DataTable
            Dim sSql As String = ""
            Dim sFields As String = ""
            Try
                _oleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
                _oleDbConnection.Open()
                sClinicalUser = _AppSettings.GetClinicalUser()
                _oleDbCommand.Connection = _oleDbConnection
                sSql = " Select DIAGNOSIS,VSD_DATE,DOC_NAME from " & sClinicalUser & "Ippatientconsult,Doctor "
                sSql = sSql & " where Ippatientconsult.do_code=Doctor.do_code and pt_no=? "
                _oleDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
                If nOpnKey > 0 Then
                    sSql = sSql & " and opn_key<" & nOpnKey & ""
                End If
                sSql = sSql & " and Ippatientconsult.DIAGNOSIS is not null order by vsd_date desc"

                _oleDbCommand.CommandText = sSql
                Using _oleDbDataReader As OleDbDataReader = _oleDbCommand.ExecuteReader
                    _Datatable.Load(_oleDbDataReader)
                End Using
                _oleDbConnection.Close()
                Return _Datatable
            Catch _Exception As Exception
                _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _Exception.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, _Exception, "", "")
                Return Nothing
            End Try
        End Using
    End Function

End Class
