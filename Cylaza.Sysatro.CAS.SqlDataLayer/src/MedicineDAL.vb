' Builds Oracle SQL text for a prescribing screen's medicine lookups, runs it, and returns the
' rows as a DataTable. GetGenericItems lists generic combinations, and can add plain generics for
' allergy entry. GetMedicineItems lists orderable items with doctor or department defaults, price,
' stock and scheme flags. Each call opens its own connection, reads the clinical-user prefix into
' the shared field, appends WHERE fragments according to its optional arguments, and loads the
' reader into a DataTable. On any exception it logs and returns Nothing instead of throwing, so
' callers must handle a Nothing result.
Imports System.Data.OracleClient
Partial Public Class MedicineDAL
    ''' <summary>
    ''' Both query methods overwrite this on every call with AppSettings.GetClinicalUser() and then
    ''' paste it as-is in front of the patientallergies and DOSAGEMAST table names.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal; for example
    ''' O'Neil becomes O''Neil. Convert.ToString turns Nothing into an empty string, so session
    ''' values that are missing become ''.
    ''' </summary>
    Private Function EscapeSqlText(ByVal oValue As Object) As String
        Return Convert.ToString(oValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the columns GenericCode, GenericName, GenericAlias and favourites, plus GenType when
    ''' DoCode is empty. A non-empty DoCode selects the doctor-aware branch, which flags favourites
    ''' through an outer join to drgeneric; otherwise every favourites value is 'N'. Both branches
    ''' join MEDDESC, so a generic appears only if it has at least one item with status 'Y' that is
    ''' not blocked. DISTINCT collapses the one-row-per-item duplicates this join creates.
    ''' </summary>
    Public Function GetGenericItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal sFilter As String = "", Optional AllergyItemDisplay As Boolean = True, Optional pt_no As String = "", Optional ByVal LoadPharmacyWiseMed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal LoadDeptWiseMed As Boolean = False, Optional fromAllergy As String = "N") As DataTable
        Dim oAppSett As New AppSettings
        Dim oOleConn As New OleDb.OleDbConnection
        Dim oOleCmd As New OleDb.OleDbCommand

        Dim dt As New DataTable
        Dim strQuery As String = ""
        Dim ConnStr As String = ""
        Try
            oOleConn.ConnectionString = oAppSett.GetConnectionString()
            oOleConn.Open()
            ' This is read before any SQL is built, because the allergy subqueries below embed
            ' this prefix.
            sClinicalUser = oAppSett.GetClinicalUser()
            oOleCmd.Connection = oOleConn
            If DoCode.Length > 0 Then
                strQuery = strQuery & "SELECT DISTINCT GenericCode,GenericName,GenericAlias,favourites from ( "
                ' Oracle DECODE treats NULL as equal to NULL. Because drgeneric is outer-joined, a
                ' generic with no favourite row for this doctor gets B.CM_CODE NULL and so 'N'; a
                ' matched one gets 'Y'.
                strQuery = strQuery & " Select A.CM_CODE GenericCode,A.CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,decode(B.CM_CODE,null,'N','Y') favourites           "
                strQuery = strQuery & "           from  Medgencomb A,drgeneric B,MEDDESC   "
                If LoadPharmacyWiseMed = True Then
                    strQuery = strQuery & " ,PHAMEDDETL  "
                End If
                strQuery = strQuery & "         where A.CM_CODE=B.CM_CODE(+) and A.CMC_STATUS='Y' "
                ' The (+) on B.DO_CODE keeps the doctor filter inside the outer join.
                ' Non-favourite generics therefore still appear with 'N' unless the bFavourites
                ' test below removes them.
                strQuery = strQuery & "          and B.DO_CODE(+)='" & EscapeSqlText(DoCode) & "'"
                ' With bFavourites True, only the doctor's own generics remain. The department
                ' test applies only when favourites are off and LoadDeptWiseMed is on; with both
                ' off, the full list is returned with flags.
                If (bFavourites = True) Then
                    strQuery = strQuery & "       and  decode(B.CM_CODE,null,'N','Y') ='Y'"
                ElseIf bFavourites = False And LoadDeptWiseMed = True Then
                    strQuery = strQuery & "       and  B.Dp_code=(select dp_code from doctor,speciality where doctor.sp_code=speciality.sp_code and doctor.do_code=B.do_code)"
                End If
                If (Not sFilter Is Nothing) Then
                    ' Quotes are doubled once here. The upper-cased text is then placed directly
                    ' in the LIKE pattern, giving a contains-match (for example, "amox" becomes
                    ' '%AMOX%').
                    sFilter = sFilter.Replace("'", "''")
                    If (sFilter.Length > 0) Then
                        strQuery = strQuery & "           and upper(A.CMC_DESC) like '%" & sFilter.ToUpper() & "%'"
                    End If
                End If
                ' Restricts the list to generics that have an item with a PHAMEDDETL row for the
                ' outlet that the pharmacy code maps to. The PharmacyCode value is used even when
                ' it is empty.
                If LoadPharmacyWiseMed = True Then
                    strQuery = strQuery & " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code='" & EscapeSqlText(PharmacyCode) & "') "
                    strQuery = strQuery & " AND MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE "
                End If
                strQuery = strQuery & " AND MEDDESC.CM_CODE = A.CM_CODE "
                strQuery = strQuery & " AND MEDDESC.ITC_STATUS ='Y' AND nvl(MEDDESC.ITC_BLOCK,'N') ='N' "
                ' Removes combinations the patient is allergic to, either directly by cm_code or
                ' through any component generic (medcombdetl.ge_code) listed in the patient's
                ' allergies. The nvl(...,'N') wrappers keep NULLs out of the NOT IN list; a single
                ' NULL there would make NOT IN exclude every row.
                If Not AllergyItemDisplay Then
                    strQuery = strQuery & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "' "
                    strQuery = strQuery & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "'))"
                End If
                ' The ORDER BY sits inside the subquery that the outer SELECT DISTINCT reads from.
                ' It ranks the doctor's favourites by DR_RANK (a missing rank counts as 0) and
                ' then by name.
                strQuery = strQuery & "     order by nvl(B.DR_RANK,0),A.CMC_DESC)  "
            Else
                ' With fromAllergy "Y", the combination query is wrapped so that plain generics
                ' can be UNION ALLed after it. Combination rows carry GenType 'C' and generic rows
                ' carry 'G', so the caller can tell them apart.
                If fromAllergy = "Y" Then
                    strQuery = strQuery & "Select * from ("
                End If
                strQuery = strQuery & " SELECT DISTINCT GenericCode,GenericName,GenericAlias,favourites,GenType from ( Select A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,'N' favourites,'C' GenType           "
                strQuery = strQuery & "           from  Medgencomb A,MEDDESC    "
                If LoadPharmacyWiseMed = True Then
                    strQuery = strQuery & " ,PHAMEDDETL  "
                End If
                strQuery = strQuery & "          where A.CMC_STATUS='Y' "
                If (Not sFilter Is Nothing) Then
                    If (sFilter.Length > 0) Then
                        ' This branch escapes a fresh copy and leaves sFilter itself unchanged, so
                        ' the single Replace in the allergy part below is the only escaping
                        ' applied to sFilter in this branch.
                        strQuery = strQuery & "           and upper(A.CMC_DESC) like '%" & EscapeSqlText(sFilter.ToUpper()) & "%' "
                    End If
                End If
                If Not AllergyItemDisplay Then
                    strQuery = strQuery & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "' "
                    strQuery = strQuery & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "'))"
                End If
                If LoadPharmacyWiseMed = True Then
                    strQuery = strQuery & " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code='" & EscapeSqlText(PharmacyCode) & "') "
                    strQuery = strQuery & " AND MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE "
                End If
                strQuery = strQuery & " AND MEDDESC.CM_CODE = A.CM_CODE "
                strQuery = strQuery & " AND  MEDDESC.ITC_STATUS ='Y'  AND nvl(MEDDESC.ITC_BLOCK,'N') ='N' "
                If fromAllergy = "Y" Then
                    strQuery = strQuery & ") union all "
                    strQuery = strQuery & " SELECT DISTINCT GenericCode,"
                    strQuery = strQuery & "  GenericName,"
                    strQuery = strQuery & "  GenericAlias,"
                    strQuery = strQuery & "  'N' favourites,'G' GenType "
                    strQuery = strQuery & " FROM"
                    ' Plain generics come from medgeneric with status 'Y'. They do not need an
                    ' active MEDDESC item, unlike the combination rows above.
                    strQuery = strQuery & "  (SELECT A.GE_CODE GenericCode,"
                    strQuery = strQuery & "    GEC_DESC GenericName,"
                    strQuery = strQuery & "    A.GEC_ALIAS GenericAlias,"
                    strQuery = strQuery & "   'N' favourites,'G' GenType "
                    strQuery = strQuery & "  FROM medgeneric A"
                    strQuery = strQuery & "  WHERE A.GEC_STATUS             ='Y' "
                    If (Not sFilter Is Nothing) Then
                        sFilter = sFilter.Replace("'", "''")
                        If (sFilter.Length > 0) Then
                            strQuery = strQuery & "           and upper(A.GEC_DESC) like '%" & sFilter.ToUpper() & "%'"
                        End If
                    End If
                    strQuery = strQuery & ""
                    strQuery = strQuery & "  ORDER BY A.GEC_DESC  "
                    ' Both halves are sorted by where the upper-cased filter first appears in
                    ' GenericName, then by name. INSTR is case-sensitive, so this matches names
                    ' stored in upper case. For example, with filter "AM", AMOXICILLIN (position
                    ' 1) sorts before PARACETAMOL (position 8).
                    strQuery = strQuery & "  )) order by  instr(GenericName,'" & sFilter.ToUpper & "'),GenericName Asc  "
                Else
                    strQuery = strQuery & "      order by A.CMC_DESC ) "
                End If
            End If
            oOleCmd.CommandText = strQuery
            ' DataTable.Load consumes the whole reader. The Using block closes the reader before
            ' the connection is closed on the next line.
            Using oOleRead As OleDb.OleDbDataReader = oOleCmd.ExecuteReader()
                dt.Load(oOleRead)
            End Using
            oOleConn.Close()
            Return dt
        Catch ex As Exception
            ' The log entry includes the current web request's RawUrl, so this path expects to run
            ' inside an HTTP request. Callers see only the Nothing return.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            ' Disposal here releases the command and connection on both the success path and the
            ' failure path.
            oOleCmd.Dispose()
            oOleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per orderable item, with its generic, price, route, unit, category and
    ''' stock. A non-empty DoCode adds the doctor's saved defaults (frequency, dosage, period,
    ''' remarks, rank) from drmedicine, or the department's defaults from deptmedicine when
    ''' favourites are off and LoadDeptWiseMed is on. OraConn "Y" switches both the driver and the
    ''' connection string, and also changes how MRP is rounded. DispRowCount 0 or less means no row
    ''' cap.
    ''' </summary>
    Public Function GetMedicineItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional AllergyItemDisplay As Boolean = True, Optional pt_no As String = "", Optional ByVal ShowStoreStock As Boolean = False, Optional ByVal HideItem As Boolean = False, Optional ByVal LoadDeptWiseMed As Boolean = False, Optional ByVal AccessFrom As String = "", Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal LoadPharmacyWiseMed As Boolean = False, Optional ByVal OraConn As String = "", Optional ByVal AllStock As String = "", Optional ByVal MedGroupCode As String = "") As DataTable
        Dim oAppSett As New AppSettings
        Dim oOleConn As New OleDb.OleDbConnection
        Dim oOleCmd As New OleDb.OleDbCommand

        Dim oOraConn As New OracleConnection
        Dim oOraCmd As New OracleCommand

        Dim dt As New DataTable
        Dim strQuery As String = ""
        Dim ConnStr As String = ""
        Try
            ' Only one of the two connection pairs is opened. The unused pair is still disposed in
            ' Finally.
            If OraConn = "Y" Then
                oOraConn.ConnectionString = oAppSett.GetConnectionStringForFunc
                oOraConn.Open()
                oOraCmd.Connection = oOraConn
            Else
                oOleConn.ConnectionString = oAppSett.GetConnectionString()
                oOleConn.Open()
                oOleCmd.Connection = oOleConn
            End If
            sClinicalUser = oAppSett.GetClinicalUser()
            If DoCode.Length > 0 Then
                strQuery = "   Select C.CONSULT_TYPE,A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,A.CMC_DOUBLEVERIFICATION, "
                strQuery = strQuery & "   nvl(B.ITC_HIGHVALUE,'N') HighValue,"
                strQuery = strQuery & "          B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias, "
                strQuery = strQuery & "         B.ITC_STRENGTH Strength, B.ITC_DRGCODE DrugCode,B.ITC_CAT_TYPE CATAGORY,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,B.ITC_Medicine, "
                strQuery = strQuery & "         D.DSC_ALIAS FREQUENCY, "
                ' Favourites and favourite are both 'N'/'Y' flags derived from the outer-joined
                ' drmedicine row: one tests its item code and the other its doctor code.
                strQuery = strQuery & "      decode( C.IT_CODE,null,'N','Y') Favourites, "
                strQuery = strQuery & "      decode( C.do_code,null,'N','Y') favourite, "
                ' In department mode, the serial number, route, period, remarks and dosage come
                ' from deptmedicine instead of the doctor's drmedicine row.
                If bFavourites = False And LoadDeptWiseMed = True Then
                    strQuery = strQuery & "   ROW_NUMBER() OVER (ORDER BY NVL (deptmedicine.RANK, 0), B.ITC_DESC) SLNO,"
                    strQuery = strQuery & "         deptmedicine.RM_CODE, "
                    strQuery = strQuery & "          deptmedicine.PERIOD_TYPE PERIODTYPE, "
                    strQuery = strQuery & "          deptmedicine.PERIOD_TYPE PERIODTYPE, "
                    strQuery = strQuery & " initcap(deptmedicine.REMARKS) REMARKS, "
                    ' A dosage quantity that is NULL or 0 falls back to the item's
                    ' ITC_DOSAGE_DEFAULT. For example, a DOSAGEQTY of 0 with a default of 2 yields
                    ' 2.
                    strQuery = strQuery & "          deptmedicine.PERIOD PERIOD,  decode(nvl(deptmedicine.DOSAGEQTY,0),0,B.ITC_DOSAGE_DEFAULT,deptmedicine.DOSAGEQTY)  DOSAGE,"
                Else
                    strQuery = strQuery & "   ROW_NUMBER() OVER (ORDER BY NVL (C.DR_RANK, 0), B.ITC_DESC) SLNO,"
                    strQuery = strQuery & "         C.RM_CODE, "
                    strQuery = strQuery & "          C.PERIOD_TYPE PERIODTYPE, "
                    strQuery = strQuery & "          C.PERIOD_TYPE PERIODTYPE, "
                    strQuery = strQuery & "  initcap(C.REMARKS) REMARKS, "
                    strQuery = strQuery & "          C.PERIOD PERIOD,  decode(nvl(C.DOSAGEQTY,0),0,B.ITC_DOSAGE_DEFAULT,C.DOSAGEQTY) DOSAGE,"
                End If

                strQuery = strQuery & "         D.FM_CODE FMCODE, "
                ' MRP is the unit MRP when one is set. Otherwise, with mrptype 'N' it is the full
                ' MRP; with 'B' it is MRP divided by strip and by pack; with any other type it is
                ' MRP divided by strip. A strip of 0 or NULL counts as 1. Example: MRP 120, strip
                ' 10, pack 2 gives 6 under 'B' and 12 under other types. Only the OracleClient
                ' version rounds to 4 decimals.
                If OraConn = "Y" Then
                    strQuery = strQuery & "   NVL(B.ITN_UNITMRP,DECODE (B.itc_mrptype,'N', NVL (B.ITN_MRP, 0),'B', round(  NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip) / NVL (B.itn_pack, 1),4),round( NVL (B.ITN_MRP, 0)/ DECODE (NVL (B.itn_strip, 0), 0, 1, B.itn_strip),4))) MRP, "
                Else
                    strQuery = strQuery & "   nvl(B.ITN_UNITMRP,Decode(B.itc_mrptype,'N',nvl(B.ITN_MRP,0),'B', nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip)/ nvl(B.itn_pack,1), nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip) ) ) MRP,  "
                End If

                strQuery = strQuery & "         E.MR_DESC Route, E.MR_CODE RouteCode,  decode(UOMFAV.UN_CODE,NULL,B.UN_CODE_DOSAGE_DEFAULT,UOMFAV.UN_CODE) UOMCode, decode(UOMFAV.UNC_ALIAS,NULL,F.UNC_ALIAS,UOMFAV.UNC_ALIAS) UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList, "
                strQuery = strQuery & "  G.MCC_ALIAS CATGALIAS, D.DS_CODE FREQUENCYCODE "
                ' AllStock "Y" sums quantity on hand across all pharmacy rows for the session's
                ' HoCode. Otherwise a pharmacy code gives that single outlet's quantity, and with
                ' neither the stock column is an empty string.
                If AllStock = "Y" Then
                    strQuery = strQuery & "          ,(SELECT sum(itn_qoh) FROM phameddetl WHERE it_code = B.it_code and PHC_MHCODE='" & EscapeSqlText(System.Web.HttpContext.Current.Session("HoCode")) & "') stock  "
                ElseIf PharmacyCode.Length > 0 Then
                    strQuery = strQuery & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code='" & EscapeSqlText(PharmacyCode) & "') AND it_code = B.it_code) stock  "
                Else
                    strQuery = strQuery & "          ,'' stock  "
                End If
                If ShowStoreStock = True Then
                    strQuery = strQuery & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code and PSC_MHCODE='" & EscapeSqlText(System.Web.HttpContext.Current.Session("HoCode")) & "') Storestock  "
                End If
                ' IIf is evaluated in VB while the string is built, so an item matched to the
                ' scheme is marked 'I' when Insured and 'Y' otherwise; an item with no match is
                ' marked 'N'.
                If SchemeCode.Length > 0 Then
                    strQuery = strQuery & "      ,decode(Schememedicine.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme"
                Else
                    strQuery = strQuery & "     ,'N' Scheme "
                End If
                ' firstDoseTime is the earliest frequency time later than the current HH24MI,
                ' prefixed with today's date. If no time is left today, it is the earliest time
                ' prefixed with tomorrow's date. Example: times 08:00 and 20:00 at 14:30 give
                ' today 08:00 PM (2000 > 1430); at 21:00 they give tomorrow 08:00 AM.
                strQuery = strQuery & ", NVL((SELECT decode(MIN(FMN_TIME),null,'', to_char(sysdate,'dd/MM/yyyy') ||' ' || TO_CHAR (MIN(FMN_TIME), 'hh:mi AM'))"
                strQuery = strQuery & " FROM freqdetl "
                strQuery = strQuery & "  WHERE TO_NUMBER (TO_CHAR (FMN_TIME, 'HH24MI')) >TO_NUMBER (TO_CHAR (sysdate, 'HH24MI'))"
                strQuery = strQuery & "  AND freqdetl.fm_code =D.fm_code), (SELECT decode(MIN(FMN_TIME),null,'',to_char(sysdate+1,'dd/MM/yyyy') ||' ' || TO_CHAR (MIN(FMN_TIME), 'hh:mi AM'))"
                strQuery = strQuery & "  FROM freqdetl "
                strQuery = strQuery & "  WHERE freqdetl.fm_code = D.fm_code "
                strQuery = strQuery & "  )) firstDoseTime "
                ' Joins use Oracle (+) outer-join syntax, so items without a doctor row, dosage,
                ' route, unit or category still appear with NULLs in those columns.
                strQuery = strQuery & "  from  Medgencomb A,meddesc B,drmedicine C, " & sClinicalUser & "DOSAGEMAST D, medroute E, UOM F , UOM UOMFAV,MEDCATEGORY G   "
                If bFavourites = False And LoadDeptWiseMed = True Then
                    strQuery = strQuery & ", deptmedicine,SPECIALITY,DOCTOR "
                End If
                If SchemeCode <> "" Then
                    strQuery = strQuery & ", Schememedicine "
                End If
                If LoadPharmacyWiseMed = True Then
                    strQuery = strQuery & ", PHAMEDDETL "
                End If
                strQuery = strQuery & "           where"
                strQuery = strQuery & "          A.CM_CODE=B.CM_CODE and "
                strQuery = strQuery & "          B.IT_CODE=C.IT_CODE(+) "
                strQuery = strQuery & "          and C.DO_CODE(+)='" & EscapeSqlText(DoCode) & "'"
                strQuery = strQuery & "          AND A.CMC_STATUS='Y' AND B.ITC_STATUS='Y' "
                ' An empty ConsultType skips this condition, so the outer-joined doctor rows are
                ' matched for any consult type.
                If ConsultType <> "" Then
                    strQuery = strQuery & "          and C.CONSULT_TYPE(+)='" & EscapeSqlText(ConsultType) & "'"
                End If
                strQuery = strQuery & "         AND C.DS_CODE= D.DS_CODE(+) "
                ' Only the "NSchedule" access path also admits items whose ITC_Medicine is 'E';
                ' every other caller gets 'Y' only.
                If AccessFrom = "NSchedule" Then
                    strQuery = strQuery & "     AND (B.ITC_Medicine= 'Y' OR B.ITC_Medicine = 'E') "
                Else
                    strQuery = strQuery & "         AND B.ITC_Medicine= 'Y' "
                End If
                If SchemeCode <> "" Then
                    strQuery = strQuery & " and B.it_code=Schememedicine.it_code(+)  AND Schememedicine.SC_STATUS(+)='Y' "
                    strQuery = strQuery & "      AND Schememedicine.sc_CODE(+)='" & EscapeSqlText(SchemeCode) & "'"
                    strQuery = strQuery & "  AND Schememedicine.SCC_MHCODE(+) = '" & EscapeSqlText(System.Web.HttpContext.Current.Session("HoCode")) & "' "
                End If
                ' With favourites on, only items the doctor has saved are kept.
                If bFavourites = True Then
                    strQuery = strQuery & "       and  decode( C.IT_CODE,null,'N','Y')='Y'"
                ElseIf bFavourites = False And LoadDeptWiseMed = True Then
                    strQuery = strQuery & " AND DECODE(deptmedicine.DP_CODE,NULL,'N','Y')='Y'"
                    strQuery = strQuery & " AND deptmedicine.DPC_CONSULTTYPE(+)='" & EscapeSqlText(ConsultType) & "'"
                    strQuery = strQuery & " AND deptmedicine.it_code(+) = B.it_code"
                    strQuery = strQuery & " AND DOCTOR.DO_CODE(+)='" & EscapeSqlText(DoCode) & "'"
                    strQuery = strQuery & " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
                    strQuery = strQuery & " AND SPECIALITY.DP_CODE=deptmedicine.DP_CODE"
                End If
                If MedcategoryCode.Length > 0 Then
                    strQuery = strQuery & "       and  B.MC_CODE='" & EscapeSqlText(MedcategoryCode) & "'"
                End If
                If MedGroupCode.Length > 0 Then
                    strQuery = strQuery & "       and  B.MG_CODE='" & EscapeSqlText(MedGroupCode) & "'"
                End If
                ' bAnyWhereSearch chooses a contains-match ('%PARA%') or a starts-with match
                ' ('PARA%') on the upper-cased item description.
                If sFilter.Length > 0 Then
                    If (bAnyWhereSearch) Then
                        strQuery = strQuery & "       and   upper(B.ITC_DESC) like '%" & EscapeSqlText(sFilter.ToUpper()) & "%'"
                    Else
                        strQuery = strQuery & "       and   upper(B.ITC_DESC) like '" & EscapeSqlText(sFilter.ToUpper()) & "%'"
                    End If
                End If
                If GenericCode.Length > 0 Then
                    strQuery = strQuery & "       and   A.CM_CODE='" & EscapeSqlText(GenericCode) & "'"
                End If
                ' Here ROWNUM is placed in the WHERE clause, so Oracle applies the cap as rows are
                ' fetched, before the ORDER BY at the end. The non-doctor branch instead wraps the
                ' sorted query.
                If DispRowCount > 0 Then
                    strQuery = strQuery & " AND ROWNUM <= " & DispRowCount
                End If
                ' Uses the same allergy exclusion as GetGenericItems, applied to the item's
                ' generic combination code.
                If Not AllergyItemDisplay Then
                    strQuery = strQuery & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "' "
                    strQuery = strQuery & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "'))"
                End If
                ' HideItem leaves out blocked items. A NULL ITC_BLOCK counts as not blocked.
                If HideItem Then
                    strQuery = strQuery & " AND NVL(B.ITC_BLOCK,'N')='N' "
                End If
                strQuery = strQuery & "    AND B.MR_CODE=  E.MR_CODE(+) "
                strQuery = strQuery & "         AND B.UN_CODE_DOSAGE_DEFAULT=F.UN_CODE(+)  "
                ' The unit from the doctor's saved row (UOMFAV) takes precedence over the item's
                ' default dosage unit in the selected UOMCode/UOM columns.
                strQuery = strQuery & "         AND C.UN_CODE = UOMFAV.UN_CODE(+)  "
                strQuery = strQuery & "          AND B.MC_CODE=G.MC_CODE(+)"
                ' Joins PHAMEDDETL so only items with an outlet stock row are returned. Without a
                ' pharmacy code, any outlet's row qualifies.
                If LoadPharmacyWiseMed = True Then
                    If PharmacyCode <> "" Then
                        strQuery = strQuery & " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code='" & EscapeSqlText(PharmacyCode) & "')"
                    End If
                    strQuery = strQuery & " AND PHAMEDDETL.it_code = B.it_code    "
                End If
                If bFavourites = False And LoadDeptWiseMed = True Then
                    strQuery = strQuery & "          order by nvl(deptmedicine.RANK,0), B.ITC_DESC "
                Else
                    strQuery = strQuery & "          order by nvl(C.DR_RANK,0), B.ITC_DESC "
                End If
            Else
                ' Without a doctor there are no saved defaults: frequency, period and remarks are
                ' empty strings, MRP is the raw ITN_MRP, and dosage and unit are the item's
                ' defaults.
                strQuery = "   Select A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,A.CMC_DOUBLEVERIFICATION, "
                strQuery = strQuery & "   nvl(B.ITC_HIGHVALUE,'N') HighValue,"
                strQuery = strQuery & "   ROW_NUMBER() OVER (ORDER BY B.ITC_DESC) SLNO,B.ITC_CAT_TYPE CATAGORY,"
                strQuery = strQuery & "         B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias,'N' Favourites, "
                strQuery = strQuery & "         B.ITC_STRENGTH Strength,  B.ITC_DRGCODE DrugCode,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,B.ITC_Medicine, "
                strQuery = strQuery & "          '' FREQUENCY,'' FREQUENCYCODE,'' PERIODTYPE,'' PERIOD,'' REMARKS,B.ITN_MRP MRP,B.ITC_DOSAGE_DEFAULT DOSAGE,  C.MR_DESC Route, C.MR_CODE RouteCode,  B.UN_CODE_DOSAGE_DEFAULT UOMCode, D.UNC_ALIAS UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList,"
                strQuery = strQuery & "  E.MCC_ALIAS CATGALIAS"
                If PharmacyCode.Length > 0 Then
                    strQuery = strQuery & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code='" & EscapeSqlText(PharmacyCode) & "') AND it_code = B.it_code) stock  "
                Else
                    strQuery = strQuery & "          ,'' stock  "
                End If
                If ShowStoreStock = True Then
                    ' Unlike the doctor branch, store stock here is summed over all pstmeddetl
                    ' rows for the item, with no HoCode condition.
                    strQuery = strQuery & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code) Storestock  "
                End If
                strQuery = strQuery & "           from  Medgencomb A,meddesc B, medroute C, UOM D,MEDCATEGORY E   "
                If LoadPharmacyWiseMed = True Then
                    strQuery = strQuery & ", PHAMEDDETL "
                End If
                strQuery = strQuery & "       where   A.CM_CODE=B.CM_CODE  "
                strQuery = strQuery & "          AND A.CMC_STATUS='Y'  AND B.ITC_STATUS='Y' "
                If sFilter.Length > 0 Then
                    If (bAnyWhereSearch) Then
                        strQuery = strQuery & "       and   upper(B.ITC_DESC) like '%" & EscapeSqlText(sFilter.ToUpper()) & "%'"
                    Else
                        strQuery = strQuery & "       and   upper(B.ITC_DESC) like '" & EscapeSqlText(sFilter.ToUpper()) & "%'"
                    End If
                End If
                If GenericCode.Length > 0 Then
                    strQuery = strQuery & "       and   A.CM_CODE='" & EscapeSqlText(GenericCode) & "'"
                End If
                If MedcategoryCode.Length > 0 Then
                    strQuery = strQuery & "       and  B.MC_CODE='" & EscapeSqlText(MedcategoryCode) & "'"
                End If
                If MedGroupCode.Length > 0 Then
                    strQuery = strQuery & "       and  B.MG_CODE='" & EscapeSqlText(MedGroupCode) & "'"
                End If
                If Not AllergyItemDisplay Then
                    strQuery = strQuery & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "' "
                    strQuery = strQuery & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no='" & EscapeSqlText(pt_no) & "'))"
                End If
                If HideItem Then
                    strQuery = strQuery & " AND NVL(B.ITC_BLOCK,'N')='N' "
                End If
                strQuery = strQuery & "   AND B.MR_CODE=  C.MR_CODE(+) "
                strQuery = strQuery & "         AND B.UN_CODE_DOSAGE_DEFAULT=D.UN_CODE(+)  "
                If AccessFrom = "NSchedule" Then
                    strQuery = strQuery & "     AND (B.ITC_Medicine= 'Y' OR B.ITC_Medicine = 'E') "
                Else
                    strQuery = strQuery & "         AND B.ITC_Medicine= 'Y' "
                End If
                strQuery = strQuery & "          AND B.MC_CODE=E.MC_CODE(+)"
                If LoadPharmacyWiseMed = True Then
                    If PharmacyCode <> "" Then
                        strQuery = strQuery & " AND PHAMEDDETL.OU_CODE = (SELECT ou_code FROM pharmacy WHERE ph_code='" & EscapeSqlText(PharmacyCode) & "')"
                    End If
                    strQuery = strQuery & " AND PHAMEDDETL.it_code = B.it_code    "
                End If
                strQuery = strQuery & "          order by B.ITC_DESC "
                ' Wrapping the sorted query means the ROWNUM cap keeps the first N items in
                ' ITC_DESC order. For example, DispRowCount 50 returns the first 50
                ' alphabetically.
                If DispRowCount > 0 Then strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= " & DispRowCount
            End If
            ' The reader is taken from whichever connection was opened above, using the same
            ' OraConn test.
            If OraConn = "Y" Then
                oOraCmd.CommandText = strQuery
                Using oOraRead As OracleDataReader = oOraCmd.ExecuteReader()
                    dt.Load(oOraRead)
                End Using
                oOraConn.Close()
            Else
                oOleCmd.CommandText = strQuery
                Using oOleRead As OleDb.OleDbDataReader = oOleCmd.ExecuteReader()
                    dt.Load(oOleRead)
                End Using
                oOleConn.Close()
            End If

            Return dt
        Catch ex As Exception
            ' Any failure is logged in the same way as in GetGenericItems, and Nothing is returned
            ' instead of a partial table.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            ' All four objects are disposed whichever driver was used.
            oOleCmd.Dispose()
            oOleConn.Dispose()
            oOraCmd.Dispose()
            oOraConn.Dispose()
        End Try
    End Function

End Class
