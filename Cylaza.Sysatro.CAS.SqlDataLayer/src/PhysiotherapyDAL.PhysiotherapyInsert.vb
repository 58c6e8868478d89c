' Creates one physiotherapy request row. It reads the next request code inside the transaction,
' stores it on the DTO, then inserts the row with fields chosen by whether the request is for an
' admission or a visit. The request and entry dates come from the database clock, the user from
' the DTO and the hospital code from the web session.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext

Partial Public Class PhysiotherapyDAL

    ''' <summary>
    ''' Inserts a physiotherapy request into PHYSIOTHERAPY with the next PHYSIOCODE (set on the
    ''' DTO): the row PhysiotherapyUpdate later updates by visit (OPIP "OP") or admission ("IP")
    ''' and doctor, and the Physiotherapy reads return. PAT_TYPE is 'I' for "IP", else 'O'.
    ''' Returns False after rollback and logging on failure.
    ''' </summary>
    Public Function PhysiotherapyInsert(ByVal PhysioDto As PhysiotherapyDto, ByVal OPIP As String) As Boolean
        Dim _appSettings As New AppSettings
        Dim _tPhysioData As OleDbTransaction = Nothing
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim sQuery As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            _tPhysioData = _oleDbConnection.BeginTransaction()
            _oleDbCommand.Transaction = _tPhysioData

            ' An empty table gives NVL(NULL,0)+1 = 1; with 7 as the highest code the next one is
            ' 8.
            _oleDbCommand.CommandText = "SELECT NVL(MAX(PHYSIOCODE),0)+1 FROM " & sClinicalUser & "PHYSIOTHERAPY"
            PhysioDto.PhysioTherapyCode = _oleDbCommand.ExecuteScalar()

            sQuery = "INSERT INTO " & sClinicalUser & "PHYSIOTHERAPY (PHYSIOCODE,PT_NO,VSC_SLNO,VSD_DATE,IP_NO,ADM_DATE,DO_CODE,DEPT_CODE,PAT_TYPE,"
            sQuery = sQuery & "DIAGNOSIS,TREATMENT,STATUS,REQ_STATUS,PHYSIO_DOCODE,PHY_STARTDATE,PHY_ENDDATE,PHY_REQDATE,ENT_DATE,US_CODE,PHY_MHCODE) "
            ' PHY_REQDATE and ENT_DATE take SYSDATE, which leaves eighteen placeholders; the
            ' AddParameter calls below must stay in that column order.
            sQuery = sQuery & "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE,SYSDATE,?,?)"
            _oleDbCommand.CommandText = sQuery
            With PhysioDto
                AddParameter(_oleDbCommand, .PhysioTherapyCode)
                AddParameter(_oleDbCommand, .PtNo)
                ' For "IP" the visit fields are left empty and the admission number is set; for
                ' any other OPIP value it is the reverse.
                AddParameter(_oleDbCommand, If(OPIP = "IP", Nothing, .VisitSlno))
                ' CObj makes the If result an Object; otherwise its type would be Date and Nothing
                ' would arrive as Date.MinValue instead of an empty value.
                AddParameter(_oleDbCommand, If(OPIP = "IP" OrElse .VisitDate = Date.MinValue, Nothing, CObj(.VisitDate)))
                AddParameter(_oleDbCommand, If(OPIP = "IP", .IpNo, Nothing))
                ' The admission date is the application server's current time at insert, not a
                ' value taken from the DTO.
                AddParameter(_oleDbCommand, If(OPIP = "IP", CObj(Now), Nothing))
                AddParameter(_oleDbCommand, .DocCode)
                AddParameter(_oleDbCommand, .DeptCode)
                AddParameter(_oleDbCommand, If(OPIP = "IP", "I", "O"))
                AddParameter(_oleDbCommand, Trim(.Diagnosis))
                AddParameter(_oleDbCommand, Trim(.Treatment))
                AddParameter(_oleDbCommand, If(String.IsNullOrEmpty(.Status), "Y", .Status))
                AddParameter(_oleDbCommand, .ReqStatus)
                AddParameter(_oleDbCommand, .PhysioDoCode)
                ' A request with ReqStatus "N", or with no date set, gets no start or end date.
                AddParameter(_oleDbCommand, If(.ReqStatus = "N" OrElse .PhysiogStartDate = Date.MinValue, Nothing, CObj(.PhysiogStartDate.Date)))
                AddParameter(_oleDbCommand, If(.ReqStatus = "N" OrElse .PhysioEndDate = Date.MinValue, Nothing, CObj(.PhysioEndDate.Date)))
                ' UserCode is read through the DTO base type.
                AddParameter(_oleDbCommand, DirectCast(PhysioDto, DTO).UserCode)
                AddParameter(_oleDbCommand, Current.Session.Item("HoCode"))
            End With
            _oleDbCommand.ExecuteNonQuery()
            _tPhysioData.Commit()
            _oleDbConnection.Close()
            Return True
        Catch ex As Exception
            If _tPhysioData IsNot Nothing Then _tPhysioData.Rollback()
            Call _appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                             MethodBase.GetCurrentMethod().Name & " , Exception: " & _
                                             ex.Message & " Exception Path : " & Current.Request.RawUrl _
                                             & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function
End Class
