' Runs the inpatient prescription and billing lookups against an Oracle-style database (nvl,
' to_date, sysdate and (+) outer joins) over OLE DB, and turns a dosage frequency and a period
' into a total quantity. Each public method opens its own connection from AppSettings, builds its
' SQL text and binds values to positional "?" markers. It then loads the reader into a DataTable,
' or computes a value, and disposes the command and connection in Finally. Most methods first
' refresh the shared sClinicalUser field, whose value is pasted directly in front of some table
' names. GetMultipleFreq relies on AddInListParameters to expand comma-separated key lists into
' placeholders, and LoadPrescriptionFrequency and GetMultipleFreq return rows under the same
' column aliases.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Web.UI

Imports Cylaza.Sysatro.CAS.CoreBus
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.data.SqlClient
Imports System.Reflection
Imports System.Web.HttpContext

Partial Public Class IPPrescriptionDAL
#Region "IP Billing"
    ''' <summary>
    ''' Get list of billed medicines of the patient
    ''' </summary>
    ''' <param name="patientNo">Patient Number of the Patient to Receive the Medicines</param> 
    ''' <returns>List of Items Received by the Patient During the selected period</returns>
    Public Function GetBilledMedicines(ByVal _fromdate As DateTime, _
                             ByVal _todate As DateTime, _
                              ByVal PatientNo As String, Optional ByVal ipop As String = "B") As DataTable
        ' Connection string and sClinicalUser both come from this settings object, and its
        ' SaveTextToFile is the log used in the Catch block.
        Dim objSettings As New AppSettings()

        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim onecoll As DataTable
        Dim countBilledItems As DataTable

        Dim strSQL As String = ""


        onecoll = New DataTable
        countBilledItems = New DataTable

        Try
            sClinicalUser = (objSettings.GetClinicalUser)
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()


            mCommand.Connection = mConnection

            ' ROW_NUMBER numbers the result newest bill first, and within one date the largest
            ' quantity first, so slno is a display order and not a key.
            strSQL = "   select ROW_NUMBER()"
            strSQL = strSQL & "  OVER (ORDER BY PBILLMAST.BMD_DATE DESC,PBILLDETL.BDN_QTY DESC) AS slno,"
            strSQL = strSQL & " PBILLMAST.BMD_DATE, PBILLMAST.BMC_SLNO, PBILLMAST.DO_CODE, BMC_IPOP, DOCTOR.DOC_NAME, "
            strSQL = strSQL & " MEDDESC.ITC_DESC,MEDGENCOMB.CMC_DESC,PBILLDETL.BDN_QTY "
            strSQL = strSQL & "  from PBILLMAST,PBILLDETL,MEDGENCOMB,MEDDESC,DOCTOR where  "
            strSQL = strSQL & "   PBILLMAST.BMC_SLNO=PBILLDETL.BMC_SLNO"
            ' The (+) makes DOCTOR an outer join, so a bill with no matching doctor code is still
            ' returned with a null DOC_NAME.
            strSQL = strSQL & " AND PBILLMAST.DO_CODE=DOCTOR.DO_CODE(+)"
            strSQL = strSQL & "  AND PBILLMAST.PT_NO= ?"
            ' OLE DB binds by position, not by name, so the AddWithValue calls must be made in the
            ' same order as the "?" markers appear in strSQL. Here PatientNo is always first and
            ' the optional IpOp is second.
            mCommand.Parameters.AddWithValue("@PatientNo", If(PatientNo, ""))
            strSQL = strSQL & "  and  PBILLDETL.IT_CODE=MEDDESC.IT_CODE and MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE"
            ''Filtering based on Date
            If _fromdate <> DateTime.MinValue And _todate <> DateTime.MinValue Then
                ' Dates are written as dd/MM/yyyy with the invariant culture and parsed back with
                ' the same mask by to_date, so the server's date settings do not change how they
                ' are read.
                strSQL = strSQL & " AND PBILLMAST.BMD_DATE" & " BETWEEN " & " to_date('" & _fromdate.ToString("dd/MM/yyyy", _
                    CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "

                strSQL = strSQL & " to_date('" & _todate.ToString("dd/MM/yyyy", _
                    CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If

            strSQL = strSQL & "  And PBILLDETL.BDC_CANCEL='N'"

            ' "B" means no filter on BMC_IPOP, and in that case no second parameter is added. Any
            ' other value, for example "I", adds both the marker and its value.
            If ipop <> "B" Then
                strSQL = strSQL & "  AND PBILLMAST.BMC_IPOP=?"
                mCommand.Parameters.AddWithValue("@IpOp", If(ipop, ""))
            End If

            ' Both the detail line (BDC_CANCEL) and the bill master (BMC_CANCEL) must be
            ' uncancelled for a row to appear.
            strSQL = strSQL & "     and BMC_CANCEL='N' order by PBILLMAST.BMD_DATE DESC"

            mCommand.CommandText = strSQL
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                countBilledItems.Load(dr)
            End Using

            ''Closing the connection
            mConnection.Close()

            Return countBilledItems

        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                       ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                                       " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On any failure the error is logged and Nothing is returned instead of an empty
            ' table, so callers must test for Nothing.
            Return Nothing
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the number of units to supply. The dosage code's repeat interval and the prescribed
    ''' period are both converted to hours, the number of intervals in the period is rounded up, and
    ''' that count is multiplied by the per-interval quantity and, when dosage is 1 or more, by the
    ''' dosage.
    ''' </summary>
    Public Function GetTotalMedCount(ByVal FrequencyCode As Integer, ByVal dosage As Double, ByVal DosageUnit As String, ByVal Period As Integer, ByVal PeriodType As String, Optional ByVal ItemCode As String = "", Optional ByVal GenericCode As String = "") As Double
        Dim objSettings As New AppSettings()
        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand

        Dim strQuery As String = ""

        Dim QTY As Double = 0
        ' These defaults are replaced by the dosagemast row. When that row has null DURATION or
        ' DURTYPE, the nvl calls in the query supply the same 1 and "D".
        Dim DURATION As Integer = 1
        Dim DURTYPE As String = "D"
        Dim IntPeriod As Integer = 0
        Dim IntFreq As Integer = 0

        Dim varResult As Double = 0

        Try
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            sClinicalUser = (objSettings.GetClinicalUser)

            mCommand.Connection = mConnection

            ''Get the Day Duration
            strQuery = " Select QTY,nvl(DURATION,1) DURATION,nvl(DURTYPE,'D') DURTYPE from " & sClinicalUser & "dosagemast where DS_CODE=" & FrequencyCode
            mCommand.CommandText = strQuery
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                If dr.HasRows() Then
                    dr.Read()
                    QTY = CType(dr.GetValue(0), Double)
                    DURATION = CType(dr.GetValue(1), Integer)
                    DURTYPE = CStr(dr.GetValue(2))
                Else
                    ' An unknown frequency code gives 0 units. The Finally block still disposes
                    ' the command and connection because the return happens inside Try.
                    Return 0
                End If
            End Using

            ' Months are counted as 30 days and years as 365. A PeriodType outside H, D, W, M and
            ' Y leaves IntPeriod at 0, and the result is then 0.
            If PeriodType = "H" Then
                IntPeriod = Period
            ElseIf PeriodType = "D" Then
                IntPeriod = Period * 24
            ElseIf PeriodType = "W" Then
                IntPeriod = Period * 24 * 7
            ElseIf PeriodType = "M" Then
                IntPeriod = Period * 24 * 30
            ElseIf PeriodType = "Y" Then
                IntPeriod = Period * 24 * 365
            End If

            ' The frequency's duration is brought to hours with the same conversion table, so the
            ' two values can be divided directly.
            If DURTYPE = "H" Then
                IntFreq = DURATION
            ElseIf DURTYPE = "D" Then
                IntFreq = DURATION * 24
            ElseIf DURTYPE = "W" Then
                IntFreq = DURATION * 24 * 7
            ElseIf DURTYPE = "M" Then
                IntFreq = DURATION * 24 * 30
            ElseIf DURTYPE = "Y" Then
                IntFreq = DURATION * 24 * 365
            End If

            ' VB's / operator gives a Double even for Integer operands, so Ceiling rounds up
            ' partial intervals. For example, 5 days is 120 h and a daily frequency is 24 h,
            ' giving 5 intervals; with QTY 3 and dosage 2 the result is 30. For a 3-day period
            ' with a weekly frequency, 72/168 rounds up to 1 interval. Below 1, the dosage is
            ' ignored and only the quantity is rounded.
            If dosage < 1 Then 'Frequency perday
                varResult = Math.Ceiling(Math.Ceiling(IntPeriod / IntFreq) * QTY)
            Else
                varResult = Math.Ceiling(IntPeriod / IntFreq) * QTY * dosage
            End If
            mConnection.Close()
            Return varResult

        Catch ex As Exception
            objSettings.SaveTextToFile("IPPrescriptions GetTotalMedCount:" & ex.Message, Nothing, "", "")
            ' Unlike the table lookups, failures here are rethrown wrapped, so a caller never
            ' mistakes an error for a zero quantity.
            Throw New Exception("Failed to Get total quantity", ex)
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per scheduled administration time for the IP number's active prescriptions,
    ''' ordered by time of day.
    ''' </summary>
    Public Function LoadPrescriptionFrequency(Optional ByVal OpnKey As Long = 0, Optional ByVal IPNo As String = "", Optional ByVal sAuoSchedule As String = "N") As DataTable
        Dim objSettings As New AppSettings()

        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand

        Dim dtPresc As DataTable

        Dim strSQL As String = ""
        dtPresc = New DataTable
        Try
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            sClinicalUser = (objSettings.GetClinicalUser)

            mCommand.Connection = mConnection

            strSQL = " SELECT nvl(PATDRUGSCHMAST.It_code,PATDRUGSCHMAST.EMN_CODE) ItemCode, "
            strSQL = strSQL & "  patdrugschdetl.fm_code FreqId, "
            strSQL = strSQL & "  TO_CHAR(patdrugschdetl.fmn_time,'hh:mi AM') FreqTime, "
            strSQL = strSQL & "  patdrugschdetl.FMC_DESC FreqName, "
            strSQL = strSQL & "  patdrugschdetl.fm_code FreqCode, "
            strSQL = strSQL & "  TO_CHAR(patdrugschdetl.fmn_time,'hh:mi AM') FMNTime, "
            ' The constant columns AutoTimeChange, qty and EditReq give this result the same
            ' aliases that GetMultipleFreq returns, with qty fixed at 0 and the flags at 'N'.
            strSQL = strSQL & "  'N' AutoTimeChange, "
            strSQL = strSQL & "  0 qty, "
            strSQL = strSQL & "  'N' EditReq, "
            strSQL = strSQL & "  freqmast.FMC_DESC FreqDescription,patdrugschdetl.PDC_SLNO,patdrugschdetl.slno "
            strSQL = strSQL & " FROM PatDrugSchMast, "
            strSQL = strSQL & "  patdrugschdetl, "
            strSQL = strSQL & "  freqmast,"
            strSQL = strSQL & sClinicalUser & "IPMEDICINEPRESC,"
            strSQL = strSQL & sClinicalUser & "dosagemast "
            strSQL = strSQL & " WHERE PatDrugSchMast.pdc_slno=patdrugschdetl.pdc_slno "
            strSQL = strSQL & " and PatDrugSchMast.ip_no=patdrugschdetl.ip_no "
            strSQL = strSQL & " AND PatDrugSchMast.pdn_opnkey=IPMEDICINEPRESC.opn_key "
            strSQL = strSQL & " AND nvl(PatDrugSchMast.it_code,PatDrugSchMast.EMN_CODE) = nvl(IPMEDICINEPRESC.it_code,IPMEDICINEPRESC.EMN_CODE) "
            strSQL = strSQL & " AND PatDrugSchMast.pdn_opnkey=patdrugschdetl.pdN_opnkey "
            strSQL = strSQL & " AND patdrugschdetl.fm_code=freqmast.fm_code(+) "
            strSQL = strSQL & " AND IPMEDICINEPRESC.ds_code=dosagemast.ds_code(+) "
            ' A prescription with a null IMC_STATUS counts as active.
            strSQL = strSQL & " and nvl(IMC_STATUS,'Y')='Y' "

            If (sAuoSchedule = "N") Then
                ' Oracle date arithmetic is in days, so the minutes in DSN_IPACTIVEPRESCDURMIN are
                ' divided by 1440. With 30 minutes, a prescription that ended up to 30 minutes ago
                ' is still included. A null value means the end date must not be in the past. When
                ' sAuoSchedule is not "N", ended prescriptions are kept as well.
                strSQL = strSQL & " AND IMD_PRESCENDDATE  >=sysdate-(NVL(DSN_IPACTIVEPRESCDURMIN,0)/(24*60)) "
            End If

            strSQL = strSQL & " AND PatDrugSchMast.ip_no     =? "
            mCommand.Parameters.AddWithValue("@IPNo", If(IPNo, ""))

            ' Grouping by every selected column removes duplicate rows produced by the joins. The
            ' ORDER BY re-parses the time so rows sort as time values rather than as 'hh:mi AM'
            ' text.
            strSQL = strSQL & " group by NVL(PATDRUGSCHMAST.It_code,PATDRUGSCHMAST.EMN_CODE),"
            strSQL = strSQL & "  patdrugschdetl.fm_code, patdrugschdetl.FMC_DESC,"
            strSQL = strSQL & "  TO_CHAR(patdrugschdetl.fmn_time,'hh:mi AM'),"
            strSQL = strSQL & "  freqmast.FMC_DESC,"
            strSQL = strSQL & "  patdrugschdetl.fm_code,patdrugschdetl.slno,"
            strSQL = strSQL & "  TO_CHAR(patdrugschdetl.fmn_time,'hh:mi AM'),to_date(TO_CHAR(patdrugschdetl.fmn_time,'dd/MM.yyy hh:mi:ss AM'),'dd/MM.yyy hh:mi:ss AM'),patdrugschdetl.PDC_SLNO,"
            strSQL = strSQL & "  freqmast.FMC_DESC order by to_date(TO_CHAR(patdrugschdetl.fmn_time,'dd/MM.yyy hh:mi:ss AM'),'dd/MM.yyy hh:mi:ss AM')"

            mCommand.CommandText = strSQL

            Using dr As OleDbDataReader = mCommand.ExecuteReader
                dtPresc.Load(dr)
            End Using

            'Closing the connection
            mConnection.Close()
            Return dtPresc
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                          ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & _
                          " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures are logged and rethrown wrapped, so callers never receive Nothing from this
            ' method.
            Throw New Exception("Failed to Load LoadPrescriptionFrequency", ex)
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the highest Vsn_order for the IP number across regular and verbal orders, so a new
    ''' order can be numbered after both.
    ''' </summary>
    Public Function GetMax_VsnOrder(ByVal IPNo As String) As Integer
        Dim objSettings As New AppSettings()
        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtpvMaxVsOrder As New DataTable
        Try
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            sClinicalUser = (objSettings.GetClinicalUser)
            mCommand.Connection = mConnection
            ' The FULL OUTER JOIN keeps an IP number that has orders in only one of the two
            ' tables. The nvl around each max turns "no rows" into 0.
            strQuery = "select Nvl(max(" & sClinicalUser & "ipmedicinepresc.Vsn_order),0) Max_VsnOrder,Nvl(max(ipmedicinepresc_verbalorder.Vsn_order),0) Max_VsnOrder1 from " & sClinicalUser & "ipmedicinepresc FULL OUTER JOIN ipmedicinepresc_verbalorder "
            strQuery = strQuery & " On  " & sClinicalUser & "ipmedicinepresc.VSC_SLNO = ipmedicinepresc_verbalorder.ip_no "
            strQuery = strQuery & " WHERE (ipmedicinepresc.vsc_slno    = ?  Or Ip_no = ?)"
            ' Both markers take the same IP number, once for each table's key column, and they are
            ' bound in that order.
            mCommand.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            mCommand.Parameters.AddWithValue("@IPNo1", If(IPNo, ""))
            mCommand.CommandText = strQuery
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                dtpvMaxVsOrder.Load(dr)
            End Using
            Dim maxVsnOrder As Integer = 0
            If dtpvMaxVsOrder.Rows.Count > 0 Then

                ' The larger of the two maxima wins. For example, 4 regular and 7 verbal gives 7.
                ' The DBNull branches cover either column being null, and with no orders at all
                ' the result is 0.
                If Not IsDBNull(dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder")) AndAlso IsDBNull(dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder1")) Then
                    maxVsnOrder = dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder")
                ElseIf Not IsDBNull(dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder1")) AndAlso IsDBNull(dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder")) Then
                    maxVsnOrder = dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder1")
                ElseIf dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder") > dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder1") Then
                    maxVsnOrder = dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder")
                Else
                    maxVsnOrder = dtpvMaxVsOrder.Rows(0).Item("Max_VsnOrder1")
                End If
            End If
            ' This is only set on success. A failure is logged and rethrown wrapped, so it is not
            ' confused with an IP number with no orders.
            GetMax_VsnOrder = maxVsnOrder
        Catch ex As Exception
            objSettings.SaveTextToFile("Failed to GetMax_VsnOrder :(" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed to GetMax_VsnOrder", ex)
        Finally
            mConnection.Close()
            mCommand.Dispose()
            mConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the multi-dose quantity rows for the given IP number and lists of order keys and
    ''' serial numbers. The aliases match LoadPrescriptionFrequency, with EditReq 'true' and the
    ''' IMN_SLNO used as FreqId.
    ''' </summary>
    Public Function GetMultipleFreq(ByVal IPNo As String, ByVal OpnKeys As String, ByVal Slno As String) As DataTable
        Dim objSettings As New AppSettings()
        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtMultiFerq As New DataTable
        Try
            'Open Connection


            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            sClinicalUser = (objSettings.GetClinicalUser)
            mCommand.Connection = mConnection
            strQuery = "SELECT patdrugschdetl.IMN_SLNO AS FreqId, "
            strQuery = strQuery & "  '' FreqName, "
            strQuery = strQuery & "  To_char(patdrugschdetl.FMN_TIME,'hh:mi AM') FreqTime, "
            strQuery = strQuery & "  patdrugschdetl.FM_CODE FreqCode, "
            strQuery = strQuery & "  " & sClinicalUser & "ipmultidosage.It_code ItemCode, "
            strQuery = strQuery & "  'true' EditReq, "
            strQuery = strQuery & "  '' FMNTime, "
            strQuery = strQuery & "  IPN_MultiDosQty AS qty, "
            strQuery = strQuery & "  'false' AutoTimeChange, "
            strQuery = strQuery & "  '' FreqDescription, "
            strQuery = strQuery & "  patdrugschdetl.PDC_SLNO , "
            strQuery = strQuery & "  " & sClinicalUser & "ipmultidosage.IMN_SLNO SLNO, "
            strQuery = strQuery & "  " & sClinicalUser & "ipmultidosage.IMN_Dosage Dosage, "
            strQuery = strQuery & "  " & sClinicalUser & "ipmultidosage.Vsn_Order "
            strQuery = strQuery & " FROM patdrugschdetl, "
            strQuery = strQuery & "   " & sClinicalUser & "ipmedicinepresc, "
            strQuery = strQuery & "   " & sClinicalUser & "ipmultidosage "
            strQuery = strQuery & " WHERE " & sClinicalUser & "ipmedicinepresc.OPN_Key = patdrugschdetl.pdn_opnkey "
            strQuery = strQuery & " AND " & sClinicalUser & " ipmedicinepresc.vsc_slno = patdrugschdetl.ip_no"
            strQuery = strQuery & " AND " & sClinicalUser & " ipmedicinepresc.PDC_SLNO  = patdrugschdetl.PDC_SLNO"
            strQuery = strQuery & " AND " & sClinicalUser & " ipmedicinepresc.slno = patdrugschdetl.slno   "
            strQuery = strQuery & " AND patdrugschdetl.IP_NO                       = " & sClinicalUser & " ipmultidosage.IP_NO"
            strQuery = strQuery & " AND patdrugschdetl.pdn_opnkey = " & sClinicalUser & "ipmultidosage.OPN_Key"
            strQuery = strQuery & " AND " & sClinicalUser & "ipmedicinepresc.vsn_order = " & sClinicalUser & "ipmultidosage.vsn_order"
            strQuery = strQuery & " AND patdrugschdetl.imn_slno                    = " & sClinicalUser & "ipmultidosage.imn_slno"
            strQuery = strQuery & " AND patdrugschdetl.ip_no                       = ? "
            ' Parameter order follows the text: IPNo first, then the OpnKeys, then the Slno
            ' values. AddInListParameters adds its values as each line is concatenated, left to
            ' right, which keeps that order.
            mCommand.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            strQuery = strQuery & " AND patdrugschdetl.pdn_OpnKey                  In (" & AddInListParameters(mCommand, OpnKeys, "OpnKey") & ")"
            strQuery = strQuery & " AND patdrugschdetl.slno                  In (" & AddInListParameters(mCommand, Slno, "Slno") & ")"

            mCommand.CommandText = strQuery
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                dtMultiFerq.Load(dr)
            End Using
            Return dtMultiFerq
        Catch ex As Exception
            objSettings.SaveTextToFile("Failed to GetMax_VsnOrder :(" & ex.Message, Nothing, "", "")
            ' On failure the error is logged and Nothing is returned, so callers must check for
            ' Nothing before reading rows.
            Return Nothing
        Finally
            mConnection.Close()
            mCommand.Dispose()
            mConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns a comma-separated list into one "?" per element and binds each element in order on
    ''' cmd, returning the markers joined by commas. Surrounding spaces and single quotes are
    ''' stripped, so "'12', '15'" binds "12" and "15" and returns "?,?". A Nothing or empty list
    ''' still yields one "?" bound to an empty string.
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal values As String, ByVal prefix As String) As String
        Dim placeholders As New List(Of String)
        Dim items As String() = If(values, "").Split(","c)
        For i As Integer = 0 To items.Length - 1
            placeholders.Add("?")
            ' The index suffix only keeps the names distinct. OLE DB matches the values to the
            ' markers by position.
            cmd.Parameters.AddWithValue("@" & prefix & i.ToString(CultureInfo.InvariantCulture), items(i).Trim().Trim("'"c).Trim())
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function
    ''' <summary>
    ''' Returns each administration time of the dosage code's frequency, with the gap in hours since
    ''' the previous time.
    ''' </summary>
    Public Function GetFreqTimeIntrvl(ByVal DsCode As String) As DataTable
        Dim objSettings As New AppSettings()
        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtMultiFerq As New DataTable
        Try
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            sClinicalUser = (objSettings.GetClinicalUser)
            mCommand.Connection = mConnection
            strQuery = " SELECT qty, "
            strQuery = strQuery & "    fmn_time, "
            ' LAG gives the previous time in time order, and the first row defaults to its own
            ' time, so its gap is 0. Both sides are reduced to hh24:mi and parsed the same way, so
            ' only the time of day counts. The day difference times 24 gives hours: 08:00 then
            ' 14:00 gives 6.
            strQuery = strQuery & "    (to_date(TO_CHAR(fmn_time,'hh24:mi'),'hh24:mi') -to_date(LAG(TO_CHAR(fmn_time,'hh24:mi'), 1, TO_CHAR(fmn_time,'hh24:mi')) OVER (ORDER BY fmn_time),'hh24:mi') )*24 MinHour "
            strQuery = strQuery & "  FROM freqdetl, "
            strQuery = strQuery & "    " & sClinicalUser & "dosagemast "
            strQuery = strQuery & "  WHERE freqdetl.fm_code=dosagemast.fm_code "
            strQuery = strQuery & "  AND ds_code           = ?"
            mCommand.Parameters.AddWithValue("@DsCode", If(DsCode, ""))
            mCommand.CommandText = strQuery
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                dtMultiFerq.Load(dr)
            End Using
            Return dtMultiFerq
        Catch ex As Exception
            objSettings.SaveTextToFile("Failed to GetFreqTimeIntrvl :(" & ex.Message, Nothing, "", "")
            ' On failure this returns Nothing after logging, not an empty table.
            Return Nothing
        Finally
            mConnection.Close()
            mCommand.Dispose()
            mConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the admission date row or rows for the patient number and IP number pair. PtNo and
    ''' IpNo are bound in the order of their markers.
    ''' </summary>
    Public Function GetAdmitDate(ByVal ptno As String, ByVal ipno As String) As DataTable
        Dim objSettings As New AppSettings()
        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim dtAdmit As New DataTable
        Try
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            mCommand.Connection = mConnection
            strQuery = " SELECT ipd_date FROM IPADMISS WHERE PT_NO =? AND IP_NO =?"
            mCommand.Parameters.AddWithValue("@PtNo", If(ptno, ""))
            mCommand.Parameters.AddWithValue("@IpNo", If(ipno, ""))

            mCommand.CommandText = strQuery
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                dtAdmit.Load(dr)
            End Using
            Return dtAdmit
        Catch ex As Exception
            objSettings.SaveTextToFile("IPPrescriptionDAL ; " & _
                                "Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & _
                                "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the scheme's discount and co-pay percentages for an item. Head-office-controlled
    ''' installations are also filtered by the session's head office code.
    ''' </summary>
    Public Function GetMedSchemeInfo(ByVal ItCode As String, ByVal scCode As String) As DataTable
        Dim objSettings As New AppSettings()
        Dim mConnection As New OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim strQuery As String = ""
        Dim Hoflag As String
        Dim dtSchemeInfo As New DataTable

        Hoflag = ""
        Try
            'Open Connection
            mConnection.ConnectionString = objSettings.GetConnectionString
            mConnection.Open()
            mCommand.Connection = mConnection

            ' ExecuteScalar reads the first column of the first HOSPITAL row. If that table has no
            ' row, ToString on Nothing fails and the Catch block returns Nothing.
            strQuery = "SELECT nvl(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL"
            mCommand.CommandText = strQuery
            Hoflag = mCommand.ExecuteScalar.ToString()

            ' The same command is reused. The first query had no parameters, so the ScCode and
            ' ItCode values added here match the first two markers in order. Null percentages come
            ' back as 0, and only schemes with SC_STATUS 'Y' qualify.
            strQuery = "  select NVL(SC_DISCPER,0) SC_DISCPER,NVL(SMN_IPDISPER,0) SMN_IPDISPER,NVL(SMN_COPAYPER,0) SMN_COPAYPER,NVL(SMN_IPCOPAYPER,0) SMN_IPCOPAYPER from schememedicine where NVL(SC_STATUS,'N') = 'Y' AND SC_CODE= ? AND IT_CODE =?"
            mCommand.Parameters.AddWithValue("@ScCode", If(scCode, ""))
            mCommand.Parameters.AddWithValue("@ItCode", If(ItCode, ""))
            ' Only when the flag is "Y" is a third marker added, bound to the session's "hoCode".
            ' A missing session value is bound as an empty string.
            If Hoflag.Trim = "Y" Then 'Head office controlled
                strQuery = strQuery & " AND SCC_MHCODE =? "
                mCommand.Parameters.AddWithValue("@HoCode", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            End If
            mCommand.CommandText = strQuery
            Using dr As OleDbDataReader = mCommand.ExecuteReader
                dtSchemeInfo.Load(dr)
            End Using

            Return dtSchemeInfo

        Catch ex As Exception
            objSettings.SaveTextToFile("IPPrescriptionDAL ; " & _
                                "Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & _
                                "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Any failure, including the flag lookup, is logged and returns Nothing.
            Return Nothing
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function
#End Region

End Class
