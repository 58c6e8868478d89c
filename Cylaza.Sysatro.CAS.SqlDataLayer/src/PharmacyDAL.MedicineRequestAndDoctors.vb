' Read-only lookups for medicine requests, their item lines and diagnoses, doctors, referring
' doctors, salutations and e-prescription upload records, plus an age split into years, months and
' days, each returned as a DataTable. Every method runs alone and shares no state: it opens its
' own OleDb connection from the AppSettings connection string, runs one Oracle query with
' positional ? parameters, loads the reader into a DataTable and disposes the command and
' connection in Finally. On any exception the method logs the method name, the message and the
' current web request's raw URL through SaveTextToFile, then returns the table it built instead of
' rethrowing. So callers see a failure as an empty or partial table, never as an exception.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreComponent.Core.ENTITIES
Imports Cylaza.Sysatro.CAS.CoreComponent.Core.UTILITIES
Imports System.Web

Partial Public Class PharmacyDAL

	''' <summary>
	''' Returns the header row of one medicine request, looked up by its serial number. Oracle (+)
	''' outer joins to PATIENT and PATINSURANCE keep the request row even when it has no patient
	''' number or no insurance link.
	''' </summary>
	Public Function GetMedReqmaster(drslno As String) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn

			sqlquery = " SELECT PATDRGREQMST.PT_NO,    "
			' The salutation stored on the request takes precedence. Only when drc_sacode is null
			' does the patient's own sa_code apply.
			sqlquery += "    nvl(PATDRGREQMST.drc_sacode, patient.sa_code) SA_CODE,    "
			' The displayed name is the salutation alias, a space, then the name. When PT_NO is
			' null it becomes 'N', and decode then takes the name typed on the request
			' (drc_PTNAME) rather than the registered patient name. For example, a walk-in request
			' with no PT_NO shows its own drc_PTNAME.
			sqlquery += "    (select sac_alias from salutation where sa_code= nvl(PATDRGREQMST.drc_sacode, patient.sa_code))   || ' ' || "
			sqlquery += "    decode(nvl(PATDRGREQMST.pt_no, 'N'),'N',   PATDRGREQMST.drc_PTNAME, PATIENT.PTC_PTNAME ) PTC_PTNAME,    "
			sqlquery += "    PATDRGREQMST.DO_CODE,    "
			sqlquery += "    PATDRGREQMST.DRD_DATE,    "
			sqlquery += "    PATDRGREQMST.PH_CODE,    "
			sqlquery += "    PATDRGREQMST.DRC_PRIORITY,    "
			sqlquery += "    PATDRGREQMST.IP_NO,    "
			sqlquery += "    PATDRGREQMST.DR_SLNO,    "
			sqlquery += "    PATDRGREQMST.DRC_CANCEL,    "
			sqlquery += "    PATDRGREQMST.OU_CODE,    "
			sqlquery += "    PATDRGREQMST.US_CODE, "
			' A null BMC_SLNO is returned as 'N'. The column has no alias, so readers should reach
			' it by position or by the provider-reported column name.
			sqlquery += "    nvl(PATDRGREQMST.BMC_SLNO,'N'), "
			sqlquery += "    PATDRGREQMST.ERXREFNO    , "
			sqlquery += "    PATDRGREQMST.MEMBERID    , "
			sqlquery += "    PATDRGREQMST.EMIRATESID    , "
			' This scalar subquery yields the TPA's customer code when the insurance row has a
			' TPA, otherwise the insurer's code. The (+) join on tpamaster keeps the insurer code
			' available when there is no TPA. It must find at most one row per INS_SLNO, or Oracle
			' raises an error for the whole query.
			sqlquery += "    (select  nvl(tpamaster.cu_code, INSURANCEMASTER.CU_CODE)  from PATINSURANCE,INSURANCEMASTER, tpamaster "
			sqlquery += "        where  "
			sqlquery += "        PATINSURANCE.tp_CODE=tpamaster.tp_CODE(+) and "
			sqlquery += "        PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and PATINSURANCE.INS_SLNO= "
			sqlquery += "        PATDRGREQMST.INS_SLNO) cu_code  ,  "
			' When INC_SCHEMEBASEDON is 'T', the scheme comes from the TPA's tpa_sccode. Any other
			' value, including null (defaulted to 'P'), takes sc_code from the matching policy,
			' which is matched on both PO_CODE and IN_CODE.
			sqlquery += "    (select DECODE(NVL(PATINSURANCE.INC_SCHEMEBASEDON,'P'),'T', tpamaster.tpa_sccode,sc_code)  "
			sqlquery += "        from PATINSURANCE,POLICYMASTER , TPAMASTER "
			sqlquery += "        where  "
			sqlquery += "        PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+) AND             "
			sqlquery += "        PATINSURANCE.PO_CODE =POLICYMASTER.PO_CODE and PATINSURANCE.IN_CODE =POLICYMASTER.in_code and PATINSURANCE.INS_SLNO= "
			sqlquery += "        PATDRGREQMST.INS_SLNO)   SC_CODE,PATDRGREQMST.INS_SLNO "
			sqlquery += "FROM patient,PATDRGREQMST,PATINSURANCE "
			sqlquery += "WHERE   ( PATDRGREQMST.PT_NO = PATIENT.PT_NO(+) ) and       "
			sqlquery += "        ( PATDRGREQMST.INS_SLNO = PATINSURANCE.INS_SLNO(+)) and               "
			' OleDb binds ? markers by position, not by name, so the single parameter added below
			' fills this marker.
			sqlquery += "        ( PATDRGREQMST.DR_SLNO = ?)  "

			sqlComm.CommandText = sqlquery
			' A null serial number is bound as an empty string. Oracle treats '' as NULL, so the
			' equality then matches no row and an empty table comes back.
			sqlComm.Parameters.AddWithValue("drslno", If(drslno, String.Empty))

			' The Using block closes the reader before Finally disposes the connection it reads
			' from.
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			' The logged text repeats the declaring type name at both ends so the entry can be
			' found by class. The method then falls through to return the table unfilled.
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try

	End Function
	''' <summary>
	''' Returns the item lines of one medicine request. The inner join to MEDDESC drops any line
	''' whose IT_CODE has no MEDDESC row.
	''' </summary>
	Public Function GetMedReqDetl(drslno As String) As DataTable

		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn

			sqlquery = " SELECT  PATDRGREQDET.CM_CODE CM_CODE,MEDDESC.MC_CODE, "
			sqlquery += "            meddesc.itc_desc, "
			' Quoted upper-case identifiers resolve to the same Oracle objects as the unquoted
			' names used elsewhere in this query.
			sqlquery += "         ""PATDRGREQDET"".""IT_CODE"",    "
			sqlquery += "         ""PATDRGREQDET"".""DOSAGE"",    "
			sqlquery += "         ""PATDRGREQDET"".""DURATION"",    "
			sqlquery += "         ""PATDRGREQDET"".""DRN_QTY"" ,    "
			' DRNQTY_ORIGINAL is the requested quantity less the e-prescription deduction, with a
			' null deduction counted as 0. For example, DRN_QTY 10 with deduction 3 gives 7, and
			' 10 with a null deduction gives 10.
			sqlquery += "            ""PATDRGREQDET"".""DRN_QTY"" - (nvl(ptn_erx_deductqty,0)) DRNQTY_ORIGINAL,     "
			sqlquery += "         ""PATDRGREQDET"".""ITN_RATE"", "
			sqlquery += "         ""PATDRGREQDET"".""INSTRUCTION"",    "
			sqlquery += "         ""PATDRGREQDET"".""DR_SLNO""  , "
			' doctor_prescription is 'Y' whenever a clinician value is present and 'N' when it is
			' null.
			sqlquery += "            decode(NVL(clinician,'N'),'N','N','Y') doctor_prescription, "
			' qoh and sel are constant columns (0 and 'Y') that are not read from stock or
			' selection data. They only give every row these columns with a starting value.
			sqlquery += "            0 qoh, "
			sqlquery += "            ptn_erx_deductqty, "
			sqlquery += "         ptc_erx_modifyuscode, "
			sqlquery += "         DRC_MARK, "
			sqlquery += "            'Y' sel            , "
			sqlquery += "            Patdrgreqdet.remarks  remarks, "
			sqlquery += "           PATDRGREQDET.vsn_qty, "
			sqlquery += "            PATDRGREQDET.days , PATDRGREQDET.ptn_disamt ptn_disamt,   "
			sqlquery += "            PATDRGREQDET.ptn_disper ptn_disper, "
			' The combination description is looked up through MEDDESC.CM_CODE, not the
			' PATDRGREQDET.CM_CODE returned first. The two can differ.
			sqlquery += "            act_code,NVL((SELECT CMC_DESC FROM MEDGENCOMB WHERE MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE),'') CMC_DESC "
			sqlquery += "   FROM ""PATDRGREQDET""  , MEDDESC  "
			sqlquery += "   WHERE  "
			sqlquery += "   ""PATDRGREQDET"".IT_CODE  = MEDDESC.IT_CODE AND "
			sqlquery += "   patdrgreqdet.dr_slno = ?     "

			sqlComm.CommandText = sqlquery
			sqlComm.Parameters.AddWithValue("drslno", If(drslno, String.Empty))

			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function


	''' <summary>
	''' Returns the pre-authorisation diagnoses of one request with their ICD descriptions, ordered
	''' by DIA_TYPE. Diagnoses whose code has no ICDSCODES row are left out by the inner join.
	''' </summary>
	Public Function GetDiagdetl(drslno As String) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn


			sqlquery = "   SELECT ""ICDSCODES"".""ICC_DESC"", "
			sqlquery += "         ""ERXPREAUTHDIAGNOSIS"".""DIA_CODE"", "
			sqlquery += "         ""ERXPREAUTHDIAGNOSIS"".""DIA_TYPE"", "
			sqlquery += "         ""ERXPREAUTHDIAGNOSIS"".""DR_SLNO"", "
			sqlquery += "         NVL ( "
			' DIA_COUNT counts how often this diagnosis code appears in the uploaded
			' e-prescription tied to the same request through ERXREFNO. For example, a code
			' present once in that upload gives 1, and one absent from it gives 0. COUNT already
			' returns 0 for no rows, and the outer NVL also covers a null from the subquery.
			sqlquery += "            (SELECT NVL (COUNT (*), 0) "
			sqlquery += "               FROM ""ERXDIAGNOSIS"", ""ERXUPLOADMAST"", ""PATDRGREQMST"" "
			sqlquery += "              WHERE ""ERXPREAUTHDIAGNOSIS"".""DIA_CODE"" = "
			sqlquery += "                       ""ERXDIAGNOSIS"".""DIA_CODE"" "
			sqlquery += "                    AND ""ERXDIAGNOSIS"".""ERXUPID"" = ""ERXUPLOADMAST"".""ERXUPID"" "
			sqlquery += "                    AND ""PATDRGREQMST"".""ERXREFNO"" = ""ERXUPLOADMAST"".""ERXREFNO"" "
			sqlquery += "                    AND ""PATDRGREQMST"".""DR_SLNO"" = ?), "
			sqlquery += "            0) "
			sqlquery += "            DIA_COUNT "
			sqlquery += "    FROM ""ERXPREAUTHDIAGNOSIS"", ""ICDSCODES"" "
			sqlquery += "   WHERE (""ERXPREAUTHDIAGNOSIS"".""DIA_CODE"" = ""ICDSCODES"".""IC_CODE"") "
			sqlquery += "         AND (""ERXPREAUTHDIAGNOSIS"".""DR_SLNO"" = ?) "
			sqlquery += "ORDER BY ""ERXPREAUTHDIAGNOSIS"".""DIA_TYPE"" ASC "
			sqlComm.CommandText = sqlquery
			' The query has two ? markers, in the subquery and in the outer WHERE. Both receive
			' the same serial number and must be added in this order.
			sqlComm.Parameters.AddWithValue("drslno1", If(drslno, String.Empty))
			sqlComm.Parameters.AddWithValue("drslno2", If(drslno, String.Empty))
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function
	''' <summary>
	''' Returns active doctors (DOC_STATUS 'Y'), all of them or only the one matching doCode. VB
	''' string comparison treats Nothing as "", so passing Nothing also returns every active doctor.
	''' </summary>
	Public Function GetDoctor(Optional ByVal doCode As String = "") As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn
			sqlquery = " select DO_CODE,DOC_NAME from doctor where DOC_STATUS='Y' "
			' The parameter is added only when the marker is appended, which keeps the count of ?
			' markers and parameters equal.
			If doCode <> "" Then
				sqlquery = sqlquery + " and DO_CODE = ? "
				sqlComm.Parameters.AddWithValue("doCode", doCode)
			End If
			sqlComm.CommandText = sqlquery
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function
	''' <summary>
	''' Returns a single row whose CNT holds the number of upload records carrying this reference
	''' number. CNT is 0 when there are none, and a null reference also gives 0.
	''' </summary>
	Public Function GetExtERXCount(erxrefno As String) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn

			sqlquery = " Select Count (*) CNT From erxuploadmast Where erxrefno = ?"
			sqlComm.CommandText = sqlquery
			sqlComm.Parameters.AddWithValue("erxrefno", If(erxrefno, String.Empty))
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function
	''' <summary>
	''' Returns the upload header for one ERXUPID, including patient, clinician and pharmacy fields.
	''' </summary>
	Public Function fetchpatdet(erxupid As String) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn
			sqlquery = " SELECT ERXUPID, "
			sqlquery += "       INS_SLNO, "
			sqlquery += "       ERC_PTNAME,PT_NO, "
			sqlquery += "       ERC_REFDOCODE, "
			sqlquery += "       DOB, "
			' yearage, monthage and dayage are always 0 here. The actual split of an age from DOB
			' is computed by calculateAge in this class.
			sqlquery += "       0 yearage, "
			sqlquery += "       0 monthage, "
			sqlquery += "       0 dayage, "
			sqlquery += "       erc_sacode, "
			sqlquery += "       CLINICIAN, "
			sqlquery += "       EMIRATESID, "
			sqlquery += "       erc_phcode, "
			sqlquery += "       ERC_PHDOWNLOADED "
			sqlquery += "  FROM erxuploadmast "
			sqlquery += " WHERE ERXUPID = ? "

			sqlComm.CommandText = sqlquery
			sqlComm.Parameters.AddWithValue("erxupid", If(erxupid, String.Empty))
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try

	End Function
	''' <summary>
	''' Returns every referring doctor with no status filter and no ordering, so row order is
	''' whatever the database yields.
	''' </summary>
	Public Function GetRefDoctorfull() As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn
			sqlquery = " SELECT  REFDOCTOR.DOC_NAME , REFDOCTOR.DO_CODE ,  REFDOCTOR.DOC_ALIAS  , refdoctor.rh_code  FROM REFDOCTOR "

			sqlComm.CommandText = sqlquery
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function

	''' <summary>
	''' Maps a doctor registration number to do_code. Depending on the data, the result can have no
	''' rows or more than one, so callers should check the row count.
	''' </summary>
	Public Function GetRefDoctor(docregno As String) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn

			sqlquery = "Select do_code From refdoctor Where DOC_REGNO = ?"

			sqlComm.CommandText = sqlquery
			sqlComm.Parameters.AddWithValue("docregno", If(docregno, String.Empty))
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function

	''' <summary>
	''' Returns active salutations only (SAC_STATUS 'Y'), sorted by alias for display.
	''' </summary>
	Public Function Getsalutation() As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn

			sqlquery = " SELECT  SALUTATION.SA_CODE ,   SALUTATION.SAC_ALIAS     FROM SALUTATION  WHERE ( SALUTATION.SAC_STATUS = 'Y' )  ORDER BY SALUTATION.SAC_ALIAS  ASC "
			sqlComm.CommandText = sqlquery
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function

#Region "ERXPreauthorization"
	''' <summary>
	''' Returns the upload ids that match both the reference number and the member id, highest
	''' erxupid first, so row 0 holds the largest id. A null argument binds as '' and matches
	''' nothing.
	''' </summary>
	Public Function GetErxupID(erxrefno As String, memid As String) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn


			' The marker order, reference then member, must match the order of the two parameters
			' added below.
			sqlquery = " Select erxupid From erxuploadmast Where erxrefno = ?" & " And memberid = ? order by erxupid desc "

			sqlComm.CommandText = sqlquery
			sqlComm.Parameters.AddWithValue("erxrefno", If(erxrefno, String.Empty))
			sqlComm.Parameters.AddWithValue("memid", If(memid, String.Empty))
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function

	''' <summary>
	''' Computes an age as whole years, remaining months and remaining days by letting Oracle's
	''' MONTHS_BETWEEN and ADD_MONTHS do the calendar arithmetic against DUAL. The result is one row
	''' with columns Years, months and days.
	''' </summary>
	Public Function calculateAge(curdate As DateTime, dob As DateTime) As DataTable
		Dim appsett As New AppSettings
		Dim dtable As New DataTable
		Dim sqlComm As New OleDbCommand
		Dim conn As New OleDbConnection

		Dim sqlquery As String = ""

		dtable = New DataTable
		Try
			conn.ConnectionString = appsett.GetConnectionString
			conn.Open()

			sqlComm.Connection = conn

			' Both dates lose their time part through .Date and are written as dd/MM/yyyy text
			' using the invariant culture. This keeps the text matching the TO_DATE mask under any
			' thread culture. The values are inlined as literals rather than bound as parameters.
			sqlquery = " SELECT TRUNC ( "
			sqlquery = sqlquery + "          MONTHS_BETWEEN (TO_DATE ('" & curdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
			sqlquery = sqlquery + "                          TO_DATE ('" & dob.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')) "
			sqlquery = sqlquery + "          / 12) "
			sqlquery = sqlquery + "          Years, "
			' The months column is the whole months elapsed, modulo 12. For example, dob
			' 15/03/2000 and curdate 20/05/2024 give 290 whole months, so Years is 24 and months
			' is 2.
			sqlquery = sqlquery + "       MOD ( "
			sqlquery = sqlquery + "          TRUNC ( "
			sqlquery = sqlquery + "             MONTHS_BETWEEN (TO_DATE ('" & curdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
			sqlquery = sqlquery + "                             TO_DATE ('" & dob.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))), "
			sqlquery = sqlquery + "          12) "
			sqlquery = sqlquery + "          months, "
			' The days column is curdate minus dob shifted forward by the whole months elapsed. In
			' the example, dob plus 290 months is 15/05/2024, so days is 20 − 15 = 5. ROUND has no
			' effect on the result here because both dates are at midnight.
			sqlquery = sqlquery + "       ROUND ( "
			sqlquery = sqlquery + "          TO_DATE ('" & curdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
			sqlquery = sqlquery + "          - ADD_MONTHS ( "
			sqlquery = sqlquery + "               TO_DATE ('" & dob.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
			sqlquery = sqlquery + "               TRUNC ( "
			sqlquery = sqlquery + "                  MONTHS_BETWEEN (TO_DATE ('" & curdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
			sqlquery = sqlquery + "                                  TO_DATE ('" & dob.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'))))) "
			sqlquery = sqlquery + "          days "
			sqlquery = sqlquery + "  FROM DUAL "

			sqlComm.CommandText = sqlquery
			Using rdr As OleDbDataReader = sqlComm.ExecuteReader()
				dtable.Load(rdr)
			End Using
			Return dtable

		Catch ex As Exception
			appsett.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			Return dtable
		Finally
			sqlComm.Dispose()
			conn.Dispose()
		End Try
	End Function
#End Region

End Class
