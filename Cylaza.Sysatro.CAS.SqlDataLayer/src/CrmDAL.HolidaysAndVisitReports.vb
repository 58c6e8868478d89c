' Reads and writes CRM holiday, business-hour and patient-history data with Oracle-style SQL
' (outer joins written with (+), NVL, TO_DATE) sent through OleDb. Each query method sets the
' connection string from AppSettings, opens a connection, builds the SQL text, loads a reader into
' a new DataTable, and disposes the command and connection in Finally. SaveHolidays instead runs
' one insert, update or delete inside a transaction. The first three methods use the class-level
' connection and command and rethrow after logging. The later ones create local objects that hide
' those fields, and on failure log and return Nothing or False.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class CrmDAL

	''' <summary>
	''' Returns a business-hours header and its daily detail rows for one serial number, one row per
	''' detail day. The detail columns come back as the raw stored values, with a readable day name
	''' added.
	''' </summary>
	Public Function GetBusinessHoursBySlNo(ByVal SlNo As Integer) As DataTable

		Dim sql As String = ""
		Dim dt As New DataTable
		Try
			' Uses the class-level connection and command rather than local ones, so all three of
			' the first methods share these objects and leave them disposed when they finish.
			_sqlCon.ConnectionString = _appSetting.GetConnectionString
			_sqlCon.Open()
			_OleDbCommand.Connection = _sqlCon

			sql = "SELECT CRMBUSINESSHOURS.BH_SLNO, "
			sql += "  BHC_NAME, "
			sql += "  BHC_DESC, "
			sql += "  BHC_TYPE, "
			sql += "  BHC_ACTIVE, "
			sql += "  CRMBUSINESSHRSDETL.BDC_DAY, "
			sql += "  CRMBUSINESSHRSDETL.BDD_STARTINGHOUR, "
			sql += "  CRMBUSINESSHRSDETL.BDD_ENDINGHOUR, "
			sql += "  CRMBUSINESSHRSDETL.BDN_DURATIONHRS, "
			sql += "  CRMBUSINESSHRSDETL.BDN_DURATIONMINS, "
			' Maps the stored three-letter day codes to full names. Any code outside the seven
			' listed gives a null Days value.
			sql += " CASE bdc_day"
			sql += "    WHEN 'SUN'    THEN 'Sunday'"
			sql += "    WHEN 'MON'    THEN 'Monday'"
			sql += "    WHEN 'TUE'    THEN 'Tuesday'"
			sql += "    WHEN 'WED'    THEN 'Wednesday'"
			sql += "    WHEN 'THU'    THEN 'Thursday'"
			sql += "    WHEN 'FRI'    THEN 'Friday'"
			sql += "    WHEN 'SAT'    THEN 'Saturday'"
			sql += "  END Days  "
			sql += "   FROM CRMBUSINESSHOURS , "
			sql += "  CRMBUSINESSHRSDETL "
			' The (+) outer join keeps a header that has no detail rows. It then appears as a
			' single row whose detail columns and Days are null.
			sql += "WHERE CRMBUSINESSHOURS.BH_SLNO=CRMBUSINESSHRSDETL.BH_SLNO(+) "
			' The number goes into the SQL text as a quoted literal instead of a bound parameter.
			' For example, 7 produces BH_SLNO ='7'.
			sql += "AND CRMBUSINESSHOURS.BH_SLNO  ='" & SlNo & "'"

			_OleDbCommand.CommandText = sql

			Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
				dt.Load(reader)
			End Using

			' Returning inside Try still runs the Finally block, so the command and connection are
			' disposed before the caller receives the table.
			Return dt
		Catch ex As Exception
			' The log text reads the current HTTP request's raw URL, so this catch expects to run
			' while a web request is active.
			_appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' Callers receive a plain Exception carrying only the message. The original exception
			' object is passed only to the log call.
			Throw New Exception(ex.Message)
		Finally
			_OleDbCommand.Dispose()
			_sqlCon.Dispose()
		End Try
	End Function

	''' <summary>
	''' Lists one hospital's holidays for one year in date order, with the date as DD/MM/YYYY text
	''' and the description in initial capitals.
	''' </summary>
	Public Function GetHolidays(ByVal _holiday As CrmHolidayDto) As DataTable

		Dim sql As String = ""
		Dim dt As New DataTable
		Try
			_sqlCon.ConnectionString = _appSetting.GetConnectionString
			_sqlCon.Open()
			_OleDbCommand.Connection = _sqlCon

			sql += "SELECT TO_CHAR(HOSPHOLIDAY.HOD_DATE,'DD/MM/YYYY') AS HOD_DATE,INITCAP(HOSPHOLIDAY.HOC_DESC) AS HOC_DESC ,MULTIHOSPITAL.MHC_DESC , HOSPHOLIDAY.HOC_MHCODE,USERS.USC_NAME"
			sql += "  FROM HOSPHOLIDAY ,MULTIHOSPITAL ,USERS "
			' These are inner joins, so a holiday appears only if its hospital code matches
			' MULTIHOSPITAL and its user code matches USERS.
			sql += "   WHERE HOSPHOLIDAY.HOC_MHCODE=MULTIHOSPITAL.MH_CODE"
			sql += "  AND HOSPHOLIDAY.US_CODE= USERS.US_CODE "
			sql += "  AND  EXTRACT(YEAR FROM HOSPHOLIDAY.HOD_DATE)=?"
			sql += "  AND HOSPHOLIDAY.HOC_MHCODE= ?"
			sql += " ORDER BY  HOSPHOLIDAY.HOD_DATE"

			_OleDbCommand.CommandText = sql
			' The command object is shared across calls, so parameters left from an earlier call
			' are cleared before the new ones are bound.
			_OleDbCommand.Parameters.Clear()
			' OleDb binds "?" markers by position. The year must be added before the hospital
			' code, matching the order of the markers. A null value becomes an empty string, which
			' Oracle treats as null, so the row filter then matches nothing.
			_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.year, ""))
			_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_MHCODE, ""))

			Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
				dt.Load(reader)
			End Using

			Return dt
		Catch ex As Exception
			_appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Throw New Exception(ex.Message)
		Finally
			_OleDbCommand.Dispose()
			_sqlCon.Dispose()
		End Try
	End Function
	''' <summary>
	''' Fetches the holiday row for one hospital on one exact date. The result is empty if none
	''' exists.
	''' </summary>
	Public Function GetHolidaysDetails(ByVal _holiday As CrmHolidayDto) As DataTable

		Dim sql As String = ""
		Dim dt As New DataTable
		Try
			_sqlCon.ConnectionString = _appSetting.GetConnectionString
			_sqlCon.Open()
			_OleDbCommand.Connection = _sqlCon

			sql += "SELECT TO_CHAR(HOSPHOLIDAY.HOD_DATE,'DD/MM/YYYY') AS HOD_DATE,INITCAP(HOSPHOLIDAY.HOC_DESC) AS HOC_DESC ,MULTIHOSPITAL.MHC_DESC,  HOSPHOLIDAY.HOC_MHCODE "
			sql += "  FROM HOSPHOLIDAY ,MULTIHOSPITAL "
			sql += "   WHERE HOSPHOLIDAY.HOC_MHCODE=MULTIHOSPITAL.MH_CODE"
			sql += "  AND HOSPHOLIDAY.HOC_MHCODE= ?"
			' The comparison is an exact equality with a midnight date from TO_DATE, so a stored
			' value with a time part would not match.
			sql += "  AND HOSPHOLIDAY.HOD_DATE =TO_DATE(?,'DD/MM/YYYY')"

			_OleDbCommand.CommandText = sql
			_OleDbCommand.Parameters.Clear()
			_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_MHCODE, ""))
			' HOD_DATE is written as DD/MM/YYYY text, the form the TO_DATE mask reads.
			_OleDbCommand.Parameters.AddWithValue("?", _holiday.HOD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))

			Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
				dt.Load(reader)
			End Using

			Return dt
		Catch ex As Exception
			_appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Throw New Exception(ex.Message)
		Finally
			_OleDbCommand.Dispose()
			_sqlCon.Dispose()
		End Try
	End Function
	''' <summary>
	''' Inserts, updates or deletes one holiday, chosen by the DTO's flag. Returns True after
	''' commit, or False after rollback.
	''' </summary>
	Public Function SaveHolidays(ByVal _holiday As CrmHolidayDto) As Boolean

		' These locals hide the class-level fields of the same names, so this method works on its
		' own connection and command.
		Dim _appSetting As New AppSettings
		Dim _sqlCon As New OleDbConnection
		Dim _OleDbCommand As New OleDbCommand
		Dim sTrans As OleDbTransaction
		Dim Sql As String = ""

		' The connection is opened and the transaction begun before Try. A failure at this point
		' reaches the caller as an exception instead of a False result.
		_sqlCon.ConnectionString = _appSetting.GetConnectionString()
		_sqlCon.Open()
		_OleDbCommand.Connection = _sqlCon
		sTrans = _sqlCon.BeginTransaction
		_OleDbCommand.Transaction = sTrans
		Try
			' The flag selects the action: 0 inserts, 1 updates, 2 deletes. Any other value runs
			' no statement, yet the empty transaction is still committed and True is returned.
			If _holiday.flag = 0 Then
				Sql = "INSERT INTO HOSPHOLIDAY(HOD_DATE,HOC_DESC,US_CODE,HOC_MHCODE) "
				Sql += " VALUES ( "
				Sql += "TO_DATE(?,'DD/MM/YYYY'),"
				Sql += "?,"
				Sql += "?,"
				Sql += "?)"
				_OleDbCommand.CommandText = Sql
				_OleDbCommand.Parameters.Clear()
				_OleDbCommand.Parameters.AddWithValue("?", _holiday.HOD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_DESC, ""))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.US_CODE, ""))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_MHCODE, ""))
				_OleDbCommand.ExecuteNonQuery()
				Sql = ""
			ElseIf _holiday.flag = 1 Then
				' The WHERE clause finds the row by the same date and hospital code that the SET
				' clause writes. An update can therefore only change the description and user on
				' an existing (date, hospital) row. It cannot move a holiday to another date.
				Sql = "UPDATE HOSPHOLIDAY SET "
				Sql += "HOD_DATE=TO_DATE(?,'DD/MM/YYYY'),"
				Sql += "HOC_DESC=?,"
				Sql += "US_CODE=?,"
				Sql += "HOC_MHCODE =? "
				Sql += "  WHERE  HOD_DATE=TO_DATE(?,'DD/MM/YYYY')"
				Sql += " AND HOC_MHCODE =?  "
				_OleDbCommand.CommandText = Sql
				_OleDbCommand.Parameters.Clear()
				_OleDbCommand.Parameters.AddWithValue("?", _holiday.HOD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_DESC, ""))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.US_CODE, ""))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_MHCODE, ""))
				' The WHERE markers come after the four SET markers, so the date and hospital code
				' are bound a second time in that order.
				_OleDbCommand.Parameters.AddWithValue("?", _holiday.HOD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_MHCODE, ""))
				_OleDbCommand.ExecuteNonQuery()
				Sql = ""
				' Resets the DTO's flag to 0 after a successful update, and likewise after a
				' delete below. The same DTO passed again would then insert.
				_holiday.flag = 0
			ElseIf _holiday.flag = 2 Then
				Sql = "DELETE  FROM HOSPHOLIDAY   "
				Sql += "  WHERE  HOD_DATE=TO_DATE(?,'DD/MM/YYYY')"
				Sql += " AND HOC_MHCODE=?  "
				_OleDbCommand.CommandText = Sql
				_OleDbCommand.Parameters.Clear()
				_OleDbCommand.Parameters.AddWithValue("?", _holiday.HOD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
				_OleDbCommand.Parameters.AddWithValue("?", If(_holiday.HOC_MHCODE, ""))
				_OleDbCommand.ExecuteNonQuery()
				Sql = ""
				_holiday.flag = 0
			End If
			sTrans.Commit()
			_sqlCon.Close()
			Return True
		Catch ex As Exception
			' Any failure during the statement or the commit rolls the transaction back. The error
			' is logged and reported as False rather than thrown.
			sTrans.Rollback()
			_appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return False
		Finally
			_OleDbCommand.Dispose()
			_sqlCon.Dispose()
		End Try

	End Function

	''' <summary>
	''' Returns one patient's outpatient visits and inpatient admissions at one hospital as a single
	''' list sorted by date. Each row names the doctor, the specialty, the salutation alias and a
	''' label for the visit type.
	''' </summary>
	Public Function LoadPatientVisitDetails(Optional ByVal PTNO As String = "", Optional ByVal MHCode As String = "") As DataTable

		Dim _appSetting As New AppSettings
		Dim _sqlCon As New OleDbConnection
		Dim _OleDbCommand As New OleDbCommand
		Dim oDataTable As New DataTable

		Dim Sql As String = ""
		Try
			_sqlCon.ConnectionString = _appSetting.GetConnectionString
			_sqlCon.Open()
			_OleDbCommand.Connection = _sqlCon
			Sql += "SELECT VisitDate, "
			Sql += "  DOCTOR, "
			Sql += "  Speciality, "
			Sql += "  SalutAlieas, "
			Sql += "  VisitType "
			Sql += "FROM "
			Sql += "  (SELECT VISITDETL.VSD_DATE VisitDate, "
			Sql += "    DOCTOR.DOC_NAME DOCTOR, "
			Sql += "    SPECIALITY.SPC_DESC Speciality, "
			Sql += "    salutation.SAC_ALIAS SalutAlieas, "
			Sql += "    'OP Visit' VisitType "
			Sql += "  FROM VISITDETL, "
			Sql += "    DOCTOR, "
			Sql += "    SPECIALITY, "
			Sql += "    salutation "
			Sql += "  WHERE VISITDETL.DO_CODE             = DOCTOR.DO_CODE "
			' Outer join on salutation, so a doctor with no salutation code still appears, with a
			' null alias.
			Sql += "  AND DOCTOR.SA_CODE                  =salutation.SA_CODE(+) "
			Sql += "  AND VISITDETL.MH_CODE               = ?"
			Sql += "  AND DOCTOR.SP_CODE                  = SPECIALITY.SP_CODE "
			' A visit with a null cancel flag counts as not cancelled, and so does one with 'N'.
			Sql += "  AND NVL (VISITDETL.vsc_cancel, 'N') = 'N' "
			Sql += "  AND PT_NO                           = ?"
			' UNION removes rows that are identical across all five columns, such as two visits to
			' the same doctor at the same moment.
			Sql += "  UNION "
			Sql += "  SELECT IPADMISS.IPD_DATE VisitDate, "
			Sql += "    DOCTOR.DOC_NAME DOCTOR, "
			Sql += "    SPECIALITY.SPC_DESC Speciality, "
			Sql += "    salutation.SAC_ALIAS SalutAlieas, "
			Sql += "    'IP Admission' VisitType "
			Sql += "  FROM IPADMISS, "
			Sql += "    DOCTOR, "
			Sql += "    SPECIALITY, "
			Sql += "    salutation "
			Sql += "  WHERE IPADMISS.IPC_MHCODE = ?"
			Sql += "  AND IPADMISS.DO_CODE      = DOCTOR.DO_CODE "
			Sql += "  AND DOCTOR.SP_CODE        = SPECIALITY.SP_CODE "
			Sql += "  AND DOCTOR.SA_CODE        =salutation.SA_CODE(+) "
			Sql += "  AND PT_NO                 =?"
			Sql += "  ) "
			Sql += "ORDER BY VisitDate"

			_OleDbCommand.CommandText = Sql
			' Four markers in the order hospital, patient, hospital, patient: one pair for each
			' branch of the union.
			_OleDbCommand.Parameters.AddWithValue("?", MHCode.Trim())
			_OleDbCommand.Parameters.AddWithValue("?", PTNO.Trim())
			_OleDbCommand.Parameters.AddWithValue("?", MHCode.Trim())
			_OleDbCommand.Parameters.AddWithValue("?", PTNO.Trim())

			Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()

				oDataTable.Load(reader)

			End Using

			_sqlCon.Close()
			Return oDataTable

		Catch ex As Exception
			_appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' Unlike the first three methods, a failure here is logged and returns Nothing, so
			' callers must check for it.
			Return Nothing
		Finally
			_OleDbCommand.Dispose()
			_sqlCon.Dispose()
		End Try
	End Function

	''' <summary>
	''' Lists a patient's laboratory tests that have been sample-accepted, result-entered and
	''' checked. For each it gives the bill, the entry and check times, the first delivery time and
	''' the turnaround in hours.
	''' </summary>
	Public Function LabortortTatReportData(Optional ByVal PTNO As String = "", Optional ByVal MHCode As String = "") As DataTable

		Dim _appSetting As New AppSettings
		Dim _sqlCon As New OleDbConnection
		Dim _OleDbCommand As New OleDbCommand
		Dim oDataTable As New DataTable

		Dim Sql As String = ""
		Try
			_sqlCon.ConnectionString = _appSetting.GetConnectionString
			_sqlCon.Open()
			_OleDbCommand.Connection = _sqlCon
			Sql += "SELECT BMC_SLNO,BM_NO, "
			Sql += "  BMD_DATE, "
			Sql += "  TSD_SMPACCEPTEDDT, "
			Sql += "  TSD_ENTDATE, "
			Sql += "  TSD_CHECKDATE, "
			Sql += "  DELIVERYDate, "
			' Oracle date subtraction gives days. They are multiplied by 24 and then rounded to
			' one decimal hour. For example, a delivery 30 hours after the bill gives 30. With no
			' delivery row the difference is null and shows as 0. The column name includes the
			' trailing space inside the quotes.
			Sql += "  NVL(ROUND(24 * (DELIVERYDate-BMD_DATE) ,1),0) ""TAT IN HOURS "" "
			Sql += "FROM "
			Sql += "  (SELECT billmast.BMD_DATE, "
			Sql += "    TESTRESULT.TSD_SMPACCEPTEDDT, "
			Sql += "    TESTRESULT.TSD_ENTDATE, "
			Sql += "    TESTRESULT.TSD_CHECKDATE, "
			' The earliest delivery of the same bill, count and test in transmission mode 'I'
			' (null counts as 'I') that falls after result entry. If there is none, DELIVERYDate
			' is null.
			Sql += "    (SELECT MIN(TSD_DELIVERYTIME) "
			Sql += "    FROM testresultdelivery "
			Sql += "    WHERE testresultdelivery.BMC_SLNO            =TESTRESULT.BMC_SLNO "
			Sql += "    AND testresultdelivery.BMC_CNT               =TESTRESULT.BMC_CNT "
			Sql += "    AND testresultdelivery.TSC_PDCODESUB         = TESTRESULT.TSC_PDCODESUB "
			Sql += "    AND testresultdelivery.PD_CODE               =TESTRESULT.PD_CODE "
			Sql += "    AND NVL(testresultdelivery.TSC_TRANSMODE,'I')='I' "
			Sql += "    AND TSD_DELIVERYTIME                         >TSD_ENTDATE "
			Sql += "    ) DELIVERYDate, "
			Sql += "    billdetl.BMC_SLNO BMC_SLNO ,billmast.BM_NO BM_NO, "
			Sql += "    PRODESCRIPTION.PDC_DESC, "
			Sql += "    TESTRESULT.BMC_CNT "
			Sql += "  FROM TESTRESULT, "
			Sql += "    billmast, "
			Sql += "    billdetl, "
			Sql += "    PRODESCRIPTION "
			Sql += "  WHERE billmast.BMC_SLNO                =billdetl.BMC_SLNO "
			Sql += "  AND billmast.BM_NO                     =billdetl.BM_NO "
			Sql += "  AND TESTRESULT.BMC_SLNO                =billdetl.BMC_SLNO "
			Sql += "  AND PRODESCRIPTION.PD_CODE             =TESTRESULT.TSC_PDCODESUB "
			Sql += "  AND billdetl.BMC_CNT                   =TESTRESULT.BMC_CNT "
			Sql += "  AND testresult.pd_code                 =billdetl.pd_code "
			Sql += "  AND TESTRESULT.BMC_SLNO                =billmast.bmc_slno "
			Sql += "  AND NVL(TESTRESULT.TSC_CHECKED,'N')    ='Y' "
			' A result counts as entered when its flag is 'Y' or 'J'. A null flag is treated as
			' 'N' and excluded.
			Sql += "  AND NVL(TESTRESULT.TSC_ENTERED,'N')   IN ('Y','J') "
			Sql += "  AND NVL(TESTRESULT.TSC_SMPACCEPTED,'N')='Y' "
			' LIKE lets the caller pass a pattern with wildcards as well as an exact patient
			' number.
			Sql += "  AND billmast.PT_NO LIKE ? "
			' The hospital clause and its parameter are added under the same test. That keeps the
			' count of markers equal to the count of bound values whether or not MHCode is given.
			If Not String.IsNullOrEmpty(MHCode) Then Sql += "  AND billmast.MH_CODE = ? "
			Sql += "  ORDER BY BMD_DATE DESC "
			Sql += "  )"

			_OleDbCommand.CommandText = Sql
			_OleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
			If Not String.IsNullOrEmpty(MHCode) Then _OleDbCommand.Parameters.AddWithValue("?", MHCode)

			Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()

				oDataTable.Load(reader)

			End Using

			_sqlCon.Close()
			Return oDataTable

		Catch ex As Exception
			_appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return Nothing
		Finally
			_OleDbCommand.Dispose()
			_sqlCon.Dispose()
		End Try
	End Function
	''' <summary>
	''' Returns one patient's procedure requests at one hospital that have a bill serial and a
	''' cancel flag of 'Y'. It joins outpatient and inpatient requests into one table.
	''' </summary>
	Public Function LoadPendingBills(Optional ByVal PTNO As String = "", Optional ByVal MHCode As String = "") As DataTable

		Dim _appSetting As New AppSettings
		Dim _sqlCon As New OleDbConnection
		Dim _OleDbCommand As New OleDbCommand
		Dim oDataTable As New DataTable

		Dim Sql As String = ""
		Try
			_sqlCon.ConnectionString = _appSetting.GetConnectionString
			_sqlCon.Open()
			_OleDbCommand.Connection = _sqlCon
            Sql += "  SELECT patient.PTC_PATIENTIMAGENAME as PtPhoto,patprocdreqmst.ou_CODE,patprocdreqmst.PT_NO,  "
            Sql += "  to_char(patprocdreqmst.pRD_DATE,'dd/mm/yyyy') PRD_DATE, "
            ' Constant columns such as ch, typ, print and lb_CODE hold fixed values. They give
            ' both branches the same column layout for the UNION ALL.
            Sql += "   OUTLET.OUC_DESC, patprocdreqmst.pR_SLNO pR_SLNO,initcap(patient.PTC_PTNAME) PTC_PTNAME,  ''ch,'N' typ,'' print,  "
            Sql += "  nvl(PRC_PRIORITY,'L')PRC_PRIORITY,'OP' ptc_type,' ' pttype,   patprocdreqmst.INS_SLNO, '' lb_CODE,initcap(DOC_NAME) DOC_NAME,DOCTOR.DO_CODE ,  "
            Sql += "   to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/mm/yyyy hh:mi:ss AM') PRD_ORDERED_DATE, "
            Sql += "    SALUTATION.SAC_ALIAS ,patprocdreqmst.pk_code, 'N'  ptc_inhouse,(select OUTLET.OUC_DESC  from outlet"
            Sql += "   where OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE )outlets FROM patprocdreqmst,patient,doctor,OUTLET,salutation  "
            Sql += "   WHERE   patprocdreqmst.BMC_SLNO IS NOT NULL   AND patprocdreqmst.PT_NO = patient.PT_NO "
            Sql += "   and  doctor.do_code = patprocdreqmst.do_code and OUTLET.OU_CODE (+)= patprocdreqmst.ou_CODE "
            Sql += "  and  doctor.do_code = patprocdreqmst.do_code and OUTLET.OU_CODE (+)= patprocdreqmst.ou_CODE   "
            Sql += "  and PATIENT.SA_CODE = SALUTATION.SA_CODE and patprocdreqmst.PRC_CANCEL IS NOT NULL "
            ' The first branch covers requests with no inpatient number (null or 'N'), labelled
            ' OP.
            Sql += "   AND    NVL(patprocdreqmst.IP_NO,'N')='N'  and nvl(PRC_CANCEL,'N')='Y'  AND 'O'='O' "
            Sql += "  AND patient.PT_NO=? and PRC_MHCODE =? "
            Sql += "  UNION ALL  "
            ' The second branch reaches the patient through IPADMISS by inpatient number and is
            ' labelled IP. Its columns must stay in the same order and number as the first branch,
            ' because column names come from the first branch.
            Sql += " SELECT  patient.PTC_PATIENTIMAGENAME as PtPhoto,patprocdreqmst.ou_CODE,IPADMISS.PT_NO,to_char(patprocdreqmst.pRD_DATE,'dd/mm/yyyy') PRD_DATE,"
            Sql += "    OUTLET.OUC_DESC ,     patprocdreqmst.pR_SLNO pR_SLNO,initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME,'','N','', "
            Sql += " nvl(PRC_PRIORITY,'L') PRC_PRIORITY,  'IP' ptc_type,' ' pttype,    patprocdreqmst.INS_SLNO,'' lb_CODE,   "
            Sql += "  initcap(DOC_NAME) DOC_NAME,DOCTOR.DO_CODE ,to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/mm/yyyy hh:mi:ss AM') PRD_ORDERED_DATE ,   "
            Sql += "  SALUTATION.SAC_ALIAS ,patprocdreqmst.pk_code,'N' ptc_inhouse,(select OUTLET.OUC_DESC "
            Sql += "  from outlet where OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE )outlets      FROM patprocdreqmst,IPADMISS,doctor,patient,OUTLET,salutation "
            Sql += " WHERE   ( patprocdreqmst.BMC_SLNO IS NOT NULL) AND  patprocdreqmst.IP_NO = IPADMISS.IP_NO and doctor.do_code = patprocdreqmst.do_code and "
            Sql += "  patient.pt_no = ipadmiss.pt_no and  OUTLET.OU_CODE(+) = patprocdreqmst.ou_CODE and  PATIENT.SA_CODE = SALUTATION.SA_CODE  and   patprocdreqmst.pRC_CANCEL IS NOT NULL  AND nvl(PRC_CANCEL,'N')='Y' "
            Sql += "    AND 'I'='I'  AND patient.PT_NO=?   and PRC_MHCODE =?"
            ' Sorts by priority, where null counts as 'L', then by the formatted ordered-date text
            ' in descending order, then by patient number. Because the date is text in dd/mm/yyyy
            ' form, the day digits are compared first.
            Sql += "  order by PRC_PRIORITY,PRD_ORDERED_DATE desc,PT_NO  "
            _OleDbCommand.CommandText = Sql
            ' The markers come in the order patient, hospital for each branch, which is the
            ' reverse of LoadPatientVisitDetails.
            _OleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()

                oDataTable.Load(reader)

            End Using

            _sqlCon.Close()
            Return oDataTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
