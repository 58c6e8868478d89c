' Builds one of four Oracle-dialect queries, chosen by the Type code, runs it over an OleDb
' connection and returns the rows as a DataTable. Each branch starts from SURMAST and outer-joins
' DEPARTMENT, an operation-amount table, SURTHEATER- and SURANESTH-style charge tables, ANESTYPE
' and a surgeon-fee table. Every joined charge table is restricted to the HoCode value held in the
' current web session. Per-component charges and their sum, Surgtotal, are computed in SQL. Caller
' text from sFilter is appended before a fixed ORDER BY, and any failure is logged through
' AppSettings and returned as Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb.OleDbConnection
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.AppSettings


Partial Public Class SettingsDAL


#Region "Surgery"
    ''' <summary>
    ''' Type picks the branch. NI and SI read tables that carry room categories and tag rows 'IP';
    ''' NO and SO read the OP-prefixed tables, which have none, and tag rows 'OP'. SI and SO read
    ''' the scheme variants and apply discounts. The method must run inside an HTTP request whose
    ''' session holds HoCode, because every branch reads it and the Catch block reads the request
    ''' URL.
    ''' </summary>
    Public Function GetSurgeryDetailsFD(ByVal Type As String, Optional ByVal sFilter As String = "") As DataTable
        Dim oApp As New AppSettings
        Dim oCon As New System.Data.OleDb.OleDbConnection()
        Dim oCmd As New System.Data.OleDb.OleDbCommand
        ' DataTable.Load fills this from the reader, so its columns take the SELECT aliases. NI
        ' and SI also return RC_CODE and RCC_STATUS, while NO and SO do not.
        Dim dt As New DataTable
        ' If Type matches no Case, this stays empty and the command text becomes only the filter
        ' plus the ORDER BY clause. That is not a complete statement, so execution throws and the
        ' method returns Nothing.
        Dim sSql As String = ""

        Try

            ' The connection string comes from AppSettings. Parameters added below are bound in
            ' the order their ? markers are appended to sSql.
            oCon.ConnectionString = oApp.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            Select Case Type
                Case "NI"
                    sSql = "SELECT DEPARTMENT.DP_CODE, "
                    sSql += "    Initcap(DEPARTMENT.DPC_DESC)DPC_DESC, "
                    sSql += "    ROOMCATEGORY.RC_CODE, "
                    sSql += "    Initcap(ROOMCATEGORY.RCC_DESC)RCC_DESC, "
                    sSql += "    SURMAST.SR_CODE, "
                    sSql += "    Initcap(SURMAST.SRC_DESC)SRC_DESC, "
                    sSql += "    SURMAST.SRC_ALIAS, "
                    sSql += "    SURMAST.SRC_STATUS, "
                    ' NVL reports a missing operation amount as 0 in this column.
                    sSql += "    NVL(SUROPERATION.SRN_AMOUNT,0) SRN_AMOUNT, "
                    sSql += "    DEPARTMENT.DPC_STATUS, "
                    sSql += "    ROOMCATEGORY.RCC_STATUS, "
                    ' Literal tag that lets callers tell these rows from the 'OP' rows of the NO
                    ' and SO branches.
                    sSql += "    'IP' SURType, "
                    sSql += "    initcap(anestype.ANC_DESC)ANC_DESC, "
                    ' DECODE on the percent chooses the charge. When SRN_PER is null or 0, the
                    ' flat SRN_AMOUNT of the SURTHEATER row is used; otherwise the charge is that
                    ' percent of the operation amount. Example: operation 5000 with SRN_PER 10
                    ' gives 500, and SRN_PER 0 with SRN_AMOUNT 750 gives 750.
                    sSql += "    DECODE(NVL(SURTHEATER.SRN_PER,0),0,NVL(SURTHEATER.SRN_AMOUNT,0),((SUROPERATION.SRN_AMOUNT                 *surtheater.srn_per)/100)) ThAmount, "
                    sSql += "    DECODE(NVL(suranesth.srn_per ,0),0,NVL(suranesth.SRN_AMOUNT,0),((SUROPERATION.SRN_AMOUNT                  *suranesth.srn_per)/100)) AnasthAmount, "
                    ' The five fee columns apply the same percent-or-flat rule pairwise within one
                    ' SURGEONFEE row (guest, chief, 1st, 2nd and 3rd asst). A single row can
                    ' therefore mix percent-based and flat fees.
                    sSql += "    DECODE(NVL(surgeonfee.srn_guestper ,0),0,NVL(surgeonfee.srn_guestamount,0),((SUROPERATION.SRN_AMOUNT      *surgeonfee.srn_guestper)/100)) GuestAmount, "
                    sSql += "    DECODE(NVL(surgeonfee.srn_chiefper ,0),0,NVL(surgeonfee.srn_chiefamount,0),((SUROPERATION.SRN_AMOUNT      *surgeonfee.srn_chiefper )/100)) ChifAmount, "
                    sSql += "    DECODE(NVL(surgeonfee.srn_1stasstper ,0),0,NVL(surgeonfee.srn_1stasstamount ,0),((SUROPERATION.SRN_AMOUNT *surgeonfee.srn_1stasstper )/100)) FirstSurgAmount, "
                    sSql += "    DECODE(NVL(surgeonfee.srn_2ndasstper ,0),0,NVL(surgeonfee.srn_2ndasstamount ,0),((SUROPERATION.SRN_AMOUNT *surgeonfee.srn_2ndasstper )/100)) SecondSurgAmount, "
                    sSql += "    DECODE(NVL(surgeonfee.srn_3rdasstper ,0),0,NVL(surgeonfee.srn_3rdasstamount ,0),((SUROPERATION.SRN_AMOUNT *surgeonfee.srn_3rdasstper )/100)) ThirdSurgAmount, "
                    ' Empty placeholder so this branch exposes the same SCC_DESC column as the
                    ' scheme branches, letting the shared ORDER BY on SCC_DESC resolve.
                    sSql += "   '' SCC_DESC,"
                    ' Surgtotal repeats every charge expression because a SELECT-list alias cannot
                    ' be referenced elsewhere in the same SELECT. Any edit to a charge formula
                    ' above must be copied here. Example: operation 5000, SURTHEATER 10% (500),
                    ' SURANESTH flat 750, chief 20% (1000) and other fees 0 give 7250.
                    sSql += "    (NVL(SUROPERATION.SRN_AMOUNT,0) + "
                    sSql += "    DECODE(NVL(SURTHEATER.SRN_PER,0),0,NVL(SURTHEATER.SRN_AMOUNT,0),((SUROPERATION.SRN_AMOUNT                 *surtheater.srn_per)/100)) + "
                    sSql += "    DECODE(NVL(suranesth.srn_per ,0),0,NVL(suranesth.SRN_AMOUNT,0),((SUROPERATION.SRN_AMOUNT                  *suranesth.srn_per)/100)) + "
                    sSql += "    DECODE(NVL(surgeonfee.srn_guestper ,0),0,NVL(surgeonfee.srn_guestamount,0),((SUROPERATION.SRN_AMOUNT      *surgeonfee.srn_guestper)/100)) + "
                    sSql += "    DECODE(NVL(surgeonfee.srn_chiefper ,0),0,NVL(surgeonfee.srn_chiefamount,0),((SUROPERATION.SRN_AMOUNT      *surgeonfee.srn_chiefper )/100)) + "
                    sSql += "    DECODE(NVL(surgeonfee.srn_1stasstper ,0),0,NVL(surgeonfee.srn_1stasstamount ,0),((SUROPERATION.SRN_AMOUNT *surgeonfee.srn_1stasstper )/100)) + "
                    sSql += "    DECODE(NVL(surgeonfee.srn_2ndasstper ,0),0,NVL(surgeonfee.srn_2ndasstamount ,0),((SUROPERATION.SRN_AMOUNT *surgeonfee.srn_2ndasstper )/100)) + "
                    sSql += "    DECODE(NVL(surgeonfee.srn_3rdasstper ,0),0,NVL(surgeonfee.srn_3rdasstamount ,0),((SUROPERATION.SRN_AMOUNT *surgeonfee.srn_3rdasstper )/100)) ) Surgtotal"
                    ' These are comma joins. The (+) marker in WHERE flags the side that may be
                    ' missing, making each join a left outer join onto the unmarked table.
                    sSql += "  FROM DEPARTMENT, "
                    sSql += "    SURMAST, "
                    sSql += "    SUROPERATION, "
                    sSql += "    ROOMCATEGORY, "
                    sSql += "    SURTHEATER, "
                    sSql += "    suranesth, "
                    sSql += "    anestype, "
                    sSql += "    surgeonfee "
                    ' DEPARTMENT is optional, so DP_CODE and DPC_DESC come back null when no
                    ' department matches.
                    sSql += "  WHERE SURMAST.DP_CODE      = DEPARTMENT.DP_CODE(+) "
                    sSql += "  AND SUROPERATION.SR_CODE(+)   = SURMAST.SR_CODE "
                    sSql += "  AND SUROPERATION.RC_CODE   = ROOMCATEGORY.RC_CODE(+) "
                    ' This condition has no (+), so only SURMAST rows with a SUROPERATION row for
                    ' the session's HoCode are returned. The outer marker on the SR_CODE join
                    ' above does not keep surgeries lacking one.
                    sSql += "  AND suroperation.src_mhcode =  ?"
                    ' OleDb binds ? markers by position, not by name. Each AddWithValue must
                    ' therefore follow the same order as the markers, and the same session value
                    ' is added once per marker.
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND suroperation.sr_code    = surtheater.sr_code(+) "
                    sSql += "  AND suroperation.rc_code    = surtheater.rc_code(+) "
                    sSql += "  AND suroperation.src_mhcode = surtheater.src_mhcode(+) "
                    ' Placing the HoCode test on the (+) side limits which SURTHEATER rows join
                    ' instead of discarding result rows. A surgery with no matching SURTHEATER row
                    ' still appears, and its ThAmount evaluates to 0 through the NVLs.
                    sSql += "  AND surtheater.src_mhcode(+) =  ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND suroperation.rc_code    = suranesth.rc_code(+) "
                    sSql += "  AND suroperation.sr_code    = suranesth.sr_code(+) "
                    sSql += "  AND suroperation.src_mhcode = suranesth.src_mhcode(+) "
                    sSql += "  AND suranesth.src_mhcode(+) =  ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ' ANESTYPE is reached through SURANESTH. If several SURANESTH rows match one
                    ' SR_CODE and RC_CODE, each produces its own result row, differing in ANC_DESC
                    ' and AnasthAmount.
                    sSql += "  AND suranesth.an_code       = anestype.an_code(+) "
                    sSql += "  AND suroperation.sr_code    =surgeonfee.sr_code(+) "
                    sSql += "  AND suroperation.rc_code    =surgeonfee.rc_code(+) "
                    sSql += "  AND suroperation.src_mhcode =surgeonfee.src_mhcode(+) "
                    sSql += "  AND surgeonfee.src_mhcode(+) =  ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ' Only SURMAST rows with SRC_STATUS 'Y' are listed. DPC_STATUS and RCC_STATUS
                    ' are returned but are not filtered on.
                    sSql += "  AND SURMAST.SRC_STATUS      = 'Y' "

                ' Same shape as NI, but priced from the scheme tables. Each SUROPERATIONSCHEME row
                ' of a surgery yields a row labelled with its SCC_DESC. Discounts are taken from
                ' the operation, SURTHEATERSCHEME and SURANESTHSCHEME charges, but not from
                ' surgeon fees.
                Case "SI"
                    'Added Initcap in Schemedesc
                    sSql = "SELECT DEPARTMENT.DP_CODE, "
                    sSql += "    Initcap(DEPARTMENT.DPC_DESC)DPC_DESC, "
                    sSql += "    ROOMCATEGORY.RC_CODE, "
                    sSql += "    Initcap(ROOMCATEGORY.RCC_DESC)RCC_DESC, "
                    sSql += "    SURMAST.SR_CODE, "
                    sSql += "    Initcap(SURMAST.SRC_DESC)SRC_DESC, "
                    sSql += "    SURMAST.SRC_ALIAS, "
                    sSql += "    SURMAST.SRC_STATUS, "
                    ' With no Srn_Discountper, the scheme amount is used as is; otherwise that
                    ' percent is subtracted. Example: 5000 with discount 10 gives 5000 - 500 =
                    ' 4500.
                    sSql += "   DECODE(NVL(suroperationscheme.Srn_Discountper,0),0,NVL(suroperationscheme.SRN_AMOUNT,0),NVL(suroperationscheme.SRN_AMOUNT,0)-((NVL(suroperationscheme.SRN_AMOUNT,0) *suroperationscheme.Srn_Discountper)/100)) SRN_AMOUNT, "
                    sSql += "    DEPARTMENT.DPC_STATUS, "
                    sSql += "    ROOMCATEGORY.RCC_STATUS, "
                    sSql += "    'IP' SURType, "
                    sSql += "    Initcap(anestype.ANC_DESC)ANC_DESC, "
                    ' The outer DECODE picks either the flat amount or SRN_PER percent of the
                    ' undiscounted scheme operation amount. The inner DECODE then takes this row's
                    ' own discount off whichever was picked. Example: operation 5000, SRN_PER 20
                    ' and discount 10 give 1000 minus 100 = 900, because the base is 5000, not the
                    ' discounted 4500.
                    sSql += "    DECODE(NVL(surtheaterscheme.SRN_PER,0),0,(DECODE(NVL(surtheaterscheme.Srn_Discountper,0),0,NVL(surtheaterscheme.SRN_AMOUNT,0),surtheaterscheme.SRN_AMOUNT-((surtheaterscheme.SRN_AMOUNT *surtheaterscheme.Srn_Discountper)/100))),(DECODE(NVL(surtheaterscheme.Srn_Discountper,0),0,((NVL(suroperationscheme.SRN_AMOUNT,0) *surtheaterscheme.srn_per)/100),((NVL(suroperationscheme.SRN_AMOUNT,0) *surtheaterscheme.srn_per)/100)- ((((NVL(suroperationscheme.SRN_AMOUNT,0) *surtheaterscheme.srn_per)/100) * surtheaterscheme.Srn_Discountper)/100)))) ThAmount,"

                    ' SURANESTHSCHEME follows the same two-level rule as the line above, with its
                    ' own SRN_PER, flat amount and discount.
                    sSql += "    DECODE(NVL(suranesthscheme.srn_per,0),0,(DECODE(NVL(suranesthscheme.Srn_Discountper,0),0,NVL(suranesthscheme.SRN_AMOUNT,0),suranesthscheme.SRN_AMOUNT-((suranesthscheme.SRN_AMOUNT *suranesthscheme.Srn_Discountper)/100))),(DECODE(NVL(suranesthscheme.Srn_Discountper,0),0,((NVL(suroperationscheme.SRN_AMOUNT,0) *suranesthscheme.srn_per)/100),((NVL(suroperationscheme.SRN_AMOUNT,0) *suranesthscheme.srn_per)/100)- ((((NVL(suroperationscheme.SRN_AMOUNT,0) *suranesthscheme.srn_per)/100) * suranesthscheme.Srn_Discountper)/100)))) AnasthAmount,"

                    ' Fees come from the plain SURGEONFEE table, joined without a scheme code, so
                    ' every scheme of a surgery gets the same fees. Percent fees use the
                    ' undiscounted scheme operation amount, and no discount is taken.
                    sSql += "    DECODE(NVL(surgeonfee.srn_guestper ,0),0,NVL(surgeonfee.srn_guestamount,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_guestper)/100)) GuestAmount,"
                    sSql += "    DECODE(NVL(surgeonfee.srn_chiefper ,0),0,NVL(surgeonfee.srn_chiefamount,0),((NVL(suroperationscheme.SRN_AMOUNT,0) *surgeonfee.srn_chiefper )/100)) ChifAmount,"
                    sSql += "    DECODE(NVL(surgeonfee.srn_1stasstper ,0),0,NVL(surgeonfee.srn_1stasstamount ,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_1stasstper )/100)) FirstSurgAmount,"
                    sSql += "    DECODE(NVL(surgeonfee.srn_2ndasstper ,0),0,NVL(surgeonfee.srn_2ndasstamount ,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_2ndasstper )/100)) SecondSurgAmount,"
                    sSql += "    DECODE(NVL(surgeonfee.srn_3rdasstper ,0),0,NVL(surgeonfee.srn_3rdasstamount ,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_3rdasstper )/100)) ThirdSurgAmount ,"
                    ' Null when SC_CODE has no SCHEMEMAST match.
                    sSql += "    Initcap(schememast.SCC_DESC)SCC_DESC,"
                    ' Sum of the discounted operation amount and the six other charges, each
                    ' expression repeated as in NI. Example: 4500 + 900 + the anaesthesia and fee
                    ' charges.
                    sSql += "    (DECODE(NVL(suroperationscheme.Srn_Discountper,0),0,NVL(suroperationscheme.SRN_AMOUNT,0),NVL(suroperationscheme.SRN_AMOUNT,0)-((NVL(suroperationscheme.SRN_AMOUNT,0) *suroperationscheme.Srn_Discountper)/100)) +"
                    sSql += "    DECODE(NVL(surtheaterscheme.SRN_PER,0),0,(DECODE(NVL(surtheaterscheme.Srn_Discountper,0),0,NVL(surtheaterscheme.SRN_AMOUNT,0),surtheaterscheme.SRN_AMOUNT-((surtheaterscheme.SRN_AMOUNT *surtheaterscheme.Srn_Discountper)/100))),(DECODE(NVL(surtheaterscheme.Srn_Discountper,0),0,((NVL(suroperationscheme.SRN_AMOUNT,0) *surtheaterscheme.srn_per)/100),((NVL(suroperationscheme.SRN_AMOUNT,0) *surtheaterscheme.srn_per)/100)- ((((NVL(suroperationscheme.SRN_AMOUNT,0) *surtheaterscheme.srn_per)/100) * surtheaterscheme.Srn_Discountper)/100))))+"
                    sSql += "    DECODE(NVL(suranesthscheme.srn_per,0),0,(DECODE(NVL(suranesthscheme.Srn_Discountper,0),0,NVL(suranesthscheme.SRN_AMOUNT,0),suranesthscheme.SRN_AMOUNT-((suranesthscheme.SRN_AMOUNT *suranesthscheme.Srn_Discountper)/100))),(DECODE(NVL(suranesthscheme.Srn_Discountper,0),0,((NVL(suroperationscheme.SRN_AMOUNT,0) *suranesthscheme.srn_per)/100),((NVL(suroperationscheme.SRN_AMOUNT,0) *suranesthscheme.srn_per)/100)- ((((NVL(suroperationscheme.SRN_AMOUNT,0) *suranesthscheme.srn_per)/100) * suranesthscheme.Srn_Discountper)/100)))) +"
                    sSql += "    DECODE(NVL(surgeonfee.srn_guestper ,0),0,NVL(surgeonfee.srn_guestamount,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_guestper)/100))+"
                    sSql += "    DECODE(NVL(surgeonfee.srn_chiefper ,0),0,NVL(surgeonfee.srn_chiefamount,0),((NVL(suroperationscheme.SRN_AMOUNT,0) *surgeonfee.srn_chiefper )/100))+"
                    sSql += "    DECODE(NVL(surgeonfee.srn_1stasstper ,0),0,NVL(surgeonfee.srn_1stasstamount ,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_1stasstper )/100))+"
                    sSql += "    DECODE(NVL(surgeonfee.srn_2ndasstper ,0),0,NVL(surgeonfee.srn_2ndasstamount ,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_2ndasstper )/100))+"
                    sSql += "    DECODE(NVL(surgeonfee.srn_3rdasstper ,0),0,NVL(surgeonfee.srn_3rdasstamount ,0),((NVL(suroperationscheme.SRN_AMOUNT,0)*surgeonfee.srn_3rdasstper )/100))) Surgtotal"
                    sSql += "  FROM DEPARTMENT, "
                    sSql += "    SURMAST, "
                    sSql += "    suroperationscheme, "
                    sSql += "    ROOMCATEGORY, "
                    sSql += "    surtheaterscheme, "
                    sSql += "    suranesthscheme, "
                    sSql += "    anestype , "
                    sSql += "    surgeonfee, "
                    sSql += "    schememast "
                    sSql += "  WHERE SURMAST.DP_CODE            = DEPARTMENT.DP_CODE(+) "
                    sSql += "  AND suroperationscheme.SR_CODE(+)   = SURMAST.SR_CODE "
                    sSql += "  AND suroperationscheme.RC_CODE   = ROOMCATEGORY.RC_CODE(+) "
                    ' SCHEMEMAST is optional, so rows survive without a named scheme.
                    sSql += "  AND suroperationscheme.sc_code    =schememast.sc_code(+) "
                    sSql += "  AND suroperationscheme.src_mhcode = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND suroperationscheme.sr_code    = surtheaterscheme.sr_code(+) "
                    sSql += "  AND suroperationscheme.rc_code    = surtheaterscheme.rc_code(+) "
                    sSql += "  AND suroperationscheme.src_mhcode = surtheaterscheme.src_mhcode(+) "
                    ' Charge rows must carry the same SC_CODE as the operation scheme row, so each
                    ' scheme is priced with its own SURTHEATERSCHEME and SURANESTHSCHEME rows.
                    sSql += "  AND suroperationscheme.sc_code = surtheaterscheme.sc_code (+) "
                    sSql += "  AND surtheaterscheme.src_mhcode(+)   = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND suroperationscheme.rc_code    = suranesthscheme.rc_code(+) "
                    sSql += "  AND suroperationscheme.sr_code    = suranesthscheme.sr_code(+) "
                    sSql += "  AND suroperationscheme.src_mhcode = suranesthscheme.src_mhcode(+) "
                    sSql += "  AND suroperationscheme.sc_code    = suranesthscheme.sc_code (+) "
                    sSql += "  AND suranesthscheme.src_mhcode(+)    = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ' As in NI, each matching SURANESTHSCHEME row gives its own result row with
                    ' its ANC_DESC.
                    sSql += "  AND suranesthscheme.an_code       = anestype.an_code(+) "
                    sSql += "  AND suroperationscheme.sr_code    =surgeonfee.sr_code(+) "
                    sSql += "  AND suroperationscheme.rc_code    =surgeonfee.rc_code(+) "
                    sSql += "  AND suroperationscheme.src_mhcode =surgeonfee.src_mhcode(+) "
                    sSql += "  AND surgeonfee.src_mhcode(+)         = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND SURMAST.SRC_STATUS            = 'Y' "
                ' Reads the OP-prefixed tables with no room category. Joins use SR_CODE plus the
                ' HoCode column, which is named OSC_MHCODE, TSC_MHCODE, ASC_MHCODE or OPC_MHCODE
                ' depending on the table.
                Case "NO"
                    sSql = "SELECT DEPARTMENT.DP_CODE, "
                    sSql += "    Initcap(DEPARTMENT.DPC_DESC)DPC_DESC, "
                    sSql += "    SURMAST.SR_CODE, "
                    sSql += "    Initcap(SURMAST.SRC_DESC)SRC_DESC, "
                    sSql += "    SURMAST.SRC_ALIAS, "
                    sSql += "    SURMAST.SRC_STATUS, "
                    sSql += "    NVL(opSUROPERATION.SRN_AMOUNT,0) SRN_AMOUNT, "
                    sSql += "    DEPARTMENT.DPC_STATUS, "
                    sSql += "    'OP' SURType, "
                    sSql += "    Initcap(anestype.ANC_DESC)ANC_DESC, "
                    sSql += "    DECODE(NVL(opSURTHEATER.SRN_PER,0),0,NVL(opSURTHEATER.SRN_AMOUNT,0),((opSUROPERATION.SRN_AMOUNT *opsurtheater.srn_per)/100)) ThAmount, "
                    sSql += "    DECODE(NVL(OPSURANESTH.srn_per ,0),0,NVL(OPSURANESTH.SRN_AMOUNT,0),((opSUROPERATION.SRN_AMOUNT *OPSURANESTH.srn_per)/100)) AnasthAmount, "
                    sSql += "    DECODE(NVL(OPSURGEONFEE.srn_guestper ,0),0,NVL(OPSURGEONFEE.srn_guestamount,0),((opSUROPERATION.SRN_AMOUNT*OPSURGEONFEE.srn_guestper)/100)) GuestAmount, "
                    sSql += "    DECODE(NVL(OPSURGEONFEE.srn_chiefper ,0),0,NVL(OPSURGEONFEE.srn_chiefamount,0),((opSUROPERATION.SRN_AMOUNT*OPSURGEONFEE.srn_chiefper )/100)) ChifAmount, "
                    sSql += "    DECODE(NVL(OPSURGEONFEE.srn_1stasstper ,0),0,NVL(OPSURGEONFEE.srn_1stasstamount ,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_1stasstper )/100)) FirstSurgAmount, "
                    sSql += "    DECODE(NVL(OPSURGEONFEE.srn_2ndasstper ,0),0,NVL(OPSURGEONFEE.srn_2ndasstamount ,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_2ndasstper )/100)) SecondSurgAmount, "
                    sSql += "    DECODE(NVL(OPSURGEONFEE.srn_3rdasstper ,0),0,NVL(OPSURGEONFEE.srn_3rdasstamount ,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_3rdasstper )/100)) ThirdSurgAmount, "
                    sSql += "   '' SCC_DESC,"
                    ' Empty RCC_DESC keeps the shared ORDER BY valid, since no room-category table
                    ' is joined here.
                    sSql += "   '' RCC_DESC,"
                    ' Same Surgtotal construction as NI, split across this string and the next.
                    ' The split falls inside the last term, so both strings must be edited
                    ' together.
                    sSql += "(NVL(opSUROPERATION.SRN_AMOUNT,0) + DECODE(NVL(opSURTHEATER.SRN_PER,0),0,NVL(opSURTHEATER.SRN_AMOUNT,0),((opSUROPERATION.SRN_AMOUNT *opsurtheater.srn_per)/100))+ DECODE(NVL(OPSURANESTH.srn_per ,0),0,NVL(OPSURANESTH.SRN_AMOUNT,0),((opSUROPERATION.SRN_AMOUNT *OPSURANESTH.srn_per)/100)) + DECODE(NVL(OPSURGEONFEE.srn_guestper ,0),0,NVL(OPSURGEONFEE.srn_guestamount,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_guestper)/100)) + DECODE(NVL(OPSURGEONFEE.srn_chiefper ,0),0,NVL(OPSURGEONFEE.srn_chiefamount,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_chiefper )/100)) + DECODE(NVL(OPSURGEONFEE.srn_1stasstper ,0),0,NVL(OPSURGEONFEE.srn_1stasstamount ,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_1stasstper )/100))+ DECODE(NVL(OPSURGEONFEE.srn_2ndasstper ,0),0,NVL(OPSURGEONFEE.srn_2ndasstamount ,0),((opSUROPERATION.SRN_AMOUNT *OPSURGEONFEE.srn_2ndasstper )/100)) + DECODE(NVL(OPSURGEONFEE.srn_3rdasstper ,0),0,NVL(OPSURGEONFEE.srn_3rdasstamount ,0),((opSUROPERATION.SRN_AMOUNT * "
                    sSql += "OPSURGEONFEE.srn_3rdasstper )     /100)) )Surgtotal"
                    sSql += "  FROM DEPARTMENT, "
                    sSql += "    SURMAST, "
                    sSql += "    OPSUROPERATION, "
                    sSql += "    OPSURTHEATER, "
                    sSql += "    OPSURANESTH, "
                    sSql += "    anestype, "
                    sSql += "    OPSURGEONFEE "
                    sSql += "  WHERE SURMAST.DP_CODE        = DEPARTMENT.DP_CODE(+) "
                    sSql += "  AND OPSUROPERATION.SR_CODE(+)   = SURMAST.SR_CODE"
                    ' Unmarked condition, so only surgeries with an OPSUROPERATION row for the
                    ' session's HoCode are returned.
                    sSql += "   AND opsuroperation.OSC_MHCODE  = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND opsuroperation.sr_code    = opsurtheater.sr_code(+) "
                    ' The (+) HoCode test on the next line limits which OPSURTHEATER rows join, so
                    ' a missing row still yields ThAmount 0.
                    sSql += "  AND opsuroperation.OSC_MHCODE = opsurtheater.TSC_MHCODE(+) "
                    sSql += "   AND opsurtheater.TSC_MHCODE(+) = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND opsuroperation.sr_code    = OPSURANESTH.sr_code(+) "
                    sSql += "  AND opsuroperation.OSC_MHCODE = OPSURANESTH.ASC_MHCODE(+) "
                    sSql += "   AND OPSURANESTH.ASC_MHCODE(+) = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ' Several matching OPSURANESTH rows give several result rows, one per
                    ' ANC_DESC.
                    sSql += "  AND OPSURANESTH.an_code       = anestype.an_code(+) "
                    sSql += "  AND opsuroperation.sr_code    =OPSURGEONFEE.sr_code(+) "
                    sSql += "  AND opsuroperation.OSC_MHCODE =OPSURGEONFEE.OPC_MHCODE(+) "
                    sSql += "   AND OPSURGEONFEE.OPC_MHCODE(+) = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += "  AND SURMAST.SRC_STATUS        = 'Y' "
                ' Scheme version of NO. Discount rules match SI, and joins match NO plus SC_CODE
                ' on the theatre and anaesthesia scheme tables. Fees come from OPSURGEONFEE
                ' without a scheme code and without a discount.
                Case "SO"
                    'Added Initcap in Schemedesc
                    sSql = "SELECT DEPARTMENT.DP_CODE,"
                    sSql += "  Initcap(DEPARTMENT.DPC_DESC)DPC_DESC,"
                    sSql += "  SURMAST.SR_CODE,"
                    sSql += "  Initcap(SURMAST.SRC_DESC)SRC_DESC,"
                    sSql += "  SURMAST.SRC_ALIAS,"
                    sSql += "  SURMAST.SRC_STATUS,"
                    ' Same discount rule as SI. Example: 5000 with discount 10 gives 4500.
                    sSql += "  DECODE(NVL(opsuroperationscheme.Srn_Discountper,0),0,NVL(opsuroperationscheme.SRN_AMOUNT,0),NVL(opsuroperationscheme.SRN_AMOUNT,0)-((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsuroperationscheme.Srn_Discountper)/100)) SRN_AMOUNT,"
                    sSql += "  DEPARTMENT.DPC_STATUS,"
                    sSql += "  'OP' SURType,"
                    sSql += "  Initcap(anestype.ANC_DESC)ANC_DESC,"
                    ' Same nested percent-then-discount rule as SI, based on the undiscounted
                    ' OPSUROPERATIONSCHEME amount.
                    sSql += "  DECODE(NVL(opsurtheaterscheme.SRN_PER,0),0,(DECODE(NVL(opsurtheaterscheme.Srn_Discountper,0),0,NVL(opsurtheaterscheme.SRN_AMOUNT,0),opsurtheaterscheme.SRN_AMOUNT-((opsurtheaterscheme.SRN_AMOUNT *opsurtheaterscheme.Srn_Discountper)/100))),(DECODE(NVL(opsurtheaterscheme.Srn_Discountper,0),0,((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsurtheaterscheme.srn_per)/100),((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsurtheaterscheme.srn_per)/100)- ((((NVL(opsuroperationscheme.SRN_AMOUNT,0)* opsurtheaterscheme.srn_per)/100) * opsurtheaterscheme.Srn_Discountper)/100)))) ThAmount,"
                    sSql += "  DECODE(NVL(opsuranesthscheme.srn_per,0),0,(DECODE(NVL(opsuranesthscheme.Srn_Discountper,0),0,NVL(opsuranesthscheme.SRN_AMOUNT,0),opsuranesthscheme.SRN_AMOUNT- ((opsuranesthscheme.SRN_AMOUNT *opsuranesthscheme.Srn_Discountper)/100))),(DECODE(NVL(opsuranesthscheme.Srn_Discountper,0),0,((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsuranesthscheme.srn_per)/100),((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsuranesthscheme.srn_per)/100)- ((((NVL(opsuroperationscheme.SRN_AMOUNT,0)* opsuranesthscheme.srn_per)/100) * opsuranesthscheme.Srn_Discountper)/100)))) AnasthAmount,"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_guestper ,0),0,NVL(opsurgeonfee.srn_guestamount,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_guestper)/100)) GuestAmount,"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_chiefper ,0),0,NVL(opsurgeonfee.srn_chiefamount,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_chiefper )/100)) ChifAmount,"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_1stasstper ,0),0,NVL(opsurgeonfee.srn_1stasstamount ,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_1stasstper )/100)) FirstSurgAmount,"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_2ndasstper ,0),0,NVL(opsurgeonfee.srn_2ndasstamount ,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_2ndasstper )/100)) SecondSurgAmount,"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_3rdasstper ,0),0,NVL(opsurgeonfee.srn_3rdasstamount ,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_3rdasstper )/100)) ThirdSurgAmount,"
                    sSql += "  Initcap(schememast.SCC_DESC)SCC_DESC,"
                    ' Placeholder RCC_DESC for the shared ORDER BY, as in NO.
                    sSql += "  '' RCC_DESC,"
                    sSql += "  (DECODE(NVL(opsuroperationscheme.Srn_Discountper,0),0,NVL(opsuroperationscheme.SRN_AMOUNT,0),NVL(opsuroperationscheme.SRN_AMOUNT,0)-((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsuroperationscheme.Srn_Discountper)/100))+"
                    sSql += "  DECODE(NVL(opsurtheaterscheme.SRN_PER,0),0,(DECODE(NVL(opsurtheaterscheme.Srn_Discountper,0),0,NVL(opsurtheaterscheme.SRN_AMOUNT,0),opsurtheaterscheme.SRN_AMOUNT-((opsurtheaterscheme.SRN_AMOUNT *opsurtheaterscheme.Srn_Discountper)/100))),(DECODE(NVL(opsurtheaterscheme.Srn_Discountper,0),0,((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsurtheaterscheme.srn_per)/100),((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsurtheaterscheme.srn_per)/100)- ((((NVL(opsuroperationscheme.SRN_AMOUNT,0)* opsurtheaterscheme.srn_per)/100) * opsurtheaterscheme.Srn_Discountper)/100)))) +"
                    sSql += "  DECODE(NVL(opsuranesthscheme.srn_per,0),0,(DECODE(NVL(opsuranesthscheme.Srn_Discountper,0),0,NVL(opsuranesthscheme.SRN_AMOUNT,0),opsuranesthscheme.SRN_AMOUNT- ((opsuranesthscheme.SRN_AMOUNT *opsuranesthscheme.Srn_Discountper)/100))),(DECODE(NVL(opsuranesthscheme.Srn_Discountper,0),0,((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsuranesthscheme.srn_per)/100),((NVL(opsuroperationscheme.SRN_AMOUNT,0) *opsuranesthscheme.srn_per)/100)- ((((NVL(opsuroperationscheme.SRN_AMOUNT,0)* opsuranesthscheme.srn_per)/100) * opsuranesthscheme.Srn_Discountper)/100)))) +"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_guestper ,0),0,NVL(opsurgeonfee.srn_guestamount,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_guestper)/100))+"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_chiefper ,0),0,NVL(opsurgeonfee.srn_chiefamount,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_chiefper )/100))+"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_1stasstper ,0),0,NVL(opsurgeonfee.srn_1stasstamount ,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_1stasstper )/100))+"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_2ndasstper ,0),0,NVL(opsurgeonfee.srn_2ndasstamount ,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_2ndasstper )/100))+"
                    sSql += "  DECODE(NVL(opsurgeonfee.srn_3rdasstper ,0),0,NVL(opsurgeonfee.srn_3rdasstamount ,0),((NVL(opsuroperationscheme.SRN_AMOUNT,0)*opsurgeonfee.srn_3rdasstper )/100))) Surgtotal  "
                    sSql += " FROM DEPARTMENT, "
                    sSql += "   SURMAST, "
                    sSql += "   opsuroperationscheme, "
                    sSql += "   opsurtheaterscheme, "
                    sSql += "   opsuranesthscheme, "
                    sSql += "   anestype , "
                    sSql += "   opsurgeonfee, "
                    sSql += "   schememast "
                    sSql += " WHERE SURMAST.DP_CODE            = DEPARTMENT.DP_CODE(+) "
                    sSql += " AND opsuroperationscheme.SR_CODE(+) = SURMAST.SR_CODE "
                    sSql += " AND opsuroperationscheme.sc_code   =schememast.sc_code(+) "
                    ' Unmarked, so results are limited to surgeries with an OPSUROPERATIONSCHEME
                    ' row for the session's HoCode.
                    sSql += " AND opsuroperationscheme.OSC_MHCODE = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += " AND opsuroperationscheme.sr_code    = opsurtheaterscheme.sr_code(+) "
                    sSql += " AND opsuroperationscheme.OSC_MHCODE = opsurtheaterscheme.TSC_MHCODE(+) "
                    ' Matching on SC_CODE ties each OPSURTHEATERSCHEME row to the operation row's
                    ' scheme.
                    sSql += " AND opsuroperationscheme.sc_code    = opsurtheaterscheme.sc_code (+) "
                    sSql += " AND opsurtheaterscheme.TSC_MHCODE(+) = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += " AND opsuroperationscheme.sr_code    = opsuranesthscheme.sr_code(+) "
                    sSql += " AND opsuroperationscheme.OSC_MHCODE = opsuranesthscheme.ASC_MHCODE(+) "
                    sSql += " AND opsuroperationscheme.sc_code    = opsuranesthscheme.sc_code (+) "
                    sSql += " AND opsuranesthscheme.ASC_MHCODE(+) = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    sSql += " AND opsuranesthscheme.AN_CODE = anestype.AN_CODE(+) "
                    sSql += " AND opsuroperationscheme.sr_code   =opsurgeonfee.sr_code(+) "
                    sSql += " AND opsuroperationscheme.OSC_MHCODE=opsurgeonfee.OPC_MHCODE(+) "
                    sSql += " AND opsurgeonfee.OPC_MHCODE(+) = ?"
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ' Only SRC_STATUS 'Y' surgeries, as in the other branches.
                    sSql += " AND SURMAST.SRC_STATUS             = 'Y' "
            End Select
            ' The filter is appended verbatim after the SRC_STATUS test and before ORDER BY. It
            ' must start with a space and a connector such as AND, and use columns present in the
            ' chosen branch. It must not contain ? markers, because no parameters are added for
            ' it. Whitespace-only text is ignored, and passing Nothing makes Trim throw, which
            ' ends in the Catch.
            If sFilter.Trim.Length > 0 Then
                sSql += sFilter
            End If
            ' Sorting by aliases is why every branch exposes SRC_DESC, DPC_DESC, RCC_DESC,
            ' ANC_DESC and SCC_DESC, even as empty literals.
            sSql += " order by SRC_DESC,DPC_DESC,RCC_DESC,ANC_DESC,SCC_DESC"
            ' Parameters were added alongside the text, so their count must equal the ? markers in
            ' the chosen branch: four in each.
            oCmd.CommandText = sSql

            ' Using closes the reader once Load has consumed all rows, before the connection is
            ' closed.
            Using objReader As System.Data.OleDb.OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(objReader)
            End Using

            ' Reached only on success. The Finally block disposes the connection on every path,
            ' which also closes it.
            oCon.Close()

            Return dt

        Catch ex As Exception
            ' Logs the class and method names, the exception message and the request's raw URL.
            ' This reads HttpContext.Current again, so it too needs a live request.
            oApp.SaveTextToFile("Method : " & _
            MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name _
                                & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & "" _
                                & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures surface as Nothing, while a query with no matches returns an empty
            ' DataTable, so callers must test for Nothing before reading rows.
            Return Nothing
        Finally

            ' Runs after either Return, so the command and connection are released whether the
            ' query succeeded or failed.
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

#End Region
End Class
