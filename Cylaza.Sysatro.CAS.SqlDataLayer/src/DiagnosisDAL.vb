' Reads and writes diagnosis records (ICD codes) for outpatient consultations, direct bills,
' doctor favourites and the diagnosis logs, using OleDb and Oracle-style SQL. Each public method
' opens its own connection from AppSettings, builds SQL text, and binds values through Param. The
' Finally block disposes the command and connection. Save, SaveFavourite and SaveDirectICD run all
' their statements in one transaction, so a replaced set of rows is either fully written or rolled
' back. The only instance state is sClinicalUser; each method that puts it in front of a table
' name reads it from AppSettings first.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Public Class DiagnosisDAL
    ''' <summary>
    ''' Text placed directly in front of clinical table names such as OPDIAGNOSIS and
    ''' oppatientconsult. Methods overwrite it from AppSettings.GetClinicalUser on each call, so its
    ''' starting empty value is never used in a query.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb binds "?" placeholders by position, not by name. Each call appends one parameter and
    ''' returns the placeholder, so Param calls must run in the same order as their "?" marks appear
    ''' in the SQL text. Nothing is stored as DBNull so the column gets SQL NULL.
    ''' </summary>
    Private Shared Function Param(ByVal Command As OleDbCommand, ByVal Value As Object) As String
        Command.Parameters.AddWithValue("?", If(Value Is Nothing, DBNull.Value, Value))
        Return "?"
    End Function

    ''' <summary>
    ''' Replaces the whole diagnosis set of one outpatient consultation. It creates the consultation
    ''' if none exists and updates its free-text diagnosis. When CallFrom is "InsuranceDL" or
    ''' "EclaimDL" it also replaces the link-status row, and under extra conditions the patient
    ''' complaint. Returns True after commit. Any failure rolls back and throws a wrapped exception
    ''' rather than returning False.
    ''' </summary>
    Public Function Save(ByVal _DiagnosisDtoList As List(Of DiagnosisDto), ByVal _opConsultDto As OpConsultDto, Optional ByVal _datafrom As String = "", Optional ByVal ModuleName As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal CallFrom As String = "", Optional ByVal Complaints As String = "", Optional ByVal ChkCompVal As Integer = 0) As Boolean
        Dim sMySql As String = ""
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim OleDbTransaction As OleDbTransaction
        Dim OpConsultDto As New OpConsultDto
        Dim OpConsultDAL As New OpConsultDAL
        Dim j As Integer
        Dim sDo As String = ""
        sDo = ""
        Try
            ' The consultation lookup runs through OpConsultDAL before this method opens its own
            ' connection, so it is not part of the transaction started below.
            sClinicalUser = AppSettings.GetClinicalUser()
            OpConsultDto = OpConsultDAL.GetOpConsultation(_opConsultDto.VisitSlNo, _opConsultDto.PatientNo, _opConsultDto.DoctorCode, "N")
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            ' Every statement from here to Commit shares this transaction, including
            ' OpConsultDAL.Save, which receives the same connection and transaction. A new
            ' consultation therefore disappears again if a later diagnosis insert fails.
            OleDbTransaction = OleDbConnection.BeginTransaction()
            OleDbCommand.Transaction = OleDbTransaction

            ' An OpnKey of 0 from the lookup means no consultation exists for this visit, patient
            ' and doctor, so one is created. Otherwise the stored record is kept and only its
            ' OtherDiagnosis is taken from the caller.
            If OpConsultDto.OpnKey = 0 Then
                _opConsultDto = OpConsultDAL.Save(_opConsultDto, OleDbConnection, OleDbTransaction, _datafrom)
            Else
                OpConsultDto.OtherDiagnosis = _opConsultDto.OtherDiagnosis
                _opConsultDto = OpConsultDto
            End If
            ' This guards against OpConsultDAL.Save returning a record without a key. Without it,
            ' the delete and inserts below would use opn_key 0.
            If _opConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' Deleting every existing row for the consultation before inserting makes the call a
            ' full replace. Diagnoses left out of the list are removed, and saving the same list
            ' twice does not duplicate rows.
            sMySql = "Delete from " & sClinicalUser & "OPDIAGNOSIS where opn_key=" & _opConsultDto.OpnKey
            OleDbCommand.CommandText = sMySql
            OleDbCommand.ExecuteNonQuery()
            ' An empty list leaves the consultation with no diagnosis rows but still updates
            ' OPC_DIAGN and the optional tables below.
            For Each DiagnosisDto In _DiagnosisDtoList
                With DiagnosisDto
                    sMySql = " INSERT INTO " & sClinicalUser & "OPDIAGNOSIS (opn_key, "
                    sMySql &= " VSC_SLNO, "
                    sMySql &= " PT_NO, "
                    sMySql &= " DO_CODE, "
                    sMySql &= " odn_report, "
                    sMySql &= " Primary, "
                    sMySql &= " icd_code, "
                    sMySql &= " icc_Version, "
                    sMySql &= " EDT_DATE, "
                    sMySql &= " US_CODE,OPC_MHCODE,OPC_VERIFY,DATAFROM,OPC_VERIFYUSCODE,OPC_VERIFYDATE,PA_CODE) "
                    ' The consultation key is written into the SQL as a literal number. The nine
                    ' "?" marks that follow are bound in exactly the order of the Param calls on
                    ' these lines.
                    sMySql &= " VALUES (" & _opConsultDto.OpnKey & ", "
                    sMySql &= Param(OleDbCommand, _opConsultDto.VisitSlNo) & ", "
                    sMySql &= Param(OleDbCommand, _opConsultDto.PatientNo) & ", "
                    sMySql &= Param(OleDbCommand, _opConsultDto.DoctorCode) & ", "
                    sMySql &= Param(OleDbCommand, .Type) & ", "
                    sMySql &= Param(OleDbCommand, .Level) & ", "
                    sMySql &= Param(OleDbCommand, .ICD_Code) & ", "
                    sMySql &= Param(OleDbCommand, .ICD_Version) & ", "
                    sMySql &= "sysdate, "
                    ' The trailing comma leaves room for the verify-date expression built just
                    ' below, which is written as SQL text rather than as a parameter.
                    sMySql &= Param(OleDbCommand, .UserCode) & "," & Param(OleDbCommand, .MultiHospitalCode) & "," & Param(OleDbCommand, .ICD_Verify) & "," & Param(OleDbCommand, _datafrom) & ", " & Param(OleDbCommand, .verifyuscode) & ",  "
                    ' A DiagnosisDto with no verify date (the default Date) stores NULL in
                    ' OPC_VERIFYDATE.
                    If .verifydate <> Nothing Then
                        ' Combines the day/month/year of verifydate with the current clock time in
                        ' 24-hour form. This matches the hh24 pattern given to to_date, so the
                        ' stored value is the verify day at the moment of saving.
                        sMySql &= "  to_date('" & .verifydate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss')"
                    Else
                        sMySql &= " null"
                    End If
                    sMySql &= "," & Param(OleDbCommand, .PA_CODE) & " )"
                    ' Builds sDo as a comma-and-space separated list of the saved codes. For
                    ' example, codes X1, X2 and X3 give "X1, X2, X3". An empty list leaves it
                    ' empty. The list is written to DIAGNOLINKSTATUS.ICDCODES further down.
                    If sDo = "" Then
                        sDo &= .ICD_Code
                    Else
                        sDo &= ", " & .ICD_Code
                    End If
                    OleDbCommand.CommandText = sMySql
                    OleDbCommand.ExecuteNonQuery()
                    ' The same command object is reused for each row. Clearing the parameters
                    ' stops the next insert's placeholders from binding to the values of the row
                    ' just written.
                    OleDbCommand.Parameters.Clear()
                End With
            Next

            ' Writes the caller's OtherDiagnosis text, or the value copied in at the lookup step,
            ' into the consultation row. A Nothing value becomes NULL through Param.
            sMySql = " Update  " & sClinicalUser & "oppatientconsult set "
            sMySql &= "OPC_DIAGN =" & Param(OleDbCommand, _opConsultDto.OtherDiagnosis) & " "
            sMySql &= " Where OPN_KEY='" & _opConsultDto.OpnKey & "'"
            OleDbCommand.CommandText = sMySql
            OleDbCommand.ExecuteNonQuery()
            OleDbCommand.Parameters.Clear()

            ' Only the insurance and e-claim callers keep a DIAGNOLINKSTATUS row. It is removed
            ' and reinserted for this visit, doctor and module number, so at most one row per that
            ' combination is written here.
            If CallFrom = "InsuranceDL" Or CallFrom = "EclaimDL" Then
                sMySql = " delete from DIAGNOLINKSTATUS where VSC_SLNO = " & Param(OleDbCommand, _opConsultDto.VisitSlNo) & " AND DO_CODE=" & Param(OleDbCommand, _opConsultDto.DoctorCode) & " AND MODULESLNO=" & Param(OleDbCommand, ModuleNo) & " "
                OleDbCommand.CommandText = sMySql
                OleDbCommand.ExecuteNonQuery()
                OleDbCommand.Parameters.Clear()

                sMySql = " INSERT INTO DIAGNOLINKSTATUS(VSC_SLNO,DO_CODE,MODULESLNO,MODULE,BILLINGMODE,ICD_MARKED,ICDCODES,DSC_MHCODE) "
                ' BILLINGMODE 'D' and ICD_MARKED 'Y' are fixed literals. DSC_MHCODE comes from the
                ' "hoCode" session value, so this branch needs a current HTTP context with a
                ' session.
                sMySql &= " VALUES ( " & Param(OleDbCommand, _opConsultDto.VisitSlNo) & "," & Param(OleDbCommand, _opConsultDto.DoctorCode) & "," & Param(OleDbCommand, ModuleNo) & "," & Param(OleDbCommand, ModuleName) & ",'D','Y'," & Param(OleDbCommand, sDo) & "," & Param(OleDbCommand, HttpContext.Current.Session("hoCode")) & " )"
                OleDbCommand.CommandText = sMySql
                OleDbCommand.ExecuteNonQuery()
                OleDbCommand.Parameters.Clear()
            End If

            ' The complaint is replaced only for the insurance caller, with a non-empty Complaints
            ' string and ChkCompVal equal to 1. Any other combination leaves PATIENTCOMPLAINTS
            ' untouched.
            If CallFrom = "InsuranceDL" And Complaints <> "" And ChkCompVal = 1 Then

                sMySql = " SELECT MAX(PCN_SLNO) FROM PATIENTCOMPLAINTS "
                OleDbCommand.CommandText = sMySql

                ' MAX over an empty table returns NULL, so the first serial number becomes 0 + 1 =
                ' 1. If the highest PCN_SLNO is 41, the new row gets 42.
                If IsDBNull(OleDbCommand.ExecuteScalar) Then
                    j = 0
                Else
                    j = CInt(OleDbCommand.ExecuteScalar)
                End If

                ' The next number is computed before the old complaint rows are deleted, so
                ' deleting them cannot make the new number reuse one of theirs.
                j = j + 1

                ' Removes every complaint row for this visit, patient and doctor, so exactly one
                ' complaint row is left after the insert below.
                sMySql = " delete from PATIENTCOMPLAINTS where VSC_SLNO = " & Param(OleDbCommand, _opConsultDto.VisitSlNo) & " AND PT_NO=" & Param(OleDbCommand, _opConsultDto.PatientNo) & " AND DO_CODE = " & Param(OleDbCommand, _opConsultDto.DoctorCode) & " "
                OleDbCommand.CommandText = sMySql
                OleDbCommand.ExecuteNonQuery()
                OleDbCommand.Parameters.Clear()

                sMySql = " INSERT INTO PATIENTCOMPLAINTS(PCN_SLNO,PT_NO,VSC_SLNO,DO_CODE,PCC_PTYPE,PCC_COMPLAINTS,PCC_DATAFROM) "
                ' PCC_PTYPE is fixed as 'OP', and PCC_DATAFROM takes the same _datafrom value that
                ' was passed to the diagnosis rows.
                sMySql &= " VALUES('" & j & "'," & Param(OleDbCommand, _opConsultDto.PatientNo) & ", " & Param(OleDbCommand, _opConsultDto.VisitSlNo) & "," & Param(OleDbCommand, _opConsultDto.DoctorCode) & ","
                sMySql &= " 'OP'," & Param(OleDbCommand, Complaints) & "," & Param(OleDbCommand, _datafrom) & " )"
                OleDbCommand.CommandText = sMySql
                OleDbCommand.ExecuteNonQuery()
                OleDbCommand.Parameters.Clear()
            End If

            ' Nothing written in this call becomes visible to other connections until this commit.
            OleDbTransaction.Commit()
            OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction variable is still Nothing when the failure happens before
            ' BeginTransaction, for example in the consultation lookup or in opening the
            ' connection. That is why it is checked before rolling back.
            If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' A database error whose message names OPDIAGNOSIS_ICD is reported to callers as a
            ' primary key violation. Every other failure gets the generic message. The original
            ' exception is kept as the inner exception in both cases.
            If ex.Message.Contains("OPDIAGNOSIS_ICD") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Diagnosis.", ex)
            End If

        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches the ICD master list and returns a DataTable, typed as Object, or Nothing after
    ''' logging an error. Each row carries a row number ordered by description, a Favourite flag for
    ''' DoCode, and an IcdExcluded flag for the patient's scheme. Only codes whose version is listed
    ''' in Hospital and whose ICC_STATUS is 'Y' are returned.
    ''' </summary>
    Public Function GetItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal sIcdNameFilter As String = "", Optional ByVal sIcdCodeFilter As String = "", Optional ByVal nRows As Int32 = 0, Optional ByVal PtNo As String = "", Optional ByVal VisitNo As String = "", Optional ByVal ICD_Version As String = "", Optional ByVal OPIP As String = "", Optional ByVal EntryMode As String = "") As Object
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable

        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection

            ' The inner query is wrapped so that ROWNUM, added at the end, counts rows after the
            ' ORDER BY has been applied.
            sMySql = "Select * from ("
            sMySql &= " Select ROW_NUMBER() OVER (ORDER BY A.ICC_DESC) SLNO ,"
            sMySql &= " A.IC_CODE, A.ICC_DESC, A.ICC_ALIAS,A.ICC_REMARK,A.ICC_ORGICDCODE as IccOrgiCdCode,"
            ' Favourite is 'Y' when the outer join to dricd found a row for DoCode, and 'N'
            ' otherwise.
            sMySql &= " A.ICC_VERSION,decode(B.DO_CODE,null,'N','Y') Favourite,A.IT_CODE, "
            ' IcdExcluded is 'Y' when SCHEMEICDEXCLUSION holds this code for the scheme of the
            ' patient's visit or admission. NVL turns "no row" into 'N', and DECODE maps 'N' to
            ' 'N' and any found code to 'Y'. The inner sc_code lookup must match at most one row,
            ' because Oracle rejects a scalar subquery that returns more.
            sMySql &= " DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.IC_CODE AND SC_CODE="
            sMySql &= " (select sc_code from"
            ' The scheme source depends on the mode. OP without "Direct" reads visitdetl, OP with
            ' "Direct" reads VW_TOPUPBILLSDETAILS, and every other OPIP value, including empty,
            ' reads ipadmiss.
            If OPIP = "OP" And EntryMode <> "Direct" Then
                sMySql &= " visitdetl "
            ElseIf OPIP = "OP" And EntryMode = "Direct" Then
                sMySql &= " VW_TOPUPBILLSDETAILS "
            Else
                sMySql &= " ipadmiss "
            End If
            ' These three placeholders are bound in the order PtNo, VisitNo, DoCode. VisitNo is
            ' compared with vsc_slno for OP and with ip_no otherwise.
            sMySql &= "where pt_no=" & Param(OleDbCommand, PtNo) & " and"
            If OPIP = "OP" Then
                sMySql &= "  vsc_slno=" & Param(OleDbCommand, VisitNo)
            Else
                sMySql &= "  ip_no=" & Param(OleDbCommand, VisitNo)
            End If
            sMySql &= " and do_code=" & Param(OleDbCommand, DoCode) & ") AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded"

            sMySql &= " from icdscodes A, dricd B where "
            ' The (+) outer join keeps every ICD code even when the doctor has not marked it as a
            ' favourite. The DoCode bound on the third line of the join is the fourth parameter.
            sMySql &= " A.IC_CODE=B.IC_CODE(+) "
            sMySql &= " and A.ICC_VERSION=B.ICC_VERSION(+) "
            sMySql &= " and B.DO_CODE(+)=" & Param(OleDbCommand, DoCode) & " "
            ' Each space-separated word must appear in the description, in any order and ignoring
            ' case. "ACUTE OTITIS" becomes two LIKE tests, one for %ACUTE% and one for %OTITIS%,
            ' joined by AND. Two spaces in a row produce an empty word, whose %% pattern matches
            ' every row.
            If sIcdNameFilter.Length > 0 Then
                Dim sNameWords() As String = sIcdNameFilter.ToUpper.Split(" "c)
                sMySql &= " and  (upper(A.ICC_DESC) like " & Param(OleDbCommand, "%" & sNameWords(0) & "%")
                For k As Integer = 1 To sNameWords.Length - 1
                    sMySql &= " and upper(A.ICC_DESC) like " & Param(OleDbCommand, "%" & sNameWords(k) & "%")
                Next
                sMySql &= ") "
            End If
            If sIcdCodeFilter.Length > 0 Then
                ' The code filter is a case-insensitive prefix match. For example, "j0" matches
                ' codes starting with J0.
                sMySql &= " and upper(A.IC_CODE) like " & Param(OleDbCommand, sIcdCodeFilter.ToUpper & "%")
            End If
            ' bFavourites defaults to True, so a caller that passes a DoCode gets only that
            ' doctor's favourites unless it passes False. With an empty DoCode this filter is
            ' never added.
            If (bFavourites And DoCode.Length > 0) Then
                sMySql &= " and decode(B.DO_CODE,null,'N','Y')='Y' "
            End If
            If ICD_Version.Length > 0 Then
                ' The ICD_Version argument is compared with ICC_HOSPICD, not with ICC_VERSION.
                sMySql &= " and A.ICC_HOSPICD=" & Param(OleDbCommand, ICD_Version)
            End If
            sMySql &= " and A.ICC_VERSION in (Select HOC_ICD_VERSION from Hospital)"
            sMySql &= " And Nvl(ICC_STATUS,'N') = 'Y' "
            sMySql &= " order by A.ICC_DESC ) "
            ' nRows is written into the SQL as a literal, and 0 or less means no limit. With nRows
            ' = 20 the caller gets the first 20 codes by description.
            If (nRows > 0) Then
                sMySql &= " where rownum<=" & nRows
            End If
            OleDbCommand.CommandText = sMySql

            ' DataTable.Load copies every row before the reader is closed, so the table is still
            ' usable after the connection is disposed.
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads a patient's outpatient diagnoses, newest visit first, with ICD description, doctor
    ''' name, entering user, favourite flag, verify flag, scheme exclusion and present-on-admission
    ''' description. Returns Nothing after logging an error.
    ''' </summary>
    Public Function LoadDiagnosis(ByVal PatientNo As String, Optional ByVal OpnKey As Long = 0, Optional ByVal DoCode As String = "", Optional ByVal CallFrom As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable

        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection

            ' ICD_TYPE and ICD_LEVEL default to 2 when the stored report or primary value is NULL.
            sMySql = " Select A.OPN_KEY, A.VSC_SLNO, A.PT_NO, A.DO_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,A.ICD_CODE, nvl(A.PRIMARY,2) ICD_LEVEL,  "
            sMySql &= "A.ICC_VERSION ICD_VERSION, B.ICC_DESC ICD_DESC ,Initcap(NVL(F.SAC_ALIAS,'Dr.') ||' '|| C.DOC_NAME) DoctorName, D.VSD_DATE , "
            sMySql &= "A.US_CODE,Initcap(E.USC_NAME) UserName,initcap(E.USC_ALIAS) UserAlias,DGCAT_CODE,E.USC_REALNAME REALNAME "
            ' 'False' Removed and 'OP' Mod are constant columns added to every row.
            sMySql &= ",A.ICC_VERSION,'False' Removed, 'OP' Mod "
            ' Without a DoCode there is no dricd join, so every row gets favourite 'N'.
            If DoCode <> "" Then
                sMySql &= " ,decode(DR.do_code,null,'N','Y') favourite"
            Else
                sMySql &= " ,'N' favourite "
            End If
            sMySql &= ",NVL(OPC_VERIFY,'N')OPC_VERIFY, "
            sMySql &= " NVL(F.SAC_ALIAS,'Dr.') as DocSalutAlias, "

            ' The exclusion check follows the same pattern as GetItems, but it always uses
            ' visitdetl and takes each row's own visit and doctor. Its PatientNo placeholder is
            ' the first parameter.
            sMySql &= "  DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.ICD_CODE AND SC_CODE= "
            sMySql &= " (select sc_code from"
            sMySql &= " visitdetl "
            sMySql &= "where pt_no=" & Param(OleDbCommand, PatientNo) & " and"
            sMySql &= "  vsc_slno=A.VSC_SLNO"
            sMySql &= " and do_code=A.DO_CODE) AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded"

            ' For the insurance caller, one complaint text for the row's visit is added. ROWNUM =
            ' 1 picks a single row when several exist, and its PatientNo is bound as the second
            ' parameter.
            If CallFrom = "InsuranceDL" Then
                sMySql &= " ,NVL((SELECT PCC_COMPLAINTS FROM PATIENTCOMPLAINTS "
                sMySql &= " WHERE PATIENTCOMPLAINTS.VSC_SLNO = D.VSC_SLNO AND PATIENTCOMPLAINTS.PT_NO = " & Param(OleDbCommand, PatientNo) & " AND ROWNUM = 1),'') AS Complaints "
            End If


            sMySql &= " ,NVL(A.PA_CODE,'') PA_CODE "
            sMySql &= " ,POA.PAC_DESC PAC_DESC, "
            sMySql &= " B.ICC_ORGICDCODE "

            ' ICDSCODES, Doctor and visitdetl are inner joins, so a diagnosis whose code, doctor
            ' or visit has no match is left out. Salutation, Users and POAMASTER are outer joins,
            ' so those columns can be NULL.
            sMySql &= "   from  " & sClinicalUser & "OPDIAGNOSIS A,ICDSCODES B,Doctor C,visitdetl D,Users E,salutation F "
            If DoCode <> "" Then
                sMySql &= "  ,dricd DR  "
            End If
            sMySql &= " ,POAMASTER POA "
            sMySql &= " where A.ICD_CODE=B.IC_CODE and "
            sMySql &= "A.ICC_VERSION=B.ICC_VERSION "
            sMySql &= "and A.DO_CODE=C.DO_CODE  "
            sMySql &= "and A.DO_CODE=D.DO_CODE and "
            sMySql &= " A.DO_CODE=D.DO_CODE and "
            sMySql &= "A.VSC_SLNO=D.VSC_SLNO "
            sMySql &= " and c.sa_code=F.sa_code(+)" ' new added for da sa_code and salutation
            ' The DoCode placeholder must come after the complaint placeholder and before the
            ' final PatientNo, matching the order in which the Param calls are made.
            If DoCode <> "" Then
                sMySql &= "    AND A.ICD_CODE=DR.IC_CODE(+)  "
                sMySql &= " AND DR.DO_CODE(+)=" & Param(OleDbCommand, DoCode.Trim) & " "
            End If
            sMySql &= "and A.us_code=E.us_code(+) "
            sMySql &= "and A.PT_NO=" & Param(OleDbCommand, PatientNo) & " "

            ' For "EMRPRESC" the key filter is always applied, even when OpnKey is 0. For other
            ' callers a key of 0 or less returns every consultation of the patient.
            If CallFrom = "EMRPRESC" Then
                sMySql &= "and A.OPN_KEY=" & OpnKey & " "
            Else
                If OpnKey > 0 Then
                    sMySql &= "and A.OPN_KEY=" & OpnKey & " "
                End If
            End If
            sMySql &= " And A.PA_CODE=POA.PA_CODE(+) "
            sMySql &= "order by D.VSD_DATE desc "
            OleDbCommand.CommandText = sMySql

            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads diagnoses from a patient's recent consultations up to VisitDate. First it finds the
    ''' earliest of the last rowcount distinct consult dates, then it loads every diagnosis whose
    ''' visit date falls from the day before that date to the day after VisitDate. Returns Nothing
    ''' after logging an error.
    ''' </summary>
    Public Function LoadDiagnosis(ByVal PatientNumber As String, ByVal VisitDate As Date, Optional ByVal rowcount As Integer = 5) As DataTable
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Dim beforDate As Date
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection
            ' The inner query lists distinct consult dates on or before VisitDate, newest first.
            ' ROWNUM keeps the first rowcount of them and MIN picks the oldest. For dates 20, 14,
            ' 9 and 3 days back with rowcount 3, it keeps 20, 14 and 9 days back and returns the
            ' date 20 days back.
            sMySql = "  Select min(VSD_DATE) "
            sMySql &= " from "
            sMySql &= "( select  distinct VSD_DATE "
            sMySql &= "from "
            sMySql &= sClinicalUser & "oppatientconsult "
            sMySql &= "where VSD_DATE  IS NOT Null and "
            sMySql &= " VSD_DATE<=to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') And  PT_NO=" & Param(OleDbCommand, PatientNumber) & " order by VSD_DATE desc) "
            sMySql &= "where "
            sMySql &= "ROWNUM <=" & rowcount

            OleDbCommand.CommandText = sMySql
            ' When the patient has no consult on or before VisitDate, the result is DBNull and
            ' beforDate becomes the default Date value. The date range below then starts from that
            ' value.
            beforDate = IIf(IsDBNull(OleDbCommand.ExecuteScalar()), Nothing, OleDbCommand.ExecuteScalar())
            ' The second query reuses the command, so the parameter bound for the first query must
            ' be removed before new placeholders are added.
            OleDbCommand.Parameters.Clear()

            sMySql = " Select A.OPN_KEY, A.VSC_SLNO, A.PT_NO, A.DO_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,A.ICD_CODE, nvl(A.PRIMARY,2) ICD_LEVEL,  "
            sMySql &= "  DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.ICD_CODE AND SC_CODE= "
            sMySql &= " (select sc_code from"
            sMySql &= " visitdetl "
            sMySql &= "where pt_no=" & Param(OleDbCommand, PatientNumber) & " and"
            sMySql &= "  vsc_slno=A.VSC_SLNO"
            sMySql &= " and do_code=A.DO_CODE) AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded,"
            sMySql &= "A.ICC_VERSION ICD_VERSION, B.ICC_DESC ICD_DESC ,Initcap('Dr. ' || C.DOC_NAME) DoctorName, D.VSD_DATE , "
            ' The department comes from the doctor's speciality through two nested scalar lookups,
            ' and it is NULL when either lookup finds nothing.
            sMySql &= " (select dpc_desc from department where dp_code = (select dp_code from speciality where sp_code = C.sp_code)) Department, "
            sMySql &= "A.US_CODE,Initcap(E.USC_NAME) UserName,initcap(E.USC_ALIAS) UserAlias "
            sMySql &= " ,NVL(A.PA_CODE,'') PA_CODE "
            sMySql &= " ,POA.PAC_DESC PAC_DESC, "
            sMySql &= " B.ICC_ORGICDCODE "
            sMySql &= "from  " & sClinicalUser & "OPDIAGNOSIS A,ICDSCODES B,Doctor C,visitdetl D,Users E "
            sMySql &= " ,POAMASTER POA "
            sMySql &= " where A.ICD_CODE=B.IC_CODE and "
            sMySql &= "A.ICC_VERSION=B.ICC_VERSION "
            sMySql &= "and A.DO_CODE=C.DO_CODE and "
            ' The visit is joined on VSC_SLNO alone here, unlike the doctor-and-visit join used by
            ' the other LoadDiagnosis.
            sMySql &= "A.VSC_SLNO=D.VSC_SLNO "
            sMySql &= "and A.us_code=E.us_code(+) "
            sMySql &= " and A.PT_NO=" & Param(OleDbCommand, PatientNumber) & " "
            ' The range is widened by one day on each side of the computed dates. With beforDate
            ' on day D and VisitDate on day V, it covers 00:00 of D-1 through 23:59:59 of V+1.
            sMySql &= " And D.VSD_DATE between to_date('" & beforDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')-1 "
            sMySql &= " And to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')+1 "
            sMySql &= " And A.PA_CODE=POA.PA_CODE(+) "
            sMySql &= "order by D.VSD_DATE desc "
            OleDbCommand.CommandText = sMySql


            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Applies favourite flags for doctor and ICD pairs in one transaction. Each pair's dricd row
    ''' is removed, then added back with its version only when Favourite is True. An empty list
    ''' commits nothing and returns True. Failures roll back and throw a wrapped exception.
    ''' </summary>
    Public Function SaveFavourite(ByVal _DiagnosisDtoList As List(Of DiagnosisDto)) As Boolean
        Dim sMySql As String = ""
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim OleDbTransaction As OleDbTransaction

        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            OleDbTransaction = OleDbConnection.BeginTransaction()
            OleDbCommand.Transaction = OleDbTransaction

            For Each DiagnosisDTO In _DiagnosisDtoList
                With DiagnosisDTO
                    ' Deleting first makes the insert below idempotent, and it means an unticked
                    ' favourite is simply removed.
                    sMySql = "Delete from dricd where DO_CODE=" & Param(OleDbCommand, .Do_Code) & " AND IC_CODE= " & Param(OleDbCommand, .ICD_Code)
                    OleDbCommand.CommandText = sMySql
                    OleDbCommand.ExecuteNonQuery()
                    OleDbCommand.Parameters.Clear()
                    If DiagnosisDTO.Favourite = True Then
                        sMySql = " INSERT INTO dricd "
                        sMySql &= "( IC_CODE,DO_CODE,ICC_VERSION)"
                        sMySql &= " VALUES(" & Param(OleDbCommand, DiagnosisDTO.ICD_Code) & "," & Param(OleDbCommand, DiagnosisDTO.Do_Code)
                        sMySql &= "," & Param(OleDbCommand, DiagnosisDTO.ICD_Version) & ") "
                        OleDbCommand.CommandText = sMySql
                        OleDbCommand.ExecuteNonQuery()
                        OleDbCommand.Parameters.Clear()

                        ' Besides the favourite link, ICC_ORGICDCODE is overwritten with the DTO's
                        ' IccOrigCdCode in every icdscodes row with that IC_CODE, whatever its
                        ' version.
                        sMySql = " UPDATE icdscodes set "
                        sMySql &= " ICC_ORGICDCODE=" & Param(OleDbCommand, DiagnosisDTO.IccOrigCdCode)
                        sMySql &= " WHERE IC_CODE=" & Param(OleDbCommand, DiagnosisDTO.ICD_Code)
                        OleDbCommand.CommandText = sMySql
                        OleDbCommand.ExecuteNonQuery()
                        OleDbCommand.Parameters.Clear()
                    End If
                End With
            Next
            OleDbTransaction.Commit()
            OleDbConnection.Close()
            Return True
        Catch ex As Exception
            If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Diagnosis Favourite.", ex)
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's stored age as years, months and days, each defaulting to 0 when NULL.
    ''' The table is empty when no patient has that number, and Nothing is returned after an error.
    ''' </summary>
    Public Function GetPatAge(ByVal _PtNo As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            sMySql = "Select "
            sMySql &= " NVL(PTN_YEARAGE,0)PTN_YEARAGE , "
            sMySql &= " NVL(PTN_MONTHAGE, 0) PTN_MONTHAGE ,  "
            sMySql &= " NVL (PTN_DAYAGE, 0) PTN_DAYAGE   "
            sMySql &= " From patient where pt_no=" & Param(OleDbCommand, _PtNo) & "   "
            OleDbCommand.CommandText = sMySql
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when SCHEMEICDEXCLUSION lists the code for the scheme of the given visit (OP)
    ''' or admission (any other OPIP), limited to versions listed in Hospital. An error is logged
    ''' and returns False, the same answer as "not excluded".
    ''' </summary>
    Public Function CheckIfExcludedICD(ByVal IcdCode As String, Optional ByVal ptNo As String = "", Optional ByVal VisitNo As String = "", Optional ByVal doCode As String = "", Optional ByVal OPIP As String = "") As Boolean
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            sMySql = " SELECT IC_CODE FROM SCHEMEICDEXCLUSION "
            sMySql &= " WHERE IC_CODE = " & Param(OleDbCommand, IcdCode) & " AND SC_CODE =(SELECT sc_code FROM "
            ' The OPIP test is made twice: once to choose the table and once to choose the key
            ' column. Both choices must agree, so vsc_slno is only used with visitdetl and ip_no
            ' only with ipadmiss.
            If OPIP = "OP" Then
                sMySql &= " visitdetl "
            Else
                sMySql &= " ipadmiss "
            End If
            sMySql &= " WHERE pt_no = " & Param(OleDbCommand, ptNo) & " AND "
            If OPIP = "OP" Then
                sMySql &= "  vsc_slno=" & Param(OleDbCommand, VisitNo)
            Else
                sMySql &= "  ip_no=" & Param(OleDbCommand, VisitNo)

            End If
            sMySql &= " AND do_code = " & Param(OleDbCommand, doCode) & ") "
            sMySql &= " AND  iCC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital ) "
            OleDbCommand.CommandText = sMySql
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            ' Only whether any row came back matters; the code values themselves are not read.
            If DataTable.Rows.Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks ICDPROC for active (IPC_STATUS 'Y') mappings between any code in the list and the
    ''' procedure PdCode. When checkCount is True the procedure filter is dropped, and the answer
    ''' becomes whether any active mapping exists for the codes at all.
    ''' </summary>
    Public Function CheckIfProcMappedToICD(ByVal IcdCodeList As List(Of String), ByVal PdCode As String, Optional ByVal checkCount As Boolean = False) As Boolean
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim iLoop As Integer = 0
        Dim strloop As String
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            sMySql = " SELECT ICDPROC.IC_CODE, ICDPROC.PD_CODE "
            sMySql &= "  FROM ICDPROC "
            sMySql &= " WHERE IPC_STATUS = 'Y' AND IC_CODE IN "
            sMySql &= "("

            ' Builds one placeholder per code, separated by commas. Three codes give "(?,?,?)". An
            ' empty list leaves "IN ()", which Oracle rejects, so the error is logged and False is
            ' returned.
            For Each strloop In IcdCodeList
                If iLoop = 0 Then
                    sMySql &= Param(OleDbCommand, strloop)
                    iLoop = 1
                Else
                    sMySql &= "," & Param(OleDbCommand, strloop)
                End If
            Next
            sMySql &= ") "
            ' When checkCount is True, PdCode is never bound, so its value is ignored.
            If checkCount = False Then
                sMySql &= " AND PD_CODE = " & Param(OleDbCommand, PdCode)
            End If
            OleDbCommand.CommandText = sMySql
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            If DataTable.Rows.Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists OPDIAGNOSIS_LOG entries with patient name, ICD description, user and
    ''' present-on-admission description, newest entry first. Every filter is optional and added
    ''' only when given. Returns Nothing after logging an error.
    ''' </summary>
    Public Function OPDiagnosisLogList(Optional ByVal PatientNo As String = "", _
                                       Optional ByVal PatientName As String = "", Optional ByVal VisitNo As String = "", _
                                       Optional ByVal DoCode As String = "", Optional ByVal FromDate As Date = Nothing, _
                                       Optional ByVal ToDate As Date = Nothing) As Object
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim sTmp As String = ""

        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection
            ' The salutation alias has its dots removed and ". " appended before the name. For
            ' example, "MR." becomes "MR", then "MR. " plus the name, and initcap gives "Mr. "
            ' followed by the name.
            sMySql = " SELECT A.PT_NO,initcap(replace(salutation.sac_alias,'.','') || '. ' || B.PTC_PtName) PTC_PTNAME,A.ICD_CODE,C.ICC_DESC,A.ODN_REPORT,A.PRIMARY,A.EDT_DATE,A.ENT_DATE,A.US_CODE,D.USC_NAME,NVL(A.PA_CODE,'') PA_CODE,POA.PAC_DESC PAC_DESC "
            sMySql &= " FROM PATIENT B,salutation,ICDSCODES C,USERS D, " & sClinicalUser & "OPDIAGNOSIS_LOG A "
            sMySql &= " ,POAMASTER POA "
            ' PATIENT, USERS and salutation are inner joins, so log rows whose patient, user or
            ' salutation is missing are not listed. The ICD description is an outer join and may
            ' be NULL.
            sMySql &= " WHERE A.PT_NO = B.PT_NO AND A.ICD_CODE = C.IC_CODE(+) AND A.US_CODE = D.US_CODE AND B.sa_code = salutation.sa_code"
            sMySql &= " AND A.ICC_VERSION=C.ICC_VERSION(+)  "
            If VisitNo <> "" Then
                sMySql &= " AND A.VSC_SLNO = " & Param(OleDbCommand, VisitNo) & " "
            End If
            If DoCode <> "" Then
                sMySql &= " AND A.DO_CODE = " & Param(OleDbCommand, DoCode) & " "
            End If
            ' Patient number and name are substring matches, and the name match ignores case. For
            ' example, "123" matches any patient number containing 123.
            If PatientNo <> "" Then
                sMySql &= " AND A.PT_NO like " & Param(OleDbCommand, "%" & PatientNo & "%") & " "
            End If
            If PatientName <> "" Then
                sMySql &= " AND UPPER(B.PTC_PTNAME) like " & Param(OleDbCommand, "%" & PatientName.ToUpper & "%") & " "
            End If
            ' The date filter applies only when both dates are set, meaning later than the default
            ' Date. It covers whole days, from 00:00:00 of FromDate to 23:59:59 of ToDate.
            If FromDate > Nothing And ToDate > Nothing Then
                sMySql &= " AND A.ENT_DATE BETWEEN "
                sMySql &= " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sMySql &= " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            sMySql &= " And A.PA_CODE=POA.PA_CODE(+) "
            sMySql &= " order by A.ENT_DATE desc,B.PTC_PTNAME "
            OleDbCommand.CommandText = sMySql

            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using

            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists IPDIAGNOSIS_LOG entries with patient name, ICD description and user, filtered the same
    ''' way as OPDiagnosisLogList. No ORDER BY is added, so row order is whatever the database
    ''' returns. Returns Nothing after logging an error.
    ''' </summary>
    Public Function IPDiagnosisLogList(Optional ByVal PatientNo As String = "", _
                                       Optional ByVal PatientName As String = "", Optional ByVal IPNo As String = "", _
                                       Optional ByVal DoCode As String = "", Optional ByVal FromDate As Date = Nothing, _
                                       Optional ByVal ToDate As Date = Nothing) As Object
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection
            ' This log uses ENTRY_DATE and ICD_VERSION, where the outpatient log uses ENT_DATE and
            ' ICC_VERSION, and it has no present-on-admission columns.
            sMySql = " SELECT A.PT_NO,initcap(replace(salutation.sac_alias,'.','') || '. ' || B.PTC_PtName) PTC_PTNAME,A.ICD_CODE,C.ICC_DESC,A.ODN_REPORT,A.PRIMARY,A.ENTRY_DATE,A.US_CODE,D.USC_NAME "
            sMySql &= " FROM PATIENT B,salutation,ICDSCODES C,USERS D, " & sClinicalUser & "IPDIAGNOSIS_LOG A "
            sMySql &= " WHERE A.PT_NO = B.PT_NO AND A.ICD_CODE = C.IC_CODE(+) AND A.US_CODE = D.US_CODE AND B.sa_code = salutation.sa_code "
            sMySql &= " AND A.ICD_VERSION=C.ICC_VERSION(+)  "
            ' The IPNo argument is compared with the log's VSC_SLNO column.
            If IPNo <> "" Then
                sMySql &= " AND A.VSC_SLNO = " & Param(OleDbCommand, IPNo) & " "
            End If
            If DoCode <> "" Then
                sMySql &= " AND A.DO_CODE = " & Param(OleDbCommand, DoCode) & " "
            End If
            If PatientNo.Length > 0 Then
                sMySql &= " AND A.PT_NO like " & Param(OleDbCommand, "%" & PatientNo & "%") & " "
            End If
            If PatientName.Length > 0 Then
                sMySql &= "AND UPPER(B.PTC_PTNAME) like " & Param(OleDbCommand, "%" & PatientName.ToUpper & "%")
            End If
            ' This is the same whole-day range as in the outpatient log, but it is applied to
            ' ENTRY_DATE.
            If FromDate > Nothing And ToDate > Nothing Then
                sMySql &= " AND A.ENTRY_DATE BETWEEN "
                sMySql &= " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sMySql &= " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            OleDbCommand.CommandText = sMySql

            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using

            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the diagnosis set attached to a directly billed module entry and bill, then
    ''' replaces the matching DIAGNOLINKSTATUS row, all in one transaction. Returns True after
    ''' commit. On failure it rolls back and logs, does not rethrow, and falls through to return the
    ''' default False.
    ''' </summary>
    Public Function SaveDirectICD(ByVal _DiagnosisDtoList As List(Of DiagnosisDto), ByVal _opConsultDto As OpConsultDto, _
                                  ByVal ModuleName As String, ByVal ModuleNo As String, ByVal BillNo As String, ByVal BillDate As String) As Boolean
        Dim sMySql As String = ""
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim OleDbTransaction As OleDbTransaction
        Dim OpConsultDto As New OpConsultDto
        Dim OpConsultDAL As New OpConsultDAL
        Dim sOtherDiag As String = ""
        Dim sDo As String = ""
        sDo = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            sOtherDiag = _opConsultDto.OtherDiagnosis.Replace("'", "''")
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbCommand.Connection = OleDbConnection
            OleDbTransaction = OleDbConnection.BeginTransaction()
            OleDbCommand.Transaction = OleDbTransaction

            ' Removing every row for this module, module number and bill first makes the inserts a
            ' full replace of that bill's codes.
            sMySql = "DELETE FROM OPBILLDIAGNOSIS WHERE MODULES = " & Param(OleDbCommand, ModuleName) & " AND MODULESLNO = " & Param(OleDbCommand, ModuleNo) & " AND BILLNO = " & Param(OleDbCommand, BillNo) & "  "
            OleDbCommand.CommandText = sMySql
            OleDbCommand.ExecuteNonQuery()
            OleDbCommand.Parameters.Clear()

            For Each DiagnosisDto In _DiagnosisDtoList
                With DiagnosisDto
                    sMySql = " INSERT INTO OPBILLDIAGNOSIS "
                    sMySql &= " (MODULES, "
                    sMySql &= " MODULESLNO, "
                    sMySql &= " ICD_CODE, "
                    sMySql &= " PT_NO, "
                    sMySql &= " BILLNO, "
                    sMySql &= " BILLDATE, "
                    sMySql &= " ODN_REPORT, "
                    sMySql &= " ODN_PRINCIPAL, "
                    sMySql &= " ENT_DATE, "
                    sMySql &= " US_CODE,PTN_DAYAGE,PTN_MONTHAGE,PTN_YEARAGE,ODC_MHCODE,PA_CODE) "
                    sMySql &= " VALUES (" & Param(OleDbCommand, ModuleName) & ", "
                    sMySql &= Param(OleDbCommand, ModuleNo) & ", "
                    sMySql &= Param(OleDbCommand, .ICD_Code) & ", "
                    sMySql &= Param(OleDbCommand, _opConsultDto.PatientNo) & ", "
                    sMySql &= Param(OleDbCommand, BillNo) & ", "
                    ' BillDate must be text in the form day/month/year followed by a 12-hour time
                    ' and an AM or PM marker, or to_date fails and the whole save rolls back.
                    sMySql &= " to_date(" & Param(OleDbCommand, BillDate) & ",'dd/MM/yyyy hh:mi:ss AM'), "
                    ' Type, Level and the three age parts are converted to strings before binding,
                    ' so the database converts them to the column types itself.
                    sMySql &= Param(OleDbCommand, CStr(.Type)) & ", "
                    sMySql &= Param(OleDbCommand, CStr(.Level)) & ", "
                    sMySql &= "sysdate, "
                    ' The patient's day, month and year age are copied from the consultation DTO
                    ' onto each diagnosis row. ODC_MHCODE comes from the "hoCode" session value,
                    ' which LoadDirectICD later filters on.
                    sMySql &= Param(OleDbCommand, .UserCode) & "," & Param(OleDbCommand, CStr(_opConsultDto.DayAge)) & "," & Param(OleDbCommand, CStr(_opConsultDto.MonthAge)) & "," & Param(OleDbCommand, CStr(_opConsultDto.YearAge)) & "," & Param(OleDbCommand, HttpContext.Current.Session("hoCode")) & "," & Param(OleDbCommand, .PA_CODE) & ")"
                    ' This builds the same comma-and-space code list as in Save, here for the
                    ' link-status row written below.
                    If sDo = "" Then
                        sDo &= .ICD_Code
                    Else
                        sDo &= ", " & .ICD_Code
                    End If
                    OleDbCommand.CommandText = sMySql
                    OleDbCommand.ExecuteNonQuery()
                    OleDbCommand.Parameters.Clear()
                End With
            Next

            ' Unlike Save, the link row is keyed by doctor and module number only, with no visit
            ' number, and VSC_SLNO is left out of the insert.
            sMySql = " delete from DIAGNOLINKSTATUS where DO_CODE=" & Param(OleDbCommand, _opConsultDto.DoctorCode) & " AND MODULESLNO=" & Param(OleDbCommand, ModuleNo) & " "
            OleDbCommand.CommandText = sMySql
            OleDbCommand.ExecuteNonQuery()
            OleDbCommand.Parameters.Clear()

            sMySql = " INSERT INTO DIAGNOLINKSTATUS(DO_CODE,MODULESLNO,MODULE,BILLINGMODE,ICD_MARKED,ICDCODES,DSC_MHCODE) "
            sMySql &= " VALUES ( " & Param(OleDbCommand, _opConsultDto.DoctorCode) & "," & Param(OleDbCommand, ModuleNo) & "," & Param(OleDbCommand, ModuleName) & ",'D','Y'," & Param(OleDbCommand, sDo) & "," & Param(OleDbCommand, HttpContext.Current.Session("hoCode")) & " )"
            OleDbCommand.CommandText = sMySql
            OleDbCommand.ExecuteNonQuery()
            OleDbCommand.Parameters.Clear()

            OleDbTransaction.Commit()
            OleDbConnection.Close()
            Return True

        Catch ex As Exception
            ' Because this block does not rethrow, callers see only a False result, and the cause
            ' is available only in the log file.
            If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the codes saved by SaveDirectICD for one module entry and bill, restricted to the
    ''' session's "hoCode", ordered by ICD_LEVEL. Returns Nothing after logging an error.
    ''' </summary>
    Public Function LoadDirectICD(ByVal PatientNo As String, ByVal DoCode As String, ByVal ModuleName As String, ByVal ModuleNo As String, ByVal BillNo As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection

            sMySql = " Select DISTINCT A.ICD_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,nvl(A.ODN_PRINCIPAL,2) ICD_LEVEL, "
            ' IcdExcluded here comes from the ICD master's own ICC_ICDEXCLUDE column, not from the
            ' scheme lookup used elsewhere. OPC_VERIFY is always 'N', so the columns line up with
            ' the consultation loads.
            sMySql &= " B.ICC_DESC ICD_DESC,B.ICC_VERSION ICD_VERSION,decode(DR.do_code,null,'N','Y') favourite,NVL(B.ICC_ICDEXCLUDE,'N') IcdExcluded, "
            sMySql &= " 'N' OPC_VERIFY,"
            sMySql &= " NVL(A.PA_CODE,'') PA_CODE,POA.PAC_DESC PAC_DESC"
            sMySql &= " from OPBillDiagnosis A,ICDSCODES B,DRICD DR "
            sMySql &= " ,POAMASTER POA "
            ' Parameters are bound in this order: ModuleNo, ModuleName, BillNo, the optional
            ' PatientNo, DoCode, then hoCode. This follows the order of the placeholders in the
            ' text.
            sMySql &= " where MODULESLNO=" & Param(OleDbCommand, ModuleNo) & " and MODULES=" & Param(OleDbCommand, ModuleName) & " AND BILLNO = " & Param(OleDbCommand, BillNo) & " "
            If PatientNo <> "" Then
                sMySql &= " AND A.PT_NO = " & Param(OleDbCommand, PatientNo) & " "
            End If
            sMySql &= " AND A.ICD_CODE = B.IC_CODE "
            sMySql &= " AND A.ICD_CODE = DR.IC_CODE(+) "
            sMySql &= " AND DR.DO_CODE(+) = " & Param(OleDbCommand, DoCode.Trim) & " "
            ' Rows saved under a different "hoCode" session value are not returned, even for the
            ' same bill.
            sMySql &= " AND A.ODC_MHCODE = " & Param(OleDbCommand, HttpContext.Current.Session("hoCode")) & " "
            sMySql &= " And A.PA_CODE=POA.PA_CODE(+) "
            ' ICD_LEVEL is the NVL of ODN_PRINCIPAL with 2, so rows with no principal value sort
            ' as level 2.
            sMySql &= " order by ICD_LEVEL "
            OleDbCommand.CommandText = sMySql
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the patient's direct-bill diagnoses from other module entries and bills under the
    ''' session's "hoCode", with a favourite flag for DoCode. Returns Nothing after logging an
    ''' error.
    ''' </summary>
    Public Function LoadPreviousDirectICD(ByVal PatientNo As String, ByVal DoCode As String, ByVal ModuleNo As String, ByVal BillNo As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection

            ' BILLDATE is returned under the name VSD_DATE, the same column name the consultation
            ' loads use for the visit date.
            sMySql = " Select DISTINCT A.BILLDATE VSD_DATE, A.ICD_CODE,nvl(A.ODN_REPORT,2) ICD_TYPE,nvl(A.ODN_PRINCIPAL,2) ICD_LEVEL, "
            sMySql &= " B.ICC_DESC ICD_DESC,B.ICC_VERSION ICD_VERSION,decode(DR.do_code,null,'N','Y') favourite,NVL(B.ICC_ICDEXCLUDE,'N') IcdExcluded, "
            sMySql &= " 'N' OPC_VERIFY,"
            sMySql &= " NVL(A.PA_CODE,'') PA_CODE,POA.PAC_DESC PAC_DESC"
            sMySql &= " from OPBillDiagnosis A,ICDSCODES B, DRICD DR "
            sMySql &= " ,POAMASTER POA "
            ' A row is left out if either its module number equals ModuleNo or its bill number
            ' equals BillNo, so both must differ for a row to be listed.
            sMySql &= " where MODULESLNO <>" & Param(OleDbCommand, ModuleNo) & " AND BILLNO <> " & Param(OleDbCommand, BillNo)
            sMySql &= " AND A.PT_NO = " & Param(OleDbCommand, PatientNo)
            sMySql &= " AND A.ICD_CODE = B.IC_CODE "
            sMySql &= " AND A.ICD_CODE = DR.IC_CODE(+) "
            ' The hoCode placeholder appears before the DoCode placeholder in the text, and the
            ' Param calls are made in that same order.
            sMySql &= " AND A.ODC_MHCODE = " & Param(OleDbCommand, HttpContext.Current.Session("hoCode")) & " "
            sMySql &= " And A.PA_CODE=POA.PA_CODE(+) "
            sMySql &= "AND DR.DO_CODE(+) = " & Param(OleDbCommand, DoCode.Trim) & " "
            sMySql &= " order by ICD_LEVEL "
            OleDbCommand.CommandText = sMySql
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's earlier free-text diagnoses (OPC_DIAGN) with visit date and doctor
    ''' name, newest first. Consultations with no text, or whose doctor has no Doctor row, are left
    ''' out. Returns Nothing after logging an error.
    ''' </summary>
    Public Function LoadPreviousOtherDiag(ByVal PatientNo As String, ByVal nOpnKey As Long) As DataTable
        Dim AppSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim DataTable As New DataTable
        Dim sMySql As String = ""
        Dim sTmp As String = ""
        Try
            OleDbConnection.ConnectionString = AppSettings.GetConnectionString()
            OleDbConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            OleDbCommand.Connection = OleDbConnection
            sMySql = " Select OPC_DIAGN,VSD_DATE,DOC_NAME from " & sClinicalUser & "Oppatientconsult,Doctor "
            sMySql &= " where Oppatientconsult.do_code=Doctor.do_code and pt_no=" & Param(OleDbCommand, PatientNo) & " "
            ' With a positive nOpnKey, only consultations whose key is lower than it are listed.
            ' With 0 or less, every consultation of the patient is listed.
            If nOpnKey > 0 Then
                sMySql &= " and opn_key<" & nOpnKey
            End If
            sMySql &= " and OPC_DIAGN is not null order by vsd_date desc"
            OleDbCommand.CommandText = sMySql
            Using Reader = OleDbCommand.ExecuteReader
                DataTable.Load(Reader)
            End Using
            OleDbConnection.Close()
            Return DataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
End Class
