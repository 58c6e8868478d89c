' Holds the methods for signing a visit, reading a consultation's complaint and history notes,
' saving and reading admission history and its templates, and finding a patient's latest
' consultation key with a doctor. Each public method opens its own OLE DB connection from
' AppSettings and sets the class field sClinicalUser, which is put in front of the clinical table
' names. Text input is bound to positional "?" markers through AddSqlParameter. SaveSign and
' SaveAdmissionHistory each run their writes in one transaction and roll it back on error. On any
' exception each method logs through SaveTextToFile and returns a fallback value: Nothing, "N",
' False or 0.
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OpConsultDAL


    ''' <summary>
    ''' Adds a value for the next "?" marker. OLE DB matches markers by position, so the name "?"
    ''' plays no part in binding, and calls must follow the order of the markers in the SQL text. A
    ''' Nothing value binds as an empty string.
    ''' </summary>
    Private Sub AddSqlParameter(ByVal cmd As OleDb.OleDbCommand, ByVal value As String)
        If value Is Nothing Then value = ""
        cmd.Parameters.AddWithValue("?", value)
    End Sub

#Region "PATIENT VIEW - AMD 2 , OP, IP  ALSO"

    ''' <summary>
    ''' Signs a doctor's visit after checking the doctor's signature password. It returns "P" when
    ''' the password does not match or no stored password exists, "Y" after both tables are updated,
    ''' and "N" on any error. The check runs before the transaction starts, so a "P" result changes
    ''' nothing.
    ''' </summary>
    Public Function SaveSign(ByVal Ptno As String, ByVal VscSlno As String, ByVal DoCode As String, ByVal CvSlno As String, ByVal Password As String) As String
        Dim _AppSettings As New AppSettings
        Dim cnn As New OleDb.OleDbConnection
        Dim sql As String
        Dim cmd As New OleDb.OleDbCommand
        Dim strPass As String
        Dim trans As OleDb.OleDbTransaction = Nothing
        'Checking Password
        Try
            cnn.ConnectionString = _AppSettings.GetConnectionString
            sClinicalUser = _AppSettings.GetClinicalUser
            cnn.Open()
            cmd.Connection = cnn
            ' ExecuteScalar takes the first column of the first row, so only one SIG_PASS value
            ' per doctor is read.
            sql = "Select SIG_PASS from " & sClinicalUser & "SIGNATURE where do_code=?"
            cmd.CommandText = sql
            AddSqlParameter(cmd, DoCode)
            strPass = cmd.ExecuteScalar & ""
            ' Concatenating with an empty string means strPass is never Nothing here. A doctor
            ' with no SIGNATURE row therefore gets an empty decoded value, and the method returns
            ' "P".
            If Not strPass Is Nothing Then
                strPass = Encript(strPass.ToString.Trim & "", "D")
                ' The stored value is decoded with Encript in "D" mode, and the comparison ignores
                ' case. OrElse stops at an empty value, so Password is read only when a stored
                ' password exists. If Password is Nothing at that point, ToUpper raises an error
                ' and the result is "N".
                If strPass = "" OrElse strPass.ToUpper <> Password.ToUpper Then
                    cnn.Close()
                    Return "P"
                End If
            End If

            ' Both updates share one transaction, so the visit row and the consultation row are
            ' signed together or not at all. Each update stamps the session user code and the
            ' database's sysdate.
            trans = cnn.BeginTransaction
            cmd.Transaction = trans
            ' A non-empty CvSlno narrows both updates to that CV_SLNO. An empty CvSlno signs every
            ' row matching the patient, visit and doctor, and so does Nothing, which VB compares
            ' equal to an empty string.
            If CvSlno <> "" Then
                sql = "update visitdetl set vsc_signed='Y',vsc_signeduscode=?,"
                sql += " VSD_SIGNEDDATE=sysdate where pt_no=? and VSC_SLNO=? "
                sql += " and Do_code=? and CV_SLNO=?"
                cmd.CommandText = sql
                ' The command still holds the DoCode value from the password query, so it is
                ' cleared first. The five values then bind in marker order: user, patient, visit,
                ' doctor, CV_SLNO.
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, HttpContext.Current.Session("UserCode") & "")
                AddSqlParameter(cmd, Ptno)
                AddSqlParameter(cmd, VscSlno)
                AddSqlParameter(cmd, DoCode)
                AddSqlParameter(cmd, CvSlno)
                cmd.ExecuteNonQuery()

                sql = "update " & sClinicalUser & "Oppatientconsult set OPC_signed='Y',opc_signeduscode=?,"
                sql += " OPD_SIGNEDDATE=sysdate where pt_no=? and VSC_SLNO=? "
                sql += " and Do_code=? and CV_SLNO=?"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, HttpContext.Current.Session("UserCode") & "")
                AddSqlParameter(cmd, Ptno)
                AddSqlParameter(cmd, VscSlno)
                AddSqlParameter(cmd, DoCode)
                AddSqlParameter(cmd, CvSlno)
                cmd.ExecuteNonQuery()


            Else
                sql = "update visitdetl set vsc_signed='Y',vsc_signeduscode=?,"
                sql += " VSD_SIGNEDDATE=sysdate where pt_no=? and VSC_SLNO=? "
                sql += " and Do_code=?"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, HttpContext.Current.Session("UserCode") & "")
                AddSqlParameter(cmd, Ptno)
                AddSqlParameter(cmd, VscSlno)
                AddSqlParameter(cmd, DoCode)
                cmd.ExecuteNonQuery()

                sql = "update " & sClinicalUser & "Oppatientconsult set OPC_signed='Y',opc_signeduscode=?,"
                sql += " OPD_SIGNEDDATE=sysdate where pt_no=? and VSC_SLNO=? "
                sql += " and Do_code=?"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                AddSqlParameter(cmd, HttpContext.Current.Session("UserCode") & "")
                AddSqlParameter(cmd, Ptno)
                AddSqlParameter(cmd, VscSlno)
                AddSqlParameter(cmd, DoCode)
                cmd.ExecuteNonQuery()

            End If

            trans.Commit()
            cnn.Close()
            Return "Y"
        Catch ex As Exception
            ' trans is still Nothing when the failure happens before BeginTransaction, for example
            ' during the password query, and then there is nothing to roll back.
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "N"
        Finally
            cnn.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Shifts each character code by 10: up in "E" mode and down in any other mode. For example,
    ''' "A" (code 65) becomes "K" (75) with "E", and "K" becomes "A" with "D". Mid is 1-based, hence
    ''' the loop from 1. An empty input gives an empty string.
    ''' </summary>
    Private Function Encript(ByVal sPassword As String, Optional sMode As String = "E") As String
        Dim I As Integer
        Dim temp As String = ""
        For I = 1 To Len(sPassword)
            If sMode = "E" Then
                temp = temp & Chr(Asc(Mid(sPassword, I, 1)) + 10)
            Else
                temp = temp & Chr(Asc(Mid(sPassword, I, 1)) - 10)
            End If
        Next
        Return temp
    End Function

    ''' <summary>
    ''' Reads one consultation's rows for the nine edc_repkey names in the IN list. Each row holds
    ''' the saved EDC_REMARKS text and its edc_repkey. No ORDER BY is applied, so callers must find
    ''' a section by edc_repkey, not by row position.
    ''' </summary>
    Public Function GetComplaintsAndHistory(ByVal OPnkey As Int64) As DataTable
        Dim _AppSettings As New AppSettings
        Dim cnn As New OleDb.OleDbConnection
        Dim sql As String
        Dim cmd As New OleDb.OleDbCommand
        Dim da As Data.OleDb.OleDbDataReader
        Dim dtTble As New DataTable
        Dim _aPP As New AppSettings
        Try
            sClinicalUser = _aPP.GetClinicalUser()
            cnn.ConnectionString = _AppSettings.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            sql = "select EDC_REMARKS,edc_repkey from " & sClinicalUser & "emr_datamast," & sClinicalUser & "complaintexam "
            sql += "where emr_datamast.edn_slno=complaintexam.edn_slno and edn_type='10'"
            ' OPnkey is written into the SQL text as a number rather than bound. It is compared
            ' with opn_key, the same column whose maximum GetLastConsultation returns.
            sql += " and opn_key=" & OPnkey & " and edc_repkey in ('FOLLOWUP','COMPLAINT','LOCALEXAM','GENERALEXAM','HISTORY','TREATMENTPLAN','FAMILYHISTORY','PRESENTINGCOMPLAINT','OTHERINVGST')"
            cmd.CommandText = sql
            da = cmd.ExecuteReader
            Using da
                dtTble.Load(da)
            End Using

            cnn.Close()
            Return dtTble
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cnn.Dispose()
        End Try
    End Function
#End Region

#Region "Admission History"

    ''' <summary>
    ''' Keeps one admission history row per patient, visit and AHC_PTYPE: it updates the row when
    ''' one exists and inserts one otherwise. It returns True after commit, and False on any error
    ''' after rolling back.
    ''' </summary>
    Public Function SaveAdmissionHistory(ByVal _AdmnHistory As AdmissionhistoryDto) As Boolean

        Dim _AppSetting As New AppSettings
        Dim _trans As OleDb.OleDbTransaction = Nothing
        Dim _cmd As New OleDb.OleDbCommand
        Dim _cnn As New OleDb.OleDbConnection
        Dim blnResult As Boolean = False
        Dim AhnKey As Long

        Dim sql As String = ""
        Try

            sClinicalUser = _AppSetting.GetClinicalUser
            _cnn = New OleDb.OleDbConnection
            _cnn.ConnectionString = _AppSetting.GetConnectionString
            _cnn.Open()
            _cmd.Connection = _cnn
            _trans = _cnn.BeginTransaction
            _cmd.Transaction = _trans

            sql = "Select Ahn_Key from " & sClinicalUser & "Admissionhistory where pt_no=? and VSC_SLNO=? and AHC_PTYPE=?"
            _cmd.CommandText = sql
            AddSqlParameter(_cmd, _AdmnHistory.PT_NO)
            AddSqlParameter(_cmd, _AdmnHistory.VSC_SLNO)
            AddSqlParameter(_cmd, _AdmnHistory.AHC_PTYPE)
            ' Val turns a missing row, read as an empty string, into 0, so 0 selects the insert
            ' path. This works because keys made below start at 1.
            AhnKey = Val(_cmd.ExecuteScalar & "")
            If AhnKey = 0 Then

                ' The exclusive lock lasts until the transaction commits or rolls back, so no
                ' other session can insert between reading the maximum key and using it. For
                ' example, when the highest key is 41, the new row gets 42. On an empty table nvl
                ' gives 0, so the first key is 1.
                sql = "Lock table " & sClinicalUser & "Admissionhistory in exclusive mode"
                _cmd.CommandText = sql
                _cmd.Parameters.Clear()
                _cmd.ExecuteNonQuery()

                sql = "Select  nvl(max(Ahn_Key),0)+1 AhnKey from " & sClinicalUser & "Admissionhistory"
                _cmd.CommandText = sql
                _cmd.Parameters.Clear()
                AhnKey = _cmd.ExecuteScalar

                sql = "insert into " & sClinicalUser & "Admissionhistory( AHN_KEY ,VSC_SLNO,PT_NO,DO_CODE ,AHC_PTYPE,AHC_COMPLAINTS,AHC_HISTORY, "
                sql = sql & "AHN_RESPIRATION,AHN_PULSE,AHN_SBP, AHN_DBP,AHN_TEMPRATURE, AHN_WEIGHT,AHC_EXAM ,AHC_DIAGNOSIS, "
                sql = sql & "AHC_ISOLATION,AHC_VITALSIGN,AHC_DIET,AHC_ACTIVITY,AHN_COST,AHC_PLAN, AHC_PDOCODE,AHC_EDDATE,"
                sql = sql & "US_CODE,BDC_NO,AHD_VSDDATE,AHD_ENTRYDATE)"
                ' Text fields are bound through markers, but the numeric vitals and the cost are
                ' written into the SQL text as Val results. Text that does not start with a number
                ' is stored as 0: "72" gives 72, while "abc" or "" gives 0.
                sql = sql & " Values(" & AhnKey & ",?,?,?,"
                sql = sql & "?,?,?,"
                sql = sql & "" & Val(_AdmnHistory.AHN_RESPIRATION) & "," & Val(_AdmnHistory.AHN_PULSE) & "," & Val(_AdmnHistory.AHN_SBP) & "," & Val(_AdmnHistory.AHN_DBP) & ","
                sql = sql & "" & Val(_AdmnHistory.AHN_TEMPRATURE) & "," & Val(_AdmnHistory.AHN_WEIGHT) & ",?,"
                sql = sql & "?, "
                sql = sql & "?,?,"
                sql = sql & "?,?,"
                sql = sql & "" & Val(_AdmnHistory.AHN_COST) & "," & "?,?,sysdate,"
                sql = sql & "?,?,"
                ' AHD_VSDDATE keeps only the date part of VisitDate. Oracle format masks ignore
                ' case, so 'mm' here reads the month; minutes would be 'mi'.
                sql = sql & "to_date('" & _AdmnHistory.VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),sysdate)"
                _cmd.CommandText = sql
                _cmd.Parameters.Clear()
                ' The sixteen values follow the marker order in the text: visit, patient, doctor,
                ' type, complaints, history, exam, diagnosis, isolation, vital signs, diet,
                ' activity, plan, preparing doctor, session user, then BDC_NO.
                AddSqlParameter(_cmd, _AdmnHistory.VSC_SLNO)
                AddSqlParameter(_cmd, _AdmnHistory.PT_NO)
                AddSqlParameter(_cmd, _AdmnHistory.DO_CODE)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_PTYPE)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_COMPLAINTS)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_HISTORY)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_EXAM)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_DIAGNOSIS)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_ISOLATION)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_VITALSIGN)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_DIET)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_ACTIVITY)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_PLAN)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_PDOCODE)
                AddSqlParameter(_cmd, HttpContext.Current.Session("UserCode") & "")
                AddSqlParameter(_cmd, _AdmnHistory.BDC_NO & "")
                _cmd.ExecuteNonQuery()
            Else
                ' The update leaves AHN_KEY, VSC_SLNO, PT_NO, DO_CODE, AHD_VSDDATE and
                ' AHD_ENTRYDATE as first saved. It restamps AHC_EDDATE with sysdate and US_CODE
                ' with the session user. Unlike the insert, it trims AHC_ISOLATION.
                sql = "Update " & sClinicalUser & "Admissionhistory set AHC_PTYPE=?,AHC_COMPLAINTS=?,AHC_HISTORY=?, "
                sql = sql & " AHN_RESPIRATION=" & Val(_AdmnHistory.AHN_RESPIRATION) & ",AHN_PULSE=" & Val(_AdmnHistory.AHN_PULSE) & ",AHN_SBP=" & Val(_AdmnHistory.AHN_SBP) & ",AHN_DBP=" & Val(_AdmnHistory.AHN_DBP) & ",AHN_TEMPRATURE=" & Val(_AdmnHistory.AHN_TEMPRATURE) & ",AHN_WEIGHT=" & Val(_AdmnHistory.AHN_WEIGHT) & ",AHC_EXAM=?, "
                sql = sql & " AHC_DIAGNOSIS=?,AHC_ISOLATION=?,AHC_VITALSIGN=?,AHC_DIET=?,AHC_ACTIVITY=?, "
                sql = sql & " AHN_COST='" & Val(_AdmnHistory.AHN_COST) & "',AHC_PLAN=?, AHC_PDOCODE=?,AHC_EDDATE= sysdate,US_CODE=?, BDC_NO=? "
                sql = sql & " Where Ahn_Key=" & AhnKey & ""
                _cmd.CommandText = sql
                _cmd.Parameters.Clear()
                ' Thirteen values bind in marker order. AhnKey goes into the WHERE text as a
                ' number.
                AddSqlParameter(_cmd, _AdmnHistory.AHC_PTYPE)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_COMPLAINTS)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_HISTORY)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_EXAM)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_DIAGNOSIS)
                AddSqlParameter(_cmd, Trim(_AdmnHistory.AHC_ISOLATION))
                AddSqlParameter(_cmd, _AdmnHistory.AHC_VITALSIGN)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_DIET)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_ACTIVITY)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_PLAN)
                AddSqlParameter(_cmd, _AdmnHistory.AHC_PDOCODE)
                AddSqlParameter(_cmd, HttpContext.Current.Session("UserCode") & "")
                AddSqlParameter(_cmd, _AdmnHistory.BDC_NO & "")
                _cmd.ExecuteNonQuery()
            End If
            ' Committing also releases the table lock taken on the insert path.
            _trans.Commit()
            _cnn.Close()

            blnResult = True
            Return blnResult

        Catch ex As Exception
            If _trans IsNot Nothing Then
                If _trans IsNot Nothing Then _trans.Rollback()
            End If
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            blnResult = False
            Return blnResult
        Finally
            _cmd.Dispose()
            _cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a patient's admission history rows for one AHC_PTYPE, limited to one visit only when
    ''' VscSlno is non-empty. A Nothing VscSlno compares equal to "" and also means every visit. The
    ''' outer join to Doctor keeps rows with no matching preparing doctor; their PreParedDoc is
    ''' null.
    ''' </summary>
    Public Function GetAdmissionHistory(ByVal ptNo As String, ByVal VscSlno As String, ByVal sType As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _cnn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _oDt As New DataTable
        Dim sql As String
        Try
            sClinicalUser = _AppSettings.GetClinicalUser

            _cnn.ConnectionString = _AppSettings.GetConnectionString
            _cnn.Open()
            _cmd.Connection = _cnn
            sql = "select AHN_KEY,VSC_SLNO,PT_NO,Admissionhistory.DO_CODE,AHC_PTYPE,AHC_COMPLAINTS,AHC_HISTORY,AHN_RESPIRATION,AHN_PULSE,AHN_SBP,AHN_DBP,AHN_TEMPRATURE,"
            sql = sql & " AHN_WEIGHT,AHC_EXAM,AHC_DIAGNOSIS,AHC_ISOLATION,AHC_VITALSIGN,AHC_DIET,AHC_ACTIVITY,AHN_COST,AHC_PLAN,AHC_PDOCODE,AHC_EDDATE,Admissionhistory.US_CODE,"
            sql = sql & " BDC_NO,AHD_VSDDATE,AHD_ENTRYDATE,doctor.doc_name PreParedDoc from " & sClinicalUser & "Admissionhistory,Doctor "
            sql = sql & " where Admissionhistory.AHC_PDOCODE=Doctor.do_code(+) and  pt_no=?"
            ' Each value is added right after its marker is appended, which keeps the positional
            ' binding right whether or not the visit filter is present.
            AddSqlParameter(_cmd, ptNo)
            If VscSlno <> "" Then
                sql = sql & "  and VSC_SLNO=?"
                AddSqlParameter(_cmd, VscSlno)
            End If
            sql = sql & " and AHC_PTYPE=?"
            AddSqlParameter(_cmd, sType)
            _cmd.CommandText = sql

            Using dr = _cmd.ExecuteReader
                _oDt.Load(dr)
            End Using

            _cnn.Close()
            Return _oDt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cnn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists templates whose ADMHIST_STATUS is 'Y', ordered by name. A non-empty sWord filters by a
    ''' case-insensitive substring: "card" becomes the pattern "%CARD%" and is compared with the
    ''' upper-cased name. Nothing or an empty sWord returns every active template.
    ''' </summary>
    Public Function GetAdmissionHistoryTemplate(ByVal sWord As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _cnn As New OleDb.OleDbConnection
        Dim _cmd As New OleDb.OleDbCommand
        Dim _oDt As New DataTable
        Dim sql As String
        Try
            sClinicalUser = _AppSettings.GetClinicalUser

            _cnn.ConnectionString = _AppSettings.GetConnectionString
            _cnn.Open()
            _cmd.Connection = _cnn
            sql = "select ADMHIST_CODE, ADMHIST_NAME, ADMHIST_ISOLATION, ADMHIST_VITALSIGNS, ADMHIST_DIET, ADMHIST_ACTIVITY,DO_CODE, SP_CODE "
            sql = sql & " from " & sClinicalUser & "ADMHISTORY where ADMHIST_STATUS='Y' "
            If sWord <> "" Then
                sql = sql & "AND upper(ADMHIST_NAME) like ? "
                AddSqlParameter(_cmd, "%" & sWord.ToUpper & "%")
            End If
            sql = sql & "ORDER BY ADMHIST_NAME"
            _cmd.CommandText = sql
            Using dr = _cmd.ExecuteReader
                _oDt.Load(dr)
            End Using
            _cnn.Close()
            Return _oDt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _cnn.Dispose()
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Returns the highest opn_key for this patient with this doctor. It returns 0 when there is
    ''' none, because nvl replaces the null maximum. 0 is also the result on error, so a caller
    ''' cannot tell the two cases apart.
    ''' </summary>
    Public Function GetLastConsultation(ByVal pt_no As String, ByVal doCode As String) As Int64
        Dim _AppSettings As New AppSettings
        Dim cnn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim sql As String
        Dim totCount As Int64 = 0

        Try

            sClinicalUser = _AppSettings.GetClinicalUser()
            cnn.ConnectionString = _AppSettings.GetConnectionString
            cnn.Open()
            cmd.Connection = cnn
            sql = "select nvl(max(opn_key),0) from " & sClinicalUser & "oppatientconsult where pt_no=? and do_code=?"
            cmd.CommandText = sql
            AddSqlParameter(cmd, pt_no)
            AddSqlParameter(cmd, doCode)
            totCount = cmd.ExecuteScalar
            cnn.Close()
            Return totCount
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cnn.Dispose()
        End Try
    End Function

End Class
