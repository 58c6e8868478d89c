' Reads and updates patient-portal data over OleDb for the PortalUserDAL partial class. Each
' method opens its own connection from AppSettings.GetConnectionString, so no connection or state
' is shared between them. Each builds its SQL by joining the trimmed inputs into quoted literals,
' doubling any single quote first. Lookups load their rows into a DataTable, and several return
' Nothing when nothing matches. The contact checks count matching rows to accept or reject a
' mobile number or email, and UpdateMemeber writes the new value inside a transaction. On any
' exception a method logs through SaveTextToFile and returns Nothing or False instead of
' rethrowing.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Cylaza.MediWare.CAS.Core



Partial Public Class PortalUserDAL
    ''' <summary>
    ''' Returns a one-row table whose tsddate column holds the latest date on which a checked
    ''' (TSC_CHECKED = 'Y') test result was recorded for this patient and product code. Because MAX
    ''' without GROUP BY always yields one row, a patient with no matching results gets a row whose
    ''' tsddate is null, not an empty table.
    ''' </summary>
    Function Getmaxdate(ByVal pdcoderesult As String, ByVal patid As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim strSql As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' The date is turned into zero-padded yyyy-mm-dd text before MAX is taken. Text in
            ' that form sorts in the same order as the dates, so the maximum string is the latest
            ' date.
            strSql = strSql & " select max(TO_CHAR(tsd_checkdate,'yyyy-mm-dd')) tsddate  from testresult where pd_code =  '" & pdcoderesult.Trim.Replace("'", "''") & "' "
            strSql = strSql & " and testresult.pt_no  =  '" & patid.Trim.Replace("'", "''") & "' "
            strSql = strSql + " and testresult.TSC_CHECKED = 'Y'"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            conn.Close()
            Return dtResult
        Catch ex As Exception
            ' The log text reads the raw URL of the current HTTP request, so this path expects to
            ' run inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The command and connection are disposed here whether the query succeeded or failed.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    Function GetLabResultChartnew(ByVal PATID As String, ByVal startDate As String, ByVal endDate As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDbase As ClassDbFunctions
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim dtResult1 As New DataTable()
        objDbase = New ClassDbFunctions
        Dim strSql As String = ""
        Try
            Dim strClinicalUser = objAppSettings.GetClinicalUser()
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ''Added for Product grouping - Starts
            strSql = strSql & "SELECT DISTINCT TESTRESULT.TSC_PDCODESUB, "
            strSql = strSql & "  PRODESCRIPTION.PDC_DESC "
            strSql = strSql & "FROM TESTRESULT, "
            strSql = strSql & "  PRODESCRIPTION "
            strSql = strSql & "WHERE TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE"
            ' NVL makes a null TSC_TESTOUTSIDE count as 'N', so results with no outside flag are
            ' treated as in-house and kept.
            strSql = strSql & " AND TESTRESULT.TSC_CHECKED = 'Y'  AND NVL(TSC_TESTOUTSIDE,'N') = 'N' AND TESTRESULT.PDC_TESTREPTYPE IN ('N','I') and TESTRESULT.TSC_NORMTYPE = 'N' "
            strSql = strSql & " AND TESTRESULT.PT_NO = '" & PATID.Trim.Replace("'", "''") & "'"

            ' The range filter is added only when startDate is non-empty. Both bounds must then be
            ' text in yyyy/mm/dd hh24:mi:ss form, and BETWEEN includes both ends.
            If startDate <> "" Then
                strSql = strSql & " AND TESTRESULT.tsd_checkDATE BETWEEN TO_DATE ('" & startDate.Replace("'", "''") & "', 'yyyy/mm/dd hh24:mi:ss')  "
                strSql = strSql & " AND TO_DATE ('" & endDate.Replace("'", "''") & "', 'yyyy/mm/dd hh24:mi:ss') "
            End If
            strSql = strSql & " order by PRODESCRIPTION.PDC_DESC "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            conn.Close()
            Return dtResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the visit date and doctor code for a consultation serial of a patient. It returns
    ''' Nothing both when no row matches and when the query fails, so callers cannot tell these two
    ''' cases apart.
    ''' </summary>
    Function GetDoctorDetails(ByVal PATID As String, ByVal consultationId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim strSql As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The doctor is reached through advbookblck rows that share the patient number, not
            ' through the visit itself. A patient with several booking rows therefore yields one
            ' row per booking for the same visit.
            strSql = "select v.vsd_date,d.do_code from visitmast v ,doctor d,advbookblck a where v.pt_no = a.pt_no AND A.DO_CODE = D.DO_CODE and v.vsc_slno='" & consultationId.Trim.Replace("'", "''") & "' and v.pt_no='" & PATID.Trim.Replace("'", "''") & "'"

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            conn.Close()
            If dtResult.Rows.Count > 0 Then
                Return dtResult
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' This log variant records the class, method, message and source, but passes no
            ' exception object and no request URL.
            objAppSettings.SaveTextToFile(Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient numbers and member serials linked to a portal user in portalpatients, or
    ''' Nothing when the user has none.
    ''' </summary>
    Function CheckUSerExists(ByVal nUSerId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim strSql As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = "select pt_no,PPN_MEMBERSLNO from portalpatients where pun_slno= '" & nUSerId.Trim.Replace("'", "''") & "' "
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            conn.Close()
            If dtResult.Rows.Count > 0 Then
                Return dtResult
            Else
                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile(Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the rating and remarks that this portal user stored for this doctor, or Nothing when
    ''' no review exists.
    ''' </summary>
    Function getmyreview(ByVal nUserId As String, ByVal doctorcode As String, ByVal hospitalcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim strSql As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = "SELECT DON_RATE,DOC_REMARKS FROM DOCTORREVIEW where pun_slno= '" + nUserId.Trim.Replace("'", "''") + "' and do_code = '" + doctorcode.Trim.Replace("'", "''") + "' "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            conn.Close()
            If dtResult.Rows.Count > 0 Then
                Return dtResult
            Else
                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile(Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a mobile number, or else an email, may be given to a member: True means no
    ''' conflicting row was found. When sMobNo is non-empty only the mobile is checked, because
    ''' every path in that branch returns. The email is checked only when no mobile is given. When
    ''' both are empty no Return runs, so the function yields the Boolean default, False.
    ''' </summary>
    Function GetOtpMember(ByVal sMobNo As String, ByVal sEmailId As String, ByVal smemberId As String, ByVal nUserId As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim strSql As String = ""
        Dim strCheckExistingPortalUsers = False
        Dim iCount As Integer = 0
        Dim sr As OleDbDataReader
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            If sMobNo <> "" Then
                ' For member id "1" the value must also be unused by every active portal user.
                ' Example: another active user already has this mobile, so the count becomes 1 and
                ' False is returned before portalpatients is queried.
                If smemberId = "1" Then
                    strSql = "select puc_mobile  from portaluser where puc_mobile= '" & sMobNo.Trim.Replace("'", "''") & "' and pun_active='1' "
                    cmd.CommandText = strSql
                    sr = cmd.ExecuteReader()
                    While sr.Read()
                        iCount = iCount + 1
                    End While
                    ' Each reader must be closed before the same command runs the next
                    ' ExecuteReader on this connection.
                    sr.Close()
                    If iCount > 0 Then
                        strCheckExistingPortalUsers = False
                        Return strCheckExistingPortalUsers
                    End If
                End If
                ' iCount is still 0 here, because a positive count above has already returned. A
                ' match means this user's patients already hold the number, and False is returned.
                strSql = "select ptc_mobile  from portalpatients where ptc_mobile= '" & sMobNo.Trim.Replace("'", "''") & "' and pun_slno='" & nUserId.Trim.Replace("'", "''") & "'"
                cmd.CommandText = strSql
                sr = cmd.ExecuteReader()
                While sr.Read()
                    iCount = iCount + 1
                End While
                sr.Close()
                If iCount > 0 Then
                    strCheckExistingPortalUsers = False
                    Return strCheckExistingPortalUsers
                ElseIf iCount = 0 Then
                    strCheckExistingPortalUsers = True
                    Return strCheckExistingPortalUsers
                End If
            End If
            ' Same two-step check as the mobile branch, but applied to the email columns.
            If sEmailId <> "" Then
                If smemberId = "1" Then
                    strSql = "select puc_email  from portaluser where puc_email= '" & sEmailId.Trim.Replace("'", "''") & "' and pun_active='1' "
                    cmd.CommandText = strSql
                    sr = cmd.ExecuteReader()
                    While sr.Read()
                        iCount = iCount + 1
                    End While
                    sr.Close()
                    If iCount > 0 Then
                        strCheckExistingPortalUsers = False
                        Return strCheckExistingPortalUsers
                    End If
                End If
                strSql = "select ptc_email  from portalpatients where ptc_email= '" & sEmailId.Trim.Replace("'", "''") & "' and pun_slno='" & nUserId.Trim.Replace("'", "''") & "'"
                cmd.CommandText = strSql
                sr = cmd.ExecuteReader()
                While sr.Read()
                    iCount = iCount + 1
                End While
                sr.Close()
                If iCount > 0 Then
                    strCheckExistingPortalUsers = False
                    Return strCheckExistingPortalUsers
                ElseIf iCount = 0 Then
                    strCheckExistingPortalUsers = True
                    Return strCheckExistingPortalUsers
                End If
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile(Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fetches the stored OTP and its generation time for one member serial that belongs to the
    ''' given user. The join to portaluser requires the user row to exist. The method returns
    ''' Nothing when no row matches.
    ''' </summary>
    Function GetOtpForMember(ByVal sUserid As String, ByVal sMemberId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim dtResult As New DataTable()
        Dim strCheckExistingPortalUsers As Boolean
        Dim strSql As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = "SELECT ps.ppc_otp,ps.ppd_otpgentime FROM  portaluser pu,portalpatients ps where "
            strSql = strSql + "  pu.pun_slno=ps.pun_slno"
            strSql = strSql + " and ps.ppn_memberslno ='" & sMemberId.Trim.Replace("'", "''") & "' and pu.pun_slno = '" & sUserid.Trim.Replace("'", "''") & "' "

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(dr)
            End Using
            conn.Close()
            If dtResult.Rows.Count > 0 Then
                Return dtResult
            Else
                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes a new mobile number, or else an email, for a member inside one transaction and
    ''' returns True only after Commit. As in GetOtpMember, a non-empty mobile makes the method
    ''' return before the email is considered.
    ''' </summary>
    Function UpdateMemeber(ByVal sUserId As String, ByVal memberId As String, ByVal sMobNo As String, ByVal sEmail As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim objTrans As OleDbTransaction = Nothing
        Dim dtResult As New DataTable()
        Dim strSql As String = ""
        Dim iCount As Integer = 0
        Dim iCount1 As Integer = 0
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            objTrans = conn.BeginTransaction
            cmd.Transaction = objTrans
            If sMobNo <> "" Then
                ' For member id "1" the active portaluser row is updated first, then the matching
                ' portalpatients row. Both must affect at least one row before the commit.
                If memberId = "1" Then
                    ''Update portaluser table
                    strSql = "update portaluser set puc_mobile= '" & sMobNo.Replace("'", "''") & "'  where pun_active='1' and pun_slno='" & sUserId.Trim.Replace("'", "''") & "'"

                    cmd.CommandText = strSql
                    iCount = cmd.ExecuteNonQuery()
                    ' A Return False here skips Commit, which leaves the transaction pending.
                    ' Closing the connection in Finally rolls it back, so a portaluser change is
                    ' undone when the portalpatients update matches no row.
                    If iCount > 0 Then
                        ''update portalpatients table
                        strSql = "update portalpatients set ptc_mobile = '" & sMobNo.Replace("'", "''") & "' where pun_slno='" & sUserId.Trim.Replace("'", "''") & "' and ppn_memberslno= '" & memberId.Trim.Replace("'", "''") & "'"

                        cmd.CommandText = strSql
                        iCount1 = cmd.ExecuteNonQuery()
                        If iCount1 > 0 Then
                            objTrans.Commit()
                            Return True
                        End If
                    End If
                    Return False
                Else
                    ' For any other member only the portalpatients row of that member serial is
                    ' changed.
                    strSql = "update portalpatients set ptc_mobile = '" & sMobNo.Replace("'", "''") & "' where pun_slno='" & sUserId.Trim.Replace("'", "''") & "' and ppn_memberslno= '" & memberId.Trim.Replace("'", "''") & "'"

                    cmd.CommandText = strSql
                    iCount = cmd.ExecuteNonQuery()
                    If iCount > 0 Then
                        objTrans.Commit()
                        Return True
                    End If
                    Return False
                End If
            End If
            If sEmail <> "" Then
                If memberId = "1" Then
                    ''Update portaluser table
                    strSql = "update portaluser set puc_email= '" & sEmail.Trim.Replace("'", "''") & "'  where pun_active='1' and pun_slno='" & sUserId.Trim.Replace("'", "''") & "'"
                    cmd.CommandText = strSql
                    iCount = cmd.ExecuteNonQuery()
                    If iCount > 0 Then
                        ''update portalpatients table
                        strSql = "update portalpatients set ptc_email = '" & sEmail.Trim.Replace("'", "''") & "' where pun_slno='" & sUserId.Trim.Replace("'", "''") & "' and ppn_memberslno= '" & memberId.Trim.Replace("'", "''") & "'"
                        cmd.CommandText = strSql
                        iCount1 = cmd.ExecuteNonQuery()
                        If iCount1 > 0 Then
                            objTrans.Commit()
                            Return True
                        End If
                    End If
                    Return False
                Else
                    strSql = "update portalpatients set ptc_email = '" & sEmail.Trim.Replace("'", "''") & "' where pun_slno='" & sUserId.Trim.Replace("'", "''") & "' and ppn_memberslno= '" & memberId.Trim.Replace("'", "''") & "'"

                    cmd.CommandText = strSql
                    iCount = cmd.ExecuteNonQuery()
                    If iCount > 0 Then
                        objTrans.Commit()
                        Return True
                    End If
                    Return False
                End If
            Else
                ' With neither a mobile nor an email supplied, nothing is written and True is
                ' returned. The empty transaction is then discarded when the connection closes.
                Return True
            End If
        Catch ex As Exception
            If objTrans IsNot Nothing Then
                If objTrans IsNot Nothing Then objTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Validates a patient number against a mobile number, and optionally a date of birth, and
    ''' returns a status as text. "3" means the number, mobile and DOB did not match together. "4"
    ''' means the number and mobile did not match, or the number is also stored with a different
    ''' mobile. "0" means the checks passed or were skipped because mrdno or mobNo was blank.
    ''' Nothing is returned on error.
    ''' </summary>
    Public Function CheckMemeberExists(ByVal userId As String, ByVal mobNo As String, ByVal email As String, Optional ByVal dateOfBirth As String = "", Optional ByVal mrdno As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim objTrans As OleDbTransaction = Nothing
        Dim strSql As String
        Dim iCount As Integer = 0
        Dim dtResult As New DataTable()
        Dim dtResult1 As New DataTable()
        Dim dtResult2 As New DataTable()
        Dim dtResult3 As New DataTable()
        Dim dtResult4 As New DataTable()
        Dim objDbase As New ClassDbFunctions
        strSql = ""

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            '======= Check mrdNo and mobilno

            If Trim(mrdno) <> "" And mobNo <> "" Then
                ' The outer test guarantees that mrdno is non-blank, so the WHERE clause is always
                ' present before the AND conditions are appended. A whitespace-only mobNo passes
                ' the outer test but adds no mobile filter.
                strSql = "SELECT P.PT_NO,P.PTD_DOB from patient P"
                If mrdno.Trim.Length <> 0 Then
                    strSql = strSql & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                End If
                If mobNo.Trim.Length <> 0 Then
                    strSql = strSql & " and P.PTC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "'"
                End If
                If dateOfBirth.Trim.Length <> 0 Then
                    ' CDate parses dateOfBirth using the current culture, and text it cannot parse
                    ' throws, which leads to the Catch and a return of Nothing. The parsed date is
                    ' written as dd/MM/yyyy and converted back with TO_DATE in the same pattern.
                    strSql = strSql & " AND P.PTD_DOB = TO_DATE('" & New ClassDbFunctions().GetDateString(CDate(dateOfBirth), "dd/MM/yyyy") & "','dd/MM/yyyy')"
                End If
                cmd.CommandText = strSql
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtResult.Load(dr)
                End Using
                If dtResult.Rows.Count > 0 Then
                    ' The Integer iCount takes the text "0", "3" or "4" by implicit conversion,
                    ' and Return converts it back to text for the String result.
                    iCount = "0"
                ElseIf dtResult.Rows.Count = 0 Then
                    iCount = "3"
                    Return iCount
                End If
            End If
            ' Repeats the number-and-mobile match without the DOB filter. Example: stored mobile
            ' M1 and the caller sends M1 with the correct DOB; the first query finds a row, this
            ' query finds one, and the next query finds none, so the result is "0".
            If Trim(mrdno) <> "" And mobNo <> "" Then
                strSql = "SELECT P.PT_NO from patient P"
                If mrdno.Trim.Length <> 0 Then
                    strSql = strSql & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                End If
                If mobNo.Trim.Length <> 0 Then
                    strSql = strSql & " and P.PTC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "'"
                End If
                cmd.CommandText = strSql
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtResult2.Load(dr)
                End Using
                If dtResult2.Rows.Count > 0 Then
                    iCount = "0"
                ElseIf dtResult2.Rows.Count = 0 Then
                    iCount = "4"
                    Return iCount
                End If

                ' Rejects the patient with "4" when any row with this patient number carries a
                ' mobile other than the one supplied.
                strSql = "SELECT P.PT_NO from patient P"
                If mrdno.Trim.Length <> 0 Then
                    strSql = strSql & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                End If
                If mobNo.Trim.Length <> 0 Then
                    strSql = strSql & " and P.PTC_MOBILE <> '" & mobNo.Trim.Replace("'", "''") & "'"
                End If
                cmd.CommandText = strSql
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtResult3.Load(dr)
                End Using
                If dtResult3.Rows.Count > 0 Then
                    iCount = "4"
                    Return iCount
                ElseIf dtResult3.Rows.Count = 0 Then
                    iCount = "0"
                End If

            End If
            Return iCount
        Catch ex As Exception
            If objTrans IsNot Nothing Then
                objTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on every path, including the early status returns.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
