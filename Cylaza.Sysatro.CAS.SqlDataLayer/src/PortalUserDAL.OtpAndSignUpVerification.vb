Imports System
Imports System.Data
Imports System.EventArgs
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Web

Partial Public Class PortalUserDAL

    Public Function patientdetails(ByVal userName As String, password As String, ByVal patientid As String) As DataTable

        Dim _AppSettingDAL As New AppSettings()
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()
        Dim oReader As System.Data.OleDb.OleDbDataReader
        Dim dt As DataTable = New DataTable()
        Dim SqlStr As String = ""

        Try
            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            SqlStr = "SELECT 'False' otpmandatory, "
            SqlStr &= " ''usertoken, "
            SqlStr &= " pu.pun_slno,pu.pun_active, "
            SqlStr &= " ps.PTC_NAME ptc_ptname, "
            SqlStr &= " pu.puc_name, "
            If patientid.ToString.Length > 0 Then
                SqlStr &= " NVL(ps.sa_code,p.sa_code) sa_code, "
            Else
                SqlStr &= " ps.sa_code sa_code, "
            End If

            SqlStr &= " s.sac_desc, "
            SqlStr &= " s.sac_alias, "
            SqlStr &= " ps.pt_no , "
            SqlStr &= " ps.ptc_sex, "
            SqlStr &= " ps.ptc_email, "
            SqlStr &= " ps.ptc_mobile, "
            If patientid.ToString.Length > 0 Then
                SqlStr &= " to_char(p.ptd_dob,'YYYY-MM-DD') ptd_dob, "
            Else
                SqlStr &= " to_char(ps.ptd_dob,'YYYY-MM-DD') ptd_dob, "
            End If


            SqlStr &= " ps.PTC_ADD1 ptc_loadd1, "
            SqlStr &= " ps.PTC_LOADD2 ptc_loadd2, "
            SqlStr &= " ps.PTC_LOADD3 ptc_loadd3, "
            SqlStr &= " ps.PTC_LOADD4 ptc_loadd4, "
            SqlStr &= " ps.ptc_lopin, "
            SqlStr &= " PPC_IMAGEPATH ptphoto"

            If patientid.ToString.Length > 0 Then
                SqlStr &= " FROM patient p, "
                SqlStr &= " portaluser pu,portalpatients ps, "
                SqlStr &= " salutation s "
                SqlStr &= " WHERE p.PT_NO=pu.puc_ptno and pu.puc_ptno = ps.pt_no "
                SqlStr &= " AND p.sa_code=s.sa_code and pu.pun_slno=ps.pun_slno"
                SqlStr &= " AND P.PT_NO = '" & patientid.Trim.Replace("'", "''") & "' and Pu.PUC_NAME = '" & userName.Trim.ToUpper.Trim.Replace("'", "''") & "'"
            Else
                SqlStr &= " FROM  "
                SqlStr &= " portaluser pu,portalpatients ps, "
                SqlStr &= " salutation s "
                SqlStr &= " WHERE pu.pun_slno = ps.pun_slno "
                SqlStr &= " AND ps.sa_code=s.sa_code(+)"
                SqlStr &= " AND Pu.PUC_NAME = '" & userName.Trim.ToUpper.Trim.Replace("'", "''") & "'"
            End If

            oCmd.CommandText = SqlStr

            oReader = oCmd.ExecuteReader
            Using oReader
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt


        Catch ex As Exception
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

    Public Function GeneratingToken() As DataTable

        Dim _AppSettingDAL As New AppSettings()
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim SqlStr As String = ""
        Try
            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            SqlStr += "SELECT 'API' "
            SqlStr += "  ||TO_CHAR(sysdate,'yyyymmddhh24miss') "
            SqlStr += "  || '" & GetSecureSixDigits() & "' Tok "
            SqlStr += "FROM dual"

            oCmd.CommandText = SqlStr
            Using oReader = oCmd.ExecuteReader
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt


        Catch ex As Exception
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

    Private Function GetSecureSixDigits() As String
        Dim bytes(3) As Byte
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return (100000UI + BitConverter.ToUInt32(bytes, 0) Mod 900000UI).ToString()
    End Function

    Public Function GeneratingOtp() As DataTable

        Dim _AppSettingDAL As New AppSettings()
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim SqlStr As String = ""
        Try
            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            SqlStr += "SELECT  "
            SqlStr += "ROUND(dbms_random.value(100000,999999),0) Otp "
            SqlStr += "FROM dual"

            oCmd.CommandText = SqlStr
            Using oReader = oCmd.ExecuteReader
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt


        Catch ex As Exception
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

    Public Function SetOtpValue(sOTp As String, sSlno As String, sMemeberId As String) As DataTable

        Dim _AppSettingDAL As New AppSettings()
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()
        Dim oReader As System.Data.OleDb.OleDbDataReader
        Dim dt As DataTable = New DataTable()
        Dim dCount As New DataTable
        Dim SqlStr As String = ""
        Dim strValue As String = ""
        Dim sTrans As System.Data.OleDb.OleDbTransaction
        Dim oClassDbFunctions As New ClassDbFunctions

        Try
            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            sTrans = oCon.BeginTransaction()
            oCmd.Transaction = sTrans
            strValue = sMemeberId.Trim.Length
            If strValue = "0" Then
                SqlStr = "update portalpatients  set ppc_otp='" & sOTp.Replace("'", "''") & "',ppd_otpgentime=sysdate where pun_slno='" & sSlno.Trim.Replace("'", "''") & "'"
            Else
                SqlStr = "update portalpatients  set ppc_otp='" & sOTp.Replace("'", "''") & "',ppd_otpgentime=sysdate where pun_slno='" & sSlno.Trim.Replace("'", "''") & "' and ppn_memberslno='" & sMemeberId.Trim.Replace("'", "''") & "'"
            End If

            oCmd.CommandText = SqlStr
            oCmd.ExecuteNonQuery()
            sTrans.Commit()
            sTrans = Nothing

            If strValue = "0" Then
                SqlStr = "select ppc_otp,ppd_otpgentime from portalpatients where pun_slno='" & sSlno.Replace("'", "''") & "'"
            Else
                SqlStr = "select ppc_otp,ppd_otpgentime from portalpatients where pun_slno='" & sSlno.Replace("'", "''") & "' and  ppn_memberslno='" & sMemeberId.Trim.Replace("'", "''") & "'"
            End If

            oCmd.CommandText = SqlStr
            oReader = oCmd.ExecuteReader
            Using oReader
                dCount.Load(oReader)
                oReader.Close()
            End Using
            If dCount.Rows.Count > 0 Then
                Return dCount
            Else
                Return Nothing
            End If

        Catch ex As Exception
            If sTrans IsNot Nothing Then
                If sTrans IsNot Nothing Then sTrans.Rollback()
            End If
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

    Public Function GetOtpMandatory(ByVal hoscode As String) As DataTable

        Dim _AppSettingDAL As New AppSettings()
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim SqlStr As String = ""
        Try
            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            SqlStr += "SELECT PSC_OTPGENERATIONREQ op FROM portalsettings where mh_code= '" & hoscode.Trim.Replace("'", "''") & "'"

            oCmd.CommandText = SqlStr
            Using oReader = oCmd.ExecuteReader
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt


        Catch ex As Exception
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

    Public Function Selecthospital() As DataTable

        Dim _AppSettingDAL As New AppSettings()
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim SqlStr As String = ""
        Try
            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            SqlStr += " select ho_code from hospital"


            oCmd.CommandText = SqlStr
            Using oReader = oCmd.ExecuteReader
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt


        Catch ex As Exception
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function

    Public Function UserSignUpVerification(ByVal mobNo As String, ByVal email As String, ByVal name As String, dateOfBirth As String, gender As String, ByVal userName As String, ByVal password As String, ByVal address1 As String, ByVal address2 As String, ByVal address3 As String, ByVal address4 As String, ByVal pinCode As String, ByVal saCode As String, Optional ByVal mrdno As String = "") As String

        Dim _AppSettingDAL As New AppSettings()

        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand()

        Dim dt7 As New DataTable
        Dim dt1 As New DataTable
        Dim dt8 As New DataTable
        Dim dt6 As New DataTable
        Dim dt2 As New DataTable
        Dim dt88 As New DataTable
        Dim dt5 As New DataTable
        Dim sTrans As System.Data.OleDb.OleDbTransaction
        Dim dt9 As New DataTable
        Dim dt11 As New DataTable
        Dim dt3 As New DataTable
        Dim dt10 As New DataTable
        Dim SqlStr As String = ""
        Dim oClassDbFunctions As New ClassDbFunctions

        Dim strval As String = ""
        Dim strval1 As String = ""
        Dim result As String = ""
        If mrdno = "null" Then mrdno = ""
        Try


            oCon.ConnectionString = _AppSettingDAL.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            If mobNo <> "" Then
                SqlStr = "SELECT PU.PUC_MOBILE from portaluser PU"
                If mobNo.Trim.Length <> 0 Then
                    SqlStr += " where PU.PUC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "' and pun_active='1'"
                End If
                oCmd.CommandText = SqlStr
                Using oReader = oCmd.ExecuteReader
                    dt5.Load(oReader)
                End Using
                If dt5.Rows.Count > 0 Then
                    result = "Mob"
                    Return result
                End If
                SqlStr = "SELECT PU.PUC_MOBILE from portaluser PU"
                If mobNo.Trim.Length <> 0 Then
                    SqlStr += " where PU.PUC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "' and pun_active='0'"
                End If
                oCmd.CommandText = SqlStr
                Using oReader = oCmd.ExecuteReader
                    dt6.Load(oReader)
                End Using
                If dt6.Rows.Count > 0 Then


                    If userName <> "" Then
                        SqlStr = "SELECT puc_name from portaluser where  puc_name='" & userName.Trim.ToUpper.Replace("'", "''") & "' "
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt1.Load(oReader)
                        End Using
                        If dt1.Rows.Count > 0 Then
                            result = "NotExisting"
                        End If
                    End If

                    If email <> "" Then
                        SqlStr = "SELECT puc_email from portaluser where  puc_email='" & email.Trim.Replace("'", "''") & "' and pun_active='1'"
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt1.Load(oReader)
                        End Using
                        If dt1.Rows.Count > 0 Then
                            result = "NotExisting"
                        End If
                    End If

                    If mrdno <> "" Then

                        SqlStr = "SELECT P.PT_NO from patient P"
                        If mrdno.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                        End If
                        If mobNo.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " and P.PTC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "'"
                        End If
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt8.Load(oReader)
                        End Using
                        If dt8.Rows.Count > 0 Then
                            result = "NotExisting"
                        ElseIf dt8.Rows.Count = 0 Then


                            result = "NoMobAndMrd"
                            Return result
                        End If

                        SqlStr = "SELECT P.PT_NO from patient P"
                        If mrdno.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                        End If
                        If mobNo.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " and P.PTC_MOBILE <> '" & mobNo.Trim.Replace("'", "''") & "'"
                        End If
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt2.Load(oReader)
                        End Using
                        If dt2.Rows.Count > 0 Then
                            result = "NoMobAndMrd"
                            Return result
                        End If
                        If dt2.Rows.Count = 0 Then
                            result = "NotExisting"
                        End If

                        SqlStr = "SELECT P.PT_NO,P.PTD_DOB from patient P"
                        If mrdno.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                        End If
                        If dateOfBirth.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " AND P.PTD_DOB = TO_DATE('" & New ClassDbFunctions().GetDateString(CDate(dateOfBirth), "dd/MM/yyyy") & "','dd/MM/yyyy')"
                        End If
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt7.Load(oReader)
                        End Using
                        If dt7.Rows.Count > 0 Then
                            result = "NotExisting"
                            Return result
                        ElseIf dt7.Rows.Count = 0 Then
                            result = "NoMrdAndDob"
                            Return result
                        End If

                    ElseIf mrdno = "" Then
                        result = "NotExisting"
                        Return result
                    End If

                ElseIf dt6.Rows.Count = 0 Then

                    If userName <> "" Then
                        SqlStr = "SELECT puc_name from portaluser where  puc_name='" & userName.Trim.ToUpper.Replace("'", "''") & "' "
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt1.Load(oReader)
                        End Using
                        If dt1.Rows.Count > 0 Then
                            result = "User"
                            Return result
                        End If
                    End If


                    If email <> "" Then
                        SqlStr = "SELECT puc_email from portaluser where  puc_email='" & email.Trim.Replace("'", "''") & "' and pun_active='1'"
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt1.Load(oReader)
                        End Using
                        If dt1.Rows.Count > 0 Then
                            result = "email"
                            Return result
                        End If
                    End If

                    If mrdno <> "" Then

                        SqlStr = "SELECT P.PT_NO from patient P"
                        If mrdno.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                        End If
                        If mobNo.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " and P.PTC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "'"
                        End If
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt8.Load(oReader)
                        End Using
                        If dt8.Rows.Count > 0 Then
                            result = "NotExisting"
                        ElseIf dt8.Rows.Count = 0 Then


                            result = "NoMobAndMrd"
                            Return result
                        End If

                        SqlStr = "SELECT P.PT_NO from patient P"
                        If mrdno.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                        End If
                        If mobNo.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " and P.PTC_MOBILE <> '" & mobNo.Trim.Replace("'", "''") & "'"
                        End If
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt2.Load(oReader)
                        End Using
                        If dt2.Rows.Count > 0 Then
                            result = "NoMobAndMrd"
                            Return result
                        End If
                        If dt2.Rows.Count = 0 Then
                            result = "NotExisting"
                        End If

                        SqlStr = "SELECT P.PT_NO,P.PTD_DOB from patient P"
                        If mrdno.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " where P.PT_NO = '" & mrdno.Trim.Replace("'", "''") & "'"
                        End If
                        If dateOfBirth.Trim.Length <> 0 Then
                            SqlStr = SqlStr & " AND P.PTD_DOB = TO_DATE('" & New ClassDbFunctions().GetDateString(CDate(dateOfBirth), "dd/MM/yyyy") & "','dd/MM/yyyy')"
                        End If
                        oCmd.CommandText = SqlStr
                        Using oReader = oCmd.ExecuteReader
                            dt7.Load(oReader)
                        End Using
                        If dt7.Rows.Count > 0 Then
                            result = "NotExisting"
                            Return result
                        ElseIf dt7.Rows.Count = 0 Then
                            result = "NoMrdAndDob"
                            Return result
                        End If

                    ElseIf mrdno = "" Then
                        result = "NotExisting"
                        Return result
                    End If

                End If
                result = "NotExisting"
            End If

            Return result

        Catch ex As Exception
            If sTrans IsNot Nothing Then
                sTrans.Rollback()
            End If
            _AppSettingDAL.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function


End Class
