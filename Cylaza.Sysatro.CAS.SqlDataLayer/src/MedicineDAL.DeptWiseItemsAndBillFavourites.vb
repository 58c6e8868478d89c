' Builds and runs Oracle SQL over OleDb to supply medicine pick lists and doctor favourites. It
' covers a searchable medicine catalogue with department-favourite defaults, the active rack list,
' counts of a doctor's favourites against billed items, a bulk copy of billed items into the
' doctor's favourite table, and the items mapped to one item. Each method opens its own connection
' string from AppSettings, builds the SQL text piece by piece, binds values to positional '?'
' markers, loads the reader into a DataTable and disposes the command and connection in Finally.
' OleDb binds '?' by position, so each AddWithValue call must follow the order its marker takes in
' the final text. On any exception the methods log through AppSettings.SaveTextToFile and return
' Nothing or False instead of throwing.
#Region "Imports"

Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization
Imports System.Reflection

#End Region

Partial Public Class MedicineDAL

#Region "Medicine"

    ''' <summary>
    ''' Returns the medicine list for a picker, in one of two shapes. A non-empty DoCode returns
    ''' only the items in that doctor's department favourites, with the stored frequency, period,
    ''' dosage, route and unit as defaults. An empty DoCode returns the whole active medicine
    ''' catalogue with blank default columns. The optional filters are applied in both branches, and
    ''' each filter that takes a value appends its fragment and binds its parameter together.
    ''' </summary>
    Public Function GetDeptWiseMedicineItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal ShowStoreStock As Boolean = False, Optional ByVal HideItem As Boolean = False _
                                                       , Optional ByVal LoadDeptWiseMed As Boolean = False) As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dtData As New DataTable
        Dim sSqlstr As String = ""
        Dim str As String = ""
        Try
            ocn.ConnectionString = ClsAppSettings.GetConnectionString()
            ocn.Open()
            ' The shared sClinicalUser value is placed directly in front of DOSAGEMAST and
            ' patientallergies with nothing between. Any separator it needs must come from the
            ' value itself.
            sClinicalUser = ClsAppSettings.GetClinicalUser()
            ocm.Connection = ocn
            ' An empty DoCode falls to the Else branch, which is the plain catalogue. Both
            ' branches use the same parameter-ordering pattern.
            If DoCode.Length > 0 Then
                sSqlstr = "   Select A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,A.CMC_DOUBLEVERIFICATION, "
                ' NVL turns a missing RANK into 0, so unranked favourites number and sort ahead of
                ' any positive rank. Ties are broken by item description.
                sSqlstr = sSqlstr & "   ROW_NUMBER() OVER (ORDER BY NVL (deptmedicine.RANK, 0), B.ITC_DESC) SLNO,"
                sSqlstr = sSqlstr & "          B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias,decode( C.IT_CODE,null,'N','Y') Favourites,  "
                sSqlstr = sSqlstr & "         B.ITC_STRENGTH Strength, B.ITC_DRGCODE DrugCode,B.ITC_CAT_TYPE CATAGORY,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                sSqlstr = sSqlstr & "         D.DSC_ALIAS FREQUENCY, "
                sSqlstr = sSqlstr & "          D.DS_CODE FREQUENCYCODE,deptmedicine.RM_CODE, "
                sSqlstr = sSqlstr & "          deptmedicine.PERIOD_TYPE PERIODTYPE, "
                sSqlstr = sSqlstr & "          deptmedicine.PERIOD_TYPE PERIODTYPE, "
                sSqlstr = sSqlstr & "         D.FM_CODE FMCODE, "
                sSqlstr = sSqlstr & " decode(deptmedicine.dp_code,null,'N','Y') favourite, "
                ' MRP per dosage unit depends on itc_mrptype. Take ITN_MRP 120, itn_strip 10 and
                ' itn_pack 2: type 'N' gives 120, type 'B' gives 120/10/2 = 6, and any other type
                ' gives 120/10 = 12. A null or zero strip count is treated as 1.
                sSqlstr = sSqlstr & "          C.PERIOD PERIOD, Decode(B.itc_mrptype,'N',nvl(B.ITN_MRP,0),'B', nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip)/ nvl(B.itn_pack,1), nvl(B.ITN_MRP,0)/ decode(nvl(B.itn_strip,0),0,1,B.itn_strip) ) MRP, "
                sSqlstr = sSqlstr & "          initcap(C.REMARKS) REMARKS, "
                ' The unit stored on the favourite row, taken through the UOMFAV outer join, wins
                ' over the item's default dosage unit. The default is used only when the favourite
                ' has no unit.
                sSqlstr = sSqlstr & "          C.DOSAGEQTY DOSAGE, E.MR_DESC Route, E.MR_CODE RouteCode,  decode(UOMFAV.UN_CODE,NULL,B.UN_CODE_DOSAGE_DEFAULT,UOMFAV.UN_CODE) UOMCode, decode(UOMFAV.UNC_ALIAS,NULL,F.UNC_ALIAS,UOMFAV.UNC_ALIAS) UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList, "
                sSqlstr = sSqlstr & "  G.MCC_ALIAS CATGALIAS "
                ' The stock subquery sits in the select list, so its '?' is the first marker in
                ' the text. Its parameter must therefore be added before any WHERE parameter.
                ' Without a pharmacy the column still exists, as an empty string.
                If PharmacyCode.Length > 0 Then
                    sSqlstr = sSqlstr & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code=?) AND it_code = B.it_code) stock  "
                    ocm.Parameters.AddWithValue("?", PharmacyCode)
                Else
                    sSqlstr = sSqlstr & "          ,'' stock  "
                End If


                ' Storestock sums quantity on hand across pstmeddetl for the item. The column is
                ' present only when ShowStoreStock is True, so callers must not expect it
                ' otherwise.
                If ShowStoreStock = True Then
                    sSqlstr = sSqlstr & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code) Storestock  "
                End If

                ' deptmedicine appears twice, once as C and once unaliased, and the two are pinned
                ' to the same row by the ROWID condition below. C.PERIOD, C.REMARKS and
                ' C.DOSAGEQTY therefore come from the same favourite row as the unaliased columns.
                sSqlstr = sSqlstr & "          from  Medgencomb A,meddesc B,deptmedicine C, " & sClinicalUser & "DOSAGEMAST D, medroute E, UOM F , UOM UOMFAV,MEDCATEGORY G   "
                sSqlstr = sSqlstr & "    ,deptmedicine,SPECIALITY,DOCTOR "
                sSqlstr = sSqlstr & "           where"
                sSqlstr = sSqlstr & "          A.CM_CODE=B.CM_CODE "
                ' This join is written as an outer join, but the DECODE condition further down
                ' keeps only rows where deptmedicine.it_code matched. The result is limited to
                ' items present in the favourite table for this doctor and consult type.
                sSqlstr = sSqlstr & "          and deptmedicine.DO_CODE(+)=?"
                ocm.Parameters.AddWithValue("?", DoCode)
                sSqlstr = sSqlstr & "          AND C.ROWID = deptmedicine.ROWID "
                sSqlstr = sSqlstr & "          AND A.CMC_STATUS='Y' AND B.ITC_STATUS='Y' "
                sSqlstr = sSqlstr & "         AND deptmedicine.DS_CODE= D.DS_CODE(+) "
                sSqlstr = sSqlstr & "         AND B.ITC_Medicine= 'Y' "
                sSqlstr = sSqlstr & " AND DECODE(deptmedicine.it_code,NULL,'N','Y')='Y'"
                sSqlstr = sSqlstr & " AND deptmedicine.DPC_CONSULTTYPE(+)=?"
                ocm.Parameters.AddWithValue("?", If(ConsultType, ""))
                sSqlstr = sSqlstr & " AND deptmedicine.it_code(+) = B.it_code"
                sSqlstr = sSqlstr & " AND DOCTOR.DO_CODE(+)=?"
                ocm.Parameters.AddWithValue("?", DoCode)
                ' DOCTOR to SPECIALITY to deptmedicine.DP_CODE restricts favourites to the
                ' department of the doctor's speciality. A doctor with no speciality row returns
                ' no items.
                sSqlstr = sSqlstr & " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
                sSqlstr = sSqlstr & " AND SPECIALITY.DP_CODE=deptmedicine.DP_CODE"

                If MedcategoryCode.Length > 0 Then
                    sSqlstr = sSqlstr & "       and  B.MC_CODE=?"
                    ocm.Parameters.AddWithValue("?", MedcategoryCode)
                End If
                If sFilter.Length > 0 Then
                    ' The anywhere search wraps the upper-cased text in '%' on both sides. With
                    ' sFilter "para" it binds '%PARA%' and matches any description containing
                    ' PARA. The other case binds 'PARA%' and matches only descriptions that start
                    ' with it.
                    If bAnyWhereSearch = True Then
                        sSqlstr = sSqlstr & "       and   upper(B.ITC_DESC) like ?"
                        ocm.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
                    Else
                        sSqlstr = sSqlstr & "       and   upper(B.ITC_DESC) like ?"
                        ocm.Parameters.AddWithValue("?", sFilter.ToUpper & "%")
                    End If

                End If
                If GenericCode.Length > 0 Then
                    sSqlstr = sSqlstr & "       and   A.CM_CODE=?"
                    ocm.Parameters.AddWithValue("?", GenericCode)
                End If
                ' DispRowCount is concatenated as a number rather than bound, so it adds no '?'
                ' and does not shift the parameter order. A value of 0 or less applies no limit.
                If DispRowCount > 0 Then
                    sSqlstr = sSqlstr & " AND ROWNUM <= " & DispRowCount & ""
                End If
                If AllergyItemDisplay = False Then
                    ' The subquery excludes generics the patient is recorded as allergic to, plus
                    ' generics whose ingredient list in medcombdetl holds an allergic GE_code. The
                    ' NVL to 'N' keeps nulls out of the list, because NOT IN over a list
                    ' containing NULL matches no rows. pt_no is bound twice, once for each half of
                    ' the union.
                    sSqlstr = sSqlstr & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no=? "
                    ocm.Parameters.AddWithValue("?", If(pt_no, ""))
                    sSqlstr = sSqlstr & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no=?))"
                    ocm.Parameters.AddWithValue("?", If(pt_no, ""))
                End If
                ' With HideItem, items whose ITC_BLOCK is 'Y' are dropped. Items with a null
                ' ITC_BLOCK count as not blocked.
                If HideItem = True Then
                    sSqlstr = sSqlstr & " AND NVL(B.ITC_BLOCK,'N')='N' "
                End If

                sSqlstr = sSqlstr & "    AND B.MR_CODE=  E.MR_CODE(+) "
                sSqlstr = sSqlstr & "         AND B.UN_CODE_DOSAGE_DEFAULT=F.UN_CODE(+)  "
                sSqlstr = sSqlstr & "         AND deptmedicine.UN_CODE = UOMFAV.UN_CODE(+)  "
                sSqlstr = sSqlstr & "          AND B.MC_CODE=G.MC_CODE(+)"
                sSqlstr = sSqlstr & "          order by nvl(deptmedicine.RANK,0), B.ITC_DESC "

            Else
                ' The catalogue branch fills the favourite-only columns with literals: Favourites
                ' 'N' and blank FREQUENCY, PERIOD, DOSAGE and the like. Callers reading those
                ' columns therefore get empty values instead of missing columns. MRP here is the
                ' raw ITN_MRP with no per-unit division.
                sSqlstr = "   Select A.CM_CODE GenericCode,CMC_DESC GenericName,A.CMC_ALIAS GenericAlias,A.CMC_DOUBLEVERIFICATION, "
                sSqlstr = sSqlstr & "   ROW_NUMBER() OVER (ORDER BY B.ITC_DESC) SLNO,B.ITC_CAT_TYPE CATAGORY,"
                sSqlstr = sSqlstr & "         B.IT_CODE ItemCode,B.ITC_DESC ItemName, nvl(B.ITC_DESCPRINT,B.ITC_DESC) ItemPrintName,B.ITC_ALIAS ItemAlias,'N' Favourites, "
                sSqlstr = sSqlstr & "         B.ITC_STRENGTH Strength,  B.ITC_DRGCODE DrugCode,DECODE(NVL(ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                sSqlstr = sSqlstr & "          '' FREQUENCY,'' FREQUENCYCODE,'' PERIODTYPE,'' PERIOD,'' REMARKS,B.ITN_MRP MRP,'' DOSAGE,  C.MR_DESC Route, C.MR_CODE RouteCode,  B.UN_CODE_DOSAGE_DEFAULT UOMCode, D.UNC_ALIAS UOM, decode(B.ITC_DRGCODE,null,'N','Y') InDrugList,"
                sSqlstr = sSqlstr & "  E.MCC_ALIAS CATGALIAS"
                If PharmacyCode.Length > 0 Then
                    sSqlstr = sSqlstr & "          ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code=?) AND it_code = B.it_code) stock  "
                    ocm.Parameters.AddWithValue("?", PharmacyCode)
                Else
                    sSqlstr = sSqlstr & "          ,'' stock  "
                End If

                If ShowStoreStock = True Then
                    sSqlstr = sSqlstr & "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = B.it_code) Storestock  "
                End If


                sSqlstr = sSqlstr & "           from  Medgencomb A,meddesc B, medroute C, UOM D,MEDCATEGORY E where  "
                sSqlstr = sSqlstr & "          A.CM_CODE=B.CM_CODE  "
                sSqlstr = sSqlstr & "          AND A.CMC_STATUS='Y'  AND B.ITC_STATUS='Y' "
                If sFilter.Length > 0 Then
                    If bAnyWhereSearch = True Then
                        sSqlstr = sSqlstr & "       and   upper(B.ITC_DESC) like ?"
                        ocm.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
                    Else
                        sSqlstr = sSqlstr & "       and   upper(B.ITC_DESC) like ?"
                        ocm.Parameters.AddWithValue("?", sFilter.ToUpper & "%")
                    End If
                End If
                If GenericCode.Length > 0 Then
                    sSqlstr = sSqlstr & "       and   A.CM_CODE=?"
                    ocm.Parameters.AddWithValue("?", GenericCode)
                End If
                If MedcategoryCode.Length > 0 Then
                    sSqlstr = sSqlstr & "       and  B.MC_CODE=?"
                    ocm.Parameters.AddWithValue("?", MedcategoryCode)
                End If
                If AllergyItemDisplay = False Then
                    sSqlstr = sSqlstr & " AND A.CM_CODE not in (select nvl(cm_code,'N') from " & sClinicalUser & "patientallergies where pt_no=? "
                    ocm.Parameters.AddWithValue("?", If(pt_no, ""))
                    sSqlstr = sSqlstr & " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & sClinicalUser & "patientallergies where pt_no=?))"
                    ocm.Parameters.AddWithValue("?", If(pt_no, ""))
                End If
                If HideItem = True Then
                    sSqlstr = sSqlstr & " AND NVL(B.ITC_BLOCK,'N')='N' "
                End If

                sSqlstr = sSqlstr & "   AND B.MR_CODE=  C.MR_CODE(+) "
                sSqlstr = sSqlstr & "         AND B.UN_CODE_DOSAGE_DEFAULT=D.UN_CODE(+)  "
                sSqlstr = sSqlstr & "         AND B.ITC_Medicine= 'Y' "
                sSqlstr = sSqlstr & "          AND B.MC_CODE=E.MC_CODE(+)"
                sSqlstr = sSqlstr & "          order by B.ITC_DESC "
                ' Wrapping the ordered query makes ROWNUM keep the first N rows in ITC_DESC order.
                ' ROWNUM in the inner WHERE would count rows before the sort.
                If DispRowCount > 0 Then sSqlstr = "SELECT * FROM (" & sSqlstr & ") WHERE ROWNUM <= " & DispRowCount

            End If
            ocm.CommandText = sSqlstr
            ' DataTable.Load takes its columns from the reader, so the table's schema follows
            ' whichever select list was built.
            Using ocrData = ocm.ExecuteReader()
                dtData.Load(ocrData)
            End Using

            ocn.Close()

            Return dtData

        Catch Ex As Exception

            ' Any failure is logged with the method name, the message and the current request's
            ' raw URL, and Nothing is returned. Callers must check for Nothing before using the
            ' table.
            ClsAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing

        Finally
            ' Disposal runs on both the success and failure paths and releases the connection even
            ' when ExecuteReader throws.
            ocm.Dispose()
            ocn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the code and description of every rack whose RKC_STATUS is 'Y', sorted by
    ''' description. It returns Nothing after logging if the query fails.
    ''' </summary>
    Public Function GetRackList() As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dtData As New DataTable
        Dim sSqlstr As String = ""
        Try
            ocn.ConnectionString = ClsAppSettings.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSqlstr = "SELECT RK_CODE,RKC_DESC FROM PSRACKMAST WHERE RKC_STATUS='Y' order by RKC_DESC "
            ocm.CommandText = sSqlstr
            Using ocrData = ocm.ExecuteReader()
                dtData.Load(ocrData)
            End Using

            ocn.Close()

            Return dtData

        Catch Ex As Exception

            ClsAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing

        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a single row of four counts for one doctor: distinct favourite items overall,
    ''' outpatient medicine favourites, inpatient medicine favourites, and distinct medicine items
    ''' billed under the doctor that are not yet favourites.
    ''' </summary>
    Public Function GetBilleMedFavdList(ByVal Fr_Date As Date, ByVal To_Date As Date, Optional ByVal DoCode As String = "", Optional ByVal chkIncludeMed As Boolean = True, Optional ByVal HoCode As String = "") As DataTable
        Dim ClsAppSettings As New AppSettings
        Dim ClsDbFunctions As ClassDbFunctions
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dtData As New DataTable
        Dim sSqlstr As String = ""
        Dim str As String = ""
        ClsDbFunctions = New ClassDbFunctions
        Try
            ocn.ConnectionString = ClsAppSettings.GetConnectionString()
            ocn.Open()
            sClinicalUser = ClsAppSettings.GetClinicalUser()
            ocm.Connection = ocn
            ' Each union branch fills one column with its count and zeros in the other three.
            ' Summing over the union therefore yields one row holding all four counts. For
            ' example, branches returning 40, 25, 10 and 7 collapse to TotalCount 40, opCount 25,
            ' IpCount 10 and BilledCount 7.
            sSqlstr = "  select sum(Tot) TotalCount,sum(OP) opCount,sum(IP) IpCount,sum(BilledCount) BilledCount from ("
            sSqlstr = sSqlstr & "    select count(DISTINCT it_code) Tot ,0 OP,0 IP ,0 BilledCount from drmedicine  where do_code=? union all"
            ocm.Parameters.AddWithValue("?", If(DoCode, ""))
            sSqlstr = sSqlstr & "    select 0 Tot ,count(DISTINCT  drmedicine.it_code) OP, 0 IP,0 BilledCount from drmedicine,meddesc where drmedicine.it_code=meddesc.it_code and nvl(itc_medicine,'N')='Y' and Consult_type='O' and drmedicine.do_code=? union all "
            ocm.Parameters.AddWithValue("?", If(DoCode, ""))
            sSqlstr = sSqlstr & "    select 0 Tot,0 OP, count(DISTINCT  drmedicine.it_code) IP,0 BilledCount from drmedicine,meddesc where drmedicine.it_code=meddesc.it_code and nvl(itc_medicine,'N')='Y' and Consult_type='I'  and drmedicine.do_code=? union all "
            ocm.Parameters.AddWithValue("?", If(DoCode, ""))
            ' Counts distinct billed items linked to medicine masters for the doctor, excluding
            ' any item already in drmedicine for that doctor. Null item codes are filtered out of
            ' the NOT IN list so the exclusion still matches rows.
            sSqlstr = sSqlstr & "    Select  0 Tot,0 OP, 0 IP, count(distinct A.it_code)  BilledCount "
            sSqlstr = sSqlstr & "    from pbilldetl A ,pbillmast B,meddesc C where  B.BMC_SLNO=A.BMC_SLNO  and B.do_code =?"
            ocm.Parameters.AddWithValue("?", If(DoCode, ""))
            sSqlstr = sSqlstr & " AND  A.IT_CODE=c.IT_CODE AND C.ITC_Medicine='Y'"
            sSqlstr = sSqlstr & "   and A.it_code not in (select drmedicine.it_code FROM  drmedicine WHERE drmedicine.do_code =? and drmedicine.it_code is not null)"
            ocm.Parameters.AddWithValue("?", If(DoCode, ""))
            ' The optional clause repeats the drmedicine exclusion with a trimmed DoCode. Its
            ' marker comes after the earlier ones, so its parameter is added here.
            If chkIncludeMed = True Then
                sSqlstr = sSqlstr & "     and A.it_code not in(select it_code from drmedicine where do_code =? and it_code is not null)"
                ocm.Parameters.AddWithValue("?", DoCode.Trim)
            End If
            ' The date range and hospital filters are appended after the last union branch, so
            ' they restrict only BilledCount. The favourite counts are not date-limited. Dates are
            ' written as invariant dd/MM/yyyy literals spanning 00:00:00 of the first day to
            ' 23:59:59 of the last.
            sSqlstr = sSqlstr & "         AND B.BMD_DATE BETWEEN TO_DATE('" & Fr_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  AND TO_DATE('" & To_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            ' Only the literal "0" drops the hospital filter. Any other value, including the
            ' default empty string, adds the MH_CODE condition with that value.
            If HoCode <> "0" Then
                sSqlstr = sSqlstr & " AND B.MH_CODE = ?"
                ocm.Parameters.AddWithValue("?", If(HoCode, ""))
            End If
            sSqlstr = sSqlstr & " ) "
            ocm.CommandText = sSqlstr
            Using ocrData = ocm.ExecuteReader()
                dtData.Load(ocrData)
            End Using

            ocn.Close()

            Return dtData

        Catch Ex As Exception

            ClsAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing

        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Copies every medicine item billed under the doctor in the DTO's date range and hospital into
    ''' drmedicine as a pharmacy-billing favourite. Each item is written once for outpatient and
    ''' once for inpatient, skipping any item already stored for that consult type. Returns True
    ''' after commit, or False after rollback and logging.
    ''' </summary>
    Public Function SaveBillWiseMedFav(_MedicineDtoDto As MedicineDto) As Boolean
        Dim ClsAppSettings As New AppSettings
        Dim ClsDbFunctions As ClassDbFunctions
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dtData As New DataTable
        Dim reccount As Integer = 0
        Dim sSqlstr As String = ""
        Dim sdocode, sdpcode, sspcode As String
        sdocode = ""
        sdpcode = ""
        sspcode = ""
        Dim trans As OleDbTransaction = Nothing
        ClsDbFunctions = New ClassDbFunctions

        Try
            sClinicalUser = ClsAppSettings.GetClinicalUser()
            ocn.ConnectionString = ClsAppSettings.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            ' The lookup and the insert run in one transaction, so a failed insert leaves
            ' drmedicine unchanged.
            trans = ocn.BeginTransaction()
            ocm.Transaction = trans

            ' Resolves the doctor's department and speciality through DOCTOR to SPECIALITY to
            ' DEPARTMENT. These values are stamped on each inserted row.
            sSqlstr = "SELECT DOCTOR.DO_CODE,DEPARTMENT.DP_CODE,SPECIALITY.SP_CODE FROM DOCTOR,DEPARTMENT,SPECIALITY "
            sSqlstr = sSqlstr & " where DOCTOR.DO_CODE(+)=?"
            ocm.Parameters.AddWithValue("?", If(_MedicineDtoDto.DoctorCode, ""))
            sSqlstr = sSqlstr & " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
            sSqlstr = sSqlstr & " AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE"
            ocm.CommandText = sSqlstr
            Using ocrDBData = ocm.ExecuteReader()
                dtData.Load(ocrDBData)
            End Using
            ' If the doctor has no matching row, or a column is null, the code stays an empty
            ' string and is still written into the new rows.
            If dtData.Rows.Count > 0 Then
                If IsDBNull(dtData.Rows(0)("DO_CODE")) = False Then
                    sdocode = dtData.Rows(0)("DO_CODE")
                End If
                If IsDBNull(dtData.Rows(0)("DP_CODE")) = False Then
                    sdpcode = dtData.Rows(0)("DP_CODE")
                End If

                If IsDBNull(dtData.Rows(0)("SP_CODE")) = False Then
                    sspcode = dtData.Rows(0)("SP_CODE")
                End If
            End If

            ' Clears the lookup's parameter, because the insert's markers start again from the
            ' first position.
            ocm.Parameters.Clear()
            sSqlstr = " insert into drmedicine(IT_CODE, DO_CODE,DP_CODE,SP_CODE,PHARMACYBILLING,CONSULT_TYPE,DMC_MHCODE) "
            sSqlstr = sSqlstr & " select distinct A.it_code ,? docode, ? dpcode, ? Spcode,"
            ocm.Parameters.AddWithValue("?", sdocode)
            ocm.Parameters.AddWithValue("?", sdpcode)
            ocm.Parameters.AddWithValue("?", sspcode)
            ' Each select branch binds, in text order, doctor, department and speciality codes,
            ' the hospital code for the row, the doctor filter, the NOT IN doctor, and the MH_CODE
            ' filter. That makes seven parameters per branch.
            sSqlstr = sSqlstr & " 'Y' PHBILL,'O' ConsultType ,? HoCode from pbilldetl A ,pbillmast B,meddesc C where  B.BMC_SLNO=A.BMC_SLNO  and do_code =? and nvl(c.itc_medicine,'N')='Y'  "
            ocm.Parameters.AddWithValue("?", If(DirectCast(_MedicineDtoDto, DTO).MultiHospitalCode, ""))
            ocm.Parameters.AddWithValue("?", If(_MedicineDtoDto.DoctorCode, ""))
            sSqlstr = sSqlstr & " AND A.IT_CODE=C.IT_CODE"
            sSqlstr = sSqlstr & " and A.it_code not in(select it_code from drmedicine where do_code = ? and Consult_type= 'O' and drmedicine.it_code is not null ) "
            ocm.Parameters.AddWithValue("?", If(_MedicineDtoDto.DoctorCode, ""))
            sSqlstr = sSqlstr & " AND B.MH_CODE = ?"
            ocm.Parameters.AddWithValue("?", If(DirectCast(_MedicineDtoDto, DTO).MultiHospitalCode, ""))
            ' The billing date literal covers whole days from FromDate 00:00:00 to ToDate
            ' 23:59:59. It is formatted with the invariant culture so the dd/MM/yyyy mask in
            ' TO_DATE always matches.
            sSqlstr = sSqlstr & " AND B.BMD_DATE BETWEEN TO_DATE('" & _MedicineDtoDto.FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  AND TO_DATE('" & _MedicineDtoDto.ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            sSqlstr = sSqlstr & " union all"
            ' The inpatient branch repeats the outpatient one with 'I' and its own NOT IN check.
            ' UNION ALL keeps both rows, so one billed item can become two favourites.
            sSqlstr = sSqlstr & " select distinct A.it_code ,? docode, ? dpcode, ? Spcode,'Y' PHBILL,'I' ConsultType ,? HoCode from pbilldetl A ,pbillmast B,meddesc C "
            ocm.Parameters.AddWithValue("?", sdocode)
            ocm.Parameters.AddWithValue("?", sdpcode)
            ocm.Parameters.AddWithValue("?", sspcode)
            ocm.Parameters.AddWithValue("?", If(DirectCast(_MedicineDtoDto, DTO).MultiHospitalCode, ""))
            sSqlstr = sSqlstr & " where  B.BMC_SLNO=A.BMC_SLNO  and do_code = ? and nvl(c.itc_medicine,'N')='Y' "
            ocm.Parameters.AddWithValue("?", If(_MedicineDtoDto.DoctorCode, ""))
            sSqlstr = sSqlstr & " AND A.IT_CODE=C.IT_CODE"
            sSqlstr = sSqlstr & " AND A.it_code not in(select it_code from drmedicine where do_code = ? and Consult_type='I' and drmedicine.it_code is not null ) "
            ocm.Parameters.AddWithValue("?", If(_MedicineDtoDto.DoctorCode, ""))
            sSqlstr = sSqlstr & " AND B.MH_CODE = ?"
            ocm.Parameters.AddWithValue("?", If(DirectCast(_MedicineDtoDto, DTO).MultiHospitalCode, ""))
            sSqlstr = sSqlstr & " AND B.BMD_DATE BETWEEN TO_DATE('" & _MedicineDtoDto.FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  AND TO_DATE('" & _MedicineDtoDto.ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            ocm.CommandText = sSqlstr
            ocm.ExecuteNonQuery()
            ' Commit happens only after the single INSERT ... SELECT succeeds, so partial copies
            ' are never kept.
            trans.Commit()
            ocn.Close()

            Return True

        Catch Ex As Exception
            ' trans stays Nothing if opening the connection or starting the transaction failed, so
            ' the rollback is attempted only when a transaction exists.
            If trans IsNot Nothing Then trans.Rollback()
            ClsAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return False

        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists the items mapped to one item code in itemwiseprocsett, with the generic and item names
    ''' looked up for display. It returns Nothing after logging if the query fails.
    ''' </summary>
    Public Function GetMappedMedItems(ByVal medCode As String) As DataTable

        Dim ClsAppSettings As New AppSettings
        Dim ClsDbFunctions As ClassDbFunctions
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dtData As New DataTable
        Dim sSqlstr As String = ""
        Dim str As String = ""
        ClsDbFunctions = New ClassDbFunctions

        Try

            ocn.ConnectionString = ClsAppSettings.GetConnectionString()
            ocn.Open()
            sClinicalUser = ClsAppSettings.GetClinicalUser()
            ocm.Connection = ocn
            ' Slno and ItemSlno are the same row number, both ordered by generic description, so
            ' numbering follows the final ORDER BY.
            sSqlstr = "    select ROW_NUMBER () OVER (ORDER BY medgencomb.cmc_desc) Slno ,ROW_NUMBER () OVER (ORDER BY medgencomb.cmc_desc) ItemSlno, "
            sSqlstr = sSqlstr & " a.it_code,a.ipc_itcode ItemCode,a.cm_code GenericCode,meddesc.itc_desc MedicineName,medgencomb.cmc_desc genericname"
            sSqlstr = sSqlstr & " from itemwiseprocsett a,meddesc,medgencomb "
            sSqlstr = sSqlstr & " where a.it_code = ?"
            ocm.Parameters.AddWithValue("?", If(medCode, ""))
            ' Outer joins keep a mapping whose generic or item code has no master row. Such rows
            ' come back with a null name instead of being dropped.
            sSqlstr = sSqlstr & " and a.cm_code=medgencomb.cm_code(+) "
            sSqlstr = sSqlstr & " and a.ipc_itcode=meddesc.it_code(+)"
            ' Mappings with either code missing are excluded. Every returned row therefore carries
            ' both a GenericCode and an ItemCode.
            sSqlstr = sSqlstr & " and a.cm_code is not null and a.ipc_itcode is not null"
            sSqlstr = sSqlstr & " ORDER BY medgencomb.cmc_desc "

            ocm.CommandText = sSqlstr
            Using ocrDBData = ocm.ExecuteReader()
                dtData.Load(ocrDBData)
            End Using
            ocn.Close()
            Return dtData

        Catch Ex As Exception

            ClsAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing

        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try

    End Function

#End Region

End Class
