' Handles issuing pharmacy items to patients. It reads a patient's insurance, scheme and credit
' details, generates issue numbers and lists issued bills and their lines. It also cancels whole
' bills or single items while keeping bill totals and inpatient credit usage in step. Every public
' method opens its own OleDb connection from AppSettings, runs Oracle SQL through one reused
' command, disposes both in Finally, and on failure writes a log line with the current request's
' RawUrl through AppSettings.SaveTextToFile, then returns Nothing, 0 or the text "Nothing" instead
' of throwing. Parameters are positional '?' marks bound by SetParameters or AddParameter, so
' value order must follow the order of the marks in the SQL text. UpdateIssueToPatient hands over
' to DeleteIssueToPatient when its list covers the whole bill, and both write inside a transaction
' that is rolled back on error.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Public Class IPIssuetoPatientsDAL


    Private _genFun As New ClassDbFunctions

    ''' <summary>
    ''' Builds one row of billing context for a patient. The admission or visit gives the insurance
    ''' serial and scheme code, and each later lookup is keyed on a value found earlier, so the
    ''' steps cannot be reordered. An empty IpNo selects the visit path keyed on sVscslno, which
    ''' gives outpatient copayment and credit data; any other IpNo selects the admission path.
    ''' Missing links leave later columns empty rather than failing, except where noted below. On
    ''' success the table holds exactly one row; on any error the result is Nothing.
    ''' </summary>
    Public Function GetIsuranceDataDetails(ByVal IpNo As String, Optional ByVal sVscslno As String = "") As DataTable
        Dim dt As DataTable = New DataTable
        ' Columns added by name alone default to String, so every value copied in below is stored
        ' as text, and an unassigned column stays DBNull.
        dt.Columns.Add("INS_SLNO")
        dt.Columns.Add("SC_CODE")
        dt.Columns.Add("SCC_DESC")
        dt.Columns.Add("IN_CODE")
        dt.Columns.Add("INC_DESC")
        dt.Columns.Add("CU_CODE")
        dt.Columns.Add("CUC_NAME")
        dt.Columns.Add("PHIP_COPAYMENTPER")
        dt.Columns.Add("IP_COPERBASEDON")
        dt.Columns.Add("CREDLIMIT")
        dt.Columns.Add("CREDGIVEN")
        dt.Columns.Add("INC_USED")
        dt.Columns.Add("SCC_PHDACODE")
        dt.Columns.Add("SCC_PHDCCODE")
        dt.Columns.Add("DAC_DESC")
        dt.Columns.Add("DCC_DESC")


        Dim dbtable As DataTable = New DataTable
        Dim appset As New AppSettings
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmdText As String = ""
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            ' The row is filled step by step and only added to dt at the end, so a failure
            ' part-way returns Nothing rather than a half-filled table.
            Dim r As DataRow = dt.NewRow


            ' Both branches return INS_SLNO and SC_CODE, so the copying below does not depend on
            ' the path: the visit path reads Visitkey by visit serial, the admission path reads
            ' IPADMISS by IP number.
            If IpNo = "" Then
                cmdText = "Select Ins_Slno,Sc_Code "
                cmdText += "From Visitkey "
                cmdText += "Where Vsc_Slno = ?  "
                SetParameters(cmd, sVscslno)
            Else
                cmdText = " SELECT INS_SLNO , SC_CODE "
                cmdText += "  FROM  IPADMISS  "
                cmdText += "  WHERE IP_NO=?  "
                SetParameters(cmd, IpNo)
            End If

            cmd.CommandText = cmdText
            ' dbtable is reused for every multi-column query. Clearing its rows before each Load
            ' keeps Rows(0) pointing at the current result, while columns from earlier queries
            ' stay in the schema and are simply DBNull in new rows.
            dbtable.Rows.Clear()
            Dim patinscode As String
            Dim IncName As String
            Dim custcode, cusname As String

            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dbtable.Load(DtrReader)
            End Using
            ' With no admission or visit row both fields stay DBNull, whose ToString is an empty
            ' string, so the scheme, insurance and customer lookups below are all skipped.
            If dbtable.Rows.Count > 0 Then
                r("INS_SLNO") = dbtable.Rows(0)("INS_SLNO")
                r("SC_CODE") = dbtable.Rows(0)("SC_CODE")
            End If

            Dim ins_slno As String = ""

            If r("SC_CODE").ToString().Trim() <> "" Then
                ' The (+) marks are Oracle outer joins: the scheme row is found even when it has
                ' no discount authority or category, and those descriptions then come back NULL.
                cmdText = "SELECT SCC_DESC,SCC_PHDACODE,scc_Phdccode,DISCOUNTAUTHORITY.DAC_DESC,DISCOUNTCATEGORY.DCC_DESC "
                cmdText += " FROM  SCHEMEMAST,DISCOUNTAUTHORITY,DISCOUNTCATEGORY WHERE "
                cmdText += " SCC_PHDACODE=DISCOUNTAUTHORITY.DA_CODE(+) and scc_Phdccode=DISCOUNTCATEGORY.DC_CODE(+) and"
                cmdText += " SC_CODE=?"
                cmd.CommandText = cmdText
                SetParameters(cmd, r("SC_CODE").ToString())
                dbtable.Rows.Clear()
                Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                    dbtable.Load(DtrReader)
                End Using
                If dbtable.Rows.Count > 0 Then
                    r("SCC_DESC") = dbtable.Rows(0)("SCC_DESC")
                    r("SCC_PHDACODE") = dbtable.Rows(0)("SCC_PHDACODE")
                    r("SCC_PHDCCODE") = dbtable.Rows(0)("scc_Phdccode")
                    r("DAC_DESC") = dbtable.Rows(0)("DAC_DESC")
                    r("DCC_DESC") = dbtable.Rows(0)("DCC_DESC")
                End If
            End If

            patinscode = ""

            If r("INS_SLNO").ToString().Trim() <> "" Then
                cmdText = "SELECT IN_CODE FROM  PATINSURANCE WHERE INS_SLNO=?"
                cmd.CommandText = cmdText
                SetParameters(cmd, r("INS_SLNO").ToString())
                ' ExecuteScalar yields Nothing when no PATINSURANCE row matches, and ToString on
                ' it raises an exception that ends the method in the Catch with Nothing; the
                ' lookups below use Convert.ToString, which turns Nothing into an empty string
                ' instead.
                patinscode = cmd.ExecuteScalar.ToString()
            End If
            r("IN_CODE") = patinscode.Trim()
            IncName = ""
            If patinscode.ToString().Trim() <> "" Then
                cmdText = "SELECT INC_DESC FROM  INSURANCEMASTER WHERE IN_CODE=?"
                cmd.CommandText = cmdText
                SetParameters(cmd, patinscode.ToString())
                ' Convert.ToString turns a missing INSURANCEMASTER row into an empty string, so an
                ' unknown insurance code gives a blank description rather than an error.
                IncName = Convert.ToString(cmd.ExecuteScalar())
            End If

            r("INC_DESC") = IncName.Trim()

            ' Outpatient and inpatient copayment settings sit in different PATINSURANCE columns.
            ' Both queries alias them to PHIP_COPAYMENTPER and IP_COPERBASEDON so the copy below
            ' reads one set of names. NVL defaults the percentage to 0 and the basis to 'N'.
            If IpNo = "" Then
                cmdText = " SELECT NVL(PH_COPAYMENTPER,0) AS PHIP_COPAYMENTPER , NVL(OP_COPERBASEDON,'N') AS IP_COPERBASEDON "
                cmdText += "  FROM  PATINSURANCE  "
                cmdText += "  WHERE INS_SLNO=?  "
            Else
                cmdText = " SELECT NVL(PHIP_COPAYMENTPER,0) AS PHIP_COPAYMENTPER , NVL(IP_COPERBASEDON,'N') AS IP_COPERBASEDON "
                cmdText += "  FROM  PATINSURANCE  "
                cmdText += "  WHERE INS_SLNO=?  "
            End If


            cmd.CommandText = cmdText
            ' The raw row value is passed, so when no insurance serial was found DBNull is bound,
            ' no row matches, and both copayment columns remain DBNull.
            SetParameters(cmd, r("INS_SLNO"))
            dbtable.Rows.Clear()


            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dbtable.Load(DtrReader)
            End Using


            If dbtable.Rows.Count > 0 Then
                r("PHIP_COPAYMENTPER") = dbtable.Rows(0)("PHIP_COPAYMENTPER").ToString().Trim()
                r("IP_COPERBASEDON") = dbtable.Rows(0)("IP_COPERBASEDON").ToString().Trim()
            End If


            custcode = ""

            If r("INS_SLNO").ToString().Trim() <> "" Then
                ' The customer is reached through the insurance master by joining PATINSURANCE to
                ' INSURANCEMASTER on IN_CODE; Convert.ToString yields an empty code when either
                ' row is missing.
                cmdText = "SELECT CU_CODE  FROM  PATINSURANCE,INSURANCEMASTER WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE AND PATINSURANCE.INS_SLNO=?"

                cmd.CommandText = cmdText
                SetParameters(cmd, r("INS_SLNO").ToString())
                custcode = Convert.ToString(cmd.ExecuteScalar())
            End If
            r("CU_CODE") = custcode.Trim()
            cusname = ""
            If custcode.ToString().Trim() <> "" Then
                cmdText = "SELECT CUC_NAME  FROM  CUSTOMER WHERE CU_CODE=?"
                cmd.CommandText = cmdText
                SetParameters(cmd, custcode.ToString())
                ' As with the insurance code above, ToString on a missing CUSTOMER row throws, so
                ' the method ends in the Catch and returns Nothing.
                cusname = cmd.ExecuteScalar.ToString()
            End If
            r("CUC_NAME") = cusname.Trim()

            ' Visits take the credit limit from OPCREDITLIMIT through the visit's patient number,
            ' admissions from IPCREDITLIMIT by IP number. CREDIT_LIMIT has no NVL, so a NULL limit
            ' becomes an empty string, while a NULL given amount becomes 0.
            If IpNo = "" Then
                cmdText = " SELECT CREDIT_LIMIT , NVL (CREDIT_GIVEN , 0 ) AS CREDGIVEN "
                cmdText += "  FROM  OPCREDITLIMIT  "
                cmdText += "  WHERE Pt_No = (Select Pt_No From Visitkey Where Vsc_Slno = ?)  "
                SetParameters(cmd, sVscslno.ToString())
            Else
                cmdText = " SELECT CREDIT_LIMIT , NVL (CREDIT_GIVEN , 0 ) AS CREDGIVEN "
                cmdText += "  FROM  IPCREDITLIMIT  "
                cmdText += "  WHERE IP_NO=?  "
                SetParameters(cmd, IpNo.ToString())
            End If


            cmd.CommandText = cmdText
            dbtable.Rows.Clear()

            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dbtable.Load(DtrReader)
            End Using

            If dbtable.Rows.Count > 0 Then
                r("CREDLIMIT") = dbtable.Rows(0)("CREDIT_LIMIT").ToString().Trim()
                r("CREDGIVEN") = dbtable.Rows(0)("CREDGIVEN").ToString().Trim()
            Else
                r("CREDLIMIT") = ""
                r("CREDGIVEN") = ""
            End If

            dt.Rows.Add(r)
            GetIsuranceDataDetails = dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetIsuranceDataDetails = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the cess value configured in phaparam for one outlet, as text. A NULL setting
    ''' becomes 0 through NVL, and a DBNull scalar is mapped to "0". When the outlet has no phaparam
    ''' row, ExecuteScalar gives Nothing, which is not DBNull, so Nothing is returned.
    ''' GetMedcineCess reads the same setting as an Integer.
    ''' </summary>
    Public Function GetCessAmount(ByVal oucode As String) As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim dbtable As DataTable = New DataTable
        Dim cess As String = ""
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection

            cmdText = "  select nvl(PHAPARAM.PSN_CESS,0)PSN_CESS from phaparam where ou_code= ? "
            cmd.CommandText = cmdText
            SetParameters(cmd, oucode)
            If IsDBNull(cmd.ExecuteScalar()) <> True Then
                cess = cmd.ExecuteScalar()
            Else
                cess = "0"
            End If

            GetCessAmount = cess
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetCessAmount = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Produces the next issue number from the database function GEN_PHA_BILLNO, choosing the code
    ''' to number under from the outlet's phaparam setting. An empty sIpNo passes 'O' as the first
    ''' argument, and any IP number passes 'I'. Returns an empty string when the non-"P" path finds
    ''' no nursing-parameter code, and Nothing on error.
    ''' </summary>
    Public Function GenIssueNoForIssueToPatients(ByVal OuCode As String, Optional ByVal sIpNo As String = "") As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim billtype As String = ""
        Dim Cncode As String = ""
        Dim sBillNo As String = ""

        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection

            ' phc_billno decides whose sequence is used: "P" numbers under the outlet itself, any
            ' other value under the outlet's CN_PHCODE from NURSEPARAM.
            cmdText = "select NVL(phc_billno,'') As phc_billno from phaparam where ou_code = ?"
            cmd.CommandText = cmdText
            SetParameters(cmd, OuCode)
            billtype = cmd.ExecuteScalar()

            ' When the outlet's billing setting comes back empty, a phaparam row is inserted with
            ' psc_bltype 'O' or 'I' and the head-office code from Session("HoCode"), and the
            ' outlet is then numbered as a "P" outlet.
            If String.IsNullOrEmpty(billtype) Then
                cmdText = " insert into phaparam (ou_code, psc_bltype,PHC_MHCODE) values (?, " + If(sIpNo = "", "'O'", "'I'") + ",?) "
                cmd.CommandText = cmdText
                SetParameters(cmd, OuCode, HttpContext.Current.Session("HoCode"))
                Dim billpara As Integer = cmd.ExecuteNonQuery()
                billtype = "P"
            End If


            If Not String.IsNullOrEmpty(billtype) Then
                If billtype = "P" Then
                    ' The 'O'/'I' flag and 'N' are literals fixed by the code, while the outlet
                    ' and bill type are bound parameters; selecting from DUAL returns the
                    ' function's single result.
                    cmdText = "SELECT GEN_PHA_BILLNO(" & If(sIpNo = "", "'O'", "'I'") & ",'N',?,?) FROM DUAL"
                    cmd.CommandText = cmdText
                    SetParameters(cmd, OuCode, billtype)
                    sBillNo = cmd.ExecuteScalar()
                Else
                    ' Non-"P" outlets number under their nursing-parameter code, with the bill
                    ' type still passed as the second bound value.
                    cmdText = "SELECT CN_PHCODE FROM NURSEPARAM WHERE OU_CODE=?"
                    cmd.CommandText = cmdText
                    SetParameters(cmd, OuCode)
                    Cncode = cmd.ExecuteScalar()
                    ' If NURSEPARAM has no code for the outlet, no number is generated and sBillNo
                    ' stays empty.
                    If Not String.IsNullOrEmpty(Cncode) Then
                        cmdText = "SELECT GEN_PHA_BILLNO(" & If(sIpNo = "", "'O'", "'I'") & ",'N',?,?) FROM DUAL"
                        cmd.CommandText = cmdText
                        SetParameters(cmd, Cncode, billtype)
                        sBillNo = cmd.ExecuteScalar()
                    End If
                End If

            End If

            GenIssueNoForIssueToPatients = sBillNo
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GenIssueNoForIssueToPatients = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the issue bills that are not cancelled, newest bill number first. Surgery, discount
    ''' authority and category, doctor, issuing user and cancelling user names are joined in through
    ''' Oracle outer joins, so missing codes still return the bill. The SQL text and its parameters
    ''' are built together with AddParameter, so each appended condition and its value must stay
    ''' paired in the same order.
    ''' </summary>
    Public Function GetMasterData(ByVal IP_No As String, ByVal OutletCode As Object, Optional sShowAllOutlet As String = "", Optional ByVal sPtno As String = "") As DataTable
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim dbtable As DataTable = New DataTable
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            ' Slno numbers rows by descending BM_NO, so 1 is the highest bill number, matching the
            ' final ORDER BY.
            cmdText = "SELECT ROW_NUMBER() OVER(ORDER BY BM_NO DESC)Slno ,"
            cmdText += " BM_NO IssueNo,"
            cmdText += " TO_CHAR(BMD_DATE,'dd/MM/yyyy HH12:MI:SS AM') RequestDate,"
            cmdText += " BMC_SLNO ReqNo,"
            cmdText += " HOC_PTNAME PatientName,"
            cmdText += " IP_NO IpNumber,"
            cmdText += " BMC_ISSUEDPERSON issuedper,"
            cmdText += " BMC_SURGERY SurTypes,"
            cmdText += " PBILLMAST.SR_CODE SurCode,"
            cmdText += " SRC_DESC SURNAME,"
            cmdText += " PBILLMAST.DA_CODE DisAuthCode,"
            cmdText += " DAC_DESC DISAUTHNAME,"
            cmdText += " PBILLMAST.DC_CODE DisCategCode,"
            cmdText += " DCC_DESC DISCATEGORY, "
            cmdText += " PBILLMAST.DO_CODE, "
            cmdText += " DOCTOR.DOC_NAME, "
            ' BillRefund is 'Y' when any detail line of the bill has a returned quantity or loose
            ' count above zero; for example, two such lines give a count of 2, and DECODE maps
            ' every non-zero count to 'Y'.
            cmdText += " Decode((select count(*) from pbilldetl where bmc_slno=PBILLMAST.bmc_slno and (nvl(bdn_retqty,0)>0 or nvl(bdn_retlos,0)>0)),0,'N','Y') BillRefund,"
            cmdText += "  NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName,(select NVL(u.USC_REALNAME,u.USC_NAME) from users U where u.us_code=pbillmast.BMC_CANUSCODE) canceluser,OU_CODE  "
            cmdText += " FROM "
            cmdText += " PBILLMAST,"
            cmdText += " DISCOUNTAUTHORITY,"
            cmdText += " Surmast,"
            cmdText += " DISCOUNTCATEGORY, "
            cmdText += " DOCTOR,USERS "

            cmdText += " WHERE "
            cmdText += " PBILLMAST.DA_CODE  =DISCOUNTAUTHORITY.DA_CODE(+)"
            cmdText += " AND PBILLMAST.DC_CODE=DISCOUNTCATEGORY.DC_CODE(+)"
            cmdText += " AND PBILLMAST.SR_CODE=Surmast.SR_CODE(+)"
            cmdText += " AND PBILLMAST.DO_CODE=DOCTOR.DO_CODE(+)"
            cmdText += " AND	PBILLMAST.US_CODE=USERS.US_CODE(+)"
            ' IP_No takes precedence. sPtno is used only when no IP number is given, and it also
            ' restricts the list to Bmc_Cacr 'O'. With neither, bills of every patient at the
            ' chosen outlets are listed.
            If IP_No <> "" Then
                cmdText += " AND IP_NO            =?"
                AddParameter(cmd, IP_No)
            ElseIf sPtno <> "" Then
                cmdText += " And Pt_No = ?"
                AddParameter(cmd, sPtno)
                cmdText += " And Bmc_Cacr = 'O' "
            End If

            ' sShowAllOutlet "Y" widens the list to every outlet whose OUC_TYPE is 'N' and binds
            ' no outlet value; any other value binds OutletCode after the patient value, matching
            ' the order of the marks.
            If sShowAllOutlet = "Y" Then
                cmdText += " AND OU_CODE in (select OU_CODE from outlet where OUC_TYPE='N')"
            Else
                cmdText += " AND OU_CODE          =?"
                AddParameter(cmd, OutletCode)
            End If

            cmdText += " AND BMC_CANCEL       ='N'"
            cmdText += " ORDER BY BM_NO DESC  "

            cmd.CommandText = cmdText
            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dbtable.Load(DtrReader)
            End Using
            GetMasterData = dbtable
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetMasterData = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the live, not cancelled, detail lines of one issue bill identified by outlet, bill
    ''' number and request serial. Each line comes with the item description, original MRP from
    ''' MEDDESC, cess figures from the bill header, the tax description and the stock now on hand
    ''' for the same batch.
    ''' </summary>
    Public Function GetChildDatas(ByVal ReqNo As String, ByVal Imno As String, ByVal OuCode As String) As DataTable
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim dbtable As DataTable = New DataTable
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection

            cmdText = " SELECT PBILLDETL.BMC_SLNO BmcSlno,  PBILLDETL.IT_CODE,ITC_DESC,PBILLDETL.ITC_DOCNO,TO_CHAR(PBILLDETL.ITD_DOCDT,'dd/MM/yyyy') ITD_DOCDT,PBILLDETL.ITC_DOCTYPE,PBILLDETL.ITN_PRATE,PBILLDETL.ITC_PURTYPE,"
            cmdText += "  PBILLDETL.ITN_MRP,PBILLDETL.ITN_ACTMRP,MEDDESC.ITN_ORIGINALMRP,PBILLDETL.ITC_MRPTYPE,PBILLDETL.ITN_STRIP,PBILLDETL.ITN_PACK,"
            cmdText += "  PBILLDETL.ITC_SLNO, PBILLDETL.MCC_STOCKABLE, PBILLDETL.MCC_BATCHRQD, PBILLDETL.ITC_BATCHNO, "
            cmdText += "  TO_CHAR(PBILLDETL.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE,PBILLDETL.BDN_QTY,PBILLDETL.BDN_LOOSE,PBILLDETL.BDN_QOH,PBILLDETL.BDN_AMOUNT,PBILLDETL.SU_CODE,"
            cmdText += "  PBILLDETL.TX_CODE,PBILLDETL.TX_CODE TaxCode,PBILLDETL.BMN_SALETAX TaxAmount,NVL(PBILLDETL.BDN_TOTTAXCR,0) CusPayTax,"
            cmdText += "  NVL(PBILLDETL.BDN_TOTTAXCH,0) PatPayTax,TXN_SALPER,nvl(PBILLDETL.PBN_CESSPER,0) TXN_CESSPER,nvl(PBILLDETL.PBN_CESSPER,0) CessPer ,"
            cmdText += "  PBILLDETL.TXN_SALPER TaxPer,PBILLDETL.BMN_DISAMT,PBILLDETL.BMN_DISPER,PBILLMAST.BMN_CESSCH cessCh,PBILLMAST.BMN_CESSCR cessCr,"
            cmdText += "  PBILLDETL.RPN_COPAYMENTPER,PBILLDETL.RPN_COPAYMENT,PBILLDETL.PBC_ITC_BREAKABLE,PBILLDETL.PBN_ITN_BREAKQTY,PBILLDETL.BMN_SALETAX,PBILLDETL.BMN_CESS,PBILLDETL.BDC_DRGCODE, "
            ' ItemRefund is 'Y' when either the returned quantity or the returned loose count is
            ' non-zero: bdn_retqty 0 with bdn_retlos 2 reaches the inner DECODE and gives 'Y',
            ' while 0 and 0 give 'N'.
            cmdText += "  Decode(nvl(PBILLDETL.bdn_retqty,0),0,decode(nvl(PBILLDETL.bdn_retlos,0),0,'N','Y'),'Y') ItemRefund,NVL(PBILLDETL.RPC_SCHEME,'N') RPC_SCHEME,BMN_CESS CessAmount, "
            ' ActQty and ActLoose read current stock from PHAMEDSTOCK for the line's item,
            ' document, serial and batch at the given outlet; each subquery carries its own
            ' outlet, bill and request marks.
            cmdText += "  (SELECT PHAMEDSTOCK.ITN_QTY  FROM PHAMEDSTOCK WHERE PHAMEDSTOCK.ITC_SLNO=PBILLDETL.ITC_SLNO AND PHAMEDSTOCK.ITC_DOCNO =PBILLDETL.ITC_DOCNO AND PHAMEDSTOCK.IT_CODE=PBILLDETL.IT_CODE AND PHAMEDSTOCK.ITC_BATCHNO=PBILLDETL.ITC_BATCHNO AND PHAMEDSTOCK.OU_CODE=? AND  PBILLDETL.BM_NO=? AND PBILLDETL.BMC_SLNO=?)  ActQty, "
            cmdText += "  (SELECT PHAMEDSTOCK.ITN_LOOSE  FROM PHAMEDSTOCK WHERE PHAMEDSTOCK.ITC_SLNO=PBILLDETL.ITC_SLNO AND PHAMEDSTOCK.ITC_DOCNO =PBILLDETL.ITC_DOCNO AND PHAMEDSTOCK.IT_CODE=PBILLDETL.IT_CODE AND PHAMEDSTOCK.ITC_BATCHNO=PBILLDETL.ITC_BATCHNO AND PHAMEDSTOCK.OU_CODE=? AND  PBILLDETL.BM_NO=? AND PBILLDETL.BMC_SLNO=?)  ActLoose ,"
            cmdText += "  (SELECT TAX.TXC_DESC  FROM TAX  WHERE TAX.TX_CODE =PBILLDETL.TX_CODE)  TaxDesc,PBILLDETL.PBC_ACTTXCODE ActTaxcode "
            cmdText += "  FROM  PBILLDETL,MEDDESC,PBILLMAST  "
            cmdText += "  WHERE  PBILLDETL.OU_CODE=? AND PBILLDETL.BM_NO=? AND PBILLDETL.BMC_SLNO=? and PBILLDETL.BMC_SLNO=PBILLMAST.BMC_SLNO AND PBILLDETL.IT_CODE=MEDDESC.IT_CODE AND NVL(PBILLDETL.BDC_CANCEL,'N') = 'N' "

            cmd.CommandText = cmdText
            ' Nine values for nine marks: the (OuCode, Imno, ReqNo) triple is repeated for the
            ' ActQty subquery, the ActLoose subquery and the main WHERE, in the order the marks
            ' appear.
            SetParameters(cmd, OuCode, Imno, ReqNo, OuCode, Imno, ReqNo, OuCode, Imno, ReqNo)
            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dbtable.Load(DtrReader)
            End Using
            GetChildDatas = dbtable
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetChildDatas = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels a whole issue bill in one transaction. It refuses when any live line has returns,
    ''' gives the bill's credit back to the inpatient credit limit and flags the header and lines as
    ''' cancelled. It then runs the discount and process-date database routines and writes an audit
    ''' row. Returns the text "Refund", "True" or "Nothing", not a Boolean.
    ''' </summary>
    Public Function DeleteIssueToPatient(ByVal ReqNo As String, ByVal BmNo As String, ByVal OuCode As String, ByVal UsCode As String, Optional ByVal crdLmtPntNo As String = "", Optional remarks As String = "") As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction
        Dim cmdtext As String = ""


        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            trans = connnection.BeginTransaction
            cmd.Transaction = trans
            Dim bdcount As Integer
            ' Any live line with a returned quantity or loose count above zero blocks the
            ' cancellation.
            cmdtext = "select count(*) from pbilldetl where BMC_SLNO=? AND BM_NO=? AND OU_CODE=? and Nvl(BDC_CANCEL,'N')='N' and (bdn_retqty>0 or bdn_retlos>0) "
            cmd.CommandText = cmdtext
            SetParameters(cmd, ReqNo, BmNo, OuCode)
            bdcount = cmd.ExecuteScalar()

            ' Leaving before any write means the open transaction holds nothing, and the Finally
            ' disposes the connection without a commit.
            If bdcount > 0 Then
                DeleteIssueToPatient = "Refund"
                Exit Function
            End If
            'CREDIT CANCEL
            Dim bmcredit As Double = 0.0
            Dim ipno As String = ""
            Dim dtcredit As New DataTable
            ' Only request serial and bill number key this read; NVL turns a NULL credit into 0.
            cmdtext = "SELECT NVL(BMN_CREDIT,0) As BMN_CREDIT,IP_NO FROM PBILLMAST WHERE BMC_SLNO=? AND BM_NO=? "
            cmd.CommandText = cmdtext
            SetParameters(cmd, ReqNo, BmNo)
            Using dtrReader As OleDbDataReader = cmd.ExecuteReader
                dtcredit.Load(dtrReader)
            End Using

            If Not IsNothing(dtcredit) AndAlso dtcredit.Rows.Count > 0 Then
                ' A bill with no IP number skips the credit adjustment below.
                ipno = If(IsDBNull(dtcredit.Rows(0)("IP_NO")), "", dtcredit.Rows(0)("IP_NO").TRIM())
                bmcredit = IIf(IsDBNull(dtcredit.Rows(0)("BMN_CREDIT")), 0, dtcredit.Rows(0)("BMN_CREDIT"))

                If ipno.Length > 0 Then

                    Dim usedamt As Double = 0.0
                    Dim decCnt As Integer = 0
                    Dim dtcredit1 As New DataTable
                    Dim Objservice As New ServiceEntryDAL
                    ' ServiceEntryDAL.CheckCreditLimit supplies CREDIT_LIMIT, CREDIT_GIVEN and
                    ' HON_DECIMAL for the admission; only limits above zero are adjusted.
                    dtcredit1 = Objservice.CheckCreditLimit(ipno.Trim)


                    If Not IsNothing(dtcredit1) AndAlso dtcredit1.Rows.Count > 0 Then
                        If dtcredit1.Rows(0)("CREDIT_LIMIT") > 0 Then
                            ' Decimal places come from HON_DECIMAL but never exceed 3: a setting
                            ' of 4 gives 3, while 2 stays 2.
                            decCnt = Val(If(dtcredit1.Rows(0)("HON_DECIMAL") > 2, 3, dtcredit1.Rows(0)("HON_DECIMAL")))
                            ' The bill's credit is taken back out of the amount already given:
                            ' 1500.40 given and a bill credit of 200.25 leave 1300.15, rounded to
                            ' the decimal places above.
                            usedamt = dtcredit1.Rows(0)("CREDIT_GIVEN") - bmcredit
                            usedamt = System.Math.Round(Convert.ToDecimal(usedamt), decCnt)
                            cmdtext = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN='" & usedamt & "' WHERE IP_NO=? "
                            cmd.CommandText = cmdtext
                            SetParameters(cmd, ipno)
                            Dim rowAt As Integer = cmd.ExecuteNonQuery
                            ' An update that touches no row raises an error, so the whole
                            ' cancellation rolls back instead of leaving the credit unadjusted.
                            If rowAt = 0 Then
                                Throw New Exception("NO ROW UPDATED. " & cmdtext)
                            End If
                        End If
                    End If
                End If
            End If

            ' The header is marked cancelled with the database time and the cancelling user;
            ' GetMasterData lists only headers still at 'N'.
            cmdtext = "UPDATE PBILLMAST "
            cmdtext += "SET BMC_CANCEL='Y',"
            cmdtext += "BMD_CANDATE=SYSDATE,BMC_CANUSCODE=? "
            cmdtext += "WHERE BMC_SLNO=? AND BM_NO=? AND OU_CODE=?"
            cmd.CommandText = cmdtext
            SetParameters(cmd, UsCode, ReqNo, BmNo, OuCode)
            Dim i As Integer = cmd.ExecuteNonQuery()
            ' Every line of the bill is flagged, keyed on request serial and bill number only.
            cmdtext = "UPDATE PBILLDETL "
            cmdtext += "SET BDC_CANCEL='Y' "
            cmdtext += "WHERE BMC_SLNO=? AND BM_NO=?"
            cmd.CommandText = cmdtext
            SetParameters(cmd, ReqNo, BmNo)
            Dim j As Integer = cmd.ExecuteNonQuery()

            ' When a patient number is given, the bill's discount is passed to DISC_CHECK with
            ' today's date; its result goes into a PL/SQL local and is not used here.
            If crdLmtPntNo <> "" Then
                cmdtext = "SELECT NVL(BMN_DISAMT,0)As BMN_DISAMT FROM PBILLMAST WHERE BMC_SLNO=? AND BM_NO=? "
                cmd.CommandText = cmdtext
                SetParameters(cmd, ReqNo, BmNo)
                ' Assigning to Integer rounds the discount to the nearest whole number with ties
                ' to even, and any non-zero Integer counts as True: 12.5 gives 12, while 0.4 gives
                ' 0 and skips the call.
                Dim billdiscount As Integer = cmd.ExecuteScalar()
                If billdiscount Then
                    cmdtext = " declare"
                    cmdtext += "  result number;"
                    cmdtext += "  begin"
                    ' The amount and date are written into the PL/SQL text; the date is formatted
                    ' with the invariant culture and read back with the same dd/MM/yyyy mask in
                    ' TO_DATE.
                    cmdtext += "  result := DISC_CHECK(?," & billdiscount & ",0,to_date('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy'));"
                    cmdtext += "  end;"
                    cmd.CommandText = cmdtext
                    SetParameters(cmd, crdLmtPntNo)
                    Dim chkout As String = cmd.ExecuteNonQuery
                End If
            End If
            ' OUT_MED_PROCESSDATE is called with the current database time and the outlet, inside
            ' the same transaction as the cancellation.
            cmdtext = "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?); END;"
            cmd.CommandText = cmdtext
            SetParameters(cmd, OuCode)
            Dim obj As Integer = cmd.ExecuteNonQuery()

            ' The audit row records module 'NS', type 'ISSUETOPATIENT' and action 'C'.
            cmdtext = " INSERT INTO APPLOG ( "
            cmdtext += "   APC_MODULE, APD_DATE,  "
            cmdtext += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            cmdtext += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            cmdtext += "   PT_NO, US_CODE, APC_REASON,APC_MACHINE,  "
            cmdtext += "   DA_CODE)  "
            cmdtext += "VALUES ("
            cmdtext += " 'NS', "
            cmdtext += " SYSDATE , "
            cmdtext += " ?, "
            cmdtext += " SYSDATE , "
            cmdtext += " 'ISSUETOPATIENT', "
            cmdtext += " '', "
            cmdtext += " 'C', "
            cmdtext += " 'CANCEL BILLING ' || ?, "
            cmdtext += " ?, "
            cmdtext += " ? , "
            cmdtext += " ?, "
            cmdtext += " ?, "
            cmdtext += " ' ') "
            cmd.CommandText = cmdtext
            ' Bound in mark order: the request serial as document number, the patient number
            ' appended to 'CANCEL BILLING ' and again as PT_NO, the user, the first 50 characters
            ' of the remarks as reason, and the client address as machine.
            SetParameters(cmd, ReqNo, crdLmtPntNo, crdLmtPntNo, UsCode, Left(remarks, 50), appset.GetClientIPAddress)
            cmd.ExecuteNonQuery()

            trans.Commit()
            connnection.Close()

            DeleteIssueToPatient = "True"
        Catch ex As Exception
            ' trans is Nothing when opening the connection or starting the transaction failed, so
            ' the rollback is guarded.
            If trans IsNot Nothing Then trans.Rollback()
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The string "Nothing" is returned, so callers test for that text rather than for a
            ' Nothing reference.
            DeleteIssueToPatient = "Nothing"
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the outlet's CN_PHCODE from NURSEPARAM, the same code GenIssueNoForIssueToPatients
    ''' numbers under for non-"P" outlets. A NULL code gives an empty string; a missing row gives
    ''' Nothing.
    ''' </summary>
    Public Function GetPCCntrCode(ByVal OuCode As String) As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim cmdResult As String = ""
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection

            cmdText = "SELECT CN_PHCODE FROM NURSEPARAM WHERE OU_CODE=?"
            cmd.CommandText = cmdText
            SetParameters(cmd, OuCode)
            If IsDBNull(cmd.ExecuteScalar()) <> True Then
                cmdResult = cmd.ExecuteScalar()
            Else
                cmdResult = ""
            End If
            Return cmdResult
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the same phaparam cess setting as GetCessAmount but returns it as an Integer.
    ''' </summary>
    Public Function GetMedcineCess(ByVal OuCode As String) As Integer
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim cessperc As Integer
        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection

            cmdText = "SELECT NVL (psn_cess, 0) "
            cmdText += "  FROM phaparam "
            cmdText += " WHERE ou_code =? "

            cmd.CommandText = cmdText
            SetParameters(cmd, OuCode)
            Dim cess As String = cmd.ExecuteScalar.ToString()
            ' The text is converted by VB's String-to-Integer rules, which round fractions to the
            ' nearest whole number with ties to even: "2.5" gives 2 and "3.5" gives 4.
            cessperc = cess

            Return cessperc
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Return Nothing from an Integer function yields 0, so an error reads the same as a
            ' zero cess.
            Return Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scheme's settings for one item under one hospital code and scheme: status,
    ''' discount percentages, approval flag and copayment percentages. An empty table means the item
    ''' has no scheme entry.
    ''' </summary>
    Public Function GetSchemeCopay(ByVal mhcode As String, ByVal sccode As String, ByVal itcode As String) As DataTable
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdTextCombo As String = ""
        Dim dbtable As DataTable = New DataTable
        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection

            cmdTextCombo = " select nvl(sc_status,'')sc_status , nvl(SC_DISCPER,'0')SC_DISCPER ,nvl(SMN_IPDISPER,'0')SMN_IPDISPER, "
            ' DISPER prefers the inpatient discount and falls back to the scheme discount when the
            ' inpatient one is 0 or NULL: SMN_IPDISPER 5 gives 5, while SMN_IPDISPER 0 with
            ' SC_DISCPER 10 gives 10.
            cmdTextCombo += " decode(nvl(SMN_IPDISPER,0),0,SC_DISCPER,SMN_IPDISPER) DISPER, "
            cmdTextCombo += " nvl(INS_APPROVALREQ,'N')INS_APPROVALREQ,nvl(SMN_COPAYPER,'0')SMN_COPAYPER ,nvl(SMN_IPCOPAYPER,'0')SMN_IPCOPAYPER "
            cmdTextCombo += "from schememedicine where SCC_MHCODE =? "
            cmdTextCombo += "AND SC_CODE =? and it_code = ? "

            cmd.CommandText = cmdTextCombo
            SetParameters(cmd, mhcode, sccode, itcode)
            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dbtable.Load(DtrReader)
            End Using
            connnection.Close()

            GetSchemeCopay = dbtable
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSchemeCopay = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the stock rows of an item at an outlet that have a positive quantity or loose count;
    ''' 0 means nothing is available, and 0 is also returned on error.
    ''' </summary>
    Public Function CheckMedicineValidation(ByVal oucode As String, ByVal itcode As String) As Integer
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim dbtable As DataTable = New DataTable
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            cmdText = "select count(*) from phamedstock where (PHAMEDSTOCK.ITN_QTY > 0 or phamedstock.itn_loose > 0) "
            cmdText += " AND  phamedstock.ou_code = ? AND "
            cmdText += " phamedstock.it_code = ?"
            cmd.CommandText = cmdText
            SetParameters(cmd, oucode, itcode)
            CheckMedicineValidation = IIf(cmd.ExecuteScalar() <> Nothing, cmd.ExecuteScalar(), 0)
            connnection.Close()
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            CheckMedicineValidation = 0
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the outlet of the nursing station where an admitted patient's current bed lies. The
    ''' room allocation for the IP number that is occupied by the patient and not yet released leads
    ''' to the bed, and the bed leads to its nursing station. With no such allocation ExecuteScalar
    ''' gives Nothing; with several, the first row returned is used.
    ''' </summary>
    Public Function GetPatOucode(ByVal Ipno As String) As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Try

            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            cmdText = "select nurstation.OU_CODE "
            cmdText += " from nurstation, bed, rmall "
            cmdText += " where  rmall.ip_no=? and RMC_OCCUPBY='P' and rmaLL.RMC_RELESETYPE is null and rmall.bd_code=bed.bd_code and nurstation.ns_code=bed.ns_code"

            cmd.CommandText = cmdText
            SetParameters(cmd, Ipno)
            Dim outletcode As String = cmd.ExecuteScalar()
            GetPatOucode = outletcode
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPatOucode = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels single items of an issue bill and rebuilds the bill's totals from the lines that
    ''' remain, all in one transaction. Items marked Deleted are removed unless they have returns.
    ''' If the list has at least as many entries as the bill has live items, the whole bill is
    ''' cancelled through DeleteIssueToPatient instead. Returns "True", "ItmRefund", whatever
    ''' DeleteIssueToPatient returns, or Nothing on error.
    ''' </summary>
    Public Function UpdateIssueToPatient(ByVal IssuetoPatientDetl As List(Of IPIssuetoPatientsDto), ByVal Optional _BmcSlno As String = "", ByVal Optional BmNo As String = "", ByVal Optional Oucode As String = "", ByVal Optional UsCode As String = "", ByVal Optional crdLmtPntNo As String = "", ByVal Optional _decimalCnt As Integer = 2) As String
        Dim appset As New AppSettings
        Dim connnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As OleDbCommand = New OleDb.OleDbCommand
        Dim trans As OleDb.OleDbTransaction

        Dim cmdText As String = ""
        Dim dt As DataTable = New DataTable
        Dim dtsum As DataTable = New DataTable
        Dim bmCredittPayable As Double = 0
        Dim bmFinalPaybl As Double = 0
        Dim bmPayble As Double = 0
        Dim bmDisAmt As Double = 0
        Dim bmCreditpayable As Double = 0
        Dim bdAmt As Double
        Dim ptamt As Double = 0
        Dim billamt As Double
        Dim rowAffect As Integer
        Dim dontUpdate As Boolean = False
        Dim ans As String
        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            trans = connnection.BeginTransaction
            cmd.Transaction = trans


            Dim itcodeCnt As Integer = IssuetoPatientDetl.Count()
            Dim itcodeinDB As Integer

            cmdText = "select count(distinct(it_code)) from PBILLDETL where NVL(BDC_CANCEL,'N') = 'N' and BMC_SLNO = ? AND BM_NO=? AND OU_CODE=? "
            cmd.CommandText = cmdText
            SetParameters(cmd, _BmcSlno, BmNo, Oucode)
            itcodeinDB = Convert.ToInt32(cmd.ExecuteScalar())

            ' The list size, counting entries in any state, is compared with the distinct live
            ' item codes: 3 entries against 3 items cancels the whole bill, while 1 against 3
            ' takes the per-item path. DeleteIssueToPatient uses its own connection and
            ' transaction, and nothing has been written on this one yet.
            If itcodeCnt >= itcodeinDB Then
                Return DeleteIssueToPatient(_BmcSlno, BmNo, Oucode, UsCode, crdLmtPntNo)
            End If

            For Each item In IssuetoPatientDetl
                With item
                    ' Only entries flagged Deleted are acted on, and each uses the entry's own
                    ' BMC_SLNO rather than _BmcSlno.
                    If item.ListDbState = ListDbStateEnum.Deleted Then
                        Dim findSql As String = "select nvl(count(it_code),0) ReturnCnt from PBILLDETL where NVL(BDC_CANCEL,'N') = 'N' and BMC_SLNO = ?"
                        findSql = findSql + " AND   IT_CODE=?  and (Nvl(bdn_retqty,0)>0 or  Nvl(bdn_retlos,0)>0)"
                        cmd.CommandText = findSql
                        SetParameters(cmd, .BMC_SLNO, .IT_CODE)

                        ' The return check counts every live row of that item on the bill, so a
                        ' return against any batch keeps the whole item; such items are skipped
                        ' without a message.
                        If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                            ' All rows for the item are deleted outright rather than flagged
                            ' cancelled, covering every batch it was issued from.
                            cmdText = "Delete from PBILLDETL  "
                            cmdText += " WHERE BMC_SLNO=? "
                            cmdText += " AND IT_CODE=? "
                            cmd.CommandText = cmdText
                            SetParameters(cmd, .BMC_SLNO, .IT_CODE)
                            rowAffect = cmd.ExecuteNonQuery()
                            ' The removed discount is summed across items for the DISC_CHECK call
                            ' below.
                            bmDisAmt += Convert.ToDouble(.BMN_DISAMT)
                            cmdText = " INSERT INTO APPLOG ( "
                            cmdText += "   APC_MODULE, APD_DATE,  "
                            cmdText += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
                            cmdText += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
                            cmdText += "   US_CODE,APC_MHCODE,APC_MACHINE,APC_OSUSER, APC_REASON)  "
                            cmdText += "VALUES ("
                            cmdText += " 'NS', "
                            cmdText += " SYSDATE , "
                            cmdText += " ?, "
                            cmdText += " SYSDATE , "
                            cmdText += " 'Issue To Patient', "
                            cmdText += " ?, "
                            cmdText += " 'C', "
                            cmdText += " ?, "
                            cmdText += " ? , "
                            cmdText += " ?,"
                            cmdText += " ?,"
                            cmdText += " ?,"
                            cmdText += " 'Single item deletion from pbilldetl. ItCode ' || ? || ' QTY ' || ? || ' ') "
                            cmd.CommandText = cmdText
                            ' Bound in mark order: bill serial as document number, the line amount
                            ' as both before and after values, user, head-office code from the
                            ' session, client address, operating-system user, then item code and
                            ' quantity for the reason text.
                            SetParameters(cmd, .BMC_SLNO, CStr(.BDN_AMOUNT), CStr(.BDN_AMOUNT), UsCode, HttpContext.Current.Session("HoCode"), appset.GetClientIPAddress, Environment.UserName, .IT_CODE, CStr(.BDN_QTY))
                            cmd.ExecuteNonQuery()
                            ' Set only after a line was actually deleted; it gates the
                            ' recalculation and the commit below.
                            dontUpdate = True
                        End If
                    End If
                End With
            Next

            If dontUpdate Then

                ' DISC_CHECK runs only with a patient number and a non-zero removed discount; the
                ' amount is formatted with the invariant culture so the decimal separator in the
                ' PL/SQL text is always a point.
                If crdLmtPntNo <> "" And bmDisAmt <> 0 Then
                    cmdText = " declare"
                    cmdText += "  result number;"
                    cmdText += "  begin"
                    cmdText += "  result := DISC_CHECK(?," & bmDisAmt.ToString(CultureInfo.InvariantCulture) & ",0,to_date('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy'));"
                    cmdText += "  end;"
                    cmd.CommandText = cmdText
                    SetParameters(cmd, crdLmtPntNo)
                    Dim chkout As String = cmd.ExecuteNonQuery
                End If

                ' OUT_MED_PROCESSDATE is called for the outlet with the current database time, as
                ' in the full cancellation.
                cmdText = "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?); END;"
                cmd.CommandText = cmdText
                SetParameters(cmd, Oucode)
                Dim obj As Integer = cmd.ExecuteNonQuery()

                'Cheching  to adjust creditPayble

                cmdText = " Select Round(Nvl(Sum(Pbilldetl.Bdn_Amount), 0)," & _decimalCnt & ") Bdn_Amount,"
                cmdText += "Round(Nvl(Sum(Pbilldetl.Bmn_Disamt), 0)," & _decimalCnt & ") Bmn_Disamt, "
                cmdText += "Round(Nvl(Sum(Bmn_Saletax),0)," & _decimalCnt & ") Bmn_Saletax, "
                cmdText += "Round(Nvl(Sum(Bdn_Taxsplit1ch),0)," & _decimalCnt & ") Bdn_Taxsplit1ch, "
                cmdText += "Round(Nvl(Sum(Bdn_Taxsplit1cr),0)," & _decimalCnt & ") Bdn_Taxsplit1cr, "
                cmdText += "Round(Nvl(Sum(Bdn_Taxsplit2ch),0)," & _decimalCnt & ") Bdn_Taxsplit2ch, "
                cmdText += "Round(Nvl(Sum(Bdn_Taxsplit2cr),0)," & _decimalCnt & ") Bdn_Taxsplit2cr, "
                cmdText += "Round(Nvl(Sum(Bdn_Tottaxcr),0)," & _decimalCnt & ") Bdn_Tottaxcr, "
                cmdText += "Round(Nvl(Sum(Bdn_Tottaxch),0)," & _decimalCnt & ") Bdn_Tottaxch, "
                cmdText += "Round(Nvl(Sum(Bdn_Cgstamt),0)," & _decimalCnt & ") Bdn_Cgstamt, "
                cmdText += "Round(Nvl(Sum(Bdn_Sgstamt),0)," & _decimalCnt & ") Bdn_Sgstamt, "
                cmdText += "Round(Nvl(Sum(Bdn_Igstamt),0)," & _decimalCnt & ") Bdn_Igstamt, "
                cmdText += "Round(Nvl(Sum(Rpn_Copayment),0)," & _decimalCnt & ") Rpn_Copayment "
                cmdText += "From Pbilldetl Where Bmc_Slno=?"

                ' dtsum totals every remaining line of the bill, with each sum rounded to
                ' _decimalCnt places (2 by default).
                cmd.CommandText = cmdText
                SetParameters(cmd, _BmcSlno)
                Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                    dtsum.Load(DtrReader)
                End Using

                ' An aggregate without GROUP BY always returns one row, so this check holds even
                ' when no lines remain; NVL then turns every sum into 0.
                If dtsum.Rows.Count > 0 Then
                    ' dt splits the amounts by scheme flag, one row per Nvl(Rpc_Scheme,'N') value.
                    ' Bmn_Credit is amount less copayment, and Bdn_Ptpay and Bdn_Ptfinalpay both
                    ' hold the plain amount.
                    cmdText = "Select Nvl(Rpc_Scheme,'N') Scheme,Round(Nvl(Sum(Pbilldetl.Bdn_Amount),0) - Nvl(Sum(Pbilldetl.Rpn_Copayment),0)," & _decimalCnt & ") Bmn_Credit,"
                    cmdText += "Round(Nvl(Sum(Pbilldetl.Bdn_Amount), 0)," & _decimalCnt & ") Bdn_Ptpay,"
                    cmdText += "Round(Nvl(Sum(Pbilldetl.Bmn_Cess), 0)," & _decimalCnt & ") Bmn_Cess,"
                    cmdText += "Round(Nvl(Sum(Pbilldetl.Bdn_Amount),0) ," & _decimalCnt & ") Bdn_Ptfinalpay "
                    cmdText += "From Pbilldetl Where Bmc_Slno=? Group By Nvl(Rpc_Scheme,'N') "
                    cmd.CommandText = cmdText
                    SetParameters(cmd, _BmcSlno)

                    Using dtrReader2 As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(dtrReader2)
                    End Using


                    cmd.CommandText = cmdText
                    Using dtrReader1 As OleDbDataReader = cmd.ExecuteReader
                        dt.Load(dtrReader1)
                    End Using

                    If dt.Rows.Count > 0 Then

                        ' Scheme lines supply the credit claimed on the scheme and their cess,
                        ' which are written later to Bmn_Credit and Bmn_Cesscr; with no scheme
                        ' lines both stay 0.
                        Dim patpay As DataRow() = dt.Select("[Scheme]='Y'")
                        If patpay.Count > 0 Then
                            bmCredittPayable = patpay(0)("Bmn_Credit")
                            bmPayble = patpay(0)("Bmn_Cess")
                        End If


                        ' Other lines supply the patient figures, each adding the copayment of all
                        ' lines from dtsum. For example, a non-scheme amount of 300 and cess of 5,
                        ' with an all-line copayment of 100 and patient tax of 15, give
                        ' Rpn_Ptpayable 400, Rpn_Finalptpayable 420 and Bmn_Cessch 5.
                        Dim irpay As DataRow() = dt.Select("[Scheme]='N'")
                        If irpay.Count > 0 Then
                            ptamt = irpay(0)("Bdn_Ptpay") + dtsum.Rows(0)("Rpn_Copayment")
                            bmFinalPaybl = irpay(0)("Bdn_Ptfinalpay") + dtsum.Rows(0)("Rpn_Copayment") + dtsum.Rows(0)("Bdn_Tottaxch") + irpay(0)("Bmn_Cess")
                            bmCreditpayable = irpay(0)("Bmn_Cess")
                        End If
                    End If

                    ' bmDisAmt is reassigned here to the remaining lines' discount, replacing the
                    ' removed-discount total already passed to DISC_CHECK. Gross is net plus
                    ' discount: 1300 net and 50 discount give Bmn_Gramt 1350.
                    bdAmt = dtsum.Rows(0)("Bdn_Amount")
                    bmDisAmt = dtsum.Rows(0)("Bmn_Disamt")
                    billamt = (bdAmt + bmDisAmt)

                    ' The stored BMN_CREDIT is read before the update below overwrites it, because
                    ' the credit-limit adjustment needs the drop from the old value to the new
                    ' one.
                    cmdText = "SELECT NVL(BMN_CREDIT,0) As BMN_CREDIT,IP_NO FROM PBILLMAST WHERE BMC_SLNO=? AND BM_NO=? "
                    cmd.CommandText = cmdText
                    SetParameters(cmd, _BmcSlno, BmNo)
                    Dim dtcredit As New DataTable
                    Using dtrReader3 As OleDbDataReader = cmd.ExecuteReader
                        dtcredit.Load(dtrReader3)
                    End Using

                    ' Values are written as quoted literals from the totals above, and the
                    ' variable names do not match the columns one-to-one: bmCreditpayable goes to
                    ' Bmn_Cessch and bmPayble goes to Bmn_Cesscr.
                    cmdText = "Update Pbillmast Set Bmn_Gramt = '" & billamt & "',"
                    cmdText += "Bmn_Disamt = '" & bmDisAmt & "',"
                    cmdText += "Bmn_Netamt = '" & bdAmt & "',"
                    cmdText += "Rpn_Ptpayable = '" & ptamt & "',"
                    cmdText += "Rpn_Totcopayment = '" & dtsum.Rows(0)("Rpn_Copayment") & "',"
                    cmdText += "Rpn_Finalptpayable = '" & bmFinalPaybl & "',"
                    cmdText += "Bmn_Credit = '" & bmCredittPayable & "',"
                    cmdText += "Bmn_Saletaxch = '" & dtsum.Rows(0)("Bdn_Tottaxch") & "',"
                    cmdText += "Bmn_Saletaxcr = '" & dtsum.Rows(0)("Bdn_Tottaxcr") & "',"
                    cmdText += "Bmn_Cessch = '" & bmCreditpayable & "',"
                    cmdText += "Bmn_Cesscr = '" & bmPayble & "',"
                    cmdText += "Bmn_Taxsplit1ch = '" & dtsum.Rows(0)("Bdn_Taxsplit1ch") & "',"
                    cmdText += "Bmn_Taxsplit1cr = '" & dtsum.Rows(0)("Bdn_Taxsplit1cr") & "',"
                    cmdText += "Bmn_Taxsplit2ch = '" & dtsum.Rows(0)("Bdn_Taxsplit2ch") & "',"
                    cmdText += "Bmn_Taxsplit2cr = '" & dtsum.Rows(0)("Bdn_Taxsplit2cr") & "',"
                    cmdText += "Bmn_Cgstamt = '" & dtsum.Rows(0)("Bdn_Cgstamt") & "',"
                    cmdText += "Bmn_Sgstamt = '" & dtsum.Rows(0)("Bdn_Sgstamt") & "',"
                    cmdText += "Bmn_Igstamt = '" & dtsum.Rows(0)("Bdn_Igstamt") & "' "

                    cmdText += "Where Bmc_Slno = ? And Bm_No = ? And Ou_Code = ? "
                    cmd.CommandText = cmdText
                    SetParameters(cmd, _BmcSlno, BmNo, Oucode)
                    cmd.ExecuteNonQuery()

                    ' For a bill with an IP number, CREDIT_GIVEN falls by the drop in the bill's
                    ' scheme credit, and only where a positive limit exists: an old credit of 1200
                    ' and a new one of 900 give a drop of 300, so 2000 given becomes 1700.
                    If dtcredit.Rows.Count > 0 AndAlso Not IsDBNull(dtcredit.Rows(0)("IP_NO")) AndAlso dtcredit.Rows(0)("IP_NO").ToString().Trim() <> "" Then
                        Dim creditDrop As Double = Convert.ToDouble(dtcredit.Rows(0)("BMN_CREDIT")) - bmCredittPayable
                        cmdText = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN=ROUND(NVL(CREDIT_GIVEN,0)-?," & _decimalCnt & ") WHERE IP_NO=? AND CREDIT_LIMIT>0 "
                        cmd.CommandText = cmdText
                        SetParameters(cmd, creditDrop, dtcredit.Rows(0)("IP_NO").ToString().Trim())
                        cmd.ExecuteNonQuery()
                    End If

                End If

                ' The commit covers deletions, audit rows, header totals and the credit adjustment
                ' together.
                trans.Commit()
                connnection.Close()
                ans = "True"
            Else
                ' No line was deleted, either because every Deleted item had returns or because
                ' none was marked Deleted, so nothing was written and the transaction is left
                ' uncommitted.
                ans = "ItmRefund"
            End If
            Return ans
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The transaction is disposed on every path, including the ItmRefund and delegation
            ' returns where it was never committed.
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one table of tax settings with the same column names in both cases. When
    ''' HOSPITAL.HOC_CENTRALHOSPITAL is 'Y', they come from the MULTIHOSPITAL row of the session's
    ''' head-office code, with the nil-tax code's description outer-joined from TAX; otherwise they
    ''' come from HOSPITAL.
    ''' </summary>
    Public Function GetGstParameters(ByVal MhCode As String) As DataTable
        Dim appset As New AppSettings
        Dim connnection As New OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim cmdTextCombo As String = ""
        Dim GstFlg As String = ""
        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            cmdTextCombo = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = cmdTextCombo
            ' Convert.ToString maps a missing row or NULL to an empty string, which leads to the
            ' HOSPITAL branch.
            Dim CentralCode As Object = Convert.ToString(cmd.ExecuteScalar())

            If CentralCode = "Y" Then
                cmdTextCombo = "SELECT NVL(MHC_TAXONNET,'N') TaxOnNet,NVL(MHC_GST,'N') ITMGST,NVL(MHC_PHTAXCALCINPATIENTMODE,'N') MHC_PHTAXCALCINPATIENTMODE,Multihospital.MHC_NILTXCODE,TAX.TXC_DESC   "
                cmdTextCombo += "FROM MULTIHOSPITAL,TAX WHERE Multihospital.MHC_NILTXCODE = tax.tx_Code(+) and MH_CODE=? "
                ' Session("HoCode") must be set: ToString on a missing session value throws, and
                ' the method logs and returns Nothing.
                SetParameters(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())
            Else
                ' Empty placeholders keep the column names of the MULTIHOSPITAL query, so callers
                ' read both shapes alike; ITMGST is 'Y' whenever HOC_GSTIN holds any value.
                cmdTextCombo = "SELECT NVL(HOC_TAXONNET,'N')  TaxOnNet,decode(NVL(HOC_GSTIN,'N'),'N','N','Y') ITMGST,''MHC_PHTAXCALCINPATIENTMODE,'' MHC_NILTXCODE,'' TXC_DESC   FROM HOSPITAL "
            End If
            cmd.CommandText = cmdTextCombo

            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(DtrReader)
            End Using
            connnection.Close()

            GetGstParameters = dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The SQL text that failed is logged as a second entry, showing which branch ran.
            appset.SaveTextToFile(cmdTextCombo, Nothing, "", "")

            GetGstParameters = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the item's description with its SGST and CGST percentages, with NULL percentages
    ''' defaulted to 0. An empty table means the item code is unknown, and on failure the SQL text
    ''' is logged after the error.
    ''' </summary>
    Public Function GetGstItemDetails(ByVal ItCode As String) As DataTable
        Dim appset As New AppSettings
        Dim connnection As New OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim cmdTextCombo As String = ""
        Dim GstFlg As String = ""
        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            cmdTextCombo = "SELECT itc_desc, NVL(ITN_SGSTPER,0)ITN_SGSTPER,NVL(ITN_CGSTPER,0)ITN_CGSTPER FROM MEDDESC WHERE IT_CODE=? "
            cmd.CommandText = cmdTextCombo
            SetParameters(cmd, ItCode)

            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(DtrReader)
            End Using
            connnection.Close()

            GetGstItemDetails = dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            appset.SaveTextToFile(cmdTextCombo, Nothing, "", "")

            GetGstItemDetails = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Vsc_Slnouniq value of one visit from Visitmast as a one-column table, empty when
    ''' the serial is unknown.
    ''' </summary>
    Public Function GetVisitkeyDetails(ByVal sVscslno As String) As DataTable
        Dim appset As New AppSettings
        Dim connnection As New OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim cmdTextCombo As String = ""
        Try
            connnection.ConnectionString = appset.GetConnectionString
            connnection.Open()
            cmd.Connection = connnection
            cmdTextCombo = "Select Vsc_Slnouniq From Visitmast Where Vsc_Slno = ?"
            cmd.CommandText = cmdTextCombo
            SetParameters(cmd, sVscslno)

            Using DtrReader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(DtrReader)
            End Using
            connnection.Close()

            GetVisitkeyDetails = dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            GetVisitkeyDetails = Nothing
        Finally
            cmd.Dispose()
            connnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Clears the command's parameters before binding, because one OleDbCommand is reused for
    ''' several statements in each method and earlier values would otherwise be bound to the new
    ''' statement's first marks. OleDb binds '?' marks by position, not by name, so values must come
    ''' in the order their marks appear in the SQL text.
    ''' </summary>
    Private Shared Sub SetParameters(ByVal cmd As OleDbCommand, ByVal ParamArray values() As Object)
        cmd.Parameters.Clear()
        For Each value As Object In values
            AddParameter(cmd, value)
        Next
    End Sub

    ''' <summary>
    ''' Appends one positional parameter without clearing, which lets GetMasterData add values as it
    ''' appends the matching conditions. A Nothing value is sent as an empty string, while
    ''' DBNull.Value is not Nothing and passes through unchanged.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", If(value, ""))
    End Sub


End Class
