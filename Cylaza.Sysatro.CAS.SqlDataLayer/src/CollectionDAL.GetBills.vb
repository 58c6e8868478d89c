' Builds one Oracle query that lists non-cancelled bills and their returns for a date range,
' drawing on pharmacy, outpatient receipt and general billing tables, and loads the rows into a
' DataTable. The mdl argument picks which module pairs are included: an empty string joins all six
' SELECTs with UNION ALL, while PH, OP or LB keeps only that module's bill and return SELECTs.
' Each SELECT yields the same 21 columns in the same order, padding missing ones with empty
' strings or zero, so the union lines up and callers see one shape. Optional filters become
' positional OLE DB parameters, added in the order their placeholders appear in the SQL text.
' Failures are logged through AppSettings and reported to the caller as Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class CollectionDAL


    ''' <summary>
    ''' Returns the bill and return rows whose dates fall in the whole days from fdate to tdate,
    ''' inclusive. mdl selects the modules: '' for all, or PH, OP or LB. billno, ptname, bmcslno and
    ''' ptno each add a condition to every included branch, and only when they are non-empty.
    ''' sfiltercondition is raw SQL text appended after the MH_CODE condition, and it is used only
    ''' for a single-module call.
    ''' </summary>
    Public Function GetBills(ByVal fdate As Date, ByVal tdate As Date, ByVal mdl As String, Optional ByVal billno As String = "", Optional ByVal ptname As String = "", Optional ByVal bmcslno As String = "", Optional ByVal sfiltercondition As String = "", Optional ByVal ptno As String = "") As DataTable

        Dim conn As New OleDbConnection
        Dim appSett As New AppSettings
        Dim sSql As String = ""
        Dim comm As New OleDbCommand
        Dim dt As New DataTable
        ' Per-module extra filter text. Each one stays Nothing unless mdl names that module and
        ' sfiltercondition is non-empty. VB concatenates Nothing as an empty string, so in that
        ' case the appended filter adds nothing.
        Dim sOPCOUNTER, sPH, sLAB As String
        Try
            conn.ConnectionString = appSett.GetConnectionString()
            conn.Open()
            comm.Connection = conn

            ' Pharmacy bill and return SELECTs, used for the combined report or when only pharmacy
            ' is requested.
            If mdl = "" Or mdl = "PH" Then
                ' The caller's filter is used only when mdl is exactly PH. In the combined report
                ' (empty mdl), sfiltercondition is ignored for every module.
                If mdl = "PH" And Len(sfiltercondition) > 0 Then
                    sPH = sfiltercondition
                    ' Qualifies the bare OU_CODE as PHARMACY's column, because OU_CODE exists in
                    ' both PBILLMAST and PHARMACY in this FROM list. For example, ' AND OU_CODE =
                    ' X' becomes ' AND PHARMACY.OU_CODE = X'.
                    sPH = sPH.Replace("OU_CODE", "PHARMACY.OU_CODE")
                End If
                ' The first SELECT in the statement fixes the result's column names. Later
                ' branches therefore alias their columns to BillNo, BMD_DATE, BMC_SLNO and the
                ' rest instead of keeping their own names.
                sSql = sSql + "SELECT 'Pharmacy Billing'  Module, "

                sSql = sSql + "  BM_NO BillNo, "
                ' DECODE maps 'C' to Cash and any other value to Credit. With the IN ('C','R')
                ' condition below, R is the value that yields Credit.
                sSql = sSql + "  Decode (BMC_CACR,'C','Cash','Credit') BillMode, "
                sSql = sSql + "  BMD_DATE , "


                sSql = sSql + "  BMC_SLNO, "
                sSql = sSql + "  PT_NO ptno, "
                sSql = sSql + "  initcap(salutation.sac_alias)||'. '|| initcap(HOC_PTNAME) ptname, "
                ' Builds a text age from three numeric parts. For example, 34, 2 and 5 give '34Y
                ' 2M 5D ', with a trailing space.
                sSql = sSql + "  BMN_YEARAGE "
                sSql = sSql + "  || 'Y ' "
                sSql = sSql + "  || BMN_MONTHAGE "
                sSql = sSql + "  || 'M ' "
                sSql = sSql + "  || BMN_DAYAGE "
                sSql = sSql + "  || 'D ' AGE, "

                ' Unmatched or null sex codes fall to the DECODE default, Others.
                sSql = sSql + "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Others') GENDER, "


                sSql = sSql + "  PBILLMAST.DO_CODE, "
                sSql = sSql + "  BMN_NETAMT net, "
                sSql = sSql + "  RPN_FINALPTPAYABLE ptpayable, "
                sSql = sSql + "  PBILLMAST.US_CODE, "
                sSql = sSql + "  PBILLMAST.OU_CODE , "
                sSql = sSql + "  PC_CNTRCODE CN_CODE, "
                ' Empty strings and constant 0 fill the columns this module lacks. This keeps the
                ' same column count and positions in every branch, which UNION ALL requires.
                sSql = sSql + "  '' BL_CODE, "
                sSql = sSql + "  INITCAP(USERS.USC_NAME) USNAME, "
                sSql = sSql + "  INITCAP(PHARMACY.PHC_NAME) OUNAME, "
                sSql = sSql + "  0 ADVANCE,PBILLMAST.IP_NO,'' billserial "
                sSql = sSql + "FROM PBILLMAST,SALUTATION,USERS,PHARMACY "
                ' The lower bound is the start of fdate's day. The InvariantCulture dd/MM/yyyy
                ' text matches the TO_DATE mask, so the host's regional settings cannot change the
                ' day and month order.
                sSql = sSql + "WHERE  BMD_DATE          >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                ' The upper bound is 11:59:59 PM on tdate, so both end days are included whole. A
                ' tdate earlier than fdate just yields no rows from this branch.
                sSql = sSql + "AND BMD_DATE          <= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "

                ' Only rows with mode C or R, a cancel flag of P and a positive final patient
                ' payable are listed.
                sSql = sSql + "AND BMC_CACR          IN ( 'C','R') "
                sSql = sSql + "AND BMC_CANCEL         = 'P' "
                sSql = sSql + "AND RPN_FINALPTPAYABLE > 0 "
                sSql = sSql + "AND PBILLMAST.SA_CODE=SALUTATION.SA_CODE "
                sSql = sSql + "AND PBILLMAST.US_CODE=USERS.US_CODE "
                sSql = sSql + "AND PHARMACY.OU_CODE=PBILLMAST.OU_CODE "

                ' Restricts rows to the MH_CODE held in the session key HoCode. If that key is
                ' missing, ToString throws and the Catch turns the call into a Nothing result. The
                ' module filter text is appended straight after this condition, so it must begin
                ' with its own connector, such as AND.
                sSql = sSql + "AND MH_CODE            = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'  " & sPH
                ' Each optional filter appends a ? placeholder and adds its value in the same
                ' step. OLE DB binds ? by position, not by name, so the AddWithValue calls must
                ' follow the order in which placeholders appear in sSql across all branches.
                If billno <> "" Then
                    sSql = sSql + "  AND BM_NO LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    ' The column is upper-cased but the parameter is not, so lower-case letters in
                    ' ptname cannot match. The '%' on both sides makes this a substring search.
                    sSql = sSql + " AND upper(HOC_PTNAME) LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", ptname)
                End If

                If bmcslno <> "" Then
                    sSql = sSql + "  AND BMC_SLNO = ? "
                    comm.Parameters.AddWithValue("?", bmcslno)
                End If
                If ptno <> "" Then
                    sSql = sSql + "  AND PT_NO = ? "
                    comm.Parameters.AddWithValue("?", ptno)
                End If

                ' Within a module, the bill and return SELECTs are always joined. The same filter
                ' values are bound again for the return branch, so, for example, billno alone in
                ' the combined report adds six parameters.
                sSql = sSql + "UNION ALL "

                sSql = sSql + "SELECT 'Pharmacy Return' Module, "
                sSql = sSql + "  MR_NO BillNo, "
                sSql = sSql + "  Decode (MRC_CACR,'C','Cash','Credit') BillMode, "
                sSql = sSql + "  MRD_DATE BMD_DATE, "

                sSql = sSql + "  MRC_SLNO BMC_SLNO, "
                sSql = sSql + "  MRETMAST.PT_NO PTNO, "
                sSql = sSql + "  initcap(salutation.sac_alias)||'. '|| initcap(HOC_PTNAME) ptname, "
                sSql = sSql + "  PTN_YEARAGE "
                sSql = sSql + "  || 'Y ' "
                sSql = sSql + "  || PTN_MONTHAGE "
                sSql = sSql + "  || 'M ' "
                sSql = sSql + "  || PTN_DAYAGE "
                sSql = sSql + "  || 'D ' AGE, "
                sSql = sSql + "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Others') GENDER, "

                sSql = sSql + "  MRETMAST.DO_CODE, "
                sSql = sSql + "  MRN_NETAMT net, "
                ' Return amounts are negated, so they offset bills when ptpayable is summed. For
                ' example, a 500 bill and a 120 return give 500 + (-120) = 380.
                sSql = sSql + "  RPN_FINALRTPTPAYABLE *-1 ptpayable, "
                sSql = sSql + "  MRETMAST.US_CODE , "
                sSql = sSql + "  MRETMAST.OU_CODE OU_CODE, "
                sSql = sSql + "  '' CN_CODE, "
                sSql = sSql + "  '' BL_CODE, "
                sSql = sSql + "  INITCAP(USERS.USC_NAME) USNAME, "
                sSql = sSql + "  INITCAP(PHARMACY.PHC_NAME) OUNAME, "
                sSql = sSql + "  0 ADVANCE,'' IP_NO,'' billserial "
                sSql = sSql + "FROM MRETMAST,SALUTATION,USERS,PATIENT,PHARMACY "
                sSql = sSql + "WHERE MRD_DATE            >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND MRD_DATE            <= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND MRC_CACR            IN ( 'C','R') "
                sSql = sSql + "AND MRC_CANCEL           = 'P' "
                sSql = sSql + "AND RPN_FINALRTPTPAYABLE > 0 "
                ' (+) is Oracle's outer-join marker. Returns whose PT_NO has no PATIENT row are
                ' still listed, with PATIENT's columns null.
                sSql = sSql + "AND MRETMAST.PT_NO       =PATIENT.PT_NO(+) "
                sSql = sSql + "AND MRETMAST.SA_CODE=SALUTATION.SA_CODE "
                sSql = sSql + "AND MRETMAST.US_CODE=USERS.US_CODE "
                sSql = sSql + "AND MRETMAST.OU_CODE=PHARMACY.OU_CODE "
                ' Reuses the same sPH text as the bill branch. Here PHARMACY.OU_CODE is joined to
                ' MRETMAST.OU_CODE, so the filter applies to the returns' outlet code in the same
                ' way.
                sSql = sSql + "AND MH_CODE              = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'  " & sPH
                If billno <> "" Then
                    sSql = sSql + "  AND MR_NO LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    sSql = sSql + " AND upper(HOC_PTNAME) LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", ptname)
                End If
                If bmcslno <> "" Then
                    sSql = sSql + "  AND MRC_SLNO = ? "
                    comm.Parameters.AddWithValue("?", bmcslno)
                End If
                If ptno <> "" Then
                    ' PT_NO is qualified because both MRETMAST and PATIENT are in this FROM list.
                    sSql = sSql + "  AND MRETMAST.PT_NO = ? "
                    comm.Parameters.AddWithValue("?", ptno)
                End If
            End If


            ' Joins the pharmacy block to the OP block only in the combined report. When a single
            ' module is requested, no leading UNION ALL is emitted.
            If mdl = "" Then
                sSql = sSql + "UNION ALL "
            End If
            If mdl = "" Or mdl = "OP" Then
                If mdl = "OP" And Len(sfiltercondition) > 0 Then
                    sOPCOUNTER = sfiltercondition
                    ' Qualifies CN_CODE as OPCOUNTER's column. The OP filter targets CN_CODE,
                    ' whereas the PH and LB filters target OU_CODE, so sfiltercondition must be
                    ' phrased for the module being requested.
                    sOPCOUNTER = sOPCOUNTER.Replace("CN_CODE", "OPCOUNTER.CN_CODE")
                End If
                sSql = sSql + "SELECT 'OP Billing' Module, "
                sSql = sSql + "  RP_NO BillNo, "
                sSql = sSql + "  Decode (RPC_CACR,'C','Cash','Credit') BillMode, "
                sSql = sSql + "  RPD_DATE BMD_DATE, "

                sSql = sSql + "  RECEIPTMAST.RPC_SLNO BMC_SLNO, "
                sSql = sSql + "  RECEIPTMAST.PT_NO ptno, "
                sSql = sSql + "  initcap(salutation.sac_alias)||'. '|| initcap(PATIENT.PTC_PTNAME) ptname, "
                sSql = sSql + "  PTN_YEARAGE "
                sSql = sSql + "  || 'Y ' "
                sSql = sSql + "  || PTN_MONTHAGE "
                sSql = sSql + "  || 'M ' "
                sSql = sSql + "  || PTN_DAYAGE "
                sSql = sSql + "  || 'D ' AGE, "


                sSql = sSql + "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Others') GENDER, "

                sSql = sSql + "  RECEIPTMAST.DO_CODE, "
                sSql = sSql + "  RPN_NETAMT net , "
                sSql = sSql + "  RPN_PTPAYABLE ptpayable, "
                sSql = sSql + "  RECEIPTMAST.US_CODE, "
                ' OP rows have no OU_CODE. The counter code goes in CN_CODE, and the counter
                ' description fills OUNAME.
                sSql = sSql + "  '' OU_CODE, "
                sSql = sSql + "  RECEIPTMAST.CN_CODE CN_CODE, "
                sSql = sSql + "  RECEIPTMAST.BL_CODE BL_CODE, "
                sSql = sSql + "  INITCAP(USERS.USC_NAME) USNAME, "
                sSql = sSql + "  INITCAP(OPCOUNTER.CNC_DESC) OUNAME, "
                sSql = sSql + "  0 ADVANCE,'' IP_NO,'' billserial "
                sSql = sSql + "FROM RECEIPTMAST,SALUTATION,USERS,PATIENT,OPCOUNTER "
                sSql = sSql + "WHERE RPD_DATE     >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND RPD_DATE     <= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND RPC_CACR     IN ( 'C','R') "
                sSql = sSql + "AND RPC_CANCEL    = 'P' "
                sSql = sSql + "AND RPN_PTPAYABLE > 0 "
                sSql = sSql + "AND RECEIPTMAST.PT_NO  =PATIENT.PT_NO(+) "
                sSql = sSql + "AND RECEIPTMAST.SA_CODE=SALUTATION.SA_CODE "
                sSql = sSql + "AND RECEIPTMAST.US_CODE=USERS.US_CODE "
                sSql = sSql + "AND RECEIPTMAST.CN_CODE=OPCOUNTER.CN_CODE "
                ' OP bills and refunds share the sOPCOUNTER text. In the refund branch, OPCOUNTER
                ' is joined on REFUNDRECEIPTMAST.CN_CODE, so the filter applies to the refund's
                ' counter.
                sSql = sSql + "AND MH_CODE       = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'  " & sOPCOUNTER

                If billno <> "" Then
                    sSql = sSql + "  AND RP_NO LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    sSql = sSql + " AND upper(PTC_PTNAME) LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", ptname)
                End If
                If bmcslno <> "" Then
                    sSql = sSql + "  AND RECEIPTMAST.RPC_SLNO = ? "
                    comm.Parameters.AddWithValue("?", bmcslno)
                End If
                If ptno <> "" Then
                    sSql = sSql + "  AND RECEIPTMAST.PT_NO = ? "
                    comm.Parameters.AddWithValue("?", ptno)
                End If

                sSql = sSql + "UNION ALL "

                sSql = sSql + "SELECT  'OP Return' Module, "
                sSql = sSql + "  RF_NO BillNo, "
                sSql = sSql + "  Decode (RFC_CACR,'C','Cash','Credit') BillMode, "
                sSql = sSql + "  RFD_DATE BMD_DATE, "

                sSql = sSql + "  RFC_SLNO BMC_SLNO, "
                sSql = sSql + "  RECEIPTMAST.PT_NO ptno, "
                sSql = sSql + "  initcap(salutation.sac_alias)||'. '|| initcap(PATIENT.PTC_PTNAME) ptname, "
                sSql = sSql + "  PTN_YEARAGE "
                sSql = sSql + "  || 'Y ' "
                sSql = sSql + "  || PTN_MONTHAGE "
                sSql = sSql + "  || 'M ' "
                sSql = sSql + "  || PTN_DAYAGE "
                sSql = sSql + "  || 'D ' AGE, "
                sSql = sSql + "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Others') GENDER, "

                sSql = sSql + "  RECEIPTMAST.DO_CODE, "
                sSql = sSql + "  RFN_NETAMT net, "
                ' The RPN_RTPTPAYABLE > 0 condition below keeps this negated value strictly
                ' negative.
                sSql = sSql + "  RPN_RTPTPAYABLE *-1 ptpayable, "
                sSql = sSql + "  REFUNDRECEIPTMAST.US_CODE, "
                sSql = sSql + "  '' OU_CODE, "
                sSql = sSql + "  REFUNDRECEIPTMAST.CN_CODE CN_CODE, "
                sSql = sSql + "  '' BL_CODE, "
                sSql = sSql + "  INITCAP(USERS.USC_NAME) USNAME, "
                sSql = sSql + "  INITCAP(OPCOUNTER.CNC_DESC) OUNAME, "
                sSql = sSql + "  0 ADVANCE,'' IP_NO,'' billserial "
                sSql = sSql + "FROM REFUNDRECEIPTMAST, "
                sSql = sSql + "  RECEIPTMAST,SALUTATION,USERS,PATIENT,OPCOUNTER "
                ' A refund is tied to its original receipt through RPC_SLNO, which supplies the
                ' patient number, salutation and doctor. The user, counter, date and MH_CODE come
                ' from the refund row itself.
                sSql = sSql + "WHERE REFUNDRECEIPTMAST.RPC_SLNO= RECEIPTMAST.RPC_SLNO "
                sSql = sSql + "AND RFD_DATE                    >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND RFD_DATE                    <= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND RFC_CACR                    IN ( 'C','R') "
                sSql = sSql + "AND REFUNDRECEIPTMAST.RFC_CANCEL = 'P' "
                sSql = sSql + "AND RPN_RTPTPAYABLE              > 0 "
                sSql = sSql + "AND RECEIPTMAST.PT_NO            =PATIENT.PT_NO(+) "
                sSql = sSql + "AND RECEIPTMAST.SA_CODE=SALUTATION.SA_CODE "
                sSql = sSql + "AND REFUNDRECEIPTMAST.US_CODE=USERS.US_CODE "
                sSql = sSql + "AND REFUNDRECEIPTMAST.CN_CODE    =OPCOUNTER.CN_CODE "
                sSql = sSql + "AND REFUNDRECEIPTMAST.MH_CODE    = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'  " & sOPCOUNTER
                If billno <> "" Then
                    sSql = sSql + "  AND RF_NO LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    sSql = sSql + " AND upper(PTC_PTNAME) LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", ptname)
                End If
                If bmcslno <> "" Then
                    ' bmcslno matches the refund's own serial RFC_SLNO, not the original receipt's
                    ' RPC_SLNO.
                    sSql = sSql + "  AND RFC_SLNO = ? "
                    comm.Parameters.AddWithValue("?", bmcslno)
                End If
                If ptno <> "" Then
                    sSql = sSql + "  AND RECEIPTMAST.PT_NO = ? "
                    comm.Parameters.AddWithValue("?", ptno)
                End If

            End If

            ' Separates the OP block from the LB block, and only in the combined report.
            If mdl = "" Then
                sSql = sSql + "UNION ALL "
            End If

            ' General billing and its refunds come from BILLMAST and REFUNDBILLMAST, with counter
            ' names from BILLCOUNTER.
            If mdl = "" Or mdl = "LB" Then
                If mdl = "LB" And Len(sfiltercondition) > 0 Then
                    sLAB = sfiltercondition
                    ' Qualifies OU_CODE as BILLCOUNTER's column. Both LB branches join on it:
                    ' BILLMAST.OU_CODE for bills and REFUNDBILLMAST.OU_CODE for refunds.
                    sLAB = sLAB.Replace("OU_CODE", "BILLCOUNTER.OU_CODE")
                End If
                sSql = sSql + "SELECT   'Billing' Module, "

                sSql = sSql + "  BM_NO BillNo, "
                sSql = sSql + "  Decode (BMC_CACR,'C','Cash','Credit') BillMode, "
                sSql = sSql + "  BMD_DATE, "

                sSql = sSql + "  BMC_SLNO, "
                sSql = sSql + "  PT_NO ptno, "
                sSql = sSql + "  initcap(salutation.sac_alias)||'. '|| initcap(PTC_NAME) ptname, "


                sSql = sSql + "  PTN_YEARAGE "
                sSql = sSql + "  || 'Y ' "
                sSql = sSql + "  || PTN_MONTHAGE "
                sSql = sSql + "  || 'M ' "
                sSql = sSql + "  || PTN_DAYAGE "
                sSql = sSql + "  || 'D ' AGE, "
                sSql = sSql + "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Others') GENDER, "

                sSql = sSql + "  BILLMAST.DO_CODE, "
                sSql = sSql + "  BMN_NETAMT net, "
                sSql = sSql + "  RPN_PTPAYABLE ptpayable, "
                sSql = sSql + "  BILLMAST.US_CODE, "
                sSql = sSql + "  BILLMAST.OU_CODE, "
                sSql = sSql + "  CN_CODE, "
                sSql = sSql + "  '' BL_CODE, "
                sSql = sSql + "  INITCAP(USERS.USC_NAME) USNAME, "
                sSql = sSql + "  INITCAP(BILLCOUNTER.BCC_DESC) OUNAME, "
                sSql = sSql + "  0 ADVANCE,BILLMAST.IP_NO,'' billserial "
                sSql = sSql + "FROM BILLMAST,SALUTATION,USERS,BILLCOUNTER "
                sSql = sSql + "WHERE BMD_DATE     >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND BMD_DATE     <= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND BMC_CACR     IN ( 'C','R') "
                sSql = sSql + "AND BMC_CANCEL    = 'P' "
                sSql = sSql + "AND RPN_PTPAYABLE > 0 "

                sSql = sSql + "AND BILLMAST.SA_CODE=SALUTATION.SA_CODE "
                sSql = sSql + "AND BILLMAST.US_CODE=USERS.US_CODE "
                sSql = sSql + "AND BILLMAST.OU_CODE =BILLCOUNTER.OU_CODE "
                sSql = sSql + "AND BILLMAST.MH_CODE       = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'  " & sLAB
                If billno <> "" Then
                    sSql = sSql + "  AND BM_NO LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", billno)
                End If

                If ptname <> "" Then
                    ' The patient name here comes from PTC_NAME, and the same upper-case
                    ' requirement on ptname applies.
                    sSql = sSql + " AND upper(PTC_NAME) LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", ptname)
                End If

                If bmcslno <> "" Then
                    sSql = sSql + "  AND BMC_SLNO = ? "
                    comm.Parameters.AddWithValue("?", bmcslno)
                End If
                If ptno <> "" Then
                    sSql = sSql + "  AND PT_NO = ? "
                    comm.Parameters.AddWithValue("?", ptno)
                End If

                sSql = sSql + "UNION ALL "

                sSql = sSql + "SELECT 'Billing Return' Module, "
                sSql = sSql + "  RF_NO BillNo, "
                sSql = sSql + "  Decode (RFC_CACR,'C','Cash','Credit') BillMode, "
                sSql = sSql + "  RFD_DATE BMD_DATE, "

                sSql = sSql + "  RFC_SLNO BMC_SLNO, "
                sSql = sSql + "  PT_NO ptno, "
                sSql = sSql + "  initcap(salutation.sac_alias)||'. '||INITCAP(PTC_NAME) ptname, "
                sSql = sSql + "  PTN_YEARAGE "
                sSql = sSql + "  || 'Y ' "
                sSql = sSql + "  || PTN_MONTHAGE "
                sSql = sSql + "  || 'M ' "
                sSql = sSql + "  || PTN_DAYAGE "
                sSql = sSql + "  || 'D ' AGE, "
                sSql = sSql + "  DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','Others') GENDER, "
                sSql = sSql + "  BILLMAST.DO_CODE, "
                sSql = sSql + "  RFN_NETAMT net, "
                sSql = sSql + "  RPN_RTPTPAYABLE *-1 ptpayable, "
                sSql = sSql + "  REFUNDBILLMAST.US_CODE, "
                sSql = sSql + "  REFUNDBILLMAST.OU_CODE, "
                sSql = sSql + "  '' CN_CODE, "
                sSql = sSql + "  '' BL_CODE, "
                sSql = sSql + "  INITCAP(USERS.USC_NAME) USNAME, "
                sSql = sSql + "  INITCAP(BILLCOUNTER.BCC_DESC) OUNAME, "
                ' On refund rows, billserial carries the original bill's BMC_SLNO, linking each
                ' refund to the bill it reverses. Every other branch leaves billserial empty.
                sSql = sSql + "  0 ADVANCE,BILLMAST.IP_NO,BILLMAST.BMC_SLNO billserial "
                sSql = sSql + "FROM REFUNDBILLMAST, "
                sSql = sSql + "  BILLMAST,SALUTATION,USERS,BILLCOUNTER "
                ' Refunds take IP_NO, doctor and salutation from the original bill, joined through
                ' BMC_SLNO.
                sSql = sSql + "WHERE REFUNDBILLMAST.BMC_SLNO = BILLMAST.BMC_SLNO "
                sSql = sSql + "AND RFD_DATE              >=TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND RFD_DATE              <=TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                sSql = sSql + "AND RFC_CACR              IN ( 'C','R') "
                sSql = sSql + "AND RFC_CANCEL             = 'P' "
                sSql = sSql + "AND RPN_RTPTPAYABLE        > 0 "
                sSql = sSql + "AND BILLMAST.SA_CODE=SALUTATION.SA_CODE "
                sSql = sSql + "AND REFUNDBILLMAST.US_CODE=USERS.US_CODE "
                sSql = sSql + "AND REFUNDBILLMAST.OU_CODE    =BILLCOUNTER.OU_CODE "
                sSql = sSql + "AND REFUNDBILLMAST.MH_CODE = '" & HttpContext.Current.Session("HoCode").ToString.Trim & "'  " & sLAB
                If billno <> "" Then
                    sSql = sSql + "  AND RF_NO LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    sSql = sSql + " AND upper(PTC_NAME) LIKE '%' || ? || '%' "
                    comm.Parameters.AddWithValue("?", ptname)
                End If
                If bmcslno <> "" Then
                    sSql = sSql + "  AND RFC_SLNO = ? "
                    comm.Parameters.AddWithValue("?", bmcslno)
                End If
                If ptno <> "" Then
                    sSql = sSql + "  AND PT_NO = ? "
                    comm.Parameters.AddWithValue("?", ptno)
                End If

            End If
            ' Orders the whole union by column position: first 4 (the BMD_DATE column), then
            ' Module, then BillNo. These positions must stay aligned if columns are added or
            ' reordered. If mdl is anything other than '', PH, OP or LB, no SELECT was built, so
            ' the statement is only this clause and execution fails into the Catch.
            sSql = sSql + "ORDER BY 4,1,2 "

            ' Placeholders and parameters were collected alongside sSql, so the command text is
            ' set only after the full union is built.
            comm.CommandText = sSql

            Using oreader As OleDbDataReader = comm.ExecuteReader()
                ' DataTable.Load reads every row and takes its column names from the reader, that
                ' is, from the first SELECT's aliases. The Using block disposes the reader before
                ' the connection is closed.
                dt.Load(oreader)

            End Using
            conn.Close()
            Return dt

        Catch ex As Exception

            ' Logs the class name, method name, exception message and the request's raw URL
            ' through AppSettings, and passes the exception itself as well.
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                System.Reflection.MethodBase.GetCurrentMethod().Name & _
                " , Exception: " & ex.Message & _
                " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & _
                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing, which signals failure, as distinct from an empty
            ' DataTable, which means no matching rows.
            Return Nothing
        Finally
            ' Runs after both the successful Return and the Catch's Return, so the command and
            ' connection are disposed on either path.
            comm.Dispose()
            conn.Dispose()
        End Try

    End Function


End Class
