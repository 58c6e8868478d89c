' Reads room rates, discharge-bill totals, active insurers, surgery and investigation amounts and
' a patient's admission number from the database for the assessment screens. Every method follows
' the same pattern: open a new OleDb connection from AppSettings.GetConnectionString, build the
' SQL text piece by piece while adding positional '?' parameters in the order the placeholders
' appear, run it, and load a DataTable or read a scalar. No state is shared between calls; each
' method creates and disposes its own connection and command. On any exception the error is
' written through AppSettings.SaveTextToFile together with the current request URL, and the method
' returns Nothing, 0 or an empty string instead of throwing.
Imports System.Data.OleDb
Imports FentaVo.Mediware.CAS.Utility
Imports System
Imports System.Web
Imports System.IO
Imports System.Configuration.ConfigurationManager
Imports FentaVo.Mediware.CAS.BusinessObjects
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer.PAssessment

Partial Public Class PAssessmentDAL

#Region "Room Detail Methods"
    ''' <summary>
    ''' Returns one row per active room type in the given category and hospital code, with the
    ''' summed rate in AssessmentRoomRate and blank AssessmentRoomDays and TotalAmount columns for
    ''' the caller to fill. When a scheme code is supplied, scheme-specific rates override the
    ''' standard ones; otherwise only standard ROOMDETL rates are used. sFilterConditions narrows
    ''' the rows by a case-insensitive substring of the room type description.
    ''' </summary>
    Public Function GetRoomDet(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCategory As String = "", Optional ByVal Sc_Code As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim popObjAppSets As New AppSettings
        Dim popObjOLECon As New OleDbConnection
        Dim popObjAccCommand As New OleDbCommand
        Dim popObjResult As New DataTable
        Dim popSqlStr As String = ""

        Try
            popObjOLECon.ConnectionString = popObjAppSets.GetConnectionString()
            popObjOLECon.Open()
            popObjAccCommand.Connection = popObjOLECon

            ' Only a non-blank scheme code selects the scheme branch; a whitespace-only Sc_Code
            ' falls through to the standard-rate query.
            If Sc_Code.Trim.Length > 0 Then

                popSqlStr = "   SELECT MAX (RC_CODE) RC_CODE, "
                popSqlStr = popSqlStr + "         MAX (RT_CODE) AssessmentRoomCode, "
                popSqlStr = popSqlStr + "         MAX (ROOMTYPE) AssessmentRoomDet, "
                popSqlStr = popSqlStr + "         '' AssessmentRoomDays, "
                popSqlStr = popSqlStr + "         SUM (NVL (RDN_AMOUNT, 0)) AssessmentRoomRate, "
                popSqlStr = popSqlStr + "         '' TotalAmount "
                popSqlStr = popSqlStr + "    FROM (SELECT ROOMTYPE.RC_CODE RC_CODE, "
                popSqlStr = popSqlStr + "                 ROOMTYPE.RT_CODE, "
                popSqlStr = popSqlStr + "                 ROOMTYPE.RTC_DESC ROOMTYPE, "
                ' For each rate row the scheme amount wins unless it is NULL or zero, in which
                ' case the standard room amount is used: scheme 1200 with room 1500 gives 1200,
                ' while scheme NULL with room 1500 gives 1500.
                popSqlStr = popSqlStr + "                 DECODE(NVL(  SCHEMERMDETL.RDN_AMOUNT,0),0,NVL(ROOMDETL.RDN_AMOUNT,0),NVL(SCHEMERMDETL.RDN_AMOUNT,0)) RDN_AMOUNT,ROOMTYPE.RMC_COMMONOCCUPTYPE "
                popSqlStr = popSqlStr + "                 FROM ROOMTYPE, ROOMDETL, SCHEMERMDETL "
                popSqlStr = popSqlStr + "           WHERE  ROOMTYPE.RTC_STATUS='Y' and    ROOMTYPE.RT_CODE = ROOMDETL.RT_CODE  "
                ' The (+) marks make SCHEMERMDETL optional, so room types without a scheme rate
                ' still appear with their standard amount; every scheme condition carries the (+)
                ' so that those rows are kept.
                popSqlStr = popSqlStr + "                           AND  ROOMDETL.RT_CODE=SCHEMERMDETL.RT_CODE (+) "
                popSqlStr = popSqlStr + "   and ROOMTYPE.rc_code=ROOMDETL.rc_code "
                ' OleDb binds '?' by position, not by name, so each AddWithValue must follow the
                ' placeholder it fills; in this branch the order is category, scheme, hospital
                ' code twice, then the optional HAVING category.
                popSqlStr = popSqlStr + "    and ROOMTYPE.rc_code=?"
                popObjAccCommand.Parameters.AddWithValue("RoomCategory1", sRoomCategory)
                popSqlStr = popSqlStr + "   and ROOMDETL.pc_code = SCHEMERMDETL.pc_code(+) "
                popSqlStr = popSqlStr + "                 AND SCHEMERMDETL.SC_CODE(+) = ? "
                popObjAccCommand.Parameters.AddWithValue("ScCode", Sc_Code.Trim())
                popSqlStr = popSqlStr + "                 AND SCHEMERMDETL.MH_CODE(+)= ? "
                popObjAccCommand.Parameters.AddWithValue("MhCode1", MH_CODE.Trim())
                popSqlStr = popSqlStr + "                 AND RTC_MHCODE = ?)  "
                popObjAccCommand.Parameters.AddWithValue("MhCode2", MH_CODE.Trim)
                ' Grouping collapses the several ROOMDETL rows of one room type into a single row
                ' and adds their amounts, e.g. rows of 1000 and 200 give an AssessmentRoomRate of
                ' 1200.
                popSqlStr = popSqlStr + "GROUP BY RC_CODE, RT_CODE, ROOMTYPE,RMC_COMMONOCCUPTYPE "
                ' HAVING is always followed by the LIKE clause below, so the statement stays well
                ' formed even when no category condition is added.
                popSqlStr = popSqlStr + "  HAVING "

                ' The category test also lets through room types flagged RMC_COMMONOCCUPTYPE =
                ' 'Y'.
                If sRoomCategory.Length > 0 Then
                    popSqlStr = popSqlStr + " (RC_CODE = ? or RMC_COMMONOCCUPTYPE='Y') AND "
                    popObjAccCommand.Parameters.AddWithValue("RoomCategory2", sRoomCategory.Trim())
                End If

                ' The filter text is upper-cased and its single quotes doubled before it is placed
                ' inside the literal; an empty filter yields '%%', which matches any non-null
                ' description.
                popSqlStr = popSqlStr + "  UPPER (ROOMTYPE) LIKE '%" & sFilterConditions.ToUpper.Replace("'", "''") & "%' "
            Else
                ' Standard-rate branch: same output columns and grouping as above, but rates come
                ' only from ROOMDETL, so it needs just the category and hospital-code parameters.
                popSqlStr = "    SELECT MAX (RC_CODE) RC_CODE,  "
                popSqlStr = popSqlStr + "         MAX (RT_CODE) AssessmentRoomCode,  "
                popSqlStr = popSqlStr + "         MAX (ROOMTYPE) AssessmentRoomDet,'' AssessmentRoomDays,  "
                popSqlStr = popSqlStr + "         SUM (NVL(RDN_AMOUNT,0)) AssessmentRoomRate,'' TotalAmount  "
                popSqlStr = popSqlStr + "    FROM (SELECT ROOMTYPE.RC_CODE RC_CODE,  "
                popSqlStr = popSqlStr + "                 ROOMTYPE.RT_CODE,  "
                popSqlStr = popSqlStr + "                 ROOMTYPE.RTC_DESC ROOMTYPE,  "
                popSqlStr = popSqlStr + "                 ROOMDETL.RDN_AMOUNT,ROOMTYPE.RMC_COMMONOCCUPTYPE  "
                popSqlStr = popSqlStr + "            FROM ROOMTYPE, ROOMDETL  "
                popSqlStr = popSqlStr + "           WHERE ROOMTYPE.RTC_STATUS='Y' and ROOMTYPE.RT_CODE = ROOMDETL.RT_CODE  "
                popSqlStr = popSqlStr + "         and ROOMTYPE.rc_code=ROOMDETL.rc_code "
                popSqlStr = popSqlStr + "   and ROOMTYPE.rc_code=?"
                popObjAccCommand.Parameters.AddWithValue("RoomCategory1", sRoomCategory)
                popSqlStr = popSqlStr + "  and RTC_MHCODE=?)  "
                popObjAccCommand.Parameters.AddWithValue("MhCode", MH_CODE.Trim)
                popSqlStr = popSqlStr + "GROUP BY RC_CODE, RT_CODE, ROOMTYPE,RMC_COMMONOCCUPTYPE  "
                popSqlStr = popSqlStr + "HAVING"

                If sRoomCategory.Length > 0 Then
                    popSqlStr = popSqlStr + " (RC_CODE=? or RMC_COMMONOCCUPTYPE='Y') AND "
                    popObjAccCommand.Parameters.AddWithValue("RoomCategory2", sRoomCategory)
                End If

                popSqlStr = popSqlStr + "  UPPER(ROOMTYPE) LIKE '%" & sFilterConditions.ToUpper.Replace("'", "''") & "%' "
            End If
            popObjAccCommand.CommandText = popSqlStr

            ' DataTable.Load consumes the whole reader, and the Using block closes the reader
            ' before the connection is closed.
            Using popObjOleDbReader As OleDbDataReader = popObjAccCommand.ExecuteReader()
                popObjResult.Load(popObjOleDbReader)
            End Using

            popObjOLECon.Close()

            Return popObjResult
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so this handler relies on the method
            ' being called during a web request.
            popObjAppSets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers receive Nothing rather than an empty table on failure and must check for it.
            Return Nothing
        Finally
            ' Disposal runs on both the success and failure paths, so the connection is released
            ' even when the query or the logging fails.
            popObjAccCommand.Dispose()
            popObjOLECon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per discharge bill (DMC_SLNO) with admission, doctor, customer and reason
    ''' details, plus the bill's amounts split into gross, discount, net, surgery, service, OT
    ''' supplies, investigation and other charges. The figures come from two UNION ALL branches, one
    ''' reading the bill header and one the bill lines, which the outer query adds together per
    ''' bill. Period, admission-reason and room-category filters apply to the combined rows; the
    ''' diagnosis filter applies inside both branches.
    ''' </summary>
    Public Function GetBillsForAssessment(Optional ByVal sPeriodFilter As String = "", Optional ByVal sSurgeriesCodeFilter As String = "", Optional ByVal sAdmissionCodeFilter As String = "", Optional ByVal sRoomCateCode As String = "", Optional ByVal sDiagCode As String = "") As DataTable
        Dim popObjAppSets As New AppSettings
        Dim popObjOLECon As New OleDbConnection
        Dim popObjAccCommand As New OleDbCommand
        Dim popObjResult As New DataTable
        Dim popSqlStr As String = ""

        Try
            popObjOLECon.ConnectionString = popObjAppSets.GetConnectionString()
            popObjOLECon.Open()
            popObjAccCommand.Connection = popObjOLECon

            ' In the outer query, MAX picks the descriptive values, which both branches carry
            ' identically for a bill, while SUM merges the header figures from the first branch
            ' with the line figures from the second.
            popSqlStr = " SELECT  DMC_SLNO,  "
            popSqlStr += "       MAX(PT_NO) PT_NO , "
            popSqlStr += "       MAX(IP_NO) IP_NO, "
            popSqlStr += "       MAX(ADMISSIONDATE) ADMISSIONDATE, "
            popSqlStr += "       MAX(DISCHARGEDATE) DISCHARGEDATE, "
            popSqlStr += "       MAX(DM_NO) DM_NO, "
            popSqlStr += "       MAX(DMC_CACR) DMC_CACR, "
            popSqlStr += "       MAX(PTC_PTNAME) PTC_PTNAME, "
            popSqlStr += "       MAX(RS_CODE) RS_CODE, "
            popSqlStr += "       MAX(ADMISSIONREASON) ADMISSIONREASON, "
            popSqlStr += "       MAX(DOC_ALIAS) DOC_ALIAS, "
            popSqlStr += "       MAX(DOC_NAME) DOC_NAME, "
            popSqlStr += "       MAX(RC_CODE) RC_CODE,"
            popSqlStr += "       MAX(CU_CODE) CU_CODE, "
            popSqlStr += "       MAX(CUC_NAME) CUC_NAME, "
            popSqlStr += "       MAX(SURGERIES) SURGERIES, "
            popSqlStr += "       SUM(DMN_GROSS) DMN_GROSS, "
            popSqlStr += "       SUM (DMN_DISCOUNT) DMN_DISCOUNT, "
            popSqlStr += "       SUM (DMN_NETAMT) DMN_NETAMT, "
            popSqlStr += "       SUM (DMN_SURGERY) DMN_SURGERY, "
            popSqlStr += "       SUM(OTSUPPLIES) OTSUPPLIES, "
            popSqlStr += "       SUM (DMN_SERVICE) DMN_SERVICE, "
            popSqlStr += "       SUM(INV) INVESTIGATION, "
            popSqlStr += "       SUM (OTHERAMT) OTHERAMT   ,     "
            ' INITCAP formats the room category description for display; RCC_DESC is in the outer
            ' GROUP BY, so it can be selected without an aggregate.
            popSqlStr += "      initcap(RCC_DESC) RCC_DESC"
            popSqlStr += " FROM "
            ' First branch: one row per non-cancelled bill taken from the DISBILLMAST header, with
            ' zero placeholders for the OT-supplies and investigation columns that only the second
            ' branch fills.
            popSqlStr += " (SELECT DISBILLMAST.DMC_SLNO, DISBILLMAST.PT_NO, "
            popSqlStr += "       DISBILLMAST.IP_NO, "
            popSqlStr += "       IPADMISS.IPD_DATE ADMISSIONDATE, "
            popSqlStr += "       DISBILLMAST.DMD_DATE DISCHARGEDATE, "
            popSqlStr += "       DISBILLMAST.DM_NO, "
            popSqlStr += "       DISBILLMAST.DMC_CACR, "
            popSqlStr += "       IPADMISS.PTC_PTNAME, "
            popSqlStr += "       IPADMISS.RS_CODE RS_CODE, "
            popSqlStr += "       ADMNREASON.RSC_DESC ADMISSIONREASON, "
            popSqlStr += "       DOCTOR.DOC_ALIAS, "
            popSqlStr += "       DOCTOR.DOC_NAME, "
            popSqlStr += "       IPADMISS.RC_CODE,  "
            popSqlStr += "       DISBILLMAST.CU_CODE, "
            popSqlStr += "       CUSTOMER.CUC_NAME, "
            ' The surgery column is a comma-separated LISTAGG of the admission's surgery codes.
            ' The filter is inserted verbatim into IN(...), so it must already be a valid SQL list
            ' such as 'A','B'. It only narrows this column: bills without a matching surgery still
            ' appear, with SURGERIES NULL.
            If sSurgeriesCodeFilter.Trim.Length > 0 Then
                popSqlStr += "     (SELECT LISTAGG(PATSURGERY.SR_CODE,',') WITHIN GROUP (ORDER BY SR_CODE) SR_CODE  FROM PATSURGERY WHERE IP_NO=DISBILLMAST.IP_NO AND PATSURGERY.SR_CODE IN(" + sSurgeriesCodeFilter.Trim() + ")) SURGERIES,  "
            Else
                popSqlStr += "     (SELECT LISTAGG(PATSURGERY.SR_CODE,',') WITHIN GROUP (ORDER BY SR_CODE) SR_CODE  FROM PATSURGERY WHERE IP_NO=DISBILLMAST.IP_NO) SURGERIES,  "
            End If
            popSqlStr += "       NVL (DISBILLMAST.DMN_GROSS, 0) DMN_GROSS, "
            popSqlStr += "       NVL (DISBILLMAST.DMN_DISCOUNT, 0) DMN_DISCOUNT, "
            popSqlStr += "       NVL (DISBILLMAST.DMN_NETAMT, 0) DMN_NETAMT, "
            popSqlStr += "       NVL (DISBILLMAST.DMN_SURGERY, 0) DMN_SURGERY, "
            popSqlStr += "       0 OTSUPPLIES, "
            popSqlStr += "       NVL (DISBILLMAST.DMN_SERVICE, 0) DMN_SERVICE, "
            popSqlStr += "       0 INV, "
            ' Room and visit charges are combined into OTHERAMT; NVL turns a missing part into 0
            ' so that one NULL does not make the whole sum NULL.
            popSqlStr += "       NVL (DISBILLMAST.DMN_ROOM, 0) +NVL (DISBILLMAST.DMN_VISIT, 0)  OTHERAMT ,"
            popSqlStr += "   ROOMCATEGORY.RCC_DESC"
            popSqlStr += "  FROM DISBILLMAST, "
            popSqlStr += "       IPADMISS, "
            popSqlStr += "       DOCTOR, "
            popSqlStr += "       CUSTOMER, "
            popSqlStr += "       ADMNREASON ,"
            popSqlStr += "    roomcategory"
            ' Bills are matched to their admission by IP_NO. The outer-joined ADMNREASON and
            ' CUSTOMER keep bills that have no reason or customer, while DOCTOR and ROOMCATEGORY
            ' must match.
            popSqlStr += " WHERE     (IPADMISS.IP_NO = DISBILLMAST.IP_NO) and IPADMISS.DMC_SLNO = DISBILLMAST.DMC_SLNO(+) "
            popSqlStr += "        and IPADMISS.RC_CODE=ROOMCATEGORY.RC_CODE "
            popSqlStr += "       AND (DISBILLMAST.DO_CODE = DOCTOR.DO_CODE) "
            popSqlStr += "       AND IPADMISS.RS_CODE = ADMNREASON.RS_CODE(+) "
            popSqlStr += "       AND DISBILLMAST.CU_CODE = CUSTOMER.CU_CODE(+) "
            ' A NULL cancel flag counts as 'N', so only bills not flagged as cancelled are
            ' included, both here and in the second branch.
            popSqlStr += "       AND NVL (DISBILLMAST.DMC_CANCEL, 'N') = 'N' "
            ' Restricts the rows to admissions that have the given ICD code in VW_IPDIAGNOSIS. The
            ' same condition is repeated in the second branch with its own parameter, so both
            ' halves of the union are filtered alike.
            If sDiagCode.Trim.Length > 0 Then
                popSqlStr += "           AND IPADMISS.IP_NO IN (SELECT DISTINCT (ip_no)"
                popSqlStr += "       FROM VW_IPDIAGNOSIS "
                popSqlStr += "                     WHERE ICD_CODE = ?) "
                popObjAccCommand.Parameters.AddWithValue("DiagCode1", sDiagCode.Trim)
            End If
            ' Second branch: one row per bill, summed from its DISBILLDETL lines. UNION ALL
            ' matches columns by position and takes the names from the first branch, so the order
            ' of the columns below must stay aligned with the order above.
            popSqlStr += "UNION ALL "
            popSqlStr += "  SELECT DISBILLMAST.DMC_SLNO, DISBILLMAST.PT_NO, "
            popSqlStr += "         DISBILLMAST.IP_NO, "
            popSqlStr += "         IPADMISS.IPD_DATE ADMISSIONDATE, "
            popSqlStr += "         DISBILLMAST.DMD_DATE DISCHARGEDATE, "
            popSqlStr += "         DISBILLMAST.DM_NO, "
            popSqlStr += "         DISBILLMAST.DMC_CACR, "
            popSqlStr += "         IPADMISS.PTC_PTNAME, "
            popSqlStr += "         IPADMISS.RS_CODE RS_CODE, "
            popSqlStr += "         ADMNREASON.RSC_DESC ADMISSIONREASON, "
            popSqlStr += "         DOCTOR.DOC_ALIAS, "
            popSqlStr += "         DOCTOR.DOC_NAME, "
            popSqlStr += "         IPADMISS.RC_CODE,"
            popSqlStr += "         DISBILLMAST.CU_CODE, "
            popSqlStr += "         CUSTOMER.CUC_NAME, "
            If sSurgeriesCodeFilter.Trim.Length > 0 Then
                popSqlStr += "     (SELECT LISTAGG(PATSURGERY.SR_CODE,',') WITHIN GROUP (ORDER BY SR_CODE) SR_CODE  FROM PATSURGERY WHERE IP_NO=DISBILLMAST.IP_NO AND PATSURGERY.SR_CODE IN(" + sSurgeriesCodeFilter.Trim() + ")) SURGERIES,  "
            Else
                popSqlStr += "     (SELECT LISTAGG(PATSURGERY.SR_CODE,',') WITHIN GROUP (ORDER BY SR_CODE) SR_CODE  FROM PATSURGERY WHERE IP_NO=DISBILLMAST.IP_NO) SURGERIES,  "
            End If
            ' Header amounts are zero here, so adding both branches does not count them twice.
            popSqlStr += "         0 DMN_GROSS, "
            popSqlStr += "         0 DMN_DISCOUNT, "
            popSqlStr += "         0 DMN_NETAMT, "
            popSqlStr += "         0 DMN_SURGERY, "
            ' Each line's DSN_OTHER goes to OTSUPPLIES when its PC_CODE equals the hospital's
            ' IPC_MEDICINE, and otherwise to INVESTIGATION. For example, a medicine line of 500
            ' and another line of 300 give OTSUPPLIES 500 and INVESTIGATION 300.
            popSqlStr += "         SUM (DECODE (PC_CODE, IPC_MEDICINE, NVL (DISBILLDETL.DSN_OTHER, 0), 0))  OTSUPP, "
            ' This unnamed sum sits in the INV position of the first branch, so it surfaces as
            ' INVESTIGATION.
            popSqlStr += "         0 DMN_SERVICE, SUM (DECODE (PC_CODE, IPC_MEDICINE, 0, NVL (DISBILLDETL.DSN_OTHER, 0))), "
            popSqlStr += "         0 OTHERAMT ,"
            popSqlStr += "   ROOMCATEGORY.RCC_DESC"
            popSqlStr += "    FROM DISBILLMAST, "
            popSqlStr += "         IPADMISS, "
            popSqlStr += "         DOCTOR, "
            popSqlStr += "         CUSTOMER, "
            popSqlStr += "         ADMNREASON, "
            popSqlStr += "         DISBILLDETL, "
            popSqlStr += "         IPPARAM,  "
            popSqlStr += "    roomcategory"
            popSqlStr += "   WHERE     DISBILLMAST.DMC_SLNO = DISBILLDETL.DMC_SLNO "
            popSqlStr += "        and IPADMISS.RC_CODE=ROOMCATEGORY.RC_CODE "
            popSqlStr += "         AND (IPADMISS.IP_NO = DISBILLMAST.IP_NO) and IPADMISS.DMC_SLNO = DISBILLMAST.DMC_SLNO "
            ' IPPARAM is joined on the admission's hospital code, so the medicine class compared
            ' above belongs to that hospital.
            popSqlStr += " And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE "
            popSqlStr += "         AND (DISBILLMAST.DO_CODE = DOCTOR.DO_CODE) "
            popSqlStr += "         AND IPADMISS.RS_CODE = ADMNREASON.RS_CODE(+) "
            popSqlStr += "         AND DISBILLMAST.CU_CODE = CUSTOMER.CU_CODE(+) "
            popSqlStr += "         AND NVL (DISBILLMAST.DMC_CANCEL, 'N') = 'N' "
            If sDiagCode.Trim.Length > 0 Then
                popSqlStr += "           AND IPADMISS.IP_NO IN (SELECT DISTINCT (ip_no)"
                popSqlStr += "       FROM VW_IPDIAGNOSIS "
                popSqlStr += "                     WHERE ICD_CODE = ?) "
                popObjAccCommand.Parameters.AddWithValue("DiagCode2", sDiagCode.Trim)
            End If
            ' The grouping lists every non-aggregated column, so the line sums come out once per
            ' bill.
            popSqlStr += "GROUP BY DISBILLMAST.DMC_SLNO, "
            popSqlStr += "         DISBILLMAST.PT_NO, "
            popSqlStr += "         DISBILLMAST.IP_NO, "
            popSqlStr += "         IPADMISS.IPD_DATE, "
            popSqlStr += "         DISBILLMAST.DMD_DATE, "
            popSqlStr += "         DISBILLMAST.DM_NO, "
            popSqlStr += "         DISBILLMAST.DMC_CACR, "
            popSqlStr += "         IPADMISS.PTC_PTNAME, "
            popSqlStr += "         IPADMISS.RS_CODE, "
            popSqlStr += "         ADMNREASON.RSC_DESC, "
            popSqlStr += "         DOCTOR.DOC_ALIAS, "
            popSqlStr += "         DOCTOR.DOC_NAME, "
            popSqlStr += "         IPADMISS.RC_CODE,"
            popSqlStr += "         DISBILLMAST.CU_CODE, "
            popSqlStr += "         CUSTOMER.CUC_NAME,ROOMCATEGORY.RCC_DESC   "
            ' Columns 4 and 5 are ADMISSIONDATE and DISCHARGEDATE.
            popSqlStr += "    ORDER BY 4, 5 "
            popSqlStr += ") "
            ' The outer WHERE clause is built only from the filters supplied, and each condition
            ' starts with WHERE or AND depending on whether one came before it. For example, a
            ' room category and a reason without a period give ' WHERE RC_CODE=? AND RS_CODE = ?
            ' '.
            Dim whereCondition As String = ""

            If sPeriodFilter.Trim.Length > 0 Or sAdmissionCodeFilter.Trim.Length > 0 Or sRoomCateCode.Trim.Length > 0 Then
                If sPeriodFilter.Trim.Length > 0 AndAlso whereCondition.Trim.Length = 0 Then
                    ' The period filter is appended verbatim after TRUNC(DISCHARGEDATE), which
                    ' drops the time of day. The caller must therefore pass the rest of a
                    ' comparison, such as a BETWEEN or = expression, and it has no parameter of
                    ' its own.
                    whereCondition = " WHERE TRUNC(DISCHARGEDATE) " + sPeriodFilter.Trim
                End If
                ' Parameters are added in text order: the diagnosis values first, then the room
                ' category, then the admission reason.
                If sRoomCateCode.Trim.Length > 0 Then
                    If whereCondition.Trim.Length > 0 Then
                        whereCondition = whereCondition + " AND RC_CODE=? "
                    Else
                        whereCondition = whereCondition + " WHERE RC_CODE=? "
                    End If
                    popObjAccCommand.Parameters.AddWithValue("RoomCateCode", sRoomCateCode.Trim)
                End If
                If sAdmissionCodeFilter.Trim.Length > 0 Then
                    If whereCondition.Trim.Length > 0 Then
                        whereCondition += "AND RS_CODE = ? "
                    Else
                        whereCondition += "WHERE RS_CODE = ? "
                    End If
                    popObjAccCommand.Parameters.AddWithValue("AdmissionCode", sAdmissionCodeFilter.Trim)
                End If
                popSqlStr += whereCondition
            End If
            ' The final grouping folds each bill's header row and line row into one. A bill with
            ' no lines has only its header row, so its OT supplies and investigation stay 0.
            popSqlStr += "GROUP BY DMC_SLNO,RCC_DESC  "
            popObjAccCommand.CommandText = popSqlStr

            Using popObjOleDbReader As OleDbDataReader = popObjAccCommand.ExecuteReader()
                popObjResult.Load(popObjOleDbReader)
            End Using

            popObjOLECon.Close()

            Return popObjResult
        Catch ex As Exception
            popObjAppSets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Failure returns Nothing after logging, as in GetRoomDet.
            Return Nothing
        Finally
            popObjAccCommand.Dispose()
            popObjOLECon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active insurers (INC_STATUS = 'Y') ordered by name, optionally limited to names that
    ''' contain _filter regardless of case.
    ''' </summary>
    Public Function GetInsurence(Optional ByVal _filter As String = "") As DataTable
        Dim popObjAppSets As New AppSettings

        Dim popObjOLECon As New OleDbConnection
        Dim popObjAccCommand As New OleDbCommand
        Dim popObjResult As New DataTable

        Dim popSqlStr As String = ""

        Try
            popObjOLECon.ConnectionString = popObjAppSets.GetConnectionString()
            popObjOLECon.Open()
            popObjAccCommand.Connection = popObjOLECon

            popSqlStr = " SELECT IN_CODE InsuranceCode,INC_DESC InsuranceName, "
            popSqlStr = popSqlStr + "INC_CONTACTNO InsuranceContactNumber, "
            popSqlStr = popSqlStr + "INC_PERSON InsuranceContactPerson, "
            popSqlStr = popSqlStr + " INC_PAYERID InsurancePayerID, "
            popSqlStr = popSqlStr + "INC_RECEIVERID InsuranceReceiverID, "
            popSqlStr = popSqlStr + "INC_BILLMODE InsuranceBillType, "
            popSqlStr = popSqlStr + "ECLAIMFORMNOREQUIRED InsuranceForm "
            popSqlStr = popSqlStr + " FROM INSURANCEMASTER "
            popSqlStr = popSqlStr + " WHERE (INSURANCEMASTER.INC_STATUS = 'Y') "
            ' The filter is trimmed, upper-cased and concatenated with wildcards inside the SQL,
            ' so 'star' searches for '%STAR%' against the upper-cased name while remaining a bound
            ' parameter; a blank filter lists every active insurer.
            If _filter.Trim.Length > 0 Then
                popSqlStr = popSqlStr + " and upper(INC_DESC) like '%' || ? || '%' "
                popObjAccCommand.Parameters.AddWithValue("Filter", _filter.Trim.ToUpper)
            End If
            popSqlStr = popSqlStr + "ORDER by INC_DESC "

            popObjAccCommand.CommandText = popSqlStr

            Using popObjOleDbReader As OleDbDataReader = popObjAccCommand.ExecuteReader()
                popObjResult.Load(popObjOleDbReader)
            End Using

            popObjOLECon.Close()

            Return popObjResult
        Catch ex As Exception
            popObjAppSets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            popObjAccCommand.Dispose()
            popObjOLECon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the total charge for a surgery code in a room category by adding three sources:
    ''' SURDETL amounts, SUROPERATION amounts and a theater charge from SURTHEATER. Returns 0 when
    ''' nothing matches and also, after logging, when the query fails.
    ''' </summary>
    Public Function GetRoomAmount(sRoomCatCode As String, sRoomSurCode As String) As Double
        Dim popObjAppSets As New AppSettings
        Dim popObjOLECon As New OleDbConnection
        Dim popObjAccCommand As New OleDbCommand
        Dim popObjResult As New DataTable

        Dim popSqlStr As String = ""

        Try
            popObjOLECon.ConnectionString = popObjAppSets.GetConnectionString()
            popObjOLECon.Open()
            popObjAccCommand.Connection = popObjOLECon

            ' The outer NVL(SUM) turns the case where all three parts are NULL into 0, so
            ' ExecuteScalar does not yield DBNull here.
            popSqlStr = "SELECT nvl(SUM (AMOUNT),0) AMT "
            ' Each part is an aggregate without GROUP BY, so it always returns exactly one row,
            ' which is NULL when nothing matches.
            popSqlStr = popSqlStr + "       FROM (SELECT SUM (NVL (SRN_AMOUNT, 0)) AMOUNT "
            popSqlStr = popSqlStr + "          FROM SURDETL "
            popSqlStr = popSqlStr + "         WHERE SR_CODE =  ?  AND RC_CODE = ? "
            ' Surgery code and category are added once for each part, in the order of its two
            ' placeholders, because OleDb binds '?' by position.
            popObjAccCommand.Parameters.AddWithValue("SurCode1", sRoomSurCode)
            popObjAccCommand.Parameters.AddWithValue("CatCode1", sRoomCatCode)
            popSqlStr = popSqlStr + "        UNION ALL "
            popSqlStr = popSqlStr + "        SELECT SUM (NVL (SRN_AMOUNT, 0)) AMOUNT "
            popSqlStr = popSqlStr + "          FROM SUROPERATION "
            popSqlStr = popSqlStr + "         WHERE SR_CODE =  ?  AND RC_CODE = ? "
            popObjAccCommand.Parameters.AddWithValue("SurCode2", sRoomSurCode)
            popObjAccCommand.Parameters.AddWithValue("CatCode2", sRoomCatCode)
            popSqlStr = popSqlStr + "        UNION ALL "
            popSqlStr = popSqlStr + "        SELECT SUM ( "
            ' The theater charge is its flat SRN_AMOUNT when SRN_PER is NULL or zero, and
            ' otherwise a percentage of the operation amount: SRN_PER 10 on an operation amount of
            ' 20000 gives 20000 * 10 * .01 = 2000.
            popSqlStr = popSqlStr + "                  DECODE (NVL (SRN_PER, 0), "
            popSqlStr = popSqlStr + "                          0, NVL (SURTHEATER.SRN_AMOUNT, 0), "
            popSqlStr = popSqlStr + "                          (SUROPERATION.SRN_AMOUNT * SRN_PER * .01))) "
            popSqlStr = popSqlStr + "                  AMOUNT "
            popSqlStr = popSqlStr + "          FROM SURTHEATER, SUROPERATION "
            popSqlStr = popSqlStr + "         WHERE     SURTHEATER.SR_CODE = SUROPERATION.SR_CODE "
            popSqlStr = popSqlStr + "               AND SURTHEATER.SR_CODE =  ?  "
            popObjAccCommand.Parameters.AddWithValue("SurCode3", sRoomSurCode)
            popSqlStr = popSqlStr + "               AND SURTHEATER.RC_CODE = ?) "
            popObjAccCommand.Parameters.AddWithValue("CatCode3", sRoomCatCode)

            popObjAccCommand.CommandText = popSqlStr

            Dim result As Double = CDbl(popObjAccCommand.ExecuteScalar())

            popObjOLECon.Close()

            Return result

        Catch ex As Exception
            popObjAppSets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            popObjAccCommand.Dispose()
            popObjOLECon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the amount of one investigation code for a room category, provided its description
    ''' is active; returns 0 when there is no such row or the query fails.
    ''' </summary>
    Public Function GetInvestigationAmt(sInvestigationCode As String, sRoomCode As String) As Double
        Dim popObjAppSets As New AppSettings
        Dim popObjOLECon As New OleDbConnection
        Dim popObjAccCommand As New OleDbCommand
        Dim popObjResult As New DataTable

        Dim popSqlStr As String = ""

        Try
            popObjOLECon.ConnectionString = popObjAppSets.GetConnectionString()
            popObjOLECon.Open()
            popObjAccCommand.Connection = popObjOLECon

            popSqlStr = " SELECT PRDESCDETL.PDN_AMOUNT "
            popSqlStr = popSqlStr + "  FROM PRDESCDETL, PRODESCRIPTION "
            ' Although PRODESCRIPTION is outer-joined, the PDC_STATUS = 'Y' condition below keeps
            ' only rows whose description exists and is active.
            popSqlStr = popSqlStr + " WHERE     PRDESCDETL.PD_CODE = PRODESCRIPTION.PD_CODE(+) "
            popSqlStr = popSqlStr + "       AND PRDESCDETL.RC_CODE =?  "
            popObjAccCommand.Parameters.AddWithValue("RoomCode", sRoomCode)
            popSqlStr = popSqlStr + "       AND PRDESCDETL.PD_CODE =?  "
            popObjAccCommand.Parameters.AddWithValue("InvestigationCode", sInvestigationCode)
            popSqlStr = popSqlStr + "       AND PRODESCRIPTION.PDC_STATUS = 'Y' "

            popObjAccCommand.CommandText = popSqlStr

            ' ExecuteScalar reads the first column of the first row. With no row it returns
            ' Nothing, which CDbl turns into 0. A NULL amount comes back as DBNull, which fails
            ' the conversion and ends in the catch, which also returns 0.
            Dim result As Double = CDbl(popObjAccCommand.ExecuteScalar())

            popObjOLECon.Close()

            Return result

        Catch ex As Exception
            popObjAppSets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            popObjAccCommand.Dispose()
            popObjOLECon.Dispose()
            popObjAppSets = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the patient's admission number through the database function find_admit_ipno,
    ''' passing the patient number and the HoCode held in the web session. Returns an empty string
    ''' when the function returns NULL or the call fails.
    ''' </summary>
    Public Function GetPatientIPNo(patno As String, MH_CODE As String) As String
        Dim popObjAccCommand As New OleDbCommand
        Dim popObjOLECon As New OleDbConnection
        Dim popObjAppSets As New AppSettings
        Dim strRtn As String
        Dim popSqlStr As String = ""

        Try
            popObjOLECon.ConnectionString = popObjAppSets.GetConnectionString()
            popObjOLECon.Open()
            popObjAccCommand.Connection = popObjOLECon

            popSqlStr = " select find_admit_ipno(?,?) from dual "
            ' A Nothing patient number, or a missing session value, is sent as an empty string
            ' rather than NULL.
            popObjAccCommand.Parameters.AddWithValue("PatNo", If(patno, ""))
            ' Reading Session requires an active web request with session state.
            popObjAccCommand.Parameters.AddWithValue("HoCode", CStr(HttpContext.Current.Session("HoCode")) & "")

            popObjAccCommand.CommandText = popSqlStr
            ' A DBNull result becomes an empty string; any other result is converted to text.
            strRtn = CStr(IIf(Not IsDBNull(popObjAccCommand.ExecuteScalar()), popObjAccCommand.ExecuteScalar(), ""))

            Return strRtn

        Catch ex As Exception
            popObjAppSets.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            popObjAccCommand.Dispose()
            popObjOLECon.Dispose()
        End Try
    End Function

#End Region

End Class
