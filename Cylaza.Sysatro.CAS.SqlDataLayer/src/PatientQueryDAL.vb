''' <summary>
''' Read-only Oracle queries behind a patient history view, covering outpatient visits, admissions,
''' counter, pharmacy and lab bills, deposits, bed stays, discharge bills and settlements. Each
''' public function opens its own OleDb connection from AppSettings, builds one SQL string, loads
''' the reader into a new DataTable and disposes the command and connection in Finally. Patient and
''' admission numbers have single quotes doubled before they are spliced in as literals, and comma
''' lists of codes go through QuoteList. Any exception is logged with SaveTextToFile and returns
''' Nothing, while a query with no matching rows returns an empty table, so callers must handle
''' both. Several methods also read the hospital code from the web session, so they need a live
''' HttpContext.
''' </summary>
Public Class PatientQueryDAL
    ''' <summary>
    ''' Lists one patient's non-cancelled visits at one hospital, oldest first. It picks one of two
    ''' query shapes from the registration mode in VW_OPPARAM. Omitted dates arrive as Date's
    ''' default value (Nothing), and each date filter is added only when its argument differs from
    ''' that default, so callers may pass no bound, one bound or both.
    ''' </summary>
    Public Function GetVisitDetails(ByVal pt_no As String, Optional ByVal p_fromdate As Date = Nothing, Optional ByVal p_todate As Date = Nothing, Optional ByVal p_mhcode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        ' Default mode, kept when VW_OPPARAM has no row for the session's hospital or holds null.
        ' Only "U" selects the insurance-aware query; every other value, this default included,
        ' takes the plain one.
        Dim strNewregtype As String = "C"
        Dim dtparam As DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            dtparam = New DataTable()

            ' The mode is looked up for the session's HoCode, not for p_mhcode, so the query shape
            ' follows the logged-in hospital even when the visits are filtered for a different
            ' one.
            sSQLQuery = "  Select Nvl(opc_newregtype,'C') opc_newregtype  From VW_OPPARAM where MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = sSQLQuery
            ' The setting is loaded into a table rather than read as a scalar, so a missing row
            ' shows up as a row count of 0 and leaves the default mode in place.
            Using drparam As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtparam.Load(drparam)
            End Using
            ' Only the first row is read. NVL in the query already turns a null setting into 'C',
            ' and the IsDBNull check covers the same case in code.
            If dtparam.Rows.Count > 0 Then
                If Not IsDBNull(dtparam.Rows(0)("opc_newregtype")) Then
                    strNewregtype = dtparam.Rows(0)("opc_newregtype").ToString()
                End If
            End If

            ' The U shape joins VISITMAST, PATINSURANCE and INSURANCEMASTER to add the insurer
            ' description and a readable visit status. Both shapes return the mode letter as the
            ' NewRegType column, so each row shows which shape produced it.
            If (strNewregtype = "U") Then

                sSQLQuery = "SELECT VISITDETL.VS_NO,  case "

                ' VSC_FEE reads 'Yes' only for the flag 'Y'; null and any other flag read 'No'.
                ' VISITFEES keeps the raw flag, with null shown as 'N'.
                sSQLQuery += "   when  VISITDETL.VSC_FEES ='Y'  then 'Yes' "
                sSQLQuery += "         ELSE 'No' "
                sSQLQuery += "   end as VSC_FEE ,    "
                sSQLQuery += "   to_char(VISITDETL.VSD_DATE,'dd/mm/yyyy') VSD_DATE, "
                ' Doctor name with the salutation alias in front when there is one: alias 'Dr' and
                ' name 'A B' give 'Dr A B'. A null alias goes through NVL to 'N', and DECODE then
                ' returns the bare name 'A B'.
                sSQLQuery += "  DECODE(NVL(salutation.sac_alias,'N'),'N', DOCTOR.DOC_NAME, salutation.sac_alias "
                sSQLQuery += "  ||' ' "
                sSQLQuery += "  ||DOCTOR.DOC_NAME) docname, "
                sSQLQuery += "  CSESSION.CSC_ALIAS, "
                sSQLQuery += "  VISITDETL.VSN_TOKEN, "
                sSQLQuery += "  VISITDETL.VSC_FEES,NVL(VISITDETL.VSC_FEES,'N') VISITFEES,VISITDETL.VSN_TOKEN VISITTOKEN, "
                sSQLQuery += "  VISITDETL.vsD_refund , "
                sSQLQuery += "  VISITDETL.US_CODE, "
                sSQLQuery += "  doctor.doc_name , "
                sSQLQuery += "  insurancemaster.inc_desc, "



                ' Status codes map to labels, with null treated as 'Z' ('Check in'). 'A' and 'B'
                ' both map to 'Pre Consult ', which has a trailing space. Any code outside the
                ' list gives null because DECODE has no default here. The mode letter is
                ' concatenated in as a literal column.
                sSQLQuery += "    DECODE(NVL(visitdetl.VSC_STATUS,'Z'),'Z','Check in','P','Arrived','A','Pre Consult ','B','Pre Consult ','S','Being Seen ','C','Consulted','O','Billed','R','Reopened','Q','Visit Closed') VSC_STATUS,USERS.USC_NAME,'" + strNewregtype + "' NewRegType, "
                sSQLQuery += "  CSESSION.CSC_DESC "
                sSQLQuery += "FROM CSESSION, "
                sSQLQuery += "  VISITDETL, "
                sSQLQuery += "  salutation, "
                sSQLQuery += "  DOCTOR, "
                sSQLQuery += "  patinsurance, "
                sSQLQuery += "  visitmast, "
                sSQLQuery += "  insurancemaster,USERS "
                ' Salutation, patient insurance and insurer are outer joins, so a visit still
                ' appears when it has no alias or no insurance. CSESSION, DOCTOR, USERS and
                ' VISITMAST are inner joins, so a visit missing any of those rows is dropped.
                sSQLQuery += "  WHERE doctor.SA_CODE        = salutation.SA_CODE(+) "
                sSQLQuery += "  AND visitmast.vsc_slno      = visitdetl.vsc_slno "
                sSQLQuery += "  AND ( VISITDETL.CS_CODE     = CSESSION.CS_CODE ) "
                sSQLQuery += "  AND ( VISITDETL.DO_CODE     = DOCTOR.DO_CODE) "
                ' Only visits with no cancel flag are listed; any non-null VSC_CANCEL hides the
                ' visit.
                sSQLQuery += "  AND ( VISITDETL.VSC_CANCEL IS NULL ) "

                sSQLQuery += "   AND      VISITDETL.US_CODE = USERS.US_CODE  "

                sSQLQuery += "  AND (visitmast.ins_slno     = patinsurance.ins_slno(+)) "
                sSQLQuery += "  AND (patinsurance.in_code   = insurancemaster.in_code(+)) "

                ' Single quotes in the patient number are doubled, so a value such as O'1 stays
                ' inside the string literal as O''1.
                sSQLQuery += "  AND ( VISITDETL.PT_NO     =  '" & pt_no.Replace("'", "''") & "' ) "
                ' The from bound is sent as a date only, so it starts at midnight of that day and
                ' includes every visit on it.
                If p_fromdate <> Nothing Then
                    sSQLQuery += "  AND  VISITDETL.VSD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
                End If
                ' Unlike the from bound, the to bound keeps the caller's time of day. A value at
                ' 17:30 keeps visits stamped up to 17:30 on that day.
                If p_todate <> Nothing Then
                    sSQLQuery += "  AND VISITDETL.VSD_DATE <= TO_DATE('" & p_todate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
                End If
                ' The hospital filter is always appended. In the U shape every earlier clause
                ' begins with AND, so the WHERE clause is complete at this point.
                sSQLQuery += "  AND       VISITDETL.mh_code = '" & p_mhcode & "' "
                sSQLQuery += "  ORDER BY VISITDETL.VSD_DATE ASC"
            Else

                ' In the plain shape there are no insurance or status columns. Its VSC_FEES column
                ' holds the token and the Yes/No text joined by a space, so token 7 with the fee
                ' paid gives '7 Yes'. The U shape returns the raw fee flag under that same name.
                sSQLQuery = "  SELECT     VISITDETL.VS_NO,  case "


                sSQLQuery += "   when  VISITDETL.VSC_FEES ='Y'  then 'Yes' "
                sSQLQuery += "         ELSE 'No' "
                sSQLQuery += "   end as VSC_FEE ,    "
                sSQLQuery += "         to_char(VISITDETL.VSD_DATE,'dd/mm/yyyy') VSD_DATE,    "
                sSQLQuery += "         decode(nvl(salutation.sac_alias,'N'),'N', DOCTOR.DOC_NAME, salutation.sac_alias||' '||DOCTOR.DOC_NAME) docname, "

                sSQLQuery += "         CSESSION.CSC_ALIAS,    "
                sSQLQuery += "         VISITDETL.VSN_TOKEN,      VISITDETL.VSN_TOKEN  || ' ' ||  case "

                sSQLQuery += "   when  VISITDETL.VSC_FEES ='Y'  then 'Yes' "
                sSQLQuery += "         ELSE 'No' "
                sSQLQuery += "   end as VSC_FEES ,NVL(VISITDETL.VSC_FEES,'N') VISITFEES,VISITDETL.VSN_TOKEN VISITTOKEN,  VISITDETL.vsD_refund ,VISITDETL.US_CODE,doctor.doc_name,USERS.USC_NAME,'" + strNewregtype + "' NewRegType,   "
                sSQLQuery += "  CSESSION.CSC_DESC "
                sSQLQuery += "    FROM CSESSION,    "
                sSQLQuery += "         VISITDETL,salutation, USERS,"
                sSQLQuery += "            DOCTOR     "
                ' In this shape every clause ends with AND, the optional date clauses included.
                ' That works only because the hospital filter is always appended after them and
                ' closes the chain.
                sSQLQuery += "   WHERE doctor.SA_CODE = salutation.SA_CODE(+) and  "
                sSQLQuery += "           VISITDETL.CS_CODE = CSESSION.CS_CODE  and   "
                sSQLQuery += "             VISITDETL.DO_CODE = DOCTOR.DO_CODE AND "
                sSQLQuery += "         VISITDETL.US_CODE = USERS.US_CODE   AND "
                sSQLQuery += "         VISITDETL.PT_NO = '" & pt_no.Replace("'", "''") & "'  AND "
                If p_fromdate <> Nothing Then
                    sSQLQuery += "         VISITDETL.VSD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND   "
                End If
                If p_todate <> Nothing Then
                    sSQLQuery += "         VISITDETL.VSD_DATE <= TO_DATE('" & p_todate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') AND "
                End If
                sSQLQuery += "         VISITDETL.mh_code = '" & p_mhcode & "' "
                sSQLQuery += "    order by VISITDETL.VSD_DATE asc "

            End If


            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            ' An empty table means the patient had no matching visits; Nothing is returned only
            ' when the lookup or the query fails.
            Return dtTemp
        Catch ex As Exception
            ' The log entry holds the declaring type, the method name, the exception message and
            ' the current request's RawUrl. The caller then receives Nothing instead of an
            ' exception.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the return path and the error path, so the command and
            ' connection are released however the method exits.
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's admissions at one hospital within a date window. It combines admissions
    ''' not yet tied to a discharge bill with admissions that have a live discharge bill, and orders
    ''' them by admission time. Both bounds cover whole days: from midnight of p_fromdate to
    ''' 23:59:59 of p_todate.
    ''' </summary>
    Public Function GetPatientAdmissionDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' DISTINCT over the wrapped union drops rows that come out fully identical. For
            ' example, one admission joined to two live discharge bills with the same type and
            ' customer would otherwise appear twice.
            sSQLQuery = " select distinct p.* from (  SELECT       (IPADMISS.PT_NO) pt_no,              "
            sSQLQuery += "       DOCTOR.DOC_NAME,    "
            sSQLQuery += "       SALUTATION.SAC_ALIAS || ' ' ||IPADMISS.PTC_PTNAME PTC_PTNAME, "
            ' IPD_DATE is display text in 12-hour form with AM/PM, which does not sort by time.
            ' Ipd_Date1 keeps the raw date so the outer ORDER BY can sort the rows
            ' chronologically.
            sSQLQuery += "       to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy hh:mi:ss AM') IPD_DATE,IPADMISS.IPD_DATE Ipd_Date1,      "
            ' In this branch the billing type comes from the admission itself. C, R, M and U have
            ' labels; any other value, null included, reads 'OP Credit'.
            sSQLQuery += "       case    when IPADMISS.PTC_TYPE  ='C'  then 'Cash'  when IPADMISS.PTC_TYPE  ='R'  then 'Credit'     "
            sSQLQuery += "       when IPADMISS.PTC_TYPE  ='M'  then 'Complementary'      "
            sSQLQuery += "        when IPADMISS.PTC_TYPE  ='U'  then 'UnSettled'   "
            sSQLQuery += "       else 'OP Credit'    end as DMC_CACR ,CUSTOMER.CUC_NAME,    "
            sSQLQuery += "         to_char(IPADMISS.IPD_DISC,'dd/mm/yyyy') IPD_DISC,       "
            sSQLQuery += "         BED.BDC_NO, "
            sSQLQuery += "         ADMNREASON.RSC_DESC,ipadmiss.ip_no ,ipadmiss.do_code"
            sSQLQuery += "    FROM IPADMISS,      "
            sSQLQuery += "          DOCTOR, "
            sSQLQuery += "          SALUTATION, "
            sSQLQuery += "          BED, "
            sSQLQuery += "            ADMNREASON,Customer  "
            ' SALUTATION, BED, ADMNREASON and DOCTOR are inner joins, so an admission missing any
            ' of them is not listed. Only Customer is outer-joined and may come back empty.
            sSQLQuery += "   WHERE ( SALUTATION.SA_CODE = IPADMISS.SA_CODE ) and      "
            sSQLQuery += "            ( BED.BD_CODE = IPADMISS.BD_CODE) and  "
            sSQLQuery += "         ( ADMNREASON.RS_CODE = IPADMISS.RS_CODE) and   "
            sSQLQuery += "           ( DOCTOR.DO_CODE = IPADMISS.DO_CODE )    "
            sSQLQuery += "          and Customer.Cu_Code(+) = ipadmiss.Cu_Code  "
            ' The first branch keeps admissions with no DMC_SLNO, after NVL to 'N'. Admissions
            ' that carry a discharge bill reference are picked up by the second branch.
            sSQLQuery += "          AND ipadmiss.pt_no =  '" & pt_no.Replace("'", "''") & "' And Nvl(IPADMISS.DMC_SLNO,'N') = 'N' AND "
            sSQLQuery += "          ipadmiss.ipD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')AND   "
            ' The to bound is p_todate's calendar date at 23:59:59. The caller's time of day is
            ' ignored and the whole last day is included.
            sSQLQuery += "          ipadmiss.ipD_DATE <=TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND "
            sSQLQuery += "          ipadmiss.ipc_mhcode = '" & p_mhcode & "' "
            ' UNION ALL keeps every row from both branches; duplicates are removed only by the
            ' outer DISTINCT.
            sSQLQuery += "  union ALL "
            sSQLQuery += " SELECT       (IPADMISS.PT_NO) pt_no,              "
            sSQLQuery += "       DOCTOR.DOC_NAME,    "
            sSQLQuery += "       SALUTATION.SAC_ALIAS || ' ' ||IPADMISS.PTC_PTNAME PTC_PTNAME, "
            sSQLQuery += "       to_char(IPADMISS.IPD_DATE,'dd/mm/yyyy hh:mi:ss AM') IPD_DATE,IPADMISS.IPD_DATE Ipd_Date1,    "
            ' The second branch uses the discharge bill's type and falls back to the admission's
            ' when the bill has none. 'UnSettled' is shown only when the bill itself says U.
            sSQLQuery += "       case    when Nvl(DISBILLMAST.DMC_CACR,IPADMISS.PTC_TYPE)  ='C'  then 'Cash'  when Nvl(DISBILLMAST.DMC_CACR,IPADMISS.PTC_TYPE)  ='R'  then 'Credit'      "
            sSQLQuery += "       when Nvl(DISBILLMAST.DMC_CACR,IPADMISS.PTC_TYPE)  ='M'  then 'Complementary'      "
            sSQLQuery += "       when DISBILLMAST.DMC_CACR  ='U'  then 'UnSettled'  "
            sSQLQuery += "       else 'OP Credit'    end as DMC_CACR ,  "
            ' The customer name falls back in three steps: first the bill's own customer, then the
            ' alphabetically greatest name among non-cancelled credit payee allocations of the
            ' bill, then the alphabetically greatest customer name on admissions with this bill's
            ' IP_NO.
            sSQLQuery += "       Nvl(Customer.Cuc_Name, NVL( ( Select Max(Cuc_Name) From Customer,Disbillpayeealloc  "
            sSQLQuery += "       Where Customer.Cu_Code = Disbillpayeealloc.Cu_Code "
            sSQLQuery += "       And Disbillpayeealloc.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillpayeealloc.Dmc_Cacr = 'R'  "
            sSQLQuery += "       And Nvl(Dpc_Cancel,'N') = 'N'),  "
            sSQLQuery += "       ( Select Max(Cuc_Name) From Customer,ipadmiss Where Customer.Cu_Code = ipadmiss.Cu_Code "
            sSQLQuery += "       And IPADMISS.IP_NO = Disbillmast.IP_NO  AND Nvl(DISBILLMAST.DMC_CANCEL,'N') = 'N' ) )  ) Cuc_Name,  "
            sSQLQuery += "         to_char(IPADMISS.IPD_DISC,'dd/mm/yyyy') IPD_DISC,    "
            sSQLQuery += "         BED.BDC_NO, "
            sSQLQuery += "         ADMNREASON.RSC_DESC,ipadmiss.ip_no ,ipadmiss.do_code"
            sSQLQuery += "    FROM IPADMISS,DISBILLMAST,      "
            sSQLQuery += "          DOCTOR, "
            sSQLQuery += "          SALUTATION, "
            sSQLQuery += "          BED, "
            sSQLQuery += "            ADMNREASON,Customer  "
            sSQLQuery += "   WHERE ( SALUTATION.SA_CODE = IPADMISS.SA_CODE ) and "
            sSQLQuery += "          ( BED.BD_CODE = IPADMISS.BD_CODE) and "
            sSQLQuery += "          ( ADMNREASON.RS_CODE = IPADMISS.RS_CODE) and "
            ' Only admissions joined to at least one non-cancelled discharge bill reach this
            ' branch. The bill's customer is outer-joined, so a bill without one still appears.
            sSQLQuery += "          ( DOCTOR.DO_CODE = IPADMISS.DO_CODE ) and DISBILLMAST.IP_NO =IPADMISS.IP_NO  and "
            sSQLQuery += "          Disbillmast.Cu_Code = Customer.Cu_Code(+) And "
            sSQLQuery += "          ipadmiss.pt_no =  '" & pt_no.Replace("'", "''") & "' And Nvl(DISBILLMAST.DMC_CANCEL,'N') = 'N'  AND "
            sSQLQuery += "          ipadmiss.ipD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')AND   "
            sSQLQuery += "          ipadmiss.ipD_DATE <=TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND "
            sSQLQuery += "          ipadmiss.ipc_mhcode = '" & p_mhcode & "' "
            ' Sorting on the raw Ipd_Date1 column gives chronological order across both branches.
            sSQLQuery += "   ) p order by ipd_date1 "

            cmd.CommandText = sSQLQuery
            ' The full SQL text is written to the log on every call, before the query runs, so the
            ' log shows the exact statement even when it then fails.
            objAppSettings.SaveTextToFile(sSQLQuery, Nothing, "", "")
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every product category ordered by description, with its code and alias; there is no
    ''' filter.
    ''' </summary>
    Public Function GetCategory() As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = "  SELECT PROCATEGORY.PCC_DESC, PROCATEGORY.PC_CODE, PROCATEGORY.PCC_ALIAS  FROM PROCATEGORY ORDER BY PROCATEGORY.PCC_DESC ASC "

            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the line items of a patient's counter bills at one hospital within a date window,
    ''' limited to the chosen bill types and product categories. cacr and pccode are comma lists
    ''' that QuoteList turns into SQL literal lists, so "C,R" matches both types.
    ''' </summary>
    Public Function GetPatientCounterBillDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal cacr As String, ByVal pccode As String, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable

        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = " SELECT PROCATEGORY.PC_CODE,  PROCATEGORY.PCC_DESC  TYP, "
            sSQLQuery += "        PRODESCRIPTION.PDC_DESC, "
            ' A scalar subquery reads the scheme description for each line's product under the
            ' bill's scheme. A bill with no scheme, or a product with no entry for it, gives null
            ' here.
            sSQLQuery += "Nvl((Select Schemedetl.Scheme_Desc From Schemedetl Where Sc_Code = Billmast.Sc_Code "
            sSQLQuery += "And Pd_Code = Prodescription.Pd_Code),'') Scheme_Desc, "
            sSQLQuery += "        BILLMAST.BM_NO, "
            sSQLQuery += "        OUTLET.OUC_ALIAS,OUTLET.OUC_DESC, "
            sSQLQuery += "        to_char(BILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE, "
            ' Gross is rebuilt as net plus discount: a net of 90 and a discount of 10 give a gross
            ' of 100.
            sSQLQuery += "        BILLDETL.BMN_NETAMT + BILLDETL.BMN_DISAMT gross, "
            sSQLQuery += "        BILLDETL.BMN_DISAMT dis, "
            sSQLQuery += "        BILLDETL.BMN_NETAMT net, "
            sSQLQuery += "        BILLDETL.PDN_QTY qty,  case "

            sSQLQuery += "   when billmast.bmc_cacr ='C'  then 'Cash' "
            sSQLQuery += "   when billmast.bmc_cacr ='R'  then 'Credit' "
            sSQLQuery += "   when billmast.bmc_cacr ='I'  then 'Inpatient' "
            sSQLQuery += "   when billmast.bmc_cacr ='M'  then 'Complimentary'              "
            sSQLQuery += "   else 'OP Credit' "
            ' The refund total sums non-cancelled refund lines that match this bill line on
            ' serial, count and product code. A line with no refunds gets 0.
            sSQLQuery += "   end as bmc_cacr ,BILLMAST.US_CODE,billmast.bmc_cacr bmc_cacrcode,USERS.USC_NAME,Nvl((Select Sum(Nvl(Rfn_Netamt,0)) Refund From "
            sSQLQuery += "   Refundbilldetl Where Bmc_Slno = Billdetl.Bmc_Slno  ANd Bmc_Cnt = Billdetl.Bmc_Cnt And Pd_Code = Billdetl.Pd_Code And Nvl(Rfc_Cancel,'N') = 'N' ),0) Refund,BILLMAST.BMD_DATE "
            sSQLQuery += "FROM BILLDETL, "
            sSQLQuery += "       PRODESCRIPTION, "
            sSQLQuery += "       PROGROUP, "
            sSQLQuery += "       PROCATEGORY, "
            sSQLQuery += "       BILLMAST, "
            sSQLQuery += "       OUTLET,users "
            ' Category, group, product, bill, outlet and user are all inner joins, so a line whose
            ' product chain, outlet or user is missing does not appear.
            sSQLQuery += "WHERE PROCATEGORY.PC_CODE = PROGROUP.PC_CODE AND "
            sSQLQuery += "       PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE AND "
            sSQLQuery += "       PRODESCRIPTION.PD_CODE = BILLDETL.PD_CODE  and   "
            sSQLQuery += "       USERS.US_CODE =BILLMAST.US_CODE    "

            ' The window runs from midnight of p_fromdate to 23:59:59 of p_todate, so both end
            ' days are included in full.
            sSQLQuery += "       and BILLMAST.BMD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND   "
            sSQLQuery += "       BILLMAST.BMD_DATE <= TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND "
            sSQLQuery += "       billmast.bmc_slno=billdetl.bmc_slno and "
            sSQLQuery += "       BILLMAST.PT_NO = '" & pt_no.Replace("'", "''") & "' AND "
            ' Both the line and its bill must be uncancelled; a null cancel flag counts as not
            ' cancelled.
            sSQLQuery += "       Nvl(Billdetl.Bmc_Cancel,'N') = 'N' and "
            sSQLQuery += "       Nvl(Billmast.Bmc_Cancel,'N') = 'N' and "
            sSQLQuery += "       billmast.bmc_slno=billdetl.bmc_slno AND "
            sSQLQuery += "       OUTLET.OU_CODE = BILLMAST.OU_CODE  "
            ' Bill types and category codes are matched against the quoted lists from QuoteList.
            ' The hospital code is compared on the bill header.
            sSQLQuery += "      AND BILLMAST.BMC_CACR IN (" & QuoteList(cacr) & ") and  BILLMAST.mh_code = '" & p_mhcode & "' and "
            sSQLQuery += "       procategory.pc_code in (" & QuoteList(pccode) & ")  "
            ' The sort uses column positions: 1 is the category code, 18 is the raw BMD_DATE at
            ' the end of the select list (not the formatted text at 8), and 3 is the product
            ' description. Adding or moving select columns changes what these numbers refer to.
            sSQLQuery += "ORDER BY 1,18,3 "


            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's pharmacy sales and medicine returns at one hospital within a date
    ''' window, as one table with Type set to 'Billing' or 'Medicine Return'. Each branch groups
    ''' detail lines by document, batch, expiry, rate, MRP type and item. Repeated lines of the same
    ''' item, batch and rate in one document therefore come back as one row with summed quantities
    ''' and amounts.
    ''' </summary>
    Public Function GetPatientPharmacyBillDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal cacr As String, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' The return branch defines the column names of the union, so sale numbers and dates
            ' come back under MR_NO and MRD_DATE. Both branches must keep the same column count
            ' and order, because UNION ALL pairs columns by position.
            sSQLQuery = "  SELECT 'Medicine Return' Type, "
            sSQLQuery += "  mretMAST.PT_NO, "
            sSQLQuery += "  mretMAST.MR_NO, "
            sSQLQuery += "  to_char(mretMAST.MRD_DATE,'dd/mm/yyyy') MRD_DATE, "
            sSQLQuery += "  sum(mretDETL.mrn_QTY) qty,  "
            sSQLQuery += "  sum(mretDETL.mrn_loose) loose,   "
            sSQLQuery += "  Mretdetl.Itc_Batchno, "
            sSQLQuery += "  To_Char(Mretdetl.Itd_Expdate,'dd/MM/yyyy') Expdate, "
            sSQLQuery += "  mretDETL.ITC_MRPTYPE  ty,  "
            sSQLQuery += "  mretDETL.ITN_MRP rate,    "
            sSQLQuery += "  sum(Nvl(mretDETL.mrn_AMOUNT,0)) amt,    "
            sSQLQuery += "  Sum(Nvl(Mretdetl.Mrn_Disamt,0)) Discount,    "
            sSQLQuery += "  Sum(Nvl(Mretdetl.Mrn_Saletax,0)) Tax,"
            sSQLQuery += "  Sum(Nvl(Mretdetl.Mrn_Cess,0)) Cess, "
            sSQLQuery += "  MEDDESC.ITC_DESC,    "
            sSQLQuery += "  MEDGENCOMB.CMC_DESC, "
            sSQLQuery += "  MEDcategory.MCc_alias, case "
            sSQLQuery += "  when  MRETMAST.MRC_CACR ='C'  then 'Cash' "
            sSQLQuery += "  when  MRETMAST.MRC_CACR ='R'  then 'Credit' "
            sSQLQuery += "  when  MRETMAST.MRC_CACR ='M'  then 'Complimentary' "
            sSQLQuery += "  when  MRETMAST.MRC_CACR ='O'  then 'OP Credit'  "
            sSQLQuery += "  when  MRETMAST.MRC_CACR ='I'  then 'InPatient'  "
            sSQLQuery += "  when  MRETMAST.MRC_CACR ='Q'  then 'Cheque'  "
            ' cm_code is filled only for returns and IT_CODE only for sales; the other branch puts
            ' an empty literal in that position. ACTDATE keeps the raw date for sorting.
            sSQLQuery += "  end as BMC_CACR,MRETMAST.OU_CODE,MEDGENCOMB.cm_code,'' IT_CODE,USERS.USC_NAME,mretMAST.MRD_DATE ACTDATE,INITCAP(OUTLET.OUC_DESC) OUC_DESC "
            sSQLQuery += "  FROM MEDcategory,    "
            sSQLQuery += "         MEDDESC,    "
            sSQLQuery += "         mretDETL,    "
            sSQLQuery += "         mretMAST,MEDGENCOMB,USERS,OUTLET   "
            sSQLQuery += "   WHERE ( MEDGENCOMB.CM_CODE = MEDDESC.CM_CODE ) and   "
            sSQLQuery += "         ( MEDDESC.mc_CODE = MEDcategory.mc_CODE ) and   "
            sSQLQuery += "         ( mretDETL.IT_CODE = MEDDESC.IT_CODE ) and   "
            sSQLQuery += "         ( mretMAST.mrc_SLNO = mretDETL.mrC_SLNO ) and "
            ' Users and outlets are outer joins, so a return keeps its row without them. The item,
            ' generic and category joins are inner, so an item missing from those tables drops its
            ' lines.
            sSQLQuery += "           ( MRETMAST.US_CODE=USERS.US_CODE(+) ) AND "
            sSQLQuery += "           ( MRETMAST.OU_CODE=OUTLET.OU_CODE(+) ) AND "
            sSQLQuery += "         mretmast.pt_no='" & pt_no.Replace("'", "''") & "'  and "
            ' BETWEEN runs from midnight of p_fromdate to 23:59:59 of p_todate, with both ends
            ' included.
            sSQLQuery += "         mretMAST.mrd_DATE between  TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND  TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND "
            sSQLQuery += "         (nvl(mretMAST.mrc_cancel,'N')='N') and "
            ' Returns are filtered on the type of each detail line, while the label above comes
            ' from the return header. The sales branch filters on its header instead.
            sSQLQuery += "         mretDETL.mrc_cacr in (" & QuoteList(cacr) & ") and (mretmast.mh_code='" & p_mhcode & "') "
            ' Grouping keys cover every non-aggregated column of the select list. The to_char
            ' forms of the dates are allowed because their raw columns are grouped, and
            ' INITCAP(OUTLET.OUC_DESC) is grouped exactly as written.
            sSQLQuery += "group by  'Medicine Return' ,mretMAST.MR_NO,mretMAST.MRD_DATE,Mretdetl.Itc_Batchno,Mretdetl.Itd_Expdate,MRETMAST.MRC_CACR,MRETMAST.OU_CODE,mretMAST.PT_NO,mretDETL.ITN_MRP,mretDETL.ITC_MRPTYPE,    MEDDESC.ITC_DESC,  MEDGENCOMB.CMC_DESC, MEDcategory.MCc_alias,MEDGENCOMB.cm_code ,"
            sSQLQuery += "   USERS.USC_NAME,INITCAP(OUTLET.OUC_DESC) "
            sSQLQuery += " "
            sSQLQuery += " "
            sSQLQuery += "union all "
            sSQLQuery += " "
            sSQLQuery += " SELECT 'Billing' Type , "
            sSQLQuery += "         PBILLMAST.PT_NO,    "
            sSQLQuery += "         PBILLMAST.BM_NO,    "
            sSQLQuery += "         to_char(PBILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE,    "
            sSQLQuery += "         sum( PBILLDETL.BDN_QTY) qty,    "
            sSQLQuery += "         sum( PBILLDETL.BDN_loose) loose,  "
            sSQLQuery += "         Pbilldetl.Itc_Batchno, "
            sSQLQuery += "         To_Char(Pbilldetl.Itd_Expdate,'dd/MM/yyyy') Expdate, "
            sSQLQuery += "         PBILLDETL.itc_mrptype ty, "
            sSQLQuery += "         PBILLDETL.ITN_MRP rate,    "
            sSQLQuery += "         sum(Nvl(PBILLDETL.BDN_AMOUNT,0)) amt,    "
            sSQLQuery += "         sum(Nvl(PBILLDETL.BMN_DISAMT,0)) Discount,    "
            sSQLQuery += "         Sum(Nvl(Pbilldetl.Bmn_Saletax,0)) Tax,"
            sSQLQuery += "         Sum(Nvl(Pbilldetl.Bmn_Cess,0)) Cess, "
            sSQLQuery += "         MEDDESC.ITC_DESC, "
            sSQLQuery += "         MEDGENCOMB.CMC_DESC, "
            sSQLQuery += "         MEDCATEGORY.MCC_alias,case "
            sSQLQuery += "         when  PBILLMAST.BMC_CACR ='C'  then 'Cash' "
            sSQLQuery += "         when  PBILLMAST.BMC_CACR ='R'  then 'Credit' "
            sSQLQuery += "         when  PBILLMAST.BMC_CACR ='M'  then 'Complimentary' "
            sSQLQuery += "         when  PBILLMAST.BMC_CACR ='O'  then 'OP Credit'  "
            sSQLQuery += "         when  PBILLMAST.BMC_CACR ='I'  then 'InPatient'  "
            sSQLQuery += "         when  PBILLMAST.BMC_CACR ='Q'  then 'Cheque'  "
            sSQLQuery += "         end as BMC_CACR,PBILLMAST.OU_CODE,'' cm_code,MEDDESC.IT_CODE ,USERS.USC_NAME,PBILLMAST.BMD_DATE ACTDATE,INITCAP(OUTLET.OUC_DESC) OUC_DESC "
            sSQLQuery += "    FROM MEDCATEGORY,    "
            sSQLQuery += "         MEDDESC,    "
            sSQLQuery += "         PBILLDETL,    "
            sSQLQuery += "         PBILLMAST,MEDGENCOMB,USERS,OUTLET   "
            sSQLQuery += "   WHERE ( MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE ) and   "
            sSQLQuery += "         ( MEDGENCOMB.CM_CODE = MEDDESC.CM_CODE ) and   "
            sSQLQuery += "         ( PBILLDETL.IT_CODE = MEDDESC.IT_CODE ) and   "
            sSQLQuery += "         ( PBILLMAST.BMC_SLNO = PBILLDETL.BMC_SLNO ) and   "
            sSQLQuery += "           ( PBILLMAST.US_CODE=USERS.US_CODE(+) ) AND "
            sSQLQuery += "           ( PBILLMAST.OU_CODE=OUTLET.OU_CODE(+) ) AND "
            sSQLQuery += "         ( PBILLMAST.pt_no ='" & pt_no.Replace("'", "''") & "') and "
            sSQLQuery += "            PBILLMAST.BMD_DATE between TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND "
            ' A null cancel flag counts as not cancelled. The type and hospital filters use the
            ' sales header.
            sSQLQuery += "         (nvl(PBILLMAST.bmc_cancel,'N')='N')and "
            sSQLQuery += "         PBILLMAST.bmc_cacr in (" & QuoteList(cacr) & ")  and (pbillmast.mh_code='" & p_mhcode & "') "
            sSQLQuery += " "
            sSQLQuery += "group by 'Billing',PBILLMAST.BM_NO,PBILLMAST.PT_NO, PBILLMAST.BMD_DATE,Pbilldetl.Itc_Batchno,Pbilldetl.Itd_Expdate,PBILLMAST.BMC_CACR,PBILLMAST.OU_CODE,PBILLDETL.ITN_MRP,PBILLDETL.itc_mrptype,    MEDDESC.ITC_DESC,  MEDGENCOMB.CMC_DESC , MEDcategory.MCc_alias,MEDDESC.IT_CODE, "
            sSQLQuery += "   USERS.USC_NAME,INITCAP(OUTLET.OUC_DESC) "
            sSQLQuery += " "
            ' The sort uses column positions. Column 1 is Type, so 'Billing' rows come before
            ' 'Medicine Return' rows; 23 is the raw ACTDATE; 3 is the document number; and 6, 8
            ' and 9 are loose quantity, the formatted expiry text and the MRP type.
            sSQLQuery += "order by 1,23,3,6,8,9 "


            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's lab results at one hospital by sample collection date, limited to one
    ''' report type or to the fixed set used for "All". Only results marked both entered and checked
    ''' ('Y') are returned.
    ''' </summary>
    Public Function GetPatientLabDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal pdc_reptype As String, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' DISTINCT is needed because IMMUNOLOGYNORMVALUE is outer-joined while none of its
            ' columns is selected. A sub-test with three norm rows would otherwise appear three
            ' times.
            sSQLQuery = " SELECT  distinct billmast.pt_no,  "
            sSQLQuery += "              billmast.sa_code,  "
            sSQLQuery += "              billmast.PTC_NAME,  "
            sSQLQuery += "              billmast.ptc_sex,  "
            sSQLQuery += "              billmast.PTN_DAYAGE, billmast.PTN_MONTHAGE, billmast.PTN_YEARAGE,  "
            sSQLQuery += "              testresult.BMC_SLNO   ,            "
            sSQLQuery += "              testresult.BMC_CNT  ,               "
            sSQLQuery += "              testresult.PD_CODE, testresult.TSC_PDCODESUB,             "
            sSQLQuery += "              testresult.TSC_PDCODESUB  ,    "
            sSQLQuery += "              testresult.TSC_UNITS  ,             "
            ' A missing result shows as the text '0.00' in both result columns.
            sSQLQuery += "             nvl(testresult.TSC_RESULT,'0.00') TSC_RESULT ,             "
            sSQLQuery += "             nvl(testresult.TSN_RESULT,'0.00') TSN_RESULT ,             "
            sSQLQuery += "              testresult.TSC_NORMAL,              "
            ' The normal range is built as 'from-to': bounds of 3.5 and 5 give '3.5-5'. A null
            ' bound is treated as empty by ||, so a missing upper bound gives '3.5-'.
            sSQLQuery += "              testresult.TSN_FROM_NORM || '-' || testresult.TSN_TO_NORM Normalvalues,           "
            sSQLQuery += "              testresult.TSN_TO_NORM ,            "
            sSQLQuery += "              testresult.LT_CODE  ,               "
            sSQLQuery += "              testresult.TSC_ENTERED,             "
            sSQLQuery += "              testresult.TSC_CHECKED,             "
            sSQLQuery += "              testresult.TSC_PRINTED  ,           "
            sSQLQuery += "              testresult.TSC_PREPUSCODE ,         "
            sSQLQuery += "              testresult.TSC_CHEKUSCODE ,         "
            sSQLQuery += "              to_char(testresult.TSD_ENTDATE,'dd/mm/yyyy') TSD_ENTDATE ,            "
            sSQLQuery += "              testresult.TSC_COMP  ,      progroup.pg_code, progroup.pgc_desc  , prodescription.PDC_DESC ,prodescription.pdc_reptype   , TESTRESULT.TDC_RESULTFLAG,testresult.bdc_filmno,TESTRESULT.TSC_NORMTYPE, "
            sSQLQuery += "              testresult.XRD_TOTCNT, "
            sSQLQuery += "              to_char(testresult.bmd_coll,'dd/mm/yyyy')  AS bmd_coll "
            sSQLQuery += "     FROM "
            sSQLQuery += "         testresult,prodescription,progroup, billmast,IMMUNOLOGYNORMVALUE "
            sSQLQuery += "     WHERE testresult.pt_no        = '" & pt_no.Replace("'", "''") & "' and "

            ' "All" expands to seven report type codes. Any other value is matched exactly after
            ' its quotes are doubled, so an unknown code returns an empty table rather than every
            ' type.
            If pdc_reptype = "All" Then
                sSQLQuery += "            (prodescription.pdc_reptype = 'N' or prodescription.pdc_reptype = 'I' or prodescription.pdc_reptype = 'B' or prodescription.pdc_reptype = 'F' "
                sSQLQuery += "             or prodescription.pdc_reptype = 'U'  or prodescription.pdc_reptype = 'A' or prodescription.pdc_reptype = 'Y') and  "
            Else
                sSQLQuery += "  prodescription.pdc_reptype  = '" & pdc_reptype.Replace("'", "''") & "' and "
            End If

            ' Products are joined through TSC_PDCODESUB, not PD_CODE, so the description, group
            ' and report type belong to the sub-test.
            sSQLQuery += "            ( testresult.TSC_PDCODESUB = prodescription.pd_code) and  "
            sSQLQuery += "                progroup.pg_code=prodescription.pg_code and  "
            ' Name, sex and age columns come from the bill of the sample, so they show what was
            ' recorded on that bill.
            sSQLQuery += "                testresult.bmc_slno = billmast.bmc_slno and "
            sSQLQuery += "                IMMUNOLOGYNORMVALUE.pd_code(+)=testresult.TSC_PDCODESUB and testresult.tsc_mhcode='" & p_mhcode & "'   "
            ' The collection date window runs from midnight of p_fromdate to 23:59:59 of p_todate.
            sSQLQuery += "                and testresult.TSC_ENTERED = 'Y' and testresult.tsc_checked = 'Y' and testresult.bmd_coll between TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
            sSQLQuery += "order by bmd_coll "
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same filters and joins as GetPatientLabDetails but also returns
    ''' IMMUNOLOGYNORMVALUE.nrc_val and has no DISTINCT. A sub-test with several norm values
    ''' therefore yields one row per value, and a sub-test with none yields one row with nrc_val
    ''' null.
    ''' </summary>
    Public Function GetNormalPatientLabDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal pdc_reptype As String, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = " SELECT  billmast.pt_no,  "
            sSQLQuery += "              billmast.sa_code,  "
            sSQLQuery += "              billmast.PTC_NAME,  "
            sSQLQuery += "              billmast.ptc_sex,  "
            sSQLQuery += "              billmast.PTN_DAYAGE, billmast.PTN_MONTHAGE, billmast.PTN_YEARAGE,  "
            sSQLQuery += "              testresult.BMC_SLNO   ,            "
            sSQLQuery += "              testresult.BMC_CNT  ,               "
            sSQLQuery += "              testresult.PD_CODE, testresult.TSC_PDCODESUB,             "
            sSQLQuery += "              testresult.TSC_PDCODESUB  ,    "
            sSQLQuery += "              testresult.TSC_UNITS  ,             "
            sSQLQuery += "             nvl(testresult.TSC_RESULT,'0.00') TSC_RESULT ,             "
            sSQLQuery += "             nvl(testresult.TSN_RESULT,'0.00') TSN_RESULT ,             "
            sSQLQuery += "              testresult.TSC_NORMAL,              "
            sSQLQuery += "              testresult.TSN_FROM_NORM || '-' || testresult.TSN_TO_NORM Normalvalues,           "
            sSQLQuery += "              testresult.TSN_TO_NORM ,            "
            sSQLQuery += "              testresult.LT_CODE  ,               "
            sSQLQuery += "              testresult.TSC_ENTERED,             "
            sSQLQuery += "              testresult.TSC_CHECKED,             "
            sSQLQuery += "              testresult.TSC_PRINTED  ,           "
            sSQLQuery += "              testresult.TSC_PREPUSCODE ,         "
            sSQLQuery += "              testresult.TSC_CHEKUSCODE ,         "
            sSQLQuery += "              to_char(testresult.TSD_ENTDATE,'dd/mm/yyyy') TSD_ENTDATE ,            "
            sSQLQuery += "              testresult.TSC_COMP  ,      progroup.pg_code, progroup.pgc_desc  , prodescription.PDC_DESC ,prodescription.pdc_reptype   , TESTRESULT.TDC_RESULTFLAG,testresult.bdc_filmno, TESTRESULT.TSC_NORMTYPE, "
            sSQLQuery += "              testresult.XRD_TOTCNT, "
            sSQLQuery += "              to_char(testresult.bmd_coll,'dd/mm/yyyy')  AS bmd_coll, "
            sSQLQuery += "              IMMUNOLOGYNORMVALUE.nrc_val "
            sSQLQuery += "     FROM "
            sSQLQuery += "         testresult,prodescription,progroup, billmast,IMMUNOLOGYNORMVALUE "
            sSQLQuery += "     WHERE testresult.pt_no        = '" & pt_no.Replace("'", "''") & "' and "

            If pdc_reptype = "All" Then
                sSQLQuery += "            (prodescription.pdc_reptype = 'N' or prodescription.pdc_reptype = 'I' or prodescription.pdc_reptype = 'B' or prodescription.pdc_reptype = 'F' "
                sSQLQuery += "             or prodescription.pdc_reptype = 'U'  or prodescription.pdc_reptype = 'A' or prodescription.pdc_reptype = 'Y') and  "
            Else
                sSQLQuery += "  prodescription.pdc_reptype  = '" & pdc_reptype.Replace("'", "''") & "' and "
            End If

            sSQLQuery += "            ( testresult.TSC_PDCODESUB = prodescription.pd_code) and  "
            sSQLQuery += "                progroup.pg_code=prodescription.pg_code and  "
            sSQLQuery += "                testresult.bmc_slno = billmast.bmc_slno and "
            sSQLQuery += "                IMMUNOLOGYNORMVALUE.pd_code(+)=testresult.TSC_PDCODESUB and testresult.tsc_mhcode='" & p_mhcode & "'   "
            sSQLQuery += "                and testresult.TSC_ENTERED = 'Y' and testresult.tsc_checked = 'Y' and testresult.bmd_coll between TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
            ' Rows are sorted by the raw collection date, then by group display order and name,
            ' then by product display order and sub-test code. Within each collection date,
            ' results therefore come out grouped by section in their configured order.
            sSQLQuery += "order by testresult.bmd_coll,progroup.pgn_order , progroup.pgc_desc, prodescription.pdn_order, testresult.tsc_pdcodesub "
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the advances and refunds of one inpatient stay from four UNION ALL branches:
    ''' inpatient advances, outpatient advances flagged for this admission, refunds paid through
    ''' inpatient receipts against those inpatient advances, and refunds of the flagged outpatient
    ''' advances. ip_no limits every branch; PtNo limits only the two outpatient branches. Column
    ''' names come from the first branch, so refund rows carry their date, number and amount under
    ''' ARD_DATE, AR_NO and ARN_AMOUNT.
    ''' </summary>
    Public Function GetPatientDepositDetails(ByVal ip_no As String, Optional ByVal PtNo As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = "   SELECT 'Advance' ind ,  "
            sSQLQuery += "         to_char(IPADVANCE.ARD_DATE,'dd/mm/yyyy') as ARD_DATE ,    "
            sSQLQuery += "         IPADVANCE.AR_NO,    "
            ' Inpatient advances report ARD_SETTLED as 0; only outpatient advances carry a real
            ' settled figure.
            sSQLQuery += "         IPADVANCE.ARN_AMOUNT  , ipadvance.arc_ref,ipadvance.ARC_DESCRIPTION,0 ARD_SETTLED "
            sSQLQuery += "   FROM IPADVANCE   "
            sSQLQuery += "   WHERE ( IPADVANCE.IP_NO =  '" & ip_no.Replace("'", "''") & "' ) AND   "
            sSQLQuery += "         ( IPADVANCE.ARC_CANCEL is null )     "

            sSQLQuery += " union all  "

            sSQLQuery += " SELECT 'Advance' ind ,  "
            sSQLQuery += "         to_char(OPADVANCE.ARD_DATE,'dd/mm/yyyy') as ARD_DATE ,    "
            sSQLQuery += "         OPADVANCE.AR_NO,    "
            sSQLQuery += "         OPADVANCE.ARN_AMOUNT  , OPADVANCE.arc_ref,OPADVANCE.ARC_DESCRIPTION,NVL(ARD_SETTLED,0) ARD_SETTLED "
            sSQLQuery += "   FROM OPADVANCE   "
            sSQLQuery += "   WHERE ( OPADVANCE.PT_NO =  '" & PtNo.Replace("'", "''") & "' ) AND   "
            ' An outpatient advance counts only when OPC_IP is 'Y' and its IP_NO is this
            ' admission.
            sSQLQuery += "         ( OPADVANCE.ARC_CANCEL is null ) AND   ( OPADVANCE.OPC_IP='Y' )    "
            sSQLQuery += "          AND (OPADVANCE.IP_NO = '" & ip_no.Replace("'", "''") & "') "
            sSQLQuery += " union all  "
            sSQLQuery += "  SELECT 'Refund' ind ,  "
            sSQLQuery += "        to_char( ipreceipt.irD_DATE,'dd/mm/yyyy') irD_DATE,    "
            sSQLQuery += "         ipreceipt.ir_NO,    "
            ' The refund amount is the receipt balance plus the cheque refund: 500 and 200 give
            ' 700. The reference and description positions are filled with literals.
            sSQLQuery += "         ipreceipt.irn_balance + ipreceipt.IRN_REFCHEQ  , '' ,'',0 ARD_SETTLED "
            sSQLQuery += "   FROM ipreceipt, IPADVANCE   "
            sSQLQuery += "   WHERE ipreceipt.dmc_slno = ipadvance.ar_slno and  "
            sSQLQuery += "            ipreceipt.irc_cancel is null and "
            ' Only receipts with DMC_TYPE 'A' link to advances, by matching their DMC_SLNO to the
            ' advance's AR_SLNO.
            sSQLQuery += "            ipreceipt.dmc_type = 'A' and  "
            sSQLQuery += "            ( IPADVANCE.IP_NO =  '" & ip_no.Replace("'", "''") & "' ) AND   "
            sSQLQuery += "         ( IPADVANCE.ARC_CANCEL is null )    "

            sSQLQuery += " union all  "
            sSQLQuery += "  SELECT 'Refund' ind ,  "
            sSQLQuery += "        to_char( REFUNDOPADVANCE.RFD_DATE,'dd/mm/yyyy') irD_DATE,    "
            sSQLQuery += "         REFUNDOPADVANCE.RF_NO,    "
            sSQLQuery += "         REFUNDOPADVANCE.RFN_AMT , '' ,'',0 ARD_SETTLED "
            sSQLQuery += "   FROM REFUNDOPADVANCE, OPADVANCE   "
            sSQLQuery += "   WHERE REFUNDOPADVANCE.AR_SLNO = OPADVANCE.ar_slno and  "
            sSQLQuery += "            Nvl(REFUNDOPADVANCE.RFC_CANCEL,'N') = 'N' and "
            sSQLQuery += "            ( OPADVANCE.PT_NO =  '" & PtNo.Replace("'", "''") & "' ) AND   ( OPADVANCE.OPC_IP='Y' ) AND   "
            sSQLQuery += "         ( OPADVANCE.ARC_CANCEL is null )    "
            sSQLQuery += "        AND  (OPADVANCE.IP_NO = '" & ip_no.Replace("'", "''") & "')"
            ' There is no ORDER BY, so row order across and within branches is whatever the
            ' database returns.
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the bed occupancy history of one admission with nursing station, room type and
    ''' length of each stay. p_date is the end point for a bed not yet released. Only its date is
    ''' formatted, so it counts from midnight.
    ''' </summary>
    Public Function GetPatientBedTransferDetails(ByVal ip_no As String, ByVal p_date As Date) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = "     SELECT ipadmiss.pt_no,  "
            sSQLQuery += "         salutation.sac_alias,  "
            sSQLQuery += "         ipadmiss.ptc_ptname,  "
            sSQLQuery += "         doctor.doc_name,  "
            sSQLQuery += "         BED.BDC_NO,    "
            sSQLQuery += "         NURSTATION.NSC_ALIAS,    "
            sSQLQuery += "         RMALL.RMC_OCCUPBY,    "
            sSQLQuery += "         to_char(RMALL.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_OCCUPDATE ,  "
            sSQLQuery += "         to_char(RMALL.RMD_releseDATE,'dd/mm/yyyy hh:mi:ss AM')  AS RMD_releseDATE ,  "
            ' days is Oracle date subtraction, so it can be a fraction. A bed occupied at 18:00 on
            ' one day and released at 06:00 two days later gives 1.5.
            sSQLQuery += "         nvl(RMALL.RMD_releseDATE, TO_DATE('" & p_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')) - RMALL.RMD_OCCUPDATE days , bed.rt_code, ROOMTYPE.RTC_DESC  "
            sSQLQuery += "    FROM RMALL,    "
            sSQLQuery += "         BED,    "
            sSQLQuery += "         NURSTATION  , ipadmiss, salutation, doctor,ROOMTYPE  "
            sSQLQuery += "   WHERE ( BED.BD_CODE = RMALL.BD_CODE ) and   "
            sSQLQuery += "         ( NURSTATION.NS_CODE = BED.NS_CODE )    and  "
            sSQLQuery += "            ( rmall.ip_no = ipadmiss.ip_no) and  "
            sSQLQuery += "            ( ipadmiss.sa_code = salutation.sa_code) and  "
            sSQLQuery += "            ( ipadmiss.do_code = doctor.do_code) and  "
            sSQLQuery += "            (BED.RT_CODE = ROOMTYPE.RT_CODE) and "
            ' A stay whose end (or p_date, for an open stay) equals its start exactly is left out,
            ' so zero-length entries such as a bed assigned and released at the same moment are
            ' not listed.
            sSQLQuery += "            rmall.ip_no = '" & ip_no.Replace("'", "''") & "' and nvl(RMALL.RMD_releseDATE, TO_DATE('" & p_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') ) <> RMALL.RMD_OCCUPDATE "

            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's discharge bills at one hospital within a date window, one row per bill,
    ''' with charge heads, discount, advance, net, received, package adjustment, tax and payer.
    ''' Cancelled bills are not filtered out. Every amount is forced to 0 for them through DECODE on
    ''' NVL(dmc_cancel,'N'), and DMC_CANCEL is returned so their state stays visible.
    ''' </summary>
    Public Function GetPatientDischargeBill(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' DMC_CACRFCode keeps the raw type code and DMC_CACR holds its label. Codes other than
            ' C, R and M, null included, read 'OP Credit'.
            sSQLQuery = " SELECT  to_char( DISBILLMAST.DMD_DATE,'dd/mm/yyyy') as DMD_DATE,     DISBILLMAST.DMC_CACR DMC_CACRFCode ,       case "
            sSQLQuery += "   when DISBILLMAST.DMC_CACR ='C'  then 'Cash' "
            sSQLQuery += "   when DISBILLMAST.DMC_CACR ='R'  then 'Credit' "
            sSQLQuery += "   when DISBILLMAST.DMC_CACR ='M'  then 'Complementary'              "
            sSQLQuery += "   else 'OP Credit' "
            sSQLQuery += "   end as DMC_CACR ,DISBILLMAST.IP_NO ,     "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_ROOM,0) DMN_ROOM, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_SERVICE,0) DMN_SERVICE, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_NURSING,0) DMN_NURSING, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_SURGERY,0) DMN_SURGERY, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_VISIT,0) DMN_VISIT, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_other,0) DMN_other, "
            ' SUM and MAX appear only because of the GROUP BY. The group includes the bill serial,
            ' so with one joined row per bill they return that row's own value.
            sSQLQuery += "            sum(decode(nvl(dmc_cancel,'N'),'N',nvl(DISBILLMAST.DMN_DISCOUNT,0) , 0) )  DMN_DISCOUNT, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',nvl(disbillmast.dmn_advance,0),0    )     dmn_advance,DISBILLMAST.CU_CODE, DISBILLMAST.DMC_CANCEL, "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_NETAMT,0) DMN_NETAMT,  "
            sSQLQuery += "            decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_RECVD,0) DMN_RECVD,"
            sSQLQuery += "            max(decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_PACKAGEADJAMT,0)) DMN_PACKAGEADJAMT,"
            ' GST adds sales tax and cess on both the cash and credit parts, each null counted as
            ' 0: 18, 0, 2 and 0 give 20.
            sSQLQuery += "            max(nvl(DMN_SALESTAXCH,0) + nvl(DMN_SALESTAXCR,0) + nvl(DMN_CESSCH,0) + nvl(DMN_CESSCR,0)) GST,"
            ' The payer name is the bill's customer, or else the alphabetically greatest name
            ' among that bill's non-cancelled credit payee allocations.
            sSQLQuery += "Nvl(Customer.Cuc_Name,( "
            sSQLQuery += "Select Max(Cuc_Name) "
            sSQLQuery += "From Customer,Disbillpayeealloc "
            sSQLQuery += "Where Customer.Cu_Code = Disbillpayeealloc.Cu_Code "
            sSQLQuery += "And Disbillpayeealloc.Dmc_Slno = Disbillmast.Dmc_Slno "
            sSQLQuery += "And Disbillpayeealloc.Dmc_Cacr = 'R' "
            sSQLQuery += "And Nvl(Dpc_Cancel,'N') = 'N')) Cuc_Name,ADMNREASON.RSC_DESC "

            sSQLQuery += "    FROM     DISBILLMAST,    "
            sSQLQuery += "            IPADMISS,    "
            sSQLQuery += "            DOCTOR,  "
            sSQLQuery += "            CUSTOMER, "
            sSQLQuery += "            ADMNREASON "
            sSQLQuery += "where      "
            ' IPADMISS and DOCTOR are inner joins, so a bill without its admission or doctor row
            ' is dropped. Customer and admission reason are outer joins.
            sSQLQuery += "            ( IPADMISS.IP_NO            = DISBILLMAST.IP_NO ) and  "
            sSQLQuery += "            ( DISBILLMAST.PT_NO         = '" & pt_no.Replace("'", "''") & "') AND  "
            sSQLQuery += "            ( DISBILLMAST.DO_CODE     = DOCTOR.DO_CODE ) AND "


            sSQLQuery += "            ( DISBILLMAST.CU_CODE = CUSTOMER.CU_CODE(+)) AND "
            sSQLQuery += "            ( IPADMISS.RS_CODE = ADMNREASON.RS_CODE(+)) AND "
            ' Bill dates run from 00:00:00 of p_fromdate to 23:59:59 of p_todate. The hospital
            ' comes from the admission, not the bill.
            sSQLQuery += "            ( DISBILLMAST.DMD_DATE BETWEEN TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND ipadmiss.ipc_mhcode='" & p_mhcode & "' ) "
            ' The grouping keys include the bill serial, so each bill stays its own row. Some
            ' keys, such as the cancelled-aware patient name and doctor alias, are grouped but not
            ' selected.
            sSQLQuery += "group by DISBILLMAST.DMD_DATE , "
            sSQLQuery += "             DISBILLMAST.DM_NO, "
            sSQLQuery += "             DISBILLMAST.DMC_CACR, "
            sSQLQuery += "             DISBILLMAST.IP_NO , "
            sSQLQuery += "             DISBILLMAST.PT_NO , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',IPADMISS.PTC_PTNAME,'Cancelled'), "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DOCTOR.DOC_ALIAS, '') , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_ROOM,0) , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_SERVICE,0) , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_NURSING,0) , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_SURGERY,0) , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_VISIT,0) , "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_other,0), "
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_NETAMT,0) ,"
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',DISBILLMAST.DMN_RECVD,0),"
            sSQLQuery += "             decode(nvl(dmc_cancel,'N'),'N',nvl(disbillmast.dmn_advance,0),0),DISBILLMAST.CU_CODE,DISBILLMAST.dmc_slno, "
            sSQLQuery += "             DISBILLMAST.DMC_CANCEL,CUSTOMER.CUC_NAME,ADMNREASON.RSC_DESC "
            sSQLQuery += "ORDER BY  DISBILLMAST.DMD_DATE  "
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the itemised charges of one admission from seven UNION ALL branches: services, room
    ''' rent, inpatient pharmacy sales, inpatient counter bills, operation fees, theatre fees and
    ''' surgery detail charges. Two lookups run first on the same command, one for the discharge
    ''' bill that holds the room rent and one for the admission's scheme code, and both values are
    ''' spliced into the main query. Column names come from the first branch, so room rows carry the
    ''' bed number in the description column and the room type in rcat.
    ''' </summary>
    Public Function GetPatientDischargeBillDetails(ByVal ip_no As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Dim strDMCSlno As String = ""
        Dim strScode As String
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' Finds a non-cancelled discharge bill of the admission that has room rent rows. With
            ' several rows ExecuteScalar takes the first one, and appending "" turns Nothing or
            ' DBNull into an empty string.
            sSQLQuery = " select DISRMRENTDETL.DMC_SLNO from DISBILLMAST,DISRMRENTDETL  "
            sSQLQuery += "where DISRMRENTDETL.IP_NO='" & ip_no.Replace("'", "''") & "' AND DISBILLMAST.IP_NO=DISRMRENTDETL.IP_NO "
            sSQLQuery += "AND DISBILLMAST.DMC_SLNO=DISRMRENTDETL.DMC_SLNO AND nvl(DISBILLMAST.dmc_cancel,'N')='N' "
            cmd.CommandText = sSQLQuery
            strDMCSlno = cmd.ExecuteScalar & ""

            ' NVL maps a null scheme to 'N', so the scalar is a string. 'N' is then cleared so it
            ' is never spliced in as a scheme code.
            sSQLQuery = "Select Nvl(Sc_Code,'N') From Ipadmiss Where Ip_No = '" & ip_no.Replace("'", "''") & "'"
            cmd.CommandText = sSQLQuery
            strScode = CStr(cmd.ExecuteScalar())

            If strScode = "N" Then
                strScode = ""
            End If

            sSQLQuery = " SELECT   progroup.PC_CODE, "
            sSQLQuery += "         PRODESCRIPTION.PDC_DESC,Schemedetl.Scheme_Desc,    "
            sSQLQuery += "         PATSERVICE.SVN_QTY,    "
            ' A service line's amount is quantity times rate, with nulls counted as 0: 2 at 150
            ' gives 300. It is returned in the SVN_RATE column.
            sSQLQuery += "         nvl(PATSERVICE.SVN_QTY,0) * nvl(PATSERVICE.SVN_RATE,0) SVN_RATE, "
            sSQLQuery += "         progroup.pg_code,progroup.PGC_DESC ,to_char(patservice.SVD_DATE,'dd/mm/yyyy') SVD_DATE,users.usc_name,'' rcat "
            sSQLQuery += "FROM         PATSERVICE,    "
            sSQLQuery += "         PRODESCRIPTION , "
            sSQLQuery += "            PROGROUP , users,Schemedetl "
            sSQLQuery += "WHERE         ( PRODESCRIPTION.PD_CODE = PATSERVICE.PD_CODE ) and   "
            sSQLQuery += "            ( PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE) AND  "
            sSQLQuery += "            ( PATSERVICE.IP_NO = '" & ip_no.Replace("'", "''") & "') "
            ' The scheme description is outer-joined on both product and scheme code, so a line
            ' keeps its row when the admission's scheme has no entry for that product.
            sSQLQuery += "            And Schemedetl.Pd_Code(+)       = Prodescription.Pd_Code "
            sSQLQuery += "            And Schemedetl.Sc_Code(+)       = '" & strScode & "' "
            ' Only services with a positive quantity and no cancel flag count.
            sSQLQuery += "            And ( PATSERVICE.SVN_QTY > 0 ) AND "
            sSQLQuery += "          ( ( PATSERVICE.SVC_CANCEL is Null ) )    and users.US_CODE = patservice.US_CODE  "
            sSQLQuery += "UNION all "
            ' Room rent sums days, and days times daily amount, for each category, bed, bill date,
            ' room type and user. 3 days at 1000 and 2 days at 1200 on the same bed give 5 days
            ' and 5400.
            sSQLQuery += "SELECT DISRMRENTDETL.PC_CODE, "
            sSQLQuery += "         BED.BDC_NO,Null Scheme_Desc, "
            sSQLQuery += "         SUM(DISRMRENTDETL.RDN_DAYS) , "
            sSQLQuery += "           SUM(DISRMRENTDETL.RDN_DAYS * DISRMRENTDETL.RDN_AMOUNT) , DISRMRENTDETL.PC_CODE, "
            sSQLQuery += "         PROCATEGORY.PCC_DESC ,to_char(DISBILLMAST.DMD_DATE,'dd/mm/yyyy') DMD_DATE, USERS.USC_NAME, ROOMTYPE.RTC_DESC "
            sSQLQuery += "    FROM DISBILLMAST,DISRMRENTDETL, "
            sSQLQuery += "            PROCATEGORY, "
            sSQLQuery += "            BED,ROOMTYPE,USERS "
            ' Rent rows come only from the discharge bill found by the first lookup.
            sSQLQuery += "   WHERE ( DISRMRENTDETL.DMC_SLNO = '" & strDMCSlno & "')   AND "
            sSQLQuery += "            PROCATEGORY.PC_CODE = DISRMRENTDETL.PC_CODE AND "
            sSQLQuery += "            DISRMRENTDETL.DMC_SLNO = disbillmast.DMC_SLNO AND "
            sSQLQuery += "            BED.BD_CODE = DISRMRENTDETL.BD_CODE AND "
            sSQLQuery += "            BED.RT_CODE = ROOMTYPE.RT_CODE AND "
            sSQLQuery += "            DISBILLMAST.US_CODE=USERS.US_CODE "
            sSQLQuery += "GROUP BY DISRMRENTDETL.PC_CODE,PROCATEGORY.PCC_DESC, "
            sSQLQuery += "         BED.BDC_NO,DISBILLMAST.DMD_DATE,ROOMTYPE.RTC_DESC,USERS.USC_NAME "
            sSQLQuery += "UNION ALL "
            sSQLQuery += "SELECT PBILLDETL.IT_CODE, "
            sSQLQuery += "             MEDDESC.ITC_dESC,Null Scheme_Desc, "
            sSQLQuery += "             PBILLDETL.BDN_QTY - pbilldetl.bdn_retqty,             "
            ' Quantities are net of returns. The unit price depends on MRP type: 'N' uses itn_mrp,
            ' 'B' divides it by pack and strip, and any other value divides it by strip; loose
            ' units are further divided by MEDDESC.itn_breakqty. With type 'N', MRP 50, 3 sold and
            ' 1 returned, plus 4 loose with a break quantity of 10, the amount is 2*50 + 4*5 =
            ' 120, rounded to two places.
            sSQLQuery += "             round(decode(pbilldetl.bdn_qty - pbilldetl.bdn_retqty, 0,0,decode(pbilldetl.itc_mrptype, 'N',pbilldetl.itn_mrp, 'B', pbilldetl.itn_mrp / pbilldetl.itn_pack / pbilldetl.itn_strip, pbilldetl.itn_mrp / pbilldetl.itn_strip ) * (pbilldetl.bdn_qty - pbilldetl.bdn_retqty)) +  "
            sSQLQuery += "             decode((pbilldetl.BDN_LOOSE  - pbilldetl.BDN_RETLOS) , 0,0,decode(pbilldetl.itc_mrptype, 'N',pbilldetl.itn_mrp / MEDDESC.itn_breakqty , 'B', pbilldetl.itn_mrp / MEDDESC.itn_breakqty / pbilldetl.itn_pack / pbilldetl.itn_strip, pbilldetl.itn_mrp / pbilldetl.itn_strip / MEDDESC.itn_breakqty ) * (pbilldetl.BDN_LOOSE  - pbilldetl.BDN_RETLOS)),2), "
            ' The literal 'a' fills the sixth column of every pharmacy row, so these rows sort
            ' together under order by 6. The medicine group description fills the group column.
            sSQLQuery += "             'a' ,medgroup.MGC_DESC,to_char(pbilldetl.bmd_date,'dd/mm/yyyy') bmd_date,users.usc_name, '' "
            sSQLQuery += "FROM          PBILLMAST, "
            sSQLQuery += "             PBILLDETL, "
            sSQLQuery += "             MEDDESC,medgroup,users "
            sSQLQuery += "WHERE       (PBILLMAST.IP_NO = '" & ip_no.Replace("'", "''") & "') and  "
            ' Pharmacy bills must be inpatient ('I') with BMC_CANCEL equal to 'N'. A null flag
            ' does not match here, while the counter bill branch below treats null as not
            ' cancelled.
            sSQLQuery += "             (pbillmast.bmc_Cacr = 'I') and "
            sSQLQuery += "             (pbillmast.bmc_cancel = 'N') and   "
            ' A line counts when either its whole or its loose quantity is positive.
            sSQLQuery += "             (PBILLDETL.BDN_QTY > 0 OR PBILLDETL.BDN_LOOSE > 0) And "
            sSQLQuery += "             (pbillmast.bmc_slno = pbilldetl.bmc_slno) and  "
            sSQLQuery += "             (pbilldetl.it_code = meddesc.it_code) and MEDGROUP.MG_CODE = meddesc.MG_CODE "
            sSQLQuery += "             and users.US_CODE = pbillmast.US_CODE "
            sSQLQuery += "union all  "
            sSQLQuery += "SELECT      BILLDETL.pd_CODE, "
            sSQLQuery += "             prodescription.pdc_dESC,Schemedetl.Scheme_Desc, "
            sSQLQuery += "             BILLDETL.PDN_QTY ,             "
            sSQLQuery += "             BILLDETL.BMN_NETAMT, "
            sSQLQuery += "             PROGROUP.PC_CODE , PROGROUP.PGC_DESC,to_char(billdetl.bmd_date,'dd/mm/yyyy') bmd_date,users.usc_name,'' "
            sSQLQuery += "FROM       BILLMAST, "
            sSQLQuery += "             BILLDETL, "
            sSQLQuery += "             PRODESCRIPTION,PROGROUP,users,Schemedetl "
            sSQLQuery += "WHERE       (BILLMAST.IP_NO =  '" & ip_no.Replace("'", "''") & "') and  "
            ' Counter bills charged to the admission (type 'I') are included, with a null cancel
            ' flag treated as not cancelled. Only lines with a positive quantity count, at their
            ' stored net amount.
            sSQLQuery += "             (billmast.bmc_Cacr = 'I') and "
            sSQLQuery += "             (NVL(billmast.bmc_cancel,'N') = 'N') and   "
            sSQLQuery += "             (billmast.bmc_slno = billdetl.bmc_slno) "
            sSQLQuery += "            And Schemedetl.Pd_Code(+)       = Prodescription.Pd_Code "
            sSQLQuery += "            And Schemedetl.Sc_Code(+)       = '" & strScode & "' "
            sSQLQuery += "            And (BILLDETL.PDN_QTY > 0 ) AND "
            sSQLQuery += "             (billdetl.pd_code = PRODESCRIPTION.PD_code)  and  "
            sSQLQuery += "            PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE and "
            sSQLQuery += "             users.US_CODE = billmast.US_CODE "
            sSQLQuery += "          Union All "
            ' Each surgery's operation fee, net of its operation discount, is filed under the
            ' category code in IPPARAM.Ipc_Oper with quantity 1.
            sSQLQuery += "          Select Ipparam.Ipc_Oper Pd_Code,Procategory.Pcc_Desc,Null Scheme_Desc,1 Qty,Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0) Rate, "
            sSQLQuery += "          Surmast.Sr_Code,Surmast.Src_Desc,To_Char(Patsurgery.Srd_Date,'dd/MM/yyyy') Bmd_Date,Usc_Name,'' "
            sSQLQuery += "          From Patsurgery,Ipparam,Procategory,Surmast,Users "
            sSQLQuery += "          Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            sSQLQuery += "          And Ipparam.Ipc_Oper = Procategory.Pc_Code "
            sSQLQuery += "          And Patsurgery.Us_Code = Users.Us_Code(+) "
            ' IPPARAM is matched on the session's HoCode, so the operation and theatre rows need a
            ' live session and an IPPARAM row for that hospital. Without such a row these two
            ' branches return nothing.
            sSQLQuery = sSQLQuery & "          And Ipparam.Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' "
            sSQLQuery += "          And Nvl(Src_Cancel,'N') = 'N' "
            sSQLQuery += "          And Patsurgery.Ip_No = '" & ip_no.Replace("'", "''") & "' "
            sSQLQuery += "          Union All "
            ' The theatre fee, net of its theatre discount, is filed under the category code in
            ' IPPARAM.Ipc_Ther.
            sSQLQuery += "          Select Ipparam.Ipc_Ther Pd_Code,Procategory.Pcc_Desc,Null Scheme_Desc,1 Qty,Nvl(Patsurgery.Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0) Rate, "
            sSQLQuery += "          Surmast.Sr_Code,Surmast.Src_Desc,To_Char(Patsurgery.Srd_Date,'dd/MM/yyyy') Bmd_Date,Usc_Name,''  "
            sSQLQuery += "          From Patsurgery,Ipparam,Procategory,Surmast,Users "
            sSQLQuery += "          Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            sSQLQuery += "          And Ipparam.Ipc_Ther = Procategory.Pc_Code "
            sSQLQuery += "          And Patsurgery.Us_Code = Users.Us_Code(+) "
            sSQLQuery = sSQLQuery & "          And Ipparam.Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' "
            sSQLQuery += "          And Nvl(Src_Cancel,'N') = 'N' "
            sSQLQuery += "          And Patsurgery.Ip_No = '" & ip_no.Replace("'", "''") & "' "
            sSQLQuery += "          Union All "
            ' Surgery detail charges are amount minus discount for each category in PATSURDETL.
            ' The date here comes from the surgery header.
            sSQLQuery += "          Select Patsurdetl.Pc_Code,Procategory.Pcc_Desc,Null Scheme_Desc,1 Qty,Nvl(Srn_Amount,0) - Nvl(Srn_Discount,0) Rate, "
            sSQLQuery += "          Surmast.Sr_Code,Surmast.Src_Desc,To_Char(Patsurgery.Srd_Date,'dd/MM/yyyy') Bmd_Date,Usc_Name,'' "
            sSQLQuery += "          From Patsurdetl,Patsurgery,Procategory,Users,Surmast "
            sSQLQuery += "          Where Patsurdetl.Sr_Slno = Patsurgery.Sr_Slno "
            sSQLQuery += "          And Procategory.Pc_Code = Patsurdetl.Pc_Code "
            sSQLQuery += "          And Patsurgery.Us_Code = Users.Us_Code(+) "
            sSQLQuery += "          And Patsurgery.Sr_Code = Surmast.Sr_Code "
            sSQLQuery += "          And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            sSQLQuery += "          And Patsurgery.Ip_No = '" & ip_no.Replace("'", "''") & "' "
            ' The sort uses the sixth column, which holds a group or category code, a surgery
            ' code, or 'a' for pharmacy, depending on the branch.
            sSQLQuery += "order by 6 "

            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the serial of a non-cancelled discharge bill of the admission as text: the first
    ''' row's value when there are several, an empty string when there are none, and Nothing only
    ''' when the query fails.
    ''' </summary>
    Public Function GetPatientDmcSlno(ByVal ip_no As String) As String
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Dim strDMCSlno As String = ""
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = " select DISBILLMAST.DMC_SLNO from DISBILLMAST  "
            sSQLQuery += "where DISBILLMAST.IP_NO='" & ip_no.Replace("'", "''") & "' AND nvl(dmc_cancel,'N')='N' "
            cmd.CommandText = sSQLQuery
            strDMCSlno = cmd.ExecuteScalar & ""
            Return strDMCSlno
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists a patient's visits at one hospital, newest first, with doctor name, session alias,
    ''' token, fee flag, refund and billing user.
    ''' </summary>
    Public Function GetDoctorByPatient(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery = "  SELECT     VISITDETL.VS_NO,    "
            sSQLQuery += "         VISITDETL.VSD_DATE,    "
            sSQLQuery += "         decode(nvl(salutation.sac_alias,'N'),'N', DOCTOR.DOC_NAME, salutation.sac_alias||' '||DOCTOR.DOC_NAME) docname, "
            sSQLQuery += "         CSESSION.CSC_ALIAS,    "
            sSQLQuery += "         VISITDETL.VSN_TOKEN,    "
            sSQLQuery += "         VISITDETL.VSC_FEES,VISITDETL.vsD_refund ,VISITDETL.US_CODE,doctor.doc_name  "
            sSQLQuery += "    FROM CSESSION,    "
            sSQLQuery += "         VISITDETL,salutation, "
            sSQLQuery += "            DOCTOR     "
            sSQLQuery += "   WHERE doctor.SA_CODE = salutation.SA_CODE(+) and  "
            sSQLQuery += "          ( VISITDETL.CS_CODE = CSESSION.CS_CODE ) and   "
            sSQLQuery += "            ( VISITDETL.DO_CODE = DOCTOR.DO_CODE) AND "
            sSQLQuery += "          ( VISITDETL.PT_NO =  '" & pt_no.Replace("'", "''") & "')  "
            sSQLQuery += "and visitdetl.mh_code='" & p_mhcode & "' "
            sSQLQuery += "    order by VISITDETL.VSD_DATE desc "

            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's outpatient bills at one hospital within a date window, oldest first, with
    ''' net, refund, credit and patient-payable amounts, visit number, bill type and billing user.
    ''' </summary>
    Public Function GetConsolidateBillingDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Dim dtparam As DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            dtparam = New DataTable()
            sSQLQuery = "SELECT opbillmast.op_NO, "
            sSQLQuery += "  opbillmast.opD_DATE, "
            sSQLQuery += "  DECODE(NVL(salutation.sac_alias,'N'),'N', DOCTOR.DOC_NAME, salutation.sac_alias "
            sSQLQuery += "  ||' ' "
            sSQLQuery += "  ||DOCTOR.DOC_NAME) docname, "
            sSQLQuery += "  opbillmast.opn_netamt, "
            sSQLQuery += "  opbillmast.opn_refund , "
            sSQLQuery += "  opbillmast.US_CODE, "
            sSQLQuery += "  doctor.doc_name , "
            sSQLQuery += "  opbillmast.opc_slno, "
            sSQLQuery += "  opbillmast.OP_VISTNO, "
            sSQLQuery += "  opbillmast.opn_credit, "
            sSQLQuery += "  opbillmast.rpn_ptpayable, "
            sSQLQuery += "  opbillmast.OPC_CACR,USERS.USC_NAME "
            sSQLQuery += "FROM opbillmast, "
            sSQLQuery += "  salutation, "
            sSQLQuery += "  DOCTOR,Users "
            ' Salutation is outer-joined, so a doctor without one still gives a row. Doctor and
            ' user are inner joins, so a bill missing either is not listed.
            sSQLQuery += "  WHERE doctor.SA_CODE         = salutation.SA_CODE(+) "
            sSQLQuery += "  AND ( opbillmast.DO_CODE     = DOCTOR.DO_CODE) "
            sSQLQuery += "  AND ( opbillmast.US_CODE     = USERS.US_CODE) "
            ' Only bills with a null OPN_CANCEL count; any value there hides the bill.
            sSQLQuery += "  AND ( opbillmast.OPN_CANCEL IS NULL ) "
            sSQLQuery += "  AND ( opbillmast.PT_NO     =  '" & pt_no.Replace("'", "''") & "' ) "
            sSQLQuery += "  AND  opbillmast.opd_date >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            ' The to bound is 23:59:59 of p_todate's date, so bills on that day are included.
            sSQLQuery += "  AND opbillmast.opd_date <= TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLQuery += "  AND  opbillmast.MH_CODE = '" & p_mhcode & "' "
            sSQLQuery += "  ORDER BY opbillmast.opd_date ASC"
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's outpatient advances at one hospital within a date window, oldest first.
    ''' Null amount, settled and refund figures are shown as 0.
    ''' </summary>
    Public Function GetAdvanceBillingDetails(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Dim dtparam As DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            dtparam = New DataTable()
            sSQLQuery = "SELECT opadvance.ar_no, "
            sSQLQuery += "  opadvance.pt_no, "
            sSQLQuery += "  opadvance.ard_date, "
            sSQLQuery += "  NVL(opadvance.arn_amount,0) arn_amount, "
            sSQLQuery += "  NVL(opadvance.ard_settled,0) ard_settled, "
            sSQLQuery += "  NVL(opadvance.arn_refund,0) arn_refund, "
            sSQLQuery += "  users.usc_name, "
            sSQLQuery += "  opadvance.ARC_DESCRIPTION, "
            sSQLQuery += "  opadvance.ar_slno "
            sSQLQuery += "FROM opadvance, "
            sSQLQuery += "  users "
            ' Users is an inner join, so an advance whose user row is missing is not listed.
            sSQLQuery += " WHERE opadvance.us_code   = users.us_code "
            sSQLQuery += "  AND ( opadvance.PT_NO     =  '" & pt_no.Replace("'", "''") & "' ) "
            sSQLQuery += "  AND  opadvance.ARD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            sSQLQuery += "  AND opadvance.ARD_DATE <= TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLQuery += "  AND  opadvance.MH_CODE = '" & p_mhcode & "' "
            ' A null cancel flag counts as not cancelled.
            sSQLQuery += "  AND Nvl(Opadvance.Arc_Cancel,'N') = 'N' "
            sSQLQuery += " ORDER BY opadvance.ARD_DATE ASC"
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the itemised charges of one admission, like GetPatientDischargeBillDetails, but adds
    ''' doctor visit charges and a loose column and returns raw dates instead of text. Room rent
    ''' here comes from every discharge bill of the admission with a null cancel flag, not from one
    ''' looked-up bill. User joins are outer, so lines without a user row are kept.
    ''' </summary>
    Public Function GetIPCreditDetails(ByVal IPNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim sSQLQuery As String = ""
        Dim dtTemp As New DataTable
        Dim dtparam As DataTable
        Dim strScode As String
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            dtparam = New DataTable()
            ' 'N' from NVL stands for no scheme and is cleared before the code is spliced into the
            ' scheme outer joins.
            sSQLQuery = "Select Nvl(Sc_Code,'N') From Ipadmiss Where Ip_No = '" & IPNo.Replace("'", "''") & "'"
            cmd.CommandText = sSQLQuery
            strScode = CStr(cmd.ExecuteScalar())

            If strScode = "N" Then
                strScode = ""
            End If
            sSQLQuery = "SELECT PATSERVICE.PD_CODE, PRODESCRIPTION.PDC_DESC,(Schemedetl.Scheme_Desc) Scheme_Desc,   "
            ' The amount here is quantity times rate without NVL, so a null rate gives a null
            ' amount.
            sSQLQuery += "        PATSERVICE.SVN_QTY, PATSERVICE.SVN_QTY * PATSERVICE.SVN_RATE RATE ,"
            sSQLQuery += "      progroup.pc_code,progroup.PGC_DESC ,patservice.SVD_DATE,users.usc_name,' ' rcat,0 loose"
            sSQLQuery += " FROM PATSERVICE, PRODESCRIPTION, PROGROUP, users,Schemedetl "
            sSQLQuery += "    WHERE  ( PRODESCRIPTION.PD_CODE = PATSERVICE.PD_CODE ) and  "
            sSQLQuery += "             ( PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE) AND "
            sSQLQuery += "             ( PATSERVICE.IP_NO = '" & IPNo.Replace("'", "''") & "') AND"
            sSQLQuery += "             ( PATSERVICE.SVN_QTY > 0 ) AND"
            sSQLQuery += "           ( ( PATSERVICE.SVC_CANCEL is Null ) )	and users.US_CODE (+)= patservice.US_CODE "
            sSQLQuery += "  And Schemedetl.Pd_Code(+)  = Prodescription.Pd_Code "
            sSQLQuery += "  And Schemedetl.Sc_Code(+)  = '" & strScode & "' "
            sSQLQuery += "    UNION all"
            sSQLQuery += "      SELECT DISRMRENTDETL.PC_CODE, BED.BDC_NO,Null Scheme_Desc,"
            sSQLQuery += "  SUM(DISRMRENTDETL.RDN_DAYS) ,"
            sSQLQuery += "  SUM(DISRMRENTDETL.RDN_DAYS * DISRMRENTDETL.RDN_AMOUNT) RATE , DISRMRENTDETL.PC_CODE,"
            sSQLQuery += "  PROCATEGORY.PCC_DESC ,DISBILLMAST.DMD_DATE, USERS.USC_NAME,ROOMTYPE.RTC_DESC,0  loose"
            sSQLQuery += "    FROM DISBILLMAST, DISRMRENTDETL, PROCATEGORY, BED, ROOMTYPE, USERS "
            sSQLQuery += "    WHERE (disbillmast.ip_NO = '" & IPNo.Replace("'", "''") & "')   AND"
            sSQLQuery += "             PROCATEGORY.PC_CODE = DISRMRENTDETL.PC_CODE AND"
            sSQLQuery += "             DISRMRENTDETL.DMC_SLNO = disbillmast.DMC_SLNO AND"
            ' DMC_CANCEL must be null; any value there excludes that bill's rent.
            sSQLQuery += "             BED.BD_CODE = DISRMRENTDETL.BD_CODE AND disbillmast.DMC_CANCEL is null and"
            sSQLQuery += "             BED.RT_CODE = ROOMTYPE.RT_CODE AND USERS.US_CODE (+)= DISBILLMAST.US_CODE"
            sSQLQuery += "    GROUP BY DISRMRENTDETL.PC_CODE,PROCATEGORY.PCC_DESC,"
            sSQLQuery += "             BED.BDC_NO,DISBILLMAST.DMD_DATE,USERS.USC_NAME,ROOMTYPE.RTC_DESC"
            ' Rent groups whose total is zero or less are dropped.
            sSQLQuery += "    HAVING(SUM(DISRMRENTDETL.RDN_DAYS * DISRMRENTDETL.RDN_AMOUNT) > 0)"
            sSQLQuery += "    UNION ALL"
            sSQLQuery += "  SELECT PBILLDETL.IT_CODE,"
            sSQLQuery += "  MEDDESC.ITC_dESC,Null Scheme_Desc,"
            sSQLQuery += "  PBILLDETL.BDN_QTY - pbilldetl.bdn_retqty,		"
            sSQLQuery += "  round(decode(pbilldetl.bdn_qty - pbilldetl.bdn_retqty, 0,0,decode(pbilldetl.itc_mrptype, 'N',pbilldetl.itn_mrp, 'B', pbilldetl.itn_mrp / pbilldetl.itn_pack / pbilldetl.itn_strip, pbilldetl.itn_mrp / pbilldetl.itn_strip ) * (pbilldetl.bdn_qty - pbilldetl.bdn_retqty)) + "
            sSQLQuery += "  decode((pbilldetl.BDN_LOOSE  - pbilldetl.BDN_RETLOS) , 0,0,decode(pbilldetl.itc_mrptype, 'N',pbilldetl.itn_mrp / MEDDESC.itn_breakqty , 'B', pbilldetl.itn_mrp / MEDDESC.itn_breakqty / pbilldetl.itn_pack / pbilldetl.itn_strip, pbilldetl.itn_mrp / pbilldetl.itn_strip / MEDDESC.itn_breakqty ) * (pbilldetl.BDN_LOOSE  - pbilldetl.BDN_RETLOS)),2) RATE,"
            ' The loose column carries the pharmacy loose quantity as sold, before returns; every
            ' other branch puts 0 there.
            sSQLQuery += "      'a' ,medgroup.MGC_DESC,pbilldetl.bmd_date,users.usc_name,' ',pbilldetl.BDN_LOOSE loose "
            sSQLQuery += "                             FROM  PBILLMAST,PBILLDETL,MEDDESC,medgroup,users "
            sSQLQuery += "       WHERE  	 (PBILLMAST.IP_NO = '" & IPNo.Replace("'", "''") & "') and "
            sSQLQuery += "                   (pbillmast.bmc_Cacr = 'I') and"
            sSQLQuery += "                   (pbillmast.bmc_cancel = 'N') and  "
            sSQLQuery += "                   (PBILLDETL.BDN_QTY > 0 OR PBILLDETL.BDN_LOOSE > 0) AND"
            sSQLQuery += "                   (pbillmast.bmc_slno = pbilldetl.bmc_slno) and "
            sSQLQuery += "                   (pbilldetl.it_code = meddesc.it_code) and MEDGROUP.MG_CODE = meddesc.MG_CODE"
            sSQLQuery += "                   and users.US_CODE (+)= pbillmast.US_CODE"
            sSQLQuery += "   union all"
            sSQLQuery += "                  SELECT 	 BILLDETL.pd_CODE,"
            sSQLQuery += "                   prodescription.pdc_dESC,Schemedetl.Scheme_Desc,"
            sSQLQuery += "                   BILLDETL.PDN_QTY ,			"
            sSQLQuery += "                   BILLDETL.BMN_NETAMT RATE,"
            sSQLQuery += "                   PROGROUP.PC_CODE , PROGROUP.PGC_DESC,billdetl.bmd_date,users.usc_name,' ',0 loose "
            sSQLQuery += "      FROM  	 BILLMAST,"
            sSQLQuery += "                   BILLDETL,"
            sSQLQuery += "                   PRODESCRIPTION,PROGROUP,users,Schemedetl "
            sSQLQuery += "      WHERE  	BILLMAST.IP_NO = '" & IPNo.Replace("'", "''") & "' and "
            sSQLQuery += "                   (billmast.bmc_Cacr = 'I') and"
            sSQLQuery += "                   (NVL(billmast.bmc_cancel,'N') = 'N') and  "
            sSQLQuery += "                   (billmast.bmc_slno = billdetl.bmc_slno) and  "
            sSQLQuery += "                   (BILLDETL.PDN_QTY > 0 ) AND"
            sSQLQuery += "                   (billdetl.pd_code = PRODESCRIPTION.PD_code)  and "
            sSQLQuery += "               PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE and"
            sSQLQuery += "                   users.US_CODE (+)= billmast.US_CODE"
            sSQLQuery += "  And Schemedetl.Pd_Code(+)  = Prodescription.Pd_Code "
            sSQLQuery += "  And Schemedetl.Sc_Code(+)  = '" & strScode & "' "
            sSQLQuery += "      union all"
            sSQLQuery += "                      SELECT    ' ', "
            sSQLQuery += "                       DOCTOR.DOC_NAME, Null Scheme_Desc,   "
            ' Doctor visits with a positive rate and no cancel flag appear one per visit with
            ' quantity 1. The code column is a blank and the group text is fixed to 'Doctors
            ' Charges'.
            sSQLQuery += "                    1 ,   PATVISIT.VSN_RATE RATE,"
            sSQLQuery += "      ' ', 'Doctors Charges',   PATVISIT.VSD_DATE ,          "
            sSQLQuery += "                      users.usc_name ,' ' rcat,0 loose        "
            sSQLQuery += "                  FROM PATVISIT , doctor,USERS     "
            sSQLQuery += "                  WHERE (PATVISIT.DO_CODE = doctor.DO_CODE)  and "
            sSQLQuery += "                    (PATVISIT.VSN_RATE > 0) and  (PATVISIT.VSC_CANCEL is Null) and    "
            sSQLQuery += "                  (PATVISIT.IP_NO = '" & IPNo.Replace("'", "''") & "') AND users.US_CODE (+)= PATVISIT.US_CODE"
            sSQLQuery += "          Union All "
            sSQLQuery += "          Select Ipparam.Ipc_Oper Pd_Code,Procategory.Pcc_Desc,Null Scheme_Desc,1 Qty,Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0) Rate, "
            sSQLQuery += "          Surmast.Sr_Code,Surmast.Src_Desc,Patsurgery.Srd_Date,Usc_Name,'',0 Loose "
            sSQLQuery += "          From Patsurgery,Ipparam,Procategory,Surmast,Users "
            sSQLQuery += "          Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            sSQLQuery += "          And Ipparam.Ipc_Oper = Procategory.Pc_Code "
            sSQLQuery += "          And Patsurgery.Us_Code = Users.Us_Code(+) "
            sSQLQuery = sSQLQuery & "          And Ipparam.Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' "
            sSQLQuery += "          And Nvl(Src_Cancel,'N') = 'N' "
            sSQLQuery += "          And Patsurgery.Ip_No = '" & IPNo.Replace("'", "''") & "' "
            sSQLQuery += "          Union All "
            sSQLQuery += "          Select Ipparam.Ipc_Ther Pd_Code,Procategory.Pcc_Desc,Null Scheme_Desc,1 Qty,Nvl(Patsurgery.Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0) Rate, "
            sSQLQuery += "          Surmast.Sr_Code,Surmast.Src_Desc,Patsurgery.Srd_Date,Usc_Name,'',0 Loose "
            sSQLQuery += "          From Patsurgery,Ipparam,Procategory,Surmast,Users "
            sSQLQuery += "          Where Patsurgery.Sr_Code = Surmast.Sr_Code "
            sSQLQuery += "          And Ipparam.Ipc_Ther = Procategory.Pc_Code "
            sSQLQuery += "          And Patsurgery.Us_Code = Users.Us_Code(+) "
            sSQLQuery = sSQLQuery & "          And Ipparam.Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' "
            sSQLQuery += "          And Nvl(Src_Cancel,'N') = 'N' "
            sSQLQuery += "          And Patsurgery.Ip_No = '" & IPNo.Replace("'", "''") & "' "
            sSQLQuery += "          Union All "
            sSQLQuery += "          Select Patsurdetl.Pc_Code,Procategory.Pcc_Desc,Null Scheme_Desc,1 Qty,Nvl(Srn_Amount,0) - Nvl(Srn_Discount,0) Rate, "
            ' The date here comes from the surgery detail row, not the surgery header.
            sSQLQuery += "          Surmast.Sr_Code,Surmast.Src_Desc,Patsurdetl.Srd_Date,Usc_Name,'',0 Loose "
            sSQLQuery += "          From Patsurdetl,Patsurgery,Procategory,Users,Surmast "
            sSQLQuery += "          Where Patsurdetl.Sr_Slno = Patsurgery.Sr_Slno "
            sSQLQuery += "          And Procategory.Pc_Code = Patsurdetl.Pc_Code "
            sSQLQuery += "          And Patsurgery.Us_Code = Users.Us_Code(+) "
            sSQLQuery += "          And Patsurgery.Sr_Code = Surmast.Sr_Code "
            sSQLQuery += "          And Nvl(Patsurgery.Src_Cancel,'N') = 'N' "
            sSQLQuery += "          And Patsurgery.Ip_No = '" & IPNo.Replace("'", "''") & "' "

            ' The sort uses the sixth column. Pharmacy rows share 'a' and doctor visits share a
            ' single blank there, so each kind stays together.
            sSQLQuery += "          order by 6"
            cmd.CommandText = sSQLQuery
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns settlement figures for each discharge bill, with optional filters for IP number,
    ''' admission date window and patient. A filter is skipped when its argument is empty or its
    ''' dates are unset, so with all three skipped every bill not marked 'C' is returned. Unlike the
    ''' other methods here, the date window applies to the admission date, not the bill date.
    ''' </summary>
    Public Function GetSettlementSummary(ByVal IPNo As String, ByVal PatientNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim sSQLQuery As New System.Text.StringBuilder()
        Dim dtResult As New DataTable
        Dim dtData As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery.Append("SELECT DISBILLMAST.PT_NO, ")
            sSQLQuery.Append("  DISBILLMAST.DM_NO, ")
            sSQLQuery.Append("  DISBILLMAST.DMD_DATE, ")
            sSQLQuery.Append("   case    when DISBILLMAST.DMC_CACR ='C'  then 'Cash'  when DISBILLMAST.DMC_CACR ='R'  then 'Credit'    when DISBILLMAST.DMC_CACR ='M'  then 'Complementary'else 'OP Credit'    end as DMC_CACR       , ")
            sSQLQuery.Append("  IPADMISS.CU_CODE, ")
            ' The bill amount adds twelve heads, each null counted as 0: room, nursing, service,
            ' visit, surgery, package, other, part, and the four tax and cess amounts.
            sSQLQuery.Append("  NVL(DMN_ROOM,0) + NVL(DMN_NURSING, 0)+ NVL(DMN_SERVICE,0)+ NVL(DMN_VISIT,0)+ NVL(DMN_SURGERY,0)+ NVL(DMN_PACKAGEAMT,0) + NVL(DMN_OTHER,0) + NVL(DMN_PART,0) + NVL(DMN_SALESTAXCH,0) + NVL(DMN_SALESTAXCR,0) + NVL(DMN_CESSCH,0) + NVL(DMN_CESSCR,0) BILLAMOUNT, ")
            sSQLQuery.Append("  DISBILLMAST.DMN_PART PENDINGPART , ")
            sSQLQuery.Append("  (DMN_NETAMT) net, ")
            sSQLQuery.Append("  (dmn_ADVANCE) dmn_ADVANCE, ")
            sSQLQuery.Append("  NVL(DMN_FINALPTPAYABLE,0) DMN_PTPAYABLE , ")
            ' The credit share includes its own tax and cess: 1000, 50 and 10 give 1060.
            sSQLQuery.Append("  NVL(DMN_CREDIT,0) + NVL(DMN_SALESTAXCR,0) + NVL( DMN_CESSCR ,0) DMN_CREDIT, ")
            sSQLQuery.Append("  DISBILLMAST.DMC_SLNO, ")
            sSQLQuery.Append("  DMN_recvd, ")
            sSQLQuery.Append("  NVL(DMN_DISCOUNT,0)DMN_DISCOUNT, ")
            ' Sums the discounts given on later receipts against this bill, leaving out advance
            ' receipts (DMC_TYPE 'A') and cancelled ones.
            sSQLQuery.Append("  (SELECT NVL(SUM(IPRECEIPT.IRN_DISCOUNT),0) ")
            sSQLQuery.Append("  FROM IPRECEIPT ")
            sSQLQuery.Append("  WHERE IPRECEIPT.DMC_SLNO         =DISBILLMAST.DMC_SLNO ")
            sSQLQuery.Append("  AND DMC_TYPE                    <>'A' ")
            sSQLQuery.Append("  AND NVL(IPRECEIPT.IRC_CANCEL,'N')='N' ")
            sSQLQuery.Append("  ) RECEIPTDIS, ")
            sSQLQuery.Append("  (NVL ( ")
            ' Discount, disputed amount and TDS are each summed from non-cancelled
            ' RECPCOLLECTIONDETL rows of module 'IPC' whose MODULESLNO is this bill's serial. A
            ' bill with no such rows gets 0.
            sSQLQuery.Append("  (SELECT SUM (NVL(rdn_discount, 0)) ")
            sSQLQuery.Append("  FROM recpcollectiondetl ")
            sSQLQuery.Append("  WHERE modules  = 'IPC' And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N' ")
            sSQLQuery.Append("  AND moduleslno = disbillmast.dmc_slno ")
            sSQLQuery.Append("  ),0) ) creditdiscount, ")
            sSQLQuery.Append("  (NVL ( ")
            sSQLQuery.Append("  (SELECT SUM(NVL(rcn_disput, 0)) ")
            sSQLQuery.Append("  FROM recpcollectiondetl ")
            sSQLQuery.Append("  WHERE modules  = 'IPC' And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N'  ")
            sSQLQuery.Append("  AND moduleslno = disbillmast.dmc_slno ")
            sSQLQuery.Append("  ), 0) ) creditdisput, ")
            sSQLQuery.Append("  DISBILLMAST.dmc_cacr, ")
            ' Cash and credit receipts each include the tax and cess collected with them.
            sSQLQuery.Append("  NVL(DMN_CHRECVD,0) + NVL(DMN_SALESTAXCHCOLL,0) + NVL(DMN_CESSCHCOLL,0) DMN_CHRECVD, ")
            sSQLQuery.Append("  NVL(DMN_CRRECVD,0) + NVL(DMN_SALESTAXCRCOLL,0) + NVL(DMN_CESSCRCOLL,0) DMN_CRRECVD, ")
            sSQLQuery.Append("  NVL(DMN_ADVANCECR,0) DMN_ADVANCECR, ")
            sSQLQuery.Append("  NVL(DMN_ADVANCECH,0) DMN_ADVANCECH, ")
            sSQLQuery.Append("  (NVL ( ")
            sSQLQuery.Append("  (SELECT SUM(NVL(RSN_TDS,0)) ")
            sSQLQuery.Append("  FROM recpcollectiondetl ")
            sSQLQuery.Append("  WHERE modules  = 'IPC' And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N'  ")
            sSQLQuery.Append("  AND moduleslno = disbillmast.dmc_slno ")
            sSQLQuery.Append("  ), 0) ) TDS, ")
            sSQLQuery.Append("  NVL(DMN_SALESTAXCH,0) + NVL(DMN_SALESTAXCR,0) + NVL(DMN_CESSCH,0) + NVL(DMN_CESSCR,0) GST, ")
            sSQLQuery.Append("  Nvl(Customer.Cuc_Name,( ")
            sSQLQuery.Append("  Select Max(Cuc_Name) ")
            sSQLQuery.Append("  From Customer,Disbillpayeealloc ")
            sSQLQuery.Append("  Where Customer.Cu_Code = Disbillpayeealloc.Cu_Code ")
            sSQLQuery.Append("  And Disbillpayeealloc.Dmc_Slno = Disbillmast.Dmc_Slno ")
            sSQLQuery.Append("  And Disbillpayeealloc.Dmc_Cacr = 'R' ")
            sSQLQuery.Append("  And Nvl(Dpc_Cancel,'N') = 'N')) Cuc_Name ")
            sSQLQuery.Append("FROM DISBILLMAST, ")
            sSQLQuery.Append("  IPADMISS, ")
            sSQLQuery.Append("  CUSTOMER ")
            sSQLQuery.Append("WHERE DISBILLMAST.IP_NO=IPADMISS.IP_NO ")
            ' The IP number is quoted as a single IN element, so a comma-separated value here is
            ' treated as one literal rather than a list.
            If IPNo.Length > 0 Then
                sSQLQuery.Append("AND ipadmiss.ip_NO    IN ('" & IPNo.Replace("'", "''") & "') ")
            End If
            ' The date filter needs both dates set; with only one of them the window is skipped.
            ' It runs on admission date from 00:00:00 to 23:59:59.
            If FromDate <> Nothing And ToDate <> Nothing Then
                sSQLQuery.Append(" and ipadmiss.ipd_date between TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')")
                sSQLQuery.Append(" and TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')")

            End If
            ' The patient number is trimmed before quoting. A Nothing IPNo or PatientNo fails on
            ' .Length and ends in the error path.
            If PatientNo.Length > 0 Then
                sSQLQuery.Append("AND ipadmiss.PT_NO   ='" & PatientNo.ToString.Trim.Replace("'", "''") & "' ")
            End If
            sSQLQuery.Append("AND DISBILLMAST.CU_CODE=CUSTOMER.CU_CODE(+) ")
            ' Bills are dropped only when DMC_CANCEL is 'C'; null and any other value are kept.
            sSQLQuery.Append("AND (DMC_CANCEL       <> 'C' ")
            sSQLQuery.Append("OR DMC_CANCEL         IS NULL) ")
            sSQLQuery.Append(" Order by DISBILLMAST.dmd_date ")
            cmd.CommandText = sSQLQuery.ToString()
            ' The query text is logged on every call before it runs.
            objAppSettings.SaveTextToFile(sSQLQuery.ToString(), Nothing, "", "")
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtData.Load(myReader)
            End Using
            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the payments against one discharge bill, given its serial: patient receipts (Rept
    ''' 'Patient Payable', lstype 'C') and credit collections (Rept 'Credit', lstype 'R'), in date
    ''' order. Column names follow the first branch, so credit rows carry their collection date
    ''' under IRD_DATE and their number under IR_NO.
    ''' </summary>
    Public Function GetSettlementReceiptDetails(ByVal SerialNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim sSQLQuery As New System.Text.StringBuilder()
        Dim dtResult As New DataTable
        Dim dtData As New DataTable
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            sSQLQuery.Append("SELECT 'Patient Payable' Rept, ")
            sSQLQuery.Append("  'C' lstype, ")
            ' The patient receipt amount is cash less TCS plus cheque, card and NEFT: 1000, 10,
            ' 200, 0 and 0 give 1190.
            sSQLQuery.Append("  ((NVL(irn_amount,0) - NVL(irn_tcs,0))+ NVL(irn_cheque,0) + NVL(irn_card,0) + NVL(irn_neft,0)) irn_amount, ")
            sSQLQuery.Append("  0 DISPUT, ")
            sSQLQuery.Append("  NVL(IPRECEIPT.IRN_DISCOUNT,0)IRN_DISCOUNT, ")
            sSQLQuery.Append("  IPRECEIPT.IRD_DATE, ")
            sSQLQuery.Append("  users.USc_name, ")
            ' BALANCE repeats the bill's final patient-payable amount on every receipt row; it is
            ' not a running figure.
            sSQLQuery.Append("  (NVL(DMN_finalPTPAYABLE,0)) BALANCE, ")
            ' The refund adds the balance returned, the cheque refund and the card refund.
            sSQLQuery.Append("  ((NVL(IRN_BALANCE,0)+NVL(IRN_REFCHEQ,0)+ NVL(IRN_REFCARD,0) )) REFUND, ")
            sSQLQuery.Append("  IPRECEIPT.IR_NO, ")
            sSQLQuery.Append("  IRC_SLNO , ")
            sSQLQuery.Append("  0.00 tds ")
            sSQLQuery.Append("FROM IPRECEIPT, ")
            sSQLQuery.Append("  DISBILLMAST, ")
            sSQLQuery.Append("  users ")
            sSQLQuery.Append("WHERE IPRECEIPT.DMC_SLNO =DISBILLMAST.DMC_SLNO ")
            sSQLQuery.Append("AND ipreceipt.us_code    =users.us_code ")
            sSQLQuery.Append("AND IPRECEIPT.DMC_SLNO   ='" & SerialNo & "' ")
            ' Receipts are dropped only when IRC_CANCEL is 'C'. Advance receipts (DMC_TYPE 'A')
            ' are excluded.
            sSQLQuery.Append("AND (IRC_CANCEL         <> 'C' ")
            sSQLQuery.Append("OR IRC_CANCEL           IS NULL) ")
            sSQLQuery.Append("AND IPRECEIPT.dmc_type  <>'A' ")
            sSQLQuery.Append("UNION ALL ")
            sSQLQuery.Append("SELECT 'Credit' Rept, ")
            sSQLQuery.Append("  'R' lstype, ")
            ' The credit collection amount adds pharmacy sales tax and cess to the collected
            ' amount. BALANCE here is the bill's credit share with its tax and cess.
            sSQLQuery.Append("  NVL(RECPCOLLECTIONDETL.RCN_AMOUNT,0)+ NVL(RSN_PHSALETAX,0) + NVL(RSN_PHCESS,0) irn_amount , ")
            sSQLQuery.Append("  NVL(RECPCOLLECTIONDETL.RCN_DISPUT,0) RCN_DISPUT, ")
            sSQLQuery.Append("  NVL(RECPCOLLECTIONDETL.RDN_DISCOUNT,0) RDN_DISCOUNT, ")
            sSQLQuery.Append("  RECPCOLLECTIONDETL.RCD_DATE, ")
            sSQLQuery.Append("  users.USc_name, ")
            sSQLQuery.Append("  (NVL(DMN_CREDIT,0) + NVL(DMN_SALESTAXCR,0) + NVL( DMN_CESSCR ,0) ) BALANCE, ")
            sSQLQuery.Append("  0 REFUND, ")
            sSQLQuery.Append("  RECPCOLLECTIONDETL.RC_NO, ")
            sSQLQuery.Append("  RECPCOLLECTIONDETL.RCC_SLNO, ")
            sSQLQuery.Append("  (NVL(RSN_TDS,0)) tds ")
            sSQLQuery.Append("FROM RECPCOLLECTIONDETL, ")
            sSQLQuery.Append("  RECPCOLLECTIONmast, ")
            sSQLQuery.Append("  disbillmast, ")
            sSQLQuery.Append("  users ")
            sSQLQuery.Append("WHERE users.US_CODE                        = RECPCOLLECTIONMAST.US_CODE ")
            sSQLQuery.Append("AND disbillmast.dmc_slno                   = RECPCOLLECTIONDETL.MODULESLNO ")
            ' Both the collection header and its detail must be uncancelled, and only detail rows
            ' of module 'IPC' for this bill serial count.
            sSQLQuery.Append("AND NVL(RECPCOLLECTIONMAST.RCC_CANCEL,'N') = 'N' ")
            sSQLQuery.Append("AND NVL(RECPCOLLECTIONDETL.RCC_CANCEL,'N') = 'N' ")
            sSQLQuery.Append("AND RECPCOLLECTIONMAST.RCC_SLNO            = RECPCOLLECTIONDETL.RCC_SLNO ")
            sSQLQuery.Append("AND RECPCOLLECTIONDETL.MODULESLNO          = '" & SerialNo & "' ")
            sSQLQuery.Append("AND RECPCOLLECTIONDETL.MODULES             ='IPC'")
            ' In a UNION, ORDER BY uses the first branch's names, so IRD_DATE also sorts the
            ' credit rows by their collection date.
            sSQLQuery.Append(" Order by IRD_DATE ")
            cmd.CommandText = sSQLQuery.ToString()
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtData.Load(myReader)
            End Using
            Return dtData
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per counter bill of a patient at one hospital within a date window, for the
    ''' chosen bill types. Each row carries the refund, the settled total and a text list of the
    ''' receipts that settled the bill. The receipt list uses wm_concat when AppSettings reports
    ''' Oracle version "10" and LISTAGG otherwise, so the SQL text depends on that setting.
    ''' </summary>
    Public Function GetPatientCounterBillSummary(ByVal pt_no As String, ByVal p_fromdate As Date, ByVal p_todate As Date, ByVal cacr As String, ByVal p_mhcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim sqlConnection As New System.Data.OleDb.OleDbConnection
        Dim dtTemp As New DataTable
        Dim strOraVer As String
        Dim sSQL As String = ""
        Try
            sqlConnection.ConnectionString = objAppSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection



            strOraVer = objAppSettings.GetOracleVersion
            sSQL = "           SELECT BILLMAST.BM_NO,BILLMAST.BMD_DATE Bmd_Date1,"
            sSQL += "      OUTLET.OUC_ALIAS,"
            sSQL += "      OUTLET.OUC_DESC,"
            sSQL += "      TO_CHAR(BILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE,"
            sSQL += "      BILLMAST.BMN_NETAMT + BILLMAST.BMN_DISAMT gross,"
            sSQL += "      BILLMAST.BMN_DISAMT dis,"
            sSQL += "      BILLMAST.BMN_NETAMT net,"
            sSQL += "      CASE"
            sSQL += "        WHEN billmast.bmc_cacr ='C'"
            sSQL += "        THEN 'Cash'"
            sSQL += "        WHEN billmast.bmc_cacr ='R'"
            sSQL += "        THEN 'Credit'"
            sSQL += "        WHEN billmast.bmc_cacr ='I'"
            sSQL += "        THEN 'Inpatient'"
            sSQL += "        WHEN billmast.bmc_cacr ='M'"
            sSQL += "        THEN 'Complimentary'"
            sSQL += "        ELSE 'OP Credit'"
            sSQL += "      END AS bmc_cacr ,"
            sSQL += "      BILLMAST.US_CODE,"
            sSQL += "             billmast.bmc_cacr bmc_cacrcode,"
            sSQL += "             USERS.USC_NAME,"
            sSQL += "             NVL("
            ' The refund sums non-cancelled refund lines over all uncancelled lines of the bill; a
            ' bill with none gets 0.
            sSQL += "             (SELECT SUM(NVL(Rfn_Netamt,0)) Refund"
            sSQL += "       FROM Refundbilldetl,"
            sSQL += "         BILLDETL"
            sSQL += "       WHERE Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno"
            sSQL += "             AND Refundbilldetl.Bmc_Cnt       = Billdetl.Bmc_Cnt"
            sSQL += "             AND Refundbilldetl.Pd_Code       = Billdetl.Pd_Code"
            sSQL += "             AND NVL(Rfc_Cancel,'N')          = 'N'"
            sSQL += "             AND NVL(Billdetl.Bmc_Cancel,'N') = 'N'"
            sSQL += "             AND BILLDETL.BMC_SLNO            =BILLMAST.BMC_SLNO"
            sSQL += "             ),0) Refund,"
            sSQL += "             NVL("
            ' Settled adds amount, disputed amount, discount and TDS over non-cancelled
            ' collections of module 'BIL' for this bill at this hospital: 900, 0, 50 and 50 give
            ' 1000.
            sSQL += "             (SELECT SUM(NVL(RCN_AMOUNT,0) +NVL(RCN_DISPUT,0) + NVL(RDN_DISCOUNT,0)+ NVL(RSN_TDS,0))"
            sSQL += "       FROM recpcollectiondetl"
            sSQL += "       WHERE MODULESLNO = BILLMAST.Bmc_Slno"
            sSQL += "             AND MODULES            ='BIL'"
            sSQL += "             AND NVL(RCC_CANCEL,'N')='N'"
            sSQL += "             AND MH_CODE            = '" & p_mhcode & "'"
            sSQL += "             ),0) SETTLED,"
            ' Each receipt is written as 'number - dd/MM/yyyy - total'. LISTAGG joins the entries
            ' with ', ' in receipt-number order; the wm_concat form joins them with commas, adds a
            ' leading space to each entry and leaves the order to the database. A bill with no
            ' receipts gets null.
            If strOraVer = "10" Then
                sSQL += " (SELECT wm_concat( ' '||RC_NO || ' - '|| to_char(RCD_DATE,'dd/MM/yyyy') || ' - ' || (NVL(RCN_AMOUNT,0) +NVL(RCN_DISPUT,0) + NVL(RDN_DISCOUNT,0)+ NVL(RSN_TDS,0)))"
            Else
                sSQL += " (SELECT listagg(RC_NO || ' - '|| to_char(RCD_DATE,'dd/MM/yyyy') || ' - ' || (NVL(RCN_AMOUNT,0) +NVL(RCN_DISPUT,0) + NVL(RDN_DISCOUNT,0)+ NVL(RSN_TDS,0)),', ') within group  (order by RC_NO)"
            End If
            sSQL += "  FROM recpcollectiondetl WHERE MODULESLNO = BILLMAST.Bmc_Slno"
            sSQL += "  AND MODULES            ='BIL'"
            sSQL += "  AND NVL(RCC_CANCEL,'N')='N'"
            sSQL += "  AND MH_CODE            = '" & p_mhcode & "')ReciptDtl,"
            sSQL += "       BILLMAST.BMN_OUTCOLL"
            sSQL += "       FROM BILLMAST,"
            sSQL += "         OUTLET,"
            sSQL += "         users"
            ' Users and outlets are inner joins, so a bill without either is not listed.
            sSQL += "       WHERE USERS.US_CODE = BILLMAST.US_CODE AND "
            sSQL += "       BILLMAST.BMD_DATE >= TO_DATE('" & p_fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND   "
            sSQL += "       BILLMAST.BMD_DATE <= TO_DATE('" & p_todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
            sSQL += "           AND BILLMAST.PT_NO               = '" & pt_no.Replace("'", "''") & "'"
            sSQL += "           AND NVL(Billmast.Bmc_Cancel,'N') = 'N'"
            sSQL += "           AND OUTLET.OU_CODE               = BILLMAST.OU_CODE"
            sSQL += "           AND BILLMAST.BMC_CACR           IN  (" & QuoteList(cacr) & ")"
            sSQL += "           AND BILLMAST.mh_code             = '" & p_mhcode & "'"
            ' The sort uses column positions: column 2 is the raw Bmd_Date1 and column 1 is the
            ' bill number.
            sSQL += " ORDER BY 2,1 "


            cmd.CommandText = sSQL
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(myReader)
            End Using
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma list into SQL string literals for an IN clause. Each item is trimmed of spaces
    ''' and of single quotes at its ends, any remaining quotes are doubled, and the item is wrapped
    ''' in quotes, so "C, 'R',M" becomes 'C','R','M'. A Nothing list throws here, and the calling
    ''' method catches that and returns Nothing.
    ''' </summary>
    Private Function QuoteList(ByVal list As String) As String
        Dim items() As String = list.Split(","c)
        For i As Integer = 0 To items.Length - 1
            ' Trim("'"c) removes quotes only at the ends, so items that arrive already quoted are
            ' not quoted twice, while a quote inside an item is doubled and stays part of the
            ' value.
            items(i) = "'" & items(i).Trim().Trim("'"c).Replace("'", "''") & "'"
        Next
        Return String.Join(",", items)
    End Function
End Class
