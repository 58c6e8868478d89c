' Reads a patient's inpatient medicine prescriptions from an Oracle-style database over OLE DB and
' reshapes them into a DataTable for display, and separately looks up the quantity stored for a
' dosage frequency code. LoadEventhistory runs one large joined query keyed by the IP number,
' buffers the result, then issues two more queries per row on the same open connection: one for
' drug request state and one for a doctor favourite count. Both methods take the connection string
' and a table-name prefix from AppSettings and store the prefix in the class field sClinicalUser
' before building SQL. On any failure both log through SaveTextToFile and rethrow a wrapped
' exception.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IPPrescriptionDAL
    ''' <summary>
    ''' Returns one output row per prescription matched by IPNo, newest prescription date first,
    ''' with request, billing and favourite flags added per row. The catch block reads
    ''' HttpContext.Current.Request, so the logging step expects to run inside a web request.
    ''' </summary>
    Public Function LoadEventhistory(Optional ByVal IPNo As String = "") As DataTable

        Dim MyObjAppSettings As New AppSettings
        ' Running counter that renumbers output rows 1, 2, 3 and so on in the order the query
        ' returns them.
        Dim rownumber As Integer = 0
        Dim Fetchstring As String = ""

        Dim EventHistoryTable As DataTable
        Dim LoadSampleEventHistory As DataTable
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        EventHistoryTable = New DataTable
        LoadSampleEventHistory = New DataTable
        Try
            MyConnection.ConnectionString = MyObjAppSettings.GetConnectionString()
            MyConnection.Open()
            ' The prefix read here is prepended directly to the ipmedicinepresc and DosageMast
            ' table names below; the other tables in the query are used without it.
            sClinicalUser = MyObjAppSettings.GetClinicalUser()
            MyCommand.Connection = MyConnection
            ' VSN_ORDER is read as Slno but ends up in the output ItemSlno column, because the
            ' output Slno is replaced by rownumber in the loop.
            Fetchstring = "   SELECT A.VSN_ORDER Slno,A.DO_CODE, "
            Fetchstring = Fetchstring & "         A.VSC_MEDICINE GenericName, "
            Fetchstring = Fetchstring & "         A.CM_CODE GenericCode, "
            Fetchstring = Fetchstring & "         A.BRAND_NAME MedicineName, "
            Fetchstring = Fetchstring & "         A.IT_CODE ItemCode, "
            Fetchstring = Fetchstring & "         A.VSC_STRENGTH Strength, "
            Fetchstring = Fetchstring & "         A.VSN_QTY Dosage, "
            ' Dates are returned as text in a 12-hour format with an AM/PM marker, so sorting
            ' happens on the raw VSD_DATE in the ORDER BY, not on this string.
            Fetchstring = Fetchstring & "        to_char(A.VSD_DATE,'dd/MM/yyyy hh:mi:ss AM') PrescDate, "
            Fetchstring = Fetchstring & "        decode(A.PH_SCH_GEN,'Y','True','False')Mark,"
            Fetchstring = Fetchstring & "         decode(A.IMC_ONCEONLY,'Y','True','False')OnceOnly, "
            Fetchstring = Fetchstring & "         C.UNC_ALIAS UOM, "
            Fetchstring = Fetchstring & "         C.UN_CODE UOMCode, "
            ' When the outer join to DosageMast finds no alias, for example when DS_CODE is null,
            ' the frequency text falls back to the INSULINDOSAGE value.
            Fetchstring = Fetchstring & "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
            Fetchstring = Fetchstring & "         A.DS_CODE FrequencyCode, "
            Fetchstring = Fetchstring & "         D.MR_DESC Route, "
            Fetchstring = Fetchstring & "         A.mr_code RouteCode, "
            Fetchstring = Fetchstring & "         A.REMARKS Remarks,A.RM_CODE, "
            Fetchstring = Fetchstring & "         A.VSN_DAYS Period, "
            Fetchstring = Fetchstring & "         A.ADV_STATUS as Status, "
            Fetchstring = Fetchstring & "        to_char( A.STARTTIME,'hh:mi AM') as Time, "
            Fetchstring = Fetchstring & "         A.VSN_NUMBER Total_Qty, "
            ' A null PERIOD_TYPE is reported as 'D'; the description maps H, D, W, M and Y, and
            ' any other value, null included, becomes 'Days', so 'W' gives 'Weeks' and 'X' gives
            ' 'Days'.
            Fetchstring = Fetchstring & "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
            Fetchstring = Fetchstring & "         DECODE (A.PERIOD_TYPE, "
            Fetchstring = Fetchstring & "                 'H', 'Hours', "
            Fetchstring = Fetchstring & "                 'D', 'Days', "
            Fetchstring = Fetchstring & "                 'W', 'Weeks', "
            Fetchstring = Fetchstring & "                 'M', 'Months', "
            Fetchstring = Fetchstring & "                 'Y', 'Years', "
            Fetchstring = Fetchstring & "                 'Days') "
            Fetchstring = Fetchstring & "            PeriodTypeDesc, "
            Fetchstring = Fetchstring & "         0 Billed, "
            Fetchstring = Fetchstring & "         A.VSC_SLNO, "
            Fetchstring = Fetchstring & "         nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
            Fetchstring = Fetchstring & "         nvl(B.QTY,0) changeqty , "
            Fetchstring = Fetchstring & "        A.vsc_catg catgalias,"
            ' Only an explicit 'Y' in ITC_CONSUMABLE yields 'Y'; a missing meddesc row or any
            ' other value yields 'N'.
            Fetchstring = Fetchstring & "        DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
            ' External medicines, those with an EMN_CODE, take their drug code from EXTMEDICINE;
            ' stock items take it from meddesc.
            Fetchstring = Fetchstring & "        decode(A.EMN_CODE,null,E.ITC_DRGCODE,F.EMC_DRG_CODE) MedicineDrugCode, "
            Fetchstring = Fetchstring & "         D.ROA_CODE ROA_CODE,B.FM_CODE,E.ITC_CAT_TYPE CATAGORY, "
            ' Oracle's || treats null as empty text, so a null brand still gives "Generic ()"
            ' rather than a null name; MRP is forced to 0 when null, which the TotalValue product
            ' relies on.
            Fetchstring = Fetchstring & "         B.QTY DosageQty, A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName, nvl(A.ITN_MRP,0) MRP,"
            Fetchstring = Fetchstring & "         A.PH_CODE, nvl(A.ONLINEYESNO,'N') SendRequest,decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
            Fetchstring = Fetchstring & "         A.IPN_MULTIDOSQTY multidosageqty, "
            Fetchstring = Fetchstring & "         decode(nvl(A.IPC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            Fetchstring = Fetchstring & "         A.IPC_MULTIDOSAGE MultiDosage ,DOCTOR.DOC_NAME DOCTORNAME, NVL(M.Cmc_Controlleddrug,'N') ControlledDrug,"
            Fetchstring = Fetchstring & "         E.ITC_STATUS INTMEDSTATUS,nvl(imc_status,'Y') Imc_status,IMD_PRESCENDDATE, IMD_PRESCSTARTDATE,IMC_RemoveRem RemoveReason,"
            Fetchstring = Fetchstring & "         IMC_DISCONTINUEDREASON, IMC_DISCONTINUEDBY,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME,to_char(A.IMD_DISCONTINUEDDATE,'dd/mm/yyyy hh:mi:ss AM') IMD_DISCONTINUEDDATE    "
            Fetchstring = Fetchstring & "         ,'IP' Mod,A.OPN_KEY "
            ' Tables listed without a (+) in the WHERE clause (patdrugschmast, doctor) are inner
            ' joins, so they filter rows rather than just add columns.
            Fetchstring = Fetchstring & "    FROM " + sClinicalUser + "ipmedicinepresc A, "
            Fetchstring = Fetchstring & "         " + sClinicalUser + "DosageMast B, "
            Fetchstring = Fetchstring & "         uom C, "
            Fetchstring = Fetchstring & "         MedRoute D, "
            Fetchstring = Fetchstring & "         meddesc E, "
            Fetchstring = Fetchstring & "         EXTMEDICINE F,"
            Fetchstring = Fetchstring & "        patdrugschmast G ,doctor ,MEDGENCOMB M,USERS U"
            ' OLE DB binds ? markers by position, so the single parameter added below fills this
            ' slot whatever name it is given.
            Fetchstring = Fetchstring & "   WHERE     A.vsc_slno =  ? "
            Fetchstring = Fetchstring & "         AND A.CM_CODE = E.CM_CODE(+) "
            Fetchstring = Fetchstring & "         AND A.IT_CODE= E.IT_CODE(+) "
            Fetchstring = Fetchstring & "         AND A.DS_CODE = B.DS_CODE(+) "
            Fetchstring = Fetchstring & "         AND A.UN_CODE = C.UN_CODE(+) "
            Fetchstring = Fetchstring & "         AND A.MR_CODE = D.MR_CODE(+) "
            Fetchstring = Fetchstring & "         AND A.EMN_CODE = F.EMN_CODE(+) "
            ' A prescription is returned only if a schedule row in G has the same date, the same
            ' IP number and the same item code, or external medicine code when the item code is
            ' null; nvl lets one comparison cover both kinds.
            Fetchstring = Fetchstring & "   and A.vsd_date=G.pdd_date  "
            Fetchstring = Fetchstring & "   and nvl(A.it_code,A.EMN_CODE)=nvl(G.it_code,G.EMN_CODE) "
            Fetchstring = Fetchstring & "  AND A.VSC_SLNO=G.IP_NO"
            ' Inner join: a prescription whose DO_CODE has no doctor row is dropped from the
            ' history.
            Fetchstring = Fetchstring & "  AND A.DO_CODE=DOCTOR.DO_CODE "
            Fetchstring = Fetchstring & "  AND A.Cm_Code=M.Cm_Code(+)  "
            Fetchstring = Fetchstring & " AND A.US_CODE=U.US_CODE(+) "
            Fetchstring = Fetchstring & "  ORDER BY A.VSD_DATE desc"

            MyCommand.CommandText = Fetchstring
            MyCommand.Parameters.Clear()
            ' A Nothing argument is replaced by an empty string before binding.
            MyCommand.Parameters.AddWithValue("IPNo", If(IPNo, ""))
            ' The whole result is buffered into LoadSampleEventHistory and the reader disposed
            ' before the loop, because the loop reuses MyCommand for further queries.
            Using MyReader As OleDbDataReader = MyCommand.ExecuteReader
                LoadSampleEventHistory.Load(MyReader)
            End Using
            ' Columns added by name only default to String, so numbers assigned later (Billed,
            ' Saved, Dosage) are stored as text; TotalValue is the only Double column.
            EventHistoryTable.Columns.Add("Slno")
            EventHistoryTable.Columns.Add("GenericName")
            EventHistoryTable.Columns.Add("GenericCode")
            EventHistoryTable.Columns.Add("MedicineName")
            EventHistoryTable.Columns.Add("Catagory")
            EventHistoryTable.Columns.Add("ItemCode")
            EventHistoryTable.Columns.Add("Strength")
            EventHistoryTable.Columns.Add("Dosage")
            EventHistoryTable.Columns.Add("UOM")
            EventHistoryTable.Columns.Add("UOMCode")
            EventHistoryTable.Columns.Add("Frequency")
            EventHistoryTable.Columns.Add("FrequencyCode")
            EventHistoryTable.Columns.Add("FM_CODE")
            EventHistoryTable.Columns.Add("Route")
            EventHistoryTable.Columns.Add("RouteCode")
            EventHistoryTable.Columns.Add("Time")
            EventHistoryTable.Columns.Add("Remarks")
            EventHistoryTable.Columns.Add("RMCode")
            EventHistoryTable.Columns.Add("Period")
            EventHistoryTable.Columns.Add("Total_Qty")
            EventHistoryTable.Columns.Add("Status")
            EventHistoryTable.Columns.Add("PeriodType")
            EventHistoryTable.Columns.Add("PeriodTypeDesc")
            EventHistoryTable.Columns.Add("Billed")
            EventHistoryTable.Columns.Add("Cancelled")
            EventHistoryTable.Columns.Add("VSC_SLNO")
            EventHistoryTable.Columns.Add("MedicineDrugCode")
            EventHistoryTable.Columns.Add("ROA_CODE")
            EventHistoryTable.Columns.Add("DosageQty")
            EventHistoryTable.Columns.Add("FullMedicineName")
            EventHistoryTable.Columns.Add("MRP")
            EventHistoryTable.Columns.Add("TotalValue", System.Type.GetType("System.Double"))
            EventHistoryTable.Columns.Add("Saved")
            EventHistoryTable.Columns.Add("Removed")
            EventHistoryTable.Columns.Add("ItemSlno")
            EventHistoryTable.Columns.Add("PharmacyCode")
            EventHistoryTable.Columns.Add("RequestPriority")
            EventHistoryTable.Columns.Add("SendRequest")
            EventHistoryTable.Columns.Add("ExternalMedicine")
            EventHistoryTable.Columns.Add("ExternalMedicineCode")
            EventHistoryTable.Columns.Add("OnceOnly")
            EventHistoryTable.Columns.Add("Mark")
            EventHistoryTable.Columns.Add("ISCONSUMABLE")
            EventHistoryTable.Columns.Add("PrescDate")
            EventHistoryTable.Columns.Add("Favourite")
            EventHistoryTable.Columns.Add("catgalias")
            EventHistoryTable.Columns.Add("AutoTimeChange")
            EventHistoryTable.Columns.Add("changeqty")
            EventHistoryTable.Columns.Add("multidosageqty")
            EventHistoryTable.Columns.Add("MultipleFreq")
            EventHistoryTable.Columns.Add("MultiDosage")
            EventHistoryTable.Columns.Add("doctorname")
            EventHistoryTable.Columns.Add("ControlledDrug")
            EventHistoryTable.Columns.Add("INTMEDSTATUS")
            EventHistoryTable.Columns.Add("IMC_STATUS")
            EventHistoryTable.Columns.Add("IMD_PRESCENDDATE")
            EventHistoryTable.Columns.Add("IMD_PRESCSTARTDATE")
            EventHistoryTable.Columns.Add("RemoveReason")
            EventHistoryTable.Columns.Add("IMC_DISCONTINUEDREASON")
            EventHistoryTable.Columns.Add("IMC_DISCONTINUEDBY")
            EventHistoryTable.Columns.Add("Mod")
            EventHistoryTable.Columns.Add("USERNAME")
            EventHistoryTable.Columns.Add("opn_key")
            EventHistoryTable.Columns.Add("IMD_DISCONTINUEDDATE")
            ' Each buffered row becomes one output row, and each iteration runs two extra queries,
            ' so the number of database round trips grows with the number of prescriptions.
            For Each Sampledrugitem As DataRow In LoadSampleEventHistory.Rows
                Dim DatarowEventHist As DataRow = EventHistoryTable.NewRow()
                rownumber = rownumber + 1
                ' Output Slno is the 1-based position in date-descending order, not the stored
                ' VSN_ORDER.
                DatarowEventHist("Slno") = rownumber
                DatarowEventHist("GenericName") = Sampledrugitem.Item("GenericName")
                DatarowEventHist("GenericCode") = Sampledrugitem.Item("GenericCode")
                DatarowEventHist("MedicineName") = Sampledrugitem.Item("MedicineName")
                DatarowEventHist("ItemCode") = Sampledrugitem.Item("ItemCode")
                DatarowEventHist("Strength") = Sampledrugitem.Item("Strength")
                DatarowEventHist("Catagory") = Sampledrugitem.Item("CATAGORY")
                ' A null dosage becomes an empty string; otherwise Val parses the leading number,
                ' so a stored 0.50 is written as "0.5".
                If IsDBNull(Sampledrugitem.Item("Dosage")) Then
                    DatarowEventHist("Dosage") = ""
                Else
                    DatarowEventHist("Dosage") = Val(Sampledrugitem.Item("Dosage"))
                End If
                DatarowEventHist("UOM") = Sampledrugitem.Item("UOM")
                DatarowEventHist("UOMCode") = Sampledrugitem.Item("UOMCode")
                DatarowEventHist("Frequency") = Sampledrugitem.Item("Frequency")
                DatarowEventHist("FrequencyCode") = Sampledrugitem.Item("FrequencyCode")
                DatarowEventHist("FM_CODE") = Sampledrugitem.Item("FM_CODE")
                DatarowEventHist("Route") = Sampledrugitem.Item("Route")
                DatarowEventHist("RouteCode") = Sampledrugitem.Item("RouteCode")

                DatarowEventHist("Remarks") = Sampledrugitem.Item("Remarks")
                DatarowEventHist("RMCode") = Sampledrugitem.Item("RM_Code")
                DatarowEventHist("Period") = Sampledrugitem.Item("Period")
                DatarowEventHist("Total_Qty") = Sampledrugitem.Item("Total_Qty")
                DatarowEventHist("PeriodType") = Sampledrugitem.Item("PeriodType")
                DatarowEventHist("PeriodTypeDesc") = Sampledrugitem.Item("PeriodTypeDesc")
                DatarowEventHist("VSC_SLNO") = Sampledrugitem.Item("VSC_SLNO")
                DatarowEventHist("MedicineDrugCode") = Sampledrugitem.Item("MedicineDrugCode")
                DatarowEventHist("ROA_CODE") = Sampledrugitem.Item("ROA_CODE")
                DatarowEventHist("DosageQty") = Sampledrugitem.Item("DosageQty")
                DatarowEventHist("FullMedicineName") = Sampledrugitem.Item("FullMedicineName")
                DatarowEventHist("MRP") = Sampledrugitem.Item("MRP")
                DatarowEventHist("ItemSlno") = Sampledrugitem.Item("Slno")
                DatarowEventHist("PharmacyCode") = Sampledrugitem.Item("PH_CODE")
                ' SendRequest arrives already defaulted to 'N' by nvl, so only 'Y' maps to "True"
                ' and everything else to "False".
                If Sampledrugitem.Item("SendRequest") = "Y" Then
                    DatarowEventHist("SendRequest") = "True"
                Else
                    DatarowEventHist("SendRequest") = "False"
                End If

                DatarowEventHist("ExternalMedicine") = Sampledrugitem.Item("ExternalMedicine")
                DatarowEventHist("ExternalMedicineCode") = Sampledrugitem.Item("ExternalMedicineCode")
                ' TotalValue is MRP times Total_Qty with a null quantity counted as 0; for example
                ' MRP 12.5 and Total_Qty 4 give 50, and a null quantity gives 0.
                DatarowEventHist("TotalValue") = (Sampledrugitem.Item("MRP") * If(IsDBNull(Sampledrugitem.Item("Total_Qty")), 0, Sampledrugitem.Item("Total_Qty")))
                DatarowEventHist("catgalias") = Sampledrugitem.Item("catgalias")
                DatarowEventHist("Time") = Sampledrugitem.Item("TIME")
                ' A null status becomes an empty string so the output never holds DBNull here.
                If Not IsDBNull(Sampledrugitem.Item("STATUS")) Then
                    DatarowEventHist("Status") = Sampledrugitem.Item("STATUS")
                Else
                    DatarowEventHist("Status") = ""
                End If
                DatarowEventHist("OnceOnly") = Sampledrugitem.Item("OnceOnly")
                DatarowEventHist("PrescDate") = Sampledrugitem.Item("PrescDate")
                DatarowEventHist("ISCONSUMABLE") = Sampledrugitem.Item("ISCONSUMABLE")
                DatarowEventHist("INTMEDSTATUS") = Sampledrugitem.Item("INTMEDSTATUS")
                DatarowEventHist("IMC_STATUS") = Sampledrugitem.Item("IMC_STATUS")
                DatarowEventHist("IMD_PRESCENDDATE") = Sampledrugitem.Item("IMD_PRESCENDDATE")
                DatarowEventHist("RemoveReason") = Sampledrugitem.Item("RemoveReason")
                DatarowEventHist("IMD_PRESCSTARTDATE") = Sampledrugitem.Item("IMD_PRESCSTARTDATE")
                DatarowEventHist("IMC_DISCONTINUEDREASON") = Sampledrugitem.Item("IMC_DISCONTINUEDREASON")
                DatarowEventHist("IMC_DISCONTINUEDBY") = Sampledrugitem.Item("IMC_DISCONTINUEDBY")
                DatarowEventHist("IMD_DISCONTINUEDDATE") = Sampledrugitem.Item("IMD_DISCONTINUEDDATE")
                DatarowEventHist("USERNAME") = Sampledrugitem.Item("USERNAME")
                DatarowEventHist("opn_key") = Sampledrugitem.Item("opn_key")
                ' Looks up drug requests for this item and IP number; select positions matter
                ' below: 1 is sale quantity, 2 cancel quantity, 3 priority, with nulls defaulted
                ' to 0, 0 and 'L'.
                Fetchstring = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                Fetchstring = Fetchstring & " where A.DR_SLNO=B.DR_SLNO AND IT_CODE=? "
                Fetchstring = Fetchstring & "and A.IP_NO =? "
                MyCommand.CommandText = Fetchstring
                MyCommand.Parameters.Clear()
                ' Parameters are added in the same order as the ? markers: item code first, then
                ' the row's VSC_SLNO as IP number.
                MyCommand.Parameters.AddWithValue("ItemCode", Convert.ToString(Sampledrugitem.Item("ItemCode")))
                MyCommand.Parameters.AddWithValue("IPNo", Convert.ToString(Sampledrugitem.Item("VSC_SLNO")))
                Using FetchReader As OleDbDataReader = MyCommand.ExecuteReader()
                    ' Only the first returned request row is read; with no ORDER BY the query does
                    ' not fix which row that is when several exist.
                    If FetchReader.HasRows = True Then
                        FetchReader.Read()
                        ' Any positive sale quantity marks the row Billed 1; zero, the nvl
                        ' default, gives 0.
                        If FetchReader.GetValue(1) > 0 Then
                            DatarowEventHist("Billed") = 1
                        Else
                            DatarowEventHist("Billed") = 0
                        End If
                        If FetchReader.GetValue(2) > 0 Then
                            DatarowEventHist("Cancelled") = 1
                        Else
                            DatarowEventHist("Cancelled") = 0
                        End If
                        ' RequestPriority is set only when a request exists; otherwise it stays
                        ' DBNull in the output row.
                        DatarowEventHist("RequestPriority") = FetchReader.GetString(3)
                        ' Mark reflects whether any request row was found: "True" here and "False"
                        ' in the else branch.
                        DatarowEventHist("Mark") = "True"
                    Else
                        DatarowEventHist("Billed") = 0
                        DatarowEventHist("Cancelled") = 0
                        DatarowEventHist("Mark") = "False"
                    End If
                End Using
                ' Counts inpatient favourite entries (consult_type 'I') for this prescribing
                ' doctor and item.
                Fetchstring = "select count(*) from drmedicine where do_code=? "
                Fetchstring = Fetchstring & " AND IT_CODE=? and consult_type='I'"
                MyCommand.CommandText = Fetchstring
                MyCommand.Parameters.Clear()
                MyCommand.Parameters.AddWithValue("DoCode", Convert.ToString(Sampledrugitem.Item("DO_CODE")))
                MyCommand.Parameters.AddWithValue("ItemCode", Convert.ToString(Sampledrugitem.Item("ItemCode")))
                ' The count returned as Object is converted implicitly to Integer; any non-zero
                ' count marks the medicine as a favourite "Y".
                Dim Favourite As Integer = MyCommand.ExecuteScalar
                If Favourite = 0 Then
                    DatarowEventHist("Favourite") = "N"
                Else
                    DatarowEventHist("Favourite") = "Y"
                End If
                ' Every loaded row is flagged Saved 1 and Removed 0.
                DatarowEventHist("Saved") = 1
                DatarowEventHist("Removed") = 0
                DatarowEventHist("AutoTimeChange") = Sampledrugitem.Item("AutoTimeChange")
                DatarowEventHist("changeqty") = Sampledrugitem.Item("changeqty")
                DatarowEventHist("multidosageqty") = Sampledrugitem.Item("multidosageqty")
                DatarowEventHist("MultipleFreq") = Sampledrugitem.Item("MultipleFreq")
                DatarowEventHist("MultiDosage") = Sampledrugitem.Item("MultiDosage")
                DatarowEventHist("doctorname") = Sampledrugitem.Item("doctorname")
                DatarowEventHist("ControlledDrug") = Sampledrugitem.Item("ControlledDrug")
                DatarowEventHist("Mod") = Sampledrugitem.Item("Mod")
                EventHistoryTable.Rows.Add(DatarowEventHist)
            Next
            ' The connection is closed on success before returning; the Finally block disposes it
            ' on both paths.
            MyConnection.Close()
            Return EventHistoryTable
        Catch ex As Exception
            ' Logs the class name, method name, message and requesting URL, then rethrows with the
            ' original exception kept as InnerException so callers see both.
            MyObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load EventHistory", ex)
        Finally
            ' Runs after both the return and the rethrow, so the command and connection are
            ' released on every path.
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the qty stored in DosageMast for the given frequency code, using the same connection
    ''' settings, table prefix and error handling as LoadEventhistory.
    ''' </summary>
    Public Function GetDosageQty(ByVal FrequencyCode As Integer) As Double
        Dim MyObjAppSettings As New AppSettings
        Dim MyConnection As New OleDbConnection
        Dim MyCommand As New OleDbCommand
        Dim DblDosageQty As Double = 0
        Dim IntRows As Integer = 0
        Dim StrQuery As String = ""
        Try
            MyConnection.ConnectionString = MyObjAppSettings.GetConnectionString()
            MyConnection.Open()
            sClinicalUser = MyObjAppSettings.GetClinicalUser()
            MyCommand.Connection = MyConnection
            ' The integer code is written directly into the query text, so this query has no
            ' parameters to bind.
            StrQuery = "select qty from " & sClinicalUser & "dosagemast where ds_code=" & FrequencyCode & ""
            MyCommand.CommandText = StrQuery
            ' ExecuteScalar returns Nothing when no row matches, which converts to 0 here; a null
            ' qty in a matching row comes back as DBNull, fails the conversion and goes to the
            ' catch block.
            DblDosageQty = MyCommand.ExecuteScalar
            MyConnection.Close()
            Return DblDosageQty
        Catch ex As Exception
            ' Same logging as in LoadEventhistory, followed by a wrapped rethrow that keeps the
            ' original exception.
            MyObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to  Get DosageQty", ex)
        Finally
            MyCommand.Dispose()
            MyConnection.Dispose()
        End Try
    End Function

End Class
