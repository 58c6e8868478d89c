' Data-access methods for investigation orders, insurance authorisation requests and result-viewed
' SMS alerts, written in Oracle-style SQL over OleDb. Each method opens its own connection from
' the AppSettings connection string and sends values as positional "?" parameters. Each disposes
' its command and connection in Finally. On any exception a method logs the error through
' SaveTextToFile and returns a failure marker ("Failed" or Nothing) instead of rethrowing.
' SendSMSWhenDoctorMarkedtheLabresultsAsViewed stamps a view time on testresult or scanresult
' rows, and GetLatestSMSTime reads the newest of those stamps back.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Reflection
Imports System.Net.WebRequestMethods
Imports System.Web.HttpServerUtility

Partial Public Class InvestigationDAL

    ''' <summary>
    ''' Works in one of two modes inside a single transaction. With bInsert it writes the
    ''' authorisation ID onto the consultation row. Otherwise it resets every insurance procedure
    ''' request line for the patient and visit, and cancels the unbilled procedure requests tied to
    ''' them. It returns "Success" only after Commit; any exception rolls back all statements run so
    ''' far and returns "Failed".
    ''' </summary>
    Public Function UpdateAuthorizationID(_OpConsultDto As Core.OpConsultDto, Optional bInsert As Boolean = False) As String
        Dim objset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim objTrans As OleDbTransaction
        Dim conn As New OleDbConnection
        Dim dbFunc As New ClassDbFunctions

        Dim sSql As String = ""
        Dim sSql1 As String = ""
        Dim DtProcReq As New DataTable
        Dim _readerProcReq As OleDbDataReader
        Dim DtProcReqDetl As New DataTable
        Dim _readerProcReqDtl As OleDbDataReader
        Dim oDRRow As DataRow
        Dim sPRSLNo As String
        Dim sBMCSLNO As String
        Dim iCount As Integer
        Dim sIncSlno As String = ""
        Dim slno As String = ""
        Try

            ' sClinicalUser is concatenated directly in front of the table name, so its value must
            ' form a valid table reference when joined to "oppatientconsult".
            sClinicalUser = objset.GetClinicalUser
            conn.ConnectionString = objset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' OleDb requires every command run on a connection with a pending transaction to carry
            ' that transaction, which is why cmd.Transaction is set before either branch runs.
            objTrans = conn.BeginTransaction
            cmd.Transaction = objTrans
            If bInsert Then
                sSql = " Update  " & sClinicalUser & "oppatientconsult set OPC_eAuthID=?"
                sSql &= " where OPN_KEY=?"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                ' If(CObj(x), DBNull.Value) turns a Nothing property into DBNull so the provider
                ' sends SQL NULL. The "?" markers are positional, so the AddWithValue calls must
                ' follow the order of the markers in the SQL.
                cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.eAuthID), DBNull.Value))
                cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.OpnKey), DBNull.Value))
                cmd.ExecuteNonQuery()
            Else
                ' The (+) marks make the patprocdreq tables optional, so insurance detail lines
                ' with no matching procedure request still come back. The bmc_slno(+) is null
                ' condition lets only unbilled request rows join.
                sSql1 = "SELECT INSPROCREQdetl.PD_CODE,NVL(INSPROCREQdetl.INS_MARK,'N') BILLED_CANCELLED ,INSPROCREQMST.INC_SLNO,INSPROCREQdetl.pr_slno "
                sSql1 &= " FROM INSPROCREQdetl, INSPROCREQMST, patprocdreqmst, patprocdreqdet "
                sSql1 &= " WHERE INSPROCREQMST.INC_SLNO=INSPROCREQdetl.INC_SLNO and  "
                sSql1 &= " INSPROCREQdetl.pr_slno=patprocdreqdet.pr_slno(+) and INSPROCREQdetl.pd_code=patprocdreqdet.pd_code(+) "
                sSql1 &= " and patprocdreqmst.pr_slno(+)=patprocdreqdet.pr_slno"
                sSql1 &= " and patprocdreqdet.bmc_slno(+) is null "
                sSql1 &= " and INSPROCREQMST.PT_NO=?  "
                sSql1 &= " AND INSPROCREQMST.INC_VSCSLNO = ?"
                cmd.CommandText = sSql1
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.PatientNo), DBNull.Value))
                cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.VisitSlNo), DBNull.Value))
                DtProcReq.Clear()
                DtProcReq.Reset()
                _readerProcReq = cmd.ExecuteReader()
                Using _readerProcReq
                    DtProcReq.Load(_readerProcReq)
                End Using
                ' The DataTable is a snapshot taken before any update. Pr_slno read from a row
                ' therefore still holds its old value after the update below blanks it in the
                ' database.
                For Each oDRRow In DtProcReq.Rows
                    sSql1 = ""
                    ' This counts lines of the same INC_SLNO that are already marked. The count
                    ' runs before this row's reset, so marks still present on sibling lines are
                    ' included.
                    sSql1 = "SELECT COUNT(*) countPR FROM INSPROCREQdetl WHERE INC_SLNO=? and nvl(INS_MARK,'N') <> 'N'"
                    cmd.CommandText = sSql1
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", oDRRow("Inc_Slno"))
                    iCount = cmd.ExecuteScalar()
                    ' sIncSlno remembers only the last master reopened, so consecutive rows for
                    ' the same INC_SLNO reopen it just once. For example, three lines of one
                    ' request with two marked give iCount 2 on the first row, which triggers one
                    ' update, and later rows are skipped.
                    If iCount > 0 And sIncSlno <> oDRRow("Inc_Slno") Then
                        ' The master is reopened by blanking INC_CLOSE and the payer authorisation
                        ' ID, and inn_resubcount is raised by one. The subquery reads the current
                        ' value, so null becomes 1 and 2 becomes 3.
                        sSql = "update insprocreqmst set INC_CLOSE='',INC_EAUTHIDPAYER='', inn_resubcount=(select nvl(inn_resubcount,0)+1 from insprocreqmst  where inc_slno=?)  where inc_slno=?"
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", oDRRow("Inc_Slno"))
                        cmd.Parameters.AddWithValue("?", oDRRow("Inc_Slno"))
                        cmd.ExecuteNonQuery()
                        sIncSlno = oDRRow("Inc_Slno")
                    End If
                    ' The detail line is returned to the unmarked 'N' state, and its file path,
                    ' procedure request link, denial code, user codes and send date are cleared.
                    sSql = "update insprocreqdetl set INS_MARK = 'N',inc_filepath='',Pr_slno='',inc_DenialCode='',MARK_USCODE = '',INS_SENDUSCOD='',INS_SENDDATE=NULL where inc_slno=? and pd_code=?"
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", oDRRow("Inc_Slno"))
                    cmd.Parameters.AddWithValue("?", oDRRow("PD_CODE"))
                    cmd.ExecuteNonQuery()
                    ' The procedure request master is cancelled only while it has no bill. When
                    ' the row's Pr_slno is DBNull, the WHERE clause matches nothing.
                    sSql = "update PATPROCDREQMST SET prc_cancel='C' WHERE  Pr_slno=? and pt_no=? and do_code=? and VISIT_SLNO = ?  and bmc_slno is null"
                    cmd.CommandText = sSql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", oDRRow("Pr_slno"))
                    cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.PatientNo), DBNull.Value))
                    cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.DoctorCode), DBNull.Value))
                    cmd.Parameters.AddWithValue("?", If(CObj(_OpConsultDto.VisitSlNo), DBNull.Value))
                    cmd.ExecuteNonQuery()
                Next
            End If

            ' Commit runs only after every statement in the chosen branch has succeeded, so a
            ' partial reset is never kept.
            objTrans.Commit()
            conn.Close()
            Return "Success"
        Catch ex As Exception
            If objTrans IsNot Nothing Then
                If objTrans IsNot Nothing Then objTrans.Rollback()
            End If
            ' The log text reads HttpContext.Current.Request, so these methods assume they run
            ' inside a web request.
            objset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed"
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This reads the rate-edit flag and rate of a procedure code for one hospital code. No match
    ''' gives an empty DataTable, and an error gives Nothing.
    ''' </summary>
    Public Function CheckNNullPdCode(ByVal sPdCode As String, ByVal sHoCode As String) As DataTable

        Dim objset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim _dt As New DataTable
        Dim conn As New OleDbConnection
        Dim _reader As OleDbDataReader
        Dim sSql As String = ""
        Try

            conn.ConnectionString = objset.GetConnectionString
            conn.Open()
            sClinicalUser = objset.GetClinicalUser
            cmd.Connection = conn
            sSql = " SELECT PDC_RATEDIT,PDN_RATE FROM PRODESCRIPTION_MULTI WHERE "
            sSql += " PD_CODE = ? AND MH_CODE = ? "
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(CObj(sPdCode), DBNull.Value))
            cmd.Parameters.AddWithValue("?", If(CObj(sHoCode), DBNull.Value))
            _reader = cmd.ExecuteReader()
            Using _reader
                _dt.Load(_reader)
            End Using
            conn.Close()
            Return _dt
        Catch ex As Exception
            objset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This returns the hospital's MHC_WINSOFTBLCKINVVAL flag, with NVL giving 'N' when the column
    ''' is null. It returns an empty string when no multihospital row matches and Nothing on error.
    ''' </summary>
    Public Function CheckInvestgationBlock() As String
        Dim objset As New AppSettings
        Dim cmd As New OleDbCommand
        Dim _dt As New DataTable
        Dim conn As New OleDbConnection
        Dim sSql As String = ""
        Dim sReturn As String = ""
        Try

            conn.ConnectionString = objset.GetConnectionString
            conn.Open()
            sClinicalUser = objset.GetClinicalUser
            cmd.Connection = conn
            sSql = " SELECT nvl(MHC_WINSOFTBLCKINVVAL,'N') sValue FROM multihospital  WHERE  MH_CODE = ? "
            cmd.CommandText = sSql
            ' A missing "hoCode" session value becomes DBNull; that matches no row, so the method
            ' then returns an empty string.
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("hoCode"), DBNull.Value))
            Using _reader = cmd.ExecuteReader()
                _dt.Load(_reader)
            End Using
            conn.Close()
            If _dt.Rows.Count > 0 Then
                sReturn = _dt.Rows(0)(0).ToString()
            End If
            Return sReturn
        Catch ex As Exception
            objset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' This returns the newest patient-view SMS time among doctor-viewed lab results, and falls
    ''' back to scan results only when the lab query finds none. The time is formatted by Oracle as
    ''' day/month/year with a 12-hour clock and an AM/PM marker.
    ''' </summary>
    Public Function GetLatestSMSTime(resultype As String, Optional vsclno As String = "", Optional ipno As String = "", Optional bmcslno As String = "") As String

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim obj As New AppSettings
        Dim sSql As String = ""
        Dim Maxtime As String = ""
        Try
            conn.ConnectionString = obj.GetConnectionString
            conn.Open()
            cmd.Connection = conn


            ' MAX over zero rows still yields one row holding NULL, so ExecuteScalar gives DBNull
            ' here rather than Nothing.
            sSql = " SELECT to_char(max(tsd_ptviewsmstime),'dd/MM/yyyy hh:mi:ss AM') MaxSMSTime FROM testresult,billmast"
            sSql &= " where testresult.bmc_slno =billmast.bmc_slno "
            sSql &= " AND TDC_DOCTORVIEW='Y' "
            cmd.Parameters.Clear()
            ' Only one filter is applied, in the order visit serial, then IP number, then bill
            ' serial. A call that passes both vsclno and ipno filters by the visit only.
            If vsclno <> "" Then
                sSql &= " AND billmast.vsc_slno=? "
                cmd.Parameters.AddWithValue("?", vsclno)
            ElseIf ipno <> "" Then
                sSql &= " AND billmast.ip_no=? "
                cmd.Parameters.AddWithValue("?", ipno)
            Else
                sSql &= " AND testresult.bmc_slno=? "
                cmd.Parameters.AddWithValue("?", If(CObj(bmcslno), DBNull.Value))
            End If
            cmd.CommandText = sSql

            ' The scalar query runs once to test for DBNull and again to take the value. DBNull
            ' maps to an empty string, which is what triggers the scan-result fallback.
            Maxtime = If(IsDBNull(cmd.ExecuteScalar()) = False, cmd.ExecuteScalar(), "")
            If Maxtime = "" Then
                sSql = " SELECT to_char(max(srd_ptviewsmstime),'dd/MM/yyyy hh:mi:ss AM') MaxSMSTime FROM scanresult,billmast"
                sSql &= " where scanresult.bmc_slno =billmast.bmc_slno "
                sSql &= " AND SCAN_DOCTORVIEW='Y' "
                cmd.Parameters.Clear()
                If vsclno <> "" Then
                    sSql &= " AND billmast.vsc_slno=? "
                    cmd.Parameters.AddWithValue("?", vsclno)
                ElseIf ipno <> "" Then
                    sSql &= " AND billmast.ip_no=? "
                    cmd.Parameters.AddWithValue("?", ipno)
                Else
                    sSql &= " AND scanresult.bmc_slno=? "
                    cmd.Parameters.AddWithValue("?", If(CObj(bmcslno), DBNull.Value))
                End If
                cmd.CommandText = sSql

                Maxtime = If(IsDBNull(cmd.ExecuteScalar()) = False, cmd.ExecuteScalar(), "")

            End If
            conn.Close()
            Return Maxtime
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns Boolean values from a String function, so callers receive "True" or "False". It
    ''' returns Nothing on error, and "False" when no bill matches or its mobile number is null.
    ''' </summary>
    Public Function SendSMSWhenDoctorMarkedtheLabresultsAsViewed(Optional bmcslno As String = "", Optional ScanNo As String = "", Optional bmcCount As String = "", Optional pdCode As String = "", Optional pdCodeSub As String = "") As String
        ' This looks up the bill's patient, mobile number and doctor, then fills an SMS template
        ' and queues the message in smscommon. It then stamps the view time on the lab or scan
        ' result. No transaction is used, so the queued message stays even if the later stamp
        ' update fails.
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim mobileNo, patientname, sPtno, DoctorName, hoName, SMSTemplate As String

        Dim objsettings As New AppSettings
        Dim sSql As String = ""
        ' This call sits before the Try, so an exception from it is not caught and logged by this
        ' method.
        hoName = objsettings.GetHospitalShortName()
        Dim dtSMS As New DataTable
        Dim dtSMSCount As New DataTable
        Dim VisitTypeMaster As String = ""
        Try

            conn.ConnectionString = objsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            ' The patient master's name is preferred over the name on the bill. For the mobile
            ' number the bill's value comes first and the patient's second. The outer joins keep
            ' bills that have no patient or doctor row.
            sSql = " SELECT NVL (PATIENT.PTC_PTNAME, BILLMAST.PTC_NAME) PTNAME, "
            sSql &= "NVL (BILLMAST.BMC_MOBILENO , PATIENT.PTC_MOBILE) MOBILENO,PATIENT.PT_NO PTNO,NVL(Doctor.DOC_NAME,'') DocName "
            sSql &= "FROM BILLMAST, PATIENT,Doctor WHERE BILLMAST.PT_NO = PATIENT.PT_NO(+) AND BILLMAST.BMC_SLNO =? AND BILLMAST.DO_CODE = Doctor.DO_CODE(+) "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(CObj(bmcslno), DBNull.Value))
            Using oDr = cmd.ExecuteReader
                dtSMS.Load(oDr)
            End Using
            If Not IsNothing(dtSMS) And dtSMS.Rows.Count > 0 Then
                ' Only a null mobile number stops the method; the other fields are copied as they
                ' are.
                If Not IsDBNull(dtSMS.Rows(0)("MOBILENO")) Then
                    mobileNo = dtSMS.Rows(0)("MOBILENO")
                    patientname = dtSMS.Rows(0)("PTNAME")
                    sPtno = dtSMS.Rows(0)("PTNO")
                    DoctorName = dtSMS.Rows(0)("DocName")

                Else
                    Return False
                End If
            Else
                Return False
            End If

            ' When no short name is configured, the first Hospital row's name, in INITCAP form, is
            ' used instead.
            If hoName.Trim.Length = 0 Then
                sSql = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                hoName = cmd.ExecuteScalar()
                hoName = hoName.Trim
            End If
            ' COUNT without GROUP BY always returns one row. NCount is 0 when no active ('Y')
            ' service parameter exists for this option, and that leaves the template empty.
            sSql = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            sSql &= "from serviceparam,modules "
            sSql &= "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            sSql &= "and MOC_OPTION='MSS' and MOC_DESC='SMS WHEN DOCTOR MARKED AS LAB RESULT VIEWED'"
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            Using oDr = cmd.ExecuteReader
                dtSMSCount.Load(oDr)
            End Using
            If dtSMSCount.Rows.Count > 0 Then
                If dtSMSCount.Rows(0)("NCount") > 0 Then
                    SMSTemplate = dtSMSCount.Rows(0)("SMSTemplate").ToString().Trim
                Else
                    SMSTemplate = ""
                End If
            End If

            ' A blank or missing configured template falls back to this built-in text.
            If SMSTemplate.Trim.Length = 0 Then
                SMSTemplate = "Dear <PATIENT>,</n> Your lab results are ready to view.</n>Please visit our patient portal.</N><HOSPITAL>"
            End If


            ' Placeholders are replaced only in all-upper or all-lower case, so a form like
            ' <Patient> stays in the message. For example, "Dear <PATIENT>,</n>" for patient "A B"
            ' becomes "Dear A B," followed by a line feed (Chr(10)).
            SMSTemplate = Replace(SMSTemplate, "<PATIENT>", patientname)
            SMSTemplate = Replace(SMSTemplate, "<patient>", patientname)
            SMSTemplate = Replace(SMSTemplate, "<PTNO>", sPtno)
            SMSTemplate = Replace(SMSTemplate, "<ptno>", sPtno)
            SMSTemplate = Replace(SMSTemplate, "<DOCTOR>", DoctorName)
            SMSTemplate = Replace(SMSTemplate, "<doctor>", DoctorName)
            SMSTemplate = Replace(SMSTemplate, "<HOSPITAL>", hoName)
            SMSTemplate = Replace(SMSTemplate, "<hospital>", hoName)
            SMSTemplate = Replace(SMSTemplate, "</N>", Chr(10))
            SMSTemplate = Replace(SMSTemplate, "</n>", Chr(10))

            ' The message is only queued here, with SMSFLAG 'N' and module code DRLVD; this method
            ' does not send it.
            sSql = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS ) "
            sSql &= " Values (?, ?,'N',SYSDATE,'DRLVD','SMS WHEN DOCTOR MARKED AS LAB RESULT VIEWED') "
            cmd.CommandText = sSql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(CObj(mobileNo), DBNull.Value))
            cmd.Parameters.AddWithValue("?", If(CObj(SMSTemplate), DBNull.Value))
            cmd.ExecuteNonQuery()

            ' A bill serial without a scan number stamps lab result rows, and a bill serial with a
            ' scan number stamps the scan result row.
            If bmcslno <> "" And ScanNo = "" Then
                cmd.Parameters.Clear()
                sSql = " Update testResult set "
                sSql &= " tsd_ptviewsmstime=sysdate "
                sSql &= " where bmc_slno=? "
                ' Parameters are added in step with their clauses because the optional BMC_CNT and
                ' tsc_pdcodesub conditions shift positions. For example, a bmcCount with no
                ' pdCodeSub gives three parameters in the order bill serial, count, pd_code.
                cmd.Parameters.AddWithValue("?", bmcslno)
                If Len(bmcCount) > 0 Then
                    sSql &= " AND BMC_CNT=? "
                    cmd.Parameters.AddWithValue("?", bmcCount)
                End If
                sSql &= " AND pd_code=? "
                cmd.Parameters.AddWithValue("?", If(CObj(pdCode), DBNull.Value))
                If Len(pdCodeSub) > 0 Then
                    sSql &= " AND tsc_pdcodesub=? "
                    cmd.Parameters.AddWithValue("?", pdCodeSub)
                End If
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            ElseIf ScanNo <> "" And bmcslno <> "" Then
                sSql = " Update scanresult set "
                sSql &= " srd_ptviewsmstime=sysdate "
                sSql &= " where scan_no=? "
                sSql &= " and bmc_slno=? "
                cmd.CommandText = sSql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", ScanNo)
                cmd.Parameters.AddWithValue("?", bmcslno)
                cmd.ExecuteNonQuery()

            End If
            ' The sysdate stamped above is the value GetLatestSMSTime later picks up through MAX.
            Return True
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This returns the procedure's remarks-required flag, with NVL giving 'N' when the column is
    ''' null.
    ''' </summary>
    Public Function CheckRemarksRequired(ByVal Pdcode As String) As String

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim obj As New AppSettings
        Dim sSql As String = ""
        Dim Procedure As String = ""
        Try
            conn.ConnectionString = obj.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            sSql = " SELECT Nvl(pdc_remarksreq,'N') pdc_remarksreq FROM Prodescription"
            sSql = sSql & " where Prodescription.Pd_code=? "
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("?", If(CObj(Pdcode), DBNull.Value))


            ' When no Prodescription row matches, ExecuteScalar returns Nothing, which is not
            ' DBNull. Procedure therefore ends up as Nothing, the same value the method returns on
            ' error.
            Procedure = If(IsDBNull(cmd.ExecuteScalar()) = False, cmd.ExecuteScalar(), "")
            conn.Close()
            Return Procedure
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
