' Reads and updates discharge summary records over OleDb, with Oracle-style SQL such as to_date,
' nvl and sysdate. GetDischargeDate lists a patient's discharged admissions.
' SaveCancelDischargeApproval either approves or cancels a summary. It then moves the admission
' status and the summary status on the matching admission, transfer or cross-visit row, all in one
' transaction. ValidateUpdatePassword checks a doctor's stored signature password through Encript
' and, on a match, marks the summary as sign-authorised. Every method builds its SQL with
' positional "?" placeholders filled through AddParameter. It reloads sClinicalUser as the table
' prefix and logs failures through SaveTextToFile before returning Nothing or False.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Globalization


Public Class DischargeSummaryDAL

    ''' <summary>
    ''' OleDb binds "?" by position, so callers must add values in the same order as the
    ''' placeholders appear in the SQL. A Nothing value is sent as DBNull rather than as a parameter
    ''' with no value.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub

#Region "GetDischargeDate"
    Public Function GetDischargeDate(ByVal ptno As String, Optional ByVal DSSlno As Long = 0) As DataTable
        Dim appSett As New AppSettings()
        Dim cnDS As New System.Data.OleDb.OleDbConnection
        Dim cmdDS As New System.Data.OleDb.OleDbCommand
        Dim dsDS As DataTable
        Dim sSql As String = ""
        Dim cnIPNo As String = ""

        dsDS = New DataTable

        Try

            cnDS.ConnectionString = appSett.GetConnectionString
            cnDS.Open()
            cmdDS.Connection = cnDS
            sClinicalUser = appSett.GetClinicalUser()

            sSql = "   SELECT Ds_slno,dischargesummary.Pt_no,Doctor.Doc_name, "
            sSql = sSql & " dischargesummary.ip_no, "
            sSql = sSql & " dischargesummary.do_code, "
            sSql = sSql & " TRUNC (ipadmiss.IPD_Date) IPD_Date, "
            sSql = sSql & " TRUNC (ipadmiss.IPD_DISC) IPD_DISC, "

            sSql = sSql & " cv_slno, "
            sSql = sSql & " tr_slno,Multihospital.MHC_DESC "

            sSql = sSql & " FROM " & sClinicalUser & " dischargesummary,ipadmiss,Doctor,Multihospital "
            sSql = sSql & " WHERE dischargesummary.do_code=Doctor.do_code and dischargesummary.ip_no=ipadmiss.ip_no and "
            ' The patient number fills the first placeholder. The optional summary number, when
            ' given, is added second to match the order of the text.
            sSql = sSql & " dischargesummary.Pt_No = ? AND ipadmiss.IPD_DISC IS NOT NULL "
            AddParameter(cmdDS, ptno)
            ' A DSSlno of 0 means every discharged summary of the patient. Rows whose admission
            ' has no IPD_DISC are never returned.
            If DSSlno <> 0 Then
                sSql = sSql & " AND dischargesummary.ds_slno=?"
                AddParameter(cmdDS, CStr(DSSlno))
            End If

            sSql = sSql & "   AND Multihospital.MH_CODE = dischargesummary.DSC_MHCODE "

            ' The latest discharge comes first, so row 0 is the most recent summary.
            sSql = sSql & "ORDER BY ipadmiss.IPD_DISC DESC "
            cmdDS.CommandText = sSql
            Using rdDS As OleDbDataReader = cmdDS.ExecuteReader
                dsDS.Load(rdDS)
            End Using

            cnDS.Close()

            Return dsDS
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing, not an empty table, when the query or connection fails.
            Return Nothing
        Finally
            cmdDS.Dispose()
            cnDS.Dispose()
        End Try
    End Function
#End Region
#Region "LoadDischargePrescription"
    Public Function LoadDischargePrescription() As DataTable
        Dim appSett As New AppSettings()
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim ds As DataTable
        Dim sSql As String = ""
        Dim cnIPNo As String = ""

        ds = New DataTable

        Try

            cn.ConnectionString = appSett.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sClinicalUser = appSett.GetClinicalUser()

            sSql = ""
            cmd.CommandText = sSql
            Using rd As OleDbDataReader = cmd.ExecuteReader
                ds.Load(rd)
            End Using

            cn.Close()


            Return ds
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

