' Reads a patient's medication data from the clinical database through OleDb for the medication
' sheet. The drug schedule, prescription history, schedule status and a count of open dose records
' each come from one method. Every method opens its own connection from AppSettings and builds the
' SQL from fixed text plus positional "?" parameters. Each one closes and disposes that connection
' itself, so no state is shared and the methods can be called in any order. On any exception they
' log through AppSettings.SaveTextToFile and return Nothing, or 0.0 for the count, so callers must
' handle that fallback.
Imports Cylaza.Sysatro.CAS.Core

Public Class MedicationSheetDAL

    ''' <summary>
    ''' Returns one row per scheduled dose for an inpatient, joined with medicine, doctor and
    ''' combination details. Passing DoCode narrows the rows to one doctor, and passing ScheduleType
    ''' "N" narrows them by schedule source. Returns Nothing if the query fails.
    ''' </summary>
    Public Function LoadMedicationSheet(ByVal IpNo As String, _
                                        Optional ByVal DoCode As String = "", _
                                        Optional ByVal ScheduleType As String = "") As DataTable
        Dim objAppSettings As New AppSettings

        Dim cn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim cm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim _mainSql As String = ""
        Try
            ' The connection and command are created outside the Try so that Finally can dispose
            ' them even when Open throws.
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn

            sql = "  SELECT DRUG_SCHEDULE.IP_NO, "
            ' External medicines have no IT_CODE, so EMN_CODE fills the IT_CODE column and the
            ' caller gets one item key per row.
            sql += "         nvl(DRUG_SCHEDULE.IT_CODE,DRUG_SCHEDULE.EMN_CODE) IT_CODE , "
            sql += "         DRUG_SCHEDULE.GIVUSER, "
            sql += "         DRUG_SCHEDULE.DO_CODE, "
            sql += "         DRUG_SCHEDULE.PTC_ONCEONLY, "
            sql += "         DRUG_SCHEDULE.PDC_SOS, "
            sql += "         DRUG_SCHEDULE.PTD_GIVENTIME, "
            sql += "         DRUG_SCHEDULE.GIVENTIME Time, "
            ' The description prefers MEDDESC, else the external description plus " - " and the
            ' packing size when one is present; an external "Syrup" with packing "100ml" gives
            ' "Syrup - 100ml".
            sql += "         nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) ITC_DESC, "
            sql += "         DOCTOR.DOC_NAME, "
            sql += "         DRUG_SCHEDULE.PDC_DOSAGE,"
            'Added for Dose Band - Started
            sql += "         DRUG_SCHEDULE.MR_DESC,"
            'Added for Dose Band - Ended
            'Added for Legend Color - Start
            sql += "         DRUG_SCHEDULE.PTD_DATETIME,"
            ' A medicine with no combination row reads as 'N', not null, for double verification.
            sql += "         DRUG_SCHEDULE.PTD_DOUBLEVERIFIEDTIME,DRUG_SCHEDULE.PTC_DOUBLEVERIFIEDUSER,nvl(MEDGENCOMB.CMC_DOUBLEVERIFICATION,'N') CMC_DOUBLEVERIFICATION,RMC_DESC,"
            ' ISTESTDOSE is likewise forced to 'Y'/'N' style by defaulting null to 'N'.
            sql += "         NVL(DRUG_SCHEDULE.PTC_TESTDOSE,'N') ISTESTDOSE,DRUG_SCHEDULE.PTC_TESTDOSEREMARK, "

            sql += "         DRUG_SCHEDULE.PTD_REJECTEDTIME,"
            sql += "         DRUG_SCHEDULE.REJECTEDTIME RejectTime,"
            sql += "         DRUG_SCHEDULE.REJECTEDUSER RejectUser,"
            sql += "         DRUG_SCHEDULE.REJECTEDREMARKS RejectRemarks,"
            sql += "         DRUG_SCHEDULE.PTD_OMITTIME,"
            sql += "         DRUG_SCHEDULE.OMITTIME OMITTIME,"
            sql += "         DRUG_SCHEDULE.OMITUSER OMITUSER,"
            'Added for Legend Color - End
            sql += "         DRUG_SCHEDULE.PDC_SLNO, DRUG_SCHEDULE.PDC_STRENGTH,DRUG_SCHEDULE.BROUGHTDRUG,DRUG_SCHEDULE.REQUESTDATE, "
            sql += "         DRUG_SCHEDULE.EnteredBy "
            sql += "    FROM DRUG_SCHEDULE DRUG_SCHEDULE, MEDDESC MEDDESC, DOCTOR DOCTOR,MEDGENCOMB,EXTMEDICINE "
            ' The (+) markers make MEDDESC, EXTMEDICINE and MEDGENCOMB outer joins, so a schedule
            ' row survives when its medicine is only internal or only external.
            sql += "   WHERE     DRUG_SCHEDULE.IT_CODE = MEDDESC.IT_CODE(+) and DRUG_SCHEDULE.EMN_CODE = EXTMEDICINE.EMN_CODE(+) "
            sql += "   AND MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE(+) "
            ' DOCTOR is an inner join, so a schedule row whose DO_CODE has no doctor record is
            ' left out.
            sql += "         AND DRUG_SCHEDULE.DO_CODE = DOCTOR.DO_CODE "

            sql += "         AND DRUG_SCHEDULE.IP_NO = ? "
            ' OleDb binds "?" placeholders by position, so each AddWithValue must run in the same
            ' order its fragment is appended; appending "" turns a Nothing argument into an empty
            ' string.
            cm.Parameters.AddWithValue("?", IpNo & "")

            ' With DoCode "" only the IP_NO parameter is bound; with "D7" a second "?" and value
            ' follow in that order.
            If (DoCode <> "") Then
                sql += "         AND DRUG_SCHEDULE.DO_CODE = ? "
                cm.Parameters.AddWithValue("?", DoCode & "")
            End If
            ' Only the exact value "N" adds this filter, and a null PTC_SCHEDULEFROM counts as
            ' 'N'; any other ScheduleType returns every schedule row.
            If (ScheduleType = "N") Then
                sql += "         AND  NVL(DRUG_SCHEDULE.PTC_SCHEDULEFROM, 'N') = 'N' "
            End If
            '17-June-2021 Alter 'DRUG_SCHEDULE.IT_CODE ASC' for loading empty medicine name items as last
            sql += "ORDER BY nvl(DRUG_SCHEDULE.IT_CODE,DRUG_SCHEDULE.EMN_CODE) ASC, DRUG_SCHEDULE.PTD_DATETIME ASC "

            cm.CommandText = sql
            Using dr = cm.ExecuteReader()
                ' DataTable.Load reads the whole reader before the Using block closes it, so the
                ' table stays valid after the connection is closed.
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the prescription rows for one item prescribed by one doctor to the patient admitted
    ''' under _ipNo, newest VSD_DATE first. Each row carries advice status and discontinuation
    ''' details, and sPdcSlno narrows the rows to one serial when it is not empty.
    ''' </summary>
    Function GetLastStatusForPrescribedMedicine(ByVal _ipNo As String, ByVal DoCode As String,
                                               ByVal ItCode As String, ByVal sPdcSlno As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim cn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim sql As String = ""

        Dim cm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim DescSql As String = ""
        Dim mainSql As String = ""
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            ' The value from GetClinicalUser is put straight in front of IPMEDICINEPRESC only;
            ' ipadmiss, doctor and users are named without it.
            sql = AppSettings.GetClinicalUser()
            cm.Connection = cn
            mainSql = " SELECT IPMEDICINEPRESC.OPN_KEY as OpnKey, "
            mainSql += "       IPMEDICINEPRESC.VSC_SLNO as VscSlno, "
            mainSql += "       to_char(IPMEDICINEPRESC.VSD_DATE,'dd/MM/yyyy hh:mi:ss am') as PrescDate, "
            mainSql += "       IPMEDICINEPRESC.PT_NO as PtNo, "
            mainSql += "       IPMEDICINEPRESC.DO_CODE as DoCode, "
            mainSql += "       Doctor.doc_name as docName, "
            mainSql += "       IPMEDICINEPRESC.IT_CODE as ItemCode, "
            ' ADV_STATUS defaults to '0' and the user name falls back from real name to login
            ' name, then is init-capped.
            mainSql += "       nvl(IPMEDICINEPRESC.ADV_STATUS,'0') as AdvStatus,IPMEDICINEPRESC.IMC_DISCONTINUEDREASON,initcap( nvl(users.USC_REALNAME,users.USC_NAME )) USERNAME, "
            mainSql += "      to_char(IPMEDICINEPRESC.IMD_DISCONTINUEDDATE,'dd/MM/yyyy hh:mi:ss am') discontdate "
            mainSql += "  FROM " & sql & "IPMEDICINEPRESC,ipadmiss,doctor,users "
            mainSql += "  where IPMEDICINEPRESC.pt_no=ipadmiss.pt_no"
            mainSql += "  and IPMEDICINEPRESC.DO_CODE=doctor.DO_CODE"

            ' The outer join keeps prescriptions that have no discontinuing user; USERNAME is then
            ' null.
            mainSql += "  and IPMEDICINEPRESC.IMC_DISCONTUSCODE=users.US_CODE(+) "
            ' The three mandatory parameters bind in the order ip_no, DO_CODE, IT_CODE, and the
            ' optional PDC_SLNO comes last.
            mainSql += "  and ipadmiss.ip_no=?"
            cm.Parameters.AddWithValue("?", _ipNo & "")
            mainSql += "  and IPMEDICINEPRESC.DO_CODE=?"
            cm.Parameters.AddWithValue("?", DoCode & "")
            mainSql += "  and IPMEDICINEPRESC.IT_CODE=?"
            cm.Parameters.AddWithValue("?", ItCode & "")
            If (sPdcSlno <> "") Then
                mainSql += "  and IPMEDICINEPRESC.PDC_SLNO=?"
                cm.Parameters.AddWithValue("?", sPdcSlno & "")
            End If
            ' Descending date order puts the latest prescription in the first row.
            mainSql += "       Order by VSD_DATE Desc "

            cm.CommandText = mainSql
            Using dr = cm.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads schedule-master status for one item of an inpatient, matching the item through IT_CODE
    ''' or EMN_CODE. The row shows completion ('N' when null), discontinuation reason, user and
    ''' date. A non-empty pdcslno narrows it to one schedule.
    ''' </summary>
    Function GetDrugschedulestatus(ByVal _ipNo As String, ByVal pdcslno As String, ByVal ItCode As String) As DataTable

        Dim AppSettings As New AppSettings
        Dim cn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim cm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            ' PDC_DISCONTREASON is aliased IMC_DISCONTINUEDREASON, the same column name
            ' GetLastStatusForPrescribedMedicine returns.
            sql = "Select nvl(PDC_COMPLETED,'N')  PDC_COMPLETED,OTHER_DESC,PDC_DISCONTREASON IMC_DISCONTINUEDREASON ,PDC_DISCONTUSCODE,"
            sql += " to_char(PATDRUGSCHMAST.PDD_PROCESS,'dd/MM/yyyy hh:mi:ss am') discontdate,initcap( nvl(users.USC_REALNAME,users.USC_NAME )) USERNAME from PATDRUGSCHMAST,users "
            ' Highest Pdc_Slno comes first, so without a serial the first row belongs to the
            ' latest schedule for the item.
            sql += "where PATDRUGSCHMAST.IP_NO =?" & " and nvl(IT_CODE,EMN_CODE)=?" & " and PDC_DISCONTUSCODE=users.US_CODE(+) "
            cm.Parameters.AddWithValue("?", _ipNo & "")
            cm.Parameters.AddWithValue("?", ItCode & "")
            If (pdcslno <> "") Then
                sql += " and PATDRUGSCHMAST.PDC_SLNO=? "
                cm.Parameters.AddWithValue("?", pdcslno & "")
            End If
            sql += " Order By Pdc_Slno desc"
            cm.CommandText = sql
            Using dr = cm.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts PATDRUGIVEN rows for the item where both the given flag and the omit flag are 'N' or
    ''' null, optionally for one schedule serial. It returns the count as a Double.
    ''' </summary>
    Function GetDrugscheduleCompletedstatus(ByVal _ipNo As String, ByVal pdcslno As String, ByVal ItCode As String) As Double

        Dim AppSettings As New AppSettings
        Dim cn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim cm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim sql As String = ""
        Dim CompletedCount As Double

        Try
            cn.ConnectionString = AppSettings.GetConnectionString()
            cn.Open()
            cm.Connection = cn
            ' nvl(IT_CODE,EMN_CODE) matches the ItCode value against either an internal or an
            ' external medicine code, as in GetDrugschedulestatus.
            sql = "Select count(PTD_DATE)  from PATDRUGiven where IP_NO =?" & " and nvl(IT_CODE,EMN_CODE)=?" & " " & " and  NVL (PATDRUGIVEN.PTC_GIVEN, 'N') = 'N' "
            cm.Parameters.AddWithValue("?", _ipNo & "")
            cm.Parameters.AddWithValue("?", ItCode & "")

            sql += " and nvl(PTC_OMIT,'N')='N' " & " "
            If (pdcslno <> "") Then
                sql += " and PDC_SLNO=? "
                cm.Parameters.AddWithValue("?", pdcslno & "")
            End If

            cm.CommandText = sql
            ' ExecuteScalar yields the count; appending "" and applying Val turns a null result
            ' into 0 and a count of 3 into 3.0.
            CompletedCount = Val(cm.ExecuteScalar() & "")
            cn.Close()
            Return CompletedCount
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed query returns 0.0, the same value as a real count of zero.
            Return 0.0
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
