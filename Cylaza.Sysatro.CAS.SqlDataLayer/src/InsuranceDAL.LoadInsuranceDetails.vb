' Loads a patient's current insurance entries (policy end date today or later) from an Oracle
' database over OleDb, joined to insurer, policy, scheme, TPA and organisation lookup tables, and
' returns them as a DataTable. The "Multi" application setting picks one of two query shapes: a
' single query whose TPA and organisation joins are outer joins, or a UNION ALL of a non-TPA
' branch and a TPA branch, each limited to the session's "HoCode". The optional patient and
' serial-number filters are added as positional "?" parameters, in the same order as their
' placeholders in the SQL text. Any exception is logged through AppSettings.SaveTextToFile and
' yields Nothing instead of a table.
Imports System.Data
Imports System.Web

Partial Public Class InsuranceDAL


    ''' <summary>
    ''' An empty string for either argument means that filter is not applied, so with both empty
    ''' every current row passing the join and hospital conditions is returned. A query that matches
    ''' nothing returns an empty table, while a failure returns Nothing, so callers have to tell
    ''' those two results apart.
    ''' </summary>
    Public Function LoadInsuranceDetails(Optional ByVal PatientNo As String = "", Optional ByVal InsSlno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        ' Filled by DataTable.Load further down. Its columns take the SQL aliases, so callers read
        ' names such as TPAREQ, INSCOMPANY and TPANAME.
        Dim dtClosingDetails As New DataTable
        Dim strSql As String = ""
        Dim strSqlTPAMstr As String = ""
        Try
            ' The connection is opened before any SQL is built, so a connection failure goes
            ' straight to the Catch block and the method returns Nothing.
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            Dim multiUser As Object
            ' Read as Object and compared with "Y" further down. Only that value adds the hospital
            ' filter to the single-query path.
            multiUser = HttpContext.Current.Session("CentralHospital")
            Dim chk As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            ' A missing "Multi" setting is treated as "N". Any other value, not just "Y", selects
            ' the UNION ALL query.
            If IsNothing(chk) Then
                chk = "N"
            End If
            If chk = "N" Then
                ' TPAREQ is 'N' when TP_CODE is null and 'Y' otherwise. For example, TP_CODE 'T01'
                ' gives 'Y', and a null TP_CODE becomes 'N' through NVL and then DECODE. A stored
                ' TP_CODE of exactly 'N' would also give 'N'.
                strSql += "SELECT  DECODE (NVL (PATINSURANCE.TP_CODE, 'N'), 'N', 'N', 'Y') TPAREQ, "
                strSql += "  PATINSURANCE.TP_CODE, "
                strSql += "  PATINSURANCE.TPA_ID, "
                strSql += "  PATINSURANCE.IN_CODE, "
                strSql += "  PATINSURANCE.INS_POLICYNO, "
                strSql += "  PATINSURANCE.PO_CODE, "
                strSql += "  PATINSURANCE.OR_CODE, "
                ' Both policy dates come back as dd/MM/yyyy text rather than date values, so
                ' callers that need dates must parse these strings.
                strSql += "  TO_CHAR(PATINSURANCE.IND_PFDATE,'dd/MM/yyyy') IND_PFDATE , "
                strSql += "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy') IND_PTO , "
                ' Money and percentage columns are rounded to two places in SQL. For example,
                ' 12.345 is returned as 12.35.
                strSql += "  ROUND(PATINSURANCE.OP_DEDUCTAMT,2) OP_DEDUCTAMT , "
                strSql += "  ROUND(PATINSURANCE.OP_COPAYMENTPER,2) OP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.OP_COPAYMENT,2) OP_COPAYMENT, "
                strSql += "  ROUND(PATINSURANCE.IND_MAXLIMIT,2) IND_MAXLIMIT, "
                strSql += "  PATINSURANCE.US_CODE, "
                strSql += "  PATINSURANCE.INS_SLNO, "
                strSql += "  PATINSURANCE.PT_NO, "
                strSql += "  PATINSURANCE.INC_MEMBERID, "
                strSql += "  PATINSURANCE.POC_TYPE, "
                ' In Oracle an empty string literal is NULL, so this SC_CODE column is always
                ' null. The policy's real scheme code is returned as SCHEMECODE.
                strSql += "  '' SC_CODE, "
                strSql += "  PATINSURANCE.VISIT_REASON, "
                strSql += "  ROUND(PATINSURANCE.PH_COPAYMENTPER,2) PH_COPAYMENTPER, "
                strSql += "  PATINSURANCE.EDDATE, "
                strSql += "  ROUND(PATINSURANCE.IP_COPAYMENTPER,2) IP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.PHIP_COPAYMENTPER,2) PHIP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.IND_IPMAXLIMIT,2) IND_IPMAXLIMIT, "
                strSql += "  ROUND(PATINSURANCE.OP_CONCOPAYMENTPER,2) OP_CONCOPAYMENTPER, "
                strSql += "  PATINSURANCE.OP_COPAYFORALL, "
                strSql += "  PATINSURANCE.IP_COPERBASEDON, "
                strSql += "  PATINSURANCE.INS_CARDFILENAME, "
                strSql += "  PATINSURANCE.INS_CARDPATH, "
                ' The pay-type flags are forced to 'N' when null, so consumers get 'N' rather than
                ' DBNull for these columns.
                strSql += "  NVL(PTC_OP_PAYTYPE,'N') PTC_OP_PAYTYPE, "
                strSql += "  NVL(PTC_BLOP_PAYTYPE,'N') PTC_BLOP_PAYTYPE, "
                strSql += "  NVL(PTC_PHOP_PAYTYPE,'N') PTC_PHOP_PAYTYPE, "
                strSql += "  NVL(PTC_IP_PAYTYPE,'N') PTC_IP_PAYTYPE, "
                strSql += "  NVL(PTC_BLIP_PAYTYPE,'N') PTC_BLIP_PAYTYPE, "
                strSql += "  NVL(PTC_PHIP_PAYTYPE,'N') PTC_PHIP_PAYTYPE, "
                strSql += "  NVL(PTC_DIETIP_PAYTYPE,'N') PTC_DIETIP_PAYTYPE, "
                strSql += "  NVL (PATINSURANCE.OP_COPERBASEDON, 'N') OP_COPERBASEDON, "
                strSql += "  ROUND(PATINSURANCE.OP_MAXCEILING,2)OP_MAXCEILING , "
                strSql += "  PATINSURANCE.INS_CARDFILENAME, "
                strSql += "  ROUND(PATINSURANCE.OPN_DEDUCTPER,2) OPN_DEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PRODEDUCTPER,2) OPN_PRODEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PHDEDUCTPER,2) OPN_PHDEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PRODEDUCTAMT,2) OPN_PRODEDUCTAMT, "
                strSql += "  ROUND(PATINSURANCE.OPN_PHDEDUCTAMT,2) OPN_PHDEDUCTAMT, "
                ' Unlike the other flags, a null scheme basis defaults to 'P'.
                strSql += "  NVL (PATINSURANCE.INC_SCHEMEBASEDON, 'P') INC_SCHEMEBASEDON, "
                strSql += "  INSURANCEMASTER.INC_DESC INSCOMPANY, "
                strSql += "  POLICYMASTER.POC_NAME POLICYNAME, "
                strSql += "  PATINSURANCE.TP_CODE TPCODE, "
                strSql += "  TPAMASTER.TPA_NAME TPANAME, "
                strSql += "  POLICYMASTER.SC_CODE SCHEMECODE, "
                strSql += "  SCHEMEMAST.SCC_DESC SCHEMENAME, "
                strSql += "  ORGANISATION.ORC_DESC, "
                strSql += "  PATINSURANCE.PTC_COPAYDED_INSSLNO topupinsurance, "
                strSql += "  NVL(PATINSURANCE.INS_PHMAXLIMITBASED,'N')INS_PHMAXLIMITBASED, "
                strSql += "  NVL(PATINSURANCE.PTC_MAXLIMITONGROSS,'N') PTC_MAXLIMITONGROSS,NVL(PATINSURANCE.INC_USED,'N') INC_USED, "
                strSql += " nvl(PATINSURANCE.INC_DEPENDENT,'N') INC_DEPENDENT,PATINSURANCE.INC_MEMBERNAME,nvl(SCHEMEMAST.SCC_VALIDATEDEPTMAXLIMIT,'N') SCC_VALIDATEDEPTMAXLIMIT "
                ' These are comma joins; every join condition is in the WHERE clause below.
                strSql += "FROM PATINSURANCE,INSURANCEMASTER,POLICYMASTER,SCHEMEMAST,TPAMASTER,ORGANISATION "
                strSql += "WHERE   "
                strSql += "PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE AND   "
                strSql += "PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE AND   "
                strSql += "PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE AND  "
                ' The (+) marks Oracle outer joins. Insurance rows with no TPA or no organisation
                ' are still returned, with TPANAME or ORC_DESC null. The insurer, policy and
                ' scheme joins are inner joins, so a row missing any of those matches is dropped.
                strSql += "PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE (+)  AND "
                strSql += "POLICYMASTER.SC_CODE= SCHEMEMAST.SC_CODE AND PATINSURANCE.OR_CODE =ORGANISATION.OR_CODE(+)   "
                ' OleDb binds "?" placeholders by position and ignores names. Appending the
                ' current Count only makes each name unique, so each AddWithValue must run in the
                ' same order as its "?" is appended.
                If PatientNo <> "" Then
                    strSql += " AND PATINSURANCE.PT_NO = ? "
                    cmd.Parameters.AddWithValue("PT_NO" & cmd.Parameters.Count, PatientNo)
                End If
                If InsSlno <> "" Then
                    strSql += " AND PATINSURANCE.INS_SLNO = ? "
                    cmd.Parameters.AddWithValue("INS_SLNO" & cmd.Parameters.Count, InsSlno)
                End If
                ' IND_PTO here is the raw column, not the formatted alias, compared with today's
                ' midnight. A policy ending today is therefore still returned, and one that ended
                ' yesterday is not.
                strSql += " and IND_PTO>= trunc(sysdate) "
                ' The hospital filter applies here only when the session value equals "Y".
                If multiUser = "Y" Then
                    strSql += "   AND PATINSURANCE.PTC_MHCODE=? "
                    ' If the session has no "HoCode", ToString throws. The Catch block then logs
                    ' the error and the method returns Nothing.
                    cmd.Parameters.AddWithValue("PTC_MHCODE" & cmd.Parameters.Count, HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' Rows come back in ascending serial-number order.
                strSql += "  order by INS_SLNO asc "
            Else
                ' The first branch covers insurance rows without a TPA. It matches the policy on
                ' insurer code and policy code, as the single query does.
                strSql = "SELECT  DECODE (NVL (PATINSURANCE.TP_CODE, 'N'), 'N', 'N', 'Y') TPAREQ, "
                strSql += "  PATINSURANCE.TP_CODE, "
                strSql += "  PATINSURANCE.TPA_ID, "
                strSql += "  PATINSURANCE.IN_CODE, "
                strSql += "  PATINSURANCE.INS_POLICYNO, "
                strSql += "  PATINSURANCE.PO_CODE, "
                strSql += "  PATINSURANCE.OR_CODE, "
                strSql += "  TO_CHAR(PATINSURANCE.IND_PFDATE,'dd/MM/yyyy') IND_PFDATE , "
                strSql += "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy') IND_PTO , "
                strSql += "  ROUND(PATINSURANCE.OP_DEDUCTAMT,2) OP_DEDUCTAMT , "
                strSql += "  ROUND(PATINSURANCE.OP_COPAYMENTPER,2) OP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.OP_COPAYMENT,2) OP_COPAYMENT, "
                strSql += "  ROUND(PATINSURANCE.IND_MAXLIMIT,2) IND_MAXLIMIT, "
                strSql += "  PATINSURANCE.US_CODE, "
                strSql += "  PATINSURANCE.INS_SLNO, "
                strSql += "  PATINSURANCE.PT_NO, "
                strSql += "  PATINSURANCE.INC_MEMBERID, "
                strSql += "  PATINSURANCE.POC_TYPE, "
                strSql += "  '' SC_CODE, "
                strSql += "  PATINSURANCE.VISIT_REASON, "
                strSql += "  ROUND(PATINSURANCE.PH_COPAYMENTPER,2) PH_COPAYMENTPER, "
                strSql += "  PATINSURANCE.EDDATE, "
                strSql += "  ROUND(PATINSURANCE.IP_COPAYMENTPER,2) IP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.PHIP_COPAYMENTPER,2) PHIP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.IND_IPMAXLIMIT,2) IND_IPMAXLIMIT, "
                strSql += "  ROUND(PATINSURANCE.OP_CONCOPAYMENTPER,2) OP_CONCOPAYMENTPER, "
                strSql += "  PATINSURANCE.OP_COPAYFORALL, "
                strSql += "  PATINSURANCE.IP_COPERBASEDON, "
                strSql += "  PATINSURANCE.INS_CARDFILENAME, "
                strSql += "  PATINSURANCE.INS_CARDPATH, "
                strSql += "  NVL(PTC_OP_PAYTYPE,'N') PTC_OP_PAYTYPE, "
                strSql += "  NVL(PTC_BLOP_PAYTYPE,'N') PTC_BLOP_PAYTYPE, "
                strSql += "  NVL(PTC_PHOP_PAYTYPE,'N') PTC_PHOP_PAYTYPE, "
                strSql += "  NVL(PTC_IP_PAYTYPE,'N') PTC_IP_PAYTYPE, "
                strSql += "  NVL(PTC_BLIP_PAYTYPE,'N') PTC_BLIP_PAYTYPE, "
                strSql += "  NVL(PTC_PHIP_PAYTYPE,'N') PTC_PHIP_PAYTYPE, "
                strSql += "  NVL(PTC_DIETIP_PAYTYPE,'N') PTC_DIETIP_PAYTYPE, "
                strSql += "  NVL (PATINSURANCE.OP_COPERBASEDON, 'N') OP_COPERBASEDON, "
                strSql += "  ROUND(PATINSURANCE.OP_MAXCEILING,2)OP_MAXCEILING , "
                strSql += "  PATINSURANCE.INS_CARDFILENAME, "
                strSql += "  ROUND(PATINSURANCE.OPN_DEDUCTPER,2) OPN_DEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PRODEDUCTPER,2) OPN_PRODEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PHDEDUCTPER,2) OPN_PHDEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PRODEDUCTAMT,2) OPN_PRODEDUCTAMT, "
                strSql += "  ROUND(PATINSURANCE.OPN_PHDEDUCTAMT,2) OPN_PHDEDUCTAMT, "
                strSql += "  NVL (PATINSURANCE.INC_SCHEMEBASEDON, 'P') INC_SCHEMEBASEDON, "
                strSql += "  INSURANCEMASTER.INC_DESC INSCOMPANY, "
                strSql += "  POLICYMASTER.POC_NAME POLICYNAME, "
                strSql += "  PATINSURANCE.TP_CODE TPCODE, "
                ' An empty literal stands in for the TPA name, so this branch has the same number
                ' and order of columns as the TPA branch, which UNION ALL requires.
                strSql += "  '' TPANAME, "
                strSql += "  POLICYMASTER.SC_CODE SCHEMECODE, "
                strSql += "  SCHEMEMAST.SCC_DESC SCHEMENAME, "
                strSql += "  ORGANISATION.ORC_DESC, "
                strSql += "  PATINSURANCE.PTC_COPAYDED_INSSLNO topupinsurance, "
                strSql += "  NVL(PATINSURANCE.INS_PHMAXLIMITBASED,'N')INS_PHMAXLIMITBASED, "
                strSql += "  NVL(PATINSURANCE.PTC_MAXLIMITONGROSS,'N') PTC_MAXLIMITONGROSS,NVL(PATINSURANCE.INC_USED,'N') INC_USED, "
                strSql += "  nvl(PATINSURANCE.INC_DEPENDENT,'N') INC_DEPENDENT,PATINSURANCE.INC_MEMBERNAME,nvl(SCHEMEMAST.SCC_VALIDATEDEPTMAXLIMIT,'N') SCC_VALIDATEDEPTMAXLIMIT "
                strSql += "FROM PATINSURANCE, "
                strSql += "  INSURANCEMASTER, "
                strSql += "  POLICYMASTER, "
                strSql += "  SCHEMEMAST,ORGANISATION "
                strSql += "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                strSql += "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                strSql += "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                ' This condition and the IS NOT NULL in the second branch make the two branches
                ' disjoint. UNION ALL therefore does not return the same insurance row twice.
                strSql += "AND PATINSURANCE.TP_CODE   IS NULL "
                strSql += "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE AND PATINSURANCE.OR_CODE =ORGANISATION.OR_CODE(+) "
                If PatientNo <> "" Then
                    strSql += " AND PATINSURANCE.PT_NO = ? "
                    cmd.Parameters.AddWithValue("PT_NO" & cmd.Parameters.Count, PatientNo)
                End If
                If InsSlno <> "" Then
                    strSql += " AND PATINSURANCE.INS_SLNO = ? "
                    cmd.Parameters.AddWithValue("INS_SLNO" & cmd.Parameters.Count, InsSlno)
                End If
                ' Both the patient's insurance row and the policy master must carry the session
                ' hospital code, and the value is bound twice because each "?" needs its own
                ' parameter.
                strSql += "AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("PTC_MHCODE" & cmd.Parameters.Count, HttpContext.Current.Session("HoCode").ToString.Trim)
                strSql += "AND POLICYMASTER.MH_CODE    = ? "
                cmd.Parameters.AddWithValue("MH_CODE" & cmd.Parameters.Count, HttpContext.Current.Session("HoCode").ToString.Trim)
                ' The same end-date cutoff is applied separately in each branch.
                strSql += " and IND_PTO>= trunc(sysdate) "

                ' Parameters for the second branch continue after those of the first. With both
                ' filters set there are eight, in this order: PT_NO0, INS_SLNO1, PTC_MHCODE2,
                ' MH_CODE3, PT_NO4, INS_SLNO5, PTC_MHCODE6, MH_CODE7.
                strSql += "UNION ALL "
                ' The second branch covers TPA-linked rows and returns the real TPA name in the
                ' TPANAME position.
                strSql += "SELECT  DECODE (NVL (PATINSURANCE.TP_CODE, 'N'), 'N', 'N', 'Y') TPAREQ, "
                strSql += "  PATINSURANCE.TP_CODE, "
                strSql += "  PATINSURANCE.TPA_ID, "
                strSql += "  PATINSURANCE.IN_CODE, "
                strSql += "  PATINSURANCE.INS_POLICYNO, "
                strSql += "  PATINSURANCE.PO_CODE, "
                strSql += "  PATINSURANCE.OR_CODE, "
                strSql += "  TO_CHAR(PATINSURANCE.IND_PFDATE,'dd/MM/yyyy') IND_PFDATE , "
                strSql += "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy') IND_PTO , "
                strSql += "  ROUND(PATINSURANCE.OP_DEDUCTAMT,2) OP_DEDUCTAMT , "
                strSql += "  ROUND(PATINSURANCE.OP_COPAYMENTPER,2) OP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.OP_COPAYMENT,2) OP_COPAYMENT, "
                strSql += "  ROUND(PATINSURANCE.IND_MAXLIMIT,2) IND_MAXLIMIT, "
                strSql += "  PATINSURANCE.US_CODE, "
                strSql += "  PATINSURANCE.INS_SLNO, "
                strSql += "  PATINSURANCE.PT_NO, "
                strSql += "  PATINSURANCE.INC_MEMBERID, "
                strSql += "  PATINSURANCE.POC_TYPE, "
                strSql += "  '' SC_CODE, "
                strSql += "  PATINSURANCE.VISIT_REASON, "
                strSql += "  ROUND(PATINSURANCE.PH_COPAYMENTPER,2) PH_COPAYMENTPER, "
                strSql += "  PATINSURANCE.EDDATE, "
                strSql += "  ROUND(PATINSURANCE.IP_COPAYMENTPER,2) IP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.PHIP_COPAYMENTPER,2) PHIP_COPAYMENTPER, "
                strSql += "  ROUND(PATINSURANCE.IND_IPMAXLIMIT,2) IND_IPMAXLIMIT, "
                strSql += "  ROUND(PATINSURANCE.OP_CONCOPAYMENTPER,2) OP_CONCOPAYMENTPER, "
                strSql += "  PATINSURANCE.OP_COPAYFORALL, "
                strSql += "  PATINSURANCE.IP_COPERBASEDON, "
                strSql += "  PATINSURANCE.INS_CARDFILENAME, "
                strSql += "  PATINSURANCE.INS_CARDPATH, "
                strSql += "  NVL(PTC_OP_PAYTYPE,'N') PTC_OP_PAYTYPE, "
                strSql += "  NVL(PTC_BLOP_PAYTYPE,'N') PTC_BLOP_PAYTYPE, "
                strSql += "  NVL(PTC_PHOP_PAYTYPE,'N') PTC_PHOP_PAYTYPE, "
                strSql += "  NVL(PTC_IP_PAYTYPE,'N') PTC_IP_PAYTYPE, "
                strSql += "  NVL(PTC_BLIP_PAYTYPE,'N') PTC_BLIP_PAYTYPE, "
                strSql += "  NVL(PTC_PHIP_PAYTYPE,'N') PTC_PHIP_PAYTYPE, "
                strSql += "  NVL(PTC_DIETIP_PAYTYPE,'N') PTC_DIETIP_PAYTYPE, "
                strSql += "  NVL (PATINSURANCE.OP_COPERBASEDON, 'N') OP_COPERBASEDON, "
                strSql += "  ROUND(PATINSURANCE.OP_MAXCEILING,2)OP_MAXCEILING , "
                strSql += "  PATINSURANCE.INS_CARDFILENAME, "
                strSql += "  ROUND(PATINSURANCE.OPN_DEDUCTPER,2) OPN_DEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PRODEDUCTPER,2) OPN_PRODEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PHDEDUCTPER,2) OPN_PHDEDUCTPER, "
                strSql += "  ROUND(PATINSURANCE.OPN_PRODEDUCTAMT,2) OPN_PRODEDUCTAMT, "
                strSql += "  ROUND(PATINSURANCE.OPN_PHDEDUCTAMT,2) OPN_PHDEDUCTAMT, "
                strSql += "  NVL (PATINSURANCE.INC_SCHEMEBASEDON, 'P') INC_SCHEMEBASEDON, "
                strSql += "  INSURANCEMASTER.INC_DESC INSCOMPANY, "
                strSql += "  POLICYMASTER.POC_NAME POLICYNAME, "
                strSql += "  PATINSURANCE.TP_CODE TPCODE, "
                strSql += "  TPAMASTER.TPA_NAME TPANAME, "
                strSql += "  POLICYMASTER.SC_CODE SCHEMECODE, "
                strSql += "  SCHEMEMAST.SCC_DESC SCHEMENAME, "
                strSql += "  ORGANISATION.ORC_DESC, "
                strSql += "  PATINSURANCE.PTC_COPAYDED_INSSLNO topupinsurance, "
                strSql += "  NVL(PATINSURANCE.INS_PHMAXLIMITBASED,'N')INS_PHMAXLIMITBASED, "
                strSql += "  NVL(PATINSURANCE.PTC_MAXLIMITONGROSS,'N') PTC_MAXLIMITONGROSS,NVL(PATINSURANCE.INC_USED,'N') INC_USED, "
                strSql += "  nvl(PATINSURANCE.INC_DEPENDENT,'N') INC_DEPENDENT,PATINSURANCE.INC_MEMBERNAME,nvl(SCHEMEMAST.SCC_VALIDATEDEPTMAXLIMIT,'N') SCC_VALIDATEDEPTMAXLIMIT "
                strSql += "FROM PATINSURANCE, "
                strSql += "  INSURANCEMASTER, "
                strSql += "  POLICYMASTER, "
                strSql += "  SCHEMEMAST , "
                strSql += "  TPAMASTER,ORGANISATION "
                strSql += " WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                ' In this branch the policy is matched on TPA code and policy code rather than
                ' insurer code, so TPA policies are looked up by their TPA.
                strSql += " AND PATINSURANCE.TP_CODE    = POLICYMASTER.TP_CODE "
                strSql += "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                ' An inner join here, unlike the single-query path, so a TPA-linked row whose
                ' TP_CODE has no TPAMASTER entry is left out.
                strSql += "AND PATINSURANCE.TP_CODE    = TPAMASTER.TP_CODE "
                strSql += "AND PATINSURANCE.TP_CODE   IS NOT NULL "
                strSql += "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE AND PATINSURANCE.OR_CODE =ORGANISATION.OR_CODE(+) "
                If PatientNo <> "" Then
                    strSql += " AND PATINSURANCE.PT_NO = ? "
                    cmd.Parameters.AddWithValue("PT_NO" & cmd.Parameters.Count, PatientNo)
                End If
                If InsSlno <> "" Then
                    strSql += " AND PATINSURANCE.INS_SLNO = ? "
                    cmd.Parameters.AddWithValue("INS_SLNO" & cmd.Parameters.Count, InsSlno)
                End If
                strSql += "AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("PTC_MHCODE" & cmd.Parameters.Count, HttpContext.Current.Session("HoCode").ToString.Trim)
                strSql += "AND POLICYMASTER.MH_CODE    = ? "
                cmd.Parameters.AddWithValue("MH_CODE" & cmd.Parameters.Count, HttpContext.Current.Session("HoCode").ToString.Trim)
                strSql += " and IND_PTO>= trunc(sysdate) "

                ' A single ORDER BY at the end sorts the combined result of both branches by
                ' serial number.
                strSql += "ORDER BY INS_SLNO ASC"

            End If

            ' The command text is assigned only after all parameters are added; the parameter
            ' order already matches the placeholders.
            cmd.CommandText = strSql
            ' Load reads every row from the reader, and Using closes the reader even if Load
            ' throws.
            Using cSdr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtClosingDetails.Load(cSdr)
            End Using
            ' The connection is closed here on success; the Finally block disposes it either way.
            cn.Close()
            Return dtClosingDetails
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' request's raw URL. It reads HttpContext.Current, so this method assumes it runs
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure to the caller, as distinct from an empty table.
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, including when Open failed, so the
            ' command and connection are always released.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
