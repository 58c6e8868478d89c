' Reads and writes nurse call log entries and nursing duty handover records in an Oracle database
' over OleDb, building each SQL statement as a string in which single quotes in text values are
' doubled (or, in one search, stripped). Every public method opens its own connection from
' AppSettings.GetConnectionString and disposes the command and connection in Finally, so calls
' share no state. The three write methods run all their statements in one transaction, roll back
' on any exception, log it through SaveTextToFile and rethrow it wrapped. The three readers log
' and return Nothing instead. User codes and hoCode come from the ASP.NET session, so every call
' needs a live HttpContext, including on the error path.
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Convert
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Public Class NurseCallLogDAL

    ''' <summary>
    ''' Inserts one row into EMERGENCYCALLDET under a fresh ECN_NO and returns True, or throws a
    ''' wrapped exception after rolling back. CallType, Calledperson, Purpose, Remarks, RoutedTo,
    ''' RoutedType and DpCode are all read, and the ones used with the .Replace method must not be
    ''' Nothing.
    ''' </summary>
    Public Function SaveCallLog(_NsCallLogDto As NurseCallLogDto) As Boolean

        Dim trans As OleDbTransaction
        Dim clsAppSettings As AppSettings = New AppSettings
        Dim Cmd As OleDbCommand
        Dim Con As OleDbConnection = New OleDbConnection
        Cmd = New OleDbCommand
        Dim _slno As Integer
        Dim sSQL As String = ""

        Try
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            trans = Con.BeginTransaction()
            Cmd.Transaction = trans


            ' The exclusive lock is held until Commit or Rollback, so a second concurrent save
            ' waits here and cannot read the same MAX value before this insert is committed.
            Cmd.CommandText = "LOCK TABLE EMERGENCYCALLDET IN EXCLUSIVE MODE"
            Cmd.ExecuteNonQuery()

            ' Next number is the current maximum plus one. If the highest ECN_NO is 41, the new
            ' row gets 42. On an empty table NVL turns the NULL maximum into 0, giving 1.
            sSQL = "SELECT NVL(MAX(ECN_NO),0 ) + 1 ECN_NO  FROM EMERGENCYCALLDET"

            Cmd.CommandText = sSQL
            ' ExecuteScalar returns Object, and the assignment converts it implicitly to Integer.
            _slno = Cmd.ExecuteScalar


            sSQL = " INSERT INTO EMERGENCYCALLDET (ECN_NO, "
            sSQL = sSQL & "                          ECD_DATE, "
            sSQL = sSQL & "                          ECD_CALLTIME, "
            sSQL = sSQL & "                          ECC_TYPE, "
            sSQL = sSQL & "                          ECC_CALLEDPERSON, "
            sSQL = sSQL & "                          ECC_CALLPURPOSE, "
            sSQL = sSQL & "                          ECC_REMARKS, "
            sSQL = sSQL & "                          ECC_ROUTEDTO, "
            sSQL = sSQL & "                          ECCROUTEDTYPE, "
            sSQL = sSQL & "                          ECC_DPCODE, "
            sSQL = sSQL & "                          ECC_USCODE, "
            sSQL = sSQL & "                          ECD_EDDATE)  "
            ' The date is formatted day/month/year with the invariant culture so the text always
            ' matches the 'dd/MM/yyyy' mask, whatever the server's regional settings are.
            sSQL = sSQL & "  values (" & _slno & " ,TO_DATE ('" & _NsCallLogDto.CallDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
            ' 'hh' with 'tt' produces a 12-hour time plus an AM/PM marker, which lines up with
            ' Oracle's 'HH:MI:SS AM' mask. For example, 14:05:09 becomes '02:05:09 PM'.
            sSQL = sSQL & " TO_DATE ('" & _NsCallLogDto.CallTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH:MI:SS AM'), "
            sSQL = sSQL & " '" & Replace(_NsCallLogDto.CallType, "'", "''") & "',"
            ' Purpose is stored in upper case, which is what lets GetCallLogPurpose find it with
            ' its upper-cased prefix search.
            sSQL = sSQL & " '" & _NsCallLogDto.Calledperson.Replace("'", "''") & "','" & _NsCallLogDto.Purpose.ToUpper.Replace("'", "''") & "', "
            sSQL = sSQL & " '" & _NsCallLogDto.Remarks.Replace("'", "''") & "','" & _NsCallLogDto.RoutedTo.Replace("'", "''") & "','" & Replace(_NsCallLogDto.RoutedType, "'", "''") & "','" & Replace(_NsCallLogDto.DpCode, "'", "''") & "', "
            ' The user code comes from the session rather than the DTO. GetNurseCallLog later
            ' joins on this value to USERS. ECD_EDDATE takes the database clock.
            sSQL = sSQL & " '" & HttpContext.Current.Session("UserCode") & "',sysdate )   "

            Cmd.CommandText = sSQL
            Cmd.ExecuteNonQuery()


            ' Committing ends the transaction and releases the table lock taken above.
            trans.Commit()

            Con.Close()

            Return True

        Catch ex As Exception

            If trans IsNot Nothing Then trans.Rollback()

            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers receive the original error as InnerException. This method never returns
            ' False.
            Throw New Exception("Failed to Save SaveCallLog", ex)

        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct purposes of calls of type 'N', optionally narrowed by a prefix and
    ''' sorted alphabetically. It returns Nothing if the query fails.
    ''' </summary>
    Public Function GetCallLogPurpose(sWord As String) As DataTable

        Dim clsAppSettings As AppSettings = New AppSettings
        Dim Con As OleDbConnection = New OleDbConnection
        Dim Cmd As OleDbCommand = New OleDbCommand
        Dim _table As New DataTable
        Dim sSQL As String = ""

        Try
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            sSQL = "  SELECT DISTINCT (ECC_CALLPURPOSE) CALLPURPOSE  "
            sSQL = sSQL & "  FROM EMERGENCYCALLDET  "
            sSQL = sSQL & "     WHERE EMERGENCYCALLDET.ECC_TYPE='N' "

            ' An empty sWord, or Nothing (which VB compares as equal to ""), applies no prefix
            ' filter, so every 'N' purpose is returned.
            If sWord <> "" Then
                ' Quotes are removed here rather than doubled, and the word is trimmed and
                ' upper-cased for a prefix match. For example, " fe " becomes LIKE 'FE%'.
                sSQL = sSQL & " AND ECC_CALLPURPOSE LIKE '" & sWord.Trim.ToUpper.Replace("'", "") & "%' "
            End If

            sSQL = sSQL & " ORDER BY CALLPURPOSE "

            Cmd.CommandText = sSQL

            Using _DataReader As OleDbDataReader = Cmd.ExecuteReader
                _table.Load(_DataReader)
            End Using

            Con.Close()
            Return _table

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists today's calls with the name of the user who logged each one, ordered by call time and
    ''' optionally restricted to one call type.
    ''' </summary>
    Public Function GetNurseCallLog(Optional CallType As String = "") As DataTable

        Dim clsAppSettings As AppSettings = New AppSettings
        Dim Con As OleDbConnection = New OleDbConnection
        Dim Cmd As OleDbCommand = New OleDbCommand
        Dim _table As New DataTable
        Dim sSQL As String = ""

        Try
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            sSQL = " SELECT ECN_NO, "
            sSQL = sSQL & "                          ECD_DATE, "
            sSQL = sSQL & "                          ECD_CALLTIME, "
            sSQL = sSQL & "                          ECC_TYPE, "
            sSQL = sSQL & "                          ECC_CALLEDPERSON, "
            sSQL = sSQL & "                          ECC_CALLPURPOSE, "
            sSQL = sSQL & "                          ECC_REMARKS, "
            sSQL = sSQL & "                          ECC_ROUTEDTO, "
            sSQL = sSQL & "                          ECCROUTEDTYPE, "
            sSQL = sSQL & "                          ECC_DPCODE, "
            sSQL = sSQL & "                          ECC_USCODE, "
            sSQL = sSQL & "       USERS.USC_NAME "
            sSQL = sSQL & "  FROM EMERGENCYCALLDET,USERS "
            ' "Today" is taken from the web server's clock, not the database clock. ECD_DATE is
            ' stored without a time part by SaveCallLog, so an equality match is enough.
            sSQL = sSQL & " WHERE ECD_DATE =TO_DATE ('" & DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            ' This is an inner join, so a call whose ECC_USCODE has no matching USERS row is left
            ' out of the result.
            sSQL = sSQL & "     AND EMERGENCYCALLDET.ECC_USCODE=USERS.US_CODE "

            ' An empty CallType returns calls of every type.
            If CallType <> "" Then
                sSQL = sSQL & "     AND EMERGENCYCALLDET.ECC_TYPE='" & Replace(CallType, "'", "''") & "' "
            End If
            sSQL = sSQL & " order by ECD_CALLTIME "


            Cmd.CommandText = sSQL

            Using _DataReader As OleDbDataReader = Cmd.ExecuteReader
                _table.Load(_DataReader)
            End Using

            Con.Close()
            Return _table

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' In one transaction, it creates a handover master with one detail row per patient in
    ''' _HandOverLst, then cancels each item in _CancelHandOverLst. Both lists must be non-Nothing
    ''' because Count is read on each; an empty list just skips its section.
    ''' </summary>
    Public Function SaveNursingHandover(_NsHandOverDto As NursingHandover, _HandOverLst As List(Of NursingHandoverPntDtls), _CancelHandOverLst As List(Of NursingHandoverPntDtls)) As Boolean

        Dim trans As OleDbTransaction
        Dim clsAppSettings As AppSettings = New AppSettings
        Dim Cmd As OleDbCommand
        Dim Con As OleDbConnection = New OleDbConnection
        Cmd = New OleDbCommand

        Dim sSQL As String = ""
        Dim ClinicalUser As String = ""

        Try
            ClinicalUser = clsAppSettings.GetClinicalUser
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            trans = Con.BeginTransaction()
            Cmd.Transaction = trans

            If _HandOverLst.Count > 0 Then

                ' The new serial number comes from a database function given the current year and
                ' the session's hoCode. It is stored on the DTO and reused for the master row and
                ' every detail row.
                sSQL = "SELECT fn_nursedutyhandovermast_slno(to_date('" & Date.Today.Year & "','yyyy'),'" & HttpContext.Current.Session("hoCode") & "') FROM DUAL"
                Cmd.CommandText = sSQL
                _NsHandOverDto.SlNo = Cmd.ExecuteScalar


                sSQL = " INSERT INTO nursedutyhandovermast (ndc_slno, "
                sSQL = sSQL & "                          ndc_nurseuscode, "
                sSQL = sSQL & "                          ndc_nursehandoveruscode, "
                sSQL = sSQL & "                          ndd_dutydate, "
                sSQL = sSQL & "                          ndc_remarks, "
                sSQL = sSQL & "                          ns_code, "
                sSQL = sSQL & "                          us_code,mh_code,ed_date)  "
                ' The sending nurse and the creating user are both the session user. The receiving
                ' nurse is Tonursecode, and the duty date keeps its time of day in 24-hour form.
                sSQL = sSQL & "  values ('" & _NsHandOverDto.SlNo & "' ,'" & HttpContext.Current.Session("UserCode") & "','" & Replace(_NsHandOverDto.Tonursecode, "'", "''") & "',TO_DATE ('" & _NsHandOverDto.dutydate.ToString("dd/MM/yyyy  HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')," &
                           " '" & _NsHandOverDto.remarks.Replace("'", "''") & "',"
                ' ns_code on the master is written as an empty string. Per-patient nurse codes go
                ' on the detail rows.
                sSQL = sSQL & " '', "
                sSQL = sSQL & " '" & HttpContext.Current.Session("UserCode") & "','" & HttpContext.Current.Session("hoCode") & "' ,sysdate )   "

                Cmd.CommandText = sSQL
                Cmd.ExecuteNonQuery()


                ' Any detail rows already under this serial number are cleared first, so the
                ' details end up being exactly the items in _HandOverLst.
                sSQL = " Delete from nursedutyhandoverdetl where ndc_slno= '" & _NsHandOverDto.SlNo & "'"

                Cmd.CommandText = sSQL
                Cmd.ExecuteNonQuery()

                ' One detail row is written per patient. Duplicate patient numbers in the list
                ' would produce duplicate detail rows.
                For Each itm As NursingHandoverPntDtls In _HandOverLst
                    sSQL = " INSERT INTO nursedutyhandoverdetl (ndc_slno, "
                    sSQL = sSQL & "                          pt_no,ns_code)  "
                    sSQL = sSQL & "  values ('" & _NsHandOverDto.SlNo & "' ,'" & Replace(itm.PtNO, "'", "''") & "','" & Replace(itm.nsCode, "'", "''") & "')   "

                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()
                Next

            End If

            ' Cancellations are keyed by each item's own HandOverSlno, so they can target
            ' handovers other than the one created above.
            If _CancelHandOverLst.Count > 0 Then

                For Each itm As NursingHandoverPntDtls In _CancelHandOverLst

                    ' Only the detail for this patient under this handover is removed. Other
                    ' patients on the same handover stay.
                    sSQL = " Delete from nursedutyhandoverdetl where ndc_slno = '" & Replace(itm.HandOverSlno, "'", "''") & "' and pt_no = '" & Replace(itm.PtNO, "'", "''") & "'"
                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()

                    'delete mast if no details present
                    sSQL = " Select count(*) from nursedutyhandoverdetl where ndc_slno= '" & Replace(itm.HandOverSlno, "'", "''") & "'"
                    Cmd.CommandText = sSQL
                    ' This count runs inside the same transaction, so it already reflects the
                    ' delete just made.
                    Dim _dtlscnt As Integer = Cmd.ExecuteScalar
                    If _dtlscnt = 0 Then

                        sSQL = " Delete from nursedutyhandovermast where ndc_slno= '" & Replace(itm.HandOverSlno, "'", "''") & "'"
                        Cmd.CommandText = sSQL
                        Cmd.ExecuteNonQuery()

                    End If


                    ' Each cancellation writes an audit row: module 'NS', action 'C', the handover
                    ' number as the document number, and the nurse code in the after-text.
                    sSQL = " INSERT INTO APPLOG ( "
                    sSQL = sSQL & "   APC_MODULE, APD_DATE,  "
                    sSQL = sSQL & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
                    sSQL = sSQL & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
                    sSQL = sSQL & "   PT_NO, US_CODE, APC_REASON,  "
                    sSQL = sSQL & "   DA_CODE)  "
                    sSQL = sSQL & "VALUES ("
                    sSQL = sSQL & " 'NS', "
                    sSQL = sSQL & " SYSDATE , "
                    sSQL = sSQL & " '" & Replace(itm.HandOverSlno, "'", "''") & "', "
                    sSQL = sSQL & " SYSDATE , "
                    sSQL = sSQL & " 'NURSE HANDOVER', "
                    sSQL = sSQL & " '', "
                    sSQL = sSQL & " 'C', "
                    sSQL = sSQL & " 'HANDOVER CANCEL " & Replace(itm.nsCode, "'", "''") & "', "
                    sSQL = sSQL & " '" & Replace(itm.PtNO, "'", "''") & "', "
                    sSQL = sSQL & " '" & HttpContext.Current.Session("UserCode") & "' , "
                    ' The cancel reason is cut to its first 50 characters before the quotes are
                    ' doubled. A reason containing quotes can therefore still be longer than 50
                    ' characters in the SQL text.
                    sSQL = sSQL & " '" & Replace(Left(_NsHandOverDto.CancelReason, 50), "'", "''") & "', "
                    sSQL = sSQL & " ' ') "

                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()

                Next

            End If

            ' Creation and cancellation commit together. A failure in any statement undoes both
            ' sections.
            trans.Commit()

            Con.Close()

            Return True

        Catch ex As Exception

            If trans IsNot Nothing Then trans.Rollback()

            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save NursingHandover", ex)

        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the approval flag on each listed detail row and stamps the approving user and time. An
    ''' empty list commits an empty transaction and still returns True.
    ''' </summary>
    Public Function ApprovalMarkingNursingHandover(_HandOverLst As List(Of NursingHandoverPntDtls)) As Boolean

        Dim trans As OleDbTransaction
        Dim clsAppSettings As AppSettings = New AppSettings
        Dim Cmd As OleDbCommand
        Dim Con As OleDbConnection = New OleDbConnection
        Cmd = New OleDbCommand

        Dim sSQL As String = ""
        Dim ClinicalUser As String = ""

        Try
            ClinicalUser = clsAppSettings.GetClinicalUser
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            trans = Con.BeginTransaction()
            Cmd.Transaction = trans


            If _HandOverLst.Count > 0 Then

                For Each itm As NursingHandoverPntDtls In _HandOverLst


                    sSQL = " update nursedutyhandoverdetl set NDC_Approved='" & Replace(itm.nsApprove, "'", "''") & "',"
                    sSQL = sSQL & " ndc_approveduser='" & HttpContext.Current.Session("UserCode") & "',"
                    ' The approval time comes from the web server clock at the moment each row is
                    ' updated, not from sysdate.
                    sSQL = sSQL & " ndd_approveddate=TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy  HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
                    ' A row is identified by handover number plus patient number. An item that
                    ' matches no row updates nothing and raises no error.
                    sSQL = sSQL & " where ndc_slno= '" & Replace(itm.HandOverSlno, "'", "''") & "' "
                    sSQL = sSQL & " and pt_no='" & Replace(itm.PtNO, "'", "''") & "'"

                    Cmd.CommandText = sSQL
                    Cmd.ExecuteNonQuery()

                Next

            End If

            trans.Commit()

            Con.Close()

            Return True

        Catch ex As Exception

            If trans IsNot Nothing Then trans.Rollback()

            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save ApprovalMarkingNursingHandover", ex)

        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns handover detail rows joined to their master, with each optional argument adding one
    ''' filter. It returns Nothing on failure.
    ''' </summary>
    Public Function GetHandOverDetails(Optional fromNsCode As String = "", Optional dutyDate As Date = Nothing, Optional ndcSlno As String = "", Optional PntNo As String = "") As DataTable

        Dim clsAppSettings As AppSettings = New AppSettings
        Dim Con As OleDbConnection = New OleDbConnection
        Dim Cmd As OleDbCommand = New OleDbCommand
        Dim _table As New DataTable
        Dim sSQL As String = ""
        Dim ClinicalUser As String = ""

        Try
            ClinicalUser = clsAppSettings.GetClinicalUser
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            Cmd.Connection = Con

            sSQL = " select pt_no,"
            sSQL = sSQL & "     dtl.ndc_slno ndc_slno,"
            sSQL = sSQL & "     dtl.pt_no pt_no,"
            sSQL = sSQL & "     ndc_nurseuscode,"
            sSQL = sSQL & "     ndc_nursehandoveruscode,"
            sSQL = sSQL & "     to_char(ndd_dutydate,'dd/MM/yyyy') ndd_dutydate,"
            sSQL = sSQL & "     ndc_remarks,"
            sSQL = sSQL & "     dtl.ns_code ns_code,"
            sSQL = sSQL & "     mh_code,"
            sSQL = sSQL & "     NDC_Approved ApproveStatus,"
            ' Both nurse names are resolved the same way: from the user code to USERS, then
            ' through usc_nursecode to the NURSE row.
            sSQL = sSQL & " (select NR_NAME from nurse,users where users.us_code=ndc_nurseuscode and nurse.nr_slno=users.usc_nursecode) as FromNurse,"
            sSQL = sSQL & " (select NR_NAME from nurse,users where users.us_code=ndc_nursehandoveruscode and nurse.nr_slno=users.usc_nursecode) as ToNurse"
            sSQL = sSQL & " from"
            sSQL = sSQL & "   nursedutyhandoverdetl dtl,"
            sSQL = sSQL & "    nursedutyhandovermast mst"
            sSQL = sSQL & " where"
            sSQL = sSQL & "  dtl.ndc_slno=mst.ndc_slno"

            If fromNsCode <> "" Then
                sSQL = sSQL & " And ndc_nurseuscode='" & Replace(fromNsCode, "'", "''") & "'"
            End If

            ' An omitted dutyDate is Nothing, which for Date is its default value, so the filter
            ' is skipped. trunc drops the time of day so that any handover on that day matches.
            If dutyDate <> Nothing Then
                sSQL = sSQL & "  And trunc(ndd_dutydate)=TO_DATE ('" & dutyDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            End If

            ' Both "" and "N" mean that no handover number filter is applied.
            If ndcSlno <> "" AndAlso ndcSlno <> "N" Then
                sSQL = sSQL & " And mst.ndc_slno='" & Replace(ndcSlno, "'", "''") & "'"
            End If

            If PntNo <> "" Then
                sSQL = sSQL & " And dtl.pt_no ='" & Replace(PntNo, "'", "''") & "'"
            End If

            sSQL = sSQL & "  ORDER BY ndd_dutydate DESC "
            Cmd.CommandText = sSQL

            Using _DataReader As OleDbDataReader = Cmd.ExecuteReader
                _table.Load(_DataReader)
            End Using

            Con.Close()
            Return _table

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
End Class
