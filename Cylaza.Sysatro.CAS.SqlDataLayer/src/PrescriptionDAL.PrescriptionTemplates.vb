' Loads prescription templates and the medicine lines inside one template from an Oracle database
' through OleDb. Each function opens its own connection from the AppSettings connection string and
' builds its SQL by concatenation, doubling single quotes in every value it embeds. It reads the
' result into a DataTable, and on failure writes a log entry through SaveTextToFile and rethrows a
' wrapped exception. The Co_code column returned by LoadPrecTemplates is the kind of value
' LoadTemplateWisePrescriptions matches as TempCode against COMMONMEDICINEdetl.CO_CODE. The second
' function also reshapes each line into the wide row layout a prescription grid works with.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class PrescriptionDAL


    ''' <summary>
    ''' Purpose                 :   To Load the  Prescription Templates(Doctor/Departmental)..
    ''' Function Name           :    LoadPrecTemplates
    ''' Created Date            :   14 Jun 2013
    ''' </summary>
    ''' <param name="TempType">Holds the Template type.</param>
    ''' <param name="MHCode">Holds the MH Code.</param>
    ''' <param name="DoCode">Holds the Doctor Code.</param>
    ''' <returns>DataTable</returns>
    Public Function LoadPrecTemplates(ByVal TempType As String, ByVal MHCode As String, Optional ByVal DoCode As String = "", Optional ByVal Filter As String = "") As DataTable
        ' Returns one row per template with its description, code and a display user name, chosen
        ' by TempType, MHCode and DoCode and optionally narrowed by Filter; the whole query runs
        ' on one connection that is released in Finally.
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim _QueryBuilder As String = ""
        Dim _EM As String
        Try
            ' The connection is opened fresh on each call and never shared, so callers need not
            ' manage it.
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' TempType "C", "D" and "F" select different source tables. Any other value, including
            ' an empty string, falls to the Else branch, whose SQL matches the "C" branch apart
            ' from spacing.
            If TempType = "C" Then
                ' Oracle DECODE treats null as equal to null, so the username column is USC_NAME
                ' when USC_REALNAME is null and USC_REALNAME otherwise. The (+) outer join on
                ' users keeps templates that have no matching user, with a null username.
                _QueryBuilder = " SELECT Coc_desc, COMMONMEDICINEMAST.Co_code,decode(USC_REALNAME,null,USC_NAME,USC_REALNAME) username  FROM "
                _QueryBuilder += "commonmedicinemast_multi, COMMONMEDICINEMAST,users WHERE MH_STATUS = 'Y'"
                _QueryBuilder += "AND coc_status = 'Y'          AND "
                _QueryBuilder += "commonmedicinemast_multi.Co_code = COMMONMEDICINEMAST.Co_code and commonmedicinemast.us_code = users.us_code(+) "
                ' A template is shown when it has no private doctor code or its private code
                ' equals DoCode. Oracle treats '' as NULL, so with the default DoCode of "" only
                ' templates with no private doctor code pass.
                _QueryBuilder += "AND commonmedicinemast_multi.MH_CODE = '" & Replace(MHCode.ToString.Trim, "'", "''") & "' and (commonmedicinemast.COC_PRIVATEDOCODE is null or commonmedicinemast.COC_PRIVATEDOCODE='" & Replace(DoCode, "'", "''") & "')"
            ElseIf TempType = "D" Then         'for dept templates, checking is common templates or not
                ' Department templates are reached through the doctor: DOCTOR.DO_CODE gives
                ' SP_CODE, speciality maps that to DP_CODE, and commonmedicinemast_dept lists the
                ' templates for that DP_CODE within MHCode.
                _QueryBuilder = "SELECT Coc_desc, COMMONMEDICINEMAST.Co_code ,decode(USC_REALNAME,null,USC_NAME,USC_REALNAME) username        "
                _QueryBuilder += " FROM commonmedicinemast_dept, COMMONMEDICINEMAST,DOCTOR,speciality,users     WHERE  "
                _QueryBuilder += " DP_status = 'Y' AND coc_status = 'Y' AND commonmedicinemast_dept.DP_CODE=speciality.DP_CODE "
                _QueryBuilder += " AND commonmedicinemast_dept.Co_code = COMMONMEDICINEMAST.Co_code   and commonmedicinemast.us_code = users.us_code(+)  and (commonmedicinemast.COC_PRIVATEDOCODE is null or commonmedicinemast.COC_PRIVATEDOCODE='" & Replace(DoCode, "'", "''") & "')   "
                ' DoCode is required in practice for this branch: with the default "" the
                ' comparison is against NULL and no doctor row matches, so the result is empty.
                _QueryBuilder += " AND DOCTOR.DO_CODE='" & Replace(DoCode, "'", "''") & "'"
                _QueryBuilder += " AND speciality.SP_CODE=DOCTOR.SP_CODE"
                _QueryBuilder += " AND commonmedicinemast_dept.MH_CODE = '" & Replace(MHCode.ToString.Trim, "'", "''") & "'"
            ElseIf TempType = "F" Then         'for fav Templates, checking is common templates or not
                ' Favourite templates come from presctemplatedocwise rows for this doctor and
                ' MHCode with PDC_STATUS 'Y'. As in the department branch, an empty DoCode yields
                ' no rows.
                _QueryBuilder = "SELECT Coc_desc, COMMONMEDICINEMAST.Co_code ,decode(USC_REALNAME,null,USC_NAME,USC_REALNAME) username        "
                _QueryBuilder += " FROM presctemplatedocwise, COMMONMEDICINEMAST,users   WHERE  "
                _QueryBuilder += " coc_status = 'Y' and PDC_STATUS='Y' "
                _QueryBuilder += " AND presctemplatedocwise.Co_code = COMMONMEDICINEMAST.Co_code  and commonmedicinemast.us_code = users.us_code(+)     "
                _QueryBuilder += " AND presctemplatedocwise.DO_CODE='" & Replace(DoCode, "'", "''") & "'"
                _QueryBuilder += " AND presctemplatedocwise.MH_CODE = '" & Replace(MHCode.ToString.Trim, "'", "''") & "'  and (commonmedicinemast.COC_PRIVATEDOCODE is null or commonmedicinemast.COC_PRIVATEDOCODE='" & Replace(DoCode, "'", "''") & "')"
            Else
                _QueryBuilder = " SELECT Coc_desc, COMMONMEDICINEMAST.Co_code ,decode(USC_REALNAME,null,USC_NAME,USC_REALNAME) username FROM "
                _QueryBuilder += "commonmedicinemast_multi, COMMONMEDICINEMAST,users  WHERE MH_STATUS = 'Y'"
                _QueryBuilder += "AND coc_status = 'Y'          AND "
                _QueryBuilder += "commonmedicinemast_multi.Co_code = COMMONMEDICINEMAST.Co_code   and commonmedicinemast.us_code = users.us_code(+) "
                _QueryBuilder += "AND commonmedicinemast_multi.MH_CODE = '" & Replace(MHCode.ToString.Trim, "'", "''") & "'  and (commonmedicinemast.COC_PRIVATEDOCODE is null or commonmedicinemast.COC_PRIVATEDOCODE='" & Replace(DoCode, "'", "''") & "') "
            End If
            ' The filter is uppercased, wrapped in % wildcards and applied to coc_desc in every
            ' branch, so "para" becomes LIKE '%PARA%'.
            If Filter <> "" Then
                _QueryBuilder += " and coc_desc like '%" & Filter.Replace("'", "''").ToUpper & "%'"
            End If
            ' Rows are ordered by the template sort order first, then alphabetically by
            ' description within equal sort orders.
            _QueryBuilder += " order by COMMONMEDICINEMAST.CMN_SORTORDER,coc_desc"
            _OleDbCommand.CommandText = _QueryBuilder
            ' The Using block closes the reader before the table is returned; the loaded DataTable
            ' stays usable after the connection is disposed.
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            ' Building this message reads HttpContext.Current.Request, so it expects to run inside
            ' a web request.
            _EM = "Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
            _AppSettings.SaveTextToFile(_EM, ex, "", "")
            ' The original exception is kept as InnerException so the caller still sees the
            ' database error.
            Throw New Exception("Failed to LoadPrecTemplates", ex)
        Finally
            ' Runs after both the Return and the rethrow, so the command and connection are
            ' released on every path.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Purpose                : To load the templates.
    ''' Function Name          : LoadTemplateWisePrescriptions
    ''' </summary>
    ''' <returns>Datatable</returns>
    Public Function LoadTemplateWisePrescriptions(ByVal PatientNo As String, ByVal TempCode As String, Optional ByVal DoCode As String = "", _
                                                  Optional ByVal sFilter As String = "", Optional ByVal GenericCode As String = "", _
                                                  Optional ByVal PharmacyCode As String = "", Optional ByVal ConsulationType As String = "O", _
                                                  Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal ShowStorestock As Boolean = False, _
                                                  Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False) As DataTable
        ' Reads every medicine line of template TempCode with its item, unit, frequency, route,
        ' remark, generic, stock, favourite and scheme details. It then copies each line into a
        ' new table whose extra columns are pre-set for prescription entry. Optional arguments add
        ' or remove SQL fragments: stock subqueries, an allergy exclusion for PatientNo, a name
        ' filter, a generic filter and a scheme join.
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _TemplateDatatable As New DataTable
        Dim _ModifiedDataTable As New DataTable
        Dim _RowIndex As Integer = 0
        Dim _ClinicalUser As String = ""
        Dim _QueryBuilder As String = ""
        Dim _IPPrescriptionDAL As New IPPrescriptionDAL
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' This string is placed directly in front of the DOSAGEMAST, remarks and
            ' patientallergies table names with nothing between, so it must carry any separator it
            ' needs.
            _ClinicalUser = _AppSettings.GetClinicalUser
            _QueryBuilder = "SELECT A.CON_CMCODE GenericCode,"
            _QueryBuilder += "A.IT_CODE ItemCode,"
            _QueryBuilder += "  A.con_number Dosage,"
            _QueryBuilder += "  C.UNC_ALIAS UOM,"
            _QueryBuilder += "  D.ITC_DESC MedicineName,"
            _QueryBuilder += " A.CON_DAYS Period,"
            _QueryBuilder += " nvl(A.CON_PERIOD_TYPE,'D') PeriodType,"
            _QueryBuilder += " E.MR_DESC Route,"
            _QueryBuilder += "         D.ITC_STRENGTH Strength,"
            _QueryBuilder += "         B.FM_CODE FMCODE, "
            _QueryBuilder += " D.ITC_CAT_TYPE CATAGORY,"
            _QueryBuilder += "  A.CON_MRCODE RouteCode,"
            ' Maps the stored period code to a word, for example 'W' to 'Weeks' and 'T' to 'To be
            ' continued'. Null or any unlisted code gives 'Days', matching the nvl default of 'D'
            ' used for PeriodType.
            _QueryBuilder += " DECODE (A.CON_PERIOD_TYPE,'H', 'Hours','D', 'Days','W', 'Weeks','M', 'Months','Y', 'Years','T','To be continued','Days')"
            _QueryBuilder += " PeriodTypeDesc,"

            ' When the line's dosage master row has no alias, the line's INSULINDOSAGE value is
            ' shown as the frequency instead.
            _QueryBuilder += "  NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency,"
            _QueryBuilder += " nvl(A.con_qty,0) TotalQty,"
            _QueryBuilder += " A.CON_DSCODE FrequencyCode,"
            _QueryBuilder += " A.CON_UNCODE UOMCode,F.RM_CODE RemarkCode,F.RMC_DESC Remarks , "
            _QueryBuilder += " nvl(D.ITN_MRP,0) MRP,"
            _QueryBuilder += " G.CMC_DESC  GenericName,G.CM_CODE"

            ' Stock is the on-hand quantity in phameddetl for the organisation unit of the given
            ' pharmacy. Without a pharmacy code the column is '', which Oracle returns as NULL, so
            ' the stock column always exists.
            If PharmacyCode.Length > 0 Then
                _QueryBuilder += "  ,(SELECT itn_qoh FROM phameddetl WHERE ou_code  = (Select ou_code from pharmacy where ph_code='" & Replace(PharmacyCode, "'", "''") & "') AND it_code = D.it_code) stock  "
            Else
                _QueryBuilder += "   ,'' stock  "
            End If
            ' The Storestock column exists only when ShowStorestock is True, and the copy loop
            ' reads it under the same flag. The two checks must stay in step or the loop fails on
            ' a missing column.
            If ShowStorestock = True Then
                _QueryBuilder += "          ,(SELECT sum(itn_qoh) FROM pstmeddetl WHERE it_code = D.it_code) Storestock  "
            End If
            ' favourite is 'Y' when the outer join to drmedicine finds a row for this item,
            ' consultation type and doctor, and 'N' otherwise.
            _QueryBuilder += " ,decode(DR.do_code,null,'N','Y') favourite, "
            _QueryBuilder += " nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
            _QueryBuilder += "         nvl(B.QTY,0) changeqty,  "
            _QueryBuilder += "H.MCC_ALIAS CATGALIAS,"
            _QueryBuilder += "        DECODE(NVL(D.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
            _QueryBuilder += " D.ITC_CAT_TYPE CATEGORY ,"
            _QueryBuilder += " NVL (G.CMC_CONTROLLEDDRUG, 'N') AS ControlledDrug "
            _QueryBuilder += " ,nvl(ITC_Status,'N') ITC_Status "
            _QueryBuilder += " , NVL(D.itc_restrctdantibio,'N') ResctAntibioRemarks "
            _QueryBuilder += " , nvl(D.ITC_SEMICONTROLLED,'N') SemiControlledDrug,nvl(D.ITC_NARCOTIC,'N') NarcoticDrug "
            _QueryBuilder += "      ,   decode(B.DSC_ONETIMEONLY,'Y','True','False') OnceOnly "
            If SchemeCode.Length > 0 Then
                ' IIf is evaluated in VB while the SQL is built. An item found in the scheme gets
                ' 'I' when Insured is True and 'Y' when it is False, and an item not in the scheme
                ' gets 'N'. Without a scheme code every row gets 'N'.
                _QueryBuilder += "      ,decode(Schememedicine.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme"
            Else
                _QueryBuilder += "     ,'N' Scheme "
            End If
            ' Lines with no sort order or a sort order of 0 become 9999, so they sort after
            ' numbered lines. For example, sort orders 2, null and 1 come out in the order 1, 2,
            ' 9999.
            _QueryBuilder += ", NVL(A.Coc_PRESCTYPE,'IP-Pres') PrescType,DECODE(NVL (A.CON_SORTORDER, 0),0,9999,A.CON_SORTORDER) CON_SORTORDER "
            _QueryBuilder += " FROM COMMONMEDICINEdetl A,"
            _QueryBuilder += "   " & _ClinicalUser & "DOSAGEMAST B,"
            _QueryBuilder += "   UOM C,"
            _QueryBuilder += "  MEDDESC D,"
            _QueryBuilder += " MedRoute E,  " & _ClinicalUser & "remarks F,"
            _QueryBuilder += "  Medgencomb G,"
            _QueryBuilder += "MEDCATEGORY H"
            _QueryBuilder += "   ,drmedicine DR "
            If SchemeCode <> "" Then
                _QueryBuilder += ", Schememedicine "
            End If
            ' All joins from COMMONMEDICINEdetl are Oracle (+) outer joins, so a template line is
            ' kept even when its item, dosage, unit, route, remark or generic row is missing.
            ' Those columns are then null.
            _QueryBuilder += " WHERE     A.IT_CODE = D.IT_CODE(+)"
            _QueryBuilder += "   AND A.CON_DSCODE = B.DS_CODE(+)"
            _QueryBuilder += "   AND A.CON_UNCODE = C.UN_CODE(+)"

            _QueryBuilder += "   AND A.CO_CODE = '" & Replace(TempCode, "'", "''") & "'"
            _QueryBuilder += "    AND A.CON_CMCODE = D.CM_CODE(+)"
            _QueryBuilder += "   AND A.CON_MRCODE=E.MR_CODE(+)"
            _QueryBuilder += " AND A.CON_RMCODE=F.RM_CODE(+)"
            _QueryBuilder += "    AND D.CM_CODE=G.CM_CODE(+)"
            ' The filter tests D.ITC_DESC without (+), so when it is used, lines with no matching
            ' MEDDESC row are dropped along with non-matching names.
            If sFilter IsNot Nothing AndAlso sFilter.Length > 0 Then
                _QueryBuilder += "        AND D.ITC_DESC LIKE  '%" & Replace(sFilter.ToUpper, "'", "''") & "%'"
            End If
            If GenericCode <> "" Then
                _QueryBuilder += " and A.CON_CMCODE='" & Replace(GenericCode, "'", "''") & "'"
            End If
            If AllergyItemDisplay = False Then
                ' Removes lines whose generic code the patient is allergic to, either directly or
                ' through a combination listing an allergic ge_code. NVL keeps nulls out of the
                ' first list, since a null inside NOT IN makes the test match nothing. Lines whose
                ' own CON_CMCODE is null are also dropped here.
                _QueryBuilder += " AND A.CON_CMCODE not in (select nvl(cm_code,'N') from " & _ClinicalUser & "patientallergies where pt_no='" & Replace(PatientNo, "'", "''") & "' "
                _QueryBuilder += " union all select CM_CODE from medcombdetl where ge_code in (SELECT NVL(GE_code,'N')  FROM " & _ClinicalUser & "patientallergies where pt_no='" & Replace(PatientNo, "'", "''") & "'))"
            End If
            _QueryBuilder += "    AND A.IT_CODE=DR.IT_CODE(+)"
            ' The (+) on the constant comparisons keeps them part of the outer join to drmedicine
            ' rather than a filter, so lines with no favourite entry still appear.
            _QueryBuilder += "     AND DR.CONSULT_TYPE(+)='" & Replace(ConsulationType, "'", "''") & "'"
            _QueryBuilder += "    and DR.DO_CODE(+)='" & Replace(DoCode, "'", "''") & "'"
            ' Blocked items are excluded. NVL turns a missing MEDDESC match into 'N', so unmatched
            ' lines pass this test.
            _QueryBuilder += " AND NVL(D.ITC_BLOCK,'N')='N'"
            _QueryBuilder += " AND D.MC_CODE=H.MC_CODE(+)"
            If SchemeCode <> "" Then
                _QueryBuilder += " and d.it_code=Schememedicine.it_code(+)  AND Schememedicine.SC_STATUS(+)='Y' "
                _QueryBuilder += "      AND Schememedicine.sc_CODE(+)='" & Replace(SchemeCode, "'", "''") & "'"
                ' The scheme rows are further restricted by the session value HoCode, so this
                ' branch needs a web session holding that key.
                _QueryBuilder += "  AND Schememedicine.SCC_MHCODE(+) = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            End If
            _QueryBuilder += " order by   DECODE(NVL (A.CON_SORTORDER, 0),0,9999,A.CON_SORTORDER)"
            _OleDbCommand.CommandText = _QueryBuilder
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                ' Oracle returns unquoted aliases in upper case. The reads below still work
                ' because DataRow column lookup falls back to case-insensitive matching, so
                ' "GenericName" finds GENERICNAME.
                _TemplateDatatable.Load(_OleDbDataReader)
            End Using
            ' Columns added without a type are String, so numbers such as Slno or Billed are
            ' stored as text like "1" or "0". Only Total_Qty, MRP and TotalValue hold Double
            ' values.
            _ModifiedDataTable.Columns.Add("Slno")
            _ModifiedDataTable.Columns.Add("GenericName")
            _ModifiedDataTable.Columns.Add("GenericCode")
            _ModifiedDataTable.Columns.Add("MedicineName")
            _ModifiedDataTable.Columns.Add("ItemCode")
            _ModifiedDataTable.Columns.Add("Strength")
            _ModifiedDataTable.Columns.Add("Dosage")
            _ModifiedDataTable.Columns.Add("UOM")
            _ModifiedDataTable.Columns.Add("UOMCode")
            _ModifiedDataTable.Columns.Add("Frequency")
            _ModifiedDataTable.Columns.Add("FrequencyCode")
            _ModifiedDataTable.Columns.Add("Route")
            _ModifiedDataTable.Columns.Add("RouteCode")
            _ModifiedDataTable.Columns.Add("Remarks")
            _ModifiedDataTable.Columns.Add("Period")
            _ModifiedDataTable.Columns.Add("Total_Qty", System.Type.GetType("System.Double"))
            _ModifiedDataTable.Columns.Add("PeriodType")
            _ModifiedDataTable.Columns.Add("PeriodTypeDesc")
            _ModifiedDataTable.Columns.Add("Billed")
            _ModifiedDataTable.Columns.Add("Cancelled")
            _ModifiedDataTable.Columns.Add("VSC_SLNO")
            _ModifiedDataTable.Columns.Add("MedicineDrugCode")
            _ModifiedDataTable.Columns.Add("ROA_CODE")
            _ModifiedDataTable.Columns.Add("DosageQty")
            _ModifiedDataTable.Columns.Add("FullMedicineName")
            _ModifiedDataTable.Columns.Add("MRP", System.Type.GetType("System.Double"))
            _ModifiedDataTable.Columns.Add("TotalValue", System.Type.GetType("System.Double"))
            _ModifiedDataTable.Columns.Add("Saved")
            _ModifiedDataTable.Columns.Add("Removed")
            _ModifiedDataTable.Columns.Add("ItemSlno")
            _ModifiedDataTable.Columns.Add("PharmacyCode")
            _ModifiedDataTable.Columns.Add("RequestPriority")
            _ModifiedDataTable.Columns.Add("SendRequest")
            _ModifiedDataTable.Columns.Add("ErxrefNo")
            _ModifiedDataTable.Columns.Add("ExternalMedicine")
            _ModifiedDataTable.Columns.Add("ExternalMedicineCode")

            ' For loading from favorites
            _ModifiedDataTable.Columns.Add("multidosageqty")
            _ModifiedDataTable.Columns.Add("MultipleFreq")
            _ModifiedDataTable.Columns.Add("MultiDosage")
            _ModifiedDataTable.Columns.Add("Catagory")
            _ModifiedDataTable.Columns.Add("FMCode")
            _ModifiedDataTable.Columns.Add("stock")
            _ModifiedDataTable.Columns.Add("favourite")
            _ModifiedDataTable.Columns.Add("Time")
            _ModifiedDataTable.Columns.Add("AutoTimeChange")
            _ModifiedDataTable.Columns.Add("changeqty")
            _ModifiedDataTable.Columns.Add("IsConsumable")
            _ModifiedDataTable.Columns.Add("catgalias")
            _ModifiedDataTable.Columns.Add("OnceOnly")
            _ModifiedDataTable.Columns.Add("Mark")
            _ModifiedDataTable.Columns.Add("PrescDate")
            _ModifiedDataTable.Columns.Add("RMCode")
            _ModifiedDataTable.Columns.Add("storestock")
            _ModifiedDataTable.Columns.Add("Category")
            _ModifiedDataTable.Columns.Add("Scheme")
            _ModifiedDataTable.Columns.Add("ItemMapped")
            _ModifiedDataTable.Columns.Add("ControlledDrug")
            _ModifiedDataTable.Columns.Add("ITC_STATUS")
            _ModifiedDataTable.Columns.Add("SemiControlledDrug")                 '19082
            _ModifiedDataTable.Columns.Add("NarcoticDrug")                       '19082
            _ModifiedDataTable.Columns.Add("ResctAntibioRemarks")
            _ModifiedDataTable.Columns.Add("PrescType")
            _ModifiedDataTable.Columns.Add("CON_SORTORDER")
            ' Each query row produces one output row. Slno and ItemSlno number the rows 1, 2, 3 in
            ' query order, which is the sort order set in the SQL.
            For Each _DataRow As DataRow In _TemplateDatatable.Rows
                Dim _NewDataTable As DataRow = _ModifiedDataTable.NewRow
                _RowIndex += 1
                _NewDataTable("Slno") = _RowIndex
                _NewDataTable("GenericName") = _DataRow("GenericName")
                _NewDataTable("GenericCode") = _DataRow("GenericCode")
                _NewDataTable("MedicineName") = _DataRow("MedicineName")
                _NewDataTable("ItemCode") = _DataRow("ItemCode")
                ' A null dosage becomes "" so the later total check can skip it. Otherwise Val
                ' converts the value to a number, so 2.50 is stored as "2.5".
                If IsDBNull(_DataRow("Dosage")) Then
                    _NewDataTable("Dosage") = ""
                Else
                    _NewDataTable("Dosage") = Val(_DataRow("Dosage"))
                End If
                _NewDataTable("UOM") = _DataRow("UOM")
                _NewDataTable("UOMCode") = _DataRow("UOMCode")
                ' This lookup runs once for each line without a UOM code. When the "NO" unit
                ' exists, its code and the text "NO" replace the nulls; otherwise both stay null
                ' and the line's total becomes 0.
                If IsDBNull(_DataRow("UOMCode")) = True Then
                    Dim _Datatable As DataTable = _IPPrescriptionDAL.GetDefaultUOM("NO")
                    If _Datatable IsNot Nothing AndAlso _Datatable.Rows.Count > 0 Then
                        _NewDataTable("UOMCode") = _Datatable.Rows(0)("UN_CODE")
                        _NewDataTable("UOM") = "NO"
                    End If
                End If
                _NewDataTable("Frequency") = _DataRow("Frequency")
                _NewDataTable("FrequencyCode") = _DataRow("FrequencyCode")
                _NewDataTable("Route") = _DataRow("Route")
                _NewDataTable("RouteCode") = _DataRow("RouteCode")
                _NewDataTable("Remarks") = _DataRow("Remarks")
                _NewDataTable("Period") = _DataRow("Period")
                _NewDataTable("PeriodType") = _DataRow("PeriodType")
                _NewDataTable("PeriodTypeDesc") = _DataRow("PeriodTypeDesc")
                _NewDataTable("MRP") = _DataRow("MRP")
                _NewDataTable("ItemSlno") = _NewDataTable("Slno")
                ' Entry-state flags start at fixed values for a freshly loaded line. Columns such
                ' as VSC_SLNO, TotalValue, PharmacyCode and ErxrefNo are not set here and remain
                ' DBNull.
                _NewDataTable("ExternalMedicine") = "N"
                _NewDataTable("multidosageqty") = ""
                _NewDataTable("MultipleFreq") = "false"
                _NewDataTable("MultiDosage") = ""
                _NewDataTable("Catagory") = _DataRow("Catagory")
                _NewDataTable("Strength") = _DataRow("Strength")
                ' "FMCODE" reaches the FMCode column, and the reads of "catgalias", "Catagory" and
                ' "ITC_STATUS" reach their upper-case aliases, all through case-insensitive name
                ' lookup.
                _NewDataTable("FMCODE") = _DataRow("FMCODE")
                _NewDataTable("favourite") = _DataRow("favourite")
                _NewDataTable("Billed") = 0
                _NewDataTable("Cancelled") = 0
                _NewDataTable("Removed") = 0
                _NewDataTable("Saved") = 0
                _NewDataTable("stock") = _DataRow("stock")
                _NewDataTable("AutoTimeChange") = _DataRow("AutoTimeChange")
                _NewDataTable("changeqty") = _DataRow("changeqty")
                ' Frequency can only be null here when both DSC_ALIAS and INSULINDOSAGE were null;
                ' the empty string keeps string handling downstream simple.
                If IsDBNull(_NewDataTable("Frequency")) Then
                    _NewDataTable("Frequency") = ""
                End If
                ' Both stamps use the invariant culture so the day/month order and the AM/PM text
                ' do not depend on the server's culture. Only PrescDate includes seconds.
                _NewDataTable("Time") = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                _NewDataTable("IsConsumable") = _DataRow("IsConsumable")
                _NewDataTable("catgalias") = _DataRow("catgalias")
                _NewDataTable("OnceOnly") = _DataRow("OnceOnly")
                _NewDataTable("Mark") = "False"
                _NewDataTable("PrescDate") = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                _NewDataTable("RMCode") = _DataRow("RemarkCode")
                ' GetTotalMedCount is called only when frequency code, a non-empty dosage, UOM
                ' code, period, period type, item code and generic code are all present. For
                ' example, a line with no frequency code gets Total_Qty 0. The VB And operators
                ' evaluate every test, but none of them can throw on these values.
                If Not IsDBNull(_NewDataTable("FrequencyCode")) And Not IsDBNull(_NewDataTable("Dosage")) AndAlso _NewDataTable("Dosage") <> "" And Not IsDBNull(_NewDataTable("UOMCode")) And Not IsDBNull(_NewDataTable("Period")) And Not IsDBNull(_NewDataTable("PeriodType")) And Not IsDBNull(_NewDataTable("ItemCode")) And Not IsDBNull(_NewDataTable("GenericCode")) Then
                    Dim TotalMedicineQty As Double = GetTotalMedCount(_NewDataTable("FrequencyCode"), _NewDataTable("Dosage"), _NewDataTable("UOMCode"), _NewDataTable("Period"), _NewDataTable("PeriodType"), _NewDataTable("ItemCode"), _NewDataTable("GenericCode"))
                    _NewDataTable("Total_Qty") = TotalMedicineQty
                Else
                    _NewDataTable("Total_Qty") = 0
                End If

                ' When store stock was not requested, 0 is stored instead of reading the absent
                ' Storestock column.
                If ShowStorestock = True Then
                    _NewDataTable("storestock") = _DataRow("Storestock")
                Else
                    _NewDataTable("storestock") = 0
                End If
                _NewDataTable("Category") = _DataRow("Category")
                _NewDataTable("Scheme") = _DataRow("Scheme")
                _NewDataTable("ItemMapped") = "N"
                _NewDataTable("ControlledDrug") = _DataRow("ControlledDrug")
                _NewDataTable("ITC_STATUS") = _DataRow("ITC_STATUS")
                _NewDataTable("SemiControlledDrug") = _DataRow("SemiControlledDrug")               '19082
                _NewDataTable("NarcoticDrug") = _DataRow("NarcoticDrug")
                _NewDataTable("ResctAntibioRemarks") = _DataRow("ResctAntibioRemarks")
                _NewDataTable("PrescType") = _DataRow("PrescType")
                _NewDataTable("CON_SORTORDER") = _DataRow("CON_SORTORDER")
                _ModifiedDataTable.Rows.Add(_NewDataTable)
            Next
            Return _ModifiedDataTable
        Catch ex As Exception
            ' Only the message text is logged here, with no exception object, before the wrapped
            ' exception is thrown to the caller.
            _AppSettings.SaveTextToFile("Failed  Load TemplatePrescriptions Templates : " & ex.Message, Nothing, "", "")
            Throw New Exception("Failed to LoadTemplateWisePrescriptions", ex)
        Finally
            ' Runs on every path, including after the Return, so the connection is not left open.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

End Class
