' Reads pharmacy billing totals from an Oracle database through OLE DB for the IP number or bill
' number passed in. GET_PHARMACYDATA groups sale lines and return lines of non-cancelled bills by
' Pk_Code and splits each amount into a payable part and a credit part, based on the bill's
' Sc_Code and each line's Rpc_Scheme. GetPharmacyScheme sums the amount of one bill's lines that
' are outside a scheme. Each method opens its own connection from AppSettings and loads a
' DataTable from a reader. On any exception it logs through AppSettings.SaveTextToFile and returns
' Nothing instead of rethrowing, so callers must tell a Nothing result apart from an empty table.
Imports System.Data.OleDb
Imports System.IO
Imports Cylaza.Sysatro.CAS.CoreFx
Partial Public Class IpDischargeBillDAL


    ''' <summary>
    ''' Returns one row per Pk_Code with summed sale columns (Gross, Discount, Net, Credit, tax,
    ''' cess, copay and split columns) and summed return columns (the Ret-prefixed ones) for the
    ''' given ipno. Bills count only if Bmc_Cancel is 'N' or null and Bmc_Cacr is 'I'. dmcSlno
    ''' narrows the bills as described at the filter below. Because VB compares Nothing as equal to
    ''' "", passing Nothing for dmcSlno behaves the same as leaving it empty.
    ''' </summary>
    Public Function GET_PHARMACYDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Try

            ' The connection is opened before any SQL is built, so a bad connection string or an
            ' unreachable server goes straight to the Catch block and the method returns Nothing.
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sqlStr = "SELECT SUM(NVL(Bmn_Gramt,0)) Gross, " & _
                     "  SUM(NVL(Bmn_Disamt,0)) Discount, " & _
                     "  SUM(NVL(Bmn_Netamt,0)) Net, " & _
                     "  SUM(NVL(Bmn_Credit,0)) Credit, " & _
                     "  SUM(NVL(Bmn_Saletaxch,0)) Taxch, " & _
                     "  SUM(NVL(Bmn_Saletaxcr,0)) Taxcr, " & _
                     "  SUM(NVL(Bmn_Cessch,0)) Cessch, " & _
                     "  SUM(NVL(Bmn_Cesscr,0)) Cesscr, " & _
                     "  SUM(NVL(Rpn_Totcopayment,0)) Copay, " & _
                     "  SUM(NVL(Billpayable,0)) Ptpay, " & _
                     "  SUM(NVL(Pt_Noninsurd,0)) Noninsured, " & _
                     "  SUM(NVL(Retgross,0)) Retgross, " & _
                     "  SUM(NVL(Retnetamt,0)) Retnet, " & _
                     "  SUM(NVL(Retdiscount,0)) Retdiscount, " & _
                     "  SUM(NVL(Rettaxch,0)) Rettaxch, " & _
                     "  SUM(NVL(Rettaxcr,0)) Rettaxcr, " & _
                     "  SUM(NVL(Retcessch,0)) Retcessch, " & _
                     "  SUM(NVL(Retcesscr,0)) Retcesscr, " & _
                     "  SUM(NVL(Retptpay,0)) Retptpay, " & _
                     "  SUM(NVL(Retcopay,0)) Retcopay, " & _
                     "  SUM(NVL(Retnoninsured,0)) Retnoninsured, " & _
                     "  SUM(NVL(Retcredit,0)) Retcredit, " & _
                     "  SUM(NVL(Taxinsch,0)) Taxinsch, " & _
                     "  SUM(NVL(Taxinscr,0)) Taxinscr, " & _
                     "  SUM(NVL(Taxnoninsch,0)) Taxnoninsch, " & _
                     "  SUM(NVL(Taxnoninscr,0)) Taxnoninscr, " & _
                     "  SUM(NVL(Split1ch,0)) Split1ch, " & _
                     "  SUM(NVL(Split2ch,0)) Split2ch, " & _
                     "  SUM(NVL(Split1cr,0)) Split1cr, " & _
                     "  SUM(NVL(Split2cr,0)) Split2cr, " & _
                     "  SUM(NVL(Rettaxinsch,0)) Rettaxinsch, " & _
                     "  SUM(NVL(Rettaxinscr,0)) Rettaxinscr, " & _
                     "  SUM(NVL(Rettaxnoninsch,0)) Rettaxnoninsch, " & _
                     "  SUM(NVL(Rettaxnoninscr,0)) Rettaxnoninscr, " & _
                     "  SUM(NVL(Retsplit1ch,0)) Retsplit1ch, " & _
                     "  SUM(NVL(Retsplit2ch,0)) Retsplit2ch, " & _
                     "  SUM(NVL(Retsplit1cr,0)) Retsplit1cr, " & _
                     "  SUM(NVL(Retsplit2cr,0)) Retsplit2cr" & _
                     " FROM " & _
                     "  (SELECT SUM(NVL(Pbillmast.Bmn_Gramt,0)) Bmn_Gramt, " & _
                     "    SUM(NVL(Pbillmast.Bmn_Disamt,0)) Bmn_Disamt, " & _
                     "    SUM(NVL(Pbillmast.Bmn_Netamt,0)) Bmn_Netamt, " & _
                     "    SUM(NVL(Bmn_Credit,0)) Bmn_Credit, " & _
                     "    SUM(NVL(Pbillmast.Bmn_Saletaxch,'0')) Bmn_Saletaxch, " & _
                     "    SUM(NVL(Pbillmast.Bmn_Saletaxcr,'0')) Bmn_Saletaxcr, " & _
                     "    SUM(NVL(Pbillmast.Bmn_Cessch,'0')) Bmn_Cessch, " & _
                     "    SUM(NVL(Pbillmast.Bmn_Cesscr,'0')) Bmn_Cesscr, " & _
                     "    SUM(NVL(Rpn_Totcopayment,'0')) Rpn_Totcopayment, " & _
                     "    SUM(NVL(Pbillmast.Rpn_Ptpayable, 0)) Billpayable, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',NVL(Bdn_Amount,0),DECODE(NVL(Rpc_Scheme,'N'),'N',NVL(Bdn_Amount,0),0))) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Pt_Noninsurd, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',0,DECODE(NVL(Rpc_Scheme,'N'),'Y',NVL(Bdn_Tottaxch,0),0))) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Taxinsch, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',0,DECODE(NVL(Rpc_Scheme,'N'),'Y',NVL(Bdn_Tottaxcr,0),0))) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Taxinscr, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',NVL(Bdn_Tottaxch,0),DECODE(NVL(Rpc_Scheme,'N'),'N',NVL(Bdn_Tottaxch,0),0))) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Taxnoninsch, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',NVL(Bdn_Tottaxcr,0),DECODE(NVL(Rpc_Scheme,'N'),'N',NVL(Bdn_Tottaxcr,0),0))) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Taxnoninscr, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(NVL(BDN_TAXSPLIT1CH,0)) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Split1ch, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(NVL(BDN_TAXSPLIT2CH,0)) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Split2ch, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(NVL(BDN_TAXSPLIT1CR,0)) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Split1cr, " & _
                     "    SUM(NVL( " & _
                     "    (SELECT SUM(NVL(BDN_TAXSPLIT2CR,0)) " & _
                     "    FROM Pbilldetl " & _
                     "    WHERE Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                     "    ),0)) Split2cr, " & _
                     "    0 Retgross, " & _
                     "    0 Retnetamt, " & _
                     "    0 Retdiscount, " & _
                     "    0 Rettaxch, " & _
                     "    0 Rettaxcr, " & _
                     "    0 Retcessch, " & _
                     "    0 Retcesscr, " & _
                     "    0 Retptpay, " & _
                     "    0 Retcopay, " & _
                     "    0 Retnoninsured, " & _
                     "    0 Retcredit, " & _
                     "    0 Rettaxinsch, " & _
                     "    0 Rettaxinscr, " & _
                     "    0 Rettaxnoninsch, " & _
                     "    0 Rettaxnoninscr, " & _
                     "    0 Retsplit1ch, " & _
                     "    0 Retsplit2ch, " & _
                     "    0 Retsplit1cr, " & _
                     "    0 Retsplit2cr " & _
                     "  FROM Pbillmast " & _
                     "  WHERE NVL(Bmc_Cancel,'N')        = 'N' " & _
                     "  AND Bmc_Cacr                     = 'I' " & _
                     "  AND Ip_No                 = '" & ipno & "' "
            If dmcSlno <> "" Then
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, '" & dmcSlno & "') = '" & dmcSlno & "' "
            Else
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, ' ') = ' ' "
            End If
            sqlStr += "  UNION ALL " & _
                     "  SELECT 0 Bmn_Gramt, " & _
                     "    0 Bmn_Disamt, " & _
                     "    0 Bmn_Netamt, " & _
                     "    0 Bmn_Credit, " & _
                     "    0 Bmn_Saletaxch, " & _
                     "    0 Bmn_Saletaxcr, " & _
                     "    0 Bmn_Cessch, " & _
                     "    0 Bmn_Cesscr, " & _
                     "    0 Rpn_Totcopayment, " & _
                     "    0 Billpayable, " & _
                     "    0 Pt_Noninsurd, " & _
                     "    0 Taxinsch, " & _
                     "    0 Taxinscr, " & _
                     "    0 Taxnoninsch, " & _
                     "    0 Taxnoninscr, " & _
                     "    0 Split1ch, " & _
                     "    0 Split2ch, " & _
                     "    0 Split1cr, " & _
                     "    0 Split2cr, " & _
                     "    SUM(NVL(Mretdetl.Mrn_Amount,0)) Retgross, " & _
                     "    SUM(NVL(Mretdetl.Mrn_Amount,0)-(NVL(Mretdetl.Mrn_Disamt,0))) Retnetamt, " & _
                     "    SUM(NVL(Mretdetl.Mrn_Disamt,0)) Retdiscount, " & _
                     "    SUM(NVL(Mrn_Tottaxch,0)) Rettaxch, " & _
                     "    SUM(NVL(Mrn_Tottaxcr,0)) Rettaxcr, " & _
                     "    SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',NVL(Mretdetl.Mrn_Cess,0),DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                     "NVL(Mretdetl.Mrn_Cess,0),0))) Retcessch, " & _
                     "    SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',0,DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N',0, " & _
                     "NVL(Mretdetl.Mrn_Cess,0)))) Retcesscr, " & _
                     "    SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',(NVL(Mretdetl.Mrn_Amount,0)-NVL(Mretdetl.Mrn_Disamt,0)), " & _
                     "DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                     "(NVL(Mretdetl.Mrn_Amount,0)-NVL(Mretdetl.Mrn_Disamt,0)),(NVL(Mretdetl.Rpn_Rtcopayment,0))))) Retptpay, " & _
                     "    SUM(NVL(Rpn_Rtcopayment,0))Retcopay, " & _
                     "    SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',(NVL(Mretdetl.Mrn_Amount,0) " & _
                     "                                            -NVL(Mretdetl.Mrn_Disamt,0)),DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                     "(NVL(Mretdetl.Mrn_Amount,0) -NVL(Mretdetl.Mrn_Disamt,0)),0))) Retnoninsured, " & _
                     "    SUM(DECODE(NVL(Pbillmast.Sc_Code,'-'),'-',0,DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N',0, " & _
                     "(NVL(Mretdetl.Mrn_Amount,0)-NVL(Mretdetl.Mrn_Disamt,0))-(NVL(Mretdetl.Rpn_Rtcopayment,0))))) Retcredit, " & _
                     "    SUM(DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'Y',NVL(Mrn_Tottaxch,0),0)) Rettaxinsch, " & _
                     "    SUM(DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'Y',NVL(Mrn_Tottaxcr,0),0)) Rettaxinscr, " & _
                     "    SUM(DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N',NVL(Mrn_Tottaxch,0),0)) Rettaxnoninsch, " & _
                     "    SUM(DECODE(NVL(Mretdetl.Rpc_Scheme,'N'),'N',NVL(Mrn_Tottaxcr,0),0)) Rettaxnoninscr, " & _
                     "    SUM(NVL(MRN_TAXSPLIT1CH,0)) Retsplit1ch, " & _
                     "    SUM(NVL(MRN_TAXSPLIT2CH,0)) Retsplit2ch, " & _
                     "    SUM(NVL(MRN_TAXSPLIT1CR,0)) Retsplit1cr, " & _
                     "    SUM(NVL(MRN_TAXSPLIT2CR,0)) Retsplit2cr " & _
                     "  FROM Mretdetl, " & _
                     "    Pbillmast " & _
                     "  WHERE Mretdetl.Bmc_Slno           = Pbillmast.Bmc_Slno " & _
                     "  AND Pbillmast.Bmc_Cacr            = 'I' " & _
                     "  AND Mretdetl.Mrc_Cacr             = 'I' " & _
                     "  AND NVL(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                     "  AND NVL(Mretdetl.Mrc_Cancel,'N')  = 'N' " & _
                     "  AND Pbillmast.Ip_No               = '" & ipno & "' "
            If dmcSlno <> "" Then
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, '" & dmcSlno & "') = '" & dmcSlno & "' "
            Else
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, ' ') = ' ' "
            End If
            sqlStr += "  )"

            ' The inner sale branch works per detail line, grouped by Pk_Code. Bmn_Gramt is
            ' Bdn_Amount plus the line discount, and Bmn_Netamt is Bdn_Amount. A line is treated
            ' as insured only when the bill has a Sc_Code and the line's Rpc_Scheme is not 'N' or
            ' null. Example: amount 90, discount 10, copayment 20 on an insured line gives gross
            ' 100, net 90, credit 70, Billpayable 20 and Pt_Noninsurd 0. The same line under
            ' Rpc_Scheme 'N' gives credit 0, Billpayable 90 and Pt_Noninsurd 90.
            sqlStr = "Select Sum(Nvl(Bmn_Gramt,0)) Gross, " & _
                     "Sum(Nvl(Bmn_Disamt,0)) Discount, " & _
                     "Sum(Nvl(Bmn_Netamt,0)) Net, " & _
                     "Sum(Nvl(Bmn_Credit,0)) Credit, " & _
                     "Sum(Nvl(Bmn_Saletaxch,0)) Taxch, " & _
                     "Sum(Nvl(Bmn_Saletaxcr,0)) Taxcr, " & _
                     "Sum(Nvl(Bmn_Cessch,0)) Cessch, " & _
                     "Sum(Nvl(Bmn_Cesscr,0)) Cesscr, " & _
                     "Sum(Nvl(Rpn_Totcopayment,0)) Copay, " & _
                     "Sum(Nvl(Billpayable,0)) Ptpay, " & _
                     "Sum(Nvl(Pt_Noninsurd,0)) Noninsured, " & _
                     "Sum(Nvl(Retgross,0)) Retgross, " & _
                     "Sum(Nvl(Retnetamt,0)) Retnet, " & _
                     "Sum(Nvl(Retdiscount,0)) Retdiscount, " & _
                     "Sum(Nvl(Rettaxch,0)) Rettaxch, " & _
                     "Sum(Nvl(Rettaxcr,0)) Rettaxcr, " & _
                     "Sum(Nvl(Retcessch,0)) Retcessch, " & _
                     "Sum(Nvl(Retcesscr,0)) Retcesscr, " & _
                     "Sum(Nvl(Retptpay,0)) Retptpay, " & _
                     "Sum(Nvl(Retcopay,0)) Retcopay, " & _
                     "Sum(Nvl(Retnoninsured,0)) Retnoninsured, " & _
                     "Sum(Nvl(Retcredit,0)) Retcredit, " & _
                     "Sum(Nvl(Taxinsch,0)) Taxinsch, " & _
                     "Sum(Nvl(Taxinscr,0)) Taxinscr, " & _
                     "Sum(Nvl(Taxnoninsch,0)) Taxnoninsch, " & _
                     "Sum(Nvl(Taxnoninscr,0)) Taxnoninscr, " & _
                     "Sum(Nvl(Split1ch,0)) Split1ch, " & _
                     "Sum(Nvl(Split2ch,0)) Split2ch, " & _
                     "Sum(Nvl(Split1cr,0)) Split1cr, " & _
                     "Sum(Nvl(Split2cr,0)) Split2cr, " & _
                     "Sum(Nvl(Rettaxinsch,0)) Rettaxinsch, " & _
                     "Sum(Nvl(Rettaxinscr,0)) Rettaxinscr, " & _
                     "Sum(Nvl(Rettaxnoninsch,0)) Rettaxnoninsch, " & _
                     "Sum(Nvl(Rettaxnoninscr,0)) Rettaxnoninscr, " & _
                     "Sum(Nvl(Retsplit1ch,0)) Retsplit1ch, " & _
                     "Sum(Nvl(Retsplit2ch,0)) Retsplit2ch, " & _
                     "Sum(Nvl(Retsplit1cr,0)) Retsplit1cr, " & _
                     "Sum(Nvl(Retsplit2cr,0)) Retsplit2cr, Pk_Code " & _
                     "From ( " & _
                     "Select Sum(Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0)) Bmn_Gramt, " & _
                     "Sum(Nvl(Pbilldetl.Bmn_Disamt,0)) Bmn_Disamt, " & _
                     "Sum(Nvl(Pbilldetl.Bdn_Amount,0)) Bmn_Netamt, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,Nvl(Pbilldetl.Bdn_Amount,0)- " & _
                         "Nvl(Pbilldetl.Rpn_Copayment,0)) ) ) Bmn_Credit, " & _
                     "Sum(Nvl(Pbilldetl.Bdn_Tottaxch,0)) Bmn_Saletaxch, " & _
                     "Sum(Nvl(Pbilldetl.Bdn_Tottaxcr,0)) Bmn_Saletaxcr, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bmn_Cess,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',Nvl(Pbilldetl.Bmn_Cess ,0),0))) Bmn_Cessch, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,Nvl(Pbilldetl.Bmn_Cess,0)))) Bmn_Cesscr, " & _
                     "Sum(Nvl(Pbilldetl.Rpn_Copayment,0)) Rpn_Totcopayment, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',Nvl(Pbilldetl.Bdn_Amount,0),Nvl(Pbilldetl.Rpn_Copayment,0)) ) ) Billpayable, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Bdn_Amount,0),Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bdn_Amount,0),0))) Pt_Noninsurd, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Bdn_Tottaxch,0),0))) Taxinsch, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Bdn_Tottaxcr,0),0))) Taxinscr, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Bdn_Tottaxch,0),Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bdn_Tottaxch,0),0))) Taxnoninsch, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Bdn_Tottaxcr,0),Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bdn_Tottaxcr,0),0))) Taxnoninscr, " & _
                     "Sum(Nvl(Bdn_Taxsplit1ch,0)) Split1ch, " & _
                     "Sum(Nvl(Bdn_Taxsplit2ch,0)) Split2ch, " & _
                     "Sum(Nvl(Bdn_Taxsplit1cr,0)) Split1cr, " & _
                     "Sum(Nvl(Bdn_Taxsplit2cr,0)) Split2cr, " & _
                     "0 Retgross, " & _
                     "0 Retnetamt, " & _
                     "0 Retdiscount, " & _
                     "0 Rettaxch, " & _
                     "0 Rettaxcr, " & _
                     "0 Retcessch, " & _
                     "0 Retcesscr, " & _
                     "0 Retptpay, " & _
                     "0 Retcopay, " & _
                     "0 Retnoninsured, " & _
                     "0 Retcredit, " & _
                     "0 Rettaxinsch, " & _
                     "0 Rettaxinscr, " & _
                     "0 Rettaxnoninsch, " & _
                     "0 Rettaxnoninscr, " & _
                     "0 Retsplit1ch, " & _
                     "0 Retsplit2ch, " & _
                     "0 Retsplit1cr, " & _
                     "0 Retsplit2cr, Pbilldetl.Pk_Code " & _
                     "From Pbillmast, Pbilldetl Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And   " & _
                         "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And   Pbillmast.Bmc_Cacr = 'I' And   Ip_No = ? "
            ' OLE DB binds "?" placeholders by position, not by name. Each AddWithValue must
            ' therefore be made in the same order as its "?" appears in the final text: ipno, then
            ' optionally dmcSlno twice, then ipno again for the return branch, then optionally
            ' dmcSlno twice. A Nothing ipno is sent as an empty string.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            ' With a dmcSlno, NVL(Dmc_Slno, x) = x keeps bills whose Dmc_Slno equals the value and
            ' also bills whose Dmc_Slno is null. For example, "D5" keeps bills with 'D5' or null
            ' and drops a bill with 'D4'. The same value is bound for both placeholders.
            If dmcSlno <> "" Then
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, ?) = ? "
                cmd.Parameters.AddWithValue("?", dmcSlno)
                cmd.Parameters.AddWithValue("?", dmcSlno)
            Else
                ' Without a dmcSlno, only bills whose Dmc_Slno is null (or holds a single space)
                ' pass. This branch adds no parameters, so the positional order stays correct.
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, ' ') = ' ' "
            End If
            ' The sale branch fills every return column with 0, and the return branch below fills
            ' every sale column with 0, so the outer SUM per Pk_Code can add the two branches
            ' together. UNION ALL matches columns by position. Any new column must be inserted at
            ' the same position in both branches and added to the outer select. Return rows take
            ' Pk_Code by joining Mretdetl to Pbilldetl on bill number, item and document keys.
            ' Example for an insured return: amount 50, discount 5, copayment 10 gives Retnetamt
            ' 45, Retptpay 10, Retcredit 35 and Retnoninsured 0. The Rettaxins and Rettaxnonins
            ' columns check only the return line's Rpc_Scheme, not the bill's Sc_Code.
            sqlStr += "Group By Pbilldetl.Pk_Code " & _
                     "Union All " & _
                     "Select 0 Bmn_Gramt, " & _
                     "0 Bmn_Disamt, " & _
                     "0 Bmn_Netamt, " & _
                     "0 Bmn_Credit, " & _
                     "0 Bmn_Saletaxch, " & _
                     "0 Bmn_Saletaxcr, " & _
                     "0 Bmn_Cessch, " & _
                     "0 Bmn_Cesscr, " & _
                     "0 Rpn_Totcopayment, " & _
                     "0 Billpayable, " & _
                     "0 Pt_Noninsurd, " & _
                     "0 Taxinsch, " & _
                     "0 Taxinscr, " & _
                     "0 Taxnoninsch, " & _
                     "0 Taxnoninscr, " & _
                     "0 Split1ch, " & _
                     "0 Split2ch, " & _
                     "0 Split1cr, " & _
                     "0 Split2cr, " & _
                     "Sum(Nvl(Mretdetl.Mrn_Amount,0)) Retgross, " & _
                     "Sum(Nvl(Mretdetl.Mrn_Amount,0) - (Nvl(Mretdetl.Mrn_Disamt,0))) Retnetamt, " & _
                     "Sum(Nvl(Mretdetl.Mrn_Disamt,0)) Retdiscount, " & _
                     "Sum(Nvl(Mrn_Tottaxch,0)) Rettaxch, " & _
                     "Sum(Nvl(Mrn_Tottaxcr,0)) Rettaxcr, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Cess,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',Nvl(Mretdetl.Mrn_Cess, " & _
                         "0),0))) Retcessch, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,Nvl(Mretdetl.Mrn_Cess,0)))) Retcesscr, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Decode(Nvl(Mretdetl.Rpc_Scheme, " & _
                         "'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)), (Nvl(Mretdetl.Rpn_Rtcopayment,0))))) Retptpay, " & _
                     "Sum(Nvl(Mretdetl.Rpn_Rtcopayment,0)) Retcopay, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Decode(Nvl(Mretdetl.Rpc_Scheme, " & _
                         "'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),0))) Retnoninsured, " & _
                     "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt " & _
                         ",0)) - " & _
                         "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))) Retcredit, " & _
                     "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mrn_Tottaxch,0),0)) Rettaxinsch, " & _
                     "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'Y',Nvl(Mrn_Tottaxcr,0),0)) Rettaxinscr, " & _
                     "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',Nvl(Mrn_Tottaxch,0),0)) Rettaxnoninsch, " & _
                     "Sum(Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',Nvl(Mrn_Tottaxcr,0),0)) Rettaxnoninscr, " & _
                     "Sum(Nvl(Mrn_Taxsplit1ch,0)) Retsplit1ch, " & _
                     "Sum(Nvl(Mrn_Taxsplit2ch,0)) Retsplit2ch, " & _
                     "Sum(Nvl(Mrn_Taxsplit1cr,0)) Retsplit1cr, " & _
                     "Sum(Nvl(Mrn_Taxsplit2cr,0)) Retsplit2cr, Pbilldetl.Pk_Code " & _
                     "From Mretdetl, Pbillmast, Pbilldetl Where " & _
                         "Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno And   Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And   Pbilldetl.It_Code = Mretdetl.It_Code And   Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And   Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype " & _
                         "And   Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And   Pbillmast.Bmc_Cacr = 'I' And   Mretdetl.Mrc_Cacr = 'I' And   Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And   Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And   Pbillmast.Ip_No = ? "
            ' This is the ipno for the return branch's Pbillmast.Ip_No placeholder. It is added
            ' after any dmcSlno parameters of the sale branch, which matches where its "?" falls
            ' in the text.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            ' The return branch repeats the sale branch's dmcSlno filter, so returns are counted
            ' only against the same set of bills. Changing one filter without the other would
            ' leave the return totals out of step with the sale totals.
            If dmcSlno <> "" Then
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, ?) = ? "
                cmd.Parameters.AddWithValue("?", dmcSlno)
                cmd.Parameters.AddWithValue("?", dmcSlno)
            Else
                sqlStr += "  AND NVL(Pbillmast.Dmc_Slno, ' ') = ' ' "
            End If
            ' The inner return branch groups by Pbilldetl.Pk_Code. The outer Group By Pk_Code then
            ' merges the sale row and the return row of each code into one row. A code with no
            ' qualifying lines produces no row, and no bills at all produces an empty table rather
            ' than Nothing.
            sqlStr += "Group By Pbilldetl.Pk_Code " & _
                     ") Group By Pk_Code"

            ' The command text is set only after every parameter has been added, so the
            ' placeholders and parameter values describe the same final string.
            cmd.CommandText = sqlStr

            ' DataTable.Load consumes the whole reader. The Using block closes the reader before
            ' the connection is closed.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            ' The Finally block below still runs after this Return and disposes both the command
            ' and the connection.
            cn.Close()
            Return dt
        Catch ex As Exception
            ' The log line includes the request's raw URL from HttpContext.Current, so the text
            ' identifies the web request that triggered the failure.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, rather than an empty table, signals failure to callers. An empty table
            ' instead means the query ran but matched nothing.
            Return Nothing
        Finally
            ' Disposal runs on success and on failure alike.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table whose BDN_AMOUNT column is the sum of Bdn_Amount over the detail
    ''' lines of bill bmcslno whose rpc_scheme is 'N' or null. Because the query aggregates without
    ''' Group By, an unknown bill or a bill with only scheme lines still yields one row, with a null
    ''' BDN_AMOUNT, rather than no rows.
    ''' </summary>
    Public Function GetPharmacyScheme(ByVal bmcslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dt As New DataTable
        Dim dsql As String = ""
        Try
            ' Connection setup matches GET_PHARMACYDATA: a failure here is logged and Nothing is
            ' returned.
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            dsql = "SELECT SUM(NVL(BDN_AMOUNT,'0'))BDN_AMOUNT "
            dsql &= "FROM pbilldetl "
            dsql &= "WHERE bmc_slno         =? "
            ' The single "?" comes before the scheme condition, and this is the only parameter, so
            ' adding it before the last clause keeps the positional binding correct. A Nothing
            ' bmcslno is sent as an empty string.
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' NVL maps a null rpc_scheme to 'N', so lines with no scheme flag count as outside the
            ' scheme.
            dsql &= "AND NVL(rpc_scheme,'N')='N'"
            cmd.CommandText = dsql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)

            End Using
            ' The connection is not closed explicitly here. The Finally block's Dispose releases
            ' it after the Return.
            Return dt
        Catch ex As Exception
            ' The same logging pattern as GET_PHARMACYDATA is used, so both methods' failures look
            ' alike in the log and both return Nothing.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


End Class
