' Loads and checks prescription data for the PrescriptionDAL class: medicine lines from the
' approval table for a visit, drug-allergy matches for a patient, earlier drug requests for the
' same item, and emergency medication orders. Each method builds a connection from AppSettings,
' refreshes the shared sClinicalUser prefix that some table names need, runs its SQL, reshapes the
' rows into a DataTable for the caller, and disposes the command and connection in Finally. Loaded
' tables are renumbered from 1, with the stored order kept in ItemSlno. On failure each method
' writes a log line that includes the current request's raw URL, then either throws a wrapping
' exception, returns False or returns Nothing, depending on the method.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient

Partial Public Class PrescriptionDAL

#Region "-> Load Pharmacy Approval /Rejected /Send Back "
    ''' <summary>
    ''' Returns one row per medicine line stored for the given OpnKey, with lookup descriptions
    ''' joined in. Each row also gets Billed, Cancelled and RequestPriority from a second query per
    ''' line against the pharmacy request tables. The result is empty when the key has no lines, and
    ''' any failure is logged and rethrown.
    ''' </summary>
    Public Function LoadApprovedPrescription(ByVal OpnKey As Long) As DataTable
        Dim objSettings As New AppSettings
        Dim objCon As New System.Data.OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim dtResult As New DataTable
        Dim slno As Integer = 0
        Dim sSQl As String = ""
        Try
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            ' sClinicalUser must be refreshed before the SQL is built, because its value is
            ' concatenated straight into the FROM clause as a prefix for two of the tables.
            sClinicalUser = objSettings.GetClinicalUser
            objCmd.Connection = objCon
            sSQl = "   SELECT A.VSN_ORDER Slno, "
            sSQl = sSQl + "         A.VSC_MEDICINE GenericName, "
            sSQl = sSQl + "         A.CM_CODE GenericCode, "
            sSQl = sSQl + "         A.BRAND_NAME MedicineName, "
            sSQl = sSQl + "         A.IT_CODE ItemCode, "
            sSQl = sSQl + "         A.VSC_STRENGTH Strength, "
            sSQl = sSQl + "         A.VSN_QTY Dosage, "
            sSQl = sSQl + "         C.UNC_ALIAS UOM, "
            sSQl = sSQl + "         C.UN_CODE UOMCode, "
            ' When no DosageMast row matches DS_CODE, the outer join leaves DSC_ALIAS null, and
            ' INSULINDOSAGE is shown as the frequency instead.
            sSQl = sSQl + "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
            sSQl = sSQl + "         A.DS_CODE FrequencyCode, "
            sSQl = sSQl + "         D.MR_DESC Route, "
            sSQl = sSQl + "         A.mr_code RouteCode, "
            sSQl = sSQl + "         A.REMARKS Remarks, "
            sSQl = sSQl + "         A.VSN_DAYS Period, "
            sSQl = sSQl + "         A.VSN_NUMBER Total_Qty, "
            sSQl = sSQl + "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
            ' A null PERIOD_TYPE gives PeriodType 'D' through NVL. DECODE also falls back to
            ' 'Days' for a null or unlisted code, so 'W' gives 'Weeks' while 'X' gives 'Days'.
            sSQl = sSQl + "         DECODE (A.PERIOD_TYPE, "
            sSQl = sSQl + "                 'H', 'Hours', "
            sSQl = sSQl + "                 'D', 'Days', "
            sSQl = sSQl + "                 'W', 'Weeks', "
            sSQl = sSQl + "                 'M', 'Months', "
            sSQl = sSQl + "                 'Y', 'Years', "
            sSQl = sSQl + "                 'T', 'To be continued', "
            sSQl = sSQl + "                 'Days') "
            sSQl = sSQl + "            PeriodTypeDesc, "
            ' Billed and MRP are selected as the constant 0. Billed is ignored below and
            ' recomputed from the sales tables.
            sSQl = sSQl + "         0 Billed, "
            sSQl = sSQl + "         A.VSC_SLNO, "
            sSQl = sSQl + "         E.ITC_DRGCODE MedicineDrugCode, "
            sSQl = sSQl + "         D.ROA_CODE ROA_CODE, "
            sSQl = sSQl + "         B.QTY DosageQty, A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')'  FullMedicineName,0 MRP,"
            ' ExternalMedicine is 'Y' exactly when EMN_CODE is not null, and a null ONLINEYESNO
            ' reads as 'N' in SendRequest.
            sSQl = sSQl + "         A.PH_CODE,nvl(A.ONLINEYESNO,'N') SendRequest,decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,initcap(doctor.Doc_Name) ApprovedDrname "
            sSQl = sSQl + "    FROM " & sClinicalUser & "opmedicine_approval A, "
            sSQl = sSQl + "         " & sClinicalUser & "DosageMast B, "
            sSQl = sSQl + "         uom C, "
            sSQl = sSQl + "         MedRoute D, "
            sSQl = sSQl + "         meddesc E,doctor "
            sSQl = sSQl + "   WHERE     A.opn_key =  " & OpnKey
            ' The (+) outer joins keep an approval line even when its meddesc, dosage, unit or
            ' route row is missing, and those columns come back null. The doctor join has no (+),
            ' so a line whose DO_CODE has no doctor row is not returned.
            sSQl = sSQl + "         AND A.CM_CODE = E.CM_CODE(+) "
            sSQl = sSQl + "         AND A.IT_CODE= E.IT_CODE(+) "
            sSQl = sSQl + "         AND A.DS_CODE = B.DS_CODE(+) "
            sSQl = sSQl + "         AND A.UN_CODE = C.UN_CODE(+) "
            sSQl = sSQl + "         AND A.MR_CODE = D.MR_CODE(+) "
            sSQl = sSQl + "         AND A.DO_CODE = doctor.Do_Code "
            ' This ordering fixes the sequence that the loop below uses to renumber Slno.
            sSQl = sSQl + "ORDER BY A.VSN_ORDER "

            objCmd.CommandText = sSQl
            Using objDtrd As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objDtrd)
            End Using

            ' Columns added without a type hold strings, and only TotalValue is typed Double.
            ' Cancelled, Saved, Removed, ItemSlno, PharmacyCode and RequestPriority have no
            ' same-named query column and are filled in the loop.
            dtResult.Columns.Add("Slno")
            dtResult.Columns.Add("GenericName")
            dtResult.Columns.Add("GenericCode")
            dtResult.Columns.Add("MedicineName")
            dtResult.Columns.Add("ItemCode")
            dtResult.Columns.Add("Strength")
            dtResult.Columns.Add("Dosage")
            dtResult.Columns.Add("UOM")
            dtResult.Columns.Add("UOMCode")
            dtResult.Columns.Add("Frequency")
            dtResult.Columns.Add("FrequencyCode")
            dtResult.Columns.Add("Route")
            dtResult.Columns.Add("RouteCode")
            dtResult.Columns.Add("Remarks")
            dtResult.Columns.Add("Period")
            dtResult.Columns.Add("Total_Qty")
            dtResult.Columns.Add("PeriodType")
            dtResult.Columns.Add("PeriodTypeDesc")
            dtResult.Columns.Add("Billed")
            dtResult.Columns.Add("Cancelled")
            dtResult.Columns.Add("VSC_SLNO")
            dtResult.Columns.Add("MedicineDrugCode")
            dtResult.Columns.Add("ROA_CODE")
            dtResult.Columns.Add("DosageQty")
            dtResult.Columns.Add("FullMedicineName")
            dtResult.Columns.Add("MRP")
            dtResult.Columns.Add("TotalValue", Type.GetType("System.Double"))
            dtResult.Columns.Add("Saved")
            dtResult.Columns.Add("Removed")
            dtResult.Columns.Add("ItemSlno")
            dtResult.Columns.Add("PharmacyCode")
            dtResult.Columns.Add("RequestPriority")
            dtResult.Columns.Add("SendRequest")
            dtResult.Columns.Add("ExternalMedicine")
            dtResult.Columns.Add("ExternalMedicineCode")
            dtResult.Columns.Add("ApprovedDrname")
            For Each dr As DataRow In dt.Rows
                Dim dro As DataRow = dtResult.NewRow
                ' Slno is renumbered from 1 in query order, so stored orders 3, 7 and 9 become 1,
                ' 2 and 3. The stored VSN_ORDER is kept in ItemSlno and is also the key used in
                ' the sales lookup below.
                slno = slno + 1
                dro.Item("Slno") = slno
                dro.Item("GenericName") = dr.Item("GenericName")
                dro.Item("GenericCode") = dr.Item("GenericCode")
                dro.Item("MedicineName") = dr.Item("MedicineName")
                dro.Item("ItemCode") = dr.Item("ItemCode")
                dro.Item("Strength") = dr.Item("Strength")
                ' Val reads the leading numeric part of the value, so 2.5 stays 2.5. A null dosage
                ' becomes an empty string rather than 0.
                If IsDBNull(dr.Item("Dosage")) Then
                    dro.Item("Dosage") = ""
                Else
                    dro.Item("Dosage") = Val(dr.Item("Dosage"))
                End If
                dro.Item("UOM") = dr.Item("UOM")
                dro.Item("UOMCode") = dr.Item("UOMCode")
                dro.Item("Frequency") = dr.Item("Frequency")
                dro.Item("FrequencyCode") = dr.Item("FrequencyCode")
                dro.Item("Route") = dr.Item("Route")
                dro.Item("RouteCode") = dr.Item("RouteCode")
                dro.Item("Remarks") = dr.Item("Remarks")
                dro.Item("Period") = dr.Item("Period")
                dro.Item("Total_Qty") = dr.Item("Total_Qty")
                dro.Item("PeriodType") = dr.Item("PeriodType")
                dro.Item("PeriodTypeDesc") = dr.Item("PeriodTypeDesc")
                dro.Item("VSC_SLNO") = dr.Item("VSC_SLNO")
                dro.Item("MedicineDrugCode") = dr.Item("MedicineDrugCode")
                dro.Item("ROA_CODE") = dr.Item("ROA_CODE")
                dro.Item("DosageQty") = dr.Item("DosageQty")
                dro.Item("FullMedicineName") = dr.Item("FullMedicineName")
                dro.Item("MRP") = dr.Item("MRP")
                dro.Item("ItemSlno") = dr.Item("Slno")
                dro.Item("PharmacyCode") = dr.Item("PH_CODE")
                dro.Item("SendRequest") = dr.Item("SendRequest")
                dro.Item("ExternalMedicine") = dr.Item("ExternalMedicine")
                dro.Item("ExternalMedicineCode") = dr.Item("ExternalMedicineCode")
                dro.Item("ApprovedDrname") = dr.Item("ApprovedDrname")
                ' MRP arrives from the query as the constant 0, so for a Total_Qty of 10 this
                ' gives 0 * 10 = 0.
                dro.Item("TotalValue") = dr.Item("MRP") * dr.Item("Total_Qty")
                'Checks the pharmacy sales tables so that billed items can be shown in red
                sSQl = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                ' The request is matched by visit serial, by DRN_ORDER equal to the line's stored
                ' order (not the renumbered Slno), and by module 'PO'.
                sSQl = sSQl & " where A.DR_SLNO=B.DR_SLNO and A.VSC_SLNO ='" & dr.Item("VSC_SLNO") & "' and B.DRN_ORDER=" & dr.Item("Slno") & " AND A.DRC_MODULE='PO'"
                objCmd.CommandText = sSQl
                ' The Using block closes each reader before the next loop pass reuses objCmd on
                ' the same open connection.
                Using objDtrd As OleDbDataReader = objCmd.ExecuteReader()
                    If objDtrd.HasRows Then
                        ' Only the first matching request row is read. A sale quantity above zero
                        ' marks the line billed, so a DRN_SALEQTY of 2 gives Billed 1 and 0 gives
                        ' Billed 0. Cancelled follows the same rule with DRN_CANCELQTY.
                        objDtrd.Read()
                        If objDtrd.GetValue(1) > 0 Then
                            dro.Item("Billed") = 1
                        Else
                            dro.Item("Billed") = 0
                        End If
                        If objDtrd.GetValue(2) > 0 Then
                            dro.Item("Cancelled") = 1
                        Else
                            dro.Item("Cancelled") = 0
                        End If
                        ' A null DRC_PRIORITY becomes 'L'. When there is no request row,
                        ' RequestPriority stays unset and both flags are 0.
                        dro.Item("RequestPriority") = objDtrd.GetString(3)
                    Else
                        dro.Item("Billed") = 0
                        dro.Item("Cancelled") = 0
                    End If
                End Using

                ' Every row loaded here is marked as already saved and not removed.
                dro.Item("Saved") = 1
                dro.Item("Removed") = 0
                dtResult.Rows.Add(dro)
            Next
            ' Closing here does not replace the Finally block, which still disposes the command
            ' and connection after the Return.
            objCon.Close()
            Return dtResult
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers see both this message
            ' and the database error.
            Throw New Exception("Failed to Load LoadPrescriptions", ex)
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
#End Region


