' Reads credit-billed amounts for one document in the BIL bill module or the OPR receipt module,
' using Oracle SQL (Decode, Nvl, (+) outer joins) over OleDb. GetBILBillAmount and
' GetOPRBillAmount return a header row with visit, patient, policy and payer fields.
' BILNetAmountCalculation and OPRNetAmountCalculation return per-item lines in which refund rows
' are subtracted from the original charges. Each method opens and disposes its own connection from
' AppSettings, so the methods can be called in any order; the only state they touch is
' sClinicalUser, which every call overwrites. All placeholders are positional ?, so parameters
' must be added in the order they appear in the SQL text, and any failure is logged and returns
' Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System
Imports System.IO
Imports System.Data
Imports System.Configuration
Imports System.Xml.Serialization
Partial Public Class EclaimResubmissionDAL
    ''' <summary>
    ''' Returns a DataSet with one table holding the header row for the bill whose Bmc_Slno equals
    ''' _dto.Slno. The table is empty when that bill is cancelled, is not credit ('R') or has no
    ''' positive credit. tpain only has an effect when both the Multi setting and _dto.Hosmulti are
    ''' "Y".
    ''' </summary>
    Public Function GetBILBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim oAppSettings As New AppSettings
        Dim OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet

        Dim ssql, sWhere, showMulti As String
        ssql = "" : sWhere = ""
        Dim sTeleAdvice As String = ""
        ' A missing Multi key counts as "N". That keeps the Policymaster site filter off and makes
        ' the query use the In_Code join below.
        showMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(showMulti) Then showMulti = "N"

        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            OleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            OleDbConnection.Open()
            oOleDbCommand.Connection = OleDbConnection

            ' With Hosmulti "Y" the bill's own MH_Code must match _dto.MHcode. The clause is held
            ' back and appended last, so its parameter must also be added last.
            If _dto.Hosmulti = "Y" Then
                sTeleAdvice = " AND Billmast.MH_Code=? "
            Else
                sTeleAdvice = ""
            End If
            ' Patient is outer joined, so a bill without a matching patient row still comes back,
            ' with a null civil card number. Inc_Memberid falls back to the policy number when the
            ' member id is null. Net is the bill's net plus total tax, with nulls counted as 0;
            ' for example, 200 and a null tax give 200.
            ssql = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No," & _
