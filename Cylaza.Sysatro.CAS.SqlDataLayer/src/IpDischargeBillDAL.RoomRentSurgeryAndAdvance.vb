' Reads the inpatient billing rows used to build a discharge bill: room rent, surgery extras,
' surgery detail lines, surgery headers and advance receipts, each returned as a DataTable for one
' IP number. Every method opens its own OleDbConnection, builds Oracle SQL (NVL, DECODE) piece by
' piece and adds the matching positional parameters as it goes. It then loads the reader into a
' new DataTable. On any exception the method logs through AppSettings.SaveTextToFile and returns
' Nothing instead of throwing, so callers must test for Nothing as well as for an empty table. No
' state is shared between calls, so the methods can be called in any order.
Imports System.Data
Imports System.Data.OleDb

Partial Public Class IpDischargeBillDAL

#Region " GET_ROOMRENTDATA DATA "
    ''' <summary>
    ''' Returns the room-rent lines of one admission, with category description, tax columns and the
    ''' insurance co-payment percentage. Only lines with no dmc_slno and in the admission's current
    ''' room category (or with no category) are included. rtCode, rmslno and occupBy narrow the
    ''' result only when they are not empty.
    ''' </summary>
    Public Function GET_ROOMRENTDATA(ByVal ipno As String, Optional ByVal rtCode As String = "", Optional ByVal rmslno As String = "", Optional ByVal occupBy As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim datatable As DataTable
        Dim selcmd As OleDbCommand
        Dim cn As New OleDbConnection()
        selcmd = New OleDbCommand()
        datatable = New DataTable()
        Dim sqlstring As String = ""
        Try
            ' A new connection is opened per call and released in Finally, so nothing stays open
            ' between calls.
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            selcmd.Connection = cn

            sqlstring &= "SELECT Rmrentdetl.RM_SLNO, "
            sqlstring &= "  Rmrentdetl.RMC_OCCUPBY, "
            sqlstring &= "  Rmrentdetl.IP_NO, "
            sqlstring &= "  Rmrentdetl.BD_CODE, "
            sqlstring &= "  Rmrentdetl.RT_CODE, "
            sqlstring &= "  Rmrentdetl.PC_CODE, "
            sqlstring &= "  PROCATEGORY.PCC_DESC, "
            sqlstring &= "  NVL(Rmrentdetl.RDN_AMOUNT,'0')RDN_AMOUNT, "
            sqlstring &= "  Rmrentdetl.RC_CODE, "
            sqlstring &= "  Rmrentdetl.RDN_ORDER, "
            sqlstring &= "  NVL(Rmrentdetl.RDN_HOURRATE,'0')RDN_HOURRATE, "
            sqlstring &= "  NVL(Rmrentdetl.RDN_DISCOUNTPER,'0')RDN_DISCOUNTPER, "
            sqlstring &= "  NVL(Rmrentdetl.RPC_SCHEME,'N')RPC_SCHEME, "
            sqlstring &= "  NVL(Rmrentdetl.RDN_COPER,'0')RDN_COPER, "
            sqlstring &= "  Rmrentdetl.RMC_MHCODE, "
            sqlstring &= "  Rmrentdetl.DC_CODE, "
            sqlstring &= "  Rmrentdetl.RMC_HOUR, "
            sqlstring &= "  NVL(Rmrentdetl.RDN_HOSAMOUNT,'0')RDN_HOSAMOUNT, "
            sqlstring &= "  NVL(Rmrentdetl.RMC_INSINFO,'')RMC_INSINFO, "
            sqlstring &= "  Rmrentdetl.RC_CODE, "
            sqlstring &= "  Rmrentdetl.RDN_ORDER, "
            sqlstring &= "  NVL(Rmrentdetl.RMC_MINHOURTAKEN,'N')RMC_MINHOURTAKEN, "
            sqlstring &= "  nvl(RMC_RENTSHARETYPE,'N')RMC_RENTSHARETYPE,NVL(RM_PKCODE,'')RM_PKCODE,  "
            ' For scheme rows (RPC_SCHEME 'Y') this scalar subquery fetches IP_COPAYMENTPER from
            ' PATINSURANCE through the admission's ins_slno; for non-scheme rows DECODE gives 0.
            ' The outer NVL turns a missing insurance row into 0. If ipadmiss holds more than one
            ' row for the IP number, Oracle raises a single-row subquery error, which the Catch
            ' turns into Nothing.
            sqlstring &= " nvl((DECODE(NVL(Rpc_Scheme,'N'),'Y',(SELECT NVL(IP_COPAYMENTPER,0) "
            sqlstring &= "  FROM(PATINSURANCE) "
            sqlstring &= "  WHERE ins_slno= "
            sqlstring &= " (SELECT ins_slno "
            sqlstring &= "         FROM(ipadmiss) "
            sqlstring &= "WHERE ip_no=? "
            ' OleDb binds "?" markers by position, not by name, so each AddWithValue must run in
            ' the same order as its "?" appears in sqlstring. That is why parameters are added
            ' between the string appends. A Nothing ipno is passed as "" so that AddWithValue
            ' receives a String value.
            selcmd.Parameters.AddWithValue("@ipno1", If(ipno, ""))
            sqlstring &= " ) ),0)),0) IP_COPAYMENTOER,  "
            ' These four DECODEs split the stored tax totals by scheme. A 'Y' row with
            ' Rmn_Tottaxch 18 gives TAXINSCH 18 and TAXNONINSCH 0. An 'N' or null scheme row gives
            ' the reverse, so summing either pair never counts a row twice.
            sqlstring &= "  DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(Rmrentdetl.Rmn_Tottaxch,0),0) TAXINSCH, "
            sqlstring &= "  DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(Rmrentdetl.Rmn_Tottaxcr,0),0) TAXINSCR, "
            sqlstring &= "  DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(Rmrentdetl.Rmn_Tottaxch,0),0) TAXNONINSCH, "
            sqlstring &= "  DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(Rmrentdetl.Rmn_Tottaxcr,0),0) TAXNONINSCR, "
            ' The raw tax fields are also returned with NVL defaults: 0 for amounts and
            ' percentages, 'Y' for Rmc_Taxonnet and 'N' for Rmc_Taxneeded. Callers therefore see
            ' no nulls in these columns.
            sqlstring &= "Rmc_Taxcode,Nvl(Rmn_Taxper,0) Taxper,Nvl(Rmn_Tottaxch,0) Tottaxch,"
            sqlstring &= "Nvl(Rmn_Tottaxcr,0) Tottaxcr,Nvl(Rmn_Tottax,0) Tottax,Nvl(Rmc_Taxonnet,'Y') Rmc_Taxonnet, "
            sqlstring &= "Nvl(Rmn_Taxsplitper,0) Taxsplitper,Nvl(Rmn_Taxsplit1ch,0) Split1ch, "
            sqlstring &= "Nvl(Rmn_Taxsplit2ch,0) Split2ch,Nvl(Rmn_Taxsplit1cr,0) Split1cr,Nvl(Rmn_Taxsplit2cr,0) Split2cr, "
            sqlstring &= "Nvl(Rmc_Taxneeded,'N') Rmc_Taxneeded "
            ' Old-style comma join; the PC_CODE condition below is the join, so rent rows whose
            ' PC_CODE has no PROCATEGORY match are dropped.
            sqlstring &= "FROM Rmrentdetl, "
            sqlstring &= "  PROCATEGORY "
            sqlstring &= "WHERE Rmrentdetl.IP_NO         = ? "
            ' Second positional "?" (the rent-row IP number). It must stay after the subquery's
            ' parameter and before the room-category one.
            selcmd.Parameters.AddWithValue("@ipno2", If(ipno, ""))
            sqlstring &= "AND Rmrentdetl.PC_CODE         = PROCATEGORY.PC_CODE "
            ' Keeps rent rows for the admission's current room category, using IPC_CURRCCODE and
            ' falling back to the admission's RC_CODE when that is null. Rows with a null RC_CODE
            ' are also kept.
            sqlstring &= "AND ((Rmrentdetl.RC_CODE    =  (SELECT nvl(IPC_CURRCCODE,RC_CODE) FROM IPADMISS WHERE IP_NO    = ?)) or Rmrentdetl.RC_CODE  IS NULL) "
            selcmd.Parameters.AddWithValue("@ipno3", If(ipno, ""))
            ' Rent rows already carrying a dmc_slno (anything other than null or a single space)
            ' are always excluded here. Unlike the surgery methods, this filter has no parameter.
            sqlstring &= "AND (NVL (Rmrentdetl.dmc_slno, ' ')= ' ' )"
            ' In VB, Nothing <> "" is False, so passing Nothing behaves like leaving the filter
            ' out. Each filter appends its "?" and its parameter together, keeping the positional
            ' order intact whatever combination is used.
            If rtCode <> "" Then
                sqlstring &= "AND Rmrentdetl.rt_code         = ? "
                selcmd.Parameters.AddWithValue("@rtCode", rtCode)
            End If
            If rmslno <> "" Then
                sqlstring &= "AND Rmrentdetl.rm_slno         = ? "
                selcmd.Parameters.AddWithValue("@rmslno", rmslno)
            End If
            If occupBy <> "" Then
                sqlstring &= "AND Rmrentdetl.RMC_OCCUPBY         = ? "
                selcmd.Parameters.AddWithValue("@occupBy", occupBy)
            End If
            ' CommandText is set only after every append, because the parameter list and the text
            ' must both be complete before execution.
            selcmd.CommandText = sqlstring

            ' DataTable.Load builds the columns from the reader's schema, so column names follow
            ' the SQL aliases.
            Using sdr As OleDbDataReader = selcmd.ExecuteReader()
                datatable.Load(sdr)
            End Using

            cn.Close()
            Return datatable

        Catch ex As Exception
            ' The message is built from the reflected type and method names plus the current
            ' request's RawUrl. The exception itself is passed along, and the method returns
            ' Nothing.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the failure path, so the command and connection are
            ' released even after an exception.
            selcmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region

#Region " GET_surgeryother DATA "
    ''' <summary>
    ''' Returns the extra items charged against the patient's uncancelled surgeries, each with
    ''' product description, category and tax columns, sorted by category and then description.
    ''' dmcSlno selects which surgeries count, using the same rule as the other surgery readers.
    ''' </summary>
    Public Function GET_surgeryotherDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim datatable As DataTable
        Dim selcmd As OleDbCommand
        Dim cn As New OleDbConnection()
        selcmd = New OleDbCommand()
        datatable = New DataTable()
        Dim sqlstring As String = ""
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            selcmd.Connection = cn
            sqlstring = "  SELECT PATSUROTHER.SR_SLNO, "
            sqlstring &= "         PATSUROTHER.SRD_DATE, "
            sqlstring &= "         PATSUROTHER.PD_CODE, "
            sqlstring &= "         PATSUROTHER.SRN_QTY, "
            sqlstring &= "         PATSUROTHER.SRN_rate, "
            sqlstring &= "         PATSUROTHER.PDN_AMOUNT, "
            sqlstring &= "         PATSUROTHER.SRN_discount, "
            sqlstring &= "         procategory.pcc_Desc, "
            sqlstring &= "         procategory.pc_code, "
            sqlstring &= "         prodescription.pdc_desc, "
            sqlstring &= "         NVL (RPC_SCHEME, 'N') RPC_SCHEME, "
            sqlstring &= "         RPN_COPAYMENTPER, "
            sqlstring &= "         RPN_COPAYMENT, "
            sqlstring &= "         NVL (EQUIPMENT, 'N') EQUIPMENT, "
            sqlstring &= "         NVL (patsurother.PDC_HOUR, 'N') PDC_HOUR, "
            sqlstring &= "         SOC_PKCODE, "
            sqlstring &= "         NVL (SOC_PACKAGE, 'N') SOC_PACKAGE, "
            sqlstring &= "         PATSUROTHER.srn_HosARATE, "
            sqlstring &= "         PATSUROTHER.ptn_operper, "
            sqlstring &= "         Nvl(Patsurother.PSN_TOTTAXCH,0) Taxch, "
            sqlstring &= "         Nvl(Patsurother.PSN_TOTTAXCR,0) Taxcr, "
            sqlstring &= "         NVL(Patsurother.Psn_Taxsplit1ch,0) Split1ch,NVL(Patsurother.Psn_Taxsplit2ch,0) Split2ch,"
            sqlstring &= "         NVL(Patsurother.Psn_Taxsplit1cr,0) Split1cr,NVL(Patsurother.Psn_Taxsplit2cr,0) Split2cr, "
            ' Correlated scalar subquery: copies Pk_Code from the parent PATSURGERY row with the
            ' same Sr_Slno into each line.
            sqlstring &= " (Select Pk_Code From Patsurgery Where Sr_Slno = Patsurother.Sr_Slno) Pk_Code"
            sqlstring &= "    FROM patsurother, "
            sqlstring &= "         prodescription, "
            sqlstring &= "         progroup, "
            sqlstring &= "         procategory "
            ' Joins item to product description, description to group and group to category. An
            ' item whose chain breaks at any step is not returned.
            sqlstring &= "   WHERE     patsurother.pd_code = prodescription.pd_code "
            sqlstring &= "         AND prodescription.pg_Code = progroup.pg_Code "
            sqlstring &= "         AND progroup.pc_code = procategory.pc_Code "
            ' Restricts items to surgeries of this IP number with SRC_CANCEL null. The subquery's
            ' closing parenthesis is appended only after the dmc_slno condition below.
            sqlstring &= "         AND patsurother.SR_SLNO IN "
            sqlstring &= "                (SELECT PATSURGERY.SR_SLNO "
            sqlstring &= "                   FROM PATSURGERY "
            sqlstring &= "                  WHERE     (PATSURGERY.IP_NO = ?) "
            selcmd.Parameters.AddWithValue("@ipno", If(ipno, ""))
            sqlstring &= "                        AND (PATSURGERY.SRC_CANCEL IS NULL) "
            ' NVL(dmc_slno, ?) = ? with the same value bound twice matches surgeries linked to
            ' that dmcSlno and also unlinked ones. With dmcSlno "D5", a null row gives "D5" = "D5"
            ' (kept), a "D5" row is kept, and a "D4" row is dropped. Both parameters are needed
            ' because OleDb markers are positional.
            If dmcSlno <> "" Then
                sqlstring &= "AND NVL (PATSURGERY.dmc_slno, ?) = ? "
                selcmd.Parameters.AddWithValue("@dmcSlno1", dmcSlno)
                selcmd.Parameters.AddWithValue("@dmcSlno2", dmcSlno)
            Else
                ' With no dmcSlno, only surgeries whose dmc_slno is null or a single space are
                ' included.
                sqlstring &= "AND NVL (PATSURGERY.dmc_slno, ' ') = ' ' "
            End If

            ' Closes the IN subquery opened above; ORDER BY must follow it so that it sorts the
            ' outer result.
            sqlstring &= " ) ORDER BY procategory.pcc_Desc, prodescription.pdc_desc "

            selcmd.CommandText = sqlstring
            Using sdr As OleDbDataReader = selcmd.ExecuteReader()
                datatable.Load(sdr)
            End Using

            cn.Close()
            Return datatable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

#Region " GET_patsurdetl DATA "
    ''' <summary>
    ''' Returns the charge lines of the patient's uncancelled surgeries with category, scheme,
    ''' co-payment and tax columns. Surgeries are selected by the same dmc_slno rule as
    ''' GET_surgeryotherDATA.
    ''' </summary>
    Public Function GET_patsurdetldata(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim datatable As DataTable
        Dim selcmd As OleDbCommand
        Dim cn As New OleDbConnection()
        selcmd = New OleDbCommand()
        datatable = New DataTable()
        Dim sqlstring As String = ""
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            selcmd.Connection = cn
            sqlstring &= "SELECT patsurdetl.SR_SLNO, "
            sqlstring &= "  patsurdetl.SRD_DATE, "
            sqlstring &= "  nvl(patsurdetl.SRN_AMOUNT,0) SRN_AMOUNT , "
            sqlstring &= "  nvl(patsurdetl.SRN_DISCOUNT,0) SRN_DISCOUNT , "
            sqlstring &= "  NVL (patsurdetl.SRC_HOURLY, 'N') SRC_HOURLY, "
            sqlstring &= "  NVL (SDC_PACKAGE, 'N') SDC_PACKAGE, "
            sqlstring &= "  patsurdetl.PDC_MHCODE, "
            sqlstring &= "  PROCATEGORY.PCC_DESC, "
            sqlstring &= "  PROCATEGORY.PC_CODE, "
            ' NVL defaults give 'N' for scheme and package flags and 0 for amounts, so callers can
            ' sum these columns without null checks.
            sqlstring &= "  NVL(RPC_SCHEME,'N') RPC_SCHEME,NVL(RPN_COPAYMENT,0) RPN_COPAYMENT, "
            sqlstring &= "  NVL(PATSURDETL.PSN_TOTTAXCH,0) TAXCH,NVL(PATSURDETL.PSN_TOTTAXCR,0) TAXCR, "
            sqlstring &= "  NVL(PATSURDETL.Psn_Taxsplit1ch,0) Split1ch,NVL(PATSURDETL.Psn_Taxsplit2ch,0) Split2ch,"
            sqlstring &= "  NVL(PATSURDETL.Psn_Taxsplit1cr,0) Split1cr,NVL(PATSURDETL.Psn_Taxsplit2cr,0) Split2cr, "
            sqlstring &= "(Select Pk_Code From Patsurgery Where Sr_Slno = Patsurdetl.Sr_Slno) Pk_Code "
            sqlstring &= "FROM patsurdetl, "
            sqlstring &= "  PROCATEGORY "
            ' Detail lines join straight to PROCATEGORY on PC_CODE, with no product or group
            ' tables, so a line whose PC_CODE has no category is dropped.
            sqlstring &= "WHERE patsurdetl.PC_CODE = PROCATEGORY.PC_CODE "
            sqlstring &= "AND patsurdetl.SR_SLNO  IN "
            sqlstring &= "  (SELECT PATSURGERY.SR_SLNO "
            sqlstring &= "  FROM PATSURGERY "
            sqlstring &= "  WHERE (PATSURGERY.IP_NO            = ?) "
            selcmd.Parameters.AddWithValue("@ipno", If(ipno, ""))
            sqlstring &= "  AND (PATSURGERY.SRC_CANCEL        IS NULL) "
            If dmcSlno <> "" Then
                sqlstring &= "AND NVL (PATSURGERY.dmc_slno, ?) = ? "
                selcmd.Parameters.AddWithValue("@dmcSlno1", dmcSlno)
                selcmd.Parameters.AddWithValue("@dmcSlno2", dmcSlno)
            Else
                sqlstring &= "AND NVL (PATSURGERY.dmc_slno, ' ') = ' ' "
            End If

            ' Closes the IN subquery. There is no ORDER BY, so the database decides the row order.
            sqlstring &= "  )"

            selcmd.CommandText = sqlstring

            Using sdr As OleDbDataReader = selcmd.ExecuteReader()
                datatable.Load(sdr)
            End Using

            cn.Close()
            Return datatable


        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region

#Region " GET_patsurg DATA "
    ''' <summary>
    ''' Returns the surgery header rows themselves for this IP number: fee, doctor, scheme,
    ''' co-payment, discount and tax fields, plus the computed AMT and DIS totals. Cancelled
    ''' surgeries are left out, and rows are selected by the shared dmc_slno rule.
    ''' </summary>
    Public Function GET_patsurgDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim datatable As DataTable
        Dim selcmd As OleDbCommand
        Dim cn As New OleDbConnection()
        selcmd = New OleDbCommand()
        datatable = New DataTable()
        Dim sqlstring As String = ""
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            selcmd.Connection = cn
            sqlstring = " SELECT PATSURGERY.SR_SLNO, "
            sqlstring &= "       PATSURGERY.IP_NO, "
            sqlstring &= "       PATSURGERY.SRD_DATE, "
            sqlstring &= "       PATSURGERY.RC_CODE, "
            sqlstring &= "       PATSURGERY.BD_CODE, "
            sqlstring &= "       PATSURGERY.SR_CODE, "
            sqlstring &= "       PATSURGERY.SRN_CHIEF, "
            sqlstring &= "       PATSURGERY.SRC_CHDOCODE, "
            sqlstring &= "       PATSURGERY.SRN_1STASST, "
            sqlstring &= "       PATSURGERY.SRC_1SDOCODE, "
            sqlstring &= "       PATSURGERY.SRN_2NDASST, "
            sqlstring &= "       PATSURGERY.SRC_2NDOCODE, "
            sqlstring &= "       PATSURGERY.SRN_3RDASST, "
            sqlstring &= "       PATSURGERY.SRC_3RDOCODE, "
            sqlstring &= "       PATSURGERY.SRN_GUEST, "
            sqlstring &= "       PATSURGERY.SRC_GUDOCODE, "
            sqlstring &= "       PATSURGERY.SRN_ANTEST, "
            sqlstring &= "       PATSURGERY.SRC_ANDOCODE, "
            sqlstring &= "       PATSURGERY.SRN_ANTEST2, "
            sqlstring &= "       PATSURGERY.SRC_ANDOCODE2, "
            sqlstring &= "       PATSURGERY.SRC_PATIENT, "
            sqlstring &= "       PATSURGERY.SRC_CANCEL, "
            sqlstring &= "       PATSURGERY.US_CODE, "
            sqlstring &= "       PATSURGERY.AN_CODE, "
            sqlstring &= "       patsurgery.dmc_slno, "
            sqlstring &= "       NVL(patsurgery.srn_operation,0) srn_operation, "
            sqlstring &= "       NVL(patsurgery.srn_theater,0) srn_theater, "
            sqlstring &= "       NVL(patsurgery.srn_operdis,0) srn_operdis, "
            sqlstring &= "       NVL(patsurgery.srn_theardis,0) srn_theardis, "
            sqlstring &= "       Nvl(patsurgery.srn_antdis,0) srn_antdis, "
            sqlstring &= "       patsurgery.srn_hours,"
            sqlstring &= "       INS_SLNO, "
            sqlstring &= "       SC_CODE, "
            sqlstring &= "       SRN_OPERSCHEME, "
            sqlstring &= "       SRN_OPERCOPAYPER, "
            sqlstring &= "       NVL(SRN_OPERCOPAYAMT,0) SRN_OPERCOPAYAMT, "
            sqlstring &= "       SRN_THERSCHEME, "
            sqlstring &= "       SRN_THERCOPAYPER, "
            sqlstring &= "       NVL(SRN_THERCOPAYAMT,0) SRN_THERCOPAYAMT, "
            sqlstring &= "       SRN_CHIEFSCHEME, "
            sqlstring &= "       SRN_CHIEFCOPAYPER, "
            sqlstring &= "       Nvl(SRN_CHIEFCOPAYAMT,0) SRN_CHIEFCOPAYAMT, "
            sqlstring &= "       SRN_1STASCHEME, "
            sqlstring &= "       SRN_1STACOPAYPER, "
            sqlstring &= "       Nvl(SRN_1STACOPAYAMT,0) SRN_1STACOPAYAMT, "
            sqlstring &= "       SRN_2NDASCHEME, "
            sqlstring &= "       SRN_2NDACOPAYPER, "
            sqlstring &= "       Nvl(SRN_2NDACOPAYAMT,0) SRN_2NDACOPAYAMT, "
            sqlstring &= "       SRN_3RDASCHEME, "
            sqlstring &= "       SRN_3RDACOPAYPER, "
            sqlstring &= "       Nvl(SRN_3RDAOPAYAMT,0) SRN_3RDAOPAYAMT, "
            sqlstring &= "       SRN_GUESTSCHEME, "
            sqlstring &= "       SRN_GUESTCOPAYPER, "
            sqlstring &= "       Nvl(SRN_GUESTOPAYAMT,0) SRN_GUESTOPAYAMT, "
            sqlstring &= "       SRN_ANT1SCHEME, "
            sqlstring &= "       SRN_ANT1COPAYPER, "
            sqlstring &= "       Nvl(SRN_ANT1OPAYAMT,0) SRN_ANT1OPAYAMT, "
            sqlstring &= "       SRN_ANT2SCHEME, "
            sqlstring &= "       SRN_ANT2COPAYPER, "
            sqlstring &= "       Nvl(SRN_ANT2OPAYAMT,0) SRN_ANT2OPAYAMT, "
            sqlstring &= "       SRC_TRANSFER, "
            sqlstring &= "       SRN_OPERDISPER, "
            sqlstring &= "       SRN_THEARDISPER, "
            sqlstring &= "       SRN_ANTDISPER, "
            ' AMT adds nine fee columns, each through NVL so that a null fee counts as 0. With
            ' chief 5000, theater 2000 and the rest null, AMT is 7000 rather than null.
            sqlstring &= "       (  NVL (srn_chief, 0) "
            sqlstring &= "        + NVL (SRN_GUEST, 0) "
            sqlstring &= "        + NVL (srn_1stasst, 0) "
            sqlstring &= "        + NVL (srn_2ndasst, 0) "
            sqlstring &= "        + NVL (srn_3rdasst, 0) "
            sqlstring &= "        + NVL (SRN_ANTEST, 0) "
            sqlstring &= "        + NVL (SRN_ANTEST2, 0) "
            sqlstring &= "        + NVL (srn_operation, 0) "
            sqlstring &= "        + NVL (srn_theater, 0)) "
            sqlstring &= "          AMT, "
            ' DIS adds the operation, theater and anaesthesia discount columns, nulls counted as
            ' 0. For example, 300 + null + 200 gives 500.
            sqlstring &= "       (NVL (srn_operdis, 0) + NVL (srn_theardis, 0) + NVL (srn_antdis, 0)) "
            sqlstring &= "          DIS, "
            sqlstring &= "       SRC_PKCODE, "
            sqlstring &= "       NVL (SRC_PACKAGE, 'N') SRC_PACKAGE, "
            sqlstring &= "       PTC_MHCODE, "
            sqlstring &= "       SRN_HOSRATEANTEST, "
            sqlstring &= "       SRN_HOSRATETHEATER, "
            sqlstring &= "       SRN_HOSRATEOPERATION, "
            sqlstring &= "       Nvl(SRN_OPERTOTTAXCH,0) Opertaxch,"
            sqlstring &= "       Nvl(SRN_OPERTOTTAXCR,0) Opertaxcr,"
            sqlstring &= "       Nvl(SRN_THEATTOTTAXCH,0) Theattaxch,"
            sqlstring &= "       Nvl(SRN_THEATTOTTAXCR,0) Theattaxcr,"
            sqlstring &= "       Nvl(SRN_OPERTAXSPLIT1CH,0) OperSplit1ch,"
            sqlstring &= "       Nvl(SRN_OPERTAXSPLIT2CH,0) OperSplit2ch,"
            sqlstring &= "       Nvl(SRN_OPERTAXSPLIT1CR,0) OperSplit1cr,"
            sqlstring &= "       Nvl(SRN_OPERTAXSPLIT2CR,0) OperSplit2cr,"
            sqlstring &= "       Nvl(SRN_THEATTAXSPLIT1CH,0) TheatSplit1ch,"
            sqlstring &= "       Nvl(SRN_THEATTAXSPLIT2CH,0) TheatSplit2ch,"
            sqlstring &= "       Nvl(SRN_THEATTAXSPLIT1CR,0) TheatSplit1cr,"
            sqlstring &= "       Nvl(SRN_THEATTAXSPLIT2CR,0) TheatSplit2cr,Pk_Code"
            sqlstring &= "  FROM PATSURGERY "
            ' Only one "?" precedes the dmc_slno branch, so the IP number parameter must be added
            ' first.
            sqlstring &= " WHERE     (patsurgery.IP_NO = ?) "
            selcmd.Parameters.AddWithValue("@ipno", If(ipno, ""))
            sqlstring &= "       AND (patsurgery.SRC_CANCEL IS NULL) "

            ' With dmcSlno given, rows linked to it and rows with a null dmc_slno both match,
            ' because NVL substitutes the bound value for null. Otherwise only rows with a null or
            ' single-space dmc_slno are returned.
            If dmcSlno <> "" Then
                sqlstring &= "AND NVL (PATSURGERY.dmc_slno, ?) = ? "
                selcmd.Parameters.AddWithValue("@dmcSlno1", dmcSlno)
                selcmd.Parameters.AddWithValue("@dmcSlno2", dmcSlno)
            Else
                sqlstring &= "AND NVL (PATSURGERY.dmc_slno, ' ') = ' ' "
            End If
            selcmd.CommandText = sqlstring

            Using sdr As OleDbDataReader = selcmd.ExecuteReader()
                datatable.Load(sdr)
            End Using

            cn.Close()
            Return datatable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

#Region " GET_advance DATA "
    ''' <summary>
    ''' Returns the uncancelled advance receipts of an admission, with amounts net of refunds and
    ''' the date as formatted text. Rows are selected by dmc_slno with a different null rule from
    ''' the surgery readers.
    ''' </summary>
    Public Function GET_ipadvanceDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
        Dim AppSettings As New AppSettings()
        Dim datatable As DataTable
        Dim selcmd As OleDbCommand
        Dim cn As New OleDbConnection()
        selcmd = New OleDbCommand()
        datatable = New DataTable()
        Dim sqlstring As String = ""
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            selcmd.Connection = cn
            sqlstring = " SELECT IPADVANCE.AR_SLNO, "
            ' The date comes back as a string in Oracle format, day/month/year and 12-hour time
            ' with minutes ("mi"), not as a DateTime. Consumers that sort or compare it get text
            ' ordering.
            sqlstring &= "       TO_CHAR (IPADVANCE.ARD_DATE, 'dd/MM/yyyy hh:mi:ss AM') ARD_DATE, "
            sqlstring &= "       IPADVANCE.IP_NO, "
            sqlstring &= "       IPADVANCE.ARC_DESCRIPTION, "
            ' ARN_AMOUNT is returned net of refund: amount 10000 with refund 2500 gives 7500, and
            ' a null refund counts as 0. The raw ARN_REFUND is still returned separately.
            sqlstring &= "       (Nvl(IPADVANCE.ARN_AMOUNT,0) - Nvl(IPADVANCE.ARN_REFUND,0)) ARN_AMOUNT, "
            sqlstring &= "       IPADVANCE.ARN_REFUND, "
            sqlstring &= "       IPADVANCE.ARC_TYPE, "
            sqlstring &= "       IPADVANCE.ARC_CHEQUNO, "
            sqlstring &= "       IPADVANCE.ARC_CHEQDATE, "
            sqlstring &= "       IPADVANCE.ARC_BANK, "
            sqlstring &= "       IPADVANCE.ARC_CANCEL, "
            sqlstring &= "       IPADVANCE.US_CODE, "
            sqlstring &= "       ipadvance.dmc_slno, "
            ' Constant column set to 'Y' on every row returned by this query.
            sqlstring &= "       'Y' ind, "
            sqlstring &= "       ipadvance.ar_no, "
            sqlstring &= "       ipadvance.arc_ref "
            sqlstring &= "  FROM IPADVANCE "
            sqlstring &= " WHERE     (IPADVANCE.IP_NO = ?) "
            selcmd.Parameters.AddWithValue("@ipno", If(ipno, ""))
            ' Only receipts with a null ARC_CANCEL are returned.
            sqlstring &= "       AND (IPADVANCE.ARC_CANCEL IS NULL) "

            ' A null dmc_slno becomes 'N' here, so with a dmcSlno given, unlinked receipts match
            ' only when the caller passes "N". With "D5", a null row compares 'N' to "D5" and is
            ' dropped, unlike in the surgery readers.
            If dmcSlno <> "" Then
                sqlstring &= "       AND NVL (ipadvance.dmc_slno,'N') = ? "
                selcmd.Parameters.AddWithValue("@dmcSlno", dmcSlno)
            Else
                ' With no dmcSlno, receipts whose dmc_slno is null or the text '0' are returned.
                sqlstring &= "       AND NVL (ipadvance.dmc_slno, '0') = '0' "
            End If

            selcmd.CommandText = sqlstring


            Using sdr As OleDbDataReader = selcmd.ExecuteReader()
                datatable.Load(sdr)
            End Using

            cn.Close()
            Return datatable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

End Class
