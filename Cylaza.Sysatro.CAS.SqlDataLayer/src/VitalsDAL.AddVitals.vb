' Add uses its own connection and transaction. For a new row it first reads the next NA_SLNO, then
' runs a single INSERT or UPDATE whose first 21 placeholders are shared by both statements. It
' commits, and only then copies the serial back onto the DTO. Any exception rolls back, is logged
' through AppSettings.SaveTextToFile and comes back as False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.HttpContext
Imports System.Reflection

Partial Public Class VitalsDAL

    ''' <summary>
    ''' Saves one set of vital signs as a nurse_assessment row, the row Retrieve,
    ''' RetrieveByVisitDate and FetchVitalsAsPerNaSlno read. With naSlno (and naCode) given the
    ''' readings of that row are updated; otherwise a row is inserted with the next NA_SLNO and
    ''' NA_CODE 1, for the patient, visit and doctor, entered now (VitalDate when haveDate) by the
    ''' DTO's user in the session hospital. OpnKey is stored when set. False on failure.
    ''' </summary>
    Public Function Add(ByVal _vitalDto As VitalsDto, Optional ByVal naSlno As String = "", Optional ByVal naCode As String = "") As Boolean
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbTransaction As OleDbTransaction = Nothing
        Dim sql As String = ""
        ' Only an empty or missing naSlno selects the insert path; on that path naCode is ignored
        ' and forced to 1.
        Dim isNew As Boolean = String.IsNullOrEmpty(naSlno)
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction

            If isNew Then
                ' The next serial is the table-wide maximum plus one, read inside the insert's
                ' transaction; on an empty table nvl turns the null maximum into 0, giving 1.
                dbCommand.CommandText = "select nvl(max(NA_SLNO),0)+1 from " & sClinicalUser & "nurse_assessment"
                naSlno = CStr(dbCommand.ExecuteScalar())
                naCode = "1"
                sql = "INSERT INTO " & sClinicalUser & "nurse_assessment (OPN_TEMPRATURE,OPN_PULSE,OPN_RESPIRATION,OPN_SBP,OPN_DBP,OPN_WEIGHT,OPN_HEIGHT,BMI,NAN_BSA,HR,HC,"
                sql += "OPN_BIRTHWEIGHT,WC,NAC_EWS,HIP_CIRC,MIDARM_CIRC,HEADNECK_CIRC,SPO2,CRT,BLOOD_GLUCOSE,PAINSCORE_VITAL,EDT_DATE,"
                sql += "PT_NO,VSC_SLNO,DO_CODE,VSD_DATE,ENT_DATE,US_CODE,NAC_MHCODE,OPN_KEY,NA_CODE,NA_SLNO) "
                sql += "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?)"
            Else
                sql = "UPDATE " & sClinicalUser & "nurse_assessment SET OPN_TEMPRATURE=?,OPN_PULSE=?,OPN_RESPIRATION=?,OPN_SBP=?,OPN_DBP=?,OPN_WEIGHT=?,OPN_HEIGHT=?,BMI=?,NAN_BSA=?,HR=?,HC=?,"
                sql += "OPN_BIRTHWEIGHT=?,WC=?,NAC_EWS=?,HIP_CIRC=?,MIDARM_CIRC=?,HEADNECK_CIRC=?,SPO2=?,CRT=?,BLOOD_GLUCOSE=?,PAINSCORE_VITAL=?,EDT_DATE=SYSDATE "
                sql += "WHERE NA_CODE=? AND NA_SLNO=?"
            End If
            dbCommand.CommandText = sql
            With _vitalDto
                ' OleDb placeholders are positional, so this list must keep the order of the 21
                ' reading columns in both the INSERT column list and the UPDATE SET list.
                For Each v As Object In New Object() {.Temperatue, .Pulse, .Respiration, .SBP, .DBP, .Weight, .Height, .BMI, .BSA, .HR, .HeadC,
                                                      .BirthWeight, .WC, .EWS, .HipC, .MidArmC, .HeadNeckC, .SPO2, .CRT, .BGLevel, .PainScore}
                    AddParam(dbCommand, "?", v)
                Next
                ' Only the insert needs these eight values, bound in the column-list order PT_NO
                ' through OPN_KEY.
                If isNew Then
                    AddParam(dbCommand, "?", .PatientNo)
                    AddParam(dbCommand, "?", .VisitNo)
                    AddParam(dbCommand, "?", .DoCode)
                    ' An unset VisitDate (Date.MinValue) is stored as the current time.
                    AddParam(dbCommand, "?", If(.VisitDate = Date.MinValue, Now, .VisitDate))
                    AddParam(dbCommand, "?", If(.haveDate AndAlso .VitalDate <> Date.MinValue, .VitalDate, Now))
                    AddParam(dbCommand, "?", If(String.IsNullOrEmpty(.UserCode), Current.Session("UserCode"), .UserCode))
                    AddParam(dbCommand, "?", Current.Session("HoCode"))
                    ' A zero or negative OpnKey is passed as Nothing instead of the number.
                    AddParam(dbCommand, "?", If(.OpnKey > 0, CObj(.OpnKey), Nothing))
                End If
            End With
            ' Both statements end with NA_CODE then NA_SLNO, so these are bound last on either
            ' path; Val turns "15" into 15 and an empty string into 0.
            AddParam(dbCommand, "?", Val(naCode))
            AddParam(dbCommand, "?", Val(naSlno))
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()
            dbConnection.Close()
            ' SerialNo is set only after the commit, so a failed save leaves the DTO's serial
            ' untouched.
            _vitalDto.SerialNo = naSlno
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when the failure came before BeginTransaction, so
            ' rollback runs only once it exists.
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
End Class
