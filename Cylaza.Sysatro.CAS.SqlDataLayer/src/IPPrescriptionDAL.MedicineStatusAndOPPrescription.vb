' Data-access routines for medicine prescriptions: the day number of an inpatient's current
' medicine course, the last 24 hours of a patient's outpatient prescriptions reshaped into a fixed
' table, and contra-indication rows for two generic codes. Each public method opens its own OleDb
' connection from AppSettings and reloads the shared sClinicalUser field before building SQL,
' because that value is prefixed to the clinical table names. Inputs go through positional "?"
' parameters, so each parameter list is cleared and refilled in the order of the placeholders.
' Failures are written to the log file with the current request's RawUrl.
Imports Cylaza.Sysatro.CAS.CoreEntities
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports System.Globalization

Partial Public Class IPPrescriptionDAL

    ''' <summary>
    ''' Returns the day number of a course of one item (matched on IT_CODE, or EMN_CODE when IT_CODE
    ''' is null) for a visit. The first day of the course is day 1, and 1 is also returned when no
    ''' start date is found. The result is a Double returned as Object, since the function declares
    ''' no return type.
    ''' </summary>
    Public Function GetMedicienStatusCount(ByVal IPNo As String, ByVal ItemCode As String, Optional ByVal OPN_Key As Integer = 0)
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim oClass As New ClassDbFunctions
        Dim strSQLQuery As String = ""

        Dim slMedStatus As Double = 0
        Dim intOpnkey As Integer = 0
        Dim tmpOPNKey As Integer = 0
        Dim ndate As Date
        Dim strdate As String
        Dim dtLogTime As New DataTable
        Try
            ' The connection must be open and sClinicalUser loaded before any query below, because
            ' every table name except DUAL is built from that prefix.
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = con

            ' NVL turns "no live row" into 0, so intOpnkey = 0 means the item has no row with
            ' ADV_STATUS other than 1 for this visit. IMC_STATUS is not filtered here, unlike the
            ' later queries.
            strSQLQuery = "SELECT NVL(MAX( OPN_KEY),0) OPNKEY "
            strSQLQuery = strSQLQuery & " FROM(" & sClinicalUser & "ipmedicinepresc)"
            strSQLQuery = strSQLQuery & " WHERE VSC_SLNO = ? AND nvl(IT_CODE,EMN_CODE) = ? AND ADV_STATUS <> 1"
            cmd.CommandText = strSQLQuery
            cmd.Parameters.Clear()
            ' A Nothing IPNo or ItemCode is sent as an empty string, which matches no row and
            ' leads to the default result of 1.
            cmd.Parameters.AddWithValue("?", If(IPNo, ""))
            cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
            intOpnkey = cmd.ExecuteScalar
            ' A caller passing the newest order key gets the start date of the order before it;
            ' any other key, including 0, gets the start date of the newest order (or of all rows
            ' when there is none).
            If OPN_Key <> 0 AndAlso OPN_Key = intOpnkey Then
                If intOpnkey = 0 Then
                    strSQLQuery = "SELECT nvl(to_char(MIN (IMD_PRESCSTARTDATE) ,'dd/MM/yyyy hh:mi:ss AM'),'N')VISITDATE FROM  " + sClinicalUser + "ipmedicinepresc"
                    strSQLQuery = strSQLQuery & " WHERE VSC_SLNO = ? AND "
                    strSQLQuery = strSQLQuery & " nvl(IT_CODE,EMN_CODE) = ? AND ADV_STATUS <>1 and nvl(IMC_STATUS,'Y')='Y' "
                    cmd.CommandText = strSQLQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(IPNo, ""))
                    cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                    strdate = cmd.ExecuteScalar
                Else
                    ' The order key just below intOpnkey is looked up, falling back to OPN_Key
                    ' itself when none exists. For example, with keys 5 and 9 and OPN_Key = 9,
                    ' this gives 5; with only key 9 it stays 9.
                    strSQLQuery = "SELECT nvl(max(opn_key)," & OPN_Key & ") FROM "
                    strSQLQuery = strSQLQuery & " " & sClinicalUser & "ipmedicinepresc WHERE VSC_SLNO = ?"
                    strSQLQuery = strSQLQuery & " AND nvl(IT_CODE,EMN_CODE) = ? AND ADV_STATUS <>1  and nvl(IMC_STATUS,'Y')='Y'"
                    strSQLQuery = strSQLQuery & " AND OPN_KEY< " & intOpnkey & ""

                    cmd.CommandText = strSQLQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(IPNo, ""))
                    cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                    intOpnkey = cmd.ExecuteScalar
                    ' MIN over the chosen order gives its earliest start date as 'dd/MM/yyyy
                    ' hh:mi:ss AM' text, or 'N' when no row qualifies (for example, when
                    ' IMC_STATUS is not 'Y').
                    strSQLQuery = "SELECT nvl(to_char(MIN (IMD_PRESCSTARTDATE) ,'dd/MM/yyyy hh:mi:ss AM'),'N')VISITDATE  FROM "
                    strSQLQuery = strSQLQuery & " " & sClinicalUser & "ipmedicinepresc WHERE VSC_SLNO = ?"
                    strSQLQuery = strSQLQuery & " AND nvl(IT_CODE,EMN_CODE) = ? AND ADV_STATUS <>1  and nvl(IMC_STATUS,'Y')='Y'"
                    strSQLQuery = strSQLQuery & " AND OPN_KEY= " & intOpnkey & ""
                    cmd.CommandText = strSQLQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(IPNo, ""))
                    cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                    strdate = cmd.ExecuteScalar
                End If

            Else
                ' With no order key, the start date is the earliest across every live row of the
                ' item for the visit.
                If intOpnkey = 0 Then
                    strSQLQuery = "SELECT nvl(to_char(MIN (IMD_PRESCSTARTDATE) ,'dd/MM/yyyy hh:mi:ss AM'),'N')VISITDATE FROM  " + sClinicalUser + "ipmedicinepresc"
                    strSQLQuery = strSQLQuery & " WHERE VSC_SLNO = ? AND "
                    strSQLQuery = strSQLQuery & " nvl(IT_CODE,EMN_CODE) = ? AND ADV_STATUS <>1  and nvl(IMC_STATUS,'Y')='Y'"
                    cmd.CommandText = strSQLQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(IPNo, ""))
                    cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                    strdate = cmd.ExecuteScalar
                Else
                    strSQLQuery = "SELECT nvl(to_char(MIN (IMD_PRESCSTARTDATE) ,'dd/MM/yyyy hh:mi:ss AM'),'N')VISITDATE  FROM "
                    strSQLQuery = strSQLQuery & " " & sClinicalUser & "ipmedicinepresc WHERE VSC_SLNO = ?"
                    strSQLQuery = strSQLQuery & " AND nvl(IT_CODE,EMN_CODE) = ? AND ADV_STATUS <>1  and nvl(IMC_STATUS,'Y')='Y'"
                    strSQLQuery = strSQLQuery & " AND OPN_KEY= " & intOpnkey & ""
                    cmd.CommandText = strSQLQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", If(IPNo, ""))
                    cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                    strdate = cmd.ExecuteScalar
                End If

            End If

            ' 'N' skips the date arithmetic, leaving slMedStatus at 0, so the method returns 1.
            If strdate <> "N" Then
                ' The .NET mask "dd/MM/yyyy hh:mm:ss tt" mirrors the to_char mask above, and ndate
                ' is then used as the parsed start date.
                oClass.ConvertToDate(strdate, ndate, "dd/MM/yyyy hh:mm:ss tt")
                ' The date is written with the invariant culture in a 24-hour form that the
                ' to_date mask reads back. Truncating both sides makes the difference whole days:
                ' a start at 23:50 yesterday gives 1 even just after midnight, so the method
                ' returns 2.
                strSQLQuery = "SELECT (TRUNC (SYSDATE) -trunc( to_date('" & ndate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'))) dCount"
                strSQLQuery = strSQLQuery & " FROM  DUAL"
                cmd.CommandText = strSQLQuery
                cmd.Parameters.Clear()
                slMedStatus = cmd.ExecuteScalar
            End If
            con.Close()
            ' Adding 1 makes the start day itself day 1; a course started 3 days ago returns 4.
            Return slMedStatus + 1

        Catch Ex As Exception
            ' The log entry records class, method, message and request URL, and the exception is
            ' then rethrown wrapped under the method name, so callers still see the failure.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Throw New System.Exception("GetMedicienStatusCount", Ex)
        Finally
            ' Disposal runs on both success and failure; disposing the connection also releases it
            ' if the Return path has already closed it.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Builds the table of the patient's outpatient prescriptions from visits in the last 24 hours.
    ''' Each row gets request, favourite and conversion flags from three per-row queries, and DoCode
    ''' is the doctor used for the favourite and conversion checks.
    ''' </summary>
    Public Function LoadOPPrescriptionForNS(ByVal PatientNo As String, ByVal DoCode As String)
        Dim objAppSettings As New AppSettings
        Dim tmpAppointvalue As String
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim oClass As New ClassDbFunctions
        Dim tmpAutoTimechange As String = ""
        Dim strQuery As String = ""
        Dim dtaddValue As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            ' load data
            cmd.Connection = con

            ' Each prescription row is labelled 'OP' and dated by the visit's date truncated to
            ' the day. Dosage, unit, route and item master data come from outer joins, so a
            ' missing master row leaves those columns null rather than dropping the prescription.
            dtaddValue = "  Select 'OP' Mod, trunc(to_date(G.vsd_date,'dd/mm/yy hh:mi:ss AM')) PrescDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
            dtaddValue = dtaddValue & " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName,A.VSC_SLNO visitNo,A.OPN_KEY, "
            dtaddValue = dtaddValue & " A.IT_CODE ItemCode, "
            dtaddValue = dtaddValue & " A.VSC_STRENGTH Strength, "
            dtaddValue = dtaddValue & " A.VSN_QTY Dosage, "
            dtaddValue = dtaddValue & " C.UNC_ALIAS UOM, "
            dtaddValue = dtaddValue & " C.UN_CODE UOMCode, "
            dtaddValue = dtaddValue & " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
            dtaddValue = dtaddValue & " A.DS_CODE FrequencyCode, "
            dtaddValue = dtaddValue & " D.MR_DESC Route, "
            dtaddValue = dtaddValue & " A.mr_code  RouteCode, "
            dtaddValue = dtaddValue & "  decode(nvl(A.BMC_SLNO,0),1,1,0) Billed,"
            dtaddValue = dtaddValue & " '1' Saved,"
            dtaddValue = dtaddValue & " B.FM_Code FM_CODE, "
            dtaddValue = dtaddValue & " A.REMARKS Remarks,A.RM_CODE, "
            dtaddValue = dtaddValue & " '2' Status, "
            dtaddValue = dtaddValue & " A.VSN_DAYS Period, "
            dtaddValue = dtaddValue & " E.ITC_CAT_TYPE Catagory,  DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE,"
            dtaddValue = dtaddValue & " A.VSN_NUMBER Total_Qty, "
            ' AutoTimeChange defaults to 'N' and changeqty to 0 when the prescription has no
            ' dosage-master row.
            dtaddValue = dtaddValue & " nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
            ' default save: capture the change quantity of the frequency
            dtaddValue = dtaddValue & "         nvl(B.QTY,0) changeqty , "

            dtaddValue = dtaddValue & " nvl(A.PERIOD_TYPE,'D') PeriodType, "
            dtaddValue = dtaddValue & "    A.vsc_catg catgalias,"
            dtaddValue = dtaddValue & " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc, "
            ' MRP is the price per issued unit: type 'N' uses the full MRP, 'B' divides by strip
            ' and pack, and any other type divides by strip only. For example, MRP 100, strip 10
            ' and pack 2 give 5 for 'B' and 10 otherwise, with null strip or pack treated as 1.
            dtaddValue = dtaddValue & "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1), nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1) ) MRP, "
            dtaddValue = dtaddValue & "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine , A.EMN_CODE ExternalMedicineCode,"
            dtaddValue = dtaddValue & "         A.OMN_MULTIDOSQTY multidosageqty, "
            dtaddValue = dtaddValue & "         decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            dtaddValue = dtaddValue & "         A.OMC_MULTIDOSAGE MultiDosage,A.DO_CODE,H.DOC_NAME "
            ' The consult, visit and doctor tables are inner-joined, so a prescription whose
            ' consult, visit or doctor row is missing is not returned.
            dtaddValue = dtaddValue & "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E," + sClinicalUser + " oppatientconsult F,visitmast G,DOCTOR H"
            dtaddValue = dtaddValue & " where A.opn_key=F.opn_key and A.pt_no=?"
            dtaddValue = dtaddValue & " and A.do_code=H.DO_CODE"
            dtaddValue = dtaddValue & " and A.DS_CODE=B.DS_CODE (+) "
            dtaddValue = dtaddValue & " and A.UN_CODE=C.UN_CODE(+) "
            dtaddValue = dtaddValue & " and A.MR_CODE=D.MR_CODE(+)  "
            dtaddValue = dtaddValue & " and A.IT_CODE=E.IT_CODE(+)  "
            ' External medicines are excluded, so ExternalMedicine is always 'N' in this result.
            dtaddValue = dtaddValue & " AND A.EMN_CODE IS NULL "
            ' vsd_date is stored as text and parsed with a two-digit-year mask. Multiplying the
            ' day difference by 24 turns it into hours, so only visits within the past 24 hours
            ' qualify.
            dtaddValue = dtaddValue & "   and ((sysdate-tO_date(G.vsd_date,'dd/mm/yy hh:mi:ss AM'))*24)<=24"
            dtaddValue = dtaddValue & "    AND G.VSC_SLNO=A.VSC_SLNO"
            dtaddValue = dtaddValue & " order by  A.VSN_ORDER "

            cmd.CommandText = dtaddValue
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            Using DR As OleDbDataReader = cmd.ExecuteReader
                dt.Load(DR)
            End Using

            ' Columns added by name alone are String typed; only TotalValue is numeric, so it can
            ' be summed or sorted as a number.
            dt2.Columns.Add("Mod")
            dt2.Columns.Add("Slno")
            dt2.Columns.Add("GenericName")
            dt2.Columns.Add("GenericCode")
            dt2.Columns.Add("MedicineName")
            dt2.Columns.Add("Catagory")
            dt2.Columns.Add("visitNo")
            dt2.Columns.Add("ItemCode")
            dt2.Columns.Add("Strength")
            dt2.Columns.Add("Dosage")
            dt2.Columns.Add("UOM")
            dt2.Columns.Add("UOMCode")
            dt2.Columns.Add("Frequency")
            dt2.Columns.Add("FrequencyCode")
            dt2.Columns.Add("FM_CODE")
            dt2.Columns.Add("Route")
            dt2.Columns.Add("RouteCode")
            dt2.Columns.Add("Time")
            dt2.Columns.Add("Remarks")
            dt2.Columns.Add("RMCode")
            dt2.Columns.Add("Period")
            dt2.Columns.Add("Total_Qty")
            dt2.Columns.Add("Status")
            dt2.Columns.Add("PeriodType")
            dt2.Columns.Add("PeriodTypeDesc")
            dt2.Columns.Add("Billed")
            dt2.Columns.Add("Cancelled")
            dt2.Columns.Add("MRP")
            dt2.Columns.Add("TotalValue", Type.GetType("System.Double"))
            dt2.Columns.Add("ItemSlno")
            dt2.Columns.Add("ExternalMedicine")
            dt2.Columns.Add("ExternalMedicineCode")
            dt2.Columns.Add("OnceOnly")
            dt2.Columns.Add("Mark")
            dt2.Columns.Add("PrescDate")
            dt2.Columns.Add("Favourite")
            dt2.Columns.Add("ISCONSUMABLE")
            dt2.Columns.Add("catgalias")
            dt2.Columns.Add("AutoTimechange")
            dt2.Columns.Add("changeqty")
            dt2.Columns.Add("multidosageqty")
            dt2.Columns.Add("MultipleFreq")
            dt2.Columns.Add("MultiDosage")
            dt2.Columns.Add("SendRequest")
            dt2.Columns.Add("opn_key")
            dt2.Columns.Add("DOCNAME")
            dt2.Columns.Add("Saved")

            Dim intCount As Integer = 0
            For Each dr As DataRow In dt.Rows
                Dim drNew As DataRow = dt2.NewRow
                intCount = intCount + 1
                ' Slno is renumbered 1, 2, 3 in result order, while ItemSlno keeps the
                ' prescription's own VSN_ORDER.
                drNew("Slno") = intCount
                drNew("Mod") = dr("Mod")
                drNew("GenericName") = dr("GenericName")
                drNew("GenericCode") = dr("GenericCode")
                drNew("MedicineName") = dr("MedicineName")
                drNew("ItemCode") = dr("ItemCode")
                drNew("Catagory") = dr("Catagory")
                drNew("Strength") = dr("Strength")
                ' Val parses the stored dosage as a number (for example "2.5" becomes 2.5), and a
                ' null dosage becomes an empty string.
                If IsDBNull(dr("Dosage")) = True Then
                    drNew("Dosage") = ""
                Else
                    drNew("Dosage") = Val(dr("Dosage"))
                End If
                drNew("UOM") = dr("UOM")
                drNew("UOMCode") = dr("UOMCode")
                drNew("Frequency") = dr("Frequency")
                drNew("FrequencyCode") = dr("FrequencyCode")
                drNew("FM_CODE") = dr("FM_CODE")
                drNew("Route") = dr("Route")
                drNew("RouteCode") = dr("RouteCode")
                drNew("Remarks") = dr("Remarks")
                drNew("RMCode") = dr("RM_CODE")
                drNew("Period") = dr("Period")
                drNew("Total_Qty") = dr("Total_Qty")
                drNew("PeriodType") = dr("PeriodType")
                drNew("PeriodTypeDesc") = dr("PeriodTypeDesc")
                drNew("visitNo") = dr("visitNo")
                drNew("ExternalMedicine") = dr("ExternalMedicine")
                drNew("MRP") = dr("MRP")
                drNew("ItemSlno") = dr("Slno")
                drNew("ExternalMedicineCode") = dr("ExternalMedicineCode")
                ' A null total quantity counts as 0, so an MRP of 2.5 with quantity 10 gives 25,
                ' and with no quantity gives 0.
                drNew("TotalValue") = dr("MRP") * If(IsDBNull(dr("Total_Qty")), 0, dr("Total_Qty"))
                drNew("ISCONSUMABLE") = dr("ISCONSUMABLE")
                drNew("catgalias") = dr("catgalias")
                ' Rows from this query carry Mod 'OP', so Time is the current clock time in
                ' 12-hour form.
                If dr("Mod") = "OP" Then
                    drNew("Time") = TimeOfDay.ToString("hh:mm tt")
                Else
                    drNew("Time") = dr("TIME")
                End If
                ' The query supplies the literal '2' as STATUS, so Status is copied as "2".
                If IsDBNull(dr("STATUS")) = False Then
                    drNew("Status") = dr("STATUS")
                Else
                    drNew("Dosage") = ""
                End If
                If dr("Mod") = "OP" Then
                    drNew("OnceOnly") = "False"
                Else
                    drNew("OnceOnly") = dr("OnceOnly")
                End If
                drNew("PrescDate") = dr("PrescDate")
                drNew("multidosageqty") = dr("multidosageqty")
                drNew("MultipleFreq") = dr("MultipleFreq")
                drNew("MultiDosage") = dr("MultiDosage")
                If drNew("Mod") = "OP" Then
                    drNew("SendRequest") = "False"
                Else
                    If dr("SendRequest") = "N" Then
                        drNew("SendRequest") = "False"
                    Else
                        drNew("SendRequest") = "True"
                    End If
                End If
                ' check whether the item has already been requested for the visit
                strQuery = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                strQuery = strQuery & " where A.DR_SLNO=B.DR_SLNO and A.IP_NO =? "
                strQuery = strQuery & " and IT_CODE=? "

                ' Each query reuses the same command, so clearing the parameters before adding the
                ' positional values keeps them aligned with the "?" placeholders. The visit number
                ' is matched against the request master's IP_NO.
                cmd.CommandText = strQuery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", dr("visitNo"))
                cmd.Parameters.AddWithValue("?", dr("ItemCode"))
                ' Only the first matching request row is read. Billed becomes 1 only when its
                ' DRC_MARK is 'Y', replacing the billed value from the prescription query, and
                ' Mark "True" records that a request exists.
                Using DR2 As OleDbDataReader = cmd.ExecuteReader
                    If DR2.HasRows Then
                        DR2.Read()
                        If DR2.GetValue(0) = "Y" Then
                            drNew("Billed") = 1
                        Else
                            drNew("Billed") = 0
                        End If
                        drNew("Mark") = "True"
                    Else
                        ' Cancelled is filled only when there is no request row, and is left empty
                        ' otherwise.
                        drNew("Billed") = 0
                        drNew("Cancelled") = 0
                        drNew("Mark") = "False"
                    End If
                End Using

                'check Favourite
                strQuery = "select count(*) from drmedicine where it_code=? and do_code=?"
                strQuery = strQuery & " and consult_type='I'"
                cmd.CommandText = strQuery
                cmd.Parameters.Clear()
                ' DBNull item codes become empty strings through ToString. DoCode is trimmed
                ' directly, so a Nothing DoCode raises an exception that the Catch logs and
                ' rethrows.
                cmd.Parameters.AddWithValue("?", dr("ItemCode").ToString.Trim)
                cmd.Parameters.AddWithValue("?", DoCode.Trim)
                Dim favfalg As Integer = cmd.ExecuteScalar
                If favfalg > 0 Then
                    drNew("Favourite") = "Y"
                Else
                    drNew("Favourite") = "N"
                End If
                drNew("AutoTimeChange") = dr("AutoTimeChange")
                drNew("changeqty") = dr("changeqty")
                drNew("opn_key") = dr("opn_key")
                drNew("DOCNAME") = dr("DOC_NAME")

                ' Saved is "true" when, within the same 24-hour window, the same doctor has an
                ' inpatient prescription row for this item marked IPC_CONVERT = 'Y'. This replaces
                ' the constant '1' the first query returned.
                strQuery = "select count(*) from " & sClinicalUser & " ipmedicinepresc where pt_no=?"
                strQuery = strQuery & " and  it_code=? and do_code=?"
                strQuery = strQuery & " and IPC_CONVERT='Y'"
                strQuery = strQuery & " AND ( (SYSDATE - TO_DATE (vsd_date, 'dd/mm/yy hh:mi:ss AM')) * 24) <=24 "
                cmd.CommandText = strQuery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
                cmd.Parameters.AddWithValue("?", dr("ItemCode"))
                cmd.Parameters.AddWithValue("?", If(DoCode, ""))
                Dim savedVal As Integer = 0
                savedVal = cmd.ExecuteScalar
                If savedVal > 0 Then
                    drNew("Saved") = "true"
                Else
                    drNew("Saved") = "false"
                End If

                dt2.Rows.Add(drNew)
            Next


            ' The connection stays open until Finally disposes it, after the table has been fully
            ' built.
            Return dt2
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            ' The rethrown message joins the fixed text directly to the inner message, and the
            ' original exception is kept as InnerException.
            Throw New System.Exception("Failed to Load PreviousPrescription" & Ex.Message, Ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active contra-indication rows (cmc_status 'Y') whose generic combination code is
    ''' either CMCode or MainCmcode, with descriptions for both sides of each pair.
    ''' </summary>
    Public Function LoadContraMedicines(ByVal CMCode As String, ByVal MainCmcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim tmpAppointvalue As String
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim ndate As Date
        Dim dtaddValue As String = ""
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sClinicalUser = objAppSettings.GetClinicalUser
            dtaddValue = "SELECT medcontrageneric.CONTRA_cmCODE,"
            dtaddValue = dtaddValue & "  medcontrageneric.cm_code MainContraCmCode,"
            dtaddValue = dtaddValue & "  medgencomb.cm_code,"
            dtaddValue = dtaddValue & "  medgencomb.CMC_DESC,"
            ' The scalar subquery looks up the description of the contra-indicated generic,
            ' returned as ContraGenDesc beside the main generic's CMC_DESC.
            dtaddValue = dtaddValue & "  (SELECT medgencomb.cmc_desc"
            dtaddValue = dtaddValue & "  FROM medgencomb"
            dtaddValue = dtaddValue & "   WHERE cm_code = CONTRA_cmCODE)ContraGenDesc"
            dtaddValue = dtaddValue & "  FROM medgencomb, medcontrageneric"
            dtaddValue = dtaddValue & "  WHERE medgencomb.cm_code = medcontrageneric.cm_code"
            dtaddValue = dtaddValue & "  AND medcontrageneric.cmc_status = 'Y'"
            ' Both codes fill one IN list, so passing the same code twice just returns that code's
            ' rows once, and a Nothing code becomes an empty string that matches nothing.
            dtaddValue = dtaddValue & "   AND medgencomb.cm_code IN (?,?) "
            cmd.CommandText = dtaddValue
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(CMCode, ""))
            cmd.Parameters.AddWithValue("?", If(MainCmcode, ""))
            Using DR As OleDbDataReader = cmd.ExecuteReader
                dt.Load(DR)
            End Using
            ' The reader is disposed by the Using block before the table is returned, and the
            ' table keeps the loaded rows.
            Return dt
        Catch Ex As Exception
            ' Unlike the other methods, the exception is only logged and not rethrown, so the
            ' function then ends without a Return and yields Nothing; callers get Nothing rather
            ' than an empty table on failure.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
        Finally
            ' Close and Dispose run on both the success and failure paths, after the return value
            ' has been set.
            con.Close()
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
