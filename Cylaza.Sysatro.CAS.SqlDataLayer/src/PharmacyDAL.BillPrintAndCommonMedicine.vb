' Data-access methods for pharmacy billing that run Oracle-dialect SQL through OleDb and return
' the rows as DataTables. Each method opens its own connection from
' AppSettings.GetConnectionString, binds positional "?" parameters in the order their placeholders
' appear, loads a reader into a new table, and disposes the command and connection in Finally.
' Several queries also filter on the "HoCode" value in the current web session, so these methods
' need an active HttpContext with that session key set. Failures are logged through
' SaveTextToFile; the first method then rethrows, and the others return Nothing.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

Partial Public Class PharmacyDAL
		''' <summary>
		''' Returns the fields flagged as required for one screen of module 'PB', for the HoCode in
		''' the current session. On failure it logs and then throws a wrapping exception, unlike the
		''' other methods here, which return Nothing.
		''' </summary>
		Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable
			Dim oAppsettings As New AppSettings
			Dim oDt As DataTable
			Dim cmdSelect As OleDbCommand
			Dim cnSelect As New OleDbConnection
			cmdSelect = New OleDbCommand
			oDt = New DataTable
			Dim strSQL As String = ""
			Try
				cnSelect.ConnectionString = oAppsettings.GetConnectionString
				cnSelect.Open()
				cmdSelect.Connection = cnSelect
				' Nvl makes a null Mdc_Req count as 'N', so only rows explicitly marked 'Y' are
				' returned. Initcap returns the description with each word capitalised under the
				' alias Fielddesc.
				strSQL = "Select Mdc_Field," _
						& "Initcap(Mdc_Fielddesc) Fielddesc," _
						& "MDC_SCREEN " _
						& "From Mandatoryfields " _
						& "Where Nvl(Mdc_Req,'N') = 'Y' " _
						& "And Mdc_Module = 'PB' " _
						& "And MDC_SCREEN = ? " _
						& "And  MDC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
				cmdSelect.CommandText = strSQL
				' A null screen is bound as an empty string rather than left unbound, so the
				' single placeholder always has a value.
				cmdSelect.Parameters.AddWithValue("?", If(screen, String.Empty))
				Using dtrObj As OleDbDataReader = cmdSelect.ExecuteReader()
					oDt.Load(dtrObj)
				End Using
				cnSelect.Close()
				Return oDt
			Catch ex As Exception
				oAppsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
				Throw New Exception("Failed ", ex)
			Finally
				cmdSelect.Dispose()
				cnSelect.Dispose()
			End Try
		End Function
		''' <summary>
		''' Returns the rows needed to print one bill: master columns repeat on every detail line,
		''' joined with item, doctor, department, salutation, patient type, bed and the PHAPARAM row
		''' for the given OU code. Returns Nothing if the query fails.
		''' </summary>
		Public Function PB_Print(ByVal bmcslno As String, ByVal oucode As String) As DataTable
			Dim oAppSettings As New AppSettings
			Dim oCon As OleDbConnection
			Dim oCom As New OleDb.OleDbCommand
			Dim otable As DataTable
			Dim strsql As String = ""
			oCon = New OleDbConnection()

			otable = New DataTable

			Try
				oCon.ConnectionString = oAppSettings.GetConnectionString
				oCon.Open()
				oCom.Connection = oCon

				strsql = " select PBILLMAST.PT_NO ,PBILLMAST.BM_NO ,PBILLMAST.BMD_DATE ,PBILLMAST.DO_CODE ,PBILLMAST.BMC_PTCODE ,PBILLMAST.BMN_SALETAXCH , "
				strsql += "PBILLMAST.BD_CODE,PBILLMAST.HOC_PTNAME,PBILLMAST.BMN_YEARAGE ,PBILLMAST.BMC_LOADD1,PBILLMAST.BMC_LOADD2,PBILLMAST.BMC_MOBILENO , "
				' The correlated subquery, aliased nonisured, sums BDN_AMOUNT over this bill's
				' detail lines whose RPC_SCHEME is null or 'N'. For lines of 100 (null), 50 ('N')
				' and 30 ('Y') it yields 150.
				strsql += "PBILLMAST.RPN_FINALPTPAYABLE,PBILLMAST.BMN_ADVAMOUNT, (select sum(pbilldetl.BDN_AMOUNT) from pbilldetl where nvl(pbilldetl.RPC_SCHEME,'N')='N' and  "
				strsql += " pbilldetl.bmc_slno=PBILLMAST.bmc_slno) nonisured,PBILLMAST.BMN_CASH,PBILLMAST.BMN_NETAMT ,PBILLMAST.BMN_GRAMT,PBILLMAST.BMC_IPOP ,BED.BDC_NO , "
				strsql += "  PBILLDETL.IT_CODE,MEDDESC.ITC_DESC , PBILLDETL.ITD_EXPDATE  ,PBILLDETL.ITC_BATCHNO ,PBILLDETL.BDN_QTY ,PBILLDETL.BDN_AMOUNT,PBILLDETL.BMN_SALETAX,PHAPARAM.PHC_TINNUMBER , "
				strsql += "  PBILLDETL.BMN_CESS, PBILLDETL.TXN_SALPER,DOCTOR.DOC_NAME ,DEPARTMENT.DPC_DESC ,SALUTATION.SAC_ALIAS,PBILLMAST.PTC_SEX,PATTYPE.PTC_DESC,PBILLMAST.BMC_CACR          "
				strsql += "  from pbillmast,pbilldetl,MEDDESC,salutation,doctor,department,pattype,bed,PHAPARAM   "
				strsql += "where  ( MEDDESC.IT_CODE = PBILLDETL.IT_CODE ) and SALUTATION.SA_CODE =PBILLMAST.SA_CODE  and  DOCTOR.DO_CODE =PBILLMAST.DO_CODE  "
				' The (+) makes BED an outer join, so a bill with no matching bed still prints,
				' with BDC_NO null.
				strsql += "and DEPARTMENT.DP_CODE  =DOCTOR.DT_CODE  and PATTYPE.PT_CODE =PBILLMAST.BMC_PTCODE  and BED.BD_CODE(+) =PBILLMAST.BD_CODE  and "
				strsql += "PBILLDETL.BMC_SLNO =PBILLMAST.BMC_SLNO  and  PBILLMAST.BMC_SLNO =? and PHAPARAM.OU_CODE =? "

				oCom.CommandText = strsql
				' OleDb binds "?" by position, so bmcslno must be added before oucode to match
				' BMC_SLNO = ? then OU_CODE = ?.
				oCom.Parameters.AddWithValue("?", If(bmcslno, String.Empty))
				oCom.Parameters.AddWithValue("?", If(oucode, String.Empty))
				Using otrdr As OleDbDataReader = oCom.ExecuteReader()
					otable.Load(otrdr)
				End Using

				Return otable
			Catch ex As Exception
				oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
				Return Nothing
			Finally
				oCom.Dispose()
				oCon.Dispose()
			End Try
		End Function

		''' <summary>
		''' Lists active common-medicine sets for the session HoCode whose description contains
		''' prodesc, ordered by description. Returns Nothing on failure, including when the HoCode
		''' session value is missing, because the ToString call then throws inside the Try.
		''' </summary>
		Public Function PB_CommonMedicine(ByVal prodesc As String, ByVal usercode As String) As DataTable
			Dim oAppSettings As New AppSettings
			Dim oCon As OleDbConnection
			Dim oCom As New OleDb.OleDbCommand
			Dim otable As DataTable
			Dim strsql As String = ""
			oCon = New OleDbConnection()

			otable = New DataTable

			Try
				oCon.ConnectionString = oAppSettings.GetConnectionString
				oCon.Open()
				oCom.Connection = oCon

				strsql = "Select Co_Code,Coc_Desc From Commonmedicinemast Where Coc_Status = 'Y' "
				strsql = strsql & "And Coc_Desc Like ? "
				strsql = strsql & "And Coc_mhcode = '" & HttpContext.Current.Session("HoCode").ToString & "' "
				strsql = strsql & "Order By Coc_Desc"

				oCom.CommandText = strsql
				' The search text is wrapped for a contains match: "para" becomes "%para%". A null
				' prodesc concatenates to "%%", which matches every non-null description.
				oCom.Parameters.AddWithValue("?", "%" & prodesc & "%")

				Using otrdr As OleDbDataReader = oCom.ExecuteReader()
					otable.Load(otrdr)
				End Using

				Return otable
			Catch ex As Exception
				oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
				Return Nothing
			Finally
				oCom.Dispose()
				oCon.Dispose()
			End Try
		End Function

		''' <summary>
		''' Expands a common-medicine code into its item lines with price, pack, tax, GST and
		''' category data, plus scheme coverage columns when scCode is given. The result always has
		''' the same column names, whichever branch builds the select list.
		''' </summary>
		Public Function PB_CommonMedicineDetail(ByVal cocode As String, ByVal oucode As String, ByVal scCode As String, ByVal ipNo As String) As DataTable
			Dim oAppSettings As New AppSettings
			Dim oCon As OleDbConnection
			Dim oCom As New OleDb.OleDbCommand
			Dim otable As DataTable
			Dim strsql As String = ""
			oCon = New OleDbConnection()

			otable = New DataTable

			Try
				oCon.ConnectionString = oAppSettings.GetConnectionString
				oCon.Open()
				oCom.Connection = oCon

				strsql = "select IT_CODE,CON_QTY from COMMONMEDICINEDETL where CO_CODE = ? "

				' Medtype concatenates one letter per flag set to 'Y': hazardous H, high value V,
				' high risk R, controlled drug C. An item that is only hazardous and high risk
				' gives "HR"; an item with no flags gives an empty value.
				strsql = "Select Meddesc.It_Code, Meddesc.Itc_Desc, Medcategory.Mcc_Stockable, Medcategory.Mcc_Alias, Nvl(Meddesc.Itn_Mrp,0) Itn_Mrp, Nvl(Meddesc.Itn_Strip,1) Itn_Strip, Nvl(Meddesc.Itn_Pack,1) Itn_Pack, Nvl(Meddesc.Tx_Code,'') Tx_Code, Nvl(Tax.Txc_Desc,'') Txc_Desc, Nvl(Tax.Txn_Salper,0) Txn_Salper,Nvl(Tax.TXN_CESSPER,0) Cessperc, Nvl(Itn_Sgstper,0) Itn_Sgstper, Nvl(Itn_Cgstper,0) Itn_Cgstper, Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp, Nvl(Meddesc.Itc_Defsaletype,'N') Itc_Defsaletype, Nvl(Meddesc.Itc_Breakable,'N') Itc_Breakable, Nvl(Meddesc.Itn_Breakqty,1) Itn_Breakqty, Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd, Nvl(Commonmedicinedetl.Con_Qty,1) Pend_Qty, Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype, "
				If scCode <> "" Then
					If ipNo = "" Then
						strsql = strsql & "Nvl(Schememedicine.Sc_Status,'N') Sc_Status,Nvl(Schememedicine.Sc_Code,'') Sc_Code, Nvl(Schememedicine.Ins_Approvalreq,'N') Ins_Approvalreq "
					Else
						' For an inpatient (ipNo not empty), a non-null Smc_Ipappovalreq takes
						' precedence; otherwise Ins_Approvalreq is used, and 'N' if that is also
						' null.
						strsql = strsql & "Nvl(Schememedicine.Sc_Status,'N') Sc_Status,Nvl(Schememedicine.Sc_Code,'') Sc_Code, Nvl(Smc_Ipappovalreq,Nvl(Schememedicine.Ins_Approvalreq,'N')) Ins_Approvalreq "
					End If
				Else
					' With no scheme, constant columns keep the shape of the result the same, so
					' callers can read Sc_Status, Sc_Code and Ins_Approvalreq in every case.
					strsql = strsql & "'N' Sc_Status,'' Sc_Code,'N' Ins_Approvalreq "
				End If
				strsql = strsql & "From Meddesc,   Medcategory,   Commonmedicinedetl,   Tax "

				' Schememedicine is added to the FROM list only when a scheme is given, matching
				' the scheme columns and join conditions added in the other scCode branches.
				If scCode <> "" Then
					strsql = strsql & ",Schememedicine "
				End If

				' The In clause holds one placeholder, so exactly one bound value is compared
				' against Co_Code.
				strsql = strsql & "Where Commonmedicinedetl.Co_Code In (?) " _
					& "And Meddesc.Tx_Code                     = Tax.Tx_Code(+) " _
					& "And Medcategory.Mc_Code                 = Meddesc.Mc_Code " _
					& "And Meddesc.It_Code                     = Commonmedicinedetl.It_Code " _
					& "And Commonmedicinedetl.Con_Mhcode       = '" & HttpContext.Current.Session("HoCode").ToString & "' "
				' This parameter is added before the optional scheme parameter because its
				' placeholder comes first in the SQL. Adding parameters before CommandText is set
				' is fine, since binding happens at execution.
				oCom.Parameters.AddWithValue("?", If(cocode, String.Empty))

				If scCode <> "" Then
					' The (+) markers make Schememedicine an outer join, with the scheme code and
					' HoCode conditions applied inside it. Items not covered by the scheme still
					' appear, with null scheme fields that the Nvl calls above turn into 'N' or an
					' empty value.
					strsql = strsql & "And Meddesc.It_Code = Schememedicine.It_Code(+) " _
					& "And Schememedicine.Sc_Code(+) = ? " _
					& "And Schememedicine.Scc_Mhcode(+) = '" & HttpContext.Current.Session("HoCode") & "' "
					oCom.Parameters.AddWithValue("?", scCode)
				End If

				oCom.CommandText = strsql

				Using otrdr As OleDbDataReader = oCom.ExecuteReader()
					otable.Load(otrdr)
				End Using

				Return otable
			Catch ex As Exception
				oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
				Return Nothing
			Finally
				oCom.Dispose()
				oCon.Dispose()
			End Try
		End Function

End Class
