' Builds and runs one Oracle query that returns the discharge-bill lines of a single bill serial
' number: one row per billing category, plus package rows, each repeating the patient, admission,
' doctor, customer and bill-total columns. Two hospital-level flags are read first, keyed by the
' session's HoCode: the payroll flag decides whether an employee name is looked up, and the
' tax-slab flag changes how room rent is shown. With SplitBill "Y", category amounts are rebuilt
' from the individual charge tables with diet categories left out. Otherwise they come from the
' stored detail totals, with optional room-rent rows, refund rows and package rows. The outer
' query sums amounts per heading and sorts by heading order and name, and any failure is logged
' and returns Nothing.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports FentaVo.Sysatro.CAS.Core

Partial Public Class IpDischargeBillDAL


	''' <summary>
	''' Fetches the Discharge Bill Header Information of a given Patient Discharge Bill.
	''' </summary>
	''' <param name="slno">
	''' The Primary Key of the DisBillmast Table that identifies a Bill of a given Patient.
	''' </param>
	''' <param name="topUp">Passes as "TC" in case of Top up Allocation of copayment.
	''' </param>
	''' <returns>DataTable containing the Bill Details of the specified Bill.</returns>
	''' <remarks>
	''' Values for the following columns are fetched at the Header level from the respective tables:
	''' <para>
	''' DM_NO : Disbillmast.Dm_No
	''' </para>
	''' <para>
	''' DMD_DATE : Disbilldetl.Dmd_Date
	''' </para>
	''' <para>
	''' DMC_CACR : Disbillmast.Dmc_Cacr
	''' </para>
	''' <para>
	''' GROSS : Disbilldetl.Dsn_Service+Dsn_Room+Dsn_Surgery+Dsn_Nursing+Dsn_Visit+Dsn_Other+Dsn_Packageamt
	''' </para>
	''' <para>
	''' NET : GROSS - Disbilldetl.Dsn_Discount
	''' </para>
	''' <para>
	''' IP_NO : Disbilldetl.Ip_No
	''' </para>
	''' <para>
	''' PT_NO : Disbillmast.Pt_No
	''' </para>
	''' <para>
	''' PTNAME : Patient.Ptc_Ptname
	''' </para>
	''' <para>
	''' PTDESC : Pattype.Ptc_Desc
	''' </para>
	''' <para>
	''' PTC_PTNAME : Ipadmiss.Ptc_Ptname
	''' </para>
	''' <para>
	'''	AGE : Ipadmiss.Ptn_Yearage\Ptn_Monthage\Ptn_Dayage
	''' </para>
	''' <para>
	''' PTC_SEX : Ipadmiss.Ptc_Sex
	''' </para>
	''' <para>
	''' SA_CODE : Ipadmiss.Sa_Code
	''' </para>
	''' <para>
	''' PTC_LOADD1 : Ipadmiss.Ptc_Loadd1
	''' </para>
	''' <para>
	''' PTC_LOADD2 : Ipadmiss.Ptc_Loadd2
	''' </para>
	''' <para>
	''' PTC_LOADD3 : Ipadmiss.Ptc_Loadd3
	''' </para>
	''' <para>
	''' PTC_LOADD4 : Ipadmiss.Ptc_Loadd4
	''' </para>
	''' <para>
	''' CU_CODE : Disbillmast.Cu_Code
	''' </para>
	''' <para>
	''' MRET : Zero
	''' </para>
	''' <para>
	''' PEND : Disbillmast.Dmn_Part
	''' </para>
	''' <para>
	''' ADV : Disbillmast.Dmn_Advance
	''' </para>
	''' <para>
	''' IPD_DATE : Ipadmiss.Ipd_Date
	''' </para>
	''' <para>
	''' DSN_DISCOUNT : Disbilldetl.Dsn_Discount
	''' </para>
	''' <para>
	''' IPD_PART : Ipadmiss.Ipd_Part
	''' </para>
	''' <para>
	''' DMC_TYPE : Disbillmast.Dmc_Type
	''' </para>
	''' <para>
	''' PC_CODE : Disbilldetl.Pc_Code
	''' </para>
	''' <para>
	''' DISVOCH : Zero
	''' </para>
	''' <para>
	''' DISVOCR : Zero
	''' </para>
	''' <para>
	''' DMN_PTPAYABLE : Disbillmast.Dmn_Finalptpayable
	''' </para>
	''' <para>
	''' DMN_CREDIT : Disbillmast.Dmn_Finalcredit
	''' </para>
	''' <para>
	''' RPN_TOTCOPAYMENT : Disbillmast.Rpn_Totcopayment
	''' </para>
	''' <para>
	''' DSN_NOTINSURED : Disbilldetl.Dsn_Notinsured
	''' </para>
	''' <para>
	''' INS_SLNO : Ipadmiss.Ins_Slno
	''' </para>
	''' <para>
	''' IPD_DISC : Ipadmiss.Ipd_Disc
	''' </para>
	''' <para>
	''' SC_CODE : Ipadmiss.Sc_Code
	''' </para>
	''' <para>
	''' DMN_ADVANCECR : Disbillmast.Dmn_Advancecr
	''' </para>
	''' <para>
	''' DMN_ADVANCECH : Disbillmast.Dmn_Advancech
	''' </para>
	''' <para>
	''' DMN_SERVICETAX : Disbillmast.Dmn_Servicetax
	''' </para>
	''' <para>
	''' PTC_LOPHONE : Ipadmiss.Ptc_Lophone
	''' </para>
	''' <para>
	''' SAC_DESC : Salutation.Sac_Desc
	''' </para>
	''' <para>
	''' CURRANCY : Hospital.Currancy
	''' </para>
	''' <para>
	''' BDNO : Bed.Bdc_No
	''' </para>
	''' <para>
	''' DO_CODE : Disbillmast.Do_Code
	''' </para>
	''' <para>
	''' DONAME : Doctor.Doc_Name
	''' </para>
	''' <para>
	''' DEP : Department.Dpc_Desc
	''' </para>
	''' <para>
	''' US_CODE : Disbillmast.Us_Code
	''' </para>
	''' <para>
	''' DMC_DESC : Disbillmast.Dmc_Desc
	''' </para>
	''' <para>
	''' IPC_MLC : Ipadmiss.Ipc_Mlc
	''' </para>
	''' <para>
	''' PT_CODE : Ipadmiss.Pt_Code
	''' </para>
	''' <para>
	''' HD_NAME : Disbillheadmast.Hd_Name
	''' </para>
	''' <para>
	''' HD_CODE : Disbillheadmast.Hd_Code
	''' </para>
	''' <para>
	''' HD_ORDER : Disbillheadmast.Hd_Order
	''' </para>
	''' <para>
	''' PTPAY : Disbilldetl.Dsn_Ptpayable
	''' </para>
	'''<para>
	''' COPAY : Disbillmast.Rpn_Totcopayment 
	''' </para>
	'''<para>
	''' CREDIT : Disbillmast.Dmn_Credit 
	''' </para>
	'''<para>
	''' SALESTAXCH : Disbillmast.Dmn_Salestaxch 
	''' </para>
	'''<para>
	''' SALESTAXCR : Disbillmast.Dmn_Salestaxcr 
	''' </para>
	'''<para>
	''' CESSCH : Disbillmast.Dmn_Cessch 
	''' </para>
	'''<para>
	''' CESSCR : Disbillmast.Dmn_Cesscr 
	''' </para>
	'''<para>
	''' PACKAGEAMT : Disbillmast.Dmn_Packageamt
	'''</para>
	''' </remarks>
	Public Function SearchResult(ByVal slno As String, Optional ByVal topUp As String = "", Optional ByVal sPrint As String = "N", Optional ByVal sHideDisbillHead As String = "N", Optional ByVal bBystander As Boolean = False, Optional ByVal SplitBill As String = "N") As DataTable
		' Supplies the connection string before the connection opens and, in the Catch block, the
		' text-file logger that records any failure of this method.
		Dim oAppSett As New AppSettings
		Dim oConn As New OleDbConnection
		' A single command object runs every statement in turn: the payroll flag, the tax-slab
		' flag, the optional diet-category lookup and finally the bill query. Each step overwrites
		' CommandText, so a step must finish reading its result before the next assignment.
		Dim oCmd As New OleDbCommand
		Dim sSQL As String
		' Receives the final result set; it is returned as loaded, so an unknown serial number
		' gives an empty table rather than Nothing.
		Dim dtHeader As New DataTable
		' Filled only on the SplitBill path, where it holds the diet category codes used to decide
		' whether the diet exclusion filter is added.
		Dim dtPCode As New DataTable
		sSQL = ""
		' Both flags start as "N" and are replaced by the parameter lookups below; only an exact
		' "Y" turns on the taxable room split or the employee-name subquery.
		Dim strDoTaxLink As String = "N"
		Dim sOpPayrollYn As String = "N"
		' Every apostrophe in the serial number is doubled because the value is pasted between
		' single quotes in many WHERE clauses; for example 12'3 becomes 12''3, which Oracle reads
		' back as the literal 12'3.
		slno = Replace(slno, "'", "''")
		Try

			' The connection stays open for every statement below and is closed after the final
			' load or disposed in Finally if anything throws.
			oConn.ConnectionString = oAppSett.GetConnectionString()
			oConn.Open()
			oCmd.Connection = oConn

			' Reads the payroll switch for the current hospital; Nvl turns a null setting into
			' "N". Concatenating a missing session value with & yields an empty code, so the
			' lookup then finds no row.
			sSQL = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
			oCmd.CommandText = sSQL
			' The flag is compared only with "Y" further down; any other value, including an empty
			' one from a missing row, makes Empname an empty literal in every branch.
			sOpPayrollYn = CStr(oCmd.ExecuteScalar())

			'Retrive ip_taxwithslab value (Y or N)
			sSQL = "Select Nvl(Ipparam.Ipc_Taxwithslab,'N') Ipc_Taxwithslab From Ipparam Where Mh_Code = '" & HttpContext.Current.Session("HoCode").ToString().Trim & "'"
			oCmd.CommandText = sSQL
			' The result is assigned through Visual Basic's implicit conversion; a "Y" switches on
			' separate taxable room-rent rows and drops zero-gross categories in the non-split
			' query.
			strDoTaxLink = oCmd.ExecuteScalar
			' The SplitBill path recomputes every category amount from the underlying charge rows
			' instead of using the stored detail totals. It ignores topUp, sHideDisbillHead and
			' bBystander, and always joins the customer on Cu_Code.
			If SplitBill = "Y" Then
				Dim sDietPcSQL As String
				' Collects the category codes of the two diet product descriptions held in
				' Dietparam, one for the patient diet and one for the bystander diet, through
				' their product groups. The same text is reused below as a NOT IN subquery.
				sDietPcSQL = "Select Pc_Code "
				sDietPcSQL = sDietPcSQL & "From ( "
				sDietPcSQL = sDietPcSQL & "Select Progroup.Pc_Code "
				sDietPcSQL = sDietPcSQL & "From Dietparam,Progroup,Prodescription "
				sDietPcSQL = sDietPcSQL & "Where Dietparam.Dpc_Ptdietpdcode = Prodescription.Pd_Code "
				sDietPcSQL = sDietPcSQL & "And Prodescription.Pg_Code = Progroup.Pg_Code "
				sDietPcSQL = sDietPcSQL & "Union All "
				sDietPcSQL = sDietPcSQL & "Select Progroup.Pc_Code "
				sDietPcSQL = sDietPcSQL & "From Dietparam,Progroup,Prodescription "
				sDietPcSQL = sDietPcSQL & "Where Dietparam.Dpc_Bystanddietpdcode = Prodescription.Pd_Code "
				sDietPcSQL = sDietPcSQL & "And Prodescription.Pg_Code = Progroup.Pg_Code) "
				oCmd.CommandText = sDietPcSQL
				' The Using block closes the reader before the command is reused; an open reader
				' on the same connection would stop the next ExecuteReader.
				Using DrProdGrp As OleDbDataReader = oCmd.ExecuteReader
					dtPCode.Load(DrProdGrp)
				End Using
				Dim bProdGroupExists As Boolean = False
				Dim sProdGrp As String
				Dim i As Integer
				' The loop only records whether at least one non-empty code exists. Null codes
				' become "" through IIf and are ignored, so a lookup returning only nulls or no
				' rows leaves the exclusion filter off.
				If dtPCode.Rows.Count > 0 Then
					For i = 0 To dtPCode.Rows.Count - 1
						sProdGrp = IIf(IsDBNull(dtPCode.Rows(i).Item("Pc_Code")), "", dtPCode.Rows(i).Item("Pc_Code"))
						If sProdGrp <> "" Then
							bProdGroupExists = True
						End If
					Next
				End If
				' The outer select sums Gross, Net, Discount, Dsn_Notinsured, Ptpay, Tottax and
				' Copaytax across the union below. Every other column is grouped, so all rows of
				' one category collapse into one line, while header columns repeat unchanged on
				' each line.
				sSQL = "Select Slno,Pcn_Order,Initcap(Pcc_Desc) Pcc_Desc,Dm_No,Dmd_Date,Dmc_Cacr,Sum(Gross) Gross,Sum(Net) Net,Ip_No,Pt_No, " & _
					"Ptname,Ptdesc,Ptc_Ptname,Age,Ptc_Sex,Sa_Code,Ptc_Loadd1,Ptc_Loadd2,Ptc_Loadd3,Ptc_Loadd4,Cu_Code,Mret,Pend,Adv,Ipd_Date, " & _
					"Sum(Discount) Dsn_Discount,Ipd_Part,Dmc_Type,Pc_Code,Disvoch,Disvocr,Dmn_Ptpayable,Dmn_Credit,Rpn_Totcopayment, " & _
					"Sum(Dsn_Notinsured) Dsn_Notinsured,Ins_Slno,Ipd_Disc,Sc_Code,Dmn_Advancecr,Dmn_Advancech,Dmn_Servicetax,Ptc_Lophone, " & _
					"Sac_Desc,Currancy,Bdno,Do_Code,Doname,Dep,Us_Code,Dmc_Desc,Ipc_Mlc,Pt_Code,Initcap(Hd_Name) Hd_Name,Hd_Code,Hd_Order, " & _
					"Sum(Ptpay) Ptpay,Copay,Credit,Salestaxch,Salestaxcr,Cessch,Cesscr,Packageamt,Dmc_Cancel,Sum(Tottax) Tottax,Sum(Copaytax) Copaytax, " & _
					"Cuc_Gstin,Cuc_Name,Cuc_Add1,Cuc_Add2,Ptc_Mobile,Dmn_Taxsplit1ch,Dmn_Taxsplit2ch,Dmn_Taxsplit1cr,Dmn_Taxsplit2cr,Usc_Name,Cnc_Desc, " & _
					"Scc_Desc,Summprintcopy,Detailprintcopy,Dmc_Insclaim,Dmc_Multicreditdisbill,Dmc_Sendforapproval,Dmc_Empcode,Dmc_Staffcredit, " & _
					"Empname,Roomcategory,Nsc_Desc "
				sSQL = sSQL & "From ( "
				' DetailBill is a WITH clause placed inside the inline view. Each branch yields
				' one charge row with the same thirteen columns: serial, IP number, category code,
				' rate, non-insured, copay, patient-payable, gross, discount, net, total tax and
				' its ch/cr split.
				sSQL = sSQL & "With DetailBill As ( "
				' Service charges: gross is quantity times rate and net is gross minus the
				' discount. For example, qty 3 at 200 with a 50 discount gives Gross 600 and Net
				' 550.
				sSQL = sSQL & "Select Patservice.Dmc_Slno,Patservice.Ip_No,Progroup.Pc_Code,Nvl(Patservice.Svn_Rate,0) Rate, "
				' Rpc_Scheme decides who pays. With "N" (or null), the net amount is non-insured
				' and patient-payable, and copay is 0. With "Y", non-insured is 0 and both copay
				' and patient-payable equal the row's copayment, so the 550 line with a 100 copay
				' gives Ptpay 100.
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),0)) Noninsurd, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patservice.Ip_Copayment,0),0)) Copay, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),Nvl(Patservice.Ip_Copayment,0))) Ptpay, "
				sSQL = sSQL & "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Gross,(Nvl(Svn_Disamt,0)) Discount, "
				sSQL = sSQL & "(((Nvl(Patservice.Svn_Rate,0) * Nvl(Patservice.Svn_Qty,0) - Nvl(Svn_Disamt,0)) )) Net, (Nvl(Svn_Tottaxch,0) + Nvl(Svn_Tottaxcr,0)) Tottax, Nvl(Svn_Tottaxch,0) Tottaxch,Nvl(Svn_Tottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Patservice,Progroup,Prodescription "
				sSQL = sSQL & "Where Patservice.Pd_Code = Prodescription.Pd_Code "
				sSQL = sSQL & "And Prodescription.Pg_Code = Progroup.Pg_Code "
				' The diet categories are subtracted here and in the bill and room-rent branches
				' by embedding the lookup query itself, not the codes read into dtPCode, so the
				' database evaluates the list again.
				If bProdGroupExists = True Then
					sSQL = sSQL & "And Progroup.Pc_Code Not In (" & sDietPcSQL & ") "
				End If
				' Rows tied to a package code are left out, because package amounts come through
				' the package rows further down. Cancelled service rows are also skipped.
				sSQL = sSQL & "And Nvl(Patservice.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patservice.Svc_Cancel,'N') = 'N' "
				' Every DetailBill branch filters on the same serial number, so the CTE only holds
				' charges for this one bill.
				sSQL = sSQL & "And Patservice.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "Union All "
				' Visit charges have no product group, so they take the category code configured
				' in Ipparam.Ipc_Vscode for the session hospital; they match Disbilldetl only if
				' that category appears on the bill. Gross is the visit rate and net subtracts the
				' visit discount.
				sSQL = sSQL & "Select Patvisit.Dmc_Slno,Patvisit.Ip_No,Ipparam.Ipc_Vscode,Nvl(Patvisit.Vsn_Rate,0) Rate, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),0)) Noninsurd, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patvisit.Vsn_Copayment,0),0)) Copay,"
				sSQL = sSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),Nvl(Patvisit.Vsn_Copayment,0)) Ptpay, "
				sSQL = sSQL & "Nvl(Patvisit.Vsn_Rate,0) Gross,Nvl(Patvisit.Vsn_Disamt,0) Discount, "
				sSQL = sSQL & "(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)) Net, (Nvl(Vsn_Tottaxch,0) + Nvl(Vsn_Tottaxcr,0)) Tottax, Nvl(Vsn_Tottaxch,0) Tottaxch,Nvl(Vsn_Tottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Patvisit,Ipparam,Visitype "
				sSQL = sSQL & "Where Visitype.Vs_Code = Patvisit.Vs_Code "
				sSQL = sSQL & "And Ipparam.Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' "
				sSQL = sSQL & "And Ipparam.Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' "
				sSQL = sSQL & "And Nvl(Patvisit.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patvisit.Vsc_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Patvisit.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "Union All "
				' Pharmacy or item bills linked to this discharge bill. The category comes through
				' product description and group, and the non-insured and patient amounts use the
				' stored line net Bmn_Netamt rather than a recomputed value.
				sSQL = sSQL & "Select Billmast.Dmc_Slno,Billmast.Ip_No,Progroup.Pc_Code,Nvl(Billdetl.Pdn_Rate,0) Rate, "
				sSQL = sSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),0) Noninsurd, "
				' For scheme lines, copay adds the line's copayment and deductible; for example,
				' 80 plus 20 gives Copay 100 and Ptpay 100, while Noninsurd stays 0.
				sSQL = sSQL & "Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0),0) Copay, "
				sSQL = sSQL & "Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)),Nvl(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0)) Ptpay, (Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) Gross,(Nvl(Billdetl.Bmn_Disamt,0)) Discount, "
				sSQL = sSQL & "(((Nvl(Billdetl.Pdn_Rate,0) * Nvl(Billdetl.Pdn_Qty,0) - Nvl(Billdetl.Bmn_Disamt,0)) )) Net, Nvl(Bdn_Tottaxch,0) + Nvl(Bdn_Tottaxcr,0) Tottax, Nvl(Bdn_Tottaxch,0) Tottaxch,Nvl(Bdn_Tottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Billdetl,Billmast,Progroup,Prodescription "
				sSQL = sSQL & "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno "
				sSQL = sSQL & "And Billdetl.Pd_Code = Prodescription.Pd_Code "
				sSQL = sSQL & "And Prodescription.Pg_Code = Progroup.Pg_Code "
				' A bill line is kept if it carries no package code, or if both the line and its
				' bill header carry one. A packaged line under an unpackaged header is excluded.
				sSQL = sSQL & "And (Nvl(Billdetl.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "Or (Billdetl.Pk_Code Is Not Null "
				sSQL = sSQL & "And Billmast.Pk_Code Is Not Null)) "
				sSQL = sSQL & "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' "
				If bProdGroupExists = True Then
					sSQL = sSQL & "And Progroup.Pc_Code Not In (" & sDietPcSQL & ") "
				End If
				sSQL = sSQL & "And Billmast.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "Union All "
				' Room rent: gross is days times daily amount and net subtracts the rent discount.
				' For example, 4 days at 1500 with no discount gives Gross and Net 6000; the
				' category comes straight from Disrmrentdetl.Pc_Code.
				sSQL = sSQL & "Select Disrmrentdetl.Dmc_Slno,Disrmrentdetl.Ip_No,Disrmrentdetl.Pc_Code,Nvl(Disrmrentdetl.Rdn_Amount,0) Rate, Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) - Nvl(Rdn_Disamt,0),0) Noninsurd, Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Rdn_Copayamt,0),0) Copay, Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) - Nvl(Rdn_Disamt,0),Nvl(Rdn_Copayamt,0)) Ptpay, Nvl(Disrmrentdetl.Rdn_Days,0) * Nvl(Disrmrentdetl.Rdn_Amount,0) Gross, "
				sSQL = sSQL & "Nvl(Disrmrentdetl.Rdn_Disamt,0) Discount,(Nvl(Disrmrentdetl.Rdn_Days,0) * Nvl(Disrmrentdetl.Rdn_Amount,0)) - Nvl(Disrmrentdetl.Rdn_Disamt,0) Net, Nvl(Rdn_Tottaxch,0) + Nvl(Rdn_Tottaxcr,0) Tottax, Nvl(Rdn_Tottaxch,0) Tottaxch,Nvl(Rdn_Tottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Disrmrentdetl,Rmall "
				' Rent rows are matched to room allotments on slot, IP number and occupant type,
				' and allotments carrying a package code are dropped.
				sSQL = sSQL & "Where Rmall.Rm_Slno = Disrmrentdetl.Rm_Slno "
				sSQL = sSQL & "And Rmall.Ip_No = Disrmrentdetl.Ip_No "
				sSQL = sSQL & "And Rmall.Rmc_Occupby = Disrmrentdetl.Rmc_Occupby "
				sSQL = sSQL & "And Nvl(Rmall.Pk_Code,'N') = 'N' "
				If bProdGroupExists = True Then
					sSQL = sSQL & "And Disrmrentdetl.Pc_Code Not In (" & sDietPcSQL & ") "
				End If
				sSQL = sSQL & "And Disrmrentdetl.Dmc_Slno = '" & slno & "' "
				' Rent lines whose days times amount is zero or negative are dropped, so a
				' zero-day allotment adds no row.
				sSQL = sSQL & "And (Nvl(Rdn_Days,0) * Nvl(Rdn_Amount,0)) > 0 "
				sSQL = sSQL & "Union All "
				' Operation charge of each surgery, filed under the category configured as
				' Ipparam.Ipc_Oper. Its own scheme flag Srn_Operscheme, not Rpc_Scheme, selects
				' between net and copay in the same way as the service branch.
				sSQL = sSQL & "Select Patsurgery.Dmc_Slno,Patsurgery.Ip_No,Ipparam.Ipc_Oper Pc_Code,Nvl(Srn_Operation,0) Rate, "
				sSQL = sSQL & "(Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)),0)) Noninsurd, "
				sSQL = sSQL & "(Decode(Nvl(Srn_Operscheme,'N'),'Y',Nvl(Srn_Opercopayamt,0),0)) Copay,"
				sSQL = sSQL & "(Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)),Nvl(Srn_Opercopayamt,0))) Ptpay, "
				sSQL = sSQL & "Nvl(Srn_Operation,0) Gross,Nvl(Patsurgery.Srn_Operdis,0) Discount,(Nvl(Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0)) Net, Nvl(Srn_Opertottaxch,0) + Nvl(Srn_Opertottaxcr,0) Tottax, Nvl(Srn_Opertottaxch,0) Tottaxch,Nvl(Srn_Opertottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Patsurgery,Ipparam "
				sSQL = sSQL & "Where Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "And Ipparam.Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' "
				sSQL = sSQL & "And Patsurgery.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "Union All "
				' Theatre charge of the same surgery rows, filed under Ipparam.Ipc_Ther and driven
				' by Srn_Therscheme. A single surgery therefore contributes one operation row and
				' one theatre row.
				sSQL = sSQL & "Select Patsurgery.Dmc_Slno,Patsurgery.Ip_No,Ipparam.Ipc_Ther Pc_Code,Nvl(Srn_Theater,0) Rate, "
				sSQL = sSQL & "(Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),0)) Noninsurd, "
				sSQL = sSQL & "(Decode(Nvl(Srn_Therscheme,'N'),'Y',Nvl(Srn_Thercopayamt,0),0)) Copay, "
				sSQL = sSQL & "(Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),Nvl(Srn_Thercopayamt,0))) Ptpay, "
				sSQL = sSQL & "Nvl(Srn_Theater,0) Gross,Nvl(Srn_Theardis,0) Discount,(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)) Net, Nvl(Srn_Theattottaxch,0) + Nvl(Srn_Theattottaxcr,0) Tottax, Nvl(Srn_Theattottaxch,0) Tottaxch,Nvl(Srn_Theattottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Patsurgery,Ipparam "
				sSQL = sSQL & "Where Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "And Ipparam.Mh_Code = '" & HttpContext.Current.Session("HoCode") & "' "
				sSQL = sSQL & "And Patsurgery.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "Union All "
				' Itemised surgery detail lines carry their own category code. Gross is Srn_Amount
				' and net subtracts Srn_Discount; both the surgery header and the detail line must
				' be uncancelled.
				sSQL = sSQL & "Select Patsurgery.Dmc_Slno,Patsurgery.Ip_No,Patsurdetl.Pc_Code,Nvl(Patsurdetl.Srn_Amount,0) Rate, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),0)) Noninsurd, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurdetl.Rpn_Copayment,0),0)) Copay, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),Nvl(Patsurdetl.Rpn_Copayment,0))) Ptpay, "
				sSQL = sSQL & "Nvl(Patsurdetl.Srn_Amount,0) Gross,Nvl(Patsurdetl.Srn_Discount,0) Discount, "
				sSQL = sSQL & "Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0) Net, Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tottax, Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Patsurdetl,Patsurgery "
				sSQL = sSQL & "Where Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno "
				sSQL = sSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Patsurgery.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "Union All "
				' Other surgery items treat Pdn_Amount as already net, so gross adds the discount
				' back. For example, amount 900 with discount 100 gives Gross 1000, Net 900 and
				' Discount 100.
				sSQL = sSQL & "Select Patsurgery.Dmc_Slno,Patsurgery.Ip_No,Progroup.Pc_Code,Nvl(Patsurother.Srn_Rate,0) Rate, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),0)) Noninsurd, "
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patsurother.Rpn_Copayment,0),0)) Copay,"
				sSQL = sSQL & "(Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),Nvl(Patsurother.Rpn_Copayment,0))) Ptpay, Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0) Gross, "
				sSQL = sSQL & "Nvl(Patsurother.Srn_Discount,0) Discount,Nvl(Patsurother.Pdn_Amount,0) Net, Nvl(Psn_Tottaxch,0) + Nvl(Psn_Tottaxcr,0) Tottax, Nvl(Psn_Tottaxch,0) Tottaxch,Nvl(Psn_Tottaxcr,0) Tottaxcr "
				sSQL = sSQL & "From Patsurother,Patsurgery,Prodescription,Progroup "
				sSQL = sSQL & "Where Patsurgery.Sr_Slno = Patsurother.Sr_Slno "
				sSQL = sSQL & "And Prodescription.Pd_Code = Patsurother.Pd_Code "
				sSQL = sSQL & "And Prodescription.Pg_Code = Progroup.Pg_Code "
				sSQL = sSQL & "And Nvl(Patsurgery.Pk_Code,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Nvl(Patsurother.Src_Cancel,'N') = 'N' "
				sSQL = sSQL & "And Patsurgery.Dmc_Slno = '" & slno & "' ) "
				' Category rows carry Slno 2. Pcn_Order falls back to 100 when the category order
				' is null or 0, so 0 becomes 100 and 5 stays 5.
				sSQL = sSQL & "Select 2 Slno,Decode(Nvl(Procategory.Pcn_Order,100),0,100,Nvl(Procategory.Pcn_Order,100)) Pcn_Order, "
				sSQL = sSQL & "Procategory.Pcc_Desc,Disbilldetl.Dm_No,Disbilldetl.Dmd_Date, "
				' Payment mode codes C, R and M become Cash, Credit and Complimentary; any other
				' code yields null.
				sSQL = sSQL & "Case When Disbillmast.Dmc_Cacr = 'C' Then 'Cash' When Disbillmast.Dmc_Cacr = 'R' Then 'Credit' When Disbillmast.Dmc_Cacr = 'M' Then 'Complimentary' End As Dmc_Cacr, "
				sSQL = sSQL & "DetailBill.Gross Gross,DetailBill.Net Net,Ipadmiss.Ip_No,Ipadmiss.Pt_No Pt_No,( "
				sSQL = sSQL & "Select Ptc_Ptname "
				sSQL = sSQL & "From Patient "
				sSQL = sSQL & "Where Patient.Pt_No = Ipadmiss.Pt_No) Ptname, ( "
				sSQL = sSQL & "Select Ptc_Desc "
				sSQL = sSQL & "From Pattype "
				sSQL = sSQL & "Where Pattype.Pt_Code = Ipadmiss.Pt_Code) Ptdesc, "
				sSQL = sSQL & "Initcap(Ipadmiss.Ptc_Ptname) Ptc_Ptname, "
				' Age shows the largest non-zero unit: year 45 gives "45 Y", year 0 with month 3
				' gives "3 M", and year and month both 0 give the day age with " D".
				sSQL = sSQL & "Decode(Nvl(Ipadmiss.Ptn_Yearage,0),0,Decode(Nvl(Ipadmiss.Ptn_Monthage,0),0,To_Char(Ipadmiss.Ptn_Dayage) || ' D',To_Char(Ipadmiss.Ptn_Monthage) || ' M'),To_Char(Ipadmiss.Ptn_Yearage) || ' Y') Age, "
				' Only "M" stays male; any other value, including null, is shown as "F".
				sSQL = sSQL & "Decode(Ipadmiss.Ptc_Sex,'M','M','F') Ptc_Sex, Ipadmiss.Sa_Code, "
				sSQL = sSQL & "Initcap(Ipadmiss.Ptc_Loadd1) Ptc_Loadd1, Initcap(Ipadmiss.Ptc_Loadd2) Ptc_Loadd2, "
				sSQL = sSQL & "Initcap(Ipadmiss.Ptc_Loadd3) Ptc_Loadd3, Initcap(Ipadmiss.Ptc_Loadd4) Ptc_Loadd4, "
				sSQL = sSQL & "Disbillmast.Cu_Code, "
				sSQL = sSQL & "0 Mret, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Part,0) Pend, "
				' Discount comes from the CTE row, so after grouping it is the sum of line
				' discounts for the category rather than the stored Disbilldetl discount.
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Advance,0) Adv, Ipadmiss.Ipd_Date, Detailbill.Discount, "
				' Disvoch, Disvocr and Mret are constant zero columns kept so the result has the
				' same shape as the other paths.
				sSQL = sSQL & "Ipadmiss.Ipd_Part, Disbillmast.Dmc_Type, Disbilldetl.Pc_Code, 0.00 Disvoch, "
				' Patient-payable and credit come from the final figures on the bill header,
				' aliased to the shorter names the non-split path also uses.
				sSQL = sSQL & "0.00 Disvocr, Nvl(Dmn_Finalptpayable,0) Dmn_Ptpayable, Nvl(Dmn_Finalcredit,0) Dmn_Credit, "
				sSQL = sSQL & "Nvl(Rpn_Totcopayment,0) Rpn_Totcopayment, Nvl(DetailBill.Noninsurd,0) Dsn_Notinsured, "
				sSQL = sSQL & "Ipadmiss.Ins_Slno, "
				sSQL = sSQL & "Ipadmiss.Ipd_Disc, Ipadmiss.Sc_Code, Nvl(Dmn_Advancecr,0) Dmn_Advancecr, "
				sSQL = sSQL & "Nvl(Dmn_Advancech,0) Dmn_Advancech, Nvl(Dmn_Servicetax,0) Dmn_Servicetax, Ptc_Lophone, "
				sSQL = sSQL & "Initcap(Sac_Desc) Sac_Desc, Initcap(Currancy) Currancy, ( "
				sSQL = sSQL & "Select Bdc_No "
				sSQL = sSQL & "From Bed "
				sSQL = sSQL & "Where Bd_Code = Ipadmiss.Bd_Code) Bdno, "
				sSQL = sSQL & "Disbillmast.Do_Code, "
				sSQL = sSQL & "( "
				sSQL = sSQL & "Select Doc_Name "
				sSQL = sSQL & "From Doctor "
				sSQL = sSQL & "Where Doctor.Do_Code = Disbillmast.Do_Code) Doname, "
				sSQL = sSQL & "( "
				sSQL = sSQL & "Select Initcap(Department.Dpc_Desc) "
				sSQL = sSQL & "From Doctor,Speciality,Department "
				sSQL = sSQL & "Where Department.Dp_Code = Speciality.Dp_Code "
				sSQL = sSQL & "And Speciality.Sp_Code = Doctor.Sp_Code "
				sSQL = sSQL & "And Doctor.Do_Code = Disbillmast.Do_Code) Dep, "
				sSQL = sSQL & "Disbillmast.Us_Code, Disbillmast.Dmc_Desc, "
				sSQL = sSQL & "Decode(Ipadmiss.Ipc_Mlc,'Y','MLC','') Ipc_Mlc, Ipadmiss.Pt_Code, "
				' Oracle treats '' as null and DECODE matches null to null, so a category without
				' a heading takes its own description as Hd_Name.
				sSQL = sSQL & "Decode(Nvl(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Hd_Name, "
				sSQL = sSQL & "Disbillheadmast.Hd_Code, "
				' A heading order that is null or 0 falls back to the raw category order; unlike
				' Pcn_Order above, this value has no 100 default.
				sSQL = sSQL & "Decode(Nvl(Disbillheadmast.Hd_Order,0),0,Procategory.Pcn_Order,Disbillheadmast.Hd_Order) Hd_Order, "
				sSQL = sSQL & "Nvl(DetailBill.Ptpay,0) Ptpay, Nvl(Disbillmast.Rpn_Totcopayment,0) Copay, Nvl(Disbillmast.Dmn_Credit,0) Credit, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Salestaxch,0) Salestaxch, Nvl(Disbillmast.Dmn_Salestaxcr,0) Salestaxcr, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Cessch,0) Cessch, Nvl(Disbillmast.Dmn_Cesscr,0) Cesscr, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Packageamt,0) Packageamt, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmc_Cancel,'N') Dmc_Cancel, Nvl(DetailBill.Tottax,0) Tottax, "
				' On this path Copaytax is the ch part of the line tax, and the outer query sums
				' it per category.
				sSQL = sSQL & "Nvl(DetailBill.Tottaxch,0) Copaytax, Cuc_Gstin, Cuc_Name, Cuc_Add1, Cuc_Add2, "
				sSQL = sSQL & "Ipadmiss.Ptc_Mobile, Nvl(Dmn_Taxsplit1ch,0) Dmn_Taxsplit1ch, "
				sSQL = sSQL & "Nvl(Dmn_Taxsplit2ch,0) Dmn_Taxsplit2ch, Nvl(Dmn_Taxsplit1cr,0) Dmn_Taxsplit1cr, "
				sSQL = sSQL & "Nvl(Dmn_Taxsplit2cr,0) Dmn_Taxsplit2cr, Users.Usc_Name, Ipcounter.Cnc_Desc, Schememast.Scc_Desc, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmc_Printcopy,0) Summprintcopy, Nvl(Disbillmast.Dmn_Dtlprintcopy,0) Detailprintcopy, "
				sSQL = sSQL & "Disbillmast.Dmc_Insclaim, Nvl(Disbillmast.Dmc_Multicreditdisbill,'N') Dmc_Multicreditdisbill, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmc_Sendforapproval,'N') Dmc_Sendforapproval, "
				sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit, "
				' With the payroll flag on, the name is the matching employee alias and name
				' joined by a space, found by comparing trimmed alias and employee code; otherwise
				' an empty literal keeps the column present.
				If sOpPayrollYn = "Y" Then
					sSQL = sSQL & "(Select Emc_Alias|| ' '|| Emc_Name "
					sSQL = sSQL & "From Payemploymast Employmast "
					sSQL = sSQL & "Where Trim(Emc_Alias) = Trim(Dmc_Empcode)) Empname,"
				Else
					sSQL = sSQL & "'' Empname, "
				End If
				sSQL = sSQL & "( Select Roomcategory.Rcc_Desc "
				sSQL = sSQL & "From Roomcategory "
				' The current room category is used when set, otherwise the admission's original
				' category.
				sSQL = sSQL & "Where Roomcategory.Rc_Code = Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code)) Roomcategory, ( "
				sSQL = sSQL & "Select Nsc_Desc "
				sSQL = sSQL & "From Nurstation,Bed "
				sSQL = sSQL & "Where Nurstation.Ns_Code = Bed.Ns_Code "
				sSQL = sSQL & "And Bed.Bd_Code = Ipadmiss.Bd_Code) Nsc_Desc "
				' Hospital has no join condition in this branch, and Currancy is read from it.
				sSQL = sSQL & "From Disbilldetl,Disbillmast,Procategory,Ipadmiss,Hospital,Salutation, "
				sSQL = sSQL & "Disbillheadmast,Disbillheaddetl,Customer,Ipcounter,Users,Schememast,Detailbill "
				' Each CTE charge row joins to the bill detail line of the same category, bill and
				' IP number, so a charge whose category has no Disbilldetl line on this bill does
				' not appear.
				sSQL = sSQL & "Where Disbilldetl.Pc_Code = Detailbill.Pc_Code "
				sSQL = sSQL & "And Disbillmast.Dmc_Slno = Detailbill.Dmc_Slno "
				sSQL = sSQL & "And Disbillmast.Ip_No = Detailbill.Ip_No "
				sSQL = sSQL & "And Procategory.Pc_Code = Disbilldetl.Pc_Code "
				sSQL = sSQL & "And Salutation.Sa_Code = Ipadmiss.Sa_Code "
				sSQL = sSQL & "And Disbillmast.Dmc_Slno = Disbilldetl.Dmc_Slno "
				' Customer, counter, user, scheme and heading tables are outer joined, so a bill
				' without them still returns rows with those columns null.
				sSQL = sSQL & "And Disbillmast.Cu_Code = Customer.Cu_Code(+) "
				sSQL = sSQL & "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
				sSQL = sSQL & "And Disbilldetl.Pc_Code = Procategory.Pc_Code "
				' Category to heading detail to heading master is a chain of outer joins; a
				' category not mapped to any heading keeps its row and falls back to its own name
				' and order.
				sSQL = sSQL & "And Disbillheadmast.Hd_Code (+) = Disbillheaddetl.Hd_Code "
				sSQL = sSQL & "And Disbillheaddetl.Pc_Code (+) = Procategory.Pc_Code "
				sSQL = sSQL & "And Disbilldetl.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "And Disbillmast.Cn_Code = Ipcounter.Cn_Code (+) "
				sSQL = sSQL & "And Disbillmast.Us_Code = Users.Us_Code (+) "
				sSQL = sSQL & "And Ipadmiss.Sc_Code = Schememast.Sc_Code (+) "
				' Only non-package detail lines take part here; lines with Dsc_Pkstatus "Y" are
				' reported by the package branch below.
				sSQL = sSQL & "And Nvl(Disbilldetl.Dsc_Pkstatus,'N') = 'N' "
				sSQL = sSQL & "Union All "
				' Package rows carry Slno 1, Pcn_Order 0 and Hd_Order 0, so under the final
				' ordering they come ahead of headings with a positive order. They show the
				' package description with the package amount as both gross and net.
				sSQL = sSQL & "Select 1 Slno, 0 Pcn_Order, Pkc_Desc Pcc_Desc, Disbillmast.Dm_No, Disbilldetl.Dmd_Date, "
				sSQL = sSQL & "Case When Disbillmast.Dmc_Cacr = 'C' Then 'Cash' When Disbillmast.Dmc_Cacr = 'R' Then 'Credit' When Disbillmast.Dmc_Cacr = 'M' Then 'Complimentary' End As Dmc_Cacr, "
				sSQL = sSQL & "Dsn_Packageamt Gross, Dsn_Packageamt Net, "
				sSQL = sSQL & "Ipadmiss.Ip_No, Ipadmiss.Pt_No Pt_No, ( "
				sSQL = sSQL & "Select Ptc_Ptname "
				sSQL = sSQL & "From Patient "
				sSQL = sSQL & "Where Patient.Pt_No = Ipadmiss.Pt_No) Ptname, ( "
				sSQL = sSQL & "Select Ptc_Desc "
				sSQL = sSQL & "From Pattype "
				sSQL = sSQL & "Where Pattype.Pt_Code = Ipadmiss.Pt_Code) Ptdesc, "
				sSQL = sSQL & "Initcap(Ipadmiss.Ptc_Ptname) Ptc_Ptname, "
				sSQL = sSQL & "Decode(Nvl(Ipadmiss.Ptn_Yearage,0),0,Decode(Nvl(Ipadmiss.Ptn_Monthage,0),0,To_Char(Ipadmiss.Ptn_Dayage) || ' D',To_Char(Ipadmiss.Ptn_Monthage) || ' M'),To_Char(Ipadmiss.Ptn_Yearage) || ' Y') Age, "
				sSQL = sSQL & "Decode(Ipadmiss.Ptc_Sex,'M','M','F') Ptc_Sex, Ipadmiss.Sa_Code, "
				sSQL = sSQL & "Initcap(Ipadmiss.Ptc_Loadd1) Ptc_Loadd1, Initcap(Ipadmiss.Ptc_Loadd2) Ptc_Loadd2, "
				sSQL = sSQL & "Initcap(Ipadmiss.Ptc_Loadd3) Ptc_Loadd3, Initcap(Ipadmiss.Ptc_Loadd4) Ptc_Loadd4, "
				sSQL = sSQL & "Disbillmast.Cu_Code, "
				sSQL = sSQL & "0 Mret, Nvl(Disbillmast.Dmn_Part,0) Pend, Nvl(Disbillmast.Dmn_Advance,0) Adv, "
				sSQL = sSQL & "Ipadmiss.Ipd_Date, Disbilldetl.Dsn_Discount, Ipadmiss.Ipd_Part, "
				' The package row has an empty category code, so it never merges with a category
				' row when grouped.
				sSQL = sSQL & "Disbillmast.Dmc_Type, '' Pc_Code, 0.00 Disvoch, 0.00 Disvocr, Nvl(Dmn_Finalptpayable,0) Dmn_Ptpayable, "
				sSQL = sSQL & "Nvl(Dmn_Finalcredit,0) Dmn_Credit, Nvl(Rpn_Totcopayment,0) Rpn_Totcopayment, "
				sSQL = sSQL & "Nvl(Disbilldetl.Dsn_Notinsured,0) Dsn_Notinsured, Ipadmiss.Ins_Slno, "
				sSQL = sSQL & "Ipadmiss.Ipd_Disc, Ipadmiss.Sc_Code, Nvl(Dmn_Advancecr,0) Dmn_Advancecr, "
				sSQL = sSQL & "Nvl(Dmn_Advancech,0) Dmn_Advancech, Nvl(Dmn_Servicetax,0) Dmn_Servicetax, Ptc_Lophone, "
				sSQL = sSQL & "Initcap(Sac_Desc) Sac_Desc, Initcap(Currancy) Currancy, ( "
				sSQL = sSQL & "Select Bdc_No "
				sSQL = sSQL & "From Bed "
				sSQL = sSQL & "Where Bd_Code = Ipadmiss.Bd_Code) Bdno, "
				sSQL = sSQL & "Disbillmast.Do_Code, "
				sSQL = sSQL & "( "
				sSQL = sSQL & "Select Doc_Name "
				sSQL = sSQL & "From Doctor "
				sSQL = sSQL & "Where Doctor.Do_Code = Disbillmast.Do_Code) Doname, ( "
				sSQL = sSQL & "Select Initcap(Department.Dpc_Desc) "
				sSQL = sSQL & "From Doctor,Speciality,Department "
				sSQL = sSQL & "Where Department.Dp_Code = Speciality.Dp_Code "
				sSQL = sSQL & "And Speciality.Sp_Code = Doctor.Sp_Code "
				sSQL = sSQL & "And Doctor.Do_Code = Disbillmast.Do_Code) Dep, "
				sSQL = sSQL & "Disbillmast.Us_Code, Disbillmast.Dmc_Desc, "
				sSQL = sSQL & "Decode(Ipadmiss.Ipc_Mlc,'Y','MLC','') Ipc_Mlc, Ipadmiss.Pt_Code, "
				' The heading of a package row is its package description with an empty code;
				' Ptpay here is the stored Disbilldetl patient-payable amount, not a CTE sum.
				sSQL = sSQL & "Pkc_Desc Hd_Name, '' Hd_Code, 0 Hd_Order, Nvl(Disbilldetl.Dsn_Ptpayable,0) Ptpay, "
				sSQL = sSQL & "Nvl(Disbillmast.Rpn_Totcopayment,0) Copay, Nvl(Disbillmast.Dmn_Credit,0) Credit, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Salestaxch,0) Salestaxch, Nvl(Disbillmast.Dmn_Salestaxcr,0) Salestaxcr, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Cessch,0) Cessch, Nvl(Disbillmast.Dmn_Cesscr,0) Cesscr, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmn_Packageamt,0) Packageamt, Nvl(Disbillmast.Dmc_Cancel,'N') Dmc_Cancel, Nvl(Dsn_Tottax,0) Tottax, Nvl(Dsn_Copaytaxch,0) Copaytax, Cuc_Gstin, "
				sSQL = sSQL & "Cuc_Name, Cuc_Add1, Cuc_Add2, Ipadmiss.Ptc_Mobile, Nvl(Dmn_Taxsplit1ch,0) Dmn_Taxsplit1ch, "
				sSQL = sSQL & "Nvl(Dmn_Taxsplit2ch,0) Dmn_Taxsplit2ch, Nvl(Dmn_Taxsplit1cr,0) Dmn_Taxsplit1cr, "
				sSQL = sSQL & "Nvl(Dmn_Taxsplit2cr,0) Dmn_Taxsplit2cr, Users.Usc_Name, Ipcounter.Cnc_Desc, Schememast.Scc_Desc, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmc_Printcopy,0) Summprintcopy, Nvl(Disbillmast.Dmn_Dtlprintcopy,0) Detailprintcopy, "
				sSQL = sSQL & "Disbillmast.Dmc_Insclaim, Nvl(Disbillmast.Dmc_Multicreditdisbill,'N') Dmc_Multicreditdisbill, "
				sSQL = sSQL & "Nvl(Disbillmast.Dmc_Sendforapproval,'N') Dmc_Sendforapproval, "
				sSQL = sSQL & "Dmc_Empcode, Dmc_Staffcredit, "
				If sOpPayrollYn = "Y" Then
					sSQL = sSQL & "(Select Emc_Alias|| ' '|| Emc_Name "
					sSQL = sSQL & "From Payemploymast Employmast "
					sSQL = sSQL & "Where Trim(Emc_Alias) = Trim(Dmc_Empcode)) Empname,"
				Else
					sSQL = sSQL & "'' Empname, "
				End If
				sSQL = sSQL & "( Select Roomcategory.Rcc_Desc "
				sSQL = sSQL & "From Roomcategory "
				sSQL = sSQL & "Where Roomcategory.Rc_Code = Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code)) Roomcategory, ( "
				sSQL = sSQL & "Select Nsc_Desc "
				sSQL = sSQL & "From Nurstation,Bed "
				sSQL = sSQL & "Where Nurstation.Ns_Code = Bed.Ns_Code "
				sSQL = sSQL & "And Bed.Bd_Code = Ipadmiss.Bd_Code) Nsc_Desc "
				' Package rows come straight from the bill tables and do not use the DetailBill
				' CTE.
				sSQL = sSQL & "From Disbillmast,Disbilldetl,Packagemaster,Ipadmiss,Hospital,Salutation,Customer,Ipcounter,Users,Schememast "
				' Detail lines are tied to the package master to read Pkc_Desc; a line whose
				' package code is absent from the master drops out.
				sSQL = sSQL & "Where Disbilldetl.Pk_Code = Packagemaster.Pk_Code "
				sSQL = sSQL & "And Disbillmast.Dmc_Slno = Disbilldetl.Dmc_Slno "
				sSQL = sSQL & "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
				sSQL = sSQL & "And Disbillmast.Cu_Code = Customer.Cu_Code (+) "
				sSQL = sSQL & "And Salutation.Sa_Code = Ipadmiss.Sa_Code "
				sSQL = sSQL & "And Nvl(Disbilldetl.Dsc_Pkstatus,'N') = 'Y' "
				sSQL = sSQL & "And Disbillmast.Dmc_Slno = '" & slno & "' "
				sSQL = sSQL & "And Disbillmast.Cn_Code = Ipcounter.Cn_Code (+) "
				sSQL = sSQL & "And Disbillmast.Us_Code = Users.Us_Code (+) "
				sSQL = sSQL & "And Ipadmiss.Sc_Code = Schememast.Sc_Code (+) ) "
				' The grouping keys must match the non-aggregated columns of the select list
				' exactly, including the Initcap expressions, or Oracle rejects the query. Two
				' charge rows of one category, with gross 600 and 400, merge into one row with
				' Gross 1000.
				sSQL = sSQL & "Group By Slno,Pcn_Order,Initcap(Pcc_Desc),Dm_No,Dmd_Date,Dmc_Cacr,Ip_No,Pt_No,Ptname,Ptdesc,Ptc_Ptname,Age, "
				sSQL = sSQL & "Ptc_Sex,Sa_Code,Ptc_Loadd1,Ptc_Loadd2,Ptc_Loadd3,Ptc_Loadd4,Cu_Code,Mret,Pend,Adv,Ipd_Date,Ipd_Part,Dmc_Type, "
				sSQL = sSQL & "Pc_Code,Disvoch,Disvocr,Dmn_Ptpayable,Dmn_Credit,Rpn_Totcopayment,Ins_Slno,Ipd_Disc,Sc_Code,Dmn_Advancecr, "
				sSQL = sSQL & "Dmn_Advancech,Dmn_Servicetax,Ptc_Lophone,Sac_Desc,Currancy,Bdno,Do_Code,Doname,Dep,Us_Code,Dmc_Desc,Ipc_Mlc, "
				sSQL = sSQL & "Pt_Code,Initcap(Hd_Name),Hd_Code,Hd_Order,Copay,Credit,Salestaxch,Salestaxcr,Cessch,Cesscr,Packageamt, "
				sSQL = sSQL & "Dmc_Cancel,Cuc_Gstin,Cuc_Name,Cuc_Add1,Cuc_Add2,Ptc_Mobile,Dmn_Taxsplit1ch,Dmn_Taxsplit2ch,Dmn_Taxsplit1cr, "
				sSQL = sSQL & "Dmn_Taxsplit2cr,Usc_Name,Cnc_Desc,Scc_Desc,Summprintcopy,Detailprintcopy,Dmc_Insclaim,Dmc_Multicreditdisbill, "
				sSQL = sSQL & "Dmc_Sendforapproval,Dmc_Empcode,Dmc_Staffcredit,Empname,Roomcategory,Nsc_Desc "
				' The result is ordered by heading order and then heading name, the sequence in
				' which headings appear in the returned table.
				sSQL = sSQL & "Order By Hd_Order,Hd_Name "
			Else
				' The non-split path takes category totals from the stored Disbilldetl amounts.
				' Unlike the split path, it sums Dsn_Discount but not Copaytax, so Copaytax
				' becomes a grouping key.
				sSQL = "Select Slno,Pcn_Order,Initcap(Pcc_Desc) Pcc_Desc,Dm_No,Dmd_Date,Dmc_Cacr,Sum(Gross) Gross,Sum(Net) Net,Ip_No,Pt_No,Ptname,"
				sSQL = sSQL & " Ptdesc,Ptc_Ptname,Age,Ptc_Sex,Sa_Code,Ptc_Loadd1,Ptc_Loadd2,Ptc_Loadd3,Ptc_Loadd4,"
				sSQL = sSQL & " Cu_Code,Mret,Pend,Adv,Ipd_Date,Sum(Dsn_Discount) Dsn_Discount,Ipd_Part,Dmc_Type,Pc_Code,"
				sSQL = sSQL & " Disvoch,Disvocr,Dmn_Ptpayable,Dmn_Credit,Rpn_Totcopayment,Sum(Dsn_Notinsured) Dsn_Notinsured,"
				sSQL = sSQL & " Ins_Slno,Ipd_Disc,Sc_Code,Dmn_Advancecr,Dmn_Advancech,Dmn_Servicetax,Ptc_Lophone,Sac_Desc,Currancy,"
				sSQL = sSQL & " Bdno,Do_Code,Doname,Dep,Us_Code,Dmc_Desc,Ipc_Mlc,Pt_Code,Initcap(Hd_Name) Hd_Name,Hd_Code,Hd_Order,Sum(Ptpay) Ptpay,"
				sSQL = sSQL & " Copay,Credit,Salestaxch,Salestaxcr,Cessch,Cesscr,Packageamt,Dmc_Cancel,Sum(Tottax) Tottax,Copaytax,Cuc_Gstin,"
				sSQL = sSQL & " Cuc_Name,Cuc_Add1,Cuc_Add2,Ptc_Mobile,Dmn_Taxsplit1ch,Dmn_Taxsplit2ch,Dmn_Taxsplit1cr,Dmn_Taxsplit2cr,Usc_Name,"
				sSQL = sSQL & " Cnc_Desc,Scc_Desc,Summprintcopy,Detailprintcopy,DMC_INSCLAIM, DMC_MULTICREDITDISBILL,DMC_SENDFORAPPROVAL,"
				sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit,EmpName,Roomcategory,Nsc_Desc From ( "
				' Separate room-rent rows are prepended when the tax-slab flag is "Y" or a
				' bystander split is requested; the main category rows then leave out Dsn_Room so
				' rent is not counted twice.
				If (strDoTaxLink = "Y") Or (bBystander = True) Then
					sSQL = sSQL & " SELECT 2 slno, "
					sSQL = sSQL & "       DECODE (NVL (procategory.pcn_order, 100), "
					sSQL = sSQL & "               0, 100, "
					sSQL = sSQL & "               NVL (procategory.pcn_order, 100)) "
					sSQL = sSQL & "          pcn_order, "
					' The description comes from the grouped rent view below, so it may carry a "
					' Taxable" or " [Bystander]" suffix that separates these rows from the plain
					' category row.
					sSQL = sSQL & "       Disrmrentdetl.Pcc_Desc, "
					sSQL = sSQL & "       disbilldetl.dm_no, "
					sSQL = sSQL & "       disbilldetl.dmd_date, "
					sSQL = sSQL & "        CASE "
					sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'C' THEN 'Cash' "
					sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'R' THEN 'Credit' "
					sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'M' THEN 'Complimentary' "
					sSQL = sSQL & "       END "
					sSQL = sSQL & "       AS dmc_cacr, "
					' Net equals gross for rent rows; the category's stored discount is reported
					' separately in the dsn_discount column of this branch.
					sSQL = sSQL & "       Nvl(Disrmrentdetl.Gross,0) gross, "
					sSQL = sSQL & "       (Nvl(Disrmrentdetl.Gross,0) ) "
					sSQL = sSQL & "          Net, "
					sSQL = sSQL & "       ipadmiss.ip_no, "
					sSQL = sSQL & "       ipadmiss.pt_no pt_no, "
					sSQL = sSQL & "       (SELECT PTC_PTNAME "
					sSQL = sSQL & "          FROM patient "
					sSQL = sSQL & "         WHERE patient.pt_no = ipadmiss.pt_no) "
					sSQL = sSQL & "          ptname, "
					sSQL = sSQL & "       (SELECT PTC_DESC "
					sSQL = sSQL & "          FROM pattype "
					sSQL = sSQL & "         WHERE pattype.pt_code = ipadmiss.pt_code) "
					sSQL = sSQL & "          ptdesc, "
					sSQL = sSQL & "       INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
					sSQL = sSQL & "       DECODE ( "
					sSQL = sSQL & "          NVL (ipadmiss.ptn_yearage, 0), "
					sSQL = sSQL & "          0, DECODE (NVL (ipadmiss.ptn_monthage, 0), "
					sSQL = sSQL & "                     0, TO_CHAR (ipadmiss.ptn_dayage) || ' D', "
					sSQL = sSQL & "                     TO_CHAR (ipadmiss.ptn_monthage) || ' M'), "
					sSQL = sSQL & "          TO_CHAR (ipadmiss.ptn_yearage) || ' Y') "
					sSQL = sSQL & "          age, "
					sSQL = sSQL & "       DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, "
					sSQL = sSQL & "       ipadmiss.sa_code, "
					sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd1) ptc_loadd1, "
					sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd2) ptc_loadd2, "
					sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd3) ptc_loadd3, "
					sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd4) ptc_loadd4, "
					sSQL = sSQL & "       disbillmast.cu_code, "
					sSQL = sSQL & "       0 mret, "
					sSQL = sSQL & "       NVL (disbillmast.dmn_part, 0) pend, "
					sSQL = sSQL & "       NVL (disbillmast.dmn_advance, 0) adv, "
					sSQL = sSQL & "       ipadmiss.ipd_date, "
					sSQL = sSQL & "       disbilldetl.dsn_discount, "
					sSQL = sSQL & "       ipadmiss.ipd_part, "
					sSQL = sSQL & "       disbillmast.dmc_type, "
					sSQL = sSQL & "       disbilldetl.pc_code, "
					sSQL = sSQL & "       0.00 disvoch, "
					sSQL = sSQL & "       0.00 disvocr, "
					sSQL = sSQL & "       NVL (dmn_finalptpayable, 0) dmn_ptpayable, "
					sSQL = sSQL & "       NVL (dmn_finalcredit, 0) dmn_credit, "
					sSQL = sSQL & "       NVL (rpn_totcopayment, 0) rpn_totcopayment, "
					sSQL = sSQL & "       NVL (disbilldetl.dsn_notinsured, 0) dsn_notinsured, "
					sSQL = sSQL & "       ipadmiss.ins_slno, "
					sSQL = sSQL & "       ipadmiss.ipd_disc, "
					sSQL = sSQL & "       ipadmiss.sc_code, "
					sSQL = sSQL & "       NVL (dmn_advancecr, 0) dmn_advancecr, "
					sSQL = sSQL & "       NVL (dmn_advancech, 0) dmn_advancech, "
					sSQL = sSQL & "       NVL (dmn_servicetax, 0) dmn_servicetax, "
					sSQL = sSQL & "       ptc_lophone, "
					sSQL = sSQL & "       INITCAP (sac_Desc) sac_Desc, "
					sSQL = sSQL & "       INITCAP (currancy) currancy, "
					sSQL = sSQL & "       (SELECT bdc_no "
					sSQL = sSQL & "          FROM bed "
					sSQL = sSQL & "         WHERE bd_code = IPADMISS.BD_CODE) "
					sSQL = sSQL & "          bdno, "
					sSQL = sSQL & "       disbillmast.do_code, "
					sSQL = sSQL & "       (SELECT DOC_NAME "
					sSQL = sSQL & "          FROM doctor "
					sSQL = sSQL & "         WHERE doctor.do_code = disbillmast.do_code) "
					sSQL = sSQL & "          doname, "
					sSQL = sSQL & "       (SELECT INITCAP (department.dpc_desc) "
					sSQL = sSQL & "          FROM doctor, speciality, department "
					sSQL = sSQL & "         WHERE     department.dp_code = speciality.dp_code "
					sSQL = sSQL & "               AND speciality.sp_code = doctor.sp_code "
					sSQL = sSQL & "               AND doctor.do_code = disbillmast.do_code) "
					sSQL = sSQL & "          dep, "
					sSQL = sSQL & "       disbillmast.us_code, "
					sSQL = sSQL & "       disbillmast.dmc_desc, "
					sSQL = sSQL & "       DECODE (ipadmiss.IPC_MLC, 'Y', 'MLC', '') IPC_MLC, "
					sSQL = sSQL & "       ipadmiss.PT_CODE, "
					' When headings are hidden, each rent row becomes its own heading using its
					' decorated description, category code and category order.
					If sHideDisbillHead = "Y" Then
						sSQL = sSQL & "         Disrmrentdetl.Pcc_Desc hd_name, procategory.pc_code hd_code, procategory.PCN_ORDER hd_order, "
					Else
						sSQL = sSQL & "       DECODE (NVL (disbillheadmast.HD_NAME, ''), "
						sSQL = sSQL & "               '', Disrmrentdetl.Pcc_Desc, "
						sSQL = sSQL & "               disbillheadmast.HD_NAME) "
						sSQL = sSQL & "          hd_name, disbillheadmast.hd_code,"
						sSQL = sSQL & "       DECODE (NVL (disbillheadmast.HD_ORDER, 0), "
						sSQL = sSQL & "               0, procategory.PCN_ORDER, "
						sSQL = sSQL & "               disbillheadmast.HD_ORDER) "
						sSQL = sSQL & "          hd_order, "
					End If
					sSQL = sSQL & "    NVL(disbilldetl.DSN_PTPAYABLE,0) PTPAY, "
					sSQL = sSQL & "    NVL(disbillmast.rpn_totcopayment,0) COPAY, "
					sSQL = sSQL & "   NVL(disbillmast.DMN_CREDIT,0) CREDIT,  "
					sSQL = sSQL & "    NVL(disbillmast.DMN_SALESTAXCH,0) SALESTAXCH,  "
					sSQL = sSQL & "    NVL(disbillmast.DMN_SALESTAXCR,0) SALESTAXCR,  "
					sSQL = sSQL & "    NVL(disbillmast.DMN_CESSCH,0) CESSCH,  "
					sSQL = sSQL & "    NVL(disbillmast.DMN_CESSCR,0) CESSCR, "
					sSQL = sSQL & "    NVL(disbillmast.DMN_PACKAGEAMT,0) PACKAGEAMT,  "
					sSQL = sSQL & "    nvl(disbillmast.dmc_cancel,'N')dmc_cancel,"
					' Tax and copay tax are taken from the Disbilldetl line, so every rent row of
					' a category repeats the same stored values.
					sSQL = sSQL & "    Nvl(DSN_TOTTAX,0) Tottax,Nvl(DSN_COPAYTAXCH,0) Copaytax,Cuc_Gstin,CUC_NAME,Cuc_Add1,Cuc_Add2,ipadmiss.PTC_MOBILE, "
					sSQL = sSQL & "   NVL(DMN_TAXSPLIT1CH,0) DMN_TAXSPLIT1CH , NVL(DMN_TAXSPLIT2CH,0) DMN_TAXSPLIT2CH,  "
					sSQL = sSQL & "   NVL(DMN_TAXSPLIT1CR,0)DMN_TAXSPLIT1CR , NVL(DMN_TAXSPLIT2CR,0) DMN_TAXSPLIT2CR,"
					sSQL = sSQL & "   USERS.USC_NAME,IPCOUNTER.CNC_DESC,schememast.scc_desc,nvl(disbillmast.DMC_PRINTCOPY,0) SummPrintCopy,nvl(disbillmast.DMN_DTLPRINTCOPY,0) detailprintcopy,disbillmast.DMC_INSCLAIM ,"
					sSQL = sSQL & "  NVL(DISBILLMAST.DMC_MULTICREDITDISBILL,'N')DMC_MULTICREDITDISBILL,NVL(DISBILLMAST.DMC_SENDFORAPPROVAL,'N')DMC_SENDFORAPPROVAL,"
					sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit,"
					If sOpPayrollYn = "Y" Then
						sSQL = sSQL & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Dmc_Empcode)) EmpName, "
					Else
						sSQL = sSQL & "'' Empname, "
					End If
					sSQL = sSQL & "(Select Roomcategory.Rcc_Desc From Roomcategory Where Roomcategory.Rc_Code=Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code)) Roomcategory,"
					sSQL = sSQL & "(Select Nsc_Desc From Nurstation,Bed Where Nurstation.Ns_Code =  Bed.Ns_Code And Bed.Bd_Code = Ipadmiss.Bd_Code) Nsc_Desc "
					sSQL = sSQL & "  FROM "
					' Rent description: when Rdc_Taxcode is null or "N" the plain category name is
					' used, otherwise the name plus " Taxable" if the tax flag is on. For example,
					' "ROOM RENT" with tax code set gives "Room Rent Taxable".
					sSQL = sSQL & "(Select Decode(Nvl(Rdc_Taxcode,'N'),'N',Initcap(Procategory.Pcc_Desc),Initcap(Procategory.Pcc_Desc) "
					If strDoTaxLink = "Y" Then
						sSQL = sSQL & "|| ' Taxable' "
					End If
					sSQL = sSQL & ") "
					' With bystander mode on, rent for occupant type "B" gets " [Bystander]"
					' appended, so patient and bystander rent for one category become two rows.
					If bBystander Then
						sSQL = sSQL & "|| Decode(Disrmrentdetl.Rmc_Occupby,'B',' [Bystander]','') "
					End If
					sSQL = sSQL & " Pcc_Desc,"
					sSQL = sSQL & "Disrmrentdetl.Pc_Code,Disrmrentdetl.Dmc_Slno,"
					' Rent is summed per bill, category and decorated description: 4 days at 1500
					' plus 2 days at 500 gives Gross 7000 and Discount the sum of their discounts.
					sSQL = sSQL & "Sum(Nvl(Rdn_Amount,0) * Nvl(Rdn_Days,0) ) Gross,Sum(Nvl(Rdn_Disamt,0)) Discount"
					sSQL = sSQL & " From Disrmrentdetl, Procategory,Rmall "
					sSQL = sSQL & "Where Disrmrentdetl.Pc_Code = Procategory.Pc_Code "
					sSQL = sSQL & "And Disrmrentdetl.Rm_Slno = Rmall.Rm_Slno "
					sSQL = sSQL & "And Disrmrentdetl.Rmc_Occupby = Rmall.Rmc_Occupby "
					sSQL = sSQL & "And Disrmrentdetl.Ip_No = Rmall.Ip_No "
					sSQL = sSQL & "And Disrmrentdetl.Dmc_Slno = '" & slno & "' "
					sSQL = sSQL & "And Nvl(Rmall.Pk_Code,'N') = 'N' "
					' The GROUP BY repeats the same decode expressions as the select, built from
					' the same two flags, so the grouped and selected descriptions always agree.
					sSQL = sSQL & "Group By Disrmrentdetl.Dmc_Slno,Disrmrentdetl.Pc_Code,"
					If bBystander Then
						sSQL = sSQL & "Decode(Disrmrentdetl.Rmc_Occupby,'B',' [Bystander]',''),"
					End If
					sSQL = sSQL & "Decode(Nvl(Rdc_Taxcode,'N'),'N',Initcap(Procategory.Pcc_Desc),Initcap(Procategory.Pcc_Desc)"
					If strDoTaxLink = "Y" Then
						sSQL = sSQL & " || ' Taxable' "
					End If
					' Groups whose total rent is zero or negative are dropped before the join.
					sSQL = sSQL & ") Having Sum(Nvl(Rdn_Amount,0) * Nvl(Rdn_Days,0)) > 0 ) "
					sSQL = sSQL & "disrmrentdetl, "
					sSQL = sSQL & "       disbilldetl, "
					sSQL = sSQL & "       disbillmast, "
					sSQL = sSQL & "       procategory, "
					sSQL = sSQL & "       ipadmiss, "
					sSQL = sSQL & "       hospital, "
					sSQL = sSQL & "       salutation, "
					sSQL = sSQL & "       disbillheadmast, "
					sSQL = sSQL & "       disbillheaddetl, "
					sSQL = sSQL & "       Customer,IPCOUNTER,USERS,schememast "
					sSQL = sSQL & " WHERE     (procategory.pc_code = disbilldetl.pc_code) "
					sSQL = sSQL & "       AND (salutation.SA_CODE = ipadmiss.SA_CODE) "
					sSQL = sSQL & "       AND (disbillmast.dmc_slno = disbilldetl.dmc_slno) "
					' Each rent group attaches to the Disbilldetl line of the same category and
					' bill; rent in a category without a detail line is not reported.
					sSQL = sSQL & "       AND Disrmrentdetl.Pc_Code = Disbilldetl.Pc_Code"
					sSQL = sSQL & "       AND Disrmrentdetl.dmc_slno = Disbilldetl.dmc_slno"
					' With topUp "TC" the customer columns come from the copay-deduction customer
					' instead of the bill's own customer; this choice is repeated identically in
					' all four branches of this path.
					If topUp = "TC" Then
						sSQL = sSQL & "       AND (disbillmast.DMC_COPAYDED_CUCODE = customer.cu_code(+)) "
					Else
						sSQL = sSQL & "       AND (disbillmast.cu_code = customer.cu_code(+)) "
					End If
					sSQL = sSQL & "       AND (disbillmast.ip_no = ipadmiss.ip_no) "
					sSQL = sSQL & "       AND (disbilldetl.pc_code = procategory.pc_code) "
					sSQL = sSQL & "       AND disbillheadmast.HD_CODE(+) = disbillheaddetl.HD_CODE "
					sSQL = sSQL & "       AND disbillheaddetl.PC_CODE(+) = PROCATEGORY.PC_CODE "
					sSQL = sSQL & "       AND (disbilldetl.dmc_slno = '" & slno & "') "
					sSQL = sSQL & "         AND DISBILLMAST.CN_CODE=IPCOUNTER.CN_CODE(+)"
					sSQL = sSQL & "      AND DISBILLMAST.US_CODE=USERS.US_CODE(+)"
					sSQL = sSQL & "  AND ipadmiss.sc_code=schememast.sc_code(+) "
					' Rent rows appear only for non-package detail lines.
					sSQL = sSQL & "And  Nvl(disbilldetl.dsc_pkstatus,'N') = 'N'"
					sSQL = sSQL & " Union All "
				End If
				' One row per non-package Disbilldetl line, carrying the stored totals for its
				' category.
				sSQL = sSQL & " SELECT 2 slno, "
				sSQL = sSQL & "       DECODE (NVL (procategory.pcn_order, 100), "
				sSQL = sSQL & "               0, 100, "
				sSQL = sSQL & "               NVL (procategory.pcn_order, 100)) "
				sSQL = sSQL & "          pcn_order, "
				sSQL = sSQL & "       procategory.pcc_desc, "
				sSQL = sSQL & "       disbilldetl.dm_no, "
				sSQL = sSQL & "       disbilldetl.dmd_date, "
				sSQL = sSQL & "        CASE "
				sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'C' THEN 'Cash' "
				sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'R' THEN 'Credit' "
				sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'M' THEN 'Complimentary' "
				sSQL = sSQL & "       END "
				sSQL = sSQL & "       AS dmc_cacr, "
				' Gross depends on whether the bill header has a package code. Without one, it is
				' service, room, surgery, nursing, visit, other and package amount; for example,
				' service 1000 and room 2000 give 3000.
				sSQL = sSQL & "       DECODE ( "
				sSQL = sSQL & "          NVL (disbillmast.pk_code, '-'), "
				sSQL = sSQL & "          '-', (  NVL (dsn_service, 0) "
				' Room is added only when neither the tax flag nor bystander mode is on, because
				' otherwise the rent rows above already report it.
				If strDoTaxLink = "N" And bBystander = False Then
					sSQL = sSQL & "                + NVL (dsn_room, 0) "
				End If
				sSQL = sSQL & "                + NVL (dsn_surgery, 0) "
				sSQL = sSQL & "                + NVL (dsn_nursing, 0) "
				sSQL = sSQL & "                + NVL (dsn_visit, 0) "
				sSQL = sSQL & "                + NVL (dsn_other, 0) "
				sSQL = sSQL & "                + NVL (DSN_PACKAGEAMT, 0)), "
				sSQL = sSQL & "          (  NVL (dsn_service, 0) "
				sSQL = sSQL & "           + NVL (dsn_surgery, 0) "
				If strDoTaxLink = "N" And bBystander = False Then
					sSQL = sSQL & "                + NVL (dsn_room, 0) "
				End If
				sSQL = sSQL & "           + NVL (dsn_nursing, 0) "
				sSQL = sSQL & "           + NVL (dsn_visit, 0) "
				sSQL = sSQL & "           + NVL (dsn_other, 0) "
				' For a package bill the package adjustment is added and the package amount
				' subtracted: service 1000, adjustment 300 and package 500 give 800.
				sSQL = sSQL & "           + NVL (DSN_PACKAGEADJAMT, 0) "
				sSQL = sSQL & "           - NVL (DSN_PACKAGEAMT, 0))) "
				sSQL = sSQL & "          gross, "
				sSQL = sSQL & "       (DECODE ( "
				sSQL = sSQL & "           NVL (disbillmast.pk_code, '-'), "
				sSQL = sSQL & "           '-', (  NVL (dsn_service, 0) "
				If strDoTaxLink = "N" And bBystander = False Then
					sSQL = sSQL & "                + NVL (dsn_room, 0) "
				End If
				sSQL = sSQL & "                 + NVL (dsn_surgery, 0) "
				sSQL = sSQL & "                 + NVL (dsn_nursing, 0) "
				sSQL = sSQL & "                 + NVL (dsn_visit, 0) "
				sSQL = sSQL & "                 + NVL (dsn_other, 0) "
				sSQL = sSQL & "                 + NVL (DSN_PACKAGEAMT, 0)), "
				sSQL = sSQL & "           (  NVL (dsn_service, 0) "
				sSQL = sSQL & "            + NVL (dsn_surgery, 0) "
				If strDoTaxLink = "N" And bBystander = False Then
					sSQL = sSQL & "                + NVL (dsn_room, 0) "
				End If
				sSQL = sSQL & "            + NVL (dsn_nursing, 0) "
				sSQL = sSQL & "            + NVL (dsn_visit, 0) "
				sSQL = sSQL & "            + NVL (dsn_other, 0) "
				sSQL = sSQL & "            + NVL (DSN_PACKAGEADJAMT, 0) "
				sSQL = sSQL & "            - NVL (DSN_PACKAGEAMT, 0))) "
				' Net is the same gross expression minus the stored discount, so gross 3000 with
				' discount 200 gives Net 2800.
				sSQL = sSQL & "        - NVL (dsn_discount, 0)) "
				sSQL = sSQL & "          Net, "
				sSQL = sSQL & "       ipadmiss.ip_no, "
				sSQL = sSQL & "       ipadmiss.pt_no pt_no, "
				sSQL = sSQL & "       (SELECT PTC_PTNAME "
				sSQL = sSQL & "          FROM patient "
				sSQL = sSQL & "         WHERE patient.pt_no = ipadmiss.pt_no) "
				sSQL = sSQL & "          ptname, "
				sSQL = sSQL & "       (SELECT PTC_DESC "
				sSQL = sSQL & "          FROM pattype "
				sSQL = sSQL & "         WHERE pattype.pt_code = ipadmiss.pt_code) "
				sSQL = sSQL & "          ptdesc, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
				sSQL = sSQL & "       DECODE ( "
				sSQL = sSQL & "          NVL (ipadmiss.ptn_yearage, 0), "
				sSQL = sSQL & "          0, DECODE (NVL (ipadmiss.ptn_monthage, 0), "
				sSQL = sSQL & "                     0, TO_CHAR (ipadmiss.ptn_dayage) || ' D', "
				sSQL = sSQL & "                     TO_CHAR (ipadmiss.ptn_monthage) || ' M'), "
				sSQL = sSQL & "          TO_CHAR (ipadmiss.ptn_yearage) || ' Y') "
				sSQL = sSQL & "          age, "
				sSQL = sSQL & "       DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, "
				sSQL = sSQL & "       ipadmiss.sa_code, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd1) ptc_loadd1, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd2) ptc_loadd2, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd3) ptc_loadd3, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd4) ptc_loadd4, "
				sSQL = sSQL & "       disbillmast.cu_code, "
				sSQL = sSQL & "       0 mret, "
				sSQL = sSQL & "       NVL (disbillmast.dmn_part, 0) pend, "
				sSQL = sSQL & "       NVL (disbillmast.dmn_advance, 0) adv, "
				sSQL = sSQL & "       ipadmiss.ipd_date, "
				' With separate rent rows, a line that has room charges shows 0 discount, since
				' the rent rows already report that line's discount; lines with Dsn_Room 0 keep
				' their discount.
				If (strDoTaxLink = "Y") Or (bBystander = True) Then
					sSQL = sSQL & "      Decode(Nvl(Dsn_Room,0),0,disbilldetl.dsn_discount,0) dsn_discount, "
				Else
					sSQL = sSQL & "       disbilldetl.dsn_discount, "
				End If
				sSQL = sSQL & "       ipadmiss.ipd_part, "
				sSQL = sSQL & "       disbillmast.dmc_type, "
				sSQL = sSQL & "       disbilldetl.pc_code, "
				sSQL = sSQL & "       0.00 disvoch, "
				sSQL = sSQL & "       0.00 disvocr, "
				sSQL = sSQL & "       NVL (dmn_finalptpayable, 0) dmn_ptpayable, "
				sSQL = sSQL & "       NVL (dmn_finalcredit, 0) dmn_credit, "
				sSQL = sSQL & "       NVL (rpn_totcopayment, 0) rpn_totcopayment, "
				' Same rule as the discount: non-insured is zeroed on lines that carry room
				' charges when rent rows are produced.
				If (strDoTaxLink = "Y") Or (bBystander = True) Then
					sSQL = sSQL & "      Decode(Nvl(Dsn_Room,0),0,NVL (disbilldetl.dsn_notinsured, 0),0) dsn_notinsured, "
				Else
					sSQL = sSQL & "       NVL (disbilldetl.dsn_notinsured, 0) dsn_notinsured, "
				End If
				sSQL = sSQL & "       ipadmiss.ins_slno, "
				sSQL = sSQL & "       ipadmiss.ipd_disc, "
				sSQL = sSQL & "       ipadmiss.sc_code, "
				sSQL = sSQL & "       NVL (dmn_advancecr, 0) dmn_advancecr, "
				sSQL = sSQL & "       NVL (dmn_advancech, 0) dmn_advancech, "
				sSQL = sSQL & "       NVL (dmn_servicetax, 0) dmn_servicetax, "
				sSQL = sSQL & "       ptc_lophone, "
				sSQL = sSQL & "       INITCAP (sac_Desc) sac_Desc, "
				sSQL = sSQL & "       INITCAP (currancy) currancy, "
				sSQL = sSQL & "       (SELECT bdc_no "
				sSQL = sSQL & "          FROM bed "
				sSQL = sSQL & "         WHERE bd_code = IPADMISS.BD_CODE) "
				sSQL = sSQL & "          bdno, "
				sSQL = sSQL & "       disbillmast.do_code, "
				sSQL = sSQL & "       (SELECT DOC_NAME "
				sSQL = sSQL & "          FROM doctor "
				sSQL = sSQL & "         WHERE doctor.do_code = disbillmast.do_code) "
				sSQL = sSQL & "          doname, "
				sSQL = sSQL & "       (SELECT INITCAP (department.dpc_desc) "
				sSQL = sSQL & "          FROM doctor, speciality, department "
				sSQL = sSQL & "         WHERE     department.dp_code = speciality.dp_code "
				sSQL = sSQL & "               AND speciality.sp_code = doctor.sp_code "
				sSQL = sSQL & "               AND doctor.do_code = disbillmast.do_code) "
				sSQL = sSQL & "          dep, "
				sSQL = sSQL & "       disbillmast.us_code, "
				sSQL = sSQL & "       disbillmast.dmc_desc, "
				sSQL = sSQL & "       DECODE (ipadmiss.IPC_MLC, 'Y', 'MLC', '') IPC_MLC, "
				sSQL = sSQL & "       ipadmiss.PT_CODE, "
				' Hiding headings makes each category its own heading, using its description, code
				' and category order.
				If sHideDisbillHead = "Y" Then
					sSQL = sSQL & "         procategory.pcc_desc hd_name, procategory.pc_code hd_code, procategory.PCN_ORDER hd_order, "
				Else
					sSQL = sSQL & "       DECODE (NVL (disbillheadmast.HD_NAME, ''), "
					sSQL = sSQL & "               '', procategory.pcc_desc, "
					sSQL = sSQL & "               disbillheadmast.HD_NAME) "
					sSQL = sSQL & "          hd_name, disbillheadmast.hd_code,"
					sSQL = sSQL & "       DECODE (NVL (disbillheadmast.HD_ORDER, 0), "
					sSQL = sSQL & "               0, procategory.PCN_ORDER, "
					sSQL = sSQL & "               disbillheadmast.HD_ORDER) "
					sSQL = sSQL & "          hd_order, "
				End If
				' Patient-payable and tax figures here are the stored per-line values from
				' Disbilldetl.
				sSQL = sSQL & "    NVL(disbilldetl.DSN_PTPAYABLE,0) PTPAY, "
				sSQL = sSQL & "    NVL(disbillmast.rpn_totcopayment,0) COPAY, "
				sSQL = sSQL & "   NVL(disbillmast.DMN_CREDIT,0) CREDIT,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_SALESTAXCH,0) SALESTAXCH,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_SALESTAXCR,0) SALESTAXCR,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_CESSCH,0) CESSCH,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_CESSCR,0) CESSCR, "
				sSQL = sSQL & "    NVL(disbillmast.DMN_PACKAGEAMT,0) PACKAGEAMT,  "
				sSQL = sSQL & "    nvl(disbillmast.dmc_cancel,'N')dmc_cancel,"
				sSQL = sSQL & "    Nvl(DSN_TOTTAX,0) Tottax,Nvl(DSN_COPAYTAXCH,0) Copaytax,Cuc_Gstin,CUC_NAME,Cuc_Add1,Cuc_Add2,ipadmiss.PTC_MOBILE, "
				sSQL = sSQL & "   NVL(DMN_TAXSPLIT1CH,0) DMN_TAXSPLIT1CH , NVL(DMN_TAXSPLIT2CH,0) DMN_TAXSPLIT2CH,  "
				sSQL = sSQL & "   NVL(DMN_TAXSPLIT1CR,0)DMN_TAXSPLIT1CR , NVL(DMN_TAXSPLIT2CR,0) DMN_TAXSPLIT2CR,"
				sSQL = sSQL & "   USERS.USC_NAME,IPCOUNTER.CNC_DESC,schememast.scc_desc,nvl(disbillmast.DMC_PRINTCOPY,0) SummPrintCopy,nvl(disbillmast.DMN_DTLPRINTCOPY,0) detailprintcopy,disbillmast.DMC_INSCLAIM ,"
				sSQL = sSQL & "  NVL(DISBILLMAST.DMC_MULTICREDITDISBILL,'N')DMC_MULTICREDITDISBILL,NVL(DISBILLMAST.DMC_SENDFORAPPROVAL,'N')DMC_SENDFORAPPROVAL,"
				sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit,"
				If sOpPayrollYn = "Y" Then
					sSQL = sSQL & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Dmc_Empcode)) EmpName, "
				Else
					sSQL = sSQL & "'' Empname, "
				End If
				sSQL = sSQL & "(Select Roomcategory.Rcc_Desc From Roomcategory Where Roomcategory.Rc_Code=Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code)) Roomcategory,"
				sSQL = sSQL & "(Select Nsc_Desc From Nurstation,Bed Where Nurstation.Ns_Code =  Bed.Ns_Code And Bed.Bd_Code = Ipadmiss.Bd_Code) Nsc_Desc "
				sSQL = sSQL & "  FROM disbilldetl, "
				sSQL = sSQL & "       disbillmast, "
				sSQL = sSQL & "       procategory, "
				sSQL = sSQL & "       ipadmiss, "
				sSQL = sSQL & "       hospital, "
				sSQL = sSQL & "       salutation, "
				sSQL = sSQL & "       disbillheadmast, "
				sSQL = sSQL & "       disbillheaddetl, "
				sSQL = sSQL & "       Customer,IPCOUNTER,USERS,schememast "
				sSQL = sSQL & " WHERE     (procategory.pc_code = disbilldetl.pc_code) "
				sSQL = sSQL & "       AND (salutation.SA_CODE = ipadmiss.SA_CODE) "
				sSQL = sSQL & "       AND (disbillmast.dmc_slno = disbilldetl.dmc_slno) "
				' Selects which customer supplies the customer columns, matching the choice made
				' in the rent branch.
				If topUp = "TC" Then
					sSQL = sSQL & "       AND (disbillmast.DMC_COPAYDED_CUCODE = customer.cu_code(+)) "
				Else
					sSQL = sSQL & "       AND (disbillmast.cu_code = customer.cu_code(+)) "
				End If

				sSQL = sSQL & "       AND (disbillmast.ip_no = ipadmiss.ip_no) "
				sSQL = sSQL & "       AND (disbilldetl.pc_code = procategory.pc_code) "
				sSQL = sSQL & "       AND disbillheadmast.HD_CODE(+) = disbillheaddetl.HD_CODE "
				sSQL = sSQL & "       AND disbillheaddetl.PC_CODE(+) = PROCATEGORY.PC_CODE "
				sSQL = sSQL & "       AND (disbilldetl.dmc_slno = '" & slno & "') "
				sSQL = sSQL & "         AND DISBILLMAST.CN_CODE=IPCOUNTER.CN_CODE(+)"
				sSQL = sSQL & "      AND DISBILLMAST.US_CODE=USERS.US_CODE(+)"
				sSQL = sSQL & "  AND ipadmiss.sc_code=schememast.sc_code(+) "
				' Package lines are excluded here; they are returned by the Slno 1 branch at the
				' end.
				sSQL = sSQL & "And  Nvl(disbilldetl.dsc_pkstatus,'N') = 'N'"
				sSQL = sSQL & " Union All "
				' Refund rows for bill lines linked to this discharge bill, reported under the
				' detail line's category with Slno 2. Since every grouped column matches that
				' category's main row, their amounts are summed into it.
				sSQL = sSQL & " SELECT 2 slno,DECODE (NVL (procategory.pcn_order, 100), 0, 100, NVL (procategory.pcn_order, 100)) pcn_order, "
				sSQL = sSQL & "   procategory.pcc_desc, "
				sSQL = sSQL & "   disbilldetl.dm_no, "
				sSQL = sSQL & "   disbilldetl.dmd_date, "
				sSQL = sSQL & "   CASE "
				sSQL = sSQL & "     WHEN disbillmast.dmc_cacr = 'C' "
				sSQL = sSQL & "     THEN 'Cash' "
				sSQL = sSQL & "     WHEN disbillmast.dmc_cacr = 'R' "
				sSQL = sSQL & "     THEN 'Credit' "
				sSQL = sSQL & "     WHEN disbillmast.dmc_cacr = 'M' "
				sSQL = sSQL & "     THEN 'Complimentary' "
				sSQL = sSQL & "   END AS dmc_cacr, "
				' Gross is refunded quantity times rate (2 at 150 gives 300); Net is the stored
				' refund net amount.
				sSQL = sSQL & "   NVL(Refundbilldetl.Rfn_Qty,0) * NVL(Refundbilldetl.Pdn_Rate,0) Gross, "
				sSQL = sSQL & "   NVL(Refundbilldetl.Rfn_Netamt,0) Net, "
				sSQL = sSQL & "   ipadmiss.ip_no, "
				sSQL = sSQL & "   ipadmiss.pt_no pt_no, "
				sSQL = sSQL & "   (SELECT PTC_PTNAME FROM patient WHERE patient.pt_no = ipadmiss.pt_no "
				sSQL = sSQL & "  ) ptname, "
				sSQL = sSQL & "  (SELECT PTC_DESC FROM pattype WHERE pattype.pt_code = ipadmiss.pt_code "
				sSQL = sSQL & "  ) ptdesc, "
				sSQL = sSQL & "  INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
				sSQL = sSQL & "  DECODE ( NVL (ipadmiss.ptn_yearage, 0), 0, DECODE (NVL (ipadmiss.ptn_monthage, 0), 0, TO_CHAR (ipadmiss.ptn_dayage) "
				sSQL = sSQL & "  || ' D', TO_CHAR (ipadmiss.ptn_monthage) "
				sSQL = sSQL & "  || ' M'), TO_CHAR (ipadmiss.ptn_yearage) "
				sSQL = sSQL & "  || ' Y') age, "
				sSQL = sSQL & "  DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, "
				sSQL = sSQL & "  ipadmiss.sa_code, "
				sSQL = sSQL & "  INITCAP (ipadmiss.ptc_loadd1) ptc_loadd1, "
				sSQL = sSQL & "  INITCAP (ipadmiss.ptc_loadd2) ptc_loadd2, "
				sSQL = sSQL & "  INITCAP (ipadmiss.ptc_loadd3) ptc_loadd3, "
				sSQL = sSQL & "  INITCAP (ipadmiss.ptc_loadd4) ptc_loadd4, "
				sSQL = sSQL & "  disbillmast.cu_code, "
				sSQL = sSQL & "  0 mret, "
				sSQL = sSQL & "  NVL (disbillmast.dmn_part, 0) pend, "
				sSQL = sSQL & "  NVL (disbillmast.dmn_advance, 0) adv, "
				sSQL = sSQL & "  ipadmiss.ipd_date, "
				' This expression has no alias, but UNION ALL takes column names from the first
				' branch, so it lands in the Dsn_Discount position and is summed there.
				sSQL = sSQL & "  NVL(Refundbilldetl.Rfn_Disamt,0), "
				sSQL = sSQL & "  ipadmiss.ipd_part, "
				sSQL = sSQL & "  disbillmast.dmc_type, "
				sSQL = sSQL & "  disbilldetl.pc_code, "
				sSQL = sSQL & "  0.00 disvoch, "
				sSQL = sSQL & "  0.00 disvocr, "
				sSQL = sSQL & "  NVL (dmn_finalptpayable, 0) dmn_ptpayable, "
				sSQL = sSQL & "  NVL (dmn_finalcredit, 0) dmn_credit, "
				sSQL = sSQL & "  NVL (disbillmast.rpn_totcopayment, 0) rpn_totcopayment, "
				' Non-scheme refunds count their full net as non-insured, while scheme refunds
				' count 0.
				sSQL = sSQL & "  DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',(NVL(Rfn_Netamt,0)),0) dsn_notinsured, "
				sSQL = sSQL & "  ipadmiss.ins_slno, "
				sSQL = sSQL & "  ipadmiss.ipd_disc, "
				sSQL = sSQL & "  ipadmiss.sc_code, "
				sSQL = sSQL & "  NVL (dmn_advancecr, 0) dmn_advancecr, "
				sSQL = sSQL & "  NVL (dmn_advancech, 0) dmn_advancech, "
				sSQL = sSQL & "  NVL (dmn_servicetax, 0) dmn_servicetax, "
				sSQL = sSQL & "  ptc_lophone, "
				sSQL = sSQL & "  INITCAP (sac_Desc) sac_Desc, "
				sSQL = sSQL & "  INITCAP (currancy) currancy, "
				sSQL = sSQL & "  (SELECT bdc_no FROM bed WHERE bd_code = IPADMISS.BD_CODE "
				sSQL = sSQL & "  ) bdno, "
				sSQL = sSQL & "  disbillmast.do_code, "
				sSQL = sSQL & "  (SELECT DOC_NAME FROM doctor WHERE doctor.do_code = disbillmast.do_code "
				sSQL = sSQL & "  ) doname, "
				sSQL = sSQL & "  (SELECT INITCAP (department.dpc_desc) "
				sSQL = sSQL & "  FROM doctor, "
				sSQL = sSQL & "    speciality, "
				sSQL = sSQL & "    department "
				sSQL = sSQL & "  WHERE department.dp_code = speciality.dp_code "
				sSQL = sSQL & "  AND speciality.sp_code   = doctor.sp_code "
				sSQL = sSQL & "  AND doctor.do_code       = disbillmast.do_code "
				sSQL = sSQL & "  ) dep, "
				sSQL = sSQL & "  disbillmast.us_code, "
				sSQL = sSQL & "  disbillmast.dmc_desc, "
				sSQL = sSQL & "  DECODE (ipadmiss.IPC_MLC, 'Y', 'MLC', '') IPC_MLC, "
				sSQL = sSQL & "  ipadmiss.PT_CODE, "
				If sHideDisbillHead = "Y" Then
					sSQL = sSQL & "  procategory.pcc_desc hd_name, "
					sSQL = sSQL & "  procategory.pc_code hd_code, "
					sSQL = sSQL & "  procategory.PCN_ORDER hd_order, "
				Else
					sSQL = sSQL & "  DECODE (NVL (disbillheadmast.HD_NAME, ''), '', procategory.pcc_desc, disbillheadmast.HD_NAME) hd_name, "
					sSQL = sSQL & "  disbillheadmast.hd_code, "
					sSQL = sSQL & "  DECODE (NVL (disbillheadmast.HD_ORDER, 0), 0, procategory.PCN_ORDER, disbillheadmast.HD_ORDER) hd_order, "
				End If
				' Patient-payable follows the scheme flag: the refund net without a scheme, or
				' refund copayment plus deductible with one.
				sSQL = sSQL & "  DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',(NVL(Rfn_Netamt,0)),NVL(Rpn_Rtcopayment,0)+NVL(Rpn_Rtdeduct,0)) PTPAY, "
				sSQL = sSQL & "  NVL(disbillmast.rpn_totcopayment,0) COPAY, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_CREDIT,0) CREDIT, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_SALESTAXCH,0) SALESTAXCH, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_SALESTAXCR,0) SALESTAXCR, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_CESSCH,0) CESSCH, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_CESSCR,0) CESSCR, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_PACKAGEAMT,0) PACKAGEAMT, "
				sSQL = sSQL & "  NVL(disbillmast.dmc_cancel,'N')dmc_cancel, "
				' Refund tax is the sum of its ch and cr parts, while copay tax is copied from the
				' detail line so the row still groups with the category.
				sSQL = sSQL & "  NVL(Rfn_Tottaxch,0) + NVL(Rfn_Tottaxcr,0) Tottax, "
				sSQL = sSQL & "  NVL(DSN_COPAYTAXCH,0) Copaytax, "
				sSQL = sSQL & "  Cuc_Gstin, "
				sSQL = sSQL & "  CUC_NAME,Cuc_Add1,Cuc_Add2, "
				sSQL = sSQL & "  ipadmiss.PTC_MOBILE, "
				sSQL = sSQL & "  NVL(DMN_TAXSPLIT1CH,0) DMN_TAXSPLIT1CH , "
				sSQL = sSQL & "  NVL(DMN_TAXSPLIT2CH,0) DMN_TAXSPLIT2CH, "
				sSQL = sSQL & "  NVL(DMN_TAXSPLIT1CR,0)DMN_TAXSPLIT1CR , "
				sSQL = sSQL & "  NVL(DMN_TAXSPLIT2CR,0) DMN_TAXSPLIT2CR, "
				sSQL = sSQL & "  USERS.USC_NAME, "
				sSQL = sSQL & "  IPCOUNTER.CNC_DESC, "
				sSQL = sSQL & "  schememast.scc_desc, "
				sSQL = sSQL & "  NVL(disbillmast.DMC_PRINTCOPY,0) SummPrintCopy, "
				sSQL = sSQL & "  NVL(disbillmast.DMN_DTLPRINTCOPY,0) detailprintcopy,disbillmast.DMC_INSCLAIM, "
				sSQL = sSQL & "  NVL(DISBILLMAST.DMC_MULTICREDITDISBILL,'N')DMC_MULTICREDITDISBILL,NVL(DISBILLMAST.DMC_SENDFORAPPROVAL,'N')DMC_SENDFORAPPROVAL,"
				sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit,"
				If sOpPayrollYn = "Y" Then
					sSQL = sSQL & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Dmc_Empcode)) EmpName, "
				Else
					sSQL = sSQL & "'' Empname, "
				End If
				sSQL = sSQL & "(Select Roomcategory.Rcc_Desc From Roomcategory Where Roomcategory.Rc_Code=Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code)) Roomcategory,"
				sSQL = sSQL & "(Select Nsc_Desc From Nurstation,Bed Where Nurstation.Ns_Code =  Bed.Ns_Code And Bed.Bd_Code = Ipadmiss.Bd_Code) Nsc_Desc "
				sSQL = sSQL & "FROM Refundbilldetl,Billdetl,Billmast,disbilldetl, "
				sSQL = sSQL & "  disbillmast, "
				sSQL = sSQL & "  procategory, "
				sSQL = sSQL & "  ipadmiss, "
				sSQL = sSQL & "  hospital, "
				sSQL = sSQL & "  salutation, "
				sSQL = sSQL & "  disbillheadmast, "
				sSQL = sSQL & "  disbillheaddetl, "
				sSQL = sSQL & "  Prodescription, "
				sSQL = sSQL & "  Progroup, "
				sSQL = sSQL & "  Customer, "
				sSQL = sSQL & "  IPCOUNTER, "
				sSQL = sSQL & "  USERS, "
				sSQL = sSQL & "  schememast "
				sSQL = sSQL & "WHERE (procategory.pc_code     = disbilldetl.pc_code) "
				sSQL = sSQL & "AND (salutation.SA_CODE        = ipadmiss.SA_CODE) "
				sSQL = sSQL & "AND (disbillmast.dmc_slno      = disbilldetl.dmc_slno) "
				If topUp = "TC" Then
					sSQL = sSQL & "       AND (disbillmast.DMC_COPAYDED_CUCODE = customer.cu_code(+)) "
				Else
					sSQL = sSQL & "       AND (disbillmast.cu_code = customer.cu_code(+)) "
				End If
				' A refund line is tied back to its original bill line by bill serial, product and
				' line counter.
				sSQL = sSQL & "And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno "
				sSQL = sSQL & "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code "
				sSQL = sSQL & "And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt "
				sSQL = sSQL & "AND (disbillmast.ip_no         = ipadmiss.ip_no) "
				sSQL = sSQL & "AND (disbilldetl.pc_code       = procategory.pc_code) "
				sSQL = sSQL & "AND disbillheadmast.HD_CODE(+) = disbillheaddetl.HD_CODE "
				sSQL = sSQL & "AND disbillheaddetl.PC_CODE(+) = PROCATEGORY.PC_CODE "
				sSQL = sSQL & "AND (disbilldetl.dmc_slno      = '" & slno & "') "
				sSQL = sSQL & "And Refundbilldetl.Bmc_Slno = Billmast.Bmc_Slno "
				' Only bills linked to this discharge bill count, and both the refund line and the
				' original bill must be uncancelled.
				sSQL = sSQL & "And Billmast.Dmc_Slno = Disbillmast.Dmc_Slno "
				sSQL = sSQL & "AND NVL(Refundbilldetl.Rfc_Cancel,'N') = 'N' "
				sSQL = sSQL & "AND NVL(Billmast.Bmc_Cancel,'N')       = 'N' "
				sSQL = sSQL & "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code "
				sSQL = sSQL & "AND Prodescription.Pg_Code             = Progroup.Pg_Code "
				' The refunded product's category must equal the detail line's category, so each
				' refund attaches to exactly the category it belongs to.
				sSQL = sSQL & "AND Progroup.Pc_Code                   = Procategory.Pc_Code "
				sSQL = sSQL & "And Procategory.Pc_Code = Disbilldetl.Pc_Code "
				sSQL = sSQL & "AND DISBILLMAST.CN_CODE        =IPCOUNTER.CN_CODE(+) "
				sSQL = sSQL & "AND DISBILLMAST.US_CODE        =USERS.US_CODE(+) "
				sSQL = sSQL & "AND ipadmiss.sc_code           =schememast.sc_code(+) "
				' The same package rule as the split path: keep unpackaged lines, or packaged
				' lines whose bill header is also packaged.
				sSQL = sSQL & "And (Nvl(Billdetl.Pk_Code,'N') = 'N' Or (Billdetl.Pk_Code Is Not Null And Billmast.Pk_Code Is Not Null)) "
				sSQL = sSQL & "And  Nvl(disbilldetl.dsc_pkstatus,'N') = 'N'"
				sSQL = sSQL & " UNION ALL "
				' Package rows as in the split path: Slno 1, order 0, package description as name
				' and heading, package amount as gross and net, and an empty category code.
				sSQL = sSQL & " SELECT 1 slno, "
				sSQL = sSQL & "       0 pcn_order, "
				sSQL = sSQL & "       PKC_DESC PCC_DESC, "
				sSQL = sSQL & "       disbillmast.dm_no, "
				sSQL = sSQL & "       disbilldetl.dmd_date, "
				sSQL = sSQL & "        CASE "
				sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'C' THEN 'Cash' "
				sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'R' THEN 'Credit' "
				sSQL = sSQL & "       WHEN disbillmast.dmc_cacr = 'M' THEN 'Complimentary' "
				sSQL = sSQL & "       END "
				sSQL = sSQL & "       AS dmc_cacr, "
				sSQL = sSQL & "       DSN_PACKAGEAMT gross, "
				sSQL = sSQL & "       DSN_PACKAGEAMT Net, "
				sSQL = sSQL & "       ipadmiss.ip_no, "
				sSQL = sSQL & "       ipadmiss.pt_no pt_no, "
				sSQL = sSQL & "       (SELECT PTC_PTNAME "
				sSQL = sSQL & "          FROM patient "
				sSQL = sSQL & "         WHERE patient.pt_no = ipadmiss.pt_no) "
				sSQL = sSQL & "          ptname, "
				sSQL = sSQL & "       (SELECT PTC_DESC "
				sSQL = sSQL & "          FROM pattype "
				sSQL = sSQL & "         WHERE pattype.pt_code = ipadmiss.pt_code) "
				sSQL = sSQL & "          ptdesc, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
				sSQL = sSQL & "       DECODE ( "
				sSQL = sSQL & "          NVL (ipadmiss.ptn_yearage, 0), "
				sSQL = sSQL & "          0, DECODE (NVL (ipadmiss.ptn_monthage, 0), "
				sSQL = sSQL & "                     0, TO_CHAR (ipadmiss.ptn_dayage) || ' D', "
				sSQL = sSQL & "                     TO_CHAR (ipadmiss.ptn_monthage) || ' M'), "
				sSQL = sSQL & "          TO_CHAR (ipadmiss.ptn_yearage) || ' Y') "
				sSQL = sSQL & "          age, "
				sSQL = sSQL & "       DECODE (ipadmiss.ptc_sex, 'M', 'M', 'F') ptc_sex, "
				sSQL = sSQL & "       ipadmiss.sa_code, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd1) ptc_loadd1, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd2) ptc_loadd2, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd3) ptc_loadd3, "
				sSQL = sSQL & "       INITCAP (ipadmiss.ptc_loadd4) ptc_loadd4, "
				sSQL = sSQL & "       disbillmast.cu_code, "
				sSQL = sSQL & "       0 mret, "
				sSQL = sSQL & "       NVL (disbillmast.dmn_part, 0) pend, "
				sSQL = sSQL & "       NVL (disbillmast.dmn_advance, 0) adv, "
				sSQL = sSQL & "       ipadmiss.ipd_date, "
				sSQL = sSQL & "       disbilldetl.dsn_discount, "
				sSQL = sSQL & "       ipadmiss.ipd_part, "
				sSQL = sSQL & "       disbillmast.dmc_type, "
				sSQL = sSQL & "       '' pc_code, "
				sSQL = sSQL & "       0.00 disvoch, "
				sSQL = sSQL & "       0.00 disvocr, "
				sSQL = sSQL & "       NVL (dmn_finalptpayable, 0) dmn_ptpayable, "
				sSQL = sSQL & "       NVL (dmn_finalcredit, 0) dmn_credit, "
				sSQL = sSQL & "       NVL (rpn_totcopayment, 0) rpn_totcopayment, "
				sSQL = sSQL & "       NVL (disbilldetl.dsn_notinsured, 0) dsn_notinsured, "
				sSQL = sSQL & "       ipadmiss.ins_slno, "
				sSQL = sSQL & "       ipadmiss.ipd_disc, "
				sSQL = sSQL & "       ipadmiss.sc_code, "
				sSQL = sSQL & "       NVL (dmn_advancecr, 0) dmn_advancecr, "
				sSQL = sSQL & "       NVL (dmn_advancech, 0) dmn_advancech, "
				sSQL = sSQL & "       NVL (dmn_servicetax, 0) dmn_servicetax, "
				sSQL = sSQL & "       ptc_lophone, "
				sSQL = sSQL & "       INITCAP (sac_Desc) sac_Desc, "
				sSQL = sSQL & "       INITCAP (currancy) currancy, "
				sSQL = sSQL & "       (SELECT bdc_no "
				sSQL = sSQL & "          FROM bed "
				sSQL = sSQL & "         WHERE bd_code = IPADMISS.BD_CODE) "
				sSQL = sSQL & "          bdno, "
				sSQL = sSQL & "       disbillmast.do_code, "
				sSQL = sSQL & "       (SELECT DOC_NAME "
				sSQL = sSQL & "          FROM doctor "
				sSQL = sSQL & "         WHERE doctor.do_code = disbillmast.do_code) "
				sSQL = sSQL & "          doname, "
				sSQL = sSQL & "       (SELECT INITCAP (department.dpc_desc) "
				sSQL = sSQL & "          FROM doctor, speciality, department "
				sSQL = sSQL & "         WHERE     department.dp_code = speciality.dp_code "
				sSQL = sSQL & "               AND speciality.sp_code = doctor.sp_code "
				sSQL = sSQL & "               AND doctor.do_code = disbillmast.do_code) "
				sSQL = sSQL & "          dep, "
				sSQL = sSQL & "       disbillmast.us_code, "
				sSQL = sSQL & "       disbillmast.dmc_desc, "
				sSQL = sSQL & "       DECODE (ipadmiss.IPC_MLC, 'Y', 'MLC', '') IPC_MLC, "
				sSQL = sSQL & "       ipadmiss.PT_CODE, "
				' Package rows ignore sHideDisbillHead and always use the package description with
				' Hd_Order 0.
				sSQL = sSQL & "       PKC_DESC hd_name,'' hd_code, "
				sSQL = sSQL & "       0 hd_order, "
				sSQL = sSQL & "    NVL(disbilldetl.DSN_PTPAYABLE,0) PTPAY, "
				sSQL = sSQL & "    NVL(disbillmast.rpn_totcopayment,0) COPAY, "
				sSQL = sSQL & "   NVL(disbillmast.DMN_CREDIT,0) CREDIT,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_SALESTAXCH,0) SALESTAXCH,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_SALESTAXCR,0) SALESTAXCR,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_CESSCH,0) CESSCH,  "
				sSQL = sSQL & "    NVL(disbillmast.DMN_CESSCR,0) CESSCR, "
				sSQL = sSQL & "    NVL(disbillmast.DMN_PACKAGEAMT,0) PACKAGEAMT,  "
				sSQL = sSQL & "    nvl(disbillmast.dmc_cancel,'N')dmc_cancel, "
				sSQL = sSQL & "    Nvl(DSN_TOTTAX,0) Tottax,Nvl(DSN_COPAYTAXCH,0) Copaytax,Cuc_Gstin,CUC_NAME,Cuc_Add1,Cuc_Add2,ipadmiss.PTC_MOBILE, "
				sSQL = sSQL & "   NVL(DMN_TAXSPLIT1CH,0) DMN_TAXSPLIT1CH , NVL(DMN_TAXSPLIT2CH,0) DMN_TAXSPLIT2CH,  "
				sSQL = sSQL & "   NVL(DMN_TAXSPLIT1CR,0)DMN_TAXSPLIT1CR , NVL(DMN_TAXSPLIT2CR,0) DMN_TAXSPLIT2CR,"
				sSQL = sSQL & "   USERS.USC_NAME,IPCOUNTER.CNC_DESC,schememast.scc_desc,nvl(disbillmast.DMC_PRINTCOPY,0) SummPrintCopy,nvl(disbillmast.DMN_DTLPRINTCOPY,0) detailprintcopy,disbillmast.DMC_INSCLAIM ,"
				sSQL = sSQL & "  NVL(DISBILLMAST.DMC_MULTICREDITDISBILL,'N')DMC_MULTICREDITDISBILL,NVL(DISBILLMAST.DMC_SENDFORAPPROVAL,'N')DMC_SENDFORAPPROVAL,"
				sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit,"
				If sOpPayrollYn = "Y" Then
					sSQL = sSQL & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Dmc_Empcode)) EmpName, "
				Else
					sSQL = sSQL & "'' Empname, "
				End If
				sSQL = sSQL & "(Select Roomcategory.Rcc_Desc From Roomcategory Where Roomcategory.Rc_Code=Nvl(Ipadmiss.Ipc_Currccode,Ipadmiss.Rc_Code)) Roomcategory,"
				sSQL = sSQL & "(Select Nsc_Desc From Nurstation,Bed Where Nurstation.Ns_Code =  Bed.Ns_Code And Bed.Bd_Code = Ipadmiss.Bd_Code) Nsc_Desc "
				sSQL = sSQL & "  FROM disbillmast,Disbilldetl, "
				sSQL = sSQL & "       PACKAGEMASTER, "
				sSQL = sSQL & "       ipadmiss, "
				sSQL = sSQL & "       hospital, "
				sSQL = sSQL & "       salutation,Customer,IPCOUNTER,USERS,schememast "
				' Only detail lines flagged as package lines whose code exists in the package
				' master are returned.
				sSQL = sSQL & " WHERE     Disbilldetl.pk_code = PACKAGEMASTER.pk_code "
				sSQL = sSQL & "       AND (Disbillmast.Dmc_Slno = Disbilldetl.Dmc_Slno) "
				sSQL = sSQL & "       AND (disbillmast.ip_no = ipadmiss.ip_no) "
				If topUp = "TC" Then
					sSQL = sSQL & "       AND (disbillmast.DMC_COPAYDED_CUCODE = customer.cu_code(+)) "
				Else
					sSQL = sSQL & "       AND (disbillmast.cu_code = customer.cu_code(+)) "
				End If
				sSQL = sSQL & "       AND (salutation.SA_CODE = ipadmiss.SA_CODE) "
				sSQL = sSQL & "       AND Nvl(Disbilldetl.Dsc_Pkstatus,'N') = 'Y' "
				sSQL = sSQL & "       AND (disbillmast.dmc_slno = '" & slno & "') "
				sSQL = sSQL & "         AND DISBILLMAST.CN_CODE=IPCOUNTER.CN_CODE(+)"
				sSQL = sSQL & "      AND DISBILLMAST.US_CODE=USERS.US_CODE(+)"
				sSQL = sSQL & "  AND ipadmiss.sc_code=schememast.sc_code(+) "
				' Grouping merges category rows, rent rows with the same decorated description and
				' refund rows of the same category, summing the amount columns. Copaytax is a
				' grouping key here, so differing copay tax values keep rows apart.
				sSQL = sSQL & " ) Group By Slno,Pcn_Order,Initcap(Pcc_Desc),Dm_No,Dmd_Date,Dmc_Cacr,Ip_No,Pt_No,Ptname,"
				sSQL = sSQL & " Ptdesc, Ptc_Ptname, Age, Ptc_Sex, Sa_Code, Ptc_Loadd1, Ptc_Loadd2, Ptc_Loadd3, Ptc_Loadd4,"
				sSQL = sSQL & " Cu_Code, Mret, Pend, Adv, Ipd_Date, Ipd_Part, Dmc_Type, Pc_Code,"
				sSQL = sSQL & " Disvoch, Disvocr, Dmn_Ptpayable, Dmn_Credit, Rpn_Totcopayment,"
				sSQL = sSQL & " Ins_Slno, Ipd_Disc, Sc_Code, Dmn_Advancecr, Dmn_Advancech, Dmn_Servicetax, Ptc_Lophone, Sac_Desc, Currancy,"
				sSQL = sSQL & " Bdno, Do_Code, Doname, Dep, Us_Code, Dmc_Desc, Ipc_Mlc, Pt_Code, Initcap(Hd_Name), Hd_Code, Hd_Order,"
				sSQL = sSQL & " Copay, Credit, Salestaxch, Salestaxcr, Cessch, Cesscr, Packageamt, Dmc_Cancel, Copaytax, Cuc_Gstin,"
				sSQL = sSQL & " Cuc_Name,Cuc_Add1,Cuc_Add2, Ptc_Mobile, Dmn_Taxsplit1ch, Dmn_Taxsplit2ch, Dmn_Taxsplit1cr, Dmn_Taxsplit2cr, Usc_Name,"
				sSQL = sSQL & " Cnc_Desc, Scc_Desc, Summprintcopy, Detailprintcopy,DMC_INSCLAIM, DMC_MULTICREDITDISBILL,DMC_SENDFORAPPROVAL, "
				sSQL = sSQL & "Dmc_Empcode,Dmc_Staffcredit,EmpName,Roomcategory,Nsc_Desc "
				' With the tax flag on, groups whose gross sums to zero are removed; a category
				' whose only charge was room (Dsn_Room 2000) has gross 0 in the main row and so
				' only its rent row remains.
				If strDoTaxLink = "Y" Then
					sSQL = sSQL & "Having Sum(Gross) <> 0 "
				End If
				' Headings are ordered by order number and then name; package rows with Hd_Order 0
				' come before positive heading orders.
				sSQL = sSQL & " ORDER BY hd_order, hd_name "
			End If
			' Whichever path was built, the single assembled statement runs here and its rows load
			' into the table returned to the caller.
			oCmd.CommandText = sSQL
			Using DReader As OleDbDataReader = oCmd.ExecuteReader
				dtHeader.Load(DReader)
			End Using
			' The connection is closed before returning; Finally then disposes the command and
			' connection as well.
			oConn.Close()
			Return dtHeader
		Catch ex As Exception
			' Any failure while reading parameters, building or running a query is written to the
			' log with the declaring class, method name, message and requested URL, and the method
			' continues to the return below.
			oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
			' Callers get Nothing on failure but a possibly empty DataTable on success, so they
			' must test for Nothing before reading rows.
			Return Nothing
		Finally
			' Finally runs after both the normal Return and the error Return, so the command and
			' connection are disposed on every exit.
			oCmd.Dispose()
			oConn.Dispose()
		End Try
	End Function

End Class
