' Loads EMR requisitions for approval and writes approval flags back. GetEmrRequestList builds one
' Oracle query over patient, EMRREQUISITION, doctor and salutation, and filters it by approval
' state, a date window and an optional code. SaveEmrRequest updates each listed request inside one
' transaction. Each method opens and disposes its own connection. On error, each logs and returns
' Nothing or False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core


Public Class MRD_EmrRequestApprovalDAL

	''' <summary>
	''' With "N" the date window applies to the request date. With "Y" it applies to the approval
	''' date. Any other status applies neither the status filter nor the date filter.
	''' </summary>
	Public Function GetEmrRequestList(ByVal ReqDateFrom As Date, ByVal ReqDateTo As Date, ByVal AprovalStatus As String, Optional ByRef _Mhcode As String = "") As DataTable
		Dim logger As New AppSettings
		Dim objcon As New OleDbConnection
		Dim objcommand As New OleDbCommand
		Dim Dt As New DataTable
		Dim strSql As String = ""
		Try
			objcon.ConnectionString = logger.GetConnectionString
			objcon.Open()
			objcommand.Connection = objcon

			strSql = "  SELECT  EMRREQUISITION.pt_no, "
			strSql = strSql & "                    INITCAP (  "
			' A salutation alias gets a dot when it has none. For example, alias 'Mr' and name
			' 'john smith' become 'Mr.John Smith' after INITCAP.
			strSql = strSql & "            DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)  "
			strSql = strSql & "            || Ptc_ptname)  "
			strSql = strSql & "            ptName,  "
			strSql = strSql & "         DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female',  'O', 'Others', 'T', 'Transgender',  '') ptSex,  "
			' Zero or null parts are left out. Age 34 years, 0 months and 5 days gives "34Y 5D ".
			strSql = strSql & "            DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ')  "
			strSql = strSql & "         || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ')  "
			strSql = strSql & "         || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ')  "
			strSql = strSql & "            AS ptAge , "
			strSql = strSql & "                  Ptc_mobile, "
			strSql = strSql & "                  PTD_dob, "
			strSql = strSql & "                  INITCAP (doctor.doc_name) AS doc_name, "
			strSql = strSql & "                  EMRREQUISITION.do_code, "
			strSql = strSql & "                  ERD_ReqDATE, "
			strSql = strSql & "                  ERN_SLNO, "
			strSql = strSql & "                  ERC_APPROVEDATE, "
			strSql = strSql & "                  ERD_REQFROMDATE, "
			strSql = strSql & "                  ERD_REQTODATE, "
			' 'M' gives Minutes and 'H' gives Hours. Any other type, including null, gives Days.
			' For example, 3 with 'H' gives "3 Hours".
			strSql = strSql & "   ERN_Duration ||' ' || decode(ERN_DurationType,'M','Minutes','H','Hours','Days') Duration,ERC_REQREASON "
			strSql = strSql & "    FROM patient, "
			strSql = strSql & "         EMRREQUISITION, "
			strSql = strSql & "         doctor, "
			strSql = strSql & "       salutation "
			strSql = strSql & "   WHERE  EMRREQUISITION.pt_no = patient.pt_no "
			strSql = strSql & "         AND EMRREQUISITION.do_code = doctor.do_code "
			' The outer join keeps patients without a salutation row. Those names carry no prefix.
			strSql = strSql & "         AND patient.sa_code = salutation.sa_code(+) "
			If AprovalStatus = "N" Then
				strSql = strSql & "         AND ERC_APPROVE = 'N' "
				' The window covers whole days, from midnight on ReqDateFrom through 23:59:59 on
				' ReqDateTo.
				strSql = strSql & "         AND EMRREQUISITION.ERD_REQDATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
			ElseIf AprovalStatus = "Y" Then
				strSql = strSql & "         AND ERC_APPROVE = 'Y' "
				strSql = strSql & "         AND EMRREQUISITION.ERC_APPROVEDATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
			End If
			If Not String.IsNullOrEmpty(_Mhcode) Then
				' Doubling the quotes keeps an apostrophe in the code inside the SQL literal.
				strSql = strSql & "  AND ERC_mhcode = '" & _Mhcode.Replace("'", "''") & "' "
			End If
			strSql = strSql & " ORDER BY ERD_REQDATE "
			' ROWNUM is applied outside the ordered query, so it keeps the first 100 rows by
			' request date.
			strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM < 101"
			objcommand.CommandText = strSql
			Using DReader As OleDbDataReader = objcommand.ExecuteReader
				Dt.Load(DReader)
			End Using
			Return Dt
		Catch ex As Exception
			logger.SaveTextToFile("Method : " & _
			   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
						 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
			  " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & _
			  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' Callers must check for Nothing before they use the table.
			Return Nothing
		Finally
			objcommand.Dispose()
			objcon.Dispose()
		End Try
	End Function

	''' <summary>
	''' All updates share one transaction, so one failed update rolls back every row and returns
	''' False. An empty list commits nothing and returns True.
	''' </summary>
	Public Function SaveEmrRequest(ByVal _EmrReqDtoList As List(Of MRD_EmrRequestApprovalDto), ByVal AprovalStatus As String, ByVal _userode As String, Optional ByVal _mhCode As String = "") As Boolean
		Dim logger As New AppSettings
		Dim objcon As New OleDbConnection
		Dim objcommand As New OleDbCommand
		Dim Otrans As OleDbTransaction = Nothing
		Dim strSql As String = ""
		Try
			objcon.ConnectionString = logger.GetConnectionString
			objcon.Open()
			objcommand.Connection = objcon
			Otrans = objcon.BeginTransaction
			objcommand.Transaction = Otrans
			For Each EmrReq As MRD_EmrRequestApprovalDto In _EmrReqDtoList
				Dim Dtos As MRD_EmrRequestApprovalDto = EmrReq
				If AprovalStatus = "Y" Then
					' Approval stamps the approving user and the database time. A row must match
					' on serial, patient and code.
					strSql = "Update EMRREQUISITION set ERC_APPROVE='Y',ERC_APPROVEUSCODE='" + Replace(_userode, "'", "''") + "', ERC_APPROVEDATE=sysdate  where  ERN_SLNO =" + CStr(Dtos.ErnSlno) + " AND PT_NO ='" + Replace(Dtos.PatientNo, "'", "''") + "' AND ERC_MHCODE = '" + Replace(_mhCode, "'", "''") + "'"
				Else
					' Revoking only touches rows that are currently approved. It leaves the
					' approver and the date in place. An update that matches no row is not an
					' error.
					strSql = "Update EMRREQUISITION set ERC_APPROVE='N'   where ERN_SLNO =" + CStr(Dtos.ErnSlno) + " AND PT_NO ='" + Replace(Dtos.PatientNo, "'", "''") + "' AND ERC_APPROVE='Y' AND  ERC_MHCODE = '" + Replace(_mhCode, "'", "''") + "'"
				End If
				objcommand.CommandText = strSql
				objcommand.ExecuteNonQuery()
				Dtos = Nothing
			Next
			Otrans.Commit()
			objcon.Close()
			Return True
		Catch ex As Exception
			' Otrans is Nothing when the failure came before BeginTransaction, so nothing is
			' rolled back then.
			If Otrans IsNot Nothing Then Otrans.Rollback()
			logger.SaveTextToFile("Method : " & _
			   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
						 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
			  " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & _
			  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			objcommand.Dispose()
			objcon.Dispose()
		End Try
	End Function

End Class
