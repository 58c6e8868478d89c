' Reads inpatient discharge bill data from an Oracle database over OLE DB and returns it as
' DataTables, or as a formatted text amount for room rent. Every method follows the same pattern:
' open a connection built from AppSettings.GetConnectionString, build a SQL string with the
' caller's values embedded after doubling any single quotes, load the reader into a DataTable, and
' dispose the command and connection in Finally. On any exception the method logs the method name,
' message and request URL through SaveTextToFile and returns Nothing instead of rethrowing, so
' callers must test for Nothing. The logging reads HttpContext.Current.Request, and GetSearchData
' also reads the session value HoCode, so these calls expect a live web request.
Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.OleDb
Imports System.Exception
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreLayer
Partial Public Class IpDischargeBillDAL
    ''' <summary>
    ''' Returns every detail line of one discharge bill, identified by slno, ordered by bill head.
    ''' The lines come from a UNION ALL of two branches: ordinary lines grouped under a product
    ''' category, and package lines grouped under their package. Bill-level totals from Disbillmast
    ''' are repeated on every row. A bill with no detail lines gives an empty table.
    ''' </summary>
    Public Function GetSearchData(ByVal slno As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim oledbCmd As OleDbCommand
        Dim objConn As New OleDbConnection
        oledbCmd = New OleDbCommand
        Dim dt As New DataTable
        Dim SQLstring As String = ""
        ' The default "N" is overwritten by the scalar query below. If no vw_opparam row matches,
        ' ExecuteScalar returns Nothing, and VB compares Nothing as an empty string, so the Name
        ' column falls back to the empty literal, just as it does for "N".
        Dim strpayyn As String = "N"
        Try
            objConn.ConnectionString = objAppsettings.GetConnectionString
            objConn.Open()
            oledbCmd.Connection = objConn
            ' The payroll flag is read for the hospital code held in the session. NVL turns a
            ' stored NULL into 'N'.
            SQLstring = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            oledbCmd.CommandText = SQLstring
            strpayyn = oledbCmd.ExecuteScalar()

            ' The outer select wraps both branches so that the final ORDER BY can sort the
            ' combined rows by their column aliases. UNION ALL matches columns by position, so
            ' both branches must keep the same number of columns in the same order.
            SQLstring = "Select * From ( "

            ' A category order that is NULL or 0 becomes 100. For example, NULL gives 100, 0 gives
            ' 100 and 5 gives 5.
            SQLstring += "SELECT DECODE(NVL(Procategory.Pcn_Order,100),0,100,NVL(Procategory.Pcn_Order,100)) Pcn_Order, "
            SQLstring += "  Procategory.Pc_Code, "
            ' This branch has no package, so it emits an empty Pk_Code to line up with the package
            ' branch. Oracle stores '' as NULL.
            SQLstring += "  '' Pk_Code, "
            SQLstring += "  Procategory.Pcc_Desc, "
            SQLstring += "  Disbillmast.Dm_No, "
            ' The date comes back as text on a 12-hour clock with AM/PM, not as a DateTime. 'mi'
            ' is minutes and 'MM' is the month.
            SQLstring += "  To_Char(Disbillmast.Dmd_Date,'dd/MM/yyyy hh:mi:ss AM') Dmd_Date, "
            SQLstring += "  Disbillmast.Dmc_Cacr, "
            SQLstring += "  Disbillmast.Cu_Code, "
            SQLstring += "  Customer.Cuc_Name, "
            SQLstring += "  Disbillmast.Do_Code, "
            SQLstring += "  Doctor.Doc_Name, "
            SQLstring += "  Disbillmast.Dmc_Desc, "
            SQLstring += "  Disbillmast.Dmc_Insclaim, "
            SQLstring += "  Disbillmast.Dmc_Dacode, "
            SQLstring += "  NVL(Disbillmast.Dmn_Netamt,0)Dmn_Netamt, "
            SQLstring += "  NVL(Disbillmast.Rpn_Totcopayment,0)Rpn_Totcopayment, "
            SQLstring += "  NVL(Disbillmast.Dmn_Advancech,0)Dmn_Advancech, "
            SQLstring += "  NVL(Disbillmast.Dmn_Cessch,0)Dmn_Cessch, "
            SQLstring += "  NVL(Disbillmast.Dmn_Salestaxch,0)Dmn_Salestaxch, "
            SQLstring += "  NVL(Disbillmast.Dmn_Credit,0)Dmn_Credit, "
            SQLstring += "  NVL(Disbillmast.Dmn_Finalcredit,0)Dmn_Finalcredit, "
            SQLstring += "  NVL(Disbillmast.Dmn_Advancecr,0)Dmn_Advancecr, "
            SQLstring += "  NVL(Disbillmast.Dmn_Salestaxcr,0)Dmn_Salestaxcr, "
            SQLstring += "  NVL(Disbillmast.Dmn_Cesscr,0)Dmn_Cesscr, "
            ' Each component is defaulted separately, so a missing part counts as 0 and the other
            ' parts are still summed. For example, room 500 with a NULL visit gives Gross 500.
            SQLstring += "  NVL((NVL(Disbilldetl.Dsn_Room,0) + NVL(Disbilldetl.Dsn_Visit,0) + NVL(Disbilldetl.Dsn_Service,0) + NVL(Disbilldetl.Dsn_Surgery,0) + NVL(Disbilldetl.Dsn_Nursing,0) + NVL(Disbilldetl.Dsn_Other,0)),0) Gross, "
            SQLstring += "  NVL(Disbilldetl.Dsn_Discount,0)Dsn_Discount, "
            SQLstring += "  NVL(Disbilldetl.Dsn_Notinsured,0)Dsn_Notinsured, "
            SQLstring += "  NVL(Disbilldetl.RPN_COPAYMENT,0)RPN_COPAYMENT, "
            SQLstring += "  NVL(Disbilldetl.Dsn_Retgross,0)Dsn_Retgross, "
            SQLstring += "  NVL(Disbilldetl.Dsn_Retdis,0)Dsn_Retdis, "
            SQLstring += "  NVL(Disbilldetl.Dsn_Ptpayable,0)Dsn_Ptpayable, "
            SQLstring += "  NVL(Disbillmast.Dmn_Finalptpayable,0)Dmn_Finalptpayable, "
            SQLstring += "  NVL(Disbilldetl.Dsn_Packageamt,0)Dsn_Packageamt, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Packageadjamt,0) Dsn_Packageadjamt, "
            ' In Oracle NVL(x,'') is still NULL, and DECODE treats NULL as matching '', so a
            ' category with no bill head row takes its own description. For example, a missing
            ' head row gives Hd_Name = Pcc_Desc.
            SQLstring += "  DECODE(NVL(Disbillheadmast.Hd_Name,''),'',Procategory.Pcc_Desc,Disbillheadmast.Hd_Name) Hd_Name, "
            ' A head order that is NULL or 0 falls back to the category's raw Pcn_Order, not the
            ' 100-adjusted value. For example, head order 0 with category order 3 gives 3.
            SQLstring += "  DECODE(NVL(Disbillheadmast.Hd_Order,0),0,Procategory.Pcn_Order,Disbillheadmast.Hd_Order) Hd_Order, "
            SQLstring += "  NVL(Disbillmast.Dmc_Cancel,'N') Dmc_Cancel, "
            SQLstring += "  Dmc_Copayded_Insslno,Nvl(Dmn_Copayded_Credit,0) Dmn_Copayded_Credit,Nvl(Dmc_Copayded_Split,'N') Dmc_Copayded_Split, "
            ' Holds the highest non-cancelled payee allocation serial for this bill, or 'N' when
            ' none exists. The same value repeats on every row.
            SQLstring += "  (Select Nvl(Max(Dpc_Slno),'N') Dpc_Slno From Disbillpayeealloc Where Dmc_Slno = '" & Replace(slno, "'", "''") & "' And Nvl(Dpc_Cancel,'N') = 'N') Dpc_Slno, "
            SQLstring += "  NVL(Dsn_Noninssaletax,0) Taxch,NVL(Dsn_Inssaletax,0) Taxcr,NVL(Dsn_Copaytaxch,0) Instaxch, "
            SQLstring += "  NVL(Dsn_Taxsplit1ch,0) Split1ch, "
            SQLstring += "  NVL(Dsn_Taxsplit2ch,0) Split2ch, "
            SQLstring += "  NVL(Dsn_Taxsplit1cr,0) Split1cr, "
            SQLstring += "  NVL(Dsn_Taxsplit2cr,0) Split2cr,Nvl(Disbillmast.Dmc_Sendforapproval,'N') Dmc_Sendforapproval, "
            SQLstring += "  NVL(DSN_NONINSCESS,0) Cessch,NVL(DSN_INSCESS,0) Cesscr,Nvl(Dmc_Detmodified,'N') Dmc_Detmodified,Disbillmast.Dmc_Empcode, "
            ' When the payroll flag is 'Y', Name is the employee alias and name, matched on
            ' trimmed codes. Otherwise an empty literal keeps the column present, so both UNION
            ' branches keep the same shape.
            If strpayyn = "Y" Then
                SQLstring &= "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Disbillmast.Dmc_Empcode)) Name "
            Else
                SQLstring &= "'' Name "
            End If
            ' These are comma joins using Oracle (+) outer-join markers. Customer is optional, so
            ' a bill without one still appears with a NULL Cuc_Name. Doctor is an inner join, so a
            ' bill whose Do_Code has no Doctor row returns no rows. The head tables are
            ' outer-joined, so categories without a bill head still appear.
            SQLstring += "FROM Disbillmast, "
            SQLstring += "  Disbilldetl, "
            SQLstring += "  Procategory, "
            SQLstring += "  Disbillheadmast, "
            SQLstring += "  Disbillheaddetl, "
            SQLstring += "  Customer, "
            SQLstring += "  Doctor "
            SQLstring += "WHERE Disbillmast.Dmc_Slno     = Disbilldetl.Dmc_Slno "
            SQLstring += "AND Procategory.Pc_Code        = Disbilldetl.Pc_Code "
            SQLstring += "AND Disbillheadmast.Hd_Code(+) = Disbillheaddetl.Hd_Code "
            SQLstring += "AND Disbillheaddetl.Pc_Code(+) = Procategory.Pc_Code "
            SQLstring += "AND Disbillmast.Cu_Code = Customer.Cu_Code(+) "
            SQLstring += "AND Disbillmast.Do_Code = Doctor.Do_Code "
            ' Dsc_Pkstatus decides which branch a detail row belongs to. 'N' or NULL lands here,
            ' and 'Y' lands in the package branch below. Any other value appears in neither.
            SQLstring += "And Nvl(Disbilldetl.Dsc_Pkstatus,'N') = 'N'  "
            SQLstring += "AND Disbilldetl.Dmc_Slno       = '" & Replace(slno, "'", "''") & "' "
            SQLstring += "Union All "
            SQLstring += "Select "
            ' Package rows get a fixed category order of 9999 and take their description from
            ' Packagemaster instead of Procategory.
            SQLstring += "    9999 Pcn_Order, "
            SQLstring += "    Disbilldetl.Pc_Code, "
            SQLstring += "    Disbilldetl.Pk_Code, "
            SQLstring += "    Packagemaster.Pkc_Desc, "
            SQLstring += "    Disbillmast.Dm_No, "
            SQLstring += "    To_Char(Disbillmast.Dmd_Date,'dd/MM/yyyy hh:mi:ss AM') Dmd_Date, "
            SQLstring += "    Disbillmast.Dmc_Cacr, "
            SQLstring += "    Disbillmast.Cu_Code, "
            SQLstring += "    Customer.Cuc_Name, "
            SQLstring += "    Disbillmast.Do_Code, "
            SQLstring += "    Doctor.Doc_Name, "
            SQLstring += "    Disbillmast.Dmc_Desc, "
            SQLstring += "    Disbillmast.Dmc_Insclaim, "
            SQLstring += "    Disbillmast.Dmc_Dacode, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Netamt,0) Dmn_Netamt, "
            SQLstring += "    Nvl(Disbillmast.Rpn_Totcopayment,0) Rpn_Totcopayment, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Advancech,0) Dmn_Advancech, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Cessch,0) Dmn_Cessch, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Salestaxch,0) Dmn_Salestaxch, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Credit,0) Dmn_Credit, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Finalcredit,0) Dmn_Finalcredit, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Advancecr,0) Dmn_Advancecr, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Salestaxcr,0) Dmn_Salestaxcr, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Cesscr,0) Dmn_Cesscr, "
            ' Unlike the category branch, Gross here also adds Dsn_Packageamt. For example, room
            ' 200 plus package 1000 gives Gross 1200, while Dsn_Packageamt still reports 1000 on
            ' its own.
            SQLstring += "    Nvl( (Nvl(Disbilldetl.Dsn_Room,0) + Nvl(Disbilldetl.Dsn_Visit,0) + Nvl(Disbilldetl.Dsn_Service,0) + Nvl(Disbilldetl.Dsn_Surgery,0) + Nvl(Disbilldetl.Dsn_Nursing,0) + Nvl(Disbilldetl.Dsn_Other,0) + Nvl(Disbilldetl.Dsn_Packageamt,0)),0) Gross, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Discount,0) Dsn_Discount, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Notinsured,0) Dsn_Notinsured, "
            SQLstring += "    Nvl(Disbilldetl.Rpn_Copayment,0) Rpn_Copayment, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Retgross,0) Dsn_Retgross, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Retdis,0) Dsn_Retdis, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Ptpayable,0) Dsn_Ptpayable, "
            SQLstring += "    Nvl(Disbillmast.Dmn_Finalptpayable,0) Dmn_Finalptpayable, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Packageamt,0) Dsn_Packageamt, "
            SQLstring += "    Nvl(Disbilldetl.Dsn_Packageadjamt,0) Dsn_Packageadjamt, "
            SQLstring += "    '' Hd_Name, "
            ' The fixed Hd_Order of 999 and the NULL Hd_Name place package rows after heads
            ' ordered below 999 in the final sort.
            SQLstring += "    999 Hd_Order, "
            SQLstring += "    Nvl(Disbillmast.Dmc_Cancel,'N') Dmc_Cancel, "
            SQLstring += "    Dmc_Copayded_Insslno, "
            SQLstring += "    Nvl(Dmn_Copayded_Credit,0) Dmn_Copayded_Credit, "
            SQLstring += "    Nvl(Dmc_Copayded_Split,'N') Dmc_Copayded_Split, "
            SQLstring += "    ( "
            SQLstring += "        Select "
            SQLstring += "            Nvl(Max(Dpc_Slno),'N') Dpc_Slno "
            SQLstring += "        From "
            SQLstring += "            Disbillpayeealloc "
            SQLstring += "        Where "
            SQLstring += "            Dmc_Slno = '" & Replace(slno, "'", "''") & "' "
            SQLstring += "            And   Nvl(Dpc_Cancel,'N') = 'N' "
            SQLstring += "    ) Dpc_Slno, "
            SQLstring += "    Nvl(Dsn_Noninssaletax,0) Taxch, "
            SQLstring += "    Nvl(Dsn_Inssaletax,0) Taxcr, "
            SQLstring += "    Nvl(Dsn_Copaytaxch,0) Instaxch, "
            SQLstring += "    Nvl(Dsn_Taxsplit1ch,0) Split1ch, "
            SQLstring += "    Nvl(Dsn_Taxsplit2ch,0) Split2ch, "
            SQLstring += "    Nvl(Dsn_Taxsplit1cr,0) Split1cr, "
            SQLstring += "    Nvl(Dsn_Taxsplit2cr,0) Split2cr, "
            SQLstring += "    Nvl(Disbillmast.Dmc_Sendforapproval,'N') Dmc_Sendforapproval, "
            SQLstring += "    Nvl(Dsn_Noninscess,0) Cessch, "
            SQLstring += "    Nvl(Dsn_Inscess,0) Cesscr, "
            SQLstring += "    Nvl(Dmc_Detmodified,'N') Dmc_Detmodified,Disbillmast.Dmc_Empcode, "
            If strpayyn = "Y" Then
                SQLstring &= "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Disbillmast.Dmc_Empcode)) Name "
            Else
                SQLstring &= "'' Name "
            End If
            SQLstring += "From "
            SQLstring += "    Disbillmast, "
            SQLstring += "    Disbilldetl, "
            SQLstring += "    Packagemaster, "
            SQLstring += "    Customer, "
            SQLstring += "    Doctor "
            SQLstring += "Where "
            SQLstring += "    Disbillmast.Dmc_Slno = Disbilldetl.Dmc_Slno "
            ' Packagemaster is an inner join, so a package line whose Pk_Code has no master row is
            ' dropped.
            SQLstring += "    And   Packagemaster.Pk_Code = Disbilldetl.Pk_Code "
            SQLstring += "    And   Disbillmast.Cu_Code = Customer.Cu_Code (+) "
            SQLstring += "    And   Disbillmast.Do_Code = Doctor.Do_Code "
            SQLstring += "    And   Nvl(Disbilldetl.Dsc_Pkstatus,'N') = 'Y' "
            SQLstring += "    And   Disbilldetl.Dmc_Slno = '" & Replace(slno, "'", "''") & "' "
            SQLstring += "    ) "
            ' The sort uses the outer aliases. In Oracle's ascending order NULL Hd_Order values
            ' come last, and rows that tie on both keys have no guaranteed order.
            SQLstring += "ORDER BY Hd_Order, "
            SQLstring += "  Hd_Name"
            oledbCmd.CommandText = SQLstring
            ' Load consumes the whole reader, and Using closes the reader before the connection is
            ' closed. The error path leaves closing to Dispose in Finally.
            Using oRead As OleDbDataReader = oledbCmd.ExecuteReader
                dt.Load(oRead)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the return-master rows for patient ptno that have mrc_cacr 'I' and are not
    ''' cancelled, and whose detail lines point at pbillmast bills for IP number ipno tied to
    ''' discharge bill slno or not yet tied to any. Each row carries the date, number, amounts and a
    ''' combined tax figure.
    ''' </summary>
    Public Function get_medret(ByVal slno As String, ByVal ipno As String, ByVal ptno As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim oledbCmd As OleDbCommand
        Dim objConn As New OleDbConnection
        oledbCmd = New OleDbCommand
        Dim dt As New DataTable
        Dim sqlcmd As String = ""
        Try
            objConn.ConnectionString = objAppsettings.GetConnectionString
            objConn.Open()
            oledbCmd.Connection = objConn
            ' The join to mretdetl yields one row per detail line, and DISTINCT collapses these
            ' back to one row per master.
            sqlcmd = " SELECT DISTINCT "
            sqlcmd += "       mretmast.mrd_date, "
            sqlcmd += "       mretmast.mr_no, "
            sqlcmd += "       mretmast.mrn_netamt, "
            sqlcmd += "       mretmast.MRN_GRAMT, "
            sqlcmd += "       mretmast.MRN_DISAMT, "
            ' Each tax and cess part defaults to 0 before adding. For example, 10 + 2 + NULL +
            ' NULL gives tax 12 rather than NULL.
            sqlcmd += "         NVL (MRN_SALETAXCH, 0) "
            sqlcmd += "       + NVL (MRN_CESSCH, 0) "
            sqlcmd += "       + NVL (MRN_SALETAXCR, 0) "
            sqlcmd += "       + NVL (MRN_CESSCR, 0) "
            sqlcmd += "          tax "
            sqlcmd += "  FROM mretmast, mretdetl "
            sqlcmd += " WHERE     mretmast.mrc_slno = mretdetl.mrc_slno "
            sqlcmd += "       AND mretmast.pt_no = '" & Replace(ptno, "'", "''") & "' "
            sqlcmd += "       AND mretmast.mrc_cacr = 'I' "
            sqlcmd += "       AND NVL (mretmast.mrc_cancel, 'N') = 'N' "
            sqlcmd += "       AND mretdetl.bmc_slno IN "
            sqlcmd += "              (SELECT bmc_slno "
            sqlcmd += "                 FROM pbillmast "
            sqlcmd += "                WHERE     ip_no = '" & Replace(ipno, "'", "''") & "' "
            ' NVL(dmc_slno, slno) = slno accepts a bill whose dmc_slno equals slno or is NULL. For
            ' example, with slno A1, a bill holding A1 matches, one holding NULL matches, and one
            ' holding B2 does not.
            sqlcmd += "                      AND NVL (dmc_slno, '" & Replace(slno, "'", "''") & "') = '" & Replace(slno, "'", "''") & "' "
            ' The bill's cancel flag must be exactly 'N' here, so a NULL flag does not match. The
            ' master filter above instead treats NULL as not cancelled.
            sqlcmd += "                      AND BMC_CANCEL = 'N') "
            oledbCmd.CommandText = sqlcmd
            Using oRead As OleDbDataReader = oledbCmd.ExecuteReader
                dt.Load(oRead)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals refund lines per product category for patient ptno, IP number ipno and discharge bill
    ''' slno. Each refund line reaches its category through prodescription and then progroup. The
    ''' result has one row per category with gross, discount and net sums.
    ''' </summary>
    Public Function get_refund(ByVal slno As String, ByVal ipno As String, ByVal ptno As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim oledbCmd As OleDbCommand
        Dim objConn As New OleDbConnection
        oledbCmd = New OleDbCommand
        Dim dt As New DataTable
        Dim strsql As String = ""
        Try
            objConn.ConnectionString = objAppsettings.GetConnectionString
            objConn.Open()
            oledbCmd.Connection = objConn
            strsql = "  SELECT procategory.PC_CODE, "
            ' GROSS is the sum of quantity times rate. SUM skips lines where either value is NULL.
            ' For example, lines of 2 × 50 and 1 × 30 in one category give 130.
            strsql += "         SUM (RFN_QTY * refundbilldetl.PDN_RATE) GROSS, "
            strsql += "         SUM (NVL (refundbilldetl.RFN_DISAMT, 0)) discount, "
            strsql += "         SUM (NVL (refundbilldetl.RFN_NETAMT, 0)) net "
            strsql += "    FROM refundbillmast, "
            strsql += "         refundbilldetl, "
            strsql += "         prodescription, "
            strsql += "         progroup, "
            strsql += "         procategory "
            strsql += "   WHERE     refundbillmast.rfc_slno = refundbilldetl.rfc_slno "
            strsql += "         AND refundbilldetl.pd_code = prodescription.pd_code "
            strsql += "         AND prodescription.pg_code = progroup.pg_code "
            strsql += "         AND progroup.pc_code = procategory.pc_code "
            strsql += "         AND rfc_cacr = 'I' "
            ' Here a refund line counts as active only when its cancel flag is NULL, not when it
            ' is 'N'.
            strsql += "         AND refundbilldetl.RFC_CANCEL IS NULL "
            strsql += "         AND refundbilldetl.bmc_slno IN "
            ' Bills come from billmast and must match DMC_SLNO exactly, so unlike get_medret,
            ' bills with a NULL DMC_SLNO are excluded.
            strsql += "                (SELECT DISTINCT bmc_slno "
            strsql += "                   FROM billmast "
            strsql += "                  WHERE     bmc_cancel IS NULL "
            strsql += "                        AND pt_no = '" & Replace(ptno, "'", "''") & "' "
            strsql += "                        AND IP_NO = '" & Replace(ipno, "'", "''") & "' "
            strsql += "                        AND DMC_SLNO = '" & Replace(slno, "'", "''") & "') "
            strsql += "GROUP BY procategory.PC_CODE "

            oledbCmd.CommandText = strsql
            Using oRead As OleDbDataReader = oledbCmd.ExecuteReader
                dt.Load(oRead)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the bed allocations for an IP number within hospital code mhcode, oldest first. The
    ''' optional room type and allocation serial filters narrow the list. The columns
    ''' RDN_DISCOUNTPER, Days and Rent are returned as string placeholders ('0', '0', '0.00') rather
    ''' than computed values.
    ''' </summary>
    Public Function GetPatientRommRentDetails(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As DateTime, Optional rtCode As String = "") As DataTable
        Dim objAppsettings As New AppSettings
        Dim oledbCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        Dim ROOMRENTDetails As New DataTable
        Try
            objConn.ConnectionString = objAppsettings.GetConnectionString
            objConn.Open()
            oledbCmd.Connection = objConn

            strSQL = "SELECT RM.RMC_MHCODE ,RM.RMC_RTCODE,RM.BD_CODE, "
            ' In Oracle NVL with '' still returns NULL, so a NULL release type stays NULL.
            strSQL += "  BD.BDC_NO,NVL(RMC_RELESETYPE,'')RMC_RELESETYPE, "
            strSQL += "  RM.RM_SLNO, "
            strSQL += "  RT.rtc_desc, "
            ' Two release dates are returned. RMD_RELESEDATEDet is the raw value and stays NULL
            ' while the bed is occupied. RMD_RELESEDATE substitutes today at 23:59:59, so a bed
            ' still occupied shows today's date at 11:59:59 PM.
            strSQL += "  TO_CHAR(RM.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_OCCUPDATE ,TO_CHAR(RM.RMD_RELESEDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_RELESEDATEDet, "
            strSQL += "  TO_CHAR(NVL(RM.RMD_RELESEDATE,to_date(to_char(trunc(sysdate), 'dd/mm/yyyy') || ' ' ||  '23:59:59'  , 'dd/MM/yyyy hh24:mi:ss')),'dd/MM/yyyy hh:mi:ss AM')RMD_RELESEDATE ,'0' RDN_DISCOUNTPER,RM.RMC_OCCUPBY, "
            ' The code P maps to PATIENT and B maps to BYSTANDER. Any other code gives NULL.
            strSQL += "  CASE "
            strSQL += "    WHEN RM.RMC_OCCUPBY='P' "
            strSQL += "    THEN 'PATIENT' "
            strSQL += "    WHEN RM.RMC_OCCUPBY='B' "
            strSQL += "    THEN 'BYSTANDER' "
            strSQL += "  END AS PATIENTTYPE, '0' Days,'0.00' Rent,Rm.Pk_Code,Rm.Rmc_Split "
            strSQL += "FROM  "
            strSQL += "  RMALL RM , "
            strSQL += "  BED BD, "
            strSQL += "  ROOMTYPE RT "
            strSQL += " where "
            strSQL += "RM.BD_CODE    = BD.BD_CODE "
            strSQL += "AND RM.RMC_RTCODE    =RT.RT_CODE(+) "
            strSQL += "AND RM.IP_NO      = '" & Replace(ipno, "'", "''") & "' "
            strSQL += "AND RM.RMC_MHCODE = '" & Replace(mhcode, "'", "''") & "' "
            ' Each optional filter is added only when its value is non-empty. rtCode defaults to
            ' "", so omitting it returns every room type.
            If rtCode <> "" Then
                strSQL += "AND RM.RMC_RTCODE      = '" & Replace(rtCode, "'", "''") & "' "
            End If
            If rmslno <> "" Then
                strSQL += "AND RM.RM_SLNO      = '" & Replace(rmslno, "'", "''") & "' "
            End If
            ' The GROUP BY lists every non-constant selected column and there are no aggregates,
            ' so it acts like a DISTINCT over the allocation rows.
            strSQL += "GROUP BY RM.RMC_MHCODE , "
            strSQL += "  BD.BDC_NO, "
            strSQL += "  RM.RM_SLNO, "
            strSQL += "  RT.rtc_desc, "
            strSQL += "  RM.RMD_OCCUPDATE, "
            strSQL += "  RM.RMD_RELESEDATE, "
            strSQL += "  RM.RMC_OCCUPBY,RM.RMC_RTCODE,RM.BD_CODE,RMC_RELESETYPE,Rm.Pk_Code,Rm.Rmc_Split  "
            ' Sorting by occupancy date ascending returns the stay's bed history in the order it
            ' happened.
            strSQL += " ORDER BY RM.RMD_OCCUPDATE ASC  "
            oledbCmd.CommandText = strSQL
            Using oRead As OleDbDataReader = oledbCmd.ExecuteReader
                ROOMRENTDetails.Load(oRead)
            End Using
            Return ROOMRENTDetails
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
             HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored discount percent for one allocation serial of an IP number. A NULL value
    ''' becomes '0'. The result has one row per matching rmrentdetl row, or is empty when there are
    ''' none.
    ''' </summary>
    Public Function GetRMDiscount(ByVal rmslno As String, ByVal ipno As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim oledbCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        Dim DISRATE As New DataTable
        Try
            objConn.ConnectionString = objAppsettings.GetConnectionString
            objConn.Open()
            oledbCmd.Connection = objConn

            strSQL = "   select nvl(rdn_discountper,'0')rdn_discountper from rmrentdetl  WHERE IP_NO      = '" & Replace(ipno, "'", "''") & "' and rm_slno='" & Replace(rmslno, "'", "''") & "'  "



            oledbCmd.CommandText = strSQL
            Using oRead As OleDbDataReader = oledbCmd.ExecuteReader
                DISRATE.Load(oRead)
            End Using
            Return DISRATE
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
             HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Computes the rent for one allocation in the database through fn_GetRoomRentAmount and
    ''' returns it as text. The result stays "0.00" when the query yields DBNull.
    ''' </summary>
    Public Function GetPatientRommRentAmount(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String) As String
        Dim objAppsettings As New AppSettings
        Dim oledbCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim strSQL As String = ""
        Dim RMRENT As String = "0.00"
        Try
            objConn.ConnectionString = objAppsettings.GetConnectionString
            objConn.Open()
            oledbCmd.Connection = objConn

            ' NVL maps a NULL rent to 0, and TO_CHAR formats the number to two decimals with a
            ' leading blank for the sign. For example, 1500 becomes " 1500.00".
            strSQL = " SELECT  to_char(NVL(fn_GetRoomRentAmount('" & Replace(rmslno, "'", "''") & "' ,'" & Replace(occcupby, "'", "''") & "' ,'" & Replace(ipno, "'", "''") & "','" & Replace(mhcode, "'", "''") & "'),'0'),99999999.99)   FROM DUAL "

            oledbCmd.CommandText = strSQL
            ' A DBNull scalar leaves RMRENT at its default "0.00". Any other value is converted to
            ' a String.
            If Not IsDBNull(oledbCmd.ExecuteScalar()) Then
                RMRENT = CType(oledbCmd.ExecuteScalar(), String)
            End If
            Return RMRENT
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
             HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure this method returns Nothing rather than "0.00", so callers get Nothing on
            ' errors.
            Return Nothing
        Finally
            oledbCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

End Class