#Region "SaveCancelDischargeApproval"
    Public Function SaveCancelDischargeApproval(ByVal _dischargeSummaryDto As DischargeSummaryDto, ByVal Mode As String, Optional IpNo As String = "", _
                                                Optional ByVal _Trslno As String = "", _
                                             Optional ByVal _Cvslno As String = "") As Boolean
        Dim _appSettings As New AppSettings
        Dim _dt As DataTable
        Dim _oledbTrans As OleDbTransaction = Nothing
        Dim _str As String = ""
        Dim _dtStr As String
        Dim _dateDtTime As Date
        Dim _cnClinic As New OleDbConnection
        Dim _cmdClinic As New OleDbCommand
        Dim _result As Integer = 0
        Dim _bresult As Boolean
        Dim _Exception As String = ""
        Dim _ReportWhere As String = ""
        Dim _class As New ClassDbFunctions

        _dt = New DataTable
        _dtStr = ""
        _Exception = ""
        _result = 0
        _ReportWhere = ""

        Try

            _cnClinic.ConnectionString = _appSettings.GetConnectionString
            _cnClinic.Open()
            _cmdClinic.Connection = _cnClinic

            sClinicalUser = _appSettings.GetClinicalUser()
            ' The summary update, the admission status update and the status update that follows
            ' run in one transaction and commit or roll back together.
            _oledbTrans = _cnClinic.BeginTransaction
            _cmdClinic.Transaction = _oledbTrans
            ' The current time is formatted with the invariant culture and passed with the same
            ' pattern to ConvertToDate. _dateDtTime then supplies the approval, discharge or
            ' cancel timestamps below.
            _dtStr = Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
            _class.ConvertToDate(_dtStr, _dateDtTime, "dd/MM/yyyy hh:mm:ss tt")
            With _dischargeSummaryDto
                ' Any Mode other than "UPDATE" runs the cancel branch.
                If Mode = "UPDATE" Then

                    _str = "UPDATE " & sClinicalUser & "DISCHARGESUMMARY SET "
                    _str = _str & " APPROVEDCODE=?,"
                    ' This is placeholder 1 of 9 in this branch. The rest follow in order:
                    ' APRVD_US_CODE, PREPAREDCODE, SIGNEDCODE, ref_do_code, DOC_NAME,
                    ' DSC_EMPPREPARED, US_CODE, DS_SLNO.
                    AddParameter(_cmdClinic, .ApprovedDocode)

                    ' DSC_APPROVAL changes only when an approving doctor is given. A blank code
                    ' leaves the stored flag as it was. A Nothing code throws here, so the save
                    ' rolls back and returns False.
                    If .ApprovedDocode.Trim <> "" Then
                        _str = _str & " DSC_APPROVAL='" & Microsoft.VisualBasic.IIf(.DisChargeApproval = True, "Y", "N") & "',"
                    End If
                    _str = _str & " APRVD_US_CODE=?,"
                    AddParameter(_cmdClinic, HttpContext.Current.Session("Usercode"))
                    ' The HH pattern pairs with the hh24 mask, so 2:05:09 PM becomes "14:05:09".
                    _str = _str & " APRVD_DATE=to_date('" & _dateDtTime.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    _str = _str & " DISCHARGEDATE=to_date('" & _dateDtTime.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    _str = _str & " APRVD_CANCEL_US_CODE='',"
                    _str = _str & " APRVD_CANCEL_DATE='" & Nothing & "'"
                    _str = _str & " ,PREPAREDCODE=?"
                    AddParameter(_cmdClinic, .PreparedDoCode)
                    _str = _str & " ,SIGNEDCODE=?"
                    AddParameter(_cmdClinic, .SignedUserCode)
                    _str = _str & " ,ref_do_code =?"  '--14Dec 2016
                    AddParameter(_cmdClinic, .RefDoCode)
                    _str = _str & " ,DOC_NAME =?"
                    AddParameter(_cmdClinic, .RefDocname)
                    _str = _str & " ,DSC_EMPPREPARED =?"
                    AddParameter(_cmdClinic, .EmpPrepared)

                    _str = _str & " ,EDT_DATE=sysdate"

                    _str = _str & " ,US_CODE=? "
                    AddParameter(_cmdClinic, HttpContext.Current.Session("UserCode"))
                    ' IPD_DISC takes the DTO's own discharge time in 12-hour form with AM/PM,
                    ' matched by the hh12 mask, not the current time.
                    _str = _str & " ,IPD_DISC = to_date('" & .DischrgeDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM') "


                    ' When the flag is False, this branch leaves DSC_SIGNAUTH unchanged. The
                    ' cancel branch always resets it to 'N'.
                    If .SigAuthorisation = True Then
                        _str = _str & " ,DSC_SIGNAUTH='Y'"
                    End If

                    _str = _str & " WHERE DS_SLNO=?"
                    AddParameter(_cmdClinic, .DSSlno)
                Else

                    _str = "UPDATE " & sClinicalUser & "DISCHARGESUMMARY SET "
                    _str = _str & " DSC_APPROVAL='" & Microsoft.VisualBasic.IIf(.DisChargeApproval = True, "Y", "N") & "',"

                    _str = _str & " APPROVEDCODE='',"

                    _str = _str & " APRVD_US_CODE='',"
                    _str = _str & " APRVD_DATE='" & Nothing & "',"
                    _str = _str & " DISCHARGEDATE='" & Nothing & "',"

                    _str = _str & " APRVD_CANCEL_US_CODE=?,"
                    AddParameter(_cmdClinic, HttpContext.Current.Session("Usercode"))
                    _str = _str & " APRVD_CANCEL_DATE=to_date('" & _dateDtTime.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"

                    _str = _str & " DSC_SIGNAUTH='N'"

                    ' In the cancel branch, the doctor codes are written only when non-empty. A
                    ' Nothing string compares equal to "" in Visual Basic, so it is skipped too.
                    If .PreparedDoCode <> "" Then
                        _str = _str & " ,PREPAREDCODE=?"
                        AddParameter(_cmdClinic, .PreparedDoCode)
                    End If
                    If .SignedUserCode <> "" Then
                        _str = _str & " ,SIGNEDCODE=?"
                        AddParameter(_cmdClinic, .SignedUserCode)
                    End If

                    If .RefDoCode <> "" Then
                        _str = _str & " ,ref_do_code =?"  '--14Dec 2016
                        AddParameter(_cmdClinic, .RefDoCode)
                        _str = _str & " ,DOC_NAME =?"
                        AddParameter(_cmdClinic, .RefDocname)
                    End If
                    _str = _str & " ,DSC_EMPPREPARED =?"
                    AddParameter(_cmdClinic, .EmpPrepared)


                    _str = _str & " ,EDT_DATE=sysdate"

                    _str = _str & " ,US_CODE=? "
                    AddParameter(_cmdClinic, HttpContext.Current.Session("UserCode"))

                    _str = _str & " WHERE DS_SLNO=?"
                    AddParameter(_cmdClinic, .DSSlno)

                End If

            End With

            _cmdClinic.CommandText = _str
            _cmdClinic.ExecuteNonQuery()

            _str = ""
            ' Parameters are cleared because the next statement reuses the command with its own
            ' positional list.
            _cmdClinic.Parameters.Clear()
            ' Approval sets DSC and cancellation sets DSP, but only on rows now in ADM or DSP. A
            ' row in any other status, including DSC, is left as it is.
            _str = " update ipadmiss set IPC_CURSTATUS='" & Microsoft.VisualBasic.IIf(_dischargeSummaryDto.DisChargeApproval = True, "DSC", "DSP") & "' where IP_NO=? " & _
                   " and (IPC_CURSTATUS='ADM' or IPC_CURSTATUS='DSP')  "
            AddParameter(_cmdClinic, IpNo)

            _cmdClinic.CommandText = _str
            _cmdClinic.ExecuteNonQuery()


            Dim istatus As String = "N"

            ' The status is A for an approval with an approving doctor, else P when a preparing
            ' doctor is set, else N. For example, cancelling with PreparedDoCode "D1" gives P. And
            ' evaluates both sides, so a Nothing code throws.
            If _dischargeSummaryDto.ApprovedDocode.Trim <> "" And Mode = "UPDATE" Then
                istatus = "A"
            ElseIf _dischargeSummaryDto.PreparedDoCode.Trim <> "" Then
                istatus = "P"
            End If

            _cmdClinic.Parameters.Clear()
            ' The transfer number takes precedence over the cross-visit number. With neither, the
            ' status goes on the admission row itself.
            If _Trslno <> "" Then
                _str = " update transferdoc set TRC_DISSUMSTATUS='" & istatus & "' where IP_NO=? " & _
                       " and TR_SLNO=? " & _
                       " "
                AddParameter(_cmdClinic, IpNo)
                AddParameter(_cmdClinic, _Trslno)
            ElseIf _Cvslno <> "" Then
                _str = " update PATCROSSVISIT set CVC_DISSUMSTATUS='" & istatus & "' where IP_NO=? " & _
                       " and CV_SLNO=? " & _
                       " "
                AddParameter(_cmdClinic, IpNo)
                AddParameter(_cmdClinic, _Cvslno)
            Else
                _str = " update ipadmiss set IPC_DISSUMSTATUS='" & istatus & "' where IP_NO=? " & _
                        "   "
                AddParameter(_cmdClinic, IpNo)
            End If

            _cmdClinic.CommandText = _str
            _cmdClinic.ExecuteNonQuery()

            _oledbTrans.Commit()
            _cnClinic.Close()
            Return True
        Catch ex As Exception
            ' A failure at any of the three statements undoes all of them.
            If _oledbTrans IsNot Nothing Then
                If _oledbTrans IsNot Nothing Then _oledbTrans.Rollback()
            End If
            _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmdClinic.Dispose()
            _cnClinic.Dispose()
        End Try
    End Function
