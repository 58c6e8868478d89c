' Reads and writes discharge diagnosis data for inpatient admissions through OLE DB. Each public
' method opens its own connection from AppSettings and builds SQL with positional "?"
' placeholders. Parameters go through AddParameter in the same order the placeholders appear in
' the text, and the method returns a DataTable, a DTO or a Boolean. On any exception a method logs
' through AppSettings.SaveTextToFile and returns Nothing, or False for the save.
' SaveEditDischargeDiagnosis is the only writer: in one transaction it inserts or updates a
' dischargesummary row, replaces every discharge_diagnosis row for the admission, and for some
' callers refreshes DIAGNOLINKSTATUS and PATIENTCOMPLAINTS rows.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Public Class DischargeDiagnosisDAL
    ''' <summary>
    ''' Prefix concatenated directly in front of clinical table names such as discharge_diagnosis,
    ''' dischargesummary and IPDIAGNOSIS, with no separator added, so any separator must be part of
    ''' the value itself. It starts empty and is overwritten from AppSettings.GetClinicalUser by
    ''' each method that uses it, so it keeps its last value between calls on the same instance.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OLE DB ignores the "?" name and binds parameters by position, so every caller must add them
    ''' in exactly the order their placeholders occur in the final SQL text. Nothing and zero-length
    ''' strings become DBNull, so an empty string is stored and compared as NULL rather than as '';
    ''' other values pass through and AddWithValue infers their OLE DB type.
    ''' </summary>
    Private Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0) Then
            value = DBNull.Value
        End If
        cmd.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' Returns the stored discharge diagnoses, each joined to its ICD description, doctor name,
    ''' admission row and POA lookup, newest DS_SLNO first. An empty ipno loads rows for all
    ''' admissions, and DsSlno &gt; 0 narrows them to one summary. CallFrom "InsuranceDL" adds a
    ''' Complaints column. Returns Nothing on any failure, so callers must check before using the
    ''' table.
    ''' </summary>
    Public Function LoadDiagnosis(ByVal ipno As String, Optional ByVal CallFrom As String = "", Optional PatientNo As String = "", Optional ByVal DsSlno As Long = 0) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ssql As String = ""
        Dim _strDoctorName As String = ""


        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            sClinicalUser = _AppSettings.GetClinicalUser()

            cmd.Connection = _DBConnection
            ssql = " SELECT A.DS_SLNO, "
            ssql += "       NVL (A.PRIMARY, 2) ICD_LEVEL, "
            ssql += "        A.PT_NO, "
            ssql += "        A.IPNO, "
            ssql += "       ODC_DATE,DGCAT_CODE ,"
            ssql += "       A.ICD_CODE, "
            ssql += "       NVL (A.ODN_REPORT, 2) ICD_TYPE, "
            ssql += "       B.ICC_DESC ICD_DESC, "
            ssql += "       C.doc_name DoctorName, "
            ssql += "       A.ODC_DATE ,DGCAT_CODE,"
            ssql += "       A.ICD_VERSION,"
            ssql += "    to_char(i.IPD_DATE,'dd/MM/yyyy hh12:mi:ss am') Admitdate"
            ssql += " ,NVL(DDC_VERIFY,'N') DDC_VERIFY, "
            ' IcdExcluded is 'Y' when the row's code is listed in SCHEMEICDEXCLUSION for the
            ' scheme on the matching admission row and for a version listed in Hospital. When no
            ' code is found, NVL yields 'N' and DECODE keeps it 'N'; any found code maps to 'Y'.
            ssql += "  DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.ICD_CODE AND SC_CODE= "
            ssql += " (select sc_code from"
            ssql += " ipadmiss "
            ssql += "where pt_no=? "
            ' This parameter is added first because its placeholder is the first "?" in the text.
            ' PatientNo defaults to "", which AddParameter turns into NULL; pt_no = NULL matches
            ' nothing, so the scheme lookup is empty and IcdExcluded falls back to 'N'.
            AddParameter(cmd, PatientNo)
            ssql += " AND ipadmiss.IP_NO =A.IPNO"
            ssql += " and ipadmiss.do_code=A.DO_CODE) AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded"
            ssql += " ,NVL(A.PA_CODE,'') PA_CODE "
            ssql += " ,POA.PAC_DESC PAC_DESC "
            ' The complaint subquery's placeholder sits between the IcdExcluded one and the ipno
            ' one, so its parameter must be appended here to keep positional binding aligned.
            ' ROWNUM = 1 with no ordering takes any single matching complaint row.
            If CallFrom = "InsuranceDL" Then
                ssql += " ,NVL((SELECT PCC_COMPLAINTS FROM PATIENTCOMPLAINTS "
                ssql += " WHERE PATIENTCOMPLAINTS.VSC_SLNO = i.IP_NO AND PATIENTCOMPLAINTS.PT_NO = ? AND ROWNUM = 1),'') AS Complaints "
                AddParameter(cmd, PatientNo)
            End If
            ssql += "  FROM " & sClinicalUser & "discharge_diagnosis A, ICDSCODES B, Doctor C,ipadmiss i"
            ssql += " ,POAMASTER POA "
            ' A row is returned only when its ICD_CODE has an ICDSCODES entry and its DO_CODE has
            ' a Doctor entry. Only the POA join further down uses (+) on its whole key.
            ssql += " WHERE A.ICD_CODE = B.IC_CODE AND A.DO_CODE = C.DO_CODE"
            ssql += " AND A.ICD_VERSION=B.ICC_VERSION(+)  "
            ssql += " And A.IPNO=i.IP_NO "
            ' An empty ipno skips both the filter and its parameter, keeping the placeholder count
            ' equal to the parameter count.
            If ipno.Length > 0 Then
                ssql += " AND A.IPNO = ? "
                AddParameter(cmd, ipno)
            End If

            If DsSlno > 0 Then
                ' DsSlno is a Long concatenated as a number literal rather than bound, so it adds
                ' no placeholder; DsSlno 15 appends " AND A.DS_SLNO = 15 ".
                ssql += " AND A.DS_SLNO = " & DsSlno & " "
            End If
            ssql += " And A.PA_CODE=POA.PA_CODE(+) "
            ssql += " order by DS_SLNO  desc "

            cmd.CommandText = ssql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            _DBConnection.Close()

            Return dt
        Catch ex As Exception
            ' Writes the class name, method name, exception message and the raw URL of the current
            ' web request to the log file. The method then returns Nothing instead of rethrowing.
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves a discharge summary and its diagnosis list in one transaction, returning True after
    ''' commit and False after rollback. An empty mode inserts a new dischargesummary row with the
    ''' next DS_SLNO; any non-empty mode updates the row whose number is _DischargeMast.DSSlNo. Both
    ''' paths switch the admission from 'ADM' to 'DSP' and then rewrite every discharge_diagnosis
    ''' row for the IPNO from DischargeDiagList.
    ''' </summary>
    Public Function SaveEditDischargeDiagnosis(ByVal _DischargeMast As DischargeDiagnosisMastDto, Optional ByVal mode As String = "", Optional ByVal _datafrom As String = "", Optional ByVal ModuleNo As String = "", Optional ByVal CallFrom As String = "", Optional ByVal Complaints As String = "", Optional ByVal ChkCompVal As Integer = 0) As Boolean
        Dim transact As OleDb.OleDbTransaction
        Dim _AppSettings As New AppSettings
        Dim _clnno As String = ""
        Dim _Command As OleDb.OleDbCommand
        Dim _DBConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim _ds As DataTable
        _Command = New OleDb.OleDbCommand
        _ds = New DataTable
        Dim Sqlstmt As String = ""
        Dim ComplaintsNo As Integer
        Dim StrIcdCodes As String = ""

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            _Command.Connection = _DBConnection
            sClinicalUser = _AppSettings.GetClinicalUser()
            ' Every later statement runs through _Command, which carries transact. OLE DB requires
            ' a command on a connection with a pending transaction to be enlisted in it before it
            ' executes.
            transact = _DBConnection.BeginTransaction
            _Command.Transaction = transact
            ' Reading .Length directly means a mode of Nothing throws here; the Catch then rolls
            ' back and the method returns False.
            If mode.Length <= 0 Then
                ' The exclusive lock on dischargesummary is held until commit or rollback, so two
                ' concurrent inserts cannot read the same MAX(DS_SLNO). With a current maximum of
                ' 41 the new row gets 42; on an empty table NVL gives 0 and the first number is 1.
                Sqlstmt = " LOCK TABLE " & sClinicalUser & "dischargesummary IN EXCLUSIVE MODE "
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()
                Sqlstmt = " select nvl(max(DS_SLNO),0)+1 from   " & sClinicalUser & "dischargesummary "
                _Command.CommandText = Sqlstmt
                ' _clnno holds the new number as text. It is spliced into the summary insert below
                ' and later bound as DS_SLNO on every diagnosis row.
                _clnno = CStr(_Command.ExecuteScalar)
                ' Starts the insert's parameter list at position one, since it is built fresh
                ' placeholder by placeholder below.
                _Command.Parameters.Clear()
                With _DischargeMast
                    Sqlstmt = "  insert into  " & sClinicalUser & "dischargesummary(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,DSC_DIAGNOSIS,US_CODE,DO_CODE,DSC_MHCODE,"
                    Sqlstmt += "dsc_seniorresident,PTN_DAYAGE,PTN_MONTHAGE,PTN_YEARAGE,DATAFROM,ipc_status,CV_SLNO,TR_SLNO) "
                    Sqlstmt += " values( "
                    Sqlstmt += " " & _clnno & ", "
                    ' Both dates are formatted with the invariant culture as dd/MM/yyyy hh:mm:ss
                    ' tt and parsed by to_date with the matching 12-hour AM/PM mask, so server
                    ' culture settings cannot swap day and month.
                    Sqlstmt += " to_date('" & .IPD_date.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    Sqlstmt += " to_date('" & .IPD_disc.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .IPNO)
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .PT_NO)
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .OtherDiagnosis)
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .US_CODE)
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .DO_CODE)

                    Sqlstmt += " ?, "
                    ' The HoCode value comes from the current web session; a missing key yields
                    ' Nothing, which AddParameter stores as NULL.
                    AddParameter(_Command, HttpContext.Current.Session("HoCode"))
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .SeniorResidentCode)
                    ' The three age parts are concatenated as literals rather than bound, so they
                    ' add no placeholders, and the next "?" belongs to DATAFROM.
                    Sqlstmt += "" & .DayAge & ","
                    Sqlstmt += "" & .MonthAge & ","
                    Sqlstmt += "" & .YearAge & ","
                    Sqlstmt += "?,"
                    AddParameter(_Command, _datafrom)
                    ' The literal 'Y' fills ipc_status and the two placeholders take CvSlno and
                    ' TrSlno, matching the last three columns of the insert list; the column list
                    ' and this values list must stay in the same order.
                    Sqlstmt += "'Y',?,?"
                    AddParameter(_Command, .CvSlno)
                    AddParameter(_Command, .TrSlno)
                    Sqlstmt += " )"

                End With
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

                Sqlstmt = ""
                _Command.Parameters.Clear()
                ' Only an admission still at 'ADM' is switched to 'DSP'. A row already at another
                ' status is left as is, and zero updated rows is not treated as an error.
                Sqlstmt = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO=?  and IPC_CURSTATUS='ADM' "
                AddParameter(_Command, _DischargeMast.IPNO)
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

            Else
                _Command.Parameters.Clear()
                With _DischargeMast
                    ' Update path: rewrites the dates, IP_NO, PT_NO, diagnosis text, user, doctor
                    ' and senior resident on the row whose DS_SLNO is DSSlNo. The age, DATAFROM,
                    ' CV_SLNO and TR_SLNO values set at insert are left untouched. If DSSlNo
                    ' matches no row nothing is updated, but the method carries on and still
                    ' rewrites the diagnosis rows.
                    Sqlstmt = " UPDATE " & sClinicalUser & "dischargesummary SET"
                    Sqlstmt += "    IPD_DATE = to_date('" & .IPD_date.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    Sqlstmt += "       IPD_DISC = to_date('" & .IPD_disc.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                    Sqlstmt += "       IP_NO = ?, "
                    AddParameter(_Command, .IPNO)
                    Sqlstmt += "       PT_NO = ?, "
                    AddParameter(_Command, .PT_NO)


                    Sqlstmt += "       DSC_DIAGNOSIS = ?, "
                    AddParameter(_Command, .OtherDiagnosis)

                    Sqlstmt += "       US_CODE = ?, "
                    AddParameter(_Command, .US_CODE)
                    Sqlstmt += "       DO_CODE = ?, "
                    AddParameter(_Command, .DO_CODE)
                    Sqlstmt += "       dsc_seniorresident = ?, "
                    AddParameter(_Command, .SeniorResidentCode)
                    Sqlstmt += "       ipc_status='Y'"
                    Sqlstmt += " WHERE DS_SLNO = ? "
                    AddParameter(_Command, .DSSlNo)
                End With
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

                ' Reusing DSSlNo as _clnno lets the shared diagnosis loop link rows to the edited
                ' summary the same way it links them to a new one.
                _clnno = _DischargeMast.DSSlNo

                Sqlstmt = ""
                _Command.Parameters.Clear()
                Sqlstmt = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO=?  and IPC_CURSTATUS='ADM' "
                AddParameter(_Command, _DischargeMast.IPNO)
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()
            End If


            _Command.Parameters.Clear()
            ' Deleting by IPNO before reinserting makes the stored list exactly DischargeDiagList,
            ' and an empty list leaves the admission with no diagnosis rows. Rows belonging to any
            ' summary on that IPNO are removed, not only those with _clnno.
            Sqlstmt = " delete from " & sClinicalUser & "discharge_diagnosis where IPNO = ?"
            AddParameter(_Command, _DischargeMast.IPNO)
            _Command.CommandText = Sqlstmt
            _Command.ExecuteNonQuery()

            ' Each item gets a fresh parameter list and its own insert, and the "?" order inside
            ' this block must follow the insert's column list exactly.
            For Each dg As DischargeDiagnosisDto In _DischargeMast.DischargeDiagList
                _Command.Parameters.Clear()
                With dg
                    Sqlstmt = " insert into " & sClinicalUser & "discharge_diagnosis (DS_SLNO,PT_NO,IPNO,DO_CODE,DG_CODE,ODN_REPORT,US_CODE,ICD_CODE,DGCAT_CODE,EDT_DATE,DATAFROM,PRIMARY,ICD_VERSION,DDC_MHCODE,DDC_VERIFY,DDC_VERIFYUSCODE, DDC_VERIFYDATE,PA_CODE) "
                    Sqlstmt += " values( "

                    Sqlstmt += " ? ,"
                    AddParameter(_Command, _clnno)
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .PT_NO)
                    Sqlstmt += "  ?, "
                    AddParameter(_Command, .IPNO)
                    Sqlstmt += "  ? ,"
                    AddParameter(_Command, .DO_CODE)
                    Sqlstmt += " ?, "
                    ' DG_CODE receives the numeric value of ICD_CODE from Val, which reads leading
                    ' digits and stops at the first other character. "123" gives "123", "12A"
                    ' gives "12", and a code starting with a letter gives "0".
                    AddParameter(_Command, CStr(Val(.ICD_CODE)))
                    Sqlstmt += "  ? ,"
                    AddParameter(_Command, CStr(.type))
                    Sqlstmt += "  ? ,"
                    AddParameter(_Command, .US_CODE)
                    Sqlstmt += " ? ,"
                    AddParameter(_Command, .ICD_CODE)
                    Sqlstmt += " ? ,"
                    AddParameter(_Command, .DGCAT_CODE)
                    ' EDT_DATE takes the database server's sysdate, not a value from the DTO.
                    Sqlstmt += " sysdate,"

                    Sqlstmt += " ? ,"
                    AddParameter(_Command, .DATAFROM)
                    Sqlstmt += " ? ,"
                    AddParameter(_Command, .level)
                    Sqlstmt += " ?, "
                    AddParameter(_Command, .ICD_Version)
                    Sqlstmt += " ?,"
                    AddParameter(_Command, HttpContext.Current.Session("HoCode"))
                    Sqlstmt += " ?,"
                    AddParameter(_Command, .ICD_Verify)
                    Sqlstmt += " ?,"
                    AddParameter(_Command, .DDC_VERIFYUSCODE)
                    ' Comparing with Nothing tests for the default Date. A set verify date is
                    ' stored with its own day but the current local time of day, because only the
                    ' date part is formatted. Otherwise NULL is written. Either branch is a
                    ' literal with no placeholder, so PA_CODE's parameter follows DDC_VERIFYUSCODE
                    ' directly.
                    If .DDC_VERIFYDATE <> Nothing Then
                        Sqlstmt += "  to_date('" & .DDC_VERIFYDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss')"
                    Else
                        Sqlstmt += " null"
                    End If

                    Sqlstmt += ", ?"
                    AddParameter(_Command, .PA_CODE)


                    Sqlstmt += " )"

                    ' StrIcdCodes accumulates each item's ICD_CODE in list order, separated by ",
                    ' ", so codes X, Y and Z give "X, Y, Z"; the result is stored in
                    ' DIAGNOLINKSTATUS below.
                    If StrIcdCodes = "" Then
                        StrIcdCodes += .ICD_CODE
                    Else
                        StrIcdCodes += ", " & .ICD_CODE
                    End If

                End With
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

            Next

            ' For CallFrom "InsuranceDL" or "EclaimDL", the DIAGNOLINKSTATUS row for this
            ' admission, doctor and ModuleNo is deleted and reinserted with 'D', 'Y' and the saved
            ' code list, so repeated saves do not add further rows for that key.
            If CallFrom = "InsuranceDL" Or CallFrom = "EclaimDL" Then

                _Command.Parameters.Clear()
                Sqlstmt = " delete from DIAGNOLINKSTATUS where IP_NO = ? AND DO_CODE=? AND MODULESLNO=? "
                AddParameter(_Command, _DischargeMast.IPNO)
                AddParameter(_Command, _DischargeMast.DO_CODE)
                AddParameter(_Command, ModuleNo)
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

                _Command.Parameters.Clear()
                Sqlstmt = " INSERT INTO DIAGNOLINKSTATUS(IP_NO,DO_CODE,MODULESLNO,BILLINGMODE,ICD_MARKED,ICDCODES,DSC_MHCODE) "
                Sqlstmt = Sqlstmt & " VALUES ( ?,?,?,'D','Y',?,? )"
                AddParameter(_Command, _DischargeMast.IPNO)
                AddParameter(_Command, _DischargeMast.DO_CODE)
                AddParameter(_Command, ModuleNo)
                AddParameter(_Command, StrIcdCodes)
                AddParameter(_Command, HttpContext.Current.Session("hoCode"))
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

            End If

            ' Complaints are written only when CallFrom is "InsuranceDL", the text is non-empty
            ' and ChkCompVal is 1. The existing complaint for this admission, patient and doctor
            ' is then replaced.
            If CallFrom = "InsuranceDL" And Complaints <> "" And ChkCompVal = 1 Then


                _Command.Parameters.Clear()
                ' The new PCN_SLNO is one more than the table-wide maximum, and 1 when the table
                ' is empty; a maximum of 7 gives 8.
                Sqlstmt = " SELECT NVL(MAX(PCN_SLNO),0) FROM PATIENTCOMPLAINTS "
                _Command.CommandText = Sqlstmt
                ComplaintsNo = CInt(_Command.ExecuteScalar)
                ComplaintsNo = ComplaintsNo + 1

                ' The parameter list is still empty from the clear before the MAX query, so these
                ' three bind as VSC_SLNO, PT_NO, DO_CODE, with the admission number stored in
                ' VSC_SLNO.
                Sqlstmt = " delete from PATIENTCOMPLAINTS where VSC_SLNO = ? AND PT_NO=? AND DO_CODE = ? "
                AddParameter(_Command, _DischargeMast.IPNO)
                AddParameter(_Command, _DischargeMast.PT_NO)
                AddParameter(_Command, _DischargeMast.DO_CODE)
                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

                _Command.Parameters.Clear()
                Sqlstmt = " INSERT INTO PATIENTCOMPLAINTS(PCN_SLNO,PT_NO,VSC_SLNO,DO_CODE,PCC_PTYPE,PCC_COMPLAINTS,PCC_DATAFROM) "
                ' ComplaintsNo is spliced in as a quoted literal and adds no placeholder. The five
                ' bound values follow in order: PT_NO, IPNO, DO_CODE, the complaint text and
                ' _datafrom, with 'IP' as a fixed literal between them.
                Sqlstmt = Sqlstmt & " VALUES('" & ComplaintsNo & "',?, ?,?,"
                AddParameter(_Command, _DischargeMast.PT_NO)
                AddParameter(_Command, _DischargeMast.IPNO)
                AddParameter(_Command, _DischargeMast.DO_CODE)
                Sqlstmt = Sqlstmt & " 'IP',?,? )"
                AddParameter(_Command, Complaints)
                AddParameter(_Command, _datafrom)

                _Command.CommandText = Sqlstmt
                _Command.ExecuteNonQuery()

            End If

            ' Commit is reached only after every statement has succeeded. Any exception before it
            ' jumps to the Catch, which rolls back, so either all changes are kept or none are.
            transact.Commit()
            _DBConnection.Close()

            Return True

        Catch ex As Exception
            ' transact is still Nothing when the failure happens before BeginTransaction, for
            ' example while opening the connection, hence the check before rolling back.
            If transact IsNot Nothing Then transact.Rollback()
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the admission row for ip_no, with the admit date as 12-hour text. IPD_DISC is
    ''' replaced by the database's sysdate when no discharge time is recorded, so that column is
    ''' never null. An unknown ip_no gives an empty table and a failure gives Nothing.
    ''' </summary>
    Public Function GetIPadmissDischarge(ByVal ip_no As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim _DBConnection As OleDbConnection = New OleDbConnection
        Dim _sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            cmd.Connection = _DBConnection

            _sqlstr = " select IP_NO,to_char(IPD_DATE,'dd/MM/yyyy hh12:mi:ss am') Admitdate,PTC_PTNAME,nvl(ipd_disc,sysdate) as IPD_DISC,IPC_STATUS,US_CODE,IPC_DISSUMM ,DO_CODE,PT_NO,BD_CODE"
            _sqlstr += " from ipadmiss where IP_NO=? "
            AddParameter(cmd, ip_no)
            cmd.CommandText = _sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            _DBConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists dischargesummary rows with the senior resident's doctor name, newest DS_SLNO first;
    ''' the outer join keeps a summary whose senior resident has no Doctor row. An empty IPNO drops
    ''' the admission filter. An empty cvslno or Trslno instead requires that column to be NULL, so
    ''' with both empty only summaries with neither CV_SLNO nor TR_SLNO set are returned.
    ''' </summary>
    Public Function GetDischargeSummary(ByVal IPNO As String, Optional ByVal cvslno As String = "", Optional ByVal Trslno As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim _DBConnection As OleDbConnection = New OleDbConnection
        Dim _sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            cmd.Connection = _DBConnection
            sClinicalUser = _AppSettings.GetClinicalUser()
            ' The where keyword is followed directly by the join condition, so each optional
            ' filter below can begin with "and".
            _sqlstr = "select  DS_SLNO,DSC_DIAGNOSIS,dsc_seniorresident,doctor.DOC_NAME from  " & sClinicalUser & "dischargesummary,doctor where"
            _sqlstr += " dischargesummary.dsc_seniorresident=doctor.do_code(+)  "
            If IPNO.Length > 0 Then
                _sqlstr = _sqlstr + " and IP_NO=?"
                AddParameter(cmd, IPNO)
            End If
            If cvslno.Length > 0 Then
                _sqlstr = _sqlstr + " and CV_SLNO=?"
                AddParameter(cmd, cvslno)
            Else
                _sqlstr += " and CV_SLNO is null"
            End If
            If Trslno.Length > 0 Then
                _sqlstr = _sqlstr + " and TR_SLNO=?"
                AddParameter(cmd, Trslno)
            Else
                _sqlstr += " and TR_SLNO is null "
            End If
            _sqlstr += "  order by DS_SLNO desc"
            cmd.CommandText = _sqlstr
            ' This method does not call Close explicitly; the connection is released by Dispose in
            ' the Finally block.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the diagnosis rows of the newest IPDIAGNOSIS entry, the highest OPN_KEY for the
    ''' given visit, patient and doctor. DDC_VERIFY is fixed to 'N', PA_CODE and PAC_DESC are empty,
    ''' and IcdExcluded comes from ICDSCODES rather than the scheme table. With no matching entry
    ''' MAX returns NULL, OPN_key = NULL matches nothing, and the table is empty.
    ''' </summary>
    Public Function LoadIPDiagnosis(ByVal VSC_Slno As String, ByVal pt_no As String, ByVal Do_Code As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim _DBConnection As OleDbConnection = New OleDbConnection
        Dim _sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            cmd.Connection = _DBConnection
            sClinicalUser = _AppSettings.GetClinicalUser()
            _sqlstr = " SELECT "
            _sqlstr += "   NVL (A.PRIMARY, 2) ICD_LEVEL, "
            _sqlstr += "  A.PT_NO,"
            _sqlstr += "  ODC_DATE,DGCAT_CODE , "
            _sqlstr += "   A.ICD_CODE, "
            _sqlstr += "   NVL (A.ODN_REPORT, 2) ICD_TYPE, "
            _sqlstr += "   B.ICC_DESC ICD_DESC, "
            _sqlstr += "   C.doc_name DoctorName, "
            _sqlstr += "   A.ODC_DATE ,DGCAT_CODE, "
            _sqlstr += "    A.ICD_VERSION"
            _sqlstr += " ,'N' DDC_VERIFY, "
            _sqlstr += " NVL(B.ICC_ICDEXCLUDE,'N') as IcdExcluded,'' PA_CODE,'' PAC_DESC "
            _sqlstr += "  FROM  " & sClinicalUser & "IPDIAGNOSIS A,ICDSCODES B, Doctor C"
            ' The three parameters are added in the subquery's order, vsc_slno, pt_no and do_code;
            ' the outer WHERE has no placeholders of its own.
            _sqlstr += " WHERE OPN_key = "
            _sqlstr += " (SELECT MAX (opn_key) "
            _sqlstr += " FROM  " & sClinicalUser & "IPDIAGNOSIS "
            _sqlstr += "  WHERE     vsc_slno = ? "
            AddParameter(cmd, VSC_Slno)
            _sqlstr += " AND pt_no = ? "
            AddParameter(cmd, pt_no)
            _sqlstr += " AND do_code = ?)"
            AddParameter(cmd, Do_Code)
            _sqlstr += " AND A.ICD_CODE = B.IC_CODE AND A.DO_CODE = C.DO_CODE"
            _sqlstr += " AND A.ICD_VERSION=B.ICC_VERSION(+)  "
            cmd.CommandText = _sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Outpatient counterpart: returns the rows of the newest opdiagnosis entry by MAX(opn_key) for
    ''' the patient and doctor, with PA_CODE and PAC_DESC from POAMASTER. ICC_VERSION is aliased to
    ''' ICD_VERSION so the result carries the same column name as the other diagnosis loaders.
    ''' </summary>
    Public Function LoadOPDiagnosis(ByVal pt_no As String, ByVal Do_Code As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim _DBConnection As OleDbConnection = New OleDbConnection
        Dim _sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            cmd.Connection = _DBConnection
            sClinicalUser = _AppSettings.GetClinicalUser()
            _sqlstr = " SELECT "
            _sqlstr += "   NVL (A.PRIMARY, 2) ICD_LEVEL, "
            _sqlstr += "  A.PT_NO,"
            _sqlstr += "  ODC_DATE,DGCAT_CODE , "
            _sqlstr += "   A.ICD_CODE, "
            _sqlstr += "   NVL (A.ODN_REPORT, 2) ICD_TYPE, "
            _sqlstr += "   B.ICC_DESC ICD_DESC, "
            _sqlstr += "   C.doc_name DoctorName, "
            _sqlstr += "   A.ODC_DATE ,DGCAT_CODE, "
            _sqlstr += "    A.ICC_VERSION  as ICD_VERSION"
            _sqlstr += " ,'N' DDC_VERIFY, "
            _sqlstr += " NVL(B.ICC_ICDEXCLUDE,'N') as IcdExcluded "
            _sqlstr += " ,NVL(A.PA_CODE,'') PA_CODE "
            _sqlstr += " ,POA.PAC_DESC PAC_DESC "
            _sqlstr += "  FROM " & sClinicalUser & "opdiagnosis A,ICDSCODES B, Doctor C"
            _sqlstr += " ,POAMASTER POA "
            _sqlstr += " WHERE opn_key = (SELECT MAX (opn_key) "
            _sqlstr += " FROM " & sClinicalUser & "opdiagnosis "
            _sqlstr += " WHERE "
            _sqlstr += " pt_no = ? AND do_code = ?) "
            AddParameter(cmd, pt_no)
            AddParameter(cmd, Do_Code)
            _sqlstr += " AND A.ICD_CODE = B.IC_CODE AND A.DO_CODE = C.DO_CODE"
            _sqlstr += " AND A.ICC_VERSION=B.ICC_VERSION(+)  "
            _sqlstr += " And A.PA_CODE=POA.PA_CODE(+) "
            cmd.CommandText = _sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the patient's year, month and day age parts, each 0 when null. An unknown patient
    ''' gives an empty table and a failure gives Nothing.
    ''' </summary>
    Public Function GetPatAge(ByVal _PtNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ssql As String = ""
        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            cmd.Connection = _DBConnection

            ssql = "Select "
            ssql += " NVL(PTN_YEARAGE,0)PTN_YEARAGE , "
            ssql += " NVL(PTN_MONTHAGE, 0) PTN_MONTHAGE ,  "
            ssql += " NVL (PTN_DAYAGE, 0) PTN_DAYAGE   "
            ssql += " From patient where pt_no=?   "
            AddParameter(cmd, _PtNo)
            cmd.CommandText = ssql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            _DBConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Passes OpnKey 0, so Getdiagnosis filters by VSC_SLNO equal to IpNo and, when DoctorCode is
    ''' non-empty, by doctor code.
    ''' </summary>
    Public Function GetDischargeDiagnosis(ByVal IpNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As IPConsultDto

        Return Getdiagnosis(0, IpNo, PatientNo, DoctorCode)

    End Function

    ''' <summary>
    ''' Reads ippatientconsult either by a positive OpnKey, spliced in as a number literal, or by
    ''' VSC_SLNO plus an optional doctor code, and copies the columns into one IPConsultDto. When
    ''' several rows match, each overwrites the previous one, so the DTO holds the last row read.
    ''' With no rows, the new DTO is returned with its default values rather than Nothing.
    ''' </summary>
    Private Function Getdiagnosis(Optional ByVal OpnKey As Long = 0, Optional ByVal IpNo As String = "", Optional ByVal PatientNo As String = "", Optional ByVal DoctorCode As String = "") As IPConsultDto

        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim ipc As New IPConsultDto
        Dim ssql As String = ""
        Try

            sClinicalUser = _AppSettings.GetClinicalUser()
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            cmd.Connection = _DBConnection
            ssql = " SELECT A.OPN_KEY, "
            ' NVL to ' ' keeps VSC_SLNO and US_CODE non-null, returning a single space when
            ' missing. A NULL in PT_NO, DO_CODE or VSD_DATE makes GetString or GetDateTime throw,
            ' and the method then returns Nothing.
            ssql += "       NVL (A.VSC_SLNO, ' ') VSC_SLNO, "
            ssql += "       A.PT_NO, "
            ssql += "       A.DO_CODE, "
            ssql += "       A.VSD_DATE, "
            ssql += "       NVL (A.US_CODE, ' ') US_CODE, "
            ssql += "       A.CV_SLNO, "
            ssql += "       A.TR_SLNO, "
            ' An Oracle empty string is NULL, so NVL(x, '') still yields NULL here; the IsDBNull
            ' checks below are what turn these into "".
            ssql += "       NVL (A.DIAGNOSIS, '') OTHRDIAGNOSIS, "
            ssql += "       NVL (A.ADVICE, '') OTHRADVICE, "
            ssql += "       A.INVGST OTHRINVESTIGATION "
            ssql += "  FROM " & sClinicalUser & "ippatientconsult A  "
            If OpnKey > 0 Then
                ssql += " WHERE A.OPN_KEY=" & OpnKey & "   "
            Else
                ssql += " where A.VSC_SLNO=?"
                AddParameter(cmd, IpNo)
                If DoctorCode <> "" Then
                    ssql += " and Do_COde=? "
                    AddParameter(cmd, DoctorCode)
                End If
            End If
            cmd.CommandText = ssql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                Do While dr.Read

                    ' The reads use ordinals that depend on the SELECT's column order, so adding
                    ' or moving a column means shifting every index below it.
                    If dr.IsDBNull(0) Then ipc.OpnKey = 0 Else ipc.OpnKey = CLng(dr.GetValue(0))
                    ipc.VisitSlNo = dr.GetString(1)
                    ipc.PatientNo = dr.GetString(2)
                    ipc.DoctorCode = dr.GetString(3)
                    ipc.VisitDate = dr.GetDateTime(4)
                    If dr.IsDBNull(5) Then ipc.UserCode = "" Else ipc.UserCode = dr.GetString(5)
                    ' CV_SLNO is read with GetValue and CStr, so a numeric column is accepted;
                    ' TR_SLNO uses GetString and must come back as text.
                    If dr.IsDBNull(6) Then ipc.CVSlno = "" Else ipc.CVSlno = CStr(dr.GetValue(6))
                    If dr.IsDBNull(7) Then ipc.TRSlno = "" Else ipc.TRSlno = dr.GetString(7)
                    If dr.IsDBNull(8) Then ipc.IPOthrDiagnosis = "" Else ipc.IPOthrDiagnosis = dr.GetString(8)
                    If dr.IsDBNull(9) Then ipc.IPOthrAdvice = "" Else ipc.IPOthrAdvice = dr.GetString(9)
                    If dr.IsDBNull(10) Then ipc.IPOthrInvestigation = "" Else ipc.IPOthrInvestigation = dr.GetString(10)
                Loop
            End Using
            _DBConnection.Close()
            Return ipc
        Catch ex As Exception
            ' The SQL text is logged first as its own entry, with no exception object, followed by
            ' the usual method and exception entry.
            _AppSettings.SaveTextToFile("Query for Testing:" & ssql.Trim, Nothing, "", "")
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every admission of the patient that has a discharge time, latest discharge first, so
    ''' row 0 is the most recent one. DischargeDate is the date part as dd/MM/yyyy text, and a
    ''' patient with no discharges gives an empty table.
    ''' </summary>
    Public Function GetLastDischargeDate(ByVal Ptno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim _DBConnection As OleDbConnection = New OleDbConnection
        Dim _sqlstr As String = ""
        Dim dt As New DataTable

        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()
            cmd.Connection = _DBConnection
            _sqlstr = "select IP_NO,IPD_DATE,ipd_disc,DO_CODE,to_char(ipd_disc,'dd/MM/yyyy') DischargeDate "
            _sqlstr = _sqlstr + " from ipadmiss where PT_NO=? and ipd_disc is not null order by ipd_disc desc "
            AddParameter(cmd, Ptno)
            cmd.CommandText = _sqlstr
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            _DBConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the same query as LoadDiagnosis without the DsSlno filter. It adds the admission's
    ''' discharge time as VSD_DATE and a constant Favourite column set to 'N'. Parameter order is
    ''' unchanged: PatientNo for IcdExcluded, then PatientNo for complaints when CallFrom is
    ''' "InsuranceDL", then ipno when non-empty.
    ''' </summary>
    Public Function LoadPrevDischargeDiagnosis(ByVal ipno As String, Optional ByVal CallFrom As String = "", Optional PatientNo As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DBConnection As New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim ssql As String = ""
        Dim _strDoctorName As String = ""


        Try
            _DBConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DBConnection.Open()

            sClinicalUser = _AppSettings.GetClinicalUser()

            cmd.Connection = _DBConnection
            ssql = " SELECT A.DS_SLNO, "
            ssql += "       NVL (A.PRIMARY, 2) ICD_LEVEL, "
            ssql += "        A.PT_NO, "
            ssql += "        A.IPNO, "
            ssql += "       ODC_DATE,DGCAT_CODE ,"
            ssql += "       A.ICD_CODE, "
            ssql += "       NVL (A.ODN_REPORT, 2) ICD_TYPE, "
            ssql += "       B.ICC_DESC ICD_DESC, "
            ssql += "       C.doc_name DoctorName, "
            ssql += "       A.ODC_DATE ,DGCAT_CODE,"
            ssql += "       A.ICD_VERSION,"
            ssql += "    to_char(i.IPD_DATE,'dd/MM/yyyy hh12:mi:ss am') Admitdate,"
            ssql += "    i.IPD_DISC VSD_DATE,"
            ssql += " NVL(DDC_VERIFY,'N') DDC_VERIFY,'N' Favourite, "
            ssql += "  DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.ICD_CODE AND SC_CODE= "
            ssql += " (select sc_code from"
            ssql += " ipadmiss "
            ssql += "where pt_no=? "
            AddParameter(cmd, PatientNo)
            ssql += " AND ipadmiss.IP_NO =A.IPNO"
            ssql += " and ipadmiss.do_code=A.DO_CODE) AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded"
            ssql += " ,NVL(A.PA_CODE,'') PA_CODE "
            ssql += " ,POA.PAC_DESC PAC_DESC "
            If CallFrom = "InsuranceDL" Then
                ssql += " ,NVL((SELECT PCC_COMPLAINTS FROM PATIENTCOMPLAINTS "
                ssql += " WHERE PATIENTCOMPLAINTS.VSC_SLNO = i.IP_NO AND PATIENTCOMPLAINTS.PT_NO = ? AND ROWNUM = 1),'') AS Complaints "
                AddParameter(cmd, PatientNo)
            End If

            ssql += "  FROM " & sClinicalUser & "discharge_diagnosis A, ICDSCODES B, Doctor C,ipadmiss i"
            ssql += " ,POAMASTER POA "
            ssql += " WHERE A.ICD_CODE = B.IC_CODE and A.ICD_VERSION=B.ICC_VERSION(+) AND A.DO_CODE = C.DO_CODE "
            ssql += " And A.IPNO=i.IP_NO "
            If ipno.Length > 0 Then
                ssql += " AND A.IPNO = ? "
                AddParameter(cmd, ipno)
            End If
            ssql += " And A.PA_CODE=POA.PA_CODE(+) "
            ssql += " order by DS_SLNO  desc "

            cmd.CommandText = ssql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            _DBConnection.Close()

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _DBConnection.Dispose()
        End Try
    End Function

End Class
