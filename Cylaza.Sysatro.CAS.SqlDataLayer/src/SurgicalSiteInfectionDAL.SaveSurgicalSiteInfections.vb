' Saves one surgical site infection record, inserting it or updating it depending on whether the
' DTO already carries a serial. A single list of 43 column names builds both statements, and a
' single value array supplies parameters for both. Both statements end with the four key columns
' in the same order, so the same positional values fit either one. The serial lookup, the write
' and the commit all share one connection and one transaction.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class SurgicalSiteInfectionDAL
    ''' <summary>
    ''' Saves one surgical site infection entry in SURGSITEINFECTION (read by
    ''' LoadPrevSurgicalSiteInfections). An empty SISlno inserts the entry with the next SIN_SLNO of
    ''' the patient, admission and doctor (the numbering LoadMaxSlno reads) and sets SISlno; any
    ''' other SISlno updates that entry. Returns False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveSurgicalSiteInfections(ByVal surgicalSiteInfectDto As SurgicalSiteDto) As Boolean
        Dim ac As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _SqlConnection As New OleDb.OleDbConnection
        Dim _oleDbTrans As OleDb.OleDbTransaction = Nothing
        Dim strSql As String = ""
        Dim isNew As Boolean
        ' The entry's columns, as the insert and the update write them (SIN_SLNO and the patient keys aside).
        Dim aCols() As String = {"SIC_EVENTDET", "SIC_SPECDRAINAGE", "SIC_SPECPAIN", "SIC_SPECLOCALIZED", "SIC_SPECREDNESS", "SIC_SPECFEVER",
            "SIC_SPECINCISION", "SIC_SPECWOUND", "SIC_SPECABSCESS", "SIC_SPECHEPOTHERMIA", "SIC_LABPOSITIVE", "SIC_LABPOSBLOOD",
            "SIC_LABBLOOD", "SIC_LABORGANISMS", "SIC_DETECTDET", "SIC_SURTYPE", "SIC_SURDURATION", "SIC_REDO",
            "SIC_PROSTHETIC", "SIC_MULTIPROCEDURES", "SIC_RISKDM", "SIC_RISKGLYCOS", "SIC_OBESITY", "SIC_ANEMIA",
            "SIC_CONINFECT", "SIC_LONGSTAY", "SIC_HAIRREMOVAL", "SIC_SURGERYROUTINE", "SIC_OBSTETRICS", "SIC_ANTIBIOTICGIVEN",
            "SIC_PROPHYLAXIS", "SIC_SURGICALDOCTEAM", "SIC_SURGICALNURSETEAM", "SIC_ANAESTEAM", "SIC_PATHISTORY", "SIC_ANTIBIOGRAM",
            "SIC_READMISSION", "SIC_PATIENTOUTCOME", "SIC_PDCODE", "SID_PDDATE", "SID_ONSETDATE", "SIC_MHCODE",
            "US_CODE"}
        Try
            _SqlConnection.ConnectionString = ac.GetConnectionString
            _SqlConnection.Open()
            _oleDbCommand.Connection = _SqlConnection
            _oleDbTrans = _SqlConnection.BeginTransaction()
            _oleDbCommand.Transaction = _oleDbTrans
            With surgicalSiteInfectDto
                ' The DTO's serial decides the path, and the insert path writes a new serial back
                ' to the DTO, so the caller can pass the same DTO again later to update the saved
                ' record.
                isNew = String.IsNullOrEmpty(.SISlno)
                If isNew Then
                    ' Numbering restarts for each patient, admission and doctor: if that
                    ' combination already has serials 1 and 2, the new one is 3, and the first
                    ' record for a combination gets 1.
                    _oleDbCommand.CommandText = "Select NVL(Max(SIN_SLNO),0)+1 from SURGSITEINFECTION where PT_NO=? AND IP_NO = ? And DO_CODE=?"
                    _oleDbCommand.Parameters.AddWithValue("@PtNo", If(.Ptno, ""))
                    _oleDbCommand.Parameters.AddWithValue("@IpNo", If(.Ipno, ""))
                    _oleDbCommand.Parameters.AddWithValue("@DoCode", If(.Docode, ""))
                    .SISlno = Convert.ToString(_oleDbCommand.ExecuteScalar())
                    ' The three lookup parameters are cleared so that the value list below starts
                    ' at the first placeholder.
                    _oleDbCommand.Parameters.Clear()
                    ' 43 columns plus the four keys give 47 placeholders, which matches the 47
                    ' values in the array below.
                    strSql = "INSERT INTO SURGSITEINFECTION (" & String.Join(",", aCols) & ",SIN_SLNO,PT_NO,IP_NO,DO_CODE) VALUES (" & String.Join(",", Enumerable.Repeat("?", aCols.Length + 4)) & ")"
                Else
                    ' Join with "=?," followed by a trailing "=?" produces
                    ' "SIC_EVENTDET=?,...,US_CODE=?"; the keys go into the WHERE clause in the
                    ' same order the insert lists them. An update that matches no row changes
                    ' nothing and still returns True.
                    strSql = "UPDATE SURGSITEINFECTION SET " & String.Join("=?,", aCols) & "=? WHERE SIN_SLNO=? AND PT_NO=? AND IP_NO=? AND DO_CODE=?"
                End If
                ' The order of these values must match aCols exactly, with SIN_SLNO, PT_NO, IP_NO
                ' and DO_CODE last, because the parameters are bound by position.
                For Each v As Object In New Object() {.EventDet, .SpecDrainage, .SpecPain, .SpecLocalized, .SpecRedness, .SpecFever, .SpecIncision, .SpecWound,
                                                      .SpecAbscess, .SpecHepothermia, .LabPositive, .LabPosBlood, .LabBlood, .LabOrganisms, .DetectDet, .SurType,
                                                      .SurDuration, .Redo, .Prosthetic, .MultiProcedures, .RiskDM, .RiskGlycos, .Obesity, .Anemia,
                                                      .ConInfect, .Longstay, .HairRemoval, .SurgeryRoutine, .Obstetrics, .AntibioticGiven, .Prophylaxis, .SurgicalDocTeam,
                                                      .SurgicalNurseTeam, .AnaesTeam, .PatHistory, .Antibiogram, .Readmission, .PatientOutcome,
                                                      .SurPdCode, If(.ProcDate = Date.MinValue, Nothing, CObj(.ProcDate)), If(.OnsetDate = Date.MinValue, Nothing, CObj(.OnsetDate)),
                                                      If(String.IsNullOrEmpty(.Mhcode), HttpContext.Current.Session("HoCode"), .Mhcode),
                                                      If(String.IsNullOrEmpty(.Uscode), HttpContext.Current.Session("UserCode"), .Uscode),
                                                      .SISlno, .Ptno, .Ipno, .Docode}
                    ' Nothing becomes DBNull, so unset fields are stored as NULL.
                    _oleDbCommand.Parameters.AddWithValue("?", If(v Is Nothing, CObj(DBNull.Value), v))
                Next
            End With
            _oleDbCommand.CommandText = strSql
            _oleDbCommand.ExecuteNonQuery()
            _oleDbTrans.Commit()
            _SqlConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection failed, in which case
            ' there is nothing to roll back.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            ac.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex)
            Return False
        Finally
            _oleDbCommand.Dispose()
            _SqlConnection.Dispose()
        End Try
    End Function
End Class
