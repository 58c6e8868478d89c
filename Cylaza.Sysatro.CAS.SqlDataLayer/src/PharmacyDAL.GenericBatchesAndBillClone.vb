' Reads pharmacy data through OleDb with Oracle-syntax SQL: item stock batches, item descriptions,
' a whole bill for cloning, outpatient parameters and refund-request counts. One further method
' only fills an advance DTO in memory. Each query method opens its own connection from
' AppSettings.GetConnectionString and binds positional "?" parameters in the order they are added.
' It loads the reader into a DataTable, and on any exception it logs through SaveTextToFile and
' returns Nothing instead of throwing. GetAdvanceDetails calls GetLabOutlet for advances taken
' from the "op" module. Several methods read ASP.NET Session values, and every error log reads
' HttpContext.Current.Request, so the code expects to run inside a web request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.SqlDbType

Partial Public Class PharmacyDAL
    ''' <summary>
    ''' Returns the stock batches of one item at one outlet that can still be sold, ordered by
    ''' Itd_Expdate and then by batch number. Returns Nothing on failure, so callers must tell a
    ''' failed query apart from an empty table.
    ''' </summary>
    Public Function GetGenericWiseMedicineBatchDetails(ByVal itCode As String, ByVal ouCode As String) As DataTable
        Dim objApp As New AppSettings
        Dim dt As New DataTable
        Dim query As String = ""
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = objApp.GetConnectionString
            con.Open()
            cmd.Connection = con

            query = "Select Phamedstock.Itc_Batchno,Phamedstock.Itd_Expdate,Phamedstock.Itc_Mrptype, "
            query = query + "Phamedstock.Itn_Mrp,Phamedstock.Itn_Strip,Phamedstock.Itn_Pack,Phamedstock.Tx_Code, Tax.Txn_Salper,Phamedstock.Itc_Docno,Phamedstock.Itd_Docdt,Phamedstock.Itc_Doctype, "
            query = query + "Phamedstock.Itc_Slno,Phamedstock.Itn_Prate,Phamedstock.Itc_Purtype,Phamedstock.Su_Code, Phamedstock.It_Code,Phamedstock.Ou_Code,Phamedstock.Itn_Loose, "
            ' Qty merges Itn_Qty and Itn_Loose into one number. When Itn_Loose is 0 or null, Qty
            ' is Itn_Qty. When Itn_Qty is whole, the text Itn_Qty||'.'||Itn_Loose is used, so 5
            ' and 3 give 5.3. Otherwise '0.'||Itn_Loose is added to Itn_Qty, so 2.5 and 3 give
            ' 2.8.
            query = query + "Decode(Nvl(Phamedstock.Itn_Loose,0),0,Phamedstock.Itn_Qty,Decode(Nvl(Phamedstock.Itn_Qty,0)- Trunc(Nvl(Phamedstock.Itn_Qty,0)),0,Nvl(Phamedstock.Itn_Qty,0)||'.'||Phamedstock.Itn_Loose, "
            query = query + "To_Number(Nvl(Phamedstock.Itn_Qty,0))+ To_Number(0||'.'||Phamedstock.Itn_Loose))) Qty, "
            query = query + "Phamedstock.Itn_Qty,Phamedstock.Itn_Originalmrp,Phamedstock.Pdn_Barcode,"
            query = query + "Itc_Defsaletype,Itc_Breakable,Itc_Desc,MEDCATEGORY.MCC_ALIAS "
            ' PHAPARAM has no join to Phamedstock. It is limited by the same outlet code, so its
            ' Phn_Salesexpirygraceday feeds the expiry test. If PHAPARAM has no row for that
            ' outlet, the query returns no batches.
            query = query + "From Phamedstock,Tax,Meddesc,PHAPARAM,MEDCATEGORY "
            query = query + "Where Phamedstock.Tx_Code = Tax.Tx_Code And Phamedstock.It_Code = Meddesc.It_Code And Meddesc.Mc_Code = Medcategory.Mc_Code"
            query = query + " And Phamedstock.It_Code = ?"
            query = query + " And Phamedstock.Ou_Code = ?"
            query = query + " And PHAPARAM.Ou_Code = ?"
            ' A batch is kept only while Itd_Expdate minus the grace days (0 when null) is on or
            ' after today. With 10 grace days, a batch dated 10 days from now still passes and one
            ' dated 9 days from now does not.
            query = query + " And Phamedstock.Itd_Expdate -Nvl(Phn_Salesexpirygraceday,0) >= Trunc(Sysdate)"
            ' A batch is kept when either the whole quantity or the loose quantity is above zero.
            ' A batch with Itn_Qty 0 and Itn_Loose 2 is still listed.
            query = query + " And (Phamedstock.Itn_Qty > 0 Or Phamedstock.Itn_Loose > 0)"
            query = query + " Order By Phamedstock.Itd_Expdate Asc,Phamedstock.Itc_Batchno Asc"
            cmd.CommandText = query
            ' OleDb ignores parameter names and binds values by position. The three values must
            ' follow the order of the three "?" marks, so ouCode is added twice: once for
            ' Phamedstock and once for PHAPARAM. A null argument is sent as an empty string.
            cmd.Parameters.AddWithValue("?", If(itCode, ""))
            cmd.Parameters.AddWithValue("?", If(ouCode, ""))
            cmd.Parameters.AddWithValue("?", If(ouCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the description, category and Medgencomb details of one item. These are inner joins,
    ''' so an item whose Cm_Code or Mc_Code has no match returns an empty table rather than a
    ''' partial row.
    ''' </summary>
    Public Function GetMedicineDetails(ByVal itCode As String) As DataTable
        Dim objApp As New AppSettings
        Dim dt As New DataTable
        Dim query As String = ""
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            con.ConnectionString = objApp.GetConnectionString
            con.Open()
            cmd.Connection = con
            query = "Select Meddesc.Itc_Desc,Medcategory.Mcc_Desc,Medcategory.Mc_Code, Medgencomb.Cmc_Desc,Medgencomb.Cm_Code From Meddesc,Medcategory,Medgencomb "
            query = query + "Where Meddesc.Cm_Code = Medgencomb.Cm_Code And Meddesc.Mc_Code = Medcategory.Mc_Code And Meddesc.It_Code = ? "
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("?", If(itCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every detail line of one bill (Pbilldetl) with the bill header (Pbillmast) repeated
    ''' on each row. Item, tax, doctor, customer, insurance and other lookup text is added to each
    ''' row, ordered by Bdn_Slno.
    ''' </summary>
    Public Function BillDetailsForClone(ByVal bmcSlno As String) As DataTable
        Dim objApp As New AppSettings
        Dim dt As New DataTable
        Dim query As String = ""
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Empshow As String = "N"
        Dim CMDStr As String = ""
        Try
            con.ConnectionString = objApp.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' Reads the payroll flag for the hospital code held in Session("HoCode"). Nvl turns a
            ' null flag into 'N'. The flag decides below whether an employee name is looked up.
            CMDStr = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            cmd.CommandText = CMDStr
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            ' If vw_opparam has no row, ExecuteScalar gives Nothing. Nothing never equals "Y", so
            ' the empty EmpName branch runs.
            Empshow = cmd.ExecuteScalar()
            ' The same command object is reused for the main query. Clearing the parameters stops
            ' the HoCode value from being bound to the first "?" of the next query.
            cmd.Parameters.Clear()

            query = "Select Pbillmast.Bmc_Cacr , Pbillmast.Bmc_Ipop , Pbillmast.Pt_No , Pbillmast.Sa_Code , Pbillmast.Hoc_Ptname , Pbillmast.Do_Code , Pbillmast.Cu_Code , Pbillmast.Bmn_Disper , "
            query = query + "Pbillmast.Bd_Code , To_Char(Pbillmast.Bmd_Date,'dd/mm/yyyy') Bmd_Date , To_Char(Pbillmast.Bmd_Date,'dd-Mon-yyyy HH12:MI pm')Billdate, Pbillmast.Bm_No, Pbillmast.Bmc_Slno, "
            query = query + "Pbillmast.Pc_Cntrcode, Pbillmast.Bmn_Gramt , Pbillmast.Bmn_Netamt, Pbillmast.Bmn_Collected , Pbillmast.Bmn_Balance , Pbillmast.Bmn_Adjpaid , "
            query = query + "Pbillmast.Bmn_Adjrecv , Pbillmast.Bmc_Copayded_Insslno, Pbillmast.Bmc_Copayded_Cucode, Nvl(BMN_COPAYDED_CREDIT,0) BMN_COPAYDED_CREDIT, "
            query = query + "Nvl(Pbillmast.Bmn_Disamt,'0') Bmn_Disamt, Pbillmast.Ip_No , Pbillmast.Da_Code, Pbillmast.Bmc_Cashtype, Pbillmast.Bmc_Name, "
            query = query + "To_Char( Pbillmast.Bmd_Chqdate,'dd/mm/yyyy') Bmd_Chqdate, Pbillmast.Bmc_No, Pbillmast.Bmc_Insclame, Pbillmast.Ins_Slno, Nvl(Pbillmast.Sc_Code,'')Sc_Code, "
            ' A flag is 'Y' whenever the source column holds anything other than null or '0'. A
            ' bill with Ins_Slno 'I12' gives Insurance 'Y', and a bill with no Bmc_Empcode gives
            ' Staffcredit 'N'.
            query = query + "Decode(Nvl(Pbillmast.Ins_Slno,'0'),'0','N','Y') Insurance, Decode(Nvl(Pbillmast.Bmc_Empcode,'0'),'0','N','Y') Staffcredit, Pbillmast.Co_Code, Pbillmast.Bmc_Cccode, "
            query = query + "Pbillmast.Ins_Phapprovalcode, Pbillmast.Bmn_Yearage , Pbillmast.Bmn_Monthage, Pbillmast.Bmn_Dayage, Nvl(Pbillmast.Bmc_Pinhouse,'N') Bmc_Pinhouse, "
            ' Discategory and Disauthority are empty literals. They give the result those column
            ' names without reading any table.
            query = query + "Pbillmast.Bmc_Refdocode, Pbillmast.Bmc_Mobileno, Pbillmast. Bmc_Loadd2, Pbillmast.Bmc_Loadd1 , Pbillmast.Dc_Code, ''Discategory, ''Disauthority , "
            query = query + "Pbillmast.Ca_Code , Pbillmast.Bmc_Ptcode, Pbillmast.Ptc_Sex, Pbilldetl.It_Code, NVL(pbilldetl.BMN_DISAMT,'0') detdisamt, pbilldetl.bmn_disper detdisper, "
            query = query + "nvl(pbilldetl.RPN_COPAYMENTPER,'0') detcoperc, nvl(pbilldetl.RPN_copayment,'0') detcoamt, Nvl(Pbilldetl.Rpc_Scheme,'N') Rpc_Scheme, Meddesc.Itc_Desc, "
            query = query + "Medcategory.Mcc_Stockable, Medcategory.Mcc_Alias, Nvl(Meddesc.Itn_Mrp,0) Itn_Mrp, "
            query = query + "Nvl(Meddesc.Itn_Strip,1) Itn_Strip, Nvl(Meddesc.Itn_Pack,1) Itn_Pack, Nvl(Tax.Tx_Code,'') Tx_Code, Nvl(Tax.Txc_Desc,'') Txc_Desc, Nvl(Tax.Txn_Salper,0) Txn_Salper, Nvl(Tax.TXN_CESSPER,0) Cessperc, "
            query = query + "Nvl(Itn_Sgstper,0) Itn_Sgstper, Nvl(Itn_Cgstper,0) Itn_Cgstper, Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp, Nvl(Meddesc.Itc_Defsaletype,'N') Itc_Defsaletype, "
            query = query + "Nvl(Meddesc.Itc_Breakable,'N') Itc_Breakable, Nvl(Meddesc.Itn_Breakqty,1) Itn_Breakqty, Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd, Nvl(Pbilldetl.Bdn_Qty,0) Pend_Qty, "
            query = query + "Nvl(Pbilldetl.Bdn_Loose,0) Pend_Loose, Pbilldetl.ITC_BATCHNO, Pbilldetl.Ins_Medappreq, "
            ' Medtype joins one letter for each flag set to 'Y', in the order H, V, R, C. An item
            ' marked hazardous and high risk gives 'HR', and an item with no flag set gives null.
            query = query + "Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype, "
            query = query + "Doctor.Doc_Name, Salutation.Sac_Alias, "
            query = query + "Pattype.Ptc_Desc, "
            query = query + "Customer.Cuc_Name,"
            query = query + "replace(replace(Customer.cuc_gstin,chr(10),''),chr(13),'') CUC_GSTIN,nvl(Customer.CUC_APPLYIGST,'N') CUC_APPLYIGST, Refdoctor.Doc_Name Refdoctorn , "
            query = query + "Bed.Bdc_No, Discountauthority.Dac_Desc, Discountcategory.Dcc_Desc, "
            query = query + "Creditauthauthority.Cac_Desc, "
            query = query + "Phaparam.Phc_Tinnumber, Pbillmast.Bmn_Billtocken, Bmc_Remark, Pbillmast.VSC_SLNO, Nvl(Schememast.Scc_Desc,'')Scc_Desc, "
            ' This subquery's "?" is the first placeholder in the text, so it takes the first
            ' bound bmcSlno. It looks up the insurance description through the bill's Ins_Slno.
            query = query + "(Select Inc_Desc From Insurancemaster, Patinsurance Where Insurancemaster.In_Code=Patinsurance.In_Code And Ins_Slno                 = (Select Ins_Slno From Pbillmast Where Bmc_Slno=? ) )Inc_Desc, "
            query = query + "(Select Poc_Name From Policymaster, Patinsurance Where(Policymaster.Po_Code = Patinsurance.Po_Code) And Policymaster.In_Code   =Patinsurance.In_Code And Policymaster.Sc_Code   =Pbillmast.Sc_Code And Patinsurance.Ins_Slno  =Pbillmast.Ins_Slno And Policymaster.Mh_Code   =Pbillmast.Mh_Code )Po_Name, "
            ' This subquery holds the second "?" and looks up Commonmedicinemast by the bill's
            ' Co_Code.
            query = query + "(Select Nvl(Commonmedicinemast.Coc_Desc,'')Coc_Desc From Commonmedicinemast, Pbillmast Where(Commonmedicinemast.Co_Code = Pbillmast.Co_Code) And Pbillmast.Bmc_Slno           =? )Coc_Desc, "
            query = query + "Nvl(Pbillmast.Bmc_Civilcardno,'')Bmc_Civilcardno, Nvl(Pbillmast.Bmc_Nationality,'')Bmc_Nationality, Nvl(Nationality.Ncc_Nation,'')Ncc_Nation, "
            query = query + "Nvl(Pbilldetl.Bdn_Cgstper,'0')Bdn_Cgstper, Nvl(Pbilldetl.Bdn_Cgstamt,'0')Bdn_Cgstamt, Nvl(Pbilldetl.Bdn_Sgstper,'0')Bdn_Sgstper, Nvl(Pbilldetl.Bdn_Sgstamt,'0')Bdn_Sgstamt, "
            query = query + "Nvl(Pbilldetl.Bdc_Taxonnet,'N')Bdc_Taxonnet, Nvl(Pbillmast.Bmn_Sgstamt,'0')Tot_Sgstamt, Nvl(Pbillmast.Bmn_Cgstamt,'0')Tot_Cgstamt, Tax.Txc_Desc, "
            query = query + "Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype,  "
            query = query + "Pbillmast.CMT_CODE,(select complimentarytype.CMT_DESC from complimentarytype where complimentarytype.CMT_Code=Pbillmast.CMT_CODE) CMT_DESC,Pbilldetl.PBC_ACTTXCODE, "
            query = query + "Pbillmast.Bmc_Empcode,"
            ' With the payroll flag on, EmpName comes from Payemploymast, matching trimmed
            ' Emc_Alias to trimmed Bmc_Empcode. Otherwise an empty literal keeps the same column
            ' name, so callers read EmpName either way.
            If Empshow = "Y" Then
                query = query + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Bmc_Empcode)) EmpName "
            Else
                query = query + "'' EmpName "
            End If
            query = query + "From Pbillmast,Pbilldetl,Meddesc,Medcategory,Doctor,Salutation, Pattype,Customer,Refdoctor,Bed,"
            query = query + "Discountauthority,Discountcategory, Creditauthauthority,Phaparam,Schememast,Nationality,Tax "
            ' Tables marked (+) are outer-joined and may be missing without dropping the line.
            ' These are Pattype, Customer, Refdoctor, Discountauthority, Discountcategory,
            ' Creditauthauthority, Bed, Schememast, Nationality and Tax. Doctor, Salutation,
            ' Meddesc, Medcategory and Phaparam are inner joins, so a missing match removes the
            ' row.
            query = query + "Where Pbilldetl.Bmc_Slno          = Pbillmast.Bmc_Slno And Doctor.Do_Code                = Pbillmast.Do_Code "
            query = query + "And Salutation.Sa_Code            = Pbillmast.Sa_Code And Pattype.Pt_Code(+)            = Pbillmast.Bmc_Ptcode "
            query = query + "And Customer.Cu_Code(+)           = Pbillmast.Cu_Code And Meddesc.It_Code               = Pbilldetl.It_Code "
            query = query + "And Refdoctor.Do_Code (+)         = Pbillmast.Bmc_Refdocode And Discountauthority.Da_Code(+)  = Pbillmast.Da_Code "
            query = query + "And Discountcategory.Dc_Code(+)   = Pbillmast.Dc_Code And Creditauthauthority.Ca_Code(+)= Pbillmast.Ca_Code "
            query = query + "And Phaparam.Ou_Code              = Pbillmast.Ou_Code And Bed.Bd_Code(+)                = Pbillmast.Bd_Code "
            query = query + "And Pbillmast.Bmc_Slno            = ? And Pbillmast.Do_Code             = Doctor.Do_Code "
            query = query + "And Pbillmast.Sc_Code             = Schememast.Sc_Code(+) And Pbillmast.Bmc_Nationality     = Nationality.Nc_Code(+) "
            query = query + "And Pbilldetl.Tx_Code             = Tax.Tx_Code(+) And Medcategory.Mc_Code           = Meddesc.Mc_Code Order By Pbilldetl.Bdn_Slno"
            cmd.CommandText = query
            ' All three "?" marks take the same bill number. They are matched in text order: the
            ' Inc_Desc subquery, the Coc_Desc subquery, then the main Bmc_Slno filter.
            cmd.Parameters.AddWithValue("?", If(bmcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(bmcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(bmcSlno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Copies the payment details of a bill DTO into an advance DTO, fills the advance's fixed
    ''' fields and its outlet or counter fields, then clears the copied payment fields on the bill
    ''' DTO.
    ''' </summary>
    Public Function GetAdvanceDetails(ByRef PharmacyDTO As PharmacyDTO, ByRef OpadvanceDto As OPAdvanceDto)
        OpadvanceDto.PT_NO = PharmacyDTO.PatientNo
        OpadvanceDto.CashAmount = PharmacyDTO.bmcCah
        OpadvanceDto.CheqAmount = PharmacyDTO.cheque
        OpadvanceDto.CheqNo = PharmacyDTO.ChequeNo
        OpadvanceDto.CheqDate = PharmacyDTO.ChequeDate
        OpadvanceDto.Bank = PharmacyDTO.bank
        OpadvanceDto.Chqref = PharmacyDTO.bmcAccountNo
        OpadvanceDto.CardAmount = PharmacyDTO.card
        OpadvanceDto.CardNo = PharmacyDTO.bmcCardNo
        OpadvanceDto.CardName = PharmacyDTO.bmcCardName
        OpadvanceDto.AdvReciept = PharmacyDTO.ccauthcode
        OpadvanceDto.CardExpDate = PharmacyDTO.cardexpirydate
        Dim Amount As Decimal
        ' The total advance is cash plus cheque plus card. With cash 100, cheque 0 and card 50,
        ' TotAdvAmount is 150.
        Amount = PharmacyDTO.bmcCah + PharmacyDTO.cheque + PharmacyDTO.card
        OpadvanceDto.TotAdvAmount = Amount
        OpadvanceDto.AdvType = "C"
        OpadvanceDto.FinYear = PharmacyDTO.finyear
        OpadvanceDto.AdvDate = PharmacyDTO.BillDate
        OpadvanceDto.US_CODE = PharmacyDTO.UserCode
        OpadvanceDto.ARD_SETTLED = 0.0
        OpadvanceDto.BL_CODE = Nothing
        ' Session("HoCode") must be set, because ToString on a missing session value throws.
        OpadvanceDto.MH_CODE = HttpContext.Current.Session("HoCode").ToString()
        OpadvanceDto.Sw_Code = PharmacyDTO.Sw_Code
        OpadvanceDto.Bp_Code = PharmacyDTO.Bp_Code
        OpadvanceDto.Bkc_Code = PharmacyDTO.Bkc_Code
        OpadvanceDto.Opc_Banktranstype = PharmacyDTO.Bmc_Banktranstype
        ' Only an exact "op" value takes the outpatient branch. Every other value, including null,
        ' is treated as a pharmacy advance.
        If PharmacyDTO.Bmc_Frommodule = "op" Then
            OpadvanceDto.OPC_OP = "Y"
            OpadvanceDto.OPC_PHARM = "N"
            Dim objData As DataTable = New DataTable
            ' The outlet code comes from the first VW_OPPARAM row for the hospital. If there is no
            ' row, OU_CODE keeps whatever it held before.
            objData = GetLabOutlet(HttpContext.Current.Session("HoCode").ToString())
            If objData.Rows.Count > 0 Then
                OpadvanceDto.OU_CODE = objData.Rows(0).Item("OPC_OUCODE").ToString
            End If
            ' Outpatient advances take their counter from Session("OpCounter") and leave the
            ' pharmacy counter empty.
            OpadvanceDto.CN_CODE = HttpContext.Current.Session("OpCounter").ToString()
            OpadvanceDto.OPC_PHCNCODE = Nothing
        Else
            OpadvanceDto.OPC_OP = "N"
            OpadvanceDto.OPC_PHARM = "Y"
            OpadvanceDto.CN_CODE = Nothing
            ' Pharmacy advances take the outlet and counter from Session("PHCode") and
            ' Session("PHCounter") and leave the outpatient counter empty.
            OpadvanceDto.OU_CODE = HttpContext.Current.Session("PHCode").ToString()
            OpadvanceDto.OPC_PHCNCODE = HttpContext.Current.Session("PHCounter").ToString()
        End If
        OpadvanceDto.OPC_IP = "N"
        OpadvanceDto.OPC_BILL = "N"
        OpadvanceDto.OPC_IPCNCODE = Nothing
        OpadvanceDto.OPC_BLCNCODE = Nothing
        ' The payment fields now live on the advance. Resetting them to Nothing, the type's
        ' default, means later steps that read PharmacyDTO no longer see those amounts or card and
        ' cheque details.
        PharmacyDTO.bmcCah = Nothing
        PharmacyDTO.cheque = Nothing
        PharmacyDTO.card = Nothing
        PharmacyDTO.ChequeNo = Nothing
        PharmacyDTO.ChequeDate = Nothing
        PharmacyDTO.bank = Nothing
        PharmacyDTO.bmcAccountNo = Nothing
        PharmacyDTO.bmcCardNo = Nothing
        PharmacyDTO.bmcCardName = Nothing
        PharmacyDTO.ccauthcode = Nothing
        PharmacyDTO.cardexpirydate = Nothing
        PharmacyDTO.Sw_Code = Nothing
        PharmacyDTO.Bp_Code = Nothing
        PharmacyDTO.Bkc_Code = Nothing
        PharmacyDTO.Bmc_Banktranstype = Nothing

    End Function


    ''' <summary>
    ''' Returns the VW_OPPARAM row or rows for a hospital code, with the bill outlet, bill counter,
    ''' outlet code and separate-cash-collection flag. Nvl turns a null flag into 'N'.
    ''' GetAdvanceDetails reads OPC_OUCODE from the first row.
    ''' </summary>
    Public Function GetLabOutlet(ByVal mhcode As String) As DataTable
        Dim query As String = ""
        Dim objApp As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = objApp.GetConnectionString
            con.Open()
            cmd.Connection = con
            query = "select opc_billoutlet , OPC_BILLCOUNTER,OPC_OUCODE,nvl(OPC_SEP_CASHCOLLECTION,'N')OPC_SEP_CASHCOLLECTION from VW_OPPARAM where mh_code =?"
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the request detail rows of one bill whose Mretreqmast entry is not cancelled
    ''' (Mrc_Cancel = 'N') and belongs to the given hospital code. Count(*) with no GROUP BY always
    ''' gives one row, so a bill with no requests returns a single row whose Count is 0.
    ''' </summary>
    Public Function GetBillRefundRequestDetails(ByVal bmcslno As String, ByVal mhcode As String) As DataTable
        Dim query As String = ""
        Dim objApp As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Try
            con.ConnectionString = objApp.GetConnectionString
            con.Open()
            cmd.Connection = con
            query = "Select Nvl(Count(*),0) Count From Mretreqdetl,Mretreqmast Where Mretreqmast.Mrq_Slno = Mretreqdetl.Mrq_Slno And Bmc_Slno = ? And Mretreqmast.Mrc_Cancel = 'N' And Mretreqmast.Mh_Code = ? "
            cmd.CommandText = query
            ' The bill number binds to the first "?" and the hospital code to the second,
            ' following their order in the query text.
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


End Class
