' Reads, creates, edits and removes death register entries in DEATHREGMAST. It keeps the linked
' ICD codes in DEATHICDS and writes an audit row to APPLOG for each change. SaveDeath and
' DeleteDeathEntry run every statement on one connection under one transaction, and on failure
' they roll back, log and rethrow a wrapped exception. GetDeathDetails instead returns Nothing on
' failure. SaveDeath also takes the register numbers from database functions, the diagnosis codes
' from DischargeDiagnosisDAL.LoadDiagnosis and the hospital code from the session "HoCode" value.
' Dates are written into the SQL as invariant-culture text whose layout matches the to_date mask
' beside it.
Option Explicit On


Imports System
Imports Cylaza.Sysatro.CAS.Core

Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Data.OleDb

Public Class DeathDetailsDAL

    ''' <summary>
    ''' Holds no state; each method builds and disposes its own connection.
    ''' </summary>
    Public Sub New()

    End Sub


#Region " Load Death Details  "
    ''' <summary>
    ''' Both filters are always applied, so an omitted argument does not widen the search; callers
    ''' need both PT_NO and IP_NO. Doctor and salutation are outer-joined, so an entry with no
    ''' declaring doctor is still returned with a null docName.
    ''' </summary>
    Public Function GetDeathDetails(Optional ByVal PatientNo As String = "", Optional ByVal IPNo As String = "") As DataTable

        Dim myAppset As New AppSettings()
        Dim MyConnection As New OleDbConnection()
        Dim myCmd As New OleDbCommand()
        Dim strSqlQry As String = ""
        Dim dtDeath As New DataTable
        Try

            MyConnection.ConnectionString = myAppset.GetConnectionString
            MyConnection.Open()
            myCmd.Connection = MyConnection

            ' docName strips periods from the salutation alias, adds ". " only when an alias
            ' exists, then prefixes the doctor name and applies initcap. Example: alias 'DR.' and
            ' name 'ABC' give 'DR' || '. ' || 'ABC', which initcap turns into 'Dr. Abc'. With a
            ' null alias the whole prefix is null and only the name remains.
            strSqlQry = "SELECT deathregmast.*,  initcap(REPLACE(salutation.SAC_ALIAS,'.','') || decode(salutation.SAC_ALIAS,null,'','. ') ||DOCTOR.DOC_NAME) docName "
            strSqlQry = strSqlQry & "   FROM deathregmast, doctor,salutation "
            strSqlQry = strSqlQry & " WHERE DEATHREGMAST.PT_NO = ?  AND  DEATHREGMAST.IP_NO = ? "
            strSqlQry = strSqlQry & "AND DEATHREGMAST.DRC_DECDOCODE = doctor.do_code(+) "
            strSqlQry = strSqlQry & "AND DOCTOR.SA_CODE = salutation.SA_CODE(+) "

            myCmd.CommandText = strSqlQry
            myCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            myCmd.Parameters.AddWithValue("?", If(IPNo, ""))

            Using drDeathDetails As OleDbDataReader = myCmd.ExecuteReader
                dtDeath.Load(drDeathDetails)
            End Using
            ' Closes explicitly before returning; the Finally block still disposes both objects on
            ' every path.
            MyConnection.Close()

            Return dtDeath
        Catch ex As Exception
            Call myAppset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCmd.Dispose()
            MyConnection.Dispose()
        End Try

    End Function

#End Region

