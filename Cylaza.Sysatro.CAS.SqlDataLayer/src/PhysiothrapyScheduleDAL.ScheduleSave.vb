' Saves a physiotherapy request and its schedule through one private routine used for both insert
' and update. The flag decides only whether a new code is generated and whether the main row is
' inserted or updated. After the main row, the diagnoses are deleted and rewritten. For the listed
' procedures, every affected date and session is first cleared and then refilled, and each slot
' gets a result row only if it has none. One command object is reused for every statement, so its
' parameters are cleared before each new one, and a single transaction commits or rolls back all
' of it.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PhysiothrapyScheduleDAL

    ''' <summary>
    ''' Saves a new physiotherapy request with its schedule in one transaction: the PHYSIOTHERAPY
    ''' row (next PHYSIOCODE, set on the DTO), its PHYSIOTHERAPY_DIAGNOSIS rows, and per scheduled
    ''' procedure a PHYSIOTHERAPY_PROCEDURE row plus one PHYSIOTHERAPYRESULT row (status 'N') per
    ''' date and session; the rows LoadDetails, LoadDiagnosis, GetprevScheduledates and
    ''' getprevprocedures read. PAT_TYPE is 'I' for OPIP "IP", else 'O'. _OpConsultDto and
    ''' CModule are not used. False after rollback and logging on failure.
    ''' </summary>
    Public Function PhysiotherapyInsert(ByVal PhysioDto As PhysiotherapyScheduleDto, ByVal _diagnosis As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal _procedurelist As List(Of PhysiotherapyprocedureDto), ByVal OPIP As String, Optional ByVal _OpConsultDto As OpConsultDto = Nothing, Optional ByVal CModule As String = "") As Boolean
        Return SavePhysiotherapy(PhysioDto, _diagnosis, _procedurelist, OPIP, False)
    End Function

    ''' <summary>
    ''' Updates the PHYSIOTHERAPY row of PhysioTherapyCode, replaces its diagnoses and rewrites the
    ''' procedures of the dates and sessions in _procedurelist as PhysiotherapyInsert writes them
    ''' (result rows already there are kept). callfrom is not used.
    ''' </summary>
    Public Function PhysiotherapyUpdate(ByVal PhysioDto As PhysiotherapyScheduleDto, ByVal _diagnosis As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal _procedurelist As List(Of PhysiotherapyprocedureDto), ByVal OPIP As String, ByVal callfrom As String) As Boolean
        Return SavePhysiotherapy(PhysioDto, _diagnosis, _procedurelist, OPIP, True)
    End Function

    Private Function SavePhysiotherapy(ByVal PhysioDto As PhysiotherapyScheduleDto, ByVal _diagnosis As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal _procedurelist As List(Of PhysiotherapyprocedureDto), ByVal OPIP As String, ByVal isUpdate As Boolean) As Boolean
        Dim ObjAppSettings As New AppSettings
        Dim ObjOleDbCommand As New OleDbCommand
        Dim ObjOleDbTransaction As OleDbTransaction = Nothing
        Dim ObjOleDbConnection As New OleDbConnection
        Dim sSQL As String = ""
        ' Patient type and hospital code are worked out once and reused for the main, procedure
        ' and result rows, so all rows of one save carry the same values.
        Dim patType As String = If(OPIP = "IP", "I", "O")
        Dim hoCode As Object = HttpContext.Current.Session("HoCode")
        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            ObjOleDbCommand.Connection = ObjOleDbConnection
            ObjOleDbTransaction = ObjOleDbConnection.BeginTransaction
            ObjOleDbCommand.Transaction = ObjOleDbTransaction

            With PhysioDto
                If Not isUpdate Then
                    ' Only an insert draws a new code (NVL makes the first one 1); an update keeps
                    ' the code already on the DTO and uses it in the WHERE clause.
                    ObjOleDbCommand.CommandText = "SELECT NVL(MAX(PHYSIOCODE),0)+1 FROM " & sClinicalUser & "PHYSIOTHERAPY"
                    .PhysioTherapyCode = ObjOleDbCommand.ExecuteScalar()
                    ' PHYSIOCODE is last in the column list so that the one parameter sequence
                    ' below matches both this INSERT and the UPDATE, which ends with WHERE
                    ' PHYSIOCODE=?; each takes twenty-three values.
                    sSQL = "INSERT INTO " & sClinicalUser & "PHYSIOTHERAPY (PT_NO,VSC_SLNO,VSD_DATE,IP_NO,ADM_DATE,DO_CODE,DEPT_CODE,PAT_TYPE,DIAGNOSIS,TREATMENT,"
                    sSQL &= "STATUS,REQ_STATUS,PHYSIO_DOCODE,PHY_STARTDATE,PHY_ENDDATE,PHY_REFDOCODE,PHC_REFEREDFROM,CV_SLNO,PHN_DURATION,PHC_AUTOGENSCHEDULEIP,"
                    sSQL &= "US_CODE,PHY_MHCODE,PHY_REQDATE,ENT_DATE,PHYSIOCODE) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE,SYSDATE,?)"
                Else
                    ' The update rewrites every column from the DTO and refreshes ENT_DATE,
                    ' leaving PHY_REQDATE as first stored.
                    sSQL = "UPDATE " & sClinicalUser & "PHYSIOTHERAPY SET PT_NO=?,VSC_SLNO=?,VSD_DATE=?,IP_NO=?,ADM_DATE=?,DO_CODE=?,DEPT_CODE=?,PAT_TYPE=?,DIAGNOSIS=?,TREATMENT=?,"
                    sSQL &= "STATUS=?,REQ_STATUS=?,PHYSIO_DOCODE=?,PHY_STARTDATE=?,PHY_ENDDATE=?,PHY_REFDOCODE=?,PHC_REFEREDFROM=?,CV_SLNO=?,PHN_DURATION=?,PHC_AUTOGENSCHEDULEIP=?,"
                    sSQL &= "US_CODE=?,PHY_MHCODE=?,ENT_DATE=SYSDATE WHERE PHYSIOCODE=?"
                End If
                ObjOleDbCommand.CommandText = sSQL
                PhyParam(ObjOleDbCommand, .PtNo)
                PhyParam(ObjOleDbCommand, .VisitSlno)
                ' Visit and admission fields are written as the DTO holds them whatever OPIP is,
                ' and only PAT_TYPE follows OPIP; unset dates become NULL through PhyDate.
                PhyParam(ObjOleDbCommand, PhyDate(.VisitDate))
                PhyParam(ObjOleDbCommand, .IpNo)
                PhyParam(ObjOleDbCommand, PhyDate(.AdmissionDate))
                PhyParam(ObjOleDbCommand, .DocCode)
                PhyParam(ObjOleDbCommand, .DeptCode)
                PhyParam(ObjOleDbCommand, patType)
                PhyParam(ObjOleDbCommand, Trim(.Diagnosis))
                PhyParam(ObjOleDbCommand, Trim(.Treatment))
                PhyParam(ObjOleDbCommand, If(String.IsNullOrEmpty(.Status), "Y", .Status))
                PhyParam(ObjOleDbCommand, .ReqStatus)
                PhyParam(ObjOleDbCommand, .PhysioDoCode)
                PhyParam(ObjOleDbCommand, PhyDate(.PhysioStartDate))
                PhyParam(ObjOleDbCommand, PhyDate(.PhysioEndDate))
                PhyParam(ObjOleDbCommand, .refdocode)
                PhyParam(ObjOleDbCommand, .reffrom)
                PhyParam(ObjOleDbCommand, .cvslo)
                ' The duration text is turned into a number with Val: empty text gives NULL, "45
                ' min" gives 45, and text with no leading digits gives 0.
                PhyParam(ObjOleDbCommand, If(String.IsNullOrEmpty(.phyduration), Nothing, CObj(Val(.phyduration))))
                PhyParam(ObjOleDbCommand, .autogenschedule)
                ' The DTO's user code wins, and the session's UserCode is used only when it is
                ' Nothing.
                PhyParam(ObjOleDbCommand, If(.uscode, HttpContext.Current.Session("UserCode")))
                PhyParam(ObjOleDbCommand, hoCode)
                PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                ObjOleDbCommand.ExecuteNonQuery()

                ' The twenty-three main-row parameters must be removed before the one-placeholder
                ' DELETE runs.
                ObjOleDbCommand.Parameters.Clear()
                ' Deleting in both modes makes the diagnosis list the complete new set, so a
                ' Nothing list leaves the request with no diagnosis rows.
                ObjOleDbCommand.CommandText = "DELETE FROM " & sClinicalUser & "PHYSIOTHERAPY_DIAGNOSIS WHERE PDN_PHYSIOCODE=?"
                PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                ObjOleDbCommand.ExecuteNonQuery()
                If _diagnosis IsNot Nothing Then
                    ObjOleDbCommand.CommandText = "INSERT INTO " & sClinicalUser & "PHYSIOTHERAPY_DIAGNOSIS (PDN_PHYSIOCODE,PDN_DIAGCODE,PDC_REMARKS) VALUES (?,?,?)"
                    For Each diag As PhysiotherapyScheduleDiagnosisDto In _diagnosis
                        ObjOleDbCommand.Parameters.Clear()
                        PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                        PhyParam(ObjOleDbCommand, diag.diagcode)
                        PhyParam(ObjOleDbCommand, diag.diagremark)
                        ObjOleDbCommand.ExecuteNonQuery()
                    Next
                End If

                ' With a Nothing list, procedure and result rows stay as they were; slots not
                ' named in the list are never touched.
                If _procedurelist IsNot Nothing Then
                    ' The procedures of each date and session are replaced.
                    For Each proc As PhysiotherapyprocedureDto In _procedurelist
                        ObjOleDbCommand.Parameters.Clear()
                        ' TRUNC on the stored date and .Date on the parameter make the match
                        ' ignore the time of day.
                        ObjOleDbCommand.CommandText = "DELETE FROM " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE WHERE PHYSIOCODE=? AND TRUNC(PHY_DATE)=? AND PSN_SLNO=?"
                        PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                        PhyParam(ObjOleDbCommand, proc.phydate.Date)
                        PhyParam(ObjOleDbCommand, proc.psn_slno)
                        ObjOleDbCommand.ExecuteNonQuery()
                    Next
                    For Each proc As PhysiotherapyprocedureDto In _procedurelist
                        ObjOleDbCommand.Parameters.Clear()
                        ' The text is rebuilt on each pass because the count query below replaces
                        ' CommandText; EDT_DATE takes SYSDATE, leaving sixteen placeholders.
                        sSQL = "INSERT INTO " & sClinicalUser & "PHYSIOTHERAPY_PROCEDURE (PHYSIOCODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,DEPT_CODE,US_CODE,EDT_DATE,PAT_TYPE,"
                        sSQL &= "PHYSIODO_CODE,PPC_MHCODE,PHY_DATE,PHY_TIMES,PHY_REMARKS,PD_CODE,PPC_RESULTSTATUS,PSN_SLNO) VALUES (?,?,?,?,?,?,?,SYSDATE,?,?,?,?,?,?,?,?,?)"
                        ObjOleDbCommand.CommandText = sSQL
                        PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                        PhyParam(ObjOleDbCommand, .PtNo)
                        PhyParam(ObjOleDbCommand, .VisitSlno)
                        PhyParam(ObjOleDbCommand, .IpNo)
                        PhyParam(ObjOleDbCommand, .DocCode)
                        PhyParam(ObjOleDbCommand, .DeptCode)
                        PhyParam(ObjOleDbCommand, HttpContext.Current.Session("UserCode"))
                        PhyParam(ObjOleDbCommand, patType)
                        PhyParam(ObjOleDbCommand, .PhysioDoCode)
                        PhyParam(ObjOleDbCommand, hoCode)
                        PhyParam(ObjOleDbCommand, proc.phydate.Date)
                        PhyParam(ObjOleDbCommand, proc.times)
                        PhyParam(ObjOleDbCommand, proc.ph_remark)
                        PhyParam(ObjOleDbCommand, proc.pd_code)
                        ' A procedure without a result status is stored as 'N'.
                        PhyParam(ObjOleDbCommand, If(String.IsNullOrEmpty(proc.result_status), "N", proc.result_status))
                        PhyParam(ObjOleDbCommand, proc.psn_slno)
                        ObjOleDbCommand.ExecuteNonQuery()

                        ' One schedule (result) row per date and session.
                        ObjOleDbCommand.Parameters.Clear()
                        ' The count runs in the same transaction, so it sees rows inserted earlier
                        ' in this loop. Two items for one date and session therefore give one
                        ' result row, and a slot that already had a result keeps it unchanged.
                        ObjOleDbCommand.CommandText = "SELECT COUNT(*) FROM " & sClinicalUser & "PHYSIOTHERAPYRESULT WHERE PHYSIOCODE=? AND TRUNC(PHY_DATE)=? AND PSN_SLNO=?"
                        PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                        PhyParam(ObjOleDbCommand, proc.phydate.Date)
                        PhyParam(ObjOleDbCommand, proc.psn_slno)
                        ' CInt converts whatever numeric type the provider returns for COUNT.
                        If CInt(ObjOleDbCommand.ExecuteScalar()) = 0 Then
                            ObjOleDbCommand.Parameters.Clear()
                            sSQL = "INSERT INTO " & sClinicalUser & "PHYSIOTHERAPYRESULT (PHYSIOCODE,PT_NO,VSC_SLNO,IP_NO,DO_CODE,DEPT_CODE,PHY_RESULTDATE,US_CODE,EDT_DATE,"
                            sSQL &= "PAT_TYPE,PHYSIODO_CODE,PTR_MHCODE,PHY_RESULTSTATUS,PHY_REFDOCODE,PHYCNT,PHY_DATE,PHY_TIMES,PHY_REMARKS,CV_SLNO,PSN_SLNO) "
                            ' The status is fixed at 'N' and EDT_DATE takes SYSDATE, leaving
                            ' eighteen parameters; the scheduled date fills both PHY_RESULTDATE
                            ' and PHY_DATE.
                            sSQL &= "VALUES (?,?,?,?,?,?,?,?,SYSDATE,?,?,?,'N',?,?,?,?,?,?,?)"
                            ObjOleDbCommand.CommandText = sSQL
                            PhyParam(ObjOleDbCommand, .PhysioTherapyCode)
                            PhyParam(ObjOleDbCommand, .PtNo)
                            PhyParam(ObjOleDbCommand, .VisitSlno)
                            PhyParam(ObjOleDbCommand, .IpNo)
                            PhyParam(ObjOleDbCommand, .DocCode)
                            PhyParam(ObjOleDbCommand, .DeptCode)
                            PhyParam(ObjOleDbCommand, proc.phydate.Date)
                            PhyParam(ObjOleDbCommand, HttpContext.Current.Session("UserCode"))
                            PhyParam(ObjOleDbCommand, patType)
                            PhyParam(ObjOleDbCommand, .PhysioDoCode)
                            PhyParam(ObjOleDbCommand, hoCode)
                            PhyParam(ObjOleDbCommand, .refdocode)
                            PhyParam(ObjOleDbCommand, proc.phycount)
                            PhyParam(ObjOleDbCommand, proc.phydate.Date)
                            PhyParam(ObjOleDbCommand, proc.times)
                            PhyParam(ObjOleDbCommand, proc.ph_remark)
                            PhyParam(ObjOleDbCommand, .cvslo)
                            PhyParam(ObjOleDbCommand, proc.psn_slno)
                            ObjOleDbCommand.ExecuteNonQuery()
                        End If
                    Next
                End If
            End With
            ObjOleDbTransaction.Commit()
            ObjOleDbConnection.Close()
            Return True
        Catch ex As Exception
            If ObjOleDbTransaction IsNot Nothing Then ObjOleDbTransaction.Rollback()
            ' The log names the public entry point chosen from isUpdate, since the method actually
            ' running is the shared private one.
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + If(isUpdate, "PhysiotherapyUpdate", "PhysiotherapyInsert") + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>Adds a positional parameter; Nothing becomes NULL.</summary>
    Private Shared Sub PhyParam(ByVal cmd As OleDbCommand, ByVal value As Object)
        ' AddWithValue infers the OLE DB type from the value, and OLE DB binds by position, so the
        ' order of calls must match the placeholder order.
        cmd.Parameters.AddWithValue("?", If(value Is Nothing, CObj(DBNull.Value), value))
    End Sub

    ''' <summary>Date.MinValue (not set) is written as NULL.</summary>
    Private Shared Function PhyDate(ByVal value As Date) As Object
        ' Returning Object lets an unset date pass on as Nothing, which PhyParam turns into
        ' DBNull; a Date return type would turn Nothing back into Date.MinValue.
        If value = Date.MinValue Then Return Nothing
        Return value
    End Function
End Class