#Region "-> Validate Medicine Prescription"
    ''' <summary>
    ''' Returns True when the patient has no drug allergy ('D') that matches the medicine, and False
    ''' when any allergy row matches or when the check itself fails. DoCode and VistSlno are
    ''' accepted but are not used in the query.
    ''' </summary>
    Public Function ValidatePrescribtion(ByVal PatientNo As String, ByVal GenericCode As String, ByVal ItemCode As String, Optional ByVal DoCode As String = "", Optional ByVal VistSlno As String = "", Optional ByVal ExtGenCode As String = "", Optional ByVal ExtMedicineCode As String = "", Optional ByVal ExtMed As Boolean = False) As Boolean
        Dim objSettings As New AppSettings
        Dim objCon As New System.Data.OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = objSettings.GetClinicalUser
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            sSQL = "  SELECT PT_NO PatientNo,  "
            sSQL = sSQL & "       CM_CODE GenericCode,  "
            sSQL = sSQL & "       IT_CODE ItemCode,  "
            sSQL = sSQL & "       MEDDESC MedicineItem "
            sSQL = sSQL & "  FROM " & sClinicalUser & "PATIENTALLERGIES  "
            ' OleDb binds '?' placeholders by position, not by name, so the AddWithValue calls
            ' must stay in the same order as the placeholders in the final SQL. A Nothing argument
            ' is sent as an empty string.
            sSQL = sSQL & "where  PT_NO=?  "
            objCmd.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))
            sSQL = sSQL & " AND ALLERGYTYPE='D' AND "
            ' External medicines are matched on the external generic code or external medicine
            ' code. The internal CM_CODE and IT_CODE columns are not checked in that case.
            If ExtMed Then
                sSQL = sSQL & "(EMC_GEN_CODE=? OR EMN_CODE=?)  "
                objCmd.Parameters.AddWithValue("ExtGenCode", If(ExtGenCode, ""))
                objCmd.Parameters.AddWithValue("ExtMedicineCode", If(ExtMedicineCode, ""))
            Else
                sSQL = sSQL & "(CM_CODE=? OR IT_CODE=?"
                ' The combination subquery also matches allergies recorded against any GE_CODE
                ' linked to this generic in medcombdetl. GenericCode is therefore bound twice,
                ' once for each of its two placeholders.
                sSQL = sSQL & " OR GE_CODE in (select GE_CODE from medcombdetl where CM_CODE=?))"
                objCmd.Parameters.AddWithValue("GenericCode", If(GenericCode, ""))
                objCmd.Parameters.AddWithValue("ItemCode", If(ItemCode, ""))
                objCmd.Parameters.AddWithValue("CombGenericCode", If(GenericCode, ""))
            End If
            sSQL = sSQL & "  "
            objCmd.CommandText = sSQL
            Using objDtrd As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objDtrd)
            End Using
            objCon.Close()
            ' For example, if the patient has one allergy row whose CM_CODE equals GenericCode,
            ' one row comes back and the medicine is rejected with False.
            If dt.Rows.Count > 0 Then
                ValidatePrescribtion = False
            Else
                ValidatePrescribtion = True
            End If

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Because a failure also returns False, callers cannot tell a database error apart
            ' from an allergy match.
            ValidatePrescribtion = False
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try

    End Function

#End Region

#Region "Check Medicine is already prescribed"
    'Used when adding a future medicine, to avoid a duplicate
    Public Function MedicineAlreadyPrescribed(ByVal PatientNo As String, ByVal ItemCode As String, Optional ByVal Pending As String = "Y") As DataTable
        ' Returns doctor name, BMC_SLNO and request date for each non-cancelled drug request that
        ' this patient has for the item. Callers decide from the row count whether a duplicate
        ' exists, and failures are logged and rethrown.
        Dim objSettings As New AppSettings
        Dim objCon As New System.Data.OleDb.OleDbConnection
        Dim objCmd As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim count As Integer = 0
        Dim sSQL As String = ""
        Try
            sClinicalUser = objSettings.GetClinicalUser
            objCon.ConnectionString = objSettings.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            sSQL = " SELECT  C.DOC_NAME,A.BMC_SLNO,A.DRD_DATE "
            sSQL = sSQL & " FROM PATDRGREQMST A,PATDRGREQDET B,DOCTOR C  "
            ' The ItemCode value is added before PatientNo because its '?' comes first in the SQL.
            sSQL = sSQL & " WHERE  B.IT_CODE=? AND A.DR_SLNO=B.DR_SLNO "
            objCmd.Parameters.AddWithValue("ItemCode", If(ItemCode, ""))
            sSQL = sSQL & " AND A.PT_NO=?  "
            objCmd.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))
            ' NVL makes a null DRC_CANCEL count as not cancelled, so only requests flagged 'C' are
            ' excluded.
            sSQL = sSQL & " AND C.DO_CODE=  A.DO_CODE and nvl(A.DRC_CANCEL,'N')<>'C' "
            ' The comparison is case-sensitive. Only "Y" limits the result to requests with no
            ' BMC_SLNO, and any other value, including "y", selects requests dated today.
            If Pending = "Y" Then
                sSQL = sSQL & " AND A.BMC_SLNO IS NULL "
            Else
                ' The date is formatted with the invariant culture so that the dd/MM/yyyy text
                ' always matches the TO_DATE mask. The range runs from 00:00:00 to 23:59:59 of the
                ' server's current day.
                sSQL = sSQL & " AND A.DRD_DATE between TO_DATE('" & Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
                sSQL = sSQL & " AND TO_DATE('" & Today.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            End If
            objCmd.CommandText = sSQL
            Using objDtrd As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objDtrd)
            End Using
            objCon.Close()
            ' With no matching request the table is empty but still has its three columns.
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load MedicineAlreadyExist", ex)
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
#End Region



#Region "-> Load given er medication "
    ''' <summary>
    ''' Returns emergency medication orders, either those not yet given (type "Y") or those already
    ''' given (any other type). They are selected by OpnKey, or by visit number and patient number
    ''' when OpnKey is empty. On failure the error is logged and Nothing is returned instead of an
    ''' exception.
    ''' </summary>
    Public Function LoadGivenERMedication(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim objCon As New System.Data.OracleClient.OracleConnection
        Dim objCmd As New System.Data.OracleClient.OracleCommand
        Dim dt As New DataTable
        Dim dtResult As New DataTable
        Dim slno As Integer = 0
        Dim sSQl As String = ""
        Try
            ' This method uses the OracleClient provider with a separate connection string from
            ' AppSettings, and its parameters are named ':' placeholders rather than positional
            ' '?'.
            objCon.ConnectionString = objSettings.GetConnectionStringForFunc()
            objCon.Open()
            sClinicalUser = objSettings.GetClinicalUser
            objCmd.Connection = objCon
            sSQl = "   SELECT A.VSN_ORDER SLNO, "
            sSQl = sSQl & "         A.VSN_QTY DOSAGE, "
            sSQl = sSQl & "         A.MR_CODE ROUTECODE, "
            sSQl = sSQl & "         D.MR_DESC ROUTE,  "
            sSQl = sSQl & "         A.REMARKS REMARKS, "
            sSQl = sSQl & "        to_char( A.EDT_DATE,'dd/mm/yyyy hh12:mi AM') as Time, "
            sSQl = sSQl & "         A.VSC_SLNO, "
            sSQl = sSQl & "         A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FULLMEDICINENAME, "
            sSQl = sSQl & "         A.ORDERBY, "
            sSQl = sSQl & "         A.CHECKEDBY, "
            sSQl = sSQl & "         A.GIVENBY, "
            sSQl = sSQl & "         TO_CHAR(A.GIVENTIME,'dd/mm/yyyy hh12:mi AM') AS GIVENTIME,TO_CHAR(A.EMD_DATE,'dd/mm/yyyy') As OrderDate, TO_CHAR(A.EMD_TIME,'hh12:mi AM') As OrderTime, A.MH_CODE Mhcode, "
            sSQl = sSQl & "         NVL(C.UNC_ALIAS,'') UOM, "
            sSQl = sSQl & "         NVL(C.UN_CODE,'') UOMCode "
            sSQl = sSQl & "    FROM " & sClinicalUser & "ERMEDICINE A,uom C,MEDROUTE D "
            ' type is trimmed and upper-cased before the comparison, so " y " also selects orders
            ' whose GIVENBY is null.
            If type.Trim.ToUpper = "Y" Then
                sSQl = sSQl & "   WHERE A.GIVENBY is null "
            Else
                sSQl = sSQl & "   WHERE  A.GIVENBY  is not null"
            End If
            ' A non-empty OpnKey takes priority, and visit and patient numbers are then ignored.
            ' If Nothing is passed for OpnKey or type, the property access throws inside Try and
            ' the method returns Nothing.
            If OpnKey.Length > 0 Then
                sSQl = sSQl & "  AND  A.OPN_KEY =:OpnKey"
                objCmd.Parameters.AddWithValue("OpnKey", OpnKey)
            Else
                sSQl = sSQl & "     AND A.VSC_SLNO    =:VstNo"
                objCmd.Parameters.AddWithValue("VstNo", If(VstNo, ""))
                sSQl = sSQl & "     AND A.PT_NO       =:PtNo"
                objCmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
            End If
            sSQl = sSQl & "   AND A.MR_CODE = D.MR_CODE(+)   "
            sSQl = sSQl & "   AND A.UN_CODE = C.UN_CODE(+)   "
            sSQl = sSQl & "    "
            ' Rows are ordered by OPN_KEY only, and Slno below is renumbered in that order.
            sSQl = sSQl & "ORDER BY A.OPN_KEY "

            objCmd.CommandText = sSQl
            Using objDtrd As OracleDataReader = objCmd.ExecuteReader()
                dt.Load(objDtrd)
            End Using

            ' UserCode is created here but no value is written to it in the loop.
            dtResult.Columns.Add("Slno")
            dtResult.Columns.Add("Dosage")
            dtResult.Columns.Add("Route")
            dtResult.Columns.Add("RouteCode")
            dtResult.Columns.Add("Remarks")
            dtResult.Columns.Add("VSC_SLNO")
            dtResult.Columns.Add("FullMedicineName")
            dtResult.Columns.Add("Saved")
            dtResult.Columns.Add("Removed")
            dtResult.Columns.Add("UserCode")
            dtResult.Columns.Add("ItemSlno")
            dtResult.Columns.Add("OrderBy")
            dtResult.Columns.Add("CheckedBy")
            dtResult.Columns.Add("GivenBy")
            dtResult.Columns.Add("GivenTime")
            dtResult.Columns.Add("OrderDate")
            dtResult.Columns.Add("OrderTime")
            dtResult.Columns.Add("Mhcode")
            For Each dr As DataRow In dt.Rows
                Dim dro As DataRow = dtResult.NewRow
                slno = slno + 1
                dro.Item("Slno") = slno
                ' The query aliases are upper case, for example DOSAGE. DataRow lookup falls back
                ' to a case-insensitive match, so "Dosage" still finds DOSAGE.
                If IsDBNull(dr.Item("Dosage")) Then
                    dro.Item("Dosage") = ""
                Else
                    dro.Item("Dosage") = Val(dr.Item("Dosage"))
                End If
                dro.Item("Route") = dr.Item("Route")
                dro.Item("RouteCode") = dr.Item("RouteCode")
                dro.Item("Remarks") = dr.Item("Remarks")
                dro.Item("VSC_SLNO") = dr.Item("VSC_SLNO")
                dro.Item("FullMedicineName") = dr.Item("FullMedicineName")
                dro.Item("Saved") = 1
                dro.Item("Removed") = 0
                dro.Item("ItemSlno") = dr.Item("Slno")
                dro.Item("OrderBy") = dr.Item("ORDERBY")
                dro.Item("CheckedBy") = dr.Item("CHECKEDBY")
                dro.Item("GivenBy") = dr.Item("GIVENBY")
                dro.Item("GivenTime") = dr.Item("GIVENTIME")
                dro.Item("OrderDate") = dr.Item("OrderDate")
                dro.Item("OrderTime") = dr.Item("OrderTime")
                dro.Item("Mhcode") = dr.Item("Mhcode")
                dtResult.Rows.Add(dro)
            Next
            objCon.Close()
            Return dtResult
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because this method reports failure that way instead
            ' of throwing.
            LoadGivenERMedication = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
#End Region


End Class
