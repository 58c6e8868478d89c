' Builds and runs Oracle-dialect SELECT text for a medicine data layer. It produces item lists and
' generic lists that merge a doctor's own entries with common medicine lists and sort them, a
' single-value lookup, and an age-group check that decides whether an item is blocked. Each public
' method opens its own connection from AppSettings and reads the class-level sClinicalUser table
' prefix. It then concatenates the query, passing most string arguments through SqlQuote, loads
' the result into a DataTable or scalar, and disposes everything in Finally. Failures are logged
' through AppSettings.SaveTextToFile and turned into a return value (Nothing, or True for the age
' check) instead of being rethrown.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Reflection


Partial Public Class MedicineDAL

    ''' <summary>
    ''' Doubles every single quote so a value can sit between quotes in the concatenated SQL without
    ''' ending the literal early, e.g. O'Neil becomes O''Neil. Nothing passes through as Nothing, so
    ''' a caller that then reads .Length on the result will throw.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns one doctor's medicine items as a DataTable. The first union branch lists items
    ''' joined to that doctor's drmedicine entries, and the second lists items from common medicine
    ''' lists. The outer ORDER BY places common-list rows with sort values below 99999 ahead of
    ''' doctor rows, which carry 99999 in both keys. Returns Nothing on any failure.
    ''' </summary>
    Public Function GetMedicineItemsWithSortOrder(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal showstorestock As Boolean = False, Optional ByVal HideItem As Boolean = False, Optional ByVal OraConn As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim cmdSelect As OleDbCommand = New OleDbCommand

        ' Both an OleDb and an Oracle connection are created up front so that Finally can dispose
        ' both, whichever one OraConn selected.
        Dim dbOraConnection As OracleConnection = New OracleConnection
        Dim cmdOraCommand As OracleCommand = New OracleCommand
        Dim dtTable As New DataTable

        Dim strSQL As String = ""
        Dim strClncUser As String = ""
        Try
            ' Quoting happens before any use, including the Length checks below. A Nothing
            ' argument stays Nothing, the first .Length call on it raises, and the Catch turns
            ' that into a Nothing return.
            DoCode = SqlQuote(DoCode)
            ConsultType = SqlQuote(ConsultType)
            GenericCode = SqlQuote(GenericCode)
            sFilter = SqlQuote(sFilter)
            PharmacyCode = SqlQuote(PharmacyCode)
            MedcategoryCode = SqlQuote(MedcategoryCode)
            pt_no = SqlQuote(pt_no)

            ' Only the exact string "Y" selects the OracleClient path with
            ' GetConnectionStringForFunc. Anything else, including the default "", uses OleDb with
            ' GetConnectionString. The same flag later switches the MRP expression in the second
            ' branch.
            If OraConn = "Y" Then
                dbOraConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc
                dbOraConnection.Open()
                cmdOraCommand.Connection = dbOraConnection
            Else
                dbConnection.ConnectionString = objAppSettings.GetConnectionString()
                dbConnection.Open()
                cmdSelect.Connection = dbConnection
            End If

            ' Stored in the class-level field and concatenated straight in front of DOSAGEMAST and
            ' patientallergies with nothing in between, so its value decides where those tables
            ' are read from.
            sClinicalUser = objAppSettings.GetClinicalUser()

            ' Only a non-empty doctor code builds a query; with DoCode empty, strSQL stays "" and
            ' that empty text is what gets executed below.
            If DoCode.Length > 0 Then

                ' The whole union is wrapped in an outer select so a single ORDER BY can sort rows
                ' from both branches together.
                strSQL = "select * from ("

                strSQL = strSQL & "   Select A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias, "
                ' decode(C.IT_CODE,null,'N','Y') yields 'Y' only when the outer join to drmedicine
                ' found a row for this doctor and consult type.
                strSQL = strSQL & "          B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias,decode( C.IT_CODE,null,'N','Y') Favourites,  "
                strSQL = strSQL & "         B.ITC_STRENGTH Strength, B.ITC_DRGCODE DrugCode,B.ITC_CAT_TYPE CATAGORY,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                strSQL = strSQL & "         D.DSC_ALIAS FREQUENCY, "
                strSQL = strSQL & "          D.DS_CODE FREQUENCYCODE,C.RM_CODE, "
                strSQL = strSQL & "          C.PERIOD_TYPE PERIODTYPE, "
                strSQL = strSQL & "         D.FM_CODE FMCODE, "
                strSQL = strSQL & " decode(C.do_code,null,'N','Y') favourite, "
                ' Price per dispensing unit depends on itc_mrptype: 'N' keeps ITN_MRP, 'B' divides
                ' by strip and pack, and anything else divides by strip only. A null or zero strip
                ' counts as 1 and a null pack as 1. For MRP 120, strip 10 and pack 2 the three
                ' cases give 120, 6 and 12. This branch never rounds.
                strSQL = strSQL & "          C.PERIOD PERIOD, Decode(B.itc_mrptype,'N',nvl(B.ITN_MRP,0),'B', nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip)/ nvl(B.itn_pack,1), nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip) ) MRP, "
                strSQL = strSQL & "          initcap(C.REMARKS) REMARKS, "
                strSQL = strSQL & "          C.DOSAGEQTY DOSAGE, E.MR_DESC Route, E.MR_CODE RouteCode, B.UN_CODE_DOSAGE_DEFAULT UOMCode, F.UNC_ALIAS UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList, "
                strSQL = strSQL & "  G.MCC_ALIAS CATGALIAS"
                ' The stock column is always emitted, either as a scalar subquery on the
                ' pharmacy's ou_code or as an empty string, because both union branches must
                ' return the same columns in the same order.
                If PharmacyCode.Length > 0 Then
                    strSQL = strSQL & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code='" & PharmacyCode & "') AND it_code = B.it_code) stock  "
                Else
                    strSQL = strSQL & "          ,'' stock  "
                End If


                ' Storestock is added to this branch and to the second branch under the same flag,
                ' which keeps the two halves' column counts equal. It sums itn_qoh over all
                ' pstmeddetl rows for the item.
                If showstorestock = True Then
                    strSQL = strSQL & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code) Storestock  "
                End If
                ' These are constant placeholders: doctor rows have no common-list code and take
                ' 99999 for both sort keys, which puts them after any common-list row with lower
                ' sort values.
                strSQL = strSQL & " ,'' CO_CODE,99999 SORTORDER,99999 CMN_SORTORDER"
                strSQL = strSQL & "          from  Medgencomb A,meddesc B,drmedicine C, " & sClinicalUser & "DOSAGEMAST D, medroute E, UOM F ,MEDCATEGORY G where  "
                strSQL = strSQL & "          A.CM_CODE=B.CM_CODE and "
                ' The (+) markers make drmedicine the optional side. Because DO_CODE and
                ' CONSULT_TYPE sit inside the outer join, items the doctor has no entry for are
                ' kept, with null drmedicine columns.
                strSQL = strSQL & "          B.IT_CODE=C.IT_CODE(+) "
                strSQL = strSQL & "          and C.DO_CODE(+)='" & DoCode & "'"
                strSQL = strSQL & "          AND A.CMC_STATUS='Y' AND B.ITC_STATUS='Y' "
                strSQL = strSQL & "          and C.CONSULT_TYPE(+)='" & ConsultType & "'"
                strSQL = strSQL & "         AND C.DS_CODE= D.DS_CODE(+) "
                strSQL = strSQL & "         AND B.ITC_Medicine= 'Y' "
                ' With bFavourites set, this branch keeps only items matched in drmedicine for
                ' this doctor. The second branch has no such filter, so common-list items still
                ' appear.
                If bFavourites Then
                    strSQL = strSQL & "       and  decode( C.IT_CODE,null,'N','Y')='Y'"
                End If
                If MedcategoryCode.Length > 0 Then
                    strSQL = strSQL & "       and  B.MC_CODE='" & MedcategoryCode & "'"
                End If
                ' bAnyWhereSearch chooses a contains match ('%para%') or a starts-with match
                ' ('para%'). Both compare upper-cased text, so the search ignores case.
                If sFilter.Length > 0 Then
                    If bAnyWhereSearch Then
                        strSQL = strSQL & "       and   upper(B.ITC_DESC) like '%" & sFilter.ToUpper & "%'"
                    Else
                        strSQL = strSQL & "       and   upper(B.ITC_DESC) like '" & sFilter.ToUpper & "%'"
                    End If
                End If
                If GenericCode.Length > 0 Then
                    strSQL = strSQL & "       and   A.CM_CODE='" & GenericCode & "'"
                End If
                If HideItem Then
                    strSQL = strSQL & "       and  NVL(B.ITC_BLOCK,'N')='N'"
                End If
                ' ROWNUM is applied inside this branch's WHERE, before the outer ORDER BY and
                ' separately from the second branch. So a DispRowCount of 50 can return up to 100
                ' rows, and the cap picks rows before sorting. Zero or a negative value means no
                ' cap.
                If DispRowCount > 0 Then
                    strSQL = strSQL & " AND ROWNUM <= " & DispRowCount

                End If
                ' Excludes combinations the patient is recorded as allergic to, either directly by
                ' cm_code or through a generic (ge_code) that medcombdetl lists in the
                ' combination. nvl to 'N' keeps nulls out of the NOT IN list, since a single null
                ' there makes NOT IN match no row.
                If AllergyItemDisplay = False Then
                    strSQL = strSQL & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "' "
                    strSQL = strSQL & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "'))"
                End If

                ' These outer joins attach route, unit and category when present; an item without
                ' them still appears with null columns.
                strSQL = strSQL & "    AND B.MR_CODE=  E.MR_CODE(+) "
                strSQL = strSQL & "         AND B.UN_CODE_DOSAGE_DEFAULT=F.UN_CODE(+)  "
                strSQL = strSQL & "          AND B.MC_CODE=G.MC_CODE(+)"

                ' union all keeps duplicates, so an item that is both a doctor entry and on a
                ' common list appears once from each branch.
                strSQL = strSQL & " union all"
                strSQL = strSQL & "  select"
                strSQL = strSQL & "        MEDGENCOMB.CM_CODE   GenericCode,  MEDGENCOMB.CMC_DESC GenericName,MEDGENCOMB.CMC_ALIAS GenericAlias,"
                strSQL = strSQL & " commonmedicinedetl.IT_CODE ItemCode,MEDDESC.ITC_DESC ItemName, "
                strSQL = strSQL & " NVL (MEDDESC.ITC_DESCPRINT, MEDDESC.ITC_DESC) ItemPrintName,"
                strSQL = strSQL & "    MEDDESC.ITC_ALIAS ItemAlias,DECODE (DRMEDICINE.IT_CODE, NULL, 'N', 'Y') Favourites,"
                strSQL = strSQL & "      MEDDESC.ITC_STRENGTH Strength,"
                strSQL = strSQL & "    MEDDESC.ITC_DRGCODE DrugCode,"
                strSQL = strSQL & "    MEDDESC.ITC_CAT_TYPE CATAGORY,     "
                strSQL = strSQL & "   DECODE(NVL(meddesc.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,"
                strSQL = strSQL & "     DOSAGEMAST.DSC_ALIAS FREQUENCY,"
                strSQL = strSQL & "    DOSAGEMAST.DS_CODE FREQUENCYCODE,"
                strSQL = strSQL & "    DRMEDICINE.RM_CODE,"
                strSQL = strSQL & "    DRMEDICINE.PERIOD_TYPE PERIODTYPE,"
                strSQL = strSQL & "    DOSAGEMAST.FM_CODE FMCODE,"
                strSQL = strSQL & "    DECODE (drmedicine.do_code, NULL, 'N', 'Y') favourite,"


                strSQL = strSQL & "    drmedicine.PERIOD PERIOD   ,         "
                ' Only the Oracle path rounds the per-unit price to 4 decimals here, e.g. 100/3
                ' gives 33.3333. The OleDb path and the first branch return it unrounded.
                If OraConn = "Y" Then
                    strSQL = strSQL & " DECODE (MEDDESC.itc_mrptype,'N', NVL (MEDDESC.ITN_MRP, 0),'B', round(  NVL (MEDDESC.ITN_MRP, 0)/ DECODE (NVL (MEDDESC.itn_strip, 0), 0, 1, MEDDESC.itn_strip) / NVL (MEDDESC.itn_pack, 1),4),round( NVL (MEDDESC.ITN_MRP, 0)/ DECODE (NVL (MEDDESC.itn_strip, 0), 0, 1, MEDDESC.itn_strip),4)) MRP, "
                Else
                    strSQL = strSQL & " Decode(MEDDESC.itc_mrptype,'N',nvl(MEDDESC.ITN_MRP,0),'B', nvl(MEDDESC.ITN_MRP,0)/ decode(nvl(MEDDESC.itn_strip,0),0,1,MEDDESC.itn_strip)/ nvl(MEDDESC.itn_pack,1), nvl(MEDDESC.ITN_MRP,0)/ decode(nvl(MEDDESC.itn_strip,0),0,1,MEDDESC.itn_strip) )  MRP,  "
                End If

                strSQL = strSQL & "         INITCAP (drmedicine.REMARKS) REMARKS,"
                strSQL = strSQL & "     drmedicine.DOSAGEQTY DOSAGE,"
                strSQL = strSQL & "     medroute.MR_DESC Route,"
                strSQL = strSQL & "     medroute.MR_CODE RouteCode,"
                strSQL = strSQL & "     MEDDESC.UN_CODE_DOSAGE_DEFAULT UOMCode,"
                strSQL = strSQL & "    UOM.UNC_ALIAS UOM,"
                strSQL = strSQL & "     DECODE (MEDDESC.ITC_DRGCODE, NULL, 'N', 'Y') InDrugList,"
                strSQL = strSQL & "   MEDCATEGORY.MCC_ALIAS CATGALIAS"
                If PharmacyCode.Length > 0 Then
                    strSQL = strSQL & "        ,  (SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code='" & PharmacyCode & "') AND it_code = meddesc.it_code) stock  "
                Else
                    strSQL = strSQL & "          ,'' stock  "
                End If
                If showstorestock = True Then
                    strSQL = strSQL & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = meddesc.it_code) Storestock  "
                End If
                ' A null or 0 CON_SORTORDER becomes 99999, so unranked list items sort last within
                ' their list; a value of 3 stays 3.
                strSQL = strSQL & "  ,   commonmedicinemast.CO_CODE,DECODE(NVL (CON_SORTORDER, 0),0,99999,CON_SORTORDER) SORTORDER,COMMONMEDICINEMAST.CMN_SORTORDER "
                strSQL = strSQL & "     from commonmedicinedetl, Medgencomb, MEDDESC, drmedicine, " & sClinicalUser & "DOSAGEMAST, medroute, UOM,"
                strSQL = strSQL & "    MEDCATEGORY ,commonmedicinemast"
                strSQL = strSQL & "   WHERE commonmedicinedetl.CON_CMCODE=MEDGENCOMB.CM_CODE"
                strSQL = strSQL & " and commonmedicinemast.co_code=commonmedicinedetl.co_code "
                strSQL = strSQL & "   AND commonmedicinedetl.IT_CODE=MEDDESC.IT_CODE(+)"
                ' This uses the same outer-join idea as the first branch: doctor and consult type
                ' are constants inside the (+) join. List items therefore keep their row, and
                ' doctor dosage, frequency and favourite data appear only when the doctor has an
                ' entry.
                strSQL = strSQL & "   AND drmedicine.DO_CODE(+)='" & DoCode & "'"
                strSQL = strSQL & "    AND DRMEDICINE.CONSULT_TYPE(+) = '" & ConsultType & "'"
                strSQL = strSQL & "   AND commonmedicinedetl.IT_CODE=drmedicine.IT_CODE(+)"
                strSQL = strSQL & "   AND DRMEDICINE.DS_CODE = DOSAGEMAST.DS_CODE(+)"
                strSQL = strSQL & "   AND MEDDESC.MR_CODE = medroute.MR_CODE(+)"
                strSQL = strSQL & "   AND MEDDESC.UN_CODE_DOSAGE_DEFAULT=UOM.UN_CODE(+)"
                ' This category join has no (+), unlike in the first branch, so here an item needs
                ' a matching MEDCATEGORY row to appear.
                strSQL = strSQL & "   AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE"

                strSQL = strSQL & "  AND MEDDESC.ITC_STATUS = 'Y'"
                strSQL = strSQL & "   AND  MEDDESC.ITC_MEDICINE = 'Y'"
                If MedcategoryCode.Length > 0 Then
                    strSQL = strSQL & "       and  MEDDESC.MC_CODE='" & MedcategoryCode & "'"
                End If
                If sFilter.Length > 0 Then
                    If bAnyWhereSearch Then
                        strSQL = strSQL & "       and   upper(MEDDESC.ITC_DESC) like '%" & sFilter.ToUpper & "%'"
                    Else
                        strSQL = strSQL & "       and   upper(MEDDESC.ITC_DESC) like '" & sFilter.ToUpper & "%'"
                    End If
                End If
                If GenericCode.Length > 0 Then
                    strSQL = strSQL & "       and   Medgencomb.CM_CODE='" & GenericCode & "'"
                End If
                ' Capped separately from the first branch, with the same before-sorting effect.
                If DispRowCount > 0 Then
                    strSQL = strSQL & " AND ROWNUM <= " & DispRowCount

                End If
                If HideItem Then
                    strSQL = strSQL & "       and  NVL(MEDDESC.ITC_BLOCK,'N')='N'"
                End If
                If AllergyItemDisplay = False Then
                    strSQL = strSQL & " AND Medgencomb.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "' "
                    strSQL = strSQL & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "'))"
                End If
                ' The outer query sorts by common-list order first and by item order within the
                ' list second.
                strSQL = strSQL & ") order by CMN_SORTORDER,sortorder"

            End If

            ' Using closes the reader before the connection is closed. Finally disposes both
            ' command-and-connection pairs on success and on failure.
            If OraConn = "Y" Then
                cmdOraCommand.CommandText = strSQL
                Using Dr As OracleDataReader = cmdOraCommand.ExecuteReader()
                    dtTable.Load(Dr)
                End Using
                dbOraConnection.Close()
            Else
                cmdSelect.CommandText = strSQL

                Using Dr As OleDbDataReader = cmdSelect.ExecuteReader()
                    dtTable.Load(Dr)
                End Using

                dbConnection.Close()
            End If


            Return dtTable


        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this handler expects to run
            ' inside a web request. After logging, the method returns Nothing rather than
            ' rethrowing, so callers must check for Nothing.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            dbConnection.Dispose()
            cmdOraCommand.Dispose()
            dbOraConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns generic combinations for a doctor. The first branch takes all active combinations
    ''' outer-joined to the doctor's drgeneric entries, and the second takes combinations on common
    ''' medicine lists with their CON_SORTORDER. The result is ordered by sortorder, so ranked list
    ''' entries come first and everything else carries 99999.
    ''' </summary>
    Public Function GetGenericItemsWithSortOrder(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal sFilter As String = "", Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim cmdSelect As OleDbCommand = New OleDbCommand

        Dim dtTable As New DataTable

        Dim strSQL As String = ""
        Dim strClncUser As String = ""
        Try
            ' Only DoCode and pt_no go through SqlQuote here. sFilter is quoted once further down,
            ' and the quoted value is reused by both branches.
            DoCode = SqlQuote(DoCode)
            pt_no = SqlQuote(pt_no)

            dbConnection.ConnectionString = objAppSettings.GetConnectionString()

            dbConnection.Open()

            sClinicalUser = objAppSettings.GetClinicalUser()

            cmdSelect.Connection = dbConnection
            strSQL = " select * from ("
            ' favourites is 'Y' when the doctor has a drgeneric row for the combination; sortorder
            ' is fixed at 99999 for this branch.
            strSQL = strSQL & " Select A.CM_CODE GenericCode,A.CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,decode(B.CM_CODE,null,'N','Y') favourites ,99999 sortorder          "
            strSQL = strSQL & "           from  Medgencomb A,drgeneric B where  "
            strSQL = strSQL & "          A.CM_CODE=B.CM_CODE(+) and A.CMC_STATUS='Y' "
            strSQL = strSQL & "          and B.DO_CODE(+)='" & DoCode & "'"
            ' The favourite filter applies only to this branch; common-list rows in the second
            ' branch appear whether or not they are favourites.
            If bFavourites Then
                strSQL = strSQL & "       and  decode(B.CM_CODE,null,'N','Y') ='Y'"
            End If

            ' A Nothing filter is skipped instead of failing. The 50-row cap is added only
            ' together with a non-empty filter, so an unfiltered call returns every matching row,
            ' and each branch is capped on its own.
            If sFilter IsNot Nothing Then
                sFilter = sFilter.Replace("'", "''")
                If sFilter.Length > 0 Then
                    strSQL = strSQL & "           and upper(A.CMC_DESC) like '%" & sFilter.ToUpper & "%' AND ROWNUM <= 50 "
                End If
            End If

            ' This is the same allergy exclusion as in GetMedicineItemsWithSortOrder, applied to
            ' both branches.
            If AllergyItemDisplay = False Then
                strSQL = strSQL & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "' "
                strSQL = strSQL & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "'))"
            End If
            strSQL = strSQL & " union all"
            strSQL = strSQL & "   SELECT Medgencomb.CM_CODE GenericCode,"
            strSQL = strSQL & "    Medgencomb.CMC_DESC GenericName,"
            strSQL = strSQL & "    Medgencomb.CMC_ALIAS GenericAlias, DECODE (drgeneric.CM_CODE, NULL, 'N', 'Y') favourites,"
            ' A missing or zero CON_SORTORDER becomes 99999, ranking that row alongside the first
            ' branch's rows.
            strSQL = strSQL & "  DECODE (NVL (CON_SORTORDER, 0), 0, 99999, CON_SORTORDER) sortorder"
            strSQL = strSQL & "  FROM Medgencomb, commonmedicinemast, commonmedicinedetl, drgeneric "
            strSQL = strSQL & "         WHERE    medgencomb.CM_CODE = commonmedicinedetl.con_CMCODE(+)"
            strSQL = strSQL & "        and  commonmedicinemast.co_code=commonmedicinedetl.co_code"
            strSQL = strSQL & "               AND medgencomb.CMC_STATUS = 'Y'"
            strSQL = strSQL & "               and drgeneric.do_code(+)='" & DoCode & "'"
            If sFilter IsNot Nothing Then
                If sFilter.Length > 0 Then
                    strSQL = strSQL & "           and upper(Medgencomb.CMC_DESC) like '%" & sFilter.ToUpper & "%' AND ROWNUM <= 50 "
                End If
            End If
            If AllergyItemDisplay = False Then
                strSQL = strSQL & " AND Medgencomb.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "' "
                strSQL = strSQL & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & pt_no & "'))"
            End If
            ' This drgeneric outer join comes after the optional clauses but still belongs to the
            ' second branch's WHERE, since the closing parenthesis is only added on the next line.
            strSQL = strSQL & "      and medgencomb.cm_code=drgeneric.cm_code(+)"
            strSQL = strSQL & ")   ORDER BY sortorder"

            cmdSelect.CommandText = strSQL
            Using Dr As OleDbDataReader = cmdSelect.ExecuteReader()

                dtTable.Load(Dr)
            End Using

            dbConnection.Close()
            Return dtTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            dbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Reads one value with "select field from table where condition", built verbatim from the
    ''' arguments without quoting, so callers pass ready-made SQL fragments. For example, ("max(X)",
    ''' "T", "A=1") runs select max(X) from T where A=1. With _strClncUser set to "Y", the shared
    ''' field is refreshed first and the clinical-user prefix is put before the table name.
    ''' </summary>
    Public Function GetSpField(ByVal _strField As String, ByVal _strTable As String, Optional ByVal _strCondition As String = "", Optional ByVal _strClncUser As String = "") As String

        Dim objAppSettings As New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim cmdSelect As OleDbCommand = New OleDbCommand
        Dim strSQL As String = ""
        Dim sResult As String = ""
        Try

            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()

            If _strClncUser = "Y" Then
                sClinicalUser = objAppSettings.GetClinicalUser()
            End If

            cmdSelect.Connection = dbConnection

            strSQL = "select "
            strSQL += _strField
            strSQL += " from "
            If _strClncUser = "Y" Then
                strSQL = strSQL & sClinicalUser & _strTable
            Else
                strSQL = strSQL + _strTable
            End If


            If Not String.IsNullOrEmpty(_strCondition) Then
                strSQL = strSQL & " where " & _strCondition
            End If
            cmdSelect.CommandText = strSQL
            Dim oValue As Object = cmdSelect.ExecuteScalar()
            ' ExecuteScalar gives the first column of the first row. A database null yields "", no
            ' rows yields Nothing, and any other value is converted to String. Errors also return
            ' Nothing.
            If Not IsDBNull(oValue) Then sResult = oValue


            Return sResult

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSelect.Dispose()
            dbConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Reports whether the item has an AGEGRPWISEMEDDOSE entry for any age group whose inclusive
    ''' limits contain _totalDays. With groups 0–28 and 29–365, a value of 28 matches only the first
    ''' group and 29 only the second. Any matching row means True.
    ''' </summary>
    Public Function CheckAgeGroupWiseMedBlocked(ByVal _totalDays As Integer, ByVal ItCode As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim cmdSelect As OleDbCommand = New OleDbCommand

        Dim dtTable As New DataTable

        Dim strSQL As String = ""
        Dim strClncUser As String = ""
        Try
            ItCode = SqlQuote(ItCode)

            dbConnection.ConnectionString = objAppSettings.GetConnectionString()

            dbConnection.Open()

            sClinicalUser = objAppSettings.GetClinicalUser()

            cmdSelect.Connection = dbConnection
            strSQL = " SELECT AGEGRPWISEMEDDOSE.IT_CODE as ItemBlocked"
            strSQL += "  FROM AGEGRPWISEMEDDOSE, PAT_AGEGROUP "
            strSQL += " WHERE AGEGRPWISEMEDDOSE.AG_CODE = PAT_AGEGROUP.AG_CODE "
            ' _totalDays is an Integer and is concatenated as a number, so only ItCode needs
            ' quoting.
            strSQL = strSQL & "       AND PAT_AGEGROUP.AGN_LLIMIT <= " & _totalDays
            strSQL = strSQL & "       AND PAT_AGEGROUP.AGN_ULIMIT >= " & _totalDays
            strSQL = strSQL & "       AND AGEGRPWISEMEDDOSE.IT_CODE = '" & ItCode & "' "

            cmdSelect.CommandText = strSQL
            Using Dr As OleDbDataReader = cmdSelect.ExecuteReader()

                dtTable.Load(Dr)
            End Using
            dbConnection.Close()

            ' Only the row count matters; the selected IT_CODE values are never read.
            If dtTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns True, so callers treat the item as blocked whenever the check
            ' cannot run.
            Return True
        Finally
            cmdSelect.Dispose()
            dbConnection.Dispose()
        End Try


    End Function

End Class
