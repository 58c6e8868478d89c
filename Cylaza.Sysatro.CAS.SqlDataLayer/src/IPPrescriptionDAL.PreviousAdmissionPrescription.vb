' Loads the medicines recorded on an inpatient's discharge summaries and reshapes them into the
' DataTable used as a prescription grid. A single OLE DB connection and command are opened and
' reused for three kinds of query. The main query fetches the discharge medicines. Then, for each
' medicine, a drug-request lookup sets the billed, cancelled, priority and mark values, and a
' count query sets the favourite flag. GetMedicienStatusCount supplies a day number per row while
' the connection is still open. The class-level schema prefix sClinicalUser is read from settings
' here, before any SQL that embeds it is built.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web

Partial Public Class IPPrescriptionDAL

#Region "Variable Declaration"
#End Region
#Region "Load Previous Admission Prescription"
    ''' <summary>
    ''' Returns one output row per discharge medicine of the given IP number, in DSN_ORDER. Any
    ''' database failure is logged and rethrown wrapped in a new Exception. An unknown IP number
    ''' gives a table with all columns and no rows.
    ''' </summary>
    Public Function LoadPrevAdmisnPres(ByVal IPNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim ClsDbFunction As ClassDbFunctions
        Dim DrItems As DataRow
        ' Running counter that renumbers the rows 1, 2, 3 in query order, independent of the
        ' stored DSN_ORDER values.
        Dim ItemSlno As Integer = 0
        Dim TempDt As DataTable
        Dim Dt As DataTable
        Dim OleDbCmd As OleDbCommand
        Dim FavoriteCount As Integer
        Dim DayNo As Double
        Dim OleConn As New OleDbConnection
        OleDbCmd = New OleDbCommand
        TempDt = New DataTable
        Dt = New DataTable
        ClsDbFunction = New ClassDbFunctions
        Dim sSql As String = ""
        ' Everything inside this block shares OleConn and OleDbCmd, and the Finally block disposes
        ' them whether the load succeeds or fails.
        Try
            OleConn.ConnectionString = objAppSettings.GetConnectionString
            OleConn.Open()
            ' Must be assigned before the SQL text is built, because the prefix is concatenated
            ' straight into the table names below.
            sClinicalUser = objAppSettings.GetClinicalUser
            OleDbCmd.Connection = OleConn
            ' Several output values are SQL literals rather than stored data: opn_key 0, Mark and
            ' OnceOnly 'False', Status 2, Billed 0, MRP 0, and empty Time, catgalias and PH_CODE.
            sSql = "   SELECT DSN_ORDER Slno,F.DO_CODE,0 opn_key, "
            sSql = sSql + "         A.DSC_MEDICINE GenericName, "
            sSql = sSql + "         A.CM_CODE GenericCode, "
            sSql = sSql + "         A.BRAND_NAME MedicineName, "
            sSql = sSql + "         A.IT_CODE ItemCode, "
            sSql = sSql + "         A.DSC_STRENGTH Strength, "
            sSql = sSql + "         A.VSN_QTY Dosage, "
            ' The discharge time is turned into text with this mask so the per-row request lookup
            ' can turn it back with the same mask in TO_DATE.
            sSql = sSql + "     to_char(F.ipd_disc,'dd/MM/yyyy hh:mi:ss AM') PrescDate, "
            sSql = sSql + "      'False' Mark,"
            sSql = sSql + "       'False' OnceOnly, "
            sSql = sSql + "         C.UNC_ALIAS UOM, "
            sSql = sSql + "         C.UN_CODE UOMCode, "
            ' When no dosage-master row matches, the frequency text falls back to the insulin
            ' dosage column.
            sSql = sSql + "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
            sSql = sSql + "         A.DS_CODE FrequencyCode, "
            sSql = sSql + "         D.MR_DESC Route, "
            sSql = sSql + "         A.mr_code RouteCode, "
            sSql = sSql + "         A.REMARKS Remarks,A.DSN_RMCODE RM_Code, "
            sSql = sSql + "         A.DSN_DAYS Period, "
            sSql = sSql + "         2 as Status, "
            sSql = sSql + "       ''  Time, "
            sSql = sSql + "         A.DSN_NUMBER Total_Qty, "
            ' A null period type becomes 'D', and the DECODE maps the same codes to words, so 'W'
            ' gives Weeks and null or an unknown code gives Days.
            sSql = sSql + "         NVL (A.DSC_PERIODTYPE, 'D') PeriodType, "
            sSql = sSql + "         DECODE (A.DSC_PERIODTYPE, "
            sSql = sSql + "                 'H', 'Hours', "
            sSql = sSql + "                 'D', 'Days', "
            sSql = sSql + "                 'W', 'Weeks', "
            sSql = sSql + "                 'M', 'Months', "
            sSql = sSql + "                 'Y', 'Years', "
            sSql = sSql + "                 'Days') "
            sSql = sSql + "            PeriodTypeDesc, "
            sSql = sSql + "         0 Billed, "
            sSql = sSql + "         F.IP_NO, "
            sSql = sSql + "         nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
            sSql = sSql + "         nvl(B.QTY,0) changeqty , "
            sSql = sSql + "    '' catgalias,"
            sSql = sSql + "        DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,"
            sSql = sSql + "       E.ITC_DRGCODE MedicineDrugCode, "
            sSql = sSql + "         D.ROA_CODE ROA_CODE,B.FM_CODE,E.ITC_CAT_TYPE CATAGORY, "
            sSql = sSql + "         B.QTY DosageQty, A.DSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName, 0 MRP,"
            sSql = sSql + "         '' PH_CODE, nvl(A.DSC_ONLINEYESNO,'N') SendRequest,decode(A.DSC_EXTERNALMED,null,'N','Y') ExternalMedicine, A.DSN_EMNCODE ExternalMedicineCode,"
            sSql = sSql + " doctor.doc_name doctorname"
            ' The prefix is joined directly to the table name with no separator added, so any
            ' schema qualifier must carry its own.
            sSql = sSql + "    FROM " & sClinicalUser & "DISCHARGEMEDICINE A, "
            sSql = sSql + "         " & sClinicalUser & "DosageMast B, "
            sSql = sSql + "         uom C, "
            sSql = sSql + "         MedRoute D, "
            sSql = sSql + "         meddesc E, "
            sSql = sSql + "        doctor, " & sClinicalUser & " DISCHARGESUMMARY F"
            ' The (+) joins keep medicines that lack a dosage, unit, route or item-description
            ' row. The doctor join is a plain equality, so a medicine whose summary doctor has no
            ' doctor row is dropped.
            sSql = sSql + "           WHERE   F.IP_NO=? "
            sSql = sSql + "         AND F.DS_SLNO=A.DS_SLNO"
            sSql = sSql + "         AND A.CM_CODE = E.CM_CODE(+) "
            sSql = sSql + "         AND A.IT_CODE= E.IT_CODE(+) "
            sSql = sSql + "         AND A.DS_CODE = B.DS_CODE(+) "
            sSql = sSql + "         AND A.DSC_UNCODE = C.UN_CODE(+) "
            sSql = sSql + "         AND A.MR_CODE = D.MR_CODE(+) "
            sSql = sSql + "            and F.do_code=doctor.do_code "
            sSql = sSql + "ORDER BY A.DSN_ORDER "
            OleDbCmd.CommandText = sSql
            OleDbCmd.Parameters.Clear()
            ' OLE DB binds the ? placeholders by position, not by name. A Nothing IPNo is sent as
            ' an empty string instead of a null parameter.
            OleDbCmd.Parameters.AddWithValue("IP_NO", If(IPNo, ""))
            ' The reader is closed by the Using block before the loop starts, so the same command
            ' and connection are free for the per-row queries.
            Using OleDbReader As OleDbDataReader = OleDbCmd.ExecuteReader
                TempDt.Load(OleDbReader)
            End Using

            ' Columns added without a type default to String, so numeric values such as Slno,
            ' Billed or DayNo are stored as text; TotalValue is the only typed column.
            Dt.Columns.Add("Slno")
            Dt.Columns.Add("GenericName")
            Dt.Columns.Add("GenericCode")
            Dt.Columns.Add("MedicineName")
            Dt.Columns.Add("Catagory")
            Dt.Columns.Add("ItemCode")
            Dt.Columns.Add("Strength")
            Dt.Columns.Add("Dosage")
            Dt.Columns.Add("UOM")
            Dt.Columns.Add("UOMCode")
            Dt.Columns.Add("Frequency")
            Dt.Columns.Add("FrequencyCode")
            Dt.Columns.Add("FM_CODE")
            Dt.Columns.Add("Route")
            Dt.Columns.Add("RouteCode")
            Dt.Columns.Add("Time")
            Dt.Columns.Add("Remarks")
            Dt.Columns.Add("RMCode")
            Dt.Columns.Add("Period")
            Dt.Columns.Add("Total_Qty")
            Dt.Columns.Add("Status")
            Dt.Columns.Add("PeriodType")
            Dt.Columns.Add("PeriodTypeDesc")
            Dt.Columns.Add("Billed")
            Dt.Columns.Add("Cancelled")
            Dt.Columns.Add("VSC_SLNO")
            Dt.Columns.Add("MedicineDrugCode")
            Dt.Columns.Add("ROA_CODE")
            Dt.Columns.Add("DosageQty")
            Dt.Columns.Add("FullMedicineName")
            Dt.Columns.Add("MRP")
            Dt.Columns.Add("TotalValue", Type.GetType("System.Double"))
            Dt.Columns.Add("Saved")
            Dt.Columns.Add("Removed")
            Dt.Columns.Add("ItemSlno")
            Dt.Columns.Add("PharmacyCode")
            Dt.Columns.Add("RequestPriority")
            Dt.Columns.Add("SendRequest")
            Dt.Columns.Add("ExternalMedicine")
            Dt.Columns.Add("ExternalMedicineCode")
            Dt.Columns.Add("OnceOnly")
            Dt.Columns.Add("Mark")
            Dt.Columns.Add("ISCONSUMABLE")
            Dt.Columns.Add("PrescDate")
            Dt.Columns.Add("Favourite")
            Dt.Columns.Add("catgalias")
            Dt.Columns.Add("AutoTimeChange")
            Dt.Columns.Add("changeqty")
            Dt.Columns.Add("multidosageqty")
            Dt.Columns.Add("MultipleFreq")
            Dt.Columns.Add("MultiDosage")
            Dt.Columns.Add("Dr_slno")
            Dt.Columns.Add("DayNo")
            Dt.Columns.Add("DayNoDesc")
            Dt.Columns.Add("opnkey")
            Dt.Columns.Add("SaveAndEditted")
            Dt.Columns.Add("doctorname")
            For Each DrItem As DataRow In TempDt.Rows
                DrItems = Dt.NewRow
                ' For stored orders 5, 8 and 12, the rows get Slno 1, 2 and 3, while ItemSlno
                ' below keeps 5, 8 and 12.
                ItemSlno = ItemSlno + 1
                DrItems.Item("Slno") = ItemSlno
                DrItems.Item("GenericName") = DrItem.Item("GenericName")
                DrItems.Item("GenericCode") = DrItem.Item("GenericCode")
                DrItems.Item("MedicineName") = DrItem.Item("MedicineName")
                DrItems.Item("ItemCode") = DrItem.Item("ItemCode")
                DrItems.Item("Strength") = DrItem.Item("Strength")
                DrItems.Item("Catagory") = DrItem.Item("CATAGORY")
                ' Val reads the leading number of the stored text, so "2.5" gives 2.5 and "2 tabs"
                ' gives 2. A null dosage becomes an empty string.
                If IsDBNull(DrItem.Item("Dosage")) Then
                    DrItems.Item("Dosage") = ""
                Else
                    DrItems.Item("Dosage") = Val(DrItem.Item("Dosage"))
                End If
                DrItems.Item("UOM") = DrItem.Item("UOM")
                DrItems.Item("UOMCode") = DrItem.Item("UOMCode")
                DrItems.Item("Frequency") = DrItem.Item("Frequency")
                DrItems.Item("FrequencyCode") = DrItem.Item("FrequencyCode")
                DrItems.Item("FM_CODE") = DrItem.Item("FM_CODE")
                DrItems.Item("Route") = DrItem.Item("Route")
                DrItems.Item("RouteCode") = DrItem.Item("RouteCode")
                DrItems.Item("Remarks") = DrItem.Item("Remarks")
                DrItems.Item("RMCode") = DrItem.Item("RM_Code")
                DrItems.Item("Period") = DrItem.Item("Period")
                DrItems.Item("Total_Qty") = DrItem.Item("Total_Qty")
                DrItems.Item("PeriodType") = DrItem.Item("PeriodType")
                DrItems.Item("PeriodTypeDesc") = DrItem.Item("PeriodTypeDesc")
                ' VSC_SLNO holds the IP number and is reused below as the IP parameter for the
                ' request lookup and the day-count call.
                DrItems.Item("VSC_SLNO") = DrItem.Item("IP_NO")
                DrItems.Item("MedicineDrugCode") = DrItem.Item("MedicineDrugCode")
                DrItems.Item("ROA_CODE") = DrItem.Item("ROA_CODE")
                DrItems.Item("DosageQty") = DrItem.Item("DosageQty")
                DrItems.Item("FullMedicineName") = DrItem.Item("FullMedicineName")
                DrItems.Item("MRP") = DrItem.Item("MRP")
                DrItems.Item("ItemSlno") = DrItem.Item("Slno")
                DrItems.Item("PharmacyCode") = DrItem.Item("PH_CODE")
                ' The SQL already replaces a null with 'N', so this only maps 'Y' to "True" and
                ' every other value to "False".
                If DrItem.Item("SendRequest") = "Y" Then
                    DrItems.Item("SendRequest") = "True"
                Else
                    DrItems.Item("SendRequest") = "False"
                End If
                DrItems.Item("ExternalMedicine") = DrItem.Item("ExternalMedicine")
                DrItems.Item("ExternalMedicineCode") = DrItem.Item("ExternalMedicineCode")
                ' Because MRP is selected as the constant 0, this product is 0 for any numeric
                ' quantity.
                DrItems.Item("TotalValue") = DrItem.Item("MRP") * DrItem.Item("Total_Qty")
                DrItems.Item("catgalias") = DrItem.Item("catgalias")
                DrItems.Item("Time") = DrItem.Item("TIME")
                If Not IsDBNull(DrItem.Item("STATUS")) Then
                    DrItems.Item("Status") = DrItem.Item("STATUS")
                Else
                    DrItems.Item("Dosage") = ""
                End If
                DrItems.Item("OnceOnly") = DrItem.Item("OnceOnly")
                DrItems.Item("PrescDate") = DrItem.Item("PrescDate")

                DrItems.Item("ISCONSUMABLE") = DrItem.Item("ISCONSUMABLE")

                ' Looks up the pharmacy request raised for the same item, admission and exact
                ' date-time, to decide whether it was billed, cancelled or marked.
                sSql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "

                sSql = sSql + " where A.DR_SLNO=B.DR_SLNO AND IT_CODE=?"
                sSql = sSql + "and A.IP_NO =?"
                ' The date string comes from the main query's own mask, so this matches only
                ' requests dated to the same second as the discharge summary.
                sSql = sSql + "and A.DRD_DATE=TO_DATE(?,'dd/mm/yyyy hh:mi:ss AM')   "
                OleDbCmd.CommandText = sSql
                OleDbCmd.Parameters.Clear()
                ' Added in the same order as the three placeholders: item, IP number, date.
                OleDbCmd.Parameters.AddWithValue("IT_CODE", DrItem.Item("ItemCode"))
                OleDbCmd.Parameters.AddWithValue("IP_NO", DrItems.Item("VSC_SLNO"))
                OleDbCmd.Parameters.AddWithValue("DRD_DATE", DrItem.Item("PrescDate"))
                Using OleDbDR As OleDbDataReader = OleDbCmd.ExecuteReader
                    ' Only the first matching request row is read; any further matches are
                    ' ignored.
                    If OleDbDR.HasRows Then
                        OleDbDR.Read()

                        ' A sale quantity of 3 gives Billed 1, and 0 gives 0. The cancel quantity
                        ' is mapped the same way into Cancelled.
                        If OleDbDR.GetValue(1) > 0 Then
                            DrItems.Item("Billed") = 1
                        Else
                            DrItems.Item("Billed") = 0
                        End If
                        If OleDbDR.GetValue(2) > 0 Then
                            DrItems.Item("Cancelled") = 1
                        Else
                            DrItems.Item("Cancelled") = 0
                        End If

                        ' NVL makes the priority 'L' when none is stored. When no request exists,
                        ' RequestPriority is left unset.
                        DrItems.Item("RequestPriority") = OleDbDR.GetString(3)
                        DrItems.Item("Mark") = "True"
                    Else
                        DrItems.Item("Billed") = 0
                        DrItems.Item("Cancelled") = 0
                        DrItems.Item("Mark") = "False"
                    End If
                End Using
                ' Counts the doctor's saved inpatient medicines for this item; any nonzero count
                ' marks the row as a favourite.
                sSql = "select count(*) from drmedicine where do_code=?"
                sSql = sSql + " AND IT_CODE=? and consult_type='I'"
                OleDbCmd.CommandText = sSql
                OleDbCmd.Parameters.Clear()
                OleDbCmd.Parameters.AddWithValue("DO_CODE", DrItem.Item("DO_CODE"))
                OleDbCmd.Parameters.AddWithValue("IT_CODE", DrItem.Item("ItemCode"))
                FavoriteCount = OleDbCmd.ExecuteScalar
                If FavoriteCount = 0 Then
                    DrItems.Item("Favourite") = "N"
                Else
                    DrItems.Item("Favourite") = "Y"
                End If
                ' Rows loaded here are flagged as already saved and not removed, so the grid
                ' treats them as persisted entries.
                DrItems.Item("Saved") = 1
                DrItems.Item("Removed") = 0
                DrItems.Item("AutoTimeChange") = DrItem.Item("AutoTimeChange")
                DrItems.Item("changeqty") = DrItem.Item("changeqty")
                DrItems.Item("multidosageqty") = 0
                DrItems.Item("MultipleFreq") = "false"
                DrItems.Item("MultiDosage") = ""
                DrItems.Item("Dr_slno") = 0
                DrItems.Item("opnKey") = DrItem.Item("opn_key")

                ' The returned count becomes the day number, so a value of 3 displays as "Day 3".
                ' The opn key passed here is always the literal 0 from the main query.
                DayNo = GetMedicienStatusCount(DrItems.Item("VSC_SLNO"), DrItems.Item("ItemCode"), DrItems.Item("opnKey"))
                DrItems.Item("DayNo") = DayNo
                DrItems.Item("DayNoDesc") = "Day " & DrItems.Item("DayNo")

                DrItems.Item("SaveAndEditted") = "F"
                DrItems.Item("doctorname") = DrItem.Item("doctorname")

                Dt.Rows.Add(DrItems)
            Next
            ' Closes only on the success path; the Finally block still disposes the connection
            ' after an error.
            OleConn.Close()
            Return Dt
        Catch ex As Exception
            ' Logs the class name, method name, message and requested URL through AppSettings
            ' before the error is rethrown.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception, so callers can still see the
            ' database error.
            Throw New Exception("Failed to Load LoadPrevAdmisnPres", ex)
        Finally
            OleDbCmd.Dispose()
            OleConn.Dispose()
        End Try
    End Function

#End Region


End Class
