' Reads and reopens closed visits in an Oracle database over OleDb. GetVisitCloseList finds a
' patient's latest visit day for the session's "HoCode" and loads every doctor visit on that day,
' with patient, doctor and insurance details. GetBillstatus reads one doctor visit's bill status.
' SaveReopenEntry clears the bill flags, marks the visit reopened and writes an APPLOG row, all in
' one transaction. Each method opens and disposes its own connection, logs failures through
' AppSettings.SaveTextToFile, and returns Nothing or False instead of throwing, so
' HttpContext.Current must exist for both the normal and the error paths.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Public Class OPReopenDAL

	''' <summary>
	''' Returns the table for the patient's most recent visit day, or Nothing on any error.
	''' </summary>
	Public Function GetVisitCloseList(ByVal PtNo As String) As DataTable
		Dim AppSettings As New AppSettings
		Dim dt As DataTable
		Dim objcommand As New OleDbCommand
		Dim Conn As New OleDbConnection
		Dim sqlstring As String = ""
		Dim dClosingdate As Date
		dt = New DataTable
		Try
			Conn.ConnectionString = AppSettings.GetConnectionString
			Conn.Open()
			objcommand.Connection = Conn

			' nvl(max(...),sysdate) gives today's date for a patient with no visits, so the scalar
			' is never null; trunc drops the time so the day range below starts at midnight.
			sqlstring = "  Select trunc(nvl(max(VSD_DATE),sysdate)) from VISITKEY where VISITKEY.vsc_mhcode = ?  AND pt_no = ? "
			objcommand.CommandText = sqlstring
			' OleDb binds "?" by position, so AddWithValue order must match the placeholders; a
			' missing session value becomes an empty string through Convert.ToString.
			objcommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
			objcommand.Parameters.AddWithValue("?", If(PtNo, ""))
			dClosingdate = objcommand.ExecuteScalar()
			sqlstring = " select VISITKEY.VSC_SLNO,VISITKEY.VSD_DATE, Initcap(SALUTATION.SAC_ALIAS ||' . '|| PATIENT.PTC_PTNAME) PTC_PTNAME,initcap((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) docname ,VISIT_DOCTORS.DO_CODE, "
			sqlstring += "VSC_BILLSTATUS,CLOSED_US_CODE,CLOSED_DATE,OPC_MACHINE,OPC_OSUSER,OPN_ORASID,OPN_ORASERIAL,OPS_PROCESSDT,VISITKEY.INS_SLNO,VISITKEY.SC_CODE, "
			sqlstring += "VSC_EMPCODE ,patinsurance.in_code,patinsurance.po_code,'N' vopen,vsc_reopened,vsd_reopenededdt,INSURANCEMASTER.INC_DESC ,VSC_SLNOUNIQ ,PATIENT.PTC_PATIENTIMAGENAME PTPHOTO, PATIENT.PTC_PATIENTIMAGEPATH imgpath "
			sqlstring += "from VISIT_DOCTORS,visitkey,patinsurance, patient ,doctor,INSURANCEMASTER,salutation "
			sqlstring += "where VISIT_DOCTORS.VSC_SLNOUNIQ = VISITKEY.VSC_SLNO and PATIENT.SA_CODE = SALUTATION.SA_CODE(+) " &
			  "and VISITKEY.pt_no=patient.pt_no and  INSURANCEMASTER.IN_CODE (+)=PATINSURANCE.IN_CODE  and "
			sqlstring += "doctor.do_code =  VISIT_DOCTORS.do_code  and PATINSURANCE.INS_SLNO(+) = VISITKEY.INS_SLNO and "
			' The date is written into the SQL as invariant-culture text so the dd/MM/yyyy mask
			' parses it on any server culture; the range runs from midnight to 23:59:59 of that
			' one day.
			sqlstring += "VISITKEY.VSD_DATE between to_date('" & dClosingdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
			sqlstring += " and to_date('" & dClosingdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
			sqlstring = sqlstring & " and VISITKEY.vsc_mhcode = ?  AND VISITKEY.pt_no = ? "
			objcommand.CommandText = sqlstring
			' The two parameters from the first query are still attached; without clearing, four
			' values would be bound to two placeholders.
			objcommand.Parameters.Clear()
			objcommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
			objcommand.Parameters.AddWithValue("?", If(PtNo, ""))
			Using objreader = objcommand.ExecuteReader
				dt.Load(objreader)
			End Using
			Return dt
		Catch ex As Exception
			AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			objcommand.Dispose()
			Conn.Dispose()
		End Try
	End Function

	''' <summary>
	''' Returns the doctor visit's bill status with the database's current time, an empty table when
	''' no row matches, or Nothing on error.
	''' </summary>
	Public Function GetBillstatus(ByVal docode As String, ByVal vscslno As String) As DataTable
		Dim AppSettings As New AppSettings
		Dim dt As DataTable
		Dim objcommand As New OleDbCommand
		Dim Conn As New OleDbConnection
		Dim sqlstring As String = ""
		dt = New DataTable
		Try
			Conn.ConnectionString = AppSettings.GetConnectionString
			Conn.Open()
			objcommand.Connection = Conn
			sqlstring = " select VSC_BILLSTATUS , sysdate from VISIT_DOCTORS where VISIT_DOCTORS.do_code =? and VISIT_DOCTORS.VSC_SLNOUNIQ =?  "
			objcommand.CommandText = sqlstring
			objcommand.Parameters.AddWithValue("?", If(docode, ""))
			objcommand.Parameters.AddWithValue("?", If(vscslno, ""))

			Using objreader = objcommand.ExecuteReader
				dt.Load(objreader)
			End Using
			Return dt
		Catch ex As Exception
			AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			objcommand.Dispose()
			Conn.Dispose()
		End Try
	End Function

	''' <summary>
	''' reopendate must be text in the 'dd/MM/yyyy hh12:mi:ss AM' form used by to_date below; the
	''' method returns True whenever the transaction commits, whether or not the reopen steps ran.
	''' </summary>
	Public Function SaveReopenEntry(ByVal docode As String, ByVal vscslno As String, ByVal reopendate As String, ByVal OPVisitReopenDto As VisitDto) As Boolean
		Dim txn As OleDbTransaction = Nothing
		Dim AppSettings As New AppSettings
		Dim objcommand As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim Count As Integer = 0

		Dim upquery As String = ""
		Dim vsdslno As String = ""
		Try
			conn.ConnectionString = AppSettings.GetConnectionString
			conn.Open()

			objcommand.Connection = conn
			txn = conn.BeginTransaction
			objcommand.Transaction = txn

			' ExecuteScalar takes the first column of the first row; that serial number is what
			' the VISITDETL update below is keyed on.
			upquery = "Select Vsc_Slno From Visitdetl Where Do_Code = ? And Vsc_Slno In (Select Vsc_Slno From Visitmast Where Vsc_Slnouniq = ?)"
			objcommand.CommandText = upquery
			objcommand.Parameters.AddWithValue("?", If(docode, ""))
			objcommand.Parameters.AddWithValue("?", If(vscslno, ""))
			vsdslno = objcommand.ExecuteScalar
			upquery = " update visitkey set VSD_BILLGENERATED ='N' where VISITKEY.VSC_SLNO =?  "
			objcommand.CommandText = upquery
			objcommand.Parameters.Clear()
			objcommand.Parameters.AddWithValue("?", If(vscslno, ""))
			Count = objcommand.ExecuteNonQuery


			' Reopen steps and the log row run only when exactly one visitkey row changed;
			' otherwise only the bill-generated reset is committed.
			If (Count = 1) Then
				upquery = " UPDATE ""VISIT_DOCTORS"" SET ""VSC_BILLSTATUS"" = 'N', ""OPC_MACHINE"" = NULL, ""OPC_OSUSER"" = NULL, "
				' Quoted identifiers are case-sensitive in Oracle, so they are written in
				' uppercase to match the stored names.
				upquery += " ""VSC_REOPENED"" = 'Y', ""VSD_REOPENEDEDDT"" = to_date(?,'dd/MM/yyyy hh12:mi:ss AM') WHERE """ & _
							"DO_CODE"" = ? AND ""VSC_SLNOUNIQ"" = ?  "
				objcommand.CommandText = upquery
				objcommand.Parameters.Clear()
				' Bound in placeholder order: reopen date, doctor code, then visit serial.
				objcommand.Parameters.AddWithValue("?", If(reopendate, ""))
				objcommand.Parameters.AddWithValue("?", If(docode, ""))
				objcommand.Parameters.AddWithValue("?", If(vscslno, ""))
				objcommand.ExecuteNonQuery()

				upquery = "UPDATE VISITDETL SET vsc_reopenstatus= 'R' WHERE DO_CODE = ? AND VSC_SLNO = ? "
				objcommand.CommandText = upquery
				objcommand.Parameters.Clear()
				objcommand.Parameters.AddWithValue("?", If(docode, ""))
				objcommand.Parameters.AddWithValue("?", If(vsdslno, ""))
				objcommand.ExecuteNonQuery()


				' The client address is stored as APC_MACHINE in the log row.
				Dim ClientIp As String = AppSettings.GetClientIPAddress()
				'ClientIP
				upquery = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM,APC_ACTION) VALUES ( 'OP', ?,'Visit Reopen ',sysdate,'Visit Reopened'  , to_date(?,'dd/MM/yyyy hh12:mi:ss AM'), " &
					"?,?,?,?,'Visit Closed','Visit Reopen','R') "
				objcommand.CommandText = upquery
				objcommand.Parameters.Clear()
				' The patient number is bound twice, as APC_DOCNO and as PT_NO.
				objcommand.Parameters.AddWithValue("?", If(OPVisitReopenDto.pt_No, ""))
				objcommand.Parameters.AddWithValue("?", If(reopendate, ""))
				objcommand.Parameters.AddWithValue("?", If(OPVisitReopenDto.pt_No, ""))
				objcommand.Parameters.AddWithValue("?", If(OPVisitReopenDto.mh_Code, ""))
				objcommand.Parameters.AddWithValue("?", If(OPVisitReopenDto.us_Code, ""))
				objcommand.Parameters.AddWithValue("?", If(ClientIp, ""))
				objcommand.ExecuteNonQuery()
			End If
			' Commit happens before Close; the Finally block then disposes the already-closed
			' connection.
			txn.Commit()
			conn.Close()
			Return True
		Catch ex As Exception
			' txn is still Nothing when the failure happens before BeginTransaction, in which case
			' there is nothing to roll back.
			If txn IsNot Nothing Then
				If txn IsNot Nothing Then txn.Rollback()
			End If
			AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			objcommand.Dispose()
			conn.Dispose()
		End Try
	End Function
End Class