#End Region

#Region "for CR-2014003-4"

#Region "To Encrypt & Decrypt Strings"

    ' Password Method Returns a string
    ' To return an Encrypted String, pass a parameter value as "E"
    ' To return a Decrypted String, pass a parameter value as "D"

    Private Function Encript(ByVal sPassword As String, Optional ByVal sMode As String = "E") As String

        ' Each character of the input is shifted by 10 code points: up when sMode is "E", down for
        ' any other mode. For example, "AB" (65, 66) encodes to "KL" (75, 76), and decoding "KL"
        ' returns "AB".
        Dim i As Integer
        Dim sTemp As String = ""

        ' Mid$ is 1-based, so the loop runs from 1 to the string length. An empty input returns
        ' "".
        For i = 1 To Len(sPassword)
            If sMode = "E" Then
                sTemp = sTemp & Chr(Asc(Mid$(sPassword, i, 1)) + 10)
            Else
                sTemp = sTemp & Chr(Asc(Mid$(sPassword, i, 1)) - 10)
            End If
        Next i
        Encript = sTemp

    End Function
#End Region



    Public Function ValidateUpdatePassword(ByVal DoCode As String, ByVal Password As String, ByVal DSSlno As String) As Boolean
        Dim _appSettings As New AppSettings
        Dim _oledbTrans As OleDbTransaction = Nothing

        Dim _cnClinic As New OleDbConnection
        Dim _cmdClinic As New OleDbCommand

        Dim _str As String = ""
        Dim DbPass As String = ""

        Try
            _cnClinic.ConnectionString = _appSettings.GetConnectionString
            _cnClinic.Open()
            _cmdClinic.Connection = _cnClinic
            sClinicalUser = _appSettings.GetClinicalUser()
            ' The stored password is keyed only by doctor code. DSSlno is used only for the
            ' update.
            _str = "Select SIG_PASS from " & sClinicalUser & "SIGNATURE where do_code=?"
            AddParameter(_cmdClinic, DoCode)
            _cmdClinic.CommandText = _str

            ' Appending "" turns a missing row (Nothing) or a null column (DBNull) into "", which
            ' is handled as no password.
            DbPass = _cmdClinic.ExecuteScalar & ""
            ' A blank stored password falls through to the final Return False.
            If DbPass.Trim = "" Then
            Else
                ' The stored value is decoded with mode "D" and compared with the plain text
                ' entered.
                DbPass = Encript(DbPass.ToString.Trim & "", "D")

                ' The comparison ignores case, so a stored "abc" accepts "ABC".
                If DbPass.ToUpper = Password.ToUpper Then
                    ' The transaction is opened only after a successful match, so a mismatch
                    ' writes nothing.
                    _oledbTrans = _cnClinic.BeginTransaction
                    _cmdClinic.Transaction = _oledbTrans

                    _cmdClinic.Parameters.Clear()
                    _str = "UPDATE " & sClinicalUser & "DISCHARGESUMMARY SET "

                    _str = _str & " DSC_SIGNAUTH='Y'"
                    _str = _str & " WHERE DS_SLNO=?"
                    AddParameter(_cmdClinic, DSSlno)
                    _cmdClinic.CommandText = _str
                    _cmdClinic.ExecuteNonQuery()
                    _oledbTrans.Commit()
                    ' The connection is not closed on this path. The Dispose calls in Finally
                    ' close it on every return.
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            ' On failure after the match, the sign-authorisation update is rolled back and the
            ' method returns False, the same as a wrong password.
            If _oledbTrans IsNot Nothing Then
                If _oledbTrans IsNot Nothing Then _oledbTrans.Rollback()
            End If
            _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmdClinic.Dispose()
            _cnClinic.Dispose()
        End Try

    End Function

#End Region

End Class
