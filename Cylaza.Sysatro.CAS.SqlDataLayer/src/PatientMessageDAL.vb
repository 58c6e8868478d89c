' Saves patient messages and reads messages and block or alert records for a patient.
' SaveEditMessage inserts a new message, with a serial built from the year and a counter, or
' updates an existing one. In the same transaction it writes APPLOG audit rows and inserts or
' deletes BLOCKPATIENT rows, and any exception rolls everything back. The read methods open their
' own connections and return a DataTable of recent active messages, a DataTable of block rows, or
' a merged flag, logging errors and returning Nothing or False.
Imports Cylaza.Sysatro.CAS.Core

Public Class PatientMessageDAL
    Public Sub New()

    End Sub

    Private Shared Sub AddTextParameter(ByVal cmd As OleDb.OleDbCommand, ByVal value As String)
        cmd.Parameters.AddWithValue("@p" & cmd.Parameters.Count, If(value, ""))
    End Sub

    ''' <summary>
    ''' A PM_SLNO of zero or less means a new message; otherwise the message with that serial and
    ''' MH_CODE is updated. Returns True only after the commit and False after a rollback.
    ''' </summary>
    Public Function SaveEditMessage(ByVal _PatietnMessageDto As PatientMessageDto) As Boolean
        Dim _AppSetting As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim objSqlTran As OleDb.OleDbTransaction = Nothing

        Dim strSQLQuery As String = ""
        Try
            con.ConnectionString = _AppSetting.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Every statement below runs on this one transaction; OleDb needs the command's
            ' Transaction set while the connection has a pending transaction.
            objSqlTran = con.BeginTransaction
            cmd.Transaction = objSqlTran
            If _PatietnMessageDto.PM_SLNO <= 0 Then

                ' Takes characters 5 to 10 of this year's serials (those whose first four
                ' characters are the current year), finds the highest and adds 1. NVL makes the
                ' first message of a year get 1. The text MAX matches the numeric maximum only
                ' because the counter is always padded to six digits.
                strSQLQuery = "SELECT NVL(MAX(SUBSTR(PMN_SLNO, 5,10)),0)+1 MAXNO FROM PATIENTMESSAGES WHERE SUBSTR(PMN_SLNO,1,4)=(SELECT TO_CHAR(SYSDATE,'yyyy') FROM DUAL)"
                cmd.CommandText = strSQLQuery
                Dim varRequestNo As String = cmd.ExecuteScalar
                cmd.CommandText = "select to_char(sysdate,'yyyy') from dual"
                Dim varRequestYear = cmd.ExecuteScalar
                Dim sCurrentYear As String = cmd.ExecuteScalar
                ' Example: with a highest counter of 41, varRequestNo is "42" and is padded to
                ' "000042", then the four-digit year is placed in front and the ten digits are
                ' parsed. The result fits Int32 only while the year is below 2147 and the counter
                ' stays within six digits; otherwise Convert throws and the whole save rolls back.
                _PatietnMessageDto.PM_SLNO = Convert.ToInt32(varRequestYear & varRequestNo.PadLeft(6, "0"c))
                With _PatietnMessageDto
                    strSQLQuery = " INSERT INTO PATIENTMESSAGES ( "
                    strSQLQuery += "   PMN_SLNO, PT_NO, PMD_DATE,  "
                    strSQLQuery += "   PMC_SUBJECT, US_CODE, VSC_SLNO,  "
                    strSQLQuery += "   VSC_SLNOUNIQ, IP_NO, PMC_PRIORITY,  "
                    strSQLQuery += "   PMC_STATUS, PMD_MODIFIEDDATE, PMC_MODIFIEDUSCOE,PMC_SHOWALERT,PMC_BLOCKACTIVITY ,PMC_BLOCKREMOVED,  "
                    strSQLQuery += "   MH_CODE)  "
                    ' The numeric serial is placed straight into the text; every later value is a
                    ' ? bound in the order the AddTextParameter calls run.
                    strSQLQuery += " VALUES (" & .PM_SLNO & ", "
                    strSQLQuery += " ?, "
                    ' Trim runs before AddTextParameter, so a Nothing in any trimmed field throws
                    ' here and the save rolls back and returns False.
                    AddTextParameter(cmd, .PT_NO.Trim)
                    strSQLQuery += " SYSDATE, "
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .SUBJECT.Trim)
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .US_CODE.Trim)
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .VSC_SLNO.Trim)
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .VSC_SLNOUNIQ.Trim)
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .IP_NO.Trim)
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, CStr(.PMC_PRIORITY))
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, CStr(.PMC_STATUS))
                    strSQLQuery += " SYSDATE, "
                    strSQLQuery += "?, "
                    AddTextParameter(cmd, .MODI_USERCODE.Trim)
                    strSQLQuery += "?, "
                    ' The alert, block and MH_CODE values are passed as given, without trimming.
                    AddTextParameter(cmd, .alertreceived)
                    ' These three placeholders take the next three parameters in order: block
                    ' activation, block removed, MH_CODE.
                    strSQLQuery += " ?, ?, ?)"
                    AddTextParameter(cmd, .blockactivation)
                    AddTextParameter(cmd, .blockRemoved)
                    AddTextParameter(cmd, .MH_CODE)
                End With

            Else

                ' An update changes only the visit, IP, status, modifier and flag columns; the
                ' subject, patient and priority stay as first saved. The values are not trimmed
                ' here.
                With _PatietnMessageDto
                    strSQLQuery = " update PATIENTMESSAGES set "
                    strSQLQuery += " VSC_SLNO=?, "
                    AddTextParameter(cmd, .VSC_SLNO)
                    strSQLQuery += " VSC_SLNOUNIQ=?, "
                    AddTextParameter(cmd, .VSC_SLNOUNIQ)
                    strSQLQuery += " IP_NO=?, "
                    AddTextParameter(cmd, .IP_NO)
                    strSQLQuery += " PMC_STATUS=?, "
                    AddTextParameter(cmd, CStr(.PMC_STATUS))
                    strSQLQuery += " PMD_MODIFIEDDATE=sysdate, "
                    strSQLQuery += " PMC_MODIFIEDUSCOE=?, "
                    AddTextParameter(cmd, .MODI_USERCODE)
                    strSQLQuery += " PMC_SHOWALERT=?, "
                    AddTextParameter(cmd, .alertreceived)
                    strSQLQuery += " PMC_BLOCKACTIVITY=?,"
                    AddTextParameter(cmd, .blockactivation)
                    strSQLQuery += " PMC_BLOCKREMOVED=?"
                    AddTextParameter(cmd, .blockRemoved)
                    ' MH_CODE is added last because its ? comes last in the WHERE clause.
                    strSQLQuery += " where PMN_SLNO=" & .PM_SLNO & " and MH_CODE=? "
                    AddTextParameter(cmd, .MH_CODE)
                End With

            End If
            cmd.CommandText = strSQLQuery
            ' The number of affected rows decides the audit step: APPLOG rows are written only
            ' when exactly one message row was inserted or updated.
            Dim UpdateNo As Integer = cmd.ExecuteNonQuery
            ' Clearing makes the next statement's parameters start again at @p0, so their
            ' positions match the next statement's placeholders.
            cmd.Parameters.Clear()
            ''Code to add entry in applog table
            Dim status As Char = _PatietnMessageDto.PMC_STATUS
            Dim AfterText = "Current message is : " + _PatietnMessageDto.SUBJECT.Trim()
            Dim ipaddress As String = _AppSetting.GetClientIPAddress()
            ' previousBlkMsg comes from the caller and is stored as the before text of the audit
            ' row.
            Dim beforetext As String = "Previous message is : " + _PatietnMessageDto.previousBlkMsg
            With _PatietnMessageDto
                If (UpdateNo = 1) Then
                    ' Status 'N' is logged as a deleted chat, status 'Y' as a block or alert
                    ' message, and any other status writes no audit row.
                    If status = "N" Then
                        strSQLQuery = "INSERT INTO APPLOG (APC_MODULE,APC_TYPE,APC_ACTION,APD_DATE,APC_AFTER,APC_MHCODE,PT_NO)"
                        strSQLQuery &= "VALUES('WP','Chat Deleted','D',SYSDATE,'Deleted Chat',? ,?)"
                        AddTextParameter(cmd, .MH_CODE)
                        AddTextParameter(cmd, .PT_NO.Trim)
                        cmd.CommandText = strSQLQuery
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    End If
                    If status = "Y" Then
                        ' blockRemoval only picks the APC_TYPE text; both statements take the same
                        ' seven parameters.
                        If (.blockRemoval = True) Then
                            strSQLQuery = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APC_ACTION,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM)  " +
                                               " VALUES( 'WP', ?,'Block/Alert Message Removal','M',sysdate,?  ,sysdate, ?,?,?,?,?,'Patient Message') "
                        Else
                            strSQLQuery = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APC_ACTION,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM) " +
                                               " VALUES ( 'WP', ?,'Block Message','M',sysdate,?  ,sysdate, ?,?,?,?,?,'Patient Message') "
                        End If
                        ' Seven values for seven placeholders, in order: document number (the
                        ' patient number), after text, patient number, MH_CODE, user code, client
                        ' IP address, before text.
                        AddTextParameter(cmd, .PT_NO.Trim)
                        AddTextParameter(cmd, AfterText)
                        AddTextParameter(cmd, .PT_NO.Trim)
                        AddTextParameter(cmd, .MH_CODE)
                        AddTextParameter(cmd, .US_CODE.Trim)
                        AddTextParameter(cmd, ipaddress)
                        AddTextParameter(cmd, beforetext)

                        cmd.CommandText = strSQLQuery
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    End If
                End If

            End With
            With _PatietnMessageDto
                ' The block table step does not depend on the affected row count. A removal
                ' deletes every block row for this patient and clinic code; otherwise a row is
                ' inserted when the alert or block flag is "Y".
                If .blockRemoval Then
                    strSQLQuery = "delete from BLOCKPATIENT where PT_NO=? and PTC_MHCODE = ? "
                    AddTextParameter(cmd, .PT_NO.Trim)
                    AddTextParameter(cmd, .MH_CODE.Trim)
                    cmd.CommandText = strSQLQuery
                    cmd.ExecuteNonQuery()
                ElseIf (.alertreceived = "Y" Or .blockactivation = "Y") Then
                    strSQLQuery = " INSERT INTO blockpatient ( "
                    strSQLQuery += "   PT_NO, PTC_DESC, PTC_STOP,PTD_DATE,US_CODE,PTC_MHCODE) "
                    strSQLQuery += " VALUES (?, "
                    AddTextParameter(cmd, .PT_NO.Trim)
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .SUBJECT)
                    ' PTC_STOP is 'Y' for a block and 'N' for an alert only; if both flags are
                    ' "Y", the block wins. One branch always runs, because this code is reached
                    ' only when at least one flag is "Y".
                    If (.blockactivation = "Y") Then
                        strSQLQuery += "'Y', "
                    ElseIf (.alertreceived = "Y") Then
                        strSQLQuery += "'N', "
                    End If
                    strSQLQuery += " sysdate, "
                    strSQLQuery += " ?, "
                    AddTextParameter(cmd, .US_CODE.Trim)
                    strSQLQuery += " ?) "
                    AddTextParameter(cmd, .MH_CODE.Trim)
                    cmd.CommandText = strSQLQuery
                    cmd.ExecuteNonQuery()
                End If
            End With

            ' The commit comes only after every statement has succeeded, so the message, audit and
            ' block changes are saved together or not at all.
            objSqlTran.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            If objSqlTran IsNot Nothing Then
                If objSqlTran IsNot Nothing Then objSqlTran.Rollback()
            End If

            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the MsgCount newest active messages for a patient, with the oldest of them first.
    ''' Example: a patient has 50 messages and MsgCount is 20. The inner query numbers them 1 to 50,
    ''' with 1 as the highest PMN_SLNO, keeps numbers 1 to 20, and the outer query returns them from
    ''' 20 down to 1. A MsgCount of zero or less returns no rows.
    ''' </summary>
    Public Function GetPtMessageDT(ByVal _PT_NO As String, Optional ByVal MsgCount As Integer = 20, Optional ByVal _Filter As String = "") As DataTable
        Dim _AppSetting As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim strSQLQuery As String = ""
        Dim errmsg As String = ""
        Try
            con.ConnectionString = _AppSetting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSQLQuery = " select * from(  SELECT row_number() over ( ORDER BY PMN_SLNO desc) serialnum,  PMN_SLNO,PT_NO ,"
            strSQLQuery += "      PMD_DATE,"
            ' Line breaks in the subject become <br /> for HTML display; MsgTime and MsgDate come
            ' back as preformatted text.
            strSQLQuery += "      REPLACE(PMC_SUBJECT,chr(10),'<br />') PMC_SUBJECT,"
            strSQLQuery += "     PATIENTMESSAGES.US_CODE,"
            strSQLQuery += "     VSC_SLNO,"
            strSQLQuery += "    VSC_SLNOUNIQ,"
            strSQLQuery += "    IP_NO,"
            strSQLQuery += "   PMC_PRIORITY,"
            strSQLQuery += "  PMC_STATUS,"
            strSQLQuery += "   PMD_MODIFIEDDATE,"
            strSQLQuery += "   PMC_MODIFIEDUSCOE,PMC_SHOWALERT,PMC_BLOCKACTIVITY,NVL(PMC_BLOCKREMOVED,'N')PMC_BLOCKREMOVED,"
            strSQLQuery += "   MH_CODE,initcap(USC_NAME) USC_NAME,to_char(PMD_DATE,'hh:mi AM') MsgTime,to_char(PMD_DATE,'dd Mon YYYY') MsgDate"
            ' The join with users drops messages whose US_CODE has no users row.
            strSQLQuery += "    from PATIENTMESSAGES,users where PATIENTMESSAGES.US_CODE=users.US_CODE and PT_NO=? and PMC_STATUS = 'Y' "
            cmd.Parameters.AddWithValue("@PT_NO", _PT_NO.Trim)
            If (_Filter.Trim.Length > 0) Then
                ' The filter is appended with nothing in front of it, so it must begin with its
                ' own AND. It is applied before row_number, so numbering counts only the rows that
                ' pass it.
                strSQLQuery += _Filter.Trim
            End If
            strSQLQuery += "   order by PMN_SLNO desc ) where serialnum<=" & MsgCount & " order by serialnum desc "
            cmd.CommandText = strSQLQuery


            Using objEndPoints As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(objEndPoints)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' This method has no Finally, so the connection is closed here on the error path.
            con.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the BLOCKPATIENT rows for a patient, with line breaks in the description turned into
    ''' &lt;br /&gt; and merge and stop flags defaulting to 'N'. Any extra condition is joined with
    ''' AND.
    ''' </summary>
    Public Function GetPatietBlockData(ByVal _Pt_No As String, Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AppSetting As New AppSettings

        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim strSQLQuery As String = ""
        Dim strsssql As String = ""
        Try
            con.ConnectionString = _AppSetting.GetConnectionString()
            con.Open()
            strSQLQuery = _AppSetting.GetClinicalUser()
            cmd.Connection = con

            strsssql = "   SELECT PT_NO, REPLACE(ptc_desc,chr(10),'<br />') PTC_DESC,US_CODE,BLD_DATE,PTC_MHCODE,NVL(PTC_PTMERGE,'N') PTC_PTMERGE,NVL(PTC_STOP,'N')PTC_STOP"
            strsssql += "    FROM BLOCKPATIENT"
            strsssql += "   WHERE PT_NO = ? "
            cmd.Parameters.AddWithValue("@PT_NO", _Pt_No.Trim)
            If (sFilterConditions.Trim.Length > 0) Then
                strsssql += " AND " & sFilterConditions.Trim
            End If
            cmd.CommandText = strsssql
            Using objEndPoints As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(objEndPoints)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar reads only the first column of the first row. If a patient has several block
    ''' rows, only one of them decides the result, and without ORDER BY which one is not fixed. No
    ''' rows gives Nothing, which VB compares as not equal to "Y", so the result is False.
    ''' </summary>
    Public Function CheckIfPtMerged(ByVal _PT_NO As String) As Boolean
        Dim _AppSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim strSQLQuery As String = ""
        Dim isMerged As Boolean = False
        Try
            con.ConnectionString = _AppSetting.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strSQLQuery = " select NVL(PTC_PTMERGE,'N')PTC_PTMERGE from BLOCKPATIENT where PT_NO=? "
            cmd.Parameters.AddWithValue("@PT_NO", _PT_NO.Trim)
            cmd.CommandText = strSQLQuery

            If (cmd.ExecuteScalar = "Y") Then
                isMerged = True
            End If

            con.Close()

            Return isMerged
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " +
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            con.Close()
            ' A failed query is reported as not merged, the same as a patient with no block rows.
            Return False
        End Try
    End Function
End Class