"V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, V.Billdate,(Nvl(Bmn_Netamt,0)+NVL (billmast.BMN_TOTTAX,0)) Net," & _
"Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Bmn_Credit,0) Credit,V.Do_Code,Poc_Payerid,inc_payerid " & _
" From Billmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster Where Billmast.Bmc_Slno =  V.Moduleno " & _
"And Billmast.Ins_Slno = Patinsurance.Ins_Slno And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code" & _
" And Billmast.Pt_No = Patient.Pt_No(+) And V.Module = 'BIL' And Billmast.Bmc_Cacr In ('R') " & _
"And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Slno = ? And Nvl(Bmn_Credit,0) > 0 "
            ' OleDb ignores the "?" names and binds by position, and Slno goes first because its
            ' placeholder is the first in the text. A null Slno is sent as an empty string.
            oOleDbCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))

            ' Both switches must be "Y" to add the Policymaster site filter. In that case tpain
            ' "I" links the policy by insurance code and "T" links it by Tp_Code. Any other value,
            ' including the default "", adds neither link.
            If showMulti = "Y" And _dto.Hosmulti = "Y" Then
                ssql = ssql + "AND Policymaster.mh_code=? "
                oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
                If tpain = "I" Then
                    ssql += "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    ssql += "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                ' Outside the multi-site case the policy is linked by insurance code whatever
                ' tpain holds.
                ssql += "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            ssql += sTeleAdvice
            ' Example: Multi "Y", Hosmulti "Y" and tpain "T" give the parameters Slno, MHcode,
            ' MHcode for the three placeholders. Hosmulti "N" gives Slno alone.
            If sTeleAdvice <> "" Then oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))

            oOleDbCommand.CommandText = ssql
            ' Load reads every row before the Using block closes the reader, and the reader is
            ' closed before the connection is.
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
                oDataSet.Tables.Add(oDataTable)
            End Using
            OleDbConnection.Close()
            Return oDataSet
        Catch ex As Exception
            ' The log entry records the class, the method, the exception message and the current
            ' request's raw URL.
            oAppSettings.SaveTextToFile("Method : " &
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                               ex.Message & " Exception Path : " &
                      HttpContext.Current.Request.RawUrl & " - " &
                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on failure and an empty table when no row matches, so they must
            ' check for both cases.
            Return Nothing
        Finally
            ' Runs on success and on failure, so the command and connection are released even when
            ' Open or the query throws.
            oOleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per grouped item of bill _dto.Slno, with Qty, Net and Ptpay summed and
    ''' refunds counted as negative amounts. A line's doctor is the detail's requested doctor when
    ''' one is set. Otherwise it is the bill's doctor, or the detail's Bmc_Do_Code when the bill has
    ''' a Pk_Code.
    ''' </summary>
    Public Function BILNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim oAppSettings As New AppSettings
        Dim OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        ' sQuery holds both union branches. ssql adds the refund branch's site filter and the
        ' closing group-by.
        Dim sQuery As String = ""
        Dim ssql As String = ""
        Dim sTeleAdvice As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            OleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            OleDbConnection.Open()
            oOleDbCommand.Connection = OleDbConnection


            ' The same site clause is used twice: inside sQuery after the charge branch's Slno,
            ' and at the end after the refund branch's Slno.
            If _dto.Hosmulti = "Y" Then
                sTeleAdvice = " AND Billmast.MH_Code=? "
            Else
                sTeleAdvice = ""
            End If

            ' Charge lines split each detail's amount between Net and Ptpay only on credit bills
            ' ('R'); other bills contribute just their tax columns. Without a scheme code on the
            ' bill, all of Bmn_Netamt is Net. With a scheme code, a line whose Rpc_Scheme is 'N'
            ' goes wholly to Ptpay, and a scheme line gives Net = net - deduct - copayment and
            ' Ptpay = deduct + copayment. Example: net 100, deduct 10 and copay 5 on a scheme line
            ' give Net 85 plus TOTTAXCR and Ptpay 15 plus TOTTAXCH.
            sQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,Doc_name,Allowzero From ( Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " & _
"(Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCR,0)) Net, " & _
"(Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', (Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCH,0)) Ptpay, " & _
"Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype, Prodescription.Pdc_Alias Seralias,NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,initcap(Doctor.Doc_name)Doc_name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero From Billmast,Billdetl,Prodescription,Doctor " & _
"Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
"And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Slno = ? " & sTeleAdvice & _
"Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " & _
"(Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " & _
"Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
"(Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " & _
"Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " & _
"Nvl(Pdc_Eclaimtype,3) Eclaimtype, Prodescription.Pdc_Alias Seralias,Nvl(refundbilldetl.RFC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,initcap(Doctor.Doc_name)Doc_name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " & _
"From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor " & _
"Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno " & _
"And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And Billdetl.Pd_Code = Refundbilldetl.Pd_Code " & _
"And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno = ? "
            ' Each union branch has its Slno and then, when set, the site filter, bound in branch
            ' order.
            oOleDbCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))
            If sTeleAdvice <> "" Then oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
            ' The second Slno feeds the refund branch. That branch matches each refund line to its
            ' bill line by Bmc_Slno, Bmc_Cnt and Pd_Code and splits it by the same rules, using
            ' the refund's own Rfc_Cacr. It then multiplies Net and Ptpay by -1 and sets Qty to 0.
            oOleDbCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))

            ' The refund branch's site filter is appended to the end of the inner query, after its
            ' Slno placeholder, so its value is bound last.
            ssql = sQuery + sTeleAdvice
            If sTeleAdvice <> "" Then oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))

            ' The ")" closes the subquery opened in sQuery's From clause, so it must follow the
            ' appended site clause. Rows are summed per item, and the Having drops groups whose
            ' Net totals 0 unless Allowzero is something other than 'N'. Example: a line charged
            ' Net 85 and fully refunded (-85) sums to 0. It disappears when BDC_ZERORATE is null
            ' or 'N', but stays with Net 0 when it is 'Y'.
            ssql = ssql + ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "

            oOleDbCommand.CommandText = ssql

            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
                oDataSet.Tables.Add(oDataTable)
            End Using
            OleDbConnection.Close()
            Return oDataSet
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " &
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                               ex.Message & " Exception Path : " &
                      HttpContext.Current.Request.RawUrl & " - " &
                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Receipt counterpart of GetBILBillAmount, with the same columns and filters over Receiptmast
    ''' for module 'OPR'. Net comes from Rpn_Netamt plus RPN_TOTTAX, and the credit test uses
    ''' Rpn_Credit. The placeholder order and the tpain handling are identical.
    ''' </summary>
    Public Function GetOPRBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim oAppSettings As New AppSettings
        Dim OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet

        Dim ssql, sWhere, showMulti As String
        ssql = "" : sWhere = ""
        Dim sTeleAdvice As String = ""
        showMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(showMulti) Then showMulti = "N"

        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            OleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            OleDbConnection.Open()
            oOleDbCommand.Connection = OleDbConnection

            If _dto.Hosmulti = "Y" Then
                ' Here the site filter applies to the receipt's own MH_Code.
                sTeleAdvice = " AND Receiptmast.MH_Code=? "
            Else
                sTeleAdvice = ""
            End If
            ssql = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No," & _
            "V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, V.Billdate,(Nvl(Rpn_Netamt,0)+NVL (receiptmast.RPN_TOTTAX,0)) Net," & _
            "Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Rpn_Credit,0) Credit,V.Do_Code,Poc_Payerid,inc_payerid " & _
            " From Receiptmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster Where Receiptmast.Rpc_Slno =  V.Moduleno " & _
            "And Receiptmast.Ins_Slno = Patinsurance.Ins_Slno And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code" & _
            " And Receiptmast.Pt_No = Patient.Pt_No(+) And V.Module = 'OPR' And Receiptmast.Rpc_Cacr In ('R') " & _
            "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Receiptmast.Rpc_Slno = ? And Nvl(Rpn_Credit,0) > 0 "
            oOleDbCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))

            If showMulti = "Y" And _dto.Hosmulti = "Y" Then
                ssql = ssql + "AND Policymaster.mh_code=? "
                oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
                If tpain = "I" Then
                    ssql += "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    ssql += "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If
            Else
                ssql += "And Patinsurance.In_Code = Policymaster.In_Code "
            End If

            ssql += sTeleAdvice
            ' Binding order matches the bill version: Slno, then Policymaster's MHcode in the
            ' multi-site case, then the receipt's MHcode.
            If sTeleAdvice <> "" Then oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))

            oOleDbCommand.CommandText = ssql
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
                oDataSet.Tables.Add(oDataTable)
            End Using
            OleDbConnection.Close()
            Return oDataSet
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " &
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                               ex.Message & " Exception Path : " &
                      HttpContext.Current.Request.RawUrl & " - " &
                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns grouped item lines for receipt _dto.Slno and adds the doctor type's Cpt_Code as
    ''' Doc_Concpt, along with its Dtc_Alias. Each line takes its doctor directly from
    ''' Receiptdetl.Do_Code.
    ''' </summary>
    Public Function OPRNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim oAppSettings As New AppSettings
        Dim OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Dim sQuery As String = ""
        Dim ssql As String = ""
        Dim sTeleAdvice As String = ""
        Try
            sClinicalUser = oAppSettings.GetClinicalUser
            OleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            OleDbConnection.Open()
            oOleDbCommand.Connection = OleDbConnection


            If _dto.Hosmulti = "Y" Then
                sTeleAdvice = " AND Receiptmast.MH_Code=? "
            Else
                sTeleAdvice = ""
            End If

            ' Each distinct receipt line counts as Qty 1, so the summed Qty is the number of
            ' distinct lines in a group; rows identical in every selected column count once. Net
            ' and Ptpay follow the same credit and scheme split as the bill query. For example,
            ' net 50, copay 5 and deduct 5 on a scheme line give Net 40 and Ptpay 10 before tax.
            ' This branch has no Rpc_Cacr filter, so a non-credit receipt contributes only its tax
            ' columns.
            sQuery = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Concpt,Dtc_Alias, Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Doc_name,Allowzero From ( Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, NVL(Receiptdetl.RPC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " & _
"(Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
"Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
"(Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0)+ Nvl(Receiptdetl.RPN_TOTTAXCR,0)) Net, " & _
"(Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " & _
"Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
"(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0))))),0)+Nvl(Receiptdetl.RPN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias, Prodescription.Pdc_Alias Seralias,NVL(Receiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,initcap(Doc_name)Doc_name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Prodescription,Doctor,Doctype Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code And Doctor.Dt_Code = Doctype.Dt_Code And Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Receiptmast.Rpc_Slno = ? " & sTeleAdvice & _
"Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, NVl(Refundreceiptdetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " & _
"(Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
"(Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias, Prodescription.Pdc_Alias Seralias,Nvl(Refundreceiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,initcap(Doc_name)Doc_name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor,Doctype Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Doctor.Dt_Code = Doctype.Dt_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr In ('C','R') And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And Receiptdetl.Rpc_Slno = ? "
            ' Each union branch has its Slno and then its site value, if any, in branch order.
            oOleDbCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))
            If sTeleAdvice <> "" Then oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
            oOleDbCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))

            ' Appending here puts the site clause after the refund branch's Slno placeholder,
            ' which matches the final MHcode bind.
            ssql = sQuery + sTeleAdvice
            If sTeleAdvice <> "" Then oOleDbCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))

            ' Refund rows start from gross minus discount instead of a net column and are limited
            ' to credit receipts with refunds of type 'C' or 'R'. Only 'R' refunds split an
            ' amount, so a 'C' refund contributes just its negated tax. Every refund value is
            ' multiplied by -1 with Qty 0, and the Having drops groups whose Net sums to 0 unless
            ' Allowzero is something other than 'N'.
            ssql = ssql + ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Concpt,Dtc_Alias,Doc_name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"

            oOleDbCommand.CommandText = ssql

            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDataTable.Load(oOleDbDataReader)
                oDataSet.Tables.Add(oDataTable)
            End Using
            OleDbConnection.Close()
            Return oDataSet
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " &
                       System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                               ex.Message & " Exception Path : " &
                      HttpContext.Current.Request.RawUrl & " - " &
                      System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

End Class
