' Builds and runs one Oracle SQL statement over OLE DB that lists bills for a date range, labelled
' as OP, general or pharmacy bills, with patient, doctor, salutation, insurer, scheme, policy,
' reviewer and claim-status details, and returns the rows as a DataTable. There are two query
' shapes. When both the session flag and the Multi setting are "Y", a branch-filtered query of six
' UNION ALL sub-selects runs; otherwise a two-part single-site query runs. Both apply optional
' filters in a WITH clause named vw_details, and every sub-select then reads from it. Caller
' strings are bound through a local helper that adds positional parameters in the same order as
' the text. Session values supply the branch code, and any error is logged and turned into a
' Nothing result.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports System.Globalization
Imports System.Reflection
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
#End Region
Partial Public Class DiagnoLinkDAL

#Region "DiagnoLink Queries"
    ''' <summary>
    ''' Get Bill Details for OP and PBL
    ''' </summary>
    Public Function GetOPBills(ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal TPScheme As String = "", Optional ByVal Insurance As String = "", Optional ByVal DataType As String = "", Optional ByVal tpain As String = "", Optional ByVal modules As String = "", Optional ByVal billno As String = "", Optional ByVal patientno As String = "", Optional ByVal excludezeroclaim As String = "", Optional ByVal spe As String = "", Optional ByVal doc As String = "") As DataTable
        ' Filled by Load at the end and returned to the caller. On any exception the caller gets
        ' Nothing instead of this table, so callers must test for Nothing as well as for an empty
        ' table.
        Dim dt As New DataTable
        ' Declared before Try because it serves two steps: it supplies the connection string at
        ' the start, and the Catch block uses it to write the error log.
        Dim objAppSettings As New AppSettings
        ' Created before addParam so the lambda can capture it. Every value the lambda adds lands
        ' in this one command's Parameters collection, in call order, and that order is what OLE
        ' DB binds against.
        Dim cmdGetTrans As New OleDbCommand
        ' Declared outside Try so that Finally can dispose it even when setting the connection
        ' string or Open throws.
        Dim OleDbconn As New OleDbConnection
        ' Receives the whole central query text, starting with the WITH clause held in ucond. On
        ' the single-site path it stays empty.
        Dim str As String = ""
        ' Receives the whole single-site query text. Only one of str and strWith ever becomes the
        ' CommandText, depending on which branch runs.
        Dim strWith As String = ""
        ' Built first and then copied into str as its prefix, so the filters it holds reach all
        ' six sub-selects through the single vw_details definition.
        Dim ucond As String = ""
        ' OLE DB binds "?" placeholders by position, not by name, so each call must happen
        ' exactly where its "?" is appended to the SQL text. Adding a value earlier or later
        ' than its placeholder shifts every binding after it.
        Dim addParam As Func(Of String, String) = Function(value As String)
                                                      ' The names only need to be unique (p0, p1, ...) and
                                                      ' play no part in matching. For example, the central
                                                      ' query with billno, spe and doc set adds 13 values:
                                                      ' billno once in the WITH clause, then spe and doc
                                                      ' once in each of the six sub-selects.
                                                      cmdGetTrans.Parameters.AddWithValue("p" & cmdGetTrans.Parameters.Count, value)
                                                      ' The helper puts only a bare marker into the SQL
                                                      ' text; the caller's value travels in the parameter
                                                      ' collection. Callers therefore splice the returned
                                                      ' "?" wherever the value belongs.
                                                      Return "?"
                                                  End Function
        ' Connecting, building the text and loading the result all sit inside Try, so a connection
        ' failure or an Oracle error during execution ends in the Catch log and a Nothing result
        ' instead of an exception to the caller.
        Try
            ' The string is handed straight to an OleDbConnection, so GetConnectionString must
            ' return an OLE DB connection string, including its provider, for this method to work.
            OleDbconn.ConnectionString = objAppSettings.GetConnectionString()
            ' The connection opens before any SQL is built, so a connection failure is reported
            ' even when the query text itself would have been valid.
            OleDbconn.Open()
            ' The command is bound to the open connection now. Its text is only assigned at the
            ' end of whichever branch runs, after all parameters have been added.
            cmdGetTrans.Connection = OleDbconn
            ' This must run inside an ASP.NET request with session state. Session values are
            ' read here and further down, and HttpContext.Current.Request is read again in the
            ' Catch block.
            Dim multi As Object = HttpContext.Current.Session("CentralHospital")
            ' ConfigurationManager.AppSettings returns Nothing for an absent key rather than
            ' throwing, so the next line can supply the default.
            Dim strMulti As String = ConfigurationManager.AppSettings("Multi")
            ' A missing "Multi" key counts as "N".
            If IsNothing(strMulti) Then strMulti = "N"
            ' The six-part central query runs only when both the session flag and the "Multi"
            ' setting are "Y". A session value of Nothing compares as unequal to "Y", so the
            ' single-site query runs instead.
            If multi = "Y" And strMulti = "Y" Then
                ' The WITH clause applies the date, module, bill, patient, scheme, insurer,
                ' claim-amount and branch filters once. Every sub-select below sees only the
                ' rows that pass them.
                ucond = "with vw_details as("
                ' SalCode takes the bill's salutation and falls back to the patient's. The
                ' outer join keeps bills that have no PATIENT row.
                ucond = ucond & "select Nvl(Vw_Topupbillsdetails.Sa_Code,Patient.Sa_Code) SalCode,Vw_Topupbillsdetails.* from VW_TOPUPBILLSDETAILS,Patient where Vw_Topupbillsdetails.Pt_No = Patient.Pt_No(+)  "
                ' "OPC" keeps every module except PBL, including OPR and BIL. "PBL" keeps
                ' pharmacy bills only. Any other value leaves modules unfiltered.
                If modules = "OPC" Then
                    ' In Oracle a comparison with NULL is never true, so a bill whose MODULE is
                    ' NULL is also excluded by <> 'PBL', not only pharmacy bills.
                    ucond = ucond & " AND  MODULE <>'PBL' "
                ElseIf modules = "PBL" Then
                    ' Only pharmacy bills pass, and the DECODE in each sub-select then labels all
                    ' of them Pharmacy Bill.
                    ucond = ucond & " AND MODULE ='PBL' "
                End If
                ' A DateTime left as Nothing is DateTime.MinValue. Here the date range is
                ' skipped unless both bounds are set.
                If FromDate <> Nothing And ToDate <> Nothing Then
                    ' The range covers whole days inclusive: the time part of both inputs is
                    ' dropped, and the range runs from 00:00:00 on FromDate to 23:59:59 on
                    ' ToDate. InvariantCulture keeps "/" as the separator, so the text matches
                    ' the 'dd/MM/yyyy' mask whatever the server culture.
                    ucond = ucond & " AND BILLDATE BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                    ' For example, a FromDate of day D at 14:30 and a ToDate of day E at 09:00
                    ' give the range D 00:00:00 to E 23:59:59. Bills at any time on D, E or the
                    ' days between are kept, and those before 14:30 on D are not dropped.
                    ucond = ucond & " AND TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
                ' These filters add their value in the WITH clause only, so each one binds
                ' once however many sub-selects follow.
                If billno <> "" Then ucond = ucond & " AND BILLNO=" & addParam(billno) & " "
                ' Bill and patient numbers match exactly, with no wildcard, so a partial number
                ' returns no rows.
                If patientno <> "" Then ucond = ucond & " AND PT_NO=" & addParam(patientno) & " "
                ' TPScheme, Insurance, spe and doc are read through .Length, so callers must
                ' pass "" rather than Nothing. billno and patientno are compared with "", so
                ' Nothing is accepted there.
                If TPScheme.Length > 0 Then
                    ' A scheme value makes TP_CODE non-null for every vw_details row. The four
                    ' sub-selects that need TP_CODE IS NULL then return nothing, and only the two
                    ' scheme sub-selects can supply rows.
                    ucond += " AND TP_CODE = " & addParam(TPScheme) & " "
                End If

                ' Passing Nothing here raises a NullReferenceException on .Length, which the Catch
                ' block logs before it returns Nothing.
                If Insurance.Length > 0 Then
                    ' An insurer value likewise empties the first two sub-selects, which need
                    ' IN_CODE IS NULL. The scheme and insurer sub-selects that follow can still
                    ' return rows.
                    ucond += " AND IN_CODE = " & addParam(Insurance) & " "
                End If
                ' Only the exact value "Y" applies this filter. It drops bills whose CLAIMAMT
                ' is zero, negative or NULL.
                If excludezeroclaim = "Y" Then
                    ' Because this sits in the WITH clause, a bill filtered out here is absent
                    ' from all six sub-selects at once.
                    ucond &= " and CLAIMAMT > 0 " 'Exclude Zero Claim Amount Enabled In Frontoffice
                End If

                ' Bills with no MH_CODE are treated as belonging to the session's HoCode, so
                ' they are listed for that branch.
                ucond = ucond & "AND NVL(MH_CODE,'" & HttpContext.Current.Session("HoCode") & "' )='" & HttpContext.Current.Session("HoCode") & "' "
                ' Closes the WITH subquery. Anything appended to ucond after this point would land
                ' in the main SELECT instead of filtering vw_details.
                ucond = ucond & ")"
                ' The six sub-selects below split bills by whether VSC_SLNO, TP_CODE and
                ' IN_CODE are set, and their conditions are mutually exclusive. UNION ALL
                ' keeps duplicates, so a change that lets one bill match two sub-selects
                ' returns it twice.
                str = ucond
                ' Each sub-select reads from vw_details, the already filtered rows, not from
                ' VW_TOPUPBILLSDETAILS, so none of them has to repeat the date, module, bill,
                ' patient, scheme, insurer or claim filters.
                str = str & "SELECT vw_details.PT_NO, "
                ' Module codes other than the four listed come back as NULL.
                str = str & "  DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE, "
                ' moduleName keeps the raw module code next to the display label in MODULE.
                ' Callers can still tell OPC from OPR, and can see codes that the DECODE maps to
                ' NULL.
                str = str & "  vw_details.MODULE moduleName, "
                ' MODULENO is the key that, together with MODULE, finds the DiagnoLinkStatus row
                ' for bills without a VSC_SLNO.
                str = str & "  MODULENO, "
                ' BILLNO is also one of the two ORDER BY keys at the end of the statement.
                str = str & "  BILLNO, "
                ' BILLDATE is returned as 12-hour text, not a date. Callers must parse it with
                ' this format, and sorting on it gives string order.
                str = str & "  TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE, "
                str = str & "  VSC_SLNOUNIQ, "
                ' When a referring doctor is set, its code replaces the attending doctor's in
                ' DO_CODE and its name comes from REFDOCTOR. The doctor and speciality joins
                ' and the spe/doc filters still use the attending doctor's code.
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE, "
                str = str & "  INS_SLNO, "
                str = str & "  BILLMODE, "
                ' Whether VSC_SLNO is set decides which sub-select a bill falls into and, in the
                ' last two sub-selects, how its status row is found.
                str = str & "  vw_details.VSC_SLNO, "
                str = str & "  vw_details.VSD_DATE, "
                str = str & "  vw_details.CU_CODE, "
                ' This appends a '.' unless the alias already ends in one: Mr becomes Mr., and
                ' Dr. stays Dr. A missing salutation yields '.' alone, because Oracle treats
                ' NULL || '.' as '.'.
                str = str & "  DECODE( SUBSTR(sac_alias,LENGTH(sac_alias),1),'.',sac_alias,sac_Alias "
                str = str & "  ||'.') Sal , "
                ' In Oracle '' is NULL and DECODE treats NULL as matching NULL. So bills
                ' without a PT_NO take name, gender and age from the bill view, while
                ' registered patients take them from PATIENT.
                str = str & "  initcap(DECODE(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                ' Any sex code other than M, F or T, including NULL, is shown as Other.
                str = str & "  DECODE (DECODE(vw_details.PT_NO,'',vw_details.GENDER,PATIENT.PTC_SEX),'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                ' Age is returned as three separate parts, years, months and days, each taken from
                ' the same source as the name: the bill view when PT_NO is empty, PATIENT
                ' otherwise.
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                str = str & "  DECODE( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                ' When REFF_DOCODE is NULL the attending doctor's name is used. Any other code
                ' runs the REFDOCTOR lookup, and a code with no REFDOCTOR row gives a NULL
                ' Doc_Name rather than the attending doctor's name.
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,initcap(doctor.Doc_Name) , "
                ' This scalar subquery must find at most one REFDOCTOR row per code, otherwise
                ' Oracle raises an error and the whole query fails. The Users lookups below
                ' follow the same rule for US_CODE.
                str = str & "  (SELECT initcap(REFDOCTOR.DOC_NAME) "
                str = str & "  FROM REFDOCTOR "
                ' IN with a single value on the right behaves as plain equality here.
                str = str & "  WHERE REFDOCTOR.DO_CODE IN vw_details.REFF_DOCODE "
                str = str & "  )) Doc_Name, "
                str = str & "  vw_details.VSD_DATE VSD_DATE, "
                ' ICD_MARKED is the column the DataType filter tests. It is returned unchanged, so
                ' callers can tell pending from marked rows when no filter was applied.
                str = str & "  ICD_MARKED, "
                str = str & "  ICDCODES, "
                ' The photo comes only from PATIENT, so bills without a matching patient row
                ' return NULL here.
                str = str & "  PATIENT.PTC_PATIENTIMAGENAME PatientPhoto, "
                ' NVL with '' still returns NULL in Oracle, so a missing master row comes back
                ' as DBNull rather than an empty string.
                str = str & "  NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc, "
                ' TPADesc and TP_CODE in this position come from the TPAMASTER outer join. A
                ' scheme code with no master row is therefore returned as NULL, not as the bill's
                ' own code.
                str = str & "  NVL(TPAMASTER.TPA_NAME,'')TPADesc, "
                ' IN_CODE is also taken from the master row, so an insurer code missing from
                ' INSURANCEMASTER comes back NULL even though the bill carries it.
                str = str & "  NVL(TPAMASTER.TP_CODE,'')TP_CODE, NVL(INSURANCEMASTER.IN_CODE,'') IN_CODE, "
                ' In this sub-select the policy row must match both PO_CODE and TP_CODE to fill
                ' Policyname.
                str = str & "  NVL(POLICYMASTER.POC_NAME,'') Policyname, "
                str = str & "  NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID, "
                str = str & "  NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID , "
                str = str & "  vw_details.FIRSTREVIEWDT, "
                str = str & "  vw_details.SECREVIEWDT, "
                ' AUDITS and TPUPAUDITS read 'N' when the view holds NULL, so callers get a flag
                ' value rather than DBNull.
                str = str & "  NVL(vw_details.AUDITS,'N') AUDITS, "
                str = str & "  vw_details.AUDITDT, "
                ' The reviewer and auditor codes are returned raw here and resolved to names by
                ' the Users subqueries below. Both forms are kept, so a code without a Users row
                ' still shows as a code.
                str = str & "  vw_details.FIRSTREVIEWUSCODE, "
                str = str & "  vw_details.SECREVIEWUSCODE, "
                str = str & "  vw_details.AUDITUSCODE, "
                str = str & "  vw_details.TPUPFIRSTREVIEWDT, "
                str = str & "  vw_details.TPUPSECREVIEWDT, "
                str = str & "  NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, "
                str = str & "  vw_details.TPUPAUDITDT, "
                str = str & "  vw_details.TPUPFIRSTREVIEWUSCODE, "
                str = str & "  vw_details.TPUPSECREVIEWUSCODE, "
                str = str & "  vw_details.TPUPAUDITUSCODE, "
                ' A reviewer code with no Users row gives a NULL name, and a NULL code gives NULL
                ' as well, because the equality never holds.
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.FIRSTREVIEWUSCODE "
                str = str & "  ) FIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.SECREVIEWUSCODE "
                str = str & "  ) SECREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE "
                str = str & "  ) TPUPFIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE "
                str = str & "  ) TPUPSECREVIEWUSER, "
                ' TOPUPBILL and TOPUPBILLINSSLNO pass through unchanged from the bill view.
                str = str & "  TOPUPBILL, "
                str = str & "  TOPUPBILLINSSLNO, "
                ' A bill with no DiagnoLinkStatus row, or with a NULL ClaimStatus, reports
                ' status N.
                str = str & "  initcap(ptc_pttype)ptype,nvl(ClaimStatus,'N') status "
                ' These are comma joins in the old Oracle style, so which joins are outer is set
                ' only by the (+) markers in the WHERE clause. Dropping a (+) silently turns that
                ' join into an inner one.
                str = str & "FROM vw_details, "
                str = str & "  Salutation, "
                str = str & "  PATIENT, "
                str = str & "  doctor, "
                ' If DiagnoLinkStatus holds more than one row for the same MODULE and MODULESLNO,
                ' this join repeats the bill once per status row.
                str = str & "  DiagnoLinkStatus, "
                str = str & "  Insurancemaster, "
                str = str & "  TPAMASTER, "
                str = str & "  POLICYMASTER,speciality  "
                ' This join supplies the name, age, sex, photo and ptc_pttype columns. The PATIENT
                ' join inside the WITH clause was used only to pick the salutation code.
                str = str & "WHERE PATIENT.PT_NO(+)             =vw_details.PT_NO "
                ' The inner joins to doctor and speciality drop bills whose doctor, or whose
                ' doctor's specialty, is not found.
                str = str & "AND vw_details.DO_CODE   =doctor.DO_CODE "
                ' SAlCODE refers to the SalCode alias made in the WITH clause; Oracle treats
                ' unquoted identifiers as case-insensitive, so the two spellings match.
                str = str & "AND Salutation.SA_CODE(+)          = vw_details.SAlCODE "
                ' This sub-select takes bills with no VSC_SLNO, no scheme and no insurer.
                str = str & "AND vw_details.VSC_SLNO IS NULL "
                str = str & "AND vw_details.TP_CODE IS NULL "
                ' Rows here carry neither TP_CODE nor IN_CODE, so the insurer, TPA and policy
                ' outer joins below find nothing, and those columns return NULL.
                str = str & "AND vw_details.IN_CODE IS NULL "
                ' Sub-selects for bills without a VSC_SLNO find their status by module and
                ' module serial.
                str = str & "AND vw_details.MODULE    =DIAGNOLINKSTATUS.MODULE(+) "
                str = str & "AND vw_details.MODULENO  =DIAGNOLINKSTATUS.MODULESLNO(+) "
                str = str & "AND vw_details.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = TPAMASTER.TP_CODE(+) "
                ' POLICYMASTER has two outer conditions, this one and the TP_CODE match on the
                ' next line. A policy row must satisfy both to be joined.
                str = str & "AND vw_details.PO_CODE   = POLICYMASTER.PO_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = POLICYMASTER.TP_CODE(+)  AND doctor.SP_CODE = speciality.SP_CODE "
                ' "Pending" keeps uncoded bills (ICD_MARKED NULL) and "Marked" keeps 'Y'. Any
                ' other value, including "", applies no coding filter, so other ICD_MARKED
                ' values show only then. Each sub-select repeats this test, and the copies
                ' must stay in step.
                If DataType = "Pending" Then
                    str = str & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    str = str & " AND ICD_MARKED = 'Y' "
                Else
                    str = str & ""
                End If
                ' Each sub-select appends its own spe and doc values. These appends must stay
                ' after that sub-select's fixed WHERE text and before the next UNION ALL, or
                ' the positional binding goes wrong.
                If spe.Length > 0 Then
                    ' Because doctor joins speciality by SP_CODE, this test keeps only bills whose
                    ' attending doctor belongs to the chosen specialty.
                    str = str & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    ' With both spe and doc set, a bill must pass both tests, so a doctor outside
                    ' the chosen specialty yields no rows at all.
                    str = str & " AND doctor.DO_CODE = " & addParam(doc) & "  "
                End If
                ' Oracle matches UNION columns by position and takes the result names from the
                ' first sub-select. Every sub-select must list the same columns in the same
                ' order.
                str = str & " UNION ALL "
                ' The column list from here to the next FROM copies the first sub-select's.
                ' Changing an expression in only one copy changes what that column means for only
                ' that group of bills.
                str = str & "SELECT vw_details.PT_NO, "
                str = str & "  DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE, "
                str = str & "  vw_details.MODULE moduleName, "
                str = str & "  MODULENO, "
                str = str & "  BILLNO, "
                str = str & "  TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE, "
                str = str & "  VSC_SLNOUNIQ, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE, "
                str = str & "  INS_SLNO, "
                str = str & "  BILLMODE, "
                str = str & "  vw_details.VSC_SLNO, "
                str = str & "  vw_details.VSD_DATE, "
                str = str & "  vw_details.CU_CODE, "
                str = str & "  DECODE( SUBSTR(sac_alias,LENGTH(sac_alias),1),'.',sac_alias,sac_Alias "
                str = str & "  ||'.') Sal , "
                str = str & "  initcap(DECODE(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                str = str & "  DECODE (DECODE(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX),'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                str = str & "  DECODE( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,initcap(doctor.Doc_Name) , "
                str = str & "  (SELECT initcap(REFDOCTOR.DOC_NAME) "
                str = str & "  FROM REFDOCTOR "
                str = str & "  WHERE REFDOCTOR.DO_CODE IN vw_details.REFF_DOCODE "
                str = str & "  )) Doc_Name, "
                str = str & "  vw_details.VSD_DATE VSD_DATE, "
                str = str & "  ICD_MARKED, "
                str = str & "  ICDCODES, "
                str = str & "  PATIENT.PTC_PATIENTIMAGENAME PatientPhoto, "
                str = str & "  NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc, "
                str = str & "  NVL(TPAMASTER.TPA_NAME,'')TPADesc, "
                str = str & "  NVL(TPAMASTER.TP_CODE,'')TP_CODE, NVL(INSURANCEMASTER.IN_CODE,'') IN_CODE, "
                str = str & "  NVL(POLICYMASTER.POC_NAME,'') Policyname, "
                str = str & "  NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID, "
                str = str & "  NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID , "
                str = str & "  vw_details.FIRSTREVIEWDT, "
                str = str & "  vw_details.SECREVIEWDT, "
                str = str & "  NVL(vw_details.AUDITS,'N') AUDITS, "
                str = str & "  vw_details.AUDITDT, "
                str = str & "  vw_details.FIRSTREVIEWUSCODE, "
                str = str & "  vw_details.SECREVIEWUSCODE, "
                str = str & "  vw_details.AUDITUSCODE, "
                str = str & "  vw_details.TPUPFIRSTREVIEWDT, "
                str = str & "  vw_details.TPUPSECREVIEWDT, "
                str = str & "  NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, "
                str = str & "  vw_details.TPUPAUDITDT, "
                str = str & "  vw_details.TPUPFIRSTREVIEWUSCODE, "
                str = str & "  vw_details.TPUPSECREVIEWUSCODE, "
                str = str & "  vw_details.TPUPAUDITUSCODE, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.FIRSTREVIEWUSCODE "
                str = str & "  ) FIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.SECREVIEWUSCODE "
                str = str & "  ) SECREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE "
                str = str & "  ) TPUPFIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE "
                str = str & "  ) TPUPSECREVIEWUSER, "
                str = str & "  TOPUPBILL, "
                str = str & "  TOPUPBILLINSSLNO, "
                str = str & "  initcap(ptc_pttype)ptype, nvl(ClaimStatus,'N') status "
                str = str & " FROM vw_details, "
                str = str & "  Salutation, "
                str = str & "  PATIENT, "
                str = str & "  doctor, "
                str = str & "  DiagnoLinkStatus, "
                str = str & "  Insurancemaster, "
                str = str & "  TPAMASTER, "
                str = str & "  POLICYMASTER ,speciality "
                str = str & "WHERE PATIENT.PT_NO(+)             =vw_details.PT_NO "
                str = str & "AND vw_details.DO_CODE   =doctor.DO_CODE "
                str = str & "AND Salutation.SA_CODE(+)          = vw_details.SAlCODE "
                ' This matches the first sub-select, but for bills that carry a VSC_SLNO and
                ' still have no scheme or insurer.
                str = str & "AND vw_details.VSC_SLNO IS NOT NULL "
                ' A bill with a VSC_SLNO but no scheme and no insurer lands here, not in the last
                ' two sub-selects, which both need a matching policy row.
                str = str & "AND vw_details.TP_CODE IS NULL "
                str = str & "AND vw_details.IN_CODE IS NULL "
                ' Unlike the last two sub-selects, this one finds status by MODULE and MODULENO
                ' even though the bill has a VSC_SLNO.
                str = str & "AND vw_details.MODULE    =DIAGNOLINKSTATUS.MODULE(+) "
                str = str & "AND vw_details.MODULENO  =DIAGNOLINKSTATUS.MODULESLNO(+) "
                str = str & "AND vw_details.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = TPAMASTER.TP_CODE(+) "
                str = str & "AND vw_details.PO_CODE   = POLICYMASTER.PO_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = POLICYMASTER.TP_CODE(+)  AND doctor.SP_CODE                     =speciality.SP_CODE  "
                If DataType = "Pending" Then
                    str = str & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    str = str & " AND ICD_MARKED = 'Y' "
                Else
                    str = str & ""
                End If
                If spe.Length > 0 Then
                    ' In the example of billno, spe and doc all set, this adds p3 and the doc line
                    ' below adds p4. p0 is billno, and p1 and p2 came from the first sub-select.
                    str = str & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    str = str & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If
                str = str & " UNION ALL "
                ' The third sub-select takes scheme bills without a VSC_SLNO. It does not test
                ' IN_CODE, so a bill with both a scheme and an insurer lands here, not in the
                ' insurer-only sub-select.
                str = str & "SELECT vw_details.PT_NO, "
                str = str & "  DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE, "
                str = str & "  vw_details.MODULE moduleName, "
                str = str & "  MODULENO, "
                str = str & "  BILLNO, "
                str = str & "  TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE, "
                str = str & "  VSC_SLNOUNIQ, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE, "
                str = str & "  INS_SLNO, "
                str = str & "  BILLMODE, "
                str = str & "  vw_details.VSC_SLNO, "
                str = str & "  vw_details.VSD_DATE, "
                str = str & "  vw_details.CU_CODE, "
                str = str & "  DECODE( SUBSTR(sac_alias,LENGTH(sac_alias),1),'.',sac_alias,sac_Alias "
                str = str & "  ||'.') Sal , "
                str = str & "  initcap(DECODE(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                str = str & "  DECODE (DECODE(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX),'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                str = str & "  DECODE( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,initcap(doctor.Doc_Name) , "
                str = str & "  (SELECT initcap(REFDOCTOR.DOC_NAME) "
                str = str & "  FROM REFDOCTOR "
                str = str & "  WHERE REFDOCTOR.DO_CODE IN vw_details.REFF_DOCODE "
                str = str & "  )) Doc_Name, "
                str = str & "  vw_details.VSD_DATE VSD_DATE, "
                str = str & "  ICD_MARKED, "
                str = str & "  ICDCODES, "
                str = str & "  PATIENT.PTC_PATIENTIMAGENAME PatientPhoto, "
                str = str & "  NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc, "
                str = str & "  NVL(TPAMASTER.TPA_NAME,'')TPADesc, "
                str = str & "  NVL(TPAMASTER.TP_CODE,'')TP_CODE, NVL(INSURANCEMASTER.IN_CODE,'') IN_CODE, "
                str = str & "  NVL(POLICYMASTER.POC_NAME,'') Policyname, "
                str = str & "  NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID, "
                str = str & "  NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID , "
                str = str & "  vw_details.FIRSTREVIEWDT, "
                str = str & "  vw_details.SECREVIEWDT, "
                str = str & "  NVL(vw_details.AUDITS,'N') AUDITS, "
                str = str & "  vw_details.AUDITDT, "
                str = str & "  vw_details.FIRSTREVIEWUSCODE, "
                str = str & "  vw_details.SECREVIEWUSCODE, "
                str = str & "  vw_details.AUDITUSCODE, "
                str = str & "  vw_details.TPUPFIRSTREVIEWDT, "
                str = str & "  vw_details.TPUPSECREVIEWDT, "
                str = str & "  NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, "
                str = str & "  vw_details.TPUPAUDITDT, "
                str = str & "  vw_details.TPUPFIRSTREVIEWUSCODE, "
                str = str & "  vw_details.TPUPSECREVIEWUSCODE, "
                str = str & "  vw_details.TPUPAUDITUSCODE, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.FIRSTREVIEWUSCODE "
                str = str & "  ) FIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.SECREVIEWUSCODE "
                str = str & "  ) SECREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE "
                str = str & "  ) TPUPFIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE "
                str = str & "  ) TPUPSECREVIEWUSER, "
                str = str & "  TOPUPBILL, "
                str = str & "  TOPUPBILLINSSLNO, "
                str = str & "  initcap(ptc_pttype)ptype, "
                str = str & " nvl(ClaimStatus,'N') status    "
                str = str & "FROM vw_details, "
                str = str & "  Salutation, "
                str = str & "  PATIENT, "
                str = str & "  doctor, "
                str = str & "  DiagnoLinkStatus, "
                str = str & "  Insurancemaster, "
                str = str & "  TPAMASTER, "
                str = str & "  POLICYMASTER,speciality  "
                str = str & "WHERE PATIENT.PT_NO(+)             =vw_details.PT_NO "
                str = str & "AND vw_details.DO_CODE   =doctor.DO_CODE "
                str = str & "AND Salutation.SA_CODE(+)          = vw_details.SAlCODE "
                str = str & "AND vw_details.VSC_SLNO IS NULL "
                ' This sub-select takes scheme bills without a VSC_SLNO, with the policy
                ' matched on both PO_CODE and scheme.
                str = str & "AND vw_details.TP_CODE IS NOT NULL "
                ' This is the same module-based status lookup as the first two sub-selects, since
                ' these bills carry no VSC_SLNO either.
                str = str & "AND vw_details.MODULE    =DIAGNOLINKSTATUS.MODULE(+) "
                str = str & "AND vw_details.MODULENO  =DIAGNOLINKSTATUS.MODULESLNO(+) "
                str = str & "AND vw_details.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = TPAMASTER.TP_CODE(+) "
                str = str & "AND vw_details.PO_CODE   = POLICYMASTER.PO_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = POLICYMASTER.TP_CODE(+)  AND doctor.SP_CODE        = speciality.SP_CODE "
                ' Without (+), this test turns the outer join to POLICYMASTER into an inner
                ' one. Only bills whose policy row exists and belongs to the current HoCode
                ' appear in this sub-select.
                str = str & "AND POLICYMASTER.MH_CODE           = '" & HttpContext.Current.Session("HoCode") & "' "
                If DataType = "Pending" Then
                    str = str & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    str = str & " AND ICD_MARKED = 'Y' "
                Else
                    str = str & ""
                End If
                If spe.Length > 0 Then
                    ' In the running example, spe and doc take p5 and p6 here.
                    str = str & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    str = str & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If

                str = str & " UNION ALL "
                ' The fourth sub-select has no TPAMASTER in its FROM list, so its scheme columns
                ' below come straight from the bill view.
                str = str & "SELECT vw_details.PT_NO, "
                str = str & "  DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE, "
                str = str & "  vw_details.MODULE moduleName, "
                str = str & "  MODULENO, "
                str = str & "  BILLNO, "
                str = str & "  TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE, "
                str = str & "  VSC_SLNOUNIQ, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE, "
                str = str & "  INS_SLNO, "
                str = str & "  BILLMODE, "
                str = str & "  vw_details.VSC_SLNO, "
                str = str & "  vw_details.VSD_DATE, "
                str = str & "  vw_details.CU_CODE, "
                str = str & "  DECODE( SUBSTR(sac_alias,LENGTH(sac_alias),1),'.',sac_alias,sac_Alias "
                str = str & "  ||'.') Sal , "
                str = str & "  initcap(DECODE(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                str = str & "  DECODE (DECODE(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX),'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                str = str & "  DECODE( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,initcap(doctor.Doc_Name) , "
                str = str & "  (SELECT initcap(REFDOCTOR.DOC_NAME) "
                str = str & "  FROM REFDOCTOR "
                str = str & "  WHERE REFDOCTOR.DO_CODE IN vw_details.REFF_DOCODE "
                str = str & "  )) Doc_Name, "
                str = str & "  vw_details.VSD_DATE VSD_DATE, "
                str = str & "  ICD_MARKED, "
                str = str & "  ICDCODES, "
                str = str & "  PATIENT.PTC_PATIENTIMAGENAME PatientPhoto, "
                str = str & "  NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc, "
                ' There is no TPAMASTER join here, so TPADesc is blank and TP_CODE/IN_CODE
                ' come straight from the bill. The policy is matched on IN_CODE.
                str = str & "  '' TPADesc, "
                ' In both sub-selects that return these columns raw, TP_CODE must be NULL, so
                ' TP_CODE is NULL there as well. IN_CODE is the bill's own insurer code even when
                ' INSURANCEMASTER has no row for it.
                str = str & "   vw_details.TP_CODE, vw_details.IN_CODE, "
                str = str & "  NVL(POLICYMASTER.POC_NAME,'') Policyname, "
                str = str & "  NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID, "
                str = str & "  NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID , "
                str = str & "  vw_details.FIRSTREVIEWDT, "
                str = str & "  vw_details.SECREVIEWDT, "
                str = str & "  NVL(vw_details.AUDITS,'N') AUDITS, "
                str = str & "  vw_details.AUDITDT, "
                str = str & "  vw_details.FIRSTREVIEWUSCODE, "
                str = str & "  vw_details.SECREVIEWUSCODE, "
                str = str & "  vw_details.AUDITUSCODE, "
                str = str & "  vw_details.TPUPFIRSTREVIEWDT, "
                str = str & "  vw_details.TPUPSECREVIEWDT, "
                str = str & "  NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, "
                str = str & "  vw_details.TPUPAUDITDT, "
                str = str & "  vw_details.TPUPFIRSTREVIEWUSCODE, "
                str = str & "  vw_details.TPUPSECREVIEWUSCODE, "
                str = str & "  vw_details.TPUPAUDITUSCODE, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.FIRSTREVIEWUSCODE "
                str = str & "  ) FIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.SECREVIEWUSCODE "
                str = str & "  ) SECREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE "
                str = str & "  ) TPUPFIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE "
                str = str & "  ) TPUPSECREVIEWUSER, "
                str = str & "  TOPUPBILL, "
                str = str & "  TOPUPBILLINSSLNO, "
                str = str & "  initcap(ptc_pttype)ptype,nvl(ClaimStatus,'N') status  "
                str = str & "FROM vw_details, "
                str = str & "  Salutation, "
                str = str & "  PATIENT, "
                str = str & "  doctor, "
                str = str & "  DiagnoLinkStatus, "
                str = str & "  Insurancemaster, "
                ' TPAMASTER is absent from this FROM list. Adding it back would need its own
                ' outer-join condition, otherwise every row would be multiplied by every TPAMASTER
                ' row.
                str = str & "  POLICYMASTER,speciality  "
                str = str & "WHERE PATIENT.PT_NO(+)             =vw_details.PT_NO "
                str = str & "AND vw_details.DO_CODE   =doctor.DO_CODE "
                str = str & "AND Salutation.SA_CODE(+)          = vw_details.SAlCODE "
                str = str & "AND vw_details.VSC_SLNO IS NULL "
                str = str & "AND vw_details.MODULE    =DIAGNOLINKSTATUS.MODULE(+) "
                str = str & "AND vw_details.MODULENO  =DIAGNOLINKSTATUS.MODULESLNO(+) "
                str = str & "AND vw_details.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                str = str & "AND vw_details.PO_CODE   = POLICYMASTER.PO_CODE(+) "
                ' Here the policy is matched on PO_CODE and IN_CODE, while the scheme sub-selects
                ' match it on PO_CODE and TP_CODE.
                str = str & "AND vw_details.IN_CODE   = POLICYMASTER.IN_CODE(+) AND doctor.SP_CODE        = speciality.SP_CODE "
                ' As in the scheme sub-select, this drops insurer bills that have no policy
                ' row for the current HoCode.
                str = str & "AND POLICYMASTER.MH_CODE           = '" & HttpContext.Current.Session("HoCode") & "' "
                ' This sub-select takes insurer-only bills without a VSC_SLNO.
                str = str & "AND vw_details.TP_CODE         IS NULL "
                str = str & "AND vw_details.IN_CODE         IS NOT NULL "
                If DataType = "Pending" Then
                    str = str & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    str = str & " AND ICD_MARKED = 'Y' "
                Else
                    str = str & ""
                End If
                If spe.Length > 0 Then
                    ' In the running example, spe and doc take p7 and p8 here.
                    str = str & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    str = str & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If

                str = str & " Union All "
                str = str & "SELECT vw_details.PT_NO, "
                str = str & "  DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE, "
                str = str & "  vw_details.MODULE moduleName, "
                str = str & "  MODULENO, "
                str = str & "  BILLNO, "
                str = str & "  TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE, "
                str = str & "  VSC_SLNOUNIQ, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE, "
                str = str & "  INS_SLNO, "
                str = str & "  BILLMODE, "
                str = str & "  vw_details.VSC_SLNO, "
                str = str & "  vw_details.VSD_DATE, "
                str = str & "  vw_details.CU_CODE, "
                str = str & "  DECODE( SUBSTR(sac_alias,LENGTH(sac_alias),1),'.',sac_alias,sac_Alias "
                str = str & "  ||'.') Sal , "
                str = str & "  initcap(DECODE(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                str = str & "  DECODE (DECODE(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX), 'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                str = str & "  DECODE( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,initcap(doctor.Doc_Name) , "
                str = str & "  (SELECT initcap(REFDOCTOR.DOC_NAME) "
                str = str & "  FROM REFDOCTOR "
                str = str & "  WHERE REFDOCTOR.DO_CODE IN vw_details.REFF_DOCODE "
                str = str & "  )) Doc_Name, "
                str = str & "  vw_details.VSD_DATE VSD_DATE, "
                str = str & "  ICD_MARKED, "
                str = str & "  ICDCODES, "
                str = str & "  PATIENT.PTC_PATIENTIMAGENAME PatientPhoto, "
                str = str & "  NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc, "
                str = str & "  NVL(TPAMASTER.TPA_NAME,'') TPADesc, "
                str = str & "  NVL(TPAMASTER.TP_CODE,'')TP_CODE, NVL(INSURANCEMASTER.IN_CODE,'') IN_CODE, "
                str = str & "  NVL(POLICYMASTER.POC_NAME,'') Policyname, "
                str = str & "  NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID, "
                str = str & "  NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID , "
                str = str & "  vw_details.FIRSTREVIEWDT, "
                str = str & "  vw_details.SECREVIEWDT, "
                str = str & "  NVL(vw_details.AUDITS,'N') AUDITS, "
                str = str & "  vw_details.AUDITDT, "
                str = str & "  vw_details.FIRSTREVIEWUSCODE, "
                str = str & "  vw_details.SECREVIEWUSCODE, "
                str = str & "  vw_details.AUDITUSCODE, "
                str = str & "  vw_details.TPUPFIRSTREVIEWDT, "
                str = str & "  vw_details.TPUPSECREVIEWDT, "
                str = str & "  NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, "
                str = str & "  vw_details.TPUPAUDITDT, "
                str = str & "  vw_details.TPUPFIRSTREVIEWUSCODE, "
                str = str & "  vw_details.TPUPSECREVIEWUSCODE, "
                str = str & "  vw_details.TPUPAUDITUSCODE, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.FIRSTREVIEWUSCODE "
                str = str & "  ) FIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.SECREVIEWUSCODE "
                str = str & "  ) SECREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE "
                str = str & "  ) TPUPFIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE "
                str = str & "  ) TPUPSECREVIEWUSER, "
                str = str & "  TOPUPBILL, "
                str = str & "  TOPUPBILLINSSLNO, "
                str = str & "  initcap(ptc_pttype)ptype, "
                str = str & " nvl(ClaimStatus,'N') status    "
                str = str & "FROM vw_details, "
                str = str & "  Salutation, "
                str = str & "  PATIENT, "
                str = str & "  doctor, "
                str = str & "  DiagnoLinkStatus, "
                str = str & "  Insurancemaster, "
                str = str & "  TPAMASTER, "
                str = str & "  POLICYMASTER,speciality  "
                str = str & "WHERE PATIENT.PT_NO(+)             =vw_details.PT_NO "
                str = str & "AND vw_details.DO_CODE   =doctor.DO_CODE "
                str = str & "AND Salutation.SA_CODE(+)          = vw_details.SAlCODE "
                ' The fifth sub-select takes scheme bills that carry a VSC_SLNO.
                str = str & "AND vw_details.VSC_SLNO IS NOT NULL "
                ' Bills that carry a VSC_SLNO find their status by VSC_SLNO and doctor instead
                ' of by module and module serial.
                str = str & "AND vw_details.VSC_SLNO  =DIAGNOLINKSTATUS.VSC_SLNO(+) "
                ' DO_CODE here is the attending doctor's code from the bill, not the
                ' referring-doctor code returned in the output DO_CODE column.
                str = str & "AND vw_details.DO_CODE   =DIAGNOLINKSTATUS.do_code(+) "
                str = str & "AND vw_details.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                str = str & "AND vw_details.TP_CODE   = TPAMASTER.TP_CODE(+) "
                str = str & "AND vw_details.PO_CODE   = POLICYMASTER.PO_CODE(+) "
                ' Without (+), the TP_CODE match needs both a scheme on the bill and a policy
                ' row. So this sub-select holds only scheme bills that carry a VSC_SLNO.
                str = str & "AND vw_details.TP_CODE   = POLICYMASTER.TP_CODE  AND doctor.SP_CODE        = speciality.SP_CODE  "
                ' There is no IN_CODE test here, so a VSC_SLNO bill with both a scheme and an
                ' insurer lands in this sub-select.
                str = str & "AND POLICYMASTER.MH_CODE           = '" & HttpContext.Current.Session("HoCode") & "' "
                If DataType = "Pending" Then
                    str = str & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    str = str & " AND ICD_MARKED = 'Y' "
                Else
                    str = str & ""
                End If
                If spe.Length > 0 Then
                    ' In the running example, spe and doc take p9 and p10 here.
                    str = str & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    str = str & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If

                str = str & " UNION ALL "
                str = str & "SELECT vw_details.PT_NO, "
                str = str & "  DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE, "
                str = str & "  vw_details.MODULE moduleName, "
                str = str & "  MODULENO, "
                str = str & "  BILLNO, "
                str = str & "  TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE, "
                str = str & "  VSC_SLNOUNIQ, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE, "
                str = str & "  INS_SLNO, "
                str = str & "  BILLMODE, "
                str = str & "  vw_details.VSC_SLNO, "
                str = str & "  vw_details.VSD_DATE, "
                str = str & "  vw_details.CU_CODE, "
                str = str & "  DECODE( SUBSTR(sac_alias,LENGTH(sac_alias),1),'.',sac_alias,sac_Alias "
                str = str & "  ||'.') Sal , "
                str = str & "  initcap(DECODE(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                str = str & "  DECODE (DECODE(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX),'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                str = str & "  DECODE( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                str = str & "  DECODE(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                str = str & "  DECODE(vw_details.REFF_DOCODE,NULL,initcap(doctor.Doc_Name) , "
                str = str & "  (SELECT initcap(REFDOCTOR.DOC_NAME) "
                str = str & "  FROM REFDOCTOR "
                str = str & "  WHERE REFDOCTOR.DO_CODE IN vw_details.REFF_DOCODE "
                str = str & "  )) Doc_Name, "
                str = str & "  vw_details.VSD_DATE VSD_DATE, "
                str = str & "  ICD_MARKED, "
                str = str & "  ICDCODES, "
                str = str & "  PATIENT.PTC_PATIENTIMAGENAME PatientPhoto, "
                str = str & "  NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc, "
                str = str & "  '' TPADesc, "
                str = str & "  vw_details.TP_CODE, vw_details.IN_CODE, "
                str = str & "  NVL(POLICYMASTER.POC_NAME,'') Policyname, "
                str = str & "  NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID, "
                str = str & "  NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID , "
                str = str & "  vw_details.FIRSTREVIEWDT, "
                str = str & "  vw_details.SECREVIEWDT, "
                str = str & "  NVL(vw_details.AUDITS,'N') AUDITS, "
                str = str & "  vw_details.AUDITDT, "
                str = str & "  vw_details.FIRSTREVIEWUSCODE, "
                str = str & "  vw_details.SECREVIEWUSCODE, "
                str = str & "  vw_details.AUDITUSCODE, "
                str = str & "  vw_details.TPUPFIRSTREVIEWDT, "
                str = str & "  vw_details.TPUPSECREVIEWDT, "
                str = str & "  NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, "
                str = str & "  vw_details.TPUPAUDITDT, "
                str = str & "  vw_details.TPUPFIRSTREVIEWUSCODE, "
                str = str & "  vw_details.TPUPSECREVIEWUSCODE, "
                str = str & "  vw_details.TPUPAUDITUSCODE, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.FIRSTREVIEWUSCODE "
                str = str & "  ) FIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.SECREVIEWUSCODE "
                str = str & "  ) SECREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE "
                str = str & "  ) TPUPFIRSTREVIEWUSER, "
                str = str & "  (SELECT Users.USC_NAME "
                str = str & "  FROM Users "
                str = str & "  WHERE Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE "
                str = str & "  ) TPUPSECREVIEWUSER, "
                str = str & "  TOPUPBILL, "
                str = str & "  TOPUPBILLINSSLNO, "
                str = str & "  initcap(ptc_pttype)ptype, "
                str = str & "  nvl(ClaimStatus,'N') status   "
                str = str & "  FROM vw_details, "
                str = str & "  Salutation, "
                str = str & "  PATIENT, "
                str = str & "  doctor, "
                str = str & "  DiagnoLinkStatus, "
                str = str & "  Insurancemaster, "
                ' As in the fourth sub-select, TPAMASTER is left out, and TP_CODE and IN_CODE
                ' above come straight from the bill.
                str = str & "  POLICYMASTER ,speciality "
                str = str & "WHERE PATIENT.PT_NO(+)             =vw_details.PT_NO "
                str = str & "AND vw_details.DO_CODE   =doctor.DO_CODE "
                str = str & "AND Salutation.SA_CODE(+)          = vw_details.SAlCODE "
                str = str & "AND vw_details.VSC_SLNO IS NOT NULL "
                str = str & "AND vw_details.VSC_SLNO  =DIAGNOLINKSTATUS.VSC_SLNO(+) "
                str = str & "AND vw_details.DO_CODE   =DIAGNOLINKSTATUS.do_code(+) "
                str = str & "AND vw_details.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                str = str & "AND vw_details.PO_CODE   = POLICYMASTER.PO_CODE(+) "
                ' In the same way, an insurer bill with a VSC_SLNO and no scheme must have a
                ' policy row matching its IN_CODE to appear.
                str = str & "AND vw_details.IN_CODE   = POLICYMASTER.IN_CODE  AND doctor.SP_CODE                     = speciality.SP_CODE "
                str = str & "AND POLICYMASTER.MH_CODE           = '" & HttpContext.Current.Session("HoCode") & "' "
                ' TP_CODE IS NULL keeps scheme bills with a VSC_SLNO in the fifth sub-select only,
                ' so the two VSC_SLNO groups cannot overlap.
                str = str & "AND vw_details.TP_CODE         IS NULL "
                If DataType = "Pending" Then
                    str = str & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    str = str & " AND ICD_MARKED = 'Y' "
                Else
                    str = str & ""
                End If
                If spe.Length > 0 Then
                    ' In the running example, spe and doc take p11 and p12 here, the last two of
                    ' the 13 values.
                    str = str & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    str = str & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If
                ' This ORDER BY applies to the whole UNION, with pt_no and billno resolved
                ' against the first sub-select's columns. Ascending order in Oracle puts rows
                ' without a PT_NO last.
                str = str & "ORDER BY pt_no, "
                ' Bills of the same patient are then ordered by bill number.
                str = str & "  billno"
                ' The text is assigned only once the whole statement is built. The parameters were
                ' already added along the way in the order their markers appear.
                cmdGetTrans.CommandText = str
            Else
                ' The single-site query has only two sub-selects, split by VSC_SLNO. It
                ' applies no branch filter and matches policies by IN_CODE in both.
                strWith = "with vw_details as("
                ' The date range is always applied in this query. A bound left as Nothing is
                ' written as 01/01/0001.
                strWith = strWith & "select Nvl(Vw_Topupbillsdetails.Sa_Code,Patient.Sa_Code) SalCode,Vw_Topupbillsdetails.* from VW_TOPUPBILLSDETAILS,Patient where Vw_Topupbillsdetails.Pt_No = Patient.Pt_No(+) And BILLDATE BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strWith = strWith & " AND TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                If modules = "OPC" Then
                    strWith = strWith & " AND MODULE <>'PBL' "
                ElseIf modules = "PBL" Then
                    strWith = strWith & " AND MODULE ='PBL' "
                End If
                ' This fragment starts directly with AND and relies on the previous fragment's
                ' trailing space. Keep a space at every joint when editing these strings.
                If billno <> "" Then strWith = strWith & "AND BILLNO=" & addParam(billno) & " "
                If patientno <> "" Then strWith = strWith & "AND PT_NO=" & addParam(patientno) & " "
                ' Parameter order on this path is billno, patientno, TPScheme and Insurance in the
                ' WITH clause, then spe and doc in each of the two sub-selects. With all six set,
                ' the command carries 8 values, p0 to p7.
                If TPScheme.Length > 0 Then
                    strWith += " AND TP_CODE = " & addParam(TPScheme) & " "
                End If
                If Insurance.Length > 0 Then
                    strWith += " AND IN_CODE = " & addParam(Insurance) & " "
                End If
                If excludezeroclaim = "Y" Then
                    strWith &= " and CLAIMAMT > 0 " 'Exclude Zero Claim Amount Enabled In Frontoffice
                End If
                strWith = strWith & ")"
                ' The column list has the same columns in the same order as the central query, so
                ' callers get a DataTable of the same shape from either branch.
                strWith = strWith & " SELECT vw_details.PT_NO,DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE,vw_details.MODULE moduleName, "
                strWith = strWith & " MODULENO,BILLNO,TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE,VSC_SLNOUNIQ,decode(vw_details.REFF_DOCODE,null,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE,INS_SLNO, "
                strWith = strWith & " BILLMODE,vw_details.VSC_SLNO,vw_details.VSD_DATE,vw_details.CU_CODE, "
                strWith = strWith & " decode( substr(sac_alias,length(sac_alias),1),'.',sac_alias,sac_Alias||'.') Sal , "
                strWith = strWith & " initcap(decode(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                strWith = strWith & " DECODE (decode(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX), 'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                strWith = strWith & " decode(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                strWith = strWith & " decode( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                strWith = strWith & " decode(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                strWith = strWith & " decode(vw_details.REFF_DOCODE,null,initcap(doctor.Doc_Name) ,(select initcap(REFDOCTOR.DOC_NAME) from REFDOCTOR where REFDOCTOR.DO_CODE in vw_details.REFF_DOCODE )) Doc_Name,"
                ' Both single-site sub-selects join TPAMASTER, so TPADesc is filled whenever the
                ' bill's scheme code has a master row, including for insurer bills.
                strWith = strWith & " vw_details.VSD_DATE VSD_DATE,ICD_MARKED,ICDCODES,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,NVL(TPAMASTER.TPA_NAME,'')TPADesc,nvl(TPAMASTER.TP_CODE,'')TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE,"
                strWith = strWith & " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID,NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID ,"
                strWith = strWith & " vw_details.FIRSTREVIEWDT,vw_details.SECREVIEWDT,NVL(vw_details.AUDITS,'N') AUDITS, vw_details.AUDITDT,vw_details.FIRSTREVIEWUSCODE,vw_details.SECREVIEWUSCODE,vw_details.AUDITUSCODE, "
                strWith = strWith & " vw_details.TPUPFIRSTREVIEWDT,vw_details.TPUPSECREVIEWDT,NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, vw_details.TPUPAUDITDT,vw_details.TPUPFIRSTREVIEWUSCODE,vw_details.TPUPSECREVIEWUSCODE,vw_details.TPUPAUDITUSCODE, "
                strWith = strWith & " (Select Users.USC_NAME FROM Users where Users.US_CODE = vw_details.FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                strWith = strWith & " (Select Users.USC_NAME  FROM Users where Users.US_CODE = vw_details.SECREVIEWUSCODE) SECREVIEWUSER,"
                strWith = strWith & " (Select Users.USC_NAME FROM Users where Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE) TPUPFIRSTREVIEWUSER, "
                strWith = strWith & " (Select Users.USC_NAME  FROM Users where Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE) TPUPSECREVIEWUSER,"
                strWith = strWith & "TOPUPBILL,TOPUPBILLINSSLNO,initcap(ptc_pttype)ptype,nvl(ClaimStatus,'N') status  "
                strWith = strWith & " FROM vw_details,Salutation,PATIENT,doctor,DiagnoLinkStatus,Insurancemaster,TPAMASTER,POLICYMASTER,speciality "
                strWith = strWith & " WHERE PATIENT.PT_NO(+)=vw_details.PT_NO "
                ' This fragment has no trailing space, and the next fragment begins with one,
                ' which keeps the SQL words apart. Remove neither space.
                strWith = strWith & " AND vw_details.DO_CODE=doctor.DO_CODE"
                strWith = strWith & " AND Salutation.SA_CODE(+) = vw_details.SAlCODE "
                ' The first single-site sub-select takes every bill without a VSC_SLNO, whatever
                ' its scheme or insurer. The central query splits these bills three ways.
                strWith = strWith & " AND vw_details.VSC_SLNO IS NULL "
                strWith = strWith & " AND vw_details.MODULE=DIAGNOLINKSTATUS.MODULE(+) "
                strWith = strWith & " AND vw_details.MODULENO=DIAGNOLINKSTATUS.MODULESLNO(+) "
                strWith = strWith & " AND vw_details.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                strWith = strWith & " AND vw_details.TP_CODE = TPAMASTER.TP_CODE(+) "
                strWith = strWith & " AND vw_details.PO_CODE = POLICYMASTER.PO_CODE(+) "
                ' A bill with no IN_CODE never matches a policy row here, so its Policyname is
                ' NULL even when it carries a scheme.
                strWith = strWith & " AND vw_details.IN_CODE   = POLICYMASTER.IN_CODE(+) AND doctor.SP_CODE        = speciality.SP_CODE  "
                If DataType = "Pending" Then
                    strWith = strWith & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    strWith = strWith & " AND ICD_MARKED = 'Y' "
                Else
                    strWith = strWith & ""
                End If
                If spe.Length > 0 Then
                    ' In this path, spe and doc are bound once per sub-select, so a value for each
                    ' appears twice in the parameter list.
                    strWith = strWith & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    strWith = strWith & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If
                strWith = strWith & " UNION ALL "
                strWith = strWith & " SELECT vw_details.PT_NO,DECODE(vw_details.MODULE,'OPC','OP Bill','OPR','OP Bill','BIL','General Bill','PBL','Pharmacy Bill') MODULE,vw_details.MODULE moduleName,"
                strWith = strWith & " MODULENO,BILLNO,TO_CHAR(BILLDATE,'dd/mm/yyyy hh:mi:ss AM') BILLDATE,VSC_SLNOUNIQ,decode(vw_details.REFF_DOCODE,null,vw_details.DO_CODE,vw_details.REFF_DOCODE)DO_CODE,INS_SLNO, "
                strWith = strWith & " BILLMODE,vw_details.VSC_SLNO,vw_details.VSD_DATE,vw_details.CU_CODE, "
                strWith = strWith & " decode( substr(sac_alias,length(sac_alias),1),'.',sac_alias,sac_Alias||'.') Sal , "
                strWith = strWith & " initcap(decode(vw_details.PT_NO,'',vw_details.PTNAME ,PATIENT.PTC_PTNAME))PTC_PTNAME, "
                strWith = strWith & " DECODE (decode(vw_details.PT_NO,'',vw_details.GENDER,PATIENT. PTC_SEX),'M', 'Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
                strWith = strWith & " decode(vw_details.PT_NO,'',vw_details.Yage,PATIENT. PTN_YEARAGE) AGE, "
                strWith = strWith & " decode( vw_details.PT_NO,'',vw_details.Mage,PATIENT.PTN_MONTHAGE) MAGE, "
                strWith = strWith & " decode(vw_details.PT_NO,'',vw_details.Dage,PATIENT. PTN_DAYAGE) DAGE, "
                strWith = strWith & " decode(vw_details.REFF_DOCODE,null,initcap(doctor.Doc_Name) ,(select initcap(REFDOCTOR.DOC_NAME) from REFDOCTOR where REFDOCTOR.DO_CODE in vw_details.REFF_DOCODE )) Doc_Name,vw_details.VSD_DATE VSD_DATE,ICD_MARKED,ICDCODES,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,"
                strWith = strWith & "NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,NVL(TPAMASTER.TPA_NAME,'') TPADesc,nvl(TPAMASTER.TP_CODE,'')TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE,NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(INSURANCEMASTER.INC_PAYERID,'') PayerID,NVL(INSURANCEMASTER.INC_RECEIVERID,'') ReceiverID ,"
                strWith = strWith & " vw_details.FIRSTREVIEWDT,vw_details.SECREVIEWDT,NVL(vw_details.AUDITS,'N') AUDITS, vw_details.AUDITDT,vw_details.FIRSTREVIEWUSCODE,vw_details.SECREVIEWUSCODE,vw_details.AUDITUSCODE, "
                strWith = strWith & " vw_details.TPUPFIRSTREVIEWDT,vw_details.TPUPSECREVIEWDT,NVL(vw_details.TPUPAUDITS,'N') TPUPAUDITS, vw_details.TPUPAUDITDT,vw_details.TPUPFIRSTREVIEWUSCODE,vw_details.TPUPSECREVIEWUSCODE,vw_details.TPUPAUDITUSCODE, "
                strWith = strWith & " (Select Users.USC_NAME FROM Users where Users.US_CODE = vw_details.FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                strWith = strWith & " (Select Users.USC_NAME  FROM Users where Users.US_CODE = vw_details.SECREVIEWUSCODE) SECREVIEWUSER,"
                strWith = strWith & " (Select Users.USC_NAME FROM Users where Users.US_CODE = vw_details.TPUPFIRSTREVIEWUSCODE) TPUPFIRSTREVIEWUSER, "
                strWith = strWith & " (Select Users.USC_NAME  FROM Users where Users.US_CODE = vw_details.TPUPSECREVIEWUSCODE) TPUPSECREVIEWUSER,"
                strWith = strWith & "TOPUPBILL,TOPUPBILLINSSLNO,initcap(ptc_pttype)ptype,nvl(ClaimStatus,'N') status  "
                strWith = strWith & " FROM vw_details,Salutation,PATIENT,doctor,DiagnoLinkStatus,Insurancemaster,TPAMASTER,POLICYMASTER,speciality  "
                strWith = strWith & " WHERE PATIENT.PT_NO(+)=vw_details.PT_NO "
                strWith = strWith & " AND vw_details.DO_CODE=doctor.DO_CODE"
                strWith = strWith & " AND Salutation.SA_CODE(+) = vw_details.SAlCODE "
                ' The second single-site sub-select takes every bill with a VSC_SLNO and finds its
                ' status by VSC_SLNO and doctor, as the central query does.
                strWith = strWith & " AND vw_details.VSC_SLNO IS NOT NULL "
                strWith = strWith & " AND vw_details.VSC_SLNO=DIAGNOLINKSTATUS.VSC_SLNO(+) "
                strWith = strWith & " AND vw_details.DO_CODE=DIAGNOLINKSTATUS.do_code(+) "
                strWith = strWith & " AND vw_details.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                strWith = strWith & " AND vw_details.TP_CODE = TPAMASTER.TP_CODE(+) "
                strWith = strWith & " AND vw_details.PO_CODE = POLICYMASTER.PO_CODE(+) "
                ' The policy join stays outer here, so VSC_SLNO bills are kept even without a
                ' policy row, unlike the central query's last two sub-selects.
                strWith = strWith & " AND vw_details.IN_CODE = POLICYMASTER.IN_CODE(+)  AND doctor.SP_CODE                     = speciality.SP_CODE "
                If DataType = "Pending" Then
                    strWith = strWith & " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    strWith = strWith & " AND ICD_MARKED = 'Y' "
                Else
                    strWith = strWith & ""
                End If
                If spe.Length > 0 Then
                    strWith = strWith & " AND speciality.sp_code = " & addParam(spe) & " "
                End If
                If doc.Length > 0 Then
                    strWith = strWith & " AND doctor.DO_CODE = " & addParam(doc) & " "
                End If
                ' Placed after the last sub-select, this ORDER BY sorts the whole union. Its
                ' leading space keeps it apart from any filter text appended just before.
                strWith = strWith & " order by pt_no,billno"
                cmdGetTrans.CommandText = strWith
            End If

            ' Load reads every row before the reader closes, so the table stays usable after
            ' the connection is disposed in Finally.
            Using resader As OleDbDataReader = cmdGetTrans.ExecuteReader()
                ' Load builds the table's columns from the reader's schema, so the DataTable
                ' column names are the aliases given in the first SELECT.
                dt.Load(resader)

            End Using
            ' Returning from inside Try still runs Finally, so the command and connection are
            ' disposed before the caller receives the table.
            Return dt
        Catch ex As Exception
            ' The log entry names the declaring class and method through reflection, adds the
            ' exception message and the request's raw URL, and passes the exception object to
            ' SaveTextToFile as well.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns Nothing, while a query that matches no bills returns an empty
            ' DataTable. Callers use that difference to tell an error from an empty result.
            Return Nothing
        Finally
            ' Disposing the connection also closes it, whether the query succeeded or failed.
            cmdGetTrans.Dispose()
            OleDbconn.Dispose()
        End Try

    End Function
#End Region

End Class
