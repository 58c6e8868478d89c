' Creates a consultation visit from a reference request inside a transaction owned by the caller,
' using one shared command for every step. It reads the doctor's consultation type and the
' session, then asks database functions for the visit serial, renewal status, visit key, visit
' number and token. It then inserts VISITKEY, VISIT_DOCTORS, VISITMAST and VISITDETL in that
' order. The visit key ties the first three tables together, and the visit serial ties VISITMAST
' to VISITDETL. Parameters are cleared before each statement because OleDb binds "?" by position.
' Exceptions are swallowed into a False result, so callers must check the return value.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class ReferenceDAL

    ''' <summary>
    ''' Turns a consultation request into an OP visit with the requested doctor on the request's
    ''' date, writing VISITKEY, VISIT_DOCTORS, VISITMAST and VISITDETL as VisitDAL.SaveVisit does.
    ''' It runs on the caller's command and transaction, so the caller commits or rolls back. On
    ''' success sVslno holds the new visit serial (VISITMAST.VSC_SLNO) and True is returned; on any
    ''' failure it logs and returns False.
    ''' </summary>
    Private Function RefToVisitConversion(ByVal item As ReferenceDto, ByVal objCommand As OleDbCommand, ByVal OpVisitCounter As String, ByVal AppointmentMode As HospitalSettingsDto.AppointmentModes, ByRef sVslno As String) As Boolean
        Dim AppSet As New AppSettings
        Dim clsdbfunction As New ClassDbFunctions
        Dim sSQL As String = ""
        ' A missing hospital code becomes "", and that value is passed to every generator function
        ' and insert below.
        Dim sHoCode As String = If(item.MultiHospitalCode, "")
        Dim sSession As String = ""
        Dim sVisitKey As String = ""
        Dim sVsNo As String = ""
        Dim sRenewed As String = ""
        Dim sConType As String = ""
        Dim iToken As Integer = 0
        Try
            ' The thrown exception is caught by this method's own Catch block, so the result is a
            ' logged False before any database work is done.
            If OpVisitCounter Is Nothing OrElse OpVisitCounter.Length = 0 Then
                Throw New System.Exception("Op Visit Counter Is Not Set In Parameter.")
            End If

            objCommand.Parameters.Clear()
            sSQL = " Select doc_contype from Doctor where do_Code=? "
            objCommand.CommandText = sSQL
            objCommand.Parameters.AddWithValue("?", If(item.ReqToDoctorCode, ""))
            ' If the doctor is not found, ExecuteScalar yields nothing and & "" turns it into "".
            ' That empty value is later stored in DOC_CONTYPE.
            sConType = objCommand.ExecuteScalar & ""

            ' Time-based hospitals take the session that holds the visit time; the others take the
            ' doctor's own session at that time.
            objCommand.Parameters.Clear()
            If AppointmentMode = HospitalSettingsDto.AppointmentModes.TimeBased Then
                sSQL = "select cs_code from csession where ? between TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
                ' The request time becomes a number comparable with session bounds formatted as
                ' hh24mi. For example, 14:05 gives 1405, and BETWEEN includes both ends. With
                ' "order by 1", ExecuteScalar takes the lowest cs_code when sessions overlap.
                objCommand.Parameters.AddWithValue("?", CInt(item.VisiReqToDate.ToString("HHmm")))
            Else
                sSQL = "select csession.cs_code from csession,docsession where CSESSION.CS_CODE =DOCSESSION.CS_CODE and DOCSESSION.DO_CODE =? and DOCSESSION.SSC_MHCODE =? "
                sSQL += " and ? between TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
                objCommand.Parameters.AddWithValue("?", If(item.ReqToDoctorCode, ""))
                objCommand.Parameters.AddWithValue("?", sHoCode)
                objCommand.Parameters.AddWithValue("?", CInt(item.VisiReqToDate.ToString("HHmm")))
            End If
            objCommand.CommandText = sSQL
            ' No matching session leaves sSession as "". It is still used for the token and the
            ' VISITDETL row.
            sSession = objCommand.ExecuteScalar & ""

            objCommand.Parameters.Clear()
            objCommand.CommandText = " Select GEN_VSCSLNO(?,?) from dual "
            ' This year comes from the web server's clock, unlike the SYSDATE values the inserts
            ' use.
            objCommand.Parameters.AddWithValue("?", System.DateTime.Today.Year)
            objCommand.Parameters.AddWithValue("?", sHoCode)
            sVslno = objCommand.ExecuteScalar & ""
            ' If the generator returns nothing, the fallback is the current year followed by
            ' "000001".
            If sVslno = "" Then sVslno = System.DateTime.Today.Year & "000001"

            objCommand.Parameters.Clear()
            objCommand.CommandText = " select chk_patvisitstatus(?,?,'',1,?) VisitStatus from dual "
            objCommand.Parameters.AddWithValue("?", If(item.ReqToDoctorCode, ""))
            objCommand.Parameters.AddWithValue("?", If(item.PtNo, ""))
            objCommand.Parameters.AddWithValue("?", sHoCode)
            ' A "Y" status gives "R"; anything else, including no result, gives "F". The value is
            ' stored in VISITDETL.VSC_FIRST.
            sRenewed = IIf(objCommand.ExecuteScalar & "" = "Y", "R", "F")

            objCommand.Parameters.Clear()
            ' The key is generated for today's date, while the VISITKEY row records the requested
            ' date and time.
            objCommand.CommandText = " Select gen_visitkey(to_date(?,'dd/MM/yyyy'),?) from dual "
            objCommand.Parameters.AddWithValue("?", clsdbfunction.GetDateString(System.DateTime.Today, "dd/MM/yyyy"))
            objCommand.Parameters.AddWithValue("?", sHoCode)
            sVisitKey = objCommand.ExecuteScalar & ""
            If sVisitKey = "" Then sVisitKey = System.DateTime.Today.Year & "000001"

            objCommand.Parameters.Clear()
            ' Five "?" placeholders, filled in the order added below. VSC_FROM is fixed to 'E'.
            sSQL = " INSERT INTO VISITKEY ( VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED,INS_SLNO, SC_CODE,EMERGENCY_REG,VSC_FROM,VSC_MHCODE) "
            sSQL += " VALUES (?, to_date(?,'dd/MM/yyyy hh24:mi:ss'), ?, 'N', NULL, NULL, ?, 'E', ?) "
            objCommand.CommandText = sSQL
            objCommand.Parameters.AddWithValue("?", sVisitKey)
            objCommand.Parameters.AddWithValue("?", clsdbfunction.GetDateString(item.VisiReqToDate, "dd/MM/yyyy HH:mm:ss"))
            objCommand.Parameters.AddWithValue("?", If(item.PtNo, ""))
            objCommand.Parameters.AddWithValue("?", IIf(item.EmergencyPatient, "Y", "N"))
            objCommand.Parameters.AddWithValue("?", sHoCode)
            objCommand.ExecuteNonQuery()

            objCommand.Parameters.Clear()
            ' Links the requested doctor to the new visit key.
            objCommand.CommandText = " INSERT INTO VISIT_DOCTORS ( VSC_SLNOUNIQ, DO_CODE,DOC_MHCODE) VALUES (?, ?, ?) "
            objCommand.Parameters.AddWithValue("?", sVisitKey)
            objCommand.Parameters.AddWithValue("?", If(item.ReqToDoctorCode, ""))
            objCommand.Parameters.AddWithValue("?", sHoCode)
            objCommand.ExecuteNonQuery()

            objCommand.Parameters.Clear()
            objCommand.CommandText = " Select GEN_VSNO('N',?) from dual "
            objCommand.Parameters.AddWithValue("?", sHoCode)
            sVsNo = objCommand.ExecuteScalar & ""
            If sVsNo = "" Then sVsNo = "000001"

            objCommand.Parameters.Clear()
            ' Both token functions take the same four arguments, and Val turns an empty or
            ' non-numeric result into a token of 0.
            If AppointmentMode = HospitalSettingsDto.AppointmentModes.TimeBased Then
                objCommand.CommandText = " Select gen_time_token(to_date(?,'dd/MM/yyyy'),?,?,?) Token from dual "
            Else
                objCommand.CommandText = " Select gen_token(to_date(?,'dd/MM/yyyy'),?,?,?) Token from dual "
            End If
            objCommand.Parameters.AddWithValue("?", clsdbfunction.GetDateString(System.DateTime.Today, "dd/MM/yyyy"))
            objCommand.Parameters.AddWithValue("?", If(item.ReqToDoctorCode, ""))
            objCommand.Parameters.AddWithValue("?", sSession)
            objCommand.Parameters.AddWithValue("?", sHoCode)
            iToken = Val(objCommand.ExecuteScalar & "")

            objCommand.Parameters.Clear()
            ' Ten "?" placeholders. OpVisitCounter fills CN_CODE, sVisitKey fills VSC_SLNOUNIQ to
            ' link back to VISITKEY, and sVslno fills VSC_SLNO to link to VISITDETL.
            sSQL = " INSERT INTO VISITMAST ( PT_NO, VSC_TYPE, VS_NO, VSD_DATE, VSC_SLNO, VSC_CANCEL, VSC_ENT, US_CODE, "
            sSQL += " VSC_PATIENT, CN_CODE, VSC_FINYEAR, VSC_OLDPT, INS_SLNO, SC_CODE, VSC_SLNOUNIQ, VSC_MLC,"
            sSQL += " EMERGENCY_VISIT,VISIT_FROM_CLINICAL,VSD_EDDATE,MH_CODE ) "
            sSQL += " VALUES (?, 'D', ?, to_date(?,'dd/MM/yyyy hh24:mi:ss'), ?, NULL, 'V', ?, 'N', ?, ?, NULL, NULL, NULL, ?, 'N', ?, 'WE', sysdate, ?) "
            objCommand.CommandText = sSQL
            objCommand.Parameters.AddWithValue("?", If(item.PtNo, ""))
            objCommand.Parameters.AddWithValue("?", sVsNo)
            objCommand.Parameters.AddWithValue("?", clsdbfunction.GetDateString(item.VisiReqToDate, "dd/MM/yyyy HH:mm:ss"))
            objCommand.Parameters.AddWithValue("?", sVslno)
            objCommand.Parameters.AddWithValue("?", If(item.UserCode, ""))
            objCommand.Parameters.AddWithValue("?", OpVisitCounter)
            ' The financial year is taken from the requested visit date, or "" when none is found.
            objCommand.Parameters.AddWithValue("?", If((New SettingsDAL).GetFinancialYear(item.VisiReqToDate), ""))
            objCommand.Parameters.AddWithValue("?", sVisitKey)
            objCommand.Parameters.AddWithValue("?", IIf(item.EmergencyPatient, "Y", "N"))
            objCommand.Parameters.AddWithValue("?", sHoCode)
            objCommand.ExecuteNonQuery()

            objCommand.Parameters.Clear()
            ' Twelve "?" placeholders. Unlike VISITMAST, VSD_DATE here carries the date only, with
            ' no time.
            sSQL = " INSERT INTO VISITDETL (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, VS_NO, VSD_DATE, VSC_SLNO, PT_NO, VSC_MARK, VSC_FEES, "
            sSQL += " VSC_ENT, VSC_PATIENT, DOC_CONTYPE, CN_CODE, US_CODE, VSC_IND, VSN_ORDER, "
            sSQL += " VSC_ADVBKFEE, VSC_ENTRY, VSC_FIRST, PRIORITY, RPC_CACR, VSC_INSCLAME, VSC_STATUS, VSD_EDDATE ) "
            sSQL += " VALUES (?, ?, ?, ?, ?, to_date(?,'dd/MM/yyyy'), ?, ?, 'N', 'N', "
            sSQL += " 'V', 'N', ?, ?, ?, 'N', '1', "
            sSQL += " 'N', 'V', ?, 'N', 'O', NULL, NULL, sysdate ) "
            objCommand.CommandText = sSQL
            objCommand.Parameters.AddWithValue("?", sHoCode)
            objCommand.Parameters.AddWithValue("?", If(item.ReqToDoctorCode, ""))
            objCommand.Parameters.AddWithValue("?", sSession)
            objCommand.Parameters.AddWithValue("?", iToken)
            objCommand.Parameters.AddWithValue("?", sVsNo)
            objCommand.Parameters.AddWithValue("?", clsdbfunction.GetDateString(item.VisiReqToDate, "dd/MM/yyyy"))
            objCommand.Parameters.AddWithValue("?", sVslno)
            objCommand.Parameters.AddWithValue("?", If(item.PtNo, ""))
            objCommand.Parameters.AddWithValue("?", sConType)
            objCommand.Parameters.AddWithValue("?", OpVisitCounter)
            objCommand.Parameters.AddWithValue("?", If(item.UserCode, ""))
            objCommand.Parameters.AddWithValue("?", sRenewed)
            objCommand.ExecuteNonQuery()
            ' Clearing leaves the shared command free of parameters for the caller's next
            ' statement.
            objCommand.Parameters.Clear()
            Return True
        Catch ex As Exception
            ' No rollback happens here. Rows already inserted stay in the caller's transaction
            ' until the caller rolls back, and sVslno may already hold a serial even though False
            ' is returned.
            objCommand.Parameters.Clear()
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        End Try
    End Function

End Class
