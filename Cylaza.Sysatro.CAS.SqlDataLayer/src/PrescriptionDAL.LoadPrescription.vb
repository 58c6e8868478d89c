' Loads the medicine lines stored under one OpnKey and reshapes them into a DataTable with a fixed
' set of columns. LoadPrescription builds one Oracle-dialect query, optionally unioned with lines
' from the approval table, and runs it through OleDb or, for regional-language text, through an
' OracleConnection. It then copies each row into the output table, running two per-row OleDb
' lookups for billing state and doctor favourites. BindText registers the scheme filter values on
' whichever command will run the query, and IsInsured picks the letter written into the Scheme
' column.
Imports System.Data.SqlClient
Imports System.Exception
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Data.OracleClient

Partial Public Class PrescriptionDAL
    ''' <summary>
    ''' Returns one output row per stored medicine line, ordered by VSN_ORDER. _RegionalLang "Y"
    ''' switches both the connection used for the main query and the text columns. A non-empty
    ''' SchemeCode adds a Scheme flag column. Approval "Y" adds lines from opmedicine_Approval. Any
    ''' failure is logged and rethrown wrapped, so callers never get a partial table.
    ''' </summary>
    Public Function LoadPrescription(OpnKey As Int64, Optional ByVal _RegionalLang As String = "N", Optional ByVal SchemeCode As String = "", Optional ByVal Insured As String = "", Optional ByVal Approval As String = "") As DataTable
        Dim AppSettingDAL As AppSettings = New AppSettings
        Dim myConndb As New OleDbConnection
        Dim myCommanddb As New OleDbCommand
        Dim myConnfunc As New OracleConnection
        Dim myCommandfunc As New OracleCommand
        Dim MyDT As New DataTable
        Dim MyDT1 As New DataTable
        Dim Slno As Integer = 0
        Try
            ' The OleDb connection is opened in every case, because the per-row lookups in the
            ' loop always run on myCommanddb, even when the main query goes through Oracle.
            myConndb.ConnectionString = AppSettingDAL.GetConnectionString
            myConndb.Open()
            myCommanddb.Connection = myConndb
            ' The Oracle connection is opened only for regional-language output. Otherwise
            ' myConnfunc stays unopened, but it is still disposed in Finally.
            If _RegionalLang = "Y" Then
                myConnfunc.ConnectionString = AppSettingDAL.GetConnectionStringForFunc
                myConnfunc.Open()
                myCommandfunc.Connection = myConnfunc
            End If
            ' sClinicalUser is concatenated directly in front of the opmedicinepresc, DosageMast
            ' and REMARKS table names. The other tables are referenced without it.
            sClinicalUser = AppSettingDAL.GetClinicalUser
            Dim sSQL As String = ""

            ' A.VSN_ORDER is selected twice: once as Slno, and again under its own name near the
            ' end so the closing ORDER BY VSN_ORDER can name it across both halves of the union.
            sSQL = "   SELECT A.VSN_ORDER Slno,A.DO_CODE, "
            sSQL += "         A.VSC_MEDICINE GenericName, "
            sSQL += "         A.CM_CODE GenericCode, "
            sSQL += "         A.BRAND_NAME MedicineName, "
            sSQL += "         A.IT_CODE ItemCode, "
            sSQL += "         A.VSC_STRENGTH Strength, "
            sSQL += "         A.VSN_QTY Dosage, "
            sSQL += "         A.OMN_MULTIDOSQTY multidosageqty, "
            ' Returns the strings 'true' or 'false', not a boolean. A null mark counts as 'N' and
            ' gives 'false'.
            sSQL += "         decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            sSQL += "         A.OMC_MULTIDOSAGE MultiDosage, "
            sSQL += "         C.UNC_ALIAS UOM, "
            sSQL += "         C.UN_CODE UOMCode, "
            ' Frequency and Remarks prefer the regional-language text and fall back to the base
            ' value when that text is null. In the non-regional branch, Frequency still falls back
            ' to INSULINDOSAGE when the dosage alias is null.
            If _RegionalLang = "Y" Then
                sSQL += "         NVL (B.DSC_DOSAGEREGLANG, A.INSULINDOSAGE) Frequency, "
                sSQL += "         NVL(REMARKS.RMC_REMARKREGLANG, A.REMARKS) Remarks, "
            Else
                sSQL += "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
                sSQL += "         A.REMARKS Remarks, "
            End If
            sSQL += "         A.DS_CODE FrequencyCode, "
            sSQL += "         D.MR_DESC Route, "
            sSQL += "         A.mr_code RouteCode, "
            sSQL += "         A.VSN_DAYS Period, "
            sSQL += "         A.VSN_NUMBER Total_Qty, "
            ' A null PERIOD_TYPE yields 'D' here and 'Days' from the DECODE default below, so the
            ' code and description stay consistent. An unrecognised code such as 'X' keeps 'X' as
            ' PeriodType but is described as 'Days'.
            sSQL += "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
            sSQL += "         DECODE (A.PERIOD_TYPE, "
            sSQL += "                 'H', 'Hours', "
            sSQL += "                 'D', 'Days', "
            sSQL += "                 'W', 'Weeks', "
            sSQL += "                 'M', 'Months', "
            sSQL += "                 'Y', 'Years', "
            sSQL += "                 'T', 'To be continued', "
            sSQL += "                 'Days') "
            sSQL += "            PeriodTypeDesc, "
            sSQL += "         0 Billed, "
            sSQL += "         A.VSC_SLNO, "
            ' External medicines, those with EMN_CODE set, take their drug code from EXTMEDICINE.
            ' Internal ones take it from meddesc.
            sSQL += "         decode(A.EMN_CODE,null,E.ITC_DRGCODE,F.EMC_DRG_CODE) MedicineDrugCode, "
            sSQL += "         D.ROA_CODE ROA_CODE, "
            sSQL += "         B.QTY DosageQty, A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName, nvl(A.ITN_MRP,0) MRP,"
            sSQL += "         A.PH_CODE, P.PHC_NAME, nvl(A.ONLINEYESNO,'N') SendRequest, A.ERXREFNO,decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
            sSQL += "           NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,DOCTOR.DOC_NAME,nvl(salutation.sac_alias,'Dr.') as DocSalutAlias,A.RM_CODE RemarkCode, "
            ' Approval becomes 0 when the stored flag is null or 'N', and 1 for any other value.
            sSQL += "         E.ITC_CAT_TYPE CATAGORY, NVL(A.OMC_DISCMEDICINE,'N') DISCMEDICINE,DECODE(NVL(A.APPROVAL,'N'),'N',0,1) Approval,A.VSN_ORDER,A.EP_CODE EP_CODE,nvl(A.OMC_DRAFT,'N') OMC_DRAFT  "
            ' The Scheme column and the Schememedicine join below are both gated on a non-empty
            ' SchemeCode, so they appear or disappear together. With no scheme, every row gets
            ' 'N'. Otherwise a row gets 'N' when no active scheme entry matched, or 'I'/'Y'
            ' depending on IsInsured(Insured).
            If SchemeCode.Length > 0 Then
                sSQL += "      ,decode(Schememedicine.sc_CODE,null,'N'," & IIf(IsInsured(Insured), "'I'", "'Y'") & ") Scheme "
            Else
                sSQL += "     ,'N' Scheme "
            End If
            sSQL += "    FROM " & sClinicalUser & "opmedicinepresc A, "
            sSQL += "         " & sClinicalUser & "DosageMast B, "
            sSQL += "         " & sClinicalUser & "REMARKS, "
            sSQL += "         uom C, "
            sSQL += "         MedRoute D, "
            sSQL += "         meddesc E, "
            sSQL += "         EXTMEDICINE F,PHARMACY P,USERS,DOCTOR,salutation "
            If SchemeCode <> "" Then
                sSQL += ", Schememedicine "
            End If
            sSQL += "   WHERE     A.opn_key =  " & OpnKey
            ' Every lookup table is joined with Oracle's (+) outer-join marker, so a medicine line
            ' is still returned when its unit, route, dosage, doctor, pharmacy or other lookup row
            ' is missing. The looked-up columns are then null.
            sSQL += "         AND A.CM_CODE = E.CM_CODE(+) "
            sSQL += "         AND A.IT_CODE= E.IT_CODE(+) "
            sSQL += "         AND A.DS_CODE = B.DS_CODE(+) "
            sSQL += "         AND A.UN_CODE = C.UN_CODE(+) "
            sSQL += "         AND A.MR_CODE = D.MR_CODE(+) "
            sSQL += "         AND A.EMN_CODE = F.EMN_CODE(+) "
            sSQL += "         AND A.US_CODE=USERS.US_CODE(+)"
            sSQL += "         AND A.DO_CODE=DOCTOR.DO_CODE(+)  "
            sSQL += "         AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)  "
            sSQL += "         AND A.RM_CODE=REMARKS.RM_CODE(+)  "
            sSQL += "         AND A.PH_CODE=P.PH_CODE(+)    "
            ' The scheme status, code and HoCode conditions also carry (+), so they narrow which
            ' scheme row matches instead of dropping medicine lines that have no matching scheme
            ' entry.
            If SchemeCode <> "" Then
                sSQL += " and E.it_code=Schememedicine.it_code(+)  AND Schememedicine.SC_STATUS(+)='Y' "
                ' BindText both adds the parameter to the command that will run the query and
                ' returns its placeholder. For OleDb the "?" markers are positional, so these
                ' calls must happen in the same order as the placeholders appear in the SQL text.
                ' The HoCode value is read from the current web session.
                sSQL += "      AND Schememedicine.sc_CODE(+)=" & BindText(_RegionalLang = "Y", myCommandfunc, myCommanddb, "pSchemeCode1", SchemeCode)
                sSQL += "  AND Schememedicine.SCC_MHCODE(+) = " & BindText(_RegionalLang = "Y", myCommandfunc, myCommanddb, "pHoCode1", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))) & " "
            End If
            ' With Approval "Y", only unapproved lines come from opmedicinepresc, and all lines
            ' stored under the same OpnKey in opmedicine_Approval are appended. The second SELECT
            ' must keep the same column count and order as the first for UNION ALL to work.
            If Approval = "Y" Then
                sSQL += "         AND nvl(A.APPROVAL,'N')='N'"
                sSQL += " Union all "
                sSQL += "  SELECT A.VSN_ORDER Slno,A.DO_CODE, "
                sSQL += "         A.VSC_MEDICINE GenericName, "
                sSQL += "         A.CM_CODE GenericCode, "
                sSQL += "         A.BRAND_NAME MedicineName, "
                sSQL += "         A.IT_CODE ItemCode, "
                sSQL += "         A.VSC_STRENGTH Strength, "
                sSQL += "         A.VSN_QTY Dosage, "
                sSQL += "         A.OMN_MULTIDOSQTY multidosageqty, "
                sSQL += "         decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
                sSQL += "         A.OMC_MULTIDOSAGE MultiDosage, "
                sSQL += "         C.UNC_ALIAS UOM, "
                sSQL += "         C.UN_CODE UOMCode, "
                If _RegionalLang = "Y" Then
                    sSQL += "         NVL (B.DSC_DOSAGEREGLANG, A.INSULINDOSAGE) Frequency, "
                    sSQL += "         NVL(REMARKS.RMC_REMARKREGLANG, A.REMARKS) Remarks, "
                Else
                    sSQL += "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
                    sSQL += "         A.REMARKS Remarks, "
                End If
                sSQL += "         A.DS_CODE FrequencyCode, "
                sSQL += "         D.MR_DESC Route, "
                sSQL += "         A.mr_code RouteCode, "
                sSQL += "         A.VSN_DAYS Period, "
                sSQL += "         A.VSN_NUMBER Total_Qty, "
                sSQL += "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
                sSQL += "         DECODE (A.PERIOD_TYPE, "
                sSQL += "                 'H', 'Hours', "
                sSQL += "                 'D', 'Days', "
                sSQL += "                 'W', 'Weeks', "
                sSQL += "                 'M', 'Months', "
                sSQL += "                 'Y', 'Years', "
                sSQL += "                 'T', 'To be continued', "
                sSQL += "                 'Days') "
                sSQL += "            PeriodTypeDesc, "
                sSQL += "         0 Billed, "
                sSQL += "         A.VSC_SLNO, "
                sSQL += "         decode(A.EMN_CODE,null,E.ITC_DRGCODE,F.EMC_DRG_CODE) MedicineDrugCode, "
                sSQL += "         D.ROA_CODE ROA_CODE, "
                ' Lines from the approval table carry no price, so MRP is 0, and their TotalValue
                ' later works out to 0.
                sSQL += "         B.QTY DosageQty, A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName, 0 MRP,"
                ' ERXREFNO is an empty literal here rather than a column, so every approval-table
                ' line has no e-prescription reference.
                sSQL += "         A.PH_CODE, P.PHC_NAME, nvl(A.ONLINEYESNO,'N') SendRequest, '' ERXREFNO,decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
                sSQL += "           NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,DOCTOR.DOC_NAME,nvl(salutation.sac_alias,'Dr.') as DocSalutAlias,A.RM_CODE RemarkCode, "
                ' Approval-table lines are fixed as not discontinued, approved (1), with no
                ' EP_CODE and not draft.
                sSQL += "         E.ITC_CAT_TYPE CATAGORY, 'N' DISCMEDICINE,1 Approval,A.VSN_ORDER,'' EP_CODE,'N' OMC_DRAFT  "
                If SchemeCode.Length > 0 Then
                    sSQL += "      ,decode(Schememedicine.sc_CODE,null,'N'," & IIf(IsInsured(Insured), "'I'", "'Y'") & ") Scheme "
                Else
                    sSQL += "     ,'N' Scheme "
                End If
                sSQL += "    FROM " & sClinicalUser & "opmedicine_Approval A, "
                sSQL += "         " & sClinicalUser & "DosageMast B, "
                sSQL += "         " & sClinicalUser & "REMARKS, "
                sSQL += "         uom C, "
                sSQL += "         MedRoute D, "
                sSQL += "         meddesc E, "
                sSQL += "         EXTMEDICINE F,PHARMACY P,USERS,DOCTOR,salutation "
                If SchemeCode <> "" Then
                    sSQL += ", Schememedicine "
                End If
                sSQL += "   WHERE     A.opn_key =  " & OpnKey
                sSQL += "         AND A.CM_CODE = E.CM_CODE(+) "
                sSQL += "         AND A.IT_CODE= E.IT_CODE(+) "
                sSQL += "         AND A.DS_CODE = B.DS_CODE(+) "
                sSQL += "         AND A.UN_CODE = C.UN_CODE(+) "
                sSQL += "         AND A.MR_CODE = D.MR_CODE(+) "
                sSQL += "         AND A.EMN_CODE = F.EMN_CODE(+) "
                sSQL += "         AND A.US_CODE=USERS.US_CODE(+)"
                sSQL += "         AND A.DO_CODE=DOCTOR.DO_CODE(+)  "
                sSQL += "         AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)  "
                sSQL += "         AND A.RM_CODE=REMARKS.RM_CODE(+)  "
                sSQL += "         AND A.PH_CODE=P.PH_CODE(+)    "
                If SchemeCode <> "" Then
                    sSQL += " and E.it_code=Schememedicine.it_code(+)  AND Schememedicine.SC_STATUS(+)='Y' "
                    ' These parameters use new names (…2) so that, on the Oracle path, each
                    ' placeholder in the second SELECT has its own parameter next to the …1 pair.
                    ' On OleDb they are simply the third and fourth positional values.
                    sSQL += "      AND Schememedicine.sc_CODE(+)=" & BindText(_RegionalLang = "Y", myCommandfunc, myCommanddb, "pSchemeCode2", SchemeCode)
                    sSQL += "  AND Schememedicine.SCC_MHCODE(+) = " & BindText(_RegionalLang = "Y", myCommandfunc, myCommanddb, "pHoCode2", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode"))) & " "
                End If
            End If
            ' Applies to the whole statement, so rows from both halves of the union are merged
            ' into a single VSN_ORDER sequence.
            sSQL += "ORDER BY VSN_ORDER "
            ' The query runs on the command that received the BindText parameters. Choosing the
            ' other command here would leave the scheme placeholders unbound.
            If _RegionalLang = "Y" Then
                myCommandfunc.CommandText = sSQL
                Using drFunc As OracleDataReader = myCommandfunc.ExecuteReader
                    MyDT.Load(drFunc)
                End Using
                ' Only the Oracle connection is closed here. The OleDb connection stays open for
                ' the per-row lookups below.
                myConnfunc.Close()
            Else
                myCommanddb.CommandText = sSQL
                Using dr As OleDbDataReader = myCommanddb.ExecuteReader
                    MyDT.Load(dr)
                End Using
            End If

            ' Columns are untyped (string) except Total_Qty, MRP and TotalValue, which are Double
            ' so the multiplication below stores a number. Billed, Cancelled, RequestPriority,
            ' Saved, Removed, Favourite and ItemMapped are filled by this method, not copied from
            ' the query.
            MyDT1.Columns.Add("Slno")
            MyDT1.Columns.Add("GenericName")
            MyDT1.Columns.Add("GenericCode")
            MyDT1.Columns.Add("MedicineName")
            MyDT1.Columns.Add("ItemCode")
            MyDT1.Columns.Add("Strength")
            MyDT1.Columns.Add("Dosage")
            MyDT1.Columns.Add("UOM")
            MyDT1.Columns.Add("UOMCode")
            MyDT1.Columns.Add("Frequency")
            MyDT1.Columns.Add("FrequencyCode")
            MyDT1.Columns.Add("Route")
            MyDT1.Columns.Add("RouteCode")
            MyDT1.Columns.Add("Remarks")
            MyDT1.Columns.Add("RemarkCode")
            MyDT1.Columns.Add("Period")
            MyDT1.Columns.Add("Total_Qty", Type.GetType("System.Double"))
            MyDT1.Columns.Add("PeriodType")
            MyDT1.Columns.Add("PeriodTypeDesc")
            MyDT1.Columns.Add("Billed")
            MyDT1.Columns.Add("Cancelled")
            MyDT1.Columns.Add("VSC_SLNO")
            MyDT1.Columns.Add("MedicineDrugCode")
            MyDT1.Columns.Add("ROA_CODE")
            MyDT1.Columns.Add("DosageQty")
            MyDT1.Columns.Add("FullMedicineName")
            MyDT1.Columns.Add("MRP", Type.GetType("System.Double"))
            MyDT1.Columns.Add("TotalValue", Type.GetType("System.Double"))
            MyDT1.Columns.Add("Saved")
            MyDT1.Columns.Add("Removed")
            MyDT1.Columns.Add("ItemSlno")
            MyDT1.Columns.Add("PharmacyCode")
            MyDT1.Columns.Add("PharmacyName")
            MyDT1.Columns.Add("RequestPriority")
            MyDT1.Columns.Add("SendRequest")
            MyDT1.Columns.Add("ErxrefNo")
            MyDT1.Columns.Add("ExternalMedicine")
            MyDT1.Columns.Add("ExternalMedicineCode")
            MyDT1.Columns.Add("multidosageqty")
            MyDT1.Columns.Add("MultipleFreq")
            MyDT1.Columns.Add("MultiDosage")
            MyDT1.Columns.Add("Favourite")
            MyDT1.Columns.Add("DOCNAME")
            MyDT1.Columns.Add("DocSalutAlias")
            MyDT1.Columns.Add("USERNAME")
            MyDT1.Columns.Add("Category")
            MyDT1.Columns.Add("DISCMEDICINE")
            MyDT1.Columns.Add("Scheme")
            MyDT1.Columns.Add("ItemMapped")
            MyDT1.Columns.Add("Approval")
            MyDT1.Columns.Add("EP_CODE")
            MyDT1.Columns.Add("OMC_DRAFT")
            ' Each query row becomes one output row. Slno is renumbered from 1, while ItemSlno
            ' keeps the stored VSN_ORDER. For stored orders 3, 5 and 9, Slno becomes 1, 2, 3 and
            ' ItemSlno 3, 5, 9.
            For Each dsrow As DataRow In MyDT.Rows
                Dim dsnewrow As DataRow
                Dim iFavCount As Integer
                dsnewrow = MyDT1.NewRow
                Slno = Slno + 1
                dsnewrow("Slno") = Slno
                dsnewrow("GenericName") = dsrow("GenericName")
                dsnewrow("GenericCode") = dsrow("GenericCode")
                dsnewrow("MedicineName") = dsrow("MedicineName")
                dsnewrow("ItemCode") = dsrow("ItemCode")
                dsnewrow("Strength") = dsrow("Strength")
                ' A null dosage becomes an empty string. Otherwise Val reads the leading number,
                ' so "2.5" becomes 2.5.
                If IsDBNull(dsrow("Dosage")) = True Then
                    dsnewrow("Dosage") = ""
                Else
                    dsnewrow("Dosage") = Val(dsrow("Dosage"))
                End If
                dsnewrow("UOM") = dsrow("UOM")
                dsnewrow("UOMCode") = dsrow("UOMCode")
                dsnewrow("Frequency") = dsrow("Frequency")
                dsnewrow("FrequencyCode") = dsrow("FrequencyCode")
                dsnewrow("Route") = dsrow("Route")
                dsnewrow("RouteCode") = dsrow("RouteCode")
                dsnewrow("Remarks") = dsrow("Remarks")
                dsnewrow("RemarkCode") = dsrow("RemarkCode")
                dsnewrow("Period") = dsrow("Period")
                dsnewrow("Total_Qty") = dsrow("Total_Qty")
                dsnewrow("PeriodType") = dsrow("PeriodType")
                dsnewrow("PeriodTypeDesc") = dsrow("PeriodTypeDesc")
                dsnewrow("VSC_SLNO") = dsrow("VSC_SLNO")
                dsnewrow("MedicineDrugCode") = dsrow("MedicineDrugCode")
                dsnewrow("ROA_CODE") = dsrow("ROA_CODE")
                dsnewrow("DosageQty") = dsrow("DosageQty")
                dsnewrow("FullMedicineName") = dsrow("FullMedicineName")
                dsnewrow("MRP") = dsrow("MRP")
                dsnewrow("ItemSlno") = dsrow("Slno")
                dsnewrow("PharmacyCode") = dsrow("PH_CODE")
                dsnewrow("PharmacyName") = dsrow("PHC_NAME")
                dsnewrow("SendRequest") = dsrow("SendRequest")
                dsnewrow("ErxrefNo") = dsrow("ErxrefNo")
                dsnewrow("ExternalMedicine") = dsrow("ExternalMedicine")
                dsnewrow("ExternalMedicineCode") = dsrow("ExternalMedicineCode")
                ' Line value is price times total quantity. For example, MRP 12.5 with Total_Qty 4
                ' gives 50.
                dsnewrow("TotalValue") = (dsrow("MRP") * dsrow("Total_Qty"))
                dsnewrow("multidosageqty") = dsrow("multidosageqty")
                dsnewrow("MultipleFreq") = dsrow("MultipleFreq")
                dsnewrow("MultiDosage") = dsrow("MultiDosage")
                dsnewrow("Approval") = dsrow("Approval")
                dsnewrow("EP_CODE") = dsrow("EP_CODE")
                dsnewrow("OMC_DRAFT") = dsrow("OMC_DRAFT")
                ' When both the dosage alias and INSULINDOSAGE (or the regional text) were null,
                ' the multi-dosage text is shown as the frequency.
                If IsDBNull(dsnewrow("Frequency")) Then
                    dsnewrow("Frequency") = dsrow("MultiDosage")
                End If
                dsnewrow("Category") = dsrow("Catagory")
                ' Looks up the drug request line for this medicine by VSC_SLNO and by DRN_ORDER,
                ' which is matched against the stored VSN_ORDER (query column Slno), limited to
                ' module 'PO'.
                sSQL = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                sSQL &= " where A.DR_SLNO=B.DR_SLNO and A.VSC_SLNO =? and B.DRN_ORDER=?  AND A.DRC_MODULE='PO'"
                myCommanddb.CommandText = sSQL
                ' Clearing is required before each lookup, because the command may still hold the
                ' positional scheme parameters from the main query or the values from the previous
                ' row's lookup.
                myCommanddb.Parameters.Clear()
                myCommanddb.Parameters.AddWithValue("?", Convert.ToString(dsrow("VSC_SLNO")))
                myCommanddb.Parameters.AddWithValue("?", dsrow("Slno"))
                Using dr As OleDbDataReader = myCommanddb.ExecuteReader
                    ' Only the first matching request row is read. Billed is 1 when its sale
                    ' quantity is above 0, and Cancelled is 1 when its cancel quantity is above 0.
                    ' Both quantities default to 0 when null.
                    If dr.HasRows Then
                        dr.Read()
                        If dr.GetValue(1) > 0 Then
                            dsnewrow("Billed") = 1
                        Else
                            dsnewrow("Billed") = 0
                        End If
                        If dr.GetValue(2) > 0 Then
                            dsnewrow("Cancelled") = 1
                        Else
                            dsnewrow("Cancelled") = 0
                        End If
                        ' Priority defaults to 'L' when null in the request row.
                        dsnewrow("RequestPriority") = dr.GetString(3)
                    Else
                        ' With no request row, the line counts as neither billed nor cancelled,
                        ' and RequestPriority is left unset.
                        dsnewrow("Billed") = 0
                        dsnewrow("Cancelled") = 0
                    End If
                End Using
                ' Counts drmedicine entries for this doctor and item with consult_type 'O'. Any
                ' non-zero count marks the line as a favourite.
                sSQL = "select count(*) from drmedicine where do_code=?"
                sSQL &= " AND IT_CODE=? and consult_type='O'"
                myCommanddb.CommandText = sSQL
                myCommanddb.Parameters.Clear()
                myCommanddb.Parameters.AddWithValue("?", Convert.ToString(dsrow("DO_CODE")))
                myCommanddb.Parameters.AddWithValue("?", Convert.ToString(dsrow("ItemCode")))
                iFavCount = myCommanddb.ExecuteScalar()
                If iFavCount = 0 Then
                    dsnewrow("Favourite") = "N"
                Else
                    dsnewrow("Favourite") = "Y"
                End If
                ' Every loaded line is marked as saved and not removed. ItemMapped starts as 'N'.
                dsnewrow("Saved") = 1
                dsnewrow("Removed") = 0
                dsnewrow("DOCNAME") = dsrow("DOC_NAME")
                dsnewrow("DocSalutAlias") = dsrow("DocSalutAlias")
                dsnewrow("USERNAME") = dsrow("USERNAME")
                dsnewrow("DISCMEDICINE") = dsrow("DISCMEDICINE")
                dsnewrow("Scheme") = dsrow("Scheme")
                dsnewrow("ItemMapped") = "N"
                MyDT1.Rows.Add(dsnewrow)
            Next
            ' The OleDb connection is closed only after every row's lookups have run on it.
            myConndb.Close()
            Return MyDT1
        Catch ex As Exception
            ' Writes the method name, exception message and current request URL through
            ' SaveTextToFile. This depends on HttpContext.Current being available.
            Dim objAppSettings As AppSettings = AppSettingDAL
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
            MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException. Callers see only this wrapper
            ' message.
            Throw New Exception("Failed to Load LoadPrescriptions", ex)
        Finally
            ' Runs on success and on failure, releasing both commands and both connections,
            ' including the Oracle pair when it was never opened.
            myCommanddb.Dispose()
            myConndb.Dispose()
            myCommandfunc.Dispose()
            myConnfunc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Registers value on the command that will execute and returns the placeholder text to splice
    ''' into the SQL. The Oracle path uses the named form ":" &amp; name. The OleDb path ignores the
    ''' name and returns "?", so there the order of calls is what binds each value.
    ''' </summary>
    Private Function BindText(ByVal useFunc As Boolean, ByVal cmdFunc As OracleCommand, ByVal cmdDb As OleDbCommand, ByVal name As String, ByVal value As String) As String
        If useFunc Then
            cmdFunc.Parameters.AddWithValue(name, value)
            Return ":" & name
        End If
        ' OleDb matches "?" markers by position, so this parameter binds to the next unfilled
        ' placeholder in the text.
        cmdDb.Parameters.AddWithValue("?", value)
        Return "?"
    End Function

    ''' <summary>
    ''' Interprets the Insured argument leniently. Boolean text is tried first, then any number,
    ''' where non-zero means insured, then the letter Y in either case. For example, "True" gives
    ''' True, "0" gives False, "2.5" gives True, "y" gives True, and "N" or "" gives False.
    ''' </summary>
    Private Function IsInsured(ByVal value As String) As Boolean
        Dim flag As Boolean
        Dim num As Double
        If Boolean.TryParse(value, flag) Then Return flag
        ' Double.TryParse uses the current culture, so the accepted decimal separator follows the
        ' thread's culture settings.
        If Double.TryParse(value, num) Then Return num <> 0
        Return String.Equals(value, "Y", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
