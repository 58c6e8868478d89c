' Turns dispatched lab-portal samples into outpatient bills and records their acceptance.
' SaveAcceptSample groups the incoming marks, reads patient and referring-hospital data, and
' prices each procedure line through database rate functions. Then, in one transaction per group,
' it allocates a bill serial, bill number and visit key, and writes the Visitkey, Visit_Doctors,
' Billmast and Billdetl rows. It also marks the request lines billed and sets the acceptance flags
' in Samplecollection, testresult, billdetl and LPSamplecollection. BindText appends positional
' OleDb parameters to the shared command while the Billmast text is built, so parameter order must
' follow the order of the '?' marks.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class LabPortalDAL


    ''' <summary>
    ''' Returns True once every group has been handled, and False after logging an exception. Each
    ''' group commits on its own. A failure therefore rolls back only the group in progress, and
    ''' groups committed earlier in the same call remain billed and accepted. Accepted rows no
    ''' longer satisfy the "SMC_ACCEPTED is null" filters below, so calling again does not bill them
    ''' a second time.
    ''' </summary>
    Public Function SaveAcceptSample(ByVal DtoList As List(Of TestDeliveryMark)) As Boolean
        Dim Appset As New AppSettings
        Dim conn As New OleDbConnection
        ' bmccnt starts at 0 and is never reset between groups. ProSlNo therefore counts detail
        ' lines across the whole call, not per bill.
        Dim bmccnt As Integer
        Dim cmd As New OleDbCommand
        Dim trnx As OleDbTransaction = Nothing
        Dim ClassDBF As New ClassDbFunctions
        Dim inslno As String
        Dim defLab As String
        Dim strSQL As String = ""
        Dim visitkey1 As String
        Dim dtResult As New DataTable
        Dim labrDao As New LabResultDAL
        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Dim LabParameterDTO As New LABParameterSettingDTO
            ' The lab parameters are looked up with the HoCode and LbCode session values.
            ' DefaultLab becomes the OU code of the bill and of every line, and IPBillCounter
            ' fills both CounterCode and Cn_Code.
            LabParameterDTO = labrDao.GetLabParameter(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("LbCode"))
            With LabParameterDTO
                defLab = .DefaultLab
                inslno = .IPBillCounter
            End With
            ' Each distinct smc_slno value becomes one bill. That value is bound to A.PR_SLNO in
            ' the queries below.
            Dim UniquePdcodeList As List(Of String) = (From f In DtoList Select f.smc_slno).Distinct.ToList
            For Each slnoList In UniquePdcodeList
                Dim billingDto As New BillingDto
                Dim lstbillingDto As New List(Of BillingDto)
                ' These are the distinct serialNo values within the group. Each is bound as a
                ' PD_CODE, both for pricing and in the final collection query.
                Dim UniqueList As List(Of String) = (From tp In DtoList Where tp.smc_slno = slnoList Select tp.serialNo).Distinct.ToList
                strSQL = "  SELECT distinct A.PR_SLNO ,F.PT_NO, F.PTC_PTNAME,  E.PRD_DATE BMD_DATE, F.PTN_YEARAGE,F.PTN_MONTHAGE, " & _
                        " F.PTN_DAYAGE,  F.PTC_SEX,  "
                strSQL = strSQL + "         A.PR_SLNO BM_NO,'R' BMC_CACR,G.SA_CODE, G.SAC_DESC PREFIX, 'OP' BMC_IPOP, " + _
                        "        E.PRC_RFDOCODE, I.DOC_NAME, F.PTC_SERVNO, A.SMC_MHCODE,E.PRC_RHCODE,J.CU_CODE,E.DO_CODE,F.NC_CODE,F.PT_CODE, " + _
                        "     F.PTC_LOADD1,  F.PTC_LOADD2,  F.PTC_LOADD3,  F.PTC_LOADD4,  F.PTC_MOBILE,  F.PTC_EMAIL,J.RHC_SCCODE " + _
                        "    FROM LPSAMPLECOLLECTION A,  " + _
                        "         PRODESCRIPTION B,  " + _
                        "         SAMPLETYPE C,  " + _
                        "         PRODESCRIPTION D,  " + _
                        "         PATPROCDREQMST E,  " + _
                        "         PATIENT F,  " + _
                        "         SALUTATION G,  " + _
                        "         PROGROUP H,  " + _
                        "         REFDOCTOR I , " + _
                        "         REFHOSP J "
                ' The single "?" here receives slnoList at the AddWithValue below.
                strSQL = strSQL + "   WHERE     A.PR_SLNO =?   "
                strSQL = strSQL + "         AND A.PD_CODE = B.PD_CODE  " + _
                        "         AND B.SM_CODE = C.SM_CODE(+)  " + _
                        "         AND A.SMC_CANCEL IS NULL  " + _
                        "         AND A.SMC_TSCPDCODE = D.PD_CODE  " + _
                        "         AND A.PR_SLNO = E.PR_SLNO  " + _
                        "         AND E.PT_NO = F.PT_NO  " + _
                        "         AND F.SA_CODE = G.SA_CODE(+)  " + _
                        "         AND B.PG_CODE = H.PG_CODE  and A.SMC_DISPATCHED='Y' and A.SMC_ACCEPTED is null " + _
                        "         AND E.PRC_RFDOCODE = I.DO_CODE  " + _
                        "         and E.PRC_RHCODE=J.RH_CODE " + _
                        "ORDER BY A.PR_SLNO "
                ' Only rows that have been dispatched ('Y') and are not yet accepted are returned.
                ' Once a group has been processed, it stops matching.
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", slnoList)
                ' dtResult is shared across groups. Clear drops the previous group's rows while
                ' keeping the columns, so Load adds only this group's rows.
                dtResult.Clear()
                Using dr = cmd.ExecuteReader
                    dtResult.Load(dr)
                End Using
                cmd.Parameters.Clear()

                ' When no dispatched, unaccepted row exists, no lines are built. lstbillingDto
                ' stays empty, and the group is skipped without opening a transaction.
                If Not IsNothing(dtResult) AndAlso dtResult.Rows.Count > 0 Then
                    ' Header fields come from the first row only. Every row shares the same
                    ' request and patient through the joins.
                    billingDto.PT_NO = dtResult.Rows(0)("PT_NO")
                    billingDto.OuCode = defLab
                    billingDto.MultiHospitalCode = dtResult.Rows(0)("SMC_MHCODE")
                    billingDto.CounterCode = inslno
                    billingDto.BillDate = DateTime.Now
                    billingDto.BillNo = ""
                    billingDto.Cn_Code = inslno
                    billingDto.billType = "R"
                    billingDto.billMode = "O"
                    billingDto.PatientNo = dtResult.Rows(0)("PT_NO")
                    billingDto.sa_Code = dtResult.Rows(0)("SA_CODE")
                    billingDto.PatientName = dtResult.Rows(0)("PTC_PTNAME")
                    billingDto.CustomerCode = dtResult.Rows(0)("CU_CODE").ToString
                    billingDto.ComplementCode = ""
                    billingDto.DoctorCode = dtResult.Rows(0)("DO_CODE")
                    billingDto.Do_Code = dtResult.Rows(0)("DO_CODE")
                    billingDto.BedNo = ""
                    billingDto.Ptc_Sex = dtResult.Rows(0)("PTC_SEX")
                    billingDto.Ptn_DayAge = dtResult.Rows(0)("PTN_DAYAGE")
                    billingDto.Ptn_MonthAge = dtResult.Rows(0)("PTN_MONTHAGE")
                    billingDto.Ptn_YearAge = dtResult.Rows(0)("PTN_YEARAGE")
                    ' The scheme is applicable when the referring hospital has a scheme code. The
                    ' same rule is applied again after scheme is set below, with the same outcome.
                    If dtResult.Rows(0)("RHC_SCCODE").ToString <> "" Then
                        billingDto.sc_applicable = "Y"
                    Else
                        billingDto.sc_applicable = "N"
                    End If
                    billingDto.GrossAmount = 0
                    billingDto.DiscAmount = 0
                    billingDto.NetAmount = 0
                    billingDto.UserCode = HttpContext.Current.Session("UserCode").ToString
                    billingDto.IpNo = ""
                    billingDto.bmcDocode = dtResult.Rows(0)("PRC_RFDOCODE").ToString
                    billingDto.remarks = ""
                    billingDto.package = ""
                    billingDto.pkCode = Nothing
                    billingDto.Advance = 0
                    billingDto.CollectedAmt = 0
                    billingDto.BalanceCashReturn = 0
                    billingDto.rccode = ""
                    billingDto.roundedAmt = 0
                    billingDto.ptPayable = 0
                    billingDto.bmcCah = 0
                    billingDto.bmcCredit = 0
                    billingDto.coPayment = 0
                    billingDto.PatientPayable = 0
                    billingDto.bmcName = ""
                    billingDto.bmc_cash = 0
                    billingDto.bmc_cheque = 0
                    billingDto.bmc_card = 0
                    billingDto.bmcCardNo = ""
                    billingDto.bmcCardName = ""
                    billingDto.bmcCheckNo = ""
                    billingDto.bmcAccountNo = ""
                    billingDto.PtNationality = dtResult.Rows(0)("NC_CODE").ToString
                    billingDto.TotDeduct = 0
                    billingDto.MH_Code = dtResult.Rows(0)("SMC_MHCODE")
                    billingDto.PatientType = dtResult.Rows(0)("PT_CODE")
                    billingDto.PtAddress1 = dtResult.Rows(0)("PTC_LOADD1").ToString
                    billingDto.PtAddress2 = dtResult.Rows(0)("PTC_LOADD2").ToString
                    billingDto.PtAddress3 = dtResult.Rows(0)("PTC_LOADD3").ToString
                    billingDto.PtAddress4 = dtResult.Rows(0)("PTC_LOADD4").ToString
                    billingDto.PtMobile = dtResult.Rows(0)("PTC_MOBILE").ToString
                    billingDto.bmcPatient = "N"
                    billingDto.Credit = 0
                    ' The financial year is taken from SettingsDAL for today's date, the same
                    ' moment used as the bill date.
                    billingDto.FinYr = New SettingsDAL().GetFinancialYear(DateTime.Now)
                    billingDto.Bmc_Email = dtResult.Rows(0)("PTC_EMAIL").ToString
                    billingDto.bmc_Machine = Appset.GetClientIPAddress
                    ' Quotes in the OS user name are doubled here because the value is later
                    ' spliced into the Billmast text as a literal instead of being bound.
                    billingDto.bmc_OsUser = Environment.UserName.Replace("'", "''")
                    billingDto.bmc_Module = "Lab Portal Billing|" + Appset.GetVersionNumber
                    billingDto.bmc_InHouse = ""
                    billingDto.refHospitalCode = dtResult.Rows(0)("PRC_RHCODE").ToString
                    billingDto.scheme = dtResult.Rows(0)("RHC_SCCODE").ToString
                    billingDto.Donor = ""
                    billingDto.MLC = "N"
                    If billingDto.scheme <> "" Then
                        billingDto.sc_applicable = "Y"
                    Else
                        billingDto.sc_applicable = "N"
                    End If
                    billingDto.Bmc_Staffcredit = "N"
                    billingDto.Bmc_EmpCode = ""
                    For Each pdcode In UniqueList


                        ' lpad turns the item serial into three digits, so 7 becomes "007". Text
                        ' ordering on bmccnt then sorts like numbers ("007" before "012"). The
                        ' padded value is also the BMC_CNT used to match billdetl and testresult
                        ' rows later.
                        strSQL = " Select * from (SELECT distinct A.PR_SLNO , A.PD_CODE, trim( lpad( A.PRN_ITEMSLNO,3,'0')) bmccnt, "
                        strSQL = strSQL + "         F.PT_NO, F.PTC_PTNAME,  E.PRD_DATE BMD_DATE, F.PTN_YEARAGE,F.PTN_MONTHAGE, " & _
                            " F.PTN_DAYAGE,  F.PTC_SEX, " & _
                            "         A.PR_SLNO BM_NO,'R' BMC_CACR, G.SAC_DESC PREFIX, 'OP' BMC_IPOP,  B.PDC_BARCODECHAR, " & _
                            "         I.DOC_NAME, F.PTC_SERVNO, B.PDC_ALIAS MAINALIAS, A.SMC_MHCODE, B.PDC_DESC " & _
                            "    FROM LPSAMPLECOLLECTION A, " & _
                            "         PRODESCRIPTION B, " & _
                            "         SAMPLETYPE C, " & _
                            "         PRODESCRIPTION D, " & _
                            "         PATPROCDREQMST E, " & _
                            "         PATIENT F, " & _
                            "         SALUTATION G, " & _
                            "         PROGROUP H, " & _
                            "         REFDOCTOR I "
                        strSQL = strSQL + "   WHERE     A.PR_SLNO =? and A.pd_code=?"
                        strSQL = strSQL + "         AND A.PD_CODE = B.PD_CODE " & _
                           "         AND B.SM_CODE = C.SM_CODE(+) " & _
                           "         AND A.SMC_CANCEL IS NULL " & _
                           "         AND A.SMC_TSCPDCODE = D.PD_CODE " & _
                           "         AND A.PR_SLNO = E.PR_SLNO " & _
                           "         AND E.PT_NO = F.PT_NO " & _
                           "         AND F.SA_CODE = G.SA_CODE(+) " & _
                           "         AND B.PG_CODE = H.PG_CODE  and A.SMC_DISPATCHED='Y' and A.SMC_ACCEPTED is null" & _
                           "         AND E.PRC_RFDOCODE = I.DO_CODE "
                        ' The SELECT is wrapped in an outer query so that ORDER BY can use the
                        ' bmccnt alias of the DISTINCT result.
                        strSQL += " ) ORDER BY PR_SLNO,bmccnt "
                        Dim dttable As New DataTable
                        cmd.CommandText = strSQL
                        cmd.Parameters.Clear()
                        ' OleDb parameters are positional. The request serial must be added before
                        ' the procedure code, to match "A.PR_SLNO =? and A.pd_code=?".
                        cmd.Parameters.AddWithValue("?", slnoList)
                        cmd.Parameters.AddWithValue("?", pdcode)
                        Using dr = cmd.ExecuteReader
                            dttable.Load(dr)
                        End Using
                        cmd.Parameters.Clear()

                        If Not IsNothing(dttable) AndAlso dttable.Rows.Count > 0 Then
                            For Each dr As DataRow In dttable.Rows
                                Dim billDetlDTO As New BillingDto
                                ' ProSlNo takes the running count plus one, so the first line of
                                ' the call gets 1.
                                billDetlDTO.ProSlNo = bmccnt + 1
                                billDetlDTO.BillNo = ""
                                billDetlDTO.BillDate = billingDto.BillDate
                                billDetlDTO.BMCCNT = dr("bmccnt")
                                billDetlDTO.NetAmount = 0
                                billDetlDTO.actualRate = 0
                                billDetlDTO.procedureCode = dr("PD_CODE")

                                ' With a scheme, FN_GETSCHEMEITEM decides whether the procedure is
                                ' covered. Appending "" turns a DBNull result into "", which is
                                ' not "Y", so the line is then priced at the ordinary rate.
                                If dtResult.Rows(0)("RHC_SCCODE").ToString <> "" Then
                                    billingDto.sc_applicable = "Y"
                                    strSQL = "SELECT FN_GETSCHEMEITEM('" + billingDto.scheme + "', 'O', ''," + _
                                            "'" + billDetlDTO.procedureCode + "', '" + billingDto.MH_Code + "') FROM DUAL"
                                    cmd.CommandText = strSQL
                                    billDetlDTO.Insured = cmd.ExecuteScalar & ""
                                Else
                                    billDetlDTO.Insured = "N"
                                End If

                                ' Covered lines are priced at the scheme rate, with the scheme
                                ' discount percent. A rate of 500 at 10% gives a discount of 50.00
                                ' and a net of 450. The bill totals accumulate the gross, discount
                                ' and net, and Credit adds net minus the line's copayment.
                                If billDetlDTO.Insured = "Y" Then
                                    strSQL = "SELECT GET_SCHEMERATE('" + billingDto.scheme + "', 'O', ''," + _
                                   "'" + billDetlDTO.procedureCode + "', '" + billingDto.MH_Code + "') FROM DUAL"
                                    cmd.CommandText = strSQL
                                    billDetlDTO.actualRate = cmd.ExecuteScalar & ""

                                    strSQL = "SELECT GET_SCHEMEDISCOUNT('" + billingDto.scheme + "', 'O', ''," + _
                                                "'" + billDetlDTO.procedureCode + "', '" + billingDto.MH_Code + "') FROM DUAL"
                                    cmd.CommandText = strSQL
                                    billDetlDTO.DiscPerc = cmd.ExecuteScalar & ""
                                    If billDetlDTO.DiscPerc > 0 Then
                                        ' The discount is rounded to two decimals before it is
                                        ' subtracted, so the line net and the bill totals both use
                                        ' the rounded figure.
                                        billDetlDTO.DiscAmount = (billDetlDTO.actualRate * billDetlDTO.DiscPerc) / 100
                                        billDetlDTO.DiscAmount = Math.Round(billDetlDTO.DiscAmount, 2)
                                    Else
                                        billDetlDTO.DiscAmount = 0
                                    End If
                                    billDetlDTO.NetAmount = billDetlDTO.actualRate - billDetlDTO.DiscAmount
                                    billingDto.GrossAmount = billingDto.GrossAmount + billDetlDTO.actualRate
                                    billingDto.DiscAmount = billingDto.DiscAmount + billDetlDTO.DiscAmount
                                    billingDto.NetAmount = billingDto.NetAmount + billDetlDTO.NetAmount
                                    billingDto.coPayment = billingDto.coPayment + billDetlDTO.coPayment
                                    billingDto.ptPayable = billingDto.ptPayable + billingDto.ptPayable
                                    billingDto.Credit = billingDto.Credit + (billDetlDTO.NetAmount - billDetlDTO.coPayment)
                                Else
                                    ' Uncovered lines use FIND_SERVICE_RATE with no discount. A
                                    ' rate of 300 gives a net of 300, and all of it is added to
                                    ' ptPayable.
                                    strSQL = "SELECT FIND_SERVICE_RATE('" + billDetlDTO.procedureCode + "','', '" + billingDto.MH_Code + "') FROM DUAL"
                                    cmd.CommandText = strSQL
                                    billDetlDTO.actualRate = cmd.ExecuteScalar & ""
                                    billDetlDTO.DiscAmount = 0
                                    billDetlDTO.DiscPerc = 0
                                    billDetlDTO.NetAmount = billDetlDTO.actualRate
                                    billingDto.GrossAmount = billingDto.GrossAmount + billDetlDTO.actualRate
                                    billingDto.DiscAmount = billingDto.DiscAmount + billDetlDTO.DiscAmount
                                    billingDto.NetAmount = billingDto.NetAmount + billDetlDTO.NetAmount
                                    billingDto.coPayment = 0
                                    billDetlDTO.copaymentperc = 0
                                    billingDto.ptPayable = billingDto.ptPayable + billDetlDTO.NetAmount
                                End If
                                billDetlDTO.actual = 0
                                billDetlDTO.Do_Code = billingDto.Do_Code
                                billDetlDTO.UserCode = billingDto.UserCode
                                billDetlDTO.quantity = 1
                                billDetlDTO.deduct = 0
                                billDetlDTO.OuCode = defLab
                                billDetlDTO.LabCode = ""
                                billDetlDTO.DiscountAuthorty = ""
                                billDetlDTO.DiscountCategory = ""
                                billDetlDTO.approvalreqd = "N"
                                billDetlDTO.pickupby = "L"
                                ' promastslNo carries the request serial of the row. The
                                ' PATPROCDREQDET and PATPROCDREQMST updates below use it as their
                                ' key.
                                billDetlDTO.promastslNo = dr("PR_SLNO")
                                billDetlDTO.DoctorCode = billingDto.Do_Code
                                billDetlDTO.Pk = "N"
                                billDetlDTO.bmcDocode = billingDto.bmcDocode
                                billDetlDTO.billType = billingDto.billType
                                billDetlDTO.MH_Code = billingDto.MH_Code
                                billDetlDTO.prRemark = ""
                                billDetlDTO.IsEdited = False
                                billDetlDTO.IsRemoved = False
                                billDetlDTO.IsSaved = False
                                billDetlDTO.PatientNo = billingDto.PatientNo
                                billDetlDTO.package = Nothing
                                billDetlDTO.toothNo = Nothing
                                billDetlDTO.BDN_REFUNDAMT = "0"
                                billDetlDTO.BDN_REFUND = "0"
                                billDetlDTO.bmcPatient = "N"
                                billDetlDTO.PicupDate = Nothing
                                billDetlDTO.approvalCode = Nothing
                                billDetlDTO.bmc_scoll = "N"
                                billDetlDTO.pkShDate = Nothing
                                billDetlDTO.Pp_Code = Nothing
                                billDetlDTO.BDC_TAXCODE = ""
                                billDetlDTO.BDN_TAXSPLIT1CH = 0
                                billDetlDTO.BDN_TAXSPLIT1CR = 0
                                billDetlDTO.BDN_TAXSPLIT2CH = 0
                                billDetlDTO.BDN_TAXSPLIT2CR = 0
                                billDetlDTO.BDN_TAXSPLIT1 = 0
                                billDetlDTO.BDN_TAXSPLIT2 = 0
                                billDetlDTO.BDN_TAXSPLITPER = 0
                                billDetlDTO.BDN_TAXPER = 0
                                billDetlDTO.BDN_TOTTAX = 0
                                billDetlDTO.BDN_TOTTAXCH = 0
                                billDetlDTO.BDN_TOTTAXCR = 0
                                billDetlDTO.Bdn_Cessper = 0
                                billDetlDTO.Bdn_Totcessch = 0
                                billDetlDTO.Bdn_Totcesscr = 0
                                billDetlDTO.Bdn_Totcess = 0
                                ' AllowZeroRate "Y" is written to BDC_ZERORATE, so a line whose
                                ' rate came back as 0 is still saved.
                                billDetlDTO.AllowZeroRate = "Y"
                                lstbillingDto.Add(billDetlDTO)
                                bmccnt = bmccnt + 1
                            Next
                        End If
                    Next
                End If

                ' The transaction opens only once the lines are priced, so the header and rate
                ' reads above run outside it. The command must carry the transaction, because
                ' every statement that follows on this connection is part of it.
                If lstbillingDto.Count > 0 Then
                    trnx = conn.BeginTransaction
                    cmd.Transaction = trnx
                    Dim ipnoselect As Boolean = False
                    ' The bill serial comes from gen_bmcslno for the current year and the MH code.
                    ' Its first two characters are replaced by the MH code, so "XY000123" with MH
                    ' code "M1" becomes "M1000123".
                    strSQL = "SELECT gen_bmcslno('" & Date.Now.Year & "','" & billingDto.MH_Code & "') FROM DUAL"
                    cmd.CommandText = strSQL
                    Dim visitslno As String = cmd.ExecuteScalar
                    visitslno = visitslno.Remove(0, 2)
                    visitslno = visitslno.Insert(0, billingDto.MH_Code)
                    billingDto.SlNo = visitslno
                    ' The active bill counter (BCC_STATUS 'Y') of the bill's OU code supplies the
                    ' counter value that GEN_BILLNO receives as its last argument.
                    strSQL = " select BILLCOUNTER.BLC_BILLNO   "
                    strSQL = strSQL + " from Billcounter "
                    strSQL = strSQL + " where "
                    strSQL = strSQL + " BCC_STATUS='Y'  AND OU_CODE='" & billingDto.OuCode & "' "
                    cmd.CommandText = strSQL
                    Dim billsrno = cmd.ExecuteScalar()
                    strSQL = "SELECT GEN_BILLNO('" & billingDto.OuCode & "','" & billingDto.billType & "','" & "N" & "','" & _
                            billingDto.billMode & "','" & billsrno & "') FROM DUAL"
                    cmd.CommandText = strSQL
                    Dim BillNoResult As Object = cmd.ExecuteScalar
                    ' A DBNull or empty bill number from GEN_BILLNO falls back to "000001".
                    If Not (IsDBNull(BillNoResult)) Then
                        billingDto.BillNo = BillNoResult
                    Else
                        billingDto.BillNo = "000001"
                    End If
                    If billingDto.BillNo = "" Then
                        billingDto.BillNo = "000001"
                    End If
                    With billingDto
                        ' ---- Visit Key
                        If .vscslno = "" And .IpNo = "" Then
                            If Not ipnoselect Then
                                ' gen_visitkey receives the bill date as dd/MM/yyyy in the
                                ' invariant culture. As with the bill serial, the first two
                                ' characters of its result are then replaced by the MH code.
                                strSQL = " Select  gen_visitkey(to_date('" + .BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),'" & .MH_Code & "') from dual "
                                cmd.CommandText = strSQL
                                visitkey1 = cmd.ExecuteScalar & ""

                                visitkey1 = .MH_Code + visitkey1.Substring(2)

                                If visitkey1 = "" Then
                                    visitkey1 = .BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture).Substring(2) & "000001"
                                End If
                            Else
                                visitkey1 = visitkey1.Remove(0, 4)
                                Dim nu As Integer
                                nu = Convert.ToInt32(visitkey1) + 1
                                visitkey1 = nu.ToString().PadLeft(10, "0"c)
                                Dim vskey As String = visitkey1.Remove(0, 4)
                                visitkey1 = vskey.Insert(0, .BillDate.ToString("yy", System.Globalization.CultureInfo.InvariantCulture).Substring(2))
                                visitkey1 = visitkey1.Insert(0, .MH_Code)
                            End If
                            billingDto.vscslno = visitkey1
                            ' Tax is required ("Y") unless the bill type is "M". This method
                            ' always sets the type to "R".
                            Dim billreqd As String = "Y"
                            If Trim(.billType) = "M" Then
                                billreqd = "N"
                            End If
                            ' The visit is recorded with the bill-generated flag 'N' and origin
                            ' 'B'. The doctor row below links it to the request's doctor under the
                            ' same key.
                            strSQL = "Insert Into Visitkey(Vsc_Slno,Vsd_Date,Pt_No,Vsd_Billgenerated,Vsc_From,Vsc_Mhcode,INS_SLNO,SC_CODE,VSC_TAXREQ) Values('" + visitkey1 + "',to_date('" & .BillDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & _
                                              "','dd/MM/yyyy hh:mi:ss AM'), '" & .PatientNo & "','N','B','" & .MH_Code & "','" & .insslno & "','" & .scheme & "','" & billreqd & "')"
                            cmd.CommandText = strSQL
                            cmd.ExecuteNonQuery()
                            strSQL = "Insert Into Visit_Doctors (Vsc_Slnouniq,Do_Code,Vsc_Billstatus,Remarks,Doc_Mhcode,OPC_USCODE,OPC_DIRECTBL) Values('" + visitkey1 + "','" + .Do_Code + "','N','DIRECT OP BILL FROM WEB OP','" & .MH_Code & "','" & .UserCode & "','B')"
                            cmd.CommandText = strSQL
                            cmd.ExecuteNonQuery()

                            ' The parameter list must be empty before the first BindText call, so
                            ' that the first "?" of the Billmast text lines up with the first
                            ' parameter.
                            cmd.Parameters.Clear()
                            strSQL = "INSERT INTO Billmast( "
                            strSQL += " OU_CODE,BM_NO,BMD_DATE,BMC_SLNO,CN_CODE,BMC_CACR,BMC_IPOP,PT_NO,SA_CODE,PTC_NAME,CU_CODE,DO_CODE,BD_NO,"
                            strSQL += " PTC_SEX,PTN_DAYAGE,PTN_MONTHAGE,PTN_YEARAGE,BMN_GROAMT,BMN_DISAMT,BMN_NETAMT,US_CODE,IP_NO,BMC_REMARKS,"
                            strSQL += " PK_CODE,BMN_ADVAMOUNT,BMC_COLLECT,SC_CODE,RPN_TOTCOPAYMENT,RPN_PTPAYABLE,BMC_CHQNO,BMC_CARDNO,"
                            strSQL += " BMC_CARDNAME,BMC_NATIONALITY,MH_CODE,BMN_TOTDEDUCT,BMN_COLLEDCASH,BMN_BALANCECASHRETURN,"
                            strSQL += " BMC_PTCODE,BMC_LOADD1,BMC_LOADD2,bmc_patient,BMC_MOBILENO,BMN_CREDIT,VSC_SLNO,"
                            strSQL += " BMC_FINYEAR,BMN_COLLECTED,BMN_ROUND,SC_APPLICABLE,BMC_MACHINE,BMC_OSUSER,BMC_MODULE,"
                            strSQL += " BMC_INHOUSE,BMC_PTFLAG,rc_code,INS_SLNO,BMC_MLC,BMN_CASH,BMN_CHEQUE,BMN_CARD,BMD_EXPDATE,"
                            strSQL += " BMC_CCAUTHCODE,BMC_CARDAPPCODE,BMC_NAME,BMC_ACCNO,BMD_CHQDATE,BMC_DOCODE,BMC_CANCEL,"
                            strSQL += " BMD_COLLDATE,BMC_COLLUSCODE,BMC_COLLCNCODE,BMC_COPERBASEDON,BMN_ACTCREDIT,"
                            strSQL += " SW_CODE,BP_CODE,BMC_BANKTRANSTYPE,BKC_CODE,BMC_STAFFCREDIT,BMC_EMPCODE,RH_CODE,"
                            strSQL += " BMN_TOTTAX,BMN_TAXSPLIT1,BMN_TAXSPLIT2,BMN_TOTTAXCH,BMN_TAXSPLIT1CH,BMN_TAXSPLIT2CH,"
                            strSQL += " BMN_TOTTAXCR,BMN_TAXSPLIT1CR,BMN_TAXSPLIT2CR,BMC_TAXONNET,CMT_CODE,BMC_DONOR,BMN_TOTCESS,BMN_TOTCESSCH,BMN_TOTCESSCR,BMC_EMAIL) "
                            ' Most text values go through BindText, which appends a parameter and
                            ' returns "?". Amounts, ages and a few literals are spliced in
                            ' directly. When a column is added or moved, its BindText call must
                            ' stay in the same left-to-right position as its "?".
                            strSQL += " VALUES (" & BindText(cmd, .OuCode) & "," & BindText(cmd, Trim(.BillNo)) & ",to_date('" & .BillDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & _
                                        "','dd/MM/yyyy hh24:mi:ss')," + _
                                        BindText(cmd, Trim(billingDto.SlNo)) & ","

                            strSQL += BindText(cmd, .Cn_Code) & "," & BindText(cmd, Trim(.billType)) & "," & _
                                       BindText(cmd, Trim(.billMode)) & "," & BindText(cmd, Trim(.PatientNo)) & "," & BindText(cmd, Trim(.sa_Code)) & ","

                            strSQL += BindText(cmd, Trim(.PatientName)) & "," & BindText(cmd, Trim(.CustomerCode)) & "," & _
                                       BindText(cmd, Trim(.DoctorCode)) & "," & BindText(cmd, Trim(.BedNo)) & "," & _
                                       BindText(cmd, Trim(.Ptc_Sex)) & ","
                            ' Day and month age are bound as text, while the year age goes in as a
                            ' bare number in the SQL.
                            strSQL += BindText(cmd, Trim(.Ptn_DayAge)) & "," & _
                                      BindText(cmd, Trim(.Ptn_MonthAge)) & "," & _
                                      Trim(.Ptn_YearAge) & "," & .GrossAmount & "," & .DiscAmount _
                                      & "," & .NetAmount & _
                                      "," & BindText(cmd, .UserCode) & "," & BindText(cmd, .IpNo) & ","

                            strSQL += BindText(cmd, Trim(.remarks)) + "," + BindText(cmd, Trim(.pkCode)) + "," & _
                                       .Advance & "," & .CollectedAmt & "," & BindText(cmd, .scheme) & ","
                            strSQL += .coPayment & "," & .PatientPayable & "," & BindText(cmd, .bmcCheckNo) & "," & _
                            BindText(cmd, .bmcCardNo) & "," & BindText(cmd, .bmcCardName) & ","

                            strSQL += BindText(cmd, Trim(.PtNationality)) & "," & _
                                       BindText(cmd, .MH_Code) & "," & BindText(cmd, .TotDeduct) & ",NULL," & _
                                       .BalanceCashReturn & ","
                            strSQL += BindText(cmd, Trim(.PatientType)) & "," & BindText(cmd, Trim(.PtAddress1)) & "," & _
                            BindText(cmd, Trim(.PtAddress2)) & ",'N',"
                            strSQL += BindText(cmd, Trim(.PtMobile)) & "," & _
                                           Trim(.Credit) & "," & BindText(cmd, .vscslno) & "," & BindText(cmd, Trim(.FinYr)) & ","
                            strSQL += .PatientPayable & "," & _
                                        .roundedAmt & "," & BindText(cmd, .sc_applicable) & ","
                            ' The OS user is placed as a quoted literal using the doubled quotes
                            ' prepared earlier. BMC_PTFLAG is written as an empty literal.
                            strSQL += BindText(cmd, .bmc_Machine) & ",'" & _
                                       .bmc_OsUser & "', " & BindText(cmd, .bmc_Module) & "," & BindText(cmd, .bmc_InHouse) & ",'',"
                            strSQL += BindText(cmd, .rccode) & "," & _
                                     BindText(cmd, .insslno) & "," & BindText(cmd, .MLC) & ", "
                            strSQL += .bmc_cash & "," & .bmc_cheque & ", " & .bmc_card & ", "
                            ' IIf evaluates both branches, so ToString on the expiry date runs
                            ' even when it is unset. In that case DBNull is concatenated, and
                            ' TO_DATE receives no date text.
                            strSQL += " TO_DATE('" & IIf(Not .cardexpirydate = Nothing, .cardexpirydate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), DBNull.Value) & "', 'dd/MM/yyyy hh24:mi:ss'), "
                            strSQL += BindText(cmd, .ccauthcode) & "," & BindText(cmd, .Bmc_Cardappno) & " ," & BindText(cmd, .bank) & "," _
                                   & BindText(cmd, .bmcAccountNo) & ",  "
                            strSQL += " TO_DATE('" & IIf(Not .bmdexpirydate = Nothing, .bmdexpirydate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), DBNull.Value) & "', 'dd/MM/yyyy hh24:mi:ss'), "
                            strSQL = strSQL + " " + BindText(cmd, .bmcDocode) + ", "

                            ' An empty cancel flag is written as the literal ''. Any other value
                            ' is bound.
                            If .bmc_cancel = "" Then
                                strSQL = strSQL + " '',"
                            Else
                                strSQL = strSQL + " " + BindText(cmd, .bmc_cancel) + ","
                            End If

                            strSQL = strSQL + " TO_DATE('" & IIf(Not .collectiondate = Nothing, .BillDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), DBNull.Value) & "', 'dd/MM/yyyy hh24:mi:ss'), "

                            strSQL = strSQL + BindText(cmd, .collectedusercode) + "," + BindText(cmd, .collectedcountercode) + "," + BindText(cmd, .copaybasedon) + "," + .creditLimitAmount.ToString + ","
                            strSQL = strSQL + BindText(cmd, .Sw_Code) + "," + BindText(cmd, .Bp_Code) + "," + BindText(cmd, .Bmc_Banktranstype) + "," + BindText(cmd, .Bkc_Code) + ","
                            strSQL = strSQL + BindText(cmd, .Bmc_Staffcredit) + "," + BindText(cmd, .Bmc_EmpCode) + "," + BindText(cmd, .refHospitalCode) + ","


                            strSQL = strSQL + .BMN_TOTTAX.ToString + "," + .BMN_TAXSPLIT1.ToString + "," + .BMN_TAXSPLIT2.ToString + "," + .BMN_TOTTAXCH.ToString + "," + .BMN_TAXSPLIT1CH.ToString + "," + _
                            .BMN_TAXSPLIT2CH.ToString + ","
                            strSQL = strSQL + .BMN_TOTTAXCR.ToString + "," + .BMN_TAXSPLIT1CR.ToString + "," + .BMN_TAXSPLIT2CR.ToString + ","
                            strSQL = strSQL + BindText(cmd, .BMC_TAXONNET) + "," + BindText(cmd, .ComplementCode) + "," + BindText(cmd, .Donor) + ","
                            strSQL = strSQL + .Bmn_Totcess.ToString + "," + .Bmn_Totcessch.ToString + "," + .Bmn_Totcesscr.ToString + "," + BindText(cmd, .Bmc_Email) + ") "

                            cmd.CommandText = strSQL

                            ' When no row is inserted, an exception carrying the SQL is thrown.
                            ' The catch then rolls back this group's visit rows as well.
                            If cmd.ExecuteNonQuery = 0 Then
                                Throw New Exception("Billmast Insert Failed." & strSQL)
                            End If
                            cmd.Parameters.Clear()

                            ' Each priced line gets a BILLDETL row and marks its request line
                            ' billed. Then the method checks whether the whole request is now
                            ' billed.
                            For Each billDetlDTO As BillingDto In lstbillingDto
                                With billDetlDTO
                                    ' ---- Billdetl

                                    strSQL = "INSERT INTO BILLDETL( "
                                    strSQL += " OU_CODE,BM_NO,BMD_DATE,BMC_SLNO,BMC_CACR,PD_CODE,LB_CODE,PDN_RATE,PDN_QTY,BMN_DISPER,BMN_DISAMT,"
                                    strSQL += " BMN_NETAMT,US_CODE,PR_SLNO,BDN_ACTUAL,PK_CODE,RPN_COPAYMENT,RPN_COPAYMENTPER,BMC_DO_CODE,"
                                    strSQL += " MH_CODE,BMN_DEDUCTPER,BMN_HOSPITALRATE,BMC_IPNO,BMC_CNT,BMN_DEDUCT,RPC_SCHEME,DA_CODE,"
                                    strSQL += " DC_CODE,PKC_STATUS,BDN_REFUNDAMT,BDN_REFUND,BDC_PICKUPBY,BMC_PATIENT,BMC_APPROVALREQ,BDC_VSCSLNOUNIQ,"
                                    strSQL += " ORIGINAL_OUCODE,OPC_SLNO,BDC_PICKUPDATE,INS_APPROVALCODE,BMC_SCOLL,BDC_REMARKS,BDC_TOOTHNO,"
                                    strSQL += " BDC_TAXCODE,BDN_TAXPER,BDN_TAXSPLITPER,BDN_TOTTAX,BDN_TAXSPLIT1,BDN_TAXSPLIT2,BDN_TOTTAXCH,"
                                    strSQL += " BDN_TAXSPLIT1CH,BDN_TAXSPLIT2CH,BDN_TOTTAXCR,BDN_TAXSPLIT1CR,BDN_TAXSPLIT2CR,BDC_ZERORATE,"
                                    strSQL += " BDN_CESSPER,BDN_TOTCESS,BDN_TOTCESSCH,BDN_TOTCESSCR,PP_CODE,BDC_PRODESC,bdc_accessionno) "
                                    ' BILLDETL values are concatenated as quoted literals, not
                                    ' bound, so the parameters cleared above are not needed here.
                                    ' Only prRemark has its quotes doubled.
                                    strSQL += " VALUES ('" & .OuCode & "','" & Trim(billingDto.BillNo) & "', " + _
                                                   " to_date('" & .BillDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & _
                                                       "','dd/MM/yyyy hh24:mi:ss')," & _
                                                   "    '" & Trim(billingDto.SlNo) & "', '"
                                    strSQL += Trim(.billType) & "','" & Trim(.procedureCode) & "','" & .LabCode & _
                                               "','" & .actualRate & "'," & .quantity & ", "
                                    strSQL += .DiscPerc & "," & .DiscAmount & "," & .NetAmount & ",'" & _
                                               .UserCode & "','" & .promastslNo & "'," & .actual & ", '"

                                    strSQL += Trim(.package) & "'," & .coPayment & "," & .copaymentperc _
                                                & ",'" & .DoctorCode & "', '"
                                    strSQL += .MH_Code & "'," & .deductperc & "," & .actualRate _
                                           & ",'" & billingDto.IpNo & "','" & .BMCCNT & "'," & .deduct & ",'"
                                    strSQL += .Insured & "','" & .DiscountAuthorty & "','" & .DiscountCategory _
                                               & "','" & billingDto.pkc_status & "','"
                                    strSQL += .BDN_REFUNDAMT & "','" & .BDN_REFUND & "','" & .pickupby & "','" & .bmcPatient & "','" & .approvalreqd & "', '"
                                    strSQL += billingDto.vscslno & "','" & .OuCode & "','" & .OPC_SLNO & "',"

                                    ' The pickup date is formatted "dd/MM/yyyy hh:mm tt" and
                                    ' parsed with a 12-hour mask. An unset date yields DBNull, as
                                    ' in the Billmast expiry dates.
                                    strSQL += " TO_DATE('" & IIf(Not .PicupDate = Nothing, .PicupDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture), DBNull.Value) & "', 'dd/MM/yy hh12:mi AM'),'"
                                    strSQL += .approvalCode & "','" & .bmc_scoll & "','" & .prRemark.Replace("'", "''") _
                                                & "','" & .toothNo & "',"

                                    strSQL = strSQL + "'" + .BDC_TAXCODE + "'," + .BDN_TAXPER.ToString + "," + .BDN_TAXSPLITPER.ToString + "," + _
                                    .BDN_TOTTAX.ToString + ","

                                    strSQL = strSQL + .BDN_TAXSPLIT1.ToString + "," + .BDN_TAXSPLIT2.ToString + "," + .BDN_TOTTAXCH.ToString + "," + _
                                    .BDN_TAXSPLIT1CH.ToString + ","

                                    strSQL = strSQL + .BDN_TAXSPLIT2CH.ToString + "," + .BDN_TOTTAXCR.ToString + "," + .BDN_TAXSPLIT1CR.ToString + "," + _
                                    .BDN_TAXSPLIT2CR.ToString + ",'"

                                    strSQL = strSQL + .AllowZeroRate + "'," + .Bdn_Cessper.ToString + "," + .Bdn_Totcess.ToString + "," + .Bdn_Totcessch.ToString + "," + _
                                        .Bdn_Totcesscr.ToString + ",'" + .Pp_Code + "','" + .BDC_PRODESC + "','" + .AccessionNo + "') "

                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()

                                    ' Setting Pac_Mark 'Y' removes the line from
                                    ' GetPendingproceduresDetails, which keeps only 'N' lines. NVL
                                    ' starts a null PRN_BILLQTY at 0 before the quantity of 1 is
                                    ' added.
                                    strSQL = "UPDATE  PATPROCDREQDET SET Pac_Mark = 'Y', "
                                    strSQL = strSQL & " BMC_SLNO='" & Trim(billingDto.SlNo) & "',"
                                    strSQL = strSQL & " PRN_BILLQTY= NVL(PRN_BILLQTY,0) + " & .quantity & ""
                                    strSQL = strSQL & " WHERE PD_CODE='" & Trim(.procedureCode) & "' AND PR_SLNO='" & .promastslNo & "'"

                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()

                                    Dim cnt As Integer
                                    cnt = 0
                                    ' This counts the lines of the request that are still
                                    ' unmarked. For a request of three lines with two billed, the
                                    ' count is 1 and the master is left alone. When it reaches 0,
                                    ' the master gets PRC_CANCEL 'Y' and the bill serial, and the
                                    ' pending query excludes it from then on.
                                    strSQL = " SELECT count(PR_SLNO) cnt FROM PATPROCDREQDET "
                                    strSQL = strSQL & "where   PR_SLNO= '" & .promastslNo & "' and  nvl(PAC_MARK,'N')='N'"
                                    cmd.CommandText = strSQL
                                    cnt = cmd.ExecuteScalar
                                    If cnt = 0 Then
                                        strSQL = "UPDATE  PATPROCDREQMST SET "
                                        strSQL = strSQL & " PRC_CANCEL='Y', BMC_SLNO='" & Trim(billingDto.SlNo) & "'"
                                        strSQL = strSQL & " WHERE PR_SLNO='" & .promastslNo & "'"
                                        cmd.CommandText = strSQL
                                        cmd.ExecuteNonQuery()
                                    End If

                                End With
                            Next
                            strSQL = ""
                            ' The test-result procedure runs once per bill, after all its detail
                            ' lines are written, with the bill serial and patient number.
                            strSQL = "BEGIN PROC_TESTRESULTUPDATION('" + .SlNo + "','" + .PatientNo + "'); END;"
                            cmd.CommandText = strSQL
                            cmd.ExecuteNonQuery()


                            ' There is one placeholder per procedure code. For two codes, P1 and
                            ' P2, the filter becomes "A.pd_code in (?,?)".
                            Dim joinedresultcoll As String = String.Join(",", UniqueList.Select(Function(p) "?"))
                            'Save to Samplecollection table
                            strSQL = "  SELECT A.PR_SLNO BMC_SLNO,         A.SMC_SLNO,         A.SMC_MARKED,         A.SMC_DATE,         C.SMC_DESC,         A.PD_CODE, "
                            strSQL += "         A.SMC_TSCPDCODE,       trim( lpad( PRN_ITEMSLNO,3,'0')) bmccnt,PRN_ITEMSLNO,         D.PDC_DESC SUB, "
                            strSQL += "         F.PT_NO,         F.PTC_PTNAME,         E.PRD_DATE BMD_DATE,         F.PTN_YEARAGE, "
                            strSQL += "         F.PTN_MONTHAGE,         F.PTN_DAYAGE,         F.PTC_SEX,         A.PR_SLNO BM_NO, "
                            strSQL += "         'R' BMC_CACR,         G.SAC_DESC PREFIX,         'OP' BMC_IPOP,         H.PGC_ALIAS, "
                            strSQL += "         B.PDC_BARCODECHAR,         I.DOC_NAME,         F.PTC_SERVNO,         B.PDC_ALIAS MAINALIAS, "
                            strSQL += "         A.SMC_MHCODE,         B.PDC_DESC "
                            strSQL += "    FROM LPSAMPLECOLLECTION A, "
                            strSQL += "         PRODESCRIPTION B, "
                            strSQL += "         SAMPLETYPE C, "
                            strSQL += "         PRODESCRIPTION D, "
                            strSQL += "         PATPROCDREQMST E, "
                            strSQL += "         PATIENT F, "
                            strSQL += "         SALUTATION G, "
                            strSQL += "         PROGROUP H, "
                            strSQL += "         REFDOCTOR I "
                            strSQL = strSQL + "   WHERE     A.PR_SLNO =? "
                            strSQL = strSQL & "         AND A.PD_CODE = B.PD_CODE " & _
               "         AND B.SM_CODE = C.SM_CODE(+) " & _
               "         AND A.SMC_CANCEL IS NULL " & _
               "         AND A.SMC_TSCPDCODE = D.PD_CODE and A.pd_code in (" & joinedresultcoll & ") " & _
               "         AND A.PR_SLNO = E.PR_SLNO " & _
               "         AND E.PT_NO = F.PT_NO " & _
               "         AND F.SA_CODE = G.SA_CODE(+) " & _
               "         AND B.PG_CODE = H.PG_CODE  and A.SMC_DISPATCHED='Y' and A.SMC_ACCEPTED is null" & _
               "         AND E.PRC_RFDOCODE = I.DO_CODE "
                            strSQL = strSQL & "   ORDER BY a.PR_SLNO,bmccnt  "
                            Dim dtCollection As New DataTable
                            cmd.CommandText = strSQL
                            cmd.Parameters.Clear()
                            ' The request serial is added first, for "A.PR_SLNO =?". The procedure
                            ' codes follow in the order of UniqueList, matching the placeholders.
                            cmd.Parameters.AddWithValue("?", slnoList)
                            For Each pdcode In UniqueList
                                cmd.Parameters.AddWithValue("?", pdcode)
                            Next
                            Using dr = cmd.ExecuteReader
                                dtCollection.Load(dr)
                            End Using
                            cmd.Parameters.Clear()

                            If Not IsNothing(dtCollection) AndAlso dtCollection.Rows.Count > 0 Then
                                For Each dr As DataRow In dtCollection.Rows
                                    'Samplecollection Insert
                                    strSQL = "Insert into Samplecollection("
                                    ' Each accepted collection row is copied into Samplecollection
                                    ' under the new bill serial. It is marked and accepted 'Y',
                                    ' with test-outside 'N' and the lab outlet from the LbCode
                                    ' session value. BMC_CNT takes the same padded count that
                                    ' BILLDETL received.
                                    strSQL = strSQL & " SMC_SLNO, SMC_TSCPDCODE, SMC_MARKED, BMC_SLNO, US_CODE, SMC_DATE, PD_CODE, SMC_CANCEL, BMC_CNT,  " & _
                                                     "SMC_MHCODE, SMC_ACCEPTED, SMD_ACCEPTEDDT, SMC_ACCEPTEDUSCODE, SMC_TESTOUTSIDE,   " & _
                                                     "SMC_LABOUTLET,  SMD_BARCODEGEN,  " & _
                                                     "SMC_MODULE, SMC_MACHINE, SMC_OSUSER) values("
                                    strSQL = strSQL & "'" & dr("SMC_SLNO") & "','" & dr("SMC_TSCPDCODE") & "','Y','" & _
                                        .SlNo & "','" & .UserCode & "',sysdate,'" & dr("PD_CODE") & "',null,'" & dr("bmccnt") & "','" & _
                                        .MH_Code & "','Y',sysdate,'" & .UserCode & "',"
                                    strSQL = strSQL + "'N','" & HttpContext.Current.Session("LbCode") & "',sysdate,'" & _
                                        .bmc_Module & "','" & .bmc_Machine & "',"
                                    strSQL = strSQL + "'" & .bmc_OsUser & "')"
                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()
                                    'Testresult Update
                                    strSQL = "Update testresult set  BMD_COLL=sysdate,SMC_SLNO='" & dr("SMC_SLNO") & "',TSD_SMPACCEPTEDDT=sysdate,TSC_SMPACCEPTED='Y'," & _
                                         " TSC_SMPDELIVERED='Y', TSD_SMPDELIVEREDDT=sysdate, TSD_BARCODEGEN =sysdate"
                                    ' testresult rows are matched by bill serial, procedure,
                                    ' sub-procedure and padded count. They get the sample serial
                                    ' plus the collection, acceptance, delivery and barcode
                                    ' timestamps.
                                    strSQL = strSQL + "  where bmc_slno='" + .SlNo + "' and PD_CODE='" & dr("PD_CODE") & "' "
                                    strSQL = strSQL + "  and  TSC_PDCODESUB='" & dr("SMC_TSCPDCODE") & "' and bmc_cnt='" & dr("bmccnt") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()
                                    'Billdetl Update
                                    strSQL = "Update billdetl set  BMC_COLL='Y',BMC_SCOLL='Y', BMD_COLL=sysdate"
                                    ' The billdetl lines of this bill and count are flagged as
                                    ' collected, using the key that the BILLDETL insert wrote.
                                    strSQL = strSQL + "  where bmc_slno='" + .SlNo + "' and PD_CODE='" & dr("PD_CODE") & "' "
                                    strSQL = strSQL + "  and bmc_cnt='" & dr("bmccnt") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()
                                    'Lpsamplecollection
                                    strSQL = "Update LPSamplecollection set SMC_ACCEPTED='Y',SMD_ACCEPTEDDT=sysdate,SMC_ACCEPTEDUSCODE='" + .UserCode + "'"
                                    ' Setting SMC_ACCEPTED 'Y' takes the row out of every
                                    ' "SMC_ACCEPTED is null" filter above. It also takes it out of
                                    ' the 'N' and 'J' views of GetPendingproceduresDetails.
                                    strSQL = strSQL + "  where SMC_SLNO='" & dr("SMC_SLNO") & "' and PD_CODE='" & dr("PD_CODE") & "' "
                                    strSQL = strSQL + "  and  SMC_TSCPDCODE='" & dr("SMC_TSCPDCODE") & "' and PRN_ITEMSLNO='" & dr("PRN_ITEMSLNO") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()
                                Next
                            End If

                            ' The commit covers everything from the visit key to the acceptance
                            ' updates of this group. The next group starts a new transaction.
                            trnx.Commit()
                        End If
                    End With
                End If
            Next


            conn.Close()
            SaveAcceptSample = True

        Catch ex As Exception
            ' After a Commit, the transaction's Connection is null. A group that has already
            ' committed is therefore not rolled back, and only a group still in progress is
            ' undone.
            If trnx IsNot Nothing AndAlso trnx.Connection IsNot Nothing Then
                If trnx IsNot Nothing Then trnx.Rollback()
            End If
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            SaveAcceptSample = False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends one positional parameter holding the value as text and returns the "?" to splice
    ''' into the SQL. Convert.ToString turns Nothing into an empty string, so an unset field is sent
    ''' as "" rather than being skipped.
    ''' </summary>
    Private Shared Function BindText(ByVal cmd As OleDbCommand, ByVal value As Object) As String
        cmd.Parameters.AddWithValue("?", Convert.ToString(value))
        Return "?"
    End Function


End Class
