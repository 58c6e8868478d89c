' These two functions build Oracle SQL text for insurance e-claim reporting. Each opens its own
' OleDb connection from the AppSettings connection string, runs one query and loads the rows into
' a new DataTable for the caller. GetEClaimSummaryStatus first fetches a comma-joined list of
' active insurer codes and turns it into an IN filter. It then reads billed items in a date range
' that have both a denial and a fully-paid record. GetSubmissionEclaim unions eight branches of
' held, not-yet-claimed bill and receipt rows. Both log any exception through SaveTextToFile,
' return Nothing, and dispose the command and connection in Finally.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Taxation
Imports System.Data.OleDb
Imports System.Web

Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Returns whole days from fdte through tdte, narrowed by the optional insurer and
    ''' administrator codes; an empty string for either optional code means no filter on it.
    ''' </summary>
    Public Function GetEClaimSummaryStatus(ByVal fdte As Date, ByVal tdte As Date, Optional InsCodepas As String = "", Optional ByVal TpaCode As String = "")

        Dim cls As New AppSettings
        Dim DtData As New DataTable
        ' Gets the comma list from the scalar query below and stays Nothing when that query yields
        ' DBNull.
        Dim incodechk As String
        ' Stays Nothing when there is no active insurer; appending Nothing to a string in VB adds
        ' no text, so the query then has no insurer-list filter.
        Dim condstr As String
        Dim oHospitalSetting As New IndentHospitalSettingsDto
        Dim connection As New OleDbConnection
        Dim strSql As String = ""
        Dim sqlCommand As New OleDbCommand
        Try


            connection.ConnectionString = cls.GetConnectionString()
            connection.Open()
            sqlCommand.Connection = connection
            ' LISTAGG folds every matching code into one comma-separated string ordered by code,
            ' so ExecuteScalar returns a single value, or NULL when no insurer qualifies.
            strSql = "Select listagg(In_Code,',')  within group  (order by in_code) incode From Insurancemaster "
            ' Only insurers with status 'Y' count, and a NULL bill mode is treated as 'I', so
            ' those insurers are included too.
            strSql += "     Where Nvl(Inc_Status,'N') = 'Y' and Nvl(Inc_Billmode,'I') In ('I','B') "
            sqlCommand.CommandText = strSql
            If IsDBNull(sqlCommand.ExecuteScalar()) = False Then
                incodechk = sqlCommand.ExecuteScalar()
            End If
            ' The empty branch leaves condstr unset, so the later query is not limited to listed
            ' insurers.
            If incodechk = "" Or incodechk = Nothing Then
            Else
                ' Worked example: "A1,B2" becomes "A1','B2", then "'A1','B2" after the leading
                ' quote, then "'A1','B2'" after the trailing one, giving " AND
                ' INSURANCEMASTER.IN_CODE IN ('A1','B2')".
                incodechk = incodechk.Replace(",", "','")
                incodechk = incodechk.Insert(0, "'")
                Dim newLen As Integer = incodechk.Length
                incodechk = incodechk.Insert(newLen, "'")
                condstr = " AND INSURANCEMASTER.IN_CODE IN (" & incodechk & ")"
            End If

            ' selSum adds net amount and copay, for example 100 + 20 = 120; in Oracle the sum is
            ' NULL if either part is NULL.
            strSql = "select DISBILLMAST.DMD_DATE Dates,INITCAP(Tpamaster.TPA_Name) Company,INITCAP(INSURANCEMASTER.INC_DESC) Insurance,"
            strSql += "   BILLMAST.BIC_CLAIM  selSubmitted ,Eclaimdenial.SAVESTATUS selResubmitted,Eclaimdenial.NETAMOUNT netamount,Eclaimdenial.COPAY copay, "
            strSql += "   ECLAIMFULLYPAID.ECC_TOPUPCLAIM selFullypaid,Eclaimdenial.GENSTATUS Selpending,Eclaimdenial.NETAMOUNT + Eclaimdenial.COPAY selSum,BILLMAST.BMN_CREDIT,Eclaimdenial.BILLNO  TotalBills"
            ' The comma-separated tables are joined in the WHERE clause below; Eclaimdenial and
            ' ECLAIMFULLYPAID have no (+), so a bill needs rows in both to be returned.
            strSql += "    from DISBILLMAST, PATINSURANCE, tpamaster, INSURANCEMASTER, BILLMAST"
            strSql += "     ,Eclaimdenial,ECLAIMFULLYPAID "
            strSql += "     where "
            ' The (+) marks make these outer joins, so insurance rows with no matching
            ' administrator still appear, with a NULL name. The active-insurer condition added
            ' below drops rows whose insurer is missing or inactive.
            strSql += "       PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE(+)"
            strSql += "      AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+)"
            strSql += "      AND DISBILLMAST.DMC_SLNO=BILLMAST.DMC_SLNO"
            strSql += "      AND BILLMAST.INS_SLNO=PATINSURANCE.INS_SLNO"
            ' The denial bill number is the first four characters of BMC_SLNO followed by BM_NO,
            ' for example "ABCD123" and "45" give "ABCD45"; only denials for module 'BIL' match.
            strSql += "      AND Eclaimdenial.BILLNO=SUBSTR(BILLMAST.BMC_SLNO,1,4)||BILLMAST.BM_NO AND Eclaimdenial.MODULE='BIL'"
            ' The fully-paid row must agree with the denial on remittance number, bill number and
            ' module, and the denial must carry a remittance number.
            strSql += "      AND Eclaimdenial.REM_NO=ECLAIMFULLYPAID.REM_NO"
            strSql += "      AND Eclaimdenial.BILLNO=ECLAIMFULLYPAID.BILLNO"
            strSql += "      AND Eclaimdenial.MODULE=ECLAIMFULLYPAID.MODULE"
            strSql += "      AND Eclaimdenial.REM_NO is not Null"
            ' The bounds span 00:00:00 on fdte to 23:59:59 on tdte, so the time part of the passed
            ' dates is ignored; fdte = tdte gives that one full day. The dd/MM/yyyy text format
            ' matches the To_Date mask.
            strSql += "      AND DISBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSql += "      AND DISBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' condstr goes in before the optional placeholders, so it adds no parameters and does
            ' not disturb their order.
            strSql += condstr

            ' OleDb binds "?" markers by position, so values must be added in the same order as
            ' their placeholders appear: insurer first, then administrator.
            If InsCodepas <> "" Then
                strSql += " AND INSURANCEMASTER.IN_CODE =?"
                sqlCommand.Parameters.AddWithValue("?", InsCodepas)

            End If
            If TpaCode <> "" Then
                ' Comparing the outer-joined tpamaster code with a value in the WHERE clause drops
                ' rows that have no administrator, so only matched administrators remain when this
                ' filter is used.
                strSql += " AND tpamaster.TP_CODE=?"
                sqlCommand.Parameters.AddWithValue("?", TpaCode)
            End If


            sqlCommand.CommandText = strSql

            ' DataTable.Load reads the whole result, and the Using block closes the reader before
            ' the connection is closed.
            Using rdr As OleDbDataReader = sqlCommand.ExecuteReader()
                DtData.Load(rdr)
            End Using


            connection.Close()
            Return DtData

        Catch ex As Exception
            ' The log line names the class and method and includes the raw URL of the current HTTP
            ' request.
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name] & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name], ex, "", "")
            ' Failures reach the caller only as Nothing, so callers have to check for it before
            ' using the table.
            Return Nothing
        Finally

            ' Finally also runs after the Return statements above, so the command and connection
            ' are disposed on every path.
            sqlCommand.Dispose()
            connection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists credit amounts that carry hold remarks and whose claim flag is not 'S'. The rows come
    ''' from out-patient bills, discharge bills, BILLMAST, PBILLMAST and receipts. Out-patient,
    ''' discharge and PBILLMAST bills each add a second branch for their copay-deducted split. Every
    ''' branch returns the same seven columns: company, subgroup, Ptno, InvNo, Invdate, Amt and
    ''' remarks.
    ''' </summary>
    Function GetSubmissionEclaim(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Inscodepas As String = "", Optional ByVal tpa As String = "") As DataTable
        Dim cls As New AppSettings
        Dim connection As New OleDbConnection
        Dim strSql As String = ""
        Dim sqlCommand As New OleDbCommand
        Dim DtData As New DataTable

        Dim condstr As String = ""
        Dim strHOC As String
        ' GetHospitalHOC runs before the Try, so an exception from it is not caught or logged
        ' here. A result of "Y" adds a filter on the session's "HoCode" to every branch.
        strHOC = GetHospitalHOC()
        Try

            connection.ConnectionString = cls.GetConnectionString()
            connection.Open()

            sqlCommand.Connection = connection

            ' Branch 1 covers out-patient bills, using their own insurance serial and main credit
            ' amount.
            strSql = " SELECT Initcap(Tpamaster.TPA_Name) company, "
            strSql += "    Initcap   (INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (OPBILLMAST.PT_NO) Ptno, "
            strSql += "       OPBILLMAST.OP_NO InvNo, "
            strSql += "     trunc  (OPBILLMAST.OPD_DATE) Invdate, "
            strSql += "       OPBILLMAST.OPN_CREDIT Amt, "
            strSql += "       Initcap(OPBILLMAST.OPC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       OPBILLMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            strSql += " WHERE     OPBILLMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            ' Unlike the summary query, the insurer join here is inner, so a row needs an existing
            ' insurer; only the administrator stays optional.
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            ' NVL treats a NULL claim flag as 'N', so a row is excluded only when its flag is
            ' exactly 'S'.
            strSql += "       AND NVL (OPBILLMAST.OPC_CLAIM, 'N') <> 'S' "
            strSql += "       AND OPBILLMAST.OPC_HOLDREMARKS IS NOT NULL "
            ' Each branch appends its own head-office, insurer and administrator markers in that
            ' order, and the values are added in step. With all three filters active the command
            ' holds 24 positional parameters, 3 for each of the 8 branches.
            If strHOC = "Y" Then
                strSql += " AND opbillmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If
            ' VB string comparison treats Nothing as equal to "", so both tests agree and the
            ' filter is skipped for either value.
            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            ' UNION ALL keeps duplicates, so a bill can appear once for its main credit and again
            ' for its copay-deducted credit.
            strSql += " UNION ALL "
            strSql += "    SELECT Initcap(Tpamaster.TPA_Name) company, "
            strSql += "    Initcap   (INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (OPBILLMAST.PT_NO) Ptno, "
            strSql += "       OPBILLMAST.OP_NO InvNo, "
            strSql += "     trunc  (OPBILLMAST.OPD_DATE) Invdate, "
            strSql += "       OPBILLMAST.OPN_COPAYDED_CREDIT Amt, "
            strSql += "       Initcap(OPBILLMAST.OPC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       OPBILLMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            ' Branch 2 covers the copay-deducted part of out-patient bills. It joins on the copay
            ' insurance serial, checks the top-up claim flag, and needs the split flag to be 'Y'.
            strSql += " WHERE     OPBILLMAST.OPC_COPAYDED_INSSLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (OPBILLMAST.OPC_TOPUPCLAIM, 'N') <> 'S' "
            strSql += "       AND OPBILLMAST.OPC_HOLDREMARKS IS NOT NULL "
            strSql += "       AND NVL(OPBILLMAST.OPC_COPAYDED_SPLIT,'N') ='Y' "
            If strHOC = "Y" Then
                strSql += " AND opbillmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            strSql += "UNION ALL "

            strSql += "SELECT  Initcap(Tpamaster.TPA_Name) company, "
            strSql += "      Initcap (INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (DISBILLMAST.PT_NO) Ptno, "
            strSql += "       DISBILLMAST.DM_NO InvNo, "
            strSql += "     trunc  (DISBILLMAST.DMD_DATE) Invdate, "
            strSql += "       DISBILLMAST.DMN_CREDIT Amt, "
            strSql += "      Initcap( DISBILLMAST.DMC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       DISBILLMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster,IPADMISS "
            ' Branch 3 covers discharge bills, which reach the patient insurance through the
            ' IPADMISS admission's insurance serial rather than a column on the bill.
            strSql += " WHERE IPADMISS.INS_SLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND DisBILLMAST.DMC_SLNO = IPADMISS.DMC_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (DISBILLMAST.DMC_CLAIM, 'N') <> 'S' "
            strSql += "       AND DISBILLMAST.DMC_HOLDREMARKS IS NOT NULL "
            If strHOC = "Y" Then
                strSql += " AND disbillmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            strSql += "UNION ALL "

            strSql += "SELECT  Initcap(Tpamaster.TPA_Name) company, "
            strSql += "      Initcap (INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (DISBILLMAST.PT_NO) Ptno, "
            strSql += "       DISBILLMAST.DM_NO InvNo, "
            strSql += "     trunc  (DISBILLMAST.DMD_DATE) Invdate, "
            strSql += "       DISBILLMAST.DMN_COPAYDED_CREDIT Amt, "
            strSql += "      Initcap( DISBILLMAST.DMC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       DISBILLMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            ' Branch 4 covers the copay-deducted part of discharge bills. It joins straight from
            ' the bill's copay insurance serial, with no IPADMISS involved.
            strSql += " WHERE DISBILLMAST.DMC_COPAYDED_INSSLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (DISBILLMAST.DMC_TOPUPCLAIM, 'N') <> 'S' "
            strSql += "       AND NVL(DISBILLMAST.DMC_COPAYDED_SPLIT,'N') ='Y' "
            strSql += "       AND DISBILLMAST.DMC_HOLDREMARKS IS NOT NULL "
            If strHOC = "Y" Then
                strSql += " AND disbillmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            strSql += "UNION ALL "

            ' Branch 5 covers BILLMAST rows, whose claim flag column is BIC_CLAIM.
            strSql += "SELECT Initcap(Tpamaster.TPA_Name) company, "
            strSql += "       Initcap(INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (BILLMAST.PT_NO) Ptno, "
            strSql += "       BILLMAST.BM_NO InvNo, "
            strSql += "      trunc (BILLMAST.BMD_DATE) Invdate, "
            strSql += "       BILLMAST.BMN_CREDIT Amt, "
            strSql += "      Initcap( BILLMAST.BMC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       billmast, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            strSql += " WHERE     BILLMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (BILLMAST.BIC_CLAIM, 'N') <> 'S' "
            strSql += "       AND BILLMAST.BMC_HOLDREMARKS IS NOT NULL "
            If strHOC = "Y" Then
                strSql += " AND billmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            strSql += "UNION ALL "

            ' Branch 6 covers PBILLMAST rows, using their main credit and BMC_CLAIM flag.
            strSql += "SELECT Initcap(Tpamaster.TPA_Name) company, "
            strSql += "       Initcap(INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (PBILLMAST.PT_NO) Ptno, "
            strSql += "       PBILLMAST.BM_NO InvNo, "
            strSql += "      trunc (PBILLMAST.BMD_DATE) Invdate, "
            strSql += "       PBILLMAST.BMN_CREDIT Amt, "
            strSql += "       Initcap(PBILLMAST.BMC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       PBILLMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            strSql += " WHERE     PBILLMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (PBILLMAST.BMC_CLAIM, 'N') <> 'S' "
            strSql += "       AND PBILLMAST.BMC_HOLDREMARKS IS NOT NULL "
            If strHOC = "Y" Then
                strSql += " AND pbillmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            strSql += "UNION ALL "

            ' Branch 7 covers the copay-deducted part of PBILLMAST rows, filtered by the top-up
            ' claim flag and a split flag of 'Y'.
            strSql += "SELECT Initcap(Tpamaster.TPA_Name) company, "
            strSql += "       Initcap(INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (PBILLMAST.PT_NO) Ptno, "
            strSql += "       PBILLMAST.BM_NO InvNo, "
            strSql += "      trunc (PBILLMAST.BMD_DATE) Invdate, "
            strSql += "       PBILLMAST.BMN_COPAYDED_CREDIT Amt, "
            strSql += "       Initcap(PBILLMAST.BMC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       PBILLMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            strSql += " WHERE     PBILLMAST.BMC_COPAYDED_INSSLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (PBILLMAST.BMC_TOPUPCLAIM, 'N') <> 'S' "
            strSql += "       AND NVL(PBILLMAST.BMC_COPAYDED_SPLIT,'N') ='Y' "
            strSql += "       AND PBILLMAST.BMC_HOLDREMARKS IS NOT NULL "
            If strHOC = "Y" Then
                strSql += " AND pbillmast.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            strSql += "UNION ALL "

            ' Branch 8 covers receipts, with the receipt number returned in the InvNo column.
            strSql += "SELECT Initcap(Tpamaster.TPA_Name) company, "
            strSql += "       Initcap(INSURANCEMASTER.INC_DESC) subgroup, "
            strSql += "       (RECEIPTMAST.PT_NO) Ptno, "
            strSql += "       RECEIPTMAST.RP_NO InvNo, "
            strSql += "      trunc (RECEIPTMAST.RPD_DATE) Invdate, "
            strSql += "       RECEIPTMAST.RPN_CREDIT Amt, "
            strSql += "       Initcap(RECEIPTMAST.RPC_HOLDREMARKS) remarks "
            strSql += "  FROM patinsurance, "
            strSql += "       RECEIPTMAST, "
            strSql += "       insurancemaster, "
            strSql += "       tpamaster "
            strSql += " WHERE     RECEIPTMAST.INS_SLNO = PATINSURANCE.INS_SLNO "
            strSql += "       AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "       AND PATINSURANCE.TP_CODE = tpamaster.TP_CODE(+) "
            strSql += "       AND NVL (RECEIPTMAST.RPC_CLAIM, 'N') <> 'S' "
            strSql += "       AND RECEIPTMAST.RPC_HOLDREMARKS IS NOT NULL "
            If strHOC = "Y" Then
                strSql += " AND RECEIPTMAST.mh_code=? "
                sqlCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
            End If

            If Inscodepas <> "" Or Inscodepas <> Nothing Then
                strSql += "       AND PATINSURANCE.IN_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", Inscodepas)
            End If
            If tpa <> "" Or tpa <> Nothing Then
                strSql += "       AND PATINSURANCE.TP_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", tpa)
            End If
            ' The text is assigned only after every branch is appended, so the placeholder count
            ' matches the parameters added along the way.
            sqlCommand.CommandText = strSql

            Using rdr As OleDbDataReader = sqlCommand.ExecuteReader()
                DtData.Load(rdr)
            End Using


            connection.Close()
            Return DtData

        Catch ex As Exception
            ' The message carries the class and method name and the request's raw URL.
            cls.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name] & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name], ex, "", "")
            ' The full SQL text is logged as well; it shows the "?" markers, not the values bound
            ' to them.
            cls.SaveTextToFile(strSql, Nothing, "", "")
            Return Nothing
        Finally

            ' These disposals run on success and failure alike, after the Return.
            sqlCommand.Dispose()
            connection.Dispose()
        End Try
    End Function


End Class
