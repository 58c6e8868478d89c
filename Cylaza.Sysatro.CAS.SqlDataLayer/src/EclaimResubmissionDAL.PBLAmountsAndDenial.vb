' Builds and runs Oracle-style SQL (Nvl, Decode, the (+) outer join) over OleDb to read PBL bill
' data and denial corrections for e-claim resubmission. Each function opens its own connection
' from AppSettings and builds the query text from flags on the EclaimResubmissionDto. It binds
' values to positional ? markers in the order they appear in the text, then loads the single
' result set into a new DataTable held in a DataSet. GetPBLBillAmount gives the bill header
' totals, PBLNetAmountCalculation gives per-item lines with returns netted off, and
' GetDenialAmount totals denial corrections per e-claim type. On any exception the error is logged
' through AppSettings.SaveTextToFile and the function returns Nothing, so callers must check for
' that.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SqlDAL
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class EclaimResubmissionDAL

#Region "PoliceBulk Lorry Report"
    ''' <summary>
    ''' Returns the header row for the PBL bill whose Bmc_Slno equals _dto.Slno, limited to
    ''' uncancelled bills with Bmc_Cacr 'R' and a positive Bmn_Credit. tpain matters only when both
    ''' the Multi setting and _dto.Hosmulti are 'Y'. Then 'I' joins the policy on its insurer code
    ''' and 'T' joins it on Tp_Code. Any other value adds neither join, which leaves Policymaster
    ''' tied to Patinsurance by Po_Code alone.
    ''' </summary>
    Public Function GetPBLBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim objAppSetting As New AppSettings()
        Dim dbConnection As New OleDbConnection()
        Dim dbCommand As New OleDbCommand()
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim sql As String = ""
        Dim lResult As String = ""
        Dim sCon As String = ""
        Dim multi As String = ""

        ' A missing Multi key reads as Nothing and is treated as "N", which forces the plain
        ' In_Code join below whatever tpain says.
        multi = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(multi) Then
            multi = "N"
        End If


        Try
            sClinicalUser = objAppSetting.GetClinicalUser
            dbConnection.ConnectionString = objAppSetting.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The bill-level hospital filter is kept apart so it can be appended after the
            ' policy-level mh_code condition; the parameter binding further down depends on that
            ' order.
            If _dto.Hosmulti = "Y" Then
                sCon = sCon & " AND Pbillmast.MH_Code=? "
            Else
                sCon = ""
            End If
            ' The two variants differ only in Pt_No: with split 'Y', a bill with a null Pt_No (or
            ' a literal 'N') reports its Billno in that column. Net is Bmn_Netamt plus both sale
            ' taxes, Ptpay adds only the charged tax, and Credit adds only the credited tax. For
            ' example, Netamt 100, Ptpayable 20, Credit 80, tax CH 5 and tax CR 3 give Net 108,
            ' Ptpay 25 and Credit 83.
            If _dto.split = "Y" Then
                sql = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,Decode(Nvl(V.Pt_No,'N'),'N',V.Billno,V.Pt_No) Pt_No, V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " & _
              "V.Billdate,(Nvl(Bmn_Netamt,0)+(nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0))) Net,(Nvl(Rpn_Ptpayable,0)+nvl(BMN_SALETAXCH,0)) Ptpay,(Nvl(Bmn_Credit,0)+nvl(BMN_SALETAXCR,0)) Credit,V.Do_Code,Poc_Payerid,(pbillmast.Bmc_Insclame)claimformno,inc_payerid " & _
              " From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster " & _
              "Where Pbillmast.Bmc_Slno =  V.Moduleno And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And " & _
              "Pbillmast.Pt_No = Patient.Pt_No(+) And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
              "Pbillmast.Bmc_Slno = ? " & _
              "And Nvl(Bmn_Credit,0) > 0 "
                If multi = "Y" And _dto.Hosmulti = "Y" Then
                    sql = sql & "AND Policymaster.mh_code=? "

                    If tpain = "I" Then
                        sql = sql & "And Patinsurance.In_Code = Policymaster.In_Code "
                    ElseIf tpain = "T" Then
                        sql = sql & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                    End If
                Else
                    sql = sql & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If

                sql = sql & sCon
                ' For a top-up claim the insurance row is matched through bmc_copayded_insslno
                ' instead of Pbillmast.Ins_Slno, so a different Patinsurance row, with its own
                ' member id and payer, can come back.
                If _dto.TopUp = True Then
                    sql = sql & "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
                Else
                    sql = sql & "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
                End If
            Else

                ' Same query as the split branch except that V.Pt_No is returned as stored, even
                ' when null.
                sql = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, " & _
               "V.Billdate,(Nvl(Bmn_Netamt,0)+(nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0))) Net,(Nvl(Rpn_Ptpayable,0)+nvl(BMN_SALETAXCH,0)) Ptpay,(Nvl(Bmn_Credit,0)+nvl(BMN_SALETAXCR,0)) Credit,V.Do_Code,Poc_Payerid,(pbillmast.Bmc_Insclame)claimformno,inc_payerid " & _
               " From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster " & _
               "Where Pbillmast.Bmc_Slno =  V.Moduleno And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And " & _
               "Pbillmast.Pt_No = Patient.Pt_No(+) And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
               "Pbillmast.Bmc_Slno = ? " & _
               "And Nvl(Bmn_Credit,0) > 0 "
                If multi = "Y" And _dto.Hosmulti = "Y" Then
                    sql = sql & "AND Policymaster.mh_code=? "

                    If tpain = "I" Then
                        sql = sql & "And Patinsurance.In_Code = Policymaster.In_Code "
                    ElseIf tpain = "T" Then
                        sql = sql & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                    End If
                Else
                    sql = sql & "And Patinsurance.In_Code = Policymaster.In_Code "
                End If

                sql = sql & sCon
                If _dto.TopUp = True Then
                    sql = sql & "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
                Else
                    sql = sql & "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
                End If
            End If
            ' OleDb ignores these names and binds by position, so values are added in marker
            ' order: bill serial, then policy mh_code, then bill mh_code. Appending "" turns a
            ' Nothing property into an empty string, so the parameter still gets a value.
            dbCommand.Parameters.AddWithValue("@Slno", _dto.Slno & "")
            If multi = "Y" And _dto.Hosmulti = "Y" Then dbCommand.Parameters.AddWithValue("@PolicyMHcode", _dto.MHcode & "")
            ' sCon is non-empty exactly when Hosmulti is 'Y', the same condition that put its
            ' marker into the text.
            If sCon <> "" Then dbCommand.Parameters.AddWithValue("@MHcode", _dto.MHcode & "")
            dbCommand.CommandText = sql
            ' The table is added to the DataSet after loading, so a bill that fails any filter
            ' yields a DataSet with one empty table rather than Nothing.
            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader
                dt.Load(dbReader)
                ds.Tables.Add(dt)
            End Using
            dbConnection.Close()

            Return ds

        Catch ex As Exception
            ' Logs the method name, the message and the request URL; execution then reaches End
            ' Function, so the caller gets Nothing.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Disposal runs on both success and failure; the Close above only releases the
            ' connection earlier on the success path.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the billed items of one PBL bill with returns netted off. The inner UNION ALL yields
    ''' sold lines from Pbilldetl and returned lines from Mretdetl, matched to the exact bill line
    ''' by item code, document number, document type and line serial, and negated. The outer query
    ''' groups by item and sums Qty, Net, Loose and Ptpay; HAVING Sum(Net) &lt;&gt; 0 drops items
    ''' whose sales and returns cancel. For example, 10 units sold for 50 with 4 returned for 20
    ''' gives Qty 6 and Net 30, while returning all 10 removes the item.
    ''' </summary>
    Public Function PBLNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim objAppSetting As New AppSettings()
        Dim dbConnection As New OleDbConnection()
        Dim dbCommand As New OleDbCommand()
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim sql As String = ""
        Dim lResult As String = ""
        Dim sCon As String = ""
        Try
            sClinicalUser = objAppSetting.GetClinicalUser
            dbConnection.ConnectionString = objAppSetting.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The hospital filter is appended to both halves of the union, so when it is present
            ' it adds two ? markers.
            If _dto.Hosmulti = "Y" Then
                sCon = " AND Pbillmast.MH_Code=? "
            Else
                sCon = ""
            End If
            ' Split and non-split differ only in Doc_Moh. Split outer-joins Refdoctor and reports
            ' the referring doctor's registration number when Bmc_Eclaimrefdocode is set, and the
            ' billing doctor's otherwise. Non-split always reports the billing doctor.
            If _dto.split = "Y" Then
                ' For a sale line with Bmc_Cacr 'R', a null Sc_Code puts the whole Bdn_Amount in
                ' Net. With Sc_Code set but no Rpc_Scheme, the whole amount goes to Ptpay; with
                ' both set, Net is the amount minus Rpn_Copayment and Ptpay is the copayment. So
                ' amount 100 with copayment 20 under a scheme gives Net 80 and Ptpay 20. Any other
                ' Cacr leaves only the credited tax in Net and the charged tax in Ptpay. Returns
                ' follow the same rules on Mrn_Amount minus Mrn_Disamt. DISTINCT applies only to
                ' the sales half.
                sql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Doc_name,Ins_ApprovalCode " & _
            " From ( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
            " Pbilldetl.Bdc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
            " (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0)," & _
            " Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net," & _
            " (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0," & _
            " Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay," & _
            " Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype," & _
            " Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,initcap(Doctor.Doc_name)Doc_name,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode" & _
            " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor" & _
            " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
            " And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Pbilldetl.It_Code = Meddesc.It_Code" & _
            " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N'" & _
            " And Pbillmast.Bmc_Slno = ?" & sCon & _
            " Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
            "Nvl(Mrn_Qty,0) * -1 Qty," & _
            " Mretdetl.Mrc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
            " (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-'," & _
            "Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))-" & _
            " (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * -1 Net," & _
            " (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N'," & _
            " (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay," & _
            " Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype," & _
            " Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,initcap(Doctor.Doc_name)Doc_name,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode" & _
            " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor" & _
            " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno" & _
            " And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno" & _
            " And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno" & _
            " And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
            " And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Mretdetl.It_Code = Meddesc.It_Code" & _
            " And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" & _
            " And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? "
                sql = sql & sCon
                ' InvDate and Ins_ApprovalCode are part of the grouping key, so the same item
                ' billed on different dates or under different approvals stays on separate lines.
                sql = sql & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Doc_name,Ins_ApprovalCode Having Sum(Net) <> 0"



            Else
                ' Same shape as the split branch, but without Refdoctor, and Doc_Moh is always the
                ' billing doctor's registration number.
                sql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Doc_name,Ins_ApprovalCode From" & _
             " ( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
            " Pbilldetl.Bdc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
             " (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0)," & _
            " Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net," & _
               " (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0," & _
            " Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay," & _
           " Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype," & _
            " Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,initcap(Doctor.Doc_name)Doc_name,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_ApprovalCode" & _
            " From Pbillmast,Pbilldetl,Meddesc,Doctor" & _
            " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
              " And Pbilldetl.It_Code = Meddesc.It_Code" & _
            " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N'" & _
            " And Pbillmast.Bmc_Slno = ?" & sCon & _
            " Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
            "Nvl(Mrn_Qty,0) * -1 Qty," & _
            " Mretdetl.Mrc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
            " (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-'," & _
            "Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))-" & _
       " (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * -1 Net," & _
              " (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N'," & _
            " (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay," & _
          " Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype," & _
            " Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,initcap(Doctor.Doc_name)Doc_name,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_ApprovalCode" & _
            " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor" & _
            " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno" & _
            " And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno" & _
            " And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno" & _
            " And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
        " And Mretdetl.It_Code = Meddesc.It_Code" & _
           " And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" & _
            " And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? "
                sql = sql & sCon
                sql = sql & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Doc_name,Ins_ApprovalCode Having Sum(Net) <> 0"
            End If

            ' Binding follows marker order: sales-half serial, its mh_code if present,
            ' returns-half serial, its mh_code if present. Both serials carry _dto.Slno, so the
            ' two halves read the same bill.
            dbCommand.Parameters.AddWithValue("@Slno", _dto.Slno & "")
            If sCon <> "" Then dbCommand.Parameters.AddWithValue("@MHcode", _dto.MHcode & "")
            dbCommand.Parameters.AddWithValue("@RetSlno", _dto.Slno & "")
            If sCon <> "" Then dbCommand.Parameters.AddWithValue("@MHcode", _dto.MHcode & "")
            dbCommand.CommandText = sql
            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader
                dt.Load(dbReader)
                ds.Tables.Add(dt)
            End Using
            dbConnection.Close()

            Return ds
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function
    ' Display denial amount and denial copay
    Public Function GetDenialAmount(ByVal _dto As EclaimResubmissionDto) As DataSet
        ' Sums correctionamt and correctioncopay per eclaimtype from saved, active denial rows of
        ' one bill and module whose Billdate falls within Fdate to Tdate.
        Dim objAppSetting As New AppSettings()
        Dim dbConnection As New OleDbConnection()
        Dim dbCommand As New OleDbCommand()
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim sql As String = ""
        Dim lResult As String = ""
        Dim sCon As String = ""
        Try
            sClinicalUser = objAppSetting.GetClinicalUser
            dbConnection.ConnectionString = objAppSetting.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' OPR and BIL ignore TopUp, while other modules keep only ECC_TOPUPCLAIM 'Y' rows when
            ' TopUp is set. In both groups, GenerateBill False also keeps only rows whose
            ' genstatus is null.
            If _dto.Modules = "OPR" Or _dto.Modules = "BIL" Then
                If _dto.GenerateBill = False Then
                    ' stdcon1 is inserted verbatim after the trimmed denial-code join, so it must
                    ' be empty or start with a connector such as And, and it must contain no ?
                    ' marker, or the three bound values would shift. Dates are formatted day first
                    ' and bounded at 00:00:00 and 23:59:59, so both end days are included in full.
                    sql = "Select sum(correctionamt)correctionamt,sum(correctioncopay)correctioncopay,eclaimtype " & _
                           "From Eclaimdenial,Eclaimdenialcode " & _
                           "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " & _dto.stdcon1 & " " & _
                           "And Substr(Billno,5)=? And substr(billno,1,4)=? And module=? And savestatus='Y' And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And status='Y' And genstatus is null group by eclaimtype "
                Else
                    sql = "Select sum(correctionamt)correctionamt,sum(correctioncopay)correctioncopay,eclaimtype " & _
                           "From Eclaimdenial,Eclaimdenialcode " & _
                           "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " & _dto.stdcon1 & " " & _
                           "And Substr(Billno,5)=? And substr(billno,1,4)=? And module=? And savestatus='Y' And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And status='Y' group by eclaimtype"
                End If
            Else
                If _dto.GenerateBill = False Then
                    sql = "Select sum(correctionamt)correctionamt,sum(correctioncopay)correctioncopay ,eclaimtype " & _
                           "From Eclaimdenial,Eclaimdenialcode " & _
                           "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " & _dto.stdcon1 & " " & _
                           "And Substr(Billno,5)=? And substr(billno,1,4)=? And module=? And savestatus='Y' And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    ' The top-up condition is added before the fixed status tail so that the group
                    ' by clause still closes the statement in either case.
                    If _dto.TopUp = True Then
                        sql = sql & " AND eclaimdenial.ECC_TOPUPCLAIM = 'Y' "
                    End If
                    sql = sql & "And status='Y' And genstatus is null  group by eclaimtype "
                Else
                    sql = "Select sum(correctionamt)correctionamt,sum(correctioncopay)correctioncopay,eclaimtype " & _
                           "From Eclaimdenial,Eclaimdenialcode " & _
                           "Where  Trim(Eclaimdenialcode.Denial_Code)=Trim(Eclaimdenial.Denialcode) " & _dto.stdcon1 & " " & _
                           "And Substr(Billno,5)=? And substr(billno,1,4)=? And module=? And savestatus='Y' And Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    ' Same top-up restriction as in the branch above; only the genstatus condition
                    ' differs between the two.
                    If _dto.TopUp = True Then
                        sql = sql & " AND eclaimdenial.ECC_TOPUPCLAIM = 'Y' "
                    End If
                    sql = sql & "And status='Y' group by eclaimtype "
                End If
            End If

            ' The stored billno is split at its fourth character: positions 5 onward must equal
            ' _dto.Billno, and the first four must equal the first four characters of _dto.Slno.
            ' For example, a stored ABCD0042 matches Billno 0042 when Slno starts with ABCD.
            ' Substring throws if Slno is Nothing or shorter than four characters, and the Catch
            ' then logs the error and returns Nothing.
            dbCommand.Parameters.AddWithValue("@Billno", _dto.Billno & "")
            dbCommand.Parameters.AddWithValue("@BillPrefix", _dto.Slno.Substring(0, 4))
            dbCommand.Parameters.AddWithValue("@Module", _dto.Modules & "")

            dbCommand.CommandText = sql
            Using dbReader As OleDbDataReader = dbCommand.ExecuteReader
                dt.Load(dbReader)
                ds.Tables.Add(dt)
            End Using
            dbConnection.Close()

            Return ds
        Catch ex As Exception
            ' Same logging path as the other functions; the caller receives Nothing instead of a
            ' DataSet.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


#End Region
End Class
