' Reads a patient's not-yet-billed charges from an Oracle database, up to a given bill date, and
' returns each kind as a DataTable: services, visits, extra surgery items, medicines, and pharmacy
' bills in summary and listed form. Each method stands alone. It opens its own OleDb connection
' from AppSettings, builds the SQL text, binds the patient number and any other values to
' positional "?" markers, and loads the reader into a new table, then disposes the command and
' connection in Finally. The queries share three filters: the row is not cancelled, it has an
' empty dmc_slno, and it is dated on or before the bill date's day. On any error a method logs
' through AppSettings.SaveTextToFile and returns Nothing instead of throwing, so callers must test
' for Nothing as well as for an empty table.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Partial Public Class ApproximateDAL

    ''' <summary>
    ''' Returns the patient's active inpatient service charges that have a positive rate and
    ''' quantity, one row per service in SV_SLNO order. It joins the procedure description, group
    ''' and category tables to build display labels.
    ''' </summary>
    Public Function GetPatServiceDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
        Dim _appSettings As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oCon As OleDbConnection = New OleDbConnection
        Dim _query As String = ""
        Dim _dt As New DataTable
        Try
            oCon.ConnectionString = _appSettings.GetConnectionString()
            ' Opening happens inside Try, so a bad connection string or an unreachable server also
            ' goes to the logging catch and yields Nothing.
            oCon.Open()
            oCmd.Connection = oCon
            ' The hint asks Oracle to read PATSERVICE through its IP_NO index. The first two
            ' columns are labels: "IP Service - " plus the category description, and the procedure
            ' description plus " Date - " and the service date.
            _query = "  SELECT  /*+index(patservice,PATSERVICE_IPNO ) */ 'IP Service' ||' - '|| procategory.PCC_DESC PCC_DESC  , "
            _query = _query & "   PRODESCRIPTION.PDC_DESC ||' '|| 'Date'||' - '||to_char(SVD_DATE,'dd/MM/YYYY') PDC_DESC ,"
            _query = _query & "           PATSERVICE.IP_NO , "
            _query = _query & "           PATSERVICE.SVD_DATE , "
            _query = _query & "           PATSERVICE.PD_CODE , "
            _query = _query & "           PATSERVICE.DO_CODE , "
            _query = _query & "           PATSERVICE.SVN_QTY , "
            _query = _query & "           PATSERVICE.SVN_RATE , "
            _query = _query & "           PATSERVICE.SVC_CANCEL , "
            _query = _query & "           PATSERVICE.SV_SLNO , "
            _query = _query & "           PRODESCRIPTION.CPT_CODE , "
            _query = _query & "           PROGROUP.PC_CODE   , procategory.PCC_DESC , "
            ' nvl turns a missing discount into '0' and missing flags into 'N', so callers can
            ' read these columns without null checks. svn_disper and IP_COPAYMENTPER are not
            ' wrapped and can still be null.
            _query = _query & "              patservice.dmc_slno, nvl(patservice.svn_disamt,'0') svn_disamt, patservice.svn_disper, "
            _query = _query & "              nvl(PDC_DOCNAMEINAPP,'N') PDC_DOCNAMEINAPP, "
            _query = _query & "              nvl(RPC_SCHEME,'N') RPC_SCHEME,nvl(IP_COPAYMENT, 0)IP_COPAYMENT, "
            _query = _query & "           IP_COPAYMENTPER, INS_SLNO,  BD_CODE, RC_CODE,SVC_PKCODE,nvl(SVC_PACKAGE,0) SVC_PACKAGE, "
            _query = _query & "              svc_rateinfo,PATSERVICE.SVC_MHCODE,NVL(SVN_TOTTAX,0) TOTTAX,NVL(SVN_TOTTAXCH,0) TOTTAXCH,NVL(SVN_TOTTAXCR,0) TOTTAXCR "
            _query = _query & "      FROM PATSERVICE , PRODESCRIPTION , PROGROUP , procategory    "
            _query = _query & "     WHERE ( PRODESCRIPTION.PD_CODE = PATSERVICE.PD_CODE ) and   "
            _query = _query & "        ( PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE ) and  PROGROUP.PC_CODE = procategory.PC_CODE and       "
            ' "?" is an OLE DB positional marker. OleDb binds parameters in the order they are
            ' added, not by name, so the single ipno parameter below fills this one marker.
            _query = _query & "        ( ( PATSERVICE.IP_NO = ?  ) and "
            ' A null or single-space dmc_slno means the row is not yet attached to a bill record.
            ' Together with a null SVC_CANCEL and svn_rate > 0, this keeps only active,
            ' chargeable, unattached services.
            _query = _query & "        ( PATSERVICE.SVC_CANCEL is Null ) and nvl(patservice.dmc_slno, ' ') = ' ') and svn_rate>0  "
            ' The bill date is written into the SQL text rather than bound. InvariantCulture keeps
            ' the dd/MM/yyyy HH:mm:ss form stable under any thread culture, so it always matches
            ' the TO_DATE mask. trunc cuts the row's time to midnight, so a row timed at any hour
            ' of the bill date's own day always passes, and rows from the next day never do.
            _query = _query & "      and trunc(patservice.svd_date) <= TO_DATE('" & billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') and  PATSERVICE.SVN_QTY > 0 "
            _query = _query & "        ORDER BY PATSERVICE.SV_SLNO  ASC  "


            oCmd.CommandText = _query
            ' If(ipno, String.Empty) replaces Nothing with an empty string, so the parameter
            ' always carries a string value.
            oCmd.Parameters.AddWithValue("ipno", If(ipno, String.Empty))
            ' DataTable.Load reads every row before the Using block closes the reader, so the
            ' returned table is complete. Finally still runs after Return to dispose the command
            ' and connection.
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                _dt.Load(oReader)
            End Using
            Return _dt
        Catch ex As Exception
            ' The log text names the class and method through reflection and adds the current web
            ' request's raw URL, so this path reads HttpContext.Current.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure. An empty table means the query ran but found no matching
            ' rows.
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's active, unattached doctor visits up to the bill date in VS_SLNO order,
    ''' each with a display label and a constant TYPE of 'S'.
    ''' </summary>
    Public Function GetVisitDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
        Dim _appSettings As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oCon As OleDbConnection = New OleDbConnection
        Dim _query As String = ""
        Dim _dt As New DataTable
        Try
            oCon.ConnectionString = _appSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon

            _query = " SELECT  DOCTOR.DOC_NAME,PATVISIT.VSC_CANCEL, PATVISIT.VS_SLNO , PATVISIT.IP_NO ,PATVISIT.VSD_DATE ,           "
            _query = _query & "          PATVISIT.VS_CODE , PATVISIT.DO_CODE , PATVISIT.VSN_RATE , "
            ' The label shows the visit type, the date and the net charge. For example, a rate of
            ' 500 with a discount of 50 gives the type description, " - ", the date, a space and
            ' 450. A null rate or discount counts as 0.
            _query = _query & " VISITYPE.VSC_DESC ||' - ' || TO_CHAR(PATVISIT.VSD_DATE,'dd/MM/yyyy') || ' '||  (Nvl(PATVISIT.VSN_RATE,0) - Nvl(PATVISIT.VSN_DISAMT,0)) VSC_DESC,     "
            _query = _query & "          VISITYPE.VSC_ALIAS, patvisit.dmc_slno, patvisit.us_code,patvisit.ou_code, "
            _query = _query & "          patvisit.bd_code,PATVISIT.PT_NO,'S' TYPE,nvl(RPC_SCHEME,'N') RPC_SCHEME ,  "
            _query = _query & "          nvl(patvisit.VSN_DISAMT,0) VSN_DISAMT, nvl(patvisit.vsn_disper,0) vsn_disper,  "
            _query = _query & "          nvl(vsn_COPAYMENT, 0) vsn_COPAYMENT, nvl(vsn_COPAYMENTPER,0) vsn_COPAYMENTPER, "
            _query = _query & "           INS_SLNO,VSC_PKCODE,nvl(SVC_PACKAGE,'N') SVC_PACKAGE,NVL(VSN_TOTTAX,0) TOTTAX,NVL(VSN_TOTTAXCH,0) TOTTAXCH,NVL(VSN_TOTTAXCR,0) TOTTAXCR  "
            _query = _query & "FROM PATVISIT , VISITYPE,DOCTOR      "
            ' DOCTOR.DO_CODE(+) is an Oracle outer join, so visits with no matching doctor are
            ' still returned with a null DOC_NAME. Unlike services, visits are not filtered on
            ' rate, so zero-rate visits are included.
            _query = _query & "WHERE VISITYPE.VS_CODE = PATVISIT.VS_CODE AND PATVISIT.DO_CODE = DOCTOR.DO_CODE(+) and PATVISIT.IP_NO =? and   "
            _query = _query & "      PATVISIT.VSC_CANCEL is Null and nvl(patvisit.dmc_slno, ' ') = ' ' and  "
            _query = _query & "       trunc(patvisit.vsd_date) <= TO_DATE('" & billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')  "
            _query = _query & "      ORDER BY PATVISIT.VS_SLNO  ASC   "


            oCmd.CommandText = _query
            oCmd.Parameters.AddWithValue("ipno", If(ipno, String.Empty))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                _dt.Load(oReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the extra items recorded against the patient's surgeries, each labelled "SURGERY  "
    ''' plus the surgery master description. There is no ordering clause, so row order is up to the
    ''' database.
    ''' </summary>
    Public Function GetOtherSurgeryDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
        Dim _appSettings As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oCon As OleDbConnection = New OleDbConnection
        Dim _query As String = ""
        Dim _dt As New DataTable
        Try
            oCon.ConnectionString = _appSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            _query = " SELECT 'SURGERY  ' || surmast.SRC_DESC SurgeryDesc, PATSUROTHER.SR_SLNO,    "
            _query = _query & "         PATSUROTHER.SRD_DATE,    "
            _query = _query & "         PATSUROTHER.PD_CODE,    "
            _query = _query & "         PATSUROTHER.SRN_QTY,    "
            _query = _query & "            PATSUROTHER.SRN_rate,    "
            _query = _query & "            PATSUROTHER.PDN_AMOUNT,  "
            _query = _query & "            PATSUROTHER.srn_discount,  "
            _query = _query & "            procategory.pcc_Desc, "
            _query = _query & "            procategory.pc_code, prodescription.pdc_desc, "
            _query = _query & "nvl(RPC_SCHEME,'N') RPC_SCHEME, "
            _query = _query & "RPN_COPAYMENTPER, RPN_COPAYMENT,nvl(EQUIPMENT,'N') EQUIPMENT, "
            _query = _query & "            SOC_PKCODE, nvl(SOC_PACKAGE,'N') SOC_PACKAGE "
            _query = _query & "    FROM patsurother, prodescription, progroup, procategory,PATSURGERY,surmast"
            _query = _query & "   WHERE patsurother.pd_code = prodescription.pd_code and  "
            _query = _query & "            prodescription.pg_Code = progroup.pg_Code and  "
            ' The (+) markers make PATSUROTHER and SURMAST optional sides of their joins. Even so,
            ' the IN subquery requires every returned item's SR_SLNO to belong to a qualifying
            ' surgery. The plain joins to the procedure tables drop items whose code has no
            ' description. If SURMAST has no match, the label is just "SURGERY  ".
            _query = _query & "            progroup.pc_code = procategory.pc_Code and patsurother.SR_SLNO(+) =PATSURGERY.SR_SLNO "
            _query = _query & "and   PATSURGERY.SR_CODE=SURMAST.SR_CODE(+) and   "
            ' The cancel, dmc_slno and date filters test the parent PATSURGERY row, not each item.
            ' An item dated after the bill date still appears if its surgery is dated on or before
            ' it.
            _query = _query & "            patsurother.SR_SLNO in (  SELECT PATSURGERY.SR_SLNO   "
            _query = _query & "                                    FROM PATSURGERY   "
            _query = _query & "                                   WHERE ( PATSURGERY.IP_NO = ? ) and   "
            _query = _query & "                                         ( PATSURGERY.SRC_CANCEL is Null )  and "
            _query = _query & "             nvl(patsurgery.dmc_slno, ' ') = ' ' and "
            _query = _query & "       trunc(patsurgery.srd_date) <= TO_DATE('" & billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss'))  "

            oCmd.CommandText = _query
            oCmd.Parameters.AddWithValue("ipno", If(ipno, String.Empty))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                _dt.Load(oReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's active, unattached medicine issues up to the bill date, with the item
    ''' description and category alias, each tagged with the constant 'Medicine'. No ordering is
    ''' applied.
    ''' </summary>
    Public Function GetMedicineDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
        Dim _appSettings As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oCon As OleDbConnection = New OleDbConnection
        Dim _query As String = ""
        Dim _dt As New DataTable
        Try
            oCon.ConnectionString = _appSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            _query = " SELECT 'Medicine' Medicine, PATMEDICINE.SM_SLNO,    "
            _query = _query & "         PATMEDICINE.SMD_DATE,    "
            _query = _query & "         PATMEDICINE.IP_NO,    "
            _query = _query & "         PATMEDICINE.IT_CODE,    "
            _query = _query & "         PATMEDICINE.SRN_QTY,    "
            _query = _query & "         PATMEDICINE.SRN_RATE,    "
            _query = _query & "         PATMEDICINE.SRC_CANCEL,    "
            _query = _query & "         PATMEDICINE.SRN_discount,    "
            _query = _query & "         PATMEDICINE.US_CODE,    "
            _query = _query & "         PATMEDICINE.OU_CODE,    "
            _query = _query & "         PATMEDICINE.dmc_slno, "
            _query = _query & "         MEDDESC.ITC_DESC,    "
            _query = _query & "         MEDCATEGORY.MCC_ALIAS   "
            _query = _query & "    FROM PATMEDICINE,    "
            _query = _query & "         MEDDESC,    "
            _query = _query & "         MEDCATEGORY   "
            _query = _query & "   WHERE ( PATMEDICINE.IT_CODE = MEDDESC.IT_CODE ) and   "
            _query = _query & "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
            _query = _query & "         ( ( PATMEDICINE.SRC_CANCEL is Null ) )  and "
            _query = _query & "        trunc(PATMEDICINE.SMD_DATE) <= TO_DATE('" & billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') and "
            ' The patient-number marker sits at the end of this statement. It is still the only
            ' marker, so the one parameter lines up with it.
            _query = _query & "            ( nvl(PATMEDICINE.dmc_slno, ' ') = ' ') and patmedicine.ip_no = ? "

            oCmd.CommandText = _query
            oCmd.Parameters.AddWithValue("ipno", If(ipno, String.Empty))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                _dt.Load(oReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns pharmacy bill headers for the patient, limited to the bill serials listed in
    ''' bmcslno. Each row carries the bill's gross, net, discount, tax and package figures, plus
    ''' totals of its medicine returns computed by correlated subqueries.
    ''' </summary>
    Public Function GetSummaryPharmacyBillDetails(ByVal ipno As String, ByVal billdate As Date, ByVal bmcslno As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oCon As OleDbConnection = New OleDbConnection
        Dim _query As String = ""
        Dim _dt As New DataTable
        Try
            oCon.ConnectionString = _appSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            _query = "  SELECT PBILLMAST.BM_NO,    "
            _query = _query & "         PBILLMAST.BMD_DATE,    "
            _query = _query & "         DOCTOR.DOC_NAME,    "
            ' This expression has no alias, so its column name is whatever the provider reports
            ' for the expression text. Callers must read it by that name or by position.
            _query = _query & "         bmn_netamt - nvl(BMN_MRETAMTIP,0) ,  "
            _query = _query & "            pbillmast.dmc_slno, "
            _query = _query & "           pbillmast.bmc_slno,ou_code,bmn_netamt - (nvl(BMN_OUTCOLL,0)) net , "
            _query = _query & "             nvl(bmn_mretamt,0) mret,nvl(BMN_DISAMT,0) BMN_DISAMT, "
            _query = _query & "            pbillmast.bmn_gramt,nvl(RPN_PTPAYABLE,0) RPN_PTPAYABLE, nvl(BMN_CREDIT,0) BMN_CREDIT, "
            _query = _query & "            nvl(RPN_TOTCOPAYMENT,0) RPN_TOTCOPAYMENT, "

            ' Each return subquery sums only the non-cancelled 'I' rows of mretdetl for the same
            ' bmc_slno. Returns with no scheme (RPC_SCHEME null or 'N') add the amount less the
            ' discount here; for example, an amount of 100 with a discount of 10 adds 90.
            _query = _query & "           (select sum(decode(nvl(RPC_SCHEME,'N'),'N',(MRN_AMOUNT - nvl(MRN_DISAMT,0)) ,0)) from mretdetl  "
            _query = _query & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and  "
            _query = _query & "           mretdetl.bmc_slno=PBILLMAST.bmc_slno) MRETNONINSURED, "

            ' Sums return co-payments whatever the scheme. Like the other unwrapped subqueries, it
            ' yields null, not 0, when the bill has no returns.
            _query = _query & "            (select sum(nvl(RPN_RTCOPAYMENT,0)) from mretdetl where mretdetl.MRC_CANCEL= 'N'  "
            _query = _query & "           and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno= PBILLMAST.bmc_slno) MRETCOPAY, "

            ' For scheme returns, the credited part is the amount less the discount less the
            ' co-payment; for example, 100, 10 and 20 add 70. Non-scheme returns add 0, so this
            ' column and MRETNONINSURED split each return between them.
            _query = _query & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'N',0,((MRN_AMOUNT - nvl(MRN_DISAMT,0)) - nvl(RPN_RTCOPAYMENT,0) ))) from mretdetl  "
            _query = _query & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I'  "
            _query = _query & "            and mretdetl.bmc_slno=PBILLMAST.bmc_slno)MRETCREDIT, "

            _query = _query & "            (select sum(MRN_AMOUNT) from mretdetl where mretdetl.MRC_CANCEL= 'N' and  "
            _query = _query & "            mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) MRETgross, "

            _query = _query & "            (select sum(nvl(MRN_DISAMT,0)) from mretdetl where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I'  "
            _query = _query & "         and mretdetl.bmc_slno=PBILLMAST.bmc_slno) MRETdis, "

            _query = _query & "            nvl(BMN_SALETAXCH,0)    noninstax, "
            _query = _query & "            nvl(BMN_CESSCH    ,0)         noninscess, "
            _query = _query & "            nvl(BMN_SALETAXCR,0)    instax,     "
            _query = _query & "            nvl(BMN_CESSCR    ,0)      inscess, "

            ' The four tax and cess return totals use the same split. Rows whose scheme is null or
            ' 'N' feed the non-insured columns, and only rows whose scheme is exactly 'Y' feed the
            ' insured ones. Any other scheme value feeds neither.
            _query = _query & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'N',nvl(MRN_SALETAX,0),0)) from mretdetl  "
            _query = _query & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) noninstaxRET, "

            _query = _query & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'N',nvl(MRN_CESS,0),0)) from mretdetl  "
            _query = _query & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) noninsCESSRET, "

            _query = _query & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'Y', nvl(MRN_SALETAX,0),0)) from mretdetl  "
            _query = _query & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) instaxRET, "

            _query = _query & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'Y', nvl(MRN_CESS,0),0)) from mretdetl  "
            _query = _query & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) insCESSRET, "

            ' The package totals are wrapped in an outer nvl, so a bill with no package lines or
            ' package returns reports 0 rather than null.
            _query = _query & "            nvl((select sum(nvl(BDN_AMOUNT,0)) from pbilldetl where PBC_IPOPPAKAGE='Y' and "
            _query = _query & "             pbilldetl.bmc_slno = PBILLMAST.bmc_slno),0) pkamount, "

            _query = _query & "           nvl((select sum(nvl(MRN_AMOUNT,0) - nvl(MRN_DISAMT,0) ) from mretdetl where MRC_IPOPPACKAGE='Y' and "
            _query = _query & "         mretdetl.bmc_slno = PBILLMAST.bmc_slno and MRC_CANCEL='N' and MRC_CACR='I' ),0) pkretamount "

            _query = _query & "    FROM PBILLMAST, DOCTOR   "
            ' DOCTOR is a plain join here, so a bill whose DO_CODE has no doctor row is left out.
            ' BMC_CANCEL must equal 'N' exactly, so a null cancel flag also excludes the bill.
            _query = _query & "   WHERE ( DOCTOR.DO_CODE = PBILLMAST.DO_CODE ) and   "
            _query = _query & "         ( ( PBILLMAST.IP_NO = ? ) AND   "
            _query = _query & "         ( PBILLMAST.BMC_CANCEL = 'N' ) AND   "
            _query = _query & "         ( PBILLMAST.BMC_CACR = 'I' ) ) and nvl(pbillmast.dmc_slno, ' ') = ' ' and  "
            _query = _query & "       trunc(pbillmast.bmd_Date) <= TO_DATE('" & billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
            Dim _slnoMarks As New List(Of String)
            Dim _slnoValues As New List(Of String)
            ' bmcslno is a comma-separated list. Each entry is trimmed and blanks are skipped; one
            ' pair of surrounding single quotes is removed and doubled quotes are collapsed. For
            ' example, "'A1', 'B''2',,C3" yields A1, B'2 and C3 and three markers.
            For Each _item As String In If(bmcslno, String.Empty).Split(","c)
                Dim _value As String = _item.Trim()
                If _value.Length = 0 Then Continue For
                If _value.Length >= 2 AndAlso _value.StartsWith("'") AndAlso _value.EndsWith("'") Then
                    _value = _value.Substring(1, _value.Length - 2).Replace("''", "'")
                End If
                _slnoMarks.Add("?")
                _slnoValues.Add(_value)
            Next
            ' If no entries survive, the text ends in "in()", which Oracle rejects, so the catch
            ' path logs and returns Nothing. A null BMN_OUTCOLL makes the difference null, which
            ' drops that bill.
            _query = _query & "   AND (PBILLMAST.BMN_NETAMT - PBILLMAST.BMN_OUTCOLL) > 0  and PBILLMAST.bmc_slno  in(" & String.Join(",", _slnoMarks.ToArray()) & ") "


            oCmd.CommandText = _query
            ' Parameters must follow the order of the markers: ipno first, for PBILLMAST.IP_NO,
            ' then one per serial in list order. The generated names are only labels, since OleDb
            ' matches by position.
            oCmd.Parameters.AddWithValue("ipno", If(ipno, String.Empty))
            For _i As Integer = 0 To _slnoValues.Count - 1
                oCmd.Parameters.AddWithValue("bmcslno" & _i.ToString(System.Globalization.CultureInfo.InvariantCulture), _slnoValues(_i))
            Next
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                _dt.Load(oReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one labelled row per qualifying pharmacy bill of the patient for a single mh_code,
    ''' ordered by bill number, with tax totals and the gross amount formatted as text.
    ''' </summary>
    Public Function GetPharmacyBillDetails(ByVal ipno As String, ByVal billdate As Date, Optional ByVal mhcode As String = "", Optional ByVal bmcslno As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oCon As OleDbConnection = New OleDbConnection
        Dim _query As String = ""
        Dim _dt As New DataTable
        Try
            oCon.ConnectionString = _appSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            ' DISTINCT merges rows that match in every selected column, such as duplicates
            ' produced when the pharmacy join matches more than once with identical values.
            _query = "SELECT DISTINCT PHARMACY.PHC_NAME "
            ' The label is the pharmacy name, "Bill No -  ", the bill number, two spaces and the
            ' bill date. With no matching pharmacy the name is null, and Oracle's concatenation
            ' keeps just the rest.
            _query = _query & " ||'Bill No -  '"
            _query = _query & " || PBILLMAST.BM_NO"
            _query = _query & " ||'  '"
            _query = _query & " || TO_CHAR( PBILLMAST.BMD_DATE,'dd/mm/yyyy') BillDetl,"
            _query = _query & "  NVL(PBILLMAST.RPN_PTPAYABLE,'0')RPN_FINALPTPAYABLE, "
            _query = _query & "  PBILLMAST.bm_no , "
            _query = _query & "  PHARMACY.PHC_NAME, "
            ' RPC_SCHEME is derived from the bill's SC_CODE: null or 'N' gives 'N', and any other
            ' code gives 'Y'.
            _query = _query & "  DECODE(NVL(PBILLMAST.SC_CODE,'N'),'N','N','Y') RPC_SCHEME , "
            _query = _query & "  NVL(PBILLMAST.BMN_NETAMT, 0)BMN_NETAMT, "
            _query = _query & "  NVL(PBILLMAST.BMN_MRETAMTIP, 0)BMN_MRETAMTIP, "
            _query = _query & "  NVL(PBILLMAST.BMN_MRETAMT,'0')BMN_MRETAMT, "
            _query = _query & "  DOCTOR.DOC_NAME, "
            _query = _query & "  NVL(PBILLMAST.BMN_DISAMT,'0')BMN_DISAMT, NVL(PBILLMAST.BMN_CREDIT,'0')BMN_CREDIT, "
            _query = _query & "  NVL(PBILLMAST.RPN_TOTCOPAYMENT,'0')RPN_TOTCOPAYMENT, "
            ' TO_CHAR with this mask turns the gross amount into a string with two decimals, so
            ' BMN_GRAMT arrives as text, with a leading sign position.
            _query = _query & "  TO_CHAR(NVL(PBILLMAST.BMN_GRAMT, 0),'9999999999.99') BMN_GRAMT, "
            ' The BMN_SALETAXCH and BMN_CESSCH aliases here hold the CH plus CR totals, while
            ' TOTTAXCH and TOTTAXCr hold sale tax plus cess for one side each. For example, sale
            ' tax of 10 CH and 4 CR with cess of 1 CH and 0 CR gives 14, 1, 11 and 4.
            _query = _query & "  (NVL(BMN_SALETAXCH ,'0')+NVL(BMN_SALETAXCR ,'0'))BMN_SALETAXCH, "
            _query = _query & "  (NVL(BMN_CESSCH ,'0')   +NVL(BMN_CESSCR ,'0'))BMN_CESSCH, "
            _query = _query & "  (NVL(BMN_SALETAXCH ,'0') +NVL(BMN_CESSCH ,'0') ) TOTTAXCH, "
            _query = _query & "  (NVL(BMN_SALETAXCR ,'0') +NVL(BMN_CESSCR ,'0')) TOTTAXCr "
            _query = _query & "FROM PBILLMAST, "
            _query = _query & "  DOCTOR, "
            _query = _query & "  pharmacy "
            _query = _query & " WHERE ( DOCTOR.DO_CODE              = PBILLMAST.DO_CODE ) "
            _query = _query & "AND pbillmast.ou_code           = PHARMACY.OU_CODE(+) "
            ' NVL treats a null cancel flag as not cancelled, so this query keeps bills that
            ' GetSummaryPharmacyBillDetails leaves out.
            _query = _query & "AND (NVL(PBILLMAST.BMC_CANCEL,'N') = 'N' ) "
            _query = _query & "AND ( PBILLMAST.BMC_CACR          = 'I' ) "
            _query = _query & "AND (PBILLMAST.IP_NO              =?) "
            _query = _query & "AND NVL(pbillmast.dmc_slno, ' ')  = ' ' "
            _query = _query & "AND TRUNC(pbillmast.bmd_Date)    <= TO_DATE('" & billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
            _query = _query & "AND (PBILLMAST.BMN_NETAMT - PBILLMAST.BMN_OUTCOLL) > 0 "
            ' This is the second marker, so the mhcode parameter must be added after ipno to match
            ' the order of the markers in the text.
            _query = _query & "AND PBILLMAST.mh_code    =? "
            _query = _query & "ORDER BY PBILLMAST.BM_NO"

            oCmd.CommandText = _query
            oCmd.Parameters.AddWithValue("ipno", If(ipno, String.Empty))
            oCmd.Parameters.AddWithValue("mhcode", If(mhcode, String.Empty))
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                _dt.Load(oReader)
            End Using
            Return _dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
