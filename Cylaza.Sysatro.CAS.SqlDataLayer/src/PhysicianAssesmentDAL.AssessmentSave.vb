' Saves one consultation's physician assessment through a single private routine that both public
' entry points call with a flag. The flag picks UPDATE or INSERT for the master row. On update, it
' also clears the old detail rows before the detail inserts run. All statements share one command
' and one transaction, so the master row and every detail row are written together, or none are
' after a rollback. OLE DB binds "?" placeholders by position, so each parameter list has to
' follow its SQL's placeholder order exactly.
Option Explicit On
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PhysicianAssesmentDAL

    ''' <summary>
    ''' Writes the assessment of one consultation (OpnKey): the ER_PHYASSMAST row and one
    ''' ER_PHYASSDETL row per PhysicianAssesmentList item, the rows GetPhysicianAssessment reads.
    ''' One transaction; False on failure.
    ''' </summary>
    Public Function InsertPhysicianAssessment(ByVal phyAssDto As PhysicianAssesmentDto) As Boolean
        Return SavePhysicianAssessment(phyAssDto, False)
    End Function

    ''' <summary>
    ''' Updates the ER_PHYASSMAST row of OpnKey and replaces its ER_PHYASSDETL rows.
    ''' </summary>
    Public Function UpdatePhysicianAssessment(ByVal phyAssDto As PhysicianAssesmentDto) As Boolean
        Return SavePhysicianAssessment(phyAssDto, True)
    End Function

    ''' <summary>
    ''' isUpdate changes only the master statement, the detail delete and the method name written to
    ''' the log; the detail inserts are the same in both modes.
    ''' </summary>
    Private Function SavePhysicianAssessment(ByVal phyAssDto As PhysicianAssesmentDto, ByVal isUpdate As Boolean) As Boolean
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim trn As OleDbTransaction = Nothing
        Dim ObjAppSettings As New AppSettings
        Dim sSql As String = ""
        Try
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = ObjAppSettings.GetClinicalUser
            cmd.Connection = con
            trn = con.BeginTransaction()
            cmd.Transaction = trn
            If isUpdate Then
                ' OPN_KEY comes last in both the UPDATE (in its WHERE clause) and the INSERT
                ' column list, so the one parameter sequence below serves both statements.
                sSql = "UPDATE " & sClinicalUser & "ER_PHYASSMAST SET PT_NO=?,DO_CODE=?,ERC_EXAMTIME=?,ERC_OTHCADRISK=?,ERC_ECG=?,"
                sSql += "ERC_ECGINTERPRETATION=?,ERC_XRAY=?,ERC_XRAYINTERPRETATION=?,ERC_LABOTHER=? WHERE OPN_KEY=?"
            Else
                sSql = "INSERT INTO " & sClinicalUser & "ER_PHYASSMAST (PT_NO,DO_CODE,ERC_EXAMTIME,ERC_OTHCADRISK,ERC_ECG,"
                sSql += "ERC_ECGINTERPRETATION,ERC_XRAY,ERC_XRAYINTERPRETATION,ERC_LABOTHER,OPN_KEY) VALUES (?,?,?,?,?,?,?,?,?,?)"
            End If
            cmd.CommandText = sSql
            With phyAssDto
                ' Missing strings are stored as empty text rather than NULL, while the Boolean
                ' flags ECG and XRAY become "Y" or "N".
                cmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                cmd.Parameters.AddWithValue("?", If(.DocCode, ""))
                cmd.Parameters.AddWithValue("?", .ExamTime)
                cmd.Parameters.AddWithValue("?", If(.OtherCADRisk, ""))
                cmd.Parameters.AddWithValue("?", If(.ECG, "Y", "N"))
                cmd.Parameters.AddWithValue("?", If(.ECGInterpret, ""))
                cmd.Parameters.AddWithValue("?", If(.XRAY, "Y", "N"))
                cmd.Parameters.AddWithValue("?", If(.XRayInterpret, ""))
                cmd.Parameters.AddWithValue("?", If(.LabOther, ""))
                cmd.Parameters.AddWithValue("?", .OpnKey)
            End With
            cmd.ExecuteNonQuery()
            If isUpdate Then
                ' Clearing is required because the ten master parameters are still attached;
                ' without it the DELETE would receive eleven values for its one placeholder.
                cmd.Parameters.Clear()
                cmd.CommandText = "DELETE FROM " & sClinicalUser & "ER_PHYASSDETL WHERE OPN_KEY=?"
                cmd.Parameters.AddWithValue("?", phyAssDto.OpnKey)
                cmd.ExecuteNonQuery()
            End If
            ' The text is set once and each item clears and refills the seven parameters, so a
            ' list of three items yields three inserts after the master statement (plus one delete
            ' on update), all under one commit.
            cmd.CommandText = "INSERT INTO " & sClinicalUser & "ER_PHYASSDETL (OPN_KEY,EDN_SLNO,EDC_DESC,EDN_TYPE,EDC_CHECKED,ERC_REMARKS,ERC_USCODE) VALUES (?,?,?,?,?,?,?)"
            If phyAssDto.PhysicianAssesmentList IsNot Nothing Then
                For Each det As PhysicianAssesmentDetlDto In phyAssDto.PhysicianAssesmentList
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", phyAssDto.OpnKey)
                    cmd.Parameters.AddWithValue("?", det.EDNSlNo)
                    cmd.Parameters.AddWithValue("?", If(det.EDCDesc, ""))
                    cmd.Parameters.AddWithValue("?", det.EDNType)
                    cmd.Parameters.AddWithValue("?", If(det.EDCChecked, "Y", "N"))
                    cmd.Parameters.AddWithValue("?", If(det.Remarks, ""))
                    ' The entering user comes from the web session, or "" when the session holds
                    ' no UserCode.
                    cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), ""))
                    cmd.ExecuteNonQuery()
                Next
            End If
            trn.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            If trn IsNot Nothing Then trn.Rollback()
            ' The public method name is chosen from isUpdate because the method actually running
            ' here is the shared private one.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & If(isUpdate, "UpdatePhysicianAssessment", "InsertPhysicianAssessment") & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
