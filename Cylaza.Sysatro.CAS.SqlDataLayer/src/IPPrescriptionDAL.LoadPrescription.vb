' Loads an inpatient's saved medicine prescriptions into a flat DataTable for the prescription
' screens. It reads either regular prescriptions or verbal orders, depending on whether verbal
' order numbers are passed. LoadPrescription builds one Oracle query over OleDb with positional ?
' parameters and loads it into a raw table. It then walks each row, reusing the same open command
' for follow-up queries: pharmacy request and billing state, administration history, doctor
' favourites, day count and verbal approval. Rows can be dropped during that walk, and the output
' serial numbers are renumbered so they stay contiguous.
Imports System.Data.OleDb
Imports System.Data
Imports System.Reflection
Imports System.Web.HttpContext
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreClass
Partial Public Class IPPrescriptionDAL


    ''' <summary>
    ''' Von_Slno chooses the source: empty reads ipmedicinepresc, otherwise it is a comma list of
    ''' verbal order numbers for the admission in IPNo. OpnKey above zero with ActiveMedOnly "N"
    ''' filters by that key instead of IPNo, and CVSlno takes precedence over TrslNo when both are
    ''' given. ControlDrug and Narcotic "Y" narrow the list, and CallFrom "CPOE" skips the
    ''' administration check. PrevPresc "Y" or sContinuePresc other than "N" keep expired rows that
    ''' were already given. Flags are compared exactly, so "y" does not count as "Y".
    ''' </summary>
    Public Function LoadPrescription(Optional ByVal OpnKey As Long = 0, Optional ByVal IPNo As String = "", Optional ByVal CVSlno As String = "", Optional ByVal TrslNo As String = "", Optional ByVal Von_Slno As String = "", Optional ByVal ActiveMedOnly As String = "N", Optional ByVal ControlDrug As String = "N", Optional ByVal Narcotic As String = "N", Optional ByVal CallFrom As String = "", Optional ByVal PrevPresc As String = "", Optional ByVal sContinuePresc As String = "N") As DataTable


        Dim GetAppSetting As New AppSettings
        Dim cnMain As New OleDbConnection
        Dim cmdMain As New OleDbCommand
        ' dtMain receives the raw query result and dtGlb is the reshaped table that is returned.
        Dim dtMain As New DataTable
        Dim dtGlb As New DataTable
        Dim intCount As Integer = 0
        Dim rowmain As DataRow
        Dim classFun As New ClassDbFunctions
        Dim sSql As String = ""

        Try

            ' sClinicalUser is a class-level value refreshed on every call. It is placed directly
            ' before DosageMast and ipmedicinepresc with nothing added between them, so any
            ' qualifier punctuation must already be part of the setting.
            cnMain.ConnectionString = GetAppSetting.GetConnectionString
            cnMain.Open()
            sClinicalUser = GetAppSetting.GetClinicalUser

            cmdMain.Connection = cnMain
            ' Regular prescriptions. The columns the loop reads are produced by both this query
            ' and the verbal one, except those the loop reads only under its own Von_Slno checks.
            ' Oracle upper-cases unquoted aliases, and the loop's mixed-case lookups still match
            ' because DataRow column lookup falls back to ignoring case.
            If Von_Slno = "" Then
                sSql = "   SELECT A.VSN_ORDER Slno,A.DO_CODE,A.opn_key,A.DO_CODE DoCode, "
                sSql = sSql & "         A.VSC_MEDICINE GenericName, "
                sSql = sSql & "         A.CM_CODE GenericCode, "
                sSql = sSql & "         A.BRAND_NAME MedicineName, "
                sSql = sSql & "         A.IT_CODE ItemCode, "
                sSql = sSql & "         A.VSC_STRENGTH Strength, "
                sSql = sSql & "         A.VSN_QTY Dosage, "
                sSql = sSql & "        to_char(A.VSD_DATE,'dd/MM/yyyy hh:mi:ss AM') PrescDate,A.VSD_DATE meddate, "
                ' This Mark column is never copied; the loop sets Mark from whether a pharmacy
                ' request exists.
                sSql = sSql & "        decode(A.PH_SCH_GEN,'Y','True','False')Mark,"
                sSql = sSql & "         decode(A.IMC_ONCEONLY,'Y','True','False')OnceOnly, "
                sSql = sSql & "         C.UNC_ALIAS UOM, "
                sSql = sSql & "         C.UN_CODE UOMCode, "
                ' When the dosage code has no DosageMast match, the outer join leaves DSC_ALIAS
                ' null, so the free-text INSULINDOSAGE is shown as the frequency.
                sSql = sSql & "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
                sSql = sSql & "         A.DS_CODE FrequencyCode, "
                sSql = sSql & "         D.MR_DESC Route, "
                sSql = sSql & "         A.mr_code RouteCode, "
                sSql = sSql & "         A.REMARKS Remarks,A.RM_CODE, "
                sSql = sSql & "         A.VSN_DAYS Period, "
                sSql = sSql & "         A.ADV_STATUS as Status, "
                sSql = sSql & "        to_char( A.STARTTIME,'dd/MM/yyyy hh:mi AM') as Time, "
                sSql = sSql & "         A.VSN_NUMBER Total_Qty, "
                sSql = sSql & "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
                ' An unrecognised or null PERIOD_TYPE falls to the default 'Days', which matches
                ' the NVL to 'D' in PeriodType; for example 'W' gives 'Weeks', and null gives 'D'
                ' with 'Days'.
                sSql = sSql & "         DECODE (A.PERIOD_TYPE, "
                sSql = sSql & "                 'H', 'Hours', "
                sSql = sSql & "                 'D', 'Days', "
                sSql = sSql & "                 'W', 'Weeks', "
                sSql = sSql & "                 'M', 'Months', "
                sSql = sSql & "                 'Y', 'Years', "
                sSql = sSql & "                 'Days') "
                sSql = sSql & "            PeriodTypeDesc, "
                sSql = sSql & "         0 Billed, "
                sSql = sSql & "         A.VSC_SLNO, "
                sSql = sSql & "         nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
                sSql = sSql & "         nvl(B.QTY,0) changeqty , "
                sSql = sSql & "    A.vsc_catg catgalias,"
                sSql = sSql & "        DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
                ' Oracle DECODE treats null as equal to null. A row with no external medicine code
                ' therefore takes its drug code from meddesc, and any other row takes it from
                ' EXTMEDICINE.
                sSql = sSql & "         decode(A.EMN_CODE,null,E.ITC_DRGCODE,F.EMC_DRG_CODE)  MedicineDrugCode, "
                sSql = sSql & "         D.ROA_CODE ROA_CODE,B.FM_CODE,E.ITC_CAT_TYPE CATAGORY, "
                sSql = sSql & "         B.QTY DosageQty, A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName, nvl(A.ITN_MRP,0) MRP,"
                sSql = sSql & "         A.PH_CODE, nvl(A.ONLINEYESNO,'N') SendRequest,decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
                sSql = sSql & "         A.IPN_MULTIDOSQTY multidosageqty, "
                sSql = sSql & "         decode(nvl(A.IPC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
                sSql = sSql & "         A.IPC_MULTIDOSAGE MultiDosage,'' dr_slno ,doctor.doc_name doctorname,"
                sSql = sSql & "  A.US_CODE USERCODE, M.Cmc_Controlleddrug ControlledDrug,nvl(E.ITC_STATUS,'N') INTMEDSTATUS,nvl(imc_status,'Y') imc_status,SLNO SerialNo,"
                sSql = sSql & "  IMD_PRESCENDDATE PrescEndDate,IMC_RemoveRem RemoveReason,A.PDC_SLNO,IMD_PRESCSTARTDATE PrescStartDate,IMD_PRESCSTARTDATE,IMD_PRESCENDDATE, "
                sSql = sSql & " IMC_DISCONTINUEDREASON, IMC_DISCONTINUEDBY,to_char(IMD_DISCONTINUEDDATE,'dd/mm/yyyy hh:mi:ss AM') IMD_DISCONTINUEDDATE "
                sSql = sSql & " ,'IP' Mod "
                sSql = sSql & " ,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME,  "
                sSql = sSql & " imc_ItemDuplicateReason  ActMedRptReason "
                sSql = sSql & " , nvl(a.imc_scheme,'N') Scheme  "
                ' The constants VON_SLNO 0 and VOC_APPROVED 'Y' give regular rows the same columns
                ' as verbal rows. The loop's approval recheck later uses that VON_SLNO of 0 to
                ' choose the converted-order filter.
                sSql = sSql & " ,nvl(a.IMC_PRESCTYPE,'IP-Pres') PrescType,decode(nvl(A.IMC_BROUGHTDRUG,'N'),'Y','true','false')IMC_BROUGHTDRUG,0 VON_SLNO,'Y' VOC_APPROVED"
                sSql = sSql & "    FROM " & sClinicalUser & "ipmedicinepresc A, "
                sSql = sSql & "         " & sClinicalUser & "DosageMast B, "
                sSql = sSql & "         uom C, "
                sSql = sSql & "         MedRoute D, "
                sSql = sSql & "         meddesc E, "
                sSql = sSql & "         EXTMEDICINE F,doctor,medgencomb M  "
                sSql = sSql & "         ,USERS U "
                ' There are three filter shapes: by encounter key (OpnKey above zero and
                ' ActiveMedOnly "N"), active medicines for the admission (ActiveMedOnly "Y",
                ' whatever OpnKey is), or every prescription of the admission. Only the first two
                ' add the nvl(imc_status,'Y')='Y' filter, so the last shape also returns rows
                ' whose status is not 'Y'. OleDb binds ? markers by position and ignores parameter
                ' names, so each AddWithValue must follow the order in which its marker is
                ' appended.
                If OpnKey > 0 And ActiveMedOnly = "N" Then
                    ' OpnKey is a Long, so it is written into the text as a plain number rather
                    ' than bound as a parameter.
                    sSql = sSql & " WHERE A.opn_key =  " & OpnKey & ""
                    If CVSlno <> "" Then
                        sSql = sSql & "   AND  A.CV_SLNO=? "
                        cmdMain.Parameters.AddWithValue("CVSlno", CVSlno)
                    ElseIf TrslNo <> "" Then
                        sSql = sSql & "   AND  A.TR_SLNO=?  "
                        cmdMain.Parameters.AddWithValue("TrslNo", TrslNo)
                    End If
                    sSql = sSql & " and nvl(imc_status,'Y')='Y' "
                ElseIf ActiveMedOnly = "Y" Then
                    sSql = sSql & " WHERE A.vsc_slno =  ? "
                    ' If(IPNo, "") turns a Nothing admission number into an empty string before
                    ' binding.
                    cmdMain.Parameters.AddWithValue("IPNo", If(IPNo, ""))
                    If CallFrom <> "CPOE" Then
                        If sContinuePresc = "N" Then
                            ' Oracle date arithmetic counts in days, so the minutes value is
                            ' divided by 24*60. With DSN_IPACTIVEPRESCDURMIN at 30, a prescription
                            ' that ended up to 30/1440 of a day (half an hour) ago still counts as
                            ' active. This check is skipped for CPOE callers and when
                            ' sContinuePresc is not "N".
                            sSql = sSql & " AND IMD_PRESCENDDATE >= sysdate-(NVL(DSN_IPACTIVEPRESCDURMIN,0)/(24*60)) "
                        End If
                    Else
                        ' For CPOE the visit filter replaces the end-date filter. The
                        ' ActiveMedOnly test repeats the outer condition and always holds here.
                        If CVSlno <> "" And ActiveMedOnly = "Y" Then
                            sSql = sSql & "   AND  A.CV_SLNO=? "
                            cmdMain.Parameters.AddWithValue("CVSlno", CVSlno)
                        ElseIf TrslNo <> "" And ActiveMedOnly = "Y" Then
                            sSql = sSql & "   AND  A.TR_SLNO=?  "
                            cmdMain.Parameters.AddWithValue("TrslNo", TrslNo)
                        End If
                    End If
                    sSql = sSql & " and nvl(imc_status,'Y')='Y' "
                Else

                    ' Reached when OpnKey is zero or negative and ActiveMedOnly is not "Y", or
                    ' when ActiveMedOnly is neither "Y" nor "N". In the latter case the inner
                    ' ActiveMedOnly = "N" tests fail, and no visit filter is added.
                    sSql = sSql & " WHERE A.vsc_slno =  ? "
                    cmdMain.Parameters.AddWithValue("IPNo", If(IPNo, ""))
                    If CVSlno <> "" And ActiveMedOnly = "N" Then
                        sSql = sSql & "   AND  A.CV_SLNO=? "
                        cmdMain.Parameters.AddWithValue("CVSlno", CVSlno)
                    ElseIf TrslNo <> "" And ActiveMedOnly = "N" Then
                        sSql = sSql & "   AND  A.TR_SLNO=?  "
                        cmdMain.Parameters.AddWithValue("TrslNo", TrslNo)
                    End If
                End If


                ' (+) marks Oracle outer joins. A prescription is kept even when its item, dosage,
                ' unit, route, external medicine, generic or discontinuing user has no match, and
                ' those columns come back null. The doctor join has no (+), so a prescription
                ' whose DO_CODE has no doctor row is not returned.
                sSql = sSql & "         AND A.CM_CODE = E.CM_CODE(+) "
                sSql = sSql & "         AND A.IT_CODE= E.IT_CODE(+) "
                sSql = sSql & "         AND A.DS_CODE = B.DS_CODE(+) "
                sSql = sSql & "         AND A.UN_CODE = C.UN_CODE(+) "
                sSql = sSql & "         AND A.MR_CODE = D.MR_CODE(+) "
                sSql = sSql & "         AND A.EMN_CODE = F.EMN_CODE(+) "
                sSql = sSql & "         AND A.CM_CODE  = M.Cm_Code(+) "
                sSql = sSql & "         and A.do_code=doctor.do_code "
                sSql = sSql & "         AND A.IMC_DISCONTUSCODE=U.US_CODE(+) "
                ' These filters test outer-joined meddesc columns without (+), so rows with no
                ' meddesc match drop out as well. When both flags are "Y", both conditions must
                ' hold.
                If ControlDrug = "Y" Then
                    sSql = sSql & "   AND  E.ITC_CONTROLLEDDRUG='Y'  "
                End If
                If Narcotic = "Y" Then
                    sSql = sSql & "   AND  E.ITC_NARCOTIC='Y'  "
                End If
                sSql = sSql & "ORDER BY A.VSN_ORDER "


            Else
                ' Verbal orders use the same alias list, with constants or IP_NO filling the
                ' columns that only regular rows have. IP_NO is returned both raw and as VSC_SLNO,
                ' so follow-up queries keyed on VSC_SLNO receive the admission number, and opn_key
                ' is fixed at 0.
                sSql = "   SELECT A.VSN_ORDER Slno,A.DO_CODE,0 opn_key,A.DO_CODE DoCode, "
                sSql = sSql & "         A.VSC_MEDICINE GenericName, "
                sSql = sSql & "         A.CM_CODE GenericCode, "
                sSql = sSql & "         A.BRAND_NAME MedicineName, "
                sSql = sSql & "         A.IT_CODE ItemCode, "
                sSql = sSql & "         A.VSC_STRENGTH Strength, "
                sSql = sSql & "         A.VSN_QTY Dosage, "
                sSql = sSql & "        to_char(A.VSD_DATE,'dd/MM/yyyy hh:mi:ss AM') PrescDate,A.VSD_DATE Meddate, "
                sSql = sSql & "        decode(A.PH_SCH_GEN,'Y','True','False')Mark,"
                sSql = sSql & "         decode(A.IMC_ONCEONLY,'Y','True','False')OnceOnly, "
                sSql = sSql & "         C.UNC_ALIAS UOM, "
                sSql = sSql & "         C.UN_CODE UOMCode, "
                sSql = sSql & "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
                sSql = sSql & "         A.DS_CODE FrequencyCode, "
                sSql = sSql & "         D.MR_DESC Route, "
                sSql = sSql & "         A.mr_code RouteCode, "
                sSql = sSql & "         A.REMARKS Remarks,A.RM_CODE, "
                sSql = sSql & "         A.VSN_DAYS Period, "
                sSql = sSql & "         A.ADV_STATUS as Status, "
                sSql = sSql & "        to_char( A.STARTTIME,'dd/MM/yyyy hh:mi AM') as Time, "
                sSql = sSql & "         A.VSN_NUMBER Total_Qty, "
                sSql = sSql & "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
                sSql = sSql & "         DECODE (A.PERIOD_TYPE, "
                sSql = sSql & "                 'H', 'Hours', "
                sSql = sSql & "                 'D', 'Days', "
                sSql = sSql & "                 'W', 'Weeks', "
                sSql = sSql & "                 'M', 'Months', "
                sSql = sSql & "                 'Y', 'Years', "
                sSql = sSql & "                 'Days') "
                sSql = sSql & "            PeriodTypeDesc, "
                sSql = sSql & "         0 Billed, "
                sSql = sSql & "         A.IP_NO, "
                sSql = sSql & "         nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
                sSql = sSql & "         nvl(B.QTY,0) changeqty , "
                sSql = sSql & "    A.vsc_catg catgalias,"
                sSql = sSql & "        DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,"
                sSql = sSql & "        decode(A.EMN_CODE,null,E.ITC_DRGCODE,F.EMC_DRG_CODE)  MedicineDrugCode, "
                sSql = sSql & "         D.ROA_CODE ROA_CODE,B.FM_CODE,E.ITC_CAT_TYPE CATAGORY, "
                sSql = sSql & "         B.QTY DosageQty, A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName, nvl(A.ITN_MRP,0) MRP,"
                sSql = sSql & "         A.PH_CODE, nvl(A.ONLINEYESNO,'N') SendRequest,decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
                sSql = sSql & " doctor.doc_name doctorname, A.US_CODE USERCODE, M.Cmc_Controlleddrug ControlledDrug,nvl(E.ITC_STATUS,'N') INTMEDSTATUS,'Y' imc_status,SLNO SerialNo,VOD_PRESCENDDATE PrescEndDate,VOC_REMOVEREM RemoveReason, PDC_SLNO "
                sSql = sSql & " ,VOD_PRESCSTARTDATE PrescStartDate "
                sSql = sSql & " ,VOD_PRESCSTARTDATE IMD_PRESCSTARTDATE "
                sSql = sSql & " ,A.IP_NO VSC_SLNO "
                sSql = sSql & " ,VOD_PRESCENDDATE IMD_PRESCENDDATE "
                sSql = sSql & " ,'' multidosageqty "
                sSql = sSql & " ,'' MultipleFreq "
                sSql = sSql & " ,'' MultiDosage,'' IMC_DISCONTINUEDREASON, '' IMC_DISCONTINUEDBY,'' IMD_DISCONTINUEDDATE  "
                sSql = sSql & " ,'VB' Mod "
                sSql = sSql & " ,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME,  "
                sSql = sSql & " '' ActMedRptReason "
                sSql = sSql & " , 'N' Scheme "
                ' VOC_APPROVED comes from the joined ipverbalorder header and defaults to 'N' when
                ' null.
                sSql = sSql & " ,'Verbal' PrescType,'false' IMC_BROUGHTDRUG,A.VON_SLNO,Nvl(I.VOC_APPROVED,'N')VOC_APPROVED  "
                sSql = sSql & "    FROM IPMEDICINEPRESC_VERBALORDER A, "
                sSql = sSql & "         " & sClinicalUser & "DosageMast B, "
                sSql = sSql & "         uom C, "
                sSql = sSql & "         MedRoute D, "
                sSql = sSql & "         meddesc E, "
                sSql = sSql & "         EXTMEDICINE F ,doctor,medgencomb M  "
                sSql = sSql & "         ,USERS U,ipverbalorder I  "
                ' Each comma-separated number gets its own ? marker and parameter after
                ' surrounding spaces and single quotes are trimmed, so a quoted SQL-style list is
                ' accepted too. For example "12, '15'" gives the markers ?,? and the values 12 and
                ' 15. These parameters are added first, so the IPNo parameter added after the loop
                ' lines up with the A.IP_NO marker that follows the IN list.
                Dim sVonSlnoList As String() = Von_Slno.Split(","c)
                Dim sVonSlnoMarkers As String = ""
                For iVon As Integer = 0 To sVonSlnoList.Length - 1
                    If iVon > 0 Then sVonSlnoMarkers = sVonSlnoMarkers & ","
                    sVonSlnoMarkers = sVonSlnoMarkers & "?"
                    cmdMain.Parameters.AddWithValue("VonSlno" & iVon, sVonSlnoList(iVon).Trim().Trim("'"c))
                Next
                sSql = sSql & "   WHERE     A.VON_SLNO in  (" & sVonSlnoMarkers & ") "
                sSql = sSql & "   AND A.IP_NO=?"
                cmdMain.Parameters.AddWithValue("IPNo", If(IPNo, ""))
                sSql = sSql & "         AND A.CM_CODE = E.CM_CODE(+) "
                sSql = sSql & "         AND A.IT_CODE = E.IT_CODE(+) "
                sSql = sSql & "         AND A.DS_CODE = B.DS_CODE(+) "
                sSql = sSql & "         AND A.UN_CODE = C.UN_CODE(+) "
                sSql = sSql & "         AND A.MR_CODE = D.MR_CODE(+) "
                sSql = sSql & "         AND A.EMN_CODE = F.EMN_CODE(+) "
                sSql = sSql & "         AND A.CM_CODE  = M.Cm_Code(+) "
                sSql = sSql & "         and A.do_code=doctor.do_code "
                ' Verbal rows whose VOC_STATUS is not 'Y' are excluded, and null counts as 'Y'.
                ' Unlike the regular query, USERNAME here comes from the ordering user (A.US_CODE)
                ' rather than the discontinuing user. The ipverbalorder join is inner, so orders
                ' without a header row are left out.
                sSql = sSql & "         and nvl(VOC_STATUS,'Y')='Y' "
                sSql = sSql & "         AND A.US_CODE=U.US_CODE(+) "
                sSql = sSql & "         AND A.VON_SLNO = I.VON_SLNO  "
                If ControlDrug = "Y" Then
                    sSql = sSql & "   AND  E.ITC_CONTROLLEDDRUG='Y'  "
                End If
                If Narcotic = "Y" Then
                    sSql = sSql & "   AND  E.ITC_NARCOTIC='Y'  "
                End If
                sSql = sSql & " ORDER BY A.VSN_ORDER "
            End If
            cmdMain.CommandText = sSql
            ' Using closes the reader before the command is reused. The loop below runs further
            ' readers and scalars on the same command and open connection, one at a time.
            Using dataReaderMedicineAssign As OleDbDataReader = cmdMain.ExecuteReader()
                dtMain.Load(dataReaderMedicineAssign)
            End Using
            cmdMain.Parameters.Clear()

            ' Columns added without a type are strings, so every value stored below is held as
            ' text, except TotalValue, which is Double. Later lookups such as "opnKey" resolve to
            ' "opnkey" through DataTable's case-insensitive column lookup.
            dtGlb.Columns.Add("Slno")
            dtGlb.Columns.Add("SerialNo")
            dtGlb.Columns.Add("GenericName")
            dtGlb.Columns.Add("GenericCode")
            dtGlb.Columns.Add("MedicineName")
            dtGlb.Columns.Add("Catagory")
            dtGlb.Columns.Add("ItemCode")
            dtGlb.Columns.Add("Strength")
            dtGlb.Columns.Add("Dosage")
            dtGlb.Columns.Add("UOM")
            dtGlb.Columns.Add("UOMCode")
            dtGlb.Columns.Add("Frequency")
            dtGlb.Columns.Add("FrequencyCode")
            dtGlb.Columns.Add("FM_CODE")
            dtGlb.Columns.Add("Route")
            dtGlb.Columns.Add("RouteCode")
            dtGlb.Columns.Add("Time")
            dtGlb.Columns.Add("Remarks")
            dtGlb.Columns.Add("RMCode")
            dtGlb.Columns.Add("Period")
            dtGlb.Columns.Add("Total_Qty")
            dtGlb.Columns.Add("Status")
            dtGlb.Columns.Add("PeriodType")
            dtGlb.Columns.Add("PeriodTypeDesc")
            dtGlb.Columns.Add("Billed")
            dtGlb.Columns.Add("Cancelled")
            dtGlb.Columns.Add("VSC_SLNO")
            dtGlb.Columns.Add("MedicineDrugCode")
            dtGlb.Columns.Add("ROA_CODE")
            dtGlb.Columns.Add("DosageQty")
            dtGlb.Columns.Add("FullMedicineName")
            dtGlb.Columns.Add("MRP")
            dtGlb.Columns.Add("TotalValue", System.Type.GetType("System.Double"))
            dtGlb.Columns.Add("Saved")
            dtGlb.Columns.Add("Removed")
            dtGlb.Columns.Add("ItemSlno")
            dtGlb.Columns.Add("PharmacyCode")
            dtGlb.Columns.Add("RequestPriority")
            dtGlb.Columns.Add("SendRequest")
            dtGlb.Columns.Add("ExternalMedicine")
            dtGlb.Columns.Add("ExternalMedicineCode")
            dtGlb.Columns.Add("OnceOnly")
            dtGlb.Columns.Add("Mark")
            dtGlb.Columns.Add("ISCONSUMABLE")
            dtGlb.Columns.Add("PrescDate")
            dtGlb.Columns.Add("Favourite")
            dtGlb.Columns.Add("catgalias")
            dtGlb.Columns.Add("AutoTimeChange")
            dtGlb.Columns.Add("changeqty")
            dtGlb.Columns.Add("multidosageqty")
            dtGlb.Columns.Add("MultipleFreq")
            dtGlb.Columns.Add("MultiDosage")
            dtGlb.Columns.Add("Dr_slno")
            dtGlb.Columns.Add("DayNo")
            dtGlb.Columns.Add("DayNoDesc")
            dtGlb.Columns.Add("opnkey")
            dtGlb.Columns.Add("opn_key")
            dtGlb.Columns.Add("SaveAndEditted")
            dtGlb.Columns.Add("doctorname")
            dtGlb.Columns.Add("USERCODE")
            dtGlb.Columns.Add("ControlledDrug")
            dtGlb.Columns.Add("INTMEDSTATUS")
            dtGlb.Columns.Add("IMC_STATUS")
            dtGlb.Columns.Add("PrescEndDate")
            dtGlb.Columns.Add("RemoveReason")
            dtGlb.Columns.Add("PDC_SLNO")
            dtGlb.Columns.Add("PrescStartDate")
            dtGlb.Columns.Add("IMD_PRESCENDDATE")
            dtGlb.Columns.Add("IMD_PRESCSTARTDATE")
            dtGlb.Columns.Add("DrugMarked")
            dtGlb.Columns.Add("DoCode")
            dtGlb.Columns.Add("IMC_DISCONTINUEDREASON")
            dtGlb.Columns.Add("IMC_DISCONTINUEDBY")
            dtGlb.Columns.Add("Mod")
            dtGlb.Columns.Add("USERNAME")
            dtGlb.Columns.Add("ActMedRptReason")
            dtGlb.Columns.Add("BillQty")
            dtGlb.Columns.Add("Scheme")
            dtGlb.Columns.Add("PrescType")
            dtGlb.Columns.Add("MedDate")
            dtGlb.Columns.Add("IMD_DISCONTINUEDDATE")
            dtGlb.Columns.Add("IMC_BROUGHTDRUG")
            dtGlb.Columns.Add("VonSlno")
            dtGlb.Columns.Add("VOC_APPROVED")

            ' Builds one output row per query row and then enriches it with follow-up lookups. A
            ' row can be abandoned before it is added, which is why intCount is rolled back in
            ' that case.
            For Each dbrow As DataRow In dtMain.Rows

                rowmain = dtGlb.NewRow
                intCount = intCount + 1
                ' Slno is a running 1-based position in the output, not the stored order; the
                ' stored VSN_ORDER goes to ItemSlno instead.
                rowmain("Slno") = intCount
                rowmain("SerialNo") = dbrow.Item("SerialNo")
                rowmain("GenericName") = dbrow.Item("GenericName")
                rowmain("GenericCode") = dbrow.Item("GenericCode")
                rowmain("MedicineName") = dbrow.Item("MedicineName")
                rowmain("ItemCode") = dbrow.Item("ItemCode")
                rowmain("Strength") = dbrow.Item("Strength")
                rowmain("Catagory") = dbrow.Item("CATAGORY")
                ' Val reads the leading numeric part of the value's text, so a dosage of 2.5 stays
                ' 2.5. A null dosage becomes an empty string rather than 0.
                If IsDBNull(dbrow.Item("Dosage")) Then
                    rowmain("Dosage") = ""
                Else
                    rowmain("Dosage") = Val(dbrow.Item("Dosage"))
                End If


                rowmain("UOM") = dbrow.Item("UOM")
                rowmain("UOMCode") = dbrow.Item("UOMCode")
                rowmain("Frequency") = dbrow.Item("Frequency")
                rowmain("FrequencyCode") = dbrow.Item("FrequencyCode")
                rowmain("FM_CODE") = dbrow.Item("FM_CODE")
                rowmain("Route") = dbrow.Item("Route")
                rowmain("RouteCode") = dbrow.Item("RouteCode")
                rowmain("Remarks") = dbrow.Item("Remarks")
                rowmain("RMCode") = dbrow.Item("RM_Code")
                rowmain("Period") = dbrow.Item("Period")
                rowmain("Total_Qty") = dbrow.Item("Total_Qty")
                rowmain("PeriodType") = dbrow.Item("PeriodType")
                rowmain("PeriodTypeDesc") = dbrow.Item("PeriodTypeDesc")
                ' Regular rows carry the admission number as VSC_SLNO; verbal rows read IP_NO,
                ' which holds the same value.
                If Von_Slno = "" Then
                    rowmain("VSC_SLNO") = dbrow.Item("VSC_SLNO")
                Else
                    rowmain("VSC_SLNO") = dbrow.Item("IP_NO")
                End If
                rowmain("MedicineDrugCode") = dbrow.Item("MedicineDrugCode")
                rowmain("ROA_CODE") = dbrow.Item("ROA_CODE")
                rowmain("DosageQty") = dbrow.Item("DosageQty")
                rowmain("FullMedicineName") = dbrow.Item("FullMedicineName")
                rowmain("MRP") = dbrow.Item("MRP")
                rowmain("ItemSlno") = dbrow.Item("Slno")
                rowmain("PharmacyCode") = dbrow.Item("PH_CODE")
                ' SendRequest is NVL'd to 'N' in both queries, so it is never null here, and
                ' anything other than 'Y' becomes "False".
                If dbrow.Item("SendRequest") = "Y" Then
                    rowmain("SendRequest") = "True"
                Else
                    rowmain("SendRequest") = "False"
                End If
                rowmain("ExternalMedicine") = dbrow.Item("ExternalMedicine")
                rowmain("ExternalMedicineCode") = dbrow.Item("ExternalMedicineCode")
                ' MRP defaults to 0 in SQL, and a null total quantity counts as 0. For example,
                ' MRP 12.5 with Total_Qty 4 gives 50, and a null quantity gives 0.
                rowmain("TotalValue") = (dbrow.Item("MRP")) * If(IsDBNull(dbrow.Item("Total_Qty")), 0, dbrow.Item("Total_Qty"))
                rowmain("catgalias") = dbrow.Item("catgalias")
                rowmain("RemoveReason") = dbrow.Item("RemoveReason")
                rowmain("PDC_SLNO") = dbrow.Item("PDC_SLNO")
                rowmain("PrescStartDate") = dbrow.Item("PrescStartDate")
                rowmain("IMD_PRESCENDDATE") = dbrow.Item("IMD_PRESCENDDATE")
                rowmain("IMD_PRESCSTARTDATE") = dbrow.Item("IMD_PRESCSTARTDATE")
                rowmain("IMC_DISCONTINUEDREASON") = dbrow.Item("IMC_DISCONTINUEDREASON")
                rowmain("IMC_DISCONTINUEDBY") = dbrow.Item("IMC_DISCONTINUEDBY")
                rowmain("IMD_DISCONTINUEDDATE") = dbrow.Item("IMD_DISCONTINUEDDATE")
                rowmain("Time") = dbrow.Item("TIME")
                If Not IsDBNull(dbrow.Item("STATUS")) Then
                    rowmain("Status") = dbrow.Item("STATUS")
                Else
                    rowmain("Status") = ""
                End If
                rowmain("OnceOnly") = dbrow.Item("OnceOnly")
                rowmain("PrescDate") = dbrow.Item("PrescDate")
                rowmain("ISCONSUMABLE") = dbrow.Item("ISCONSUMABLE")
                rowmain("INTMEDSTATUS") = dbrow.Item("INTMEDSTATUS")
                rowmain("IMC_STATUS") = dbrow.Item("IMC_STATUS")
                rowmain("PrescEndDate") = dbrow.Item("PrescEndDate")
                ' Looks up a pharmacy request for this item, raised for the same admission (or
                ' verbal order) at exactly the prescription time. PrescDate was formatted in SQL
                ' as 'dd/MM/yyyy hh:mi:ss AM' and is parsed back with the equivalent TO_DATE mask,
                ' so the match is to the second. Only the first returned row is read.
                sSql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY,A.DR_SLNO FROM PATDRGREQMST A, PATDRGREQDET B "
                cmdMain.Parameters.Clear()
                sSql = sSql & " where A.DR_SLNO=B.DR_SLNO AND IT_CODE= ? "
                cmdMain.Parameters.AddWithValue("ItemCode", dbrow.Item("ItemCode"))
                If Von_Slno = "" Then
                    sSql = sSql & "and A.IP_NO = ? "
                    cmdMain.Parameters.AddWithValue("VscSlno", dbrow.Item("VSC_SLNO"))
                Else
                    ' Only this row's own verbal order number is bound, so the IN list holds a
                    ' single value.
                    sSql = sSql & "AND A.VON_SLNO In ( ? ) "
                    cmdMain.Parameters.AddWithValue("VonSlno", dbrow.Item("VON_SLNO"))
                End If

                sSql = sSql & "and A.DRD_DATE=TO_DATE( ? ,'dd/mm/yyyy hh:mi:ss AM')   "
                cmdMain.Parameters.AddWithValue("PrescDate", dbrow.Item("PrescDate"))
                cmdMain.CommandText = sSql
                Dim sExistingReq As String = ""
                Using drd = cmdMain.ExecuteReader
                    If drd.HasRows Then
                        drd.Read()
                        ' A sold quantity above zero marks the row billed and records that
                        ' quantity. A cancelled quantity above zero sets Cancelled independently,
                        ' so a row can be both billed and cancelled. Priority defaults to 'L' in
                        ' SQL when null.
                        If (drd.GetValue(1) > 0) Then
                            rowmain("Billed") = 1
                            rowmain("BillQty") = drd.GetValue(1)
                        Else
                            rowmain("Billed") = 0
                            rowmain("BillQty") = 0
                        End If
                        If drd.GetValue(2) > 0 Then
                            rowmain("Cancelled") = 1
                        Else
                            rowmain("Cancelled") = 0
                        End If

                        rowmain("RequestPriority") = drd.GetString(3)
                        ' Mark is set only from this lookup: "True" when a request exists and
                        ' "False" otherwise. The request's DR_SLNO is kept and written to Dr_slno
                        ' further down.
                        rowmain("Mark") = "True"
                        rowmain("DrugMarked") = 0
                        sExistingReq = drd.GetString(4)
                    Else
                        ' With no request, RequestPriority stays null, and DrugMarked is set only
                        ' by the administration check, so for CPOE callers it also stays null.
                        rowmain("Billed") = 0
                        rowmain("BillQty") = 0
                        rowmain("Cancelled") = 0
                        rowmain("Mark") = "False"
                    End If
                End Using
                ' Outside CPOE, counts administration records for this prescription line that were
                ' given, omitted or rejected. The item code is the key for pharmacy items; when it
                ' is null, the external medicine code is used instead. Parameters are added in
                ' marker order: item or external code, then admission number, then PDC_SLNO.
                If CallFrom <> "CPOE" Then
                    cmdMain.Parameters.Clear()
                    If IsDBNull(dbrow.Item("ItemCode")) = False Then
                        sSql = "select Count(pdc_slno) from patdrugiven where  IT_CODE= ? And IP_NO = ? "
                        sSql = sSql & " and pdc_slno= ? and (nvl(PTC_GIVEN,'N')='Y'  or nvl(ptc_omit,'N')='Y' or PTD_REJECTEDTIME is not null) "
                        cmdMain.Parameters.AddWithValue("ItemCode", dbrow.Item("ItemCode"))
                    Else
                        sSql = "select Count(pdc_slno) from patdrugiven where  EMN_CODE= ? And IP_NO = ? "
                        sSql = sSql & " and pdc_slno= ? and (nvl(PTC_GIVEN,'N')='Y'  or nvl(ptc_omit,'N')='Y' or PTD_REJECTEDTIME is not null)"
                        cmdMain.Parameters.AddWithValue("EmnCode", rowmain("ExternalMedicineCode"))
                    End If
                    cmdMain.Parameters.AddWithValue("VscSlno", dbrow.Item("VSC_SLNO"))
                    cmdMain.Parameters.AddWithValue("PdcSlno", dbrow.Item("PDC_SLNO"))

                    cmdMain.CommandText = sSql
                    Dim iMedStCount As Long
                    iMedStCount = cmdMain.ExecuteScalar
                    If iMedStCount > 0 Then
                        rowmain("DrugMarked") = 1
                        ' A prescription that was already acted on is hidden once its end date has
                        ' passed. It stays visible when continuing prescriptions, when viewing
                        ' previous prescriptions, or when its frequency is PRN or SOS. VB gives
                        ' And and AndAlso equal precedence, so the date comparison runs only after
                        ' the null check passes. The skipped row is never added, and decrementing
                        ' intCount lets the next row reuse this Slno; skipping the second of three
                        ' rows yields Slno 1 and 2.
                        If sContinuePresc = "N" And Not IsDBNull(dbrow.Item("IMD_PRESCENDDATE")) AndAlso dbrow.Item("IMD_PRESCENDDATE") < Date.Now And Not PrevPresc = "Y" And (Not (dbrow.Item("FREQUENCY").ToString = "PRN")) And (Not dbrow.Item("FREQUENCY").ToString = "SOS") Then
                            intCount = intCount - 1
                            Continue For
                        End If
                    Else
                        rowmain("DrugMarked") = 0
                    End If

                End If
                ' Cleared here because the CPOE path skips the clear inside the administration
                ' check, which would otherwise leave the request lookup's parameters in place.
                cmdMain.Parameters.Clear()
                ' Favourite is "Y" when the prescribing doctor has this item in drmedicine for
                ' inpatient consultations (consult_type 'I'); any count above zero qualifies.
                sSql = "select count(*) from drmedicine where do_code= ? "
                sSql = sSql & " AND IT_CODE= ? and consult_type='I'"
                cmdMain.Parameters.AddWithValue("DoCode", dbrow.Item("DO_CODE"))
                cmdMain.Parameters.AddWithValue("ItemCode", dbrow.Item("ItemCode"))
                cmdMain.CommandText = sSql
                Dim icntDrMedicine As Integer
                icntDrMedicine = cmdMain.ExecuteScalar
                If icntDrMedicine = 0 Then
                    rowmain("Favourite") = "N"
                Else
                    rowmain("Favourite") = "Y"
                End If

                ' Rows loaded from the database start as saved and not removed, and SaveAndEditted
                ' is set to "F" below.
                rowmain("Saved") = 1
                rowmain("Removed") = 0
                rowmain("AutoTimeChange") = dbrow.Item("AutoTimeChange")
                rowmain("changeqty") = dbrow.Item("changeqty")
                ' Verbal orders have no multi-dosage data, so fixed defaults are written: 0,
                ' "false" and an empty string.
                If Von_Slno = "" Then
                    rowmain("multidosageqty") = dbrow.Item("multidosageqty")
                    rowmain("MultipleFreq") = dbrow.Item("MultipleFreq")
                    rowmain("MultiDosage") = dbrow.Item("MultiDosage")
                Else
                    rowmain("multidosageqty") = 0
                    rowmain("MultipleFreq") = "false"
                    rowmain("MultiDosage") = ""
                End If
                rowmain("Dr_slno") = sExistingReq
                ' Both key columns receive the same value, which is always 0 for verbal rows.
                rowmain("opnKey") = dbrow.Item("opn_key")
                rowmain("opn_Key") = dbrow.Item("opn_key")
                Dim DayNo As Double = 0
                ' GetMedicienStatusCount receives the admission number, the item code (or the
                ' external code when the item code is null) and the key. Its result is shown as
                ' text such as "Day 3".
                If Not IsDBNull(rowmain("ItemCode")) Then
                    DayNo = GetMedicienStatusCount(rowmain("VSC_SLNO"), rowmain("ItemCode"), rowmain("opnKey"))
                Else
                    DayNo = GetMedicienStatusCount(rowmain("VSC_SLNO"), rowmain("ExternalMedicineCode"), rowmain("opnKey"))
                End If

                rowmain("DayNo") = DayNo
                rowmain("DayNoDesc") = "Day " & rowmain("DayNo")
                rowmain("SaveAndEditted") = "F"
                ' For verbal orders, the doctor shown is the one on the verbal order header
                ' (VOC_CALLDOCODE), with the name taken from DOCTOR, not the prescription's
                ' DO_CODE. Null or empty values become "", and if no header row is found both
                ' fields stay null.
                If Von_Slno = "" Then
                    rowmain("DoCode") = dbrow.Item("DoCode")
                    rowmain("doctorname") = dbrow.Item("doctorname")
                Else
                    sSql = " select VOC_CALLDOCODE,(SELECT DOC_NAME FROM DOCTOR WHERE DOCTOR.DO_CODE=IPVERBALORDER.VOC_CALLDOCODE) AS DOCNAME "
                    sSql = sSql & " FROM IPVERBALORDER  WHERE "
                    sSql = sSql & " VON_SLNO = ? "
                    cmdMain.Parameters.Clear()
                    cmdMain.Parameters.AddWithValue("VonSlno", dbrow.Item("VON_SLNO"))
                    cmdMain.CommandText = sSql
                    Using dr = cmdMain.ExecuteReader
                        If dr.HasRows Then
                            dr.Read()
                            If Not dr.IsDBNull(0) AndAlso Not dr.GetString(0) = "" Then
                                rowmain("DoCode") = dr.GetString(0)
                            Else
                                rowmain("DoCode") = ""
                            End If
                            If Not dr.IsDBNull(1) AndAlso Not dr.GetString(1) = "" Then
                                rowmain("doctorname") = dr.GetString(1)
                            Else
                                rowmain("doctorname") = ""
                            End If
                        End If
                    End Using
                End If

                rowmain("USERCODE") = dbrow.Item("USERCODE")
                rowmain("ControlledDrug") = dbrow.Item("ControlledDrug")
                rowmain("Mod") = dbrow.Item("Mod")
                rowmain("USERNAME") = dbrow.Item("USERNAME")
                rowmain("ActMedRptReason") = dbrow.Item("ActMedRptReason")
                rowmain("Scheme") = dbrow.Item("Scheme")
                rowmain("PrescType") = dbrow.Item("PrescType")
                rowmain("MedDate") = dbrow.Item("MedDate")
                rowmain("IMC_BROUGHTDRUG") = dbrow.Item("IMC_BROUGHTDRUG")
                rowmain("VonSlno") = dbrow.Item("VON_SLNO")
                rowmain("VOC_APPROVED") = dbrow.Item("VOC_APPROVED")

                ' Rechecks approval for verbal prescriptions already marked approved, including
                ' regular rows whose IMC_PRESCTYPE is 'Verbal'. A positive VON_SLNO targets that
                ' one order. Regular rows carry VON_SLNO 0 and instead match the admission's
                ' verbal orders flagged as converted to IP prescriptions.
                If dbrow.Item("VOC_APPROVED") = "Y" And dbrow.Item("PrescType") = "Verbal" Then
                    Dim sVerbalStatus As String = ""
                    sSql = "  select nvl(voc_approved,'N') voc_approved "
                    sSql = sSql & " FROM IPVERBALORDER  WHERE "
                    sSql = sSql & " IP_NO = ? "
                    cmdMain.Parameters.Clear()
                    cmdMain.Parameters.AddWithValue("VscSlno", dbrow.Item("VSC_SLNO"))
                    If dbrow.Item("VON_SLNO") > 0 Then
                        sSql = sSql & " AND VON_SLNO = ? "
                        cmdMain.Parameters.AddWithValue("VonSlno", dbrow.Item("VON_SLNO"))
                    Else
                        sSql = sSql & " AND NVL(VOC_CONVERTIPPRESC,'N')='Y' "
                    End If
                    cmdMain.CommandText = sSql
                    ' ExecuteScalar returns Nothing when no row matches, and VB compares Nothing
                    ' as equal to "", so that case, like an empty value, keeps "Y". When several
                    ' headers match, only the first returned value is used.
                    sVerbalStatus = cmdMain.ExecuteScalar
                    If Not sVerbalStatus = "" Then
                        rowmain("VOC_APPROVED") = sVerbalStatus
                    Else
                        rowmain("VOC_APPROVED") = "Y"
                    End If
                End If


                dtGlb.Rows.Add(rowmain)
            Next

            ' Close runs only on success; the Finally block disposes the command and connection on
            ' both paths.
            cnMain.Close()
            Return dtGlb

        Catch ex As Exception
            ' Failures are logged with the method name, the message and the current request's raw
            ' URL, which requires an active HTTP request. The exception is then rethrown wrapped,
            ' with the original as InnerException, so callers see one exception type for any
            ' failure here.
            GetAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load LoadPrescriptions", ex)
        Finally

            cmdMain.Dispose()

            cnMain.Dispose()

        End Try

    End Function

End Class
