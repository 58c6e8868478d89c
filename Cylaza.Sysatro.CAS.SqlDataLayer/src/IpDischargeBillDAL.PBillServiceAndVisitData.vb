' Reads billing totals for one IP number: pharmacy bills with their return, tax and package sums,
' patient services summed per procedure category, and patient visits summed under one configured
' category. Each method opens its own OleDb connection from the AppSettings connection string and
' builds an Oracle SQL string with positional ? parameters. It loads the reader into a DataTable
' and disposes the command and connection in Finally. With dmcSlno given, each method keeps rows
' whose DMC_SLNO equals it or is null; without it, only rows whose DMC_SLNO is null or a single
' space. On any exception the method logs through AppSettings.SaveTextToFile and returns Nothing,
' so callers must check for Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Reflection.MethodInfo
Imports System.Reflection
Imports System.Data.OleDb


Partial Public Class IpDischargeBillDAL

   ''' <summary>
   ''' Returns one row per PBILLMAST bill for the IP number with BMC_CANCEL 'N' and BMC_CACR 'I',
   ''' sorted by bill date. The inner query gathers bill fields and correlated sums over the bill's
   ''' return lines. The outer query wraps those sums in Nvl, because a SUM over no matching return
   ''' lines is null, and derives Tottax and totalcredit.
   ''' </summary>
   Public Function GET_PBILLDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
      Dim ObjAppSettings As New AppSettings
      Dim objCon As New OleDbConnection
      Dim ObjCmd As New OleDbCommand
      Dim Dt As New DataTable
      Dim sSQL As String = ""
      Try
         objCon.ConnectionString = ObjAppSettings.GetConnectionString()
         objCon.Open()
         ObjCmd.Connection = objCon
         ' Tottax adds the four bill tax columns; totalcredit is net amount plus Tottax minus the
         ' final patient payable. Example: Bmn_Netamt 1000, taxes 50, 10, 0 and 0, finalpay 300
         ' gives Tottax 60 and totalcredit 760.
         sSQL = " Select Ou_Code,Pc_Cntrcode,Bm_No,Bmd_Date,Doc_Name,Nvl(Bmn_Mretamtip,0) Bmn_Mretamtip,"
         sSQL = sSQL & " Bmn_Disper, Nvl(Bmn_Disamt,0) Bmn_Disamt, Dmc_Slno, Bmc_Slno, Nvl(Bmn_Netamt,0) Bmn_Netamt,"
         sSQL = sSQL & " Nvl(Bmn_Gramt,0) Bmn_Gramt, Nvl(Rpn_Ptpayable,0) Rpn_Ptpayable, nvl( RPN_FINALPTPAYABLE,0) finalpay, Nvl(Bmn_Credit,0) Bmn_Credit,"
         sSQL = sSQL & " Nvl(Rpn_Totcopayment,0) Rpn_Totcopayment, Nvl(Mretgross,0) Mretgross, Nvl(Mretdis,0) Mretdis, "
         sSQL = sSQL & " Nvl(Mretnoninsured,0) Mretnoninsured, Nvl(Mretcopay,0) Mretcopay, Nvl(Mretcredit,0) Mretcredit,"
         sSQL = sSQL & " Nvl(Noninstax,0) Noninstax, Nvl(Noninscess,0) Noninscess, Nvl(Instax,0) Instax,Nvl(Inscess,0) Inscess, "
         sSQL = sSQL & "  Nvl(Noninstaxret,0) Noninstaxret, Nvl(Noninscessret,0) Noninscessret, Nvl(Instaxret,0) Instaxret,"
         sSQL = sSQL & " Nvl(Inscessret,0) Inscessret, Nvl(Pkamount,0) Pkamount, Nvl(Pkretamount,0) Pkretamount,Phc_Name,"
         sSQL = sSQL & " (Nvl(Noninstax, 0) + Nvl(Noninscess, 0) + Nvl(Instax, 0) + Nvl(Inscess, 0)) Tottax, "
         sSQL = sSQL & "  (NVL(Bmn_Netamt,0) +  (NVL(Noninstax, 0) + NVL(Noninscess, 0) + NVL(Instax, 0) + NVL(Inscess, 0))- nvl(RPN_FINALPTPAYABLE,0) ) totalcredit,username "
         ' The inline view opened here is closed by the ) that each dmcSlno branch below appends,
         ' so both branches must keep that parenthesis.
         sSQL = sSQL & "  From ("
         sSQL = sSQL & " SELECT PBILLMAST.ou_code,PBILLMAST.PC_CNTRCODE, PBILLMAST.BM_NO, "
         sSQL = sSQL & "       PBILLMAST.BMD_DATE, "
         sSQL = sSQL & "       DOCTOR.DOC_NAME, "
         sSQL = sSQL & "       OUTLET.OUC_DESC PHC_NAME, "
         sSQL = sSQL & "       NVL (BMN_MRETAMTIP, 0) BMN_MRETAMTIP, "
         sSQL = sSQL & "       pbillmast.bmn_disper, "
         sSQL = sSQL & "       pbillmast.bmn_disamt, "
         sSQL = sSQL & "       pbillmast.dmc_slno, "
         sSQL = sSQL & "       pbillmast.bmc_slno, "
         ' The net amount is reported after subtracting BMN_OUTCOLL: a bill of 1000 with 200
         ' out-collected gives 800. If bmn_netamt itself is null the result is null, and the outer
         ' Nvl turns it to 0.
         sSQL = sSQL & "       pbillmast.bmn_netamt - (NVL (PBILLMAST.BMN_OUTCOLL, 0)) bmn_netamt, "
         sSQL = sSQL & "       pbillmast.bmn_gramt, "
         sSQL = sSQL & "       NVL (RPN_PTPAYABLE, 0) RPN_PTPAYABLE, nvl( RPN_FINALPTPAYABLE,0) RPN_FINALPTPAYABLE, "
         sSQL = sSQL & "       NVL (BMN_CREDIT, 0) BMN_CREDIT, "
         sSQL = sSQL & "       NVL (RPN_TOTCOPAYMENT, 0) RPN_TOTCOPAYMENT, "
         ' Every mretdetl subquery is correlated on bmc_slno and counts only return lines with
         ' MRC_CANCEL 'N' and MRC_CACR 'I'. A change to that filter has to be repeated in each of
         ' them, including the pkretamount one.
         sSQL = sSQL & "       (SELECT SUM (MRN_AMOUNT) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          MRETgross, "
         sSQL = sSQL & "       (SELECT SUM (NVL (MRN_DISAMT, 0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          MRETdis, "
         ' Lines whose RPC_SCHEME is null or 'N' add amount minus discount; any other flag adds 0.
         ' A line of 200 with discount 20 and flag 'N' adds 180.
         sSQL = sSQL & "       (SELECT SUM ( "
         sSQL = sSQL & "                  DECODE (NVL (RPC_SCHEME, 'N'), "
         sSQL = sSQL & "                          'N', (MRN_AMOUNT - NVL (MRN_DISAMT, 0)), "
         sSQL = sSQL & "                          0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          MRETNONINSURED, "
         ' Copayment is summed over every live return line, whatever its scheme flag.
         sSQL = sSQL & "       (SELECT SUM (NVL (RPN_RTCOPAYMENT, 0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          MRETCOPAY, "
         ' This is the counterpart of MRETNONINSURED: lines whose flag is not null or 'N' add
         ' amount minus discount minus copayment. A 200 line with discount 20, copayment 30 and
         ' flag 'Y' adds 150, while 'N' lines add 0.
         sSQL = sSQL & "       (SELECT SUM ( "
         sSQL = sSQL & "                  DECODE ( "
         sSQL = sSQL & "                     NVL (RPC_SCHEME, 'N'), "
         sSQL = sSQL & "                     'N', 0, "
         sSQL = sSQL & "                     ( (MRN_AMOUNT - NVL (MRN_DISAMT, 0)) "
         sSQL = sSQL & "                      - NVL (RPN_RTCOPAYMENT, 0)))) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          MRETCREDIT, "
         ' BMN_SALETAXCH and BMN_CESSCH become noninstax and noninscess, and the CR columns become
         ' instax and inscess. All four feed Tottax and totalcredit in the outer query.
         sSQL = sSQL & "       NVL (BMN_SALETAXCH, 0) noninstax, "
         sSQL = sSQL & "       NVL (BMN_CESSCH, 0) noninscess, "
         sSQL = sSQL & "       NVL (BMN_SALETAXCR, 0) instax, "
         sSQL = sSQL & "       NVL (BMN_CESSCR, 0) inscess, "
         ' The four return tax sums split MRN_SALETAX and MRN_CESS by flag. The non-insured pair
         ' matches a null or 'N' flag; the insured pair matches only 'Y'.
         sSQL = sSQL & "       (SELECT SUM ( "
         sSQL = sSQL & "                  DECODE (NVL (RPC_SCHEME, 'N'), "
         sSQL = sSQL & "                          'N', NVL (MRN_SALETAX, 0), "
         sSQL = sSQL & "                          0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          noninstaxRET, "
         sSQL = sSQL & "       (SELECT SUM ( "
         sSQL = sSQL & "                  DECODE (NVL (RPC_SCHEME, 'N'), 'N', NVL (MRN_CESS, 0), 0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          noninsCESSRET, "
         sSQL = sSQL & "       (SELECT SUM ( "
         sSQL = sSQL & "                  DECODE (NVL (RPC_SCHEME, 'N'), "
         sSQL = sSQL & "                          'Y', NVL (MRN_SALETAX, 0), "
         sSQL = sSQL & "                          0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          instaxRET, "
         sSQL = sSQL & "       (SELECT SUM ( "
         sSQL = sSQL & "                  DECODE (NVL (RPC_SCHEME, 'N'), 'Y', NVL (MRN_CESS, 0), 0)) "
         sSQL = sSQL & "          FROM mretdetl "
         sSQL = sSQL & "         WHERE     mretdetl.MRC_CANCEL = 'N' "
         sSQL = sSQL & "               AND mretdetl.MRC_CACR = 'I' "
         sSQL = sSQL & "               AND mretdetl.bmc_slno = PBILLMAST.bmc_slno) "
         sSQL = sSQL & "          insCESSRET, "
         ' Sums BDN_AMOUNT of the bill's own detail lines flagged PBC_IPOPPAKAGE 'Y'. The
         ' surrounding NVL already gives 0 when there are none.
         sSQL = sSQL & "       NVL ( "
         sSQL = sSQL & "          (SELECT SUM (NVL (BDN_AMOUNT, 0)) "
         sSQL = sSQL & "             FROM pbilldetl "
         sSQL = sSQL & "            WHERE PBC_IPOPPAKAGE = 'Y' "
         sSQL = sSQL & "                  AND pbilldetl.bmc_slno = PBILLMAST.bmc_slno), "
         sSQL = sSQL & "          0) "
         sSQL = sSQL & "          pkamount, "
         ' Package returns count amount minus discount on live return lines flagged
         ' MRC_IPOPPACKAGE 'Y', and give 0 when there are none.
         sSQL = sSQL & "       NVL ( "
         sSQL = sSQL & "          (SELECT SUM (NVL (MRN_AMOUNT, 0) - NVL (MRN_DISAMT, 0)) "
         sSQL = sSQL & "             FROM mretdetl "
         sSQL = sSQL & "            WHERE     MRC_IPOPPACKAGE = 'Y' "
         sSQL = sSQL & "                  AND mretdetl.bmc_slno = PBILLMAST.bmc_slno "
         sSQL = sSQL & "                  AND MRC_CANCEL = 'N' "
         sSQL = sSQL & "                  AND MRC_CACR = 'I'), "
         sSQL = sSQL & "          0) "
         sSQL = sSQL & "          pkretamount,Users.Usc_name username "
         ' DOCTOR and OUTLET are inner joins, so a bill whose DO_CODE or OU_CODE has no match is
         ' left out. Users is an Oracle (+) outer join, so a bill with no matching US_CODE still
         ' appears, with a null username.
         sSQL = sSQL & "  FROM PBILLMAST, DOCTOR ,OUTLET,Users "
         sSQL = sSQL & " WHERE (DOCTOR.DO_CODE = PBILLMAST.DO_CODE) "
         sSQL = sSQL & "       AND (    (PBILLMAST.IP_NO = ?) "
         ' OleDb binds ? placeholders by position in the order values are added, so each
         ' AddWithValue must follow the text holding its placeholder. A Nothing ipno is sent as an
         ' empty string.
         ObjCmd.Parameters.AddWithValue("?", If(ipno, ""))
         sSQL = sSQL & "         AND (OUTLET.OU_CODE = PBILLMAST.OU_CODE) "
         sSQL = sSQL & "         AND (PBILLMAST.US_CODE = USERS.US_CODE(+)) "
         sSQL = sSQL & "            AND (PBILLMAST.BMC_CANCEL = 'N') "
         sSQL = sSQL & "            AND (PBILLMAST.BMC_CACR = 'I')) "

         ' A Nothing dmcSlno compares equal to "" in Visual Basic, so it takes the Else branch.
         ' With dmcSlno 5, NVL(DMC_SLNO, 5) = 5 keeps bills with DMC_SLNO 5 and bills with none,
         ' and drops a bill with 7. The value is bound twice because the text has two
         ' placeholders.
         If dmcSlno <> "" Then
            sSQL = sSQL & "AND NVL (PBILLMAST.DMC_SLNO, ?) = ? )"
            ObjCmd.Parameters.AddWithValue("?", dmcSlno)
            ObjCmd.Parameters.AddWithValue("?", dmcSlno)
         Else
            ' Without dmcSlno, only bills whose DMC_SLNO is null or a single space pass.
            sSQL = sSQL & "AND NVL (PBILLMAST.DMC_SLNO, ' ') = ' ' )"
         End If

         ' The sort applies to the outer query, after the inline view is closed.
         sSQL = sSQL & " order by Bmd_Date"
         ObjCmd.CommandText = sSQL
         ' Dt.Load reads the whole reader before the Using block disposes it.
         Using DR As OleDbDataReader = ObjCmd.ExecuteReader()
            Dt.Load(DR)
         End Using
         objCon.Close()
         Return Dt
      Catch ex As Exception
         ' The log entry carries the class and method names, the exception message and the
         ' request's raw URL.
         ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         ' The exception goes no further; callers see only Nothing.
         Return Nothing
      Finally
         ' Runs on success and failure alike, so the connection is released even when the query
         ' throws.
         ObjCmd.Dispose()
         objCon.Dispose()
      End Try

   End Function


   ''' <summary>
   ''' Sums a patient's live services per procedure category. PATSERVICE reaches PROCATEGORY through
   ''' PRODESCRIPTION and PROGROUP by inner joins, so a service whose chain has no match is not
   ''' counted. Because GROUP BY also holds RPC_SCHEME, IP_COPAYMENT and Pk_Code, one category can
   ''' come back as several rows, and a caller wanting a category total must add them.
   ''' </summary>
   Public Function GET_SERVICEDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
      Dim ObjAppSettings As New AppSettings
      Dim objCon As New OleDbConnection
      Dim ObjCmd As New OleDbCommand
      Dim Dt As New DataTable
      Dim sSQL As String = ""
      Try
         objCon.ConnectionString = ObjAppSettings.GetConnectionString()
         objCon.Open()
         ObjCmd.Connection = objCon
         sSQL += "SELECT PROCATEGORY.PC_CODE PC_CODE , "
         sSQL += "  PROCATEGORY.PCC_DESC PCCDESC, "
         ' GROSS is quantity times rate, and NetAmount subtracts the discount: 2 units at 150 with
         ' discount 30 give GROSS 300 and NetAmount 270.
         sSQL += "  SUM(NVL(PATSERVICE.SVN_QTY,0) * NVL(PATSERVICE.SVN_RATE,0)) GROSS, "
         sSQL += "  SUM(NVL(SVN_DISAMT,0)) DISCOUNT, "
         sSQL += "  SUM(((NVL(PATSERVICE.SVN_RATE,0)                               * NVL(PATSERVICE.SVN_QTY,0) - NVL(SVN_DISAMT,0)) )) NetAmount, "
         ' For null or 'N' scheme rows the patient pays the net amount; other rows pay
         ' IP_COPAYMENT once per row. Three 'Y' rows with copayment 50 in one group add 150.
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',((NVL(PATSERVICE.SVN_QTY,0) * NVL(PATSERVICE.SVN_RATE,0)) - NVL(SVN_DISAMT,0)),NVL(PATSERVICE.IP_COPAYMENT,0))) PTPAY, "
         ' This DECODE defaults to 0, so a group of scheme rows gives a NONINSURD of 0 rather
         ' than null.
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',((NVL(PATSERVICE.SVN_QTY,0) * NVL(PATSERVICE.SVN_RATE,0)) - NVL(SVN_DISAMT,0)),0)) NONINSURD, "
         ' COPAY and the insured tax columns count only 'Y' rows. The non-insured tax columns
         ' count only null or 'N' rows.
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATSERVICE.IP_COPAYMENT,0),0)) COPAY, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATSERVICE.SVN_TOTTAXCH,0),0)) TAXINSCH, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATSERVICE.SVN_TOTTAXCR,0),0)) TAXINSCR, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(PATSERVICE.SVN_TOTTAXCH,0),0)) TAXNONINSCH, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(PATSERVICE.SVN_TOTTAXCR,0),0)) TAXNONINSCR, "
         ' The split and total tax columns are summed over every row in the group, whatever its
         ' scheme flag.
         sSQL += "  SUM(NVL(Svn_Taxsplit1ch,0)) Split1ch,SUM(NVL(Svn_Taxsplit2ch,0)) Split2ch,"
         sSQL += "  SUM(NVL(Svn_Taxsplit1cr,0)) Split1cr,SUM(NVL(Svn_Taxsplit2cr,0)) Split2cr,"
         sSQL += "  SUM(NVL(SVN_TOTTAXCH,0)) TAXCH,SUM(NVL(SVN_TOTTAXCR,0)) TAXCR,Patservice.Pk_Code "
         sSQL += "FROM PATSERVICE, "
         sSQL += "  PROCATEGORY, "
         sSQL += "  PROGROUP, "
         sSQL += "  PRODESCRIPTION "
         sSQL += "WHERE PATSERVICE.PD_CODE           = PRODESCRIPTION.PD_CODE "
         sSQL += "AND PRODESCRIPTION.PG_CODE         = PROGROUP.PG_CODE "
         sSQL += "AND PROGROUP.PC_CODE               = PROCATEGORY.PC_CODE "
         sSQL = sSQL & "AND PATSERVICE.IP_NO               = ? "
         ObjCmd.Parameters.AddWithValue("?", If(ipno, ""))
         ' Only rows whose SVC_CANCEL is null are treated as live.
         sSQL += "AND (PATSERVICE.SVC_CANCEL        IS NULL) "

         ' Follows the same dmcSlno rule as the bill query, with the value bound twice for the two
         ' placeholders.
         If dmcSlno <> "" Then
            sSQL = sSQL & "AND NVL (PATSERVICE.DMC_SLNO, ?) = ? "
            ObjCmd.Parameters.AddWithValue("?", dmcSlno)
            ObjCmd.Parameters.AddWithValue("?", dmcSlno)
         Else
            sSQL = sSQL & "AND NVL (PATSERVICE.DMC_SLNO, ' ') = ' ' "
         End If

         sSQL += "GROUP BY PROCATEGORY.PC_CODE, "
         sSQL += "  PROCATEGORY.PCC_DESC, "
         sSQL += "  PATSERVICE.RPC_SCHEME, "
         sSQL += "  PATSERVICE.IP_COPAYMENT,Patservice.Pk_Code"
         ObjCmd.CommandText = sSQL
         Using DR As OleDbDataReader = ObjCmd.ExecuteReader()
            Dt.Load(DR)
         End Using
         objCon.Close()
         Return Dt
      Catch ex As Exception
         ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Return Nothing
      Finally
         ObjCmd.Dispose()
         objCon.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Sums a patient's live visits under the one procedure category that IPPARAM names in
   ''' IPC_VSCODE for the session's HoCode. PATVISIT has no join condition with PROCATEGORY or
   ''' IPPARAM, so every matching visit is reported under that category.
   ''' </summary>
   Public Function GET_VISITDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
      Dim ObjAppSettings As New AppSettings
      Dim objCon As New OleDbConnection
      Dim ObjCmd As New OleDbCommand
      Dim Dt As New DataTable
      Dim sSQL As String = ""
      Try
         objCon.ConnectionString = ObjAppSettings.GetConnectionString()
         objCon.Open()
         ObjCmd.Connection = objCon
         sSQL += "SELECT PROCATEGORY.PC_CODE, "
         sSQL += "  PROCATEGORY.PCC_DESC, "
         ' Visit rows have no quantity, so GROSS sums VSN_RATE: visits of 500 and 300 with
         ' discount 50 give GROSS 800 and NetAmount 750.
         sSQL += "  SUM(NVL(PATVISIT.VSN_RATE,0)) GROSS, "
         sSQL += "  SUM(NVL(PATVISIT.VSN_DISAMT,0)) DISCOUNT, "
         sSQL += "  SUM(((NVL(PATVISIT.VSN_RATE,0)                               - NVL(PATVISIT.VSN_DISAMT,0)))) NetAmount, "
         ' Uses the same scheme split as services: null or 'N' rows pay the net amount, and other
         ' rows pay VSN_COPAYMENT once per row.
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',(NVL(PATVISIT.VSN_RATE,0) - NVL(PATVISIT.VSN_DISAMT,0)),NVL(PATVISIT.VSN_COPAYMENT,0))) PTPAY, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',(NVL(PATVISIT.VSN_RATE,0) - NVL(PATVISIT.VSN_DISAMT,0)),0)) NONINSURD, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATVISIT.VSN_COPAYMENT,0),0)) COPAY, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATVISIT.VSN_TOTTAXCH,0),0)) TAXINSCH, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(PATVISIT.VSN_TOTTAXCR,0),0)) TAXINSCR, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(PATVISIT.VSN_TOTTAXCH,0),0)) TAXNONINSCH, "
         sSQL += "  SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(PATVISIT.VSN_TOTTAXCR,0),0)) TAXNONINSCR, "
         sSQL += "  SUM(NVL(VSN_TAXSPLIT1CH,0)) SPLIT1CH,SUM(NVL(VSN_TAXSPLIT2CH,0)) SPLIT2CH, "
         sSQL += "  SUM(NVL(VSN_TAXSPLIT1CR,0)) SPLIT1CR,SUM(NVL(VSN_TAXSPLIT2CR,0)) SPLIT2CR, "
         sSQL += "  SUM(NVL(VSN_TOTTAXCH,0)) TAXCH,SUM(NVL(VSN_TOTTAXCR,0)) TAXCR,Patvisit.Pk_code "
         sSQL += "FROM PATVISIT, "
         sSQL += "  PROCATEGORY, "
         sSQL += "  IPPARAM "
         sSQL += "WHERE PROCATEGORY.PC_CODE        = IPPARAM.IPC_VSCODE "
         sSQL = sSQL & "AND PATVISIT.IP_NO               = ? "
         ObjCmd.Parameters.AddWithValue("?", If(ipno, ""))
         ' Only rows whose VSC_CANCEL is null are treated as live.
         sSQL += "AND (PATVISIT.VSC_CANCEL        IS NULL) "

         If dmcSlno <> "" Then
            sSQL = sSQL & "AND NVL (patvisit.dmc_slno, ?) = ? "
            ObjCmd.Parameters.AddWithValue("?", dmcSlno)
            ObjCmd.Parameters.AddWithValue("?", dmcSlno)
         Else
            sSQL = sSQL & "AND NVL (patvisit.dmc_slno, ' ') = ' ' "
         End If
         ' This placeholder follows the dmcSlno ones in the text, so its value must be added after
         ' theirs.
         sSQL = sSQL & "AND IPPARAM.MH_CODE = ? "
         ' Reads the current web session, so this method needs a request with session state. A
         ' missing HoCode is sent as an empty string.
         ObjCmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
         ' Grouping by VSN_COPAYMENT, RPC_SCHEME and Pk_code can split the single category into
         ' several rows, which a caller must add for a total.
         sSQL += "GROUP BY PC_CODE, "
         sSQL += "  PCC_DESC, "
         sSQL += "  VSN_COPAYMENT, "
         sSQL += "  RPC_SCHEME,Patvisit.Pk_code "
         ObjCmd.CommandText = sSQL
         Using DR As OleDbDataReader = ObjCmd.ExecuteReader()
            Dt.Load(DR)
         End Using
         objCon.Close()
         Return Dt
      Catch ex As Exception
         ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Return Nothing
      Finally
         ObjCmd.Dispose()
         objCon.Dispose()
      End Try
   End Function
End Class
