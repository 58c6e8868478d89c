' Reads and checks inpatient prescription data: an inpatient's past prescriptions, drug-allergy
' matches, a default unit of measure, the balance of a dispensed medicine, frequency timing rows,
' whether a dose is already recorded, and multi-dosage rows. Each method opens its own connection,
' builds SQL by string concatenation, runs it, and disposes the command and connection in Finally.
' LoadLastPrescriptions uses the Oracle client; the other methods use OleDb. Several queries
' prefix table names with the class-level sClinicalUser, which is set from AppSettings just before
' use. The methods do not depend on one another or on call order, but their error logging reads
' HttpContext.Current, so they expect to run inside a web request.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreFramework
Imports System.Globalization

Partial Public Class IPPrescriptionDAL

    ''' <summary>
    ''' Returns an inpatient's prescription lines, newest first, joined to dosage, UOM, route, item
    ''' and external-medicine lookups. PT_NO and HoCode are not read; rows are selected by IPNo. The
    ''' optional flags narrow the result, and FromDate and ToDate together limit it to a range of
    ''' whole days.
    ''' </summary>
    Public Function LoadLastPrescriptions(ByVal PT_NO As String, Optional ByVal IPNo As String = "", Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing, Optional ByVal PrescPrint As String = "N", Optional ByVal ControlDrug As String = "N", Optional ByVal Narcotic As String = "N", Optional ByVal HoCode As String = "") As DataTable

        Dim FromDateLP As Date
        Dim ToDateLP As Date
        Dim objAppSettings As New AppSettings

        Dim dtPrescList As New DataTable
        Dim sQry As String
        Dim Conn As New OracleConnection
        Dim ocmd As New OracleCommand
        Dim dtNOS As DataTable

        Dim sAddQuery As String = ""
        Dim sGetFreq As String = ""
        Dim sWhereLP As String = ""
        Dim dtLoadLastPresc As New DataTable
        Dim BlockPrev_Nos As String
        Dim iCount As Int32 = 0
        Dim ObjDb As New ClassDbFunctions

        Try
            ' This method alone connects through the Oracle client, using
            ' GetConnectionStringForFunc instead of the OleDb connection string that the other
            ' methods use.
            Conn.ConnectionString = objAppSettings.GetConnectionStringForFunc
            Conn.Open()
            ' sClinicalUser is concatenated directly in front of table names, so a non-empty value
            ' must carry its own trailing dot.
            sClinicalUser = objAppSettings.GetClinicalUser()
            ocmd.Connection = Conn

            sWhereLP = "  Select 'IP' Mod,A.VSC_SLNO,A.VSD_DATE PrescDate, A.VSN_ORDER Slno,A.VSC_MEDICINE GenericName, "
            sWhereLP = sWhereLP & " A.CM_CODE GenericCode,A.BRAND_NAME MedicineName, "
            sWhereLP = sWhereLP & " A.IT_CODE ItemCode, "
            'Add Strength Field
            sWhereLP = sWhereLP & " A.VSC_STRENGTH Strength, "
            sWhereLP = sWhereLP & " A.VSN_QTY Dosage, "
            sWhereLP = sWhereLP & " C.UNC_ALIAS UOM, "
            sWhereLP = sWhereLP & " C.UN_CODE UOMCode, "
            ' B is outer-joined, so when no dosage master row matches, the insulin dosage text is
            ' shown as the frequency instead.
            sWhereLP = sWhereLP & " nvl(B.DSC_ALIAS,A.INSULINDOSAGE) Frequency, "
            sWhereLP = sWhereLP & " A.DS_CODE FrequencyCode, "
            sWhereLP = sWhereLP & " D.MR_DESC Route, "
            sWhereLP = sWhereLP & " A.mr_code  RouteCode, "
            sWhereLP = sWhereLP & " A.REMARKS Remarks, "
            sWhereLP = sWhereLP & " A.VSN_DAYS Period, "
            sWhereLP = sWhereLP & " A.ADV_STATUS as Status, "
            sWhereLP = sWhereLP & " A.VSN_NUMBER Total_Qty, "
            sWhereLP = sWhereLP & " nvl(A.PERIOD_TYPE,'D') PeriodType, "
            sWhereLP = sWhereLP & "         A.IPN_MULTIDOSQTY multidosageqty, "
            ' The flag is returned as the text 'true' or 'false', not as a boolean; a null mark
            ' counts as 'N' and gives 'false'.
            sWhereLP = sWhereLP & "         decode(nvl(A.IPC_MULTIDOSMARK,'N'),'Y','true','false') MultipleFreq, "
            sWhereLP = sWhereLP & "         A.IPC_MULTIDOSAGE MultiDosage ,"
            ' A null PERIOD_TYPE is reported as 'D' in PeriodType, and the decode maps it, and any
            ' unknown code, to 'Days'.
            sWhereLP = sWhereLP & " Decode(A.PERIOD_TYPE,'H','Hours','D','Days','W','Weeks','M','Months','Y','Years','Days') PeriodTypeDesc, "
            ' Gives the unit price. Type 'N' uses ITN_MRP as it is, 'B' divides by strip and pack
            ' size, and any other type divides by strip only. For example, an MRP of 120 with
            ' strip 10 and pack 2 gives 6 for 'B' and 12 for any other type. A null strip or pack
            ' counts as 1, and a null MRP counts as 0.
            sWhereLP = sWhereLP & "  Decode(E.itc_mrptype,'N',nvl(E.ITN_MRP,0),'B', round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1)/ nvl(E.itn_pack,1),4), round(nvl(E.ITN_MRP,0)/ nvl(E.itn_strip,1),4) ) MRP, "
            ' ExternalMedicine is 'Y' whenever the line carries an external medicine code. A null
            ' imc_status is reported as 'Y'.
            sWhereLP = sWhereLP & "  decode(A.EMN_CODE,null,'N','Y') ExternalMedicine, A.EMN_CODE ExternalMedicineCode,E.ITC_STATUS INTMEDSTATUS,nvl(imc_status,'Y') Imc_status   "
            sWhereLP = sWhereLP & "  from " & sClinicalUser & "ipmedicinepresc A," & sClinicalUser & "DosageMast B,uom C,MedRoute D,Meddesc E,  "
            sWhereLP = sWhereLP & "  EXTMEDICINE F "

            ' The Oracle client binds the value by the name after the colon; a Nothing IPNo is
            ' sent as an empty string.
            sWhereLP = sWhereLP & " where  A.VSC_SLNO=:IPNo "
            ocmd.Parameters.AddWithValue("IPNo", If(IPNo, ""))

            ' For printing, only lines whose imc_status is null or 'Y' are kept.
            If PrescPrint = "Y" Then
                sWhereLP = sWhereLP & " and nvl(imc_status,'Y')='Y' "
            End If

            ' In VB a string compared with Nothing is treated as empty, so the date filter is
            ' skipped when either bound is Nothing or empty.
            If FromDate <> Nothing And ToDate <> Nothing Then
                ObjDb.ConvertToDate(FromDate, FromDateLP, "dd/MM/yyyy")
                ObjDb.ConvertToDate(ToDate, ToDateLP, "dd/MM/yyyy")

                ' Both bounds are formatted with the invariant culture so the separators stay '/'
                ' and match the TO_DATE mask. Running from 00:00:00 to 23:59:59 makes the range
                ' include the whole of both end days.
                sWhereLP = sWhereLP & " AND A.VSD_DATE between TO_DATE('" + FromDateLP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 00:00:00','dd/mm/yyyy hh24:mi:ss') and  "
                sWhereLP = sWhereLP & " TO_DATE('" + ToDateLP.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            End If

            ' The (+) outer joins keep a prescription line even when its frequency, unit, route,
            ' item or external medicine code has no matching lookup row; those columns then come
            ' back null.
            sWhereLP = sWhereLP & " and A.DS_CODE=B.DS_CODE (+) "
            sWhereLP = sWhereLP & " and A.UN_CODE=C.UN_CODE(+) "
            sWhereLP = sWhereLP & " and A.MR_CODE=D.MR_CODE(+)  "
            sWhereLP = sWhereLP & " and A.IT_CODE=E.IT_CODE(+)  "

            sWhereLP = sWhereLP & " AND A.EMN_CODE = F.EMN_CODE(+) "

            ' E is outer-joined, so this test also drops lines with no Meddesc item, because their
            ' null flag is not 'Y'. The narcotic filter below works the same way.
            If ControlDrug = "Y" Then
                sWhereLP = sWhereLP & "   AND  E.ITC_CONTROLLEDDRUG='Y'  "
            End If
            If Narcotic = "Y" Then
                sWhereLP = sWhereLP & "   AND  E.ITC_NARCOTIC='Y'  "
            End If

            sWhereLP = sWhereLP & " order by  A.VSD_DATE DESC  "
            ocmd.CommandText = sWhereLP
            Using dr As OracleDataReader = ocmd.ExecuteReader
                dtLoadLastPresc.Load(dr)
            End Using
            Conn.Close()
            Return dtLoadLastPresc

        Catch ex As Exception
            ' Logs the method name, message and request URL, then rethrows wrapped in a new
            ' exception with the original as inner exception.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load LoadLastPrescriptions:" & ex.Message, ex)
        Finally
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the patient has a drug allergy matching the medicine, and True when none
    ''' is found. DoCode and VistSlno are not read.
    ''' </summary>
    Public Function ValidatePrescribtion(ByVal PatientNo As String, ByVal GenericCode As String, ByVal ItemCode As String, Optional ByVal DoCode As String = "", Optional ByVal VistSlno As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim dtValidatePresc As New DataTable
        Dim sQry As String
        Dim Conn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim dtNOS As DataTable
        Dim OPVstKey, IPVstKey, VstSlno As String

        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            ocmd.Connection = Conn

            sQry = ""

            sQry = "  SELECT PT_NO PatientNo,  "
            sQry = sQry & "       CM_CODE GenericCode,  "
            sQry = sQry & "       IT_CODE ItemCode,  "
            sQry = sQry & "       MEDDESC MedicineItem "
            sQry = sQry & "  FROM " & sClinicalUser & "PATIENTALLERGIES  "
            sQry = sQry & "where  PT_NO=?  "

            ' Only allergy type 'D' counts. A row matches on the generic code, on the item code,
            ' or on any GE_CODE that medcombdetl links to the generic code.
            sQry = sQry & " AND ALLERGYTYPE='D' AND (CM_CODE=? OR IT_CODE=?  "
            sQry = sQry & " OR GE_CODE in (select GE_CODE from medcombdetl where CM_CODE=?))"
            sQry = sQry & "  "

            ocmd.CommandText = sQry
            ' OleDb binds '?' placeholders by position, not by name, so these four adds must
            ' follow the placeholder order. GenericCode is added twice because two placeholders
            ' use it.
            ocmd.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))
            ocmd.Parameters.AddWithValue("GenericCode", If(GenericCode, ""))
            ocmd.Parameters.AddWithValue("ItemCode", If(ItemCode, ""))
            ocmd.Parameters.AddWithValue("GenericCode2", If(GenericCode, ""))
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dtValidatePresc.Load(dr)
            End Using
            Conn.Close()
            ' Any matching allergy row, even one, rejects the medicine.
            If dtValidatePresc.Rows.Count > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed check also returns False, so callers cannot tell an error from a detected
            ' allergy.
            Return False

        Finally
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The returned table comes entirely from MedicineDAL.GetUOM for the given description.
    ''' </summary>
    Public Function GetDefaultUOM(ByVal UOMDesc As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtUOMDefaultFill As New DataTable
        Dim sQry As String
        Dim Conn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim dtNOS As DataTable
        Dim OPVstKey, IPVstKey, VstSlno As String
        Dim objMediDAL As New MedicineDAL

        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            ocmd.Connection = Conn
            sQry = ""

            dtUOMDefaultFill = objMediDAL.GetUOM(UOMDesc)

            Return dtUOMDefaultFill

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a medicine quantity for an inpatient. When the net billed quantity is positive, it
    ''' is billed minus doses marked given; otherwise it is the count of dose records not given or
    ''' marked 'R'. A negative result is returned as its absolute value.
    ''' </summary>
    Public Function CheckBalnceMedQty(ByVal IPNo As String, ByVal ItemCode As String) As Integer

        Dim objAppSettings As New AppSettings
        Dim Qry As String = ""
        Dim Conn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim Result As Object, resultCnt As Object
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            ocmd.Connection = Conn

            ' SUM ignores nulls. Each sum is taken as 0 when null, so no matching bill line
            ' yields 0.
            Qry = "SELECT NVL (SUM (bdn_qty), 0) - NVL (SUM (bdn_retqty), 0) SaleQty"
            Qry = Qry & "    FROM pbillmast, pbilldetl"
            Qry = Qry & "   WHERE pbillmast.bmc_slno = pbilldetl.bmc_slno"
            Qry = Qry & " AND ip_no = ?"
            Qry = Qry & " AND it_code =?"

            ocmd.CommandText = Qry
            ocmd.Parameters.AddWithValue("IPNo", If(IPNo, ""))
            ocmd.Parameters.AddWithValue("ItemCode", If(ItemCode, ""))
            ' resultCnt is an Object, so the comparison below is late-bound on the scalar returned
            ' by the query.
            resultCnt = ocmd.ExecuteScalar
            ' The command is reused for the second query, so the old parameters must be removed
            ' first or they would be bound to its placeholders.
            ocmd.Parameters.Clear()
            If resultCnt > 0 Then

                ' Net sold quantity minus the number of patdrugiven rows marked given. For
                ' example, 10 billed, 2 returned and 3 given gives 10 - 2 - 3 = 5.
                Qry = " SELECT a.SaleQty - b.markedcnt qtyonhand"
                Qry = Qry & " FROM (SELECT NVL (SUM (bdn_qty), 0) - NVL (SUM (bdn_retqty), 0) SaleQty"
                Qry = Qry & "  FROM pbillmast, pbilldetl"
                Qry = Qry & "  WHERE(pbillmast.bmc_slno = pbilldetl.bmc_slno)"
                Qry = Qry & "   AND ip_no = ?"
                Qry = Qry & "   AND it_code =  ?) a,"
                Qry = Qry & "  (SELECT COUNT (*) markedcnt"
                Qry = Qry & "  FROM(patdrugiven)"
                Qry = Qry & "   WHERE ip_no = ? AND it_code = ?"
                Qry = Qry & "  AND NVL (ptc_given, 'N') = 'Y') b "
                ocmd.Parameters.AddWithValue("IPNo", If(IPNo, ""))
                ocmd.Parameters.AddWithValue("ItemCode", If(ItemCode, ""))
                ocmd.Parameters.AddWithValue("IPNo2", If(IPNo, ""))
                ocmd.Parameters.AddWithValue("ItemCode2", If(ItemCode, ""))

            Else
                ' With nothing net billed, the count instead covers pending doses, where ptc_given
                ' is null, 'N' or 'R'.
                Qry = "SELECT COUNT (*) markedcnt"
                Qry = Qry & "     FROM patdrugiven"
                Qry = Qry & "  WHERE ip_no =? AND it_code =?"
                Qry = Qry & "  AND (NVL (ptc_given, 'N') = 'N' or NVL (ptc_given, 'N') = 'R') "
                ocmd.Parameters.AddWithValue("IPNo", If(IPNo, ""))
                ocmd.Parameters.AddWithValue("ItemCode", If(ItemCode, ""))

            End If


            ocmd.CommandText = Qry
            Result = ocmd.ExecuteScalar

            ' A negative balance is returned as its absolute value: 2 billed and 5 given gives -3,
            ' which is returned as 3.
            If Result < 0 Then
                Result = Result * (-1)
            End If


            Return Result


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            Conn.Close()
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one row for each timing defined in FREQDETL for FMCode. A freqsubdetl default time
    ''' for the description Desc and the dosage DSCode takes priority; otherwise the FREQDETL time
    ''' is used. Every row also carries the dosage quantity and the auto-time-change flag.
    ''' </summary>
    Public Function GetPrescFreqSubDetails(ByVal FMCode As String, ByVal Desc As String, Optional ByVal DSCode As Int32 = 0) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtTimingsList As New DataTable
        Dim dtTimingsList1 As New DataTable
        Dim dtTimingsList4 As New DataTable
        Dim dt As DataTable
        Dim sQry As String
        Dim Conn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim dtNOS As DataTable
        Dim sAddFields As String = ""
        Dim OPVstKey, IPVstKey, VstSlno As String
        Dim sPharDB As String = ""
        Dim dtqtyCnt As New DataTable
        Dim qtycnt As Int32 = 0
        Dim AutoTimeChange As String

        ' All six output columns are untyped, so they hold string values such as "true"/"false"
        ' and the formatted times.
        dtTimingsList1.Columns.Add("FreqName")
        dtTimingsList1.Columns.Add("FreqTime")
        dtTimingsList1.Columns.Add("EditReq")
        dtTimingsList1.Columns.Add("FMNTime")
        dtTimingsList1.Columns.Add("qty")
        dtTimingsList1.Columns.Add("AutoTimeChange")
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            ocmd.Connection = Conn
            sPharDB = objAppSettings.GetClinicalUser()
            ' FMN_TIME comes back as text with date, 12-hour time and AM/PM, so it can be parsed
            ' below and matched again in freqsubdetl.
            sAddFields = "SELECT to_char(FMN_TIME,'dd/MM/yyyy hh:mi:ss AM') FMNTime,FMC_DESC FROM FREQDETL WHERE FM_CODE=?"
            ocmd.CommandText = sAddFields
            ocmd.Parameters.AddWithValue("FMCode", If(FMCode, ""))
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dtTimingsList.Load(dr)
                dr.Close()
            End Using
            ' The dosage query below has no placeholders, so the FMCode parameter added above must
            ' be removed before it runs.
            ocmd.Parameters.Clear()
            sAddFields = "select QTY,nvl(DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange from " & sPharDB & " DOSAGEMAST "
            ' The default DSCode of 0 looks up DS_CODE '0'. When no row is found, qtycnt stays 0
            ' and AutoTimeChange is left unset.
            sAddFields = sAddFields & " WHERE DS_CODE='" & DSCode & "'"
            ocmd.CommandText = sAddFields
            Using drTmp As OleDbDataReader = ocmd.ExecuteReader
                dtqtyCnt.Load(drTmp)
                drTmp.Close()
            End Using
            ' Null quantity and flag columns default to 0 and "N".
            If Not dtqtyCnt Is Nothing Then
                If dtqtyCnt.Rows.Count > 0 Then
                    If Not IsDBNull(dtqtyCnt.Rows(0).Item("qty")) Then
                        qtycnt = dtqtyCnt.Rows(0).Item("qty")
                    Else
                        qtycnt = 0
                    End If
                    If Not IsDBNull(dtqtyCnt.Rows(0).Item("AutoTimeChange")) Then
                        AutoTimeChange = dtqtyCnt.Rows(0).Item("AutoTimeChange")
                    Else
                        AutoTimeChange = "N"
                    End If
                End If
            End If
            ' Each timing row gets a fresh result table so that a lookup from an earlier timing
            ' cannot carry over.
            For Each oRow As DataRow In dtTimingsList.Rows
                dtTimingsList4 = New DataTable
                Dim oRow1 As DataRow = dtTimingsList1.NewRow
                sAddFields = "select TO_CHAR(A.FSC_DEFTIME,'hh:mi AM')FTime,A.FSC_EDITREQ,B.QTY,nvl(B.DSC_AUTOFREQTIMECHANGE,'N') AutoTimeChange from freqsubdetl A," & sPharDB & "DOSAGEMAST B where A.fm_code=? "
                ' The parsed FMN_TIME is formatted back with the invariant culture into a mask
                ' that matches the TO_DATE pattern, so the comparison hits the same instant.
                sAddFields = sAddFields & " and A.fmn_time=TO_DATE('" & CDate(oRow.Item("FMNTime")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM')"
                sAddFields = sAddFields & " and A.FSC_DESC=?"
                sAddFields = sAddFields & " and A.fm_code=B.fm_code(+)"

                sAddFields = sAddFields & " and B.DS_CODE=" & DSCode & ""
                ocmd.CommandText = sAddFields
                ocmd.Parameters.Clear()
                ocmd.Parameters.AddWithValue("FMCode", If(FMCode, ""))
                ocmd.Parameters.AddWithValue("Desc", If(Desc, ""))
                Using dr As OleDbDataReader = ocmd.ExecuteReader
                    dtTimingsList4.Load(dr)
                    dr.Close()
                End Using
                ' A sub-detail row supplies the default time, and EditReq is "true" only when
                ' FSC_EDITREQ is exactly 'Y'.
                If dtTimingsList4.Rows.Count > 0 Then
                    oRow1.Item("FreqTime") = dtTimingsList4.Rows(0).Item("FTime")
                    oRow1.Item("FreqName") = oRow.Item("FMC_DESC")
                    If Not IsDBNull(dtTimingsList4.Rows(0).Item("FSC_editreq")) Then
                        If dtTimingsList4.Rows(0).Item("FSC_editreq") = "Y" Then
                            oRow1.Item("EditReq") = "true"
                        Else
                            oRow1.Item("EditReq") = "false"
                        End If
                    Else
                        oRow1.Item("EditReq") = "false"
                    End If

                    oRow1.Item("FMNTime") = oRow.Item("FMNTime")
                    oRow1.Item("qty") = qtycnt
                    oRow1.Item("AutoTimeChange") = AutoTimeChange
                Else
                    ' Without a sub-detail row, the FREQDETL time itself is shown as hh:mm AM/PM
                    ' and editing is off.
                    oRow1.Item("FreqTime") = CDate(oRow.Item("FMNTime")).ToString("hh:mm tt", CultureInfo.InvariantCulture)
                    oRow1.Item("FreqName") = oRow.Item("FMC_DESC")
                    oRow1.Item("EditReq") = "false"

                    oRow1.Item("FMNTime") = oRow.Item("FMNTime")
                    oRow1.Item("qty") = qtycnt
                    oRow1.Item("AutoTimeChange") = AutoTimeChange
                End If


                dtTimingsList1.Rows.Add(oRow1)


            Next
            Return dtTimingsList1

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            Conn.Close()
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns False when patdrugiven already holds any row for this inpatient and medicine at or
    ''' after scheduletime, and True when none is found.
    ''' </summary>
    Public Function CheckSchedule(ByVal IPNo As String, ByVal MedicineCode As String, ByVal scheduletime As DateTime) As Boolean
        'To check if the record already is made in patdrugiven during edit
        Dim objAppSettings As New AppSettings
        Dim Qry As String
        Dim Conn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim Results As Integer
        Dim ObjDb As New ClassDbFunctions
        Try
            Qry = ""
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            ocmd.Connection = Conn
            Qry = "    select count(it_code) from patdrugiven where ip_no=?"
            ' The time is written with the invariant culture in 12-hour form with AM/PM, matching
            ' the hh12 and am parts of the TO_DATE mask.
            Qry = Qry & "   and it_code=? and ptd_date>= to_date('" & scheduletime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh12:mi:ss am')"
            Qry = Qry & "  order by max(ptd_date) desc"
            ocmd.CommandText = Qry
            ocmd.Parameters.AddWithValue("IPNo", If(IPNo, ""))
            ocmd.Parameters.AddWithValue("MedicineCode", If(MedicineCode, ""))
            Results = ocmd.ExecuteScalar
            ' Any existing record at or after the time, even one, returns False.
            If Results > 0 Then

                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            Conn.Close()
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns multi-dosage rows joined to their dosage master, ordered by prescription order and
    ''' then by row serial. An OPNKey of 0 and an empty VisitSLno each remove that filter.
    ''' </summary>
    Public Function LoadIPMultiDosages(ByVal OPNKey As Long, Optional ByVal VisitSLno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtIPMultiDosages As New DataTable
        Dim sQry As String
        Dim Conn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim Dt As New DataTable
        Dim iIndex As Int32 = 0
        Try
            Conn.ConnectionString = objAppSettings.GetConnectionString
            Conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()

            ocmd.Connection = Conn
            sQry = ""
            sQry = "SELECT A.IT_CODE ItemCode,A.IMN_SLNO ItemSlno,A.DS_CODE MutiDosage,"
            sQry = sQry & "A.IMN_DAYS Period,B.FM_CODE FreqCode,A.PERIOD_TYPE PeriodType,A.vsn_order,"
            sQry = sQry & "B.DSC_DESC MutiDosageDesc,decode(A.PERIOD_TYPE,'D','Days','W','Weeks','H','Hours','M','Months','Days') PeriodTypeDesc,"
            sQry = sQry & " nvl(A.IMN_DOSAGE,'0') Dose,"
            sQry = sQry & " A.EMN_CODE ExtMedCode,A.OPN_KEY as OpnKey"


            sQry = sQry & " FROM " & sClinicalUser & "IPMULTIDOSAGE A," & sClinicalUser & "DOSAGEMAST B" & " WHERE "
            ' This is an inner join, so multi-dosage rows with no DOSAGEMAST entry are left out.
            sQry = sQry & " A.DS_CODE=B.DS_CODE"
            ' OPNKey is numeric and is concatenated into the SQL as a literal; 0 means no key
            ' filter.
            If OPNKey <> 0 Then
                sQry = sQry & " AND A.OPN_KEY=" & OPNKey & " "
            End If

            ' IP_NO is the only placeholder, so it is added only when the clause is present, which
            ' keeps the placeholder and parameter counts equal.
            If VisitSLno <> "" Then
                sQry = sQry & " AND  A.IP_NO=?"
                ocmd.Parameters.AddWithValue("VisitSLno", VisitSLno)
            End If
            ' vsn_order groups rows by prescription line, and IMN_SLNO keeps the dosage steps
            ' within each line in sequence.
            sQry = sQry & " order by vsn_order,A.IMN_SLNO"
            ocmd.CommandText = sQry


            Using dr As OleDbDataReader = ocmd.ExecuteReader
                Dt.Load(dr)
            End Using

            Return Dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After logging, the error is rethrown wrapped with the original as inner exception,
            ' so callers still see the failure.
            Throw New Exception("Failed to IPLoadMultiDosages", ex)
        Finally
            ocmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
End Class
