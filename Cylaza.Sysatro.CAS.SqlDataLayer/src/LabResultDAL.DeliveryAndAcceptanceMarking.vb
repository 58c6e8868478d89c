' Lists lab test rows from TESTRESULT and flags them as they pass between lab outlets, and also
' records corrective and preventive actions on LABRETESTSTATUS. GetLabDeliveryDetails lists rows
' that are neither delivered nor accepted. SaveTestDeliveryMarking sets TSC_SMPDELIVERED to 'Y',
' which takes a row out of that pending list and lets it meet the delivered filters of
' GetLabDeliverdTestDetails and GetLabDeliverdTestMarkingDetails. SaveTestAcceptenceMarking then
' writes a received status and user. Each method opens and disposes its own OleDb connection. Each
' writer runs all of its statements in one transaction and returns False after rolling back and
' logging.
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

	''' <summary>
	''' Updates the action texts on matching LABRETESTSTATUS rows and writes an APPLOG audit row. It
	''' returns True only if both statements and the commit succeed.
	''' </summary>
	Public Function UpdateCorrectivePreventiveActions(ByVal _item As Cylaza.Sysatro.CAS.Core.CorrectivePreventiveActionDto) As Boolean
		Dim ObjAppSetting As New AppSettings
		Dim ObjConnection As New OleDbConnection
		Dim ObjCommand As New OleDbCommand
		Dim sTrans As OleDbTransaction = Nothing
		Dim ObjDbFun As New ClassDbFunctions

		Dim strQry As String = ""


		Try
			ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString
			ObjConnection.Open()
			ObjCommand.Connection = ObjConnection

			' Both the update and the audit insert run in this transaction. A failure in the
			' insert therefore also undoes the update.
			sTrans = ObjConnection.BeginTransaction
			ObjCommand.Transaction = sTrans
			' OleDb binds "?" placeholders by position, not by name. The eight AddWithValue calls
			' below must follow this placeholder order, and that includes the second BMC_CNT
			' placeholder at the end.
			strQry = "update LABRETESTSTATUS SET RTC_CORRECTIVEACTION=?, "
			strQry += "RTC_PREVENTIVEACTION=? where "
			strQry += "BMC_SLNO=? "
			strQry += "AND BMC_CNT=? "
			strQry += "AND PD_CODE=? "
			strQry += "AND TSC_PDCODESUB=? "
			strQry += "AND RTN_CANCOUNT=? "
			strQry += "AND BMC_CNT=? "

			' Appending "" turns a Nothing property into an empty string before it is bound.
			ObjCommand.Parameters.AddWithValue("?", _item.CorrectiveAction & "")
			ObjCommand.Parameters.AddWithValue("?", _item.PreventiveAction & "")
			ObjCommand.Parameters.AddWithValue("?", _item.BMC_SLNO & "")
			ObjCommand.Parameters.AddWithValue("?", _item.BMC_CNT & "")
			ObjCommand.Parameters.AddWithValue("?", _item.PD_CODE & "")
			ObjCommand.Parameters.AddWithValue("?", _item.TSC_PDCODESUB & "")
			ObjCommand.Parameters.AddWithValue("?", _item.CancelCnt & "")
			ObjCommand.Parameters.AddWithValue("?", _item.BMC_CNT & "")

			ObjCommand.CommandText = strQry
			' The affected row count is not checked. If no row matches, the audit row is still
			' inserted and the method returns True.
			ObjCommand.ExecuteNonQuery()
			' The same command object is reused for the insert. Without clearing, the eight old
			' values would sit ahead of the new ones and shift every positional binding.
			ObjCommand.Parameters.Clear()

			' The module 'LR', the type text and the action 'U' are literals, and APD_DATE takes
			' the database SYSDATE. The remaining seven values come from placeholders in the order
			' bound below.
			strQry = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
			strQry += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE  "
			strQry += ", apc_mhcode,Apc_Reason,APC_MODULEFROM,APC_MACHINE )" & _
					  "           VALUES ( 'LR' , SYSDATE ,  "
			strQry += "? ,to_date( ?,'dd/mm/yyyy hh:mi:ss AM'), " & _
					 "'Action On Retesting' , 'Updated Slot RTC_CORRECTIVEACTION/RTC_PREVENTIVEACTION ' , 'U' , " & _
					 "? ,  "

			strQry += "? , ? , ?,'Corrective Action/Preventive Action' ,'ActionOnRetesting',? )  "

			ObjCommand.Parameters.AddWithValue("?", _item.BMC_SLNO & "")
			' CLOSEDDATE must be text in the 12-hour 'dd/mm/yyyy hh:mi:ss AM' form. Otherwise
			' TO_DATE raises an error, and the catch block rolls back the already executed update
			' as well.
			ObjCommand.Parameters.AddWithValue("?", _item.CLOSEDDATE & "")
			' APC_AFTER holds both texts joined by a colon. For example, "Recalibrated" and
			' "Weekly check" are stored as "Recalibrated:Weekly check".
			ObjCommand.Parameters.AddWithValue("?", _item.CorrectiveAction & ":" & _item.PreventiveAction)
			ObjCommand.Parameters.AddWithValue("?", _item.PAT_id & "")
			ObjCommand.Parameters.AddWithValue("?", _item.CLOSEDUSCODE & "")
			ObjCommand.Parameters.AddWithValue("?", _item.MHCODE & "")
			ObjCommand.Parameters.AddWithValue("?", _item.IP & "")

			ObjCommand.CommandText = strQry
			ObjCommand.ExecuteNonQuery()
			sTrans.Commit()
			ObjConnection.Close()
			Return True

		Catch ex As Exception
			' sTrans is still Nothing when the connection fails to open, so there is nothing to
			' roll back in that case.
			If sTrans IsNot Nothing Then sTrans.Rollback()
			ObjAppSetting.SaveTextToFile("Method : " & _
									  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
									  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
									  " , Exception: " & ex.Message & _
									  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

			Return False
		Finally
			ObjCommand.Dispose()
			ObjConnection.Dispose()
		End Try
	End Function


	''' <summary>
	''' Returns pending samples that belong to other lab outlets within a booking-date range. Each
	''' row gets a sequence number, and rows are newest first.
	''' </summary>
	Public Function GetLabDeliveryDetails(ByVal FDate As DateTime, ByVal ToDate As DateTime, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable

		Dim ObjAppSetting As New AppSettings
		Dim ObjCommand As New OleDbCommand
		Dim ObjConnection As New OleDbConnection

		Dim StrSql As String = ""
		Dim DtReqStatus As New DataTable
		Dim ClinicalUser As String = ObjAppSetting.GetClinicalUser
		Try
			ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString
			ObjConnection.Open()
			ObjCommand.Connection = ObjConnection

			' ROWNUM is assigned in the outer query over the sorted rows, so these numbers follow the
			' BMD_DATE descending order of the result.
			StrSql = " SELECT ROWNUM, X.* FROM (SELECT "
			StrSql += "       BILLMAST.BM_NO, "
			StrSql += "       TESTRESULT.PT_NO, "
			StrSql += "       TRIM (initcap(SALUTATION.SAC_ALIAS ||' . '|| BILLMAST.PTC_NAME)) PTC_NAME, "
			StrSql += "       TESTRESULT.SMC_SLNO, "
			StrSql += "       prodescription.PDC_DESC, "
			StrSql += "       INITCAP (outlet.OUC_DESC) TestOut,LABOUTLET,billmast.BMD_DATE ,testresult.bmc_slno,TESTRESULT.TSC_PDCODESUB,"
			StrSql += "(SELECT MULTIHOSPITAL.MH_CODE FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.LABOUTLET=TESTRESULT.LABOUTLET) LAB_MHCODE "
			StrSql += "  FROM BILLMAST, "
			StrSql += "       TESTRESULT, "
			StrSql += "       prodescription, "
			StrSql += "       outlet, "
			StrSql += "       SALUTATION "
			StrSql += " WHERE BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
			StrSql += "       AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
			StrSql += "       AND BILLMAST.SA_CODE = SALUTATION.SA_CODE "
			StrSql += "       AND TESTRESULT.LABOUTLET = OUTLET.OU_CODE "
			' With one bound value, "not in(?)" works as "not equal to" the session LbCode. This
			' excludes the current user's own outlet.
			StrSql += "      and TESTRESULT.LABOUTLET  not in(?) "
			ObjCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("LbCode") & "")
			' A blank or all-space SelLbCode skips the outlet filter. Because it is added only
			' when used, its parameter sits between the LbCode and HoCode bindings exactly where
			' its placeholder appears.
			If SelLbCode.Trim.Length > 0 Then
				StrSql += "      and TESTRESULT.LABOUTLET  =? "
				ObjCommand.Parameters.AddWithValue("?", SelLbCode.Trim)
			End If

			' The dates are inlined as text rather than bound, so they don't take a positional
			' slot. FDate becomes 00:00:00 and ToDate becomes 23:59:59, which makes both whole
			' days inclusive; equal dates cover that single day.
			StrSql += "       AND (BILLMAST.BMD_DATE) >= TO_DATE (" _
					  & "'" & _
					 New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "

			StrSql += "       AND (BILLMAST.BMD_DATE) <= TO_DATE (" _
					  & "'" & _
					 New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"

			' A null delivered or accepted flag counts as 'N', so rows never marked either way are
			' treated as pending.
			StrSql += "       and nvl(testresult.TSC_SMPDELIVERED,'N')='N' and nvl(testresult.TSC_SMPACCEPTED,'N')='N' "
			' HoCode is bound last because its placeholder comes after every optional or inlined
			' clause.
			StrSql += "       and TESTRESULT.TSC_MHCODE=?"
			ObjCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")

			StrSql += "      AND TESTRESULT.SMC_SLNO is not null "
			StrSql += "    order by BMD_DATE desc) X"
			ObjCommand.CommandText = StrSql

			Using aReader As OleDbDataReader = ObjCommand.ExecuteReader
				DtReqStatus.Load(aReader)
			End Using


			ObjConnection.Close()
			Return DtReqStatus
		Catch ex As Exception
			ObjAppSetting.SaveTextToFile("Method : " & _
										System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
										& " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
										" , Exception: " & ex.Message & _
										" Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' Callers can tell a failure (Nothing) from a query that matched no rows (an empty
			' DataTable).
			Return Nothing
		Finally
			ObjCommand.Dispose()
			ObjConnection.Dispose()
		End Try
	End Function

	''' <summary>
	''' Returns delivered samples with their acceptance flag, delivery time and delivering user. It
	''' is limited to rows whose source outlet is the session's lab outlet.
	''' </summary>
	Public Function GetLabDeliverdTestDetails(ByVal FDate As DateTime, ByVal ToDate As DateTime, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable

		Dim ObjAppSetting As New AppSettings
		Dim ObjCommand As New OleDbCommand
		Dim ObjConnection As New OleDbConnection

		Dim StrSql As String = ""
		Dim DtReqStatus As New DataTable
		Dim ClinicalUser As String = ObjAppSetting.GetClinicalUser
		Try
			ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString
			ObjConnection.Open()
			ObjCommand.Connection = ObjConnection
			StrSql = "   SELECT ROWNUM, X.* FROM (SELECT "
			StrSql += "         BILLMAST.BM_NO, "
			StrSql += "         TESTRESULT.PT_NO, "
			StrSql += "       TRIM (initcap(SALUTATION.SAC_ALIAS ||' . '|| BILLMAST.PTC_NAME)) PTC_NAME, "
			StrSql += "         TESTRESULT.SMC_SLNO, "
			StrSql += "         prodescription.PDC_DESC, "
			StrSql += "         INITCAP (outlet.OUC_DESC) TestOut, "
			StrSql += "         LABOUTLET, "
			StrSql += "         billmast.BMD_DATE, "
			StrSql += "         TESTRESULT.BMC_SLNO, "
			' A missing acceptance flag is reported as 'N'. The delivery time is returned as
			' 12-hour text, not as a date value.
			StrSql += "         NVL (testresult.TSC_SMPACCEPTED, 'N') TSC_SMPACCEPTED, "
			StrSql += "         TO_CHAR (testresult.TSD_SMPDELIVEREDDT, 'dd/MM/yyyy hh:mi:ss AM') "
			StrSql += "            TSD_SMPDELIVEREDDT, "
			' This scalar subquery yields null for USC_NAME when no user row matches
			' TSC_DELIVEREDUSCODE.
			StrSql += "         (SELECT USERS.USC_NAME "
			StrSql += "            FROM users "
			StrSql += "           WHERE USERS.US_CODE = testresult.TSC_DELIVEREDUSCODE) "
			StrSql += "       USC_NAME, "
			StrSql += "       TESTRESULT.PD_CODE, "
			StrSql += "       TESTRESULT.TSC_PDCODESUB, "
			StrSql += "       TESTRESULT.BMC_CNT, "
			StrSql += "       SAMPLECOLLECTION.SMC_DATE,testresult.TSC_REJREASON "
			StrSql += "  FROM BILLMAST, "
			StrSql += "       TESTRESULT, "
			StrSql += "       prodescription, "
			StrSql += "       outlet, "
			StrSql += "       samplecollection, "
			StrSql += "       SALUTATION "
			StrSql += " WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
			StrSql += "       AND BILLMAST.SA_CODE = SALUTATION.SA_CODE "

			' The sample collection join must match on all five key columns. Test rows without a
			' matching sample record are left out of the result.
			StrSql += "    AND SAMPLECOLLECTION.SMC_SLNO = TESTRESULT.SMC_SLNO "
			StrSql += "         and SAMPLECOLLECTION.BMC_SLNO=TESTRESULT.BMC_SLNO "
			StrSql += "         and SAMPLECOLLECTION.BMC_CNT=TESTRESULT.BMC_CNT "
			StrSql += "      and SAMPLECOLLECTION.SMC_TSCPDCODE=TESTRESULT.TSC_PDCODESUB "
			StrSql += "      and SAMPLECOLLECTION.PD_CODE=TESTRESULT.PD_CODE "

			StrSql += "       AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
			StrSql += "       AND TESTRESULT.LABOUTLET = OUTLET.OU_CODE "
			StrSql += "         AND NVL (TESTRESULT.TSC_SMPDELIVERED, 'N') = 'Y' "

			' LbCode is bound twice, here and for TSC_FRLABOUTLET. With SelLbCode given, the
			' binding order is LbCode, SelLbCode, LbCode.
			StrSql += "      and TESTRESULT.LABOUTLET  not in(?) "
			ObjCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("LbCode") & "")
			If SelLbCode.Trim.Length > 0 Then
				StrSql += "      and TESTRESULT.LABOUTLET  =? "
				ObjCommand.Parameters.AddWithValue("?", SelLbCode.Trim)
			End If

			' trunc drops the time of day, so these date-only bounds include both end days in the
			' same way as the explicit 00:00:00 and 23:59:59 bounds in the other readers.
			StrSql += "       AND trunc(BILLMAST.BMD_DATE) >= TO_DATE (" _
					  & "'" & _
					 New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
			StrSql += "       AND trunc(BILLMAST.BMD_DATE) <= TO_DATE (" _
					  & "'" & _
					 New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')  "
			StrSql += "       and TESTRESULT.TSC_FRLABOUTLET=?"
			ObjCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("LbCode") & "")
			StrSql += "    order by BMD_DATE desc) X"
			ObjCommand.CommandText = StrSql

			Using aReader As OleDbDataReader = ObjCommand.ExecuteReader
				DtReqStatus.Load(aReader)
			End Using


			ObjConnection.Close()
			Return DtReqStatus
		Catch ex As Exception
			ObjAppSetting.SaveTextToFile("Method : " & _
										System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
										& " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
										" , Exception: " & ex.Message & _
										" Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			ObjCommand.Dispose()
			ObjConnection.Dispose()
		End Try
	End Function

	''' <summary>
	''' Marks each listed test as delivered by the given user and hospital code. Either all updates
	''' are kept or none are.
	''' </summary>
	Public Function SaveTestDeliveryMarking(ByVal DtoList As List(Of TestDeliveryMark)) As Boolean
		Dim ObjAppSetting As New AppSettings
		Dim ObjConnection As New OleDbConnection
		Dim ObjCommand As New OleDbCommand
		Dim sTrans As OleDbTransaction = Nothing
		Dim ObjDbFun As New ClassDbFunctions

		Dim strQry As String = ""

		Try
			ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString
			ObjConnection.Open()
			ObjCommand.Connection = ObjConnection

			sTrans = ObjConnection.BeginTransaction
			ObjCommand.Transaction = sTrans

			' An empty list commits a transaction with no changes and returns True.
			For Each item In DtoList
				With item
					' Rows are matched only by BMC_SLNO and TSC_PDCODESUB, so every row sharing
					' that pair is updated. The acceptance flag is reset to 'N', and the delivery
					' time comes from the database clock.
					strQry = "update testresult set TSC_DELIVEREDUSCODE=?,tsc_mhcode=?,TSC_SMPDELIVERED='Y',TSD_SMPDELIVEREDDT=sysdate,TESTRESULT.TSC_SMPACCEPTED='N' where " & _
							"BMC_SLNO=? AND  TSC_PDCODESUB=? "
					' Parameters are cleared on each pass so that each item's four values fill the
					' four placeholders from the first position.
					ObjCommand.Parameters.Clear()
					' Trim on a Nothing property throws, and that undoes every item already
					' updated in this call.
					ObjCommand.Parameters.AddWithValue("?", .UsCode.Trim)
					ObjCommand.Parameters.AddWithValue("?", .destinationmhcode.Trim)
					ObjCommand.Parameters.AddWithValue("?", .BMC_SLNO.Trim)
					ObjCommand.Parameters.AddWithValue("?", .TSC_PDCODESUB.Trim)
					ObjCommand.CommandText = strQry
					ObjCommand.ExecuteNonQuery()
				End With
			Next

			sTrans.Commit()
			ObjConnection.Close()
			Return True

		Catch ex As Exception
			If sTrans IsNot Nothing Then sTrans.Rollback()
			ObjAppSetting.SaveTextToFile("Method : " & _
									  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
									  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
									  " , Exception: " & ex.Message & _
									  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			ObjCommand.Dispose()
			ObjConnection.Dispose()
		End Try
	End Function

	''' <summary>
	''' Returns samples already marked delivered whose lab outlet is the session's own outlet,
	''' within the booking-date range. There is no ORDER BY, so ROWNUM follows the order in which
	''' rows are retrieved.
	''' </summary>
	Public Function GetLabDeliverdTestMarkingDetails(ByVal FDate As DateTime, ByVal ToDate As DateTime, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable

		Dim ObjAppSetting As New AppSettings
		Dim ObjCommand As New OleDbCommand
		Dim ObjConnection As New OleDbConnection

		Dim StrSql As String = ""
		Dim DtReqStatus As New DataTable
		Dim ClinicalUser As String = ObjAppSetting.GetClinicalUser
		Try
			ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString
			ObjConnection.Open()
			ObjCommand.Connection = ObjConnection

			StrSql = " SELECT ROWNUM, "
			StrSql += "       BILLMAST.BM_NO, "
			StrSql += "       TESTRESULT.PT_NO, "
			StrSql += "       BILLMAST.PTC_NAME, "
			StrSql += "       TESTRESULT.SMC_SLNO, "
			StrSql += "       prodescription.PDC_DESC, "
			StrSql += "       INITCAP (outlet.OUC_DESC) TestOut,billmast.BMD_DATE ,TESTRESULT.BMC_SLNO,TSC_PDCODESUB,"
			' This reads TSC_DELIVERED, which is a different column from the TSC_SMPDELIVERED flag
			' used in the filter. Null is reported as 'N'.
			StrSql += "   nvl(testresult.TSC_DELIVERED,'N')TSC_DELIVERED"
			StrSql += "  FROM BILLMAST, "
			StrSql += "       TESTRESULT, "
			StrSql += "       prodescription, "
			StrSql += "       outlet "
			StrSql += " WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
			StrSql += "       AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
			StrSql += "       AND TESTRESULT.LABOUTLET = OUTLET.OU_CODE "

			StrSql += "       and TESTRESULT.LABOUTLET =? "
			ObjCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("LbCode") & "")

			StrSql += "       AND (BILLMAST.BMD_DATE) >= TO_DATE (" _
					  & "'" & _
					 New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "

			StrSql += "       AND (BILLMAST.BMD_DATE) <= TO_DATE (" _
					  & "'" & _
					 New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

			StrSql += "       and testresult.TSC_SMPDELIVERED='Y'  "
			ObjCommand.CommandText = StrSql

			Using aReader As OleDbDataReader = ObjCommand.ExecuteReader
				DtReqStatus.Load(aReader)
			End Using


			ObjConnection.Close()
			Return DtReqStatus
		Catch ex As Exception
			ObjAppSetting.SaveTextToFile("Method : " & _
										System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
										& " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
										" , Exception: " & ex.Message & _
										" Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			ObjCommand.Dispose()
			ObjConnection.Dispose()
		End Try
	End Function

	''' <summary>
	''' Writes a received status and user on each listed test inside one transaction. Like the
	''' delivery marking, it matches rows by BMC_SLNO and TSC_PDCODESUB.
	''' </summary>
	Public Function SaveTestAcceptenceMarking(ByVal DtoList As List(Of TestAcceptenceMark)) As Boolean
		Dim ObjAppSetting As New AppSettings
		Dim ObjConnection As New OleDbConnection
		Dim ObjCommand As New OleDbCommand
		Dim sTrans As OleDbTransaction = Nothing
		Dim ObjDbFun As New ClassDbFunctions

		Dim strQry As String = ""

		Try
			ObjConnection.ConnectionString = ObjAppSetting.GetConnectionString
			ObjConnection.Open()
			ObjCommand.Connection = ObjConnection

			sTrans = ObjConnection.BeginTransaction
			ObjCommand.Transaction = sTrans

			For Each item In DtoList
				With item
					strQry = "update testresult set TSC_RECEIVED=? ,TSC_RECEIVEDUSCODE=? where " & _
							"BMC_SLNO=? AND  TSC_PDCODESUB=? "
					ObjCommand.Parameters.Clear()
					' CStr converts Status to text before binding. TSC_SMPACCEPTED is not changed
					' by this update.
					ObjCommand.Parameters.AddWithValue("?", CStr(.Status) & "")
					ObjCommand.Parameters.AddWithValue("?", .UsCode.Trim)
					ObjCommand.Parameters.AddWithValue("?", .BMC_SLNO.Trim)
					ObjCommand.Parameters.AddWithValue("?", .TSC_PDCODESUB.Trim)
					ObjCommand.CommandText = strQry
					ObjCommand.ExecuteNonQuery()
				End With
			Next

			sTrans.Commit()
			ObjConnection.Close()
			Return True

		Catch ex As Exception
			If sTrans IsNot Nothing Then sTrans.Rollback()
			ObjAppSetting.SaveTextToFile("Method : " & _
									  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
									  & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
									  " , Exception: " & ex.Message & _
									  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			ObjCommand.Dispose()
			ObjConnection.Dispose()
		End Try
	End Function

End Class