#Region "New Save death "

    ''' <summary>
    ''' PageMode "N" inserts a new register entry; any other value updates the entry matched by
    ''' PT_NO and IP_NO. Both paths then refresh the ICD list and the discharge summary's death
    ''' date. Returns True after commit and never returns False, because failures are rethrown.
    ''' </summary>
    Public Function SaveDeath(ByVal DeathDetaildto As Cylaza.Sysatro.CAS.Core.DeathDetailsDto, ByVal PageMode As String) As Boolean
        Dim myAppset As New AppSettings()
        Dim MyConnection As New OleDbConnection()
        Dim myCmd As New OleDbCommand()
        Dim myTransaction As OleDbTransaction
        Dim ServeDate As DateTime
        Dim strSqlQry As String = ""
        Dim Sqlqry As String = ""
        Dim ClinicalUser As String = ""
        Dim clsComm As New ClassDbFunctions
        Dim CISDl As New DischargeDiagnosisDAL

        ' ServeDate is the current time, formatted and parsed back through
        ' ClassDbFunctions.ConvertToDate, and is later used as the APPLOG timestamp. It runs
        ' before the Try, so an exception here is neither logged nor wrapped.
        clsComm.ConvertToDate(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), ServeDate, "dd/MM/yyyy hh:mm:ss tt")
        Try

            MyConnection.ConnectionString = myAppset.GetConnectionString
            MyConnection.Open()
            ' ClinicalUser is prepended directly to the dischargesummary table name later on, with
            ' nothing in between.
            ClinicalUser = myAppset.GetClinicalUser
            myCmd.Connection = MyConnection
            ' OleDb requires each command on a connection with a pending transaction to carry that
            ' transaction. Setting it once here enlists every later statement, since the same
            ' command object is reused throughout.
            myTransaction = MyConnection.BeginTransaction
            myCmd.Transaction = myTransaction

            If PageMode = "N" Then
                ' Returns one row from Dual: column 0 is the register number (DR_NO) and column 1
                ' is the serial (DR_SLNO). The current year is written in as a literal and the
                ' session hospital code is bound.
                strSqlQry = "select gen_death_reg_no,gen_dr_slno ('" & Date.Today.Year & "',?) as slno  from Dual"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                Dim dtSeqNo As New DataTable()

                Using drSeqNo As OleDbDataReader = myCmd.ExecuteReader
                    dtSeqNo.Load(drSeqNo)
                End Using
                ' If exactly one row does not come back, the DTO keeps whatever DrSlno and DrNo it
                ' already held.
                If Not dtSeqNo Is Nothing AndAlso dtSeqNo.Rows.Count = 1 Then
                    DeathDetaildto.DrSlno = dtSeqNo.Rows(0)(1).ToString.Trim
                    DeathDetaildto.DrNo = dtSeqNo.Rows(0)(0).ToString.Trim
                End If

                With DeathDetaildto
                    ' There are 29 columns. DRD_DATE, the three age columns, DRD_ADMN and
                    ' DRD_DEATH are filled from literals, which leaves 23 placeholders. The 23
                    ' AddWithValue calls below bind by position, so their order must follow this
                    ' column list with those six skipped.
                    strSqlQry = "INSERT INTO deathregmast (dr_slno,DR_NO,DRD_DATE, PT_NO, SA_CODE,"
                    strSqlQry = strSqlQry & "    PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, "
                    strSqlQry = strSqlQry & "PTC_LOADD4, DRC_SEX, PTN_DAYAGE,PTN_MONTHAGE, PTN_YEARAGE,"
                    strSqlQry = strSqlQry & "RE_CODE,DRC_RELATIVE, DRD_ADMN, DRD_DEATH, BD_CODE,"
                    strSqlQry = strSqlQry & "DRC_ADDOCODE, DRC_DECDOCODE,DRC_MHCODE,DRC_TYPE,IPOP,us_code,"
                    strSqlQry = strSqlQry & "  DRC_Antecedent_cause,DRC_Underlying_cause,drc_DataFrom,IP_NO) "
                    ' DrdDate carries the date only, while admission and death use a 24-hour time
                    ' to suit the hh24 mask; a death at 2:07:09 PM is written as '.. 14:07:09 '.
                    strSqlQry = strSqlQry & " VALUES(?,?,to_date('" & .DrdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy'),"
                    strSqlQry = strSqlQry & "?,?,?,?,"
                    strSqlQry = strSqlQry & "?,?,?,?,"
                    ' The three ages are concatenated as bare numbers into the VALUES list.
                    strSqlQry = strSqlQry & "" & .DayAge & "," & .MonthAge & "," & .YearAge & ",?,"
                    strSqlQry = strSqlQry & "?,to_date('" & .DRDAdmitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                    strSqlQry = strSqlQry & "to_date('" & .DRDDeathDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                    strSqlQry = strSqlQry & " ?,?,?,?,"
                    strSqlQry = strSqlQry & " ?,?,?,"
                    strSqlQry = strSqlQry & " ?,?,?,?)"
                    myCmd.CommandText = strSqlQry
                    myCmd.Parameters.Clear()
                    myCmd.Parameters.AddWithValue("?", If(.DrSlno, ""))
                    myCmd.Parameters.AddWithValue("?", If(.DrNo, ""))
                    myCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                    myCmd.Parameters.AddWithValue("?", If(.SACode, ""))
                    myCmd.Parameters.AddWithValue("?", If(.PTName, ""))
                    myCmd.Parameters.AddWithValue("?", If(.Address1, ""))
                    myCmd.Parameters.AddWithValue("?", If(.Address2, ""))
                    myCmd.Parameters.AddWithValue("?", If(.Address3, ""))
                    myCmd.Parameters.AddWithValue("?", If(.Address4, ""))
                    myCmd.Parameters.AddWithValue("?", If(.Gender, ""))
                    myCmd.Parameters.AddWithValue("?", If(.RECode, ""))
                    myCmd.Parameters.AddWithValue("?", If(.Relative, ""))
                    myCmd.Parameters.AddWithValue("?", .BedCode.Trim)
                    myCmd.Parameters.AddWithValue("?", If(.AdDocCode, ""))
                    myCmd.Parameters.AddWithValue("?", If(.DeclareDocCode, ""))
                    ' DRC_MHCODE comes from the session hospital code; & "" turns a missing
                    ' session value into a string rather than Nothing.
                    myCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                    myCmd.Parameters.AddWithValue("?", If(.DRCType, ""))
                    myCmd.Parameters.AddWithValue("?", If(.IPOP, ""))
                    myCmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                    myCmd.Parameters.AddWithValue("?", If(.AnticedentCause, ""))
                    myCmd.Parameters.AddWithValue("?", If(.UnderlyingCause, ""))
                    myCmd.Parameters.AddWithValue("?", If(.DataFrom, ""))
                    myCmd.Parameters.AddWithValue("?", If(.IpNo, ""))
                    myCmd.ExecuteNonQuery()

                End With

                ' APC_DOCNO and PT_NO both receive the patient number, which is why PatientNo is
                ' bound twice below. APD_DATE is ServeDate and APD_DOCDATE is the death time.
                strSqlQry = "INSERT INTO APPLOG(APC_MODULE, APD_DATE, APC_DOCNO, "
                strSqlQry = strSqlQry & "    APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_AFTER,"
                strSqlQry = strSqlQry & "PT_NO,US_CODE, APC_REASON) "
                strSqlQry = strSqlQry & "values('WE',to_date('" & ServeDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                strSqlQry = strSqlQry & "?,to_date('" & DeathDetaildto.DRDDeathDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),'DEATH ENTERY',"
                strSqlQry = strSqlQry & "'Death Reason Changed','Death Reason Changed',?,"
                strSqlQry = strSqlQry & "?,'DEATH ENTRY FROM WEBEMR'"
                strSqlQry = strSqlQry & ")"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.UserCode, ""))
                myCmd.ExecuteNonQuery()

                ' Copies the admission's discharge diagnosis codes into DEATHICDS, one insert per
                ' row, under the serial obtained above. Nothing is inserted when LoadDiagnosis
                ' returns Nothing or an empty table.
                Dim dtDxSummary As DataTable = CISDl.LoadDiagnosis(DeathDetaildto.IpNo, "", "", 0L)
                If Not dtDxSummary Is Nothing AndAlso dtDxSummary.Rows.Count > 0 Then
                    For Each dr As DataRow In dtDxSummary.Rows
                        strSqlQry = "INSERT INTO DEATHICDS (DR_SLNO,IC_CODE,DIC_MHCODE)"
                        strSqlQry = strSqlQry & " VALUES(?,?,?)"
                        myCmd.CommandText = strSqlQry
                        myCmd.Parameters.Clear()
                        myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.DrSlno, ""))
                        myCmd.Parameters.AddWithValue("?", dr("ICD_CODE") & "")
                        myCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                        myCmd.ExecuteNonQuery()
                    Next
                End If
            Else
                ' Only the declaring doctor, death time, both causes and type are changed, and the
                ' row is found by PT_NO and IP_NO. The ICD steps below key on DrSlno, so the DTO
                ' must already carry the serial in edit mode.
                With DeathDetaildto
                    strSqlQry = "UPDATE deathregmast SET "
                    strSqlQry = strSqlQry & "DRC_DECDOCODE=?,"
                    strSqlQry = strSqlQry & "DRD_DEATH=to_date('" & .DRDDeathDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                    strSqlQry = strSqlQry & "DRC_Antecedent_cause=?,DRC_Underlying_cause=?,"
                    strSqlQry = strSqlQry & "DRC_TYPE=? "
                    strSqlQry = strSqlQry & "WHERE PT_NO=? AND IP_NO=?"
                    myCmd.CommandText = strSqlQry
                    myCmd.Parameters.Clear()
                    myCmd.Parameters.AddWithValue("?", If(.DeclareDocCode, ""))
                    myCmd.Parameters.AddWithValue("?", If(.AnticedentCause, ""))
                    myCmd.Parameters.AddWithValue("?", If(.UnderlyingCause, ""))
                    myCmd.Parameters.AddWithValue("?", If(.DRCType, ""))
                    myCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                    myCmd.Parameters.AddWithValue("?", If(.IpNo, ""))
                    myCmd.ExecuteNonQuery()
                End With

                strSqlQry = "INSERT INTO APPLOG(APC_MODULE, APD_DATE, APC_DOCNO, "
                strSqlQry = strSqlQry & "    APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_AFTER,"
                strSqlQry = strSqlQry & "PT_NO,US_CODE, APC_REASON) "
                strSqlQry = strSqlQry & "values('WE',to_date('" & ServeDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                strSqlQry = strSqlQry & "?,to_date('" & DeathDetaildto.DRDDeathDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),'DEATH ENTERY EDITTED',"
                strSqlQry = strSqlQry & "'Death Reason Changed','Death Reason Changed',?,"
                strSqlQry = strSqlQry & "?,'DEATH ENTRY FROM WEBEMR'"
                strSqlQry = strSqlQry & ")"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.UserCode, ""))
                myCmd.ExecuteNonQuery()

                ' Deleting and then re-inserting replaces the ICD list outright, so codes no
                ' longer in the discharge diagnosis disappear here as well.
                strSqlQry = "DELETE FROM DEATHICDS WHERE DR_SLNO=?"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.DrSlno, ""))
                myCmd.ExecuteNonQuery()

                Dim dtDxSummary As DataTable = CISDl.LoadDiagnosis(DeathDetaildto.IpNo, "", "", 0L)
                If Not dtDxSummary Is Nothing AndAlso dtDxSummary.Rows.Count > 0 Then
                    For Each dr As DataRow In dtDxSummary.Rows
                        With DeathDetaildto
                            strSqlQry = "INSERT INTO DEATHICDS (DR_SLNO,IC_CODE,DIC_MHCODE)"
                            strSqlQry = strSqlQry & " VALUES(?,?,?)"
                            myCmd.CommandText = strSqlQry
                            myCmd.Parameters.Clear()
                            myCmd.Parameters.AddWithValue("?", If(.DrSlno, ""))
                            myCmd.Parameters.AddWithValue("?", dr("ICD_CODE") & "")
                            myCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                            myCmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            End If

            ' Runs for both page modes and stamps the same death time on the discharge summary.
            ' The binding order ip_no then pt_no follows the WHERE clause.
            strSqlQry = "Update " & ClinicalUser & "dischargesummary set DEATHDATE=to_date('" & DeathDetaildto.DRDDeathDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss') "
            strSqlQry = strSqlQry & " where ip_no=? and pt_no=?"
            myCmd.CommandText = strSqlQry
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.IpNo, ""))
            myCmd.Parameters.AddWithValue("?", If(DeathDetaildto.PatientNo, ""))
            myCmd.ExecuteNonQuery()

            ' Nothing is committed until every statement has succeeded, so the register, audit,
            ' ICD and summary changes land together or not at all.
            myTransaction.Commit()
            MyConnection.Close()
            Return True
        Catch ex As Exception
            ' The original exception is kept as InnerException of the rethrown one after rollback
            ' and logging.
            If myTransaction IsNot Nothing Then myTransaction.Rollback()
            Call myAppset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Patient Death", ex)
        Finally
            myCmd.Dispose()
            MyConnection.Dispose()
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Always clears the entry's ICD codes, then either deletes the register row or blanks its
    ''' death fields depending on DRC_DATAFROM. An audit row is written in each case and everything
    ''' runs in a single transaction. DeathDAte is used only as the audit document date.
    ''' </summary>
    Public Function DeleteDeathEntry(ByVal DrSlno As String, ByVal PatientNo As String, ByVal UserId As String, ByVal DeathDAte As Date) As Boolean
        Dim MyConnection As New OleDbConnection()
        Dim myCmd As New OleDbCommand()
        Dim myAppset As New AppSettings()
        Dim myTransaction As OleDbTransaction
        Dim ServeDate As DateTime
        Dim strSqlQry As String = ""
        Dim Sqlqry As String = ""
        Dim ClinicalUser As String = ""
        Dim clsComm As New ClassDbFunctions
        Dim CISDl As New DischargeDiagnosisDAL

        clsComm.ConvertToDate(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), ServeDate, "dd/MM/yyyy hh:mm:ss tt")
        Try

            MyConnection.ConnectionString = myAppset.GetConnectionString
            MyConnection.Open()
            ClinicalUser = myAppset.GetClinicalUser
            myCmd.Connection = MyConnection
            myTransaction = MyConnection.BeginTransaction
            myCmd.Transaction = myTransaction


            strSqlQry = "Delete From Deathicds Where Dr_Slno = ?"
            myCmd.CommandText = strSqlQry
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("?", If(DrSlno, ""))
            myCmd.ExecuteNonQuery()


            ' Nvl maps a null DRC_DATAFROM to 'N'. If no row matches, ExecuteScalar returns
            ' Nothing and & "" makes it an empty string, so control goes to the Else branch, whose
            ' update then touches no rows.
            strSqlQry = "Select Nvl(Drc_Datafrom,'N') Drc_Datafrom From Deathregmast Where Dr_Slno = ? "
            myCmd.CommandText = strSqlQry
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("?", If(DrSlno, ""))
            Dim sDatafrom As String = myCmd.ExecuteScalar & ""

            ' Only entries whose DRC_DATAFROM is 'E' are removed outright. Every other entry keeps
            ' its row, with the declaring doctor, causes and type set to null and all other fields
            ' left as they were.
            If sDatafrom = "E" Then
                strSqlQry = "Delete From Deathregmast Where Dr_Slno = ?"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", If(DrSlno, ""))
                myCmd.ExecuteNonQuery()

                strSqlQry = "Insert Into Applog(Apc_Module, Apd_Date, Apc_Docno, "
                strSqlQry = strSqlQry & "Apd_Docdate, Apc_Type, Apc_Before, Apc_After,"
                strSqlQry = strSqlQry & "Pt_No,Us_Code, Apc_Reason) "
                strSqlQry = strSqlQry & "Values('We',To_Date('" & ServeDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                strSqlQry = strSqlQry & "?,To_Date('" & DeathDAte.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                strSqlQry = strSqlQry & "'Death Entry Deleted','Death Reason Changed','Death Reason Changed',?,"
                strSqlQry = strSqlQry & "?,'Death Entry From Webemr'"
                strSqlQry = strSqlQry & ")"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                ' As in SaveDeath, the patient number fills both APC_DOCNO and PT_NO.
                myCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(UserId, ""))
                myCmd.ExecuteNonQuery()
            Else
                strSqlQry = "Update Deathregmast Set "
                strSqlQry = strSqlQry & "Drc_Decdocode = Null,"
                strSqlQry = strSqlQry & "Drc_Antecedent_Cause = Null,Drc_Underlying_Cause = Null,"
                strSqlQry = strSqlQry & "Drc_Type = Null "
                strSqlQry = strSqlQry & "Where Dr_Slno=?"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", If(DrSlno, ""))
                myCmd.ExecuteNonQuery()

                strSqlQry = "Insert Into Applog(Apc_Module, Apd_Date, Apc_Docno, "
                strSqlQry = strSqlQry & "Apd_Docdate, Apc_Type, Apc_Before, Apc_After,"
                strSqlQry = strSqlQry & "Pt_No,Us_Code, Apc_Reason) "
                strSqlQry = strSqlQry & "Values('We',To_Date('" & ServeDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                strSqlQry = strSqlQry & "?,To_Date('" & DeathDAte.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh24:mi:ss'),"
                ' The APC_TYPE text separates this clear-out from the outright delete above
                ' ('Death Entry Deleted').
                strSqlQry = strSqlQry & "'Death Entry Modification','Death Reason Changed','Death Reason Changed',?,"
                strSqlQry = strSqlQry & "?,'Death Entry From Webemr'"
                strSqlQry = strSqlQry & ")"
                myCmd.CommandText = strSqlQry
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
                myCmd.Parameters.AddWithValue("?", If(UserId, ""))
                myCmd.ExecuteNonQuery()
            End If
            ' The ICD delete and the chosen branch commit together; an exception at any step rolls
            ' back all of them.
            myTransaction.Commit()
            MyConnection.Close()
            Return True

        Catch ex As Exception
            If myTransaction IsNot Nothing Then myTransaction.Rollback()
            Call myAppset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Patient Death Entry", ex)
        Finally
            myCmd.Dispose()
            MyConnection.Dispose()
        End Try

    End Function

End Class
