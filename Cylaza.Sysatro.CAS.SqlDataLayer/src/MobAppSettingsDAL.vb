' Stores, checks and removes per-user app tokens and lists the hospitals a user may work in. Each
' method opens its own connection from AppSettings and closes it before returning. Token rows for
' the app id "PatientApp" are keyed by the numeric portal user code, while every other app id uses
' the text user code, and both insert and remove follow that split. Failures are logged through
' SaveTextToFile, which reads the current web request, and are returned as False or a table rather
' than thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Public Class MobAppSettingsDAL
	Public Function InsertAppToken(ByVal AppID As String, ByVal AppToken As String, ByVal UserCode As String) As Boolean
		Dim logger As New AppSettings
		Dim oconnection As New OleDbConnection
		Dim oCommand As New OleDbCommand
		Dim oTrans As OleDbTransaction
		Dim sSql As String = ""
		Try
			oconnection.ConnectionString = logger.GetConnectionString()
			oconnection.Open()
			oCommand.Connection = oconnection
			' oTrans has no initial value, so if Open throws it is still unassigned and the
			' rollback check in the handler skips it.
			oTrans = oconnection.BeginTransaction
			oCommand.Transaction = oTrans
			sSql = "INSERT INTO apptoken (APC_APPID,APC_TOKEN,PAC_PORTALUSCODE,APD_STARTTIME,APC_USCODE)"
			' Values go in as quoted literals with each single quote doubled, so a value such as
			' O'Neil is stored as written.
			sSql = sSql & " VALUES('" & AppID.Replace("'", "''") & "','" & AppToken.Replace("'", "''") & "',"
			If AppID = "PatientApp" Then
				' Val keeps only the leading number, so a UserCode of "123abc" is stored as '123'
				' and "abc" is stored as '0'.
				sSql = sSql & " '" & Val(UserCode) & "',"
			Else
				' For other apps the portal column gets an empty string, which Oracle stores as
				' null, and the text user code goes into APC_USCODE below.
				sSql = sSql & "'',"
			End If
			' The start time is the database server's clock, not the web server's.
			sSql = sSql & " sysdate,"
			If AppID = "PatientApp" Then
				sSql = sSql & "'')"
			Else
				sSql = sSql & " '" & Replace(UserCode, "'", "''") & "')"
			End If
			oCommand.CommandText = sSql
			oCommand.ExecuteNonQuery()
			oTrans.Commit()
			oconnection.Close()
			Return True
		Catch ex As Exception
			If oTrans IsNot Nothing Then oTrans.Rollback()
			logger.SaveTextToFile("Method : " & _
			   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
						 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
			  " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & _
			  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' Any failure, such as a rejected value, is rolled back, logged and reported only as
			' False.
			Return False
		Finally
			oconnection.Dispose()
			oCommand.Dispose()
		End Try
	End Function
	Public Function VerifyAppToken(ByVal AppID As String, ByVal AppToken As String, ByVal sVerificationMode As String, Optional ByVal UserCode As String = "") As Boolean
		Dim logger As New AppSettings
		Dim oconnection As New OleDbConnection
		Dim oCommand As New OleDbCommand
		Dim sSql As String = ""
		Dim sRtn As String
		Try
			oconnection.ConnectionString = logger.GetConnectionString()
			oconnection.Open()
			oCommand.Connection = oconnection
			' "AppToken" checks the registered app key in mobappsettings, and "UserToken" checks
			' issued tokens in apptoken. Any other mode leaves the command text empty, so the
			' execute fails and the method returns False.
			If sVerificationMode = "AppToken" Then
				' Only the token is trimmed before comparing; the app id is matched as given.
				sSql = sSql & "select nvl(count(msc_apptoken),0) from mobappsettings where msc_apptoken = '" & AppToken.Trim.Replace("'", "''") & "'"
				sSql = sSql & " and MSC_APPID='" & AppID.Replace("'", "''") & "'"
			ElseIf sVerificationMode = "UserToken" Then
				sSql = sSql & "select nvl(count(apc_token),0) from apptoken where apc_token = '" & AppToken.Trim.Replace("'", "''") & "'"
				sSql = sSql & " and APC_APPID='" & AppID.Replace("'", "''") & "'"
				' Without a user code, a token issued to any user of that app is accepted.
				If Not String.IsNullOrEmpty(UserCode) Then
					sSql = sSql & " and APC_USCODE='" & UserCode.Replace("'", "''") & "'"
				End If
			End If
			oCommand.CommandText = sSql
			' The scalar is a row count, so one or more matches give True.
			If oCommand.ExecuteScalar > 0 Then
				' sRtn is a String, so it holds the text "True" or "False" and is converted back
				' to a Boolean on return.
				sRtn = True
			Else
				sRtn = False
			End If
			oconnection.Close()
			Return sRtn
		Catch ex As Exception
			logger.SaveTextToFile("Method : " & _
			   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
						 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
			  " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & _
			  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			oconnection.Dispose()
			oCommand.Dispose()
		End Try
	End Function
	Public Function RemoveUserToken(ByVal AppID As String, ByVal UserToken As String, ByVal UserCode As String) As Boolean
		Dim logger As New AppSettings
		Dim oconnection As New OleDbConnection
		Dim oCommand As New OleDbCommand
		Dim oTrans As OleDbTransaction
		Dim sSql As String = ""
		Try
			oconnection.ConnectionString = logger.GetConnectionString()
			oconnection.Open()
			oCommand.Connection = oconnection
			oTrans = oconnection.BeginTransaction
			oCommand.Transaction = oTrans
			' The trailing "and" joins the user condition added below, so a row is deleted only
			' when the app, token and user all match.
			sSql = "delete from apptoken where APC_APPID='" & AppID.Replace("'", "''") & "' and APC_TOKEN ='" & UserToken.Replace("'", "''") & "' and"
			If AppID = "PatientApp" Then
				' The match is numeric, so a UserCode of "0123" matches a stored portal code of
				' 123.
				sSql = sSql & " PAC_PORTALUSCODE=" & Val(UserCode)
			Else
				sSql = sSql & "  APC_USCODE='" & UserCode.Replace("'", "''") & "'"
			End If
			oCommand.CommandText = sSql
			oCommand.ExecuteNonQuery()
			oTrans.Commit()
			oconnection.Close()
			' True is returned even when no row was deleted, because the affected count is
			' ignored.
			Return True
		Catch ex As Exception
			If oTrans IsNot Nothing Then oTrans.Rollback()
			logger.SaveTextToFile("Method : " & _
			   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
						 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
			  " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & _
			  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			oconnection.Dispose()
			oCommand.Dispose()
		End Try
	End Function
	Public Function GetHospitalList(ByVal sUserCode As String, Optional ByVal sHospitalCode As String = "", Optional ByVal ListCount As Integer = 100) As DataTable
		Dim logger As New AppSettings
		Dim objcon As New OleDbConnection
		Dim objcommand As New OleDbCommand
		Dim Dt As New DataTable
		Dim strSql As String = ""
		Try
			objcon.ConnectionString = logger.GetConnectionString
			objcon.Open()
			objcommand.Connection = objcon
			strSql = "Select * from ("
			' The user's default hospital is flagged 'Y' and numbered first, and the rest follow
			' by description. With default B and others A and C, the order is B, A, C.
			strSql = strSql & " Select a.MH_CODE,a.MHC_DESC,decode(C.USC_DEFAULT_MHCODE,a.MH_CODE,'Y','N') DefaultHospital,row_number() over(order by decode(C.USC_DEFAULT_MHCODE,a.MH_CODE,0,1),MHC_DESC ) Rownumber from multihospital A, userclinics B,users C where "
			strSql = strSql & "a.mh_code=b.mh_code  "
			strSql = strSql & "and b.us_code='" & sUserCode.Replace("'", "''") & "'  "
			strSql = strSql & "and b.us_code=c.us_code "
			If Not String.IsNullOrEmpty(sHospitalCode) Then
				strSql = strSql & "and a.MH_CODE='" & sHospitalCode.Replace("'", "''") & "' "
			End If
			' A hospital with a null status counts as active, and any status other than 'Y' is
			' excluded.
			strSql = strSql & "and nvl(A.MHC_STATUS,'Y')='Y' order by decode(C.USC_DEFAULT_MHCODE,a.MH_CODE,0,1) ,MHC_DESC  "
			' The row numbers are computed after the inner filters, so ListCount limits only the
			' matching active hospitals, and a value of 0 or less returns no rows.
			strSql = strSql & " ) where  Rownumber<=" & ListCount
			objcommand.CommandText = strSql
			Using DReader As OleDbDataReader = objcommand.ExecuteReader
				Dt.Load(DReader)
			End Using
			objcon.Close()
			Return Dt
		Catch ex As Exception
			logger.SaveTextToFile("Method : " & _
				 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
							  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
				" Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & _
				System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' On failure the caller gets the table as it stands rather than Nothing.
			Return Dt
		Finally
			objcon.Dispose()
			objcommand.Dispose()
		End Try
	End Function

End Class
