' Reads a patient's tele-advice entries, prescribed medicines, consultation advice and visits from
' an Oracle database over OleDb, and inserts new tele-advice entries. Every method follows the
' same path. It builds a fresh connection from AppSettings, reloads the clinical-user table prefix
' into the shared field, assembles SQL text with positional ? parameters, and loads the reader
' into a DataTable. Tables that carry the prefix are reached through it, while lookup tables such
' as DOCTOR and DEPARTMENT are named bare. Every catch block reads HttpContext.Current.Request,
' and two reads filter on the session hospital code, so the methods expect to run inside a web
' request; failures are logged and returned as Nothing or False rather than thrown.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Each public method sets everything it uses before using it, so the methods can be called on one
''' instance in any order.
''' </summary>
Public Class TeleAdviceNotesDAL
    ''' <summary>
    ''' Table-name prefix from AppSettings, rewritten at the start of every method and pasted
    ''' directly before table names with no separator, so the configured value must carry its own
    ''' trailing qualifier mark.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Returns the patient's tele-advice entries for the session hospital, newest entry first, with
    ''' doctor name, salutation and department attached. The optional dates default to
    ''' DateTime.MinValue, which the Nothing comparisons below treat as no bound, so either date can
    ''' be given alone for an open-ended range. Returns Nothing on any failure, which callers must
    ''' tell apart from an empty table.
    ''' </summary>
    Public Function GetPtTeleAdviceDt(ByVal PtNo As String, Optional ByVal FrmDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing) As DataTable
        Dim oSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim CommandText As String = ""

        Try
            OleDbConnection.ConnectionString = oSettings.GetConnectionString()
            OleDbConnection.Open()

            ' The prefix must be loaded before the SQL text is built, since it is pasted into the
            ' FROM clause below.
            sClinicalUser = oSettings.GetClinicalUser()

            OleDbCommand.Connection = OleDbConnection

            CommandText = " SELECT OPMEDICINE_ENTRY.OP_KEY, "
            CommandText += "       OPMEDICINE_ENTRY.PT_NO, "
            CommandText += "       OPMEDICINE_ENTRY.DO_CODE as DoCode, "
            CommandText += "       nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias, "
            CommandText += "       DOCTOR.DOC_NAME  as DocName,  "
            CommandText += "       DEPARTMENT.DP_CODE  as DeptCode,  "
            CommandText += "       DEPARTMENT.DPC_DESC  as DeptName,  "

            CommandText += "       OPMEDICINE_ENTRY.MEDICINE as MedDesc, "
            CommandText += "       OPMEDICINE_ENTRY.US_CODE, "
            CommandText += "       OPMEDICINE_ENTRY.ENT_TYPE, "
            ' Entry and call times come back as 12-hour text with an AM/PM marker, not as dates,
            ' so sorting the DataTable on them would compare strings; ordering is done in SQL on
            ' the raw ENT_DATE instead.
            CommandText += "       to_char(OPMEDICINE_ENTRY.ENT_DATE,'dd/MM/yyyy hh:mi:ss AM') as EntDate,        "
            CommandText += "       to_char(OPMEDICINE_ENTRY.CALL_DATE,'dd/MM/yyyy hh:mi:ss AM') as CallDate  "
            ' Only OPMEDICINE_ENTRY takes the prefix. DOCTOR is joined plainly, so an entry whose
            ' doctor code has no DOCTOR row is dropped, while the (+) joins keep entries whose
            ' doctor lacks a salutation, speciality or department, and a missing salutation shows
            ' as 'Dr'.
            CommandText += "  FROM " & Me.sClinicalUser & "OPMEDICINE_ENTRY,DOCTOR,SALUTATION,SPECIALITY,DEPARTMENT  "
            CommandText += "  WHERE DOCTOR.DO_CODE= OPMEDICINE_ENTRY.DO_CODE "
            CommandText += "  AND OPMEDICINE_ENTRY.PT_NO=? "
            CommandText += "  AND SALUTATION.SA_CODE(+)= DOCTOR.SA_CODE "
            CommandText += "  AND DOCTOR.SP_CODE= SPECIALITY.SP_CODE(+) "
            CommandText += "  AND SPECIALITY.DP_CODE= DEPARTMENT.DP_CODE(+) "
            CommandText += "  AND OPMEDICINE_ENTRY.TA_MHCODE = ? "
            ' The date bounds are written into the SQL as literals rather than parameters, so they
            ' add no ? marks and the two parameters below still bind to PT_NO and TA_MHCODE in
            ' that order. Both bounds compare only the day part of CALL_DATE and are inclusive: a
            ' ToDate at 09:00 still keeps a call made at 23:50 that day.
            If (FrmDate <> Nothing) Then
                CommandText += " AND trunc(OPMEDICINE_ENTRY.CALL_DATE) >= to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            If (ToDate <> Nothing) Then
                CommandText += " AND trunc(OPMEDICINE_ENTRY.CALL_DATE) <= to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            CommandText += "  ORDER BY OPMEDICINE_ENTRY.ENT_DATE DESC"

            OleDbCommand.CommandText = CommandText
            ' OleDb binds by position, not by name, so these values must be added in the same
            ' order as the ? marks. A null patient number or a missing HoCode session entry is
            ' sent as an empty string rather than DBNull.
            OleDbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            Using datareader As OleDbDataReader = OleDbCommand.ExecuteReader()
                ' Load consumes the whole reader before the Using block closes it, so the table is
                ' complete before the connection is closed.
                datatable.Load(datareader)
            End Using

            OleDbConnection.Close()
            Return datatable

        Catch ex As Exception
            ' Logs the method name, message and request URL through AppSettings, then returns
            ' Nothing; the Finally block still disposes the command and connection.
            oSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every medicine prescribed to the patient for the session hospital across all visits,
    ''' most recent visit first and in prescription order within a visit. The prescription table and
    ''' the dosage master take the clinical prefix; the other tables are read unprefixed.
    ''' </summary>
    Public Function GetAllPtPrescribedMedicineDt(ByVal PtNo As String) As DataTable
        Dim oSettings As New AppSettings
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim CommandText As String = ""

        Try
            OleDbConnection.ConnectionString = oSettings.GetConnectionString()
            OleDbConnection.Open()

            sClinicalUser = oSettings.GetClinicalUser()

            OleDbCommand.Connection = OleDbConnection

            ' Columns are aliased to the names callers read from the DataTable, so renaming an
            ' alias changes the returned schema.
            CommandText = " SELECT A.VSN_ORDER Slno, "
            CommandText += "         A.OPN_KEY AS OpnKey, "
            CommandText += "         to_char(V.vsd_date,'dd/MM/yyyy') AS VisitDate, "
            CommandText += "         A.DO_CODE, "
            CommandText += "         A.VSC_MEDICINE GenericName, "
            CommandText += "         A.CM_CODE GenericCode, "
            CommandText += "         A.BRAND_NAME MedicineName, "
            CommandText += "         A.IT_CODE ItemCode, "
            CommandText += "         A.VSC_STRENGTH Strength, "
            CommandText += "         A.VSN_QTY Dosage, "
            CommandText += "         A.OMN_MULTIDOSQTY multidosageqty, "
            ' MultipleFreq is the text 'true' or 'false', not a boolean: a null mark counts as 'N'
            ' and so yields 'false'.
            CommandText += "         DECODE (NVL (A.OMC_MULTIDOSMARK, 'N'), 'Y', 'true', 'false') "
            CommandText += "            MultipleFreq, "
            CommandText += "         A.OMC_MULTIDOSAGE MultiDosage, "
            CommandText += "         C.UNC_ALIAS UOM, "
            CommandText += "         C.UN_CODE UOMCode, "
            ' Frequency falls back to the free-text insulin dosage when the dosage code has no
            ' master row or no alias.
            CommandText += "         NVL (B.DSC_ALIAS, A.INSULINDOSAGE) Frequency, "
            CommandText += "         A.DS_CODE FrequencyCode, "
            CommandText += "         D.MR_DESC Route, "
            CommandText += "         A.mr_code RouteCode, "
            CommandText += "         A.REMARKS Remarks, "
            CommandText += "         A.VSN_DAYS Period, "
            CommandText += "         A.VSN_NUMBER Total_Qty, "
            ' A missing period type is reported as 'D'. The description maps H, D, W, M and Y and
            ' falls back to 'Days' for any other code, null included, so the code and description
            ' agree in the null case.
            CommandText += "         NVL (A.PERIOD_TYPE, 'D') PeriodType, "
            CommandText += "         DECODE (A.PERIOD_TYPE, "
            CommandText += "                 'H', 'Hours', "
            CommandText += "                 'D', 'Days', "
            CommandText += "                 'W', 'Weeks', "
            CommandText += "                 'M', 'Months', "
            CommandText += "                 'Y', 'Years', "
            CommandText += "                 'Days') "
            CommandText += "            PeriodTypeDesc, "
            ' Billed is always returned as the constant 0 by this query.
            CommandText += "         0 Billed, "
            CommandText += "         A.VSC_SLNO, "
            ' The drug code and the external flag both key on EMN_CODE. With no external code, the
            ' drug code comes from meddesc and ExternalMedicine is 'N'; otherwise it comes from
            ' EXTMEDICINE and the flag is 'Y'.
            CommandText += "         DECODE (A.EMN_CODE, NULL, E.ITC_DRGCODE, F.EMC_DRG_CODE) "
            CommandText += "            MedicineDrugCode, "
            CommandText += "         D.ROA_CODE ROA_CODE, "
            CommandText += "         B.QTY DosageQty, "
            ' Oracle's || treats null as empty text, so a missing brand name leaves a trailing '
            ' ()' rather than nulling the whole name.
            CommandText += "         A.VSC_MEDICINE || ' (' || A.BRAND_NAME || ')' FullMedicineName, "
            CommandText += "         NVL (A.ITN_MRP, 0) MRP, "
            CommandText += "         A.PH_CODE, "
            CommandText += "         NVL (A.ONLINEYESNO, 'N') SendRequest, "
            CommandText += "         A.ERXREFNO, "
            CommandText += "         DECODE (A.EMN_CODE, NULL, 'N', 'Y') ExternalMedicine, "
            CommandText += "         A.EMN_CODE ExternalMedicineCode, "
            ' USERNAME prefers the user's real name and falls back to the login name.
            CommandText += "         NVL (USERS.USC_REALNAME, USERS.USC_NAME) USERNAME, "
            CommandText += "         DOCTOR.DOC_NAME as DocName, "
            CommandText += "         DOCTOR.DO_CODE as DocCode, "
            CommandText += "         DP.DP_CODE DeptCode, "
            CommandText += "         DP.DPC_DESC DeptName, "
            CommandText += "         NVL (salutation.sac_alias, 'Dr') AS DocSalutAlias "
            CommandText += "    FROM " & Me.sClinicalUser & "opmedicinepresc A, "
            CommandText += "         " & Me.sClinicalUser & "DosageMast B, "
            CommandText += "         uom C, "
            CommandText += "         MedRoute D, "
            CommandText += "         meddesc E, "
            CommandText += "         EXTMEDICINE F, "
            CommandText += "         USERS, "
            CommandText += "         DOCTOR, "
            CommandText += "         SPECIALITY SP, "
            CommandText += "         DEPARTMENT DP, "
            CommandText += "         salutation, "
            CommandText += "         visitmast V "
            ' visitmast is joined without (+), so a prescription whose VSC_SLNO has no visit row
            ' is left out; all other lookups are optional.
            CommandText += "   WHERE     A.pt_no = ? "
            CommandText += "         AND A.CM_CODE = E.CM_CODE(+) "
            CommandText += "         AND A.IT_CODE = E.IT_CODE(+) "
            CommandText += "         AND A.DS_CODE = B.DS_CODE(+) "
            CommandText += "         AND A.UN_CODE = C.UN_CODE(+) "
            CommandText += "         AND A.MR_CODE = D.MR_CODE(+) "
            CommandText += "         AND A.EMN_CODE = F.EMN_CODE(+) "
            CommandText += "         AND A.US_CODE = USERS.US_CODE(+) "
            CommandText += "         AND A.DO_CODE = DOCTOR.DO_CODE(+) "
            CommandText += "         AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            CommandText += "         AND V.VSC_SLNO = A.VSC_SLNO "
            CommandText += "         AND DOCTOR.SP_CODE = SP.SP_CODE(+) "
            CommandText += "         AND SP.DP_CODE = DP.DP_CODE(+) "
            CommandText += "         AND A.OPC_MHCODE = ? "
            CommandText += " ORDER BY V.vsd_date DESC, A.VSN_ORDER "
            OleDbCommand.CommandText = CommandText
            ' Parameters bind by position: the patient number first, then the session hospital
            ' code matched against OPC_MHCODE.
            OleDbCommand.Parameters.AddWithValue("?", If(PtNo, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            Using datareader As OleDbDataReader = OleDbCommand.ExecuteReader()
                datatable.Load(datareader)
            End Using

            OleDbConnection.Close()
            Return datatable

        Catch ex As Exception
            ' A Nothing result here means the query failed, not that the patient has no
            ' prescriptions.
            oSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            OleDbCommand.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one tele-advice entry under a table lock with a freshly computed key, and writes
    ''' that key back into the DTO's OpKey so the caller can read it. The hospital code comes from
    ''' the DTO, while GetPtTeleAdviceDt filters on the session HoCode, so a saved entry is listed
    ''' there only when the two agree. Returns True after the commit and False on any logged
    ''' failure.
    ''' </summary>
    Public Function Save(ByVal _TeleAdvDto As TeleAdviceNotesDto) As Boolean
        Dim objsettings As New AppSettings
        Dim objconnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim query As String = ""
        Try
            objconnection.ConnectionString = objsettings.GetConnectionString()
            objconnection.Open()

            objCommand.Connection = objconnection

            sClinicalUser = objsettings.GetClinicalUser()

            ' The table lock is held until the commit below, so concurrent saves take keys in turn.
            objCommand.Transaction = objconnection.BeginTransaction()
            objCommand.CommandText = "LOCK TABLE " + sClinicalUser + "OPMEDICINE_ENTRY IN EXCLUSIVE MODE"
            objCommand.ExecuteNonQuery()

            ' The next key is one more than the current maximum. It is '1' when the table is
            ' empty, because max then gives null; with existing keys up to 41, the new entry gets
            ' 42.
            query = "select nvl(max(op_key)+1,'1') from " + sClinicalUser + "OPMEDICINE_ENTRY"
            objCommand.CommandText = query
            _TeleAdvDto.OpKey = CStr(objCommand.ExecuteScalar())

            ' ENT_DATE and EDT_DATE both take PresDate, and CALL_DATE takes CallDate. All three
            ' are inserted as literals in 12-hour form with an invariant AM/PM marker and no
            ' seconds field, so seconds are not stored.
            query = " INSERT INTO " & sClinicalUser & "OPMEDICINE_ENTRY (OP_KEY, "
            query += "                                       PT_NO, "
            query += "                                       DO_CODE, "
            query += "                                       MEDICINE, "
            query += "                                       US_CODE, "
            query += "                                       ENT_DATE, "
            query += "                                       ENT_TYPE, "
            query += "                                       EDT_DATE, "
            query += "                                       CALL_DATE, "
            query += "                                       TA_MHCODE) "
            query += "     VALUES (?, "
            query += "             ?, "
            query += "             ?, "
            query += "             ?, "
            query += "             ?, "
            query += "             to_date('" & _TeleAdvDto.PresDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi: am'), "
            query += "             ?,"
            query += "             to_date('" & _TeleAdvDto.PresDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi: am'), "
            query += "             to_date('" & _TeleAdvDto.CallDate.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi: am'), "
            query += "             ?) "

            objCommand.CommandText = query
            ' Seven values fill the seven ? marks in column order, skipping the three date
            ' literals: OP_KEY, PT_NO, DO_CODE, MEDICINE, US_CODE, ENT_TYPE and TA_MHCODE. The
            ' advice text goes into MEDICINE.
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.OpKey, ""))
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.PtNo, ""))
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.DocCode, ""))
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.StrAdvice, ""))
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.UserCode, ""))
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.AdvType, ""))
            objCommand.Parameters.AddWithValue("?", If(_TeleAdvDto.MultiHospitalCode, ""))
            objCommand.ExecuteNonQuery()
            ' Only this commit makes the new row visible to other sessions, and it also ends the
            ' table lock.
            objCommand.Transaction.Commit()
            objconnection.Close()
            objCommand.Dispose()
            Return True
        Catch ex As Exception
            ' Any failure, including one while locking or reading the key, is reported as False.
            ' OpKey may already hold the computed key, even though no row was committed.
            objsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objconnection.Close()
            objCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns salutation, name, qualification, department and speciality for one doctor code. The
    ''' outer joins keep a doctor with no speciality, department or salutation, giving null
    ''' department fields and 'Dr'. An unknown code yields an empty table, not Nothing.
    ''' </summary>
    Public Function GetDoctorDepartment(ByVal DoCode As String) As DataTable
        Dim objsettings As New AppSettings
        Dim objconnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim query As String = ""
        Try
            objconnection.ConnectionString = objsettings.GetConnectionString()
            objconnection.Open()

            sClinicalUser = objsettings.GetClinicalUser()

            objCommand.Connection = objconnection

            query = " SELECT nvl(salutation.sac_alias,'Dr') as DocAlias,"
            query += " DOCTOR.DOC_NAME as DocName,"
            query += " DOCTOR.DOC_QUAL as DocQual,"
            query += " DEPARTMENT.DP_CODE as deptCode,"
            query += " DEPARTMENT.DPC_DESC as DeptName,"
            query += " SPECIALITY.spc_desc as SpcDesc"
            query += " FROM DOCTOR,SPECIALITY,DEPARTMENT,salutation"
            query += " WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE(+)"
            query += " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE(+)"
            query += " AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE(+)"
            query += " AND doctor.sa_code=salutation.sa_code(+)"
            query += " AND DOCTOR.DO_CODE=?"

            objCommand.CommandText = query
            objCommand.Parameters.AddWithValue("?", If(DoCode, ""))

            Using datareader As OleDbDataReader = objCommand.ExecuteReader()
                datatable.Load(datareader)
            End Using

            objconnection.Close()
            Return datatable
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the free-text other advice recorded in the patient's consultations, newest visit
    ''' first. Only the consultation table takes the prefix, and rows with null advice are skipped.
    ''' There is no hospital-code filter, so matching consultations are returned whatever the
    ''' session hospital.
    ''' </summary>
    Public Function GetOtherAdvice(ByVal PtNo As String) As DataTable
        Dim objsettings As New AppSettings
        Dim objconnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim query As String = ""
        Try
            objconnection.ConnectionString = objsettings.GetConnectionString()
            objconnection.Open()

            sClinicalUser = objsettings.GetClinicalUser()

            objCommand.Connection = objconnection

            query = "   SELECT opc.otheradv, "
            query += "         to_char(opc.vsd_date,'dd/MM/yyyy') AS VisitDate, "
            query += "         D.Do_Code AS DoCode, "
            query += "         nvl(sl.sac_alias,'Dr') AS DocSalutAlias, "
            query += "         D.DOC_NAME AS DocName, "
            query += "         dp.dp_code AS DeptCode, "
            query += "         dp.dpc_desc AS DeptName "
            query += "    FROM " & Me.sClinicalUser & "oppatientconsult opc, "
            query += "         doctor d, "
            query += "         speciality sp, "
            query += "         department dp, "
            query += "         salutation sl "
            ' A consultation whose doctor code is missing from DOCTOR is dropped by this plain
            ' join, while speciality, department and salutation stay optional.
            query += "   WHERE     d.do_code = opc.do_code "
            query += "         AND d.sp_code = sp.sp_code(+) "
            query += "         AND sp.dp_code = dp.dp_code(+) "
            query += "         AND sl.sa_code(+) = d.sa_code "
            query += "         AND pt_no = ? "
            query += "         AND OPC.OTHERADV IS NOT NULL "
            query += " ORDER BY vsd_date DESC "

            objCommand.CommandText = query
            objCommand.Parameters.AddWithValue("?", If(PtNo, ""))

            Using datareader As OleDbDataReader = objCommand.ExecuteReader()
                datatable.Load(datareader)
            End Using

            objconnection.Close()
            Return datatable
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the serial number and date of each uncancelled visit of the patient that has a
    ''' detail row for the given doctor, newest first, formatted as day-level text.
    ''' </summary>
    Public Function GetAllVisitForPatientByDoctor(ByVal PtNo As String, ByVal DoCode As String) As DataTable
        Dim objsettings As New AppSettings
        Dim objconnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim query As String = ""
        Try
            objconnection.ConnectionString = objsettings.GetConnectionString()
            objconnection.Open()

            sClinicalUser = objsettings.GetClinicalUser()

            objCommand.Connection = objconnection

            query = "   SELECT vm.vsc_slno as VscSlno, vd.do_code as DoCode, to_char(vm.vsd_date,'dd/MM/yyyy') VisitDate "
            query += "    FROM visitmast vm, visitdetl vd "
            query += "   WHERE vm.vsc_slno = vd.vsc_slno "
            query += "         AND vd.do_code = ? "
            query += "         AND vm.pt_no = ? "
            ' A visit counts as cancelled whenever vsc_cancel holds any value.
            query += "         AND vm.vsc_cancel IS NULL "
            query += "ORDER BY vm.vsd_date DESC "

            objCommand.CommandText = query
            ' The doctor code must be added before the patient number to match the order of the ?
            ' marks; swapping them would bind each value to the other column.
            objCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            objCommand.Parameters.AddWithValue("?", If(PtNo, ""))

            Using datareader As OleDbDataReader = objCommand.ExecuteReader()
                datatable.Load(datareader)
            End Using

            objconnection.Close()
            Return datatable
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objconnection.Dispose()
        End Try
    End Function
End Class
