' Reads outpatient prescriptions, inpatient advice history, medicine and generic names, and
' pending drug requisitions from the clinical database, and returns each result as a DataTable.
' Each method opens its own connection, runs its queries, and disposes the command and connection
' in Finally, so no connection is shared between calls. Clinical tables are named by prefixing the
' class-level sClinicalUser value, which each method reloads from AppSettings before building SQL.
' LoadOpPrescriptions uses the Oracle client with named parameters, while the other methods use
' OleDb with positional ? parameters. On any exception a method logs the error and request URL
' through AppSettings.SaveTextToFile and returns Nothing, so callers must check for Nothing.
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IPPrescriptionDAL


    ''' <summary>
    ''' Builds a grid-shaped table of the prescriptions from the patient's latest outpatient visit
    ''' day. One query finds that day, a second loads every prescription line on it, and a per-row
    ''' count sets a Favourite flag for the doctor in DoCode.
    ''' </summary>
    Public Function LoadOpPrescriptions(ByVal PatientNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim Appset As New AppSettings()
        Dim DaDTORef1 As DataTable
        Dim DadtTemp As DataTable
        Dim dtFinal As DataTable
        Dim ConFuncReader As OracleClient.OracleDataReader
        Dim ConFunc As New OracleClient.OracleConnection
        Dim CmdFunc As New OracleClient.OracleCommand
        Dim objclass As New OpConsultDto
        Dim IntCount As Integer
        Dim strQuery As String = ""
        Dim Dt As DataTable = New DataTable
        Dim Dd As DataRow
        Dim DtMed As DataTable
        Dim DaDTORef As DataTable = New DataTable()
        Dim VsdDate As Date
        Try
            ' sClinicalUser is placed directly in front of table names, so it must already carry
            ' any separator those names need.
            sClinicalUser = Appset.GetClinicalUser

            ' This method uses the separate function connection string with the Oracle client, not
            ' the OleDb connection string used by the methods below.
            ConFunc.ConnectionString = Appset.GetConnectionStringForFunc()
            ConFunc.Open()
            CmdFunc.Connection = ConFunc
            ' Joins consultations to their prescriptions, so only visits that have at least one
            ' prescription line are considered. Sorting by opn_key descending puts the newest
            ' consultation key first.
            strQuery = "SELECT A.vsd_date,A.opn_key"
            strQuery = strQuery & "  FROM " & sClinicalUser & "oppatientconsult A,"
            strQuery = strQuery & sClinicalUser & "opmedicinepresc B"
            strQuery = strQuery & " WHERE A.OPN_KEY = B.OPN_KEY"
            strQuery = strQuery & " AND A.pt_no = :PatientNo order by opn_key desc"
            CmdFunc.CommandText = strQuery
            ' This PatientNo parameter stays in the collection and is reused by the second query's
            ' :PatientNo. It is cleared only inside the row loop, after both queries have run.
            CmdFunc.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))

            Using ConFuncReader1 As OracleClient.OracleDataReader = CmdFunc.ExecuteReader
                ' Only the first row is read, which is the visit date of the highest opn_key. With
                ' no rows, VsdDate keeps the default Date value, and the second query then looks
                ' for consultations on that default day.
                If ConFuncReader1.HasRows = True Then
                    ConFuncReader1.Read()
                    VsdDate = CType(ConFuncReader1.GetValue(0), Date)

                End If
            End Using
            ' The date is formatted with the invariant culture and parsed back with the same mask,
            ' so only day, month and year reach the SQL. Every returned row carries that same
            ' PrescDate.
            strQuery = "  Select  to_char(to_date('" & VsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'dd/MM/yyyy') PrescDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
            strQuery = strQuery + " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName,A.VSC_SLNO visitNo,A.OPN_KEY, "
            strQuery = strQuery + " A.IT_CODE ItemCode, "
            strQuery = strQuery + " A.VSC_STRENGTH Strength, "
            strQuery = strQuery + " A.VSN_QTY Dosage, "
            strQuery = strQuery + " C.UNC_ALIAS UOM, "
            strQuery = strQuery + " C.UN_CODE UOMCode, "
            ' Uses the dosage master's alias when one exists, and otherwise falls back to the
            ' line's insulin dosage text.
            strQuery = strQuery + " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
            strQuery = strQuery + " A.DS_CODE FrequencyCode, "
            strQuery = strQuery + " D.MR_DESC Route, "
            ' Billed is 1 only when BMC_SLNO is 1, else 0. The output row later overwrites it with
            ' 0.
            strQuery = strQuery + "  decode(nvl(A.BMC_SLNO,0),1,1,0) Billed,"
            strQuery = strQuery + " A.mr_code  RouteCode, "
            strQuery = strQuery + " A.REMARKS Remarks,A.RM_CODE ,"
            ' Status and Saved are constant literals, so every loaded row reports Status '2'.
            strQuery = strQuery + " '2' Status, "
            strQuery = strQuery + " '1' Saved,"
            strQuery = strQuery + " B.FM_Code FM_CODE, "
            strQuery = strQuery + " A.VSN_DAYS Period, "
            strQuery = strQuery + "    A.vsc_catg catgalias,"
            strQuery = strQuery + " E.ITC_CAT_TYPE Catagory, DECODE(NVL(E.ITC_CONSUMABLE,'N'),'Y','Y','N') ISCONSUMABLE, "
            strQuery = strQuery + " A.VSN_NUMBER Total_Qty, "
            ' A null PERIOD_TYPE becomes 'D' here, and the decode below maps null or any unlisted
            ' code to 'Days'. The two columns therefore agree on the default.
            strQuery = strQuery + " nvl(A.PERIOD_TYPE,'D') PeriodType, "
            strQuery = strQuery + " nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange, "
            strQuery = strQuery + "         nvl(B.QTY,0) changeqty , "
            strQuery = strQuery + " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc, "
            ' MRP per unit depends on itc_mrptype. For example, with MRP 120, strip 10 and pack 2,
            ' type 'N' gives 120, type 'B' gives 120/10/2 = 6.0000, and any other type gives
            ' 12.0000. A null strip or pack counts as 1.
            strQuery = strQuery + "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, "
            ' Because the WHERE clause keeps only rows with a null EMN_CODE, this decode yields
            ' 'N' and the code is null for every returned row.
            strQuery = strQuery + "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,"
            strQuery = strQuery + "         A.OMN_MULTIDOSQTY multidosageqty, "
            strQuery = strQuery + "         decode(nvl(A.OMC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            ' The IMC_/IMD_ and RemoveReason columns are constants or nulls. Only their names are
            ' carried into the output table.
            strQuery = strQuery + "         A.OMC_MULTIDOSAGE MultiDosage ,doctor.doc_name doctorname, NVL(M.Cmc_Controlleddrug,'N') ControlledDrug,E.ITC_STATUS INTMEDSTATUS,'Y' IMC_STATUS,null IMD_PRESCENDDATE,null IMD_PRESCSTARTDATE,'' RemoveReason , "
            strQuery = strQuery + " '' IMC_DISCONTINUEDREASON, '' IMC_DISCONTINUEDBY ,'' IMD_DISCONTINUEDDATE"
            strQuery = strQuery + " ,'OP' Mod "
            strQuery = strQuery + " ,decode(B.DSC_ONETIMEONLY,'Y','True','False') OnceOnly "
            strQuery = strQuery + " ,initcap( nvl(U.USC_REALNAME,U.USC_NAME )) USERNAME  "
            ' The (+) outer joins keep a prescription line even without a matching dosage, unit,
            ' route, item, generic combination or user. The joins to the consultation and Doctor
            ' tables are inner, so a line whose consultation has no matching doctor is dropped.
            strQuery = strQuery + "  from " & sClinicalUser & "opmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "
            strQuery = strQuery + " " & sClinicalUser & " oppatientconsult F,Doctor, MEDGENCOMB M "
            strQuery = strQuery + " ,USERS U  "
            strQuery = strQuery + " where"
            strQuery = strQuery + "  A.DS_CODE=B.DS_CODE (+) "
            strQuery = strQuery + " and A.UN_CODE=C.UN_CODE(+) "
            strQuery = strQuery + " and A.MR_CODE=D.MR_CODE(+)  "
            strQuery = strQuery + " and A.IT_CODE=E.IT_CODE(+)  "
            strQuery = strQuery + " AND A.EMN_CODE IS NULL "
            strQuery = strQuery + "  and A.opn_key=F.opn_key"
            strQuery = strQuery + "  and  F.do_code=Doctor.do_code"
            ' Restricts to consultations on the same visit date found by the first query. This can
            ' return lines from several consultations of that patient on that day.
            strQuery = strQuery + "   and F.vsd_date=to_date('" & VsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strQuery = strQuery + " and A.pt_no=:PatientNo"
            strQuery = strQuery + "  and  A.Cm_Code= M.Cm_Code(+) "
            strQuery = strQuery + "   AND A.US_CODE=U.US_CODE(+)   "
            ' Rows come back in consultation-key order, and the Slno renumbering in the loop
            ' follows this order.
            strQuery = strQuery + " order by  A.opn_key "

            CmdFunc.CommandText = strQuery
            ConFuncReader = CmdFunc.ExecuteReader
            Using ConFuncReader
                DaDTORef.Load(ConFuncReader)
            End Using

            DadtTemp = DaDTORef

            ' Columns added by name only default to String, so every column except the Double
            ' TotalValue stores text.
            dtFinal = New DataTable
            dtFinal.Columns.Add("Slno")
            dtFinal.Columns.Add("GenericName")
            dtFinal.Columns.Add("GenericCode")
            dtFinal.Columns.Add("MedicineName")
            dtFinal.Columns.Add("Catagory")
            dtFinal.Columns.Add("visitNo")
            dtFinal.Columns.Add("ItemCode")
            dtFinal.Columns.Add("Strength")
            dtFinal.Columns.Add("Dosage")
            dtFinal.Columns.Add("UOM")
            dtFinal.Columns.Add("UOMCode")
            dtFinal.Columns.Add("Frequency")
            dtFinal.Columns.Add("FrequencyCode")
            dtFinal.Columns.Add("FM_CODE")
            dtFinal.Columns.Add("Route")
            dtFinal.Columns.Add("RouteCode")

            ' Time, Cancelled, Favourite, Mark and SendRequest have no source column and are
            ' filled with fixed or computed values in the loop.
            dtFinal.Columns.Add("Time")
            dtFinal.Columns.Add("Remarks")
            dtFinal.Columns.Add("RMCode")

            dtFinal.Columns.Add("Period")
            dtFinal.Columns.Add("Total_Qty")
            dtFinal.Columns.Add("Status")
            dtFinal.Columns.Add("PeriodType")
            dtFinal.Columns.Add("PeriodTypeDesc")
            dtFinal.Columns.Add("Billed")
            dtFinal.Columns.Add("Cancelled")
            dtFinal.Columns.Add("MRP")
            dtFinal.Columns.Add("TotalValue", System.Type.GetType("System.Double"))
            dtFinal.Columns.Add("ItemSlno") ' for saving times we need serial no [Need not to be added to grid]
            dtFinal.Columns.Add("ExternalMedicine")
            dtFinal.Columns.Add("ExternalMedicineCode")
            dtFinal.Columns.Add("OnceOnly")
            dtFinal.Columns.Add("Mark")
            dtFinal.Columns.Add("PrescDate")
            dtFinal.Columns.Add("Favourite")
            dtFinal.Columns.Add("ISCONSUMABLE")
            dtFinal.Columns.Add("catgalias")
            dtFinal.Columns.Add("AutoTimechange")
            dtFinal.Columns.Add("changeqty")
            dtFinal.Columns.Add("multidosageqty")
            dtFinal.Columns.Add("MultipleFreq")
            dtFinal.Columns.Add("MultiDosage")
            dtFinal.Columns.Add("SendRequest")
            dtFinal.Columns.Add("opn_key")
            dtFinal.Columns.Add("doctorname")
            dtFinal.Columns.Add("ControlledDrug")
            dtFinal.Columns.Add("IntmedStatus")
            dtFinal.Columns.Add("IMC_STATUS")
            dtFinal.Columns.Add("IMD_PRESCENDDATE")
            dtFinal.Columns.Add("IMD_PRESCSTARTDATE")
            dtFinal.Columns.Add("RemoveReason")
            dtFinal.Columns.Add("IMC_DISCONTINUEDREASON")
            dtFinal.Columns.Add("IMC_DISCONTINUEDBY")
            dtFinal.Columns.Add("Mod")
            dtFinal.Columns.Add("USERNAME")
            dtFinal.Columns.Add("IMD_DISCONTINUEDDATE")
            ' Slno is renumbered 1, 2, 3 and so on in read order across all consultations of the
            ' day. The stored VSN_ORDER is kept separately in ItemSlno.
            IntCount = 0
            For Each DR As DataRow In DadtTemp.Rows
                Dd = dtFinal.NewRow
                IntCount = IntCount + 1
                Dd("Slno") = IntCount

                Dd("GenericName") = DR("GenericName")
                Dd("GenericCode") = DR("GenericCode")
                Dd("MedicineName") = DR("MedicineName")

                Dd("ItemCode") = DR("ItemCode")
                Dd("Catagory") = DR("Catagory")
                Dd("Strength") = DR("Strength")

                ' A null dosage becomes an empty string. Otherwise Val turns the value into a
                ' number, reading its leading numeric part.
                If IsDBNull(DR("Dosage")) Then Dd("Dosage") = "" Else Dd("Dosage") = Val(DR("Dosage"))
                Dd("UOM") = DR("UOM")
                Dd("UOMCode") = DR("UOMCode")
                Dd("Frequency") = DR("Frequency")

                Dd("FrequencyCode") = DR("FrequencyCode")
                Dd("FM_CODE") = DR("FM_CODE")
                Dd("Route") = DR("Route")

                Dd("RouteCode") = DR("RouteCode")
                Dd("Remarks") = DR("Remarks")
                Dd("RMCode") = DR("RM_CODE")

                Dd("Period") = DR("Period")
                Dd("Total_Qty") = DR("Total_Qty")
                Dd("PeriodType") = DR("PeriodType")
                Dd("PeriodTypeDesc") = DR("PeriodTypeDesc")
                Dd("visitNo") = DR("visitNo")
                Dd("ExternalMedicine") = DR("ExternalMedicine")
                ' MRP cannot be null here: when Meddesc has no match, the decode takes its default
                ' branch over nvl'd values and yields 0. That keeps the TotalValue product
                ' numeric.
                Dd("MRP") = DR("MRP")

                Dd("ItemSlno") = DR("Slno")
                Dd("ExternalMedicineCode") = DR("ExternalMedicineCode")
                ' For example, MRP 6.0000 and Total_Qty 15 give 90. A null Total_Qty counts as 0.
                Dd("TotalValue") = DR("MRP") * If(IsDBNull(DR("Total_Qty")), 0, DR("Total_Qty"))

                Dd("ISCONSUMABLE") = DR("ISCONSUMABLE")

                Dd("catgalias") = DR("catgalias")
                Dd("Time") = ""
                ' The query selects STATUS as the literal '2', so this branch copies '2' for each
                ' row.
                If Not IsDBNull(DR("STATUS")) Then
                    Dd("Status") = DR("STATUS")
                Else
                    Dd("Dosage") = ""
                End If
                Dd("OnceOnly") = DR("OnceOnly")

                Dd("PrescDate") = DR("PrescDate")

                Dd("multidosageqty") = DR("multidosageqty") : Dd("MultipleFreq") = DR("MultipleFreq") : Dd("MultiDosage") = DR("MultiDosage")
                Dd("IMC_STATUS") = DR("IMC_STATUS") : Dd("IntmedStatus") = DR("IntmedStatus")

                ' These flags start cleared for every loaded line regardless of the stored billing
                ' state.
                Dd("SendRequest") = "False"
                Dd("Billed") = 0
                Dd("Cancelled") = 0
                Dd("Mark") = "False"

                ' Counts doctor-medicine entries for this item and doctor with consult type 'I'.
                ' Any match marks the line as a favourite of that doctor. The query runs once per
                ' prescription row.
                strQuery = "select count(*) from drmedicine where it_code=:ItemCode and do_code=:DoCode"

                strQuery = strQuery + " and consult_type='I'"
                CmdFunc.CommandText = strQuery
                ' Clearing also drops PatientNo, which is no longer needed because both main
                ' queries have already executed.
                CmdFunc.Parameters.Clear()
                CmdFunc.Parameters.AddWithValue("ItemCode", DR("ItemCode").ToString().Trim())
                CmdFunc.Parameters.AddWithValue("DoCode", DoCode.Trim())
                ' COUNT(*) comes back as a provider numeric and is converted implicitly to
                ' Integer.
                Dim i As Integer = CmdFunc.ExecuteScalar()
                If i > 0 Then
                    Dd("Favourite") = "Y"
                Else
                    Dd("Favourite") = "N"
                End If
                Dd("AutoTimeChange") = DR("AutoTimeChange")
                Dd("changeqty") = DR("changeqty")
                Dd("opn_key") = DR("opn_key")
                Dd("doctorname") = DR("doctorname")
                Dd("ControlledDrug") = DR("ControlledDrug")
                Dd("IMD_PRESCENDDATE") = DR("IMD_PRESCENDDATE")
                Dd("IMD_PRESCSTARTDATE") = DR("IMD_PRESCSTARTDATE")
                Dd("RemoveReason") = DR("RemoveReason")
                Dd("IMC_DISCONTINUEDREASON") = DR("IMC_DISCONTINUEDREASON")
                Dd("IMC_DISCONTINUEDBY") = DR("IMC_DISCONTINUEDBY")
                Dd("IMD_DISCONTINUEDDATE") = DR("IMD_DISCONTINUEDDATE")
                Dd("Mod") = DR("Mod")
                Dd("USERNAME") = DR("USERNAME")
                dtFinal.Rows.Add(Dd)

            Next

            ' Close runs before the return, and Finally disposes the command and connection on
            ' both the success and the failure path.
            ConFunc.Close()

            Return dtFinal

        Catch ex As Exception

            ' The log line combines the class and method names, the exception message and the
            ' current request's raw URL, so it depends on an active HTTP request.
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                    " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                                    " , Exception: " & ex.Message & _
                                                     " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                                    " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing on failure rather than an empty table.
            Return Nothing
        Finally
            If Not CmdFunc Is Nothing Then CmdFunc.Dispose()
            If Not ConFunc Is Nothing Then ConFunc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the advice text and timestamp recorded on inpatient consultations for the given
    ''' VSC_SLNO, excluding today's entries.
    ''' </summary>
    Public Function GetAllOtherAdvices(ByVal IPNo As String) As DataTable
        Dim Appset As New AppSettings()
        Dim DaDTORef As DataTable
        Dim DaDTORef1 As DataTable
        Dim ConFuncReader As OleDb.OleDbDataReader
        Dim ConFunc As New OleDb.OleDbConnection
        Dim CmdFunc As New OleDb.OleDbCommand
        Dim IntCount As Integer
        Dim strQuery As String = ""
        Dim Dd As DataRow
        Dim DtMed As DataTable
        DaDTORef = New DataTable()
        DaDTORef1 = New DataTable()
        Try
            sClinicalUser = Appset.GetClinicalUser
            ConFunc.ConnectionString = Appset.GetConnectionString()
            ConFunc.Open()
            CmdFunc.Connection = ConFunc

            ' ADVICEDATE is text on a 12-hour clock with an AM/PM marker. Rows dated today by the
            ' database clock (sysdate) are left out, and the newest consultation key comes first.
            strQuery = " SELECT ADVICE,TO_CHAR(VSD_DATE,'dd/MM/yyyy hh:mi:ss AM') ADVICEDATE FROM " & sClinicalUser & "IPPATIENTCONSULT WHERE VSC_SLNO=?"
            strQuery = strQuery & " AND ADVICE IS NOT NULL    "
            strQuery = strQuery & " AND TRUNC(VSD_DATE)<>trunc(sysdate)"
            strQuery = strQuery & " ORDER BY OPN_KEY DESC"

            CmdFunc.CommandText = strQuery
            ' OleDb binds ? placeholders by position, so the parameter name is not used for
            ' matching. A null IPNo is sent as an empty string.
            CmdFunc.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            ConFuncReader = CmdFunc.ExecuteReader
            Using ConFuncReader
                DaDTORef1.Load(ConFuncReader)
            End Using
            ConFunc.Close()

            Return DaDTORef1

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                                 " , Exception: " & ex.Message & _
                                                  " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                                 " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            If Not CmdFunc Is Nothing Then CmdFunc.Dispose()
            If Not ConFunc Is Nothing Then ConFunc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the medicine description for an item code. The table has one ITC_DESC column and
    ''' may have zero rows, so callers must check the row count before reading.
    ''' </summary>
    Public Function GetMedName(ByVal ItemCode As String) As DataTable
        Dim Appset As New AppSettings()
        Dim DaDTORef As DataTable
        Dim DaDTORef1 As DataTable
        Dim ConFunc As New OleDb.OleDbConnection
        Dim CmdFunc As New OleDb.OleDbCommand
        Dim IntCount As Integer
        Dim strQuery As String = ""
        Dim Dd As DataRow
        Dim DtMed As DataTable
        DaDTORef = New DataTable()
        DaDTORef1 = New DataTable()
        Try
            sClinicalUser = Appset.GetClinicalUser
            ConFunc.ConnectionString = Appset.GetConnectionString()
            ConFunc.Open()
            CmdFunc.Connection = ConFunc

            strQuery = "select ITC_DESC from meddesc where it_code=?"

            CmdFunc.CommandText = strQuery
            CmdFunc.Parameters.AddWithValue("@ItemCode", If(ItemCode, ""))
            ' The Using block closes the reader before the connection is closed.
            Using ConFuncReader As OleDb.OleDbDataReader = CmdFunc.ExecuteReader
                DaDTORef1.Load(ConFuncReader)
            End Using
            ConFunc.Close()

            Return DaDTORef1

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                                " , Exception: " & ex.Message & _
                                                 " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            If Not CmdFunc Is Nothing Then CmdFunc.Dispose()
            If Not ConFunc Is Nothing Then ConFunc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the generic combination description for a CM_CODE. Like GetMedName, it returns a
    ''' one-column table that may be empty.
    ''' </summary>
    Public Function GetGenericName(ByVal GenCode As String) As DataTable
        Dim Appset As New AppSettings()
        Dim DaDTORef As DataTable
        Dim DaDTORef1 As DataTable
        Dim ConFunc As New OleDb.OleDbConnection
        Dim CmdFunc As New OleDb.OleDbCommand
        Dim IntCount As Integer
        Dim strQuery As String = ""
        Dim Dd As DataRow
        Dim DtMed As DataTable
        DaDTORef = New DataTable()
        DaDTORef1 = New DataTable()
        Try
            sClinicalUser = Appset.GetClinicalUser
            ConFunc.ConnectionString = Appset.GetConnectionString()
            ConFunc.Open()
            CmdFunc.Connection = ConFunc

            strQuery = "select CMC_DESC from medgencomb where CM_CODE = ?"

            CmdFunc.CommandText = strQuery
            CmdFunc.Parameters.AddWithValue("@GenCode", If(GenCode, ""))
            Using ConFuncReader As OleDb.OleDbDataReader = CmdFunc.ExecuteReader
                DaDTORef1.Load(ConFuncReader)
            End Using
            ConFunc.Close()

            Return DaDTORef1

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                                " , Exception: " & ex.Message & _
                                                 " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            If Not CmdFunc Is Nothing Then CmdFunc.Dispose()
            If Not ConFunc Is Nothing Then ConFunc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists drug requisitions with cancel status 'P' whose request time falls within the given
    ''' date range, newest serial first. Only the date parts of the arguments are used.
    ''' </summary>
    Public Function GetpendingDrugRequisition(ByVal _fromdate As Date, ByVal _todate As Date) As DataTable
        Dim Appset As New AppSettings()
        Dim DaDTORef As DataTable
        Dim DaDTORef1 As DataTable
        Dim ConFuncReader As OleDb.OleDbDataReader
        Dim ConFunc As New OleDb.OleDbConnection
        Dim CmdFunc As New OleDb.OleDbCommand
        Dim IntCount As Integer
        Dim strQuery As String = ""
        Dim Dd As DataRow
        Dim DtMed As DataTable
        DaDTORef = New DataTable()
        DaDTORef1 = New DataTable()
        Try
            sClinicalUser = Appset.GetClinicalUser
            ConFunc.ConnectionString = Appset.GetConnectionString()
            ConFunc.Open()
            CmdFunc.Connection = ConFunc
            strQuery = " SELECT "
            strQuery += "    PATDRGREQMST.pt_no ,PATDRGREQMST.ip_no,"
            ' The salutation alias has its dots removed and is joined to the patient name, then
            ' the whole string is initial-capped. For example, alias "Mr." and "PATIENT NAME" give
            ' "Mr. Patient Name". With no salutation match, the result starts with ". ".
            strQuery += "    initcap(replace(salutation.SAC_ALIAS,'.','') || '. ' ||patient.PTC_PTNAME) ptname,"
            strQuery += "     PATDRGREQMST.DO_CODE DOCODE,"
            strQuery += "  initcap(DOCTOR.DOC_NAME) doc_name,"
            strQuery += " PATDRGREQMST.DR_SLNO,"
            strQuery += "   to_char("
            strQuery += "       PATDRGREQMST.DRD_DATE,"
            strQuery += "            'dd-MM-yyyy hh:mi:ss am'"
            ' A null discharge-advice flag is reported as 'N'.
            strQuery += "    ) REQDATE,NVL(PATDRGREQMST.DRC_DISCHARGEADVICE,'N')DRC_DISCHARGEADVICE"
            strQuery += "    from "
            strQuery += "   doctor, patient, salutation, PATDRGREQMST"
            strQuery += "     where "
            ' Doctor and salutation are outer-joined, so a requisition with an unknown doctor
            ' still appears with a null doctor name. The patient join is inner, so a requisition
            ' needs a matching patient row.
            strQuery += "   PATDRGREQMST.DO_CODE=doctor.DO_CODE(+)"
            strQuery += "  and PATDRGREQMST.PT_NO=patient.PT_NO"
            strQuery += "  and patient.SA_CODE=salutation.SA_CODE(+)"
            strQuery += "  and PATDRGREQMST.DRC_CANCEL='P' "
            ' The range runs from 00:00:00 on the from date to 23:59:59 on the to date, inclusive.
            ' Passing the same day for both covers that whole day, and a from date after the to
            ' date returns no rows.
            strQuery += "  AND PATDRGREQMST.DRD_DATE BETWEEN to_date('" & Format(_fromdate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(_todate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strQuery += "  order by DR_SLNO desc"

            ' No parameters are bound, because the dates are written into the SQL text.
            CmdFunc.CommandText = strQuery
            ConFuncReader = CmdFunc.ExecuteReader
            Using ConFuncReader
                DaDTORef1.Load(ConFuncReader)
            End Using
            ConFunc.Close()

            Return DaDTORef1

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                                " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                                " , Exception: " & ex.Message & _
                                                 " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            If Not CmdFunc Is Nothing Then CmdFunc.Dispose()
            If Not ConFunc Is Nothing Then ConFunc.Dispose()
        End Try
    End Function


End Class
